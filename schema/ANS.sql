-- ANS.mdb, the answer database of a certification exam (window mode 5), which the scorers find in the
-- save folder. The build runs this file through sqlite3 into an empty bin/ANS.mdb, to be copied there.

CREATE TABLE Keyin(
    ExamPlaceNo varchar(10),
    ExamNo varchar(10),
    UserID varchar(20),
    ExamPaperNo varchar(10),
    Score1 Double,
    Err1 Double,
    Score2 Double,
    Err2 Double,
    Score Double,
    Err Double,
    ExamDate varchar(20));

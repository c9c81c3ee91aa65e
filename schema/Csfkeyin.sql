-- Csfkeyin.mdb, the database that every program opens beside itself: the tables and columns that the
-- programs read and write. The build runs this file through sqlite3 into bin/Csfkeyin.mdb (see
-- stubs/OleDbStandIn). Dates are kept as the text the programs write ('yyyy/MM/dd HH:mm:ss').

CREATE TABLE Personal_Student(
    Id varchar(18),
    StuName varchar(20),
    ClassNum Integer,
    ClassName varchar(50),
    CurrentUser bit);

-- UploadScore sends to the first HostName: here, this machine.
CREATE TABLE TeacherSet(
    HostName varchar(50));
INSERT INTO TeacherSet(HostName) VALUES('127.0.0.1');

CREATE TABLE TestScore_Student(
    ID varchar(20),
    StuName varchar(20),
    TestNum varchar(8),
    Tno varchar(10),
    Score1 Double,
    Err1 Double,
    Score2 Double,
    Err2 Double,
    Score Double,
    Err Double,
    SubtractScore Double,
    Keyin varchar(3),
    TestDay varchar(20),
    Localhostname varchar(50),
    IsSended bit,
    Uploadday varchar(20));

-- Practice scores; No counts up, so the newest row has the highest No.
CREATE TABLE TempScore(
    No Integer PRIMARY KEY,
    ID varchar(20),
    StuName varchar(20),
    ClassName varchar(50),
    ClassNum varchar(3),
    Topic varchar(20),
    Tno varchar(20),
    Keyin varchar(3),
    UseTime varchar(20),
    TotTime varchar(20),
    TotalChr Integer,
    RightChr Integer,
    ErrChr Integer,
    ErrPercen Integer,
    Average Integer,
    TestDate varchar(30),
    LocalHostName varchar(50));

-- As KeyinWindow (App.xaml.cs) creates it when it is missing.
CREATE TABLE OfflineScore(
    SessionSeatNo varchar(5),
    Tno varchar(10),
    Score1 Double,
    Err1 Double,
    Score2 Double,
    Err2 Double,
    Score3 Double,
    Err3 Double,
    PRIMARY KEY(SessionSeatNo,Tno));

-- Text settings of the exam screens; no row means the screens' own colours and size.
CREATE TABLE systemset(
    CAITextForceColor varchar(10),
    CAITextBackColor varchar(10),
    CAITextSize Integer);

''' <summary>
''' Runs EngToScore.exe inside an Exam temp folder and checks what it leaves behind. Each run-based
''' test writes an encrypted ENG-1.lib paper whose ".pa" line splits it into two parts, and writes
''' typed answers as ETEST-1 and ETEST-2. It then passes a mode, a test number (1, 2, or 3 for both)
''' and the seconds used, and reads the .scr reports and the rows in Csfkeyin.mdb or the save
''' folder's ANS.mdb. The remaining tests build score_new directly and get or set its private fields
''' through Exam.Field. One of them also sets the shared EngScore.ExamArgs.TestNo.
''' </summary>
Public Class EngToScoreTests
    ''' <summary>
    ''' Part1 has three lines and opens with a five-space indent; Part2 has two. The paper is Part1,
    ''' a ".pa" line, then Part2.
    ''' </summary>
    Const Part1 As String = "     The quick brown fox jumps over the lazy dog near the river bank." & vbCrLf &
        "Every morning the farmer walks his cattle to the green meadow and" & vbCrLf &
        "back again before the sun goes down behind the distant hills now." & vbCrLf
    Const Part2 As String = "     Typing tests measure both speed and accuracy of a candidate." & vbCrLf &
        "A steady rhythm helps more than sudden bursts of fast keystrokes." & vbCrLf

    ''' <summary>
    ''' ENG-1.lib; ETEST-1 skips "brown", adds "very" and types "Meadow" (3 errors, 209 strokes);
    ''' ETEST-2 types part 2 first without a mistake (205 strokes).
    ''' </summary>
    Shared Function NewExam() As Exam
        ' Every test that uses this setup starts from the same paper and the same two typed files.
        Dim ex As New Exam()
        ' WritePaper encrypts the text as the scorer expects, so the scorer can read this .lib
        ' file back.
        Exam.WritePaper(Path.Combine(ex.Paper, "ENG-1.lib"), Part1 & ".pa" & vbCrLf & Part2)
        ' Three changes against Part1 make up test 1's three errors. The last line, "     Typing
        ' tests", runs on into part 2.
        File.WriteAllText(Path.Combine(ex.Save, "ETEST-1"), "     The quick fox jumps over the lazy dog near the river bank." & vbCrLf &
            "Every morning the farmer walks his very cattle to the green Meadow and" & vbCrLf &
            "back again before the sun goes down behind the distant hills now." & vbCrLf & "     Typing tests" & vbCrLf)
        ' Test 2 types Part2 exactly, then starts part 1 again with its first line and "Every
        ' morning".
        File.WriteAllText(Path.Combine(ex.Save, "ETEST-2"), Part2 & "     The quick brown fox jumps over the lazy dog near the river bank." & vbCrLf & "Every morning" & vbCrLf)
        Return ex
    End Function

    <Fact>
    Sub Test1MarksTheMistakesScoresAndStoresATempScoreRow()
        Using ex = NewExam()
            ' Mode 1, test 1, 120 seconds used. The result is 206 right strokes, which is 209 less
            ' the 3 errors. 206 / 2 minutes / 5 = 20.6, which matches the score of 21.
            Assert.True(ex.Run("EngToScore.exe", "ENG-1", 1, 1, 120))
            ' In this report, row 0 copies the paper line and row 1 holds marks under it. Row 9 is
            ' the typed line, row 8 holds its marks, and row 10 is the line's error summary.
            Dim l() As String = ex.Lines("ETest-1.scr")
            ' The skipped word is marked "-" under the paper's line, the extra word and the case
            ' mistake "*" under the typed line.
            Assert.Equal(l(0).IndexOf("brown"), l(1).IndexOf("-"))
            ' The star for the extra word sits one column right of the space before "very", which
            ' puts it under that word's first letter.
            Assert.Equal(l(9).IndexOf(" very") + 1, l(8).IndexOf("*"))
            Assert.Equal(l(9).IndexOf("Meadow"), l(8).LastIndexOf("*"))
            Assert.Contains("Lineerror:2   Allerror:3", l(10))
            Assert.Equal("Score:     21 Word/Min.    Allerror:3    Allstroke:209    UseTime:2Min0Sec", l.Last())
            ' ID, Tno and UseTime come from the run's arguments. Tno is the paper number followed
            ' by the test number.
            Dim r = ex.Rows("select * from TempScore")(0)
            Assert.Equal({"A123456789", "無", "文章練習（單）", "ENG-1-1", "2分0秒", "209", "206", "3", "21"},
                         Exam.Values(r, "ID", "ClassName", "Topic", "Tno", "UseTime", "TotalChr", "RightChr", "ErrChr", "Average"))
        End Using
    End Sub

    <Fact>
    Sub Test2ScoresPart2FirstIntoTempScore()
        Using ex = NewExam()
            ' The extra ",Dept1" is added to the end of the comma-separated argument, and it
            ' arrives as ClassName. Without it, test 1's row gets a default value instead.
            Assert.True(ex.Run("EngToScore.exe", "ENG-1", 2, 2, 60, ",Dept1"))
            ' 205 error-free strokes in one minute: 205 / 5 = 41.
            Assert.Equal("Score:     41 Word/Min.    Allerror:0    Allstroke:205    UseTime:1Min0Sec", ex.Lines("ETest-2.scr").Last())
            Dim r = ex.Rows("select * from TempScore")(0)
            Assert.Equal({"Dept1", "文章練習（雙）", "ENG-1-2", "41"}, Exam.Values(r, "ClassName", "Topic", "Tno", "Average"))
        End Using
    End Sub

    <Fact>
    Sub Mode3Test2CompletesTest1sRowWithTheBetterScoreAndWritesEscr()
        Using ex = NewExam()
            ' Test 1 runs at 120 seconds, then test 2 at 60. Both write into a single row. TestNum
            ' "0102" joins the two argument fields "01" and "02" that Run passes.
            Assert.True(ex.RunBoth("EngToScore.exe", "ENG-1", 3, 120, 60))
            Dim r = ex.Rows("select * from TestScore_Student")
            Assert.Equal(1, r.Count)
            ' Score keeps the better attempt, which is test 2's 41.
            Assert.Equal({"0102", "ENG-1", "ENG", "21", "41", "41"}, Exam.Values(r(0), "TestNum", "Tno", "Keyin", "Score1", "Score2", "Score"))
            ' The ESCR file carries the same number as TestNum. Skip(1) leaves out its first line.
            Assert.Equal({"測驗一　 = 21 字/分鐘", "測驗二　 = 41 字/分鐘", "覆核成績 = 41 字/分鐘"}, ex.Lines("ESCR0102").Skip(1))
        End Using
    End Sub

    <Fact>
    Sub Mode4StoresOfflineScoreAndEscr()
        Using ex = NewExam()
            ' Test 2 at 180 seconds gives 205 / 3 / 5 = 13.7, shown as 14. Score3 therefore keeps
            ' test 1's 21.
            Assert.True(ex.RunBoth("EngToScore.exe", "ENG-1", 4, 120, 180))
            Dim r = ex.Rows("select * from OfflineScore")
            Assert.Equal({"0102", "ENG-1", "21", "14", "21"}, Exam.Values(r(0), "SessionSeatNo", "Tno", "Score1", "Score2", "Score3"))
            Assert.Equal("覆核成績 = 21 字/分鐘", ex.Lines("ESCR0102").Last())
        End Using
    End Sub

    <Fact>
    Sub Mode5StoresKeyinInAnsMdb()
        Using ex = NewExam()
            ' Mode 5 writes to the save folder's ANS.mdb, not to Csfkeyin.mdb. ExamPlaceNo and
            ' ExamNo are Run's first two arguments.
            Assert.True(ex.RunBoth("EngToScore.exe", "ENG-1", 5, 120, 60))
            Dim r = Exam.Rows(Path.Combine(ex.Save, "ANS.mdb"), "select * from Keyin")
            Assert.Equal({"A01", "EX1", "A123456789", "ENG-1", "21", "41", "41"}, Exam.Values(r(0), "ExamPlaceNo", "ExamNo", "UserID", "ExamPaperNo", "Score1", "Score2", "Score"))
        End Using
    End Sub

    <Fact>
    Sub BothTestsWriteBothReports()
        Using ex = NewExam()
            ' Test number 3 scores both typed files in a single run and writes a report for each.
            Assert.True(ex.Run("EngToScore.exe", "ENG-1", 3, 3, 120))
            Assert.Contains("Allerror:3    Allstroke:209", ex.Lines("ETest-1.scr").Last())
            Assert.Contains("Allerror:0    Allstroke:205", ex.Lines("ETest-2.scr").Last())
        End Using
    End Sub

    <Fact>
    Sub AWrongFirstWordOfAnUnindentedLineOrAWrongLastWordIsOneError()
        Using ex As New Exam()
            Exam.WritePaper(Path.Combine(ex.Paper, "ENG-1.lib"), "Where the children play all day." & vbCrLf & "The old man rowed his boat." & vbCrLf & ".pa" & vbCrLf & "Second part." & vbCrLf)
            File.WriteAllText(Path.Combine(ex.Save, "ETEST-1"), "wheer the children play all day." & vbCrLf & "The old man rowed his boot." & vbCrLf)
            Assert.True(ex.Run("EngToScore.exe", "ENG-1", 1, 1, 60, waitMs:=20000))
            Dim l() As String = ex.Lines("ETest-1.scr")
            ' Each wrong word gets one star under its first letter. Typed rows carry a
            ' three-character prefix, so "wheer" is starred at column 3 and "boot" at column 25.
            Assert.Equal({"B  *", "A", "B                        *"}, {l(2).TrimEnd(), l(7).TrimEnd(), l(8).TrimEnd()})
            Assert.Contains("Lineerror:1   Allerror:3", l(10))
        End Using
    End Sub

    <Fact>
    Sub ADatabaseThatCannotOpenShowsItsMessageAndScoresNothing()
        Using ex = NewExam()
            ' Without Csfkeyin.mdb the scorer stays on its message box. Run kills it after 10
            ' seconds and returns False.
            File.Delete(Path.Combine(ex.Dir, "Csfkeyin.mdb"))
            Assert.False(ex.Run("EngToScore.exe", "ENG-1", 1, 1, 120, waitMs:=10000))
            ' The missing report shows that no scoring happened after the database failed to open.
            Assert.False(File.Exists(Path.Combine(ex.Save, "ETest-1.scr")))
        End Using
    End Sub

    <Fact>
    Sub CompareScoreKeepsTheBetterAttemptAndGetLevelHasItsBands()
        ' Score1 29.5 beats Score2 20, so Score3 and Err3 should come from attempt 1.
        Dim s As New EngScore.score_new()
        Exam.Field(s, "Score1") = 29.5 : Exam.Field(s, "Score2") = 20.0 : Exam.Field(s, "Err1") = 4.0
        s.CompareScore()
        ' 29.5 rounds to 30, level 2.
        Assert.Equal(New Object() {29.5, 4.0, 2}, {Exam.Field(s, "Score3"), Exam.Field(s, "Err3"), Exam.Field(s, "level")})
        ' A tie takes the error count of the attempt TestNo names.
        Exam.Field(s, "Score1") = 20.0 : Exam.Field(s, "Err2") = 7.0
        ' With Score1 and Score2 both at 20, setting TestNo to "2" makes CompareScore take Err2
        ' (7) rather than Err1 (4). TestNo is shared and stays "2" after this test.
        EngScore.ExamArgs.TestNo = "2"
        s.CompareScore()
        Assert.Equal(New Object() {20.0, 7.0, 1}, {Exam.Field(s, "Score3"), Exam.Field(s, "Err3"), Exam.Field(s, "level")})
        ' These are the edge values on each side of the bands: 19 is the lowest score for level 1,
        ' 30 for level 2 and 50 for level 3.
        Assert.Equal({0, 1, 1, 2, 2, 3}, {18, 19, 29, 30, 49, 50}.Select(Function(n) CInt(s.GetLevel(n))))
    End Sub

    <Fact>
    Sub UpperLowerComparesCaseAndTrimmedLength()
        Dim s As New EngScore.score_new()
        ' Words that differ only in case compare False. So do words of different length.
        Assert.False(s.upper_lower("meadow", "Meadow"))
        Assert.False(s.upper_lower("cat", "cats"))
        ' A trailing space on the second word is trimmed before comparing. A blank first word
        ' compares True even against "x".
        Assert.True(s.upper_lower("cat", "cat "))
        Assert.True(s.upper_lower(" ", "x"))
    End Sub

    <Fact>
    Sub WriteToWordsMakesRunsOfSpacesTokens()
        ' The four untyped columns are the ones write_to_words fills in.
        Dim dt As New DataTable()
        For Each c In {"line_number", "words", "ex_num", "words_number"}
            dt.Columns.Add(c)
        Next
        Dim s As New EngScore.score_new()
        s.write_to_words(4, "     ab  cd.", dt, 1)
        ' An empty line still produces one row: word 1 with a length of 0.
        s.write_to_words(5, "", dt, 1)
        ' Blank tokens are shown by their length, so the run of spaces can be checked.
        Assert.Equal({"4 1 5", "4 2 ab", "4 3 2", "4 4 cd.", "5 1 0"},
                     dt.Rows.Cast(Of DataRow).Select(Function(r) r("line_number") & " " & r("words_number") & " " & If(r("words").ToString.Trim = "", CStr(r("words").ToString.Length), r("words"))))
    End Sub

    <Fact>
    Sub TwoSpacesTypedAsOneAfterAOneLetterWordOrAtALineStartAreOneMissingMark()
        Using ex As New Exam()
            ' The paper has two spaces after the one-letter "A", and its second line starts with
            ' two spaces. The typed file drops one space in the first case and both in the second.
            Exam.WritePaper(Path.Combine(ex.Paper, "ENG-1.lib"), "We chose plan A  and it worked well for all." & vbCrLf & "  The old man rowed his boat." & vbCrLf & ".pa" & vbCrLf & "Second part." & vbCrLf)
            File.WriteAllText(Path.Combine(ex.Save, "ETEST-1"), "We chose plan A and it worked well for all." & vbCrLf & "The old man rowed his boat." & vbCrLf)
            Assert.True(ex.Run("EngToScore.exe", "ENG-1", 1, 1, 60, waitMs:=20000))
            Dim l() As String = ex.Lines("ETest-1.scr")
            ' Each case gets a single "-". One sits under the start of the double gap; the other
            ' sits at column 3, the first column after the typed row's prefix.
            Assert.Equal({l(0).IndexOf("  and"), 3}, {l(1).IndexOf("-"), l(7).IndexOf("-")})
            ' (72 - 3) / 1 minute / 5 = 13.8, which matches the score of 14.
            Assert.Equal("Score:     14 Word/Min.    Allerror:3    Allstroke:72    UseTime:1Min0Sec", l.Last())
        End Using
    End Sub

    <Fact>
    Sub ThePartlyTypedLastLineIsScoredAgainstItsOwnAnswerLineAndAttempt()
        Using ex As New Exam()
            Exam.WritePaper(Path.Combine(ex.Paper, "ENG-1.lib"), "the farmer walks to the old oak tree near the barn by the gate" & vbCrLf &
                "then he rests by the fire until the night" & vbCrLf & "and sleeps well under a quiet sky of stars" & vbCrLf & ".pa" & vbCrLf & "A second part." & vbCrLf)
            ' Test 1 skips line 2 and ends on "unders" for "under"; test 2 skips "old" and stops at "th".
            File.WriteAllText(Path.Combine(ex.Save, "ETEST-1"), "the farmer walks to the old oak tree near the barn by the gate" & vbCrLf & "and sleeps well unders" & vbCrLf)
            ' Test 2 types the part 2 line first, then part 1's first line without "old", cut off
            ' at "th".
            File.WriteAllText(Path.Combine(ex.Save, "ETEST-2"), "A second part." & vbCrLf & "the farmer walks to the oak tree near th" & vbCrLf)
            Assert.True(ex.Run("EngToScore.exe", "ENG-1", 3, 3, 60))
            ' "unders" counts the strokes of "under" on paper line 3: 22 - 6 + 5.
            Assert.StartsWith("Linestroke:21 ", ex.Lines("ETest-1.scr")(15))
            ' Only "old" is missing; test 1's star on its line 2 is not counted in test 2.
            Dim l() As String = ex.Lines("ETest-2.scr")
            ' The first and last "-" on that row are the same single mark, under the "o" of "old".
            Assert.Equal({l(6).IndexOf(" old") + 1, l(6).IndexOf(" old") + 1}, {l(7).IndexOf("-"), l(7).LastIndexOf("-")})
            Assert.Contains("Lineerror:1   Allerror:2", l(10))
        End Using
    End Sub

    <Fact>
    Sub BothTestsLinkTest2sLinesByTest2sOwnComparisons()
        ' Indexes 0 to 2 are Part1's lines and 3 to 4 are Part2's, used to build the typed files
        ' below.
        Dim l() As String = (Part1 & Part2).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Test 2 types part 2's second line twice: one duplicate-line error, as when scored alone.
        Using ex As New Exam()
            Exam.WritePaper(Path.Combine(ex.Paper, "ENG-1.lib"), Part1 & ".pa" & vbCrLf & Part2)
            File.WriteAllText(Path.Combine(ex.Save, "ETEST-1"), Part1 & Part2)
            File.WriteAllText(Path.Combine(ex.Save, "ETEST-2"), String.Join(vbCrLf, l(3), l(4), l(4), l(0), "Every morning") & vbCrLf)
            Assert.True(ex.Run("EngToScore.exe", "ENG-1", 3, 3, 120))
            Dim r() As String = ex.Lines("ETest-2.scr")
            Assert.Contains(r, Function(x) x.EndsWith("* Duplicate line"))
            ' Test 2 has 205 strokes over 2 minutes with its one duplicate-line error, giving 21.
            Assert.Equal("Score:     21 Word/Min.    Allerror:1    Allstroke:205    UseTime:2Min0Sec", r.Last())
            ' Both scores are stored, test 2 completing test 1's row.
            Assert.Equal({"33", "21", "33"}, Exam.Values(ex.Rows("select * from TestScore_Student")(0), "Score1", "Score2", "Score"))
        End Using
        ' Test 2 retypes the start of its first line and skips two lines: the retyped start goes
        ' to the first free line after the first, not to where test 1's second line fitted.
        Using ex As New Exam()
            Exam.WritePaper(Path.Combine(ex.Paper, "ENG-1.lib"), Part1 & ".pa" & vbCrLf & Part2)
            File.WriteAllText(Path.Combine(ex.Save, "ETEST-1"), String.Join(vbCrLf, l(0), l(3), l(4)) & vbCrLf)
            File.WriteAllText(Path.Combine(ex.Save, "ETEST-2"), String.Join(vbCrLf, l(3), "     Typing tests measure both speed", l(4), l(2)) & vbCrLf)
            Assert.True(ex.Run("EngToScore.exe", "ENG-1", 3, 3, 120))
            Dim r() As String = ex.Lines("ETest-2.scr")
            ' Array.IndexOf finds the report row that copies the paper's first line after a "3  "
            ' prefix. The row three below it must hold the retyped start with a "2" prefix.
            Assert.Equal("2       Typing tests measure both speed", r(Array.IndexOf(r, "3  " & l(0)) + 3))
        End Using
    End Sub

    <Fact>
    Sub ATieWhoseFirstLineFitsAnotherBetterLinksTheSecondLine()
        Using ex As New Exam()
            ' The paper's first line is a prefix of its second line. The typed file types these
            ' two lines in swapped order.
            Exam.WritePaper(Path.Combine(ex.Paper, "ENG-1.lib"), "The old man rowed the boat and" & vbCrLf & "The old man rowed the boat and sang a song." & vbCrLf & "Then he walked home slowly at night." & vbCrLf & ".pa" & vbCrLf & "Second part." & vbCrLf)
            File.WriteAllText(Path.Combine(ex.Save, "ETEST-1"), "The old man rowed the boat and sang a song." & vbCrLf & "The old man rowed the boat and" & vbCrLf & "Then he walked home slowly at night." & vbCrLf)
            Assert.True(ex.Run("EngToScore.exe", "ENG-1", 1, 1, 60, waitMs:=20000))
            Dim l() As String = ex.Lines("ETest-1.scr")
            Assert.Equal({"2  The old man rowed the boat and", "1  The old man rowed the boat and sang a song."}, {l(3), l(9)})
            Assert.Contains("Allerror:2", l.Last())
        End Using
    End Sub
End Class

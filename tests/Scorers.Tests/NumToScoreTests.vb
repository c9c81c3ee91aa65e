''' <summary>
''' Runs NumToScore.exe through Exam on a NUM-1.lib paper made of a group label followed by
''' "|"-separated number entries, with ".pa" between the two parts. The typed files NTEST-1 and
''' NTEST-2 hold one entry per line. The run-based tests check the report lines and the rows left in
''' TempScore, TestScore_Student, OfflineScore or ANS.mdb. Other tests call score_Num's
''' CompareScore, GetLevel, write_to_table and compare_word directly, using fields set through
''' Exam.Field.
''' </summary>
Public Class NumToScoreTests
    ''' <summary>
    ''' NUM-1.lib; NTEST-1 (KeyinWindow's spelling) types 8 of part 1's entries, 2 wrong (32 strokes);
    ''' NTEST-2 types 7 of part 2's, none wrong (23 strokes).
    ''' </summary>
    Shared Function NewExam() As Exam
        Dim ex As New Exam()
        ' The ".pa" line ends part 1, so test 1 is checked against G01 and G02 and test 2 against
        ' G03 and G04.
        Exam.WritePaper(Path.Combine(ex.Paper, "NUM-1.lib"), "G01|123|4567|890|12|3456" & vbCrLf & "G02|789|01|2345|678|90" & vbCrLf & ".pa" & vbCrLf &
                        "G03|111|2222|333|44|5" & vbCrLf & "G04|6|77|888|9999|00" & vbCrLf)
        ' "809" for "890" and "0" for "01" are the two wrong entries. Strokes are each length plus
        ' one: 24 + 8 = 32.
        File.WriteAllLines(Path.Combine(ex.Save, "NTEST-1"), {"123", "4567", "809", "12", "3456", "789", "0", "2345"})
        ' 3+4+3+2+1+1+2 = 16, plus 7 = 23 strokes, all correct.
        File.WriteAllLines(Path.Combine(ex.Save, "NTEST-2"), {"111", "2222", "333", "44", "5", "6", "77"})
        Return ex
    End Function

    <Fact>
    Sub Test1ScoresAndStoresATempScoreRow()
        Using ex = NewExam()
            ' 22 fits 32 strokes less 5 for each of the 2 errors. 22 over 1.5 minutes is 14.7,
            ' shown as 15. 2 of 32 is 6.25%, shown as "6 %".
            Assert.True(ex.Run("NumToScore.exe", "NUM-1", 2, 1, 90))
            Dim l() As String = ex.Lines("NTest-1.scr")
            Assert.Equal("成　　績：每分鐘擊鍵數（淨值）為       15擊", l(3))
            Assert.Equal({"32", "2", "22", "32", "6 %", "15"}, l.Skip(7).Take(6).Select(Function(x) x.Substring(x.IndexOf("：") + 1).Trim().Split(New String() {"   "}, StringSplitOptions.None)(0).Trim()))
            ' Each wrong entry gets its own row: group, entry within the group, what was typed,
            ' the answer, and "F".
            Assert.Equal({"     1       3                     809                  890      F", "     2       2                       0                   01      F"}, l.Skip(16))
            Dim r = ex.Rows("select * from TempScore")(0)
            ' TotTime comes from the 600 seconds Run passes. UseTime comes from the 90 seconds
            ' given here.
            Assert.Equal({"A123456789", "文章練習（雙）", "NUM-1-1", "NUM", "1分30秒", "10分0秒", "6", "15"},
                         Exam.Values(r, "ID", "Topic", "Tno", "Keyin", "UseTime", "TotTime", "ErrPercen", "Average"))
        End Using
    End Sub

    <Fact>
    Sub Test2ScoresIntoTempScore()
        Using ex = NewExam()
            ' Mode 1 with test 2: 23 correct strokes in one minute score 23, with a 0 error rate.
            Assert.True(ex.Run("NumToScore.exe", "NUM-1", 1, 2, 60))
            Assert.Equal("成　　績：每分鐘擊鍵數（淨值）為       23擊", ex.Lines("NTest-2.scr")(3))
            Dim r = ex.Rows("select * from TempScore")(0)
            Assert.Equal({"文章練習（單）", "NUM-1-2", "0", "23"}, Exam.Values(r, "Topic", "Tno", "ErrPercen", "Average"))
        End Using
    End Sub

    <Fact>
    Sub Mode3Test2CompletesTest1sRowAndWritesNscr()
        Using ex = NewExam()
            ' TestScore_Student ends up with one row holding both attempts. Score and Err take
            ' test 2's 23 at 0 %.
            Assert.True(ex.RunBoth("NumToScore.exe", "NUM-1", 3, 90, 60))
            Dim r = ex.Rows("select * from TestScore_Student")
            Assert.Equal(1, r.Count)
            Assert.Equal({"0102", "NUM-1", "NUM", "15", "6", "23", "0", "23", "0"}, Exam.Values(r(0), "TestNum", "Tno", "Keyin", "Score1", "Err1", "Score2", "Err2", "Score", "Err"))
            Assert.Equal({"測驗一　 = 15 字/分鐘, 錯誤率 = 6 ％", "測驗二　 = 23 字/分鐘, 錯誤率 = 0 ％", "覆核成績 = 23 字/分鐘, 錯誤率 = 0 ％"}, ex.Lines("NSCR0102").Skip(1))
        End Using
    End Sub

    <Fact>
    Sub Mode4StoresOfflineScore()
        Using ex = NewExam()
            ' Score3 and Err3 hold the chosen attempt, which is test 2 here.
            Assert.True(ex.RunBoth("NumToScore.exe", "NUM-1", 4, 90, 60))
            Dim r = ex.Rows("select * from OfflineScore")
            Assert.Equal({"0102", "NUM-1", "15", "6", "23", "23", "0"}, Exam.Values(r(0), "SessionSeatNo", "Tno", "Score1", "Err1", "Score2", "Score3", "Err3"))
        End Using
    End Sub

    <Fact>
    Sub Mode5StoresKeyinInAnsMdb()
        Using ex = NewExam()
            ' Mode 5 writes to the save folder's ANS.mdb rather than Csfkeyin.mdb.
            Assert.True(ex.RunBoth("NumToScore.exe", "NUM-1", 5, 90, 60))
            Dim r = Exam.Rows(Path.Combine(ex.Save, "ANS.mdb"), "select * from Keyin")
            Assert.Equal({"A01", "EX1", "A123456789", "NUM-1", "15", "6", "23", "23"}, Exam.Values(r(0), "ExamPlaceNo", "ExamNo", "UserID", "ExamPaperNo", "Score1", "Err1", "Score2", "Score"))
        End Using
    End Sub

    <Fact>
    Sub BothTestsWriteBothReports()
        Using ex = NewExam()
            ' At 60 seconds, test 1's 22 net strokes give 22 per minute.
            Assert.True(ex.Run("NumToScore.exe", "NUM-1", 3, 3, 60))
            Assert.Equal("成　　績：每分鐘擊鍵數（淨值）為       22擊", ex.Lines("NTest-1.scr")(3))
            Assert.Equal("成　　績：每分鐘擊鍵數（淨值）為       23擊", ex.Lines("NTest-2.scr")(3))
            ' Both results are stored, test 2 completing test 1's row.
            Dim r = ex.Rows("select * from TestScore_Student")
            Assert.Equal(1, r.Count)
            Assert.Equal({"22", "23", "23"}, Exam.Values(r(0), "Score1", "Score2", "Score"))
            ' A further mode 1 run with test number 3 leaves one TempScore row for each Tno.
            Assert.True(ex.Run("NumToScore.exe", "NUM-1", 1, 3, 60))
            Assert.Equal({"NUM-1-1 22", "NUM-1-2 23"}, ex.Rows("select * from TempScore order by Tno").Cast(Of DataRow).Select(Function(x) x("Tno") & " " & x("Average")))
        End Using
    End Sub

    <Fact>
    Sub UnderAMinuteCountsAsOneMinuteForStrokesPerMinute()
        Using ex = NewExam()
            ' The empty extra and the 20000 ms wait are passed by position.
            Assert.True(ex.Run("NumToScore.exe", "NUM-1", 1, 2, 30, "", 20000))
            Dim l() As String = ex.Lines("NTest-2.scr")
            ' Over 30 seconds, the headline shows 46, which is 23 strokes per half minute doubled.
            ' Report row 10 still reads 23.
            Assert.Equal("成　　績：每分鐘擊鍵數（淨值）為       46擊", l(3))
            Assert.Equal("23", l(10).Substring(l(10).IndexOf("：") + 1).Trim().Split(" "c)(0))
        End Using
    End Sub

    ''' <summary>Score3/Err3 after CompareScore on (Score1, Err1, Score2, Err2).</summary>
    Shared Function Compare(ByVal s1 As Double, ByVal e1 As Double, ByVal s2 As Double, ByVal e2 As Double) As String
        ' CompareScore reads Score1, Err1, Score2 and Err2 from private fields, so they are set by
        ' reflection first.
        Dim s As New NumScore.score_Num()
        Exam.Field(s, "Score1") = s1 : Exam.Field(s, "Err1") = e1 : Exam.Field(s, "Score2") = s2 : Exam.Field(s, "Err2") = e2
        s.CompareScore()
        Return Exam.Field(s, "Score3") & "/" & Exam.Field(s, "Err3")
    End Function

    <Fact>
    Sub CompareScoreChoices()
        Assert.Equal("90/9", Compare(0, 1, 90, 9))     ' a zero score loses
        Assert.Equal("0/2", Compare(0, 4, 0, 2))       ' both zero: the lower error rate
        Assert.Equal("0/4", Compare(0, 4, 0, 4))
        Assert.Equal("100/3", Compare(120, 6, 100, 3)) ' the higher score at 5% or more loses to one below 5%
        ' When both error rates are 5% or more, the higher score of 120 is kept.
        Assert.Equal("120/6", Compare(120, 6, 100, 7))
        Assert.Equal("100/2", Compare(100, 4, 100, 2)) ' equal scores: the lower error rate
    End Sub

    <Fact>
    Sub GetLevelBands()
        Dim s As New NumScore.score_Num()
        ' Each pair sits on a band edge: 80, 130 and 300 are where levels 1, 2 and 3 begin.
        Assert.Equal({0, 1, 1, 2, 2, 3}, {79, 80, 129, 130, 299, 300}.Select(Function(n) CInt(s.GetLevel(n))))
    End Sub

    <Fact>
    Sub WriteToTableNumbersGroupEntriesAndCompareCountsStrokesAndErrors()
        Using ex As New Exam()
            Dim s As New NumScore.score_Num()
            ' Only the three Integer columns default to 0, so entries that were never reached
            ' still show numbers.
            s.dtCompare = New DataTable()
            For Each c In {"gp_number", "gp_word_number", "ans_word", "stu_word"}
                s.dtCompare.Columns.Add(c)
            Next
            For Each c In {"strikes", "is_correct", "errors"}
                s.dtCompare.Columns.Add(c, GetType(Integer)).DefaultValue = 0
            Next
            ' The trailing separator lets file names be added straight onto the path. The NTest-1
            ' written there supplies the typed entries that end up in stu_word.
            NumScore.ExamArgs.SaveExamFilePath = ex.Save & Path.DirectorySeparatorChar
            File.WriteAllLines(Path.Combine(ex.Save, "NTest-1"), {"12", "3456", "7"})
            ' The group labels G01 and G12 become gp_number 1 and 12. Entries are numbered from 1
            ' within each group.
            s.write_to_table("G01|12|345" & vbCrLf & "G12|78|9" & vbCrLf, 1)
            s.compare_word()
            ' Strokes are the typed length plus one; any difference is one error; unreached entries count nothing.
            Assert.Equal({"1 1 12 12 3 1 0", "1 2 345 3456 5 0 1", "12 1 78 7 2 0 1", "12 2 9  0 0 0"},
                         s.dtCompare.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)))
        End Using
    End Sub
End Class

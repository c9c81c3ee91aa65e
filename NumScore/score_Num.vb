' Scores a keyed numeric-entry test for a candidate whose details arrive as comma-separated
' command-line arguments. set_data fills ExamArgs, opens the Csfkeyin Access database, builds the
' in-memory dtCompare table and calls ex_score. For each test scored, get_answer orders the
' decrypted answer key, write_to_table loads answer entries and the student's typed lines into
' dtCompare, compare_word marks strikes and errors, and write_log writes a .scr report and stores
' results in the tables that WindowMode selects. The Score and Err fields carry test 1's result
' into test 2's scoring, where CompareScore picks the final result.
Imports System.IO
Imports System.Data.OleDb
Imports DbConBuilder
Public Class score_Num
    Private strPara As String '參數字串
    Private number_type As Integer = 0 '程式計數器為0
    Private ex_time As Integer = 0 '考試時間為0
    Private ini_files() As String '輸入檔的字串陣列
    Private db_connection As OleDbConnection '資料庫的OLE DB物件
    Private strArray() As String '參數字串分隔後的字串陣列
    Private para2 As Integer = 5
    Private errs(2) As Double '錯誤率陣列
    Private scores(2) As Double '字數陣列
    Private sqls(2) As String 'insert sql陣列

    ''' <summary>
    ''' Holds dtCompare; the table is added to it once in set_data and reused for every test scored.
    ''' </summary>
    Dim dsMe As New DataSet
    ''' <summary>
    ''' One row per answer entry, in answer-file order; each test clears and refills it before
    ''' compare_word and write_log read it.
    ''' </summary>
    Public dtCompare As System.Data.DataTable
    ''' <summary>
    ''' Score1/Err1 hold test 1's net strokes per minute and error percent, Score2/Err2 test 2's,
    ''' and Score3/Err3 the result CompareScore chose.
    ''' </summary>
    Dim Score1 As Double
    Dim Err1 As Double
    Dim Score2 As Double
    Dim Err2 As Double
    Dim Score3 As Double
    Dim Err3 As Double
    Dim level As Integer

    Public Sub set_data()
        Dim m_Column As System.Data.DataColumn

        ' Command() returns every argument as one string, so no argument may contain a comma. At
        ' least 15 fields (indices 0 to 14) are required, or an index error is raised before
        ' anything is opened.
        strPara = Command() '取回命令列傳入的參數字串
        strArray = strPara.Split(",") '將參數字串用逗號分開

        ExamArgs.ExamPlaceNo = (strArray(0))      'A1	考區編號
        ExamArgs.ExamNo = (strArray(1))              'A2	考試編號	95-11-20-1	
        ExamArgs.ExamPaperNo = (strArray(2))      'A3	試題代號	001	
        ExamArgs.SoftVersion = (strArray(3))      'A4	試題版本	NTB5Version	
        ExamArgs.WindowMode = (strArray(4))       'A5	視窗模式	1	
        ExamArgs.UserID = (strArray(5))           'A6	身分證號
        ExamArgs.UserName = (strArray(6))         'A7	姓名
        ExamArgs.ExamIndex = (strArray(7))            'A8	試場別	01	
        ExamArgs.SeatNo = (strArray(8))               'A9	試場座號	02	
        ExamArgs.TestNo = (strArray(9))            'A10	測驗次數	1	
        ' Both times must be numeric, or CDbl throws; UseExamTime is later treated as elapsed
        ' seconds.
        ExamArgs.TotalExamTime = CDbl(strArray(10))    'A11	總測驗時間	220	
        ExamArgs.UseExamTime = CDbl(strArray(11))      'A12	已用測驗時間	1	
        ExamArgs.TestRates = (strArray(12))       'A13	噪音訊號率	10%
        ' Later code appends file names straight onto these paths, so each is made to end in a
        ' backslash: "C:\Data" becomes "C:\Data\", giving "C:\Data\001.lib" for paper 001.
        If Not strArray(13).EndsWith("\") Then    'A14	試卷檔存放路徑	C:\Data\
            ExamArgs.ExamPaperFilePath = strArray(13) + "\"
        Else
            ExamArgs.ExamPaperFilePath = strArray(13)
        End If

        If Not strArray(14).EndsWith("\") Then    'A15	評分檔存放路徑	C:\ScoreFile\
            ExamArgs.SaveExamFilePath = strArray(14) + "\"
        Else
            ExamArgs.SaveExamFilePath = strArray(14)
        End If

        '16th A16 系科	

        If strArray.Length = 16 Then
            ' The department is taken only when exactly 16 fields arrive; 15 fields, and also 17
            ' or more, fall back to the default.
            ExamArgs.Department = strArray(15)

        Else
            ExamArgs.Department = "無"
        End If


        db_connection = New OleDbConnection
        Dim builder As System.Data.Common.DbConnectionStringBuilder
        ' The scoring database is the password-protected Access file beside the executable, opened
        ' through the ACE OLE DB provider.
        builder = DbConBuilder.AccessDbConBuilder.GetBuilderWithPassword("Microsoft.ACE.OLEDB.12.0", "<EXAM_DB_PASSWORD>", AppDomain.CurrentDomain.BaseDirectory + "Csfkeyin.mdb")
        db_connection.ConnectionString = builder.ConnectionString

        '開啟資料庫連線
        Try
            db_connection.Open()
        Catch ex As Exception
            ' Returning here skips building dtCompare and scoring, so no report or score is
            ' written when the database cannot be opened.
            MessageBox.Show("資料庫開啟失敗，原因：" & ex.Message)
            '當資料庫開啟失敗則可知只有答案程式進行交卷或是存檔功能
            '並不會對Keyin的資料庫進入行寫出的動作
            Return
        End Try

        ' The integer columns default to 0, so rows the student never reached add nothing to the
        ' sums write_log computes; ans_word and stu_word stay DBNull until filled.
        dtCompare = New System.Data.DataTable("Compare")
        m_Column = New System.Data.DataColumn
        m_Column.ColumnName = "ex_number"
        m_Column.DefaultValue = 0
        m_Column.DataType = System.Type.GetType("System.Int32")
        dtCompare.Columns.Add(m_Column)

        m_Column = New System.Data.DataColumn
        m_Column.ColumnName = "gp_number"
        m_Column.DefaultValue = 0
        m_Column.DataType = System.Type.GetType("System.Int32")
        dtCompare.Columns.Add(m_Column)

        m_Column = New System.Data.DataColumn
        m_Column.ColumnName = "gp_word_number"
        m_Column.DefaultValue = 0
        m_Column.DataType = System.Type.GetType("System.Int32")
        dtCompare.Columns.Add(m_Column)

        m_Column = New System.Data.DataColumn
        m_Column.ColumnName = "ans_word"
        m_Column.DataType = System.Type.GetType("System.String")
        dtCompare.Columns.Add(m_Column)

        m_Column = New System.Data.DataColumn
        m_Column.ColumnName = "stu_word"
        m_Column.DataType = System.Type.GetType("System.String")
        dtCompare.Columns.Add(m_Column)

        m_Column = New System.Data.DataColumn
        m_Column.ColumnName = "strikes"
        m_Column.DefaultValue = 0
        m_Column.DataType = System.Type.GetType("System.Int32")
        dtCompare.Columns.Add(m_Column)

        m_Column = New System.Data.DataColumn
        m_Column.ColumnName = "is_correct"
        m_Column.DefaultValue = 0
        m_Column.DataType = System.Type.GetType("System.Int32")
        dtCompare.Columns.Add(m_Column)

        m_Column = New System.Data.DataColumn
        m_Column.ColumnName = "errors"
        m_Column.DefaultValue = 0
        m_Column.DataType = System.Type.GetType("System.Int32")
        dtCompare.Columns.Add(m_Column)


        dsMe.Tables.Add(dtCompare)


        '執行評分
        Try
            ' Scoring errors are shown rather than rethrown, so the close below still runs.
            ex_score()
        Catch ex As Exception
            MessageBox.Show(ex.ToString())
        End Try
        If db_connection.State = ConnectionState.Open Then db_connection.Close()
    End Sub

    ''' <summary>
    ''' A TestNo below 3 scores only that test. Otherwise tests 1 and 2 are scored in turn, each
    ''' only if its NTEST-n file exists in the save path.
    ''' </summary>
    Public Sub ex_score()
        Dim answer_datas As String
        Dim Student_datas As String
        ' Convert.ToInt32 rounds to the nearest integer (halves to even); this value is the
        ' divisor for the per-minute figures in write_log.
        ex_time = Convert.ToInt32(ExamArgs.UseExamTime)

        '如果只測驗一次，考回答檔案
        If ExamArgs.TestNo < 3 Then '排除重複回答
            ' TestNo is compared as a number; for TestNo 1 or 2 the key is ordered for that test
            ' and only that test's NTEST file is scored.
            answer_datas = get_answer(ExamArgs.ExamPaperFilePath & ExamArgs.ExamPaperNo & ".lib", ExamArgs.TestNo)
            Dim spath As String = ExamArgs.SaveExamFilePath & "NTEST-" & ExamArgs.TestNo
            If System.IO.File.Exists(spath) Then
                write_to_table(answer_datas, ExamArgs.TestNo)
                compare_word()
                write_log("NTest-" & ExamArgs.TestNo, ExamArgs.TestNo)
            End If
        Else
            ' Each pass clears dtCompare, so test 1's report and Score1/Err1 are finished before
            ' test 2 is compared and CompareScore runs.
            For n = 1 To 2 Step 1

                answer_datas = get_answer(ExamArgs.ExamPaperFilePath & ExamArgs.ExamPaperNo & ".lib", n)
                Dim spath As String = ExamArgs.SaveExamFilePath & "NTEST-" & n
                If System.IO.File.Exists(spath) Then
                    Student_datas = get_Student(spath)
                    write_to_table(answer_datas, n)
                    compare_word()
                    write_log("NTest-" & n, n)
                End If
            Next
        End If

    End Sub


    Public Sub CompareScore()
        ' If exactly one test scored above zero, that test wins. If both scored zero, the lower
        ' error rate wins, with ties going to test 1.
        If Score1 = 0 And Score2 > 0 Then
            Score3 = Score2
            Err3 = Err2
            Exit Sub
        End If

        If Score1 > 0 And Score2 = 0 Then
            Score3 = Score1
            Err3 = Err1
            Exit Sub
        End If

        If Score1 = 0 And Score2 = 0 Then
            If Err2 < Err1 Then
                Score3 = Score2
                Err3 = Err2
            Else
                Score3 = Score1
                Err3 = Err1
            End If
            Exit Sub
        End If

        ' A higher score wins when its error rate is under 5; otherwise a test under 5 beats one
        ' at 5 or more. Example: Score1=120, Err1=6, Score2=100, Err2=3 falls to the third branch
        ' and picks test 2 (100, 3).
        If Score1 > Score2 And Err1 < 5 Then
            Score3 = Score1
            Err3 = Err1
        ElseIf Score2 > Score1 And Err2 < 5 Then
            Score3 = Score2
            Err3 = Err2
        ElseIf Score1 > Score2 Then
            If Err1 >= 5 And Err2 < 5 Then
                Score3 = Score2
                Err3 = Err2
            Else
                Score3 = Score1
                Err3 = Err1
            End If
        ElseIf Score2 > Score1 Then
            If Err2 >= 5 And Err1 < 5 Then
                Score3 = Score1
                Err3 = Err1
            Else
                Score3 = Score2
                Err3 = Err2
            End If
        ElseIf Score1 = Score2 Then
            ' Equal scores keep the lower error rate; equal error rates keep test 1.
            If Err1 > Err2 Then
                Score3 = Score2
                Err3 = Err2
            ElseIf Err1 < Err2 Or Err1 = Err2 Then
                Score3 = Score1
                Err3 = Err1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns a level band for a net score: 80 to 129 gives 1, 130 to 299 gives 2, 300 or more
    ''' gives 3, and anything below 80 gives 0. No return type is declared, so the result is an
    ''' Object.
    ''' </summary>
    Public Function GetLevel(ByVal score As Integer)

        If (score >= 80 And score <= 129) Then
            Return (1)
        ElseIf (score >= 130 And score <= 299) Then
            Return (2)
        ElseIf score >= 300 Then
            Return (3)
        End If

        Return 0

    End Function



    ''' <summary>
    ''' p is the test number (1 or 2); student_file_name is the base of the .scr report name.
    ''' </summary>
    Public Sub write_log(ByVal student_file_name As String, ByVal p As Integer)
        Dim minute As String = ""
        Dim second As String = ""
        '分秒
        If ex_time Mod 60 <> 0 Then
            second = CStr(ex_time Mod 60)
            minute = return_str((ex_time \ 60).ToString, 3)
        Else
            minute = return_str((ex_time / 60).ToString, 3)
        End If

        'go to count the errors
        Dim strikes As Integer = dtCompare.Compute("sum(strikes)", "")
        Dim errors As Integer = dtCompare.Compute("sum(errors)", "")

        ' Each error costs five strikes; for example, 200 strikes with 3 errors gives 185. A
        ' negative result is clamped to 0.
        Dim net As Integer = strikes - errors * 5

        If net < 0 Then
            net = 0
        End If

        ' Uses exact seconds: 185 net strikes over 150 s gives 74, and 186 gives 74.4, which
        ' rounds up to 75.
        Dim net_strikes As Integer = Math.Ceiling((Convert.ToDouble(net) / Convert.ToDouble(ex_time)) * 60) '(計算／考試時間)將分鐘數整數化，並且再向大帶一級

        ' minute is the padded whole-minute string, converted here to Double, so leftover seconds
        ' are dropped. For example, 200 strikes over 150 seconds divides by 2 and gives 100. Under a
        ' minute counts as one minute.
        Dim strikes_1minute As Integer = Math.Ceiling((strikes / Math.Max(CDbl(minute), 1))) '(計算／考試時間)將分鐘數整數化，並且再向大帶一級
        ' The error rate is errors times 100 divided by strikes per minute, truncated by Int: 3
        ' errors against 100 strikes per minute gives "3". A zero divisor is avoided by reporting
        ' "0".
        Dim error_percent As String
        If strikes_1minute = 0 Then
            error_percent = "0"
        Else
            error_percent = Int((errors * 100) / strikes_1minute).ToString
        End If

        ' False overwrites any earlier report for this test, e.g. "<save path>NTest-1.scr".
        Dim writer_log As New System.IO.StreamWriter(ExamArgs.SaveExamFilePath + student_file_name + ".scr", False)


        writer_log.WriteLine("評分日期：" & DateTime.Today.ToString("yyyy/MM/dd"))
        writer_log.WriteLine("試卷編號：" & ExamArgs.ExamPaperNo)
        writer_log.WriteLine("場次座號：" & ExamArgs.ExamIndex & ExamArgs.SeatNo)
        writer_log.WriteLine("成　　績：每分鐘擊鍵數（淨值）為" & return_str(net_strikes.ToString, 9) & "擊")
        writer_log.WriteLine()
        writer_log.WriteLine("評分明細")
        If second = "" Then
            writer_log.WriteLine("測驗時間 （Ａ）：           " & minute + "分鐘")
        Else
            writer_log.WriteLine("測驗時間 （Ａ）：           " & minute & "分" & second & "秒")
        End If
        writer_log.WriteLine("總擊鍵數 （Ｂ）：" & return_str(strikes, 14))
        writer_log.WriteLine("錯誤筆數 （Ｃ）：" & return_str(errors, 14))
        writer_log.WriteLine("淨擊鍵數 （Ｄ）：" & return_str(net, 14) & "      Ｄ＝Ｂ－Ｃ＊５")

        writer_log.WriteLine("每分鐘總擊鍵數（Ｅ）：" & return_str(strikes_1minute, 9) & "      Ｅ＝Ｂ／Ａ")
        writer_log.WriteLine("擊鍵錯誤率（Ｆ）：" & return_str(error_percent, 13) & " %    Ｆ＝Ｃ／Ｅ")
        writer_log.WriteLine("每分鐘淨擊鍵數（Ｇ）：" & return_str(net_strikes.ToString, 9) & "      Ｇ＝Ｄ／Ａ")

        writer_log.WriteLine("測驗：")
        writer_log.WriteLine("　　組　　　筆            學生輸入內容             標準答案     正確")
        writer_log.WriteLine("============================================================================")

        Dim pos As Integer = 0 '小組數
        Dim bits As Integer = 0 '每小組輸入字數
        Dim rows_seen As Integer = 0

        ' Only wrong entries are listed, and listing stops at the first row the student never
        ' reached, matching compare_word's cut-off.
        For Each m_Row As Data.DataRow In dtCompare.Rows
            Dim temp_str As String = ""
            If System.DBNull.Value.Equals(m_Row("stu_Word")) Then Exit For
            If m_Row("is_correct").ToString = "0" Then
                temp_str = return_str(m_Row("gp_number").ToString, 6)
                temp_str = temp_str & return_str(m_Row("gp_word_number").ToString, 8)
                temp_str = temp_str & return_str(m_Row("stu_word").ToString, 24)
                temp_str = temp_str & return_str(m_Row("ans_word").ToString, 21)
                temp_str = temp_str & return_str("F", 7)
                writer_log.WriteLine(temp_str)
            End If
            If rows_seen <> 0 Then '跳過第一次
                ' After entry 10 of a group, a dashed line is written if that group has a wrong
                ' entry the student actually typed (strikes not 0).
                If m_Row("gp_word_number").ToString = "10" Then
                    Dim drs As Data.DataRow()
                    drs = dtCompare.Select("strikes <>0 and gp_number=" & m_Row("gp_number") & " and is_correct=0")
                    If drs.Length > 0 Then
                        writer_log.WriteLine("     ---------------------------------------------------------------")
                    End If
                End If
                rows_seen += 1
            Else '跳過第一次
                rows_seen += 1
            End If
        Next '整行擊入檢查完成

        writer_log.Close()

        ' p is the test just scored (1 or 2), also when TestNo 3 scores both in turn.
        If p = 1 Then
            ' error_percent is a string and is converted to Double here; these fields are what
            ' CompareScore and the database writes read.
            Err1 = error_percent
            Score1 = net_strikes
        ElseIf p = 2 Then
            Err2 = error_percent
            Score2 = net_strikes
        End If


        ' One command is reused across all branches below; SetParameters clears its parameters
        ' before each statement.
        Dim command As New OleDbCommand

        command.Connection = db_connection

        ' Mode 5 writes to ANS.mdb in the save path over its own connection. The later branches
        ' need modes 3, 4, 1 or 2, so the command's switched connection never reaches them.
        If ExamArgs.WindowMode = "5" Then
            ' Create a DbConnectionStringBuilder instance to build MS Access password-protected database connection string. 
            ' The default build would be MS Access unprotected database connection string
            Dim builder As System.Data.Common.DbConnectionStringBuilder = DbConBuilder.AccessDbConBuilder.GetBuilderWithPassword("Microsoft.ACE.OLEDB.12.0", "<ANSWER_DB_PASSWORD>", ExamArgs.SaveExamFilePath + "ANS.mdb")
            Dim acs_database As OleDbConnection = New OleDbConnection(builder.ConnectionString)
            command.Connection = acs_database
            Try
                acs_database.Open()

                If p = 1 Then

                    ' Test 1 replaces any row for the same place, exam, user and paper with a new
                    ' one holding only Score1 and Err1.
                    command.CommandText = "Delete * from KeyIn where ExamPlaceNo=? AND ExamNo=? AND UserID=? AND ExamPaperNo=?"
                    SetParameters(command, ExamArgs.ExamPlaceNo, ExamArgs.ExamNo, ExamArgs.UserID, ExamArgs.ExamPaperNo)
                    command.ExecuteNonQuery()

                    command.CommandText = "INSERT INTO Keyin(ExamPlaceNo,ExamNo,UserID,ExamPaperNo,Score1,Err1,ExamDate)VALUES(?,?,?,?,?,?,?)"
                    SetParameters(command, ExamArgs.ExamPlaceNo, ExamArgs.ExamNo, ExamArgs.UserID, ExamArgs.ExamPaperNo, Score1, Err1, Date.Now.ToString("yyyy/MM/dd HH:mm:ss"))

                    command.ExecuteNonQuery()
                End If

                If p = 2 Then

                    Dim myDataReader As OleDbDataReader
                    ' Test 2 reads test 1's stored result back, treating nulls as 0, so
                    ' CompareScore can choose the final score. With no stored row, test 1 counts
                    ' as zero and a row with test 2's fields is inserted.
                    command.CommandText = "SELECT * FROM Keyin WHERE ExamPlaceNo=? AND ExamNo=? and UserID=? AND ExamPaperNo=?"
                    SetParameters(command, ExamArgs.ExamPlaceNo, ExamArgs.ExamNo, ExamArgs.UserID, ExamArgs.ExamPaperNo)

                    myDataReader = command.ExecuteReader
                    If myDataReader.Read Then
                        If IsDBNull(myDataReader("Score1")) Then
                            Score1 = 0
                        Else
                            Score1 = myDataReader("Score1")
                        End If
                        If IsDBNull(myDataReader("Err1")) Then
                            Err1 = 0
                        Else
                            Err1 = myDataReader("Err1")
                        End If

                        myDataReader.Close()

                        CompareScore()

                        command.CommandText = "UPDATE Keyin SET Score2=?, Err2=?, Score=?, Err=?, ExamDate=? WHERE ExamPlaceNo=? AND ExamNo=? and UserID=? AND ExamPaperNo=?"
                        SetParameters(command, Score2, Err2, Score3, Err3, Date.Now.ToString("yyyy/MM/dd HH:mm:ss"), ExamArgs.ExamPlaceNo, ExamArgs.ExamNo, ExamArgs.UserID, ExamArgs.ExamPaperNo)

                        command.ExecuteNonQuery()

                    Else
                        myDataReader.Close()

                        Score1 = 0
                        Err1 = 0

                        CompareScore()

                        command.CommandText = "INSERT INTO Keyin(ExamPlaceNo,ExamNo,UserID,ExamPaperNo,Score2,Err2,Score,Err,ExamDate)VALUES(?,?,?,?,?,?,?,?,?)"
                        SetParameters(command, ExamArgs.ExamPlaceNo, ExamArgs.ExamNo, ExamArgs.UserID, ExamArgs.ExamPaperNo, Score2, Err2, Score3, Err3, Date.Now.ToString("yyyy/MM/dd HH:mm:ss"))

                        command.ExecuteNonQuery()

                    End If

                End If
            Catch e1 As Exception
                MessageBox.Show("T3測驗資料庫錯誤！" & e1.ToString())
            Finally
                ' The ANS.mdb connection is closed whether or not the statements succeeded.
                If acs_database.State = ConnectionState.Open Then acs_database.Close()
            End Try
        End If


        Try
            ' Mode 3 rows are keyed by user ID, session-and-seat, paper and the calendar day of
            ' TestDay. Test 1 therefore replaces only today's row for this candidate.
            If ExamArgs.WindowMode = "3" And p = 1 Then

                '模擬測驗
                command.CommandText = "DELETE FROM TestScore_Student WHERE ID=? AND TestNum=? AND Tno=? AND Format(TestDay,'yyyy/MM/dd')=?"
                SetParameters(command, ExamArgs.UserID, ExamArgs.ExamIndex & ExamArgs.SeatNo, ExamArgs.ExamPaperNo, Date.Now.ToString("yyyy/MM/dd"))
                command.ExecuteNonQuery()

                command.CommandText = "Insert Into TestScore_Student(StuName,TestNum,Tno,Score1,Err1,SubtractScore,Keyin,TestDay,ID,Localhostname) values(?,?,?,?,?,?,'NUM',?,?,?)"
                SetParameters(command, ExamArgs.UserName, ExamArgs.ExamIndex & ExamArgs.SeatNo, ExamArgs.ExamPaperNo, Score1, Err1, ExamArgs.TestRates, Date.Now.ToString("yyyy/MM/dd HH:mm:ss"), ExamArgs.UserID, System.Environment.MachineName)
                command.ExecuteNonQuery()

            ElseIf ExamArgs.WindowMode = "3" And p = 2 Then
                ' Test 2 finds today's row and copies Score1/Err1 directly, so they feed
                ' CompareScore before the update.
                command.CommandText = "select Score1,Err1 FROM TestScore_Student WHERE ID=? and Tno=? and TestNum=? AND Format(TestDay,'yyyy/MM/dd')=?"
                SetParameters(command, ExamArgs.UserID, ExamArgs.ExamPaperNo, ExamArgs.ExamIndex & ExamArgs.SeatNo, Date.Now.ToString("yyyy/MM/dd"))
                Dim myDataReader As OleDbDataReader
                myDataReader = command.ExecuteReader

                If myDataReader.Read Then

                    Score1 = myDataReader("Score1")
                    Err1 = myDataReader("Err1")
                    myDataReader.Close()

                    CompareScore()

                    command.CommandText = "UPDATE TestScore_Student SET Score2=?,Err2=?,Score=?, Err=?,Tno=? WHERE ID=? AND TestNum=? AND Tno=? AND Format(TestDay,'yyyy/MM/dd')=?"
                    SetParameters(command, CStr(Score2), CStr(Err2), CStr(Score3), CStr(Err3), ExamArgs.ExamPaperNo, ExamArgs.UserID, ExamArgs.ExamIndex & ExamArgs.SeatNo, ExamArgs.ExamPaperNo, Date.Now.ToString("yyyy/MM/dd"))
                    command.ExecuteNonQuery()
                Else

                    myDataReader.Close()

                    Score1 = 0
                    Err1 = 0

                    CompareScore()

                    Try
                        command.CommandText = "Insert Into TestScore_Student(StuName,TestNum,Tno,Score2,Err2,Score,Err,SubtractScore,Keyin,TestDay,ID,Localhostname) values(?,?,?,?,?,?,?,?,'NUM',?,?,?)"
                        SetParameters(command, ExamArgs.UserName, ExamArgs.ExamIndex & ExamArgs.SeatNo, ExamArgs.ExamPaperNo, Score2, Err2, Score3, Err3, ExamArgs.TestRates, Date.Now.ToString("yyyy/MM/dd HH:mm:ss"), ExamArgs.UserID, System.Environment.MachineName)
                        command.ExecuteNonQuery()

                    Catch ex3 As Exception
                        MessageBox.Show("模擬測驗：" & ex3.ToString())
                    End Try
                End If


                ' The NSCR summary is written only in mode 3 after test 2, once Score3/Err3 are
                ' decided.
                SaveNSCRFile()

            ElseIf ExamArgs.WindowMode = "4" And p = 1 Then
                '離線測驗
                command.CommandText = "SELECT * FROM OfflineScore WHERE SessionSeatNo=? AND Tno=?"
                SetParameters(command, ExamArgs.ExamIndex & ExamArgs.SeatNo, ExamArgs.ExamPaperNo)
                Dim ADP As New OleDbDataAdapter(command)
                Dim dt As New System.Data.DataTable
                ADP.Fill(dt)

                If dt.Rows.Count > 0 Then
                    command.CommandText = "DELETE FROM OfflineScore WHERE SessionSeatNo=? AND Tno=?"
                    SetParameters(command, ExamArgs.ExamIndex & ExamArgs.SeatNo, ExamArgs.ExamPaperNo)
                    command.ExecuteNonQuery()
                End If


                command.CommandText = "INSERT INTO OfflineScore(SessionSeatNo,Tno,Score1,Err1)VALUES(?,?,?,?)"
                SetParameters(command, ExamArgs.ExamIndex & ExamArgs.SeatNo, ExamArgs.ExamPaperNo, Score1, Err1)
                command.ExecuteNonQuery()

            ElseIf ExamArgs.WindowMode = "4" And p = 2 Then
                ' Test 2 takes test 1's values from the first matching row. With no row, test 1
                ' counts as zero and a row with only test 2's fields and the chosen result is
                ' inserted.
                command.CommandText = "SELECT * FROM OfflineScore WHERE SessionSeatNo=? AND Tno=?"
                SetParameters(command, ExamArgs.ExamIndex & ExamArgs.SeatNo, ExamArgs.ExamPaperNo)
                Dim ADP As New OleDbDataAdapter(command)
                Dim dt As New System.Data.DataTable
                ADP.Fill(dt)

                If dt.Rows.Count > 0 Then

                    Score1 = dt.Rows(0).Item("Score1")
                    Err1 = dt.Rows(0).Item("Err1")

                    CompareScore()

                    command.CommandText = "UPDATE OfflineScore SET Score2=?, Err2=?, Score3=?, Err3=? WHERE SessionSeatNo=? AND Tno=?"
                    SetParameters(command, Score2, Err2, Score3, Err3, ExamArgs.ExamIndex & ExamArgs.SeatNo, ExamArgs.ExamPaperNo)
                    command.ExecuteNonQuery()
                Else

                    Score1 = 0
                    Err1 = 0

                    CompareScore()

                    command.CommandText = "INSERT INTO OfflineScore(Score2, Err2, Score3, Err3, SessionSeatNo, Tno)VALUES(?, ?,?,?, ?, ?)"
                    SetParameters(command, Score2, Err2, Score3, Err3, ExamArgs.ExamIndex & ExamArgs.SeatNo, ExamArgs.ExamPaperNo)
                    command.ExecuteNonQuery()

                End If

            End If

        Catch ex3 As Exception
            MessageBox.Show("模擬測驗資料庫錯誤！" & ex3.ToString())
        End Try

        Try

            ' Modes 1 and 2 insert a new TempScore row for every test scored, with no delete, so
            ' rescoring adds rows.
            If (ExamArgs.WindowMode = "1" Or ExamArgs.WindowMode = "2") Then
                '練習測驗和正式考試
                Dim tempStr As String = String.Empty

                If (ExamArgs.WindowMode = "1") Then
                    tempStr = "文章練習（單）"
                ElseIf (ExamArgs.WindowMode = "2") Then
                    tempStr = "文章練習（雙）"
                End If
                ' Modes 1 and 2 store the current test's result directly, with no comparison.
                If p = 1 Then
                    Score3 = Score1
                    Err3 = Err1
                ElseIf p = 2 Then
                    Score3 = Score2
                    Err3 = Err2
                End If

                command.CommandText = "Insert into TempScore(ID,StuName,ClassName,ClassNum,Topic,Tno,Keyin,UseTime,TotTime,ErrPercen,Average,TestDate) Values (?,?,?,?,?,?,'NUM',?,?,?,?,?)"
                ' Tno is the paper plus test, e.g. "001-2". The times print as minutes and
                ' seconds: a UseExamTime of 150 gives "2分30秒".
                SetParameters(command, ExamArgs.UserID, ExamArgs.UserName, ExamArgs.Department, ExamArgs.SeatNo, tempStr, ExamArgs.ExamPaperNo & "-" & p, Int(ExamArgs.UseExamTime / 60) & "分" & (ExamArgs.UseExamTime Mod 60) & "秒", Int(ExamArgs.TotalExamTime / 60) & "分" & (ExamArgs.TotalExamTime Mod 60) & "秒", Err3, Score3, Date.Now.ToString)
                command.ExecuteNonQuery()
            End If

        Catch ex3 As Exception
            MessageBox.Show("練習模式資料庫錯誤！" & ex3.ToString())
        End Try

    End Sub

    Sub SaveNSCRFile()

        ' The file name is NSCR plus the two-digit session and seat: ExamIndex "1" and SeatNo "2"
        ' give "NSCR0102". Val turns the text into a number so "00" can pad it. An existing file
        ' is overwritten.
        Dim writer_log As New System.IO.StreamWriter(ExamArgs.SaveExamFilePath + "NSCR" & (Val(ExamArgs.ExamIndex)).ToString("00") & (Val(ExamArgs.SeatNo)).ToString("00"), False)

        writer_log.WriteLine(Val(ExamArgs.ExamIndex).ToString("00") & Val(ExamArgs.SeatNo).ToString("00") & " " & Now.ToString("yyyy/MM/dd HH:mm:ss"))
        writer_log.WriteLine("測驗一　 = " & Score1 & " 字/分鐘, 錯誤率 = " & Err1 & " ％")
        writer_log.WriteLine("測驗二　 = " & Score2 & " 字/分鐘, 錯誤率 = " & Err2 & " ％")
        writer_log.WriteLine("覆核成績 = " & Score3 & " 字/分鐘, 錯誤率 = " & Err3 & " ％")

        writer_log.Close()
        writer_log = Nothing

    End Sub

    ''' <summary>
    ''' Right-aligns str in exactly count characters. ("74", 9) gives seven spaces then "74", while
    ''' a longer string is cut to its first characters: ("1234", 3) gives "123". Callers in
    ''' write_log pass integers, which become strings implicitly.
    ''' </summary>
    Public Function return_str(ByVal str As String, ByVal count As Integer) As String
        '將str轉變成空白加上字串所組成的字串，字串的長度為count
        Dim tmp_str As String = ""
        If str.Length >= count Then
            tmp_str = str.Substring(0, count)
        Else
            tmp_str = New String(" ", count - str.Length) & str
        End If
        Return tmp_str
    End Function

    '比對
    Public Sub compare_word()
        ' Student lines are matched to answer entries by position only. The walk stops at the
        ' first row with no typed text, so later rows keep zero strikes and errors.
        For Each m_Row As Data.DataRow In dtCompare.Rows
            If System.DBNull.Value.Equals(m_Row("stu_word")) Then Exit For
            ' Strikes are one more than the characters typed: "12345" counts 6.
            m_Row("strikes") = m_Row("stu_word").ToString.Length + 1
            If m_Row("ans_word").ToString = m_Row("stu_word").ToString Then
                m_Row("is_correct") = 1
            Else
                ' A mismatch leaves is_correct at 0 and records the error count; an exact match
                ' keeps errors at 0.
                m_Row("errors") = count_errors(m_Row("ans_word").ToString, m_Row("stu_word").ToString)
                Console.WriteLine(m_Row("errors"))
            End If
        Next
    End Sub
    '計算錯字
    Public Function count_errors(ByVal ans As String, ByVal stu As String) As Integer
        ' Every length comparison returns 1, so each mismatched entry costs one error however the
        ' two strings differ.
        Dim errors As Integer = 0
        Dim accepted As Integer = 0
        If ans.Length = stu.Length Then
            errors += 1
            Return errors
        ElseIf ans.Length > stu.Length Then
            errors += 1
            Return errors
        ElseIf ans.Length < stu.Length Then
            errors += 1
            Return errors
        Else
            Return errors
        End If
    End Function

    ''' <summary>
    ''' Returns the whole file as one string.
    ''' </summary>
    Public Function get_Student(ByVal student_file As String) As String
        Dim tmp_str As String = ""
        Dim stu_file As StreamReader = New StreamReader(student_file)
        tmp_str = stu_file.ReadToEnd
        stu_file.Close()
        Return tmp_str
    End Function

    ''' <summary>
    ''' The .lib file is read whole and passed through Crypt.Decrypt before it is split.
    ''' </summary>
    Public Function get_answer(ByVal answer_file As String, ByVal iType As Integer) As String
        Dim datas As String() = Nothing
        Dim tmp_str As String = ""
        Dim ans_File As StreamReader = New StreamReader(answer_file)
        Dim ans_data As String = ans_File.ReadToEnd
        ans_File.Close()
        Dim decryptor As Crypt = New Crypt
        ans_data = decryptor.Decrypt(ans_data)

        '必須要把後面的空白字元也算到，否則每一行都會以\n開頭
        datas = ans_data.Split(New String() {".pa" & vbCrLf}, StringSplitOptions.None)

        ' The key is split at each ".pa" line into sections. Test 1 uses section 0 then 1, and
        ' test 2 the same sections swapped. Any other iType returns an empty string, and fewer
        ' than two sections raise an index error.
        If iType = 1 Then
            tmp_str &= datas(0) & datas(1)
        ElseIf iType = 2 Then
            tmp_str &= datas(1) & datas(0)
        End If

        Return tmp_str
    End Function

    Public Sub write_to_table(ByVal answer_data As String, ByVal p As Integer)
        dtCompare.Rows.Clear() ' each test is compared on its own entries (TestNo 3 scores both in turn)
        ' Lines are split on CR and the LF is stripped. Each line is a header field followed by
        ' "|"-separated entries, so "X3|123|456" gives group 3 with entry 1 "123" and entry 2
        ' "456". The header must be numeric after its first character, or CInt throws.
        Dim ans_line() As String = answer_data.Trim.Split(vbCr)
        Dim t_item As Integer = 0
        For i As Integer = 0 To ans_line.Length - 1 Step 1
            Dim items() As String = ans_line(i).Replace(vbLf, "").Split("|")
            Dim j As Integer = 0
            For j = 0 To items.Length - 1 Step 1
                If j = 0 Then
                    t_item = CInt(items(j).Substring(1))
                Else
                    Dim tmp_row As Data.DataRow = dtCompare.NewRow
                    tmp_row("gp_number") = t_item
                    tmp_row("gp_word_number") = j
                    tmp_row("ans_word") = items(j)
                    dtCompare.Rows.Add(tmp_row)
                End If
            Next
            j = 0
        Next
        '讀出學生輸入的資料
        Dim filename As String = ExamArgs.SaveExamFilePath & "NTest-" & p
        ' The typed file is read line by line into the rows in order. It must not have more lines
        ' than there are answer entries, or Rows(line) is out of range.
        Dim stu_file As StreamReader = New StreamReader(filename)
        Dim tmp_row2 As Data.DataRow = Nothing
        Dim line As Integer = 0

        Do
            If Not stu_file.EndOfStream Then
                tmp_row2 = dtCompare.Rows(line)
                tmp_row2("stu_word") = stu_file.ReadLine()
                line += 1
            Else
                stu_file.Close()
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Returns only the first line of the file, or Nothing if it is empty.
    ''' </summary>
    Public Function get_INIdata(ByVal ini_file As String) As String
        Dim reader = New StreamReader(ini_file)
        Dim tmp_str = reader.ReadLine()
        reader.Close()
        Return tmp_str
    End Function

    ''' <summary>
    ''' The SQL runs only while db_connection is open, and nothing happens otherwise; any failure is
    ''' rethrown to the caller.
    ''' </summary>
    Public Sub InsertToDB(ByVal sql As String)
        If db_connection.State = ConnectionState.Open Then

            Dim sql_command As OleDbCommand = New OleDbCommand
            sql_command.Connection = Me.db_connection
            sql_command.CommandText = sql
            Try
                sql_command.ExecuteNonQuery()
            Catch ex As Exception
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' OLE DB parameters bind by position, so values must come in the order of the "?" marks and
    ''' the names are ignored. A Nothing value is sent as an empty string, not as DBNull.
    ''' </summary>
    Private Sub SetParameters(ByVal cmd As OleDbCommand, ByVal ParamArray values() As Object)
        cmd.Parameters.Clear()
        For Each value As Object In values
            cmd.Parameters.AddWithValue("?", If(value, CObj("")))
        Next
    End Sub


End Class

' Scores a typing exam by comparing answer-key text with the candidate's typed text, word by word
' and line by line. set_data reads a comma-separated command line into ExamArgs, opens an OLE DB
' Jet database that sits next to the executable, and builds five in-memory DataTables inside one
' DataSet. It then runs ex_score and closes the connection. ex_score sends one attempt, or
' attempts 1 and 2 in turn, through the same fixed chain of steps, each keyed by the attempt
' number stored in ex_num. compare_line_words records correct and error counts for each pairing of
' answer line and student line, which check_student_compare reads back; CompareScore keeps the
' better attempt score and maps it to a level with GetLevel.
Imports System.Data.OleDb
Imports DbConBuilder

Partial Public Class score_new
#Region "變數"
    Private ex_type As Integer = 0
    Private strPara As String
    Private number_type As Integer = 0
    Private ex_time As Integer = 0
    Private ini_files() As String
    Private lib_path As String
    Private scr_path As String
    Private a_line As String = ""
    Private b_line As String = ""
    Private db_connection As OleDbConnection
    Private strArray() As String
    Private para1 As Integer
    Private para2 As Integer = 5
    ''' <summary>
    ''' Each of these arrays is declared with upper bound 2, so it holds three elements, indexes 0
    ''' to 2.
    ''' </summary>
    Private errs(2) As Double
    Private scores(2) As Double
    Private sqls(2) As String
    ''' <summary>
    ''' All five tables built in set_data are added to this one DataSet, so they share it for the
    ''' object's lifetime.
    ''' </summary>
    Private dsMe As DataSet = New DataSet()
    Public dtAnswerWords As DataTable '記錄答案字串
    Public dtAnswer As DataTable '記錄答案
    Public dtStudentWords As DataTable '記錄考生字串
    Public dtStudent As DataTable '記錄考生
    Public dtCompare As DataTable '記錄比對計算成績
    Public dtCompareDetail As DataTable '記錄比對輸出成績
    Private total_rows As Integer = 0 '整頁答案長度
#End Region

    Private Score1 As Double '第一次試打成績
    Private Err1 As Double '第一次試打錯誤數
    Private Score2 As Double '第二次試打成績
    Private Err2 As Double '第二次試打錯誤數
    Private Score3 As Double '正式考試過錄成績
    Private Err3 As Double '正式考試過錄錯誤數
    Private level As Integer '級別 1、2、3

    ''' <summary>
    ''' Needs at least 15 comma-separated fields from Command(), because indexes 0 to 14 are read
    ''' unconditionally. A shorter list throws an IndexOutOfRangeException before the database is
    ''' opened. The split is on every comma, so a comma inside a value shifts all later fields by
    ''' one.
    ''' </summary>
    Public Sub set_data()
        strPara = Command()
        strArray = strPara.Split(","c)
        ExamArgs.ExamPlaceNo = strArray(0)
        ExamArgs.ExamNo = strArray(1)
        ExamArgs.ExamPaperNo = strArray(2)
        ExamArgs.SoftVersion = strArray(3)
        ExamArgs.WindowMode = strArray(4)
        ExamArgs.UserID = strArray(5).Trim()
        ExamArgs.UserName = strArray(6).Trim()
        ExamArgs.ExamIndex = strArray(7)
        ExamArgs.SeatNo = strArray(8)
        ExamArgs.TestNo = strArray(9)
        ' CDbl throws on text that is not numeric, which also stops set_data before any table
        ' exists.
        ExamArgs.TotalExamTime = CDbl(strArray(10))
        ExamArgs.UseExamTime = CDbl(strArray(11))
        ExamArgs.TestRates = strArray(12)
        ' 客制化項目 : 調整考試時間
        If ExamArgs.WindowMode = "3" And ExamArgs.TotalExamTime = 840 Then
            ' Only the pair WindowMode "3" with a total of 840 is rewritten; both total and used
            ' time become 600. VB's And evaluates both comparisons here.
            ExamArgs.TotalExamTime = 600
            ExamArgs.UseExamTime = 600
        End If
        ' Both folder paths are forced to end in a backslash so that ex_score can append file
        ' names directly. For example, "D:\exam" becomes "D:\exam\", and the paper file then
        ' becomes "D:\exam\" & ExamPaperNo & ".lib".
        If strArray(13).EndsWith("\") = False Then
            ExamArgs.ExamPaperFilePath = strArray(13) & "\"
        Else
            ExamArgs.ExamPaperFilePath = strArray(13)
        End If
        If strArray(14).EndsWith("\") = False Then
            ExamArgs.SaveExamFilePath = strArray(14) & "\"
        Else
            ExamArgs.SaveExamFilePath = strArray(14)
        End If

        ' Only a list of exactly 16 fields supplies Department; 15 fields, or 17 or more, give
        ' "無".
        If strArray.Length = 16 Then
            ExamArgs.Department = strArray(15)
        Else
            ExamArgs.Department = "無"
        End If

        ' The connection string is built from a Jet 4.0 provider, a database file in the
        ' application's startup folder, and a database password property.
        db_connection = New OleDbConnection
        Dim mCon As New OleDbConnectionStringBuilder
        mCon.Provider = "Microsoft.Jet.OLEDB.4.0"
        mCon.DataSource = Application.StartupPath & "\Csfkeyin.mdb"
        mCon.Add("Jet OLEDB:Database Password", "<DB_PASSWORD>")
        db_connection.ConnectionString = mCon.ConnectionString
        Try
            ' If opening fails, the message is shown and the method returns before any table is
            ' created or ex_score runs, so the public DataTable fields stay Nothing.
            db_connection.Open()
        Catch ex As Exception
            MessageBox.Show("資料庫開啟失敗，原因：" & ex.Message)
            Exit Sub
        End Try
        '設定Compare
        dtCompare = New DataTable("Compare")
        ' A fresh DataColumn is created before each Add, because one column object cannot be added
        ' to a table twice or belong to two tables. dtCompare gets one row per pairing of answer
        ' line and student line for an attempt; line_words holds the count of non-blank answer
        ' words on that answer line.
        Dim dcMe = New DataColumn
        dcMe.ColumnName = "ans_line_number"
        dcMe.DefaultValue = 0
        dcMe.DataType = Type.GetType("System.Int32")
        dtCompare.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "stu_line_number"
        dcMe.DefaultValue = 0
        dcMe.DataType = Type.GetType("System.Int32")
        dtCompare.Columns.Add(dcMe)

        dcMe = New DataColumn
        dcMe.ColumnName = "ex_num"
        dcMe.DataType = Type.GetType("System.String")
        dtCompare.Columns.Add(dcMe)

        dcMe = New DataColumn
        dcMe.ColumnName = "word_errors"
        dcMe.DefaultValue = 0
        dcMe.DataType = Type.GetType("System.Int32")
        dtCompare.Columns.Add(dcMe)

        dcMe = New DataColumn
        dcMe.ColumnName = "word_corrects"
        dcMe.DefaultValue = 0
        dcMe.DataType = Type.GetType("System.Int32")
        dtCompare.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "line_words"
        dcMe.DefaultValue = 0
        dcMe.DataType = Type.GetType("System.Int32")
        dtCompare.Columns.Add(dcMe)
        dsMe.Tables.Add(dtCompare)
        '設定Answer_words
        dtAnswerWords = New DataTable("AnswerWords")
        ' compare_line_words reads this table's words, line_number and ex_num columns to get the
        ' answer words of one line, in row order.
        dcMe = New DataColumn
        dcMe.ColumnName = "words"
        dcMe.DataType = Type.GetType("System.String")
        dtAnswerWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "words_number"
        dcMe.DataType = Type.GetType("System.Int32")
        dtAnswerWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "word_compare"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtAnswerWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "word_compare_s"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtAnswerWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "line_number"
        dcMe.DataType = Type.GetType("System.Int32")
        dtAnswerWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "stu_line_number"
        dcMe.DataType = Type.GetType("System.Int32")
        dtAnswerWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "ex_num"
        dcMe.DataType = Type.GetType("System.String")
        dtAnswerWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "a_line"
        dcMe.DataType = Type.GetType("System.String")
        dtAnswerWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "stu_words_number"
        dcMe.DataType = Type.GetType("System.Int32")
        dtAnswerWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "b_line"
        dcMe.DataType = Type.GetType("System.String")
        dtAnswerWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "error"
        dcMe.DefaultValue = 0
        dcMe.DataType = Type.GetType("System.Int32")
        dtAnswerWords.Columns.Add(dcMe)
        dsMe.Tables.Add(dtAnswerWords)
        '設定Student_words
        dtStudentWords = New DataTable("StudentWords")
        ' compare_line_words takes a student line's words from this table, filtered by line_number
        ' and ex_num, and walks them with a cursor.
        dcMe = New DataColumn
        dcMe.ColumnName = "words"
        dcMe.DataType = Type.GetType("System.String")
        dtStudentWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "words_number"
        dcMe.DataType = Type.GetType("System.Int32")
        dtStudentWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "word_compare"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtStudentWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "line_number"
        dcMe.DataType = Type.GetType("System.Int32")
        dtStudentWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "ex_type"
        dcMe.DataType = Type.GetType("System.String")
        dtStudentWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "ex_num"
        dcMe.DataType = Type.GetType("System.String")
        dtStudentWords.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "b_line"
        dcMe.DataType = Type.GetType("System.String")
        dtStudentWords.Columns.Add(dcMe)
        dsMe.Tables.Add(dtStudentWords)
        '設定Answer
        dtAnswer = New DataTable("Answer")
        dcMe = New DataColumn
        dcMe.ColumnName = "line_words"
        dcMe.DataType = Type.GetType("System.String")
        dtAnswer.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "line_number"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtAnswer.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "is_paragraph_last_line"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtAnswer.Columns.Add(dcMe)
        ' line_compare is read by check_line_reverse to find two answer lines that point at each
        ' other. check_student_compare treats a value of 0 as an answer line that is still
        ' available.
        dcMe = New DataColumn
        dcMe.ColumnName = "line_compare"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtAnswer.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "line_word_errors"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtAnswer.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "line_errors"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtAnswer.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "line_strikes"
        dcMe.DataType = Type.GetType("System.Int32")
        dtAnswer.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "get_strikes"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtAnswer.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "line_extra_data"
        dcMe.DataType = Type.GetType("System.String")
        dtAnswer.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "is_src"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtAnswer.Columns.Add(dcMe)
        ' is_reverse is set to 1 by check_line_reverse on the first line of such a mutually
        ' pointing pair.
        dcMe = New DataColumn
        dcMe.ColumnName = "is_reverse"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtAnswer.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "ex_num"
        dcMe.DataType = Type.GetType("System.String")
        dtAnswer.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "is_last_line"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtAnswer.Columns.Add(dcMe)
        dsMe.Tables.Add(dtAnswer)
        '設定Student
        dtStudent = New DataTable("Student")
        dcMe = New DataColumn
        dcMe.ColumnName = "line_words"
        dcMe.DataType = Type.GetType("System.String")
        dtStudent.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "line_number"
        dcMe.DataType = Type.GetType("System.Int32")
        dtStudent.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "line_strikes"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtStudent.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "ex_type"
        dcMe.DataType = Type.GetType("System.String")
        dtStudent.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "ex_num"
        dcMe.DataType = Type.GetType("System.String")
        dtStudent.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "line_errors"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtStudent.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "line_compare"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtStudent.Columns.Add(dcMe)
        dcMe = New DataColumn
        dcMe.ColumnName = "is_last_line"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtStudent.Columns.Add(dcMe)
        ' check_student_compare treats a student line with is_use=1 as already taken and never
        ' picks it again.
        dcMe = New DataColumn
        dcMe.ColumnName = "is_use"
        dcMe.DataType = Type.GetType("System.Int32")
        dcMe.DefaultValue = 0
        dtStudent.Columns.Add(dcMe)
        dsMe.Tables.Add(dtStudent)
        ' Any exception from the scoring chain is shown with its full text; because it is caught
        ' here, the connection close below still runs.
        Try
            ex_score()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
        If db_connection.State = ConnectionState.Open Then db_connection.Close()

    End Sub
    ''' <summary>
    ''' A TestNo below 3 scores only that attempt. Any other value scores attempts 1 and 2 in turn,
    ''' each with its own student file.
    ''' </summary>
    Public Sub ex_score()
        ex_time = Convert.ToInt32(ExamArgs.UseExamTime)
        If ExamArgs.TestNo < 3 Then
            Dim mAnswer As String = get_answer(ExamArgs.ExamPaperFilePath & ExamArgs.ExamPaperNo & ".lib", CInt(ExamArgs.TestNo))
            ' Only this branch stops when get_answer returns Nothing; the student file is then not
            ' read at all.
            If mAnswer Is Nothing Then Exit Sub
            ' The student file is named "ETest-" plus the attempt number, with no extension, in
            ' SaveExamFilePath.
            Dim mFileName As String = ExamArgs.SaveExamFilePath & "ETest-" & ExamArgs.TestNo
            Dim mStudent As String = get_Student(mFileName)
            ' Each step receives the same attempt number, which the shown steps use as their
            ' ex_num filter. This lets rows of both attempts share the tables without mixing. The
            ' steps run in this fixed order for each attempt.
            write_to_table(mAnswer, mFileName, CInt(ExamArgs.TestNo))
            compare_line_words(CInt(ExamArgs.TestNo))
            check_student_number(CInt(ExamArgs.TestNo))
            check_last_line(CInt(ExamArgs.TestNo))
            compare_words_from_answer(CInt(ExamArgs.TestNo))
            check_line_compare_0(CInt(ExamArgs.TestNo))
            check_blank_duplicate_line(CInt(ExamArgs.TestNo))
            add_blank_strikes(CInt(ExamArgs.TestNo))
            write_log("ETest-" & ExamArgs.TestNo, CInt(ExamArgs.TestNo))
        Else
            Dim mResult As String
            Dim i As Integer = 1
            ' Do ... Loop While tests at the end, so the body runs for i = 1 and then i = 2.
            Do
                mResult = get_answer(ExamArgs.ExamPaperFilePath & ExamArgs.ExamPaperNo & ".lib", i)
                Dim mFileName As String = ExamArgs.SaveExamFilePath & "ETest-" & i
                Dim mStudent As String = get_Student(mFileName)
                write_to_table(mResult, mFileName, i)
                compare_line_words(i)
                check_student_number(i)
                check_last_line(i)
                compare_words_from_answer(i)
                check_line_compare_0(i)
                check_blank_duplicate_line(i)
                add_blank_strikes(i)
                write_log("ETest-" & i, i)
                i = i + 1
            Loop While i <= 2
        End If
    End Sub

    ''' <summary>
    ''' The higher score becomes Score3 and brings its own error count into Err3. For example,
    ''' Score1 = 45.6 and Score2 = 30 give Score3 = 45.6 and Err3 = Err1; CInt rounds 45.6 to 46,
    ''' and GetLevel returns level 2. CInt uses round-half-to-even, so 29.5 becomes 30 (level 2)
    ''' while 28.5 becomes 28 (level 1).
    ''' </summary>
    Public Sub CompareScore()
        If Score1 > Score2 Then
            Score3 = Score1
            Err3 = Err1
            level = GetLevel(CInt(Score3))
        ElseIf Score1 < Score2 Then
            Score3 = Score2
            Err3 = Err2
            level = GetLevel(CInt(Score3))
        ElseIf Score1 = Score2 Then
            ' On a tie, the error count comes from attempt 1 when TestNo names it, and from
            ' attempt 2, whose score Score3 takes, for any other TestNo.
            Score3 = Score2

            If ExamArgs.TestNo = "1" Then
                Err3 = Err1
            Else
                Err3 = Err2
            End If
            level = GetLevel(CInt(Score3))
        End If
    End Sub

    ''' <summary>
    ''' Maps an integer score to 1 for 19 to 29, 2 for 30 to 49, and 3 for 50 or more; any score
    ''' below 19, including negatives, gives 0. The result is returned as a boxed Integer in an
    ''' Object.
    ''' </summary>
    Public Function GetLevel(ByVal score As Integer) As Object
        If score >= 19 And score <= 29 Then
            Return 1
        ElseIf score >= 30 And score <= 49 Then
            Return 2
        ElseIf score >= 50 Then
            Return 3
        End If
        Return 0
    End Function

    Public Sub check_line_reverse(ByVal p As Integer)
        Dim mMax As Integer = dtAnswer.Compute("Max(line_number)", "ex_num=" & p)
        For i As Integer = 1 To mMax
            Dim mDRR() As DataRow = dtAnswer.Select("ex_num=" & p & " and line_number=" & i)
            If mDRR(0).Item("line_compare") = i + 1 Then
                Dim mDRX() As DataRow = dtAnswer.Select("ex_num=" & p & " and line_number=" & (i + 1))
                If mDRX.Length > 0 Then
                    If mDRX(0).Item("line_compare") = i Then
                        mDRR(0).Item("is_reverse") = 1
                        ' Moving i forward here, together with the For step, skips line i+1 so the
                        ' same pair is not examined again from its other side.
                        i = i + 1
                        If i = mMax Then
                            Exit For
                        End If
                    End If
                End If
            End If
        Next

    End Sub
    Public Sub compare_line_words(ByVal p As Integer)
        '比對答案串每行的字數 與 考生每行的字數
        Dim mARRs As DataRow() = dtAnswer.Select("ex_num=" & p)
        For Each mDRA As DataRow In mARRs
            Dim mA_group As String = "line_number=" & mDRA("line_number") & " and ex_num=" & p
            Dim mARR() As DataRow = dtAnswerWords.Select(mA_group) '具有該行下的答案字串
            ' Answer words whose trimmed text is empty are left out of this count, so a line of
            ' five words plus two blank entries gives line_words = 4.
            Dim mANS_number As Integer = 0
            For j As Integer = 0 To mARR.Length - 1
                If mARR(j).Item("words").ToString.Trim = "" Then
                Else
                    mANS_number = mANS_number + 1
                End If
            Next
            '掃描所有考行
            For Each mDRS As DataRow In dtStudent.Rows
                Dim mDRC As DataRow = dtCompare.NewRow
                mDRC("ans_line_number") = mDRA("line_number")
                mDRC("stu_line_number") = mDRS("line_number")
                mDRC("ex_num") = p
                mDRC("line_words") = mANS_number
                Dim k_w_error As Integer = 0
                Dim s_group As String = "line_number=" & mDRS("line_number") & " and ex_num=" & p
                Dim mSRR() As DataRow = dtStudentWords.Select(s_group) '取得考生該行下的字串陣列
                Dim s_index As Integer = 0 '記錄考生字串陣列的指標 從0開始
                ' The answer words are walked in order against a cursor (s_index) into the student
                ' words. When the student words run out, the loop ends, and the remaining answer
                ' words count as neither correct nor wrong.
                For i As Integer = 0 To mARR.Length - 1
                    Dim mWord As String = mARR(i).Item("words").ToString
                    Dim mWord2 As String = ""
                    If s_index > mSRR.Length - 1 Then Exit For
                    '改寫 不只往下一個比對
                    mWord2 = mSRR(s_index).Item("words").ToString
                    '經由相同的字找到
                    If mWord <> mWord2 Then
                        ' When the words differ, get_student_wordByCompare supplies a student-word
                        ' index, or -1. A result of -1 sets mWord2 to "", which keeps the cursor
                        ' where it is.
                        Dim new_index As Integer = get_student_wordByCompare(mSRR, mWord, s_index)
                        If new_index <> -1 Then
                            ' A match from get_student_wordByCompare is used only if it lies fewer
                            ' than 10 student words from the current position. A farther match is
                            ' ignored and the current student word is compared instead.
                            If Math.Abs(new_index - s_index) < 10 Then
                                s_index = new_index
                                mWord2 = mSRR(new_index).Item("words").ToString
                            Else
                                mWord2 = mSRR(s_index).Item("words").ToString
                            End If
                        Else
                            mWord2 = ""
                        End If
                    End If

                    '判斷是否符合條件
                    If mWord = " " Or mWord = "     " Or mWord = "  " Then
                    Else
                        '若不相同，檢查是否為大小寫問題
                        If upper_lower(mWord, mWord2) = False Then
                            '檢查下1至9個字是否有相同 與此處不同之字 若有 則以此處為主跳過
                            Dim ao As Integer = 0
                            ' Searches forward from answer word i for a word that equals the
                            ' student word, within 9 positions of i. On the first hit the student
                            ' word counts as correct and i jumps to that position, so the answer
                            ' words skipped in between add no error. For example, with answer
                            ' words "a b c d", i at "a" and the student word "c", j = 2 is found,
                            ' word_corrects rises by 1, and the outer loop continues at "d".
                            For j As Integer = i To mARR.Length - 1
                                ' Equals on the boxed column value is an ordinal, case-sensitive
                                ' string comparison; a word that differs only in case does not
                                ' match here.
                                If mARR(j).Item("words").Equals(mWord2) And Math.Abs(j - i) < 10 Then
                                    ao = ao + 1
                                End If
                                If ao > 0 Then
                                    mDRC.Item("word_corrects") += 1
                                    i = j
                                    Exit For
                                End If
                            Next
                            '沒有相同 寫入錯誤數
                            If ao = 0 Then
                                ' word_errors is overwritten with the running count, so after the
                                ' loop it holds the line's total; a line with no errors keeps the
                                ' default 0.
                                k_w_error = k_w_error + 1
                                mDRC("word_errors") = k_w_error
                            End If
                        Else '比對無大小寫問題，把正確字數加1
                            mDRC.Item("word_corrects") += 1
                        End If
                    End If
                    ' The cursor moves only when a student word was taken. Blank answer words made
                    ' of 1, 2 or 5 spaces are never scored, yet they still advance the cursor
                    ' whenever mWord2 is not empty.
                    If mWord2 <> "" Then
                        s_index = s_index + 1
                    End If
                Next
                ' One row is added for every student row, even one with no words, in which case
                ' its counts stay at their defaults of 0.
                dtCompare.Rows.Add(mDRC)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Returns True only when the student line is not yet marked is_use=1 and no still-available
    ''' answer line (line_compare=0) gives this student line more correct words than correct. For
    ''' example, with correct = 5 and pairings worth 5 and 7, the result is False if the answer line
    ''' worth 7 is still available, and True if only the one worth 5 is. If no pairing reaches
    ''' correct at all, the result is False.
    ''' </summary>
    Public Function check_student_compare(ByVal correct As Integer, ByVal stu_line_number As Integer, ByVal p As Integer) As Boolean
        '確認是否為student中重打的行 若是，則不判斷
        Dim mdrs As DataRow()
        Dim s_group As String = "line_number=" & stu_line_number & " and ex_num=" & p & " and is_use=1"
        mdrs = dtStudent.Select(s_group)
        If mdrs.Length > 0 Then
            Return False
        End If
        '檢查其他行的正確字數是否比目前行的正確字數多 若為true代表有其他行的正確字數比目前行的正確字數多 回報答案時會以找到的答案行為主 找不到則此行被判定不作答 為N 所以回傳false
        Dim s2_group As String = "stu_line_number=" & stu_line_number & " and ex_num=" & p & " and word_corrects>=" & correct
        mdrs = dtCompare.Select(s2_group) '格式正確的行之字數比對資料
        Dim max_corrects As Integer = 0
        Dim ans_line_number_max As Integer = 0
        If mdrs.Length > 0 Then
            For j As Integer = 0 To mdrs.Length - 1 '掃描有比本行正確數多的行
                If mdrs(j).Item("word_corrects") > max_corrects Then
                    ' Only answer lines that still have line_compare = 0 can raise max_corrects.
                    ' If none qualify, max_corrects stays 0 and the function returns True.
                    Dim D_s As String = "line_Number=" & mdrs(j).Item("ans_line_Number").ToString & " and line_compare=0"
                    Dim mDRr As DataRow() = dtAnswer.Select(D_s)
                    If mDRr.Length > 0 Then
                        max_corrects = mdrs(j).Item("word_corrects")
                        ans_line_number_max = mdrs(j).Item("ans_line_Number")
                    End If
                End If
            Next
            If max_corrects > correct Then
                Return False
            Else
                Return True
            End If
        Else '不為有正確字數的行，則為不動作之行 此時不判斷改行
            Return False
        End If
    End Function
#Region "test"
    ''' <summary>
    ''' Reads the Student rows whose ex_num equals p and walks their indexes. It writes no table,
    ''' field or other state.
    ''' </summary>
    Public Sub test(ByVal p As Integer)
        Dim mDRSs() As DataRow = dtStudent.Select("ex_num=" & p)
        For j As Integer = 0 To mDRSs.Length - 1
        Next
    End Sub
#End Region

End Class

' Builds a typing report for one exam pass and stores that pass's score. write_log walks the
' source answer lines of pass p in line order and pairs each one with the student line or lines
' compared against it. For each pairing it writes to a .scr text file an answer row, an "A" marker
' row, a "B" marker row, the student's text and running stroke and error totals. The totals give a
' words-per-minute score, rounded up into Score1 or Score2. Depending on ExamArgs.WindowMode and
' p, the scores then go to one of several OleDb tables; on pass 2 the stored pass-1 values are
' read back into Score1 and Err1 before CompareScore is called, and Score3 and Err3 are saved with
' them.
Imports System.IO
Partial Public Class score_new

    ''' <summary>
    ''' Expects dtAnswer, dtAnswerWords, dtStudent and dtStudentWords to already hold the compared
    ''' rows for pass p, and ex_time, para2 and total_rows to be set.
    ''' </summary>
    Sub write_log(ByVal student_file_name As String, ByVal p As Integer)
        ' The file is opened with append set to False, so a rerun for the same student_file_name
        ' overwrites the earlier report. The path is plain concatenation, so
        ' ExamArgs.SaveExamFilePath must already end with a directory separator.
        Dim strWriter As New StreamWriter(ExamArgs.SaveExamFilePath & student_file_name & ".scr", False)

        Dim myview, myview1 As DataView

        ' line_total_stroke_count sums strokes (printed as Allstroke) and line_total_error_count sums
        ' errors (Allerror). Both start at 0.
        Dim line_total_stroke_count, line_total_error_count, line_c_errors As Integer
        Dim score As Double
        line_total_error_count = 0

        myview = dtAnswer.DefaultView
        ' myview is the table's DefaultView, so this filter and sort stay on dtAnswer.DefaultView
        ' after the method returns. Only is_src=1 rows, the answer's own lines for this pass, are
        ' walked; is_src=0 rows are picked up per line further down.
        myview.RowFilter = "is_src=1 and ex_num=" & p
        myview.Sort = "line_number asc"

        Dim i As Integer
        Dim my_aline, my_bline, myline As String
        Dim drA, drB, drC As DataRow()
        Dim abline As String
        'write std answer

        For i = 0 To myview.Count - 1
            ' Each marker row starts with its letter and two spaces. Text rows begin with a line
            ' number padded to three characters, so the columns line up.
            my_aline = "A  "
            my_bline = "B  "
            myline = ""
            'CHECK LINE IS THE SAME
            If myview.Item(i)("line_number").ToString <> myview.Item(i)("line_compare").ToString Then
                drB = dtStudent.Select("ex_num=" & p & " and line_number=" & myview.Item(i)("line_number").ToString)
                If drB.Length > 0 Then

                End If
                If myview.Item(i)("line_extra_data").ToString.IndexOf("Loss") > -1 Then
                    strWriter.WriteLine(myview.Item(i)("line_number").ToString & "  " & myview.Item(i)("line_words").ToString)
                    drC = dtAnswerWords.Select("line_number=" & myview.Item(i)("line_number").ToString & " and ex_num=" & p)
                    ' On a lost line, each word row with a non-empty a_line marker counts as one
                    ' error, and the whole answer line is charged as strokes.
                    line_c_errors = 0
                    For j As Integer = 0 To drC.Length - 1
                        If drC(j).Item("a_line").ToString = "" Then
                            my_aline &= New String(" ", drC(j).Item("words").ToString.Length)
                        Else
                            ' The marker is followed by the word's length minus one in spaces. For
                            ' a one-character marker this keeps the row aligned, with the marker
                            ' under the word's first letter: marker "X" under "hello" adds "X" and
                            ' four spaces.
                            my_aline &= drC(j).Item("a_line").ToString & New String(" ", drC(j).Item("words").ToString.Length - 1)
                            line_c_errors = line_c_errors + 1
                        End If

                    Next
                    strWriter.WriteLine(my_aline)
                    strWriter.WriteLine("B")

                    ' No student text exists for a lost line, so the "B" row is followed only by
                    ' the line number.
                    strWriter.WriteLine(myview.Item(i)("line_number"))
                    line_total_error_count = line_total_error_count + line_c_errors
                    ' Five leading spaces are not charged. A line of five spaces plus "Hello" has
                    ' length 10 and is charged 10 + 1 - 5 = 6 strokes.
                    If myview.Item(i)("line_words").ToString.StartsWith("     ") Then
                        line_total_stroke_count = line_total_stroke_count + (myview.Item(i)("line_words").ToString.Length + 1 - 5)
                        strWriter.WriteLine("Linestroke:" & myview.Item(i)("line_words").ToString.Length + 1 - 5 & "   Allstroke:" & line_total_stroke_count & "   Lineerror:" & line_c_errors & "   Allerror:" & line_total_error_count & "  - Loss Line")
                    Else
                        line_total_stroke_count = line_total_stroke_count + (myview.Item(i)("line_words").ToString.Length + 1)
                        strWriter.WriteLine("Linestroke:" & myview.Item(i)("line_words").ToString.Length + 1 & "   Allstroke:" & line_total_stroke_count & "   Lineerror:" & line_c_errors & "   Allerror:" & line_total_error_count & "  - Loss Line")
                    End If
                End If

            End If
            ' drA holds the student lines compared against this answer line. With none, nothing
            ' more is written for the line, including its extra is_src=0 rows below, and the walk
            ' stops if the line is flagged as last.
            drA = dtStudent.Select("line_compare=" & myview.Item(i)("line_number") & " and ex_num=" & p)
            If drA.Length = 0 Then
                If myview.Item(i)("is_last_line").ToString = "1" Then
                    Exit For
                Else
                    Continue For
                End If
            Else
                ' Two spaces after a one-digit line number and one after a two-digit number make
                ' the text start in the same column.
                If CInt(myview.Item(i)("line_number").ToString) <= 9 Then
                    strWriter.WriteLine(myview.Item(i)("line_number").ToString & "  " & myview.Item(i)("line_words").ToString)
                Else
                    strWriter.WriteLine(myview.Item(i)("line_number").ToString & " " & myview.Item(i)("line_words").ToString)
                End If

                ' Prefers the answer word rows tied to this student line (stu_line_number equals
                ' line_compare). If there are none, it falls back to every word row of the answer
                ' line, built the same way.
                drC = dtAnswerWords.Select("stu_line_number=" & myview.Item(i)("line_compare").ToString & " and line_number=" & myview.Item(i)("line_number").ToString & " and ex_num=" & p)
                If drC.Length > 0 Then
                    '取得原始段落文字
                    For j As Integer = 0 To drC.Length - 1
                        If drC(j).Item("a_line").ToString = "" Then
                            my_aline &= New String(" ", drC(j).Item("words").ToString.Length)
                        Else
                            my_aline &= drC(j).Item("a_line").ToString & New String(" ", drC(j).Item("words").ToString.Length - 1)
                        End If
                    Next
                Else
                    drC = dtAnswerWords.Select("line_number=" & myview.Item(i)("line_number").ToString & " and ex_num=" & p)
                    For j As Integer = 0 To drC.Length - 1
                        If drC(j).Item("a_line").ToString = "" Then
                            my_aline &= New String(" ", drC(j).Item("words").ToString.Length)
                        Else
                            my_aline &= drC(j).Item("a_line").ToString & New String(" ", drC(j).Item("words").ToString.Length - 1)
                        End If
                    Next
                End If
                ' The line's error cost is line_word_errors plus line_errors from the answer row.
                ' The same sum is printed as Lineerror at the end of the line.
                line_total_error_count = line_total_error_count + CInt(myview.Item(i)("line_word_errors").ToString) + CInt(myview.Item(i)("line_errors").ToString)
                drB = dtStudent.Select("line_compare=" & myview.Item(i)("line_number") & " and ex_num=" & p)


                'write student answer

                strWriter.WriteLine(my_aline)
                abline = ""
                ' A line_compare of 0 or less means there is no student line to show, so only the
                ' bare "B  " row is written. Otherwise the student row whose line_number equals
                ' line_compare supplies the text and the b_line markers.
                If CInt(myview.Item(i)("line_compare").ToString) > 0 Then
                    drB = dtStudent.Select("ex_num=" & p & " and line_number=" & CInt(myview.Item(i)("line_compare").ToString))
                    If drB.Length > 0 Then
                        ' myview1 is dtStudentWords.DefaultView, so its filter is shared and is
                        ' set again each time it is needed. Ordering by words_number rebuilds the
                        ' typed line word by word.
                        myview1 = dtStudentWords.DefaultView
                        myview1.RowFilter = "line_number=" & drB(0)("line_number").ToString & " and ex_num=" & p
                        myview1.Sort = "words_number asc"
                        If CInt(drB(0)("line_number").ToString) <= 9 Then
                            myline = myline & drB(0)("line_number").ToString & "  "
                        Else
                            myline = myline & drB(0)("line_number").ToString & " "
                        End If
                        For k As Integer = 0 To myview1.Count - 1
                            myline &= myview1.Item(k)("words").ToString
                            If myview1.Item(k)("b_line").ToString = "" Then
                                my_bline &= New String(" ", myview1.Item(k)("words").ToString.Length)
                            Else
                                ' An empty word gets its marker with no padding, since Length - 1
                                ' would be negative there.
                                If myview1.Item(k)("words").ToString.Length > 0 Then
                                    my_bline &= myview1.Item(k)("b_line").ToString & New String(" ", myview1.Item(k)("words").ToString.Length - 1)
                                Else
                                    my_bline &= myview1.Item(k)("b_line").ToString & New String(" ", myview1.Item(k)("words").ToString.Length)
                                End If

                            End If
                        Next
                        strWriter.WriteLine(my_bline)
                        strWriter.WriteLine(myline)

                        ' Stroke credit depends on where the line falls. A line that is not the
                        ' last is credited the trimmed answer length plus one, whatever the
                        ' student typed: "The cat sat." gives 12 + 1 = 13.
                        If myview.Item(i)("is_last_line").ToString = "1" Then
                            If myview.Item(i)("line_number").ToString <> myview.Item(i)("is_last_line").ToString Then
                                If CInt(drB(0)("line_strikes").ToString) > 0 Then
                                    If drB(0)(0).ToString.StartsWith("     ") Then
                                        line_total_stroke_count = line_total_stroke_count + (CInt(drB(0)("line_strikes").ToString) - 5)
                                        abline = "Linestroke:" & CInt(drB(0)("line_strikes").ToString) - 5 & "    " & "Allstroke:" & line_total_stroke_count
                                    Else
                                        line_total_stroke_count = line_total_stroke_count + CInt(drB(0)("line_strikes").ToString)
                                        abline = "Linestroke:" & CInt(drB(0)("line_strikes").ToString) & "    " & "Allstroke:" & line_total_stroke_count
                                    End If
                                Else
                                    abline = "Linestroke:0    " & "Allstroke:" & line_total_stroke_count
                                End If

                            Else
                                If CInt(drB(0)("line_strikes").ToString) > myview.Item(i)("line_words").ToString.Trim.Length + 1 Then
                                    line_total_stroke_count = line_total_stroke_count + myview.Item(i)("line_words").ToString.Trim.Length + 1
                                    abline = "Linestroke:" & myview.Item(i)("line_words").ToString.Trim.Length + 1 & "    " & "Allstroke:" & line_total_stroke_count
                                Else
                                    line_total_stroke_count = line_total_stroke_count + CInt(drB(0)("line_strikes").ToString)
                                    abline = "Linestroke:" & CInt(drB(0)("line_strikes").ToString) & "    " & "Allstroke:" & line_total_stroke_count
                                End If
                            End If
                        Else
                            line_total_stroke_count = line_total_stroke_count + myview.Item(i)("line_words").ToString.Trim.Length + 1
                            abline = "Linestroke:" & myview.Item(i)("line_words").ToString.Trim.Length + 1 & "    " & "Allstroke:" & line_total_stroke_count
                        End If

                        ' Only the sort is restored on the shared view; the row filter stays set.
                        myview1.Sort = "line_number asc"
                    End If
                Else
                    strWriter.WriteLine(my_bline)
                End If

            End If

            ' abline is still empty here when no stroke figures were set (line_compare of 0 or
            ' less, or no matching student row). The row then starts with the error fields.
            abline += "   Lineerror:" & CInt(myview.Item(i)("line_word_errors").ToString) + CInt(myview.Item(i)("line_errors").ToString) & "   Allerror:" & line_total_error_count & "   " & myview.Item(i)("line_extra_data")

            Console.WriteLine(abline)
            ' The line summary also goes to the console, followed by the line_errors value alone.
            Console.WriteLine(CInt(myview.Item(i)("line_errors").ToString))
            strWriter.WriteLine(abline)
            strWriter.WriteLine()

            ' Extra answer rows with is_src=0 and the same line_number record further student
            ' lines compared against this answer line. Each one with line_compare below total_rows
            ' is reported like the main pairing, with its own errors but zero strokes.
            drB = dtAnswer.Select("line_number=" & myview.Item(i)("line_number").ToString & " and line_compare<" & total_rows & " and is_src=0 and ex_num=" & p)
            For j As Integer = 0 To drB.Length - 1
                If CInt(myview.Item(i)("line_number").ToString) <= 9 Then
                    strWriter.WriteLine(myview.Item(i)("line_number").ToString & "  " & myview.Item(i)("line_words").ToString)
                Else
                    strWriter.WriteLine(myview.Item(i)("line_number").ToString & " " & myview.Item(i)("line_words").ToString)
                End If
                my_aline = "A  "
                my_bline = "B  "
                myline = ""
                drC = dtAnswerWords.Select("stu_line_number=" & drB(j)("line_compare").ToString & " and line_number=" & myview.Item(i)("line_number").ToString & " and ex_num=" & p)
                For k As Integer = 0 To drC.Length - 1
                    If drC(k).Item("a_line").ToString = "" Then
                        my_aline &= New String(" ", drC(k).Item("words").ToString.Length)
                    Else
                        my_aline &= drC(k).Item("a_line").ToString & New String(" ", drC(k).Item("words").ToString.Length - 1)
                    End If
                Next
                strWriter.WriteLine(my_aline)
                If CInt(drB(j)("line_compare").ToString) > 0 Then
                    drA = dtStudent.Select("ex_num=" & p & " and line_number=" & CInt(drB(j)("line_compare").ToString))
                    If drA.Length > 0 Then
                        myview1 = dtStudentWords.DefaultView
                        myview1.RowFilter = "line_number=" & drA(0)("line_number").ToString & " and ex_num=" & p
                        myview1.Sort = "words_number asc"
                        If CInt(drA(0)("line_number").ToString) <= 9 Then
                            myline = myline & drA(0)("line_number").ToString & "  "
                        Else
                            myline = myline & drA(0)("line_number").ToString & " "
                        End If
                        For k As Integer = 0 To myview1.Count - 1
                            myline &= myview1.Item(k)("words").ToString
                            If myview1.Item(k)("b_line").ToString = "" Then
                                my_bline &= New String(" ", myview1.Item(k)("words").ToString.Length)
                            Else
                                ' Math.Max keeps the padding count non-negative for empty words.
                                my_bline &= myview1.Item(k)("b_line").ToString & New String(" ", Math.Max(myview1.Item(k)("words").ToString.Length - 1, 0))
                            End If
                        Next
                        strWriter.WriteLine(my_bline)
                        strWriter.WriteLine(myline)

                    End If
                Else
                    ' With no student line, the empty B row is followed by a blank line in place
                    ' of the student text.
                    strWriter.WriteLine(my_bline)
                    strWriter.WriteLine()
                End If

                line_total_error_count = line_total_error_count + CInt(drB(j)("line_word_errors").ToString) + CInt(drB(j)("line_errors").ToString)
                ' Extra pairings add no strokes, so only the main pairing of each answer line
                ' contributes to Allstroke.
                abline = "Linestroke:0     Allstroke:" & line_total_stroke_count
                abline += "   Lineerror:" & CInt(drB(j)("line_word_errors").ToString) + CInt(drB(j)("line_errors").ToString) & "   Allerror:" & line_total_error_count & "   " & drB(j)("line_extra_data")
                strWriter.WriteLine(abline)
                strWriter.WriteLine()

            Next

            ' Stops after the row flagged as last, ignoring any later rows that the filter
            ' returned.
            If myview.Item(i)("is_last_line").ToString = "1" Then
                Exit For
            End If
        Next

        '評分時顯示的分數
        score = (line_total_stroke_count - line_total_error_count * ExamArgs.TestRates) / para2 / ex_time * 60
        ' The score computed above is net strokes (strokes minus errors times ExamArgs.TestRates),
        ' divided by para2 and by ex_time, times 60. With 1000 strokes, 10 errors, TestRates 5,
        ' para2 5 and ex_time 600, it is 950 / 5 / 600 * 60 = 19. rightnum holds the same net
        ' stroke count and is stored as RightChr in the TempScore row.
        Dim rightnum As Integer = line_total_stroke_count - (line_total_error_count * ExamArgs.TestRates)
        Dim iScreen As Double

        ' Errors as a percentage of strokes: 10 errors in 1000 strokes give 1.
        iScreen = line_total_error_count / line_total_stroke_count * 100

        '當分數負數時，則寫0
        If score < 0 Then
            ' The score goes negative when weighted errors exceed strokes. It is clamped here so
            ' the printed and stored scores never drop below 0.
            score = 0
        End If
        '把2分離的分數儲存起來
        If p = 1 Then
            '無條件進位
            Score1 = Math.Ceiling(score)
            ' The stored error figure for a pass is always 0 from this method. The error count
            ' appears only in the report file and, for WindowMode 1 and 2, in the TempScore row.
            Err1 = 0
        ElseIf p = 2 Then
            '無條件進位
            Score2 = Math.Ceiling(score)
            Err2 = 0
        End If
        strWriter.WriteLine("FileName:" & student_file_name & ".scr")
        Dim intMin, intSec As Integer
        ' ex_time is split into whole minutes and leftover seconds: 125 gives 2 Min and 5 Sec.
        intMin = ex_time \ 60
        intSec = ex_time Mod 60
        strWriter.WriteLine("Score:     " & Math.Ceiling(score).ToString & " Word/Min." & "    Allerror:" & line_total_error_count & "    Allstroke:" & line_total_stroke_count & "    UseTime:" & intMin & "Min" & intSec & "Sec")
        ' The report is finished and closed before any database work, so a database failure below
        ' leaves the .scr file intact.
        strWriter.Close()

        'write into database
        Dim cmd As New OleDb.OleDbCommand
        ' Every branch below except WindowMode "5" runs on the shared db_connection; mode "5"
        ' rebinds cmd to its own connection.
        cmd.Connection = db_connection

        Dim cn As OleDb.OleDbConnection
        Dim cb As Common.DbConnectionStringBuilder

        If ExamArgs.WindowMode = "5" Then

            ' WindowMode "5" writes to ANS.mdb, next to the report files, through the Jet OLE DB
            ' provider. The connection is opened and closed within this block.
            cb = DbConBuilder.AccessDbConBuilder.GetBuilderWithPassword("Microsoft.Jet.Oledb.4.0", "YOUR_DB_PASSWORD", ExamArgs.SaveExamFilePath & "ANS.mdb")
            cn = New OleDb.OleDbConnection(cb.ConnectionString)
            cmd.Connection = cn
            Try
                cn.Open()
                ' OleDb binds ? placeholders by position, not by name. These four values must
                ' therefore be added in the order the ? marks appear, and every statement in this
                ' block uses them in that same order.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@ExamPlaceNo", ExamArgs.ExamPlaceNo & "")
                cmd.Parameters.AddWithValue("@ExamNo", ExamArgs.ExamNo & "")
                cmd.Parameters.AddWithValue("@UserID", ExamArgs.UserID & "")
                cmd.Parameters.AddWithValue("@ExamPaperNo", ExamArgs.ExamPaperNo & "")
                If p = 1 Then
                    ' Pass 1 first deletes any earlier row for the same place, exam, user and
                    ' paper, so a retake leaves a single Keyin row.
                    cmd.CommandText = "Delete * from KeyIn where ExamPlaceNo=? and ExamNo=? and UserID=? AND ExamPaperNo=?"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "INSERT INTO Keyin(ExamPlaceNo,ExamNo,UserID,ExamPaperNo,Score1,Err1,ExamDate)VALUES(?,?,?,?," & Score1 & "," & Err1 & ",'" & Date.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo) & "')"
                    cmd.ExecuteNonQuery()
                End If

                If p = 2 Then
                    ' Pass 2 reads the pass-1 row to restore Score1 and Err1 before CompareScore
                    ' is called. It then updates that row with the pass-2 values and Score3 and
                    ' Err3. The reader is closed first because a connection with an open data
                    ' reader cannot run another command.
                    cmd.CommandText = "SELECT * FROM Keyin WHERE ExamPlaceNo=? AND ExamNo=? and UserID=? AND ExamPaperNo=?"
                    Dim rdr As OleDb.OleDbDataReader
                    rdr = cmd.ExecuteReader
                    If rdr.Read Then
                        Score1 = rdr.Item("Score1")
                        Err1 = rdr.Item("Err1")
                        rdr.Close()
                        CompareScore()
                        cmd.CommandText = "UPDATE Keyin SET Score2=" & Score2 & ", Err2=" & Err2 & ", Score=" & Score3 & ", Err=" & Err3 & ", ExamDate='" & Date.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo) & "' WHERE ExamPlaceNo=? AND ExamNo=? and UserID=? AND ExamPaperNo=?"
                        cmd.ExecuteNonQuery()
                    Else
                        ' With no pass-1 row, pass 1 counts as 0, and a new row is inserted
                        ' holding only the pass-2 and combined values.
                        rdr.Close()
                        Score1 = 0
                        Err1 = 0
                        CompareScore()
                        cmd.CommandText = "INSERT INTO Keyin(ExamPlaceNo,ExamNo,UserID,ExamPaperNo,Score2,Err2,Score,Err,ExamDate)VALUES(?,?,?,?," & Score2 & "," & Err2 & "," & Score3 & "," & Err3 & ",'" & Date.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo) & "')"
                        cmd.ExecuteNonQuery()
                    End If
                End If
            Catch ex As Exception
                MessageBox.Show("T3測驗資料庫錯誤！" & ex.ToString)
            Finally
                ' Only this block's own connection is closed; db_connection is not touched here.
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

        End If

        Try

            ' Pass 1 in WindowMode "3" inserts a new TestScore_Student row. Its ? values are
            ' StuName, TestNum, Tno, SubtractScore and ID, added in that order to match. The GoTo
            ' leaves the Try block at once, passing over the pass-2 branch.
            If ExamArgs.WindowMode = "3" And p = 1 Then

                cmd.CommandText = "Insert Into TestScore_Student(StuName,TestNum,Tno,Score1,Err1,SubtractScore,Keyin,TestDay,ID,Localhostname) values( ?,?,?," & Score1 & "," & Err1 & ",?,'ENG','" & Date.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo) & "',?,'" & System.Environment.MachineName & "')"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@StuName", ExamArgs.UserName & "")
                cmd.Parameters.AddWithValue("@TestNum", ExamArgs.ExamIndex & ExamArgs.SeatNo)
                cmd.Parameters.AddWithValue("@Tno", ExamArgs.ExamPaperNo & "")
                cmd.Parameters.AddWithValue("@SubtractScore", ExamArgs.TestRates & "")
                cmd.Parameters.AddWithValue("@ID", ExamArgs.UserID & "")
                cmd.ExecuteNonQuery()
                GoTo L1
            End If

            If ExamArgs.WindowMode = "3" And p = 2 Then

                ' Pass 2 looks for rows written today for this user, paper and exam index joined
                ' with seat number, ordered by TestDay descending, and uses the first. TestDay is
                ' read back as text in the 'yyyy/MM/dd H:m:s' form, so the UPDATE below can match
                ' that exact row using the same Format.
                cmd.CommandText = "select Format(TestDay,'yyyy/MM/dd H:m:s') as TestDay,Score1,Err1 FROM TestScore_Student WHERE ID=? and Tno=? AND TestNum=? AND Format(TestDay,'yyyy/MM/dd')='" & Date.Now.ToString("yyyy/MM/dd", System.Globalization.DateTimeFormatInfo.InvariantInfo) & "' order by TestDay desc"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@ID", ExamArgs.UserID & "")
                cmd.Parameters.AddWithValue("@Tno", ExamArgs.ExamPaperNo & "")
                cmd.Parameters.AddWithValue("@TestNum", ExamArgs.ExamIndex & ExamArgs.SeatNo)
                Dim rdr As OleDb.OleDbDataReader

                rdr = cmd.ExecuteReader()
                If rdr.Read Then
                    Score1 = rdr.Item("Score1")
                    Err1 = rdr.Item("Err1")
                    Dim TestDate As String = Trim(rdr.Item("TestDay") + " ")
                    rdr.Close()
                    CompareScore()
                    ' Five positional values follow in order: the new Tno, ID, TestNum, the Tno to
                    ' match and the saved TestDay text. The new Tno is the same value it is
                    ' matched on.
                    cmd.CommandText = "UPDATE TestScore_Student SET Score2='" & Score2 & "',Err2='" & Err2 & "',Score='" & Score3 & "', Err='" & Err3 & "',Tno=? WHERE ID=? AND TestNum=? AND Tno=? AND Format(TestDay,'yyyy/MM/dd H:m:s')=?"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@NewTno", ExamArgs.ExamPaperNo & "")
                    cmd.Parameters.AddWithValue("@ID", ExamArgs.UserID & "")
                    cmd.Parameters.AddWithValue("@TestNum", ExamArgs.ExamIndex & ExamArgs.SeatNo)
                    cmd.Parameters.AddWithValue("@Tno", ExamArgs.ExamPaperNo & "")
                    cmd.Parameters.AddWithValue("@TestDay", TestDate)
                    cmd.ExecuteNonQuery()
                Else
                    rdr.Close()
                    Score1 = 0
                    Err1 = 0
                    CompareScore()
                    Try
                        ' When no row from today exists, pass 1 counts as 0 and a row with only
                        ' the pass-2 and combined values is inserted. A failure here gets its own
                        ' message, and the code still goes on to SaveESCRFile.
                        cmd.CommandText = "Insert Into TestScore_Student(StuName,TestNum,Tno,Score2,Err2,Score,Err,SubtractScore,Keyin,TestDay,ID,Localhostname) values( ?,?,?," & Score2 & "," & Err2 & "," & Score3 & "," & Err3 & ",?,'ENG','" & Date.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo) & "',?,'" & System.Environment.MachineName & "')"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@StuName", ExamArgs.UserName & "")
                        cmd.Parameters.AddWithValue("@TestNum", ExamArgs.ExamIndex & ExamArgs.SeatNo)
                        cmd.Parameters.AddWithValue("@Tno", ExamArgs.ExamPaperNo & "")
                        cmd.Parameters.AddWithValue("@SubtractScore", ExamArgs.TestRates & "")
                        cmd.Parameters.AddWithValue("@ID", ExamArgs.UserID & "")
                        cmd.ExecuteNonQuery()
                    Catch exr As Exception
                        MessageBox.Show("模擬測驗：" & exr.ToString)
                    End Try
                End If
                SaveESCRFile()
            End If
        Catch ex As Exception
            MessageBox.Show("模擬測驗資料庫錯誤！" & ex.ToString)
        End Try
L1:

        Try
            If ExamArgs.WindowMode = "1" Or ExamArgs.WindowMode = "2" Then

                Dim strMode As String = String.Empty
                If ExamArgs.WindowMode = "1" Then
                    strMode = "文章練習（單）"
                ElseIf ExamArgs.WindowMode = "2" Then
                    strMode = "文章練習（雙）"
                End If

                ' Score3 and Err3 take this pass's values directly, with no CompareScore call, so
                ' each pass gets its own TempScore row.
                If p = 1 Then
                    Score3 = Score1
                    Err3 = Err1
                ElseIf p = 2 Then
                    Score3 = Score2
                    Err3 = Err2
                End If

                ' UseTime comes from ExamArgs.UseExamTime, not ex_time, and is written as minutes
                ' and seconds: 125 gives 2 and 5. ErrPercen receives Err3 and Average receives
                ' Score3.
                cmd.CommandText = "Insert into TempScore(ID,StuName,ClassName,ClassNum,Topic,Tno,Keyin,UseTime,TotalChr,RightChr,ErrChr,ErrPercen,Average,TestDate,LocalHostName) Values (?,?,?,?,?,?,'" & "ENG" & "','" & CInt(Math.Floor(ExamArgs.UseExamTime / 60)) & "分" & ExamArgs.UseExamTime Mod 60 & "秒'," & line_total_stroke_count & "," & rightnum & "," & line_total_error_count & "," & Err3 & "," & Score3 & ",'" & Date.Now.ToString & "','" & My.Computer.Name & "')"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@ID", ExamArgs.UserID & "")
                cmd.Parameters.AddWithValue("@StuName", ExamArgs.UserName & "")
                cmd.Parameters.AddWithValue("@ClassName", ExamArgs.Department & "")
                cmd.Parameters.AddWithValue("@ClassNum", ExamArgs.SeatNo & "")
                cmd.Parameters.AddWithValue("@Topic", strMode)
                ' Appending "-" and the pass number keeps the two passes apart in Tno: paper "E01"
                ' on pass 2 becomes "E01-2".
                cmd.Parameters.AddWithValue("@Tno", ExamArgs.ExamPaperNo & "-" & p)

                cmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            MessageBox.Show("練習模式資料庫錯誤！" & ex.ToString)
        End Try

        Try
            ' WindowMode "4" keys its row on ExamIndex joined with SeatNo, plus the paper number.
            ' Pass 1 deletes any existing row and inserts a fresh one with Score1 and Err1. The
            ' delete and insert reuse the two parameters already added for the select, in the same
            ' order.
            If ExamArgs.WindowMode = "4" And p = 1 Then

                cmd.CommandText = "SELECT * FROM OfflineScore WHERE SessionSeatNo=? AND Tno=?"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@SessionSeatNo", ExamArgs.ExamIndex & ExamArgs.SeatNo)
                cmd.Parameters.AddWithValue("@Tno", ExamArgs.ExamPaperNo & "")

                ' The existing rows are filled only to learn whether a delete is needed.
                Dim adp As New OleDb.OleDbDataAdapter(cmd)
                Dim dt As New DataTable

                adp.Fill(dt)

                If dt.Rows.Count > 0 Then

                    cmd.CommandText = "DELETE FROM OfflineScore WHERE SessionSeatNo=? AND Tno=?"

                    cmd.ExecuteNonQuery()

                End If

                cmd.CommandText = "INSERT INTO OfflineScore(SessionSeatNo,Tno,Score1,Err1)VALUES(?,?," & Score1 & "," & Err1 & ")"
                cmd.ExecuteNonQuery()
            ElseIf ExamArgs.WindowMode = "4" And p = 2 Then
                Dim dtEng As New DataTable
                Dim adp As OleDb.OleDbDataAdapter
                cmd.CommandText = "SELECT * FROM OfflineScore WHERE SessionSeatNo=? AND Tno=?"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@SessionSeatNo", ExamArgs.ExamIndex & ExamArgs.SeatNo)
                cmd.Parameters.AddWithValue("@Tno", ExamArgs.ExamPaperNo & "")
                adp = New OleDb.OleDbDataAdapter(cmd)
                adp.Fill(dtEng)
                If dtEng.Rows.Count > 0 Then
                    ' Null pass-1 values are read as 0, so CompareScore always sees numeric Score1
                    ' and Err1.
                    If IsDBNull(dtEng.Rows(0)("Score1")) Then
                        Score1 = 0
                    Else
                        Score1 = dtEng.Rows(0)("Score1")
                    End If
                    If IsDBNull(dtEng.Rows(0)("Err1")) Then
                        Err1 = 0
                    Else
                        Err1 = dtEng.Rows(0)("Err1")
                    End If
                    CompareScore()
                    cmd.CommandText = "UPDATE OfflineScore SET Score2=" & Score2 & ", Err2=" & Err2 & ", Score3=" & Score3 & ", Err3=" & Err3 & " WHERE SessionSeatNo=? AND Tno=?"
                    cmd.ExecuteNonQuery()
                Else
                    Score1 = 0
                    Err1 = 0
                    CompareScore()
                    ' The ? marks come last in this statement so the two existing parameters,
                    ' SessionSeatNo then Tno, bind to the last two columns.
                    cmd.CommandText = "INSERT INTO OfflineScore(Score2, Err2, Score3, Err3, SessionSeatNo, Tno)VALUES(" & Score2 & ", " & Err2 & ", " & Score3 & ", " & Err3 & ", ?, ?)"
                    cmd.ExecuteNonQuery()
                End If
                ' SaveESCRFile runs only on pass 2, after the OfflineScore row is written.
                SaveESCRFile()
            End If
        Catch ex As Exception
            MessageBox.Show("離線評分資料庫錯誤！" & ex.ToString)
        End Try

        strWriter.Close()
    End Sub

End Class

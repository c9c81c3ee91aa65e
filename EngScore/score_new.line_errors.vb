' Scores a student's typed lines against answer lines and writes a per-seat score file. Each
' checker takes a matching student row and answer row and adds to the answer row's line_errors,
' line_strikes or get_strikes counters. Word-level matches are found through dtStudentWords and
' dtAnswerWords, selected by line_number and ex_num. set_word_number cross-links the two lines'
' words by position. check_line_error and check_first_line both read word_compare values, so they
' depend on those links being set first.
Imports System.IO
Partial Public Class score_new
    Public Sub SaveESCRFile()
        Dim DataFile As String
        ' Val and the "00" format pad each number to two digits, so exam index 3 and seat 12 give
        ' the file name ESCR0312; numbers of 100 or more take three digits.
        DataFile = ExamArgs.SaveExamFilePath & "ESCR" & Val(ExamArgs.ExamIndex).ToString("00") & Val(ExamArgs.SeatNo).ToString("00")
        ' False overwrites any earlier file for the same exam and seat instead of appending.
        Dim objWriter As New System.IO.StreamWriter(DataFile, False)
        ' The invariant format info keeps the slashes and colons fixed whatever the machine's
        ' culture.
        objWriter.WriteLine(Val(ExamArgs.ExamIndex).ToString("00") & Val(ExamArgs.SeatNo).ToString("00") & " " & Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
        objWriter.WriteLine("測驗一　 = " & Score1 & " 字/分鐘")
        objWriter.WriteLine("測驗二　 = " & Score2 & " 字/分鐘")
        objWriter.WriteLine("覆核成績 = " & Score3 & " 字/分鐘")
        objWriter.Close()
        objWriter = Nothing
    End Sub
    ''' <summary>
    ''' Pairs words by their position in the line. Each side's word_compare is set to the other
    ''' side's words_number, stopping at the shorter line, so extra student words keep their old
    ''' value.
    ''' </summary>
    Sub set_word_number(ByVal sr As System.Data.DataRow, ByVal ar As System.Data.DataRow)
        Dim word_1 As DataRow() = dtAnswerWords.Select("line_number=" & ar("line_number").ToString)
        Dim word_2 As DataRow() = dtStudentWords.Select("line_number=" & sr("line_number").ToString)
        For i As Integer = 0 To word_1.Length - 1
            If i <= word_2.Length - 1 Then
                word_2(i).Item("word_compare") = word_1(i).Item("words_number").ToString
                word_1(i).Item("word_compare") = word_2(i).Item("words_number")
            End If
        Next




    End Sub
    Sub check_line_error(ByVal sr As System.Data.DataRow, ByVal ar As System.Data.DataRow)
        Dim last_word_row As Integer
        Dim row() As DataRow
        ' The length check is skipped for the answer's last line of a paragraph, since that line
        ' may be short.
        If ar("is_paragraph_last_line") = 0 Then
            Dim l_num As Integer
            l_num = sr("line_words").ToString.Length
            ' Only lengths from 61 to 76 characters pass. A student line of 58 characters adds an
            ' error unless it is the student's own last line.
            If (l_num > 76) Or (l_num < 61) Then
                If l_num > 76 Then
                    ar("line_extra_data") += "* Line length > 76"
                    ar("line_errors") = Convert.ToInt32(ar("line_errors").ToString) + 1

                Else
                    If sr("is_last_line").ToString <> "1" Then
                        ar("line_extra_data") += "* Line length < 61"
                        ar("line_errors") = Convert.ToInt32(ar("line_errors").ToString) + 1
                    End If

                End If

            End If
        End If
        ' Five leading spaces mark an indented answer line. A student line without the indent has
        ' its first word's word_compare set to "100", and both strike counters are cut either way.
        If ar("line_words").ToString.StartsWith("     ") Then
            If Not sr("line_words").ToString.StartsWith("     ") Then

                dtStudentWords.Select("ex_num=" & sr("ex_num") & " and line_number=" & sr("line_number") & " and words_number=1")(0).Item("word_compare") = "100"
                Dim s As System.String
                If sr("line_words").ToString.Length < 5 Then
                    s = sr("line_words").ToString.Substring(0, sr("line_words").ToString.Length)
                Else
                    s = sr("line_words").ToString.Substring(0, 5)

                End If

                If check_blank(s) = False Then


                End If
            End If
            ar("line_strikes") -= 3
            ar("get_strikes") -= 5
        End If

        ' The highest words_number in the student line locates its last word.
        last_word_row = dtStudentWords.Compute("max(words_number)", "line_number=" & sr("line_number") & " and ex_num=" & sr("ex_num"))


        row = dtStudentWords.Select("words_number=" & last_word_row & " and line_number=" & sr("line_number") & " and ex_num=" & sr("ex_num"))
        If row.Length > 0 Then


            If row(0).Item("words").ToString.EndsWith(" ") And row(0).Item("words").ToString.StartsWith(" ") Then
                Dim ll As Integer
                ' Counts the spaces around the last word: " ab " gives 4 − 2 = 2, which adds one
                ' line error.
                ll = row(0).Item("words").ToString.Length - (row(0).Item("words").ToString.Trim.Length)
                If ll >= 2 Then
                    ar("line_errors") += 1

                End If
                If check_blank(row(0).Item("words")) Then
                    ar("get_strikes") -= row(0).Item("words").ToString.Length - 1
                End If

            End If
        End If


    End Sub
    Function get_student_lastword() As Integer
        Dim aws As Integer = 0

        Return aws
    End Function
    Sub check_first_line(ByVal sr As System.Data.DataRow, ByVal ar As System.Data.DataRow)
        ' The indent rule comes first: an answer line indented by five spaces needs the student
        ' line indented as well, or one error is counted.
        If ar("line_words").ToString.StartsWith("     ") Then
            If Not sr("line_words").ToString.StartsWith("     ") Then
                Dim row As DataRow()
                row = dtStudentWords.Select("ex_num=" & sr("ex_num") & " and line_number=" & sr("line_number"))
                ar("line_errors") += 1
                Dim w As String
                ' At most the first five characters of the student line are taken.
                w = sr("line_words").ToString.Substring(0, Math.Min(5, sr("line_words").ToString.Length))
                If check_blank(w) = False Then

                    If w.StartsWith(" ") Then

                    End If
                    Dim fw As Boolean = False
                    For i As Integer = 0 To row.Length - 1
                        If sr("line_words").ToString.IndexOf(row(i).Item("words")) <= 5 And row(i).Item("words").ToString.Trim <> "" And (row(i).Item("word_compare") = "0" Or row(i).Item("word_compare") = "101" Or row(i).Item("word_compare") = "100") Then

                            If row(i).Item("words").ToString.Length + sr("line_words").ToString.IndexOf(row(i).Item("words")) <= 5 Then
                            End If

                        End If

                    Next


                End If
            Else
                Dim row As DataRow()
                row = dtStudentWords.Select("ex_num=" & sr("ex_num") & " and line_number=" & sr("line_number"))

                Dim fword As String = ""
                ' Finds the first non-blank word in the order Select returns the rows. If none is
                ' found, fword stays empty and IndexOf returns 0, so no error is added.
                For i As Integer = 0 To row.Length - 1
                    If row(i).Item("words").ToString.Trim <> "" Then
                        fword = row(i).Item("words").ToString
                        Exit For
                    End If

                Next
                Dim pos As Integer = sr("line_words").ToString.IndexOf(fword)
                ' A first word starting at index 6 or later adds an error: six spaces before it
                ' give 6, while exactly five spaces give 5 and pass.
                If pos > 5 Then
                    ar("line_errors") += 1


                End If

            End If
        End If
    End Sub

End Class

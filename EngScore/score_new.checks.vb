Partial Public Class score_new

    ''' <summary>
    ''' Student words of line stu_line that the comparison linked to no answer word (word_compare 0)
    ''' are extra words: each one that is not blank is starred and marked 101, and the answer word
    ''' tied to it through stu_line_number and words_number loses its missing mark, so that a wrong
    ''' word is one error.
    ''' </summary>
    Sub check_student_word_compare0(ByVal p As Integer, ByVal stu_line As String)
        For Each sw As DataRow In dtStudentWords.Select("word_compare=0 and line_number=" & stu_line & " and ex_num=" & p)
            If Not check_blank(sw("words").ToString) Then
                sw("word_compare") = 101
                sw("b_line") = "*"
                For Each aw As DataRow In dtAnswerWords.Select("stu_line_number=" & stu_line & " and words_number=" & sw("words_number") & " and ex_num=" & p)
                    aw("a_line") = ""
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' The student side of check_compare_not1: two starred student words one space apart that
    ''' joined give an answer word ("to day" for "today") are one error, so the second loses its star.
    ''' </summary>
    Sub check_student_two(ByVal p As Integer, ByVal stu_line As String)
        Dim sr() As DataRow = dtStudentWords.Select("line_number=" & stu_line & " and ex_num=" & p, "words_number")
        For i As Integer = 2 To sr.Length - 1
            If sr(i - 2)("b_line").ToString = "*" And sr(i - 1)("words").ToString = " " And sr(i)("b_line").ToString = "*" Then
                If dtAnswerWords.Select("ex_num=" & p & " and words='" & ProcessStr(sr(i - 2)("words") & sr(i)("words")) & "'").Length > 0 Then
                    sr(i)("b_line") = ""
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' A source answer line before the last line that no student line took (line_compare 0) was
    ''' skipped: it is marked "Loss" with each word missing ("-"), and write_log prints it as a Loss Line.
    ''' </summary>
    Sub check_line_compare_0(ByVal p As Integer)
        Dim last_line As Integer = dtAnswer.Compute("Max(line_number)", "is_last_line=1 and ex_num=" & p)
        For Each ar As DataRow In dtAnswer.Select("is_src=1 and line_compare=0 and line_number<" & last_line & " and ex_num=" & p)
            ar("line_extra_data") = "Loss"
            For Each aw As DataRow In dtAnswerWords.Select("line_number=" & ar("line_number") & " and ex_num=" & p)
                If Not check_blank(aw("words").ToString) Then aw("a_line") = "-"
            Next
        Next
    End Sub

    ''' <summary>
    ''' A student line typed again is scored on a copy of its answer line (is_src=0). When its text
    ''' repeats the line scored on the source row, it is a duplicate line: one line error.
    ''' </summary>
    Sub check_blank_duplicate_line(ByVal p As Integer)
        For Each ar As DataRow In dtAnswer.Select("is_src=0 and ex_num=" & p)
            Dim src() As DataRow = dtAnswer.Select("is_src=1 and line_number=" & ar("line_number") & " and ex_num=" & p)
            Dim s1() As DataRow = dtStudent.Select("line_number=" & src(0)("line_compare") & " and ex_num=" & p)
            Dim s2() As DataRow = dtStudent.Select("line_number=" & ar("line_compare") & " and ex_num=" & p)
            If s1.Length > 0 And s2.Length > 0 AndAlso s1(0)("line_words").ToString.Trim = s2(0)("line_words").ToString.Trim Then
                ar("line_extra_data") += "* Duplicate line"
                ar("line_errors") += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the single-space tokens of each matched line but the last to its get_strikes, as
    ''' check_line_word_error does for the last line.
    ''' </summary>
    Sub add_blank_strikes(ByVal p As Integer)
        For Each ar As DataRow In dtAnswer.Select("is_last_line=0 and line_compare>0 and ex_num=" & p)
            ar("get_strikes") += dtStudentWords.Select("words=' ' and line_number=" & ar("line_compare") & " and ex_num=" & p).Length
        Next
    End Sub

    ''' <summary>
    ''' Drops the entries that filterWord blanked, keeping the order of the rest.
    ''' </summary>
    Private Function reAdjustArray(ByVal aryWords As String()) As String()
        Return Array.FindAll(aryWords, Function(w) w <> "")
    End Function

End Class

' Scores a typed line against the answer line it was paired with, working through four shared
' DataTables: dtAnswer and dtStudent hold line rows, and dtAnswerWords and dtStudentWords hold
' word rows, all filtered by ex_num, line_number and words_number. compare_words_from_answer walks
' the answer lines, rows with is_src=1 first and then is_src=0, finds the student line named in
' each line_compare, and passes both rows to check_line_word_error and check_line_error.
' check_last_word depends on the student-side line_compare link that the first pass writes, so
' that pass must already have handled the line. check_last_word then reconciles the student's
' final word with the answer line by clearing a_line and b_line flags, adjusting strike counts and
' recounting line_word_errors. check_last_line separately marks one answer row per exercise with
' is_last_line.
Partial Public Class score_new

    ''' <summary>
    ''' Reconciles the last word the student typed on line_number of exercise p with its paired
    ''' answer line. The result stays False on every path, so callers see its effect only through
    ''' the rows it edits, and position is not read.
    ''' </summary>
    Function check_last_word(ByVal position As Integer, ByVal line_number As Integer, ByVal p As Integer)
        Dim bln_compare As Boolean
        Dim max_len As Integer

        Dim last_length As Integer
        Dim dr_answer() As DataRow
        Dim max_answer As Integer

        Dim max_student As Integer
        'Here we need to compare the last word and make sure the two lines are equal or not
        check_last_word = False
        'Delete the word by word strikes first
        Dim strFilter As String = ""
        bln_compare = False

        ' max_len is the position of the student's last non-space word on this line, and it also
        ' serves as the answer position compared first when nothing has matched yet. The line
        ' needs such a word, because a DBNull result cannot be assigned to the Integer.
        max_len = dtStudentWords.Compute("Max(words_number)", "line_number=" & line_number & " and ex_num=" & p & " and words <>' '")
        ' The student row's line_compare holds the matched answer line number, written in
        ' compare_words_from_answer.
        Dim ans_line_number As Integer = dtStudent.Select("ex_num=" & p & " and line_number=" & line_number)(0).Item("line_compare")
        max_answer = 0
        ' Compute returns DBNull for an answer line with no words, and its ToString is empty, so
        ' that case is kept as 0.
        If dtAnswerWords.Compute("Max(words_number)", "line_number=" & ans_line_number & " and ex_num=" & p).ToString = "" Then
            max_answer = 0
        Else
            max_answer = dtAnswerWords.Compute("Max(words_number)", "line_number=" & ans_line_number & " and ex_num=" & p).ToString
        End If
        dr_answer = dtAnswer.Select("line_number=" & ans_line_number & " and ex_num=" & p)

        max_student = 0
        last_length = 0
        ' Variable last_length is used for finding the word matched in the answer already.
        If Not dtAnswerWords.Compute("Max(words_number)", "words <> ' ' and word_compare>0 and line_number=" & ans_line_number & " and ex_num=" & p) Is System.DBNull.Value Then
            ' last_length becomes the highest answer position on the paired line whose word
            ' already has a word_compare link, for example 4 when words 1 to 4 were matched. It
            ' stays 0 when nothing matched, and the branches below treat 0 as "no match yet".
            last_length = dtAnswerWords.Compute("Max(words_number)", "words <> ' ' and word_compare>0 and line_number=" & ans_line_number & " and ex_num=" & p).ToString
            strFilter = "word_compare=" & last_length & " and line_number=" & line_number & " and ex_num=" & p
            Dim dr1() As DataRow = dtAnswerWords.Select(strFilter)
            If dr1.Length = 0 Then
                max_student = 0
            Else
                Dim dr2() As DataRow = dtStudentWords.Select(strFilter)
                If dr2.Length > 0 Then max_student = dr2(0).Item("words_number")
            End If
        End If
        Dim total_un As Integer = dtAnswerWords.Compute("Count(words_number)", "words <> ' ' and word_compare=0 and line_number=" & ans_line_number & " and ex_num=" & p & " and words_number>" & last_length).ToString

        ' dras holds the answer words from the last matched position to the end of the line. When
        ' that range has only blanks, none of the code below runs and the line is left unchanged.
        strFilter = "line_number =" & ans_line_number & " and ex_num=" & p & " and words_number>=" & last_length & " and words<>' '"

        Dim dras() As DataRow = dtAnswerWords.Select(strFilter)

        If dras.Length > 0 Then
            ' comp_word is the text of the student's last word at max_len, and the rest of the
            ' method looks for an answer word that begins with it.
            Dim std_words() As DataRow = dtStudentWords.Select("line_number=" & line_number & " and ex_num=" & p & " and words_number=" & max_len)
            Dim comp_word As String = std_words(0).Item("words")

            Dim max_answer_word As Integer = 0
            Dim last_word As String = String.Empty
            Dim actual_answer_word As Integer
            ' With no earlier match, the answer word at the same position is the candidate: a
            ' 6-word student line is compared with answer word 6, and actual_answer_word becomes 6
            ' even when that word is absent.
            If last_length = 0 Then
                Dim dr_last() As DataRow = dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & max_len)
                If dr_last.Length > 0 Then last_word = dr_last(0).Item("words")
                actual_answer_word = max_len
            Else
                ' This searches the answer words of the matched line, in table order.
                Dim find_word_list = From kk In dtAnswerWords Where kk.Item("line_number") = ans_line_number And kk.Item("ex_num") = p And kk.Item("words").ToString.StartsWith(comp_word) Select kk
                If find_word_list.Count > 0 Then
                    ' The first prefix match at or near max_len is taken; without one, the last
                    ' prefix match of the line is.
                    For k As Integer = 0 To find_word_list.Count - 1
                        If find_word_list(k).Item("words").ToString.StartsWith(comp_word) Then
                            If find_word_list(k).Item("words_number") = max_len Then
                                last_word = find_word_list(k).Item("words")
                                actual_answer_word = find_word_list(k).Item("words_number")
                                Exit For
                            Else
                                ' Up to two places before or after is accepted. With max_len 5,
                                ' a candidate at 3 or 7 is taken, while one at 2 or 8 is not.
                                If find_word_list(k).Item("words_number") - max_len < 3 And find_word_list(k).Item("words_number") - max_len > -3 Then
                                    last_word = find_word_list(k).Item("words")
                                    actual_answer_word = find_word_list(k).Item("words_number")
                                    Exit For
                                Else
                                    ' A candidate outside the window is stored as the fallback,
                                    ' but the loop keeps going, so a later candidate within two
                                    ' places still replaces it.
                                    last_word = find_word_list(find_word_list.Count - 1).Item("words")
                                    actual_answer_word = find_word_list(find_word_list.Count - 1).Item("words_number")
                                End If

                            End If
                        End If
                    Next
                End If
            End If
            Dim dras1() As DataRow
            dras1 = dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & last_length)
            ' The row found here sits at position last_length, so max_answer_word becomes
            ' last_length when that word exists and stays 0 otherwise.
            If dras1.Length > 0 Then
                max_answer_word = Convert.ToInt32(dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & last_length)(0).Item("words_number"))
            End If
            ' An empty last_word means no candidate was found, so the answer word at
            ' max_answer_word is tried instead. When a candidate was found, clearing starts at the
            ' candidate's own position.
            If last_word = String.Empty Then
                If dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & max_answer_word).Length > 0 Then
                    last_word = dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & max_answer_word)(0).Item("words")
                End If
            Else
                max_answer_word = actual_answer_word
            End If
            ' max_lincount is the last position on the answer line and is the upper bound of both
            ' clearing loops below.
            Dim max_lincount As Integer = Convert.ToInt32(dtAnswerWords.Compute("Max(words_number)", "line_number =" & ans_line_number & " and ex_num=" & p))
            ' A prefix match means the student's word is taken as this answer word, possibly only
            ' partly typed, so every answer word from it to the end of the line is unflagged.
            If last_word.StartsWith(comp_word) Then

                For kj As Integer = max_answer_word To max_lincount
                    ' A position with no answer row makes Select(...)(0) throw, and the empty
                    ' Catch skips that position so the loop continues.
                    Try
                        Dim line_word As String = dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & kj)(0).Item("words")
                        ' Words of one or five spaces keep their flag, and a two-space word is
                        ' unflagged without changing the count.
                        If line_word <> " " And line_word <> "     " And line_word <> "  " Then
                            ' The count is lowered only while it is at least 1, so it cannot go
                            ' below zero here.
                            If dr_answer(0).Item("line_word_errors") >= 1 Then
                                dr_answer(0).Item("line_word_errors") = dr_answer(0).Item("line_word_errors") - 1
                            End If
                            dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & kj)(0).Item("a_line") = ""
                        Else
                            If dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & kj)(0).Item("words") = "  " Then

                                dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & kj)(0).Item("a_line") = ""
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
                ' get_strikes increases by the full length of the student's word, spaces included,
                ' for example 5 for "apple".
                dr_answer(0).Item("get_strikes") = dr_answer(0).Item("get_strikes") + std_words(0).Item("words").ToString.Length
                If last_word.IndexOf(comp_word.Trim) <> -1 Then
                    std_words(0).Item("b_line") = ""
                Else
                    std_words(0).Item("b_line") = "*"
                    Console.WriteLine("行號：2329  答案單字：" & last_word & " 考生作答單字：" & comp_word & " 標記為：*")
                End If
                ' line_word_errors is then rebuilt from scratch as flagged answer words tied to
                ' this student line plus flagged student words. This replaces the decrements made
                ' in the loop, and line_errors is reset to 0.
                Dim ar_dras() As DataRow = dtAnswerWords.Select("a_line<>'' and line_number =" & ans_line_number & " and stu_line_number=" & line_number & " and ex_num=" & p)
                Dim std_dras() As DataRow = dtStudentWords.Select("b_line<>'' and line_number=" & line_number & " and ex_num=" & p)
                dr_answer(0).Item("line_word_errors") = std_dras.Length + ar_dras.Length
                dr_answer(0).Item("line_errors") = 0
            Else
                ' This branch runs when the candidate does not begin with the student's word. The
                ' strike change goes to the first dtStudent row with is_last_line=1, which this
                ' filter does not restrict by ex_num, and at least one such row must exist.
                Dim std_cklast_ln() As DataRow = dtStudent.Select("is_last_line=1")
                Dim dr_ansstd() As DataRow = dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p)
                ' Strikes are taken back only when the answer line's final word, in table order,
                ' is shorter than the student's word. If the student typed more words than the
                ' answer line has, the whole word length is removed. Otherwise the answer word at
                ' array index max_len - 1 is credited back, so "elephant" (8) against "cat" (3)
                ' lowers line_strikes by 5.
                If dr_ansstd(dr_ansstd.Length - 1).Item("words").ToString.Length < comp_word.Length Then
                    If max_len > dr_ansstd.Length Then
                        std_cklast_ln(0).Item("line_strikes") = std_cklast_ln(0).Item("line_strikes") - comp_word.Length
                    Else
                        std_cklast_ln(0).Item("line_strikes") = std_cklast_ln(0).Item("line_strikes") - comp_word.Length + dr_ansstd(max_len - 1).Item("words").ToString.Length
                    End If
                End If
                ' This handles an answer line that ends two positions after the last match, for
                ' example a last match at 4 with 6 positions. Only word 6 is tested against the
                ' student's word, and a prefix match clears both flags and removes one error,
                ' never going below zero.
                If last_length + 2 = max_lincount Then

                    last_word = dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & last_length + 2)(0).Item("words")
                    If last_word.StartsWith(comp_word) Then
                        Dim ansln() As DataRow = dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & last_length + 2)
                        If ansln.Length <> 0 Then
                            ansln(0).Item("a_line") = ""
                        End If
                        Dim stdln() As DataRow = dtStudentWords.Select("line_number=" & line_number & " and ex_num=" & p & " and words_number=" & max_len)
                        If stdln.Length > 0 Then
                            stdln(0).Item("b_line") = ""
                            If dr_answer(0).Item("line_word_errors") >= 1 Then dr_answer(0).Item("line_word_errors") = dr_answer(0).Item("line_word_errors") - 1
                        End If
                    End If
                Else
                    ' If the answer word just before the last match equals the student's word
                    ' exactly, clearing starts one position earlier.
                    If last_length > 1 Then
                        If dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & last_length - 1)(0).Item("words") = comp_word Then
                            max_answer_word = max_answer_word - 1
                        End If
                    End If
                    ' Unlike the prefix branch, this loop does not lower the count and unflags
                    ' every word except a single space, including two-space words. The count is
                    ' then rebuilt in the same way as before.
                    For kx As Integer = max_answer_word To max_lincount
                        Try
                            If dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & kx)(0).Item("words") <> " " Then
                                dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & kx)(0).Item("a_line") = ""
                            Else
                                If dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & kx)(0).Item("words") = "  " Then

                                    dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & kx)(0).Item("a_line") = ""

                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    Dim ar_dras() As DataRow = dtAnswerWords.Select("a_line<>'' and line_number =" & ans_line_number & " and stu_line_number=" & line_number & " and ex_num=" & p)
                    Dim std_dras() As DataRow = dtStudentWords.Select("b_line<>'' and line_number=" & line_number & " and ex_num=" & p)
                    dr_answer(0).Item("line_word_errors") = std_dras.Length + ar_dras.Length
                    dr_answer(0).Item("line_errors") = 0
                End If
            End If
        End If

        Return check_last_word
    End Function
    Sub check_last_line(ByVal p As Integer)
        'Check 1:  after findt the real line number for the last line in student work, line_extra_data need to be checked first
        Dim an_line As Integer
        Dim max_ans_txt As String = "ex_num=" & p & " and line_compare>0 and line_extra_data is Null"
        If DBNull.Value.Equals(dtAnswer.Compute("Max(line_number)", max_ans_txt)) = True Then
            an_line = 1
        Else
            an_line = Convert.ToInt32(dtAnswer.Compute("Max(line_number)", max_ans_txt))
        End If

        Dim dr() As DataRow = dtAnswer.Select("ex_num=" & p & " and line_number=" & an_line)
        dr(0).Item("is_last_line") = 1

    End Sub
    ''' <summary>
    ''' Runs two passes over the table's DefaultView, each sorted by ascending line_number.
    ''' DefaultView is shared by the table, so the RowFilter and Sort set here remain on dtAnswer
    ''' after the method returns.
    ''' </summary>
    Sub compare_words_from_answer(ByVal p As Integer)
        Dim dtv As DataView = dtAnswer.DefaultView
        dtv.RowFilter = "is_src=1 and ex_num=" & p
        dtv.Sort = "line_number"

        For i As Integer = 0 To dtv.Count - 1
            ' An answer row's line_compare names the student line it is paired with, and a value
            ' that matches no student row skips that answer line.
            Dim strfil As String = "line_number=" & dtv.Item(i)("line_compare").ToString & " and ex_num=" & p
            Dim dr() As DataRow = dtStudent.Select(strfil)

            If dr.Length > 0 Then
                ' Writing the answer line number into the student row makes the pairing readable
                ' from the student side. Only this first pass writes it, so lines handled only in
                ' the second pass keep their existing line_compare.
                dr(0).Item("line_compare") = dtv.Item(i)("line_number").ToString
                ' dr_aw is limited to answer words tagged with this student line as well as this
                ' answer line.
                strfil = "stu_line_number=" & dr(0).Item("line_number") & " and line_number=" & dtv.Item(i)("line_number").ToString & " and ex_num=" & p
                Dim dr_aw() As DataRow = dtAnswerWords.Select(strfil)
                strfil = "line_number=" & dr(0).Item("line_number").ToString & " and ex_num=" & p
                Dim dr_sw() As DataRow = dtStudentWords.Select(strfil)
                check_line_word_error(dr(0), dtv.Item(i).Row, dr_aw, p)
                check_line_error(dr(0), dtv.Item(i).Row)
            End If
        Next
        ' Reassigning the same DefaultView replaces the first pass's filter rather than adding to
        ' it.
        dtv = dtAnswer.DefaultView
        dtv.RowFilter = "is_src=0 and ex_num=" & p
        dtv.Sort = "line_number"
        For i As Integer = 0 To dtv.Count - 1
            Dim drs() As DataRow = dtStudent.Select("line_number=" & dtv.Item(i)("line_compare").ToString & " and ex_num=" & p)
            If drs.Length > 0 Then
                Dim dr_aw() As DataRow = dtAnswerWords.Select("stu_line_number=" & drs(0).Item("line_number") & " and line_number=" & dtv.Item(i)("line_number").ToString & " and ex_num=" & p)
                check_line_word_error(drs(0), dtv.Item(i).Row, dr_aw, p)
                check_line_error(drs(0), dtv.Item(i).Row)
            End If
        Next

    End Sub

End Class

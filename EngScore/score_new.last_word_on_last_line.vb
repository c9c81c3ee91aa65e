' Reconciles a student's line with its matched answer line for exercise p, reading and editing the
' shared tables dtStudent, dtStudentWords, dtAnswer and dtAnswerWords. check_last_word_onLastLine
' finds the last answer word already matched. If answer words follow it, the function tests
' whether the student's final word is the start of one of them, at a position worked out from word
' counts. On a match it clears the a_line/b_line marks, lowers line_word_errors and may add to
' get_strikes on the dtAnswer row. Results live only in those rows; the function itself always
' returns False.
Partial Public Class score_new

    ''' <summary>
    ''' line_number identifies the student line in dtStudent and dtStudentWords, stu_line_number is
    ''' the student line in the Max lookup and the dtAnswer pairing, and p is the exercise number.
    ''' ans is never changed, so callers get False.
    ''' </summary>
    Function check_last_word_onLastLine(ByVal position As Integer, ByVal line_number As Integer, ByVal stu_line_number As Integer, ByVal p As Integer)
        Dim condition As String = ""
        Dim ans As Boolean = False
        ' Highest words_number on the student line, which marks the student's last word.
        Dim stu_max_words_no As Integer = dtStudentWords.Compute("Max(words_number)", "line_number=" & stu_line_number & " and ex_num=" & p)

        ' line_compare on the student row names the answer line it was paired with; every
        ' dtAnswerWords lookup below uses this number.
        Dim ans_line_number As Integer = dtStudent.Select("ex_num=" & p & " and line_number=" & line_number)(0).Item("line_compare")

        Dim max_words_no As Integer = 0
        If dtAnswerWords.Compute("Max(words_number)", "line_number=" & ans_line_number & " and ex_num=" & p).ToString = "" Then
            max_words_no = 0
        Else
            max_words_no = dtAnswerWords.Compute("Max(words_number)", "line_number=" & ans_line_number & " and  ex_num=" & p).ToString
        End If
        ' The answer-line row whose get_strikes and line_word_errors counters are changed below;
        ' only its first row is used.
        Dim ans_line() As DataRow = dtAnswer.Select("line_number=" & ans_line_number & " and line_compare=" & stu_line_number & " and ex_num=" & p)

        'first- check prev line last word
        Dim count_c As Integer = 0
        Dim textc As Integer = 0
        ' textc becomes the highest words_number of a non-space answer word with word_compare > 0,
        ' so it is the last answer word already matched. It stays 0 when no word on the line
        ' matched.
        If dtAnswerWords.Compute("Max(words_number)", "words <> ' ' and word_compare>0 and line_number=" & ans_line_number & " and ex_num=" & p) IsNot DBNull.Value Then

            textc = dtAnswerWords.Compute("Max(words_number)", "words <> ' ' and word_compare>0 and line_number=" & ans_line_number & " and ex_num=" & p).ToString
            condition = "word_compare=" & textc & " and line_number=" & line_number & " and ex_num=" & p
            Dim stc As DataRow()

            stc = dtAnswerWords.Select(condition)
            If stc.Length = 0 Then
                count_c = 0

            Else
                Dim stcc As DataRow()
                stcc = dtStudentWords.Select(condition)
                If stcc.Length > 0 Then
                    count_c = stcc(0)("words_number")
                Else
                    count_c = 0

                End If
            End If
        End If

        Dim tot_c As Integer = dtAnswerWords.Compute("Count(words_number)", "words <> ' ' and word_compare=0 and line_number=" & ans_line_number & " and ex_num=" & p & " and words_number>" & textc).ToString

        ' Answer words after the last match are still unmatched, and the tail check runs only when
        ' at least one exists.
        condition = "line_number =" & ans_line_number & " and ex_num=" & p & " and words_number>" & textc & " and words<>' '"
        Dim remain As DataRow() = dtAnswerWords.Select(condition)
        If remain.Length > 0 Then
            Dim stm As DataRow()
            ' Takes the student's last word, which is later tested as a prefix of an answer word,
            ' for example "expl" against "explain".
            stm = dtStudentWords.Select("line_number=" & line_number & " and ex_num=" & p & " and words_number=" & stu_max_words_no)
            Dim string_stu As String = stm(0)("words")
            Dim min_words_no As Integer = 0
            ' Starting position is the first answer word with word_compare_s = 0, pushed right by
            ' two for each student word past it. For example, a minimum of 5 with one student word
            ' beyond it gives 7. Positions move in steps of two here and in the adjustments below.
            If dtAnswerWords.Compute("Min(words_number)", "words <> ' ' and words <> '  ' and line_number =" & ans_line_number & " and ex_num=" & p & " and word_compare_s=0") IsNot DBNull.Value Then
                min_words_no = Convert.ToInt32(dtAnswerWords.Compute("Min(words_number)", "words <> ' ' and words <> '  ' and line_number =" & ans_line_number & " and ex_num=" & p & " and word_compare_s=0"))
                Dim c As Integer = min_words_no
                c = c + dtStudentWords.Select("line_number=" & line_number & " and ex_num=" & p & " and words_number>" & min_words_no).Length * 2
                min_words_no = c
            Else
                ' With no such answer word, the student line's word count is used as the position.
                min_words_no = min_words_no + dtStudentWords.Select("line_number=" & line_number & " and ex_num=" & p).Length
            End If

            ' Moves back two positions when the word there is still marked in a_line and starts
            ' with the student's last word.
            If dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & min_words_no - 2 & " and words<>' '").Length > 0 Then
                If dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & min_words_no - 2 & " and words<>' '")(0)("a_line").ToString <> "" Then
                    If dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & min_words_no - 2 & " and words<>' '")(0)("words").ToString.StartsWith(string_stu) = True Then
                        min_words_no = min_words_no - 2
                    End If
                End If
            End If

            ' ahe is two positions for each answer word marked '-' beyond the first, so three such
            ' words give 4. The same prefix test then decides whether to move forward by that
            ' much.
            Dim ahe As Integer = (dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words<>'' and a_line='-'").Length - 1) * 2
            If dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & min_words_no + ahe & " and words<>' '").Length > 0 Then
                If dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & min_words_no + ahe & " and words<>' '")(0)("a_line").ToString <> "" Then
                    If dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & min_words_no + ahe & " and words<>' '")(0)("words").ToString.StartsWith(string_stu) = True Then
                        min_words_no = min_words_no + ahe
                    End If
                End If
            End If

            Dim max_words_ans As String = ""
            ' Answer word at the chosen position, or "" when none exists, so the StartsWith test
            ' below fails.
            If dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & min_words_no).Length > 0 Then
                max_words_ans = dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & min_words_no)(0)("words")
            End If
            ' Highest position on the answer line, used as the end of the clearing loops.
            Dim max_no As Integer = Convert.ToInt32(dtAnswerWords.Compute("Max(words_number)", "line_number =" & ans_line_number & " and ex_num=" & p))
            ' Prefix match: the student's word length is added to get_strikes and the student
            ' word's b_line mark is cleared.
            If max_words_ans.StartsWith(string_stu) Then
                ans_line(0)("get_strikes") = ans_line(0)("get_strikes") + stm(0)("words").ToString.Length
                stm(0)("b_line") = ""
                ' Clears every answer word from the chosen position to the end of the line. Each
                ' non-blank word lowers line_word_errors by one, but never below zero, and a
                ' double-space row only loses its mark. Positions with no row throw on (0) and are
                ' skipped by the empty Catch.
                For i As Integer = min_words_no To max_no
                    Try
                        If dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & i)(0)("words") <> " " And dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & i)(0)("words") <> "  " Then
                            If ans_line(0)("line_word_errors") >= 1 Then
                                ans_line(0)("line_word_errors") = ans_line(0)("line_word_errors") - 1
                            End If
                            dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & i)(0)("a_line") = ""
                        ElseIf dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & i)(0)("words") = "  " Then
                            dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & i)(0)("a_line") = ""
                        End If
                    Catch ex As Exception
                    End Try
                Next

            ElseIf textc + 2 = max_no Then

                ' Only one position remains after the last matched word. If it starts with the
                ' student's word, that single word and the student's word are unmarked and one
                ' error is removed, with no get_strikes added.
                max_words_ans = dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & textc + 2)(0)("words")
                If max_words_ans.StartsWith(string_stu) = True Then
                    dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & textc + 2)(0)("a_line") = ""
                    stm(0)("b_line") = ""
                    If ans_line(0)("line_word_errors") >= 1 Then ans_line(0)("line_word_errors") = ans_line(0)("line_word_errors") - 1
                End If
            Else

                ' When the answer word two positions before the last match equals the student's
                ' word exactly, the start moves back by one.
                If textc > 2 Then
                    If dtAnswerWords.Select("line_number =" & ans_line_number & " and ex_num=" & p & " and words_number=" & textc - 2)(0)("words") = string_stu Then
                        min_words_no = min_words_no - 1
                    End If
                End If
                ' Same clearing as the prefix-match loop, but get_strikes and the student's b_line
                ' are left unchanged.
                For i As Integer = min_words_no To max_no
                    Try
                        If dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & i)(0)("words") <> " " And dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & i)(0)("words") <> "  " Then
                            If ans_line(0)("line_word_errors") >= 1 Then
                                ans_line(0)("line_word_errors") = ans_line(0)("line_word_errors") - 1
                            End If
                            dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & i)(0)("a_line") = ""
                        ElseIf dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & i)(0)("words") = "  " Then
                            dtAnswerWords.Select("line_number=" & ans_line_number & " and ex_num=" & p & " and words_number=" & i)(0)("a_line") = ""
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If

        End If

        Return ans
    End Function

    ''' <summary>
    ''' Matches answer-word rows whose text is empty and whose a_line is still '-'.
    ''' </summary>
    Public Function checkEmptyError(ByVal p As Integer)
        Dim condition As String = "words='' and a_line='-'"
        Dim empty_word_ans As DataRow() = dtAnswerWords.Select(condition)
        Return Nothing
    End Function

End Class

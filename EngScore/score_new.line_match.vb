' Pairs each line of one exercise's reference answer with the student line or lines it best
' matches. It reads per-pair word counts from dtCompare and writes each pairing into dtStudent,
' dtAnswer and dtAnswerWords. Four passes run in a fixed order, and each later pass works only on
' student lines that earlier passes left with line_compare=0. The first pass is driven from the
' answer lines, the second from the unmatched student lines, and the last two use the previous
' student line's pairing to guess where an unmatched line belongs. All passes share the
' class-level tables and dtCompare.DefaultView, whose RowFilter and Sort are reassigned many
' times.
Imports System.Data.OleDb

Partial Public Class score_new

    ''' <summary>
    ''' p is the exercise number used in every ex_num filter. Passes one, two and four are limited
    ''' to that exercise, but several lookups on line_number alone are not.
    ''' </summary>
    Sub check_student_number(ByVal p As Integer)
        Dim myew As Integer = 0
        ' Compute returns DBNull when exercise p has no answer rows, so myew stays 0 and the
        ' answer-line loop below is skipped entirely.
        If Not dtAnswer.Compute("Max(line_number)", "ex_num=" & p) Is DBNull.Value Then
            myew = Convert.ToInt32(dtAnswer.Compute("Max(line_number)", "ex_num=" & p))
        End If


        For ih As Integer = 1 To myew


            Dim my_er As Integer = 0
            If DBNull.Value.Equals(dtCompare.Compute("Min(word_errors)", "ex_num=" & p & " and ans_line_number=" & ih)) Then
                my_er = 0
            Else
                my_er = Convert.ToInt32(dtCompare.Compute("Min(word_errors)", "ex_num=" & p & " and ans_line_number=" & ih))
            End If


            Dim my_cr As Integer = 0
            ' DBNull means no compare rows exist for this answer line, so my_cr stays 0 and the
            ' line gets no pairing in this pass.
            If DBNull.Value.Equals(dtCompare.Compute("Max(word_corrects)", "ex_num=" & p & " and ans_line_number=" & ih)) Then
                my_cr = 0
            Else

                Dim go_count As Integer = 0
                ' Keeps only pairings where at least half the pair's words count as correct, e.g.
                ' 4 of 8 gives 0.5 and passes but 3 of 8 fails. Converting both columns to Double
                ' keeps the ratio fractional.
                Dim my_select As DataRow() = dtCompare.Select("(CONVERT(word_corrects,'System.Double')/CONVERT(line_words,'System.Double'))>=0.5 and ans_line_number=" & ih & " and ex_num=" & p)
                If my_select.Length > 0 Then
                    Dim my_list_wd_correct As New List(Of Integer)
                    For i5 As Integer = 0 To my_select.Length - 1
                        ' Looks up whether the paired student line is a last line
                        ' (is_last_line=1). This lookup has no ex_num filter, so it matches that
                        ' line number in any exercise.
                        Dim dr_student_line_number_ck As DataRow() = dtStudent.Select("line_number=" & my_select(i5)("stu_line_number") & " and is_last_line=1")
                        If dr_student_line_number_ck.Length <= 0 Then
                            ' For a student line that is not a last line, my_cr becomes the
                            ' largest qualifying word_corrects seen so far. Sorting the list does
                            ' not change its Max.
                            my_list_wd_correct.Add(my_select(i5)("word_corrects"))
                            my_list_wd_correct.Sort()
                            my_cr = my_list_wd_correct.Max
                            go_count += 1
                        Else
                            If my_select(i5)("stu_line_number") = ih Then
                                my_cr = my_select(i5)("word_corrects")
                            End If
                        End If
                    Next

                End If

            End If


            Dim sqlstr As String
            Dim mye As DataRow()
            Console.WriteLine("設定行號：" & ih)
            ' With no qualifying pairing my_cr is 0, so this answer line stays unmatched here and
            ' its student lines are left to the later passes.
            If my_cr > 0 Then
                ' my_cr can be below the best count when the last-line override applied, so this
                ' filter may return several rows.
                sqlstr = "word_corrects>=" & my_cr & " and ans_line_number=" & ih & " and ex_num=" & p
                mye = dtCompare.Select(sqlstr)


                ' DefaultView belongs to dtCompare, so setting RowFilter replaces whatever filter
                ' was there and later assignments change what dv_compare shows. Every row here
                ' shares one ans_line_number, so the sort key does not separate them.
                Dim dv_compare As DataView = dtCompare.DefaultView
                dv_compare.RowFilter = sqlstr
                dv_compare.Sort = "ans_line_number asc"

                Dim go_num As Integer = 0


                ' Exactly one pairing reaches my_cr: accept it if check_student_compare agrees,
                ' otherwise search downward through lower counts.
                If dv_compare.Count = 1 Then
                    Dim my_topnumber As String = dv_compare(0)("stu_line_number").ToString
                    If check_student_compare(my_cr, my_topnumber, p) = True Then


                        ' The is_use=0 condition keeps a student line that is already paired from
                        ' being claimed a second time.
                        sqlstr = "line_number=" & dv_compare(0)("stu_line_number").ToString & " and ex_num=" & p & " and is_use=0"
                        Dim drStudent As DataRow() = dtStudent.Select(sqlstr)
                        If drStudent.Length > 0 Then
                            ' A pairing is written in three places: the student row gets the
                            ' answer line, the original answer row (is_src=1) gets the student
                            ' line, and every word of the answer line gets stu_line_number. Later
                            ' passes treat line_compare=0 as unmatched, so all three must stay in
                            ' step.
                            drStudent(0)("line_compare") = ih
                            ' dr_answer(0) assumes an is_src=1 row exists for this answer line; an
                            ' empty result would throw IndexOutOfRangeException.
                            Dim dr_answer As DataRow() = dtAnswer.Select("is_src=1 and ex_num=" & p & " and line_number=" & ih)
                            dr_answer(0)("line_compare") = dv_compare(0)("stu_line_number").ToString
                            drStudent(0)("is_use") = 1
                            Dim dr_answerWords As DataRow() = dtAnswerWords.Select("line_number=" & ih & " and ex_num=" & p)
                            For i As Integer = 0 To dr_answerWords.Length - 1
                                dr_answerWords(i)("stu_line_number") = dv_compare(0)("stu_line_number").ToString
                            Next

                        End If

                    Else
                        ' Tries exact counts from my_cr-1 down to 1 and stops at the first
                        ' accepted pairing. At each count only the first row of the view is
                        ' considered.
                        For w As Integer = my_cr - 1 To 1 Step -1
                            sqlstr = "word_corrects=" & w & " and ans_line_number=" & ih & " and ex_num=" & p
                            mye = dtCompare.Select(sqlstr)


                            dv_compare = dtCompare.DefaultView
                            dv_compare.RowFilter = sqlstr
                            dv_compare.Sort = "ans_line_number asc"
                            If dv_compare.Count > 0 Then


                                my_topnumber = dv_compare(0)("stu_line_number").ToString
                                If check_student_compare(w, my_topnumber, p) = True Then

                                    sqlstr = "line_number=" & dv_compare(0)("stu_line_number").ToString & " and ex_num=" & p & " and is_use=0"
                                    Dim drStudent As DataRow() = dtStudent.Select(sqlstr)
                                    If drStudent.Length > 0 Then

                                        ' Gap rule: a student line more than 5 lines before the
                                        ' answer line is rejected and the whole downward search
                                        ' ends, e.g. ih 12 with student 6 gives 6 and stops, while
                                        ' student 7 gives 5 and passes. A student line after the
                                        ' answer line gives a negative difference and always
                                        ' passes.
                                        If (ih - dv_compare(0)("stu_line_number")) > 5 Then
                                            Exit For

                                        End If

                                        drStudent(0)("line_compare") = ih
                                        drStudent(0)("is_use") = 1
                                        sqlstr = "is_src=1 and ex_num=" & p & " and line_number=" & ih
                                        Dim dr_answer As DataRow() = dtAnswer.Select(sqlstr)
                                        dr_answer(0)("line_compare") = dv_compare(0)("stu_line_number").ToString
                                        sqlstr = "line_number=" & ih & " and ex_num=" & p
                                        Dim dr_answerWords As DataRow() = dtAnswerWords.Select(sqlstr)
                                        For i As Integer = 0 To dr_answerWords.Length - 1
                                            dr_answerWords(i)("stu_line_number") = dv_compare(0)("stu_line_number").ToString
                                        Next

                                        ' One pairing per answer line is enough, so lower counts
                                        ' are not tried.
                                        Exit For

                                    Else

                                    End If
                                Else

                                End If
                            End If
                        Next
                    End If
                ElseIf (dv_compare.Count > 1) Then

                    ' Several student lines reach my_cr. The first row becomes the primary
                    ' pairing, and each later accepted row is attached as an extra student line
                    ' for the same answer line.
                    For ij As Integer = 0 To dv_compare.Count - 1


                        sqlstr = "line_number=" & dv_compare(ij)("stu_line_number").ToString & " and ex_num=" & p & " and is_use=0"
                        Dim drStudent As DataRow() = dtStudent.Select(sqlstr)


                        ' The first candidate is checked with the gap rule. Later candidates are
                        ' not.
                        If ij = 0 Then

                            Dim my_topnumber As String = dv_compare(ij)("stu_line_number").ToString
                            If check_student_compare(my_cr, my_topnumber, p) = True Then
                                If drStudent.Length > 0 Then

                                    ' Exit For leaves the candidate loop, so when the first
                                    ' candidate is too far back, none of the others are paired in
                                    ' this pass.
                                    If (ih - dv_compare(ij)("stu_line_number")) > 5 Then
                                        Exit For

                                    End If

                                    drStudent(0)("line_compare") = ih
                                    drStudent(0)("is_use") = 1
                                    Dim dr_answer As DataRow() = dtAnswer.Select("is_src=1 and ex_num=" & p & " and line_number=" & ih)
                                    ' Here ij is 0, so dv_compare(0) is the current candidate.
                                    dr_answer(0)("line_compare") = dv_compare(0)("stu_line_number").ToString
                                    Dim dr_answerWords As DataRow() = dtAnswerWords.Select("line_number=" & ih & " and ex_num=" & p)
                                    For i As Integer = 0 To dr_answerWords.Length - 1
                                        dr_answerWords(i)("stu_line_number") = dv_compare(0)("stu_line_number").ToString
                                    Next

                                End If
                            End If

                        Else

                            ' Later candidates skip the gap rule and are accepted on
                            ' check_student_compare and availability alone.
                            If check_student_compare(my_cr, dv_compare(ij)("stu_line_number").ToString, p) = True Then
                                If drStudent.Length > 0 Then

                                    drStudent(0)("line_compare") = ih
                                    drStudent(0)("is_use") = 1
                                    ' Selects by line_number only, without ex_num or is_src, so
                                    ' ans_line(0) is whichever row with that number the table
                                    ' returns first.
                                    Dim ans_line As DataRow() = dtAnswer.Select("line_number=" & ih)
                                    ' line_compare is compared as the text "0", meaning unmatched.
                                    ' If the answer line has no student line yet, this candidate
                                    ' becomes its primary pairing.
                                    If ans_line(0)("line_compare").ToString = "0" Then
                                        ans_line(0)("line_compare") = dv_compare(ij)("stu_line_number").ToString

                                        Dim drr As DataRow() = dtAnswerWords.Select("line_number=" & ih & " and ex_num=" & p)
                                        For ik As Integer = 0 To drr.Length - 1
                                            drr(ik)("stu_line_number") = dv_compare(ij)("stu_line_number").ToString
                                        Next

                                    Else
                                        ' Otherwise the answer line is cloned as an is_src=0 row
                                        ' pointing at this student line, with line_strikes reset.
                                        ' Each of its word rows is cloned with the new
                                        ' stu_line_number, so one answer line can be scored
                                        ' against several student lines.
                                        Dim row_new_answer As DataRow = dtAnswer.NewRow
                                        row_new_answer("line_number") = ans_line(0)("line_number").ToString
                                        row_new_answer("line_words") = ans_line(0)("line_words").ToString
                                        row_new_answer("line_strikes") = 0
                                        row_new_answer("is_paragraph_last_line") = ans_line(0)("is_paragraph_last_line").ToString
                                        row_new_answer("ex_num") = p
                                        row_new_answer("is_src") = 0
                                        row_new_answer("line_compare") = dv_compare(ij)("stu_line_number").ToString
                                        dtAnswer.Rows.Add(row_new_answer)

                                        Dim drr As DataRow() = dtAnswerWords.Select("line_number=" & ih & " and ex_num=" & p)
                                        For ik As Integer = 0 To drr.Length - 1
                                            Dim row_addNewAnswerWords As DataRow = dtAnswerWords.NewRow
                                            row_addNewAnswerWords("words") = drr(ik)("words")
                                            row_addNewAnswerWords("words_number") = drr(ik)("words_number")
                                            row_addNewAnswerWords("line_number") = drr(ik)("line_number")
                                            row_addNewAnswerWords("stu_line_number") = dv_compare(ij)("stu_line_number").ToString
                                            row_addNewAnswerWords("ex_num") = p
                                            dtAnswerWords.Rows.Add(row_addNewAnswerWords)
                                        Next

                                    End If

                                End If

                            End If
                        End If

                    Next

                End If

            End If


            ' Every case calls test(p), so it runs once after each answer line is processed,
            ' whatever ih is.
            Select Case ih
                Case 3
                    test(p)
                Case 42
                    test(p)
                Case Else
                    test(p)
            End Select

        Next


        ' Pass two works from the student side on exercise p's lines that pass one left unmatched.
        Dim find_stu_student_rows As DataRow() = dtStudent.Select("ex_num=" & p & " and line_compare=0")

        For is_select As Integer = 0 To find_stu_student_rows.Length - 1
            Dim my_filter As String = "ex_num=" & p & " and stu_line_number=" & find_stu_student_rows(is_select)("line_number").ToString
            ' Compute returns DBNull when the student line has no compare rows, and converting
            ' DBNull to Integer throws InvalidCastException. Each unmatched student line is
            ' therefore expected to have compare rows.
            Dim my_min_errors As Integer = dtCompare.Compute("Min(word_errors)", my_filter)
            Dim my_max_corrects As Integer = 0

            my_filter = "ex_num=" & p & " and stu_line_number=" & find_stu_student_rows(is_select)("line_number").ToString
            my_max_corrects = Convert.ToInt32(dtCompare.Compute("Max(word_corrects)", my_filter))



            ' A student line with no correct word in any pairing is left for passes three and
            ' four.
            If my_max_corrects > 0 Then

                Dim dv_compare As DataView
                dv_compare = dtCompare.DefaultView
                ' Candidates are every answer line sharing at least one correct word, best count
                ' first, then lowest answer line. E.g. (ans 4: 3), (ans 2: 3), (ans 9: 5) are
                ' tried in the order 9, 2, 4.
                dv_compare.RowFilter = "word_corrects>0 and word_corrects<=" & my_max_corrects & " and stu_line_number=" & find_stu_student_rows(is_select)("line_number").ToString & " and ex_num=" & p
                dv_compare.Sort = "word_corrects desc, ans_line_number asc"


                ' ToTable copies the view's rows in sorted order into a separate table. The loop
                ' iterates that snapshot because branches below reassign
                ' dtCompare.DefaultView.RowFilter, which would change a live view mid-loop.
                Dim dr_filter As DataRow() = dv_compare.ToTable.Select


                For ie As Integer = 0 To dr_filter.Length - 1

                    ' Skips answer lines that some used student line of this exercise already
                    ' points to.
                    Dim dr_check As DataRow() = dtStudent.Select("line_compare=" & dr_filter(ie)("ans_line_number").ToString & " and ex_num=" & p & " and is_use=1")

                    If dr_check.Length <= 0 Then
                        ' Selects by line_number only, with no ex_num or is_src, and dr_answer(0)
                        ' assumes at least one row exists.
                        Dim dr_answer As DataRow() = dtAnswer.Select("line_number=" & dr_filter(ie)("ans_line_number").ToString)
                        ' Re-reading with is_use=0 means that once this student line has been
                        ' paired, later candidates for it find nothing and are skipped.
                        Dim dr_student As DataRow() = dtStudent.Select("is_use=0 and line_number=" & dr_filter(ie)("stu_line_number").ToString & " and ex_num=" & p)
                        If dr_student.Length > 0 Then

                            ' Same gap rule as pass one, but it only skips this candidate, e.g.
                            ' answer 10 with student 4 gives 6, so the next candidate is tried.
                            If (dr_answer(0)("line_number") - dr_student(0)("line_number")) > 5 Then
                                Continue For
                            End If

                            ' Student lines that are not last lines are matched from their own
                            ' side. Last lines take the answer-driven branch further down.
                            If dr_student(0)("is_last_line").ToString = "0" Then

                                If dr_answer(0)("line_compare").ToString = "0" Then
                                    ' When check_blank returns True for the student text, the
                                    ' candidate is skipped without pairing.
                                    If (check_blank(dr_student(0)("line_words"))) = True Then
                                        Continue For
                                    End If

                                    ' Links the student line as the answer line's primary pairing.
                                    ' Exit For then stops at this first acceptable candidate.
                                    dr_student(0)("is_use") = 1
                                    dr_student(0)("line_compare") = dr_answer(0)("line_number").ToString


                                    Dim aa As DataRow() = dtAnswerWords.Select("line_number=" & dr_answer(0)("line_number") & " and ex_num=" & p)
                                    For ia As Integer = 0 To aa.Length - 1
                                        aa(ia)("stu_line_number") = dr_student(0)("line_number").ToString
                                    Next

                                    If (dr_answer(0)("line_number") - dr_student(0)("line_number")) > 5 Then
                                        Continue For
                                    End If

                                    dr_answer(0)("line_compare") = dr_student(0)("line_number").ToString

                                    Exit For
                                Else
                                    ' The answer line already has a student line, so this student
                                    ' line is attached as an extra through a new is_src=0 answer
                                    ' row. Unlike pass one's clones, that row gets no
                                    ' is_paragraph_last_line.
                                    dr_student(0)("line_compare") = dr_answer(0)("line_number")
                                    dr_student(0)("is_use") = 1
                                    Dim row_new_answer As DataRow = dtAnswer.NewRow
                                    row_new_answer("line_number") = dr_answer(0)("line_number").ToString
                                    row_new_answer("line_words") = dr_answer(0)("line_words").ToString
                                    row_new_answer("line_strikes") = 0
                                    row_new_answer("ex_num") = p
                                    row_new_answer("is_src") = 0
                                    row_new_answer("line_compare") = dr_filter(ie)("stu_line_number").ToString

                                    dtAnswer.Rows.Add(row_new_answer)


                                    ' Splits the answer text into word rows for the new answer
                                    ' row. Runs of non-spaces and runs of spaces become
                                    ' alternating entries numbered from 1, e.g. "ab cd" gives
                                    ' "ab"(1), " "(2), "cd"(3), and " a" gives " "(1), "a"(2).
                                    Dim i_words As Integer = 0
                                    Dim choose As Integer = 0
                                    Dim s_text As String = ""
                                    Dim have_text As Boolean = False
                                    Dim word_count As Integer = 0
                                    Do
                                        ' Substring(0, 1) on the first pass needs non-empty
                                        ' line_words; an empty answer text throws
                                        ' ArgumentOutOfRangeException.
                                        Dim text_each As String = row_new_answer("line_words").Substring(i_words, 1)
                                        If text_each <> " " Then
                                            ' have_text is True while s_text holds a run of
                                            ' spaces. A non-space character ends that run, which
                                            ' is stored as its own entry before the new word
                                            ' starts.
                                            If have_text = True Then
                                                word_count += 1
                                                Dim row_new_answerWords As DataRow = dtAnswerWords.NewRow
                                                row_new_answerWords("line_number") = row_new_answer("line_number")
                                                row_new_answerWords("words") = s_text
                                                row_new_answerWords("ex_num") = p
                                                row_new_answerWords("words_number") = word_count
                                                row_new_answerWords("stu_line_number") = dr_filter(ie)("stu_line_number")
                                                dtAnswerWords.Rows.Add(row_new_answerWords)
                                                s_text = ""
                                                have_text = False
                                            End If

                                            s_text += text_each


                                        Else


                                            ' A space ends the current word and stores it. The
                                            ' IndexOf test stops a growing run of spaces from
                                            ' being stored at every space, so "a  b" yields "a", "
                                            ' ", "b".
                                            If s_text <> "" And (s_text.IndexOf(" ")) = -1 Then
                                                word_count += 1
                                                Dim row_new_answerWords As DataRow = dtAnswerWords.NewRow
                                                row_new_answerWords("line_number") = row_new_answer("line_number")
                                                row_new_answerWords("words") = s_text
                                                row_new_answerWords("ex_num") = p
                                                row_new_answerWords("words_number") = word_count
                                                row_new_answerWords("stu_line_number") = dr_filter(ie)("stu_line_number")
                                                dtAnswerWords.Rows.Add(row_new_answerWords)
                                                s_text = ""
                                            End If
                                            ' Marks s_text as holding spaces, so the next
                                            ' non-space character flushes them.
                                            have_text = True
                                            s_text += text_each
                                        End If
                                        i_words += 1
                                    Loop Until i_words > (row_new_answer("line_words").Length - 1)


                                    ' The loop never stores the last token, so it is flushed here.
                                    If s_text <> "" Then
                                        word_count += 1
                                        Dim row_new_answerWords As DataRow = dtAnswerWords.NewRow
                                        row_new_answerWords("line_number") = row_new_answer("line_number")
                                        row_new_answerWords("words") = s_text
                                        row_new_answerWords("ex_num") = p
                                        row_new_answerWords("words_number") = word_count
                                        row_new_answerWords("stu_line_number") = dr_filter(ie)("stu_line_number")
                                        dtAnswerWords.Rows.Add(row_new_answerWords)
                                    End If

                                    ' Stops after this extra pairing, so the student line is
                                    ' attached to at most one answer line in this branch.
                                    Exit For
                                End If
                            Else


                                ' The student line is a last line, so matching restarts from the
                                ' answer line's side, much like pass one. No Exit For follows this
                                ' branch, so the loop over this student line's remaining
                                ' candidates continues.
                                Dim my_ans_line_number As Integer = dr_answer(0)("line_number")

                                ' dr_filter(ie) is itself a compare row for this answer line and
                                ' exercise, so Compute always finds at least one row here and
                                ' never returns DBNull.
                                my_max_corrects = Convert.ToInt32(dtCompare.Compute("Max(word_corrects)", "ex_num=" & p & " and ans_line_number=" & my_ans_line_number))
                                If my_max_corrects > 0 Then

                                    ' Takes every student line sharing at least one correct word
                                    ' with this answer line, up to the best count.
                                    Dim sqlstr As String = "word_corrects>0 and word_corrects<=" & my_max_corrects & " and ans_line_number=" & my_ans_line_number & " and ex_num=" & p
                                    Dim dr_same_result As DataRow() = dtCompare.Select(sqlstr)

                                    Dim dv_compare_ans As DataView = dtCompare.DefaultView
                                    dv_compare_ans.RowFilter = sqlstr
                                    dv_compare_ans.Sort = "ans_line_number asc"
                                    ' One candidate: accept it if check_student_compare agrees
                                    ' with the best count, otherwise search lower counts.
                                    If dv_compare_ans.Count = 1 Then


                                        Dim my_topnumber As String = dv_compare_ans(0)("stu_line_number").ToString
                                        If check_student_compare(my_max_corrects, my_topnumber, p) = True Then
                                            sqlstr = "line_number=" & dv_compare_ans(0)("stu_line_number").ToString & " and ex_num=" & p & " and is_use=0"
                                            Dim drStudent As DataRow() = dtStudent.Select(sqlstr)
                                            If drStudent.Length > 0 Then

                                                If (dr_answer(0)("line_number") - drStudent(0)("line_number")) > 5 Then
                                                    ' Exit For leaves the candidate loop over dr_filter,
                                                    ' ending pass two for this student line.
                                                    Exit For
                                                End If

                                                drStudent(0)("line_compare") = dr_answer(0)("line_number")
                                                drStudent(0)("is_use") = 1
                                                sqlstr = "is_src=1 and ex_num=" & p & " and line_number=" & my_ans_line_number
                                                Dim dr_answer2 As DataRow() = dtAnswer.Select(sqlstr)
                                                dr_answer2(0)("line_compare") = dv_compare_ans(0)("stu_line_number").ToString

                                                sqlstr = "line_number=" & my_ans_line_number & " and ex_num=" & p
                                                Dim dr_answerWords As DataRow() = dtAnswerWords.Select(sqlstr)
                                                For i As Integer = 0 To dr_answerWords.Length - 1
                                                    dr_answerWords(i)("stu_line_number") = dv_compare_ans(0)("stu_line_number").ToString
                                                Next
                                            End If
                                        Else
                                            ' Tries counts from max-1 down to 1. Unlike pass one,
                                            ' every row at each count is tried in order until one
                                            ' is accepted.
                                            For w As Integer = my_max_corrects - 1 To 1 Step -1
                                                sqlstr = "word_corrects=" & w & " and ans_line_number=" & my_ans_line_number & " and ex_num=" & p
                                                dr_same_result = dtCompare.Select(sqlstr)

                                                dv_compare_ans = dtCompare.DefaultView
                                                dv_compare_ans.RowFilter = sqlstr
                                                dv_compare_ans.Sort = "ans_line_number asc"
                                                If dv_compare_ans.Count > 0 Then

                                                    Dim goto_next_step As Boolean = False
                                                    For ig As Integer = 0 To dv_compare_ans.Count - 1
                                                        my_topnumber = dv_compare_ans(ig)("stu_line_number").ToString

                                                        ' check_student_compare receives the student line
                                                        ' number as an Integer here, but as text in the
                                                        ' other calls.
                                                        If check_student_compare(w, CInt(my_topnumber), p) = True Then

                                                            sqlstr = "line_number=" & dv_compare_ans(ig)("stu_line_number").ToString & " and ex_num=" & p & " and is_use=0"
                                                            Dim drStudent As DataRow() = dtStudent.Select(sqlstr)
                                                            If drStudent.Length > 0 Then


                                                                ' Continue For moves to the next row at the same
                                                                ' count instead of ending the search.
                                                                If (dr_answer(0)("line_number") - drStudent(0)("line_number")) > 5 Then

                                                                    Continue For
                                                                End If

                                                                drStudent(0)("line_compare") = my_ans_line_number
                                                                drStudent(0)("is_use") = 1
                                                                sqlstr = "is_src=1 and ex_num=" & p & " and line_number=" & my_ans_line_number
                                                                Dim dr_answer2 As DataRow() = dtAnswer.Select(sqlstr)
                                                                dr_answer2(0)("line_compare") = dv_compare_ans(ig)("stu_line_number").ToString

                                                                sqlstr = "line_number=" & my_ans_line_number & " and ex_num=" & p
                                                                Dim dr_answerWords As DataRow() = dtAnswerWords.Select(sqlstr)
                                                                For i As Integer = 0 To dr_answerWords.Length - 1
                                                                    dr_answerWords(i)("stu_line_number") = dv_compare_ans(ig)("stu_line_number").ToString
                                                                Next
                                                                ' The flag carries success out of the row loop so
                                                                ' the outer count loop stops as well.
                                                                goto_next_step = True
                                                                Exit For
                                                            Else

                                                            End If
                                                        Else

                                                        End If
                                                    Next

                                                    ' Without this check the outer loop would go on to
                                                    ' lower counts and could pair the answer line again.
                                                    If goto_next_step = True Then
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                        End If


                                    ElseIf (dv_compare_ans.Count > 1) Then

                                        ' Several candidates. The first row is paired without
                                        ' check_student_compare, and later rows are attached as
                                        ' extra student lines.
                                        For ij As Integer = 0 To dv_compare_ans.Count - 1

                                            sqlstr = "line_number=" & dv_compare_ans(ij)("stu_line_number").ToString & " and ex_num=" & p & " and is_use=0"
                                            Dim drStudent As DataRow() = dtStudent.Select(sqlstr)


                                            If ij = 0 Then

                                                If drStudent.Length > 0 Then

                                                    ' A first row more than 5 lines back ends the row
                                                    ' loop, so later rows are not paired either.
                                                    If (my_ans_line_number - dv_compare_ans(ij)("stu_line_number")) > 5 Then
                                                        Exit For
                                                    End If

                                                    drStudent(0)("line_compare") = my_ans_line_number
                                                    drStudent(0)("is_use") = 1
                                                    Dim dr_answer2 As DataRow() = dtAnswer.Select("is_src=1 and ex_num=" & p & " and line_number=" & my_ans_line_number)
                                                    dr_answer2(0)("line_compare") = dv_compare_ans(0)("stu_line_number").ToString
                                                    Dim dr_answerWords As DataRow() = dtAnswerWords.Select("line_number=" & my_ans_line_number & " and ex_num=" & p)
                                                    For i As Integer = 0 To dr_answerWords.Length - 1
                                                        dr_answerWords(i)("stu_line_number") = dv_compare_ans(0)("stu_line_number").ToString
                                                    Next


                                                End If


                                            Else


                                                ' Later rows also end the loop on the gap rule
                                                ' rather than being skipped one by one.
                                                If drStudent.Length > 0 Then

                                                    If (my_ans_line_number - drStudent(0)("line_number")) > 5 Then
                                                        Exit For
                                                    End If

                                                    drStudent(0)("line_compare") = my_ans_line_number
                                                    drStudent(0)("is_use") = 1
                                                    Dim ans_line As DataRow() = dtAnswer.Select("line_number=" & my_ans_line_number)
                                                    ' The first row returned for this line number
                                                    ' decides: if it is unmatched, the student line
                                                    ' becomes the primary pairing.
                                                    If ans_line(0)("line_compare").ToString = "0" Then

                                                        If (my_ans_line_number - drStudent(0)("line_number")) <= 5 Then
                                                            ans_line(0)("line_compare") = drStudent(0)("line_number")
                                                            Dim drr As DataRow() = dtAnswerWords.Select("line_number=" & my_ans_line_number & " and ex_num=" & p)
                                                            For ik As Integer = 0 To drr.Length - 1
                                                                drr(ik)("stu_line_number") = dv_compare_ans(ij)("stu_line_number").ToString
                                                            Next
                                                        End If


                                                    Else
                                                        ' Counts the answer rows with this line number that
                                                        ' already name this student line. A clone is made
                                                        ' only when none do, so repeated passes over a
                                                        ' pairing do not duplicate it.
                                                        Dim check_true As Integer = 0
                                                        For id As Integer = 0 To ans_line.Length - 1

                                                            If ans_line(id)("line_compare") = dv_compare_ans(ij)("stu_line_number") Then
                                                                check_true += 1
                                                            End If

                                                        Next
                                                        If check_true = 0 Then

                                                            ' The clone copies line number, text and paragraph
                                                            ' flag, resets line_strikes and marks is_src=0. The
                                                            ' word rows cloned after it carry the new student
                                                            ' line.
                                                            Dim row_new_answer As DataRow = dtAnswer.NewRow
                                                            row_new_answer("line_number") = ans_line(0)("line_number").ToString
                                                            row_new_answer("line_words") = ans_line(0)("line_words").ToString
                                                            row_new_answer("line_strikes") = 0

                                                            row_new_answer("is_paragraph_last_line") = ans_line(0)("is_paragraph_last_line").ToString

                                                            row_new_answer("ex_num") = p
                                                            row_new_answer("is_src") = 0

                                                            row_new_answer("line_compare") = dv_compare_ans(ij)("stu_line_number").ToString

                                                            dtAnswer.Rows.Add(row_new_answer)

                                                            Dim drr As DataRow() = dtAnswerWords.Select("line_number=" & my_ans_line_number & " and ex_num=" & p)
                                                            For ik As Integer = 0 To drr.Length - 1
                                                                Dim row_addNewAnswerWords As DataRow = dtAnswerWords.NewRow
                                                                row_addNewAnswerWords("words") = drr(ik)("words")
                                                                row_addNewAnswerWords("words_number") = drr(ik)("words_number")
                                                                row_addNewAnswerWords("line_number") = drr(ik)("line_number")
                                                                row_addNewAnswerWords("stu_line_number") = dv_compare_ans(ij)("stu_line_number").ToString
                                                                row_addNewAnswerWords("ex_num") = p
                                                                dtAnswerWords.Rows.Add(row_addNewAnswerWords)
                                                            Next

                                                        End If
                                                    End If

                                                End If

                                            End If

                                        Next

                                    End If




                                End If

                            End If
                        End If

                    End If


                Next

            End If


        Next


        ' Pass three takes every student line still unmatched, across all exercises since there is
        ' no ex_num filter. It guesses the expected answer line from the line just above it.
        Dim dr_student_line_compare_is_zero As DataRow() = dtStudent.Select("line_compare=0")

        If dr_student_line_compare_is_zero.Length > 0 Then

            For l0 As Integer = 0 To dr_student_line_compare_is_zero.Length - 1

                Dim dr_stu As Integer = dr_student_line_compare_is_zero(l0)("line_number")
                Try
                    Dim dr_student As DataRow() = dtStudent.Select("line_number=" & dr_stu - 1)

                    dr_stu = dr_student(0)("line_compare") + 1
                Catch ex As Exception
                    ' When no previous student row exists, dr_student(0) throws and the student
                    ' line's own number is used as the expected answer line.
                    dr_stu = dr_student_line_compare_is_zero(l0)("line_number")

                End Try

                Dim dr_compare_near As DataRow() = dtCompare.Select("stu_line_number=" & dr_student_line_compare_is_zero(l0)("line_number") & " and ans_line_number <=" & dr_stu + 5 & " and ex_num=" & p)
                Dim max_corrects As Integer = dr_compare_near.Max(Function(x) x("word_corrects"))

                ' This lookup drops the window, so dr_compare_is_max(0) is the first row with that
                ' count for this student line, whichever answer line it belongs to.
                Dim dr_compare_is_max As DataRow() = dtCompare.Select("stu_line_number=" & dr_student_line_compare_is_zero(l0)("line_number") & " and word_corrects=" & max_corrects & " and ex_num=" & p)
                Dim ans_rows As DataRow() = dtAnswer.Select("line_number=" & dr_compare_is_max(0)("ans_line_number"))
                If ans_rows.Length > 0 Then
                    ' The pair is linked only when that answer line's first row is still
                    ' unmatched. Otherwise the student line waits for pass four.
                    If ans_rows(0)("line_compare") = "0" Then
                        dr_student_line_compare_is_zero(l0)("line_compare") = dr_compare_is_max(0)("ans_line_number")
                        ans_rows(0)("line_compare") = dr_student_line_compare_is_zero(l0)("line_number")
                        Dim dr_answer_words As DataRow() = dtAnswerWords.Select("line_number=" & ans_rows(0)("line_number") & " and ex_num=" & p)
                        For l1 As Integer = 0 To dr_answer_words.Length - 1
                            dr_answer_words(l1)("stu_line_number") = dr_student_line_compare_is_zero(l0)("line_number").ToString
                        Next

                    End If

                End If

            Next

        End If

        ' Pass four retries lines that are still unmatched. It ignores word counts and takes the
        ' first unmatched answer line inside a window above the expected one.
        Dim dr_student_line_compare_is_zero2 As DataRow() = dtStudent.Select("line_compare=0")

        If dr_student_line_compare_is_zero2.Length > 0 Then
            For l2 As Integer = 0 To dr_student_line_compare_is_zero2.Length - 1


                Dim dr_stu As Integer = dr_student_line_compare_is_zero2(l2)("line_number")
                Try
                    Dim dr_student As DataRow() = dtStudent.Select("line_number=" & dr_stu - 1)

                    dr_stu = dr_student(0)("line_compare") + 1
                Catch ex As Exception
                    dr_stu = dr_student_line_compare_is_zero2(l2)("line_number")

                End Try

                Dim aa As DataRow() = dtCompare.Select("stu_line_number=" & dr_student_line_compare_is_zero2(l2)("line_number") & " and ans_line_number >=" & dr_stu & " and ans_line_number <=" & dr_stu + 5 & " and ex_num=" & p)
                For l3 As Integer = 0 To aa.Count - 1


                    Dim dr_find_ans As DataRow() = dtAnswer.Select("line_number=" & aa(l3)("ans_line_number") & " and line_compare=0")
                    If dr_find_ans.Length > 0 Then
                        ' Links both sides and the answer words in the same three places as the
                        ' earlier passes.
                        dr_student_line_compare_is_zero2(l2)("line_compare") = dr_find_ans(0)("line_number")
                        dr_find_ans(0)("line_compare") = dr_student_line_compare_is_zero2(l2)("line_number")
                        Dim dr_answerWords As DataRow() = dtAnswerWords.Select("line_number=" & dr_find_ans(0)("line_number") & " and ex_num=" & p)
                        For i As Integer = 0 To dr_answerWords.Length - 1
                            dr_answerWords(i)("stu_line_number") = dr_student_line_compare_is_zero2(l2)("line_number").ToString
                        Next

                        ' One answer line per student line, so the search stops at the first
                        ' match.
                        Exit For
                    End If
                Next


            Next
        End If


    End Sub

End Class

' Scores word-level errors for one answer line against the student line it was paired with, within
' one part (ex_num). check_line_word_error walks the answer words with a moving cursor into the
' student's words, calls the get_student_word helpers to find where each answer word landed, and
' writes its results into the class-level tables dtAnswerWords and dtStudentWords. Answer words
' judged missing get "-" in a_line, student words judged wrong get "*" in b_line, and matched
' pairs are cross-linked through word_compare and word_compare_s by words_number. The line's error
' count is then the number of marked rows, so those tables must already hold the words for the
' part before any of this runs. find_next_student_line chooses the next student line to pair,
' check_duplicate marks repeated copies after a match, and count_word_errors tallies errors from
' word_compare and error instead of the marks.
Imports System.Data.OleDb
Imports DbConBuilder

Partial Public Class score_new


    ''' <summary>
    ''' 檢查單字有錯的字列表
    ''' </summary>
    ''' <param name="sr">考生行DataRow</param>
    ''' <param name="ar">答案行DataRow</param>
    ''' <param name="a_words">答案單字</param>
    ''' <param name="p">Part選項</param>
    Public Sub check_line_word_error(ByVal sr As DataRow, ByVal ar As DataRow, ByVal a_words() As DataRow, ByVal p As Integer)
        ' a_words_list and s_words_list hold rows of the shared tables, so every mark written
        ' through them changes dtAnswerWords and dtStudentWords directly.
        Dim a_words_list(), s_words_list() As DataRow
        Dim s_index, a_index, c, j As Integer
        ' With no answer words passed in, they are selected by answer line, by the student line
        ' they were paired with (stu_line_number) and by part; the filter strings are built by
        ' concatenation, so line numbers and p must be numeric.
        If a_words Is Nothing Then
            a_words_list = dtAnswerWords.Select("line_number=" & (ar("line_number").ToString & " and stu_line_number=") & sr("line_number") & " and ex_num=" & p)
        Else
            a_words_list = a_words
        End If
        s_words_list = dtStudentWords.Select("line_number=" & sr("line_number").ToString & " and ex_num=" & p)
        s_index = 0

        ' A line whose line_compare is "-1" is left untouched: nothing is marked and
        ' line_word_errors is not written.
        If ar("line_compare").ToString() = "-1" Then Return

        ' s_index is the student cursor; it moves forward at the end of an iteration only when a
        ' student word was read, and the branches that end with Continue For move it themselves or
        ' leave it where it is.
        For a_index = 0 To a_words_list.Length - 1
            Dim answer_w As String = a_words_list(a_index)("words").ToString
            Dim student_w As String = ""
            ' If the student typed fewer words than the answer has, student_w stays "", and the
            ' answer word is later marked missing with "-".
            If s_index <= s_words_list.Length - 1 Then
                student_w = s_words_list(s_index)("words").ToString
            End If
            ' A single-space answer word only receives word_compare = 100 and is never aligned
            ' against the student's words.
            If answer_w <> " " Then
                If ar("line_compare").ToString() = "-1" And Not check_blank(answer_w) Then
                    If a_words_list(a_index)("a_line").ToString <> "-" Then
                        a_words_list(a_index)("a_line") = "-"
                    End If


                    s_words_list(s_index)("word_compare") = 102
                Else
                    ' On a mismatch at the cursor, c becomes the student index chosen for this
                    ' answer word, or -1 for none; the two-space and five-space answer words each
                    ' have their own matcher.
                    If answer_w <> student_w Then
                        c = 0
                        If answer_w <> "  " And answer_w <> "     " Then
                            Dim ans As IEnumerable(Of DataRow) = From a As DataRow _
                                                                 In dtAnswerWords.AsEnumerable _
                                                                    Where (a("ex_num") = p And a("line_number").ToString() = ar("line_number").ToString()) _
                                                                    Select a
                            ' When the answer word also occurs verbatim in the student line, the
                            ' first student copy that is still unlinked (word_compare 0) is taken,
                            ' unless it lies more than 6 positions from the cursor. Example:
                            ' cursor 2 and copy at 10 gives |2-10| = 8 > 6, so c = -1; a copy at 5
                            ' gives c = 5.
                            If ans.Count >= 1 Then
                                Dim ans1 As IEnumerable(Of DataRow) = From a As DataRow _
                                                                    In dtStudentWords.AsEnumerable _
                                                                        Where (a("ex_num") = p And a("line_number").ToString() = sr("line_number").ToString() And (a("words") = answer_w)) _
                                                                            Select a

                                If ans1.Count > 0 Then
                                    For j = 0 To s_words_list.Length - 1
                                        If s_words_list(j)("words") = answer_w And s_words_list(j)("word_compare") = 0 Then
                                            If Math.Abs(s_index - j) > 6 Then
                                                c = -1
                                            Else
                                                c = j
                                            End If
                                            Exit For
                                        End If
                                    Next
                                    ' c is still 0 when no copy qualified, or when the copy sits
                                    ' at index 0; in either case get_student_word decides.
                                    If c = 0 Then
                                        c = get_student_word(s_words_list, answer_w, s_index)
                                    End If
                                Else
                                    ' When no student word is textually equal to the answer word,
                                    ' get_student_word1 chooses the position.
                                    c = get_student_word1(s_words_list, answer_w, s_index)
                                End If
                            Else
                                c = get_student_word(s_words_list, answer_w, s_index)
                            End If
                        ElseIf answer_w = "  " Then
                            ' The last two characters of the previous answer word are passed
                            ' along: all of a one-character word, and "" at the line's start.
                            c = get_student_word2(s_words_list, answer_w, Convert.ToInt32(a_words_list(a_index)("words_number").ToString), If(a_index > 0, Right(a_words_list(a_index - 1)("words").ToString, 2), ""))
                        ElseIf answer_w = "     " Then
                            ' For the five-space word, when a position is found and the student
                            ' word at the cursor is blank but of another length, both rows are
                            ' marked as a wrong pair and the iteration ends without moving the
                            ' cursor.
                            c = get_student_word3(s_words_list, answer_w, s_index)

                            If c <> -1 Then
                                If check_blank(s_words_list(s_index)("words")) AndAlso answer_w.Length <> s_words_list(s_index)("words").ToString.Length Then
                                    a_words_list(a_index)("b_line") = "*"
                                    a_words_list(a_index)("word_compare") = 102
                                    a_words_list(a_index)("stu_words_number") = s_words_list(s_index)("words_number")
                                    s_words_list(s_index)("b_line") = "*"

                                    Console.WriteLine("行號：" & 3893 & "  題目單字：" & answer_w & "  題目單字index：" & a_index & "   考生輸入單字：" & student_w & "  標記：" & "*")

                                    s_words_list(s_index)("word_compare") = 102
                                    a_words_list(a_index)("word_compare_s") = s_words_list(s_index)("words_number")

                                    Continue For
                                End If
                            End If
                        Else
                            c = get_student_word(s_words_list, answer_w, s_index)

                        End If

                        ' -1 means no student word; an index inside the list moves the cursor
                        ' there. A candidate at index 0 is refused when the answer word is more
                        ' than 6 places into the line: for a_index 8 and c 0, 8 - 0 > 6, so the
                        ' answer word gets "-" and the cursor moves one.
                        If c <> -1 Then
                            If c < s_words_list.Length Then
                                If (a_index - c) > 6 And c = 0 Then
                                    a_words_list(a_index)("a_line") = "-"
                                    s_index = s_index + 1
                                    Continue For
                                Else
                                    s_index = c
                                    student_w = s_words_list(c)("words").ToString
                                End If
                            Else
                                student_w = s_words_list(s_index)("words").ToString
                            End If
                        Else
                            student_w = ""
                        End If
                        ' Only a non-blank student word is compared. While this is not the last
                        ' student line, the student line records the answer line it is paired
                        ' with.
                        If student_w.Trim() <> "" Then
                            If answer_w <> " " AndAlso sr("is_last_line").ToString = "0" Then
                                sr("line_compare") = ar("line_number")
                            End If

                            ' When upper_lower rejects the pair, the student word is looked up
                            ' among all answer words of the part to choose between substitution
                            ' and omission.
                            If Not upper_lower(answer_w, student_w) Then
                                If answer_w <> " " And student_w <> " " Then
                                    Dim ans As IEnumerable(Of DataRow) = From a As DataRow _
                                                                         In dtAnswerWords.AsEnumerable _
                                                                            Where (a("ex_num") = p And a("words") = student_w) _
                                                                            Select a

                                    ' The student word appears nowhere in the answer, so both rows
                                    ' are marked as a substitution and linked. When it contains
                                    ' the answer word the cursor stays put; otherwise it moves
                                    ' one.
                                    If ans.Count = 0 Then
                                        If student_w.Contains(answer_w) Then

                                            a_words_list(a_index)("b_line") = "*"
                                            a_words_list(a_index)("word_compare") = 102
                                            a_words_list(a_index)("stu_words_number") = s_words_list(s_index)("words_number")
                                            s_words_list(s_index)("b_line") = "*"

                                            s_words_list(s_index)("word_compare") = 102
                                            a_words_list(a_index)("word_compare_s") = s_words_list(s_index)("words_number")
                                            Console.WriteLine("行號：" & 3950 & "  題目單字：" & answer_w & "  題目單字index：" & a_index & "   考生輸入單字：" & student_w & "  標記：" & "*")
                                        Else
                                            a_words_list(a_index)("b_line") = "*"
                                            a_words_list(a_index)("word_compare") = 102
                                            a_words_list(a_index)("stu_words_number") = s_words_list(s_index)("words_number")
                                            s_words_list(s_index)("b_line") = "*"

                                            s_words_list(s_index)("word_compare") = 102
                                            a_words_list(a_index)("word_compare_s") = s_words_list(s_index)("words_number")
                                            ' The answer word tied to this same student position
                                            ' (stu_line_number and words_number) loses its "-",
                                            ' because that position now counts as a substitution
                                            ' rather than a gap.
                                            Dim num() As DataRow = dtAnswerWords.Select("stu_line_number=" & s_words_list(s_index)("line_number") & " and words_number=" & s_words_list(s_index)("words_number") & " and ex_num=" & p)
                                            If num.Length > 0 Then
                                                If num(0)("a_line").ToString <> "" Then
                                                    num(0)("a_line") = ""
                                                End If
                                            End If
                                            s_index = s_index + 1
                                        End If
                                    ElseIf ans(0)("words_number") - s_words_list(s_index)("words_number") > 1 Then
                                        a_words_list(a_index)("a_line") = "-"
                                        Console.WriteLine("行號：" & 3469 & "  題目單字：" & answer_w & "  題目單字index：" & a_index & "   考生輸入單字：" & student_w & "  標記：" & "-")

                                        s_index = s_index + 1
                                    Else
                                        ' Otherwise the pair is a substitution, marked and linked
                                        ' like the unknown-word case, and any "-" on the answer
                                        ' word at that student position is cleared.
                                        a_words_list(a_index)("b_line") = "*"
                                        a_words_list(a_index)("word_compare") = 102
                                        a_words_list(a_index)("stu_words_number") = s_words_list(s_index)("words_number")
                                        s_words_list(s_index)("b_line") = "*"

                                        s_words_list(s_index)("word_compare") = 102
                                        a_words_list(a_index)("word_compare_s") = s_words_list(s_index)("words_number")

                                        Console.WriteLine("行號：" & 3963 & "  題目單字：" & answer_w & "  題目單字index：" & a_index & "   考生輸入單字：" & student_w & "  標記：" & "*")

                                        Dim num() As DataRow = dtAnswerWords.Select("stu_line_number=" & s_words_list(s_index)("line_number") & " and words_number=" & s_words_list(s_index)("words_number") & " and ex_num=" & p)
                                        If num.Length > 0 Then
                                            If num(0)("a_line").ToString <> "" Then

                                                num(0)("a_line") = ""
                                                Console.WriteLine("行號：" & 3481 & "  題目單字：" & answer_w & "  題目單字index：" & a_index & "   考生輸入單字：" & student_w & "  消除：-")

                                            End If
                                        End If
                                        s_index = s_index + 1
                                    End If
                                End If
                                ' Each mismatch branch ends here, skipping the cursor advance at
                                ' the end of the loop.
                                Continue For
                            End If
                            ' A match links the two rows both ways by words_number and clears the
                            ' student's "*"; check_duplicate then marks repeated copies of the
                            ' word that follow.
                            s_words_list(s_index)("word_compare") = a_words_list(a_index)("words_number").ToString
                            s_words_list(s_index)("b_line") = ""
                            a_words_list(a_index)("word_compare") = s_words_list(s_index)("words_number")
                            a_words_list(a_index)("word_compare_s") = s_words_list(s_index)("words_number")
                            If a_index <= a_words_list.Length - 1 Then
                                c = check_duplicate(ar, a_index, s_index, a_words_list, s_words_list)
                            End If
                        End If
                    End If
                    ' upper_lower1 is a second test that runs even after the match above has been
                    ' recorded; its result decides the marks below.
                    If Not upper_lower1(answer_w, student_w) Then

                        ' For a two-space answer word, the student word is accepted when this
                        ' answer line has a word equal to the last two characters of the previous
                        ' answer word at the student word's words_number + 1; otherwise the answer
                        ' word is marked missing.
                        If answer_w = "  " Then
                            If s_index < s_words_list.Length - 1 Then
                                Dim a As IEnumerable(Of DataRow) = From a2 As DataRow _
                                                                  In dtAnswerWords.AsEnumerable _
                                                                     Where (a2("ex_num") = p And a2("words") = If(a_index > 0, Right(a_words_list(a_index - 1)("words").ToString, 2), "") And a2("words_number") = (CInt(s_words_list(s_index)("words_number")) + 1) And a2("line_number").ToString() = ar("line_number").ToString()) _
                                                                     Select a2
                                If a.Count = 0 Then

                                    a_words_list(a_index)("a_line") = "-"
                                    Console.WriteLine("行號：" & 4009 & "  題目單字：" & answer_w & "  題目單字index：" & a_index & "   考生輸入單字：" & student_w & "  標記：" & "-")

                                Else
                                    s_words_list(s_index)("word_compare") = a_words_list(a_index)("words_number")
                                    s_words_list(s_index)("b_line") = ""
                                    Console.WriteLine("行號：" & 4013 & "  題目單字：" & answer_w & "  題目單字index：" & a_index & "   考生輸入單字：" & student_w & "  消除：*")
                                End If
                            End If

                        Else
                            ' For other words, when the answer word occurs anywhere in the student
                            ' line, the student word at the cursor is linked to it, and its "*" is
                            ' cleared only if the two texts are equal.
                            Dim c1 As IEnumerable(Of DataRow) = From a As DataRow _
                                                                  In dtStudentWords.AsEnumerable _
                                                                     Where (a("ex_num") = p And a("line_number").ToString() = sr("line_number").ToString() And a("words") = answer_w) _
                                                                             Select a
                            If c1.Count > 0 Then
                                If s_index < s_words_list.Length Then
                                    s_words_list(s_index)("word_compare") = a_words_list(a_index)("words_number")
                                    If s_words_list(s_index)("words").Equals(a_words_list(a_index)("words")) Then
                                        s_words_list(s_index)("b_line") = ""
                                    End If
                                End If
                            End If

                            ' Then the student's text decides the marks: a real word where five
                            ' spaces were expected marks the answer word missing, and any other
                            ' non-blank word is given 102 and usually "*".
                            If student_w <> "" And student_w <> " " And answer_w = "     " Then

                                a_words_list(a_index)("a_line") = "-"

                            ElseIf Trim(student_w) <> "" Then
                                If s_index < s_words_list.Length Then
                                    s_words_list(s_index)("word_compare") = 102

                                    ' "*" is withheld when the answer word two places back joined
                                    ' to this one equals the previous student word. Example:
                                    ' answer words "note", " ", "book" and a previous student word
                                    ' "notebook" leave "book" unmarked; this needs a_index > 2 and
                                    ' s_index > 1.
                                    If Not (a_index > 2 And s_index > 1 AndAlso (a_words_list(a_index - 2)("words").ToString() & answer_w) = s_words_list(s_index - 1)("words").ToString) Then
                                        s_words_list(s_index)("b_line") = "*"
                                    End If
                                End If

                            ElseIf student_w = "" Then

                                a_words_list(a_index)("a_line") = "-"

                            End If


                        End If
                    Else
                        ' Accepted pair: link both rows and add the answer word's length to
                        ' get_strikes, so "apple" adds 5.
                        If student_w <> "" Then
                            s_words_list(s_index)("word_compare") = a_words_list(a_index)("words_number").ToString
                            s_words_list(s_index)("b_line") = ""
                            a_words_list(a_index)("word_compare") = s_words_list(s_index)("words_number")
                            a_words_list(a_index)("word_compare_s") = s_words_list(s_index)("words_number")
                            ar("get_strikes") += answer_w.Length

                            If a_index <= a_words_list.Length - 1 Then
                                c = check_duplicate(ar, a_index, s_index, a_words_list, s_words_list)
                            End If
                        End If
                    End If
                End If
            Else
                a_words_list(a_index)("word_compare") = 100
            End If
            ' The cursor moves only when a student word was read, so a short student line keeps
            ' its cursor at the end.
            If student_w <> "" Then
                s_index = s_index + 1
            End If
        Next

        ' These passes run in this order on the marks just written, before the marks are counted.
        check_student_word_compare0(p, sr("line_number").ToString)
        check_student_two(p, sr("line_number").ToString)
        check_compare_not1(ar, a_words_list, s_words_list)
        ' Errors are recounted from the tables: answer rows of this answer/student pair with any
        ' a_line text plus student rows with any b_line text. Example: two "-" and three "*" give
        ' 5.
        a_words_list = dtAnswerWords.Select("a_line<>'' and line_number =" & ar("line_number") & " and stu_line_number=" & sr("line_number") & " and ex_num=" & p)
        s_words_list = dtStudentWords.Select("b_line<>'' and line_number=" & sr("line_number") & " and ex_num=" & p)
        ar("line_word_errors") = s_words_list.Length + a_words_list.Length
        ' On the last answer line, get_strikes gains the number of single-space student words on
        ' the paired student line minus one, so four spaces add 3; check_last_word then runs with
        ' the final cursor.
        If ar("is_last_line").ToString = "1" Then
            Dim str1 As String = "ex_num=" & p & " and line_number=" & sr("line_compare") & " and words=' '"

            ar("get_strikes") += dtStudentWords.Select(str1).Count - 1
            Console.WriteLine(sr("line_number").ToString)
            If check_last_word(s_index, sr("line_number").ToString, p) = True Then
            End If
        End If
    End Sub


    Public Function set_student_error(ByVal sr() As DataRow, ByVal ar() As DataRow, ByVal answer As DataRow) As Integer
        For i As Integer = 0 To ar.Length - 1
            If Convert.ToInt32(ar(i)("word_compare_s").ToString()) > 0 And Convert.ToInt32(ar(i)("word_compare").ToString()) = 0 Then

            End If
        Next
    End Function

    Public Function find_next_student_line(ByVal r As DataRow, ByVal ans As String, ByVal start As Integer, ByVal p As Integer) As Integer
        Dim i As Integer

        Dim l_e As Boolean = False
        Dim sr() As DataRow = dtStudent.Select("line_number>=" & start & " and line_compare=0 and ex_num=" & p)
        Dim dv As DataView = dtStudent.DefaultView
        dv.RowFilter = "line_number>=" & start & " and line_compare=0 and ex_num=" & p
        dv.Sort = "line_number asc"
        If dv.Count = 0 Then
            Return -1
        End If
        For k = 0 To dv.Count - 1
            If dv(k)("line_words").ToString.Trim = "" And dv(k)("is_use").ToString = "0" Then
                If l_e = False Then
                    r("line_errors") = Convert.ToInt32(r("line_errors").ToString()) + 1
                    l_e = True
                End If
            ElseIf dv(k)("line_words").ToString.Trim <> "" And dv(k)("is_use").ToString = "0" Then
                Return Convert.ToInt32(dv(k)("line_number").ToString)
            End If
        Next
        Return i
    End Function

    ''' <summary>
    ''' After an accepted match, marks later student copies of the same word with "*" and returns
    ''' the index just before the first different non-space student word, or -1 when nothing was
    ''' marked, when the word is a single space, or when either list runs out. j steps ahead until
    ''' both lists still reach a_index + j and the answer word there is a different word. Example:
    ''' answer "the cat", student "the the cat", both indexes 0: j = 1 gives "cat", k = 1 "the" gets
    ''' "*", and k = 2 "cat" returns 1.
    ''' </summary>
    Public Function check_duplicate(ByVal ans As DataRow, ByVal a_index As Integer, ByVal s_index As Integer, ByVal answer_words() As DataRow, ByVal student_words() As DataRow)
        Dim a_str, s_str As String, j As Integer, b As Boolean

        a_str = answer_words(a_index)("words")
        If a_str = " " Then
            Return -1

        End If

        j = 0
        b = False
        While True
            j += 1

            If (a_index + j <= answer_words.Length - 1) And (s_index + j <= student_words.Length - 1) Then
                If answer_words(a_index + j)("words").ToString <> " " And answer_words(a_index + j)("words").ToString <> a_str Then
                    For k = s_index + 1 To student_words.Length - 1
                        If student_words(k)("words").ToString <> " " Then
                            If student_words(k)("words").ToString = a_str And student_words(k)("b_line").ToString <> "*" Then
                                student_words(k)("b_line") = "*"
                                Console.WriteLine("行號：" & 3465 & "  題目單字：" & answer_words(a_index + j)("words").ToString & "  題目單字index：" & j & "   考生輸入單字：" & student_words(k)("words").ToString & "  標記：" & "*")
                                b = True
                            ElseIf student_words(k)("words").ToString <> " " And student_words(k)("words").ToString <> a_str Then
                                If b = False Then Return -1
                                Return k - 1
                            End If
                        End If
                    Next
                End If
            Else
                Return -1

            End If
        End While

    End Function

    ''' <summary>
    ''' Counts answer words still unlinked (word_compare "0") that are not single spaces, plus each
    ''' row's error value, and stores the sum in line_word_errors. Example: two unlinked words and
    ''' error 1 on another give 3.
    ''' </summary>
    Public Sub count_word_errors(ByVal ans As DataRow, ByVal answer_words() As DataRow, ByVal student_words() As DataRow)
        Dim c As Integer = 0
        For i = 0 To answer_words.Length - 1
            If answer_words(i)("word_compare").ToString = "0" And answer_words(i)("words") <> " " Then
                c = c + 1
            End If
            If answer_words(i)("error").ToString <> "0" Then
                c += Convert.ToInt32(answer_words(i)("error").ToString)
            End If
        Next
        ans("line_word_errors") = c
    End Sub
End Class

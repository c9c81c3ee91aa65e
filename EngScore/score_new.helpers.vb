' Helpers for the scoring form: they load an exercise's answer text and a student's typed file,
' split both into line rows and word rows, and help match student words to answer words through
' each row's "word_compare" value. write_to_table clears dtStudent and dtAnswer and refills them
' for exercise p. It hands every line to write_to_words, which adds one row per word or run of
' spaces to the word table it is given. The lookup functions take arrays of those word rows and
' return the index of a matching student row, or -1. check_compare_not1 and check_reverse rewrite
' compare values and set the marks in a_line and b_line.
Imports System.IO
Imports DbConBuilder


Partial Public Class score_new

    ''' <summary>
    ''' Looks for a student token that equals two answer words joined without the one between them.
    ''' For example, answer tokens "to", " ", "day" give tmp "today", which matches a student token
    ''' "today". Only answer words whose compare value is "0" are joined, and the function returns
    ''' -1 whatever it finds.
    ''' </summary>
    Function check_compare_not1(ByVal r As DataRow, ByVal ar() As DataRow, ByVal sr() As DataRow) As Integer
        Dim i, j As Integer
        Dim tmp As String
        Dim k As Integer = 0
        For i = 0 To ar.Length - 1
            If ar(i).Item("word_compare").ToString = "0" And i > 1 Then
                If ar(i - 2).Item("word_compare").ToString = "0" Then
                    tmp = ar(i - 2).Item("words") & ar(i).Item("words")
                    For j = 0 To sr.Length - 1
                        If (sr(j).Item("word_compare").ToString = "0" Or sr(j).Item("word_compare").ToString = "101" Or sr(j).Item("word_compare").ToString = "102") And sr(j).Item("words") = tmp Then
                            ' A merge across a one- or two-space gap costs one line error less.
                            ' Only the first student token that matches is taken.
                            If ar(i - 1).Item("words") = "  " Or ar(i - 1).Item("words") = " " Then
                                r.Item("line_word_errors") -= 1
                                ' Clears the display mark on the gap token so the merged pair is
                                ' not flagged twice.
                                ar(i - 1).Item("a_line") = ""
                            End If
                            ' The i > 3 check keeps ar(i - 3) in range. The matched pair takes
                            ' that earlier word's compare value so it lines up with the words
                            ' before it. When i is 3 or less, both rows get 1 instead.
                            If i > 3 Then
                                sr(j).Item("word_compare") = ar(i - 3).Item("word_compare")
                                ar(i - 2).Item("word_compare") = ar(i - 3).Item("word_compare")
                                ar(i).Item("a_line") = ""
                                ar(i - 2).Item("a_line") = ""
                                ' The student token is marked "*" and both joined answer words
                                ' lose their a_line mark.
                                sr(j).Item("b_line") = "*"
                                Console.WriteLine("行號：3465  題目單字：" & ar(i).Item("words") & "  題目單字index：" & i.ToString & "   考生輸入單字：" & sr(j).Item("words").ToString & "  標記：*")
                            Else
                                ar(i - 2).Item("word_compare") = 1
                                sr(j).Item("word_compare") = 1
                            End If
                            Exit For
                        End If
                    Next
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Compares each answer word with the word two positions later, skipping the spacer token
    ''' between them, and marks a possible swap with "-". A word made of one space is never checked
    ''' as the first of a pair.
    ''' </summary>
    Sub check_reverse(ByVal ar As DataRow, ByVal ar_words() As DataRow, ByVal sr_words() As DataRow)
        Dim a_word As String
        Dim a2_word As String
        Dim s_word As String
        Dim s2_word As String
        Dim k As Integer = 0
        For k = 0 To ar_words.Length - 1
            If ar_words(k).Item("words").ToString <> " " Then
                If (k + 2 <= ar_words.Length - 1) And (k + 2 <= sr_words.Length - 1) Then
                    a_word = ar_words(k).Item("words").ToString
                    a2_word = ar_words(k + 2).Item("words").ToString
                    s_word = ""
                    s2_word = ""
                    Dim acompare1 As Integer = ar_words(k).Item("word_compare")
                    ' 111 is the default when the later word's compare value is not between 1 and
                    ' 99. The difference is then negative, so that pair is never marked.
                    Dim acompare2 As Integer = 111
                    If ar_words(k + 2).Item("word_compare") > 0 And ar_words(k + 2).Item("word_compare") < 100 Then
                        acompare2 = ar_words(k + 2).Item("word_compare")
                    End If
                    ' This fires when the current word's compare value is at least 2 above the
                    ' next word's. For example, 5 against 3 means the student typed the later word
                    ' first. k - 2 >= 0 means k must be 2 or more.
                    If acompare1 - acompare2 >= 2 And (k - 2 >= 0) And ((k + 2) < ar_words.Length) And (k + 2) < sr_words.Length Then
                        ' The word is marked only when the student's token two before or two after
                        ' differs from the answer's token at the same index. Because of the k - 2
                        ' >= 0 test, the first two answer tokens are never marked.
                        If sr_words(k - 2).Item("words") <> ar_words(k - 2).Item("words") Or sr_words(k + 2).Item("words") <> ar_words(k + 2).Item("words") Then
                            ar_words(k).Item("a_line") = "-"
                            Console.WriteLine("行號：3652  顛倒標註-")
                        End If
                    End If
                    If k >= ar_words.Length - 1 Then
                        Exit Sub
                    End If
                End If
            End If
        Next
    End Sub

    '(考生單字, 標準單字, 開始搜尋index) return 考生單字的 index
    Function get_next_correct_student_word(ByVal sr() As DataRow, ByVal str As String, ByVal start As Integer) As Integer
        Dim i As Integer = -1
        Dim j As Integer = 0

        ' There is no student token after start, so there is nothing to look at.
        If start + 1 > sr.Length - 1 Then
            Return -1
        End If

        ' Only the next token, or the one after it if the next is a single space, is tried, and
        ' the case is ignored. For example, start 4, sr(5) " " and sr(6) "Cat" with str "cat" give
        ' 6.
        If sr(start + 1).Item("words").ToString.ToLower = str.ToLower Then
            Return start + 1
        ElseIf sr(start + 1).Item("words").ToString = " " And start + 2 <= sr.Length - 1 Then
            If sr(start + 2).Item("words").ToString.ToLower = str.ToLower Then
                Return start + 2
            End If
        End If

        Return i
    End Function

    '(考生單字, 標準單字, 開始搜尋index) return 考生單字的 index
    Function get_student_word1(ByVal sr() As DataRow, ByVal str As String, ByVal start As Integer) As Integer
        Dim i As Integer = -1
        Dim j As Integer = 0

        ' First tries the token just before start, if it is still unmatched ("0") or has the value
        ' "101".
        If start - 1 > sr.Length - 1 Then
            Return -1
        End If

        If start > 0 AndAlso ((sr(start - 1).Item("word_compare").ToString = "0") Or (sr(start - 1).Item("word_compare").ToString = "101")) AndAlso sr(start - 1).Item("words").ToString.ToLower = str.ToLower Then
            Return start - 1
        End If

        j = start
        ' Scans a window from three before start to three after it. The first token that matches,
        ' ignoring case, with compare value "0", "101" or "102" wins.
        For k = j - 3 To j + 3
            If k > sr.Length - 1 Then
                Exit For
            End If
            ' Setting the loop variable to 0 moves the window forward. With start 1 the loop
            ' visits 0, 1, 2, 3 and 4.
            If k < 0 Then
                k = 0
            End If

            If str <> " " AndAlso ((sr(k).Item("word_compare").ToString = "0") Or (sr(k).Item("word_compare").ToString = "101") Or (sr(k).Item("word_compare").ToString = "102")) And sr(k).Item("words").ToString.ToLower = str.ToLower Then
                Return k
            End If
        Next

        ' With no match, start itself is returned, as long as a token follows it. Callers
        ' therefore get -1 only when start is at or past the last token.
        If start + 1 <= sr.Length - 1 Then
            Return start
        End If
        Return -1
    End Function

    '(考生單字, 標準單字, 開始搜尋index) return 考生單字的 index
    Function get_student_word3(ByVal sr() As DataRow, ByVal str As String, ByVal start As Integer) As Integer
        ' str and start are ignored. The result is 0 only when the first student token is made of
        ' spaces alone.
        If check_blank(sr(0).Item("words").ToString) Then
            Return 0
        End If
        Return -1
    End Function

    '(考生單字, 標準單字, 開始搜尋index, lastword) return 考生單字的 index
    Function get_student_word2(ByVal sr() As DataRow, ByVal str As String, ByVal start As Integer, ByVal lastword As String) As Integer
        Dim i As Integer = -1
        Dim j As Integer = 0

        ' The window runs from start - 3 to start. Any index outside the array ends the search
        ' with -1, so a start below 3 always gives -1.
        j = start - 3
        For k = j To j + 3
            If k > sr.Length - 1 Then
                Return -1
            End If
            If k < 0 Then
                Return -1
            End If

            If str <> " " Then
                ' Matches on a substring, not on equality. For example, str "at" matches the
                ' unmatched token "cats".
                If ((sr(k).Item("word_compare").ToString = "0")) And (sr(k).Item("words").ToString.ToLower.IndexOf(str.ToLower)) > -1 Then
                    Return k
                End If
            Else
                ' For a single-space answer word, the first unmatched token made of spaces alone
                ' is taken.
                If ((sr(k).Item("word_compare").ToString = "0")) And Not (sr(k).Item("word_compare").ToString = "-1") AndAlso check_blank(sr(k).Item("words").ToString.ToLower) Then
                    Return k
                End If
            End If
        Next

        Return -1

    End Function

    '(考生單字, 標準單字, 開始搜尋index) return 考生單字的 index
    Function get_student_word(ByVal sr() As DataRow, ByVal str As String, ByVal start As Integer) As Integer
        Dim i As Integer = -1
        Dim j As Integer = 0
        Dim k As Integer = 0
        Dim u As Integer = 0

        ' Finds u, the last student token whose compare value is between 1 and 99. u stays 0 when
        ' there is none, and the later passes start from u.
        k = sr.Length - 1
        For j = k To 0 Step -1
            If sr(j).Item("word_compare") > 0 And sr(j).Item("word_compare") < 100 Then
                u = j
                Exit For
            End If
        Next

        Dim isover99 As Integer = IIf(u > 0 And sr.Length > 0, 1, 0)

        For j = 0 To k
            ' First pass: the first unmatched ("0") token that equals str, ignoring case. IndexOf
            ' together with the equal-length test amounts to case-insensitive equality.
            If str <> " " Then
                If ((sr(j).Item("word_compare").ToString = "0")) And (sr(j).Item("words").ToString.ToLower.IndexOf(str.ToLower)) > -1 And sr(j).Item("words").ToString.Length = str.Length Then
                    ' A match more than 4 positions away from start is not trusted, and start is
                    ' returned instead. For example, start 10 with a match at 16 gives 10.
                    If j - start > 4 Or start - j > 4 Then
                        Return start
                    End If
                    Return j
                End If
            Else
                If ((sr(j).Item("word_compare").ToString = "0")) And Not (sr(j).Item("word_compare").ToString = "-1") AndAlso check_blank(sr(j).Item("words").ToString.ToLower) Then
                    Return j
                End If
            End If
        Next

        ' Second pass: from u onward, a token equal to str whose value is "101" or "102". Index 0
        ' is skipped by the j > 0 test.
        For j = u To k
            If j <= sr.Length - 1 And j > 0 AndAlso sr(j).Item("words").ToString.ToLower.IndexOf(str.ToLower) > -1 And sr(j).Item("words").ToString.Length = str.Length And ((sr(j).Item("word_compare").ToString = "102") Or (sr(j).Item("word_compare").ToString = "101")) Then
                Return j
            End If
        Next

        'last index
        For j = u To k
            If j <= sr.Length - 1 And j > 0 AndAlso sr(j).Item("words").ToString.ToLower.IndexOf(str.ToLower) > -1 And sr(j).Item("words").ToString.Length = str.Length And ((sr(j).Item("word_compare").ToString = "0")) Then
                Return j
            End If
        Next

        ' Last pass: among start to start + 2, the first unmatched token is taken. When str is two
        ' spaces, a single-space token also qualifies. Otherwise any token that is not a single
        ' space qualifies. Running past the end gives -1.
        For j = start To start + 2
            If j > sr.Length - 1 Then
                Return -1
            End If
            If str = "  " AndAlso ((sr(j).Item("word_compare").ToString = "0")) And (sr(j).Item("words").ToString = " ") Then
                Return j
            ElseIf ((sr(j).Item("word_compare").ToString = "0")) And Not (sr(j).Item("words").ToString = " ") Then
                Return j
            End If
        Next

        Return i
    End Function

    '(考生單字, 標準單字, 開始搜尋index) return 考生單字的 index
    Function get_student_wordByCompare(ByVal sr() As DataRow, ByVal str As String, ByVal start As Integer) As Integer
        Dim i As Integer = -1
        Dim j As Integer = 0
        Dim k As Integer = 0
        Dim u As Integer = 0

        ' Works like get_student_word, except that the first pass returns a match however far it
        ' lies from start.
        k = sr.Length - 1
        For j = k To 0 Step -1
            If sr(j).Item("word_compare") > 0 And sr(j).Item("word_compare") < 100 Then
                u = j
                Exit For
            End If
        Next

        Dim isover99 As Integer = IIf(u > 0 And sr.Length > 0, 1, 0)

        ' The first unmatched token equal to str (or, for a single space, a blank token) is
        ' returned at once, even at the far end of the line.
        For j = 0 To k
            If str <> " " Then
                If ((sr(j).Item("word_compare").ToString = "0")) And (sr(j).Item("words").ToString.ToLower.IndexOf(str.ToLower)) > -1 And sr(j).Item("words").ToString.Length = str.Length Then
                    Return j
                End If
            Else
                If ((sr(j).Item("word_compare").ToString = "0")) And Not (sr(j).Item("word_compare").ToString = "-1") AndAlso check_blank(sr(j).Item("words").ToString.ToLower) Then
                    Return j
                End If
            End If
        Next

        For j = u To k
            If j <= sr.Length - 1 And j > 0 AndAlso sr(j).Item("words").ToString.ToLower.IndexOf(str.ToLower) > -1 And sr(j).Item("words").ToString.Length = str.Length And ((sr(j).Item("word_compare").ToString = "102") Or (sr(j).Item("word_compare").ToString = "101")) Then
                Return j
            End If
        Next

        'last index
        For j = u To k
            If j <= sr.Length - 1 And j > 0 AndAlso sr(j).Item("words").ToString.ToLower.IndexOf(str.ToLower) > -1 And sr(j).Item("words").ToString.Length = str.Length And ((sr(j).Item("word_compare").ToString = "0")) Then
                Return j
            End If
        Next

        ' The fallback is the same as in get_student_word: the first unmatched token among start
        ' to start + 2.
        For j = start To start + 2
            If j > sr.Length - 1 Then
                Return -1
            End If
            If str = "  " AndAlso ((sr(j).Item("word_compare").ToString = "0")) And (sr(j).Item("words").ToString = " ") Then
                Return j
            ElseIf ((sr(j).Item("word_compare").ToString = "0")) And Not (sr(j).Item("words").ToString = " ") Then
                Return j
            End If
        Next

        Return i
    End Function

    Sub write_to_table(ByVal answer_data As String, ByVal student_file As String, ByVal p As Integer)
        ' The answer text goes through a file named "tmp" in the startup folder so that it can be
        ' read line by line like the student file. TrimEnd keeps trailing blank lines from
        ' becoming answer rows.
        Dim sw As StreamWriter = New StreamWriter(Application.StartupPath & "\" & "tmp")
        sw.Write(answer_data.TrimEnd)
        sw.Close()

        Dim afile As StreamReader = New StreamReader(Application.StartupPath & "\" & "tmp")
        Dim sfile As StreamReader = New StreamReader(student_file)

        Dim aline As Integer = 1
        Dim adr() As DataRow

        Try
            ' The student rows are rebuilt from scratch for exercise p.
            dtStudent.Rows.Clear()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try

        While True
            Dim str As String = ""
            ' Reading stops at end of file before ReadLine. The EndOfStream checks after ReadLine
            ' tell whether the line just read was the last one.
            If sfile.EndOfStream Then
                Exit While
            End If
            str = sfile.ReadLine

            If sfile.EndOfStream And str.Trim = "" Then
                Exit While
            End If

            ' A last line with fewer than 4 characters besides spaces is dropped. For example, "ab
            ' c" leaves "abc", which is 3 characters.
            If sfile.EndOfStream And str.Replace(" ", "").Length < 4 Then
                Exit While
            End If

            Dim dr As DataRow = dtStudent.NewRow()

            dr.Item("line_number") = aline

            If sfile.EndOfStream Then
                str = RTrim(str)
            End If

            ' Blank student lines are skipped and do not use up a line number, so student line
            ' numbers count only lines that have text.
            If Trim(str) <> "" Then
                dr.Item("line_words") = str
                dr.Item("line_strikes") = str.Length

                dr.Item("ex_num") = p

                dtStudent.Rows.Add(dr)
                write_to_words(aline, str, dtStudentWords, p)
                aline += 1
            End If

        End While
        sfile.Close()

        ' aline - 1 is the number of the last line added. With no lines it is 0 and nothing is
        ' marked.
        adr = dtStudent.Select("line_number=" & aline - 1 & " and ex_num=" & p)
        If adr.Length > 0 Then
            adr(0).Item("is_last_line") = 1
        End If

        aline = 1

        Try
            dtAnswer.Rows.Clear()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try

        ' Unlike student lines, every answer line is kept, including blank ones, so answer line
        ' numbers follow the text exactly.
        While True
            Dim str As String = ""
            If afile.EndOfStream Then
                Exit While
            End If
            str = afile.ReadLine
            Dim dr As DataRow = dtAnswer.NewRow()

            dr.Item("line_number") = aline
            dr.Item("line_words") = str
            dr.Item("line_strikes") = str.Length
            dr.Item("ex_num") = p
            dr.Item("is_src") = 1
            dtAnswer.Rows.Add(dr)
            ' A line that starts with five spaces opens a new paragraph, so the line before it is
            ' marked as the end of a paragraph.
            If str.StartsWith("     ") And aline > 1 Then
                Dim ar() As DataRow
                ar = dtAnswer.Select("line_number=" & aline - 1 & " and ex_num=" & p)
                If ar.Length > 0 Then
                    ar(0).Item("is_paragraph_last_line") = 1
                End If
            End If

            write_to_words(aline, str, dtAnswerWords, p)
            aline += 1

        End While

        ' The final answer line always ends a paragraph.
        adr = dtAnswer.Select("line_number=" & aline - 1 & " and ex_num=" & p)
        If adr.Length > 0 Then
            adr(0).Item("is_paragraph_last_line") = 1
        End If
        total_rows = dtAnswer.Rows.Count

        afile.Close()

    End Sub


    ''' <summary>
    ''' Splits a line into word rows, where each run of spaces becomes a token of its own. For
    ''' example, "I  am" gives "I", "  " and "am" with words_number 1, 2 and 3. An empty line still
    ''' gives one row with empty words, so every line has at least one word row.
    ''' </summary>
    Sub write_to_words(ByVal i As Integer, ByVal line_data As String, ByVal dt As DataTable, ByVal p As Integer)
        Dim index As Integer = 0
        Dim space_count As Integer = 0
        Dim aline As Integer = 0
        Dim il_blank As Boolean = False
        Dim sn As Integer
        Dim aword As String = ""

        If line_data = "" Then
            Dim dr As DataRow = dt.NewRow()
            dr.Item("line_number") = i
            dr.Item("words") = ""
            dr.Item("ex_num") = p
            dr.Item("words_number") = 1
            dt.Rows.Add(dr)
            Exit Sub
        End If
        sn = 0
        While True
            Dim by As String = line_data.Substring(index, 1)
            If by <> " " Then
                ' The first non-space character after a run of spaces flushes that run as a token.
                If il_blank Then
                    sn += 1
                    Dim dr As DataRow = dt.NewRow()
                    dr.Item("line_number") = i
                    dr.Item("words") = aword
                    dr.Item("ex_num") = p
                    dr.Item("words_number") = sn
                    dt.Rows.Add(dr)
                    aword = ""
                    il_blank = False
                End If
                aword &= by
            Else
                ' On a space, the pending word is flushed only if it has no spaces yet. Later
                ' spaces then join the same run instead of making new tokens.
                If Not aword = "" And Not aword.IndexOf(" ") > -1 Then
                    sn += 1
                    Dim dr As DataRow = dt.NewRow()
                    dr.Item("line_number") = i
                    dr.Item("words") = aword
                    dr.Item("ex_num") = p
                    dr.Item("words_number") = sn
                    dt.Rows.Add(dr)
                    aword = ""
                End If
                il_blank = True
                aword &= by
            End If
            index += 1
            If index > line_data.Length - 1 Then
                Exit While
            End If
        End While
        ' The last word, or a run of trailing spaces, is flushed here.
        If Not aword = "" Then
            sn += 1
            Dim dr As DataRow = dt.NewRow()
            dr.Item("line_number") = i
            dr.Item("words") = aword
            dr.Item("ex_num") = p
            dr.Item("words_number") = sn
            dt.Rows.Add(dr)
        End If
    End Sub

    Function get_answer(ByVal answer_file As String, ByVal iType As Integer) As String

        Dim str As String = ""
        Dim afile As StreamReader = New StreamReader(answer_file)
        ' The whole file is read and passed to Crypt.Decrypt before any splitting.
        Dim answer_data As String = afile.ReadToEnd()
        afile.Close()

        Dim crypt As New Crypt()
        answer_data = crypt.Decrypt(answer_data)

        ' Adding a final CRLF lets a ".pa" marker on the last line, without a newline after it,
        ' still act as a separator.
        If Not answer_data.EndsWith(vbCrLf) Then
            answer_data &= vbCrLf
        End If
        Dim seq() As String = New String(0) {}
        seq(0) = ".pa" & vbCrLf
        ' The text splits on ".pa" lines and needs at least one of them for res(1) to exist. iType
        ' 1 keeps the two parts in order and 2 swaps them. Any other iType returns an empty
        ' string, and text after a second marker is dropped.
        Dim res() As String = answer_data.Split(seq, StringSplitOptions.None)
        If iType = 1 Then
            str &= res(0) & res(1)
        ElseIf iType = 2 Then
            str &= res(1) & res(0)
        End If
        Return str
    End Function


    Function get_Student(ByVal student_file As String) As String
        Dim s As String = ""
        ' Returns the whole student file unchanged.
        Dim sfile As StreamReader = New StreamReader(student_file)
        s = sfile.ReadToEnd()
        sfile.Close()
        Return s
    End Function

    Function get_INIdata(ByVal ini_file As String) As String
        Dim sfile As StreamReader = New StreamReader(ini_file)
        ' Only the first line of the file is read. An empty file yields Nothing.
        Dim str As String = sfile.ReadLine
        sfile.Close()
        Return str
    End Function

    Function check_blank(ByVal str As String) As Boolean
        For i = 0 To str.Length - 1
            ' Only character code 32 counts as blank, so a tab makes the result False. An empty
            ' string passes the loop and returns True.
            If Convert.ToInt32(str(i)) <> 32 Then
                Return False
            End If
        Next
        Return True
    End Function

    Function upper_lower1(ByVal a_word As String, ByVal s_word As String) As Boolean
        Dim result As Boolean = True

        ' A single-space answer word always counts as matching.
        If a_word = " " Then
            Return True
        End If

        ' Words of different lengths pass here only when the answer word appears inside the
        ' student word.
        If a_word.Length <> s_word.Length Then
            If s_word.IndexOf(a_word) = -1 Then
                Return False
            End If
        End If
        Dim a, s As Char
        ' Characters are compared by exact code, so the case matters, and only positions that both
        ' words have are checked. For example, "cat" against "cats" gives True, while "at" against
        ' "cats" gives False because 'a' differs from 'c'.
        For i = 0 To a_word.Length - 1
            If i <= a_word.Length - 1 And i <= s_word.Length - 1 Then
                a = a_word(i)
                s = s_word(i)
                If Convert.ToInt32(a) <> Convert.ToInt32(s) Then
                    result = False
                    Exit For
                End If
            End If
        Next

        Return result
    End Function

    Function upper_lower(ByVal a_word As String, ByVal s_word As String) As Boolean
        Dim result As Boolean = True

        If a_word = " " Then
            Return True
        End If

        ' The trimmed lengths must be equal. The characters, however, are compared from the start
        ' of the untrimmed strings. For example, " cat" against "cat" gives False because ' '
        ' differs from 'c'.
        If a_word.Trim.Length <> s_word.Trim.Length Then
            Return False
        End If
        Dim a, s As Char
        For i = 0 To a_word.Trim.Length - 1
            If i <= a_word.Trim.Length - 1 And i <= s_word.Trim.Length - 1 Then
                a = a_word(i)
                s = s_word(i)
                If Convert.ToInt32(a) <> Convert.ToInt32(s) Then
                    result = False
                    Exit For
                End If
            Else
                Return False
            End If
        Next
        Return result
    End Function

    Sub InsertToDB(ByVal sql As String)

        '寫入DB
        If db_connection.State = ConnectionState.Open Then
            Dim objCmd As OleDb.OleDbCommand
            objCmd = New OleDb.OleDbCommand
            objCmd.Connection = db_connection
            objCmd.CommandText = sql
            Try
                objCmd.ExecuteNonQuery()
            Catch ex As Exception
                Throw
            End Try

        End If
    End Sub

    Function ProcessStr(ByVal str As String)
        Dim f As Integer

        ' Doubles every single quote so that the text can sit inside a quoted SQL literal. For
        ' example, "it's" becomes "it''s": the quote at position 3 is doubled, and the next search
        ' starts at 5, past the added quote.
        f = InStr(str, "'")
        While f > 0
            str = Mid(str, 1, f) + "'" + Mid(str, f + 1)
            f = InStr(f + 2, str, "'")
        End While

        Return str

    End Function
End Class

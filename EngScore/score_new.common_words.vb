' Strips a fixed list of common short English words from a word array and checks single strings
' against the same list. filterWord blanks matching entries and then hands the array to
' reAdjustArray, while IsUsuallyWord answers a case-insensitive yes or no. The two word lists are
' written out separately, so they must be edited together.
Partial Public Class score_new
    Private Function filterWord(ByVal aryStr As Array) As Array

        ' The cast fails unless a String array is passed, and blanking writes into the caller's
        ' array.
        Dim aryWords As String() = CType(aryStr, String())
        For i As Integer = 0 To aryWords.Length - 1
            Dim mword As String = aryWords(i).ToString
            ' Only entries without a space are tested, so "the end" is kept while "The" is
            ' blanked.
            If mword.Split(" ").Length = 1 Then
                Select Case aryWords(i).ToString.ToUpper
                    Case "IS", "IT", "IN", "IF", "TO", "THE", "THAT", "THIS", _
                   "OR", "ON", "OF", "A", "AS", "AT", _
                    "AN", "AND", "OTHER", "HI", "HE"
                        ' Entries are blanked rather than removed so the loop's indexes stay
                        ' valid.
                        aryWords(i) = ""
                End Select

            End If
        Next
        aryWords = reAdjustArray(aryWords)
        filterWord = aryWords
    End Function
    Private Function IsUsuallyWord(ByVal strWords As String) As Boolean
        ' ToUpper makes "And" and "and" both return True.
        Select Case strWords.ToUpper
            Case "IS", "IT", "IN", "IF", "TO", "THE", "THAT", "THIS", _
             "OR", "ON", "OF", "A", "AS", "AT", _
              "AN", "AND", "OTHER", "HI", "HE"
                Return True
        End Select
        Return False
    End Function
End Class

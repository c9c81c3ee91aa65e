Module Program
    ''' <summary>
    ''' NumToScore's start: scores the test that the comma-separated command line names.
    ''' </summary>
    Sub Main()
        Dim score As New score_Num()
        score.set_data()
    End Sub
End Module

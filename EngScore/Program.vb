Module Program
    ''' <summary>
    ''' EngToScore's start: scores the test that the comma-separated command line names.
    ''' </summary>
    Sub Main()
        Dim score As New score_new()
        score.set_data()
    End Sub
End Module

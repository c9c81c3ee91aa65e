''' <summary>
''' The exam's arguments as set_data reads them from the command line; shared by EngToScore and
''' NumToScore (NumScore.vbproj compiles this file too).
''' </summary>
Public Module ExamArgs
    Public ExamPlaceNo As String
    Public ExamNo As String
    Public ExamPaperNo As String
    Public SoftVersion As String
    Public WindowMode As String
    Public UserID As String
    Public UserName As String
    Public ExamIndex As String
    Public SeatNo As String
    Public TestNo As String
    ''' <summary>Seconds.</summary>
    Public TotalExamTime As Double
    ''' <summary>Seconds.</summary>
    Public UseExamTime As Double
    Public TestRates As String
    Public ExamPaperFilePath As String
    Public SaveExamFilePath As String
    Public Department As String
End Module

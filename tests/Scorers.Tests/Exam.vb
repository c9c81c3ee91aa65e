Imports System.Globalization
Imports Mono.Data.Sqlite

''' <summary>
''' One exam PC in a temp folder: a copy of the scorers' folder (programs and a fresh Csfkeyin.mdb),
''' a paper folder and a save folder. Runs a scorer as KeyinWindow does and reads what it wrote.
''' </summary>
Public Class Exam
    Implements IDisposable
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "scorer-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Paper As String = Path.Combine(Dir, "paper")
    Public ReadOnly Save As String = Path.Combine(Dir, "save")

    Sub New()
        Directory.CreateDirectory(Paper)
        Directory.CreateDirectory(Save)
        For Each f In {"EngToScore.exe", "NumToScore.exe", "DbConBuilder.dll", "EncryptDecrypt.dll", "OleDbStandIn.dll", "Csfkeyin.mdb"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(Dir, f))
        Next
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ANS.mdb"), Path.Combine(Save, "ANS.mdb"))
    End Sub

    ''' <summary>Writes a paper encrypted as EnDecrypt reads it: each code times its position, scaled.</summary>
    Shared Sub WritePaper(ByVal file As String, ByVal text As String)
        IO.File.WriteAllText(file, String.Join("   ", text.Select(Function(c, i) (AscW(c) * (i + 1) * 0.894487964315768 / 18.1897345715 * 0.15831564879).ToString("R", CultureInfo.InvariantCulture))))
    End Sub

    ''' <summary>
    ''' Starts the scorer with KeyinWindow's comma-separated argument. False when it was still
    ''' running (waiting on a message box) after the wait and was stopped.
    ''' </summary>
    Function Run(ByVal exe As String, ByVal paperNo As String, ByVal mode As Integer, ByVal testNo As Integer, ByVal usedTime As Integer, Optional ByVal extra As String = "", Optional ByVal waitMs As Integer = 60000) As Boolean
        Dim psi As New ProcessStartInfo(Path.Combine(Dir, exe), String.Join(",", "A01", "EX1", paperNo, "V1", mode, "A123456789", "Wang", "01", "02", testNo, 600, usedTime, 1, Paper, Save) & extra)
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            If p.WaitForExit(waitMs) Then Return True
            p.Kill()
            Return False
        End Using
    End Function

    ''' <summary>Test 1, then test 2, as KeyinWindow starts them one after the other.</summary>
    Function RunBoth(ByVal exe As String, ByVal paperNo As String, ByVal mode As Integer, ByVal usedTime1 As Integer, ByVal usedTime2 As Integer) As Boolean
        Return Run(exe, paperNo, mode, 1, usedTime1) AndAlso Run(exe, paperNo, mode, 2, usedTime2)
    End Function

    Function Lines(ByVal name As String) As String()
        Return File.ReadAllLines(Path.Combine(Save, name))
    End Function

    Shared Function Rows(ByVal db As String, ByVal sql As String) As DataRowCollection
        Using cn As New SqliteConnection("Data Source=" & db)
            Dim dt As New DataTable()
            Call New SqliteDataAdapter(sql, cn).Fill(dt)
            Return dt.Rows
        End Using
    End Function

    ''' <summary>The named columns of a row as text.</summary>
    Shared Function Values(ByVal r As DataRow, ByVal ParamArray columns() As String) As IEnumerable(Of String)
        Return columns.Select(Function(c) r(c).ToString())
    End Function

    Function Rows(ByVal sql As String) As DataRowCollection
        Return Rows(Path.Combine(Dir, "Csfkeyin.mdb"), sql)
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>A private field of a scorer object, by reflection.</summary>
    Shared Property Field(ByVal o As Object, ByVal name As String) As Object
        Get
            Return o.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(o)
        End Get
        Set(ByVal value As Object)
            o.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(o, value)
        End Set
    End Property
End Class

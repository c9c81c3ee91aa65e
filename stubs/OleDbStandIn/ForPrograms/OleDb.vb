' Stand-in for System.Data.OleDb (Mono has no OLE DB and there is no Access engine here), compiled into each
' VB program that sets UseOleDbStandIn, so that these classes win over System.Data's. They only give the
' OleDbStandIn assembly's classes (stubs/OleDbStandIn) their System.Data.OleDb names.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits OleDbStandIn.AccessConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            MyBase.New(connectionString)
        End Sub
    End Class

    Public Class OleDbConnectionStringBuilder
        Inherits OleDbStandIn.AccessConnectionStringBuilder
    End Class

    Public Class OleDbCommand
        Inherits OleDbStandIn.AccessCommand(Of OleDbConnection, OleDbDataReader)

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            MyBase.New(cmdText, connection)
        End Sub
    End Class

    Public Class OleDbDataReader
        Inherits OleDbStandIn.AccessDataReader
    End Class

    Public Class OleDbDataAdapter
        Inherits OleDbStandIn.AccessDataAdapter

        Public Sub New(ByVal selectCommand As OleDbCommand)
            MyBase.New(selectCommand)
        End Sub
    End Class

End Namespace

' Stand-in for DDSMDBDataLib, the database access library. Mono has no OleDb (creating an
' OleDbConnection throws "OleDb is not implemented"), so OpenConnection hands back Nothing.
Namespace DDSMDBDataLib.DDSMDBData

    Public Class WELDAVIKGenericDB
        Public Sub New(ByVal errorChannel As WELDAVIKComOperLib.WELDAVIKComOper.WELDAVIKComOper)
        End Sub

        Public Function OpenConnection(ByVal connectionString As String) As OleDb.OleDbConnection
            Return Nothing
        End Function

        Public Sub CloseAndDisposeConnection(ByVal connection As OleDb.OleDbConnection)
            If connection IsNot Nothing Then connection.Dispose()
        End Sub
    End Class

End Namespace

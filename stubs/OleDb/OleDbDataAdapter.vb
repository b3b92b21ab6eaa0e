' Stand-in for System.Data.OleDb.OleDbDataAdapter (Mono has no OLE DB provider): a System.Data.SqlClient
' SqlDataAdapter whose SELECT runs on the connection's SqlConnection. Update takes its INSERT and UPDATE from the
' OleDbCommandBuilder made on it.
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbDataAdapter
        Implements IDisposable

        Friend ReadOnly Sql As SqlClient.SqlDataAdapter

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            Sql = New SqlClient.SqlDataAdapter(selectCommandText, selectConnection.Sql)
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Return Sql.Fill(dataTable)
        End Function

        Public Function Update(ByVal dataTable As DataTable) As Integer
            Return Sql.Update(dataTable)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Sql.Dispose()
        End Sub
    End Class

End Namespace

' Stand-in for System.Data.OleDb.OleDbCommandBuilder (Mono has no OLE DB provider): a System.Data.SqlClient
' SqlCommandBuilder on the adapter's SqlDataAdapter. It learns the base table and key of the adapter's SELECT from
' the SQL Server stand-in (browse mode) and gives the adapter's Update each row's INSERT or UPDATE.
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbCommandBuilder

        Private ReadOnly mo_Sql As SqlClient.SqlCommandBuilder

        Public Sub New(ByVal adapter As OleDbDataAdapter)
            mo_Sql = New SqlClient.SqlCommandBuilder(adapter.Sql)
        End Sub
    End Class

End Namespace

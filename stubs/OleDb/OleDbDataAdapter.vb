' Stand-in for System.Data.OleDb.OleDbDataAdapter (Mono has no OLE DB provider): a DbDataAdapter whose SELECT is
' an OleDbCommand on the given connection. Update takes each row's INSERT or UPDATE from the OleDbCommandBuilder
' made on it.
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbDataAdapter
        Inherits Common.DbDataAdapter

        Friend Builder As OleDbCommandBuilder

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            CType(Me, IDbDataAdapter).SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Protected Overrides Sub OnRowUpdating(ByVal value As Common.RowUpdatingEventArgs)
            If Builder IsNot Nothing AndAlso value.Command Is Nothing Then value.Command = Builder.GetCommand(value.Row, value.StatementType)
        End Sub
    End Class

End Namespace

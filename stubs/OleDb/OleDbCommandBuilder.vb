' Stand-in for System.Data.OleDb.OleDbCommandBuilder (Mono has no OLE DB provider): gives its OleDbDataAdapter,
' row by row, the INSERT or UPDATE of the one table that the adapter's SELECT reads (… FROM <table> …). The UPDATE
' sets every column and finds the row by the original values of its exactly comparable columns (text, GUID,
' integer, bit, decimal), as the OLE DB builder compares all values.
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbCommandBuilder

        Private ReadOnly mo_Adapter As OleDbDataAdapter

        Public Sub New(ByVal adapter As OleDbDataAdapter)
            mo_Adapter = adapter
            adapter.Builder = Me
        End Sub

        Friend Function GetCommand(ByVal row As DataRow, ByVal statementType As StatementType) As SqlClient.SqlCommand
            Dim lo_Select As OleDbCommand = CType(CType(mo_Adapter, IDbDataAdapter).SelectCommand, OleDbCommand)
            Dim ls_Table As String = Text.RegularExpressions.Regex.Match(lo_Select.CommandText, "\bFROM\s+([^\s;,]+)", Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value
            Dim lo_Command As New SqlClient.SqlCommand With {.Connection = lo_Select.Sql.Connection, .Transaction = lo_Select.Sql.Transaction}
            Dim lo_Names As New List(Of String), lo_Values As New List(Of String), lo_Where As New List(Of String)

            For Each lo_Column As DataColumn In row.Table.Columns
                Dim ls_Column As String = "[" & lo_Column.ColumnName & "]"
                If statementType = StatementType.Insert Then
                    lo_Names.Add(ls_Column)
                    lo_Values.Add(AddParameter(lo_Command, row, lo_Column, DataRowVersion.Current))
                ElseIf statementType = StatementType.Update Then
                    lo_Values.Add(ls_Column & " = " & AddParameter(lo_Command, row, lo_Column, DataRowVersion.Current))
                    If Array.IndexOf(New Type() {GetType(String), GetType(Guid), GetType(Boolean), GetType(Byte), GetType(Short), GetType(Integer), GetType(Long), GetType(Decimal)}, lo_Column.DataType) < 0 Then Continue For
                    If IsDBNull(row(lo_Column, DataRowVersion.Original)) Then
                        lo_Where.Add(ls_Column & " IS NULL")
                    Else
                        lo_Where.Add(ls_Column & " = " & AddParameter(lo_Command, row, lo_Column, DataRowVersion.Original))
                    End If
                End If
            Next

            If statementType = StatementType.Insert Then
                lo_Command.CommandText = "INSERT INTO " & ls_Table & " (" & String.Join(", ", lo_Names) & ") VALUES (" & String.Join(", ", lo_Values) & ")"
            ElseIf statementType = StatementType.Update AndAlso lo_Where.Count > 0 Then
                lo_Command.CommandText = "UPDATE " & ls_Table & " SET " & String.Join(", ", lo_Values) & " WHERE " & String.Join(" AND ", lo_Where)
            Else
                Return Nothing
            End If
            Return lo_Command
        End Function

        ' Adds the row's value of the column as a parameter typed after the column, and returns its name.
        Private Shared Function AddParameter(ByVal command As SqlClient.SqlCommand, ByVal row As DataRow, ByVal column As DataColumn, ByVal version As DataRowVersion) As String
            Dim lo_Parameter As New SqlClient.SqlParameter("@p" & command.Parameters.Count, SqlDbType.NVarChar)
            If column.DataType Is GetType(Byte()) Then
                lo_Parameter.SqlDbType = SqlDbType.VarBinary
            ElseIf column.DataType IsNot GetType(String) Then
                lo_Parameter.SqlDbType = New SqlClient.SqlParameter("", Activator.CreateInstance(column.DataType)).SqlDbType
            End If
            lo_Parameter.SourceColumn = column.ColumnName
            lo_Parameter.SourceVersion = version
            lo_Parameter.Value = row(column, version)
            Return command.Parameters.Add(lo_Parameter).ParameterName
        End Function
    End Class

End Namespace

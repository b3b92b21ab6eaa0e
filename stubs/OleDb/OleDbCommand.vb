' Stand-in for System.Data.OleDb.OleDbCommand (Mono has no OLE DB provider): a System.Data.SqlClient command on
' the connection's SqlConnection. OLE DB's positional ? markers become @p0, @p1… in the order of Parameters.
' ExecuteReader reads all rows into memory and returns them with the command already finished, so a reader left
' open never blocks the next command on the same connection (SqlClient allows one open reader a connection).
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbCommand
        Implements IDisposable

        Private ReadOnly mo_Sql As SqlClient.SqlCommand
        Private ReadOnly ms_CommandText As String

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            ms_CommandText = cmdText
            mo_Sql = New SqlClient.SqlCommand(cmdText, connection.Sql)
        End Sub

        Public ReadOnly Property Parameters As SqlClient.SqlParameterCollection
            Get
                Return mo_Sql.Parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Prepared().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Prepared().ExecuteScalar()
        End Function

        Public Function ExecuteReader() As DataTableReader
            Dim lo_Data As New DataSet
            Using lo_Adapter As New SqlClient.SqlDataAdapter(Prepared())
                lo_Adapter.Fill(lo_Data)
            End Using
            If lo_Data.Tables.Count = 0 Then lo_Data.Tables.Add()
            Return lo_Data.CreateDataReader()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mo_Sql.Dispose()
        End Sub

        ' The SqlCommand with each ? outside quotes and brackets replaced by the name of the parameter in its place.
        Private Function Prepared() As SqlClient.SqlCommand
            Dim li_Index As Integer = -1
            If mo_Sql.Parameters.Count > 0 Then
                mo_Sql.CommandText = Text.RegularExpressions.Regex.Replace(ms_CommandText, "'[^']*'|""[^""]*""|\[[^\]]*\]|\?",
                    Function(m As Text.RegularExpressions.Match) As String
                        If m.Value <> "?" Then Return m.Value
                        li_Index += 1
                        mo_Sql.Parameters(li_Index).ParameterName = "@p" & li_Index
                        Return "@p" & li_Index
                    End Function)
            End If
            Return mo_Sql
        End Function
    End Class

End Namespace

' Stand-in for System.Data.OleDb.OleDbConnection (Mono has no OLE DB provider). It takes the OLE DB connection
' string (Provider=SQLOLEDB;Data Source=…;Initial Catalog=…;User ID=…;Password=…), drops Provider= and opens a
' System.Data.SqlClient connection with the rest, so every query reaches the SQL Server stand-in.
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbConnection

        Friend ReadOnly Sql As New SqlClient.SqlConnection

        Public Sub New(ByVal connectionString As String)
            Dim lo_Builder As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
            lo_Builder.Remove("Provider")
            Sql.ConnectionString = lo_Builder.ConnectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Sql.State
            End Get
        End Property

        Public Sub Open()
            Sql.Open()
        End Sub

        Public Sub Close()
            Sql.Close()
        End Sub
    End Class

End Namespace

' Stand-in for System.Data.OleDb.OleDbConnection (Mono has no OLE DB provider). It takes the OLE DB connection
' string (Provider=SQLOLEDB;Data Source=…;Initial Catalog=…;User ID=…;Password=…), drops Provider= and opens a
' System.Data.SqlClient connection with the rest, so every query reaches the SQL Server stand-in.
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbConnection
        Inherits Common.DbConnection

        Friend ReadOnly Sql As New SqlClient.SqlConnection
        Private ms_ConnectionString As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return ms_ConnectionString
            End Get
            Set(ByVal value As String)
                Dim lo_Builder As New Common.DbConnectionStringBuilder With {.ConnectionString = value}
                lo_Builder.Remove("Provider")
                Sql.ConnectionString = lo_Builder.ConnectionString
                ms_ConnectionString = value
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return Sql.Database
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Sql.DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Sql.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Sql.State
            End Get
        End Property

        Public Overrides Sub Open()
            Sql.Open()
        End Sub

        Public Overrides Sub Close()
            Sql.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Sql.ChangeDatabase(databaseName)
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As Common.DbTransaction
            Return Sql.BeginTransaction(isolationLevel)
        End Function

        Protected Overrides Function CreateDbCommand() As Common.DbCommand
            Return New OleDbCommand("", Me)
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Sql.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace

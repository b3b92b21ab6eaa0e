' Stand-in for System.Data.OleDb.OleDbCommand (Mono has no OLE DB provider): a System.Data.SqlClient command
' on the connection's SqlConnection. OLE DB's positional ? markers are renamed to @p0, @p1… in the order of
' Parameters. ExecuteReader reads all rows into memory and returns them with the command already finished, so a
' reader left open never blocks the next command on the same connection (SqlClient allows one open reader).
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbCommand
        Inherits Common.DbCommand

        Friend ReadOnly Sql As New SqlClient.SqlCommand
        Private mo_Connection As OleDbConnection
        Private ms_CommandText As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            ms_CommandText = cmdText
            DbConnection = connection
        End Sub

        Public Overrides Property CommandText As String
            Get
                Return ms_CommandText
            End Get
            Set(ByVal value As String)
                ms_CommandText = value
            End Set
        End Property

        Public Overrides Property CommandTimeout As Integer
            Get
                Return Sql.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                Sql.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return Sql.CommandType
            End Get
            Set(ByVal value As CommandType)
                Sql.CommandType = value
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean
            Get
                Return Sql.DesignTimeVisible
            End Get
            Set(ByVal value As Boolean)
                Sql.DesignTimeVisible = value
            End Set
        End Property

        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return Sql.UpdatedRowSource
            End Get
            Set(ByVal value As UpdateRowSource)
                Sql.UpdatedRowSource = value
            End Set
        End Property

        Protected Overrides Property DbConnection As Common.DbConnection
            Get
                Return mo_Connection
            End Get
            Set(ByVal value As Common.DbConnection)
                mo_Connection = CType(value, OleDbConnection)
                Sql.Connection = If(mo_Connection Is Nothing, Nothing, mo_Connection.Sql)
            End Set
        End Property

        Protected Overrides Property DbTransaction As Common.DbTransaction
            Get
                Return Sql.Transaction
            End Get
            Set(ByVal value As Common.DbTransaction)
                Sql.Transaction = CType(value, SqlClient.SqlTransaction)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As SqlClient.SqlParameterCollection
            Get
                Return Sql.Parameters
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As Common.DbParameterCollection
            Get
                Return Sql.Parameters
            End Get
        End Property

        Protected Overrides Function CreateDbParameter() As Common.DbParameter
            Return Sql.CreateParameter()
        End Function

        Public Overrides Sub Cancel()
            Sql.Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Return Prepared().ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return Prepared().ExecuteScalar()
        End Function

        Public Shadows Function ExecuteReader() As OleDbDataReader
            Return CType(ExecuteDbDataReader(CommandBehavior.Default), OleDbDataReader)
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As Common.DbDataReader
            Dim lo_Data As New DataSet
            Using lo_Adapter As New SqlClient.SqlDataAdapter(Prepared())
                lo_Adapter.Fill(lo_Data)
            End Using
            If lo_Data.Tables.Count = 0 Then lo_Data.Tables.Add()
            Return New OleDbDataReader(lo_Data.CreateDataReader())
        End Function

        ' Gives the SqlCommand the text, with each ? outside quotes and brackets replaced by the name of the
        ' parameter in its position.
        Private Function Prepared() As SqlClient.SqlCommand
            Dim li_Index As Integer = -1
            If Sql.Parameters.Count = 0 Then
                Sql.CommandText = ms_CommandText
            Else
                Sql.CommandText = Text.RegularExpressions.Regex.Replace(ms_CommandText, "'[^']*'|""[^""]*""|\[[^\]]*\]|\?",
                    Function(m As Text.RegularExpressions.Match) As String
                        If m.Value <> "?" Then Return m.Value
                        li_Index += 1
                        Sql.Parameters(li_Index).ParameterName = "@p" & li_Index
                        Return "@p" & li_Index
                    End Function)
            End If
            Return Sql
        End Function
    End Class

End Namespace

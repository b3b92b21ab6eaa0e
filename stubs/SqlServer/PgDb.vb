' Stand-in for Microsoft SQL Server: one login's session on its PostgreSQL database (Initial Catalog = database).
' Runs translated statements one by one and buffers each statement's result for the TDS side.
Class ColInfo
    Public Name As String, Type As Type, IsBit As Boolean, IsMax As Boolean, PgType As String
    Public BaseTable As String, BaseColumn As String, IsKey As Boolean ' browse mode (SET NO_BROWSETABLE ON)
End Class

Class StmtResult
    Public Columns As List(Of ColInfo)
    Public Rows As New List(Of Object())
    Public Count As Long = -1
    Public CurCmd As Integer = &HC1
    Public ErrorText As String, ErrorNumber As Integer
    Public Env As Integer ' 8 begin, 9 commit, 10 rollback transaction
End Class

Class PgDb
    Implements IDisposable
    Public Conn As NpgsqlConnection
    Public InTran As Boolean, FmtOnly As Boolean, Browse As Boolean
    ' Per database: lower-case column name -> {spelling, "bit", "max" or ""}, read from the column comments CREATE TABLE leaves.
    Shared ReadOnly Maps As New Concurrent.ConcurrentDictionary(Of String, Dictionary(Of String, String()))
    Shared ReadOnly Inited As New Concurrent.ConcurrentDictionary(Of String, Boolean)
    ReadOnly dbName As String

    Shared Function PgName(catalog As String) As String
        Return If(catalog = "" OrElse catalog.ToLowerInvariant() = "master", "postgres", catalog.ToLowerInvariant())
    End Function

    Shared Function ConnString(db As String) As String
        Dim tz = TimeZoneInfo.Local.Id
        Return PgLogin & ";Database=" & db & ";Include Error Detail=true;Options=-c DateStyle=ISO,MDY" & If(tz.Contains("/") OrElse tz = "UTC", " -c TimeZone=" & tz, "")
    End Function

    Shared Sub Admin(sql As String)
        Using c As New NpgsqlConnection(ConnString("postgres"))
            c.Open()
            Using cmd As New NpgsqlCommand(sql, c) : cmd.ExecuteNonQuery() : End Using
        End Using
    End Sub

    ' Creates the catalog's database if missing and gives it the functions the translation needs.
    Shared Sub EnsureDatabase(catalog As String)
        Dim db = PgName(catalog)
        Using c As New NpgsqlConnection(ConnString("postgres"))
            c.Open()
            Using cmd As New NpgsqlCommand("SELECT count(*) FROM pg_database WHERE datname = @n", c)
                cmd.Parameters.AddWithValue("n", db)
                If CLng(cmd.ExecuteScalar()) = 0 Then
                    Using cr As New NpgsqlCommand("CREATE DATABASE """ & db.Replace("""", """""") & """", c) : cr.ExecuteNonQuery() : End Using
                End If
            End Using
        End Using
        Using d As New PgDb(catalog) : End Using
    End Sub

    Sub New(catalog As String)
        dbName = PgName(catalog)
        Conn = New NpgsqlConnection(ConnString(dbName))
        Conn.Open()
        If Not Inited.ContainsKey(dbName) Then
            Using cmd As New NpgsqlCommand("SELECT count(*) FROM pg_proc WHERE proname = 'bq_init' AND prosrc LIKE '%" & Translator.InitVersion & "'", Conn)
                If CLng(cmd.ExecuteScalar()) = 0 Then
                    Using init As New NpgsqlCommand(Translator.InitSql, Conn) : init.ExecuteNonQuery() : End Using
                    Conn.ReloadTypes()
                End If
            End Using
            Inited(dbName) = True
        End If
    End Sub

    Function Map() As Dictionary(Of String, String())
        Dim m As Dictionary(Of String, String()) = Nothing
        If Maps.TryGetValue(dbName, m) Then Return m
        m = New Dictionary(Of String, String())
        Using cmd As New NpgsqlCommand("SELECT description FROM pg_description WHERE classoid = 'pg_class'::regclass", Conn),
              r = cmd.ExecuteReader()
            While r.Read()
                Dim p = r.GetString(0).Split(" "c)
                m(p(0).ToLowerInvariant()) = {p(0), If(p.Length > 1, p(1), "")}
            End While
        End Using
        Maps(dbName) = m
        Return m
    End Function

    ' Runs a T-SQL batch; params maps @names to SQL literals. Stops at the first failing statement.
    Function Execute(sql As String, params As Dictionary(Of String, String)) As List(Of StmtResult)
        Dim res As New List(Of StmtResult), tr As New Translator
        If params IsNot Nothing Then tr.Params = params
        For Each st In Translator.SplitStatements(Translator.Lex(sql))
            Dim r As StmtResult
            Try
                r = Statement(st, tr)
            Catch ex As PostgresException
                r = Fail(ex.MessageText & If(ex.Detail Is Nothing, "", " (" & ex.Detail & ")"), ErrNumber(ex.SqlState))
            Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException
                r = Fail(ex.Message, 50000)
            End Try
            If r IsNot Nothing Then res.Add(r)
            ' A failing statement ends the batch here, whereas SQL Server goes on to the next
            ' statement after statement-level errors such as a key violation (2627), unless
            ' XACT_ABORT is on.
            If r?.ErrorText IsNot Nothing Then Exit For
        Next
        Return res
    End Function

    Shared Function ErrNumber(state As String) As Integer
        Select Case state
            Case "42P01" : Return 208
            Case "42703" : Return 207
            Case "23505" : Return 2627
            Case "23502" : Return 515
            Case "23503" : Return 547
            Case "22P02", "22007", "22008" : Return 245
            Case "42601" : Return 102
            ' Any SQLSTATE not listed gets 50000, the number SQL Server uses for user-raised
            ' errors, instead of the specific error number SQL Server would report.
            Case Else : Return 50000
        End Select
    End Function

    Shared Function Fail(text As String, number As Integer) As StmtResult
        Return New StmtResult With {.ErrorText = text, .ErrorNumber = number}
    End Function

    Function Statement(st As List(Of Tok), tr As Translator) As StmtResult
        Dim u0 = st(0).U, u1 = Translator.Sig(st, 1)
        Select Case True
            Case u0 = "SET" OrElse u0 = "PRINT" OrElse u0 = "USE" OrElse u0 = "GO"
                ' SqlClient sends these around ExecuteReader(SchemaOnly/KeyInfo), as SqlCommandBuilder does
                If u1 = "FMTONLY" Then FmtOnly = (Translator.Sig(st, 2) = "ON")
                If u1 = "NO_BROWSETABLE" Then Browse = (Translator.Sig(st, 2) = "ON")
                ' Every other SET option is ignored, unlike in SQL Server: SET NOCOUNT ON still
                ' leaves row counts in the results, and USE does not change the database the
                ' connection works on.
                Return Nothing
            Case FmtOnly AndAlso u0 <> "SELECT"
                Return Nothing
            Case u0 = "BEGIN" AndAlso (u1 = "TRAN" OrElse u1 = "TRANSACTION")
                Return Tran(8)
            Case u0 = "COMMIT" OrElse u0 = "ROLLBACK"
                ' Both COMMIT and ROLLBACK get 3902 here, whereas SQL Server answers a ROLLBACK
                ' without a transaction with 3903.
                If Not InTran Then Return Fail("The " & u0 & " TRANSACTION request has no corresponding BEGIN TRANSACTION.", 3902)
                Return Tran(If(u0 = "COMMIT", 9, 10))
            Case (u0 = "CREATE" OrElse u0 = "DROP") AndAlso (u1 = "DATABASE")
                Dim ifExists = Translator.Sig(st, 2) = "IF"
                Dim name = PgName(st(st.Count - 1).T)
                If u0 = "CREATE" Then
                    EnsureDatabase(name)
                Else
                    NpgsqlConnection.ClearAllPools()
                    ' WITH (FORCE) ends the other sessions on the database, whereas SQL Server's
                    ' DROP DATABASE fails while the database is in use.
                    Admin("DROP DATABASE " & If(ifExists, "IF EXISTS ", "") & """" & name & """ WITH (FORCE)")
                End If
                Maps.TryRemove(name, Nothing) : Inited.TryRemove(name, Nothing)
                Return New StmtResult
        End Select
        Dim sql As String
        If u0 = "CREATE" AndAlso u1 = "TABLE" Then
            sql = tr.CreateTable(st)
        ElseIf u0 = "ALTER" AndAlso u1 = "TABLE" Then
            sql = tr.AlterTable(st)
        Else
            sql = tr.Tr(st)
        End If
        If tr.Columns.Count > 0 Then
            If u0 = "CREATE" Then sql &= "; COMMENT ON TABLE " & tr.Columns(0)(0) & " IS " & Translator.Lit(tr.TableName)
            sql &= ";" & String.Concat(tr.Columns.Select(Function(c) " COMMENT ON COLUMN " & c(0) & ".""" & c(1).ToLowerInvariant().Replace("""", """""") & """ IS " & Translator.Lit(Trim(c(1) & " " & c(2))) & ";"))
            tr.Columns.Clear()
            Maps.TryRemove(dbName, Nothing)
        End If
        If Env("BQ_SQL_LOG", "") <> "" Then Console.Error.WriteLine(Left(sql, 400))
        If InTran Then Run("SAVEPOINT bq_stmt")
        Try
            Dim r = Query(sql, st)
            r.CurCmd = If(u0 = "INSERT", &HC3, If(u0 = "UPDATE", &HC5, If(u0 = "DELETE", &HC4, If(r.Columns Is Nothing, &HC6, &HC1))))
            If r.Columns Is Nothing AndAlso r.CurCmd = &HC6 Then r.Count = -1
            If InTran Then Run("RELEASE SAVEPOINT bq_stmt")
            Return r
        Catch ex As Exception
            If InTran Then Run("ROLLBACK TO SAVEPOINT bq_stmt")
            Throw
        End Try
    End Function

    Function Tran(env As Integer) As StmtResult
        ' A nested BEGIN does nothing here and keeps no transaction count, so the first COMMIT
        ' commits everything; SQL Server commits only when @@TRANCOUNT falls to zero.
        If env = 8 AndAlso InTran Then Return New StmtResult
        Run(If(env = 8, "BEGIN", If(env = 9, "COMMIT", "ROLLBACK")))
        InTran = (env = 8)
        Return New StmtResult With {.Env = env}
    End Function

    Sub Run(sql As String)
        Using cmd As New NpgsqlCommand(sql, Conn) : cmd.ExecuteNonQuery() : End Using
    End Sub

    Function Query(sql As String, st As List(Of Tok)) As StmtResult
        Dim r As New StmtResult
        Using cmd As New NpgsqlCommand(sql, Conn), rd = cmd.ExecuteReader(If(Browse, CommandBehavior.KeyInfo, CommandBehavior.Default))
            Do
                If rd.FieldCount > 0 Then
                    r.Columns = New List(Of ColInfo)
                    r.Rows.Clear()
                    For i = 0 To rd.FieldCount - 1
                        r.Columns.Add(New ColInfo With {.Name = rd.GetName(i), .Type = rd.GetFieldType(i), .PgType = rd.GetDataTypeName(i)})
                    Next
                    While rd.Read()
                        Dim v(rd.FieldCount - 1) As Object
                        For i = 0 To v.Length - 1
                            v(i) = If(r.Columns(i).Type Is GetType(TimeSpan) OrElse r.Columns(i).PgType = "interval", rd.GetValue(i).ToString(), rd.GetValue(i))
                        Next
                        If Not FmtOnly Then r.Rows.Add(v)
                    End While
                    r.Count = If(FmtOnly, -1, r.Rows.Count)
                    If Browse Then
                        Dim schema = rd.GetColumnSchema()
                        For i = 0 To rd.FieldCount - 1
                            r.Columns(i).BaseTable = If(schema(i).BaseTableName Is Nothing OrElse Not Map().ContainsKey(schema(i).BaseTableName), schema(i).BaseTableName, Map()(schema(i).BaseTableName)(0))
                            r.Columns(i).BaseColumn = schema(i).BaseColumnName
                            r.Columns(i).IsKey = schema(i).IsKey.GetValueOrDefault()
                        Next
                    End If
                End If
            Loop While rd.NextResult()
            If r.Columns Is Nothing Then r.Count = rd.RecordsAffected
        End Using
        If r.Columns IsNot Nothing Then SpellColumns(r, st)
        Return r
    End Function

    ' Gives result columns the spelling of the query (alias or column named in it) or of the schema; a PostgreSQL
    ' made-up name (function name, ?column?) becomes "" as SQL Server leaves an unnamed column.
    Sub SpellColumns(r As StmtResult, st As List(Of Tok))
        Dim m = Map()
        For Each c In r.Columns
            Dim lc = c.Name, k = -1
            For j = 0 To st.Count - 1
                If (st(j).K = "i"c OrElse st(j).K = "q"c) AndAlso st(j).T.ToLowerInvariant() = lc AndAlso (k < 0 OrElse st(j - 1).U = "AS") Then k = j
            Next
            Dim s As String() = Nothing
            If k >= 0 AndAlso Not (Translator.Sig(st, k + 1) = "(" AndAlso st(k).K = "i"c) Then
                c.Name = st(k).T
            ElseIf m.TryGetValue(lc, s) Then
                c.Name = s(0)
            ElseIf lc = "?column?" OrElse k >= 0 Then
                c.Name = ""
            End If
            If c.BaseColumn IsNot Nothing AndAlso m.TryGetValue(c.BaseColumn, s) Then c.BaseColumn = s(0)
            If m.TryGetValue(lc, s) AndAlso s(1) = "bit" AndAlso c.Type Is GetType(Short) Then c.IsBit = True
            If c.Type Is GetType(Boolean) Then c.IsBit = True
            c.IsMax = s IsNot Nothing AndAlso s(1) = "max"
            ' SQL Server counts and sums of int columns are int; PostgreSQL's are bigint.
            If c.Type Is GetType(Long) AndAlso Not m.ContainsKey(lc) AndAlso r.Rows.All(Function(row) IsDBNull(row(r.Columns.IndexOf(c))) OrElse Math.Abs(CLng(row(r.Columns.IndexOf(c)))) <= Integer.MaxValue) Then
                c.Type = GetType(Integer)
            End If
        Next
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Conn?.Dispose()
    End Sub
End Class

' Stand-in for Microsoft SQL Server: turns the T-SQL this project sends into PostgreSQL SQL.
' Text is tokenised, split into statements, and rewritten token by token; functions and operators that
' PostgreSQL lacks (+ on strings, LEN, CHARINDEX, GETDATE, DATEADD, ...) are created once per database (InitSql).
Class Tok
    Public K As Char ' " " space, "s" string, "i" identifier, "q" quoted identifier, "n" number, "v" @variable, "o" operator
    Public T As String
    Sub New(k As Char, t As String)
        Me.K = k : Me.T = t
    End Sub
    Function U() As String
        Return If(K = "i"c OrElse K = "q"c, T.ToUpperInvariant(), If(K = "o"c, T, ""))
    End Function
End Class

Class Translator
    Public Params As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Columns As New List(Of String())  ' (table, column spelling, MapType's note) declared by CREATE/ALTER TABLE
    Public TableName As String ' spelling of the table CREATE TABLE names

    Shared Function Lex(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0, n = sql.Length
        While i < n
            Dim c = sql(i), j = i + 1
            If Char.IsWhiteSpace(c) Then
                While j < n AndAlso Char.IsWhiteSpace(sql(j)) : j += 1 : End While
                r.Add(New Tok(" "c, " "))
            ElseIf c = "-"c AndAlso j < n AndAlso sql(j) = "-"c Then
                While j < n AndAlso sql(j) <> vbLf(0) : j += 1 : End While
                r.Add(New Tok(" "c, " "))
            ElseIf c = "/"c AndAlso j < n AndAlso sql(j) = "*"c Then
                Dim e = sql.IndexOf("*/", j + 1)
                j = If(e < 0, n, e + 2)
                r.Add(New Tok(" "c, " "))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < n AndAlso sql(j) = "'"c) Then
                If c <> "'"c Then j += 1
                Dim sb As New StringBuilder
                Do While j < n
                    If sql(j) = "'"c Then
                        If j + 1 < n AndAlso sql(j + 1) = "'"c Then sb.Append("'"c) : j += 2 : Continue Do
                        j += 1 : Exit Do
                    End If
                    sb.Append(sql(j)) : j += 1
                Loop
                r.Add(New Tok("s"c, sb.ToString()))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c), sb As New StringBuilder
                Do While j < n
                    If sql(j) = close Then
                        If j + 1 < n AndAlso sql(j + 1) = close Then sb.Append(close) : j += 2 : Continue Do
                        j += 1 : Exit Do
                    End If
                    sb.Append(sql(j)) : j += 1
                Loop
                r.Add(New Tok("q"c, sb.ToString()))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < n AndAlso Char.IsDigit(sql(j))) Then
                While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "."c OrElse
                    ((sql(j) = "+"c OrElse sql(j) = "-"c) AndAlso (sql(j - 1) = "e"c OrElse sql(j - 1) = "E"c)))
                    j += 1
                End While
                r.Add(New Tok("n"c, sql.Substring(i, j - i)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse "_@#$".IndexOf(sql(j)) >= 0) : j += 1 : End While
                Dim w = sql.Substring(i, j - i)
                r.Add(New Tok(If(c = "@"c AndAlso Not w.StartsWith("@@"), "v"c, "i"c), w))
            Else
                If j < n AndAlso {"<>", "<=", ">=", "!=", "!<", "!>", "||", "::"}.Contains(sql.Substring(i, 2)) Then j += 1
                r.Add(New Tok("o"c, sql.Substring(i, j - i)))
            End If
            i = j
        End While
        Return r
    End Function

    Shared ReadOnly StmtStart As New HashSet(Of String)({"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "ALTER",
        "DECLARE", "SET", "BEGIN", "COMMIT", "ROLLBACK", "EXEC", "EXECUTE", "TRUNCATE", "PRINT", "USE", "IF", "WITH"})

    ' Splits a batch into statements: on ';' and where a statement keyword starts a new one (T-SQL needs no ';').
    Shared Function SplitStatements(toks As List(Of Tok)) As List(Of List(Of Tok))
        Dim all As New List(Of List(Of Tok)), cur As New List(Of Tok), depth = 0
        For Each t In toks
            Dim sig = cur.Where(Function(x) x.K <> " "c).ToList()
            If t.K = "o"c AndAlso t.T = ";" AndAlso depth = 0 Then
                If sig.Count > 0 Then all.Add(cur)
                cur = New List(Of Tok) : Continue For
            End If
            If depth = 0 AndAlso t.K = "i"c AndAlso sig.Count > 0 AndAlso StmtStart.Contains(t.U) Then
                Dim first = sig(0).U, prev = sig(sig.Count - 1).U, u = t.U
                Dim keep = prev = "(" OrElse prev = "UNION" OrElse prev = "ALL" OrElse prev = "EXCEPT" OrElse prev = "INTERSECT" OrElse prev = "ON" OrElse
                    (u = "SELECT" AndAlso first = "INSERT" AndAlso Not sig.Any(Function(x) x.U = "VALUES" OrElse x.U = "SELECT")) OrElse
                    (u = "SELECT" AndAlso first = "WITH") OrElse
                    (u = "SET" AndAlso first = "UPDATE") OrElse (first = "ALTER" AndAlso u <> "ALTER") OrElse
                    (first = "BEGIN" AndAlso sig.Count = 1) OrElse (u = "IF" AndAlso (first = "DROP" OrElse first = "CREATE")) OrElse (u = "WITH" AndAlso first <> "WITH")
                If Not keep Then all.Add(cur) : cur = New List(Of Tok)
            End If
            If t.K = "o"c AndAlso t.T = "(" Then depth += 1
            If t.K = "o"c AndAlso t.T = ")" Then depth -= 1
            cur.Add(t)
        Next
        If cur.Any(Function(x) x.K <> " "c) Then all.Add(cur)
        Return all.Select(Function(s) s.Where(Function(x) x.K <> " "c).ToList()).ToList()
    End Function

    Shared Function Lit(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Shared Function Name(t As Tok) As String
        If t.K = "q"c Then Return """" & t.T.ToLowerInvariant().Replace("""", """""") & """"
        If t.T.StartsWith("#") Then Return """" & t.T.ToLowerInvariant() & """"
        Return t.T
    End Function

    Shared Function Close(t As List(Of Tok), open As Integer) As Integer
        Dim d = 0
        For k = open To t.Count - 1
            If t(k).T = "(" AndAlso t(k).K = "o"c Then d += 1
            If t(k).T = ")" AndAlso t(k).K = "o"c Then d -= 1 : If d = 0 Then Return k
        Next
        Return t.Count
    End Function

    ' Top-level comma positions between a "(" at open and its ")" at cl.
    Shared Function Commas(t As List(Of Tok), open As Integer, cl As Integer) As List(Of Integer)
        Dim r As New List(Of Integer), d = 0
        For k = open + 1 To cl - 1
            If t(k).K = "o"c Then
                If t(k).T = "(" Then d += 1 Else If t(k).T = ")" Then d -= 1 Else If t(k).T = "," AndAlso d = 0 Then r.Add(k)
            End If
        Next
        Return r
    End Function

    Shared Function Sig(t As List(Of Tok), i As Integer) As String
        Return If(i < t.Count, t(i).U, "")
    End Function

    ' SQL Server type name (with its arguments) at t(i) to a PostgreSQL type; i moves past it.
    ' note: "bit" for bit, "max" for long text/binary (ntext, nvarchar(max), ...), else "".
    Shared Function MapType(t As List(Of Tok), ByRef i As Integer, Optional ByRef note As String = "") As String
        Dim u = t(i).U, args = "", nm = Name(t(i))
        i += 1
        If Sig(t, i) = "(" Then
            Dim c = Close(t, i)
            args = String.Concat(t.Skip(i).Take(c - i + 1).Select(Function(x) x.T))
            i = c + 1
        End If
        note = If(u = "BIT", "bit", If({"TEXT", "NTEXT", "IMAGE", "XML"}.Contains(u) OrElse args.ToUpperInvariant().Contains("MAX"), "max", ""))
        Select Case u
            ' BIT and TINYINT become smallint with no range check, so values such as 2 or -1 are
            ' stored. SQL Server keeps only 0, 1 or NULL in a bit, turning any nonzero value into
            ' 1. It keeps only 0 to 255 in a tinyint.
            Case "BIT", "TINYINT" : Return "smallint"
            Case "MONEY" : Return "numeric(19,4)"
            Case "SMALLMONEY" : Return "numeric(10,4)"
            Case "FLOAT" : Return "float8"
            Case "REAL" : Return "float4"
            ' Character types become citext and their length argument is dropped. Longer strings
            ' are stored whole, and char(n) is not padded with spaces. SQL Server pads char(n) and
            ' never stores more than the declared length.
            Case "CHAR", "NCHAR", "VARCHAR", "NVARCHAR", "TEXT", "NTEXT", "SYSNAME", "XML" : Return "citext"
            ' timestamp(3) keeps whole milliseconds. SQL Server instead rounds datetime to steps
            ' of about 3.33 ms and smalldatetime to the minute.
            Case "DATETIME", "SMALLDATETIME" : Return "timestamp(3)"
            ' Plain timestamp keeps microseconds, while SQL Server's datetime2 defaults to
            ' 100-nanosecond precision.
            Case "DATETIME2" : Return "timestamp"
            Case "DATETIMEOFFSET" : Return "timestamptz"
            Case "UNIQUEIDENTIFIER" : Return "uuid"
            ' rowversion and timestamp columns become plain bytea that nothing fills in. SQL
            ' Server sets such a column itself and changes it on every insert and update.
            Case "BINARY", "VARBINARY", "IMAGE", "ROWVERSION", "TIMESTAMP" : Return "bytea"
            Case "DECIMAL", "NUMERIC", "INT", "INTEGER", "SMALLINT", "BIGINT", "DATE", "TIME" : Return u.ToLowerInvariant() & args
            Case Else : Return nm & args
        End Select
    End Function

    Shared Function DatePart(u As String) As String
        Select Case u.ToLowerInvariant()
            Case "yy", "yyyy", "year" : Return "year"
            Case "qq", "q", "quarter" : Return "quarter"
            Case "mm", "m", "month" : Return "month"
            Case "dy", "y", "dayofyear" : Return "dayofyear"
            Case "wk", "ww", "week" : Return "week"
            Case "dw", "w", "weekday" : Return "weekday"
            Case "hh", "hour" : Return "hour"
            Case "mi", "n", "minute" : Return "minute"
            Case "ss", "s", "second" : Return "second"
            Case "ms", "millisecond" : Return "millisecond"
            ' Any unlisted part name falls to day here, including microsecond and nanosecond. SQL
            ' Server supports both of those and rejects a part name it does not know.
            Case Else : Return "day"
        End Select
    End Function

    ' Translates one statement's tokens [a, b).
    Function Tr(t As List(Of Tok), Optional a As Integer = 0, Optional b As Integer = -1) As String
        If b < 0 Then b = t.Count
        Dim sb As New StringBuilder, depth = 0, limits As New List(Of KeyValuePair(Of Integer, String))
        Dim flush = Sub(d As Integer)
                        For Each l In limits.Where(Function(x) x.Key >= d).ToList()
                            sb.Append(" LIMIT ").Append(l.Value) : limits.Remove(l)
                        Next
                    End Sub
        ' SQL Server sorts NULLs first (ascending) and last (descending); PostgreSQL does the opposite
        Dim orderAt As New HashSet(Of Integer), prevU = "", unionAt As New HashSet(Of Integer) ' depths holding a UNION
        Dim endItem = Sub(d As Integer)
                          If orderAt.Remove(d) Then sb.Append(If(prevU = "DESC", " NULLS LAST", " NULLS FIRST"))
                      End Sub
        Dim i = a
        While i < b
            Dim tk = t(i), u = tk.U, nx = If(i + 1 < b, t(i + 1).U, "")
            If i > a Then prevU = t(i - 1).U
            If orderAt.Contains(depth) AndAlso (u = "," OrElse u = ")" OrElse u = "UNION" OrElse u = "EXCEPT" OrElse u = "INTERSECT" OrElse u = "OFFSET" OrElse u = "FOR") Then
                endItem(depth)
                If u = "," Then orderAt.Add(depth)
            End If
            If u = "ORDER" AndAlso nx = "BY" Then orderAt.Add(depth)
            ' the ORDER BY of a UNION names the result's columns: PostgreSQL takes no table prefix there
            If (tk.K = "i"c OrElse tk.K = "q"c) AndAlso nx = "." AndAlso orderAt.Contains(depth) AndAlso unionAt.Contains(depth) Then i += 2 : Continue While
            If sb.Length > 0 AndAlso Not (tk.K = "o"c AndAlso ",.)".Contains(tk.T)) AndAlso sb(sb.Length - 1) <> "("c AndAlso sb(sb.Length - 1) <> "."c Then sb.Append(" "c)
            Select Case tk.K
                Case "s"c : sb.Append(Lit(tk.T))
                Case "v"c
                    Dim v As String = Nothing
                    sb.Append(If(Params.TryGetValue(tk.T, v), v, tk.T))
                Case "q"c
                    If u = "DBO" AndAlso nx = "." Then i += 2 : Continue While
                    sb.Append(Name(tk))
                Case "o"c
                    If tk.T = "(" Then depth += 1
                    If tk.T = ")" Then flush(depth) : unionAt.Remove(depth) : depth -= 1
                    sb.Append(If(tk.T = "!=", "<>", tk.T))
                Case "i"c
                    Select Case True
                        Case u = "DBO" AndAlso (nx = ".")
                            i += 2 : Continue While
                        Case u = "ISNULL" AndAlso (nx = "(")
                            sb.Append("coalesce")
                        Case (u = "DATEADD" OrElse u = "DATEDIFF" OrElse u = "DATEPART") AndAlso (nx = "(" AndAlso i + 2 < b)
                            sb.Append(u.ToLowerInvariant()).Append("('").Append(DatePart(t(i + 2).T)).Append("'")
                            i += 3 : depth += 1 : Continue While
                        Case u = "CAST" AndAlso (nx = "(")
                            Dim c = Close(t, i + 1), asAt = c
                            Dim d = 0
                            For k = i + 2 To c - 1
                                If t(k).T = "(" Then d += 1
                                If t(k).T = ")" Then d -= 1
                                If d = 0 AndAlso t(k).U = "AS" Then asAt = k : Exit For
                            Next
                            Dim p = asAt + 1
                            sb.Append("CAST(").Append(Tr(t, i + 2, asAt)).Append(" AS ").Append(MapType(t, p)).Append(")")
                            i = c + 1 : Continue While
                        Case u = "CONVERT" AndAlso (nx = "(")
                            Dim c = Close(t, i + 1), cm = Commas(t, i + 1, c), p = i + 2
                            Dim ty = MapType(t, p)
                            Dim ex = Tr(t, cm(0) + 1, If(cm.Count > 1, cm(1), c))
                            ' The style argument is used only when converting to a character type.
                            ' Converting a string to a date ignores it here, whereas SQL Server
                            ' reads the string by the style, so style 103 reads '01/02/2020' as 1
                            ' February.
                            If cm.Count > 1 AndAlso ty = "citext" Then ex = "bq_fmt(" & ex & ", " & Tr(t, cm(1) + 1, c) & ")"
                            sb.Append("CAST(").Append(ex).Append(" AS ").Append(ty).Append(")")
                            i = c + 1 : Continue While
                        Case u = "TOP"
                            Dim n As String
                            If nx = "(" Then
                                Dim c = Close(t, i + 1)
                                n = Tr(t, i + 2, c) : i = c + 1
                            Else
                                n = t(i + 1).T : i += 2
                            End If
                            ' PERCENT is dropped, so TOP (10) PERCENT returns 10 rows here rather
                            ' than 10 percent of the rows as in SQL Server.
                            If Sig(t, i) = "PERCENT" Then i += 1
                            limits.Add(New KeyValuePair(Of Integer, String)(depth, n))
                            Continue While
                        Case u = "UNION" OrElse u = "EXCEPT" OrElse u = "INTERSECT"
                            flush(depth) : unionAt.Add(depth) : sb.Append(" "c).Append(tk.T)
                        Case u = "CLUSTERED" OrElse u = "NONCLUSTERED" OrElse u = "ROWGUIDCOL"
                        Case (u = "ON" OrElse u = "TEXTIMAGE_ON") AndAlso (nx = "PRIMARY")
                            i += 2 : Continue While
                        Case u = "WITH" AndAlso (nx = "CHECK" OrElse nx = "NOCHECK")
                            i += 2 : Continue While
                        Case u = "COLLATE"
                            ' COLLATE and its collation name are dropped, so a case-sensitive
                            ' collation has no effect and comparisons on citext columns stay
                            ' case-insensitive.
                            i += 2 : Continue While
                        Case u = "IDENTITY" AndAlso (t(0).U = "CREATE" OrElse t(0).U = "ALTER")
                            sb.Append("GENERATED BY DEFAULT AS IDENTITY")
                            ' The seed and increment of IDENTITY(seed, increment) are discarded,
                            ' so numbering starts at 1 and steps by 1. Because the column is BY
                            ' DEFAULT, explicit values are accepted without SET IDENTITY_INSERT
                            ' ON, which SQL Server requires.
                            If nx = "(" Then i = Close(t, i + 1)
                        Case u = "WITH" AndAlso (nx = "(" AndAlso (t(0).U = "CREATE" OrElse t(0).U = "ALTER"))
                            i = Close(t, i + 1) + 1 : Continue While
                        Case Else
                            sb.Append(Name(tk))
                    End Select
                Case Else : sb.Append(tk.T)
            End Select
            i += 1
        End While
        If b > a Then prevU = t(b - 1).U
        endItem(0)
        flush(0)
        Return sb.ToString()
    End Function

    ' CREATE TABLE name (col type ..., constraint ...): maps column types and records the columns' spelling.
    Function CreateTable(t As List(Of Tok)) As String
        Dim open = t.FindIndex(Function(x) x.T = "(" AndAlso x.K = "o"c)
        If open < 0 Then Return Tr(t)
        Dim tbl = t(open - 1), cl = Close(t, open), sb As New StringBuilder
        Dim temp = tbl.T.StartsWith("#")
        TableName = tbl.T
        sb.Append(If(temp, "CREATE TEMP TABLE ", "CREATE TABLE ")).Append(Name(tbl)).Append(" (")
        Dim starts = {open}.Concat(Commas(t, open, cl)).ToList()
        For e = 0 To starts.Count - 1
            Dim s = starts(e) + 1, f = If(e + 1 < starts.Count, starts(e + 1), cl)
            If e > 0 Then sb.Append(", ")
            If {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX"}.Contains(t(s).U) Then
                Dim part = t.Take(f).ToList() ' key column lists take no ASC/DESC in PostgreSQL
                For k = s To f - 1
                    If part(k).U = "ASC" OrElse part(k).U = "DESC" Then part(k) = New Tok(" "c, "")
                Next
                sb.Append(Tr(part.Where(Function(x) x.K <> " "c).ToList(), s, f - part.Skip(s).Count(Function(x) x.K = " "c)))
            Else
                Dim p = s + 1, note = ""
                Dim ty = MapType(t, p, note)
                sb.Append(Name(t(s))).Append(" "c).Append(ty).Append(" "c).Append(Tr(t, p, f))
                Columns.Add({Name(tbl), t(s).T, note})
            End If
        Next
        Return sb.Append(")").ToString()
    End Function

    ' ALTER TABLE name ADD col type ...: maps the type.
    Function AlterTable(t As List(Of Tok)) As String
        Dim ad = t.FindIndex(Function(x) x.U = "ADD"), df = t.FindIndex(Function(x) x.U = "DEFAULT"), fr = t.FindLastIndex(Function(x) x.U = "FOR")
        If ad > 0 AndAlso df > ad AndAlso fr > df AndAlso fr = t.Count - 2 Then ' ADD CONSTRAINT name DEFAULT value FOR column
            Return Tr(t, 0, ad) & " ALTER COLUMN " & Name(t(fr + 1)) & " SET DEFAULT " & Tr(t, df + 1, fr)
        End If
        If ad < 0 OrElse ad + 2 >= t.Count OrElse {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK"}.Contains(t(ad + 1).U) Then Return Tr(t)
        Dim p = ad + 2, note = ""
        Dim ty = MapType(t, p, note)
        Columns.Add({Name(t(ad - 1)), t(ad + 1).T, note})
        Return Tr(t, 0, ad + 2) & " " & ty & " " & Tr(t, p)
    End Function

    ' Functions, operators and settings a database needs for the translated SQL; run once per database.
    Public Const InitVersion As Integer = 3
    ''' <summary>
    ''' These functions differ from SQL Server in several ways. The weekday in datepart fixes Sunday
    ''' as 1 and ignores SET DATEFIRST. str pads with lpad, which cuts a number too wide for the
    ''' length instead of returning asterisks. bq_fmt gives the default format for any style it does
    ''' not list, such as 106, which SQL Server formats as day, abbreviated month and year.
    ''' charindex lowers both strings, so it ignores case whatever the collation.
    ''' </summary>
    Public Shared ReadOnly InitSql As String = "
CREATE EXTENSION IF NOT EXISTS citext;
CREATE OR REPLACE FUNCTION bq_cat(text, text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 || $2';
CREATE OR REPLACE FUNCTION bq_cat(citext, citext) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS 'SELECT ($1::text || $2::text)::citext';
CREATE OR REPLACE FUNCTION bq_cat(citext, text) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS 'SELECT ($1::text || $2)::citext';
CREATE OR REPLACE FUNCTION bq_cat(text, citext) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS 'SELECT ($1 || $2::text)::citext';
DO $$ BEGIN
  CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = bq_cat);
  CREATE OPERATOR + (LEFTARG = citext, RIGHTARG = citext, FUNCTION = bq_cat);
  CREATE OPERATOR + (LEFTARG = citext, RIGHTARG = text, FUNCTION = bq_cat);
  CREATE OPERATOR + (LEFTARG = text, RIGHTARG = citext, FUNCTION = bq_cat);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;
CREATE OR REPLACE FUNCTION bq_uuid_text(uuid) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS 'SELECT upper($1::text)::citext';
DO $$ BEGIN
  CREATE CAST (uuid AS citext) WITH FUNCTION bq_uuid_text(uuid);
EXCEPTION WHEN duplicate_object THEN NULL; END $$;
CREATE OR REPLACE FUNCTION bq_eq(uuid, text) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 = $2::uuid';
CREATE OR REPLACE FUNCTION bq_eq(text, uuid) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1::uuid = $2';
CREATE OR REPLACE FUNCTION bq_ne(uuid, text) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 <> $2::uuid';
CREATE OR REPLACE FUNCTION bq_ne(text, uuid) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1::uuid <> $2';
DO $$ BEGIN
  CREATE OPERATOR = (LEFTARG = uuid, RIGHTARG = text, FUNCTION = bq_eq);
  CREATE OPERATOR = (LEFTARG = text, RIGHTARG = uuid, FUNCTION = bq_eq);
  CREATE OPERATOR <> (LEFTARG = uuid, RIGHTARG = text, FUNCTION = bq_ne);
  CREATE OPERATOR <> (LEFTARG = text, RIGHTARG = uuid, FUNCTION = bq_ne);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;
CREATE OR REPLACE FUNCTION len(text) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS 'SELECT length(rtrim($1))';
CREATE OR REPLACE FUNCTION charindex(text, text) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS 'SELECT strpos(lower($2), lower($1))';
CREATE OR REPLACE FUNCTION charindex(text, text, int) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS
  'SELECT CASE WHEN strpos(lower(substr($2, greatest($3, 1))), lower($1)) = 0 THEN 0 ELSE strpos(lower(substr($2, greatest($3, 1))), lower($1)) + greatest($3, 1) - 1 END';
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp(3) LANGUAGE sql STABLE AS 'SELECT localtimestamp(3)';
CREATE OR REPLACE FUNCTION getutcdate() RETURNS timestamp(3) LANGUAGE sql STABLE AS 'SELECT (now() AT TIME ZONE ''UTC'')::timestamp(3)';
CREATE OR REPLACE FUNCTION newid() RETURNS uuid LANGUAGE sql VOLATILE AS 'SELECT gen_random_uuid()';
CREATE OR REPLACE FUNCTION space(int) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT repeat('' '', $1)';
CREATE OR REPLACE FUNCTION replicate(text, int) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT repeat($1, $2)';
CREATE OR REPLACE FUNCTION str(float8, int DEFAULT 10, int DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS
  'SELECT lpad(round($1::numeric, $3)::text, $2)';
CREATE OR REPLACE FUNCTION year(timestamp) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS 'SELECT extract(year FROM $1)::int';
CREATE OR REPLACE FUNCTION month(timestamp) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS 'SELECT extract(month FROM $1)::int';
CREATE OR REPLACE FUNCTION day(timestamp) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS 'SELECT extract(day FROM $1)::int';
CREATE OR REPLACE FUNCTION dateadd(text, float8, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE STRICT AS $$
  SELECT $3 + trunc($2) * CASE $1 WHEN 'year' THEN interval '1 year' WHEN 'quarter' THEN interval '3 months'
    WHEN 'month' THEN interval '1 month' WHEN 'week' THEN interval '7 days' WHEN 'hour' THEN interval '1 hour'
    WHEN 'minute' THEN interval '1 minute' WHEN 'second' THEN interval '1 second'
    WHEN 'millisecond' THEN interval '1 millisecond' ELSE interval '1 day' END $$;
CREATE OR REPLACE FUNCTION datediff(text, timestamp, timestamp) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS $$
  SELECT (CASE $1
    WHEN 'year' THEN extract(year FROM $3) - extract(year FROM $2)
    WHEN 'quarter' THEN (extract(year FROM $3) * 4 + extract(quarter FROM $3)) - (extract(year FROM $2) * 4 + extract(quarter FROM $2))
    WHEN 'month' THEN (extract(year FROM $3) * 12 + extract(month FROM $3)) - (extract(year FROM $2) * 12 + extract(month FROM $2))
    WHEN 'week' THEN floor(($3::date - date '1899-12-31') / 7.0) - floor(($2::date - date '1899-12-31') / 7.0)
    WHEN 'hour' THEN (extract(epoch FROM date_trunc('hour', $3)) - extract(epoch FROM date_trunc('hour', $2))) / 3600
    WHEN 'minute' THEN (extract(epoch FROM date_trunc('minute', $3)) - extract(epoch FROM date_trunc('minute', $2))) / 60
    WHEN 'second' THEN extract(epoch FROM date_trunc('second', $3)) - extract(epoch FROM date_trunc('second', $2))
    WHEN 'millisecond' THEN round(extract(epoch FROM $3 - $2) * 1000)
    ELSE $3::date - $2::date END)::int $$;
CREATE OR REPLACE FUNCTION datepart(text, timestamp) RETURNS int LANGUAGE sql IMMUTABLE STRICT AS $$
  SELECT (CASE $1 WHEN 'year' THEN extract(year FROM $2) WHEN 'quarter' THEN extract(quarter FROM $2)
    WHEN 'month' THEN extract(month FROM $2) WHEN 'dayofyear' THEN extract(doy FROM $2)
    WHEN 'week' THEN (extract(doy FROM $2) + extract(dow FROM date_trunc('year', $2)) - 1) / 7 + 1
    WHEN 'weekday' THEN extract(dow FROM $2) + 1 WHEN 'hour' THEN extract(hour FROM $2)
    WHEN 'minute' THEN extract(minute FROM $2) WHEN 'second' THEN floor(extract(second FROM $2))
    WHEN 'millisecond' THEN floor(extract(milliseconds FROM $2)) % 1000 ELSE extract(day FROM $2) END)::int $$;
CREATE OR REPLACE FUNCTION bq_fmt(timestamp, int) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$
  SELECT to_char($1, CASE $2 WHEN 1 THEN 'MM/DD/YY' WHEN 101 THEN 'MM/DD/YYYY' WHEN 3 THEN 'DD/MM/YY' WHEN 103 THEN 'DD/MM/YYYY'
    WHEN 102 THEN 'YYYY.MM.DD' WHEN 104 THEN 'DD.MM.YYYY' WHEN 105 THEN 'DD-MM-YYYY' WHEN 110 THEN 'MM-DD-YYYY'
    WHEN 111 THEN 'YYYY/MM/DD' WHEN 112 THEN 'YYYYMMDD' WHEN 8 THEN 'HH24:MI:SS' WHEN 108 THEN 'HH24:MI:SS'
    WHEN 23 THEN 'YYYY-MM-DD' WHEN 120 THEN 'YYYY-MM-DD HH24:MI:SS' WHEN 121 THEN 'YYYY-MM-DD HH24:MI:SS.MS'
    WHEN 126 THEN 'YYYY-MM-DD""T""HH24:MI:SS.MS' ELSE 'Mon DD YYYY HH12:MIAM' END) $$;
CREATE OR REPLACE FUNCTION bq_init() RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT " & InitVersion & "';
"
End Class

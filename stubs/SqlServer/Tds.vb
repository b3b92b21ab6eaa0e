' Stand-in for Microsoft SQL Server: the TDS 7.4 side of one client connection (PRELOGIN without encryption,
' LOGIN7 with a SQL login, SQL batches, RPC sp_executesql, transaction manager requests, attention).
' Results come back as COLMETADATA/ROW/DONE tokens, PostgreSQL errors as ERROR tokens.
Class TdsSession
    ReadOnly client As TcpClient
    Dim s As NetworkStream
    Dim packetSize As Integer = 4096
    Dim db As PgDb
    Dim tranId As Long
    Dim o As New MemoryStream
    Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub New(c As TcpClient)
        client = c
    End Sub

    Sub Run()
        Try
            s = client.GetStream()
            Do
                Dim type As Integer, status As Integer
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                If (status And &H8) <> 0 AndAlso db IsNot Nothing Then ' reset connection (a pooled connection reused)
                    If db.InTran Then db.Tran(10)
                    db.FmtOnly = False : db.Browse = False
                End If
                Select Case type
                    Case &H12 : Prelogin()
                    Case &H10 : If Not Login(msg) Then Exit Do
                    Case &H1 : Results(db.Execute(Encoding.Unicode.GetString(msg, SkipHeaders(msg), msg.Length - SkipHeaders(msg)), Nothing), False)
                    Case &H3 : Rpc(msg)
                    Case &HE : TranManager(msg)
                    ' Attention is read only between messages, so the batch it was meant to cancel
                    ' has already run to its end; SQL Server stops the running batch before it
                    ' answers with this DONE.
                    Case &H6 : Done(&HFD, &H20, 0, 0)
                End Select
                Flush()
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
        Finally
            db?.Dispose()
            client.Close()
        End Try
    End Sub

    ' ---- packets
    Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim body As New MemoryStream, h(7) As Byte
        Do
            If Not ReadFull(h, 8) Then Return Nothing
            If body.Length = 0 Then type = h(0) : status = h(1)
            Dim len = h(2) * 256 + h(3) - 8, b(len - 1) As Byte
            If Not ReadFull(b, len) Then Return Nothing
            body.Write(b, 0, len)
            If (h(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Function ReadFull(b As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim k = s.Read(b, got, n - got)
            If k <= 0 Then Return False
            got += k
        End While
        Return True
    End Function

    Sub Flush()
        Dim data = o.ToArray(), pos = 0, id = 1
        o = New MemoryStream
        If data.Length = 0 Then Return
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos), last = pos + n >= data.Length
            Dim h As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 51, CByte(id And 255), 0}
            s.Write(h, 0, 8) : s.Write(data, pos, n)
            pos += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    ' ---- token writing (little-endian)
    Sub B(v As Integer)
        o.WriteByte(CByte(v And 255))
    End Sub
    Sub W(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Sub I4(v As Long)
        W(CInt(v And &HFFFF)) : W(CInt((v >> 16) And &HFFFF))
    End Sub
    Sub I8(v As Long)
        I4(v And &HFFFFFFFFL) : I4((v >> 32) And &HFFFFFFFFL)
    End Sub
    Sub Bytes(b As Byte())
        o.Write(b, 0, b.Length)
    End Sub
    Sub BStr(v As String)
        B(v.Length) : Bytes(Encoding.Unicode.GetBytes(v))
    End Sub
    Sub UStr(v As String)
        W(v.Length) : Bytes(Encoding.Unicode.GetBytes(v))
    End Sub

    Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        B(token) : W(status) : W(curCmd) : I8(count)
    End Sub

    Sub ErrorToken(number As Integer, cls As Integer, text As String)
        Dim t = Encoding.Unicode.GetBytes(text), srv = Encoding.Unicode.GetBytes("BQSQL")
        B(&HAA) : W(4 + 1 + 1 + 2 + t.Length + 1 + srv.Length + 1 + 4)
        ' The line number is always 1 and the procedure name is always empty, whereas SQL Server
        ' reports the line within the batch that failed.
        I4(number) : B(1) : B(cls) : W(text.Length) : Bytes(t) : B(5) : Bytes(srv) : B(0) : I4(1)
    End Sub

    Sub EnvChange(type As Integer, newV As String, oldV As String)
        B(&HE3) : W(3 + 2 * (newV.Length + oldV.Length)) : B(type) : BStr(newV) : BStr(oldV)
    End Sub

    Sub TranEnv(env As Integer)
        B(&HE3) : W(11) : B(env)
        If env = 8 Then
            tranId += 1 : B(8) : I8(tranId) : B(0)
        Else
            B(0) : B(8) : I8(tranId)
        End If
    End Sub

    ' ---- PRELOGIN / LOGIN7
    Sub Prelogin()
        ' options: VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS; data after the 26-byte table
        Dim opts = {({0, 6}), ({1, 1}), ({2, 1}), ({3, 4}), ({4, 1})}, off = opts.Length * 5 + 1
        For Each op In opts
            B(op(0)) : B(off >> 8) : B(off And 255) : B(0) : B(op(1)) : off += op(1)
        Next
        B(&HFF)
        Bytes({13, 0, 7, &HD0, 0, 0}) : B(2) : B(0) : I4(0) : B(0)
    End Sub

    Shared Function LoginStr(m As Byte(), at As Integer, Optional password As Boolean = False) As String
        Dim off = BitConverter.ToUInt16(m, at), n = BitConverter.ToUInt16(m, at + 2) * 2
        Dim b = m.Skip(off).Take(n).ToArray()
        If password Then
            For i = 0 To b.Length - 1
                Dim x = b(i) Xor &HA5
                b(i) = CByte(((x And &HF) << 4) Or (x >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(b)
    End Function

    Function Login(m As Byte()) As Boolean
        Dim user = LoginStr(m, 40), pwd = LoginStr(m, 44, True), catalog = LoginStr(m, 68)
        Dim size = BitConverter.ToInt32(m, 8)
        If size >= 512 AndAlso size <= 32767 Then packetSize = size
        If user <> SqlUser OrElse pwd <> SqlPassword Then
            ErrorToken(18456, 14, "Login failed for user '" & user & "'.")
            Done(&HFD, 2, 0, 0) : Flush()
            Return False
        End If
        If catalog = "" Then catalog = "master"
        Try
            db = New PgDb(catalog)
        Catch ex As Exception
            ErrorToken(4060, 11, "Cannot open database """ & catalog & """ requested by the login. The login failed. " & ex.Message)
            Done(&HFD, 2, 0, 0) : Flush()
            Return False
        End Try
        EnvChange(1, catalog, "master")
        B(&HE3) : W(8) : B(7) : B(5) : Bytes(Collation) : B(0)
        EnvChange(2, "us_english", "")
        EnvChange(4, packetSize.ToString(), packetSize.ToString())
        Dim prog = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        B(&HAD) : W(1 + 4 + 1 + prog.Length + 4) : B(1) : Bytes({&H74, 0, 0, 4}) : B(prog.Length \ 2) : Bytes(prog) : Bytes({13, 0, 7, &HD0})
        Done(&HFD, 0, 0, 0)
        Return True
    End Function

    Shared Function SkipHeaders(m As Byte()) As Integer
        Return If(m.Length >= 4, BitConverter.ToInt32(m, 0), 0)
    End Function

    ' ---- results
    Sub Results(rs As List(Of StmtResult), inProc As Boolean)
        For i = 0 To rs.Count - 1
            Dim r = rs(i), more = If(inProc OrElse i < rs.Count - 1, 1, 0)
            If r.Env <> 0 Then TranEnv(r.Env)
            If r.ErrorText IsNot Nothing Then
                ErrorToken(r.ErrorNumber, 16, r.ErrorText)
                Done(If(inProc, &HFF, &HFD), more Or 2, r.CurCmd, 0)
                Continue For
            End If
            If r.Columns IsNot Nothing Then Rows(r)
            Done(If(inProc, &HFF, &HFD), more Or If(r.Count >= 0, &H10, 0), r.CurCmd, Math.Max(r.Count, 0))
        Next
        If rs.Count = 0 AndAlso Not inProc Then Done(&HFD, 0, 0, 0)
    End Sub

    ' TDS type chosen for a column: type byte, length, precision, scale
    Sub Rows(r As StmtResult)
        Dim n = r.Columns.Count, kind(n - 1) As Integer, size(n - 1) As Integer, scale(n - 1) As Integer
        B(&H81) : W(n)
        For c = 0 To n - 1
            Dim col = r.Columns(c), t = col.Type
            Dim ci = c
            Dim vals = r.Rows.Select(Function(x) x(ci)).Where(Function(x) Not IsDBNull(x)).ToList()
            I4(0) : W(&H9)
            If col.IsBit Then
                kind(c) = &H68 : size(c) = 1
            ElseIf t Is GetType(Short) OrElse t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Byte) Then
                kind(c) = &H26 : size(c) = If(t Is GetType(Short), 2, If(t Is GetType(Integer), 4, If(t Is GetType(Long), 8, 1)))
            ElseIf t Is GetType(Single) OrElse t Is GetType(Double) Then
                kind(c) = &H6D : size(c) = If(t Is GetType(Single), 4, 8)
            ElseIf t Is GetType(Decimal) Then
                kind(c) = &H6A : size(c) = 17
                scale(c) = If(vals.Count = 0, 0, vals.Max(Function(v) (Decimal.GetBits(CDec(v))(3) >> 16) And 255))
            ElseIf t Is GetType(DateTime) OrElse t Is GetType(DateTimeOffset) Then
                ' Every DateTime or DateTimeOffset column goes out as datetime, in 1/300-second
                ' steps, and the offset of a DateTimeOffset is dropped when its value is written;
                ' SQL Server would send datetime2 or datetimeoffset with their own types.
                kind(c) = &H6F : size(c) = 8
            ElseIf t Is GetType(Guid) Then
                kind(c) = &H24 : size(c) = 16
            ElseIf t Is GetType(Byte()) Then
                kind(c) = &HA5 : size(c) = If(Not col.IsMax AndAlso vals.All(Function(v) CType(v, Byte()).Length <= 8000), 8000, &HFFFF)
            Else
                ' The declared length plays no part here. A column is nvarchar(4000) unless it is
                ' marked max or some value in this result is longer than 4000 characters. One
                ' 4001-character value turns the column into nvarchar(max), so the same query's
                ' metadata can differ from one run to the next.
                kind(c) = &HE7 : size(c) = If(Not col.IsMax AndAlso vals.All(Function(v) v.ToString().Length <= 4000), 8000, &HFFFF)
            End If
            B(kind(c))
            If kind(c) = &HE7 OrElse kind(c) = &HA5 Then W(size(c)) Else B(size(c))
            ' Precision is always sent as 38. The scale is the largest scale among this result's
            ' values: 1.5 and 2.25 give 2, and a column with no non-null values gives 0. SQL
            ' Server reports the column's declared precision and scale instead.
            If kind(c) = &H6A Then B(38) : B(scale(c))
            If kind(c) = &HE7 Then Bytes(Collation)
            BStr(col.Name)
        Next
        Dim tables = r.Columns.Where(Function(x) x.BaseTable IsNot Nothing).Select(Function(x) x.BaseTable).Distinct().ToList()
        If tables.Count > 0 Then ' browse mode: TABNAME and COLINFO tell SqlCommandBuilder the base table and key
            B(&HA4) : W(tables.Sum(Function(x) 3 + 2 * x.Length))
            For Each tb In tables
                B(1) : UStr(tb)
            Next
            B(&HA5) : W(r.Columns.Sum(Function(x) 3 + If(x.BaseColumn IsNot Nothing AndAlso x.BaseColumn <> x.Name, 1 + 2 * x.BaseColumn.Length, 0)))
            For c = 0 To n - 1
                Dim col = r.Columns(c), diff = col.BaseColumn IsNot Nothing AndAlso col.BaseColumn <> col.Name
                B(c + 1) : B(If(col.BaseTable Is Nothing, 0, tables.IndexOf(col.BaseTable) + 1))
                B(If(col.BaseTable Is Nothing, 4, 0) Or If(col.IsKey, 8, 0) Or If(diff, &H20, 0))
                If diff Then BStr(col.BaseColumn)
            Next
        End If
        For Each row In r.Rows
            B(&HD1)
            For c = 0 To n - 1
                Value(kind(c), size(c), scale(c), row(c))
            Next
        Next
    End Sub

    Sub Value(kind As Integer, size As Integer, scale As Integer, v As Object)
        Dim isNull = IsDBNull(v) OrElse v Is Nothing
        Select Case kind
            Case &HE7, &HA5
                If isNull Then
                    If size = &HFFFF Then I8(-1) Else W(&HFFFF)
                    Return
                End If
                Dim data = If(kind = &HA5, CType(v, Byte()), Encoding.Unicode.GetBytes(v.ToString()))
                If size = &HFFFF Then
                    I8(data.Length)
                    If data.Length > 0 Then I4(data.Length) : Bytes(data)
                    I4(0)
                Else
                    W(data.Length) : Bytes(data)
                End If
            Case Else
                If isNull Then B(0) : Return
                B(size)
                Select Case kind
                    Case &H68 : B(If(Convert.ToInt64(v) <> 0, 1, 0))
                    Case &H26
                        Dim x = Convert.ToInt64(v)
                        If size = 1 Then B(CInt(x)) Else If size = 2 Then W(CInt(x)) Else If size = 4 Then I4(x) Else I8(x)
                    Case &H6D
                        Bytes(If(size = 4, BitConverter.GetBytes(CSng(v)), BitConverter.GetBytes(CDbl(v))))
                    Case &H6A
                        Dim d = Math.Round(CDec(v), scale), bits = Decimal.GetBits(d), sc = (bits(3) >> 16) And 255
                        Dim mag = New Numerics.BigInteger(Math.Abs(d) * CDec(Math.Pow(10, sc))) * Numerics.BigInteger.Pow(10, scale - sc)
                        B(If(d < 0, 0, 1))
                        Dim mb = mag.ToByteArray()
                        For k = 0 To 15
                            B(If(k < mb.Length, mb(k), 0))
                        Next
                    Case &H6F
                        Dim dt = If(TypeOf v Is DateTimeOffset, CType(v, DateTimeOffset).DateTime, CDate(v))
                        Dim days = (dt.Date - New DateTime(1900, 1, 1)).Days
                        Dim ticks = CLng(Math.Round(dt.TimeOfDay.Ticks / 10000.0 * 0.3))
                        If ticks >= 25920000 Then days += 1 : ticks = 0
                        I4(days) : I4(ticks)
                    Case &H24 : Bytes(CType(v, Guid).ToByteArray())
                End Select
        End Select
    End Sub

    ' ---- RPC: sp_executesql with typed parameters; sp_reset_connection
    Sub Rpc(m As Byte())
        Dim p = SkipHeaders(m), nameLen = BitConverter.ToUInt16(m, p), proc As String
        p += 2
        If nameLen = &HFFFF Then
            proc = If(BitConverter.ToUInt16(m, p) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(m, p)) : p += 2
        Else
            proc = Encoding.Unicode.GetString(m, p, nameLen * 2) : p += nameLen * 2
        End If
        p += 2
        Dim names As New List(Of String), vals As New List(Of Object)
        While p < m.Length
            Dim nl = m(p)
            names.Add(Encoding.Unicode.GetString(m, p + 1, nl * 2)) : p += 1 + nl * 2 + 1
            vals.Add(ReadParam(m, p))
        End While
        Dim rs As List(Of StmtResult)
        Select Case proc.ToLowerInvariant()
            Case "sp_executesql"
                Dim pars As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                ' The parameter-definition text in the second argument is never read. Each value
                ' keeps the type given by its own TYPE_INFO and is put into the SQL as a literal.
                For i = 2 To names.Count - 1
                    pars(names(i)) = Literal(vals(i))
                Next
                rs = db.Execute(CStr(vals(0)), pars)
            Case "sp_reset_connection"
                If db.InTran Then db.Tran(10)
                rs = New List(Of StmtResult)
            Case Else
                ' Only sp_executesql and sp_reset_connection are carried out. Any other procedure,
                ' whether called by name or by a numeric ID other than 10, gets error 2812 as
                ' though it did not exist.
                rs = New List(Of StmtResult) From {PgDb.Fail("Could not find stored procedure '" & proc & "'.", 2812)}
        End Select
        Results(rs, True)
        B(&H79) : I4(0)
        Done(&HFE, If(rs.Any(Function(r) r.ErrorText IsNot Nothing), 2, 0), &HE0, 0)
    End Sub

    Shared Function Literal(v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return "NULL"
        Select Case True
            Case TypeOf v Is String : Return Translator.Lit(CStr(v))
            Case TypeOf v Is Boolean : Return If(CBool(v), "1", "0")
            Case TypeOf v Is DateTime : Return "'" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fffffff", CultureInfo.InvariantCulture) & "'"
            Case TypeOf v Is DateTimeOffset : Return "'" & CType(v, DateTimeOffset).ToString("yyyy-MM-dd HH:mm:ss.fffffffzzz", CultureInfo.InvariantCulture) & "'"
            Case TypeOf v Is Guid : Return "'" & v.ToString() & "'"
            Case TypeOf v Is Byte() : Return "'\x" & Convert.ToHexString(CType(v, Byte())) & "'::bytea"
            Case TypeOf v Is Double : Return "(" & CDbl(v).ToString("R", CultureInfo.InvariantCulture) & ")"
            Case Else : Return "(" & Convert.ToString(v, CultureInfo.InvariantCulture) & ")"
        End Select
    End Function

    ' Reads one TYPE_INFO and value; returns a .NET value (DBNull for NULL).
    Shared Function ReadParam(m As Byte(), ByRef p As Integer) As Object
        Dim t = m(p), len As Integer, scale = 0, maxLen = 0
        p += 1
        Select Case t
            Case &H30, &H32 : len = 1
            Case &H34 : len = 2
            Case &H38, &H3A, &H3B, &H7A : len = 4
            Case &H7F, &H3C, &H3D, &H3E : len = 8
            Case &H1F : Return DBNull.Value
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F
                p += 1 : len = m(p) : p += 1
            Case &H6A, &H6C
                scale = m(p + 2) : p += 3 : len = m(p) : p += 1
            Case &H28
                len = m(p) : p += 1
            Case &H29, &H2A, &H2B
                scale = m(p) : p += 1 : len = m(p) : p += 1
            Case &HA5, &HA7, &HAD, &HAF, &HE7, &HEF, &HF1
                If t = &HF1 Then
                    p += 1 : maxLen = &HFFFF
                Else
                    maxLen = BitConverter.ToUInt16(m, p) : p += 2
                    If t = &HA7 OrElse t = &HAF OrElse t = &HE7 OrElse t = &HEF Then p += 5
                End If
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    Dim total = BitConverter.ToInt64(m, p) : p += 8
                    If total = -1 Then Return DBNull.Value
                    Dim ms As New MemoryStream
                    Do
                        Dim chunk = BitConverter.ToInt32(m, p) : p += 4
                        If chunk = 0 Then Exit Do
                        ms.Write(m, p, chunk) : p += chunk
                    Loop
                    data = ms.ToArray()
                Else
                    len = BitConverter.ToUInt16(m, p) : p += 2
                    If len = &HFFFF Then Return DBNull.Value
                    data = m.Skip(p).Take(len).ToArray() : p += len
                End If
                Return Chars(t, data)
            Case &H22, &H23, &H63
                p += 4
                If t <> &H22 Then p += 5
                len = BitConverter.ToInt32(m, p) : p += 4
                If len = -1 Then Return DBNull.Value
                Dim data = m.Skip(p).Take(len).ToArray() : p += len
                Return Chars(t, data)
            Case Else
                ' A type not listed here ends the connection with no error token, because Run
                ' catches the IOException without answering; SQL Server would accept the type.
                Throw New IOException("Unsupported parameter type " & t)
        End Select
        If len = 0 AndAlso t <> &H28 Then Return DBNull.Value
        Dim at = p
        p += len
        Select Case t
            Case &H30 : Return m(at)
            Case &H32, &H68 : Return m(at) <> 0
            Case &H34, &H38, &H7F, &H26
                Return If(len = 1, CLng(m(at)), If(len = 2, CLng(BitConverter.ToInt16(m, at)), If(len = 4, CLng(BitConverter.ToInt32(m, at)), BitConverter.ToInt64(m, at))))
            Case &H3B, &H3E, &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(m, at)), BitConverter.ToDouble(m, at))
            Case &H3C, &H7A, &H6E
                Return If(len = 4, BitConverter.ToInt32(m, at), (CLng(BitConverter.ToInt32(m, at)) << 32) Or BitConverter.ToUInt32(m, at + 4)) / 10000D
            Case &H3A, &H3D, &H6F
                If len = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(m, at)).AddMinutes(BitConverter.ToUInt16(m, at + 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, at)).AddTicks(CLng(BitConverter.ToUInt32(m, at + 4)) * 100000 \ 3)
            Case &H6A, &H6C
                Dim mag = New Numerics.BigInteger(m.Skip(at + 1).Take(len - 1).Concat({CByte(0)}).ToArray())
                Dim sv = Numerics.BigInteger.Abs(mag).ToString().PadLeft(scale + 1, "0"c)
                Return CDec(If(m(at) = 0, "-", "") & sv.Substring(0, sv.Length - scale) & If(scale > 0, "." & sv.Substring(sv.Length - scale), ""))
            Case &H24 : Return New Guid(m.Skip(at).Take(16).ToArray())
            Case &H28 : Return If(len = 0, DBNull.Value, CObj(DaysFrom1(m, at)))
            Case &H29 : Return TimeOfScale(m, at, len, scale).ToString()
            Case &H2A : Return DaysFrom1(m, at + len - 3).Add(TimeOfScale(m, at, len - 3, scale))
            Case &H2B
                Dim utc = DaysFrom1(m, at + len - 5).Add(TimeOfScale(m, at, len - 5, scale))
                Dim off = TimeSpan.FromMinutes(BitConverter.ToInt16(m, at + len - 2))
                Return New DateTimeOffset(utc + off, off)
        End Select
        Return DBNull.Value
    End Function

    Shared Function Chars(t As Integer, data As Byte()) As Object
        If t = &HA5 OrElse t = &HAD OrElse t = &H22 Then Return data
        ' varchar and text data are decoded as Latin-1 whatever the collation, whereas SQL Server
        ' uses the collation's code page.
        If t = &HA7 OrElse t = &HAF OrElse t = &H23 Then Return Encoding.Latin1.GetString(data)
        Return Encoding.Unicode.GetString(data)
    End Function

    Shared Function DaysFrom1(m As Byte(), at As Integer) As DateTime
        Return New DateTime(1, 1, 1).AddDays(m(at) Or (CInt(m(at + 1)) << 8) Or (CInt(m(at + 2)) << 16))
    End Function

    Shared Function TimeOfScale(m As Byte(), at As Integer, len As Integer, scale As Integer) As TimeSpan
        Dim v As Long = 0
        For k = len - 1 To 0 Step -1
            v = (v << 8) Or m(at + k)
        Next
        Return TimeSpan.FromTicks(v * CLng(Math.Pow(10, 7 - scale)))
    End Function

    ' ---- transaction manager requests (SqlTransaction): 5 begin, 7 commit, 8 rollback
    Sub TranManager(m As Byte())
        Dim p = SkipHeaders(m), req = BitConverter.ToUInt16(m, p)
        Dim env = If(req = 5, 8, If(req = 7, 9, If(req = 8, 10, 0)))
        ' Only begin, commit and rollback requests are served. Any other request type, and a
        ' commit or rollback with no open transaction, gets error 3902.
        If env = 0 OrElse (env <> 8 AndAlso Not db.InTran) Then
            ErrorToken(3902, 16, "The transaction request has no corresponding BEGIN TRANSACTION.")
            Done(&HFD, 2, 0, 0)
            Return
        End If
        Results(New List(Of StmtResult) From {db.Tran(env)}, False)
    End Sub
End Class

' Stand-in for Microsoft SQL Server (SQL Server can't be had on these machines).
' It listens for TDS on 127.0.0.1 (env BQ_SQL_PORT, default 1433), accepts one SQL login (env BQ_SQL_USER /
' BQ_SQL_PASSWORD, default bqsa/bqsa), and runs every batch and RPC on PostgreSQL (env BQ_PG), one PostgreSQL
' database per Initial Catalog, after translating the T-SQL that this project sends (Translate.vb).
' Script mode: SqlServer --script <Catalog> <file.sql> creates the database if missing and runs the file.
Module Program
    Public SqlUser As String = Env("BQ_SQL_USER", "bqsa")
    Public SqlPassword As String = Env("BQ_SQL_PASSWORD", "bqsa")
    Public PgLogin As String = Env("BQ_PG", "Host=127.0.0.1;Username=postgres;Password=postgres")

    Function Env(name As String, def As String) As String
        Dim v = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(v), def, v)
    End Function

    Function Main(args As String()) As Integer
        If args.Length = 3 AndAlso args(0) = "--script" Then Return RunScript(args(1), args(2))
        Dim port = CInt(Env("BQ_SQL_PORT", "1433"))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub()
                                              Dim session As New TdsSession(client)
                                              session.Run()
                                          End Sub)
            t.IsBackground = True
            t.Start()
        Loop
    End Function

    ' Runs a T-SQL file on the catalog's database, split on lines holding only GO.
    Function RunScript(catalog As String, file As String) As Integer
        Try
            PgDb.EnsureDatabase(catalog)
            Using db As New PgDb(catalog)
                Dim part As New StringBuilder
                For Each line In IO.File.ReadAllLines(file).Concat({"GO"})
                    If line.Trim().ToUpperInvariant() = "GO" Then
                        If part.ToString().Trim() <> "" Then
                            For Each r In db.Execute(part.ToString(), Nothing)
                                If r.ErrorText IsNot Nothing Then
                                    Console.Error.WriteLine(r.ErrorText)
                                    Return 1
                                End If
                            Next
                        End If
                        part.Clear()
                    Else
                        part.AppendLine(line)
                    End If
                Next
            End Using
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module

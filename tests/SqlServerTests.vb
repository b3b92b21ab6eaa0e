' The SQL Server stand-in (stubs/SqlServer) through Mono's System.Data.SqlClient, as both applications reach it.
Imports System.Data
Imports System.Data.SqlClient
Imports Xunit

Public Class SqlServerTests
    ' A new table of every column type the code reads, made from T-SQL DDL.
    Private Function NewTable() As String
        ' A unique name keeps each test on its own table.
        Dim t = Unique("SqlT")
        Exec("CREATE TABLE [dbo].[" & t & "] (ID int NOT NULL PRIMARY KEY, Small smallint NULL, Big bigint, Amount decimal(10,2)," &
             " Price money, Ratio float, Flag bit, Name nvarchar(50), Memo ntext, Day datetime, RowID uniqueidentifier)")
        Return t
    End Function

    <Fact>
    Public Sub EveryTypeRoundTripsWithAndWithoutParameters()
        Dim t = NewTable(), g = Guid.NewGuid()
        ' This row uses literals only. 5000000000 exceeds int and needs bigint; the memo is 5000
        ' characters; '02/29/2024' is a month/day/year leap day; the GUID is in braces.
        Exec("INSERT INTO " & t & " (ID, Small, Big, Amount, Price, Ratio, Flag, Name, Memo, Day, RowID) VALUES (1, -1, 5000000000," &
             " 12.34, 9.5, 0.25, 1, N'Ann', '" & New String("m"c, 5000) & "', '02/29/2024', '{" & g.ToString() & "}')")
        ' This row uses parameters only. Nothing goes in as DBNull, leaving Amount null, and the
        ' apostrophe in O'Brien needs no escaping.
        Exec("INSERT INTO " & t & " (ID, Small, Name, Day, RowID, Flag, Amount) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
             2, CShort(0), "O'Brien", New DateTime(2024, 3, 1, 8, 30, 0), g, False, Nothing)
        Dim dt = Table("SELECT * FROM " & t & " ORDER BY ID"), r = dt.Rows(0), r2 = dt.Rows(1)
        ' SELECT * returns the columns in their declared order.
        Assert.Equal("ID Small Big Amount Price Ratio Flag Name Memo Day RowID", String.Join(" ", dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        ' The CLR types must match exactly: Integer, Short, Long, Decimal for both decimal and
        ' money, Double for float, Boolean for bit.
        Assert.Equal({1, CShort(-1), 5000000000L, 12.34D, 9.5D, 0.25, True, "Ann"}, r.ItemArray.Take(8))
        Assert.Equal(5000, CStr(r("Memo")).Length)
        Assert.Equal(New DateTime(2024, 2, 29), r("Day"))
        Assert.Equal(g, CType(r("RowID"), Guid))
        Assert.Equal({2, CShort(0), "O'Brien", New DateTime(2024, 3, 1, 8, 30, 0), g, False}, {r2("ID"), r2("Small"), r2("Name"), r2("Day"), r2("RowID"), r2("Flag")})
        Assert.True(IsDBNull(r2("Amount")))
    End Sub

    <Fact>
    Public Sub TSqlIsTranslated()
        Dim t = NewTable(), g = Guid.NewGuid()
        For i = 1 To 3
            Exec("INSERT INTO " & t & " (ID, Name, Memo, Day, RowID) VALUES (@p0, @p1, @p2, @p3, @p4)", i, "N" & i, If(i = 2, Nothing, "b"), New DateTime(2024, 1, i), If(i = 3, g, Guid.NewGuid()))
        Next
        ' TOP 2 after ORDER BY ID DESC keeps IDs 3 and 2.
        Assert.Equal({3, 2}, Table("SELECT TOP 2 ID FROM " & t & " ORDER BY ID DESC").Rows.Cast(Of DataRow).Select(Function(x) CInt(x(0))))
        ' This exercises + concatenation, ISNULL and DATEADD. An upper-case braced GUID must match
        ' the stored one, and 'n2' must match 'N2', so comparison is case-insensitive.
        Dim rows = Table("SELECT Name + ' |. ' + ISNULL(Memo, '') AS Label, DATEADD(day, 7, Day) AS NextWeek FROM " & t &
                         " WHERE RowID = '{" & g.ToString().ToUpper() & "}' OR Name = 'n2' ORDER BY ID").Rows
        ' Row 2 was inserted with a null Memo, so ISNULL supplies ''.
        Assert.Equal("N2 |. ", rows(0)("Label"))
        Assert.Equal("N3 |. b", rows(1)("Label"))
        ' Row 3's Day is 2024-01-03; plus 7 days gives 2024-01-10.
        Assert.Equal(New DateTime(2024, 1, 10), rows(1)("NextWeek"))
        ' two statements in one batch, without a separating semicolon
        Using cn As New SqlConnection(ConnStr()), cmd As New SqlCommand("UPDATE " & t & " SET Small = -1 WHERE ID > 1" & vbCrLf & "SELECT COUNT(*) FROM " & t & " WHERE Small = -1", cn)
            ' The UPDATE touches IDs 2 and 3 and yields no result set, so the reader's first
            ' result is the count, 2.
            cn.Open()
            Using dr = cmd.ExecuteReader()
                Assert.True(dr.Read())
                Assert.Equal(2, dr(0))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ErrorsTransactionsAndCommandBuilder()
        Assert.Throws(Of SqlException)(Sub() Table("SELECT * FROM NoSuchTable"))
        Assert.Throws(Of SqlException)(Sub()
                                           ' A wrong password must fail at Open with SqlException.
                                           Using bad As New SqlConnection(ConnStr().Replace("Password=bqsa", "Password=wrong"))
                                               bad.Open()
                                           End Using
                                       End Sub)
        Dim t = NewTable()
        Using cn As New SqlConnection(ConnStr())
            cn.Open()
            Dim tx = cn.BeginTransaction()
            Assert.Equal(1, New SqlCommand("INSERT INTO " & t & " (ID) VALUES (1)", cn, tx).ExecuteNonQuery())
            ' After the rollback the table is empty, which the Fill below confirms with 0 rows.
            tx.Rollback()
            ' SqlCommandBuilder (behind OleDbCommandBuilder) needs the base table and key of a query
            Dim da As New SqlDataAdapter("SELECT ID, Name FROM " & t, cn), cb As New SqlCommandBuilder(da), dt As New DataTable
            ' The builder derives INSERT and UPDATE commands from the SELECT and its primary key
            ' ID.
            da.Fill(dt)
            Assert.Equal(0, dt.Rows.Count)
            dt.Rows.Add(5, "Five")
            ' This first Update sends the added row as an INSERT.
            da.Update(dt)
            dt.Rows(0)("Name") = "Fifth"
            ' After an edit, the same adapter sends one UPDATE, and its result is read back
            ' through Scalar below.
            Assert.Equal(1, da.Update(dt))
        End Using
        Assert.Equal("Fifth", Scalar("SELECT Name FROM " & t & " WHERE ID = 5"))
    End Sub
End Class

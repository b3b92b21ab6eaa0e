Imports System.Collections.Generic
Imports System.Data
Imports System.Reflection
Imports Xunit

' WebSuite's start (the login page, over HTTP) and the rules of the shared data helpers that the pages rest on.
' The helpers are called in WebSuite.dll itself, on its own OleDbConnection (the OLE DB stand-in compiled into it).
Public Class WebSuiteTests

    Private Shared ReadOnly Suite As Assembly = Assembly.LoadFrom(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(WebSuiteTests).Assembly.Location), "..", "..", "002_WebSuite", "src", "bin", "WebSuite.dll"))

    Private Shared Function Helper(name As String, ParamArray args() As Object) As Object
        For Each moduleName In {"WebSuite.mdlGDataAccess", "WebSuite.mdlGProc"}
            Dim m = Suite.GetType(moduleName).GetMethod(name)
            If m IsNot Nothing Then
                Try
                    Return m.Invoke(Nothing, args)
                Catch ex As TargetInvocationException
                    Throw ex.InnerException
                End Try
            End If
        Next
        Throw New MissingMethodException(name)
    End Function

    Private Shared Function OpenConnection() As Object
        Dim cn As Object = Activator.CreateInstance(Suite.GetType("System.Data.OleDb.OleDbConnection"), "Provider=SQLOLEDB;" & ConnStr())
        cn.Open()
        Return cn
    End Function

    Private Shared Function NewUser(password As String) As String
        Dim id = Unique("WS")
        Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, EmpPassword, IsWebUser, Status) VALUES (@p0, 'Test', 'User', @p1, -1, 'Active')", id, password)
        Return id
    End Function

    Private Shared Function LogIn(b As Browser, userID As String, password As String) As String
        b.Get("/WebSuite/")
        Return b.PostBack(New Dictionary(Of String, String) From {{"txtUserID", userID}, {"txtPassword", password}}, "btnLogin")
    End Function

    <Fact>
    Public Sub LoginLinksToThePagesWhichThenOpen()
        Dim id = NewUser("Pa55'word")
        Dim b As New Browser
        Dim html = LogIn(b, id.ToLower(), "Pa55'word")
        Assert.Contains("Logged in as " & id & ".", html)
        For Each page In {"PurchaseOrder/PurchaseOrder.aspx", "AllocateHrsUnits/Project_AllocateHrsUnits.aspx", "Security/CopyTo.aspx"}
            Assert.Contains("href=""" & page & """", html)
        Next
        ' The session holds what the pages read: they open instead of answering with the expired-session or
        ' no-permission message.
        For Each page In {"PurchaseOrder/PurchaseOrder.aspx", "AllocateHrsUnits/Project_AllocateHrsUnits.aspx"}
            b.Get("/WebSuite/" & page)
            Assert.Equal(200, b.Status)
            Assert.DoesNotContain("session has expired", b.Html)
            Assert.DoesNotContain("do not have permission", b.Html)
            Assert.Contains("<form", b.Html)
        Next
    End Sub

    <Fact>
    Public Sub WrongPasswordAndUnknownUserStayOnTheLoginPage()
        Dim id = NewUser("right")
        For Each attempt In {({id, "Right"}), ({Unique("NOBODY"), "right"}), ({id, ""})}
            Dim b As New Browser
            Dim html = LogIn(b, attempt(0), attempt(1))
            Assert.Contains("Invalid User ID or Password.", html)
            Assert.Contains("name=""txtPassword""", html)
            Assert.DoesNotContain("PurchaseOrder/PurchaseOrder.aspx", html)
            b.Get("/WebSuite/PurchaseOrder/PurchaseOrder.aspx")
            Assert.Contains("session has expired", b.Html)
        Next
    End Sub

    ' With security on, a screen opens only when the read flag of its security row allows it; SUPERVISOR passes.
    <Fact>
    Public Sub SecurityRowDecidesWhichScreensOpen()
        Dim id = NewUser("pw")
        Exec("INSERT INTO SecurityTable (ModuleID, EmployeeID, Settings) VALUES (44, @p0, '|0|1|1|1|'), (54, @p0, '|1|0|')", id)
        Exec("UPDATE Miscellaneous SET SecurityOn = -1")
        Try
            Dim b As New Browser
            LogIn(b, id, "pw")
            b.Get("/WebSuite/PurchaseOrder/PurchaseOrder.aspx")
            Assert.Contains("do not have permission", b.Html)
            b.Get("/WebSuite/AllocateHrsUnits/Project_AllocateHrsUnits.aspx")
            Assert.DoesNotContain("do not have permission", b.Html)
        Finally
            Exec("UPDATE Miscellaneous SET SecurityOn = 0")
        End Try
    End Sub

    ' gf_ExecuteQueryScalar never gives Nothing or DBNull: "" for no row and NULL, GUIDs as text without braces,
    ' flags as "-1"/"0", and with "Double" a number (0 for NULL).
    <Fact>
    Public Sub ScalarGivesTextForEveryValue()
        Dim id = NewUser("x")
        Dim currency = Guid.NewGuid()
        Exec("UPDATE Employee SET IsSub = -1, CurrencyID = @p1 WHERE EmployeeID = @p0", id, currency)
        Dim cn = OpenConnection()
        Try
            Dim where = " FROM Employee WHERE EmployeeID = '" & id & "'"
            Assert.Equal("", Helper("gf_ExecuteQueryScalar", "SELECT EmpEmail" & where, cn, "String"))
            Assert.Equal("", Helper("gf_ExecuteQueryScalar", "SELECT EmpEmail FROM Employee WHERE EmployeeID = 'NO SUCH ID'", cn, "String"))
            Assert.Equal(currency.ToString(), Helper("gf_ExecuteQueryScalar", "SELECT CurrencyID" & where, cn, "String"))
            Assert.Equal("-1", Helper("gf_ExecuteQueryScalar", "SELECT IsSub" & where, cn, "String"))
            Assert.Equal("1", Helper("gf_ExecuteQueryScalar", "SELECT COUNT(*)" & where, cn, "String"))
            Assert.Equal(0.0R, Helper("gf_ExecuteQueryScalar", "SELECT StandardHours" & where, cn, "Double"))
        Finally
            cn.Close()
        End Try
    End Sub

    ' gf_GetDataTable: a 0-based page of the rows, or all rows up to the cap (no cap at 0); gf_GetDataTable2: a
    ' stand-alone table that a page can add to a DataSet of its own.
    <Fact>
    Public Sub DataTablesPageCapAndStandAlone()
        Dim prefix = Unique("PG")
        For i = 1 To 5
            Exec("INSERT INTO Employee (EmployeeID) VALUES (@p0)", prefix & i)
        Next
        Dim sql = "SELECT EmployeeID FROM Employee WHERE EmployeeID LIKE '" & prefix & "%' ORDER BY EmployeeID"
        Dim cn = OpenConnection()
        Try
            Dim page As DataTable = Helper("gf_GetDataTable", cn, sql, 1, 2, 1000, False)
            Assert.Equal({prefix & 3, prefix & 4}, {page.Rows(0)(0), page.Rows(1)(0)})
            Assert.Equal(2, page.Rows.Count)
            Assert.Equal(3, CType(Helper("gf_GetDataTable", cn, sql, 0, 10, 3, True), DataTable).Rows.Count)
            Assert.Equal(5, CType(Helper("gf_GetDataTable", cn, sql, 0, 10, 0, True), DataTable).Rows.Count)
            Dim ds As New DataSet
            ds.Tables.Add(CType(Helper("gf_GetDataTable2", cn, sql, True), DataTable))
            ds.Tables.Add(CType(Helper("gf_GetDataTable2", cn, sql, True), DataTable))
            Assert.Equal({"Table1", "Table2"}, {ds.Tables(0).TableName, ds.Tables(1).TableName})
        Finally
            cn.Close()
        End Try
    End Sub

    ' A reader left open does not hold the connection (the AJAX handler and the PO page run scalars inside reader
    ' loops), and closing it twice or closing Nothing is harmless.
    <Fact>
    Public Sub ReaderLeavesTheConnectionFree()
        Dim id = NewUser("x")
        Dim cn = OpenConnection()
        Try
            Dim reader As IDataReader = Helper("gf_ExecuteReader", "SELECT EmployeeID FROM Employee WHERE EmployeeID = '" & id & "'", cn)
            Assert.True(reader.Read())
            Assert.Equal(id, Helper("gf_ExecuteQueryScalar", "SELECT EmployeeID FROM Employee WHERE EmployeeID = '" & reader(0) & "'", cn, "String"))
            Assert.Equal(1, Helper("gf_ExecuteQuery", cn, "UPDATE Employee SET EmpTitle = 'T' WHERE EmployeeID = '" & id & "'"))
            Helper("gp_CloseReader", reader)
            Helper("gp_CloseReader", reader)
            Helper("gp_CloseReader", New Object() {Nothing})
        Finally
            cn.Close()
        End Try
    End Sub

    ' Settings: a per-user value is kept under the upper-cased user ID apart from the global one, an absent key
    ' gives the default, and writing again replaces the value.
    <Fact>
    Public Sub SettingsPerUserAndGlobal()
        Dim key = Unique("KEY")
        Dim cn = OpenConnection()
        Try
            Assert.Equal("dflt", Helper("gf_GetSettings", cn, key, "dflt", True, "someone"))
            Helper("gf_WriteSettings", cn, key, "1", True, "someone")
            Helper("gf_WriteSettings", cn, key, "2", True, "Someone")
            Assert.Equal("2", Helper("gf_GetSettings", cn, key, "dflt", True, "SOMEONE"))
            Assert.Equal("dflt", Helper("gf_GetSettings", cn, key, "dflt", False, ""))
            Assert.Equal("2", Scalar("SELECT SettingValue FROM Settings WHERE SettingID = @p0 AND UserID = 'SOMEONE'", key))
        Finally
            cn.Close()
        End Try
    End Sub

End Class

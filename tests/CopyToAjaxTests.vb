Imports System.Collections.Generic
Imports Xunit

' The CopyTo page, the AJAX handler BRINOMEXAjax.ashx and the lookup tables of AJAXEngine.GetDataTables, over HTTP
' after logging in. The lookup tables the handler keeps in Session are read back through GetItems.ashx.
Public Class CopyToAjaxTests

    Private Shared Function NewUser(id As String) As String
        Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, EmpPassword, IsWebUser, Status) VALUES (@p0, 'Test', 'User', 'pw', -1, 'Active')", id)
        Return id
    End Function

    Private Shared Function LogIn(id As String) As Browser
        Dim b As New Browser
        b.Get("/WebSuite/")
        b.PostBack(New Dictionary(Of String, String) From {{"txtUserID", id}, {"txtPassword", "pw"}}, "btnLogin")
        Assert.Contains("Logged in as " & id, b.Html)
        Return b
    End Function

    ' One handler request; the item is sent as both activity and expense.
    Private Shared Function Ajax(b As Browser, operation As String, sender As String, emp As String, proj As String, item As String, Optional more As String = "") As String()
        Dim q = "operation=" & operation & "&senderid=" & sender & "&employeeid=" & Uri.EscapeDataString(emp) & "&projectid=" & Uri.EscapeDataString(proj) &
            "&activityid=" & Uri.EscapeDataString(item) & "&expenseid=" & Uri.EscapeDataString(item) & "&filteron=false&viewby=undefined" & more
        Dim text = b.Get("/WebSuite/BRINOMEXAjax.ashx?" & q)
        Assert.Equal(200, b.Status)
        Return If(text = "", New String() {}, Split(text, " |. "))
    End Function

    ' The rows of a Session lookup table whose first field begins with the prefix (the page in b stays).
    Private Shared Function Rows(b As Browser, key As String, prefix As String) As String()
        Dim text = New Browser With {.Cookies = b.Cookies}.Get("/WebSuite/GetItems.ashx?key=" & key & "&text=" & Uri.EscapeDataString(prefix) & "&start=1&field=0")
        Return text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Shared Function Settings(id As String) As Dictionary(Of Integer, String)
        Dim d As New Dictionary(Of Integer, String)
        For Each r As Data.DataRow In Table("SELECT ModuleID, Settings FROM SecurityTable WHERE EmployeeID = @p0", id).Rows
            d(CInt(r(0))) = CStr(r(1))
        Next
        Return d
    End Function

    ' Module 0 keeps the target's first segment, the others take the source's settings, modules only the target has
    ' stay, and the source's EmpNSS is copied.
    <Fact>
    Public Sub CopyToCopiesSecurityAndNSS()
        Dim p = Unique("CT"), src = p & "S", tgt = p & "T"
        Dim user = NewUser(p & "U")
        Exec("INSERT INTO Employee (EmployeeID, EmpNSS) VALUES (@p0, '123-45'), (@p1, '999')", src, tgt)
        Exec("INSERT INTO SecurityTable (ModuleID, EmployeeID, Settings) VALUES (0, @p0, 'A|1|1'), (8, @p0, '|1|0|'), (10, @p0, '|1|'), " &
             "(0, @p1, 'B|0|0'), (8, @p1, '|0|0|'), (44, @p1, '|0|')", src, tgt)
        Dim b = LogIn(user)
        b.Get("/WebSuite/Security/CopyTo.aspx")
        Assert.Contains(src & " |. ", String.Join(vbLf, Rows(b, "EmpCloneData", p)))
        b.PostBack(New Dictionary(Of String, String) From {{"txtCopyFrom", src}, {"txtCopyTo", tgt}}, Nothing, "lnkSave")
        Assert.Equal(200, b.Status)
        Dim s = Settings(tgt)
        Assert.Equal({"B|1|1", "|1|0|", "|1|", "|0|"}, {s(0), s(8), s(10), s(44)})
        Assert.Equal("123-45", Scalar("SELECT EmpNSS FROM Employee WHERE EmployeeID = @p0", tgt))
    End Sub

    ' The checks: no session, the same user on both sides, an empty target; nothing is written.
    <Fact>
    Public Sub CopyToRefusesWithoutSessionSameUserOrEmptyTarget()
        Dim p = Unique("CT"), src = p & "S"
        Dim user = NewUser(p & "U")
        Exec("INSERT INTO Employee (EmployeeID) VALUES (@p0)", src)
        Exec("INSERT INTO SecurityTable (ModuleID, EmployeeID, Settings) VALUES (8, @p0, '|1|')", src)
        Assert.Contains("session has expired", New Browser().Get("/WebSuite/Security/CopyTo.aspx"))
        Dim b = LogIn(user)
        b.Get("/WebSuite/Security/CopyTo.aspx")
        b.PostBack(New Dictionary(Of String, String) From {{"txtCopyFrom", src}, {"txtCopyTo", src}, {"cmbSave.x", "1"}, {"cmbSave.y", "1"}})
        Assert.Contains("Security cannot be copied to itself.", b.Html)
        b.PostBack(New Dictionary(Of String, String) From {{"txtCopyFrom", src}, {"txtCopyTo", " "}}, Nothing, "lnkSave")
        Assert.Contains("Please provide valid Employee ID.", b.Html)
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM SecurityTable WHERE EmployeeID LIKE @p0", p & "%"))
    End Sub

End Class

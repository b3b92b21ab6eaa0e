' Purchase Order page (PurchaseOrder/PurchaseOrder.aspx): each job driven over HTTP as a browser does it, checked
' in the rows written or the page shown.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

Public Class PurchaseOrderTests
    Private Const PageUrl As String = "/WebSuite/PurchaseOrder/PurchaseOrder.aspx"

    ''' <summary>The rows one test works on: a vendor, a client with a contact, two projects (one with service and
    ''' expense fee schedules), two activities, an expense and a payment term, all named for this test.</summary>
    Private Class Data
        Public Vendor, Client, Contact, Project, PlainProject, Activity, OtherActivity, Expense, Term As String
        Public TermID As Guid = Guid.NewGuid()
    End Class

    Private Shared Function Seed() As Data
        Dim d As New Data
        d.Vendor = Unique("V") : d.Client = Unique("C") : d.Contact = Unique("CC") : d.Project = Unique("P")
        d.PlainProject = Unique("PP") : d.Activity = Unique("A") : d.OtherActivity = Unique("AO") : d.Expense = Unique("E")
        d.Term = Unique("Net30 ")
        Dim fs = Unique("FS"), fse = Unique("FSE")
        Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, IsSub, Status, SubmitTo) VALUES (@p0, 'Val', 'Vendor', -1, 'Active', 'ADMIN')", d.Vendor)
        Exec("INSERT INTO Client (ClientID, ClientCompany, Status, EmployeeID, ClientStreet, ClientCity, ClientState, ClientZip) VALUES (@p0, 'Client Co', 'Active', 'ADMIN', '1 Main St', 'Springfield', 'IL', '62701')", d.Client)
        Exec("INSERT INTO ClientContact (CliConID, CliConCompany, ClientID, CliConStreet, CliConCity) VALUES (@p0, 'Contact Co', @p1, '9 Side Rd', 'Shelbyville')", d.Contact, d.Client)
        Exec("INSERT INTO FeeSchedule (FSID, Status) VALUES (@p0, 'Active')", fs)
        Exec("INSERT INTO FeeScheduleExp (FSExpID, Status) VALUES (@p0, 'Active')", fse)
        Exec("INSERT INTO Project (ProjectID, ProjectName, ClientID, ProjectStatus, ProjectStreet, ProjectCity, FSID, FSExpID) VALUES (@p0, 'Bridge', @p1, 'Active', '5 Site Way', 'Capital City', @p2, @p3)", d.Project, d.Client, fs, fse)
        Exec("INSERT INTO Project (ProjectID, ProjectName, ClientID, ProjectStatus) VALUES (@p0, 'Road', @p1, 'Active')", d.PlainProject, d.Client)
        Exec("INSERT INTO Activity (ActivityID, ActivityDescription, AC_CostRate, AC_BillRate, AC_Memo) VALUES (@p0, 'Design', 40, 80, 'activity memo')", d.Activity)
        Exec("INSERT INTO Activity (ActivityID, ActivityDescription, AC_CostRate, AC_BillRate) VALUES (@p0, 'Survey', 25, 50)", d.OtherActivity)
        Exec("INSERT INTO Expense (ExpID, ExpDescription, ExpCost, ExpMarkup, Exp_Memo) VALUES (@p0, 'Cement', 7, 0, 'expense memo')", d.Expense)
        Exec("INSERT INTO FeeScheduleDetail (FSID, ActivityID, EmployeeID, FSBillRate, FSCostRate, FSMemo, PriorityNumber) VALUES (@p0, @p1, @p2, 90, 55, 'fee memo', 1)", fs, d.Activity, d.Vendor)
        Exec("INSERT INTO FeeScheduleDetailExp (FSExpID, ExpID, EmployeeID, ExpCost, Amount) VALUES (@p0, @p1, @p2, 9, 11)", fse, d.Expense, d.Vendor)
        Exec("INSERT INTO TermsTable (TermID, Name, GraceDays) VALUES (@p0, @p1, 30)", d.TermID, d.Term)
        Return d
    End Function

    Private Shared Function F(ParamArray kv() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i As Integer = 0 To kv.Length - 1 Step 2
            d(kv(i)) = kv(i + 1)
        Next
        Return d
    End Function

    ''' <summary>A browser logged in as the given user, or as a new user (all rights while security is off).</summary>
    Private Shared Function LoginPO(Optional user As String = Nothing) As Browser
        If user Is Nothing Then
            user = Unique("U")
            Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, EmpPassword, IsWebUser, Status) VALUES (@p0, 'Test', 'User', 'pw', -1, 'Active')", user)
        End If
        Dim b As New Browser
        b.Get("/WebSuite/")
        b.PostBack(F("txtUserID", user, "txtPassword", "pw"), "btnLogin")
        Return b
    End Function

    ''' <summary>A logged-in browser on a new Purchase Order page.</summary>
    Private Shared Function Open(Optional user As String = Nothing) As Browser
        Dim b = LoginPO(user)
        b.Get(PageUrl)
        Assert.Equal(200, b.Status)
        Return b
    End Function

    Private Shared Function Value(b As Browser, id As String) As String
        Dim m = Regex.Match(b.Html, "<input\b[^>]*\bid=""" & id & """[^>]*>", RegexOptions.IgnoreCase)
        Return If(m.Success, Browser.Attr(m.Value, "value"), Nothing)
    End Function

    Private Shared Function TextArea(b As Browser, id As String) As String
        Dim m = Regex.Match(b.Html, "<textarea\b[^>]*\bid=""" & id & """[^>]*>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Return Net.WebUtility.HtmlDecode(m.Groups(1).Value).Trim()
    End Function

    ''' <summary>The name of a control inside a grid row, e.g. the pencil of the line whose cells hold text.</summary>
    Private Shared Function RowButton(b As Browser, rowText As String, button As String) As String
        For Each row As Match In Regex.Matches(b.Html, "<tr\b.*?</tr>", RegexOptions.Singleline)
            If row.Value.Contains(rowText) Then
                Dim m = Regex.Match(row.Value, "name=""([^""]*\$" & button & ")""")
                If m.Success Then Return m.Groups(1).Value
            End If
        Next
        Throw New Exception("no row with " & rowText)
    End Function

    Private Shared Function Click(b As Browser, imageButton As String, Optional changes As Dictionary(Of String, String) = Nothing) As String
        Dim c = If(changes, New Dictionary(Of String, String))
        c(imageButton & ".x") = "1" : c(imageButton & ".y") = "1"
        Return b.PostBack(c)
    End Function

    ''' <summary>Vendor, ship-to client and a line's project and service item typed one after another (each box
    ''' posts back), as on the page.</summary>
    Private Shared Sub EnterPO(b As Browser, d As Data, Optional project As String = Nothing, Optional item As String = Nothing, Optional service As Boolean = True)
        b.PostBack(F("TxtAjxVendor", d.Vendor), eventTarget:="TxtAjxVendor")
        b.PostBack(F("txtShipToAjx", d.Client), eventTarget:="txtShipToAjx")
        EnterLine(b, If(project, d.Project), If(item, d.Activity), service)
    End Sub

    Private Shared Sub EnterLine(b As Browser, project As String, item As String, service As Boolean, Optional units As String = "3")
        b.PostBack(F("txtProjectIDajxForPoDet", project), eventTarget:="txtProjectIDajxForPoDet")
        Dim c = F("txtItemIDajxForPoDet", item, "txtUnits", units)
        If service Then c("chkdServiceOrExp") = "on"
        b.PostBack(c, eventTarget:="txtItemIDajxForPoDet")
    End Sub

    ''' <summary>A new PO with one line (rates from the fee schedule), saved; returns its number.</summary>
    Private Shared Function CreatePO(b As Browser, d As Data) As String
        EnterPO(b, d)
        Dim number = Value(b, "TxtPONOAjx")
        b.PostBack(F("TxtDescription", "first line"), eventTarget:="LnkSave")
        Return number
    End Function

    Private Shared Function POID(number As String) As Guid
        Return CType(Scalar("SELECT POID FROM PurchaseOrder WHERE PONumber = @p0", number), Guid)
    End Function

    Private Shared Function Lines(number As String) As DataTable
        Return Table("SELECT d.* FROM PurchaseOrderDetail d JOIN PurchaseOrder p ON p.POID = d.POID WHERE p.PONumber = @p0 ORDER BY d.CreatedOn", number)
    End Function

    ''' <summary>Opens a stored PO as the number type-ahead does: the picked row's POID goes into HiddenFieldPOID.</summary>
    Private Shared Sub OpenPO(b As Browser, number As String)
        If Value(b, "TxtBxAjxListPON") Is Nothing Then b.PostBack(New Dictionary(Of String, String), eventTarget:="LnkBtnViewPO")
        b.PostBack(F("HiddenFieldPOID", POID(number).ToString(), "TxtBxAjxListPON", number), eventTarget:="TxtBxAjxListPON")
        Assert.Equal(number, Value(b, "TxtBxAjxListPON"))
    End Sub
End Class

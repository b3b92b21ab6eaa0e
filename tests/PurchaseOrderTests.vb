' Purchase Order page (PurchaseOrder/PurchaseOrder.aspx): each job driven over HTTP as a browser does it, checked
' in the rows written or the page shown.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

Public Class PurchaseOrderTests
    ''' <summary>
    ''' Used both to open a new form and, with ?FromSubmit=true, to come back after the Submit form.
    ''' </summary>
    Private Const PageUrl As String = "/WebSuite/PurchaseOrder/PurchaseOrder.aspx"

    ''' <summary>The rows one test works on: a vendor, a client with a contact, two projects (one with service and
    ''' expense fee schedules), two activities, an expense and a payment term, all named for this test.</summary>
    Friend Class Data
        ''' <summary>
        ''' IDs of the rows Seed inserts. TermID is a Guid because TermsTable is written with one
        ''' and cmbPaymenterm posts it as text.
        ''' </summary>
        Public Vendor, Client, Contact, Project, PlainProject, Activity, OtherActivity, Expense As String
        Public TermID As Guid = Guid.NewGuid()
    End Class

    Friend Shared Function Seed() As Data
        Dim d As New Data
        d.Vendor = Unique("V") : d.Client = Unique("C") : d.Contact = Unique("CC") : d.Project = Unique("P")
        d.PlainProject = Unique("PP") : d.Activity = Unique("A") : d.OtherActivity = Unique("AO") : d.Expense = Unique("E")
        Dim fs = Unique("FS"), fse = Unique("FSE")
        ' The vendor is an Employee row with IsSub -1. FilterWindowSavesTheFilterTheOpenerApplies
        ' inserts its second vendor the same way so it shows in the vendor list.
        Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, IsSub, Status, SubmitTo) VALUES (@p0, 'Val', 'Vendor', -1, 'Active', 'ADMIN')", d.Vendor)
        ' These four address columns joined give "1 Main St Springfield IL 62701", which
        ' SaveWritesThePOAndItsFirstLine expects as the ship-to address.
        Exec("INSERT INTO Client (ClientID, ClientCompany, Status, EmployeeID, ClientStreet, ClientCity, ClientState, ClientZip) VALUES (@p0, 'Client Co', 'Active', 'ADMIN', '1 Main St', 'Springfield', 'IL', '62701')", d.Client)
        ' Company, street and city give "Contact Co 9 Side Rd Shelbyville" when the contact is
        ' chosen as ship-to.
        Exec("INSERT INTO ClientContact (CliConID, CliConCompany, ClientID, CliConStreet, CliConCity) VALUES (@p0, 'Contact Co', @p1, '9 Side Rd', 'Shelbyville')", d.Contact, d.Client)
        Exec("INSERT INTO FeeSchedule (FSID, Status) VALUES (@p0, 'Active')", fs)
        Exec("INSERT INTO FeeScheduleExp (FSExpID, Status) VALUES (@p0, 'Active')", fse)
        ' Only this project has street, city and both fee schedules. PlainProject below has none,
        ' so lines on it fall back to the item's own rate.
        Exec("INSERT INTO Project (ProjectID, ProjectName, ClientID, ProjectStatus, ProjectStreet, ProjectCity, FSID, FSExpID) VALUES (@p0, 'Bridge', @p1, 'Active', '5 Site Way', 'Capital City', @p2, @p3)", d.Project, d.Client, fs, fse)
        Exec("INSERT INTO Project (ProjectID, ProjectName, ClientID, ProjectStatus) VALUES (@p0, 'Road', @p1, 'Active')", d.PlainProject, d.Client)
        Exec("INSERT INTO Activity (ActivityID, ActivityDescription, AC_CostRate, AC_BillRate, AC_Memo) VALUES (@p0, 'Design', 40, 80, 'activity memo')", d.Activity)
        Exec("INSERT INTO Activity (ActivityID, ActivityDescription, AC_CostRate, AC_BillRate) VALUES (@p0, 'Survey', 25, 50)", d.OtherActivity)
        Exec("INSERT INTO Expense (ExpID, ExpDescription, ExpCost, ExpMarkup, Exp_Memo) VALUES (@p0, 'Cement', 7, 0, 'expense memo')", d.Expense)
        ' For Design bought from this vendor on Project, FSCostRate 55 is the line rate, not
        ' FSBillRate 90. For example, CreatePO's 3 units give 3 × 55 = 165.
        Exec("INSERT INTO FeeScheduleDetail (FSID, ActivityID, EmployeeID, FSBillRate, FSCostRate, FSMemo, PriorityNumber) VALUES (@p0, @p1, @p2, 90, 55, 'fee memo', 1)", fs, d.Activity, d.Vendor)
        ' ExpCost 9 becomes the rate of a Cement line on Project for this vendor. On PlainProject
        ' the expense's own ExpCost 7 applies.
        Exec("INSERT INTO FeeScheduleDetailExp (FSExpID, ExpID, EmployeeID, ExpCost, Amount) VALUES (@p0, @p1, @p2, 9, 11)", fse, d.Expense, d.Vendor)
        Exec("INSERT INTO TermsTable (TermID, Name, GraceDays) VALUES (@p0, 'Net 30', 30)", d.TermID)
        Return d
    End Function

    ''' <summary>
    ''' Builds a field set from name, value pairs: F("a", "1", "b", "2") gives a = 1 and b = 2. A
    ''' repeated name keeps its last value, and an odd count throws at kv(i + 1).
    ''' </summary>
    Friend Shared Function F(ParamArray kv() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i As Integer = 0 To kv.Length - 1 Step 2
            d(kv(i)) = kv(i + 1)
        Next
        Return d
    End Function

    ''' <summary>A browser logged in as the given user, or as a new user (all rights while security is off).</summary>
    Private Shared Function LoginPO(Optional user As String = Nothing) As Browser
        ' A given user must already have a row with password "pw", since that password is always
        ' posted.
        If user Is Nothing Then
            user = Unique("U")
            Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, EmpPassword, IsWebUser, Status) VALUES (@p0, 'Test', 'User', 'pw', -1, 'Active')", user)
        End If
        Dim b As New Browser
        ' The login page is fetched first so there is a form on the browser to post back with
        ' btnLogin.
        b.Get("/WebSuite/")
        b.PostBack(F("txtUserID", user, "txtPassword", "pw"), "btnLogin")
        Return b
    End Function

    ''' <summary>A logged-in browser on a new Purchase Order page.</summary>
    Friend Shared Function Open(Optional user As String = Nothing) As Browser
        Dim b = LoginPO(user)
        b.Get(PageUrl)
        ' Each test starts from this page, so a failed login or an error page stops the test here.
        Assert.Equal(200, b.Status)
        Return b
    End Function

    Friend Shared Function Value(b As Browser, id As String) As String
        ' The id must match exactly, with attributes in any order. No such input gives Nothing,
        ' which OpenPO uses to tell whether the number box is shown.
        Dim m = Regex.Match(b.Html, "<input\b[^>]*\bid=""" & id & """[^>]*>", RegexOptions.IgnoreCase)
        Return If(m.Success, Browser.Attr(m.Value, "value"), Nothing)
    End Function

    Private Shared Function TextArea(b As Browser, id As String) As String
        Dim m = Regex.Match(b.Html, "<textarea\b[^>]*\bid=""" & id & """[^>]*>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ' The content is decoded and trimmed, so markup spacing does not matter. A missing
        ' textarea gives "".
        Return Net.WebUtility.HtmlDecode(m.Groups(1).Value).Trim()
    End Function

    ''' <summary>The name of a control inside a grid row, e.g. the pencil of the line whose cells hold text.</summary>
    Friend Shared Function RowButton(b As Browser, rowText As String, button As String) As String
        ' Each <tr>...</tr> is taken lazily, and rowText is matched as a substring. The first row
        ' that holds it and a control whose name ends in "$" plus the button wins.
        For Each row As Match In Regex.Matches(b.Html, "<tr\b.*?</tr>", RegexOptions.Singleline)
            If row.Value.Contains(rowText) Then
                Dim m = Regex.Match(row.Value, "name=""([^""]*\$" & button & ")""")
                If m.Success Then Return m.Groups(1).Value
            End If
        Next
        Throw New Exception("no row with " & rowText)
    End Function

    ''' <summary>
    ''' An image button is seen as clicked when its name.x and name.y coordinates are posted. Both
    ''' are set to 1, added to the caller's dictionary when one is given.
    ''' </summary>
    Friend Shared Function Click(b As Browser, imageButton As String, Optional changes As Dictionary(Of String, String) = Nothing) As String
        Dim c = If(changes, New Dictionary(Of String, String))
        c(imageButton & ".x") = "1" : c(imageButton & ".y") = "1"
        Return b.PostBack(c)
    End Function

    ''' <summary>Vendor, ship-to client and a line's project and service item typed one after another (each box
    ''' posts back), as on the page.</summary>
    Private Shared Sub EnterPO(b As Browser, d As Data)
        ' Each box posts back with itself as the event target, as typing in it does. Vendor and
        ' ship-to must come first, since the line panel only appears after both (see
        ' ShipToKindsFillTheAddress).
        b.PostBack(F("TxtAjxVendor", d.Vendor), eventTarget:="TxtAjxVendor")
        b.PostBack(F("txtShipToAjx", d.Client), eventTarget:="txtShipToAjx")
        EnterLine(b, d.Project, d.Activity, True)
    End Sub

    Private Shared Sub EnterLine(b As Browser, project As String, item As String, service As Boolean, Optional units As String = "3")
        ' The project is posted before the item, so the item's postback can take its rate from
        ' that project's fee schedule.
        b.PostBack(F("txtProjectIDajxForPoDet", project), eventTarget:="txtProjectIDajxForPoDet")
        Dim c = F("txtItemIDajxForPoDet", item, "txtUnits", units)
        ' Ticked, the item is a service and is saved with ItemType 1. Left out, it is an expense
        ' with ItemType 0, as AddedLinesTakeFeeScheduleElseDefaultRates checks.
        If service Then c("chkdServiceOrExp") = "on"
        b.PostBack(c, eventTarget:="txtItemIDajxForPoDet")
    End Sub

    ''' <summary>A new PO with one line (rates from the fee schedule), saved; returns its number.</summary>
    Friend Shared Function CreatePO(b As Browser, d As Data) As String
        EnterPO(b, d)
        ' Read before Save: this is the number the form offered, and the page keeps it.
        ' SaveWritesThePOAndItsFirstLine finds the PO by it and the counter then equals it.
        Dim number = Value(b, "TxtPONOAjx")
        b.PostBack(F("TxtDescription", "first line"), eventTarget:="LnkSave")
        Return number
    End Function

    Friend Shared Function POID(number As String) As Guid
        Return CType(Scalar("SELECT POID FROM PurchaseOrder WHERE PONumber = @p0", number), Guid)
    End Function

    Friend Shared Function Lines(number As String) As DataTable
        ' Ordered by CreatedOn, so Rows(0) is the line saved with the PO and the last row is the
        ' newest line.
        Return Table("SELECT d.* FROM PurchaseOrderDetail d JOIN PurchaseOrder p ON p.POID = d.POID WHERE p.PONumber = @p0 ORDER BY d.CreatedOn", number)
    End Function

    ''' <summary>Opens a stored PO as the number type-ahead does: the picked row's POID goes into HiddenFieldPOID.</summary>
    Friend Shared Sub OpenPO(b As Browser, number As String)
        ' The number box exists only in the view-previous mode, so a new form is switched there
        ' first.
        If Value(b, "TxtBxAjxListPON") Is Nothing Then b.PostBack(New Dictionary(Of String, String), eventTarget:="LnkBtnViewPO")
        ' The type-ahead puts the picked row's POID into HiddenFieldPOID beside the number, and
        ' both are posted together.
        b.PostBack(F("HiddenFieldPOID", POID(number).ToString(), "TxtBxAjxListPON", number), eventTarget:="TxtBxAjxListPON")
        Assert.Equal(number, Value(b, "TxtBxAjxListPON"))
    End Sub

    ''' <summary>Posts the page back with a box unticked (the browser then sends no field for it).</summary>
    Friend Shared Sub Untick(b As Browser, box As String, eventTarget As String)
        ' The whole current form is taken, and the box's field is removed, because a browser sends
        ' nothing for an unticked checkbox.
        Dim f = Browser.FormFields(b.Html)
        f.Remove(box)
        f("__EVENTTARGET") = eventTarget : f("__EVENTARGUMENT") = ""
        ' Posted with Post and this complete field set, with the target and an empty argument set
        ' above.
        b.Post(b.Url, f)
    End Sub

    ''' <summary>The type-ahead rows of a session list that match the text (GetItems.ashx, as the page script asks).</summary>
    Friend Shared Function Rows(b As Browser, key As String, text As String, Optional field As Integer = 0) As String()
        ' Sharing the cookies lets the handler read this session's lists. field chooses the column
        ' to match; ViewPreviousThenOpenAChosenPO uses 1 to match POIDTableAjax by PO number.
        Dim body = New Browser With {.Cookies = b.Cookies}.Get("/WebSuite/GetItems.ashx?key=" & key & "&field=" & field & "&text=" & Uri.EscapeDataString(text))
        ' One row per line, with blank lines dropped, so no match gives an empty array.
        Return body.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Friend Shared Function Alerts(b As Browser) As String
        ' Joins every alert('...') text on the page with " | ", and gives "" when there is none.
        Return String.Join(" | ", Regex.Matches(b.Html, "alert\('([^']*)'").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
    End Function

    Friend Shared Sub SetSetting(key As String, value As String, Optional user As String = "")
        ' The delete runs first, so each key and user has at most one row. A value of Nothing only
        ' deletes. The default user "" is the row PO_LASTPONUM is read from.
        Exec("DELETE FROM Settings WHERE SettingID = @p0 AND UserID = @p1", key, user)
        If value IsNot Nothing Then Exec("INSERT INTO Settings (SettingID, UserID, SettingValue) VALUES (@p0, @p1, @p2)", key, user, value)
    End Sub

    ' A new page offers the next free number after PO_LASTPONUM, today's date and Active; New clears an
    ' entered form back to that.
    <Fact>
    Public Sub NewFormOffersTheNextFreeNumber()
        Dim prefix = Unique("N-")
        ' The braces mark the counted part of the number. With 0041 stored and N-0042 already
        ' taken, the next free number offered is N-0043.
        SetSetting("PO_LASTPONUM", prefix & "{0041}")
        Exec("INSERT INTO PurchaseOrder (POID, PONumber, VendorID) VALUES (@p0, @p1, 'X')", Guid.NewGuid(), prefix & "0042")
        Dim d = Seed(), b = Open()
        Assert.Equal(prefix & "0043", Value(b, "TxtPONOAjx"))
        ' The day list of the PO date shows today's day selected.
        Assert.Matches("<option selected=""selected"" value=""" & Today.Day & """", b.Html)
        Assert.Matches("id=""ChkIsActive""[^>]*checked", b.Html)
        Assert.Contains("id=""LnkSave""", b.Html)
        b.PostBack(F("TxtAjxVendor", d.Vendor), eventTarget:="TxtAjxVendor")
        ' New with a typed number clears the vendor and puts the offered number back in place of
        ' the typed one.
        b.PostBack(F("TxtPONOAjx", "typed"), eventTarget:="LnkNewRecord")
        Assert.Equal("", Value(b, "TxtAjxVendor"))
        Assert.Equal(prefix & "0043", Value(b, "TxtPONOAjx"))
    End Sub

    ' Save writes the header and the first line, its rate from the project's fee schedule for this vendor.
    <Fact>
    Public Sub SaveWritesThePOAndItsFirstLine()
        Dim d = Seed(), b = Open()
        Dim number = CreatePO(b, d)
        Dim po = Table("SELECT * FROM PurchaseOrder WHERE PONumber = @p0", number)
        Assert.Equal(1, po.Rows.Count)
        Assert.Equal(d.Vendor, po.Rows(0)("VendorID"))
        Assert.Equal(d.Client, po.Rows(0)("ClientID"))
        ' Trimmed, since only the joined words are compared.
        Assert.Equal("1 Main St Springfield IL 62701", CStr(po.Rows(0)("ShipToAddress")).Trim())
        ' 0 is an active PO, and InactivePOIsSavedAndNotSubmitted sees -1 once Active is unticked.
        Assert.Equal(0, CInt(po.Rows(0)("IsInActive")))
        Assert.Equal(Today, CDate(po.Rows(0)("PODate")))
        Dim line = Lines(number).Rows(0)
        Assert.Equal(d.Activity, line("ItemID"))
        Assert.Equal(1, CInt(line("ItemType")))
        Assert.Equal(d.Client, line("ClientID"))
        Assert.Equal(3.0, CDbl(line("Units")))
        Assert.Equal(55.0, CDbl(line("Rate")))
        Assert.Equal("fee memo", line("PODMemo"))
        ' 3 units × 55 from the fee schedule = $165.00.
        Assert.Contains("Total Amount: $165.00", b.Html)
        Assert.Contains("id=""lnkSubmit""", b.Html)
        ' After Save the counter holds the saved number with its braces kept. For example,
        ' N-{0043} with the braces removed equals N-0043.
        Dim counter = CStr(Scalar("SELECT SettingValue FROM Settings WHERE SettingID = 'PO_LASTPONUM' AND UserID = ''"))
        Assert.Contains("{", counter)
        Assert.Equal(number, counter.Replace("{", "").Replace("}", ""))
    End Sub

    ' Lines added to an opened PO; without a fee-schedule row the rate is the activity's or expense's own.
    <Fact>
    Public Sub AddedLinesTakeFeeScheduleElseDefaultRates()
        Dim d = Seed(), b = Open()
        Dim number = CreatePO(b, d)
        b = Open()
        OpenPO(b, number)
        ' Each entry is project, item, service flag, expected rate and ItemType. OtherActivity on
        ' PlainProject takes AC_CostRate 25, Cement on Project takes the schedule's 9, and Cement
        ' on PlainProject takes ExpCost 7.
        For Each l In {New Object() {d.PlainProject, d.OtherActivity, True, 25.0, 1}, New Object() {d.Project, d.Expense, False, 9.0, 0},
                       New Object() {d.PlainProject, d.Expense, False, 7.0, 0}}
            ' Cancel first, so each line is entered on an empty new line and not over the line
            ' just saved.
            b.PostBack(New Dictionary(Of String, String), eventTarget:="lnkCancel")
            EnterLine(b, CStr(l(0)), CStr(l(1)), CBool(l(2)), "2")
            b.PostBack(New Dictionary(Of String, String), eventTarget:="LnkSave")
            Dim row = Lines(number).Rows(Lines(number).Rows.Count - 1)
            Assert.Equal(l(1), row("ItemID"))
            Assert.Equal(CDbl(l(3)), CDbl(row("Rate")))
            Assert.Equal(CInt(l(4)), CInt(row("ItemType")))
        Next
        Assert.Equal(4, Lines(number).Rows.Count)
        Assert.Equal("expense memo", Lines(number).Rows(3)("PODMemo"))
        ' 165 + 2 × 25 + 2 × 9 + 2 × 7 = 247.
        Assert.Contains("Total Amount: $247.00", b.Html)
    End Sub

    ' The pencil shows a line; Update writes the header and the line; back on the grid, Cancel leaves
    ' the edit for an empty new line.
    <Fact>
    Public Sub LineIsShownUpdatedAndCancelled()
        Dim d = Seed(), b = Open()
        Dim number = CreatePO(b, d)
        Click(b, RowButton(b, d.Activity, "imgEditButton"))
        Assert.Equal(d.Activity, Value(b, "txtItemIDajxForPoDet"))
        ' Units are shown with two decimals, and the amount in currency as 3 × 55.
        Assert.Equal("3.00", Value(b, "txtUnits"))
        Assert.Equal("$165.00", Value(b, "txtAmount"))
        Assert.Contains(">Return</a>", b.Html)
        ' One Update writes both the line fields and the header's memo and payment term.
        b.PostBack(F("txtUnits", "4", "TxtDescription", "changed", "TxtMemmo", "header memo", "cmbPaymenterm", d.TermID.ToString()), eventTarget:="lnkUpdate")
        Assert.Contains("Data updated successfully.", Alerts(b))
        Dim line = Lines(number).Rows(0)
        Assert.Equal(4.0, CDbl(line("Units")))
        Assert.Equal("changed", line("Description"))
        Assert.Equal("header memo", Scalar("SELECT POMemo FROM PurchaseOrder WHERE PONumber = @p0", number))
        Assert.Equal(d.TermID, Scalar("SELECT TermID FROM PurchaseOrder WHERE PONumber = @p0", number))
        ' LnlClose from the line view returns to the grid, then lnkCancel gives an empty line
        ' whose units default to 1.
        b.PostBack(New Dictionary(Of String, String), eventTarget:="LnlClose")
        b.PostBack(New Dictionary(Of String, String), eventTarget:="lnkCancel")
        Assert.Equal("", Value(b, "txtItemIDajxForPoDet"))
        Assert.Equal("1", Value(b, "txtUnits"))
    End Sub

    ' The red icon asks first; Cancel keeps the line, OK deletes it with its receipts.
    <Fact>
    Public Sub DeleteLineAsksThenRemovesItAndItsReceipts()
        Dim d = Seed(), b = Open()
        Dim number = CreatePO(b, d)
        b.PostBack(New Dictionary(Of String, String), eventTarget:="lnkCancel")
        EnterLine(b, d.PlainProject, d.OtherActivity, True)
        b.PostBack(New Dictionary(Of String, String), eventTarget:="LnkSave")
        Dim second = CType(Lines(number).Rows(1)("PODetailID"), Guid)
        ' A receipt is written directly for the second line only, so its delete must warn.
        Exec("INSERT INTO PurchaseOrderReceived (PODetailID) VALUES (@p0)", second)
        Click(b, RowButton(b, d.OtherActivity, "imgDeleteButton"))
        Assert.Contains("has items received against it", b.Html)
        ' Cancel on the warning leaves both lines in place.
        b.PostBack(New Dictionary(Of String, String), "cmdAlertCancel")
        Assert.Equal(2, Lines(number).Rows.Count)
        Click(b, RowButton(b, d.OtherActivity, "imgDeleteButton"))
        ' OK on the panel deletes the line together with its receipt.
        b.PostBack(New Dictionary(Of String, String), "cmdPnlOk")
        Assert.Equal(1, Lines(number).Rows.Count)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM PurchaseOrderReceived WHERE PODetailID = @p0", second)))
        Assert.DoesNotContain(d.OtherActivity, b.Html)
    End Sub

    ' Delete removes the PO with its lines and receipts, then shows another PO or a new form.
    <Fact>
    Public Sub DeletePORemovesItsLinesAndReceipts()
        Dim d = Seed(), b = Open()
        Dim number = CreatePO(b, d)
        Dim id = POID(number)
        ' Every line of the PO gets a receipt, so the PO delete must warn before going on.
        Exec("INSERT INTO PurchaseOrderReceived (PODetailID) SELECT PODetailID FROM PurchaseOrderDetail WHERE POID = @p0", id)
        b.PostBack(New Dictionary(Of String, String), eventTarget:="lnkDelete")
        Assert.Contains("has items received against it", b.Html)
        b.PostBack(New Dictionary(Of String, String), "cmdPnlOk")
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM PurchaseOrder WHERE POID = @p0", id)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM PurchaseOrderDetail WHERE POID = @p0", id)))
        ' No receipt anywhere may point to a missing line. The query covers the whole table, not
        ' only this PO.
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM PurchaseOrderReceived r LEFT JOIN PurchaseOrderDetail d ON d.PODetailID = r.PODetailID WHERE d.PODetailID IS NULL")))
        Assert.NotEqual(number, Value(b, "TxtBxAjxListPON"))
    End Sub

    ' View Previous POs shows a stored PO; a number picked from the type-ahead, or typed, opens that PO.
    <Fact>
    Public Sub ViewPreviousThenOpenAChosenPO()
        Dim d = Seed(), b = Open()
        Dim number = CreatePO(b, d)
        b = Open()
        b.PostBack(New Dictionary(Of String, String), eventTarget:="LnkBtnViewPO")
        Assert.Contains(">Create New PO</a>", b.Html)
        Assert.NotNull(Value(b, "TxtBxAjxListPON"))
        ' A type-ahead row reads "POID |. number | vendor". Upper-casing both sides makes the
        ' GUID's letter case irrelevant.
        Assert.Equal(POID(number).ToString().ToUpper() & " |. " & number & " | " & d.Vendor, Rows(b, "POIDTableAjax", number, 1).Single().ToUpper())
        OpenPO(b, number)
        Assert.Equal(d.Vendor, Value(b, "TxtAjxVendor"))
        Assert.Equal(d.Client, Value(b, "txtShipToAjx"))
        Assert.Contains("Total Amount: $165.00", b.Html)
        Dim other = Unique("T")
        ' Inserted directly with custom ship-to type 3 and no client. It is then opened by typing
        ' the number alone, with no POID in the hidden field.
        Exec("INSERT INTO PurchaseOrder (POID, PONumber, VendorID, ShipToType, PODate) VALUES (@p0, @p1, 'TYPED', 3, @p2)", Guid.NewGuid(), other, Today)
        b.PostBack(F("TxtBxAjxListPON", other), eventTarget:="TxtBxAjxListPON")
        Assert.Equal("TYPED", Value(b, "TxtAjxVendor"))
    End Sub

    ' The previous-PO tab lists every PO, ten a page, sorts on a header, and a row's link opens that PO.
    <Fact>
    Public Sub PreviousPOTabPagesSortsAndOpens()
        ' Ticks keep this run's twelve numbers apart from other rows, all approved so each row
        ' shows 2.png.
        Dim prefix = "ZZZ" & DateTime.UtcNow.Ticks & "-"
        For i As Integer = 1 To 12
            Exec("INSERT INTO PurchaseOrder (POID, PONumber, VendorID, PODate, ApprovalStatus) VALUES (@p0, @p1, 'V', @p2, 2)", Guid.NewGuid(), prefix & i.ToString("00"), Today)
        Next
        Dim b = Open()
        b.PostBack(New Dictionary(Of String, String), eventTarget:="lnkViewPreviousPOTab")
        Assert.Contains("id=""pnlGridPreviousPOs"" style=""display:block;""", b.Html)
        ' One hidden approval field per grid row: ten on the first page out of twelve.
        Assert.Equal(10, Regex.Matches(b.Html, "name=""[^""]*HdnApprovalSatusValue""").Count)
        ' The header link is found by its "PO Number" text, and its postback target is the grid
        ' control's name.
        b.PostBack(New Dictionary(Of String, String), eventTarget:=Regex.Match(b.Html, "__doPostBack\(&#39;(gridPreviousPO[^&]*)&#39;,&#39;&#39;\)"">PO Number").Groups(1).Value)
        ' After the header click, 12 comes before 03 on page one. With twelve numbers in
        ' descending order, page one holds 12 down to 03 and page two starts with 02.
        Assert.Matches(prefix & "12</a>.*" & prefix & "03</a>", b.Html.Replace(vbLf, " "))
        Assert.Equal(10, Regex.Matches(b.Html, "Buttons/2\.png").Count)
        b.PostBack(New Dictionary(Of String, String), eventTarget:=Regex.Match(b.Html, "__doPostBack\(&#39;(gridPreviousPO[^&]*)&#39;,&#39;&#39;\)"">2</a>").Groups(1).Value)
        Assert.Contains(prefix & "02</a>", b.Html)
        Assert.DoesNotContain(prefix & "12</a>", b.Html)
        ' At least two approved rows sit on page two, and other POs may add more.
        Assert.True(Regex.Matches(b.Html, "Buttons/2\.png").Count >= 2)
        ' A row's link sets HiddenFieldPOID and then posts lnkViewGeneralPOTab, and the test does
        ' the same with the POID taken from that link.
        Dim id = Regex.Match(b.Html, "HiddenFieldPOID'\).value='([^']*)';__doPostBack\('lnkViewGeneralPOTab',''\);"">" & prefix & "02<").Groups(1).Value
        b.PostBack(F("HiddenFieldPOID", id), eventTarget:="lnkViewGeneralPOTab")
        Assert.Equal(prefix & "02", Value(b, "TxtBxAjxListPON"))
        Assert.Contains("id=""pnlGridPreviousPOs"" style=""display:none;""", b.Html)
    End Sub

    ' The line grid shows ten lines a page with a pager, and a header click sorts, the next click reverses.
    <Fact>
    Public Sub LineGridPagesAndSorts()
        Dim d = Seed(), b = Open()
        Dim number = CreatePO(b, d)
        For i As Integer = 1 To 11
            ' Eleven more lines make twelve, so the grid shows ten on page one and two on page
            ' two.
            Exec("INSERT INTO PurchaseOrderDetail (PODetailID, POID, ItemID, ItemType, ProjectID, Units, Rate) VALUES (@p0, @p1, @p2, 1, @p3, 1, 1)", Guid.NewGuid(), POID(number), "L" & i.ToString("00"), d.Project)
        Next
        b = Open()
        OpenPO(b, number)
        Assert.Equal(10, Regex.Matches(b.Html, "\$imgEditButton""").Count)
        b.PostBack(New Dictionary(Of String, String), eventTarget:=Regex.Match(b.Html, "__doPostBack\(&#39;(GridPODetail[^&]*)&#39;,&#39;&#39;\)"">2</a>").Groups(1).Value)
        Assert.Equal(2, Regex.Matches(b.Html, "\$imgEditButton""").Count)
        Dim sortLink = Regex.Match(b.Html, "__doPostBack\(&#39;(GridPODetail[^&]*)&#39;,&#39;&#39;\)"">Item ID</a>").Groups(1).Value
        b.PostBack(New Dictionary(Of String, String), eventTarget:=sortLink)
        ' The item cells on the page after each click. The second click's cells, reversed, must
        ' equal the first, so the second click reverses the order.
        Dim first = Regex.Matches(b.Html, "<td>(L\d\d|" & d.Activity & ")</td>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
        b.PostBack(New Dictionary(Of String, String), eventTarget:=sortLink)
        Dim second = Regex.Matches(b.Html, "<td>(L\d\d|" & d.Activity & ")</td>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
        Assert.Equal(2, first.Count)
        second.Reverse()
        Assert.Equal(first, second)
    End Sub

    ' The line panel opens once vendor and ship-to are given; each ship-to kind fills the address from its
    ' record, a client limits the line projects to its own, and a custom address is saved as typed.
    <Fact>
    Public Sub ShipToKindsFillTheAddress()
        Dim d = Seed(), b = Open()
        b.PostBack(F("TxtAjxVendor", d.Vendor), eventTarget:="TxtAjxVendor")
        ' No line boxes are shown until a ship-to is given as well as the vendor.
        Assert.DoesNotContain("id=""txtProjectIDajxForPoDet""", b.Html)
        b.PostBack(F("txtShipToAjx", d.Client), eventTarget:="txtShipToAjx")
        Assert.Contains("id=""txtProjectIDajxForPoDet""", b.Html)
        ' Empty text lists every project of the ship-to client, and only the two seeded for it.
        Dim projects = Rows(b, "cProjectTableAjaxForPoDetails", "")
        Assert.Equal(2, projects.Length)
        Assert.Contains(d.Project & " |. Bridge", projects)
        Assert.Contains(d.PlainProject & " |. Road", projects)
        ' Ship-to kinds: 1 contact, 2 project, 3 custom. SecurityTakesAwayAddUpdateAndDelete
        ' inserts 0 together with a ClientID.
        b.PostBack(F("cmbShipTo", "1"), eventTarget:="cmbShipTo")
        b.PostBack(F("txtShipToAjx", d.Contact), eventTarget:="txtShipToAjx")
        Assert.Equal("Contact Co 9 Side Rd Shelbyville", TextArea(b, "txtShipAddress"))
        b.PostBack(F("cmbShipTo", "2"), eventTarget:="cmbShipTo")
        Assert.Equal(d.Project & " |. Bridge", Rows(b, "cProjectTableAjax", d.Project).Single())
        b.PostBack(F("txtShipToAjx", d.Project), eventTarget:="txtShipToAjx")
        Assert.Equal("5 Site Way Capital City", TextArea(b, "txtShipAddress"))
        b.PostBack(F("cmbShipTo", "3"), eventTarget:="cmbShipTo")
        ' Either attribute order is accepted, since only the disabled state is checked.
        Assert.Matches("<input[^>]*id=""txtShipToAjx""[^>]*disabled|<input[^>]*disabled[^>]*id=""txtShipToAjx""", b.Html)
        EnterLine(b, d.Project, d.Activity, True)
        Dim number = Value(b, "TxtPONOAjx")
        ' A custom address is saved exactly as typed, with no address looked up.
        b.PostBack(F("txtShipAddress", "Dock 4, Harbour Rd"), eventTarget:="LnkSave")
        Dim po = Table("SELECT ShipToType, ShipToAddress FROM PurchaseOrder WHERE PONumber = @p0", number).Rows(0)
        Assert.Equal(3, CInt(po("ShipToType")))
        Assert.Equal("Dock 4, Harbour Rd", po("ShipToAddress"))
    End Sub

    ' With Filters ticked the type-ahead lists hold only the user's saved IDs; unticked, all again.
    <Fact>
    Public Sub FiltersLimitTheLists()
        Dim d = Seed(), other = Seed(), user = Unique("U")
        Exec("INSERT INTO Employee (EmployeeID, EmpPassword, IsWebUser, Status) VALUES (@p0, 'pw', -1, 'Active')", user)
        ' Filter values are quoted IDs, keyed by the upper-cased user ID, the same shape
        ' FilterWindowSavesTheFilterTheOpenerApplies reads back after the filter window saves.
        SetSetting("EMP_FILTERS", "'" & d.Vendor & "'", user.ToUpper())
        SetSetting("ACTIVITY_FILTERS", "'" & d.Activity & "'", user.ToUpper())
        Dim b = Open(user)
        ' Before Filters is ticked, the other seed's vendor is listed.
        Assert.Single(Rows(b, "VendorIDsTableAjax", other.Vendor))
        b.PostBack(F("chkFilters", "on"), eventTarget:="chkFilters")
        Assert.Empty(Rows(b, "VendorIDsTableAjax", other.Vendor))
        Assert.Single(Rows(b, "VendorIDsTableAjax", d.Vendor))
        Assert.Empty(Rows(b, "ActivityExpenseTableAjx", other.Activity))
        Assert.Single(Rows(b, "ActivityExpenseTableAjx", d.Activity))
        ' The page carries flts=True while the filters apply.
        Assert.Contains("flts=True", b.Html)
        Untick(b, "chkFilters", "chkFilters")
        Assert.Single(Rows(b, "VendorIDsTableAjax", other.Vendor))
        Assert.Single(Rows(b, "ActivityExpenseTableAjx", other.Activity))
    End Sub

    ' Unticking Active and updating makes the PO inactive, which then cannot be submitted; a PO with
    ' received items warns on the client first.
    <Fact>
    Public Sub InactivePOIsSavedAndNotSubmitted()
        Dim d = Seed(), b = Open()
        Dim number = CreatePO(b, d)
        Click(b, RowButton(b, d.Activity, "imgEditButton"))
        ' Unticking Active on the update makes IsInActive -1.
        Untick(b, "ChkIsActive", "lnkUpdate")
        Assert.Equal(-1, CInt(Scalar("SELECT IsInActive FROM PurchaseOrder WHERE PONumber = @p0", number)))
        OpenPO(b, number)
        b.PostBack(New Dictionary(Of String, String), eventTarget:="lnkSubmit")
        Assert.Contains("Cannot submit Inactive", Alerts(b))
        Exec("UPDATE PurchaseOrder SET IsInActive = 0 WHERE PONumber = @p0", number)
        ' Active again, but with every line received, so the edit view now carries the client-side
        ' inactive warning script.
        Exec("INSERT INTO PurchaseOrderReceived (PODetailID) SELECT PODetailID FROM PurchaseOrderDetail WHERE POID = @p0", POID(number))
        OpenPO(b, number)
        Click(b, RowButton(b, d.Activity, "imgEditButton"))
        Assert.Contains("MsgInCaseChangedToInactivePO(", b.Html)
        ' HiddenInActivePO 1 stands for the client warning already answered. The box stays ticked,
        ' and only the memo must change.
        b.PostBack(F("HiddenInActivePO", "1", "ChkIsActive", "on", "TxtMemmo", "still active"), eventTarget:="lnkUpdate")
        Assert.Equal("still active", Scalar("SELECT POMemo FROM PurchaseOrder WHERE PONumber = @p0", number))
    End Sub

    ' Return leaves the line view for the grid; Close then leaves the page.
    <Fact>
    Public Sub ReturnThenClose()
        Dim d = Seed(), b = Open()
        CreatePO(b, d)
        Click(b, RowButton(b, d.Activity, "imgEditButton"))
        ' The first LnlClose is Return: the line panel is hidden and the link now reads Close. The
        ' second leaves the page.
        b.PostBack(New Dictionary(Of String, String), eventTarget:="LnlClose")
        Assert.Contains(">Close</a>", b.Html)
        Assert.Contains("id=""PanelEditPOdetail"" style=""display:none;""", b.Html)
        b.PostBack(New Dictionary(Of String, String), eventTarget:="LnlClose")
        Assert.Contains("LogoutNavigator(false)", b.Html)
    End Sub

    ' Save checks: a required field left empty, a number already used, a date on or before the closing date.
    <Fact>
    Public Sub SaveRefusesMissingFieldsDuplicatesAndClosedDates()
        Dim d = Seed(), b = Open()
        b.PostBack(F("TxtAjxVendor", d.Vendor), eventTarget:="TxtAjxVendor")
        b.PostBack(F("txtShipToAjx", d.Client), eventTarget:="txtShipToAjx")
        ' Save with a project but no item is refused, and nothing is written for this vendor.
        b.PostBack(F("txtProjectIDajxForPoDet", d.Project), eventTarget:="LnkSave")
        Assert.Contains("are required fields and cannot be left blank", Alerts(b))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM PurchaseOrder WHERE VendorID = @p0", d.Vendor)))
        Dim taken = Unique("DUP")
        Exec("INSERT INTO PurchaseOrder (POID, PONumber, VendorID) VALUES (@p0, @p1, 'X')", Guid.NewGuid(), taken)
        EnterLine(b, d.Project, d.Activity, True)
        ' A number already used is refused, and its one row stays alone.
        b.PostBack(F("TxtPONOAjx", taken), eventTarget:="LnkSave")
        Assert.Contains("already exists", Alerts(b))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM PurchaseOrder WHERE PONumber = @p0", taken)))
        ' The closing date is today, so today's PO date is on it and must be refused.
        SetSetting("CLOSING_DATE", Today.ToString("yyyy-MM-dd"))
        Try
            b = Open()
        Finally
            ' Removed even if Open fails, so no other test meets a closing date.
            SetSetting("CLOSING_DATE", Nothing)
        End Try
        EnterPO(b, d)
        ' The setting is already deleted, yet Save is still refused. The page checks against the
        ' date it read when it was opened.
        b.PostBack(New Dictionary(Of String, String), eventTarget:="LnkSave")
        Assert.Contains("date cannot be older than the closing date", Alerts(b))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM PurchaseOrder WHERE VendorID = @p0", d.Vendor)))
    End Sub

    ' Rights: with security on, a user without add, update and delete rights gets no Save and no Delete.
    <Fact>
    Public Sub SecurityTakesAwayAddUpdateAndDelete()
        Dim d = Seed(), user = Unique("U"), number = Unique("S")
        Exec("INSERT INTO Employee (EmployeeID, EmpPassword, IsWebUser, Status) VALUES (@p0, 'pw', -1, 'Active')", user)
        ' The rights row for module 44 that this user gets once security is on.
        Exec("INSERT INTO SecurityTable (ModuleID, EmployeeID, Settings) VALUES (44, @p0, '|1|0|0|0|1|1|')", user)
        Dim id = Guid.NewGuid()
        Exec("INSERT INTO PurchaseOrder (POID, PONumber, VendorID, ClientID, ShipToType, PODate) VALUES (@p0, @p1, @p2, @p3, 0, @p4)", id, number, d.Vendor, d.Client, Today)
        Exec("INSERT INTO PurchaseOrderDetail (PODetailID, POID, ItemID, ItemType, ProjectID, Units, Rate) VALUES (@p0, @p1, @p2, 1, @p3, 1, 1)", Guid.NewGuid(), id, d.Activity, d.Project)
        ' No Units value is written, to check a line without units.
        Exec("INSERT INTO PurchaseOrderDetail (PODetailID, POID, ItemID, ItemType, ProjectID, Rate) VALUES (@p0, @p1, @p2, 1, @p3, 1)", Guid.NewGuid(), id, d.OtherActivity, d.Project)
        ' Security is on only while this user logs in and the page opens. It is turned off in
        ' Finally, even if Open fails, so the other tests run with security off.
        Exec("UPDATE Miscellaneous SET SecurityOn = -1")
        Dim b As Browser
        Try
            b = Open(user)
        Finally
            Exec("UPDATE Miscellaneous SET SecurityOn = 0")
        End Try
        Assert.DoesNotContain("id=""LnkSave""", b.Html)
        OpenPO(b, number)
        Assert.DoesNotContain("id=""lnkDelete""", b.Html)
        Assert.Contains("Delete disabled due to security reason", b.Html)
        ' A line without units still shows, with its delete also disabled.
        Dim row = Regex.Matches(b.Html, "<tr\b.*?</tr>", RegexOptions.Singleline).Cast(Of Match)().Single(Function(m) m.Value.Contains(d.OtherActivity)).Value
        Assert.Contains("Delete disabled due to security reason", row)
    End Sub

    ' The jobs handed to other pages go to the URL the page builds, with this PO's values.
    <Fact>
    Public Sub HandOversGoToTheirPagesWithThisPO()
        Dim d = Seed(), b = Open()
        Dim number = CreatePO(b, d), id = POID(number).ToString()
        OpenPO(b, number)
        Dim html = b.Html.ToLower()
        ' Compared in lower case, since the GUID's letter case may differ. &amp; is the separator
        ' as it appears in the HTML.
        Assert.Contains(("POClone.aspx?PONumberToBeCloned=" & number & "&amp;POID=" & id).ToLower(), html)
        Assert.Contains(("POTransHistory.aspx?ParamPOID=" & id).ToLower(), html)
        Assert.Contains(("frmWorkflow.aspx?pFromScreen=fromTEScreen&amp;pTEID=" & id).ToLower(), html)
        Assert.Contains("frmList.aspx?txtBx=5&amp;ReqObj=0&amp;reqtextbxName=txtShipToAjx", b.Html)
        Assert.Contains("DisplayHelp(&#39;/purchase_orders_-_view_previous_orders.htm&#39;,false)", b.Html)
        Click(b, RowButton(b, d.Activity, "imgEditButton"))
        ' The link-file image button is on the line view opened by the pencil above.
        Click(b, "cmdLinkFile")
        Assert.Contains("FileAttach/FileAttach.aspx?ID=" & number & "&Type=8", b.Html)
        OpenPO(b, number)
        b.PostBack(New Dictionary(Of String, String), eventTarget:="FilterEmpVen")
        Assert.Contains("Filters/Filter.aspx?Type=Employee", b.Html)
        b.PostBack(New Dictionary(Of String, String), eventTarget:="lnkPrint")
        Assert.Contains("<option value=""PurchaseOrder.rpt"">", b.Html)
        b.PostBack(F("lstReporttypes", "PurchaseOrder.rpt"), eventTarget:="lstReporttypes")
        Assert.Contains("window.open('/WebSuite/ReportCenter/Report_View.aspx'", b.Html)
        ' Report_View, opened in the same session, must carry the selection formula for this PO
        ' number.
        Assert.Contains("{PurchaseOrder.PONumber} = &#39;" & number & "&#39;", New Browser With {.Cookies = b.Cookies}.Get("/WebSuite/ReportCenter/Report_View.aspx"))
        b.PostBack(New Dictionary(Of String, String), eventTarget:="lnkPrint")
        ' Choosing "Close List" removes the report list.
        b.PostBack(F("lstReporttypes", "Close List"), eventTarget:="lstReporttypes")
        Assert.DoesNotContain("id=""lstReporttypes""", b.Html)
        b.PostBack(New Dictionary(Of String, String), eventTarget:="LinkBtnRI")
        ' An unapproved PO gets the alert. After approval, Receive Items goes to the receive page
        ' with this number.
        Assert.Contains("receive items against unapproved", Alerts(b))
        Exec("UPDATE PurchaseOrder SET ApprovalStatus = 2 WHERE PONumber = @p0", number)
        OpenPO(b, number)
        b.PostBack(New Dictionary(Of String, String), eventTarget:="LinkBtnRI")
        Assert.Contains("/WebSuite/PurchaseOrder/RecieveItemsCreateVendorBill.aspx?ParamPONumber=" & number, b.Url)
        b.Get(PageUrl)
        ' The plain page address opens on the same PO again in this session.
        Assert.Equal(number, Value(b, "TxtBxAjxListPON"))
        b.PostBack(New Dictionary(Of String, String), eventTarget:="lnkSubmit")
        ' Compared in lower case, since the POID's letter case may differ. The status passed is 2
        ' after the approval above.
        Assert.Contains(("/WebSuite/TimeExpense/SubmitForm.aspx?pPOID=" & id & "&pPO_ApprovalStatus=2").ToLower(), b.Url.ToLower())
        Assert.Contains("&pVendorIDPO=" & d.Vendor & "&pClientID=" & d.Client, b.Url)
        ' Coming back from the Submit form shows this PO again.
        b.Get(PageUrl & "?FromSubmit=true")
        Assert.Equal(number, Value(b, "TxtBxAjxListPON"))
    End Sub
End Class

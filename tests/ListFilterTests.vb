' The list picker (TimeExpense/frmList.aspx) and the filter editor (Filters/Filter.aspx), opened from the pages that
' use them over HTTP; each pick or save is finished as the window's script does it.
Imports System.Collections.Generic
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit
Imports Tests.PurchaseOrderTests

Public Class ListFilterTests

    ''' <summary>Opens the list window as the opener's list icon for the box does and does what the row's link does:
    ''' the ID into the box (an item's kind ticks chkdServiceOrExp) and, when the link says so, the opener posted
    ''' back for the box. Gives the list window's page.</summary>
    Private Shared Function Pick(b As Browser, box As String, id As String) As String
        Dim url = Regex.Match(b.Html, "frmList\.aspx\?((?:(?!&#39;).)*reqtextbxName=" & box & "(?:(?!&#39;).)*)&#39;").Groups(1).Value
        Dim list = New Browser With {.Cookies = b.Cookies}.Get("/WebSuite/TimeExpense/frmList.aspx?" & WebUtility.HtmlDecode(url).Replace(" ", "%20"))
        Dim m = Regex.Match(list, "fp_Pick\(&#39;" & box & "&#39;,&#39;" & id & "&#39;,&#39;(\w*)&#39;,(true|false)\)")
        Assert.True(m.Success, id & " is not in the list of " & box)
        Dim c = F(box, id)
        If m.Groups(1).Value = "Service" Then c("chkdServiceOrExp") = "on"
        If m.Groups(2).Value = "true" Then b.PostBack(c, eventTarget:=box)
        Return list
    End Function

    ' Vendor, ship-to client, the line's project (only that client's) and item picked from the lists fill the PO as
    ' typing does; a PO number picked opens that PO; CopyTo's two lists fill its boxes.
    <Fact>
    Public Sub ListWindowFillsTheOpenersBoxes()
        Dim d = Seed(), b = Open(), elsewhere = Unique("P")
        Exec("INSERT INTO Project (ProjectID, ProjectName, ProjectStatus) VALUES (@p0, 'Elsewhere', 'Active')", elsewhere)
        Pick(b, "TxtAjxVendor", d.Vendor)
        Pick(b, "txtShipToAjx", d.Client)
        Assert.Equal(d.Client, Value(b, "txtShipToAjx"))
        Assert.DoesNotContain(elsewhere, Pick(b, "txtProjectIDajxForPoDet", d.Project))
        Pick(b, "txtItemIDajxForPoDet", d.Activity)
        Assert.Equal("55", Value(b, "txtrate"))
        Dim number = Value(b, "TxtPONOAjx")
        b.PostBack(F("txtUnits", "2"), eventTarget:="LnkSave")
        Assert.Equal(d.Vendor, Scalar("SELECT VendorID FROM PurchaseOrder WHERE PONumber = @p0", number))
        Assert.Equal(d.Client, Scalar("SELECT ClientID FROM PurchaseOrder WHERE PONumber = @p0", number))
        Assert.Equal(d.Activity, Scalar("SELECT d.ItemID FROM PurchaseOrderDetail d JOIN PurchaseOrder p ON p.POID = d.POID WHERE p.PONumber = @p0 AND d.ProjectID = @p1 AND d.ItemType = 1", number, d.Project))
        b = Open()
        b.PostBack(New Dictionary(Of String, String), eventTarget:="LnkBtnViewPO")
        Pick(b, "TxtBxAjxListPON", number)
        Assert.Equal(number, Value(b, "TxtBxAjxListPON"))
        Assert.Equal(d.Vendor, Value(b, "TxtAjxVendor"))

        Dim src = Unique("LS"), tgt = Unique("LT")
        Exec("INSERT INTO Employee (EmployeeID, IsSub) VALUES (@p0, 0), (@p1, 0)", src, tgt)
        Exec("INSERT INTO SecurityTable (ModuleID, EmployeeID, Settings) VALUES (44, @p0, '|1|0|')", src)
        b.Get("/WebSuite/Security/CopyTo.aspx")
        Pick(b, "txtCopyFrom", src)
        Pick(b, "txtCopyTo", tgt)
        b.PostBack(F("txtCopyFrom", src, "txtCopyTo", tgt), Nothing, "lnkSave")
        Assert.Equal("|1|0|", Scalar("SELECT Settings FROM SecurityTable WHERE ModuleID = 44 AND EmployeeID = @p0", tgt))
    End Sub

    ' A vendor filter saved in the filter window narrows the vendor list once the opener is posted back with Filters
    ' ticked; saved with nothing ticked, it is cleared and the list is whole again.
    <Fact>
    Public Sub FilterWindowSavesTheFilterTheOpenerApplies()
        Dim d = Seed(), user = Unique("U"), other = Unique("V")
        Exec("INSERT INTO Employee (EmployeeID, EmpPassword, IsWebUser, Status) VALUES (@p0, 'pw', -1, 'Active')", user)
        Exec("INSERT INTO Employee (EmployeeID, IsSub, Status) VALUES (@p0, -1, 'Active')", other)
        Dim b = Open(user)
        b.PostBack(F("chkFilters", "on"), eventTarget:="chkFilters")
        b.PostBack(New Dictionary(Of String, String), eventTarget:="FilterEmpVen")
        Dim w = New Browser With {.Cookies = b.Cookies}
        w.Get(Regex.Match(b.Html, "window\.open\('(/WebSuite/Filters/Filter\.aspx\?Type=Employee)'").Groups(1).Value)
        Dim box = Regex.Match(w.Html, "name=""([^""]*)"" value=""" & d.Vendor & """").Groups(1).Value
        w.PostBack(F(box, d.Vendor), "btnSave")
        Assert.Equal("'" & d.Vendor & "'", Scalar("SELECT SettingValue FROM Settings WHERE SettingID = 'EMP_FILTERS' AND UserID = @p0", user.ToUpper()))
        Assert.Contains("window.opener.document.forms[0].submit()", w.Html)
        b.PostBack(New Dictionary(Of String, String))
        Assert.Contains("document.getElementById('TxtAjxVendor').focus()", b.Html)
        Assert.Empty(Rows(b, "VendorIDsTableAjax", other))
        Assert.Single(Rows(b, "VendorIDsTableAjax", d.Vendor))

        w.Get("/WebSuite/Filters/Filter.aspx?Type=Employee")
        Assert.Matches("checked=""checked"" value=""" & d.Vendor & """", w.Html)
        Untick(w, box, "btnSave")
        Assert.Equal("", Scalar("SELECT SettingValue FROM Settings WHERE SettingID = 'EMP_FILTERS' AND UserID = @p0", user.ToUpper()))
        b.PostBack(New Dictionary(Of String, String))
        Assert.Single(Rows(b, "VendorIDsTableAjax", other))
    End Sub
End Class

' The Purchase Order page's Clone, Receive Items and PO history windows (PurchaseOrder/POClone.aspx,
' RecieveItemsCreateVendorBill.aspx, POTransHistory.aspx), opened from a PO as the page links them.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit
Imports P = Tests.PurchaseOrderTests

Public Class POCloneReceiveTests

    ''' <summary>A saved PO with three lines (the page's own and two more), shown on the page; returns its number.</summary>
    Private Shared Function ThreeLinePO(b As Browser, d As P.Data) As String
        Dim number = P.CreatePO(b, d)
        For Each item In {"L2" & d.Activity, "L3" & d.Activity}
            Exec("INSERT INTO PurchaseOrderDetail (PODetailID, POID, ItemID, ItemType, Description, ProjectID, Units, Rate, PODMemo, CreatedOn) VALUES (@p0, @p1, @p2, 1, 'more', @p3, 2, 5, '', @p4)", Guid.NewGuid(), P.POID(number), item, d.Project, DateTime.UtcNow)
        Next
        P.OpenPO(b, number)
        Return number
    End Function

    ''' <summary>The address a link of the page opens with window.open.</summary>
    Private Shared Function Popup(b As Browser, page As String) As String
        Return "/WebSuite/PurchaseOrder/" & Regex.Match(WebUtility.HtmlDecode(b.Html), "window.open\('\.\./PurchaseOrder/(" & page & "\?[^']*)'").Groups(1).Value
    End Function

    ' Clone offers the next free number after PO_LASTPONUM, refuses a blank or taken one, copies header and lines under a new number and
    ' shows the copy in the opener's Purchase Order page.
    <Fact>
    Public Sub CloneCopiesThePOAndOpensIt()
        Dim d = P.Seed(), b = P.Open()
        Dim number = ThreeLinePO(b, d), copy = Unique("CL"), prefix = Unique("N-")
        P.SetSetting("PO_LASTPONUM", prefix & "{0041}")
        Exec("INSERT INTO PurchaseOrder (POID, PONumber, VendorID) VALUES (@p0, @p1, 'X')", Guid.NewGuid(), prefix & "0042")
        b.Get(Popup(b, "POClone.aspx"))
        Assert.Equal(prefix & "0043", P.Value(b, "txtNewPONumber"))
        b.PostBack(P.F("txtNewPONumber", " "), "cmdClone")
        Assert.Contains("cannot be left blank", P.Alerts(b))
        b.PostBack(P.F("txtNewPONumber", number), "cmdClone")
        Assert.Contains("already exists", P.Alerts(b))
        b.PostBack(P.F("txtNewPONumber", copy), "cmdClone")
        Assert.Contains("window.opener.location.href='PurchaseOrder.aspx'; window.close();", b.Html)
        b.Get("/WebSuite/PurchaseOrder/PurchaseOrder.aspx")
        Assert.Equal(copy, P.Value(b, "TxtBxAjxListPON"))
        Assert.Contains("Total Amount: $185.00", b.Html)
        Assert.NotEqual(P.POID(number), P.POID(copy))
        Assert.Equal(P.Lines(number).Rows.Cast(Of DataRow)().Select(Function(r) r("ItemID")), P.Lines(copy).Rows.Cast(Of DataRow)().Select(Function(r) r("ItemID")))
    End Sub

    ' Receive Items on an approved PO: ticking two of three lines writes two receipts, back on the PO page, which
    ' then warns before a received line is deleted.
    <Fact>
    Public Sub ReceiveTwoOfThreeLines()
        Dim d = P.Seed(), b = P.Open()
        Dim number = ThreeLinePO(b, d)
        Exec("UPDATE PurchaseOrder SET ApprovalStatus = 2 WHERE PONumber = @p0", number)
        P.OpenPO(b, number)
        b.PostBack(New Dictionary(Of String, String), eventTarget:="LinkBtnRI")
        b.PostBack(P.F(P.RowButton(b, "L2" & d.Activity, "chkReceived"), "on", P.RowButton(b, "L3" & d.Activity, "chkReceived"), "on"), "cmdReceive")
        Assert.Equal(number, P.Value(b, "TxtBxAjxListPON"))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM PurchaseOrderReceived r JOIN PurchaseOrderDetail d ON d.PODetailID = r.PODetailID WHERE d.POID = @p0", P.POID(number))))
        P.Click(b, P.RowButton(b, "L2" & d.Activity, "imgDeleteButton"))
        Assert.Contains("has items received against it", b.Html)
    End Sub

    ' The PO history window lists the received lines of the PO only.
    <Fact>
    Public Sub HistoryListsTheReceivedLines()
        Dim d = P.Seed(), b = P.Open()
        Dim number = ThreeLinePO(b, d)
        Exec("INSERT INTO PurchaseOrderReceived (PODetailID) SELECT PODetailID FROM PurchaseOrderDetail WHERE POID = @p0 AND ItemID <> @p1", P.POID(number), d.Activity)
        b.Get(Popup(b, "POTransHistory.aspx"))
        Assert.Equal({"L2" & d.Activity, "L3" & d.Activity}, Regex.Matches(b.Html, "<td>([^<]*)</td><td>more</td><td>2</td><td>5</td>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).OrderBy(Function(s) s))
        Assert.DoesNotContain(">" & d.Activity & "<", b.Html)
    End Sub
End Class

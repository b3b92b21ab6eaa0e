Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

' The Receive Items page of the Purchase Order page (RecieveItemsCreateVendorBill.aspx?ParamPONumber=&ParamchkShowAll=):
' the PO's lines, each with a tick, those already received ticked and shown as received. Receive writes one
' PurchaseOrderReceived row per newly ticked line; Receive and Cancel go back to the Purchase Order page, which
' reopens the PO from Session("PrevPONO_AfterRecieveItems").
Partial Public Class PurchaseOrder_RecieveItemsCreateVendorBill
    Inherits BasePage

    Protected WithEvents lblPONumber As Label
    Protected WithEvents gridLines As DataGrid
    Protected WithEvents cmdReceive As Button
    Protected WithEvents cmdCancel As Button

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        gp_EndIfSessionExpired()
        If Not IsPostBack Then
            Dim ls_PONumber As String = Request.QueryString("ParamPONumber").Trim()
            lblPONumber.Text = Server.HtmlEncode(Session("PurchaseOrder_CustomLabel") & " " & ls_PONumber)
            gridLines.DataSource = gf_GetParamTable(CType(Session("cnGlobal"), OleDbConnection), _
                "SELECT d.PODetailID, d.ItemID, d.Description, d.Units, d.Rate, (SELECT COUNT(*) FROM PurchaseOrderReceived r WHERE r.PODetailID = d.PODetailID) AS Received " & _
                "FROM PurchaseOrderDetail d INNER JOIN PurchaseOrder p ON p.POID = d.POID WHERE p.PONumber = ? ORDER BY d.CreatedOn", ls_PONumber)
            gridLines.DataBind()
        End If
    End Sub

    ' A line already received shows its tick, which cannot be taken off.
    Private Sub gridLines_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles gridLines.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            If CInt(CType(e.Item.DataItem, DataRowView)("Received")) > 0 Then
                Dim lo_Check As CheckBox = CType(e.Item.FindControl("chkReceived"), CheckBox)
                lo_Check.Checked = True
                lo_Check.Enabled = False
            End If
        End If
    End Sub

    Private Sub cmdReceive_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdReceive.Click
        For Each lo_Item As DataGridItem In gridLines.Items
            Dim lo_Check As CheckBox = CType(lo_Item.FindControl("chkReceived"), CheckBox)
            If lo_Check.Checked And lo_Check.Enabled Then
                gf_ExecuteParamQuery(CType(Session("cnGlobal"), OleDbConnection), "INSERT INTO PurchaseOrderReceived (PODetailID) VALUES (?)", gridLines.DataKeys(lo_Item.ItemIndex))
            End If
        Next
        Response.Redirect("PurchaseOrder.aspx")
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Response.Redirect("PurchaseOrder.aspx")
    End Sub

End Class

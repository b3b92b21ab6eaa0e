Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

' The Clone window of the Purchase Order page (POClone.aspx?PONumberToBeCloned=&POID=): asks for the new PO's
' number, copies the PO's header and lines under it, and shows the copy in the opener's Purchase Order page.
Partial Public Class PurchaseOrder_POClone
    Inherits BasePage

    Protected WithEvents lblClone As Label
    Protected WithEvents lblNewPONumber As Label
    Protected WithEvents txtNewPONumber As TextBox
    Protected WithEvents cmdClone As Button

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        gp_EndIfSessionExpired()
        lblClone.Text = Server.HtmlEncode("Clone " & Session("PurchaseOrder_CustomLabel") & " " & Request.QueryString("PONumberToBeCloned").Trim())
        ' The next free number, as the Purchase Order page offers it for a new PO.
        If Not IsPostBack Then txtNewPONumber.Text = ff_POPage().ff_getLastPONum(False)
    End Sub

    ' The Purchase Order page's own number procedures, run for this window (their alerts show here).
    Private Function ff_POPage() As PurchaseOrder_PurchaseOrder
        Dim lo_PO As New PurchaseOrder_PurchaseOrder
        lo_PO.Page = Me
        Return lo_PO
    End Function

    ' Copies the header (new POID, today's date, active, no approval status) and its lines under the new number,
    ' then loads the opener on the Purchase Order page, which shows Session("NewPOCloneID"), and closes.
    Private Sub cmdClone_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClone.Click
        Dim lo_Cn As OleDbConnection = CType(Session("cnGlobal"), OleDbConnection)
        Dim ls_PONumber As String = txtNewPONumber.Text.Trim()
        Dim lg_OldPOID As New Guid(Request.QueryString("POID").Trim())
        Dim lg_NewPOID As Guid = Guid.NewGuid()

        If ls_PONumber = "" Then
            ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_POClone), "Alert Message", "<script language=Javascript> alert('PONumber cannot be left blank.'); </script>")
            Exit Sub
        End If
        If Not CBool(gf_GetSettings(lo_Cn, "ALLOW_DUPLICATE_PO_NUMBER", "0", False, "")) Then
            If ff_POPage().ff_CheckDuplicatePONumber(ls_PONumber) Then Exit Sub
        End If

        gf_ExecuteParamQuery(lo_Cn, "INSERT INTO PurchaseOrder (POID, PONumber, PODate, VendorID, ClientID, CliConID, ProjectID, ShipToType, ShipToAddress, POMemo, TermID, IsInActive, CreatedBy, CreatedOn, LastUpdated) " & _
            "SELECT ?, ?, ?, COALESCE(VendorID, ''), COALESCE(ClientID, ''), COALESCE(CliConID, ''), COALESCE(ProjectID, ''), ShipToType, ShipToAddress, POMemo, TermID, 0, ?, ?, ? FROM PurchaseOrder WHERE POID = ?", _
            lg_NewPOID, ls_PONumber, Today, Session("gs_UserID"), Now, Now.ToUniversalTime(), lg_OldPOID)
        For Each ldr_Line As DataRow In gf_GetParamTable(lo_Cn, "SELECT PODetailID FROM PurchaseOrderDetail WHERE POID = ?", lg_OldPOID).Rows
            gf_ExecuteParamQuery(lo_Cn, "INSERT INTO PurchaseOrderDetail (PODetailID, POID, ItemID, ItemType, Description, ProjectID, ClientID, Units, Rate, PODMemo, CreatedOn, LastUpdated) " & _
                "SELECT ?, ?, COALESCE(ItemID, ''), ItemType, COALESCE(Description, ''), COALESCE(ProjectID, ''), ClientID, Units, Rate, COALESCE(PODMemo, ''), ?, ? FROM PurchaseOrderDetail WHERE PODetailID = ?", _
                Guid.NewGuid(), lg_NewPOID, Now.ToUniversalTime(), Now.ToUniversalTime(), ldr_Line("PODetailID"))
        Next

        Session("NewPOCloneID") = ls_PONumber
        ClientScript.RegisterStartupScript(GetType(PurchaseOrder_POClone), "Close Window", "<script language=Javascript> window.opener.location.href='PurchaseOrder.aspx'; window.close(); </script>")
    End Sub

End Class

Imports System.Data.OleDb
Imports System.Web.UI.WebControls

' The Submit form of a purchase order (TimeExpense/SubmitForm.aspx, opened by the Purchase Order page's Submit):
' shows the PO's number, vendor and approval status. Submit, and for an approver of a submitted PO Approve or
' Reject, set the PO's status and write its WorkFlow row; then, and on Cancel, it goes back to the PO page.
Partial Public Class SubmitForm
    Inherits BasePage

    Protected WithEvents lblPONumber As Label
    Protected WithEvents lblVendor As Label
    Protected WithEvents lblStatus As Label
    Protected WithEvents btnSubmit As Button
    Protected WithEvents btnApprove As Button
    Protected WithEvents btnReject As Button
    Protected WithEvents btnCancel As Button

    Private Const mc_ReturnURL As String = "../PurchaseOrder/PurchaseOrder.aspx?FromSubmit=true"

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        gp_EndIfSessionExpired()

        If Not IsPostBack Then
            Dim ls_Status As String = (Request.QueryString("pPO_ApprovalStatus") & "").Trim
            lblPONumber.Text = Server.HtmlEncode(Session("FrmSubmitShowtheSubmitedOne") & "")
            lblVendor.Text = Server.HtmlEncode((Request.QueryString("pVendorIDPO") & "").Trim)
            lblStatus.Text = gf_ApprovalStatusLabel(ls_Status)
            btnApprove.Visible = Session("giPurchaseOrder_AllowApprove") = True AndAlso ls_Status = "1"
            btnReject.Visible = btnApprove.Visible
        End If
    End Sub

    ' The label of an approval status, as the Purchase Order page's status images are labelled.
    Public Shared Function gf_ApprovalStatusLabel(ByVal ps_Status As String) As String
        Select Case ps_Status
            Case "1" : Return "Submitted"
            Case "2" : Return "Approved"
            Case "3" : Return "Forwarded"
            Case "4" : Return "Rejected"
            Case Else : Return "Un Submitted"
        End Select
    End Function

    ' Submit: status 1, submitted by the user, and a message to the vendor's SubmitTo when there is one.
    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        gf_ExecuteParamQuery(CType(Session("cnGlobal"), OleDbConnection), "UPDATE PurchaseOrder SET ApprovalStatus=?, SubmittedBy=? WHERE POID=?", 1, Session("gs_UserID"), New Guid(ff_POID()))
        If Session("SubmitTowhome") & "" <> "" Then
            gf_SendMessage("Purchase Order " & Session("FrmSubmitShowtheSubmitedOne") & " has been submitted by " & Session("gs_UserID") & ".", Session("SubmitTowhome"), Session("gs_UserID"))
        End If
        fp_WriteWorkFlow(1)
    End Sub

    ' Approve: status 2, approved by the user.
    Private Sub btnApprove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApprove.Click
        gf_ExecuteParamQuery(CType(Session("cnGlobal"), OleDbConnection), "UPDATE PurchaseOrder SET ApprovalStatus=?, ApprovedBy=? WHERE POID=?", 2, Session("gs_UserID"), New Guid(ff_POID()))
        fp_WriteWorkFlow(2)
    End Sub

    ' Reject: status 4.
    Private Sub btnReject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReject.Click
        gf_ExecuteParamQuery(CType(Session("cnGlobal"), OleDbConnection), "UPDATE PurchaseOrder SET ApprovalStatus=? WHERE POID=?", 4, New Guid(ff_POID()))
        fp_WriteWorkFlow(4)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Response.Redirect(mc_ReturnURL)
    End Sub

    ' The POID passed by the Purchase Order page, as GUID text without braces (the form gf_DeleteFromWorkFlow
    ' is handed).
    Private Function ff_POID() As String
        Return gf_IsGuidMalformed(Request.QueryString("pPOID"))
    End Function

    ' Writes the PO's WorkFlow row (entity type 15) for the new status by the user, then goes back to the PO page.
    Private Sub fp_WriteWorkFlow(ByVal pi_Status As Integer)
        gf_ExecuteParamQuery(CType(Session("cnGlobal"), OleDbConnection), "INSERT INTO WorkFlow (WorkFlowID, EntityType, EntityID, EmployeeID, Status, LastUpdated) VALUES (?, ?, ?, ?, ?, ?)", _
                             Guid.NewGuid(), 15, ff_POID(), Session("gs_UserID"), pi_Status, DateTime.UtcNow)
        Response.Redirect(mc_ReturnURL)
    End Sub

End Class

Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

' The workflow window (Workflow/frmWorkflow.aspx?pFromScreen=fromTEScreen&pTEID=<POID>, opened by the Purchase
' Order page): the WorkFlow rows of that purchase order, oldest first, with date, employee and status. Read only.
Partial Public Class frmWorkflow
    Inherits BasePage

    Protected WithEvents dgWorkflow As DataGrid

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        gp_EndIfSessionExpired()

        ' The rows are kept under the POID text that the Submit form writes (no braces).
        Dim ldt As DataTable = gf_GetParamTable(CType(Session("cnGlobal"), OleDbConnection), "SELECT LastUpdated, EmployeeID, Status FROM WorkFlow WHERE EntityType=? AND EntityID=? ORDER BY LastUpdated", _
                                                15, gf_IsGuidMalformed(Request.QueryString("pTEID")))
        ldt.Columns.Add("StatusLabel")
        For Each ldr As DataRow In ldt.Rows
            ldr("StatusLabel") = SubmitForm.gf_ApprovalStatusLabel(gf_ValueToText(ldr("Status")))
        Next
        dgWorkflow.DataSource = ldt
        dgWorkflow.DataBind()
    End Sub

End Class

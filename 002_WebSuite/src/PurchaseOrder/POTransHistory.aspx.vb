Imports System.Data.OleDb
Imports System.Web.UI.WebControls

' The PO history window of the Purchase Order page (POTransHistory.aspx?ParamPOID=&ParamchkShowAll=): the received
' lines of that PO (item, description, units, rate). Read only.
Partial Public Class PurchaseOrder_POTransHistory
    Inherits BasePage

    Protected WithEvents gridReceived As DataGrid

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        gp_EndIfSessionExpired()
        gridReceived.DataSource = gf_GetParamTable(CType(Session("cnGlobal"), OleDbConnection), _
            "SELECT ItemID, Description, Units, Rate FROM PurchaseOrderDetail WHERE POID = ? AND PODetailID IN (SELECT PODetailID FROM PurchaseOrderReceived) ORDER BY CreatedOn", _
            New Guid(Request.QueryString("ParamPOID").Trim()))
        gridReceived.DataBind()
    End Sub

End Class

Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI.WebControls

' The filter editor (Filters/Filter.aspx?Type=Activity|Expense|Employee|Project|Client), opened by the Filters
' buttons (mdlGProc.gp_OpenFilterWindow). It lists the IDs of that kind, ticked from the user's filter setting;
' Save stores the ticked IDs as "'ID1','ID2'" (the form the lists paste into IN (...)), posts the opener back so
' that it applies them, and closes.
Partial Public Class Filter
    Inherits BasePage

    Protected WithEvents lblTitle As Label
    Protected WithEvents lblMessage As Label
    Protected WithEvents cblIDs As CheckBoxList
    Protected WithEvents btnSave As Button

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        gp_EndIfSessionExpired()
        If ff_SettingKey() = "" Then
            lblMessage.Text = "Unknown filter type."
            btnSave.Visible = False
            Exit Sub
        End If
        lblTitle.Text = HttpUtility.HtmlEncode(ff_Type() & " filters")
        If IsPostBack Then Exit Sub

        Dim cn As OleDbConnection = CType(Session("cnGlobal"), OleDbConnection)
        Dim ls_Value As String = "," & gf_GetSettings(cn, ff_SettingKey(), "", True, UCase(Session("gs_UserID"))) & ","
        For Each ldr_Row As DataRow In gf_GetParamTable(cn, ff_ListSQL()).Rows
            Dim ls_ID As String = gf_ValueToText(ldr_Row(0))
            Dim la_Text As New List(Of String)
            For Each lo_Value As Object In ldr_Row.ItemArray
                If gf_ValueToText(lo_Value) <> "" Then la_Text.Add(gf_ValueToText(lo_Value))
            Next
            Dim lo_Item As New ListItem(HttpUtility.HtmlEncode(String.Join(" - ", la_Text)), ls_ID)
            lo_Item.Selected = ls_Value.Contains("," & ff_Quoted(ls_ID) & ",")
            cblIDs.Items.Add(lo_Item)
        Next
    End Sub

    ' Save: the ticked IDs become the setting (none ticked clears it); the opener's form is posted back.
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim la_IDs As New List(Of String)
        For Each lo_Item As ListItem In cblIDs.Items
            If lo_Item.Selected Then la_IDs.Add(ff_Quoted(lo_Item.Value))
        Next
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), ff_SettingKey(), String.Join(",", la_IDs), True, UCase(Session("gs_UserID")))
        Session("FromFilterPage") = True
        ClientScript.RegisterStartupScript(GetType(Filter), "Close", "<script language=Javascript> if(window.opener && !window.opener.closed){window.opener.document.forms[0].submit();} window.close(); </script>")
    End Sub

    Private Function ff_Type() As String
        Return (Request.QueryString("Type") & "").Trim
    End Function

    ' The per-user setting of the filter kind; "" for an unknown kind.
    Private Function ff_SettingKey() As String
        Select Case ff_Type().ToUpper
            Case "ACTIVITY" : Return "ACTIVITY_FILTERS"
            Case "EXPENSE" : Return "EXPENSE_FILTERS"
            Case "EMPLOYEE" : Return "EMP_FILTERS"
            Case "PROJECT" : Return "PROJ_FILTERS"
            Case "CLIENT" : Return "CLIENT_FILTERS"
        End Select
        Return ""
    End Function

    ' The IDs (first column) and names of the filter kind.
    Private Function ff_ListSQL() As String
        Select Case ff_SettingKey()
            Case "ACTIVITY_FILTERS" : Return "SELECT ActivityID, ActivityDescription FROM Activity ORDER BY ActivityID"
            Case "EXPENSE_FILTERS" : Return "SELECT ExpID, ExpDescription FROM Expense ORDER BY ExpID"
            Case "EMP_FILTERS" : Return "SELECT EmployeeID, EmpFName, EmpLName FROM Employee ORDER BY EmployeeID"
            Case "PROJ_FILTERS" : Return "SELECT ProjectID, ProjectName FROM Project ORDER BY ProjectID"
        End Select
        Return "SELECT ClientID, ClientCompany FROM Client ORDER BY ClientID"
    End Function

    ' An ID as a quoted SQL literal, as the setting holds it.
    Private Function ff_Quoted(ByVal ps_ID As String) As String
        Return "'" & ps_ID.Replace("'", "''") & "'"
    End Function

End Class

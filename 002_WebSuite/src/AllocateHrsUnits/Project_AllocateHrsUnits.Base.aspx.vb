Imports System.Data.OleDb

Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits

    ' The page members that the other partial files call: the calendar-view user settings, the
    ' vendor and view-by switches and the sort of the allocation grid.

    ''' <summary>Reads the user's calendar-view interval, view-by and period into their controls.</summary>
    Private Sub fp_GetCalViewUserSettings()
        Dim lo_Cn As OleDbConnection = CType(Session("cnGlobal"), OleDbConnection)
        Dim ls_User As String = Session("gs_UserID").ToString.ToUpper
        Dim ls_Value As String
        ls_Value = gf_GetSettings(lo_Cn, "ALLOCATE_CALVIEW_INTERVAL", "", True, ls_User)
        If ls_Value <> "" AndAlso ddInterval.Items.FindByValue(ls_Value) IsNot Nothing Then ddInterval.SelectedValue = ls_Value
        ls_Value = gf_GetSettings(lo_Cn, "ALLOCATE_CALVIEW_VIEWBY", "", True, ls_User)
        If ls_Value <> "" AndAlso ddViewByCalView.Items.FindByValue(ls_Value) IsNot Nothing Then ddViewByCalView.SelectedValue = ls_Value
        ls_Value = gf_GetSettings(lo_Cn, "ALLOCATE_CALVIEW_PERIOD", "", True, ls_User)
        If ls_Value <> "" AndAlso IsDate(ls_Value) Then txtPeriodIncluding.Text = CDate(ls_Value).ToShortDateString
    End Sub

    ''' <summary>Stores the user's calendar-view interval, view-by and period.</summary>
    Private Sub fp_SaveCalViewUserSettings()
        Dim lo_Cn As OleDbConnection = CType(Session("cnGlobal"), OleDbConnection)
        Dim ls_User As String = Session("gs_UserID").ToString.ToUpper
        If ddInterval.SelectedItem IsNot Nothing Then gf_WriteSettings(lo_Cn, "ALLOCATE_CALVIEW_INTERVAL", ddInterval.SelectedValue, True, ls_User)
        If ddViewByCalView.SelectedItem IsNot Nothing Then gf_WriteSettings(lo_Cn, "ALLOCATE_CALVIEW_VIEWBY", ddViewByCalView.SelectedValue, True, ls_User)
        If IsDate(txtPeriodIncluding.Text) Then gf_WriteSettings(lo_Cn, "ALLOCATE_CALVIEW_PERIOD", CDate(txtPeriodIncluding.Text).ToString("yyyy-MM-dd"), True, ls_User)
    End Sub

    ''' <summary>Shows or hides vendors in the employee list and keeps the choice for the user.</summary>
    Protected Sub chk_Vendor_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chk_Vendor.CheckedChanged
        Session("ProjCtrl2EV") = fp_GetEmpVenWithGroups()
        gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "CHECK_SHOW_VENDOR_ALLOCATE", IIf(chk_Vendor.Checked, "1", "0"), True, Session("gs_UserID").ToString.ToUpper)
    End Sub

    ''' <summary>Switches the allocation view between project and employee and reloads the lists.</summary>
    Protected Sub ddViewBy_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddViewBy.SelectedIndexChanged
        Session("Viewby") = ddViewBy.SelectedValue
        fp_FillDataTable()
    End Sub

    ''' <summary>Keeps the sort column of the allocation grid, reversing the order on a second click.</summary>
    Private Sub fp_Sort(ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
        If ViewState("SortExpression") = e.SortExpression AndAlso ViewState("SortDirection") = "ASC" Then
            ViewState("SortDirection") = "DESC"
        Else
            ViewState("SortDirection") = "ASC"
        End If
        ViewState("SortExpression") = e.SortExpression
    End Sub

End Class
End Namespace

' More of the Allocate Hours & Units page: the handlers its controls raise and the members the other parts call
' (view by, the allocation grid's fill and sort, the calendar view's settings, tabs, navigation and rows, the
' vendor and conflict switches, refresh, the print links and the notifications icon).
Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits System.Web.UI.Page

#Region "View by, allocation grid"

    ''' <summary>
    ''' Switches between the project and the employee view: the pick lists are rebuilt for the box of that view
    ''' and the grid lists that project's or employee's allocations when the page renders.
    ''' </summary>
    Protected Sub ddViewBy_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddViewBy.SelectedIndexChanged
        Session("Viewby") = ddViewBy.Text
        gridEmpControlData.SelectedIndex = -1
        If ddViewBy.Text = Session("gs_Employee_CusLabels_0").ToString() Then
            txtEmployee_TextChanged(sender, e)
        Else
            txtProject_TextChanged(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Runs after every event of the request, so the grid shows the rows as the event left them, and the
    ''' update rights follow the row now selected.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If DivAllocationView.Visible Then fp_FillAllocationGrid()
        fp_ImplementUpdateSecurities()
    End Sub

    ''' <summary>
    ''' Binds gridEmpControlData to the allocations of the project (project view) or the employee (employee
    ''' view) in the box, in the order fp_Sort chose.
    ''' </summary>
    Private Sub fp_FillAllocationGrid()
        Dim ls_Column As String = "ProjectID"
        Dim ls_Value As String = txtProject.Text.Trim
        Dim ls_Sql As String
        Dim lo_Table As New System.Data.DataTable

        If ddViewBy.Text = Session("gs_Employee_CusLabels_0").ToString() Then
            ls_Column = "EmployeeID"
            ls_Value = txtEmployee.Text.Trim
        End If
        ls_Sql = "SELECT LineID, EmployeeID, ProjectID, ID, Units, IsExpense, StartDate, EndDate, Delay, PercentComplete, Priority, " &
                 "PredecessorTask, TextMemo, IsEmployeeGroup FROM EmployeeProjectData WHERE " & ls_Column & " = ?"
        ' The sort expression is one of the grid's own column names (fp_Sort).
        If ViewState("SortExpression") IsNot Nothing Then
            ls_Sql &= " ORDER BY " & ViewState("SortExpression") & " " & ViewState("SortDirection")
        Else
            ls_Sql &= " ORDER BY StartDate, ID"
        End If

        Using lo_Cmd As New System.Data.OleDb.OleDbCommand(ls_Sql, CType(Session("cnGlobal"), System.Data.OleDb.OleDbConnection))
            lo_Cmd.Parameters.AddWithValue("?", ls_Value)
            Using lo_Reader As System.Data.IDataReader = lo_Cmd.ExecuteReader()
                lo_Table.Load(lo_Reader)
            End Using
        End Using
        ' The chkIsExpense template column shows this flag.
        lo_Table.Columns.Add("Expense", GetType(Boolean), "IsExpense = -1")
        gridEmpControlData.DataSource = lo_Table
        gridEmpControlData.DataBind()
    End Sub

    ''' <summary>
    ''' A header click sorts by that column, ascending; a second click on the same column sorts it descending.
    ''' </summary>
    Private Sub fp_Sort(ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
        If ViewState("SortExpression") = e.SortExpression AndAlso ViewState("SortDirection") = "ASC" Then
            ViewState("SortDirection") = "DESC"
        Else
            ViewState("SortDirection") = "ASC"
        End If
        ViewState("SortExpression") = e.SortExpression
        gridEmpControlData.SelectedIndex = -1
    End Sub

#End Region

#Region "Vendors, conflicts, refresh, notifications"

    ''' <summary>
    ''' Rebuilds the employee/vendor list with or without vendors and keeps the choice for the user.
    ''' </summary>
    Protected Sub chk_Vendor_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chk_Vendor.CheckedChanged
        Session("ProjCtrl2EV") = fp_GetEmpVenWithGroups()
        gf_WriteSettings(Session("cnGlobal"), "CHECK_SHOW_VENDOR_ALLOCATE", IIf(chk_Vendor.Checked, "1", "0"), True, Session("gs_UserID").ToUpper)
    End Sub

    Protected Sub chk_Conflict_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chk_Conflict.CheckedChanged
        gf_WriteSettings(Session("cnGlobal"), "CHECK_CONFLICT_ALLOCATE", IIf(chk_Conflict.Checked, "1", "0"), True, Session("gs_UserID").ToUpper)
    End Sub

    Protected Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRefresh.Click, lnkRefresh.Click
        If DivCalendarView.Visible Then
            fp_fillCalView()
        Else
            ddViewBy_SelectedIndexChanged(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Opens the subscribers of the selected allocation, as the icon's own onclick does in a browser.
    ''' </summary>
    Protected Sub ImgNotifications_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImgNotifications.Click
        ImgNotifications.Visible = True
        If Not ViewState("Allocate_Allow_Access_To_ Notifications") Is Nothing AndAlso CBool(ViewState("Allocate_Allow_Access_To_ Notifications") = False) Then
            Alert.Show("You dont have proper permissions to view notifications.", "alert")
        Else
            ClientScript.RegisterStartupScript(Me.GetType(), "Notifications", "<script language=Javascript> var win1=window.open('frmNotificationSubscribers.aspx?LineID=" & lineid.Value & "','Notification_Form','menubar=0,status=1,top=20,left=70,toolbar=0,width=680,height=550,scrollbars=0,resizable=0');win1.focus(); </script>")
        End If
    End Sub

#End Region

#Region "Calendar view"

    Protected Sub lnkAllocationView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAllocationView.Click
        DivAllocationView.Visible = True
        DivCalendarView.Visible = False
        pnlAllocationView.CssClass = "BQTabElementInsideSelected"
        pnlCalView.CssClass = "BQTabElementInside"
    End Sub

    Protected Sub lnkCalView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCalView.Click
        DivAllocationView.Visible = False
        DivCalendarView.Visible = True
        pnlAllocationView.CssClass = "BQTabElementInside"
        pnlCalView.CssClass = "BQTabElementInsideSelected"
        fp_fillCalView()
    End Sub

    Protected Sub cmdNext7Weeks_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdNext7Weeks.Click, lnkNext7Weeks.Click
        fp_NextSevenWeeks()
    End Sub

    Protected Sub cmdPrevious7Weeks_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPrevious7Weeks.Click, lnkPrevious7Weeks.Click
        fp_PreviousSevenWeeks()
    End Sub

    ''' <summary>
    ''' Page_Load has already kept the new interval or view for the user; the view is built again with it.
    ''' </summary>
    Protected Sub ddInterval_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddInterval.SelectedIndexChanged, ddViewByCalView.SelectedIndexChanged
        fp_fillCalView()
    End Sub

    ''' <summary>
    ''' The calendar view's interval, view and period, as the user last left them.
    ''' </summary>
    Private Sub fp_GetCalViewUserSettings()
        Dim ls_User As String = Session("gs_UserID").ToString.ToUpper
        Dim ls_Value As String

        ls_Value = gf_GetSettings(Session("cnGlobal"), "ALLOCATE_CALVIEW_INTERVAL", "", True, ls_User)
        If ddInterval.Items.FindByValue(ls_Value) IsNot Nothing Then ddInterval.SelectedValue = ls_Value
        ls_Value = gf_GetSettings(Session("cnGlobal"), "ALLOCATE_CALVIEW_VIEWBY", "", True, ls_User)
        If ddViewByCalView.Items.FindByValue(ls_Value) IsNot Nothing Then ddViewByCalView.SelectedValue = ls_Value
        ' The period is kept as yyyy-MM-dd and shown in the user's date format.
        ls_Value = gf_GetSettings(Session("cnGlobal"), "ALLOCATE_CALVIEW_PERIOD", "", True, ls_User)
        If IsDate(ls_Value) Then txtPeriodIncluding.Text = CDate(ls_Value).ToShortDateString
    End Sub

    Private Sub fp_SaveCalViewUserSettings()
        Dim ls_User As String = Session("gs_UserID").ToString.ToUpper

        gf_WriteSettings(Session("cnGlobal"), "ALLOCATE_CALVIEW_INTERVAL", ddInterval.SelectedValue, True, ls_User)
        gf_WriteSettings(Session("cnGlobal"), "ALLOCATE_CALVIEW_VIEWBY", ddViewByCalView.SelectedValue, True, ls_User)
        If IsDate(txtPeriodIncluding.Text) Then
            gf_WriteSettings(Session("cnGlobal"), "ALLOCATE_CALVIEW_PERIOD", CDate(txtPeriodIncluding.Text).ToString("yyyy-MM-dd"), True, ls_User)
        End If
    End Sub

    Private Sub gridCalview_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridCalview.Load
        'Create a Dictionary Object and fill it with Column Indexes
        colCalViewGrid = gf_fillColumnIndexFromGrid(gridCalview)
    End Sub

    ''' <summary>
    ''' Each row shows its child rows (the relation fp_fillCalViewByEmployee or fp_fillCalViewByProject made);
    ''' the footer shows the totals gathered in the ViewState keys that fp_ResetViewstates zeroes.
    ''' </summary>
    Private Sub gridCalview_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridCalview.RowDataBound
        Dim li_Count As Integer
        Select Case e.Row.RowType
            Case System.Web.UI.WebControls.DataControlRowType.DataRow
                Dim lo_Row As System.Data.DataRowView = CType(e.Row.DataItem, System.Data.DataRowView)
                Dim lo_Child As System.Web.UI.WebControls.GridView = CType(e.Row.FindControl("gridCalviewChild"), System.Web.UI.WebControls.GridView)
                If lo_Row.Row.Table.ChildRelations.Count > 0 Then
                    lo_Child.DataSource = lo_Row.CreateChildView(lo_Row.Row.Table.ChildRelations(0))
                    lo_Child.DataBind()
                End If
                ViewState("Actualhours") += IIf(IsDBNull(lo_Row("Actual Hours")), 0, lo_Row("Actual Hours"))
                ViewState("Scheduledhours") += IIf(IsDBNull(lo_Row("SchHours")), 0, lo_Row("SchHours"))
                For li_Count = 1 To fi_NumberofIntervals
                    ViewState("Week" & li_Count) += IIf(IsDBNull(lo_Row("WEEK" & li_Count)), 0, lo_Row("WEEK" & li_Count))
                Next
            Case System.Web.UI.WebControls.DataControlRowType.Footer
                e.Row.Cells(colCalViewGrid("ID")).Text = "Total"
                e.Row.Cells(colCalViewGrid("Actual Hours")).Text = ViewState("Actualhours")
                e.Row.Cells(colCalViewGrid("Scheduled")).Text = ViewState("Scheduledhours")
                For li_Count = 1 To fi_NumberofIntervals
                    e.Row.Cells(colCalViewGrid("WEEK" & li_Count)).Text = ViewState("Week" & li_Count)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Heads each interval column with the first day of its week or month.
    ''' </summary>
    Private Sub gridCalview_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridCalview.PreRender
        Dim ldt_FromDate As DateTime
        Dim la_FromDates(fi_NumberofIntervals) As String
        Dim la_ToDates(fi_NumberofIntervals) As String

        If Not DivCalendarView.Visible OrElse gridCalview.HeaderRow Is Nothing OrElse Not IsDate(txtPeriodIncluding.Text) Then Exit Sub
        fp_GetDefaults()
        fp_GetDateFilter(CDate(txtPeriodIncluding.Text), ldt_FromDate, Nothing, False)
        fp_FillDateRangeArrays(la_FromDates, la_ToDates, ldt_FromDate, ddInterval.SelectedItem.Text, False)
        For li_Count As Integer = 1 To fi_NumberofIntervals
            gridCalview.HeaderRow.Cells(colCalViewGrid("WEEK" & li_Count)).Text = la_FromDates(li_Count)
        Next
    End Sub

#End Region

#Region "Print"

    Protected Sub lnkPrintAllocation1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintAllocation1.Click
        fp_PrintReport("AllocationUnitsSummary")
    End Sub

    Protected Sub lnkPrintAllocation2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintAllocation2.Click
        fp_PrintReport("AllocationCalendar")
    End Sub

    Protected Sub lnkPrintAllocation3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintAllocation3.Click
        fp_PrintReport("AllocationCalSummarized")
    End Sub

#End Region

End Class
End Namespace

' These members drive the hours and units allocation page. They build week or month date ranges,
' fill the calendar grid by employee or project, and add "Other Tasks" rows so that detail hours
' add up to their totals. They also set header tooltips, apply permission flags, load a selected
' allocation row into the edit form, and test whether an end date collides with successor tasks.
' Grid cells are found through column-index dictionaries built from header text. Selecting a row
' sets ViewState("AllocationViewMode") to "Edit", which fp_ImplementUpdateSecurities then reads.
Imports System
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports WebChart
Imports System.Web.UI.WebControls
Imports System.Xml.Xpath
Imports System.Xml.XPath.xpathdocument
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Enterprise
Imports CrystalDecisions.Shared
Imports System.Collections.Generic
Imports System.Web.Services
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Web
Imports System.Net.Mail
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.HtmlControls


Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits System.Web.UI.Page

    ' Global variables

    Private Sub fp_FillDateRangeArrays(ByRef pStartDate() As String, ByRef pEndDate() As String, ByVal pSelectedDate As Date, _
                ByVal pMode As String, Optional ByVal pMakeUSDATE As Boolean = True)

        ' Fills slots 1 through fi_NumberofIntervals of both arrays and never touches index 0, so
        ' each array needs at least that upper bound. Each slot is one calendar month or one 7-day
        ' week, counted from pSelectedDate.
        Dim li_Count As Integer

        ' An empty mode becomes "Week", and any value other than "Month" takes the weekly branch
        ' below anyway.
        If pMode = "" Then pMode = "Week"
        If pMode = "Month" Then
            ' For example, the 17th moves back by -17 + 1 = -16 days to the 1st, so month
            ' intervals always start on a first day.
            If pSelectedDate.Day <> 1 Then
                ' Move the selected date to begining of this month.
                pSelectedDate = DateAdd(DateInterval.Day, -1 * pSelectedDate.Day + 1, pSelectedDate)
            End If

            ' fs_FromDateString is set only in Month mode; in week mode it keeps whatever value it
            ' already had.
            fs_FromDateString = pSelectedDate
            If pMakeUSDATE = True Then fs_FromDateString = MakeUSDATE(fs_FromDateString, False)
        End If

        ' In month mode, with a start of 1 Mar, slot 2 runs from 1 Apr to 1 May minus one day,
        ' which is 30 Apr. In week mode, slot 2 runs from start + 7 to start + 13 days, so the
        ' weeks are contiguous and never overlap.
        For li_Count = 1 To fi_NumberofIntervals
            Select Case pMode
                Case "Month"
                    If pMakeUSDATE = True Then
                        pStartDate(li_Count) = MakeUSDATE(DateAdd(DateInterval.Month, li_Count - 1, pSelectedDate), False)
                        pEndDate(li_Count) = MakeUSDATE(DateAdd(DateInterval.Day, -1, _
                            DateAdd(DateInterval.Month, li_Count, pSelectedDate)), False)
                    Else
                        ' Without MakeUSDATE, each Date goes into the String array through
                        ' implicit conversion, which uses the current culture's date format.
                        pStartDate(li_Count) = DateAdd(DateInterval.Month, li_Count - 1, pSelectedDate)
                        pEndDate(li_Count) = DateAdd(DateInterval.Day, -1, _
                            DateAdd(DateInterval.Month, li_Count, pSelectedDate))
                    End If

                Case Else
                    If pMakeUSDATE = True Then
                        pStartDate(li_Count) = MakeUSDATE(DateAdd(DateInterval.Day, 7 * (li_Count - 1), pSelectedDate), False)
                        pEndDate(li_Count) = MakeUSDATE(DateAdd(DateInterval.Day, 7 * (li_Count) - 1, pSelectedDate), False)
                    Else
                        pStartDate(li_Count) = DateAdd(DateInterval.Day, 7 * (li_Count - 1), pSelectedDate)
                        pEndDate(li_Count) = DateAdd(DateInterval.Day, 7 * (li_Count) - 1, pSelectedDate)
                    End If

            End Select


        Next

        Return
    End Sub

    ''' <summary>
    ''' fp_fillCalView
    ''' Fill the cal view for allocation grid
    ''' </summary>

    Private Sub fp_fillCalView()

        ' Settings are loaded before the view-by dropdown is read. If the selected text matches
        ' neither custom label, no data is built, but the column index is still rebuilt.
        fp_GetCalViewUserSettings()

        If ddViewByCalView.SelectedItem.Text = Session("gs_Employee_CusLabels_0") Then
            'Build Calview data by Employee
            Call fp_fillCalViewByEmployee()
        ElseIf ddViewByCalView.SelectedItem.Text = Session("gs_Project_CusLabels_0") Then
            ' Build Calview data by Project
            Call fp_fillCalViewByProject()
        End If

        'Create a Dictionary Object and fill it with Column Indexes
        colCalViewGrid = gf_fillColumnIndexFromGrid(gridCalview)
    End Sub

    ''' <summary>
    ''' For each main-table row, sums "Actual Hours" of sub-table rows whose EID equals the row's
    ''' ID. When the sum differs from the main row's hours, an employee-group row takes the sum;
    ''' otherwise an "Other Tasks" sub row carries the difference. For example, main 40 and subs 30
    ''' + 5 give an Other Tasks row of 5. If the subs exceed the main figure, the difference is
    ''' negative.
    ''' </summary>
    Private Sub fp_AddMissingRows(ByRef pMaintable As DataTable, ByVal pSubTable As DataTable, ByVal pViewBy As String)
        Dim i As Integer, li_row As Integer

        Dim ls_ID As String
        Dim ls_Hours As String
        Dim lRow As DataRow
        Dim rows() As DataRow
        Dim total As Decimal
        Dim j As Integer
        Dim l_Matching As Boolean

        'If total actual hours by Employees/Projects is less than hours in activity level table then
        'insert a line called Other Tasks to get the correct total actual hours
        If pMaintable Is Nothing OrElse pMaintable.Rows.Count = 0 Then
            Return
        End If

        ' The ID is read the same way in both view modes; pViewBy only changes how group rows and
        ' new rows are handled.
        For i = 0 To pMaintable.Rows.Count - 1
            If pViewBy = "Project" Then
                ls_ID = pMaintable.Rows(i).Item("ID") & ""
            Else
                ls_ID = pMaintable.Rows(i).Item("ID") & ""
            End If
            ' A null value concatenated with "" becomes "", which is treated as 0 so that CDec
            ' below does not fail.
            ls_Hours = pMaintable.Rows(i).Item("Actual Hours") & ""
            If ls_Hours = "" Then
                ls_Hours = "0"
            End If
            ' If the sub-table is missing or empty, the loop stops at the first row and nothing is
            ' reconciled.
            If pSubTable IsNot Nothing AndAlso pSubTable.Rows.Count > 0 Then
                If pViewBy = "Project" Then
                    rows = pSubTable.Select("EID = '" & ls_ID & "'")
                Else
                    rows = pSubTable.Select("EID = '" & ls_ID & "'")
                End If
                ' The total is reset for every main row. A main row with no matching sub rows gets
                ' no Other Tasks line, whatever its hours.
                total = 0
                If rows IsNot Nothing AndAlso rows.Length > 0 Then
                    For j = 0 To rows.Length - 1
                        total += IIf(IsDBNull(rows(j).Item("Actual Hours")), 0, rows(j).Item("Actual Hours"))
                    Next j
                    If total <> CDec(ls_Hours) Then
                        l_Matching = False
                        ' Only in Employee mode, a row whose IsEmployeeGroup is -1 (VB True stored
                        ' as a number) has its own total overwritten instead of getting a filler
                        ' row.
                        If pViewBy = "Employee" AndAlso IsDBNull(pMaintable.Rows(i).Item("IsEmployeeGroup")) = False AndAlso pMaintable.Rows(i).Item("IsEmployeeGroup") = -1 Then
                            pMaintable.Rows(i).Item("Actual Hours") = total
                            l_Matching = True
                        End If
                        If Not l_Matching Then
                            ' The filler row adds hours only. SchHours and every WEEKn column are
                            ' zeroed, so the sub-table must have columns WEEK1 through WEEKn for
                            ' the current interval count.
                            lRow = pSubTable.NewRow
                            If pViewBy = "Project" Then
                                lRow.Item("EID") = ls_ID
                                lRow.Item("Name") = ""
                                lRow.Item("EmployeeTitle") = "Other Tasks"
                            Else
                                lRow.Item("EID") = ls_ID
                                lRow.Item("EmployeeTitle") = "Other Tasks"
                            End If
                            lRow.Item("Actual Hours") = CDec(ls_Hours) - total
                            lRow.Item("SchHours") = 0
                            For li_row = 1 To fi_NumberofIntervals
                                lRow.Item("WEEK" & CStr(li_row)) = 0
                            Next
                            pSubTable.Rows.Add(lRow)
                            ' Committing after each add leaves the new row in the Unchanged state
                            ' rather than Added.
                            pSubTable.AcceptChanges()
                        End If
                    End If
                End If
            Else
                Exit For
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Only the header row is handled. Header cells are located through colEmpControlDataGrid by
    ''' text built from session custom labels, so the grid headers must carry exactly those labels.
    ''' </summary>
    Private Sub gridEmpControlData_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) _
       Handles gridEmpControlData.ItemDataBound

        'ToolTips in Allocate Hrs and Units page
        If e.Item.ItemType = ListItemType.Header Then
            e.Item.Cells(colEmpControlDataGrid(Session("gs_Employee_CusLabels_0") & " ID")).ToolTip = "The ID of the " & Session("gs_Employee_CusLabels_0") & " you are allocating hours or units"
            e.Item.Cells(colEmpControlDataGrid(Session("gs_Project_CusLabels_0") & " ID")).ToolTip = "The ID of the " & Session("gs_Project_CusLabels_0") & " you are allocating hours or units"
            e.Item.Cells(colEmpControlDataGrid("ID")).ToolTip = Session("Activity_CustomLabel") & "/" & Session("EC_CustomLabel") & " for which you are defining units"

            'Number of hours/units label should include Activity/EC rather than only Activity
            e.Item.Cells(colEmpControlDataGrid("Units")).ToolTip = "The number of hours/units you expect the " & Session("gs_Employee_CusLabels_0") & " to spend on the selected " & Session("Activity_CustomLabel") & "/" & Session("EC_CustomLabel")

            'Adding tooltip for Expense checkbox
            e.Item.Cells(colEmpControlDataGrid(Session("EC_CustomLabel"))).ToolTip = "Whether an " & Session("EC_CustomLabel")
            e.Item.Cells(colEmpControlDataGrid("Group")).ToolTip = "Displays if the allocation is specified to an " & Session("gs_Employee_CusLabels_0") & " or " & Session("VNDRCustonLabel") & " group"

        End If

    End Sub

    ''' <summary>
    ''' In Edit mode, a permission flag that is present in ViewState and False makes its field
    ''' read-only. For the memo, it also makes the timestamp button show an alert and cancel the
    ''' click. An absent flag leaves the controls as they were. Outside Edit mode, both fields are
    ''' editable and the button inserts a timestamp in the session's date-time pattern.
    ''' </summary>
    Private Sub fp_ImplementUpdateSecurities()
        If CBool(ViewState("AllocationViewMode") = "Edit") Then
            If Not ViewState("Allocate_Update_PercentComplete") Is Nothing AndAlso CBool(ViewState("Allocate_Update_PercentComplete") = False) Then
                txtPercentComplete.ReadOnly = True
            End If
            If Not ViewState("Allocate_Update_Memo") Is Nothing AndAlso CBool(ViewState("Allocate_Update_Memo") = False) Then
                txtAllocateMemo.ReadOnly = True
                memoTimeStamp.Attributes.Add("onclick", "javascript:alert('You dont have proper permissions to update memo.');return false;")
            End If
        Else
            txtPercentComplete.ReadOnly = False
            txtAllocateMemo.ReadOnly = False
            memoTimeStamp.Attributes.Add("OnClick", "javascript:insertTimeStamp('txtAllocateMemo','" & Session("ShortDateTimePattern") & "');")
        End If
        ' The ViewState key contains a space after "To_", so whatever stores this flag must use
        ' exactly the same text.
        If Not ViewState("Allocate_Allow_Access_To_ Notifications") Is Nothing AndAlso CBool(ViewState("Allocate_Allow_Access_To_ Notifications") = False) Then
            ImgNotifications.Attributes.Add("onclick", "javascript:alert('You dont have proper permissions to view notifications.');return false;")
        Else
            ' The popup passes lineid.Value in the query string, so the hidden field must already
            ' hold the selected line for the link to target it.
            ImgNotifications.Attributes.Add("OnClick", "javascript: var win1=window.open('frmNotificationSubscribers.aspx?LineID=" & lineid.Value & "','Notification_Form','menubar=0,status=1,top=20,left=70,toolbar=0,width=680,height=550,scrollbars=0,resizable=0');win1.focus();return false;")
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the header-to-index dictionary so that handlers which look up cells by header text
    ''' can find them.
    ''' </summary>
    Private Sub gridEmpControlData_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
         Handles gridEmpControlData.Load

        'Create a Dictionary Object and fill it with Column Indexes
        colEmpControlDataGrid = gf_fillColumnIndexFromGrid(gridEmpControlData)

    End Sub

    ''' <summary>
    ''' Copies the selected allocation row into the edit controls and stores its keys in ViewState.
    ''' It then switches the buttons to update/delete mode and shows how many notifications the line
    ''' has.
    ''' </summary>
    Protected Sub grdEmployeeProjectData_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles gridEmpControlData.SelectedIndexChanged

        ' Identify the selected row and get values
        Dim Ldate As Date
        Dim lEndDate As Date
        Dim NumNotifications As Integer
        Dim lLineID As String
        ' for Allocate Units,hours security
        Dim chkExpense As CheckBox

        ' fp_ImplementUpdateSecurities reads this flag to decide which fields stay editable.
        Me.ViewState("AllocationViewMode") = "Edit"

        ImgNotifications.Visible = True

        'Populate Priority DD and Allocate Hrs and units securites here
        fp_fillPriorityCombo()
        ' The security routine runs again after the buttons are set further down, so its results
        ' override the enabled and visible states assigned there.
        fp_AllocateHrsAndUnitsSecurity(Session("gs_UserID"))

        ' An empty DataGrid cell renders as "&nbsp;", so that text marks a missing value.
        If Not IsDBNull(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Start Date")).Text) AndAlso _
           gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Start Date")).Text.Trim <> "&nbsp;" Then
            ' CDate parses the cell text in the current culture, and assigning the Date back to
            ' the textbox formats it the same way.
            Ldate = CDate(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Start Date")).Text)
            txtStartDate.Text = Ldate
        Else
            txtStartDate.Text = ""
        End If
        If Not IsDBNull(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("End Date")).Text) AndAlso _
           gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("End Date")).Text.Trim <> "&nbsp;" Then
            lEndDate = CDate(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("End Date")).Text)
            txtEndDate.Text = lEndDate
        Else
            txtEndDate.Text = ""
        End If
        ' When the End Date cell is blank, lEndDate keeps Date's default value and that is what
        ' is stored here.
        hdnEndDate.Value = lEndDate
        ' A blank date cell leaves that variable at Date's default, so no duration is stored. The
        ' duration counts both ends: 1 Mar to 3 Mar gives 2 + 1 = 3 days.
        If Ldate <> Nothing And lEndDate <> Nothing Then
            Me.ViewState("Duration") = DateDiff(DateInterval.Day, Ldate, lEndDate) + 1
        Else
            Me.ViewState("Duration") = Nothing
        End If
        ' The hidden lineid feeds the notifications popup and, wrapped in braces below, the
        ' notification count query.
        lineid.Value = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("LineID")).Text
        Me.ViewState("lineID") = lineid.Value
        txtEmployee.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid(Session("gs_Employee_CusLabels_0") & " ID")).Text
        Me.ViewState("EmployeeID") = txtEmployee.Text
        txtProject.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid(Session("gs_Project_CusLabels_0") & " ID")).Text
        Me.ViewState("ProjectID") = txtProject.Text
        Me.ViewState("ID") = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("ID")).Text

        If Not IsDBNull(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Delay(Days)")).Text) AndAlso _
           gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Delay(Days)")).Text.Trim <> "&nbsp;" Then
            ' A blank delay or percent shows as "0". The hidden copies keep the values loaded from
            ' the row.
            txtDelay.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Delay(Days)")).Text
        Else
            txtDelay.Text = "0"
        End If
        hdnDelay.Value = txtDelay.Text
        If Not IsDBNull(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("% Complete")).Text) AndAlso _
           gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("% Complete")).Text.Trim <> "&nbsp;" Then
            txtPercentComplete.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("% Complete")).Text
        Else
            txtPercentComplete.Text = "0"
        End If
        hdnPercentComplete.Value = txtPercentComplete.Text

        ' Priority "0" or a blank cell clears the selection. A real value is selected only when
        ' the dropdown has been given a DataSource.
        If gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Priority")).Text <> "0" AndAlso _
           gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Priority")).Text.Trim <> "&nbsp;" Then
            If Not ddPriority.DataSource Is Nothing Then
                ddPriority.SelectedValue = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Priority")).Text
            End If
        Else
            ddPriority.SelectedValue = ""
        End If

        'Populate the predecessor combo by project or by employee
        If ddViewBy.Text = Session("gs_Project_CusLabels_0").ToString Then
            Call fp_fillPredecessorCombo(txtProject.Text.Trim, False)
        ElseIf txtEmployee.Text <> "" Then
            Call fp_fillPredecessorCombo(txtEmployee.Text.Trim, False)
        End If
        If Not IsDBNull(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Predecessor Task")).Text) AndAlso _
           gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Predecessor Task")).Text.Trim <> "&nbsp;" Then
            If Not ddPredecessorTask.DataSource Is Nothing Then
                Dim lPredecessorItem As ListItem = ddPredecessorTask.Items.FindByValue(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Predecessor Task")).Text)
                ' If the stored predecessor is not in the list, the first item is selected rather
                ' than assigning a value that does not exist.
                If lPredecessorItem Is Nothing Then
                    ddPredecessorTask.SelectedIndex = 0
                Else
                    ddPredecessorTask.SelectedValue = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Predecessor Task")).Text
                End If
            End If
        Else
            ddPredecessorTask.SelectedValue = ""
        End If

        If gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("TextMemo")).Text.Trim <> "&nbsp;" Then
            ' The memo cell text goes through CRTF2Text before display.
            txtAllocateMemo.Text = CRTF2Text(gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("TextMemo")).Text.Trim)
        Else
            txtAllocateMemo.Text = ""
        End If
        ' for Allocate Units,hours security
        chkExpense = gridEmpControlData.SelectedItem.FindControl("chkIsExpense")
        ' If the row has no chkIsExpense control, FindControl returns Nothing and the activity
        ' fields and expense flag are left as they were.
        If Not chkExpense Is Nothing Then
            If chkExpense.Checked Then
                txtActivity.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("ID")).Text
                txtControlUnits.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Units")).Text
                hdnActivity.Value = "Expense"
                Obj_ProjCtrl2.IsExpense = True
            Else
                txtActivity.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("ID")).Text
                txtControlUnits.Text = gridEmpControlData.SelectedItem.Cells(colEmpControlDataGrid("Units")).Text
                hdnActivity.Value = "Activity"
                Obj_ProjCtrl2.IsExpense = False
            End If
        End If

        ' In edit mode the Save controls are disabled and hidden, and Update and Delete become
        ' available.
        btnSave.Enabled = False
        lnkSave.Enabled = False
        cmdUpdate.Enabled = True
        lnkUpdate.Enabled = True
        cmddelete.Enabled = True
        lnkDelete.Enabled = True

        cmdUpdate.Visible = True
        lnkUpdate.Visible = True
        btnSave.Visible = False
        lnkSave.Visible = False
        'for Allocate Units,hours security after edit
        fp_AllocateHrsAndUnitsSecurity(Session("gs_UserID"))

        'No of Notifications
        lLineID = lineid.Value
        ' The GUID literal depends on the provider: JET gets "{guid {id}}" and every other
        ' provider gets "{id}".
        If Session("gs_DataProvider").ToString.Trim.ToUpper = "JET" Then
            lLineID = "{guid {" & lLineID & "}}"
        Else
            lLineID = "{" & lLineID & "}"
        End If
        NumNotifications = gf_GetNotificationsCount(lLineID, NotificationType.Allocation, "")
        ' The tooltip shows the count when there is at least one notification, and otherwise
        ' invites adding one.
        If NumNotifications > 0 Then
            ImgNotifications.ToolTip = "This Allocation has " & NumNotifications & " Notification(s)"
        Else
            ImgNotifications.ToolTip = "Add Notifications"
        End If
        hdnMore.Value = 1
        postback.Value = 1
    End Sub

    ''' <summary>
    ''' Returns True when any allocation that names plineID as its predecessor starts on or before
    ''' this end date plus that row's delay. For example, with end 10 Mar and delay 2, a start of 12
    ''' Mar conflicts and 13 Mar does not. An empty end date, a non-GUID line ID or any exception
    ''' returns False.
    ''' </summary>
    Private Function fp_CheckConflict(ByVal plineID As String, ByVal pEndDate As String) As Boolean
        Dim loDt As DataTable
        Dim ls_Delay As String
        Dim ls_StartDate As String
        Dim ls_LineID As String
        Dim ls_EndDate As String
        Dim ls_SqlStatement As String
        Dim i As Integer
        Dim lg_LineID As Guid
        Try
            ls_LineID = plineID
            ls_EndDate = pEndDate

            If ls_EndDate = "" Then
                Return False
            End If

            ' Parsing into a Guid normalises its text, and only a valid GUID string is put into
            ' the SQL statement.
            If Not Guid.TryParse(ls_LineID, lg_LineID) Then
                Return False
            End If
            ls_LineID = lg_LineID.ToString()

            ls_SqlStatement = "SELECT PredecessorTask, StartDate, Delay FROM EmployeeProjectData WHERE PredecessorTask="

            ' SQL providers get the GUID as a quoted string; any other provider gets the {guid
            ' {...}} literal form.
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                ls_SqlStatement = ls_SqlStatement & "'" & ls_LineID & "';"
            Else
                ls_SqlStatement = ls_SqlStatement & "{guid {" & ls_LineID & "}};"
            End If

            loDt = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SqlStatement, True)

            If Not loDt Is Nothing AndAlso loDt.Rows.Count > 0 Then
                For i = 0 To loDt.Rows.Count - 1
                    ' A successor with no start date cannot conflict, so it is skipped.
                    If IsDBNull(loDt.Rows(i).Item("StartDate")) Or ls_EndDate = "" Then
                        Continue For
                    End If
                    ls_StartDate = loDt.Rows(i).Item("StartDate")
                    If IsDBNull(loDt.Rows(i).Item("Delay")) Then
                        ls_Delay = "0"
                    Else
                        ls_Delay = loDt.Rows(i).Item("Delay")
                    End If
                    ' Both dates are parsed with CDate in the current culture, and a null delay
                    ' counts as 0 days.
                    If DateAdd(DateInterval.Day, CInt(ls_Delay), CDate(ls_EndDate)) >= CDate(ls_StartDate) Then
                        loDt = Nothing
                        Return True
                    End If
                Next
            End If

            loDt = Nothing
            Return False
        Catch ex As Exception

            ' Any failure, such as a bad date or a query error, is reported as no conflict.
            Return False
        End Try


    End Function

End Class
End Namespace

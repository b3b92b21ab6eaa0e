' Serves the allocate hours and units page: it checks the session and permission, creates the data
' object, and on first load fills the drop-downs, session-cached lookup tables, labels and saved
' user settings. Delay handling runs in two steps that share page fields: fp_CheckIfDateChanged
' compares each visible box with its hidden copy and sets fb_EndDateChanged, fb_DelayChanged,
' fn_DelayValue and fb_TaskCompleted. fp_AdjustStartAndEndDateForDelay then reads those flags to
' move the start and end dates after the chosen predecessor task's end date, so the check must run
' first. fp_fillPredecessorCombo lists the tasks a task may follow.
Imports System.Web
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Mail.SmtpMail
Imports System.Web.UI.WebControls.Style
Imports System.Web.UI.WebControls.DataGrid
Imports System.Data.SqlClient
Imports CrystalDecisions
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports WebSuite.AJAXEngine
Imports System.Globalization
Imports System.Configuration.ConfigurationManager

Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits System.Web.UI.Page

#Region "Page_Load"
    ''' <summary>
    ''' Order matters: the session and permission checks end the response before any data object or
    ''' control is touched, and the later steps rely on the session values those checks confirm.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID no longer matches the current SessionID is treated as expired;
        ' Response.End stops the rest of the page from running.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
        ' Late-bound comparison turns a missing session flag into False, so an absent permission
        ' entry also denies access.
        If Session("MainSecurity_AllocateHoursAndUnits") = False Then
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If
        ' The data object is built only while the field is Nothing; provider "JET" selects the
        ' Access database type and any other provider selects SQL.
        If Obj_ProjCtrl2 Is Nothing Then
            If Session("gs_DataProvider").ToUpper = "JET" Then
                Obj_ProjCtrl2 = New WebSuite.BQWS_EmployeeProjectData.EmployeeProjectData(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
            Else
                Obj_ProjCtrl2 = New WebSuite.BQWS_EmployeeProjectData.EmployeeProjectData(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
            End If
        End If
        gp_AddGlobalClientVar(Me.Page)
        ' Runs on every request, postbacks included, so the hour and week totals start again from
        ' zero each time.
        fp_ResetViewstates()
        If Not Page.IsPostBack Then
            'Page Culture
            currentDateCulture.Value = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower()
            ' Builds the client-side date mask from the culture, e.g. "M/d/yyyy" becomes
            ' "m/d/yyyy" and then "m/d/yy".
            currentDateCulture.Value = currentDateCulture.Value.Replace("yyyy", "yy")
            fp_fillPriorityCombo()
            ' Runs before fp_FillDataTable, which reads ViewState("AllowAddNew") to enable the
            ' save controls.
            fp_AllocateHrsAndUnitsSecurity(Session("gs_UserID"))
            fp_FillDataTable()
            fp_ControlAttributes()
            ' The items hold the custom label texts, so the label text is also the value; later
            ' code tells the view mode by comparing ddViewBy.Text with these session labels.
            ddViewBy.Items.Add(Session("gs_Project_CusLabels_0"))
            ddViewBy.Items.Add(Session("gs_Employee_CusLabels_0"))
            ddViewBy.SelectedValue = Session("gs_Project_CusLabels_0").ToString
            ddViewByCalView.Items.Add(Session("gs_Project_CusLabels_0")) 'agregar proyecto
            ddViewByCalView.Items.Add(Session("gs_Employee_CusLabels_0"))
            ddViewByCalView.SelectedValue = Session("gs_Employee_CusLabels_0").ToString
            ' Per-user settings with default "0", converted to Boolean for the check boxes.
            chk_Conflict.Checked = gf_GetSettings(Session("cnGlobal"), "CHECK_CONFLICT_ALLOCATE", "0", True, Session("gs_UserID").ToUpper)
            chk_Vendor.Checked = gf_GetSettings(Session("cnGlobal"), "CHECK_SHOW_VENDOR_ALLOCATE", "0", True, Session("gs_UserID").ToUpper)
            ' Calls the change handler directly, with no sender, so a saved vendor setting takes
            ' effect on first load just as a user click would.
            If chk_Vendor.Checked = True Then
                chk_Vendor_CheckedChanged(Nothing, Nothing)
            End If
            txtPeriodIncluding.Text = Now.Date
            fp_GetCalViewUserSettings()
            ' Marks the allocation form as being in new-entry mode for later postbacks.
            ViewState("AllocationViewMode") = "New"
            fp_ImplementCustomLabels()

            ' A link from the employee screen (FromEmployee=True plus EmployeeID) opens the page
            ' in employee view for that employee and runs the same handler as a manual view
            ' change.
            If Not Request.QueryString().Item("FromEmployee") Is Nothing Then
                If Request.QueryString().Item("FromEmployee") = "True" Then
                    Me.txtEmployee.Text = Request.QueryString().Item("EmployeeID")
                    Me.ddViewBy.SelectedValue = Session("gs_Employee_CusLabels_0").ToString
                    ddViewBy_SelectedIndexChanged(Nothing, Nothing)
                End If
            End If
        Else
            ' Lets client script tell a postback from a first load.
            postback.Value = 1
        End If
        ' Saved on every request, after fp_GetCalViewUserSettings restored the values on the first
        ' load.
        fp_SaveCalViewUserSettings()

        ' Stored in the session so a page returned to later can restore the same view mode.
        Session("ViewbyReturn") = ddViewBy.Text
        If ddViewBy.Text = Session("gs_Project_CusLabels_0") Then
            txtProject.Focus()
        ElseIf ddViewBy.Text = Session("gs_Employee_CusLabels_0") Then
            txtEmployee.Focus()
        End If

        ' A missing form field compares equal to Nothing, so only an explicit "1" posted by the
        ' client triggers the dependent-task update.
        If Request.Form("hid_UpdateDependentTasks") <> Nothing AndAlso Request.Form("hid_UpdateDependentTasks") = "1" Then
            fp_ChangePredecessorTask()
        End If
        ImgNotifications.Visible = False
    End Sub
#End Region

#Region "fp_ResetViewstates"
    ''' <summary>
    ''' Zeroes the ViewState accumulators for actual and scheduled hours and the seven week columns.
    ''' </summary>
    Private Sub fp_ResetViewstates()
        ViewState("Actualhours") = 0
        ViewState("Scheduledhours") = 0
        ViewState("Week1") = 0
        ViewState("Week2") = 0
        ViewState("Week3") = 0
        ViewState("Week4") = 0
        ViewState("Week5") = 0
        ViewState("Week6") = 0
        ViewState("Week7") = 0
    End Sub
#End Region

#Region "Private sub for AllocateDateChanged"
    ''' <summary>
    ''' Each hidden field holds the earlier value of its visible box. fb_EndDateChanged and
    ''' fb_TaskCompleted are only ever set to True here, never cleared.
    ''' </summary>
    Private Sub fp_CheckIfDateChanged()
        If txtEndDate.Text <> hdnEndDate.Value Then
            fb_EndDateChanged = True
        End If

        ' Strings are compared first and then numbers, with blank counted as 0: hidden "2" and
        ' text "5" give fn_DelayValue 3. Hidden "" and text "0" differ as strings but give 0, so
        ' fb_DelayChanged is False.
        If hdnDelay.Value <> txtDelay.Text.Trim Then
            Dim ln_DelayTxt As Integer
            Dim ln_DelayHdn As Integer

            If hdnDelay.Value.Trim = "" Then
                ln_DelayHdn = 0
            Else
                ln_DelayHdn = CInt(hdnDelay.Value)
            End If

            If txtDelay.Text.Trim = "" Then
                ln_DelayTxt = 0
            Else
                ln_DelayTxt = CInt(txtDelay.Text.Trim)
            End If

            fn_DelayValue = ln_DelayTxt - ln_DelayHdn

            If fn_DelayValue = 0 Then
                fb_DelayChanged = False
            Else
                fb_DelayChanged = True
            End If
        End If
        ' Only a changed, non-blank value counts; "100" or more marks the task complete.
        If hdnPercentComplete.Value <> txtPercentComplete.Text.Trim Then
            If txtPercentComplete.Text.Trim <> "" Then
                If CDbl(txtPercentComplete.Text.Trim) >= 100 Then
                    fb_TaskCompleted = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the end date of the task with the given LineID as text from a scalar query.
    ''' </summary>
    Private Function ff_getTaskEndDate(ByVal ls_TaskID As String) As String
        Dim ls_sql As String
        Dim ls_EndDate As String
        ls_sql = "SELECT  EndDate FROM EmployeeProjectData WHERE LineID="

        If Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
            ' Doubling single quotes keeps the ID a valid SQL string literal.
            ls_sql = ls_sql & "'" & Replace(ls_TaskID, "'", "''") & "';"
        Else
            Dim lo_TaskGuid As Guid
            ' Under Jet the ID must parse as a GUID, which is then written as a {guid {...}}
            ' literal; anything else returns an empty string without querying.
            If Not Guid.TryParse(ls_TaskID, lo_TaskGuid) Then
                Return String.Empty
            End If
            ls_sql = ls_sql & "{guid {" & lo_TaskGuid.ToString("D") & "}};"
        End If

        ls_EndDate = gf_ExecuteQueryScalar(ls_sql, Session("cnGlobal"))
        Return ls_EndDate
    End Function

    ''' <summary>
    ''' Acts only when fp_CheckIfDateChanged found a non-zero delay change and a predecessor is
    ''' selected. Start is predecessor end + txtDelay, and end is predecessor end + txtDelay +
    ''' Duration. The ByRef date strings and the form boxes receive the results.
    ''' </summary>
    Private Sub fp_AdjustStartAndEndDateForDelay(ByRef Obj_ProjCtrl2 As WebSuite.BQWS_EmployeeProjectData.EmployeeProjectData, ByRef ls_StartDate As String, ByRef ls_EndDate As String)

        Dim ln_Delay As Integer
        Dim ln_Duration As Integer
        Dim ls_NewEndDate As String
        Dim ls_PredecessorTaskEndDate As String
        Dim ls_NewStartDate As String

        If fb_DelayChanged Then
            If fn_DelayValue <> 0 Then
                ' The full txtDelay value is used as the offset, not the difference held in
                ' fn_DelayValue.
                If ddPredecessorTask.SelectedValue <> "" Then
                    ls_PredecessorTaskEndDate = ff_getTaskEndDate(ddPredecessorTask.SelectedValue)
                    If txtDelay.Text = "" Then
                        ln_Delay = 0
                    Else
                        ln_Delay = CInt(txtDelay.Text)
                    End If
                Else
                    ' With no predecessor the end date stays empty or unset; both compare equal to
                    ' "" under VB string rules, so no dates move.
                    If txtStartDate.Text <> "" Then
                        ls_PredecessorTaskEndDate = ""
                    End If
                End If
                ' A missing or non-numeric Duration counts as zero days.
                If IsNumeric(ViewState("Duration")) Then
                    ln_Duration = CInt(ViewState("Duration"))
                Else
                    ln_Duration = 0
                End If

                If ls_PredecessorTaskEndDate <> "" Then
                    ls_NewStartDate = DateAdd(DateInterval.Day, ln_Delay, CDate(ls_PredecessorTaskEndDate))
                    ' Weekend starts roll forward: Saturday gets two days and lands on Monday, so
                    ' the Sunday check after it cannot fire again. E.g. predecessor ends Friday,
                    ' delay 1 gives Saturday and then Monday.
                    If CDate(ls_NewStartDate).DayOfWeek = DayOfWeek.Saturday Then
                        ls_NewStartDate = DateAdd(DateInterval.Day, 2, CDate(ls_NewStartDate))
                    End If
                    If CDate(ls_NewStartDate).DayOfWeek = DayOfWeek.Sunday Then
                        ls_NewStartDate = DateAdd(DateInterval.Day, 1, CDate(ls_NewStartDate))
                    End If
                    ' The end is counted from the predecessor end, not from the shifted start:
                    ' Friday, delay 1, duration 3 gives Tuesday, which needs no weekend shift.
                    ls_NewEndDate = DateAdd(DateInterval.Day, ln_Delay + ln_Duration, CDate(ls_PredecessorTaskEndDate))
                    If CDate(ls_NewEndDate).DayOfWeek = DayOfWeek.Saturday Then
                        ls_NewEndDate = DateAdd(DateInterval.Day, 2, CDate(ls_NewEndDate))
                    End If
                    If CDate(ls_NewEndDate).DayOfWeek = DayOfWeek.Sunday Then
                        ls_NewEndDate = DateAdd(DateInterval.Day, 1, CDate(ls_NewEndDate))
                    End If
                    If ls_NewStartDate <> "" Then
                        Me.txtStartDate.Text = ls_NewStartDate
                        ls_StartDate = ls_NewStartDate
                        ' Obj_ProjCtrl2 here is the ByRef parameter, which hides the page field of
                        ' the same name.
                        Obj_ProjCtrl2.StartDate = ls_StartDate
                    Else
                        Me.txtStartDate.Text = ""
                    End If
                    If ls_NewEndDate <> "" Then
                        Me.txtEndDate.Text = ls_NewEndDate
                        ls_EndDate = ls_NewEndDate
                        Obj_ProjCtrl2.EndDate = ls_EndDate
                    Else
                        Me.txtEndDate.Text = ""
                    End If
                    ' Tells later save logic that the end date moved even though the user did not
                    ' edit it.
                    fb_EndDateChanged = True
                End If
            End If
            ' Cleared whenever it was set, so a second call does nothing until
            ' fp_CheckIfDateChanged runs again.
            fb_DelayChanged = False
        End If
    End Sub

#End Region

#Region "fp_ImplementCustomLabels"
    ''' <summary>
    ''' Grid headers are set by fixed column position 2 to 6, so reordering the grid columns needs
    ''' these indexes changed too.
    ''' </summary>
    Private Sub fp_ImplementCustomLabels()
        'Custom Label Headings for Employee ID and Project ID
        lblEmployeeID.Text = Session("gs_Employee_CusLabels_0") & " ID:"
        lblProjectID.Text = Session("gs_Project_CusLabels_0") & " ID:"
        chk_Vendor.Text = "Show " & Session("VNDRCustonLabel")
        With gridEmpControlData
            .Columns(2).HeaderText = Session("gs_Employee_CusLabels_0") & " ID"
            .Columns(3).HeaderText = Session("gs_Project_CusLabels_0") & " ID"
            .Columns(4).HeaderText = "ID"
            .Columns(5).HeaderText = "Units"
            .Columns(6).HeaderText = " " & Session("EC_CustomLabel")
        End With
    End Sub
#End Region

#Region "fp_ControlAttributes"
    Private Sub fp_ControlAttributes()
        ' Both help controls open Allocate.htm through client-side DisplayHelp; the button returns
        ' false so no postback happens.
        btnHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Allocate.htm','false'); return false;")
        lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Allocate.htm','false')")
        ' The save controls post back only when formValidation returns true.
        btnSave.Attributes.Add("onclick", "javascript:return formValidation();")
        lnkSave.Attributes.Add("onclick", "javascript:return formValidation();")
        ' Shows the allocation tab as selected and the calendar tab as not selected.
        pnlAllocationView.CssClass = "BQTabElementInsideSelected"
        pnlCalView.CssClass = "BQTabElementInside"
    End Sub
#End Region

#Region "Fill Data Table"
    ''' <summary>
    ''' Loads the cached lookup tables into the session: projects into ProjCtrl2Proj, items into
    ''' ProjCtrl2Act and employees or vendors into ProjCtrl2EV. It also clears the entry boxes.
    ''' </summary>
    Private Sub fp_FillDataTable()
        Dim lo_AJX_GetDataTables As WebSuite.AJAXEngine.GetDataTables = Nothing
        If Session("gs_DataProvider").ToUpper() = "JET" Then
            lo_AJX_GetDataTables = New WebSuite.AJAXEngine.GetDataTables(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            lo_AJX_GetDataTables = New WebSuite.AJAXEngine.GetDataTables(Session("cnGlobal"), BQENUMS.BQWS_DataBaseType.SQL)
        End If
        lo_AJX_GetDataTables.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
        ' Three cases for the project list: employee view uses ProjIdSelecte as the employee ID.
        ' Other users get the controlled project list, narrowed by the employee-control and
        ' view-all settings. SUPERVISOR gets every active project.
        If ddViewBy.Text = Session("gs_Employee_CusLabels_0").ToString() Then
            lo_AJX_GetDataTables.CurrentEmployeeID = Session("ProjIdSelecte").ToString().Trim()
            Session("ProjCtrl2Proj") = lo_AJX_GetDataTables.GetDataTable(BQENUMS.BQWS_TableName.ControlProject, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ProjectControl, "", 999)
        ElseIf Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
            lo_AJX_GetDataTables.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
            lo_AJX_GetDataTables.CurrentEmployeeID = txtEmployee.Text.Trim()
            lo_AJX_GetDataTables.CurrentUserLoggedIn = Session("gs_UserID").ToString()
            lo_AJX_GetDataTables.SkipEmployeeControl = CBool(Session("Allocate_EmployeeControl"))
            lo_AJX_GetDataTables.RestrictToManager = CBool(Session("Allocate_AllowViewAllProjects"))
            Session("ProjCtrl2Proj") = lo_AJX_GetDataTables.GetDataTable(BQENUMS.BQWS_TableName.ControlProject, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ProjectControl, "", 999)
        Else
            Session("ProjCtrl2Proj") = lo_AJX_GetDataTables.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
        End If

        ' Makes sure ProjIdSelecte holds a string before gf_GetProjectCtrlItems reads it below.
        If Not Session("ProjIdSelecte") Is Nothing Then
            lo_AJX_GetDataTables.CurrentProjectID = Session("ProjIdSelecte").ToString().Trim()
        Else
            Session("ProjIdSelecte") = String.Empty
        End If

        ' Project control is switched on when gf_GetProjectCtrlItems returns any non-blank text
        ' for the selected project.
        If gf_GetProjectCtrlItems(1, Session("ProjIdSelecte").ToString.Trim, Session("cnGlobal")).Trim <> "" Then
            lo_AJX_GetDataTables.ProjectControl = True
        Else
            lo_AJX_GetDataTables.ProjectControl = False
        End If
        lo_AJX_GetDataTables.GetAllEmployeeData = True

        txtActivity.Text = String.Empty
        txtEmployee.Text = String.Empty
        txtControlUnits.Text = String.Empty
        txtControlUnits.Text = String.Empty
        ' Save stays disabled unless ViewState("AllowAddNew") is True.
        btnSave.Enabled = ViewState("AllowAddNew")
        lnkSave.Enabled = ViewState("AllowAddNew")
        If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
            lo_AJX_GetDataTables.CurrentProjectID = Session("gs_UserID").ToString()
            lo_AJX_GetDataTables.CurrentUserLoggedIn = Session("gs_UserID").ToString()
            If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ' SkipEmployeeControl is forced to False only when the session setting is the text
                ' "False"; otherwise it keeps whatever was set earlier.
                If Session("Allocate_EmployeeControl") = "False" Then
                    lo_AJX_GetDataTables.SkipEmployeeControl = False
                End If
            Else
                lo_AJX_GetDataTables.SkipEmployeeControl = True
            End If
            Session("ProjCtrl2Act") = lo_AJX_GetDataTables.GetDataTable(BQENUMS.BQWS_TableName.Items, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ProjectControl, "", 999)
            ' Both branches fill the same two session keys; only the order of the calls differs.
            Session("ProjCtrl2EV") = fp_GetEmpVenWithGroups()
        Else
            Session("ProjCtrl2EV") = fp_GetEmpVenWithGroups()
            Session("ProjCtrl2Act") = lo_AJX_GetDataTables.GetDataTable(BQENUMS.BQWS_TableName.Items, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ProjectControl, "", 999)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' An empty pID leaves the drop-down as it was. Any error inside is caught and shown to the
    ''' user.
    ''' </summary>
    Private Sub fp_fillPredecessorCombo(ByVal pID As String, Optional ByVal lb_OnNew As Boolean = False)
        Dim lds_PredecessorList As DataTable = Nothing
        Dim lo_RowNew As DataRow = Nothing
        Try
            If pID <> "" Then
                Dim ls_sql As String
                Dim ls_RemoveRecursiveData As String = ""
                Dim ls_ProjectOrEmployee As String
                Dim ls_GUIDFix As String

                'Code added regarding OTS-5766

                If ViewState("lineID") IsNot Nothing AndAlso ViewState("lineID") <> "" Then
                    'This will ensure that when the Task's parent task field is set to itself, the Task doesn't disappear from  
                    'Parent Dropdown list and doesn't give a crash on the "List Pane" of Reports when users select  
                    'the Task using Sub-Report in Custom BI Reports
                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        ' The task's own LineID is written as a SQL string literal or a Jet GUID
                        ' literal to match the provider.
                        ls_GUIDFix = "'" & ViewState("lineID") & "'"
                    Else
                        ls_GUIDFix = "{guid {" & ViewState("lineID") & "}}"
                    End If
                    'OTS-5838
                    fp_GetTaskIDsRecursively(ls_GUIDFix, ls_RemoveRecursiveData)
                    ' Builds a comma-separated exclusion list, e.g. "'a','b'" followed by ",'c'"
                    ' for the task itself.
                    If ls_RemoveRecursiveData = "" Then
                        ls_RemoveRecursiveData &= ls_GUIDFix
                    Else
                        ls_RemoveRecursiveData = ls_RemoveRecursiveData & "," & ls_GUIDFix
                    End If
                End If

                ' Filters tasks by project or by employee, following the current view mode.
                If ddViewBy.SelectedValue = Session("gs_Project_CusLabels_0").ToString Then
                    ls_ProjectOrEmployee = "ProjectID"
                Else
                    ls_ProjectOrEmployee = "EmployeeID"
                End If

                ' The UNION joins the tasks matching pID with every task they name as predecessor,
                ' even one outside pID, so a current predecessor stays selectable. TaskID reads
                ' "Project | Employee | ID | units", and REPLACE strips the padding that STR adds.
                If Session("gs_DataProvider").ToUpper = "SQL" Then
                    ls_sql = "SELECT * FROM ("

                    ls_sql &= "SELECT LineID,ProjectID,EmployeeID,ID,Units,[Description],StartDate,EndDate,PredecessorTask,PercentComplete,"
                    ls_sql &= "(ProjectID + ' | ' + EmployeeID+ ' | ' +ID+ ' | ' + REPLACE(str(units),' ','')) AS TaskID FROM EmployeeProjectData where " & ls_ProjectOrEmployee & " ='" & Replace(pID, "'", "''") & "' "
                    ls_sql &= " UNION "
                    ls_sql &= " SELECT e1.LineID,e1.ProjectID,e1.EmployeeID,e1.ID,e1.Units,e1.[Description],e1.StartDate,e1.EndDate,e1.PredecessorTask,e1.PercentComplete,"
                    ls_sql &= " (ProjectID + ' | ' + EmployeeID+ ' | ' +ID+ ' | ' + REPLACE(str(units),' ','')) AS TaskID from EmployeeProjectData  e1 "
                    ls_sql &= " INNER JOIN (SELECT PredecessorTask FROM EmployeeProjectData where " & ls_ProjectOrEmployee & " ='" & Replace(pID, "'", "''") & "' "
                    ls_sql &= ")x ON x.predecessortask=e1.lineid "
                    ' lb_OnNew leaves out the NOT IN filter; otherwise the exclusion list built
                    ' above is inserted as is.
                    If lb_OnNew = True Then
                        ls_sql &= ")A;"
                    Else
                        ls_sql &= ")A WHERE A.lineid NOT IN(" + ls_RemoveRecursiveData + ");"
                    End If
                Else
                    ls_sql = "SELECT * FROM ("

                    ls_sql &= "SELECT LineID,ProjectID,EmployeeID,ID,Units,Description,StartDate,EndDate,PredecessorTask,PercentComplete,"
                    ls_sql &= "(ProjectID + ' | ' + EmployeeID+ ' | ' +ID+ ' | ' + str(units)) AS TaskID FROM EmployeeProjectData where " & ls_ProjectOrEmployee & " ='" & Replace(pID, "'", "''") & "' "
                    ls_sql &= " UNION "
                    ls_sql &= " SELECT e1.LineID,e1.ProjectID,e1.EmployeeID,e1.ID,e1.Units,e1.Description,e1.StartDate,e1.EndDate,e1.PredecessorTask,e1.PercentComplete,"
                    ls_sql &= " (ProjectID + ' | ' + EmployeeID+ ' | ' +ID+ ' | ' + str(units)) AS TaskID from EmployeeProjectData  e1 "
                    ls_sql &= " INNER JOIN (SELECT PredecessorTask FROM EmployeeProjectData where " & ls_ProjectOrEmployee & " ='" & Replace(pID, "'", "''") & "' "
                    ls_sql &= ")x ON x.predecessortask=e1.lineid "
                    If lb_OnNew = True Then
                        ls_sql &= ")A;"
                    Else
                        ls_sql &= ")A WHERE A.lineid NOT IN(" + ls_RemoveRecursiveData + ");"
                    End If
                End If
                lds_PredecessorList = gf_GetDataTable2(Session("cnGlobal"), ls_sql, True)
                ddPredecessorTask.DataSource = lds_PredecessorList
                lo_RowNew = lds_PredecessorList.NewRow()
                ' Column 10 is TaskID, the eleventh column selected; the blank first row gives an
                ' empty value, which fp_AdjustStartAndEndDateForDelay reads as no predecessor.
                lo_RowNew.Item(10) = ""
                lds_PredecessorList.Rows.InsertAt(lo_RowNew, 0)
                ddPredecessorTask.DataTextField = "TaskID"
                ddPredecessorTask.DataValueField = "LineID"
                ddPredecessorTask.DataBind()
            End If
        Catch ex As Exception
            ' Errors go to gp_ExceptionHandler, and the drop-down keeps whatever it held before.
            gp_ExceptionHandler(ex, True)
        Finally
            ' Disposing after DataBind is harmless because binding has already copied the rows
            ' into the list items.
            If lds_PredecessorList IsNot Nothing Then
                lds_PredecessorList.Dispose()
            End If
            If lds_PredecessorList IsNot Nothing Then
                lds_PredecessorList = Nothing
            End If
            If lds_PredecessorList IsNot Nothing Then
                lo_RowNew = Nothing
            End If
        End Try
    End Sub

End Class

End Namespace

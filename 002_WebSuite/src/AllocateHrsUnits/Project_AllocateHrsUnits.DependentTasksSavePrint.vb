' Partial page code for allocating hours and units to tasks. It reschedules the chain of tasks
' that depend on an edited task, resets the entry form to add mode, saves a new allocation and
' opens allocation reports. fp_ChangePredecessorTask gets its list of dependents from
' fp_GetTaskIDsRecursively, which formats each LineID with GetDataColumn. fp_SaveAllocation fills
' Obj_ProjCtrl2 from the form, inserts it and then calls fp_New. All database work goes through
' Session("cnGlobal"), and Session("gs_DataProvider") chooses between quoted-string literals and
' "{guid {...}}" / #date# literals in every SQL string built here.
#Region " Imports .."

Imports System
Imports System.data
Imports System.data.OleDb
Imports System.web
#End Region

Namespace AllocateHrsUnits
    Partial Public Class Project_AllocateHrsUnits
        Inherits System.Web.UI.Page

#Region "Declarations.."
        ''' <summary>
        ''' Data object that fp_SaveAllocation fills from the form and inserts with InsertRecord. It
        ''' must hold an instance before that method runs, because the method only sets properties
        ''' on it.
        ''' </summary>
        Private Obj_ProjCtrl2 As BQWS_EmployeeProjectData.EmployeeProjectData

#End Region

#Region "Function :- fp_ChangePredecessorTask."
        ''' <summary>
        ''' Pushes forward every task that depends, directly or through a chain, on the task in
        ''' ViewState("lineID"). A dependent starts Delay + 1 days after its predecessor's end, is
        ''' moved off a weekend, and keeps its previous length in calendar days. Any exception ends
        ''' the pass and is shown to the user; updates already executed stay in place.
        ''' </summary>
        Private Sub fp_ChangePredecessorTask()
            Dim dt As DataTable
            Dim ls_ID As String
            Dim ls_DependentList As String
            Dim ls_SQLStmt As String
            Dim ls_EndDate As String
            Dim la_IDs() As String
            Dim li_Cnt As Integer
            Dim ls_Intervel As String
            Dim ls_EstCaluDate As String
            Dim ls_EnrtyDate As String
            Dim li_Cnt1 As Integer
            Dim ls_CalEndDate As String
            Dim ls_CalIntervel As String
            Dim ls_EntryEndDate As String
            Try

                ' ls_ID stays unset unless ViewState holds a non-empty lineID.
                If ViewState("lineID") IsNot Nothing Then
                    If ViewState("lineID") <> "" Then
                        If Session("gs_DataProvider").ToUpper = "SQL" Then
                            ' The literal format must match GetDataColumn, because
                            ' fp_GetTaskIDsRecursively puts this value and its own results into
                            ' the same IN list and the same duplicate check.
                            ls_ID = "'" & Replace(ViewState("lineID"), "'", "''") & "'"
                        Else
                            ls_ID = "{guid {" & ViewState("lineID") & "}}"
                        End If
                    End If
                End If


                ' The list is built level by level: direct dependents first, then their
                ' dependents. A task therefore comes after its predecessor, so the end-date query
                ' below reads a predecessor date that this loop has already moved.
                fp_GetTaskIDsRecursively(ls_ID, ls_DependentList)
                ' Each entry is already a provider-formatted literal, so it goes straight into the
                ' WHERE clauses below without more quoting.
                la_IDs = ls_DependentList.Split(",")

                For li_Cnt = 0 To la_IDs.Length - 1
                    ls_SQLStmt = "SELECT p.EndDate FROM EmployeeProjectData c INNER JOIN EmployeeProjectData p "
                    ls_SQLStmt = ls_SQLStmt & "ON c.PredecessorTask = p.LineID "
                    ls_SQLStmt = ls_SQLStmt & "WHERE c.LineID = " & la_IDs(li_Cnt) & ";"
                    ' This self-join reads the end date of the task's predecessor. An empty result
                    ' skips the task entirely.
                    ls_EndDate = mdlGDataAccess.gf_ExecuteQueryScalar(ls_SQLStmt, Session("cnGlobal"))
                    If ls_EndDate <> "" Then
                        ls_SQLStmt = "SELECT LineID, StartDate, EndDate, Delay FROM EmployeeProjectData WHERE LineID = " & la_IDs(li_Cnt)
                        dt = mdlGDataAccess.gf_GetDataTable2(Session("cnGlobal"), ls_SQLStmt, True)
                        If dt IsNot Nothing Then
                            If dt.Rows.Count > 0 Then
                                For li_Cnt1 = 0 To dt.Rows.Count - 1
                                    If Not (IsDBNull(dt.Rows(li_Cnt1).Item("Delay"))) Then
                                        ' A null Delay counts as zero, so the task starts the day
                                        ' after its predecessor ends.
                                        ls_Intervel = dt.Rows(li_Cnt1).Item("Delay")
                                    Else
                                        ls_Intervel = "0"
                                    End If

                                    If Not (IsDBNull(dt.Rows(li_Cnt1).Item("StartDate"))) Then
                                        ls_EnrtyDate = dt.Rows(li_Cnt1).Item("StartDate")
                                    Else
                                        ls_EnrtyDate = ""
                                    End If

                                    If ls_EnrtyDate <> "" Then
                                        If Not (IsDBNull(dt.Rows(li_Cnt1).Item("EndDate"))) Then
                                            ls_EntryEndDate = dt.Rows(li_Cnt1).Item("EndDate")
                                        Else
                                            ls_EntryEndDate = ""
                                        End If

                                        If ls_EntryEndDate <> "" Then
                                            ' This is the task's old length in calendar days, kept
                                            ' so the end date can be moved by the same amount. A
                                            ' negative span (end before start) is clamped to 0, so
                                            ' the new end equals the new start. It is computed
                                            ' only when an end date exists.
                                            ls_CalIntervel = DateDiff(DateInterval.Day, CDate(ls_EnrtyDate), CDate(ls_EntryEndDate))
                                            If CInt(ls_CalIntervel) < 0 Then
                                                ls_CalIntervel = "0"
                                            End If
                                        End If


                                        ' For example, if the predecessor ends on a Thursday and
                                        ' Delay is 1, the new start is Thursday + 2 days, which is
                                        ' a Saturday.
                                        ls_EstCaluDate = DateAdd(DateInterval.Day, CInt(ls_Intervel) + 1, CDate(ls_EndDate))
                                        ' Tasks are only pushed later, never pulled earlier. If
                                        ' the computed start is on or before the current start,
                                        ' the row is left unchanged.
                                        If CDate(ls_EstCaluDate) > CDate(ls_EnrtyDate) Then

                                            ' The Saturday check runs before the Sunday check, so
                                            ' Saturday + 2 lands on Monday and the Sunday test
                                            ' then fails. A computed Sunday moves 1 day to Monday.
                                            ' In the example above, the Saturday start becomes
                                            ' Monday.
                                            If CDate(ls_EstCaluDate).DayOfWeek = DayOfWeek.Saturday Then
                                                ls_EstCaluDate = DateAdd(DateInterval.Day, 2, CDate(ls_EstCaluDate))
                                            End If

                                            If CDate(ls_EstCaluDate).DayOfWeek = DayOfWeek.Sunday Then
                                                ls_EstCaluDate = DateAdd(DateInterval.Day, 1, CDate(ls_EstCaluDate))
                                            End If

                                            If ls_EntryEndDate <> "" Then
                                                ' The end is the new start plus the old length. A
                                                ' task that was 4 days long and now starts on a
                                                ' Monday ends on Friday. An end that falls on a
                                                ' weekend is moved to Monday the same way as the
                                                ' start.
                                                ls_CalEndDate = DateAdd(DateInterval.Day, CInt(ls_CalIntervel), CDate(ls_EstCaluDate))
                                                If CDate(ls_CalEndDate).DayOfWeek = DayOfWeek.Saturday Then
                                                    ls_CalEndDate = DateAdd(DateInterval.Day, 2, CDate(ls_CalEndDate))
                                                End If

                                                If CDate(ls_CalEndDate).DayOfWeek = DayOfWeek.Sunday Then
                                                    ls_CalEndDate = DateAdd(DateInterval.Day, 1, CDate(ls_CalEndDate))
                                                End If
                                            End If



                                            ' Taken raw from the row, not from la_IDs, because
                                            ' each branch below wraps it in its own literal
                                            ' format.
                                            ls_ID = dt.Rows(li_Cnt1).Item("LineID").ToString
                                            If Session("gs_DataProvider").ToUpper = "SQL" Then
                                                ' Both branches stamp LastUpdated with the current
                                                ' UTC time. The SQL branch writes it as an ISO
                                                ' string; the other branch writes it as a decimal
                                                ' date. EndDate is written only when the task had
                                                ' one.
                                                ls_SQLStmt = "UPDATE EmployeeProjectData Set StartDate = '" & MakeUSDATE(CDate(ls_EstCaluDate), False) & "' "
                                                If ls_EntryEndDate <> "" Then
                                                    ls_SQLStmt = ls_SQLStmt & ", EndDate = '" & MakeUSDATE(CDate(ls_CalEndDate), False) & "' "
                                                End If
                                                ls_SQLStmt = ls_SQLStmt & ", LastUpdated='" & gf_ConvertDateToISOFormat(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & "'"
                                                ls_SQLStmt = ls_SQLStmt & " WHERE LineID = '" & ls_ID & "';"
                                            Else
                                                ls_SQLStmt = "UPDATE EmployeeProjectData Set StartDate = #" & MakeUSDATE(CDate(ls_EstCaluDate), False) & "# "
                                                If ls_EntryEndDate <> "" Then
                                                    ls_SQLStmt = ls_SQLStmt & ", EndDate = #" & MakeUSDATE(CDate(ls_CalEndDate), False) & "# "
                                                End If
                                                ls_SQLStmt = ls_SQLStmt & ", LastUpdated=" & gf_GetDecimalDate(TimeZone.CurrentTimeZone.ToUniversalTime(Now)) & ""
                                                ls_SQLStmt = ls_SQLStmt & " WHERE LineID = {guid {" & ls_ID & "}};"
                                            End If
                                            ' Each update runs at once on its own. A later failure
                                            ' does not undo rows that were already moved.
                                            mdlGDataAccess.gf_ExecuteQueryScalar(ls_SQLStmt, Session("cnGlobal"))
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            Catch ex As Exception
                gp_ExceptionHandler(ex, True)
            Finally
                ' dt holds only the table from the last task read, so that is the one disposed
                ' here.
                If dt IsNot Nothing Then
                    dt.Dispose()
                End If
            End Try
        End Sub
#End Region


#Region "Function :- fp_GetTaskIDsRecursively"
        ''' <summary>
        ''' Appends to ls_DependentList (ByRef) the formatted LineIDs of all tasks whose
        ''' PredecessorTask is in ID, then repeats for those tasks. It stops at the first level with
        ''' no dependents not already listed, so a cycle of predecessors ends. Callers read
        ''' ls_DependentList; a failed query is raised to the caller.
        ''' </summary>
        Private Function fp_GetTaskIDsRecursively(ByVal ID As String, ByRef ls_DependentList As String) As String
            Dim dr As DataRow()
            Dim ls_Dlist As String
            Dim dt As DataTable
            Dim ls_SQLStr As String
            Dim la_IDs() As String
            Try
                'Build sql string and retrieve all tasks in ID list
                ls_SQLStr = "SELECT LineID from EmployeeProjectData WHERE PredecessorTask IN (" & ID & ");"
                ' ID is a comma-separated list of formatted literals: one on the first call, and
                ' the previous level's new IDs on each recursive call.
                dt = mdlGDataAccess.gf_GetDataTable2(Session("cnGlobal"), ls_SQLStr, True)

                ' With no rows this ReDim gives an empty array. The empty string from String.Join
                ' then ends the recursion.
                ReDim dr(dt.Rows.Count - 1)
                dt.Rows.CopyTo(dr, 0)
                ReDim la_IDs(dt.Rows.Count - 1)
                ' Each row is turned into the same provider-specific literal format used for the
                ' starting ID, so entries can be compared as text.
                la_IDs = Array.ConvertAll(dr, New Converter(Of DataRow, String)(AddressOf GetDataColumn))
                ' Commas are added at both ends so Contains matches whole entries only. For
                ' example, "'A'" is looked for as ",'A'," and cannot match part of ",'AB',".
                Dim ls_Listed As String = "," & ls_DependentList & ","
                la_IDs = Array.FindAll(la_IDs, Function(ls_TaskID) Not ls_Listed.Contains("," & ls_TaskID & ","))
                ls_Dlist = String.Join(",", la_IDs)

                ' This is the only return on the normal stop path: no new dependents at this
                ' level.
                If ls_Dlist = "" Then Return ls_DependentList

                'If depLst is empty, set it equal to new list
                If ls_DependentList <> "" Then
                    'Else just add to depList
                    ls_DependentList += "," & ls_Dlist
                Else
                    ls_DependentList = ls_Dlist
                End If
                'Call self
                fp_GetTaskIDsRecursively(ls_Dlist, ls_DependentList)
            Catch ex As Exception
                ' A failed query is passed on, so the caller does not go on with a partial list.
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Used as the Converter in fp_GetTaskIDsRecursively. Its two formats must stay the same as
        ''' the ones built for ViewState("lineID") in fp_ChangePredecessorTask.
        ''' </summary>
        Public Function GetDataColumn(ByVal dr As DataRow) As String
            If Session("gs_DataProvider").ToUpper = "SQL" Then
                GetDataColumn = "'" & dr("LineID").ToString & "'"
            Else
                GetDataColumn = "{guid {" & dr("LineID").ToString & "}}"
            End If
        End Function
#End Region


#Region "Function :- fp_New."
        ' **********************************************************************************
        '   Function      : fp_New
        '   Parameters    : 
        '   **********************************************************************************

        Private Sub fp_New()

            ' Puts the form into add mode. Update and Delete are disabled and hidden, Save is
            ' shown and enabled, and the activity and control-unit boxes become editable and are
            ' cleared.
            Me.cmdUpdate.Enabled = False
            Me.lnkUpdate.Enabled = False

            Me.txtActivity.ReadOnly = False
            Me.txtControlUnits.ReadOnly = False

            Me.cmddelete.Enabled = False
            Me.lnkDelete.Enabled = False

            Me.txtActivity.Text = String.Empty
            Me.txtControlUnits.Text = String.Empty

            Me.cmdUpdate.Visible = False
            Me.lnkUpdate.Visible = False

            Me.btnSave.Visible = True
            Me.lnkSave.Visible = True

            Me.btnSave.Enabled = True
            Me.lnkSave.Enabled = True

            Me.ImgNotifications.Visible = False
            ' Delay and percent complete restart at 0. The priority and predecessor lists and the
            ' grid selection go back to their first entry or to no selection.
            Me.txtDelay.Text = 0
            Me.txtPercentComplete.Text = 0
            Me.ddPriority.SelectedIndex = 0
            Me.ddPredecessorTask.SelectedIndex = 0
            Me.gridEmpControlData.SelectedIndex = -1

            txtAllocateMemo.Text = ""

            ' Marks the form as being in add mode in ViewState for later postbacks.
            ViewState("AllocationViewMode") = "New"
            ' The predecessor list is refilled for the current project when viewing by project,
            ' otherwise for the current employee. If no employee is entered, the list is left as
            ' it was.
            If Me.ddViewBy.Text = Session("gs_Project_CusLabels_0").ToString Then

                fp_fillPredecessorCombo(Me.txtProject.Text.Trim, True)
            Else
                If txtEmployee.Text <> "" Then
                    fp_fillPredecessorCombo(Me.txtEmployee.Text.Trim, True)

                End If
            End If
        End Sub
#End Region

#Region "Function :- fp_PrintReport."

        ' **********************************************************************************
        '   Function      : fp_PrintReport
        '   Parameters    : Report Name
        '   **********************************************************************************

        Private Sub fp_PrintReport(Optional ByVal pReportName As String = "")

            ' Matches the two parameter/value slots in the arrays below. The calendar reports fill
            ' both slots; the summary report leaves them empty.
            Dim li_NoOfCriteria As Short = 2

            Dim la_Parameters(1) As String
            Dim la_Values(1) As String
            Dim ls_Formula As String = ""
            Dim ls_ReturnValue As String = ""


            Dim ls_Report As String = ""
            Dim ls_SelFormula As String = ""

            ' In the grid view the summary report is filtered to the entered project or employee,
            ' with single quotes doubled. In the calendar view the formula is always left empty.
            If pReportName = "AllocationUnitsSummary" Then
                If Me.DivCalendarView.Visible = False Then
                    If ddViewBy.SelectedValue = Session("gs_Project_CusLabels_0") Then
                        ls_Report = "Project\Project Allocation Units Summary.rpt"
                        If txtProject.Text <> "" Then
                            ls_SelFormula = "{EmployeeProjectData.ProjectID}='" & txtProject.Text.Replace("'", "''") & "'"
                        End If
                    Else
                        ls_Report = "Employee\Employee Allocation Units Summary.rpt"
                        If txtEmployee.Text <> "" Then
                            ls_SelFormula = "{EmployeeProjectData.EmployeeID}='" & txtEmployee.Text.Replace("'", "''") & "'"
                        End If
                    End If
                Else
                    If ddViewBy.SelectedValue = Session("gs_Project_CusLabels_0") Then
                        ls_Report = "Project\Project Allocation Units Summary.rpt"
                        If txtProject.Text <> "" Then
                            ls_SelFormula = ""
                        End If
                    Else
                        ls_Report = "Employee\Employee Allocation Units Summary.rpt"
                        If txtEmployee.Text <> "" Then
                            ls_SelFormula = ""
                        End If
                    End If
                End If
            End If

            ' Both calendar reports get the period start date and the upper-cased month/week
            ' choice as double-quoted parameter values. In calendar view they are unfiltered;
            ' otherwise they are filtered like the summary report.
            If pReportName = "AllocationCalendar" Then
                la_Parameters(0) = "Calender_StartDate"
                la_Values(0) = Chr(34) & txtPeriodIncluding.Text & Chr(34)
                la_Parameters(1) = "MonthWeekSelector"
                la_Values(1) = Chr(34) & ddInterval.SelectedValue.ToUpper & Chr(34)
                If Me.DivCalendarView.Visible = True Then
                    If ddViewByCalView.SelectedValue = Session("gs_Project_CusLabels_0") Then
                        ls_Report = "Project\Project Allocation Calendar.rpl"
                        ls_SelFormula = ""
                    Else
                        ls_Report = "Employee\Employee Allocation Calendar.rpl"
                        ls_SelFormula = ""
                    End If
                Else
                    If ddViewBy.SelectedValue = Session("gs_Project_CusLabels_0") Then
                        ls_Report = "Project\Project Allocation Calendar.rpl"
                        If txtProject.Text <> "" Then
                            ls_SelFormula = "{EmployeeProjectData.ProjectID}='" & txtProject.Text.Replace("'", "''") & "'"
                        End If
                    Else
                        ls_Report = "Employee\Employee Allocation Calendar.rpl"
                        If txtEmployee.Text <> "" Then
                            ls_SelFormula = "{EmployeeProjectData.EmployeeID}='" & txtEmployee.Text.Replace("'", "''") & "'"
                        End If
                    End If
                End If
            End If

            If pReportName = "AllocationCalSummarized" Then
                la_Parameters(0) = "Calender_StartDate"
                la_Values(0) = Chr(34) & txtPeriodIncluding.Text & Chr(34)
                la_Parameters(1) = "MonthWeekSelector"
                la_Values(1) = Chr(34) & ddInterval.SelectedValue.ToUpper & Chr(34)
                If Me.DivCalendarView.Visible = True Then
                    If ddViewByCalView.SelectedValue = Session("gs_Project_CusLabels_0") Then
                        ls_Report = "Project\Project Allocation Calendar Summarized.rpl"
                        ls_SelFormula = ""
                    Else
                        ls_Report = "Employee\Employee Allocation Calendar Summarized.rpl"
                        ls_SelFormula = ""
                    End If
                Else
                    If ddViewBy.SelectedValue = Session("gs_Project_CusLabels_0") Then
                        ls_Report = "Project\Project Allocation Calendar Summarized.rpl"
                        If txtProject.Text <> "" Then
                            ls_SelFormula = "{EmployeeProjectData.ProjectID}='" & txtProject.Text.Replace("'", "''") & "'"
                        End If
                    Else
                        ls_Report = "Employee\Employee Allocation Calendar Summarized.rpl"
                        If txtEmployee.Text <> "" Then
                            ls_SelFormula = "{EmployeeProjectData.EmployeeID}='" & txtEmployee.Text.Replace("'", "''") & "'"
                        End If
                    End If
                End If
            End If

            ' Session("ls_SelFormula") is written only when a filter was built here. When the
            ' formula is empty, whatever value the session already holds is not touched.
            If ls_SelFormula <> "" Then
                Session("ls_SelFormula") = ls_SelFormula
            End If

            Try
                ' Report names above are relative; the full path is built from
                ' Session("ReportsPath").
                ls_Report = Session("ReportsPath") & "\" & ls_Report
                Dim ls_rptName As String = System.IO.Path.GetFileNameWithoutExtension(ls_Report)
                Dim ls_RptWinName As String
                ls_RptWinName = ls_rptName
                'replace special characters in report name with nothing
                ls_RptWinName = Replace(ls_RptWinName, " ", "")
                ls_RptWinName = Replace(ls_RptWinName, "(", "")
                ls_RptWinName = Replace(ls_RptWinName, ")", "")
                ls_RptWinName = Replace(ls_RptWinName, "-", "")
                ls_RptWinName = Replace(ls_RptWinName, ",", "")
                ls_RptWinName = Replace(ls_RptWinName, "-", "")
                ls_RptWinName = Replace(ls_RptWinName, "&", "")
                ls_RptWinName = Replace(ls_RptWinName, "+", "")

                ' The result decides what the browser is sent. An empty result opens the report
                ' viewer window. The text "False" sends nothing. Any other text is shown in an
                ' alert.
                ls_ReturnValue = mdlReports.gp_PrintReportNET("PV", ls_Report, ls_SelFormula, li_NoOfCriteria, la_Parameters, la_Values, ls_Formula, True, "", False, Nothing, "", False, False, "", Nothing, "", "")

                If ls_ReturnValue <> "" Then

                    If ls_ReturnValue <> "False" Then
                        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(TimeExpense_SimpleTE), "Alert Message", "<script language=Javascript> alert('" & ls_ReturnValue & "' ); </script>")

                    End If
                Else
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(TimeExpense_SimpleTE), "MyWin", "<script language=Javascript> var RptWnd=window.open('../ReportCenter/Report_View.aspx','" & ls_RptWinName & "','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');if(RptWnd!=null){RptWnd.focus()}</script>")
                End If

                ' The calendar view is refilled after every print attempt that does not throw.
                fp_fillCalView()
            Catch ex As Exception
                ' Print errors go to the shared handler with False, while fp_ChangePredecessorTask
                ' passes True.
                gp_ExceptionHandler(ex, False)
            Finally
            End Try
        End Sub
#End Region

#Region "Function :- fp_SaveAllocation."

        ' **********************************************************************************
        '   Function      : fp_SaveAllocation
        '   Parameters    : 
        '   Purpose       : save the allocation for the selected employee and project
        '   **********************************************************************************

        Private Sub fp_SaveAllocation()

            Dim ls_EstStartdate As String
            Dim ls_EstEndate As String

            ' Both an employee and a project are required. Without either, nothing is saved and
            ' the form is not reset.
            If txtEmployee.Text = "" Or txtProject.Text = "" Then
                Exit Sub
            End If

            ls_EstStartdate = txtStartDate.Text
            ls_EstEndate = txtEndDate.Text

            ' Dates are checked only when both are entered. Identical strings skip the comparison,
            ' so a one-day task passes.
            If ls_EstStartdate <> "" AndAlso ls_EstEndate <> "" Then
                If ls_EstStartdate <> ls_EstEndate Then

                    If CDate(ls_EstStartdate) > CDate(ls_EstEndate) Then

                        Alert.Show(("Start Date of the Task cannot be after End Date"), "alert")

                        Exit Sub
                    End If
                End If

                If ls_EstStartdate <> ls_EstEndate Then
                    If CDate(ls_EstEndate) < CDate(ls_EstStartdate) Then

                        Alert.Show(("End Date of the Task cannot be before Start Date"), "alert")

                        Exit Sub
                    End If
                End If
            End If

            'Assign Values from form to object properties
            Obj_ProjCtrl2.EmployeeID = txtEmployee.Text
            Obj_ProjCtrl2.ProjectID = txtProject.Text

            'Assign activityID to ActivityID or ExpenseID
            If txtActivity.Text <> "" Then
                ' Expense and ExpenseGroup entries fill ExpenseID and clear ActivityID. Anything
                ' else is saved as an activity. Flags use -1 for true and 0 for false.
                If (hdnActivity.Value.Trim = "Expense" OrElse hdnActivity.Value.Trim = "ExpenseGroup") Then
                    Obj_ProjCtrl2.ExpenseID = txtActivity.Text
                    Obj_ProjCtrl2.ActivityID = ""
                    Obj_ProjCtrl2.IsExpense = -1
                Else
                    Obj_ProjCtrl2.ActivityID = txtActivity.Text
                    Obj_ProjCtrl2.ExpenseID = ""
                    Obj_ProjCtrl2.IsExpense = 0
                End If
            End If
            Obj_ProjCtrl2.StartDate = ls_EstStartdate
            Obj_ProjCtrl2.EndDate = ls_EstEndate

            If txtEmployee.Text <> "" Then
                ' The employee is saved as a group only when the hidden field holds exactly
                ' "IsGroup".
                If hdnEmployee.Value.Trim = "IsGroup" Then
                    Obj_ProjCtrl2.IsEmpGroup = -1
                Else
                    Obj_ProjCtrl2.IsEmpGroup = 0
                End If
            End If

            If txtActivity.Text <> "" Then
                ' Both group flags are set together for either an activity group or an expense
                ' group.
                If hdnActivity.Value.Trim = "ExpenseGroup" OrElse hdnActivity.Value.Trim = "ActivityGroup" Then
                    Obj_ProjCtrl2.IsGroup = -1
                    Obj_ProjCtrl2.IsExpGroup = -1
                Else
                    Obj_ProjCtrl2.IsGroup = 0
                    Obj_ProjCtrl2.IsExpGroup = 0
                End If
            End If

            ' The one control-units box feeds both ControlHours and ControlUnits.
            If txtControlUnits.Text <> "" Then Obj_ProjCtrl2.ControlHours = txtControlUnits.Text
            If txtControlUnits.Text <> "" Then Obj_ProjCtrl2.ControlUnits = txtControlUnits.Text
            If ddPriority.SelectedItem.Value <> "" Then Obj_ProjCtrl2.Priority = ddPriority.SelectedItem.Value
            If Me.txtDelay.Text.Trim <> "" Then Obj_ProjCtrl2.Delay = txtDelay.Text.Trim
            If Me.txtPercentComplete.Text.Trim <> "" Then Obj_ProjCtrl2.PercentComplete = txtPercentComplete.Text.Trim

            ' The predecessor is set only when an item with a non-empty value is selected, so an
            ' empty first entry leaves it unset.
            If Not ddPredecessorTask.SelectedItem Is Nothing Then
                If ddPredecessorTask.SelectedItem.Value <> "" Then
                    Obj_ProjCtrl2.PredecessorTask = ddPredecessorTask.SelectedItem.Value
                End If
            End If
            If txtAllocateMemo.Text <> "" Then
                Obj_ProjCtrl2.AllocateMemo = txtAllocateMemo.Text
            End If
            ' On failure the object's ConfirmationMessage is shown and the form keeps its add-mode
            ' buttons.
            If Obj_ProjCtrl2.InsertRecord() = False Then
                Alert.Show(Obj_ProjCtrl2.ConfirmationMessage, "alert")
            Else
                If Obj_ProjCtrl2.StartDate <> "" AndAlso Obj_ProjCtrl2.StartDate <> "" Then
                    ' Runs after the insert so the new record's LineID can be passed with the
                    ' start date and employee to the conflict check.
                    fp_InformAboutConflicts(Obj_ProjCtrl2.StartDate, Obj_ProjCtrl2.EmployeeID, Obj_ProjCtrl2.LineID)
                End If

                Me.Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data saved successfully','MID'); </script>")

                Me.btnSave.Enabled = False
                lnkSave.Enabled = False

                ' Notifications are sent under the "ALLOCATION" type after each successful insert.
                fp_SendNotificationsAndEmails("ALLOCATION", "", "", "", 0, "", 0, "")

                ' Resets the form so it is ready for the next allocation.
                fp_New()
            End If
            ' These fields and hidden flags are cleared whether or not the insert succeeded, so a
            ' failed save must be entered again.
            txtActivity.Text = String.Empty
            txtControlUnits.Text = String.Empty
            hdnActivity.Value = String.Empty
            hdnExpense.Value = String.Empty
            hdnEmployee.Value = String.Empty
            ' An event-log line with the user, "New" and the project is written after both a
            ' failed and a successful insert.
            WriteToEventLogFile(Session("gs_UserID").ToString, "Project Control", "New", txtProject.Text)
        End Sub
#End Region

    End Class
End Namespace

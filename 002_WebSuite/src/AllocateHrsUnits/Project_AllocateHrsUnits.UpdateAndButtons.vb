' Handles the toolbar actions for project allocations on this page: update, delete, new, save and
' close, plus the text-changed handlers that reload the cached lookup tables. The image-button and
' link-button handlers each call one shared private routine. fp_UpdateAllocation and
' fp_DeleteAllocation both act on the row whose key is in the hidden field lineid, through the
' shared object Obj_ProjCtrl2. fp_Send builds the task-updated and task-completed notices, sends
' them as internal messages and e-mails them to comma-joined address lists. The text-changed
' handlers fill the session keys ProjCtrl2EV, ProjCtrl2Act and ProjCtrl2Proj, which the close
' handler removes.
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Conversion
Imports Microsoft.VisualBasic.ControlChars
Imports System

Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits System.Web.UI.Page

#Region "Controls Events"

#End Region

#Region "Textbox Properties"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Copies the form onto Obj_ProjCtrl2, checks the dates, saves the row and then resets part of
    ''' the form. Values that are only copied when their textbox is non-empty keep whatever the
    ''' object already held, so a blank field does not clear the stored property.
    ''' </summary>
    Private Sub fp_UpdateAllocation()

        ' An empty lineid means no allocation row is selected, so the method stops without any
        ' message. Employee and project are also required and treated the same way.
        If lineid.Value.Length = 0 Then Exit Sub

        If txtEmployee.Text.Trim.Equals(String.Empty) = True Or txtProject.Text.Trim.Equals(String.Empty) = True Then
            Exit Sub
        End If

        Obj_ProjCtrl2.EmployeeID = txtEmployee.Text
        Obj_ProjCtrl2.ProjectID = txtProject.Text

        ' The hidden activity kind decides which ID the text goes to, and the other ID is blanked
        ' so only one of ExpenseID or ActivityID is set. For example, kind "ExpenseGroup" with
        ' text "E10" gives ExpenseID "E10" and ActivityID "".
        If txtActivity.Text <> "" Then
            If hdnActivity.Value.Trim = "Expense" Or hdnActivity.Value.Trim = "ExpenseGroup" Then
                Obj_ProjCtrl2.ExpenseID = txtActivity.Text
                Obj_ProjCtrl2.ActivityID = ""
            Else
                Obj_ProjCtrl2.ActivityID = txtActivity.Text
                Obj_ProjCtrl2.ExpenseID = ""
            End If
        End If

        Obj_ProjCtrl2.LineID = lineid.Value

        ' CDbl throws on text that is not a number, so this field must be numeric or empty.
        ' ControlHours and ControlUnits both take their value from this same textbox.
        If txtControlUnits.Text <> "" Then
            Obj_ProjCtrl2.ControlHours = CDbl(txtControlUnits.Text)
        End If

        If txtControlUnits.Text <> "" Then
            Obj_ProjCtrl2.ControlUnits = CDbl(txtControlUnits.Text)
        End If

        Dim ls_StartDate, ls_EndDate As String
        ls_StartDate = txtStartDate.Text
        ls_EndDate = txtEndDate.Text

        ' The dates are compared only when both are filled in and differ as strings. CDate parses
        ' them with the current culture and throws on text it cannot read. For example, start
        ' 03/10/2020 and end 03/05/2020 fails the first test, shows the alert and returns before
        ' anything is written to the object.
        If ls_StartDate <> "" AndAlso ls_EndDate <> "" Then
            If (ls_StartDate <> ls_EndDate) Then
                If (CDate(ls_StartDate) > CDate(ls_EndDate)) Then
                    Alert.Show("Start Date of the Task cannot be after End Date", "alert")
                    Exit Sub
                ElseIf (CDate(ls_EndDate) < CDate(ls_StartDate)) Then
                    Alert.Show("End Date of the Task cannot be before Start Date", "alert")
                    Exit Sub
                End If
            End If
        End If

        ' The dates are stored as the raw textbox strings, not as the parsed values.
        Obj_ProjCtrl2.StartDate = ls_StartDate
        Obj_ProjCtrl2.EndDate = ls_EndDate

        If txtEmployee.Text <> "" Then
            ' The employee hidden field holds "IsGroup" when the chosen resource is an employee
            ' group rather than a single employee.
            If hdnEmployee.Value.Trim = "IsGroup" Then
                Obj_ProjCtrl2.IsEmpGroup = True
            Else
                Obj_ProjCtrl2.IsEmpGroup = False
            End If
        End If

        If txtActivity.Text <> "" Then
            ' A group of either kind sets both group flags together, and any other kind clears
            ' both.
            If hdnActivity.Value.Trim = "ExpenseGroup" Or hdnActivity.Value.Trim = "ActivityGroup" Then
                Obj_ProjCtrl2.IsGroup = True
                Obj_ProjCtrl2.IsExpGroup = True
            Else
                Obj_ProjCtrl2.IsGroup = False
                Obj_ProjCtrl2.IsExpGroup = False
            End If
        End If


        If ddPriority.SelectedItem.Value <> "" Then
            Obj_ProjCtrl2.Priority = CInt(ddPriority.SelectedItem.Value)
        End If

        ' CInt throws on non-integer text, and the same applies to PercentComplete below. Trimming
        ' lets surrounding spaces through.
        If txtDelay.Text.Trim <> "" Then
            Obj_ProjCtrl2.Delay = CInt(txtDelay.Text.Trim)
        End If

        ' The predecessor list may have no selected item, so it is tested for Nothing before its
        ' value is read.
        If ddPredecessorTask.SelectedItem IsNot Nothing Then
            If ddPredecessorTask.SelectedItem.Value <> "" Then
                Obj_ProjCtrl2.PredecessorTask = ddPredecessorTask.SelectedItem.Value
            End If
        End If


        If txtPercentComplete.Text.Trim <> "" Then
            Obj_ProjCtrl2.PercentComplete = CInt(txtPercentComplete.Text.Trim)
        End If

        If txtAllocateMemo.Text <> "" Then
            Obj_ProjCtrl2.AllocateMemo = txtAllocateMemo.Text
        End If

        ' Both calls run before fb_EndDateChanged is tested below. The adjust call receives the
        ' object and the validated date strings.
        fp_CheckIfDateChanged()
        fp_AdjustStartAndEndDateForDelay(Obj_ProjCtrl2, ls_StartDate, ls_EndDate)

        If fb_EndDateChanged = True Then
            ' The confirm box is only queued for the browser, and its answer goes into the hidden
            ' field hid_UpdateDependentTasks. The record update below still runs in this same
            ' request whatever the user picks.
            If fp_CheckConflict(lineid.Value, ls_EndDate) = True Then
                BQJavaScriptGlobalLib.Confirm("The Start Date of other tasks that are dependent on this task will change. Do you want to update the dependent tasks automatically?", "hid_UpdateDependentTasks")
            End If
        End If


        ' Notifications are sent only on success and use lineid.Value, so they must run before
        ' lineid is cleared a few lines later.
        If Obj_ProjCtrl2.UpdateRecord(True) = True Then
            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data updated successfully','MID'); </script>")
            fp_SendNotificationsAndEmails("NOTIFICATIONS", lineid.Value, Obj_ProjCtrl2.StartDate, Obj_ProjCtrl2.EndDate, Obj_ProjCtrl2.IsExpense, ViewState("ID"), Obj_ProjCtrl2.ControlHours, Obj_ProjCtrl2.ProjectID)

            txtControlUnits.Text = String.Empty
            txtActivity.Text = String.Empty
            ' Clearing lineid makes any further update or delete exit early until another row is
            ' selected.
            lineid.Value = ""

        Else
            Alert.Show(Obj_ProjCtrl2.ConfirmationMessage, "alert")
        End If
        ' The event-log entry is written after both success and failure, but not when one of the
        ' early exits above was taken.
        WriteToEventLogFile(Session("gs_UserID").ToString(), "Project Control", "Modify", txtProject.Text)
    End Sub

    ''' <summary>
    ''' Deletes the selected allocation through Obj_ProjCtrl2. On success it clears the entry fields
    ''' and disables both update controls, since no row is selected any more. On failure nothing is
    ''' shown, but the delete is still logged.
    ''' </summary>
    Private Sub fp_DeleteAllocation()

        If lineid.Value.Length = 0 Then Exit Sub
        Obj_ProjCtrl2.LineID = lineid.Value
        If Obj_ProjCtrl2.DeleteRecord() = True Then

            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "Confirmation Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Data deleted successfully','MID'); </script>")
            txtActivity.Text = String.Empty
            txtControlUnits.Text = String.Empty
            txtEmployee.Text = String.Empty
            cmdUpdate.Enabled = False 'update buttons in toolbar
            lnkUpdate.Enabled = False
        End If
        WriteToEventLogFile(Session("gs_UserID").ToString(), "Project Control", "Delete", txtProject.Text)
    End Sub

    'for adding/updating assignments/group
    Private Sub fp_Send(ByVal pls_EmailFrom As String, _
                        ByVal pdtEmployee As DataTable, _
                        ByVal pStartDate As String, _
                        ByVal pEndDate As String, _
                        ByVal pIsExpense As Int16, _
                        ByVal pID As String, _
                        ByVal pUnits As Double, _
                        ByVal pProjectID As String)



        ' Builds two recipient lists. ls_ToUpdated holds rows with NotifyUpon 1 and gets the
        ' "updated" text in OutUpdated. ls_ToCompleted holds rows with NotifyUpon 2 and gets the
        ' "completed" text in OutCompleted. Any other NotifyUpon value gets nothing.
        Dim OutCompleted, OutUpdated, ls_From As String
        ' The sender address is the logged-in user's e-mail. Single quotes in the ID are doubled
        ' before it is placed in the SQL text.
        Dim ls_ToCompleted, ls_ToUpdated, ls_EmailBody As String
        Dim index As Integer
        Dim dsTemp As DataTable
        Dim drTemp As DataRow
        Dim ls_Mail As String = ""
        ls_From = gf_ExecuteQueryScalar("SELECT EmpEmail FROM Employee WHERE EmployeeID = '" & Replace(CStr(System.Web.HttpContext.Current.Session("gs_UserID")), "'", "''") & "';", System.Web.HttpContext.Current.Session("cnGlobal"))
        ' When the user has no e-mail on file, the address passed in by the caller is used
        ' instead.
        If ls_From = "" AndAlso ls_From = "" Then
            ls_From = pls_EmailFrom
        End If

        ' The two notice texts differ only in their first line. Both carry the dates, the units
        ' shown as Hours, the project and the activity or expense ID.
        OutUpdated &= "Below Task has been updated" & ControlChars.CrLf
        OutUpdated &= " Start Date: " & pStartDate & ControlChars.CrLf
        OutUpdated &= " End Date: " & pEndDate & ControlChars.CrLf
        OutUpdated &= " Hours: " & pUnits & ControlChars.CrLf
        OutUpdated += " " & Session("gs_Project_CusLabels_0") & ": " & pProjectID & ControlChars.CrLf
        ' A pIsExpense of 0 labels the ID with the activity caption from the session, and any
        ' other value uses the expense caption.
        OutUpdated += " " & If(pIsExpense = "0", Session("Activity_CustomLabel"), Session("EC_CustomLabel")) & ": " & pID & ControlChars.CrLf
        OutUpdated &= "*******************************************************" & ControlChars.CrLf & ControlChars.CrLf

        OutCompleted &= "Below Task has been completed" & ControlChars.CrLf
        OutCompleted &= " Start Date: " & pStartDate & ControlChars.CrLf
        OutCompleted &= " End Date: " & pEndDate & ControlChars.CrLf
        OutCompleted &= " Hours: " & pUnits & ControlChars.CrLf
        OutCompleted += " " & Session("gs_Project_CusLabels_0") & ": " & pProjectID & ControlChars.CrLf
        OutCompleted += " " & If(pIsExpense = "0", Session("Activity_CustomLabel"), Session("EC_CustomLabel")) & ": " & pID & ControlChars.CrLf
        OutCompleted &= "*******************************************************" & ControlChars.CrLf & ControlChars.CrLf

        ls_ToCompleted = ""
        ls_ToUpdated = ""


        ' Each row is one assigned resource. IsGroup "0" means EmployeeID names one employee.
        ' Otherwise it holds a group ID, which is expanded into its members through
        ' EmployeeGroupDetail.
        For index = 0 To pdtEmployee.Rows.Count - 1
            'check if emp/ven/group
            If pdtEmployee.Rows(index).Item("IsGroup").ToString = "0" Then

                ls_Mail = "SELECT EmpEmail FROM Employee WHERE EmployeeID = " & "'" & Replace(pdtEmployee.Rows(index).Item("EmployeeID").ToString, "'", "''") & "';"
                ' NotificationMethod "0" means no e-mail and "1" means no internal message. Any
                ' other value gets both. For example, method 2 with NotifyUpon 1 adds the address
                ' to ls_ToUpdated and sends OutUpdated as a message.
                If pdtEmployee.Rows(index).Item("NotificationMethod").ToString <> "0" Then
                    If pdtEmployee.Rows(index).Item("NotifyUpon").ToString = 1 Then
                        ls_ToUpdated &= gf_ExecuteQueryScalar(ls_Mail, System.Web.HttpContext.Current.Session("cnGlobal"))
                        ' A comma is added only when the list is non-empty and does not already
                        ' end with one, so an employee with no e-mail adds nothing. Trace: "a@x"
                        ' gives "a@x,", then an empty result leaves "a@x,", then "b@y" gives
                        ' "a@x,b@y,".
                        If ls_ToUpdated <> "" And Not ls_ToUpdated.EndsWith(",") Then
                            ls_ToUpdated &= ","
                        End If
                    ElseIf pdtEmployee.Rows(index).Item("NotifyUpon").ToString = 2 Then
                        ls_ToCompleted &= gf_ExecuteQueryScalar(ls_Mail, System.Web.HttpContext.Current.Session("cnGlobal"))
                        If ls_ToCompleted <> "" And Not ls_ToCompleted.EndsWith(",") Then
                            ls_ToCompleted &= ","
                        End If
                    End If
                End If

                ' The internal message goes to the employee ID whether or not an e-mail address
                ' was found. NotificationMethod "1" suppresses it.
                If pdtEmployee.Rows(index).Item("NotificationMethod").ToString <> "1" And _
                    pdtEmployee.Rows(index).Item("NotifyUpon").ToString = 1 Then
                    gf_SendMessage(OutUpdated, pdtEmployee.Rows(index).Item("EmployeeID").ToString, System.Web.HttpContext.Current.Session("gs_UserID"))
                ElseIf pdtEmployee.Rows(index).Item("NotificationMethod").ToString <> "1" And _
                        pdtEmployee.Rows(index).Item("NotifyUpon").ToString = 2 Then
                    gf_SendMessage(OutCompleted, pdtEmployee.Rows(index).Item("EmployeeID").ToString, System.Web.HttpContext.Current.Session("gs_UserID"))
                End If
            Else ' if group need to loop through each employee in the group
                ' For a group, each member is handled with the group row's NotificationMethod and
                ' NotifyUpon, not with settings of their own.
                ls_Mail = "SELECT EmployeeID FROM EmployeeGroupDetail WHERE EGID=" & "'" & Replace(pdtEmployee.Rows(index).Item("EmployeeID").ToString, "'", "''") & "';"
                dsTemp = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDbConnection), ls_Mail, True)
                For Each drTemp In dsTemp.Rows
                    ls_Mail = "SELECT EmpEmail FROM Employee WHERE EmployeeID = " & "'" & Replace(drTemp("EmployeeID").ToString, "'", "''") & "';"
                    If pdtEmployee.Rows(index).Item("NotificationMethod").ToString <> "0" Then
                        If pdtEmployee.Rows(index).Item("NotifyUpon").ToString = 1 Then
                            ls_ToUpdated &= gf_ExecuteQueryScalar(ls_Mail, System.Web.HttpContext.Current.Session("cnGlobal"))
                            If ls_ToUpdated <> "" And Not ls_ToUpdated.EndsWith(",") Then
                                ls_ToUpdated &= ","
                            End If
                        ElseIf pdtEmployee.Rows(index).Item("NotifyUpon").ToString = 2 Then
                            ls_ToCompleted &= gf_ExecuteQueryScalar(ls_Mail, System.Web.HttpContext.Current.Session("cnGlobal"))
                            If ls_ToCompleted <> "" And Not ls_ToCompleted.EndsWith(",") Then
                                ls_ToCompleted &= ","
                            End If
                        End If
                    End If

                    If pdtEmployee.Rows(index).Item("NotificationMethod").ToString <> "1" And pdtEmployee.Rows(index).Item("NotifyUpon").ToString = 1 Then
                        gf_SendMessage(OutUpdated, drTemp("EmployeeID"), System.Web.HttpContext.Current.Session("gs_UserID"))
                    ElseIf pdtEmployee.Rows(index).Item("NotificationMethod").ToString <> "1" And pdtEmployee.Rows(index).Item("NotifyUpon").ToString = 2 Then
                        gf_SendMessage(OutCompleted, drTemp("EmployeeID"), System.Web.HttpContext.Current.Session("gs_UserID"))
                    End If
                Next 'next employee in the group
            End If

        Next 'next resource

        ' Removes the single trailing comma, so "a@x,b@y," becomes "a@x,b@y".
        If ls_ToUpdated.EndsWith(",") Then ls_ToUpdated = ls_ToUpdated.Substring(0, ls_ToUpdated.Length - 1)
        If ls_ToCompleted.EndsWith(",") Then ls_ToCompleted = ls_ToCompleted.Substring(0, ls_ToCompleted.Length - 1)
        ' With no sender address, SUPERVISOR gets a mail-settings alert, other users an alert
        ' about their own address, and the method stops.
        If ls_From = "" And _
            (ls_ToUpdated <> "" Or ls_ToCompleted <> "") Then
            ' Internal messages were already sent in the loop above, so stopping here only skips
            ' the e-mails.
            If Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ClientScript.RegisterClientScriptBlock(GetType(SubmitForm), "Warning!", "<script language=Javascript> alert('Your email address is blank in the Employee screen and therefore cannot send email.'); </script>")
                Exit Sub
            Else
                ClientScript.RegisterClientScriptBlock(GetType(SubmitForm), "Warning!", "<script language=Javascript> alert('Please specify an Outgoing Email Address in Mail Settings.'); </script>")
                Exit Sub
            End If
        End If

        ' One e-mail goes to the whole comma-separated list at once, and a second one goes to the
        ' completed list if that list is non-empty.
        If ls_ToUpdated <> "" Then
            ls_EmailBody = "The following task(s) were Updated."
            ls_EmailBody &= "Here are the details of the task(s):" & ControlChars.CrLf & ControlChars.CrLf
            ls_EmailBody &= OutUpdated
            gf_SendEmail(ls_ToUpdated, "", "", ls_From, "Web Suite Tasks", ls_EmailBody)
        End If

        If ls_ToCompleted <> "" Then
            ls_EmailBody = "The following task(s)were completed. "
            ls_EmailBody &= "Here are the details of the task(s):" & ControlChars.CrLf & ControlChars.CrLf
            ls_EmailBody &= OutCompleted
            gf_SendEmail(ls_ToCompleted, "", "", ls_From, "Web Suite Tasks", ls_EmailBody)
        End If
    End Sub

#End Region

#Region "Private Subs"

#Region "Update Button Event"

    ''' <summary>
    ''' The toolbar image button and the link button share the update routine, so both paths behave
    ''' the same. The pairs below follow the same pattern.
    ''' </summary>
    Protected Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdUpdate.Click
        fp_UpdateAllocation()
    End Sub

    Protected Sub lnkUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkUpdate.Click
        fp_UpdateAllocation()
    End Sub

#End Region


#Region "New Button Event"

    Protected Sub btnNew_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnNew.Click
        fp_New()
    End Sub

    Protected Sub lnkNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNew.Click
        fp_New()
    End Sub

#End Region


#Region "Save Button Event"

    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
        fp_SaveAllocation()
    End Sub

    Protected Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_SaveAllocation()
    End Sub

#End Region


#Region "Close Event"

    ''' <summary>
    ''' Drops the session-cached lookup tables and the shared control object before asking the
    ''' browser to navigate away. The true argument is passed only when the page was opened with a
    ''' query string.
    ''' </summary>
    Protected Sub btnClose_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnClose.Click
        Session.Remove("ProjCtrl2Proj")
        Session.Remove("ProjCtrl2EV")
        Session.Remove("ProjCtrl2Act")
        Session.Remove("ProjCtrl2Exp")
        If Not Obj_ProjCtrl2 Is Nothing Then
            Obj_ProjCtrl2 = Nothing
        End If
        Page.Dispose()
        Me.MaintainScrollPositionOnPostBack = False
        If Not Request.QueryString Is Nothing AndAlso Request.QueryString.Count > 0 Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(Project_AllocateHrsUnits), "CloseMe", "<script language=Javascript>LogoutNavigator(true);</script>")
        Else
            Page.ClientScript.RegisterClientScriptBlock(GetType(Project_AllocateHrsUnits), "CloseMe", "<script language=Javascript> LogoutNavigator(); </script>")
        End If
    End Sub

    Protected Sub lnkClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkClose.Click
        ' The close handler does not read its arguments, so Nothing is passed for both.
        btnClose_Click(Nothing, Nothing)
    End Sub

#End Region


#Region "Delete Button Event"

    Protected Sub cmddelete_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmddelete.Click
        fp_DeleteAllocation()
    End Sub

    Protected Sub lnkDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDelete.Click
        fp_DeleteAllocation()
    End Sub

#End Region


    ''' <summary>
    ''' Runs only when the view-by list shows the project caption. It reloads the employee/vendor
    ''' list and the item list for the typed project into the session.
    ''' </summary>
    Protected Sub txtProject_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProject.TextChanged
        If ddViewBy.Text = Session("gs_Project_CusLabels_0").ToString() Then
            Session("Viewby") = Session("gs_Project_CusLabels_0").ToString()
            Dim L_Obj_GetData As WebSuite.AJAXEngine.GetDataTables = Nothing
            ' The provider setting "JET" selects the Access dialect, and any other value selects
            ' SQL.
            If System.Web.HttpContext.Current.Session("gs_DataProvider").ToUpper = "JET" Then
                L_Obj_GetData = New WebSuite.AJAXEngine.GetDataTables(System.Web.HttpContext.Current.Session("cnGlobal"), _
                                                                      WebSuite.BQENUMS.BQWS_DataBaseType.MSAccess)
            Else
                L_Obj_GetData = New WebSuite.AJAXEngine.GetDataTables(System.Web.HttpContext.Current.Session("cnGlobal"), _
                                                                      WebSuite.BQENUMS.BQWS_DataBaseType.SQL)
            End If

            L_Obj_GetData.CurrentProjectID = txtProject.Text.Trim()
            ' A non-blank result from the project-control lookup marks the project as controlled.
            ' The same flag is written to the session as UseProjectCtrl.
            If gf_GetProjectCtrlItems(1, txtProject.Text.Trim(), CType(System.Web.HttpContext.Current.Session("cnGlobal"), OleDbConnection)).Trim <> "" Then
                L_Obj_GetData.ProjectControl = True
                Session("UseProjectCtrl") = True
            Else
                L_Obj_GetData.ProjectControl = False
                Session("UseProjectCtrl") = False
            End If
            L_Obj_GetData.GetAllEmployeeData = True
            ' Both save controls follow the AllowAddNew flag kept in view state.
            If ViewState("AllowAddNew") = True Then
                btnSave.Enabled = True
                lnkSave.Enabled = True
            Else
                btnSave.Enabled = False
                lnkSave.Enabled = False
            End If

            Session("ProjCtrl2EV") = fp_GetEmpVenWithGroups()

            ' Both branches load the same Items table. The non-supervisor branch also passes the
            ' logged-in user to the loader first.
            If Not System.Web.HttpContext.Current.Session("gs_UserID").ToUpper = "SUPERVISOR" Then
                L_Obj_GetData.CurrentProjectID = txtProject.Text.Trim()
                L_Obj_GetData.CurrentUserLoggedIn = Session("gs_UserID").ToString()
                Session("ProjCtrl2Act") = L_Obj_GetData.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Items, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.ProjectControl, "", 999)
            Else
                Session("ProjCtrl2EV") = fp_GetEmpVenWithGroups()
                Session("ProjCtrl2Act") = L_Obj_GetData.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Items, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.ProjectControl, "", 999)
            End If
        End If
        ' Focus moves to the employee box even when the view-by test above failed.
        txtEmployee.Focus()
    End Sub

    ''' <summary>
    ''' Runs only when the view-by list shows the employee caption. It reloads the project list and
    ''' the item list for the typed employee.
    ''' </summary>
    Protected Sub txtEmployee_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEmployee.TextChanged
        If ddViewBy.Text = Session("gs_Employee_CusLabels_0") Then
            'reloads the project dropdown with the employee info
            Dim L_Obj_GetData As WebSuite.AJAXEngine.GetDataTables = Nothing
            If System.Web.HttpContext.Current.Session("gs_DataProvider").ToUpper = "JET" Then
                L_Obj_GetData = New WebSuite.AJAXEngine.GetDataTables(System.Web.HttpContext.Current.Session("cnGlobal"), _
                                                                      WebSuite.BQENUMS.BQWS_DataBaseType.MSAccess)
            Else
                L_Obj_GetData = New WebSuite.AJAXEngine.GetDataTables(System.Web.HttpContext.Current.Session("cnGlobal"), _
                                                                      WebSuite.BQENUMS.BQWS_DataBaseType.SQL)
            End If
            L_Obj_GetData.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
            L_Obj_GetData.CurrentEmployeeID = txtEmployee.Text.Trim()
            L_Obj_GetData.SkipEmployeeControl = Session("Allocate_EmployeeControl")
            L_Obj_GetData.GetAllEmployeeData = True
            L_Obj_GetData.CurrentUserLoggedIn = Session("gs_UserID").ToString()

            If ViewState("AllowAddNew") = True Then
                btnSave.Enabled = True
                lnkSave.Enabled = True
            Else
                btnSave.Enabled = False
                lnkSave.Enabled = False
            End If

            Session("ProjCtrl2EV") = fp_GetEmpVenWithGroups()

            ' Non-supervisors get the controlled-project table with manager and employee-control
            ' restrictions applied. The supervisor gets the plain active projects table with no
            ' calling page.
            If Not System.Web.HttpContext.Current.Session("gs_UserID").ToUpper = "SUPERVISOR" Then
                L_Obj_GetData.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                L_Obj_GetData.CurrentEmployeeID = txtEmployee.Text.Trim()
                L_Obj_GetData.CurrentUserLoggedIn = Session("gs_UserID").ToString()
                L_Obj_GetData.SkipEmployeeControl = Session("Allocate_EmployeeControl")
                L_Obj_GetData.RestrictToManager = Session("Allocate_AllowViewAllProjects")
                Session("ProjCtrl2Proj") = L_Obj_GetData.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.ControlProject, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.ProjectControl, "", 999)
            Else
                Session("ProjCtrl2Proj") = L_Obj_GetData.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Projects, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.None, "", 999)
            End If

            'just to load if they type in the emp, get data from project ctrl
            L_Obj_GetData.CurrentProjectID = txtEmployee.Text.Trim()
            ' For non-supervisors the project key is replaced by the user ID, and employee control
            ' is enforced only when the session setting is the string "False". The supervisor
            ' always skips employee control.
            If Not System.Web.HttpContext.Current.Session("gs_UserID").ToUpper = "SUPERVISOR" Then
                L_Obj_GetData.CurrentProjectID = Session("gs_UserID").ToString()
                If Session("Allocate_EmployeeControl") = "False" Then
                    L_Obj_GetData.SkipEmployeeControl = False
                End If
            Else
                L_Obj_GetData.SkipEmployeeControl = True
            End If
            Session("ProjCtrl2Act") = L_Obj_GetData.GetDataTable(WebSuite.BQENUMS.BQWS_TableName.Items, WebSuite.BQENUMS.BQWS_Status.Active, WebSuite.BQENUMS.BQWS_CallingPage.ProjectControl, "", 999)
        End If
    End Sub

    Protected Sub gridEmpControlData_SortCommand(ByVal source As Object, _
                                             ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) _
                                             Handles gridEmpControlData.SortCommand
        ' Sorting of the employee control grid is delegated entirely to fp_Sort.
        fp_Sort(e)
    End Sub

#End Region


End Class
End Namespace

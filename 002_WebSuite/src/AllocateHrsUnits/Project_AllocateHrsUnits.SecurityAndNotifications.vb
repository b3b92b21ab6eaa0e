' Code-behind for the hours and units allocation page: it fills the priority list, turns the
' user's stored permission string into eleven rights, builds the employee, vendor and group pick
' list, shows the employee-control panel and sends allocation emails and notifications. The
' security method must run before page logic that reads its flags: it disables buttons directly
' and leaves rights in Session and ViewState. The notification method dispatches on a type string,
' and its NOTIFICATIONS path reads and clears the shared fb_TaskCompleted flag.
Imports System.Data.OleDb
Imports System.Web

Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' When True, the next NOTIFICATIONS send also picks members who asked to be told on completion
    ''' (NotifyUpon=2); that send resets it, so it widens only one query.
    ''' </summary>
    Private fb_TaskCompleted As Boolean

    ''' <summary>
    ''' Binds the priority list from a dictionary: the key (blank, 100, 80, 60 or 40) becomes the
    ''' item value and the word becomes the shown text.
    ''' </summary>
    Private Sub fp_fillPriorityCombo()
        Dim lo_PriorityDict As New Generic.Dictionary(Of String, String)
        lo_PriorityDict.Add("", "")
        lo_PriorityDict.Add("100", "Urgent")
        lo_PriorityDict.Add("80", "High")
        lo_PriorityDict.Add("60", "Medium")
        lo_PriorityDict.Add("40", "Low")

        ddPriority.DataSource = Nothing
        ddPriority.DataSource = lo_PriorityDict
        ddPriority.DataValueField = "Key"
        ddPriority.DataTextField = "Value"
        ddPriority.DataBind()

        ' Index 0 is the blank entry, so no priority is preselected.
        ddPriority.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Builds eleven permission flags for UID, then disables buttons and records rights in Session
    ''' and ViewState; a permission value of 0 denies a right and anything else allows it.
    ''' </summary>
    Private Sub fp_AllocateHrsAndUnitsSecurity(ByVal UID As String)
        ' Upper bound 10 gives eleven slots, indices 0 to 10, one per right checked below.
        Dim lia_Permissions(10) As Byte
        Dim ls_Security As String
        For Counter As Int16 = 0 To lia_Permissions.Length - 1
            ' The string "1" converts to byte 1, so every right starts allowed until the stored
            ' settings overwrite it.
            lia_Permissions(Counter) = "1"

        Next
        ViewState.Item("AllowAddNew") = True
        ' The comparison is case-insensitive, and a supervisor gets every right without reading
        ' stored settings or checking whether security is on.
        If Session.Item("gs_UserID").ToUpper = "SUPERVISOR" Then

            lia_Permissions(0) = 1 'Order

            lia_Permissions(1) = 1 'Add New
            lia_Permissions(2) = 1 'change
            lia_Permissions(3) = 1 'delete
            lia_Permissions(4) = 1 'print
            lia_Permissions(5) = 1 'view all proj
            lia_Permissions(6) = 1 'Access to Employee Ctrl
            lia_Permissions(7) = 1 'Allow Access to All Employees
            lia_Permissions(8) = 1 'Update % complete
            lia_Permissions(9) = 1 'Update Memo
            lia_Permissions(10) = 1 'Access To Notifications

            Session.Item("Allocate_EmployeeControl") = True
            Session.Item("Allocate_AllowViewAllProjects") = True
            ViewState.Item("Allocate_Allow_Access_To_ All_Emp") = True
            ViewState.Item("Allocate_Update_PercentComplete") = True
            ViewState.Item("Allocate_Update_Memo") = True
            ViewState.Item("Allocate_Allow_Access_To_ Notifications") = True

        Else

            ls_Security = gf_GetSecuritySettings(54, UID, Session.Item("cnGlobal"), True, False)
            ' Replace does not overlap matches, so runs of empty fields need repeated passes:
            ' "|0|||1|" becomes "|0|1||1|" after one pass and "|0|1|1|1|" after the second, so
            ' each empty field ends up allowed.
            ls_Security = ls_Security.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")

            Try
                If Left(ls_Security, 1) = "|" Then
                    ' Drops the first and last character, turning "|0|1|1|" into "0|1|1".
                    ls_Security = Mid(ls_Security, 2, ls_Security.Length - 2)
                End If
                Dim count As Int16 = 0
                ' Stepping by 2 reads only the characters at even positions, so each field must be
                ' one character: "0|1|1" gives flags 0, 1, 1 for indices 0 to 2.
                For Counter As Int16 = 0 To CInt(Len(Trim(ls_Security))) - 1 Step 2
                    Try
                        ' Pre-setting 1 means a character that cannot convert to a byte leaves the
                        ' right allowed; a field past index 10 throws here and below and is
                        ' ignored.
                        lia_Permissions(count) = "1"
                    Catch

                    End Try
                    Try
                        lia_Permissions(count) = ls_Security.Substring(Counter, 1)
                    Catch

                    End Try
                    count += 1

                Next

            Catch ex As Exception
            End Try

            ' With security off every right is allowed: the ViewState flags stay unset (unset
            ' allows) and the project and employee-control flags are set on.
            If Session.Item("gb_SecurityOn") = True Then
                ' Response.End stops the request, so a user without the first right sees only the
                ' message and none of the later flags are set.
                If lia_Permissions(0) = 0 Then
                    Response.Write(mdlGProc.gs_SecurityPermissionMessage) 'user has no permission to view this form
                    Response.End()
                End If

                ' Besides disabling the new and save controls, this records the denial in
                ' ViewState so it holds on later postbacks of this page.
                If lia_Permissions(1) = 0 Then '"Add new"
                    btnNew.Enabled = False
                    lnkNew.Enabled = False
                    btnSave.Enabled = False
                    lnkSave.Enabled = False
                    ViewState.Item("AllowAddNew") = False
                End If

                If lia_Permissions(2) = 0 Then '"Change"    'To Enable FB_Double Click
                    cmdUpdate.Enabled = False
                    lnkUpdate.Enabled = False
                End If

                If lia_Permissions(3) = 0 Then '"Delete"
                    cmddelete.Enabled = False
                    lnkDelete.Enabled = False
                End If

                If lia_Permissions(4) = 0 Then '"Print"
                    btnPrint.Enabled = False
                    lnkPrint.Enabled = False
                End If

                ' These two rights go to Session, so they outlast this page, while the rights
                ' below go to ViewState and travel only with this page's postbacks.
                If lia_Permissions(5) = 0 Then '"Access To View All Projects when a person has one project" 
                    Session.Item("Allocate_AllowViewAllProjects") = False
                Else
                    Session.Item("Allocate_AllowViewAllProjects") = True
                End If

                If lia_Permissions(6) = 0 Then '"Access To Employee Control" 
                    Session.Item("Allocate_EmployeeControl") = False
                Else
                    Session.Item("Allocate_EmployeeControl") = True
                End If

                If lia_Permissions(7) = 0 Then '""Access To Assign To All Employees"
                    ViewState.Item("Allocate_Allow_Access_To_ All_Emp") = False
                Else
                    ViewState.Item("Allocate_Allow_Access_To_ All_Emp") = True
                End If

                If lia_Permissions(8) = 0 Then '"Update % complete"
                    ViewState.Item("Allocate_Update_PercentComplete") = False
                Else
                    ViewState.Item("Allocate_Update_PercentComplete") = True
                End If


                If lia_Permissions(9) = 0 Then '"Update Memo"
                    ViewState.Item("Allocate_Update_Memo") = False
                Else
                    ViewState.Item("Allocate_Update_Memo") = True
                End If

                If lia_Permissions(10) = 0 Then '"Access To Notifications"
                    ViewState.Item("Allocate_Allow_Access_To_ Notifications") = False
                Else
                    ViewState.Item("Allocate_Allow_Access_To_ Notifications") = True
                End If
            Else
                Session.Item("Allocate_EmployeeControl") = True
                Session.Item("Allocate_AllowViewAllProjects") = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns one column, ID, with each active employee as "&lt;id&gt; |. &lt;first&gt;
    ''' &lt;last&gt; |. EMP" or "... |. VEN", plus each group as "&lt;EGID&gt; |. &lt;name&gt; |.
    ''' IsGroup".
    ''' </summary>
    Private Function fp_GetEmpVenWithGroups() As DataTable
        Dim lo_dt As DataTable
        Dim ls_SqlStmt As String
        ls_SqlStmt = ""
        Dim lb_ProjectControlON As Boolean
        Dim RecCount As String = "0"

        ' This is evaluated even for a blank project, but its result is used only when a project
        ' is entered.
        lb_ProjectControlON = gf_IsProjectControlON(txtProject.Text.Trim, Session.Item("cnGlobal"))
        ' A blank project, or one without project control, leaves RecCount "0", so the ProjectControl filter is not added.
        If Not txtProject.Text.Trim = String.Empty Then
            If lb_ProjectControlON = True Then
                ' A nonzero count of ControlType 1 rows for the project limits the employee half
                ' of the query to those ControlIDs.
                RecCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 1 AND ProjectID ='" & txtProject.Text.Trim.Replace("'", "''") & "'", Session.Item("cnGlobal"))
            End If

        Else
            ' Assigning integer 0 to the string makes it "0", which the RecCount <> "0" tests
            ' below treat as no restriction.
            RecCount = 0
        End If


        ' The Boolean is compared with the string "True" through implicit conversion; checked
        ' means vendors and vendor groups are included.
        If chk_Vendor.Checked = "True" Then
            Select Case UCase(Session("gs_DataProvider"))
                Case "JET"
                    ' JET uses iif(isnull(...)) where SQL Server uses ISNULL, so a missing first
                    ' or last name becomes an empty string in both providers.
                    ls_SqlStmt = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + IIf(Employee.IsSub=-1,'VEN','EMP') as ID FROM Employee WHERE ((Status = 'Active' ))"
                    If RecCount <> "0" Then
                        ls_SqlStmt += " AND EmployeeID IN("
                        ls_SqlStmt = ls_SqlStmt & " SELECT ControlID FROM ProjectControl WHERE ControlType= 1 AND ProjectID='" & txtProject.Text.Trim.Replace("'", "''") & "'"
                        ls_SqlStmt += ") "
                    End If

                    ' Groups are never filtered by project control, and UNION removes duplicate
                    ' rows from the combined list.
                    ls_SqlStmt += "  UNION SELECT   EGID + ' |. ' + EGName  + ' |. ' + 'IsGroup' AS ID FROM EmployeeGroup    "
                Case "SQL"
                    ls_SqlStmt = "SELECT EmployeeID + ' |. ' + ISNULL(EmpFName,'') + ' ' + ISNULL(EmpLName,'') + ' |. ' + (CASE WHEN (Employee.IsSub=-1) THEN 'VEN' ELSE 'EMP' END) as ID FROM Employee WHERE ((Status = 'Active' ))"
                    If RecCount <> "0" Then
                        ls_SqlStmt += " AND EmployeeID IN("
                        ls_SqlStmt = ls_SqlStmt & " SELECT ControlID FROM ProjectControl WHERE ControlType= 1 AND ProjectID='" & txtProject.Text.Trim.Replace("'", "''") & "'"
                        ls_SqlStmt += ") "
                    End If

                    ls_SqlStmt += "  UNION SELECT   EGID + ' |. ' + EGName  + ' |. ' + 'IsGroup' AS ID FROM EmployeeGroup    "
            End Select

        ElseIf chk_Vendor.Checked = "False" Then
            Select Case UCase(Session("gs_DataProvider"))
                Case "JET"
                    ' Unchecked drops employees with IsSub = -1 (shown as VEN) and groups with
                    ' IsVendorGroup = -1.
                    ls_SqlStmt = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + IIf(Employee.IsSub=-1,'VEN','EMP') as ID FROM Employee WHERE ((Status = 'Active' AND IsSub <> -1)) "
                    If RecCount <> "0" Then
                        ls_SqlStmt += " AND EmployeeID IN("
                        ls_SqlStmt = ls_SqlStmt & " SELECT ControlID FROM ProjectControl WHERE ControlType= 1 AND ProjectID='" & txtProject.Text.Trim.Replace("'", "''") & "'"
                        ls_SqlStmt += ") "
                    End If
                    ls_SqlStmt += " UNION SELECT   EGID + ' |. ' + EGName  + ' |. ' + 'IsGroup' AS ID FROM EmployeeGroup WHERE IsVendorGroup <> -1   "

                Case "SQL"
                    ls_SqlStmt = "SELECT EmployeeID + ' |. ' + ISNULL(EmpFName,'') + ' ' + ISNULL(EmpLName,'')  + ' |. ' + (CASE WHEN (Employee.IsSub=-1) THEN 'VEN' ELSE 'EMP' END) as ID FROM Employee WHERE ((Status = 'Active' AND IsSub <> -1)) "
                    If RecCount <> "0" Then
                        ls_SqlStmt += " AND EmployeeID IN("
                        ls_SqlStmt = ls_SqlStmt & " SELECT ControlID FROM ProjectControl WHERE ControlType= 1 AND ProjectID='" & txtProject.Text.Trim.Replace("'", "''") & "'"
                        ls_SqlStmt += ") "
                    End If

                    ls_SqlStmt += " UNION SELECT   EGID + ' |. ' + EGName  + ' |. ' + 'IsGroup' AS ID FROM EmployeeGroup WHERE IsVendorGroup <> -1   "
            End Select
        End If

        lo_dt = gf_GetDataTable(Session.Item("cnGlobal"), ls_SqlStmt, 0, 10, Session.Item("MaximumRecords"), True)
        Return lo_dt
    End Function

    Private Sub fp_SetControlLoc()


        panelmain2.Style.Item("visibility") = "visible"
        panelmain2.Style.Item("display") = "block"
        gridEmpControlData.Style.Item("top") = "208px"

    End Sub


    ''' <summary>
    ''' pType selects the path: ALLOCATION uses the form's employee and activity fields,
    ''' NOTIFICATIONS uses pLineID and passes the remaining arguments to fp_Send; any other value
    ''' sends nothing.
    ''' </summary>
    Private Sub fp_SendNotificationsAndEmails(ByVal pType As String, Optional ByVal pLineID As String = "", Optional ByVal StartDate As String = "", Optional ByVal EndDate As String = "", Optional ByVal IsExpense As Int16 = 0, Optional ByVal ID As String = "", Optional ByVal Units As Double = 0.0, Optional ByVal ProjectID As String = "")
        Dim ls_EmailFrom As String
        Dim ls_SqlStmt As String
        Dim lo_dt As DataTable

        Dim lo_dt2 As DataTable
        Dim li_Count As Integer
        Dim ls_ToAddress As String
        Dim ls_UnitOrHrs As String

        ' Both paths use the same sender address from the smtpOutGoingEmailAdd setting.
        ls_EmailFrom = mdlGProc.gf_GetSettings(Session("cnGlobal"), "smtpOutGoingEmailAdd", "", False, "")

        Select Case pType

            Case "ALLOCATION"
                ' The key is built from the trimmed, upper-cased user ID, so user "abc" reads
                ' "ABC_NOTIFY_ALLOCATE_VIA_EMAIL"; the default "0" converts to False and skips the
                ' whole allocation path.
                If mdlGProc.gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").Trim.ToUpper & "_NOTIFY_ALLOCATE_VIA_EMAIL", "0", False, "") Then
                    ' A non-blank activity means an hours allocation, otherwise units; the word
                    ' only goes into the subject and body text.
                    ls_UnitOrHrs = IIf(txtActivity.Text <> "", "Hours", "Units")

                    ' For a group, txtEmployee holds the EGID, and each member listed in
                    ' EmployeeGroupDetail is notified separately.
                    If hdnEmployee.Value = "IsGroup" Then

                        lo_dt = gf_GetDataTable2(Session.Item("cnGlobal"), "SELECT EmployeeID FROM EmployeeGroupDetail WHERE EGID = '" & txtEmployee.Text.Trim.Replace("'", "''") & "';", True)

                        If lo_dt.Rows.Count > 0 Then
                            For li_Count = 0 To lo_dt.Rows.Count - 1

                                ls_ToAddress = gf_ExecuteQueryScalar("SELECT EmpEmail FROM Employee WHERE EmployeeID = '" & lo_dt.Rows(li_Count).Item("EmployeeID").ToString.Replace("'", "''") & "';", Session.Item("cnGlobal"))

                                ' A member with no email address gets no email but can still get
                                ' the in-app message below.
                                If ls_ToAddress <> "" Then
                                    gf_SendEmail(ls_ToAddress, "", "", ls_EmailFrom, Session.Item("gs_UserID") & " has allocated " & ls_UnitOrHrs & " to you", Session.Item("gs_UserID") & " has allocated " & ls_UnitOrHrs & " to you")
                                End If


                                ' The in-app message goes out unless this per-user setting is
                                ' exactly "1"; the default "0" sends it.
                                If mdlGProc.gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToString.ToUpper.Trim & "_SEND_BQMESSAGES_FOR_NOTIFICATIONS", "0", False, "") <> "1" Then
                                    mdlGProc.gf_SendMessage(Session("gs_UserID") & " has allocated " & ls_UnitOrHrs & " to you", lo_dt.Rows(li_Count).Item("EmployeeID"), Session("gs_UserID"))
                                End If

                            Next
                        End If
                    Else

                        ' For a single employee, txtEmployee is the EmployeeID and the email goes
                        ' to that employee's EmpEmail.
                        ls_ToAddress = gf_ExecuteQueryScalar("SELECT EmpEmail FROM Employee WHERE EmployeeID = '" & txtEmployee.Text.Trim.Replace("'", "''") & "';", Session.Item("cnGlobal"))

                        gf_SendEmail(ls_ToAddress, "", "", ls_EmailFrom, Session.Item("gs_UserID") & " has allocated " & ls_UnitOrHrs & " to you", Session.Item("gs_UserID") & " has allocated " & ls_UnitOrHrs & " to you")

                        If mdlGProc.gf_GetSettings(Session("cnGlobal"), Session("gs_UserID").ToString.ToUpper.Trim & "_SEND_BQMESSAGES_FOR_NOTIFICATIONS", "0", False, "") <> "1" Then
                            mdlGProc.gf_SendMessage(Session("gs_UserID") & " has allocated " & ls_UnitOrHrs & " to you", txtEmployee.Text.Trim, Session("gs_UserID"))
                        End If

                    End If

                End If

            Case "NOTIFICATIONS"
                ' Selects members linked to this allocation line (pLineID) with Allocation entry
                ' type who asked to be told on any change (NotifyUpon=1).
                ls_SqlStmt = "SELECT EmployeeID,IsGroup,NotificationMethod,NotifyUpon FROM NotificationMembers "
                ls_SqlStmt = ls_SqlStmt & "WHERE (EntryType = " & CInt(NotificationType.Allocation) & ") "
                ls_SqlStmt = ls_SqlStmt & "AND (LinkedRecordID = '" & pLineID.Replace("'", "''") & "') "
                ls_SqlStmt = ls_SqlStmt & " AND (NotifyUpon=1"

                ' With the flag set, the filter ends "(NotifyUpon=1 OR NotifyUpon=2);" and the
                ' flag is cleared, so the next call reverts to NotifyUpon=1 only.
                If fb_TaskCompleted = True Then
                    ls_SqlStmt = ls_SqlStmt & " OR NotifyUpon=2"
                    fb_TaskCompleted = False
                End If
                ls_SqlStmt = ls_SqlStmt & ");"
                lo_dt2 = gf_GetDataTable2(Session.Item("cnGlobal"), ls_SqlStmt, True)

                ' fp_Send is called only when at least one member matches; with no rows nothing is
                ' sent.
                If lo_dt2.Rows.Count > 0 Then
                    fp_Send(ls_EmailFrom, lo_dt2, StartDate, EndDate, IsExpense, ID, Units, ProjectID)
                End If

        End Select

    End Sub

End Class
End Namespace

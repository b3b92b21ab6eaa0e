Imports System.Configuration
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

' General procedures of the WebSuite pages: settings, security strings, number and date text,
' messages and alerts, the event log, ID history, e-mail and in-app messages, linked files and
' workflow rows.
Public Module mdlGProc

    Private ReadOnly mo_LogLock As New Object

    Private ReadOnly Property Session As SessionState.HttpSessionState
        Get
            Return HttpContext.Current.Session
        End Get
    End Property

    Private ReadOnly Property SessionConnection As OleDbConnection
        Get
            Return CType(Session("cnGlobal"), OleDbConnection)
        End Get
    End Property

#Region "Settings and security"

    ' The user part of a per-user setting: the upper-cased user ID; "" for an application setting.
    Private Function ff_SettingUser(ByVal pb_PerUser As Boolean, ByVal ps_UserID As String) As String
        If pb_PerUser Then Return If(ps_UserID, "").Trim.ToUpper
        Return ""
    End Function

    ' A setting of the data file (Settings table), or ps_Default when it is not stored.
    Public Function gf_GetSettings(ByVal cn As OleDbConnection, ByVal ps_Key As String, ByVal ps_Default As String, ByVal pb_PerUser As Boolean, ByVal ps_UserID As String) As String
        Dim ldt As DataTable = gf_GetParamTable(cn, "SELECT SettingValue FROM Settings WHERE SettingID=? AND UserID=?", ps_Key, ff_SettingUser(pb_PerUser, ps_UserID))
        If ldt.Rows.Count = 0 OrElse IsDBNull(ldt.Rows(0)(0)) Then Return ps_Default
        Return CStr(ldt.Rows(0)(0))
    End Function

    ' Stores a setting, replacing the value kept under the same key.
    Public Function gf_WriteSettings(ByVal cn As OleDbConnection, ByVal ps_Key As String, ByVal po_Value As Object, ByVal pb_PerUser As Boolean, ByVal ps_UserID As String) As Boolean
        Dim ls_User As String = ff_SettingUser(pb_PerUser, ps_UserID)
        Dim ls_Value As String = gf_ValueToText(po_Value)
        If gf_ExecuteParamQuery(cn, "UPDATE Settings SET SettingValue=? WHERE SettingID=? AND UserID=?", ls_Value, ps_Key, ls_User) = 0 Then
            gf_ExecuteParamQuery(cn, "INSERT INTO Settings (SettingID, UserID, SettingValue) VALUES (?, ?, ?)", ps_Key, ls_User, ls_Value)
        End If
        Return True
    End Function

    ' The user's security string of a module (SecurityTable.Settings): flags between pipes, e.g.
    ' "|1|0|1|", where an empty slot means allowed. "" when the user has no row for the module.
    Public Function gf_GetSecuritySettings(ByVal pi_ModuleID As Integer, ByVal ps_UserID As String, ByVal cn As OleDbConnection, ByVal pb_Flag1 As Boolean, ByVal pb_Flag2 As Boolean) As String
        Dim ldt As DataTable = gf_GetParamTable(cn, "SELECT Settings FROM SecurityTable WHERE ModuleID=? AND EmployeeID=?", pi_ModuleID, If(ps_UserID, "").Trim)
        If ldt.Rows.Count = 0 Then Return ""
        Return gf_ValueToText(ldt.Rows(0)(0))
    End Function

    ' True when flag pi_Position of a security string is allowed (an empty or missing slot is).
    Public Function gf_SecurityFlag(ByVal ps_Security As String, ByVal pi_Position As Integer) As Boolean
        Dim la_Flags() As String = If(ps_Security, "").Trim("|"c).Split("|"c)
        Return pi_Position >= la_Flags.Length OrElse la_Flags(pi_Position).Trim = "" OrElse la_Flags(pi_Position).Trim <> "0"
    End Function

    ' True when project control applies to the project: it has ProjectControl rows.
    Public Function gf_IsProjectControlON(ByVal ps_ProjectID As String, ByVal cn As OleDbConnection) As Boolean
        If If(ps_ProjectID, "").Trim = "" Then Return False
        Return gf_GetParamTable(cn, "SELECT COUNT(*) FROM ProjectControl WHERE ProjectID=?", ps_ProjectID.Trim).Rows(0)(0) > 0
    End Function

    ' The project's ProjectControl IDs of one control type as a quoted comma list; "" when none.
    Public Function gf_GetProjectCtrlItems(ByVal pi_ControlType As Integer, ByVal ps_ProjectID As String, ByVal cn As OleDbConnection) As String
        Dim ldt As DataTable = gf_GetParamTable(cn, "SELECT ControlID FROM ProjectControl WHERE ControlType=? AND ProjectID=?", pi_ControlType, If(ps_ProjectID, "").Trim)
        Dim la_IDs As New List(Of String)
        For Each ldr As DataRow In ldt.Rows
            la_IDs.Add("'" & gf_ValueToText(ldr(0)).Replace("'", "''") & "'")
        Next
        Return String.Join(",", la_IDs)
    End Function

    ' The default classification of time and expense entries (setting DEFAULT_CLASSIFICATION) when
    ' none is given.
    Public Function gf_GetClassification(ByVal ps_Classification As String, ByVal ps_ProjectID As String, ByVal ps_EmployeeID As String) As String
        If If(ps_Classification, "") <> "" Then Return ps_Classification
        Return gf_GetSettings(SessionConnection, "DEFAULT_CLASSIFICATION", "", False, "")
    End Function

    ' Forgets the last AJAX request of the time entry and expense log screens, so that the next
    ' refresh is answered afresh.
    Public Sub gp_ResetTEEL(ByVal pb_Flag As Boolean)
        For Each ls_Key As String In New String() {"LastAjaxSenderID", "LastAjaxEmployeeID", "LastAjaxProjectID", "LastAjaxFilterOn", "LastAjaxActivityID", "LastAjaxExpenseID"}
            Session.Remove(ls_Key)
        Next
    End Sub

#End Region

#Region "Text, numbers and dates"

    ' Text for a quoted SQL literal: single quotes doubled.
    Public Function gf_CleanString(ByVal ps_Text As String) As String
        Return If(ps_Text, "").Replace("'", "''")
    End Function

    ' Plain text of an RTF memo; text that is not RTF comes back as it is (the service's library does the work).
    Public Function CRTF2Text(ByVal ps_RTF As String) As String
        Return BQClassLibrary.GlobalProc.CRTF2Text(ps_RTF)
    End Function

    ' "MM/dd/yyyy" (with " HH:mm:ss" when pb_WithTime) for date literals in SQL.
    Public Function MakeUSDATE(ByVal po_Date As Object, Optional ByVal pb_WithTime As Boolean = False) As String
        Dim ld_Date As Date = CDate(po_Date)
        Return ld_Date.ToString(If(pb_WithTime, "MM/dd/yyyy HH:mm:ss", "MM/dd/yyyy"), CultureInfo.InvariantCulture)
    End Function

    ' ISO date-time text ("yyyy-MM-ddTHH:mm:ss"), read the same way by every SQL Server language.
    Public Function gf_ConvertDateToISOFormat(ByVal pd_Date As Date) As String
        Return pd_Date.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ' A date as the decimal day number that Jet stores (OLE Automation date).
    Public Function gf_GetDecimalDate(ByVal pd_Date As Date) As String
        Return pd_Date.ToOADate().ToString(CultureInfo.InvariantCulture)
    End Function

    ' Date text in the current culture for the given day, month and year.
    Public Function gf_ConvertDateToString(ByVal po_Day As Object, ByVal po_Month As Object, ByVal po_Year As Object) As String
        Return New Date(CInt(po_Year), CInt(po_Month), CInt(po_Day)).ToString("d", CultureInfo.CurrentCulture)
    End Function

    ' The weekday number (Sunday = 1 … Saturday = 7) of a day name of the current culture; "" when
    ' the name is not a day name.
    Public Function gf_ConvertWeekDayToNumber(ByVal ps_DayName As String) As String
        Dim la_Names() As String = CultureInfo.CurrentCulture.DateTimeFormat.DayNames
        For li As Integer = 0 To 6
            If String.Equals(la_Names(li), If(ps_DayName, "").Trim, StringComparison.CurrentCultureIgnoreCase) Then Return CStr(li + 1)
        Next
        Return ""
    End Function

    ' Number or currency text of the current culture ("$1,234.50") as US decimal text ("1234.50").
    Public Function gf_ConvertNumToUSDecimal(ByVal ps_Number As String) As String
        Dim ld_Value As Decimal
        If Decimal.TryParse(If(ps_Number, "").Trim, NumberStyles.Currency, CultureInfo.CurrentCulture, ld_Value) Then
            Return ld_Value.ToString(CultureInfo.InvariantCulture)
        End If
        Return ps_Number
    End Function

    ' US decimal text ("1234.50") as number text of the current culture.
    Public Function gf_ConvertUSNumToGlobalDecimal(ByVal ps_Number As String) As String
        Dim ld_Value As Decimal
        If Decimal.TryParse(If(ps_Number, "").Trim, NumberStyles.Number, CultureInfo.InvariantCulture, ld_Value) Then
            Return ld_Value.ToString(CultureInfo.CurrentCulture)
        End If
        Return ps_Number
    End Function

    ' The GUID text (no braces) of a well-formed GUID; "" for anything else.
    Public Function gf_IsGuidMalformed(ByVal po_Guid As Object) As String
        Dim lg_Guid As Guid
        If po_Guid Is Nothing OrElse IsDBNull(po_Guid) Then Return ""
        If TypeOf po_Guid Is Guid Then Return po_Guid.ToString()
        If Guid.TryParse(CStr(po_Guid).Trim, lg_Guid) Then Return lg_Guid.ToString()
        Return ""
    End Function

    ' Decimal places of units, rates and amounts (session keys set at login).
    Public ReadOnly Property gs_DecimalPlacesForUnits As Integer
        Get
            Return ff_SessionInteger("gs_DecimalPlacesForUnits", 2)
        End Get
    End Property

    Public ReadOnly Property gs_DecimalPlacesForRates As Integer
        Get
            Return ff_SessionInteger("gs_DecimalPlacesForRates", 2)
        End Get
    End Property

    Public ReadOnly Property gs_DecimalPlacesForAmounts As Integer
        Get
            Return ff_SessionInteger("gs_DecimalPlacesForAmounts", 2)
        End Get
    End Property

    Private Function ff_SessionInteger(ByVal ps_Key As String, ByVal pi_Default As Integer) As Integer
        If HttpContext.Current Is Nothing OrElse Session Is Nothing OrElse Session(ps_Key) Is Nothing Then Return pi_Default
        Return CInt(Session(ps_Key))
    End Function

    ' Sets the display format of grid columns by kind: "Unit" as a number, "Rate" and "Amount" as
    ' currency, each with its decimal places.
    Public Sub gf_ApplyDecimalFormatterToGridColumn(ByVal pa_Columns() As Object, ByVal pa_Kinds() As Object, ByVal pb_Flag As Boolean)
        For li As Integer = 0 To pa_Columns.Length - 1
            Dim lo_Column As BoundColumn = TryCast(pa_Columns(li), BoundColumn)
            If lo_Column Is Nothing Then Continue For
            Select Case CStr(pa_Kinds(li))
                Case "Unit"
                    lo_Column.DataFormatString = "{0:N" & gs_DecimalPlacesForUnits & "}"
                Case "Rate"
                    lo_Column.DataFormatString = "{0:C" & gs_DecimalPlacesForRates & "}"
                Case "Amount"
                    lo_Column.DataFormatString = "{0:C" & gs_DecimalPlacesForAmounts & "}"
            End Select
        Next
    End Sub

#End Region

#Region "Page helpers"

    ' HTML written in place of a page whose session has expired: an alert, then the login page.
    Public ReadOnly Property gs_SessionExpireMessage As String
        Get
            Return "<script language=Javascript> alert('Your session has expired. Please log in again.'); window.top.location.href='" & ff_LoginUrl() & "'; </script>"
        End Get
    End Property

    ' HTML written in place of a page the user has no permission to open.
    Public ReadOnly Property gs_SecurityPermissionMessage As String
        Get
            Return "<html><body><p>You do not have permission to access this screen.</p><p><a href='" & ff_LoginUrl() & "'>Back</a></p></body></html>"
        End Get
    End Property

    Private Function ff_LoginUrl() As String
        Return VirtualPathUtility.ToAbsolute("~/Default.aspx")
    End Function

    ' Clears what the page has written so far, so that the session-expired message is all the
    ' response holds.
    Public Sub gp_DisplaySessionTimeOutMessage()
        HttpContext.Current.Response.Clear()
    End Sub

    ' Registers the client variables of the user's number, currency and date formats, read by the
    ' page scripts (NumericOnly, calcAmount, validateDates2).
    Public Sub gp_AddGlobalClientVar(ByVal po_Page As Page)
        Dim lo_Number As NumberFormatInfo = CultureInfo.CurrentCulture.NumberFormat
        Dim lo_Date As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
        Dim ls_Script As String = "<script language=Javascript>" & _
            "var gs_DecimalSeparator='" & HttpUtility.JavaScriptStringEncode(lo_Number.NumberDecimalSeparator) & "';" & _
            "var gs_GroupSeparator='" & HttpUtility.JavaScriptStringEncode(lo_Number.NumberGroupSeparator) & "';" & _
            "var gs_CurrencySymbol='" & HttpUtility.JavaScriptStringEncode(lo_Number.CurrencySymbol) & "';" & _
            "var gs_DateSeparator='" & HttpUtility.JavaScriptStringEncode(lo_Date.DateSeparator) & "';" & _
            "var gs_ShortDatePattern='" & HttpUtility.JavaScriptStringEncode(lo_Date.ShortDatePattern) & "';" & _
            "var gi_NoDecimals=" & ff_SessionInteger("No_Decimals", 2) & ";" & _
            "var gi_DecimalPlacesForUnits=" & gs_DecimalPlacesForUnits & ";" & _
            "var gi_DecimalPlacesForRates=" & gs_DecimalPlacesForRates & ";" & _
            "var gi_DecimalPlacesForAmounts=" & gs_DecimalPlacesForAmounts & ";</script>"
        po_Page.ClientScript.RegisterClientScriptBlock(GetType(mdlGProc), "GlobalClientVar", ls_Script)
    End Sub

    ' Shows the start-up message of a screen (setting SCREEN_MESSAGE_<id>) once a session.
    Public Sub gp_MessageAlert(ByVal pi_ScreenID As Integer, ByVal po_Page As Page, ByVal pb_Flag As Boolean)
        Dim ls_Key As String = "SCREEN_MESSAGE_" & pi_ScreenID
        If Session(ls_Key & "_Shown") = True Then Exit Sub
        Dim ls_Message As String = gf_GetSettings(SessionConnection, ls_Key, "", False, "")
        If ls_Message = "" Then Exit Sub
        Session(ls_Key & "_Shown") = True
        po_Page.ClientScript.RegisterStartupScript(GetType(mdlGProc), ls_Key, "<script language=Javascript> alert('" & HttpUtility.JavaScriptStringEncode(ls_Message) & "'); </script>")
    End Sub

    ' Fills month (1-12), day (1-31) and year lists with unpadded numbers, each after its
    ' placeholder item ("MM", "DD", "YYYY"); the years run from ten before to ten after this year.
    Public Sub gp_FillDateDropdowns(ByVal po_Month As DropDownList, ByVal po_Day As DropDownList, ByVal po_Year As DropDownList, ByVal pb_Flag As Boolean)
        po_Month.Items.Clear()
        po_Day.Items.Clear()
        po_Year.Items.Clear()
        po_Month.Items.Add(New ListItem("MM", "MM"))
        po_Day.Items.Add(New ListItem("DD", "DD"))
        po_Year.Items.Add(New ListItem("YYYY", "YYYY"))
        For li As Integer = 1 To 12
            po_Month.Items.Add(New ListItem(CultureInfo.CurrentCulture.DateTimeFormat.GetAbbreviatedMonthName(li), CStr(li)))
        Next
        For li As Integer = 1 To 31
            po_Day.Items.Add(New ListItem(CStr(li), CStr(li)))
        Next
        For li As Integer = Today.Year - 10 To Today.Year + 10
            po_Year.Items.Add(New ListItem(CStr(li), CStr(li)))
        Next
    End Sub

    ' Puts the day list before the month list when the culture writes the day first.
    Public Sub gp_SetDDmonthDDdayLocation(ByVal po_Month As DropDownList, ByVal po_Day As DropDownList)
        Dim ls_Pattern As String = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLower
        If ls_Pattern.IndexOf("d"c) > ls_Pattern.IndexOf("m"c) Then Exit Sub
        Dim lo_Parent As Control = po_Month.Parent
        If lo_Parent Is Nothing OrElse po_Day.Parent IsNot lo_Parent Then Exit Sub
        Dim li_Month As Integer = lo_Parent.Controls.IndexOf(po_Month)
        Dim li_Day As Integer = lo_Parent.Controls.IndexOf(po_Day)
        If li_Day < li_Month Then Exit Sub
        lo_Parent.Controls.Remove(po_Day)
        lo_Parent.Controls.AddAt(li_Month, po_Day)
    End Sub

    ' Selects ps_Value in the list, adding it first when the list lacks it.
    Public Sub gf_HandleMissingComboItem(ByVal po_Combo As DropDownList, ByVal ps_Value As String)
        If po_Combo.Items.FindByValue(ps_Value) Is Nothing Then po_Combo.Items.Add(New ListItem(ps_Value, ps_Value))
        po_Combo.SelectedValue = ps_Value
    End Sub

    ' A map of each column's header text (trimmed) to its index; the first of equal headers wins.
    Public Function gf_fillColumnIndexFromGrid(ByVal po_Grid As WebControl) As Dictionary(Of String, Integer)
        Dim lo_Map As New Dictionary(Of String, Integer)
        Dim la_Headers As New List(Of String)
        If TypeOf po_Grid Is GridView Then
            For Each lo_Field As DataControlField In CType(po_Grid, GridView).Columns
                la_Headers.Add(lo_Field.HeaderText)
            Next
        ElseIf TypeOf po_Grid Is DataGrid Then
            For Each lo_Column As DataGridColumn In CType(po_Grid, DataGrid).Columns
                la_Headers.Add(lo_Column.HeaderText)
            Next
        End If
        For li As Integer = 0 To la_Headers.Count - 1
            Dim ls_Key As String = If(la_Headers(li), "").Trim
            If Not lo_Map.ContainsKey(ls_Key) Then lo_Map.Add(ls_Key, li)
        Next
        Return lo_Map
    End Function

    ' The report choice of a screen: the first call lists the screen's report files (ReportsPath)
    ' in po_List, then "Close List"; once one is picked, it is printed with the record filter.
    Public Sub gp_HandlePrintDialogue(ByVal ps_ReportName As String, ByVal ps_RecordFilter As String, ByVal po_List As ListBox, ByVal po_Page As Page)
        If ps_ReportName = "" AndAlso po_List.SelectedIndex >= 0 Then ps_ReportName = po_List.SelectedValue
        If ps_ReportName = "Close List" Then
            po_List.Visible = False
            po_List.SelectedIndex = -1
            Exit Sub
        End If
        If ps_ReportName = "" Then
            po_List.Items.Clear()
            Dim ls_Folder As String = CStr(Session("ReportsPath"))
            If ls_Folder <> "" AndAlso Directory.Exists(ls_Folder) Then
                For Each ls_File As String In Directory.GetFiles(ls_Folder, "PurchaseOrder*.rpt")
                    po_List.Items.Add(New ListItem(Path.GetFileNameWithoutExtension(ls_File), Path.GetFileName(ls_File)))
                Next
            End If
            po_List.Visible = True
            If po_List.Items.Count = 0 Then Alert.Show("No report is available.", "alert")
            po_List.Items.Add("Close List")
            Exit Sub
        End If
        po_List.Visible = False
        po_List.SelectedIndex = -1
        Dim ls_Result As String = mdlReports.gp_PrintReportNET("PV", CStr(Session("ReportsPath")) & "\" & ps_ReportName, ps_RecordFilter, 0, New String() {}, New String() {}, "", True, "", False, Nothing, "", False, False, "", Nothing, "", "")
        If ls_Result = "" Then
            po_Page.ClientScript.RegisterStartupScript(GetType(mdlGProc), "ReportWindow", "<script language=Javascript> var RptWnd=window.open('" & VirtualPathUtility.ToAbsolute("~/ReportCenter/Report_View.aspx") & "','Report','status=0,toolbar=0,scrollbars=1,resizable=1');if(RptWnd!=null){RptWnd.focus()}</script>")
        ElseIf ls_Result <> "False" Then
            Alert.Show(ls_Result, "alert")
        End If
    End Sub

    ' Opens the filter editor of a list kind (Activity, Employee, Expense, Project, Client) in a
    ' window. The editor sets Session("FromFilterPage") and reloads this page; focus then goes back
    ' to the control named in Session("Control_ID").
    Public Sub gp_OpenFilterWindow(ByVal ps_Kind As String, ByVal po_Page As Page, ByVal ps_ControlID As String)
        Session("Control_ID") = ps_ControlID
        Session("FilterKind") = ps_Kind
        Dim ls_Url As String = VirtualPathUtility.ToAbsolute("~/Filters/Filter.aspx") & "?Type=" & HttpUtility.UrlEncode(ps_Kind)
        po_Page.ClientScript.RegisterStartupScript(GetType(mdlGProc), "FilterWindow", "<script language=Javascript> var Fwnd=window.open('" & HttpUtility.JavaScriptStringEncode(ls_Url) & "','Filter','status=0,top=100,left=200,toolbar=0,height=450,width=600,scrollbars=1,resizable=1');if(Fwnd!=null){Fwnd.focus()}</script>")
    End Sub

#End Region

#Region "Logs, history, messages, mail, links and workflow"

    ' The event log file (appSettings EventLogFile, a path under the application by default).
    Private Function ff_EventLogFile() As String
        Dim ls_File As String = ConfigurationManager.AppSettings("EventLogFile")
        If String.IsNullOrEmpty(ls_File) Then ls_File = "~/App_Data/EventLog.txt"
        If ls_File.StartsWith("~") Then ls_File = HttpContext.Current.Server.MapPath(ls_File)
        Return ls_File
    End Function

    Private Sub gp_AppendLog(ByVal ps_Line As String)
        Dim ls_File As String = ff_EventLogFile()
        SyncLock mo_LogLock
            Directory.CreateDirectory(Path.GetDirectoryName(ls_File))
            File.AppendAllText(ls_File, Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & vbTab & ps_Line & Environment.NewLine)
        End SyncLock
    End Sub

    ' Writes who did what to which record (actions New, Modify, Delete) to the event log.
    Public Sub WriteToEventLogFile(ByVal ps_UserID As String, ByVal ps_Module As String, ByVal ps_Action As String, ByVal ps_RecordKey As String)
        gp_AppendLog(ps_UserID & vbTab & ps_Module & vbTab & ps_Action & vbTab & ps_RecordKey)
    End Sub

    ' Writes an exception to the event log and, when pb_Show and a page handles the request, shows
    ' its message.
    Public Sub gp_ExceptionHandler(ByVal ex As Exception, ByVal pb_Show As Boolean)
        Dim ls_User As String = ""
        If HttpContext.Current IsNot Nothing AndAlso Session IsNot Nothing Then ls_User = CStr(Session("gs_UserID"))
        Try
            gp_AppendLog(ls_User & vbTab & "Error" & vbTab & ex.GetType().Name & vbTab & ex.Message.Replace(vbCrLf, " ").Replace(vbLf, " "))
        Catch
        End Try
        If pb_Show Then Alert.Show(ex.Message, "alert")
    End Sub

    ' Records a changed or deleted record ID (kind 1 = delete) in IDChangeHistory.
    Public Sub gp_ChangeIDHistoryAddRecord(ByVal pi_Kind As Integer, ByVal ps_Table As String, ByVal ps_OldID As String, ByVal ps_NewID As String, ByVal ps_UserID As String)
        gf_ExecuteParamQuery(SessionConnection, "INSERT INTO IDChangeHistory (HistoryID, ChangeType, TableName, OldID, NewID, ChangedBy, ChangedOn) VALUES (?, ?, ?, ?, ?, ?, ?)", _
                             Guid.NewGuid(), pi_Kind, ps_Table, ps_OldID, ps_NewID, ps_UserID, DateTime.UtcNow)
    End Sub

    ' Removes the workflow rows of a record (entity type 15 = purchase order).
    Public Function gf_DeleteFromWorkFlow(ByVal ps_EntityID As String, ByVal pb_Flag As Boolean, ByVal po_Extra As Object, ByVal pi_EntityType As Integer) As Boolean
        gf_ExecuteParamQuery(SessionConnection, "DELETE FROM WorkFlow WHERE EntityType=? AND EntityID=?", pi_EntityType, If(ps_EntityID, "").Trim)
        Return True
    End Function

    ' The GUID in a record ID ("x", "{x}" or "{guid {x}}"); Nothing when it holds none.
    Private Function ff_FindGuid(ByVal ps_ID As String) As Object
        Dim lo_Match As RegularExpressions.Match = RegularExpressions.Regex.Match(If(ps_ID, ""), "[0-9a-fA-F]{8}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{12}")
        If Not lo_Match.Success Then Return Nothing
        Return New Guid(lo_Match.Value)
    End Function

    ' Counts the files linked to a record (LinkedFiles by record GUID) into pi_Count and gives the
    ' text of its link tooltip.
    Public Function gf_GetLinkFilesCount(ByVal pi_EntryType As Integer, ByVal ps_EntryID As String, ByRef pi_Count As Integer) As String
        Dim lo_ID As Object = ff_FindGuid(ps_EntryID)
        pi_Count = 0
        If lo_ID IsNot Nothing Then pi_Count = CInt(gf_GetParamTable(SessionConnection, "SELECT COUNT(*) FROM LinkedFiles WHERE EntryType=? AND LinkedRecordID=?", pi_EntryType, lo_ID).Rows(0)(0))
        If pi_Count = 0 Then Return "Link Files"
        Return pi_Count & " file(s) linked"
    End Function

    ' Removes the links of the files attached to a record (by record GUID).
    Public Sub gp_DeleteAttachedFiles(ByVal ps_EntryID As String, ByVal ps_EntryName As String, ByVal pe_Type As FileAttachmentEntryType)
        Dim lo_ID As Object = ff_FindGuid(ps_EntryID)
        If lo_ID Is Nothing Then Exit Sub
        gf_ExecuteParamQuery(SessionConnection, "DELETE FROM LinkedFiles WHERE EntryType=? AND LinkedRecordID=?", CInt(pe_Type), lo_ID)
        WriteToEventLogFile(CStr(Session("gs_UserID")), ps_EntryName, "Delete Links", ps_EntryID)
    End Sub

    ' Counts the notification members of a record; ps_LinkedRecord is the record's GUID in braces
    ' (or in a {guid {…}} literal).
    Public Function gf_GetNotificationsCount(ByVal ps_LinkedRecord As String, ByVal pe_Type As NotificationType, ByVal ps_Extra As String) As Integer
        Dim lo_ID As Object = ff_FindGuid(ps_LinkedRecord)
        If lo_ID Is Nothing Then Return 0
        Return CInt(gf_GetParamTable(SessionConnection, "SELECT COUNT(*) FROM NotificationMembers WHERE EntryType=? AND LinkedRecordID=?", CInt(pe_Type), lo_ID).Rows(0)(0))
    End Function

    ' Sends an in-app message from one user to an employee (Messages table).
    Public Function gf_SendMessage(ByVal ps_Text As String, ByVal ps_ToEmployeeID As String, ByVal ps_FromUserID As String) As Boolean
        gf_ExecuteParamQuery(SessionConnection, "INSERT INTO Messages (MessageID, FromEmployeeID, ToEmployeeID, MessageText, SentOn, IsRead) VALUES (?, ?, ?, ?, ?, ?)", _
                             Guid.NewGuid(), If(ps_FromUserID, ""), If(ps_ToEmployeeID, ""), If(ps_Text, ""), DateTime.UtcNow, 0)
        Return True
    End Function

    ' Sends an e-mail through the SMTP server of appSettings SmtpHost/SmtpPort. ps_To, ps_CC and
    ' ps_BCC may hold several comma-separated addresses; without ps_From, appSettings MailFrom is the
    ' sender. False when the mail could not be sent (the reason goes to the event log).
    Public Function gf_SendEmail(ByVal ps_To As String, ByVal ps_CC As String, ByVal ps_BCC As String, ByVal ps_From As String, ByVal ps_Subject As String, ByVal ps_Body As String) As Boolean
        Try
            Dim ls_From As String = If(String.IsNullOrEmpty(ps_From), ConfigurationManager.AppSettings("MailFrom"), ps_From)
            Using lo_Mail As New MailMessage()
                lo_Mail.From = New MailAddress(ls_From)
                lo_Mail.To.Add(ps_To)
                If Not String.IsNullOrEmpty(ps_CC) Then lo_Mail.CC.Add(ps_CC)
                If Not String.IsNullOrEmpty(ps_BCC) Then lo_Mail.Bcc.Add(ps_BCC)
                lo_Mail.Subject = ps_Subject
                lo_Mail.Body = ps_Body
                Dim lo_Smtp As New SmtpClient(ConfigurationManager.AppSettings("SmtpHost"), CInt(If(ConfigurationManager.AppSettings("SmtpPort"), "25")))
                lo_Smtp.Send(lo_Mail)
            End Using
            Return True
        Catch ex As Exception
            gp_ExceptionHandler(ex, False)
            Return False
        End Try
    End Function

#End Region

End Module

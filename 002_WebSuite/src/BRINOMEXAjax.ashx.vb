Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI

''' <summary>
''' Answers asynchronous lookup requests from the time-entry and expense screens. Each request names
''' an operation and a sender. The handler stores freshly built lookup tables in session state and
''' writes one text reply whose fields are joined by fs_Separator. Implementing
''' IRequiresSessionState gives read-write session access, which is needed because the tables, the
''' project-control flag and the last-request snapshot all live in session. The rate helpers fill
''' the GetDataTables object's properties through ByRef arguments before the builders serialize
''' those properties.
''' </summary>
Public Class BRINOMEXAjax
    Implements System.Web.IHttpHandler, IRequiresSessionState
    ''' <summary>
    ''' Delimiter written between reply fields, so a reader can split the reply on it. The same " |.
    ''' " text is also used inside the ProjectFieldNames expressions, where it joins the project ID
    ''' and name in table rows.
    ''' </summary>
    Private fs_Separator As String = " |. "

    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' Returning False makes ASP.NET create a new handler instance for each request, so the
            ' instance field fs_Separator is never shared between concurrent requests.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Entry point. It reads the operation, handles the reset operation at once, then reads the
    ''' lookup parameters. The heavy builders run only when at least one parameter differs from the
    ''' previous request in the same session. After that, the snapshot of parameters is saved for
    ''' the next comparison. A repeated identical request writes an empty reply.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim ls_IDExpense As String
        Dim ls_IDEmployee As String
        Dim ls_IDActivity As String
        Dim ls_IDProject As String

        Dim lb_FilterOn As Boolean

        Dim ls_Operation As String
        Dim ls_SenderID As String
        Dim ls_TEIDDate As String
        Dim ls_ViewBy As String

        ' The operation parameter must be supplied, because it is upper-cased before any check.
        ' The comparison ignores case, so "refreshExpenseCodeList" and "REFRESHEXPENSECODELIST"
        ' dispatch the same way.
        ls_Operation = context.Request("operation")

        Select Case ls_Operation.ToUpper
            ' The reset operation calls gp_ResetTEEL and replies "done" before any other parameter
            ' is read. It exits before the snapshot update at the end, so the stored LastAjax
            ' values stay as they were and the next lookup is still compared against the earlier
            ' request.
            Case "RESETBRID"
                gp_ResetTEEL(False)
                context.Response.Write("done")
                Exit Sub
        End Select
 
        ls_SenderID = context.Request("senderid")
        ls_IDEmployee = context.Request("employeeid")
        ls_IDProject = context.Request("projectid")
        ls_IDActivity = context.Request("activityid")
        ls_IDExpense = context.Request("expenseid")

        ' CBool accepts the text forms that VB converts to Boolean, such as "true"/"false" or
        ' numeric strings, where "0" becomes False and any other number becomes True.
        lb_FilterOn = CBool(context.Request("filteron"))

        ls_TEIDDate = context.Request("teiddate")
        ' A client that sends the literal text "undefined" for viewby gets 999 instead. That value
        ' is later passed through CInt, so viewby must otherwise be numeric text or the conversion
        ' throws.
        If context.Request("viewby") = "undefined" Then
            ls_ViewBy = "999"
        Else
            ls_ViewBy = context.Request("viewby")
        End If

        ' Skip check: if the sender, employee, project, filter flag, activity, expense, date and
        ' view-by all equal the values stored by the last request, no table is rebuilt and nothing
        ' is written. Changing any one of the eight values, for example only the activity ID,
        ' triggers a full rebuild.
        If context.Session("LastAjaxSenderID") <> ls_SenderID _
           Or context.Session("LastAjaxEmployeeID") <> ls_IDEmployee _
           Or context.Session("LastAjaxProjectID") <> ls_IDProject _
           Or context.Session("LastAjaxFilterOn") <> lb_FilterOn _
           Or context.Session("LastAjaxActivityID") <> ls_IDActivity _
           Or context.Session("LastAjaxExpenseID") <> ls_IDExpense _
           Or context.Session("LastAjaxTEIDDate") <> ls_TEIDDate _
           Or context.Session("LastAjaxViewBy") <> ls_ViewBy Then

            ' Dispatch by operation. Both activity-list operations share BuildActivityTable. An
            ' operation name not listed here writes nothing, but the snapshot below is still
            ' updated.
            Select Case ls_Operation.ToUpper
                Case "REFRESHACTIVITYCODELIST", "REFRESHTIMERACTIVITYCODELIST"
                    BuildActivityTable(context, ls_SenderID, ls_IDEmployee, ls_IDProject, lb_FilterOn, ls_IDActivity, ls_TEIDDate, CInt(ls_ViewBy))
                Case "REFRESHEXPENSECODELIST"
                    BuildExpenseTable(context, ls_SenderID, ls_IDEmployee, ls_IDProject, lb_FilterOn, ls_IDExpense, CInt(ls_ViewBy))
                Case "GETTIMERATESANDCLASSIFICATION"
                    GetTimeRatesAndClassification(context, ls_SenderID, ls_IDEmployee, ls_IDProject, lb_FilterOn, ls_IDActivity, ls_TEIDDate, CInt(ls_ViewBy))
                Case "GETEXPENSERATESANDCLASSIFICATION"
                    GetExpenseRatesAndClassification(context, ls_SenderID, ls_IDEmployee, ls_IDProject, lb_FilterOn, ls_IDExpense, CInt(ls_ViewBy))
            End Select
        End If
        ' The snapshot is saved even when the builders were skipped or the operation was unknown.
        ' A later request is therefore compared with the most recent one, not with the most recent
        ' one that did work.
        context.Session("LastAjaxSenderID") = ls_SenderID
        context.Session("LastAjaxEmployeeID") = ls_IDEmployee
        context.Session("LastAjaxProjectID") = ls_IDProject
        context.Session("LastAjaxFilterOn") = lb_FilterOn
        context.Session("LastAjaxActivityID") = ls_IDActivity
        context.Session("LastAjaxExpenseID") = ls_IDExpense
        context.Session("LastAjaxTEIDDate") = ls_TEIDDate
        context.Session("LastAjaxViewBy") = ls_ViewBy
    End Sub

    ''' <summary>
    ''' Builds the activity-side lookup tables for one sender screen, stores them under
    ''' sender-specific session keys, and, for the sheet and timer senders, writes the rates and
    ''' control settings as one delimited reply. A sender other than SHEETVIEW, SIMPLETC or TIMER
    ''' only refreshes the project-control flag; it builds no tables and writes no reply.
    ''' </summary>
    Private Sub BuildActivityTable(ByVal context As System.Web.HttpContext, ByVal pSenderID As String, ByVal pEmployeeID As String, ByVal pProjectID As String, _
                                   ByVal pFilterOn As Boolean, ByVal pActivityID As String, ByVal pTEIDDate As String, ByVal pViewByIndex As Integer)
        Dim loGdtViews As AJAXEngine.GetDataTables

        ' The session provider name picks the SQL dialect for the table builder: "JET" (any case)
        ' selects Access syntax and every other provider value selects SQL. The same shared OleDb
        ' connection from session is used in both cases.
        If context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            loGdtViews = New AJAXEngine.GetDataTables(CType(context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            loGdtViews = New AJAXEngine.GetDataTables(CType(context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)
        End If

        ' The row limit comes from session when present, otherwise it defaults to 10000. It is set
        ' before any GetDataTable call so that every table built below uses it.
        If context.Session("MaximumRecords") IsNot Nothing Then
            loGdtViews.MaximumRecords = CInt(context.Session("MaximumRecords"))
        Else
            loGdtViews.MaximumRecords = 10000
        End If

        loGdtViews.CurrentEmployeeID = pEmployeeID
        loGdtViews.CurrentProjectID = pProjectID
        loGdtViews.CurrentUserLoggedIn = CStr(context.Session("gs_UserID"))
        loGdtViews.EmpFilter = CStr(context.Session("gs_EmpFilter"))

        loGdtViews.FiltersONOFF = pFilterOn

        ' ProjectFieldNames is an expression stored on the builder object. It shapes the project
        ' display text as ID, separator, name, and it applies to every later project table until
        ' it is reassigned.
        loGdtViews.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
        ' Project control is recomputed for the current project on each call and stored in
        ' session. The reply fragments and the simple screens read that session value, so it must
        ' be set before they run.
        context.Session("UseProjectCtrl") = gf_IsProjectControlON(pProjectID, CType(context.Session("cnGlobal"), OleDbConnection))
        loGdtViews.ProjectControl = CBool(context.Session("UseProjectCtrl"))

        ' Sender IDs are compared in upper case. Each branch reads its own family of session
        ' security flags: the TE flags for SHEETVIEW and SIMPLETC, and the Timer flags for TIMER.
        Select Case pSenderID.ToUpper
            Case "SHEETVIEW"

                ' These flags must be set before GetDataTable, because the builder object applies
                ' them when it filters the employee, vendor and project lists.
                loGdtViews.SkipEmployeeControl = CBool(context.Session("giTE_SkipEmployeeControl"))
                loGdtViews.ProjectControlOnEmployeeControl = CBool(context.Session("giTE_ApplyPConEC"))
                loGdtViews.GetAllEmployeeData = CBool(context.Session("giTERUDNUrTEs"))
                loGdtViews.EmployeeManagerSecurity = CBool(context.Session("gi_TEAllow_RUD_EmpMNGR"))
                loGdtViews.ProjectManagerSecurity = CBool(context.Session("gi_TEAllow_RUD_ProjMgrOnly"))

                'Get Default classification
                loGdtViews.Classification = gf_GetClassification(String.Empty, pProjectID, pEmployeeID)

                'Get Time Rate and Classification
                GetAjaxTimeRatesAndClassification(context, pProjectID, pEmployeeID, pActivityID, loGdtViews.BillRate, loGdtViews.CostRate, _
                                                  loGdtViews.Classification, loGdtViews.Billable, loGdtViews.Tax1, loGdtViews.Tax2, loGdtViews.Tax3)

                ' Only the combined EmpVen and Projects tables receive the requested view-by
                ' index. The employee, vendor, activity and account tables are always built with
                ' 999.
                context.Session("TcSVEmpVenTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", pViewByIndex)
                context.Session("TcSVEmployeeTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                context.Session("TcSVVendorTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                context.Session("TcSVProjectTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", pViewByIndex)
                context.Session("TcSVActivityTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                ' The account table is stored in session before GetIncomeAndExpenseAccountIDs
                ' runs. That method then finds it there instead of building its own copy, and it
                ' resolves the account IDs against this freshly built table.
                context.Session("TcSVIncomeExpenseAccountTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.IncomeExpenseAccount, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                ' "-1" makes the lookup read the Activity table for pActivityID. The resolved
                ' display texts land in the builder's IncomeAccountID and ExpenseAccountID
                ' properties through VB's copy-back of ByRef property arguments.
                GetIncomeAndExpenseAccountIDs(context, "-1", pActivityID, loGdtViews.IncomeAccountID, loGdtViews.ExpenseAccountID)

                ' Getting TE start & stop time for New item ...
                If pEmployeeID <> "" Then
                    ' Start and stop defaults are only looked up when an employee is given. With
                    ' an empty employee, StartTime and StopTime keep whatever the builder object
                    ' holds.
                    GetStartStopTimeValues(context, pTEIDDate, pEmployeeID, loGdtViews.StartTime, loGdtViews.StopTime)
                End If

                ' Returning values ...
                context.Response.Write("TCSV")

                ' SHEETVIEW reply layout: the tag "TCSV", then 14 fields each preceded by the
                ' separator. The fields are three query-string fragments (the two employee/project
                ' boxes and the activity box), then classification, bill rate, cost rate,
                ' billable, the three taxes, the income and expense account texts, and the start
                ' and stop times. The field order is the reply's contract.
                context.Response.Write(fs_Separator)
                ' Each fragment is a ready-made query string carrying the security flags, the
                ' URL-encoded employee and project IDs, the project-control flag and the filter
                ' flag. The fragments differ only in reqtextbxName. Session values are
                ' concatenated as their string form.
                context.Response.Write("&EmpMNGR=" & context.Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giTERUDNUrTEs") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtEmpProj" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTE_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTE_ApplyPConEC") & "&ProjMngr=" & context.Session("gi_TEAllow_RUD_ProjMgrOnly"))

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giTERUDNUrTEs") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtEmpProj2" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTE_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTE_ApplyPConEC") & "&ProjMngr=" & context.Session("gi_TEAllow_RUD_ProjMgrOnly"))

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giTERUDNUrTEs") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtActivity" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTE_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTE_ApplyPConEC") & "&ProjMngr=" & context.Session("gi_TEAllow_RUD_ProjMgrOnly"))

                ' Classification at this point is either the default from gf_GetClassification or,
                ' when the matching fee-schedule row has a non-null value, that row's
                ' classification.
                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Classification)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.BillRate)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.CostRate)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Billable)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Tax1)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Tax2)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Tax3)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.IncomeAccountID)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.ExpenseAccountID)

                context.Response.Write(fs_Separator)
                ' StartTime and StopTime come either from the default settings or from the
                ' autofill rule in GetStartStopTimeValues. Under autofill, StopTime is cleared to
                ' Nothing, which writes as an empty field.
                context.Response.Write(loGdtViews.StartTime)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.StopTime)

            ' The simple time-card sender fills session tables only and writes no reply text.
            Case "SIMPLETC"

                ' The project ID is first stored under a sender-specific key. The IsNot Nothing
                ' test then fails only when the projectid parameter was absent from the request,
                ' and in that case UseProjectCtrl keeps the value computed above.
                context.Session("STC_TempProjectID_PC") = pProjectID
                If context.Session("STC_TempProjectID_PC") IsNot Nothing Then
                    context.Session("UseProjectCtrl") = gf_IsProjectControlON(context.Session("STC_TempProjectID_PC").ToString.Trim, CType(context.Session("cnGlobal"), OleDbConnection))
                End If
                loGdtViews.ProjectControl = CBool(context.Session("UseProjectCtrl"))

                loGdtViews.SkipEmployeeControl = CBool(context.Session("giTE_SkipEmployeeControl"))
                loGdtViews.ProjectControlOnEmployeeControl = CBool(context.Session("giTE_ApplyPConEC"))
                loGdtViews.GetAllEmployeeData = CBool(context.Session("giTERUDNUrTEs"))
                loGdtViews.EmployeeManagerSecurity = CBool(context.Session("gi_TEAllow_RUD_EmpMNGR"))
                loGdtViews.ProjectManagerSecurity = CBool(context.Session("gi_TEAllow_RUD_ProjMgrOnly"))

                ' The vendor table is stored under the TcSTEmpVenTableAJAX key on this screen. The
                ' project-ID and project-name tables follow and are built with the
                ' SimpleTimeCardPage calling page.
                context.Session("TcSTEmployeeTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                context.Session("TcSTEmpVenTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)

                ' ProjectFieldNames must be reassigned right before each project build. The first
                ' table shows "ID |. Name", and the next one, after the field order is swapped and
                ' "ByProjectName" is passed, shows "Name |. ID".
                loGdtViews.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                context.Session("TcSTProjectTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleTimeCardPage, "", 999)

                loGdtViews.ProjectFieldNames = "ProjectName + ' |. ' + ProjectID"
                context.Session("TcSTProjectNameTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleTimeCardPage, "ByProjectName", 999)

                context.Session("TcSTActivityTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
            ' The timer sender uses the Timer session flags and always turns employee-manager
            ' security off. ProjectManagerSecurity is not assigned in this branch, so it keeps the
            ' builder's own value.
            Case "TIMER"

                loGdtViews.SkipEmployeeControl = CBool(context.Session("giTimer_SkipEmployeeControl"))
                loGdtViews.ProjectControlOnEmployeeControl = CBool(context.Session("giTimer_ApplyPConEC"))
                loGdtViews.GetAllEmployeeData = CBool(context.Session("giTimerEmpData"))
                loGdtViews.EmployeeManagerSecurity = False

                loGdtViews.Classification = gf_GetClassification(String.Empty, pProjectID, pEmployeeID)

                GetAjaxTimeRatesAndClassification(context, pProjectID, pEmployeeID, pActivityID, loGdtViews.BillRate, loGdtViews.CostRate, _
                                                  loGdtViews.Classification, loGdtViews.Billable, loGdtViews.Tax1, loGdtViews.Tax2, loGdtViews.Tax3)

                ' All three timer tables are built with view-by 999, so the requested view-by
                ' index has no effect for this sender.
                context.Session("TimerEmpVenTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                context.Session("TimerProjectTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                context.Session("TimerActivityTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)

                ' Returning values ...
                context.Response.Write("TIMER")

                ' TIMER reply layout: the tag "TIMER", then three query-string fragments and the
                ' bill rate, cost rate, billable flag and three taxes, nine fields in all.
                ' Classification, account texts and times are not sent. The fragments hard-code
                ' EmpMNGR=False and omit the ProjMngr parameter that the sheet-view fragments
                ' carry.
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=False&TERUDNUrTEs=" & context.Session("giTimerEmpData") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtempProj" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTimer_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTimer_ApplyPConEC"))

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=False&TERUDNUrTEs=" & context.Session("giTimerEmpData") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                                        "&reqtextbxName=txtempproj2" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTimer_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTimer_ApplyPConEC"))

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=False&TERUDNUrTEs=" & context.Session("giTimerEmpData") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtActivity" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTimer_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTimer_ApplyPConEC"))

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.BillRate)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.CostRate)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Billable)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Tax1)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Tax2)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Tax3)

        End Select
    End Sub

    ''' <summary>
    ''' Expense-side counterpart of BuildActivityTable. It sets the EL security flags once for every
    ''' sender. For EXPENSELOG it builds the expense tables and writes rates, accounts and currency.
    ''' For SIMPLEEL it only refreshes the session tables. Any other sender builds nothing and
    ''' writes nothing.
    ''' </summary>
    Private Sub BuildExpenseTable(ByVal context As System.Web.HttpContext, ByVal pSenderID As String, ByVal pEmployeeID As String, ByVal pProjectID As String, _
                                     ByVal pFilterOn As Boolean, ByVal pExpenseID As String, ByVal pViewByIndex As Integer)
        Dim loGdtELViews As AJAXEngine.GetDataTables

        If context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            loGdtELViews = New AJAXEngine.GetDataTables(CType(context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            loGdtELViews = New AJAXEngine.GetDataTables(CType(context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)
        End If

        loGdtELViews.CurrentEmployeeID = pEmployeeID
        loGdtELViews.CurrentProjectID = pProjectID
        loGdtELViews.CurrentUserLoggedIn = CStr(context.Session("gs_UserID"))
        loGdtELViews.EmpFilter = CStr(context.Session("gs_EmpFilter"))

        loGdtELViews.FiltersONOFF = pFilterOn

        If context.Session("MaximumRecords") IsNot Nothing Then
            loGdtELViews.MaximumRecords = CInt(context.Session("MaximumRecords"))
        Else
            loGdtELViews.MaximumRecords = 10000
        End If

        ' Unlike the activity builder, these flags are applied before the sender switch, so both
        ' expense senders share the same employee and project security settings.
        loGdtELViews.SkipEmployeeControl = CBool(context.Session("giEL_SkipEmployeeControl"))
        loGdtELViews.ProjectControlOnEmployeeControl = CBool(context.Session("giEL_ApplyPConEC"))
        loGdtELViews.GetAllEmployeeData = CBool(context.Session("giELReadAllEmpData"))
        loGdtELViews.EmployeeManagerSecurity = CBool(context.Session("gi_ELAllow_RUD_EmpMNGR"))
        loGdtELViews.ProjectManagerSecurity = CBool(context.Session("gi_ELAllow_RUD_ProjMgrOnly"))
        Select Case pSenderID.ToUpper
            Case "EXPENSELOG"

                ' Project control is recomputed only in the EXPENSELOG branch. SIMPLEEL computes
                ' it separately from its own session key below.
                loGdtELViews.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                context.Session("UseProjectCtrl") = gf_IsProjectControlON(pProjectID, CType(context.Session("cnGlobal"), OleDbConnection))
                loGdtELViews.ProjectControl = CBool(context.Session("UseProjectCtrl"))

                'Get Default Classification
                loGdtELViews.Classification = gf_GetClassification(String.Empty, pProjectID, pEmployeeID)

                ' Fills the fee-schedule amount, cost, markup, taxes, reimbursable flag,
                ' classification and purchase tax rate. If the expense is found neither in a fee
                ' schedule nor in the Expense table, these properties keep their previous values.
                GetAjaxExpenseRatesAndClassification(context, pProjectID, pEmployeeID, pExpenseID, loGdtELViews.EFSAmount, loGdtELViews.CostRate, _
                                                     loGdtELViews.MarkUp, loGdtELViews.Tax1, loGdtELViews.Tax2, loGdtELViews.Tax3, loGdtELViews.Reimbursable, _
                                                     loGdtELViews.Classification, loGdtELViews.ExpPurchaseTaxRate)

                ' The account table must be in session before the next call, so that
                ' GetIncomeAndExpenseAccountIDs can resolve the IDs against it without building it
                ' again.
                context.Session("TcSVIncomeExpenseAccountTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.IncomeExpenseAccount, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                ' "0" (any value other than "-1") makes the account lookup read the Expense table
                ' by ExpID instead of the Activity table.
                GetIncomeAndExpenseAccountIDs(context, "0", pExpenseID, loGdtELViews.IncomeAccountID, loGdtELViews.ExpenseAccountID)

                ' The currency is looked up for the employee ID. The multiplier ends up as "1"
                ' whenever the employee has no currency or the currency row cannot be read.
                GetEmployeeVendorCurrency(context, pEmployeeID, loGdtELViews.CurrencyID, loGdtELViews.CurrentMultiplier, loGdtELViews.CurrencySymbol)

                ' As on the time side, only the EmpVen and Projects tables take the requested
                ' view-by index. Every expense table is built with the ExpenseLogPage calling
                ' page.
                context.Session("ExpEmpVenTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", pViewByIndex)
                context.Session("ExpEmployeeTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999)
                context.Session("ExpVendorTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999)
                context.Session("ExpProjectTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", pViewByIndex)
                context.Session("ExpenseTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Expenses, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999)

                ' Returning values ...
                context.Response.Write("ELSV")

                ' EXPENSELOG reply layout: the tag "ELSV", then 17 separated fields. These are
                ' three query-string fragments (the two employee/project boxes and the expense
                ' box), classification, fee-schedule amount, cost, purchase tax rate, markup,
                ' reimbursable, the three taxes, the income and expense account texts, and the
                ' currency ID, multiplier and symbol.
                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giELReadAllEmpData") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtEmpProj" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giEL_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giEL_ApplyPConEC"))

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giELReadAllEmpData") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtEmpProj2" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giEL_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giEL_ApplyPConEC"))

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giELReadAllEmpData") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtExpense" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giEL_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giEL_ApplyPConEC"))

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.Classification)

                context.Response.Write(fs_Separator)
                ' EFSAmount is set only when a fee-schedule row matched. On the Expense-table
                ' fallback it keeps the builder's existing value.
                context.Response.Write(loGdtELViews.EFSAmount)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.CostRate)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.ExpPurchaseTaxRate)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.MarkUp)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.Reimbursable)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.Tax1)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.Tax2)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.Tax3)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.IncomeAccountID)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.ExpenseAccountID)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.CurrencyID)

                context.Response.Write(fs_Separator)
                ' The multiplier is text. It defaults to "1" rather than empty, so a reader can
                ' always treat it as a number.
                context.Response.Write(loGdtELViews.CurrentMultiplier)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.CurrencySymbol)
            ' The simple expense log writes no reply. It refreshes the employee, vendor, two
            ' project and expense tables in session.
            Case "SIMPLEEL"
                ' The project ID goes through session and back into CurrentProjectID. If the
                ' projectid parameter was absent, the stored value is Nothing, and both the
                ' project-control refresh and the current project are affected the same way.
                context.Session("SEL_TempProjectID_PC") = pProjectID
                loGdtELViews.CurrentProjectID = CStr(context.Session("SEL_TempProjectID_PC"))
                If context.Session("SEL_TempProjectID_PC") IsNot Nothing Then
                    context.Session("UseProjectCtrl") = gf_IsProjectControlON(context.Session("SEL_TempProjectID_PC").ToString.Trim, CType(context.Session("cnGlobal"), OleDbConnection))
                End If
                ' If UseProjectCtrl has never been stored in this session, project control falls
                ' back to False instead of converting a missing value.
                If context.Session("UseProjectCtrl") IsNot Nothing Then
                    loGdtELViews.ProjectControl = CBool(context.Session("UseProjectCtrl"))
                Else
                    loGdtELViews.ProjectControl = False
                End If

                context.Session("ELSTEmployeeTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                context.Session("ELSTVendorTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)

                ' The name-first table is built before the ID-first one. ProjectFieldNames is then
                ' reset to the ID-first form, which leaves the object in the same state as the
                ' other branches.
                loGdtELViews.ProjectFieldNames = "ProjectName + ' |. ' + ProjectID"
                context.Session("ELSTProjectNameTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleExpenseLog, "ByProjectName", 999)
                loGdtELViews.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                context.Session("ELSTProjectTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleExpenseLog, "", 999)

                ' ExpenseTableAJAX is the same session key that EXPENSELOG writes. Whichever
                ' sender ran last determines its contents, and here it is built with calling page
                ' None.
                context.Session("ExpenseTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Expenses, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)

        End Select
    End Sub

    ''' <summary>
    ''' Repeats BuildActivityTable for the rate-and-classification operation. It sets the same
    ''' properties, fills the same session keys and writes the same reply layout for SHEETVIEW and
    ''' TIMER. The only difference is that the TIMER branch also sets ProjectManagerSecurity from
    ''' the TE project-manager flag.
    ''' </summary>
    Private Sub GetTimeRatesAndClassification(ByVal context As System.Web.HttpContext, ByVal pSenderID As String, ByVal pEmployeeID As String, ByVal pProjectID As String, _
                                          ByVal pFilterOn As Boolean, ByVal pActivityID As String, ByVal pTEIDDate As String, ByVal pViewByIndex As Integer)
        Dim loGdtViews As AJAXEngine.GetDataTables

        If context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            loGdtViews = New AJAXEngine.GetDataTables(CType(context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            loGdtViews = New AJAXEngine.GetDataTables(CType(context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)
        End If

        If context.Session("MaximumRecords") IsNot Nothing Then
            loGdtViews.MaximumRecords = CInt(context.Session("MaximumRecords"))
        Else
            loGdtViews.MaximumRecords = 10000
        End If

        loGdtViews.CurrentEmployeeID = pEmployeeID
        loGdtViews.CurrentProjectID = pProjectID
        loGdtViews.CurrentUserLoggedIn = CStr(context.Session("gs_UserID"))
        loGdtViews.EmpFilter = CStr(context.Session("gs_EmpFilter"))

        loGdtViews.FiltersONOFF = pFilterOn

        loGdtViews.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
        ' Project control is stored in session before the switch, so even an unrecognized sender
        ' refreshes UseProjectCtrl.
        context.Session("UseProjectCtrl") = gf_IsProjectControlON(pProjectID, CType(context.Session("cnGlobal"), OleDbConnection))
        loGdtViews.ProjectControl = CBool(context.Session("UseProjectCtrl"))

        Select Case pSenderID.ToUpper
            Case "SHEETVIEW"

                loGdtViews.SkipEmployeeControl = CBool(context.Session("giTE_SkipEmployeeControl"))
                loGdtViews.ProjectControlOnEmployeeControl = CBool(context.Session("giTE_ApplyPConEC"))
                loGdtViews.GetAllEmployeeData = CBool(context.Session("giTERUDNUrTEs"))
                loGdtViews.EmployeeManagerSecurity = CBool(context.Session("gi_TEAllow_RUD_EmpMNGR"))
                loGdtViews.ProjectManagerSecurity = CBool(context.Session("gi_TEAllow_RUD_ProjMgrOnly"))

                'Get Default classification
                loGdtViews.Classification = gf_GetClassification(String.Empty, pProjectID, pEmployeeID)

                'Get Time Rate and Classification
                GetAjaxTimeRatesAndClassification(context, pProjectID, pEmployeeID, pActivityID, loGdtViews.BillRate, loGdtViews.CostRate, _
                                                  loGdtViews.Classification, loGdtViews.Billable, loGdtViews.Tax1, loGdtViews.Tax2, loGdtViews.Tax3)

                context.Session("TcSVEmpVenTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", pViewByIndex)
                context.Session("TcSVEmployeeTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                context.Session("TcSVVendorTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                context.Session("TcSVProjectTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", pViewByIndex)
                context.Session("TcSVActivityTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                context.Session("TcSVIncomeExpenseAccountTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.IncomeExpenseAccount, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                GetIncomeAndExpenseAccountIDs(context, "-1", pActivityID, loGdtViews.IncomeAccountID, loGdtViews.ExpenseAccountID)

                ' Getting TE start & stop time for New item ...
                If pEmployeeID <> "" Then
                    GetStartStopTimeValues(context, pTEIDDate, pEmployeeID, loGdtViews.StartTime, loGdtViews.StopTime)
                End If

                ' Returning values ...
                context.Response.Write("TCSV")

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giTERUDNUrTEs") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtEmpProj" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTE_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTE_ApplyPConEC") & "&ProjMngr=" & context.Session("gi_TEAllow_RUD_ProjMgrOnly"))

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giTERUDNUrTEs") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtEmpProj2" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTE_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTE_ApplyPConEC") & "&ProjMngr=" & context.Session("gi_TEAllow_RUD_ProjMgrOnly"))

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_TEAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giTERUDNUrTEs") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtActivity" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTE_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTE_ApplyPConEC") & "&ProjMngr=" & context.Session("gi_TEAllow_RUD_ProjMgrOnly"))

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Classification)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.BillRate)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.CostRate)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Billable)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Tax1)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Tax2)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Tax3)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.IncomeAccountID)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.ExpenseAccountID)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.StartTime)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.StopTime)

            Case "SIMPLETC"

                context.Session("STC_TempProjectID_PC") = pProjectID
                If context.Session("STC_TempProjectID_PC") IsNot Nothing Then
                    context.Session("UseProjectCtrl") = gf_IsProjectControlON(context.Session("STC_TempProjectID_PC").ToString.Trim, CType(context.Session("cnGlobal"), OleDbConnection))
                End If
                loGdtViews.ProjectControl = CBool(context.Session("UseProjectCtrl"))

                loGdtViews.SkipEmployeeControl = CBool(context.Session("giTE_SkipEmployeeControl"))
                loGdtViews.ProjectControlOnEmployeeControl = CBool(context.Session("giTE_ApplyPConEC"))
                loGdtViews.GetAllEmployeeData = CBool(context.Session("giTERUDNUrTEs"))
                loGdtViews.EmployeeManagerSecurity = CBool(context.Session("gi_TEAllow_RUD_EmpMNGR"))
                loGdtViews.ProjectManagerSecurity = CBool(context.Session("gi_TEAllow_RUD_ProjMgrOnly"))

                context.Session("TcSTEmployeeTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                context.Session("TcSTEmpVenTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)

                loGdtViews.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                context.Session("TcSTProjectTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleTimeCardPage, "", 999)

                loGdtViews.ProjectFieldNames = "ProjectName + ' |. ' + ProjectID"
                context.Session("TcSTProjectNameTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleTimeCardPage, "ByProjectName", 999)

                context.Session("TcSTActivityTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)

            ' TIMER here assigns ProjectManagerSecurity, which BuildActivityTable's TIMER branch
            ' leaves unset. Any change to the timer rules should be made in both methods.
            Case "TIMER"

                loGdtViews.SkipEmployeeControl = CBool(context.Session("giTimer_SkipEmployeeControl"))
                loGdtViews.ProjectControlOnEmployeeControl = CBool(context.Session("giTimer_ApplyPConEC"))
                loGdtViews.GetAllEmployeeData = CBool(context.Session("giTimerEmpData"))
                loGdtViews.EmployeeManagerSecurity = False
                loGdtViews.ProjectManagerSecurity = CBool(context.Session("gi_TEAllow_RUD_ProjMgrOnly"))

                loGdtViews.Classification = gf_GetClassification(String.Empty, pProjectID, pEmployeeID)

                GetAjaxTimeRatesAndClassification(context, pProjectID, pEmployeeID, pActivityID, loGdtViews.BillRate, loGdtViews.CostRate, _
                                                  loGdtViews.Classification, loGdtViews.Billable, loGdtViews.Tax1, loGdtViews.Tax2, loGdtViews.Tax3)

                context.Session("TimerEmpVenTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                context.Session("TimerProjectTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                context.Session("TimerActivityTableAJAX") = loGdtViews.GetDataTable(BQENUMS.BQWS_TableName.Activities, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)

                ' Returning values ...
                context.Response.Write("TIMER")

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=False&TERUDNUrTEs=" & context.Session("giTimerEmpData") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtempProj" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTimer_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTimer_ApplyPConEC"))

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=False&TERUDNUrTEs=" & context.Session("giTimerEmpData") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                                        "&reqtextbxName=txtempproj2" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTimer_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTimer_ApplyPConEC"))

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=False&TERUDNUrTEs=" & context.Session("giTimerEmpData") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtActivity" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giTimer_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giTimer_ApplyPConEC"))

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.BillRate)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.CostRate)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Billable)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Tax1)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Tax2)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtViews.Tax3)

        End Select

    End Sub

    ''' <summary>
    ''' Expense counterpart of GetTimeRatesAndClassification. Project control and the project field
    ''' order are set before the switch. The EXPENSELOG branch produces the same 17-field "ELSV"
    ''' reply as BuildExpenseTable, and SIMPLEEL refreshes only the session tables.
    ''' </summary>
    Private Sub GetExpenseRatesAndClassification(ByVal context As System.Web.HttpContext, ByVal pSenderID As String, ByVal pEmployeeID As String, ByVal pProjectID As String, _
                                          ByVal pFilterOn As Boolean, ByVal pExpenseID As String, ByVal pViewByIndex As Integer)
        Dim loGdtELViews As AJAXEngine.GetDataTables

        If context.Session("gs_DataProvider").ToString.ToUpper = "JET" Then
            loGdtELViews = New AJAXEngine.GetDataTables(CType(context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.MSAccess)
        Else
            loGdtELViews = New AJAXEngine.GetDataTables(CType(context.Session("cnGlobal"), OleDbConnection), BQENUMS.BQWS_DataBaseType.SQL)
        End If

        If context.Session("MaximumRecords") IsNot Nothing Then
            loGdtELViews.MaximumRecords = CInt(context.Session("MaximumRecords"))
        Else
            loGdtELViews.MaximumRecords = 10000
        End If

        loGdtELViews.CurrentEmployeeID = pEmployeeID
        loGdtELViews.CurrentProjectID = pProjectID
        loGdtELViews.CurrentUserLoggedIn = CStr(context.Session("gs_UserID"))
        loGdtELViews.EmpFilter = CStr(context.Session("gs_EmpFilter"))

        loGdtELViews.FiltersONOFF = pFilterOn

        loGdtELViews.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
        context.Session("UseProjectCtrl") = gf_IsProjectControlON(pProjectID, CType(context.Session("cnGlobal"), OleDbConnection))
        loGdtELViews.ProjectControl = CBool(context.Session("UseProjectCtrl"))

        Select Case pSenderID.ToUpper
            Case "EXPENSELOG"

                loGdtELViews.SkipEmployeeControl = CBool(context.Session("giEL_SkipEmployeeControl"))
                loGdtELViews.ProjectControlOnEmployeeControl = CBool(context.Session("giEL_ApplyPConEC"))
                loGdtELViews.GetAllEmployeeData = CBool(context.Session("giELReadAllEmpData"))
                loGdtELViews.EmployeeManagerSecurity = CBool(context.Session("gi_ELAllow_RUD_EmpMNGR"))
                loGdtELViews.ProjectManagerSecurity = CBool(context.Session("gi_ELAllow_RUD_ProjMgrOnly"))
                'Get Default Classification
                loGdtELViews.Classification = gf_GetClassification(String.Empty, pProjectID, pEmployeeID)

                GetAjaxExpenseRatesAndClassification(context, pProjectID, pEmployeeID, pExpenseID, loGdtELViews.EFSAmount, loGdtELViews.CostRate, _
                                                     loGdtELViews.MarkUp, loGdtELViews.Tax1, loGdtELViews.Tax2, loGdtELViews.Tax3, loGdtELViews.Reimbursable, _
                                                     loGdtELViews.Classification, loGdtELViews.ExpPurchaseTaxRate)

                ' The tables are built here before the account table is stored, which is the
                ' reverse of BuildExpenseTable. The account table is still stored before the
                ' account lookup that needs it.
                context.Session("ExpEmpVenTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.EmpVen, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", pViewByIndex)
                context.Session("ExpEmployeeTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999)
                context.Session("ExpVendorTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999)
                context.Session("ExpProjectTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", pViewByIndex)
                context.Session("ExpenseTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Expenses, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.ExpenseLogPage, "", 999)
                context.Session("TcSVIncomeExpenseAccountTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.IncomeExpenseAccount, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)

                GetIncomeAndExpenseAccountIDs(context, "0", pExpenseID, loGdtELViews.IncomeAccountID, loGdtELViews.ExpenseAccountID)

                GetEmployeeVendorCurrency(context, pEmployeeID, loGdtELViews.CurrencyID, loGdtELViews.CurrentMultiplier, loGdtELViews.CurrencySymbol)

                ' Returning values ...
                context.Response.Write("ELSV")

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giELReadAllEmpData") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtEmpProj" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giEL_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giEL_ApplyPConEC"))

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giELReadAllEmpData") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtEmpProj2" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giEL_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giEL_ApplyPConEC"))

                context.Response.Write(fs_Separator)
                context.Response.Write("&EmpMNGR=" & context.Session("gi_ELAllow_RUD_EmpMNGR") & "&TERUDNUrTEs=" & context.Session("giELReadAllEmpData") & "&cEID=" & context.Server.UrlEncode(pEmployeeID) & "&CRul=True" & "&cPID=" & context.Server.UrlEncode(pProjectID) & "&PC=" & context.Session("UseProjectCtrl") & _
                 "&reqtextbxName=txtExpense" & "&flts=" & pFilterOn & "&SkipEmployeeControl=" & context.Session("giEL_SkipEmployeeControl") & "&PConEcSecurity=" & context.Session("giEL_ApplyPConEC"))

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.Classification)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.EFSAmount)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.CostRate)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.ExpPurchaseTaxRate)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.MarkUp)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.Reimbursable)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.Tax1)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.Tax2)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.Tax3)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.IncomeAccountID)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.ExpenseAccountID)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.CurrencyID)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.CurrentMultiplier)

                context.Response.Write(fs_Separator)
                context.Response.Write(loGdtELViews.CurrencySymbol)

            ' SIMPLEEL records the project under two session keys but does not recompute
            ' UseProjectCtrl for it. The ProjectControl set before the switch, from pProjectID, is
            ' what applies.
            Case "SIMPLEEL"
                context.Session("ELST_CurrentProjectID") = pProjectID
                context.Session("SEL_TempProjectID_PC") = pProjectID
                loGdtELViews.SkipEmployeeControl = CBool(context.Session("giEL_SkipEmployeeControl"))
                loGdtELViews.ProjectControlOnEmployeeControl = CBool(context.Session("giEL_ApplyPConEC"))
                loGdtELViews.GetAllEmployeeData = CBool(context.Session("giELReadAllEmpData"))
                loGdtELViews.EmployeeManagerSecurity = CBool(context.Session("gi_ELAllow_RUD_EmpMNGR"))
                loGdtELViews.ProjectManagerSecurity = CBool(context.Session("gi_ELAllow_RUD_ProjMgrOnly"))

                context.Session("ELSTEmployeeTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Employees, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
                context.Session("ELSTVendorTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Vendors, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)

                loGdtELViews.ProjectFieldNames = "ProjectName + ' |. ' + ProjectID"
                context.Session("ELSTProjectNameTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleExpenseLog, "ByProjectName", 999)
                loGdtELViews.ProjectFieldNames = "ProjectID + ' |. ' + ProjectName"
                context.Session("ELSTProjectTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Projects, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.SimpleExpenseLog, "", 999)

                context.Session("ExpenseTableAJAX") = loGdtELViews.GetDataTable(BQENUMS.BQWS_TableName.Expenses, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)

        End Select
    End Sub

    ''' <summary>
    ''' Supplies default start and stop times for a new time entry. It works only when an employee
    ''' is given, the time-card view mode in session is "New" and start/stop display is on.
    ''' Configured defaults come first, and the autofill rule can then override them. When a
    ''' condition fails, the ByRef outputs are left untouched.
    ''' </summary>
    Private Sub GetStartStopTimeValues(ByVal context As System.Web.HttpContext, ByVal pTEIDDate As String, ByVal pEmpID As String, _
                                       ByRef pStartTime As String, ByRef pStopTime As String)
        Dim l_sSQLStr, l_sLastStop As String

        If pEmpID <> "" AndAlso context.Session("TCViewMode") = "New" AndAlso context.Session("SHOW_START_STOP") = True Then
            'Set pStartTime value
            If context.Session("DEFAULT_TC_START_TIME_FLAG") = True Then
                ' Per-user settings are read with the upper-cased session user ID, and an empty
                ' string is used when the setting is absent. The stop default below follows the
                ' same pattern.
                pStartTime = gf_GetSettings(CType(context.Session("cnGlobal"), OleDbConnection), "DEFAULT_TC_START_TIME_VALUE", "", True, UCase(context.Session("gs_UserID")))
            End If

            'Set pStopTime value
            If context.Session("DEFAULT_TC_STOP_TIME_FLAG") = True Then
                pStopTime = gf_GetSettings(CType(context.Session("cnGlobal"), OleDbConnection), "DEFAULT_TC_STOP_TIME_VALUE", "", True, UCase(context.Session("gs_UserID")))
            End If

            'If AUTOFILL_START_TIME_FLAG = True set pStartTime value
            If context.Session("AUTOFILL_START_TIME_FLAG") = True Then
                ' Autofill requires teiddate to be a date that CDate can parse in the server's
                ' culture; otherwise the conversion throws.
                Dim l_dteLastDate As DateTime = CDate(pTEIDDate.Trim)

                ' The query finds the employee's entries on that exact date. Ordering StopTime
                ' descending and taking TOP 1 returns the latest stop time of the day.
                l_sSQLStr = "SELECT TOP 1 StopTime FROM TimeEntry WHERE EmployeeID='" + SqlValue(pEmpID.Trim) + "'"

                ' Only a provider named "SQL" gets the quoted date literal. Every other provider,
                ' including Jet, gets the Access-style #date# literal.
                If UCase(context.Session("gs_DataProvider")) = "SQL" Then
                    l_sSQLStr = l_sSQLStr + " AND TEDate='" + MakeUSDATE(l_dteLastDate, False) + "'"
                Else
                    l_sSQLStr = l_sSQLStr + " AND TEDate=#" + MakeUSDATE(l_dteLastDate, False) + "#"
                End If

                l_sSQLStr = l_sSQLStr + " ORDER BY StopTime Desc;"

                ' An empty result means the employee has no entry on that date. In that case the
                ' configured defaults set above stay in place.
                l_sLastStop = gf_ExecuteQueryScalar(l_sSQLStr, CType(context.Session("cnGlobal"), OleDbConnection))
                If l_sLastStop <> "" Then
                    Dim dblTempClockNum As Double
                    Dim lngTempHour As Integer
                    Dim lngTempMinutes As Integer
                    Dim sTempDisplay As String
                    ' The stored stop time is treated as minutes after midnight. Integer division
                    ' gives the hour and the remainder gives the minutes. For example, 810 gives
                    ' hour 13 and minutes 30.
                    dblTempClockNum = CDbl(l_sLastStop)
                    sTempDisplay = ""
                    lngTempHour = CInt(dblTempClockNum \ 60)
                    lngTempMinutes = CInt(dblTempClockNum - lngTempHour * 60)

                    ' Conversion to a 12-hour clock. Hour 0 becomes 12 AM, as in 45 → "12:45 AM".
                    ' Hour 12 becomes 12 PM, as in 720 → "12:00 PM". Hours 1–11 are zero-padded,
                    ' as in 540 → "09:00 AM".
                    If lngTempHour = 0 Then
                        sTempDisplay = Format(12, "00") & ":" & Format(lngTempMinutes, "00") & " AM"
                    ElseIf lngTempHour = 12 Then
                        sTempDisplay = Format(12, "00") & ":" & Format(lngTempMinutes, "00") & " PM"
                    ElseIf lngTempHour >= 1 And lngTempHour <= 11 Then
                        sTempDisplay = Format(lngTempHour, "00") & ":" & Format(lngTempMinutes, "00") & " AM"
                    ElseIf lngTempHour > 12 And lngTempHour <= 23 Then
                        sTempDisplay = Format(lngTempHour - 12, "0") & ":" & Format(lngTempMinutes, "00") & " PM"
                    End If

                    ' The last stop time becomes the new start time. The stop time is cleared so
                    ' that it is not prefilled.
                    pStartTime = sTempDisplay
                    pStopTime = Nothing
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works out the bill rate, cost rate, classification, billable flag and three taxes for an
    ''' employee, project and activity. It tries the project's active fee schedule first, then falls
    ''' back to the project's activity-rate switch. All results go out through ByRef arguments, and
    ''' the Boolean result (False after a logged error) is ignored by the callers shown.
    ''' </summary>
    Private Function GetAjaxTimeRatesAndClassification(ByVal context As System.Web.HttpContext, ByVal pProjectID As String, ByVal pEmployeeID As String, ByVal pActivityID As String, _
                                                       ByRef pBillRate As Double, ByRef pCostRate As Double, ByRef pClassification As String, ByRef pBillable As Integer, _
                                                       ByRef pTax1 As Double, ByRef pTax2 As Double, ByRef pTax3 As Double) As Boolean
        Dim l_sSQLStr As String
        Dim l_IDfeeschedule As Object
        Dim ldr_Rates As IDataReader = Nothing
        Dim l_sGenAllowZeroRates As String

        Try
            ' Finds the fee schedule attached to the project. The inner join makes the query
            ' return nothing when the schedule's status is 'InActive' or the project has no
            ' schedule.
            l_sSQLStr = " SELECT Project.FSID FROM Project INNER JOIN FeeSchedule " & _
                        " ON (Project.FSID = FeeSchedule.FSID and FeeSchedule.status <> 'InActive' " & _
                        " AND Project.ProjectID='" & SqlValue(pProjectID) & "') "

            l_IDfeeschedule = gf_ExecuteQueryScalar(l_sSQLStr, CType(context.Session("cnGlobal"), OleDbConnection))

            ' The scalar result is compared as text, so an empty result means no usable fee
            ' schedule and the code goes straight to the rate-switch path below.
            If l_IDfeeschedule <> "" Then
                ' Matches detail rows of that schedule whose activity equals pActivityID, directly
                ' or through an activity group, and whose employee equals pEmployeeID, directly or
                ' through an employee group. Rows sorted by ascending PriorityNumber mean the
                ' first row read is the winning rule.
                l_sSQLStr = " SELECT fsd.FSID, fsd.ActivityID, fsd.FSBillRate , fsd.FSCostRate, fsd.FSOTMulti, " & _
                            "fsd.EmployeeID, fsd.FSDirectMulti, fsd.EGID, fsd.AGID, fsd.FSBRMarkup, fsd.FSMinHours, fsd.FSMemo,fsd.Classification," & _
                            "ActivityGroupDetail.ActivityID , EmployeeGroupDetail.EmployeeID, " & _
                            "Employee.EmpBillRate, Employee.EmpCostRate*Employee.OverheadFactor AS EmpCostRate,  " & _
                            "Employee.EmpOTBillRate, Employee_1.EmpBillRate, Employee_1.EmpOTCostRate*Employee_1.OverheadFactor AS EmpOTCostRate " & _
                            " FROM Employee RIGHT JOIN (((FeeScheduleDetail AS fsd LEFT JOIN ActivityGroupDetail " & _
                            "ON fsd.AGID = ActivityGroupDetail.AGID) LEFT JOIN EmployeeGroupDetail ON " & _
                            "fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON " & _
                            "fsd.EmployeeID = Employee_1.EmployeeID) ON " & _
                            "Employee.EmployeeID = EmployeeGroupDetail.EmployeeID "
                l_sSQLStr = l_sSQLStr & " WHERE ((FSID = '" & l_IDfeeschedule.ToString() & "') "
                l_sSQLStr = l_sSQLStr & " AND ((fsd.ActivityID = '" & SqlValue(Trim(pActivityID)) & "' OR " & _
                    "ActivityGroupDetail.ActivityID = '" & SqlValue(Trim(pActivityID)) & "') AND " & _
                    "(fsd.EmployeeID = '" & SqlValue(Trim(pEmployeeID)) & "' OR " & _
                    "EmployeeGroupDetail.EmployeeID = '" & SqlValue(Trim(pEmployeeID)) & "'))) ORDER BY PriorityNumber ASC;"

                ' This setting controls whether a zero fee-schedule rate is kept. It defaults to
                ' "0" when absent.
                l_sGenAllowZeroRates = gf_GetSettings(CType(context.Session("cnGlobal"), OleDbConnection), "GENERAL_ALLOW_ZERO_RATES_IN_SFS", "0", False, "")
                ldr_Rates = gf_ExecuteReader(l_sSQLStr, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                If ldr_Rates.Read Then
                    ' Bill rate choice. A null rate falls back to GetRatesFromEmpActivity. A zero
                    ' rate with the setting at "0" also falls back. Any other case keeps the
                    ' schedule value. So a zero rate with the setting at "-1", or any other value,
                    ' stays 0.
                    If IsDBNull(ldr_Rates("FSBillRate")) Then
                        'Get Rates from EmployeeActivity
                        GetRatesFromEmpActivity(context, pProjectID, pEmployeeID, pActivityID, pBillRate, True, pBillable, _
                                                    pTax1, pTax2, pTax3)
                    ElseIf (ldr_Rates("FSBillRate") = 0 And l_sGenAllowZeroRates = "0") Then
                        'Get Rates from EmployeeActivity
                        GetRatesFromEmpActivity(context, pProjectID, pEmployeeID, pActivityID, pBillRate, True, pBillable, _
                                                        pTax1, pTax2, pTax3)
                    ElseIf (ldr_Rates("FSBillRate") = 0 And l_sGenAllowZeroRates = "-1") Then
                        pBillRate = CDbl(ldr_Rates("FSBillRate"))
                    Else
                        pBillRate = CDbl(ldr_Rates("FSBillRate"))
                    End If

                    ' The cost rate follows the same null/zero rule, with pIsBillRate False so the
                    ' fallback reads the cost column instead of the bill column.
                    If IsDBNull(ldr_Rates("FSCostRate")) Then
                        'Get Rates from EmployeeActivity
                        GetRatesFromEmpActivity(context, pProjectID, pEmployeeID, pActivityID, pCostRate, False, pBillable, _
                                                      pTax1, pTax2, pTax3)
                    ElseIf (ldr_Rates("FSCostRate") = 0 And l_sGenAllowZeroRates = "0") Then
                        'Get Rates from EmployeeActivity
                        GetRatesFromEmpActivity(context, pProjectID, pEmployeeID, pActivityID, pCostRate, False, pBillable, _
                                                        pTax1, pTax2, pTax3)
                    ElseIf (ldr_Rates("FSCostRate") = 0 And l_sGenAllowZeroRates = "-1") Then
                        pCostRate = CDbl(ldr_Rates("FSCostRate"))
                    Else
                        pCostRate = CDbl(ldr_Rates("FSCostRate"))
                    End If

                    ' Classification is replaced only by a non-null schedule value, so the default
                    ' computed by the caller survives a null.
                    If Not IsDBNull(ldr_Rates("Classification")) Then
                        pClassification = CStr(ldr_Rates("Classification") & "")
                    End If

                    gp_CloseReader(ldr_Rates)

                    ' Billable and taxes are always read from the Activity row after a schedule
                    ' match. This overwrites any values the fallback method may have set. If the
                    ' activity is missing, they keep their earlier values.
                    l_sSQLStr = "SELECT ActivityBillable, Tax1_Rate, Tax2_Rate, Tax3_Rate, AC_Memo FROM Activity WHERE ActivityID='" & SqlValue(pActivityID) & "'"
                    ldr_Rates = gf_ExecuteReader(l_sSQLStr, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                    If ldr_Rates.Read Then
                        pBillable = IIf(IsDBNull(ldr_Rates("ActivityBillable")), 0, ldr_Rates("ActivityBillable"))

                        pTax1 = IIf(IsDBNull(ldr_Rates("Tax1_Rate")), 0, ldr_Rates("Tax1_Rate"))
                        pTax2 = IIf(IsDBNull(ldr_Rates("Tax2_Rate")), 0, ldr_Rates("Tax2_Rate"))
                        pTax3 = IIf(IsDBNull(ldr_Rates("Tax3_Rate")), 0, ldr_Rates("Tax3_Rate"))
                    End If
                    gp_CloseReader(ldr_Rates)

                    Return True
                End If
            End If

            ' Rate-switch path, used when no active schedule exists or no detail row matched. An
            ' empty switch value is treated as "0". Any value other than "0" means rates come from
            ' the activity.
            l_sSQLStr = "SELECT ACRateSwitch FROM Project WHERE ProjectID='" & SqlValue(pProjectID) & "'"
            l_IDfeeschedule = gf_ExecuteQueryScalar(l_sSQLStr, CType(context.Session("cnGlobal"), OleDbConnection))
            If l_IDfeeschedule = "" Then l_IDfeeschedule = "0"
            If l_IDfeeschedule <> "0" Then
                ' With the switch on but no activity given, the code uses the employee's own rates
                ' instead.
                If pActivityID <> "" Then
                    l_sSQLStr = "SELECT AC_CostRate, AC_BillRate FROM Activity WHERE ActivityID='" & SqlValue(pActivityID) & "'"
                    ldr_Rates = gf_ExecuteReader(l_sSQLStr, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                    If ldr_Rates.Read Then
                        pBillRate = CDbl(ldr_Rates("AC_BillRate"))
                        pCostRate = CDbl(ldr_Rates("AC_CostRate"))
                    End If
                    gp_CloseReader(ldr_Rates)
                Else
                    l_sSQLStr = "SELECT EmpCostRate, EmpBillRate FROM Employee WHERE  EmployeeID='" & SqlValue(pEmployeeID) & "';"
                    ldr_Rates = gf_ExecuteReader(l_sSQLStr, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                    If ldr_Rates.Read Then
                        pBillRate = CDbl(ldr_Rates("EmpBillRate"))
                        pCostRate = CDbl(ldr_Rates("EmpCostRate"))
                    End If
                    gp_CloseReader(ldr_Rates)
                End If
            Else
                ' With the switch off, the employee's stored bill and cost rates are used as they
                ' are. If the employee is not found, the rates keep their incoming values.
                l_sSQLStr = "SELECT EmpCostRate, EmpBillRate FROM Employee WHERE  EmployeeID='" & SqlValue(pEmployeeID) & "';"
                ldr_Rates = gf_ExecuteReader(l_sSQLStr, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                If ldr_Rates.Read Then
                    pBillRate = CDbl(ldr_Rates("EmpBillRate"))
                    pCostRate = CDbl(ldr_Rates("EmpCostRate"))
                End If
                gp_CloseReader(ldr_Rates)
            End If

            ' Billable flag and taxes come from the Activity row, with nulls mapped to 0, on every
            ' non-error path of this method.
            l_sSQLStr = "SELECT ActivityBillable, Tax1_Rate, Tax2_Rate, Tax3_Rate, AC_Memo FROM Activity WHERE ActivityID='" & SqlValue(pActivityID) & "'"
            ldr_Rates = gf_ExecuteReader(l_sSQLStr, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
            If ldr_Rates.Read Then
                pBillable = IIf(IsDBNull(ldr_Rates("ActivityBillable")), 0, ldr_Rates("ActivityBillable"))

                pTax1 = IIf(IsDBNull(ldr_Rates("Tax1_Rate")), 0, ldr_Rates("Tax1_Rate"))
                pTax2 = IIf(IsDBNull(ldr_Rates("Tax2_Rate")), 0, ldr_Rates("Tax2_Rate"))
                pTax3 = IIf(IsDBNull(ldr_Rates("Tax3_Rate")), 0, ldr_Rates("Tax3_Rate"))
            End If
            gp_CloseReader(ldr_Rates)
            Return True
        Catch loEx As Exception
            ' Errors are passed to the shared handler and reported as False. Outputs already
            ' assigned before the failure keep their values.
            gp_ExceptionHandler(loEx, False)
            Return False
        Finally
            gp_CloseReader(ldr_Rates)
        End Try
    End Function

    ''' <summary>
    ''' Fallback for a single rate when the fee schedule has none usable. pIsBillRate picks the bill
    ''' or cost column. The source is the activity when the project's rate switch is on, and the
    ''' employee otherwise. Only the employee branch also refreshes the billable flag and taxes.
    ''' </summary>
    Private Sub GetRatesFromEmpActivity(ByVal context As System.Web.HttpContext, ByVal pProjectID As String, ByVal pEmployeeID As String, ByVal pActivityID As String, ByRef pRate As Double, ByVal pIsBillRate As Boolean, ByRef pACBillable As Integer, ByRef pTax1 As Double, ByRef pTax2 As Double, ByRef pTax3 As Double)
        Dim l_sSQLStr As String = ""
        Dim l_ACRateSwitch As Object
        Dim ldr_Rates As IDataReader = Nothing

        Try
            l_sSQLStr = "SELECT ACRateSwitch FROM Project WHERE ProjectID='" & SqlValue(pProjectID) & "'"
            l_ACRateSwitch = gf_ExecuteQueryScalar(l_sSQLStr, CType(context.Session("cnGlobal"), OleDbConnection))
            If l_ACRateSwitch = "" Then l_ACRateSwitch = "0"
            ' An empty switch is treated as "0", so a missing project row sends the lookup to the
            ' employee rates.
            If l_ACRateSwitch <> "0" Then
                l_sSQLStr = "SELECT AC_CostRate, AC_BillRate FROM Activity WHERE ActivityID='" & SqlValue(pActivityID) & "'"
                ldr_Rates = gf_ExecuteReader(l_sSQLStr, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                If ldr_Rates.Read Then
                    If pIsBillRate = True Then
                        pRate = CDbl(ldr_Rates("AC_BillRate"))
                    Else
                        pRate = CDbl(ldr_Rates("AC_CostRate"))
                    End If
                End If
                gp_CloseReader(ldr_Rates)
            Else
                l_sSQLStr = "SELECT EmpCostRate, EmpBillRate FROM Employee WHERE EmployeeID='" & SqlValue(pEmployeeID) & "';"
                ldr_Rates = gf_ExecuteReader(l_sSQLStr, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                If ldr_Rates.Read Then
                    If pIsBillRate = True Then
                        pRate = CDbl(ldr_Rates("EmpBillRate"))
                    Else
                        pRate = CDbl(ldr_Rates("EmpCostRate"))
                    End If
                End If
                gp_CloseReader(ldr_Rates)

                ' Billable and taxes are read here only in the employee branch. When the switch is
                ' on, the caller's own Activity read supplies them instead.
                l_sSQLStr = "SELECT ActivityBillable, Tax1_Rate, Tax2_Rate, Tax3_Rate, AC_Memo FROM Activity WHERE ActivityID='" & SqlValue(pActivityID) & "'"
                ldr_Rates = gf_ExecuteReader(l_sSQLStr, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                If ldr_Rates.Read Then
                    pACBillable = IIf(IsDBNull(ldr_Rates("ActivityBillable")), 0, ldr_Rates("ActivityBillable"))

                    pTax1 = IIf(IsDBNull(ldr_Rates("Tax1_Rate")), 0, ldr_Rates("Tax1_Rate"))
                    pTax2 = IIf(IsDBNull(ldr_Rates("Tax2_Rate")), 0, ldr_Rates("Tax2_Rate"))
                    pTax3 = IIf(IsDBNull(ldr_Rates("Tax3_Rate")), 0, ldr_Rates("Tax3_Rate"))
                End If
                gp_CloseReader(ldr_Rates)
            End If
            ' Exit Sub inside Try still runs the Finally block, so the reader is closed on both
            ' this path and the error path.
            Exit Sub
        Catch loEx As Exception
            gp_ExceptionHandler(loEx, False)
            Exit Sub
        Finally
            gp_CloseReader(ldr_Rates)
        End Try
    End Sub

    ''' <summary>
    ''' Works out the expense defaults for an employee, project and expense: amount, cost, markup,
    ''' taxes, reimbursable flag, classification and purchase tax rate. An active expense fee
    ''' schedule is used when it has a matching row. Otherwise the Expense record supplies the
    ''' values. The Boolean result is False only after a logged error.
    ''' </summary>
    Private Function GetAjaxExpenseRatesAndClassification(ByVal context As System.Web.HttpContext, ByVal pProjectID As String, ByVal pEmployeeID As String, ByVal pExpenseID As String, ByRef pEFSAmount As Double, ByRef pCostRate As Double, ByRef pMarkUp As Double, _
                                                          ByRef pTax1 As Double, ByRef pTax2 As Double, ByRef pTax3 As Double, ByRef pReimbursable As Integer, ByRef pClassification As String, ByRef pPurchaseTaxRate As Double) As Boolean
        Dim ldr_Rates As IDataReader = Nothing
        Dim l_IDfeeschedule As Object

        Try
            Dim l_sSQLStr As String = ""

            ' Finds the project's expense fee schedule, excluding one whose status is 'InActive'.
            ' An empty result skips straight to the Expense-table defaults.
            l_sSQLStr = " SELECT Project.FSExpID FROM Project INNER JOIN FeeScheduleExp " & _
                        " ON (Project.FSExpID = FeeScheduleExp.FSExpID and FeeScheduleExp.Status <> 'InActive' " & _
                        " AND Project.ProjectID='" & SqlValue(pProjectID) & "') "

            l_IDfeeschedule = gf_ExecuteQueryScalar(l_sSQLStr, CType(context.Session("cnGlobal"), OleDbConnection))
            If l_IDfeeschedule <> "" Then
                ' Matches detail rows for the expense, directly or through an expense group, and
                ' for the employee, directly or through an employee group. Sorting by ascending
                ' PriorityNumber makes the first row read the rule that applies.
                l_sSQLStr = "SELECT fsd.FSExpID, fsd.ExpID, fsd.ExpCost, fsd.Amount, fsd.FSExpMarkup, fsd.Reimbursable, " & _
                            "fsd.EmployeeID, fsd.Tax1_Rate, fsd.Tax2_Rate, fsd.Tax3_Rate, fsd.EGID, fsd.XGID,fsd.Classification, " & _
                            "ExpenseGroupDetail.ExpID , EmployeeGroupDetail.EmployeeID " & _
                            " FROM Employee RIGHT JOIN (((FeeScheduleDetailExp AS fsd LEFT JOIN ExpenseGroupDetail " & _
                            "ON fsd.XGID = ExpenseGroupDetail.XGID) LEFT JOIN EmployeeGroupDetail ON " & _
                            "fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON " & _
                            "fsd.EmployeeID = Employee_1.EmployeeID) ON " & _
                            "Employee.EmployeeID = EmployeeGroupDetail.EmployeeID "
                l_sSQLStr = l_sSQLStr & " WHERE ((FSExpID = '" & l_IDfeeschedule.ToString() & "') "
                l_sSQLStr = l_sSQLStr & " AND ((fsd.ExpID = '" & SqlValue(Trim(pExpenseID)) & "' OR " & _
                            "ExpenseGroupDetail.ExpID = '" & SqlValue(Trim(pExpenseID)) & "') AND " & _
                            "(fsd.EmployeeID = '" & SqlValue(Trim(pEmployeeID)) & "' OR " & _
                            "EmployeeGroupDetail.EmployeeID = '" & SqlValue(Trim(pEmployeeID)) & "'))) ORDER BY PriorityNumber ASC;"

                ldr_Rates = gf_ExecuteReader(l_sSQLStr, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                ' Every numeric field of the matched row is copied, with null mapped to 0.
                ' Classification is replaced only when it is non-null.
                If ldr_Rates.Read Then
                    pEFSAmount = IIf(IsDBNull(ldr_Rates("Amount")), 0, ldr_Rates("Amount"))
                    pCostRate = IIf(IsDBNull(ldr_Rates("ExpCost")), 0, ldr_Rates("ExpCost"))
                    pMarkUp = IIf(IsDBNull(ldr_Rates("FSExpMarkup")), 0, ldr_Rates("FSExpMarkup"))

                    pTax1 = IIf(IsDBNull(ldr_Rates("Tax1_Rate")), 0, ldr_Rates("Tax1_Rate"))
                    pTax2 = IIf(IsDBNull(ldr_Rates("Tax2_Rate")), 0, ldr_Rates("Tax2_Rate"))
                    pTax3 = IIf(IsDBNull(ldr_Rates("Tax3_Rate")), 0, ldr_Rates("Tax3_Rate"))

                    pReimbursable = IIf(IsDBNull(ldr_Rates("Reimbursable")), 0, ldr_Rates("Reimbursable"))
                    If Not IsDBNull(ldr_Rates("Classification")) Then
                        pClassification = CStr(ldr_Rates("Classification") & "")
                    End If

                    ' The purchase tax rate is not held on the schedule row, so it is read from
                    ' the Expense record. An empty result leaves the incoming value.
                    l_sSQLStr = "SELECT PurchaseTaxRate FROM Expense WHERE ExpID='" & SqlValue(pExpenseID) & "'"
                    Dim l_sPurchaseTaxRate As String = gf_ExecuteQueryScalar(l_sSQLStr, CType(context.Session("cnGlobal"), OleDbConnection))
                    If l_sPurchaseTaxRate <> "" Then
                        pPurchaseTaxRate = CDbl(l_sPurchaseTaxRate)
                    End If

                    ' Returning here skips the fallback, and the Finally block closes the reader.
                    Return True
                End If

                gp_CloseReader(ldr_Rates)
            End If

            ' Fallback: the Expense record supplies cost, markup, taxes, purchase tax rate and
            ' reimbursable flag, with nulls mapped to 0. The amount and classification are not set
            ' on this path. If the expense is not found, every output keeps its incoming value.
            l_sSQLStr = "SELECT ExpCost, ExpMarkup,Reimbursable, Tax1_Rate, Tax2_Rate, Tax3_Rate,PurchaseTaxRate FROM Expense WHERE ExpID='" & SqlValue(pExpenseID) & "'"
            ldr_Rates = gf_ExecuteReader(l_sSQLStr, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
            If ldr_Rates.Read Then
                pCostRate = IIf(IsDBNull(ldr_Rates("ExpCost")), 0, ldr_Rates("ExpCost"))
                pMarkUp = IIf(IsDBNull(ldr_Rates("ExpMarkup")), 0, ldr_Rates("ExpMarkup"))

                pTax1 = IIf(IsDBNull(ldr_Rates("Tax1_Rate")), 0, ldr_Rates("Tax1_Rate"))
                pTax2 = IIf(IsDBNull(ldr_Rates("Tax2_Rate")), 0, ldr_Rates("Tax2_Rate"))
                pTax3 = IIf(IsDBNull(ldr_Rates("Tax3_Rate")), 0, ldr_Rates("Tax3_Rate"))
                pPurchaseTaxRate = IIf(IsDBNull(ldr_Rates("PurchaseTaxRate")), 0, ldr_Rates("PurchaseTaxRate"))

                pReimbursable = IIf(IsDBNull(ldr_Rates("Reimbursable")), 0, ldr_Rates("Reimbursable"))
            End If

            gp_CloseReader(ldr_Rates)

            Return True
        Catch loEx As Exception
            gp_ExceptionHandler(loEx, False)
            Return False
        Finally
            gp_CloseReader(ldr_Rates)
        End Try
    End Function

    ''' <summary>
    ''' Finds the income and expense account IDs stored on an activity ("-1") or an expense (any
    ''' other flag value). It then turns each ID into the display text from the account lookup table
    ''' kept in session. Empty IDs and the ID "12000" give empty text.
    ''' </summary>
    Private Sub GetIncomeAndExpenseAccountIDs(ByVal context As System.Web.HttpContext, ByVal pIsActivity As String, ByVal pItemID As String, ByRef pIncomeAccountDisplayText As String, ByRef pExpenseAccountDisplayText As String)
        Dim l_sSQLStr As String = ""
        Dim ldr_Ids As IDataReader = Nothing
        Dim storedIncomeID As String
        Dim storedExpenseID As String
        Dim TcSVIncomeExpenseAccountTable As DataTable

        Try
            storedIncomeID = ""
            storedExpenseID = ""

            ' Only the exact string "-1" selects the Activity table. Callers pass "0" for
            ' expenses.
            If pIsActivity = "-1" Then
                l_sSQLStr = "SELECT IncomeAccountID, ExpenseAccountID FROM Activity WHERE ActivityID='" & SqlValue(pItemID) & "'"
                ldr_Ids = gf_ExecuteReader(l_sSQLStr, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                If ldr_Ids.Read Then
                    storedIncomeID = IIf(IsDBNull(ldr_Ids("IncomeAccountID")), "", ldr_Ids("IncomeAccountID"))
                    storedExpenseID = IIf(IsDBNull(ldr_Ids("ExpenseAccountID")), "", ldr_Ids("ExpenseAccountID"))
                End If

                gp_CloseReader(ldr_Ids)
            Else
                l_sSQLStr = "SELECT IncomeAccountID, ExpenseAccountID FROM Expense WHERE ExpID ='" & SqlValue(pItemID) & "'"
                ldr_Ids = gf_ExecuteReader(l_sSQLStr, CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))

                If ldr_Ids.Read Then
                    storedIncomeID = IIf(IsDBNull(ldr_Ids("IncomeAccountID")), "", ldr_Ids("IncomeAccountID"))
                    storedExpenseID = IIf(IsDBNull(ldr_Ids("ExpenseAccountID")), "", ldr_Ids("ExpenseAccountID"))
                End If

                gp_CloseReader(ldr_Ids)
            End If

            ' If no builder has stored the account table yet, a default builder creates it. That
            ' builder uses the same provider rule and the calling page None, but none of the
            ' session row limits or filters.
            If context.Session("TcSVIncomeExpenseAccountTableAJAX") Is Nothing Then
                Dim loADOGetDataTables As New AJAXEngine.GetDataTables(CType(context.Session("cnGlobal"), OleDbConnection), IIf(context.Session("gs_DataProvider").ToString.ToUpper = "JET", BQENUMS.BQWS_DataBaseType.MSAccess, BQENUMS.BQWS_DataBaseType.SQL))
                context.Session("TcSVIncomeExpenseAccountTableAJAX") = loADOGetDataTables.GetDataTable(BQENUMS.BQWS_TableName.IncomeExpenseAccount, BQENUMS.BQWS_Status.Active, BQENUMS.BQWS_CallingPage.None, "", 999)
            End If
            TcSVIncomeExpenseAccountTable = CType(context.Session("TcSVIncomeExpenseAccountTableAJAX"), DataTable)

            ' Outputs are reset to empty only when the account table has rows. With a missing or
            ' empty table, the ByRef outputs keep whatever the caller passed in.
            If TcSVIncomeExpenseAccountTable IsNot Nothing AndAlso TcSVIncomeExpenseAccountTable.Rows.Count > 0 Then
                pIncomeAccountDisplayText = ""
                pExpenseAccountDisplayText = ""
                Dim loDataRow As DataRow

                ' IDs equal to "12000" are skipped in the same way as empty ones, so their display
                ' text stays empty.
                If storedIncomeID <> "" AndAlso storedIncomeID <> "12000" Then
                    Try
                        ' Select returns the rows whose AccountID equals the stored ID, and the
                        ' first row's ID column is the display text. When no row matches, indexing
                        ' the empty result throws. The same happens when the ID contains a quote
                        ' that breaks the filter expression.
                        loDataRow = TcSVIncomeExpenseAccountTable.Select("AccountID='" & storedIncomeID & "'")(0)
                        pIncomeAccountDisplayText = CStr(loDataRow("ID"))
                    Catch loEx As Exception
                        ' On any lookup failure the raw stored ID is shown, so the account still
                        ' displays even when it is missing from the active-account table. For
                        ' example, an unmatched stored ID "4000" is returned as "4000".
                        pIncomeAccountDisplayText = storedIncomeID
                    End Try
                End If

                If storedExpenseID <> "" AndAlso storedExpenseID <> "12000" Then
                    Try
                        loDataRow = TcSVIncomeExpenseAccountTable.Select("AccountID='" & storedExpenseID & "'")(0)
                        pExpenseAccountDisplayText = CStr(loDataRow("ID"))
                    Catch loEx As Exception
                        pExpenseAccountDisplayText = storedExpenseID
                    End Try
                End If
                loDataRow = Nothing
            End If
            TcSVIncomeExpenseAccountTable = Nothing
        Catch loEx As Exception
            ' Database errors are logged and swallowed. Outputs keep the values they had reached
            ' when the error occurred.
            gp_ExceptionHandler(loEx, False)
        Finally
            gp_CloseReader(ldr_Ids)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the currency assigned to an employee and returns its ID, multiplier and symbol as
    ''' text. The multiplier falls back to "1" when the employee has no currency, the currency row
    ''' is missing, or the read fails.
    ''' </summary>
    Private Sub GetEmployeeVendorCurrency(ByVal context As System.Web.HttpContext, ByVal pEmpVenID As String, ByRef pCurrencyID As String, ByRef pCurrencyMultiplier As String, ByRef pCurrencySymbol As String)
        Dim l_sSQLStr As String = ""
        Dim ldr_Currency As DataRowCollection = Nothing
        Dim l_sEmpVenCurrencyID As String

        l_sSQLStr = "SELECT CurrencyID FROM Employee WHERE EmployeeID='" & SqlValue(pEmpVenID) & "';"
        l_sEmpVenCurrencyID = gf_ExecuteQueryScalar(l_sSQLStr, CType(context.Session("cnGlobal"), OleDbConnection))

        ' An empty currency ID skips the second query, so the currency ID and symbol keep their
        ' incoming values and only the multiplier is set to "1".
        If l_sEmpVenCurrencyID <> "" Then
            l_sSQLStr = "SELECT CurrencyID,CurrentMultiplier,CurrencySymbol FROM CurrencyMultiplier WHERE "
            ' The currency ID is used as a GUID literal. For SQL it is quoted inside braces;
            ' otherwise the Jet {guid {...}} form is used.
            If context.Session("gs_DataProvider").ToString.ToUpper = "SQL" Then
                l_sSQLStr = l_sSQLStr & " CurrencyID = '{" & l_sEmpVenCurrencyID & "}';"
            Else
                l_sSQLStr = l_sSQLStr & " CurrencyID = {guid {" & l_sEmpVenCurrencyID & "}};"
            End If

            Try
                ' When no row matches, indexing row 0 throws. The catch then sets the multiplier
                ' to "1" and leaves the currency ID and symbol unchanged.
                ldr_Currency = gf_GetDataRows(l_sSQLStr)
                pCurrencyID = ldr_Currency(0).Item("CurrencyID").ToString
                pCurrencyMultiplier = ldr_Currency(0).Item("CurrentMultiplier") & ""
                ' A null multiplier concatenated with "" becomes empty text and is replaced by
                ' "1", so callers always receive a numeric multiplier.
                If pCurrencyMultiplier = "" Then
                    pCurrencyMultiplier = "1"
                End If
                pCurrencySymbol = ldr_Currency(0).Item("CurrencySymbol") & ""
                ldr_Currency = Nothing
            Catch ex As Exception
                pCurrencyMultiplier = "1"
            End Try
        Else
            pCurrencyMultiplier = "1"
        End If
    End Sub

    ''' <summary>
    ''' Doubles each single quote so that the value can be placed inside a quoted SQL literal. For
    ''' example, "A'B" becomes "A''B", which the database reads back as A'B.
    ''' </summary>
    Private Function SqlValue(ByVal pValue As String) As String
        Return Replace(pValue, "'", "''")
    End Function

End Class

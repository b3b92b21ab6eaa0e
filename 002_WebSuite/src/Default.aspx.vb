Imports System.Configuration
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web.UI.WebControls

' The start of the application: the login page. It opens the data file into Session("cnGlobal"),
' checks the user's password, sets the session keys that the pages read, and links to the pages.
Partial Public Class _Default
    Inherits System.Web.UI.Page

    Protected WithEvents pnlLogin As Panel
    Protected WithEvents lblUserID As Label
    Protected WithEvents txtUserID As TextBox
    Protected WithEvents lblPassword As Label
    Protected WithEvents txtPassword As TextBox
    Protected WithEvents btnLogin As Button
    Protected WithEvents lblMessage As Label
    Protected WithEvents pnlLinks As Panel
    Protected WithEvents lblWelcome As Label
    Protected WithEvents lnkPurchaseOrder As HyperLink
    Protected WithEvents lnkAllocate As HyperLink
    Protected WithEvents lnkCopyTo As HyperLink

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Session("ID") equals the session's own ID only after btnLogin_Click succeeds, so a
        ' logged-in session that loads the page again gets the links instead of the login panel.
        If Session("ID") = Session.SessionID Then fp_ShowLinks()
    End Sub

    Private Sub btnLogin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        ' Each login attempt opens its own connection. It becomes the session's connection only if
        ' the password check passes.
        Dim lo_Cn As New OleDbConnection(ConfigurationManager.ConnectionStrings("cnGlobal").ConnectionString)
        Dim ls_Message As String = ""
        Dim ls_EmployeeID As String = ""
        Try
            lo_Cn.Open()
        Catch ex As Exception
            gp_ExceptionHandler(ex, False)
            lblMessage.Text = "The data file could not be opened."
            ' Leaving here changes no session key, so an earlier login in this session stays in
            ' force.
            Exit Sub
        End Try
        If Not ff_IsValidPassword(txtUserID.Text.Trim, txtPassword.Text, ls_EmployeeID, ls_Message, lo_Cn) Then
            ' A failed check closes the new connection, and any connection the session already
            ' holds is kept.
            lo_Cn.Close()
            lblMessage.Text = ls_Message
            Exit Sub
        End If

        Dim lo_OldCn As OleDbConnection = TryCast(Session("cnGlobal"), OleDbConnection)
        ' When the same session logs in again, the previous connection is closed before the new
        ' one replaces it, so the earlier one is not left open.
        If lo_OldCn IsNot Nothing Then lo_OldCn.Close()
        Session("cnGlobal") = lo_Cn
        Session("gs_UserID") = ls_EmployeeID
        ' The keys are set before Session("ID"). If fp_SetSessionKeys throws, the session is never
        ' marked as logged in, and Page_Load keeps showing the login panel.
        fp_SetSessionKeys(lo_Cn, ls_EmployeeID)
        Session("ID") = Session.SessionID
        WriteToEventLogFile(ls_EmployeeID, "Login", "Login", ls_EmployeeID)
        fp_ShowLinks()
    End Sub

    ''' <summary>
    ''' True when the user ID names an Employee row whose stored password (Employee.EmpPassword, NULL
    ''' meaning "") equals the password typed, case included; ps_EmployeeID gets the ID as stored.
    ''' Otherwise False with the message to show.
    ''' </summary>
    Private Function ff_IsValidPassword(ByVal ps_UserID As String, ByVal ps_Password As String, ByRef ps_EmployeeID As String, ByRef ps_Message As String, ByVal cn As OleDbConnection) As Boolean
        Dim ldt As DataTable = gf_GetParamTable(cn, "SELECT EmployeeID, EmpPassword FROM Employee WHERE EmployeeID=?", ps_UserID)
        ' A blank user ID fails even if an Employee row has an empty ID. The password comparison
        ' is ordinal, so "Secret" against "secret" fails. A Nothing password counts as "".
        If ps_UserID <> "" AndAlso ldt.Rows.Count > 0 AndAlso String.Equals(gf_ValueToText(ldt.Rows(0)("EmpPassword")), If(ps_Password, ""), StringComparison.Ordinal) Then
            ' The ID is taken from the row rather than the typed text, so the session keeps the ID
            ' in its stored form.
            ps_EmployeeID = CStr(ldt.Rows(0)("EmployeeID"))
            Return True
        End If
        ' The same message covers an unknown user and a wrong password.
        ps_Message = "Invalid User ID or Password."
        Return False
    End Function

    ''' <summary>The session keys the pages and the AJAX handler read, from the data file's settings and security rows.</summary>
    Private Sub fp_SetSessionKeys(ByVal cn As OleDbConnection, ByVal ps_UserID As String)
        ' The comparison ignores case, so "supervisor" also counts.
        Dim lb_Supervisor As Boolean = ps_UserID.ToUpper = "SUPERVISOR"
        ' Security counts as on when any Miscellaneous row has a non-zero SecurityOn. With no such
        ' row, COUNT gives 0 and lb_AllRights becomes True for everyone.
        Dim lb_SecurityOn As Boolean = CInt(gf_GetParamTable(cn, "SELECT COUNT(*) FROM Miscellaneous WHERE SecurityOn <> 0").Rows(0)(0)) > 0
        Dim lb_AllRights As Boolean = lb_Supervisor OrElse Not lb_SecurityOn

        Session("gs_DataProvider") = ConfigurationManager.AppSettings("gs_DataProvider").ToUpper
        Session("gb_SecurityOn") = lb_SecurityOn
        Session("Mode") = ""
        Session("IsOwner") = "0"

        ' Screens: each opens when security is off, for SUPERVISOR, or when the read flag (position 0)
        ' of its security string allows it.
        Session("MainSecurity_PurchaseOrder") = lb_AllRights OrElse gf_SecurityFlag(gf_GetSecuritySettings(44, ps_UserID, cn, True, False), 0)
        Session("MainSecurity_AllocateHoursAndUnits") = lb_AllRights OrElse gf_SecurityFlag(gf_GetSecuritySettings(54, ps_UserID, cn, True, False), 0)

        ' Time entry (8), timer (the time entry rights) and expense log (10): flag 5 applies employee control.
        Dim ls_TE As String = gf_GetSecuritySettings(8, ps_UserID, cn, True, False)
        Dim ls_EL As String = gf_GetSecuritySettings(10, ps_UserID, cn, True, False)
        ' ff_Flag treats an empty security string as flag 5 off. For example, ls_TE = "" gives
        ' lb_TESkipEC = True, so employee control is skipped.
        Dim lb_TESkipEC As Boolean = lb_AllRights OrElse Not ff_Flag(ls_TE, 5)
        Dim lb_ELSkipEC As Boolean = lb_AllRights OrElse Not ff_Flag(ls_EL, 5)
        Session("giTE_SkipEmployeeControl") = lb_TESkipEC
        ' The project-manager and employee-manager variants are fixed at False. Only the skip and
        ' read-all keys depend on the user.
        Session("giTE_ApplyPConEC") = False
        Session("giTERUDNUrTEs") = lb_AllRights
        Session("gi_TEAllow_RUD_EmpMNGR") = False
        Session("gi_TEAllow_RUD_ProjMgrOnly") = False
        ' The timer has no security string of its own, so it takes the time entry result.
        Session("giTimer_SkipEmployeeControl") = lb_TESkipEC
        Session("giTimer_ApplyPConEC") = False
        Session("giTimerEmpData") = lb_AllRights
        Session("giEL_SkipEmployeeControl") = lb_ELSkipEC
        Session("giEL_ApplyPConEC") = False
        Session("giELReadAllEmpData") = lb_AllRights
        Session("gi_ELAllow_RUD_EmpMNGR") = False
        Session("gi_ELAllow_RUD_ProjMgrOnly") = False
        Session("gs_EmpFilter") = ""

        ' Custom labels: a setting of the same name, or the standard word.
        For Each la_Label As String() In New String()() { _
                New String() {"PurchaseOrder_CustomLabel", "Purchase Orders"}, New String() {"VNDRCustonLabel", "Vendor"}, _
                New String() {"gs_Project_CusLabels_0", "Project"}, New String() {"gs_Employee_CusLabels_0", "Employee"}, _
                New String() {"Client_CustomLabel", "Client"}, New String() {"ClientCon_CustomLabel", "Client Contact"}, _
                New String() {"Activity_CustomLabel", "Activity"}, New String() {"EC_CustomLabel", "Expense"}}
            ' The label's key doubles as the setting name, and the standard word is the default.
            ' Global reads here pass False and "", while the per-user reads further down pass True
            ' and the user ID.
            Session(la_Label(0)) = gf_GetSettings(cn, la_Label(0), la_Label(1), False, "")
        Next
        ' The view-by caption follows the custom project label.
        Session("Viewby") = Session("gs_Project_CusLabels_0")

        ' Numbers and dates.
        Session("MaximumRecords") = CInt(gf_GetSettings(cn, "MAXIMUM_RECORDS", "1000", False, ""))
        Session("No_Decimals") = CInt(gf_GetSettings(cn, "CURRENCY_DECIMALS", "2", False, ""))
        Session("gs_DecimalPlacesForUnits") = CInt(gf_GetSettings(cn, "DECIMAL_PLACES_UNITS", "2", False, ""))
        Session("gs_DecimalPlacesForRates") = CInt(gf_GetSettings(cn, "DECIMAL_PLACES_RATES", "2", False, ""))
        Session("gs_DecimalPlacesForAmounts") = CInt(gf_GetSettings(cn, "DECIMAL_PLACES_AMOUNTS", "2", False, ""))
        Dim ls_Closing As String = gf_GetSettings(cn, "CLOSING_DATE", "", False, "")
        ' Date.MinValue stands for "no closing date". A stored date is parsed with the invariant
        ' culture, so the same text gives the same date whatever the server's culture.
        Session("gs_ClosingDate") = If(ls_Closing = "", Date.MinValue, Date.Parse(ls_Closing, CultureInfo.InvariantCulture))
        ' DayNames(0) is the current culture's name for Sunday, which is the default week start.
        Session("FirstDayOfWeek") = gf_ConvertWeekDayToNumber(gf_GetSettings(cn, "WEEK_WEEKBEGINDAY", CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0), False, ""))
        Session("ShortDateTimePattern") = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
        Dim ls_Reports As String = ConfigurationManager.AppSettings("ReportsPath")
        ' A path starting with ~ is application-relative and is mapped to a physical folder. The
        ' trim then drops trailing separators, so "~/Reports/" is stored as the mapped folder
        ' without its final slash.
        If ls_Reports.StartsWith("~") Then ls_Reports = Server.MapPath(ls_Reports)
        Session("ReportsPath") = ls_Reports.TrimEnd("\"c, "/"c)

        ' Time card start/stop defaults (per user, as the AJAX handler reads their values).
        Session("TCViewMode") = "New"
        For Each ls_Key As String In New String() {"SHOW_START_STOP", "DEFAULT_TC_START_TIME_FLAG", "DEFAULT_TC_STOP_TIME_FLAG", "AUTOFILL_START_TIME_FLAG"}
            ' Each flag is True unless the user's setting text is exactly "0". For example, "1"
            ' gives True, and "" also gives True.
            Session(ls_Key) = gf_GetSettings(cn, ls_Key, "0", True, ps_UserID) <> "0"
        Next
    End Sub

    Private Shared Function ff_Flag(ByVal ps_Security As String, ByVal pi_Position As Integer) As Boolean
        ' AndAlso keeps gf_SecurityFlag from being called with an empty string.
        Return ps_Security <> "" AndAlso gf_SecurityFlag(ps_Security, pi_Position)
    End Function

    Private Sub fp_ShowLinks()
        pnlLogin.Visible = False
        pnlLinks.Visible = True
        ' HtmlEncode keeps the user ID and the custom label from being rendered as markup.
        lblWelcome.Text = Server.HtmlEncode("Logged in as " & CStr(Session("gs_UserID")) & ".")
        ' Only the purchase-order link text is set here. The other links keep the text given in
        ' the page markup.
        lnkPurchaseOrder.Text = Server.HtmlEncode(CStr(Session("PurchaseOrder_CustomLabel")))
    End Sub

End Class

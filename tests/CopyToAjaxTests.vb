Imports System.Collections.Generic
Imports Xunit

' The CopyTo page, the AJAX handler BRINOMEXAjax.ashx and the lookup tables of AJAXEngine.GetDataTables, over HTTP
' after logging in. The lookup tables the handler keeps in Session are read back through GetItems.ashx.
Public Class CopyToAjaxTests

    ''' <summary>
    ''' Inserts an active web user whose password is 'pw', the value LogIn posts. Returning the id
    ''' lets a call be nested, as in LogIn(NewUser("U" &amp; p)). A flag of -1 is how these rows
    ''' store true.
    ''' </summary>
    Private Shared Function NewUser(id As String) As String
        Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, EmpPassword, IsWebUser, Status) VALUES (@p0, 'Test', 'User', 'pw', -1, 'Active')", id)
        Return id
    End Function

    ''' <summary>
    ''' Returns a Browser holding the logged-in session. Every later request that needs a session
    ''' goes through it, or through a Browser sharing its cookies.
    ''' </summary>
    Private Shared Function LogIn(id As String) As Browser
        Dim b As New Browser
        ' PostBack submits the page last loaded, so the login page is fetched before the
        ' credentials are posted.
        b.Get("/WebSuite/")
        b.PostBack(New Dictionary(Of String, String) From {{"txtUserID", id}, {"txtPassword", "pw"}}, "btnLogin")
        Assert.Contains("Logged in as " & id, b.Html)
        Return b
    End Function

    ' One handler request; the item is sent as both activity and expense.
    Private Shared Function Ajax(b As Browser, operation As String, sender As String, emp As String, proj As String, item As String, Optional more As String = "") As String()
        ' Only the employee, project and item values are escaped. For example, Ajax(b,
        ' "RESETBRID", "", "", "", "") sends operation=RESETBRID, empty ids, viewby=undefined and
        ' filteron=false. When more already carries &filteron=, the default is dropped so the
        ' handler does not get two values.
        Dim q = "operation=" & operation & "&senderid=" & sender & "&employeeid=" & Uri.EscapeDataString(emp) & "&projectid=" & Uri.EscapeDataString(proj) &
            "&activityid=" & Uri.EscapeDataString(item) & "&expenseid=" & Uri.EscapeDataString(item) & "&viewby=undefined" & If(more.Contains("&filteron="), "", "&filteron=false") & more
        ' Status is checked before the body is used, so a server error fails here rather than as a
        ' wrong field count.
        Dim text = b.Get("/WebSuite/BRINOMEXAjax.ashx?" & q)
        Assert.Equal(200, b.Status)
        ' VB Split on an empty string yields one empty element, so the empty body is mapped to a
        ' zero-length array for Assert.Empty. Otherwise fields are cut on the whole " |. "
        ' sequence, giving t(0) = "TCSV" for a sheet-view answer.
        Return If(text = "", New String() {}, Split(text, " |. "))
    End Function

    ' The rows of a Session lookup table whose first field begins with the prefix (the page in b stays).
    Private Shared Function Rows(b As Browser, key As String, prefix As String) As String()
        ' A second Browser on the same cookies reads the same Session. The lookup does not replace
        ' b.Html or b.Status, so a test can still post back the page b holds.
        Dim text = New Browser With {.Cookies = b.Cookies}.Get("/WebSuite/GetItems.ashx?key=" & key & "&text=" & Uri.EscapeDataString(prefix) & "&start=1&field=0")
        ' GetItems.ashx answers one row per line. Blank lines are dropped, so no match gives an
        ' empty array.
        Return text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Maps each ModuleID of the employee to its Settings string. If a module appears twice, the
    ''' later row overwrites the earlier one instead of throwing.
    ''' </summary>
    Private Shared Function Settings(id As String) As Dictionary(Of Integer, String)
        Dim d As New Dictionary(Of Integer, String)
        For Each r As Data.DataRow In Table("SELECT ModuleID, Settings FROM SecurityTable WHERE EmployeeID = @p0", id).Rows
            ' CInt and CStr keep the key and value types fixed whatever column types the query
            ' returns.
            d(CInt(r(0))) = CStr(r(1))
        Next
        Return d
    End Function

    ' Module 0 keeps the target's first segment, the others take the source's settings, modules only the target has
    ' stay, and the source's EmpNSS is copied.
    <Fact>
    Public Sub CopyToCopiesSecurityAndNSS()
        ' Every id in this test starts with the Unique prefix. The Rows lookups and the LIKE count
        ' at the end filter on it, so other tests' rows stay out.
        Dim p = Unique("CT"), src = p & "S", tgt = p & "T"
        Dim user = NewUser(p & "U")
        ' Source and target are plain employee rows that cannot log in. Their different EmpNSS
        ' values make the copy visible.
        Exec("INSERT INTO Employee (EmployeeID, EmpNSS) VALUES (@p0, '123-45'), (@p1, '999')", src, tgt)
        ' The worked case: module 0 goes from 'B|0|0' to 'B|1|1', keeping the target's first
        ' segment and taking the source's rest. Module 8 is overwritten with the source's '|1|0|'.
        ' Module 10, only on the source, is added. Module 44, only on the target, stays '|0|'.
        Exec("INSERT INTO SecurityTable (ModuleID, EmployeeID, Settings) VALUES (0, @p0, 'A|1|1'), (8, @p0, '|1|0|'), (10, @p0, '|1|'), " &
             "(0, @p1, 'B|0|0'), (8, @p1, '|0|0|'), (44, @p1, '|0|')", src, tgt)
        Dim b = LogIn(user)
        ' Loading the page fills the EmpCloneData lookup that the next line reads from Session.
        b.Get("/WebSuite/Security/CopyTo.aspx")
        ' Rows are joined with line feeds so one Contains searches them all. The trailing " |. "
        ' makes the match the whole first field, not the start of a longer id.
        Assert.Contains(src & " |. ", String.Join(vbLf, Rows(b, "EmpCloneData", p)))
        ' The save is posted through the lnkSave control with the two ids in their text boxes.
        b.PostBack(New Dictionary(Of String, String) From {{"txtCopyFrom", src}, {"txtCopyTo", tgt}}, Nothing, "lnkSave")
        Assert.Equal(200, b.Status)
        Dim s = Settings(tgt)
        ' One array comparison shows all four module outcomes together when it fails.
        Assert.Equal({"B|1|1", "|1|0|", "|1|", "|0|"}, {s(0), s(8), s(10), s(44)})
        Assert.Equal("123-45", Scalar("SELECT EmpNSS FROM Employee WHERE EmployeeID = @p0", tgt))
    End Sub

    ' The checks: no session, the same user on both sides, an empty target; nothing is written.
    <Fact>
    Public Sub CopyToRefusesWithoutSessionSameUserOrEmptyTarget()
        Dim p = Unique("CT"), src = p & "S"
        Dim user = NewUser(p & "U")
        Exec("INSERT INTO Employee (EmployeeID) VALUES (@p0)", src)
        Exec("INSERT INTO SecurityTable (ModuleID, EmployeeID, Settings) VALUES (8, @p0, '|1|')", src)
        ' A fresh Browser has no login cookie, so the page answers with the expired-session
        ' message.
        Assert.Contains("session has expired", New Browser().Get("/WebSuite/Security/CopyTo.aspx"))
        Dim b = LogIn(user)
        b.Get("/WebSuite/Security/CopyTo.aspx")
        ' cmbSave.x and cmbSave.y are what a browser sends for an image button click. This
        ' exercises the second save control with source equal to target.
        b.PostBack(New Dictionary(Of String, String) From {{"txtCopyFrom", src}, {"txtCopyTo", src}, {"cmbSave.x", "1"}, {"cmbSave.y", "1"}})
        Assert.Contains("Security cannot be copied to itself.", b.Html)
        ' A single space as target counts as no employee id.
        b.PostBack(New Dictionary(Of String, String) From {{"txtCopyFrom", src}, {"txtCopyTo", " "}}, Nothing, "lnkSave")
        Assert.Contains("Please provide valid Employee ID.", b.Html)
        ' The only row matching the prefix, or an empty id, is the one inserted at the start. So
        ' neither refused save wrote anything, not even for the blank target.
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM SecurityTable WHERE EmployeeID LIKE @p0 OR EmployeeID = ''", p & "%"))
    End Sub

    ' A data set named by the prefix p: employee pE (rates 100/40, a currency), vendor pV, activity pA (rates 80/30,
    ' accounts pI and pK), expense pX, project pJ with service and expense fee schedules for pE, project pN without.
    Private Shared Sub Seed(p As String)
        ' The currency gets a new Guid. The account type id is drawn from a high range so repeated
        ' runs are unlikely to reuse a key.
        Dim cur = Guid.NewGuid(), accType = New Random().Next(1000000, Integer.MaxValue)
        Exec("INSERT INTO CurrencyMultiplier (CurrencyID, CurrentMultiplier, CurrencySymbol) VALUES (@p0, 1.25, 'E$')", cur)
        ' pE has IsSub 0 and pV has IsSub -1, which the lists show as EMP and VEN. pE's 100/40
        ' rates are the last fallback in the timer test.
        Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, Status, IsSub, EmpBillRate, EmpCostRate, CurrencyID) VALUES " &
             "(@p0, 'Ann', 'Lee', 'Active', 0, 100, 40, @p2), (@p1, 'Van', 'Dor', 'Active', -1, 0, 0, NULL)", p & "E", p & "V", cur)
        Exec("INSERT INTO AccountTypeList (AccountTypeID, AccountTypeName) VALUES (@p0, 'Income')", accType)
        ' Both accounts share the one type, so each renders as "id . name . Income", including the
        ' Costs account.
        Exec("INSERT INTO AccountList (AccountID, AccountName, AccountTypeID) VALUES (@p0, 'Sales', @p2), (@p1, 'Costs', @p2)", p & "I", p & "K", accType)
        ' ActivityBillable -1 shows as "B" and AC_MinHours as 0.5 in activity rows. The taxes 1.5,
        ' 2 and 3 come back at t(8) to t(10).
        Exec("INSERT INTO Activity (ActivityID, ActivityDescription, ActivityBillable, AC_MinHours, AC_BillRate, AC_CostRate, Tax1_Rate, Tax2_Rate, Tax3_Rate, IncomeAccountID, ExpenseAccountID) " &
             "VALUES (@p0, 'Design', -1, 0.5, 80, 30, 1.5, 2, 3, @p1, @p2)", p & "A", p & "I", p & "K")
        ' Reimbursable -1 gives the trailing "R" of expense rows. PurchaseTaxRate 7 comes back at
        ' t(7) in every expense case. The expense account '12000' is not one of the seeded
        ' accounts, and its answer field is expected empty.
        Exec("INSERT INTO Expense (ExpID, ExpDescription, ExpBillable, Reimbursable, ExpCost, ExpMarkup, Tax1_Rate, Tax2_Rate, Tax3_Rate, PurchaseTaxRate, IncomeAccountID, ExpenseAccountID) " &
             "VALUES (@p0, 'Taxi', -1, -1, 12.5, 10, 4, 5, 6, 7, @p1, '12000')", p & "X", p & "I")
        ' pJ uses its own id as FSID and FSExpID, so the fee schedule rows below are keyed by p &
        ' "J". pN has neither schedule.
        Exec("INSERT INTO Project (ProjectID, ProjectName, ProjectStatus, FSID, FSExpID) VALUES (@p0, 'Alpha', 'Active', @p0, @p0), (@p1, 'Beta', 'Active', NULL, NULL)", p & "J", p & "N")
        Exec("INSERT INTO FeeSchedule (FSID, Status) VALUES (@p0, 'Active')", p & "J")
        ' These 150/60 rates and the class CLS are what the sheet view expects for pE on pA in pJ.
        Exec("INSERT INTO FeeScheduleDetail (FSID, ActivityID, EmployeeID, FSBillRate, FSCostRate, Classification, PriorityNumber) VALUES (@p0, @p1, @p2, 150, 60, 'CLS', 1)", p & "J", p & "A", p & "E")
        Exec("INSERT INTO FeeScheduleExp (FSExpID, Status) VALUES (@p0, 'Active')", p & "J")
        ' Amount 25, ExpCost 20 and markup 15 surface at t(5), t(6) and t(8). The taxes 0.1 to 0.3
        ' surface at t(10) to t(12).
        Exec("INSERT INTO FeeScheduleDetailExp (FSExpID, ExpID, EmployeeID, ExpCost, Amount, FSExpMarkup, Reimbursable, Tax1_Rate, Tax2_Rate, Tax3_Rate, Classification, PriorityNumber) " &
             "VALUES (@p0, @p1, @p2, 20, 25, 15, -1, 0.1, 0.2, 0.3, 'XC', 1)", p & "J", p & "X", p & "E")
    End Sub

    ' Time sheet view: rates and classification from the project's fee schedule, the activity's billable flag, taxes
    ' and accounts, the list arguments, and the lookup tables (both operations take this path).
    <Fact>
    Public Sub SheetViewAnswersFeeScheduleRatesAndFillsTheLists()
        Dim p = Unique("AX")
        Seed(p)
        Dim b = LogIn(NewUser("U" & p))
        ' Both operations are expected to give the same answer.
        For Each op In {"REFRESHACTIVITYCODELIST", "GETTIMERATESANDCLASSIFICATION"}
            ' A reset is needed before each pass, since an identical second request is answered
            ' empty.
            Ajax(b, "RESETBRID", "", "", "", "")
            Dim t = Ajax(b, op, "SHEETVIEW", p & "E", p & "J", p & "A")
            Assert.Equal(15, t.Length)
            ' t(1) carries the arguments for the employee/project list, and t(3) those for the
            ' activity list.
            Assert.Contains("&cEID=" & p & "E&CRul=True&cPID=" & p & "J&PC=False&reqtextbxName=txtEmpProj&flts=False&SkipEmployeeControl=True", t(1))
            Assert.Contains("reqtextbxName=txtActivity", t(3))
            ' Mapping: t(4) to t(6) are the class and rates, t(7) the billable flag, t(8) to t(10)
            ' the taxes and t(11)/t(12) the accounts. t(13)/t(14) are the start and stop times,
            ' empty because this user has no time settings.
            Assert.Equal({"TCSV", "CLS", "150", "60", "-1", "1.5", "2", "3", p & "I . Sales . Income", p & "K . Costs . Income", "", ""},
                         {t(0), t(4), t(5), t(6), t(7), t(8), t(9), t(10), t(11), t(12), t(13), t(14)})
        Next
        ' The employee/vendor table tags each row EMP or VEN, while the separate employee and
        ' vendor tables below omit the tag.
        Assert.Equal({p & "E |. Ann Lee |. EMP", p & "V |. Van Dor |. VEN"}, Rows(b, "TcSVEmpVenTableAJAX", p))
        Assert.Equal({p & "E |. Ann Lee"}, Rows(b, "TcSVEmployeeTableAJAX", p))
        Assert.Equal({p & "V |. Van Dor"}, Rows(b, "TcSVVendorTableAJAX", p))
        Assert.Equal({p & "J |. Alpha", p & "N |. Beta"}, Rows(b, "TcSVProjectTableAJAX", p))
        ' An activity row is id, description, B for billable, and minimum hours.
        Assert.Equal({p & "A |. Design |. B |. 0.5"}, Rows(b, "TcSVActivityTableAJAX", p))
        Assert.Equal({p & "I . Sales . Income", p & "K . Costs . Income"}, Rows(b, "TcSVIncomeExpenseAccountTableAJAX", p))
    End Sub

    ' A repeated request with unchanged parameters gets the empty answer; RESETBRID answers "done" and makes the
    ' next one answered afresh.
    <Fact>
    Public Sub RepeatedRequestIsEmptyUntilReset()
        Dim p = Unique("AX")
        Seed(p)
        Dim b = LogIn(NewUser("U" & p))
        Assert.Equal("TCSV", Ajax(b, "REFRESHACTIVITYCODELIST", "SHEETVIEW", p & "E", p & "J", p & "A")(0))
        ' The operation differs from the previous request but the parameters do not, so the answer
        ' is empty. The repeat check therefore ignores which of these two operations is asked.
        Assert.Empty(Ajax(b, "GETTIMERATESANDCLASSIFICATION", "SHEETVIEW", p & "E", p & "J", p & "A"))
        Assert.Equal({"done"}, Ajax(b, "RESETBRID", "", "", "", ""))
        Assert.Equal("TCSV", Ajax(b, "REFRESHACTIVITYCODELIST", "SHEETVIEW", p & "E", p & "J", p & "A")(0))
    End Sub

    ' Timer: without a fee schedule the rates come from the activity (ACRateSwitch on) or the employee; a fee-schedule
    ' row with no bill rate and a zero cost rate falls back the same way.
    <Fact>
    Public Sub TimerRatesFallBackToActivityOrEmployee()
        Dim p = Unique("AX")
        Seed(p)
        ' pM has ACRateSwitch on and no schedule. pQ has ACRateSwitch on and a schedule whose only
        ' row has a NULL bill rate and a zero cost rate.
        Exec("INSERT INTO Project (ProjectID, ProjectName, ProjectStatus, ACRateSwitch, FSID) VALUES (@p0, 'Gamma', 'Active', -1, NULL), (@p1, 'Delta', 'Active', -1, @p1)", p & "M", p & "Q")
        Exec("INSERT INTO FeeSchedule (FSID, Status) VALUES (@p0, 'Active')", p & "Q")
        Exec("INSERT INTO FeeScheduleDetail (FSID, ActivityID, EmployeeID, FSBillRate, FSCostRate, PriorityNumber) VALUES (@p0, @p1, @p2, NULL, 0, 1)", p & "Q", p & "A", p & "E")
        Dim b = LogIn(NewUser("U" & p))
        ' Each case is project suffix, expected bill rate, expected cost rate. pN falls to the
        ' employee's 100/40, pM and pQ fall to the activity's 80/30, and pJ keeps its schedule's
        ' 150/60.
        For Each c In {({"N", "100", "40"}), ({"M", "80", "30"}), ({"Q", "80", "30"}), ({"J", "150", "60"})}
            ' No reset is needed between cases, since each case changes the project and so is
            ' never a repeat.
            Dim t = Ajax(b, If(c(0) = "J", "GETTIMERATESANDCLASSIFICATION", "REFRESHTIMERACTIVITYCODELIST"), "TIMER", p & "E", p & c(0), p & "A")
            Assert.Equal(10, t.Length)
            Assert.Contains("&EmpMNGR=False&TERUDNUrTEs=True&cEID=" & p & "E&CRul=True&cPID=" & p & c(0) & "&PC=False&reqtextbxName=txtempProj&", t(1))
            Assert.Equal({"TIMER", c(1), c(2), "-1", "1.5", "2", "3"}, {t(0), t(4), t(5), t(6), t(7), t(8), t(9)})
        Next
        Assert.Equal({p & "A |. Design |. B |. 0.5"}, Rows(b, "TimerActivityTableAJAX", p))
    End Sub

    ' Start and stop times of a new time card: the user's defaults, or the last stop time entered that day as start.
    <Fact>
    Public Sub SheetViewStartAndStopTimes()
        Dim p = Unique("AX"), user = "U" & p
        Seed(p)
        ' All six settings belong to the logged-in user, not to the employee the time card is for.
        For Each kv In {({"SHOW_START_STOP", "-1"}), ({"DEFAULT_TC_START_TIME_FLAG", "-1"}), ({"DEFAULT_TC_START_TIME_VALUE", "08:00 AM"}),
                        ({"DEFAULT_TC_STOP_TIME_FLAG", "-1"}), ({"DEFAULT_TC_STOP_TIME_VALUE", "05:00 PM"}), ({"AUTOFILL_START_TIME_FLAG", "-1"})}
            Exec("INSERT INTO Settings (SettingID, UserID, SettingValue) VALUES (@p0, @p1, @p2)", kv(0), user, kv(1))
        Next
        ' Stop times count minutes from midnight: 810 is 1:30 PM and 600 is 10:00 AM. The expected
        ' start is the larger of the two, whatever the insert order.
        Exec("INSERT INTO TimeEntry (TEID, EmployeeID, TEDate, StopTime) VALUES (@p0, @p2, '2026-03-02', 810), (@p1, @p2, '2026-03-02', 600)", Guid.NewGuid(), Guid.NewGuid(), p & "E")
        Dim b = LogIn(NewUser(user))
        ' Each case is date, expected start, expected stop. The seeded day starts at 1:30 PM with
        ' an empty stop. The next day has no entries and gets the 08:00 AM / 05:00 PM defaults.
        For Each c In {({"03/02/2026", "1:30 PM", ""}), ({"03/03/2026", "08:00 AM", "05:00 PM"})}
            Ajax(b, "RESETBRID", "", "", "", "")
            ' The date goes through more; filteron=false is still added because more carries no
            ' filter.
            Dim t = Ajax(b, "REFRESHACTIVITYCODELIST", "SHEETVIEW", p & "E", p & "J", p & "A", "&teiddate=" & c(0))
            Assert.Equal({c(1), c(2)}, {t(13), t(14)})
        Next
    End Sub

    ' Expense log: amounts from the expense fee schedule (both operations), else from the expense; accounts (12000
    ' left out), the employee's currency, and the lookup tables.
    <Fact>
    Public Sub ExpenseLogAnswersRatesAccountsAndCurrency()
        Dim p = Unique("AX")
        Seed(p)
        Dim b = LogIn(NewUser("U" & p))
        ' The currency id is a Guid made during seeding, so it is read back as text to compare
        ' with t(15).
        Dim cur = Scalar("SELECT CurrencyID FROM Employee WHERE EmployeeID = @p0", p & "E").ToString()
        ' Each case is operation, project suffix, class, amount, cost, markup and three taxes.
        ' Without a schedule (pN) the class is empty, the amount 0, and cost 12.5, markup 10 and
        ' taxes 4/5/6 come from the expense itself.
        For Each c In {({"REFRESHEXPENSECODELIST", "J", "XC", "25", "20", "15", "0.1", "0.2", "0.3"}),
                       ({"GETEXPENSERATESANDCLASSIFICATION", "J", "XC", "25", "20", "15", "0.1", "0.2", "0.3"}),
                       ({"REFRESHEXPENSECODELIST", "N", "", "0", "12.5", "10", "4", "5", "6"})}
            Ajax(b, "RESETBRID", "", "", "", "")
            Dim t = Ajax(b, c(0), "EXPENSELOG", p & "E", p & c(1), p & "X")
            Assert.Equal(18, t.Length)
            ' For the expense log the list arguments sit in t(3), not t(1).
            Assert.Contains("&cEID=" & p & "E&CRul=True&cPID=" & p & c(1) & "&PC=False&reqtextbxName=txtExpense&", t(3))
            ' t(7) is the purchase tax and t(9) the reimbursable flag. t(13)/t(14) are the income
            ' account and the empty expense account, and t(15) to t(17) are the employee's
            ' currency id, multiplier and symbol.
            Assert.Equal({"ELSV", c(2), c(3), c(4), "7", c(5), "-1", c(6), c(7), c(8), p & "I . Sales . Income", "", cur, "1.25", "E$"},
                         {t(0), t(4), t(5), t(6), t(7), t(8), t(9), t(10), t(11), t(12), t(13), t(14), t(15), t(16), t(17)})
        Next
        ' The pattern accepts 12.5 with any trailing zeros. The row must end in markup 10 and R
        ' for reimbursable.
        Assert.Matches("^" & p & "X \|\. Taxi \|\. B \|\. 12\.50* \|\. 10 \|\. R$", Assert.Single(Rows(b, "ExpenseTableAJAX", p)))
        Assert.Equal({p & "E |. Ann Lee |. EMP", p & "V |. Van Dor |. VEN"}, Rows(b, "ExpEmpVenTableAJAX", p))
        Assert.Equal({p & "J |. Alpha", p & "N |. Beta"}, Rows(b, "ExpProjectTableAJAX", p))
    End Sub

    ' An expense fee-schedule row without a classification keeps the default classification.
    <Fact>
    Public Sub ExpenseFeeScheduleWithoutClassificationKeepsTheDefault()
        Dim p = Unique("AX")
        Seed(p)
        Exec("UPDATE FeeScheduleDetailExp SET Classification = NULL WHERE FSExpID = @p0", p & "J")
        ' UserID '' marks a setting that is not tied to one user. It is inserted here and removed
        ' in the Finally block, so no other test sees it.
        Exec("INSERT INTO Settings (SettingID, UserID, SettingValue) VALUES ('DEFAULT_CLASSIFICATION', '', 'DEF')")
        Try
            Dim t = Ajax(LogIn(NewUser("U" & p)), "REFRESHEXPENSECODELIST", "EXPENSELOG", p & "E", p & "J", p & "X")
            ' The class falls back to DEF while the amount and cost still come from the schedule
            ' row.
            Assert.Equal({"DEF", "25", "20"}, {t(4), t(5), t(6)})
        Finally
            Exec("DELETE FROM Settings WHERE SettingID = 'DEFAULT_CLASSIFICATION' AND UserID = ''")
        End Try
    End Sub

    ' Budget-only lists: the budget's groups add only the active employees, activities and expenses.
    <Fact>
    Public Sub BudgetGroupsAddOnlyActiveRows()
        Dim p = Unique("AX")
        Seed(p)
        ' All three budget-only flags are on, so the lists come from budget pD's groups.
        Exec("INSERT INTO Project (ProjectID, ProjectName, ProjectStatus, BudgetID, Use_EmpfromBudgetOnly, Use_ACfromBudgetOnly, Use_ECfromBudgetOnly) VALUES (@p0, 'Budgeted', 'Active', @p1, -1, -1, -1)", p & "B", p & "D")
        Exec("INSERT INTO Employee (EmployeeID, Status, IsSub) VALUES (@p0, 'InActive', 0)", p & "Z")
        Exec("INSERT INTO Activity (ActivityID, ActivityDescription, IsInActive) VALUES (@p0, 'Old', -1)", p & "W")
        Exec("INSERT INTO Expense (ExpID, ExpDescription, IsInActive) VALUES (@p0, 'Old', -1)", p & "Y")
        ' The employee group holds active pE, inactive pZ and vendor pV.
        Exec("INSERT INTO EmployeeGroupDetail (EGID, EmployeeID) VALUES (@p0, @p1), (@p0, @p2), (@p0, @p3)", p & "G", p & "E", p & "Z", p & "V")
        Exec("INSERT INTO ActivityGroupDetail (AGID, ActivityID) VALUES (@p0, @p1), (@p0, @p2)", p & "H", p & "A", p & "W")
        Exec("INSERT INTO ExpenseGroupDetail (XGID, ExpID) VALUES (@p0, @p1), (@p0, @p2)", p & "Q", p & "X", p & "Y")
        Exec("INSERT INTO BudgetActivity (BudgetID, AGID) VALUES (@p0, @p1)", p & "D", p & "H")
        ' The employee group and the expense group are both linked through this one BudgetExpense
        ' row. The activity group is linked through BudgetActivity.
        Exec("INSERT INTO BudgetExpense (BudgetID, EGID, XGID) VALUES (@p0, @p1, @p2)", p & "D", p & "G", p & "Q")
        Dim b = LogIn(NewUser("U" & p))
        Ajax(b, "REFRESHACTIVITYCODELIST", "SHEETVIEW", p & "E", p & "B", p & "A")
        ' Only pE remains: pZ is inactive, and pV does not appear in the employee table.
        Assert.Equal({p & "E |. Ann Lee"}, Rows(b, "TcSVEmployeeTableAJAX", p))
        Assert.Equal({p & "A |. Design |. B |. 0.5"}, Rows(b, "TcSVActivityTableAJAX", p))
        Ajax(b, "REFRESHEXPENSECODELIST", "EXPENSELOG", p & "E", p & "B", p & "X")
        Assert.StartsWith(p & "X |. Taxi |. ", Assert.Single(Rows(b, "ExpenseTableAJAX", p)))
    End Sub

    ' Simple time card and simple expense log answer nothing and fill their lookup tables (projects also by name).
    <Fact>
    Public Sub SimpleSendersFillTheirLists()
        Dim p = Unique("AX")
        Seed(p)
        ' Starting the project name with the prefix lets the name-first tables match it on their
        ' first field.
        Exec("UPDATE Project SET ProjectName = @p1 WHERE ProjectID = @p0", p & "J", p & " Alpha")
        Dim b = LogIn(NewUser("U" & p))
        For Each op In {"REFRESHACTIVITYCODELIST", "GETTIMERATESANDCLASSIFICATION"}
            ' The description is set to the operation's name, so the row read back proves the
            ' table was refilled in this pass.
            Exec("UPDATE Activity SET ActivityDescription = @p1 WHERE ActivityID = @p0", p & "A", op)
            Ajax(b, "RESETBRID", "", "", "", "")
            ' Simple senders fill Session but return an empty body.
            Assert.Empty(Ajax(b, op, "SIMPLETC", p & "E", p & "J", p & "A"))
            Assert.Equal({p & "A |. " & op & " |. B |. 0.5"}, Rows(b, "TcSTActivityTableAJAX", p))
        Next
        Assert.Equal({p & "E |. Ann Lee"}, Rows(b, "TcSTEmployeeTableAJAX", p))
        Assert.Equal({p & "V |. Van Dor"}, Rows(b, "TcSTEmpVenTableAJAX", p))
        Assert.Equal({p & "J |. " & p & " Alpha", p & "N |. Beta"}, Rows(b, "TcSTProjectTableAJAX", p))
        ' The project-name table puts the name first and the id second.
        Assert.Equal({p & " Alpha |. " & p & "J"}, Rows(b, "TcSTProjectNameTableAJAX", p))
        For Each op In {"REFRESHEXPENSECODELIST", "GETEXPENSERATESANDCLASSIFICATION"}
            Exec("UPDATE Expense SET ExpDescription = @p1 WHERE ExpID = @p0", p & "X", op)
            Ajax(b, "RESETBRID", "", "", "", "")
            Assert.Empty(Ajax(b, op, "SIMPLEEL", p & "E", p & "J", p & "X"))
            Assert.Matches("^" & p & "X \|\. " & op & " \|\. B \|\. 12\.50* \|\. 10 \|\. R$", Assert.Single(Rows(b, "ExpenseTableAJAX", p)))
        Next
        Assert.Equal({p & "E |. Ann Lee"}, Rows(b, "ELSTEmployeeTableAJAX", p))
        Assert.Equal({p & "V |. Van Dor"}, Rows(b, "ELSTVendorTableAJAX", p))
        Assert.Equal({p & " Alpha |. " & p & "J"}, Rows(b, "ELSTProjectNameTableAJAX", p))
        Assert.Equal({p & "J |. " & p & " Alpha", p & "N |. Beta"}, Rows(b, "ELSTProjectTableAJAX", p))
    End Sub

    ' Project control on: project pJ allows employee pE, activity pA (not billable) and expense pX; pK allows another
    ' employee only, so pE's project list holds pJ and the uncontrolled pN.
    <Fact>
    Public Sub ProjectControlLimitsTheLists()
        Dim p = Unique("AX")
        Seed(p)
        Exec("INSERT INTO Employee (EmployeeID, Status) VALUES (@p0, 'Active')", p & "F")
        Exec("INSERT INTO Activity (ActivityID, ActivityDescription) VALUES (@p0, 'Other')", p & "B")
        Exec("INSERT INTO Expense (ExpID, ExpDescription) VALUES (@p0, 'Other')", p & "Y")
        Exec("INSERT INTO Project (ProjectID, ProjectName, ProjectStatus) VALUES (@p0, 'Kappa', 'Active')", p & "K")
        ' Arguments: pJ admits employee pE (type 1), activity pA unbillable (type 2) and expense
        ' pX billable (type 3). pK admits only pF.
        Exec("INSERT INTO ProjectControl (ProjectID, ControlType, ControlID, Billable) VALUES (@p0, 1, @p2, 0), (@p0, 2, @p3, 0), (@p0, 3, @p4, -1), (@p1, 1, @p5, 0)",
             p & "J", p & "K", p & "E", p & "A", p & "X", p & "F")
        Dim b = LogIn(NewUser("U" & p))
        Assert.Contains("&PC=True&", Ajax(b, "REFRESHACTIVITYCODELIST", "SHEETVIEW", p & "E", p & "J", p & "A")(1))
        ' pV and pF have no control row on pJ, so only pE is listed.
        Assert.Equal({p & "E |. Ann Lee |. EMP"}, Rows(b, "TcSVEmpVenTableAJAX", p))
        ' The control row's Billable 0 turns pA into NB even though the activity itself is
        ' billable.
        Assert.Equal({p & "A |. Design |. NB |. 0.5"}, Rows(b, "TcSVActivityTableAJAX", p))
        ' pK is dropped because it admits only another employee, while pN has no control rows at
        ' all.
        Assert.Equal({p & "J |. Alpha", p & "N |. Beta"}, Rows(b, "TcSVProjectTableAJAX", p))
        Assert.Contains("&PC=True&", Ajax(b, "REFRESHEXPENSECODELIST", "EXPENSELOG", p & "E", p & "J", p & "X")(1))
        Assert.StartsWith(p & "X |. Taxi |. B |. 12.5", Assert.Single(Rows(b, "ExpenseTableAJAX", p)))
        Assert.Equal({p & "J |. Alpha", p & "N |. Beta"}, Rows(b, "ExpProjectTableAJAX", p))
    End Sub

    ' Employee control on (security on, flag 5 of the time entry and expense log rows): the user's own controlled
    ' projects, activities and expenses, billable as the control row says.
    <Fact>
    Public Sub EmployeeControlLimitsTheLists()
        Dim p = Unique("AX"), user = "U" & p
        Seed(p)
        Exec("INSERT INTO Activity (ActivityID, ActivityDescription) VALUES (@p0, 'Other')", p & "B")
        Exec("INSERT INTO Expense (ExpID, ExpDescription) VALUES (@p0, 'Other')", p & "Y")
        ' Modules 8 and 10 get every flag set for the user, turning employee control on together
        ' with SecurityOn below.
        Exec("INSERT INTO SecurityTable (ModuleID, EmployeeID, Settings) VALUES (8, @p0, '|1|1|1|1|1|1|'), (10, @p0, '|1|1|1|1|1|1|')", user)
        ' All three control rows are unbillable, which is why the activity and expense show NB.
        Exec("INSERT INTO EmployeeControl (EmployeeID, ControlType, ControlID, Billable) VALUES (@p0, 1, @p1, 0), (@p0, 2, @p2, 0), (@p0, 3, @p3, 0)", user, p & "J", p & "A", p & "X")
        NewUser(user)
        ' SecurityOn is global, so the Finally block sets it back to 0 even when an assertion
        ' fails.
        Exec("UPDATE Miscellaneous SET SecurityOn = -1")
        Try
            Dim b = LogIn(user)
            Assert.Contains("&SkipEmployeeControl=False&", Ajax(b, "REFRESHACTIVITYCODELIST", "SHEETVIEW", p & "E", p & "J", p & "A")(1))
            ' With employee control, pN drops out because the user has no control row for it.
            Assert.Equal({p & "J |. Alpha"}, Rows(b, "TcSVProjectTableAJAX", p))
            Assert.Equal({p & "A |. Design |. NB |. 0.5"}, Rows(b, "TcSVActivityTableAJAX", p))
            Assert.Contains("&SkipEmployeeControl=False&", Ajax(b, "REFRESHEXPENSECODELIST", "EXPENSELOG", p & "E", p & "J", p & "X")(1))
            Assert.StartsWith(p & "X |. Taxi |. NB |. 12.5", Assert.Single(Rows(b, "ExpenseTableAJAX", p)))
            Assert.Equal({p & "J |. Alpha"}, Rows(b, "ExpProjectTableAJAX", p))
        Finally
            Exec("UPDATE Miscellaneous SET SecurityOn = 0")
        End Try
    End Sub

    ' The Allocate page asks for ControlProject (a user who may see all projects) and Items: activities, expenses and
    ' their groups, each row ending with its kind.
    <Fact>
    Public Sub AllocatePageListsControlProjectsAndItems()
        Dim p = Unique("AX")
        Seed(p)
        Exec("INSERT INTO ActivityGroupDetail (AGID, ActivityID) VALUES (@p0, @p1)", p & "G", p & "A")
        Exec("INSERT INTO ExpenseGroupDetail (XGID, ExpID) VALUES (@p0, @p1)", p & "H", p & "X")
        Dim b = LogIn(NewUser("U" & p))
        ' Loading the Allocate page fills the ProjCtrl2Proj and ProjCtrl2Act lookups read below.
        b.Get("/WebSuite/AllocateHrsUnits/Project_AllocateHrsUnits.aspx")
        Assert.Equal({p & "J |. Alpha", p & "N |. Beta"}, Rows(b, "ProjCtrl2Proj", p))
        Dim items = Rows(b, "ProjCtrl2Act", p)
        ' Each row is reduced to its first and last field, giving the id and its kind in the
        ' expected order.
        Assert.Equal({p & "A Activity", p & "G ActivityGroup", p & "H ExpenseGroup", p & "X Expense"}, items.Select(Function(r) Split(r, " |. ")(0) & " " & Split(r, " |. ").Last()))
        Assert.StartsWith(p & "A |. Design |. 1 |. 80", items(0))
    End Sub

    ' Filters on: the user's employee, project and activity filter settings narrow the lists.
    <Fact>
    Public Sub FiltersNarrowTheLists()
        Dim p = Unique("AX"), user = "U" & p
        Seed(p)
        Exec("INSERT INTO Activity (ActivityID, ActivityDescription) VALUES (@p0, 'Other')", p & "B")
        ' The filter values are quoted ids, and the project filter ends with a comma.
        For Each kv In {({"EMP_FILTERS", "'" & p & "E'"}), ({"PROJ_FILTERS", "'" & p & "J',"}), ({"ACTIVITY_FILTERS", "'" & p & "A'"})}
            Exec("INSERT INTO Settings (SettingID, UserID, SettingValue) VALUES (@p0, @p1, @p2)", kv(0), user, kv(1))
        Next
        Dim b = LogIn(NewUser(user))
        ' Passing filteron=true in more replaces the default false, and t(1) then reports
        ' flts=True.
        Assert.Contains("&flts=True&", Ajax(b, "REFRESHACTIVITYCODELIST", "SHEETVIEW", p & "E", p & "J", p & "A", "&filteron=true")(1))
        ' The filters leave out pV, pN and activity pB.
        Assert.Equal({p & "E |. Ann Lee |. EMP"}, Rows(b, "TcSVEmpVenTableAJAX", p))
        Assert.Equal({p & "J |. Alpha"}, Rows(b, "TcSVProjectTableAJAX", p))
        Assert.Equal({p & "A |. Design |. B |. 0.5"}, Rows(b, "TcSVActivityTableAJAX", p))
    End Sub

End Class

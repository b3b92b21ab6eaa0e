' The list reads of the web service. Each returns at most GlobalProc.maxNumberOfRecords rows; pLastUpdated (a date)
' keeps the rows changed after it, pWhereClause is SQL added as it is.

Friend Module EntityQuery

    ' Runs SELECT <pSelect> WHERE <pWhere> [AND LastUpdated > @LastUpdated] [AND (<pWhereClause>)] <pOrderBy>.
    Friend Function Run(ByVal cn As SqlConnection, ByVal pSelect As String, ByVal pWhere As String, ByVal pTable As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String, ByVal pOrderBy As String, ByVal ParamArray pParameters As SqlParameter()) As DataTable
        ' WHERE is always emitted, so callers with no condition of their own pass "1=1".
        Dim sql As String = "SELECT " & pSelect & " WHERE " & pWhere
        ' Copies the caller's parameters and always binds @EmployeeID (Nothing becomes ""),
        ' because SecurityFilter and the per-employee reads refer to it.
        Dim parameters As New List(Of SqlParameter)(pParameters)
        parameters.Add(New SqlParameter("@EmployeeID", If(pEmployeeID, "")))
        Dim lastUpdated As Date
        ' An empty or unparsable pLastUpdated adds no filter; the comparison is strictly later, so
        ' a row stamped at exactly that time is left out.
        If Date.TryParse(pLastUpdated, lastUpdated) Then
            ' Qualified with pTable so the column refers to the main table even where the select
            ' list holds a subquery.
            sql &= " AND " & pTable & ".LastUpdated > @LastUpdated"
            parameters.Add(New SqlParameter("@LastUpdated", lastUpdated))
        End If
        ' The parentheses keep an OR inside the caller's clause from escaping the ANDs before it.
        If Not String.IsNullOrEmpty(pWhereClause) Then sql &= " AND (" & pWhereClause & ")"
        ' Fill applies the cap after ORDER BY, so the first maxNumberOfRecords rows in that order
        ' are kept; a cap of 0 returns all rows.
        Return gf_GetDataTable(cn, sql & " " & pOrderBy, QueryType.QueryString, maxNumberOfRecords, parameters.ToArray())
    End Function

    ' The filter a module's security string puts on items of a control type (EmployeeControl: 1 project, 2 activity,
    ' 3 expense): none, nothing at all, or only the items controlled for the employee.
    Friend Function SecurityFilter(ByVal pSecurityOn As Boolean, ByVal pSecurity As String, ByVal pColumn As String, ByVal pControlType As Integer) As String
        ' With security off every item passes. With it on, "|0|1|1|1|1|0|" gives 1=0,
        ' "|1|1|1|1|1|1|" gives the EmployeeControl subquery, and "|1|1|1|1|1|0|" gives 1=1.
        If Not pSecurityOn Then Return "1=1"
        ' SecurityFlag counts an empty or missing slot as allowed, so a short string does not
        ' block use.
        If Not SecurityFlag(pSecurity, SEC_USE) Then Return "1=0"
        If SecurityFlag(pSecurity, SEC_EMPLOYEECONTROL) Then
            ' The @EmployeeID here is the one that Run always binds.
            Return pColumn & " IN (SELECT ControlID FROM EmployeeControl WHERE EmployeeID=@EmployeeID AND ControlType=" & pControlType & ")"
        End If
        Return "1=1"
    End Function

    ' Items of a control type a project allows (ProjectControl); a project without such rows allows all.
    Friend Function ProjectFilter(ByVal pProjectID As String, ByVal pColumn As String, ByVal pControlType As Integer) As String
        ' Without a project no ProjectControl restriction applies; callers still bind @ProjectID
        ' as "".
        If String.IsNullOrEmpty(pProjectID) Then Return "1=1"
        ' A project with ControlType 2 rows for activities A and B allows only A and B; a project
        ' with no ControlType 2 rows allows every activity.
        Return "(NOT EXISTS (SELECT ControlID FROM ProjectControl WHERE ProjectID=@ProjectID AND ControlType=" & pControlType & ") OR " &
            pColumn & " IN (SELECT ControlID FROM ProjectControl WHERE ProjectID=@ProjectID AND ControlType=" & pControlType & "))"
    End Function

End Module

Public Class Activity
    ''' <summary>
    ''' ThreadStatic: each thread has its own values, starting at False and Nothing, so the caller
    ''' must set them on the same thread before calling GetActivity; False turns the security filter
    ''' off.
    ''' </summary>
    <ThreadStatic> Public Shared isSecurityOn As Boolean
    <ThreadStatic> Public Shared TESecurity As String

    Public Shared Function GetActivity(ByVal cn As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pProjectID As String, ByVal pWhereClause As String) As DataTable
        ' Only active activities (IsInActive NULL or 0) are returned, filtered by time-entry
        ' security as control type 2 and by the project's allowed activities.
        Return EntityQuery.Run(cn, "ActivityID, ActivityDescription, ActivityBillable FROM Activity",
            "COALESCE(Activity.IsInActive, 0) = 0 AND " & SecurityFilter(isSecurityOn, TESecurity, "Activity.ActivityID", 2) & " AND " & ProjectFilter(pProjectID, "Activity.ActivityID", 2),
            "Activity", pEmployeeID, pLastUpdated, pWhereClause, "ORDER BY ActivityID", New SqlParameter("@ProjectID", If(pProjectID, "")))
    End Function
End Class

Public Class Expense
    ''' <summary>
    ''' Per-thread like Activity's fields but separate from them, so each class needs its own
    ''' setting.
    ''' </summary>
    <ThreadStatic> Public Shared isSecurityOn As Boolean
    <ThreadStatic> Public Shared ELSecurity As String

    Public Shared Function GetExpense(ByVal cn As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pProjectID As String, ByVal pWhereClause As String) As DataTable
        ' Works like GetActivity but uses expense security and control type 3.
        Return EntityQuery.Run(cn, "ExpID, ExpDescription, ExpBillable, Reimbursable FROM Expense",
            "COALESCE(Expense.IsInActive, 0) = 0 AND " & SecurityFilter(isSecurityOn, ELSecurity, "Expense.ExpID", 3) & " AND " & ProjectFilter(pProjectID, "Expense.ExpID", 3),
            "Expense", pEmployeeID, pLastUpdated, pWhereClause, "ORDER BY ExpID", New SqlParameter("@ProjectID", If(pProjectID, "")))
    End Function
End Class

Public Class Project
    ''' <summary>
    ''' Per-thread settings of this class only; setting Activity.TESecurity does not set these.
    ''' </summary>
    <ThreadStatic> Public Shared isSecurityOn As Boolean
    <ThreadStatic> Public Shared TESecurity As String
    <ThreadStatic> Public Shared ELSecurity As String

    ' IsTEProj / IsELProj: 1 when the employee may enter time / expenses on the project.
    Public Shared Function GetProject(ByVal cn As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String) As DataTable
        ' The security filters become CASE columns instead of WHERE conditions, so every project
        ' is returned with 1 or 0 flags: a time-entry string whose use flag is 0 gives CASE WHEN
        ' 1=0, and IsTEProj is 0 on every row.
        Return EntityQuery.Run(cn, "ProjectID, ProjectName, ClientID, ProjectStreet, ProjectZip, " &
            "CASE WHEN " & SecurityFilter(isSecurityOn, TESecurity, "Project.ProjectID", 1) & " THEN 1 ELSE 0 END AS IsTEProj, " &
            "CASE WHEN " & SecurityFilter(isSecurityOn, ELSecurity, "Project.ProjectID", 1) & " THEN 1 ELSE 0 END AS IsELProj FROM Project",
            "1=1", "Project", pEmployeeID, pLastUpdated, pWhereClause, "ORDER BY ProjectID")
    End Function
End Class

Public Class Employee
    ''' <summary>
    ''' pEmployeeID is bound but not used in the WHERE, so all employees are returned.
    ''' </summary>
    Public Shared Function GetEmployee(ByVal cn As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String) As DataTable
        Return EntityQuery.Run(cn, "EmployeeID, EmpLName, EmpFName, EmpBillRate, EmpCostRate FROM Employee",
            "1=1", "Employee", pEmployeeID, pLastUpdated, pWhereClause, "ORDER BY EmployeeID")
    End Function
End Class

''' <summary>
''' Declared in the global namespace, so it is a different class from BQTimeEntry.TimeEntry.
''' </summary>
Public Class TimeEntry
    ' The employee's time entries.
    Public Shared Function GetTimeEntry(ByVal cn As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String) As DataTable
        ' HasLinkedFiles counts the LinkedFiles rows attached to each entry; rows come newest
        ' first, so the row cap keeps the most recent entries.
        Return EntityQuery.Run(cn, "TEID, EmployeeID, ProjectID, ActivityID, TEHours, aHours, TEDescription, TEDate, TEBill, TEOT, TEPosted, TEBillStatus, ApprovalStatus, TEMemo, ApprovedBy, " &
            "(SELECT COUNT(*) FROM LinkedFiles WHERE LinkedFiles.LinkedRecordID = TimeEntry.TEID) AS HasLinkedFiles FROM TimeEntry",
            "TimeEntry.EmployeeID = @EmployeeID", "TimeEntry", pEmployeeID, pLastUpdated, pWhereClause, "ORDER BY TEDate DESC")
    End Function
End Class

Public Class ExpenseLog
    ' The employee's expense entries.
    Public Shared Function GetExpenseLog(ByVal cn As SqlConnection, ByVal pEmployeeID As String, ByVal pLastUpdated As String, ByVal pWhereClause As String) As DataTable
        ' As in GetTimeEntry: an attachment count per entry, and newest first under the row cap.
        Return EntityQuery.Run(cn, "ELID, ELDate, EmployeeID, ProjectID, ExpID, ELUnits, ELCost, ELCostAmt, ELMarkup, ELChgAmt, ELDescription, ELbillable, ELPosted, ELBilled, ApprovalStatus, ELMemo, ApprovedBy, Reimbursable, " &
            "(SELECT COUNT(*) FROM LinkedFiles WHERE LinkedFiles.LinkedRecordID = ExpenseLog.ELID) AS HasLinkedFiles FROM ExpenseLog",
            "ExpenseLog.EmployeeID = @EmployeeID", "ExpenseLog", pEmployeeID, pLastUpdated, pWhereClause, "ORDER BY ELDate DESC")
    End Function
End Class

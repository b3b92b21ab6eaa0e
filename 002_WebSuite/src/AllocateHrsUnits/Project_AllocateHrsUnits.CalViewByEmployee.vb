' Builds the calendar-by-employee allocation grid from two queries written as SQL text. The parent
' query returns one row per employee and the child query one row per employee, project and
' activity. Each row has a WEEKn column of summed scheduled Units for every date interval, plus
' actual hours from time entries over the whole window. The interval bounds come from the period
' text box and the interval drop-down, expanded into parallel From/To string arrays that every
' WEEKn expression reads from index 1. Each query has a SQL Server form and an Access-style form,
' chosen by the session's data provider, and session flags can narrow the child query to certain
' projects. Both tables go into fds_Allocation, are linked employee ID to EID by a named relation,
' and the parent table is bound to gridCalview.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web.Configuration

Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Employee-level rows (ID, names, SchHours, WEEKn) from the parent query; filled, bound and
    ''' disposed within fp_fillCalViewByEmployee.
    ''' </summary>
    Private fdt_ParentTable As DataTable
    ''' <summary>
    ''' Employee/project/activity rows whose EID links back to the parent ID through the
    ''' fdt_ChildTable relation.
    ''' </summary>
    Private fdt_ChildTable As DataTable


    '=========================================================================================================
    '******* SUBROUTINE USED IN THE CODE THIS IS THE MAIN Table ******
    Private Sub fp_fillCalViewByEmployee()
        fp_GetDefaults()
        If Not IsDate(txtPeriodIncluding.Text.Trim) Then txtPeriodIncluding.Text = Now.Date

        Dim ls_Interval As String
        Dim ls_PeriodIncluding As String = txtPeriodIncluding.Text.Trim
        Dim ldt_FromDate As DateTime
        Dim ldt_toDate As DateTime
        Dim ls_SqlString As String

        If ls_PeriodIncluding <> "" Then
            If IsDate(ls_PeriodIncluding) Then
                fp_GetDateFilter(CDate(ls_PeriodIncluding), ldt_FromDate, ldt_toDate, True)
            End If
        End If
        ' A period text that is empty or not a date was replaced by today above, as on the first
        ' load, so ldt_FromDate is always set here.
        fs_FromDateString = ldt_FromDate
        ' fs_FromDateString first takes the DateTime as VB's default text, then is replaced by
        ' MakeUSDATE's result for that text.
        fs_FromDateString = MakeUSDATE(fs_FromDateString)
        ls_Interval = ddInterval.SelectedItem.Text
        'Create Array which will hold the  Date Ranges 
        Dim la_ToDateString(fi_NumberofIntervals) As String
        ' Both arrays are declared with upper bound fi_NumberofIntervals, so they have one slot
        ' more than there are intervals; every loop below reads slots 1 to fi_NumberofIntervals
        ' and never slot 0.
        Dim la_FromDateString(fi_NumberofIntervals) As String
        ' la_FromDateString(1) and la_ToDateString(fi_NumberofIntervals) from these arrays later
        ' serve as the outer bounds of the actual-hours window.
        fp_FillDateRangeArrays(la_FromDateString, la_ToDateString, ldt_FromDate, ls_Interval, True)

        Dim ls_WeekColumns As String

        Dim Weekselect As String = ""
        ls_WeekColumns = ""
        ' Builds two lists over the interval columns. With 3 intervals: Weekselect = "WEEK1 +
        ' WEEK2 + WEEK3" (total scheduled units), ls_WeekColumns = "WEEK1, WEEK2, WEEK3"
        ' (one column each). At least one interval is needed, or both stay empty and the SELECT
        ' text has nothing before AS.
        For i As Integer = 1 To fi_NumberofIntervals
            If i = 1 Then
                Weekselect = "WEEK" & i
                ls_WeekColumns = "WEEK" & i
            Else
                Weekselect += " + WEEK" & i
                ls_WeekColumns += ", WEEK" & i
            End If
        Next
        'Create the Select Statement to fill the Table
        '********************** PARENT QUERY **********************
        If Session("gs_DataProvider").ToUpper = "SQL" Then
            ' SQL Server dialect: CASE and ISNULL fall back to the employee ID when the Employee
            ' columns are NULL, including IDs the LEFT JOIN cannot match; with default null
            ' handling, joining the names with + gives NULL if either part is NULL.
            ls_SqlString = "SELECT EmpData.EmployeeID AS ID,(CASE WHEN EmpTitle IS NULL THEN EmpData.EmployeeID ELSE EmpTitle END) AS EmpTitle,  "
            ls_SqlString += "ISNULL(EmpFName+' ' +EmpLName,EmpData.EmployeeID) AS EmpName,"
            ls_SqlString += "StandardHours,[Actual Hours], "
            ls_SqlString += "IsItemGroup, IsEmployeeGroup, "
            ls_SqlString += Weekselect & " AS SchHours, "
            ls_SqlString += ls_WeekColumns & " FROM "
            '********************** CHILD QUERY **********************
            ls_SqlString += "(Select EmployeeProjectData.EmployeeID,MAX(ISnull(actHrs,0)) AS [Actual Hours], "
            ' MIN collapses each flag to one value per employee, the smallest across that
            ' employee's project rows.
            ls_SqlString += "MIN(EmployeeProjectData.IsItemGroup) as IsItemGroup, MIN(EmployeeProjectData.IsEmployeeGroup) as IsEmployeeGroup, "

            For i As Integer = 1 To fi_NumberofIntervals
                ' A row's Units go into WEEKi when StartDate lies inside that interval, both ends
                ' inclusive, and count as 0 otherwise; the dates are embedded as quoted literals.
                ls_SqlString += "SUM(CASE WHEN StartDate>='" & la_FromDateString(i) & "' AND StartDate<='" & la_ToDateString(i) & "'  " & _
                                "THEN  Units  ELSE 0  END)   as WEEK" & i

                ' A comma separates columns, but the last one gets a space so the following from
                ' clause is not preceded by a trailing comma.
                If i < fi_NumberofIntervals Then
                    ls_SqlString += ", "
                Else
                    ls_SqlString += " "
                End If
            Next

            ls_SqlString += "from EmployeeProjectData   LEFT JOIN "
            ' Actual hours span the whole window, from the first interval's start to the last
            ' interval's end, not each interval separately.
            ls_SqlString += "(SELECT EMPLOYEEID,SUM(aHOURS) as ActHrs FROM TIMEENTRY WHERE TEDATE>='" & la_FromDateString(1) & "' "
            ls_SqlString += "AND TEDATE<='" & la_ToDateString(fi_NumberofIntervals) & "' GROUP BY EmployeeID  "

            ls_SqlString += "UNION ALL "
            ' Adds one row per employee group (EGID) totalling its members' hours, so group IDs in
            ' EmployeeProjectData also get actual hours; the unnamed Sum column takes the name
            ' ActHrs from the first SELECT of the UNION.
            ls_SqlString += " SELECT EG.EGID as EmployeeID,Sum(aHOURS)  FROM EmployeeGroupDetail EG INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID WHERE TEDATE>='" & la_FromDateString(1) & "' "
            ls_SqlString += "AND TEDATE<='" & la_ToDateString(fi_NumberofIntervals) & "' GROUP BY EGID  "

            ls_SqlString += " ) TE "

            ls_SqlString += "ON EmployeeProjectData.EmployeeID=TE.EmployeeID "
            ' Expense rows are excluded before grouping, so they add neither Units nor employees.
            ls_SqlString += "WHERE EmployeeProjectData.IsExpense = 0 "
            ls_SqlString += " Group BY EmployeeProjectData.EmployeeID) EmpData "

            ' The LEFT JOIN keeps IDs with no Employee row; their Status is NULL, which the final
            ' condition lets through together with active employees.
            ls_SqlString += "Left JOIN Employee E ON E.EmployeeID=EmpData.EmployeeID  "
            ' Repeats the SchHours sum, so employees with no scheduled units in any interval are
            ' dropped; units that net to zero, such as 8 and -8, drop the row too.
            ls_SqlString += "WHERE " & Weekselect & " <>0 AND  "
            ls_SqlString += "(E.Status='Active' OR E.Status IS NULL)"
        Else
            ' Access-style dialect: IIF(ISNULL(...)) stands in for CASE and ISNULL, and only
            ' EmpFName is tested for the name fallback.
            ls_SqlString = "SELECT  EmpData.EmployeeID AS ID,IIF(ISNull(EmpTitle), EmpData.EmployeeID,EmpTitle) AS EmpTitle,"
            ls_SqlString += "IIF(ISNULL(EmpFName),EmpData.EmployeeID,EmpFName+' ' +EmpLName) AS EmpName,StandardHours,[Actual Hours], "
            ls_SqlString += "IsItemGroup, IsEmployeeGroup, "
            ls_SqlString += Weekselect & " AS SchHours, "
            ls_SqlString += ls_WeekColumns & " FROM "
            '********************** CHILD QUERY **********************
            ls_SqlString += "(Select EmployeeProjectData.EmployeeID,MAX(IIF(ISNULL(actHrs),0,actHrs)) AS [Actual Hours],"
            ls_SqlString += "MIN(EmployeeProjectData.IsItemGroup) as IsItemGroup, MIN(EmployeeProjectData.IsEmployeeGroup) as IsEmployeeGroup, "

            For i As Integer = 1 To fi_NumberofIntervals
                ' Dates are wrapped in # delimiters, the Access date literal form, where the SQL
                ' Server branch uses quotes.
                ls_SqlString += "SUM(IIF ( StartDate>=#" & la_FromDateString(i) & "# AND StartDate<= #" & la_ToDateString(i) & "#  " & _
                                ",  Units  , 0  ))   as WEEK" & i

                If i < fi_NumberofIntervals Then
                    ls_SqlString += ", "
                Else
                    ls_SqlString += " "
                End If
            Next

            ls_SqlString += "from EmployeeProjectData   LEFT JOIN "
            ls_SqlString += "(SELECT EMPLOYEEID,SUM(aHOURS) as ActHrs FROM TIMEENTRY WHERE TEDATE>=#" & la_FromDateString(1) & "# "
            ls_SqlString += "AND TEDATE<=#" & la_ToDateString(fi_NumberofIntervals) & "#  GROUP BY EmployeeID  "

            ls_SqlString += "UNION ALL "
            ls_SqlString += " SELECT EG.EGID as EmployeeID,Sum(aHOURS)  FROM EmployeeGroupDetail EG INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID WHERE TEDATE>=#" & la_FromDateString(1) & "# "
            ls_SqlString += "AND TEDATE<=#" & la_ToDateString(fi_NumberofIntervals) & "# GROUP BY EGID  "

            ls_SqlString += " ) TE "

            ls_SqlString += "ON EmployeeProjectData.EmployeeID=TE.EmployeeID "
            ls_SqlString += "WHERE EmployeeProjectData.IsExpense = 0 "
            ls_SqlString += "Group BY EmployeeProjectData.EmployeeID) EmpData "

            ls_SqlString += "LEFT JOIN Employee E ON E.EmployeeID=EmpData.EmployeeID  "
            ls_SqlString += "WHERE " & Weekselect & " <>0 AND  "
            ls_SqlString += "(E.Status='Active' OR E.Status IS NULL)"
        End If

        ' Runs the parent query on the session's shared OleDbConnection.
        fdt_ParentTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SqlString)
        If Session("gs_DataProvider").ToUpper = "SQL" Then
            ' Child query: one row per employee, project and activity (EmployeeProjectData.ID),
            ' wrapped as AD so the Project join and security filters can follow it.
            ls_SqlString = "SELECT AD.* FROM (("
            ls_SqlString += "SELECT ProjectID AS Name,EmployeeID AS EID,ID,ActivityDescription AS EmployeeTitle,[Actual Hours], "
            ls_SqlString += Weekselect & " AS SchHours, "
            ls_SqlString += ls_WeekColumns & " FROM "
            '********************** CHILD QUERY **********************
            ls_SqlString += " (Select EmployeeProjectData.ProjectID,EmployeeProjectData.EmployeeID,EmployeeProjectData.ID , MAX(ISNULL(actHrs,0)) AS [Actual Hours], "

            For i As Integer = 1 To fi_NumberofIntervals
                ls_SqlString += "SUM(CASE WHEN StartDate>='" & la_FromDateString(i) & "' AND StartDate<='" & la_ToDateString(i) & "'  " & _
                                "THEN  Units  ELSE 0  END)   as WEEK" & i

                If i < fi_NumberofIntervals Then
                    ls_SqlString += ", "
                Else
                    ls_SqlString += " "
                End If
            Next

            ls_SqlString += "FROM EmployeeProjectData   LEFT JOIN "
            ls_SqlString += "(SELECT EMPLOYEEID,ProjectID, ActivityID, SUM(aHOURS) as ActHrs FROM TIMEENTRY WHERE TEDATE>='" & la_FromDateString(1) & "' "
            ls_SqlString += "AND TEDATE<='" & la_ToDateString(fi_NumberofIntervals) & "' GROUP BY EmployeeID,ProjectID,ActivityID  "

            ls_SqlString += "UNION ALL "
            ls_SqlString += " SELECT EG.EGID as EmployeeID,ProjectID,ActivityID,Sum(aHOURS)  FROM EmployeeGroupDetail EG INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID WHERE TEDATE>='" & la_FromDateString(1) & "' "
            ls_SqlString += "AND TEDATE<='" & la_ToDateString(fi_NumberofIntervals) & "' GROUP BY EGID,ProjectID,ActivityID  "

            ls_SqlString += " ) TE "

            ' Matching time entries on employee, project and activity (EmployeeProjectData.ID
            ' against ActivityID) gives actual hours per activity rather than per employee.
            ls_SqlString += "ON EmployeeProjectData.EmployeeID=TE.EmployeeID AND te.ActivityID=EmployeeProjectData.id  AND EmployeeProjectData.ProjectID=TE.ProjectID "
            ls_SqlString += "WHERE EmployeeProjectData.IsExpense = 0 "
            ls_SqlString += "Group BY EmployeeProjectData.EmployeeID,EmployeeProjectData.ProjectID,EmployeeProjectData.ID) EmpData "

            ' Activity supplies the description shown as EmployeeTitle; the LEFT JOIN keeps rows
            ' without an Activity match, leaving that column NULL.
            ls_SqlString += "LEFT JOIN Activity A ON A.ActivityID=EmpData.ID  "
            ' The opening (( and the closing ) after AD nest the joins in the parenthesised form
            ' Access needs for more than one join; the INNER JOIN then drops activity rows whose
            ' ProjectID has no Project row.
            ls_SqlString += "WHERE " & Weekselect & " <>0 "
            '******************* End of CHILD QUERY *************
            ls_SqlString += ") AD INNER JOIN Project ON AD.Name = Project.ProjectID) "

            'Employee Control Security (Only if EC's are completed in the system... do not change 1 = Employees)
            If Session("Allocate_EmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ' Keeps only projects listed as controls of type 1 for the signed-in user; the
                ' user ID is uppercased and its single quotes doubled to fit inside the quoted
                ' literal.
                ls_SqlString += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(Session("gs_UserID").ToUpper, "'", "''") & "') EC "
                ls_SqlString += "ON Project.ProjectID = EC.ControlID "
            End If

            'Project Security Check by SuperVisor
            If Session("Allocate_AllowViewAllProjects") = False Then
                ' Appended after any EmployeeControl join, this WHERE keeps only projects whose
                ' Project.EmployeeID equals the user ID; both restrictions can apply at once, and
                ' the trailing semicolon is added only in this case.
                ls_SqlString += " WHERE  (Project.EmployeeID='" & Replace(Session("gs_UserID").ToUpper, "'", "''") & "');"
            End If
        Else
            '*********************** WEEK Should NOT be IN [ ]
            ls_SqlString = "SELECT AD.* FROM (("
            ' Same column list as the SQL Server child query, so both branches give the relation
            ' and the grid identical column names.
            ls_SqlString += "SELECT ProjectID AS Name,EmployeeID AS EID,ID,ActivityDescription AS EmployeeTitle,[Actual Hours], "
            ls_SqlString += Weekselect & " AS SchHours, "
            ls_SqlString += ls_WeekColumns & " FROM "

            '********************** CHILD QUERY **********************
            ls_SqlString += " (Select EmployeeProjectData.ProjectID,EmployeeProjectData.EmployeeID,EmployeeProjectData.ID ,MAX(IIF(ISNULL(actHrs),0,actHrs)) AS [Actual Hours],"
            For i As Integer = 1 To fi_NumberofIntervals
                ls_SqlString += "SUM(IIF ( StartDate>=#" & la_FromDateString(i) & "# AND StartDate<= #" & la_ToDateString(i) & "#  " & _
                                ",  Units  , 0  ))   as WEEK" & i

                If i < fi_NumberofIntervals Then
                    ls_SqlString += ", "
                Else
                    ls_SqlString += " "
                End If
            Next

            ls_SqlString += "FROM EmployeeProjectData   LEFT JOIN "
            ls_SqlString += "(SELECT EMPLOYEEID,ProjectID, ActivityID, SUM(aHOURS) as ActHrs FROM TIMEENTRY WHERE TEDATE>=#" & la_FromDateString(1) & "# "
            ls_SqlString += "AND TEDATE<=#" & la_ToDateString(fi_NumberofIntervals) & "#  GROUP BY EmployeeID,ProjectID,ActivityID  "

            ls_SqlString += "UNION ALL "
            ls_SqlString += " SELECT EG.EGID as EmployeeID,ProjectID,ActivityID,Sum(aHOURS)  FROM EmployeeGroupDetail EG INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID WHERE TEDATE>=#" & la_FromDateString(1) & "# "
            ls_SqlString += "AND TEDATE<=#" & la_ToDateString(fi_NumberofIntervals) & "# GROUP BY EGID,ProjectID,ActivityID  "

            ls_SqlString += " ) TE "

            ' Same three-key join as the SQL Server branch; the lower-case te alias names the TE
            ' subquery because Access identifiers are not case-sensitive.
            ls_SqlString += "ON EmployeeProjectData.EmployeeID=TE.EmployeeID AND te.ActivityID=EmployeeProjectData.id  AND EmployeeProjectData.ProjectID=TE.ProjectID "
            ls_SqlString += "WHERE EmployeeProjectData.IsExpense = 0 "
            ls_SqlString += "Group BY EmployeeProjectData.EmployeeID,EmployeeProjectData.ProjectID,EmployeeProjectData.ID)  EmpData  "

            ls_SqlString += "LEFT JOIN Activity A ON A.ActivityID=EmpData.ID   "
            ls_SqlString += "WHERE " & Weekselect & " <>0 "
            '******************* End of CHILD QUERY *************
            ls_SqlString += ") AD INNER JOIN Project ON AD.Name = Project.ProjectID) "

            'Employee Control Security (Only if EC's are completed in the system... do not change 1 = Employees)
            If Session("Allocate_EmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                ' Same employee-control restriction and quoting as the SQL Server branch.
                ls_SqlString += "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(Session("gs_UserID").ToUpper, "'", "''") & "') EC "
                ls_SqlString += "ON Project.ProjectID = EC.ControlID "
            End If

            'Project Security Check by SuperVisor
            If Session("Allocate_AllowViewAllProjects") = False Then
                ls_SqlString += " WHERE  (Project.EmployeeID='" & Replace(Session("gs_UserID").ToUpper, "'", "''") & "');"
            End If
        End If

        ' The child table is fetched on the same connection after the parent table.
        fdt_ChildTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_SqlString)
        ' Called after both tables are filled and before they join the DataSet, so whatever it
        ' changes in them is what gets related and bound.
        fp_AddMissingRows(fdt_ParentTable, fdt_ChildTable, "Employee")

        ' The relation below finds these tables by the names Table1 and Table2, so it relies on
        ' the default names a DataSet gives unnamed tables in the order they are added.
        fds_Allocation.Tables.Add(fdt_ParentTable)
        fds_Allocation.Tables.Add(fdt_ChildTable)
        With fds_Allocation
            ' Relations.Item returns Nothing for an unknown name; removing any relation already
            ' named fdt_ChildTable avoids a duplicate-name error on the Add below.
            If Not (.Relations.Item("fdt_ChildTable") Is Nothing) Then .Relations.Remove("fdt_ChildTable")

            ' Links parent ID to child EID; False creates no constraints, so child rows whose EID
            ' has no parent row, or repeated parent IDs, raise no error.
            .Relations.Add("fdt_ChildTable", .Tables("Table1").Columns("ID"), .Tables("Table2").Columns("EID"), False)
        End With

        ' Clearing DataSource first drops the previous binding before the parent table is
        ' assigned.
        gridCalview.DataSource = Nothing
        gridCalview.DataSource = fds_Allocation.Tables("Table1")
        gridCalview.DataBind()
        ' Disposal comes only after DataBind, since the grid reads the tables while binding.
        fds_Allocation.Dispose()
        fdt_ParentTable.Dispose()
        fdt_ChildTable.Dispose()
    End Sub

End Class
End Namespace

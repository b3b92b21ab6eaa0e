' Builds the project-by-period allocation view. It takes the date range from the period box and
' interval, then queries planned units per interval and actual hours for two levels: one parent
' row per project, and child rows per employee and activity within each project. It binds the two
' tables as a related pair to the grid. fp_GetDefaults has to run before fp_GetDateFilter, because
' weekly ranges start on the fs_FirstDay it sets. Each query is built twice, once in SQL Server
' syntax and once in Access syntax, chosen by the session data provider; the seven-week steps move
' the period box by 49 days and redraw, and a separate check warns about overlapping tasks.
Imports System.Data.OleDb
Imports System.Globalization

Namespace AllocateHrsUnits
Partial Public Class Project_AllocateHrsUnits
  Inherits System.Web.UI.Page

  ''' <summary>
  ''' Day name of the configured first day of the week, set by fp_GetDefaults and used there to
  ''' choose fs_FirstDay.
  ''' </summary>
  Dim fs_FirstDayStr As String

  ''' <summary>
  ''' Fills gridCalview with project rows and their employee and activity rows, each holding WEEKn
  ''' columns of planned units, their total as SchHours, and actual hours from time entries.
  ''' </summary>
  Private Sub fp_fillCalViewByProject() ' picks up the date from the calendar
    Dim ls_Hours As String
    Dim ls_ActualHoursSQL As String
    Dim ls_ScheduleHrs As String
    Dim ldt_FromPeriod As DateTime
    Dim ls_PeriodIncluding As String
    Dim ldt_ToPeriod As DateTime
    Dim ls_Interval As String
    Dim la_DatesFrom() As String
    Dim la_DatesTo() As String
    Dim i, i1 As Int32
    Dim ls_CalSQL As String
    Dim ls_DetailSelect As String


    ' Must come before fp_GetDateFilter, which aligns weeks to the fs_FirstDay set here.
    fp_GetDefaults()
    'Set the filter dates based on the period entered
    ' A period that is empty or not a date becomes today, as on the first load.
    If Not IsDate(txtPeriodIncluding.Text.Trim) Then txtPeriodIncluding.Text = Now.Date
    ls_PeriodIncluding = txtPeriodIncluding.Text.Trim
    If ls_PeriodIncluding <> "" AndAlso IsDate(ls_PeriodIncluding) Then
      ' The string is converted into pDate, and the two DateTime variables get the period start
      ' and end through ByRef String parameters that are converted back on return.
      fp_GetDateFilter(ls_PeriodIncluding, ldt_FromPeriod, ldt_ToPeriod)
    End If

    ' Kept in a page field as a US-format date string for later SQL.
    fs_FromDateString = ldt_FromPeriod
    fs_FromDateString = MakeUSDATE(fs_FromDateString, False) 'For SQL date format saving

    '# Get the date range by interval #

    ls_Interval = ddInterval.SelectedItem.Text 'get the time unit based on which dates will range
    ' The loops below read indexes 1 through fi_NumberofIntervals, so index 0 of each array is not
    ' read here.
    ReDim la_DatesFrom(fi_NumberofIntervals)
    ReDim la_DatesTo(fi_NumberofIntervals)
    fp_FillDateRangeArrays(la_DatesFrom, la_DatesTo, ldt_FromPeriod, ls_Interval, True)

    ls_ScheduleHrs = ""
    ls_CalSQL = ""
    ' With three intervals, ls_ScheduleHrs becomes WEEK1 + WEEK2 + WEEK3, which is used as
    ' SchHours and in the nonzero filter, and ls_CalSQL becomes WEEK1, WEEK2, WEEK3 for the
    ' selected columns.
    For i1 = 1 To fi_NumberofIntervals
      If i1 = 1 Then
        ls_ScheduleHrs = "WEEK" & i1
        ls_CalSQL = "WEEK" & i1
      Else
        ls_ScheduleHrs = ls_ScheduleHrs & " + " & "WEEK" & i1
        ls_CalSQL = ls_CalSQL & ", " & "WEEK" & i1
      End If
    Next

    ' SQL Server syntax uses quoted dates, CASE and ISNULL; the Else branch builds the same query
    ' for Access with #dates#, IIF and parenthesized joins.
    If Session("gs_DataProvider").ToUpper = "SQL" Then

      ls_DetailSelect = "SELECT ProjData.ProjectID AS ID,ProjectName AS EmpTitle,'' AS EmpName,0 AS StandardHours,[Actual Hours],"
      ls_DetailSelect = ls_DetailSelect & "IsItemGroup, IsEmployeeGroup, "
      ls_DetailSelect = ls_DetailSelect & ls_ScheduleHrs & " AS SchHours, "
      ls_DetailSelect = ls_DetailSelect & ls_CalSQL & " FROM "

      ' MAX picks the actual hours because the joined total repeats on every EmployeeProjectData
      ' row of the project; ISNULL turns a project with no time entries into 0.
      ls_Hours = ls_DetailSelect & "(Select EmployeeProjectData.ProjectID,MAX(ISnull(actHrs,0)) AS [Actual Hours],"
      ls_Hours = ls_Hours & "MIN(EmployeeProjectData.IsItemGroup) as IsItemGroup, MIN(EmployeeProjectData.IsEmployeeGroup) as IsEmployeeGroup, "
      For i = 1 To fi_NumberofIntervals
        ' Each interval column sums Units only for rows whose StartDate lies within that
        ' interval's inclusive from and to dates.
        ls_Hours = ls_Hours & "SUM(CASE WHEN StartDate>='" & la_DatesFrom(i) & "' AND StartDate<='" & la_DatesTo(i) & "'  THEN  Units  ELSE 0  "
        ls_Hours = ls_Hours & "END)  " & " as WEEK" & i ' Planned Hrs
        If i < fi_NumberofIntervals Then
          ls_Hours = ls_Hours & ", "
        Else
          ls_Hours = ls_Hours & " "
        End If
      Next
      ls_Hours = ls_Hours & "from EmployeeProjectData   LEFT JOIN "
      ' Actual hours span the whole range, from the first interval's start to the last interval's
      ' end. The second UNION ALL branch totals time by employee group, and because UNION takes
      ' its column names from the first SELECT, its EGID arrives in the ProjectID column that the
      ' join uses.
      ls_ActualHoursSQL = "(SELECT ProjectID,SUM(aHOURS) as ActHrs FROM TIMEENTRY WHERE TEDATE>='" & la_DatesFrom(1) & "' AND TEDATE<='" & la_DatesTo(fi_NumberofIntervals) & "' GROUP BY ProjectID  "
      ls_ActualHoursSQL = ls_ActualHoursSQL & "UNION ALL "
      ls_ActualHoursSQL = ls_ActualHoursSQL & " SELECT EG.EGID as EmployeeID,Sum(aHOURS)  FROM EmployeeGroupDetail EG INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID" & " WHERE TEDATE>='" & la_DatesFrom(1) & "' "
      ls_ActualHoursSQL = ls_ActualHoursSQL & "AND TEDATE<='" & la_DatesTo(fi_NumberofIntervals) & "' GROUP BY EGID  "
      ls_ActualHoursSQL = ls_ActualHoursSQL & " ) TE "
      ls_Hours = ls_Hours & ls_ActualHoursSQL

      ls_Hours = ls_Hours & "ON EmployeeProjectData.ProjectID=TE.ProjectID "
      ' Expense lines are left out of both the planned and the actual sums.
      ls_Hours = ls_Hours & "WHERE EmployeeProjectData.IsExpense = 0 "
      ls_Hours = ls_Hours & " Group BY EmployeeProjectData.ProjectID) ProjData LEFT JOIN Project P ON P.ProjectID=Projdata.ProjectID "

      ' When Allocate_EmployeeControl is False and security is on, users other than SUPERVISOR see
      ' only projects listed for them in EmployeeControl with ControlType 1.
      If Session("Allocate_EmployeeControl") = False _
         And Session("gb_SecurityOn") = True _
         And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
        ' Single quotes in the user ID are doubled so the string literal stays intact.
        ls_Hours +=
          " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" _
          & Replace(Session("gs_UserID").ToUpper, "'", "''") & "') EC "
        ls_Hours &= "ON ProjData.ProjectID = EC.ControlID "
      End If

      ' Projects with no planned units in the range are dropped; a NULL status, as for a project
      ' with no Project row after the LEFT JOIN, still passes.
      ls_Hours = ls_Hours & "WHERE " & ls_ScheduleHrs & " <>0 "
      ls_Hours = ls_Hours & "AND (P.ProjectStatus='Active' OR P.ProjectStatus IS NULL)"
      ' Without the view-all right, only projects whose P.EmployeeID is the current user remain.
      If Session("Allocate_AllowViewAllProjects") = False Then
        ls_Hours += " AND  (P.EmployeeID='" & Replace(Session("gs_UserID").ToUpper, "'", "''") & "');"
      End If
    Else
      ls_DetailSelect = "SELECT ProjData.ProjectID AS ID,ProjectName AS EmpTitle,'' AS EmpName,0 AS StandardHours,[Actual Hours],"
      ls_DetailSelect = ls_DetailSelect & "IsItemGroup, IsEmployeeGroup, "
      ls_DetailSelect = ls_DetailSelect & ls_ScheduleHrs & " AS SchHours, "
      ls_DetailSelect = ls_DetailSelect & ls_CalSQL & " FROM "

      ' Access needs each further join wrapped in parentheses, hence the opening (( here and the
      ' closing ) after the Project join.
      ls_Hours = ls_DetailSelect & "((Select EmployeeProjectData.ProjectID,MAX(IIF(ISNULL(actHrs),0,actHrs)) AS [Actual Hours],"
      ls_Hours = ls_Hours & "MIN(EmployeeProjectData.IsItemGroup) as IsItemGroup, MIN(EmployeeProjectData.IsEmployeeGroup) as IsEmployeeGroup, "
      For i = 1 To fi_NumberofIntervals
        ls_Hours = ls_Hours & "SUM(IIF ( StartDate>=#" & la_DatesFrom(i) & "# AND StartDate<= #" & la_DatesTo(i) & "#  ,  Units  , 0  ))  " ' Planned Hrs
        ls_Hours = ls_Hours & " as WEEK" & i
        If i < fi_NumberofIntervals Then
          ls_Hours = ls_Hours & ", "
        Else
          ls_Hours = ls_Hours & " "
        End If
      Next
      ls_Hours = ls_Hours & "from EmployeeProjectData   LEFT JOIN "
      ls_ActualHoursSQL = "(SELECT ProjectID,SUM(aHOURS) as ActHrs FROM TIMEENTRY WHERE TEDATE>=#" & la_DatesFrom(1) & "# AND TEDATE<=#" & la_DatesTo(fi_NumberofIntervals) & "#  GROUP BY ProjectID  "
      ls_ActualHoursSQL = ls_ActualHoursSQL & "UNION ALL "
      ls_ActualHoursSQL = ls_ActualHoursSQL & " SELECT EG.EGID as EmployeeID,Sum(aHOURS)  FROM EmployeeGroupDetail EG INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID" & " WHERE TEDATE>=#" & la_DatesFrom(1) & "# "
      ls_ActualHoursSQL = ls_ActualHoursSQL & "AND TEDATE<=#" & la_DatesTo(fi_NumberofIntervals) & "# GROUP BY EGID  "
      ls_ActualHoursSQL = ls_ActualHoursSQL & " ) TE "
      ls_Hours = ls_Hours & ls_ActualHoursSQL

      ls_Hours = ls_Hours & "ON EmployeeProjectData.ProjectID=TE.ProjectID "
      ls_Hours = ls_Hours & "WHERE EmployeeProjectData.IsExpense = 0 "
      ls_Hours = ls_Hours & " Group BY EmployeeProjectData.ProjectID) ProjData   LEFT JOIN Project P ON P.ProjectID=Projdata.ProjectID)  "

      If Session("Allocate_EmployeeControl") = False _
         And Session("gb_SecurityOn") = True _
         And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
        ls_Hours +=
          "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" _
          & Replace(Session("gs_UserID").ToUpper, "'", "''") & "') EC "
        ls_Hours &= "ON ProjData.ProjectID = EC.ControlID "
      End If

      ls_Hours = ls_Hours & "WHERE " & ls_ScheduleHrs & " <>0 "
      ls_Hours = ls_Hours & "AND  (P.ProjectStatus='Active' OR P.ProjectStatus IS NULL)"
      If Session("Allocate_AllowViewAllProjects") = False Then
        ls_Hours += " AND  (P.EmployeeID='" & Replace(Session("gs_UserID").ToUpper, "'", "''") & "');"
      End If
    End If

    ' Parent table with one row per project; its ID column is the project ID.
    fdt_ParentTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_Hours, False)

    'Child table
    If Session("gs_DataProvider").ToUpper = "SQL" Then
      ' Child rows are grouped by project, employee and activity, and EID carries the project ID
      ' so each child row links to its parent. Name falls back to the employee ID when the
      ' concatenated name is NULL.
      ls_DetailSelect =
        "SELECT ISNULL(EmpFName + ' ' + EmpLName,ProjData.EmployeeID) AS Name,ProjectID AS EID,ID,ActivityDescription AS EmployeeTitle,[Actual Hours],"
      ls_DetailSelect = ls_DetailSelect & ls_ScheduleHrs & " AS SchHours, "
      ls_DetailSelect = ls_DetailSelect & ls_CalSQL & " FROM "

      ls_Hours = ls_DetailSelect & " (Select EmployeeProjectData.EmployeeID,EmployeeProjectData.ProjectID,EmployeeProjectData.ID ,MAX(ISnull(actHrs,0)) AS [Actual Hours],"
      For i = 1 To fi_NumberofIntervals
        ls_Hours = ls_Hours & "SUM(CASE WHEN StartDate>='" & la_DatesFrom(i) & "' AND StartDate<='" & la_DatesTo(i) & "'  THEN  Units  ELSE 0  "
        ls_Hours = ls_Hours & "END)  " & " as WEEK" & i ' Planned Hrs
        If i < fi_NumberofIntervals Then
          ls_Hours = ls_Hours & ", "
        Else
          ls_Hours = ls_Hours & " "
        End If
      Next
      ls_Hours = ls_Hours & "FROM EmployeeProjectData   LEFT JOIN "
      ' Actual hours are matched here on project, employee and activity together, and group totals
      ' put EGID in the EmployeeID column.
      ls_ActualHoursSQL = "(SELECT ProjectID,EmployeeID,ACtivityid,SUM(aHOURS) as ActHrs FROM TIMEENTRY WHERE TEDATE>='" & la_DatesFrom(1) & "' AND TEDATE<='" & la_DatesTo(fi_NumberofIntervals) & "' GROUP BY ProjectID,EmployeeID,ActivityID   "
      ls_ActualHoursSQL = ls_ActualHoursSQL & "UNION ALL "
      ls_ActualHoursSQL = ls_ActualHoursSQL & " SELECT ProjectID,EG.EGID as EmployeeID,ActivityID,Sum(aHOURS)  FROM EmployeeGroupDetail EG INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID" & " WHERE TEDATE>='" & la_DatesFrom(1) & "' "
      ls_ActualHoursSQL = ls_ActualHoursSQL & "AND TEDATE<='" & la_DatesTo(fi_NumberofIntervals) & "' GROUP BY ProjectID,EGID,ActivityID  "
      ls_ActualHoursSQL = ls_ActualHoursSQL & " ) TE "
      ls_Hours = ls_Hours & ls_ActualHoursSQL

      ls_Hours = ls_Hours & "ON EmployeeProjectData.ProjectID=TE.ProjectID AND te.ActivityID=EmployeeProjectData.id AND EmployeeProjectData.EmployeeID=TE.EmployeeID "
      ls_Hours = ls_Hours & "WHERE EmployeeProjectData.IsExpense = 0 "
      ls_Hours = ls_Hours & "Group BY EmployeeProjectData.ProjectID,EmployeeProjectData.EmployeeID,EmployeeProjectData.ID) ProjData  "
      ls_Hours = ls_Hours & "Left JOIN Activity A ON A.ActivityID=ProjData.ID "
      ls_Hours = ls_Hours & " LEFT JOIN  Employee  E ON E.EmployeeID=ProjData.EmployeeID "
      ' The child query has no status or security filter; only rows with planned units in the
      ' range remain.
      ls_Hours = ls_Hours & "WHERE " & ls_ScheduleHrs & " <>0 "
    Else

      ' IIF tests only EmpFName for NULL before joining the two name parts.
      ls_DetailSelect =
        "SELECT IIF(ISNULL(EmpFName),ProjData.EmployeeID,EmpFName+' ' +EmpLName) AS Name,ProjectID AS EID,ID,ActivityDescription AS EmployeeTitle,[Actual Hours],"
      ls_DetailSelect = ls_DetailSelect & ls_ScheduleHrs & " AS SchHours, "
      ls_DetailSelect = ls_DetailSelect & ls_CalSQL & " FROM "

      ls_Hours = ls_DetailSelect & " ((Select EmployeeProjectData.EmployeeID,EmployeeProjectData.ProjectID,EmployeeProjectData.ID ,MAX(IIF(ISNULL(actHrs),0,actHrs)) AS [Actual Hours],"
      For i = 1 To fi_NumberofIntervals
        ls_Hours = ls_Hours & "SUM(IIF ( StartDate>=#" & la_DatesFrom(i) & "# AND StartDate<= #" & la_DatesTo(i) & "#  ,  Units  , 0  ))  " ' Planned Hrs
        ls_Hours = ls_Hours & " as WEEK" & i
        If i < fi_NumberofIntervals Then
          ls_Hours = ls_Hours & ", "
        Else
          ls_Hours = ls_Hours & " "
        End If
      Next
      ls_Hours = ls_Hours & "FROM EmployeeProjectData   LEFT JOIN "
      ls_ActualHoursSQL = "(SELECT ProjectID,EmployeeID,ActivityID,SUM(aHOURS) as ActHrs FROM TIMEENTRY WHERE TEDATE>=#" & la_DatesFrom(1) & "# AND TEDATE<=#" & la_DatesTo(fi_NumberofIntervals) & "#  GROUP BY ProjectID,EmployeeID,ActivityID "
      ls_ActualHoursSQL = ls_ActualHoursSQL & "UNION ALL "
      ls_ActualHoursSQL = ls_ActualHoursSQL & " SELECT ProjectID,EG.EGID as EmployeeID,ActivityID,Sum(aHOURS)  FROM EmployeeGroupDetail EG INNER JOIN TimeEntry TE ON TE.EmployeeID=EG.EmployeeID" & " WHERE TEDATE>=#" & la_DatesFrom(1) & "# "
      ls_ActualHoursSQL = ls_ActualHoursSQL & "AND TEDATE<=#" & la_DatesTo(fi_NumberofIntervals) & "# GROUP BY  ProjectID,EGID,ActivityID   "
      ls_ActualHoursSQL = ls_ActualHoursSQL & " ) TE "
      ls_Hours = ls_Hours & ls_ActualHoursSQL

      ls_Hours = ls_Hours & "ON EmployeeProjectData.ProjectID=TE.ProjectID AND te.ActivityID=EmployeeProjectData.id  AND EmployeeProjectData.EmployeeID=TE.EmployeeID "
      ls_Hours = ls_Hours & "WHERE EmployeeProjectData.IsExpense = 0 "
      ls_Hours = ls_Hours & "Group BY EmployeeProjectData.ProjectID,EmployeeProjectData.EmployeeID,EmployeeProjectData.ID) ProjData   "
      ls_Hours = ls_Hours & "LEFT JOIN Activity A ON A.ActivityID=ProjData.ID )   "
      ls_Hours = ls_Hours & " LEFT JOIN  Employee  E ON E.EmployeeID=ProjData.EmployeeID "
      ls_Hours = ls_Hours & "WHERE " & ls_ScheduleHrs & " <>0 "
    End If

    fdt_ChildTable = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), ls_Hours, False)


    ' Runs with both tables filled and before the relation is built and bound.
    fp_AddMissingRows(fdt_ParentTable, fdt_ChildTable, "Project")

    fds_Allocation.Tables.Add(fdt_ParentTable)
    fds_Allocation.Tables.Add(fdt_ChildTable)

    With fds_Allocation
      ' Adding a relation whose name already exists would throw, so any earlier one is removed
      ' first.
      If .Relations("dt_SunTable") IsNot Nothing Then
        .Relations.Remove("dt_SunTable")
      End If
      ' The relation finds the tables by the names Table1 and Table2, so the parent and child
      ' tables have to carry those names. Passing False creates no constraints, so child rows
      ' without a matching project do not throw.
      .Relations.Add("dt_SunTable", .Tables("Table1").Columns("ID"), .Tables("Table2").Columns("EID"), False)
    End With
    gridCalview.DataSource = fds_Allocation.Tables("Table1")
    gridCalview.DataBind()

    fds_Allocation.Dispose()
    fdt_ParentTable.Dispose()
    fdt_ChildTable.Dispose()

  End Sub
  ''' <summary>
  ''' Moves the period box 49 days (seven weeks) forward, saves the view settings and redraws
  ''' through fp_fillCalView; for example, 1 March becomes 19 April.
  ''' </summary>
  Private Sub fp_NextSevenWeeks()
    Dim ldt_PeriodIncluding As DateTime
    Dim ldt_NewStartDate As DateTime
    Dim ls_StartDate As String

    ' A period that is empty or not a date becomes today, as on the first load.
    If Not IsDate(txtPeriodIncluding.Text.Trim) Then txtPeriodIncluding.Text = Now.Date
    ldt_PeriodIncluding = txtPeriodIncluding.Text
    ' The date is rebuilt as a string and parsed again by DateValue before the shift.
    ls_StartDate = gf_ConvertDateToString(CStr(ldt_PeriodIncluding.Day), CStr(ldt_PeriodIncluding.Month), CStr(ldt_PeriodIncluding.Year))
    ldt_NewStartDate = DateAdd(DateInterval.Day, 49, DateValue(ls_StartDate))
    txtPeriodIncluding.Text = ldt_NewStartDate
    fp_SaveCalViewUserSettings()
    fp_fillCalView()
  End Sub
  ''' <summary>
  ''' Same steps as fp_NextSevenWeeks but 49 days back, so 19 April becomes 1 March.
  ''' </summary>
  Private Sub fp_PreviousSevenWeeks()
    Dim ldt_PeriodIncluding As DateTime
    Dim ldt_NewStartDate As DateTime
    Dim ls_StartDate As String

    If Not IsDate(txtPeriodIncluding.Text.Trim) Then txtPeriodIncluding.Text = Now.Date
    ldt_PeriodIncluding = txtPeriodIncluding.Text
    ls_StartDate = gf_ConvertDateToString(CStr(ldt_PeriodIncluding.Day), CStr(ldt_PeriodIncluding.Month), CStr(ldt_PeriodIncluding.Year))
    ldt_NewStartDate = DateAdd(DateInterval.Day, -49, DateValue(ls_StartDate))
    txtPeriodIncluding.Text = ldt_NewStartDate
    fp_SaveCalViewUserSettings()
    fp_fillCalView()

  End Sub

  ''' <summary>
  ''' Alerts when the employee has other tasks whose StartDate to EndDate span includes pStartDate,
  ''' and does nothing while chk_Conflict is unchecked.
  ''' </summary>
  Private Sub fp_InformAboutConflicts(ByVal pStartDate As String, ByVal pEmployeeID As String, ByVal pLineID As String)

    Dim li_Count As Integer
    Dim ls_SQL As String
    Dim ls_LineID As String
    Dim ls_Message As String

    If Not chk_Conflict.Checked Then
      Exit Sub
    End If

    If pStartDate Is DBNull.Value Then
      Exit Sub
    End If

    If pEmployeeID Is DBNull.Value Then
      Exit Sub
    End If

    ls_LineID = pLineID

    ls_SQL = "SELECT COUNT(*) FROM EmployeeProjectData WHERE "
    ls_SQL = ls_SQL & "(EmployeeID = '" & Replace(pEmployeeID, "'", "''") & "') "

    If Session("gs_DataProvider") = "SQL" Then
      ls_SQL = ls_SQL & "AND ((StartDate <= '" & MakeUSDATE(pStartDate, False) & "') and (EndDate >= '" & MakeUSDATE(pStartDate, False) & "'))"
      ' The current line is excluded so a task does not conflict with itself; an empty LineID
      ' checks every line of the employee.
      If ls_LineID <> "" Then
        ls_SQL = ls_SQL & " AND (LineID <> '" & Replace(ls_LineID, "'", "''") & "');"
      End If
    Else
      ls_SQL = ls_SQL & "AND ((StartDate <= #" & MakeUSDATE(pStartDate, False) & "#) and (EndDate >= #" & MakeUSDATE(pStartDate, False) & "#))"
      If ls_LineID <> "" Then
        ' Access compares LineID as a GUID literal, so ls_LineID has to be a GUID string for the
        ' query to parse.
        ls_SQL = ls_SQL & " AND (LineID <> {guid {" & ls_LineID & "}});"
      End If
    End If

    li_Count = gf_ExecuteQueryScalar(ls_SQL, CType(Session("cnGlobal"), OleDbConnection), True)

    If li_Count > 0 Then
      ' A count of 3 gives "There are 3 tasks assigned to ..."; a count of 1 uses the singular
      ' wording.
      If li_Count > 1 Then
        ls_Message = "There are " & li_Count & " tasks assigned "
      Else
        ls_Message = "There is already a task assigned "
      End If
      ls_Message = ls_Message & "to " & pEmployeeID & " that conflicts with the "
      ls_Message = ls_Message & "date of this task."
      Alert.Show(ls_Message, "alert")
    End If

  End Sub

  ''' <summary>
  ''' Reads WEEK_WEEKBEGINDAY, defaulting to DayNames(0), which is Sunday, and stores its number in
  ''' Session FirstDayOfWeek. It then sets fs_FirstDay to the matching weekday number, with Sunday
  ''' as 1.
  ''' </summary>
  Private Sub fp_GetDefaults()

    Dim caseVar As String
    Dim DayNames() As String

    'Set Defaults to US
    fs_FirstDay = "2"

    'Setup extended defaults for week start.
    Session("FirstDayOfWeek") = gf_ConvertWeekDayToNumber(gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "WEEK_WEEKBEGINDAY", CultureInfo.CurrentCulture.DateTimeFormat.DayNames(0), False, ""))

    DayNames = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames

    ' An empty session value falls back to DayNames(0).
    If Trim(Session("FirstDayOfWeek")) = "" Then
      fs_FirstDayStr = DayNames(0)
    Else
      ' FirstDayOfWeek holds the weekday number (Sunday = 1), so it is turned back into its day name.
      fs_FirstDayStr = DayNames(CInt(Session("FirstDayOfWeek")) - 1)
    End If

    caseVar = fs_FirstDayStr.ToLower

    ' Maps the day name to weekday numbering with Sunday as 1: Monday gives 2 and Saturday 7,
    ' while Sunday or any unmatched name gives 1. Every branch assigns a value, so the earlier
    ' default is replaced.
    Select Case caseVar
      Case DayNames(1).ToLower : fs_FirstDay = "2"
      Case DayNames(2).ToLower : fs_FirstDay = "3"
      Case DayNames(3).ToLower : fs_FirstDay = "4"
      Case DayNames(4).ToLower : fs_FirstDay = "5"
      Case DayNames(5).ToLower : fs_FirstDay = "6"
      Case DayNames(6).ToLower : fs_FirstDay = "7"
      Case Else : fs_FirstDay = "1"
    End Select

  End Sub

  'This routine returns the first and last days of the period that contains the given date.

  Private Function fp_GetDateFilter(ByVal pDate As DateTime, _
          Optional ByRef fromDate As String = "", _
          Optional ByRef toDate As String = "", _
          Optional ByVal pMakeUSDATE As Boolean = True) As String
    Dim lsFirstDay As String
    Dim lsLastDay As String
    Dim liDaysToSubtract As Short

    ' Starting bounds; both are replaced on every path below.
    lsFirstDay = "01/01/1900"
    lsLastDay = "01/01/2099"


    'Set the first and last day of the period

    lsFirstDay = CStr(pDate)

    ' In monthly mode the start snaps to the first of the month and the end is 11 months later
    ' less one day; for example, 15 March gives 1 March to 31 January of the next year.
    If ddInterval.SelectedValue = "Month" Then
      If CDate(lsFirstDay).Day <> 1 Then
        lsFirstDay = DateAdd(DateInterval.Day, -1 * CDate(lsFirstDay).Day + 1, CDate(lsFirstDay))
      End If
      lsLastDay = DateAdd(DateInterval.Month, 11, CDate(lsFirstDay))
      lsLastDay = DateAdd(DateInterval.Day, -1, CDate(lsLastDay))
      fromDate = lsFirstDay
      toDate = lsLastDay
    Else
      ' In weekly mode the date moves back to the nearest fs_FirstDay on or before it, with
      ' Weekday counting Sunday as 1. For a Monday start and a Wednesday date the shift is -(4 -
      ' 2) = -2. For a Sunday date the shift is +1, which lands on the next Monday, so 7 more days
      ' are taken off.
      If Weekday(CDate(lsFirstDay), vbSunday) <> CInt(fs_FirstDay) Then
        liDaysToSubtract = -1 * (Weekday(CDate(lsFirstDay), vbSunday) - CInt(fs_FirstDay))
        lsFirstDay = DateAdd(DateInterval.Day, liDaysToSubtract, CDate(lsFirstDay))
        If liDaysToSubtract > 0 Then
          lsFirstDay = DateAdd(DateInterval.Day, -7, CDate(lsFirstDay))
        End If
      End If
      ' The week ends six days after its start, counting both ends.
      lsLastDay = DateAdd("d", 6, CDate(lsFirstDay))
      fromDate = lsFirstDay
      fromDate = lsFirstDay
      toDate = lsLastDay

    End If

    If pMakeUSDATE Then
      lsFirstDay = MakeUSDATE(CDate(lsFirstDay), False)
      lsLastDay = MakeUSDATE(CDate(lsLastDay), False)
    End If

  End Function

End Class

End Namespace

Imports System.Data.OleDb
Imports System.Web
Namespace AJAXEngine
Public Class GetDataTables

    Private _Connection As OleDbConnection = Nothing
    Private _CurrentProjectID As String = String.Empty
    Private _CurrentUserLoggedIn As String = String.Empty
    Private _DelimiterCharacter As String = " |. "
    Private _EmployeeManagerSecurity As Boolean = False
    Private _ProjectManagerSecurity As Boolean = False

    Private _Classification As String = ""
    Private _BillRate As Double = 0.0
    Private _CostRate As Double = 0.0
    Private _Memo As String = ""
    Private _EmployeeTitle As String = ""
    Private _EFSAmount As Double = 0.0
    Private _ExpPurchaseTaxRate As Double = 0.0
    Private _Tax1 As Double = 0.0
    Private _Tax2 As Double = 0.0
    Private _Tax3 As Double = 0.0
    Private _MarkUp As Double = 0.0
    Private _Reimbursable As Integer = 0
    Private _Billable As Integer = 0
    Private _IncomeAccountID As String = ""
    Private _ExpenseAccountID As String = ""
    Private _CurrencyID As String = ""
    Private _CurrentMultiplier As String = ""
    Private _CurrencySymbol As String = ""
    Private _FieldNames As String = String.Empty
    Private _FilterList As String = String.Empty
    Private _FiltersONOFF As Boolean = False
    Private _GetAllEmployeeData As Boolean = False
    Private _MaximumRecords As Integer = 1000
    Private _ProjectControl As Boolean = False
    Private _ProjectControlOnEmployeeControl As Boolean = False
    Private _SkipEmployeeControl As Boolean = True
    Private _RestrictToManager As Boolean = True
    Private _Status As BQENUMS.BQWS_Status = BQENUMS.BQWS_Status.Active
    Private _sstartTime As String
    Private _sstopTime As String
    Private _DataBaseType As BQENUMS.BQWS_DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess
    Private _ssql As String = String.Empty
    Private _CurrentEmployeeID As String = String.Empty
    Private _EmpFilter As String = String.Empty
    Public _CallingPage As String = String.Empty
    Public _View_all_proj As String = "True"
    Public _Arguments As String = ""
    Public _TEViewBy As Integer = 0

    Public Sub New(ByVal Connection As OleDbConnection)
        _Connection = Connection
    End Sub

    Public Sub New(ByVal Connection As OleDbConnection, ByVal DataBaseType As BQENUMS.BQWS_DataBaseType)
        _Connection = Connection
        _DataBaseType = DataBaseType
    End Sub

    WriteOnly Property DataBaseType As BQENUMS.BQWS_DataBaseType
        Set(value As BQENUMS.BQWS_DataBaseType)
            _DataBaseType = value
        End Set
    End Property

    Property ProjectControl() As Boolean
        Get
            Return _ProjectControl
        End Get
        Set(ByVal Value As Boolean)
            _ProjectControl = Value
        End Set
    End Property

    Property SkipEmployeeControl() As Boolean
        Get
            Return _SkipEmployeeControl
        End Get
        Set(ByVal Value As Boolean)
            _SkipEmployeeControl = Value
        End Set
    End Property

    Property RestrictToManager() As Boolean
        Get
            Return _RestrictToManager
        End Get
        Set(ByVal Value As Boolean)
            _RestrictToManager = Value
        End Set
    End Property

    Property ProjectControlOnEmployeeControl() As Boolean
        Get
            Return _ProjectControlOnEmployeeControl
        End Get
        Set(ByVal Value As Boolean)
            _ProjectControlOnEmployeeControl = Value
        End Set
    End Property

    WriteOnly Property CurrentEmployeeID As String
        Set(value As String)
            _CurrentEmployeeID = value
        End Set
    End Property

    Property Allow_View_all_proj() As String
        Get
            Return _View_all_proj
        End Get
        Set(ByVal Value As String)
            _View_all_proj = Value
        End Set
    End Property

    WriteOnly Property ProjectFieldNames As String
        Set(value As String)
            _FieldNames = value
        End Set
    End Property

    ReadOnly Property DelimiterCharacter() As String
        Get
            Return _DelimiterCharacter
        End Get
    End Property
    Property FiltersONOFF() As Boolean
        Get
            Return _FiltersONOFF
        End Get
        Set(ByVal value As Boolean)
            _FiltersONOFF = value
        End Set
    End Property

    Property CurrentUserLoggedIn As String
        Get
            Return _CurrentUserLoggedIn
        End Get
        Set(value As String)
            _CurrentUserLoggedIn = value
        End Set
    End Property

    WriteOnly Property CurrentProjectID As String
        Set(value As String)
            _CurrentProjectID = value
        End Set
    End Property

    Property GetAllEmployeeData() As Boolean
        Get
            Return _GetAllEmployeeData
        End Get
        Set(ByVal value As Boolean)
            _GetAllEmployeeData = value
        End Set
    End Property

    WriteOnly Property Connection As OleDbConnection
        Set(value As OleDbConnection)
            _Connection = value
        End Set
    End Property
    Property EmployeeManagerSecurity As Boolean
        Get
            Return _EmployeeManagerSecurity
        End Get
        Set(value As Boolean)
            _EmployeeManagerSecurity = value
        End Set
    End Property
    Property ProjectManagerSecurity As Boolean
        Get
            Return _ProjectManagerSecurity
        End Get
        Set(value As Boolean)
            _ProjectManagerSecurity = value
        End Set
    End Property

    Property MaximumRecords() As Integer
        Get
            Return _MaximumRecords
        End Get
        Set(ByVal Value As Integer)
            _MaximumRecords = Value
        End Set
    End Property
    WriteOnly Property EmpFilter As String
        Set(value As String)
            _EmpFilter = value
        End Set
    End Property

    Property CallingPage() As BQENUMS.BQWS_CallingPage
        Get
            Return _CallingPage
        End Get
        Set(ByVal Value As BQENUMS.BQWS_CallingPage)
            _CallingPage = Value
        End Set
    End Property

    Property EmployeeTitle() As String
        Get
            Return _EmployeeTitle
        End Get
        Set(ByVal Value As String)
            _EmployeeTitle = Value
        End Set
    End Property
    Property Classification() As String
        Get
            Return _Classification
        End Get
        Set(ByVal Value As String)
            _Classification = Value
        End Set
    End Property
    Property BillRate() As Double
        Get
            Return _BillRate
        End Get
        Set(ByVal Value As Double)
            _BillRate = Value
        End Set
    End Property
    Property CostRate() As Double
        Get
            Return _CostRate
        End Get
        Set(ByVal Value As Double)
            _CostRate = Value
        End Set
    End Property
    Property EFSAmount() As Double
        Get
            Return _EFSAmount
        End Get
        Set(ByVal Value As Double)
            _EFSAmount = Value
        End Set
    End Property
    Property Memo() As String
        Get
            Return _Memo
        End Get
        Set(ByVal Value As String)
            _Memo = Value
        End Set
    End Property
    Property ExpPurchaseTaxRate() As Double
        Get
            Return _ExpPurchaseTaxRate
        End Get
        Set(ByVal Value As Double)
            _ExpPurchaseTaxRate = Value
        End Set
    End Property
    Property Tax1() As Double
        Get
            Return _Tax1
        End Get
        Set(ByVal Value As Double)
            _Tax1 = Value
        End Set
    End Property
    Property Tax2() As Double
        Get
            Return _Tax2
        End Get
        Set(ByVal Value As Double)
            _Tax2 = Value
        End Set
    End Property
    Property Tax3() As Double
        Get
            Return _Tax3
        End Get
        Set(ByVal Value As Double)
            _Tax3 = Value
        End Set
    End Property
    Property MarkUp() As Double
        Get
            Return _MarkUp
        End Get
        Set(ByVal Value As Double)
            _MarkUp = Value
        End Set
    End Property
    Property Reimbursable() As Integer
        Get
            Return _Reimbursable
        End Get
        Set(ByVal Value As Integer)
            _Reimbursable = Value
        End Set
    End Property
    Property Billable() As Integer
        Get
            Return _Billable
        End Get
        Set(ByVal Value As Integer)
            _Billable = Value
        End Set
    End Property
    Property IncomeAccountID() As String
        Get
            Return _IncomeAccountID
        End Get
        Set(ByVal Value As String)
            _IncomeAccountID = Value
        End Set
    End Property
    Property ExpenseAccountID() As String
        Get
            Return _ExpenseAccountID
        End Get
        Set(ByVal Value As String)
            _ExpenseAccountID = Value
        End Set
    End Property
    Property CurrencyID() As String
        Get
            Return _CurrencyID
        End Get
        Set(ByVal Value As String)
            _CurrencyID = Value
        End Set
    End Property
    Property CurrentMultiplier() As String
        Get
            Return _CurrentMultiplier
        End Get
        Set(ByVal Value As String)
            _CurrentMultiplier = Value
        End Set
    End Property
    Property CurrencySymbol() As String
        Get
            Return _CurrencySymbol
        End Get
        Set(ByVal Value As String)
            _CurrencySymbol = Value
        End Set
    End Property

    Property StartTime() As String
        Get
            Return _sstartTime
        End Get
        Set(ByVal Value As String)
            _sstartTime = Value
        End Set
    End Property

    Property StopTime() As String
        Get
            Return _sstopTime
        End Get
        Set(ByVal Value As String)
            _sstopTime = Value
        End Set
    End Property

    'Doubles single quotes so a value can be placed inside a quoted SQL literal
    Private Function SqlValue(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    Private Function GetEmpVenData(ByVal str_TableName As String,
                                   Optional pCallingPage As BQENUMS.BQWS_CallingPage = BQENUMS.BQWS_CallingPage.None) As DataTable

        Dim s_CommandText As String = String.Empty
        Dim s_ProjectControlCount As String = String.Empty
        Dim s_CurrentProjectBudgetID As String = String.Empty
        Dim b_Use_EmpfromBudgetOnly As Boolean

        If _CurrentProjectID <> String.Empty Then
            s_CurrentProjectBudgetID = gf_ExecuteQueryScalar("SELECT BudgetID FROM Project WHERE ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
            If s_CurrentProjectBudgetID.Length <> 0 Then
                b_Use_EmpfromBudgetOnly = CBool(gf_ExecuteQueryScalar("SELECT Use_EmpfromBudgetOnly FROM Project WHERE ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection))
            End If
        End If

        If str_TableName = "E" Then
            If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                _ssql = "SELECT EmployeeID + ' |. ' + iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) as ID FROM Employee WHERE ((Status = 'Active' AND IsSub <> -1)) "
            ElseIf _DataBaseType = BQENUMS.BQWS_DataBaseType.SQL Then
                _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') as ID FROM Employee WHERE ((Status = 'Active' AND IsSub <> -1)) "
            End If

        ElseIf str_TableName = "V" Then
            If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                _ssql = "SELECT EmployeeID + ' |. ' + iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) as ID FROM Employee WHERE ((Status = 'Active' AND IsSub = -1)) "
            ElseIf _DataBaseType = BQENUMS.BQWS_DataBaseType.SQL Then
                _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') as ID FROM Employee WHERE ((Status = 'Active' AND IsSub = -1)) "
            End If

        ElseIf str_TableName = "EV" Then
            If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                _ssql = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + IIf(Employee.IsSub=-1,'VEN','EMP') as ID " _
                    & "FROM Employee " _
                    & "WHERE ((Status = 'Active'))"
            ElseIf _DataBaseType = BQENUMS.BQWS_DataBaseType.SQL Then
                _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' + (CASE WHEN Employee.IsSub='-1' then 'VEN' ELSE 'EMP' END) as ID " _
                    & "FROM Employee " _
                    & "WHERE ((Status = 'Active'))"
            End If

        ElseIf str_TableName = "EG" Then
            If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                If _Status = BQENUMS.BQWS_Status.Active Then
                    _ssql = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + 'EMP' as ID " _
                    & "FROM Employee " _
                    & " WHERE (((Employee.Status)='Active' Or (Employee.Status) Is Null)) and Employee.IsSub = 0 "
                Else
                    _ssql = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + 'EMP' as ID " _
                    & "FROM Employee " _
                    & "WHERE (((Employee.Status)<>'Active' And (Employee.Status) Is NOT Null)) and Employee.IsSub = 0 "
                End If
            ElseIf _DataBaseType = BQENUMS.BQWS_DataBaseType.SQL Then
                If _Status = BQENUMS.BQWS_Status.Active Then
                    _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' + 'EMP'  as ID " _
                      & "FROM Employee " _
                      & "WHERE (((Employee.Status)='Active' Or (Employee.Status) Is Null)) AND Employee.IsSub = 0 "
                Else
                    _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' +'EMP'  as ID " _
                        & "FROM Employee " _
                        & "WHERE (((Employee.Status)<>'Active' And (Employee.Status) Is NOT Null)) AND Employee.IsSub = 0 "
                End If
            End If

            _ssql += " UNION ALL "
            _ssql += " SELECT EGID + ' |. ' + 'Group' as ID "
            _ssql += " FROM EmployeeGroup " _
                & "WHERE  IsInActive=0 AND IsVendorGroup=0 "

        ElseIf str_TableName = "EVG" Then
            If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                If _Status = BQENUMS.BQWS_Status.Active Then
                    _ssql = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + 'EMP' as ID " _
                    & "FROM Employee " _
                    & " WHERE (((Employee.Status)='Active' OR (Employee.Status) Is Null)) "
                Else
                    _ssql = "SELECT EmployeeID + ' |. ' +iif(isnull(EmpFName),'',EmpFName) + ' ' + iif(isnull(EmpLName),'',EmpLName) + ' |. ' + 'EMP' as ID " _
                    & "FROM Employee " _
                    & "WHERE (((Employee.Status)<>'Active' AND (Employee.Status) Is NOT Null)) "
                End If
            ElseIf _DataBaseType = BQENUMS.BQWS_DataBaseType.SQL Then
                If _Status = BQENUMS.BQWS_Status.Active Then
                    _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' + 'EMP'  as ID " _
                      & "FROM Employee " _
                      & "WHERE (((Employee.Status)='Active' OR (Employee.Status) Is Null)) "
                Else
                    _ssql = "SELECT EmployeeID + ' |. ' + isnull(EmpFName,'') + ' ' + isnull(EmpLName,'') + ' |. ' +'EMP'  as ID " _
                        & "FROM Employee " _
                        & "WHERE (((Employee.Status)<>'Active' AND (Employee.Status) Is NOT Null)) "
                End If
            End If

            _ssql += " UNION ALL "
            _ssql += " SELECT EGID + ' |. ' + 'Group' as ID "
            _ssql += " FROM EmployeeGroup " _
                & "WHERE  IsInActive=0 "

        End If

        If _EmpFilter <> "" Then
            _EmpFilter = _EmpFilter.Replace("ExpenseLog.", "")
            _EmpFilter = _EmpFilter.Replace("TimeEntry.", "")
            _ssql += _EmpFilter
        End If
        'Handle Manager Security
        If Not _GetAllEmployeeData Then
            If _EmployeeManagerSecurity Then
                If str_TableName = "E" Then
                    _ssql = _ssql + " AND Employee.EmployeeID='" + SqlValue(_CurrentUserLoggedIn) + "' OR (((Employee.EmployeeID) IN (SELECT EmployeeID FROM Employee WHERE Employee.EmpManager='" + SqlValue(_CurrentUserLoggedIn) + "' AND (Status = 'Active' AND IsSub <> -1)))) "
                ElseIf str_TableName = "V" Then
                    _ssql = _ssql + " AND Employee.EmployeeID='" + SqlValue(_CurrentUserLoggedIn) + "' OR (((Employee.EmployeeID) IN (SELECT EmployeeID FROM Employee WHERE Employee.EmpManager='" + SqlValue(_CurrentUserLoggedIn) + "' AND (Status = 'Active' AND IsSub = -1)))) "
                ElseIf str_TableName = "EV" Then
                    _ssql = _ssql + " AND Employee.EmployeeID='" + SqlValue(_CurrentUserLoggedIn) + "' OR (((Employee.EmployeeID) IN (SELECT EmployeeID FROM Employee WHERE Employee.EmpManager='" + SqlValue(_CurrentUserLoggedIn) + "' AND (Status = 'Active')))) "
                End If
            End If
        Else
            'Get all employees.
            'Check to see if project control is being used.
            If Not _CurrentProjectID = String.Empty And _ProjectControl Then
                s_ProjectControlCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 1 AND ProjectID ='" + SqlValue(_CurrentProjectID) + "'", _Connection)
            Else
                s_ProjectControlCount = 0
            End If
            'if project control is being used.
            If s_ProjectControlCount <> "0" Then
                'Project control is being used. Jump out and just add-in the Employee control code
                _ssql = _ssql + " AND EmployeeID IN("
                _ssql = _ssql + " SELECT ControlID FROM ProjectControl WHERE ControlType= 1 AND ProjectID='" + SqlValue(_CurrentProjectID) + "'"
                _ssql = _ssql + ") "
            Else
                If s_CurrentProjectBudgetID.Length <> 0 Then

                    If b_Use_EmpfromBudgetOnly Then
                        If pCallingPage = BQENUMS.BQWS_CallingPage.TimeCardPage Then
                            s_Commandtext = " AND ((EmployeeID IN(SELECT DISTINCT EmployeeID FROM BudgetActivity WHERE BudgetID = '" + SqlValue(s_CurrentProjectBudgetID) + "')) OR (EmployeeID IN(SELECT EmployeeGroupDetail.EmployeeID FROM BudgetActivity INNER JOIN EmployeeGroupDetail ON BudgetActivity.EGID = EmployeeGroupDetail.EGID WHERE BudgetActivity.BudgetID = '" + SqlValue(s_CurrentProjectBudgetID) + "'))) "
                        Else
                            s_Commandtext = " AND ((EmployeeID IN(SELECT DISTINCT EmployeeID FROM BudgetExpense WHERE BudgetID = '" + SqlValue(s_CurrentProjectBudgetID) + "')) OR (EmployeeID IN(SELECT EmployeeGroupDetail.EmployeeID FROM BudgetExpense INNER JOIN EmployeeGroupDetail ON BudgetExpense.EGID = EmployeeGroupDetail.EGID WHERE BudgetExpense.BudgetID = '" + SqlValue(s_CurrentProjectBudgetID) + "'))) "
                        End If
                        _ssql = _ssql + s_Commandtext
                    End If

                End If
                'Handle Employee Filter
                'Applies only when no project control is in place
                If (s_ProjectControlCount = "0") And _FiltersONOFF Then
                    'Employee Filter is on. Get employee filters.
                    _FilterList = gf_GetSettings(_Connection, "EMP_FILTERS", "", True, _CurrentUserLoggedIn)
                    If _FilterList.Length <> 0 Then
                        _ssql = _ssql + " AND (EmployeeID IN(" + _FilterList + ")) "
                    End If
                End If
            End If
        End If


        If str_TableName = "EV" Then ' // For Employees & Vendors
            If _TEViewBy = 1 Then
                If _CurrentUserLoggedIn.ToUpper <> "SUPERVISOR" Then
                    If ProjectManagerSecurity Then
                        If Not _CurrentProjectID = "" Then
                            Dim s_ProjMgrEmpId As String = gf_ExecuteQueryScalar("SELECT Project.EmployeeID FROM Project WHERE Project.ProjectID='" & SqlValue(_CurrentProjectID.Trim) & "'", CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection))
                            If s_ProjMgrEmpId <> _CurrentUserLoggedIn Then
                                _ssql = _ssql + " AND (EmployeeID='" + SqlValue(_CurrentUserLoggedIn.Trim) + "')"
                            End If
                        End If
                    End If
                End If
            End If
        End If

        If _ssql <> "" Then
            If str_TableName = "EG" Or str_TableName = "EVG" Then
                _ssql = _ssql + " ORDER BY ID ASC; "
            Else
                _ssql = _ssql + " ORDER BY Employee.EmployeeID ASC;"
            End If
        End If
        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
    End Function

    Public Function GenerateQueryForProject() As String

        Dim strSQLStr As String = String.Empty
        If Allow_View_all_proj = "True" Then
            strSQLStr = "SELECT " + _FieldNames + " AS ID FROM PROJECT  "
            If Not _SkipEmployeeControl Then
                strSQLStr = strSQLStr + "INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" + SqlValue(_CurrentUserLoggedIn) + "') EC "
                strSQLStr = strSQLStr + "ON Project.ProjectID = EC.ControlID "
            End If
            If _Status = BQENUMS.BQWS_Status.Active Then
                strSQLStr = strSQLStr + " WHERE (ProjectStatus = 'Active')"
            ElseIf _Status = BQENUMS.BQWS_Status.InActive Then
                strSQLStr = strSQLStr + " WHERE (ProjectStatus = 'InActive') AND ((PreventTEEL <> -1) OR (PreventEL <> -1))"
            ElseIf _Status = BQENUMS.BQWS_Status.All Then
                strSQLStr = strSQLStr + " WHERE ((PreventTEEL <> -1) OR (PreventEL <> -1))"
            End If
            Return strSQLStr
        Else
            strSQLStr = "SELECT " + _FieldNames + " AS ID FROM PROJECT WHERE "
            If _Status = BQENUMS.BQWS_Status.Active Then
                strSQLStr = strSQLStr + " (ProjectStatus = 'Active')  AND ((PreventTEEL <> -1) OR (PreventEL <> -1))"
            ElseIf _Status = BQENUMS.BQWS_Status.InActive Then
                strSQLStr = strSQLStr + " (ProjectStatus = 'InActive')  AND ((PreventTEEL <> -1) OR (PreventEL <> -1))"
            ElseIf _Status = BQENUMS.BQWS_Status.All Then
                strSQLStr = strSQLStr + " ((PreventTEEL <> -1) OR (PreventEL <> -1))"
            End If


            strSQLStr = strSQLStr + " AND ( EmployeeID ='" + SqlValue(_CurrentUserLoggedIn) + "')"
            Return strSQLStr
        End If

    End Function

    Private Function GetProjects(Optional ByVal pCallingPage As BQENUMS.BQWS_CallingPage = BQENUMS.BQWS_CallingPage.None) As DataTable
        _ssql = GenerateQueryForProject()

        'Make sure that the user does not have a control in place. 
        If _SkipEmployeeControl Then
            'TimeEntry projects has Permisisons project managers to edit time entry of associated employees
            'IF Project manager has permission to an employee who viewing the project then display only projects assigned to the project manager
            If _CurrentUserLoggedIn.ToUpper <> "SUPERVISOR" AndAlso ProjectManagerSecurity AndAlso ProjectManagerSecurity AndAlso Not _CurrentEmployeeID = "" AndAlso Not _CurrentEmployeeID = _CurrentUserLoggedIn Then
                If (CallingPage = BQENUMS.BQWS_CallingPage.SimpleTimeCardPage) OrElse (CallingPage = BQENUMS.BQWS_CallingPage.SimpleExpenseLog) Then
                    If _CurrentUserLoggedIn.ToUpper <> "SUPERVISOR" AndAlso ProjectManagerSecurity AndAlso Not _CurrentEmployeeID = "" AndAlso Not _CurrentEmployeeID = _CurrentUserLoggedIn Then
                        _ssql = _ssql + " AND (Project.EmployeeID='" + SqlValue(_CurrentUserLoggedIn) + "') "
                    End If
                Else
                    If (_TEViewBy = 0 Or _TEViewBy = 2) AndAlso (_CurrentUserLoggedIn.ToUpper <> "SUPERVISOR" AndAlso ProjectManagerSecurity AndAlso ProjectManagerSecurity AndAlso Not _CurrentEmployeeID = "" AndAlso Not _CurrentEmployeeID = _CurrentUserLoggedIn) Then
                        _ssql = _ssql + " AND (Project.EmployeeID='" + SqlValue(_CurrentUserLoggedIn) + "') "
                    End If
                End If

            ElseIf _ProjectControl AndAlso Not _CurrentEmployeeID = "" Then
                'IF an Employee  is selected,(irrespective of employee special permissions) display only projects assigned to the employee
                If _Arguments = "ByProjectName" Then
                    _ssql = "SELECT Project.ProjectName + ' |. ' + Project.ProjectID as ID, Project.ProjectID, Project.ProjectName  FROM Project "
                    _ssql = _ssql & " LEFT JOIN ProjectControl ON Project.ProjectID = ProjectControl.ProjectID "
                Else
                    _ssql = "SELECT Project.ProjectID + ' |. ' + Project.ProjectName as ID, Project.ProjectID, Project.ProjectName  FROM Project "
                    _ssql = _ssql & " LEFT JOIN ProjectControl ON Project.ProjectID = ProjectControl.ProjectID "
                End If
                If _Status = BQENUMS.BQWS_Status.Active Then
                    _ssql = _ssql + "WHERE (ProjectStatus = 'Active') "
                ElseIf _Status = BQENUMS.BQWS_Status.All Then
                    _ssql = _ssql + "WHERE (1=1) "
                ElseIf _Status = BQENUMS.BQWS_Status.InActive Then
                    _ssql = _ssql + "WHERE (ProjectStatus = 'InActive')  "
                End If
                _ssql = _ssql + " AND (((ProjectControl.ProjectID) Is Not Null) AND ((ProjectControl.ControlType)=1) AND ((ProjectControl.ControlID)='" + SqlValue(_CurrentEmployeeID) + "')) "

                If _Arguments = "ByProjectName" Then
                    _ssql = _ssql & " UNION SELECT Project.ProjectName + ' |. ' + Project.ProjectID as ID, Project.ProjectID, Project.ProjectName "
                Else
                    _ssql = _ssql & " UNION SELECT Project.ProjectID + ' |. ' + Project.ProjectName as ID, Project.ProjectID, Project.ProjectName  "
                End If
                _ssql = _ssql & " FROM Project LEFT JOIN (SELECT ProjectControl.ProjectID FROM ProjectControl WHERE ControlType=1) dProjectControl ON Project.ProjectID = dProjectControl.ProjectID "

                If _Status = BQENUMS.BQWS_Status.Active Then
                    _ssql = _ssql + " WHERE (ProjectStatus = 'Active')  "
                ElseIf _Status = BQENUMS.BQWS_Status.All Then
                    _ssql = _ssql + " WHERE (1=1) "
                ElseIf _Status = BQENUMS.BQWS_Status.InActive Then
                    _ssql = _ssql + " WHERE (ProjectStatus = 'InActive') "
                End If
                _ssql = _ssql + "  AND  (((dProjectControl.ProjectID) Is  Null)) "
            End If

            If Not _ProjectControl And _FiltersONOFF Then
                'Project Filter is on and no Control is in place. Get project filters.
                _FilterList = gf_GetSettings(_Connection, "PROJ_FILTERS", "", True, _CurrentUserLoggedIn)
                If _FilterList.EndsWith(",") Then _FilterList = _FilterList.Substring(0, _FilterList.Length - 1)
                If _FilterList.Length <> 0 Then
                    _ssql = _ssql + "AND (Project.ProjectID IN(" + _FilterList + ")) "
                End If
            ElseIf _FiltersONOFF Then
                'Project Filter is on. Get project filters.
                _FilterList = gf_GetSettings(_Connection, "PROJ_FILTERS", "", True, _CurrentUserLoggedIn)
                If _FilterList.EndsWith(",") Then _FilterList = _FilterList.Substring(0, _FilterList.Length - 1)

                If _FilterList.Length <> 0 Then
                    _ssql = _ssql + " AND (Project.ProjectID IN(" + _FilterList + ")) "
                End If
            End If
        Else
            If _FiltersONOFF Then
                'Project Filter is on. Get project filters.
                _FilterList = gf_GetSettings(_Connection, "PROJ_FILTERS", "", True, _CurrentUserLoggedIn)
                If _FilterList.EndsWith(",") Then _FilterList = _FilterList.Substring(0, _FilterList.Length - 1)

                If _FilterList.Length <> 0 Then
                    _ssql = _ssql + " AND (Project.ProjectID IN(" + _FilterList + ")) "
                End If
            End If
        End If

        If _ssql <> "" Then
            _ssql = _ssql + " ORDER BY Project.ProjectID ASC "
        End If

        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
    End Function
    Private Function GetExpenses(Optional ByVal pCallingPage As BQENUMS.BQWS_CallingPage = BQENUMS.BQWS_CallingPage.None) As DataTable
        Dim s_CurrentProjectBudgetID As String = String.Empty
        Dim s_ControlCount As String
        Dim b_Use_ECfromBudgetOnly As Boolean
        Dim s_CommandText As String
        Dim lodtb_Expenses As DataTable = Nothing
        s_CommandText = String.Empty
        s_ControlCount = "0"
        Try

            ' Use_ECfromBudgetOnly() If ExpenseControl From Budget Only Condition is True then to List all the EXpenses associated with Budget wHich are available in ProjectControl, other wise List all the ExpenseControl Associated with Project.
            'writing the query for DataBaseTypes

            'if Project Filter From Budget Only condition is false and also expense filter on then get the list of Expense and all the EXpenseControl associated with project.

            If Not _SkipEmployeeControl Then
                If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                    If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT  [Expense].[ExpID]& ' |. ' & [Expense].[ExpDescription] & ' |. ' &  (IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' + (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID FROM Expense where IsInActive<>-1 AND ExpID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 3 AND EmployeeID='" + SqlValue(_CurrentProjectID) + "')"
                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) & ' |. ' & 'Expenses' & ' |. ' & 'IsGroup' AS ID FROM ExpenseGroupDetail"
                        _ssql = _ssql & " INNER JOIN  EmployeeControl ON ExpenseGroupDetail.ExpID = EmployeeControl.ControlID "
                        _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" + SqlValue(_CurrentProjectID) + "') AND ((EmployeeControl.ControlType)=3)) "
                    Else
                        If ProjectControl = True And ProjectControlOnEmployeeControl = True Then
                            s_ControlCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 3 AND ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
                            If s_ControlCount <> "0" Then
                                _ssql = "SELECT [Expense].[ExpID] & ' |. ' & [Expense].[ExpDescription]& ' |. ' & (IIf([EmployeeControl].[Billable]=-1,'B','NB')) & ' |. '& [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' & (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID"
                                _ssql = _ssql & " FROM (Expense "
                                _ssql = _ssql & " INNER JOIN EmployeeControl ON EmployeeControl.ControlID = Expense.ExpID)"
                                _ssql = _ssql & " INNER JOIN ProjectControl ON Expense.ExpID = ProjectControl.ControlID "
                                _ssql = _ssql & " WHERE EmployeeControl.ControlType=3 AND EmployeeControl.EmployeeID='" & SqlValue(_CurrentUserLoggedIn) & "'"
                                _ssql = _ssql & " AND (isInActive = 0 OR isInActive IS NULL)"
                                _ssql = _ssql & " AND (ProjectControl.Controltype=3 AND ProjectControl.ProjectID='" + SqlValue(_CurrentProjectID.Trim) + "') "
                            Else
                                _ssql = "SELECT [Expense].[ExpID] & ' |. ' & [Expense].[ExpDescription]& ' |. ' & (IIf([EmployeeControl].[Billable]=-1,'B','NB')) & ' |. '& [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' & (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID"
                                _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                                _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null) "
                            End If
                        Else
                            _ssql = "SELECT [Expense].[ExpID] & ' |. ' & [Expense].[ExpDescription]& ' |. ' & (IIf([EmployeeControl].[Billable]=-1,'B','NB')) & ' |. '& [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' & (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID"
                            _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                            _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null) "
                        End If
                    End If
                ElseIf _DataBaseType = BQENUMS.BQWS_DataBaseType.SQL Then
                    If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense where IsInActive<>-1 AND ExpID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 3 AND EmployeeID='" + SqlValue(_CurrentProjectID) + "')"
                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID FROM ExpenseGroupDetail"
                        _ssql = _ssql & " INNER JOIN  EmployeeControl ON ExpenseGroupDetail.ExpID = EmployeeControl.ControlID "
                        _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" + SqlValue(_CurrentProjectID) + "') AND ((EmployeeControl.ControlType)=3)) "
                    Else
                        If ProjectControl = True And ProjectControlOnEmployeeControl = True Then
                            s_ControlCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 3 AND ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
                            If s_ControlCount <> "0" Then
                                _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + CAST(ExpCost as varchar) + ' |. ' + CAST(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID "
                                _ssql = _ssql & " FROM (Expense "
                                _ssql = _ssql & " INNER JOIN EmployeeControl ON EmployeeControl.ControlID = Expense.ExpID)"
                                _ssql = _ssql & " INNER JOIN ProjectControl ON Expense.ExpID = ProjectControl.ControlID "
                                _ssql = _ssql & " WHERE EmployeeControl.ControlType=3 AND EmployeeControl.EmployeeID='" & SqlValue(_CurrentUserLoggedIn) & "'"
                                _ssql = _ssql & " AND (isInActive = 0 OR isInActive IS NULL)"
                                _ssql = _ssql & " AND (ProjectControl.Controltype=3 AND ProjectControl.ProjectID='" + SqlValue(_CurrentProjectID.Trim) + "') "
                            Else
                                _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + CAST(ExpCost as varchar) + ' |. ' + CAST(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID "
                                _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                                _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null) "
                            End If
                        Else
                            _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + CAST(ExpCost as varchar) + ' |. ' + CAST(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID "
                            _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                            _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null) "
                        End If
                    End If
                End If
            Else    'Project Control
                'For code clarity and context set boolean
                If Not _CurrentProjectID = String.Empty Then
                    s_CurrentProjectBudgetID = gf_ExecuteQueryScalar("SELECT BudgetID FROM Project WHERE ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
                    If s_CurrentProjectBudgetID.Length > 0 Then
                        b_Use_ECfromBudgetOnly = CBool(gf_ExecuteQueryScalar("SELECT Use_ECfromBudgetOnly FROM Project WHERE ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection))
                    End If
                End If

                If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                    'If a project is in use or if ProjectControl is being called then list all the expenses irrespective of Budget
                    'Else if BudgetExpense table is empty or datagrid is displaying all expenses get the following query string
                    If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT [Expense].[ExpID], [Expense].[ExpID]&' |. '&[Expense].[ExpDescription] " _
                                          & "&' |. ' & (IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' & (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID " _
                            & "FROM Expense " _
                            & "WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null )UNION SELECT XGID ,  XGID & ' |. ' & XGName  & ' |. ' & 'IsGroup' AS ID FROM ExpenseGroup WHERE IsInActive<> -1  "
                    Else
                        _ssql = "SELECT [Expense].[ExpID], [Expense].[ExpID]&' |. '&[Expense].[ExpDescription] " _
                                          & "&' |. ' & (IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' & (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID " _
                            & "FROM Expense " _
                            & "WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null) "
                    End If
                ElseIf _DataBaseType = BQENUMS.BQWS_DataBaseType.SQL Then
                    If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT Expense.ExpID,Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID " _
                            & "FROM Expense " _
                            & "WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) UNION SELECT DISTINCT ExpenseGroupDetail.XGID as ExpID,(ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID FROM ExpenseGroupDetail  "
                    Else
                        _ssql = "SELECT Expense.ExpID,Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID " _
                            & "FROM Expense " _
                            & "WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) "
                    End If
                End If
                s_ControlCount = "0"
                If _ProjectControl Then 'this is for ProjectControl 
                    'When ProjectControl is true and the project is not null then check if for the selected project if any Expense is assigned or not.
                    If Not _CurrentProjectID = String.Empty Then
                        s_ControlCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 3 AND ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)

                        If (s_ControlCount <> "0") Then
                            If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                                If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                                    _ssql = "SELECT  [Expense].[ExpID]+' |. '+[Expense].[ExpDescription] " _
                                  & "+' |. ' & (IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' + (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID " _
                                                                  & "FROM Expense " _
                                                                  & "WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null) AND ExpID IN (SELECT ControlID FROM ProjectControl WHERE ControlType= 3 AND ProjectID='" + SqlValue(_CurrentProjectID) + "')"
                                    _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) & ' |. ' & 'Expenses' & ' |. ' & 'IsGroup' AS ID"
                                    _ssql = _ssql & " FROM ExpenseGroupDetail INNER JOIN ProjectControl ON ExpenseGroupDetail.ExpID = ProjectControl.ControlID"
                                    _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" + SqlValue(_CurrentProjectID) + "') AND ((ProjectControl.ControlType)=3)) "
                                Else
                                    _ssql = "SELECT  [Expense].[ExpID]+' |. '+[Expense].[ExpDescription] " _
                                      & "+' |. ' & (IIf([ProjectControl].[Billable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' + (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID "
                                    _ssql = _ssql & " FROM Expense INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Expense].[ExpID]"
                                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=3 And [ProjectControl].[ProjectID]='" + SqlValue(_CurrentProjectID) + "' AND (isInActive=0 OR isInActive Is Null) "
                                End If
                            ElseIf pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                                _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID " _
                                    & "FROM Expense " _
                                    & "WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) AND ExpID IN (SELECT ControlID FROM ProjectControl WHERE ControlType= 3 AND ProjectID='" + SqlValue(_CurrentProjectID) + "')"
                                _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) +  ' |. ' + 'Expenses' +  ' |. ' +  'IsGroup' AS ID"
                                _ssql = _ssql & " FROM ExpenseGroupDetail INNER JOIN ProjectControl ON ExpenseGroupDetail.ExpID = ProjectControl.ControlID"
                                _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" + SqlValue(_CurrentProjectID) + "') AND ((ProjectControl.ControlType)=3)) "
                            Else
                                _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN ProjectControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + CAST(ExpCost as varchar) + ' |. ' + CAST(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID "
                                _ssql = _ssql & " FROM Expense INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Expense].[ExpID]"
                                _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=3 And [ProjectControl].[ProjectID]='" + SqlValue(_CurrentProjectID) + "' AND (isInActive=0 OR isInActive Is Null) "
                            End If
                        End If
                    End If
                End If
            End If

            If s_ControlCount = 0 And Not s_CurrentProjectBudgetID.Length = 0 And b_Use_ECfromBudgetOnly Then
                s_CommandText = "AND ((ExpID IN (SELECT DISTINCT ExpID FROM BudgetExpense WHERE BudgetID = '" + SqlValue(s_CurrentProjectBudgetID) + "')) OR (ExpID IN(SELECT ExpenseGroupDetail.ExpID FROM BudgetExpense INNER JOIN ExpenseGroupDetail ON BudgetExpense.XGID = ExpenseGroupDetail.XGID WHERE BudgetExpense.BudgetID = '" + SqlValue(s_CurrentProjectBudgetID) + "'))) "
                _ssql = _ssql + s_CommandText
            ElseIf s_ControlCount = 0 And _FiltersONOFF Then
                'Handling Expense Filters here
                _FilterList = gf_GetSettings(_Connection, "EXPENSE_FILTERS", "", True, _CurrentUserLoggedIn)
                If _FilterList.Length <> 0 Then
                    _ssql = _ssql + " AND (ExpID IN(" + _FilterList + ")) "
                End If
            End If

            If _ssql <> "" Then
                If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                    _ssql = _ssql + " ORDER BY ID ASC ;"
                Else
                    _ssql = _ssql + " ORDER BY [Expense].[ExpID] ASC ;"
                End If
            End If

            lodtb_Expenses = gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)

        Catch objException As Exception
            gp_ExceptionHandler(objException, False)
        Finally
            If lodtb_Expenses IsNot Nothing Then
                GetExpenses = lodtb_Expenses
            Else
                GetExpenses = Nothing
            End If
        End Try
    End Function
    Private Function GetActivities(Optional ByVal pCallingPage As BQENUMS.BQWS_CallingPage = BQENUMS.BQWS_CallingPage.None) As DataTable
        Dim s_CurrentProjectBudgetID As String = String.Empty
        Dim s_ControlCount As String
        Dim b_Use_ACfromBudgetOnly As Boolean = False
        Dim s_CommandText As String = String.Empty

        s_ControlCount = "0"
        If Not _SkipEmployeeControl Then
            If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                    _ssql = "SELECT ActivityID & ' |. ' & ActivityDescription & ' |. ' & (IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID='" + SqlValue(_CurrentProjectID) + "')"
                    _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID) & ' |. ' & 'Service' & ' |. ' & 'IsGroup' AS ID FROM ActivityGroupDetail"
                    _ssql = _ssql & " INNER JOIN  EmployeeControl ON ActivityGroupDetail.ActivityID = EmployeeControl.ControlID "
                    _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" + SqlValue(_CurrentProjectID) + "') AND ((EmployeeControl.ControlType)=2)) "
                Else
                    If ProjectControl = True And ProjectControlOnEmployeeControl = True Then
                        s_ControlCount = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM ProjectControl WHERE ControlType= 2 AND ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
                        If s_ControlCount <> "0" Then
                            _ssql = "SELECT Activity.ActivityID & ' |. ' & Activity.ActivityDescription & ' |. ' & (IIf(EmployeeControl.Billable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID "
                            _ssql = _ssql & " FROM (Activity INNER JOIN EmployeeControl ON Activity.ActivityID = EmployeeControl.ControlID) "
                            _ssql = _ssql & " INNER JOIN ProjectControl ON Activity.ActivityID = ProjectControl.ControlID "
                            _ssql = _ssql & " WHERE ((EmployeeControl.EmployeeID='" + SqlValue(_CurrentUserLoggedIn) + "') AND (EmployeeControl.ControlType=2)) "
                            _ssql = _ssql & " AND (isInActive = 0 OR isInActive IS NULL) "
                            _ssql = _ssql & " AND (ProjectControl.Controltype=2 AND ProjectControl.ProjectID='" + SqlValue(_CurrentProjectID.Trim) + "') "
                        Else
                            _ssql = "SELECT Activity.ActivityID & ' |. ' & Activity.ActivityDescription & ' |. ' & (IIf(EmployeeControl.Billable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID "
                            _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                            _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null)"
                        End If
                    Else
                        _ssql = "SELECT Activity.ActivityID & ' |. ' & Activity.ActivityDescription & ' |. ' & (IIf(EmployeeControl.Billable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID "
                        _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                        _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null)"
                    End If
                End If
            Else
                If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                    _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) + ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID='" + SqlValue(_CurrentProjectID) + "')"
                    _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID  + ' |. ' + 'Service'  + ' |. ' + 'IsGroup' AS ID FROM ActivityGroupDetail"
                    _ssql = _ssql & " INNER JOIN  EmployeeControl ON ActivityGroupDetail.ActivityID = EmployeeControl.ControlID "
                    _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" + SqlValue(_CurrentProjectID) + "') AND ((EmployeeControl.ControlType)=2)) "
                Else
                    If ProjectControl = True And ProjectControlOnEmployeeControl = True Then
                        s_ControlCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 2 AND ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
                        If s_ControlCount <> "0" Then
                            _ssql = "SELECT Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' +  cast(AC_MinHours as varchar) AS ID "
                            _ssql = _ssql & " FROM (Activity INNER JOIN EmployeeControl ON Activity.ActivityID = EmployeeControl.ControlID) "
                            _ssql = _ssql & " INNER JOIN ProjectControl ON Activity.ActivityID = ProjectControl.ControlID "
                            _ssql = _ssql & " WHERE ((EmployeeControl.EmployeeID='" + SqlValue(_CurrentUserLoggedIn) + "') AND (EmployeeControl.ControlType=2)) "
                            _ssql = _ssql & " AND (isInActive = 0 OR isInActive IS NULL) "
                            _ssql = _ssql & " AND (ProjectControl.Controltype=2 AND ProjectControl.ProjectID='" + SqlValue(_CurrentProjectID.Trim) + "') "
                        Else
                            _ssql = "SELECT Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' +  cast(AC_MinHours as varchar) AS ID "
                            _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                            _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null)"
                        End If
                    Else
                        _ssql = "SELECT Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' +  cast(AC_MinHours as varchar) AS ID "
                        _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                        _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null)"
                    End If
                End If

            End If

        Else
            'For code clarity and context set boolean
            If Not _CurrentProjectID = String.Empty Then
                s_CurrentProjectBudgetID = gf_ExecuteQueryScalar("SELECT BudgetID FROM Project WHERE ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
                If s_CurrentProjectBudgetID.Length > 0 Then
                    b_Use_ACfromBudgetOnly = CBool(gf_ExecuteQueryScalar("SELECT Use_ACfromBudgetOnly FROM Project WHERE ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection))
                End If
            End If
            If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                    _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' & (IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity WHERE IsInActive<>-1 UNION Select AGID ,  AGID & ' |. ' & AGDesc & ' |. ' & 'IsGroup' AS ID FROM ActivityGroup WHERE IsInActive<>-1"
                Else
                    _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' & (IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity  WHERE IsInActive<>-1"
                End If
            Else
                If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                    _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) + ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity WHERE IsInActive<>-1 UNION Select AGID ,  AGID  + ' |. ' + AGDesc + ' |. ' + 'IsGroup' AS ID FROM ActivityGroup WHERE IsInActive<>-1"
                Else
                    _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) + ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity  WHERE IsInActive<>-1"
                End If
            End If
            s_ControlCount = "0"
            If _ProjectControl Then
                If Not _CurrentProjectID = String.Empty Then
                    s_ControlCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 2 AND ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
                    If s_ControlCount <> "0" Then
                        If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                            If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                                _ssql = "SELECT ActivityID, ActivityID & ' |. ' & ActivityDescription & ' |. ' & (IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity  where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM ProjectControl WHERE ControlType= 2 AND ProjectID='" + SqlValue(_CurrentProjectID) + "')"
                                _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID & ' |. ' & 'Service' & ' |. ' & 'IsGroup' AS ID"
                                _ssql = _ssql & " FROM ActivityGroupDetail INNER JOIN ProjectControl ON ActivityGroupDetail.ActivityID = ProjectControl.ControlID"
                                _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" + SqlValue(_CurrentProjectID) + "') AND ((ProjectControl.ControlType)=2))"
                            Else
                                _ssql = "SELECT [Activity].[ActivityID], [Activity].[ActivityID] &' |. '& [Activity].[ActivityDescription] &' |. ' & (IIf([ProjectControl].[Billable]= -1,'B','NB')) &' |. ' &  AC_MinHours AS ID "
                                _ssql = _ssql & " FROM Activity INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Activity].[ActivityID]"
                                _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=2 And [ProjectControl].[ProjectID]='" + SqlValue(_CurrentProjectID) + "' AND (isInActive=0 OR isInActive Is Null)"
                            End If
                        Else
                            If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                                _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) + ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity  where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM ProjectControl WHERE ControlType= 2 AND ProjectID='" + SqlValue(_CurrentProjectID) + "')"
                                _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID + ' |. ' + 'Service' + ' |. ' + 'IsGroup' AS ID"
                                _ssql = _ssql & " FROM ActivityGroupDetail INNER JOIN ProjectControl ON ActivityGroupDetail.ActivityID = ProjectControl.ControlID"
                                _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" + SqlValue(_CurrentProjectID) + "') AND ((ProjectControl.ControlType)=2))"
                            Else
                                _ssql = "SELECT [Activity].[ActivityID], [Activity].[ActivityID] +' |. '+ [Activity].[ActivityDescription] +' |. ' + (CASE WHEN ProjectControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' +  cast(AC_MinHours as varchar) AS ID "
                                _ssql = _ssql & " FROM Activity INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Activity].[ActivityID]"
                                _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=2 And [ProjectControl].[ProjectID]='" + SqlValue(_CurrentProjectID) + "' AND (isInActive=0 OR isInActive Is Null)"
                            End If
                        End If
                    End If
                End If
            End If
        End If
        If s_ControlCount = "0" And Not s_CurrentProjectBudgetID Is String.Empty And b_Use_ACfromBudgetOnly Then
            s_CommandText = " AND ((ActivityID IN(SELECT DISTINCT ActivityID FROM BudgetActivity WHERE BudgetID = '" + SqlValue(s_CurrentProjectBudgetID) + "')) OR (ActivityID IN(SELECT ActivityGroupDetail.ActivityID FROM BudgetActivity INNER JOIN ActivityGroupDetail ON BudgetActivity.AGID = ActivityGroupDetail.AGID WHERE BudgetActivity.BudgetID = '" + SqlValue(s_CurrentProjectBudgetID) + "')))"
            _ssql = _ssql + s_CommandText
        ElseIf s_ControlCount = "0" And _FiltersONOFF Then
            'Handling Activity Filters here
            _FilterList = gf_GetSettings(_Connection, "ACTIVITY_FILTERS", "", True, _CurrentUserLoggedIn)
            If _FilterList.Length <> 0 Then
                _ssql = _ssql + " AND (ActivityID IN(" + _FilterList + ")) "
            End If
        End If
        If _ssql <> "" Then
            If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                _ssql = _ssql + " ORDER BY ID ASC "
            Else
                _ssql = _ssql + " ORDER BY Activity.ActivityID ASC "
            End If
        End If

        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
    End Function

    Private Function GetIncomeExpenseAccount(Optional ByVal pCallingPage As BQENUMS.BQWS_CallingPage = BQENUMS.BQWS_CallingPage.None) As DataTable

        If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
            _ssql = "SELECT AccountID & ' . ' & AccountName & ' . ' & AccountTypeName  AS ID, AccountID, AccountTypeName As [Account Type] "
        Else
            _ssql = "SELECT AccountID + ' . ' + AccountName + ' . ' + AccountTypeName AS ID, AccountID, AccountTypeName As [Account Type] "
        End If
        _ssql = _ssql + "FROM AccountList "
        _ssql = _ssql + "INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID "
        _ssql = _ssql + " WHERE IsInActive <> -1"
        _ssql = _ssql + " AND AccountID <> '12000'"
        _ssql = _ssql + " ORDER BY AccountID"
        _ssql = _ssql + ";"
        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
    End Function

    Private Function GetItems() As DataTable
        Dim s_ActivityControlCount As String
        Dim s_ExpenseControlCount As String
        'Get Activities
        If Not _SkipEmployeeControl Then
            If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' &  '1' & ' |. ' & AC_BillRate & ' |. ' &  Tax1_Rate &  ' |. ' &  Tax2_Rate &  ' |. ' &  Tax3_Rate  &  ' |. ' & ' |. ' & 'Activity' AS ID "
                _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null)"
            Else
                _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' +  '1' + ' |. ' + CAST(AC_BillRate AS nvarchar) + ' |. ' + CAST(Tax1_Rate AS nvarchar)  +  ' |. ' +  CAST(Tax2_Rate AS nvarchar) +  ' |. ' +  CAST(Tax3_Rate AS nvarchar)  +  ' |. ' + ' |. ' + 'Activity' AS ID "
                _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null)"
            End If
        Else
            s_ActivityControlCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 2 AND ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
            'ASK IF EMPLOYEE CONTROL IS BEING USED If a project control is in place
            If Not _CurrentProjectID = "" And _ProjectControl And Not s_ActivityControlCount = "0" Then
                'Project control is IN place
                If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                    _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' &  '1' & ' |. ' & AC_BillRate & ' |. ' &  Tax1_Rate &  ' |. ' &  Tax2_Rate &  ' |. ' &  Tax3_Rate  &  ' |. ' & ' |. ' & 'Activity' AS ID "
                    _ssql = _ssql & " FROM Activity INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Activity].[ActivityID]"
                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=2 And [ProjectControl].[ProjectID]='" + SqlValue(_CurrentProjectID) + "' AND (isInActive=0 OR isInActive Is Null)"
                Else
                    _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' +  '1' + ' |. ' + CAST(AC_BillRate AS nvarchar) + ' |. ' + CAST(Tax1_Rate AS nvarchar)  +  ' |. ' +  CAST(Tax2_Rate AS nvarchar) +  ' |. ' +  CAST(Tax3_Rate AS nvarchar)  +  ' |. ' + ' |. ' + 'Activity' AS ID "
                    _ssql = _ssql & " FROM Activity INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Activity].[ActivityID]"
                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=2 And [ProjectControl].[ProjectID]='" + SqlValue(_CurrentProjectID) + "' AND (isInActive=0 OR isInActive Is Null)"
                End If
            Else
                If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                    _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' &  '1' & ' |. ' & AC_BillRate & ' |. ' &  Tax1_Rate &  ' |. ' &  Tax2_Rate &  ' |. ' &  Tax3_Rate  &  ' |. ' & ' |. ' & 'Activity' AS ID "
                    _ssql = _ssql & " FROM Activity WHERE (IsInActive = 0 OR IsInActive IS NULL) "
                Else
                    _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' +  '1' + ' |. ' + CAST(AC_BillRate AS nvarchar) + ' |. ' + CAST(Tax1_Rate AS nvarchar)  +  ' |. ' +  CAST(Tax2_Rate AS nvarchar) +  ' |. ' +  CAST(Tax3_Rate AS nvarchar)  +  ' |. ' + ' |. ' + 'Activity' AS ID "
                    _ssql = _ssql & " FROM Activity WHERE (IsInActive = 0 OR IsInActive IS NULL) "
                End If
                If _FiltersONOFF Then
                    'Handling Activity Filters here
                    _FilterList = gf_GetSettings(_Connection, "ACTIVITY_FILTERS", "", True, _CurrentUserLoggedIn)
                    If _FilterList.Length <> 0 Then
                        _ssql = _ssql + " AND (ActivityID IN(" + _FilterList + ")) "
                    End If
                End If
            End If
        End If
        If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
            _ssql = _ssql + " UNION SELECT AGID,AGID  & ' |. '  & 'Service'  & ' |. '  &  ' |. ' & ' |. ' & ' |. ' & ' |. ' & ' |. ' & ' |. ' & 'ActivityGroup' as ID  "
            _ssql = _ssql + " FROM ActivityGroupDetail "
        Else
            _ssql = _ssql + " UNION SELECT AGID,AGID  + ' |. '  + 'Service' + ' |. '  +  ' |. ' + ' |. ' + ' |. ' + ' |. ' + ' |. ' + ' |. ' + 'ActivityGroup' as ID  "
            _ssql = _ssql + " FROM ActivityGroupDetail "
        End If

        _ssql = _ssql + " UNION "
        'Now Get Expenses
        If Not _SkipEmployeeControl Then
            If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                _ssql = _ssql & "SELECT ExpID,ExpID & ' |. ' & ExpDescription & ' |. ' &  '0' & ' |. ' & ExpCost & ' |. ' &  Tax1_Rate &  ' |. ' &  Tax2_Rate &  ' |. ' &  Tax3_Rate &  ' |. ' &  ExpMarkup  & ' |. ' &  'Expense' AS ID "
                _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null) "
            ElseIf _DataBaseType = BQENUMS.BQWS_DataBaseType.SQL Then
                _ssql = _ssql & "SELECT ExpID,ExpID + ' |. ' + ExpDescription + ' |. ' +  '0' + ' |. ' + CAST(ExpCost AS nvarchar) + ' |. ' +  CAST(Tax1_Rate AS nvarchar)  +  ' |. ' +  CAST(Tax2_Rate AS nvarchar) +  ' |. ' +  CAST(Tax3_Rate AS nvarchar) +  ' |. ' +  CAST(ExpMarkup AS nvarchar)  + ' |. ' +  'Expense' AS ID "
                _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null) "
            End If
        Else
            s_ExpenseControlCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 3 AND ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)

            If Not _CurrentProjectID = "" And _ProjectControl And Not s_ExpenseControlCount = "0" Then
                If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                    _ssql = _ssql & "SELECT ExpID,ExpID & ' |. ' & ExpDescription & ' |. ' &  '0' & ' |. ' & ExpCost & ' |. ' &  Tax1_Rate &  ' |. ' &  Tax2_Rate &  ' |. ' &  Tax3_Rate &  ' |. ' &  ExpMarkup  & ' |. ' &  'Expense' AS ID "
                    _ssql = _ssql & " FROM Expense INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Expense].[ExpID]"
                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=3 And [ProjectControl].[ProjectID]='" + SqlValue(_CurrentProjectID) + "' AND (isInActive=0 OR isInActive Is Null) "
                ElseIf _DataBaseType = BQENUMS.BQWS_DataBaseType.SQL Then
                    _ssql = _ssql & "SELECT ExpID,ExpID + ' |. ' + ExpDescription + ' |. ' +  '0' + ' |. ' + CAST(ExpCost AS nvarchar) + ' |. ' +  CAST(Tax1_Rate AS nvarchar)  +  ' |. ' +  CAST(Tax2_Rate AS nvarchar) +  ' |. ' +  CAST(Tax3_Rate AS nvarchar) +  ' |. ' +  CAST(ExpMarkup AS nvarchar) + ' |. ' +  'Expense' AS ID "
                    _ssql = _ssql & " FROM Expense INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Expense].[ExpID]"
                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=3 And [ProjectControl].[ProjectID]='" + SqlValue(_CurrentProjectID) + "' AND (isInActive=0 OR isInActive Is Null) "
                End If
            Else
                If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                    _ssql = _ssql & "SELECT ExpID,ExpID & ' |. ' & ExpDescription & ' |. ' &  '0' & ' |. ' & ExpCost & ' |. ' &  Tax1_Rate &  ' |. ' &  Tax2_Rate &  ' |. ' &  Tax3_Rate &  ' |. ' &  ExpMarkup  & ' |. ' &  'Expense' AS ID "
                    _ssql = _ssql & " FROM Expense WHERE (IsInActive = 0 OR IsInActive IS NULL) "
                ElseIf _DataBaseType = BQENUMS.BQWS_DataBaseType.SQL Then
                    _ssql = _ssql & "SELECT ExpID,ExpID + ' |. ' + ExpDescription + ' |. ' +  '0' + ' |. ' + CAST(ExpCost AS nvarchar) + ' |. ' +  CAST(Tax1_Rate AS nvarchar)  +  ' |. ' +  CAST(Tax2_Rate AS nvarchar) +  ' |. ' +  CAST(Tax3_Rate AS nvarchar) +  ' |. ' +  CAST(ExpMarkup AS nvarchar) + ' |. ' +  'Expense' AS ID "
                    _ssql = _ssql & " FROM Expense WHERE (IsInActive = 0 OR IsInActive IS NULL) "
                End If
                If _FiltersONOFF Then
                    'Handle Expense Filters
                    _FilterList = gf_GetSettings(_Connection, "EXPENSE_FILTERS", "", True, _CurrentUserLoggedIn)
                    If _FilterList.Length <> 0 Then
                        _ssql = _ssql + " AND (ExpID IN(" + _FilterList + ")) "
                    End If
                End If
            End If
        End If
        If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
            _ssql = _ssql + " UNION SELECT XGID,XGID  & ' |. '  & 'Expense'  & ' |. '  &  ' |. ' & ' |. ' & ' |. ' & ' |. ' & ' |. ' &  ' |. ' & 'ExpenseGroup' as ID  "
            _ssql = _ssql + " FROM ExpenseGroupDetail "
        Else
            _ssql = _ssql + " UNION SELECT XGID,XGID  + ' |. '  + 'Expense'  + ' |. '  +  ' |. ' + ' |. ' + ' |. ' + ' |. ' +  ' |. ' + ' |. ' + 'ExpenseGroup' as ID  "
            _ssql = _ssql + " FROM ExpenseGroupDetail "
        End If

        If _ssql <> "" Then
            _ssql = _ssql + " ORDER BY ID ASC "
        End If

        _ssql = _ssql + ";"

        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)

    End Function

    Private Function GetControlExpenses(Optional ByVal pCallingPage As BQENUMS.BQWS_CallingPage = BQENUMS.BQWS_CallingPage.None) As DataTable
        Dim s_CurrentProjectBudgetID As String = String.Empty
        Dim s_ControlCount As String
        Dim b_Use_ECfromBudgetOnly As Boolean
        Dim s_CommandText As String
        Dim lodtb_Expenses As DataTable = Nothing
        s_CommandText = String.Empty
        s_ControlCount = "0"
        Try
            'When Expense Control is From Budget Only True then to List all the Expenses associated with Budget else List all the expenses.
            If Not _SkipEmployeeControl Then
                If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                    ' For one project one employee control
                    If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT  [Expense].[ExpID]& ' |. ' & [Expense].[ExpDescription] & ' |. ' &  (IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' + (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID FROM Expense where IsInActive<>-1 AND ExpID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 3 AND EmployeeID='" + SqlValue(_CurrentProjectID) + "')"
                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) & ' |. ' & 'Expenses' & ' |. ' & 'IsGroup' AS ID FROM ExpenseGroupDetail"
                        _ssql = _ssql & " INNER JOIN  EmployeeControl ON ExpenseGroupDetail.ExpID = EmployeeControl.ControlID "
                        _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" + SqlValue(_CurrentProjectID) + "') AND ((EmployeeControl.ControlType)=3)) "
                    Else
                        _ssql = "SELECT [Expense].[ExpID] & ' |. ' & [Expense].[ExpDescription]& ' |. ' & (IIf([EmployeeControl].[Billable]=-1,'B','NB')) & ' |. '& [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' & (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID"
                        _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                        _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null) "
                    End If
                ElseIf _DataBaseType = BQENUMS.BQWS_DataBaseType.SQL Then
                    If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense where IsInActive<>-1 AND ExpID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 3 AND EmployeeID='" + SqlValue(_CurrentProjectID) + "')"
                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID FROM ExpenseGroupDetail"
                        _ssql = _ssql & " INNER JOIN  EmployeeControl ON ExpenseGroupDetail.ExpID = EmployeeControl.ControlID "
                        _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" + SqlValue(_CurrentProjectID) + "') AND ((EmployeeControl.ControlType)=3)) "
                    Else
                        _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + CAST(ExpCost as varchar) + ' |. ' + CAST(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID "
                        _ssql = _ssql & " FROM Expense INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Expense].[ExpID]"
                        _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=3 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null) "
                    End If
                End If

            Else    'Project Control
                'For code clarity and context set boolean
                If Not _CurrentProjectID = String.Empty Then
                    s_CurrentProjectBudgetID = gf_ExecuteQueryScalar("SELECT BudgetID FROM Project WHERE ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
                    If s_CurrentProjectBudgetID.Length > 0 Then
                        b_Use_ECfromBudgetOnly = CBool(gf_ExecuteQueryScalar("SELECT Use_ECfromBudgetOnly FROM Project WHERE ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection))
                    End If
                End If

                If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                    'if Any project and Project Control is set and the Search is from within Project Control or Project/Budget then display all the Expense
                    'Else if BudgetExpense table is empty or datagrid is displaying all expenses get the following query string
                    If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT [Expense].[ExpID], [Expense].[ExpID]&' |. '&[Expense].[ExpDescription] " _
                                          & "&' |. ' & (IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' & (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID " _
                            & "FROM Expense " _
                            & "WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null )UNION SELECT XGID ,  XGID & ' |. ' & XGName AS ID FROM ExpenseGroup WHERE IsInActive<> -1  "
                    Else
                        _ssql = "SELECT [Expense].[ExpID], [Expense].[ExpID]&' |. '&[Expense].[ExpDescription] " _
                                          & "&' |. ' & (IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' & (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID " _
                            & "FROM Expense " _
                            & "WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null) "
                    End If
                ElseIf _DataBaseType = BQENUMS.BQWS_DataBaseType.SQL Then
                    If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT Expense.ExpID,Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID " _
                            & "FROM Expense " _
                            & "WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) UNION SELECT DISTINCT ExpenseGroupDetail.XGID as ExpID,(ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID FROM ExpenseGroupDetail  "
                    Else
                        _ssql = "SELECT Expense.ExpID,Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID " _
                            & "FROM Expense " _
                            & "WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) "
                    End If
                End If


                s_ControlCount = "0"
                If _ProjectControl Then
                    ''If _CurrentProjectID is not null Then check for controls
                    If Not _CurrentProjectID = String.Empty Then
                        If System.Web.HttpContext.Current.Session.Item("Viewby") = System.Web.HttpContext.Current.Session.Item("gs_Project_CusLabels_0") Then
                            s_ControlCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 3 AND ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
                        ElseIf System.Web.HttpContext.Current.Session.Item("Viewby") = System.Web.HttpContext.Current.Session.Item("gs_Employee_CusLabels_0") Then
                            s_ControlCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM EmployeeControl WHERE ControlType= 3 AND EmployeeID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
                        End If

                        If (s_ControlCount <> "0") Then
                            If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                                If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                                    If System.Web.HttpContext.Current.Session.Item("Viewby") = System.Web.HttpContext.Current.Session.Item("gs_Project_CusLabels_0") Then
                                        _ssql = "SELECT  [Expense].[ExpID]+' |. '+[Expense].[ExpDescription] " _
                                      & "+' |. ' & (IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' + (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID " _
                                                                      & "FROM Expense " _
                                                                      & "WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null) AND ExpID IN (SELECT ControlID FROM ProjectControl WHERE ControlType= 3 AND ProjectID='" + SqlValue(_CurrentProjectID) + "')"
                                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) & ' |. ' & 'Expenses' & ' |. ' & 'IsGroup' AS ID"
                                        _ssql = _ssql & " FROM ExpenseGroupDetail INNER JOIN ProjectControl ON ExpenseGroupDetail.ExpID = ProjectControl.ControlID"
                                        _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" + SqlValue(_CurrentProjectID) + "') AND ((ProjectControl.ControlType)=3)) "
                                    ElseIf System.Web.HttpContext.Current.Session.Item("Viewby") = System.Web.HttpContext.Current.Session.Item("gs_Employee_CusLabels_0") Then
                                        _ssql = "SELECT  [Expense].[ExpID]+' |. '+[Expense].[ExpDescription] " _
                                      & "+' |. ' & (IIf([Expense].[ExpBillable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' + (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID " _
                                                                      & "FROM Expense " _
                                                                      & "WHERE ([Expense].[IsInActive] = 0 Or [Expense].[IsInActive] Is Null) AND ExpID IN (SELECT ControlID FROM employeeControl WHERE ControlType= 3 AND employeeID='" + SqlValue(_CurrentProjectID) + "')"
                                        _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) & ' |. ' & 'Expenses' & ' |. ' & 'IsGroup' AS ID"
                                        _ssql = _ssql & " FROM ExpenseGroupDetail INNER JOIN employeeControl ON ExpenseGroupDetail.ExpID = employeeControl.ControlID"
                                        _ssql = _ssql & " WHERE (((employeeControl.employeeID)='" + SqlValue(_CurrentProjectID) + "') AND ((employeeControl.ControlType)=3)) "
                                    End If
                                Else
                                    _ssql = "SELECT  [Expense].[ExpID]+' |. '+[Expense].[ExpDescription] " _
                                      & "+' |. ' & (IIf([ProjectControl].[Billable]=-1,'B','NB')) & ' |. ' & [ExpCost] & ' |. ' &  [ExpMarkUp] & ' |. ' + (IIf([Expense].[Reimbursable]=-1,'R','NR')) AS ID "
                                    _ssql = _ssql & " FROM Expense INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Expense].[ExpID]"
                                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=3 And [ProjectControl].[ProjectID]='" + SqlValue(_CurrentProjectID) + "' AND (isInActive=0 OR isInActive Is Null) "
                                End If
                            ElseIf pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                                If System.Web.HttpContext.Current.Session.Item("Viewby") = System.Web.HttpContext.Current.Session.Item("gs_Project_CusLabels_0") Then
                                    _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID " _
                                        & "FROM Expense " _
                                        & "WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) AND ExpID IN (SELECT ControlID FROM ProjectControl WHERE ControlType= 3 AND ProjectID='" + SqlValue(_CurrentProjectID) + "')"
                                    _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID"
                                    _ssql = _ssql & " FROM ExpenseGroupDetail INNER JOIN ProjectControl ON ExpenseGroupDetail.ExpID = ProjectControl.ControlID"
                                    _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" + SqlValue(_CurrentProjectID) + "') AND ((ProjectControl.ControlType)=3)) "
                                ElseIf System.Web.HttpContext.Current.Session.Item("Viewby") = System.Web.HttpContext.Current.Session.Item("gs_Employee_CusLabels_0") Then
                                    _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID " _
                                        & "FROM Expense " _
                                        & "WHERE (Expense.IsInActive = 0 OR Expense.IsInActive IS NULL) AND ExpID IN (SELECT ControlID FROM EmployeeControl WHERE ControlType= 3 AND  EmployeeID='" + SqlValue(_CurrentProjectID) + "')"
                                    _ssql = _ssql & "UNION SELECT DISTINCT (ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID"
                                    _ssql = _ssql & " FROM ExpenseGroupDetail INNER JOIN  EmployeeControl ON ExpenseGroupDetail.ExpID =  EmployeeControl.ControlID"
                                    _ssql = _ssql & " WHERE ((( EmployeeControl.EmployeeID)='" + SqlValue(_CurrentProjectID) + "') AND ((EmployeeControl.ControlType)=3)) "
                                End If

                            Else
                                _ssql = "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN ProjectControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + CAST(ExpCost as varchar) + ' |. ' + CAST(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID "
                                _ssql = _ssql & " FROM Expense INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Expense].[ExpID]"
                                _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=3 And [ProjectControl].[ProjectID]='" + SqlValue(_CurrentProjectID) + "' AND (isInActive=0 OR isInActive Is Null) "
                            End If
                        End If
                    End If
                End If
            End If

            If s_ControlCount = 0 And Not s_CurrentProjectBudgetID.Length = 0 And b_Use_ECfromBudgetOnly Then

                s_CommandText = "AND ((ExpID IN (SELECT DISTINCT ExpID FROM BudgetExpense WHERE BudgetID = '" + SqlValue(s_CurrentProjectBudgetID) + "')) OR (ExpID IN(SELECT ExpenseGroupDetail.ExpID FROM BudgetExpense INNER JOIN ExpenseGroupDetail ON BudgetExpense.XGID = ExpenseGroupDetail.XGID WHERE BudgetExpense.BudgetID = '" + SqlValue(s_CurrentProjectBudgetID) + "'))) "

                _ssql = _ssql + s_CommandText
            ElseIf s_ControlCount = 0 And _FiltersONOFF Then
                'Handling Expense Filters here
                _FilterList = gf_GetSettings(_Connection, "EXPENSE_FILTERS", "", True, _CurrentUserLoggedIn)
                If _FilterList.Length <> 0 Then
                    _ssql = _ssql + " AND (ExpID IN(" + _FilterList + ")) "
                End If
            End If
            If _ssql <> "" Then
                _ssql = _ssql + " ORDER BY ID ASC ;"
            End If
            lodtb_Expenses = gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
        Catch objException As Exception
            gp_ExceptionHandler(objException, False)

        Finally
            If lodtb_Expenses IsNot Nothing Then
                GetControlExpenses = lodtb_Expenses
            Else
                GetControlExpenses = Nothing

            End If
        End Try
    End Function
    Private Function GetControlActivities(Optional ByVal pCallingPage As BQENUMS.BQWS_CallingPage = BQENUMS.BQWS_CallingPage.None) As DataTable
        Dim s_CurrentProjectBudgetID As String = String.Empty
        Dim s_ControlCount As String
        Dim b_Use_ACfromBudgetOnly As Boolean = False
        Dim s_CommandText As String = String.Empty
        Dim lodtb_Activities As DataTable = Nothing

        s_ControlCount = "0"
        Try

            If Not _SkipEmployeeControl Then
                If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                    If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT ActivityID, ActivityID & ' |. ' & ActivityDescription & ' |. ' & (IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID='" + SqlValue(_CurrentProjectID) + "')"
                        _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID & ' |. ' & 'Service' & ' |. ' & 'IsGroup' AS ID FROM ActivityGroupDetail"
                        _ssql = _ssql & " INNER JOIN  EmployeeControl ON ActivityGroupDetail.ActivityID = EmployeeControl.ControlID "
                        _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" + SqlValue(_CurrentProjectID) + "') AND ((EmployeeControl.ControlType)=2)) "
                    Else
                        _ssql = "SELECT Activity.ActivityID, Activity.ActivityID & ' |. ' & Activity.ActivityDescription & ' |. ' & (IIf(EmployeeControl.Billable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID "
                        _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                        _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null)"
                    End If
                Else
                    If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT ActivityID, ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) + ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID='" + SqlValue(_CurrentProjectID) + "')"
                        _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID  + ' |. ' + 'Service'  + ' |. ' + 'IsGroup' AS ID FROM ActivityGroupDetail"
                        _ssql = _ssql & " INNER JOIN  EmployeeControl ON ActivityGroupDetail.ActivityID = EmployeeControl.ControlID "
                        _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" + SqlValue(_CurrentProjectID) + "') AND ((EmployeeControl.ControlType)=2)) "
                    Else
                        _ssql = "SELECT Activity.ActivityID, Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + (CASE WHEN EmployeeControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' +  cast(AC_MinHours as varchar) AS ID "
                        _ssql = _ssql & " FROM Activity INNER JOIN EmployeeControl ON [EmployeeControl].[ControlID]=[Activity].[ActivityID]"
                        _ssql = _ssql & " WHERE [EmployeeControl].[ControlType]=2 And [EmployeeControl].[EmployeeID]='" + SqlValue(_CurrentUserLoggedIn) + "' AND (isInActive=0 OR isInActive Is Null)"
                    End If
                End If

            Else
                'For code clarity and context set boolean
                If Not _CurrentProjectID = String.Empty Then
                    s_CurrentProjectBudgetID = gf_ExecuteQueryScalar("SELECT BudgetID FROM Project WHERE ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
                    If s_CurrentProjectBudgetID.Length > 0 Then
                        b_Use_ACfromBudgetOnly = CBool(gf_ExecuteQueryScalar("SELECT Use_ACfromBudgetOnly FROM Project WHERE ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection))
                    End If
                End If

                If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                    If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' & (IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity UNION Select AGID ,  AGID & ' |. ' & AGDesc AS ID FROM ActivityGroup WHERE IsInActive<>-1"
                    Else
                        _ssql = "SELECT ActivityID,ActivityID & ' |. ' & ActivityDescription & ' |. ' & (IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity  WHERE IsInActive<>-1"
                    End If
                Else
                    If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                        _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) + ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity UNION Select AGID ,  AGID  + ' |. ' + AGDesc AS ID FROM ActivityGroup WHERE IsInActive<>-1"
                    Else
                        _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) + ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity  WHERE IsInActive<>-1"
                    End If
                End If

                s_ControlCount = "0"
                If _ProjectControl Then
                    'When ProjectControl is true and the project is not null then check if for the selected project if any Activity is assigned or not.
                    If Not _CurrentProjectID = String.Empty Then
                        If System.Web.HttpContext.Current.Session.Item("Viewby") = System.Web.HttpContext.Current.Session.Item("gs_Project_CusLabels_0") Then
                            s_ControlCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM ProjectControl WHERE ControlType= 2 AND ProjectID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
                        ElseIf System.Web.HttpContext.Current.Session.Item("Viewby") = System.Web.HttpContext.Current.Session.Item("gs_Employee_CusLabels_0") Then
                            s_ControlCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID ='" + SqlValue(_CurrentProjectID) + "';", _Connection)
                        End If

                        If s_ControlCount <> "0" Then
                            If _DataBaseType = BQENUMS.BQWS_DataBaseType.MSAccess Then
                                If pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                                    If System.Web.HttpContext.Current.Session.Item("Viewby") = System.Web.HttpContext.Current.Session.Item("gs_Project_CusLabels_0") Then
                                        _ssql = "SELECT ActivityID & ' |. ' & ActivityDescription & ' |. ' & (IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity  where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM ProjectControl WHERE ControlType= 2 AND ProjectID='" + SqlValue(_CurrentProjectID) + "')"
                                        _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID) & ' |. ' & 'Service' & ' |. ' & 'IsGroup' AS ID"
                                        _ssql = _ssql & " FROM ActivityGroupDetail INNER JOIN ProjectControl ON ActivityGroupDetail.ActivityID = ProjectControl.ControlID"
                                        _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" + SqlValue(_CurrentProjectID) + "') AND ((ProjectControl.ControlType)=2))"
                                    ElseIf System.Web.HttpContext.Current.Session.Item("Viewby") = System.Web.HttpContext.Current.Session.Item("gs_Employee_CusLabels_0") Then
                                        _ssql = "SELECT ActivityID & ' |. ' & ActivityDescription & ' |. ' & (IIf(Activity.ActivityBillable=-1,'B','NB')) & ' |. ' &  AC_MinHours AS ID FROM Activity  where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID='" + SqlValue(_CurrentProjectID) + "')"
                                        _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID) & ' |. ' & 'Service' & ' |. ' & 'IsGroup' AS ID"
                                        _ssql = _ssql & " FROM ActivityGroupDetail INNER JOIN EmployeeControl ON ActivityGroupDetail.ActivityID = EmployeeControl.ControlID"
                                        _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" + SqlValue(_CurrentProjectID) + "') AND ((EmployeeControl.ControlType)=2))"
                                    End If
                                Else
                                    _ssql = "SELECT  [Activity].[ActivityID]&' |. '& [Activity].[ActivityDescription] &' |. ' & (IIf([ProjectControl].[Billable]= -1,'B','NB')) &' |. ' &  AC_MinHours AS ID "
                                    _ssql = _ssql & " FROM Activity INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Activity].[ActivityID]"
                                    _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=2 And [ProjectControl].[ProjectID]='" + SqlValue(_CurrentProjectID) + "' AND (isInActive=0 OR isInActive Is Null)"
                                End If
                            ElseIf pCallingPage = BQENUMS.BQWS_CallingPage.ProjectControl Then
                                If System.Web.HttpContext.Current.Session.Item("Viewby") = System.Web.HttpContext.Current.Session.Item("gs_Project_CusLabels_0") Then
                                    _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) + ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity  where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM ProjectControl WHERE ControlType= 2 AND ProjectID='" + SqlValue(_CurrentProjectID) + "')"
                                    _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID + ' |. ' + 'Service' + ' |. ' + 'IsGroup' AS ID"
                                    _ssql = _ssql & " FROM ActivityGroupDetail INNER JOIN ProjectControl ON ActivityGroupDetail.ActivityID = ProjectControl.ControlID"
                                    _ssql = _ssql & " WHERE (((ProjectControl.ProjectID)='" + SqlValue(_CurrentProjectID) + "') AND ((ProjectControl.ControlType)=2))"
                                ElseIf System.Web.HttpContext.Current.Session.Item("Viewby") = System.Web.HttpContext.Current.Session.Item("gs_Employee_CusLabels_0") Then
                                    _ssql = "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) + ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity  where IsInActive<>-1 AND ActivityID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 2 AND EmployeeID='" + SqlValue(_CurrentProjectID) + "')"
                                    _ssql = _ssql & "UNION SELECT DISTINCT (ActivityGroupDetail.AGID),ActivityGroupDetail.AGID + ' |. ' + 'Service' + ' |. ' + 'IsGroup' AS ID"
                                    _ssql = _ssql & " FROM ActivityGroupDetail INNER JOIN EmployeeControl ON ActivityGroupDetail.ActivityID = EmployeeControl.ControlID"
                                    _ssql = _ssql & " WHERE (((EmployeeControl.EmployeeID)='" + SqlValue(_CurrentProjectID) + "') AND ((EmployeeControl.ControlType)=2))"
                                End If

                            Else
                                _ssql = "SELECT  [Activity].[ActivityID]+' |. '+[Activity].[ActivityDescription] +' |. ' + (CASE WHEN ProjectControl.Billable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' +  cast(AC_MinHours as varchar) AS ID "
                                _ssql = _ssql & " FROM Activity INNER JOIN ProjectControl ON [ProjectControl].[ControlID]=[Activity].[ActivityID]"
                                _ssql = _ssql & " WHERE [ProjectControl].[ControlType]=2 And [ProjectControl].[ProjectID]='" + SqlValue(_CurrentProjectID) + "' AND (isInActive=0 OR isInActive Is Null)"
                            End If
                        End If
                    End If
                End If
            End If
            If s_ControlCount = "0" And Not s_CurrentProjectBudgetID Is String.Empty And b_Use_ACfromBudgetOnly Then

                s_CommandText = " AND ((ActivityID IN(SELECT DISTINCT ActivityID FROM BudgetActivity WHERE BudgetID = '" + SqlValue(s_CurrentProjectBudgetID) + "')) OR (ActivityID IN(SELECT ActivityGroupDetail.ActivityID FROM BudgetActivity INNER JOIN ActivityGroupDetail ON BudgetActivity.AGID = ActivityGroupDetail.AGID WHERE BudgetActivity.BudgetID = '" + SqlValue(s_CurrentProjectBudgetID) + "')))"
                _ssql = _ssql + s_CommandText
            ElseIf s_ControlCount = "0" And _FiltersONOFF Then
                'Handling Activity Filters here
                _FilterList = gf_GetSettings(_Connection, "ACTIVITY_FILTERS", "", True, _CurrentUserLoggedIn)
                If _FilterList.Length <> 0 Then
                    _ssql = _ssql + " AND (ActivityID IN(" + _FilterList + ")) "
                End If
            End If
            If _ssql <> "" Then
                _ssql = _ssql + " ORDER BY ID ASC "
            End If

            lodtb_Activities = gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)


        Catch objException As Exception
            gp_ExceptionHandler(objException, False)
        End Try

        Return lodtb_Activities
    End Function
    Private Function GetControlProject() As DataTable
        _ssql = GenerateQueryForProject()

        If HttpContext.Current.Session.Item("gs_UserID").ToUpper = "SUPERVISOR" Then
            If _ssql <> "" Then
                _ssql = _ssql + " ORDER BY Project.ProjectID ASC "
            End If
            Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
        Else
            If Not RestrictToManager Then
                If HttpContext.Current.Session.Item("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    _ssql = _ssql + (" AND  (Project.EmployeeID='" & SqlValue(CStr(HttpContext.Current.Session.Item("gs_UserID").ToUpper)) & "') ")
                End If
            End If

            If _SkipEmployeeControl Then


                If _ProjectControl Then
                    If Not _CurrentEmployeeID = "" Then
                        _ssql = "SELECT Project.ProjectID + ' |. ' + Project.ProjectName as ID, Project.ProjectID, Project.ProjectName  FROM Project "
                        _ssql = _ssql & " LEFT JOIN ProjectControl ON Project.ProjectID = ProjectControl.ProjectID "
                        If _Status = BQENUMS.BQWS_Status.Active Then
                            _ssql = _ssql + "WHERE (ProjectStatus = 'Active') "
                        ElseIf _Status = BQENUMS.BQWS_Status.All Then
                            _ssql = _ssql + "WHERE (1=1) "
                        ElseIf _Status = BQENUMS.BQWS_Status.InActive Then
                            _ssql = _ssql + "WHERE (ProjectStatus = 'InActive')  "
                        End If
                        _ssql = _ssql + " AND (((ProjectControl.ProjectID) Is Not Null) AND ((ProjectControl.ControlType)=1) AND ((ProjectControl.ControlID)='" & SqlValue(_CurrentEmployeeID) & "')) "
                        _ssql = _ssql & " UNION SELECT Project.ProjectID + ' |. ' + Project.ProjectName as ID , Project.ProjectID, Project.ProjectName"
                        _ssql = _ssql & " FROM Project LEFT JOIN (SELECT ProjectControl.ProjectID FROM ProjectControl WHERE ControlType=1) dProjectControl ON Project.ProjectID = dProjectControl.ProjectID "

                        If _Status = BQENUMS.BQWS_Status.Active Then
                            _ssql = _ssql + " WHERE (ProjectStatus = 'Active')  "
                        ElseIf _Status = BQENUMS.BQWS_Status.All Then
                            _ssql = _ssql + " WHERE (1=1) "
                        ElseIf _Status = BQENUMS.BQWS_Status.InActive Then
                            _ssql = _ssql + " WHERE (ProjectStatus = 'InActive') "
                        End If
                        _ssql = _ssql + "  AND  (((dProjectControl.ProjectID) Is  Null)) "
                    End If
                End If

                If Not _ProjectControl And _FiltersONOFF Then
                    'Project Filter is on and no Control is in place. Get project filters.
                    _FilterList = gf_GetSettings(_Connection, "PROJ_FILTERS", "", True, _CurrentUserLoggedIn)
                    If _FilterList.EndsWith(",") Then _FilterList = _FilterList.Substring(0, _FilterList.Length - 1)
                    If _FilterList.Length <> 0 Then
                        _ssql = _ssql + "AND (Project.ProjectID IN(" + _FilterList + ")) "
                    End If
                ElseIf _FiltersONOFF Then
                    'Project Filter is on. Get project filters.
                    _FilterList = gf_GetSettings(_Connection, "PROJ_FILTERS", "", True, _CurrentUserLoggedIn)
                    If _FilterList.EndsWith(",") Then _FilterList = _FilterList.Substring(0, _FilterList.Length - 1)

                    If _FilterList.Length <> 0 Then
                        _ssql = _ssql + " AND (Project.ProjectID IN(" + _FilterList + ")) "
                    End If
                End If


            Else
                'Project Filter is On
                If _FiltersONOFF Then
                    'Project Filter is on. Get project filters.
                    _FilterList = gf_GetSettings(_Connection, "PROJ_FILTERS", "", True, _CurrentUserLoggedIn)
                    If _FilterList.EndsWith(",") Then _FilterList = _FilterList.Substring(0, _FilterList.Length - 1)
                    If _FilterList.Length <> 0 Then
                        _ssql = _ssql + " AND (Project.ProjectID IN(" + _FilterList + ")) "
                    End If
                End If

            End If
        End If
        If _ssql <> "" Then
            _ssql = _ssql + " ORDER BY Project.ProjectID ASC "
        End If
        Return gf_GetDataTable(_Connection, _ssql, 0, 10, _MaximumRecords, True)
    End Function

    Public Function GetDataTable(ByVal TableName As BQENUMS.BQWS_TableName, _
                          ByVal Status As BQENUMS.BQWS_Status, _
                          Optional ByVal pCallingPage As BQENUMS.BQWS_CallingPage = BQENUMS.BQWS_CallingPage.None, _
                          Optional ByVal pArgument As String = "", _
                          Optional ByVal pViewBy As Integer = 999) As DataTable

        _Status = Status
        _CallingPage = CInt(pCallingPage)
        _Arguments = pArgument
        _TEViewBy = pViewBy

        If TableName = BQENUMS.BQWS_TableName.Activities Then
            Return GetActivities(_CallingPage)
        ElseIf TableName = BQENUMS.BQWS_TableName.Employees Then
            Return GetEmpVenData("E", _CallingPage)
        ElseIf TableName = BQENUMS.BQWS_TableName.EmpVen Then
            Return GetEmpVenData("EV", _CallingPage)
        ElseIf TableName = BQENUMS.BQWS_TableName.EmpVenGroup Then
            Return GetEmpVenData("EVG", _CallingPage)
        ElseIf TableName = BQENUMS.BQWS_TableName.EmpGroup Then
            Return GetEmpVenData("EG", _CallingPage)
        ElseIf TableName = BQENUMS.BQWS_TableName.Expenses Then
            Return GetExpenses(_CallingPage)
        ElseIf TableName = BQENUMS.BQWS_TableName.Projects Then
            Return GetProjects(_CallingPage)
        ElseIf TableName = BQENUMS.BQWS_TableName.Vendors Then
            Return GetEmpVenData("V", _CallingPage)
        ElseIf TableName = BQENUMS.BQWS_TableName.Items Then
            Return GetItems()

        ElseIf TableName = BQENUMS.BQWS_TableName.ControlActivity Then
            Return GetControlActivities(_CallingPage)
        ElseIf TableName = BQENUMS.BQWS_TableName.ControlExpenses Then
            Return GetControlExpenses(_CallingPage)

        ElseIf TableName = BQENUMS.BQWS_TableName.ControlProject Then
            Return GetControlProject()
        ElseIf TableName = BQENUMS.BQWS_TableName.IncomeExpenseAccount Then
            Return GetIncomeExpenseAccount(_CallingPage)
        Else
            Return Nothing
        End If

    End Function

End Class
End Namespace

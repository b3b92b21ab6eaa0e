' Enumerations shared by the WebSuite pages, the AJAX handler and AJAXEngine.GetDataTables.
Namespace BQENUMS

    ' The page a lookup list is built for. None (100) means "not given"; the private GetDataTables
    ' methods default to None and the value goes through CInt and back, so it must stay Integer-backed.
    Public Enum BQWS_CallingPage As Integer
        TimeCardPage = 1
        ExpenseLogPage = 2
        SimpleTimeCardPage = 3
        SimpleExpenseLog = 4
        ProjectControl = 5
        None = 100
    End Enum

    Public Enum BQWS_DataBaseType As Integer
        MSAccess = 0
        SQL = 1
    End Enum

    Public Enum BQWS_Status As Integer
        Active = 0
        InActive = 1
        All = 2
    End Enum

    Public Enum BQWS_TableName As Integer
        Activities
        Employees
        EmpVen
        EmpVenGroup
        EmpGroup
        Expenses
        Projects
        Vendors
        Items
        ControlActivity
        ControlExpenses
        ControlProject
        IncomeExpenseAccount
    End Enum

End Namespace

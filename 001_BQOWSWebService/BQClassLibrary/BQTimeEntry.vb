Namespace BQTimeEntry

    ''' <summary>
    ''' A separate type from BQExpenseLog.DataBaseType despite having the same members; this
    ''' TimeEntry's constructor takes this one.
    ''' </summary>
    Public Enum DataBaseType
        SqlServer = 0
        Access = 1
    End Enum

    ' One time entry of the TimeEntry table: load, insert, update, delete. The employee, project and activity rows
    ' (EmployeeTable, ProjectTable, ActivityTable) give the rates and, from version 13 on, the activity's taxes.
    Public Class TimeEntry
        ''' <summary>
        ''' The caller owns this connection and must have it open before any insert, update or
        ''' delete; nothing here opens or closes it.
        ''' </summary>
        Private ReadOnly cn As SqlConnection
        ''' <summary>
        ''' Compared with 12 in InsertTimeEntry to decide whether the activity's taxes are copied.
        ''' </summary>
        Private ReadOnly webSuiteVersion As Integer

        ''' <summary>
        ''' GUID text; every query parses it with New Guid, which throws on anything else.
        ''' </summary>
        Public Property TEID As String
        Public Property EmployeeID As String
        Public Property ProjectID As String
        Public Property ActivityID As String
        Public Property Description As String
        Public Property TEHours As Decimal
        Public Property aHours As Decimal
        Public Property TEDate As Date
        Public Property Billable As Integer
        ''' <summary>
        ''' Written as -1 or 0, and read back as True for any non-zero value.
        ''' </summary>
        Public Property IsOverTime As Boolean
        Public Property ShowMemoOnInvoice As Boolean
        Public Property ShowMemoOnJournal As Boolean
        Public Property ApprovalStatus As Integer
        Public Property Memo As String
        ''' <summary>
        ''' "P" marks a billed entry, which can be neither updated nor deleted.
        ''' </summary>
        Public Property BillStatus As String
        Public Property IncomeAccountID As String
        Public Property ExpenseAccountID As String
        ''' <summary>
        ''' Filled from the activity on insert from version 13 on; otherwise whatever the caller or
        ''' GetTimeEntryDetails left here is written.
        ''' </summary>
        Public Property Tax1 As Double
        Public Property Tax2 As Double
        Public Property Tax3 As Double
        Public Property Other1 As String
        Public Property Other2 As String
        Public Property Other3 As String
        ''' <summary>
        ''' Rows supplied by the caller: the insert requires each table to have a row, and Values
        ''' reads the bill and cost rates from the first activity and employee rows on every insert
        ''' and update.
        ''' </summary>
        Public Property EmployeeTable As DataTable
        Public Property ProjectTable As DataTable
        Public Property ActivityTable As DataTable
        Public Property ReturnMessage As String

        Public Sub New(ByVal pConnection As SqlConnection, ByVal pDataBaseType As DataBaseType, ByVal pWebSuiteVersion As Integer)
            cn = pConnection
            webSuiteVersion = pWebSuiteVersion
        End Sub

        ''' <summary>
        ''' Passes straight to gf_GetDataTable: pQueryType 1 means a stored procedure, and
        ''' pMaxRecords above 0 limits the rows filled.
        ''' </summary>
        Public Function GetDataTable(ByVal pConnection As SqlConnection, ByVal pSQL As String, ByVal pQueryType As Short, ByVal pUsingDataSet As Short, ByVal pMaxRecords As Integer, ByVal pNewTable As Boolean) As DataTable
            Return gf_GetDataTable(pConnection, pSQL, pQueryType, pMaxRecords)
        End Function

        ' Loads the entry pTEID ("" = the TEID property) into the properties; False when there is no such entry.
        Public Function GetTimeEntryDetails(ByVal pTEID As String) As Boolean
            ' An empty argument keeps the current TEID; DeleteTimeEntry relies on this to reload
            ' its own entry.
            If pTEID <> "" Then TEID = pTEID
            Dim dt As DataTable = gf_GetDataTable(cn, "SELECT * FROM TimeEntry WHERE TEID=@TEID", QueryType.QueryString, 0, New SqlParameter("@TEID", New Guid(TEID)))
            ' When there is no row, the properties are left unchanged.
            If dt.Rows.Count = 0 Then Return False
            Dim r As DataRow = dt.Rows(0)
            ' DBNull.ToString is "", so NULL text columns come back empty, and an empty
            ' TEBillStatus never equals "P".
            EmployeeID = r("EmployeeID").ToString() : ProjectID = r("ProjectID").ToString() : ActivityID = r("ActivityID").ToString()
            Description = r("TEDescription").ToString() : Memo = r("TEMemo").ToString() : BillStatus = r("TEBillStatus").ToString()
            ' Numeric NULLs become 0, and a NULL date becomes Date.MinValue.
            TEHours = If(IsDBNull(r("TEHours")), 0D, CDec(r("TEHours"))) : aHours = If(IsDBNull(r("aHours")), 0D, CDec(r("aHours")))
            TEDate = If(IsDBNull(r("TEDate")), Date.MinValue, CDate(r("TEDate")))
            ' A TEOT of NULL or 0 is False; anything else is True.
            Billable = If(IsDBNull(r("TEBill")), 0, CInt(r("TEBill"))) : IsOverTime = Not IsDBNull(r("TEOT")) AndAlso CInt(r("TEOT")) <> 0
            ApprovalStatus = If(IsDBNull(r("ApprovalStatus")), 0, CInt(r("ApprovalStatus")))
            ShowMemoOnInvoice = Not IsDBNull(r("ShowMemoOnInvoice")) AndAlso CInt(r("ShowMemoOnInvoice")) <> 0
            ShowMemoOnJournal = Not IsDBNull(r("ShowMemoOnJournal")) AndAlso CInt(r("ShowMemoOnJournal")) <> 0
            IncomeAccountID = r("IncomeAccountID").ToString() : ExpenseAccountID = r("ExpenseAccountID").ToString()
            ' These are the entry's stored taxes, with NULL read as 0; an update writes them back
            ' unchanged, since only the insert copies them from the activity.
            Tax1 = If(IsDBNull(r("Tax1")), 0.0, CDbl(r("Tax1"))) : Tax2 = If(IsDBNull(r("Tax2")), 0.0, CDbl(r("Tax2"))) : Tax3 = If(IsDBNull(r("Tax3")), 0.0, CDbl(r("Tax3")))
            Other1 = r("Other1").ToString() : Other2 = r("Other2").ToString() : Other3 = r("Other3").ToString()
            Return True
        End Function

        ' Inserts the entry; False (ReturnMessage = why) when its employee, project or activity does not exist.
        Public Function InsertTimeEntry() As Boolean
            ' Runs before any SQL and before the tax copy, which needs ActivityTable.Rows(0) to
            ' exist.
            If Not HasRows(EmployeeTable) OrElse Not HasRows(ProjectTable) OrElse Not HasRows(ActivityTable) Then
                ReturnMessage = "The employee, project or activity of the time entry does not exist."
                Return False
            End If
            ' Below 13 the taxes and Other fields keep whatever the caller set; only the insert
            ' refreshes them, never the update.
            If webSuiteVersion > 12 Then
                Dim a As DataRow = ActivityTable.Rows(0)
                ' The activity's columns are Tax1_Rate to Tax3_Rate while the entry's are Tax1 to
                ' Tax3; NULL rates become 0.
                Tax1 = If(IsDBNull(a("Tax1_Rate")), 0.0, CDbl(a("Tax1_Rate"))) : Tax2 = If(IsDBNull(a("Tax2_Rate")), 0.0, CDbl(a("Tax2_Rate"))) : Tax3 = If(IsDBNull(a("Tax3_Rate")), 0.0, CDbl(a("Tax3_Rate")))
                Other1 = a("Other1").ToString() : Other2 = a("Other2").ToString() : Other3 = a("Other3").ToString()
            End If
            Try
                ' TEPosted 0 and TEBillStatus '' are fixed, so a new entry starts unposted and
                ' unbilled; the rates come from Values.
                gf_Execute(cn, "INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEDescription, TEHours, aHours, TEDate, TEBill, TEOT, ApprovalStatus, TEMemo, ShowMemoOnInvoice, ShowMemoOnJournal, IncomeAccountID, ExpenseAccountID, Tax1, Tax2, Tax3, Other1, Other2, Other3, TEBillRate, TECostRate, TEPosted, TEBillStatus, LastUpdated) " &
                    "VALUES (@TEID, @EmployeeID, @ProjectID, @ActivityID, @TEDescription, @TEHours, @aHours, @TEDate, @TEBill, @TEOT, @ApprovalStatus, @TEMemo, @ShowMemoOnInvoice, @ShowMemoOnJournal, @IncomeAccountID, @ExpenseAccountID, @Tax1, @Tax2, @Tax3, @Other1, @Other2, @Other3, @TEBillRate, @TECostRate, 0, '', @LastUpdated)", Values())
                ReturnMessage = "Inserted Successfully"
                Return True
            Catch ex As SqlException
                ReturnMessage = ex.Message
                Return False
            End Try
        End Function

        ' Writes the properties over the stored entry unless it is billed (TEBillStatus P); pOldHours are the hours
        ' it held before.
        Public Function UpdateTimeEntry(ByVal pOldHours As Double) As Boolean
            Try
                ' The billed guard sits in the WHERE clause, with NULL treated as unbilled. The
                ' rates are recomputed from the current tables, so those tables must be set before
                ' an update too, or the rates are written as NULL.
                Dim rows As Integer = gf_Execute(cn, "UPDATE TimeEntry SET EmployeeID=@EmployeeID, ProjectID=@ProjectID, ActivityID=@ActivityID, TEDescription=@TEDescription, TEHours=@TEHours, aHours=@aHours, TEDate=@TEDate, TEBill=@TEBill, TEOT=@TEOT, " &
                    "ApprovalStatus=@ApprovalStatus, TEMemo=@TEMemo, ShowMemoOnInvoice=@ShowMemoOnInvoice, ShowMemoOnJournal=@ShowMemoOnJournal, IncomeAccountID=@IncomeAccountID, ExpenseAccountID=@ExpenseAccountID, " &
                    "Tax1=@Tax1, Tax2=@Tax2, Tax3=@Tax3, Other1=@Other1, Other2=@Other2, Other3=@Other3, TEBillRate=@TEBillRate, TECostRate=@TECostRate, LastUpdated=@LastUpdated " &
                    "WHERE TEID=@TEID AND COALESCE(TEBillStatus, '') <> 'P'", Values())
                ' rows is 0 whenever no unbilled row has this TEID.
                ReturnMessage = If(rows > 0, "Updated Successfully", "A billed time entry cannot be updated.")
                Return rows > 0
            Catch ex As SqlException
                ReturnMessage = ex.Message
                Return False
            End Try
        End Function

        ' Deletes the entry TEID unless it is billed; ReturnMessage tells the outcome.
        Public Function DeleteTimeEntry() As Boolean
            ' Reloads the stored row so the billed check uses the database value; every property
            ' is overwritten with that row.
            If Not GetTimeEntryDetails("") Then
                ReturnMessage = "Time entry not found."
                Return False
            End If
            ' ToUpper makes a lowercase "p" count as billed too.
            If BillStatus.ToUpper() = "P" Then
                ReturnMessage = "A billed time entry cannot be deleted."
                Return False
            End If
            ' Not inside a Try, so database errors propagate and ReturnMessage keeps its previous
            ' text.
            gf_Execute(cn, "DELETE FROM TimeEntry WHERE TEID=@TEID", New Dictionary(Of String, Object) From {{"@TEID", New Guid(TEID)}})
            ReturnMessage = "Deleted Successfully"
            Return True
        End Function

        ' The rates: the activity's bill rate, else the employee's; the employee's cost rate.
        Private Function Values() As Dictionary(Of String, Object)
            ' The activity's rate comes first: 120 on the activity gives 120, while NULL or 0
            ' there with 85 on the employee gives 85. With no activity row the employee rate is
            ' used, and with neither table the DBNull is written as NULL.
            Dim billRate As Object = If(HasRows(ActivityTable), ActivityTable.Rows(0)("AC_BillRate"), DBNull.Value)
            If (IsDBNull(billRate) OrElse CDec(billRate) = 0) AndAlso HasRows(EmployeeTable) Then billRate = EmployeeTable.Rows(0)("EmpBillRate")
            ' The cost rate never comes from the activity; with no employee row it is written as
            ' NULL.
            Dim costRate As Object = If(HasRows(EmployeeTable), EmployeeTable.Rows(0)("EmpCostRate"), DBNull.Value)
            Return New Dictionary(Of String, Object) From {
                {"@TEID", New Guid(TEID)}, {"@EmployeeID", EmployeeID}, {"@ProjectID", ProjectID}, {"@ActivityID", ActivityID},
                {"@TEDescription", Description}, {"@TEHours", TEHours}, {"@aHours", aHours}, {"@TEDate", TEDate},
                {"@TEBill", Billable}, {"@TEOT", If(IsOverTime, -1, 0)}, {"@ApprovalStatus", ApprovalStatus}, {"@TEMemo", Memo},
                {"@ShowMemoOnInvoice", If(ShowMemoOnInvoice, -1, 0)}, {"@ShowMemoOnJournal", If(ShowMemoOnJournal, -1, 0)},
                {"@IncomeAccountID", IncomeAccountID}, {"@ExpenseAccountID", ExpenseAccountID},
                {"@Tax1", Tax1}, {"@Tax2", Tax2}, {"@Tax3", Tax3}, {"@Other1", Other1}, {"@Other2", Other2}, {"@Other3", Other3},
                {"@TEBillRate", billRate}, {"@TECostRate", costRate}, {"@LastUpdated", Date.UtcNow}}
        End Function

        ''' <summary>
        ''' False for Nothing as well as for a table with no rows.
        ''' </summary>
        Private Shared Function HasRows(ByVal pTable As DataTable) As Boolean
            Return pTable IsNot Nothing AndAlso pTable.Rows.Count > 0
        End Function
    End Class

End Namespace

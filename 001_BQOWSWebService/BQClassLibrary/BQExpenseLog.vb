Namespace BQExpenseLog

    ''' <summary>
    ''' Each namespace declares its own copy, so BQExpenseLog.DataBaseType and
    ''' BQTimeEntry.DataBaseType are distinct types, and a caller passes the one that belongs to the
    ''' class it builds.
    ''' </summary>
    Public Enum DataBaseType
        SqlServer = 0
        Access = 1
    End Enum

    ' One expense entry of the ExpenseLog table: load, insert, update, delete. The cost amount is units x cost per
    ' unit, the charge amount the cost amount plus the markup (a percentage).
    Public Class ExpenseEntry
        ''' <summary>
        ''' Every query of the class runs on this connection, and nothing here opens or closes it;
        ''' gf_Execute's ExecuteNonQuery needs it to be open already.
        ''' </summary>
        Private ReadOnly cn As SqlConnection
        Private ReadOnly webSuiteVersion As Integer

        ''' <summary>
        ''' Held as text but turned into a Guid in every query, so a value that is not a GUID throws
        ''' before any SQL runs.
        ''' </summary>
        Public Property ELID As String
        Public Property EmployeeID As String
        Public Property ProjectID As String
        Public Property ExpenseID As String
        Public Property Description As String
        Public Property ELDate As Date
        Public Property Units As Decimal
        ''' <summary>
        ''' A Double, unlike Units and Markup; Values converts it with CDec before multiplying, so
        ''' the amounts are computed in Decimal.
        ''' </summary>
        Public Property ELCost As Double
        ''' <summary>
        ''' A percentage: 10 adds a tenth of the cost amount to the charge amount.
        ''' </summary>
        Public Property Markup As Decimal
        Public Property Billable As Integer
        Public Property Reimbursable As Integer
        Public Property ShowMemoOnInvoice As Boolean
        Public Property ShowMemoOnJournal As Boolean
        Public Property ApprovalStatus As Integer
        Public Property Memo As String
        ''' <summary>
        ''' "P" marks the entry as billed, which blocks both update and delete; a NULL column is
        ''' read as "" and so counts as unbilled.
        ''' </summary>
        Public Property ELBilled As String
        Public Property IncomeAccountID As String
        Public Property ExpenseAccountID As String
        ''' <summary>
        ''' Filled by the caller; InsertExpenseLog only checks that each of the three tables has at
        ''' least one row, so they serve as existence checks for the referenced records.
        ''' </summary>
        Public Property EmployeeTable As DataTable
        Public Property ProjectTable As DataTable
        Public Property ExpenseTable As DataTable
        ''' <summary>
        ''' Set by insert, update and delete to a success text or a refusal reason, or, in insert
        ''' and update, to the SqlException message.
        ''' </summary>
        Public Property ReturnMessage As String

        Public Sub New(ByVal pConnection As SqlConnection, ByVal pDataBaseType As DataBaseType, ByVal pWebSuiteVersion As Integer)
            cn = pConnection
            webSuiteVersion = pWebSuiteVersion
        End Sub

        ''' <summary>
        ''' Forwards to gf_GetDataTable: pQueryType 1 runs pSQL as a stored procedure, and a
        ''' pMaxRecords above 0 caps the rows read.
        ''' </summary>
        Public Function GetDataTable(ByVal pConnection As SqlConnection, ByVal pSQL As String, ByVal pQueryType As Short, ByVal pUsingDataSet As Short, ByVal pMaxRecords As Integer, ByVal pNewTable As Boolean) As DataTable
            Return gf_GetDataTable(pConnection, pSQL, pQueryType, pMaxRecords)
        End Function

        ' Loads the entry pELID ("" = the ELID property) into the properties; False when there is no such entry.
        Public Function GetExpenseEntryDetails(ByVal pELID As String) As Boolean
            ' An empty argument keeps the ELID already set, which is how DeleteExpenseEntry
            ' reloads the current entry.
            If pELID <> "" Then ELID = pELID
            Dim dt As DataTable = gf_GetDataTable(cn, "SELECT * FROM ExpenseLog WHERE ELID=@ELID", QueryType.QueryString, 0, New SqlParameter("@ELID", New Guid(ELID)))
            ' When there is no row, the properties keep whatever they held before.
            If dt.Rows.Count = 0 Then Return False
            Dim r As DataRow = dt.Rows(0)
            ' ToString of a DBNull gives "", so NULL text columns come back empty rather than
            ' Nothing.
            EmployeeID = r("EmployeeID").ToString() : ProjectID = r("ProjectID").ToString() : ExpenseID = r("ExpID").ToString()
            Description = r("ELDescription").ToString() : Memo = r("ELMemo").ToString() : ELBilled = r("ELBilled").ToString()
            ' A NULL date becomes Date.MinValue and NULL numbers become zero, so the arithmetic in
            ' Values never meets DBNull.
            ELDate = If(IsDBNull(r("ELDate")), Date.MinValue, CDate(r("ELDate")))
            Units = If(IsDBNull(r("ELUnits")), 0D, CDec(r("ELUnits"))) : ELCost = If(IsDBNull(r("ELCost")), 0.0, CDbl(r("ELCost")))
            Markup = If(IsDBNull(r("ELMarkup")), 0D, CDec(r("ELMarkup")))
            Billable = If(IsDBNull(r("ELbillable")), 0, CInt(r("ELbillable"))) : Reimbursable = If(IsDBNull(r("Reimbursable")), 0, CInt(r("Reimbursable")))
            ApprovalStatus = If(IsDBNull(r("ApprovalStatus")), 0, CInt(r("ApprovalStatus")))
            ' NULL or 0 reads as False; any other value, such as the -1 that Values writes, reads
            ' as True.
            ShowMemoOnInvoice = Not IsDBNull(r("ShowMemoOnInvoice")) AndAlso CInt(r("ShowMemoOnInvoice")) <> 0
            ShowMemoOnJournal = Not IsDBNull(r("ShowMemoOnJournal")) AndAlso CInt(r("ShowMemoOnJournal")) <> 0
            IncomeAccountID = r("IncomeAccountID").ToString() : ExpenseAccountID = r("ExpenseAccountID").ToString()
            Return True
        End Function

        ' Inserts the entry; False (ReturnMessage = why) when its employee, project or expense does not exist.
        Public Function InsertExpenseLog() As Boolean
            ' Checked before any SQL runs; a table that is Nothing and a table with no rows both
            ' fail.
            If Not HasRows(EmployeeTable) OrElse Not HasRows(ProjectTable) OrElse Not HasRows(ExpenseTable) Then
                ReturnMessage = "The employee, project or expense of the expense entry does not exist."
                Return False
            End If
            Try
                ' ELPosted 0 and ELBilled '' are literals, so every new entry starts unposted and
                ' unbilled; the cost and charge amounts come from Values.
                gf_Execute(cn, "INSERT INTO ExpenseLog (ELID, EmployeeID, ProjectID, ExpID, ELDescription, ELDate, ELUnits, ELCost, ELCostAmt, ELMarkup, ELChgAmt, ELbillable, Reimbursable, ApprovalStatus, ELMemo, ShowMemoOnInvoice, ShowMemoOnJournal, IncomeAccountID, ExpenseAccountID, ELPosted, ELBilled, LastUpdated) " &
                    "VALUES (@ELID, @EmployeeID, @ProjectID, @ExpID, @ELDescription, @ELDate, @ELUnits, @ELCost, @ELCostAmt, @ELMarkup, @ELChgAmt, @ELbillable, @Reimbursable, @ApprovalStatus, @ELMemo, @ShowMemoOnInvoice, @ShowMemoOnJournal, @IncomeAccountID, @ExpenseAccountID, 0, '', @LastUpdated)", Values())
                ReturnMessage = "Inserted Successfully"
                Return True
            Catch ex As SqlException
                ReturnMessage = ex.Message
                Return False
            End Try
        End Function

        ' Writes the properties over the stored entry unless it is billed (ELBilled P).
        Public Function UpdateExpenseEntry() As Boolean
            Try
                ' The billed check sits in the WHERE clause, where COALESCE makes a NULL ELBilled
                ' count as unbilled; rows is 0 when no unbilled row has this ELID.
                Dim rows As Integer = gf_Execute(cn, "UPDATE ExpenseLog SET EmployeeID=@EmployeeID, ProjectID=@ProjectID, ExpID=@ExpID, ELDescription=@ELDescription, ELDate=@ELDate, ELUnits=@ELUnits, ELCost=@ELCost, ELCostAmt=@ELCostAmt, " &
                    "ELMarkup=@ELMarkup, ELChgAmt=@ELChgAmt, ELbillable=@ELbillable, Reimbursable=@Reimbursable, ApprovalStatus=@ApprovalStatus, ELMemo=@ELMemo, ShowMemoOnInvoice=@ShowMemoOnInvoice, ShowMemoOnJournal=@ShowMemoOnJournal, " &
                    "IncomeAccountID=@IncomeAccountID, ExpenseAccountID=@ExpenseAccountID, LastUpdated=@LastUpdated WHERE ELID=@ELID AND COALESCE(ELBilled, '') <> 'P'", Values())
                ReturnMessage = If(rows > 0, "Updated Successfully", "A billed expense entry cannot be updated.")
                Return rows > 0
            Catch ex As SqlException
                ReturnMessage = ex.Message
                Return False
            End Try
        End Function

        ' Deletes the entry ELID unless it is billed; ReturnMessage tells the outcome.
        Public Function DeleteExpenseEntry() As Boolean
            ' Reloads the stored row so that the billed check below uses the database value, not
            ' one the caller set; this also overwrites every property with the stored values.
            If Not GetExpenseEntryDetails("") Then
                ReturnMessage = "Expense entry not found."
                Return False
            End If
            ' ToUpper lets a lowercase "p" block the delete as well.
            If ELBilled.ToUpper() = "P" Then
                ReturnMessage = "A billed expense entry cannot be deleted."
                Return False
            End If
            ' There is no Try here, unlike insert and update, so a SqlException reaches the caller
            ' and ReturnMessage keeps its previous text.
            gf_Execute(cn, "DELETE FROM ExpenseLog WHERE ELID=@ELID", New Dictionary(Of String, Object) From {{"@ELID", New Guid(ELID)}})
            ReturnMessage = "Deleted Successfully"
            Return True
        End Function

        ''' <summary>
        ''' Insert and update share these parameters, so both write the same columns, and
        ''' LastUpdated is stamped with the UTC time of each write, which the list reads compare
        ''' against. Both amounts are rounded to 2 places, and the charge is computed from the
        ''' already rounded cost: Units 3, ELCost 12.5 and Markup 10 give 37.50 and 41.25.
        ''' Math.Round on Decimal rounds halves to even, so 2.5 x 0.05 = 0.125 becomes 0.12. The
        ''' flags are written as -1 or 0.
        ''' </summary>
        Private Function Values() As Dictionary(Of String, Object)
            Dim costAmt As Decimal = Math.Round(Units * CDec(ELCost), 2)
            Return New Dictionary(Of String, Object) From {
                {"@ELID", New Guid(ELID)}, {"@EmployeeID", EmployeeID}, {"@ProjectID", ProjectID}, {"@ExpID", ExpenseID},
                {"@ELDescription", Description}, {"@ELDate", ELDate}, {"@ELUnits", Units}, {"@ELCost", ELCost},
                {"@ELCostAmt", costAmt}, {"@ELMarkup", Markup}, {"@ELChgAmt", Math.Round(costAmt * (1 + Markup / 100D), 2)},
                {"@ELbillable", Billable}, {"@Reimbursable", Reimbursable}, {"@ApprovalStatus", ApprovalStatus}, {"@ELMemo", Memo},
                {"@ShowMemoOnInvoice", If(ShowMemoOnInvoice, -1, 0)}, {"@ShowMemoOnJournal", If(ShowMemoOnJournal, -1, 0)},
                {"@IncomeAccountID", IncomeAccountID}, {"@ExpenseAccountID", ExpenseAccountID}, {"@LastUpdated", Date.UtcNow}}
        End Function

        ''' <summary>
        ''' Nothing and an empty table both count as having no rows.
        ''' </summary>
        Private Shared Function HasRows(ByVal pTable As DataTable) As Boolean
            Return pTable IsNot Nothing AndAlso pTable.Rows.Count > 0
        End Function
    End Class

End Namespace

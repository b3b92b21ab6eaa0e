Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization

Namespace BQWS_EmployeeProjectData

    ' One allocation of an employee (or employee group) to a project item: a row of
    ' EmployeeProjectData.
    Public Class EmployeeProjectData

        ''' <summary>
        ''' This connection is used by ff_Run for every statement of the class.
        ''' </summary>
        Private ReadOnly mo_Connection As OleDbConnection
        Private ReadOnly me_DataBaseType As BQENUMS.BQWS_DataBaseType
        ''' <summary>
        ''' The message is cleared at the start of each ff_Run call. It is set by a failed statement
        ''' or by an update that found no row.
        ''' </summary>
        Private ms_ConfirmationMessage As String = ""

        Public Property LineID As String = ""
        Public Property EmployeeID As String = ""
        Public Property ProjectID As String = ""
        Public Property ActivityID As String = ""
        Public Property ExpenseID As String = ""
        Public Property IsExpense As Short
        Public Property StartDate As String = ""
        Public Property EndDate As String = ""
        Public Property IsEmpGroup As Short
        Public Property IsGroup As Short
        Public Property IsExpGroup As Short
        Public Property ControlHours As Double
        Public Property ControlUnits As Double
        Public Property Priority As Integer
        Public Property Delay As Integer
        Public Property PercentComplete As Integer
        Public Property PredecessorTask As String = ""
        Public Property AllocateMemo As String = ""

        Public Sub New(ByVal cn As OleDbConnection, ByVal pe_DataBaseType As BQENUMS.BQWS_DataBaseType)
            mo_Connection = cn
            me_DataBaseType = pe_DataBaseType
        End Sub

        ' Why the last insert, update or delete failed.
        Public ReadOnly Property ConfirmationMessage As String
            Get
                Return ms_ConfirmationMessage
            End Get
        End Property

        ' Adds the allocation under a new LineID.
        Public Function InsertRecord() As Boolean
            ' The new GUID is made first, but the LineID property is set only after the insert
            ' succeeds, so a failed insert leaves LineID as it was.
            Dim ls_LineID As String = Guid.NewGuid().ToString()
            Dim la_Values As New List(Of Object)
            ' Each ff_Value call adds its value to la_Values in the same order as the ? markers,
            ' or writes a literal NULL without adding a parameter. For example, an empty
            ' AllocateMemo becomes NULL in the text, and the LastUpdated value then fills the next
            ' marker.
            Dim ls_SQL As String = "INSERT INTO EmployeeProjectData (LineID, EmployeeID, ProjectID, ID, IsExpense, Units, StartDate, EndDate, IsEmployeeGroup, IsItemGroup, " & _
                                   "Priority, Delay, PercentComplete, PredecessorTask, TextMemo, LastUpdated) VALUES (" & _
                                   ff_Value(la_Values, New Guid(ls_LineID)) & ", " & ff_Value(la_Values, EmployeeID) & ", " & ff_Value(la_Values, ProjectID) & ", " & _
                                   ff_Value(la_Values, ff_ItemID()) & ", " & ff_Value(la_Values, ff_IsExpense()) & ", " & ff_Value(la_Values, ControlUnits) & ", " & _
                                   ff_Value(la_Values, ff_Date(StartDate)) & ", " & ff_Value(la_Values, ff_Date(EndDate)) & ", " & _
                                   ff_Value(la_Values, ff_Flag(IsEmpGroup)) & ", " & ff_Value(la_Values, ff_Flag(IsGroup)) & ", " & _
                                   ff_Value(la_Values, Priority) & ", " & ff_Value(la_Values, Delay) & ", " & ff_Value(la_Values, PercentComplete) & ", " & _
                                   ff_Value(la_Values, ff_Guid(PredecessorTask)) & ", " & ff_Value(la_Values, ff_Text(AllocateMemo)) & ", " & _
                                   ff_Value(la_Values, DateTime.UtcNow) & ")"
            ' A negative result means the statement threw; the reason is in ConfirmationMessage.
            If ff_Run(ls_SQL, la_Values) < 0 Then Return False
            LineID = ls_LineID
            Return True
        End Function

        ' Writes every field of the allocation LineID. The item and its kind change only when an
        ' activity or an expense is given.
        Public Function UpdateRecord(ByVal pb_Flag As Boolean) As Boolean
            Dim la_Values As New List(Of Object)
            Dim ls_SQL As String = "UPDATE EmployeeProjectData SET EmployeeID=" & ff_Value(la_Values, EmployeeID) & ", ProjectID=" & ff_Value(la_Values, ProjectID)
            ' When neither an expense nor an activity is given, ID, IsExpense and IsItemGroup keep
            ' their stored values.
            If ff_ItemID() <> "" Then
                ls_SQL &= ", ID=" & ff_Value(la_Values, ff_ItemID()) & ", IsExpense=" & ff_Value(la_Values, ff_IsExpense()) & ", IsItemGroup=" & ff_Value(la_Values, ff_Flag(IsGroup))
            End If
            ls_SQL &= ", Units=" & ff_Value(la_Values, ControlUnits) & ", StartDate=" & ff_Value(la_Values, ff_Date(StartDate)) & _
                      ", EndDate=" & ff_Value(la_Values, ff_Date(EndDate)) & ", IsEmployeeGroup=" & ff_Value(la_Values, ff_Flag(IsEmpGroup)) & _
                      ", Priority=" & ff_Value(la_Values, Priority) & ", Delay=" & ff_Value(la_Values, Delay) & _
                      ", PercentComplete=" & ff_Value(la_Values, PercentComplete) & ", PredecessorTask=" & ff_Value(la_Values, ff_Guid(PredecessorTask)) & _
                      ", TextMemo=" & ff_Value(la_Values, ff_Text(AllocateMemo)) & ", LastUpdated=" & ff_Value(la_Values, DateTime.UtcNow) & _
                      " WHERE LineID=" & ff_Value(la_Values, ff_Guid(LineID))
            ' A negative result is a failed statement, 0 means no row matched, and more than 0
            ' rows is success.
            Select Case ff_Run(ls_SQL, la_Values)
                Case Is < 0
                    Return False
                Case 0
                    ms_ConfirmationMessage = "The allocation was not found. It may have been deleted by another user."
                    Return False
            End Select
            Return True
        End Function

        ' Deletes the allocation LineID, its notification members, and its mention as the
        ' predecessor of other allocations.
        Public Function DeleteRecord() As Boolean
            ' The steps run in order: clear references as predecessor, delete the notification
            ' members, then delete the row itself. Each step stops the method on failure, and the
            ' steps already done are not undone.
            Dim lo_ID As Object = ff_Guid(LineID)
            If ff_Run("UPDATE EmployeeProjectData SET PredecessorTask=NULL WHERE PredecessorTask=?", New List(Of Object) From {lo_ID}) < 0 Then Return False
            If ff_Run("DELETE FROM NotificationMembers WHERE EntryType=? AND LinkedRecordID=?", New List(Of Object) From {CInt(NotificationType.Allocation), lo_ID}) < 0 Then Return False
            ' This is True even when no row had the LineID.
            Return ff_Run("DELETE FROM EmployeeProjectData WHERE LineID=?", New List(Of Object) From {lo_ID}) >= 0
        End Function

        Private Function ff_ItemID() As String
            ' The expense wins when both are set; for example ExpenseID "E1" and ActivityID "A1"
            ' give "E1" and IsExpense -1.
            If If(ExpenseID, "") <> "" Then Return ExpenseID
            Return If(ActivityID, "")
        End Function

        Private Function ff_IsExpense() As Short
            ' -1 is the stored value for true, as with ff_Flag.
            Return If(If(ExpenseID, "") <> "", -1S, 0S)
        End Function

        Private Shared Function ff_Flag(ByVal pi_Flag As Short) As Short
            ' Any non-zero flag is stored as -1; for example 1 gives -1.
            Return If(pi_Flag <> 0, -1S, 0S)
        End Function

        Private Shared Function ff_Text(ByVal ps_Text As String) As Object
            ' An empty memo is stored as NULL, not as an empty string.
            If String.IsNullOrEmpty(ps_Text) Then Return Nothing
            Return ps_Text
        End Function

        Private Shared Function ff_Date(ByVal ps_Date As String) As Object
            If String.IsNullOrEmpty(ps_Date) OrElse ps_Date.Trim = "" Then Return Nothing
            ' The date is parsed in the current culture. Blank text is stored as NULL, and text
            ' that cannot be parsed throws before ff_Run runs.
            Return Date.Parse(ps_Date, CultureInfo.CurrentCulture)
        End Function

        Private Shared Function ff_Guid(ByVal ps_ID As String) As Object
            If String.IsNullOrEmpty(ps_ID) OrElse ps_ID.Trim = "" Then Return Nothing
            ' The ID is trimmed before parsing, so surrounding spaces are accepted.
            Return New Guid(ps_ID.Trim)
        End Function

        ' A ? marker for a value (kept in pa_Values), or NULL for Nothing.
        Private Shared Function ff_Value(ByVal pa_Values As List(Of Object), ByVal po_Value As Object) As String
            If po_Value Is Nothing Then Return "NULL"
            pa_Values.Add(po_Value)
            Return "?"
        End Function

        ' Rows affected, or -1 with the reason in ConfirmationMessage.
        Private Function ff_Run(ByVal ps_SQL As String, ByVal pa_Values As List(Of Object)) As Integer
            Try
                ' The message is cleared first so that a reason from an earlier failure does not
                ' outlive a successful statement.
                ms_ConfirmationMessage = ""
                ' The values are passed in the order the markers were written. ff_Value never adds
                ' Nothing to the list, so each NULL is literal text in the statement.
                Return mdlGDataAccess.gf_ExecuteParamQuery(mo_Connection, ps_SQL, pa_Values.ToArray())
            Catch ex As Exception
                ms_ConfirmationMessage = ex.Message
                Return -1
            End Try
        End Function

    End Class

End Namespace

Imports System.Runtime.Serialization

' The data contracts the service's operations take and return (JSON through DataContractJsonSerializer).

<DataContract()>
Public Class ValidateUser
    ''' <summary>
    ''' Each &lt;DataMember()&gt; here has no Name, so its JSON key is the property name exactly,
    ''' and renaming a property changes the key clients send and read. The ValidateUser operation
    ''' returns this type as a single object, not in a list.
    ''' </summary>
    <DataMember()> Public Property UserID As String
    <DataMember()> Public Property EmployeeID As String
    <DataMember()> Public Property StatusMessage As String
    <DataMember()> Public Property TokenString As String
End Class

''' <summary>
''' One element of the JSON array that GetActivityList returns.
''' </summary>
<DataContract()>
Public Class ActivityData
    <DataMember()> Public Property ActID As String
    <DataMember()> Public Property ActDesc As String
    ''' <summary>
    ''' This is an Integer, while ExpenseData.ExpBillable is a Short. Both travel as plain JSON
    ''' numbers, but they have different .NET ranges.
    ''' </summary>
    <DataMember()> Public Property ActBillable As Integer
    <DataMember()> Public Property Message As String
End Class

''' <summary>
''' One element of the JSON array that GetExpenseList returns.
''' </summary>
<DataContract()>
Public Class ExpenseData
    <DataMember()> Public Property ExpID As String
    <DataMember()> Public Property ExpDesc As String
    <DataMember()> Public Property ExpBillable As Short
    <DataMember()> Public Property ExpReimbursable As Boolean
    <DataMember()> Public Property Message As String
End Class

<DataContract()>
Public Class ProjectData
    <DataMember()> Public Property ProjID As String
    <DataMember()> Public Property ProjName As String
    <DataMember()> Public Property ClientID As String
    ''' <summary>
    ''' IsTEProj and IsELProj are strings, so they appear in JSON as quoted text rather than as true
    ''' or false like the Boolean flags in the other contracts.
    ''' </summary>
    <DataMember()> Public Property IsTEProj As String
    <DataMember()> Public Property IsELProj As String
    <DataMember()> Public Property ProjStreet As String
    <DataMember()> Public Property ProjZip As String
    <DataMember()> Public Property Message As String
End Class

''' <summary>
''' One element of the array that GetEmployeeList returns. The Decimal rates are written as JSON
''' numbers.
''' </summary>
<DataContract()>
Public Class EmployeeData
    <DataMember()> Public Property EmpID As String
    <DataMember()> Public Property EmpLName As String
    <DataMember()> Public Property EmpFName As String
    <DataMember()> Public Property EmpBillRate As Decimal
    <DataMember()> Public Property EmpCostRate As Decimal
    <DataMember()> Public Property Message As String
End Class

''' <summary>
''' One element of the array that GetTimeEntry returns. SaveTimeEntry carries most of the same
''' members for sending entries back.
''' </summary>
<DataContract()>
Public Class TimeEntryData
    ''' <summary>
    ''' DataContractJsonSerializer writes a Guid as a quoted string in its hyphenated form.
    ''' </summary>
    <DataMember()> Public Property TEID As Guid
    <DataMember()> Public Property EmployeeID As String
    <DataMember()> Public Property ProjectID As String
    <DataMember()> Public Property ActivityID As String
    <DataMember()> Public Property TEHours As Decimal
    <DataMember()> Public Property AHours As Decimal
    <DataMember()> Public Property TEDescription As String
    ''' <summary>
    ''' DataContractJsonSerializer writes a DateTime in its \/Date(milliseconds)\/ form, adding a
    ''' time-zone offset for non-UTC values, rather than as ISO 8601 text. The same holds for every
    ''' DateTime member in this file.
    ''' </summary>
    <DataMember()> Public Property TEDate As DateTime
    <DataMember()> Public Property TEBill As Boolean
    <DataMember()> Public Property TEOT As Boolean
    <DataMember()> Public Property IsApproved As Integer
    <DataMember()> Public Property TEBillStatus As String
    <DataMember()> Public Property TEApprovalStatus As Integer
    <DataMember()> Public Property TEMemo As String
    <DataMember()> Public Property HasLinkedFiles As Integer
    <DataMember()> Public Property TEApprovedBy As String
    <DataMember()> Public Property Message As String
End Class

''' <summary>
''' One element of the array that GetExpenseLog returns.
''' </summary>
<DataContract()>
Public Class ExpenseLogData
    <DataMember()> Public Property ELID As Guid
    <DataMember()> Public Property ELDate As DateTime
    <DataMember()> Public Property EmployeeID As String
    <DataMember()> Public Property ProjectID As String
    <DataMember()> Public Property ExpID As String
    <DataMember()> Public Property ELUnits As Decimal
    <DataMember()> Public Property ELCost As Decimal
    <DataMember()> Public Property ELCostAmt As Decimal
    <DataMember()> Public Property ELMarkup As Decimal
    <DataMember()> Public Property ELChgAmt As Decimal
    <DataMember()> Public Property ELDescription As String
    <DataMember()> Public Property ELBillable As Boolean
    <DataMember()> Public Property IsApproved As Integer
    <DataMember()> Public Property ELBillStatus As String
    <DataMember()> Public Property ELApprovalStatus As Integer
    <DataMember()> Public Property ELMemo As String
    <DataMember()> Public Property HasLinkedFiles As Integer
    <DataMember()> Public Property ELApprovedBy As String
    <DataMember()> Public Property ELReimbursable As Boolean
    <DataMember()> Public Property Message As String
End Class

''' <summary>
''' One element of the bare JSON array posted to SaveTimeEntryData. Members missing from the posted
''' JSON keep their default values: False for ToBeDeleted, Guid.Empty for TEID and 0 for the
''' numbers.
''' </summary>
<DataContract()>
Public Class SaveTimeEntry
    ''' <summary>
    ''' This contract has no Message, IsApproved, HasLinkedFiles or TEApprovedBy member, so a client
    ''' cannot set those through it.
    ''' </summary>
    <DataMember()> Public Property ToBeDeleted As Boolean
    <DataMember()> Public Property TEID As Guid
    <DataMember()> Public Property EmployeeID As String
    <DataMember()> Public Property ProjectID As String
    <DataMember()> Public Property ActivityID As String
    <DataMember()> Public Property TEHours As Decimal
    <DataMember()> Public Property AHours As Decimal
    <DataMember()> Public Property TEDescription As String
    <DataMember()> Public Property TEDate As DateTime
    <DataMember()> Public Property TEBill As Boolean
    <DataMember()> Public Property TEOT As Boolean
    <DataMember()> Public Property TEApprovalStatus As Integer
    <DataMember()> Public Property TEMemo As String
End Class

''' <summary>
''' One element of the array posted to SaveExpenseEntryData. Unlike ExpenseLogData, it has no ELCost
''' or ELChgAmt member, so neither value is taken from the client.
''' </summary>
<DataContract()>
Public Class SaveExpenseEntry
    <DataMember()> Public Property ToBeDeleted As Boolean
    <DataMember()> Public Property ELID As Guid
    <DataMember()> Public Property ELDate As DateTime
    <DataMember()> Public Property EmployeeID As String
    <DataMember()> Public Property ProjectID As String
    <DataMember()> Public Property ExpID As String
    <DataMember()> Public Property ELUnits As Decimal
    <DataMember()> Public Property ELCostAmt As Decimal
    <DataMember()> Public Property ELMarkup As Decimal
    <DataMember()> Public Property ELDescription As String
    <DataMember()> Public Property ELBillable As Boolean
    <DataMember()> Public Property ELApprovalStatus As Integer
    <DataMember()> Public Property ELMemo As String
    <DataMember()> Public Property ELReimbursable As Boolean
End Class

''' <summary>
''' SaveTimeEntryData, SaveExpenseEntryData and GetGlobalSettings all return lists of this type. ID
''' is a Guid, so it is serialized as a quoted string.
''' </summary>
<DataContract()>
Public Class ReturnStatus
    <DataMember()> Public Property ID As Guid
    <DataMember()> Public Property Message As String
End Class

''' <summary>
''' One element of the array that GetLinkedFiles returns. Its IDs are strings, unlike the Guid IDs
''' of TimeEntryData and ExpenseLogData.
''' </summary>
<DataContract()>
Public Class LinkedFile
    <DataMember()> Public Property LinkedFileID As String
    <DataMember()> Public Property LinkedRecordID As String
    <DataMember()> Public Property FileURL As String
    <DataMember()> Public Property Description As String
    <DataMember()> Public Property LastUpdated As DateTime
    <DataMember()> Public Property Message As String
End Class

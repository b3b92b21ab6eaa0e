Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Web

' The service contract: REST/JSON over webHttpBinding. The token and the other scalars travel in the query string
' (WCF URL-decodes them once, as ValidateToken(..., False) expects); the save lists are the bare JSON body.
<ServiceContract()>
Public Interface IBQOService

    ''' <summary>
    ''' Returns a single ValidateUser object and is the only operation here, besides GetVersion,
    ''' that takes no token. The Optional "" defaults apply only to VB code that calls the interface
    ''' directly; over HTTP, each value is bound from the query string.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="ValidateUser?pUserID={pUserID}&pPassword={pPassword}&pBaseUrl={pBaseUrl}&pDataFileID={pDataFileID}", ResponseFormat:=WebMessageFormat.Json)>
    Function ValidateUser(ByVal pUserID As String, ByVal pPassword As String, Optional ByVal pBaseUrl As String = "", Optional ByVal pDataFileID As String = "") As ValidateUser

    ''' <summary>
    ''' The read operations below follow this pattern: the token and employee come in the query,
    ''' pLastUpdated arrives as text for the implementation to interpret, optional values follow,
    ''' and a JSON array of one contract type comes back.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetActivityList?pTokenID={pTokenID}&pEmployeeID={pEmployeeID}&pLastUpdated={pLastUpdated}&pProjectID={pProjectID}&pWhereClause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetActivityList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pProjectID As String = "", Optional ByVal pWhereClause As String = "") As List(Of ActivityData)

    ''' <summary>
    ''' Takes the same parameters as GetActivityList and returns ExpenseData elements.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetExpenseList?pTokenID={pTokenID}&pEmployeeID={pEmployeeID}&pLastUpdated={pLastUpdated}&pProjectID={pProjectID}&pWhereClause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetExpenseList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pProjectID As String = "", Optional ByVal pWhereClause As String = "") As List(Of ExpenseData)

    ''' <summary>
    ''' Unlike the activity and expense lists, this operation takes no pProjectID.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetProjectList?pTokenID={pTokenID}&pEmployeeID={pEmployeeID}&pLastUpdated={pLastUpdated}&pWhereClause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetProjectList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of ProjectData)

    ''' <summary>
    ''' Has the same request shape as GetProjectList and returns EmployeeData elements.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetEmployeeList?pTokenID={pTokenID}&pEmployeeID={pEmployeeID}&pLastUpdated={pLastUpdated}&pWhereClause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetEmployeeList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of EmployeeData)

    ''' <summary>
    ''' Returns TimeEntryData rows. SaveTimeEntryData takes back a subset of their members.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetTimeEntry?pTokenID={pTokenID}&pEmployeeID={pEmployeeID}&pLastUpdated={pLastUpdated}&pWhereClause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetTimeEntry(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of TimeEntryData)

    <OperationContract()>
    <WebGet(UriTemplate:="GetExpenseLog?pTokenID={pTokenID}&pEmployeeID={pEmployeeID}&pLastUpdated={pLastUpdated}&pWhereClause={pWhereClause}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetExpenseLog(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As List(Of ExpenseLogData)

    ''' <summary>
    ''' With the Bare body style, the request body is the JSON array itself, not an object that
    ''' wraps it under the parameter name. WCF allows only one body parameter in this style, so
    ''' every other value has to stay in the UriTemplate.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="POST", UriTemplate:="SaveTimeEntryData?pTokenID={pTokenID}&pEmployeeID={pEmployeeID}", BodyStyle:=WebMessageBodyStyle.Bare, RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)>
    Function SaveTimeEntryData(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pTimeEntryList As List(Of SaveTimeEntry)) As List(Of ReturnStatus)

    ''' <summary>
    ''' Has the same request shape as SaveTimeEntryData, with SaveExpenseEntry elements in the body.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="POST", UriTemplate:="SaveExpenseEntryData?pTokenID={pTokenID}&pEmployeeID={pEmployeeID}", BodyStyle:=WebMessageBodyStyle.Bare, RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json)>
    Function SaveExpenseEntryData(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pExpenseEntryList As List(Of SaveExpenseEntry)) As List(Of ReturnStatus)

    ''' <summary>
    ''' Returns a Stream and sets no ResponseFormat, so WCF sends the stream's bytes as the raw
    ''' response body instead of serializing JSON. Unlike in ValidateUser, pBaseUrl is required
    ''' here.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="DownloadFile?pTokenID={pTokenID}&pEmployeeID={pEmployeeID}&pLinkedFileID={pLinkedFileID}&pBaseUrl={pBaseUrl}")>
    Function DownloadFile(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLinkedFileID As String, ByVal pBaseUrl As String) As Stream

    ''' <summary>
    ''' Takes the record ID as a string and returns LinkedFile elements. The query key must stay
    ''' spelled plinkedRecordID to bind to the parameter.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetLinkedFiles?pTokenID={pTokenID}&pEmployeeID={pEmployeeID}&plinkedRecordID={plinkedRecordID}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetLinkedFiles(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal plinkedRecordID As String) As List(Of LinkedFile)

    ''' <summary>
    ''' Takes no token or parameters and, like DownloadFile, returns a raw stream body.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetVersion")>
    Function GetVersion() As Stream

    ''' <summary>
    ''' Takes no pEmployeeID and reuses the ReturnStatus list as its result type.
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="GetGlobalSettings?pTokenID={pTokenID}&pParamID={pParamID}&pDefaultValue={pDefaultValue}", ResponseFormat:=WebMessageFormat.Json)>
    Function GetGlobalSettings(ByVal pTokenID As String, ByVal pParamID As String, ByVal pDefaultValue As String) As List(Of ReturnStatus)

End Interface

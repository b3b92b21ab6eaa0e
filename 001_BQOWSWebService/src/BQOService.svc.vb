#Region "Namespaces Used"
Imports System.Data.SqlClient
Imports BQClassLibrary.GlobalProc
Imports BQClassLibrary.Encryption
Imports System.IO
Imports System.Text
Imports System.Web
#End Region


''' <summary>
''' Implements IBQOService over per-call SQL connections. ValidateUser authenticates the user and
''' hands back a delimited token. Every other public operation rebuilds a connection string from
''' that token through ValidateToken, opens its own connection, works through it and closes it
''' before returning. List results carry the overall outcome in the first element's Message, so a
''' client reads element zero to tell success, no data and a failed connection apart.
''' </summary>
Public Class BQOService
    Implements IBQOService

    Private Sub New()
    End Sub

#Region "Interface Functions and Subs"

    ''' <summary>
    ''' There are two login paths. With no pBaseUrl, the host web service resolves the connection,
    ''' either by pDataFileID or by user name and password, and the datafile's employee is found
    ''' through the host account. With a pBaseUrl, the connection comes from a local ini file and
    ''' the user and password are checked against the datafile itself. A successful login puts a
    ''' token in TokenString and "Successful" in StatusMessage; failures return with only
    ''' StatusMessage set.
    ''' </summary>
    Public Function ValidateUser(ByVal pUserID As String, ByVal pPassword As String, Optional ByVal pBaseUrl As String = "", Optional ByVal pDataFileID As String = "") As ValidateUser Implements IBQOService.ValidateUser

        Dim isSecOn As Boolean
        Dim EmpID As String
        Dim ExpSec As String
        Dim TESec As String
        Dim connStr As String
        Dim loginResult As ValidateUser

        'Validate input arguments
        If (pUserID Is Nothing) OrElse (pPassword Is Nothing) Then
            ' Both credentials are required even when pDataFileID is given, because the later
            ' employee lookup uses pUserID.
            Throw New ArgumentNullException()
        End If

        loginResult = New ValidateUser

        ' An empty pBaseUrl selects the host web service path. Any other value, whatever its
        ' content, selects the ini file path below.
        If pBaseUrl = "" Then
            Dim BQOHostWebService = New BQOHostWebServices.BQOHostWebServices()

            'Setting credentials for client to use with web service
            BQOHostWebService.Credentials = System.Net.CredentialCache.DefaultCredentials

            Dim conn As BQOHostWebServices.BQConnection

            ' A datafile ID skips the user and password check at the host and fetches that
            ' datafile's connection directly. A client can use it after a "Multiple Datafiles"
            ' answer by sending one entry from the returned list.
            If pDataFileID <> String.Empty Then
                conn = BQOHostWebService.GetConnection(pDataFileID)
            Else
                conn = BQOHostWebService.DBConnect(pUserID, pPassword, False)
            End If

            ' An empty Message is the host's success signal. Any text means either a datafile list
            ' or an error, and HasMultipleDB tells them apart below.
            If conn.Message.Equals(String.Empty) = True Then

                loginResult.UserID = pUserID

                'TokenString is concatenated string created using server, dbfile, user and password.
                '   All of these individual components are concatenated with a delimiter and then both concatenated string are encoded to be sent over multiple web services. 
                '   This is sent to the client to get entities data from a single web service over multiple calls. 
                '   The client will send this concatenated string over every web service call
                '   The same string is decoded at web service and then broken on delimiter. Once each component is available, connection string can be created to open connection to datafile. 
                Dim tokenString As String = HttpUtility.UrlEncode(conn.Server, System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) + HttpUtility.UrlEncode(conn.DbFile, System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) + HttpUtility.UrlEncode(conn.DBUserID, System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) + HttpUtility.UrlEncode(conn.DBPassword, System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)

                ' The same four-part string that became tokenString is passed to ValidateToken
                ' with decoding on. ValidateToken URL-decodes it, splits it on the delimiter and
                ' runs DecryptData on each part to build the connection string. As a result, the
                ' token is used to open the datafile before it is handed to the client. Each part
                ' ends with the delimiter, so the split yields a trailing empty piece that
                ' ValidateToken ignores.
                connStr = ValidateToken(HttpUtility.UrlEncode(conn.Server, System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) + HttpUtility.UrlEncode(conn.DbFile, System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) + HttpUtility.UrlEncode(conn.DBUserID, System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) + HttpUtility.UrlEncode(conn.DBPassword, System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8))
                ' This one connection serves GetEmpID and the security lookups, and it is closed
                ' at the end of the success branch.
                Dim cn As SqlConnection = New SqlConnection(connStr)
                Try
                    ' A failed Open returns at once with a generic message, leaving EmployeeID and
                    ' TokenString unset.
                    cn.Open()
                Catch ex As Exception
                    loginResult.StatusMessage = "The application encountered problem when trying to open your database. "
                    Return loginResult
                End Try

                ' Maps the login name to the datafile's EmployeeID through the host account
                ' record. An unmatched account gives an empty string, which is still used for the
                ' security lookups below.
                EmpID = GetEmpID(pUserID, conn.CompanyName, conn.AccountID, cn)

                ' EmployeeID goes back URL-encoded. The save methods apply UrlDecode to the
                ' EmployeeID they receive in each entry.
                loginResult.EmployeeID = HttpUtility.UrlEncode(EmpID)

                ' When datafile security is off, no employee-specific settings are read. The
                ' defaults for codes 8 and 10 fill the time entry and expense log security
                ' instead.
                isSecOn = CheckIsSecurityOn(cn)

                If isSecOn Then
                    TESec = getTimeEntrySecurity(EmpID, cn)
                    ExpSec = getExpenseLogSecurity(EmpID, cn)
                Else
                    TESec = getDefaultSecuritySettings(8)
                    ExpSec = getDefaultSecuritySettings(10)
                End If
                ' Extends the token with three more delimited fields: the security flag as "1" or
                ' "0" from Convert.ToInt32, then the time entry security string, then the expense
                ' log security string. Example: with security on, the token ends with 1, a
                ' delimiter, TESec, a delimiter, ExpSec and a delimiter, for seven fields in all.
                ' ValidateToken reads only the first four, so these extra fields never affect the
                ' connection string.
                loginResult.TokenString = tokenString + CStr(Convert.ToInt32(isSecOn)) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) + HttpUtility.UrlEncode(TESec, System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) + HttpUtility.UrlEncode(ExpSec, System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)
                loginResult.StatusMessage = "Successful"
                cn.Close()

            ElseIf conn.Message.Equals(String.Empty) = False And conn.HasMultipleDB Then
                ' In this case Message holds XML rather than an error. Its "WS" table is turned
                ' into a JSON array and returned in TokenString, so that field carries a datafile
                ' list instead of a token.
                loginResult.StatusMessage = "Multiple Datafiles"
                Dim stingReader As StringReader = New StringReader(conn.Message)
                Dim ds As DataSet = New DataSet()
                ' ReadXml infers the schema from the XML, so the columns of the "WS" table, and
                ' therefore the JSON keys, are whatever elements the host sends.
                ds.ReadXml(stingReader)
                Dim dataFileList As String = GetJSONString(ds.Tables("WS"))
                loginResult.TokenString = dataFileList
            Else
                'Validate User has returned an error message
                loginResult.StatusMessage = conn.Message
            End If
        Else
            'BQApp is running as a client on the same server, so alternate method is used to extract and authenticate user 
            Dim iniFile As String
            Dim appMode As String
            ' The ini file path is built upward from the application's physical path into a
            ' Setting folder. The full path is echoed in the error message below, so a misplaced
            ' file can be traced.
            iniFile = Directory.GetParent(System.Web.Hosting.HostingEnvironment.ApplicationPhysicalPath).Parent.FullName & "\Setting\" & "BQWEBIS2013.ini"

            appMode = ff_GetSettings("APPSETTINGS", "BQAPPMODE", iniFile) 'Change this INI file name if you do not have directory ...\Setting\

            ' An empty mode, or one containing "NEW" in any letter case, is treated as no datafile
            ' configured and ends the login here.
            If appMode = "" Or appMode.ToUpper.Contains("NEW") Then
                loginResult.StatusMessage = "Error: There is no information about the datafile in ini file. File Path: " & iniFile
                Return loginResult
            End If

            'check if datasource is for SQL
            Dim dataProvider As String = ff_GetSettings("APPSETTINGS", "DataProvider", iniFile)
            ' Equals is case-sensitive, so only the exact value "SQL" continues; any other
            ' provider returns the SQL-only error.
            If dataProvider.Equals("SQL") Then

                Dim svrName As String
                Dim dbName As String
                Dim uid As String
                Dim pwd As String
                Dim winAuth As String

                Dim prodCode As String

                svrName = ff_GetSettings("APPSETTINGS", "ServerName", iniFile)
                dbName = ff_GetSettings("APPSETTINGS", "InitialCatalog", iniFile)
                uid = ff_GetSettings("APPSETTINGS", "UID", iniFile)
                ' The password and product code are read in encrypted form from the ini file and
                ' pass through BQDecrypt before use.
                pwd = BQDecrypt(ff_GetSettings("APPSETTINGS", "PWD", iniFile))
                winAuth = ff_GetSettings("APPSETTINGS", "UseWinAuth", iniFile)
                prodCode = BQDecrypt(ff_GetSettings("APPSETTINGS", "ProdCode", iniFile))

                Dim connString As String = String.Empty
                ' Unlike the host path, each connection part here goes through EncryptData before
                ' URL encoding. This lets the DecryptData step in ValidateToken restore the plain
                ' values on later calls. The field order and delimiter match the host path's
                ' token.
                Dim tokenString As String = HttpUtility.UrlEncode(EncryptData(svrName), System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) + HttpUtility.UrlEncode(EncryptData(dbName), System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) + HttpUtility.UrlEncode(EncryptData(uid), System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) + HttpUtility.UrlEncode(EncryptData(pwd), System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)
                ' winAuth is read but not used in this string, which always carries the user ID
                ' and password from the ini file.
                connString = "Data Source=" & svrName & ";Initial Catalog=" & dbName & ";User ID=" & uid & ";Password=" & pwd & ";"

                Dim cn As SqlConnection = New SqlConnection(connString)
                Try
                    cn.Open()
                Catch ex As Exception
                    loginResult.StatusMessage = "The application encountered problem when trying to open your database. "
                    Return loginResult
                End Try

                Dim strMsg As String
                strMsg = String.Empty

                ' The user must first pass IsWebUser for prodCode and then the password check.
                ' strMsg is what the client sees when either check fails.
                If IsWebUser(pUserID, prodCode, strMsg, cn) Then
                    If IsValidBQPassword(pUserID, pPassword, strMsg, cn) Then
                        ' On this path the login name itself serves as the employee ID for the
                        ' client, the token's security lookups and later calls. The host path
                        ' instead looks up a separate EmployeeID.
                        loginResult.EmployeeID = HttpUtility.UrlEncode(pUserID)
                        isSecOn = CheckIsSecurityOn(cn)

                        If isSecOn Then
                            TESec = getTimeEntrySecurity(pUserID, cn)
                            ExpSec = getExpenseLogSecurity(pUserID, cn)
                        Else
                            TESec = getDefaultSecuritySettings(8)
                            ExpSec = getDefaultSecuritySettings(10)
                        End If
                        loginResult.TokenString = tokenString + CStr(Convert.ToInt32(isSecOn)) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) + HttpUtility.UrlEncode(TESec, System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8) + HttpUtility.UrlEncode(ExpSec, System.Text.Encoding.UTF8) + HttpUtility.UrlEncode("|]", System.Text.Encoding.UTF8)
                        loginResult.StatusMessage = "Successful"
                    Else
                        loginResult.StatusMessage = strMsg
                    End If
                Else
                    'username or password is incorrect
                    loginResult.StatusMessage = strMsg
                    ' Both failure branches end with the connection closed. This one returns
                    ' early, while a failed password check falls through to the Close after the
                    ' If.
                    cn.Close()
                    Return loginResult
                End If
                cn.Close()
            Else
                loginResult.StatusMessage = "Error: This application can only work with SQL data file."
                Return loginResult
            End If
        End If

        ' Reached by every path that does not return early, including host errors and the
        ' multiple-datafile answer.
        Return loginResult

    End Function

    ''' <summary>
    ''' Serialises every row of Dt into a JSON array of objects whose keys are the column captions
    ''' and whose values are all strings. A template object is built once, with one placeholder per
    ''' column made from the caption, the column index and a "¾" marker. For each row, each
    ''' placeholder is then replaced with that row's escaped value.
    ''' </summary>
    Private Function GetJSONString(ByVal Dt As DataTable) As String
        Dim ColHeaderArray(Dt.Columns.Count - 1) As String

        Dim JSONStr As String = String.Empty

        For i As Integer = 0 To Dt.Columns.Count - 1
            ColHeaderArray(i) = Dt.Columns(i).Caption
            ' Example: captions ID and Name give the template "ID" : "ID0¾","Name" : "Name1¾",
            ' with the trailing comma removed on the next line. The index inside each placeholder
            ' keeps two columns that share a caption apart.
            JSONStr = JSONStr + """" + ColHeaderArray(i) + """ : """ + ColHeaderArray(i) + i.ToString() + "¾"","
        Next

        ' Drops the comma left after the last key-value pair of the template.
        JSONStr = JSONStr.Substring(0, JSONStr.Length - 1)

        Dim sb As StringBuilder = New StringBuilder()
        sb.Append("[")

        For j As Integer = 0 To Dt.Rows.Count - 1
            Dim row As String = JSONStr
            sb.Append("{")
            For k As Integer = 0 To Dt.Columns.Count - 1
                ' Backslashes are escaped before double quotes, so the backslash added for a quote
                ' is not doubled again. Example: the value He said "hi" becomes He said \"hi\"
                ' inside the JSON string.
                row = row.Replace(Dt.Columns(k).Caption + k.ToString() + "¾", Dt.Rows(j)(k).ToString().Replace("\", "\\").Replace("""", "\"""))
            Next
            ' Every object, including the last, is followed by a comma, which is trimmed after the
            ' loop.
            sb.Append(row + "},")
        Next

        ' Rebuilds the builder without its final character, the comma after the last object,
        ' before the closing bracket is added.
        sb = New StringBuilder(sb.ToString().Substring(0, sb.ToString().Length - 1))
        sb.Append("]")

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Resolves a login name to an EmployeeID in two steps. First, the host web service turns the
    ''' name, company and account into an online account ID. Then that ID is matched against the
    ''' Employee table with a parameterised query. No matching row, or a DBNull value, gives an
    ''' empty string.
    ''' </summary>
    Private Function GetEmpID(ByVal strEmail As String, ByVal CompanyName As String, ByVal accountID As String, ByVal objConn As SqlConnection) As String
        Dim sRB As String = String.Empty
        Dim sSQL As String = String.Empty
        Dim EMPID As Object
        Dim cmRB As New SqlCommand
        Try
            Dim wsOnlneActID As String

            Dim BQOHostWebService = New BQOHostWebServices.BQOHostWebServices()
            BQOHostWebService.Credentials = System.Net.CredentialCache.DefaultCredentials
            wsOnlneActID = BQOHostWebService.GetAccountDetailID(strEmail, CompanyName, accountID)

            With cmRB
                .Connection = objConn
                .CommandType = CommandType.Text
            End With

            sSQL = "SELECT EmployeeID FROM Employee WHERE OnlineActID=@OnlineActID;"
            cmRB.CommandText = sSQL
            ' A Nothing account ID from the host is sent as an empty string, so the parameter
            ' always has a value.
            cmRB.Parameters.AddWithValue("@OnlineActID", If(wsOnlneActID, String.Empty))
            ' ExecuteScalar returns the first column of the first row, so if several employees
            ' share the account ID, only one of them is used.
            EMPID = cmRB.ExecuteScalar

            ' Nothing covers the no-row case, and DBNull covers a row whose EmployeeID is null.
            If EMPID Is DBNull.Value Or EMPID Is Nothing Then
                sRB = ""
            Else
                sRB = EMPID.ToString
            End If
        Catch ex As Exception
            ' Any failure, including one from the host service call, reaches the caller of
            ' ValidateUser as an exception rather than a status message.
            Throw ex
        Finally
            cmRB = Nothing
        End Try
        Return sRB
    End Function

    ''' <summary>
    ''' Reads activities for an employee and maps each row into ActivityData. The security flag and
    ''' the time entry security string are assigned on BQClassLibrary.Activity before GetActivity
    ''' runs, so that state is in place when the query is built. When nothing is found or the
    ''' connection cannot open, a single element carrying only a message is returned.
    ''' </summary>
    Public Function GetActivityList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pProjectID As String = "", Optional ByVal pWhereClause As String = "") As System.Collections.Generic.List(Of ActivityData) Implements IBQOService.GetActivityList

        Dim dtReturnTable As New DataTable
        Dim activity As ActivityData
        Dim activityColl As New List(Of ActivityData)
        Dim connStr As String
        Dim cnEntity As SqlConnection
        Dim isSecurityOn As Boolean

        ' With pDecode False, the token is split as it arrives, without URL decoding.
        connStr = ValidateToken(pTokenID, False)
        cnEntity = New SqlConnection(connStr)
        Try
            ' An Open failure, such as one from a token that did not parse, is ignored here. The
            ' State check below turns it into the "Authentication Failed" element.
            cnEntity.Open()
        Catch

        End Try

        If (cnEntity.State = Data.ConnectionState.Open) Then 'Call Entity method, send dataRow value of Credential

            ' Index 0 of the returned array holds the time entry security string and index 1 the
            ' expense log security string. isSecurityOn is filled through the ByRef argument.
            Dim slistOfSecurityCodes As String() = GetSecurityArray(cnEntity, pEmployeeID, isSecurityOn)

            BQClassLibrary.Activity.isSecurityOn = isSecurityOn
            BQClassLibrary.Activity.TESecurity = slistOfSecurityCodes(0)

            dtReturnTable = BQClassLibrary.Activity.GetActivity(cnEntity, pEmployeeID, pLastUpdated, pProjectID, pWhereClause)
            If Not dtReturnTable Is Nothing AndAlso dtReturnTable.Rows.Count > 0 Then
                For Each dr As DataRow In dtReturnTable.Rows
                    activity = New ActivityData
                    activity.ActID = dr("ActivityID").ToString
                    activity.ActDesc = dr("ActivityDescription").ToString

                    ' A value that does not parse leaves ActBillable at zero.
                    Int32.TryParse(dr("ActivityBillable").ToString, activity.ActBillable)

                    activity.Message = String.Empty
                    activityColl.Add(activity)
                Next
                ' The success message goes on the first element only; the rest keep the empty
                ' Message set in the loop.
                activityColl(0).Message = "Collection Retrieved Successfully"
            Else
                activity = New ActivityData
                activity.Message = "No Records found"
                activityColl.Add(activity)
            End If
        Else
            activity = New ActivityData
            activity.Message = "Authentication Failed"
            activityColl.Add(activity)
        End If

        ' Close is called on every path, including when Open failed.
        cnEntity.Close()
        Return activityColl
    End Function

    ''' <summary>
    ''' Follows the GetActivityList flow, but assigns the expense log security string at index 1 to
    ''' BQClassLibrary.Expense before GetExpense runs.
    ''' </summary>
    Public Function GetExpenseList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pProjectID As String = "", Optional ByVal pWhereClause As String = "") As System.Collections.Generic.List(Of ExpenseData) Implements IBQOService.GetExpenseList

        Dim dtReturnTable As New DataTable
        Dim expense As ExpenseData
        Dim expenseColl As New List(Of ExpenseData)
        Dim connStr As String
        Dim cnEntity As SqlConnection
        Dim isSecurityOn As Boolean

        connStr = ValidateToken(pTokenID, False)
        cnEntity = New SqlConnection(connStr)
        Try
            cnEntity.Open()
        Catch

        End Try

        If (cnEntity.State = Data.ConnectionState.Open) Then 'Call Entity method, send dataRow value of Credential

            Dim slistOfSecurityCodes As String() = GetSecurityArray(cnEntity, pEmployeeID, isSecurityOn)

            BQClassLibrary.Expense.isSecurityOn = isSecurityOn
            BQClassLibrary.Expense.ELSecurity = slistOfSecurityCodes(1)

            dtReturnTable = BQClassLibrary.Expense.GetExpense(cnEntity, pEmployeeID, pLastUpdated, pProjectID, pWhereClause)
            If Not dtReturnTable Is Nothing AndAlso dtReturnTable.Rows.Count > 0 Then
                For Each dr As DataRow In dtReturnTable.Rows
                    expense = New ExpenseData

                    expense.ExpID = dr("ExpID").ToString
                    expense.ExpDesc = dr("ExpDescription").ToString

                    ' ExpBillable is parsed as a 16-bit value; text that does not parse leaves it
                    ' at zero.
                    Int16.TryParse(dr("ExpBillable").ToString, expense.ExpBillable)
                    ' Any nonzero Reimbursable value maps to True.
                    expense.ExpReimbursable = (CInt(dr("Reimbursable")) <> 0)

                    expenseColl.Add(expense)
                Next
                expenseColl(0).Message = "Collection Retrieved Successfully"
            Else
                expense = New ExpenseData
                expense.Message = "No Records Found"
                expenseColl.Add(expense)
            End If

        Else
            expense = New ExpenseData
            expense.Message = "Authentication Failed"
            expenseColl.Add(expense)
        End If
        cnEntity.Close()
        Return expenseColl
    End Function

    ''' <summary>
    ''' Follows the same flow, but BQClassLibrary.Project receives both the time entry and the
    ''' expense log security strings before GetProject runs.
    ''' </summary>
    Public Function GetProjectList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As System.Collections.Generic.List(Of ProjectData) Implements IBQOService.GetProjectList

        Dim dtReturnTable As New DataTable
        Dim project As ProjectData
        Dim projectColl As New List(Of ProjectData)
        Dim connStr As String
        Dim cnEntity As SqlConnection
        Dim isSecurityOn As Boolean

        connStr = ValidateToken(pTokenID, False)
        cnEntity = New SqlConnection(connStr)
        Try
            cnEntity.Open()
        Catch

        End Try

        If (cnEntity.State = Data.ConnectionState.Open) Then 'Call Entity method, send dataRow value of Credential
            Dim slistOfSecurityCodes As String() = GetSecurityArray(cnEntity, pEmployeeID, isSecurityOn)

            BQClassLibrary.Project.isSecurityOn = isSecurityOn
            BQClassLibrary.Project.TESecurity = slistOfSecurityCodes(0)
            BQClassLibrary.Project.ELSecurity = slistOfSecurityCodes(1)

            dtReturnTable = BQClassLibrary.Project.GetProject(cnEntity, pEmployeeID, pLastUpdated, pWhereClause)
            If Not dtReturnTable Is Nothing AndAlso dtReturnTable.Rows.Count > 0 Then
                For Each dr As DataRow In dtReturnTable.Rows
                    project = New ProjectData
                    project.ProjID = dr("ProjectID").ToString
                    project.ProjName = dr("ProjectName").ToString
                    project.ClientID = dr("ClientID").ToString
                    ' IsTEProj and IsELProj are copied in their string form, not converted to
                    ' Boolean.
                    project.IsTEProj = dr("IsTEProj").ToString
                    project.IsELProj = dr("IsELProj").ToString
                    project.ProjStreet = dr("ProjectStreet").ToString
                    project.ProjZip = dr("ProjectZip").ToString
                    projectColl.Add(project)
                Next
                projectColl(0).Message = "Collection Retrieved Successfully"
            Else
                project = New ProjectData
                project.Message = "No Records Found"
                projectColl.Add(project)
            End If

        Else
            project = New ProjectData
            project.Message = "Authentication Failed"
            projectColl.Add(project)
        End If
        ' Unlike the sibling methods, this one calls Close only on a connection that is open.
        If (Not cnEntity Is Nothing) And (cnEntity.State = Data.ConnectionState.Open) Then
            cnEntity.Close()
        End If
        Return projectColl
    End Function

    ''' <summary>
    ''' Returns employee rows from BQClassLibrary.Employee.GetEmployee. Unlike the activity, expense
    ''' and project lists, no security array is built before the query.
    ''' </summary>
    Public Function GetEmployeeList(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As System.Collections.Generic.List(Of EmployeeData) Implements IBQOService.GetEmployeeList

        Dim dtReturnTable As New DataTable
        Dim employee As EmployeeData
        Dim employeeColl As New List(Of EmployeeData)
        Dim connStr As String
        Dim cnEntity As SqlConnection

        connStr = ValidateToken(pTokenID, False)
        cnEntity = New SqlConnection(connStr)
        Try
            cnEntity.Open()
        Catch

        End Try

        If (cnEntity.State = Data.ConnectionState.Open) Then 'Call Entity method, send dataRow value of Credential

            dtReturnTable = BQClassLibrary.Employee.GetEmployee(cnEntity, pEmployeeID, pLastUpdated, pWhereClause)
            If Not dtReturnTable Is Nothing AndAlso dtReturnTable.Rows.Count > 0 Then
                For Each dr As DataRow In dtReturnTable.Rows
                    employee = New EmployeeData
                    employee.EmpID = dr("EmployeeID").ToString
                    employee.EmpLName = dr("EmpLName").ToString
                    employee.EmpFName = dr("EmpFName").ToString

                    ' Rates that do not parse become zero instead of failing the row.
                    Decimal.TryParse(dr("EmpBillRate").ToString, employee.EmpBillRate)
                    Decimal.TryParse(dr("EmpCostRate").ToString, employee.EmpCostRate)

                    employeeColl.Add(employee)
                Next
                employeeColl(0).Message = "Collection Retrieved Successfully"
            Else
                employee = New EmployeeData
                employee.Message = "No Records Found"
                employeeColl.Add(employee)
            End If

        Else
            employee = New EmployeeData
            employee.Message = "Authentication Failed"
            employeeColl.Add(employee)
        End If
        cnEntity.Close()
        Return employeeColl
    End Function

    ''' <summary>
    ''' Maps time entry rows into TimeEntryData with a different conversion per column. GUID and
    ''' Boolean columns are cast directly, so an unexpected value throws. Numeric and date columns
    ''' use TryParse, which falls back to zero or DateTime.MinValue.
    ''' </summary>
    Public Function GetTimeEntry(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As System.Collections.Generic.List(Of TimeEntryData) Implements IBQOService.GetTimeEntry

        Dim dtReturnTable As New DataTable
        Dim timeEntry As TimeEntryData
        Dim timeEntryColl As New List(Of TimeEntryData)
        Dim connStr As String
        Dim cnEntity As SqlConnection

        connStr = ValidateToken(pTokenID, False)
        cnEntity = New SqlConnection(connStr)
        Try
            cnEntity.Open()
        Catch

        End Try

        If (cnEntity.State = Data.ConnectionState.Open) Then 'Call Entity method, send dataRow value of Credential
            dtReturnTable = BQClassLibrary.TimeEntry.GetTimeEntry(cnEntity, pEmployeeID, pLastUpdated, pWhereClause)

            If Not dtReturnTable Is Nothing AndAlso dtReturnTable.Rows.Count > 0 Then

                For Each dr As DataRow In dtReturnTable.Rows
                    timeEntry = New TimeEntryData

                    timeEntry.TEID = CType(dr("TEID"), Guid)
                    timeEntry.EmployeeID = dr("EmployeeID").ToString
                    timeEntry.ProjectID = dr("ProjectID").ToString
                    timeEntry.ActivityID = dr("ActivityID").ToString
                    Decimal.TryParse(dr("TEHours").ToString, timeEntry.TEHours)
                    timeEntry.TEDescription = dr("TEDescription").ToString
                    DateTime.TryParse(dr("TEDate").ToString, timeEntry.TEDate)

                    ' SpecifyKind marks the parsed date as UTC without moving its clock time. A
                    ' value read as 09:00 is therefore sent as 09:00 UTC.
                    timeEntry.TEDate = DateTime.SpecifyKind(timeEntry.TEDate, DateTimeKind.Utc)

                    timeEntry.TEBill = CType(dr("TEBill"), Boolean)
                    timeEntry.TEOT = CType(dr("TEOT"), Boolean)
                    ' The TEPosted column feeds IsApproved, while the ApprovalStatus column fills
                    ' TEApprovalStatus separately.
                    Int32.TryParse(dr("TEPosted").ToString, timeEntry.IsApproved)
                    timeEntry.TEBillStatus = dr("TEBillStatus").ToString
                    Int32.TryParse(dr("ApprovalStatus").ToString, timeEntry.TEApprovalStatus)
                    ' The stored memo passes through CRTF2Text before being sent. The save methods
                    ' compare the client's memo against this same conversion to decide whether to
                    ' overwrite the stored one.
                    timeEntry.TEMemo = CRTF2Text(dr("TEMemo").ToString)
                    Int32.TryParse(dr("HasLinkedFiles").ToString, timeEntry.HasLinkedFiles)
                    timeEntry.TEApprovedBy = dr("ApprovedBy").ToString
                    Decimal.TryParse(dr("aHours").ToString, timeEntry.AHours)

                    timeEntryColl.Add(timeEntry)
                Next
                timeEntryColl(0).Message = "Collection Retrieved Successfully"
            Else
                timeEntry = New TimeEntryData
                timeEntry.Message = "No Records Found"
                timeEntryColl.Add(timeEntry)
            End If
        Else
            timeEntry = New TimeEntryData
            timeEntry.Message = "Authentication Failed"
            timeEntryColl.Add(timeEntry)
        End If
        cnEntity.Close()
        Return timeEntryColl
    End Function

    ''' <summary>
    ''' Applies the GetTimeEntry pattern to expense log rows. ELDate is also marked UTC without
    ''' shifting its clock time.
    ''' </summary>
    Public Function GetExpenseLog(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLastUpdated As String, Optional ByVal pWhereClause As String = "") As System.Collections.Generic.List(Of ExpenseLogData) Implements IBQOService.GetExpenseLog
        Dim dtReturnTable As New DataTable
        Dim expenseLog As ExpenseLogData
        Dim expenseLogColl As New List(Of ExpenseLogData)
        Dim connStr As String
        Dim cnEntity As SqlConnection

        connStr = ValidateToken(pTokenID, False)
        cnEntity = New SqlConnection(connStr)
        Try
            cnEntity.Open()
        Catch

        End Try

        If (cnEntity.State = Data.ConnectionState.Open) Then 'Call Entity method, send dataRow value of Credential
            dtReturnTable = BQClassLibrary.ExpenseLog.GetExpenseLog(cnEntity, pEmployeeID, pLastUpdated, pWhereClause)

            If Not dtReturnTable Is Nothing AndAlso dtReturnTable.Rows.Count > 0 Then
                For Each dr As DataRow In dtReturnTable.Rows
                    expenseLog = New ExpenseLogData

                    expenseLog.ELID = CType(dr("ELID"), Guid)
                    Date.TryParse(dr("ELDate").ToString, expenseLog.ELDate)
                    expenseLog.ELDate = DateTime.SpecifyKind(expenseLog.ELDate, DateTimeKind.Utc)
                    expenseLog.EmployeeID = dr("EmployeeID").ToString
                    expenseLog.ProjectID = dr("ProjectID").ToString
                    expenseLog.ExpID = dr("ExpID").ToString
                    Decimal.TryParse(dr("ELUnits").ToString, expenseLog.ELUnits)
                    Decimal.TryParse(dr("ELCost").ToString, expenseLog.ELCost)
                    Decimal.TryParse(dr("ELCostAmt").ToString, expenseLog.ELCostAmt)
                    Decimal.TryParse(dr("ELMarkup").ToString, expenseLog.ELMarkup)
                    Decimal.TryParse(dr("ELChgAmt").ToString, expenseLog.ELChgAmt)
                    expenseLog.ELDescription = dr("ELDescription").ToString
                    ' ELbillable and Reimbursable become True for any nonzero value; CInt needs
                    ' both columns to hold numbers.
                    expenseLog.ELBillable = (CInt(dr("ELbillable")) <> 0)
                    Int32.TryParse(dr("ELPosted").ToString, expenseLog.IsApproved)
                    ' ELBillStatus is filled from the ELBilled column.
                    expenseLog.ELBillStatus = dr("ELBilled").ToString
                    Int32.TryParse(dr("ApprovalStatus").ToString, expenseLog.ELApprovalStatus)
                    expenseLog.ELMemo = CRTF2Text(dr("ELMemo").ToString)
                    Int32.TryParse(dr("HasLinkedFiles").ToString, expenseLog.HasLinkedFiles)
                    expenseLog.ELApprovedBy = dr("ApprovedBy").ToString
                    expenseLog.ELReimbursable = (CInt(dr("Reimbursable")) <> 0)

                    expenseLogColl.Add(expenseLog)
                Next
                expenseLogColl(0).Message = "Collection Retrieved Successfully"
            Else
                expenseLog = New ExpenseLogData
                expenseLog.Message = "No Records Found"
                expenseLogColl.Add(expenseLog)
            End If
        Else
            expenseLog = New ExpenseLogData
            expenseLog.Message = "Authentication Failed"
            expenseLogColl.Add(expenseLog)
        End If
        cnEntity.Close()
        Return expenseLogColl
    End Function

    ''' <summary>
    ''' Applies a batch of time entry changes and returns one ReturnStatus per processed entry. An
    ''' entry flagged ToBeDeleted is deleted. Otherwise, a row count on its TEID decides between
    ''' insert and update. A single BQClassLibrary TimeEntry object is created once and reused for
    ''' every entry, with its fields reassigned per entry.
    ''' </summary>
    Public Function SaveTimeEntryData(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pTimeEntryList As System.Collections.Generic.List(Of SaveTimeEntry)) As System.Collections.Generic.List(Of ReturnStatus) Implements IBQOService.SaveTimeEntryData
        Dim connStr As String
        Dim cnEntity As SqlConnection
        Dim sSQL As String
        Dim cm As SqlCommand
        ' Starts at 12 and is replaced by getWebSuiteVersion once the connection is open. Values
        ' above 12 add the income and expense account IDs below.
        Dim webSuiteVersion As Integer = 12

        Dim returnStatusColl As New List(Of ReturnStatus)

        connStr = ValidateToken(pTokenID, False)
        cnEntity = New SqlConnection(connStr)

        Try
            ' An Open failure is swallowed. The State check then adds a single "Authentication
            ' Failed" status and processes no entries.
            cnEntity.Open()
        Catch ex As Exception

        End Try
        cm = New SqlCommand()

        If (cnEntity.State = Data.ConnectionState.Open) Then

            With cm
                .Connection = cnEntity
                .CommandType = CommandType.Text
            End With

            webSuiteVersion = getWebSuiteVersion(cnEntity)

            ' The TimeEntry object is bound to this connection and web suite version for the whole
            ' batch.
            Dim te As New BQClassLibrary.BQTimeEntry.TimeEntry(cnEntity, BQClassLibrary.BQTimeEntry.DataBaseType.SqlServer, webSuiteVersion)

            Dim strMemo As String
            strMemo = String.Empty

            Dim returnStatus As ReturnStatus

            For i As Integer = 0 To pTimeEntryList.Count - 1

                ' A delete needs only the TEID. The status message is whatever DeleteTimeEntry
                ' left in ReturnMessage.
                If pTimeEntryList(i).ToBeDeleted Then
                    te.TEID = pTimeEntryList(i).TEID.ToString()
                    te.DeleteTimeEntry()
                    returnStatus = New ReturnStatus
                    returnStatus.ID = pTimeEntryList(i).TEID
                    returnStatus.Message = te.ReturnMessage
                    returnStatusColl.Add(returnStatus)
                Else

                    ' An entry whose ID string is empty or equals the literal compared below is
                    ' skipped without a status. The result list can therefore hold fewer items
                    ' than the input list.
                    If pTimeEntryList(i).TEID.ToString() = "" Then
                        Continue For
                    ElseIf pTimeEntryList(i).TEID.ToString = "00000000-0000-0000-0000-000000000000" Then
                        Continue For
                    End If

                    sSQL = "SELECT Count(*) FROM TimeEntry "
                    sSQL = sSQL & "WHERE (TEID = '" & pTimeEntryList(i).TEID.ToString() & "');"
                    cm.CommandText = sSQL

                    Dim insertSuccessful As Boolean
                    Dim updateSuccessful As Boolean

                    ' The count is compared with "0" through late-bound conversion. Zero means the
                    ' ID is new and the entry is inserted; any other count means it is updated.
                    If cm.ExecuteScalar() = "0" Then 'create new time entry

                        te.TEID = pTimeEntryList(i).TEID.ToString()
                        ' The employee ID arrives in the URL-encoded form ValidateUser returned
                        ' and is decoded here.
                        te.EmployeeID = HttpUtility.UrlDecode(pTimeEntryList(i).EmployeeID)
                        te.ProjectID = pTimeEntryList(i).ProjectID
                        te.ActivityID = pTimeEntryList(i).ActivityID
                        te.Description = pTimeEntryList(i).TEDescription
                        te.TEHours = pTimeEntryList(i).TEHours
                        te.aHours = pTimeEntryList(i).AHours
                        ' fp_ConvertToSourceDate snaps the client's date to midnight, rounding
                        ' afternoon times to the next day.
                        te.TEDate = fp_ConvertToSourceDate(pTimeEntryList(i).TEDate)
                        ' In Visual Basic, CInt of a Boolean gives -1 for True and 0 for False, so
                        ' a billable entry sets Billable to -1.
                        te.Billable = CInt(pTimeEntryList(i).TEBill)
                        te.IsOverTime = pTimeEntryList(i).TEOT
                        ' New time entries show their memo on the invoice and not on the journal.
                        ' The update path does not assign these flags.
                        te.ShowMemoOnInvoice = True
                        te.ShowMemoOnJournal = False

                        ' The related employee, project and activity rows are loaded into the
                        ' TimeEntry object before the insert. Their IDs have single quotes doubled
                        ' because they are concatenated into the query text.
                        te.EmployeeTable = te.GetDataTable(cnEntity, "SELECT Employee.* FROM Employee WHERE Employee.EmployeeID='" & Replace(te.EmployeeID, "'", "''") & "'", CType(QueryType.QueryString, Int16), CType(UsingDataSet.UseSENTable, Int16), 0, True)
                        te.ProjectTable = te.GetDataTable(cnEntity, "SELECT Project.* FROM Project WHERE Project.ProjectID='" & Replace(te.ProjectID, "'", "''") & "'", CType(QueryType.QueryString, Int16), CType(UsingDataSet.UseSENTable, Int16), 0, True)
                        te.ActivityTable = te.GetDataTable(cnEntity, "SELECT Activity.* FROM Activity WHERE Activity.ActivityID='" & Replace(te.ActivityID, "'", "''") & "'", CType(QueryType.QueryString, Int16), CType(UsingDataSet.UseSENTable, Int16), 0, True)
                        ' Above version 12, the activity's income and expense account IDs are
                        ' copied onto the entry. Concatenating with "" turns a DBNull column into
                        ' an empty string.
                        If webSuiteVersion > 12 AndAlso te.ActivityTable IsNot Nothing AndAlso te.ActivityTable.Rows.Count > 0 Then
                            te.IncomeAccountID = te.ActivityTable.Rows(0)("IncomeAccountID") & ""
                            te.ExpenseAccountID = te.ActivityTable.Rows(0)("ExpenseAccountID") & ""
                        End If
                        ' An approval status that does not parse sets ApprovalStatus to zero.
                        Integer.TryParse(pTimeEntryList(i).TEApprovalStatus.ToString, te.ApprovalStatus)
                        te.Memo = pTimeEntryList(i).TEMemo
                        ' InsertTimeEntry returns only a Boolean, so a failed insert is reported
                        ' with a fixed message rather than its cause.
                        insertSuccessful = te.InsertTimeEntry()

                        returnStatus = New ReturnStatus
                        returnStatus.ID = pTimeEntryList(i).TEID

                        'For cases where insertion succeeds
                        If insertSuccessful Then
                            returnStatus.Message = "Inserted Successfully"
                        Else
                            returnStatus.Message = "Error inserting Time Entry"
                        End If
                        returnStatusColl.Add(returnStatus)

                    Else

                        te.TEID = pTimeEntryList(i).TEID.ToString()
                        ' Loads the stored entry into te, so that BillStatus, aHours, ActivityID
                        ' and Memo read below reflect the datafile rather than the previous entry.
                        te.GetTimeEntryDetails("")
                        Dim canUpdate As Boolean = True
                        'if status is billed; dont change it. get billed status. if P; Posted Status; dont update
                        If Not String.IsNullOrEmpty(te.BillStatus) AndAlso te.BillStatus.ToUpper.Equals("P") Then
                            strMemo = "A billed time entry cannot be updated."
                            canUpdate = False
                        End If

                        ' These values are captured before the client's values replace them.
                        ' oldHours is handed to UpdateTimeEntry, and oldActID decides whether
                        ' account and tax data are refreshed.
                        Dim oldHours As Double = te.aHours
                        Dim oldActID As String = te.ActivityID
                        updateSuccessful = False

                        If canUpdate Then
                            te.EmployeeID = HttpUtility.UrlDecode(pTimeEntryList(i).EmployeeID)
                            te.ProjectID = pTimeEntryList(i).ProjectID
                            te.ActivityID = pTimeEntryList(i).ActivityID
                            te.Description = pTimeEntryList(i).TEDescription
                            te.TEHours = pTimeEntryList(i).TEHours
                            te.aHours = pTimeEntryList(i).AHours
                            te.TEDate = fp_ConvertToSourceDate(pTimeEntryList(i).TEDate)
                            te.Billable = CInt(pTimeEntryList(i).TEBill)
                            te.IsOverTime = pTimeEntryList(i).TEOT

                            te.EmployeeTable = te.GetDataTable(cnEntity, "SELECT Employee.* FROM Employee WHERE Employee.EmployeeID='" & Replace(te.EmployeeID, "'", "''") & "'", CType(QueryType.QueryString, Int16), CType(UsingDataSet.UseSENTable, Int16), 0, True)
                            te.ProjectTable = te.GetDataTable(cnEntity, "SELECT Project.* FROM Project WHERE Project.ProjectID='" & Replace(te.ProjectID, "'", "''") & "'", CType(QueryType.QueryString, Int16), CType(UsingDataSet.UseSENTable, Int16), 0, True)
                            te.ActivityTable = te.GetDataTable(cnEntity, "SELECT Activity.* FROM Activity WHERE Activity.ActivityID='" & Replace(te.ActivityID, "'", "''") & "'", CType(QueryType.QueryString, Int16), CType(UsingDataSet.UseSENTable, Int16), 0, True)
                            ' Account IDs, tax rates and the Other fields are refreshed from the
                            ' activity only when the activity changed and the version is above 12.
                            ' A DBNull tax rate becomes 0, and a DBNull Other field becomes an
                            ' empty string.
                            If webSuiteVersion > 12 AndAlso pTimeEntryList(i).ActivityID <> oldActID AndAlso te.ActivityTable IsNot Nothing AndAlso te.ActivityTable.Rows.Count > 0 Then
                                te.IncomeAccountID = te.ActivityTable.Rows(0)("IncomeAccountID") & ""
                                te.ExpenseAccountID = te.ActivityTable.Rows(0)("ExpenseAccountID") & ""

                                If Not IsDBNull(te.ActivityTable.Rows(0)("Tax1_Rate")) Then
                                    te.Tax1 = CType(te.ActivityTable.Rows(0)("Tax1_Rate"), Double)
                                Else
                                    te.Tax1 = 0.0
                                End If

                                If Not IsDBNull(te.ActivityTable.Rows(0)("Tax2_Rate")) Then
                                    te.Tax2 = CType(te.ActivityTable.Rows(0)("Tax2_Rate"), Double)
                                Else
                                    te.Tax2 = 0.0
                                End If

                                If Not IsDBNull(te.ActivityTable.Rows(0)("Tax3_Rate")) Then
                                    te.Tax3 = CType(te.ActivityTable.Rows(0)("Tax3_Rate"), Double)
                                Else
                                    te.Tax3 = 0.0
                                End If

                                If Not IsDBNull(te.ActivityTable.Rows(0)("Other1")) Then
                                    te.Other1 = CType(te.ActivityTable.Rows(0)("Other1"), String)
                                Else
                                    te.Other1 = ""
                                End If

                                If Not IsDBNull(te.ActivityTable.Rows(0)("Other2")) Then
                                    te.Other2 = CType(te.ActivityTable.Rows(0)("Other2"), String)
                                Else
                                    te.Other2 = ""
                                End If

                                If Not IsDBNull(te.ActivityTable.Rows(0)("Other3")) Then
                                    te.Other3 = CType(te.ActivityTable.Rows(0)("Other3"), String)
                                Else
                                    te.Other3 = ""
                                End If
                            End If
                            Integer.TryParse(pTimeEntryList(i).TEApprovalStatus.ToString, te.ApprovalStatus)
                            Dim oldMemo As String = CRTF2Text(te.Memo)
                            ' The memo is replaced only when the client's text differs from the
                            ' stored memo's plain-text form, compared both as is and with carriage
                            ' returns turned into line feeds. Example: a stored memo of "a", CR,
                            ' "b" matches a client memo of "a", LF, "b", so the stored memo is
                            ' kept.
                            If Not (oldMemo = pTimeEntryList(i).TEMemo OrElse oldMemo.Replace(vbCr, vbLf) = pTimeEntryList(i).TEMemo) Then
                                te.Memo = pTimeEntryList(i).TEMemo
                            End If
                            updateSuccessful = te.UpdateTimeEntry(oldHours)
                        End If

                        returnStatus = New ReturnStatus
                        returnStatus.ID = pTimeEntryList(i).TEID

                        ' A blocked or failed update reports the billed message if one was set,
                        ' otherwise a generic error. strMemo is then reset so the billed text does
                        ' not carry into the next entry's status.
                        If canUpdate AndAlso updateSuccessful Then
                            returnStatus.Message = "Updated Successfully"
                        Else
                            If Not strMemo.Equals(String.Empty) Then
                                returnStatus.Message = strMemo
                                strMemo = String.Empty
                            Else
                                returnStatus.Message = "Error in updating Time Entry"
                            End If
                        End If

                        returnStatusColl.Add(returnStatus)
                    End If
                End If
            Next
        Else
            ' When the connection did not open, the list holds this single status with only
            ' Message set.
            returnStatusColl.Add(New ReturnStatus With {.Message = "Authentication Failed"})
        End If
        cm = Nothing
        cnEntity.Close()
        Return returnStatusColl
    End Function

    ''' <summary>
    ''' Expense counterpart of SaveTimeEntryData, with the same delete, skip, insert-or-update and
    ''' billed-check flow and one ExpenseEntry object for the whole batch. It also derives the cost
    ''' per unit from the total cost and the units. On insert, it fills in the markup from the
    ''' expense record when the client sends none.
    ''' </summary>
    Public Function SaveExpenseEntryData(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pExpenseEntryList As System.Collections.Generic.List(Of SaveExpenseEntry)) As System.Collections.Generic.List(Of ReturnStatus) Implements IBQOService.SaveExpenseEntryData
        Dim connStr As String
        Dim cnEntity As SqlConnection
        Dim sSQL As String
        Dim cm As SqlCommand
        Dim webSuiteVersion As Integer = 12
        Dim returnStatusColl As New List(Of ReturnStatus)

        connStr = ValidateToken(pTokenID, False)
        cnEntity = New SqlConnection(connStr)

        Try
            cnEntity.Open()
        Catch ex As Exception

        End Try
        cm = New SqlCommand()

        If (cnEntity.State = Data.ConnectionState.Open) Then
            With cm
                .Connection = cnEntity
                .CommandType = CommandType.Text
            End With

            webSuiteVersion = getWebSuiteVersion(cnEntity)

            Dim el As New BQClassLibrary.BQExpenseLog.ExpenseEntry(cnEntity, BQClassLibrary.BQExpenseLog.DataBaseType.SqlServer, webSuiteVersion)

            Dim strMemo As String
            strMemo = String.Empty
            Dim returnStatus As ReturnStatus

            For i As Integer = 0 To pExpenseEntryList.Count - 1

                If pExpenseEntryList(i).ToBeDeleted Then
                    el.ELID = pExpenseEntryList(i).ELID.ToString()
                    el.DeleteExpenseEntry()
                    returnStatus = New ReturnStatus
                    returnStatus.ID = pExpenseEntryList(i).ELID
                    returnStatus.Message = el.ReturnMessage
                    returnStatusColl.Add(returnStatus)
                Else
                    If pExpenseEntryList(i).ELID.ToString() = "" Then
                        Continue For
                    ElseIf pExpenseEntryList(i).ELID.ToString() = "00000000-0000-0000-0000-000000000000" Then
                        Continue For
                    End If

                    sSQL = "SELECT Count(*) FROM ExpenseLog "
                    sSQL = sSQL & " WHERE (ELID=  '" & pExpenseEntryList(i).ELID.ToString() & "');"
                    cm.CommandText = sSQL

                    Dim insertSuccessful As Boolean
                    Dim updateSuccessful As Boolean

                    If cm.ExecuteScalar() = "0" Then 'create new expense entry 
                        el.ELID = pExpenseEntryList(i).ELID.ToString()
                        el.EmployeeID = HttpUtility.UrlDecode(pExpenseEntryList(i).EmployeeID)
                        el.ProjectID = pExpenseEntryList(i).ProjectID
                        el.ExpenseID = pExpenseEntryList(i).ExpID
                        el.Description = pExpenseEntryList(i).ELDescription
                        ' The raw date set here is replaced on the next line by its
                        ' midnight-snapped form.
                        el.ELDate = pExpenseEntryList(i).ELDate
                        el.ELDate = fp_ConvertToSourceDate(pExpenseEntryList(i).ELDate)
                        ' Units that do not parse become zero, which the cost calculation below
                        ' treats as one unit.
                        Decimal.TryParse(pExpenseEntryList(i).ELUnits.ToString, el.Units)
                        '=========================================================
                        ' Recalculate Cost per unit
                        '=========================================================
                        Dim cCostAmt As Decimal = 0
                        Dim cCost As Decimal = 0
                        Dim cUnits As Decimal = 0

                        cUnits = el.Units
                        If cUnits = 0 Then
                            cUnits = 1
                        End If
                        Decimal.TryParse(pExpenseEntryList(i).ELCostAmt.ToString, cCostAmt)

                        If cCostAmt > 0 AndAlso cUnits > 0 Then
                            ' Example: a cost amount of 50 over 4 units gives a unit cost of 12.5.
                            ' With 0 units the divisor becomes 1, so the unit cost is 50. A cost
                            ' amount of zero or less leaves the unit cost at 0.
                            cCost = cCostAmt / cUnits
                        End If
                        ' Only the per-unit cost is set on the entry; the client's ELCostAmt is
                        ' used only in this division.
                        el.ELCost = CDbl(cCost)

                        Decimal.TryParse(pExpenseEntryList(i).ELMarkup.ToString, el.Markup)
                        el.Billable = CInt(pExpenseEntryList(i).ELBillable)
                        el.ShowMemoOnInvoice = True
                        el.ShowMemoOnJournal = False

                        el.EmployeeTable = el.GetDataTable(cnEntity, "SELECT Employee.* FROM Employee WHERE Employee.EmployeeID='" & Replace(el.EmployeeID, "'", "''") & "'", CType(QueryType.QueryString, Int16), CType(UsingDataSet.UseSENTable, Int16), 0, True)
                        el.ProjectTable = el.GetDataTable(cnEntity, "SELECT Project.* FROM Project WHERE Project.ProjectID='" & Replace(el.ProjectID, "'", "''") & "'", CType(QueryType.QueryString, Int16), CType(UsingDataSet.UseSENTable, Int16), 0, True)
                        el.ExpenseTable = el.GetDataTable(cnEntity, "SELECT Expense.* FROM Expense WHERE Expense.ExpID='" & Replace(el.ExpenseID, "'", "''") & "'", CType(QueryType.QueryString, Int16), CType(UsingDataSet.UseSENTable, Int16), 0, True)
                        If webSuiteVersion > 12 AndAlso el.ExpenseTable IsNot Nothing AndAlso el.ExpenseTable.Rows.Count > 0 Then
                            el.IncomeAccountID = el.ExpenseTable.Rows(0)("IncomeAccountID") & ""
                            el.ExpenseAccountID = el.ExpenseTable.Rows(0)("ExpenseAccountID") & ""
                        End If

                        ' Markup comes from the expense record's ExpMarkup only on insert, only
                        ' when the client sent zero, and only when the record holds a positive,
                        ' non-null value.
                        If el.Markup = 0 AndAlso el.ExpenseTable IsNot Nothing AndAlso el.ExpenseTable.Rows.Count > 0 Then
                            If Not IsDBNull(el.ExpenseTable.Rows(0)("ExpMarkup")) AndAlso el.ExpenseTable.Rows(0)("ExpMarkup") > 0 Then
                                el.Markup = el.ExpenseTable.Rows(0)("ExpMarkup")
                            End If
                        End If

                        Integer.TryParse(pExpenseEntryList(i).ELApprovalStatus.ToString, el.ApprovalStatus)

                        el.Memo = pExpenseEntryList(i).ELMemo
                        ' CInt gives -1 for a reimbursable entry and 0 otherwise, matching the
                        ' conversion used for Billable.
                        el.Reimbursable = CInt(pExpenseEntryList(i).ELReimbursable)
                        insertSuccessful = el.InsertExpenseLog()

                        returnStatus = New ReturnStatus
                        returnStatus.ID = pExpenseEntryList(i).ELID

                        'For cases where insertion succeeds
                        If insertSuccessful Then
                            returnStatus.Message = "Inserted Successfully"
                        Else
                            returnStatus.Message = "Error inserting Time Entry"
                        End If
                        returnStatusColl.Add(returnStatus)
                    Else

                        el.ELID = pExpenseEntryList(i).ELID.ToString()
                        el.GetExpenseEntryDetails("")
                        Dim canUpdate As Boolean = True
                        ' An ELBilled value of "P" in any letter case blocks the update, as
                        ' BillStatus does for time entries.
                        If Not String.IsNullOrEmpty(el.ELBilled) AndAlso el.ELBilled.ToUpper.Equals("P") Then
                            strMemo = "A billed expense entry cannot be updated."
                            canUpdate = False
                        End If
                        updateSuccessful = False

                        ' oldExpID is read from the loaded record before the client's ExpID
                        ' replaces it. It limits the account ID refresh to entries whose expense
                        ' item changed.
                        Dim oldExpID As String = el.ExpenseID
                        If canUpdate Then
                            el.EmployeeID = HttpUtility.UrlDecode(pExpenseEntryList(i).EmployeeID)
                            el.ProjectID = pExpenseEntryList(i).ProjectID
                            el.ExpenseID = pExpenseEntryList(i).ExpID
                            el.Description = pExpenseEntryList(i).ELDescription
                            el.ELDate = fp_ConvertToSourceDate(pExpenseEntryList(i).ELDate)
                            Decimal.TryParse(pExpenseEntryList(i).ELUnits.ToString, el.Units)
                            '=========================================================
                            ' Recalculate Cost per unit
                            '=========================================================
                            Dim cCostAmt As Decimal = 0
                            Dim cCost As Decimal = 0
                            Dim cUnits As Decimal = 0

                            cUnits = el.Units
                            If cUnits = 0 Then
                                cUnits = 1
                            End If
                            Decimal.TryParse(pExpenseEntryList(i).ELCostAmt.ToString, cCostAmt)
                            If cCostAmt > 0 AndAlso cUnits > 0 Then
                                ' Uses the same unit-cost rule as the insert path: zero units
                                ' count as one, and a non-positive cost amount gives 0.
                                cCost = cCostAmt / cUnits
                            End If
                            el.ELCost = CDbl(cCost)

                            ' Markup is not assigned on the update path.
                            el.Billable = CInt(pExpenseEntryList(i).ELBillable)

                            el.EmployeeTable = el.GetDataTable(cnEntity, "Select Employee.* from Employee WHERE Employee.EmployeeID='" & Replace(el.EmployeeID, "'", "''") & "'", CType(QueryType.QueryString, Int16), CType(UsingDataSet.UseSENTable, Int16), 0, True)
                            el.ProjectTable = el.GetDataTable(cnEntity, "Select Project.* from Project WHERE Project.ProjectID='" & Replace(el.ProjectID, "'", "''") & "'", CType(QueryType.QueryString, Int16), CType(UsingDataSet.UseSENTable, Int16), 0, True)
                            el.ExpenseTable = el.GetDataTable(cnEntity, "Select Expense.* from Expense WHERE Expense.ExpID='" & Replace(el.ExpenseID, "'", "''") & "'", CType(QueryType.QueryString, Int16), CType(UsingDataSet.UseSENTable, Int16), 0, True)
                            If webSuiteVersion > 12 AndAlso pExpenseEntryList(i).ExpID <> oldExpID AndAlso el.ExpenseTable IsNot Nothing AndAlso el.ExpenseTable.Rows.Count > 0 Then
                                el.IncomeAccountID = el.ExpenseTable.Rows(0)("IncomeAccountID") & ""
                                el.ExpenseAccountID = el.ExpenseTable.Rows(0)("ExpenseAccountID") & ""
                            End If

                            Integer.TryParse(pExpenseEntryList(i).ELApprovalStatus.ToString, el.ApprovalStatus)
                            Dim oldMemo As String = CRTF2Text(el.Memo)
                            If Not (oldMemo = pExpenseEntryList(i).ELMemo OrElse oldMemo.Replace(vbCr, vbLf) = pExpenseEntryList(i).ELMemo) Then
                                el.Memo = pExpenseEntryList(i).ELMemo
                            End If
                            el.Reimbursable = CInt(pExpenseEntryList(i).ELReimbursable)

                            ' Unlike the time entry update, no previous value is passed to
                            ' UpdateExpenseEntry.
                            updateSuccessful = el.UpdateExpenseEntry()
                        End If
                        returnStatus = New ReturnStatus
                        returnStatus.ID = pExpenseEntryList(i).ELID

                        If canUpdate AndAlso updateSuccessful Then
                            returnStatus.Message = "Updated Successfully"
                        Else
                            If Not strMemo.Equals(String.Empty) Then
                                returnStatus.Message = strMemo
                                strMemo = String.Empty
                            Else
                                returnStatus.Message = "Error in updating Time Entry"
                            End If
                        End If

                        returnStatusColl.Add(returnStatus)
                    End If
                End If
            Next
        Else
            returnStatusColl.Add(New ReturnStatus With {.Message = "Authentication Failed"})
        End If
        cm = Nothing
        cnEntity.Close()
        Return returnStatusColl
    End Function

    ''' <summary>
    ''' Returns the bytes of a linked file found by its LinkedFileID. Problems are returned as short
    ''' ISO-8859-1 text streams rather than faults: no stored path, a path that does not exist, or
    ''' an exception while reading. The content type is set to image/jpeg on the read path, whatever
    ''' the file holds.
    ''' </summary>
    Public Function DownloadFile(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal pLinkedFileID As String, ByVal pBaseUrl As String) As System.IO.Stream Implements IBQOService.DownloadFile
        Dim connStr As String
        Dim cnEntity As SqlConnection
        Dim filePath As String

        connStr = ValidateToken(pTokenID, False)
        cnEntity = New SqlConnection(connStr)
        Try
            cnEntity.Open()
        Catch
        End Try

        ' The path lookup runs whether or not Open succeeded, and the connection is closed before
        ' any file work starts.
        filePath = BQClassLibrary.GlobalProc.GetAttachementFilePath(pLinkedFileID, cnEntity)
        cnEntity.Close()
        If Not String.IsNullOrEmpty(filePath) Then
            Dim dnFile As System.IO.FileInfo = New System.IO.FileInfo(filePath)

            If Not dnFile.Exists Then
                Dim fileEncoding As Encoding = Encoding.GetEncoding("ISO-8859-1")
                Dim outByteString As Byte() = fileEncoding.GetBytes("File not found")
                Return New MemoryStream(outByteString)
            End If
            Try
                Dim bytes As Integer
                Dim byteBuffer As Byte()

                Dim fs As FileStream
                Dim fileLength As Integer
                System.ServiceModel.Web.WebOperationContext.Current.OutgoingResponse.ContentType = "image/jpeg"

                fs = New FileStream(filePath, FileMode.Open)
                fileLength = CInt(fs.Length)
                System.ServiceModel.Web.WebOperationContext.Current.OutgoingResponse.ContentLength = fileLength
                ' The buffer covers the whole file, whose length has been cast to Integer.
                byteBuffer = New Byte((fileLength) - 1) {}

                Dim bytesRead As Integer = 0
                bytes = fs.Read(byteBuffer, bytesRead, (fileLength - bytesRead))
                ' Read may return fewer bytes than requested, so it is repeated at the advancing
                ' offset until it returns 0. Once the buffer is full, the requested count is 0 and
                ' the loop ends.
                Do While bytes > 0
                    bytesRead = (bytesRead + bytes)
                    bytes = fs.Read(byteBuffer, bytesRead, (fileLength - bytesRead))
                Loop

                fs.Close()

                ' The stream wraps the filled buffer after the file is closed, so the FileStream
                ' is not held while the response is sent.
                Return New System.IO.MemoryStream(byteBuffer)
            Catch ex As Exception
                ' The exception message and, when present, the inner exception's message are
                ' joined with a marker line and sent as the stream body.
                Dim errorText As String = "Error " & ex.Message
                If ex.InnerException IsNot Nothing Then
                    errorText = errorText & Environment.NewLine & " ---IE ---" & ex.InnerException.Message
                End If
                Return New MemoryStream(Encoding.GetEncoding("ISO-8859-1").GetBytes(errorText))
            End Try
        Else
            Dim fileEncoding As Encoding = Encoding.GetEncoding("ISO-8859-1")
            Dim outByteString As Byte() = fileEncoding.GetBytes("No file path saved in datafile")
            Return New MemoryStream(outByteString)
        End If

    End Function

    ''' <summary>
    ''' Lists the LinkedFiles rows attached to one record, using the same first-element-message
    ''' convention as the other list methods.
    ''' </summary>
    Public Function GetLinkedFiles(ByVal pTokenID As String, ByVal pEmployeeID As String, ByVal plinkedRecordID As String) As System.Collections.Generic.List(Of LinkedFile) Implements IBQOService.GetLinkedFiles
        Dim dtReturnTable As New DataTable
        Dim fileEntry As LinkedFile
        Dim linkedFileColl As New List(Of LinkedFile)
        Dim connStr As String
        Dim cnEntity As SqlConnection

        connStr = ValidateToken(pTokenID, False)
        cnEntity = New SqlConnection(connStr)
        Try
            cnEntity.Open()
        Catch

        End Try

        If (cnEntity.State = Data.ConnectionState.Open) Then 'Call Entity method, send dataRow value of Credential
            Dim strSQL As String

            ' LinkedRecordID is stored in braced form, so the caller passes the bare ID and the
            ' braces are added here. Single quotes are doubled because the value is concatenated
            ' into the SQL text.
            strSQL = "SELECT LinkedFileID,LinkedRecordID,FileURL,Description,LastUpdated FROM LinkedFiles WHERE LinkedRecordID='{" + Replace(plinkedRecordID, "'", "''") + "}'"
            dtReturnTable = BQClassLibrary.GlobalProc.gf_GetDataTableSQL(strSQL, cnEntity)

            If Not dtReturnTable Is Nothing AndAlso dtReturnTable.Rows.Count > 0 Then
                For Each dr As DataRow In dtReturnTable.Rows
                    fileEntry = New LinkedFile

                    fileEntry.LinkedFileID = dr("LinkedFileID").ToString
                    fileEntry.LinkedRecordID = dr("LinkedRecordID").ToString
                    fileEntry.FileURL = dr("FileURL").ToString
                    fileEntry.Description = dr("Description").ToString
                    ' A LastUpdated value that does not parse leaves DateTime.MinValue.
                    DateTime.TryParse(dr("LastUpdated").ToString, fileEntry.LastUpdated)

                    linkedFileColl.Add(fileEntry)
                Next
                linkedFileColl(0).Message = "Collection Retrieved Successfully"
            Else
                fileEntry = New LinkedFile
                fileEntry.Message = "No Files Found"
                linkedFileColl.Add(fileEntry)
            End If
        Else
            fileEntry = New LinkedFile
            fileEntry.Message = "Authentication Failed"
            linkedFileColl.Add(fileEntry)
        End If
        cnEntity.Close()
        Return linkedFileColl
    End Function

    ''' <summary>
    ''' Returns the executing assembly's file version as ISO-8859-1 text and needs no token.
    ''' </summary>
    Public Function GetVersion() As System.IO.Stream Implements IBQOService.GetVersion
        Dim fileEncoding As Encoding = Encoding.GetEncoding("ISO-8859-1")

        Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim versionText As String = versionInfo.FileVersion
        Dim outByteString As Byte() = fileEncoding.GetBytes(versionText)
        Return New MemoryStream(outByteString)
    End Function

    ''' <summary>
    ''' Reads one setting by pParamID from the datafile, passing pDefaultValue through to
    ''' GetSettings. The value comes back in the Message of a single ReturnStatus whose ID is
    ''' Guid.Empty. The same shape carries "Authentication Failed" when the connection cannot open.
    ''' </summary>
    Public Function GetGlobalSettings(ByVal pTokenID As String, ByVal pParamID As String, ByVal pDefaultValue As String) As System.Collections.Generic.List(Of ReturnStatus) Implements IBQOService.GetGlobalSettings
        Dim connStr As String
        Dim cnEntity As SqlConnection
        Dim retStatusColl As New List(Of ReturnStatus)
        Dim rs As New ReturnStatus

        connStr = ValidateToken(pTokenID, False)
        cnEntity = New SqlConnection(connStr)

        Try
            cnEntity.Open()
        Catch

        End Try

        If (cnEntity.State = Data.ConnectionState.Open) Then
            Dim retVal As String

            retVal = BQClassLibrary.GlobalProc.GetSettings(pParamID, pDefaultValue, cnEntity)

            rs.ID = Guid.Empty
            rs.Message = retVal
        Else
            rs.ID = Guid.Empty
            rs.Message = "Authentication Failed"
        End If

        cnEntity.Close()

        retStatusColl.Add(rs)

        Return retStatusColl
    End Function

#End Region

#Region "Member Functions"
    ''' <summary>
    ''' Builds a connection string from the first four delimited token fields: server, database,
    ''' user and password, each passed through DecryptData. With pDecode True, the whole token is
    ''' URL-decoded first, which ValidateUser relies on because it builds the token from URL-encoded
    ''' parts. Any failure inside the Try is swallowed, such as a token with fewer than four fields.
    ''' Fields not yet filled stay empty, and the caller's Open then fails into "Authentication
    ''' Failed".
    ''' </summary>
    Private Function ValidateToken(ByVal pTokenID As String, Optional ByVal pDecode As Boolean = True) As String

        Dim svrName As String = String.Empty
        Dim dbName As String = String.Empty
        Dim uid As String = String.Empty
        Dim pwd As String = String.Empty
        Dim encryptedArray As String()
        Dim connStr As String = String.Empty

        Try
            If pDecode Then
                pTokenID = HttpUtility.UrlDecode(pTokenID, System.Text.Encoding.UTF8)
            End If

            ' StringSplitOptions.None keeps empty fields, so each field stays at its position.
            ' Fields after the fourth, such as the security flag and strings, are ignored here.
            encryptedArray = pTokenID.Split(New String() {"|]"}, StringSplitOptions.None)

            svrName = DecryptData(encryptedArray(0))
            dbName = DecryptData(encryptedArray(1))
            uid = DecryptData(encryptedArray(2))
            pwd = DecryptData(encryptedArray(3))
            ' Each token that reaches this point also refreshes GlobalProc.maxNumberOfRecords from
            ' the NumberOfRecords application setting.
            GlobalProc.maxNumberOfRecords = My.MySettings.Default.NumberOfRecords
        Catch ex As Exception

        End Try
        connStr = "Data Source=" & svrName & ";Initial Catalog=" & dbName & ";User ID=" & uid & ";Password=" & pwd & ";"

        Return connStr
    End Function

    ''' <summary>
    ''' Returns the time entry security string at index 0 and the expense log security string at
    ''' index 1, using the defaults for codes 8 and 10 when security is off. isSecurityOn is
    ''' returned through the ByRef argument. The array has three slots, and the third stays Nothing.
    ''' On any exception the method returns Nothing, and isSecurityOn keeps whatever was assigned
    ''' before the failure.
    ''' </summary>
    Private Function GetSecurityArray(ByVal cnGlobal As SqlClient.SqlConnection, ByVal sEmpID As String, ByRef isSecurityOn As Boolean) As String()
        Try

            Dim SecArray(2) As String
            Dim TESec As String
            Dim ELSec As String

            isSecurityOn = CheckIsSecurityOn(cnGlobal)
            If isSecurityOn Then
                TESec = getTimeEntrySecurity(sEmpID, cnGlobal)
                ELSec = getExpenseLogSecurity(sEmpID, cnGlobal)
            Else
                TESec = getDefaultSecuritySettings(8)
                ELSec = getDefaultSecuritySettings(10)
            End If
            SecArray(0) = TESec
            SecArray(1) = ELSec
            Return SecArray
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads VersionNum from Miscellaneous and parses its first two characters as the major
    ''' version. Example: a value starting with "13" gives 13, which turns on the account ID
    ''' handling in the save methods. A closed connection keeps the starting value 12. A
    ''' two-character prefix that does not parse makes TryParse set 0.
    ''' </summary>
    Private Function getWebSuiteVersion(ByVal cnGlobal As SqlConnection) As Integer
        Dim cm As SqlCommand
        Dim sSQL As String

        Dim versionMajor As String
        Dim webSuiteVersion As Integer

        cm = New SqlCommand
        webSuiteVersion = 12

        If (cnGlobal.State = Data.ConnectionState.Open) Then
            With cm
                .Connection = cnGlobal
                .CommandType = CommandType.Text
            End With

            sSQL = "SELECT VersionNum FROM Miscellaneous;"

            cm.CommandText = sSQL
            versionMajor = CStr(cm.ExecuteScalar())
            versionMajor = versionMajor.Substring(0, 2)
            If String.IsNullOrEmpty(versionMajor) Then
                webSuiteVersion = 12
            Else
                Int32.TryParse(versionMajor, webSuiteVersion)
            End If
        End If
        cm = Nothing
        Return webSuiteVersion
    End Function

    ''' <summary>
    ''' Snaps a client date to midnight. A time whose hour is above 12 moves to midnight of the next
    ''' day; any other time moves to midnight of the same day. Example: 13:05:20 becomes 00:00:00 of
    ''' the following day, while 12:59:59 and 09:00:00 become 00:00:00 of the same day. Hours,
    ''' minutes and seconds are subtracted one at a time, so milliseconds are left as they were.
    ''' </summary>
    Private Function fp_ConvertToSourceDate(ByVal pDateTime As DateTime) As DateTime
        Dim returnDateTime As DateTime = pDateTime

        If returnDateTime.Hour > 12 Then
            returnDateTime = returnDateTime.AddDays(1)

            returnDateTime = returnDateTime.AddHours(-1 * returnDateTime.Hour)
            returnDateTime = returnDateTime.AddMinutes(-1 * returnDateTime.Minute)
            returnDateTime = returnDateTime.AddSeconds(-1 * returnDateTime.Second)
        Else
            returnDateTime = returnDateTime.AddHours(-1 * returnDateTime.Hour)
            returnDateTime = returnDateTime.AddMinutes(-1 * returnDateTime.Minute)
            returnDateTime = returnDateTime.AddSeconds(-1 * returnDateTime.Second)
        End If
        Return returnDateTime
    End Function

#End Region

End Class

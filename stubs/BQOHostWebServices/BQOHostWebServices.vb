' STAND-IN, not the real hosted sign-in service: the hosted-account sign-in web service that ValidateUser calls in
' hosted mode cannot be had here. This plain class answers the calls the service makes (DBConnect, GetConnection,
' GetAccountDetailID) from a small accounts file (web.config appSetting BQOHostAccountsFile, relative to the
' application folder; see accounts.xml beside this file), and returns the data-file credentials encrypted with the
' service's EncryptData, as the real service hands them over.
Imports System.Configuration
Imports System.IO
Imports System.Web.Hosting

Namespace BQOHostWebServices

    Public Class BQConnection
        Public Property Message As String = ""
        Public Property HasMultipleDB As Boolean
        Public Property Server As String
        Public Property DbFile As String
        Public Property DBUserID As String
        Public Property DBPassword As String
        Public Property CompanyName As String
        Public Property AccountID As String
    End Class

    Public Class BQOHostWebServices
        Public Property Credentials As System.Net.ICredentials

        ' Signs in with e-mail and password: one data file gives its connection, several give Message = the list
        ' (DataSet XML, table WS) and HasMultipleDB; otherwise Message is the error.
        Public Function DBConnect(ByVal pEmail As String, ByVal pPassword As String, ByVal pFlag As Boolean) As BQConnection
            Dim ds As DataSet = LoadAccounts()
            Dim account As DataRow = FindAccount(ds, pEmail)
            If account Is Nothing OrElse CStr(account("Password")) <> pPassword Then
                Return New BQConnection With {.Message = "Invalid Email or Password."}
            End If
            Dim files As DataRow() = ds.Tables("DataFile").Select("AccountID = '" & CStr(account("AccountID")).Replace("'", "''") & "'")
            If files.Length = 0 Then Return New BQConnection With {.Message = "No data file is linked to this account."}
            If files.Length = 1 Then Return ConnectionOf(account, files(0))
            Dim ws As New DataTable("WS")
            ws.Columns.Add("DataFileID") : ws.Columns.Add("DataFileName")
            For Each f As DataRow In files
                ws.Rows.Add(f("DataFileID"), f("DataFileName"))
            Next
            Dim list As New DataSet("DataFiles")
            list.Tables.Add(ws)
            Return New BQConnection With {.Message = list.GetXml(), .HasMultipleDB = True}
        End Function

        ' The connection of one data file.
        Public Function GetConnection(ByVal pDataFileID As String) As BQConnection
            Dim ds As DataSet = LoadAccounts()
            Dim files As DataRow() = ds.Tables("DataFile").Select("DataFileID = '" & If(pDataFileID, "").Replace("'", "''") & "'")
            If files.Length = 0 Then Return New BQConnection With {.Message = "Data file not found."}
            Dim accounts As DataRow() = ds.Tables("Account").Select("AccountID = '" & CStr(files(0)("AccountID")).Replace("'", "''") & "'")
            Return ConnectionOf(accounts(0), files(0))
        End Function

        ' The account-detail ID of a user, matched by the service against Employee.OnlineActID.
        Public Function GetAccountDetailID(ByVal pEmail As String, ByVal pCompanyName As String, ByVal pAccountID As String) As String
            Dim account As DataRow = FindAccount(LoadAccounts(), pEmail)
            If account Is Nothing OrElse CStr(account("AccountID")) <> pAccountID Then Return ""
            Return CStr(account("AccountDetailID"))
        End Function

        Private Shared Function ConnectionOf(ByVal pAccount As DataRow, ByVal pFile As DataRow) As BQConnection
            Return New BQConnection With {
                .Server = EncryptData(CStr(pFile("Server"))), .DbFile = EncryptData(CStr(pFile("DbFile"))),
                .DBUserID = EncryptData(CStr(pFile("DBUserID"))), .DBPassword = EncryptData(CStr(pFile("DBPassword"))),
                .CompanyName = CStr(pAccount("CompanyName")), .AccountID = CStr(pAccount("AccountID"))}
        End Function

        Private Shared Function FindAccount(ByVal pAccounts As DataSet, ByVal pEmail As String) As DataRow
            For Each a As DataRow In pAccounts.Tables("Account").Rows
                If String.Equals(CStr(a("Email")), pEmail, StringComparison.OrdinalIgnoreCase) Then Return a
            Next
            Return Nothing
        End Function

        Private Shared Function LoadAccounts() As DataSet
            Dim ds As New DataSet
            ds.ReadXml(Path.Combine(HostingEnvironment.ApplicationPhysicalPath, ConfigurationManager.AppSettings("BQOHostAccountsFile")))
            Return ds
        End Function
    End Class

End Namespace

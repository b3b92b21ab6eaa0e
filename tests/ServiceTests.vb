' BQOWSWebService over HTTP (nginx + Mono fastcgi): every operation of BQOService.svc on rows the tests make in BQDATA.
Imports System.Collections.Generic
Imports System.Web.Script.Serialization
Imports Xunit

Public Class ServiceTests
    Private Shared ReadOnly Json As New JavaScriptSerializer
    ' One employee (E, web user, password "pw-" & E) with projects P1/P2, activities A1/A2 and expenses X1/X2.
    Private Shared ReadOnly E As String = Unique("SV")
    Private Shared ReadOnly P1 As String = E & "P1", P2 As String = E & "P2"
    Private Shared ReadOnly A1 As String = E & "A1", A2 As String = E & "A2"
    Private Shared ReadOnly X1 As String = E & "X1", X2 As String = E & "X2"
    Private Shared ReadOnly Seeded As Boolean = Seed()

    Private Shared Function Seed() As Boolean
        ' Clears 'AD-1001' and 'AD-1002' from whichever employees hold them, so that after seeding
        ' each of these two IDs belongs only to the employees inserted below.
        Exec("UPDATE Employee SET OnlineActID=NULL WHERE OnlineActID IN ('AD-1001','AD-1002')")
        ' IsWebUser -1 is the VB True value. The password is "pw-" & E, which Login sends when no
        ' password is given.
        Exec("INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, Status, EmpBillRate, EmpCostRate, EmpPassword, IsWebUser, OnlineActID) VALUES (@p0,'Ann','Service','Active',90,40,@p1,-1,'AD-1001')", E, "pw-" & E)
        ' E & "I" is a web user whose Inactive status must be refused at login.
        Exec("INSERT INTO Employee (EmployeeID, Status, EmpPassword, IsWebUser) VALUES (@p0,'Inactive','pw',-1)", E & "I")
        ' E & "N" is active but has IsWebUser 0, so on-premises login must refuse it. It still
        ' carries an OnlineActID.
        Exec("INSERT INTO Employee (EmployeeID, Status, EmpPassword, IsWebUser, OnlineActID) VALUES (@p0,'Active','pw',0,'AD-1002')", E & "N")
        For Each p In {P1, P2}
            ' Both projects have zip 12345, which ListsReturnTheDataFilesRows reads back as
            ' ProjZip.
            Exec("INSERT INTO Project (ProjectID, ProjectName, ClientID, ProjectStreet, ProjectZip) VALUES (@p0,@p1,'CL1','1 Main St','12345')", p, "Project " & p)
        Next
        For Each a In {A1, A2}
            ' AC_BillRate 120 is the rate SaveTimeEntryData is expected to store on insert, not
            ' the employee's 90.
            Exec("INSERT INTO Activity (ActivityID, ActivityDescription, ActivityBillable, AC_BillRate, Tax1_Rate) VALUES (@p0,@p1,1,120,5)", a, "Design " & a)
        Next
        For Each x In {X1, X2}
            ' ExpMarkup 10 is applied by the service: a 50 cost amount comes back with ELMarkup 10
            ' and ELChgAmt 55, although the entry sends ELMarkup 0.
            Exec("INSERT INTO Expense (ExpID, ExpDescription, ExpBillable, Reimbursable, ExpMarkup) VALUES (@p0,@p1,1,-1,10)", x, "Travel " & x)
        Next
        Return True
    End Function

    ''' <summary>
    ''' A new Browser per call means no cookies carry between calls. Without a body it is a GET;
    ''' with a body it is a JSON POST.
    ''' </summary>
    Private Shared Function Svc(path As String, Optional body As Object = Nothing) As String
        Dim b As New Browser
        If body Is Nothing Then Return b.Get("/BQOWSWebService/BQOService.svc/" & path)
        Return b.Send("/BQOWSWebService/BQOService.svc/" & path, Nothing, "application/json", Json.Serialize(body))
    End Function

    ' The answer's JSON; Mono's JavaScriptSerializer reads WCF dates without their "+0000".
    Private Shared Function Parse(Of T)(answer As String) As T
        ' Strips the offset before the closing parenthesis, e.g. \/Date(1700000000000+0000)\/
        ' becomes \/Date(1700000000000)\/.
        Return Json.Deserialize(Of T)(Text.RegularExpressions.Regex.Replace(answer, "(\\/Date\(-?\d+)[+-]\d{4}\)", "$1)"))
    End Function

    ''' <summary>
    ''' One expects a JSON object and List expects a JSON array. Each parses the raw answer of Svc
    ''' through Parse.
    ''' </summary>
    Private Shared Function One(path As String) As Dictionary(Of String, Object)
        Return Parse(Of Dictionary(Of String, Object))(Svc(path))
    End Function

    Private Shared Function List(path As String, Optional body As Object = Nothing) As List(Of Dictionary(Of String, Object))
        Return Parse(Of List(Of Dictionary(Of String, Object)))(Svc(path, body))
    End Function

    Private Shared Function Login(Optional user As String = Nothing, Optional password As String = Nothing) As Dictionary(Of String, Object)
        Return One("ValidateUser?pUserID=" & Uri.EscapeDataString(If(user, E)) & "&pPassword=" & Uri.EscapeDataString(If(password, "pw-" & E)) & "&pBaseUrl=http%3a%2f%2fclient")
    End Function

    ' The token goes into the query string as ValidateUser returned it (already URL-encoded).
    Private Shared Function Token() As String
        ' Each call logs in again, so every test works with a token of its own.
        Return CStr(Login()("TokenString"))
    End Function

    Private Shared Function Mine(column As String) As String
        ' For example, with E = "SVAB12CD34" and column "ProjectID", this yields ProjectID LIKE
        ' 'SVAB12CD34%', encoded for the query string. That matches only rows this class seeded.
        Return Uri.EscapeDataString(column & " LIKE '" & E & "%'")
    End Function

    <Fact>
    Public Sub OnPremisesLoginGivesATokenThatOpensTheDataFile()
        Dim r = Login()
        Assert.Equal("Successful", r("StatusMessage"))
        Assert.Equal(E, r("EmployeeID"))
        Dim emps = List("GetEmployeeList?pTokenID=" & CStr(r("TokenString")) & "&pEmployeeID=" & E & "&pLastUpdated=&pWhereClause=" & Mine("EmployeeID"))
        ' The list's status travels in the Message of its first element.
        Assert.Equal("Collection Retrieved Successfully", emps(0)("Message"))
        ' CDec is needed because the deserializer gives numbers as Integer or Decimal depending on
        ' their text.
        Assert.Contains(emps, Function(x) CStr(x("EmpID")) = E AndAlso CDec(x("EmpBillRate")) = 90D AndAlso CStr(x("EmpLName")) = "Service")
    End Sub

    <Fact>
    Public Sub OnPremisesLoginRefusals()
        Dim r = Login(password:="wrong")
        Assert.Equal("Invalid Password.", r("StatusMessage"))
        ' The key must be present with a null value. The Dictionary indexer throws if the key is
        ' absent.
        Assert.Null(r("TokenString"))
        r = Login(user:=E & "NOBODY")
        Assert.Equal("Invalid User ID.", r("StatusMessage"))
        Assert.Null(r("TokenString"))
        ' These two accounts were seeded with the plain password "pw".
        Assert.Equal("This user is inactive.", Login(user:=E & "I", password:="pw")("StatusMessage"))
        Assert.Equal("This user is not allowed to use the web.", Login(user:=E & "N", password:="pw")("StatusMessage"))
    End Sub

    <Fact>
    Public Sub HostedLoginWithOneAndWithSeveralDataFiles()
        ' Hosted login identifies the user by e-mail and sends no pDataFileID.
        Dim r = One("ValidateUser?pUserID=one%40bq.test&pPassword=one-pass")
        Assert.Equal("Successful", r("StatusMessage"))
        Assert.Equal(E, r("EmployeeID"))
        ' The hosted token opens BQDATA, since the list call succeeds.
        Assert.Equal("Collection Retrieved Successfully", List("GetProjectList?pTokenID=" & CStr(r("TokenString")) & "&pEmployeeID=" & E & "&pLastUpdated=")(0)("Message"))

        r = One("ValidateUser?pUserID=two%40bq.test&pPassword=two-pass")
        Assert.Equal("Multiple Datafiles", r("StatusMessage"))
        ' With several data files, TokenString carries a JSON array of data files instead of a
        ' token, so it is parsed a second time.
        Dim files = Json.Deserialize(Of List(Of Dictionary(Of String, Object)))(CStr(r("TokenString")))
        Assert.Equal({"DF-2A", "DF-2B"}, files.ConvertAll(Function(f) CStr(f("DataFileID"))).ToArray())

        ' Naming the data file picks one of the two, and it maps to the web-refused E & "N"
        ' employee.
        r = One("ValidateUser?pUserID=two%40bq.test&pPassword=two-pass&pDataFileID=DF-2A")
        Assert.Equal("Successful", r("StatusMessage"))
        Assert.Equal(E & "N", r("EmployeeID"))
        ' DF-2B's data file BQDATA2 is not made by the tests: a failed open tells no connection string and gives no token.
        r = One("ValidateUser?pUserID=two%40bq.test&pPassword=two-pass&pDataFileID=DF-2B")
        ' Either outcome passes. Only a failure is checked, for its fixed message and missing
        ' token.
        If CStr(r("StatusMessage")) <> "Successful" Then
            Assert.Equal("The application encountered problem when trying to open your database. ", r("StatusMessage"))
            Assert.Null(r("TokenString"))
        End If

        ' The hosted refusal text differs from the on-premises ones checked above.
        Assert.Equal("Invalid Email or Password.", One("ValidateUser?pUserID=one%40bq.test&pPassword=wrong")("StatusMessage"))
    End Sub

    <Fact>
    Public Sub ListsReturnTheDataFilesRows()
        Dim t = Token()
        ' pProjectID is P1, yet both seeded activities come back.
        Dim acts = List("GetActivityList?pTokenID=" & t & "&pEmployeeID=" & E & "&pLastUpdated=&pProjectID=" & P1 & "&pWhereClause=" & Mine("ActivityID"))
        Assert.Equal({A1, A2}, acts.ConvertAll(Function(a) CStr(a("ActID"))).ToArray())
        Assert.Equal("Design " & A1, acts(0)("ActDesc"))
        ' Compared with the Integer 1, so the service must send a number here, not a JSON boolean.
        Assert.Equal(1, acts(0)("ActBillable"))
        Assert.Equal("Collection Retrieved Successfully", acts(0)("Message"))
        Dim exps = List("GetExpenseList?pTokenID=" & t & "&pEmployeeID=" & E & "&pLastUpdated=&pWhereClause=" & Mine("ExpID"))
        Assert.Equal(2, exps.Count)
        ' Reimbursable was seeded as -1 and must read back as true.
        Assert.True(CBool(exps(0)("ExpReimbursable")))
        Dim projs = List("GetProjectList?pTokenID=" & t & "&pEmployeeID=" & E & "&pLastUpdated=&pWhereClause=" & Mine("ProjectID"))
        Assert.Equal({P1, P2}, projs.ConvertAll(Function(p) CStr(p("ProjID"))).ToArray())
        Assert.Equal("12345", projs(0)("ProjZip"))
        ' With security off, IsTEProj is the string "1".
        Assert.Equal("1", projs(0)("IsTEProj"))
    End Sub

    <Fact>
    Public Sub EmptyListsAndBadTokens()
        Dim t = Token()
        ' "1 > 2" is never true, so every list below is empty.
        Dim none = "&pLastUpdated=&pWhereClause=" & Uri.EscapeDataString("1 > 2")
        ' Only GetActivityList spells its message with a lowercase "found". The loop below expects
        ' "Found".
        Assert.Equal("No Records found", List("GetActivityList?pTokenID=" & t & "&pEmployeeID=" & E & none)(0)("Message"))
        For Each op In {"GetExpenseList", "GetProjectList", "GetEmployeeList", "GetTimeEntry", "GetExpenseLog"}
            Assert.Equal("No Records Found", List(op & "?pTokenID=" & t & "&pEmployeeID=" & E & none)(0)("Message"))
        Next
        For Each op In {"GetActivityList", "GetExpenseList", "GetProjectList", "GetEmployeeList", "GetTimeEntry", "GetExpenseLog", "GetLinkedFiles"}
            ' A malformed token gets "Authentication Failed" from every list operation, still as
            ' the first element's Message.
            Assert.Equal("Authentication Failed", List(op & "?pTokenID=bad%7c%5dtoken&pEmployeeID=" & E & "&pLastUpdated=")(0)("Message"))
        Next
        Assert.Equal("Authentication Failed", List("GetGlobalSettings?pTokenID=bad&pParamID=X&pDefaultValue=Y")(0)("Message"))
    End Sub

    <Fact>
    Public Sub SecurityOnLimitsTheListsToTheEmployeesRights()
        Dim t = Token()
        ' Module 8 gets all flags set and module 10 gets all flags cleared for E. Effects are
        ' judged only by the assertions below.
        Exec("INSERT INTO SecurityTable (ModuleID, EmployeeID, Settings) VALUES (8,@p0,'|1|1|1|1|1|1|'), (10,@p0,'|0|0|0|0|0|0|')", E)
        ' ControlType 1 names project P1 and ControlType 2 names activity A1 as E's allowed rows.
        Exec("INSERT INTO EmployeeControl (EmployeeID, ControlType, ControlID) VALUES (@p0,1,@p1), (@p0,2,@p2)", E, P1, A1)
        ' SecurityOn is a single flag shared by every test. The Finally resets it even when an
        ' assertion fails.
        Exec("UPDATE Miscellaneous SET SecurityOn=-1")
        Try
            Dim acts = List("GetActivityList?pTokenID=" & t & "&pEmployeeID=" & E & "&pLastUpdated=&pWhereClause=" & Mine("ActivityID"))
            ' With security on, only the controlled activity A1 remains.
            Assert.Equal({A1}, acts.ConvertAll(Function(a) CStr(a("ActID"))).ToArray())
            Assert.Equal("No Records Found", List("GetExpenseList?pTokenID=" & t & "&pEmployeeID=" & E & "&pLastUpdated=&pWhereClause=" & Mine("ExpID"))(0)("Message"))
            Dim projs = List("GetProjectList?pTokenID=" & t & "&pEmployeeID=" & E & "&pLastUpdated=&pWhereClause=" & Mine("ProjectID"))
            ' Only P1, the controlled project, is open for time entry, and neither project is open
            ' for expenses.
            Assert.Equal({"1", "0"}, projs.ConvertAll(Function(p) CStr(p("IsTEProj"))).ToArray())
            Assert.Equal({"0", "0"}, projs.ConvertAll(Function(p) CStr(p("IsELProj"))).ToArray())
        Finally
            Exec("UPDATE Miscellaneous SET SecurityOn=0")
        End Try
    End Sub

    Private Shared Function TimeEntry(id As Guid, hours As Decimal, Optional delete As Boolean = False) As Dictionary(Of String, Object)
        ' TEDate is a UTC midnight, so the serializer writes the same instant wherever the tests
        ' run.
        Return New Dictionary(Of String, Object) From {
            {"ToBeDeleted", delete}, {"TEID", id.ToString()}, {"EmployeeID", E}, {"ProjectID", P1}, {"ActivityID", A1},
            {"TEHours", hours}, {"AHours", hours}, {"TEDescription", "Drawings"}, {"TEDate", New Date(2026, 3, 4, 0, 0, 0, DateTimeKind.Utc)},
            {"TEBill", True}, {"TEOT", False}, {"TEApprovalStatus", 0}, {"TEMemo", "memo"}}
    End Function

    <Fact>
    Public Sub SaveTimeEntryDataInsertsUpdatesRefusesBilledAndDeletes()
        Dim t = Token(), save = "SaveTimeEntryData?pTokenID=" & t & "&pEmployeeID=" & E
        Dim a = Guid.NewGuid(), b = Guid.NewGuid()
        ' Two entries are posted in one array, and one answer comes back per entry, in order, each
        ' echoing its ID.
        Dim r = List(save, {TimeEntry(a, 2.5D), TimeEntry(b, 1D)})
        Assert.Equal({"Inserted Successfully", "Inserted Successfully"}, r.ConvertAll(Function(x) CStr(x("Message"))).ToArray())
        Assert.Equal(a.ToString(), r(0)("ID"))
        ' The bill rate is taken from A1's AC_BillRate, 120.
        Assert.Equal(120D, CDec(Scalar("SELECT TEBillRate FROM TimeEntry WHERE TEID=@p0", a)))

        ' Posting an existing TEID updates that row instead of inserting.
        Assert.Equal("Updated Successfully", List(save, {TimeEntry(a, 4D)})(0)("Message"))
        Dim entries = List("GetTimeEntry?pTokenID=" & t & "&pEmployeeID=" & E & "&pLastUpdated=")
        Dim e1 = entries.Find(Function(x) CStr(x("TEID")) = a.ToString())
        Assert.Equal(4D, CDec(e1("TEHours")))
        Assert.Equal("memo", e1("TEMemo"))
        Assert.True(CBool(e1("TEBill")))

        ' The memo is stored as RTF behind the service's back. GetTimeEntry must return plain
        ' text, with \par as CRLF and \'e9 as é.
        Exec("UPDATE TimeEntry SET TEMemo=@p1 WHERE TEID=@p0", a, "{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0\fs20 Line one\par Caf\'e9 two\par}")
        e1 = List("GetTimeEntry?pTokenID=" & t & "&pEmployeeID=" & E & "&pLastUpdated=").Find(Function(x) CStr(x("TEID")) = a.ToString())
        Assert.Equal("Line one" & vbCrLf & "Café two", e1("TEMemo"))

        ' TEBillStatus 'P' marks the entry as billed.
        Exec("UPDATE TimeEntry SET TEBillStatus='P' WHERE TEID=@p0", a)
        Assert.Equal("A billed time entry cannot be updated.", List(save, {TimeEntry(a, 8D)})(0)("Message"))
        ' The refused update left the earlier 4 hours untouched.
        Assert.Equal(4D, CDec(Scalar("SELECT TEHours FROM TimeEntry WHERE TEID=@p0", a)))
        Assert.Equal("A billed time entry cannot be deleted.", List(save, {TimeEntry(a, 0D, True)})(0)("Message"))

        Assert.Equal("Deleted Successfully", List(save, {TimeEntry(b, 0D, True)})(0)("Message"))
        ' Scalar gives Nothing when the query returns no row.
        Assert.Null(Scalar("SELECT TEID FROM TimeEntry WHERE TEID=@p0", b))
    End Sub

    Private Shared Function ExpenseEntry(id As Guid, units As Decimal, amount As Decimal, Optional delete As Boolean = False) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"ToBeDeleted", delete}, {"ELID", id.ToString()}, {"EmployeeID", E}, {"ProjectID", P1}, {"ExpID", X1},
            {"ELDate", New Date(2026, 3, 4, 0, 0, 0, DateTimeKind.Utc)}, {"ELUnits", units}, {"ELCostAmt", amount}, {"ELMarkup", 0D},
            {"ELDescription", "Taxi"}, {"ELBillable", True}, {"ELReimbursable", True}, {"ELApprovalStatus", 0}, {"ELMemo", "receipt"}}
    End Function

    <Fact>
    Public Sub SaveExpenseEntryDataInsertsUpdatesRefusesBilledAndDeletes()
        Dim t = Token(), save = "SaveExpenseEntryData?pTokenID=" & t & "&pEmployeeID=" & E
        Dim a = Guid.NewGuid()
        Assert.Equal("Inserted Successfully", List(save, {ExpenseEntry(a, 2D, 50D)})(0)("Message"))
        Dim log = List("GetExpenseLog?pTokenID=" & t & "&pEmployeeID=" & E & "&pLastUpdated=").Find(Function(x) CStr(x("ELID")) = a.ToString())
        ' ELCost is the unit cost: 50 / 2 units = 25.
        Assert.Equal(25D, CDec(log("ELCost")))
        Assert.Equal(50D, CDec(log("ELCostAmt")))
        Assert.Equal(10D, CDec(log("ELMarkup")))
        ' 55 = 50 + 10% markup from X1's ExpMarkup.
        Assert.Equal(55D, CDec(log("ELChgAmt")))
        Assert.True(CBool(log("ELReimbursable")))

        Assert.Equal("Updated Successfully", List(save, {ExpenseEntry(a, 4D, 80D)})(0)("Message"))
        Assert.Equal(80D, CDec(Scalar("SELECT ELCostAmt FROM ExpenseLog WHERE ELID=@p0", a)))

        Exec("UPDATE ExpenseLog SET ELBilled='P' WHERE ELID=@p0", a)
        Assert.Equal("A billed expense entry cannot be updated.", List(save, {ExpenseEntry(a, 9D, 9D)})(0)("Message"))
        Assert.Equal("A billed expense entry cannot be deleted.", List(save, {ExpenseEntry(a, 0D, 0D, True)})(0)("Message"))
        ' Clearing ELBilled to an empty string makes the entry deletable again.
        Exec("UPDATE ExpenseLog SET ELBilled='' WHERE ELID=@p0", a)
        Assert.Equal("Deleted Successfully", List(save, {ExpenseEntry(a, 0D, 0D, True)})(0)("Message"))
        Assert.Null(Scalar("SELECT ELID FROM ExpenseLog WHERE ELID=@p0", a))
    End Sub

    <Fact>
    Public Sub LinkedFilesAreListedAndDownloaded()
        Dim t = Token(), record = Guid.NewGuid(), file = Guid.NewGuid(), gone = Guid.NewGuid()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), E & ".bin")
        ' The bytes include 0, 255, CR and LF, so any text conversion on the way would change
        ' them.
        Dim bytes = New Byte() {0, 1, 2, 255, 10, 13, 65}
        IO.File.WriteAllBytes(path, bytes)
        ' Two files are linked to one record: one at a real path and one at a path that does not
        ' exist.
        Exec("INSERT INTO LinkedFiles (LinkedFileID, LinkedRecordID, FileURL, Description, LastUpdated) VALUES (@p0,@p1,@p2,'scan',GETDATE()), (@p3,@p1,@p4,'lost',GETDATE())", file, record, path, gone, path & ".missing")

        ' The parameter is spelled plinkedRecordID, as the service takes it.
        Dim files = List("GetLinkedFiles?pTokenID=" & t & "&pEmployeeID=" & E & "&plinkedRecordID=" & record.ToString())
        Assert.Equal("Collection Retrieved Successfully", files(0)("Message"))
        Assert.Equal(2, files.Count)
        Assert.Contains(files, Function(f) CStr(f("FileURL")) = path AndAlso CStr(f("Description")) = "scan")
        Assert.Equal("No Files Found", List("GetLinkedFiles?pTokenID=" & t & "&pEmployeeID=" & E & "&plinkedRecordID=" & Guid.NewGuid().ToString())(0)("Message"))

        ' WebClient reads the raw bytes, whereas Browser decodes answers as text.
        Dim wc As New Net.WebClient
        Dim url = BaseUrl & "/BQOWSWebService/BQOService.svc/DownloadFile?pTokenID=" & t & "&pEmployeeID=" & E & "&pBaseUrl=x&pLinkedFileID="
        Assert.Equal(bytes, wc.DownloadData(url & file.ToString()))
        ' A missing file is answered with the text "File not found" rather than an HTTP error.
        Assert.Equal("File not found", wc.DownloadString(url & gone.ToString()))
        IO.File.Delete(path)
    End Sub

    <Fact>
    Public Sub GetVersionAndGetGlobalSettings()
        ' GetVersion's answer is matched raw, without JSON parsing, as four dot-separated numbers.
        Assert.Matches("^\d+\.\d+\.\d+\.\d+$", Svc("GetVersion"))
        Dim t = Token(), key = Unique("SVSET")
        ' The same key gets a global row with UserID '' and a row for E.
        Exec("INSERT INTO Settings (SettingID, UserID, SettingValue) VALUES (@p0,'','42'), (@p0,@p1,'7')", key, E)
        Dim r = List("GetGlobalSettings?pTokenID=" & t & "&pParamID=" & key & "&pDefaultValue=9")
        ' The global value 42 is returned, not E's 7.
        Assert.Equal("42", r(0)("Message"))
        Assert.Equal(Guid.Empty.ToString(), r(0)("ID"))
        ' The key with "X" appended does not exist, so the default 9 is echoed back.
        Assert.Equal("9", List("GetGlobalSettings?pTokenID=" & t & "&pParamID=" & key & "X&pDefaultValue=9")(0)("Message"))
    End Sub
End Class

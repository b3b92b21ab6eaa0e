' The data file's schema (sql/schema.sql): a data file made by run/newdatafile.sh takes, for every table the code
' names, the rows the code relies on and answers the code's own statements (copied from the files named beside them).
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports Xunit

''' <summary>
''' Class fixture that builds a fresh data file under the catalog name by running the repository's
''' run/newdatafile.sh once, before any SchemaTests test uses it.
''' </summary>
Public Class NewSchemaDataFile
    ''' <summary>
    ''' The one catalog name passed to the script and used by Run and ConnStr in the tests, so both
    ''' sides must read this constant for the tests to reach the file the fixture built.
    ''' </summary>
    Public Const Catalog As String = "BQSCHEMA"

    Public Sub New()
        ' Starts bash directly (UseShellExecute False), not through the shell, passing the script
        ' path built from Top and the catalog as a single argument string, e.g.
        ' ".../run/newdatafile.sh BQSCHEMA".
        Dim p = Process.Start(New ProcessStartInfo("bash", IO.Path.Combine(Top, "run", "newdatafile.sh") & " " & Catalog) With {.UseShellExecute = False})
        ' Blocks until the script ends, so no test can query the catalog while it is still being
        ' built.
        p.WaitForExit()
        ' A nonzero exit throws from the fixture constructor, so xUnit fails the class's tests
        ' instead of running them against a half-built file.
        If p.ExitCode <> 0 Then Throw New Exception("run/newdatafile.sh " & Catalog & " failed")
    End Sub
End Class

''' <summary>
''' Checks the schema from two sides: a theory that runs one insert batch and one of the code's
''' statements per table, and a fact that writes through SqlCommandBuilder and reads back with the
''' code's own selects. IClassFixture makes xUnit create NewSchemaDataFile once and share it across
''' all tests here.
''' </summary>
Public Class SchemaTests
    Implements IClassFixture(Of NewSchemaDataFile)

    ''' <summary>
    ''' Fixed GUIDs used as key values inside the case strings. Some statements compare them wrapped
    ''' in braces, as "{...}", and others bare, as the code's own statements do.
    ''' </summary>
    Private Const G1 As String = "6f9619ff-8b86-d011-b42d-00c04fc964ff"
    ''' <summary>
    ''' Differs from G1 only in its first character. Cases that need two distinct keys in one table
    ''' (EmployeeProjectData, TimeEntry, LinkedFiles, PurchaseOrderReceived) use G1 for one key and
    ''' G2 for the other.
    ''' </summary>
    Private Const G2 As String = "7f9619ff-8b86-d011-b42d-00c04fc964ff"

    ''' <summary>Table; rows to add; the code's statement; what a row's ID (or first) column starts with.</summary>
    Public Shared ReadOnly Cases As String()() = {
        New String() {"AccountList", "INSERT INTO AccountTypeList (AccountTypeID, AccountTypeName) VALUES (1, 'Income'); INSERT INTO AccountList (AccountID, AccountName, AccountTypeID) VALUES ('4000', 'Sales', 1);",
            "SELECT AccountID + ' . ' + AccountName + ' . ' + AccountTypeName AS ID, AccountID, AccountTypeName As [Account Type] FROM AccountList INNER JOIN AccountTypeList ON AccountList.AccountTypeID=AccountTypeList.AccountTypeID  WHERE IsInActive <> -1 ORDER BY AccountID", "4000 . Sales . Income"},
        New String() {"Activity", "INSERT INTO Activity (ActivityID, ActivityDescription, AC_CostRate) VALUES ('A1', 'Design', 12.5);",
            "SELECT Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + 'Service' + ' |. ' + CONVERT(VARCHAR(40),ISNULL(Activity.AC_CostRate,0)) as ID FROM Activity  WHERE (Activity.IsInActive<>-1) ", "A1 |. Design |. Service |. 12.5"},
        New String() {"ActivityGroup", "INSERT INTO Activity (ActivityID, ActivityDescription, ActivityBillable, AC_MinHours) VALUES ('A2', 'Drafting', -1, 0.5); INSERT INTO ActivityGroup (AGID, AGDesc) VALUES ('AG2', 'Drawings');",
            "SELECT ActivityID,ActivityID + ' |. ' + ActivityDescription + ' |. ' + (CASE WHEN Activity.ActivityBillable = '-1' THEN 'B' ELSE 'NB' END) + ' |. ' +  cast(AC_MinHours as varchar) AS ID FROM Activity WHERE IsInActive<>-1 UNION Select AGID ,  AGID  + ' |. ' + AGDesc + ' |. ' + 'IsGroup' AS ID FROM ActivityGroup WHERE IsInActive<>-1 ORDER BY ID ASC ", "A2 |. Drafting |. B |. 0.5"},
        New String() {"BudgetActivity", "INSERT INTO ActivityGroupDetail (AGID, ActivityID) VALUES ('AG3', 'A3'); INSERT INTO BudgetActivity (BudgetID, AGID) VALUES ('B3', 'AG3');",
            "SELECT ActivityGroupDetail.ActivityID FROM BudgetActivity INNER JOIN ActivityGroupDetail ON BudgetActivity.AGID = ActivityGroupDetail.AGID WHERE BudgetActivity.BudgetID = 'B3'", "A3"},
        New String() {"BudgetExpense", "INSERT INTO EmployeeGroupDetail (EGID, EmployeeID) VALUES ('EG4', 'E4'); INSERT INTO BudgetExpense (BudgetID, EGID) VALUES ('B4', 'EG4');",
            "SELECT EmployeeGroupDetail.EmployeeID FROM BudgetExpense INNER JOIN EmployeeGroupDetail ON BudgetExpense.EGID = EmployeeGroupDetail.EGID WHERE BudgetExpense.BudgetID = 'B4'", "E4"},
        New String() {"Client", "INSERT INTO Client (ClientID, ClientStreet, ClientCity, ClientZip) VALUES ('C5', '1 Main St', 'Springfield', '62701');",
            "SELECT CASE WHEN Client.ClientStreet IS NULL THEN '' ELSE Client.ClientStreet + ' ' END  + CASE WHEN Client.ClientStreet2 IS NULL THEN '' ELSE Client.ClientStreet2 + ' ' END  + CASE WHEN Client.ClientCity IS NULL THEN '' ELSE Client.ClientCity + ' ' END  + CASE WHEN Client.ClientState IS NULL THEN '' ELSE Client.ClientState + ' ' END  + CASE WHEN Client.ClientZip IS NULL THEN '' ELSE Client.ClientZip + ' ' END   FROM Client WHERE Client.ClientID='C5';", "1 Main St Springfield 62701 "},
        New String() {"ClientContact", "INSERT INTO ClientContact (CliConID, CliConCompany, ClientID) VALUES ('CC6', 'Acme', 'C6');",
            "select clientid from ClientContact where CliConID='CC6'", "C6"},
        New String() {"CurrencyMultiplier", "INSERT INTO CurrencyMultiplier (CurrencyID, CurrentMultiplier, CurrencySymbol) VALUES ('" & G1 & "', 1.5, 'EUR'); INSERT INTO Employee (EmployeeID, CurrencyID) VALUES ('E7', '" & G1 & "');",
            "SELECT CurrencyID,CurrentMultiplier,CurrencySymbol FROM CurrencyMultiplier WHERE  CurrencyID = '{" & G1 & "}';", G1},
        New String() {"Employee", "INSERT INTO Employee (EmployeeID, EmpFName, EmpLName, IsSub, Status) VALUES ('V8', 'Vera', 'Vendor', -1, 'Active');",
            "SELECT EmployeeID + ' |. ' + coalesce(EmpFName,'') + ' |. '  + coalesce(EmpLName,'') as ID FROM Employee WHERE ( IsSub = -1 AND (Status IS NULL OR Status='Active'))  ORDER BY EmployeeID;", "V8 |. Vera |. Vendor"},
        New String() {"EmployeeControl", "INSERT INTO Project (ProjectID, ProjectName) VALUES ('P9', 'Bridge'); INSERT INTO EmployeeControl (EmployeeID, ControlType, ControlID) VALUES ('E9', 1, 'P9');",
            "SELECT   ProjectID + ' |. ' + coalesce(ProjectName,'')  as ID  FROM Project  INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = 'E9') EC  ON Project.ProjectID = EC.ControlID  WHERE (ProjectStatus IS NULL OR ProjectStatus='Active')  ORDER BY ProjectID;", "P9 |. Bridge"},
        New String() {"EmployeeGroup", "INSERT INTO Employee (EmployeeID, EmpFName, Status) VALUES ('E10', 'Eve', 'Active'); INSERT INTO ProjectControl (ProjectID, ControlType, ControlID) VALUES ('P10', 1, 'E10'); INSERT INTO EmployeeGroup (EGID, EGName) VALUES ('EG10', 'Crew');",
            "SELECT EmployeeID + ' |. ' + ISNULL(EmpFName,'') + ' ' + ISNULL(EmpLName,'') + ' |. ' + (CASE WHEN (Employee.IsSub=-1) THEN 'VEN' ELSE 'EMP' END) as ID FROM Employee WHERE ((Status = 'Active' )) AND EmployeeID IN( SELECT ControlID FROM ProjectControl WHERE ControlType= 1 AND ProjectID='P10')   UNION SELECT   EGID + ' |. ' + EGName  + ' |. ' + 'IsGroup' AS ID FROM EmployeeGroup     ORDER BY ID", "E10 |. Eve  |. EMP"},
        New String() {"EmployeeProjectData", "INSERT INTO EmployeeProjectData (LineID, ProjectID, EmployeeID, ID, Units, StartDate) VALUES ('" & G1 & "', 'P11', 'E11', 'A11P', 5, '03/04/2024'); INSERT INTO EmployeeProjectData (LineID, ProjectID, EmployeeID, ID, Units, PredecessorTask) VALUES ('" & G2 & "', 'P11b', 'E11', 'A11', 2, '" & G1 & "');",
            "SELECT * FROM (SELECT LineID,ProjectID,EmployeeID,ID,Units,[Description],StartDate,EndDate,PredecessorTask,PercentComplete,(ProjectID + ' | ' + EmployeeID+ ' | ' +ID+ ' | ' + REPLACE(str(units),' ','')) AS TaskID FROM EmployeeProjectData where ProjectID ='P11b'  UNION  SELECT e1.LineID,e1.ProjectID,e1.EmployeeID,e1.ID,e1.Units,e1.[Description],e1.StartDate,e1.EndDate,e1.PredecessorTask,e1.PercentComplete, (ProjectID + ' | ' + EmployeeID+ ' | ' +ID+ ' | ' + REPLACE(str(units),' ','')) AS TaskID from EmployeeProjectData  e1  INNER JOIN (SELECT PredecessorTask FROM EmployeeProjectData where ProjectID ='P11b' )x ON x.predecessortask=e1.lineid )A WHERE A.lineid NOT IN('" & G2 & "');", "A11P"},
        New String() {"Expense", "INSERT INTO Expense (ExpID, ExpDescription, ExpBillable, ExpCost, ExpMarkup) VALUES ('X12', 'Mileage', -1, 0.5, 10); INSERT INTO EmployeeControl (EmployeeID, ControlType, ControlID) VALUES ('E12', 3, 'X12');",
            "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + (CASE WHEN Expense.ExpBillable= '-1' THEN 'B' ELSE 'NB' END)  + ' |. ' + cast(ExpCost as varchar) + ' |. ' + cast(ExpMarkUp as varchar)  + ' |. ' + (CASE WHEN Expense.Reimbursable= '-1' THEN 'R' ELSE 'NR' END) as ID FROM Expense where IsInActive<>-1 AND ExpID IN (SELECT ControlID AS ID FROM EmployeeControl WHERE ControlType= 3 AND EmployeeID='E12')", "X12 |. Mileage |. B |. 0.5"},
        New String() {"ExpenseGroup", "INSERT INTO ExpenseGroup (XGID, XGName) VALUES ('XG13', 'Travel');",
            "SELECT XGID ,  XGID + ' |. ' + XGName AS ID FROM ExpenseGroup WHERE IsInActive<> -1  ", "XG13 |. Travel"},
        New String() {"ExpenseGroupDetail", "INSERT INTO ExpenseGroupDetail (XGID, ExpID) VALUES ('XG14', 'X14'); INSERT INTO ProjectControl (ProjectID, ControlType, ControlID) VALUES ('P14', 3, 'X14');",
            "SELECT DISTINCT (ExpenseGroupDetail.XGID) + ' |. ' + 'Expenses' + ' |. ' + 'IsGroup' AS ID FROM ExpenseGroupDetail INNER JOIN ProjectControl ON ExpenseGroupDetail.ExpID = ProjectControl.ControlID WHERE (((ProjectControl.ProjectID)='P14') AND ((ProjectControl.ControlType)=3)) ", "XG14 |. Expenses |. IsGroup"},
        New String() {"ExpenseLog", "INSERT INTO ExpenseLog (ELID, ELDate, EmployeeID, ProjectID, ExpID, ELUnits, ELCost, ELbillable, Reimbursable) VALUES ('" & G1 & "', '03/04/2024', 'E15', 'P15', 'X15', 2, 0.5, -1, 0);",
            "SELECT Count(*) FROM ExpenseLog  WHERE (ELID=  '" & G1 & "');", "1"},
        New String() {"FeeSchedule", "INSERT INTO Project (ProjectID, FSID, FSExpID) VALUES ('P16', 'FS16', 'FX16'); INSERT INTO FeeSchedule (FSID, Status) VALUES ('FS16', 'Active');",
            " SELECT Project.FSID FROM Project INNER JOIN FeeSchedule  ON (Project.FSID = FeeSchedule.FSID and FeeSchedule.status <> 'InActive'  AND Project.ProjectID='P16') ", "FS16"},
        New String() {"FeeScheduleExp", "INSERT INTO Project (ProjectID, FSID, FSExpID) VALUES ('P17', 'FS17', 'FX17'); INSERT INTO FeeScheduleExp (FSExpID, Status) VALUES ('FX17', 'Active');",
            " SELECT Project.FSExpID FROM Project INNER JOIN FeeScheduleExp  ON (Project.FSExpID = FeeScheduleExp.FSExpID and FeeScheduleExp.Status <> 'InActive'  AND Project.ProjectID='P17') ", "FX17"},
        New String() {"FeeScheduleDetail", "INSERT INTO EmployeeGroupDetail (EGID, EmployeeID) VALUES ('EG18', 'E18'); INSERT INTO Employee (EmployeeID, EmpCostRate, OverheadFactor) VALUES ('E18', 40, 1.5); INSERT INTO FeeScheduleDetail (FSID, ActivityID, EGID, FSBillRate, FSCostRate, Classification, PriorityNumber) VALUES ('FS18', 'A18', 'EG18', 95, 45, 'Senior', 1);",
            " SELECT fsd.FSID, fsd.ActivityID, fsd.FSBillRate , fsd.FSCostRate, fsd.FSOTMulti, fsd.EmployeeID, fsd.FSDirectMulti, fsd.EGID, fsd.AGID, fsd.FSBRMarkup, fsd.FSMinHours, fsd.FSMemo,fsd.Classification,ActivityGroupDetail.ActivityID , EmployeeGroupDetail.EmployeeID, Employee.EmpBillRate, Employee.EmpCostRate*Employee.OverheadFactor AS EmpCostRate,  Employee.EmpOTBillRate, Employee_1.EmpBillRate, Employee_1.EmpOTCostRate*Employee_1.OverheadFactor AS EmpOTCostRate  FROM Employee RIGHT JOIN (((FeeScheduleDetail AS fsd LEFT JOIN ActivityGroupDetail ON fsd.AGID = ActivityGroupDetail.AGID) LEFT JOIN EmployeeGroupDetail ON fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON fsd.EmployeeID = Employee_1.EmployeeID) ON Employee.EmployeeID = EmployeeGroupDetail.EmployeeID  WHERE ((FSID = 'FS18')  AND ((fsd.ActivityID = 'A18' OR ActivityGroupDetail.ActivityID = 'A18') AND (fsd.EmployeeID = 'E18' OR EmployeeGroupDetail.EmployeeID = 'E18'))) ORDER BY PriorityNumber ASC;", "FS18"},
        New String() {"FeeScheduleDetailExp", "INSERT INTO ExpenseGroupDetail (XGID, ExpID) VALUES ('XG19', 'X19'); INSERT INTO FeeScheduleDetailExp (FSExpID, XGID, EmployeeID, Amount, PriorityNumber) VALUES ('FX19', 'XG19', 'E19', 3, 1);",
            "SELECT fsd.FSExpID, fsd.ExpID, fsd.ExpCost, fsd.Amount, fsd.FSExpMarkup, fsd.Reimbursable, fsd.EmployeeID, fsd.Tax1_Rate, fsd.Tax2_Rate, fsd.Tax3_Rate, fsd.EGID, fsd.XGID,fsd.Classification, ExpenseGroupDetail.ExpID , EmployeeGroupDetail.EmployeeID  FROM Employee RIGHT JOIN (((FeeScheduleDetailExp AS fsd LEFT JOIN ExpenseGroupDetail ON fsd.XGID = ExpenseGroupDetail.XGID) LEFT JOIN EmployeeGroupDetail ON fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON fsd.EmployeeID = Employee_1.EmployeeID) ON Employee.EmployeeID = EmployeeGroupDetail.EmployeeID  WHERE ((FSExpID = 'FX19')  AND ((fsd.ExpID = 'X19' OR ExpenseGroupDetail.ExpID = 'X19') AND (fsd.EmployeeID = 'E19' OR EmployeeGroupDetail.EmployeeID = 'E19'))) ORDER BY PriorityNumber ASC;", "FX19"},
        New String() {"LinkedFiles", "INSERT INTO LinkedFiles (LinkedFileID, LinkedRecordID, EntryType, FileURL, Description, LastUpdated) VALUES ('" & G1 & "', '" & G2 & "', 8, 'files/a.txt', 'A', '03/04/2024 10:00:00');",
            "SELECT LinkedFileID,LinkedRecordID,FileURL,Description,LastUpdated FROM LinkedFiles WHERE LinkedRecordID='{" & G2 & "}'", G1},
        New String() {"Miscellaneous", "", "SELECT VersionNum FROM Miscellaneous;", "13"},
        New String() {"NotificationMembers", "INSERT INTO NotificationMembers (EmployeeID, IsGroup, NotificationMethod, NotifyUpon, EntryType, LinkedRecordID) VALUES ('E20', 0, 2, 1, 0, '" & G1 & "');",
            "SELECT EmployeeID,IsGroup,NotificationMethod,NotifyUpon FROM NotificationMembers WHERE (EntryType = 0) AND (LinkedRecordID = '" & G1 & "')  AND NotifyUpon=1", "E20"},
        New String() {"Project", "INSERT INTO Project (ProjectID, BudgetID, Use_ACfromBudgetOnly) VALUES ('P21', 'B21', -1);",
            "SELECT Use_ACfromBudgetOnly FROM Project WHERE ProjectID ='P21';", "-1"},
        New String() {"ProjectControl", "INSERT INTO ProjectControl (ProjectID, ControlType, ControlID, Billable) VALUES ('P22', 1, 'E22', -1);",
            "SELECT Count(*) FROM ProjectControl WHERE ControlType= 1 AND ProjectID ='P22'", "1"},
        New String() {"PurchaseOrderReceived", "INSERT INTO PurchaseOrder (POID, PONumber) VALUES ('" & G1 & "', 'PO-23'); INSERT INTO PurchaseOrderDetail (PODetailID, POID, Units, Rate) VALUES ('" & G2 & "', '" & G1 & "', 2, 3); INSERT INTO PurchaseOrderReceived (PODetailID) VALUES ('" & G2 & "');",
            "SELECT Count(PurchaseOrder.PONumber) FROM (PurchaseOrder  INNER JOIN PurchaseOrderDetail ON PurchaseOrder.POID =  PurchaseOrderDetail.POID) INNER JOIN PurchaseOrderReceived ON PurchaseOrderDetail.PODetailID = PurchaseOrderReceived.PODetailID WHERE PurchaseOrder.PONumber='PO-23' ;", "1"},
        New String() {"Settings", "INSERT INTO Settings (SettingID, UserID, SettingValue) VALUES ('WEEK_WEEKBEGINDAY', '', '2');",
            "SELECT SettingValue FROM Settings WHERE SettingID='WEEK_WEEKBEGINDAY' AND (UserID IS NULL OR UserID='')", "2"},
        New String() {"TermsTable", "INSERT INTO TermsTable (TermID, Name, GraceDays) VALUES ('" & G1 & "', 'Net 30', 30);",
            "SELECT TermID, Name, GraceDays FROM TermsTable;", G1},
        New String() {"TimeEntry", "INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEDate, aHours, StopTime) VALUES ('" & G1 & "', 'E26', 'P26', 'A26', '03/04/2024', 1.5, 600); INSERT INTO TimeEntry (TEID, EmployeeID, ProjectID, ActivityID, TEDate, aHours, StopTime) VALUES ('" & G2 & "', 'E26', 'P26', 'A26', '03/04/2024', 2, 780);",
            "SELECT TOP 1 StopTime FROM TimeEntry WHERE EmployeeID='E26' AND TEDate='03/04/2024' ORDER BY StopTime Desc;", "780"}
    }

    ''' <summary>
    ''' Feeds the theory one argument per case, the table name in column 0. The test looks up the
    ''' rest of the row itself, so each case shows in the runner under its table name.
    ''' </summary>
    Public Shared Iterator Function Tables() As IEnumerable(Of Object())
        ' One yield per entry, so adding a row to Cases adds a test case with no other change.
        For Each c In Cases
            Yield New Object() {c(0)}
        Next
    End Function

    ''' <summary>
    ''' Runs any batch against the fixture's catalog and returns TableIn's DataTable. Insert batches
    ''' go through here too, and their returned table is ignored.
    ''' </summary>
    Private Shared Function Run(sql As String) As DataTable
        Return TableIn(NewSchemaDataFile.Catalog, sql)
    End Function

    <Theory, MemberData(NameOf(Tables))>
    Public Sub TableTakesTheRowsAndAnswersTheCodesStatement(table As String)
        ' Array.Find returns the first entry whose name matches. Every argument comes from Tables,
        ' so a match exists. Table names must stay unique, or a later duplicate's rows and
        ' statement would never run.
        Dim c = Array.Find(Cases, Function(x) x(0) = table)
        ' An empty insert string skips the insert step. Miscellaneous uses this and relies on rows
        ' the new data file already holds.
        If c(1) <> "" Then Run(c(1))
        ' Each case's inserted rows use keys with their own number suffix (P9, E10, P22, E26...).
        ' So counts such as ProjectControl's Count(*) = 1 and TimeEntry's TOP 1 give the same
        ' answer in any test order, even though all cases share one file.
        Dim dt = Run(c(2))
        ' Requires at least one row first, so an empty result fails here with a clear message
        ' rather than inside Contains.
        Assert.NotEmpty(dt.Rows)
        ' Compares the column named ID when the result has one, else column 0. Activity's ID
        ' column holds "A1 |. Design |. Service |. 12.5". BudgetActivity has no ID, so column 0
        ' gives "A3". For EmployeeProjectData, ID is the table's own column: the union returns the
        ' P11b row (G2) plus its predecessor (G1), and the NOT IN drops G2, leaving "A11P".
        Dim col = If(dt.Columns.Contains("ID"), dt.Columns("ID").Ordinal, 0)
        ' Passes if any row's value starts with the expected text, ignoring case. Expense's full
        ' string continues past "0.5" with markup and "NR". EmployeeGroup expects "Eve  |. EMP"
        ' with two spaces, because the null EmpLName becomes '' between two ' ' separators.
        ' Client's expected text keeps its trailing space.
        Assert.Contains(dt.Rows.Cast(Of DataRow)(), Function(r) r(col).ToString().StartsWith(c(3), StringComparison.OrdinalIgnoreCase))
    End Sub

    ''' <summary>The tables the code writes through a command builder (PurchaseOrder and PurchaseOrderDetail insert,
    ''' SecurityTable update, as PurchaseOrder and CopyTo do) need their keys; the page's own selects read the rows.</summary>
    <Fact>
    Public Sub CommandBuilderWritesPurchaseOrdersAndSecurity()
        ' A new POID on each run, so the header row, the detail row and the later lookups all tie
        ' to this run's rows.
        Dim poid = Guid.NewGuid()
        Using cn As New SqlConnection(ConnStr(NewSchemaDataFile.Catalog))
            cn.Open()
            ' WHERE 1 = 2 returns no rows but gives the adapter the table's columns.
            ' SqlCommandBuilder derives its INSERT from that select. The header table runs first,
            ' so the detail row's POID refers to a header already written.
            For Each sel In {"SELECT * FROM PurchaseOrder WHERE 1 = 2 ;", "select * from PurchaseOrderDetail where 1=2"}
                ' The builder attaches itself to the adapter, so da.Update uses its generated
                ' commands without them being assigned.
                Dim da As New SqlDataAdapter(sel, cn), cb As New SqlCommandBuilder(da), dt As New DataTable
                da.Fill(dt)
                Dim r = dt.NewRow()
                r("POID") = poid
                ' Only the PurchaseOrder select has a PONumber column, so that test picks header
                ' fields versus detail fields per loop pass.
                If dt.Columns.Contains("PONumber") Then
                    r("PONumber") = "PO-CB" : r("PODate") = Today : r("VendorID") = "V1" : r("ShipToType") = 0 : r("IsInActive") = 0
                    r("POMemo") = "memo" : r("CreatedBy") = "U1" : r("CreatedOn") = Now : r("LastUpdated") = Now.ToUniversalTime()
                Else
                    ' Units 3 times Rate 12.5 gives 37.5, the POAmount asserted below.
                    r("PODetailID") = Guid.NewGuid() : r("ItemID") = "A1" : r("ItemType") = 1 : r("Units") = 3.0 : r("Rate") = 12.5
                End If
                dt.Rows.Add(r)
                ' Sends the one added row as an INSERT through the builder's command.
                da.Update(dt)
            Next
            ' SqlCommandBuilder can derive UPDATE only when the select returns a primary key or
            ' unique column. Otherwise Update throws, so this step checks that SecurityTable has
            ' its key.
            Dim sec As New SqlDataAdapter("SELECT SecurityTable.* FROM SecurityTable", cn), scb As New SqlCommandBuilder(sec), st As New DataTable
            ' Inserted directly, before Fill, so the filled table holds an existing row that
            ' Update must send as an UPDATE, not an INSERT.
            Using ins As New SqlCommand("INSERT INTO SecurityTable (ModuleID, EmployeeID, Settings) VALUES (44, 'CB1', '|1|1|')", cn)
                ins.ExecuteNonQuery()
            End Using
            ' Loads every SecurityTable row. The indexes below are used as ModuleID, EmployeeID
            ' and Settings, matching the final check.
            sec.Fill(st)
            ' Changes the settings of the row inserted above (ModuleID 44) from "|1|1|" to
            ' "|0|1|", which marks it modified.
            st.Rows(0)(2) = "|0|1|"
            ' Adds a second CB1 row with ModuleID 0, so one Update call must run both a generated
            ' UPDATE and a generated INSERT.
            Dim n = st.NewRow() : n(0) = 0 : n(1) = "CB1" : n(2) = "x|y" : st.Rows.Add(n)
            ' Writes the modified row and the added row in one call.
            sec.Update(st)
        End Using
        ' Reads the header back by its key in the braced GUID form, which SQL Server accepts for a
        ' uniqueidentifier.
        Assert.Equal("PO-CB", Run("SELECT PONumber FROM PurchaseOrder WHERE POID = '{" & poid.ToString() & "}';").Rows(0)(0))
        ' The purchase-order page's own select. It left joins each header to the per-POID sum of
        ' Units * Rate from the detail rows, so a header with no details gets a null POAmount.
        Dim po = Run("  SELECT * FROM (SELECT PurchaseOrder.* FROM PurchaseOrder) AS PurchaseOrder LEFT JOIN (SELECT POID AS POIDD, SUM(Units * Rate) AS POAmount FROM PurchaseOrderDetail GROUP BY POID) AS POD ON PurchaseOrder.POID = POD.POIDD ORDER BY PONumber ASC")
        ' DataTable.Select filters in memory to this run's header. Its POAmount must be 3 * 12.5 =
        ' 37.5, which shows the detail row was written under the same POID.
        Assert.Equal(37.5, CDbl(po.Select("PONumber = 'PO-CB'")(0)("POAmount")))
        Dim s = Run("SELECT SecurityTable.* FROM SecurityTable WHERE EmployeeID='CB1';")
        ' Sorting by ModuleID puts 0 ("x|y") before 44 ("|0|1|"). So "x|y,|0|1|" confirms both the
        ' insert and the update reached CB1's rows.
        Assert.Equal("x|y,|0|1|", String.Join(",", From r In s.Select("", "ModuleID") Select CStr(r("Settings"))))
    End Sub
End Class

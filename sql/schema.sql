-- The data file's schema (SQL Server T-SQL), shared by BQOWSWebService and WebSuite.
-- One CREATE TABLE per table, in alphabetical order; the comment above each names who reads it.
-- Conventions the code relies on:
--   * flags hold -1/0 in smallint columns (the SQL compares them with -1), never bit;
--   * GUID keys are uniqueidentifier (the SQL compares them with '{...}' literals);
--   * a flag or rate the code reads without a NULL check is NOT NULL DEFAULT 0, so that
--     `IsInActive <> -1` and `CDbl(...)` hold for rows written by any program.
-- Rows every data file must hold follow the tables.

-- AccountList: GetDataTables (income/expense accounts list).
CREATE TABLE AccountList (
    AccountID nvarchar(50) NOT NULL PRIMARY KEY,
    AccountName nvarchar(100) NULL,
    AccountTypeID int NULL,
    IsInActive smallint NOT NULL DEFAULT 0
);

-- AccountTypeList: GetDataTables (joined to AccountList).
CREATE TABLE AccountTypeList (
    AccountTypeID int NOT NULL PRIMARY KEY,
    AccountTypeName nvarchar(100) NULL
);

-- Activity: service lists and time entries, PurchaseOrder items, BRINOMEXAjax rates, GetDataTables, Allocate.
CREATE TABLE Activity (
    ActivityID nvarchar(50) NOT NULL PRIMARY KEY,
    ActivityDescription nvarchar(255) NULL,
    ActivityBillable smallint NOT NULL DEFAULT 0,
    AC_MinHours float NOT NULL DEFAULT 0,
    AC_BillRate money NOT NULL DEFAULT 0,
    AC_CostRate money NOT NULL DEFAULT 0,
    Tax1_Rate float NOT NULL DEFAULT 0,
    Tax2_Rate float NOT NULL DEFAULT 0,
    Tax3_Rate float NOT NULL DEFAULT 0,
    AC_Memo nvarchar(max) NULL,
    IncomeAccountID nvarchar(50) NULL,
    ExpenseAccountID nvarchar(50) NULL,
    Other1 nvarchar(255) NULL,
    Other2 nvarchar(255) NULL,
    Other3 nvarchar(255) NULL,
    IsInActive smallint NOT NULL DEFAULT 0,
    LastUpdated datetime NULL
);

-- ActivityGroup: GetDataTables (activity groups in the items lists).
CREATE TABLE ActivityGroup (
    AGID nvarchar(50) NOT NULL PRIMARY KEY,
    AGDesc nvarchar(255) NULL,
    IsInActive smallint NOT NULL DEFAULT 0
);

-- ActivityGroupDetail: GetDataTables, fee-schedule rates (PurchaseOrder, BRINOMEXAjax).
CREATE TABLE ActivityGroupDetail (
    AGID nvarchar(50) NOT NULL,
    ActivityID nvarchar(50) NOT NULL,
    PRIMARY KEY (AGID, ActivityID)
);

-- BudgetActivity: GetDataTables (project budget filters).
CREATE TABLE BudgetActivity (
    BudgetID nvarchar(50) NOT NULL,
    EmployeeID nvarchar(50) NULL,
    ActivityID nvarchar(50) NULL,
    EGID nvarchar(50) NULL,
    AGID nvarchar(50) NULL
);

-- BudgetExpense: GetDataTables (project budget filters).
CREATE TABLE BudgetExpense (
    BudgetID nvarchar(50) NOT NULL,
    EmployeeID nvarchar(50) NULL,
    ExpID nvarchar(50) NULL,
    EGID nvarchar(50) NULL,
    XGID nvarchar(50) NULL
);

-- Client: PurchaseOrder (ship-to clients and addresses).
CREATE TABLE Client (
    ClientID nvarchar(50) NOT NULL PRIMARY KEY,
    ClientCompany nvarchar(255) NULL,
    Status nvarchar(20) NULL,
    EmployeeID nvarchar(50) NULL,
    ClientStreet nvarchar(255) NULL,
    ClientStreet2 nvarchar(255) NULL,
    ClientCity nvarchar(100) NULL,
    ClientState nvarchar(50) NULL,
    ClientZip nvarchar(20) NULL
);

-- ClientContact: PurchaseOrder (ship-to contacts and addresses).
CREATE TABLE ClientContact (
    CliConID nvarchar(50) NOT NULL PRIMARY KEY,
    CliConCompany nvarchar(255) NULL,
    ClientID nvarchar(50) NULL,
    CliConStreet nvarchar(255) NULL,
    CliConStreet2 nvarchar(255) NULL,
    CliConCity nvarchar(100) NULL,
    CliConState nvarchar(50) NULL,
    CliConZip nvarchar(20) NULL
);

-- CurrencyMultiplier: BRINOMEXAjax (employee/vendor currency).
CREATE TABLE CurrencyMultiplier (
    CurrencyID uniqueidentifier NOT NULL PRIMARY KEY,
    CurrentMultiplier float NULL,
    CurrencySymbol nvarchar(10) NULL
);

-- Employee: everyone; login (EmpPassword, IsWebUser, Status), hosted sign-in (OnlineActID), CopyTo (EmpNSS).
CREATE TABLE Employee (
    EmployeeID nvarchar(50) NOT NULL PRIMARY KEY,
    EmpFName nvarchar(100) NULL,
    EmpLName nvarchar(100) NULL,
    EmpTitle nvarchar(100) NULL,
    EmpEmail nvarchar(255) NULL,
    EmpNSS nvarchar(255) NULL,
    EmpManager nvarchar(50) NULL,
    SubmitTo nvarchar(50) NULL,
    Status nvarchar(20) NULL,
    IsSub smallint NOT NULL DEFAULT 0,
    StandardHours float NULL,
    EmpBillRate money NOT NULL DEFAULT 0,
    EmpCostRate money NOT NULL DEFAULT 0,
    EmpOTBillRate money NULL,
    EmpOTCostRate money NULL,
    OverheadFactor float NULL,
    CurrencyID uniqueidentifier NULL,
    OnlineActID nvarchar(100) NULL,
    EmpPassword nvarchar(255) NULL,
    IsWebUser smallint NOT NULL DEFAULT 0,
    LastUpdated datetime NULL
);

-- EmployeeControl: PurchaseOrder, Allocate, GetDataTables (ControlType 1 project, 2 activity, 3 expense).
CREATE TABLE EmployeeControl (
    EmployeeID nvarchar(50) NOT NULL,
    ControlType smallint NOT NULL,
    ControlID nvarchar(50) NOT NULL,
    Billable smallint NULL,
    PRIMARY KEY (EmployeeID, ControlType, ControlID)
);

-- EmployeeGroup: Allocate, GetDataTables.
CREATE TABLE EmployeeGroup (
    EGID nvarchar(50) NOT NULL PRIMARY KEY,
    EGName nvarchar(255) NULL,
    IsInActive smallint NOT NULL DEFAULT 0,
    IsVendorGroup smallint NOT NULL DEFAULT 0
);

-- EmployeeGroupDetail: Allocate, fee-schedule rates, GetDataTables.
CREATE TABLE EmployeeGroupDetail (
    EGID nvarchar(50) NOT NULL,
    EmployeeID nvarchar(50) NOT NULL,
    PRIMARY KEY (EGID, EmployeeID)
);

-- EmployeeProjectData: Allocate Hours & Units (allocations; written by BQWS_EmployeeProjectData).
CREATE TABLE EmployeeProjectData (
    LineID uniqueidentifier NOT NULL PRIMARY KEY,
    ProjectID nvarchar(50) NULL,
    EmployeeID nvarchar(50) NULL,
    ID nvarchar(50) NULL,
    Units float NULL,
    Description nvarchar(255) NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    PredecessorTask uniqueidentifier NULL,
    PercentComplete float NULL,
    Delay int NULL,
    Priority int NULL,
    IsExpense smallint NOT NULL DEFAULT 0,
    IsItemGroup smallint NOT NULL DEFAULT 0,
    IsEmployeeGroup smallint NOT NULL DEFAULT 0,
    TextMemo nvarchar(max) NULL,
    LastUpdated datetime NULL
);

-- Expense: service lists and expense entries, PurchaseOrder items, BRINOMEXAjax rates, GetDataTables.
CREATE TABLE Expense (
    ExpID nvarchar(50) NOT NULL PRIMARY KEY,
    ExpDescription nvarchar(255) NULL,
    ExpBillable smallint NOT NULL DEFAULT 0,
    Reimbursable smallint NOT NULL DEFAULT 0,
    ExpCost money NOT NULL DEFAULT 0,
    ExpMarkup float NOT NULL DEFAULT 0,
    Tax1_Rate float NOT NULL DEFAULT 0,
    Tax2_Rate float NOT NULL DEFAULT 0,
    Tax3_Rate float NOT NULL DEFAULT 0,
    PurchaseTaxRate float NULL,
    Exp_Memo nvarchar(max) NULL,
    IncomeAccountID nvarchar(50) NULL,
    ExpenseAccountID nvarchar(50) NULL,
    IsInActive smallint NOT NULL DEFAULT 0,
    LastUpdated datetime NULL
);

-- ExpenseGroup: GetDataTables.
CREATE TABLE ExpenseGroup (
    XGID nvarchar(50) NOT NULL PRIMARY KEY,
    XGName nvarchar(255) NULL,
    IsInActive smallint NOT NULL DEFAULT 0
);

-- ExpenseGroupDetail: GetDataTables, fee-schedule rates.
CREATE TABLE ExpenseGroupDetail (
    XGID nvarchar(50) NOT NULL,
    ExpID nvarchar(50) NOT NULL,
    PRIMARY KEY (XGID, ExpID)
);

-- ExpenseLog: service (GetExpenseLog, SaveExpenseEntryData through BQExpenseLog.ExpenseEntry).
CREATE TABLE ExpenseLog (
    ELID uniqueidentifier NOT NULL PRIMARY KEY,
    ELDate datetime NULL,
    EmployeeID nvarchar(50) NULL,
    ProjectID nvarchar(50) NULL,
    ExpID nvarchar(50) NULL,
    ELDescription nvarchar(255) NULL,
    ELUnits float NULL,
    ELCost money NULL,
    ELCostAmt money NULL,
    ELMarkup float NULL,
    ELChgAmt money NULL,
    ELbillable smallint NOT NULL DEFAULT 0,
    Reimbursable smallint NOT NULL DEFAULT 0,
    ELPosted smallint NULL,
    ELBilled nvarchar(1) NULL,
    ApprovalStatus smallint NULL,
    ApprovedBy nvarchar(50) NULL,
    ELMemo nvarchar(max) NULL,
    ShowMemoOnInvoice smallint NULL,
    ShowMemoOnJournal smallint NULL,
    IncomeAccountID nvarchar(50) NULL,
    ExpenseAccountID nvarchar(50) NULL,
    LastUpdated datetime NULL
);

-- FeeSchedule: PurchaseOrder and BRINOMEXAjax (service fee schedule of a project).
CREATE TABLE FeeSchedule (
    FSID nvarchar(50) NOT NULL PRIMARY KEY,
    Status nvarchar(20) NULL
);

-- FeeScheduleDetail: PurchaseOrder and BRINOMEXAjax (rates; NULL FSBillRate/FSCostRate means "use defaults").
CREATE TABLE FeeScheduleDetail (
    FSID nvarchar(50) NOT NULL,
    ActivityID nvarchar(50) NULL,
    EmployeeID nvarchar(50) NULL,
    EGID nvarchar(50) NULL,
    AGID nvarchar(50) NULL,
    FSBillRate money NULL,
    FSCostRate money NULL,
    FSOTMulti float NULL,
    FSDirectMulti float NULL,
    FSBRMarkup float NULL,
    FSMinHours float NULL,
    FSMemo nvarchar(max) NULL,
    Classification nvarchar(50) NULL,
    PriorityNumber int NULL
);

-- FeeScheduleDetailExp: PurchaseOrder and BRINOMEXAjax (expense rates).
CREATE TABLE FeeScheduleDetailExp (
    FSExpID nvarchar(50) NOT NULL,
    ExpID nvarchar(50) NULL,
    EmployeeID nvarchar(50) NULL,
    EGID nvarchar(50) NULL,
    XGID nvarchar(50) NULL,
    ExpCost money NOT NULL DEFAULT 0,
    Amount money NOT NULL DEFAULT 0,
    FSExpMarkup float NOT NULL DEFAULT 0,
    Reimbursable smallint NOT NULL DEFAULT 0,
    Tax1_Rate float NOT NULL DEFAULT 0,
    Tax2_Rate float NOT NULL DEFAULT 0,
    Tax3_Rate float NOT NULL DEFAULT 0,
    Classification nvarchar(50) NULL,
    PriorityNumber int NULL
);

-- FeeScheduleExp: PurchaseOrder and BRINOMEXAjax (expense fee schedule of a project).
CREATE TABLE FeeScheduleExp (
    FSExpID nvarchar(50) NOT NULL PRIMARY KEY,
    Status nvarchar(20) NULL
);

-- IDChangeHistory: WebSuite gp_ChangeIDHistoryAddRecord (record IDs changed or deleted; ChangeType 1 = delete).
CREATE TABLE IDChangeHistory (
    HistoryID uniqueidentifier NOT NULL PRIMARY KEY,
    ChangeType smallint NOT NULL,
    TableName nvarchar(100) NOT NULL,
    OldID nvarchar(100) NULL,
    NewID nvarchar(100) NULL,
    ChangedBy nvarchar(50) NULL,
    ChangedOn datetime NOT NULL
);

-- LinkedFiles: service (GetLinkedFiles, DownloadFile), WebSuite attachment counts (EntryType 8 = purchase order).
CREATE TABLE LinkedFiles (
    LinkedFileID uniqueidentifier NOT NULL PRIMARY KEY,
    LinkedRecordID uniqueidentifier NULL,
    EntryType smallint NULL,
    FileURL nvarchar(500) NULL,
    Description nvarchar(255) NULL,
    LastUpdated datetime NULL
);

-- Messages: WebSuite gf_SendMessage (in-app messages between users).
CREATE TABLE Messages (
    MessageID uniqueidentifier NOT NULL PRIMARY KEY,
    FromEmployeeID nvarchar(50) NOT NULL,
    ToEmployeeID nvarchar(50) NOT NULL,
    MessageText nvarchar(max) NOT NULL,
    SentOn datetime NOT NULL,
    IsRead smallint NOT NULL DEFAULT 0
);

-- Miscellaneous: service getWebSuiteVersion (first two characters of VersionNum), CheckIsSecurityOn and the login (SecurityOn).
CREATE TABLE Miscellaneous (
    VersionNum nvarchar(20) NOT NULL,
    SecurityOn smallint NOT NULL
);

-- NotificationMembers: Allocate (who is told about an allocation; EntryType 0 = allocation).
CREATE TABLE NotificationMembers (
    EmployeeID nvarchar(50) NOT NULL,
    IsGroup smallint NOT NULL DEFAULT 0,
    NotificationMethod smallint NULL,
    NotifyUpon smallint NULL,
    EntryType smallint NOT NULL,
    LinkedRecordID uniqueidentifier NULL
);

-- Project: service lists and entries, PurchaseOrder, Allocate, BRINOMEXAjax, GetDataTables.
CREATE TABLE Project (
    ProjectID nvarchar(50) NOT NULL PRIMARY KEY,
    ProjectName nvarchar(255) NULL,
    ClientID nvarchar(50) NULL,
    EmployeeID nvarchar(50) NULL,
    ProjectStatus nvarchar(20) NULL,
    ProjectStreet nvarchar(255) NULL,
    ProjectStreet2 nvarchar(255) NULL,
    ProjectCity nvarchar(100) NULL,
    ProjectState nvarchar(50) NULL,
    ProjectZip nvarchar(20) NULL,
    FSID nvarchar(50) NULL,
    FSExpID nvarchar(50) NULL,
    BudgetID nvarchar(50) NULL,
    Use_EmpfromBudgetOnly smallint NOT NULL DEFAULT 0,
    Use_ACfromBudgetOnly smallint NOT NULL DEFAULT 0,
    Use_ECfromBudgetOnly smallint NOT NULL DEFAULT 0,
    PreventTEEL smallint NOT NULL DEFAULT 0,
    PreventEL smallint NOT NULL DEFAULT 0,
    ACRateSwitch smallint NOT NULL DEFAULT 0,
    LastUpdated datetime NULL
);

-- ProjectControl: Allocate, GetDataTables (ControlType 1 employee, 2 activity, 3 expense).
CREATE TABLE ProjectControl (
    ProjectID nvarchar(50) NOT NULL,
    ControlType smallint NOT NULL,
    ControlID nvarchar(50) NOT NULL,
    Billable smallint NULL,
    PRIMARY KEY (ProjectID, ControlType, ControlID)
);

-- PurchaseOrder: Purchase Order page (header rows; inserted through OleDbCommandBuilder).
CREATE TABLE PurchaseOrder (
    POID uniqueidentifier NOT NULL PRIMARY KEY,
    PONumber nvarchar(50) NULL,
    PODate datetime NULL,
    VendorID nvarchar(50) NULL,
    ClientID nvarchar(50) NULL,
    CliConID nvarchar(50) NULL,
    ProjectID nvarchar(50) NULL,
    ShipToType smallint NULL,
    ShipToAddress nvarchar(max) NULL,
    POMemo nvarchar(max) NULL,
    TermID uniqueidentifier NULL,
    IsInActive smallint NOT NULL DEFAULT 0,
    ApprovalStatus smallint NULL,
    SubmittedBy nvarchar(50) NULL,
    ApprovedBy nvarchar(50) NULL,
    CreatedBy nvarchar(50) NULL,
    CreatedOn datetime NULL,
    LastUpdated datetime NULL
);

-- PurchaseOrderDetail: Purchase Order page (line items; inserted through OleDbCommandBuilder).
CREATE TABLE PurchaseOrderDetail (
    PODetailID uniqueidentifier NOT NULL PRIMARY KEY,
    POID uniqueidentifier NOT NULL,
    ItemID nvarchar(50) NULL,
    ItemType smallint NULL,
    Description nvarchar(255) NULL,
    ProjectID nvarchar(50) NULL,
    ClientID nvarchar(50) NULL,
    Units float NULL,
    Rate float NULL,
    PODMemo nvarchar(max) NULL,
    CreatedOn datetime NULL,
    LastUpdated datetime NULL
);

-- PurchaseOrderReceived: Purchase Order page (counted and deleted with their line item).
CREATE TABLE PurchaseOrderReceived (
    PODetailID uniqueidentifier NOT NULL
);

-- SecurityTable: CopyTo (updated through OleDbCommandBuilder, columns read by ordinal), security helpers.
CREATE TABLE SecurityTable (
    ModuleID smallint NOT NULL,
    EmployeeID nvarchar(50) NOT NULL,
    Settings nvarchar(4000) NOT NULL,
    PRIMARY KEY (ModuleID, EmployeeID)
);

-- Settings: the settings helpers (gf_GetSettings/gf_WriteSettings, service GetSettings);
-- UserID '' holds the global value of a setting, an upper-cased EmployeeID that user's own.
CREATE TABLE Settings (
    SettingID nvarchar(100) NOT NULL,
    UserID nvarchar(50) NOT NULL,
    SettingValue nvarchar(max) NULL,
    PRIMARY KEY (SettingID, UserID)
);

-- TermsTable: Purchase Order page (payment terms).
CREATE TABLE TermsTable (
    TermID uniqueidentifier NOT NULL PRIMARY KEY,
    Name nvarchar(100) NULL,
    GraceDays int NULL
);

-- TimeEntry: service (GetTimeEntry, SaveTimeEntryData through BQTimeEntry.TimeEntry), Allocate actual hours, BRINOMEXAjax.
CREATE TABLE TimeEntry (
    TEID uniqueidentifier NOT NULL PRIMARY KEY,
    EmployeeID nvarchar(50) NULL,
    ProjectID nvarchar(50) NULL,
    ActivityID nvarchar(50) NULL,
    TEDate datetime NULL,
    TEDescription nvarchar(255) NULL,
    TEHours float NULL,
    aHours float NULL,
    StopTime float NULL,
    TEBill smallint NOT NULL DEFAULT 0,
    TEOT smallint NOT NULL DEFAULT 0,
    TEBillRate money NULL,
    TECostRate money NULL,
    TEPosted smallint NULL,
    TEBillStatus nvarchar(1) NULL,
    ApprovalStatus smallint NULL,
    ApprovedBy nvarchar(50) NULL,
    TEMemo nvarchar(max) NULL,
    ShowMemoOnInvoice smallint NULL,
    ShowMemoOnJournal smallint NULL,
    IncomeAccountID nvarchar(50) NULL,
    ExpenseAccountID nvarchar(50) NULL,
    Tax1 float NULL,
    Tax2 float NULL,
    Tax3 float NULL,
    Other1 nvarchar(255) NULL,
    Other2 nvarchar(255) NULL,
    Other3 nvarchar(255) NULL,
    LastUpdated datetime NULL
);

-- WorkFlow: WebSuite gf_DeleteFromWorkFlow (approval workflow rows of a record; EntityType 15 = purchase order).
CREATE TABLE WorkFlow (
    WorkFlowID uniqueidentifier NOT NULL PRIMARY KEY,
    EntityType smallint NOT NULL,
    EntityID nvarchar(50) NOT NULL,
    EmployeeID nvarchar(50) NULL,
    Status smallint NULL,
    LastUpdated datetime NULL
);

-- Rows every data file holds: the service reads the major version from the first two characters of VersionNum
-- (13 and up: accounts, taxes, Other1-3); security is off in a new data file (SecurityOn -1 turns it on).
INSERT INTO Miscellaneous (VersionNum, SecurityOn) VALUES ('13.0', 0);

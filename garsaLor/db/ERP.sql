-- The main catalog (DataConnectionString; also DataConnectionString_JV_POSTING and ReportDataConnection):
-- every table, reference row and stored procedure that garsaLor uses. Loaded by the SQL Server
-- stand-in as catalog ERP (batches split on GO).

CREATE TABLE Currency (
    CID int NULL,
    CurrencyID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(20) NULL,
    Name nvarchar(100) NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    Symbol nvarchar(10) NULL,
    ExchangeRateUpdatedOn datetime NULL,
    CompanyID uniqueidentifier NULL,
    [DEFAULT] nvarchar(10) NULL,
    COM_ID varchar(10) NULL
)
GO

CREATE TABLE CurrencyDtls (
    CurrencyId uniqueidentifier NULL,
    FromDate datetime NULL,
    ToDate datetime NULL,
    ExchangeDt datetime NULL,
    PExchangeRate numeric(18,6) NULL,
    SExchangeRate numeric(18,6) NULL,
    ExchangeRate numeric(18,6) NULL
)
GO

CREATE TABLE faChartOfAccounts (
    AccountID uniqueidentifier NOT NULL PRIMARY KEY,
    AccountCode nvarchar(50) NULL,
    AccountName nvarchar(200) NULL,
    ParentCode nvarchar(50) NULL,
    Level int NULL,
    Type nvarchar(10) NULL,
    SubType nvarchar(20) NULL,
    AccountType nvarchar(10) NULL,
    isCtrlAccount bit NULL,
    isSystem bit NULL DEFAULT 0
)
GO

CREATE TABLE faAccountLocation (
    AccountLocationID uniqueidentifier NOT NULL DEFAULT NEWID() PRIMARY KEY,
    AccountID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    YN nvarchar(10) NULL
)
GO

CREATE TABLE faAccountLocationDocType (
    AccountLocationDoctypeID uniqueidentifier NOT NULL PRIMARY KEY,
    DocType nvarchar(10) NULL,
    AccountLocationID uniqueidentifier NULL
)
GO

CREATE TABLE faAccountLocationGroup (
    AccountLocationGroupID uniqueidentifier NOT NULL PRIMARY KEY,
    AccountLocationID uniqueidentifier NULL,
    GroupCode nvarchar(50) NULL
)
GO

CREATE TABLE faGroup (
    GroupCode nvarchar(50) NOT NULL PRIMARY KEY,
    GroupName nvarchar(200) NULL,
    ParentCode nvarchar(50) NULL,
    LevelInTree int NULL,
    GroupTypeID uniqueidentifier NULL,
    IsDeleted bit NULL DEFAULT 0,
    isQuery nvarchar(10) NULL DEFAULT 'N',
    SQLQuery nvarchar(max) NULL,
    PositionInBranch int NULL,
    Hierarchy nvarchar(1000) NULL
)
GO

CREATE TABLE faGroupTypeMstr (
    GroupTypeID uniqueidentifier NOT NULL PRIMARY KEY,
    GroupTypeCode nvarchar(50) NULL,
    HasAccountLocationMapping bit NULL,
    Exclude nvarchar(1000) NULL,
    IncludeAccSubtype nvarchar(1000) NULL
)
GO

CREATE TABLE faGroupAccount (
    GroupAccountID uniqueidentifier NOT NULL PRIMARY KEY,
    GroupCode nvarchar(50) NULL,
    AccountID uniqueidentifier NULL,
    Sr int NULL,
    FunctionCode nvarchar(50) NULL
)
GO

CREATE TABLE FaDocTypeMstr (
    DocType nvarchar(10) NOT NULL PRIMARY KEY,
    Description nvarchar(200) NULL,
    RevDocType nvarchar(10) NULL,
    UserDocType nvarchar(10) NULL,
    isBank bit NULL DEFAULT 0,
    TaxReq nvarchar(10) NULL,
    IsMatching bit NULL,
    isMenuItem bit NULL,
    isSystem bit NULL,
    isimport bit NULL DEFAULT 0,
    MenuOrder int NULL,
    SubMenuName nvarchar(100) NULL
)
GO

CREATE TABLE faDoctypeDtls (
    DocType nvarchar(10) NULL,
    AccountType nvarchar(10) NULL,
    Mandatory nvarchar(10) NULL,
    DrCrPosition nvarchar(10) NULL,
    Multiple nvarchar(10) NULL,
    HasTds nvarchar(10) NULL,
    HasGRN nvarchar(10) NULL,
    DtlsReq nvarchar(10) NULL,
    DtlsReqType nvarchar(20) NULL
)
GO

CREATE TABLE faStatus (
    Status nvarchar(10) NOT NULL PRIMARY KEY,
    StatusName nvarchar(50) NULL,
    StatusLevel int NULL
)
GO

CREATE TABLE faDocTypeStatusMapping (
    DocType nvarchar(10) NULL,
    Status nvarchar(10) NULL
)
GO

CREATE TABLE faDocuments (
    DocumentID uniqueidentifier NOT NULL PRIMARY KEY,
    DocNo nvarchar(50) NULL,
    DocDate datetime NULL,
    EntryNo nvarchar(50) NULL,
    EntryDate datetime NULL,
    CompanyID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    DocType nvarchar(10) NULL,
    Status nvarchar(10) NULL,
    Narration nvarchar(1000) NULL,
    RefID uniqueidentifier NULL,
    RefNo nvarchar(100) NULL,
    RefDate datetime NULL,
    RefNo1 nvarchar(100) NULL,
    RefDate1 datetime NULL,
    DueDate datetime NULL,
    UserID nvarchar(50) NULL,
    YearID uniqueidentifier NULL,
    MonthID uniqueidentifier NULL,
    RevDocID uniqueidentifier NULL,
    isRecurring nvarchar(10) NULL,
    SystemDate datetime NULL DEFAULT getdate(),
    ApprovedBy nvarchar(50) NULL,
    ApprovedDate datetime NULL,
    SND_DOC_ID nvarchar(50) NULL,
    IsPDC char(1) NULL
)
GO

CREATE TABLE faGeneralLedger (
    GeneralLedgerID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    AccountType nvarchar(10) NULL,
    AccountID uniqueidentifier NULL,
    MainAccountID uniqueidentifier NULL,
    Debit numeric(18,2) NULL,
    Credit numeric(18,2) NULL,
    Narration nvarchar(1000) NULL,
    LocationID uniqueidentifier NULL,
    isContraEntry bit NULL,
    TdsValue numeric(18,2) NULL,
    SeqNo int NULL,
    Recod bit NULL DEFAULT 0
)
GO

CREATE TABLE faGLAnalysis (
    GLAnalysisID uniqueidentifier NOT NULL PRIMARY KEY,
    GeneralLedgerID uniqueidentifier NULL,
    LOBID uniqueidentifier NULL,
    CostCenterGroupCode nvarchar(50) NULL,
    CostCenterCode nvarchar(50) NULL,
    CostCenterGroupName nvarchar(200) NULL,
    CostCenterName nvarchar(200) NULL,
    GroupLevel1Code nvarchar(50) NULL,
    GroupLevel2Code nvarchar(50) NULL,
    GroupLevel1Name nvarchar(200) NULL,
    GroupLevel2Name nvarchar(200) NULL,
    Amount numeric(18,2) NULL,
    SeqNo int NULL
)
GO

CREATE TABLE faGLAnalysisDtls (
    GLAnalysisID uniqueidentifier NULL,
    AnalysisCode nvarchar(50) NULL,
    GroupCode nvarchar(50) NULL,
    DtlsCode nvarchar(50) NULL,
    AnalysisName nvarchar(200) NULL,
    GroupName nvarchar(200) NULL,
    DtlsName nvarchar(200) NULL,
    Amount numeric(18,2) NULL,
    SeqNo int NULL
)
GO

CREATE TABLE faMatchingReference (
    MatchingReferenceID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    GeneralLedgerID uniqueidentifier NULL,
    RefDocumentID uniqueidentifier NULL,
    RefGeneralLedgerID uniqueidentifier NULL,
    AdjustedDr numeric(18,2) NULL,
    AdjustedCr numeric(18,2) NULL,
    LoginDate datetime NULL,
    isMatching nvarchar(10) NULL,
    isPosted bit NULL
)
GO

CREATE TABLE faTaxDetails (
    TaxDetailsID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    PurchaseChargeID uniqueidentifier NULL,
    TaxableAmt numeric(18,2) NULL,
    TaxAmt numeric(18,2) NULL,
    TaxRate numeric(18,4) NULL,
    TaxFormID uniqueidentifier NULL,
    TaxBase nvarchar(20) NULL,
    SeqNo int NULL
)
GO

CREATE TABLE faTDSDtls (
    GeneralLedgerID uniqueidentifier NULL,
    TdsID uniqueidentifier NULL,
    TaxableAmt numeric(18,2) NULL,
    BasicRate numeric(18,4) NULL,
    BasicAmt numeric(18,2) NULL,
    SurchargeRate numeric(18,4) NULL,
    SurchargeAmt numeric(18,2) NULL,
    CESSRATE numeric(18,4) NULL,
    CESSAMT numeric(18,2) NULL,
    SeqNo int NULL
)
GO

CREATE TABLE faTdsMstr (
    TdsID uniqueidentifier NOT NULL PRIMARY KEY,
    TdsCode nvarchar(50) NULL,
    TdsName nvarchar(200) NULL,
    AccountID uniqueidentifier NULL,
    BasicRate numeric(18,4) NULL,
    SurchargeRate numeric(18,4) NULL,
    CessRate numeric(18,4) NULL
)
GO

CREATE TABLE FaBankDtls (
    BankDtlsID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    GeneralLedgerID uniqueidentifier NULL,
    UDF01 nvarchar(100) NULL,
    UDF02 nvarchar(100) NULL,
    UDF03 nvarchar(200) NULL,
    UDF04 nvarchar(200) NULL,
    UDF05 nvarchar(200) NULL,
    printed nvarchar(10) NULL
)
GO

CREATE TABLE faBankDtlsMstr (
    BankDtlsID int NOT NULL PRIMARY KEY,
    BankDtlsName nvarchar(100) NULL
)
GO

CREATE TABLE faBankBranchMstr (
    BankBranchID uniqueidentifier NOT NULL PRIMARY KEY,
    Name nvarchar(200) NULL,
    Code nvarchar(50) NULL,
    Address1 nvarchar(200) NULL,
    Address2 nvarchar(200) NULL,
    Address3 nvarchar(200) NULL,
    City nvarchar(100) NULL,
    State nvarchar(100) NULL,
    Country nvarchar(100) NULL,
    Phone nvarchar(50) NULL,
    Fax nvarchar(50) NULL,
    Email nvarchar(100) NULL,
    AccountNo nvarchar(50) NULL,
    Pin nvarchar(20) NULL,
    BankAccountType nvarchar(50) NULL,
    IfscCode nvarchar(20) NULL,
    LastChequeNumber bigint NULL DEFAULT 0,
    Padding int NULL DEFAULT 0
)
GO

CREATE TABLE faBankBranchLocDtls (
    BankBranchID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    Snd_Acc_Id nvarchar(50) NULL
)
GO

CREATE TABLE faBankReco (
    BankRecoID uniqueidentifier NOT NULL PRIMARY KEY,
    LocationID uniqueidentifier NULL,
    BankBranchID uniqueidentifier NULL,
    StatementDate datetime NULL,
    LastReconciledDate datetime NULL,
    OpeningBalance numeric(18,2) NULL,
    BankBalance numeric(18,2) NULL,
    Draft bit NULL,
    Deleted bit NULL DEFAULT 0,
    RecoNo int NULL
)
GO

CREATE TABLE faBankRecoDtls (
    BankRecoDtlsID uniqueidentifier NOT NULL PRIMARY KEY,
    BankRecoID uniqueidentifier NULL,
    GeneralLedgerID uniqueidentifier NULL,
    ClearingDate datetime NULL
)
GO

CREATE TABLE faApprovalLimit (
    DocType nvarchar(10) NULL,
    UserID nvarchar(50) NULL,
    LocationID uniqueidentifier NULL,
    FromLimit numeric(18,2) NULL,
    ToLimit numeric(18,2) NULL
)
GO

CREATE TABLE faChargesMstr (
    ChargeID uniqueidentifier NOT NULL PRIMARY KEY,
    DocType nvarchar(10) NULL,
    DebitCredit nvarchar(10) NULL,
    PurchaseChargeID uniqueidentifier NULL,
    AccountID uniqueidentifier NULL,
    ProductTypeID uniqueidentifier NULL,
    ProvAccountID uniqueidentifier NULL,
    ProvDebitCredit nvarchar(10) NULL
)
GO

CREATE TABLE FaTaxFormTrack (
    DocumentID uniqueidentifier NULL,
    AccountID uniqueidentifier NULL,
    TaxFormID uniqueidentifier NULL,
    TaxFormNo nvarchar(50) NULL,
    TaxFormDt datetime NULL
)
GO

CREATE TABLE FaDocumentTracking (
    TrackinID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    Status nvarchar(10) NULL,
    UpdatedBy nvarchar(50) NULL,
    LoginDate datetime NULL
)
GO

CREATE TABLE DocumentTracking (
    TrackinID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    Status nvarchar(50) NULL,
    UpdatedBy nvarchar(50) NULL,
    LoginDate datetime NULL
)
GO

CREATE TABLE faGrnItem (
    GrnItemID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    StockDocumentID uniqueidentifier NULL,
    PurchaseOrderID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    BillQty numeric(18,4) NULL,
    ChallanQty numeric(18,4) NULL,
    SeqNo int NULL
)
GO

CREATE TABLE faGrnItemCharge (
    GrnItemChargeID uniqueidentifier NOT NULL PRIMARY KEY,
    GrnItemID uniqueidentifier NULL,
    PurchaseChargeID uniqueidentifier NULL,
    BillAmt numeric(18,4) NULL,
    SeqNo int NULL,
    AmendPoID uniqueidentifier NULL
)
GO

CREATE TABLE MenuList (
    MenuName nvarchar(100) NULL,
    Hidden nvarchar(10) NULL
)
GO

CREATE TABLE comLookUp (
    LookUpPK nvarchar(20) NOT NULL PRIMARY KEY,
    LookUpType nvarchar(50) NULL,
    LookUpData nvarchar(20) NULL,
    DataDesc nvarchar(200) NULL
)
GO

CREATE TABLE comParameter (
    ParamName nvarchar(100) NOT NULL PRIMARY KEY,
    ParamValue nvarchar(1000) NULL
)
GO

CREATE TABLE comPkGeneration (
    TableName nvarchar(100) NULL,
    FieldName nvarchar(100) NULL,
    DocType nvarchar(10) NULL,
    FieldHdrValue nvarchar(50) NULL,
    ModuleName nvarchar(20) NULL,
    FieldCounter int NULL,
    PaddingWidth int NULL,
    LocationID uniqueidentifier NULL,
    YearID uniqueidentifier NULL,
    PreFix nvarchar(20) NULL,
    PaddingWith nvarchar(5) NULL,
    MonthID uniqueidentifier NULL,
    BankCode nvarchar(50) NULL,
    DocDate datetime NULL
)
GO

CREATE TABLE comCompanyMstr (
    CompanyID uniqueidentifier NOT NULL PRIMARY KEY,
    CompanyCode nvarchar(50) NULL,
    CompanyName nvarchar(200) NULL,
    Logo varbinary(max) NULL,
    StartDate datetime NULL,
    Snd_Com_Id nvarchar(50) NULL
)
GO

CREATE TABLE comLocMstr (
    LocationID uniqueidentifier NOT NULL PRIMARY KEY,
    LocShortName nvarchar(50) NULL,
    Code nvarchar(50) NULL,
    LocName nvarchar(200) NULL,
    Name nvarchar(200) NULL,
    LocType uniqueidentifier NULL,
    AccountCode nvarchar(50) NULL,
    AccountID uniqueidentifier NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    CompanyID uniqueidentifier NULL,
    Address1 nvarchar(200) NULL,
    Address2 nvarchar(200) NULL,
    Address3 nvarchar(200) NULL,
    City nvarchar(100) NULL,
    State nvarchar(100) NULL,
    Country nvarchar(100) NULL,
    Division nvarchar(100) NULL,
    Range nvarchar(100) NULL,
    Phone nvarchar(50) NULL,
    Fax nvarchar(50) NULL,
    Faxno nvarchar(50) NULL,
    Email nvarchar(100) NULL,
    Pin nvarchar(20) NULL,
    Pan_no nvarchar(50) NULL,
    MSTNo nvarchar(50) NULL,
    BSTNo nvarchar(50) NULL,
    CSTNO nvarchar(50) NULL,
    DrugLicNo1 nvarchar(100) NULL,
    DrugLicNo2 nvarchar(100) NULL,
    InsPolicy nvarchar(100) NULL,
    EccNo nvarchar(50) NULL,
    CentralEx nvarchar(100) NULL,
    ExecReg nvarchar(100) NULL,
    Remarks nvarchar(500) NULL,
    IsActive nvarchar(10) NULL,
    Show nvarchar(10) NULL,
    IsHOF nvarchar(10) NULL,
    IsServerDate nvarchar(10) NULL,
    DocNoPrefix nvarchar(20) NULL,
    ARNoPrefix nvarchar(20) NULL,
    SND_LOC_ID nvarchar(50) NULL,
    LotNoPrefix varchar(50) NULL,
    GRNPrefix nvarchar(20) NULL
)
GO

CREATE TABLE LocationType (
    LocationTypeID uniqueidentifier NOT NULL PRIMARY KEY,
    Name nvarchar(100) NULL,
    Code varchar(50) NULL
)
GO

CREATE TABLE comLineOfBusiness (
    LOBID uniqueidentifier NOT NULL PRIMARY KEY,
    LOBCODE nvarchar(50) NULL,
    LOBNAME nvarchar(200) NULL,
    ISCOMPANYLOB nvarchar(10) NULL,
    Lob_Active nvarchar(10) NULL,
    CompanyID uniqueidentifier NULL,
    snd_lob_ID varchar(20) NULL,
    CompanyCode varchar(20) NULL,
    ACCROSS_LOB char(1) NULL,
    FaGroupID nvarchar(50) NULL
)
GO

CREATE TABLE comMonthMstr (
    YearPeriodID uniqueidentifier NOT NULL PRIMARY KEY,
    YearPK uniqueidentifier NULL,
    YearID int NULL,
    PeriodID int NULL,
    Name nvarchar(50) NULL,
    FromDate datetime NULL,
    Upto_Date datetime NULL,
    Locked nvarchar(10) NULL,
    ModuleID nvarchar(50) NULL,
    LocationID uniqueidentifier NULL
)
GO

CREATE TABLE comYearMstr (
    YearPK uniqueidentifier NOT NULL PRIMARY KEY,
    YearID int NULL,
    Name nvarchar(50) NULL,
    FinYear nvarchar(20) NULL,
    FinYearStart datetime NULL,
    FinYearEnd datetime NULL,
    Locked nvarchar(10) NULL,
    UserID nvarchar(50) NULL,
    EntryDate datetime NULL,
    LocationID uniqueidentifier NULL,
    ModuleID nvarchar(50) NULL
)
GO

CREATE TABLE Counters (
    CounterID uniqueidentifier NOT NULL PRIMARY KEY,
    CompanyID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    DocumentType nvarchar(20) NULL,
    BookID uniqueidentifier NULL,
    YearID uniqueidentifier NULL,
    SerialNumber int NULL,
    DocumentDate datetime NULL,
    DefinationID uniqueidentifier NULL,
    ProductTypeID uniqueidentifier NULL,
    ItemTypePrefix nvarchar(20) NULL,
    LocationPrefix nvarchar(20) NULL,
    Padding int NULL DEFAULT 0
)
GO

CREATE TABLE comDataTag (
    CompanyCode nvarchar(50) NULL,
    LocShortName nvarchar(50) NULL,
    TransferTo nvarchar(50) NULL,
    YearID int NULL,
    TagNo int NULL
)
GO

CREATE TABLE IBISErpSystemProperties (
    Name nvarchar(100) NOT NULL PRIMARY KEY,
    Value nvarchar(100) NULL
)
GO

CREATE TABLE IbisReports (
    ReportID nvarchar(50) NULL,
    ModuleName nvarchar(50) NULL
)
GO

CREATE TABLE CodeType (
    CodeTypeID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(50) NULL,
    Name nvarchar(100) NULL
)
GO

CREATE TABLE Store (
    StoreID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(50) NULL,
    Name nvarchar(200) NULL,
    Type uniqueidentifier NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    LocationID uniqueidentifier NULL
)
GO

CREATE TABLE comAddress (
    PartyID uniqueidentifier NULL,
    AddrType nvarchar(10) NULL,
    Address1 nvarchar(200) NULL,
    Address2 nvarchar(200) NULL,
    Address3 nvarchar(200) NULL,
    City nvarchar(100) NULL,
    State nvarchar(100) NULL,
    Country nvarchar(100) NULL,
    PIN nvarchar(20) NULL,
    AddressID uniqueidentifier NULL,
    PartyType varchar(10) NULL,
    PartyCode varchar(50) NULL,
    ContactPerson varchar(100) NULL,
    Phone varchar(100) NULL,
    Fax varchar(100) NULL,
    Email varchar(100) NULL,
    Mobile varchar(100) NULL,
    website varchar(100) NULL
)
GO

CREATE TABLE comSuppMstr (
    SupplierID uniqueidentifier NOT NULL PRIMARY KEY,
    SupplierCode nvarchar(50) NULL,
    SupplierName nvarchar(200) NULL,
    AccountID uniqueidentifier NULL,
    CreditP numeric(18,2) NULL,
    Approved nvarchar(10) NULL,
    CompanyID uniqueidentifier NULL,
    SupplierType varchar(20) NULL,
    AccountCode varchar(50) NULL,
    SupplierShortName nvarchar(200) NULL,
    LocImp varchar(1) NULL
)
GO

CREATE TABLE comSuppLocDtl (
    SupplierID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    SupplierCode varchar(50) NULL,
    LocShortName varchar(50) NULL
)
GO

CREATE TABLE cmsEmployee (
    EmployeeID varchar(20) NOT NULL PRIMARY KEY,
    EmployeeName nvarchar(200) NULL,
    CompanyID varchar(50) NULL,
    EmployeeCode nvarchar(50) NULL,
    Gender int NULL,
    MaritalStatus int NULL,
    Dob datetime NULL,
    Anniversary datetime NULL,
    Doj datetime NULL,
    Status char(1) NULL,
    Password nvarchar(50) NULL,
    UserRole varchar(20) NULL,
    ConfirmationDate datetime NULL,
    UserID nvarchar(50) NULL,
    IsAdmin char(1) NULL
)
GO

CREATE TABLE cmsEmployeeDetails (
    EmployeeID varchar(20) NULL,
    EmployeeDetailsID varchar(20) NULL,
    DesignationID varchar(50) NULL,
    SalesHierarchyID varchar(20) NULL,
    FromDate varchar(30) NULL,
    ToDate datetime NULL,
    ReportingTo varchar(20) NULL,
    LOBID varchar(50) NULL,
    DesigUID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    HierarchyID varchar(1000) NULL
)
GO

CREATE TABLE cmsCode (
    CodeID int NOT NULL PRIMARY KEY,
    CodeDesc nvarchar(200) NULL,
    Code nvarchar(50) NULL,
    CodeTypeID int NULL
)
GO

CREATE TABLE cmsMarketingAttribute (
    MarketingAttributeID int NOT NULL PRIMARY KEY,
    DesigID int NULL,
    MarketingAttributeCode nvarchar(50) NULL,
    MarketingAttributeName nvarchar(200) NULL,
    LobID varchar(20) NULL,
    CompanyID varchar(20) NULL
)
GO

CREATE TABLE cmsMarketingHierarchy (
    MarketingAttributeID int NULL,
    MarketingHierarchyID varchar(20) NULL,
    MarketingHierarchyCode nvarchar(50) NULL,
    MarketingHierarchyName nvarchar(200) NULL,
    ParentID varchar(20) NULL,
    Status char(1) NULL,
    Sysdate datetime NULL,
    PoolID varchar(20) NULL,
    LocationID uniqueidentifier NULL,
    HierarchyPath varchar(1000) NULL
)
GO

CREATE TABLE SmplOrder (
    DocumentID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    BoxNo nvarchar(50) NULL,
    Designation nvarchar(100) NULL,
    OrderQty numeric(18,4) NULL,
    TotQty numeric(18,4) NULL,
    PendingQty numeric(18,4) NULL,
    LOBID uniqueidentifier NULL
)
GO

CREATE TABLE smplOrderDtls (
    ProductID uniqueidentifier NULL,
    EmployeeID varchar(20) NULL,
    ReportingTo varchar(20) NULL,
    OrderDtlsQTY numeric(18,4) NULL,
    DocumentID uniqueidentifier NULL,
    OrderDesignation nvarchar(100) NULL,
    PendingQty numeric(18,4) NULL,
    MarketingHierarchyID varchar(20) NULL,
    EmployeeName nvarchar(200) NULL,
    ReportingToName nvarchar(200) NULL,
    Designation nvarchar(100) NULL
)
GO

CREATE TABLE comUserMstr (
    UserID nvarchar(50) NOT NULL PRIMARY KEY,
    FirstName nvarchar(100) NULL,
    MiddleName nvarchar(100) NULL,
    LastName nvarchar(100) NULL,
    FullName nvarchar(200) NULL,
    Department nvarchar(100) NULL,
    Title nvarchar(50) NULL,
    Designation nvarchar(100) NULL,
    Pwd nvarchar(100) NULL,
    CPwd nvarchar(100) NULL,
    Email nvarchar(200) NULL,
    YN nvarchar(10) NULL
)
GO

CREATE TABLE comUserGroupLocation (
    UserGroupLocationID uniqueidentifier NOT NULL PRIMARY KEY,
    UserID nvarchar(50) NULL,
    GroupID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    CompanyID uniqueidentifier NULL,
    YN nvarchar(10) NULL
)
GO

CREATE TABLE comGroupMstr (
    GroupID uniqueidentifier NOT NULL PRIMARY KEY,
    Name nvarchar(100) NULL,
    Description nvarchar(200) NULL
)
GO

CREATE TABLE comGroupUser (
    GroupUserID uniqueidentifier NOT NULL PRIMARY KEY,
    GroupID uniqueidentifier NULL,
    UserID nvarchar(50) NULL
)
GO

CREATE TABLE comRights (
    GroupRightsID uniqueidentifier NOT NULL PRIMARY KEY,
    GroupID uniqueidentifier NULL,
    FormID uniqueidentifier NULL,
    CanAdd nvarchar(10) NULL,
    CanEdit nvarchar(10) NULL,
    CanDelete nvarchar(10) NULL,
    CanUpdate nvarchar(10) NULL,
    CanFind nvarchar(10) NULL,
    CanRefresh nvarchar(10) NULL,
    CanPrint nvarchar(10) NULL,
    CanSubmit nvarchar(10) NULL,
    CanApprove nvarchar(10) NULL,
    CanVoucher nvarchar(10) NULL,
    CanReverse nvarchar(10) NULL,
    CanEmail nvarchar(10) NULL,
    CanReject nvarchar(10) NULL
)
GO

CREATE TABLE ComForm (
    FormID uniqueidentifier NOT NULL PRIMARY KEY,
    FormName nvarchar(200) NULL,
    IsSystem nvarchar(10) NULL DEFAULT '0',
    FormDisplayName nvarchar(200) NULL
)
GO

CREATE TABLE ibisform (
    FormID uniqueidentifier NOT NULL PRIMARY KEY,
    FormName nvarchar(200) NULL
)
GO

CREATE TABLE comUserRights (
    UserID nvarchar(50) NULL,
    LocationID nvarchar(50) NULL,
    FormID uniqueidentifier NULL
)
GO

CREATE TABLE IBISRights (
    LOC_ID nvarchar(50) NULL,
    COM_ID nvarchar(50) NULL,
    LOB_ID nvarchar(50) NULL,
    FormID uniqueidentifier NULL,
    CanAdd nvarchar(10) NULL,
    CanEdit nvarchar(10) NULL,
    CanDelete nvarchar(10) NULL,
    CanUpdate nvarchar(10) NULL,
    CanFind nvarchar(10) NULL,
    CanPrint nvarchar(10) NULL,
    CanApprove nvarchar(10) NULL,
    CanSubmit nvarchar(10) NULL,
    CanReverse nvarchar(10) NULL,
    FormName varchar(100) NULL,
    USER_ID varchar(50) NULL,
    FORM_TYPE varchar(20) NULL,
    Description nvarchar(500) NULL,
    CanRefresh varchar(1) NULL
)
GO

CREATE TABLE documentType (
    DocumentType nvarchar(20) NOT NULL PRIMARY KEY,
    Description nvarchar(200) NULL,
    IsAppreq bit NULL
)
GO

CREATE TABLE Document (
    DocumentID uniqueidentifier NOT NULL PRIMARY KEY,
    UserDocumentNumber nvarchar(50) NULL,
    DocumentDate datetime NULL,
    DocumentType nvarchar(20) NULL,
    CompanyID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    CreatedBy nvarchar(50) NULL,
    PreparedBy nvarchar(50) NULL,
    CurrencyID uniqueidentifier NULL,
    ExchangeRate numeric(18,6) NULL,
    LOBID uniqueidentifier NULL,
    YearID uniqueidentifier NULL,
    BookID uniqueidentifier NULL,
    DocumentNumber int NULL,
    DueDate datetime NULL,
    ReconcilationDate datetime NULL,
    Remarks varchar(255) NULL,
    ApprovedBy varchar(50) NULL,
    IssuedBy varchar(50) NULL,
    PreparedDate datetime NULL,
    Status varchar(50) NULL DEFAULT 'Open',
    ApprovedDate datetime NULL,
    ImportStatus varchar(100) NULL DEFAULT 'Pending',
    referenceid uniqueidentifier NULL,
    IssuedDate datetime NULL,
    IsRecurring varchar(1) NULL,
    SysDate datetime NULL,
    RefNo nvarchar(50) NULL,
    RefDate datetime NULL,
    SND_DOC_ID varchar(50) NULL
)
GO

CREATE TABLE ApprovalMatrix (
    MatrixID uniqueidentifier NOT NULL PRIMARY KEY,
    LocationID uniqueidentifier NULL,
    DocumentType nvarchar(20) NULL,
    CrUserID nvarchar(50) NULL,
    NoOfApprovals int NULL
)
GO

CREATE TABLE ApprovalMatrixDtls (
    MatrixID uniqueidentifier NULL,
    App_Level int NULL,
    App_UserID nvarchar(50) NULL,
    [Min] numeric(18,2) NULL,
    [Max] numeric(18,2) NULL
)
GO

CREATE TABLE Approvals (
    DocumentID uniqueidentifier NULL,
    Doc_Value numeric(18,2) NULL,
    App_Level int NULL,
    App_User_ID nvarchar(50) NULL,
    IsApproved bit NULL,
    ApprovedDate datetime NULL
)
GO

CREATE TABLE PaymentTerms (
    PaymentID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(50) NULL,
    Name nvarchar(200) NULL
)
GO

CREATE TABLE PaymentTermsDTLS (
    PaymentDTLSID uniqueidentifier NOT NULL PRIMARY KEY,
    PaymentID uniqueidentifier NULL,
    SNo int NULL,
    BasedOn nvarchar(50) NULL,
    After_days int NULL,
    Percentage numeric(18,4) NULL
)
GO

CREATE TABLE PurchaseCharge (
    PurchaseChargeID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(50) NULL,
    Name nvarchar(200) NULL,
    Basis nvarchar(10) NULL,
    ISTax bit NULL,
    TaxCatg uniqueidentifier NULL,
    TaxValue numeric(18,4) NULL,
    IsAdd int NULL,
    CompanyID uniqueidentifier NULL,
    AccountID uniqueidentifier NULL,
    IsCosting char(1) NULL,
    IsCenvat bit NULL
)
GO

CREATE TABLE PurchaseOrder (
    PurchaseOrderID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    AccountID uniqueidentifier NULL,
    Status nvarchar(50) NULL,
    CreditDays int NULL,
    RefId uniqueidentifier NULL,
    PurchaseOrderDefinationID uniqueidentifier NULL,
    AmendmentNo int NULL,
    RefNo varchar(50) NULL,
    AddressID uniqueidentifier NULL,
    TransportID uniqueidentifier NULL,
    PaymentTerms nvarchar(500) NULL,
    PaymentTermsID uniqueidentifier NULL,
    DeliveryInstructions nvarchar(500) NULL,
    SpecialInstructions nvarchar(500) NULL,
    AcknowledgementNo varchar(50) NULL,
    AcknowledgementDate datetime NULL,
    AcknowledgementRemarks nvarchar(500) NULL,
    ValidFromDate datetime NULL,
    ValidUptodate datetime NULL,
    ProductTypeID uniqueidentifier NULL,
    AmendmentDate datetime NULL,
    SuppApprvdProducts varchar(10) NULL,
    IsServicePO bit NULL
)
GO

CREATE TABLE PurchaseOrderProduct (
    PurchaseOrderProductID uniqueidentifier NULL,
    PurchaseOrderID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    Quantity numeric(18,4) NULL,
    BasicPrice numeric(18,4) NULL,
    BillQty numeric(18,4) NULL,
    LandedCost numeric(18,4) NULL,
    QuotationID uniqueidentifier NULL,
    Status varchar(50) NULL,
    ProductCQCQuotationID uniqueidentifier NULL,
    RateContractProductID uniqueidentifier NULL,
    Description nvarchar(500) NULL,
    StandardID uniqueidentifier NULL,
    DeliveryTo uniqueidentifier NULL,
    DeliveryDate datetime NULL,
    ReceivedQuantity numeric(18,4) NULL,
    FQty numeric(18,4) NULL,
    [Per] numeric(18,4) NULL,
    IsAmended bit NULL,
    TaxForm varchar(50) NULL,
    BrandID uniqueidentifier NULL,
    UOMID uniqueidentifier NULL,
    SEQID uniqueidentifier NULL,
    sysdate datetime NULL
)
GO

CREATE TABLE PurchaseorderAdvancePayment (
    AdvancePaymentID uniqueidentifier NULL,
    PurchaseOrderID uniqueidentifier NULL,
    Amount numeric(18,2) NULL,
    PayableAt nvarchar(100) NULL,
    For_Adv nvarchar(200) NULL,
    ReqBy nvarchar(100) NULL,
    Status int NULL,
    FaDocumentID uniqueidentifier NULL,
    CompanyID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    LOBID uniqueidentifier NULL,
    YearID uniqueidentifier NULL,
    PONO varchar(50) NULL,
    USERname varchar(50) NULL,
    CurrencyID uniqueidentifier NULL,
    ExchangeRate numeric(18,4) NULL,
    Remarks nvarchar(500) NULL,
    LoginDate datetime NULL
)
GO

CREATE TABLE PurchaseIndent (
    DocumentID uniqueidentifier NULL,
    Status nvarchar(50) NULL,
    PurchaseIndentID uniqueidentifier NULL,
    UserID varchar(50) NULL,
    DepartmentID uniqueidentifier NULL,
    L1 varchar(50) NULL,
    L2 varchar(50) NULL,
    L3 varchar(50) NULL,
    L4 varchar(50) NULL,
    ProductTypeID uniqueidentifier NULL
)
GO

CREATE TABLE GRNData (
    GRNDataID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    GRNDefinationID uniqueidentifier NULL,
    AccountID uniqueidentifier NULL,
    ChallanNumber nvarchar(50) NULL,
    ChallanDate datetime NULL,
    Status nvarchar(50) NULL,
    ActualsPosted bit NULL DEFAULT 0,
    FaDocumentID uniqueidentifier NULL,
    GateEntryNumber varchar(50) NULL,
    GateEntryDate datetime NULL,
    InvoiceNumber varchar(50) NULL,
    InvoiceDate datetime NULL,
    LRNumber varchar(50) NULL,
    LRDate datetime NULL,
    TransportID uniqueidentifier NULL,
    GRNAmount numeric(18,4) NULL,
    CenvatAmount numeric(18,4) NULL,
    Remarks nvarchar(500) NULL,
    InvoiceType varchar(20) NULL,
    TaxableAmount numeric(18,4) NULL,
    TaxAmount numeric(18,4) NULL,
    NonTaxableAmount numeric(18,4) NULL,
    isCenvatTaken bit NULL,
    FaCenvatDocumentID uniqueidentifier NULL
)
GO

CREATE TABLE GRNDefination (
    GRNDefinationID uniqueidentifier NOT NULL PRIMARY KEY,
    Name nvarchar(200) NULL,
    Code nvarchar(50) NULL,
    GRNTypeID uniqueidentifier NULL,
    LedgerID uniqueidentifier NULL,
    ProductTypeID uniqueidentifier NULL,
    PurchaseAccountID uniqueidentifier NULL,
    grnsamplingapprovalreqd varchar(10) NULL,
    InvCntlAccountID uniqueidentifier NULL,
    isCenvatReq bit NULL,
    GrnPrefix varchar(20) NULL
)
GO

CREATE TABLE DeliveryChallan (
    DeliveryChallanID uniqueidentifier NOT NULL PRIMARY KEY,
    FaDocumentID uniqueidentifier NULL,
    AccountID uniqueidentifier NULL,
    TransportID uniqueidentifier NULL,
    LrNumber varchar(50) NULL,
    Lrdate datetime NULL,
    GatePassNumber varchar(50) NULL,
    GatePassDate datetime NULL,
    VehicleNumber varchar(50) NULL,
    NoofShippers numeric(18,4) NULL,
    DocumentID uniqueidentifier NULL,
    DeliveryChallanDefinationID uniqueidentifier NULL,
    GrnDocumentID uniqueidentifier NULL,
    Status varchar(50) NULL,
    DeliverychallanTypeID uniqueidentifier NULL,
    Refno varchar(50) NULL,
    RefDate datetime NULL,
    ConsigneeID uniqueidentifier NULL,
    LoadingPortID uniqueidentifier NULL,
    DischargePortID uniqueidentifier NULL,
    PaymentTermsID uniqueidentifier NULL,
    ContainerDesc varchar(100) NULL,
    PackageDesc varchar(100) NULL
)
GO

CREATE TABLE StockPurchase (
    StockPurchaseID uniqueidentifier NOT NULL PRIMARY KEY,
    StockID uniqueidentifier NULL,
    PurchaseOrderID uniqueidentifier NULL,
    LandedRate numeric(18,6) NULL,
    CenvatRate numeric(18,6) NULL,
    Potency numeric(18,4) NULL,
    SecReceivedQty numeric(18,4) NULL,
    ChallanQty numeric(18,4) NULL,
    ProcurementSource uniqueidentifier NULL,
    ReceivedQty numeric(18,4) NULL,
    Packages numeric(18,4) NULL,
    Status varchar(50) NULL,
    LotNo varchar(50) NULL,
    CurrencyID uniqueidentifier NULL,
    ExchangeRate numeric(18,4) NULL,
    LCostFactor varchar(10) NULL,
    ManufacturerID uniqueidentifier NULL,
    ManufacturingDate datetime NULL,
    ExpiryDate datetime NULL,
    Remark nvarchar(500) NULL,
    RejectQty numeric(18,4) NULL,
    Manufacturer varchar(100) NULL,
    Seq varchar(50) NULL,
    ReturnTypeID uniqueidentifier NULL,
    POUOM uniqueidentifier NULL,
    StoreUOM uniqueidentifier NULL,
    SupplierStandardID uniqueidentifier NULL,
    RejectionReasonCodeID uniqueidentifier NULL,
    AmendNo int NULL,
    ConvFactor numeric(18,4) NULL,
    SecUnitID uniqueidentifier NULL,
    secSamplingQty numeric(18,4) NULL,
    NoOfSamples numeric(18,4) NULL,
    ReSamplingQty numeric(18,4) NULL DEFAULT 0,
    SecReSamplingQty numeric(18,4) NULL,
    NewPotency numeric(18,4) NULL,
    Sampledby varchar(50) NULL,
    PotencyMismatch numeric(18,4) NULL,
    Approvedby varchar(50) NULL
)
GO

CREATE TABLE GrnAnalysis (
    GrnAnalysisID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    StockPurchaseID uniqueidentifier NULL,
    AccountID uniqueidentifier NULL,
    Value numeric(18,6) NULL
)
GO

CREATE TABLE ProductAr (
    ProductArID uniqueidentifier NOT NULL PRIMARY KEY,
    LocationID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    StandardID uniqueidentifier NULL,
    StoreID uniqueidentifier NULL,
    ArNumber nvarchar(50) NULL,
    ArDate datetime NULL,
    ApprovedDate datetime NULL,
    ApprovedQty numeric(18,4) NULL,
    LandedRate numeric(18,4) NULL,
    ExpiryDate datetime NULL,
    SamplingQty numeric(18,4) NULL,
    AllocatedQty numeric(18,4) NULL DEFAULT 0,
    WIPQty numeric(18,4) NULL,
    ReserveQty numeric(18,4) NULL,
    Status varchar(20) NULL,
    BatchNo nvarchar(50) NULL,
    MfgDate datetime NULL,
    ManufacturerID uniqueidentifier NULL,
    GRNDocumentID uniqueidentifier NULL,
    SupplierID uniqueidentifier NULL,
    OldArNumber nvarchar(50) NULL,
    ReSamplingQty numeric(18,4) NULL,
    Hold bit NULL DEFAULT 0,
    -- computed (no code writes it): the lot's free quantity, approved less allocated. Read as the stock
    -- on offer by dsMiscIssue, dsStockAdjustment, dsSAMTransfer, dsISTM, dsDeliveryChallan, dsBMRReview.ExplodeBom,
    -- dsBMRApprove.BMRAllocation, dsSpInvoice and the planning procedures' opening stock below
    BalanceQty AS (ISNULL(ApprovedQty,0) - ISNULL(AllocatedQty,0)),
    SerialNumber int NULL,
    NewPotency numeric(18,4) NULL,
    CenvatRate numeric(18,4) NULL,
    HoldQty numeric(18,4) NULL DEFAULT 0
)
GO

CREATE TABLE RateFile (
    RateFileID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductArID uniqueidentifier NULL,
    PurchaseChargeID uniqueidentifier NULL,
    CalcChargeRate numeric(18,6) NULL,
    DocumentID uniqueidentifier NULL,
    DocDate datetime NULL,
    SystemDate datetime NULL,
    SrNo int NULL DEFAULT 0,
    IsPosted bit NULL DEFAULT 0
)
GO

CREATE TABLE Product (
    ProductID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(50) NULL,
    OldCode nvarchar(50) NULL,
    Name nvarchar(200) NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    ProductClassID uniqueidentifier NULL,
    ProductTypeID uniqueidentifier NULL,
    UnitID uniqueidentifier NULL,
    SecUnitID uniqueidentifier NULL,
    Fraction numeric(18,4) NULL,
    Price numeric(18,4) NULL,
    Specification nvarchar(500) NULL,
    ShelfLifeInMonths int NULL,
    IsContractorProduct bit NULL,
    POUOM uniqueidentifier NULL,
    StoreUOM uniqueidentifier NULL,
    ConvFactor numeric(18,6) NULL,
    IsActive bit NULL,
    SND_PROD_ID nvarchar(50) NULL,
    PYCNumber nvarchar(50) NULL,
    BatchPrefix nvarchar(20) NULL,
    LOBID uniqueidentifier NULL,
    Formula nvarchar(500) NULL,
    CompanyID uniqueidentifier NULL,
    ProductOrderBy int NULL,
    Tolerance numeric(18,4) NULL
)
GO

CREATE TABLE ProductType (
    ProductTypeID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(50) NULL,
    Name nvarchar(200) NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    IsSystem bit NULL,
    ProductTypeDefination nvarchar(20) NULL,
    Prefix nvarchar(20) NULL,
    InvCntlAccountID uniqueidentifier NULL
)
GO

CREATE TABLE ProductGroup (
    ProductGroupID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(50) NULL,
    Name nvarchar(200) NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    CompanyID uniqueidentifier NULL
)
GO

CREATE TABLE ProductClass (
    ProductClassID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(50) NULL,
    Name nvarchar(200) NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    ProductGroupID uniqueidentifier NULL,
    LobID uniqueidentifier NULL
)
GO

CREATE TABLE ProductBatch (
    ProductBatchID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductID uniqueidentifier NULL,
    BatchID nvarchar(50) NULL,
    MfgDate datetime NULL,
    ExpDate datetime NULL,
    SupplierID uniqueidentifier NULL,
    Rate numeric(18,4) NULL,
    Status nvarchar(10) NULL
)
GO

CREATE TABLE ProductMaterial (
    ProductMaterialID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductID uniqueidentifier NULL,
    PurchaseMaxTolerance numeric(18,4) NULL,
    PurchaseMinTolerance numeric(18,4) NULL,
    RetestDays int NULL,
    SamplingQuantity numeric(18,4) NULL,
    RoundOffValue int NULL,
    UpperCoverNorm numeric(18,4) NULL,
    LowerCoverNorm numeric(18,4) NULL,
    IsArRequired bit NULL,
    IsStandardRequired bit NULL,
    BagSize numeric(18,4) NULL
)
GO

CREATE TABLE ProductPack (
    ProductPackID uniqueidentifier NOT NULL PRIMARY KEY,
    SemiProductID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    PackSize numeric(18,4) NULL
)
GO

CREATE TABLE ProductQCParameter (
    ProductQCParameterID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductID uniqueidentifier NULL,
    ParameterID uniqueidentifier NULL,
    BaseValue numeric(18,4) NULL,
    SartDate datetime NULL
)
GO

CREATE TABLE ProductStandard (
    ProductStandardID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductID uniqueidentifier NULL,
    StandardID uniqueidentifier NULL,
    Name nvarchar(200) NULL
)
GO

CREATE TABLE ProductVendor (
    ProductVendorID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductID uniqueidentifier NULL,
    VendorID uniqueidentifier NULL,
    VendorItemCode nvarchar(50) NULL,
    VendorItemName nvarchar(200) NULL,
    StartDate datetime NULL
)
GO

CREATE TABLE ProductPlant (
    PlantProductID uniqueidentifier NOT NULL PRIMARY KEY,
    PlantID uniqueidentifier NULL,
    SemiProductID uniqueidentifier NULL,
    BatchSize numeric(18,4) NULL,
    BatchUnit nvarchar(50) NULL,
    Yield numeric(18,4) NULL
)
GO

CREATE TABLE ProductLocCN (
    LocationCNID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    CoverNorm numeric(18,4) NULL
)
GO

CREATE TABLE ProductPrice (
    ProductID uniqueidentifier NULL,
    Price1 numeric(18,4) NULL,
    Price2 numeric(18,4) NULL
)
GO

CREATE TABLE ProductSales (
    ProductID uniqueidentifier NULL
)
GO

CREATE TABLE Parameter (
    ParameterID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(50) NULL,
    Name nvarchar(200) NULL
)
GO

CREATE TABLE Plant (
    PlantID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(50) NULL,
    Name nvarchar(200) NULL,
    LocationID uniqueidentifier NULL,
    PlantCodePrefix varchar(50) NULL,
    SerialNumber int NULL
)
GO

CREATE TABLE BOMStage (
    BOMStageID uniqueidentifier NOT NULL PRIMARY KEY,
    StageID uniqueidentifier NULL,
    StageYeild numeric(18,4) NULL,
    StageOrder int NULL,
    BomID uniqueidentifier NULL,
    CycleTime varchar(50) NULL,
    FillVolume numeric(18,4) NULL,
    ProductID uniqueidentifier NULL,
    Remark nvarchar(500) NULL,
    StageInQty numeric(18,4) NULL,
    StageOutQty numeric(18,4) NULL,
    StandardPotency numeric(18,4) NULL
)
GO

CREATE TABLE BOMStageProduct (
    BOMStageProductID uniqueidentifier NOT NULL PRIMARY KEY,
    BOMStageID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    StandardID uniqueidentifier NULL,
    MovementType nvarchar(20) NULL,
    Quantity numeric(18,4) NULL,
    ExplosionOrder int NULL,
    IngredientState varchar(20) NULL,
    AdjustedFrom varchar(50) NULL,
    FormulaID uniqueidentifier NULL,
    isbufferCalc bit NULL,
    IsMain bit NULL,
    IsReqQCCal bit NULL,
    LabelClaim numeric(18,4) NULL,
    Overages numeric(18,4) NULL,
    Stages varchar(50) NULL
)
GO

CREATE TABLE BOMStageAlternateProduct (
    BOMStageAlternateProductID uniqueidentifier NOT NULL PRIMARY KEY,
    BOMStageProductID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    StandardID uniqueidentifier NULL,
    Quantity numeric(18,6) NULL,
    Priority int NULL
)
GO

CREATE TABLE ComCountryMstr (
    Country_ID nvarchar(50) NOT NULL PRIMARY KEY,
    Country_Name nvarchar(200) NULL
)
GO

CREATE TABLE ExpProductMapping (
    CompanyID uniqueidentifier NULL,
    Country_ID nvarchar(50) NULL,
    ProductID uniqueidentifier NULL,
    ValidUpto datetime NULL,
    Active nvarchar(10) NULL
)
GO

CREATE TABLE comCustomerMstr (
    CustomerID uniqueidentifier NOT NULL PRIMARY KEY,
    CustomerCode nvarchar(50) NULL,
    CustomerName nvarchar(200) NULL,
    CustomerShortName nvarchar(100) NULL,
    Address1 nvarchar(200) NULL,
    Address2 nvarchar(200) NULL,
    Address3 nvarchar(200) NULL,
    City nvarchar(100) NULL,
    State nvarchar(50) NULL,
    Country nvarchar(50) NULL,
    Phone nvarchar(50) NULL,
    Fax nvarchar(50) NULL,
    Email nvarchar(100) NULL,
    Approved nvarchar(10) NULL,
    LocImp nvarchar(10) NULL,
    CustomerType nvarchar(10) NULL,
    AccountCode nvarchar(50) NULL,
    PIN nvarchar(20) NULL,
    LST nvarchar(50) NULL,
    CST nvarchar(50) NULL,
    DLNO1 nvarchar(50) NULL,
    DLNO2 nvarchar(50) NULL,
    DLNO3 nvarchar(50) NULL,
    PANo nvarchar(50) NULL,
    CentralExNo nvarchar(50) NULL,
    CEDiv nvarchar(100) NULL,
    Range nvarchar(100) NULL,
    AccountID uniqueidentifier NULL,
    IEC_NO nvarchar(50) NULL,
    HS_NO nvarchar(50) NULL,
    AD_CODE nvarchar(50) NULL,
    TAN_NO nvarchar(50) NULL,
    TIN_NO nvarchar(50) NULL
)
GO

CREATE TABLE comCustomerLoc (
    CustomerID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    SND_ACC_ID nvarchar(50) NULL,
    Address1 nvarchar(200) NULL,
    Address2 nvarchar(200) NULL,
    Address3 nvarchar(200) NULL,
    City nvarchar(100) NULL,
    State nvarchar(50) NULL,
    Country nvarchar(50) NULL,
    Phone nvarchar(50) NULL,
    Fax nvarchar(50) NULL,
    Email nvarchar(100) NULL,
    PIN nvarchar(20) NULL,
    LST nvarchar(50) NULL,
    CST nvarchar(50) NULL,
    DLNO1 nvarchar(50) NULL,
    DLNO2 nvarchar(50) NULL,
    DLNO3 nvarchar(50) NULL,
    PANo nvarchar(50) NULL,
    CentralExNo nvarchar(50) NULL,
    CEDiv nvarchar(100) NULL,
    Range nvarchar(100) NULL
)
GO

CREATE TABLE SndIBISParameter (
    COM_ID nvarchar(50) NULL,
    LOB_ID nvarchar(50) NULL,
    LOC_ID nvarchar(50) NULL,
    PARAM_ID nvarchar(100) NULL,
    PARAM_NAME nvarchar(200) NULL,
    PARAM_VALUE nvarchar(1000) NULL
)
GO

CREATE TABLE SndCashBank (
    LOC_ID nvarchar(50) NULL,
    COM_ID nvarchar(50) NULL,
    ACC_ID nvarchar(50) NULL,
    BANKCODE nvarchar(50) NULL,
    CASHBANK nvarchar(10) NULL,
    BANK_ACC nvarchar(50) NULL,
    BANKADD1 nvarchar(200) NULL,
    BANKADD2 nvarchar(200) NULL,
    BANKNAME nvarchar(200) NULL,
    BankAccountType nvarchar(50) NULL,
    BankAccount nvarchar(50) NULL
)
GO

CREATE TABLE SndHoAccountInterface (
    ACC_ID nvarchar(50) NOT NULL PRIMARY KEY,
    ACC_TYPE nvarchar(5) NULL,
    ACC_NAME nvarchar(200) NULL,
    ACC_SHORT nvarchar(50) NULL,
    ACC_INTERFACE nvarchar(50) NULL,
    ACC_ADD1 nvarchar(200) NULL,
    ACC_ADD2 nvarchar(200) NULL,
    ACC_CITY nvarchar(100) NULL,
    STATE_ID nvarchar(50) NULL,
    CST nvarchar(50) NULL,
    LST nvarchar(50) NULL,
    DLN nvarchar(50) NULL,
    IsCredit bit NULL
)
GO

CREATE TABLE SndAccounts (
    LOC_ID nvarchar(50) NULL,
    COM_ID nvarchar(50) NULL,
    ACC_ID nvarchar(50) NULL,
    ACC_CODE nvarchar(50) NULL,
    ACC_NAME nvarchar(200) NULL,
    ACC_TYPE nvarchar(5) NULL,
    START_DATE datetime NULL,
    OP_BAL numeric(18,2) NULL,
    OL_BAL numeric(18,2) NULL,
    ACC_ADDR_ID nvarchar(10) NULL,
    LST nvarchar(50) NULL,
    CST nvarchar(50) NULL,
    DLN nvarchar(50) NULL,
    DLN1 nvarchar(50) NULL,
    DLN2 nvarchar(50) NULL,
    TAX_BASE nvarchar(10) NULL,
    PAN_NO nvarchar(50) NULL,
    CE_NO nvarchar(50) NULL,
    CE_DIVISION nvarchar(100) NULL,
    [RANGE] nvarchar(100) NULL,
    CHEQUE_DEPOSIT_PERIOD int NULL,
    LEDGER_POSTING_PERIOD int NULL,
    LST_VALID_UPTO datetime NULL,
    CST_VALID_UPTO datetime NULL,
    DLN_VALID_UPTO datetime NULL,
    DLN1_VALID_UPTO datetime NULL,
    DLN2_VALID_UPTO datetime NULL,
    ISCREDIT bit NULL,
    CASH_DISC nvarchar(20) NULL,
    TRADE_DISC nvarchar(20) NULL,
    ISTAX_DISC nvarchar(10) NULL,
    SP_DISC nvarchar(20) NULL,
    CUST_SUB_TYPE nvarchar(50) NULL,
    IEC_NO nvarchar(50) NULL,
    HS_NO nvarchar(50) NULL,
    AD_CODE nvarchar(50) NULL,
    TAN_NO nvarchar(50) NULL,
    TIN_NO nvarchar(50) NULL
)
GO

CREATE TABLE SndAccountsAddress (
    LOC_ID nvarchar(50) NULL,
    COM_ID nvarchar(50) NULL,
    ACC_ID nvarchar(50) NULL,
    ACC_ADDR_ID nvarchar(10) NULL,
    PERSON nvarchar(100) NULL,
    ADD1 nvarchar(200) NULL,
    ADD2 nvarchar(200) NULL,
    CITY nvarchar(100) NULL,
    STATE_ID nvarchar(50) NULL,
    COUNTRY_ID nvarchar(50) NULL,
    PIN nvarchar(20) NULL,
    TEL_NO nvarchar(50) NULL,
    FAX_NO nvarchar(50) NULL,
    EMAIL_ID nvarchar(100) NULL,
    URL nvarchar(200) NULL
)
GO

CREATE TABLE SndAccountLimit (
    LOC_ID nvarchar(50) NULL,
    COM_ID nvarchar(50) NULL,
    ACC_ID nvarchar(50) NULL,
    LOB_ID nvarchar(50) NULL,
    CUST_TYPE_ID nvarchar(50) NULL,
    CUST_CREDIT_LIMIT numeric(18,2) NULL,
    CUST_MIN_DESP_LIMIT numeric(18,2) NULL,
    CUST_MAX_INV_LIMIT numeric(18,2) NULL,
    CUST_CREDIT_DAYS int NULL,
    CUST_MKTH_ANAL_ID nvarchar(50) NULL,
    OCTROI numeric(18,4) NULL,
    OVERDUE_INTEREST numeric(18,4) NULL,
    CQ_DD nvarchar(50) NULL,
    OP_BAL numeric(18,2) NULL,
    OL_BAL numeric(18,2) NULL,
    ISACTIVE nvarchar(10) NULL,
    TRANSPORTER_ID nvarchar(50) NULL,
    BANK_ACC_ID nvarchar(50) NULL
)
GO

CREATE TABLE SndHoLocation (
    COM_ID nvarchar(50) NULL,
    LOC_ID nvarchar(50) NULL,
    LOC_NAME nvarchar(200) NULL,
    LOC_TYPE_ID nvarchar(50) NULL,
    LOC_STATE nvarchar(50) NULL,
    LOC_ACTIVE nvarchar(10) NULL,
    LOC_ACC_ID varchar(50) NULL
)
GO

CREATE TABLE SndHoState (
    STATE_ID nvarchar(50) NOT NULL PRIMARY KEY,
    STATE_NAME nvarchar(200) NULL
)
GO

CREATE TABLE SndIBISCustomerSubType (
    COM_ID nvarchar(50) NULL,
    TYPE_ID nvarchar(50) NULL,
    TYPE_NAME nvarchar(200) NULL
)
GO

CREATE TABLE SndIBISNamingAttributes (
    COM_ID nvarchar(50) NULL,
    KEY_ID nvarchar(50) NULL,
    ATTB_NAME nvarchar(200) NULL,
    CUST_TYPE nvarchar(50) NULL
)
GO

CREATE TABLE SndIBISLineOfBusiness (
    COM_ID nvarchar(50) NULL,
    LOB_ID nvarchar(50) NULL,
    LOB_NAME nvarchar(200) NULL,
    LOB_ACTIVE nvarchar(10) NULL,
    IS_COM_LOB nvarchar(10) NULL
)
GO

CREATE TABLE SndHoMarketingAnalysis (
    COM_ID nvarchar(50) NULL,
    LOB_ID nvarchar(50) NULL,
    MKTH_ANAL_ID nvarchar(50) NULL,
    MKTH_ATTB_ID nvarchar(50) NULL,
    MKTH_ANAL_NAME nvarchar(200) NULL,
    IS_ACTIVE nvarchar(10) NULL
)
GO

CREATE TABLE SndTransporter (
    LOC_ID nvarchar(50) NULL,
    TRANSPORTER_ID nvarchar(50) NULL,
    TRANSPORTER_NAME nvarchar(200) NULL
)
GO

CREATE TABLE SndAudit (
    LOC_ID nvarchar(50) NULL,
    USER_ID nvarchar(50) NULL,
    TRAN_NAME nvarchar(200) NULL,
    TRAN_MODE nvarchar(50) NULL,
    SYSTEMDATE datetime NULL,
    SYSTEM_IP nvarchar(50) NULL
)
GO

CREATE TABLE SndQueriesLog (
    LOC_ID nvarchar(50) NULL,
    TO_LOC nvarchar(50) NULL,
    TAG_NO nvarchar(50) NULL,
    SQL_QUERY nvarchar(max) NULL,
    TABLE_NAME nvarchar(100) NULL,
    SOURCE nvarchar(100) NULL
)
GO

CREATE TABLE SndIBISCounter (
    COM_ID nvarchar(50) NULL,
    LOC_ID nvarchar(50) NULL,
    DOC_TYPE nvarchar(50) NULL,
    DOC_SUB_TYPE nvarchar(50) NULL,
    YEAR_ID nvarchar(50) NULL,
    DocumentDate datetime NULL,
    LAST_TRANSACT_DATE datetime NULL
)
GO

CREATE TABLE SndIBISProductAttribute (
    PROD_ATTB_ID nvarchar(50) NOT NULL PRIMARY KEY,
    PROD_ATTB_NAME nvarchar(200) NULL
)
GO

CREATE TABLE SndHoProductAnalysis (
    PROD_ANAL_ID nvarchar(50) NOT NULL PRIMARY KEY,
    PROD_ATTB_ID nvarchar(50) NULL,
    PROD_ANAL_NAME nvarchar(200) NULL
)
GO

CREATE TABLE SndHoProduct (
    PROD_ID nvarchar(50) NOT NULL PRIMARY KEY,
    PROD_CODE nvarchar(50) NULL,
    PROD_NAME nvarchar(200) NULL,
    PROD_SHORT_NAME nvarchar(100) NULL,
    COMPOSITE nvarchar(10) NULL,
    BATCH_ITEM nvarchar(10) NULL,
    SCHEDULED nvarchar(10) NULL,
    UCP varchar(10) NULL,
    PROD_EXP_MONTH int NULL,
    PROD_IDENTITY nvarchar(50) NULL,
    UOM nvarchar(20) NULL,
    BATCH_MASK nvarchar(50) NULL,
    SO_UOM nvarchar(20) NULL,
    SO_UNITS numeric(18,4) NULL,
    GRA_UOM nvarchar(20) NULL,
    GRA_UNITS numeric(18,4) NULL,
    WEIGHT numeric(18,4) NULL,
    VOLUME numeric(18,4) NULL,
    PROD_NEAR_EXP_MONTH int NULL,
    SHIPPER_ID nvarchar(50) NULL,
    SHIPPER_UNITS numeric(18,4) NULL,
    RgaUOM nvarchar(20) NULL,
    RgaUnits numeric(18,4) NULL,
    ISACTIVE nvarchar(10) NULL,
    PACKS_PER_CARTON numeric(18,4) NULL,
    CARTON_PER_SHIPPER numeric(18,4) NULL,
    STCK_MARGIN nvarchar(20) NULL,
    ISCOMBI_PACK nvarchar(10) NULL,
    ISSYSTEM int NULL
)
GO

CREATE TABLE SndHoProductAttribute (
    PROD_ID nvarchar(50) NULL,
    PROD_ANAL_ID bigint NULL,
    PROD_ATTB_ID nvarchar(50) NULL
)
GO

CREATE TABLE SndHoProductCombination (
    PROD_ID nvarchar(50) NULL,
    COMP_PROD_ID bigint NULL,
    QTY numeric(18,4) NULL,
    FREE_QTY numeric(18,4) NULL
)
GO

CREATE TABLE BOM (
    BomID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    BomTypeID uniqueidentifier NULL,
    Code varchar(50) NULL,
    ControlNo varchar(50) NULL,
    EndDate datetime NULL,
    IsVariant bit NULL,
    Name nvarchar(200) NULL,
    PlantID uniqueidentifier NULL,
    RecordDate datetime NULL,
    RecordNo varchar(50) NULL,
    Remark nvarchar(500) NULL,
    RndDate datetime NULL,
    RnDNumber varchar(50) NULL,
    StandardYeild numeric(18,4) NULL,
    StartDate datetime NULL,
    Status varchar(20) NULL,
    SuperRecordNo varchar(50) NULL,
    Version int NULL
)
GO

CREATE TABLE BulkProduction (
    SnopVerID uniqueidentifier NULL,
    ProdPlanID uniqueidentifier NULL,
    AgainstWhichPlan uniqueidentifier NULL,
    BatchSize numeric(18,4) NULL,
    CloStk numeric(18,4) NULL,
    CN numeric(18,4) NULL,
    MonthID uniqueidentifier NULL,
    NoOfBatches numeric(18,4) NULL,
    OpStk numeric(18,4) NULL,
    PlanQty numeric(18,4) NULL,
    ProductID uniqueidentifier NULL,
    ReqQty numeric(18,4) NULL,
    Yield numeric(18,4) NULL
)
GO

CREATE TABLE ChangePharmaGroup (
    TransferQty numeric(18,4) NULL,
    NoOfContainers numeric(18,4) NULL,
    DocumentID uniqueidentifier NULL,
    ProductArID uniqueidentifier NULL,
    NewPharmaGroup uniqueidentifier NULL,
    Status varchar(50) NULL,
    SamplingQty numeric(18,4) NULL,
    NewProdutArID uniqueidentifier NULL,
    ApprovedQty numeric(18,4) NULL,
    RejectQty numeric(18,4) NULL,
    StoreID uniqueidentifier NULL,
    ChangePharmaGroupID uniqueidentifier NULL,
    BalanceQty numeric(18,4) NULL,
    ProductID uniqueidentifier NULL,
    RejectionReasonID uniqueidentifier NULL,
    Type varchar(20) NULL
)
GO

CREATE TABLE comregistration (
    AddressID uniqueidentifier NULL,
    RegId uniqueidentifier NULL,
    RegValue nvarchar(200) NULL
)
GO

CREATE TABLE DeliveryChallanData (
    DeliveryChallanDataID uniqueidentifier NOT NULL PRIMARY KEY,
    StockID uniqueidentifier NULL,
    NoShippers numeric(18,4) NULL,
    DeliveryChallanID uniqueidentifier NULL,
    Rate numeric(18,4) NULL,
    SaleOrderID uniqueidentifier NULL
)
GO

CREATE TABLE DeliveryChallanDefination (
    Code varchar(50) NULL,
    Name nvarchar(200) NULL,
    DeliveryChallanDefinationID uniqueidentifier NOT NULL PRIMARY KEY,
    DelivaryChallanTypeID uniqueidentifier NULL,
    LedgerID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    IsAccountingEffect bit NULL,
    IsExciseUpdate bit NULL,
    IsSystem bit NULL,
    DebitAccountID uniqueidentifier NULL,
    CreditAccountID uniqueidentifier NULL,
    faDocType varchar(100) NULL
)
GO

CREATE TABLE ExpAccountsCheckList (
    COM_ID varchar(20) NULL,
    LOC_ID varchar(20) NULL,
    ACC_ID varchar(50) NULL,
    ID uniqueidentifier NULL
)
GO

CREATE TABLE ExpCheckList (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    NAME nvarchar(200) NULL
)
GO

CREATE TABLE ExpProductPrice (
    LOC_ID varchar(50) NULL,
    Acc_ID varchar(50) NULL,
    PROD_ID varchar(50) NULL,
    Inst_Price numeric(18,4) NULL,
    From_Date datetime NULL,
    To_Date datetime NULL,
    IsActive varchar(1) NULL,
    CurrencyID uniqueidentifier NULL,
    MRP numeric(18,4) NULL,
    DeActive_ON datetime NULL
)
GO

CREATE TABLE FaInvAccountMapping (
    D1AccountID uniqueidentifier NULL,
    C1AccountId uniqueidentifier NULL,
    D2AccountID uniqueidentifier NULL,
    C2AccountId uniqueidentifier NULL,
    ProductTypeID uniqueidentifier NULL,
    Doc_type varchar(10) NULL
)
GO

CREATE TABLE IBISLabels (
    FormName varchar(100) NULL
)
GO

CREATE TABLE LotNumbers (
    SerialNumber int NULL,
    DocumentDate datetime NULL,
    CompanyID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    ProductTypeID uniqueidentifier NULL,
    YearID uniqueidentifier NULL,
    ProductType varchar(20) NULL,
    LocationPrefix varchar(50) NULL,
    LotNumberID uniqueidentifier NOT NULL PRIMARY KEY,
    Year varchar(4) NULL
)
GO

CREATE TABLE planning (
    PlanID uniqueidentifier NOT NULL PRIMARY KEY,
    YearID varchar(50) NULL,
    ProductID uniqueidentifier NULL,
    Landedrate numeric(18,4) NULL,
    Supplier uniqueidentifier NULL,
    PaymentID uniqueidentifier NULL
)
GO

CREATE TABLE PlanningDtls (
    PlanningDtlsID uniqueidentifier NOT NULL PRIMARY KEY,
    PlanID uniqueidentifier NULL,
    WeekID varchar(50) NULL,
    Qty numeric(18,4) NULL,
    PODate datetime NULL
)
GO

CREATE TABLE PMPlan (
    SnopVerID uniqueidentifier NULL,
    PMPlanID uniqueidentifier NOT NULL PRIMARY KEY,
    ItemID uniqueidentifier NULL,
    MonthID uniqueidentifier NULL,
    SrNo int NULL,
    CN numeric(18,4) NULL,
    PharmaID uniqueidentifier NULL,
    UOM varchar(20) NULL,
    OpStk numeric(18,4) NULL,
    ReqQty numeric(18,4) NULL,
    CloStk numeric(18,4) NULL,
    POQty numeric(18,4) NULL,
    Shortage numeric(18,4) NULL,
    AgainstWhichPlan varchar(100) NULL
)
GO

CREATE TABLE ProcessDC (
    ProcessDCID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    SupplierID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    ProductArID uniqueidentifier NULL,
    Source varchar(10) NULL,
    InQuantity numeric(18,4) NULL,
    OutQuantity numeric(18,4) NULL,
    Status varchar(50) NULL
)
GO

CREATE TABLE ProductCQC (
    PurchaseCQCID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    CQCDate datetime NULL,
    LastPurchaseRate numeric(18,4) NULL,
    Remark varchar(255) NULL,
    Status varchar(50) NULL
)
GO

CREATE TABLE ProductCQCQuotation (
    ProductCQCQuotationID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductCQCID uniqueidentifier NULL,
    QuotationProductID uniqueidentifier NULL,
    SystemRank int NULL,
    UserRank int NULL,
    LandedCost numeric(18,4) NULL,
    Adjustment numeric(18,4) NULL,
    Remark varchar(255) NULL
)
GO

CREATE TABLE ProductionDocument (
    Status varchar(50) NULL,
    FromStoreID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    ProductionOrderID uniqueidentifier NULL,
    DocumentID uniqueidentifier NULL,
    RefNo varchar(50) NULL,
    RefDate datetime NULL,
    PlantID uniqueidentifier NULL,
    ProductionDocumentID uniqueidentifier NOT NULL PRIMARY KEY,
    TypeID uniqueidentifier NULL,
    ToStoreID uniqueidentifier NULL,
    eopano varchar(50) NULL,
    RefID uniqueidentifier NULL
)
GO

CREATE TABLE ProductionOrder (
    BatchNo varchar(50) NULL,
    ProductionOrderID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    SemiProductID uniqueidentifier NULL,
    BatchQty numeric(18,4) NULL,
    ActualProductionQty numeric(18,4) NULL,
    PlantID uniqueidentifier NULL,
    CapicityRate numeric(18,4) NULL,
    BomID uniqueidentifier NULL,
    StartDate datetime NULL,
    StatusProduction varchar(100) NULL,
    ActualYeild numeric(18,4) NULL,
    ManufacturingDate datetime NULL,
    ExpiryDate datetime NULL,
    StatusIssue varchar(50) NULL,
    ContractorBatchNo varchar(50) NULL,
    EndDate datetime NULL,
    IsContractor bit NULL,
    RefDate datetime NULL,
    RefNo varchar(50) NULL,
    ShelfLifeInMonths int NULL
)
GO

CREATE TABLE ProductionOrderAllocation (
    documentID uniqueidentifier NULL,
    ProductionOrderID uniqueidentifier NULL,
    BomStageID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    ProductArID uniqueidentifier NULL,
    BomQuantity numeric(18,4) NULL,
    AllocatedQuantity numeric(18,4) NULL,
    ProductionOrderAllocationID uniqueidentifier NULL,
    IssuedQty numeric(18,4) NULL,
    ProductPackID uniqueidentifier NULL,
    StandardID uniqueidentifier NULL,
    Status varchar(20) NULL,
    StoreID uniqueidentifier NULL
)
GO

CREATE TABLE ProductionOrderProduct (
    ProductID uniqueidentifier NULL,
    PlanQuantity numeric(18,4) NULL,
    ActualQuantity numeric(18,4) NULL,
    Remarks nvarchar(500) NULL,
    DocumentID uniqueidentifier NULL,
    ProductionOrderID uniqueidentifier NULL,
    Status varchar(50) NULL,
    ProductionOrderProductID uniqueidentifier NULL,
    BomId uniqueidentifier NULL
)
GO

CREATE TABLE ProductionOrderStage (
    ProductonQuantity numeric(18,4) NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    ProductionOrderID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    BomStageID uniqueidentifier NULL,
    EquivalentQuantity numeric(18,4) NULL,
    SampleQty numeric(18,4) NULL,
    Status varchar(50) NULL,
    ProductionOrderStageID uniqueidentifier NULL,
    Approvedby varchar(50) NULL,
    ReasonID uniqueidentifier NULL
)
GO

CREATE TABLE ProductionPlan (
    SnopVerID uniqueidentifier NULL,
    ProdPlanID uniqueidentifier NULL,
    AgainstWhichPlan uniqueidentifier NULL,
    CloStk numeric(18,4) NULL,
    CN numeric(18,4) NULL,
    MonthID uniqueidentifier NULL,
    OpStk numeric(18,4) NULL,
    PlanQty numeric(18,4) NULL,
    ProductID uniqueidentifier NULL,
    ReqQty numeric(18,4) NULL,
    SrNo int NULL,
    BatchSize numeric(18,4) NULL
)
GO

CREATE TABLE ProductStandardRate (
    StandardRate numeric(18,4) NULL,
    ProductID uniqueidentifier NULL,
    PurchaseChargeID uniqueidentifier NULL,
    FromDate datetime NULL,
    ToDate datetime NULL
)
GO

CREATE TABLE PTNData (
    PtnTypeID uniqueidentifier NULL,
    Quantity numeric(18,4) NULL,
    DocumentID uniqueidentifier NULL,
    StockID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    PTNDataID uniqueidentifier NOT NULL PRIMARY KEY
)
GO

CREATE TABLE PTNType (
    Name nvarchar(200) NULL,
    PTNTypeID uniqueidentifier NOT NULL PRIMARY KEY,
    Code varchar(50) NULL,
    UpdateLedger varchar(1) NULL,
    isQcReq bit NULL
)
GO

CREATE TABLE PurchaseChargeFormula (
    Code varchar(50) NULL,
    Name nvarchar(200) NULL,
    PurchaseChargeFormulaID uniqueidentifier NOT NULL PRIMARY KEY,
    PurchasechargeID uniqueidentifier NULL
)
GO

CREATE TABLE PurchaseChargeFormulaBase (
    PurchaseChargeFormulaBaseID uniqueidentifier NOT NULL PRIMARY KEY,
    PurchaseChargeFormulaID uniqueidentifier NULL,
    BasePurchaseChargeID uniqueidentifier NULL,
    IsADD bit NULL
)
GO

CREATE TABLE PurchaseIndentProduct (
    PurchaseIndentID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    PurchaseIndentProductID uniqueidentifier NOT NULL PRIMARY KEY,
    StandardID uniqueidentifier NULL,
    Quantity numeric(18,4) NULL,
    RequiredDate datetime NULL,
    POQuantity numeric(18,4) NULL,
    Remark nvarchar(500) NULL,
    Status varchar(50) NULL
)
GO

CREATE TABLE PurchaseInquiry (
    PurchaseInquiryID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    VendorID uniqueidentifier NULL,
    ReferenceNo varchar(50) NULL,
    Status varchar(50) NULL,
    SpecialInstructions nvarchar(500) NULL
)
GO

CREATE TABLE PurchaseInquiryProduct (
    PurchaseInquiryID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    PurchaseInquiryProductID uniqueidentifier NOT NULL PRIMARY KEY,
    StandardID uniqueidentifier NULL,
    DeliveryDate datetime NULL,
    MinOrderQuantity numeric(18,4) NULL,
    Status varchar(50) NULL,
    DeliveryTo uniqueidentifier NULL
)
GO

CREATE TABLE PurchaseOrderCCAnalysis (
    PurchaseOrderID uniqueidentifier NULL,
    lobid uniqueidentifier NULL,
    Level1 varchar(50) NULL,
    Level2 varchar(50) NULL,
    Level3 varchar(50) NULL,
    Level4 varchar(50) NULL,
    Level1Name nvarchar(200) NULL,
    Level2Name nvarchar(200) NULL,
    Level3Name nvarchar(200) NULL,
    Level4Name nvarchar(200) NULL
)
GO

CREATE TABLE PurchaseOrderDefination (
    Name nvarchar(200) NULL,
    PurchaseOrderDefinationID uniqueidentifier NOT NULL PRIMARY KEY,
    LocationID uniqueidentifier NULL,
    Code varchar(50) NULL
)
GO

CREATE TABLE PurchaseOrderProductCharge (
    PurchaseOrderProductChargeID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductID uniqueidentifier NULL,
    StandardID uniqueidentifier NULL,
    PurchaseChargeID uniqueidentifier NULL,
    Sr_No int NULL,
    PurchaseChargeFormulaID uniqueidentifier NULL,
    ChargeRate numeric(18,4) NULL,
    ChargeOn numeric(18,4) NULL,
    ChargeValue numeric(18,4) NULL,
    PurchaseOrderID uniqueidentifier NULL,
    CalcChargeRate numeric(18,4) NULL,
    TaxForm varchar(50) NULL
)
GO

CREATE TABLE PurchaseOrderProductIndent (
    PurchaseIndentID uniqueidentifier NULL,
    IndentQuantity numeric(18,4) NULL,
    PurchaseOrderProductID uniqueidentifier NULL,
    PurchaseorderProductIndentID uniqueidentifier NOT NULL PRIMARY KEY,
    POQuantity numeric(18,4) NULL,
    Status varchar(50) NULL
)
GO

CREATE TABLE PVCOrder (
    DocumentId uniqueidentifier NULL,
    CompanyId uniqueidentifier NULL,
    LocationId uniqueidentifier NULL,
    LobId uniqueidentifier NULL,
    AccountId uniqueidentifier NULL,
    RefNo varchar(50) NULL,
    RefDate datetime NULL,
    Status varchar(50) NULL
)
GO

CREATE TABLE PVCOrderDetails (
    DocumenId uniqueidentifier NULL,
    CompanyId uniqueidentifier NULL,
    LocationId uniqueidentifier NULL,
    LobId uniqueidentifier NULL,
    ProdutId uniqueidentifier NULL,
    Quantity numeric(18,4) NULL,
    DocumentId uniqueidentifier NULL
)
GO

CREATE TABLE Quotation (
    QuotationID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    VendorID uniqueidentifier NULL,
    ValidUptoDate datetime NULL,
    ReferenceNumber varchar(50) NULL,
    ReferenceDate datetime NULL,
    PaymentTerms nvarchar(500) NULL,
    DeliveryInstructions nvarchar(500) NULL,
    SpecialInstructions nvarchar(500) NULL,
    Status varchar(50) NULL,
    FreeOnRoad varchar(100) NULL
)
GO

CREATE TABLE QuotationProduct (
    QuotationId uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    QuotationProductID uniqueidentifier NOT NULL PRIMARY KEY,
    PurchaseInquiryID uniqueidentifier NULL,
    StandardID uniqueidentifier NULL,
    Qauntity numeric(18,4) NULL,
    LeadTime numeric(18,2) NULL,
    BasicPrice numeric(18,4) NULL,
    FormID uniqueidentifier NULL,
    CurrencyID uniqueidentifier NULL,
    ExchangeRate numeric(18,4) NULL,
    [Per] numeric(18,4) NULL,
    LandedCost numeric(18,4) NULL,
    Status varchar(50) NULL
)
GO

CREATE TABLE QuotationProductCharge (
    QuotationProductChargeID uniqueidentifier NOT NULL PRIMARY KEY,
    PurchaseChargeID uniqueidentifier NULL,
    Sr_No int NULL,
    PurchaseChargePosition int NULL,
    PurchaseChargeFormulaID uniqueidentifier NULL,
    ChargeRate numeric(18,4) NULL,
    CalcChargeRate numeric(18,4) NULL,
    ChargeOn numeric(18,4) NULL,
    ChargeValue numeric(18,4) NULL,
    QuotationProductID uniqueidentifier NULL
)
GO

CREATE TABLE RateContract (
    RateContractID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    status varchar(50) NULL,
    VendorID uniqueidentifier NULL,
    AmendmentNo int NULL,
    UptoDate datetime NULL
)
GO

CREATE TABLE RateContractProduct (
    RateContractID uniqueidentifier NULL,
    Status varchar(50) NULL,
    ProductID uniqueidentifier NULL,
    MinQuAntity numeric(18,4) NULL,
    LandedCost numeric(18,4) NULL,
    StandardID uniqueidentifier NULL,
    RateContractProductID uniqueidentifier NOT NULL PRIMARY KEY,
    BasicPrice numeric(18,4) NULL
)
GO

CREATE TABLE RegType (
    RegId uniqueidentifier NULL,
    RegName nvarchar(200) NULL,
    RegType varchar(20) NULL
)
GO

CREATE TABLE RFMappingMstr (
    GroupCode varchar(50) NULL,
    PurchaseChargeID uniqueidentifier NULL
)
GO

CREATE TABLE RMPlan (
    SnopVerID uniqueidentifier NULL,
    RMPlanID uniqueidentifier NOT NULL PRIMARY KEY,
    ItemID uniqueidentifier NULL,
    MonthID uniqueidentifier NULL,
    SrNo int NULL,
    CN numeric(18,4) NULL,
    PharmaID uniqueidentifier NULL,
    UOM varchar(20) NULL,
    OpStk numeric(18,4) NULL,
    ReqQty numeric(18,4) NULL,
    CloStk numeric(18,4) NULL,
    POQty numeric(18,4) NULL,
    Shortage numeric(18,4) NULL,
    AgainstWhichPlan varchar(100) NULL
)
GO

CREATE TABLE SamData (
    ProductArID uniqueidentifier NULL,
    DocumentID uniqueidentifier NULL,
    NewValue numeric(18,4) NULL,
    TransferQty numeric(18,4) NULL,
    ReasonID uniqueidentifier NULL,
    NewRate numeric(18,4) NULL,
    TransferToArID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    bookqty numeric(18,4) NULL,
    AvailableQty numeric(18,4) NULL,
    SamDataID uniqueidentifier NOT NULL PRIMARY KEY,
    Rate numeric(18,4) NULL,
    Remarks nvarchar(500) NULL
)
GO

CREATE TABLE SnopLocMapping (
    LocShortName varchar(50) NULL,
    LocationID varchar(100) NULL
)
GO

CREATE TABLE SnopOpBal (
    SnopOpBalID uniqueidentifier NOT NULL PRIMARY KEY,
    LocationId uniqueidentifier NULL,
    YearID uniqueidentifier NULL,
    SnopYearPeriodID uniqueidentifier NULL
)
GO

CREATE TABLE SnopOpBalProduct (
    SnopOpBalProductID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductID uniqueidentifier NULL,
    SnopOpBalID uniqueidentifier NULL,
    YearPeriodID uniqueidentifier NULL
)
GO

CREATE TABLE SnopVersion (
    Version int NULL,
    SnopVerID uniqueidentifier NOT NULL PRIMARY KEY,
    YearPeriodID uniqueidentifier NULL,
    PlanningMonth int NULL,
    DocumentID uniqueidentifier NULL
)
GO

CREATE TABLE Transport (
    Code varchar(50) NULL,
    Name nvarchar(200) NULL,
    TransportID uniqueidentifier NOT NULL PRIMARY KEY,
    LocationID uniqueidentifier NULL,
    StartDate datetime NULL,
    EndDate datetime NULL
)
GO

CREATE TABLE Vendor (
    VendorID uniqueidentifier NULL,
    Code varchar(50) NULL,
    Name nvarchar(200) NULL,
    AccountID uniqueidentifier NULL
)
GO

CREATE TABLE Week (
    YearID varchar(50) NULL,
    WeekID varchar(50) NULL,
    Week_month varchar(50) NULL,
    Monthid int NULL
)
GO

CREATE TABLE DRP (
    ProductID uniqueidentifier NULL,
    ProductName nvarchar(200) NULL,
    DetailsID int NULL,
    Details nvarchar(100) NULL,
    PeriodID int NULL,
    YearPeriodID uniqueidentifier NULL,
    Month nvarchar(50) NULL,
    L1 numeric(18,4) NULL,
    L2 numeric(18,4) NULL,
    L3 numeric(18,4) NULL,
    L4 numeric(18,4) NULL,
    L5 numeric(18,4) NULL,
    L6 numeric(18,4) NULL,
    L7 numeric(18,4) NULL,
    L8 numeric(18,4) NULL,
    L9 numeric(18,4) NULL,
    L10 numeric(18,4) NULL,
    L11 numeric(18,4) NULL,
    L12 numeric(18,4) NULL,
    L13 numeric(18,4) NULL,
    L14 numeric(18,4) NULL,
    L15 numeric(18,4) NULL,
    L16 numeric(18,4) NULL,
    L17 numeric(18,4) NULL,
    L18 numeric(18,4) NULL,
    L19 numeric(18,4) NULL,
    L20 numeric(18,4) NULL,
    L21 numeric(18,4) NULL,
    L22 numeric(18,4) NULL,
    L23 numeric(18,4) NULL,
    L24 numeric(18,4) NULL,
    L25 numeric(18,4) NULL,
    L26 numeric(18,4) NULL,
    L27 numeric(18,4) NULL,
    L28 numeric(18,4) NULL,
    L29 numeric(18,4) NULL,
    L30 numeric(18,4) NULL,
    L31 numeric(18,4) NULL,
    L32 numeric(18,4) NULL,
    L33 numeric(18,4) NULL,
    L34 numeric(18,4) NULL,
    L35 numeric(18,4) NULL,
    L36 numeric(18,4) NULL,
    L37 numeric(18,4) NULL,
    L38 numeric(18,4) NULL,
    L39 numeric(18,4) NULL,
    L40 numeric(18,4) NULL,
    CWH numeric(18,4) NULL,
    UserID varchar(100) NULL
)
GO

CREATE TABLE Formula (
    FormulaID uniqueidentifier NOT NULL PRIMARY KEY
)
GO

CREATE TABLE FormulaParameter (
    FormulaParameterID uniqueidentifier NOT NULL PRIMARY KEY,
    FormulaID uniqueidentifier NULL,
    GetOrder int NULL,
    ParameterID uniqueidentifier NULL
)
GO

CREATE TABLE Formulation (
    FormulationID uniqueidentifier NOT NULL PRIMARY KEY,
    Code varchar(50) NULL,
    Name nvarchar(200) NULL,
    PlantID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    RefDate datetime NULL,
    RefNumber varchar(50) NULL,
    Remark nvarchar(500) NULL,
    Status varchar(20) NULL,
    TypeID uniqueidentifier NULL
)
GO

CREATE TABLE FormulationDetails (
    FormulationID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    Qty numeric(18,4) NULL
)
GO

CREATE TABLE Location (
    LocationID uniqueidentifier NOT NULL PRIMARY KEY,
    AccountID uniqueidentifier NULL
)
GO

CREATE TABLE ProductArReserve (
    ProductArReserveID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductArID uniqueidentifier NULL,
    ReservQty numeric(18,4) NULL
)
GO

CREATE TABLE ProductArReserveDetails (
    ProductArReserveID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL
)
GO

CREATE TABLE ProductArWIP (
    ProductArWIPID uniqueidentifier NOT NULL PRIMARY KEY,
    AllocatedQty numeric(18,4) NULL,
    ApprovedDate datetime NULL,
    ApprovedQty numeric(18,4) NULL,
    ArDate datetime NULL,
    ArNumber varchar(50) NULL,
    BatchNo varchar(50) NULL,
    ExpiryDate datetime NULL,
    GRNDocumentID uniqueidentifier NULL,
    LandedRate numeric(18,4) NULL,
    LocationID uniqueidentifier NULL,
    ManufacturerID uniqueidentifier NULL,
    MfgDate datetime NULL,
    ProductID uniqueidentifier NULL,
    ReserveQty numeric(18,4) NULL,
    SamplingQty numeric(18,4) NULL,
    StandardID uniqueidentifier NULL,
    Status varchar(20) NULL,
    StoreID uniqueidentifier NULL,
    SupplierID uniqueidentifier NULL,
    WIPQty numeric(18,4) NULL
)
GO

CREATE TABLE ProductionRecoveryData (
    DocumentID uniqueidentifier NULL,
    ExpiryDate datetime NULL,
    ProductID uniqueidentifier NULL,
    ProductionOrderId uniqueidentifier NULL,
    ReuseQty numeric(18,4) NULL,
    StoreID uniqueidentifier NULL
)
GO

CREATE TABLE QCFormuladtls (
    QCFormulaDtlsID uniqueidentifier NOT NULL PRIMARY KEY,
    FormulaID uniqueidentifier NULL,
    InputID uniqueidentifier NULL
)
GO

CREATE TABLE QcFormulamstr (
    FormulaID uniqueidentifier NOT NULL PRIMARY KEY,
    Code varchar(50) NULL,
    Name nvarchar(200) NULL,
    Formula nvarchar(max) NULL
)
GO

CREATE TABLE RollMstr (
    ROLL_ID uniqueidentifier NULL,
    ROLL_NO varchar(50) NULL,
    WEIGHT numeric(18,4) NULL
)
GO

CREATE TABLE rptmnufAllocation (
    AllocatedQty numeric(18,4) NULL,
    ApprovedQty numeric(18,4) NULL,
    Arnumber varchar(50) NULL,
    BatchNo varchar(50) NULL,
    BatchQty numeric(18,4) NULL,
    Bomid varchar(50) NULL,
    Bomstageid varchar(50) NULL,
    CapicityRate numeric(18,4) NULL,
    docdate datetime NULL,
    Docno varchar(50) NULL,
    ExplosionOrder int NULL,
    IngredientState varchar(50) NULL,
    ismain varchar(10) NULL,
    ItemCode varchar(50) NULL,
    ItemID varchar(50) NULL,
    ItemName nvarchar(200) NULL,
    ItemOldCode varchar(50) NULL,
    itemRoundoffvalue numeric(18,4) NULL,
    ItemType varchar(50) NULL,
    MovementType varchar(50) NULL,
    NewPharmagroupID varchar(50) NULL,
    Pharmagroup varchar(50) NULL,
    PlantID varchar(50) NULL,
    Prodcode varchar(50) NULL,
    ProdName nvarchar(200) NULL,
    Prodoldcode varchar(50) NULL,
    ProductArID varchar(50) NULL,
    ProductBatchSize numeric(18,4) NULL,
    ProductExpiryDate datetime NULL,
    ProductID varchar(50) NULL,
    ProductionOrderid varchar(50) NULL,
    ReqQty numeric(18,4) NULL,
    ShelfLifeInMonths int NULL,
    StageName nvarchar(200) NULL,
    Stageorder int NULL,
    StandardID varchar(50) NULL,
    Storeid varchar(50) NULL,
    TotAllocatedQty numeric(18,4) NULL,
    UnitName nvarchar(200) NULL,
    UserName nvarchar(200) NULL
)
GO

CREATE TABLE rptMunfMatTicket (
    ArNo varchar(50) NULL,
    BalQty numeric(18,4) NULL,
    BatchNo varchar(50) NULL,
    BatchQty numeric(18,4) NULL,
    DocumentID varchar(50) NULL,
    IsType varchar(10) NULL,
    ItemCode varchar(50) NULL,
    ItemID varchar(50) NULL,
    ItemName nvarchar(200) NULL,
    ItemOldCode varchar(50) NULL,
    LandedRate numeric(18,4) NULL,
    PharmaGrp varchar(50) NULL,
    PharmaGrpNo varchar(50) NULL,
    PlantID varchar(50) NULL,
    ProductarID varchar(50) NULL,
    ProductCode varchar(50) NULL,
    ProductID varchar(50) NULL,
    ProductionOrderID varchar(50) NULL,
    ProductName nvarchar(200) NULL,
    ProductPackID varchar(50) NULL,
    Qty numeric(18,4) NULL,
    StageID varchar(50) NULL,
    StageName nvarchar(200) NULL,
    StoreID varchar(50) NULL,
    StoreName nvarchar(200) NULL,
    UOM varchar(50) NULL,
    Username nvarchar(200) NULL,
    WorkOrderNo varchar(50) NULL
)
GO

CREATE TABLE rptMunfPickList (
    ARNo varchar(50) NULL,
    BatchNo varchar(50) NULL,
    IssueQty numeric(18,4) NULL,
    ItemName nvarchar(200) NULL,
    ItemNo varchar(50) NULL,
    PharmaGroup varchar(50) NULL,
    ProductName nvarchar(200) NULL,
    ProductNo varchar(50) NULL,
    Qty numeric(18,4) NULL,
    Stage varchar(50) NULL,
    Store varchar(50) NULL,
    UoM varchar(50) NULL,
    UserName nvarchar(200) NULL
)
GO

CREATE TABLE SnopDPRIDST (
    SnopIDSTID uniqueidentifier NOT NULL PRIMARY KEY,
    InLocationID uniqueidentifier NULL,
    OutLocationID uniqueidentifier NULL,
    Qty numeric(18,4) NULL,
    SnopDPRProductID uniqueidentifier NULL,
    SnopVerID uniqueidentifier NULL
)
GO

CREATE TABLE SnopDPRProduct (
    SnopDPRProductID uniqueidentifier NOT NULL PRIMARY KEY,
    CWH numeric(18,4) NULL,
    L1 numeric(18,4) NULL,
    L10 numeric(18,4) NULL,
    L11 numeric(18,4) NULL,
    L12 numeric(18,4) NULL,
    L13 numeric(18,4) NULL,
    L14 numeric(18,4) NULL,
    L15 numeric(18,4) NULL,
    L16 numeric(18,4) NULL,
    L17 numeric(18,4) NULL,
    L18 numeric(18,4) NULL,
    L19 numeric(18,4) NULL,
    L2 numeric(18,4) NULL,
    L20 numeric(18,4) NULL,
    L21 numeric(18,4) NULL,
    L22 numeric(18,4) NULL,
    L23 numeric(18,4) NULL,
    L24 numeric(18,4) NULL,
    L25 numeric(18,4) NULL,
    L26 numeric(18,4) NULL,
    L27 numeric(18,4) NULL,
    L28 numeric(18,4) NULL,
    L29 numeric(18,4) NULL,
    L3 numeric(18,4) NULL,
    L30 numeric(18,4) NULL,
    L31 numeric(18,4) NULL,
    L32 numeric(18,4) NULL,
    L33 numeric(18,4) NULL,
    L34 numeric(18,4) NULL,
    L35 numeric(18,4) NULL,
    L36 numeric(18,4) NULL,
    L37 numeric(18,4) NULL,
    L38 numeric(18,4) NULL,
    L39 numeric(18,4) NULL,
    L4 numeric(18,4) NULL,
    L40 numeric(18,4) NULL,
    L5 numeric(18,4) NULL,
    L6 numeric(18,4) NULL,
    L7 numeric(18,4) NULL,
    L8 numeric(18,4) NULL,
    L9 numeric(18,4) NULL,
    MonthID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    SnopVerID uniqueidentifier NULL,
    SrNo int NULL,
    Type int NULL
)
GO

CREATE TABLE snopParameters (
    ParaID int NOT NULL PRIMARY KEY,
    parameter nvarchar(100) NULL
)
GO

CREATE TABLE Stock (
    StockID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    StandardID uniqueidentifier NULL,
    ProductArID uniqueidentifier NULL,
    Batch varchar(50) NULL,
    StoreID uniqueidentifier NULL,
    AccountID uniqueidentifier NULL,
    InQuantity numeric(18,4) NULL DEFAULT 0,
    OutQuantity numeric(18,4) NULL DEFAULT 0,
    Source varchar(50) NULL,
    Cost numeric(18,4) NULL,
    ReasonID uniqueidentifier NULL,
    Status varchar(20) NULL,
    IsPosted bit NULL,
    RefQuantity numeric(18,4) NULL,
    LCostFactor varchar(10) NULL
)
GO

CREATE TABLE StockWip (
    StockWipID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    PlantID uniqueidentifier NULL,
    ProductionOrderID uniqueidentifier NULL,
    BomStageID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    ProductArID uniqueidentifier NULL,
    Source varchar(50) NULL,
    InQuantity numeric(18,4) NULL,
    OutQuantity numeric(18,4) NULL,
    Status varchar(20) NULL,
    RefDocID uniqueidentifier NULL
)
GO

CREATE TABLE TempBulkProduction (
    ProductID uniqueidentifier NULL,
    ProductName nvarchar(200) NULL,
    AgainstPlanDocumentID uniqueidentifier NULL,
    MonthID uniqueidentifier NULL,
    CN numeric(18,4) NULL,
    OpBal numeric(18,4) NULL,
    Reqt numeric(18,4) NULL,
    ClosingBal numeric(18,4) NULL,
    ToBeProduced numeric(18,4) NULL,
    BatchSize numeric(18,4) NULL,
    NoOfBatches numeric(18,4) NULL,
    Yield numeric(18,4) NULL
)
GO

CREATE TABLE tempSnopBulkPlan (
    ProductID uniqueidentifier NULL,
    ProductName nvarchar(200) NULL,
    AgainstPlanDocumentID uniqueidentifier NULL,
    MonthID uniqueidentifier NULL,
    CN numeric(18,4) NULL,
    OpBal numeric(18,4) NULL,
    Reqt numeric(18,4) NULL,
    ClosingBal numeric(18,4) NULL,
    ToBeProduced numeric(18,4) NULL,
    BatchSize numeric(18,4) NULL,
    NoOfBatches numeric(18,4) NULL,
    Yield numeric(18,4) NULL
)
GO

CREATE TABLE tempSnopPackPlan (
    ProductID uniqueidentifier NULL,
    ProductName nvarchar(200) NULL,
    CN numeric(18,4) NULL,
    DocumentID uniqueidentifier NULL,
    MonthID uniqueidentifier NULL,
    Month nvarchar(50) NULL,
    OpBal numeric(18,4) NULL,
    Reqt numeric(18,4) NULL,
    ClosingBal numeric(18,4) NULL,
    ToBeProduced numeric(18,4) NULL
)
GO

CREATE TABLE Code (
    CodeID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(50) NULL,
    Name nvarchar(200) NULL,
    StartDate datetime NULL,
    EndDate datetime NULL,
    CodeTypeID uniqueidentifier NULL,
    CompanyID uniqueidentifier NULL,
    IsSystem bit NULL
)
GO

CREATE TABLE ProductArQcAnalysis (
    AnalysisID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductArID uniqueidentifier NULL,
    StartTime datetime NULL,
    EndTime datetime NULL,
    isDraft bit NULL,
    IsCOA bit NULL,
    Remarks nvarchar(1000) NULL
)
GO

CREATE TABLE ProductArQcAnalysisDtls (
    AnalysisDtlsID uniqueidentifier NOT NULL PRIMARY KEY,
    AnalysisID uniqueidentifier NULL,
    ProtocolID uniqueidentifier NULL,
    TestID uniqueidentifier NULL,
    FormulaID uniqueidentifier NULL,
    OutputVal nvarchar(100) NULL,
    Remarks nvarchar(1000) NULL,
    [Procedure] nvarchar(1000) NULL
)
GO

CREATE TABLE ProductARQCInputValue (
    InputValueID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductArID uniqueidentifier NULL,
    TestID uniqueidentifier NULL,
    InputID uniqueidentifier NULL,
    Value numeric(18,4) NULL
)
GO

CREATE TABLE ProductArQCParameterValue (
    ProductArQCParameterValueID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductArID uniqueidentifier NULL,
    ProductQCParameterID uniqueidentifier NULL,
    QCParameterValue numeric(18,4) NULL,
    BaseValue numeric(18,4) NULL,
    ApprvdValue numeric(18,4) NULL
)
GO

CREATE TABLE QcProtocolMstr (
    ProtocolID uniqueidentifier NOT NULL PRIMARY KEY,
    ProductID uniqueidentifier NULL,
    SpecificationID uniqueidentifier NULL,
    isActive bit NULL,
    Remarks nvarchar(1000) NULL
)
GO

CREATE TABLE QcProtocolDtls (
    ProtocolDtlsID uniqueidentifier NOT NULL PRIMARY KEY,
    ProtocolID uniqueidentifier NULL,
    TestID uniqueidentifier NULL,
    Description varchar(8000) NULL,
    FormulaID uniqueidentifier NULL,
    OutputID uniqueidentifier NULL,
    FromLimit numeric(18,2) NULL,
    ToLimit numeric(18,2) NULL,
    COAPrint bit NULL,
    Sno numeric(18,0) NULL,
    Specification varchar(800) NULL,
    ProtocolPrint bit NULL,
    ArPrint bit NULL
)
GO

CREATE TABLE QCTestMstr (
    TestID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(50) NULL,
    Name nvarchar(200) NULL
)
GO

CREATE TABLE faSndElementMappingStock (
    DocType varchar(10) NULL,
    DocLocID varchar(10) NULL,
    AccLocID varchar(10) NULL,
    DebitAccountID uniqueidentifier NULL,
    CreditAccountID uniqueidentifier NULL
)
GO

CREATE TABLE faExpense (
    ExpenseAccountCode nvarchar(50) NULL,
    ExpenseAccountName nvarchar(200) NULL,
    MainAccountCode nvarchar(50) NULL,
    MainAccountName nvarchar(200) NULL,
    EmployeeCode nvarchar(50) NULL,
    EmployeeName nvarchar(200) NULL,
    LOBCode nvarchar(50) NULL,
    CostCenterGroup nvarchar(50) NULL,
    CostCenter nvarchar(200) NULL,
    Value numeric(18,2) NULL,
    DocNarration nvarchar(500) NULL,
    LineNarration nvarchar(500) NULL
)
GO

CREATE TABLE EmployeeBankUpload (
    Bank_ID nvarchar(50) NULL,
    MAINGL_ID nvarchar(50) NULL,
    EMP_ID nvarchar(50) NULL,
    Amt numeric(18,2) NULL,
    CHQ_No nvarchar(20) NULL,
    CHQ_Dt nvarchar(30) NULL,
    Doc_narr nvarchar(500) NULL,
    Line_Narr nvarchar(500) NULL
)
GO

CREATE TABLE HorseGroupMaster (
    GroupID uniqueidentifier NOT NULL PRIMARY KEY,
    GroupCode nvarchar(50) NULL,
    GroupName nvarchar(200) NULL
)
GO

CREATE TABLE HorseMaster (
    HorseID uniqueidentifier NOT NULL PRIMARY KEY,
    HorseCode nvarchar(50) NULL,
    Weight numeric(18,2) NULL,
    Height numeric(18,2) NULL,
    Age numeric(18,2) NULL,
    PurchaseDate datetime NULL,
    GroupID uniqueidentifier NULL
)
GO

CREATE TABLE ActivityMaster (
    ActivityID uniqueidentifier NOT NULL PRIMARY KEY,
    Code nvarchar(50) NULL,
    Name nvarchar(200) NULL
)
GO

CREATE TABLE CycleMaster (
    CycleID uniqueidentifier NOT NULL PRIMARY KEY,
    GroupID uniqueidentifier NULL,
    Status varchar(20) NULL,
    Version int NULL
)
GO

CREATE TABLE CycleDtls (
    CycleDtlsID uniqueidentifier NOT NULL PRIMARY KEY,
    CycleID uniqueidentifier NULL,
    ActivityID uniqueidentifier NULL,
    GapDays int NULL,
    NoOfDays int NULL,
    SeqNo int NULL
)
GO

CREATE TABLE ImmunizationMaster (
    IMID uniqueidentifier NOT NULL PRIMARY KEY,
    IMCode nvarchar(50) NULL,
    IMName nvarchar(200) NULL
)
GO

CREATE TABLE ActivityMapping (
    MappingID uniqueidentifier NOT NULL PRIMARY KEY,
    ActivityID uniqueidentifier NULL,
    IMID uniqueidentifier NULL
)
GO

CREATE TABLE Designation (
    DesignationID uniqueidentifier NOT NULL PRIMARY KEY,
    CompanyID varchar(50) NULL,
    LobID uniqueidentifier NULL,
    Desig_Code nvarchar(50) NULL,
    Desig_Name nvarchar(200) NULL,
    IsDeleted char(1) NULL,
    AttributeID int NULL
)
GO

CREATE TABLE cmsPKGeneration (
    TableName varchar(50) NOT NULL PRIMARY KEY,
    FieldCounter int NULL
)
GO

CREATE TABLE cmsAddress (
    AddressID varchar(20) NOT NULL PRIMARY KEY,
    SourceID varchar(20) NULL,
    AddressTypeID varchar(20) NULL,
    Address nvarchar(500) NULL,
    Address1 nvarchar(500) NULL,
    CityID nvarchar(50) NULL,
    StateID nvarchar(50) NULL,
    CountryID nvarchar(50) NULL,
    ZipCode nvarchar(20) NULL,
    Phone1 nvarchar(50) NULL,
    Phone2 nvarchar(50) NULL,
    Email nvarchar(100) NULL,
    URL nvarchar(100) NULL,
    IsDefault char(1) NULL,
    TableName varchar(50) NULL,
    SourceType char(1) NULL
)
GO

CREATE TABLE Transporter (
    TransporterName nvarchar(100) NULL,
    TransporterID varchar(20) NOT NULL PRIMARY KEY,
    LocationID uniqueidentifier NULL,
    Person nvarchar(100) NULL,
    Add1 nvarchar(200) NULL,
    Add2 nvarchar(200) NULL,
    City nvarchar(100) NULL,
    Pin nvarchar(20) NULL,
    TelNo nvarchar(50) NULL,
    FaxNo nvarchar(50) NULL,
    EmailID nvarchar(100) NULL,
    URL nvarchar(100) NULL
)
GO

CREATE TABLE SmplInvoice (
    DocumentID uniqueidentifier NOT NULL PRIMARY KEY,
    RefOrderID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    LR_No nvarchar(50) NULL,
    LR_Date datetime NULL,
    TransporterID varchar(20) NULL,
    RoadPermitNo nvarchar(50) NULL,
    InvoiceDate datetime NULL,
    Amount numeric(18,4) NULL,
    ModeID uniqueidentifier NULL,
    Cases numeric(18,2) NULL,
    Weight numeric(18,3) NULL
)
GO

CREATE TABLE SmplSubInvoice (
    DocumentID uniqueidentifier NULL,
    EmployeeID varchar(20) NULL,
    MarketingHierarchyID varchar(20) NULL,
    SubInvoiceNo varchar(30) NULL,
    Remarks nvarchar(500) NULL
)
GO

CREATE TABLE SmplInvDtls (
    DocumentID uniqueidentifier NULL,
    StockID uniqueidentifier NULL,
    LocationID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    ProductArID uniqueidentifier NULL,
    BatchID nvarchar(50) NULL,
    Qty numeric(18,4) NULL,
    EmployeeID varchar(20) NULL,
    MarketingHierarchyID varchar(20) NULL,
    RefOrderID uniqueidentifier NULL
)
GO

CREATE TABLE RoadPermit (
    LocationID uniqueidentifier NOT NULL,
    PermitNumber nvarchar(50) NOT NULL,
    Description nvarchar(200) NULL,
    Active char(1) NULL,
    PRIMARY KEY (LocationID, PermitNumber)
)
GO

CREATE TABLE ExpSalesOrder (
    DocumentID uniqueidentifier NOT NULL PRIMARY KEY,
    AccountID uniqueidentifier NULL,
    Ship_AccountID uniqueidentifier NULL,
    Ref_No nvarchar(50) NULL,
    Ref_Date datetime NULL,
    CurrencyID uniqueidentifier NULL,
    Status char(1) NULL,
    Exchange_Rate numeric(18,6) NULL,
    Buyer_PO_No nvarchar(50) NULL,
    Buyer_PO_Date datetime NULL,
    Porforma_Inv nvarchar(50) NULL,
    Porforma_Inv_Date datetime NULL
)
GO

CREATE TABLE ExpSalesOrderDtls (
    DocumentID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    Qty numeric(18,4) NULL,
    Inv_Qty numeric(18,4) NULL,
    Rate numeric(18,4) NULL,
    Value numeric(18,4) NULL,
    Free_Qty numeric(18,4) NULL,
    Free_Inv_Qty numeric(18,4) NULL
)
GO

CREATE TABLE ExpInvoice (
    InvoiceID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    AccountID uniqueidentifier NULL,
    Bill_Base varchar(20) NULL,
    Cust_Type varchar(20) NULL,
    Cr_Days int NULL,
    Packages int NULL,
    Lr_No nvarchar(50) NULL,
    Lr_Date datetime NULL,
    Transporter_Id nvarchar(50) NULL,
    Transporter_Name nvarchar(100) NULL,
    Freight numeric(18,2) NULL,
    RoadPermit nvarchar(50) NULL,
    Disc_Per numeric(18,4) NULL,
    Cash_Disc numeric(18,2) NULL,
    Cash_DiscPer numeric(18,4) NULL,
    OrderID uniqueidentifier NULL,
    Doc_Value numeric(18,2) NULL,
    To_Packages int NULL,
    Shipping_Mark nvarchar(200) NULL,
    Terms_Shipment nvarchar(200) NULL,
    PreCarriage_by nvarchar(100) NULL,
    Receipt_PreCarrier nvarchar(100) NULL,
    Vessel nvarchar(100) NULL,
    Flight_NO nvarchar(50) NULL,
    Port_Loading nvarchar(100) NULL,
    Port_Discharge nvarchar(100) NULL,
    Final_Destination nvarchar(100) NULL,
    Airway_BillNO nvarchar(50) NULL,
    Bill_Date datetime NULL,
    Country nvarchar(50) NULL,
    Prod_Register nvarchar(100) NULL,
    Letter_Credit_No nvarchar(50) NULL,
    Container_NO nvarchar(50) NULL,
    Seal_NO nvarchar(50) NULL,
    Box_Name nvarchar(100) NULL,
    Payment_Term int NULL,
    HS_Code nvarchar(50) NULL,
    Drawback_No nvarchar(50) NULL,
    LC_No nvarchar(50) NULL,
    LC_Date datetime NULL,
    Insurance numeric(18,2) NULL,
    Nett_Weight numeric(18,3) NULL,
    Gross_Weight numeric(18,3) NULL,
    PALLETS int NULL
)
GO

CREATE TABLE ExpInvoiceData (
    InvoiceDataID uniqueidentifier NOT NULL PRIMARY KEY,
    InvoiceID uniqueidentifier NULL,
    DocumentID uniqueidentifier NULL,
    ProductID uniqueidentifier NULL,
    BatchNo nvarchar(50) NULL,
    MfgDate datetime NULL,
    ExpiryDate datetime NULL,
    Qty numeric(18,4) NULL,
    Rate numeric(18,4) NULL,
    Free_Qty numeric(18,4) NULL,
    MRP numeric(18,4) NULL,
    From_Packages int NULL,
    To_Packages int NULL,
    KIND_PACKAGING nvarchar(100) NULL,
    Dimension nvarchar(100) NULL
)
GO

CREATE TABLE ExpTaxData (
    TaxID uniqueidentifier NOT NULL PRIMARY KEY,
    DocumentID uniqueidentifier NULL,
    Element_ID varchar(5) NULL,
    Seq_ID varchar(10) NULL,
    Ele_Position int NULL,
    Effect char(1) NULL,
    Ele_Rate numeric(18,4) NULL,
    Based_On numeric(18,2) NULL,
    Ele_Value numeric(18,2) NULL
)
GO

CREATE TABLE SndElement (
    ELE_ID varchar(5) NOT NULL,
    LOC_ID varchar(50) NOT NULL,
    ELE_NAME nvarchar(100) NULL,
    BASIS4CAL varchar(50) NULL,
    EFFECT char(1) NULL,
    ELE_POSITION int NULL,
    ROUNDING int NULL,
    PRIMARY KEY (ELE_ID, LOC_ID)
)
GO

CREATE TABLE faSndElementMapping (
    ACCOUNTID uniqueidentifier NULL,
    ELEMENT_ID varchar(5) NULL,
    LOC_ID varchar(10) NULL,
    LOB_ID varchar(10) NULL,
    TAX_BASE varchar(10) NULL,
    DocType varchar(10) NULL
)
GO

-- ---------------------------------------------------------------- reference rows

-- read by dsFaCommon.GetOutCustSuppDetails (dsFaGLAnalysis.GetOutCustSuppDtls, dsFaMatching): the name of the outstanding procedure
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('gstrSpforOutstanding', 'spFaGetOutstanding')
-- read by dsFaMatching.frmFaMatching_Load: account types listed for matching, spliced into IN (...)
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('showAccountTypes', '''CUST'',''SUPP'',''EMPL''')
-- read by dsfaGroup.tvw_DoubleClick: account types beside GLDR shown in a group (tested with Contains)
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('AccountTypesInFaGroup', 'CASH,BANK')
-- read by dsCustomer.InsertData: the control account written as comCustomerMstr.AccountID (row below)
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('gStrMainAccountID', '0402C344-7B60-4B6F-B667-F197E7B76439')
-- read by dsLoginData.GetQueryBuilderPath (Rows(0) of the result)
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('gstrQueryBuildPath', '')
-- read by dsLoginData.ValidateLogin (updated with the date after a good login)
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('Last_LoginDate', '')
-- read by Module1.EmailToEmployee: the SMTP settings (the SMTP stand-in on localhost:2525, as the README starts it)
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('CredentialEMAILID', 'erp@localhost')
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('CCEMAILID', 'erp@localhost')
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('CredentialPASSWORD', '')
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('CredentialPORT', '2525')
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('CredentialHOST', 'localhost')
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('EnableSsl', 'False')
-- read by dsFaPurchaseBooking.CmdSave_Click (CBool of the value: a missing row fails every booking)
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('AutoCalculateDueDateInPurchaseBooking', 'False')
-- read by dsPurchaseOrder.InsertAmendedData (a Boolean: False leaves an amended order New, True approves it; a missing row fails every amendment)
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('AutoApproveAmendedPO', 'False')
-- read by dsGRNSampling.Get_ARNumber (dsORR.InsertData and other new lots): 'Y' numbers lots by calendar year
-- without the location prefix, any other value by location prefix and financial year; without the row no number is made
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('IsARNoSpecific', 'N')
GO

-- read by dsCustomer.InsertData through comParameter 'gStrMainAccountID': the customers' control account
INSERT INTO faChartOfAccounts (AccountID, AccountCode, AccountName, Type, AccountType, isCtrlAccount, isSystem) VALUES ('0402C344-7B60-4B6F-B667-F197E7B76439', 'SUNDRYDR', 'SUNDRY DEBTORS', 'G', 'GLDR', 1, 0)
GO

-- read by dsFaCommon.InsertDocument1/UpdateDocument, dsFaTransaction.ChangeStatus, dsFaPurchaseBooking.FrmPurchaseBooking_Load:
-- the document statuses of Module1's constfaDocStatus* constants (levels above 0 are the workflow order)
INSERT INTO faStatus (Status, StatusName, StatusLevel) VALUES ('N', 'New', 1)
INSERT INTO faStatus (Status, StatusName, StatusLevel) VALUES ('S', 'Submitted', 2)
INSERT INTO faStatus (Status, StatusName, StatusLevel) VALUES ('A', 'Approved', 3)
INSERT INTO faStatus (Status, StatusName, StatusLevel) VALUES ('V', 'Vouchered', 4)
INSERT INTO faStatus (Status, StatusName, StatusLevel) VALUES ('X', 'Reversed', 0)
INSERT INTO faStatus (Status, StatusName, StatusLevel) VALUES ('R', 'Rejected', 0)
INSERT INTO faStatus (Status, StatusName, StatusLevel) VALUES ('D', 'Deleted', 0)
GO

-- read by dsFaTransaction.ChangeStatus (SJV, PSJV posted from a bill booking), dsFaPurchaseBooking.CmdSave_Click (DNCS),
-- dsFaCommon.DebitNoteReversalForBillBooking (RDNV) and dsFaCommon.DeleteFaDocument (PSJV reversal):
-- the finance document types the code names by literal, with their statuses (level-0 statuses keep reversed,
-- rejected and deleted documents in the finds; the lowest level above 0 is the status a new document gets)
INSERT INTO FaDocTypeMstr (DocType, Description, RevDocType, UserDocType, isBank, TaxReq, IsMatching, isMenuItem, isSystem, isimport) VALUES ('SJV', 'System Journal Voucher', NULL, 'SJV', 0, 'N', 0, 0, 1, 0)
INSERT INTO FaDocTypeMstr (DocType, Description, RevDocType, UserDocType, isBank, TaxReq, IsMatching, isMenuItem, isSystem, isimport) VALUES ('PSJV', 'Purchase System Journal Voucher', 'PSJV', 'PSJV', 0, 'N', 0, 0, 1, 0)
INSERT INTO FaDocTypeMstr (DocType, Description, RevDocType, UserDocType, isBank, TaxReq, IsMatching, isMenuItem, isSystem, isimport) VALUES ('DNCS', 'Debit Note from Bill Booking', 'RDNV', 'DNCS', 0, 'N', 1, 0, 1, 0)
INSERT INTO FaDocTypeMstr (DocType, Description, RevDocType, UserDocType, isBank, TaxReq, IsMatching, isMenuItem, isSystem, isimport) VALUES ('RDNV', 'Debit Note Reversal', NULL, 'RDNV', 0, 'N', 1, 0, 1, 0)
INSERT INTO FaDocTypeMstr (DocType, Description, RevDocType, UserDocType, isBank, TaxReq, IsMatching, isMenuItem, isSystem, isimport) VALUES ('PBGR', 'Purchase Booking against GRN', NULL, 'PBGR', 0, 'Y', 1, 1, 0, 0)
INSERT INTO FaDocTypeMstr (DocType, Description, RevDocType, UserDocType, isBank, TaxReq, IsMatching, isMenuItem, isSystem, isimport) VALUES ('PBPO', 'Purchase Booking against PO', NULL, 'PBPO', 0, 'Y', 1, 1, 0, 0)
INSERT INTO faDocTypeStatusMapping (DocType, Status) VALUES ('SJV', 'V')
INSERT INTO faDocTypeStatusMapping (DocType, Status) VALUES ('PSJV', 'V')
INSERT INTO faDocTypeStatusMapping (DocType, Status) VALUES ('DNCS', 'N')
INSERT INTO faDocTypeStatusMapping (DocType, Status) VALUES ('RDNV', 'V')
INSERT INTO faDocTypeStatusMapping (DocType, Status) VALUES ('PBGR', 'N')
INSERT INTO faDocTypeStatusMapping (DocType, Status) VALUES ('PBPO', 'N')
GO

-- read by dsFaCommon.GetGLDataTable (inner join on GL.AccountType), dsFaGridCtrl.FillAccType, dsFaMatching.frmFaMatching_Load:
-- the ledger account types the code names by literal
INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES ('LKACT0001', 'AccountType', 'GLDR', 'General Ledger')
INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES ('LKACT0002', 'AccountType', 'CUST', 'Customer')
INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES ('LKACT0003', 'AccountType', 'SUPP', 'Supplier')
INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES ('LKACT0004', 'AccountType', 'EMPL', 'Employee')
INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES ('LKACT0005', 'AccountType', 'BANK', 'Bank')
INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES ('LKACT0006', 'AccountType', 'CASH', 'Cash')
-- read by dsFaCharges.frmFaCharges_Load/cmdView_Click: debit or credit ('D' is tested by dsFaPurchaseBooking and dsGRN)
INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES ('LKCD0001', 'CD', 'D', 'Debit')
INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES ('LKCD0002', 'CD', 'C', 'Credit')
-- read by dsFaAccounts.frmfaAccounts_Load and dsFaAccountGroup.frmFaGroupAccount_Load (SubType in ('LKGLT0003','LKGLT0004'))
INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES ('LKGLT0003', 'GLType', 'INCOME', 'Income')
INSERT INTO comLookUp (LookUpPK, LookUpType, LookUpData, DataDesc) VALUES ('LKGLT0004', 'GLType', 'EXPENSE', 'Expense')
GO

-- read by dsFaCommon.InsertGLDetails (Select Case BankDtlsID 1 to 5, and bankdtlsname like '%Pay To%') and dsFaGLAnalysis.GetBankDtls
INSERT INTO faBankDtlsMstr (BankDtlsID, BankDtlsName) VALUES (1, 'Cheque No')
INSERT INTO faBankDtlsMstr (BankDtlsID, BankDtlsName) VALUES (2, 'Cheque Date')
INSERT INTO faBankDtlsMstr (BankDtlsID, BankDtlsName) VALUES (3, 'Pay To')
INSERT INTO faBankDtlsMstr (BankDtlsID, BankDtlsName) VALUES (4, 'Drawn On')
INSERT INTO faBankDtlsMstr (BankDtlsID, BankDtlsName) VALUES (5, 'Remarks')
GO

-- read by dsFaAccountGroup.frmFaGroupAccount_Load: the group type whose groups are the function codes
INSERT INTO faGroupTypeMstr (GroupTypeID, GroupTypeCode, HasAccountLocationMapping, Exclude, IncludeAccSubtype) VALUES ('47C6B9A9-082E-4F92-9CCC-FBA9B739E125', 'FUNCTION', 0, '', NULL)
GO

-- read by dsCodeMaster.fillCombo (CodetypeID 'C013FA8B-...'): the store types; by dsPtn.FillCombo (Code.Name 'BSR' under 'Store Type')
INSERT INTO CodeType (CodeTypeID, Code, Name) VALUES ('C013FA8B-3FA9-11D6-B3AE-0050BA899FDD', 'STORETYPE', 'Store Type')
-- read by dsFaTransaction.frmFaTransaction_Load (CodeTypeID '87C386EB-...'): the tax forms
INSERT INTO CodeType (CodeTypeID, Code, Name) VALUES ('87C386EB-D785-11D7-9323-0050BA8C68AC', 'TAXFORM', 'Tax Form')
GO

-- read by DsGRNApproval.FillCombos, dsSamplingApproval.frmSampling_Load, dsOAR.FillStore, dsORR.FillStore, dsDeliveryChallan.GetStore, dsOLRM.FillCombo
-- (Store.Type = the store type of Module1.constRejectStore, the receipt/reject store)
INSERT INTO Code (CodeID, Code, Name, StartDate, CodeTypeID, IsSystem) VALUES ('C013FA8D-3FA9-11D6-B3AE-0050BA899FDD', 'RS', 'RECEIPT STORE', '2001-04-01', 'C013FA8B-3FA9-11D6-B3AE-0050BA899FDD', 1)
-- read by dsPtn.FillCombo (Code.Name 'BSR'), dsDeliveryChallan.GetStore, dsBMRReview.CopyProductArToTemp (Store.Type = the store type of Module1.BSR)
INSERT INTO Code (CodeID, Code, Name, StartDate, CodeTypeID, IsSystem) VALUES ('C013FA8E-3FA9-11D6-B3AE-0050BA899FDD', 'BSR', 'BSR', '2001-04-01', 'C013FA8B-3FA9-11D6-B3AE-0050BA899FDD', 1)
GO

-- read by dsApprovals.cmdApprove_Click: the document types whose approval updates PurchaseOrder ('PO') and PurchaseIndent ('PIN')
INSERT INTO documentType (DocumentType, Description, IsAppreq) VALUES ('PO', 'Purchase Order', 1)
INSERT INTO documentType (DocumentType, Description, IsAppreq) VALUES ('PIN', 'Purchase Indent', 1)
GO

-- read by dsProduct.InsertProduct (ProductType named 'PROMOTIONAL': its products get a productbatch row) and
-- dsProduct.getProductCode (producttypeid 'B4BBD4DB-...': the type whose new products are numbered X00001, X00002...)
INSERT INTO ProductType (ProductTypeID, Code, Name, StartDate, IsSystem) VALUES ('B4BBD4DB-FF20-4370-A68E-5F9E728B08A8', 'PROMO', 'PROMOTIONAL', '2001-04-01', 1)
GO

-- read by dsPtn.InsertData: CBool() of this value decides whether a sample PTN is mailed; without a row
-- the conversion of Nothing fails after the PTN is saved.
INSERT INTO ComParameter (ParamName, ParamValue) VALUES ('SampleInvoiceEmail', 'False')
-- read by dsSupplierForm.getSupplierCode: CDbl() of this value is the number of leading characters of
-- the supplier name put in a new supplier code (0: none); without a row the conversion fails.
INSERT INTO ComParameter (ParamName, ParamValue) VALUES ('SupplierCodeChar', '0')
GO

-- read by dsExportInvoice.GetAvlBatches and InsertInvoice ('gStrExportStoreId': the store export stock is
-- issued from), dsExportInvoice.InsertInvoice and dsExportOrderProcess.UpdateLrDetails ('gStrExportLobId':
-- the LOB of the export postings' cost analysis, the one dsExportOrderProcess.ReverseInvoice names) and
-- dsExportOrderProcess.UpdateLrDetails ('gStrFreight', 'gStrInsurance': the accounts an invoice's freight and
-- insurance are credited to); without the rows these jobs fail on an empty value
INSERT INTO Store (StoreID, Code, Name) VALUES ('7E3A61C2-5B4D-4F0E-9A71-2C8D3E5F6A01', 'EXP', 'Export store')
INSERT INTO faChartOfAccounts (AccountID, AccountCode, AccountName, Type, AccountType, isCtrlAccount, isSystem) VALUES ('7E3A61C2-5B4D-4F0E-9A71-2C8D3E5F6A02', 'EXPSALES', 'EXPORT SALES', 'G', 'GLDR', 0, 1)
INSERT INTO faChartOfAccounts (AccountID, AccountCode, AccountName, Type, AccountType, isCtrlAccount, isSystem) VALUES ('7E3A61C2-5B4D-4F0E-9A71-2C8D3E5F6A03', 'EXPFRT', 'EXPORT FREIGHT', 'G', 'GLDR', 0, 1)
INSERT INTO faChartOfAccounts (AccountID, AccountCode, AccountName, Type, AccountType, isCtrlAccount, isSystem) VALUES ('7E3A61C2-5B4D-4F0E-9A71-2C8D3E5F6A04', 'EXPINS', 'EXPORT INSURANCE', 'G', 'GLDR', 0, 1)
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('gStrExportStoreId', '7E3A61C2-5B4D-4F0E-9A71-2C8D3E5F6A01')
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('gStrExportLobId', 'BCA0926A-FAE0-11D7-A0FB-0000E873C734')
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('gStrFreight', '7E3A61C2-5B4D-4F0E-9A71-2C8D3E5F6A03')
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('gStrInsurance', '7E3A61C2-5B4D-4F0E-9A71-2C8D3E5F6A04')
-- read by dsExportInvoice.InsertInvoice (faSndElementMapping with LOC_ID 'FA01' or '', LOB_ID '' or 'OR06',
-- TAX_BASE '' or 'ALL', DocType 'ININ'): the account the invoice value (SND element '01') is credited to;
-- without a mapping the invoice is refused
INSERT INTO faSndElementMapping (ACCOUNTID, ELEMENT_ID, LOC_ID, LOB_ID, TAX_BASE, DocType) VALUES ('7E3A61C2-5B4D-4F0E-9A71-2C8D3E5F6A02', '01', '', '', '', 'ININ')
GO

-- read by dsSAMTransfer.FillProductCombo and dsStockAdjustment.FillProNReaNAR (CodeType joined by this
-- id) and dsPtn.GetBatchDetails (CodeType.Name = 'Unit'): the code type of product units.
INSERT INTO CodeType (CodeTypeID, Code, Name) VALUES ('6D16B89E-0A36-11D6-B36B-0050BA899FDD', 'Unit', 'Unit')
-- read by dsPurchaseOrder.GetData, dsPORCRR and dsDcProcess.cmdView_Click (CodeType.Code = 'Payment Terms').
INSERT INTO CodeType (CodeTypeID, Code, Name) VALUES ('515402C5-7BB0-4D26-A3DC-E77771F79633', 'Payment Terms', 'Payment Terms')
-- read by dsDcProcess.cmdView_Click (CodeType.Name = 'PORT').
INSERT INTO CodeType (CodeTypeID, Code, Name) VALUES ('EDBDBBD2-BD67-4F1C-9AE4-C586C9714C43', 'PORT', 'PORT')
-- read by dsPtn.FillCombo (CodeType.Name = 'Store Type', stores joined on Store.Type = Code.CodeID).
GO

-- Store types behind Module1.BSR and Module1.constRejectStore (compared with Store.Type by
-- dsGRNDetails.FillCombos) and the 'BSR' / 'PLANT STORE' names read by dsPtn.FillCombo.
INSERT INTO Code (CodeID, CodeTypeID, Code, Name, IsSystem) VALUES ('67FF5D1A-3035-4C31-B8D3-3406E9EAC2B5', 'c013fa8b-3fa9-11d6-b3ae-0050ba899fdd', 'PLANT', 'PLANT STORE', 1)
GO

-- ===== Reference rows =====

-- read by dsBMRReview.AllocateAlternateGroups and its allocation steps OnlyIssueTo / GeneralIssue (dsBMRReview.3, .5,
-- DsBMRReview.7) and by dsBPRApprove.AllocateAlternateGroups, OnlyIssueTo, GeneralIssue (dsBPRApprove.4, .6, .8):
-- CBool(getParameterValue(...)) throws on a missing row
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('blnCheckExpDateForActiveProdOnly', 'False')
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('IgnoreItemExpDateInBmr', 'False')
GO

-- read by dsBMRReview.FormulaCalculation_IBIS (dsBMRReview.8), which AllocateAlternateGroups and GeneralIssue call: the QC
-- parameter name the potency calculation reads; a missing row throws
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('QCCalcOn', 'Assay')
GO

-- read by dsBMRIssue.CmdMatTkt_Click (MatTicketForBPR when the menu item names BPR): the material ticket report name; a missing row throws
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('MatTicketForBMR', 'rptMunfMatTicket')
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('MatTicketForBPR', 'rptMunfMatTicket')
GO

-- read by dsBMRReview.cmdExport / cmdExport_click (dsBMRReview.9): the allocation report name; a missing row throws and rolls back
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('rptmnufAllocation', 'rptmnufAllocation')
GO

-- read by dsBMRIssue.UpdateData (packing material issue): the water product's ID; a missing row throws
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('GstrWaterProdID', '00000000-0000-0000-0000-000000000000')
GO

-- read by dsPlanningDRP.gridLoad: number of months in the DRP planning window
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('RSFMonths', '6')
GO

-- read by dsProductionApprove.UpdateSNDStock (finished goods posted to SND) and dsBOMStages.FillCombo (FG outputs)
INSERT INTO ProductType (ProductTypeID, Code, Name, ProductTypeDefination) VALUES ('50CCFEEB-EDBE-11D7-8C65-0008A141D63A', 'FG', 'Finished Goods', 'FG')
GO

-- read by dsBOMStages.FillCombo (semi-finished outputs) and dsProductionRelease.GetLotNumber (Prefix, the
-- middle part of a released stage's lot number: a NULL prefix fails the release)
INSERT INTO ProductType (ProductTypeID, Code, Name, ProductTypeDefination, Prefix) VALUES ('B9B2C0C0-8383-48D2-B9F2-EEDB06AD6DD5', 'SF', 'Semi Finished', 'SF', 'SF')
GO

-- read by dsProductionApprove.Check_MLRecovered (stages that recover mother liquor)
INSERT INTO ProductType (ProductTypeID, Code, Name, ProductTypeDefination) VALUES ('ABF5400F-D5D5-4A31-BAFF-4F860423AF3D', 'ML', 'Mother Liquor', 'ML')
GO

-- read by dsBOM.FillCombo, dsProductionApprove.GetCost, dsProductionDeclaration.OpenBMR (BOM stage codes)
INSERT INTO CodeType (CodeTypeID, Name) VALUES ('1F30245F-37C3-11D6-B3A7-0050BA899FDD', 'Stage')
GO

-- read by dsBOM.FillCombo, dsFormulation.FillCombo (BOM and formulation types)
INSERT INTO CodeType (CodeTypeID, Name) VALUES ('9D5FF1C5-2F27-11D6-B39C-0050BA899FDD', 'BOM Type')
GO

-- read by dsBOMStages.FillCombo (CodeType.Name = 'IngredientState': the ingredient states of a stage's products)
INSERT INTO CodeType (CodeTypeID, Name) VALUES ('A8CACBE9-B44E-44A4-BBF6-1AAF301BEBA2', 'IngredientState')
GO

-- read by dsPlanningDRP.frmPlanningDRP_Load, dsSnopBulkPlan.frmSnopBulkPlan_Load, dsSnopPackPlan.frmSnopPackPlan_Load and
-- dsRawMaterialPlan.FillCombo (a subquery on CodeType.Name = 'SNOP Status': the plan statuses)
INSERT INTO CodeType (CodeTypeID, Name) VALUES ('1172B39A-C3C7-4128-AE59-A45C08EF136A', 'SNOP Status')
GO

-- read by dsOLRM.FillCombo (dsOLRM.vb: material return reasons)
INSERT INTO CodeType (CodeTypeID, Name) VALUES ('083E3335-20CF-4887-B21E-227555F4A02E', 'OLR Reason')
GO

-- read by dsChangePharma.FillStandardCombo (pharma groups)
INSERT INTO CodeType (CodeTypeID, Name) VALUES ('C1DA23E5-0C94-11D6-B36F-0050BA899FDD', 'Pharma Group')
GO

-- read by dsOAR.FillReason, dsORR.FillReason (stock adjustment reasons)
INSERT INTO CodeType (CodeTypeID, Name) VALUES ('C013FA3B-3FA9-11D6-B3AE-0050BA899FDD', 'Reason')
GO

-- read by dsEMRM.FillStoNPltnRea (extra material request reasons)
INSERT INTO CodeType (CodeTypeID, Name) VALUES ('881ED522-901B-4215-94E7-5F48684CE8DD', 'EMR Reason')
GO

-- read by dsPhysical.InsertData (CodeType.Name like '%Reason Code for EMCM%'): the reason its count lines
-- are posted under; without a code the post fails
INSERT INTO CodeType (CodeTypeID, Name) VALUES ('5B0E7C41-2D6A-4C1E-9F3B-7A1D2E4C6B01', 'Reason Code for EMCM')
INSERT INTO Code (CodeID, CodeTypeID, Code, Name, IsSystem) VALUES ('5B0E7C41-2D6A-4C1E-9F3B-7A1D2E4C6B02', '5B0E7C41-2D6A-4C1E-9F3B-7A1D2E4C6B01', 'EMCM', 'Physical count difference', 1)
-- read by dsPhysical.InsertData, dsSamQuantity.InsertData, dsStockAdjustment.InsertData ('SAM-Qty'),
-- dsSAMTransfer.InsertData ('SAM-AR Trn'), dsISTM.InsertData ('ISTN'), dsPtn.InsertData ('PTN'):
-- the ProductionDocument.TypeID of the documents they post
INSERT INTO Code (CodeID, Code, Name, IsSystem) VALUES ('5B0E7C41-2D6A-4C1E-9F3B-7A1D2E4C6B03', 'SAM-Qty', 'Stock adjustment of quantity', 1)
INSERT INTO Code (CodeID, Code, Name, IsSystem) VALUES ('5B0E7C41-2D6A-4C1E-9F3B-7A1D2E4C6B04', 'SAM-AR Trn', 'Stock transfer between lots', 1)
INSERT INTO Code (CodeID, Code, Name, IsSystem) VALUES ('5B0E7C41-2D6A-4C1E-9F3B-7A1D2E4C6B05', 'ISTN', 'Inter-store transfer note', 1)
INSERT INTO Code (CodeID, Code, Name, IsSystem) VALUES ('5B0E7C41-2D6A-4C1E-9F3B-7A1D2E4C6B06', 'PTN', 'Product transfer note', 1)
GO

-- read by dsISTM.CmdsndTransfer_Click_Qty and dsProductHold.CmdsndTransfer_Click_Qty (lobID 'F0D8FCC4-...'):
-- the line of business whose SND code the stock transfers are posted under; without the row the posting fails
IF NOT EXISTS (SELECT * FROM comLineOfBusiness WHERE LOBID = 'F0D8FCC4-1834-4CB2-A9B0-32C9996CEA20')
    INSERT INTO comLineOfBusiness (LOBID, LOBCODE, LOBNAME, snd_lob_ID) VALUES ('F0D8FCC4-1834-4CB2-A9B0-32C9996CEA20', 'PH', 'Pharma', 'PH')
GO

-- read by dsOAR.InsertData ('OAR'), dsORR.InsertData ('ORR'), dsOLRM.InsertData ('OLRM'), dsEMRM.InsertData ('EMRM'):
-- the ProductionDocument.TypeID of the documents they post
INSERT INTO Code (CodeID, Code, Name, IsSystem) VALUES ('6A1F3C52-8E47-4B0D-9C21-3F5E7D9B1A01', 'OAR', 'Transfer to reject store', 1)
INSERT INTO Code (CodeID, Code, Name, IsSystem) VALUES ('6A1F3C52-8E47-4B0D-9C21-3F5E7D9B1A02', 'ORR', 'Return from reject store', 1)
INSERT INTO Code (CodeID, Code, Name, IsSystem) VALUES ('6A1F3C52-8E47-4B0D-9C21-3F5E7D9B1A03', 'OLRM', 'Material return from production', 1)
INSERT INTO Code (CodeID, Code, Name, IsSystem) VALUES ('6A1F3C52-8E47-4B0D-9C21-3F5E7D9B1A04', 'EMRM', 'Extra material request', 1)
GO

-- read by dsProductionDeclaration.FinalDeclaration (comParameter 'lobforFGS', read with ExecuteScalar().ToString, so the
-- row must exist): the pharma group (ProductArWIP.StandardID) given to the finished goods of a QC-checked transfer
INSERT INTO Code (CodeID, CodeTypeID, Code, Name, IsSystem) VALUES ('6A1F3C52-8E47-4B0D-9C21-3F5E7D9B1A05', 'C1DA23E5-0C94-11D6-B36F-0050BA899FDD', 'FGS', 'Finished goods standard', 1)
INSERT INTO comParameter (ParamName, ParamValue) VALUES ('lobforFGS', '6A1F3C52-8E47-4B0D-9C21-3F5E7D9B1A05')
GO

-- read by dsProductionRelease.ApproveBMR (CodeType.Name = 'WIP Store'): the store type of the location's WIP
-- store, where a released stage's lot is kept
INSERT INTO CodeType (CodeTypeID, Name) VALUES ('6A1F3C52-8E47-4B0D-9C21-3F5E7D9B1A06', 'WIP Store')
INSERT INTO Code (CodeID, CodeTypeID, Code, Name, IsSystem) VALUES ('6A1F3C52-8E47-4B0D-9C21-3F5E7D9B1A07', '6A1F3C52-8E47-4B0D-9C21-3F5E7D9B1A06', 'WIP', 'WIP STORE', 1)
GO

-- read by dsSpEmployee.CmdSave_Click (new employee, employee details and address numbers) and
-- dsSpSalesHierarchy.CmdSave_Click (new sales hierarchy number): each counter row must exist,
-- or the new row gets an empty ID
INSERT INTO cmsPKGeneration (TableName, FieldCounter) VALUES ('cmsEmployee', 0)
INSERT INTO cmsPKGeneration (TableName, FieldCounter) VALUES ('cmsEmployeeDetails', 0)
INSERT INTO cmsPKGeneration (TableName, FieldCounter) VALUES ('cmsAddress', 0)
INSERT INTO cmsPKGeneration (TableName, FieldCounter) VALUES ('cmsMarketingHierarchy', 0)
GO

-- called by dsFaCommon.GenerateDocNo (SaveFinanceData/InsertDocument1), dsLoanDeduction.cmdPost_Click, dsLoanDeductionNew.cmdPost_Click
-- Next voucher or entry number from comPkGeneration, per table/field/year/month/location and doc type
-- (bank documents count per bank code instead). DocNo comes back as <DocNoPrefix><UserDocType or bank>/<MM>/<counter>,
-- any other field as the bare counter, as dsFaCommon.GenerateDocNoOld builds them.
CREATE PROCEDURE GenerateFaDocNo @UserDocumentNumber varchar(20) OUTPUT, @DocType varchar(10), @FieldName varchar(100), @TableName varchar(100), @YearID varchar(50), @LocationID varchar(50), @MonthID varchar(50), @BankCode varchar(50), @DocDate datetime, @iMonthID varchar(10) AS
BEGIN
    DECLARE @UserDocType varchar(10)
    DECLARE @IsBank bit
    DECLARE @KeyBank varchar(50)
    DECLARE @KeyDocType varchar(10)
    DECLARE @RecentDate datetime
    DECLARE @Counter int
    DECLARE @Padding int
    DECLARE @Prefix varchar(20)
    DECLARE @Month varchar(10)
    SELECT @UserDocType = UserDocType FROM faDocTypeMstr WHERE DocType = @DocType
    IF @UserDocType IS NULL SET @UserDocType = @DocType
    SELECT @IsBank = isBank FROM faDocTypeMstr WHERE DocType = @DocType OR RevDocType = @DocType
    IF @IsBank IS NULL SET @IsBank = 0
    IF @BankCode IS NULL SET @BankCode = ''
    IF @IsBank = 1
    BEGIN
        SET @KeyBank = @BankCode
        SET @KeyDocType = ''
    END
    ELSE
    BEGIN
        SET @KeyBank = ''
        SET @KeyDocType = @DocType
    END
    SELECT @RecentDate = isnull(max(DocDate), '01/01/2001') FROM comPkGeneration
        WHERE TableName = @TableName AND FieldName = @FieldName AND YearID = @YearID AND LocationID = @LocationID
        AND MonthID = @MonthID AND BankCode = @KeyBank AND DocType = @KeyDocType
    IF @RecentDate > @DocDate
    BEGIN
        RAISERROR ('Cannot Create Document before this date', 16, 1)
        RETURN
    END
    IF EXISTS (SELECT * FROM comPkGeneration
        WHERE TableName = @TableName AND FieldName = @FieldName AND YearID = @YearID AND LocationID = @LocationID
        AND MonthID = @MonthID AND BankCode = @KeyBank AND DocType = @KeyDocType)
        UPDATE comPkGeneration SET FieldCounter = FieldCounter + 1, DocDate = @DocDate
            WHERE TableName = @TableName AND FieldName = @FieldName AND YearID = @YearID AND LocationID = @LocationID
            AND MonthID = @MonthID AND BankCode = @KeyBank AND DocType = @KeyDocType
    ELSE
        INSERT INTO comPkGeneration (TableName, FieldName, DocType, FieldHdrValue, ModuleName, FieldCounter, PaddingWidth, LocationID, YearID, PreFix, PaddingWith, MonthID, BankCode, DocDate)
        VALUES (@TableName, @FieldName, @KeyDocType, '', 'fa', 1, 5, @LocationID, @YearID, '', '0', @MonthID, @KeyBank, @DocDate)
    SELECT @Counter = G.FieldCounter, @Padding = isnull(G.PaddingWidth, 5), @Prefix = isnull(L.DocNoPrefix, '')
        FROM comPkGeneration G LEFT JOIN comLocMstr L ON L.LocationID = G.LocationID
        WHERE G.TableName = @TableName AND G.FieldName = @FieldName AND G.YearID = @YearID AND G.LocationID = @LocationID
        AND G.MonthID = @MonthID AND G.BankCode = @KeyBank AND G.DocType = @KeyDocType
    IF upper(@FieldName) = 'DOCNO'
    BEGIN
        SET @Month = isnull(@iMonthID, '')
        IF len(@Month) = 1 SET @Month = '0' + @Month
        IF @IsBank = 1
            SET @UserDocumentNumber = @Prefix + @BankCode + '/' + @Month + '/' + right(replicate('0', @Padding) + cast(@Counter as varchar(10)), @Padding)
        ELSE
            SET @UserDocumentNumber = @Prefix + @UserDocType + '/' + @Month + '/' + right(replicate('0', @Padding) + cast(@Counter as varchar(10)), @Padding)
    END
    ELSE
        SET @UserDocumentNumber = cast(@Counter as varchar(20))
END
GO

-- called by dsFaCommon.GetOutCustSuppDetails (dsFaGLAnalysis.GetOutCustSuppDtls, dsFaMatching), by the name in comParameter 'gstrSpforOutstanding'
-- Open items of a party: each of its ledger lines with what is left after the matching references against it
-- (a line's own references carry AdjustedDr/AdjustedCr as dsFaCommon.InsertMatchRef mirrors them).
CREATE PROCEDURE spFaGetOutstanding @PartyID varchar(50), @LocationID varchar(50), @RefGeneralLedgerID varchar(50), @IsMatching varchar(5), @MainAccountID varchar(50) AS
BEGIN
    SELECT cast(D.DocumentID as varchar(50)) AS DocumentID, cast(GL.GeneralLedgerID as varchar(50)) AS GeneralLedgerID,
        D.DocNo, D.DocDate, D.DocType, D.RefNo, D.RefDate, D.DueDate,
        cast(GL.AccountID as varchar(50)) AS AccountID, isnull(cast(GL.MainAccountID as varchar(50)), '') AS MainAccountID,
        cast(GL.LocationID as varchar(50)) AS LocationID, cast(L.AccountID as varchar(50)) AS LocationAccountID, L.LocShortName,
        isnull(GL.Debit, 0) AS Debit, isnull(GL.Credit, 0) AS Credit,
        (isnull(GL.Debit, 0) - isnull(GL.Credit, 0))
            + isnull((SELECT sum(isnull(M.AdjustedDr, 0) - isnull(M.AdjustedCr, 0)) FROM faMatchingReference M
                      WHERE M.GeneralLedgerID = GL.GeneralLedgerID AND isnull(cast(M.RefGeneralLedgerID as varchar(50)), '') <> isnull(@RefGeneralLedgerID, '')), 0) AS Oustanding,
        cast(0 as numeric(18,2)) AS AdjustedDr, cast(0 as numeric(18,2)) AS AdjustedCr, GL.Narration
    FROM faGeneralLedger GL
        INNER JOIN faDocuments D ON D.DocumentID = GL.DocumentID
        LEFT JOIN comLocMstr L ON L.LocationID = GL.LocationID
    WHERE GL.AccountID = @PartyID
        AND cast(GL.LocationID as varchar(50)) LIKE isnull(@LocationID, '%')
        AND (isnull(@MainAccountID, '') = '' OR cast(GL.MainAccountID as varchar(50)) = @MainAccountID)
        AND GL.AccountType IN ('CUST', 'SUPP', 'EMPL')
        AND D.Status NOT IN ('D', 'R')
        AND (isnull(GL.Debit, 0) - isnull(GL.Credit, 0))
            + isnull((SELECT sum(isnull(M.AdjustedDr, 0) - isnull(M.AdjustedCr, 0)) FROM faMatchingReference M
                      WHERE M.GeneralLedgerID = GL.GeneralLedgerID AND isnull(cast(M.RefGeneralLedgerID as varchar(50)), '') <> isnull(@RefGeneralLedgerID, '')), 0) <> 0
    ORDER BY D.DocDate, D.DocNo
END
GO

-- called by dsFaGLAnalysis.GetMatchingDetails
-- The matching references of one document's line for an account: which documents it was adjusted against, and how much.
CREATE PROCEDURE spFaShowMatching @StrDocID varchar(50), @AccountID varchar(50), @LocationID varchar(50), @MainaccountID varchar(50) AS
BEGIN
    SELECT cast(M.MatchingReferenceID as varchar(50)) AS MatchingReferenceID, cast(M.DocumentID as varchar(50)) AS DocumentID,
        cast(M.GeneralLedgerID as varchar(50)) AS GeneralLedgerID, cast(M.RefDocumentID as varchar(50)) AS RefDocumentID,
        cast(M.RefGeneralLedgerID as varchar(50)) AS RefGeneralLedgerID, R.DocNo, R.DocDate, R.DocType, R.RefNo, R.RefDate,
        RGL.Debit, RGL.Credit, M.AdjustedDr, M.AdjustedCr, M.LoginDate
    FROM faMatchingReference M
        INNER JOIN faGeneralLedger GL ON GL.GeneralLedgerID = M.GeneralLedgerID
        INNER JOIN faDocuments R ON R.DocumentID = M.RefDocumentID
        LEFT JOIN faGeneralLedger RGL ON RGL.GeneralLedgerID = M.RefGeneralLedgerID
    WHERE M.DocumentID = @StrDocID AND GL.AccountID = @AccountID
        AND cast(GL.LocationID as varchar(50)) LIKE isnull(@LocationID, '%')
        AND (isnull(@MainaccountID, '') = '' OR cast(GL.MainAccountID as varchar(50)) = @MainaccountID)
    ORDER BY R.DocDate, R.DocNo
END
GO

-- called by dsFaChequePrint.GetBankChequeDetails (as a text batch with positional arguments)
-- Bank payment lines of one bank between two dates with their cheque details; printed ones only when reprinting.
CREATE PROCEDURE SpFaGetBankChequeDetailsForChequePrint @Fdate varchar(20), @Todate varchar(20), @BankBranchID varchar(50), @RePrint varchar(1), @VoucherNo varchar(50) AS
BEGIN
    SELECT cast(D.DocumentID as varchar(50)) AS DocumentID, D.DocNo, D.DocDate, D.DocType, D.Narration,
        cast(B.BankDtlsID as varchar(50)) AS BankDtlsID, cast(GL.GeneralLedgerID as varchar(50)) AS GeneralLedgerID,
        B.UDF01 AS ChequeNo, B.UDF02 AS ChequeDate, B.UDF03 AS PayTo, B.UDF04, B.UDF05, isnull(B.printed, 'N') AS Printed,
        GL.Credit AS Amount, BB.Name AS BankName, BB.AccountNo
    FROM faDocuments D
        INNER JOIN faGeneralLedger GL ON GL.DocumentID = D.DocumentID
        INNER JOIN FaBankDtls B ON B.GeneralLedgerID = GL.GeneralLedgerID
        LEFT JOIN faBankBranchMstr BB ON BB.BankBranchID = GL.AccountID
    WHERE GL.AccountID = @BankBranchID AND isnull(GL.Credit, 0) > 0
        AND D.DocDate BETWEEN cast(@Fdate as datetime) AND cast(@Todate as datetime)
        AND D.Status = 'V'
        AND (@RePrint = 'Y' OR isnull(B.printed, 'N') <> 'Y')
        AND (isnull(@VoucherNo, '') = '' OR D.DocNo LIKE @VoucherNo + '%')
    ORDER BY D.DocDate, D.DocNo
END
GO

-- called by dsFaChequePrint.GetAdjustmentDetails
-- The documents a payment was adjusted against (its matching references), for the cheque's advice.
CREATE PROCEDURE spFaGetAdjDetailsForChequePrint @DocumentID varchar(50) AS
BEGIN
    SELECT cast(M.RefDocumentID as varchar(50)) AS RefDocumentID, R.DocNo, R.DocDate, R.RefNo, R.RefDate,
        isnull(R.RefNo1, R.RefNo) AS BillNo, isnull(R.RefDate1, R.RefDate) AS BillDate,
        M.AdjustedDr, M.AdjustedCr, isnull(M.AdjustedDr, 0) + isnull(M.AdjustedCr, 0) AS Amount
    FROM faMatchingReference M
        INNER JOIN faDocuments R ON R.DocumentID = M.RefDocumentID
    WHERE M.DocumentID = @DocumentID
    ORDER BY R.DocDate, R.DocNo
END
GO

-- called by dsLoginData.ValidateLogin
-- Empty @ERRMESSAGE means the login is good: the user exists with this password, is active, may work at the location,
-- and the chosen month is open at it.
CREATE PROCEDURE spSndValidateUser @COMID varchar(50), @LOBID varchar(50), @LOCID varchar(50), @USERID varchar(50), @PASSWORD varchar(100), @PERIODID varchar(50), @YEARID varchar(50), @LOGINDATE datetime, @ERRMESSAGE nvarchar(1000) OUTPUT AS
BEGIN
    SET @ERRMESSAGE = ''
    IF NOT EXISTS (SELECT * FROM comUserMstr WHERE UserID = @USERID)
    BEGIN
        SET @ERRMESSAGE = 'Invalid user'
        RETURN
    END
    IF NOT EXISTS (SELECT * FROM comUserMstr WHERE UserID = @USERID AND isnull(Pwd, '') = isnull(@PASSWORD, ''))
    BEGIN
        SET @ERRMESSAGE = 'Invalid password'
        RETURN
    END
    IF EXISTS (SELECT * FROM comUserMstr WHERE UserID = @USERID AND isnull(YN, 'Y') = 'N')
    BEGIN
        SET @ERRMESSAGE = 'User is not active'
        RETURN
    END
    IF NOT EXISTS (SELECT * FROM comUserGroupLocation G INNER JOIN comLocMstr L ON L.LocationID = G.LocationID
                   WHERE G.UserID = @USERID AND G.YN = 'Y'
                   AND (cast(L.LocationID as varchar(50)) = @LOCID OR L.Code = @LOCID OR L.SND_LOC_ID = @LOCID))
    BEGIN
        SET @ERRMESSAGE = 'User has no rights at this location'
        RETURN
    END
    IF isnull(@PERIODID, '') <> ''
        AND NOT EXISTS (SELECT * FROM comMonthMstr WHERE cast(YearPeriodID as varchar(50)) = @PERIODID AND isnull(Locked, 'N') = 'N')
    BEGIN
        SET @ERRMESSAGE = 'The accounting month is closed'
        RETURN
    END
    IF isnull(@PERIODID, '') <> ''
        AND NOT EXISTS (SELECT * FROM comMonthMstr WHERE cast(YearPeriodID as varchar(50)) = @PERIODID AND @LOGINDATE BETWEEN FromDate AND Upto_Date)
    BEGIN
        SET @ERRMESSAGE = 'Login date is not in the accounting month'
        RETURN
    END
END
GO

-- called by dsFaPurchaseBooking.cmdView_click (GRN booking)
-- Posted goods receipts of a supplier at a location, against purchase orders, not yet booked.
CREATE PROCEDURE spFaGetPurchaseBookingGrn @LocationID varchar(50), @SupplierID varchar(50), @Import int AS
BEGIN
    SELECT DISTINCT cast(Document.DocumentID as varchar(50)) AS DocumentID, Document.UserDocumentNumber AS DocNo, Document.DocumentDate,
        GRNData.ChallanNumber AS challanno, GRNData.ChallanDate, comLocMstr.LocShortName, cast(comLocMstr.LocationID as varchar(50)) AS LocationID,
        cast(GRNData.AccountID as varchar(50)) AS SupplierID, cast(0 as bit) AS YN
    FROM Document
        INNER JOIN GRNData ON Document.DocumentID = GRNData.DocumentID
        INNER JOIN Stock ON Document.DocumentID = Stock.DocumentID
        INNER JOIN StockPurchase ON Stock.StockID = StockPurchase.StockID
        INNER JOIN comLocMstr ON Document.LocationID = comLocMstr.LocationID
    WHERE Document.DocumentType = 'GRN' AND Stock.IsPosted = 1 AND StockPurchase.PurchaseOrderID IS NOT NULL
        AND isnull(GRNData.ActualsPosted, 0) = 0 AND isnull(GRNData.Status, '') <> 'Bill Passed'
        AND GRNData.AccountID = @SupplierID AND cast(Document.LocationID as varchar(50)) LIKE isnull(@LocationID, '%')
    ORDER BY Document.DocumentDate
END
GO

-- called by dsFaPurchaseBooking.cmdView_click (PO booking)
-- Approved purchase orders of a supplier with quantity not yet billed.
CREATE PROCEDURE spFaGetPurchaseBookingPo @LocationID varchar(50), @SupplierID varchar(50), @Import int AS
BEGIN
    SELECT DISTINCT cast(Document.DocumentID as varchar(50)) AS DocumentID, cast(PurchaseOrder.PurchaseOrderID as varchar(50)) AS PurchaseOrderID,
        Document.UserDocumentNumber AS DocNo, Document.DocumentDate, comLocMstr.LocShortName, cast(comLocMstr.LocationID as varchar(50)) AS LocationID,
        cast(PurchaseOrder.AccountID as varchar(50)) AS SupplierID, cast(0 as bit) AS YN
    FROM PurchaseOrder
        INNER JOIN Document ON Document.DocumentID = PurchaseOrder.DocumentID
        INNER JOIN PurchaseOrderProduct ON PurchaseOrderProduct.PurchaseOrderID = PurchaseOrder.PurchaseOrderID
        INNER JOIN comLocMstr ON Document.LocationID = comLocMstr.LocationID
    WHERE PurchaseOrder.AccountID = @SupplierID AND PurchaseOrder.Status = 'Approved'
        AND cast(Document.LocationID as varchar(50)) LIKE isnull(@LocationID, '%')
        AND isnull(PurchaseOrderProduct.BillQty, 0) < isnull(PurchaseOrderProduct.Quantity, 0)
    ORDER BY Document.DocumentDate
END
GO

-- called by dsFaPurchaseBooking.cmdViewItems_click, dsGRN.8 (GRN booking items; @DocIDs: one or more GRN DocumentIDs, comma separated)
CREATE PROCEDURE spFaGetPurchaseBookingGrnItem @DocIDs varchar(8000) AS
BEGIN
    SELECT cast(Stock.DocumentID as varchar(50)) AS StockDocumentID, Document.UserDocumentNumber AS GRNNo, Document.DocumentDate AS GRNDate,
        cast(Stock.ProductID as varchar(50)) AS ProductID, Product.Code AS ProductCode, Product.Name AS ProductName,
        cast(StockPurchase.PurchaseOrderID as varchar(50)) AS PurchaseOrderID, PODoc.UserDocumentNumber AS PoNo,
        sum(isnull(Stock.InQuantity, 0)) AS ChallanQty, sum(isnull(Stock.InQuantity, 0)) AS billqty, max(isnull(StockPurchase.LandedRate, 0)) AS Rate,
        'GRN' AS ExcRateCalc, max(isnull(Document.ExchangeRate, 1)) AS GRNExcRate, max(isnull(PODoc.ExchangeRate, 1)) AS POExcRate
    FROM Stock
        INNER JOIN Document ON Document.DocumentID = Stock.DocumentID
        INNER JOIN StockPurchase ON StockPurchase.StockID = Stock.StockID
        INNER JOIN Product ON Product.ProductID = Stock.ProductID
        LEFT JOIN PurchaseOrder ON PurchaseOrder.PurchaseOrderID = StockPurchase.PurchaseOrderID
        LEFT JOIN Document PODoc ON PODoc.DocumentID = PurchaseOrder.DocumentID
    WHERE charindex(upper(cast(Stock.DocumentID as varchar(50))), upper(@DocIDs)) > 0
    GROUP BY Stock.DocumentID, Document.UserDocumentNumber, Document.DocumentDate, Stock.ProductID, Product.Code, Product.Name,
        StockPurchase.PurchaseOrderID, PODoc.UserDocumentNumber
END
GO

-- called by dsFaPurchaseBooking.cmdViewItems_click, dsGRN.8 (GRN booking charges; @Provision = 1 posts to the provision account)
CREATE PROCEDURE spFaGetPurchaseBookingGrnBillElem @DocIDs varchar(8000), @import int, @Provision int AS
BEGIN
    SELECT cast(Stock.DocumentID as varchar(50)) AS StockDocumentID, cast(Stock.ProductID as varchar(50)) AS ProductID,
        cast(StockPurchase.PurchaseOrderID as varchar(50)) AS PurchaseOrderID, cast(StockPurchase.PurchaseOrderID as varchar(50)) AS amendPoID,
        cast(PurchaseCharge.PurchaseChargeID as varchar(50)) AS PurchaseChargeID, PurchaseCharge.Name AS PurchaseChargeName, PurchaseCharge.ISTax AS isTax,
        ProductType.Name AS ProductType,
        cast(CASE WHEN @Provision = 1 THEN faChargesMstr.ProvAccountID ELSE faChargesMstr.AccountID END as varchar(50)) AS AccountID,
        CASE WHEN @Provision = 1 THEN faChargesMstr.ProvDebitCredit ELSE faChargesMstr.DebitCredit END AS DebitCredit,
        max(isnull(RateFile.CalcChargeRate, 0)) AS ChargeRate,
        sum(isnull(RateFile.CalcChargeRate, 0) * isnull(Stock.InQuantity, 0)) AS BillAmt,
        cast(NULL as varchar(50)) AS Level1, cast(NULL as varchar(200)) AS Level1Name, cast(NULL as varchar(50)) AS Level2, cast(NULL as varchar(200)) AS Level2Name,
        cast(NULL as varchar(50)) AS Level3, cast(NULL as varchar(200)) AS Level3Name, cast(NULL as varchar(50)) AS Level4, cast(NULL as varchar(200)) AS Level4Name,
        cast(0 as numeric(18,4)) AS RateDifference, cast(0 as numeric(18,4)) AS ShortageAmt, cast(0 as numeric(18,4)) AS RejectionAmt
    FROM Stock
        INNER JOIN StockPurchase ON StockPurchase.StockID = Stock.StockID
        INNER JOIN RateFile ON RateFile.DocumentID = Stock.DocumentID AND RateFile.ProductArID = Stock.ProductArID AND isnull(RateFile.SrNo, 0) = 0
        INNER JOIN PurchaseCharge ON PurchaseCharge.PurchaseChargeID = RateFile.PurchaseChargeID
        INNER JOIN Product ON Product.ProductID = Stock.ProductID
        INNER JOIN ProductType ON ProductType.ProductTypeID = Product.ProductTypeID
        LEFT JOIN faChargesMstr ON faChargesMstr.ProductTypeID = Product.ProductTypeID AND faChargesMstr.PurchaseChargeID = PurchaseCharge.PurchaseChargeID
    WHERE charindex(upper(cast(Stock.DocumentID as varchar(50))), upper(@DocIDs)) > 0
    GROUP BY Stock.DocumentID, Stock.ProductID, StockPurchase.PurchaseOrderID, PurchaseCharge.PurchaseChargeID, PurchaseCharge.Name, PurchaseCharge.ISTax,
        ProductType.Name, faChargesMstr.AccountID, faChargesMstr.ProvAccountID, faChargesMstr.DebitCredit, faChargesMstr.ProvDebitCredit
END
GO

-- called by dsFaPurchaseBooking.cmdViewItems_click (PO booking items; @DocIDs: PO DocumentIDs, comma separated)
CREATE PROCEDURE spFaGetPurchaseBookingPoItem @DocIDs varchar(8000) AS
BEGIN
    SELECT cast(NULL as varchar(50)) AS StockDocumentID, Document.UserDocumentNumber AS PoNo, Document.UserDocumentNumber AS GRNNo,
        cast(PurchaseOrderProduct.ProductID as varchar(50)) AS ProductID, Product.Code AS ProductCode, Product.Name AS ProductName,
        cast(PurchaseOrder.PurchaseOrderID as varchar(50)) AS PurchaseOrderID,
        isnull(PurchaseOrderProduct.Quantity, 0) - isnull(PurchaseOrderProduct.BillQty, 0) AS ChallanQty,
        isnull(PurchaseOrderProduct.Quantity, 0) - isnull(PurchaseOrderProduct.BillQty, 0) AS billqty,
        isnull(PurchaseOrderProduct.BasicPrice, 0) AS Rate,
        'PO' AS ExcRateCalc, isnull(Document.ExchangeRate, 1) AS GRNExcRate, isnull(Document.ExchangeRate, 1) AS POExcRate
    FROM PurchaseOrder
        INNER JOIN Document ON Document.DocumentID = PurchaseOrder.DocumentID
        INNER JOIN PurchaseOrderProduct ON PurchaseOrderProduct.PurchaseOrderID = PurchaseOrder.PurchaseOrderID
        INNER JOIN Product ON Product.ProductID = PurchaseOrderProduct.ProductID
    WHERE charindex(upper(cast(PurchaseOrder.DocumentID as varchar(50))), upper(@DocIDs)) > 0
END
GO

-- called by dsFaPurchaseBooking.cmdViewItems_click (PO booking charges)
CREATE PROCEDURE spFaGetPurchaseBookingPoBillElem @DocIDs varchar(8000), @import int AS
BEGIN
    SELECT cast(NULL as varchar(50)) AS StockDocumentID, cast(PurchaseOrderProduct.ProductID as varchar(50)) AS ProductID,
        cast(PurchaseOrder.PurchaseOrderID as varchar(50)) AS PurchaseOrderID, cast(PurchaseOrder.PurchaseOrderID as varchar(50)) AS amendPoID,
        cast(PurchaseCharge.PurchaseChargeID as varchar(50)) AS PurchaseChargeID, PurchaseCharge.Name AS PurchaseChargeName, PurchaseCharge.ISTax AS isTax,
        ProductType.Name AS ProductType, cast(faChargesMstr.AccountID as varchar(50)) AS AccountID, faChargesMstr.DebitCredit,
        isnull(PurchaseOrderProduct.BasicPrice, 0) AS ChargeRate,
        isnull(PurchaseOrderProduct.BasicPrice, 0) * (isnull(PurchaseOrderProduct.Quantity, 0) - isnull(PurchaseOrderProduct.BillQty, 0)) AS BillAmt,
        cast(NULL as varchar(50)) AS Level1, cast(NULL as varchar(200)) AS Level1Name, cast(NULL as varchar(50)) AS Level2, cast(NULL as varchar(200)) AS Level2Name,
        cast(NULL as varchar(50)) AS Level3, cast(NULL as varchar(200)) AS Level3Name, cast(NULL as varchar(50)) AS Level4, cast(NULL as varchar(200)) AS Level4Name,
        cast(0 as numeric(18,4)) AS RateDifference, cast(0 as numeric(18,4)) AS ShortageAmt, cast(0 as numeric(18,4)) AS RejectionAmt
    FROM PurchaseOrder
        INNER JOIN PurchaseOrderProduct ON PurchaseOrderProduct.PurchaseOrderID = PurchaseOrder.PurchaseOrderID
        INNER JOIN Product ON Product.ProductID = PurchaseOrderProduct.ProductID
        INNER JOIN ProductType ON ProductType.ProductTypeID = Product.ProductTypeID
        INNER JOIN faChargesMstr ON faChargesMstr.ProductTypeID = Product.ProductTypeID
        INNER JOIN PurchaseCharge ON PurchaseCharge.PurchaseChargeID = faChargesMstr.PurchaseChargeID
    WHERE charindex(upper(cast(PurchaseOrder.DocumentID as varchar(50))), upper(@DocIDs)) > 0
END
GO

-- called by dsFaPurchaseBooking.FlxList_DblClick (GRN booking reopened: its receipts)
CREATE PROCEDURE spFaFindPurchaseBookingGrn @DocumentID varchar(50) AS
BEGIN
    SELECT DISTINCT cast(Document.DocumentID as varchar(50)) AS DocumentID, Document.UserDocumentNumber AS DocNo, Document.DocumentDate,
        GRNData.ChallanNumber AS challanno, GRNData.ChallanDate, comLocMstr.LocShortName, cast(comLocMstr.LocationID as varchar(50)) AS LocationID,
        cast(1 as bit) AS YN
    FROM faGrnItem
        INNER JOIN Document ON Document.DocumentID = faGrnItem.StockDocumentID
        INNER JOIN GRNData ON GRNData.DocumentID = Document.DocumentID
        LEFT JOIN comLocMstr ON comLocMstr.LocationID = Document.LocationID
    WHERE faGrnItem.DocumentID = @DocumentID
END
GO

-- called by dsFaPurchaseBooking.FlxList_DblClick (PO booking reopened: its orders)
CREATE PROCEDURE spFaFindPurchaseBookingPo @DocumentID varchar(50) AS
BEGIN
    SELECT DISTINCT cast(Document.DocumentID as varchar(50)) AS DocumentID, cast(PurchaseOrder.PurchaseOrderID as varchar(50)) AS PurchaseOrderID,
        Document.UserDocumentNumber AS DocNo, Document.DocumentDate, comLocMstr.LocShortName, cast(comLocMstr.LocationID as varchar(50)) AS LocationID,
        cast(1 as bit) AS YN
    FROM faGrnItem
        INNER JOIN PurchaseOrder ON PurchaseOrder.PurchaseOrderID = faGrnItem.PurchaseOrderID
        INNER JOIN Document ON Document.DocumentID = PurchaseOrder.DocumentID
        LEFT JOIN comLocMstr ON comLocMstr.LocationID = Document.LocationID
    WHERE faGrnItem.DocumentID = @DocumentID
END
GO

-- called by dsFaPurchaseBooking.FlxList_DblClick (GRN booking reopened: booked items)
CREATE PROCEDURE spFaFindPurchaseBookingGrnItem @DocumentID varchar(50) AS
BEGIN
    SELECT cast(faGrnItem.GrnItemID as varchar(50)) AS GrnItemID, cast(faGrnItem.StockDocumentID as varchar(50)) AS StockDocumentID,
        Document.UserDocumentNumber AS GRNNo, cast(faGrnItem.ProductID as varchar(50)) AS ProductID, Product.Code AS ProductCode, Product.Name AS ProductName,
        cast(faGrnItem.PurchaseOrderID as varchar(50)) AS PurchaseOrderID, PODoc.UserDocumentNumber AS PoNo,
        faGrnItem.ChallanQty, faGrnItem.BillQty AS billqty, faGrnItem.SeqNo,
        'GRN' AS ExcRateCalc, isnull(Document.ExchangeRate, 1) AS GRNExcRate, isnull(PODoc.ExchangeRate, 1) AS POExcRate
    FROM faGrnItem
        LEFT JOIN Document ON Document.DocumentID = faGrnItem.StockDocumentID
        LEFT JOIN Product ON Product.ProductID = faGrnItem.ProductID
        LEFT JOIN PurchaseOrder ON PurchaseOrder.PurchaseOrderID = faGrnItem.PurchaseOrderID
        LEFT JOIN Document PODoc ON PODoc.DocumentID = PurchaseOrder.DocumentID
    WHERE faGrnItem.DocumentID = @DocumentID
    ORDER BY faGrnItem.SeqNo
END
GO

-- called by dsFaPurchaseBooking.FlxList_DblClick (PO booking reopened: booked items)
CREATE PROCEDURE spFaFindPurchaseBookingPoItem @DocumentID varchar(50) AS
BEGIN
    SELECT cast(faGrnItem.GrnItemID as varchar(50)) AS GrnItemID, cast(PurchaseOrder.DocumentID as varchar(50)) AS StockDocumentID,
        PODoc.UserDocumentNumber AS PoNo, PODoc.UserDocumentNumber AS GRNNo, cast(faGrnItem.ProductID as varchar(50)) AS ProductID,
        Product.Code AS ProductCode, Product.Name AS ProductName, cast(faGrnItem.PurchaseOrderID as varchar(50)) AS PurchaseOrderID,
        faGrnItem.ChallanQty, faGrnItem.BillQty AS billqty, faGrnItem.SeqNo,
        'PO' AS ExcRateCalc, isnull(PODoc.ExchangeRate, 1) AS GRNExcRate, isnull(PODoc.ExchangeRate, 1) AS POExcRate
    FROM faGrnItem
        LEFT JOIN Product ON Product.ProductID = faGrnItem.ProductID
        LEFT JOIN PurchaseOrder ON PurchaseOrder.PurchaseOrderID = faGrnItem.PurchaseOrderID
        LEFT JOIN Document PODoc ON PODoc.DocumentID = PurchaseOrder.DocumentID
    WHERE faGrnItem.DocumentID = @DocumentID
    ORDER BY faGrnItem.SeqNo
END
GO

-- called by dsFaPurchaseBooking.FlxList_DblClick (GRN booking reopened: booked charges)
CREATE PROCEDURE spFaFindPurchaseBookingGrnItemCharge @DocumentID varchar(50) AS
BEGIN
    SELECT cast(C.GrnItemChargeID as varchar(50)) AS GrnItemChargeID, cast(C.GrnItemID as varchar(50)) AS GrnItemID,
        cast(I.StockDocumentID as varchar(50)) AS StockDocumentID, cast(I.ProductID as varchar(50)) AS ProductID,
        cast(I.PurchaseOrderID as varchar(50)) AS PurchaseOrderID, cast(C.AmendPoID as varchar(50)) AS amendPoID,
        cast(C.PurchaseChargeID as varchar(50)) AS PurchaseChargeID, P.Name AS PurchaseChargeName, P.ISTax AS isTax, T.Name AS ProductType,
        cast(F.AccountID as varchar(50)) AS AccountID, F.DebitCredit, C.BillAmt AS billamt, C.SeqNo,
        cast(NULL as varchar(50)) AS Level1, cast(NULL as varchar(200)) AS Level1Name, cast(NULL as varchar(50)) AS Level2, cast(NULL as varchar(200)) AS Level2Name,
        cast(NULL as varchar(50)) AS Level3, cast(NULL as varchar(200)) AS Level3Name, cast(NULL as varchar(50)) AS Level4, cast(NULL as varchar(200)) AS Level4Name
    FROM faGrnItemCharge C
        INNER JOIN faGrnItem I ON I.GrnItemID = C.GrnItemID
        LEFT JOIN PurchaseCharge P ON P.PurchaseChargeID = C.PurchaseChargeID
        LEFT JOIN Product ON Product.ProductID = I.ProductID
        LEFT JOIN ProductType T ON T.ProductTypeID = Product.ProductTypeID
        LEFT JOIN faChargesMstr F ON F.ProductTypeID = Product.ProductTypeID AND F.PurchaseChargeID = C.PurchaseChargeID
    WHERE I.DocumentID = @DocumentID
    ORDER BY I.SeqNo, C.SeqNo
END
GO

-- called by dsFaPurchaseBooking.FlxList_DblClick (PO booking reopened: booked charges)
CREATE PROCEDURE spFaFindPurchaseBookingPoItemCharge @DocumentID varchar(50) AS
BEGIN
    SELECT cast(C.GrnItemChargeID as varchar(50)) AS GrnItemChargeID, cast(C.GrnItemID as varchar(50)) AS GrnItemID,
        cast(PurchaseOrder.DocumentID as varchar(50)) AS StockDocumentID, cast(I.ProductID as varchar(50)) AS ProductID,
        cast(I.PurchaseOrderID as varchar(50)) AS PurchaseOrderID, cast(C.AmendPoID as varchar(50)) AS amendPoID,
        cast(C.PurchaseChargeID as varchar(50)) AS PurchaseChargeID, P.Name AS PurchaseChargeName, P.ISTax AS isTax, T.Name AS ProductType,
        cast(F.AccountID as varchar(50)) AS AccountID, F.DebitCredit, C.BillAmt AS billamt, C.SeqNo,
        cast(NULL as varchar(50)) AS Level1, cast(NULL as varchar(200)) AS Level1Name, cast(NULL as varchar(50)) AS Level2, cast(NULL as varchar(200)) AS Level2Name,
        cast(NULL as varchar(50)) AS Level3, cast(NULL as varchar(200)) AS Level3Name, cast(NULL as varchar(50)) AS Level4, cast(NULL as varchar(200)) AS Level4Name
    FROM faGrnItemCharge C
        INNER JOIN faGrnItem I ON I.GrnItemID = C.GrnItemID
        LEFT JOIN PurchaseOrder ON PurchaseOrder.PurchaseOrderID = I.PurchaseOrderID
        LEFT JOIN PurchaseCharge P ON P.PurchaseChargeID = C.PurchaseChargeID
        LEFT JOIN Product ON Product.ProductID = I.ProductID
        LEFT JOIN ProductType T ON T.ProductTypeID = Product.ProductTypeID
        LEFT JOIN faChargesMstr F ON F.ProductTypeID = Product.ProductTypeID AND F.PurchaseChargeID = C.PurchaseChargeID
    WHERE I.DocumentID = @DocumentID
    ORDER BY I.SeqNo, C.SeqNo
END
GO

-- called by dsGRN.insertCreditDetails when the GRN document @RefID carries the VAT charge
-- (GrnAnalysis.AccountID 1F74455A-CB28-4664-A5D4-0AB992B79B00). Records the VAT credit of the receipt in
-- faTaxDetails: the charge value prorated to the accepted quantity (received less rejected), on the same
-- rows the caller sums (GRN status 'updated' or 'Bill Passed', the excluded definition left out). A
-- second call for the same document replaces its rows.
CREATE PROCEDURE SPInsertVatCredit
    @RefID varchar(50)
AS
BEGIN
    DELETE FROM faTaxDetails WHERE DocumentID = @RefID AND PurchaseChargeID = '1F74455A-CB28-4664-A5D4-0AB992B79B00'
    INSERT INTO faTaxDetails (TaxDetailsID, DocumentID, PurchaseChargeID, TaxableAmt, TaxAmt, TaxRate, SeqNo)
    SELECT NEWID(), GRNData.DocumentID, GrnAnalysis.AccountID, 0,
        SUM((GrnAnalysis.Value / StockPurchase.ChallanQty) * (StockPurchase.ReceivedQty - ISNULL(StockPurchase.RejectQty, 0))), 0, 1
    FROM GrnDefination
        INNER JOIN GRNData ON GRNData.GRNDefinationID = GrnDefination.GrnDefinationID
        INNER JOIN Stock ON Stock.DocumentID = GRNData.DocumentID
        INNER JOIN StockPurchase ON Stock.StockID = StockPurchase.StockID
        INNER JOIN GrnAnalysis ON GrnAnalysis.StockPurchaseID = StockPurchase.StockPurchaseID
    WHERE GrnAnalysis.AccountID = '1F74455A-CB28-4664-A5D4-0AB992B79B00' AND GRNData.DocumentID = @RefID
      AND GrnDefination.GrnDefinationID <> 'DB4869A5-AA35-4ABB-A695-5B5D4D21EEF9'
      AND GRNData.Status IN ('updated', 'Bill Passed') AND ISNULL(StockPurchase.ChallanQty, 0) <> 0
    GROUP BY GRNData.DocumentID, GrnAnalysis.AccountID
END
GO

-- called by dsGRN.insertCreditDetails when the GRN document @RefID carries charges other than VAT on
-- product types that have the fixed purchase charge 445EA474-C95B-11D7-9313-0050BA8C68AC in faChargesMstr.
-- Records the excise credit in faTaxDetails, one row per charge, each prorated to the accepted quantity
-- as the caller sums it. A second call for the same document replaces its rows.
CREATE PROCEDURE SPInsertExciseCredit
    @RefID varchar(50)
AS
BEGIN
    DELETE FROM faTaxDetails WHERE DocumentID = @RefID AND PurchaseChargeID <> '1F74455A-CB28-4664-A5D4-0AB992B79B00'
    INSERT INTO faTaxDetails (TaxDetailsID, DocumentID, PurchaseChargeID, TaxableAmt, TaxAmt, TaxRate, SeqNo)
    SELECT NEWID(), GRNData.DocumentID, GrnAnalysis.AccountID, 0,
        SUM((GrnAnalysis.Value / StockPurchase.ChallanQty) * (StockPurchase.ReceivedQty - ISNULL(StockPurchase.RejectQty, 0))), 0, 1
    FROM GrnDefination
        INNER JOIN GRNData ON GRNData.GRNDefinationID = GrnDefination.GrnDefinationID
        INNER JOIN Stock ON Stock.DocumentID = GRNData.DocumentID
        INNER JOIN StockPurchase ON Stock.StockID = StockPurchase.StockID
        INNER JOIN GrnAnalysis ON GrnAnalysis.StockPurchaseID = StockPurchase.StockPurchaseID
        INNER JOIN Product ON Product.ProductID = Stock.ProductID
        INNER JOIN faChargesMstr ON faChargesMstr.ProductTypeID = Product.ProductTypeID AND faChargesMstr.PurchaseChargeID = '445EA474-C95B-11D7-9313-0050BA8C68AC'
    WHERE GrnAnalysis.AccountID <> '1F74455A-CB28-4664-A5D4-0AB992B79B00' AND GRNData.DocumentID = @RefID
      AND GrnDefination.GrnDefinationID <> 'DB4869A5-AA35-4ABB-A695-5B5D4D21EEF9'
      AND GRNData.Status IN ('updated', 'Bill Passed') AND ISNULL(StockPurchase.ChallanQty, 0) <> 0
    GROUP BY GRNData.DocumentID, GrnAnalysis.AccountID
END
GO

-- called by dsSupplierForm.SearchSupplier ('Hdr') and dsSupplierForm.FillDetails ('Adr', 'Reg', 'Dtl').
-- @Filter is a condition on the tables of the chosen result (comSuppMstr, and for 'Dtl' also comLocMstr),
-- built by the caller; an empty filter selects every supplier. @Location limits the 'Dtl' rows to one
-- location ('' or '%' for all).
--   Hdr: the supplier master rows.
--   Adr: the suppliers' addresses (comAddress, PartyType 'S', PartyCode = SupplierCode).
--   Reg: the registrations of those addresses with the registration type's name.
--   Dtl: the locations each supplier is attached to (comSuppLocDtl).
CREATE PROCEDURE SearchSupplierProcedure
    @HdrDtl varchar(10),
    @Filter nvarchar(4000),
    @Location varchar(50)
AS
BEGIN
    DECLARE @Where nvarchar(4000)
    DECLARE @Sql nvarchar(4000)
    SET @Where = LTRIM(RTRIM(ISNULL(@Filter, '')))
    IF @Where = ''
        SET @Where = ' WHERE 1 = 1'
    ELSE IF UPPER(LEFT(@Where, 4)) = 'AND '
        SET @Where = ' WHERE 1 = 1 ' + @Where
    ELSE
        SET @Where = ' WHERE ' + @Where

    IF @HdrDtl = 'Hdr'
        SET @Sql = N'SELECT CAST(comSuppMstr.SupplierID AS varchar(50)) AS SupplierID, comSuppMstr.SupplierCode, comSuppMstr.SupplierName, '
            + N'comSuppMstr.SupplierShortName, comSuppMstr.SupplierType, comSuppMstr.Approved, comSuppMstr.LocImp, comSuppMstr.AccountCode, '
            + N'CAST(comSuppMstr.AccountID AS varchar(50)) AS AccountID, CAST(comSuppMstr.CompanyID AS varchar(50)) AS CompanyID '
            + N'FROM comSuppMstr' + @Where + N' ORDER BY comSuppMstr.SupplierName'
    ELSE IF @HdrDtl = 'Adr'
        SET @Sql = N'SELECT CAST(comAddress.AddressID AS varchar(50)) AS AddressID, CAST(comSuppMstr.SupplierID AS varchar(50)) AS SupplierID, '
            + N'comAddress.PartyType, comAddress.PartyCode, comAddress.AddrType, comAddress.ContactPerson, comAddress.Address1, comAddress.Address2, '
            + N'comAddress.Address3, comAddress.City, comAddress.State, comAddress.Country, comAddress.Phone, comAddress.Fax, comAddress.Email, '
            + N'comAddress.PIN, comAddress.Mobile, comAddress.website '
            + N'FROM comSuppMstr INNER JOIN comAddress ON comAddress.PartyCode = comSuppMstr.SupplierCode AND comAddress.PartyType = ''S'''
            + @Where
    ELSE IF @HdrDtl = 'Reg'
        SET @Sql = N'SELECT CAST(comregistration.AddressID AS varchar(50)) AS AddressID, CAST(comregistration.RegId AS varchar(50)) AS RegId, '
            + N'RegType.RegName, comregistration.RegValue, CAST(comSuppMstr.SupplierID AS varchar(50)) AS SupplierID '
            + N'FROM comSuppMstr INNER JOIN comAddress ON comAddress.PartyCode = comSuppMstr.SupplierCode AND comAddress.PartyType = ''S'' '
            + N'INNER JOIN comregistration ON comregistration.AddressID = comAddress.AddressID '
            + N'LEFT JOIN RegType ON RegType.RegId = comregistration.RegId'
            + @Where
    ELSE
    BEGIN
        IF ISNULL(@Location, '') <> '' AND @Location <> '%'
            SET @Where = @Where + N' AND comSuppLocDtl.LocationID = ''' + REPLACE(@Location, '''', '''''') + N''''
        SET @Sql = N'SELECT CAST(comSuppLocDtl.SupplierID AS varchar(50)) AS SupplierID, comSuppLocDtl.SupplierCode, '
            + N'CAST(comSuppLocDtl.LocationID AS varchar(50)) AS LocationID, comSuppLocDtl.LocShortName, comLocMstr.Code AS LocationCode, '
            + N'comLocMstr.Name AS LocationName '
            + N'FROM comSuppMstr INNER JOIN comSuppLocDtl ON comSuppLocDtl.SupplierID = comSuppMstr.SupplierID '
            + N'INNER JOIN comLocMstr ON comLocMstr.LocationID = comSuppLocDtl.LocationID'
            + @Where
    END
    EXEC (@Sql)
END
GO

-- called by dsRateInsti.GetAccMasters and dsCheckList.GetAccMasters (result table SND_ACC_MAST): the
-- customer accounts (SndAccounts of ACC_TYPE 'D') of one SND location and company, by name. @LOBID is
-- accepted as the callers pass it; accounts are not kept per line of business.
CREATE PROCEDURE sndGetCustomer
    @LOCID char(4),
    @LOBID char(4),
    @COMID char(4)
AS
BEGIN
    SELECT SndAccounts.ACC_ID, SndAccounts.ACC_NAME, SndAccounts.LOC_ID, SndAccounts.COM_ID, SndAccounts.ACC_TYPE
    FROM SndAccounts
    WHERE SndAccounts.LOC_ID = @LOCID AND SndAccounts.COM_ID = @COMID AND SndAccounts.ACC_TYPE = 'D'
    ORDER BY SndAccounts.ACC_NAME
END
GO

-- called by dsQuotationCQC.OpenQuotation (result table IndentProducts), the list InsertCQC works from:
-- one row per product (and pharma group) of product type @ProdTypeID that has quotations still open
-- ('New') and valid on @LoginDate, in company @CompanyID at location @LocationID ('%' for every
-- location). QuotationIDs and InquiryIDs list the quotations and the inquiries they answer as quoted,
-- comma-separated ids ('id1','id2'), with their counts in Quotations and Inquiries; LastRate is the landed
-- cost of the product's latest purchase order line.
CREATE PROCEDURE MyQuotationCQC1
    @ProdTypeID varchar(50),
    @CompanyID varchar(50),
    @LocationID varchar(50),
    @LoginDate datetime
AS
BEGIN
    DECLARE @ProductID uniqueidentifier
    DECLARE @StandardID uniqueidentifier
    DECLARE @QuotationID uniqueidentifier
    DECLARE @InquiryID uniqueidentifier

    SELECT DISTINCT QuotationProduct.ProductID, QuotationProduct.StandardID, Quotation.QuotationID,
        QuotationProduct.PurchaseInquiryID, 0 AS Done
    INTO #Qtn
    FROM Quotation
        INNER JOIN Document ON Document.DocumentID = Quotation.DocumentID
        INNER JOIN QuotationProduct ON QuotationProduct.QuotationID = Quotation.QuotationID
        INNER JOIN Product ON Product.ProductID = QuotationProduct.ProductID
    WHERE Product.ProductTypeID = @ProdTypeID
      AND Document.CompanyID = @CompanyID
      AND CAST(Document.LocationID AS varchar(50)) LIKE @LocationID
      AND QuotationProduct.Status = 'New'
      AND (Quotation.ValidUptoDate IS NULL OR Quotation.ValidUptoDate >= @LoginDate)

    SELECT DISTINCT ProductID, StandardID, CAST('' AS varchar(4000)) AS QuotationIDs, CAST('' AS varchar(4000)) AS InquiryIDs,
        0 AS Quotations, 0 AS Inquiries
    INTO #Prod
    FROM #Qtn

    WHILE EXISTS (SELECT * FROM #Qtn WHERE Done = 0)
    BEGIN
        SELECT TOP 1 @ProductID = ProductID, @StandardID = StandardID, @QuotationID = QuotationID, @InquiryID = PurchaseInquiryID
        FROM #Qtn WHERE Done = 0 ORDER BY ProductID, QuotationID
        UPDATE #Qtn SET Done = 1
        WHERE ProductID = @ProductID AND QuotationID = @QuotationID
          AND ISNULL(CAST(StandardID AS varchar(50)), '') = ISNULL(CAST(@StandardID AS varchar(50)), '')
          AND ISNULL(CAST(PurchaseInquiryID AS varchar(50)), '') = ISNULL(CAST(@InquiryID AS varchar(50)), '')

        UPDATE #Prod
        SET QuotationIDs = QuotationIDs + CASE WHEN QuotationIDs = '' THEN '' ELSE ',' END + '''' + CAST(@QuotationID AS varchar(50)) + '''',
            Quotations = Quotations + 1
        WHERE ProductID = @ProductID AND ISNULL(CAST(StandardID AS varchar(50)), '') = ISNULL(CAST(@StandardID AS varchar(50)), '')
          AND CHARINDEX(CAST(@QuotationID AS varchar(50)), QuotationIDs) = 0

        IF @InquiryID IS NOT NULL
            UPDATE #Prod
            SET InquiryIDs = InquiryIDs + CASE WHEN InquiryIDs = '' THEN '' ELSE ',' END + '''' + CAST(@InquiryID AS varchar(50)) + '''',
                Inquiries = Inquiries + 1
            WHERE ProductID = @ProductID AND ISNULL(CAST(StandardID AS varchar(50)), '') = ISNULL(CAST(@StandardID AS varchar(50)), '')
              AND CHARINDEX(CAST(@InquiryID AS varchar(50)), InquiryIDs) = 0
    END

    SELECT CAST(#Prod.ProductID AS varchar(50)) AS ProductID,
        Product.Code AS ProductCode,
        Product.Name AS ProductName,
        CAST(#Prod.StandardID AS varchar(50)) AS PharmaGroupID,
        Code.Name AS PharmaGroupName,
        #Prod.Quotations,
        #Prod.QuotationIDs,
        #Prod.Inquiries,
        #Prod.InquiryIDs,
        ISNULL((SELECT TOP 1 PurchaseOrderProduct.LandedCost
                FROM PurchaseOrderProduct
                    INNER JOIN PurchaseOrder ON PurchaseOrder.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID
                    INNER JOIN Document PODoc ON PODoc.DocumentID = PurchaseOrder.DocumentID
                WHERE PurchaseOrderProduct.ProductID = #Prod.ProductID AND PODoc.CompanyID = @CompanyID
                ORDER BY PODoc.DocumentDate DESC), 0) AS LastRate,
        '' AS Remarks
    FROM #Prod
        INNER JOIN Product ON Product.ProductID = #Prod.ProductID
        LEFT JOIN Code ON Code.CodeID = #Prod.StandardID
    ORDER BY Product.Name

    DROP TABLE #Qtn
    DROP TABLE #Prod
END
GO

-- ===== Stored procedures =====

-- called by dsPlanningDRP.gridLoad
-- Builds the DRP planning grid of one user: one row per product of the line of business, per
-- SNOP parameter (snopParameters) and per month of the year between @FromMonths and @ToMonths
-- (comMonthMstr.PERIODID). The rows are kept in DRP under @UserID, which gridLoad then reads back
-- for the distinct periods, and returned with all quantities at zero.
CREATE PROCEDURE spSnopPlanning @YearPK varchar(100), @CompanyID varchar(100), @LOBID varchar(100), @FromMonths varchar(20), @ToMonths varchar(20), @UserID varchar(100) AS
BEGIN
    DELETE FROM DRP WHERE UserID = @UserID
    INSERT INTO DRP (ProductID, ProductName, DetailsID, Details, PeriodID, YearPeriodID, [Month], L1, L2, L3, L4, L5, L6, L7, L8, L9, L10, L11, L12, L13, L14, L15, L16, L17, L18, L19, L20, L21, L22, L23, L24, L25, L26, L27, L28, L29, L30, L31, L32, L33, L34, L35, L36, L37, L38, L39, L40, CWH, UserID)
    SELECT Product.ProductID, Product.Name, snopParameters.ParaID, snopParameters.parameter, m.PERIODID, m.YearPeriodID, m.NAME, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, @UserID
    FROM Product
    CROSS JOIN snopParameters
    CROSS JOIN (SELECT DISTINCT YearPeriodID, PERIODID, NAME FROM comMonthMstr
                WHERE YearPK = @YearPK AND PERIODID >= CAST(@FromMonths AS int) AND PERIODID <= CAST(@ToMonths AS int)) m
    WHERE Product.lobid = @LOBID
    SELECT CAST(ProductID AS varchar(100)) AS ProductID, ProductName, DetailsID, Details, PeriodID, CAST(YearPeriodID AS varchar(100)) AS YearPeriodID, [Month], L1, L2, L3, L4, L5, L6, L7, L8, L9, L10, L11, L12, L13, L14, L15, L16, L17, L18, L19, L20, L21, L22, L23, L24, L25, L26, L27, L28, L29, L30, L31, L32, L33, L34, L35, L36, L37, L38, L39, L40, CWH, UserID
    FROM DRP WHERE UserID = @UserID
    ORDER BY ProductName, DetailsID, PeriodID
END
GO

-- called by dsSnopBulkPlan.gridLoad
-- Bulk plan of a month at one location from the DRP documents whose numbers are listed in
-- @DocumentNumber as ('12','9'): the DRP quantities of each pack are turned into its bulk product
-- through ProductPack.Packsize and set against the approved stock of the bulk at the location.
-- The lines are kept in tempSnopBulkPlan, which gridLoad reads after this call, and returned.
CREATE PROCEDURE spSnopBulkPlan @CompanyID varchar(100), @GivenLocationID varchar(100), @MonthID varchar(100), @DocumentNumber varchar(4000) AS
BEGIN
    DELETE FROM tempSnopBulkPlan
    INSERT INTO tempSnopBulkPlan (ProductID, ProductName, AgainstPlanDocumentID, MonthID, CN, OpBal, Reqt, ClosingBal, ToBeProduced, BatchSize, NoOfBatches, Yield)
    SELECT ProductPack.SemiProductID, BulkProduct.Name, d.DocumentID, p.MonthID, 0, 0,
           SUM((ISNULL(p.L1,0)+ISNULL(p.L2,0)+ISNULL(p.L3,0)+ISNULL(p.L4,0)+ISNULL(p.L5,0)+ISNULL(p.L6,0)+ISNULL(p.L7,0)+ISNULL(p.L8,0)+ISNULL(p.L9,0)+ISNULL(p.L10,0)+ISNULL(p.L11,0)+ISNULL(p.L12,0)+ISNULL(p.L13,0)+ISNULL(p.L14,0)+ISNULL(p.L15,0)+ISNULL(p.L16,0)+ISNULL(p.L17,0)+ISNULL(p.L18,0)+ISNULL(p.L19,0)+ISNULL(p.L20,0)+ISNULL(p.L21,0)+ISNULL(p.L22,0)+ISNULL(p.L23,0)+ISNULL(p.L24,0)+ISNULL(p.L25,0)+ISNULL(p.L26,0)+ISNULL(p.L27,0)+ISNULL(p.L28,0)+ISNULL(p.L29,0)+ISNULL(p.L30,0)+ISNULL(p.L31,0)+ISNULL(p.L32,0)+ISNULL(p.L33,0)+ISNULL(p.L34,0)+ISNULL(p.L35,0)+ISNULL(p.L36,0)+ISNULL(p.L37,0)+ISNULL(p.L38,0)+ISNULL(p.L39,0)+ISNULL(p.L40,0)+ISNULL(p.CWH,0)) * ISNULL(ProductPack.Packsize,0)), 0, 0, 0, 0, 100
    FROM [Document] d
    INNER JOIN SnopVersion ON d.DocumentID = SnopVersion.DocumentID
    INNER JOIN SnopDPRProduct p ON SnopVersion.SnopVerID = p.SnopVerID
    INNER JOIN ProductPack ON p.ProductID = ProductPack.ProductID
    INNER JOIN Product BulkProduct ON ProductPack.SemiProductID = BulkProduct.ProductID
    WHERE d.DocumentType = 'drp' AND CHARINDEX('''' + CAST(d.DocumentNumber AS varchar(50)) + '''', ISNULL(@DocumentNumber,'')) > 0
    GROUP BY ProductPack.SemiProductID, BulkProduct.Name, d.DocumentID, p.MonthID
    UPDATE tempSnopBulkPlan SET OpBal = ISNULL((SELECT SUM(ISNULL(ProductAr.BalanceQty,0)) FROM ProductAr
        WHERE ProductAr.ProductID = tempSnopBulkPlan.ProductID AND ProductAr.LocationID = @GivenLocationID AND ProductAr.Status = 'Approved'),0)
    UPDATE tempSnopBulkPlan SET BatchSize = ISNULL((SELECT MAX(ProductPlant.BatchSize) FROM ProductPlant INNER JOIN Plant ON ProductPlant.PlantID = Plant.PlantID
        WHERE ProductPlant.SemiProductID = tempSnopBulkPlan.ProductID AND Plant.LocationID = @GivenLocationID),0)
    UPDATE tempSnopBulkPlan SET ToBeProduced = CASE WHEN Reqt > OpBal THEN Reqt - OpBal ELSE 0 END
    UPDATE tempSnopBulkPlan SET ClosingBal = OpBal + ToBeProduced - Reqt,
        NoOfBatches = CASE WHEN BatchSize > 0 THEN CEILING(ToBeProduced / BatchSize) ELSE 0 END
    SELECT '' AS SnopVerID, CAST(ProductID AS varchar(100)) AS ProductID, ProductName, CAST(AgainstPlanDocumentID AS varchar(100)) AS AgainstPlanDocumentID,
           CAST(MonthID AS varchar(100)) AS MonthID, CN, OpBal, Reqt, ClosingBal, ToBeProduced, BatchSize, NoOfBatches, Yield
    FROM tempSnopBulkPlan
    ORDER BY ProductName
END
GO

-- called by dsSnopBulkPlan.gridLoad (right after spSnopBulkPlan, with the same arguments; the
-- caller drops its result set)
-- Recomputes the same bulk plan lines into tempSnopBulkPlan and returns them.
CREATE PROCEDURE spSnopBulkPlan_new @CompanyID varchar(100), @GivenLocationID varchar(100), @MonthID varchar(100), @DocumentNumber varchar(4000) AS
BEGIN
    DELETE FROM tempSnopBulkPlan
    INSERT INTO tempSnopBulkPlan (ProductID, ProductName, AgainstPlanDocumentID, MonthID, CN, OpBal, Reqt, ClosingBal, ToBeProduced, BatchSize, NoOfBatches, Yield)
    SELECT ProductPack.SemiProductID, BulkProduct.Name, d.DocumentID, p.MonthID, 0, 0,
           SUM((ISNULL(p.L1,0)+ISNULL(p.L2,0)+ISNULL(p.L3,0)+ISNULL(p.L4,0)+ISNULL(p.L5,0)+ISNULL(p.L6,0)+ISNULL(p.L7,0)+ISNULL(p.L8,0)+ISNULL(p.L9,0)+ISNULL(p.L10,0)+ISNULL(p.L11,0)+ISNULL(p.L12,0)+ISNULL(p.L13,0)+ISNULL(p.L14,0)+ISNULL(p.L15,0)+ISNULL(p.L16,0)+ISNULL(p.L17,0)+ISNULL(p.L18,0)+ISNULL(p.L19,0)+ISNULL(p.L20,0)+ISNULL(p.L21,0)+ISNULL(p.L22,0)+ISNULL(p.L23,0)+ISNULL(p.L24,0)+ISNULL(p.L25,0)+ISNULL(p.L26,0)+ISNULL(p.L27,0)+ISNULL(p.L28,0)+ISNULL(p.L29,0)+ISNULL(p.L30,0)+ISNULL(p.L31,0)+ISNULL(p.L32,0)+ISNULL(p.L33,0)+ISNULL(p.L34,0)+ISNULL(p.L35,0)+ISNULL(p.L36,0)+ISNULL(p.L37,0)+ISNULL(p.L38,0)+ISNULL(p.L39,0)+ISNULL(p.L40,0)+ISNULL(p.CWH,0)) * ISNULL(ProductPack.Packsize,0)), 0, 0, 0, 0, 100
    FROM [Document] d
    INNER JOIN SnopVersion ON d.DocumentID = SnopVersion.DocumentID
    INNER JOIN SnopDPRProduct p ON SnopVersion.SnopVerID = p.SnopVerID
    INNER JOIN ProductPack ON p.ProductID = ProductPack.ProductID
    INNER JOIN Product BulkProduct ON ProductPack.SemiProductID = BulkProduct.ProductID
    WHERE d.DocumentType = 'drp' AND CHARINDEX('''' + CAST(d.DocumentNumber AS varchar(50)) + '''', ISNULL(@DocumentNumber,'')) > 0
    GROUP BY ProductPack.SemiProductID, BulkProduct.Name, d.DocumentID, p.MonthID
    UPDATE tempSnopBulkPlan SET OpBal = ISNULL((SELECT SUM(ISNULL(ProductAr.BalanceQty,0)) FROM ProductAr
        WHERE ProductAr.ProductID = tempSnopBulkPlan.ProductID AND ProductAr.LocationID = @GivenLocationID AND ProductAr.Status = 'Approved'),0)
    UPDATE tempSnopBulkPlan SET BatchSize = ISNULL((SELECT MAX(ProductPlant.BatchSize) FROM ProductPlant INNER JOIN Plant ON ProductPlant.PlantID = Plant.PlantID
        WHERE ProductPlant.SemiProductID = tempSnopBulkPlan.ProductID AND Plant.LocationID = @GivenLocationID),0)
    UPDATE tempSnopBulkPlan SET ToBeProduced = CASE WHEN Reqt > OpBal THEN Reqt - OpBal ELSE 0 END
    UPDATE tempSnopBulkPlan SET ClosingBal = OpBal + ToBeProduced - Reqt,
        NoOfBatches = CASE WHEN BatchSize > 0 THEN CEILING(ToBeProduced / BatchSize) ELSE 0 END
    SELECT CAST(ProductID AS varchar(100)) AS ProductID, ProductName, CAST(AgainstPlanDocumentID AS varchar(100)) AS AgainstPlanDocumentID,
           CAST(MonthID AS varchar(100)) AS MonthID, CN, OpBal, Reqt, ClosingBal, ToBeProduced, BatchSize, NoOfBatches, Yield
    FROM tempSnopBulkPlan
END
GO

-- called by dsSnopBulkPlan.dgList_CellDoubleClick
-- Reopens a saved bulk plan version: its bulkproduction lines are copied into TempBulkProduction,
-- which the caller reads next in month order, and returned under the grid's column names.
CREATE PROCEDURE spsnopGetBulkPlan @SnopVerID varchar(100) AS
BEGIN
    DELETE FROM TempBulkProduction
    INSERT INTO TempBulkProduction (ProductID, ProductName, AgainstPlanDocumentID, MonthID, CN, OpBal, Reqt, ClosingBal, ToBeProduced, BatchSize, NoOfBatches, Yield)
    SELECT bulkproduction.ProductID, Product.Name, bulkproduction.AgainstWhichPlan, bulkproduction.MonthID, bulkproduction.CN, bulkproduction.OpStk,
           bulkproduction.ReqQty, bulkproduction.CloStk, bulkproduction.PlanQty, bulkproduction.BatchSize, bulkproduction.NoOfBatches, bulkproduction.Yield
    FROM bulkproduction INNER JOIN Product ON bulkproduction.ProductID = Product.ProductID
    WHERE bulkproduction.SnopVerID = @SnopVerID
    SELECT CAST(bulkproduction.SnopVerID AS varchar(100)) AS SnopVerID, CAST(bulkproduction.ProductID AS varchar(100)) AS ProductID, Product.Name AS ProductName,
           CAST(bulkproduction.AgainstWhichPlan AS varchar(100)) AS AgainstPlanDocumentID, CAST(bulkproduction.MonthID AS varchar(100)) AS MonthID,
           bulkproduction.CN, bulkproduction.OpStk AS OpBal, bulkproduction.ReqQty AS Reqt, bulkproduction.CloStk AS ClosingBal,
           bulkproduction.PlanQty AS ToBeProduced, bulkproduction.BatchSize, bulkproduction.NoOfBatches, bulkproduction.Yield
    FROM bulkproduction INNER JOIN Product ON bulkproduction.ProductID = Product.ProductID
    WHERE bulkproduction.SnopVerID = @SnopVerID
    ORDER BY Product.Name
END
GO

-- called by dsSnopPackPlan.gridLoad
-- Pack plan of a month at one location from the DRP document numbered @DocumentNumber: the DRP
-- quantities of each pack (all SNOP parameters and locations, L1 to L40 and CWH) are its
-- requirement, set against the pack's approved stock at the location. The lines are kept in
-- tempSnopPackPlan, which gridLoad reads after this call, and returned.
CREATE PROCEDURE spSnopPackPlan @GivenLocationID varchar(100), @CompanyID varchar(100), @MonthID varchar(100), @DocumentNumber varchar(50) AS
BEGIN
    DELETE FROM tempSnopPackPlan
    INSERT INTO tempSnopPackPlan (ProductID, ProductName, CN, DocumentID, MonthID, [Month], OpBal, Reqt, ClosingBal, ToBeProduced)
    SELECT p.ProductID, Product.Name, 0, d.DocumentID, p.MonthID, MAX(comMonthMstr.NAME), 0, SUM(ISNULL(p.L1,0)+ISNULL(p.L2,0)+ISNULL(p.L3,0)+ISNULL(p.L4,0)+ISNULL(p.L5,0)+ISNULL(p.L6,0)+ISNULL(p.L7,0)+ISNULL(p.L8,0)+ISNULL(p.L9,0)+ISNULL(p.L10,0)+ISNULL(p.L11,0)+ISNULL(p.L12,0)+ISNULL(p.L13,0)+ISNULL(p.L14,0)+ISNULL(p.L15,0)+ISNULL(p.L16,0)+ISNULL(p.L17,0)+ISNULL(p.L18,0)+ISNULL(p.L19,0)+ISNULL(p.L20,0)+ISNULL(p.L21,0)+ISNULL(p.L22,0)+ISNULL(p.L23,0)+ISNULL(p.L24,0)+ISNULL(p.L25,0)+ISNULL(p.L26,0)+ISNULL(p.L27,0)+ISNULL(p.L28,0)+ISNULL(p.L29,0)+ISNULL(p.L30,0)+ISNULL(p.L31,0)+ISNULL(p.L32,0)+ISNULL(p.L33,0)+ISNULL(p.L34,0)+ISNULL(p.L35,0)+ISNULL(p.L36,0)+ISNULL(p.L37,0)+ISNULL(p.L38,0)+ISNULL(p.L39,0)+ISNULL(p.L40,0)+ISNULL(p.CWH,0)), 0, 0
    FROM [Document] d
    INNER JOIN SnopVersion ON d.DocumentID = SnopVersion.DocumentID
    INNER JOIN SnopDPRProduct p ON SnopVersion.SnopVerID = p.SnopVerID
    INNER JOIN Product ON p.ProductID = Product.ProductID
    LEFT OUTER JOIN comMonthMstr ON p.MonthID = comMonthMstr.YearPeriodID
    WHERE d.DocumentType = 'drp' AND d.DocumentNumber = CAST(@DocumentNumber AS int)
    GROUP BY p.ProductID, Product.Name, d.DocumentID, p.MonthID
    UPDATE tempSnopPackPlan SET OpBal = ISNULL((SELECT SUM(ISNULL(ProductAr.BalanceQty,0)) FROM ProductAr
        WHERE ProductAr.ProductID = tempSnopPackPlan.ProductID AND ProductAr.LocationID = @GivenLocationID AND ProductAr.Status = 'Approved'),0)
    UPDATE tempSnopPackPlan SET ToBeProduced = CASE WHEN Reqt > OpBal THEN Reqt - OpBal ELSE 0 END
    UPDATE tempSnopPackPlan SET ClosingBal = OpBal + ToBeProduced - Reqt
    SELECT '' AS SnopVerID, CAST(ProductID AS varchar(100)) AS ProductID, ProductName, CN, CAST(DocumentID AS varchar(100)) AS AgainstPlanDocumentID,
           CAST(MonthID AS varchar(100)) AS MonthID, [Month], OpBal, Reqt, ClosingBal, ToBeProduced
    FROM tempSnopPackPlan
    ORDER BY ProductName
END
GO

-- called by dsSnopPackPlan.dgList_CellDoubleClick
-- Reopens a saved pack plan version from its ProductionPlan lines, in the grid's column names.
CREATE PROCEDURE spsnopGetPackPlan @SnopVerID varchar(100) AS
BEGIN
    SELECT CAST(ProductionPlan.SnopVerID AS varchar(100)) AS SnopVerID, CAST(ProductionPlan.ProductID AS varchar(100)) AS ProductID, Product.Name AS ProductName,
           ProductionPlan.CN, CAST(ProductionPlan.AgainstWhichPlan AS varchar(100)) AS AgainstPlanDocumentID, CAST(ProductionPlan.MonthID AS varchar(100)) AS MonthID,
           (SELECT MAX(comMonthMstr.NAME) FROM comMonthMstr WHERE comMonthMstr.YearPeriodID = ProductionPlan.MonthID) AS [Month],
           ProductionPlan.OpStk AS OpBal, ProductionPlan.ReqQty AS Reqt, ProductionPlan.CloStk AS ClosingBal, ProductionPlan.PlanQty AS ToBeProduced
    FROM ProductionPlan INNER JOIN Product ON ProductionPlan.ProductID = Product.ProductID
    WHERE ProductionPlan.SnopVerID = @SnopVerID
    ORDER BY ProductionPlan.SrNo
END
GO

-- called by dsLoanDeductionNew.cmdPost_Click (Type "Bank")
-- Posts the rows that dsLoanDeductionNew.ValiDate left in EmployeeBankUpload as one journal
-- (faDocuments 'JVRG', numbered like GenerateFaDocNo's EntryNo) of the head office location
-- (comLocMstr AccountCode 'HDOF') in the month of @RefDate: each employee account (AccountCode
-- EMP_ID, type EMPL) is debited with its amount under its main account (MAINGL_ID), each bank
-- account (AccountCode Bank_ID) is credited with the total paid from it. @Output returns the entry
-- number, or NULL when the month of @RefDate is not set up.
CREATE PROCEDURE SpFaIndividualBankpaymentUpload
    @Output varchar(8000) OUTPUT,
    @RefDate datetime,
    @remarks varchar(500)
AS
BEGIN
    DECLARE @LocationID uniqueidentifier
    DECLARE @CompanyID uniqueidentifier
    DECLARE @YearID uniqueidentifier
    DECLARE @MonthID uniqueidentifier
    DECLARE @DocumentID uniqueidentifier
    DECLARE @EntryNo varchar(30)

    SET @Output = NULL
    SELECT @LocationID = LocationID, @CompanyID = CompanyID FROM ComLocMstr WHERE AccountCode = 'HDOF'
    SELECT @YearID = YearPK, @MonthID = YearPeriodID FROM comMonthMstr
    WHERE LocationID = @LocationID AND @RefDate BETWEEN FromDate AND UPTO_DATE
    IF @MonthID IS NULL
        RETURN

    IF EXISTS (SELECT 1 FROM comPkGeneration
               WHERE TableName = 'FaDocuments' AND FieldName = 'EntryNo' AND DocType = 'JVRG'
                 AND YearID = @YearID AND LocationID = @LocationID AND MonthID = @MonthID AND BankCode = '')
        UPDATE comPkGeneration SET FieldCounter = FieldCounter + 1, DocDate = @RefDate
        WHERE TableName = 'FaDocuments' AND FieldName = 'EntryNo' AND DocType = 'JVRG'
          AND YearID = @YearID AND LocationID = @LocationID AND MonthID = @MonthID AND BankCode = ''
    ELSE
        INSERT INTO comPkGeneration (TableName, FieldName, DocType, FieldHdrValue, ModuleName,
            FieldCounter, PaddingWidth, LocationID, YearID, PreFix, PaddingWith, MonthID, BankCode, DocDate)
        VALUES ('FaDocuments', 'EntryNo', 'JVRG', '', 'fa', 1, 5, @LocationID, @YearID, '', '0', @MonthID, '', @RefDate)

    SELECT @EntryNo = CAST(FieldCounter AS varchar(30)) FROM comPkGeneration
    WHERE TableName = 'FaDocuments' AND FieldName = 'EntryNo' AND DocType = 'JVRG'
      AND YearID = @YearID AND LocationID = @LocationID AND MonthID = @MonthID AND BankCode = ''

    SET @DocumentID = NEWID()
    INSERT INTO faDocuments (DocumentID, EntryNo, EntryDate, DocType, DueDate, RefNo, Narration,
        Status, UserID, CompanyID, LocationID, YearID, MonthID, SND_DOC_ID)
    VALUES (@DocumentID, @EntryNo, @RefDate, 'JVRG', NULL, @EntryNo, @remarks,
        'N', NULL, @CompanyID, @LocationID, @YearID, @MonthID, NULL)

    INSERT INTO faGeneralLedger (GeneralLedgerID, DocumentID, Debit, Credit, AccountType, AccountID,
        LocationID, Narration, SeqNo, isContraEntry, MainAccountID)
    SELECT NEWID(), @DocumentID, u.Amt, 0, 'EMPL', emp.AccountID,
        @LocationID, u.Line_Narr, 1, 0, mainAcc.AccountID
    FROM EmployeeBankUpload u
    INNER JOIN faChartOfAccounts emp ON emp.AccountCode = u.EMP_ID AND emp.AccountType = 'EMPL'
    LEFT OUTER JOIN faChartOfAccounts mainAcc ON mainAcc.AccountCode = u.MAINGL_ID

    INSERT INTO faGeneralLedger (GeneralLedgerID, DocumentID, Debit, Credit, AccountType, AccountID,
        LocationID, Narration, SeqNo, isContraEntry, MainAccountID)
    SELECT NEWID(), @DocumentID, 0, SUM(u.Amt), 'BANK', bank.AccountID,
        @LocationID, @remarks, 1, 0, NULL
    FROM EmployeeBankUpload u
    INNER JOIN faChartOfAccounts bank ON bank.AccountCode = u.Bank_ID
    GROUP BY bank.AccountID

    SET @Output = @EntryNo
END
GO

-- called by dsLoanDeductionNew.cmdPost_Click (Type "Salary")
-- Posts the salary rows that dsLoanDeductionNew.ValiDate left in EmployeeBankUpload as one
-- journal (faDocuments 'JVRG') of the head office location (comLocMstr AccountCode 'HDOF') in the
-- month of @RefDate: each main account (AccountCode MAINGL_ID) is debited with the total due on
-- it, each employee account (AccountCode EMP_ID, type EMPL) is credited with its amount under that
-- main account. @Output returns the entry number, or NULL when the month is not set up.
CREATE PROCEDURE SpFaIndividualSalaryUpload
    @Output varchar(8000) OUTPUT,
    @RefDate datetime,
    @remarks varchar(500)
AS
BEGIN
    DECLARE @LocationID uniqueidentifier
    DECLARE @CompanyID uniqueidentifier
    DECLARE @YearID uniqueidentifier
    DECLARE @MonthID uniqueidentifier
    DECLARE @DocumentID uniqueidentifier
    DECLARE @EntryNo varchar(30)

    SET @Output = NULL
    SELECT @LocationID = LocationID, @CompanyID = CompanyID FROM ComLocMstr WHERE AccountCode = 'HDOF'
    SELECT @YearID = YearPK, @MonthID = YearPeriodID FROM comMonthMstr
    WHERE LocationID = @LocationID AND @RefDate BETWEEN FromDate AND UPTO_DATE
    IF @MonthID IS NULL
        RETURN

    IF EXISTS (SELECT 1 FROM comPkGeneration
               WHERE TableName = 'FaDocuments' AND FieldName = 'EntryNo' AND DocType = 'JVRG'
                 AND YearID = @YearID AND LocationID = @LocationID AND MonthID = @MonthID AND BankCode = '')
        UPDATE comPkGeneration SET FieldCounter = FieldCounter + 1, DocDate = @RefDate
        WHERE TableName = 'FaDocuments' AND FieldName = 'EntryNo' AND DocType = 'JVRG'
          AND YearID = @YearID AND LocationID = @LocationID AND MonthID = @MonthID AND BankCode = ''
    ELSE
        INSERT INTO comPkGeneration (TableName, FieldName, DocType, FieldHdrValue, ModuleName,
            FieldCounter, PaddingWidth, LocationID, YearID, PreFix, PaddingWith, MonthID, BankCode, DocDate)
        VALUES ('FaDocuments', 'EntryNo', 'JVRG', '', 'fa', 1, 5, @LocationID, @YearID, '', '0', @MonthID, '', @RefDate)

    SELECT @EntryNo = CAST(FieldCounter AS varchar(30)) FROM comPkGeneration
    WHERE TableName = 'FaDocuments' AND FieldName = 'EntryNo' AND DocType = 'JVRG'
      AND YearID = @YearID AND LocationID = @LocationID AND MonthID = @MonthID AND BankCode = ''

    SET @DocumentID = NEWID()
    INSERT INTO faDocuments (DocumentID, EntryNo, EntryDate, DocType, DueDate, RefNo, Narration,
        Status, UserID, CompanyID, LocationID, YearID, MonthID, SND_DOC_ID)
    VALUES (@DocumentID, @EntryNo, @RefDate, 'JVRG', NULL, @EntryNo, @remarks,
        'N', NULL, @CompanyID, @LocationID, @YearID, @MonthID, NULL)

    INSERT INTO faGeneralLedger (GeneralLedgerID, DocumentID, Debit, Credit, AccountType, AccountID,
        LocationID, Narration, SeqNo, isContraEntry, MainAccountID)
    SELECT NEWID(), @DocumentID, SUM(u.Amt), 0, 'GLDR', mainAcc.AccountID,
        @LocationID, @remarks, 1, 0, NULL
    FROM EmployeeBankUpload u
    INNER JOIN faChartOfAccounts mainAcc ON mainAcc.AccountCode = u.MAINGL_ID
    GROUP BY mainAcc.AccountID

    INSERT INTO faGeneralLedger (GeneralLedgerID, DocumentID, Debit, Credit, AccountType, AccountID,
        LocationID, Narration, SeqNo, isContraEntry, MainAccountID)
    SELECT NEWID(), @DocumentID, 0, u.Amt, 'EMPL', emp.AccountID,
        @LocationID, u.Line_Narr, 1, 0, mainAcc.AccountID
    FROM EmployeeBankUpload u
    INNER JOIN faChartOfAccounts emp ON emp.AccountCode = u.EMP_ID AND emp.AccountType = 'EMPL'
    LEFT OUTER JOIN faChartOfAccounts mainAcc ON mainAcc.AccountCode = u.MAINGL_ID

    SET @Output = @EntryNo
END
GO

-- called by dsExportOrder.FillSalesOrder
-- Export sales orders (Document type 'EXSO' with their ExpSalesOrder header), newest first. The
-- caller passes its filter as one text; plain T-SQL cannot run that text, so an order is kept when
-- the text is blank or names the order's DocumentID, LocationID or customer (AccountID), or its
-- UserDocumentNumber in quotes (so that a number is not found inside an ID).
CREATE PROCEDURE SpEXPSalesOrder
    @Filter varchar(8000)
AS
BEGIN
    SELECT d.DocumentID, d.DocumentNumber, d.UserDocumentNumber, d.DocumentDate,
        d.CompanyID, d.LocationID, d.LOBID, d.YearID,
        so.AccountID, c.CustomerCode, c.CustomerName,
        so.Ship_AccountID, sc.CustomerCode AS ShipCustomerCode, sc.CustomerName AS ShipCustomerName,
        so.CurrencyID, cur.Name AS CurrencyName, so.Exchange_Rate,
        so.Buyer_PO_No, so.Buyer_PO_Date, so.Porforma_Inv, so.Porforma_Inv_Date,
        so.Ref_No, so.Ref_Date, so.Status
    FROM Document d
    INNER JOIN ExpSalesOrder so ON so.DocumentID = d.DocumentID
    LEFT OUTER JOIN comCustomerMstr c ON c.CustomerID = so.AccountID
    LEFT OUTER JOIN comCustomerMstr sc ON sc.CustomerID = so.Ship_AccountID
    LEFT OUTER JOIN Currency cur ON cur.CurrencyID = so.CurrencyID
    WHERE d.DocumentType = 'EXSO'
      AND (LTRIM(RTRIM(ISNULL(@Filter, ''))) = ''
           OR CHARINDEX(CAST(d.DocumentID AS varchar(36)), @Filter) > 0
           OR CHARINDEX(CAST(d.LocationID AS varchar(36)), @Filter) > 0
           OR CHARINDEX(CAST(so.AccountID AS varchar(36)), @Filter) > 0
           OR (d.UserDocumentNumber <> '' AND CHARINDEX('''' + d.UserDocumentNumber + '''', @Filter) > 0))
    ORDER BY d.DocumentDate DESC, d.DocumentNumber DESC
END
GO

-- called by dsExportOrder.FillSalesOrderDtls
-- The product lines of one export sales order, as dsExportOrder.InsertData wrote them.
CREATE PROCEDURE SpEXPSalesOrderdtls
    @DocId varchar(50)
AS
BEGIN
    SELECT dt.DocumentID, dt.ProductID, p.Code AS ProductCode, p.Name AS ProductName,
        dt.Qty, dt.Inv_Qty, dt.Rate, dt.Value, dt.Free_Qty, dt.Free_Inv_Qty
    FROM ExpSalesOrderDtls dt
    INNER JOIN Product p ON p.ProductID = dt.ProductID
    WHERE dt.DocumentID = @DocId
    ORDER BY p.Name
END
GO


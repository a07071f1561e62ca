-- Master tables of a company database: metals and purities, categories and their items and makes,
-- set (master) items, tags, stones, advance and old-gold rules, HSN and services, branches and staff,
-- base processes, issue types / purposes / workflow rules, barcode series, refine charges, the
-- register master, the GST API settings, invoice styles, system settings, and the account groups and
-- ledgers (suppliers, customers and account heads in one ledger table). Column names are those the
-- program reads. Flags are plain TINYINT (not TINYINT(1)) so the client sees numbers, which both
-- Convert.ToBoolean and the "Flag = 1" DataView filters accept.
-- Loaded by database/install.sh; safe to run again.

CREATE TABLE IF NOT EXISTS tbl_Metals (
    MetalId     INT NOT NULL AUTO_INCREMENT,
    MetalName   VARCHAR(50) NOT NULL,
    BaseRate    DECIMAL(14,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (MetalId),
    UNIQUE KEY uq_Metals_Name (MetalName)
);

CREATE TABLE IF NOT EXISTS tbl_Purities (
    PurityId    INT NOT NULL AUTO_INCREMENT,
    MetalId     INT NOT NULL,
    PurityName  VARCHAR(50) NOT NULL,
    Karat       DECIMAL(8,3) NOT NULL DEFAULT 0,
    Fineness    DECIMAL(8,3) NOT NULL DEFAULT 0,
    Rate        DECIMAL(14,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (PurityId),
    UNIQUE KEY uq_Purities_Name (MetalId, PurityName)
);

CREATE TABLE IF NOT EXISTS tbl_Bill_Purities (
    BPurityId   INT NOT NULL AUTO_INCREMENT,
    MetalId     INT NOT NULL,
    BPurity     DECIMAL(8,3) NOT NULL,
    PRIMARY KEY (BPurityId),
    UNIQUE KEY uq_BillPurities (MetalId, BPurity)
);

CREATE TABLE IF NOT EXISTS tbl_Hsn (
    HSNID           INT NOT NULL AUTO_INCREMENT,
    HSNCode         VARCHAR(20) NOT NULL,
    HSNDescription  VARCHAR(200) NOT NULL DEFAULT '',
    CategoryId      INT NULL,
    GSTPercent      DECIMAL(6,2) NOT NULL DEFAULT 0,
    CGSTPercent     DECIMAL(6,2) NOT NULL DEFAULT 0,
    SGSTPercent     DECIMAL(6,2) NOT NULL DEFAULT 0,
    IGSTPercent     DECIMAL(6,2) NOT NULL DEFAULT 0,
    CessPercent     DECIMAL(6,2) NOT NULL DEFAULT 0,
    UnitCode        VARCHAR(10) NOT NULL DEFAULT 'NOS',
    IsActive        TINYINT NOT NULL DEFAULT 1,
    PRIMARY KEY (HSNID),
    KEY ix_Hsn_Code (HSNCode)
);

-- CategoryId is given by the user (the Categories screen asks for it). HSNID is the category's tax
-- (the screen sends it as TaxId). The ten *AcCode columns name ledgers in tbl_Acc_Ledgers.
CREATE TABLE IF NOT EXISTS tbl_Categories (
    CategoryId              INT NOT NULL,
    CategoryName            VARCHAR(100) NOT NULL,
    CategoryType            VARCHAR(20) NOT NULL DEFAULT 'NEW',
    MetalId                 INT NULL,
    HSNID                   INT NULL,
    IsDiamond               TINYINT NOT NULL DEFAULT 0,
    AllowAddWeight          TINYINT NOT NULL DEFAULT 0,
    AllowStoneDetailing     TINYINT NOT NULL DEFAULT 0,
    DetailedBarcoding       TINYINT NOT NULL DEFAULT 0,
    AllowPurchase           TINYINT NOT NULL DEFAULT 1,
    AllowSales              TINYINT NOT NULL DEFAULT 0,
    AllowIssue              TINYINT NOT NULL DEFAULT 1,
    AllowBranchPrefix       TINYINT NOT NULL DEFAULT 1,
    AllowRetailSales        TINYINT NOT NULL DEFAULT 1,
    AllowCustomerPurchase   TINYINT NOT NULL DEFAULT 0,
    BillPrefix              VARCHAR(20) NOT NULL DEFAULT '',
    RetailBillPrefix        VARCHAR(20) NOT NULL DEFAULT '',
    IssueVoucherPrefix      VARCHAR(20) NOT NULL DEFAULT '',
    BosPrefix               VARCHAR(20) NOT NULL DEFAULT '',
    ReceiptPrefix           VARCHAR(20) NOT NULL DEFAULT '',
    RegisterName            VARCHAR(100) NOT NULL DEFAULT '',
    BillStartNo             VARCHAR(20) NOT NULL DEFAULT '1',
    RetailStartNo           VARCHAR(20) NOT NULL DEFAULT '1',
    IssueStartNo            VARCHAR(20) NOT NULL DEFAULT '1',
    BosStartNo              VARCHAR(20) NOT NULL DEFAULT '1',
    PurIntraAcCode          VARCHAR(30) NOT NULL DEFAULT '',
    PurInterAcCode          VARCHAR(30) NOT NULL DEFAULT '',
    PurCgstAcCode           VARCHAR(30) NOT NULL DEFAULT '',
    PurSgstAcCode           VARCHAR(30) NOT NULL DEFAULT '',
    PurIgstAcCode           VARCHAR(30) NOT NULL DEFAULT '',
    SaleIntraAcCode         VARCHAR(30) NOT NULL DEFAULT '',
    SaleInterAcCode         VARCHAR(30) NOT NULL DEFAULT '',
    SaleCgstAcCode          VARCHAR(30) NOT NULL DEFAULT '',
    SaleSgstAcCode          VARCHAR(30) NOT NULL DEFAULT '',
    SaleIgstAcCode          VARCHAR(30) NOT NULL DEFAULT '',
    BillMode                VARCHAR(20) NOT NULL DEFAULT 'BOTH',
    ReceiptType             VARCHAR(100) NOT NULL DEFAULT 'TAX_INVOICE',
    IsActive                TINYINT NOT NULL DEFAULT 1,
    LogoBase64              LONGTEXT NULL,
    SignatureBase64         LONGTEXT NULL,
    PRIMARY KEY (CategoryId),
    UNIQUE KEY uq_Categories_Name (CategoryName)
);

-- ItemCode is given by the user; an item is mapped to one or more categories.
CREATE TABLE IF NOT EXISTS tbl_Items (
    ItemCode    INT NOT NULL,
    ItemName    VARCHAR(100) NOT NULL,
    PRIMARY KEY (ItemCode),
    UNIQUE KEY uq_Items_Name (ItemName)
);

CREATE TABLE IF NOT EXISTS tbl_Item_Categories (
    ItemCode    INT NOT NULL,
    CategoryId  INT NOT NULL,
    PRIMARY KEY (ItemCode, CategoryId),
    KEY ix_ItemCategories_Category (CategoryId)
);

-- A make is stored once per category it belongs to (the Makes screen writes one row per ticked
-- category). GroupName is a comma list of make groups (GENERAL, SPECIAL, ...).
CREATE TABLE IF NOT EXISTS tbl_Makes (
    MakeCode    INT NOT NULL,
    CategoryId  INT NOT NULL,
    MakeName    VARCHAR(100) NOT NULL,
    GroupName   VARCHAR(200) NOT NULL DEFAULT 'GENERAL',
    PRIMARY KEY (MakeCode, CategoryId),
    KEY ix_Makes_Category (CategoryId)
);

CREATE TABLE IF NOT EXISTS tbl_Tags (
    TagCode     INT NOT NULL,
    TagName     VARCHAR(100) NOT NULL,
    TagWt       DECIMAL(10,3) NOT NULL DEFAULT 0,
    CorrFactor  DECIMAL(10,3) NOT NULL DEFAULT 0,
    PRIMARY KEY (TagCode),
    UNIQUE KEY uq_Tags_Name (TagName)
);

-- Set items ("master items"): the making charge / wastage / rate rules of one item + make within a
-- category, for one branch (BranchId 0 = every branch).
CREATE TABLE IF NOT EXISTS tbl_Master_Items (
    ItemId              BIGINT NOT NULL AUTO_INCREMENT,
    CategoryId          INT NOT NULL,
    ItemCode            INT NOT NULL,
    MakeCode            INT NOT NULL,
    TagCode             INT NOT NULL DEFAULT 0,
    BranchId            INT NOT NULL DEFAULT 0,
    UnitRate            DECIMAL(14,2) NOT NULL DEFAULT 0,
    MCPer               DECIMAL(10,3) NOT NULL DEFAULT 0,
    GramRs              DECIMAL(14,2) NOT NULL DEFAULT 0,
    LessPer             DECIMAL(10,3) NOT NULL DEFAULT 0,
    Less_Aft_Wt         DECIMAL(10,3) NOT NULL DEFAULT 0,
    Less_Aft_MCPer      DECIMAL(10,3) NOT NULL DEFAULT 0,
    GSTPer              DECIMAL(6,2) NOT NULL DEFAULT 3,
    Can_Edit            TINYINT NOT NULL DEFAULT 1,
    Is_Active           TINYINT NOT NULL DEFAULT 1,
    AllowPieceRate      TINYINT NOT NULL DEFAULT 0,
    RateAsPerBarcode    TINYINT NOT NULL DEFAULT 0,
    AllowStoneDetailing TINYINT NOT NULL DEFAULT 0,
    PRIMARY KEY (ItemId),
    UNIQUE KEY uq_MasterItems (CategoryId, ItemCode, MakeCode, BranchId),
    KEY ix_MasterItems_Tag (TagCode)
);

-- Stone rate slabs. AppliedCategories is a comma list of CategoryId values ("3,7").
CREATE TABLE IF NOT EXISTS tbl_Stones (
    StoneCode           INT NOT NULL AUTO_INCREMENT,
    StoneName           VARCHAR(100) NOT NULL,
    StoneShape          VARCHAR(50) NOT NULL DEFAULT '',
    StoneType           VARCHAR(5) NOT NULL DEFAULT 'D',
    CtFrom              DECIMAL(10,3) NOT NULL DEFAULT 0,
    CtTo                DECIMAL(10,3) NOT NULL DEFAULT 0,
    StoneRate           DECIMAL(14,2) NOT NULL DEFAULT 0,
    IsActive            TINYINT NOT NULL DEFAULT 1,
    AppliedCategories   VARCHAR(1000) NOT NULL DEFAULT '',
    PRIMARY KEY (StoneCode),
    KEY ix_Stones_Name (StoneName)
);

-- The stone names catalogue, keyed by name.
CREATE TABLE IF NOT EXISTS tbl_Stone_Names (
    Id                  INT NOT NULL AUTO_INCREMENT,
    StoneName           VARCHAR(100) NOT NULL,
    StoneShape          VARCHAR(50) NOT NULL DEFAULT 'ROUND',
    Classification      VARCHAR(50) NULL,
    StoneTypeCode       VARCHAR(5) NULL,
    IsStoneNoRequired   TINYINT NULL,
    ColorHex            VARCHAR(20) NULL,
    ColorName           VARCHAR(50) NULL,
    SpecificGravity     DECIMAL(8,3) NULL,
    RefractiveIndex     DECIMAL(8,3) NULL,
    MohsHardness        DECIMAL(6,2) NULL,
    PRIMARY KEY (Id),
    UNIQUE KEY uq_StoneNames_Name (StoneName)
);

-- Advance-booking rules. AdvId is given by the user.
CREATE TABLE IF NOT EXISTS tbl_Advances (
    AdvId       INT NOT NULL,
    AdvName     VARCHAR(100) NOT NULL,
    AdvType     VARCHAR(20) NOT NULL DEFAULT 'UNFIXED',
    MinAmount   DECIMAL(14,2) NOT NULL DEFAULT 0,
    MinPercent  DECIMAL(6,2) NOT NULL DEFAULT 0,
    MaxPercent  DECIMAL(6,2) NOT NULL DEFAULT 100,
    ValidDays   INT NOT NULL DEFAULT 0,
    IsActive    TINYINT NOT NULL DEFAULT 1,
    PRIMARY KEY (AdvId),
    UNIQUE KEY uq_Advances_Name (AdvName)
);

-- Old-gold valuation rules: OldItem is an OLD category name, OldType a description.
CREATE TABLE IF NOT EXISTS tbl_Old_Gold_Rules (
    RuleId      INT NOT NULL AUTO_INCREMENT,
    OldItem     VARCHAR(100) NOT NULL,
    OldType     VARCHAR(100) NOT NULL,
    RateMinus   DECIMAL(14,3) NOT NULL DEFAULT 0,
    RatePlus    DECIMAL(14,3) NOT NULL DEFAULT 0,
    DepWtMinus  DECIMAL(10,3) NOT NULL DEFAULT 0,
    DepWtPlus   DECIMAL(10,3) NOT NULL DEFAULT 0,
    IsActive    TINYINT NOT NULL DEFAULT 1,
    PRIMARY KEY (RuleId),
    UNIQUE KEY uq_OldGoldRules (OldItem, OldType)
);

-- Extra services (hallmarking, polishing, ...). ServiceType is SALE, PURCHASE or BOTH.
CREATE TABLE IF NOT EXISTS tbl_Services (
    ServiceId   INT NOT NULL AUTO_INCREMENT,
    ServiceName VARCHAR(100) NOT NULL,
    GstPer      DECIMAL(6,2) NOT NULL DEFAULT 0,
    ServiceType VARCHAR(20) NOT NULL DEFAULT 'BOTH',
    HSNID       INT NULL,
    IsActive    TINYINT NOT NULL DEFAULT 1,
    PRIMARY KEY (ServiceId),
    UNIQUE KEY uq_Services_Name (ServiceName)
);

CREATE TABLE IF NOT EXISTS tbl_Branches (
    BranchId            INT NOT NULL AUTO_INCREMENT,
    BranchCode          VARCHAR(20) NOT NULL,
    ShortName           VARCHAR(20) NOT NULL DEFAULT '',
    BranchName          VARCHAR(100) NOT NULL,
    Address1            VARCHAR(200) NOT NULL DEFAULT '',
    Address2            VARCHAR(200) NOT NULL DEFAULT '',
    Address3            VARCHAR(200) NOT NULL DEFAULT '',
    District            VARCHAR(100) NOT NULL DEFAULT '',
    State               VARCHAR(100) NOT NULL DEFAULT '',
    StateCode           VARCHAR(5) NOT NULL DEFAULT '',
    Pin                 VARCHAR(10) NOT NULL DEFAULT '',
    Phone               VARCHAR(50) NOT NULL DEFAULT '',
    RMMobile1           VARCHAR(20) NOT NULL DEFAULT '',
    RMMobile2           VARCHAR(20) NOT NULL DEFAULT '',
    RMMobile3           VARCHAR(20) NOT NULL DEFAULT '',
    RMMobile4           VARCHAR(20) NOT NULL DEFAULT '',
    Email               VARCHAR(100) NOT NULL DEFAULT '',
    Website             VARCHAR(100) NOT NULL DEFAULT '',
    Fax                 VARCHAR(50) NOT NULL DEFAULT '',
    GSTIN               VARCHAR(20) NOT NULL DEFAULT '',
    PAN                 VARCHAR(15) NOT NULL DEFAULT '',
    BankName            VARCHAR(100) NOT NULL DEFAULT '',
    BankBranch          VARCHAR(100) NOT NULL DEFAULT '',
    IFSC                VARCHAR(20) NOT NULL DEFAULT '',
    AccountNo           VARCHAR(50) NOT NULL DEFAULT '',
    PayQRCode           VARCHAR(500) NOT NULL DEFAULT '',
    LogoBase64          LONGTEXT NULL,
    SignatureBase64     LONGTEXT NULL,
    BranchLedgerCode    VARCHAR(30) NULL,
    IsHeadOffice        TINYINT NOT NULL DEFAULT 0,
    IsDefaultBranch     TINYINT NOT NULL DEFAULT 0,
    PrintLogoOnly       TINYINT NOT NULL DEFAULT 0,
    IsActive            TINYINT NOT NULL DEFAULT 1,
    PRIMARY KEY (BranchId),
    UNIQUE KEY uq_Branches_Code (BranchCode),
    UNIQUE KEY uq_Branches_Name (BranchName)
);

-- Sales staff (salesmen picked on the retail screens).
CREATE TABLE IF NOT EXISTS tbl_Staff (
    StaffCode   VARCHAR(20) NOT NULL,
    StaffName   VARCHAR(100) NOT NULL,
    Mobile      VARCHAR(20) NOT NULL DEFAULT '',
    BranchId    INT NOT NULL DEFAULT 0,
    IsActive    TINYINT NOT NULL DEFAULT 1,
    PRIMARY KEY (StaffCode)
);

-- Base processes (melting, refining, ...) with their allowed loss range; Categories is a comma list
-- of category names ("RING, CHAIN").
CREATE TABLE IF NOT EXISTS tbl_Base_Process (
    PID         INT NOT NULL AUTO_INCREMENT,
    Process     VARCHAR(100) NOT NULL,
    Categories  VARCHAR(2000) NOT NULL DEFAULT '',
    Purity      VARCHAR(20) NOT NULL DEFAULT 'NO',
    MinLPer     DECIMAL(8,3) NOT NULL DEFAULT 0,
    MaxLPer     DECIMAL(8,3) NOT NULL DEFAULT 0,
    PRIMARY KEY (PID),
    UNIQUE KEY uq_BaseProcess_Name (Process)
);

CREATE TABLE IF NOT EXISTS tbl_Issue_Types (
    IssueTypeId     INT NOT NULL,
    IssueTypeName   VARCHAR(50) NOT NULL,
    PRIMARY KEY (IssueTypeId),
    UNIQUE KEY uq_IssueTypes_Name (IssueTypeName)
);

-- Issue purposes (the Issue / Receipt rules of the Issue Types screen). PurposeName is the issue
-- label; FromCategory / ToCategory hold "[ALL CATEGORIES]", "[SAME CATEGORY]", "[NOT APPLICABLE]"
-- or a comma list of category names.
CREATE TABLE IF NOT EXISTS tbl_Issue_Purposes (
    PurposeId           INT NOT NULL AUTO_INCREMENT,
    IssueTypeId         INT NOT NULL DEFAULT 1,
    PurposeName         VARCHAR(100) NOT NULL,
    TransactionNature   VARCHAR(100) NOT NULL DEFAULT '',
    RuleCode            VARCHAR(50) NOT NULL DEFAULT '',
    ReceiptLabel        VARCHAR(100) NOT NULL DEFAULT '',
    FromCategory        VARCHAR(2000) NOT NULL DEFAULT '[ALL CATEGORIES]',
    ToCategory          VARCHAR(2000) NOT NULL DEFAULT '[SAME CATEGORY]',
    PRIMARY KEY (PurposeId),
    UNIQUE KEY uq_IssuePurposes_Name (PurposeName)
);

-- The fixed workflow rules an issue purpose follows.
CREATE TABLE IF NOT EXISTS tbl_Workflow_Rules (
    RuleCode            VARCHAR(50) NOT NULL,
    DisplayName         VARCHAR(100) NOT NULL,
    Description         VARCHAR(500) NOT NULL DEFAULT '',
    DefaultIssueLabel   VARCHAR(100) NOT NULL DEFAULT '',
    DefaultReceiptLabel VARCHAR(100) NOT NULL DEFAULT '',
    IssueTypeId         INT NOT NULL DEFAULT 1,
    TransactionNature   VARCHAR(100) NOT NULL,
    DefaultFromCategory VARCHAR(2000) NOT NULL DEFAULT '[ALL CATEGORIES]',
    DefaultToCategory   VARCHAR(2000) NOT NULL DEFAULT '[SAME CATEGORY]',
    IsReceiptApplicable TINYINT NOT NULL DEFAULT 1,
    SortOrder           INT NOT NULL DEFAULT 1,
    PRIMARY KEY (RuleCode)
);

-- Barcode number ranges per branch and terminal.
CREATE TABLE IF NOT EXISTS tbl_Barcode_Series (
    SeriesId    INT NOT NULL AUTO_INCREMENT,
    BranchId    INT NOT NULL,
    TerNo       INT NOT NULL,
    StNo        BIGINT NOT NULL DEFAULT 0,
    EdNo        BIGINT NOT NULL DEFAULT 0,
    IsActive    TINYINT NOT NULL DEFAULT 1,
    PRIMARY KEY (SeriesId),
    UNIQUE KEY uq_BarcodeSeries (BranchId, TerNo)
);

-- Refining charge and GST rate per refiner (SupplierId is the supplier's AcCode).
CREATE TABLE IF NOT EXISTS tbl_Refine_Settings (
    SupplierId  VARCHAR(30) NOT NULL,
    RefChg      DECIMAL(14,3) NOT NULL DEFAULT 0,
    GstRate     DECIMAL(6,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (SupplierId)
);

-- Physical stock registers (named by categories through RegisterName).
CREATE TABLE IF NOT EXISTS tbl_Register_Master (
    RegisterID          INT NOT NULL AUTO_INCREMENT,
    RegisterCode        VARCHAR(20) NOT NULL,
    RegisterName        VARCHAR(100) NOT NULL,
    GroupName           VARCHAR(50) NOT NULL DEFAULT 'JEWELLERY',
    RegisterType        VARCHAR(20) NOT NULL DEFAULT 'STOCK',
    Category            VARCHAR(50) NOT NULL DEFAULT 'GOLD',
    SortOrder           INT NOT NULL DEFAULT 0,
    AllowNegativeStock  TINYINT NOT NULL DEFAULT 0,
    IsSystemRegister    TINYINT NOT NULL DEFAULT 0,
    IsActive            TINYINT NOT NULL DEFAULT 1,
    Dmode               VARCHAR(10) NOT NULL DEFAULT 'NO',
    Remarks             VARCHAR(500) NOT NULL DEFAULT '',
    PRIMARY KEY (RegisterID),
    UNIQUE KEY uq_RegisterMaster_Code (RegisterCode),
    UNIQUE KEY uq_RegisterMaster_Name (RegisterName)
);

-- The GST API (e-invoice / GSTIN lookup) account: one row.
CREATE TABLE IF NOT EXISTS tbl_Gst_Api_Settings (
    SettingId           INT NOT NULL AUTO_INCREMENT,
    BranchId            INT NOT NULL DEFAULT 1,
    ClientId            VARCHAR(200) NOT NULL DEFAULT '',
    ClientSecret        VARCHAR(500) NOT NULL DEFAULT '',
    Gstin               VARCHAR(20) NOT NULL DEFAULT '',
    Username            VARCHAR(200) NOT NULL DEFAULT '',
    Password            VARCHAR(500) NOT NULL DEFAULT '',
    AuthKey             VARCHAR(1000) NOT NULL DEFAULT '',
    IsSandbox           TINYINT NOT NULL DEFAULT 1,
    EnableLiveLookup    TINYINT NOT NULL DEFAULT 1,
    ApiBaseUrl          VARCHAR(200) NOT NULL DEFAULT 'https://api.mastersindia.co',
    PRIMARY KEY (SettingId)
);

-- The print template chosen for a document type (CompanyId 0 = any company).
CREATE TABLE IF NOT EXISTS tbl_Invoice_Styles (
    StyleId         INT NOT NULL AUTO_INCREMENT,
    CompanyId       INT NOT NULL DEFAULT 0,
    DocumentType    VARCHAR(50) NOT NULL,
    TemplateCode    VARCHAR(100) NOT NULL,
    IsActive        TINYINT NOT NULL DEFAULT 1,
    PRIMARY KEY (StyleId),
    UNIQUE KEY uq_InvoiceStyles (CompanyId, DocumentType)
);

CREATE TABLE IF NOT EXISTS tbl_System_Settings (
    SettingKey      VARCHAR(100) NOT NULL,
    SettingValue    TEXT NULL,
    Description     VARCHAR(500) NOT NULL DEFAULT '',
    PRIMARY KEY (SettingKey)
);

-- Account groups. Gid is a code such as E5110; Category is ASSET / LIABILITY / INCOME / EXPENSE and
-- Nature DEBIT / CREDIT; ParentId is '' for a root group.
CREATE TABLE IF NOT EXISTS tbl_Acc_Groups (
    Gid             VARCHAR(20) NOT NULL,
    Gname           VARCHAR(100) NOT NULL,
    ParentId        VARCHAR(20) NOT NULL DEFAULT '',
    Category        VARCHAR(20) NOT NULL DEFAULT 'ASSET',
    Nature          VARCHAR(10) NOT NULL DEFAULT 'DEBIT',
    AffectProfit    TINYINT NOT NULL DEFAULT 0,
    AllowSubGroups  TINYINT NOT NULL DEFAULT 1,
    IsSystemGroup   TINYINT NOT NULL DEFAULT 0,
    Description     VARCHAR(500) NOT NULL DEFAULT '',
    SortOrder       INT NOT NULL DEFAULT 0,
    IsActive        TINYINT NOT NULL DEFAULT 1,
    PRIMARY KEY (Gid),
    UNIQUE KEY uq_AccGroups_Name (Gname)
);

-- Every ledger: suppliers, customers, karigars, branches, cash / bank and the account heads.
-- LedgerType is SUPPLIER, CUSTOMER, KARIGAR, INTERNAL, BRANCH, CASH, BANK, PERSONAL or GENERAL;
-- BranchId is the party's own branch where it has one. IsLocked marks protected system heads.
CREATE TABLE IF NOT EXISTS tbl_Acc_Ledgers (
    AcCode              VARCHAR(30) NOT NULL,
    AcName              VARCHAR(200) NOT NULL,
    Gid                 VARCHAR(20) NOT NULL DEFAULT '',
    TradeName           VARCHAR(200) NOT NULL DEFAULT '',
    LegalName           VARCHAR(200) NOT NULL DEFAULT '',
    RegistrationStatus  VARCHAR(50) NOT NULL DEFAULT '',
    TaxpayerType        VARCHAR(50) NOT NULL DEFAULT '',
    Constitution        VARCHAR(100) NOT NULL DEFAULT '',
    OpeningDr           DECIMAL(16,2) NOT NULL DEFAULT 0,
    OpeningCr           DECIMAL(16,2) NOT NULL DEFAULT 0,
    CreditDays          INT NOT NULL DEFAULT 0,
    CreditPeriod        INT NOT NULL DEFAULT 0,
    CreditLimit         DECIMAL(16,2) NOT NULL DEFAULT 0,
    Mobile              VARCHAR(20) NOT NULL DEFAULT '',
    Phone               VARCHAR(50) NOT NULL DEFAULT '',
    Email               VARCHAR(100) NOT NULL DEFAULT '',
    GSTIN               VARCHAR(20) NOT NULL DEFAULT '',
    PAN                 VARCHAR(15) NOT NULL DEFAULT '',
    Address1            VARCHAR(200) NOT NULL DEFAULT '',
    Address2            VARCHAR(200) NOT NULL DEFAULT '',
    Address3            VARCHAR(200) NOT NULL DEFAULT '',
    Post                VARCHAR(100) NOT NULL DEFAULT '',
    Pin                 VARCHAR(10) NOT NULL DEFAULT '',
    District            VARCHAR(100) NOT NULL DEFAULT '',
    State               VARCHAR(100) NOT NULL DEFAULT '',
    StateCode           VARCHAR(5) NOT NULL DEFAULT '',
    LedgerType          VARCHAR(20) NOT NULL DEFAULT 'GENERAL',
    BranchId            INT NULL,
    IsActive            TINYINT NOT NULL DEFAULT 1,
    IsLocked            TINYINT NOT NULL DEFAULT 0,
    TdsThreshold        DECIMAL(16,2) NOT NULL DEFAULT 5000000.00,
    TdsPercent          DECIMAL(6,3) NOT NULL DEFAULT 0.100,
    PassbookImage       LONGTEXT NULL,
    IdProofImage        LONGTEXT NULL,
    PRIMARY KEY (AcCode),
    KEY ix_AccLedgers_Gid (Gid),
    KEY ix_AccLedgers_Type (LedgerType),
    KEY ix_AccLedgers_Gstin (GSTIN)
);

-- ---------------------------------------------------------------------------------------------
-- Seed: what a first start needs.
-- ---------------------------------------------------------------------------------------------

-- The program takes metal ids 1, 2 and 3 to be gold, silver and platinum (purity filters, the
-- platinum add-weight switch). Seeded only into an empty table.
INSERT INTO tbl_Metals (MetalId, MetalName, BaseRate)
SELECT s.MetalId, s.MetalName, 0
FROM (SELECT 1 AS MetalId, 'GOLD' AS MetalName UNION ALL SELECT 2, 'SILVER' UNION ALL SELECT 3, 'PLATINUM') s
WHERE NOT EXISTS (SELECT 1 FROM tbl_Metals);

-- Issue types: the entry screens fall back to OUTWARD = 1.
INSERT IGNORE INTO tbl_Issue_Types (IssueTypeId, IssueTypeName) VALUES (1, 'OUTWARD'), (2, 'INWARD');

-- Workflow rules offered on the Issue Types screen (codes and natures the issue / receipt screens
-- test for; the entry screens treat TransactionNature SALE as a sale).
INSERT IGNORE INTO tbl_Workflow_Rules
    (RuleCode, DisplayName, Description, DefaultIssueLabel, DefaultReceiptLabel, IssueTypeId, TransactionNature,
     DefaultFromCategory, DefaultToCategory, IsReceiptApplicable, SortOrder)
VALUES
    ('SAME_STOCK_RETURN', 'Same Stock Return', 'Goods go out and the same pieces come back (approval, display, hallmarking, repair).',
     'FOR APPROVAL', 'FROM APPROVAL', 1, 'SAME_STOCK_RETURN', '[ALL CATEGORIES]', '[SAME CATEGORY]', 1, 1),
    ('INTERNAL_PROCESS', 'Job Work', 'Metal goes to a karigar and finished jewellery comes back.',
     'FOR JOB WORK', 'FROM JOB WORK', 1, 'JOB_WORK_ISSUE', '[ALL CATEGORIES]', '[ALL CATEGORIES]', 1, 2),
    ('MELTING', 'Melting', 'Old or scrap metal goes for melting and comes back as melted metal.',
     'FOR MELTING', 'FROM MELTING', 1, 'MELTING', '[ALL CATEGORIES]', '[ALL CATEGORIES]', 1, 3),
    ('REFINING', 'Refining', 'Metal goes to a refiner and comes back as standard (refined) metal.',
     'FOR REFINING', 'FROM REFINING', 1, 'REFINING', '[ALL CATEGORIES]', '[ALL CATEGORIES]', 1, 4),
    ('CASH_SETTLEMENT', 'Sale / Cash Settlement', 'Goods go out and are settled in money (a sale); nothing comes back.',
     'FOR SALE', 'NOT APPLICABLE', 1, 'SALE', '[ALL CATEGORIES]', '[NOT APPLICABLE]', 0, 5);

-- Default account groups (system groups). The codes E5110, I4110 and L2120 are the groups the
-- Categories screen files its purchase, sales and GST heads under.
INSERT IGNORE INTO tbl_Acc_Groups
    (Gid, Gname, ParentId, Category, Nature, AffectProfit, AllowSubGroups, IsSystemGroup, Description, SortOrder, IsActive)
VALUES
    ('A1100', 'CURRENT ASSETS',        '',      'ASSET',     'DEBIT',  0, 1, 1, '', 10, 1),
    ('A1110', 'CASH-IN-HAND',          'A1100', 'ASSET',     'DEBIT',  0, 1, 1, '', 11, 1),
    ('A1120', 'BANK ACCOUNTS',         'A1100', 'ASSET',     'DEBIT',  0, 1, 1, '', 12, 1),
    ('A1130', 'SUNDRY DEBTORS',        'A1100', 'ASSET',     'DEBIT',  0, 1, 1, 'Customers', 13, 1),
    ('A1140', 'STOCK-IN-HAND',         'A1100', 'ASSET',     'DEBIT',  0, 1, 1, '', 14, 1),
    ('A1150', 'LOANS & ADVANCES (ASSET)', 'A1100', 'ASSET',  'DEBIT',  0, 1, 1, '', 15, 1),
    ('A1160', 'DEPOSITS (ASSET)',      'A1100', 'ASSET',     'DEBIT',  0, 1, 1, '', 16, 1),
    ('A1200', 'FIXED ASSETS',          '',      'ASSET',     'DEBIT',  0, 1, 1, '', 20, 1),
    ('A1300', 'INVESTMENTS',           '',      'ASSET',     'DEBIT',  0, 1, 1, '', 30, 1),
    ('L2100', 'CURRENT LIABILITIES',   '',      'LIABILITY', 'CREDIT', 0, 1, 1, '', 40, 1),
    ('L2110', 'SUNDRY CREDITORS',      'L2100', 'LIABILITY', 'CREDIT', 0, 1, 1, 'Suppliers and karigars', 41, 1),
    ('L2120', 'DUTIES & TAXES',        'L2100', 'LIABILITY', 'CREDIT', 0, 1, 1, 'GST input and output heads', 42, 1),
    ('L2130', 'PROVISIONS',            'L2100', 'LIABILITY', 'CREDIT', 0, 1, 1, '', 43, 1),
    ('L2200', 'LOANS (LIABILITY)',     '',      'LIABILITY', 'CREDIT', 0, 1, 1, '', 50, 1),
    ('L2300', 'CAPITAL ACCOUNT',       '',      'LIABILITY', 'CREDIT', 0, 1, 1, '', 60, 1),
    ('L2400', 'RESERVES & SURPLUS',    '',      'LIABILITY', 'CREDIT', 0, 1, 1, '', 70, 1),
    ('L2500', 'BRANCH / DIVISIONS',    '',      'LIABILITY', 'CREDIT', 0, 1, 1, '', 80, 1),
    ('L2600', 'SUSPENSE ACCOUNT',      '',      'LIABILITY', 'CREDIT', 0, 1, 1, '', 90, 1),
    ('I4100', 'DIRECT INCOMES',        '',      'INCOME',    'CREDIT', 1, 1, 1, '', 100, 1),
    ('I4110', 'SALES ACCOUNTS',        'I4100', 'INCOME',    'CREDIT', 1, 1, 1, 'Sales heads', 101, 1),
    ('I4200', 'INDIRECT INCOMES',      '',      'INCOME',    'CREDIT', 1, 1, 1, '', 110, 1),
    ('E5100', 'DIRECT EXPENSES',       '',      'EXPENSE',   'DEBIT',  1, 1, 1, '', 120, 1),
    ('E5110', 'PURCHASE ACCOUNTS',     'E5100', 'EXPENSE',   'DEBIT',  1, 1, 1, 'Purchase heads', 121, 1),
    ('E5200', 'INDIRECT EXPENSES',     '',      'EXPENSE',   'DEBIT',  1, 1, 1, '', 130, 1);

-- The cash ledger the voucher screen falls back to (C1001).
INSERT IGNORE INTO tbl_Acc_Ledgers (AcCode, AcName, Gid, LedgerType, IsLocked)
VALUES ('C1001', 'CASH', 'A1110', 'CASH', 1);

-- Purchase tables of a company database: purchase bills (supplier purchases, old-gold purchases from
-- customers and imported invoices share one header / line table, told apart by DocType and Source),
-- their services and documents; the tags (barcodes) made from a purchase lot, first in the temp
-- table of the barcoding screen and, once the lot is finalised, in the barcode stock table the sales
-- and issue screens read; rate fixing of unfixed purchases; the daily board rates and the
-- association board-rate fetches and approvals; the invoice-import log, its extracted fields and the
-- corrections learned per supplier.
-- Column names are those the program sends and reads. Supplier columns hold the ledger AcCode
-- (tbl_Acc_Ledgers). Flags are plain TINYINT.
-- Loaded by database/install.sh; safe to run again.

-- One purchase bill. DocType is PURCHASE (a supplier's bill, from the purchase screen or the invoice
-- import; Source tells which) or OLD_PURCHASE (old gold bought from a customer: a bill of supply whose
-- customer is written on the bill, SupplierId ''). BillMode is FIXED or UNFIXED; an unfixed bill is
-- booked at BillRate for BillPurity metal and fixed later (FixedQty, IsRateFixed, tbl_Rate_Fixing).
-- IsFinalised is set when its lot has been barcoded and moved to the barcode stock.
CREATE TABLE IF NOT EXISTS tbl_Purchase_Master (
    PurchaseId      BIGINT NOT NULL AUTO_INCREMENT,
    DocType         VARCHAR(20) NOT NULL DEFAULT 'PURCHASE',
    Source          VARCHAR(20) NOT NULL DEFAULT 'ENTRY',
    BranchId        INT NOT NULL DEFAULT 1,
    SupplierId      VARCHAR(30) NOT NULL DEFAULT '',
    BillInvoiceNo   VARCHAR(60) NOT NULL,
    BillDate        DATE NOT NULL,
    ReceiptType     VARCHAR(50) NOT NULL DEFAULT '',
    BillMode        VARCHAR(20) NOT NULL DEFAULT 'FIXED',
    BillRate        DECIMAL(14,2) NOT NULL DEFAULT 0,
    BillPurity      VARCHAR(20) NOT NULL DEFAULT '',
    BillCategory    VARCHAR(100) NOT NULL DEFAULT '',
    PaymentMode     VARCHAR(20) NOT NULL DEFAULT '',
    TaxableValue    DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotCgst         DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotSgst         DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotIgst         DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotalValue      DECIMAL(16,2) NOT NULL DEFAULT 0,
    TdsPercent      DECIMAL(6,3) NOT NULL DEFAULT 0,
    TdsAmount       DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotalAmount     DECIMAL(16,2) NOT NULL DEFAULT 0,
    RoundOff        DECIMAL(10,2) NOT NULL DEFAULT 0,
    NetAmount       DECIMAL(16,2) NOT NULL DEFAULT 0,
    Remarks         VARCHAR(500) NOT NULL DEFAULT '',
    CustomerName    VARCHAR(200) NOT NULL DEFAULT '',
    Mobile          VARCHAR(20) NOT NULL DEFAULT '',
    Address1        VARCHAR(200) NOT NULL DEFAULT '',
    Address2        VARCHAR(200) NOT NULL DEFAULT '',
    Pin             VARCHAR(10) NOT NULL DEFAULT '',
    Post            VARCHAR(100) NOT NULL DEFAULT '',
    District        VARCHAR(100) NOT NULL DEFAULT '',
    State           VARCHAR(100) NOT NULL DEFAULT '',
    IsFinalised     TINYINT NOT NULL DEFAULT 0,
    FinalisedAt     DATETIME NULL,
    FixedQty        DECIMAL(14,3) NOT NULL DEFAULT 0,
    IsRateFixed     TINYINT NOT NULL DEFAULT 0,
    CreatedAt       DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    UpdatedAt       DATETIME NULL,
    PRIMARY KEY (PurchaseId),
    KEY ix_Purchase_Bill (SupplierId, BillInvoiceNo),
    KEY ix_Purchase_DocBill (DocType, BillInvoiceNo),
    KEY ix_Purchase_Date (BillDate)
);

-- The lines of a purchase bill. An old-gold line's item name is Description and its amount
-- RowAmount (read back as ItemName and Amount); Dipwt, XrfValue and TaxOldType are old-gold only.
CREATE TABLE IF NOT EXISTS tbl_Purchase_Details (
    PurchaseId      BIGINT NOT NULL,
    SlNo            INT NOT NULL,
    Description     VARCHAR(200) NOT NULL DEFAULT '',
    Unit            INT NOT NULL DEFAULT 1,
    Grwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Stwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Dwt             DECIMAL(14,3) NOT NULL DEFAULT 0,
    Adwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Dipwt           DECIMAL(14,3) NOT NULL DEFAULT 0,
    Ntwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Rate            DECIMAL(14,2) NOT NULL DEFAULT 0,
    Purity          VARCHAR(20) NOT NULL DEFAULT '',
    Touch           DECIMAL(10,3) NOT NULL DEFAULT 0,
    XrfValue        DECIMAL(10,3) NOT NULL DEFAULT 0,
    Pure            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Schg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    Dchg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    Achg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    Mchg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    MtlCost         DECIMAL(16,2) NOT NULL DEFAULT 0,
    RowAmount       DECIMAL(16,2) NOT NULL DEFAULT 0,
    CGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    SGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    IGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    CGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    SGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    IGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    HSN             VARCHAR(20) NOT NULL DEFAULT '',
    TaxOldType      VARCHAR(50) NOT NULL DEFAULT '',
    PRIMARY KEY (PurchaseId, SlNo)
);

-- The extra services billed on a purchase (hallmarking, polishing, ...).
CREATE TABLE IF NOT EXISTS tbl_Purchase_Services (
    PurchaseId      BIGINT NOT NULL,
    SlNo            INT NOT NULL,
    ServiceName     VARCHAR(100) NOT NULL,
    HSN             VARCHAR(20) NOT NULL DEFAULT '',
    ServiceBillNo   VARCHAR(60) NOT NULL DEFAULT '',
    ServiceValue    DECIMAL(16,2) NOT NULL DEFAULT 0,
    CGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    SGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    IGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    CGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    SGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    IGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotalAmount     DECIMAL(16,2) NOT NULL DEFAULT 0,
    Rdof            DECIMAL(10,2) NOT NULL DEFAULT 0,
    NetAmount       DECIMAL(16,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (PurchaseId, SlNo)
);

-- Scanned bills and other documents attached to a purchase (file content as base64).
CREATE TABLE IF NOT EXISTS tbl_Purchase_Documents (
    DocId           BIGINT NOT NULL AUTO_INCREMENT,
    DocType         VARCHAR(20) NOT NULL DEFAULT 'PURCHASE',
    PurchaseId      BIGINT NOT NULL DEFAULT 0,
    BillInvoiceNo   VARCHAR(60) NOT NULL DEFAULT '',
    BillDate        DATE NULL,
    TrDate          DATE NULL,
    DocName         VARCHAR(260) NOT NULL DEFAULT '',
    MimeType        VARCHAR(100) NOT NULL DEFAULT '',
    FileBase64      LONGTEXT NULL,
    FileSize        BIGINT NOT NULL DEFAULT 0,
    Remarks         VARCHAR(500) NOT NULL DEFAULT '',
    CreatedBy       VARCHAR(100) NOT NULL DEFAULT '',
    CreatedAt       DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (DocId),
    KEY ix_PurchaseDocs_Purchase (DocType, PurchaseId),
    KEY ix_PurchaseDocs_Bill (DocType, BillInvoiceNo)
);

-- Tags being made on the barcoding screen for a purchase lot (branch and terminal of the PC that
-- made them). FINALISE_PURCHASE moves a lot's tags to tbl_Barcode_Stock.
CREATE TABLE IF NOT EXISTS tbl_Temp_Barcodes (
    TempId              BIGINT NOT NULL AUTO_INCREMENT,
    BranchId            INT NOT NULL DEFAULT 1,
    TerNo               INT NOT NULL DEFAULT 1,
    Barcode             VARCHAR(30) NOT NULL,
    Huid                VARCHAR(50) NOT NULL DEFAULT '',
    Supplier            VARCHAR(200) NOT NULL DEFAULT '',
    Metal               VARCHAR(50) NOT NULL DEFAULT '',
    Item                VARCHAR(100) NOT NULL DEFAULT '',
    Make                VARCHAR(100) NOT NULL DEFAULT '',
    Grwt                DECIMAL(14,3) NOT NULL DEFAULT 0,
    Stwt                DECIMAL(14,3) NOT NULL DEFAULT 0,
    Dno                 DECIMAL(10,2) NOT NULL DEFAULT 0,
    Dwt                 DECIMAL(14,3) NOT NULL DEFAULT 0,
    Adwt                DECIMAL(14,3) NOT NULL DEFAULT 0,
    Ntwt                DECIMAL(14,3) NOT NULL DEFAULT 0,
    Tagwt               DECIMAL(10,3) NOT NULL DEFAULT 0,
    Purity              DECIMAL(8,3) NOT NULL DEFAULT 0,
    McPer               DECIMAL(10,3) NOT NULL DEFAULT 0,
    LessPer             DECIMAL(10,3) NOT NULL DEFAULT 0,
    UnitPrice           DECIMAL(14,2) NOT NULL DEFAULT 0,
    GramRs              DECIMAL(14,2) NOT NULL DEFAULT 0,
    S_Schg              DECIMAL(14,2) NOT NULL DEFAULT 0,
    S_Dchg              DECIMAL(14,2) NOT NULL DEFAULT 0,
    S_Mchg              DECIMAL(14,2) NOT NULL DEFAULT 0,
    P_Rate              DECIMAL(14,2) NOT NULL DEFAULT 0,
    P_Schg              DECIMAL(14,2) NOT NULL DEFAULT 0,
    P_Dchg              DECIMAL(14,2) NOT NULL DEFAULT 0,
    P_Mchg              DECIMAL(14,2) NOT NULL DEFAULT 0,
    DesignId            INT NULL,
    PurchaseDetailSlNo  INT NOT NULL DEFAULT 0,
    PurchaseId          BIGINT NOT NULL,
    CreatedAt           DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (TempId),
    UNIQUE KEY uq_TempBarcodes_Barcode (Barcode),
    KEY ix_TempBarcodes_Purchase (PurchaseId)
);

CREATE TABLE IF NOT EXISTS tbl_Temp_Barcode_Stones (
    Barcode     VARCHAR(30) NOT NULL,
    SlNo        INT NOT NULL,
    StoneName   VARCHAR(100) NOT NULL DEFAULT '',
    Nos         INT NOT NULL DEFAULT 0,
    Cts         DECIMAL(10,3) NOT NULL DEFAULT 0,
    PChg        DECIMAL(14,2) NOT NULL DEFAULT 0,
    SChg        DECIMAL(14,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (Barcode, SlNo)
);

-- The barcode stock: one row per finalised tag, what the sales, retail, issue and register
-- transfer screens look a barcode up in. P_* are the purchase rate and charges of the piece, S_*
-- the selling charges, McPer / LessPer / GramRs / UnitPrice the selling rules taken from the set
-- item. Category is the purchase's bill category. Status is IN_STOCK until the piece leaves
-- (SOLD, ISSUED, ...: written by the screens that move it), StatusRef names that document.
-- BranchId is the branch holding the piece.
CREATE TABLE IF NOT EXISTS tbl_Barcode_Stock (
    BarcodeId           BIGINT NOT NULL AUTO_INCREMENT,
    Barcode             VARCHAR(30) NOT NULL,
    BranchId            INT NOT NULL DEFAULT 1,
    TerNo               INT NOT NULL DEFAULT 1,
    PurchaseId          BIGINT NOT NULL DEFAULT 0,
    PurchaseDetailSlNo  INT NOT NULL DEFAULT 0,
    Category            VARCHAR(100) NOT NULL DEFAULT '',
    Huid                VARCHAR(50) NOT NULL DEFAULT '',
    Supplier            VARCHAR(200) NOT NULL DEFAULT '',
    Metal               VARCHAR(50) NOT NULL DEFAULT '',
    Item                VARCHAR(100) NOT NULL DEFAULT '',
    Make                VARCHAR(100) NOT NULL DEFAULT '',
    Grwt                DECIMAL(14,3) NOT NULL DEFAULT 0,
    Stwt                DECIMAL(14,3) NOT NULL DEFAULT 0,
    Dno                 DECIMAL(10,2) NOT NULL DEFAULT 0,
    Dwt                 DECIMAL(14,3) NOT NULL DEFAULT 0,
    Adwt                DECIMAL(14,3) NOT NULL DEFAULT 0,
    Ntwt                DECIMAL(14,3) NOT NULL DEFAULT 0,
    Tagwt               DECIMAL(10,3) NOT NULL DEFAULT 0,
    Purity              DECIMAL(8,3) NOT NULL DEFAULT 0,
    McPer               DECIMAL(10,3) NOT NULL DEFAULT 0,
    LessPer             DECIMAL(10,3) NOT NULL DEFAULT 0,
    UnitPrice           DECIMAL(14,2) NOT NULL DEFAULT 0,
    GramRs              DECIMAL(14,2) NOT NULL DEFAULT 0,
    S_Schg              DECIMAL(14,2) NOT NULL DEFAULT 0,
    S_Dchg              DECIMAL(14,2) NOT NULL DEFAULT 0,
    S_Mchg              DECIMAL(14,2) NOT NULL DEFAULT 0,
    P_Rate              DECIMAL(14,2) NOT NULL DEFAULT 0,
    P_Schg              DECIMAL(14,2) NOT NULL DEFAULT 0,
    P_Dchg              DECIMAL(14,2) NOT NULL DEFAULT 0,
    P_Mchg              DECIMAL(14,2) NOT NULL DEFAULT 0,
    DesignId            INT NULL,
    Status              VARCHAR(20) NOT NULL DEFAULT 'IN_STOCK',
    StatusRef           VARCHAR(60) NOT NULL DEFAULT '',
    CreatedAt           DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (BarcodeId),
    UNIQUE KEY uq_BarcodeStock_Barcode (Barcode),
    KEY ix_BarcodeStock_Purchase (PurchaseId),
    KEY ix_BarcodeStock_Status (Status, BranchId)
);

-- The stones of a stock barcode. StoneType is the stone master's type (D diamond, S stone, ...).
CREATE TABLE IF NOT EXISTS tbl_Barcode_Stock_Stones (
    Barcode     VARCHAR(30) NOT NULL,
    SlNo        INT NOT NULL,
    StoneName   VARCHAR(100) NOT NULL DEFAULT '',
    StoneType   VARCHAR(5) NOT NULL DEFAULT '',
    Nos         INT NOT NULL DEFAULT 0,
    Cts         DECIMAL(10,3) NOT NULL DEFAULT 0,
    PChg        DECIMAL(14,2) NOT NULL DEFAULT 0,
    SChg        DECIMAL(14,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (Barcode, SlNo)
);

-- Rate fixing of unfixed purchases: FixedQty grams of the bill's purity fixed at FinalRate against
-- the provisional BillRate; DiffType INCREASE / DECREASE, RateDiffAmount never negative.
-- (sp_Ratefixing ENSURE_SCHEMA creates this table too.)
CREATE TABLE IF NOT EXISTS tbl_Rate_Fixing (
    FixingId            BIGINT NOT NULL AUTO_INCREMENT,
    BranchId            INT NOT NULL DEFAULT 1,
    FixingDocNo         VARCHAR(30) NOT NULL,
    FixingDate          DATE NOT NULL,
    PurchaseId          BIGINT NOT NULL,
    SupplierAcCode      VARCHAR(30) NOT NULL DEFAULT '',
    SupplierName        VARCHAR(200) NOT NULL DEFAULT '',
    FixedQty            DECIMAL(14,3) NOT NULL DEFAULT 0,
    ProvisionalRate     DECIMAL(14,2) NOT NULL DEFAULT 0,
    FinalRate           DECIMAL(14,2) NOT NULL DEFAULT 0,
    ProvisionalValue    DECIMAL(16,2) NOT NULL DEFAULT 0,
    FinalValue          DECIMAL(16,2) NOT NULL DEFAULT 0,
    RateDiffAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    DiffType            VARCHAR(10) NOT NULL DEFAULT 'INCREASE',
    SupplierRef         VARCHAR(100) NOT NULL DEFAULT '',
    Remarks             VARCHAR(500) NOT NULL DEFAULT '',
    CreatedAt           DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (FixingId),
    UNIQUE KEY uq_RateFixing_DocNo (FixingDocNo),
    KEY ix_RateFixing_Purchase (PurchaseId)
);

-- The board rates saved each day from the Daily Rate screen (the current rates themselves live in
-- tbl_Metals.BaseRate and tbl_Purities.Rate). ItemType is METAL, PURITY, DERIVED_999 or
-- DERIVED_9999 as the screen sends it.
CREATE TABLE IF NOT EXISTS DailyRates (
    RateId      BIGINT NOT NULL AUTO_INCREMENT,
    RateDate    DATE NOT NULL,
    ItemType    VARCHAR(20) NOT NULL,
    MetalId     INT NOT NULL DEFAULT 0,
    PurityId    INT NOT NULL DEFAULT 0,
    Rate        DECIMAL(14,2) NOT NULL DEFAULT 0,
    SavedAt     DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (RateId),
    UNIQUE KEY uq_DailyRates (RateDate, ItemType, MetalId, PurityId)
);

-- Each fetch of the association's published board rates, successful or not, and its rates.
-- PublishedDate is the feed's text (dd/MM/yyyy), PublishedDateTime the same as a date.
CREATE TABLE IF NOT EXISTS tbl_Board_Rate_Fetches (
    FetchId             BIGINT NOT NULL AUTO_INCREMENT,
    FetchedAt           DATETIME NOT NULL,
    IsSuccess           TINYINT NOT NULL DEFAULT 0,
    ErrorMessage        VARCHAR(1000) NOT NULL DEFAULT '',
    PublishedDate       VARCHAR(20) NOT NULL DEFAULT '',
    PublishedDateTime   DATETIME NULL,
    PRIMARY KEY (FetchId),
    KEY ix_BoardRateFetches_Success (IsSuccess, FetchedAt)
);

CREATE TABLE IF NOT EXISTS tbl_Board_Rate_Fetch_Rates (
    FetchId     BIGINT NOT NULL,
    SlNo        INT NOT NULL,
    MetalType   VARCHAR(20) NOT NULL,
    Purity      VARCHAR(20) NOT NULL DEFAULT '',
    RatePerGram DECIMAL(14,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (FetchId, SlNo)
);

-- A confirmed set of published rates, beside the ERP rates they replaced.
CREATE TABLE IF NOT EXISTS tbl_Board_Rate_Approvals (
    ApprovalId  BIGINT NOT NULL AUTO_INCREMENT,
    ApprovedAt  DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    ApprovedBy  VARCHAR(100) NOT NULL DEFAULT '',
    BranchId    INT NOT NULL DEFAULT 1,
    CompanyCode VARCHAR(50) NOT NULL DEFAULT '',
    Remarks     VARCHAR(500) NOT NULL DEFAULT '',
    PRIMARY KEY (ApprovalId)
);

CREATE TABLE IF NOT EXISTS tbl_Board_Rate_Approval_Rates (
    ApprovalId      BIGINT NOT NULL,
    SlNo            INT NOT NULL,
    MetalType       VARCHAR(20) NOT NULL,
    Purity          VARCHAR(20) NOT NULL DEFAULT '',
    DisplayName     VARCHAR(100) NOT NULL DEFAULT '',
    PublishedRate   DECIMAL(14,2) NOT NULL DEFAULT 0,
    CurrentErpRate  DECIMAL(14,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (ApprovalId, SlNo)
);

-- Invoice import: one log row per imported file (the timings of its OCR, AI and validation steps),
-- the fields extracted from it, and the corrections users made, kept per supplier to be applied to
-- that supplier's next invoices.
CREATE TABLE IF NOT EXISTS ai_import_log (
    LogId           BIGINT NOT NULL AUTO_INCREMENT,
    FileName        VARCHAR(260) NOT NULL DEFAULT '',
    SupplierName    VARCHAR(200) NOT NULL DEFAULT '',
    InvoiceNo       VARCHAR(100) NOT NULL DEFAULT '',
    ImportStatus    VARCHAR(20) NOT NULL DEFAULT '',
    OcrMs           INT NOT NULL DEFAULT 0,
    AiMs            INT NOT NULL DEFAULT 0,
    ValMs           INT NOT NULL DEFAULT 0,
    TotalMs         INT NOT NULL DEFAULT 0,
    ErrorMsg        TEXT NULL,
    CreatedAt       DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (LogId)
);

CREATE TABLE IF NOT EXISTS wb_ai_extracted_fields (
    FieldId         BIGINT NOT NULL AUTO_INCREMENT,
    LogId           BIGINT NOT NULL,
    FieldName       VARCHAR(100) NOT NULL,
    ExtractedValue  TEXT NULL,
    CorrectedValue  TEXT NULL,
    Confidence      DOUBLE NOT NULL DEFAULT 0,
    SourceText      TEXT NULL,
    PageNumber      INT NOT NULL DEFAULT 1,
    WarningMessage  TEXT NULL,
    UpdatedAt       DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (FieldId),
    UNIQUE KEY uq_AiExtractedFields (LogId, FieldName)
);

-- FieldName is a header field (InvoiceNo, SupplierGSTIN) or a line key such as
-- "MetalType_<description>"; one correction per supplier, field and wrong value.
CREATE TABLE IF NOT EXISTS ai_invoice_corrections (
    CorrectionId    BIGINT NOT NULL AUTO_INCREMENT,
    SupplierId      VARCHAR(30) NOT NULL,
    FieldName       VARCHAR(250) NOT NULL,
    WrongValue      VARCHAR(400) NOT NULL DEFAULT '',
    CorrectValue    VARCHAR(500) NOT NULL DEFAULT '',
    SourceText      TEXT NULL,
    TimesSeen       INT NOT NULL DEFAULT 1,
    UpdatedAt       DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (CorrectionId),
    UNIQUE KEY uq_AiCorrections (SupplierId, FieldName, WrongValue)
);

-- The address of the association board-rate feed (sp_KeralaBoardRate GET_SETTINGS); empty until set.
INSERT IGNORE INTO tbl_System_Settings (SettingKey, SettingValue, Description)
VALUES ('BOARD_RATE_FEED_URL', '', 'Address of the association board-rate feed (JSON) the Daily Rate screen watches');

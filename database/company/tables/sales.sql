-- Sales tables of a company database: document number counters, wholesale sales (invoices, from
-- the Sales and the Issue entry screens) with their item lines and service charges, and the retail
-- point-of-sale trials (master, sales lines "TempTran", old-gold purchase, sales return and
-- advance/order lines).
-- Amounts, taxes, making charges, stone values and round-off are computed by the program and stored
-- as it sends them. Flags are plain TINYINT, as in masters.sql.
-- The sales procedures also use two tables declared by other modules: the barcode stock
-- tbl_Barcode_Stock / tbl_Barcode_Stock_Stones (purchase.sql: purchase barcoding writes the tags;
-- a sale sets a tag's Status to SOLD and back to IN_STOCK) and tbl_Stock_Movements
-- (issue.sql: the stock register and live stock add it up; every sales document posts its lines
-- there). Both are touched only in sp_Sales_PostStock and fn_Sales_BarcodeInStock.
-- Loaded by database/install.sh; safe to run again.

-- Counters behind sp_GetNextSequenceNumber: one row per document type, branch code, financial year
-- ("25-26") and prefix. LastNo is the last number handed out.
CREATE TABLE IF NOT EXISTS tbl_Doc_Sequences (
    DocType     VARCHAR(50) NOT NULL,
    BranchCode  VARCHAR(20) NOT NULL DEFAULT '',
    FinYear     VARCHAR(10) NOT NULL DEFAULT '',
    Prefix      VARCHAR(20) NOT NULL DEFAULT '',
    LastNo      INT NOT NULL DEFAULT 0,
    UpdatedAt   DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,
    PRIMARY KEY (DocType, BranchCode, FinYear, Prefix)
);

-- Wholesale sales invoices (Sales or Issue entry with a purpose of nature SALE; the consignment
-- issues of both screens live in issue.sql's tbl_Issue_Header / tbl_Issue_Details). CustomerId is
-- the party's AcCode in tbl_Acc_Ledgers. TotalValue is taxable value + GST, NetAmount the rounded amount
-- payable (TaxableValue + CGST + SGST + IGST + RoundOff). EDocStatus .. QrCode are the bill's e-invoice
-- (sp_Einvoice): PENDING / GENERATED / FAILED / CANCELLED, the IRN, its acknowledgement, the e-way bill
-- and the signed QR code, as the portal or the e-invoice API gave them (dates as text).
CREATE TABLE IF NOT EXISTS tbl_Sales (
    SalesId             BIGINT NOT NULL AUTO_INCREMENT,
    BillInvoiceNo       VARCHAR(60) NOT NULL,
    BillDate            DATE NOT NULL,
    BillCategory        VARCHAR(100) NOT NULL DEFAULT '',
    CustomerId          VARCHAR(30) NOT NULL DEFAULT '',
    BillingAddress      VARCHAR(500) NOT NULL DEFAULT '',
    BillingGSTIN        VARCHAR(20) NOT NULL DEFAULT '',
    ShippingName        VARCHAR(200) NOT NULL DEFAULT '',
    ShippingAddress     VARCHAR(500) NOT NULL DEFAULT '',
    ShippingGSTIN       VARCHAR(20) NOT NULL DEFAULT '',
    Purpose             VARCHAR(100) NOT NULL DEFAULT '',
    TransportMode       VARCHAR(50) NOT NULL DEFAULT '',
    TransporterName     VARCHAR(200) NOT NULL DEFAULT '',
    TransporterGSTIN    VARCHAR(20) NOT NULL DEFAULT '',
    TransporterID       VARCHAR(50) NOT NULL DEFAULT '',
    VehicleNumber       VARCHAR(30) NOT NULL DEFAULT '',
    VehicleType         VARCHAR(30) NOT NULL DEFAULT '',
    Distance            DECIMAL(10,2) NOT NULL DEFAULT 0,
    LRNo                VARCHAR(50) NOT NULL DEFAULT '',
    LRDate              DATE NULL,
    TotalGrossWt        DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotalStWt           DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotalAdWt           DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotalNetWt          DECIMAL(14,3) NOT NULL DEFAULT 0,
    TaxableValue        DECIMAL(16,2) NOT NULL DEFAULT 0,
    CGSTAmount          DECIMAL(16,2) NOT NULL DEFAULT 0,
    SGSTAmount          DECIMAL(16,2) NOT NULL DEFAULT 0,
    IGSTAmount          DECIMAL(16,2) NOT NULL DEFAULT 0,
    RoundOff            DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotalValue          DECIMAL(16,2) NOT NULL DEFAULT 0,
    NetAmount           DECIMAL(16,2) NOT NULL DEFAULT 0,
    Remarks             VARCHAR(500) NOT NULL DEFAULT '',
    SalesPrefix         VARCHAR(20) NOT NULL DEFAULT '',
    FinYear             VARCHAR(10) NOT NULL DEFAULT '',
    IsSummaryGrid       TINYINT NOT NULL DEFAULT 0,
    BranchId            INT NOT NULL DEFAULT 1,
    EntryMode           VARCHAR(20) NOT NULL DEFAULT 'MANUAL',
    EDocStatus          VARCHAR(20) NOT NULL DEFAULT 'PENDING',
    Irn                 VARCHAR(100) NOT NULL DEFAULT '',
    AckNo               VARCHAR(50) NOT NULL DEFAULT '',
    AckDate             VARCHAR(30) NOT NULL DEFAULT '',
    EwayBillNo          VARCHAR(50) NOT NULL DEFAULT '',
    EwayBillDate        VARCHAR(30) NOT NULL DEFAULT '',
    QrCode              TEXT NULL,
    CreatedAt           DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    UpdatedAt           DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,
    PRIMARY KEY (SalesId),
    UNIQUE KEY uq_Sales_BillInvoiceNo (BillInvoiceNo),
    KEY ix_Sales_BillDate (BillDate),
    KEY ix_Sales_Customer (CustomerId)
);

-- Item lines of a sale. Touch is the purity percent and Pure the pure weight; RowAmount the line
-- value. Category is the line's own category (the bill category when the line has none).
CREATE TABLE IF NOT EXISTS tbl_Sales_Items (
    SalesItemId     BIGINT NOT NULL AUTO_INCREMENT,
    SalesId         BIGINT NOT NULL,
    SlNo            INT NOT NULL DEFAULT 0,
    Barcode         VARCHAR(50) NOT NULL DEFAULT '',
    Huid            VARCHAR(20) NOT NULL DEFAULT '',
    Category        VARCHAR(100) NOT NULL DEFAULT '',
    Metal           VARCHAR(50) NOT NULL DEFAULT '',
    ItemName        VARCHAR(100) NOT NULL DEFAULT '',
    Make            VARCHAR(100) NOT NULL DEFAULT '',
    Purity          VARCHAR(20) NOT NULL DEFAULT '',
    Touch           DECIMAL(8,3) NOT NULL DEFAULT 0,
    Pure            DECIMAL(12,3) NOT NULL DEFAULT 0,
    Stones          VARCHAR(200) NOT NULL DEFAULT '',
    Diamond         VARCHAR(200) NOT NULL DEFAULT '',
    Unit            INT NOT NULL DEFAULT 0,
    Grwt            DECIMAL(12,3) NOT NULL DEFAULT 0,
    Stwt            DECIMAL(12,3) NOT NULL DEFAULT 0,
    Dno             INT NOT NULL DEFAULT 0,
    Dct             DECIMAL(12,3) NOT NULL DEFAULT 0,
    Adwt            DECIMAL(12,3) NOT NULL DEFAULT 0,
    Ntwt            DECIMAL(12,3) NOT NULL DEFAULT 0,
    Tagwt           DECIMAL(12,3) NOT NULL DEFAULT 0,
    Rate            DECIMAL(14,2) NOT NULL DEFAULT 0,
    PurCost         DECIMAL(14,2) NOT NULL DEFAULT 0,
    RowAmount       DECIMAL(16,2) NOT NULL DEFAULT 0,
    Schg            DECIMAL(14,2) NOT NULL DEFAULT 0,
    Dchg            DECIMAL(14,2) NOT NULL DEFAULT 0,
    Mchg            DECIMAL(14,2) NOT NULL DEFAULT 0,
    OthChg          DECIMAL(14,2) NOT NULL DEFAULT 0,
    CGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    SGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    IGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    CGSTAmount      DECIMAL(14,2) NOT NULL DEFAULT 0,
    SGSTAmount      DECIMAL(14,2) NOT NULL DEFAULT 0,
    IGSTAmount      DECIMAL(14,2) NOT NULL DEFAULT 0,
    Rdate           DATE NULL,
    TransNo         VARCHAR(50) NOT NULL DEFAULT '',
    BillNo          VARCHAR(60) NULL,
    BillSno         INT NOT NULL DEFAULT 0,
    PRIMARY KEY (SalesItemId),
    KEY ix_SalesItems_Sales (SalesId),
    KEY ix_SalesItems_Barcode (Barcode)
);

-- Service charges (hallmarking, certification, ...) of a sale (TransType SALES, TransId = SalesId);
-- an issue's are in issue.sql's tbl_Issue_Services.
CREATE TABLE IF NOT EXISTS tbl_Sales_Services (
    ServiceRowId    BIGINT NOT NULL AUTO_INCREMENT,
    TransType       VARCHAR(10) NOT NULL,
    TransId         BIGINT NOT NULL,
    SlNo            INT NOT NULL DEFAULT 0,
    ServiceName     VARCHAR(100) NOT NULL DEFAULT '',
    ServiceBillNo   VARCHAR(60) NOT NULL DEFAULT '',
    ServiceValue    DECIMAL(14,2) NOT NULL DEFAULT 0,
    CGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    SGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    IGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    CGSTAmount      DECIMAL(14,2) NOT NULL DEFAULT 0,
    SGSTAmount      DECIMAL(14,2) NOT NULL DEFAULT 0,
    IGSTAmount      DECIMAL(14,2) NOT NULL DEFAULT 0,
    TotalAmount     DECIMAL(14,2) NOT NULL DEFAULT 0,
    Rdof            DECIMAL(14,2) NOT NULL DEFAULT 0,
    NetAmount       DECIMAL(14,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (ServiceRowId),
    KEY ix_SalesServices_Trans (TransType, TransId)
);

-- Retail point-of-sale trials. Tid is the trial number the terminal hands out (terminal n uses
-- n001..n999). Sman / AP / SP are the salesman codes. GrossAmt is the trial's grand total as the
-- point of sale makes it (sales less old gold, returns and scheme amount, plus advances and GST);
-- Discount and SplDiscount are the counter's discounts. A confirmed trial (IsConfirmed 1) is a
-- completed retail sale: its tags are sold and its lines posted to stock.
CREATE TABLE IF NOT EXISTS tbl_Trial_Master (
    Tid             INT NOT NULL,
    Sman            VARCHAR(20) NOT NULL DEFAULT '00',
    AP              VARCHAR(20) NOT NULL DEFAULT '00',
    SP              VARCHAR(20) NOT NULL DEFAULT '00',
    CustomerId      VARCHAR(30) NOT NULL DEFAULT '',
    SchemeId        VARCHAR(50) NOT NULL DEFAULT '',
    SchemeAmount    DECIMAL(16,2) NOT NULL DEFAULT 0,
    GrossAmt        DECIMAL(16,2) NOT NULL DEFAULT 0,
    Discount        DECIMAL(16,2) NOT NULL DEFAULT 0,
    SplDiscount     DECIMAL(16,2) NOT NULL DEFAULT 0,
    IsConfirmed     TINYINT NOT NULL DEFAULT 0,
    ConfirmedAt     DATETIME NULL,
    CreatedAt       DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    UpdatedAt       DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,
    PRIMARY KEY (Tid),
    KEY ix_TrialMaster_Customer (CustomerId)
);

-- Sales lines of a trial (the program's "TempTran"). Orig* are the tag's values before the
-- counter edited them, P* the purchase values of the tag; Gst / Cess the line's tax amounts.
CREATE TABLE IF NOT EXISTS TempTran (
    TranRowId   BIGINT NOT NULL AUTO_INCREMENT,
    Tid         INT NOT NULL,
    Conno       VARCHAR(20) NOT NULL DEFAULT '0',
    Slno        INT NOT NULL DEFAULT 0,
    Barcode     VARCHAR(50) NOT NULL DEFAULT '',
    Supplier    VARCHAR(30) NOT NULL DEFAULT '',
    Huid        VARCHAR(20) NOT NULL DEFAULT '',
    Designid    INT NOT NULL DEFAULT 0,
    Category    VARCHAR(100) NOT NULL DEFAULT '',
    Metal       VARCHAR(50) NOT NULL DEFAULT '',
    Item        VARCHAR(100) NOT NULL DEFAULT '',
    Make        VARCHAR(100) NOT NULL DEFAULT '',
    Unit        INT NOT NULL DEFAULT 0,
    OrigGrwt    DECIMAL(12,3) NOT NULL DEFAULT 0,
    OrigStwt    DECIMAL(12,3) NOT NULL DEFAULT 0,
    OrigSchg    DECIMAL(14,2) NOT NULL DEFAULT 0,
    OrigMchg    DECIMAL(14,2) NOT NULL DEFAULT 0,
    Grwt        DECIMAL(12,3) NOT NULL DEFAULT 0,
    Stwt        DECIMAL(12,3) NOT NULL DEFAULT 0,
    Dno         INT NOT NULL DEFAULT 0,
    Dct         DECIMAL(12,3) NOT NULL DEFAULT 0,
    Dwt         DECIMAL(12,3) NOT NULL DEFAULT 0,
    Ntwt        DECIMAL(12,3) NOT NULL DEFAULT 0,
    Tagwt       DECIMAL(12,3) NOT NULL DEFAULT 0,
    Schg        DECIMAL(14,2) NOT NULL DEFAULT 0,
    Dchg        DECIMAL(14,2) NOT NULL DEFAULT 0,
    Mchg        DECIMAL(14,2) NOT NULL DEFAULT 0,
    Rate        DECIMAL(14,2) NOT NULL DEFAULT 0,
    Purity      VARCHAR(20) NOT NULL DEFAULT '',
    Amount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    PSchg       DECIMAL(14,2) NOT NULL DEFAULT 0,
    PDchg       DECIMAL(14,2) NOT NULL DEFAULT 0,
    PMchg       DECIMAL(14,2) NOT NULL DEFAULT 0,
    PRate       DECIMAL(14,2) NOT NULL DEFAULT 0,
    GstPer      DECIMAL(6,2) NOT NULL DEFAULT 0,
    Gst         DECIMAL(14,2) NOT NULL DEFAULT 0,
    CessPer     DECIMAL(6,2) NOT NULL DEFAULT 0,
    Cess        DECIMAL(14,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (TranRowId),
    KEY ix_TempTran_Tid (Tid),
    KEY ix_TempTran_Barcode (Barcode)
);

-- Old-gold purchase lines of a trial (Dipwt the dip/melting weight loss, TaxOldType the old-gold rule).
CREATE TABLE IF NOT EXISTS tbl_Trial_Purchase (
    PurRowId    BIGINT NOT NULL AUTO_INCREMENT,
    Tid         INT NOT NULL,
    Slno        INT NOT NULL DEFAULT 0,
    ItemName    VARCHAR(100) NOT NULL DEFAULT '',
    Grwt        DECIMAL(12,3) NOT NULL DEFAULT 0,
    Stwt        DECIMAL(12,3) NOT NULL DEFAULT 0,
    Dipwt       DECIMAL(12,3) NOT NULL DEFAULT 0,
    Schg        DECIMAL(14,2) NOT NULL DEFAULT 0,
    Rate        DECIMAL(14,2) NOT NULL DEFAULT 0,
    Ntwt        DECIMAL(12,3) NOT NULL DEFAULT 0,
    Amount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    TaxOldType  VARCHAR(100) NOT NULL DEFAULT '',
    PRIMARY KEY (PurRowId),
    KEY ix_TrialPurchase_Tid (Tid)
);

-- Sales-return lines of a trial; a confirmed trial's returned tags come back into stock.
CREATE TABLE IF NOT EXISTS tbl_Trial_Return (
    RtnRowId    BIGINT NOT NULL AUTO_INCREMENT,
    Tid         INT NOT NULL,
    Slno        INT NOT NULL DEFAULT 0,
    Barcode     VARCHAR(50) NOT NULL DEFAULT '',
    Metal       VARCHAR(50) NOT NULL DEFAULT '',
    Item        VARCHAR(100) NOT NULL DEFAULT '',
    Make        VARCHAR(100) NOT NULL DEFAULT '',
    Unit        INT NOT NULL DEFAULT 0,
    Grwt        DECIMAL(12,3) NOT NULL DEFAULT 0,
    Stwt        DECIMAL(12,3) NOT NULL DEFAULT 0,
    Ntwt        DECIMAL(12,3) NOT NULL DEFAULT 0,
    Dno         INT NOT NULL DEFAULT 0,
    Dwt         DECIMAL(12,3) NOT NULL DEFAULT 0,
    Dchg        DECIMAL(14,2) NOT NULL DEFAULT 0,
    Schg        DECIMAL(14,2) NOT NULL DEFAULT 0,
    Mchg        DECIMAL(14,2) NOT NULL DEFAULT 0,
    Rate        DECIMAL(14,2) NOT NULL DEFAULT 0,
    Purity      VARCHAR(20) NOT NULL DEFAULT '',
    Amount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    Huid        VARCHAR(20) NOT NULL DEFAULT '',
    Tagwt       DECIMAL(12,3) NOT NULL DEFAULT 0,
    PRIMARY KEY (RtnRowId),
    KEY ix_TrialReturn_Tid (Tid),
    KEY ix_TrialReturn_Barcode (Barcode)
);

-- Advance / order-booking lines of a trial.
CREATE TABLE IF NOT EXISTS tbl_Trial_Order (
    OrdRowId    BIGINT NOT NULL AUTO_INCREMENT,
    Tid         INT NOT NULL,
    Slno        INT NOT NULL DEFAULT 0,
    OrdNo       INT NOT NULL DEFAULT 0,
    AdvType     VARCHAR(20) NOT NULL DEFAULT '',
    Amount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    BPer        DECIMAL(8,3) NOT NULL DEFAULT 0,
    BAmount     DECIMAL(16,2) NOT NULL DEFAULT 0,
    Remarks     VARCHAR(500) NOT NULL DEFAULT '',
    PRIMARY KEY (OrdRowId),
    KEY ix_TrialOrder_Tid (Tid)
);

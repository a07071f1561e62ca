-- Issue and receipt (job work, approval, melting, refining issues to karigars and suppliers, and the
-- sales made from the Issue screen), refining processes, credit / debit notes, register transfers,
-- the stock movements every document posts per register, and the register opening balances.
-- The stock register and the live stock report add up tbl_Stock_Movements (plus the opening
-- balances); every document that moves stock writes its rows there (see the table's comment).
-- Master tables (categories, registers, ledgers, ...) are in masters.sql.
-- Loaded by database/install.sh; safe to run again.

-- ---------------------------------------------------------------------------------------------
-- Issue vouchers. TransType is ISSUE (delivery challan, SAVE_ISSUE) or SALES (a purpose of nature
-- SALE, SAVE_SALES: a tax invoice). BillInvoiceNo is the next number of sp_GetNextSequenceNumber
-- for ISSUE / SALES, SalesPrefix, the branch code (when the category allows it) and FinYear, the
-- number the screen previewed. A voucher stays pending for the Receipt screen until a receipt
-- names it (tbl_Receipt_Header.IssueID). EDocStatus .. QrCode are the voucher's e-way bill
-- (sp_Einvoice): PENDING / GENERATED / FAILED / CANCELLED, the e-way bill number and date, and the IRN,
-- acknowledgement and signed QR code when the portal gave them (dates as text).
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tbl_Issue_Header (
    IssueId             BIGINT NOT NULL AUTO_INCREMENT,
    TransType           VARCHAR(10) NOT NULL DEFAULT 'ISSUE',
    BranchId            INT NOT NULL DEFAULT 1,
    BillInvoiceNo       VARCHAR(50) NOT NULL,
    SalesPrefix         VARCHAR(20) NOT NULL DEFAULT '',
    FinYear             VARCHAR(10) NOT NULL DEFAULT '',
    BillDate            DATE NOT NULL,
    BillCategory        VARCHAR(100) NOT NULL DEFAULT '',
    PartyId             VARCHAR(30) NOT NULL DEFAULT '',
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
    VehicleType         VARCHAR(20) NOT NULL DEFAULT '',
    Distance            DECIMAL(10,2) NOT NULL DEFAULT 0,
    LRNo                VARCHAR(50) NOT NULL DEFAULT '',
    LRDate              DATE NULL,
    TotGrwt             DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotStwt             DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotDct              DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotAdwt             DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotNtwt             DECIMAL(14,3) NOT NULL DEFAULT 0,
    TaxableValue        DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotCgst             DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotSgst             DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotIgst             DECIMAL(16,2) NOT NULL DEFAULT 0,
    RoundOff            DECIMAL(10,2) NOT NULL DEFAULT 0,
    TotalValue          DECIMAL(16,2) NOT NULL DEFAULT 0,
    NetAmount           DECIMAL(16,2) NOT NULL DEFAULT 0,
    Remarks             VARCHAR(500) NOT NULL DEFAULT '',
    IsSummaryGrid       TINYINT NOT NULL DEFAULT 1,
    EDocStatus          VARCHAR(20) NOT NULL DEFAULT 'PENDING',
    Irn                 VARCHAR(100) NOT NULL DEFAULT '',
    AckNo               VARCHAR(50) NOT NULL DEFAULT '',
    AckDate             VARCHAR(30) NOT NULL DEFAULT '',
    EwayBillNo          VARCHAR(50) NOT NULL DEFAULT '',
    EwayBillDate        VARCHAR(30) NOT NULL DEFAULT '',
    QrCode              TEXT NULL,
    CreatedAt           DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    UpdatedAt           DATETIME NULL,
    PRIMARY KEY (IssueId),
    UNIQUE KEY uq_IssueHeader_No (BillInvoiceNo),
    KEY ix_IssueHeader_Party (PartyId),
    KEY ix_IssueHeader_Date (BillDate)
);

-- Item lines. Category is the voucher's category (the line's category for the Receipt screen and
-- the recall, which read it as "Item"); ItemName is the item proper.
CREATE TABLE IF NOT EXISTS tbl_Issue_Details (
    IssueDetailId   BIGINT NOT NULL AUTO_INCREMENT,
    IssueId         BIGINT NOT NULL,
    SlNo            INT NOT NULL DEFAULT 0,
    Category        VARCHAR(100) NOT NULL DEFAULT '',
    Barcode         VARCHAR(50) NOT NULL DEFAULT '',
    Huid            VARCHAR(30) NOT NULL DEFAULT '',
    Metal           VARCHAR(50) NOT NULL DEFAULT '',
    ItemName        VARCHAR(100) NOT NULL DEFAULT '',
    Make            VARCHAR(100) NOT NULL DEFAULT '',
    Unit            INT NOT NULL DEFAULT 0,
    Grwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Stwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Dno             DECIMAL(10,2) NOT NULL DEFAULT 0,
    Dct             DECIMAL(14,3) NOT NULL DEFAULT 0,
    Adwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Ntwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Purity          VARCHAR(20) NOT NULL DEFAULT '',
    PurityPct       DECIMAL(8,3) NOT NULL DEFAULT 0,
    PureWt          DECIMAL(14,3) NOT NULL DEFAULT 0,
    Rate            DECIMAL(14,2) NOT NULL DEFAULT 0,
    Tagwt           DECIMAL(14,3) NOT NULL DEFAULT 0,
    PurCost         DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotalValue      DECIMAL(16,2) NOT NULL DEFAULT 0,
    Schg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    Dchg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    Mchg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    OthChg          DECIMAL(16,2) NOT NULL DEFAULT 0,
    CGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    SGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    IGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    CGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    SGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    IGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (IssueDetailId),
    KEY ix_IssueDetails_Issue (IssueId),
    KEY ix_IssueDetails_Barcode (Barcode)
);

CREATE TABLE IF NOT EXISTS tbl_Issue_Services (
    IssueServiceId  BIGINT NOT NULL AUTO_INCREMENT,
    IssueId         BIGINT NOT NULL,
    SlNo            INT NOT NULL DEFAULT 0,
    ServiceName     VARCHAR(100) NOT NULL DEFAULT '',
    ServiceBillNo   VARCHAR(50) NOT NULL DEFAULT '',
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
    PRIMARY KEY (IssueServiceId),
    KEY ix_IssueServices_Issue (IssueId)
);

-- ---------------------------------------------------------------------------------------------
-- Receipts (goods coming back from a karigar / supplier). IssueID names the issue voucher the
-- receipt clears (0 for a receipt typed without one). DocumentNo is the number the screen shows.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tbl_Receipt_Header (
    ReceiptID           BIGINT NOT NULL AUTO_INCREMENT,
    BranchId            INT NOT NULL DEFAULT 1,
    DocumentNo          VARCHAR(50) NOT NULL,
    ReceiptDate         DATETIME NOT NULL,
    Category            VARCHAR(100) NOT NULL DEFAULT '',
    PartyID             VARCHAR(30) NOT NULL DEFAULT '',
    PartyName           VARCHAR(200) NOT NULL DEFAULT '',
    BillingAddress      VARCHAR(500) NOT NULL DEFAULT '',
    BillingGSTIN        VARCHAR(20) NOT NULL DEFAULT '',
    IssueVoucherNo      VARCHAR(50) NOT NULL DEFAULT '',
    IssueID             BIGINT NOT NULL DEFAULT 0,
    ReceiptType         VARCHAR(100) NOT NULL DEFAULT '',
    Purpose             VARCHAR(100) NOT NULL DEFAULT '',
    TransportMode       VARCHAR(50) NOT NULL DEFAULT '',
    TransporterName     VARCHAR(200) NOT NULL DEFAULT '',
    TransporterGSTIN    VARCHAR(20) NOT NULL DEFAULT '',
    TransporterID       VARCHAR(50) NOT NULL DEFAULT '',
    VehicleNumber       VARCHAR(30) NOT NULL DEFAULT '',
    VehicleType         VARCHAR(20) NOT NULL DEFAULT '',
    LRNo                VARCHAR(50) NOT NULL DEFAULT '',
    IssuedGrossWt       DECIMAL(14,3) NOT NULL DEFAULT 0,
    IssuedNetWt         DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotalGrossWt        DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotalStWt           DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotalDct            DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotalAdWt           DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotalNetWt          DECIMAL(14,3) NOT NULL DEFAULT 0,
    LossWt              DECIMAL(14,3) NOT NULL DEFAULT 0,
    TaxableValue        DECIMAL(16,2) NOT NULL DEFAULT 0,
    CGSTAmount          DECIMAL(16,2) NOT NULL DEFAULT 0,
    SGSTAmount          DECIMAL(16,2) NOT NULL DEFAULT 0,
    IGSTAmount          DECIMAL(16,2) NOT NULL DEFAULT 0,
    RoundOff            DECIMAL(10,2) NOT NULL DEFAULT 0,
    NetAmount           DECIMAL(16,2) NOT NULL DEFAULT 0,
    Remarks             VARCHAR(500) NOT NULL DEFAULT '',
    CreatedAt           DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    UpdatedAt           DATETIME NULL,
    PRIMARY KEY (ReceiptID),
    UNIQUE KEY uq_ReceiptHeader_No (DocumentNo),
    KEY ix_ReceiptHeader_Issue (IssueID),
    KEY ix_ReceiptHeader_Party (PartyID),
    KEY ix_ReceiptHeader_Date (ReceiptDate)
);

-- The receipt's summary rows (one per category / purity received).
CREATE TABLE IF NOT EXISTS tbl_Receipt_Details (
    ReceiptDetailId BIGINT NOT NULL AUTO_INCREMENT,
    ReceiptID       BIGINT NOT NULL,
    SlNo            INT NOT NULL DEFAULT 0,
    Barcode         VARCHAR(50) NOT NULL DEFAULT '',
    Huid            VARCHAR(30) NOT NULL DEFAULT '',
    Metal           VARCHAR(50) NOT NULL DEFAULT '',
    Category        VARCHAR(100) NOT NULL DEFAULT '',
    Item            VARCHAR(100) NOT NULL DEFAULT '',
    Make            VARCHAR(100) NOT NULL DEFAULT '',
    HSN             VARCHAR(20) NOT NULL DEFAULT '',
    Unit            INT NOT NULL DEFAULT 0,
    Grwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Stwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Dct             DECIMAL(14,3) NOT NULL DEFAULT 0,
    Dno             DECIMAL(10,2) NOT NULL DEFAULT 0,
    Adwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Ntwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Purity          VARCHAR(20) NOT NULL DEFAULT '',
    Touch           DECIMAL(8,3) NOT NULL DEFAULT 0,
    Pure            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Rate            DECIMAL(14,2) NOT NULL DEFAULT 0,
    TotalValue      DECIMAL(16,2) NOT NULL DEFAULT 0,
    Schg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    Dchg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    Achg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    Mchg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    OthChg          DECIMAL(16,2) NOT NULL DEFAULT 0,
    Tagwt           DECIMAL(14,3) NOT NULL DEFAULT 0,
    PRIMARY KEY (ReceiptDetailId),
    KEY ix_ReceiptDetails_Receipt (ReceiptID)
);

CREATE TABLE IF NOT EXISTS tbl_Receipt_Services (
    ReceiptServiceId BIGINT NOT NULL AUTO_INCREMENT,
    ReceiptID       BIGINT NOT NULL,
    SlNo            INT NOT NULL DEFAULT 0,
    ServiceName     VARCHAR(100) NOT NULL DEFAULT '',
    HSN             VARCHAR(20) NOT NULL DEFAULT '',
    ServiceBillNo   VARCHAR(50) NOT NULL DEFAULT '',
    ServiceValue    DECIMAL(16,2) NOT NULL DEFAULT 0,
    CGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    CGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    SGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    SGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    IGSTPer         DECIMAL(6,2) NOT NULL DEFAULT 0,
    IGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotalAmount     DECIMAL(16,2) NOT NULL DEFAULT 0,
    Rdof            DECIMAL(10,2) NOT NULL DEFAULT 0,
    NetAmount       DECIMAL(16,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (ReceiptServiceId),
    KEY ix_ReceiptServices_Receipt (ReceiptID)
);

-- ---------------------------------------------------------------------------------------------
-- Refining of a melted-gold purchase bill: the process chain (purification difference, refining
-- loss, manual processes) and the refined-gold sale bill raised back to the refiner.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tbl_Refining_Header (
    RefiningId          BIGINT NOT NULL AUTO_INCREMENT,
    Purbillno           VARCHAR(50) NOT NULL,
    Category            VARCHAR(100) NOT NULL DEFAULT '',
    SupplierId          VARCHAR(30) NOT NULL DEFAULT '',
    BranchId            INT NOT NULL DEFAULT 1,
    ProcessDate         DATE NOT NULL,
    AssPty              DECIMAL(8,3) NOT NULL DEFAULT 0,
    RefPurity           DECIMAL(8,3) NOT NULL DEFAULT 99.9,
    Isswt               DECIMAL(14,3) NOT NULL DEFAULT 0,
    PurityLoss          DECIMAL(14,3) NOT NULL DEFAULT 0,
    ProcessLoss         DECIMAL(14,3) NOT NULL DEFAULT 0,
    Salewt              DECIMAL(14,3) NOT NULL DEFAULT 0,
    SaleInvoiceNo       VARCHAR(60) NOT NULL DEFAULT '',
    Rate                DECIMAL(14,2) NOT NULL DEFAULT 0,
    PurchaseGstRate     DECIMAL(6,2) NOT NULL DEFAULT 0,
    PurchaseTaxableValue DECIMAL(16,2) NOT NULL DEFAULT 0,
    RefchgAmount        DECIMAL(16,2) NOT NULL DEFAULT 0,
    RefGst              DECIMAL(6,2) NOT NULL DEFAULT 0,
    SaleTaxableValue    DECIMAL(16,2) NOT NULL DEFAULT 0,
    SaleCGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    SaleSGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    SaleIGSTAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotalAmount         DECIMAL(16,2) NOT NULL DEFAULT 0,
    CreatedAt           DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    UpdatedAt           DATETIME NULL,
    PRIMARY KEY (RefiningId),
    UNIQUE KEY uq_RefiningHeader_Bill (Purbillno)
);

CREATE TABLE IF NOT EXISTS tbl_Refining_Processes (
    RefiningProcessId   BIGINT NOT NULL AUTO_INCREMENT,
    RefiningId          BIGINT NOT NULL,
    SlNo                INT NOT NULL DEFAULT 0,
    PID                 INT NOT NULL DEFAULT 0,
    ProcessName         VARCHAR(100) NOT NULL DEFAULT '',
    IsPurity            TINYINT NOT NULL DEFAULT 0,
    Isswt               DECIMAL(14,3) NOT NULL DEFAULT 0,
    Recwt               DECIMAL(14,3) NOT NULL DEFAULT 0,
    Difwt               DECIMAL(14,3) NOT NULL DEFAULT 0,
    PRIMARY KEY (RefiningProcessId),
    KEY ix_RefiningProcesses_Refining (RefiningId)
);

-- ---------------------------------------------------------------------------------------------
-- Credit / debit notes against an original sales or purchase invoice. NoteCategory is
-- SALES_CREDIT, SALES_DEBIT, PURCHASE_DEBIT or PURCHASE_CREDIT; IsGoodsReturn notes move stock.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tbl_CD_Notes (
    NoteId              BIGINT NOT NULL AUTO_INCREMENT,
    BranchId            INT NOT NULL DEFAULT 1,
    NoteNo              VARCHAR(50) NOT NULL,
    NoteDate            DATE NOT NULL,
    NoteCategory        VARCHAR(30) NOT NULL,
    AdjustmentType      VARCHAR(30) NOT NULL DEFAULT '',
    PartyType           VARCHAR(20) NOT NULL DEFAULT '',
    PartyName           VARCHAR(200) NOT NULL DEFAULT '',
    PartyAcCode         VARCHAR(30) NOT NULL DEFAULT '',
    InvoiceType         VARCHAR(20) NOT NULL DEFAULT '',
    OriginalInvoiceNo   VARCHAR(50) NOT NULL DEFAULT '',
    OriginalInvoiceDate DATE NULL,
    Reason              VARCHAR(200) NOT NULL DEFAULT '',
    TotGrwt             DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotNetwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    TaxableAmount       DECIMAL(16,2) NOT NULL DEFAULT 0,
    CgstAmount          DECIMAL(16,2) NOT NULL DEFAULT 0,
    SgstAmount          DECIMAL(16,2) NOT NULL DEFAULT 0,
    IgstAmount          DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotalAmount         DECIMAL(16,2) NOT NULL DEFAULT 0,
    Remarks             VARCHAR(500) NOT NULL DEFAULT '',
    IsGoodsReturn       TINYINT NOT NULL DEFAULT 0,
    CreatedAt           DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (NoteId),
    UNIQUE KEY uq_CDNotes_No (NoteNo),
    KEY ix_CDNotes_Invoice (OriginalInvoiceNo)
);

CREATE TABLE IF NOT EXISTS tbl_CD_Note_Items (
    NoteItemId      BIGINT NOT NULL AUTO_INCREMENT,
    NoteId          BIGINT NOT NULL,
    SlNo            INT NOT NULL DEFAULT 0,
    ItemDescription VARCHAR(200) NOT NULL DEFAULT '',
    Category        VARCHAR(100) NOT NULL DEFAULT '',
    Purity          VARCHAR(20) NOT NULL DEFAULT '',
    MetalId         INT NOT NULL DEFAULT 0,
    ReturnQty       DECIMAL(10,2) NOT NULL DEFAULT 0,
    Unit            DECIMAL(10,2) NOT NULL DEFAULT 0,
    Grwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Stwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Dno             DECIMAL(10,2) NOT NULL DEFAULT 0,
    Dct             DECIMAL(14,3) NOT NULL DEFAULT 0,
    Netwt           DECIMAL(14,3) NOT NULL DEFAULT 0,
    Rate            DECIMAL(14,2) NOT NULL DEFAULT 0,
    Mchg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    Schg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    Dchg            DECIMAL(16,2) NOT NULL DEFAULT 0,
    OldRate         DECIMAL(14,2) NOT NULL DEFAULT 0,
    NewRate         DECIMAL(14,2) NOT NULL DEFAULT 0,
    RateDiff        DECIMAL(14,2) NOT NULL DEFAULT 0,
    TaxableValue    DECIMAL(16,2) NOT NULL DEFAULT 0,
    GstRate         DECIMAL(6,2) NOT NULL DEFAULT 0,
    CgstAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    SgstAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    IgstAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
    TotalAmount     DECIMAL(16,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (NoteItemId),
    KEY ix_CDNoteItems_Note (NoteId)
);

-- ---------------------------------------------------------------------------------------------
-- Register transfers: barcoded pieces moved from one register (tbl_Register_Master) to another.
-- Status is COMPLETED or CANCELLED (a cancel puts the pieces back in the source register).
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tbl_Register_Transfers (
    TransferId      BIGINT NOT NULL AUTO_INCREMENT,
    BranchId        INT NOT NULL DEFAULT 1,
    TransferNo      VARCHAR(50) NOT NULL,
    TransferDate    DATE NOT NULL,
    FromRegisterId  INT NOT NULL,
    ToRegisterId    INT NOT NULL,
    Metal           VARCHAR(50) NOT NULL DEFAULT '',
    Purity          DECIMAL(8,3) NOT NULL DEFAULT 0,
    TotalQty        INT NOT NULL DEFAULT 0,
    TotalGrwt       DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotalStwt       DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotalDno        DECIMAL(10,2) NOT NULL DEFAULT 0,
    TotalDwt        DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotalAdwt       DECIMAL(14,3) NOT NULL DEFAULT 0,
    TotalNtwt       DECIMAL(14,3) NOT NULL DEFAULT 0,
    Remarks         VARCHAR(500) NOT NULL DEFAULT '',
    CreatedBy       VARCHAR(50) NOT NULL DEFAULT '',
    CreatedAt       DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Status          VARCHAR(20) NOT NULL DEFAULT 'COMPLETED',
    CancelledAt     DATETIME NULL,
    PRIMARY KEY (TransferId),
    UNIQUE KEY uq_RegisterTransfers_No (TransferNo),
    KEY ix_RegisterTransfers_Branch (BranchId)
);

CREATE TABLE IF NOT EXISTS tbl_Register_Transfer_Details (
    DetailId        BIGINT NOT NULL AUTO_INCREMENT,
    TransferId      BIGINT NOT NULL,
    BarcodeId       INT NOT NULL DEFAULT 0,
    Barcode         VARCHAR(50) NOT NULL,
    Metal           VARCHAR(50) NOT NULL DEFAULT '',
    Item            VARCHAR(100) NOT NULL DEFAULT '',
    Make            VARCHAR(100) NOT NULL DEFAULT '',
    Purity          DECIMAL(8,3) NOT NULL DEFAULT 0,
    Grwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Stwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Dno             DECIMAL(10,2) NOT NULL DEFAULT 0,
    Dwt             DECIMAL(14,3) NOT NULL DEFAULT 0,
    Adwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Ntwt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    Tagwt           DECIMAL(14,3) NOT NULL DEFAULT 0,
    PRIMARY KEY (DetailId),
    KEY ix_RegisterTransferDetails_Transfer (TransferId),
    KEY ix_RegisterTransferDetails_Barcode (Barcode)
);

-- ---------------------------------------------------------------------------------------------
-- Stock movements: one row per document line that brings stock into a register (In*) or takes
-- it out (Out*). The stock register (sp_register STOCK_REGISTER_DATA) and the live stock report
-- (LIVE_STOCK_SUMMARY) add these up. RegisterName is the register of the line's category
-- (tbl_Categories.RegisterName, else "<CATEGORY> REGISTER"); RegisterId the matching
-- tbl_Register_Master row when there is one. DocType names the document (here ISSUE,
-- ISSUE_SALE, RECEIPT, REFINING, TRANSFER, NOTE; the sales module writes SALES_INV, SALES_ISS,
-- POS_*, and purchases are to write theirs),
-- DocId / DocNo the document and RefNo the document it refers to (the issue voucher of a
-- receipt, the purchase bill of a refining). LossWt / DiffWt are the refining losses.
-- A document that is edited or deleted removes its own rows first.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tbl_Stock_Movements (
    MovementId      BIGINT NOT NULL AUTO_INCREMENT,
    BranchId        INT NOT NULL DEFAULT 1,
    TrDate          DATE NOT NULL,
    DocType         VARCHAR(20) NOT NULL,
    DocId           BIGINT NOT NULL DEFAULT 0,
    DocNo           VARCHAR(50) NOT NULL DEFAULT '',
    RefNo           VARCHAR(50) NOT NULL DEFAULT '',
    RegisterId      INT NULL,
    RegisterName    VARCHAR(100) NOT NULL DEFAULT '',
    Category        VARCHAR(100) NOT NULL DEFAULT '',
    Metal           VARCHAR(50) NOT NULL DEFAULT '',
    Purity          VARCHAR(20) NOT NULL DEFAULT '',
    PartyCode       VARCHAR(30) NOT NULL DEFAULT '',
    PartyName       VARCHAR(200) NOT NULL DEFAULT '',
    Barcode         VARCHAR(50) NOT NULL DEFAULT '',
    InPcs           INT NOT NULL DEFAULT 0,
    InGrwt          DECIMAL(14,3) NOT NULL DEFAULT 0,
    InStwt          DECIMAL(14,3) NOT NULL DEFAULT 0,
    InDct           DECIMAL(14,3) NOT NULL DEFAULT 0,
    InAdwt          DECIMAL(14,3) NOT NULL DEFAULT 0,
    InNtwt          DECIMAL(14,3) NOT NULL DEFAULT 0,
    OutPcs          INT NOT NULL DEFAULT 0,
    OutGrwt         DECIMAL(14,3) NOT NULL DEFAULT 0,
    OutStwt         DECIMAL(14,3) NOT NULL DEFAULT 0,
    OutDct          DECIMAL(14,3) NOT NULL DEFAULT 0,
    OutAdwt         DECIMAL(14,3) NOT NULL DEFAULT 0,
    OutNtwt         DECIMAL(14,3) NOT NULL DEFAULT 0,
    LossWt          DECIMAL(14,3) NOT NULL DEFAULT 0,
    DiffWt          DECIMAL(14,3) NOT NULL DEFAULT 0,
    CreatedAt       DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (MovementId),
    KEY ix_StockMovements_Register (RegisterName, TrDate),
    KEY ix_StockMovements_Doc (DocType, DocId),
    KEY ix_StockMovements_Date (TrDate)
);

-- Opening balances of a register for a financial year (FinYear is the starting year, 2025 for
-- 2025-26). Where a register has a row for the year, its stock at the year's start is this row
-- (movements before the year are not added); otherwise it is the sum of the earlier movements.
CREATE TABLE IF NOT EXISTS tbl_Stock_Opening (
    FinYear     INT NOT NULL,
    RegisterID  INT NOT NULL,
    Grwt        DECIMAL(14,3) NOT NULL DEFAULT 0,
    Stwt        DECIMAL(14,3) NOT NULL DEFAULT 0,
    Dwt         DECIMAL(14,3) NOT NULL DEFAULT 0,
    Adwt        DECIMAL(14,3) NOT NULL DEFAULT 0,
    Ntwt24      DECIMAL(14,3) NOT NULL DEFAULT 0,
    Ntwt22      DECIMAL(14,3) NOT NULL DEFAULT 0,
    Ntwt18      DECIMAL(14,3) NOT NULL DEFAULT 0,
    Amt         DECIMAL(16,2) NOT NULL DEFAULT 0,
    UpdatedAt   DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (FinYear, RegisterID)
);

-- ---------------------------------------------------------------------------------------------
-- The register a tag (tbl_Barcode_Stock, declared by purchase.sql) was moved to by a register
-- transfer. A tag without a row here is in the register of its category.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tbl_Barcode_Registers (
    Barcode     VARCHAR(50) NOT NULL,
    RegisterId  INT NOT NULL,
    TransferId  BIGINT NOT NULL DEFAULT 0,
    UpdatedAt   DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (Barcode)
);

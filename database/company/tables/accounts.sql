-- Accounts of a company database: daybooks, vouchers and their lines, the bills a receipt settles,
-- and the metal part of the opening balances. The ledgers and groups themselves are master tables
-- (tbl_Acc_Ledgers, tbl_Acc_Groups in masters.sql); a ledger's money opening balance is its
-- OpeningDr / OpeningCr there.
--
-- Every book and balance adds up tbl_Acc_Voucher_Lines. A screen voucher (payment, receipt,
-- journal) is written by sp_accvouchers SAVE_VOUCHER; a sale, purchase or receipt save posts its
-- own voucher into the same two tables:
--   tbl_Acc_Vouchers      one row: VoucherType ('SALES', 'PURCHASE', 'RECEIPT', ...), VoucherNo,
--                         VoucherDate, RefNo (the bill / invoice number), RefDate, Narration,
--                         Amount (bill total), BranchId, DaybookId (3 sales book, 4 purchase book),
--                         SourceType ('SALES', 'PURCHASE', 'RECEIPT', ...) and SourceId (the
--                         SalesId / PurchaseId / receipt id) naming the document it posts;
--   tbl_Acc_Voucher_Lines one row per account: VoucherId, LineNo, AcCode, DrAmount, CrAmount,
--                         Narration, and GoldWt / SilverWt (grams, debit positive) for metal owed.
-- The lines of one voucher balance (sum DrAmount = sum CrAmount). Customer dues read the party's
-- net debit on the SALES voucher of a SalesId; supplier dues the party's net credit on PURCHASE
-- vouchers. A document's delete / edit removes its voucher (DELETE FROM tbl_Acc_Vouchers WHERE
-- SourceType = ? AND SourceId = ?): its lines and allocations go with it.
-- Loaded by database/install.sh; safe to run again.

-- Daybooks. DaybookType is CASH, BANK, MAIN, SALES, PURCHASE (the voucher screen picks CASH / BANK
-- by type and MAIN for journals); LinkedAcCode is the cash / bank ledger the book's vouchers pay
-- from or into.
CREATE TABLE IF NOT EXISTS tbl_Acc_Daybooks (
    DaybookId       INT NOT NULL AUTO_INCREMENT,
    DaybookName     VARCHAR(100) NOT NULL,
    DaybookType     VARCHAR(20) NOT NULL DEFAULT 'MAIN',
    LinkedAcCode    VARCHAR(30) NOT NULL DEFAULT '',
    SortOrder       INT NOT NULL DEFAULT 0,
    IsActive        TINYINT NOT NULL DEFAULT 1,
    PRIMARY KEY (DaybookId),
    UNIQUE KEY uq_AccDaybooks_Name (DaybookName),
    KEY ix_AccDaybooks_Linked (LinkedAcCode)
);

CREATE TABLE IF NOT EXISTS tbl_Acc_Vouchers (
    VoucherId       BIGINT NOT NULL AUTO_INCREMENT,
    BranchId        INT NOT NULL DEFAULT 0,
    DaybookId       INT NOT NULL DEFAULT 0,
    VoucherNo       VARCHAR(50) NOT NULL,
    VoucherType     VARCHAR(20) NOT NULL,
    VoucherDate     DATE NOT NULL,
    RefNo           VARCHAR(100) NOT NULL DEFAULT '',
    RefDate         DATE NULL,
    Narration       VARCHAR(1000) NOT NULL DEFAULT '',
    Amount          DECIMAL(16,2) NOT NULL DEFAULT 0,
    SourceType      VARCHAR(20) NOT NULL DEFAULT '',
    SourceId        BIGINT NULL,
    CreatedBy       VARCHAR(100) NOT NULL DEFAULT '',
    CreatedAt       DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (VoucherId),
    KEY ix_AccVouchers_No (VoucherNo, VoucherType),
    KEY ix_AccVouchers_Date (VoucherDate),
    KEY ix_AccVouchers_Daybook (DaybookId, VoucherDate),
    KEY ix_AccVouchers_Source (SourceType, SourceId)
);

CREATE TABLE IF NOT EXISTS tbl_Acc_Voucher_Lines (
    LineId          BIGINT NOT NULL AUTO_INCREMENT,
    VoucherId       BIGINT NOT NULL,
    `LineNo`        INT NOT NULL DEFAULT 1,
    AcCode          VARCHAR(30) NOT NULL,
    DrAmount        DECIMAL(16,2) NOT NULL DEFAULT 0,
    CrAmount        DECIMAL(16,2) NOT NULL DEFAULT 0,
    Narration       VARCHAR(1000) NOT NULL DEFAULT '',
    GoldWt          DECIMAL(14,3) NOT NULL DEFAULT 0,
    SilverWt        DECIMAL(14,3) NOT NULL DEFAULT 0,
    PRIMARY KEY (LineId),
    KEY ix_AccVoucherLines_Voucher (VoucherId, `LineNo`),
    KEY ix_AccVoucherLines_Ac (AcCode, VoucherId),
    CONSTRAINT fk_AccVoucherLines_Voucher FOREIGN KEY (VoucherId)
        REFERENCES tbl_Acc_Vouchers (VoucherId) ON DELETE CASCADE
);

-- The sales bills a customer receipt settles (as the receipt screen allocates them).
CREATE TABLE IF NOT EXISTS tbl_Acc_Bill_Allocations (
    AllocationId    BIGINT NOT NULL AUTO_INCREMENT,
    VoucherId       BIGINT NOT NULL,
    SalesId         BIGINT NOT NULL,
    BillInvoiceNo   VARCHAR(100) NOT NULL DEFAULT '',
    AllocatedAmount DECIMAL(16,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (AllocationId),
    KEY ix_AccBillAllocations_Sales (SalesId),
    CONSTRAINT fk_AccBillAllocations_Voucher FOREIGN KEY (VoucherId)
        REFERENCES tbl_Acc_Vouchers (VoucherId) ON DELETE CASCADE
);

-- Opening metal balances of a ledger (grams, debit positive); the money opening is in the ledger.
CREATE TABLE IF NOT EXISTS tbl_Acc_Opening_Balances (
    AcCode          VARCHAR(30) NOT NULL,
    OpGold          DECIMAL(14,3) NOT NULL DEFAULT 0,
    OpSilver        DECIMAL(14,3) NOT NULL DEFAULT 0,
    PRIMARY KEY (AcCode)
);

-- ---------------------------------------------------------------------------------------------
-- Seed: the cash book on the seeded cash ledger C1001, the journal (MAIN) book, and the books the
-- sale and purchase postings go to.
-- ---------------------------------------------------------------------------------------------
INSERT IGNORE INTO tbl_Acc_Daybooks (DaybookId, DaybookName, DaybookType, LinkedAcCode, SortOrder, IsActive)
VALUES
    (1, 'CASH BOOK',     'CASH',     'C1001', 1, 1),
    (2, 'JOURNAL BOOK',  'MAIN',     '',      2, 1),
    (3, 'SALES BOOK',    'SALES',    '',      3, 1),
    (4, 'PURCHASE BOOK', 'PURCHASE', '',      4, 1);

-- sp_accvouchers (company database): the voucher screens (manual voucher / journal, daily expense,
-- customer receipt with FIFO bill allocation).
--   GET_DAYBOOKS_AND_LEDGERS  two result sets: 0 the daybooks (DaybookId, DaybookName, DaybookType,
--                             LinkedAcCode), 1 the active ledgers (AcCode, AcName, and AccCode /
--                             AccountName as the voucher window's ledger box names them, GroupName),
--                             cash and bank ledgers first.
--   GET_NEXT_VOUCHER_NO       Prefix, Year: NextVoucherNo, the next free number of the series
--                             Prefix-Year-0001 (read only; SAVE_VOUCHER takes the number).
--   SAVE_VOUCHER              the voucher and its Details[] lines (AcCode, DrAmount, CrAmount,
--                             Narration), and the receipt's Allocations[] (SalesId, BillInvoiceNo,
--                             AllocatedAmount) as sent; answers Status 'SUCCESS', Message, VoucherNo,
--                             VoucherId. A number of a Prefix-Year-NNNN series that is already taken
--                             is replaced by the next free one (the screens show the number returned).
--                             Refused (error, in one transaction): no number, no lines, an unknown
--                             ledger, a negative amount, a zero or unbalanced voucher, a number
--                             outside a series already used by a voucher of the same type.
--   GET_EXPENSE_HEADS         active ledgers of the EXPENSE groups outside PURCHASE ACCOUNTS (E5110).
--   GET_CUSTOMERS_WITH_DUE    parties with sales bills still outstanding: AcCode, DisplayName, TotalDue.
--   GET_CUSTOMER_OUTSTANDING_BILLS  CustomerId: the party's outstanding sales bills, oldest first
--                             (SalesId, BillInvoiceNo, BillDate, OriginalAmount, SettledAmount,
--                             OutstandingAmount). A bill is a SALES voucher (SourceType 'SALES',
--                             SourceId = SalesId); its amount is the party's net debit on it, settled
--                             is what receipts allocated to that SalesId.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_accvouchers(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_prefix VARCHAR(20);
    DECLARE v_year VARCHAR(10);
    DECLARE v_series VARCHAR(40);
    DECLARE v_next INT;

    IF v_op = 'GET_DAYBOOKS_AND_LEDGERS' THEN
        SELECT DaybookId, DaybookName, DaybookType, LinkedAcCode
        FROM tbl_Acc_Daybooks
        WHERE IsActive = 1
        ORDER BY SortOrder, DaybookId;

        WITH RECURSIVE cb AS (
            SELECT Gid FROM tbl_Acc_Groups WHERE Gid IN ('A1110', 'A1120')
            UNION
            SELECT g.Gid FROM tbl_Acc_Groups g JOIN cb ON g.ParentId = cb.Gid
        )
        SELECT l.AcCode, l.AcName, l.AcCode AS AccCode, l.AcName AS AccountName,
               CONCAT(l.AcName, ' (', l.AcCode, ')') AS DisplayName, l.Gid, IFNULL(g.Gname, '') AS GroupName,
               l.LedgerType
        FROM tbl_Acc_Ledgers l
        LEFT JOIN tbl_Acc_Groups g ON g.Gid = l.Gid
        WHERE l.IsActive = 1
        ORDER BY IF(l.LedgerType IN ('CASH', 'BANK') OR l.Gid IN (SELECT Gid FROM cb), 0, 1), l.AcName, l.AcCode;

    ELSEIF v_op = 'GET_NEXT_VOUCHER_NO' THEN
        SET v_prefix = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Prefix'), '')));
        SET v_year = TRIM(IFNULL(JSON_VALUE(p_data, '$.Year'), YEAR(CURDATE())));
        SET v_series = CONCAT(v_prefix, '-', v_year, '-');
        SELECT IFNULL(MAX(CAST(SUBSTRING(VoucherNo, CHAR_LENGTH(v_series) + 1) AS UNSIGNED)), 0) + 1 INTO v_next
        FROM tbl_Acc_Vouchers
        WHERE LEFT(VoucherNo, CHAR_LENGTH(v_series)) = v_series
          AND SUBSTRING(VoucherNo, CHAR_LENGTH(v_series) + 1) REGEXP '^[0-9]+$';
        SELECT CONCAT(v_series, LPAD(v_next, 4, '0')) AS NextVoucherNo;

    ELSEIF v_op = 'SAVE_VOUCHER' THEN
        BEGIN
            DECLARE v_no VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.VoucherNo'), ''));
            DECLARE v_type VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.VoucherType'), '')));
            DECLARE v_date DATE DEFAULT IFNULL(CAST(LEFT(JSON_VALUE(p_data, '$.VoucherDate'), 10) AS DATE), CURDATE());
            DECLARE v_lines INT;
            DECLARE v_dr DECIMAL(16,2);
            DECLARE v_cr DECIMAL(16,2);
            DECLARE v_neg INT;
            DECLARE v_unknown VARCHAR(500);
            DECLARE v_id BIGINT;
            DECLARE v_msg VARCHAR(500);
            DECLARE EXIT HANDLER FOR SQLEXCEPTION
            BEGIN
                ROLLBACK;
                RESIGNAL;
            END;

            IF v_type = '' THEN
                SET v_type = 'JOURNAL';
            END IF;
            IF v_no = '' THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Please enter a valid Voucher Number.';
            END IF;

            SELECT COUNT(*), IFNULL(SUM(d.DrAmount), 0), IFNULL(SUM(d.CrAmount), 0),
                   IFNULL(SUM(d.DrAmount < 0 OR d.CrAmount < 0), 0),
                   GROUP_CONCAT(DISTINCT IF(l.AcCode IS NULL, IF(IFNULL(d.AcCode, '') = '', '(blank)', d.AcCode), NULL)
                                SEPARATOR ', ')
              INTO v_lines, v_dr, v_cr, v_neg, v_unknown
            FROM JSON_TABLE(p_data, '$.Details[*]' COLUMNS (
                     AcCode VARCHAR(30) PATH '$.AcCode',
                     DrAmount DECIMAL(16,2) PATH '$.DrAmount' DEFAULT '0' ON EMPTY,
                     CrAmount DECIMAL(16,2) PATH '$.CrAmount' DEFAULT '0' ON EMPTY)) d
            LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = TRIM(d.AcCode);

            IF v_lines = 0 THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'A voucher needs its debit and credit lines.';
            END IF;
            IF v_unknown IS NOT NULL THEN
                SET v_msg = CONCAT('Unknown ledger account in the voucher: ', v_unknown, '.');
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
            END IF;
            IF v_neg > 0 THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Voucher amounts cannot be negative.';
            END IF;
            IF v_dr = 0 THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Please enter a valid Voucher Amount greater than 0.';
            END IF;
            IF v_dr <> v_cr THEN
                SET v_msg = CONCAT('Voucher is not balanced: debits ', FORMAT(v_dr, 2), ' and credits ', FORMAT(v_cr, 2), '.');
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
            END IF;

            START TRANSACTION;

            IF EXISTS (SELECT 1 FROM tbl_Acc_Vouchers WHERE VoucherNo = v_no AND VoucherType = v_type) THEN
                IF v_no REGEXP '^[A-Z]+-[0-9]{4}-[0-9]+$' THEN
                    SET v_series = LEFT(v_no, CHAR_LENGTH(v_no) - CHAR_LENGTH(SUBSTRING_INDEX(v_no, '-', -1)));
                    SELECT IFNULL(MAX(CAST(SUBSTRING(VoucherNo, CHAR_LENGTH(v_series) + 1) AS UNSIGNED)), 0) + 1 INTO v_next
                    FROM tbl_Acc_Vouchers
                    WHERE LEFT(VoucherNo, CHAR_LENGTH(v_series)) = v_series
                      AND SUBSTRING(VoucherNo, CHAR_LENGTH(v_series) + 1) REGEXP '^[0-9]+$'
                    FOR UPDATE;
                    SET v_no = CONCAT(v_series, LPAD(v_next, 4, '0'));
                ELSE
                    SET v_msg = CONCAT('Voucher number ''', v_no, ''' is already used.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
            END IF;

            INSERT INTO tbl_Acc_Vouchers
                (BranchId, DaybookId, VoucherNo, VoucherType, VoucherDate, RefNo, RefDate, Narration, Amount, CreatedBy)
            VALUES
                (IFNULL(JSON_VALUE(p_data, '$.BranchId'), 0),
                 IFNULL(JSON_VALUE(p_data, '$.DaybookId'), 0),
                 v_no, v_type, v_date,
                 TRIM(IFNULL(JSON_VALUE(p_data, '$.RefNo'), '')),
                 CAST(LEFT(NULLIF(TRIM(JSON_VALUE(p_data, '$.RefDate')), ''), 10) AS DATE),
                 TRIM(IFNULL(JSON_VALUE(p_data, '$.Narration'), '')),
                 IFNULL(JSON_VALUE(p_data, '$.Amount'), v_dr),
                 TRIM(IFNULL(JSON_VALUE(p_data, '$.CreatedBy'), '')));
            SET v_id = LAST_INSERT_ID();

            INSERT INTO tbl_Acc_Voucher_Lines (VoucherId, `LineNo`, AcCode, DrAmount, CrAmount, Narration)
            SELECT v_id, d.ln, TRIM(d.AcCode), d.DrAmount, d.CrAmount, TRIM(IFNULL(d.Narration, ''))
            FROM JSON_TABLE(p_data, '$.Details[*]' COLUMNS (
                     ln FOR ORDINALITY,
                     AcCode VARCHAR(30) PATH '$.AcCode',
                     DrAmount DECIMAL(16,2) PATH '$.DrAmount' DEFAULT '0' ON EMPTY,
                     CrAmount DECIMAL(16,2) PATH '$.CrAmount' DEFAULT '0' ON EMPTY,
                     Narration VARCHAR(1000) PATH '$.Narration')) d;

            INSERT INTO tbl_Acc_Bill_Allocations (VoucherId, SalesId, BillInvoiceNo, AllocatedAmount)
            SELECT v_id, a.SalesId, TRIM(IFNULL(a.BillInvoiceNo, '')), a.AllocatedAmount
            FROM JSON_TABLE(p_data, '$.Allocations[*]' COLUMNS (
                     SalesId BIGINT PATH '$.SalesId',
                     BillInvoiceNo VARCHAR(100) PATH '$.BillInvoiceNo',
                     AllocatedAmount DECIMAL(16,2) PATH '$.AllocatedAmount' DEFAULT '0' ON EMPTY)) a
            WHERE a.SalesId IS NOT NULL;

            COMMIT;

            SELECT 'SUCCESS' AS Status, CONCAT('Voucher ', v_no, ' saved.') AS Message, v_no AS VoucherNo,
                   v_id AS VoucherId;
        END;

    ELSEIF v_op = 'GET_EXPENSE_HEADS' THEN
        WITH RECURSIVE pur AS (
            SELECT Gid FROM tbl_Acc_Groups WHERE Gid = 'E5110'
            UNION
            SELECT g.Gid FROM tbl_Acc_Groups g JOIN pur ON g.ParentId = pur.Gid
        )
        SELECT l.AcCode, l.AcName, CONCAT(l.AcName, ' (', l.AcCode, ')') AS DisplayName, l.Gid, g.Gname AS GroupName
        FROM tbl_Acc_Ledgers l
        JOIN tbl_Acc_Groups g ON g.Gid = l.Gid
        WHERE g.Category = 'EXPENSE' AND l.IsActive = 1 AND l.Gid NOT IN (SELECT Gid FROM pur)
        ORDER BY l.AcName, l.AcCode;

    ELSEIF v_op IN ('GET_CUSTOMERS_WITH_DUE', 'GET_CUSTOMER_OUTSTANDING_BILLS') THEN
        BEGIN
            DECLARE v_party VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.CustomerId'), ''));

            DROP TEMPORARY TABLE IF EXISTS tmp_acc_bills;
            CREATE TEMPORARY TABLE tmp_acc_bills AS
            SELECT b.AcCode, b.SalesId, b.BillInvoiceNo, b.VoucherDate, b.VoucherId, b.OriginalAmount,
                   IFNULL((SELECT SUM(a.AllocatedAmount) FROM tbl_Acc_Bill_Allocations a WHERE a.SalesId = b.SalesId), 0)
                       AS SettledAmount
            FROM (SELECT l.AcCode, v.SourceId AS SalesId, IF(v.RefNo = '', v.VoucherNo, v.RefNo) AS BillInvoiceNo,
                         v.VoucherDate, v.VoucherId, SUM(l.DrAmount - l.CrAmount) AS OriginalAmount
                  FROM tbl_Acc_Vouchers v
                  JOIN tbl_Acc_Voucher_Lines l ON l.VoucherId = v.VoucherId
                  JOIN tbl_Acc_Ledgers p ON p.AcCode = l.AcCode
                  WHERE v.SourceType = 'SALES' AND v.SourceId IS NOT NULL
                    AND p.LedgerType NOT IN ('CASH', 'BANK', 'GENERAL')
                    AND (v_op = 'GET_CUSTOMERS_WITH_DUE' OR l.AcCode = v_party)
                  GROUP BY l.AcCode, v.VoucherId, v.SourceId, v.RefNo, v.VoucherNo, v.VoucherDate) b
            WHERE b.OriginalAmount > 0;

            IF v_op = 'GET_CUSTOMERS_WITH_DUE' THEN
                SELECT p.AcCode, p.AcName, p.Mobile,
                       CONCAT(p.AcName, IF(p.Mobile = '', '', CONCAT(' - ', p.Mobile)), ' (', p.AcCode, ')  DUE: ',
                              FORMAT(SUM(t.OriginalAmount - t.SettledAmount), 2)) AS DisplayName,
                       SUM(t.OriginalAmount - t.SettledAmount) AS TotalDue
                FROM tmp_acc_bills t
                JOIN tbl_Acc_Ledgers p ON p.AcCode = t.AcCode
                WHERE t.OriginalAmount - t.SettledAmount > 0
                GROUP BY p.AcCode, p.AcName, p.Mobile
                ORDER BY p.AcName, p.AcCode;
            ELSE
                SELECT t.SalesId, t.BillInvoiceNo, DATE_FORMAT(t.VoucherDate, '%d-%m-%Y') AS BillDate,
                       t.OriginalAmount, t.SettledAmount, t.OriginalAmount - t.SettledAmount AS OutstandingAmount
                FROM tmp_acc_bills t
                WHERE t.OriginalAmount - t.SettledAmount > 0
                ORDER BY t.VoucherDate, t.VoucherId;
            END IF;

            DROP TEMPORARY TABLE IF EXISTS tmp_acc_bills;
        END;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_accvouchers: unknown OpMode';
    END IF;
END$$
DELIMITER ;

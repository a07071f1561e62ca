-- sp_Accbook (company database): the cash book and the journal book, read from the voucher lines.
-- Cash and bank accounts are the ledgers of type CASH / BANK and those under CASH-IN-HAND (A1110)
-- or BANK ACCOUNTS (A1120).
--   GET_ACCOUNTS  the active cash and bank accounts: AcCode, AcName, DisplayName.
--   STATEMENT     FromDate, ToDate, AcCode ('' = every cash and bank account): two result sets,
--                 0 NetOpeningBalance (the accounts' opening Dr - Cr plus their postings before
--                 FromDate), 1 every line of the vouchers that move those accounts in the period,
--                 grouped by voucher, IsCashBankAc = 1 on the lines of those accounts.
--   JOURNAL_BOOK  FromDate, ToDate: two result sets, 0 OpeningBalance (0: journals balance), 1 the
--                 lines of the JOURNAL vouchers of the period.
-- Statement lines: VoucherId, Sno, ID, TRdate (dd-mm-yyyy text), VoucherNo, VoucherType, Refno,
-- AcCode, AccHead, Narration, Debit, Credit, DaybookName.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Accbook(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_from DATE DEFAULT IFNULL(CAST(LEFT(JSON_VALUE(p_data, '$.FromDate'), 10) AS DATE), '1900-01-01');
    DECLARE v_to DATE DEFAULT IFNULL(CAST(LEFT(JSON_VALUE(p_data, '$.ToDate'), 10) AS DATE), '9999-12-31');
    DECLARE v_code VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.AcCode'), ''));

    IF v_op IN ('GET_ACCOUNTS', 'STATEMENT') THEN
        DROP TEMPORARY TABLE IF EXISTS tmp_acc_cashbank;
        CREATE TEMPORARY TABLE tmp_acc_cashbank (AcCode VARCHAR(30) NOT NULL PRIMARY KEY);
        IF v_op = 'STATEMENT' AND v_code <> '' THEN
            INSERT INTO tmp_acc_cashbank (AcCode) VALUES (v_code);
        ELSE
            INSERT INTO tmp_acc_cashbank (AcCode)
            WITH RECURSIVE cb AS (
                SELECT Gid FROM tbl_Acc_Groups WHERE Gid IN ('A1110', 'A1120')
                UNION
                SELECT g.Gid FROM tbl_Acc_Groups g JOIN cb ON g.ParentId = cb.Gid
            )
            SELECT AcCode FROM tbl_Acc_Ledgers
            WHERE IsActive = 1 AND (LedgerType IN ('CASH', 'BANK') OR Gid IN (SELECT Gid FROM cb));
        END IF;

        IF v_op = 'GET_ACCOUNTS' THEN
            SELECT l.AcCode, l.AcName, CONCAT(l.AcName, ' (', l.AcCode, ')') AS DisplayName
            FROM tbl_Acc_Ledgers l
            JOIN tmp_acc_cashbank c ON c.AcCode = l.AcCode
            ORDER BY IF(l.LedgerType = 'CASH', 0, 1), l.AcName, l.AcCode;
        ELSE
            SELECT IFNULL((SELECT SUM(l.OpeningDr - l.OpeningCr)
                           FROM tbl_Acc_Ledgers l JOIN tmp_acc_cashbank c ON c.AcCode = l.AcCode), 0)
                 + IFNULL((SELECT SUM(vl.DrAmount - vl.CrAmount)
                           FROM tbl_Acc_Voucher_Lines vl
                           JOIN tmp_acc_cashbank c ON c.AcCode = vl.AcCode
                           JOIN tbl_Acc_Vouchers v ON v.VoucherId = vl.VoucherId
                           WHERE v.VoucherDate < v_from), 0) AS NetOpeningBalance;

            SELECT v.VoucherId, 0 AS Sno, CAST(v.VoucherId AS CHAR) AS ID, DATE_FORMAT(v.VoucherDate, '%d-%m-%Y') AS TRdate,
                   v.VoucherNo, v.VoucherType, v.RefNo AS Refno, vl.AcCode, IFNULL(a.AcName, vl.AcCode) AS AccHead,
                   IF(vl.Narration = '', v.Narration, vl.Narration) AS Narration, vl.DrAmount AS Debit,
                   vl.CrAmount AS Credit, IF(c.AcCode IS NULL, 0, 1) AS IsCashBankAc, IFNULL(d.DaybookName, '') AS DaybookName
            FROM tbl_Acc_Vouchers v
            JOIN tbl_Acc_Voucher_Lines vl ON vl.VoucherId = v.VoucherId
            LEFT JOIN tbl_Acc_Ledgers a ON a.AcCode = vl.AcCode
            LEFT JOIN tmp_acc_cashbank c ON c.AcCode = vl.AcCode
            LEFT JOIN tbl_Acc_Daybooks d ON d.DaybookId = v.DaybookId
            WHERE v.VoucherDate BETWEEN v_from AND v_to
              AND v.VoucherId IN (SELECT x.VoucherId FROM tbl_Acc_Voucher_Lines x
                                  JOIN tmp_acc_cashbank cx ON cx.AcCode = x.AcCode)
            ORDER BY v.VoucherDate, v.VoucherId, vl.`LineNo`, vl.LineId;
        END IF;

        DROP TEMPORARY TABLE IF EXISTS tmp_acc_cashbank;

    ELSEIF v_op = 'JOURNAL_BOOK' THEN
        SELECT 0.00 AS OpeningBalance;

        SELECT v.VoucherId, 0 AS Sno, CAST(v.VoucherId AS CHAR) AS ID, DATE_FORMAT(v.VoucherDate, '%d-%m-%Y') AS TRdate,
               v.VoucherNo, v.VoucherType, v.RefNo AS Refno, vl.AcCode, IFNULL(a.AcName, vl.AcCode) AS AccHead,
               IF(vl.Narration = '', v.Narration, vl.Narration) AS Narration, vl.DrAmount AS Debit,
               vl.CrAmount AS Credit, IFNULL(d.DaybookName, '') AS DaybookName
        FROM tbl_Acc_Vouchers v
        JOIN tbl_Acc_Voucher_Lines vl ON vl.VoucherId = v.VoucherId
        LEFT JOIN tbl_Acc_Ledgers a ON a.AcCode = vl.AcCode
        LEFT JOIN tbl_Acc_Daybooks d ON d.DaybookId = v.DaybookId
        WHERE v.VoucherType = 'JOURNAL' AND v.VoucherDate BETWEEN v_from AND v_to
        ORDER BY v.VoucherDate, v.VoucherId, vl.`LineNo`, vl.LineId;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Accbook: unknown OpMode';
    END IF;
END$$
DELIMITER ;

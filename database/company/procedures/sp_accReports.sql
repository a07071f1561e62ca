-- sp_accReports (company database): the daybook, the ledger statement and the quick supplier
-- ledger of the purchase screens.
--   DAYBOOK_LIST          the active daybooks: DaybookId, DaybookName, DaybookType, LinkedAcCode.
--   DAYBOOK_REPORT        FromDate, ToDate, DaybookId (0 = every voucher): two result sets,
--                         0 OpeningBalance (the opening Dr - Cr of the book's linked cash / bank
--                         ledger - of every book's for 0 - plus its postings before FromDate),
--                         1 every line of the book's vouchers in the period, grouped by voucher.
--   LEDGER_ACCOUNTS_LIST  the active ledgers: AcCode, AcName, DisplayName, GroupName.
--   LEDGER_STATEMENT      AcCode, FromDate, ToDate: two result sets, 0 NetOpeningBalance (opening
--                         Dr - Cr plus postings before FromDate), 1 the ledger's lines in the
--                         period, AccHead naming the other accounts of the voucher.
--   QUICK_LEDGER_LOOKUP   Mobile: the ledger with that mobile number (a supplier first).
--   QUICK_LEDGER_SAVE     AcName, Mobile, address, StateCode, PassbookImage, BranchId: updates the
--                         supplier with that mobile number, or creates a supplier (SUNDRY
--                         CREDITORS, code SUP00001 onwards); answers Status, AcCode.
-- Statement lines: VoucherId, Sno, ID, TRdate (dd-mm-yyyy text), VoucherNo, VoucherType, Refno,
-- AcCode, AccHead, Narration, Debit, Credit, DaybookName.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_accReports(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_from DATE DEFAULT IFNULL(CAST(LEFT(JSON_VALUE(p_data, '$.FromDate'), 10) AS DATE), '1900-01-01');
    DECLARE v_to DATE DEFAULT IFNULL(CAST(LEFT(JSON_VALUE(p_data, '$.ToDate'), 10) AS DATE), '9999-12-31');
    DECLARE v_code VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.AcCode'), ''));
    DECLARE v_book INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.DaybookId'), 0);
    DECLARE v_mobile VARCHAR(20) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.Mobile'), ''));
    DECLARE v_next INT;

    IF v_op = 'DAYBOOK_LIST' THEN
        SELECT DaybookId, DaybookName, DaybookType, LinkedAcCode
        FROM tbl_Acc_Daybooks
        WHERE IsActive = 1
        ORDER BY SortOrder, DaybookId;

    ELSEIF v_op = 'DAYBOOK_REPORT' THEN
        SELECT IFNULL((SELECT SUM(l.OpeningDr - l.OpeningCr) FROM tbl_Acc_Ledgers l
                       WHERE l.AcCode IN (SELECT d.LinkedAcCode FROM tbl_Acc_Daybooks d
                                          WHERE d.LinkedAcCode <> '' AND (v_book = 0 OR d.DaybookId = v_book))), 0)
             + IFNULL((SELECT SUM(vl.DrAmount - vl.CrAmount)
                       FROM tbl_Acc_Voucher_Lines vl
                       JOIN tbl_Acc_Vouchers v ON v.VoucherId = vl.VoucherId
                       WHERE v.VoucherDate < v_from
                         AND vl.AcCode IN (SELECT d.LinkedAcCode FROM tbl_Acc_Daybooks d
                                           WHERE d.LinkedAcCode <> '' AND (v_book = 0 OR d.DaybookId = v_book))), 0)
               AS OpeningBalance;

        SELECT v.VoucherId, 0 AS Sno, CAST(v.VoucherId AS CHAR) AS ID, DATE_FORMAT(v.VoucherDate, '%d-%m-%Y') AS TRdate,
               v.VoucherNo, v.VoucherType, v.RefNo AS Refno, vl.AcCode, IFNULL(a.AcName, vl.AcCode) AS AccHead,
               IF(vl.Narration = '', v.Narration, vl.Narration) AS Narration, vl.DrAmount AS Debit,
               vl.CrAmount AS Credit, v.DaybookId, IFNULL(d.DaybookName, '') AS DaybookName
        FROM tbl_Acc_Vouchers v
        JOIN tbl_Acc_Voucher_Lines vl ON vl.VoucherId = v.VoucherId
        LEFT JOIN tbl_Acc_Ledgers a ON a.AcCode = vl.AcCode
        LEFT JOIN tbl_Acc_Daybooks d ON d.DaybookId = v.DaybookId
        WHERE v.VoucherDate BETWEEN v_from AND v_to AND (v_book = 0 OR v.DaybookId = v_book)
        ORDER BY v.VoucherDate, v.VoucherId, vl.`LineNo`, vl.LineId;

    ELSEIF v_op = 'LEDGER_ACCOUNTS_LIST' THEN
        SELECT l.AcCode, l.AcName, CONCAT(l.AcName, ' (', l.AcCode, ')') AS DisplayName, IFNULL(g.Gname, '') AS GroupName
        FROM tbl_Acc_Ledgers l
        LEFT JOIN tbl_Acc_Groups g ON g.Gid = l.Gid
        WHERE l.IsActive = 1
        ORDER BY l.AcName, l.AcCode;

    ELSEIF v_op = 'LEDGER_STATEMENT' THEN
        SELECT IFNULL((SELECT OpeningDr - OpeningCr FROM tbl_Acc_Ledgers WHERE AcCode = v_code), 0)
             + IFNULL((SELECT SUM(vl.DrAmount - vl.CrAmount)
                       FROM tbl_Acc_Voucher_Lines vl
                       JOIN tbl_Acc_Vouchers v ON v.VoucherId = vl.VoucherId
                       WHERE vl.AcCode = v_code AND v.VoucherDate < v_from), 0) AS NetOpeningBalance;

        SELECT v.VoucherId, 0 AS Sno, CAST(v.VoucherId AS CHAR) AS ID, DATE_FORMAT(v.VoucherDate, '%d-%m-%Y') AS TRdate,
               v.VoucherNo, v.VoucherType, v.RefNo AS Refno, vl.AcCode,
               IFNULL((SELECT GROUP_CONCAT(DISTINCT IFNULL(oa.AcName, o.AcCode) ORDER BY o.`LineNo` SEPARATOR ', ')
                       FROM tbl_Acc_Voucher_Lines o
                       LEFT JOIN tbl_Acc_Ledgers oa ON oa.AcCode = o.AcCode
                       WHERE o.VoucherId = v.VoucherId AND o.AcCode <> v_code), '') AS AccHead,
               IF(vl.Narration = '', v.Narration, vl.Narration) AS Narration, vl.DrAmount AS Debit,
               vl.CrAmount AS Credit, IFNULL(d.DaybookName, '') AS DaybookName
        FROM tbl_Acc_Vouchers v
        JOIN tbl_Acc_Voucher_Lines vl ON vl.VoucherId = v.VoucherId
        LEFT JOIN tbl_Acc_Daybooks d ON d.DaybookId = v.DaybookId
        WHERE vl.AcCode = v_code AND v.VoucherDate BETWEEN v_from AND v_to
        ORDER BY v.VoucherDate, v.VoucherId, vl.`LineNo`, vl.LineId;

    ELSEIF v_op = 'QUICK_LEDGER_LOOKUP' THEN
        SELECT AcCode, AcName, Address1, Address2, Post, Pin, District, State, StateCode, Mobile, PassbookImage, LedgerType
        FROM tbl_Acc_Ledgers
        WHERE Mobile = v_mobile AND v_mobile <> ''
        ORDER BY IF(LedgerType = 'SUPPLIER', 0, 1), IsActive DESC, AcCode
        LIMIT 1;

    ELSEIF v_op = 'QUICK_LEDGER_SAVE' THEN
        BEGIN
            DECLARE v_name VARCHAR(200) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.AcName'), '')));
            DECLARE v_found VARCHAR(30);

            IF v_name = '' THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Please enter Ledger Name.';
            END IF;

            IF v_mobile <> '' THEN
                SET v_found = (SELECT AcCode FROM tbl_Acc_Ledgers
                               WHERE Mobile = v_mobile AND LedgerType = 'SUPPLIER' ORDER BY AcCode LIMIT 1);
            END IF;

            IF v_found IS NOT NULL THEN
                UPDATE tbl_Acc_Ledgers
                SET AcName = v_name,
                    Address1 = TRIM(IFNULL(JSON_VALUE(p_data, '$.Address1'), '')),
                    Address2 = TRIM(IFNULL(JSON_VALUE(p_data, '$.Address2'), '')),
                    Post = TRIM(IFNULL(JSON_VALUE(p_data, '$.Post'), '')),
                    Pin = TRIM(IFNULL(JSON_VALUE(p_data, '$.Pin'), '')),
                    District = TRIM(IFNULL(JSON_VALUE(p_data, '$.District'), '')),
                    State = TRIM(IFNULL(JSON_VALUE(p_data, '$.State'), '')),
                    StateCode = TRIM(IFNULL(JSON_VALUE(p_data, '$.StateCode'), '')),
                    PassbookImage = IF(IFNULL(JSON_VALUE(p_data, '$.PassbookImage'), '') = '', PassbookImage,
                                       JSON_VALUE(p_data, '$.PassbookImage')),
                    IsActive = 1
                WHERE AcCode = v_found;
            ELSE
                SELECT IFNULL(MAX(CAST(SUBSTRING(AcCode, 4) AS UNSIGNED)), 0) + 1 INTO v_next
                FROM tbl_Acc_Ledgers
                WHERE AcCode LIKE 'SUP%' AND SUBSTRING(AcCode, 4) REGEXP '^[0-9]+$';
                SET v_found = CONCAT('SUP', LPAD(v_next, 5, '0'));
                INSERT INTO tbl_Acc_Ledgers
                    (AcCode, AcName, Gid, TradeName, LegalName, Mobile, Address1, Address2, Post, Pin, District, State,
                     StateCode, LedgerType, BranchId, IsActive, PassbookImage)
                VALUES
                    (v_found, v_name, 'L2110', v_name, v_name, v_mobile,
                     TRIM(IFNULL(JSON_VALUE(p_data, '$.Address1'), '')),
                     TRIM(IFNULL(JSON_VALUE(p_data, '$.Address2'), '')),
                     TRIM(IFNULL(JSON_VALUE(p_data, '$.Post'), '')),
                     TRIM(IFNULL(JSON_VALUE(p_data, '$.Pin'), '')),
                     TRIM(IFNULL(JSON_VALUE(p_data, '$.District'), '')),
                     TRIM(IFNULL(JSON_VALUE(p_data, '$.State'), '')),
                     TRIM(IFNULL(JSON_VALUE(p_data, '$.StateCode'), '')),
                     'SUPPLIER',
                     NULLIF(JSON_VALUE(p_data, '$.BranchId'), '0'),
                     1,
                     JSON_VALUE(p_data, '$.PassbookImage'));
            END IF;

            SELECT 'SUCCESS' AS Status, v_found AS AcCode;
        END;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_accReports: unknown OpMode';
    END IF;
END$$
DELIMITER ;

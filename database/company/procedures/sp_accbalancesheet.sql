-- sp_accbalancesheet (company database): opening and closing balances of every ledger.
--   OPENING_BALANCE  AcCode, AcName, GroupName, OpeningDr, OpeningCr (the ledger's money opening) and
--                    OpGold, OpSilver (its metal opening, grams).
--   SAVE_OPENING     Records[] (AcCode, OpeningDr, OpeningCr, OpGold, OpSilver): the money opening goes
--                    to the ledger, the metal opening to tbl_Acc_Opening_Balances; answers Status,
--                    Message.
--   CLOSING_BALANCE  AsOnDate: per ledger OpeningBalance (Dr - Cr), TotalDebit / TotalCredit of the
--                    voucher lines up to that date, ClosingBalance, and ClosingGold / ClosingSilver
--                    (metal opening plus the lines' GoldWt / SilverWt).
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_accbalancesheet(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_ason DATE DEFAULT IFNULL(CAST(LEFT(JSON_VALUE(p_data, '$.AsOnDate'), 10) AS DATE), CURDATE());

    IF v_op = 'OPENING_BALANCE' THEN
        SELECT l.AcCode, l.AcName, IFNULL(g.Gname, '') AS GroupName, l.OpeningDr, l.OpeningCr,
               IFNULL(o.OpGold, 0) AS OpGold, IFNULL(o.OpSilver, 0) AS OpSilver
        FROM tbl_Acc_Ledgers l
        LEFT JOIN tbl_Acc_Groups g ON g.Gid = l.Gid
        LEFT JOIN tbl_Acc_Opening_Balances o ON o.AcCode = l.AcCode
        ORDER BY g.SortOrder, l.AcName, l.AcCode;

    ELSEIF v_op = 'SAVE_OPENING' THEN
        BEGIN
            DECLARE EXIT HANDLER FOR SQLEXCEPTION
            BEGIN
                ROLLBACK;
                RESIGNAL;
            END;

            START TRANSACTION;

            UPDATE tbl_Acc_Ledgers l
            JOIN JSON_TABLE(p_data, '$.Records[*]' COLUMNS (
                     AcCode VARCHAR(30) PATH '$.AcCode',
                     OpeningDr DECIMAL(16,2) PATH '$.OpeningDr' DEFAULT '0' ON EMPTY,
                     OpeningCr DECIMAL(16,2) PATH '$.OpeningCr' DEFAULT '0' ON EMPTY)) r ON r.AcCode = l.AcCode
            SET l.OpeningDr = r.OpeningDr, l.OpeningCr = r.OpeningCr;

            INSERT INTO tbl_Acc_Opening_Balances (AcCode, OpGold, OpSilver)
            SELECT r.AcCode, r.OpGold, r.OpSilver
            FROM JSON_TABLE(p_data, '$.Records[*]' COLUMNS (
                     AcCode VARCHAR(30) PATH '$.AcCode',
                     OpGold DECIMAL(14,3) PATH '$.OpGold' DEFAULT '0' ON EMPTY,
                     OpSilver DECIMAL(14,3) PATH '$.OpSilver' DEFAULT '0' ON EMPTY)) r
            JOIN tbl_Acc_Ledgers l ON l.AcCode = r.AcCode
            ON DUPLICATE KEY UPDATE OpGold = VALUES(OpGold), OpSilver = VALUES(OpSilver);

            COMMIT;
            SELECT 'SUCCESS' AS Status, 'Opening balances saved successfully!' AS Message;
        END;

    ELSEIF v_op = 'CLOSING_BALANCE' THEN
        SELECT l.AcCode, l.AcName, IFNULL(g.Gname, '') AS GroupName,
               l.OpeningDr - l.OpeningCr AS OpeningBalance,
               IFNULL(t.TotalDebit, 0) AS TotalDebit, IFNULL(t.TotalCredit, 0) AS TotalCredit,
               l.OpeningDr - l.OpeningCr + IFNULL(t.TotalDebit, 0) - IFNULL(t.TotalCredit, 0) AS ClosingBalance,
               IFNULL(o.OpGold, 0) + IFNULL(t.GoldWt, 0) AS ClosingGold,
               IFNULL(o.OpSilver, 0) + IFNULL(t.SilverWt, 0) AS ClosingSilver
        FROM tbl_Acc_Ledgers l
        LEFT JOIN tbl_Acc_Groups g ON g.Gid = l.Gid
        LEFT JOIN tbl_Acc_Opening_Balances o ON o.AcCode = l.AcCode
        LEFT JOIN (SELECT vl.AcCode, SUM(vl.DrAmount) AS TotalDebit, SUM(vl.CrAmount) AS TotalCredit,
                          SUM(vl.GoldWt) AS GoldWt, SUM(vl.SilverWt) AS SilverWt
                   FROM tbl_Acc_Voucher_Lines vl
                   JOIN tbl_Acc_Vouchers v ON v.VoucherId = vl.VoucherId
                   WHERE v.VoucherDate <= v_ason
                   GROUP BY vl.AcCode) t ON t.AcCode = l.AcCode
        ORDER BY g.SortOrder, l.AcName, l.AcCode;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_accbalancesheet: unknown OpMode';
    END IF;
END$$
DELIMITER ;

-- sp_PurchaseReports_Accounts (company database): the accounts part of sp_PurchaseReports, which
-- hands its BALANCE_SHEET OpMode here (CALL sp_PurchaseReports_Accounts(p_data)).
--   BALANCE_SHEET  ReportType ('SALES' or 'PURCHASE'), FromDate, ToDate, PartyId (an AcCode, '' for
--                  all), PartySearch (part of a party name, used when PartyId is ''), OverdueFilter
--                  ('ALL', 'OVERDUE', or 'ONTIME' / 'ON-TIME' / 'ON TIME'): one row per bill dated in
--                  the period with money still due: AcCode, AcName, Mobile, BillInvoiceNo, BillDate,
--                  CreditDays, DueDate, BillAmount, SettledAmount, Amount (still due), OverdueDays,
--                  IsOverdue (1 when the due date, bill date + the party's CreditDays, is past) and
--                  Status ('OVERDUE' / 'ON TIME').
-- A SALES bill is a SALES voucher (SourceType 'SALES', SourceId = SalesId): the party's net debit on
-- it, settled by what customer receipts allocated to that SalesId. A PURCHASE bill is a PURCHASE
-- voucher (SourceType 'PURCHASE'): the party's net credit on it, settled oldest bill first by the
-- party's net debit on its other vouchers (payments, returns).
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_PurchaseReports_Accounts(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_type VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.ReportType'), 'SALES')));
    DECLARE v_from DATE DEFAULT IFNULL(CAST(LEFT(JSON_VALUE(p_data, '$.FromDate'), 10) AS DATE), '1900-01-01');
    DECLARE v_to DATE DEFAULT IFNULL(CAST(LEFT(JSON_VALUE(p_data, '$.ToDate'), 10) AS DATE), '9999-12-31');
    DECLARE v_party VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.PartyId'), ''));
    DECLARE v_search VARCHAR(200) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.PartySearch'), ''));
    DECLARE v_filter VARCHAR(20) DEFAULT REPLACE(REPLACE(UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OverdueFilter'), 'ALL'))), '-', ''), ' ', '');

    IF v_op <> 'BALANCE_SHEET' THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_PurchaseReports_Accounts: unknown OpMode';
    END IF;

    -- Every bill of the chosen parties (all dates, so earlier bills take payments first).
    DROP TEMPORARY TABLE IF EXISTS tmp_acc_dues;
    CREATE TEMPORARY TABLE tmp_acc_dues AS
    SELECT l.AcCode, v.VoucherId, v.SourceId, v.VoucherDate AS BillDate,
           IF(v.RefNo = '', v.VoucherNo, v.RefNo) AS BillInvoiceNo,
           SUM(IF(v_type = 'PURCHASE', l.CrAmount - l.DrAmount, l.DrAmount - l.CrAmount)) AS BillAmount,
           CAST(0 AS DECIMAL(16,2)) AS SettledAmount
    FROM tbl_Acc_Vouchers v
    JOIN tbl_Acc_Voucher_Lines l ON l.VoucherId = v.VoucherId
    JOIN tbl_Acc_Ledgers p ON p.AcCode = l.AcCode
    WHERE v.SourceType = IF(v_type = 'PURCHASE', 'PURCHASE', 'SALES')
      AND p.LedgerType NOT IN ('CASH', 'BANK', 'GENERAL')
      AND (v_party = '' OR p.AcCode = v_party)
      AND (v_party <> '' OR v_search = '' OR p.AcName LIKE CONCAT('%', v_search, '%'))
    GROUP BY l.AcCode, v.VoucherId, v.SourceId, v.VoucherDate, v.RefNo, v.VoucherNo
    HAVING BillAmount > 0;

    IF v_type = 'PURCHASE' THEN
        UPDATE tmp_acc_dues t
        JOIN (SELECT b.VoucherId,
                     LEAST(b.BillAmount, GREATEST(0, IFNULL(pd.Paid, 0)
                         - (SUM(b.BillAmount) OVER (PARTITION BY b.AcCode ORDER BY b.BillDate, b.VoucherId) - b.BillAmount)))
                         AS Settled
              FROM tmp_acc_dues b
              LEFT JOIN (SELECT l.AcCode, SUM(l.DrAmount - l.CrAmount) AS Paid
                         FROM tbl_Acc_Voucher_Lines l
                         JOIN tbl_Acc_Vouchers v ON v.VoucherId = l.VoucherId
                         WHERE v.SourceType <> 'PURCHASE'
                         GROUP BY l.AcCode) pd ON pd.AcCode = b.AcCode) s ON s.VoucherId = t.VoucherId
        SET t.SettledAmount = s.Settled;
    ELSE
        UPDATE tmp_acc_dues t
        JOIN (SELECT SalesId, SUM(AllocatedAmount) AS Settled
              FROM tbl_Acc_Bill_Allocations GROUP BY SalesId) a ON a.SalesId = t.SourceId
        SET t.SettledAmount = a.Settled;
    END IF;

    SELECT x.AcCode, x.AcName, x.Mobile, x.BillInvoiceNo, DATE_FORMAT(x.BillDate, '%d-%m-%Y') AS BillDate,
           x.CreditDays, DATE_FORMAT(x.DueDate, '%d-%m-%Y') AS DueDate, x.BillAmount, x.SettledAmount,
           x.Amount, GREATEST(0, DATEDIFF(CURDATE(), x.DueDate)) AS OverdueDays, x.IsOverdue,
           IF(x.IsOverdue = 1, 'OVERDUE', 'ON TIME') AS Status
    FROM (SELECT t.AcCode, p.AcName, p.Mobile, t.BillInvoiceNo, t.BillDate, p.CreditDays,
                 DATE_ADD(t.BillDate, INTERVAL p.CreditDays DAY) AS DueDate, t.BillAmount, t.SettledAmount,
                 t.BillAmount - t.SettledAmount AS Amount,
                 IF(DATE_ADD(t.BillDate, INTERVAL p.CreditDays DAY) < CURDATE(), 1, 0) AS IsOverdue
          FROM tmp_acc_dues t
          JOIN tbl_Acc_Ledgers p ON p.AcCode = t.AcCode
          WHERE t.BillDate BETWEEN v_from AND v_to AND t.BillAmount - t.SettledAmount > 0) x
    WHERE v_filter NOT IN ('OVERDUE', 'ONTIME')
       OR (v_filter = 'OVERDUE' AND x.IsOverdue = 1)
       OR (v_filter = 'ONTIME' AND x.IsOverdue = 0)
    ORDER BY x.BillDate, x.AcName, x.BillInvoiceNo;

    DROP TEMPORARY TABLE IF EXISTS tmp_acc_dues;
END$$
DELIMITER ;

-- sp_PurchaseReports_Issue (company database): the issue-report and receipt-report OpModes of
-- sp_PurchaseReports, which hands them here with CALL sp_PurchaseReports_Issue(p_data):
-- ISSUE_REPORT, ISSUE_PRINT, ISSUE_EDIT_INFO, ISSUE_DELETE, RECEIPT_REPORT, RECEIPT_DELETE.
-- The issue report lists the issue vouchers (the challans of the Issue and of the Sales screen;
-- their sales are in the sales report) under the names it reads (SalesId is the voucher's IssueId).
-- ISSUE_PRINT prints the voucher SalesId; sent TransType SALES (a sale just saved from the Issue or
-- the Sales screen), it prints the sale SalesId of tbl_Sales as a tax invoice (SALES_PRINT of
-- sp_PurchaseReports_Sales). Deleting a voucher or a receipt takes back its stock rows and tag
-- states.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_PurchaseReports_Issue(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_from DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.FromDate'), ''), '1900-01-01'), 10));
    DECLARE v_to DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.ToDate'), ''), '2999-12-31'), 10));
    DECLARE v_cust VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.CustomerId'), ''));
    DECLARE v_search VARCHAR(200) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.CustomerSearch'), ''));

    IF v_op = 'ISSUE_REPORT' THEN
        SELECT h.IssueId AS SalesId, h.IssueId, h.TransType, h.BillInvoiceNo, h.BillDate, h.BillCategory, h.Purpose,
               h.PartyId AS CustomerId, IFNULL(l.AcName, h.PartyId) AS AcName, IFNULL(l.AcName, h.PartyId) AS CustomerName,
               IFNULL(l.GSTIN, h.BillingGSTIN) AS GSTIN, l.Mobile, l.Email, l.LedgerType, h.BranchId,
               h.TotGrwt, h.TotNtwt, h.TaxableValue, h.TotCgst AS CGSTAmount, h.TotSgst AS SGSTAmount,
               h.TotIgst AS IGSTAmount, h.RoundOff, h.NetAmount AS TotalAmount, h.Remarks
        FROM tbl_Issue_Header h
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = h.PartyId
        WHERE h.BillDate BETWEEN v_from AND v_to
          AND (v_cust = '' OR h.PartyId = v_cust)
          AND (v_search = '' OR l.AcName LIKE CONCAT('%', v_search, '%') OR h.BillInvoiceNo LIKE CONCAT('%', v_search, '%'))
        ORDER BY h.BillDate DESC, h.IssueId DESC;

    ELSEIF v_op = 'ISSUE_PRINT' THEN
        -- 0 the header (TableType SALES prints a tax invoice, else a delivery challan), 1 the lines.
        issue_print: BEGIN
            DECLARE v_id BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.SalesId'), 0);

            IF JSON_VALUE(p_data, '$.TransType') = 'SALES' THEN
                CALL sp_PurchaseReports_Sales(JSON_SET(p_data, '$.OpMode', 'SALES_PRINT'));
                LEAVE issue_print;
            END IF;

            SELECT h.IssueId AS SalesId, h.TransType AS TableType, h.BranchId, IFNULL(b.StateCode, '') AS BranchStateCode,
                   IFNULL(l.AcName, h.PartyId) AS CustomerName,
                   IF(h.BillingAddress <> '', h.BillingAddress,
                      CONCAT_WS(' ', NULLIF(l.Address1, ''), NULLIF(l.Address2, ''), NULLIF(l.District, ''), NULLIF(l.Pin, ''))) AS CustomerAddress,
                   IF(h.BillingGSTIN <> '', h.BillingGSTIN, IFNULL(l.GSTIN, '')) AS CustomerGstin,
                   NULLIF(l.State, '') AS CustomerState, NULLIF(l.StateCode, '') AS CustomerStateCode,
                   h.BillDate, h.BillInvoiceNo, h.BillCategory, h.Purpose,
                   (SELECT d.Rate FROM tbl_Issue_Details d WHERE d.IssueId = h.IssueId ORDER BY d.SlNo LIMIT 1) AS BillRate,
                   h.TaxableValue, h.TotCgst AS CGSTAmount, h.TotSgst AS SGSTAmount, h.TotIgst AS IGSTAmount,
                   h.RoundOff, h.NetAmount AS TotalAmount
            FROM tbl_Issue_Header h
            LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = h.PartyId
            LEFT JOIN tbl_Branches b ON b.BranchId = h.BranchId
            WHERE h.IssueId = v_id;

            SELECT d.SlNo, d.Category AS BillCategory, d.ItemName, d.Barcode, d.Unit, d.Grwt, d.Stwt, d.Dct, d.Ntwt,
                   d.Purity, d.PurityPct AS Touch, d.PureWt AS Pure, d.Rate, d.Schg, d.Dchg AS DiaAmt, d.Mchg, d.OthChg,
                   d.TotalValue AS RowAmount, d.CGSTPer, d.SGSTPer, d.IGSTPer
            FROM tbl_Issue_Details d
            WHERE d.IssueId = v_id
            ORDER BY d.SlNo, d.IssueDetailId;
        END;

    ELSEIF v_op = 'ISSUE_EDIT_INFO' THEN
        SELECT h.IssueId AS SalesId, h.IssueId, h.TransType, h.BillInvoiceNo
        FROM tbl_Issue_Header h
        WHERE h.IssueId = IFNULL(NULLIF(JSON_VALUE(p_data, '$.IssueId'), '0'), IFNULL(JSON_VALUE(p_data, '$.SalesId'), 0))
           OR (h.BillInvoiceNo <> '' AND h.BillInvoiceNo = TRIM(IFNULL(JSON_VALUE(p_data, '$.BillInvoiceNo'), '')))
        LIMIT 1;

    ELSEIF v_op = 'ISSUE_DELETE' THEN
        -- A voucher a receipt has cleared is kept (delete the receipt first).
        BEGIN
            DECLARE v_id BIGINT DEFAULT NULL;
            DECLARE v_no VARCHAR(50);
            DECLARE v_rec VARCHAR(50) DEFAULT NULL;
            DECLARE EXIT HANDLER FOR SQLEXCEPTION
            BEGIN
                ROLLBACK;
                RESIGNAL;
            END;

            SELECT IssueId, BillInvoiceNo INTO v_id, v_no FROM tbl_Issue_Header
            WHERE IssueId = IFNULL(NULLIF(JSON_VALUE(p_data, '$.IssueId'), '0'), IFNULL(JSON_VALUE(p_data, '$.SalesId'), 0));
            IF v_id IS NOT NULL THEN
                SELECT DocumentNo INTO v_rec FROM tbl_Receipt_Header WHERE IssueID = v_id LIMIT 1;
            END IF;

            IF v_id IS NULL THEN
                SELECT 'ERROR' AS Status, 'Issue voucher not found.' AS Message;
            ELSEIF v_rec IS NOT NULL THEN
                SELECT 'ERROR' AS Status,
                       CONCAT('Issue Voucher ', v_no, ' has been received in Receipt ', v_rec, '; delete the receipt first.') AS Message;
            ELSE
                START TRANSACTION;
                UPDATE tbl_Barcode_Stock b
                JOIN tbl_Issue_Details d ON d.Barcode = b.Barcode AND d.IssueId = v_id
                SET b.Status = 'IN_STOCK', b.StatusRef = ''
                WHERE d.Barcode <> '' AND b.Status = 'ISSUED' AND b.StatusRef = v_no;
                DELETE FROM tbl_Stock_Movements WHERE DocType = 'ISSUE' AND DocId = v_id;
                DELETE FROM tbl_Issue_Services WHERE IssueId = v_id;
                DELETE FROM tbl_Issue_Details WHERE IssueId = v_id;
                DELETE FROM tbl_Issue_Header WHERE IssueId = v_id;
                COMMIT;
                SELECT 'SUCCESS' AS Status, CONCAT('Issue Voucher ', v_no, ' deleted successfully.') AS Message;
            END IF;
        END;

    ELSEIF v_op = 'RECEIPT_REPORT' THEN
        SELECT r.ReceiptID, r.DocumentNo AS ReceiptNo, r.DocumentNo, r.ReceiptDate, r.Category, r.ReceiptType, r.Purpose,
               r.IssueVoucherNo, r.PartyID, r.PartyID AS AcCode, IFNULL(l.AcName, r.PartyName) AS AcName,
               IFNULL(l.AcName, r.PartyName) AS PartyName, IFNULL(l.GSTIN, r.BillingGSTIN) AS GSTIN, l.Mobile, l.Email,
               l.LedgerType, r.BranchId, r.IssuedGrossWt, r.TotalGrossWt, r.TotalNetWt, r.LossWt, r.TaxableValue,
               r.CGSTAmount, r.SGSTAmount, r.IGSTAmount, r.NetAmount AS TotalAmount, r.Remarks
        FROM tbl_Receipt_Header r
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = r.PartyID
        WHERE DATE(r.ReceiptDate) BETWEEN v_from AND v_to
          AND (v_cust = '' OR r.PartyID = v_cust)
          AND (v_search = '' OR IFNULL(l.AcName, r.PartyName) LIKE CONCAT('%', v_search, '%')
               OR r.DocumentNo LIKE CONCAT('%', v_search, '%'))
        ORDER BY r.ReceiptDate DESC, r.ReceiptID DESC;

    ELSEIF v_op = 'RECEIPT_DELETE' THEN
        -- Its issue voucher is pending again and the tags of a same-stock-return voucher go back
        -- out with it.
        BEGIN
            DECLARE v_id BIGINT DEFAULT NULL;
            DECLARE v_no VARCHAR(50);
            DECLARE v_issue BIGINT DEFAULT 0;
            DECLARE EXIT HANDLER FOR SQLEXCEPTION
            BEGIN
                ROLLBACK;
                RESIGNAL;
            END;

            SELECT ReceiptID, DocumentNo, IssueID INTO v_id, v_no, v_issue FROM tbl_Receipt_Header
            WHERE ReceiptID = IFNULL(JSON_VALUE(p_data, '$.ReceiptId'), 0);

            IF v_id IS NULL THEN
                SELECT 'ERROR' AS Status, 'Receipt voucher not found.' AS Message;
            ELSE
                START TRANSACTION;
                UPDATE tbl_Barcode_Stock b
                JOIN tbl_Issue_Details d ON d.Barcode = b.Barcode AND d.IssueId = v_issue
                JOIN tbl_Issue_Header h ON h.IssueId = d.IssueId
                JOIN tbl_Issue_Purposes p ON p.PurposeName = h.Purpose
                SET b.Status = 'ISSUED', b.StatusRef = h.BillInvoiceNo
                WHERE v_issue > 0 AND d.Barcode <> '' AND p.RuleCode = 'SAME_STOCK_RETURN' AND b.Status = 'IN_STOCK';
                DELETE FROM tbl_Stock_Movements WHERE DocType = 'RECEIPT' AND DocId = v_id;
                DELETE FROM tbl_Receipt_Services WHERE ReceiptID = v_id;
                DELETE FROM tbl_Receipt_Details WHERE ReceiptID = v_id;
                DELETE FROM tbl_Receipt_Header WHERE ReceiptID = v_id;
                COMMIT;
                SELECT 'SUCCESS' AS Status, CONCAT('Receipt Voucher ''', v_no, ''' deleted successfully.') AS Message;
            END IF;
        END;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_PurchaseReports_Issue: unknown OpMode';
    END IF;
END$$
DELIMITER ;

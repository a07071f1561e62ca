-- sp_PurchaseReports (company database): the report screens. The purchase, old-purchase and
-- barcoding reports are answered here; the other reports that call this procedure are handed to
-- the procedure of their area with the same p_data:
--   SALES_REPORT, SALES_PRINT, SALES_EDIT_INFO, SALES_DELETE              -> sp_PurchaseReports_Sales
--   ISSUE_REPORT, ISSUE_PRINT, ISSUE_EDIT_INFO, ISSUE_DELETE,
--   RECEIPT_REPORT, RECEIPT_DELETE                                        -> sp_PurchaseReports_Issue
--   BALANCE_SHEET                                                         -> sp_PurchaseReports_Accounts
-- Answered here:
--   GET_SUPPLIERS        the supplier list (as Sp_Purchase_Gen GET_SUPPLIERS)
--   PURCHASE_REPORT      bills dated FromDate..ToDate, supplier bills and old-gold bills, of
--                        SupplierId or of a party whose name contains SupplierSearch (both blank:
--                        all), newest first
--   PURCHASE_PRINT       PurchaseId: 0 header, 1 lines, 2 services
--   PURCHASE_DELETE      PurchaseId; refused while the lot has tags (temp or in stock) or rate fixings
--   OLD_PURCHASE_REPORT  old-gold bills dated FromDate..ToDate whose number, customer, mobile or
--                        place contains SearchQuery, with their weights
--   OLD_PURCHASE_PRINT   by PurchaseId, else by bill number (BillInvoiceNo / InvoiceNo): 0 header,
--                        1 lines
--   OLD_PURCHASE_DELETE  the old-gold bill BillInvoiceNo
--   BARCODE_REPORTS      lots of the barcoded categories: 0 finalised, 1 being tagged (BarcodeCount
--                        tags), 2 not started
-- Deletes take the bill's stock and accounts posting back (sp_Purchase_Post) and answer Status
-- (SUCCESS or the reason's code) and Message.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_PurchaseReports(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_id BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.PurchaseId'), 0);
    DECLARE v_from DATE DEFAULT IFNULL(DATE(LEFT(JSON_VALUE(p_data, '$.FromDate'), 10)), '1900-01-01');
    DECLARE v_to DATE DEFAULT IFNULL(DATE(LEFT(JSON_VALUE(p_data, '$.ToDate'), 10)), '9999-12-31');
    DECLARE v_bill VARCHAR(60);
    DECLARE v_text VARCHAR(200);
    DECLARE v_sup VARCHAR(30);

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        RESIGNAL;
    END;

    IF v_op LIKE 'SALES\_%' THEN
        CALL sp_PurchaseReports_Sales(p_data);

    ELSEIF v_op LIKE 'ISSUE\_%' OR v_op LIKE 'RECEIPT\_%' THEN
        CALL sp_PurchaseReports_Issue(p_data);

    ELSEIF v_op = 'BALANCE_SHEET' THEN
        CALL sp_PurchaseReports_Accounts(p_data);

    ELSEIF v_op = 'GET_SUPPLIERS' THEN
        CALL Sp_Purchase_Gen(JSON_OBJECT('OpMode', 'GET_SUPPLIERS'));

    ELSEIF v_op = 'PURCHASE_REPORT' THEN
        SET v_sup = TRIM(IFNULL(JSON_VALUE(p_data, '$.SupplierId'), ''));
        SET v_text = TRIM(IFNULL(JSON_VALUE(p_data, '$.SupplierSearch'), ''));
        SELECT p.PurchaseId, p.DocType, p.Source, p.BranchId, NULLIF(b.StateCode, '') AS BranchStateCode,
               p.BillInvoiceNo, p.BillInvoiceNo AS BillNo, p.BillDate, p.BillCategory, p.BillMode, p.BillRate,
               p.BillPurity, p.ReceiptType, p.SupplierId, l.AcCode, l.AcName, l.LedgerType, l.Email,
               IF(p.DocType = 'OLD_PURCHASE', p.CustomerName, IFNULL(l.AcName, p.SupplierId)) AS SupplierName,
               p.CustomerName,
               IF(p.DocType = 'OLD_PURCHASE', p.Mobile, l.Mobile) AS Mobile,
               IF(p.DocType = 'OLD_PURCHASE', p.Address1, l.Address1) AS Address1,
               IF(p.DocType = 'OLD_PURCHASE', p.Address2, l.Address2) AS Address2,
               IF(p.DocType = 'OLD_PURCHASE', p.State, l.State) AS State,
               IF(p.DocType = 'OLD_PURCHASE',
                  CONCAT_WS(', ', NULLIF(p.Address1, ''), NULLIF(p.Address2, ''), NULLIF(p.Post, ''), NULLIF(p.Pin, '')),
                  CONCAT_WS(', ', NULLIF(l.Address1, ''), NULLIF(l.Address2, ''), NULLIF(l.Address3, ''),
                            NULLIF(l.Post, ''), NULLIF(l.Pin, ''))) AS SupplierAddress,
               IFNULL(l.GSTIN, '') AS SupplierGstin, IFNULL(l.GSTIN, '') AS GSTIN,
               p.TaxableValue, p.TotCgst AS CGSTAmount, p.TotSgst AS SGSTAmount, p.TotIgst AS IGSTAmount,
               p.TotalValue, p.TdsPercent, p.TdsAmount, p.TotalAmount, p.RoundOff, p.NetAmount, p.Remarks,
               p.IsFinalised, p.IsRateFixed
        FROM tbl_Purchase_Master p
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = p.SupplierId AND p.SupplierId <> ''
        LEFT JOIN tbl_Branches b ON b.BranchId = p.BranchId
        WHERE p.BillDate BETWEEN v_from AND v_to
          AND (v_sup = '' OR p.SupplierId = v_sup)
          AND (v_text = '' OR INSTR(IFNULL(l.AcName, ''), v_text) > 0 OR INSTR(p.CustomerName, v_text) > 0)
        ORDER BY p.BillDate DESC, p.PurchaseId DESC;

    ELSEIF v_op = 'PURCHASE_PRINT' THEN
        SELECT p.PurchaseId, p.DocType, p.BranchId, NULLIF(b.StateCode, '') AS BranchStateCode,
               p.BillInvoiceNo, p.BillDate, p.BillCategory, p.BillMode, p.BillRate, p.BillPurity, p.ReceiptType,
               IF(p.DocType = 'OLD_PURCHASE', p.CustomerName, IFNULL(l.AcName, p.SupplierId)) AS SupplierName,
               IF(p.DocType = 'OLD_PURCHASE',
                  CONCAT_WS(', ', NULLIF(p.Address1, ''), NULLIF(p.Address2, ''), NULLIF(p.Post, ''), NULLIF(p.Pin, '')),
                  CONCAT_WS(', ', NULLIF(l.Address1, ''), NULLIF(l.Address2, ''), NULLIF(l.Address3, ''),
                            NULLIF(l.Post, ''), NULLIF(l.Pin, ''))) AS SupplierAddress,
               IFNULL(l.GSTIN, '') AS SupplierGstin,
               p.TaxableValue, p.TotCgst AS CGSTAmount, p.TotSgst AS SGSTAmount, p.TotIgst AS IGSTAmount,
               p.TotalValue, p.TdsPercent, p.TdsAmount, p.TotalAmount, p.RoundOff, p.NetAmount, p.Remarks
        FROM tbl_Purchase_Master p
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = p.SupplierId AND p.SupplierId <> ''
        LEFT JOIN tbl_Branches b ON b.BranchId = p.BranchId
        WHERE p.PurchaseId = v_id;

        SELECT d.SlNo, p.BillCategory, d.Description, d.Unit, d.Grwt, d.Stwt, d.Dwt, d.Adwt, d.Ntwt, d.Rate, d.Purity,
               d.Touch, d.Pure, d.Schg, d.Dchg, d.Achg, d.Mchg, d.MtlCost, d.RowAmount, d.CGSTAmount, d.SGSTAmount,
               d.IGSTAmount, d.HSN
        FROM tbl_Purchase_Details d
        JOIN tbl_Purchase_Master p ON p.PurchaseId = d.PurchaseId
        WHERE d.PurchaseId = v_id
        ORDER BY d.SlNo;

        SELECT s.SlNo, s.ServiceName, s.HSN, s.ServiceBillNo, s.ServiceValue, s.CGSTAmount, s.SGSTAmount, s.IGSTAmount,
               s.TotalAmount, s.Rdof, s.NetAmount
        FROM tbl_Purchase_Services s
        WHERE s.PurchaseId = v_id
        ORDER BY s.SlNo;

    ELSEIF v_op = 'PURCHASE_DELETE' THEN
        IF NOT EXISTS (SELECT 1 FROM tbl_Purchase_Master WHERE PurchaseId = v_id) THEN
            SELECT 'NOT_FOUND' AS Status, 'The purchase invoice does not exist.' AS Message;
        ELSEIF EXISTS (SELECT 1 FROM tbl_Temp_Barcodes WHERE PurchaseId = v_id)
            OR EXISTS (SELECT 1 FROM tbl_Barcode_Stock WHERE PurchaseId = v_id) THEN
            SELECT 'BARCODED' AS Status,
                   'This purchase has been barcoded (tags are made from it) and cannot be deleted.' AS Message;
        ELSEIF EXISTS (SELECT 1 FROM tbl_Rate_Fixing WHERE PurchaseId = v_id) THEN
            SELECT 'RATE_FIXED' AS Status, 'This purchase has rate fixings and cannot be deleted.' AS Message;
        ELSE
            START TRANSACTION;
            CALL sp_Purchase_Post(v_id, 0);
            DELETE FROM tbl_Purchase_Details WHERE PurchaseId = v_id;
            DELETE FROM tbl_Purchase_Services WHERE PurchaseId = v_id;
            DELETE FROM tbl_Purchase_Documents WHERE DocType = 'PURCHASE' AND PurchaseId = v_id;
            DELETE FROM tbl_Purchase_Master WHERE PurchaseId = v_id;
            COMMIT;
            SELECT 'SUCCESS' AS Status, 'Purchase invoice deleted successfully.' AS Message;
        END IF;

    ELSEIF v_op = 'OLD_PURCHASE_REPORT' THEN
        SET v_text = TRIM(IFNULL(JSON_VALUE(p_data, '$.SearchQuery'), ''));
        SELECT p.PurchaseId, p.BranchId, p.BillInvoiceNo, p.BillInvoiceNo AS BillNo, p.BillDate, p.BillCategory,
               p.CustomerName, p.Mobile, p.Address1, p.Address2, p.Pin, p.Post, p.District, p.State,
               IFNULL(SUM(d.Grwt), 0) AS TotalGrwt, IFNULL(SUM(d.Ntwt), 0) AS TotalNtwt,
               p.TotalAmount, p.RoundOff, p.NetAmount, p.Remarks
        FROM tbl_Purchase_Master p
        LEFT JOIN tbl_Purchase_Details d ON d.PurchaseId = p.PurchaseId
        WHERE p.DocType = 'OLD_PURCHASE' AND p.BillDate BETWEEN v_from AND v_to
          AND (v_text = '' OR INSTR(p.BillInvoiceNo, v_text) > 0 OR INSTR(p.CustomerName, v_text) > 0
               OR INSTR(p.Mobile, v_text) > 0 OR INSTR(p.Post, v_text) > 0 OR INSTR(p.District, v_text) > 0)
        GROUP BY p.PurchaseId
        ORDER BY p.BillDate DESC, p.PurchaseId DESC;

    ELSEIF v_op = 'OLD_PURCHASE_PRINT' THEN
        IF v_id <= 0 THEN
            SET v_bill = UPPER(TRIM(IFNULL(IFNULL(NULLIF(JSON_VALUE(p_data, '$.BillInvoiceNo'), ''),
                                                  JSON_VALUE(p_data, '$.InvoiceNo')), '')));
            SET v_id = NULL;
            SELECT PurchaseId INTO v_id FROM tbl_Purchase_Master
            WHERE BillInvoiceNo = v_bill AND v_bill <> ''
            ORDER BY (DocType = 'OLD_PURCHASE') DESC, PurchaseId DESC LIMIT 1;
            SET v_id = IFNULL(v_id, 0);
        END IF;

        SELECT p.PurchaseId, p.BillInvoiceNo, p.BillInvoiceNo AS BillNo, p.BillDate, p.BillCategory,
               IF(p.DocType = 'OLD_PURCHASE', p.CustomerName, IFNULL(l.AcName, p.CustomerName)) AS CustomerName,
               IF(p.DocType = 'OLD_PURCHASE', p.Mobile, l.Mobile) AS Mobile,
               IF(p.DocType = 'OLD_PURCHASE', p.Address1, l.Address1) AS Address1,
               IF(p.DocType = 'OLD_PURCHASE', p.Address2, l.Address2) AS Address2,
               IF(p.DocType = 'OLD_PURCHASE', p.Pin, l.Pin) AS Pin,
               IF(p.DocType = 'OLD_PURCHASE', p.Post, l.Post) AS Post,
               IF(p.DocType = 'OLD_PURCHASE', p.District, l.District) AS District,
               IF(p.DocType = 'OLD_PURCHASE', p.State, l.State) AS State,
               p.TotalAmount, p.RoundOff, p.NetAmount, p.Remarks
        FROM tbl_Purchase_Master p
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = p.SupplierId AND p.SupplierId <> ''
        WHERE p.PurchaseId = v_id;

        SELECT d.SlNo AS Slno, d.Description AS ItemName, d.Grwt, d.Stwt, d.Dipwt, d.Ntwt, d.Purity,
               IF(p.DocType = 'OLD_PURCHASE', d.XrfValue, d.Touch) AS XrfValue, d.Rate, d.Schg, d.Dchg,
               d.RowAmount AS Amount, d.TaxOldType
        FROM tbl_Purchase_Details d
        JOIN tbl_Purchase_Master p ON p.PurchaseId = d.PurchaseId
        WHERE d.PurchaseId = v_id
        ORDER BY d.SlNo;

    ELSEIF v_op = 'OLD_PURCHASE_DELETE' THEN
        SET v_bill = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.BillInvoiceNo'), '')));
        SET v_id = NULL;
        SELECT PurchaseId INTO v_id FROM tbl_Purchase_Master
        WHERE DocType = 'OLD_PURCHASE' AND BillInvoiceNo = v_bill ORDER BY PurchaseId LIMIT 1;
        IF v_id IS NULL THEN
            SELECT 'NOT_FOUND' AS Status, CONCAT('Old purchase bill ''', v_bill, ''' does not exist.') AS Message;
        ELSE
            START TRANSACTION;
            CALL sp_Purchase_Post(v_id, 0);
            DELETE FROM tbl_Purchase_Details WHERE PurchaseId = v_id;
            DELETE FROM tbl_Purchase_Documents WHERE DocType = 'PURCHASE' AND PurchaseId = v_id;
            DELETE FROM tbl_Purchase_Master WHERE PurchaseId = v_id;
            COMMIT;
            SELECT 'SUCCESS' AS Status, CONCAT('Old purchase bill ''', v_bill, ''' deleted successfully.') AS Message;
        END IF;

    ELSEIF v_op = 'BARCODE_REPORTS' THEN
        -- 0 finalised lots
        SELECT p.PurchaseId, p.BillInvoiceNo, p.BillDate, p.BillCategory, IFNULL(l.AcName, p.SupplierId) AS SupplierName,
               (SELECT IFNULL(SUM(d.Grwt), 0) FROM tbl_Purchase_Details d WHERE d.PurchaseId = p.PurchaseId) AS TotalGrwt,
               (SELECT COUNT(*) FROM tbl_Barcode_Stock s WHERE s.PurchaseId = p.PurchaseId) AS BarcodeCount,
               p.FinalisedAt
        FROM tbl_Purchase_Master p
        JOIN tbl_Categories c ON c.CategoryName = p.BillCategory AND c.DetailedBarcoding = 1 AND c.CategoryType = 'NEW'
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = p.SupplierId
        WHERE p.DocType = 'PURCHASE' AND p.IsFinalised = 1
        ORDER BY p.FinalisedAt DESC, p.PurchaseId DESC;

        -- 1 lots being tagged
        SELECT p.PurchaseId, p.BillInvoiceNo, p.BillDate, p.BillCategory, IFNULL(l.AcName, p.SupplierId) AS SupplierName,
               (SELECT IFNULL(SUM(d.Grwt), 0) FROM tbl_Purchase_Details d WHERE d.PurchaseId = p.PurchaseId) AS TotalGrwt,
               t.BarcodeCount
        FROM tbl_Purchase_Master p
        JOIN tbl_Categories c ON c.CategoryName = p.BillCategory AND c.DetailedBarcoding = 1 AND c.CategoryType = 'NEW'
        JOIN (SELECT PurchaseId, COUNT(*) AS BarcodeCount FROM tbl_Temp_Barcodes GROUP BY PurchaseId) t
             ON t.PurchaseId = p.PurchaseId
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = p.SupplierId
        WHERE p.DocType = 'PURCHASE' AND p.IsFinalised = 0
        ORDER BY p.BillDate, p.PurchaseId;

        -- 2 lots not started
        SELECT p.PurchaseId, p.BillInvoiceNo, p.BillDate, p.BillCategory, IFNULL(l.AcName, p.SupplierId) AS SupplierName,
               (SELECT IFNULL(SUM(d.Grwt), 0) FROM tbl_Purchase_Details d WHERE d.PurchaseId = p.PurchaseId) AS TotalGrwt,
               0 AS BarcodeCount
        FROM tbl_Purchase_Master p
        JOIN tbl_Categories c ON c.CategoryName = p.BillCategory AND c.DetailedBarcoding = 1 AND c.CategoryType = 'NEW'
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = p.SupplierId
        WHERE p.DocType = 'PURCHASE' AND p.IsFinalised = 0
          AND NOT EXISTS (SELECT 1 FROM tbl_Temp_Barcodes t WHERE t.PurchaseId = p.PurchaseId)
        ORDER BY p.BillDate, p.PurchaseId;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_PurchaseReports: unknown OpMode';
    END IF;
END$$
DELIMITER ;

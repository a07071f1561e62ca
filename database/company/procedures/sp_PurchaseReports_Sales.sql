-- sp_PurchaseReports_Sales (company database): the Sales report's OpModes of sp_PurchaseReports,
-- which hands them here (see database/company/fragments/sp_PurchaseReports.SALES.sql).
--   SALES_REPORT     FromDate, ToDate, CustomerId, CustomerSearch -> one row per sales invoice
--                    (TotalAmount is the amount payable)
--   SALES_PRINT      SalesId -> 2 result sets: the invoice header (party, branch state, taxes,
--                    round-off; TableType SALES for the issue voucher print, which prints a sale
--                    through here) and its lines (BillCategory is the line's category, Touch the
--                    purity percent, Pure the pure weight, RowAmount the line value, DiaAmt the
--                    diamond charge as the issue voucher print reads it)
--   SALES_EDIT_INFO  SalesId -> the bill number and the customer's ledger details
--   SALES_DELETE     SalesId (BillInvoiceNo) -> deletes the invoice with its lines and services,
--                    taking back its stock posting (tags IN_STOCK again) and its SALES voucher;
--                    refused while receipts are settled against it. Status SUCCESS / NOT_FOUND /
--                    IN_USE and Message
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_PurchaseReports_Sales(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_salesId BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.SalesId'), 0);
    DECLARE v_from DATE;
    DECLARE v_to DATE;
    DECLARE v_customer VARCHAR(30);
    DECLARE v_search VARCHAR(200);
    DECLARE v_billNo VARCHAR(60);

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        RESIGNAL;
    END;

    IF v_op = 'SALES_REPORT' THEN
        SET v_from = IFNULL(STR_TO_DATE(LEFT(NULLIF(JSON_VALUE(p_data, '$.FromDate'), ''), 10), '%Y-%m-%d'), '1900-01-01');
        SET v_to = IFNULL(STR_TO_DATE(LEFT(NULLIF(JSON_VALUE(p_data, '$.ToDate'), ''), 10), '%Y-%m-%d'), '9999-12-31');
        SET v_customer = TRIM(IFNULL(JSON_VALUE(p_data, '$.CustomerId'), ''));
        SET v_search = TRIM(IFNULL(JSON_VALUE(p_data, '$.CustomerSearch'), ''));
        SELECT s.SalesId, s.BillInvoiceNo, s.BillDate, s.BillCategory, s.Purpose, s.CustomerId, l.AcName,
               l.AcName AS CustomerName, l.Address1, l.Address2, l.Address3, l.Post, l.Pin, l.District, l.State,
               l.StateCode, l.Email, l.Mobile, COALESCE(NULLIF(s.BillingGSTIN, ''), l.GSTIN) AS GSTIN, s.BranchId,
               s.TotalGrossWt AS TotalGrwt, s.TotalNetWt AS TotalNtwt, s.TaxableValue, s.CGSTAmount, s.SGSTAmount,
               s.IGSTAmount, s.RoundOff, s.TotalValue, s.NetAmount AS TotalAmount, s.Remarks
        FROM tbl_Sales s
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = s.CustomerId
        WHERE s.BillDate BETWEEN v_from AND v_to
          AND (v_customer = '' OR s.CustomerId = v_customer)
          AND (v_search = '' OR l.AcName LIKE CONCAT('%', v_search, '%'))
        ORDER BY s.BillDate, s.SalesId;

    ELSEIF v_op = 'SALES_PRINT' THEN
        SELECT s.SalesId, 'SALES' AS TableType, s.BillInvoiceNo, s.BillDate, s.BillCategory, s.BranchId,
               b.StateCode AS BranchStateCode,
               l.AcName AS CustomerName,
               IF(s.BillingAddress <> '', s.BillingAddress,
                  CONCAT_WS(', ', NULLIF(l.Address1, ''), NULLIF(l.Address2, ''), NULLIF(l.Address3, ''))) AS CustomerAddress,
               l.Address1, l.Address2, l.Address3, l.Post, l.Pin, l.District, l.State AS CustomerState,
               l.StateCode AS CustomerStateCode, COALESCE(NULLIF(s.BillingGSTIN, ''), l.GSTIN) AS CustomerGstin,
               s.ShippingName, s.ShippingAddress, s.ShippingGSTIN, s.Purpose,
               (SELECT d.Rate FROM tbl_Sales_Items d WHERE d.SalesId = s.SalesId ORDER BY d.SlNo, d.SalesItemId LIMIT 1) AS BillRate,
               s.TaxableValue, s.CGSTAmount, s.SGSTAmount, s.IGSTAmount, s.RoundOff, s.TotalValue,
               s.NetAmount AS TotalAmount, s.Remarks
        FROM tbl_Sales s
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = s.CustomerId
        LEFT JOIN tbl_Branches b ON b.BranchId = s.BranchId
        WHERE s.SalesId = v_salesId;

        SELECT d.SlNo, d.Category AS BillCategory, d.Barcode, d.Huid, d.Metal, d.ItemName, d.Make, d.Purity, d.Unit,
               d.Grwt, d.Stwt, d.Dno, d.Dct, d.Adwt, d.Ntwt, d.Touch, d.Pure, d.Rate, d.Schg, d.Dchg, d.Dchg AS DiaAmt,
               d.Mchg, d.OthChg, d.RowAmount, d.CGSTPer, d.SGSTPer, d.IGSTPer, d.CGSTAmount, d.SGSTAmount, d.IGSTAmount
        FROM tbl_Sales_Items d
        WHERE d.SalesId = v_salesId
        ORDER BY d.SlNo, d.SalesItemId;

    ELSEIF v_op = 'SALES_EDIT_INFO' THEN
        SELECT s.SalesId, s.BillInvoiceNo, s.CustomerId, l.BranchId, l.AcName, l.Email,
               COALESCE(NULLIF(s.BillingGSTIN, ''), l.GSTIN) AS GSTIN, l.Address1, l.Address2, l.Address3, l.Post,
               l.Pin, l.District, l.State, l.StateCode
        FROM tbl_Sales s
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = s.CustomerId
        WHERE s.SalesId = v_salesId;

    ELSEIF v_op = 'SALES_DELETE' THEN
        SELECT BillInvoiceNo INTO v_billNo FROM tbl_Sales WHERE SalesId = v_salesId;
        IF v_billNo IS NULL THEN
            SELECT 'NOT_FOUND' AS Status,
                   CONCAT('Sales invoice ', IFNULL(JSON_VALUE(p_data, '$.BillInvoiceNo'), v_salesId), ' was not found.') AS Message;
        ELSEIF EXISTS (SELECT 1 FROM tbl_Acc_Bill_Allocations WHERE SalesId = v_salesId) THEN
            SELECT 'IN_USE' AS Status,
                   CONCAT('Receipts are settled against sales invoice ', v_billNo, '; it cannot be deleted.') AS Message;
        ELSE
            START TRANSACTION;
            CALL sp_Sales_PostStock('SALES_INV', v_salesId, 0);
            CALL sp_Sales_PostVoucher(v_salesId, 0);
            DELETE FROM tbl_Sales_Services WHERE TransType = 'SALES' AND TransId = v_salesId;
            DELETE FROM tbl_Sales_Items WHERE SalesId = v_salesId;
            DELETE FROM tbl_Sales WHERE SalesId = v_salesId;
            COMMIT;
            SELECT 'SUCCESS' AS Status, CONCAT('Sales invoice ', v_billNo, ' deleted.') AS Message;
        END IF;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_PurchaseReports_Sales: unknown OpMode';
    END IF;
END$$
DELIMITER ;

-- sp_Purchase_import (company database; called with named parameters by the invoice import): saves
-- a supplier's invoice read from a PDF as a purchase bill (Source IMPORT, FIXED, TAX INVOICE).
--   p_master  {BranchId, BillNo, BillDate, SupplierId, PaymentMode, TaxableValue, CGSTAmount,
--              SGSTAmount, IGSTAmount, TotalAmount}
--   p_detail  [{SlNo, Description, Grwt, Stwt, Ntwt, Rate, Purity, RowAmount, HSNCode}]; the
--              import puts the line's stone charge under Stwt, so it is stored as the stone charge
--              (Schg)
-- The bill's category is the first active category bought from suppliers (NEW, AllowPurchase) of a
-- metal the lines' descriptions name, else the first such category: its register takes the stock and
-- its ledgers the purchase voucher, and barcoding offers the lot.
-- Refuses a bill without number, a supplier that is not a ledger, and the same bill number again
-- for the same supplier and branch (as the purchase screen does). The bill is posted to stock and
-- accounts (sp_Purchase_Post). Answers PurchaseId, BillInvoiceNo, Status, Message.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Purchase_import(IN p_master LONGTEXT, IN p_detail LONGTEXT)
BEGIN
    DECLARE v_branch INT DEFAULT IFNULL(JSON_VALUE(p_master, '$.BranchId'), 1);
    DECLARE v_bill VARCHAR(60) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_master, '$.BillNo'), '')));
    DECLARE v_sup VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_master, '$.SupplierId'), ''));
    DECLARE v_date DATE DEFAULT IFNULL(DATE(LEFT(JSON_VALUE(p_master, '$.BillDate'), 10)), CURDATE());
    DECLARE v_name VARCHAR(200) DEFAULT NULL;
    DECLARE v_tds DECIMAL(6,3) DEFAULT 0;
    DECLARE v_total DECIMAL(16,2) DEFAULT IFNULL(JSON_VALUE(p_master, '$.TotalAmount'), 0);
    DECLARE v_id BIGINT;
    DECLARE v_msg VARCHAR(500);
    DECLARE v_cat VARCHAR(100) DEFAULT '';

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        RESIGNAL;
    END;

    IF v_bill = '' THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Bill / Invoice No is required.';
    END IF;
    SELECT AcName, TdsPercent INTO v_name, v_tds FROM tbl_Acc_Ledgers WHERE AcCode = v_sup LIMIT 1;
    IF v_name IS NULL THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Supplier does not exist in master ledger. Please create supplier master ledger first.';
    END IF;
    IF EXISTS (SELECT 1 FROM tbl_Purchase_Master
               WHERE DocType = 'PURCHASE' AND BranchId = v_branch AND SupplierId = v_sup AND BillInvoiceNo = v_bill) THEN
        SET v_msg = CONCAT('A purchase entry with Bill / Invoice No ''', v_bill, ''' already exists for supplier ''',
                           v_name, '''. Bill No and Supplier must be unique.');
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
    END IF;

    SELECT c.CategoryName INTO v_cat
    FROM tbl_Categories c
    LEFT JOIN tbl_Metals m ON m.MetalId = c.MetalId
    WHERE c.IsActive = 1 AND c.AllowPurchase = 1 AND c.CategoryType = 'NEW'
    ORDER BY EXISTS (SELECT 1 FROM JSON_TABLE(p_detail, '$[*]' COLUMNS (Description VARCHAR(200) PATH '$.Description')) d
                     WHERE m.MetalName <> '' AND INSTR(UPPER(d.Description), UPPER(m.MetalName)) > 0) DESC, c.CategoryId
    LIMIT 1;

    START TRANSACTION;
    INSERT INTO tbl_Purchase_Master
        (DocType, Source, BranchId, SupplierId, BillInvoiceNo, BillDate, ReceiptType, BillMode, BillCategory, PaymentMode,
         TaxableValue, TotCgst, TotSgst, TotIgst, TdsPercent, TotalAmount, NetAmount)
    VALUES
        ('PURCHASE', 'IMPORT', v_branch, v_sup, v_bill, v_date, 'TAX INVOICE', 'FIXED', IFNULL(v_cat, ''),
         UPPER(LEFT(TRIM(IFNULL(NULLIF(JSON_VALUE(p_master, '$.PaymentMode'), ''), 'CREDIT')), 20)),
         IFNULL(JSON_VALUE(p_master, '$.TaxableValue'), 0),
         IFNULL(JSON_VALUE(p_master, '$.CGSTAmount'), 0),
         IFNULL(JSON_VALUE(p_master, '$.SGSTAmount'), 0),
         IFNULL(JSON_VALUE(p_master, '$.IGSTAmount'), 0),
         IFNULL(v_tds, 0), v_total, v_total);
    SET v_id = LAST_INSERT_ID();
    UPDATE tbl_Purchase_Master
    SET TotalValue = TaxableValue + TotCgst + TotSgst + TotIgst
    WHERE PurchaseId = v_id;

    INSERT INTO tbl_Purchase_Details (PurchaseId, SlNo, Description, Unit, Grwt, Ntwt, Rate, Purity, Schg, MtlCost, RowAmount, HSN)
    SELECT v_id, IFNULL(d.SlNo, d.rn), UPPER(TRIM(IFNULL(d.Description, ''))), 1, IFNULL(d.Grwt, 0), IFNULL(d.Ntwt, 0),
           IFNULL(d.Rate, 0), UPPER(TRIM(IFNULL(d.Purity, ''))), IFNULL(d.Stwt, 0),
           IFNULL(d.RowAmount, 0) - IFNULL(d.Stwt, 0), IFNULL(d.RowAmount, 0), TRIM(IFNULL(d.HSNCode, ''))
    FROM JSON_TABLE(p_detail, '$[*]' COLUMNS (
            rn FOR ORDINALITY,
            SlNo INT PATH '$.SlNo',
            Description VARCHAR(200) PATH '$.Description',
            Grwt DECIMAL(14,3) PATH '$.Grwt',
            Stwt DECIMAL(16,2) PATH '$.Stwt',
            Ntwt DECIMAL(14,3) PATH '$.Ntwt',
            Rate DECIMAL(14,2) PATH '$.Rate',
            Purity VARCHAR(20) PATH '$.Purity',
            RowAmount DECIMAL(16,2) PATH '$.RowAmount',
            HSNCode VARCHAR(20) PATH '$.HSNCode')) d;
    CALL sp_Purchase_Post(v_id, 1);
    COMMIT;

    SELECT v_id AS PurchaseId, v_bill AS BillInvoiceNo, 'SUCCESS' AS Status, 'Imported invoice saved.' AS Message;
END$$
DELIMITER ;

-- Sp_Purchase_Gen (company database): the lookups and checks of the purchase entry screens, the
-- invoice import's learned corrections, and the supplier list other entry screens fall back to.
-- sp_OldPur_General (the old-purchase screen) hands its calls here: its CHECK_DUPLICATE_BILL sends
-- CurrentPurchaseId where this screen sends PurchaseId, and its GET_CUMULATIVE_PURCHASES the
-- financial year as StartDate / EndDate where this one sends BillDate.
--   GET_SUPPLIERS               supplier, karigar and internal party ledgers
--   GET_SERVICES                active services (ServiceName, ServiceType, GstPer, HSN)
--   GET_BILL_PURITIES           bill purities (BPurity) of MetalId
--   GET_ALLOWED_MELT_SUPPLIERS  suppliers with refine settings (SupplierId), offered for MELTED GOLD
--   CHECK_REFINE_SETTINGS       count of refine settings of SupplierId
--   CHECK_DUPLICATE_BILL        count of other purchases with this supplier, branch and bill number
--   GET_CUMULATIVE_PURCHASES    the supplier's taxable purchases in the financial year (TDS), less
--                               the bill CurrentInvoiceNo
--   GENERATE_OLD_GOLD_BILL_NO   next old-gold bill number: [branch code/]prefix/yy/n, prefix the
--                               category's bill-of-supply prefix (else its receipt prefix, else
--                               OGP), yy the financial year's start, n the next serial of that
--                               stem (the first is the category's BosStartNo)
--   GET_PURCHASE_BY_ID          a supplier's bill by PurchaseId, or by bill number (BillInvoiceNo /
--                               Tid) when PurchaseId is 0: header, lines, services
--   GET_OLD_PURCHASE            an old-gold bill by its bill number (Tid): header, lines
--   GET_AI_CORRECTIONS          corrections learned for SupplierId (the latest last)
--   SAVE_AI_CORRECTION          records a correction (SupplierId, FieldName, WrongValue, CorrectValue)
DELIMITER $$
CREATE OR REPLACE PROCEDURE Sp_Purchase_Gen(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_sup VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.SupplierId'), ''));
    DECLARE v_bill VARCHAR(60) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.BillInvoiceNo'), '')));
    DECLARE v_branch INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BranchId'), 1);
    DECLARE v_id BIGINT DEFAULT 0;
    DECLARE v_date DATE;
    DECLARE v_from DATE;
    DECLARE v_to DATE;

    IF v_op = 'GET_SUPPLIERS' THEN
        SELECT l.AcCode, l.AcName, l.Gid, l.LedgerType, l.BranchId, NULLIF(l.Mobile, '') AS Mobile,
               NULLIF(l.Phone, '') AS Phone, l.Email, l.GSTIN, l.GSTIN AS GstNo, l.PAN, l.PAN AS PanNo,
               l.Address1, l.Address2, l.Address3, l.Post, l.Pin, l.District, l.State, l.StateCode,
               l.TdsThreshold, l.TdsPercent
        FROM tbl_Acc_Ledgers l
        WHERE l.LedgerType IN ('SUPPLIER', 'KARIGAR', 'INTERNAL') AND l.IsActive = 1
        ORDER BY l.AcName;

    ELSEIF v_op = 'GET_SERVICES' THEN
        SELECT s.ServiceId, s.ServiceName, s.ServiceType, s.GstPer, h.HSNCode AS HSN, s.IsActive
        FROM tbl_Services s
        LEFT JOIN tbl_Hsn h ON h.HSNID = s.HSNID
        WHERE s.IsActive = 1
        ORDER BY s.ServiceName;

    ELSEIF v_op = 'GET_BILL_PURITIES' THEN
        SET v_id = IFNULL(JSON_VALUE(p_data, '$.MetalId'), 0);
        SELECT BPurityId, MetalId, BPurity
        FROM tbl_Bill_Purities
        WHERE v_id = 0 OR MetalId = v_id
        ORDER BY BPurity DESC;

    ELSEIF v_op = 'GET_ALLOWED_MELT_SUPPLIERS' THEN
        SELECT SupplierId FROM tbl_Refine_Settings ORDER BY SupplierId;

    ELSEIF v_op = 'CHECK_REFINE_SETTINGS' THEN
        SELECT COUNT(*) AS SettingsCount FROM tbl_Refine_Settings WHERE SupplierId = v_sup;

    ELSEIF v_op = 'CHECK_DUPLICATE_BILL' THEN
        SET v_id = IFNULL(IFNULL(JSON_VALUE(p_data, '$.PurchaseId'), JSON_VALUE(p_data, '$.CurrentPurchaseId')), 0);
        SELECT COUNT(*) AS DuplicateCount
        FROM tbl_Purchase_Master
        WHERE DocType = 'PURCHASE' AND BranchId = v_branch AND SupplierId = v_sup
          AND BillInvoiceNo = v_bill AND PurchaseId <> v_id;

    ELSEIF v_op = 'GET_CUMULATIVE_PURCHASES' THEN
        IF JSON_VALUE(p_data, '$.StartDate') IS NOT NULL THEN
            SET v_from = DATE(LEFT(JSON_VALUE(p_data, '$.StartDate'), 10));
            SET v_to = IFNULL(DATE(LEFT(JSON_VALUE(p_data, '$.EndDate'), 10)), '9999-12-31');
        ELSE
            SET v_date = IFNULL(DATE(LEFT(JSON_VALUE(p_data, '$.BillDate'), 10)), CURDATE());
            SET v_from = MAKEDATE(IF(MONTH(v_date) >= 4, YEAR(v_date), YEAR(v_date) - 1), 1) + INTERVAL 3 MONTH;
            SET v_to = v_date;
        END IF;
        SELECT IFNULL(SUM(TaxableValue), 0) AS CumulativePurchases
        FROM tbl_Purchase_Master
        WHERE DocType = 'PURCHASE' AND SupplierId = v_sup AND BillDate BETWEEN v_from AND v_to
          AND BillInvoiceNo <> UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.CurrentInvoiceNo'), '')));

    ELSEIF v_op = 'GENERATE_OLD_GOLD_BILL_NO' THEN
        BEGIN
            DECLARE v_cat VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.BillCategory'), '')));
            DECLARE v_code VARCHAR(20) DEFAULT '';
            DECLARE v_prefix VARCHAR(20) DEFAULT NULL;
            DECLARE v_startno VARCHAR(20) DEFAULT '1';
            DECLARE v_branchprefix TINYINT DEFAULT 1;
            DECLARE v_stem VARCHAR(60);
            DECLARE v_last BIGINT DEFAULT NULL;

            SET v_date = IFNULL(DATE(LEFT(JSON_VALUE(p_data, '$.BillDate'), 10)), CURDATE());
            SELECT NULLIF(TRIM(BosPrefix), ''), NULLIF(TRIM(ReceiptPrefix), ''), TRIM(BosStartNo), AllowBranchPrefix
            INTO v_prefix, v_code, v_startno, v_branchprefix
            FROM tbl_Categories WHERE CategoryName = v_cat LIMIT 1;
            SET v_prefix = UPPER(IFNULL(IFNULL(v_prefix, NULLIF(v_code, '')), 'OGP'));
            SET v_code = '';
            SELECT TRIM(BranchCode) INTO v_code FROM tbl_Branches WHERE BranchId = v_branch LIMIT 1;
            IF IFNULL(v_code, '') = '' OR UPPER(v_code) = 'GEN' THEN
                SET v_code = DATABASE();
            END IF;
            SET v_stem = CONCAT_WS('/', IF(IFNULL(v_branchprefix, 1) = 1, UPPER(v_code), NULL), v_prefix,
                                   LPAD(MOD(IF(MONTH(v_date) >= 4, YEAR(v_date), YEAR(v_date) - 1), 100), 2, '0'));
            SELECT MAX(CAST(SUBSTRING(BillInvoiceNo, CHAR_LENGTH(v_stem) + 2) AS UNSIGNED)) INTO v_last
            FROM tbl_Purchase_Master
            WHERE DocType = 'OLD_PURCHASE' AND LEFT(BillInvoiceNo, CHAR_LENGTH(v_stem) + 1) = CONCAT(v_stem, '/')
              AND SUBSTRING(BillInvoiceNo, CHAR_LENGTH(v_stem) + 2) REGEXP '^[0-9]+$';
            IF IFNULL(v_startno, '') NOT REGEXP '^[0-9]+$' THEN
                SET v_startno = '1';
            END IF;
            SET @OldGoldBillNo = CONCAT(v_stem, '/',
                IF(v_last IS NULL, v_startno, LPAD(v_last + 1, GREATEST(CHAR_LENGTH(v_last + 1), IF(LEFT(v_startno, 1) = '0', CHAR_LENGTH(v_startno), 1)), '0')));
            SELECT @OldGoldBillNo AS OldGoldBillNo;
        END;

    ELSEIF v_op = 'GET_PURCHASE_BY_ID' THEN
        SET v_id = IFNULL(JSON_VALUE(p_data, '$.PurchaseId'), 0);
        IF v_id <= 0 THEN
            SET v_bill = UPPER(TRIM(IFNULL(IFNULL(NULLIF(JSON_VALUE(p_data, '$.BillInvoiceNo'), ''), JSON_VALUE(p_data, '$.Tid')), '')));
            SET v_id = NULL;
            SELECT PurchaseId INTO v_id FROM tbl_Purchase_Master
            WHERE DocType = 'PURCHASE' AND BillInvoiceNo = v_bill AND v_bill <> ''
            ORDER BY PurchaseId DESC LIMIT 1;
            SET v_id = IFNULL(v_id, 0);
        END IF;

        SELECT p.PurchaseId, p.BranchId, p.SupplierId, l.BranchId AS SupBranchId, l.AcName, l.Email, l.GSTIN,
               l.Address1, l.Address2, l.Address3, l.Post, l.Pin, l.District, l.State, l.StateCode,
               p.BillInvoiceNo, p.BillDate, p.BillCategory, p.BillMode, p.ReceiptType, p.BillRate, p.BillPurity,
               p.TaxableValue, p.TotCgst, p.TotSgst, p.TotIgst, p.TotalValue, p.TdsAmount, p.TotalAmount,
               p.RoundOff, p.NetAmount, p.Remarks
        FROM tbl_Purchase_Master p
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = p.SupplierId
        WHERE p.PurchaseId = v_id AND p.DocType = 'PURCHASE';

        SELECT d.SlNo, d.Description, d.Unit, d.Grwt, d.Stwt, d.Dwt, d.Adwt, d.Ntwt, d.Rate, d.Purity, d.Touch,
               d.Pure, d.Schg, d.Dchg, d.Achg, d.Mchg, d.MtlCost, d.RowAmount, d.CGSTPer, d.SGSTPer, d.IGSTPer,
               d.CGSTAmount, d.SGSTAmount, d.IGSTAmount, d.HSN
        FROM tbl_Purchase_Details d
        JOIN tbl_Purchase_Master p ON p.PurchaseId = d.PurchaseId AND p.DocType = 'PURCHASE'
        WHERE d.PurchaseId = v_id
        ORDER BY d.SlNo;

        SELECT s.SlNo, s.ServiceName, s.HSN, s.ServiceBillNo, s.ServiceValue, s.CGSTPer, s.SGSTPer, s.IGSTPer,
               s.CGSTAmount, s.SGSTAmount, s.IGSTAmount, s.TotalAmount, s.Rdof, s.NetAmount
        FROM tbl_Purchase_Services s
        JOIN tbl_Purchase_Master p ON p.PurchaseId = s.PurchaseId AND p.DocType = 'PURCHASE'
        WHERE s.PurchaseId = v_id
        ORDER BY s.SlNo;

    ELSEIF v_op = 'GET_OLD_PURCHASE' THEN
        SET v_bill = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Tid'), '')));
        SET v_id = NULL;
        SELECT PurchaseId INTO v_id FROM tbl_Purchase_Master
        WHERE DocType = 'OLD_PURCHASE' AND BillInvoiceNo = v_bill
        ORDER BY PurchaseId LIMIT 1;
        SET v_id = IFNULL(v_id, 0);

        SELECT PurchaseId, BranchId, BillInvoiceNo, BillDate, BillCategory, CustomerName, Mobile, Address1, Address2,
               Pin, Post, District, State, TotalAmount, NetAmount, RoundOff, Remarks
        FROM tbl_Purchase_Master
        WHERE PurchaseId = v_id;

        SELECT SlNo AS Slno, Description AS ItemName, Grwt, Stwt, Dipwt, Ntwt, Purity, XrfValue, Rate, Schg, Dchg,
               RowAmount AS Amount, TaxOldType
        FROM tbl_Purchase_Details
        WHERE PurchaseId = v_id
        ORDER BY SlNo;

    ELSEIF v_op = 'GET_AI_CORRECTIONS' THEN
        SELECT FieldName, WrongValue, CorrectValue, TimesSeen
        FROM ai_invoice_corrections
        WHERE SupplierId = v_sup
        ORDER BY UpdatedAt, CorrectionId;

    ELSEIF v_op = 'SAVE_AI_CORRECTION' THEN
        IF TRIM(IFNULL(JSON_VALUE(p_data, '$.FieldName'), '')) = '' THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The corrected field is not named.';
        END IF;
        INSERT INTO ai_invoice_corrections (SupplierId, FieldName, WrongValue, CorrectValue, SourceText)
        VALUES (v_sup, LEFT(TRIM(JSON_VALUE(p_data, '$.FieldName')), 250), LEFT(IFNULL(JSON_VALUE(p_data, '$.WrongValue'), ''), 400),
                LEFT(IFNULL(JSON_VALUE(p_data, '$.CorrectValue'), ''), 500), JSON_VALUE(p_data, '$.SourceText'))
        ON DUPLICATE KEY UPDATE
            CorrectValue = VALUES(CorrectValue), SourceText = VALUES(SourceText),
            TimesSeen = TimesSeen + 1, UpdatedAt = NOW();
        SELECT 'SUCCESS' AS Status, 'Correction recorded.' AS Message;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Sp_Purchase_Gen: unknown OpMode';
    END IF;
END$$
DELIMITER ;

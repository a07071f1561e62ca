-- sp_Purchase (company database): saves a bill from the purchase entry screens (sp_OldPurchase, the
-- old-purchase screen's procedure, hands its calls here too).
--   SAVE_PURCHASE      a supplier's bill: header, Details[] and Services[]. PurchaseId > 0 edits that
--                      bill (its lines and services are replaced). Refuses a blank bill number, the
--                      same bill number again for the same supplier and branch, MELTED GOLD from a
--                      supplier without refine settings, and a bill without lines.
--   SAVE_OLD_PURCHASE  old gold bought from a customer (a bill of supply): customer details, totals
--                      and Details[] (Slno, ItemName, ..., Amount, TaxOldType). The bill number
--                      names the bill: an existing old-purchase bill of that number is replaced,
--                      a blank number is given the next old-gold number.
-- Both answer one row: PurchaseId, BillInvoiceNo, Status, Message. A refusal is an error (SIGNAL),
-- which the screens show. The saved bill is posted to stock and accounts (sp_Purchase_Post).
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Purchase(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_id BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.PurchaseId'), 0);
    DECLARE v_branch INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BranchId'), 1);
    DECLARE v_bill VARCHAR(60) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.BillInvoiceNo'), '')));
    DECLARE v_date DATE DEFAULT IFNULL(DATE(LEFT(JSON_VALUE(p_data, '$.BillDate'), 10)), CURDATE());
    DECLARE v_cat VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.BillCategory'), '')));
    DECLARE v_sup VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.SupplierId'), ''));
    DECLARE v_details LONGTEXT DEFAULT JSON_EXTRACT(p_data, '$.Details');
    DECLARE v_services LONGTEXT DEFAULT JSON_EXTRACT(p_data, '$.Services');
    DECLARE v_name VARCHAR(200);
    DECLARE v_tds DECIMAL(6,3) DEFAULT 0;
    DECLARE v_msg VARCHAR(500);

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        RESIGNAL;
    END;

    IF v_op = 'SAVE_PURCHASE' THEN
        IF v_bill = '' THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Bill / Invoice No is required.';
        END IF;
        SELECT AcName, TdsPercent INTO v_name, v_tds FROM tbl_Acc_Ledgers WHERE AcCode = v_sup LIMIT 1;
        IF EXISTS (SELECT 1 FROM tbl_Purchase_Master
                   WHERE DocType = 'PURCHASE' AND BranchId = v_branch AND SupplierId = v_sup
                     AND BillInvoiceNo = v_bill AND PurchaseId <> v_id) THEN
            SET v_msg = CONCAT('A purchase entry with Bill / Invoice No ''', v_bill, ''' already exists for supplier ''',
                               IFNULL(v_name, v_sup), '''. Bill No and Supplier must be unique.');
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
        END IF;
        IF v_cat = 'MELTED GOLD' AND NOT EXISTS (SELECT 1 FROM tbl_Refine_Settings WHERE SupplierId = v_sup) THEN
            SIGNAL SQLSTATE '45000'
                SET MESSAGE_TEXT = 'Selected supplier does not have refine charge settings configured for Melted Gold.';
        END IF;
        IF IFNULL(JSON_LENGTH(v_details), 0) = 0 THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'At least one active purchase row is required.';
        END IF;

        START TRANSACTION;
        IF v_id > 0 AND EXISTS (SELECT 1 FROM tbl_Purchase_Master WHERE PurchaseId = v_id AND DocType = 'PURCHASE') THEN
            UPDATE tbl_Purchase_Master
            SET BranchId = v_branch, SupplierId = v_sup, BillInvoiceNo = v_bill, BillDate = v_date,
                ReceiptType = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.ReceiptType'), ''))),
                BillMode = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.BillMode'), 'FIXED'))),
                BillRate = IFNULL(JSON_VALUE(p_data, '$.BillRate'), 0),
                BillPurity = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.BillPurity'), ''))),
                BillCategory = v_cat,
                TaxableValue = IFNULL(JSON_VALUE(p_data, '$.TaxableValue'), 0),
                TotCgst = IFNULL(JSON_VALUE(p_data, '$.TotCgst'), 0),
                TotSgst = IFNULL(JSON_VALUE(p_data, '$.TotSgst'), 0),
                TotIgst = IFNULL(JSON_VALUE(p_data, '$.TotIgst'), 0),
                TdsPercent = IFNULL(v_tds, 0),
                TdsAmount = IFNULL(JSON_VALUE(p_data, '$.TdsAmount'), 0),
                TotalAmount = IFNULL(JSON_VALUE(p_data, '$.TotalAmount'), 0),
                RoundOff = IFNULL(JSON_VALUE(p_data, '$.RoundOff'), 0),
                NetAmount = IFNULL(JSON_VALUE(p_data, '$.NetAmount'), 0),
                Remarks = TRIM(IFNULL(JSON_VALUE(p_data, '$.Remarks'), '')),
                UpdatedAt = NOW()
            WHERE PurchaseId = v_id;
            DELETE FROM tbl_Purchase_Details WHERE PurchaseId = v_id;
            DELETE FROM tbl_Purchase_Services WHERE PurchaseId = v_id;
        ELSE
            INSERT INTO tbl_Purchase_Master
                (DocType, Source, BranchId, SupplierId, BillInvoiceNo, BillDate, ReceiptType, BillMode, BillRate,
                 BillPurity, BillCategory, TaxableValue, TotCgst, TotSgst, TotIgst, TdsPercent, TdsAmount,
                 TotalAmount, RoundOff, NetAmount, Remarks)
            VALUES
                ('PURCHASE', 'ENTRY', v_branch, v_sup, v_bill, v_date,
                 UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.ReceiptType'), ''))),
                 UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.BillMode'), 'FIXED'))),
                 IFNULL(JSON_VALUE(p_data, '$.BillRate'), 0),
                 UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.BillPurity'), ''))),
                 v_cat,
                 IFNULL(JSON_VALUE(p_data, '$.TaxableValue'), 0),
                 IFNULL(JSON_VALUE(p_data, '$.TotCgst'), 0),
                 IFNULL(JSON_VALUE(p_data, '$.TotSgst'), 0),
                 IFNULL(JSON_VALUE(p_data, '$.TotIgst'), 0),
                 IFNULL(v_tds, 0),
                 IFNULL(JSON_VALUE(p_data, '$.TdsAmount'), 0),
                 IFNULL(JSON_VALUE(p_data, '$.TotalAmount'), 0),
                 IFNULL(JSON_VALUE(p_data, '$.RoundOff'), 0),
                 IFNULL(JSON_VALUE(p_data, '$.NetAmount'), 0),
                 TRIM(IFNULL(JSON_VALUE(p_data, '$.Remarks'), '')));
            SET v_id = LAST_INSERT_ID();
        END IF;
        UPDATE tbl_Purchase_Master SET TotalValue = TaxableValue + TotCgst + TotSgst + TotIgst WHERE PurchaseId = v_id;

        INSERT INTO tbl_Purchase_Details
            (PurchaseId, SlNo, Description, Unit, Grwt, Stwt, Dwt, Adwt, Ntwt, Rate, Purity, Touch, Pure,
             Schg, Dchg, Achg, Mchg, MtlCost, RowAmount, CGSTPer, SGSTPer, IGSTPer, CGSTAmount, SGSTAmount,
             IGSTAmount, HSN)
        SELECT v_id, IFNULL(d.SlNo, d.rn), UPPER(TRIM(IFNULL(d.Description, ''))), IFNULL(d.Unit, 1),
               IFNULL(d.Grwt, 0), IFNULL(d.Stwt, 0), IFNULL(d.Dwt, 0), IFNULL(d.Adwt, 0), IFNULL(d.Ntwt, 0),
               IFNULL(d.Rate, 0), UPPER(TRIM(IFNULL(d.Purity, ''))), IFNULL(d.Touch, 0), IFNULL(d.Pure, 0),
               IFNULL(d.Schg, 0), IFNULL(d.Dchg, 0), IFNULL(d.Achg, 0), IFNULL(d.Mchg, 0), IFNULL(d.MtlCost, 0),
               IFNULL(d.RowAmount, 0), IFNULL(d.CGSTPer, 0), IFNULL(d.SGSTPer, 0), IFNULL(d.IGSTPer, 0),
               IFNULL(d.CGSTAmount, 0), IFNULL(d.SGSTAmount, 0), IFNULL(d.IGSTAmount, 0),
               TRIM(IFNULL(NULLIF(d.HSN, ''), IFNULL(d.HSNCode, '')))
        FROM JSON_TABLE(v_details, '$[*]' COLUMNS (
                rn FOR ORDINALITY,
                SlNo INT PATH '$.SlNo',
                Description VARCHAR(200) PATH '$.Description',
                Unit INT PATH '$.Unit',
                Grwt DECIMAL(14,3) PATH '$.Grwt',
                Stwt DECIMAL(14,3) PATH '$.Stwt',
                Dwt DECIMAL(14,3) PATH '$.Dwt',
                Adwt DECIMAL(14,3) PATH '$.Adwt',
                Ntwt DECIMAL(14,3) PATH '$.Ntwt',
                Rate DECIMAL(14,2) PATH '$.Rate',
                Purity VARCHAR(20) PATH '$.Purity',
                Touch DECIMAL(10,3) PATH '$.Touch',
                Pure DECIMAL(14,3) PATH '$.Pure',
                Schg DECIMAL(16,2) PATH '$.Schg',
                Dchg DECIMAL(16,2) PATH '$.Dchg',
                Achg DECIMAL(16,2) PATH '$.Achg',
                Mchg DECIMAL(16,2) PATH '$.Mchg',
                MtlCost DECIMAL(16,2) PATH '$.MtlCost',
                RowAmount DECIMAL(16,2) PATH '$.RowAmount',
                CGSTPer DECIMAL(6,2) PATH '$.CGSTPer',
                SGSTPer DECIMAL(6,2) PATH '$.SGSTPer',
                IGSTPer DECIMAL(6,2) PATH '$.IGSTPer',
                CGSTAmount DECIMAL(16,2) PATH '$.CGSTAmount',
                SGSTAmount DECIMAL(16,2) PATH '$.SGSTAmount',
                IGSTAmount DECIMAL(16,2) PATH '$.IGSTAmount',
                HSN VARCHAR(20) PATH '$.HSN',
                HSNCode VARCHAR(20) PATH '$.HSNCode')) d;

        INSERT INTO tbl_Purchase_Services
            (PurchaseId, SlNo, ServiceName, HSN, ServiceBillNo, ServiceValue, CGSTPer, SGSTPer, IGSTPer,
             CGSTAmount, SGSTAmount, IGSTAmount, TotalAmount, Rdof, NetAmount)
        SELECT v_id, s.rn, UPPER(TRIM(s.ServiceName)), TRIM(IFNULL(NULLIF(s.HSN, ''), IFNULL(s.HSNCode, ''))),
               UPPER(TRIM(IFNULL(s.ServiceBillNo, ''))), IFNULL(s.ServiceValue, 0), IFNULL(s.CGSTPer, 0),
               IFNULL(s.SGSTPer, 0), IFNULL(s.IGSTPer, 0), IFNULL(s.CGSTAmount, 0), IFNULL(s.SGSTAmount, 0),
               IFNULL(s.IGSTAmount, 0), IFNULL(s.TotalAmount, 0), IFNULL(s.Rdof, 0), IFNULL(s.NetAmount, 0)
        FROM JSON_TABLE(v_services, '$[*]' COLUMNS (
                rn FOR ORDINALITY,
                ServiceName VARCHAR(100) PATH '$.ServiceName',
                HSN VARCHAR(20) PATH '$.HSN',
                HSNCode VARCHAR(20) PATH '$.HSNCode',
                ServiceBillNo VARCHAR(60) PATH '$.ServiceBillNo',
                ServiceValue DECIMAL(16,2) PATH '$.ServiceValue',
                CGSTPer DECIMAL(6,2) PATH '$.CGSTPer',
                SGSTPer DECIMAL(6,2) PATH '$.SGSTPer',
                IGSTPer DECIMAL(6,2) PATH '$.IGSTPer',
                CGSTAmount DECIMAL(16,2) PATH '$.CGSTAmount',
                SGSTAmount DECIMAL(16,2) PATH '$.SGSTAmount',
                IGSTAmount DECIMAL(16,2) PATH '$.IGSTAmount',
                TotalAmount DECIMAL(16,2) PATH '$.TotalAmount',
                Rdof DECIMAL(10,2) PATH '$.Rdof',
                NetAmount DECIMAL(16,2) PATH '$.NetAmount')) s
        WHERE TRIM(IFNULL(s.ServiceName, '')) <> '';
        CALL sp_Purchase_Post(v_id, 1);
        COMMIT;

        SELECT v_id AS PurchaseId, v_bill AS BillInvoiceNo, 'SUCCESS' AS Status, 'Purchase saved.' AS Message;

    ELSEIF v_op = 'SAVE_OLD_PURCHASE' THEN
        IF TRIM(IFNULL(JSON_VALUE(p_data, '$.CustomerName'), '')) = '' THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Customer / Supplier Name is required.';
        END IF;
        IF IFNULL(JSON_LENGTH(v_details), 0) = 0 THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'At least one active purchase row is required.';
        END IF;
        IF v_bill = '' THEN
            -- Sp_Purchase_Gen answers the number as a row of its own and leaves it in
            -- @OldGoldBillNo; the screens read the row that carries PurchaseId.
            CALL Sp_Purchase_Gen(JSON_OBJECT('OpMode', 'GENERATE_OLD_GOLD_BILL_NO', 'BillDate', DATE_FORMAT(v_date, '%Y-%m-%d'),
                                             'BranchId', v_branch, 'BillCategory', v_cat));
            SET v_bill = @OldGoldBillNo;
        END IF;

        START TRANSACTION;
        SET v_id = NULL;
        SELECT PurchaseId INTO v_id FROM tbl_Purchase_Master
        WHERE DocType = 'OLD_PURCHASE' AND BillInvoiceNo = v_bill ORDER BY PurchaseId LIMIT 1;
        IF v_id IS NULL THEN
            INSERT INTO tbl_Purchase_Master (DocType, Source, BranchId, BillInvoiceNo, BillDate, ReceiptType, BillMode)
            VALUES ('OLD_PURCHASE', 'ENTRY', v_branch, v_bill, v_date, 'BILL OF SUPPLY', '');
            SET v_id = LAST_INSERT_ID();
        END IF;
        UPDATE tbl_Purchase_Master
        SET BranchId = v_branch, BillDate = v_date, BillCategory = v_cat,
            CustomerName = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.CustomerName'), ''))),
            Mobile = TRIM(IFNULL(JSON_VALUE(p_data, '$.Mobile'), '')),
            Address1 = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Address1'), ''))),
            Address2 = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Address2'), ''))),
            Pin = TRIM(IFNULL(JSON_VALUE(p_data, '$.Pin'), '')),
            Post = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Post'), ''))),
            District = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.District'), ''))),
            State = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.State'), ''))),
            TotalAmount = IFNULL(JSON_VALUE(p_data, '$.TotalAmount'), 0),
            TotalValue = IFNULL(JSON_VALUE(p_data, '$.TotalAmount'), 0),
            NetAmount = IFNULL(JSON_VALUE(p_data, '$.NetAmount'), 0),
            RoundOff = IFNULL(JSON_VALUE(p_data, '$.NetAmount'), 0) - IFNULL(JSON_VALUE(p_data, '$.TotalAmount'), 0),
            Remarks = TRIM(IFNULL(JSON_VALUE(p_data, '$.Remarks'), '')),
            UpdatedAt = NOW()
        WHERE PurchaseId = v_id;
        DELETE FROM tbl_Purchase_Details WHERE PurchaseId = v_id;

        INSERT INTO tbl_Purchase_Details
            (PurchaseId, SlNo, Description, Unit, Grwt, Stwt, Dipwt, Ntwt, Purity, XrfValue, Rate, Schg, Dchg,
             MtlCost, RowAmount, TaxOldType)
        SELECT v_id, IFNULL(IFNULL(d.Slno1, d.SlNo2), d.rn), UPPER(TRIM(IFNULL(NULLIF(d.ItemName, ''), 'OLD GOLD'))), 1,
               IFNULL(d.Grwt, 0), IFNULL(d.Stwt, 0), IFNULL(d.Dipwt, 0), IFNULL(d.Ntwt, 0),
               UPPER(TRIM(IFNULL(d.Purity, ''))), IFNULL(d.XrfValue, 0), IFNULL(d.Rate, 0),
               IFNULL(d.Schg, 0), IFNULL(d.Dchg, 0),
               GREATEST(0, IFNULL(d.Amount, 0) - IFNULL(d.Schg, 0) - IFNULL(d.Dchg, 0)),
               IFNULL(d.Amount, 0), UPPER(TRIM(IFNULL(d.TaxOldType, '')))
        FROM JSON_TABLE(v_details, '$[*]' COLUMNS (
                rn FOR ORDINALITY,
                Slno1 INT PATH '$.Slno',
                SlNo2 INT PATH '$.SlNo',
                ItemName VARCHAR(200) PATH '$.ItemName',
                Grwt DECIMAL(14,3) PATH '$.Grwt',
                Stwt DECIMAL(14,3) PATH '$.Stwt',
                Dipwt DECIMAL(14,3) PATH '$.Dipwt',
                Ntwt DECIMAL(14,3) PATH '$.Ntwt',
                Purity VARCHAR(20) PATH '$.Purity',
                XrfValue DECIMAL(10,3) PATH '$.XrfValue',
                Rate DECIMAL(14,2) PATH '$.Rate',
                Schg DECIMAL(16,2) PATH '$.Schg',
                Dchg DECIMAL(16,2) PATH '$.Dchg',
                Amount DECIMAL(16,2) PATH '$.Amount',
                TaxOldType VARCHAR(50) PATH '$.TaxOldType')) d;
        CALL sp_Purchase_Post(v_id, 1);
        COMMIT;

        SELECT v_id AS PurchaseId, v_bill AS BillInvoiceNo, 'SUCCESS' AS Status, 'Old purchase saved.' AS Message;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Purchase: unknown OpMode';
    END IF;
END$$
DELIMITER ;

-- Sp_Refining (company database): refining of melted-gold purchase bills (purchase.sql's
-- tbl_Purchase_Master / tbl_Purchase_Details, bill category MELTED GOLD).
--   GET_PURCHASE_BILLS  the bills, with supplier, net weight and whether they are refined
--   LOAD_PROCESSES      Purbillno, Category -> the saved process chain (IsEditMode 1), else the
--                       base processes of the category (tbl_Base_Process) to fill in
--   SAVE_PROCESS        saves the chain (Processes[]); when the refiner has refine charge
--                       settings, raises the refined-gold sale bill back to him (numbered by
--                       sp_GetNextSequenceNumber, SALES, the bill category's BillPrefix or RFS)
--                       and answers its figures for the invoice print.
-- Stock (tbl_Stock_Movements, DocType REFINING): the bill leaves the register of its category as it
-- came in (one row per purity of its lines, their gross and net weights); its net weight enters the
-- REFINED GOLD REGISTER with the purification and process losses; the sold refined weight leaves it again.
DELIMITER $$
CREATE OR REPLACE PROCEDURE Sp_Refining(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_bill VARCHAR(60) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.Purbillno'), ''));

    IF v_op = 'GET_PURCHASE_BILLS' THEN
        SELECT m.PurchaseId, m.BillInvoiceNo, m.BillDate, m.BillCategory, m.BillMode, m.BillRate AS Rate, m.BranchId,
               m.SupplierId, IFNULL(l.AcName, m.SupplierId) AS SupplierName, IFNULL(l.Address1, '') AS Address1,
               IFNULL(l.Address2, '') AS Address2, IFNULL(l.GSTIN, '') AS GSTIN,
               IFNULL((SELECT SUM(d.Ntwt) FROM tbl_Purchase_Details d WHERE d.PurchaseId = m.PurchaseId), 0) AS TotalNtwt,
               IF(r.RefiningId IS NULL, 0, 1) AS IsEditMode, r.ProcessDate, r.AssPty, r.RefPurity,
               IFNULL(r.SaleInvoiceNo, '') AS SaleInvoiceNo
        FROM tbl_Purchase_Master m
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = m.SupplierId
        LEFT JOIN tbl_Refining_Header r ON r.Purbillno = m.BillInvoiceNo
        WHERE m.DocType = 'PURCHASE' AND m.BillCategory = 'MELTED GOLD'
        ORDER BY m.BillDate DESC, m.PurchaseId DESC;

    ELSEIF v_op = 'LOAD_PROCESSES' THEN
        BEGIN
            DECLARE v_cat VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Category'), '')));

            IF EXISTS (SELECT 1 FROM tbl_Refining_Header WHERE Purbillno = v_bill) THEN
                SELECT p.PID, p.ProcessName, p.IsPurity, p.Isswt, p.Recwt, p.Difwt,
                       1 AS IsEditMode, h.AssPty, h.RefPurity, h.ProcessDate
                FROM tbl_Refining_Header h
                JOIN tbl_Refining_Processes p ON p.RefiningId = h.RefiningId
                WHERE h.Purbillno = v_bill
                ORDER BY p.SlNo, p.RefiningProcessId;
            ELSE
                SELECT b.PID, b.Process AS ProcessName, IF(UPPER(b.Purity) = 'YES', 1, 0) AS IsPurity,
                       0.000 AS Isswt, 0.000 AS Recwt, 0.000 AS Difwt,
                       0 AS IsEditMode, 0.000 AS AssPty, 99.900 AS RefPurity, CURDATE() AS ProcessDate
                FROM tbl_Base_Process b
                WHERE FIND_IN_SET(v_cat, UPPER(REPLACE(REPLACE(b.Categories, ', ', ','), ' ,', ','))) > 0
                ORDER BY b.PID;
            END IF;
        END;

    ELSEIF v_op = 'SAVE_PROCESS' THEN
        BEGIN
            DECLARE v_id BIGINT DEFAULT NULL;
            DECLARE v_sup VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.SupplierId'), ''));
            DECLARE v_date DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.ProcessDate'), ''), CURDATE()), 10));
            DECLARE v_ass DECIMAL(8,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.AssPty'), 0);
            DECLARE v_ref DECIMAL(8,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.RefPurity'), 99.9);
            DECLARE v_branch INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BranchId'), 1);
            DECLARE v_pid BIGINT DEFAULT NULL;
            DECLARE v_cat VARCHAR(100) DEFAULT '';
            DECLARE v_mode VARCHAR(20) DEFAULT '';
            DECLARE v_rate DECIMAL(14,2) DEFAULT 0;
            DECLARE v_ptv DECIMAL(16,2) DEFAULT 0;
            DECLARE v_pgst DECIMAL(6,2) DEFAULT 3;
            DECLARE v_hsn VARCHAR(20) DEFAULT '';
            DECLARE v_prefix VARCHAR(20) DEFAULT '';
            DECLARE v_isswt DECIMAL(14,3) DEFAULT 0;
            DECLARE v_salewt DECIMAL(14,3) DEFAULT 0;
            DECLARE v_ploss DECIMAL(14,3) DEFAULT 0;
            DECLARE v_oloss DECIMAL(14,3) DEFAULT 0;
            DECLARE v_haschg TINYINT DEFAULT 0;
            DECLARE v_refchg DECIMAL(14,3) DEFAULT 0;
            DECLARE v_refgst DECIMAL(6,2) DEFAULT 0;
            DECLARE v_chgamt DECIMAL(16,2) DEFAULT 0;
            DECLARE v_local TINYINT DEFAULT 1;
            DECLARE v_two TINYINT DEFAULT 0;
            DECLARE v_stax DECIMAL(16,2) DEFAULT 0;
            DECLARE v_gst DECIMAL(16,2) DEFAULT 0;
            DECLARE v_saleno VARCHAR(100) DEFAULT '';
            DECLARE v_bcode VARCHAR(20) DEFAULT '';
            DECLARE v_fy VARCHAR(10);
            DECLARE v_svc VARCHAR(100) DEFAULT 'REFINING CHARGES';
            DECLARE v_svchsn VARCHAR(20) DEFAULT '9988';
            DECLARE EXIT HANDLER FOR SQLEXCEPTION
            BEGIN
                ROLLBACK;
                RESIGNAL;
            END;

            SELECT m.PurchaseId, m.BillCategory, m.BillMode, m.BillRate, m.TaxableValue
              INTO v_pid, v_cat, v_mode, v_rate, v_ptv
            FROM tbl_Purchase_Master m
            WHERE m.BillInvoiceNo = v_bill AND m.DocType = 'PURCHASE' AND (v_sup = '' OR m.SupplierId = v_sup)
            ORDER BY m.PurchaseId DESC LIMIT 1;
            IF v_pid IS NULL THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Purchase bill not found.';
            END IF;
            IF v_ass <= 0 THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Please enter a valid Assay Purity value.';
            END IF;
            IF IFNULL(JSON_LENGTH(p_data, '$.Processes'), 0) = 0 THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The bill''s category has no refining processes (Base Process).';
            END IF;

            -- The bill's GST rate and gold HSN from its category; its prefix for the sale bill.
            SELECT IFNULL(NULLIF(h.GSTPercent, 0), 3), IFNULL(h.HSNCode, ''), IFNULL(NULLIF(TRIM(c.BillPrefix), ''), 'RFS'),
                   IF(IFNULL(c.AllowBranchPrefix, 1) = 1, IFNULL(b.BranchCode, ''), '')
              INTO v_pgst, v_hsn, v_prefix, v_bcode
            FROM (SELECT 1 AS one) x
            LEFT JOIN tbl_Categories c ON c.CategoryName = v_cat
            LEFT JOIN tbl_Hsn h ON h.HSNID = c.HSNID
            LEFT JOIN tbl_Branches b ON b.BranchId = v_branch;

            -- The refiner's charge per gram and its GST rate.
            SELECT 1, RefChg, GstRate INTO v_haschg, v_refchg, v_refgst
            FROM tbl_Refine_Settings WHERE SupplierId = v_sup;
            SELECT s.ServiceName, IFNULL(h.HSNCode, '9988') INTO v_svc, v_svchsn
            FROM tbl_Services s LEFT JOIN tbl_Hsn h ON h.HSNID = s.HSNID
            WHERE s.ServiceName LIKE '%REFIN%' ORDER BY s.ServiceId LIMIT 1;
            SELECT IF(IFNULL(l.StateCode, '') = '' OR IFNULL(b.StateCode, '') = '' OR l.StateCode = b.StateCode, 1, 0)
              INTO v_local
            FROM (SELECT 1 AS one) x
            LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = v_sup
            LEFT JOIN tbl_Branches b ON b.BranchId = v_branch;

            START TRANSACTION;

            SELECT RefiningId, SaleInvoiceNo INTO v_id, v_saleno FROM tbl_Refining_Header WHERE Purbillno = v_bill;
            IF v_id IS NULL THEN
                INSERT INTO tbl_Refining_Header (Purbillno, ProcessDate) VALUES (v_bill, v_date);
                SET v_id = LAST_INSERT_ID();
                SET v_saleno = '';
            ELSE
                DELETE FROM tbl_Refining_Processes WHERE RefiningId = v_id;
                DELETE FROM tbl_Stock_Movements WHERE DocType = 'REFINING' AND DocId = v_id;
            END IF;

            INSERT INTO tbl_Refining_Processes (RefiningId, SlNo, PID, ProcessName, IsPurity, Isswt, Recwt, Difwt)
            SELECT v_id, j.SlNo, IFNULL(j.PID, 0), UPPER(TRIM(IFNULL(j.ProcessName, ''))),
                   IFNULL((SELECT IF(UPPER(b.Purity) = 'YES', 1, 0) FROM tbl_Base_Process b WHERE b.PID = j.PID), 0),
                   IFNULL(j.Isswt, 0), IFNULL(j.Recwt, 0), IFNULL(j.Difwt, 0)
            FROM JSON_TABLE(p_data, '$.Processes[*]' COLUMNS (
                    SlNo FOR ORDINALITY,
                    PID INT PATH '$.PID',
                    ProcessName VARCHAR(100) PATH '$.ProcessName',
                    Isswt DECIMAL(14,3) PATH '$.Isswt',
                    Recwt DECIMAL(14,3) PATH '$.Recwt',
                    Difwt DECIMAL(14,3) PATH '$.Difwt')) j;

            -- The chain: the first process is issued the bill's weight, the last one's received
            -- weight is the refined gold.
            SELECT Isswt INTO v_isswt FROM tbl_Refining_Processes WHERE RefiningId = v_id ORDER BY SlNo LIMIT 1;
            SELECT Recwt INTO v_salewt FROM tbl_Refining_Processes WHERE RefiningId = v_id ORDER BY SlNo DESC LIMIT 1;
            SELECT IFNULL(SUM(IF(ProcessName LIKE '%PURIFICATION DIFFERENCE%', Difwt, 0)), 0),
                   IFNULL(SUM(IF(ProcessName LIKE '%PURIFICATION DIFFERENCE%', 0, Difwt)), 0)
              INTO v_ploss, v_oloss
            FROM tbl_Refining_Processes WHERE RefiningId = v_id;

            IF v_haschg = 1 THEN
                -- The refined-gold sale bill: the gold at the bill's taxable value plus the
                -- refining charge; one invoice line when both carry the same GST rate, else two.
                SET v_chgamt = ROUND(v_refchg * v_salewt, 2);
                SET v_two = IF(v_refgst <> v_pgst AND v_chgamt > 0, 1, 0);
                SET v_stax = v_ptv + v_chgamt;
                SET v_gst = IF(v_two = 1, ROUND(v_ptv * v_pgst / 100, 2) + ROUND(v_chgamt * v_refgst / 100, 2),
                               ROUND(v_stax * v_pgst / 100, 2));
                IF IFNULL(v_saleno, '') = '' THEN
                    SET v_fy = CONCAT(LPAD(MOD(YEAR(v_date) - IF(MONTH(v_date) < 4, 1, 0), 100), 2, '0'), '-',
                                      LPAD(MOD(YEAR(v_date) + IF(MONTH(v_date) < 4, 0, 1), 100), 2, '0'));
                    CALL sp_GetNextSequenceNumber('SALES', v_bcode, v_fy, v_prefix, v_saleno);
                END IF;
            ELSE
                SET v_saleno = '';
            END IF;

            UPDATE tbl_Refining_Header SET
                Category = v_cat, SupplierId = v_sup, BranchId = v_branch, ProcessDate = v_date,
                AssPty = v_ass, RefPurity = v_ref, Isswt = v_isswt, PurityLoss = v_ploss, ProcessLoss = v_oloss,
                Salewt = v_salewt, SaleInvoiceNo = v_saleno, Rate = v_rate, PurchaseGstRate = v_pgst,
                PurchaseTaxableValue = v_ptv, RefchgAmount = v_chgamt, RefGst = v_refgst, SaleTaxableValue = v_stax,
                SaleCGSTAmount = IF(v_local = 1, ROUND(v_gst / 2, 2), 0),
                SaleSGSTAmount = IF(v_local = 1, v_gst - ROUND(v_gst / 2, 2), 0),
                SaleIGSTAmount = IF(v_local = 1, 0, v_gst),
                TotalAmount = v_stax + v_gst, UpdatedAt = NOW()
            WHERE RefiningId = v_id;

            -- Out of the bill's register, into (and, sold, out of) the refined gold register.
            INSERT INTO tbl_Stock_Movements
                (BranchId, TrDate, DocType, DocId, DocNo, RefNo, RegisterId, RegisterName, Category, Metal, Purity,
                 PartyCode, PartyName, OutGrwt, OutNtwt)
            SELECT v_branch, v_date, 'REFINING', v_id, v_bill, v_bill, rm.RegisterID, x.RegisterName, v_cat,
                   IFNULL(x.MetalName, 'GOLD'), d.Purity, v_sup, IFNULL(l.AcName, ''), d.Grwt, d.Ntwt
            FROM (SELECT COALESCE(NULLIF(TRIM(c.RegisterName), ''), CONCAT(v_cat, ' REGISTER')) AS RegisterName, mt.MetalName
                  FROM (SELECT 1 AS one) o
                  LEFT JOIN tbl_Categories c ON c.CategoryName = v_cat
                  LEFT JOIN tbl_Metals mt ON mt.MetalId = c.MetalId) x
            JOIN (SELECT Purity, SUM(Grwt) AS Grwt, SUM(Ntwt) AS Ntwt FROM tbl_Purchase_Details
                  WHERE PurchaseId = v_pid GROUP BY Purity) d
            LEFT JOIN tbl_Register_Master rm ON rm.RegisterName = x.RegisterName
            LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = v_sup;
            INSERT INTO tbl_Stock_Movements
                (BranchId, TrDate, DocType, DocId, DocNo, RefNo, RegisterId, RegisterName, Category, Metal, Purity,
                 PartyCode, PartyName, InGrwt, InNtwt, LossWt, DiffWt, OutGrwt, OutNtwt)
            SELECT v_branch, v_date, 'REFINING', v_id, v_saleno, v_bill, rm.RegisterID, 'REFINED GOLD REGISTER', v_cat,
                   'GOLD', CAST(v_ref AS DOUBLE), v_sup, IFNULL(l.AcName, ''), v_isswt, v_isswt, v_ploss, v_oloss,
                   IF(v_saleno <> '', v_salewt, 0), IF(v_saleno <> '', v_salewt, 0)
            FROM (SELECT 1 AS one) o
            LEFT JOIN tbl_Register_Master rm ON rm.RegisterName = 'REFINED GOLD REGISTER'
            LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = v_sup;

            COMMIT;

            SELECT IF(v_saleno <> '', 1, 0) AS SaleBillGenerated, v_saleno AS SaleInvoiceNo, v_id AS RefiningId,
                   v_local AS IsLocalCustomer, v_two AS IsTwoLineBilling, v_pgst AS PurchaseGstRate,
                   v_ptv AS PurchaseTaxableValue, v_chgamt AS RefchgAmount, v_refgst AS RefGst, v_rate AS Rate,
                   v_salewt AS Salewt, v_stax AS SaleTaxableValue,
                   IF(v_local = 1, ROUND(v_gst / 2, 2), 0) AS SaleCGSTAmount,
                   IF(v_local = 1, v_gst - ROUND(v_gst / 2, 2), 0) AS SaleSGSTAmount,
                   IF(v_local = 1, 0, v_gst) AS SaleIGSTAmount, v_stax + v_gst AS TotalAmount,
                   IFNULL(NULLIF(v_mode, ''), 'FIXED') AS BillMode,
                   IFNULL(l.AcName, v_sup) AS CustomerName, IFNULL(l.Address1, '') AS CustomerAddress1,
                   IFNULL(l.Address2, '') AS CustomerAddress2, IFNULL(l.GSTIN, '') AS CustomerGstin,
                   IFNULL(l.State, '') AS CustomerState, IFNULL(l.StateCode, '') AS CustomerStateCode,
                   v_svc AS RefiningServiceName, v_svchsn AS RefiningHsnCode,
                   IFNULL(NULLIF(v_hsn, ''), '7108') AS RefinedGoldHsnCode
            FROM (SELECT 1 AS one) o
            LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = v_sup;
        END;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Sp_Refining: unknown OpMode';
    END IF;
END$$
DELIMITER ;

-- sp_Ratefixing (company database): rate fixing of unfixed purchases. An UNFIXED supplier bill is
-- booked at BillRate for metal of BillPurity; its quantity in that purity is the lines' pure weight
-- scaled to the bill purity (pure x 100 / BillPurity; the net weight when the lines carry no pure
-- weight), and it is fixed, in one or more documents, at a final rate.
--   ENSURE_SCHEMA           adds the purchase columns FixedQty / IsRateFixed and the table
--                           tbl_Rate_Fixing where a database lacks them
--   GET_SUPPLIERS           supplier ledgers (AcCode, AcName)
--   GET_UNFIXED_PURCHASES   AcCode's unfixed bills with quantity left: TotalQty, FixedQty,
--                           RemainingQty, ProvisionalRate (the bill rate), ...
--   GENERATE_DOC_NO         next PF-<year>-nnnn (scalar)
--   SAVE_FIXING             records a fixing; refuses a quantity of 0 or above what is left, a final
--                           rate of 0, or a bill that is not unfixed. A document number already used
--                           is replaced by the next one. Answers FixingDocNo, PurchaseId, Status,
--                           Message.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Ratefixing(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_prefix VARCHAR(20) DEFAULT CONCAT('PF-', YEAR(CURDATE()), '-');
    DECLARE v_docno VARCHAR(30);
    DECLARE v_last INT;
    DECLARE v_msg VARCHAR(500);

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        RESIGNAL;
    END;

    IF v_op = 'ENSURE_SCHEMA' THEN
        IF NOT EXISTS (SELECT 1 FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE()
                       AND TABLE_NAME = 'tbl_Purchase_Master' AND COLUMN_NAME = 'FixedQty') THEN
            ALTER TABLE tbl_Purchase_Master ADD COLUMN FixedQty DECIMAL(14,3) NOT NULL DEFAULT 0;
        END IF;
        IF NOT EXISTS (SELECT 1 FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE()
                       AND TABLE_NAME = 'tbl_Purchase_Master' AND COLUMN_NAME = 'IsRateFixed') THEN
            ALTER TABLE tbl_Purchase_Master ADD COLUMN IsRateFixed TINYINT NOT NULL DEFAULT 0;
        END IF;
        CREATE TABLE IF NOT EXISTS tbl_Rate_Fixing (
            FixingId            BIGINT NOT NULL AUTO_INCREMENT,
            BranchId            INT NOT NULL DEFAULT 1,
            FixingDocNo         VARCHAR(30) NOT NULL,
            FixingDate          DATE NOT NULL,
            PurchaseId          BIGINT NOT NULL,
            SupplierAcCode      VARCHAR(30) NOT NULL DEFAULT '',
            SupplierName        VARCHAR(200) NOT NULL DEFAULT '',
            FixedQty            DECIMAL(14,3) NOT NULL DEFAULT 0,
            ProvisionalRate     DECIMAL(14,2) NOT NULL DEFAULT 0,
            FinalRate           DECIMAL(14,2) NOT NULL DEFAULT 0,
            ProvisionalValue    DECIMAL(16,2) NOT NULL DEFAULT 0,
            FinalValue          DECIMAL(16,2) NOT NULL DEFAULT 0,
            RateDiffAmount      DECIMAL(16,2) NOT NULL DEFAULT 0,
            DiffType            VARCHAR(10) NOT NULL DEFAULT 'INCREASE',
            SupplierRef         VARCHAR(100) NOT NULL DEFAULT '',
            Remarks             VARCHAR(500) NOT NULL DEFAULT '',
            CreatedAt           DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
            PRIMARY KEY (FixingId),
            UNIQUE KEY uq_RateFixing_DocNo (FixingDocNo),
            KEY ix_RateFixing_Purchase (PurchaseId)
        );
        SELECT 'SUCCESS' AS Status, 'Rate fixing tables are ready.' AS Message;

    ELSEIF v_op = 'GET_SUPPLIERS' THEN
        SELECT AcCode, AcName, LedgerType, GSTIN, BranchId
        FROM tbl_Acc_Ledgers
        WHERE LedgerType = 'SUPPLIER' AND IsActive = 1
        ORDER BY AcName;

    ELSEIF v_op = 'GET_UNFIXED_PURCHASES' THEN
        SELECT q.PurchaseId, q.BillInvoiceNo, q.BillDate, q.BillCategory, q.BillPurity, q.TotalNtwt, q.TotalPure,
               q.TotalQty, q.FixedQty, ROUND(q.TotalQty - q.FixedQty, 3) AS RemainingQty,
               q.ProvisionalRate, ROUND((q.TotalQty - q.FixedQty) * q.ProvisionalRate, 2) AS ProvisionalValue,
               q.NetAmount
        FROM (SELECT p.PurchaseId, p.BillInvoiceNo, p.BillDate, p.BillCategory, p.BillPurity, p.BillRate AS ProvisionalRate,
                     p.NetAmount, d.TotalNtwt, d.TotalPure,
                     ROUND(IF(d.TotalPure > 0 AND CAST(p.BillPurity AS DECIMAL(8,3)) > 0,
                              d.TotalPure * 100 / CAST(p.BillPurity AS DECIMAL(8,3)),
                              IF(d.TotalPure > 0, d.TotalPure, d.TotalNtwt)), 3) AS TotalQty,
                     (SELECT IFNULL(SUM(f.FixedQty), 0) FROM tbl_Rate_Fixing f WHERE f.PurchaseId = p.PurchaseId) AS FixedQty
              FROM tbl_Purchase_Master p
              JOIN (SELECT PurchaseId, SUM(Ntwt) AS TotalNtwt, SUM(Pure) AS TotalPure
                    FROM tbl_Purchase_Details GROUP BY PurchaseId) d ON d.PurchaseId = p.PurchaseId
              WHERE p.DocType = 'PURCHASE' AND p.BillMode = 'UNFIXED'
                AND p.SupplierId = TRIM(IFNULL(JSON_VALUE(p_data, '$.AcCode'), ''))) q
        WHERE q.TotalQty - q.FixedQty > 0.0005
        ORDER BY q.BillDate, q.PurchaseId;

    ELSEIF v_op = 'GENERATE_DOC_NO' THEN
        SELECT MAX(CAST(SUBSTRING(FixingDocNo, CHAR_LENGTH(v_prefix) + 1) AS UNSIGNED)) INTO v_last
        FROM tbl_Rate_Fixing
        WHERE LEFT(FixingDocNo, CHAR_LENGTH(v_prefix)) = v_prefix
          AND SUBSTRING(FixingDocNo, CHAR_LENGTH(v_prefix) + 1) REGEXP '^[0-9]+$';
        SELECT CONCAT(v_prefix, LPAD(IFNULL(v_last, 0) + 1, 4, '0')) AS FixingDocNo;

    ELSEIF v_op = 'SAVE_FIXING' THEN
        BEGIN
            DECLARE v_pid BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.PurchaseId'), 0);
            DECLARE v_qty DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.FixedQty'), 0);
            DECLARE v_final DECIMAL(14,2) DEFAULT IFNULL(JSON_VALUE(p_data, '$.FinalRate'), 0);
            DECLARE v_total DECIMAL(14,3) DEFAULT NULL;
            DECLARE v_fixed DECIMAL(14,3) DEFAULT 0;

            SELECT ROUND(IF(SUM(d.Pure) > 0 AND CAST(p.BillPurity AS DECIMAL(8,3)) > 0,
                            SUM(d.Pure) * 100 / CAST(p.BillPurity AS DECIMAL(8,3)),
                            IF(SUM(d.Pure) > 0, SUM(d.Pure), SUM(d.Ntwt))), 3)
            INTO v_total
            FROM tbl_Purchase_Master p
            JOIN tbl_Purchase_Details d ON d.PurchaseId = p.PurchaseId
            WHERE p.PurchaseId = v_pid AND p.DocType = 'PURCHASE' AND p.BillMode = 'UNFIXED'
            GROUP BY p.PurchaseId, p.BillPurity;
            IF v_total IS NULL THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The selected purchase is not an unfixed purchase.';
            END IF;
            SELECT IFNULL(SUM(FixedQty), 0) INTO v_fixed FROM tbl_Rate_Fixing WHERE PurchaseId = v_pid;
            IF v_qty <= 0 THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Fixed Quantity must be greater than 0.';
            END IF;
            IF v_qty > v_total - v_fixed + 0.0005 THEN
                SET v_msg = CONCAT('Fixed Quantity (', FORMAT(v_qty, 3), 'g) cannot exceed remaining unfixed quantity (',
                                   FORMAT(v_total - v_fixed, 3), 'g).');
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
            END IF;
            IF v_final <= 0 THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Final Rate must be greater than 0.';
            END IF;

            START TRANSACTION;
            SET v_docno = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.FixingDocNo'), '')));
            IF v_docno = '' OR EXISTS (SELECT 1 FROM tbl_Rate_Fixing WHERE FixingDocNo = v_docno) THEN
                SELECT MAX(CAST(SUBSTRING(FixingDocNo, CHAR_LENGTH(v_prefix) + 1) AS UNSIGNED)) INTO v_last
                FROM tbl_Rate_Fixing
                WHERE LEFT(FixingDocNo, CHAR_LENGTH(v_prefix)) = v_prefix
                  AND SUBSTRING(FixingDocNo, CHAR_LENGTH(v_prefix) + 1) REGEXP '^[0-9]+$';
                SET v_docno = CONCAT(v_prefix, LPAD(IFNULL(v_last, 0) + 1, 4, '0'));
            END IF;
            INSERT INTO tbl_Rate_Fixing
                (BranchId, FixingDocNo, FixingDate, PurchaseId, SupplierAcCode, SupplierName, FixedQty, ProvisionalRate,
                 FinalRate, ProvisionalValue, FinalValue, RateDiffAmount, DiffType, SupplierRef, Remarks)
            VALUES
                (IFNULL(JSON_VALUE(p_data, '$.BranchId'), 1), v_docno,
                 IFNULL(DATE(LEFT(JSON_VALUE(p_data, '$.FixingDate'), 10)), CURDATE()), v_pid,
                 TRIM(IFNULL(JSON_VALUE(p_data, '$.SupplierAcCode'), '')),
                 TRIM(IFNULL(JSON_VALUE(p_data, '$.SupplierName'), '')),
                 v_qty, IFNULL(JSON_VALUE(p_data, '$.ProvisionalRate'), 0), v_final,
                 IFNULL(JSON_VALUE(p_data, '$.ProvisionalValue'), 0),
                 IFNULL(JSON_VALUE(p_data, '$.FinalValue'), 0),
                 IFNULL(JSON_VALUE(p_data, '$.RateDiffAmount'), 0),
                 UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.DiffType'), 'INCREASE'))),
                 TRIM(IFNULL(JSON_VALUE(p_data, '$.SupplierRef'), '')),
                 TRIM(IFNULL(JSON_VALUE(p_data, '$.Remarks'), '')));
            UPDATE tbl_Purchase_Master
            SET FixedQty = v_fixed + v_qty, IsRateFixed = IF(v_total - v_fixed - v_qty <= 0.0005, 1, 0)
            WHERE PurchaseId = v_pid;
            COMMIT;
            SELECT v_docno AS FixingDocNo, v_pid AS PurchaseId, 'SUCCESS' AS Status, 'Rate fixing saved.' AS Message;
        END;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Ratefixing: unknown OpMode';
    END IF;
END$$
DELIMITER ;

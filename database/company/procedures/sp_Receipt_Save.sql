-- sp_Receipt_Save (company database): SAVE_RECEIPT saves a receipt of goods back from a karigar /
-- supplier with its SummaryRows[] and Services[] (ReceiptID > 0 replaces that receipt). The
-- receipt clears the issue voucher it names (IssueID, else the voucher numbered IssueVoucherNo),
-- which then leaves the pending list; the pieces of a same-stock-return voucher (approval,
-- hallmarking, repair) are back in stock. A new receipt numbered as the screen previewed it
-- takes that number of sp_GetNextSequenceNumber (RECEIPT, the category's prefix, the branch
-- code, the financial year, else the prefix, branch code and year the number itself reads);
-- a number typed by hand is kept as it is.
-- Every row comes into its category's register
-- (tbl_Stock_Movements). Refused, with Status ERROR and a Message: no party, no number, no row,
-- a number another receipt has, a voucher another receipt has already cleared.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Receipt_Save(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_id BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ReceiptID'), 0);
    DECLARE v_no VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.DocumentNo'), ''));
    DECLARE v_branch INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BranchId'), 1);
    DECLARE v_date DATETIME DEFAULT IFNULL(CAST(NULLIF(JSON_VALUE(p_data, '$.ReceiptDate'), '') AS DATETIME), NOW());
    DECLARE v_party VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.PartyID'), ''));
    DECLARE v_vno VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.IssueVoucherNo'), ''));
    DECLARE v_issue BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.IssueID'), 0);
    DECLARE v_old_issue BIGINT DEFAULT 0;
    DECLARE v_other VARCHAR(50) DEFAULT NULL;
    DECLARE v_msg VARCHAR(500) DEFAULT '';
    DECLARE v_prefix VARCHAR(20) DEFAULT 'GSR';
    DECLARE v_bcode VARCHAR(20) DEFAULT '';
    DECLARE v_fy VARCHAR(10);
    DECLARE v_next VARCHAR(100);

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        RESIGNAL;
    END;

    IF v_op <> 'SAVE_RECEIPT' THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Receipt_Save: unknown OpMode';
    END IF;

    IF v_id > 0 AND NOT EXISTS (SELECT 1 FROM tbl_Receipt_Header WHERE ReceiptID = v_id) THEN
        SET v_id = 0;
    END IF;
    -- The voucher named by number when the screen sent no id.
    IF v_issue <= 0 AND v_vno <> '' THEN
        SELECT IssueId INTO v_issue FROM tbl_Issue_Header WHERE BillInvoiceNo = v_vno AND TransType = 'ISSUE';
        SET v_issue = IFNULL(v_issue, 0);
    END IF;
    IF v_issue > 0 THEN
        SELECT BillInvoiceNo INTO v_vno FROM tbl_Issue_Header WHERE IssueId = v_issue;
        SELECT DocumentNo INTO v_other FROM tbl_Receipt_Header
        WHERE IssueID = v_issue AND ReceiptID <> v_id LIMIT 1;
    END IF;

    IF v_party = '' THEN
        SET v_msg = 'Please select a Supplier / Karigar or load an Issue Voucher.';
    ELSEIF v_no = '' THEN
        SET v_msg = 'Please enter a Receipt / Voucher No.';
    ELSEIF IFNULL(JSON_LENGTH(p_data, '$.SummaryRows'), 0) = 0 THEN
        SET v_msg = 'Please enter at least one item or weight.';
    ELSEIF EXISTS (SELECT 1 FROM tbl_Receipt_Header WHERE DocumentNo = v_no AND ReceiptID <> v_id) THEN
        SET v_msg = CONCAT('Receipt No. ', v_no, ' already exists.');
    ELSEIF v_other IS NOT NULL THEN
        SET v_msg = CONCAT('Issue Voucher ', v_vno, ' has already been received in Receipt ', v_other, '.');
    END IF;

    IF v_msg <> '' THEN
        SELECT 'ERROR' AS Status, v_msg AS Message, v_id AS ReceiptID, v_no AS DocumentNo;
    ELSE
        START TRANSACTION;

        IF v_id > 0 THEN
            -- Edit: undo what the receipt did, then rewrite it.
            SELECT IssueID INTO v_old_issue FROM tbl_Receipt_Header WHERE ReceiptID = v_id;
            UPDATE tbl_Barcode_Stock b
            JOIN tbl_Issue_Details d ON d.Barcode = b.Barcode AND d.IssueId = v_old_issue
            JOIN tbl_Issue_Header h ON h.IssueId = d.IssueId
            JOIN tbl_Issue_Purposes p ON p.PurposeName = h.Purpose
            SET b.Status = 'ISSUED', b.StatusRef = h.BillInvoiceNo
            WHERE v_old_issue > 0 AND d.Barcode <> '' AND p.RuleCode = 'SAME_STOCK_RETURN'
              AND b.Status = 'IN_STOCK';
            DELETE FROM tbl_Stock_Movements WHERE DocType = 'RECEIPT' AND DocId = v_id;
            DELETE FROM tbl_Receipt_Details WHERE ReceiptID = v_id;
            DELETE FROM tbl_Receipt_Services WHERE ReceiptID = v_id;
        ELSE
            -- The series the screen previews: the category's RetailBillPrefix, else its
            -- IssueVoucherPrefix + R, else REC (GSR without a category); the branch code unless
            -- the category refuses a branch prefix.
            SELECT IF(c.CategoryId IS NULL, 'GSR',
                      COALESCE(NULLIF(TRIM(c.RetailBillPrefix), ''), CONCAT(NULLIF(TRIM(c.IssueVoucherPrefix), ''), 'R'), 'REC')),
                   IF(IFNULL(c.AllowBranchPrefix, 1) = 1, IFNULL(b.BranchCode, ''), '')
              INTO v_prefix, v_bcode
            FROM (SELECT 1 AS one) x
            LEFT JOIN tbl_Categories c ON c.CategoryName = TRIM(IFNULL(JSON_VALUE(p_data, '$.Category'), ''))
            LEFT JOIN tbl_Branches b ON b.BranchId = v_branch;
            SET v_fy = CONCAT(LPAD(MOD(YEAR(v_date) - IF(MONTH(v_date) < 4, 1, 0), 100), 2, '0'), '-',
                              LPAD(MOD(YEAR(v_date) + IF(MONTH(v_date) < 4, 0, 1), 100), 2, '0'));
            CALL sp_GetNextSequenceNumber('PEEK:RECEIPT', v_bcode, v_fy, v_prefix, v_next);
            -- A number previewed under another series (loading a voucher sets its category without
            -- a new preview) advances the series it reads: <prefix>/<branch code>/<year>/<0001>.
            IF v_next <> v_no THEN
                SET v_prefix = LEFT(SUBSTRING_INDEX(v_no, '/', 1), 20);
                SET v_bcode = IF(v_no LIKE '%/%/%/%', LEFT(SUBSTRING_INDEX(SUBSTRING_INDEX(v_no, '/', 2), '/', -1), 20), '');
                SET v_fy = LEFT(SUBSTRING_INDEX(SUBSTRING_INDEX(v_no, '/', -2), '/', 1), 10);
                CALL sp_GetNextSequenceNumber('PEEK:RECEIPT', v_bcode, v_fy, v_prefix, v_next);
            END IF;
            IF v_next = v_no THEN
                CALL sp_GetNextSequenceNumber('RECEIPT', v_bcode, v_fy, v_prefix, v_next);
            END IF;

            INSERT INTO tbl_Receipt_Header (DocumentNo, ReceiptDate) VALUES (v_no, v_date);
            SET v_id = LAST_INSERT_ID();
        END IF;

        UPDATE tbl_Receipt_Header SET
            BranchId = v_branch,
            DocumentNo = v_no,
            ReceiptDate = v_date,
            Category = TRIM(IFNULL(JSON_VALUE(p_data, '$.Category'), '')),
            PartyID = v_party,
            PartyName = IFNULL(JSON_VALUE(p_data, '$.PartyName'), ''),
            BillingAddress = IFNULL(JSON_VALUE(p_data, '$.BillingAddress'), ''),
            BillingGSTIN = IFNULL(JSON_VALUE(p_data, '$.BillingGSTIN'), ''),
            IssueVoucherNo = v_vno,
            IssueID = v_issue,
            ReceiptType = IFNULL(JSON_VALUE(p_data, '$.ReceiptType'), ''),
            Purpose = IFNULL(JSON_VALUE(p_data, '$.Purpose'), ''),
            TransportMode = IFNULL(JSON_VALUE(p_data, '$.TransportMode'), ''),
            TransporterName = IFNULL(JSON_VALUE(p_data, '$.TransporterName'), ''),
            TransporterGSTIN = IFNULL(JSON_VALUE(p_data, '$.TransporterGSTIN'), ''),
            TransporterID = IFNULL(JSON_VALUE(p_data, '$.TransporterID'), ''),
            VehicleNumber = IFNULL(JSON_VALUE(p_data, '$.VehicleNumber'), ''),
            VehicleType = IFNULL(JSON_VALUE(p_data, '$.VehicleType'), ''),
            LRNo = IFNULL(JSON_VALUE(p_data, '$.LRNo'), ''),
            IssuedGrossWt = IFNULL(JSON_VALUE(p_data, '$.IssuedGrossWt'), 0),
            IssuedNetWt = IFNULL(JSON_VALUE(p_data, '$.IssuedNetWt'), 0),
            TotalGrossWt = IFNULL(JSON_VALUE(p_data, '$.TotalGrossWt'), 0),
            TotalStWt = IFNULL(JSON_VALUE(p_data, '$.TotalStWt'), 0),
            TotalDct = IFNULL(JSON_VALUE(p_data, '$.TotalDct'), 0),
            TotalAdWt = IFNULL(JSON_VALUE(p_data, '$.TotalAdWt'), 0),
            TotalNetWt = IFNULL(JSON_VALUE(p_data, '$.TotalNetWt'), 0),
            LossWt = IFNULL(JSON_VALUE(p_data, '$.LossWt'), 0),
            TaxableValue = IFNULL(JSON_VALUE(p_data, '$.TaxableValue'), 0),
            CGSTAmount = IFNULL(JSON_VALUE(p_data, '$.CGSTAmount'), 0),
            SGSTAmount = IFNULL(JSON_VALUE(p_data, '$.SGSTAmount'), 0),
            IGSTAmount = IFNULL(JSON_VALUE(p_data, '$.IGSTAmount'), 0),
            RoundOff = IFNULL(JSON_VALUE(p_data, '$.RoundOff'), 0),
            NetAmount = IFNULL(JSON_VALUE(p_data, '$.NetAmount'), 0),
            Remarks = IFNULL(JSON_VALUE(p_data, '$.Remarks'), ''),
            UpdatedAt = NOW()
        WHERE ReceiptID = v_id;

        INSERT INTO tbl_Receipt_Details
            (ReceiptID, SlNo, Barcode, Huid, Metal, Category, Item, Make, HSN, Unit, Grwt, Stwt, Dct, Dno, Adwt, Ntwt,
             Purity, Touch, Pure, Rate, TotalValue, Schg, Dchg, Achg, Mchg, OthChg, Tagwt)
        SELECT v_id, IFNULL(j.SlNo, 0), IFNULL(j.Barcode, ''), IFNULL(j.Huid, ''), IFNULL(j.Metal, ''),
               UPPER(TRIM(IFNULL(j.Category, ''))), IFNULL(j.Item, ''), IFNULL(j.Make, ''), IFNULL(j.HSN, ''),
               IFNULL(j.Unit, 0), IFNULL(j.Grwt, 0), IFNULL(j.Stwt, 0), IFNULL(j.Dct, 0), IFNULL(j.Dno, 0),
               IFNULL(j.Adwt, 0), IFNULL(j.Ntwt, 0), IFNULL(j.Purity, ''), IFNULL(j.Touch, 0), IFNULL(j.Pure, 0),
               IFNULL(j.Rate, 0), IFNULL(j.TotalValue, 0), IFNULL(j.Schg, 0), IFNULL(j.Dchg, 0), IFNULL(j.Achg, 0),
               IFNULL(j.Mchg, 0), IFNULL(j.OthChg, 0), IFNULL(j.Tagwt, 0)
        FROM JSON_TABLE(p_data, '$.SummaryRows[*]' COLUMNS (
                SlNo INT PATH '$.SlNo',
                Barcode VARCHAR(50) PATH '$.Barcode',
                Huid VARCHAR(30) PATH '$.Huid',
                Metal VARCHAR(50) PATH '$.Metal',
                Category VARCHAR(100) PATH '$.Category',
                Item VARCHAR(100) PATH '$.Item',
                Make VARCHAR(100) PATH '$.Make',
                HSN VARCHAR(20) PATH '$.HSN',
                Unit INT PATH '$.Unit',
                Grwt DECIMAL(14,3) PATH '$.Grwt',
                Stwt DECIMAL(14,3) PATH '$.Stwt',
                Dct DECIMAL(14,3) PATH '$.Dct',
                Dno DECIMAL(10,2) PATH '$.Dno',
                Adwt DECIMAL(14,3) PATH '$.Adwt',
                Ntwt DECIMAL(14,3) PATH '$.Ntwt',
                Purity VARCHAR(20) PATH '$.Purity',
                Touch DECIMAL(8,3) PATH '$.Touch',
                Pure DECIMAL(14,3) PATH '$.Pure',
                Rate DECIMAL(14,2) PATH '$.Rate',
                TotalValue DECIMAL(16,2) PATH '$.TotalValue',
                Schg DECIMAL(16,2) PATH '$.Schg',
                Dchg DECIMAL(16,2) PATH '$.Dchg',
                Achg DECIMAL(16,2) PATH '$.Achg',
                Mchg DECIMAL(16,2) PATH '$.Mchg',
                OthChg DECIMAL(16,2) PATH '$.OthChg',
                Tagwt DECIMAL(14,3) PATH '$.Tagwt')) j;

        INSERT INTO tbl_Receipt_Services
            (ReceiptID, SlNo, ServiceName, HSN, ServiceBillNo, ServiceValue, CGSTPer, CGSTAmount, SGSTPer, SGSTAmount,
             IGSTPer, IGSTAmount, TotalAmount, Rdof, NetAmount)
        SELECT v_id, j.SlNo, IFNULL(j.ServiceName, ''), IFNULL(j.HSN, ''), IFNULL(j.ServiceBillNo, ''),
               IFNULL(j.ServiceValue, 0), IFNULL(j.CGSTPer, 0), IFNULL(j.CGSTAmount, 0), IFNULL(j.SGSTPer, 0),
               IFNULL(j.SGSTAmount, 0), IFNULL(j.IGSTPer, 0), IFNULL(j.IGSTAmount, 0), IFNULL(j.TotalAmount, 0),
               IFNULL(j.Rdof, 0), IFNULL(j.NetAmount, 0)
        FROM JSON_TABLE(p_data, '$.Services[*]' COLUMNS (
                SlNo FOR ORDINALITY,
                ServiceName VARCHAR(100) PATH '$.ServiceName',
                HSN VARCHAR(20) PATH '$.HSN',
                ServiceBillNo VARCHAR(50) PATH '$.ServiceBillNo',
                ServiceValue DECIMAL(16,2) PATH '$.ServiceValue',
                CGSTPer DECIMAL(6,2) PATH '$.CGSTPer',
                CGSTAmount DECIMAL(16,2) PATH '$.CGSTAmount',
                SGSTPer DECIMAL(6,2) PATH '$.SGSTPer',
                SGSTAmount DECIMAL(16,2) PATH '$.SGSTAmount',
                IGSTPer DECIMAL(6,2) PATH '$.IGSTPer',
                IGSTAmount DECIMAL(16,2) PATH '$.IGSTAmount',
                TotalAmount DECIMAL(16,2) PATH '$.TotalAmount',
                Rdof DECIMAL(10,2) PATH '$.Rdof',
                NetAmount DECIMAL(16,2) PATH '$.NetAmount')) j;

        -- The rows come into their category's register.
        INSERT INTO tbl_Stock_Movements
            (BranchId, TrDate, DocType, DocId, DocNo, RefNo, RegisterId, RegisterName, Category, Metal, Purity,
             PartyCode, PartyName, Barcode, InPcs, InGrwt, InStwt, InDct, InAdwt, InNtwt)
        SELECT v_branch, DATE(v_date), 'RECEIPT', v_id, v_no, v_vno, rm.RegisterID, x.RegisterName, x.Category,
               x.Metal, x.Purity, v_party, IFNULL(l.AcName, IFNULL(JSON_VALUE(p_data, '$.PartyName'), '')),
               x.Barcode, x.Unit, x.Grwt, x.Stwt, x.Dct, x.Adwt, x.Ntwt
        FROM (SELECT d.*, COALESCE(NULLIF(TRIM(c.RegisterName), ''), CONCAT(d.Category, ' REGISTER')) AS RegisterName
              FROM tbl_Receipt_Details d
              LEFT JOIN tbl_Categories c ON c.CategoryName = d.Category
              WHERE d.ReceiptID = v_id) x
        LEFT JOIN tbl_Register_Master rm ON rm.RegisterName = x.RegisterName
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = v_party;

        -- The tags of a same-stock-return voucher are back in stock.
        UPDATE tbl_Barcode_Stock b
        JOIN tbl_Issue_Details d ON d.Barcode = b.Barcode AND d.IssueId = v_issue
        JOIN tbl_Issue_Header h ON h.IssueId = d.IssueId
        JOIN tbl_Issue_Purposes p ON p.PurposeName = h.Purpose
        SET b.Status = 'IN_STOCK', b.StatusRef = ''
        WHERE v_issue > 0 AND d.Barcode <> '' AND p.RuleCode = 'SAME_STOCK_RETURN' AND b.Status = 'ISSUED'
          AND b.StatusRef = h.BillInvoiceNo;

        COMMIT;

        SELECT 'SUCCESS' AS Status, CONCAT('Receipt Voucher ', v_no, ' saved.') AS Message, v_id AS ReceiptID,
               v_no AS DocumentNo;
    END IF;
END$$
DELIMITER ;

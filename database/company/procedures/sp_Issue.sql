-- sp_Issue (company database): saves an issue voucher from the Issue screen. SAVE_ISSUE saves a
-- delivery challan (TransType ISSUE) from the header, Details[] and Services[] as
-- IssueVoucherDataAccess sends them; sp_Sales hands its SAVE_ISSUE (a consignment issue of the
-- Sales screen, same payload) on here, so every challan lives in the issue tables. SAVE_SALES (a
-- purpose of nature SALE) is a sale: it is handed on to sp_Sales, which keeps every sale in
-- tbl_Sales and answers for it (SalesId, BillInvoiceNo, DocumentNo, Status, Message).
-- IssueId (or SalesId) > 0 replaces that voucher, keeping its number; otherwise the voucher takes
-- the next number of sp_GetNextSequenceNumber, as the screen previewed it: document type ISSUE,
-- SalesPrefix, the branch code when the category allows a branch prefix (GEN without one, as
-- SequenceManager previews it), FinYear (a "CREATE BUNDLE" voucher: prefix BND, branch code MMC,
-- as the screen previews it).
-- Every line goes out of its category's register (tbl_Stock_Movements, DocType ISSUE) and a
-- barcoded line's tag (tbl_Barcode_Stock) becomes ISSUED; a bundle only groups tags and moves no
-- stock. A line's category is the voucher's, unless the line names its own (the Sales screen's
-- summary rows do). Answers IssueId, SalesId (the same id), BillInvoiceNo, DocumentNo, TransType,
-- Status and Message.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Issue(IN p_data LONGTEXT)
proc: BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_id BIGINT DEFAULT 0;
    DECLARE v_no VARCHAR(50) DEFAULT '';
    DECLARE v_branch INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BranchId'), 1);
    DECLARE v_date DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.TrDate'), ''), CURDATE()), 10));
    DECLARE v_cat VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Category'), '')));
    DECLARE v_party VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.PartyID'), ''));
    DECLARE v_purpose VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Purpose'), '')));
    DECLARE v_prefix VARCHAR(20) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.SalesPrefix'), ''));
    DECLARE v_fy VARCHAR(10) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.FinYear'), ''));
    DECLARE v_bcode VARCHAR(20) DEFAULT '';
    DECLARE v_moves TINYINT;

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        RESIGNAL;
    END;

    IF v_op NOT IN ('SAVE_ISSUE', 'SAVE_SALES') THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Issue: unknown OpMode';
    END IF;
    IF v_op = 'SAVE_SALES' THEN
        CALL sp_Sales(p_data);
        LEAVE proc;
    END IF;
    IF v_party = '' THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Issue To (Party) is required.';
    END IF;
    IF IFNULL(JSON_LENGTH(p_data, '$.Details'), 0) = 0 THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'At least one active item row with unit or weight is required.';
    END IF;

    SET v_moves = IF(v_purpose = 'CREATE BUNDLE', 0, 1);
    SET v_id = IFNULL(NULLIF(JSON_VALUE(p_data, '$.IssueId'), '0'), IFNULL(JSON_VALUE(p_data, '$.SalesId'), 0));
    IF v_id > 0 AND NOT EXISTS (SELECT 1 FROM tbl_Issue_Header WHERE IssueId = v_id) THEN
        SET v_id = 0;
    END IF;

    START TRANSACTION;

    IF v_id > 0 THEN
        -- Edit: undo what the voucher did (tags back in stock, its stock rows), then rewrite it.
        SELECT BillInvoiceNo INTO v_no FROM tbl_Issue_Header WHERE IssueId = v_id;
        UPDATE tbl_Barcode_Stock b
        JOIN tbl_Issue_Details d ON d.Barcode = b.Barcode AND d.IssueId = v_id
        SET b.Status = 'IN_STOCK', b.StatusRef = ''
        WHERE d.Barcode <> '' AND b.Status = 'ISSUED' AND b.StatusRef = v_no;
        DELETE FROM tbl_Stock_Movements WHERE DocType = 'ISSUE' AND DocId = v_id;
        DELETE FROM tbl_Issue_Details WHERE IssueId = v_id;
        DELETE FROM tbl_Issue_Services WHERE IssueId = v_id;
    ELSE
        -- The next number of the series the screen previewed.
        SELECT IF(IFNULL(c.AllowBranchPrefix, 1) = 1, IFNULL(b.BranchCode, ''), '') INTO v_bcode
        FROM (SELECT 1 AS one) x
        LEFT JOIN tbl_Categories c ON c.CategoryName = v_cat
        LEFT JOIN tbl_Branches b ON b.BranchId = v_branch;
        IF v_prefix = '' THEN
            SET v_prefix = 'DLNG';
        END IF;
        -- SequenceManager previews a blank branch code as GEN.
        SET v_bcode = IF(v_bcode = '', 'GEN', v_bcode);
        IF v_purpose = 'CREATE BUNDLE' THEN
            SET v_prefix = 'BND';
            SET v_bcode = 'MMC';
        END IF;
        CALL sp_GetNextSequenceNumber('ISSUE', v_bcode, v_fy, v_prefix, v_no);
        WHILE EXISTS (SELECT 1 FROM tbl_Issue_Header WHERE BillInvoiceNo = v_no) DO
            CALL sp_GetNextSequenceNumber('ISSUE', v_bcode, v_fy, v_prefix, v_no);
        END WHILE;

        INSERT INTO tbl_Issue_Header (TransType, BranchId, BillInvoiceNo, SalesPrefix, FinYear, BillDate)
        VALUES ('ISSUE', v_branch, v_no, v_prefix, v_fy, v_date);
        SET v_id = LAST_INSERT_ID();
    END IF;

    UPDATE tbl_Issue_Header SET
        TransType = 'ISSUE',
        BranchId = v_branch,
        BillDate = v_date,
        BillCategory = v_cat,
        PartyId = v_party,
        BillingAddress = IFNULL(JSON_VALUE(p_data, '$.BillingAddress'), ''),
        BillingGSTIN = IFNULL(JSON_VALUE(p_data, '$.BillingGSTIN'), ''),
        ShippingName = IFNULL(JSON_VALUE(p_data, '$.ShippingName'), ''),
        ShippingAddress = IFNULL(JSON_VALUE(p_data, '$.ShippingAddress'), ''),
        ShippingGSTIN = IFNULL(JSON_VALUE(p_data, '$.ShippingGSTIN'), ''),
        Purpose = v_purpose,
        TransportMode = IFNULL(JSON_VALUE(p_data, '$.TransportMode'), ''),
        TransporterName = IFNULL(JSON_VALUE(p_data, '$.TransporterName'), ''),
        TransporterGSTIN = IFNULL(JSON_VALUE(p_data, '$.TransporterGSTIN'), ''),
        TransporterID = IFNULL(JSON_VALUE(p_data, '$.TransporterID'), ''),
        VehicleNumber = IFNULL(JSON_VALUE(p_data, '$.VehicleNumber'), ''),
        VehicleType = IFNULL(JSON_VALUE(p_data, '$.VehicleType'), ''),
        Distance = IFNULL(JSON_VALUE(p_data, '$.DistanceKM'), 0),
        LRNo = IFNULL(JSON_VALUE(p_data, '$.LRNo'), ''),
        LRDate = DATE(LEFT(NULLIF(JSON_VALUE(p_data, '$.LRDate'), ''), 10)),
        TotGrwt = IFNULL(JSON_VALUE(p_data, '$.TotalGrossWt'), 0),
        TotStwt = IFNULL(JSON_VALUE(p_data, '$.TotalStWt'), 0),
        TotAdwt = IFNULL(JSON_VALUE(p_data, '$.TotalAdWt'), 0),
        TotNtwt = IFNULL(JSON_VALUE(p_data, '$.TotalNetWt'), 0),
        TaxableValue = IFNULL(JSON_VALUE(p_data, '$.TaxableValue'), 0),
        TotCgst = IFNULL(JSON_VALUE(p_data, '$.CGST'), 0),
        TotSgst = IFNULL(JSON_VALUE(p_data, '$.SGST'), 0),
        TotIgst = IFNULL(JSON_VALUE(p_data, '$.IGST'), 0),
        RoundOff = IFNULL(JSON_VALUE(p_data, '$.RoundOff'), 0),
        TotalValue = IFNULL(JSON_VALUE(p_data, '$.TotalValue'), 0),
        NetAmount = IFNULL(JSON_VALUE(p_data, '$.NetAmount'), 0),
        Remarks = IFNULL(JSON_VALUE(p_data, '$.Remarks'), ''),
        IsSummaryGrid = IF(IFNULL(JSON_VALUE(p_data, '$.IsSummaryGrid'), '1') IN ('1', 'true'), 1, 0),
        UpdatedAt = NOW()
    WHERE IssueId = v_id;

    INSERT INTO tbl_Issue_Details
        (IssueId, SlNo, Category, Barcode, Huid, Metal, ItemName, Make, Unit, Grwt, Stwt, Dno, Dct, Adwt, Ntwt,
         Purity, PurityPct, PureWt, Rate, Tagwt, PurCost, TotalValue, Schg, Dchg, Mchg, OthChg,
         CGSTPer, SGSTPer, IGSTPer, CGSTAmount, SGSTAmount, IGSTAmount)
    SELECT v_id, IFNULL(j.SlNo, 0), IFNULL(NULLIF(UPPER(TRIM(j.Category)), ''), v_cat),
           UPPER(TRIM(IFNULL(j.Barcode, ''))), IFNULL(j.Huid, ''), IFNULL(j.Metal, ''),
           IFNULL(j.ItemName, ''), IFNULL(j.Make, ''), IFNULL(j.Unit, 0), IFNULL(j.GrossWt, 0), IFNULL(j.StoneWt, 0),
           IFNULL(j.Dno, 0), IFNULL(j.Dct, 0), IFNULL(j.AddWt, 0), IFNULL(j.NetWt, 0), IFNULL(j.Purity, ''),
           IFNULL(j.PurityPct, 0), IFNULL(j.PureWt, 0), IFNULL(j.Rate, 0), IFNULL(j.TagWt, 0), IFNULL(j.PurCost, 0),
           IFNULL(j.TotalValue, 0), IFNULL(j.Schg, 0), IFNULL(j.Dchg, 0), IFNULL(j.Mchg, 0), IFNULL(j.OthChg, 0),
           IFNULL(j.CGSTPer, 0), IFNULL(j.SGSTPer, 0), IFNULL(j.IGSTPer, 0),
           IFNULL(j.CGSTAmount, 0), IFNULL(j.SGSTAmount, 0), IFNULL(j.IGSTAmount, 0)
    FROM JSON_TABLE(p_data, '$.Details[*]' COLUMNS (
            SlNo INT PATH '$.SlNo',
            Category VARCHAR(100) PATH '$.Category',
            Barcode VARCHAR(50) PATH '$.Barcode',
            Huid VARCHAR(30) PATH '$.Huid',
            Metal VARCHAR(50) PATH '$.Metal',
            ItemName VARCHAR(100) PATH '$.ItemName',
            Make VARCHAR(100) PATH '$.Make',
            Unit INT PATH '$.Unit',
            GrossWt DECIMAL(14,3) PATH '$.GrossWt',
            StoneWt DECIMAL(14,3) PATH '$.StoneWt',
            Dno DECIMAL(10,2) PATH '$.Dno',
            Dct DECIMAL(14,3) PATH '$.Dct',
            AddWt DECIMAL(14,3) PATH '$.AddWt',
            NetWt DECIMAL(14,3) PATH '$.NetWt',
            Purity VARCHAR(20) PATH '$.Purity',
            PurityPct DECIMAL(8,3) PATH '$.PurityPct',
            PureWt DECIMAL(14,3) PATH '$.PureWt',
            Rate DECIMAL(14,2) PATH '$.Rate',
            TagWt DECIMAL(14,3) PATH '$.TagWt',
            PurCost DECIMAL(16,2) PATH '$.PurCost',
            TotalValue DECIMAL(16,2) PATH '$.TotalValue',
            Schg DECIMAL(16,2) PATH '$.Schg',
            Dchg DECIMAL(16,2) PATH '$.Dchg',
            Mchg DECIMAL(16,2) PATH '$.Mchg',
            OthChg DECIMAL(16,2) PATH '$.OthChg',
            CGSTPer DECIMAL(6,2) PATH '$.CGSTPer',
            SGSTPer DECIMAL(6,2) PATH '$.SGSTPer',
            IGSTPer DECIMAL(6,2) PATH '$.IGSTPer',
            CGSTAmount DECIMAL(16,2) PATH '$.CGSTAmount',
            SGSTAmount DECIMAL(16,2) PATH '$.SGSTAmount',
            IGSTAmount DECIMAL(16,2) PATH '$.IGSTAmount')) j;

    INSERT INTO tbl_Issue_Services
        (IssueId, SlNo, ServiceName, ServiceBillNo, ServiceValue, CGSTPer, SGSTPer, IGSTPer,
         CGSTAmount, SGSTAmount, IGSTAmount, TotalAmount, Rdof, NetAmount)
    SELECT v_id, j.SlNo, IFNULL(j.ServiceName, ''), IFNULL(j.ServiceBillNo, ''), IFNULL(j.ServiceValue, 0),
           IFNULL(j.CGSTPer, 0), IFNULL(j.SGSTPer, 0), IFNULL(j.IGSTPer, 0),
           IFNULL(j.CGSTAmount, 0), IFNULL(j.SGSTAmount, 0), IFNULL(j.IGSTAmount, 0),
           IFNULL(j.TotalAmount, 0), IFNULL(j.Rdof, 0), IFNULL(j.NetAmount, 0)
    FROM JSON_TABLE(p_data, '$.Services[*]' COLUMNS (
            SlNo FOR ORDINALITY,
            ServiceName VARCHAR(100) PATH '$.ServiceName',
            ServiceBillNo VARCHAR(50) PATH '$.ServiceBillNo',
            ServiceValue DECIMAL(16,2) PATH '$.ServiceValue',
            CGSTPer DECIMAL(6,2) PATH '$.CGSTPer',
            SGSTPer DECIMAL(6,2) PATH '$.SGSTPer',
            IGSTPer DECIMAL(6,2) PATH '$.IGSTPer',
            CGSTAmount DECIMAL(16,2) PATH '$.CGSTAmount',
            SGSTAmount DECIMAL(16,2) PATH '$.SGSTAmount',
            IGSTAmount DECIMAL(16,2) PATH '$.IGSTAmount',
            TotalAmount DECIMAL(16,2) PATH '$.TotalAmount',
            Rdof DECIMAL(10,2) PATH '$.Rdof',
            NetAmount DECIMAL(16,2) PATH '$.NetAmount')) j;

    UPDATE tbl_Issue_Header h
    SET h.TotDct = (SELECT IFNULL(SUM(Dct), 0) FROM tbl_Issue_Details WHERE IssueId = v_id)
    WHERE h.IssueId = v_id;

    IF v_moves = 1 THEN
        -- The lines leave their category's register.
        INSERT INTO tbl_Stock_Movements
            (BranchId, TrDate, DocType, DocId, DocNo, RegisterId, RegisterName, Category, Metal, Purity,
             PartyCode, PartyName, Barcode, OutPcs, OutGrwt, OutStwt, OutDct, OutAdwt, OutNtwt)
        SELECT v_branch, v_date, 'ISSUE', v_id, v_no, rm.RegisterID, x.RegisterName, x.Category, x.Metal, x.Purity,
               v_party, IFNULL(l.AcName, ''), x.Barcode, x.Unit, x.Grwt, x.Stwt, x.Dct, x.Adwt, x.Ntwt
        FROM (SELECT d.*, COALESCE(NULLIF(TRIM(c.RegisterName), ''), CONCAT(d.Category, ' REGISTER')) AS RegisterName
              FROM tbl_Issue_Details d
              LEFT JOIN tbl_Categories c ON c.CategoryName = d.Category
              WHERE d.IssueId = v_id) x
        LEFT JOIN tbl_Register_Master rm ON rm.RegisterName = x.RegisterName
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = v_party;

        UPDATE tbl_Barcode_Stock b
        JOIN tbl_Issue_Details d ON d.Barcode = b.Barcode AND d.IssueId = v_id
        SET b.Status = 'ISSUED', b.StatusRef = v_no
        WHERE d.Barcode <> '' AND b.Status = 'IN_STOCK';
    END IF;

    COMMIT;

    SELECT v_id AS IssueId, v_id AS SalesId, v_no AS BillInvoiceNo, v_no AS DocumentNo, 'ISSUE' AS TransType,
           'SUCCESS' AS Status, CONCAT('Issue ', v_no, ' saved.') AS Message;
END$$
DELIMITER ;

-- sp_Sales (company database): saves a document of the Sales entry screen.
--   SAVE_SALES (or SAVE_ISSUE with IsSaleTrans 1): a sales invoice in tbl_Sales / tbl_Sales_Items;
--   SAVE_ISSUE: a consignment issue, handed on to sp_Issue (CALL sp_Issue(p_data)), which keeps every
--   issue in the issue tables (tbl_Issue_Header / tbl_Issue_Details) and answers for it.
-- sp_Issue hands its own SAVE_SALES (a sale of the Issue screen, same payload) on here, so every
-- sale lives in tbl_Sales.
-- Payload (SalesEntryViewModel.SalesPayload, sent by SaveTransaction and, with its own lines, by
-- ViewModelSales - the save the screen runs): TrDate, Category, PartyID, BillingAddress,
-- BillingGSTIN, ShippingName, ShippingAddress, ShippingGSTIN, Purpose, TransportMode,
-- TransporterName, TransporterGSTIN, TransporterID, VehicleNumber, VehicleType, DistanceKM, LRNo,
-- LRDate, TotalGrossWt, TotalStWt, TotalAdWt, TotalNetWt, TaxableValue, CGST, SGST, IGST, RoundOff,
-- TotalValue, NetAmount, Remarks, SalesPrefix, FinYear, IsSummaryGrid, BranchId, SalesId, IssueId,
-- IsSaleTrans, EntryMode, Details[] (the lines; ViewModelSales adds Category, Stones, Diamond,
-- Rdate, TransNo, BillNo, BillSno per line), Services[] (service charges). Header keys left out
-- (ViewModelSales without a header sends the lines alone) take their defaults on a new
-- document (today, branch 1, the first line's category, no party) and keep their stored values on
-- an edit; weight totals and the value total left out are the sums of the lines.
-- A new sale is numbered through sp_GetNextSequenceNumber (type SALES, the branch's code unless
-- the category allows no branch prefix, GEN for none as SequenceManager sends it, FinYear,
-- SalesPrefix - the category's prefix, else WIS, when not sent), the number the screen previewed
-- with PEEK:. An edit (SalesId > 0) keeps its number and replaces the lines and services. The sale
-- is posted to stock through sp_Sales_PostStock (lines out of their registers, tags SOLD) and to the
-- accounts through sp_Sales_PostVoucher (its SALES voucher).
-- Answers one row: SalesId, IssueId (NULL), BillInvoiceNo, DocumentNo, Status, Message (an issue:
-- sp_Issue's row, IssueId and SalesId both the voucher's id). Refusals
-- (no lines, a sale without a party, an edited sale that does not exist) are errors, which the
-- screen shows.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Sales(IN p_data LONGTEXT)
proc: BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_isSale TINYINT DEFAULT 0;
    DECLARE v_salesId BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.SalesId'), 0);
    DECLARE v_id BIGINT DEFAULT 0;
    DECLARE v_isNew TINYINT DEFAULT 1;
    DECLARE v_date DATE;
    DECLARE v_cat VARCHAR(100);
    DECLARE v_party VARCHAR(30);
    DECLARE v_branch INT;
    DECLARE v_fy VARCHAR(10);
    DECLARE v_prefix VARCHAR(20);
    DECLARE v_branchCode VARCHAR(20) DEFAULT '';
    DECLARE v_billNo VARCHAR(60);
    DECLARE v_lrDate DATE;
    DECLARE v_summary TINYINT;
    DECLARE v_lines INT DEFAULT 0;
    DECLARE v_sumGr, v_sumSt, v_sumAd, v_sumNt DECIMAL(14,3) DEFAULT 0;
    DECLARE v_sumValue DECIMAL(16,2) DEFAULT 0;

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        DROP TEMPORARY TABLE IF EXISTS tmp_sales_lines;
        DROP TEMPORARY TABLE IF EXISTS tmp_sales_services;
        RESIGNAL;
    END;

    IF v_op NOT IN ('SAVE_SALES', 'SAVE_ISSUE') THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Sales: unknown OpMode';
    END IF;
    SET v_isSale = (v_op = 'SAVE_SALES' OR IFNULL(JSON_VALUE(p_data, '$.IsSaleTrans'), '0') IN ('1', 'true'));
    IF v_isSale = 0 THEN
        CALL sp_Issue(p_data);
        LEAVE proc;
    END IF;

    -- The lines and services as sent.
    DROP TEMPORARY TABLE IF EXISTS tmp_sales_lines;
    CREATE TEMPORARY TABLE tmp_sales_lines AS
    SELECT d.rn, IFNULL(d.SlNo, d.rn) AS SlNo, TRIM(IFNULL(d.Barcode, '')) AS Barcode, IFNULL(d.Huid, '') AS Huid,
           IFNULL(d.Category, '') AS Category, IFNULL(d.Metal, '') AS Metal, IFNULL(d.ItemName, '') AS ItemName,
           IFNULL(d.Make, '') AS Make, IFNULL(d.Purity, '') AS Purity, IFNULL(d.PurityPct, 0) AS Touch,
           IFNULL(d.PureWt, 0) AS Pure, IFNULL(d.Stones, '') AS Stones, IFNULL(d.Diamond, '') AS Diamond,
           IFNULL(d.Unit, 0) AS Unit, IFNULL(d.GrossWt, 0) AS Grwt, IFNULL(d.StoneWt, 0) AS Stwt,
           IFNULL(d.Dno, 0) AS Dno, IFNULL(d.Dct, 0) AS Dct, IFNULL(d.AddWt, 0) AS Adwt, IFNULL(d.NetWt, 0) AS Ntwt,
           IFNULL(d.TagWt, 0) AS Tagwt, IFNULL(d.Rate, 0) AS Rate, IFNULL(d.PurCost, 0) AS PurCost,
           IFNULL(d.TotalValue, 0) AS RowAmount, IFNULL(d.Schg, 0) AS Schg, IFNULL(d.Dchg, 0) AS Dchg,
           IFNULL(d.Mchg, 0) AS Mchg, IFNULL(d.OthChg, 0) AS OthChg,
           IFNULL(d.CGSTPer, 0) AS CGSTPer, IFNULL(d.SGSTPer, 0) AS SGSTPer, IFNULL(d.IGSTPer, 0) AS IGSTPer,
           IFNULL(d.CGSTAmount, 0) AS CGSTAmount, IFNULL(d.SGSTAmount, 0) AS SGSTAmount,
           IFNULL(d.IGSTAmount, 0) AS IGSTAmount,
           STR_TO_DATE(LEFT(NULLIF(d.Rdate, ''), 10), '%Y-%m-%d') AS Rdate,
           IFNULL(d.TransNo, '') AS TransNo, NULLIF(d.BillNo, '') AS BillNo, IFNULL(d.BillSno, 0) AS BillSno
    FROM JSON_TABLE(p_data, '$.Details[*]' COLUMNS (
            rn FOR ORDINALITY,
            SlNo INT PATH '$.SlNo',
            Barcode VARCHAR(50) PATH '$.Barcode',
            Huid VARCHAR(20) PATH '$.Huid',
            Category VARCHAR(100) PATH '$.Category',
            Metal VARCHAR(50) PATH '$.Metal',
            ItemName VARCHAR(100) PATH '$.ItemName',
            Make VARCHAR(100) PATH '$.Make',
            Purity VARCHAR(20) PATH '$.Purity',
            PurityPct DECIMAL(8,3) PATH '$.PurityPct',
            PureWt DECIMAL(12,3) PATH '$.PureWt',
            Stones VARCHAR(200) PATH '$.Stones',
            Diamond VARCHAR(200) PATH '$.Diamond',
            Unit INT PATH '$.Unit',
            GrossWt DECIMAL(12,3) PATH '$.GrossWt',
            StoneWt DECIMAL(12,3) PATH '$.StoneWt',
            Dno INT PATH '$.Dno',
            Dct DECIMAL(12,3) PATH '$.Dct',
            AddWt DECIMAL(12,3) PATH '$.AddWt',
            NetWt DECIMAL(12,3) PATH '$.NetWt',
            TagWt DECIMAL(12,3) PATH '$.TagWt',
            Rate DECIMAL(14,2) PATH '$.Rate',
            PurCost DECIMAL(14,2) PATH '$.PurCost',
            TotalValue DECIMAL(16,2) PATH '$.TotalValue',
            Schg DECIMAL(14,2) PATH '$.Schg',
            Dchg DECIMAL(14,2) PATH '$.Dchg',
            Mchg DECIMAL(14,2) PATH '$.Mchg',
            OthChg DECIMAL(14,2) PATH '$.OthChg',
            CGSTPer DECIMAL(6,2) PATH '$.CGSTPer',
            SGSTPer DECIMAL(6,2) PATH '$.SGSTPer',
            IGSTPer DECIMAL(6,2) PATH '$.IGSTPer',
            CGSTAmount DECIMAL(14,2) PATH '$.CGSTAmount',
            SGSTAmount DECIMAL(14,2) PATH '$.SGSTAmount',
            IGSTAmount DECIMAL(14,2) PATH '$.IGSTAmount',
            Rdate VARCHAR(30) PATH '$.Rdate',
            TransNo VARCHAR(50) PATH '$.TransNo',
            BillNo VARCHAR(60) PATH '$.BillNo',
            BillSno INT PATH '$.BillSno')) d;

    DROP TEMPORARY TABLE IF EXISTS tmp_sales_services;
    CREATE TEMPORARY TABLE tmp_sales_services AS
    SELECT s.rn AS SlNo, TRIM(IFNULL(s.ServiceName, '')) AS ServiceName, IFNULL(s.ServiceBillNo, '') AS ServiceBillNo,
           IFNULL(s.ServiceValue, 0) AS ServiceValue, IFNULL(s.CGSTPer, 0) AS CGSTPer, IFNULL(s.SGSTPer, 0) AS SGSTPer,
           IFNULL(s.IGSTPer, 0) AS IGSTPer, IFNULL(s.CGSTAmount, 0) AS CGSTAmount,
           IFNULL(s.SGSTAmount, 0) AS SGSTAmount, IFNULL(s.IGSTAmount, 0) AS IGSTAmount,
           IFNULL(s.TotalAmount, 0) AS TotalAmount, IFNULL(s.Rdof, 0) AS Rdof, IFNULL(s.NetAmount, 0) AS NetAmount
    FROM JSON_TABLE(p_data, '$.Services[*]' COLUMNS (
            rn FOR ORDINALITY,
            ServiceName VARCHAR(100) PATH '$.ServiceName',
            ServiceBillNo VARCHAR(60) PATH '$.ServiceBillNo',
            ServiceValue DECIMAL(14,2) PATH '$.ServiceValue',
            CGSTPer DECIMAL(6,2) PATH '$.CGSTPer',
            SGSTPer DECIMAL(6,2) PATH '$.SGSTPer',
            IGSTPer DECIMAL(6,2) PATH '$.IGSTPer',
            CGSTAmount DECIMAL(14,2) PATH '$.CGSTAmount',
            SGSTAmount DECIMAL(14,2) PATH '$.SGSTAmount',
            IGSTAmount DECIMAL(14,2) PATH '$.IGSTAmount',
            TotalAmount DECIMAL(14,2) PATH '$.TotalAmount',
            Rdof DECIMAL(14,2) PATH '$.Rdof',
            NetAmount DECIMAL(14,2) PATH '$.NetAmount')) s;
    DELETE FROM tmp_sales_services WHERE ServiceName = '';

    SELECT COUNT(*), IFNULL(SUM(Grwt), 0), IFNULL(SUM(Stwt), 0), IFNULL(SUM(Adwt), 0), IFNULL(SUM(Ntwt), 0),
           IFNULL(SUM(RowAmount), 0)
      INTO v_lines, v_sumGr, v_sumSt, v_sumAd, v_sumNt, v_sumValue
    FROM tmp_sales_lines;
    IF v_lines = 0 THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'At least one active item row with unit or weight is required.';
    END IF;

    -- Header values as sent (NULL when the key is absent).
    SET v_date = STR_TO_DATE(LEFT(NULLIF(JSON_VALUE(p_data, '$.TrDate'), ''), 10), '%Y-%m-%d');
    SET v_cat = NULLIF(TRIM(JSON_VALUE(p_data, '$.Category')), '');
    SET v_party = TRIM(JSON_VALUE(p_data, '$.PartyID'));
    SET v_branch = JSON_VALUE(p_data, '$.BranchId');
    SET v_fy = NULLIF(TRIM(JSON_VALUE(p_data, '$.FinYear')), '');
    SET v_prefix = NULLIF(TRIM(JSON_VALUE(p_data, '$.SalesPrefix')), '');
    SET v_lrDate = STR_TO_DATE(LEFT(NULLIF(JSON_VALUE(p_data, '$.LRDate'), ''), 10), '%Y-%m-%d');
    SET v_summary = IF(JSON_VALUE(p_data, '$.IsSummaryGrid') IS NULL, NULL,
                       IF(JSON_VALUE(p_data, '$.IsSummaryGrid') IN ('1', 'true'), 1, 0));

    SET v_id = v_salesId;
    IF v_id > 0 AND NOT EXISTS (SELECT 1 FROM tbl_Sales WHERE SalesId = v_id) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The sales invoice being edited no longer exists.';
    END IF;
    SET v_isNew = (v_id <= 0);

    IF v_isNew = 1 THEN
        SET v_date = IFNULL(v_date, CURDATE());
        SET v_branch = IFNULL(NULLIF(v_branch, 0), 1);
        IF v_cat IS NULL THEN
            SELECT NULLIF(Category, '') INTO v_cat FROM tmp_sales_lines WHERE Category <> '' ORDER BY rn LIMIT 1;
        END IF;
        SET v_cat = IFNULL(v_cat, '');
        IF IFNULL(v_party, '') = '' THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Customer / Bill To is required.';
        END IF;
        IF v_fy IS NULL THEN
            SET v_fy = IF(MONTH(v_date) < 4,
                          CONCAT(LPAD(MOD(YEAR(v_date) - 1, 100), 2, '0'), '-', LPAD(MOD(YEAR(v_date), 100), 2, '0')),
                          CONCAT(LPAD(MOD(YEAR(v_date), 100), 2, '0'), '-', LPAD(MOD(YEAR(v_date) + 1, 100), 2, '0')));
        END IF;
        IF v_prefix IS NULL THEN
            SELECT IF(TRIM(BillPrefix) <> '', TRIM(BillPrefix), TRIM(RetailBillPrefix))
              INTO v_prefix
            FROM tbl_Categories WHERE CategoryName = v_cat LIMIT 1;
            SET v_prefix = IFNULL(NULLIF(v_prefix, ''), 'WIS');
        END IF;
        IF IFNULL((SELECT AllowBranchPrefix FROM tbl_Categories WHERE CategoryName = v_cat LIMIT 1), 1) <> 0 THEN
            SET v_branchCode = IFNULL((SELECT BranchCode FROM tbl_Branches WHERE BranchId = v_branch), '');
        END IF;
        -- SequenceManager previews a blank branch code as GEN.
        SET v_branchCode = IF(v_branchCode = '', 'GEN', v_branchCode);
    END IF;

    START TRANSACTION;

    IF v_isNew = 1 THEN
        -- Skips any number already taken (e.g. after counters were reset).
        REPEAT
            CALL sp_GetNextSequenceNumber('SALES', v_branchCode, v_fy, v_prefix, v_billNo);
        UNTIL NOT EXISTS (SELECT 1 FROM tbl_Sales WHERE BillInvoiceNo = v_billNo)
        END REPEAT;
    END IF;

    IF v_isNew = 1 THEN
        INSERT INTO tbl_Sales (BillInvoiceNo, BillDate, BillCategory, CustomerId, BillingAddress, BillingGSTIN,
            ShippingName, ShippingAddress, ShippingGSTIN, Purpose, TransportMode, TransporterName, TransporterGSTIN,
            TransporterID, VehicleNumber, VehicleType, Distance, LRNo, LRDate, TotalGrossWt, TotalStWt, TotalAdWt,
            TotalNetWt, TaxableValue, CGSTAmount, SGSTAmount, IGSTAmount, RoundOff, TotalValue, NetAmount, Remarks,
            SalesPrefix, FinYear, IsSummaryGrid, BranchId, EntryMode)
        VALUES (v_billNo, v_date, v_cat, IFNULL(v_party, ''),
            IFNULL(JSON_VALUE(p_data, '$.BillingAddress'), ''), IFNULL(JSON_VALUE(p_data, '$.BillingGSTIN'), ''),
            IFNULL(JSON_VALUE(p_data, '$.ShippingName'), ''), IFNULL(JSON_VALUE(p_data, '$.ShippingAddress'), ''),
            IFNULL(JSON_VALUE(p_data, '$.ShippingGSTIN'), ''), IFNULL(JSON_VALUE(p_data, '$.Purpose'), ''),
            IFNULL(JSON_VALUE(p_data, '$.TransportMode'), ''), IFNULL(JSON_VALUE(p_data, '$.TransporterName'), ''),
            IFNULL(JSON_VALUE(p_data, '$.TransporterGSTIN'), ''), IFNULL(JSON_VALUE(p_data, '$.TransporterID'), ''),
            IFNULL(JSON_VALUE(p_data, '$.VehicleNumber'), ''), IFNULL(JSON_VALUE(p_data, '$.VehicleType'), ''),
            IFNULL(JSON_VALUE(p_data, '$.DistanceKM'), 0), IFNULL(JSON_VALUE(p_data, '$.LRNo'), ''), v_lrDate,
            IFNULL(JSON_VALUE(p_data, '$.TotalGrossWt'), v_sumGr), IFNULL(JSON_VALUE(p_data, '$.TotalStWt'), v_sumSt),
            IFNULL(JSON_VALUE(p_data, '$.TotalAdWt'), v_sumAd), IFNULL(JSON_VALUE(p_data, '$.TotalNetWt'), v_sumNt),
            IFNULL(JSON_VALUE(p_data, '$.TaxableValue'), v_sumValue), IFNULL(JSON_VALUE(p_data, '$.CGST'), 0),
            IFNULL(JSON_VALUE(p_data, '$.SGST'), 0), IFNULL(JSON_VALUE(p_data, '$.IGST'), 0),
            IFNULL(JSON_VALUE(p_data, '$.RoundOff'), 0), IFNULL(JSON_VALUE(p_data, '$.TotalValue'), v_sumValue),
            IFNULL(JSON_VALUE(p_data, '$.NetAmount'), v_sumValue), IFNULL(JSON_VALUE(p_data, '$.Remarks'), ''),
            v_prefix, v_fy, IFNULL(v_summary, 0), v_branch, IFNULL(JSON_VALUE(p_data, '$.EntryMode'), 'MANUAL'));
        SET v_id = LAST_INSERT_ID();
    ELSE
        UPDATE tbl_Sales SET
            BillDate = IFNULL(v_date, BillDate), BillCategory = IFNULL(v_cat, BillCategory),
            CustomerId = IFNULL(NULLIF(v_party, ''), CustomerId),
            BillingAddress = IFNULL(JSON_VALUE(p_data, '$.BillingAddress'), BillingAddress),
            BillingGSTIN = IFNULL(JSON_VALUE(p_data, '$.BillingGSTIN'), BillingGSTIN),
            ShippingName = IFNULL(JSON_VALUE(p_data, '$.ShippingName'), ShippingName),
            ShippingAddress = IFNULL(JSON_VALUE(p_data, '$.ShippingAddress'), ShippingAddress),
            ShippingGSTIN = IFNULL(JSON_VALUE(p_data, '$.ShippingGSTIN'), ShippingGSTIN),
            Purpose = IFNULL(JSON_VALUE(p_data, '$.Purpose'), Purpose),
            TransportMode = IFNULL(JSON_VALUE(p_data, '$.TransportMode'), TransportMode),
            TransporterName = IFNULL(JSON_VALUE(p_data, '$.TransporterName'), TransporterName),
            TransporterGSTIN = IFNULL(JSON_VALUE(p_data, '$.TransporterGSTIN'), TransporterGSTIN),
            TransporterID = IFNULL(JSON_VALUE(p_data, '$.TransporterID'), TransporterID),
            VehicleNumber = IFNULL(JSON_VALUE(p_data, '$.VehicleNumber'), VehicleNumber),
            VehicleType = IFNULL(JSON_VALUE(p_data, '$.VehicleType'), VehicleType),
            Distance = IFNULL(JSON_VALUE(p_data, '$.DistanceKM'), Distance),
            LRNo = IFNULL(JSON_VALUE(p_data, '$.LRNo'), LRNo),
            LRDate = IF(JSON_VALUE(p_data, '$.LRDate') IS NULL, LRDate, v_lrDate),
            TotalGrossWt = IFNULL(JSON_VALUE(p_data, '$.TotalGrossWt'), v_sumGr),
            TotalStWt = IFNULL(JSON_VALUE(p_data, '$.TotalStWt'), v_sumSt),
            TotalAdWt = IFNULL(JSON_VALUE(p_data, '$.TotalAdWt'), v_sumAd),
            TotalNetWt = IFNULL(JSON_VALUE(p_data, '$.TotalNetWt'), v_sumNt),
            TaxableValue = IFNULL(JSON_VALUE(p_data, '$.TaxableValue'), v_sumValue),
            CGSTAmount = IFNULL(JSON_VALUE(p_data, '$.CGST'), CGSTAmount),
            SGSTAmount = IFNULL(JSON_VALUE(p_data, '$.SGST'), SGSTAmount),
            IGSTAmount = IFNULL(JSON_VALUE(p_data, '$.IGST'), IGSTAmount),
            RoundOff = IFNULL(JSON_VALUE(p_data, '$.RoundOff'), RoundOff),
            TotalValue = IFNULL(JSON_VALUE(p_data, '$.TotalValue'), v_sumValue),
            NetAmount = IFNULL(JSON_VALUE(p_data, '$.NetAmount'), v_sumValue),
            Remarks = IFNULL(JSON_VALUE(p_data, '$.Remarks'), Remarks),
            IsSummaryGrid = IFNULL(v_summary, IsSummaryGrid),
            BranchId = IFNULL(NULLIF(v_branch, 0), BranchId),
            EntryMode = IFNULL(JSON_VALUE(p_data, '$.EntryMode'), EntryMode)
        WHERE SalesId = v_id;
        CALL sp_Sales_PostStock('SALES_INV', v_id, 0);
        DELETE FROM tbl_Sales_Items WHERE SalesId = v_id;
        DELETE FROM tbl_Sales_Services WHERE TransType = 'SALES' AND TransId = v_id;
    END IF;

    INSERT INTO tbl_Sales_Items (SalesId, SlNo, Barcode, Huid, Category, Metal, ItemName, Make, Purity, Touch, Pure,
        Stones, Diamond, Unit, Grwt, Stwt, Dno, Dct, Adwt, Ntwt, Tagwt, Rate, PurCost, RowAmount, Schg, Dchg, Mchg,
        OthChg, CGSTPer, SGSTPer, IGSTPer, CGSTAmount, SGSTAmount, IGSTAmount, Rdate, TransNo, BillNo, BillSno)
    SELECT v_id, l.SlNo, l.Barcode, l.Huid, IF(l.Category <> '', l.Category, s.BillCategory), l.Metal, l.ItemName,
           l.Make, l.Purity, l.Touch, l.Pure, l.Stones, l.Diamond, l.Unit, l.Grwt, l.Stwt, l.Dno, l.Dct, l.Adwt,
           l.Ntwt, l.Tagwt, l.Rate, l.PurCost, l.RowAmount, l.Schg, l.Dchg, l.Mchg, l.OthChg, l.CGSTPer, l.SGSTPer,
           l.IGSTPer, l.CGSTAmount, l.SGSTAmount, l.IGSTAmount, l.Rdate, l.TransNo, l.BillNo, l.BillSno
    FROM tmp_sales_lines l JOIN tbl_Sales s ON s.SalesId = v_id
    ORDER BY l.rn;

    INSERT INTO tbl_Sales_Services (TransType, TransId, SlNo, ServiceName, ServiceBillNo, ServiceValue, CGSTPer,
        SGSTPer, IGSTPer, CGSTAmount, SGSTAmount, IGSTAmount, TotalAmount, Rdof, NetAmount)
    SELECT 'SALES', v_id, SlNo, ServiceName, ServiceBillNo, ServiceValue, CGSTPer, SGSTPer, IGSTPer, CGSTAmount,
           SGSTAmount, IGSTAmount, TotalAmount, Rdof, NetAmount
    FROM tmp_sales_services ORDER BY SlNo;

    SELECT BillInvoiceNo INTO v_billNo FROM tbl_Sales WHERE SalesId = v_id;
    CALL sp_Sales_PostStock('SALES_INV', v_id, 1);
    CALL sp_Sales_PostVoucher(v_id, 1);

    COMMIT;
    DROP TEMPORARY TABLE IF EXISTS tmp_sales_lines;
    DROP TEMPORARY TABLE IF EXISTS tmp_sales_services;

    SELECT v_id AS SalesId, NULL AS IssueId, v_billNo AS BillInvoiceNo, v_billNo AS DocumentNo, 'SUCCESS' AS Status,
           CONCAT('Sales invoice ', v_billNo, ' saved.') AS Message;
END$$
DELIMITER ;

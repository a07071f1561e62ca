-- sp_Retail (company database): the retail point-of-sale trials and counter billing.
--   GET_MAX_TID            StartId, EndId -> the highest trial number in that range, counting the
--                          scheme trials too (one value, NULL if none)
--   SAVE_ALL               Tid, Sman, AP, SP, CustomerId, SchemeId, SchemeAmount, GrossAmt, Sales[],
--                          Purchase[], Return[], Order[] -> writes the trial (its lines replaced), Status / Message;
--                          a confirmed trial is not changed (Status ERROR)
--   CONFIRM_TRIAL          Tid, CustomerId, SchemeId, SchemeAmount -> the trial becomes a completed
--                          sale, posted to stock (sp_Sales_PostStock POS); refused when a tag it sells
--                          is no longer in stock
--   LOAD_MASTER            Tid -> the trial's master row (salesmen, customer, scheme, GrossAmt the
--                          grand total its last save made, Discount, SplDiscount, NetAmt)
--   LOAD_SALES / LOAD_PURCHASE / LOAD_RETURN / LOAD_ORDER   Tid -> the trial's lines
--   LOOKUP_TEMP_BARCODE    Barcode -> the tag (Metal, Item, ...) when it is in stock
--   GET_TID_FOR_BARCODE    Barcode, CurrentTid -> an open trial other than CurrentTid whose sales
--                          lines hold the tag (one value, 0 if none)
--   GET_ITEM_CATEGORY      ItemName -> its category name (one value)
--   GET_ITEM_TAX_RATES     ItemName -> GSTPercent, CessPercent of its category's HSN
--   GET_CATEGORY_TAX_RATES CategoryName -> GSTPercent, CessPercent of the category's HSN
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Retail(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_tid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.Tid'), 0);
    DECLARE v_barcode VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.Barcode'), ''));
    DECLARE v_name VARCHAR(100);
    DECLARE v_msg VARCHAR(500);
    DECLARE v_bad VARCHAR(50);

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        RESIGNAL;
    END;

    IF v_op = 'GET_MAX_TID' THEN
        -- Trial numbers are shared with the scheme trials (SCHEME_TRIAL of the schemes module).
        SELECT MAX(t.Tid) AS MaxTid
        FROM (SELECT Tid FROM tbl_Trial_Master UNION ALL SELECT Tid FROM SCHEME_TRIAL) t
        WHERE t.Tid BETWEEN IFNULL(JSON_VALUE(p_data, '$.StartId'), 0) AND IFNULL(JSON_VALUE(p_data, '$.EndId'), 0);

    ELSEIF v_op = 'SAVE_ALL' THEN
        IF v_tid <= 0 THEN
            SELECT 'ERROR' AS Status, 'Invalid Transaction ID.' AS Message;
        ELSEIF EXISTS (SELECT 1 FROM tbl_Trial_Master WHERE Tid = v_tid AND IsConfirmed = 1) THEN
            SELECT 'ERROR' AS Status, CONCAT('Trial ', v_tid, ' is already confirmed and cannot be changed.') AS Message;
        ELSE
            START TRANSACTION;

            INSERT INTO tbl_Trial_Master (Tid, Sman, AP, SP, CustomerId, SchemeId, SchemeAmount)
            VALUES (v_tid, IFNULL(JSON_VALUE(p_data, '$.Sman'), '00'), IFNULL(JSON_VALUE(p_data, '$.AP'), '00'),
                    IFNULL(JSON_VALUE(p_data, '$.SP'), '00'), IFNULL(JSON_VALUE(p_data, '$.CustomerId'), ''),
                    IFNULL(JSON_VALUE(p_data, '$.SchemeId'), ''), IFNULL(JSON_VALUE(p_data, '$.SchemeAmount'), 0))
            ON DUPLICATE KEY UPDATE Sman = VALUES(Sman), AP = VALUES(AP), SP = VALUES(SP),
                CustomerId = VALUES(CustomerId), SchemeId = VALUES(SchemeId), SchemeAmount = VALUES(SchemeAmount);

            DELETE FROM TempTran WHERE Tid = v_tid;
            INSERT INTO TempTran (Tid, Conno, Slno, Barcode, Supplier, Huid, Designid, Category, Metal, Item, Make, Unit,
                OrigGrwt, OrigStwt, OrigSchg, OrigMchg, Grwt, Stwt, Dno, Dct, Dwt, Ntwt, Tagwt, Schg, Dchg, Mchg, Rate,
                Purity, Amount, PSchg, PDchg, PMchg, PRate, GstPer, Gst, CessPer, Cess)
            SELECT v_tid, IFNULL(j.Conno, '0'), IFNULL(j.Slno, j.rn), TRIM(IFNULL(j.Barcode, '')), IFNULL(j.Supplier, ''),
                   IFNULL(j.Huid, ''), IFNULL(j.Designid, 0), IFNULL(j.Category, ''), IFNULL(j.Metal, ''),
                   IFNULL(j.Item, ''), IFNULL(j.Make, ''), IFNULL(j.Unit, 0), IFNULL(j.OrigGrwt, 0),
                   IFNULL(j.OrigStwt, 0), IFNULL(j.OrigSchg, 0), IFNULL(j.OrigMchg, 0), IFNULL(j.Grwt, 0),
                   IFNULL(j.Stwt, 0), IFNULL(j.Dno, 0), IFNULL(j.Dct, 0), IFNULL(j.Dwt, 0), IFNULL(j.Ntwt, 0),
                   IFNULL(j.Tagwt, 0), IFNULL(j.Schg, 0), IFNULL(j.Dchg, 0), IFNULL(j.Mchg, 0), IFNULL(j.Rate, 0),
                   IFNULL(j.Purity, ''), IFNULL(j.Amount, 0), IFNULL(j.PSchg, 0), IFNULL(j.PDchg, 0),
                   IFNULL(j.PMchg, 0), IFNULL(j.PRate, 0), IFNULL(j.GstPer, 0), IFNULL(j.Gst, 0),
                   IFNULL(j.CessPer, 0), IFNULL(j.Cess, 0)
            FROM JSON_TABLE(p_data, '$.Sales[*]' COLUMNS (
                    rn FOR ORDINALITY,
                    Conno VARCHAR(20) PATH '$.Conno', Slno INT PATH '$.Slno', Barcode VARCHAR(50) PATH '$.Barcode',
                    Supplier VARCHAR(30) PATH '$.Supplier', Huid VARCHAR(20) PATH '$.Huid',
                    Designid INT PATH '$.Designid', Category VARCHAR(100) PATH '$.Category',
                    Metal VARCHAR(50) PATH '$.Metal', Item VARCHAR(100) PATH '$.Item', Make VARCHAR(100) PATH '$.Make',
                    Unit INT PATH '$.Unit', OrigGrwt DECIMAL(12,3) PATH '$.OrigGrwt',
                    OrigStwt DECIMAL(12,3) PATH '$.OrigStwt', OrigSchg DECIMAL(14,2) PATH '$.OrigSchg',
                    OrigMchg DECIMAL(14,2) PATH '$.OrigMchg', Grwt DECIMAL(12,3) PATH '$.Grwt',
                    Stwt DECIMAL(12,3) PATH '$.Stwt', Dno INT PATH '$.Dno', Dct DECIMAL(12,3) PATH '$.Dct',
                    Dwt DECIMAL(12,3) PATH '$.Dwt', Ntwt DECIMAL(12,3) PATH '$.Ntwt', Tagwt DECIMAL(12,3) PATH '$.Tagwt',
                    Schg DECIMAL(14,2) PATH '$.Schg', Dchg DECIMAL(14,2) PATH '$.Dchg', Mchg DECIMAL(14,2) PATH '$.Mchg',
                    Rate DECIMAL(14,2) PATH '$.Rate', Purity VARCHAR(20) PATH '$.Purity',
                    Amount DECIMAL(16,2) PATH '$.Amount', PSchg DECIMAL(14,2) PATH '$.PSchg',
                    PDchg DECIMAL(14,2) PATH '$.PDchg', PMchg DECIMAL(14,2) PATH '$.PMchg',
                    PRate DECIMAL(14,2) PATH '$.PRate', GstPer DECIMAL(6,2) PATH '$.GstPer',
                    Gst DECIMAL(14,2) PATH '$.Gst', CessPer DECIMAL(6,2) PATH '$.CessPer',
                    Cess DECIMAL(14,2) PATH '$.Cess')) j
            ORDER BY j.rn;

            DELETE FROM tbl_Trial_Purchase WHERE Tid = v_tid;
            INSERT INTO tbl_Trial_Purchase (Tid, Slno, ItemName, Grwt, Stwt, Dipwt, Schg, Rate, Ntwt, Amount, TaxOldType)
            SELECT v_tid, IFNULL(j.Slno, j.rn), IFNULL(j.ItemName, ''), IFNULL(j.Grwt, 0), IFNULL(j.Stwt, 0),
                   IFNULL(j.Dipwt, 0), IFNULL(j.Schg, 0), IFNULL(j.Rate, 0), IFNULL(j.Ntwt, 0), IFNULL(j.Amount, 0),
                   IFNULL(j.TaxOldType, '')
            FROM JSON_TABLE(p_data, '$.Purchase[*]' COLUMNS (
                    rn FOR ORDINALITY,
                    Slno INT PATH '$.Slno', ItemName VARCHAR(100) PATH '$.ItemName', Grwt DECIMAL(12,3) PATH '$.Grwt',
                    Stwt DECIMAL(12,3) PATH '$.Stwt', Dipwt DECIMAL(12,3) PATH '$.Dipwt',
                    Schg DECIMAL(14,2) PATH '$.Schg', Rate DECIMAL(14,2) PATH '$.Rate', Ntwt DECIMAL(12,3) PATH '$.Ntwt',
                    Amount DECIMAL(16,2) PATH '$.Amount', TaxOldType VARCHAR(100) PATH '$.TaxOldType')) j
            ORDER BY j.rn;

            DELETE FROM tbl_Trial_Return WHERE Tid = v_tid;
            INSERT INTO tbl_Trial_Return (Tid, Slno, Barcode, Metal, Item, Make, Unit, Grwt, Stwt, Ntwt, Dno, Dwt, Dchg,
                Schg, Mchg, Rate, Purity, Amount, Huid, Tagwt)
            SELECT v_tid, IFNULL(j.Slno, j.rn), TRIM(IFNULL(j.Barcode, '')), IFNULL(j.Metal, ''), IFNULL(j.Item, ''),
                   IFNULL(j.Make, ''), IFNULL(j.Unit, 0), IFNULL(j.Grwt, 0), IFNULL(j.Stwt, 0), IFNULL(j.Ntwt, 0),
                   IFNULL(j.Dno, 0), IFNULL(j.Dwt, 0), IFNULL(j.Dchg, 0), IFNULL(j.Schg, 0), IFNULL(j.Mchg, 0),
                   IFNULL(j.Rate, 0), IFNULL(j.Purity, ''), IFNULL(j.Amount, 0), IFNULL(j.Huid, ''), IFNULL(j.Tagwt, 0)
            FROM JSON_TABLE(p_data, '$.Return[*]' COLUMNS (
                    rn FOR ORDINALITY,
                    Slno INT PATH '$.Slno', Barcode VARCHAR(50) PATH '$.Barcode', Metal VARCHAR(50) PATH '$.Metal',
                    Item VARCHAR(100) PATH '$.Item', Make VARCHAR(100) PATH '$.Make', Unit INT PATH '$.Unit',
                    Grwt DECIMAL(12,3) PATH '$.Grwt', Stwt DECIMAL(12,3) PATH '$.Stwt', Ntwt DECIMAL(12,3) PATH '$.Ntwt',
                    Dno INT PATH '$.Dno', Dwt DECIMAL(12,3) PATH '$.Dwt', Dchg DECIMAL(14,2) PATH '$.Dchg',
                    Schg DECIMAL(14,2) PATH '$.Schg', Mchg DECIMAL(14,2) PATH '$.Mchg', Rate DECIMAL(14,2) PATH '$.Rate',
                    Purity VARCHAR(20) PATH '$.Purity', Amount DECIMAL(16,2) PATH '$.Amount',
                    Huid VARCHAR(20) PATH '$.Huid', Tagwt DECIMAL(12,3) PATH '$.Tagwt')) j
            ORDER BY j.rn;

            DELETE FROM tbl_Trial_Order WHERE Tid = v_tid;
            INSERT INTO tbl_Trial_Order (Tid, Slno, OrdNo, Amount, Remarks)
            SELECT v_tid, j.rn, IFNULL(j.OrdNo, 0), IFNULL(j.Amount, 0), IFNULL(j.Remarks, '')
            FROM JSON_TABLE(p_data, '$.Order[*]' COLUMNS (
                    rn FOR ORDINALITY,
                    OrdNo INT PATH '$.OrdNo', Amount DECIMAL(16,2) PATH '$.Amount',
                    Remarks VARCHAR(500) PATH '$.Remarks')) j
            ORDER BY j.rn;

            -- GrossAmt: the grand total the point of sale made of these rows (Retail_MasterViewModel.GrandTotal).
            UPDATE tbl_Trial_Master SET GrossAmt = IFNULL(JSON_VALUE(p_data, '$.GrossAmt'), 0) WHERE Tid = v_tid;

            COMMIT;
            SELECT 'SUCCESS' AS Status, CONCAT('Trial ', v_tid, ' saved.') AS Message;
        END IF;

    ELSEIF v_op = 'CONFIRM_TRIAL' THEN
        IF NOT EXISTS (SELECT 1 FROM tbl_Trial_Master WHERE Tid = v_tid) THEN
            SET v_msg = CONCAT('Trial ', v_tid, ' was not found.');
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
        END IF;
        IF EXISTS (SELECT 1 FROM tbl_Trial_Master WHERE Tid = v_tid AND IsConfirmed = 1) THEN
            SET v_msg = CONCAT('Trial ', v_tid, ' is already confirmed.');
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
        END IF;
        SELECT t.Barcode INTO v_bad
        FROM TempTran t
        WHERE t.Tid = v_tid AND t.Barcode NOT IN ('', '0') AND fn_Sales_BarcodeInStock(t.Barcode) = 0
        ORDER BY t.Slno LIMIT 1;
        IF v_bad IS NOT NULL THEN
            SET v_msg = CONCAT('Barcode ', v_bad, ' is no longer in stock.');
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
        END IF;

        START TRANSACTION;
        UPDATE tbl_Trial_Master
        SET IsConfirmed = 1, ConfirmedAt = NOW(),
            CustomerId = IFNULL(NULLIF(JSON_VALUE(p_data, '$.CustomerId'), ''), CustomerId),
            SchemeId = IFNULL(JSON_VALUE(p_data, '$.SchemeId'), SchemeId),
            SchemeAmount = IFNULL(JSON_VALUE(p_data, '$.SchemeAmount'), SchemeAmount)
        WHERE Tid = v_tid;
        CALL sp_Sales_PostStock('POS', v_tid, 1);
        COMMIT;
        SELECT 'SUCCESS' AS Status, CONCAT('Trial ', v_tid, ' confirmed.') AS Message;

    ELSEIF v_op = 'LOAD_MASTER' THEN
        SELECT Tid, Sman, AP, SP, CustomerId, SchemeId, SchemeAmount, GrossAmt, Discount, SplDiscount,
               GrossAmt - Discount - SplDiscount AS NetAmt, IsConfirmed, ConfirmedAt
        FROM tbl_Trial_Master WHERE Tid = v_tid;

    ELSEIF v_op = 'LOAD_SALES' THEN
        SELECT Slno, Conno, Barcode, Supplier, Huid, Designid, Category, Metal, Item, Make, Unit, OrigGrwt, OrigStwt,
               OrigSchg, OrigMchg, Grwt, Stwt, Dno, Dct, Dwt, Ntwt, Tagwt, Schg, Dchg, Mchg, Rate, Purity, Amount,
               PSchg, PDchg, PMchg, PRate, GstPer, Gst, CessPer, Cess
        FROM TempTran WHERE Tid = v_tid ORDER BY Slno, TranRowId;

    ELSEIF v_op = 'LOAD_PURCHASE' THEN
        SELECT Slno, ItemName, Grwt, Stwt, Dipwt, Schg, Rate, Ntwt, Amount, TaxOldType
        FROM tbl_Trial_Purchase WHERE Tid = v_tid ORDER BY Slno, PurRowId;

    ELSEIF v_op = 'LOAD_RETURN' THEN
        SELECT Slno, Barcode, Metal, Item, Make, Unit, Grwt, Stwt, Ntwt, Dno, Dwt, Dchg, Schg, Mchg, Rate, Purity,
               Amount, Huid, Tagwt
        FROM tbl_Trial_Return WHERE Tid = v_tid ORDER BY Slno, RtnRowId;

    ELSEIF v_op = 'LOAD_ORDER' THEN
        SELECT Slno, OrdNo, AdvType, Amount, BPer, BAmount, Remarks
        FROM tbl_Trial_Order WHERE Tid = v_tid ORDER BY Slno, OrdRowId;

    ELSEIF v_op = 'LOOKUP_TEMP_BARCODE' THEN
        SELECT b.Barcode, b.Metal, b.Item, b.Make, b.Grwt, b.Stwt, b.Ntwt
        FROM tbl_Barcode_Stock b
        WHERE b.Barcode = v_barcode AND fn_Sales_BarcodeInStock(b.Barcode) = 1;

    ELSEIF v_op = 'GET_TID_FOR_BARCODE' THEN
        SELECT IFNULL((SELECT MIN(t.Tid)
                       FROM TempTran t JOIN tbl_Trial_Master m ON m.Tid = t.Tid AND m.IsConfirmed = 0
                       WHERE t.Barcode = v_barcode AND v_barcode <> ''
                         AND t.Tid <> IFNULL(JSON_VALUE(p_data, '$.CurrentTid'), 0)), 0) AS Tid;

    ELSEIF v_op = 'GET_ITEM_CATEGORY' THEN
        SET v_name = TRIM(IFNULL(JSON_VALUE(p_data, '$.ItemName'), ''));
        SELECT c.CategoryName
        FROM tbl_Items i
        JOIN tbl_Item_Categories ic ON ic.ItemCode = i.ItemCode
        JOIN tbl_Categories c ON c.CategoryId = ic.CategoryId
        WHERE i.ItemName = v_name
        ORDER BY c.CategoryId LIMIT 1;

    ELSEIF v_op = 'GET_ITEM_TAX_RATES' THEN
        SET v_name = TRIM(IFNULL(JSON_VALUE(p_data, '$.ItemName'), ''));
        SELECT h.GSTPercent, h.CessPercent
        FROM tbl_Items i
        JOIN tbl_Item_Categories ic ON ic.ItemCode = i.ItemCode
        JOIN tbl_Categories c ON c.CategoryId = ic.CategoryId
        JOIN tbl_Hsn h ON h.HSNID = c.HSNID
        WHERE i.ItemName = v_name
        ORDER BY c.CategoryId LIMIT 1;

    ELSEIF v_op = 'GET_CATEGORY_TAX_RATES' THEN
        SET v_name = TRIM(IFNULL(JSON_VALUE(p_data, '$.CategoryName'), ''));
        SELECT h.GSTPercent, h.CessPercent
        FROM tbl_Categories c JOIN tbl_Hsn h ON h.HSNID = c.HSNID
        WHERE c.CategoryName = v_name;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Retail: unknown OpMode';
    END IF;
END$$
DELIMITER ;

-- sp_Barcoding (company database): the barcoding (tag creation) screen. A purchase lot of a category
-- that is barcoded in detail (DetailedBarcoding, type NEW) is picked, its lines are cut into tags kept
-- in tbl_Temp_Barcodes, and FINALISE_PURCHASE moves the tags to the barcode stock.
--   GET_PURCHASES          lots waiting to be barcoded (not finalised)
--   LOAD_PURCHASE_DETAILS  PurchaseId: 0 the purchase lines (with their share of the bill's service
--                          value as ServiceCost, spread by gross weight), 1 the lot's temp tags,
--                          2 their stones
--   GET_BASE_METAL         the metal name of CategoryName (scalar)
--   GET_CATEGORY_FLAGS     IsDiamond, AllowAddWeight (and the other flags) of CategoryName
--   GET_SET_ITEMS          items set up (master items) for CategoryName in BranchId or all branches
--   GET_MAKES              makes set up for CategoryName and ItemCode in BranchId or all branches
--   GET_SET_DETAILS        the selling rules of CategoryName / ItemCode / MakeCode, the branch's own
--                          set-up before the all-branch one, with the tag's weight
--   HAS_STONES             1 when an active stone applies to CategoryName, else 0 (scalar)
--   GENERATE_NEXT_BARCODE  next number of the branch and terminal's barcode series (StNo..EdNo; no
--                          series: 100001..999999) after every barcode already made in that range:
--                          NextNumber, NextBarcode ("B" + number), EndNumber, IsExceeded
--   SAVE_TEMP_BARCODE      writes one tag and its StoneDetails[] (replacing the tag of that barcode);
--                          refuses a blank barcode, one already in stock, or one on another lot
--   DELETE_TEMP_BARCODE    removes the tag of Barcode and its stones
--   FINALISE_PURCHASE      moves the lot's tags to tbl_Barcode_Stock (IN_STOCK, at the tag's branch)
--                          and marks the purchase finalised
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Barcoding(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_cat VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.CategoryName'), ''));
    DECLARE v_branch INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BranchId'), 1);
    DECLARE v_terno INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.TerNo'), 1);
    DECLARE v_pid BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.PurchaseId'), 0);
    DECLARE v_barcode VARCHAR(30) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Barcode'), '')));
    DECLARE v_item INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ItemCode'), 0);
    DECLARE v_msg VARCHAR(500);

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        RESIGNAL;
    END;

    IF v_op = 'GET_PURCHASES' THEN
        SELECT p.PurchaseId, p.DocType, p.BillInvoiceNo, p.BillDate, IFNULL(l.AcName, p.SupplierId) AS SupplierName,
               p.BillCategory,
               (SELECT IFNULL(SUM(d.Grwt), 0) FROM tbl_Purchase_Details d WHERE d.PurchaseId = p.PurchaseId) AS TotalGrwt
        FROM tbl_Purchase_Master p
        JOIN tbl_Categories c ON c.CategoryName = p.BillCategory AND c.DetailedBarcoding = 1 AND c.CategoryType = 'NEW'
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = p.SupplierId
        WHERE p.DocType = 'PURCHASE' AND p.IsFinalised = 0
        ORDER BY p.BillDate, p.PurchaseId;

    ELSEIF v_op = 'LOAD_PURCHASE_DETAILS' THEN
        BEGIN
            DECLARE v_services DECIMAL(16,2) DEFAULT 0;
            DECLARE v_totgrwt DECIMAL(16,3) DEFAULT 0;
            SELECT IFNULL(SUM(ServiceValue), 0) INTO v_services FROM tbl_Purchase_Services WHERE PurchaseId = v_pid;
            SELECT IFNULL(SUM(Grwt), 0) INTO v_totgrwt FROM tbl_Purchase_Details WHERE PurchaseId = v_pid;

            SELECT d.PurchaseId, d.SlNo, d.Description, d.Unit, d.Grwt, d.Stwt, d.Dwt, d.Adwt, d.Ntwt, d.Rate, d.Purity,
                   d.Touch, d.Pure, d.Schg, d.Dchg, d.Achg, d.Mchg, d.MtlCost, d.RowAmount,
                   IF(v_totgrwt > 0, ROUND(v_services * d.Grwt / v_totgrwt, 2), 0) AS ServiceCost
            FROM tbl_Purchase_Details d
            WHERE d.PurchaseId = v_pid
            ORDER BY d.SlNo;

            SELECT t.PurchaseId, t.PurchaseDetailSlNo, t.BranchId, t.TerNo, t.Barcode, t.Huid, t.Supplier, t.Metal,
                   t.Item, t.Make, t.Grwt, t.Stwt, t.Dno, t.Dwt, t.Adwt, t.Ntwt, t.Tagwt, t.Purity, t.McPer, t.LessPer,
                   t.UnitPrice, t.GramRs, t.S_Schg, t.S_Dchg, t.S_Mchg, t.P_Rate, t.P_Schg, t.P_Dchg, t.P_Mchg,
                   t.DesignId
            FROM tbl_Temp_Barcodes t
            WHERE t.PurchaseId = v_pid
            ORDER BY t.TempId;

            SELECT s.Barcode, s.SlNo, s.StoneName, s.Nos, s.Cts, s.PChg, s.SChg
            FROM tbl_Temp_Barcode_Stones s
            JOIN tbl_Temp_Barcodes t ON t.Barcode = s.Barcode
            WHERE t.PurchaseId = v_pid
            ORDER BY t.TempId, s.SlNo;
        END;

    ELSEIF v_op = 'GET_BASE_METAL' THEN
        SELECT m.MetalName
        FROM tbl_Categories c
        JOIN tbl_Metals m ON m.MetalId = c.MetalId
        WHERE c.CategoryName = v_cat
        LIMIT 1;

    ELSEIF v_op = 'GET_CATEGORY_FLAGS' THEN
        SELECT CategoryId, CategoryName, IsDiamond, AllowAddWeight, AllowStoneDetailing, DetailedBarcoding
        FROM tbl_Categories
        WHERE CategoryName = v_cat
        LIMIT 1;

    ELSEIF v_op = 'GET_SET_ITEMS' THEN
        SELECT DISTINCT i.ItemCode, i.ItemName
        FROM tbl_Master_Items mi
        JOIN tbl_Categories c ON c.CategoryId = mi.CategoryId
        JOIN tbl_Items i ON i.ItemCode = mi.ItemCode
        WHERE c.CategoryName = v_cat AND mi.Is_Active = 1 AND mi.BranchId IN (0, v_branch)
        ORDER BY i.ItemName;

    ELSEIF v_op = 'GET_MAKES' THEN
        SELECT DISTINCT mi.MakeCode,
               (SELECT mk.MakeName FROM tbl_Makes mk WHERE mk.MakeCode = mi.MakeCode
                ORDER BY (mk.CategoryId = mi.CategoryId) DESC, mk.CategoryId LIMIT 1) AS MakeName
        FROM tbl_Master_Items mi
        JOIN tbl_Categories c ON c.CategoryId = mi.CategoryId
        WHERE c.CategoryName = v_cat AND mi.ItemCode = v_item AND mi.Is_Active = 1 AND mi.BranchId IN (0, v_branch)
        ORDER BY MakeName;

    ELSEIF v_op = 'GET_SET_DETAILS' THEN
        SELECT mi.ItemId, mi.ItemCode, mi.MakeCode, mi.UnitRate, mi.MCPer, mi.LessPer, mi.GramRs, mi.TagCode,
               IFNULL(t.TagWt, 0) AS TagWt, mi.AllowPieceRate, mi.BranchId
        FROM tbl_Master_Items mi
        JOIN tbl_Categories c ON c.CategoryId = mi.CategoryId
        LEFT JOIN tbl_Tags t ON t.TagCode = mi.TagCode
        WHERE c.CategoryName = v_cat AND mi.ItemCode = v_item
          AND mi.MakeCode = IFNULL(JSON_VALUE(p_data, '$.MakeCode'), 0)
          AND mi.Is_Active = 1 AND mi.BranchId IN (0, v_branch)
        ORDER BY (mi.BranchId = v_branch) DESC
        LIMIT 1;

    ELSEIF v_op = 'HAS_STONES' THEN
        SELECT IF(EXISTS (SELECT 1 FROM tbl_Stones s JOIN tbl_Categories c ON c.CategoryName = v_cat
                          WHERE s.IsActive = 1 AND FIND_IN_SET(c.CategoryId, REPLACE(s.AppliedCategories, ' ', '')) > 0),
                  1, 0) AS HasStones;

    ELSEIF v_op = 'GENERATE_NEXT_BARCODE' THEN
        BEGIN
            DECLARE v_start BIGINT DEFAULT 100001;
            DECLARE v_end BIGINT DEFAULT 999999;
            DECLARE v_last BIGINT DEFAULT NULL;
            DECLARE v_next BIGINT;
            SELECT StNo, EdNo INTO v_start, v_end
            FROM tbl_Barcode_Series WHERE BranchId = v_branch AND TerNo = v_terno AND IsActive = 1 LIMIT 1;
            SELECT MAX(n) INTO v_last
            FROM (SELECT CAST(SUBSTRING(Barcode, 2) AS UNSIGNED) AS n FROM tbl_Temp_Barcodes WHERE Barcode REGEXP '^B[0-9]+$'
                  UNION ALL
                  SELECT CAST(SUBSTRING(Barcode, 2) AS UNSIGNED) FROM tbl_Barcode_Stock WHERE Barcode REGEXP '^B[0-9]+$') b
            WHERE n BETWEEN v_start AND v_end;
            SET v_next = IF(v_last IS NULL, v_start, v_last + 1);
            SELECT v_next AS NextNumber, CONCAT('B', v_next) AS NextBarcode, v_end AS EndNumber,
                   IF(v_next > v_end, 1, 0) AS IsExceeded;
        END;

    ELSEIF v_op = 'SAVE_TEMP_BARCODE' THEN
        IF v_barcode = '' THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The tag has no barcode.';
        END IF;
        IF EXISTS (SELECT 1 FROM tbl_Barcode_Stock WHERE Barcode = v_barcode) THEN
            SET v_msg = CONCAT('Barcode ', v_barcode, ' is already in stock.');
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
        END IF;
        IF EXISTS (SELECT 1 FROM tbl_Temp_Barcodes WHERE Barcode = v_barcode AND PurchaseId <> v_pid) THEN
            SET v_msg = CONCAT('Barcode ', v_barcode, ' is already used on another purchase lot.');
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
        END IF;

        START TRANSACTION;
        DELETE FROM tbl_Temp_Barcode_Stones WHERE Barcode = v_barcode;
        DELETE FROM tbl_Temp_Barcodes WHERE Barcode = v_barcode;
        INSERT INTO tbl_Temp_Barcodes
            (BranchId, TerNo, Barcode, Huid, Supplier, Metal, Item, Make, Grwt, Stwt, Dno, Dwt, Adwt, Ntwt, Tagwt,
             Purity, McPer, LessPer, UnitPrice, GramRs, S_Schg, S_Dchg, S_Mchg, P_Rate, P_Schg, P_Dchg, P_Mchg,
             DesignId, PurchaseDetailSlNo, PurchaseId)
        VALUES
            (v_branch, v_terno, v_barcode,
             UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Huid'), ''))),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.Supplier'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.Metal'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.Item'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.Make'), '')),
             IFNULL(JSON_VALUE(p_data, '$.Grwt'), 0),
             IFNULL(JSON_VALUE(p_data, '$.Stwt'), 0),
             IFNULL(JSON_VALUE(p_data, '$.Dno'), 0),
             IFNULL(JSON_VALUE(p_data, '$.Dwt'), 0),
             IFNULL(JSON_VALUE(p_data, '$.Adwt'), 0),
             IFNULL(JSON_VALUE(p_data, '$.Ntwt'), 0),
             IFNULL(JSON_VALUE(p_data, '$.Tagwt'), 0),
             IFNULL(JSON_VALUE(p_data, '$.Purity'), 0),
             IFNULL(JSON_VALUE(p_data, '$.McPer'), 0),
             IFNULL(JSON_VALUE(p_data, '$.LessPer'), 0),
             IFNULL(JSON_VALUE(p_data, '$.UnitPrice'), 0),
             IFNULL(JSON_VALUE(p_data, '$.GramRs'), 0),
             IFNULL(JSON_VALUE(p_data, '$.S_Schg'), 0),
             IFNULL(JSON_VALUE(p_data, '$.S_Dchg'), 0),
             IFNULL(JSON_VALUE(p_data, '$.S_Mchg'), 0),
             IFNULL(JSON_VALUE(p_data, '$.P_Rate'), 0),
             IFNULL(JSON_VALUE(p_data, '$.P_Schg'), 0),
             IFNULL(JSON_VALUE(p_data, '$.P_Dchg'), 0),
             IFNULL(JSON_VALUE(p_data, '$.P_Mchg'), 0),
             NULLIF(IFNULL(JSON_VALUE(p_data, '$.DesignId'), 0), 0),
             IFNULL(JSON_VALUE(p_data, '$.PurchaseDetailSlNo'), 0),
             v_pid);
        INSERT INTO tbl_Temp_Barcode_Stones (Barcode, SlNo, StoneName, Nos, Cts, PChg, SChg)
        SELECT v_barcode, s.rn, UPPER(TRIM(IFNULL(s.StoneName, ''))), IFNULL(s.Nos, 0), IFNULL(s.Cts, 0),
               IFNULL(s.PChg, 0), IFNULL(s.SChg, 0)
        FROM JSON_TABLE(JSON_EXTRACT(p_data, '$.StoneDetails'), '$[*]' COLUMNS (
                rn FOR ORDINALITY,
                StoneName VARCHAR(100) PATH '$.StoneName',
                Nos INT PATH '$.Nos',
                Cts DECIMAL(10,3) PATH '$.Cts',
                PChg DECIMAL(14,2) PATH '$.PChg',
                SChg DECIMAL(14,2) PATH '$.SChg')) s;
        COMMIT;
        SELECT 'SUCCESS' AS Status, 'Tag saved.' AS Message, v_barcode AS Barcode;

    ELSEIF v_op = 'DELETE_TEMP_BARCODE' THEN
        START TRANSACTION;
        DELETE FROM tbl_Temp_Barcode_Stones WHERE Barcode = v_barcode;
        DELETE FROM tbl_Temp_Barcodes WHERE Barcode = v_barcode;
        COMMIT;
        SELECT 'SUCCESS' AS Status, 'Tag deleted.' AS Message;

    ELSEIF v_op = 'FINALISE_PURCHASE' THEN
        IF NOT EXISTS (SELECT 1 FROM tbl_Purchase_Master WHERE PurchaseId = v_pid AND DocType = 'PURCHASE') THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The purchase lot does not exist.';
        END IF;
        IF EXISTS (SELECT 1 FROM tbl_Temp_Barcodes t JOIN tbl_Barcode_Stock b ON b.Barcode = t.Barcode WHERE t.PurchaseId = v_pid) THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'A tag of this lot carries a barcode that is already in stock.';
        END IF;

        START TRANSACTION;
        INSERT INTO tbl_Barcode_Stock
            (Barcode, BranchId, TerNo, PurchaseId, PurchaseDetailSlNo, Category, Huid, Supplier, Metal, Item, Make,
             Grwt, Stwt, Dno, Dwt, Adwt, Ntwt, Tagwt, Purity, McPer, LessPer, UnitPrice, GramRs, S_Schg, S_Dchg,
             S_Mchg, P_Rate, P_Schg, P_Dchg, P_Mchg, DesignId, Status)
        SELECT t.Barcode, t.BranchId, t.TerNo, t.PurchaseId, t.PurchaseDetailSlNo, p.BillCategory, t.Huid, t.Supplier,
               t.Metal, t.Item, t.Make, t.Grwt, t.Stwt, t.Dno, t.Dwt, t.Adwt, t.Ntwt, t.Tagwt, t.Purity, t.McPer,
               t.LessPer, t.UnitPrice, t.GramRs, t.S_Schg, t.S_Dchg, t.S_Mchg, t.P_Rate, t.P_Schg, t.P_Dchg,
               t.P_Mchg, t.DesignId, 'IN_STOCK'
        FROM tbl_Temp_Barcodes t
        JOIN tbl_Purchase_Master p ON p.PurchaseId = t.PurchaseId
        WHERE t.PurchaseId = v_pid
        ORDER BY t.TempId;
        INSERT INTO tbl_Barcode_Stock_Stones (Barcode, SlNo, StoneName, StoneType, Nos, Cts, PChg, SChg)
        SELECT s.Barcode, s.SlNo, s.StoneName,
               IFNULL((SELECT st.StoneType FROM tbl_Stones st WHERE st.StoneName = s.StoneName ORDER BY st.StoneCode LIMIT 1),
                      IFNULL((SELECT sn.StoneTypeCode FROM tbl_Stone_Names sn WHERE sn.StoneName = s.StoneName LIMIT 1), '')),
               s.Nos, s.Cts, s.PChg, s.SChg
        FROM tbl_Temp_Barcode_Stones s
        JOIN tbl_Temp_Barcodes t ON t.Barcode = s.Barcode
        WHERE t.PurchaseId = v_pid;
        DELETE s FROM tbl_Temp_Barcode_Stones s JOIN tbl_Temp_Barcodes t ON t.Barcode = s.Barcode WHERE t.PurchaseId = v_pid;
        DELETE FROM tbl_Temp_Barcodes WHERE PurchaseId = v_pid;
        UPDATE tbl_Purchase_Master SET IsFinalised = 1, FinalisedAt = NOW() WHERE PurchaseId = v_pid;
        COMMIT;
        SELECT 'SUCCESS' AS Status, 'Purchase lot finalised.' AS Message;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Barcoding: unknown OpMode';
    END IF;
END$$
DELIMITER ;

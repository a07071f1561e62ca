-- sp_settings_advanced (company database): the Advanced Settings screens (masters) and the lookups
-- the entry screens take from them. Dispatch is on Section (as DBHelper.ExecuteSettingsAdvanced
-- sends it, with Target = Section) and OpMode; a call without Section is the Advances screen
-- (advance-booking rules), which sends only OpMode inside p_data.
-- Saves and deletes that the screens run as non-queries refuse with an error (SIGNAL), which the
-- screens show; REGISTER_MASTER answers with a Status / Message row instead, as its screen reads.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_settings_advanced(IN p_data LONGTEXT)
BEGIN
    DECLARE v_section VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Section'), '')));
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_msg VARCHAR(500);

    -- =========================================================================================
    -- Advance-booking rules (no Section)
    -- =========================================================================================
    IF v_section = '' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.AdvId'), 0);
            DECLARE v_name VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.AdvName'), ''));

            IF v_op = 'SELECT' THEN
                SELECT AdvId, AdvName, AdvType, MinAmount, MinPercent, MaxPercent, ValidDays, IsActive
                FROM tbl_Advances ORDER BY AdvId;

            ELSEIF v_op = 'SAVE' THEN
                IF v_id <= 0 THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Advance ID must be a positive number.';
                END IF;
                IF v_name = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Advance name is required.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Advances WHERE AdvName = v_name AND AdvId <> v_id) THEN
                    SET v_msg = CONCAT('Advance name ''', v_name, ''' is already used by another advance.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                INSERT INTO tbl_Advances (AdvId, AdvName, AdvType, MinAmount, MinPercent, MaxPercent, ValidDays, IsActive)
                VALUES (v_id, v_name,
                        IFNULL(JSON_VALUE(p_data, '$.AdvType'), 'UNFIXED'),
                        IFNULL(JSON_VALUE(p_data, '$.MinAmount'), 0),
                        IFNULL(JSON_VALUE(p_data, '$.MinPercent'), 0),
                        IFNULL(JSON_VALUE(p_data, '$.MaxPercent'), 100),
                        IFNULL(JSON_VALUE(p_data, '$.ValidDays'), 0),
                        IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0))
                ON DUPLICATE KEY UPDATE
                    AdvName = VALUES(AdvName), AdvType = VALUES(AdvType), MinAmount = VALUES(MinAmount),
                    MinPercent = VALUES(MinPercent), MaxPercent = VALUES(MaxPercent), ValidDays = VALUES(ValidDays),
                    IsActive = VALUES(IsActive);

            ELSEIF v_op = 'DELETE' THEN
                DELETE FROM tbl_Advances WHERE AdvId = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for advances';
            END IF;
        END;

    -- =========================================================================================
    -- METAL
    -- =========================================================================================
    ELSEIF v_section = 'METAL' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.MetalId'), 0);
            DECLARE v_name VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.MetalName'), '')));
            DECLARE v_rate DECIMAL(14,2) DEFAULT IFNULL(JSON_VALUE(p_data, '$.BaseRate'), 0);

            IF v_op = 'SELECT' THEN
                SELECT MetalId, MetalName, BaseRate FROM tbl_Metals ORDER BY MetalId;

            ELSEIF v_op = 'SAVE' THEN
                IF v_name = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Metal name is required.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Metals WHERE MetalName = v_name AND MetalId <> v_id) THEN
                    SET v_msg = CONCAT('Metal ''', v_name, ''' already exists.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                IF v_id > 0 AND EXISTS (SELECT 1 FROM tbl_Metals WHERE MetalId = v_id) THEN
                    UPDATE tbl_Metals SET MetalName = v_name, BaseRate = v_rate WHERE MetalId = v_id;
                ELSEIF v_id > 0 THEN
                    INSERT INTO tbl_Metals (MetalId, MetalName, BaseRate) VALUES (v_id, v_name, v_rate);
                ELSE
                    INSERT INTO tbl_Metals (MetalName, BaseRate) VALUES (v_name, v_rate);
                END IF;

            ELSEIF v_op = 'DELETE' THEN
                IF EXISTS (SELECT 1 FROM tbl_Purities WHERE MetalId = v_id)
                   OR EXISTS (SELECT 1 FROM tbl_Categories WHERE MetalId = v_id)
                   OR EXISTS (SELECT 1 FROM tbl_Bill_Purities WHERE MetalId = v_id) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'This metal is used by purities, bill purities or categories and cannot be deleted.';
                END IF;
                DELETE FROM tbl_Metals WHERE MetalId = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for METAL';
            END IF;
        END;

    -- =========================================================================================
    -- PURITY (purities of a metal)
    -- =========================================================================================
    ELSEIF v_section = 'PURITY' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.PurityId'), 0);
            DECLARE v_metal INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.MetalId'), 0);
            DECLARE v_name VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.PurityName'), ''));

            IF v_op = 'SELECT' THEN
                SELECT p.PurityId, p.MetalId, m.MetalName, p.PurityName, p.Karat, p.Fineness, p.Rate
                FROM tbl_Purities p
                LEFT JOIN tbl_Metals m ON m.MetalId = p.MetalId
                WHERE v_metal <= 0 OR p.MetalId = v_metal
                ORDER BY p.MetalId, p.Fineness DESC, p.PurityId;

            ELSEIF v_op = 'SAVE' THEN
                IF NOT EXISTS (SELECT 1 FROM tbl_Metals WHERE MetalId = v_metal) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Select a metal for the purity.';
                END IF;
                IF v_name = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Purity name is required.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Purities WHERE MetalId = v_metal AND PurityName = v_name AND PurityId <> v_id) THEN
                    SET v_msg = CONCAT('Purity ''', v_name, ''' already exists for this metal.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                IF v_id > 0 AND EXISTS (SELECT 1 FROM tbl_Purities WHERE PurityId = v_id) THEN
                    UPDATE tbl_Purities
                    SET MetalId = v_metal, PurityName = v_name,
                        Karat = IFNULL(JSON_VALUE(p_data, '$.Karat'), 0),
                        Fineness = IFNULL(JSON_VALUE(p_data, '$.Fineness'), 0),
                        Rate = IFNULL(JSON_VALUE(p_data, '$.Rate'), 0)
                    WHERE PurityId = v_id;
                ELSE
                    INSERT INTO tbl_Purities (MetalId, PurityName, Karat, Fineness, Rate)
                    VALUES (v_metal, v_name,
                            IFNULL(JSON_VALUE(p_data, '$.Karat'), 0),
                            IFNULL(JSON_VALUE(p_data, '$.Fineness'), 0),
                            IFNULL(JSON_VALUE(p_data, '$.Rate'), 0));
                END IF;

            ELSEIF v_op = 'DELETE' THEN
                DELETE FROM tbl_Purities WHERE PurityId = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for PURITY';
            END IF;
        END;

    -- =========================================================================================
    -- BILL_PURITY
    -- =========================================================================================
    ELSEIF v_section = 'BILL_PURITY' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BPurityId'), 0);
            DECLARE v_metal INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.MetalId'), 0);
            DECLARE v_purity DECIMAL(8,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.BPurity'), 0);

            IF v_op = 'GET_METALS' THEN
                SELECT MetalId, MetalName FROM tbl_Metals ORDER BY MetalId;

            ELSEIF v_op = 'SELECT' THEN
                SELECT b.BPurityId, b.MetalId, m.MetalName, b.BPurity
                FROM tbl_Bill_Purities b
                LEFT JOIN tbl_Metals m ON m.MetalId = b.MetalId
                ORDER BY b.MetalId, b.BPurity DESC;

            ELSEIF v_op = 'SAVE' THEN
                IF NOT EXISTS (SELECT 1 FROM tbl_Metals WHERE MetalId = v_metal) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Select a metal for the bill purity.';
                END IF;
                IF v_purity <= 0 THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Bill purity must be greater than zero.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Bill_Purities WHERE MetalId = v_metal AND BPurity = v_purity AND BPurityId <> v_id) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'This bill purity already exists for the metal.';
                END IF;
                IF v_id > 0 AND EXISTS (SELECT 1 FROM tbl_Bill_Purities WHERE BPurityId = v_id) THEN
                    UPDATE tbl_Bill_Purities SET MetalId = v_metal, BPurity = v_purity WHERE BPurityId = v_id;
                ELSE
                    INSERT INTO tbl_Bill_Purities (MetalId, BPurity) VALUES (v_metal, v_purity);
                END IF;

            ELSEIF v_op = 'DELETE' THEN
                DELETE FROM tbl_Bill_Purities WHERE BPurityId = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for BILL_PURITY';
            END IF;
        END;

    -- =========================================================================================
    -- CATEGORY
    -- =========================================================================================
    ELSEIF v_section = 'CATEGORY' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.CategoryId'), 0);
            DECLARE v_name VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.CategoryName'), '')));
            DECLARE v_metal INT DEFAULT NULLIF(IFNULL(JSON_VALUE(p_data, '$.MetalId'), 0), 0);
            DECLARE v_hsn INT DEFAULT NULLIF(IFNULL(JSON_VALUE(p_data, '$.TaxId'), 0), 0);

            IF v_op = 'SELECT' THEN
                SELECT c.CategoryId, c.CategoryName, c.CategoryType, c.MetalId, m.MetalName,
                       c.HSNID, h.HSNCode AS HSN, h.HSNCode, h.HSNDescription,
                       h.GSTPercent, h.CGSTPercent AS CGST, h.SGSTPercent AS SGST, h.IGSTPercent AS IGST, h.CessPercent,
                       c.IsDiamond, c.AllowAddWeight, c.AllowStoneDetailing, c.DetailedBarcoding, c.AllowPurchase,
                       c.AllowSales, c.AllowIssue, c.AllowBranchPrefix, c.AllowRetailSales, c.AllowCustomerPurchase,
                       c.BillPrefix, c.RetailBillPrefix, c.IssueVoucherPrefix, c.BosPrefix, c.ReceiptPrefix, c.RegisterName,
                       c.BillStartNo, c.RetailStartNo, c.IssueStartNo, c.BosStartNo,
                       c.PurIntraAcCode, c.PurInterAcCode, c.PurCgstAcCode, c.PurSgstAcCode, c.PurIgstAcCode,
                       c.SaleIntraAcCode, c.SaleInterAcCode, c.SaleCgstAcCode, c.SaleSgstAcCode, c.SaleIgstAcCode,
                       c.BillMode, c.ReceiptType, c.IsActive, c.LogoBase64, c.SignatureBase64
                FROM tbl_Categories c
                LEFT JOIN tbl_Metals m ON m.MetalId = c.MetalId
                LEFT JOIN tbl_Hsn h ON h.HSNID = c.HSNID
                ORDER BY c.CategoryId;

            ELSEIF v_op = 'GET_ACTIVE_HSN' THEN
                SELECT HSNID, HSNCode AS HSN, HSNCode, HSNDescription, CategoryId,
                       GSTPercent, CGSTPercent, SGSTPercent, IGSTPercent, CessPercent, UnitCode
                FROM tbl_Hsn WHERE IsActive = 1 ORDER BY HSNCode, HSNID;

            ELSEIF v_op = 'GET_ACCOUNTS' THEN
                -- Account heads (every active ledger that is not a trading party).
                SELECT AcCode, AcName FROM tbl_Acc_Ledgers
                WHERE IsActive = 1 AND LedgerType NOT IN ('SUPPLIER', 'CUSTOMER', 'KARIGAR')
                ORDER BY AcCode;

            ELSEIF v_op = 'SAVE' THEN
                IF v_id <= 0 THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Category ID must be a positive number.';
                END IF;
                IF v_name = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Category name is required.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Categories WHERE CategoryName = v_name AND CategoryId <> v_id) THEN
                    SET v_msg = CONCAT('Category ''', v_name, ''' already exists under another ID.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                INSERT INTO tbl_Categories
                    (CategoryId, CategoryName, CategoryType, MetalId, HSNID, IsDiamond, AllowAddWeight, AllowStoneDetailing,
                     DetailedBarcoding, AllowPurchase, AllowSales, AllowIssue, AllowBranchPrefix, AllowRetailSales,
                     AllowCustomerPurchase, BillPrefix, RetailBillPrefix, IssueVoucherPrefix, BosPrefix, ReceiptPrefix,
                     RegisterName, BillStartNo, RetailStartNo, IssueStartNo, BosStartNo,
                     PurIntraAcCode, PurInterAcCode, PurCgstAcCode, PurSgstAcCode, PurIgstAcCode,
                     SaleIntraAcCode, SaleInterAcCode, SaleCgstAcCode, SaleSgstAcCode, SaleIgstAcCode,
                     BillMode, ReceiptType, IsActive, LogoBase64, SignatureBase64)
                VALUES
                    (v_id, v_name,
                     UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.CategoryType'), 'NEW'))),
                     v_metal, v_hsn,
                     IF(IFNULL(JSON_VALUE(p_data, '$.IsDiamond'), '0') IN ('1', 'true'), 1, 0),
                     IF(IFNULL(JSON_VALUE(p_data, '$.AllowAddWeight'), '0') IN ('1', 'true'), 1, 0),
                     IF(IFNULL(JSON_VALUE(p_data, '$.AllowStoneDetailing'), '0') IN ('1', 'true'), 1, 0),
                     IF(IFNULL(JSON_VALUE(p_data, '$.DetailedBarcoding'), '0') IN ('1', 'true'), 1, 0),
                     IF(IFNULL(JSON_VALUE(p_data, '$.AllowPurchase'), '1') IN ('1', 'true'), 1, 0),
                     IF(IFNULL(JSON_VALUE(p_data, '$.AllowSales'), '0') IN ('1', 'true'), 1, 0),
                     IF(IFNULL(JSON_VALUE(p_data, '$.AllowIssue'), '1') IN ('1', 'true'), 1, 0),
                     IF(IFNULL(JSON_VALUE(p_data, '$.AllowBranchPrefix'), '1') IN ('1', 'true'), 1, 0),
                     IF(IFNULL(JSON_VALUE(p_data, '$.AllowRetailSales'), '1') IN ('1', 'true'), 1, 0),
                     IF(IFNULL(JSON_VALUE(p_data, '$.AllowCustomerPurchase'), '0') IN ('1', 'true'), 1, 0),
                     TRIM(IFNULL(JSON_VALUE(p_data, '$.BillPrefix'), '')),
                     TRIM(IFNULL(JSON_VALUE(p_data, '$.RetailBillPrefix'), '')),
                     TRIM(IFNULL(JSON_VALUE(p_data, '$.IssueVoucherPrefix'), '')),
                     TRIM(IFNULL(JSON_VALUE(p_data, '$.BosPrefix'), '')),
                     TRIM(IFNULL(JSON_VALUE(p_data, '$.ReceiptPrefix'), '')),
                     TRIM(IFNULL(JSON_VALUE(p_data, '$.RegisterName'), '')),
                     IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.BillStartNo')), ''), '1'),
                     IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.RetailStartNo')), ''), '1'),
                     IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.IssueStartNo')), ''), '1'),
                     IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.BosStartNo')), ''), '1'),
                     IFNULL(JSON_VALUE(p_data, '$.PurIntraAcCode'), ''),
                     IFNULL(JSON_VALUE(p_data, '$.PurInterAcCode'), ''),
                     IFNULL(JSON_VALUE(p_data, '$.PurCgstAcCode'), ''),
                     IFNULL(JSON_VALUE(p_data, '$.PurSgstAcCode'), ''),
                     IFNULL(JSON_VALUE(p_data, '$.PurIgstAcCode'), ''),
                     IFNULL(JSON_VALUE(p_data, '$.SaleIntraAcCode'), ''),
                     IFNULL(JSON_VALUE(p_data, '$.SaleInterAcCode'), ''),
                     IFNULL(JSON_VALUE(p_data, '$.SaleCgstAcCode'), ''),
                     IFNULL(JSON_VALUE(p_data, '$.SaleSgstAcCode'), ''),
                     IFNULL(JSON_VALUE(p_data, '$.SaleIgstAcCode'), ''),
                     IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.BillMode')), ''), 'BOTH'),
                     IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.ReceiptType')), ''), 'TAX_INVOICE'),
                     IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0),
                     NULLIF(JSON_VALUE(p_data, '$.LogoBase64'), ''), NULLIF(JSON_VALUE(p_data, '$.SignatureBase64'), ''))
                ON DUPLICATE KEY UPDATE
                    CategoryName = VALUES(CategoryName), CategoryType = VALUES(CategoryType), MetalId = VALUES(MetalId),
                    HSNID = VALUES(HSNID), IsDiamond = VALUES(IsDiamond), AllowAddWeight = VALUES(AllowAddWeight),
                    AllowStoneDetailing = VALUES(AllowStoneDetailing), DetailedBarcoding = VALUES(DetailedBarcoding),
                    AllowPurchase = VALUES(AllowPurchase), AllowSales = VALUES(AllowSales), AllowIssue = VALUES(AllowIssue),
                    AllowBranchPrefix = VALUES(AllowBranchPrefix), AllowRetailSales = VALUES(AllowRetailSales),
                    AllowCustomerPurchase = VALUES(AllowCustomerPurchase), BillPrefix = VALUES(BillPrefix),
                    RetailBillPrefix = VALUES(RetailBillPrefix), IssueVoucherPrefix = VALUES(IssueVoucherPrefix),
                    BosPrefix = VALUES(BosPrefix), ReceiptPrefix = VALUES(ReceiptPrefix), RegisterName = VALUES(RegisterName),
                    BillStartNo = VALUES(BillStartNo), RetailStartNo = VALUES(RetailStartNo),
                    IssueStartNo = VALUES(IssueStartNo), BosStartNo = VALUES(BosStartNo),
                    PurIntraAcCode = VALUES(PurIntraAcCode), PurInterAcCode = VALUES(PurInterAcCode),
                    PurCgstAcCode = VALUES(PurCgstAcCode), PurSgstAcCode = VALUES(PurSgstAcCode),
                    PurIgstAcCode = VALUES(PurIgstAcCode), SaleIntraAcCode = VALUES(SaleIntraAcCode),
                    SaleInterAcCode = VALUES(SaleInterAcCode), SaleCgstAcCode = VALUES(SaleCgstAcCode),
                    SaleSgstAcCode = VALUES(SaleSgstAcCode), SaleIgstAcCode = VALUES(SaleIgstAcCode),
                    BillMode = VALUES(BillMode), ReceiptType = VALUES(ReceiptType), IsActive = VALUES(IsActive),
                    LogoBase64 = VALUES(LogoBase64), SignatureBase64 = VALUES(SignatureBase64);

            ELSEIF v_op = 'DELETE' THEN
                IF EXISTS (SELECT 1 FROM tbl_Item_Categories WHERE CategoryId = v_id)
                   OR EXISTS (SELECT 1 FROM tbl_Makes WHERE CategoryId = v_id)
                   OR EXISTS (SELECT 1 FROM tbl_Master_Items WHERE CategoryId = v_id) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'This category has items, makes or master items and cannot be deleted.';
                END IF;
                DELETE FROM tbl_Categories WHERE CategoryId = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for CATEGORY';
            END IF;
        END;

    -- =========================================================================================
    -- ITEM (items and their category mappings)
    -- =========================================================================================
    ELSEIF v_section = 'ITEM' THEN
        BEGIN
            DECLARE v_code INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ItemCode'), 0);
            DECLARE v_cat INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.CategoryId'), 0);
            DECLARE v_name VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.ItemName'), '')));

            IF v_op = 'GET_CATEGORIES' THEN
                SELECT CategoryId, CategoryName FROM tbl_Categories ORDER BY CategoryId;

            ELSEIF v_op = 'SELECT' THEN
                -- Every item, or with a CategoryId the items mapped to that category.
                SELECT i.ItemCode, i.ItemName
                FROM tbl_Items i
                WHERE v_cat <= 0
                   OR EXISTS (SELECT 1 FROM tbl_Item_Categories ic WHERE ic.ItemCode = i.ItemCode AND ic.CategoryId = v_cat)
                ORDER BY i.ItemCode;

            ELSEIF v_op = 'GET_CATEGORY_MAPPINGS' THEN
                SELECT CategoryId FROM tbl_Item_Categories WHERE ItemCode = v_code ORDER BY CategoryId;

            ELSEIF v_op = 'UPDATE_NAME' OR v_op = 'SAVE_MAPPING' THEN
                IF v_code <= 0 THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Item code must be a positive number.';
                END IF;
                IF v_op = 'SAVE_MAPPING' AND NOT EXISTS (SELECT 1 FROM tbl_Categories WHERE CategoryId = v_cat) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The category to map the item to does not exist.';
                END IF;
                IF v_name = '' AND (v_op = 'UPDATE_NAME' OR NOT EXISTS (SELECT 1 FROM tbl_Items WHERE ItemCode = v_code)) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Item name is required.';
                END IF;
                IF v_name <> '' THEN
                    IF EXISTS (SELECT 1 FROM tbl_Items WHERE ItemName = v_name AND ItemCode <> v_code) THEN
                        SET v_msg = CONCAT('Item ''', v_name, ''' already exists under another code.');
                        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                    END IF;
                    INSERT INTO tbl_Items (ItemCode, ItemName) VALUES (v_code, v_name)
                    ON DUPLICATE KEY UPDATE ItemName = VALUES(ItemName);
                END IF;
                IF v_op = 'SAVE_MAPPING' THEN
                    INSERT IGNORE INTO tbl_Item_Categories (ItemCode, CategoryId) VALUES (v_code, v_cat);
                END IF;

            ELSEIF v_op = 'DELETE_MAPPING' THEN
                IF EXISTS (SELECT 1 FROM tbl_Master_Items WHERE ItemCode = v_code AND CategoryId = v_cat) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The item has master item settings in this category; delete those before removing the category.';
                END IF;
                DELETE FROM tbl_Item_Categories WHERE ItemCode = v_code AND CategoryId = v_cat;

            ELSEIF v_op = 'DELETE' THEN
                IF EXISTS (SELECT 1 FROM tbl_Master_Items WHERE ItemCode = v_code) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'This item is used by master items and cannot be deleted.';
                END IF;
                DELETE FROM tbl_Item_Categories WHERE ItemCode = v_code;
                DELETE FROM tbl_Items WHERE ItemCode = v_code;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for ITEM';
            END IF;
        END;

    -- =========================================================================================
    -- MAKE (one row per make code and category)
    -- =========================================================================================
    ELSEIF v_section = 'MAKE' THEN
        BEGIN
            DECLARE v_code INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.MakeCode'), 0);
            DECLARE v_cat INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.CategoryId'), 0);
            DECLARE v_name VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.MakeName'), '')));
            DECLARE v_group VARCHAR(200) DEFAULT IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.GroupName')), ''), 'GENERAL');

            IF v_op = 'GET_CATEGORIES' THEN
                SELECT CategoryId, CategoryName FROM tbl_Categories ORDER BY CategoryId;

            ELSEIF v_op = 'GET_CATEGORY_MAPPINGS' THEN
                SELECT CategoryId FROM tbl_Makes WHERE MakeCode = v_code ORDER BY CategoryId;

            ELSEIF v_op = 'SELECT' THEN
                SELECT mk.MakeCode, mk.MakeName, mk.GroupName, mk.CategoryId, c.CategoryName, m.MetalName
                FROM tbl_Makes mk
                LEFT JOIN tbl_Categories c ON c.CategoryId = mk.CategoryId
                LEFT JOIN tbl_Metals m ON m.MetalId = c.MetalId
                WHERE v_cat <= 0 OR mk.CategoryId = v_cat
                ORDER BY mk.MakeCode, mk.CategoryId;

            ELSEIF v_op = 'SAVE' THEN
                IF v_code <= 0 THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Make code must be a positive number.';
                END IF;
                IF v_name = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Make name is required.';
                END IF;
                IF NOT EXISTS (SELECT 1 FROM tbl_Categories WHERE CategoryId = v_cat) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The category of the make does not exist.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Makes WHERE CategoryId = v_cat AND MakeName = v_name AND MakeCode <> v_code) THEN
                    SET v_msg = CONCAT('Make ''', v_name, ''' already exists in this category under another code.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                INSERT INTO tbl_Makes (MakeCode, CategoryId, MakeName, GroupName) VALUES (v_code, v_cat, v_name, v_group)
                ON DUPLICATE KEY UPDATE MakeName = VALUES(MakeName), GroupName = VALUES(GroupName);

            ELSEIF v_op = 'DELETE' THEN
                -- With a CategoryId only that category's row goes (the Makes screen deletes a make's
                -- unticked categories this way before writing the ticked ones), otherwise every row of the code.
                DELETE FROM tbl_Makes WHERE MakeCode = v_code AND (v_cat <= 0 OR CategoryId = v_cat);

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for MAKE';
            END IF;
        END;

    -- =========================================================================================
    -- MASTER_ITEM (set items) and SET_ITEMS (the active set items for billing)
    -- =========================================================================================
    ELSEIF v_section = 'MASTER_ITEM' OR v_section = 'SET_ITEMS' THEN
        BEGIN
            DECLARE v_id BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ItemId'), 0);
            DECLARE v_cat INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.CategoryId'), 0);
            DECLARE v_item INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ItemCode'), 0);
            DECLARE v_make INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.MakeCode'), 0);
            DECLARE v_tag INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.TagCode'), 0);
            DECLARE v_branch INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BranchId'), 0);
            DECLARE v_existing BIGINT DEFAULT NULL;

            IF v_op = 'GET_BRANCHES' AND v_section = 'MASTER_ITEM' THEN
                SELECT BranchId, BranchName FROM tbl_Branches WHERE IsActive = 1 ORDER BY BranchId;

            ELSEIF v_op = 'SELECT' THEN
                SELECT mi.ItemId, mi.CategoryId, c.CategoryName, m.MetalName, mi.ItemCode, i.ItemName, mi.MakeCode,
                       (SELECT mk.MakeName FROM tbl_Makes mk WHERE mk.MakeCode = mi.MakeCode
                        ORDER BY (mk.CategoryId = mi.CategoryId) DESC, mk.CategoryId LIMIT 1) AS MakeName,
                       mi.TagCode, t.TagName, mi.BranchId,
                       IF(mi.BranchId = 0, 'Global / All Branches', b.BranchName) AS BranchName,
                       mi.UnitRate, mi.MCPer, mi.GramRs, mi.LessPer, mi.Less_Aft_Wt, mi.Less_Aft_MCPer, mi.GSTPer,
                       mi.Can_Edit, mi.Is_Active, mi.AllowPieceRate, mi.RateAsPerBarcode, mi.AllowStoneDetailing
                FROM tbl_Master_Items mi
                LEFT JOIN tbl_Categories c ON c.CategoryId = mi.CategoryId
                LEFT JOIN tbl_Metals m ON m.MetalId = c.MetalId
                LEFT JOIN tbl_Items i ON i.ItemCode = mi.ItemCode
                LEFT JOIN tbl_Tags t ON t.TagCode = mi.TagCode
                LEFT JOIN tbl_Branches b ON b.BranchId = mi.BranchId
                WHERE v_section = 'MASTER_ITEM' OR mi.Is_Active = 1
                ORDER BY mi.ItemCode, mi.MakeCode, mi.BranchId;

            ELSEIF v_op = 'SAVE' AND v_section = 'MASTER_ITEM' THEN
                IF NOT EXISTS (SELECT 1 FROM tbl_Categories WHERE CategoryId = v_cat) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Select a category for the master item.';
                END IF;
                IF NOT EXISTS (SELECT 1 FROM tbl_Items WHERE ItemCode = v_item) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The item of the master item does not exist.';
                END IF;
                IF NOT EXISTS (SELECT 1 FROM tbl_Makes WHERE MakeCode = v_make) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The make of the master item does not exist.';
                END IF;
                IF NOT EXISTS (SELECT 1 FROM tbl_Tags WHERE TagCode = v_tag) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Select a tag type for the master item.';
                END IF;
                SELECT ItemId INTO v_existing FROM tbl_Master_Items
                WHERE CategoryId = v_cat AND ItemCode = v_item AND MakeCode = v_make AND BranchId = v_branch LIMIT 1;
                IF v_id > 0 AND EXISTS (SELECT 1 FROM tbl_Master_Items WHERE ItemId = v_id) THEN
                    IF v_existing IS NOT NULL AND v_existing <> v_id THEN
                        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'A master item for this item, make and branch already exists in the category.';
                    END IF;
                ELSE
                    -- A new configuration of a pair already configured updates that one.
                    SET v_id = v_existing;
                END IF;
                IF v_id IS NULL THEN
                    INSERT INTO tbl_Master_Items (CategoryId, ItemCode, MakeCode, TagCode, BranchId) VALUES (v_cat, v_item, v_make, v_tag, v_branch);
                    SET v_id = LAST_INSERT_ID();
                END IF;
                UPDATE tbl_Master_Items
                SET CategoryId = v_cat, ItemCode = v_item, MakeCode = v_make, TagCode = v_tag, BranchId = v_branch,
                    UnitRate = IFNULL(JSON_VALUE(p_data, '$.UnitRate'), 0),
                    MCPer = IFNULL(JSON_VALUE(p_data, '$.MCPer'), 0),
                    GramRs = IFNULL(JSON_VALUE(p_data, '$.GramRs'), 0),
                    LessPer = IFNULL(JSON_VALUE(p_data, '$.LessPer'), 0),
                    Less_Aft_Wt = IFNULL(JSON_VALUE(p_data, '$.LessAftWt'), 0),
                    Less_Aft_MCPer = IFNULL(JSON_VALUE(p_data, '$.LessAftMCPer'), 0),
                    GSTPer = IFNULL(JSON_VALUE(p_data, '$.GSTPer'), 3),
                    Can_Edit = IF(IFNULL(JSON_VALUE(p_data, '$.CanEdit'), '1') IN ('1', 'true'), 1, 0),
                    Is_Active = IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0),
                    AllowPieceRate = IF(IFNULL(JSON_VALUE(p_data, '$.AllowPieceRate'), '0') IN ('1', 'true'), 1, 0),
                    RateAsPerBarcode = IF(IFNULL(JSON_VALUE(p_data, '$.RateAsPerBarcode'), '0') IN ('1', 'true'), 1, 0),
                    AllowStoneDetailing = IF(IFNULL(JSON_VALUE(p_data, '$.AllowStoneDetailing'), '0') IN ('1', 'true'), 1, 0)
                WHERE ItemId = v_id;

            ELSEIF v_op = 'DELETE' AND v_section = 'MASTER_ITEM' THEN
                DELETE FROM tbl_Master_Items WHERE ItemId = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for MASTER_ITEM / SET_ITEMS';
            END IF;
        END;

    -- =========================================================================================
    -- TAG
    -- =========================================================================================
    ELSEIF v_section = 'TAG' THEN
        BEGIN
            DECLARE v_code INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.TagCode'), 0);
            DECLARE v_name VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.TagName'), '')));

            IF v_op = 'SELECT' THEN
                SELECT TagCode, TagName, TagWt, CorrFactor FROM tbl_Tags ORDER BY TagCode;

            ELSEIF v_op = 'SAVE' THEN
                IF v_code <= 0 THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Tag code must be a positive number.';
                END IF;
                IF v_name = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Tag name is required.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Tags WHERE TagName = v_name AND TagCode <> v_code) THEN
                    SET v_msg = CONCAT('Tag ''', v_name, ''' already exists under another code.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                INSERT INTO tbl_Tags (TagCode, TagName, TagWt, CorrFactor)
                VALUES (v_code, v_name, IFNULL(JSON_VALUE(p_data, '$.TagWt'), 0), IFNULL(JSON_VALUE(p_data, '$.CorrFactor'), 0))
                ON DUPLICATE KEY UPDATE TagName = VALUES(TagName), TagWt = VALUES(TagWt), CorrFactor = VALUES(CorrFactor);

            ELSEIF v_op = 'DELETE' THEN
                IF EXISTS (SELECT 1 FROM tbl_Master_Items WHERE TagCode = v_code) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'This tag is used by master items and cannot be deleted.';
                END IF;
                DELETE FROM tbl_Tags WHERE TagCode = v_code;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for TAG';
            END IF;
        END;

    -- =========================================================================================
    -- STONE (stone rate slabs)
    -- =========================================================================================
    ELSEIF v_section = 'STONE' THEN
        BEGIN
            DECLARE v_code INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.StoneCode'), 0);
            DECLARE v_name VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.StoneName'), '')));
            DECLARE v_type VARCHAR(5) DEFAULT IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.StoneType')), ''), 'D');
            DECLARE v_from DECIMAL(10,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.CtFrom'), 0);
            DECLARE v_to DECIMAL(10,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.CtTo'), 0);

            IF v_op = 'GET_CATEGORIES' THEN
                SELECT CategoryId, CategoryName FROM tbl_Categories ORDER BY CategoryId;

            ELSEIF v_op = 'SELECT' THEN
                SELECT StoneCode, StoneName, StoneShape, StoneType, CtFrom, CtTo, StoneRate, IsActive, AppliedCategories
                FROM tbl_Stones ORDER BY StoneName, CtFrom, StoneCode;

            ELSEIF v_op = 'SAVE' THEN
                IF v_name = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Stone name is required.';
                END IF;
                IF v_to < v_from THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Carat To cannot be less than Carat From.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Stones WHERE StoneName = v_name AND StoneType = v_type
                           AND CtFrom = v_from AND CtTo = v_to AND StoneCode <> v_code) THEN
                    SET v_msg = CONCAT('A rate for ''', v_name, ''' in this carat range already exists.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                IF v_code > 0 AND EXISTS (SELECT 1 FROM tbl_Stones WHERE StoneCode = v_code) THEN
                    UPDATE tbl_Stones
                    SET StoneName = v_name, StoneShape = IFNULL(JSON_VALUE(p_data, '$.StoneShape'), ''), StoneType = v_type,
                        CtFrom = v_from, CtTo = v_to, StoneRate = IFNULL(JSON_VALUE(p_data, '$.StoneRate'), 0),
                        IsActive = IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0),
                        AppliedCategories = IFNULL(JSON_VALUE(p_data, '$.AppliedCategories'), '')
                    WHERE StoneCode = v_code;
                ELSE
                    INSERT INTO tbl_Stones (StoneName, StoneShape, StoneType, CtFrom, CtTo, StoneRate, IsActive, AppliedCategories)
                    VALUES (v_name, IFNULL(JSON_VALUE(p_data, '$.StoneShape'), ''), v_type, v_from, v_to,
                            IFNULL(JSON_VALUE(p_data, '$.StoneRate'), 0),
                            IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0),
                            IFNULL(JSON_VALUE(p_data, '$.AppliedCategories'), ''));
                END IF;

            ELSEIF v_op = 'DELETE' THEN
                DELETE FROM tbl_Stones WHERE StoneCode = v_code;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for STONE';
            END IF;
        END;

    -- =========================================================================================
    -- STONE_NAMES_MASTER (the stone names catalogue, keyed by name)
    -- =========================================================================================
    ELSEIF v_section = 'STONE_NAMES_MASTER' THEN
        BEGIN
            DECLARE v_name VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.StoneName'), '')));

            IF v_op = 'SELECT' THEN
                SELECT Id, StoneName, StoneShape, Classification, StoneTypeCode, IsStoneNoRequired, ColorHex, ColorName,
                       SpecificGravity, RefractiveIndex, MohsHardness
                FROM tbl_Stone_Names ORDER BY StoneName;

            ELSEIF v_op = 'SAVE' THEN
                IF v_name = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Stone name is required.';
                END IF;
                INSERT INTO tbl_Stone_Names
                    (StoneName, StoneShape, Classification, StoneTypeCode, IsStoneNoRequired, ColorHex, ColorName,
                     SpecificGravity, RefractiveIndex, MohsHardness)
                VALUES
                    (v_name, IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.StoneShape')), ''), 'ROUND'),
                     JSON_VALUE(p_data, '$.Classification'), JSON_VALUE(p_data, '$.StoneTypeCode'),
                     IF(IFNULL(JSON_VALUE(p_data, '$.IsStoneNoRequired'), '0') IN ('1', 'true'), 1, 0),
                     JSON_VALUE(p_data, '$.ColorHex'), JSON_VALUE(p_data, '$.ColorName'),
                     JSON_VALUE(p_data, '$.SpecificGravity'), JSON_VALUE(p_data, '$.RefractiveIndex'),
                     JSON_VALUE(p_data, '$.MohsHardness'))
                ON DUPLICATE KEY UPDATE
                    StoneShape = VALUES(StoneShape), Classification = VALUES(Classification),
                    StoneTypeCode = VALUES(StoneTypeCode), IsStoneNoRequired = VALUES(IsStoneNoRequired),
                    ColorHex = VALUES(ColorHex), ColorName = VALUES(ColorName), SpecificGravity = VALUES(SpecificGravity),
                    RefractiveIndex = VALUES(RefractiveIndex), MohsHardness = VALUES(MohsHardness);

            ELSEIF v_op = 'DELETE' THEN
                DELETE FROM tbl_Stone_Names WHERE StoneName = v_name;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for STONE_NAMES_MASTER';
            END IF;
        END;

    -- =========================================================================================
    -- OLD_GOLD_RULE
    -- =========================================================================================
    ELSEIF v_section = 'OLD_GOLD_RULE' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.RuleId'), 0);
            DECLARE v_item VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OldItem'), '')));
            DECLARE v_type VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OldType'), '')));

            IF v_op = 'SELECT' THEN
                SELECT RuleId, OldItem, OldType, RateMinus, RatePlus, DepWtMinus, DepWtPlus, IsActive
                FROM tbl_Old_Gold_Rules ORDER BY OldItem, OldType;

            ELSEIF v_op = 'SAVE' THEN
                IF v_item = '' OR v_type = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Old category and old type are required.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Old_Gold_Rules WHERE OldItem = v_item AND OldType = v_type AND RuleId <> v_id) THEN
                    SET v_msg = CONCAT('A rule for ', v_item, ' - ', v_type, ' already exists.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                IF v_id > 0 AND EXISTS (SELECT 1 FROM tbl_Old_Gold_Rules WHERE RuleId = v_id) THEN
                    UPDATE tbl_Old_Gold_Rules
                    SET OldItem = v_item, OldType = v_type,
                        RateMinus = IFNULL(JSON_VALUE(p_data, '$.RateMinus'), 0),
                        RatePlus = IFNULL(JSON_VALUE(p_data, '$.RatePlus'), 0),
                        DepWtMinus = IFNULL(JSON_VALUE(p_data, '$.DepWtMinus'), 0),
                        DepWtPlus = IFNULL(JSON_VALUE(p_data, '$.DepWtPlus'), 0),
                        IsActive = IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0)
                    WHERE RuleId = v_id;
                ELSE
                    INSERT INTO tbl_Old_Gold_Rules (OldItem, OldType, RateMinus, RatePlus, DepWtMinus, DepWtPlus, IsActive)
                    VALUES (v_item, v_type,
                            IFNULL(JSON_VALUE(p_data, '$.RateMinus'), 0), IFNULL(JSON_VALUE(p_data, '$.RatePlus'), 0),
                            IFNULL(JSON_VALUE(p_data, '$.DepWtMinus'), 0), IFNULL(JSON_VALUE(p_data, '$.DepWtPlus'), 0),
                            IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0));
                END IF;

            ELSEIF v_op = 'DELETE' THEN
                DELETE FROM tbl_Old_Gold_Rules WHERE RuleId = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for OLD_GOLD_RULE';
            END IF;
        END;

    -- =========================================================================================
    -- HSN (taxes)
    -- =========================================================================================
    ELSEIF v_section = 'HSN' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.HsnId'), 0);
            DECLARE v_code VARCHAR(20) DEFAULT TRIM(IFNULL(IFNULL(JSON_VALUE(p_data, '$.HsnCode'), JSON_VALUE(p_data, '$.HSN')), ''));
            DECLARE v_desc VARCHAR(200) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.HsnDescription'), '')));
            DECLARE v_cat INT DEFAULT NULLIF(IFNULL(JSON_VALUE(p_data, '$.CategoryId'), 0), 0);

            IF v_op = 'GET_CATEGORIES' THEN
                SELECT CategoryId, CategoryName FROM tbl_Categories ORDER BY CategoryId;

            ELSEIF v_op = 'SELECT' THEN
                SELECT h.HSNID, h.HSNCode AS HSN, h.HSNCode, h.HSNDescription, h.CategoryId, c.CategoryName,
                       h.GSTPercent, h.CGSTPercent, h.SGSTPercent, h.IGSTPercent, h.CessPercent, h.UnitCode, h.IsActive
                FROM tbl_Hsn h
                LEFT JOIN tbl_Categories c ON c.CategoryId = h.CategoryId
                ORDER BY h.HSNCode, h.HSNID;

            ELSEIF v_op = 'SAVE' THEN
                IF v_code = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'HSN code is required.';
                END IF;
                IF v_desc = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'HSN description is required.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Hsn WHERE HSNCode = v_code AND CategoryId <=> v_cat AND HSNID <> v_id) THEN
                    SET v_msg = CONCAT('HSN ', v_code, ' already exists for this category.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                IF v_id > 0 AND EXISTS (SELECT 1 FROM tbl_Hsn WHERE HSNID = v_id) THEN
                    UPDATE tbl_Hsn
                    SET HSNCode = v_code, HSNDescription = v_desc, CategoryId = v_cat,
                        GSTPercent = IFNULL(JSON_VALUE(p_data, '$.GstPercent'), 0),
                        CGSTPercent = IFNULL(JSON_VALUE(p_data, '$.CgstPercent'), 0),
                        SGSTPercent = IFNULL(JSON_VALUE(p_data, '$.SgstPercent'), 0),
                        IGSTPercent = IFNULL(JSON_VALUE(p_data, '$.IgstPercent'), 0),
                        CessPercent = IFNULL(JSON_VALUE(p_data, '$.CessPercent'), 0),
                        UnitCode = IFNULL(NULLIF(UPPER(TRIM(JSON_VALUE(p_data, '$.UnitCode'))), ''), 'NOS'),
                        IsActive = IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0)
                    WHERE HSNID = v_id;
                ELSE
                    INSERT INTO tbl_Hsn (HSNCode, HSNDescription, CategoryId, GSTPercent, CGSTPercent, SGSTPercent, IGSTPercent,
                                         CessPercent, UnitCode, IsActive)
                    VALUES (v_code, v_desc, v_cat,
                            IFNULL(JSON_VALUE(p_data, '$.GstPercent'), 0), IFNULL(JSON_VALUE(p_data, '$.CgstPercent'), 0),
                            IFNULL(JSON_VALUE(p_data, '$.SgstPercent'), 0), IFNULL(JSON_VALUE(p_data, '$.IgstPercent'), 0),
                            IFNULL(JSON_VALUE(p_data, '$.CessPercent'), 0),
                            IFNULL(NULLIF(UPPER(TRIM(JSON_VALUE(p_data, '$.UnitCode'))), ''), 'NOS'),
                            IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0));
                END IF;

            ELSEIF v_op = 'DELETE' THEN
                IF EXISTS (SELECT 1 FROM tbl_Categories WHERE HSNID = v_id)
                   OR EXISTS (SELECT 1 FROM tbl_Services WHERE HSNID = v_id) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'This HSN is used by categories or services and cannot be deleted.';
                END IF;
                DELETE FROM tbl_Hsn WHERE HSNID = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for HSN';
            END IF;
        END;

    -- =========================================================================================
    -- SERVICE
    -- =========================================================================================
    ELSEIF v_section = 'SERVICE' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ServiceId'), 0);
            DECLARE v_name VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.ServiceName'), '')));
            DECLARE v_hsn INT DEFAULT NULLIF(IFNULL(JSON_VALUE(p_data, '$.HSNID'), 0), 0);

            IF v_op = 'SELECT' THEN
                SELECT s.ServiceId, s.ServiceName, s.GstPer, s.ServiceType, s.HSNID, h.HSNCode AS HSN, h.HSNCode, s.IsActive
                FROM tbl_Services s
                LEFT JOIN tbl_Hsn h ON h.HSNID = s.HSNID
                ORDER BY s.ServiceName;

            ELSEIF v_op = 'SAVE' THEN
                IF v_name = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Service name is required.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Services WHERE ServiceName = v_name AND ServiceId <> v_id) THEN
                    SET v_msg = CONCAT('Service ''', v_name, ''' already exists.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                IF v_id > 0 AND EXISTS (SELECT 1 FROM tbl_Services WHERE ServiceId = v_id) THEN
                    UPDATE tbl_Services
                    SET ServiceName = v_name, GstPer = IFNULL(JSON_VALUE(p_data, '$.GstPer'), 0),
                        ServiceType = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.ServiceType')), ''), 'BOTH'), HSNID = v_hsn,
                        IsActive = IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0)
                    WHERE ServiceId = v_id;
                ELSE
                    INSERT INTO tbl_Services (ServiceName, GstPer, ServiceType, HSNID, IsActive)
                    VALUES (v_name, IFNULL(JSON_VALUE(p_data, '$.GstPer'), 0),
                            IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.ServiceType')), ''), 'BOTH'), v_hsn,
                            IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0));
                END IF;

            ELSEIF v_op = 'DELETE' THEN
                DELETE FROM tbl_Services WHERE ServiceId = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for SERVICE';
            END IF;
        END;

    -- =========================================================================================
    -- BRANCH
    -- =========================================================================================
    ELSEIF v_section = 'BRANCH' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BranchId'), 0);
            DECLARE v_code VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.BranchCode'), '')));
            DECLARE v_name VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.BranchName'), '')));
            DECLARE v_default TINYINT DEFAULT IF(IFNULL(JSON_VALUE(p_data, '$.IsDefaultBranch'), '0') IN ('1', 'true'), 1, 0);

            IF v_op = 'SELECT' THEN
                SELECT BranchId, BranchCode, ShortName, BranchName, Address1, Address2, Address3, District, State, StateCode,
                       Pin, Phone, RMMobile1, RMMobile2, RMMobile3, RMMobile4, Email, Website, Fax, GSTIN, PAN,
                       BankName, BankBranch, IFSC, AccountNo, PayQRCode, LogoBase64, SignatureBase64, BranchLedgerCode,
                       IsHeadOffice, IsDefaultBranch, PrintLogoOnly, IsActive
                FROM tbl_Branches ORDER BY BranchId;

            ELSEIF v_op = 'SELECT_LEDGERS' THEN
                SELECT AcCode, AcName, CONCAT(AcCode, ' - ', AcName) AS DisplayName, LedgerType
                FROM tbl_Acc_Ledgers WHERE IsActive = 1 ORDER BY AcName;

            ELSEIF v_op = 'SAVE' THEN
                IF v_code = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Branch code is required.';
                END IF;
                IF v_name = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Branch name is required.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Branches WHERE BranchCode = v_code AND BranchId <> v_id) THEN
                    SET v_msg = CONCAT('Branch code ', v_code, ' is already used by another branch.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Branches WHERE BranchName = v_name AND BranchId <> v_id) THEN
                    SET v_msg = CONCAT('Branch name ', v_name, ' is already used by another branch.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                IF NOT (v_id > 0 AND EXISTS (SELECT 1 FROM tbl_Branches WHERE BranchId = v_id)) THEN
                    INSERT INTO tbl_Branches (BranchCode, BranchName) VALUES (v_code, v_name);
                    SET v_id = LAST_INSERT_ID();
                END IF;
                UPDATE tbl_Branches
                SET BranchCode = v_code, BranchName = v_name,
                    ShortName = IFNULL(JSON_VALUE(p_data, '$.ShortName'), ''),
                    Address1 = IFNULL(JSON_VALUE(p_data, '$.Address1'), ''),
                    Address2 = IFNULL(JSON_VALUE(p_data, '$.Address2'), ''),
                    Address3 = IFNULL(JSON_VALUE(p_data, '$.Address3'), ''),
                    District = IFNULL(JSON_VALUE(p_data, '$.District'), ''),
                    State = IFNULL(JSON_VALUE(p_data, '$.State'), ''),
                    StateCode = IFNULL(JSON_VALUE(p_data, '$.StateCode'), ''),
                    Pin = IFNULL(JSON_VALUE(p_data, '$.Pin'), ''),
                    Phone = IFNULL(JSON_VALUE(p_data, '$.Phone'), ''),
                    RMMobile1 = IFNULL(JSON_VALUE(p_data, '$.RMMobile1'), ''),
                    RMMobile2 = IFNULL(JSON_VALUE(p_data, '$.RMMobile2'), ''),
                    RMMobile3 = IFNULL(JSON_VALUE(p_data, '$.RMMobile3'), ''),
                    RMMobile4 = IFNULL(JSON_VALUE(p_data, '$.RMMobile4'), ''),
                    Email = IFNULL(JSON_VALUE(p_data, '$.Email'), ''),
                    Website = IFNULL(JSON_VALUE(p_data, '$.Website'), ''),
                    Fax = IFNULL(JSON_VALUE(p_data, '$.Fax'), ''),
                    GSTIN = IFNULL(JSON_VALUE(p_data, '$.GSTIN'), ''),
                    PAN = IFNULL(JSON_VALUE(p_data, '$.PAN'), ''),
                    BankName = IFNULL(JSON_VALUE(p_data, '$.BankName'), ''),
                    BankBranch = IFNULL(JSON_VALUE(p_data, '$.BankBranch'), ''),
                    IFSC = IFNULL(JSON_VALUE(p_data, '$.IFSC'), ''),
                    AccountNo = IFNULL(JSON_VALUE(p_data, '$.AccountNo'), ''),
                    PayQRCode = IFNULL(JSON_VALUE(p_data, '$.PayQRCode'), ''),
                    LogoBase64 = JSON_VALUE(p_data, '$.LogoBase64'),
                    SignatureBase64 = JSON_VALUE(p_data, '$.SignatureBase64'),
                    BranchLedgerCode = NULLIF(TRIM(JSON_VALUE(p_data, '$.BranchLedgerCode')), ''),
                    IsHeadOffice = IF(IFNULL(JSON_VALUE(p_data, '$.IsHeadOffice'), '0') IN ('1', 'true'), 1, 0),
                    IsDefaultBranch = v_default,
                    PrintLogoOnly = IF(IFNULL(JSON_VALUE(p_data, '$.PrintLogoOnly'), '0') IN ('1', 'true'), 1, 0),
                    IsActive = IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0)
                WHERE BranchId = v_id;
                -- Only one branch is the default.
                IF v_default = 1 THEN
                    UPDATE tbl_Branches SET IsDefaultBranch = 0 WHERE BranchId <> v_id AND IsDefaultBranch = 1;
                END IF;

            ELSEIF v_op = 'DELETE' THEN
                IF EXISTS (SELECT 1 FROM tbl_Barcode_Series WHERE BranchId = v_id)
                   OR EXISTS (SELECT 1 FROM tbl_Master_Items WHERE BranchId = v_id) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'This branch has barcode series or master items and cannot be deleted.';
                END IF;
                DELETE FROM tbl_Branches WHERE BranchId = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for BRANCH';
            END IF;
        END;

    -- =========================================================================================
    -- BAR_SERIES (barcode number ranges per branch and terminal)
    -- =========================================================================================
    ELSEIF v_section = 'BAR_SERIES' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.SeriesId'), 0);
            DECLARE v_branch INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BranchId'), 0);
            DECLARE v_ter INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.TerNo'), 0);
            DECLARE v_st BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.StNo'), 0);
            DECLARE v_ed BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.EdNo'), 0);

            IF v_op = 'GET_BRANCHES' THEN
                SELECT BranchId, BranchName FROM tbl_Branches WHERE IsActive = 1 ORDER BY BranchId;

            ELSEIF v_op = 'SELECT' THEN
                SELECT s.SeriesId, s.BranchId, b.BranchName, s.TerNo, s.StNo, s.EdNo, s.IsActive
                FROM tbl_Barcode_Series s
                LEFT JOIN tbl_Branches b ON b.BranchId = s.BranchId
                ORDER BY s.BranchId, s.TerNo;

            ELSEIF v_op = 'CHECK_EXISTS' THEN
                SELECT COUNT(*) AS CountVal FROM tbl_Barcode_Series
                WHERE BranchId = v_branch AND TerNo = v_ter AND SeriesId <> v_id;

            ELSEIF v_op = 'SAVE' THEN
                IF NOT EXISTS (SELECT 1 FROM tbl_Branches WHERE BranchId = v_branch) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Select a branch for the barcode series.';
                END IF;
                IF v_ter <= 0 THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Terminal number must be a positive number.';
                END IF;
                IF v_st < 0 OR v_ed < 0 OR v_st > v_ed THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Start number must not be more than the end number.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Barcode_Series WHERE BranchId = v_branch AND TerNo = v_ter AND SeriesId <> v_id) THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'A series configuration already exists for this branch and terminal.';
                END IF;
                IF v_id > 0 AND EXISTS (SELECT 1 FROM tbl_Barcode_Series WHERE SeriesId = v_id) THEN
                    UPDATE tbl_Barcode_Series
                    SET BranchId = v_branch, TerNo = v_ter, StNo = v_st, EdNo = v_ed,
                        IsActive = IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0)
                    WHERE SeriesId = v_id;
                ELSE
                    INSERT INTO tbl_Barcode_Series (BranchId, TerNo, StNo, EdNo, IsActive)
                    VALUES (v_branch, v_ter, v_st, v_ed, IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0));
                END IF;

            ELSEIF v_op = 'DELETE' THEN
                DELETE FROM tbl_Barcode_Series WHERE SeriesId = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for BAR_SERIES';
            END IF;
        END;

    -- =========================================================================================
    -- BASE_PROCESS
    -- =========================================================================================
    ELSEIF v_section = 'BASE_PROCESS' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.PID'), 0);
            DECLARE v_name VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Process'), '')));
            DECLARE v_cats VARCHAR(2000) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.Categories'), ''));

            IF v_op = 'GET_CATEGORIES' THEN
                SELECT CategoryId, CategoryName FROM tbl_Categories WHERE IsActive = 1 ORDER BY CategoryName;

            ELSEIF v_op = 'SELECT' THEN
                SELECT PID, Process, Categories, Purity AS PURITY, MinLPer, MaxLPer FROM tbl_Base_Process ORDER BY Process;

            ELSEIF v_op = 'SAVE' THEN
                IF v_name = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Process name is required.';
                END IF;
                IF v_cats = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Select at least one category for the process.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Base_Process WHERE Process = v_name AND PID <> v_id) THEN
                    SET v_msg = CONCAT('Base process ''', v_name, ''' already exists.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                IF v_id > 0 AND EXISTS (SELECT 1 FROM tbl_Base_Process WHERE PID = v_id) THEN
                    UPDATE tbl_Base_Process
                    SET Process = v_name, Categories = v_cats,
                        Purity = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.Purity')), ''), 'NO'),
                        MinLPer = IFNULL(JSON_VALUE(p_data, '$.MinLPer'), 0),
                        MaxLPer = IFNULL(JSON_VALUE(p_data, '$.MaxLPer'), 0)
                    WHERE PID = v_id;
                ELSE
                    INSERT INTO tbl_Base_Process (Process, Categories, Purity, MinLPer, MaxLPer)
                    VALUES (v_name, v_cats, IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.Purity')), ''), 'NO'),
                            IFNULL(JSON_VALUE(p_data, '$.MinLPer'), 0), IFNULL(JSON_VALUE(p_data, '$.MaxLPer'), 0));
                END IF;

            ELSEIF v_op = 'DELETE' THEN
                DELETE FROM tbl_Base_Process WHERE PID = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for BASE_PROCESS';
            END IF;
        END;

    -- =========================================================================================
    -- ISSUE_TYPE (issue types, issue purposes with their workflow rule, receipt labels)
    -- =========================================================================================
    ELSEIF v_section = 'ISSUE_TYPE' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.PurposeId'), 0);
            DECLARE v_type INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.IssueTypeId'), 1);
            DECLARE v_label VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.IssueLabel'), '')));

            IF v_op = 'GET_WORKFLOW_RULES' THEN
                SELECT w.RuleCode, w.DisplayName, w.Description, w.DefaultIssueLabel, w.DefaultReceiptLabel,
                       w.IssueTypeId, t.IssueTypeName, w.TransactionNature, w.DefaultFromCategory, w.DefaultToCategory,
                       w.IsReceiptApplicable, w.SortOrder
                FROM tbl_Workflow_Rules w
                LEFT JOIN tbl_Issue_Types t ON t.IssueTypeId = w.IssueTypeId
                ORDER BY w.SortOrder, w.RuleCode;

            ELSEIF v_op = 'SELECT' THEN
                SELECT p.PurposeId, p.IssueTypeId, t.IssueTypeName, p.PurposeName, p.PurposeName AS IssueLabel,
                       p.ReceiptLabel, p.TransactionNature, p.RuleCode, p.FromCategory, p.ToCategory
                FROM tbl_Issue_Purposes p
                LEFT JOIN tbl_Issue_Types t ON t.IssueTypeId = p.IssueTypeId
                ORDER BY p.PurposeId;

            ELSEIF v_op = 'GET_ISSUE_TYPES' THEN
                SELECT IssueTypeId, IssueTypeName FROM tbl_Issue_Types ORDER BY IssueTypeId;

            ELSEIF v_op = 'GET_PURPOSES' THEN
                SELECT PurposeId, IssueTypeId, PurposeName, TransactionNature, RuleCode, ReceiptLabel
                FROM tbl_Issue_Purposes ORDER BY PurposeId;

            ELSEIF v_op = 'GET_RECEIPT_LABELS' THEN
                -- The labels of purposes whose goods come back.
                SELECT DISTINCT p.ReceiptLabel
                FROM tbl_Issue_Purposes p
                LEFT JOIN tbl_Workflow_Rules w ON w.RuleCode = p.RuleCode
                WHERE TRIM(p.ReceiptLabel) <> '' AND IFNULL(w.IsReceiptApplicable, 1) = 1
                ORDER BY p.ReceiptLabel;

            ELSEIF v_op = 'SAVE' THEN
                IF v_label = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Issue label is required.';
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Issue_Purposes WHERE PurposeName = v_label AND PurposeId <> v_id) THEN
                    SET v_msg = CONCAT('Issue label ''', v_label, ''' already exists.');
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
                END IF;
                IF v_id > 0 AND EXISTS (SELECT 1 FROM tbl_Issue_Purposes WHERE PurposeId = v_id) THEN
                    UPDATE tbl_Issue_Purposes
                    SET IssueTypeId = v_type, PurposeName = v_label,
                        TransactionNature = IFNULL(JSON_VALUE(p_data, '$.TransactionNature'), ''),
                        RuleCode = IFNULL(JSON_VALUE(p_data, '$.RuleCode'), ''),
                        ReceiptLabel = TRIM(IFNULL(JSON_VALUE(p_data, '$.ReceiptLabel'), '')),
                        FromCategory = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.FromCategory')), ''), '[ALL CATEGORIES]'),
                        ToCategory = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.ToCategory')), ''), '[SAME CATEGORY]')
                    WHERE PurposeId = v_id;
                ELSE
                    INSERT INTO tbl_Issue_Purposes (IssueTypeId, PurposeName, TransactionNature, RuleCode, ReceiptLabel, FromCategory, ToCategory)
                    VALUES (v_type, v_label,
                            IFNULL(JSON_VALUE(p_data, '$.TransactionNature'), ''),
                            IFNULL(JSON_VALUE(p_data, '$.RuleCode'), ''),
                            TRIM(IFNULL(JSON_VALUE(p_data, '$.ReceiptLabel'), '')),
                            IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.FromCategory')), ''), '[ALL CATEGORIES]'),
                            IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.ToCategory')), ''), '[SAME CATEGORY]'));
                END IF;

            ELSEIF v_op = 'DELETE' THEN
                DELETE FROM tbl_Issue_Purposes WHERE PurposeId = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for ISSUE_TYPE';
            END IF;
        END;

    -- =========================================================================================
    -- REFINE (refining charge per refiner)
    -- =========================================================================================
    ELSEIF v_section = 'REFINE' THEN
        BEGIN
            DECLARE v_sup VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.SupplierId'), ''));

            IF v_op = 'SELECT' THEN
                SELECT r.SupplierId, l.AcName AS SupplierName, r.RefChg, r.GstRate
                FROM tbl_Refine_Settings r
                LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = r.SupplierId
                ORDER BY l.AcName;

            ELSEIF v_op = 'SAVE' THEN
                IF v_sup = '' THEN
                    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Select a supplier.';
                END IF;
                INSERT INTO tbl_Refine_Settings (SupplierId, RefChg, GstRate)
                VALUES (v_sup, IFNULL(JSON_VALUE(p_data, '$.RefChg'), 0), IFNULL(JSON_VALUE(p_data, '$.GstRate'), 0))
                ON DUPLICATE KEY UPDATE RefChg = VALUES(RefChg), GstRate = VALUES(GstRate);

            ELSEIF v_op = 'DELETE' THEN
                DELETE FROM tbl_Refine_Settings WHERE SupplierId = v_sup;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for REFINE';
            END IF;
        END;

    -- =========================================================================================
    -- REGISTER_MASTER (answers saves and deletes with Status / Message)
    -- =========================================================================================
    ELSEIF v_section = 'REGISTER_MASTER' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.RegisterID'), 0);
            DECLARE v_code VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.RegisterCode'), '')));
            DECLARE v_name VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.RegisterName'), '')));
            DECLARE v_dbname VARCHAR(100) DEFAULT NULL;
            DECLARE v_system TINYINT DEFAULT 0;

            IF v_op = 'SELECT' THEN
                SELECT RegisterID, RegisterCode, RegisterName, GroupName, RegisterType, Category, SortOrder,
                       AllowNegativeStock, IsSystemRegister, IsActive, Dmode, Remarks
                FROM tbl_Register_Master ORDER BY SortOrder, RegisterName;

            ELSEIF v_op = 'SAVE' THEN
                IF v_code = '' OR v_name = '' THEN
                    SELECT 'ERROR' AS Status, 'Register code and name are required.' AS Message;
                ELSEIF EXISTS (SELECT 1 FROM tbl_Register_Master WHERE RegisterCode = v_code AND RegisterID <> v_id) THEN
                    SELECT 'DUPLICATE' AS Status, CONCAT('Register code ', v_code, ' already exists.') AS Message;
                ELSEIF EXISTS (SELECT 1 FROM tbl_Register_Master WHERE RegisterName = v_name AND RegisterID <> v_id) THEN
                    SELECT 'DUPLICATE' AS Status, CONCAT('Register ', v_name, ' already exists.') AS Message;
                ELSE
                    IF NOT (v_id > 0 AND EXISTS (SELECT 1 FROM tbl_Register_Master WHERE RegisterID = v_id)) THEN
                        INSERT INTO tbl_Register_Master (RegisterCode, RegisterName) VALUES (v_code, v_name);
                        SET v_id = LAST_INSERT_ID();
                    END IF;
                    UPDATE tbl_Register_Master
                    SET RegisterCode = v_code, RegisterName = v_name,
                        GroupName = IFNULL(NULLIF(UPPER(TRIM(JSON_VALUE(p_data, '$.GroupName'))), ''), 'JEWELLERY'),
                        RegisterType = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.RegisterType')), ''), 'STOCK'),
                        Category = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.Category')), ''), 'GOLD'),
                        SortOrder = IFNULL(JSON_VALUE(p_data, '$.SortOrder'), 0),
                        AllowNegativeStock = IF(IFNULL(JSON_VALUE(p_data, '$.AllowNegativeStock'), '0') IN ('1', 'true'), 1, 0),
                        IsSystemRegister = IF(IFNULL(JSON_VALUE(p_data, '$.IsSystemRegister'), '0') IN ('1', 'true'), 1, 0),
                        IsActive = IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0),
                        Dmode = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.Dmode')), ''), 'NO'),
                        Remarks = IFNULL(JSON_VALUE(p_data, '$.Remarks'), '')
                    WHERE RegisterID = v_id;
                    SELECT 'SUCCESS' AS Status, 'Register saved successfully.' AS Message, v_id AS RegisterID;
                END IF;

            ELSEIF v_op = 'DELETE' THEN
                SELECT RegisterName, IsSystemRegister INTO v_dbname, v_system
                FROM tbl_Register_Master WHERE RegisterID = v_id;
                IF v_dbname IS NULL THEN
                    SELECT 'ERROR' AS Status, 'The register was not found.' AS Message;
                ELSEIF v_system = 1 THEN
                    SELECT 'ERROR' AS Status, CONCAT('Register ', v_dbname, ' is a system register and cannot be deleted.') AS Message;
                ELSEIF EXISTS (SELECT 1 FROM tbl_Categories WHERE RegisterName = v_dbname) THEN
                    SELECT 'ERROR' AS Status, CONCAT('Register ', v_dbname, ' is assigned to categories and cannot be deleted.') AS Message;
                ELSE
                    DELETE FROM tbl_Register_Master WHERE RegisterID = v_id;
                    SELECT 'SUCCESS' AS Status, 'Register deleted successfully.' AS Message;
                END IF;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for REGISTER_MASTER';
            END IF;
        END;

    -- =========================================================================================
    -- GSTIN (the GST API account, one row)
    -- =========================================================================================
    ELSEIF v_section = 'GSTIN' THEN
        BEGIN
            DECLARE v_id INT DEFAULT NULL;

            IF v_op = 'SELECT' THEN
                SELECT SettingId, BranchId, ClientId, ClientSecret, Gstin, Username, Password, AuthKey, IsSandbox,
                       EnableLiveLookup, ApiBaseUrl
                FROM tbl_Gst_Api_Settings ORDER BY SettingId LIMIT 1;

            ELSEIF v_op = 'SAVE' THEN
                SELECT MIN(SettingId) INTO v_id FROM tbl_Gst_Api_Settings;
                IF v_id IS NULL THEN
                    INSERT INTO tbl_Gst_Api_Settings (BranchId) VALUES (1);
                    SET v_id = LAST_INSERT_ID();
                END IF;
                UPDATE tbl_Gst_Api_Settings
                SET ClientId = IFNULL(JSON_VALUE(p_data, '$.ClientId'), ''),
                    ClientSecret = IFNULL(JSON_VALUE(p_data, '$.ClientSecret'), ''),
                    Gstin = IFNULL(JSON_VALUE(p_data, '$.Gstin'), ''),
                    Username = IFNULL(JSON_VALUE(p_data, '$.Username'), ''),
                    Password = IFNULL(JSON_VALUE(p_data, '$.Password'), ''),
                    AuthKey = IFNULL(JSON_VALUE(p_data, '$.AuthKey'), ''),
                    IsSandbox = IF(IFNULL(JSON_VALUE(p_data, '$.IsSandbox'), '1') IN ('1', 'true'), 1, 0),
                    EnableLiveLookup = IF(IFNULL(JSON_VALUE(p_data, '$.EnableLiveLookup'), '1') IN ('1', 'true'), 1, 0),
                    ApiBaseUrl = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.ApiBaseUrl')), ''), 'https://api.mastersindia.co')
                WHERE SettingId = v_id;

            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for GSTIN';
            END IF;
        END;

    -- =========================================================================================
    -- INVOICE_STYLE (the print template chosen for a document type)
    -- =========================================================================================
    ELSEIF v_section = 'INVOICE_STYLE' THEN
        BEGIN
            DECLARE v_company INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.CompanyId'), 0);
            DECLARE v_doc VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.DocumentType'), ''));

            IF v_op = 'RESOLVE_STYLE' THEN
                SELECT TemplateCode FROM tbl_Invoice_Styles
                WHERE IsActive = 1 AND DocumentType = v_doc AND CompanyId IN (v_company, 0)
                ORDER BY CompanyId DESC LIMIT 1;
            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_advanced: unknown OpMode for INVOICE_STYLE';
            END IF;
        END;

    ELSE
        SET v_msg = CONCAT('sp_settings_advanced: unknown Section ', v_section);
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
    END IF;
END$$
DELIMITER ;

-- sp_generalQuries (company database): the master lookups behind the start-up cache (DataCache).
-- GET_ALL_BASIC_DATA returns 22 result sets in the order DataCache reads them:
--   0 metals, 1 categories, 2 items, 3 makes, 4 tags, 5 purities, 6 suppliers, 7 customers,
--   8 services, 9 advances, 10 old-gold rules, 11 staff, 12 stones, 13 branches, 14 issue types,
--   15 issue purposes, 16 bill purities, 17 processes, 18 refine settings, 19 invoice styles,
--   20 system settings, 21 account groups.
-- Each GET_* OpMode returns the one result set of the same content, so the per-table fallback and
-- the single trip read the same columns. GET_CATEGORY_ID returns the CategoryId of the category
-- named by Name. (GET_USERS is answered by the procedure of the same name in `common`.)
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_generalQuries(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_all TINYINT DEFAULT (v_op = 'GET_ALL_BASIC_DATA');
    DECLARE v_name VARCHAR(200);

    IF v_op = 'GET_CATEGORY_ID' THEN
        SET v_name = TRIM(IFNULL(JSON_VALUE(p_data, '$.Name'), ''));
        SELECT CategoryId FROM tbl_Categories WHERE CategoryName = v_name LIMIT 1;

    ELSEIF v_all = 1 OR v_op IN ('GET_METALS', 'GET_CATEGORIES', 'GET_ITEMS', 'GET_MAKES', 'GET_TAGS',
            'GET_PURITIES', 'GET_SUPPLIERS', 'GET_CUSTOMERS', 'GET_ADVANCES', 'GET_OLD_GOLD_RULES', 'GET_STAFF',
            'GET_STONES', 'GET_BRANCHES', 'GET_ISSUE_TYPES', 'GET_ISSUE_PURPOSES', 'GET_BILL_PURITIES',
            'GET_PROCESS_LIST', 'GET_REFINE_SETTINGS') THEN

        -- 0 metals
        IF v_all = 1 OR v_op = 'GET_METALS' THEN
            SELECT MetalId, MetalName, BaseRate FROM tbl_Metals ORDER BY MetalId;
        END IF;

        -- 1 categories, with metal and the tax of the category's HSN
        IF v_all = 1 OR v_op = 'GET_CATEGORIES' THEN
            SELECT c.CategoryId, c.CategoryName, c.CategoryType, c.MetalId, m.MetalName,
                   c.HSNID, h.HSNCode AS HSN, h.HSNCode, h.HSNDescription,
                   h.GSTPercent, h.CGSTPercent AS CGST, h.SGSTPercent AS SGST, h.IGSTPercent AS IGST, h.CessPercent,
                   c.IsDiamond, c.AllowAddWeight, c.AllowStoneDetailing, c.DetailedBarcoding, c.AllowPurchase,
                   c.AllowSales, c.AllowIssue, c.AllowBranchPrefix, c.AllowRetailSales, c.AllowCustomerPurchase,
                   c.BillPrefix, c.RetailBillPrefix, c.IssueVoucherPrefix, c.BosPrefix, c.ReceiptPrefix, c.RegisterName,
                   c.BillStartNo, c.RetailStartNo, c.IssueStartNo, c.BosStartNo,
                   c.PurIntraAcCode, c.PurInterAcCode, c.PurCgstAcCode, c.PurSgstAcCode, c.PurIgstAcCode,
                   c.SaleIntraAcCode, c.SaleInterAcCode, c.SaleCgstAcCode, c.SaleSgstAcCode, c.SaleIgstAcCode,
                   c.BillMode, c.ReceiptType, c.IsActive
            FROM tbl_Categories c
            LEFT JOIN tbl_Metals m ON m.MetalId = c.MetalId
            LEFT JOIN tbl_Hsn h ON h.HSNID = c.HSNID
            ORDER BY c.CategoryId;
        END IF;

        -- 2 items: one row per item and category it is mapped to
        IF v_all = 1 OR v_op = 'GET_ITEMS' THEN
            SELECT i.ItemCode, i.ItemName, ic.CategoryId, c.CategoryName, m.MetalName
            FROM tbl_Items i
            LEFT JOIN tbl_Item_Categories ic ON ic.ItemCode = i.ItemCode
            LEFT JOIN tbl_Categories c ON c.CategoryId = ic.CategoryId
            LEFT JOIN tbl_Metals m ON m.MetalId = c.MetalId
            ORDER BY i.ItemCode, ic.CategoryId;
        END IF;

        -- 3 makes: one row per make and category
        IF v_all = 1 OR v_op = 'GET_MAKES' THEN
            SELECT mk.MakeCode, mk.MakeName, mk.GroupName, mk.CategoryId, c.CategoryName, m.MetalName
            FROM tbl_Makes mk
            LEFT JOIN tbl_Categories c ON c.CategoryId = mk.CategoryId
            LEFT JOIN tbl_Metals m ON m.MetalId = c.MetalId
            ORDER BY mk.MakeCode, mk.CategoryId;
        END IF;

        -- 4 tags
        IF v_all = 1 OR v_op = 'GET_TAGS' THEN
            SELECT TagCode, TagName, TagWt, CorrFactor FROM tbl_Tags ORDER BY TagCode;
        END IF;

        -- 5 purities
        IF v_all = 1 OR v_op = 'GET_PURITIES' THEN
            SELECT p.PurityId, p.MetalId, m.MetalName, p.PurityName, p.Karat, p.Fineness, p.Rate
            FROM tbl_Purities p
            LEFT JOIN tbl_Metals m ON m.MetalId = p.MetalId
            ORDER BY p.MetalId, p.Fineness DESC, p.PurityId;
        END IF;

        -- 6 suppliers (active supplier, karigar and internal party ledgers)
        IF v_all = 1 OR v_op = 'GET_SUPPLIERS' THEN
            SELECT l.AcCode, l.AcName, l.Gid, g.Gname, l.LedgerType, l.BranchId, l.Mobile, l.Phone, l.Email,
                   l.GSTIN, l.PAN, l.Address1, l.Address2, l.Address3, l.Post, l.Pin, l.District, l.State, l.StateCode,
                   l.CreditDays, l.CreditLimit, l.TdsThreshold, l.TdsPercent
            FROM tbl_Acc_Ledgers l
            LEFT JOIN tbl_Acc_Groups g ON g.Gid = l.Gid
            WHERE l.LedgerType IN ('SUPPLIER', 'KARIGAR', 'INTERNAL') AND l.IsActive = 1
            ORDER BY l.AcName;
        END IF;

        -- 7 customers
        IF v_all = 1 OR v_op = 'GET_CUSTOMERS' THEN
            SELECT l.AcCode, l.AcName, l.Gid, l.LedgerType, l.BranchId, l.Mobile, l.Phone, l.Email,
                   l.GSTIN, l.PAN, l.Address1, l.Address2, l.Address3, l.Post, l.Pin, l.District, l.State, l.StateCode,
                   l.CreditDays, l.CreditLimit
            FROM tbl_Acc_Ledgers l
            WHERE l.LedgerType = 'CUSTOMER' AND l.IsActive = 1
            ORDER BY l.AcName;
        END IF;

        -- 8 services (single trip only; the fallback reads sp_settings_advanced SERVICE / SELECT)
        IF v_all = 1 THEN
            SELECT s.ServiceId, s.ServiceName, s.GstPer, s.ServiceType, s.HSNID, h.HSNCode AS HSN, s.IsActive
            FROM tbl_Services s
            LEFT JOIN tbl_Hsn h ON h.HSNID = s.HSNID
            WHERE s.IsActive = 1
            ORDER BY s.ServiceName;
        END IF;

        -- 9 advance-booking rules
        IF v_all = 1 OR v_op = 'GET_ADVANCES' THEN
            SELECT AdvId, AdvName, AdvType, MinAmount, MinPercent, MaxPercent, ValidDays, IsActive
            FROM tbl_Advances WHERE IsActive = 1 ORDER BY AdvId;
        END IF;

        -- 10 old-gold rules
        IF v_all = 1 OR v_op = 'GET_OLD_GOLD_RULES' THEN
            SELECT RuleId, OldItem, OldType, RateMinus, RatePlus, DepWtMinus, DepWtPlus, IsActive
            FROM tbl_Old_Gold_Rules WHERE IsActive = 1 ORDER BY OldItem, OldType;
        END IF;

        -- 11 staff
        IF v_all = 1 OR v_op = 'GET_STAFF' THEN
            SELECT StaffCode, StaffName, Mobile, BranchId, IsActive
            FROM tbl_Staff WHERE IsActive = 1 ORDER BY StaffCode;
        END IF;

        -- 12 stones (rate slabs)
        IF v_all = 1 OR v_op = 'GET_STONES' THEN
            SELECT StoneCode, StoneName, StoneShape, StoneType, CtFrom, CtTo, StoneRate, AppliedCategories, IsActive
            FROM tbl_Stones WHERE IsActive = 1 ORDER BY StoneName, CtFrom;
        END IF;

        -- 13 branches
        IF v_all = 1 OR v_op = 'GET_BRANCHES' THEN
            SELECT BranchId, BranchCode, ShortName, BranchName, Address1, Address2, Address3, District, State, StateCode,
                   Pin, Phone, RMMobile1, RMMobile2, RMMobile3, RMMobile4, Email, Website, Fax, GSTIN, PAN,
                   BankName, BankBranch, IFSC, AccountNo, PayQRCode, LogoBase64, SignatureBase64, BranchLedgerCode,
                   IsHeadOffice, IsDefaultBranch, PrintLogoOnly, IsActive
            FROM tbl_Branches ORDER BY BranchId;
        END IF;

        -- 14 issue types
        IF v_all = 1 OR v_op = 'GET_ISSUE_TYPES' THEN
            SELECT IssueTypeId, IssueTypeName FROM tbl_Issue_Types ORDER BY IssueTypeId;
        END IF;

        -- 15 issue purposes
        IF v_all = 1 OR v_op = 'GET_ISSUE_PURPOSES' THEN
            SELECT p.PurposeId, p.IssueTypeId, t.IssueTypeName, p.PurposeName, p.PurposeName AS IssueLabel,
                   p.TransactionNature, p.RuleCode, p.ReceiptLabel, p.FromCategory, p.ToCategory
            FROM tbl_Issue_Purposes p
            LEFT JOIN tbl_Issue_Types t ON t.IssueTypeId = p.IssueTypeId
            ORDER BY p.PurposeId;
        END IF;

        -- 16 bill purities
        IF v_all = 1 OR v_op = 'GET_BILL_PURITIES' THEN
            SELECT b.BPurityId, b.MetalId, m.MetalName, b.BPurity
            FROM tbl_Bill_Purities b
            LEFT JOIN tbl_Metals m ON m.MetalId = b.MetalId
            ORDER BY b.MetalId, b.BPurity DESC;
        END IF;

        -- 17 base processes
        IF v_all = 1 OR v_op = 'GET_PROCESS_LIST' THEN
            SELECT PID, Process, Categories, Purity, MinLPer, MaxLPer FROM tbl_Base_Process ORDER BY Process;
        END IF;

        -- 18 refine settings
        IF v_all = 1 OR v_op = 'GET_REFINE_SETTINGS' THEN
            SELECT r.SupplierId, l.AcName AS SupplierName, r.RefChg, r.GstRate
            FROM tbl_Refine_Settings r
            LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = r.SupplierId
            ORDER BY l.AcName;
        END IF;

        -- 19 invoice styles, 20 system settings, 21 account groups (single trip only)
        IF v_all = 1 THEN
            SELECT StyleId, CompanyId, DocumentType, TemplateCode, IsActive FROM tbl_Invoice_Styles ORDER BY StyleId;
            SELECT SettingKey, SettingValue, Description FROM tbl_System_Settings ORDER BY SettingKey;
            SELECT Gid, Gname, ParentId, Category, Nature, AffectProfit, AllowSubGroups, IsSystemGroup, Description,
                   SortOrder, IsActive
            FROM tbl_Acc_Groups ORDER BY SortOrder, Gid;
        END IF;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_generalQuries: unknown OpMode';
    END IF;
END$$
DELIMITER ;

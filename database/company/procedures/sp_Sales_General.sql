-- sp_Sales_General (company database): the lookups of the Sales entry screen and its rows, and the
-- recall of a saved sale or consignment issue for editing.
--   GET_SUPPLIERS                  the parties (supplier, karigar and internal ledgers)
--   GET_SERVICES                   active services (ServiceName, ServiceType)
--   GET_CATEGORY_META              CategoryName -> the category's flags and prefixes
--   RESOLVE_METAL_FOR_CATEGORY     CategoryName -> MetalName
--   GET_DEFAULT_ITEM_FOR_CATEGORY  CategoryName -> ItemName (the category's first item)
--   GET_DEFAULT_MAKE_FOR_CATEGORY  CategoryName -> MakeName (the category's first make)
--   GET_METALS_BY_CATEGORY         CategoryName -> MetalName rows (the category's metal, or every metal)
--   GET_PURITIES_BY_METAL          MetalName -> Karat rows
--   GET_ITEMS_BY_METAL             MetalName -> ItemName rows (items of the metal's categories)
--   GET_MAKES_BY_ITEM              MetalName, ItemName -> MakeName rows
--   RESOLVE_CODE_NAME              CodeType METAL / ITEM / MAKE with Code (and CategoryName), or
--                                  PURITY with PurityVal -> one value (name, or the Karat)
--   RESOLVE_RATE                   MetalName, PurityVal, Purity -> the purity's rate (one value)
--   GET_BARCODE_INFO               Barcode -> the tag, when it is in stock
--   GET_TRANSACTION_FOR_EDIT       InvoiceNo (bill number) or Id -> 3 result sets: header, lines,
--                                  services of the sale (TransType SALES, tbl_Sales) or issue
--                                  (TransType ISSUE, the issue tables, where sp_Issue saves it)
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Sales_General(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_category VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.CategoryName'), ''));
    DECLARE v_metal VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.MetalName'), ''));
    DECLARE v_item VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.ItemName'), ''));
    DECLARE v_barcode VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.Barcode'), ''));
    DECLARE v_codeType VARCHAR(20);
    DECLARE v_code BIGINT;
    DECLARE v_purityVal DECIMAL(10,3);
    DECLARE v_purity VARCHAR(20);
    DECLARE v_invoice VARCHAR(60);
    DECLARE v_findId BIGINT;
    DECLARE v_salesId BIGINT DEFAULT NULL;
    DECLARE v_issueId BIGINT DEFAULT NULL;
    DECLARE v_summaryView TINYINT DEFAULT 0;

    IF v_op = 'GET_SUPPLIERS' THEN
        SELECT l.AcCode, l.AcName, l.LedgerType, l.BranchId, l.Mobile, l.Email, l.GSTIN, l.Address1, l.Address2,
               l.Address3, l.Post, l.Pin, l.District, l.State, l.StateCode, l.TdsThreshold, l.TdsPercent
        FROM tbl_Acc_Ledgers l
        WHERE l.LedgerType IN ('SUPPLIER', 'KARIGAR', 'INTERNAL') AND l.IsActive = 1
        ORDER BY l.AcName;

    ELSEIF v_op = 'GET_SERVICES' THEN
        SELECT ServiceId, ServiceName, ServiceType, GstPer
        FROM tbl_Services WHERE IsActive = 1 ORDER BY ServiceName;

    ELSEIF v_op = 'GET_CATEGORY_META' THEN
        SELECT c.CategoryId, c.CategoryName, c.CategoryType, c.MetalId, m.MetalName, c.IsDiamond, c.AllowAddWeight,
               c.AllowBranchPrefix, c.BillPrefix, c.RetailBillPrefix, c.IssueVoucherPrefix
        FROM tbl_Categories c
        LEFT JOIN tbl_Metals m ON m.MetalId = c.MetalId
        WHERE c.CategoryName = v_category;

    ELSEIF v_op = 'RESOLVE_METAL_FOR_CATEGORY' THEN
        SELECT m.MetalName
        FROM tbl_Categories c JOIN tbl_Metals m ON m.MetalId = c.MetalId
        WHERE c.CategoryName = v_category;

    ELSEIF v_op = 'GET_DEFAULT_ITEM_FOR_CATEGORY' THEN
        SELECT i.ItemName
        FROM tbl_Categories c
        JOIN tbl_Item_Categories ic ON ic.CategoryId = c.CategoryId
        JOIN tbl_Items i ON i.ItemCode = ic.ItemCode
        WHERE c.CategoryName = v_category
        ORDER BY i.ItemCode LIMIT 1;

    ELSEIF v_op = 'GET_DEFAULT_MAKE_FOR_CATEGORY' THEN
        SELECT mk.MakeName
        FROM tbl_Categories c JOIN tbl_Makes mk ON mk.CategoryId = c.CategoryId
        WHERE c.CategoryName = v_category
        ORDER BY mk.MakeCode LIMIT 1;

    ELSEIF v_op = 'GET_METALS_BY_CATEGORY' THEN
        IF EXISTS (SELECT 1 FROM tbl_Categories c JOIN tbl_Metals m ON m.MetalId = c.MetalId
                   WHERE c.CategoryName = v_category) THEN
            SELECT m.MetalName
            FROM tbl_Categories c JOIN tbl_Metals m ON m.MetalId = c.MetalId
            WHERE c.CategoryName = v_category;
        ELSE
            SELECT MetalName FROM tbl_Metals ORDER BY MetalId;
        END IF;

    ELSEIF v_op = 'GET_PURITIES_BY_METAL' THEN
        SELECT p.Karat, p.PurityName, p.Fineness
        FROM tbl_Purities p JOIN tbl_Metals m ON m.MetalId = p.MetalId
        WHERE m.MetalName = v_metal
        ORDER BY p.Karat DESC, p.Fineness DESC;

    ELSEIF v_op = 'GET_ITEMS_BY_METAL' THEN
        SELECT DISTINCT i.ItemName
        FROM tbl_Items i
        JOIN tbl_Item_Categories ic ON ic.ItemCode = i.ItemCode
        JOIN tbl_Categories c ON c.CategoryId = ic.CategoryId
        JOIN tbl_Metals m ON m.MetalId = c.MetalId
        WHERE m.MetalName = v_metal
        ORDER BY i.ItemName;

    ELSEIF v_op = 'GET_MAKES_BY_ITEM' THEN
        -- The makes set up for the item (master items) in the metal's categories; failing those,
        -- every make of the categories the item belongs to.
        IF EXISTS (SELECT 1 FROM tbl_Master_Items mi
                   JOIN tbl_Items i ON i.ItemCode = mi.ItemCode
                   JOIN tbl_Categories c ON c.CategoryId = mi.CategoryId
                   JOIN tbl_Metals m ON m.MetalId = c.MetalId
                   WHERE i.ItemName = v_item AND m.MetalName = v_metal AND mi.Is_Active = 1) THEN
            SELECT DISTINCT mk.MakeName
            FROM tbl_Master_Items mi
            JOIN tbl_Items i ON i.ItemCode = mi.ItemCode
            JOIN tbl_Categories c ON c.CategoryId = mi.CategoryId
            JOIN tbl_Metals m ON m.MetalId = c.MetalId
            JOIN tbl_Makes mk ON mk.MakeCode = mi.MakeCode AND mk.CategoryId = mi.CategoryId
            WHERE i.ItemName = v_item AND m.MetalName = v_metal AND mi.Is_Active = 1
            ORDER BY mk.MakeName;
        ELSE
            SELECT DISTINCT mk.MakeName
            FROM tbl_Items i
            JOIN tbl_Item_Categories ic ON ic.ItemCode = i.ItemCode
            JOIN tbl_Categories c ON c.CategoryId = ic.CategoryId
            JOIN tbl_Metals m ON m.MetalId = c.MetalId
            JOIN tbl_Makes mk ON mk.CategoryId = c.CategoryId
            WHERE i.ItemName = v_item AND m.MetalName = v_metal
            ORDER BY mk.MakeName;
        END IF;

    ELSEIF v_op = 'RESOLVE_CODE_NAME' THEN
        SET v_codeType = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.CodeType'), '')));
        SET v_code = JSON_VALUE(p_data, '$.Code');
        IF v_codeType = 'METAL' THEN
            SELECT MetalName FROM tbl_Metals WHERE MetalId = v_code;
        ELSEIF v_codeType = 'ITEM' THEN
            -- The item of that code mapped to the category first, else the item of that code.
            SELECT i.ItemName
            FROM tbl_Items i
            LEFT JOIN tbl_Item_Categories ic ON ic.ItemCode = i.ItemCode
            LEFT JOIN tbl_Categories c ON c.CategoryId = ic.CategoryId AND c.CategoryName = v_category
            WHERE i.ItemCode = v_code
            ORDER BY (c.CategoryId IS NULL) LIMIT 1;
        ELSEIF v_codeType = 'MAKE' THEN
            SELECT mk.MakeName
            FROM tbl_Makes mk
            LEFT JOIN tbl_Categories c ON c.CategoryId = mk.CategoryId AND c.CategoryName = v_category
            WHERE mk.MakeCode = v_code
            ORDER BY (c.CategoryId IS NULL), mk.CategoryId LIMIT 1;
        ELSEIF v_codeType = 'PURITY' THEN
            -- The Karat of the masters equal to the typed purity (none: the screen keeps what was typed).
            SET v_purityVal = JSON_VALUE(p_data, '$.PurityVal');
            SELECT Karat FROM tbl_Purities WHERE Karat = v_purityVal LIMIT 1;
        ELSE
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Sales_General: unknown CodeType';
        END IF;

    ELSEIF v_op = 'RESOLVE_RATE' THEN
        -- The rate of the metal's purity matching the purity value as a Karat, a fineness or a name.
        SET v_purityVal = JSON_VALUE(p_data, '$.PurityVal');
        SET v_purity = TRIM(IFNULL(JSON_VALUE(p_data, '$.Purity'), ''));
        SELECT p.Rate
        FROM tbl_Purities p JOIN tbl_Metals m ON m.MetalId = p.MetalId
        WHERE m.MetalName = v_metal
          AND ((v_purityVal > 0 AND (p.Karat = v_purityVal OR p.Fineness = v_purityVal)) OR p.PurityName = v_purity)
        ORDER BY (p.Karat = v_purityVal) DESC, (p.Fineness = v_purityVal) DESC
        LIMIT 1;

    ELSEIF v_op = 'GET_BARCODE_INFO' THEN
        -- No client is recorded on a stock tag, so ClientCode / ClientName stay empty.
        -- Purity as text without trailing zeros ("22", "91.6"), as the rows list purities.
        SELECT b.Barcode, b.Huid, b.Metal, b.Item, b.Make, b.Grwt, b.Stwt, b.Dno, b.Dwt, b.Adwt, b.Ntwt, b.Tagwt,
               IF(LOCATE('.', b.Purity) > 0, TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM b.Purity)), b.Purity) AS Purity,
               b.P_Rate, b.P_Schg, b.P_Dchg, b.P_Mchg, b.S_Schg, b.S_Dchg, b.S_Mchg, b.Supplier,
               CAST(NULL AS CHAR(30)) AS ClientCode, CAST(NULL AS CHAR(200)) AS ClientName
        FROM tbl_Barcode_Stock b
        WHERE b.Barcode = v_barcode AND fn_Sales_BarcodeInStock(b.Barcode) = 1;

    ELSEIF v_op = 'GET_TRANSACTION_FOR_EDIT' THEN
        SET v_invoice = TRIM(IFNULL(JSON_VALUE(p_data, '$.InvoiceNo'), ''));
        SET v_findId = IFNULL(JSON_VALUE(p_data, '$.Id'), 0);
        -- The bill number first (sales, then issues), then the id.
        IF v_invoice <> '' THEN
            SELECT SalesId INTO v_salesId FROM tbl_Sales WHERE BillInvoiceNo = v_invoice LIMIT 1;
            IF v_salesId IS NULL THEN
                SELECT IssueId INTO v_issueId FROM tbl_Issue_Header WHERE BillInvoiceNo = v_invoice LIMIT 1;
            END IF;
        END IF;
        IF v_salesId IS NULL AND v_issueId IS NULL AND v_findId > 0 THEN
            SELECT SalesId INTO v_salesId FROM tbl_Sales WHERE SalesId = v_findId;
            IF v_salesId IS NULL THEN
                SELECT IssueId INTO v_issueId FROM tbl_Issue_Header WHERE IssueId = v_findId;
            END IF;
        END IF;

        IF v_issueId IS NOT NULL THEN
            SELECT (IsSummaryGrid = 1) OR NOT EXISTS (SELECT 1 FROM tbl_Issue_Details
                                                      WHERE IssueId = v_issueId AND Barcode NOT IN ('', '0'))
              INTO v_summaryView
            FROM tbl_Issue_Header WHERE IssueId = v_issueId;

            SELECT 'ISSUE' AS TransType, CAST(NULL AS SIGNED) AS SalesId, h.IssueId, h.BillInvoiceNo, h.BillDate,
                   h.BillCategory, h.PartyId AS SupplierId, l.AcName AS SupplierName, h.BillingAddress, h.BillingGSTIN,
                   h.ShippingName, h.ShippingAddress, h.ShippingGSTIN, h.Purpose, h.TransportMode AS ModeOfTransport,
                   h.TransporterName, h.TransporterGSTIN AS TransporterGstin, h.TransporterID AS TransporterId,
                   h.VehicleNumber, h.VehicleType, h.Distance, h.LRNo AS LrGrNo, h.LRDate AS LrDate, h.Remarks,
                   h.RoundOff, h.IsSummaryGrid, h.TaxableValue, h.TotCgst, h.TotSgst, h.TotIgst, h.TotalValue,
                   h.NetAmount, h.BranchId
            FROM tbl_Issue_Header h
            LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = h.PartyId
            WHERE h.IssueId = v_issueId;

            SELECT d.SlNo, d.Barcode, d.Huid, d.Metal, IF(v_summaryView = 1, d.Category, d.ItemName) AS Item,
                   d.ItemName, d.Category, d.Make, d.Unit, d.Grwt, d.Stwt, d.Dno, d.Dct, d.Adwt, d.Ntwt, d.Purity,
                   d.PurityPct AS Touch, d.PureWt AS Pure, d.Rate, d.Tagwt, d.PurCost, d.Schg, d.Dchg, d.Mchg,
                   d.OthChg, d.TotalValue AS RowAmount, d.TotalValue, d.CGSTPer, d.SGSTPer, d.IGSTPer, d.CGSTAmount,
                   d.SGSTAmount, d.IGSTAmount
            FROM tbl_Issue_Details d WHERE d.IssueId = v_issueId ORDER BY d.SlNo, d.IssueDetailId;

            SELECT ServiceName, ServiceBillNo, ServiceValue, CGSTAmount, SGSTAmount, IGSTAmount, CGSTPer, SGSTPer,
                   IGSTPer, TotalAmount, Rdof, NetAmount
            FROM tbl_Issue_Services WHERE IssueId = v_issueId ORDER BY SlNo, IssueServiceId;
        ELSE
            -- A sale, or empty result sets when nothing matches.
            SELECT (IsSummaryGrid = 1) OR NOT EXISTS (SELECT 1 FROM tbl_Sales_Items
                                                      WHERE SalesId = v_salesId AND Barcode NOT IN ('', '0'))
              INTO v_summaryView
            FROM tbl_Sales WHERE SalesId = v_salesId;

            SELECT 'SALES' AS TransType, h.SalesId, CAST(NULL AS SIGNED) AS IssueId, h.BillInvoiceNo, h.BillDate,
                   h.BillCategory, h.CustomerId, l.AcName AS CustomerName, h.BillingAddress, h.BillingGSTIN,
                   h.ShippingName, h.ShippingAddress, h.ShippingGSTIN, h.Purpose, h.TransportMode,
                   h.TransporterName, h.TransporterGSTIN, h.TransporterID, h.VehicleNumber, h.VehicleType,
                   h.Distance, h.LRNo, h.LRDate, h.Remarks, h.RoundOff, h.IsSummaryGrid, h.TaxableValue,
                   h.CGSTAmount AS TotCgst, h.SGSTAmount AS TotSgst, h.IGSTAmount AS TotIgst, h.TotalValue,
                   h.NetAmount, h.BranchId
            FROM tbl_Sales h
            LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = h.CustomerId
            WHERE h.SalesId = v_salesId;

            SELECT d.SlNo, d.Barcode, d.Huid, d.Metal, IF(v_summaryView = 1, d.Category, d.ItemName) AS Item,
                   d.ItemName, d.Category, d.Make, d.Unit, d.Grwt, d.Stwt, d.Dno, d.Dct, d.Adwt, d.Ntwt, d.Purity,
                   d.Touch, d.Pure, d.Rate, d.Tagwt, d.PurCost, d.Schg, d.Dchg, d.Mchg, d.OthChg, d.RowAmount,
                   d.RowAmount AS TotalValue, d.CGSTPer, d.SGSTPer, d.IGSTPer, d.CGSTAmount, d.SGSTAmount,
                   d.IGSTAmount
            FROM tbl_Sales_Items d WHERE d.SalesId = v_salesId ORDER BY d.SlNo, d.SalesItemId;

            SELECT ServiceName, ServiceBillNo, ServiceValue, CGSTAmount, SGSTAmount, IGSTAmount, CGSTPer, SGSTPer,
                   IGSTPer, TotalAmount, Rdof, NetAmount
            FROM tbl_Sales_Services WHERE TransType = 'SALES' AND TransId = v_salesId ORDER BY SlNo, ServiceRowId;
        END IF;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Sales_General: unknown OpMode';
    END IF;
END$$
DELIMITER ;

-- sp_Issue_General (company database): the lookups of the Issue screen (parties, categories and
-- their prefixes and defaults, row lists by metal / item, code and rate resolution, barcode
-- details, the issue / receipt rules), the recall of a saved voucher for edit and the service
-- lines the issue voucher print shows.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Issue_General(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_cat VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.CategoryName'), ''));
    DECLARE v_metal VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.MetalName'), ''));

    IF v_op = 'GET_SUPPLIERS' THEN
        SELECT l.AcCode, l.AcName, l.LedgerType, l.BranchId, l.Mobile, l.Phone, l.Email, l.GSTIN, l.PAN,
               l.Address1, l.Address2, l.Address3, l.Post, l.Pin, l.District, l.State, l.StateCode,
               l.TdsThreshold, l.TdsPercent
        FROM tbl_Acc_Ledgers l
        WHERE l.LedgerType IN ('SUPPLIER', 'KARIGAR', 'INTERNAL') AND l.IsActive = 1
        ORDER BY l.AcName;

    ELSEIF v_op = 'GET_CATEGORIES' THEN
        -- Categories that may be issued.
        SELECT c.CategoryId, c.CategoryName, c.CategoryType, c.MetalId, m.MetalName, c.IsActive
        FROM tbl_Categories c
        LEFT JOIN tbl_Metals m ON m.MetalId = c.MetalId
        WHERE c.IsActive = 1 AND c.AllowIssue = 1
        ORDER BY c.CategoryName;

    ELSEIF v_op = 'GET_SERVICES' THEN
        SELECT s.ServiceId, s.ServiceName, s.ServiceType, s.GstPer, h.HSNCode
        FROM tbl_Services s
        LEFT JOIN tbl_Hsn h ON h.HSNID = s.HSNID
        WHERE s.IsActive = 1
        ORDER BY s.ServiceName;

    ELSEIF v_op = 'GET_ISSREC_RULES' THEN
        -- One row per issue purpose. RuleType (the business type the screen groups purposes by)
        -- is the purpose's issue type, and FromCategory carries the same name: the screen lists
        -- under a type the purposes whose FromCategory equals that type's name.
        SELECT p.PurposeId, p.IssueTypeId, UPPER(t.IssueTypeName) AS RuleType, t.IssueTypeName,
               p.PurposeName, p.PurposeName AS IssueLabel, p.ReceiptLabel, p.RuleCode,
               p.TransactionNature, UPPER(t.IssueTypeName) AS FromCategory, p.ToCategory
        FROM tbl_Issue_Purposes p
        JOIN tbl_Issue_Types t ON t.IssueTypeId = p.IssueTypeId
        ORDER BY p.IssueTypeId, p.PurposeId;

    ELSEIF v_op = 'GET_CATEGORY_META' THEN
        SELECT c.CategoryId, c.CategoryName, c.CategoryType, c.MetalId, m.MetalName, c.IsDiamond,
               c.AllowAddWeight, c.AllowBranchPrefix, c.BillPrefix, c.RetailBillPrefix, c.IssueVoucherPrefix,
               c.ReceiptPrefix, c.RegisterName
        FROM tbl_Categories c
        LEFT JOIN tbl_Metals m ON m.MetalId = c.MetalId
        WHERE c.CategoryName = v_cat;

    ELSEIF v_op = 'RESOLVE_METAL_FOR_CATEGORY' THEN
        SELECT m.MetalName
        FROM tbl_Categories c
        JOIN tbl_Metals m ON m.MetalId = c.MetalId
        WHERE c.CategoryName = v_cat;

    ELSEIF v_op = 'GET_DEFAULT_ITEM_FOR_CATEGORY' THEN
        -- The first item mapped to the category.
        SELECT i.ItemName
        FROM tbl_Item_Categories ic
        JOIN tbl_Categories c ON c.CategoryId = ic.CategoryId
        JOIN tbl_Items i ON i.ItemCode = ic.ItemCode
        WHERE c.CategoryName = v_cat
        ORDER BY i.ItemCode
        LIMIT 1;

    ELSEIF v_op = 'GET_DEFAULT_MAKE_FOR_CATEGORY' THEN
        -- The first make of the category.
        SELECT mk.MakeName
        FROM tbl_Makes mk
        JOIN tbl_Categories c ON c.CategoryId = mk.CategoryId
        WHERE c.CategoryName = v_cat
        ORDER BY mk.MakeCode
        LIMIT 1;

    ELSEIF v_op = 'GET_METALS_BY_CATEGORY' THEN
        -- The category's metal; a category without one offers every metal.
        IF EXISTS (SELECT 1 FROM tbl_Categories c JOIN tbl_Metals m ON m.MetalId = c.MetalId
                   WHERE c.CategoryName = v_cat) THEN
            SELECT m.MetalId, m.MetalName
            FROM tbl_Categories c
            JOIN tbl_Metals m ON m.MetalId = c.MetalId
            WHERE c.CategoryName = v_cat;
        ELSE
            SELECT MetalId, MetalName FROM tbl_Metals ORDER BY MetalId;
        END IF;

    ELSEIF v_op = 'GET_PURITIES_BY_METAL' THEN
        SELECT p.PurityId, p.PurityName, p.Karat, p.Fineness
        FROM tbl_Purities p
        JOIN tbl_Metals m ON m.MetalId = p.MetalId
        WHERE m.MetalName = v_metal
        ORDER BY p.Fineness DESC, p.Karat DESC;

    ELSEIF v_op = 'GET_ITEMS_BY_METAL' THEN
        -- Items mapped to a category of the metal.
        SELECT DISTINCT i.ItemCode, i.ItemName
        FROM tbl_Items i
        JOIN tbl_Item_Categories ic ON ic.ItemCode = i.ItemCode
        JOIN tbl_Categories c ON c.CategoryId = ic.CategoryId
        JOIN tbl_Metals m ON m.MetalId = c.MetalId
        WHERE m.MetalName = v_metal
        ORDER BY i.ItemName;

    ELSEIF v_op = 'GET_MAKES_BY_ITEM' THEN
        -- Makes of the categories of the metal that carry the item.
        SELECT DISTINCT mk.MakeName
        FROM tbl_Makes mk
        JOIN tbl_Categories c ON c.CategoryId = mk.CategoryId
        JOIN tbl_Metals m ON m.MetalId = c.MetalId
        JOIN tbl_Item_Categories ic ON ic.CategoryId = c.CategoryId
        JOIN tbl_Items i ON i.ItemCode = ic.ItemCode
        WHERE m.MetalName = v_metal AND i.ItemName = TRIM(IFNULL(JSON_VALUE(p_data, '$.ItemName'), ''))
        ORDER BY mk.MakeName;

    ELSEIF v_op = 'RESOLVE_CODE_NAME' THEN
        -- A code typed in a row cell: the name of metal / item / make number Code (item and make
        -- within the bill category when it has one); for a purity, the karat itself when it is a
        -- karat of the masters, else the karat of purity number Code.
        BEGIN
            DECLARE v_type VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.CodeType'), '')));
            DECLARE v_code VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.Code'), ''));
            DECLARE v_catid INT DEFAULT (SELECT CategoryId FROM tbl_Categories WHERE CategoryName = v_cat);

            IF v_type = 'METAL' THEN
                SELECT MetalName FROM tbl_Metals WHERE MetalId = v_code;
            ELSEIF v_type = 'ITEM' THEN
                SELECT i.ItemName
                FROM tbl_Items i
                WHERE i.ItemCode = v_code
                  AND (v_catid IS NULL OR EXISTS (SELECT 1 FROM tbl_Item_Categories ic
                                                  WHERE ic.ItemCode = i.ItemCode AND ic.CategoryId = v_catid));
            ELSEIF v_type = 'MAKE' THEN
                SELECT mk.MakeName
                FROM tbl_Makes mk
                WHERE mk.MakeCode = v_code AND (v_catid IS NULL OR mk.CategoryId = v_catid)
                ORDER BY mk.CategoryId
                LIMIT 1;
            ELSEIF v_type = 'PURITY' THEN
                BEGIN
                    DECLARE v_val DECIMAL(10,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.PurityVal'), 0);
                    IF EXISTS (SELECT 1 FROM tbl_Purities WHERE Karat = v_val) THEN
                        SELECT v_val AS Karat;
                    ELSE
                        SELECT Karat FROM tbl_Purities WHERE PurityId = v_val;
                    END IF;
                END;
            ELSE
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Issue_General: unknown CodeType for RESOLVE_CODE_NAME';
            END IF;
        END;

    ELSEIF v_op = 'RESOLVE_RATE' THEN
        -- The master rate of the metal's purity, matched by karat, fineness or name.
        BEGIN
            DECLARE v_val DECIMAL(10,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.PurityVal'), 0);
            DECLARE v_pur VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.Purity'), ''));
            SELECT p.Rate
            FROM tbl_Purities p
            JOIN tbl_Metals m ON m.MetalId = p.MetalId
            WHERE m.MetalName = v_metal
              AND ((v_val > 0 AND (p.Karat = v_val OR p.Fineness = v_val)) OR p.PurityName = v_pur)
            ORDER BY (v_val > 0 AND p.Karat = v_val) DESC, p.PurityId
            LIMIT 1;
        END;

    ELSEIF v_op = 'GET_BARCODE_INFO' THEN
        SELECT b.Barcode, b.Huid, b.Metal, b.Item, b.Make, b.Grwt, b.Stwt, b.Dno, b.Dwt, b.Adwt, b.Ntwt,
               b.Tagwt, CAST(b.Purity AS DOUBLE) AS Purity, b.P_Rate, b.P_Schg, b.P_Dchg, b.P_Mchg, b.Status, b.Category
        FROM tbl_Barcode_Stock b
        WHERE b.Barcode = TRIM(IFNULL(JSON_VALUE(p_data, '$.Barcode'), ''));

    ELSEIF v_op = 'GET_TRANSACTION_FOR_EDIT' THEN
        -- Found by its number, or by its id when the number is not one. Table 0 the header (the
        -- transport columns under both the sales and the issue names), 1 the lines ("Item" is the
        -- line's category), 2 the service lines. A sale (the Issue screen's sales are saved in
        -- tbl_Sales) is recalled as the Sales screen recalls it (sp_Sales_General).
        recall: BEGIN
            DECLARE v_id BIGINT DEFAULT NULL;
            DECLARE v_salesId BIGINT DEFAULT NULL;
            SELECT IssueId INTO v_id FROM tbl_Issue_Header
            WHERE BillInvoiceNo = TRIM(IFNULL(JSON_VALUE(p_data, '$.InvoiceNo'), ''));
            IF v_id IS NULL THEN
                SELECT SalesId INTO v_salesId FROM tbl_Sales
                WHERE BillInvoiceNo = TRIM(IFNULL(JSON_VALUE(p_data, '$.InvoiceNo'), ''));
            END IF;
            IF v_id IS NULL AND v_salesId IS NULL THEN
                SELECT IssueId INTO v_id FROM tbl_Issue_Header
                WHERE IssueId = IFNULL(JSON_VALUE(p_data, '$.Id'), 0);
            END IF;
            IF v_id IS NULL AND v_salesId IS NULL THEN
                SELECT SalesId INTO v_salesId FROM tbl_Sales
                WHERE SalesId = IFNULL(JSON_VALUE(p_data, '$.Id'), 0);
            END IF;
            IF v_salesId IS NOT NULL THEN
                CALL sp_Sales_General(JSON_OBJECT('OpMode', 'GET_TRANSACTION_FOR_EDIT', 'Id', v_salesId));
                LEAVE recall;
            END IF;

            SELECT h.TransType, h.IssueId AS SalesId, h.IssueId, h.BillInvoiceNo, h.BillDate, h.BillCategory,
                   h.PartyId AS CustomerId, h.PartyId AS SupplierId, l.AcName AS PartyName, h.BranchId,
                   h.Purpose, h.IsSummaryGrid, h.BillingAddress, h.BillingGSTIN,
                   h.ShippingName, h.ShippingAddress, h.ShippingGSTIN,
                   h.TransportMode, h.TransportMode AS ModeOfTransport, h.TransporterName, h.TransporterGSTIN,
                   h.TransporterID, h.VehicleNumber, h.VehicleType, h.Distance, h.LRNo, h.LRNo AS LrGrNo, h.LRDate,
                   h.TotGrwt, h.TotStwt, h.TotDct, h.TotAdwt, h.TotNtwt,
                   h.TaxableValue, h.TotCgst, h.TotSgst, h.TotIgst, h.RoundOff, h.TotalValue, h.NetAmount, h.Remarks
            FROM tbl_Issue_Header h
            LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = h.PartyId
            WHERE h.IssueId = v_id;

            SELECT d.SlNo, d.Barcode, d.Huid, d.Metal, d.Category AS Item, d.ItemName, d.Make, d.Unit,
                   d.Grwt, d.Stwt, d.Dno, d.Dct, d.Adwt, d.Ntwt, d.Purity, d.Rate, d.Tagwt, d.PurCost,
                   d.TotalValue, d.TotalValue AS RowAmount, d.Schg, d.Dchg, d.Mchg, d.OthChg
            FROM tbl_Issue_Details d
            WHERE d.IssueId = v_id
            ORDER BY d.SlNo, d.IssueDetailId;

            SELECT s.ServiceName, s.ServiceBillNo, s.ServiceValue, s.CGSTPer, s.SGSTPer, s.IGSTPer,
                   s.CGSTAmount, s.SGSTAmount, s.IGSTAmount, s.TotalAmount, s.Rdof, s.NetAmount
            FROM tbl_Issue_Services s
            WHERE s.IssueId = v_id
            ORDER BY s.SlNo, s.IssueServiceId;
        END;

    ELSEIF v_op = 'GET_ISSUE_SERVICES' THEN
        SELECT s.ServiceName, h.HSNCode, s.ServiceBillNo, s.ServiceValue, s.CGSTAmount, s.SGSTAmount,
               s.IGSTAmount, s.TotalAmount, s.Rdof, s.NetAmount
        FROM tbl_Issue_Services s
        LEFT JOIN tbl_Services sv ON sv.ServiceName = s.ServiceName
        LEFT JOIN tbl_Hsn h ON h.HSNID = sv.HSNID
        WHERE s.IssueId = IFNULL(JSON_VALUE(p_data, '$.IssueId'), 0)
        ORDER BY s.SlNo, s.IssueServiceId;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Issue_General: unknown OpMode';
    END IF;
END$$
DELIMITER ;

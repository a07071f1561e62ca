-- sp_Receipt_General (company database): the lookups of the Receipt screen (parties, masters,
-- category prefix), the issue vouchers still waiting for a receipt and their details, and the
-- recall of a saved receipt for edit.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Receipt_General(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));

    IF v_op = 'GET_SUPPLIERS' THEN
        SELECT l.AcCode, l.AcName, l.LedgerType, l.BranchId, l.Mobile, l.Phone, l.Email, l.GSTIN, l.PAN,
               l.Address1, l.Address2, l.Address3, l.Post, l.Pin, l.District, l.State, l.StateCode
        FROM tbl_Acc_Ledgers l
        WHERE l.LedgerType IN ('SUPPLIER', 'KARIGAR', 'INTERNAL') AND l.IsActive = 1
        ORDER BY l.AcName;

    ELSEIF v_op = 'GET_MASTER_DATA' THEN
        -- 0 metals, 1 items, 2 makes, 3 services.
        SELECT MetalId, MetalName FROM tbl_Metals ORDER BY MetalId;
        SELECT ItemCode, ItemName FROM tbl_Items ORDER BY ItemName;
        SELECT DISTINCT MakeName FROM tbl_Makes ORDER BY MakeName;
        SELECT s.ServiceId, s.ServiceName, s.ServiceType, s.GstPer, h.HSNCode
        FROM tbl_Services s
        LEFT JOIN tbl_Hsn h ON h.HSNID = s.HSNID
        WHERE s.IsActive = 1
        ORDER BY s.ServiceName;

    ELSEIF v_op = 'GET_CATEGORY_PREFIX' THEN
        SELECT c.CategoryName, c.AllowBranchPrefix, c.RetailBillPrefix, c.IssueVoucherPrefix, c.ReceiptPrefix
        FROM tbl_Categories c
        WHERE c.CategoryName = TRIM(IFNULL(JSON_VALUE(p_data, '$.Category'), ''));

    ELSEIF v_op = 'GET_PENDING_ISSUE_VOUCHERS' THEN
        -- Issue vouchers (not sales, not bundles) whose purpose expects goods back and that no
        -- receipt has cleared yet; the receipt being edited (ReceiptID) still sees its own.
        BEGIN
            DECLARE v_party VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.PartyID'), ''));
            DECLARE v_cat VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.Category'), ''));
            DECLARE v_rid BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ReceiptID'), 0);

            SELECT h.IssueId AS IssueID, h.BillInvoiceNo AS DocumentNo, h.BillDate AS TrDate,
                   h.BillCategory AS Category, h.PartyId AS PartyID, IFNULL(l.AcName, h.PartyId) AS PartyName,
                   h.TotGrwt, h.TotNtwt, h.TotDct, h.Purpose
            FROM tbl_Issue_Header h
            LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = h.PartyId
            LEFT JOIN tbl_Issue_Purposes p ON p.PurposeName = h.Purpose
            LEFT JOIN tbl_Workflow_Rules w ON w.RuleCode = p.RuleCode
            WHERE h.TransType = 'ISSUE'
              AND h.Purpose <> 'CREATE BUNDLE'
              AND IFNULL(w.IsReceiptApplicable, 1) = 1
              AND (v_party = '' OR h.PartyId = v_party)
              AND (v_cat = '' OR h.BillCategory = v_cat)
              AND NOT EXISTS (SELECT 1 FROM tbl_Receipt_Header r
                              WHERE r.IssueID = h.IssueId AND r.ReceiptID <> v_rid)
            ORDER BY h.BillDate, h.IssueId;
        END;

    ELSEIF v_op = 'GET_ISSUE_VOUCHER_DETAILS' THEN
        -- 0 the voucher's header, 1 its lines ("Item" is the line's category).
        BEGIN
            DECLARE v_id BIGINT DEFAULT NULL;
            SELECT IssueId INTO v_id FROM tbl_Issue_Header
            WHERE BillInvoiceNo = TRIM(IFNULL(JSON_VALUE(p_data, '$.DocNo'), ''));

            SELECT h.IssueId AS IssueID, h.BillInvoiceNo AS DocumentNo, h.BillDate AS TrDate, h.Purpose,
                   h.BillCategory AS Category, h.BillCategory, h.PartyId AS PartyID, IFNULL(l.AcName, h.PartyId) AS PartyName,
                   h.BillingAddress, h.BillingGSTIN, h.TransportMode, h.TransporterName, h.TransporterGSTIN,
                   h.VehicleNumber, h.LRNo, h.TotGrwt, h.TotNtwt, h.TotDct
            FROM tbl_Issue_Header h
            LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = h.PartyId
            WHERE h.IssueId = v_id;

            SELECT d.SlNo, d.Category AS Item, d.ItemName, d.Metal, d.Make, d.Purity, d.Unit, d.Grwt, d.Stwt,
                   d.Dno, d.Dct, d.Adwt, d.Ntwt, d.Rate, d.Schg, d.Dchg, d.Mchg, d.OthChg, d.TotalValue
            FROM tbl_Issue_Details d
            WHERE d.IssueId = v_id
            ORDER BY d.SlNo, d.IssueDetailId;
        END;

    ELSEIF v_op = 'GET_RECEIPT_FOR_EDIT' THEN
        -- By ReceiptID, or by DocumentNo when no id is sent. 0 the header, 1 the summary rows
        -- ("Item" is the row's category), 2 the service lines.
        BEGIN
            DECLARE v_id BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ReceiptID'), 0);
            IF v_id <= 0 THEN
                SELECT ReceiptID INTO v_id FROM tbl_Receipt_Header
                WHERE DocumentNo = TRIM(IFNULL(JSON_VALUE(p_data, '$.DocumentNo'), ''));
            END IF;

            SELECT r.ReceiptID, r.DocumentNo, r.ReceiptDate, r.BranchId, r.Category, r.PartyID, r.PartyName,
                   r.BillingAddress, r.BillingGSTIN, r.IssueVoucherNo, r.IssueID, r.ReceiptType, r.Purpose,
                   r.TransportMode, r.TransporterName, r.TransporterGSTIN, r.TransporterID, r.VehicleNumber,
                   r.VehicleType, r.LRNo, r.IssuedGrossWt, r.IssuedNetWt, r.TotalGrossWt, r.TotalStWt, r.TotalDct,
                   r.TotalAdWt, r.TotalNetWt, r.LossWt, r.TaxableValue, r.CGSTAmount, r.SGSTAmount, r.IGSTAmount,
                   r.RoundOff, r.NetAmount, r.Remarks
            FROM tbl_Receipt_Header r
            WHERE r.ReceiptID = v_id;

            SELECT d.SlNo, d.Barcode, d.Huid, d.Metal, d.Category, d.Category AS Item, d.Make, d.HSN, d.Unit,
                   d.Grwt, d.Stwt, d.Dct, d.Dno, d.Adwt, d.Ntwt, d.Purity, d.Touch, d.Pure, d.Rate, d.TotalValue,
                   d.Schg, d.Dchg, d.Achg, d.Mchg, d.OthChg, d.Tagwt
            FROM tbl_Receipt_Details d
            WHERE d.ReceiptID = v_id
            ORDER BY d.SlNo, d.ReceiptDetailId;

            SELECT s.ServiceName, s.HSN, s.ServiceBillNo, s.ServiceValue, s.CGSTPer, s.CGSTAmount, s.SGSTPer,
                   s.SGSTAmount, s.IGSTPer, s.IGSTAmount, s.TotalAmount, s.Rdof, s.NetAmount
            FROM tbl_Receipt_Services s
            WHERE s.ReceiptID = v_id
            ORDER BY s.SlNo, s.ReceiptServiceId;
        END;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Receipt_General: unknown OpMode';
    END IF;
END$$
DELIMITER ;

-- sp_Purchase_Post (company database): posts a purchase bill (tbl_Purchase_Master.PurchaseId) to stock
-- and to the accounts, or takes the posting back. Called by sp_Purchase, sp_Purchase_import and the
-- deletes of sp_PurchaseReports inside their transactions (it starts none of its own).
-- It always removes the bill's earlier posting first (its tbl_Stock_Movements rows, DocType PURCHASE
-- or OLD_PURCHASE, and its PURCHASE voucher); p_Post 1 then posts the bill as it now stands:
--   stock     each line comes into the register of the bill's category (tbl_Categories.RegisterName,
--             else "<CATEGORY> REGISTER"; RegisterId the tbl_Register_Master row of that name), from
--             the supplier (or, for old gold, the customer written on the bill);
--   accounts  a supplier's bill is a PURCHASE voucher (SourceType PURCHASE, SourceId the PurchaseId,
--             the voucher supplier dues read): the supplier (SupplierId) credited with NetAmount, the
--             category's purchase ledger (PurInterAcCode when the bill carries IGST, else
--             PurIntraAcCode) debited with the rest of NetAmount after tax (taxable value less TDS,
--             with the round-off) and its CGST / SGST / IGST purchase ledgers with the tax amounts;
--             in the first PURCHASE daybook. Old gold bought from a customer has no party ledger and
--             posts no voucher.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Purchase_Post(IN p_PurchaseId BIGINT, IN p_Post TINYINT)
BEGIN
    DECLARE v_type VARCHAR(20);
    DECLARE v_no VARCHAR(60);
    DECLARE v_date DATE;
    DECLARE v_branch INT;
    DECLARE v_party VARCHAR(30);
    DECLARE v_partyName VARCHAR(200);
    DECLARE v_net, v_cgst, v_sgst, v_igst DECIMAL(16,2);
    DECLARE v_purAc, v_cgstAc, v_sgstAc, v_igstAc VARCHAR(30);
    DECLARE v_daybook INT;
    DECLARE v_vid BIGINT;

    DELETE FROM tbl_Stock_Movements WHERE DocType IN ('PURCHASE', 'OLD_PURCHASE') AND DocId = p_PurchaseId;
    DELETE FROM tbl_Acc_Vouchers WHERE SourceType = 'PURCHASE' AND SourceId = p_PurchaseId;

    IF p_Post = 1 THEN
        SELECT p.DocType, p.BillInvoiceNo, p.BillDate, p.BranchId, p.SupplierId,
               IF(p.DocType = 'OLD_PURCHASE', p.CustomerName, IFNULL(l.AcName, p.SupplierId)),
               p.NetAmount, p.TotCgst, p.TotSgst, p.TotIgst,
               IFNULL(IF(p.TotIgst <> 0, c.PurInterAcCode, c.PurIntraAcCode), ''),
               IFNULL(c.PurCgstAcCode, ''), IFNULL(c.PurSgstAcCode, ''), IFNULL(c.PurIgstAcCode, '')
          INTO v_type, v_no, v_date, v_branch, v_party, v_partyName, v_net, v_cgst, v_sgst, v_igst,
               v_purAc, v_cgstAc, v_sgstAc, v_igstAc
        FROM tbl_Purchase_Master p
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = p.SupplierId AND p.SupplierId <> ''
        LEFT JOIN tbl_Categories c ON c.CategoryName = p.BillCategory
        WHERE p.PurchaseId = p_PurchaseId;

        IF v_no IS NOT NULL THEN
            INSERT INTO tbl_Stock_Movements (BranchId, TrDate, DocType, DocId, DocNo, RegisterId, RegisterName,
                Category, Metal, Purity, PartyCode, PartyName, InPcs, InGrwt, InStwt, InDct, InAdwt, InNtwt)
            SELECT v_branch, v_date, v_type, p_PurchaseId, v_no, rm.RegisterID, x.RegisterName, x.BillCategory,
                   x.MetalName, x.Purity, v_party, v_partyName, x.Unit, x.Grwt, x.Stwt, x.Dwt, x.Adwt, x.Ntwt
            FROM (SELECT d.SlNo, d.Unit, d.Grwt, d.Stwt, d.Dwt, d.Adwt, d.Ntwt, d.Purity, p.BillCategory,
                         IFNULL(m.MetalName, '') AS MetalName,
                         COALESCE(NULLIF(TRIM(c.RegisterName), ''), CONCAT(p.BillCategory, ' REGISTER')) AS RegisterName
                  FROM tbl_Purchase_Details d
                  JOIN tbl_Purchase_Master p ON p.PurchaseId = d.PurchaseId
                  LEFT JOIN tbl_Categories c ON c.CategoryName = p.BillCategory
                  LEFT JOIN tbl_Metals m ON m.MetalId = c.MetalId
                  WHERE d.PurchaseId = p_PurchaseId) x
            LEFT JOIN tbl_Register_Master rm ON rm.RegisterName = x.RegisterName
            ORDER BY x.SlNo;

            IF v_type = 'PURCHASE' AND v_party <> '' THEN
                SET v_daybook = IFNULL((SELECT MIN(DaybookId) FROM tbl_Acc_Daybooks WHERE DaybookType = 'PURCHASE'), 0);
                INSERT INTO tbl_Acc_Vouchers (BranchId, DaybookId, VoucherNo, VoucherType, VoucherDate, RefNo, RefDate,
                    Narration, Amount, SourceType, SourceId)
                VALUES (v_branch, v_daybook, v_no, 'PURCHASE', v_date, v_no, v_date, CONCAT('PURCHASE BILL ', v_no), v_net,
                        'PURCHASE', p_PurchaseId);
                SET v_vid = LAST_INSERT_ID();

                INSERT INTO tbl_Acc_Voucher_Lines (VoucherId, `LineNo`, AcCode, DrAmount, CrAmount, Narration)
                SELECT v_vid, ROW_NUMBER() OVER (ORDER BY x.Ord), x.AcCode, x.DrAmount, x.CrAmount, x.Narration
                FROM (
                    SELECT 1 AS Ord, v_purAc AS AcCode, v_net - v_cgst - v_sgst - v_igst AS DrAmount, 0 AS CrAmount,
                           'PURCHASE' AS Narration
                    UNION ALL SELECT 2, v_cgstAc, v_cgst, 0, 'CGST' FROM DUAL WHERE v_cgst <> 0
                    UNION ALL SELECT 3, v_sgstAc, v_sgst, 0, 'SGST' FROM DUAL WHERE v_sgst <> 0
                    UNION ALL SELECT 4, v_igstAc, v_igst, 0, 'IGST' FROM DUAL WHERE v_igst <> 0
                    UNION ALL SELECT 5, v_party, 0, v_net, 'BILL AMOUNT'
                ) x;
            END IF;
        END IF;
    END IF;
END$$
DELIMITER ;

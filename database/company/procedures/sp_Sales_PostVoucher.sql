-- sp_Sales_PostVoucher (company database): posts a sales invoice (tbl_Sales.SalesId) to the
-- accounts as a SALES voucher (tbl_Acc_Vouchers / tbl_Acc_Voucher_Lines of the accounts module,
-- SourceType SALES, SourceId the SalesId: the voucher customer dues and receipts read), or takes
-- the posting back. Called by sp_Sales and sp_PurchaseReports_Sales inside their transactions.
-- It always removes the invoice's earlier voucher first; p_Post 1 then posts the invoice as it now
-- stands: the party (CustomerId) debited with NetAmount, the category's sales ledger
-- (SaleInterAcCode when the invoice carries IGST, else SaleIntraAcCode) credited with the rest of
-- NetAmount after tax (taxable value and round-off), and the category's CGST / SGST / IGST sales
-- ledgers credited with the tax amounts. The voucher goes to the first SALES daybook.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Sales_PostVoucher(IN p_SalesId BIGINT, IN p_Post TINYINT)
BEGIN
    DECLARE v_no VARCHAR(60);
    DECLARE v_date DATE;
    DECLARE v_branch INT;
    DECLARE v_party VARCHAR(30);
    DECLARE v_net, v_cgst, v_sgst, v_igst DECIMAL(16,2);
    DECLARE v_salesAc, v_cgstAc, v_sgstAc, v_igstAc VARCHAR(30);
    DECLARE v_daybook INT;
    DECLARE v_vid BIGINT;

    DELETE FROM tbl_Acc_Vouchers WHERE SourceType = 'SALES' AND SourceId = p_SalesId;

    IF p_Post = 1 THEN
        SELECT s.BillInvoiceNo, s.BillDate, s.BranchId, s.CustomerId, s.NetAmount, s.CGSTAmount, s.SGSTAmount,
               s.IGSTAmount,
               IFNULL(IF(s.IGSTAmount <> 0, c.SaleInterAcCode, c.SaleIntraAcCode), ''),
               IFNULL(c.SaleCgstAcCode, ''), IFNULL(c.SaleSgstAcCode, ''), IFNULL(c.SaleIgstAcCode, '')
          INTO v_no, v_date, v_branch, v_party, v_net, v_cgst, v_sgst, v_igst, v_salesAc, v_cgstAc, v_sgstAc, v_igstAc
        FROM tbl_Sales s
        LEFT JOIN tbl_Categories c ON c.CategoryName = s.BillCategory
        WHERE s.SalesId = p_SalesId;

        IF v_no IS NOT NULL THEN
            SET v_daybook = IFNULL((SELECT MIN(DaybookId) FROM tbl_Acc_Daybooks WHERE DaybookType = 'SALES'), 0);
            INSERT INTO tbl_Acc_Vouchers (BranchId, DaybookId, VoucherNo, VoucherType, VoucherDate, RefNo, RefDate,
                Narration, Amount, SourceType, SourceId)
            VALUES (v_branch, v_daybook, v_no, 'SALES', v_date, v_no, v_date, CONCAT('SALES INVOICE ', v_no), v_net,
                    'SALES', p_SalesId);
            SET v_vid = LAST_INSERT_ID();

            INSERT INTO tbl_Acc_Voucher_Lines (VoucherId, `LineNo`, AcCode, DrAmount, CrAmount, Narration)
            SELECT v_vid, ROW_NUMBER() OVER (ORDER BY x.Ord), x.AcCode, x.DrAmount, x.CrAmount, x.Narration
            FROM (
                SELECT 1 AS Ord, v_party AS AcCode, v_net AS DrAmount, 0 AS CrAmount, 'INVOICE AMOUNT' AS Narration
                UNION ALL SELECT 2, v_salesAc, 0, v_net - v_cgst - v_sgst - v_igst, 'SALES'
                UNION ALL SELECT 3, v_cgstAc, 0, v_cgst, 'CGST' FROM DUAL WHERE v_cgst <> 0
                UNION ALL SELECT 4, v_sgstAc, 0, v_sgst, 'SGST' FROM DUAL WHERE v_sgst <> 0
                UNION ALL SELECT 5, v_igstAc, 0, v_igst, 'IGST' FROM DUAL WHERE v_igst <> 0
            ) x;
        END IF;
    END IF;
END$$
DELIMITER ;

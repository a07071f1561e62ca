-- sp_CDNotes (company database): credit / debit notes against an original invoice.
--   SEARCH_INVOICES     NoteCategory SALES_* searches the sales invoices (sales.sql's tbl_Sales,
--                       InvoiceType Sales: those of the Sales and of the Issue screen); PURCHASE_*
--                       the supplier purchase bills (purchase.sql's tbl_Purchase_Master,
--                       InvoiceType Purchase). AdjustedAmount is what notes of the same category
--                       already took from the invoice.
--   LOAD_INVOICE_ITEMS  InvoiceId, InvoiceType -> the invoice's lines
--   GENERATE_NOTE_NO    NoteCategory, NoteDate -> the next note number (a preview)
--   SAVE_NOTE           saves the note and Items[]; a goods-return sales credit note brings the
--                       goods back into their registers, a goods-return purchase debit note
--                       sends them out (tbl_Stock_Movements, DocType NOTE). A note with a party
--                       posts its voucher (tbl_Acc_Vouchers / tbl_Acc_Voucher_Lines, VoucherType
--                       CREDIT NOTE / DEBIT NOTE, SourceType NOTE, SourceId the NoteId) the way
--                       sp_Sales_PostVoucher / sp_Purchase_Post post the original invoice, in the
--                       first SALES / PURCHASE daybook: the party with TotalAmount (debited by a
--                       debit note, credited by a credit note), the invoice category's sales /
--                       purchase ledger (Inter when the note carries IGST, else Intra) with the
--                       rest after tax and its CGST / SGST / IGST ledgers of that side with the
--                       note's tax, all on the other side. Answers NoteNo and VoucherId (NULL when
--                       the note names no party).
-- Note numbers come from sp_GetNextSequenceNumber: document type = NoteCategory, prefix CN (sales
-- credit), DN (sales debit), PDN (purchase debit), PCN (purchase credit), the financial year.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_CDNotes(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_cat VARCHAR(30) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.NoteCategory'), '')));
    DECLARE v_prefix VARCHAR(10);
    DECLARE v_date DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.NoteDate'), ''), CURDATE()), 10));
    DECLARE v_fy VARCHAR(10);

    SET v_prefix = CASE v_cat WHEN 'SALES_CREDIT' THEN 'CN' WHEN 'SALES_DEBIT' THEN 'DN'
                              WHEN 'PURCHASE_DEBIT' THEN 'PDN' WHEN 'PURCHASE_CREDIT' THEN 'PCN' ELSE 'NOTE' END;
    SET v_fy = CONCAT(LPAD(MOD(YEAR(v_date) - IF(MONTH(v_date) < 4, 1, 0), 100), 2, '0'), '-',
                      LPAD(MOD(YEAR(v_date) + IF(MONTH(v_date) < 4, 0, 1), 100), 2, '0'));

    IF v_op = 'SEARCH_INVOICES' THEN
        BEGIN
            DECLARE v_from DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.FromDate'), ''), '1900-01-01'), 10));
            DECLARE v_to DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.ToDate'), ''), '2999-12-31'), 10));
            DECLARE v_text VARCHAR(200) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.SearchText'), ''));

            SELECT i.InvoiceId, i.InvoiceNo, i.InvoiceDate, i.PartyName, i.PartyAcCode, i.InvoiceType, i.TotalAmount,
                   IFNULL(n.Adjusted, 0) AS AdjustedAmount, i.TotalAmount - IFNULL(n.Adjusted, 0) AS BalanceAvailable
            FROM (
                SELECT s.SalesId AS InvoiceId, s.BillInvoiceNo AS InvoiceNo, s.BillDate AS InvoiceDate,
                       IFNULL(l.AcName, s.CustomerId) AS PartyName, s.CustomerId AS PartyAcCode, 'Sales' AS InvoiceType,
                       s.NetAmount AS TotalAmount
                FROM tbl_Sales s
                LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = s.CustomerId
                WHERE v_cat LIKE 'SALES%' AND s.BillDate BETWEEN v_from AND v_to
                UNION ALL
                SELECT m.PurchaseId, m.BillInvoiceNo, m.BillDate, IFNULL(l.AcName, m.SupplierId), m.SupplierId, 'Purchase',
                       m.NetAmount
                FROM tbl_Purchase_Master m
                LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = m.SupplierId
                WHERE v_cat LIKE 'PURCHASE%' AND m.DocType = 'PURCHASE' AND m.BillDate BETWEEN v_from AND v_to
            ) i
            LEFT JOIN (SELECT InvoiceType, OriginalInvoiceNo, SUM(TotalAmount) AS Adjusted
                       FROM tbl_CD_Notes WHERE NoteCategory = v_cat
                       GROUP BY InvoiceType, OriginalInvoiceNo) n
                   ON n.InvoiceType = i.InvoiceType AND n.OriginalInvoiceNo = i.InvoiceNo
            WHERE v_text = '' OR i.InvoiceNo LIKE CONCAT('%', v_text, '%') OR i.PartyName LIKE CONCAT('%', v_text, '%')
            ORDER BY i.InvoiceDate DESC, i.InvoiceNo DESC;
        END;

    ELSEIF v_op = 'LOAD_INVOICE_ITEMS' THEN
        -- A line without its own tax takes its category's GST rate, split as the invoice is
        -- (IGST when the invoice carries IGST).
        BEGIN
            DECLARE v_id BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.InvoiceId'), 0);
            DECLARE v_type VARCHAR(20) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.InvoiceType'), ''));

            SELECT x.ItemDescription, x.Category, x.Purity, x.Unit, x.Grwt, x.Stwt, x.Dwt, x.Adwt, x.Ntwt, x.Rate,
                   x.Mchg, x.Schg, x.Dchg, x.TaxableValue, x.GstRate,
                   IF(x.LineTax > 0, x.CGSTAmount, IF(x.Inter = 1, 0, ROUND(x.TaxableValue * x.GstRate / 200, 2))) AS CGSTAmount,
                   IF(x.LineTax > 0, x.SGSTAmount, IF(x.Inter = 1, 0, ROUND(x.TaxableValue * x.GstRate / 200, 2))) AS SGSTAmount,
                   IF(x.LineTax > 0, x.IGSTAmount, IF(x.Inter = 1, ROUND(x.TaxableValue * x.GstRate / 100, 2), 0)) AS IGSTAmount,
                   x.TaxableValue + IF(x.LineTax > 0, x.LineTax,
                       IF(x.Inter = 1, ROUND(x.TaxableValue * x.GstRate / 100, 2), 2 * ROUND(x.TaxableValue * x.GstRate / 200, 2))) AS TotalAmount,
                   IFNULL(mt.MetalId, IFNULL(c.MetalId, 0)) AS MetalId, IFNULL(it.ItemCode, 0) AS ItemId
            FROM (
                SELECT d.SlNo, d.ItemName AS ItemDescription, IF(d.Category <> '', d.Category, s.BillCategory) AS Category,
                       d.Metal, d.Purity, d.Unit, d.Grwt, d.Stwt, d.Dct AS Dwt, d.Adwt, d.Ntwt, d.Rate, d.Mchg, d.Schg, d.Dchg,
                       d.RowAmount AS TaxableValue, d.CGSTAmount, d.SGSTAmount, d.IGSTAmount,
                       d.CGSTAmount + d.SGSTAmount + d.IGSTAmount AS LineTax,
                       IF(d.CGSTPer + d.SGSTPer + d.IGSTPer > 0, d.CGSTPer + d.SGSTPer + d.IGSTPer,
                          IFNULL((SELECT h.GSTPercent FROM tbl_Categories c2 JOIN tbl_Hsn h ON h.HSNID = c2.HSNID
                                  WHERE c2.CategoryName = IF(d.Category <> '', d.Category, s.BillCategory)), 3)) AS GstRate,
                       IF(s.IGSTAmount > 0, 1, 0) AS Inter
                FROM tbl_Sales_Items d
                JOIN tbl_Sales s ON s.SalesId = d.SalesId
                WHERE v_type = 'Sales' AND d.SalesId = v_id
                UNION ALL
                SELECT d.SlNo, d.Description, m.BillCategory, '', d.Purity, d.Unit, d.Grwt, d.Stwt, d.Dwt, d.Adwt, d.Ntwt,
                       d.Rate, d.Mchg, d.Schg, d.Dchg, d.RowAmount, d.CGSTAmount, d.SGSTAmount, d.IGSTAmount,
                       d.CGSTAmount + d.SGSTAmount + d.IGSTAmount,
                       IF(d.CGSTPer + d.SGSTPer + d.IGSTPer > 0, d.CGSTPer + d.SGSTPer + d.IGSTPer,
                          IFNULL((SELECT h.GSTPercent FROM tbl_Categories c2 JOIN tbl_Hsn h ON h.HSNID = c2.HSNID
                                  WHERE c2.CategoryName = m.BillCategory), 3)),
                       IF(m.TotIgst > 0, 1, 0)
                FROM tbl_Purchase_Details d
                JOIN tbl_Purchase_Master m ON m.PurchaseId = d.PurchaseId
                WHERE v_type = 'Purchase' AND d.PurchaseId = v_id
            ) x
            LEFT JOIN tbl_Categories c ON c.CategoryName = x.Category
            LEFT JOIN tbl_Metals mt ON mt.MetalName = x.Metal AND x.Metal <> ''
            LEFT JOIN tbl_Items it ON it.ItemName = x.ItemDescription
            ORDER BY x.SlNo;
        END;

    ELSEIF v_op = 'GENERATE_NOTE_NO' THEN
        BEGIN
            DECLARE v_no VARCHAR(100);
            CALL sp_GetNextSequenceNumber(CONCAT('PEEK:', IF(v_cat = '', 'NOTE', v_cat)), '', v_fy, v_prefix, v_no);
            SELECT v_no AS NoteNo;
        END;

    ELSEIF v_op = 'SAVE_NOTE' THEN
        BEGIN
            DECLARE v_no VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.NoteNo'), ''));
            DECLARE v_next VARCHAR(100);
            DECLARE v_inv VARCHAR(60) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.OriginalInvoiceNo'), ''));
            DECLARE v_type VARCHAR(20);
            DECLARE v_goods TINYINT DEFAULT IF(IFNULL(JSON_VALUE(p_data, '$.IsGoodsReturn'), '0') IN ('1', 'true'), 1, 0);
            DECLARE v_branch INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BranchId'), 1);
            DECLARE v_party VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.PartyAcCode'), ''));
            DECLARE v_id BIGINT;
            DECLARE v_vid BIGINT DEFAULT NULL;
            DECLARE v_pdr TINYINT DEFAULT IF(v_cat LIKE '%DEBIT', 1, 0);
            DECLARE v_tot, v_cgst, v_sgst, v_igst DECIMAL(16,2);
            DECLARE v_ac, v_cgstAc, v_sgstAc, v_igstAc VARCHAR(30) DEFAULT '';
            DECLARE EXIT HANDLER FOR SQLEXCEPTION
            BEGIN
                ROLLBACK;
                RESIGNAL;
            END;

            IF v_cat NOT IN ('SALES_CREDIT', 'SALES_DEBIT', 'PURCHASE_DEBIT', 'PURCHASE_CREDIT') THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Unknown note category.';
            END IF;
            IF v_inv = '' THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Please select an original invoice from the table first.';
            END IF;
            IF IFNULL(JSON_VALUE(p_data, '$.TotalAmount'), 0) <= 0 OR IFNULL(JSON_LENGTH(p_data, '$.Items'), 0) = 0 THEN
                SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Please enter at least one item with a valid return amount.';
            END IF;

            SET v_type = IF(v_cat LIKE 'PURCHASE%', 'Purchase', 'Sales');

            START TRANSACTION;

            -- The number the screen previewed is taken from the sequence; a number already used
            -- gives way to the next one.
            CALL sp_GetNextSequenceNumber(CONCAT('PEEK:', v_cat), '', v_fy, v_prefix, v_next);
            IF v_no = '' OR v_no = v_next THEN
                CALL sp_GetNextSequenceNumber(v_cat, '', v_fy, v_prefix, v_no);
            END IF;
            WHILE EXISTS (SELECT 1 FROM tbl_CD_Notes WHERE NoteNo = v_no) DO
                CALL sp_GetNextSequenceNumber(v_cat, '', v_fy, v_prefix, v_no);
            END WHILE;

            INSERT INTO tbl_CD_Notes
                (BranchId, NoteNo, NoteDate, NoteCategory, AdjustmentType, PartyType, PartyName, PartyAcCode, InvoiceType,
                 OriginalInvoiceNo, OriginalInvoiceDate, Reason, TotGrwt, TotNetwt, TaxableAmount, CgstAmount, SgstAmount,
                 IgstAmount, TotalAmount, Remarks, IsGoodsReturn)
            VALUES (v_branch, v_no, v_date, v_cat, IFNULL(JSON_VALUE(p_data, '$.AdjustmentType'), ''),
                    IFNULL(JSON_VALUE(p_data, '$.PartyType'), ''), IFNULL(JSON_VALUE(p_data, '$.PartyName'), ''), v_party,
                    v_type, v_inv, DATE(LEFT(NULLIF(JSON_VALUE(p_data, '$.OriginalInvoiceDate'), ''), 10)),
                    IFNULL(JSON_VALUE(p_data, '$.Reason'), ''), IFNULL(JSON_VALUE(p_data, '$.TotGrwt'), 0),
                    IFNULL(JSON_VALUE(p_data, '$.TotNetwt'), 0), IFNULL(JSON_VALUE(p_data, '$.TaxableAmount'), 0),
                    IFNULL(JSON_VALUE(p_data, '$.CgstAmount'), 0), IFNULL(JSON_VALUE(p_data, '$.SgstAmount'), 0),
                    IFNULL(JSON_VALUE(p_data, '$.IgstAmount'), 0), IFNULL(JSON_VALUE(p_data, '$.TotalAmount'), 0),
                    IFNULL(JSON_VALUE(p_data, '$.Remarks'), ''), v_goods);
            SET v_id = LAST_INSERT_ID();

            INSERT INTO tbl_CD_Note_Items
                (NoteId, SlNo, ItemDescription, Category, Purity, MetalId, ReturnQty, Unit, Grwt, Stwt, Dno, Dct, Netwt,
                 Rate, Mchg, Schg, Dchg, OldRate, NewRate, RateDiff, TaxableValue, GstRate, CgstAmount, SgstAmount,
                 IgstAmount, TotalAmount)
            SELECT v_id, j.SlNo, IFNULL(j.ItemDescription, ''), UPPER(TRIM(IFNULL(j.Category, ''))), IFNULL(j.Purity, ''),
                   IFNULL(j.MetalId, 0), IFNULL(j.ReturnQty, 0), IFNULL(j.Unit, 0), IFNULL(j.Grwt, 0), IFNULL(j.Stwt, 0),
                   IFNULL(j.Dno, 0), IFNULL(j.Dct, 0), IFNULL(j.Netwt, 0), IFNULL(j.Rate, 0), IFNULL(j.Mchg, 0),
                   IFNULL(j.Schg, 0), IFNULL(j.Dchg, 0), IFNULL(j.OldRate, 0), IFNULL(j.NewRate, 0), IFNULL(j.RateDiff, 0),
                   IFNULL(j.TaxableValue, 0), IFNULL(j.GstRate, 0), IFNULL(j.CgstAmount, 0), IFNULL(j.SgstAmount, 0),
                   IFNULL(j.IgstAmount, 0), IFNULL(j.TotalAmount, 0)
            FROM JSON_TABLE(p_data, '$.Items[*]' COLUMNS (
                    SlNo FOR ORDINALITY,
                    ReturnQty DECIMAL(10,2) PATH '$.ReturnQty',
                    ItemDescription VARCHAR(200) PATH '$.ItemDescription',
                    Category VARCHAR(100) PATH '$.Category',
                    Purity VARCHAR(20) PATH '$.Purity',
                    Unit DECIMAL(10,2) PATH '$.Unit',
                    Grwt DECIMAL(14,3) PATH '$.Grwt',
                    Stwt DECIMAL(14,3) PATH '$.Stwt',
                    Dno DECIMAL(10,2) PATH '$.Dno',
                    Dct DECIMAL(14,3) PATH '$.Dct',
                    Netwt DECIMAL(14,3) PATH '$.Netwt',
                    Rate DECIMAL(14,2) PATH '$.Rate',
                    Mchg DECIMAL(16,2) PATH '$.Mchg',
                    Schg DECIMAL(16,2) PATH '$.Schg',
                    Dchg DECIMAL(16,2) PATH '$.Dchg',
                    OldRate DECIMAL(14,2) PATH '$.OldRate',
                    NewRate DECIMAL(14,2) PATH '$.NewRate',
                    RateDiff DECIMAL(14,2) PATH '$.RateDiff',
                    TaxableValue DECIMAL(16,2) PATH '$.TaxableValue',
                    GstRate DECIMAL(6,2) PATH '$.GstRate',
                    CgstAmount DECIMAL(16,2) PATH '$.CgstAmount',
                    SgstAmount DECIMAL(16,2) PATH '$.SgstAmount',
                    IgstAmount DECIMAL(16,2) PATH '$.IgstAmount',
                    TotalAmount DECIMAL(16,2) PATH '$.TotalAmount',
                    MetalId INT PATH '$.MetalId')) j;

            IF v_goods = 1 AND v_cat IN ('SALES_CREDIT', 'PURCHASE_DEBIT') THEN
                -- Goods back from the customer come in; goods back to the supplier go out.
                INSERT INTO tbl_Stock_Movements
                    (BranchId, TrDate, DocType, DocId, DocNo, RefNo, RegisterId, RegisterName, Category, Metal, Purity,
                     PartyCode, PartyName, InPcs, InGrwt, InStwt, InDct, InNtwt, OutPcs, OutGrwt, OutStwt, OutDct, OutNtwt)
                SELECT v_branch, v_date, 'NOTE', v_id, v_no, v_inv, rm.RegisterID, x.RegisterName, x.Category,
                       IFNULL(mt.MetalName, ''), x.Purity, v_party, IFNULL(JSON_VALUE(p_data, '$.PartyName'), ''),
                       IF(x.IsIn = 1, x.Qty, 0), IF(x.IsIn = 1, x.Grwt, 0), IF(x.IsIn = 1, x.Stwt, 0),
                       IF(x.IsIn = 1, x.Dct, 0), IF(x.IsIn = 1, x.Netwt, 0),
                       IF(x.IsIn = 0, x.Qty, 0), IF(x.IsIn = 0, x.Grwt, 0), IF(x.IsIn = 0, x.Stwt, 0),
                       IF(x.IsIn = 0, x.Dct, 0), IF(x.IsIn = 0, x.Netwt, 0)
                FROM (SELECT i.*, IF(v_cat = 'SALES_CREDIT', 1, 0) AS IsIn, ROUND(IF(i.ReturnQty > 0, i.ReturnQty, i.Unit)) AS Qty,
                             COALESCE(NULLIF(TRIM(c.RegisterName), ''), CONCAT(i.Category, ' REGISTER')) AS RegisterName
                      FROM tbl_CD_Note_Items i
                      LEFT JOIN tbl_Categories c ON c.CategoryName = i.Category
                      WHERE i.NoteId = v_id AND (i.Grwt > 0 OR i.Netwt > 0)) x
                LEFT JOIN tbl_Register_Master rm ON rm.RegisterName = x.RegisterName
                LEFT JOIN tbl_Metals mt ON mt.MetalId = x.MetalId;
            END IF;

            IF v_party <> '' THEN
                SELECT TotalAmount, CgstAmount, SgstAmount, IgstAmount INTO v_tot, v_cgst, v_sgst, v_igst
                FROM tbl_CD_Notes WHERE NoteId = v_id;
                IF v_type = 'Sales' THEN
                    SELECT IFNULL(IF(v_igst <> 0, c.SaleInterAcCode, c.SaleIntraAcCode), ''), IFNULL(c.SaleCgstAcCode, ''),
                           IFNULL(c.SaleSgstAcCode, ''), IFNULL(c.SaleIgstAcCode, '')
                      INTO v_ac, v_cgstAc, v_sgstAc, v_igstAc
                    FROM tbl_Sales s LEFT JOIN tbl_Categories c ON c.CategoryName = s.BillCategory
                    WHERE s.BillInvoiceNo = v_inv ORDER BY s.SalesId DESC LIMIT 1;
                ELSE
                    SELECT IFNULL(IF(v_igst <> 0, c.PurInterAcCode, c.PurIntraAcCode), ''), IFNULL(c.PurCgstAcCode, ''),
                           IFNULL(c.PurSgstAcCode, ''), IFNULL(c.PurIgstAcCode, '')
                      INTO v_ac, v_cgstAc, v_sgstAc, v_igstAc
                    FROM tbl_Purchase_Master m LEFT JOIN tbl_Categories c ON c.CategoryName = m.BillCategory
                    WHERE m.BillInvoiceNo = v_inv AND m.DocType = 'PURCHASE' AND m.SupplierId = v_party
                    ORDER BY m.PurchaseId DESC LIMIT 1;
                END IF;

                INSERT INTO tbl_Acc_Vouchers (BranchId, DaybookId, VoucherNo, VoucherType, VoucherDate, RefNo, RefDate,
                    Narration, Amount, SourceType, SourceId)
                VALUES (v_branch, IFNULL((SELECT MIN(DaybookId) FROM tbl_Acc_Daybooks WHERE DaybookType = UPPER(v_type)), 0),
                        v_no, IF(v_pdr = 1, 'DEBIT NOTE', 'CREDIT NOTE'), v_date, v_inv,
                        DATE(LEFT(NULLIF(JSON_VALUE(p_data, '$.OriginalInvoiceDate'), ''), 10)),
                        CONCAT(REPLACE(v_cat, '_', ' '), ' NOTE ', v_no, ' AGAINST ', v_inv), v_tot, 'NOTE', v_id);
                SET v_vid = LAST_INSERT_ID();

                INSERT INTO tbl_Acc_Voucher_Lines (VoucherId, `LineNo`, AcCode, DrAmount, CrAmount, Narration)
                SELECT v_vid, ROW_NUMBER() OVER (ORDER BY x.Ord), x.AcCode, IF(x.Dr = 1, x.Amt, 0), IF(x.Dr = 1, 0, x.Amt),
                       x.Narration
                FROM (
                    SELECT 1 AS Ord, v_party AS AcCode, v_pdr AS Dr, v_tot AS Amt, 'NOTE AMOUNT' AS Narration
                    UNION ALL SELECT 2, v_ac, 1 - v_pdr, v_tot - v_cgst - v_sgst - v_igst, UPPER(v_type)
                    UNION ALL SELECT 3, v_cgstAc, 1 - v_pdr, v_cgst, 'CGST' FROM DUAL WHERE v_cgst <> 0
                    UNION ALL SELECT 4, v_sgstAc, 1 - v_pdr, v_sgst, 'SGST' FROM DUAL WHERE v_sgst <> 0
                    UNION ALL SELECT 5, v_igstAc, 1 - v_pdr, v_igst, 'IGST' FROM DUAL WHERE v_igst <> 0
                ) x;
            END IF;

            COMMIT;

            SELECT v_no AS NoteNo, v_vid AS VoucherId, v_id AS NoteId, 'SUCCESS' AS Status;
        END;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_CDNotes: unknown OpMode';
    END IF;
END$$
DELIMITER ;

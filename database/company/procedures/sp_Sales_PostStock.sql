-- sp_Sales_PostStock (company database): posts a sales document to stock, or takes its posting back.
-- Called by sp_Sales, sp_Retail and sp_PurchaseReports_Sales inside their transactions (it starts
-- none of its own). p_DocType / p_DocId:
--   SALES_INV  a sales invoice (tbl_Sales.SalesId): its lines go out of stock, its tags become SOLD
--   POS        a confirmed retail trial (tbl_Trial_Master.Tid), posted once when confirmed: its
--              sales lines (TempTran) go out (POS_SALE rows) and its tags become SOLD; its returns
--              (POS_RETURN) and old-gold purchases (POS_PURCHASE) come in, returned tags back to
--              IN_STOCK
-- It always removes the document's earlier posting first (its tbl_Stock_Movements rows, and the
-- tags it had marked go back to IN_STOCK); p_Post 1 then posts the document as it now stands, 0
-- leaves it unposted (before an edit replaces the lines, or a delete).
-- Each line goes to the register of its category (tbl_Categories.RegisterName, else
-- "<CATEGORY> REGISTER"), RegisterId the tbl_Register_Master row of that name.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Sales_PostStock(IN p_DocType VARCHAR(20), IN p_DocId BIGINT, IN p_Post TINYINT)
BEGIN
    DECLARE v_no VARCHAR(60);
    DECLARE v_date DATE;
    DECLARE v_branch INT;
    DECLARE v_party VARCHAR(30);
    DECLARE v_partyName VARCHAR(200);

    IF p_DocType = 'SALES_INV' THEN
        SELECT BillInvoiceNo, BillDate, BranchId, CustomerId INTO v_no, v_date, v_branch, v_party
        FROM tbl_Sales WHERE SalesId = p_DocId;
        DELETE FROM tbl_Stock_Movements WHERE DocType = 'SALES_INV' AND DocId = p_DocId;
        UPDATE tbl_Barcode_Stock b
        JOIN tbl_Sales_Items d ON d.Barcode = b.Barcode AND d.SalesId = p_DocId
        SET b.Status = 'IN_STOCK', b.StatusRef = ''
        WHERE b.Status = 'SOLD' AND b.StatusRef = v_no;

        IF p_Post = 1 AND v_no IS NOT NULL THEN
            SELECT IFNULL(MAX(AcName), '') INTO v_partyName FROM tbl_Acc_Ledgers WHERE AcCode = v_party;
            INSERT INTO tbl_Stock_Movements (BranchId, TrDate, DocType, DocId, DocNo, RegisterId, RegisterName,
                Category, Metal, Purity, PartyCode, PartyName, Barcode, OutPcs, OutGrwt, OutStwt, OutDct, OutAdwt, OutNtwt)
            SELECT v_branch, v_date, 'SALES_INV', p_DocId, v_no, rm.RegisterID, x.RegisterName, x.Category, x.Metal,
                   x.Purity, v_party, v_partyName, x.Barcode, x.Unit, x.Grwt, x.Stwt, x.Dct, x.Adwt, x.Ntwt
            FROM (SELECT d.*, COALESCE(NULLIF(TRIM(c.RegisterName), ''), CONCAT(d.Category, ' REGISTER')) AS RegisterName
                  FROM tbl_Sales_Items d LEFT JOIN tbl_Categories c ON c.CategoryName = d.Category
                  WHERE d.SalesId = p_DocId) x
            LEFT JOIN tbl_Register_Master rm ON rm.RegisterName = x.RegisterName
            ORDER BY x.SlNo, x.SalesItemId;
            UPDATE tbl_Barcode_Stock b
            JOIN tbl_Sales_Items d ON d.Barcode = b.Barcode AND d.SalesId = p_DocId
            SET b.Status = 'SOLD', b.StatusRef = v_no
            WHERE b.Status = 'IN_STOCK';
        END IF;

    ELSEIF p_DocType = 'POS' THEN
        SELECT CONCAT('TRIAL ', Tid), DATE(IFNULL(ConfirmedAt, NOW())), CustomerId INTO v_no, v_date, v_party
        FROM tbl_Trial_Master WHERE Tid = p_DocId;
        SET v_branch = 1;
        DELETE FROM tbl_Stock_Movements WHERE DocType IN ('POS_SALE', 'POS_RETURN', 'POS_PURCHASE') AND DocId = p_DocId;
        UPDATE tbl_Barcode_Stock b
        JOIN TempTran t ON t.Barcode = b.Barcode AND t.Tid = p_DocId
        SET b.Status = 'IN_STOCK', b.StatusRef = ''
        WHERE b.Status = 'SOLD' AND b.StatusRef = v_no;

        IF p_Post = 1 AND v_no IS NOT NULL THEN
            SELECT IFNULL(MAX(AcName), '') INTO v_partyName FROM tbl_Acc_Ledgers WHERE AcCode = v_party;
            -- Lines without a usable category take the tag's, else the first category of the item.
            INSERT INTO tbl_Stock_Movements (BranchId, TrDate, DocType, DocId, DocNo, RegisterId, RegisterName,
                Category, Metal, Purity, PartyCode, PartyName, Barcode, InPcs, InGrwt, InStwt, InDct, InAdwt, InNtwt,
                OutPcs, OutGrwt, OutStwt, OutDct, OutAdwt, OutNtwt)
            SELECT v_branch, v_date, x.DocType, p_DocId, v_no, rm.RegisterID,
                   COALESCE(NULLIF(TRIM(c.RegisterName), ''), CONCAT(x.Category, ' REGISTER')), x.Category, x.Metal,
                   x.Purity, v_party, v_partyName, x.Barcode,
                   IF(x.IsIn = 1, x.Unit, 0), IF(x.IsIn = 1, x.Grwt, 0), IF(x.IsIn = 1, x.Stwt, 0),
                   IF(x.IsIn = 1, x.Dct, 0), 0, IF(x.IsIn = 1, x.Ntwt, 0),
                   IF(x.IsIn = 0, x.Unit, 0), IF(x.IsIn = 0, x.Grwt, 0), IF(x.IsIn = 0, x.Stwt, 0),
                   IF(x.IsIn = 0, x.Dct, 0), 0, IF(x.IsIn = 0, x.Ntwt, 0)
            FROM (
                SELECT 'POS_SALE' AS DocType, 0 AS IsIn, 1 AS Part, t.Slno, t.Barcode, t.Metal, t.Purity, t.Unit,
                       t.Grwt, t.Stwt, t.Dct, t.Ntwt,
                       COALESCE(NULLIF(NULLIF(t.Category, 'NO'), ''),
                                (SELECT NULLIF(bs.Category, '') FROM tbl_Barcode_Stock bs WHERE bs.Barcode = t.Barcode AND t.Barcode <> ''),
                                (SELECT c2.CategoryName FROM tbl_Items i JOIN tbl_Item_Categories ic ON ic.ItemCode = i.ItemCode
                                 JOIN tbl_Categories c2 ON c2.CategoryId = ic.CategoryId WHERE i.ItemName = t.Item
                                 ORDER BY c2.CategoryId LIMIT 1), '') AS Category
                FROM TempTran t WHERE t.Tid = p_DocId
                UNION ALL
                SELECT 'POS_RETURN', 1, 2, r.Slno, r.Barcode, r.Metal, r.Purity, r.Unit, r.Grwt, r.Stwt, r.Dwt, r.Ntwt,
                       COALESCE((SELECT NULLIF(bs.Category, '') FROM tbl_Barcode_Stock bs WHERE bs.Barcode = r.Barcode AND r.Barcode <> ''),
                                (SELECT c2.CategoryName FROM tbl_Items i JOIN tbl_Item_Categories ic ON ic.ItemCode = i.ItemCode
                                 JOIN tbl_Categories c2 ON c2.CategoryId = ic.CategoryId WHERE i.ItemName = r.Item
                                 ORDER BY c2.CategoryId LIMIT 1), '')
                FROM tbl_Trial_Return r WHERE r.Tid = p_DocId
                UNION ALL
                -- An old-gold line's item is an old category (as the old-gold rules name them) or an item.
                SELECT 'POS_PURCHASE', 1, 3, p.Slno, '', IFNULL((SELECT m.MetalName FROM tbl_Categories c3
                            JOIN tbl_Metals m ON m.MetalId = c3.MetalId WHERE c3.CategoryName = p.ItemName), ''),
                       '', 1, p.Grwt, p.Stwt, 0, p.Ntwt,
                       COALESCE((SELECT c3.CategoryName FROM tbl_Categories c3 WHERE c3.CategoryName = p.ItemName),
                                (SELECT c2.CategoryName FROM tbl_Items i JOIN tbl_Item_Categories ic ON ic.ItemCode = i.ItemCode
                                 JOIN tbl_Categories c2 ON c2.CategoryId = ic.CategoryId WHERE i.ItemName = p.ItemName
                                 ORDER BY c2.CategoryId LIMIT 1), p.ItemName)
                FROM tbl_Trial_Purchase p WHERE p.Tid = p_DocId
            ) x
            LEFT JOIN tbl_Categories c ON c.CategoryName = x.Category
            LEFT JOIN tbl_Register_Master rm
                   ON rm.RegisterName = COALESCE(NULLIF(TRIM(c.RegisterName), ''), CONCAT(x.Category, ' REGISTER'))
            ORDER BY x.Part, x.Slno;

            UPDATE tbl_Barcode_Stock b
            JOIN TempTran t ON t.Barcode = b.Barcode AND t.Tid = p_DocId
            SET b.Status = 'SOLD', b.StatusRef = v_no
            WHERE b.Status = 'IN_STOCK';
            UPDATE tbl_Barcode_Stock b
            JOIN tbl_Trial_Return r ON r.Barcode = b.Barcode AND r.Tid = p_DocId
            SET b.Status = 'IN_STOCK', b.StatusRef = ''
            WHERE b.Status = 'SOLD' AND r.Barcode <> '';
        END IF;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Sales_PostStock: unknown document type';
    END IF;
END$$
DELIMITER ;

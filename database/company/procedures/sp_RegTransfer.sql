-- sp_RegTransfer (company database): moving barcoded pieces from one stock register to another.
-- GET_REGISTERS lists the registers, CHECK_BARCODE looks a tag up (a bundle number, the number of
-- a "CREATE BUNDLE" issue voucher, gives its tags with IsBundle 1), SAVE_TRANSFER moves the
-- Items[] (each must be AVAILABLE in the source register of the branch), CANCEL_TRANSFER puts
-- them back, GET_HISTORY lists a branch's transfers and GET_NEXT_TRANSFER_NO previews the next
-- number (sp_GetNextSequenceNumber, TRANSFER, prefix RT, the branch code, the financial year).
-- A tag (tbl_Barcode_Stock, Status IN_STOCK shown as StockStatus AVAILABLE) is in the register of
-- its category unless a transfer moved it (tbl_Barcode_Registers). Every moved tag goes out of the
-- source register and into the destination one in tbl_Stock_Movements; a cancel removes those
-- rows. Saves and cancels answer Status / Message.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_RegTransfer(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_branch INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BranchId'), 0);

    IF v_op = 'GET_REGISTERS' THEN
        SELECT r.RegisterID AS RegisterId, r.RegisterCode, r.RegisterName, r.Category AS Metal,
               IF(r.RegisterType = 'STOCK', 1, 0) AS IsBarcodeRegister, r.IsActive, r.Remarks, r.GroupName
        FROM tbl_Register_Master r
        WHERE r.IsActive = 1
        ORDER BY r.SortOrder, r.RegisterName;

    ELSEIF v_op = 'CHECK_BARCODE' THEN
        BEGIN
            DECLARE v_code VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Barcode'), '')));
            DECLARE v_bundle BIGINT DEFAULT NULL;

            SELECT IssueId INTO v_bundle FROM tbl_Issue_Header
            WHERE BillInvoiceNo = v_code AND Purpose = 'CREATE BUNDLE';

            SELECT b.BarcodeId, b.Barcode, b.BranchId, COALESCE(br.RegisterId, rm.RegisterID, 0) AS RegisterId,
                   IF(b.Status = 'IN_STOCK', 'AVAILABLE', b.Status) AS StockStatus, b.Category, b.Huid, b.Supplier, b.Metal, b.Item, b.Make, b.Grwt, b.Stwt, b.Dno, b.Dwt,
                   b.Adwt, b.Ntwt, b.Tagwt, b.Purity,
                   b.McPer, b.LessPer, b.UnitPrice, b.GramRs, b.S_Schg, b.S_Dchg, b.S_Mchg,
                   b.P_Rate, b.P_Schg, b.P_Dchg, b.P_Mchg, b.PurchaseDetailSlNo,
                   IF(v_bundle IS NULL, 0, 1) AS IsBundle
            FROM tbl_Barcode_Stock b
            LEFT JOIN tbl_Barcode_Registers br ON br.Barcode = b.Barcode
            LEFT JOIN tbl_Categories c ON c.CategoryName = b.Category
            LEFT JOIN tbl_Register_Master rm
                   ON rm.RegisterName = COALESCE(NULLIF(TRIM(c.RegisterName), ''), CONCAT(b.Category, ' REGISTER'))
            WHERE (v_bundle IS NULL AND b.Barcode = v_code)
               OR (v_bundle IS NOT NULL AND b.Barcode IN (SELECT d.Barcode FROM tbl_Issue_Details d
                                                          WHERE d.IssueId = v_bundle AND d.Barcode <> ''))
            ORDER BY b.Barcode;
        END;

    ELSEIF v_op IN ('GET_NEXT_TRANSFER_NO', 'SAVE_TRANSFER') THEN
        BEGIN
            DECLARE v_date DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.TransferDate'), ''), CURDATE()), 10));
            DECLARE v_bcode VARCHAR(20);
            DECLARE v_fy VARCHAR(10);
            DECLARE v_next VARCHAR(100);
            DECLARE v_no VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.TransferNo'), ''));
            DECLARE v_from INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.FromRegisterId'), 0);
            DECLARE v_to INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ToRegisterId'), 0);
            DECLARE v_id BIGINT;
            DECLARE v_msg VARCHAR(500) DEFAULT '';
            DECLARE v_bad VARCHAR(50) DEFAULT NULL;
            DECLARE EXIT HANDLER FOR SQLEXCEPTION
            BEGIN
                ROLLBACK;
                RESIGNAL;
            END;

            -- Number series RT / branch code / financial year (April to March).
            SET v_bcode = IFNULL((SELECT BranchCode FROM tbl_Branches WHERE BranchId = v_branch), '');
            SET v_fy = CONCAT(LPAD(MOD(YEAR(v_date) - IF(MONTH(v_date) < 4, 1, 0), 100), 2, '0'), '-',
                              LPAD(MOD(YEAR(v_date) + IF(MONTH(v_date) < 4, 0, 1), 100), 2, '0'));

            IF v_op = 'GET_NEXT_TRANSFER_NO' THEN
                CALL sp_GetNextSequenceNumber('PEEK:TRANSFER', v_bcode, v_fy, 'RT', v_next);
                SELECT v_next AS TransferNo;
            ELSE
                IF v_from <= 0 OR v_to <= 0 THEN
                    SET v_msg = 'Please select both Source and Destination registers.';
                ELSEIF v_from = v_to THEN
                    SET v_msg = 'Source and Destination registers cannot be the same.';
                ELSEIF IFNULL(JSON_LENGTH(p_data, '$.Items'), 0) = 0 THEN
                    SET v_msg = 'Cannot save transfer with no items.';
                ELSE
                    -- Every piece must be in stock, in this branch and in the source register.
                    SELECT j.Barcode INTO v_bad
                    FROM JSON_TABLE(p_data, '$.Items[*]' COLUMNS (Barcode VARCHAR(50) PATH '$.Barcode')) j
                    LEFT JOIN tbl_Barcode_Stock b ON b.Barcode = j.Barcode
                    LEFT JOIN tbl_Barcode_Registers br ON br.Barcode = b.Barcode
                    LEFT JOIN tbl_Categories c ON c.CategoryName = b.Category
                    LEFT JOIN tbl_Register_Master rm
                           ON rm.RegisterName = COALESCE(NULLIF(TRIM(c.RegisterName), ''), CONCAT(b.Category, ' REGISTER'))
                    WHERE b.BarcodeId IS NULL OR b.Status <> 'IN_STOCK' OR b.BranchId <> v_branch
                       OR COALESCE(br.RegisterId, rm.RegisterID, 0) <> v_from
                    LIMIT 1;
                    IF v_bad IS NOT NULL THEN
                        SET v_msg = CONCAT('Barcode ', v_bad, ' is not in stock in the source register of this branch.');
                    END IF;
                END IF;

                IF v_msg = '' AND v_no <> '' AND EXISTS (SELECT 1 FROM tbl_Register_Transfers WHERE TransferNo = v_no) THEN
                    SET v_msg = CONCAT('Transfer No. ', v_no, ' already exists.');
                END IF;

                IF v_msg <> '' THEN
                    SELECT 'ERROR' AS Status, v_msg AS Message, 0 AS TransferId, v_no AS TransferNo;
                ELSE
                    START TRANSACTION;
                    IF v_no = '' THEN
                        CALL sp_GetNextSequenceNumber('TRANSFER', v_bcode, v_fy, 'RT', v_no);
                        WHILE EXISTS (SELECT 1 FROM tbl_Register_Transfers WHERE TransferNo = v_no) DO
                            CALL sp_GetNextSequenceNumber('TRANSFER', v_bcode, v_fy, 'RT', v_no);
                        END WHILE;
                    END IF;

                    INSERT INTO tbl_Register_Transfers
                        (BranchId, TransferNo, TransferDate, FromRegisterId, ToRegisterId, Metal, Purity, TotalQty,
                         TotalGrwt, TotalStwt, TotalDno, TotalDwt, TotalAdwt, TotalNtwt, Remarks, CreatedBy, Status)
                    VALUES (v_branch, v_no, v_date, v_from, v_to,
                            IFNULL(JSON_VALUE(p_data, '$.Metal'), ''), IFNULL(JSON_VALUE(p_data, '$.Purity'), 0),
                            IFNULL(JSON_VALUE(p_data, '$.TotalQty'), 0), IFNULL(JSON_VALUE(p_data, '$.TotalGrwt'), 0),
                            IFNULL(JSON_VALUE(p_data, '$.TotalStwt'), 0), IFNULL(JSON_VALUE(p_data, '$.TotalDno'), 0),
                            IFNULL(JSON_VALUE(p_data, '$.TotalDwt'), 0), IFNULL(JSON_VALUE(p_data, '$.TotalAdwt'), 0),
                            IFNULL(JSON_VALUE(p_data, '$.TotalNtwt'), 0), IFNULL(JSON_VALUE(p_data, '$.Remarks'), ''),
                            IFNULL(JSON_VALUE(p_data, '$.CreatedBy'), ''), 'COMPLETED');
                    SET v_id = LAST_INSERT_ID();

                    INSERT INTO tbl_Register_Transfer_Details
                        (TransferId, BarcodeId, Barcode, Metal, Item, Make, Purity, Grwt, Stwt, Dno, Dwt, Adwt, Ntwt, Tagwt)
                    SELECT v_id, IFNULL(j.BarcodeId, 0), j.Barcode, IFNULL(j.Metal, ''), IFNULL(j.Item, ''), IFNULL(j.Make, ''),
                           IFNULL(j.Purity, 0), IFNULL(j.Grwt, 0), IFNULL(j.Stwt, 0), IFNULL(j.Dno, 0), IFNULL(j.Dwt, 0),
                           IFNULL(j.Adwt, 0), IFNULL(j.Ntwt, 0), IFNULL(j.Tagwt, 0)
                    FROM JSON_TABLE(p_data, '$.Items[*]' COLUMNS (
                            BarcodeId INT PATH '$.BarcodeId',
                            Barcode VARCHAR(50) PATH '$.Barcode',
                            Metal VARCHAR(50) PATH '$.Metal',
                            Item VARCHAR(100) PATH '$.Item',
                            Make VARCHAR(100) PATH '$.Make',
                            Purity DECIMAL(8,3) PATH '$.Purity',
                            Grwt DECIMAL(14,3) PATH '$.Grwt',
                            Stwt DECIMAL(14,3) PATH '$.Stwt',
                            Dno DECIMAL(10,2) PATH '$.Dno',
                            Dwt DECIMAL(14,3) PATH '$.Dwt',
                            Adwt DECIMAL(14,3) PATH '$.Adwt',
                            Ntwt DECIMAL(14,3) PATH '$.Ntwt',
                            Tagwt DECIMAL(14,3) PATH '$.Tagwt')) j;

                    -- Out of the source register, into the destination register.
                    INSERT INTO tbl_Stock_Movements
                        (BranchId, TrDate, DocType, DocId, DocNo, RegisterId, RegisterName, Category, Metal, Purity,
                         Barcode, OutPcs, OutGrwt, OutStwt, OutDct, OutAdwt, OutNtwt)
                    SELECT v_branch, v_date, 'TRANSFER', v_id, v_no, rf.RegisterID, rf.RegisterName, b.Category, b.Metal,
                           CAST(b.Purity AS DOUBLE), b.Barcode, 1, b.Grwt, b.Stwt, b.Dwt, b.Adwt, b.Ntwt
                    FROM tbl_Register_Transfer_Details d
                    JOIN tbl_Barcode_Stock b ON b.Barcode = d.Barcode
                    JOIN tbl_Register_Master rf ON rf.RegisterID = v_from
                    WHERE d.TransferId = v_id;
                    INSERT INTO tbl_Stock_Movements
                        (BranchId, TrDate, DocType, DocId, DocNo, RegisterId, RegisterName, Category, Metal, Purity,
                         Barcode, InPcs, InGrwt, InStwt, InDct, InAdwt, InNtwt)
                    SELECT v_branch, v_date, 'TRANSFER', v_id, v_no, rt.RegisterID, rt.RegisterName, b.Category, b.Metal,
                           CAST(b.Purity AS DOUBLE), b.Barcode, 1, b.Grwt, b.Stwt, b.Dwt, b.Adwt, b.Ntwt
                    FROM tbl_Register_Transfer_Details d
                    JOIN tbl_Barcode_Stock b ON b.Barcode = d.Barcode
                    JOIN tbl_Register_Master rt ON rt.RegisterID = v_to
                    WHERE d.TransferId = v_id;

                    INSERT INTO tbl_Barcode_Registers (Barcode, RegisterId, TransferId, UpdatedAt)
                    SELECT d.Barcode, v_to, v_id, NOW()
                    FROM tbl_Register_Transfer_Details d WHERE d.TransferId = v_id
                    ON DUPLICATE KEY UPDATE RegisterId = VALUES(RegisterId), TransferId = VALUES(TransferId),
                                            UpdatedAt = VALUES(UpdatedAt);

                    COMMIT;
                    SELECT 'SUCCESS' AS Status, CONCAT('Register Transfer ', v_no, ' saved.') AS Message,
                           v_id AS TransferId, v_no AS TransferNo;
                END IF;
            END IF;
        END;

    ELSEIF v_op = 'CANCEL_TRANSFER' THEN
        -- Possible while every piece is still in stock in the destination register.
        BEGIN
            DECLARE v_id BIGINT DEFAULT NULL;
            DECLARE v_no VARCHAR(50);
            DECLARE v_status VARCHAR(20);
            DECLARE v_from INT;
            DECLARE v_to INT;
            DECLARE v_bad VARCHAR(50) DEFAULT NULL;
            DECLARE EXIT HANDLER FOR SQLEXCEPTION
            BEGIN
                ROLLBACK;
                RESIGNAL;
            END;

            SELECT TransferId, TransferNo, Status, FromRegisterId, ToRegisterId INTO v_id, v_no, v_status, v_from, v_to
            FROM tbl_Register_Transfers WHERE TransferId = IFNULL(JSON_VALUE(p_data, '$.TransferId'), 0);
            IF v_id IS NOT NULL THEN
                SELECT d.Barcode INTO v_bad
                FROM tbl_Register_Transfer_Details d
                LEFT JOIN tbl_Barcode_Stock b ON b.Barcode = d.Barcode
                LEFT JOIN tbl_Barcode_Registers br ON br.Barcode = d.Barcode
                WHERE d.TransferId = v_id
                  AND (b.BarcodeId IS NULL OR b.Status <> 'IN_STOCK' OR IFNULL(br.TransferId, 0) <> v_id)
                LIMIT 1;
            END IF;

            IF v_id IS NULL THEN
                SELECT 'ERROR' AS Status, 'Transfer not found.' AS Message;
            ELSEIF v_status = 'CANCELLED' THEN
                SELECT 'ERROR' AS Status, CONCAT('Transfer ', v_no, ' is already cancelled.') AS Message;
            ELSEIF v_bad IS NOT NULL THEN
                SELECT 'ERROR' AS Status,
                       CONCAT('Barcode ', v_bad, ' is no longer in stock in the destination register; the transfer cannot be cancelled.') AS Message;
            ELSE
                START TRANSACTION;
                -- The pieces are back in the source register.
                INSERT INTO tbl_Barcode_Registers (Barcode, RegisterId, TransferId, UpdatedAt)
                SELECT d.Barcode, v_from, 0, NOW()
                FROM tbl_Register_Transfer_Details d WHERE d.TransferId = v_id
                ON DUPLICATE KEY UPDATE RegisterId = VALUES(RegisterId), TransferId = VALUES(TransferId),
                                        UpdatedAt = VALUES(UpdatedAt);
                DELETE FROM tbl_Stock_Movements WHERE DocType = 'TRANSFER' AND DocId = v_id;
                UPDATE tbl_Register_Transfers SET Status = 'CANCELLED', CancelledAt = NOW() WHERE TransferId = v_id;
                COMMIT;
                SELECT 'SUCCESS' AS Status, CONCAT('Transfer ', v_no, ' cancelled.') AS Message;
            END IF;
        END;

    ELSEIF v_op = 'GET_HISTORY' THEN
        SELECT t.TransferId, t.TransferNo, t.TransferDate, t.FromRegisterId, rf.RegisterName AS FromRegister,
               t.ToRegisterId, rt.RegisterName AS ToRegister, t.Metal, t.Purity, t.TotalQty, t.TotalGrwt, t.TotalStwt,
               t.TotalDno, t.TotalDwt, t.TotalAdwt, t.TotalNtwt, t.Remarks, t.CreatedBy, t.CreatedAt, t.Status
        FROM tbl_Register_Transfers t
        LEFT JOIN tbl_Register_Master rf ON rf.RegisterID = t.FromRegisterId
        LEFT JOIN tbl_Register_Master rt ON rt.RegisterID = t.ToRegisterId
        WHERE v_branch <= 0 OR t.BranchId = v_branch
        ORDER BY t.TransferDate DESC, t.TransferId DESC;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_RegTransfer: unknown OpMode';
    END IF;
END$$
DELIMITER ;

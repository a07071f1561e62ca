-- sp_AccLedger (company database): the ledgers (suppliers, customers, karigars, cash / bank and the
-- account heads, all in tbl_Acc_Ledgers).
--   SELECT        three result sets: 0 every ledger with its group name (Gname, also as GroupName),
--                 1 the groups (Gid, Gname, DisplayName) - the Account Ledger screen reads these two
--                 as a DataSet -, 2 the active ledgers again in short (AcCode, AcName, DisplayName,
--                 LedgerType, GroupName), which is the last result set and so the one a DataTable
--                 caller (the customer receipt's customer fallback) gets.
--   SAVE          inserts or updates the ledger AcCode with every field the screens send; IsLocked,
--                 Phone and BranchId of an existing ledger are kept. Gid may be a group code or a group
--                 name (the retail screen sends 'SUNDRY DEBTORS'). A new CASH / BANK ledger gets a
--                 daybook linked to it. Refused (error): empty code or name, unknown group.
--   DELETE        deletes the ledger AcCode. Refused (error): a locked (system) head, a ledger with
--                 postings.
--   ENSURE_HEAD   creates the head AcCode (AcName, Gid, LedgerType, IsLocked) when it does not exist.
--   GET_BY_ID     the ledger AcCode, with District also as City.
--   GET_BY_GSTIN  the ledgers registered under GSTIN (the caller leaves out its own AcCode).
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_AccLedger(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_code VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.AcCode'), ''));
    DECLARE v_name VARCHAR(200) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.AcName'), ''));
    DECLARE v_gid_in VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.Gid'), ''));
    DECLARE v_type VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.LedgerType'), 'GENERAL')));
    DECLARE v_gid VARCHAR(20);
    DECLARE v_book VARCHAR(100);
    DECLARE v_msg VARCHAR(500);

    IF v_type = '' THEN
        SET v_type = 'GENERAL';
    END IF;

    -- A group code, or else a group name, to its code.
    IF v_op IN ('SAVE', 'ENSURE_HEAD') THEN
        SET v_gid = (SELECT Gid FROM tbl_Acc_Groups WHERE Gid = v_gid_in LIMIT 1);
        IF v_gid IS NULL THEN
            SET v_gid = (SELECT Gid FROM tbl_Acc_Groups WHERE Gname = v_gid_in LIMIT 1);
        END IF;
    END IF;

    IF v_op = 'SELECT' THEN
        SELECT l.AcCode, l.AcName, l.Gid, g.Gname, g.Gname AS GroupName, l.TradeName, l.LegalName,
               l.RegistrationStatus, l.TaxpayerType, l.Constitution, l.OpeningDr, l.OpeningCr, l.CreditDays,
               l.CreditPeriod, l.CreditLimit, l.Mobile, l.Phone, l.Email, l.GSTIN, l.PAN, l.Address1, l.Address2,
               l.Address3, l.Post, l.Pin, l.District, l.State, l.StateCode, l.LedgerType, l.BranchId, l.IsActive,
               l.IsLocked, l.TdsThreshold, l.TdsPercent, l.PassbookImage, l.IdProofImage
        FROM tbl_Acc_Ledgers l
        LEFT JOIN tbl_Acc_Groups g ON g.Gid = l.Gid
        ORDER BY l.AcName, l.AcCode;

        SELECT Gid, Gname, CONCAT(Gid, ' - ', Gname) AS DisplayName, ParentId, Category, Nature
        FROM tbl_Acc_Groups
        WHERE IsActive = 1
        ORDER BY SortOrder, Gid;

        SELECT l.AcCode, l.AcName, CONCAT(l.AcName, ' (', l.AcCode, ')') AS DisplayName, l.LedgerType, l.Gid,
               IFNULL(g.Gname, '') AS GroupName, l.Mobile
        FROM tbl_Acc_Ledgers l
        LEFT JOIN tbl_Acc_Groups g ON g.Gid = l.Gid
        WHERE l.IsActive = 1
        ORDER BY l.AcName, l.AcCode;

    ELSEIF v_op = 'SAVE' THEN
        IF v_code = '' THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Please enter a valid Account Code.';
        END IF;
        IF v_name = '' THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Please enter an Account Name.';
        END IF;
        IF v_gid IS NULL THEN
            SET v_msg = CONCAT('Account group ''', v_gid_in, ''' does not exist.');
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
        END IF;

        INSERT INTO tbl_Acc_Ledgers
            (AcCode, AcName, Gid, TradeName, LegalName, RegistrationStatus, TaxpayerType, Constitution, OpeningDr,
             OpeningCr, CreditDays, CreditPeriod, CreditLimit, Mobile, Email, GSTIN, PAN, Address1, Address2, Address3,
             Post, Pin, District, State, StateCode, LedgerType, IsActive, TdsThreshold, TdsPercent, PassbookImage,
             IdProofImage)
        VALUES
            (v_code, v_name, v_gid,
             TRIM(IFNULL(JSON_VALUE(p_data, '$.TradeName'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.LegalName'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.RegistrationStatus'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.TaxpayerType'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.Constitution'), '')),
             IFNULL(JSON_VALUE(p_data, '$.OpeningDr'), 0),
             IFNULL(JSON_VALUE(p_data, '$.OpeningCr'), 0),
             IFNULL(JSON_VALUE(p_data, '$.CreditDays'), 0),
             IFNULL(JSON_VALUE(p_data, '$.CreditPeriod'), 0),
             IFNULL(JSON_VALUE(p_data, '$.CreditLimit'), 0),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.Mobile'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.Email'), '')),
             UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.GSTIN'), ''))),
             UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.PAN'), ''))),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.Address1'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.Address2'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.Address3'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.Post'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.Pin'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.District'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.State'), '')),
             TRIM(IFNULL(JSON_VALUE(p_data, '$.StateCode'), '')),
             v_type,
             IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0),
             IFNULL(JSON_VALUE(p_data, '$.TdsThreshold'), 0),
             IFNULL(JSON_VALUE(p_data, '$.TdsPercent'), 0),
             JSON_VALUE(p_data, '$.PassbookImage'),
             JSON_VALUE(p_data, '$.IdProofImage'))
        ON DUPLICATE KEY UPDATE
            AcName = VALUES(AcName), Gid = VALUES(Gid), TradeName = VALUES(TradeName), LegalName = VALUES(LegalName),
            RegistrationStatus = VALUES(RegistrationStatus), TaxpayerType = VALUES(TaxpayerType),
            Constitution = VALUES(Constitution), OpeningDr = VALUES(OpeningDr), OpeningCr = VALUES(OpeningCr),
            CreditDays = VALUES(CreditDays), CreditPeriod = VALUES(CreditPeriod), CreditLimit = VALUES(CreditLimit),
            Mobile = VALUES(Mobile), Email = VALUES(Email), GSTIN = VALUES(GSTIN), PAN = VALUES(PAN),
            Address1 = VALUES(Address1), Address2 = VALUES(Address2), Address3 = VALUES(Address3), Post = VALUES(Post),
            Pin = VALUES(Pin), District = VALUES(District), State = VALUES(State), StateCode = VALUES(StateCode),
            LedgerType = VALUES(LedgerType), IsActive = VALUES(IsActive), TdsThreshold = VALUES(TdsThreshold),
            TdsPercent = VALUES(TdsPercent), PassbookImage = VALUES(PassbookImage), IdProofImage = VALUES(IdProofImage);

        -- A cash or bank ledger is a book the voucher screens pay from and into.
        IF v_type IN ('CASH', 'BANK') AND NOT EXISTS (SELECT 1 FROM tbl_Acc_Daybooks WHERE LinkedAcCode = v_code) THEN
            SET v_book = LEFT(v_name, 100);
            IF EXISTS (SELECT 1 FROM tbl_Acc_Daybooks WHERE DaybookName = v_book) THEN
                SET v_book = LEFT(CONCAT(v_name, ' - ', v_code), 100);
            END IF;
            INSERT IGNORE INTO tbl_Acc_Daybooks (DaybookName, DaybookType, LinkedAcCode, SortOrder, IsActive)
            VALUES (v_book, v_type, v_code, 10, 1);
        END IF;

        SELECT 'SUCCESS' AS Status, 'Account Ledger details saved successfully!' AS Message, v_code AS AcCode;

    ELSEIF v_op = 'DELETE' THEN
        IF EXISTS (SELECT 1 FROM tbl_Acc_Ledgers WHERE AcCode = v_code AND IsLocked = 1) THEN
            SET v_msg = CONCAT('Ledger ''', v_code, ''' is a protected system head and cannot be deleted.');
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
        END IF;
        IF EXISTS (SELECT 1 FROM tbl_Acc_Voucher_Lines WHERE AcCode = v_code) THEN
            SET v_msg = CONCAT('Ledger ''', v_code, ''' has postings and cannot be deleted.');
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
        END IF;
        DELETE FROM tbl_Acc_Daybooks
        WHERE LinkedAcCode = v_code
          AND NOT EXISTS (SELECT 1 FROM tbl_Acc_Vouchers v WHERE v.DaybookId = tbl_Acc_Daybooks.DaybookId);
        DELETE FROM tbl_Acc_Opening_Balances WHERE AcCode = v_code;
        DELETE FROM tbl_Acc_Ledgers WHERE AcCode = v_code;
        SELECT 'SUCCESS' AS Status, 'Account Ledger deleted successfully.' AS Message;

    ELSEIF v_op = 'ENSURE_HEAD' THEN
        IF v_code = '' OR v_name = '' THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'A ledger head needs a code and a name.';
        END IF;
        IF v_gid IS NULL THEN
            SET v_msg = CONCAT('Account group ''', v_gid_in, ''' does not exist.');
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = v_msg;
        END IF;
        INSERT IGNORE INTO tbl_Acc_Ledgers (AcCode, AcName, Gid, LedgerType, IsLocked)
        VALUES (v_code, v_name, v_gid, v_type,
                IF(IFNULL(JSON_VALUE(p_data, '$.IsLocked'), '0') IN ('1', 'true'), 1, 0));
        SELECT 'SUCCESS' AS Status, v_code AS AcCode;

    ELSEIF v_op = 'GET_BY_ID' THEN
        SELECT l.AcCode, l.AcName, l.Gid, l.TradeName, l.LegalName, l.Mobile, l.Phone, l.Email, l.GSTIN, l.PAN,
               l.Address1, l.Address2, l.Address3, l.Post, l.Pin, l.District, l.District AS City, l.State, l.StateCode,
               l.LedgerType, l.BranchId, l.CreditDays, l.CreditLimit, l.IsActive
        FROM tbl_Acc_Ledgers l
        WHERE l.AcCode = v_code;

    ELSEIF v_op = 'GET_BY_GSTIN' THEN
        SELECT AcCode, AcName, TradeName, LegalName, Address1, Address2, Post, District, State, StateCode, Pin, PAN
        FROM tbl_Acc_Ledgers
        WHERE GSTIN = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.GSTIN'), '')))
          AND GSTIN <> ''
        ORDER BY AcCode;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_AccLedger: unknown OpMode';
    END IF;
END$$
DELIMITER ;

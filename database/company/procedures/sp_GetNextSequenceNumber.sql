-- sp_GetNextSequenceNumber (company database), called with named parameters by SequenceManager:
-- hands out the next document number of a document type ("SALES", "ISSUE", "RECEIPT", ...) for a
-- branch code, financial year ("25-26") and prefix, each combination counting on its own from 1.
-- A document type written "PEEK:<type>" only previews: it returns the number the next real call
-- will hand out and consumes nothing. The number reads <prefix>/<branch code>/<year>/<0001>, blank
-- parts left out (e.g. "NGS/MMC/25-26/0001", or "NGS/25-26/0001" with no branch code).
-- The count is taken in one statement (no transaction of its own), so a save procedure may CALL it
-- inside its own transaction to number the document it writes.
DROP PROCEDURE IF EXISTS sp_GetNextSequenceNumber;
DELIMITER $$
CREATE PROCEDURE sp_GetNextSequenceNumber(
    IN p_DocType VARCHAR(60),
    IN p_BranchCode VARCHAR(20),
    IN p_FinYear VARCHAR(10),
    IN p_Prefix VARCHAR(20),
    OUT p_NextDocumentNo VARCHAR(100))
BEGIN
    DECLARE v_type VARCHAR(60) DEFAULT UPPER(TRIM(IFNULL(p_DocType, '')));
    DECLARE v_branch VARCHAR(20) DEFAULT TRIM(IFNULL(p_BranchCode, ''));
    DECLARE v_fy VARCHAR(10) DEFAULT TRIM(IFNULL(p_FinYear, ''));
    DECLARE v_prefix VARCHAR(20) DEFAULT TRIM(IFNULL(p_Prefix, ''));
    DECLARE v_peek TINYINT DEFAULT 0;
    DECLARE v_no INT DEFAULT 0;

    IF v_type LIKE 'PEEK:%' THEN
        SET v_peek = 1;
        SET v_type = TRIM(SUBSTRING(v_type, 6));
    END IF;
    IF v_type = '' THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_GetNextSequenceNumber: a document type is required.';
    END IF;

    IF v_peek = 1 THEN
        SELECT IFNULL(MAX(LastNo), 0) + 1 INTO v_no
        FROM tbl_Doc_Sequences
        WHERE DocType = v_type AND BranchCode = v_branch AND FinYear = v_fy AND Prefix = v_prefix;
    ELSE
        INSERT INTO tbl_Doc_Sequences (DocType, BranchCode, FinYear, Prefix, LastNo)
        VALUES (v_type, v_branch, v_fy, v_prefix, LAST_INSERT_ID(1))
        ON DUPLICATE KEY UPDATE LastNo = LAST_INSERT_ID(LastNo + 1);
        SET v_no = LAST_INSERT_ID();
    END IF;

    SET p_NextDocumentNo = CONCAT_WS('/', NULLIF(v_prefix, ''), NULLIF(v_branch, ''), NULLIF(v_fy, ''),
                                     LPAD(v_no, 4, '0'));
END$$
DELIMITER ;

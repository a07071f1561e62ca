-- sp_GetNextSequenceNumber (company database), called with named parameters by SequenceManager:
-- hands out the next document number of a document type ("SALES", "ISSUE", "RECEIPT", ...) for a
-- branch code, financial year ("25-26") and prefix, each combination counting on its own from 1.
-- A document type written "PEEK:<type>" only previews: it returns the number the next real call
-- will hand out and consumes nothing. A combination not used yet starts at 1, or for SALES / ISSUE
-- at the start number of the category whose prefix it is (BillPrefix: BillStartNo, RetailBillPrefix:
-- RetailStartNo, IssueVoucherPrefix: IssueStartNo). The number reads <prefix>/<branch code>/<year>/<0001>, blank
-- parts left out (e.g. "NGS/MMC/25-26/0001", or "NGS/25-26/0001" with no branch code).
-- The count is taken in one statement (no transaction of its own), so a save procedure may CALL it
-- inside its own transaction to number the document it writes.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_GetNextSequenceNumber(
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
    DECLARE v_start INT DEFAULT 1;
    DECLARE v_last INT DEFAULT NULL;

    IF v_type LIKE 'PEEK:%' THEN
        SET v_peek = 1;
        SET v_type = TRIM(SUBSTRING(v_type, 6));
    END IF;
    IF v_type = '' THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_GetNextSequenceNumber: a document type is required.';
    END IF;

    SELECT MAX(LastNo) INTO v_last
    FROM tbl_Doc_Sequences
    WHERE DocType = v_type AND BranchCode = v_branch AND FinYear = v_fy AND Prefix = v_prefix;
    IF v_last IS NULL AND v_prefix <> '' AND v_type IN ('SALES', 'ISSUE') THEN
        SELECT GREATEST(1, CAST(IFNULL(NULLIF(TRIM(x.StartNo), ''), '1') AS UNSIGNED)) INTO v_start
        FROM (SELECT c.CategoryId,
                     CASE WHEN v_type = 'SALES' AND TRIM(c.BillPrefix) = v_prefix THEN c.BillStartNo
                          WHEN v_type = 'SALES' AND TRIM(c.RetailBillPrefix) = v_prefix THEN c.RetailStartNo
                          WHEN v_type = 'ISSUE' AND TRIM(c.IssueVoucherPrefix) = v_prefix THEN c.IssueStartNo
                     END AS StartNo
              FROM tbl_Categories c) x
        WHERE x.StartNo IS NOT NULL
        ORDER BY x.CategoryId LIMIT 1;
    END IF;

    IF v_peek = 1 THEN
        SET v_no = IFNULL(v_last, v_start - 1) + 1;
    ELSE
        INSERT INTO tbl_Doc_Sequences (DocType, BranchCode, FinYear, Prefix, LastNo)
        VALUES (v_type, v_branch, v_fy, v_prefix, LAST_INSERT_ID(v_start))
        ON DUPLICATE KEY UPDATE LastNo = LAST_INSERT_ID(LastNo + 1);
        SET v_no = LAST_INSERT_ID();
    END IF;

    SET p_NextDocumentNo = CONCAT_WS('/', NULLIF(v_prefix, ''), NULLIF(v_branch, ''), NULLIF(v_fy, ''),
                                     LPAD(v_no, 4, '0'));
END$$
DELIMITER ;

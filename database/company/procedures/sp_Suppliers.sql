-- sp_Suppliers (company database): LOOKUP lists the supplier ledgers (code and name) the Refine
-- Charge Settings screen offers as refiners.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Suppliers(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));

    IF v_op = 'LOOKUP' THEN
        SELECT AcCode, AcName
        FROM tbl_Acc_Ledgers
        WHERE LedgerType = 'SUPPLIER' AND IsActive = 1
        ORDER BY AcName;
    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Suppliers: unknown OpMode';
    END IF;
END$$
DELIMITER ;

-- sp_StockOp_Save (company database, named parameters): saves the opening balance of register
-- p_RegisterID for financial year p_FinYear (starting year), replacing the one it had.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_StockOp_Save(IN p_FinYear INT, IN p_RegisterID INT, IN p_Grwt DECIMAL(14,3),
                                 IN p_Stwt DECIMAL(14,3), IN p_Dwt DECIMAL(14,3), IN p_Adwt DECIMAL(14,3),
                                 IN p_Ntwt24 DECIMAL(14,3), IN p_Ntwt22 DECIMAL(14,3), IN p_Ntwt18 DECIMAL(14,3),
                                 IN p_Amt DECIMAL(16,2))
BEGIN
    IF NOT EXISTS (SELECT 1 FROM tbl_Register_Master WHERE RegisterID = p_RegisterID) THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Register not found.';
    END IF;

    INSERT INTO tbl_Stock_Opening (FinYear, RegisterID, Grwt, Stwt, Dwt, Adwt, Ntwt24, Ntwt22, Ntwt18, Amt, UpdatedAt)
    VALUES (p_FinYear, p_RegisterID, IFNULL(p_Grwt, 0), IFNULL(p_Stwt, 0), IFNULL(p_Dwt, 0), IFNULL(p_Adwt, 0),
            IFNULL(p_Ntwt24, 0), IFNULL(p_Ntwt22, 0), IFNULL(p_Ntwt18, 0), IFNULL(p_Amt, 0), NOW())
    ON DUPLICATE KEY UPDATE
        Grwt = VALUES(Grwt), Stwt = VALUES(Stwt), Dwt = VALUES(Dwt), Adwt = VALUES(Adwt),
        Ntwt24 = VALUES(Ntwt24), Ntwt22 = VALUES(Ntwt22), Ntwt18 = VALUES(Ntwt18), Amt = VALUES(Amt),
        UpdatedAt = NOW();
END$$
DELIMITER ;

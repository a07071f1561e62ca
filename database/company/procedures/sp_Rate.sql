-- sp_Rate (company database): the Daily Rate screen.
--   SELECT      0 metals (MetalId, MetalName, BaseRate), 1 purities (PurityId, MetalId, MetalName,
--               PurityName, Karat, Fineness, Rate)
--   SAVE_RATES  Rates[] (ItemType, Id, MetalId, PurityId, Rate): a METAL row sets the metal's
--               BaseRate and, when PurityId names the metal's 99.5 purity (standard gold), that
--               purity's rate; PURITY and DERIVED_999 / DERIVED_9999 rows set the rate of purity
--               PurityId. Every row is also kept in DailyRates under today's date.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Rate(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_rates LONGTEXT DEFAULT JSON_EXTRACT(p_data, '$.Rates');

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        RESIGNAL;
    END;

    IF v_op = 'SELECT' THEN
        SELECT MetalId, MetalName, BaseRate FROM tbl_Metals ORDER BY MetalId;
        SELECT p.PurityId, p.MetalId, m.MetalName, p.PurityName, p.Karat, p.Fineness, p.Rate
        FROM tbl_Purities p
        LEFT JOIN tbl_Metals m ON m.MetalId = p.MetalId
        ORDER BY p.MetalId, p.Karat DESC, p.PurityId;

    ELSEIF v_op = 'SAVE_RATES' THEN
        START TRANSACTION;
        UPDATE tbl_Metals m
        JOIN JSON_TABLE(v_rates, '$[*]' COLUMNS (
                ItemType VARCHAR(20) PATH '$.ItemType',
                MetalId INT PATH '$.MetalId',
                Rate DECIMAL(14,2) PATH '$.Rate')) r
             ON r.MetalId = m.MetalId AND UPPER(r.ItemType) = 'METAL'
        SET m.BaseRate = IFNULL(r.Rate, 0);

        UPDATE tbl_Purities p
        JOIN JSON_TABLE(v_rates, '$[*]' COLUMNS (
                ItemType VARCHAR(20) PATH '$.ItemType',
                MetalId INT PATH '$.MetalId',
                PurityId INT PATH '$.PurityId',
                Rate DECIMAL(14,2) PATH '$.Rate')) r
             ON r.PurityId = p.PurityId AND r.PurityId > 0
        SET p.Rate = IFNULL(r.Rate, 0)
        WHERE (UPPER(r.ItemType) <> 'METAL' AND (IFNULL(r.MetalId, 0) = 0 OR r.MetalId = p.MetalId))
           OR (UPPER(r.ItemType) = 'METAL' AND r.MetalId = p.MetalId AND ABS(p.Karat - 99.5) < 0.1);

        INSERT INTO DailyRates (RateDate, ItemType, MetalId, PurityId, Rate)
        SELECT CURDATE(), UPPER(IFNULL(r.ItemType, '')), IFNULL(r.MetalId, 0), IFNULL(r.PurityId, 0), IFNULL(r.Rate, 0)
        FROM JSON_TABLE(v_rates, '$[*]' COLUMNS (
                ItemType VARCHAR(20) PATH '$.ItemType',
                MetalId INT PATH '$.MetalId',
                PurityId INT PATH '$.PurityId',
                Rate DECIMAL(14,2) PATH '$.Rate')) r
        ON DUPLICATE KEY UPDATE Rate = VALUES(Rate), SavedAt = NOW();
        COMMIT;
        SELECT 'SUCCESS' AS Status, 'Board rates saved.' AS Message;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Rate: unknown OpMode';
    END IF;
END$$
DELIMITER ;

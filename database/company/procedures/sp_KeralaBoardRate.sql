-- sp_KeralaBoardRate (company database): the association board-rate monitor of the Daily Rate screen
-- (AkgsmaRateService).
--   GET_SETTINGS    FeedUrl: the address of the rate feed, system setting BOARD_RATE_FEED_URL ('' when
--                   not set)
--   RECORD_FETCH    one fetch, successful or not: IsSuccess, ErrorMessage, PublishedDate (dd/MM/yyyy),
--                   FetchedAt (yyyy-MM-dd HH:mm:ss) and Rates[] (MetalType, Purity, RatePerGram)
--   GET_LIVE_RATES  0 LastSuccessfulFetchAt; 1 the rates of the last successful fetch (MetalType,
--                   Purity, RatePerGram, PublishedDateTime)
--   SAVE_APPROVAL   a confirmed set: ApprovedBy, BranchId, CompanyCode, Remarks and Rates[] (MetalType,
--                   Purity, DisplayName, PublishedRate, CurrentErpRate)
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_KeralaBoardRate(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_rates LONGTEXT DEFAULT JSON_EXTRACT(p_data, '$.Rates');
    DECLARE v_text VARCHAR(100);
    DECLARE v_published DATETIME DEFAULT NULL;
    DECLARE v_fetched DATETIME DEFAULT NULL;
    DECLARE v_id BIGINT;

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        RESIGNAL;
    END;

    IF v_op = 'GET_SETTINGS' THEN
        SELECT IFNULL((SELECT TRIM(SettingValue) FROM tbl_System_Settings WHERE SettingKey = 'BOARD_RATE_FEED_URL'), '')
               AS FeedUrl;

    ELSEIF v_op = 'RECORD_FETCH' THEN
        SET v_text = TRIM(IFNULL(JSON_VALUE(p_data, '$.PublishedDate'), ''));
        IF v_text REGEXP '^[0-9]{1,2}/[0-9]{1,2}/[0-9]{4}$' THEN
            SET v_published = STR_TO_DATE(v_text, '%d/%m/%Y');
        END IF;
        IF TRIM(IFNULL(JSON_VALUE(p_data, '$.FetchedAt'), '')) REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}( [0-9]{2}:[0-9]{2}(:[0-9]{2})?)?$' THEN
            SET v_fetched = CAST(TRIM(JSON_VALUE(p_data, '$.FetchedAt')) AS DATETIME);
        END IF;
        START TRANSACTION;
        INSERT INTO tbl_Board_Rate_Fetches (FetchedAt, IsSuccess, ErrorMessage, PublishedDate, PublishedDateTime)
        VALUES (IFNULL(v_fetched, NOW()),
                IF(IFNULL(JSON_VALUE(p_data, '$.IsSuccess'), '0') IN ('1', 'true'), 1, 0),
                LEFT(IFNULL(JSON_VALUE(p_data, '$.ErrorMessage'), ''), 1000), LEFT(v_text, 20), v_published);
        SET v_id = LAST_INSERT_ID();
        INSERT INTO tbl_Board_Rate_Fetch_Rates (FetchId, SlNo, MetalType, Purity, RatePerGram)
        SELECT v_id, r.rn, UPPER(TRIM(IFNULL(r.MetalType, ''))), TRIM(IFNULL(r.Purity, '')), IFNULL(r.RatePerGram, 0)
        FROM JSON_TABLE(v_rates, '$[*]' COLUMNS (
                rn FOR ORDINALITY,
                MetalType VARCHAR(20) PATH '$.MetalType',
                Purity VARCHAR(20) PATH '$.Purity',
                RatePerGram DECIMAL(14,2) PATH '$.RatePerGram')) r;
        COMMIT;
        SELECT v_id AS FetchId, 'SUCCESS' AS Status, 'Fetch recorded.' AS Message;

    ELSEIF v_op = 'GET_LIVE_RATES' THEN
        SELECT MAX(FetchedAt) AS LastSuccessfulFetchAt FROM tbl_Board_Rate_Fetches WHERE IsSuccess = 1;
        SELECT FetchId INTO v_id FROM tbl_Board_Rate_Fetches WHERE IsSuccess = 1 ORDER BY FetchedAt DESC, FetchId DESC LIMIT 1;
        SELECT r.MetalType, r.Purity, r.RatePerGram, IFNULL(f.PublishedDateTime, DATE(f.FetchedAt)) AS PublishedDateTime
        FROM tbl_Board_Rate_Fetch_Rates r
        JOIN tbl_Board_Rate_Fetches f ON f.FetchId = r.FetchId
        WHERE r.FetchId = IFNULL(v_id, 0)
        ORDER BY r.SlNo;

    ELSEIF v_op = 'SAVE_APPROVAL' THEN
        START TRANSACTION;
        INSERT INTO tbl_Board_Rate_Approvals (ApprovedBy, BranchId, CompanyCode, Remarks)
        VALUES (LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.ApprovedBy'), '')), 100),
                IFNULL(JSON_VALUE(p_data, '$.BranchId'), 1),
                LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.CompanyCode'), '')), 50),
                LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.Remarks'), '')), 500));
        SET v_id = LAST_INSERT_ID();
        INSERT INTO tbl_Board_Rate_Approval_Rates (ApprovalId, SlNo, MetalType, Purity, DisplayName, PublishedRate, CurrentErpRate)
        SELECT v_id, r.rn, UPPER(TRIM(IFNULL(r.MetalType, ''))), TRIM(IFNULL(r.Purity, '')), TRIM(IFNULL(r.DisplayName, '')),
               IFNULL(r.PublishedRate, 0), IFNULL(r.CurrentErpRate, 0)
        FROM JSON_TABLE(v_rates, '$[*]' COLUMNS (
                rn FOR ORDINALITY,
                MetalType VARCHAR(20) PATH '$.MetalType',
                Purity VARCHAR(20) PATH '$.Purity',
                DisplayName VARCHAR(100) PATH '$.DisplayName',
                PublishedRate DECIMAL(14,2) PATH '$.PublishedRate',
                CurrentErpRate DECIMAL(14,2) PATH '$.CurrentErpRate')) r;
        COMMIT;
        SELECT v_id AS ApprovalId, 'SUCCESS' AS Status, 'Board rates approved.' AS Message;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_KeralaBoardRate: unknown OpMode';
    END IF;
END$$
DELIMITER ;

-- The part of sp_generalQuries that runs in `common` (DataCache.RefreshUsers:
-- ExecuteGeneralQueries("COMMON", "GET_USERS")). One JSON p_data with OpMode.
--   GET_USERS -> UserId, UserName, UserRole, IsActive, CreatedAt
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_generalQuries(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(COALESCE(JSON_VALUE(p_data, '$.OpMode'), ''));

    IF v_op = 'GET_USERS' THEN
        SELECT UserId, UserName, UserRole, IsActive, CreatedAt
          FROM users
         ORDER BY UserName;
    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_generalQuries (common): unknown OpMode.';
    END IF;
END$$
DELIMITER ;

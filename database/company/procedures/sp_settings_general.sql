-- sp_settings_general (company database): the users list of the General Settings window
-- (GeneralSettingsViewModel: LoadUsers, SaveUser, DeleteUser). The users are the program's users in
-- `common`.users, the ones the sign-in checks and the global user cache (DataCache.RefreshUsers,
-- which the window refreshes after each change) lists. One JSON p_data with Target USER and OpMode:
--   SELECT_USERS  -> UserId, UserName, Password, UserRole, IsActive, CreatedAt, by user name.
--   SAVE_USER     UserId (0 = new user), UserName, Password (as typed), UserRole, IsActive (1/0)
--                 -> Status (SUCCESS / ERROR), Message, UserId. A new or changed password is stored
--                 as typed, with a new salt and PasswordHash = SHA-256 of (password & salt) as the
--                 sign-in checks it; the stored password sent back as listed leaves it as it is.
--                 A new user is given the company of this database. Refuses a blank user name or
--                 password, a name another user has, and a user that no longer exists.
--   DELETE_USER   UserId -> Status, Message. Refuses the super admin and a user that no longer
--                 exists.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_settings_general(IN p_data LONGTEXT)
BEGIN
    DECLARE v_target   VARCHAR(50)  DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Target'), '')));
    DECLARE v_op       VARCHAR(50)  DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_user_id  INT          DEFAULT IFNULL(JSON_VALUE(p_data, '$.UserId'), 0);
    DECLARE v_name     VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.UserName'), ''));
    DECLARE v_password VARCHAR(512) DEFAULT IFNULL(JSON_VALUE(p_data, '$.Password'), '');
    DECLARE v_role     VARCHAR(50)  DEFAULT IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.UserRole')), ''), 'ADMIN');
    DECLARE v_active   TINYINT      DEFAULT IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('0', 'false'), 0, 1);
    DECLARE v_salt     VARCHAR(64);

    IF v_target <> 'USER' THEN
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_general: unknown Target.';
    END IF;

    IF v_op = 'SELECT_USERS' THEN
        SELECT UserId, UserName, Password, UserRole, IsActive, CreatedAt
          FROM common.users
         ORDER BY UserName;

    ELSEIF v_op = 'SAVE_USER' THEN
        IF v_name = '' THEN
            SELECT 'ERROR' AS Status, 'Username is required.' AS Message, v_user_id AS UserId;
        ELSEIF TRIM(v_password) = '' THEN
            SELECT 'ERROR' AS Status, 'Password is required.' AS Message, v_user_id AS UserId;
        ELSEIF EXISTS (SELECT 1 FROM common.users WHERE UserName = v_name AND UserId <> v_user_id) THEN
            SELECT 'ERROR' AS Status, CONCAT('Username ''', v_name, ''' already exists.') AS Message, v_user_id AS UserId;
        ELSEIF v_user_id > 0 AND NOT EXISTS (SELECT 1 FROM common.users WHERE UserId = v_user_id) THEN
            SELECT 'ERROR' AS Status, 'The selected user no longer exists.' AS Message, v_user_id AS UserId;
        ELSE
            SET v_salt = LOWER(HEX(RANDOM_BYTES(8)));
            IF v_user_id > 0 THEN
                UPDATE common.users
                   SET UserName = v_name, UserRole = v_role, IsActive = v_active
                 WHERE UserId = v_user_id;
                UPDATE common.users
                   SET Password = v_password, PasswordSalt = v_salt,
                       PasswordHash = SHA2(CONCAT(v_password, v_salt), 256)
                 WHERE UserId = v_user_id AND Password <> v_password;
            ELSE
                INSERT INTO common.users (UserName, Password, PasswordHash, PasswordSalt, UserRole, IsActive)
                VALUES (v_name, v_password, SHA2(CONCAT(v_password, v_salt), 256), v_salt, v_role, v_active);
                SET v_user_id = LAST_INSERT_ID();
                INSERT IGNORE INTO common.user_companies (UserId, CompanyId)
                    SELECT v_user_id, CompanyId FROM common.companies WHERE DatabaseName = DATABASE();
            END IF;
            SELECT 'SUCCESS' AS Status, CONCAT('User ''', v_name, ''' saved successfully!') AS Message,
                   v_user_id AS UserId;
        END IF;

    ELSEIF v_op = 'DELETE_USER' THEN
        IF NOT EXISTS (SELECT 1 FROM common.users WHERE UserId = v_user_id) THEN
            SELECT 'ERROR' AS Status, 'The selected user no longer exists.' AS Message;
        ELSEIF EXISTS (SELECT 1 FROM common.users WHERE UserId = v_user_id
                        AND (UPPER(UserRole) IN ('SUPER', 'SUPER_ADMIN', 'SUPER ADMIN') OR UserName = 'Super')) THEN
            SELECT 'ERROR' AS Status, 'Default ''Super'' user cannot be deleted.' AS Message;
        ELSE
            DELETE FROM common.users WHERE UserId = v_user_id;
            SELECT 'SUCCESS' AS Status, 'User deleted.' AS Message;
        END IF;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_settings_general: unknown OpMode.';
    END IF;
END$$
DELIMITER ;

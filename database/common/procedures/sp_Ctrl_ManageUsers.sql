-- Users (User Management, User Profile, backup). Named parameters; every call sends the full
-- set. OpMode:
--   SELECT_USERS  -> every user: UserId, UserName, Password (ENC256 form), PasswordHash and
--                  PasswordSalt (My profile checks the current password against them),
--                  UserRole, IsActive, CreatedAt, the twelve CanAccess* flags, MenuPermissions,
--                  AssignedCompanyIds (csv of ids), AssignedCompaniesList (company names).
--   SAVE_USER     p_UserId (0 or below = new user), p_UserName, p_Password (ENC256 form),
--                  p_PasswordHash, p_PasswordSalt, p_UserRole, p_IsActive, p_CompanyIds (csv),
--                  the twelve p_Can* flags -> Status (SUCCESS / ERROR), Message, UserId.
--                  Refuses a blank or duplicate user name and a new user without password.
--   DELETE_USER   p_UserId -> Status, Message. Refuses the super admin.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Ctrl_ManageUsers(
    IN p_OpMode             VARCHAR(50),
    IN p_UserId             INT,
    IN p_UserName           VARCHAR(100),
    IN p_Password           VARCHAR(512),
    IN p_UserRole           VARCHAR(50),
    IN p_IsActive           TINYINT,
    IN p_CompanyIds         VARCHAR(2000),
    IN p_CanRetail          TINYINT,
    IN p_CanPurchase        TINYINT,
    IN p_CanSales           TINYINT,
    IN p_CanBarcode         TINYINT,
    IN p_CanNote            TINYINT,
    IN p_CanEInvoice        TINYINT,
    IN p_CanReports         TINYINT,
    IN p_CanAccounts        TINYINT,
    IN p_CanRefining        TINYINT,
    IN p_CanSettings        TINYINT,
    IN p_CanUserMgmt        TINYINT,
    IN p_CanGeneralSettings TINYINT,
    IN p_PasswordHash       VARCHAR(64),
    IN p_PasswordSalt       VARCHAR(64))
BEGIN
    DECLARE v_name     VARCHAR(100)  DEFAULT TRIM(COALESCE(p_UserName, ''));
    DECLARE v_role     VARCHAR(50)   DEFAULT COALESCE(NULLIF(TRIM(p_UserRole), ''), 'USER');
    DECLARE v_ids      VARCHAR(2000) DEFAULT REPLACE(COALESCE(p_CompanyIds, ''), ' ', '');
    DECLARE v_has_pass TINYINT       DEFAULT COALESCE(p_Password, '') <> '' AND COALESCE(p_PasswordHash, '') <> '';
    DECLARE v_user_id  INT           DEFAULT COALESCE(p_UserId, 0);

    IF p_OpMode = 'SELECT_USERS' THEN
        SELECT u.UserId, u.UserName, u.Password, u.PasswordHash, u.PasswordSalt, u.UserRole, u.IsActive, u.CreatedAt,
               u.CanAccessRetail, u.CanAccessPurchase, u.CanAccessIssueSales, u.CanAccessBarcoding,
               u.CanAccessCreditDebitNote, u.CanAccessEInvoiceEWaybill, u.CanAccessReports, u.CanAccessAccounts,
               u.CanAccessRefining, u.CanAccessSettings, u.CanAccessUserManagement, u.CanAccessGeneralSettings,
               u.MenuPermissions,
               (SELECT GROUP_CONCAT(c.CompanyId ORDER BY c.CompanyName SEPARATOR ',')
                  FROM user_companies uc JOIN companies c ON c.CompanyId = uc.CompanyId
                 WHERE uc.UserId = u.UserId) AS AssignedCompanyIds,
               (SELECT GROUP_CONCAT(c.CompanyName ORDER BY c.CompanyName SEPARATOR ', ')
                  FROM user_companies uc JOIN companies c ON c.CompanyId = uc.CompanyId
                 WHERE uc.UserId = u.UserId) AS AssignedCompaniesList
          FROM users u
         ORDER BY u.UserName;

    ELSEIF p_OpMode = 'SAVE_USER' THEN
        IF v_name = '' THEN
            SELECT 'ERROR' AS Status, 'Username is required.' AS Message, v_user_id AS UserId;
        ELSEIF EXISTS (SELECT 1 FROM users WHERE UserName = v_name AND UserId <> v_user_id) THEN
            SELECT 'ERROR' AS Status, CONCAT('Username ''', v_name, ''' already exists.') AS Message, v_user_id AS UserId;
        ELSEIF v_user_id > 0 AND NOT EXISTS (SELECT 1 FROM users WHERE UserId = v_user_id) THEN
            SELECT 'ERROR' AS Status, 'The selected user no longer exists.' AS Message, v_user_id AS UserId;
        ELSEIF v_user_id <= 0 AND v_has_pass = 0 THEN
            SELECT 'ERROR' AS Status, 'Password is required.' AS Message, v_user_id AS UserId;
        ELSE
            IF v_user_id > 0 THEN
                UPDATE users
                   SET UserName = v_name, UserRole = v_role, IsActive = p_IsActive,
                       CanAccessRetail = p_CanRetail, CanAccessPurchase = p_CanPurchase,
                       CanAccessIssueSales = p_CanSales, CanAccessBarcoding = p_CanBarcode,
                       CanAccessCreditDebitNote = p_CanNote, CanAccessEInvoiceEWaybill = p_CanEInvoice,
                       CanAccessReports = p_CanReports, CanAccessAccounts = p_CanAccounts,
                       CanAccessRefining = p_CanRefining, CanAccessSettings = p_CanSettings,
                       CanAccessUserManagement = p_CanUserMgmt, CanAccessGeneralSettings = p_CanGeneralSettings
                 WHERE UserId = v_user_id;
                IF v_has_pass = 1 THEN
                    UPDATE users SET Password = p_Password, PasswordHash = p_PasswordHash,
                                     PasswordSalt = COALESCE(p_PasswordSalt, '')
                     WHERE UserId = v_user_id;
                END IF;
            ELSE
                INSERT INTO users (UserName, Password, PasswordHash, PasswordSalt, UserRole, IsActive,
                       CanAccessRetail, CanAccessPurchase, CanAccessIssueSales, CanAccessBarcoding,
                       CanAccessCreditDebitNote, CanAccessEInvoiceEWaybill, CanAccessReports, CanAccessAccounts,
                       CanAccessRefining, CanAccessSettings, CanAccessUserManagement, CanAccessGeneralSettings)
                VALUES (v_name, p_Password, p_PasswordHash, COALESCE(p_PasswordSalt, ''), v_role, p_IsActive,
                        p_CanRetail, p_CanPurchase, p_CanSales, p_CanBarcode, p_CanNote, p_CanEInvoice,
                        p_CanReports, p_CanAccounts, p_CanRefining, p_CanSettings, p_CanUserMgmt,
                        p_CanGeneralSettings);
                SET v_user_id = LAST_INSERT_ID();
            END IF;

            DELETE FROM user_companies WHERE UserId = v_user_id;
            INSERT INTO user_companies (UserId, CompanyId)
                SELECT v_user_id, CompanyId FROM companies WHERE FIND_IN_SET(CompanyId, v_ids);

            SELECT 'SUCCESS' AS Status, CONCAT('User ''', v_name, ''' saved successfully.') AS Message,
                   v_user_id AS UserId;
        END IF;

    ELSEIF p_OpMode = 'DELETE_USER' THEN
        IF NOT EXISTS (SELECT 1 FROM users WHERE UserId = v_user_id) THEN
            SELECT 'ERROR' AS Status, 'The selected user no longer exists.' AS Message;
        ELSEIF EXISTS (SELECT 1 FROM users WHERE UserId = v_user_id
                        AND (UPPER(UserRole) IN ('SUPER', 'SUPER_ADMIN', 'SUPER ADMIN') OR UserName = 'Super')) THEN
            SELECT 'ERROR' AS Status, 'The Super Admin account cannot be deleted.' AS Message;
        ELSE
            DELETE FROM users WHERE UserId = v_user_id;
            SELECT 'SUCCESS' AS Status, 'User deleted.' AS Message;
        END IF;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Ctrl_ManageUsers: unknown OpMode.';
    END IF;
END$$
DELIMITER ;

-- Login check (LoginWindow): named parameters p_UserName, p_Password (as typed), p_DeviceId,
-- p_DeviceKeyHash. Returns one row whose AuthStatus is SUCCESS (with the user's columns),
-- DEVICE_NOT_REGISTERED, DEVICE_KEY_MISMATCH, DEVICE_NO_COMPANY, INVALID_USER, INVALID_PASSWORD
-- or INACTIVE_USER. The device gate comes first: the PC must be registered with the same key
-- hash, be active, and hold at least one active company within that company's MaxNodes.
-- The one exception is the first super-admin PC of a fresh install (no active PC with a company
-- yet): once its challenge has been signed (sp_Ctrl_ManageNodes VERIFY_CHALLENGE), a correct
-- super-admin sign-in activates it and assigns it every active company.
-- The password is checked against PasswordHash = SHA-256 hex of (password & PasswordSalt).
-- Every attempt is written to node_login_history.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Ctrl_Authenticate(
    IN p_UserName      VARCHAR(100),
    IN p_Password      VARCHAR(255),
    IN p_DeviceId      VARCHAR(100),
    IN p_DeviceKeyHash VARCHAR(128))
BEGIN
    DECLARE v_status        VARCHAR(50)  DEFAULT '';
    DECLARE v_node_id       INT          DEFAULT NULL;
    DECLARE v_node_name     VARCHAR(200) DEFAULT NULL;
    DECLARE v_node_key      VARCHAR(128) DEFAULT NULL;
    DECLARE v_node_active   TINYINT      DEFAULT 0;
    DECLARE v_node_verified TINYINT      DEFAULT 0;
    DECLARE v_open          TINYINT      DEFAULT 0;
    DECLARE v_user_id       INT          DEFAULT NULL;
    DECLARE v_user_role     VARCHAR(50)  DEFAULT '';
    DECLARE v_user_active   TINYINT      DEFAULT 0;
    DECLARE v_hash          VARCHAR(64)  DEFAULT '';
    DECLARE v_salt          VARCHAR(64)  DEFAULT '';
    DECLARE v_companies     VARCHAR(1000) DEFAULT NULL;
    DECLARE CONTINUE HANDLER FOR NOT FOUND BEGIN END;

    SELECT NodeID, DeviceName, DeviceKeyHash, IsActive, ChallengeVerified
      INTO v_node_id, v_node_name, v_node_key, v_node_active, v_node_verified
      FROM nodes WHERE DeviceID = p_DeviceId LIMIT 1;

    -- No active PC holds a company yet: a fresh install.
    SET v_open = NOT EXISTS (SELECT 1 FROM nodes n JOIN node_companies nc ON nc.NodeID = n.NodeID
                             WHERE n.IsActive = 1);

    IF v_node_id IS NULL THEN
        SET v_status = 'DEVICE_NOT_REGISTERED';
    ELSEIF COALESCE(v_node_key, '') = '' OR p_DeviceKeyHash IS NULL OR v_node_key <> p_DeviceKeyHash THEN
        SET v_status = 'DEVICE_KEY_MISMATCH';
    ELSEIF v_node_active = 0 AND NOT (v_node_verified = 1 AND v_open = 1) THEN
        SET v_status = 'DEVICE_NOT_REGISTERED';
    ELSE
        SELECT UserId, UserRole, IsActive, PasswordHash, PasswordSalt
          INTO v_user_id, v_user_role, v_user_active, v_hash, v_salt
          FROM users WHERE UserName = p_UserName LIMIT 1;

        IF v_user_id IS NULL THEN
            SET v_status = 'INVALID_USER';
        ELSEIF v_hash = '' OR v_hash <> SHA2(CONCAT(COALESCE(p_Password, ''), v_salt), 256) THEN
            SET v_status = 'INVALID_PASSWORD';
        ELSEIF v_user_active = 0 THEN
            SET v_status = 'INACTIVE_USER';
        ELSEIF v_node_active = 0 THEN
            -- The signed first PC of a fresh install: only a super admin activates it.
            IF UPPER(v_user_role) IN ('SUPER', 'SUPER_ADMIN', 'SUPER ADMIN') THEN
                UPDATE nodes SET IsActive = 1, ChallengeVerified = 0 WHERE NodeID = v_node_id;
                INSERT IGNORE INTO node_companies (NodeID, CompanyId)
                    SELECT v_node_id, CompanyId FROM companies WHERE IsActive = 1 AND MaxNodes >= 1;
                SET v_node_active = 1;
            ELSE
                SET v_status = 'DEVICE_NOT_REGISTERED';
            END IF;
        END IF;

        IF v_status = '' THEN
            -- Active companies of this PC in which it is within the licence: fewer than MaxNodes
            -- active PCs registered before it hold the company.
            SELECT GROUP_CONCAT(c.CompanyName ORDER BY c.CompanyName SEPARATOR ', ')
              INTO v_companies
              FROM node_companies nc
              JOIN companies c ON c.CompanyId = nc.CompanyId AND c.IsActive = 1
             WHERE nc.NodeID = v_node_id
               AND (SELECT COUNT(*) FROM node_companies o JOIN nodes n ON n.NodeID = o.NodeID
                     WHERE o.CompanyId = c.CompanyId AND n.IsActive = 1 AND o.NodeID < v_node_id) < c.MaxNodes;

            IF v_companies IS NULL THEN
                SET v_status = 'DEVICE_NO_COMPANY';
            ELSE
                SET v_status = 'SUCCESS';
                UPDATE nodes SET LastLogin = NOW() WHERE NodeID = v_node_id;
            END IF;
        END IF;
    END IF;

    INSERT INTO node_login_history (NodeID, DeviceID, DeviceName, UserName, CompanyName, AuthStatus)
    VALUES (v_node_id, p_DeviceId, v_node_name, p_UserName, v_companies, v_status);

    IF v_status = 'SUCCESS' THEN
        SELECT 'SUCCESS' AS AuthStatus, UserId, UserName, UserRole, IsActive,
               CanAccessRetail, CanAccessPurchase, CanAccessIssueSales, CanAccessBarcoding,
               CanAccessCreditDebitNote, CanAccessEInvoiceEWaybill, CanAccessReports, CanAccessAccounts,
               CanAccessRefining, CanAccessSettings, CanAccessUserManagement, CanAccessGeneralSettings,
               MenuPermissions
          FROM users WHERE UserId = v_user_id;
    ELSE
        SELECT v_status AS AuthStatus;
    END IF;
END$$
DELIMITER ;

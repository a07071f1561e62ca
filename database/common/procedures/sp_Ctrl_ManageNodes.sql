-- Registered PCs (nodes) and the per-company PC licence (MaxNodes). Called through
-- DeviceIdentityService.CallManageNodesSp / EnsureDeviceRegistered / SignChallenge with one JSON
-- p_data (keys as the callers write them), in the `common` database. OpMode:
--   REGISTER_DEVICE   DeviceId, DeviceName, DeviceKeyHash, IsBootstrap -> NodeID, DeviceID,
--                     DeviceName, IsActive, ChallengeNonce. An unknown PC is recorded inactive
--                     and unassigned; a PC entered by an administrator without a key takes this
--                     key hash; a different key is never overwritten. With IsBootstrap on a fresh
--                     install (no active PC holds a company) a ChallengeNonce is issued.
--   VERIFY_CHALLENGE  DeviceId, DeviceKeyHash, ChallengeNonce, Signature -> Status, Message.
--                     Signature = lower-case hex SHA-256 of (ChallengeNonce & DeviceKeyHash).
--                     A good signature marks the PC so that the next correct super-admin sign-in
--                     activates it (sp_Ctrl_Authenticate). The nonce is used once.
--   GET_COMPANY_LICENCES -> CompanyId, CompanyCode, CompanyName, MaxNodes, ActiveNodesCount,
--                     AvailableNodesCount.
--   GET_NODES         -> NodeID, DeviceID, DeviceName, IsActive, RegisteredDate, LastLogin,
--                     DaysSinceLastLogin, AssignedCompanyIds, AssignedCompaniesList (codes),
--                     AssignedCompanyNames.
--   SAVE_NODE         NodeId, DeviceId, DeviceName, IsActive, CompanyIds (csv) -> Status, Message,
--                     NodeID. NodeId 0 with a known DeviceId updates that PC. An active PC needs a
--                     company, and may not take a company past its MaxNodes (Status FAILED).
--   DELETE_NODE       NodeId -> Status, Message.
--   UPDATE_COMPANY_MAX_NODES CompanyId, MaxNodes -> Status, Message. At least 1, and not below
--                     the company's active PCs.
--   GET_NODE_HISTORY  NodeId (0 = all PCs, latest 500) -> HistoryID, NodeID, DeviceID, DeviceName,
--                     UserName, CompanyName, LoginTime, AuthStatus.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Ctrl_ManageNodes(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op          VARCHAR(50)  DEFAULT UPPER(COALESCE(JSON_VALUE(p_data, '$.OpMode'), ''));
    DECLARE v_node_id     INT          DEFAULT COALESCE(JSON_VALUE(p_data, '$.NodeId'), 0);
    DECLARE v_device_id   VARCHAR(100) DEFAULT TRIM(COALESCE(JSON_VALUE(p_data, '$.DeviceId'), ''));
    DECLARE v_device_name VARCHAR(200) DEFAULT TRIM(COALESCE(JSON_VALUE(p_data, '$.DeviceName'), ''));
    DECLARE v_key_hash    VARCHAR(128) DEFAULT TRIM(COALESCE(JSON_VALUE(p_data, '$.DeviceKeyHash'), ''));
    DECLARE v_is_active   TINYINT      DEFAULT IF(LOWER(COALESCE(JSON_VALUE(p_data, '$.IsActive'), '0')) IN ('1', 'true'), 1, 0);
    DECLARE v_bootstrap   TINYINT      DEFAULT IF(LOWER(COALESCE(JSON_VALUE(p_data, '$.IsBootstrap'), '0')) IN ('1', 'true'), 1, 0);
    DECLARE v_company_ids VARCHAR(2000) DEFAULT REPLACE(COALESCE(JSON_VALUE(p_data, '$.CompanyIds'), ''), ' ', '');
    DECLARE v_company_id  INT          DEFAULT COALESCE(JSON_VALUE(p_data, '$.CompanyId'), 0);
    DECLARE v_max_nodes   INT          DEFAULT COALESCE(JSON_VALUE(p_data, '$.MaxNodes'), 0);
    DECLARE v_nonce       VARCHAR(64)  DEFAULT NULL;
    DECLARE v_stored_key  VARCHAR(128) DEFAULT NULL;
    DECLARE v_other_id    INT          DEFAULT NULL;
    DECLARE v_active      INT          DEFAULT 0;
    DECLARE v_full        VARCHAR(1000) DEFAULT NULL;
    DECLARE CONTINUE HANDLER FOR NOT FOUND BEGIN END;

    IF v_op = 'REGISTER_DEVICE' THEN
        IF v_device_id = '' THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'DeviceId is required.';
        END IF;
        INSERT INTO nodes (DeviceID, DeviceName, DeviceKeyHash, IsActive)
        SELECT v_device_id, v_device_name, NULLIF(v_key_hash, ''), 0 FROM DUAL
         WHERE NOT EXISTS (SELECT 1 FROM nodes WHERE DeviceID = v_device_id);
        UPDATE nodes SET DeviceKeyHash = v_key_hash
         WHERE DeviceID = v_device_id AND COALESCE(DeviceKeyHash, '') = '' AND v_key_hash <> '';
        UPDATE nodes SET DeviceName = v_device_name
         WHERE DeviceID = v_device_id AND DeviceName = '' AND v_device_name <> '';

        IF v_bootstrap = 1
           AND EXISTS (SELECT 1 FROM nodes WHERE DeviceID = v_device_id AND IsActive = 0
                        AND DeviceKeyHash = v_key_hash AND v_key_hash <> '')
           AND NOT EXISTS (SELECT 1 FROM nodes n JOIN node_companies nc ON nc.NodeID = n.NodeID
                            WHERE n.IsActive = 1) THEN
            UPDATE nodes SET ChallengeNonce = SHA2(UUID(), 256), ChallengeVerified = 0
             WHERE DeviceID = v_device_id;
        END IF;

        SELECT NodeID, DeviceID, DeviceName, IsActive, ChallengeNonce
          FROM nodes WHERE DeviceID = v_device_id;

    ELSEIF v_op = 'VERIFY_CHALLENGE' THEN
        SELECT NodeID, ChallengeNonce, DeviceKeyHash INTO v_node_id, v_nonce, v_stored_key
          FROM nodes WHERE DeviceID = v_device_id LIMIT 1;
        IF v_nonce IS NOT NULL
           AND v_stored_key = v_key_hash AND v_key_hash <> ''
           AND JSON_VALUE(p_data, '$.ChallengeNonce') = v_nonce
           AND LOWER(COALESCE(JSON_VALUE(p_data, '$.Signature'), '')) = SHA2(CONCAT(v_nonce, v_stored_key), 256) THEN
            UPDATE nodes SET ChallengeNonce = NULL, ChallengeVerified = 1 WHERE NodeID = v_node_id;
            SELECT 'SUCCESS' AS Status, 'Device challenge verified.' AS Message;
        ELSE
            UPDATE nodes SET ChallengeNonce = NULL, ChallengeVerified = 0 WHERE DeviceID = v_device_id;
            SELECT 'FAILED' AS Status, 'Device challenge could not be verified.' AS Message;
        END IF;

    ELSEIF v_op = 'GET_COMPANY_LICENCES' THEN
        SELECT c.CompanyId, c.CompanyCode, c.CompanyName, c.MaxNodes,
               COUNT(n.NodeID) AS ActiveNodesCount,
               GREATEST(c.MaxNodes - COUNT(n.NodeID), 0) AS AvailableNodesCount
          FROM companies c
          LEFT JOIN node_companies nc ON nc.CompanyId = c.CompanyId
          LEFT JOIN nodes n ON n.NodeID = nc.NodeID AND n.IsActive = 1
         GROUP BY c.CompanyId, c.CompanyCode, c.CompanyName, c.MaxNodes
         ORDER BY c.CompanyName;

    ELSEIF v_op = 'GET_NODES' THEN
        SELECT n.NodeID, n.DeviceID, n.DeviceName, n.IsActive, n.RegisteredDate, n.LastLogin,
               DATEDIFF(NOW(), n.LastLogin) AS DaysSinceLastLogin,
               GROUP_CONCAT(c.CompanyId ORDER BY c.CompanyName SEPARATOR ',') AS AssignedCompanyIds,
               GROUP_CONCAT(c.CompanyCode ORDER BY c.CompanyName SEPARATOR ', ') AS AssignedCompaniesList,
               GROUP_CONCAT(c.CompanyName ORDER BY c.CompanyName SEPARATOR ', ') AS AssignedCompanyNames
          FROM nodes n
          LEFT JOIN node_companies nc ON nc.NodeID = n.NodeID
          LEFT JOIN companies c ON c.CompanyId = nc.CompanyId
         GROUP BY n.NodeID, n.DeviceID, n.DeviceName, n.IsActive, n.RegisteredDate, n.LastLogin
         ORDER BY n.NodeID;

    ELSEIF v_op = 'SAVE_NODE' THEN
        SET v_device_id = UPPER(v_device_id);
        SELECT NodeID INTO v_other_id FROM nodes WHERE DeviceID = v_device_id LIMIT 1;

        IF v_device_id = '' THEN
            SELECT 'FAILED' AS Status, 'DeviceID is required.' AS Message, v_node_id AS NodeID;
        ELSEIF v_node_id > 0 AND NOT EXISTS (SELECT 1 FROM nodes WHERE NodeID = v_node_id) THEN
            SELECT 'FAILED' AS Status, 'The selected device no longer exists.' AS Message, v_node_id AS NodeID;
        ELSEIF v_node_id > 0 AND v_other_id IS NOT NULL AND v_other_id <> v_node_id THEN
            SELECT 'FAILED' AS Status, CONCAT('DeviceID ', v_device_id, ' is already registered to another PC.') AS Message,
                   v_node_id AS NodeID;
        ELSEIF v_is_active = 1 AND NOT EXISTS (SELECT 1 FROM companies WHERE FIND_IN_SET(CompanyId, v_company_ids)) THEN
            SELECT 'FAILED' AS Status, 'Please assign at least one company before activating this PC.' AS Message,
                   v_node_id AS NodeID;
        ELSE
            IF v_node_id <= 0 THEN
                SET v_node_id = COALESCE(v_other_id, 0);
            END IF;

            -- Companies this PC would push past their licence.
            IF v_is_active = 1 THEN
                SELECT GROUP_CONCAT(CONCAT(c.CompanyName, ' (', c.MaxNodes, ')') ORDER BY c.CompanyName SEPARATOR ', ')
                  INTO v_full
                  FROM companies c
                 WHERE FIND_IN_SET(c.CompanyId, v_company_ids)
                   AND (SELECT COUNT(*) FROM node_companies o JOIN nodes x ON x.NodeID = o.NodeID
                         WHERE o.CompanyId = c.CompanyId AND x.IsActive = 1 AND o.NodeID <> v_node_id) >= c.MaxNodes;
            END IF;

            IF v_full IS NOT NULL THEN
                SELECT 'FAILED' AS Status,
                       CONCAT('Licence limit reached: no active PC slot left for ', v_full,
                              '. Raise the limit or deactivate another PC first.') AS Message,
                       v_node_id AS NodeID;
            ELSE
                IF v_node_id > 0 THEN
                    UPDATE nodes SET DeviceID = v_device_id, DeviceName = v_device_name, IsActive = v_is_active
                     WHERE NodeID = v_node_id;
                ELSE
                    INSERT INTO nodes (DeviceID, DeviceName, IsActive) VALUES (v_device_id, v_device_name, v_is_active);
                    SET v_node_id = LAST_INSERT_ID();
                END IF;
                DELETE FROM node_companies WHERE NodeID = v_node_id;
                INSERT INTO node_companies (NodeID, CompanyId)
                    SELECT v_node_id, CompanyId FROM companies WHERE FIND_IN_SET(CompanyId, v_company_ids);
                SELECT 'SUCCESS' AS Status, CONCAT('Device ', v_device_id, ' saved.') AS Message, v_node_id AS NodeID;
            END IF;
        END IF;

    ELSEIF v_op = 'DELETE_NODE' THEN
        SELECT DeviceID INTO v_device_id FROM nodes WHERE NodeID = v_node_id LIMIT 1;
        IF NOT EXISTS (SELECT 1 FROM nodes WHERE NodeID = v_node_id) THEN
            SELECT 'FAILED' AS Status, 'The selected device no longer exists.' AS Message;
        ELSE
            DELETE FROM nodes WHERE NodeID = v_node_id;
            SELECT 'SUCCESS' AS Status, CONCAT('Device ', v_device_id, ' removed.') AS Message;
        END IF;

    ELSEIF v_op = 'UPDATE_COMPANY_MAX_NODES' THEN
        SELECT COUNT(*) INTO v_active
          FROM node_companies nc JOIN nodes n ON n.NodeID = nc.NodeID AND n.IsActive = 1
         WHERE nc.CompanyId = v_company_id;
        IF NOT EXISTS (SELECT 1 FROM companies WHERE CompanyId = v_company_id) THEN
            SELECT 'FAILED' AS Status, 'Company not found.' AS Message;
        ELSEIF v_max_nodes < 1 THEN
            SELECT 'FAILED' AS Status, 'The limit must be at least 1.' AS Message;
        ELSEIF v_max_nodes < v_active THEN
            SELECT 'FAILED' AS Status,
                   CONCAT(v_active, ' PCs are active for this company; deactivate some before lowering the limit.') AS Message;
        ELSE
            UPDATE companies SET MaxNodes = v_max_nodes WHERE CompanyId = v_company_id;
            SELECT 'SUCCESS' AS Status, 'Licence limit updated.' AS Message;
        END IF;

    ELSEIF v_op = 'GET_NODE_HISTORY' THEN
        SELECT HistoryID, NodeID, DeviceID, DeviceName, UserName, CompanyName, LoginTime, AuthStatus
          FROM node_login_history
         WHERE v_node_id <= 0 OR NodeID = v_node_id
         ORDER BY LoginTime DESC, HistoryID DESC
         LIMIT 500;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Ctrl_ManageNodes: unknown OpMode.';
    END IF;
END$$
DELIMITER ;

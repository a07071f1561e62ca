-- Company registry (Company Management, Print Template Settings). Named parameters; every call
-- sends the same eleven. OpMode:
--   GET_COMPANIES   -> CompanyId, CompanyCode, CompanyName, DatabaseName, IsActive, CreatedAt,
--                      SessionsList, CurrentSessionName, AssignedUsersCount
--   SAVE_COMPANY    p_CompanyId (0 = new), p_CompanyCode, p_CompanyName, p_DatabaseName,
--                      p_IsActive, p_SessionName / p_StartDate / p_EndDate / p_IsCurrentSession
--                      (the session is added when the company does not have it yet)
--                      -> Status (SUCCESS / ERROR), Message, CompanyId. Refuses a blank code, name
--                      or database name, and a code or database name another company uses.
--   DELETE_COMPANY  p_CompanyId -> Status, Message. Refuses a company that still has users; the
--                      company database itself is not dropped.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Ctrl_ManageCompanies(
    IN p_OpMode           VARCHAR(50),
    IN p_CompanyId        INT,
    IN p_CompanyCode      VARCHAR(50),
    IN p_CompanyName      VARCHAR(200),
    IN p_DatabaseName     VARCHAR(64),
    IN p_IsActive         TINYINT,
    IN p_SessionId        INT,
    IN p_SessionName      VARCHAR(50),
    IN p_StartDate        VARCHAR(20),
    IN p_EndDate          VARCHAR(20),
    IN p_IsCurrentSession TINYINT)
BEGIN
    DECLARE v_id      INT          DEFAULT COALESCE(p_CompanyId, 0);
    DECLARE v_code    VARCHAR(50)  DEFAULT UPPER(TRIM(COALESCE(p_CompanyCode, '')));
    DECLARE v_name    VARCHAR(200) DEFAULT TRIM(COALESCE(p_CompanyName, ''));
    DECLARE v_db      VARCHAR(64)  DEFAULT LOWER(TRIM(COALESCE(p_DatabaseName, '')));
    DECLARE v_session VARCHAR(50)  DEFAULT TRIM(COALESCE(p_SessionName, ''));
    DECLARE v_users   INT          DEFAULT 0;

    IF p_OpMode = 'GET_COMPANIES' THEN
        SELECT c.CompanyId, c.CompanyCode, c.CompanyName, c.DatabaseName, c.IsActive, c.CreatedAt,
               (SELECT GROUP_CONCAT(s.SessionName ORDER BY s.StartDate, s.SessionName SEPARATOR ', ')
                  FROM company_sessions s WHERE s.CompanyId = c.CompanyId) AS SessionsList,
               (SELECT s.SessionName FROM company_sessions s
                 WHERE s.CompanyId = c.CompanyId AND s.IsCurrentSession = 1 LIMIT 1) AS CurrentSessionName,
               (SELECT COUNT(*) FROM user_companies uc WHERE uc.CompanyId = c.CompanyId) AS AssignedUsersCount
          FROM companies c
         ORDER BY c.CompanyName;

    ELSEIF p_OpMode = 'SAVE_COMPANY' THEN
        IF v_code = '' OR v_name = '' OR v_db = '' THEN
            SELECT 'ERROR' AS Status, 'Company code, name and database name are required.' AS Message, v_id AS CompanyId;
        ELSEIF v_id > 0 AND NOT EXISTS (SELECT 1 FROM companies WHERE CompanyId = v_id) THEN
            SELECT 'ERROR' AS Status, 'The selected company no longer exists.' AS Message, v_id AS CompanyId;
        ELSEIF EXISTS (SELECT 1 FROM companies WHERE CompanyCode = v_code AND CompanyId <> v_id) THEN
            SELECT 'ERROR' AS Status, CONCAT('Company code ''', v_code, ''' already exists.') AS Message, v_id AS CompanyId;
        ELSEIF EXISTS (SELECT 1 FROM companies WHERE DatabaseName = v_db AND CompanyId <> v_id) THEN
            SELECT 'ERROR' AS Status, CONCAT('Database ''', v_db, ''' is already used by another company.') AS Message,
                   v_id AS CompanyId;
        ELSE
            IF v_id > 0 THEN
                UPDATE companies SET CompanyCode = v_code, CompanyName = v_name, DatabaseName = v_db,
                                     IsActive = p_IsActive
                 WHERE CompanyId = v_id;
            ELSE
                INSERT INTO companies (CompanyCode, CompanyName, DatabaseName, IsActive)
                VALUES (v_code, v_name, v_db, p_IsActive);
                SET v_id = LAST_INSERT_ID();
            END IF;

            IF v_session <> '' AND NOT EXISTS (SELECT 1 FROM company_sessions
                                                WHERE CompanyId = v_id AND SessionName = v_session) THEN
                IF p_IsCurrentSession = 1 THEN
                    UPDATE company_sessions SET IsCurrentSession = 0 WHERE CompanyId = v_id;
                END IF;
                INSERT INTO company_sessions (CompanyId, SessionName, StartDate, EndDate, IsCurrentSession)
                VALUES (v_id, v_session, STR_TO_DATE(NULLIF(p_StartDate, ''), '%Y-%m-%d'),
                        STR_TO_DATE(NULLIF(p_EndDate, ''), '%Y-%m-%d'), IF(p_IsCurrentSession = 1, 1, 0));
            END IF;

            SELECT 'SUCCESS' AS Status, CONCAT('Company ''', v_name, ''' saved successfully.') AS Message,
                   v_id AS CompanyId;
        END IF;

    ELSEIF p_OpMode = 'DELETE_COMPANY' THEN
        SELECT COUNT(*) INTO v_users FROM user_companies WHERE CompanyId = v_id;
        IF NOT EXISTS (SELECT 1 FROM companies WHERE CompanyId = v_id) THEN
            SELECT 'ERROR' AS Status, 'The selected company no longer exists.' AS Message;
        ELSEIF v_users > 0 THEN
            SELECT 'ERROR' AS Status,
                   CONCAT('The company still has ', v_users, ' assigned user(s). Remove them from the company first.') AS Message;
        ELSE
            DELETE FROM pdf_mapping WHERE CompanyId = v_id;
            DELETE FROM companies WHERE CompanyId = v_id;
            SELECT 'SUCCESS' AS Status, 'Company deleted from the registry. Its database was not dropped.' AS Message;
        END IF;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Ctrl_ManageCompanies: unknown OpMode.';
    END IF;
END$$
DELIMITER ;

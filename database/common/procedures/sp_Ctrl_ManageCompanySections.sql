-- Section (module) licences per company and menu permissions per user (CompanySectionService).
-- Named parameters; every call sends the full set. OpMode:
--   GET_BY_ID              p_CompanyId -> the company's row (none when not saved yet)
--   GET_ALL                -> every company's row
--   SAVE_COMPANY_SECTIONS  p_CompanyId, the twelve p_Can* flags, p_MenuPermissions (upsert)
--   GET_USER_PERMS         p_UserId (or p_UserName when p_UserId is 0) -> MenuPermissions
--   GET_ALL_USER_PERMS     -> UserId, MenuPermissions of every user
--   SAVE_USER_PERMS        p_UserId (or p_UserName), p_MenuPermissions
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Ctrl_ManageCompanySections(
    IN p_OpMode             VARCHAR(50),
    IN p_CompanyId          INT,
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
    IN p_MenuPermissions    LONGTEXT,
    IN p_UserId             INT,
    IN p_UserName           VARCHAR(100))
BEGIN
    IF p_OpMode = 'GET_BY_ID' THEN
        SELECT CompanyId, CanAccessRetail, CanAccessPurchase, CanAccessIssueSales, CanAccessBarcoding,
               CanAccessCreditDebitNote, CanAccessEInvoiceEWaybill, CanAccessReports, CanAccessAccounts,
               CanAccessRefining, CanAccessSettings, CanAccessUserManagement, CanAccessGeneralSettings,
               MenuPermissions
          FROM company_sections WHERE CompanyId = p_CompanyId;

    ELSEIF p_OpMode = 'GET_ALL' THEN
        SELECT CompanyId, CanAccessRetail, CanAccessPurchase, CanAccessIssueSales, CanAccessBarcoding,
               CanAccessCreditDebitNote, CanAccessEInvoiceEWaybill, CanAccessReports, CanAccessAccounts,
               CanAccessRefining, CanAccessSettings, CanAccessUserManagement, CanAccessGeneralSettings,
               MenuPermissions
          FROM company_sections ORDER BY CompanyId;

    ELSEIF p_OpMode = 'SAVE_COMPANY_SECTIONS' THEN
        IF EXISTS (SELECT 1 FROM companies WHERE CompanyId = p_CompanyId) THEN
            INSERT INTO company_sections (CompanyId, CanAccessRetail, CanAccessPurchase, CanAccessIssueSales,
                   CanAccessBarcoding, CanAccessCreditDebitNote, CanAccessEInvoiceEWaybill, CanAccessReports,
                   CanAccessAccounts, CanAccessRefining, CanAccessSettings, CanAccessUserManagement,
                   CanAccessGeneralSettings, MenuPermissions)
            VALUES (p_CompanyId, p_CanRetail, p_CanPurchase, p_CanSales, p_CanBarcode, p_CanNote, p_CanEInvoice,
                    p_CanReports, p_CanAccounts, p_CanRefining, p_CanSettings, p_CanUserMgmt, p_CanGeneralSettings,
                    p_MenuPermissions)
            ON DUPLICATE KEY UPDATE
                CanAccessRetail = VALUES(CanAccessRetail), CanAccessPurchase = VALUES(CanAccessPurchase),
                CanAccessIssueSales = VALUES(CanAccessIssueSales), CanAccessBarcoding = VALUES(CanAccessBarcoding),
                CanAccessCreditDebitNote = VALUES(CanAccessCreditDebitNote),
                CanAccessEInvoiceEWaybill = VALUES(CanAccessEInvoiceEWaybill),
                CanAccessReports = VALUES(CanAccessReports), CanAccessAccounts = VALUES(CanAccessAccounts),
                CanAccessRefining = VALUES(CanAccessRefining), CanAccessSettings = VALUES(CanAccessSettings),
                CanAccessUserManagement = VALUES(CanAccessUserManagement),
                CanAccessGeneralSettings = VALUES(CanAccessGeneralSettings),
                MenuPermissions = VALUES(MenuPermissions);
        END IF;

    ELSEIF p_OpMode = 'GET_USER_PERMS' THEN
        SELECT MenuPermissions FROM users
         WHERE (p_UserId > 0 AND UserId = p_UserId) OR (p_UserId <= 0 AND UserName = p_UserName)
         LIMIT 1;

    ELSEIF p_OpMode = 'GET_ALL_USER_PERMS' THEN
        SELECT UserId, MenuPermissions FROM users ORDER BY UserId;

    ELSEIF p_OpMode = 'SAVE_USER_PERMS' THEN
        UPDATE users SET MenuPermissions = p_MenuPermissions
         WHERE (p_UserId > 0 AND UserId = p_UserId) OR (p_UserId <= 0 AND UserName = p_UserName);

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Ctrl_ManageCompanySections: unknown OpMode.';
    END IF;
END$$
DELIMITER ;

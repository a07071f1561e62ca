-- Companies the signed-in user may open on this PC (LoginWindow, after SUCCESS): named
-- parameters p_UserId, p_DeviceId, p_Password. The password is checked again; a company is
-- returned only when it is active, assigned to the user, assigned to this active PC, and the PC
-- is within the company's MaxNodes. No row blocks the login. Each row also carries the user's
-- section flags and menu permissions, which the session applies.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Ctrl_GetUserCompanies(
    IN p_UserId   INT,
    IN p_DeviceId VARCHAR(100),
    IN p_Password VARCHAR(255))
BEGIN
    SELECT u.UserId, u.UserName, u.UserRole AS RoleCode,
           c.CompanyId, c.CompanyCode, c.CompanyName, c.DatabaseName,
           u.CanAccessRetail, u.CanAccessPurchase, u.CanAccessIssueSales, u.CanAccessBarcoding,
           u.CanAccessCreditDebitNote, u.CanAccessEInvoiceEWaybill, u.CanAccessReports, u.CanAccessAccounts,
           u.CanAccessRefining, u.CanAccessSettings, u.CanAccessUserManagement, u.CanAccessGeneralSettings,
           u.MenuPermissions
      FROM users u
      JOIN user_companies uc ON uc.UserId = u.UserId
      JOIN companies c ON c.CompanyId = uc.CompanyId AND c.IsActive = 1
      JOIN nodes n ON n.DeviceID = p_DeviceId AND n.IsActive = 1
      JOIN node_companies nc ON nc.NodeID = n.NodeID AND nc.CompanyId = c.CompanyId
     WHERE u.UserId = p_UserId
       AND u.IsActive = 1
       AND u.PasswordHash <> ''
       AND u.PasswordHash = SHA2(CONCAT(COALESCE(p_Password, ''), u.PasswordSalt), 256)
       AND (SELECT COUNT(*) FROM node_companies o JOIN nodes x ON x.NodeID = o.NodeID
             WHERE o.CompanyId = c.CompanyId AND x.IsActive = 1 AND o.NodeID < n.NodeID) < c.MaxNodes
     ORDER BY c.CompanyName;
END$$
DELIMITER ;

-- The company list for user assignment and backups (User Management, DatabaseBackupEngine).
-- No parameters. -> CompanyId, CompanyCode, CompanyName, DatabaseName, IsActive.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Ctrl_GetMetadata()
BEGIN
    SELECT CompanyId, CompanyCode, CompanyName, DatabaseName, IsActive
      FROM companies
     ORDER BY CompanyName;
END$$
DELIMITER ;

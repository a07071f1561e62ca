-- What a first start needs in `common`: the install's company (install.sh sets @company to the
-- company database it creates; default galrevex), its sections (all enabled), its first session,
-- and the first super-admin user `Super`, assigned to that company when it has no user yet.
-- `Super` is the name the login window treats as the super admin whose PC may be registered by
-- the signed challenge on a fresh install (see sp_Ctrl_ManageNodes). The password is stored in
-- PasswordSecurityService's ENC256 form with its SHA-256 hash and salt, as the user screens
-- store it. Idempotent: nothing already there is overwritten.

SET @seed_db := LOWER(COALESCE(NULLIF(TRIM(@company), ''), 'galrevex'));

INSERT INTO companies (CompanyCode, CompanyName, DatabaseName, IsActive, MaxNodes)
SELECT UPPER(@seed_db), UPPER(@seed_db), @seed_db, 1, 5
FROM DUAL
WHERE NOT EXISTS (SELECT 1 FROM companies WHERE CompanyCode = UPPER(@seed_db) OR DatabaseName = @seed_db);

SET @seed_company_id := (SELECT CompanyId FROM companies WHERE DatabaseName = @seed_db LIMIT 1);

INSERT IGNORE INTO company_sections (CompanyId) VALUES (@seed_company_id);

INSERT INTO company_sessions (CompanyId, SessionName, StartDate, EndDate, IsCurrentSession)
SELECT @seed_company_id, '2026-2027', '2026-04-01', '2027-03-31', 1
FROM DUAL
WHERE NOT EXISTS (SELECT 1 FROM company_sessions WHERE CompanyId = @seed_company_id);

INSERT INTO users (UserName, Password, PasswordHash, PasswordSalt, UserRole, IsActive)
SELECT 'Super',
       'ENC256$HQFAWUHLLzbhito9Pz36wA==$U5xgQD8WByWofrTC4dgp5g==$kTFfBlBVmgRa+m1zLZVpYg==$7fBTirH/tqDA5nc2QsxxnHiU6qdKVpkdItFQl3pEzMs=',
       '61dd76764fa7be8898b31746f8e9413ed5a8f2717787de42db4f477ea9114ab7',
       'd7e6508a03acd608',
       'SUPER_ADMIN', 1
FROM DUAL
WHERE NOT EXISTS (SELECT 1 FROM users WHERE UserName = 'Super');

INSERT IGNORE INTO user_companies (UserId, CompanyId)
SELECT UserId, @seed_company_id FROM users
WHERE UserName = 'Super'
  AND NOT EXISTS (SELECT 1 FROM user_companies WHERE CompanyId = @seed_company_id);

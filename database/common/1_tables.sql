-- Tables of the shared `common` database: companies and their sessions and section licences,
-- users and their company assignments, registered PCs (nodes) with their companies and login
-- history, and the per-company PDF template mapping. Loaded by database/install.sh; idempotent.

CREATE TABLE IF NOT EXISTS companies (
    CompanyId     INT AUTO_INCREMENT PRIMARY KEY,
    CompanyCode   VARCHAR(50)  NOT NULL,
    CompanyName   VARCHAR(200) NOT NULL,
    DatabaseName  VARCHAR(64)  NOT NULL,
    IsActive      TINYINT(1)   NOT NULL DEFAULT 1,
    -- Licence: how many active PCs may work in this company at once.
    MaxNodes      INT          NOT NULL DEFAULT 5,
    CreatedAt     DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    UNIQUE KEY uq_companies_code (CompanyCode),
    UNIQUE KEY uq_companies_db (DatabaseName)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS company_sessions (
    SessionId         INT AUTO_INCREMENT PRIMARY KEY,
    CompanyId         INT         NOT NULL,
    SessionName       VARCHAR(50) NOT NULL,
    StartDate         DATE        NULL,
    EndDate           DATE        NULL,
    IsCurrentSession  TINYINT(1)  NOT NULL DEFAULT 0,
    UNIQUE KEY uq_company_sessions (CompanyId, SessionName),
    CONSTRAINT fk_company_sessions_company FOREIGN KEY (CompanyId) REFERENCES companies (CompanyId) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Module licences per company (which sections of the program the company may use).
CREATE TABLE IF NOT EXISTS company_sections (
    CompanyId                  INT        NOT NULL PRIMARY KEY,
    CanAccessRetail            TINYINT(1) NOT NULL DEFAULT 1,
    CanAccessPurchase          TINYINT(1) NOT NULL DEFAULT 1,
    CanAccessIssueSales        TINYINT(1) NOT NULL DEFAULT 1,
    CanAccessBarcoding         TINYINT(1) NOT NULL DEFAULT 1,
    CanAccessCreditDebitNote   TINYINT(1) NOT NULL DEFAULT 1,
    CanAccessEInvoiceEWaybill  TINYINT(1) NOT NULL DEFAULT 1,
    CanAccessReports           TINYINT(1) NOT NULL DEFAULT 1,
    CanAccessAccounts          TINYINT(1) NOT NULL DEFAULT 1,
    CanAccessRefining          TINYINT(1) NOT NULL DEFAULT 1,
    CanAccessSettings          TINYINT(1) NOT NULL DEFAULT 1,
    CanAccessUserManagement    TINYINT(1) NOT NULL DEFAULT 1,
    CanAccessGeneralSettings   TINYINT(1) NOT NULL DEFAULT 1,
    MenuPermissions            LONGTEXT   NULL,
    CONSTRAINT fk_company_sections_company FOREIGN KEY (CompanyId) REFERENCES companies (CompanyId) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Password holds PasswordSecurityService's ENC256$... form (the client decrypts it);
-- PasswordHash = SHA-256 hex of (plain password & PasswordSalt), which the login checks.
CREATE TABLE IF NOT EXISTS users (
    UserId                     INT AUTO_INCREMENT PRIMARY KEY,
    UserName                   VARCHAR(100) NOT NULL,
    Password                   VARCHAR(512) NOT NULL DEFAULT '',
    PasswordHash               VARCHAR(64)  NOT NULL DEFAULT '',
    PasswordSalt               VARCHAR(64)  NOT NULL DEFAULT '',
    UserRole                   VARCHAR(50)  NOT NULL DEFAULT 'USER',
    IsActive                   TINYINT(1)   NOT NULL DEFAULT 1,
    CanAccessRetail            TINYINT(1)   NOT NULL DEFAULT 1,
    CanAccessPurchase          TINYINT(1)   NOT NULL DEFAULT 1,
    CanAccessIssueSales        TINYINT(1)   NOT NULL DEFAULT 1,
    CanAccessBarcoding         TINYINT(1)   NOT NULL DEFAULT 1,
    CanAccessCreditDebitNote   TINYINT(1)   NOT NULL DEFAULT 1,
    CanAccessEInvoiceEWaybill  TINYINT(1)   NOT NULL DEFAULT 1,
    CanAccessReports           TINYINT(1)   NOT NULL DEFAULT 1,
    CanAccessAccounts          TINYINT(1)   NOT NULL DEFAULT 1,
    CanAccessRefining          TINYINT(1)   NOT NULL DEFAULT 1,
    CanAccessSettings          TINYINT(1)   NOT NULL DEFAULT 1,
    CanAccessUserManagement    TINYINT(1)   NOT NULL DEFAULT 1,
    CanAccessGeneralSettings   TINYINT(1)   NOT NULL DEFAULT 1,
    MenuPermissions            LONGTEXT     NULL,
    CreatedAt                  DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    UNIQUE KEY uq_users_name (UserName)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS user_companies (
    UserId     INT NOT NULL,
    CompanyId  INT NOT NULL,
    PRIMARY KEY (UserId, CompanyId),
    CONSTRAINT fk_user_companies_user FOREIGN KEY (UserId) REFERENCES users (UserId) ON DELETE CASCADE,
    CONSTRAINT fk_user_companies_company FOREIGN KEY (CompanyId) REFERENCES companies (CompanyId) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Registered PCs. A PC that opens the login window is recorded inactive and unassigned; an
-- administrator activates it and assigns companies (within each company's MaxNodes). The
-- first super-admin PC of a fresh install is activated through the signed challenge.
CREATE TABLE IF NOT EXISTS nodes (
    NodeID             INT AUTO_INCREMENT PRIMARY KEY,
    DeviceID           VARCHAR(100) NOT NULL,
    DeviceName         VARCHAR(200) NOT NULL DEFAULT '',
    DeviceKeyHash      VARCHAR(128) NULL,
    IsActive           TINYINT(1)   NOT NULL DEFAULT 0,
    RegisteredDate     DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    LastLogin          DATETIME     NULL,
    ChallengeNonce     VARCHAR(64)  NULL,
    ChallengeVerified  TINYINT(1)   NOT NULL DEFAULT 0,
    UNIQUE KEY uq_nodes_device (DeviceID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS node_companies (
    NodeID     INT NOT NULL,
    CompanyId  INT NOT NULL,
    PRIMARY KEY (NodeID, CompanyId),
    CONSTRAINT fk_node_companies_node FOREIGN KEY (NodeID) REFERENCES nodes (NodeID) ON DELETE CASCADE,
    CONSTRAINT fk_node_companies_company FOREIGN KEY (CompanyId) REFERENCES companies (CompanyId) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Every sign-in attempt; kept when the node is removed.
CREATE TABLE IF NOT EXISTS node_login_history (
    HistoryID    BIGINT AUTO_INCREMENT PRIMARY KEY,
    NodeID       INT          NULL,
    DeviceID     VARCHAR(100) NULL,
    DeviceName   VARCHAR(200) NULL,
    UserName     VARCHAR(100) NULL,
    CompanyName  VARCHAR(1000) NULL,
    LoginTime    DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    AuthStatus   VARCHAR(50)  NOT NULL,
    KEY ix_node_login_history_node (NodeID, LoginTime)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Print template chosen per company and document type.
CREATE TABLE IF NOT EXISTS pdf_mapping (
    CompanyId     INT          NOT NULL,
    DocumentType  VARCHAR(100) NOT NULL,
    CompanyCode   VARCHAR(50)  NOT NULL DEFAULT '',
    TemplateCode  VARCHAR(100) NOT NULL DEFAULT '',
    UpdatedAt     DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,
    PRIMARY KEY (CompanyId, DocumentType)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

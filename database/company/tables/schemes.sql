-- Investment-scheme tables of a company database (read and written by sp_Schemes): scheme
-- definitions (scheme_set_name, as the program names it), the branch scheme-number allocations
-- (branch_scheme_code), agents, scheme clients, the scheme accounts a client joins (scheme_cart),
-- the EMI collections paid into them (scheme_payments: what the passbook and the payment history
-- read back), and the point-of-sale scheme trial batches (SCHEME_TRIAL with its rows) that are
-- turned into joins and collections when the sale is confirmed. Column names are those the program
-- sends and reads. Branch names are stored as the screens send them (the branch name, not the id).
-- Loaded by database/install.sh; safe to run again.

-- Scheme definitions. bra_mode YES = offered at the counter / for application-form printing;
-- bra_scr / bra_fro = first and last application-form number printed so far; womode YES = a
-- weight (booking-day rate) scheme; fixemi YES = the EMI must equal the account's monthly EMI.
CREATE TABLE IF NOT EXISTS scheme_set_name (
    slno            INT NOT NULL AUTO_INCREMENT,
    scheme          VARCHAR(100) NOT NULL,
    agent           VARCHAR(5) NOT NULL DEFAULT 'NO',
    prefix          VARCHAR(20) NOT NULL DEFAULT '',
    emidate         INT NOT NULL DEFAULT 10,
    exdays          INT NOT NULL DEFAULT 5,
    duration        INT NOT NULL DEFAULT 11,
    emi_min         DECIMAL(14,2) NOT NULL DEFAULT 500,
    emi_var         DECIMAL(14,2) NOT NULL DEFAULT 100,
    emi_max         DECIMAL(14,2) NOT NULL DEFAULT 100000,
    fine            DECIMAL(14,2) NOT NULL DEFAULT 0,
    fine_mode       VARCHAR(10) NOT NULL DEFAULT 'PER',
    bra_mode        VARCHAR(5) NOT NULL DEFAULT 'YES',
    bra_act         VARCHAR(20) NOT NULL DEFAULT 'NO',
    cnt_act         VARCHAR(5) NOT NULL DEFAULT 'NO',
    fixemi          VARCHAR(5) NOT NULL DEFAULT 'YES',
    Max_Insts       INT NOT NULL DEFAULT 0,
    max_mntly_insts INT NOT NULL DEFAULT 0,
    womode          VARCHAR(5) NOT NULL DEFAULT 'NO',
    bra_scr         INT NOT NULL DEFAULT 0,
    bra_fro         INT NOT NULL DEFAULT 0,
    state           VARCHAR(50) NOT NULL DEFAULT 'KERALA',
    PRIMARY KEY (slno),
    UNIQUE KEY uq_scheme_set_name_scheme (scheme)
);

-- Scheme-account number ranges per branch: prefix is the branch's 2-digit scheme code (14, 15 ...),
-- stno..edno the block, current_no the next number to give out.
CREATE TABLE IF NOT EXISTS branch_scheme_code (
    slno        INT NOT NULL AUTO_INCREMENT,
    branch      VARCHAR(100) NOT NULL,
    prefix      VARCHAR(10) NOT NULL,
    stno        BIGINT NOT NULL DEFAULT 0,
    edno        BIGINT NOT NULL DEFAULT 0,
    current_no  BIGINT NOT NULL DEFAULT 0,
    PRIMARY KEY (slno),
    UNIQUE KEY uq_branch_scheme_code_prefix (prefix),
    KEY ix_branch_scheme_code_branch (branch)
);

-- Scheme agents (collection agents); agcode is the branch code followed by a number (MN1001).
CREATE TABLE IF NOT EXISTS scheme_agents (
    agent_id            INT NOT NULL AUTO_INCREMENT,
    agcode              VARCHAR(30) NOT NULL,
    agent_name          VARCHAR(150) NOT NULL,
    mobile_number       VARCHAR(20) NOT NULL DEFAULT '',
    alternate_mobile    VARCHAR(20) NOT NULL DEFAULT '',
    email               VARCHAR(100) NOT NULL DEFAULT '',
    address             VARCHAR(600) NOT NULL DEFAULT '',
    address1            VARCHAR(200) NOT NULL DEFAULT '',
    address2            VARCHAR(200) NOT NULL DEFAULT '',
    address3            VARCHAR(200) NOT NULL DEFAULT '',
    pin                 VARCHAR(10) NOT NULL DEFAULT '',
    post                VARCHAR(100) NOT NULL DEFAULT '',
    district            VARCHAR(100) NOT NULL DEFAULT '',
    state               VARCHAR(100) NOT NULL DEFAULT '',
    dob                 DATE NULL,
    doj                 DATE NULL,
    photo_base64        LONGTEXT NULL,
    photo_path          VARCHAR(500) NOT NULL DEFAULT '',
    commission_pct      DECIMAL(6,2) NOT NULL DEFAULT 0,
    status              VARCHAR(20) NOT NULL DEFAULT 'Active',
    branch              VARCHAR(100) NOT NULL DEFAULT '',
    created_at          DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (agent_id),
    UNIQUE KEY uq_scheme_agents_agcode (agcode),
    KEY ix_scheme_agents_branch (branch)
);

-- Scheme clients (customers who join schemes); egcode is EG followed by a number (EG0001).
CREATE TABLE IF NOT EXISTS scheme_clients (
    client_id           INT NOT NULL AUTO_INCREMENT,
    egcode              VARCHAR(30) NOT NULL,
    customer_name       VARCHAR(200) NOT NULL,
    mobile_number       VARCHAR(20) NOT NULL DEFAULT '',
    alternate_mobile    VARCHAR(20) NOT NULL DEFAULT '',
    email               VARCHAR(100) NOT NULL DEFAULT '',
    pan_number          VARCHAR(20) NOT NULL DEFAULT '',
    aadhaar_number      VARCHAR(20) NOT NULL DEFAULT '',
    address1            VARCHAR(200) NOT NULL DEFAULT '',
    address2            VARCHAR(200) NOT NULL DEFAULT '',
    address3            VARCHAR(200) NOT NULL DEFAULT '',
    post                VARCHAR(100) NOT NULL DEFAULT '',
    district            VARCHAR(100) NOT NULL DEFAULT '',
    city                VARCHAR(100) NOT NULL DEFAULT '',
    state               VARCHAR(100) NOT NULL DEFAULT '',
    pin                 VARCHAR(10) NOT NULL DEFAULT '',
    dob                 DATE NULL,
    created_at          DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (client_id),
    UNIQUE KEY uq_scheme_clients_egcode (egcode),
    KEY ix_scheme_clients_mobile (mobile_number)
);

-- Scheme accounts (a client's membership of one scheme, made by a join). schno is the account
-- number, chitno the card / application number; the paid counters are kept by the collections.
-- status: Active, Matured (every installment paid) or Closed.
CREATE TABLE IF NOT EXISTS scheme_cart (
    cart_id                 INT NOT NULL AUTO_INCREMENT,
    schno                   VARCHAR(50) NOT NULL,
    chitno                  VARCHAR(50) NULL,
    client_id               INT NOT NULL,
    egcode                  VARCHAR(30) NOT NULL,
    scheme_name             VARCHAR(100) NOT NULL,
    monthly_emi             DECIMAL(14,2) NOT NULL DEFAULT 0,
    total_installments      INT NOT NULL DEFAULT 11,
    paid_installments       INT NOT NULL DEFAULT 0,
    total_paid_amount       DECIMAL(16,2) NOT NULL DEFAULT 0,
    gold_weight_accumulated DECIMAL(14,3) NOT NULL DEFAULT 0,
    agcode                  VARCHAR(30) NULL,
    agent_name              VARCHAR(150) NULL,
    sman                    VARCHAR(30) NOT NULL DEFAULT '',
    sman_code               VARCHAR(30) NOT NULL DEFAULT '',
    nominee_name            VARCHAR(150) NULL,
    nominee_relation        VARCHAR(50) NULL,
    nominee_mobile          VARCHAR(20) NULL,
    status                  VARCHAR(20) NOT NULL DEFAULT 'Active',
    branch                  VARCHAR(100) NOT NULL DEFAULT '',
    location                VARCHAR(100) NOT NULL DEFAULT '',
    created_by              VARCHAR(100) NOT NULL DEFAULT '',
    join_date               DATE NOT NULL,
    maturity_date           DATE NULL,
    created_at              DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (cart_id),
    UNIQUE KEY uq_scheme_cart_schno (schno),
    KEY ix_scheme_cart_chitno (chitno),
    KEY ix_scheme_cart_client (client_id),
    KEY ix_scheme_cart_agcode (agcode),
    KEY ix_scheme_cart_scheme (scheme_name)
);

-- EMI collections: one row per installment paid (a payment covering several installments gives
-- several rows under one receipt_no).
CREATE TABLE IF NOT EXISTS scheme_payments (
    payment_id      INT NOT NULL AUTO_INCREMENT,
    receipt_no      VARCHAR(30) NOT NULL DEFAULT '',
    cart_id         INT NOT NULL,
    schno           VARCHAR(50) NOT NULL,
    chitno          VARCHAR(50) NULL,
    egcode          VARCHAR(30) NOT NULL DEFAULT '',
    customer_name   VARCHAR(200) NOT NULL DEFAULT '',
    installment_no  INT NOT NULL,
    emi_amount      DECIMAL(14,2) NOT NULL DEFAULT 0,
    gold_rate       DECIMAL(14,2) NOT NULL DEFAULT 0,
    gold_weight     DECIMAL(14,3) NOT NULL DEFAULT 0,
    payment_mode    VARCHAR(30) NOT NULL DEFAULT 'CASH',
    payment_details VARCHAR(200) NOT NULL DEFAULT '',
    transaction_id  VARCHAR(100) NOT NULL DEFAULT '',
    payment_date    DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    agcode          VARCHAR(30) NULL,
    agent_name      VARCHAR(150) NULL,
    sman            VARCHAR(30) NOT NULL DEFAULT '',
    sman_code       VARCHAR(30) NOT NULL DEFAULT '',
    remarks         VARCHAR(300) NULL,
    branch          VARCHAR(100) NOT NULL DEFAULT '',
    location        VARCHAR(100) NOT NULL DEFAULT '',
    collected_by    VARCHAR(100) NOT NULL DEFAULT '',
    PRIMARY KEY (payment_id),
    UNIQUE KEY uq_scheme_payments_installment (cart_id, installment_no),
    KEY ix_scheme_payments_schno (schno),
    KEY ix_scheme_payments_date (payment_date),
    KEY ix_scheme_payments_receipt (receipt_no)
);

-- Point-of-sale scheme trial batches, keyed by the trial id (Tid) of the counter screen, and their
-- rows (new joins and EMI collections). A confirmed batch (its rows saved as joins and collections)
-- is kept with IsConfirmed = 1, so its number is not given out again (sp_Retail GET_MAX_TID counts it).
CREATE TABLE IF NOT EXISTS SCHEME_TRIAL (
    Tid         INT NOT NULL,
    Branch      VARCHAR(100) NOT NULL DEFAULT '',
    CreatedBy   VARCHAR(100) NOT NULL DEFAULT '',
    Sman        VARCHAR(30) NOT NULL DEFAULT '',
    SmanCode    VARCHAR(30) NOT NULL DEFAULT '',
    SmanName    VARCHAR(150) NOT NULL DEFAULT '',
    AgentCode   VARCHAR(30) NOT NULL DEFAULT '',
    AgentName   VARCHAR(150) NOT NULL DEFAULT '',
    CreatedAt   DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    UpdatedAt   DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    IsConfirmed TINYINT NOT NULL DEFAULT 0,
    ConfirmedAt DATETIME NULL,
    PRIMARY KEY (Tid)
);

CREATE TABLE IF NOT EXISTS SCHEME_TRIAL_ITEMS (
    Id              INT NOT NULL AUTO_INCREMENT,
    Tid             INT NOT NULL,
    Sl              INT NOT NULL DEFAULT 0,
    IsNewJoin       TINYINT NOT NULL DEFAULT 0,
    Schno           VARCHAR(50) NOT NULL DEFAULT '',
    Chitno          VARCHAR(50) NOT NULL DEFAULT '',
    Name            VARCHAR(200) NOT NULL DEFAULT '',
    Mobile          VARCHAR(20) NOT NULL DEFAULT '',
    EgCode          VARCHAR(30) NOT NULL DEFAULT '',
    SchemeName      VARCHAR(100) NOT NULL DEFAULT '',
    InstNo          VARCHAR(20) NOT NULL DEFAULT '1',
    Emi             DECIMAL(14,2) NOT NULL DEFAULT 0,
    PaymentMode     VARCHAR(30) NOT NULL DEFAULT 'CASH',
    PaymentDetails  VARCHAR(200) NOT NULL DEFAULT '',
    TransactionId   VARCHAR(100) NOT NULL DEFAULT '',
    Sman            VARCHAR(150) NOT NULL DEFAULT '',
    SmanName        VARCHAR(150) NOT NULL DEFAULT '',
    AgentCode       VARCHAR(30) NOT NULL DEFAULT '',
    AgentName       VARCHAR(150) NOT NULL DEFAULT '',
    PRIMARY KEY (Id),
    KEY ix_scheme_trial_items_tid (Tid)
);

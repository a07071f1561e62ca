-- Manufacturing (the Manufacturing window: dashboard, design creation, job cards and production,
-- loss recovery, settings, reports), read and written by sp_Mfg_General and sp_Mfg_Job.
-- Master tables (categories, items, stones, registers) are in masters.sql, the stock movements
-- every posting writes (tbl_Stock_Movements) in issue.sql, the finished tags (tbl_Barcode_Stock)
-- in purchase.sql.
--
-- Stock: central stock lives in the registers of tbl_Register_Master; what is out on the
-- production floor is held by the job cards. A gold / alloy issue takes the standard gold and the
-- alloy out of their registers (DocType MFG_ISSUE), scrap returned at a stage goes into the scrap
-- register (MFG_SCRAP, 7 = MGR by default), recovered loss into the central register
-- (MFG_RECOVERY), stones issued to / returned from a setter out of / into the stone registers
-- (MFG_STONE, 5 colour, 6 diamond), and QC-approved pieces transferred to finished stock come in
-- as tags (tbl_Barcode_Stock) of the finished register (MFG_FINISHED, 8 = NGR gold, 9 = NDR
-- diamond jewellery). The program names these register ids itself; they are seeded below.
-- Loaded by database/install.sh; safe to run again.

-- ---------------------------------------------------------------------------------------------
-- Process master: the stages a job card goes through, in sequence_no order. process_category is
-- one of Melting, Casting, Pre-Finishing, Stone Setting, Final Finishing, Quality Checking; the
-- stages from Stone Setting on count units (pieces). recovery_days sets when a recoverable loss
-- booked at the stage is due back.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tbl_Mfg_Processes (
    process_id          INT NOT NULL AUTO_INCREMENT,
    process_code        VARCHAR(30) NOT NULL,
    process_name        VARCHAR(100) NOT NULL,
    process_category    VARCHAR(50) NOT NULL DEFAULT 'Pre-Finishing',
    sequence_no         INT NOT NULL DEFAULT 1,
    standard_loss_pct   DECIMAL(8,3) NOT NULL DEFAULT 0,
    is_outsource        TINYINT NOT NULL DEFAULT 0,
    is_active           TINYINT NOT NULL DEFAULT 1,
    recovery_days       INT NOT NULL DEFAULT 30,
    created_at          DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (process_id),
    UNIQUE KEY uq_MfgProcesses_Code (process_code),
    UNIQUE KEY uq_MfgProcesses_Name (process_name),
    KEY ix_MfgProcesses_Seq (sequence_no)
);

-- Workers (artisans / karigars) and the processes each may be given work in.
CREATE TABLE IF NOT EXISTS tbl_Mfg_Workers (
    worker_id           INT NOT NULL AUTO_INCREMENT,
    worker_code         VARCHAR(30) NOT NULL,
    worker_name         VARCHAR(150) NOT NULL,
    mobile              VARCHAR(20) NOT NULL DEFAULT '',
    skill_category      VARCHAR(100) NOT NULL DEFAULT '',
    allowed_loss_pct    DECIMAL(8,3) NOT NULL DEFAULT 1,
    is_active           TINYINT NOT NULL DEFAULT 1,
    created_at          DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (worker_id),
    UNIQUE KEY uq_MfgWorkers_Code (worker_code)
);

CREATE TABLE IF NOT EXISTS tbl_Mfg_Worker_Process_Map (
    map_id              INT NOT NULL AUTO_INCREMENT,
    worker_id           INT NOT NULL,
    process_id          INT NOT NULL,
    is_active           TINYINT NOT NULL DEFAULT 1,
    updated_at          DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,
    PRIMARY KEY (map_id),
    UNIQUE KEY uq_MfgWorkerProcessMap (worker_id, process_id),
    KEY ix_MfgWorkerProcessMap_Process (process_id)
);

-- Alloy recipes: one row per component (copper, silver, zinc, ...) of a target colour and carat;
-- component_ratio_pct is the component's share of the alloy, register_id the register it is
-- drawn from.
CREATE TABLE IF NOT EXISTS tbl_Mfg_Alloy_Recipes (
    recipe_id           INT NOT NULL AUTO_INCREMENT,
    target_colour       VARCHAR(50) NOT NULL DEFAULT 'Yellow Gold',
    target_carat        VARCHAR(20) NOT NULL DEFAULT 'ALL',
    component_name      VARCHAR(100) NOT NULL,
    component_ratio_pct DECIMAL(8,3) NOT NULL DEFAULT 0,
    component_purity    DECIMAL(8,3) NOT NULL DEFAULT 0,
    register_id         INT NOT NULL DEFAULT 4,
    is_active           TINYINT NOT NULL DEFAULT 1,
    PRIMARY KEY (recipe_id),
    UNIQUE KEY uq_MfgAlloyRecipes (target_colour, target_carat, component_name)
);

-- ---------------------------------------------------------------------------------------------
-- CAD designs: weights are per piece. design_seq is the running number the design code and the
-- QR id carry (QR-1001 is number 1). The design's files are kept as the screen sends them, as
-- base64 text: the original image, the STL model, the technical chart and the tag thumbnail.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tbl_Mfg_Designs (
    design_id           INT NOT NULL AUTO_INCREMENT,
    design_code         VARCHAR(50) NOT NULL,
    qr_id               VARCHAR(50) NOT NULL,
    design_seq          INT NOT NULL DEFAULT 0,
    item_name           VARCHAR(100) NOT NULL DEFAULT '',
    category_name       VARCHAR(100) NOT NULL DEFAULT '',
    metal_name          VARCHAR(50) NOT NULL DEFAULT 'GOLD',
    carat_purity        VARCHAR(20) NOT NULL DEFAULT '18K',
    gross_wt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    net_wt              DECIMAL(14,3) NOT NULL DEFAULT 0,
    diamond_cts         DECIMAL(14,3) NOT NULL DEFAULT 0,
    color_cts           DECIMAL(14,3) NOT NULL DEFAULT 0,
    total_stone_pcs     INT NOT NULL DEFAULT 0,
    image_base64        LONGTEXT NULL,
    stl_file_name       VARCHAR(260) NOT NULL DEFAULT '',
    stl_file_size       BIGINT NOT NULL DEFAULT 0,
    stl_file_base64     LONGTEXT NULL,
    tech_chart_name     VARCHAR(260) NOT NULL DEFAULT '',
    tech_chart_type     VARCHAR(50) NOT NULL DEFAULT '',
    tech_chart_base64   LONGTEXT NULL,
    thumbnail_base64    LONGTEXT NULL,
    description         VARCHAR(500) NOT NULL DEFAULT '',
    created_at          DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    updated_at          DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,
    PRIMARY KEY (design_id),
    UNIQUE KEY uq_MfgDesigns_Code (design_code),
    UNIQUE KEY uq_MfgDesigns_Qr (qr_id)
);

-- The stones of one piece of a design (pcs and carat_weight per piece).
CREATE TABLE IF NOT EXISTS tbl_Mfg_Design_Stones (
    design_stone_id     INT NOT NULL AUTO_INCREMENT,
    design_id           INT NOT NULL,
    sl_no               INT NOT NULL DEFAULT 0,
    stone_name          VARCHAR(100) NOT NULL,
    stone_type          VARCHAR(30) NOT NULL DEFAULT 'DIAMOND',
    stone_size_mm       DECIMAL(10,3) NOT NULL DEFAULT 0,
    pcs                 INT NOT NULL DEFAULT 0,
    carat_weight        DECIMAL(12,3) NOT NULL DEFAULT 0,
    is_color_stone      TINYINT NOT NULL DEFAULT 0,
    PRIMARY KEY (design_stone_id),
    KEY ix_MfgDesignStones_Design (design_id)
);

-- ---------------------------------------------------------------------------------------------
-- Job cards. status is Pending (nothing issued yet), In Progress, Completed (all target units
-- passed QC). design_locked turns 1 once production has begun (a stage or stone entry); the
-- design can then no longer be swapped. Units completed / rejected / transferred add up the QC
-- inspections.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tbl_Mfg_Job_Cards (
    job_id              INT NOT NULL AUTO_INCREMENT,
    job_no              VARCHAR(50) NOT NULL,
    job_date            DATE NOT NULL,
    customer_order_no   VARCHAR(100) NOT NULL DEFAULT '',
    design_id           INT NULL,
    design_code         VARCHAR(50) NOT NULL DEFAULT '',
    design_locked       TINYINT NOT NULL DEFAULT 0,
    item_name           VARCHAR(100) NOT NULL DEFAULT 'GOLD JEWELLERY',
    category_name       VARCHAR(100) NOT NULL DEFAULT 'GOLD JEWELLERY',
    metal_name          VARCHAR(50) NOT NULL DEFAULT 'GOLD',
    carat_purity        VARCHAR(20) NOT NULL DEFAULT '22K',
    target_units        INT NOT NULL DEFAULT 0,
    target_purity       DECIMAL(8,3) NOT NULL DEFAULT 91.6,
    target_colour       VARCHAR(50) NOT NULL DEFAULT 'Yellow Gold',
    target_gross_wt     DECIMAL(14,3) NOT NULL DEFAULT 0,
    target_net_wt       DECIMAL(14,3) NOT NULL DEFAULT 0,
    expected_dia_cts    DECIMAL(14,3) NOT NULL DEFAULT 0,
    expected_color_cts  DECIMAL(14,3) NOT NULL DEFAULT 0,
    current_process_id  INT NULL,
    current_process     VARCHAR(100) NOT NULL DEFAULT '',
    status              VARCHAR(20) NOT NULL DEFAULT 'Pending',
    target_date         DATE NULL,
    remarks             VARCHAR(500) NOT NULL DEFAULT '',
    completed_units     INT NOT NULL DEFAULT 0,
    rejected_units      INT NOT NULL DEFAULT 0,
    transferred_units   INT NOT NULL DEFAULT 0,
    created_at          DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    updated_at          DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,
    PRIMARY KEY (job_id),
    UNIQUE KEY uq_MfgJobCards_No (job_no),
    KEY ix_MfgJobCards_Design (design_id),
    KEY ix_MfgJobCards_Status (status)
);

-- One row per process a job card has entered (process_entry_id); status Pending, In Progress,
-- Completed. The weights of a stage add up its transactions (tbl_Mfg_Process_Txns).
CREATE TABLE IF NOT EXISTS tbl_Mfg_Job_Stages (
    process_entry_id    INT NOT NULL AUTO_INCREMENT,
    job_id              INT NOT NULL,
    process_id          INT NOT NULL,
    status              VARCHAR(20) NOT NULL DEFAULT 'Pending',
    artisan_id          INT NULL,
    artisan_name        VARCHAR(150) NOT NULL DEFAULT '',
    issue_date          DATETIME NULL,
    receive_date        DATETIME NULL,
    remarks             VARCHAR(500) NOT NULL DEFAULT '',
    PRIMARY KEY (process_entry_id),
    UNIQUE KEY uq_MfgJobStages (job_id, process_id)
);

-- Standard gold + alloy issued from central stock to a job card. required_alloy_wt is the
-- formula's alloy (std wt x (std purity - target purity) / (target purity - alloy purity)),
-- issued_alloy_wt what was actually issued; alloy_breakdown_json the components as the screen
-- split them ([{"component","ratioPct","weightGrams"}]).
CREATE TABLE IF NOT EXISTS tbl_Mfg_Gold_Issues (
    issue_id            INT NOT NULL AUTO_INCREMENT,
    issue_no            VARCHAR(50) NOT NULL,
    issue_date          DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    job_id              INT NOT NULL,
    worker_id           INT NOT NULL DEFAULT 0,
    worker_name         VARCHAR(150) NOT NULL DEFAULT '',
    std_gold_register_id INT NOT NULL DEFAULT 22,
    std_gold_wt         DECIMAL(14,3) NOT NULL DEFAULT 0,
    std_gold_purity     DECIMAL(8,3) NOT NULL DEFAULT 99.9,
    target_purity       DECIMAL(8,3) NOT NULL DEFAULT 91.6,
    target_colour       VARCHAR(50) NOT NULL DEFAULT 'Yellow Gold',
    alloy_purity        DECIMAL(8,3) NOT NULL DEFAULT 0,
    required_alloy_wt   DECIMAL(14,3) NOT NULL DEFAULT 0,
    issued_alloy_wt     DECIMAL(14,3) NOT NULL DEFAULT 0,
    alloy_register_id   INT NOT NULL DEFAULT 4,
    alloy_breakdown_json TEXT NULL,
    expected_total_wt   DECIMAL(14,3) NOT NULL DEFAULT 0,
    expected_purity     DECIMAL(8,3) NOT NULL DEFAULT 0,
    remarks             VARCHAR(500) NOT NULL DEFAULT '',
    PRIMARY KEY (issue_id),
    UNIQUE KEY uq_MfgGoldIssues_No (issue_no),
    KEY ix_MfgGoldIssues_Job (job_id)
);

-- ---------------------------------------------------------------------------------------------
-- Process transactions: what a worker was given at a stage and what came back. One row per
-- job, stage and worker (a later save of the same worker at the same stage updates it).
-- gross_wt = input + alloy + accessories + stones added; the return side is output + direct
-- loss + scrap + recoverable loss + other return, and never more than gross_wt. The variance
-- (gross - returned side) counts once anything has come back. status ISSUED (still with the
-- worker) or COMPLETED.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tbl_Mfg_Process_Txns (
    mfg_txn_id          INT NOT NULL AUTO_INCREMENT,
    txn_no              VARCHAR(50) NOT NULL,
    txn_date            DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    txn_type            VARCHAR(20) NOT NULL DEFAULT 'ISSUE_RETURN',
    job_id              INT NOT NULL,
    process_entry_id    INT NOT NULL,
    process_id          INT NOT NULL,
    worker_id           INT NOT NULL,
    worker_name         VARCHAR(150) NOT NULL DEFAULT '',
    std_gold_register_id INT NOT NULL DEFAULT 22,
    units_issued        INT NOT NULL DEFAULT 0,
    input_wt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    input_purity        DECIMAL(8,3) NOT NULL DEFAULT 0,
    pure_wt             DECIMAL(14,3) NOT NULL DEFAULT 0,
    tar_carat           VARCHAR(20) NOT NULL DEFAULT '',
    tar_touch           DECIMAL(8,3) NOT NULL DEFAULT 0,
    alloy_wt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    accessories_wt      DECIMAL(14,3) NOT NULL DEFAULT 0,
    stone_wt_added      DECIMAL(14,3) NOT NULL DEFAULT 0,
    gross_wt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    units_returned      INT NOT NULL DEFAULT 0,
    output_wt           DECIMAL(14,3) NOT NULL DEFAULT 0,
    direct_loss_wt      DECIMAL(14,3) NOT NULL DEFAULT 0,
    scrap_returned_wt   DECIMAL(14,3) NOT NULL DEFAULT 0,
    scrap_purity        DECIMAL(8,3) NOT NULL DEFAULT 0,
    scrap_register_id   INT NOT NULL DEFAULT 7,
    recoverable_loss_wt DECIMAL(14,3) NOT NULL DEFAULT 0,
    other_return_wt     DECIMAL(14,3) NOT NULL DEFAULT 0,
    unexplained_variance_wt DECIMAL(14,3) NOT NULL DEFAULT 0,
    status              VARCHAR(20) NOT NULL DEFAULT 'ISSUED',
    remarks             VARCHAR(500) NOT NULL DEFAULT '',
    updated_at          DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,
    PRIMARY KEY (mfg_txn_id),
    UNIQUE KEY uq_MfgProcessTxns_No (txn_no),
    UNIQUE KEY uq_MfgProcessTxns_Worker (process_entry_id, worker_id),
    KEY ix_MfgProcessTxns_Job (job_id),
    KEY ix_MfgProcessTxns_Process (process_id),
    KEY ix_MfgProcessTxns_Worker2 (worker_id)
);

-- Scrap / dust returned at a stage, received into the scrap register (stock_ledger_id is its
-- tbl_Stock_Movements row).
CREATE TABLE IF NOT EXISTS tbl_Mfg_Scrap_Receipts (
    scrap_receipt_id    INT NOT NULL AUTO_INCREMENT,
    receipt_no          VARCHAR(50) NOT NULL,
    receipt_date        DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    job_id              INT NOT NULL,
    orig_mfg_txn_id     INT NOT NULL,
    process_id          INT NOT NULL,
    worker_id           INT NOT NULL DEFAULT 0,
    worker_name         VARCHAR(150) NOT NULL DEFAULT '',
    material_type       VARCHAR(50) NOT NULL DEFAULT 'GOLD SCRAP',
    gross_wt            DECIMAL(14,3) NOT NULL DEFAULT 0,
    purity              DECIMAL(8,3) NOT NULL DEFAULT 0,
    net_pure_wt         DECIMAL(14,3) NOT NULL DEFAULT 0,
    register_id         INT NOT NULL DEFAULT 7,
    assay_status        VARCHAR(30) NOT NULL DEFAULT 'Pending Assay',
    stock_ledger_id     BIGINT NULL,
    PRIMARY KEY (scrap_receipt_id),
    UNIQUE KEY uq_MfgScrapReceipts_No (receipt_no),
    KEY ix_MfgScrapReceipts_Txn (orig_mfg_txn_id),
    KEY ix_MfgScrapReceipts_Job (job_id)
);

-- Recoverable losses booked at a stage, pending until recovered or written off. The balance is
-- original_pending_wt - recovered_wt - written_off_wt; status OPEN while a balance is left,
-- RECOVERED when none is (shown OVERDUE while open past expected_recovery_date).
CREATE TABLE IF NOT EXISTS tbl_Mfg_Losses (
    loss_id             INT NOT NULL AUTO_INCREMENT,
    loss_date           DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    job_id              INT NOT NULL,
    orig_mfg_txn_id     INT NOT NULL,
    process_id          INT NOT NULL,
    worker_id           INT NOT NULL DEFAULT 0,
    worker_name         VARCHAR(150) NOT NULL DEFAULT '',
    loss_type           VARCHAR(100) NOT NULL DEFAULT 'RECOVERABLE LOSS',
    material_type       VARCHAR(50) NOT NULL DEFAULT 'GOLD',
    purity              DECIMAL(8,3) NOT NULL DEFAULT 91.6,
    original_pending_wt DECIMAL(14,3) NOT NULL DEFAULT 0,
    recovered_wt        DECIMAL(14,3) NOT NULL DEFAULT 0,
    written_off_wt      DECIMAL(14,3) NOT NULL DEFAULT 0,
    expected_recovery_date DATE NULL,
    status              VARCHAR(20) NOT NULL DEFAULT 'OPEN',
    remarks             VARCHAR(500) NOT NULL DEFAULT '',
    created_by          VARCHAR(50) NOT NULL DEFAULT '',
    PRIMARY KEY (loss_id),
    UNIQUE KEY uq_MfgLosses_Txn (orig_mfg_txn_id),
    KEY ix_MfgLosses_Job (job_id)
);

CREATE TABLE IF NOT EXISTS tbl_Mfg_Loss_Recoveries (
    recovery_id         INT NOT NULL AUTO_INCREMENT,
    recovery_no         VARCHAR(50) NOT NULL,
    recovery_date       DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    loss_id             INT NOT NULL,
    recovered_wt        DECIMAL(14,3) NOT NULL DEFAULT 0,
    recovered_purity    DECIMAL(8,3) NOT NULL DEFAULT 0,
    writeoff_wt         DECIMAL(14,3) NOT NULL DEFAULT 0,
    remaining_pending_wt DECIMAL(14,3) NOT NULL DEFAULT 0,
    register_id         INT NOT NULL DEFAULT 7,
    assay_status        VARCHAR(30) NOT NULL DEFAULT 'Pending Assay',
    stock_ledger_id     BIGINT NULL,
    remarks             VARCHAR(500) NOT NULL DEFAULT '',
    created_by          VARCHAR(50) NOT NULL DEFAULT '',
    PRIMARY KEY (recovery_id),
    UNIQUE KEY uq_MfgLossRecoveries_No (recovery_no),
    KEY ix_MfgLossRecoveries_Loss (loss_id)
);

-- ---------------------------------------------------------------------------------------------
-- Stones of a job card: required = the design's stones x target units; issued / set / returned
-- / broken / residue add up the stone transactions (cts are carats).
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS tbl_Mfg_Job_Stones (
    stone_entry_id      INT NOT NULL AUTO_INCREMENT,
    job_id              INT NOT NULL,
    stone_name          VARCHAR(100) NOT NULL,
    stone_type          VARCHAR(30) NOT NULL DEFAULT 'DIAMOND',
    sieve_size          VARCHAR(30) NOT NULL DEFAULT '',
    stone_size_mm       DECIMAL(10,3) NOT NULL DEFAULT 0,
    is_color_stone      TINYINT NOT NULL DEFAULT 0,
    required_pcs        INT NOT NULL DEFAULT 0,
    required_cts        DECIMAL(12,3) NOT NULL DEFAULT 0,
    issued_pcs          INT NOT NULL DEFAULT 0,
    issued_cts          DECIMAL(12,3) NOT NULL DEFAULT 0,
    set_pcs             INT NOT NULL DEFAULT 0,
    set_cts             DECIMAL(12,3) NOT NULL DEFAULT 0,
    returned_pcs        INT NOT NULL DEFAULT 0,
    returned_cts        DECIMAL(12,3) NOT NULL DEFAULT 0,
    broken_pcs          INT NOT NULL DEFAULT 0,
    broken_cts          DECIMAL(12,3) NOT NULL DEFAULT 0,
    residue_cts         DECIMAL(12,3) NOT NULL DEFAULT 0,
    PRIMARY KEY (stone_entry_id),
    KEY ix_MfgJobStones_Job (job_id)
);

-- Stone issues to / returns from a setter (txn_mode ISSUE or RETURN).
CREATE TABLE IF NOT EXISTS tbl_Mfg_Stone_Txns (
    stone_txn_id        INT NOT NULL AUTO_INCREMENT,
    txn_date            DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    job_id              INT NOT NULL,
    stone_entry_id      INT NOT NULL,
    worker_id           INT NOT NULL DEFAULT 0,
    worker_name         VARCHAR(150) NOT NULL DEFAULT '',
    txn_mode            VARCHAR(10) NOT NULL,
    units_in_setting    INT NOT NULL DEFAULT 0,
    issued_pcs          INT NOT NULL DEFAULT 0,
    issued_cts          DECIMAL(12,3) NOT NULL DEFAULT 0,
    used_pcs            INT NOT NULL DEFAULT 0,
    used_cts            DECIMAL(12,3) NOT NULL DEFAULT 0,
    unused_return_pcs   INT NOT NULL DEFAULT 0,
    unused_return_cts   DECIMAL(12,3) NOT NULL DEFAULT 0,
    broken_pcs          INT NOT NULL DEFAULT 0,
    broken_cts          DECIMAL(12,3) NOT NULL DEFAULT 0,
    residue_cts         DECIMAL(12,3) NOT NULL DEFAULT 0,
    register_id         INT NOT NULL DEFAULT 6,
    remarks             VARCHAR(500) NOT NULL DEFAULT '',
    PRIMARY KEY (stone_txn_id),
    KEY ix_MfgStoneTxns_Job (job_id)
);

-- Quality checking of a job card's pieces; approved pieces transferred to finished stock become
-- tags (barcodes, comma list) of the finished register.
CREATE TABLE IF NOT EXISTS tbl_Mfg_Qc_Inspections (
    qc_id               INT NOT NULL AUTO_INCREMENT,
    qc_no               VARCHAR(50) NOT NULL,
    qc_date             DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    job_id              INT NOT NULL,
    process_entry_id    INT NOT NULL DEFAULT 0,
    worker_id           INT NOT NULL DEFAULT 0,
    worker_name         VARCHAR(150) NOT NULL DEFAULT '',
    units_received      INT NOT NULL DEFAULT 0,
    units_approved      INT NOT NULL DEFAULT 0,
    units_rejected      INT NOT NULL DEFAULT 0,
    weight_received     DECIMAL(14,3) NOT NULL DEFAULT 0,
    weight_approved     DECIMAL(14,3) NOT NULL DEFAULT 0,
    weight_rejected     DECIMAL(14,3) NOT NULL DEFAULT 0,
    rejection_reason    VARCHAR(500) NOT NULL DEFAULT '',
    rework_process_id   INT NOT NULL DEFAULT 0,
    checked_by          VARCHAR(100) NOT NULL DEFAULT '',
    transfer_to_stock   TINYINT NOT NULL DEFAULT 0,
    transferred_wt      DECIMAL(14,3) NOT NULL DEFAULT 0,
    huid                VARCHAR(50) NOT NULL DEFAULT '',
    make_name           VARCHAR(100) NOT NULL DEFAULT '',
    register_id         INT NULL,
    barcodes            VARCHAR(2000) NOT NULL DEFAULT '',
    remarks             VARCHAR(500) NOT NULL DEFAULT '',
    PRIMARY KEY (qc_id),
    UNIQUE KEY uq_MfgQcInspections_No (qc_no),
    KEY ix_MfgQcInspections_Job (job_id)
);

-- Melting batches (the melting section's own log: fine gold + copper / alloy melted to a carat).
CREATE TABLE IF NOT EXISTS tbl_Mfg_Melting_Batches (
    melt_id             INT NOT NULL AUTO_INCREMENT,
    melt_batch_no       VARCHAR(50) NOT NULL,
    melt_date           DATE NOT NULL,
    metal_type          VARCHAR(50) NOT NULL DEFAULT 'GOLD',
    source_purity       VARCHAR(20) NOT NULL DEFAULT '24K',
    pure_gold_wt        DECIMAL(14,3) NOT NULL DEFAULT 0,
    target_carat        VARCHAR(20) NOT NULL DEFAULT '18K',
    copper_added        DECIMAL(14,3) NOT NULL DEFAULT 0,
    alloy_added         DECIMAL(14,3) NOT NULL DEFAULT 0,
    actual_output       DECIMAL(14,3) NOT NULL DEFAULT 0,
    melt_loss           DECIMAL(14,3) NOT NULL DEFAULT 0,
    operator_name       VARCHAR(100) NOT NULL DEFAULT '',
    remarks             VARCHAR(500) NOT NULL DEFAULT '',
    created_at          DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (melt_id),
    UNIQUE KEY uq_MfgMeltingBatches_No (melt_batch_no)
);

-- ---------------------------------------------------------------------------------------------
-- What each job card holds on the floor. Into the job: the gold and alloy issued to it, and the
-- alloy / accessories / stones added at its stages (the alloy entered at a Melting stage is the
-- alloy of the gold issue, not added again). Out of the job: scrap returned, direct and
-- recoverable loss, and the weight of the QC-approved pieces transferred to finished stock.
-- metal_in_process_wt is the difference (what is left on the floor; for a completed job what is
-- left is its unexplained variance).
-- ---------------------------------------------------------------------------------------------
CREATE OR REPLACE VIEW vw_Mfg_Job_Balances AS
SELECT j.job_id,
       IFNULL(gi.std_gold_wt, 0) AS std_gold_issued_wt,
       IFNULL(gi.alloy_wt, 0) AS alloy_issued_wt,
       IFNULL(t.added_wt, 0) AS stage_added_wt,
       IFNULL(t.direct_loss_wt, 0) AS direct_loss_wt,
       IFNULL(t.scrap_wt, 0) AS scrap_returned_wt,
       IFNULL(t.recoverable_loss_wt, 0) AS recoverable_loss_wt,
       IFNULL(l.pending_wt, 0) AS pending_loss_wt,
       IFNULL(q.transferred_wt, 0) AS transferred_wt,
       IFNULL(gi.std_gold_wt, 0) + IFNULL(gi.alloy_wt, 0) + IFNULL(t.added_wt, 0)
         - IFNULL(t.direct_loss_wt, 0) - IFNULL(t.scrap_wt, 0) - IFNULL(t.recoverable_loss_wt, 0)
         - IFNULL(q.transferred_wt, 0) AS metal_in_process_wt
FROM tbl_Mfg_Job_Cards j
LEFT JOIN (SELECT job_id, SUM(std_gold_wt) AS std_gold_wt, SUM(issued_alloy_wt) AS alloy_wt
           FROM tbl_Mfg_Gold_Issues GROUP BY job_id) gi ON gi.job_id = j.job_id
LEFT JOIN (SELECT x.job_id,
                  SUM(IF(p.process_category = 'Melting', 0, x.alloy_wt) + x.accessories_wt + x.stone_wt_added) AS added_wt,
                  SUM(x.direct_loss_wt) AS direct_loss_wt, SUM(x.scrap_returned_wt) AS scrap_wt,
                  SUM(x.recoverable_loss_wt) AS recoverable_loss_wt
           FROM tbl_Mfg_Process_Txns x
           LEFT JOIN tbl_Mfg_Processes p ON p.process_id = x.process_id
           GROUP BY x.job_id) t ON t.job_id = j.job_id
LEFT JOIN (SELECT job_id, SUM(GREATEST(original_pending_wt - recovered_wt - written_off_wt, 0)) AS pending_wt
           FROM tbl_Mfg_Losses GROUP BY job_id) l ON l.job_id = j.job_id
LEFT JOIN (SELECT job_id, SUM(transferred_wt) AS transferred_wt
           FROM tbl_Mfg_Qc_Inspections GROUP BY job_id) q ON q.job_id = j.job_id;

-- ---------------------------------------------------------------------------------------------
-- Seed: what a first start needs.
-- ---------------------------------------------------------------------------------------------

-- The registers the Manufacturing screens name by id (gold issue from 22 SGR, alloy from 4,
-- stones from 5 / 6, scrap and recovered loss into 7 MGR, finished pieces into 8 NGR / 9 NDR;
-- 23 is the gold kept for manufacturing). Each is added only where its id, code and name are free.
INSERT IGNORE INTO tbl_Register_Master
    (RegisterID, RegisterCode, RegisterName, GroupName, RegisterType, Category, SortOrder, AllowNegativeStock, IsSystemRegister, Remarks)
VALUES
    (4, 'CUR', 'COPPER REGISTER', 'RAW STOCK', 'OTHER', 'COPPER', 40, 1, 1, 'Alloy (copper) for manufacturing'),
    (5, 'CSR', 'COLOUR STONE REGISTER', 'STONES & GEMS', 'OTHER', 'COLOUR STONE', 50, 1, 1, 'Loose colour stones'),
    (6, 'DSR', 'LOOSE DIAMOND REGISTER', 'STONES & GEMS', 'OTHER', 'STONES', 60, 1, 1, 'Loose diamonds'),
    (7, 'MGR', 'MELTED GOLD REGISTER', 'INTERNAL PROCESS', 'OTHER', 'MELTED GOLD', 70, 1, 1, 'Manufacturing scrap and recovered loss'),
    (8, 'NGR', 'NEW GOLD REGISTER', 'JEWELLERY', 'STOCK', 'GOLD', 80, 1, 1, 'Finished gold jewellery from manufacturing'),
    (9, 'NDR', 'NEW DIAMOND REGISTER', 'JEWELLERY', 'STOCK', 'DIAMOND', 90, 1, 1, 'Finished diamond jewellery from manufacturing'),
    (22, 'SGR', 'STANDARD GOLD REGISTER', 'BULLION', 'OTHER', 'STANDARD GOLD', 220, 1, 1, 'Standard (fine) gold issued to manufacturing'),
    (23, 'MFG', 'MANUFACTURING GOLD REGISTER', 'INTERNAL PROCESS', 'OTHER', 'GOLD', 230, 1, 1, 'Gold kept for manufacturing');

-- The stages of a job card, seeded only into an empty process master.
INSERT INTO tbl_Mfg_Processes (process_code, process_name, process_category, sequence_no, standard_loss_pct, recovery_days)
SELECT s.code, s.name, s.cat, s.seq, s.loss, s.days
FROM (SELECT 'MELTING' AS code, 'MELTING' AS name, 'Melting' AS cat, 1 AS seq, 0.200 AS loss, 7 AS days
      UNION ALL SELECT 'CASTING', 'CASTING', 'Casting', 2, 0.500, 7
      UNION ALL SELECT 'FILING', 'FILING', 'Pre-Finishing', 3, 0.500, 15
      UNION ALL SELECT 'PRE_POLISH', 'PRE POLISH', 'Pre-Finishing', 4, 0.300, 15
      UNION ALL SELECT 'ASSEMBLY', 'ASSEMBLY', 'Pre-Finishing', 5, 0.200, 15
      UNION ALL SELECT 'STONE_SETTING', 'STONE SETTING', 'Stone Setting', 6, 0.200, 15
      UNION ALL SELECT 'FINAL_POLISH', 'FINAL POLISH', 'Final Finishing', 7, 0.300, 30
      UNION ALL SELECT 'COLOUR_ETCHING', 'COLOUR ETCHING', 'Final Finishing', 8, 0.100, 30
      UNION ALL SELECT 'HALLMARKING', 'HALLMARKING', 'Final Finishing', 9, 0.000, 30
      UNION ALL SELECT 'QC', 'QUALITY CHECKING', 'Quality Checking', 10, 0.000, 30) s
WHERE NOT EXISTS (SELECT 1 FROM tbl_Mfg_Processes);

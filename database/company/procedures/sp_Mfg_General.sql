-- sp_Mfg_General (company database): the Manufacturing window's masters, lookups, number previews
-- and reports (tables in tables/mfg.sql). Saves answer one Status ('SUCCESS' / 'ERROR') and
-- Message row; MfgService turns ERROR into the message the screen shows.
--   GET_PROCESSES          IncludeInactive (1/0) -> the process master in sequence order
--   GET_ARTISANS           IncludeInactive -> the workers, with the processes they are mapped to
--   GET_SETTINGS_DATA      0 processes, 1 workers, 2 worker-process maps, 3 alloy recipes
--   SAVE_PROCESS           ProcessId (0 new), ProcessCode, ProcessName, ProcessCategory, SequenceNo,
--                          StandardLossPct, IsOutsource, IsActive, RecoveryDays; refuses a blank
--                          name and a code or name another process has. A sequence number another
--                          process holds moves that process and the ones after it down one.
--   REORDER_PROCESS        ProcessId, Direction UP / DOWN: swaps places with the neighbour
--   DELETE_PROCESS         ProcessId; refused once a job card has used the process
--   SAVE_WORKER            WorkerId (0 new), WorkerCode (blank: the next WRK-nnn), WorkerName,
--                          Mobile, SkillCategory, IsActive -> Status, Message, WorkerId, WorkerCode;
--                          refuses a blank name and a code another worker has
--   SAVE_WORKER_PROCESS_MAP WorkerId, ProcessId, IsActive: maps / unmaps one pair
--   SAVE_ALLOY_RECIPE      RecipeId (0 new), TargetColour, TargetCarat, ComponentName,
--                          ComponentRatioPct, ComponentPurity, RegisterId, IsActive; refuses a blank
--                          component and a component the colour and carat already have
--   GET_MAPPED_WORKERS_FOR_PROCESS ProcessId, JobId -> the active workers mapped to the process
--                          with what each was issued / returned at that stage of the job
--   GET_STOCK_REGISTERS_FOR_MFG the active registers with their balances (opening + movements)
--   GET_NEXT_DESIGN_CODE   NextDesignCode, NextQrId (a preview; SAVE_DESIGN takes the number)
--   GET_ITEMS / GET_CATEGORIES the item and category names of the masters
--   GET_DESIGNS            the designs, newest first, with how many job cards use each
--   GET_DESIGN_DETAILS     DesignId (or DesignCode) -> 0 the design, 1 its stones
--   GET_NEXT_JOB_NO        NextJobNo, GET_NEXT_MELT_BATCH NextBatchNo: previews of the next
--                          sp_GetNextSequenceNumber numbers (MFG_JOB / JOB, MFG_MELT / MB)
--   GET_MFG_REPORTS        ReportType JOB_CARDS, PROCESS, WORKER, PROCESS_VS_WORKER (GroupMode
--                          PROCESS_TO_WORKER / WORKER_TO_PROCESS), SCRAP_CENTRAL, LOSS_RECOVERY,
--                          STONE, FINISHED_STOCK; FromDate, ToDate, JobId, ProcessId, WorkerId
--                          (0 = all), Status (ALL or a status), SearchText
-- A stage counts units (HasUnits / has_units) when it is a Stone Setting, Final Finishing or
-- Quality Checking process or comes after the first Stone Setting process.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Mfg_General(IN p_data LONGTEXT)
main: BEGIN
    DECLARE v_op VARCHAR(60) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_inactive TINYINT DEFAULT IF(IFNULL(JSON_VALUE(p_data, '$.IncludeInactive'), '0') IN ('1', 'true'), 1, 0);
    DECLARE v_fy VARCHAR(10);
    DECLARE v_next VARCHAR(100);
    DECLARE v_stone_seq INT;

    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        ROLLBACK;
        RESIGNAL;
    END;

    SET v_fy = CONCAT(LPAD(MOD(YEAR(CURDATE()) - IF(MONTH(CURDATE()) < 4, 1, 0), 100), 2, '0'), '-',
                      LPAD(MOD(YEAR(CURDATE()) + IF(MONTH(CURDATE()) < 4, 0, 1), 100), 2, '0'));
    SELECT IFNULL(MIN(sequence_no), 999999) INTO v_stone_seq
    FROM tbl_Mfg_Processes WHERE process_category = 'Stone Setting';

    IF v_op = 'GET_PROCESSES' THEN
        SELECT p.process_id, p.process_code, p.process_name, p.process_category, p.sequence_no,
               p.sequence_no AS display_order, p.standard_loss_pct, p.is_outsource, p.is_active, p.recovery_days,
               (SELECT COUNT(*) FROM tbl_Mfg_Process_Txns t WHERE t.process_id = p.process_id) AS used_tx_count
        FROM tbl_Mfg_Processes p
        WHERE v_inactive = 1 OR p.is_active = 1
        ORDER BY p.sequence_no, p.process_id;

    ELSEIF v_op = 'GET_ARTISANS' THEN
        SELECT w.worker_id AS artisan_id, w.worker_code AS artisan_code, w.worker_name AS artisan_name,
               w.mobile AS phone, w.skill_category, w.allowed_loss_pct, w.is_active,
               IFNULL((SELECT GROUP_CONCAT(p.process_name ORDER BY p.sequence_no SEPARATOR ', ')
                       FROM tbl_Mfg_Worker_Process_Map m
                       JOIN tbl_Mfg_Processes p ON p.process_id = m.process_id
                       WHERE m.worker_id = w.worker_id AND m.is_active = 1), '') AS mapped_processes,
               (SELECT COUNT(*) FROM tbl_Mfg_Process_Txns t WHERE t.worker_id = w.worker_id) AS used_tx_count
        FROM tbl_Mfg_Workers w
        WHERE v_inactive = 1 OR w.is_active = 1
        ORDER BY w.worker_name, w.worker_id;

    ELSEIF v_op = 'GET_SETTINGS_DATA' THEN
        SELECT p.process_id, p.process_code, p.process_name, p.process_category, p.sequence_no,
               p.sequence_no AS display_order, p.standard_loss_pct, p.is_outsource, p.is_active, p.recovery_days,
               (SELECT COUNT(*) FROM tbl_Mfg_Process_Txns t WHERE t.process_id = p.process_id) AS used_tx_count
        FROM tbl_Mfg_Processes p
        ORDER BY p.sequence_no, p.process_id;

        SELECT w.worker_id, w.worker_code, w.worker_name, w.mobile, w.skill_category, w.allowed_loss_pct, w.is_active
        FROM tbl_Mfg_Workers w
        ORDER BY w.worker_name, w.worker_id;

        SELECT m.map_id, m.worker_id, w.worker_code, w.worker_name, w.mobile,
               m.process_id, p.process_code, p.process_name, p.process_category, p.sequence_no, m.is_active
        FROM tbl_Mfg_Worker_Process_Map m
        JOIN tbl_Mfg_Workers w ON w.worker_id = m.worker_id
        JOIN tbl_Mfg_Processes p ON p.process_id = m.process_id
        ORDER BY w.worker_name, p.sequence_no;

        SELECT r.recipe_id, r.target_colour, r.target_carat, r.component_name, r.component_ratio_pct,
               r.component_purity, r.register_id, IFNULL(rm.RegisterName, '') AS register_name, r.is_active
        FROM tbl_Mfg_Alloy_Recipes r
        LEFT JOIN tbl_Register_Master rm ON rm.RegisterID = r.register_id
        ORDER BY r.target_colour, r.target_carat, r.component_name;

    ELSEIF v_op = 'SAVE_PROCESS' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ProcessId'), 0);
            DECLARE v_code VARCHAR(30) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.ProcessCode'), '')));
            DECLARE v_name VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.ProcessName'), '')));
            DECLARE v_cat VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.ProcessCategory'), ''));
            DECLARE v_seq INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.SequenceNo'), 0);
            DECLARE v_exists INT DEFAULT 0;

            IF v_cat = '' THEN SET v_cat = 'Pre-Finishing'; END IF;
            IF v_code = '' THEN SET v_code = LEFT(REPLACE(v_name, ' ', '_'), 30); END IF;
            SELECT COUNT(*) INTO v_exists FROM tbl_Mfg_Processes WHERE process_id = v_id;

            IF v_name = '' THEN
                SELECT 'ERROR' AS Status, 'Process Name is required.' AS Message;
            ELSEIF v_id > 0 AND v_exists = 0 THEN
                SELECT 'ERROR' AS Status, 'The process was not found.' AS Message;
            ELSEIF EXISTS (SELECT 1 FROM tbl_Mfg_Processes WHERE process_name = v_name AND process_id <> v_id) THEN
                SELECT 'ERROR' AS Status, CONCAT('Process ', v_name, ' already exists.') AS Message;
            ELSEIF EXISTS (SELECT 1 FROM tbl_Mfg_Processes WHERE process_code = v_code AND process_id <> v_id) THEN
                SELECT 'ERROR' AS Status, CONCAT('Process code ', v_code, ' already exists.') AS Message;
            ELSE
                START TRANSACTION;
                IF v_seq <= 0 THEN
                    SELECT IFNULL(MAX(sequence_no), 0) + 1 INTO v_seq FROM tbl_Mfg_Processes WHERE process_id <> v_id;
                END IF;
                IF EXISTS (SELECT 1 FROM tbl_Mfg_Processes WHERE sequence_no = v_seq AND process_id <> v_id) THEN
                    UPDATE tbl_Mfg_Processes SET sequence_no = sequence_no + 1
                    WHERE sequence_no >= v_seq AND process_id <> v_id;
                END IF;
                IF v_exists = 0 THEN
                    INSERT INTO tbl_Mfg_Processes (process_code, process_name) VALUES (v_code, v_name);
                    SET v_id = LAST_INSERT_ID();
                END IF;
                UPDATE tbl_Mfg_Processes
                SET process_code = v_code, process_name = v_name, process_category = v_cat, sequence_no = v_seq,
                    standard_loss_pct = IFNULL(JSON_VALUE(p_data, '$.StandardLossPct'), 0),
                    is_outsource = IF(IFNULL(JSON_VALUE(p_data, '$.IsOutsource'), '0') IN ('1', 'true'), 1, 0),
                    is_active = IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0),
                    recovery_days = IFNULL(JSON_VALUE(p_data, '$.RecoveryDays'), 30)
                WHERE process_id = v_id;
                COMMIT;
                SELECT 'SUCCESS' AS Status,
                       CONCAT('Process ', v_name, IF(v_exists = 0, ' added.', ' updated.')) AS Message,
                       v_id AS ProcessId;
            END IF;
        END;

    ELSEIF v_op = 'REORDER_PROCESS' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ProcessId'), 0);
            DECLARE v_dir VARCHAR(10) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Direction'), '')));
            DECLARE v_seq INT DEFAULT NULL;
            DECLARE v_other INT DEFAULT NULL;
            DECLARE v_oseq INT DEFAULT NULL;

            SELECT sequence_no INTO v_seq FROM tbl_Mfg_Processes WHERE process_id = v_id;
            IF v_seq IS NULL THEN
                SELECT 'ERROR' AS Status, 'The process was not found.' AS Message;
            ELSEIF v_dir NOT IN ('UP', 'DOWN') THEN
                SELECT 'ERROR' AS Status, 'Direction must be UP or DOWN.' AS Message;
            ELSE
                IF v_dir = 'UP' THEN
                    SELECT process_id, sequence_no INTO v_other, v_oseq FROM tbl_Mfg_Processes
                    WHERE process_id <> v_id AND (sequence_no < v_seq OR (sequence_no = v_seq AND process_id < v_id))
                    ORDER BY sequence_no DESC, process_id DESC LIMIT 1;
                ELSE
                    SELECT process_id, sequence_no INTO v_other, v_oseq FROM tbl_Mfg_Processes
                    WHERE process_id <> v_id AND (sequence_no > v_seq OR (sequence_no = v_seq AND process_id > v_id))
                    ORDER BY sequence_no, process_id LIMIT 1;
                END IF;
                IF v_other IS NULL THEN
                    SELECT 'SUCCESS' AS Status,
                           IF(v_dir = 'UP', 'The process is already first.', 'The process is already last.') AS Message;
                ELSE
                    IF v_oseq = v_seq THEN
                        SET v_oseq = v_seq + IF(v_dir = 'UP', -1, 1);
                    END IF;
                    START TRANSACTION;
                    UPDATE tbl_Mfg_Processes SET sequence_no = v_seq WHERE process_id = v_other;
                    UPDATE tbl_Mfg_Processes SET sequence_no = v_oseq WHERE process_id = v_id;
                    COMMIT;
                    SELECT 'SUCCESS' AS Status, 'Process order updated.' AS Message;
                END IF;
            END IF;
        END;

    ELSEIF v_op = 'DELETE_PROCESS' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ProcessId'), 0);
            DECLARE v_name VARCHAR(100) DEFAULT NULL;
            DECLARE v_used INT DEFAULT 0;

            SELECT process_name INTO v_name FROM tbl_Mfg_Processes WHERE process_id = v_id;
            SELECT (SELECT COUNT(*) FROM tbl_Mfg_Process_Txns WHERE process_id = v_id)
                 + (SELECT COUNT(*) FROM tbl_Mfg_Job_Stages WHERE process_id = v_id)
                 + (SELECT COUNT(*) FROM tbl_Mfg_Job_Cards WHERE current_process_id = v_id AND status <> 'Pending')
                 + (SELECT COUNT(*) FROM tbl_Mfg_Qc_Inspections WHERE rework_process_id = v_id)
              INTO v_used;
            IF v_name IS NULL THEN
                SELECT 'ERROR' AS Status, 'The process was not found.' AS Message;
            ELSEIF v_used > 0 THEN
                SELECT 'ERROR' AS Status,
                       CONCAT('Process ', v_name, ' is already used by job cards and cannot be deleted.') AS Message;
            ELSE
                START TRANSACTION;
                DELETE FROM tbl_Mfg_Worker_Process_Map WHERE process_id = v_id;
                UPDATE tbl_Mfg_Job_Cards SET current_process_id = NULL WHERE current_process_id = v_id;
                DELETE FROM tbl_Mfg_Processes WHERE process_id = v_id;
                COMMIT;
                SELECT 'SUCCESS' AS Status, CONCAT('Process ', v_name, ' deleted.') AS Message;
            END IF;
        END;

    ELSEIF v_op = 'SAVE_WORKER' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.WorkerId'), 0);
            DECLARE v_code VARCHAR(30) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.WorkerCode'), '')));
            DECLARE v_name VARCHAR(150) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.WorkerName'), ''));
            DECLARE v_exists INT DEFAULT 0;
            DECLARE v_n INT DEFAULT 0;

            SELECT COUNT(*) INTO v_exists FROM tbl_Mfg_Workers WHERE worker_id = v_id;
            IF v_code = '' THEN
                SELECT IFNULL(MAX(CAST(SUBSTRING(worker_code, 5) AS UNSIGNED)), 0) INTO v_n
                FROM tbl_Mfg_Workers WHERE worker_code REGEXP '^WRK-[0-9]+$';
                SET v_code = CONCAT('WRK-', LPAD(v_n + 1, 3, '0'));
            END IF;

            IF v_name = '' THEN
                SELECT 'ERROR' AS Status, 'Worker Name is required.' AS Message;
            ELSEIF v_id > 0 AND v_exists = 0 THEN
                SELECT 'ERROR' AS Status, 'The worker was not found.' AS Message;
            ELSEIF EXISTS (SELECT 1 FROM tbl_Mfg_Workers WHERE worker_code = v_code AND worker_id <> v_id) THEN
                SELECT 'ERROR' AS Status, CONCAT('Worker code ', v_code, ' already exists.') AS Message;
            ELSE
                START TRANSACTION;
                IF v_exists = 0 THEN
                    INSERT INTO tbl_Mfg_Workers (worker_code, worker_name) VALUES (v_code, v_name);
                    SET v_id = LAST_INSERT_ID();
                END IF;
                UPDATE tbl_Mfg_Workers
                SET worker_code = v_code, worker_name = v_name,
                    mobile = TRIM(IFNULL(JSON_VALUE(p_data, '$.Mobile'), '')),
                    skill_category = TRIM(IFNULL(JSON_VALUE(p_data, '$.SkillCategory'), '')),
                    is_active = IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0)
                WHERE worker_id = v_id;
                COMMIT;
                SELECT 'SUCCESS' AS Status,
                       CONCAT('Worker ', v_name, IF(v_exists = 0, ' added.', ' updated.')) AS Message,
                       v_id AS WorkerId, v_code AS WorkerCode;
            END IF;
        END;

    ELSEIF v_op = 'SAVE_WORKER_PROCESS_MAP' THEN
        BEGIN
            DECLARE v_wid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.WorkerId'), 0);
            DECLARE v_pid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ProcessId'), 0);
            DECLARE v_act TINYINT DEFAULT IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0);

            IF NOT EXISTS (SELECT 1 FROM tbl_Mfg_Workers WHERE worker_id = v_wid) THEN
                SELECT 'ERROR' AS Status, 'The worker was not found.' AS Message;
            ELSEIF NOT EXISTS (SELECT 1 FROM tbl_Mfg_Processes WHERE process_id = v_pid) THEN
                SELECT 'ERROR' AS Status, 'The process was not found.' AS Message;
            ELSE
                INSERT INTO tbl_Mfg_Worker_Process_Map (worker_id, process_id, is_active)
                VALUES (v_wid, v_pid, v_act)
                ON DUPLICATE KEY UPDATE is_active = v_act;
                SELECT 'SUCCESS' AS Status,
                       IF(v_act = 1, 'Worker mapped to the process.', 'Worker unmapped from the process.') AS Message;
            END IF;
        END;

    ELSEIF v_op = 'SAVE_ALLOY_RECIPE' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.RecipeId'), 0);
            DECLARE v_colour VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.TargetColour'), ''));
            DECLARE v_carat VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.TargetCarat'), '')));
            DECLARE v_comp VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.ComponentName'), ''));
            DECLARE v_exists INT DEFAULT 0;

            IF v_colour = '' THEN SET v_colour = 'Yellow Gold'; END IF;
            IF v_carat = '' THEN SET v_carat = 'ALL'; END IF;
            SELECT COUNT(*) INTO v_exists FROM tbl_Mfg_Alloy_Recipes WHERE recipe_id = v_id;

            IF v_comp = '' THEN
                SELECT 'ERROR' AS Status, 'Component Name is required.' AS Message;
            ELSEIF v_id > 0 AND v_exists = 0 THEN
                SELECT 'ERROR' AS Status, 'The alloy recipe was not found.' AS Message;
            ELSEIF EXISTS (SELECT 1 FROM tbl_Mfg_Alloy_Recipes
                           WHERE target_colour = v_colour AND target_carat = v_carat AND component_name = v_comp
                             AND recipe_id <> v_id) THEN
                SELECT 'ERROR' AS Status,
                       CONCAT(v_colour, ' (', v_carat, ') already has the component ', v_comp, '.') AS Message;
            ELSE
                START TRANSACTION;
                IF v_exists = 0 THEN
                    INSERT INTO tbl_Mfg_Alloy_Recipes (target_colour, target_carat, component_name)
                    VALUES (v_colour, v_carat, v_comp);
                    SET v_id = LAST_INSERT_ID();
                END IF;
                UPDATE tbl_Mfg_Alloy_Recipes
                SET target_colour = v_colour, target_carat = v_carat, component_name = v_comp,
                    component_ratio_pct = IFNULL(JSON_VALUE(p_data, '$.ComponentRatioPct'), 0),
                    component_purity = IFNULL(JSON_VALUE(p_data, '$.ComponentPurity'), 0),
                    register_id = IFNULL(JSON_VALUE(p_data, '$.RegisterId'), 4),
                    is_active = IF(IFNULL(JSON_VALUE(p_data, '$.IsActive'), '1') IN ('1', 'true'), 1, 0)
                WHERE recipe_id = v_id;
                COMMIT;
                SELECT 'SUCCESS' AS Status,
                       CONCAT('Alloy recipe ', v_colour, ' / ', v_comp, IF(v_exists = 0, ' added.', ' updated.')) AS Message,
                       v_id AS RecipeId;
            END IF;
        END;

    ELSEIF v_op = 'GET_MAPPED_WORKERS_FOR_PROCESS' THEN
        BEGIN
            DECLARE v_pid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ProcessId'), 0);
            DECLARE v_job INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.JobId'), 0);

            SELECT w.worker_id AS WorkerId, w.worker_code AS WorkerCode, w.worker_name AS WorkerName, w.mobile AS Mobile,
                   p.process_id AS ProcessId, p.process_name AS ProcessName, p.process_category AS ProcessCategory,
                   IF(p.process_category IN ('Stone Setting', 'Final Finishing', 'Quality Checking')
                      OR p.sequence_no >= v_stone_seq, 1, 0) AS HasUnits,
                   IFNULL(t.units_issued, 0) AS IssuedUnits, IFNULL(t.gross_wt, 0) AS IssuedWt,
                   IFNULL(t.units_returned, 0) AS ReturnedUnits, IFNULL(t.output_wt, 0) AS ReturnedWt,
                   IFNULL(t.direct_loss_wt, 0) AS DirectLossWt, IFNULL(t.scrap_wt, 0) AS ScrapWt,
                   IFNULL(t.pending_loss_wt, 0) AS PendingLossWt, IFNULL(t.other_return_wt, 0) AS OtherReturnWt,
                   IFNULL(t.variance_wt, 0) AS VarianceWt, IFNULL(t.tx_count, 0) AS TxCount,
                   CASE WHEN IFNULL(t.open_count, 0) > 0 THEN 'In Process'
                        WHEN IFNULL(t.tx_count, 0) > 0 THEN 'Completed'
                        ELSE 'Available' END AS WorkerStatus
            FROM tbl_Mfg_Worker_Process_Map m
            JOIN tbl_Mfg_Workers w ON w.worker_id = m.worker_id AND w.is_active = 1
            JOIN tbl_Mfg_Processes p ON p.process_id = m.process_id
            LEFT JOIN (SELECT x.worker_id, SUM(x.units_issued) AS units_issued, SUM(x.gross_wt) AS gross_wt,
                              SUM(x.units_returned) AS units_returned, SUM(x.output_wt) AS output_wt,
                              SUM(x.direct_loss_wt) AS direct_loss_wt, SUM(x.scrap_returned_wt) AS scrap_wt,
                              SUM(IFNULL(l.original_pending_wt - l.recovered_wt - l.written_off_wt, 0)) AS pending_loss_wt,
                              SUM(x.other_return_wt) AS other_return_wt, SUM(x.unexplained_variance_wt) AS variance_wt,
                              COUNT(*) AS tx_count, SUM(IF(x.status = 'ISSUED', 1, 0)) AS open_count
                       FROM tbl_Mfg_Process_Txns x
                       LEFT JOIN tbl_Mfg_Losses l ON l.orig_mfg_txn_id = x.mfg_txn_id
                       WHERE x.process_id = v_pid AND x.job_id = v_job
                       GROUP BY x.worker_id) t ON t.worker_id = w.worker_id
            WHERE m.process_id = v_pid AND m.is_active = 1
            ORDER BY w.worker_name;
        END;

    ELSEIF v_op = 'GET_STOCK_REGISTERS_FOR_MFG' THEN
        BEGIN
            DECLARE v_cfy INT DEFAULT YEAR(CURDATE()) - IF(MONTH(CURDATE()) < 4, 1, 0);

            SELECT rm.RegisterID, rm.RegisterCode, rm.RegisterName, rm.Category,
                   ROUND(IFNULL(o.Grwt, 0) + IFNULL(m.grwt, 0), 3) AS AvailableGrwt,
                   ROUND(IFNULL(o.Ntwt24 + o.Ntwt22 + o.Ntwt18, 0) + IFNULL(m.ntwt, 0), 3) AS AvailableNtwt
            FROM tbl_Register_Master rm
            LEFT JOIN (SELECT RegisterID, MAX(FinYear) AS oby FROM tbl_Stock_Opening
                       WHERE FinYear <= v_cfy GROUP BY RegisterID) ob ON ob.RegisterID = rm.RegisterID
            LEFT JOIN tbl_Stock_Opening o ON o.RegisterID = ob.RegisterID AND o.FinYear = ob.oby
            LEFT JOIN (SELECT s.RegisterId, SUM(s.InGrwt - s.OutGrwt) AS grwt, SUM(s.InNtwt - s.OutNtwt) AS ntwt
                       FROM tbl_Stock_Movements s
                       LEFT JOIN (SELECT RegisterID, MAX(FinYear) AS oby FROM tbl_Stock_Opening
                                  WHERE FinYear <= v_cfy GROUP BY RegisterID) sb ON sb.RegisterID = s.RegisterId
                       WHERE s.RegisterId IS NOT NULL
                         AND (sb.oby IS NULL OR s.TrDate >= MAKEDATE(sb.oby, 1) + INTERVAL 3 MONTH)
                       GROUP BY s.RegisterId) m ON m.RegisterId = rm.RegisterID
            WHERE rm.IsActive = 1
            ORDER BY rm.SortOrder, rm.RegisterID;
        END;

    ELSEIF v_op = 'GET_NEXT_DESIGN_CODE' THEN
        BEGIN
            DECLARE v_n INT DEFAULT 0;
            SELECT IFNULL(MAX(design_seq), 0) + 1 INTO v_n FROM tbl_Mfg_Designs;
            SELECT CONCAT('DSN', 1000 + v_n, '/', DATE_FORMAT(CURDATE(), '%y')) AS NextDesignCode,
                   CONCAT('QR-', 1000 + v_n) AS NextQrId;
        END;

    ELSEIF v_op = 'GET_ITEMS' THEN
        SELECT ItemName FROM tbl_Items ORDER BY ItemName;

    ELSEIF v_op = 'GET_CATEGORIES' THEN
        SELECT CategoryName FROM tbl_Categories WHERE IsActive = 1 ORDER BY CategoryName;

    ELSEIF v_op = 'GET_DESIGNS' THEN
        SELECT d.design_id, d.design_code, d.qr_id, d.item_name, d.category_name, d.metal_name, d.carat_purity,
               d.gross_wt AS target_gross_wt, d.net_wt AS target_net_wt, d.diamond_cts AS target_diamond_cts,
               d.color_cts AS target_color_cts, d.total_stone_pcs, d.image_base64, d.stl_file_name, d.stl_file_size,
               d.tech_chart_name, d.tech_chart_type, d.thumbnail_base64, d.description,
               (SELECT COUNT(*) FROM tbl_Mfg_Job_Cards j WHERE j.design_id = d.design_id) AS job_card_count
        FROM tbl_Mfg_Designs d
        ORDER BY d.design_id DESC;

    ELSEIF v_op = 'GET_DESIGN_DETAILS' THEN
        BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.DesignId'), 0);
            DECLARE v_code VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.DesignCode'), ''));

            IF v_id <= 0 THEN
                SELECT IFNULL(MAX(design_id), 0) INTO v_id FROM tbl_Mfg_Designs WHERE design_code = v_code;
            END IF;

            SELECT d.design_id, d.design_code, d.qr_id, d.item_name, d.category_name, d.metal_name, d.carat_purity,
                   d.gross_wt AS target_gross_wt, d.net_wt AS target_net_wt, d.diamond_cts AS target_diamond_cts,
                   d.color_cts AS target_color_cts, d.total_stone_pcs, d.image_base64, d.stl_file_name, d.stl_file_size,
                   d.stl_file_base64, d.tech_chart_name, d.tech_chart_type, d.tech_chart_base64, d.thumbnail_base64,
                   d.description,
                   (SELECT COUNT(*) FROM tbl_Mfg_Job_Cards j WHERE j.design_id = d.design_id) AS job_card_count
            FROM tbl_Mfg_Designs d
            WHERE d.design_id = v_id;

            SELECT s.design_stone_id, s.sl_no, s.stone_name, s.stone_type, s.stone_size_mm, s.pcs, s.carat_weight,
                   s.is_color_stone
            FROM tbl_Mfg_Design_Stones s
            WHERE s.design_id = v_id
            ORDER BY s.sl_no, s.design_stone_id;
        END;

    ELSEIF v_op = 'GET_NEXT_JOB_NO' THEN
        CALL sp_GetNextSequenceNumber('PEEK:MFG_JOB', '', v_fy, 'JOB', v_next);
        SELECT v_next AS NextJobNo;

    ELSEIF v_op = 'GET_NEXT_MELT_BATCH' THEN
        CALL sp_GetNextSequenceNumber('PEEK:MFG_MELT', '', v_fy, 'MB', v_next);
        SELECT v_next AS NextBatchNo;

    ELSEIF v_op = 'GET_MFG_REPORTS' THEN
        BEGIN
            DECLARE v_type VARCHAR(40) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.ReportType'), '')));
            DECLARE v_from DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.FromDate'), ''), '1900-01-01'), 10));
            DECLARE v_to DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.ToDate'), ''), '2999-12-31'), 10));
            DECLARE v_job INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.JobId'), 0);
            DECLARE v_pid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ProcessId'), 0);
            DECLARE v_wid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.WorkerId'), 0);
            DECLARE v_status VARCHAR(30) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Status'), 'ALL')));
            DECLARE v_group VARCHAR(30) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.GroupMode'), 'PROCESS_TO_WORKER')));
            DECLARE v_search VARCHAR(200) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.SearchText'), ''));

            IF v_status = '' THEN SET v_status = 'ALL'; END IF;

            IF v_type = 'JOB_CARDS' THEN
                SELECT j.job_id AS JobId, j.job_no AS JobNo, j.job_date AS JobDate, j.item_name AS ItemName,
                       j.category_name AS CategoryName, j.design_code AS DesignCode, j.carat_purity AS CaratPurity,
                       j.target_purity AS TargetPurity, j.target_colour AS TargetColour, j.target_units AS TargetUnits,
                       j.completed_units AS CompletedUnits, j.rejected_units AS RejectedUnits,
                       j.transferred_units AS TransferredUnits, j.current_process AS CurrentProcess, j.status AS Status,
                       j.target_date AS TargetDate,
                       IF(j.status <> 'Completed' AND j.target_date < CURDATE(), 1, 0) AS IsDelayed,
                       IF(IFNULL(j.design_id, 0) > 0, 1, 0) AS HasDesign,
                       b.std_gold_issued_wt AS StdGoldIssuedWt, b.alloy_issued_wt AS AlloyIssuedWt,
                       b.stage_added_wt AS StageAddedWt, b.scrap_returned_wt AS ScrapReturnedWt,
                       b.direct_loss_wt AS DirectLossWt, b.recoverable_loss_wt AS RecoverableLossWt,
                       b.pending_loss_wt AS PendingLossWt, b.transferred_wt AS FinishedWt,
                       b.metal_in_process_wt AS MetalInProcessWt
                FROM tbl_Mfg_Job_Cards j
                JOIN vw_Mfg_Job_Balances b ON b.job_id = j.job_id
                WHERE j.job_date BETWEEN v_from AND v_to
                  AND (v_job <= 0 OR j.job_id = v_job)
                  AND (v_pid <= 0 OR j.current_process_id = v_pid)
                  AND (v_wid <= 0 OR EXISTS (SELECT 1 FROM tbl_Mfg_Process_Txns x WHERE x.job_id = j.job_id AND x.worker_id = v_wid))
                  AND (v_status = 'ALL' OR UPPER(j.status) = v_status)
                  AND (v_search = '' OR j.job_no LIKE CONCAT('%', v_search, '%') OR j.item_name LIKE CONCAT('%', v_search, '%')
                       OR j.design_code LIKE CONCAT('%', v_search, '%'))
                ORDER BY j.job_date DESC, j.job_id DESC;

            ELSEIF v_type = 'PROCESS' THEN
                SELECT p.sequence_no AS SequenceNo, p.process_code AS ProcessCode, p.process_name AS ProcessName,
                       p.process_category AS ProcessCategory,
                       COUNT(x.mfg_txn_id) AS TransactionsCount,
                       IFNULL(SUM(x.units_issued), 0) AS UnitsIn, IFNULL(SUM(x.units_returned), 0) AS UnitsOut,
                       IFNULL(SUM(x.gross_wt), 0) AS WeightIn, IFNULL(SUM(x.output_wt), 0) AS WeightOut,
                       IFNULL(SUM(x.direct_loss_wt), 0) AS DirectLossWt,
                       IFNULL(SUM(x.scrap_returned_wt), 0) AS ScrapReturnedWt,
                       IFNULL(SUM(x.recoverable_loss_wt), 0) AS RecoverableLossWt,
                       IFNULL(SUM(x.other_return_wt), 0) AS OtherReturnWt,
                       IFNULL(SUM(x.unexplained_variance_wt), 0) AS VarianceWt,
                       IFNULL(SUM(IF(x.status = 'ISSUED', x.gross_wt - x.output_wt - x.direct_loss_wt - x.scrap_returned_wt
                                                          - x.recoverable_loss_wt - x.other_return_wt, 0)), 0) AS WipBalanceWt
                FROM tbl_Mfg_Processes p
                LEFT JOIN tbl_Mfg_Process_Txns x
                       ON x.process_id = p.process_id AND DATE(x.txn_date) BETWEEN v_from AND v_to
                      AND (v_job <= 0 OR x.job_id = v_job) AND (v_wid <= 0 OR x.worker_id = v_wid)
                WHERE (v_pid <= 0 OR p.process_id = v_pid)
                GROUP BY p.process_id, p.sequence_no, p.process_code, p.process_name, p.process_category, p.is_active
                HAVING p.is_active = 1 OR COUNT(x.mfg_txn_id) > 0
                ORDER BY p.sequence_no, p.process_id;

            ELSEIF v_type = 'WORKER' THEN
                SELECT w.worker_code AS WorkerCode, w.worker_name AS WorkerName,
                       COUNT(x.mfg_txn_id) AS TransactionsCount,
                       IFNULL(SUM(x.gross_wt), 0) AS IssuedWt, IFNULL(SUM(x.output_wt), 0) AS ReturnedWt,
                       IFNULL(SUM(x.scrap_returned_wt), 0) AS ScrapReturnedWt,
                       IFNULL(SUM(x.direct_loss_wt), 0) AS DirectLossWt,
                       IFNULL(SUM(x.recoverable_loss_wt), 0) AS RecoverableLossWt,
                       IFNULL(SUM(IFNULL(l.original_pending_wt - l.recovered_wt - l.written_off_wt, 0)), 0) AS PendingLossWt,
                       IFNULL(SUM(x.other_return_wt), 0) AS OtherReturnWt,
                       IFNULL(SUM(x.unexplained_variance_wt), 0) AS VarianceWt,
                       IFNULL(SUM(IF(x.status = 'ISSUED', x.gross_wt - x.output_wt - x.direct_loss_wt - x.scrap_returned_wt
                                                          - x.recoverable_loss_wt - x.other_return_wt, 0)), 0) AS PendingWipWt
                FROM tbl_Mfg_Workers w
                LEFT JOIN tbl_Mfg_Process_Txns x
                       ON x.worker_id = w.worker_id AND DATE(x.txn_date) BETWEEN v_from AND v_to
                      AND (v_job <= 0 OR x.job_id = v_job) AND (v_pid <= 0 OR x.process_id = v_pid)
                LEFT JOIN tbl_Mfg_Losses l ON l.orig_mfg_txn_id = x.mfg_txn_id
                WHERE (v_wid <= 0 OR w.worker_id = v_wid)
                GROUP BY w.worker_id, w.worker_code, w.worker_name, w.is_active
                HAVING w.is_active = 1 OR COUNT(x.mfg_txn_id) > 0
                ORDER BY w.worker_name;

            ELSEIF v_type = 'PROCESS_VS_WORKER' THEN
                IF v_group = 'WORKER_TO_PROCESS' THEN
                    SELECT w.worker_name AS WorkerName, p.process_name AS ProcessName, COUNT(*) AS TransactionsCount,
                           SUM(x.gross_wt) AS IssuedWt, SUM(x.output_wt) AS ReturnedWt,
                           SUM(x.scrap_returned_wt) AS ScrapReturnedWt, SUM(x.direct_loss_wt) AS DirectLossWt,
                           SUM(x.recoverable_loss_wt) AS RecoverableLossWt, SUM(x.other_return_wt) AS OtherReturnWt,
                           SUM(x.unexplained_variance_wt) AS VarianceWt
                    FROM tbl_Mfg_Process_Txns x
                    JOIN tbl_Mfg_Processes p ON p.process_id = x.process_id
                    JOIN tbl_Mfg_Workers w ON w.worker_id = x.worker_id
                    WHERE DATE(x.txn_date) BETWEEN v_from AND v_to
                      AND (v_job <= 0 OR x.job_id = v_job) AND (v_pid <= 0 OR x.process_id = v_pid)
                      AND (v_wid <= 0 OR x.worker_id = v_wid)
                    GROUP BY w.worker_id, w.worker_name, p.process_id, p.process_name, p.sequence_no
                    ORDER BY w.worker_name, p.sequence_no;
                ELSE
                    SELECT p.process_name AS ProcessName, w.worker_name AS WorkerName, COUNT(*) AS TransactionsCount,
                           SUM(x.gross_wt) AS IssuedWt, SUM(x.output_wt) AS ReturnedWt,
                           SUM(x.scrap_returned_wt) AS ScrapReturnedWt, SUM(x.direct_loss_wt) AS DirectLossWt,
                           SUM(x.recoverable_loss_wt) AS RecoverableLossWt, SUM(x.other_return_wt) AS OtherReturnWt,
                           SUM(x.unexplained_variance_wt) AS VarianceWt
                    FROM tbl_Mfg_Process_Txns x
                    JOIN tbl_Mfg_Processes p ON p.process_id = x.process_id
                    JOIN tbl_Mfg_Workers w ON w.worker_id = x.worker_id
                    WHERE DATE(x.txn_date) BETWEEN v_from AND v_to
                      AND (v_job <= 0 OR x.job_id = v_job) AND (v_pid <= 0 OR x.process_id = v_pid)
                      AND (v_wid <= 0 OR x.worker_id = v_wid)
                    GROUP BY p.process_id, p.process_name, p.sequence_no, w.worker_id, w.worker_name
                    ORDER BY p.sequence_no, w.worker_name;
                END IF;

                SELECT x.txn_no AS TxnNo, x.txn_date AS TxnDate, j.job_no AS JobNo, p.process_name AS ProcessName,
                       x.worker_name AS WorkerName, x.units_issued AS UnitsIssued, x.input_wt AS InputWt,
                       x.alloy_wt AS AlloyWt, x.accessories_wt AS AccessoriesWt, x.stone_wt_added AS StoneWtAdded,
                       x.gross_wt AS GrossWt, x.units_returned AS UnitsReturned, x.output_wt AS OutputWt,
                       x.direct_loss_wt AS DirectLossWt, x.scrap_returned_wt AS ScrapReturnedWt,
                       x.recoverable_loss_wt AS RecoverableLossWt, x.other_return_wt AS OtherReturnWt,
                       x.unexplained_variance_wt AS VarianceWt, x.status AS Status, x.remarks AS Remarks
                FROM tbl_Mfg_Process_Txns x
                JOIN tbl_Mfg_Job_Cards j ON j.job_id = x.job_id
                JOIN tbl_Mfg_Processes p ON p.process_id = x.process_id
                WHERE DATE(x.txn_date) BETWEEN v_from AND v_to
                  AND (v_job <= 0 OR x.job_id = v_job) AND (v_pid <= 0 OR x.process_id = v_pid)
                  AND (v_wid <= 0 OR x.worker_id = v_wid)
                ORDER BY x.txn_date, x.mfg_txn_id;

            ELSEIF v_type = 'SCRAP_CENTRAL' THEN
                SELECT s.receipt_no AS ReceiptNo, s.receipt_date AS ReceiptDate, j.job_no AS JobNo,
                       p.process_name AS ProcessName, s.worker_name AS WorkerName, s.material_type AS MaterialType,
                       s.gross_wt AS GrossWt, s.purity AS Purity, s.net_pure_wt AS NetPureWt,
                       IFNULL(rm.RegisterCode, '') AS RegisterCode, s.assay_status AS AssayStatus,
                       s.stock_ledger_id AS StockLedgerId
                FROM tbl_Mfg_Scrap_Receipts s
                JOIN tbl_Mfg_Job_Cards j ON j.job_id = s.job_id
                LEFT JOIN tbl_Mfg_Processes p ON p.process_id = s.process_id
                LEFT JOIN tbl_Register_Master rm ON rm.RegisterID = s.register_id
                WHERE DATE(s.receipt_date) BETWEEN v_from AND v_to
                  AND (v_job <= 0 OR s.job_id = v_job) AND (v_pid <= 0 OR s.process_id = v_pid)
                  AND (v_wid <= 0 OR s.worker_id = v_wid)
                ORDER BY s.receipt_date, s.scrap_receipt_id;

                SELECT rm.RegisterID AS RegisterId, rm.RegisterCode, rm.RegisterName,
                       IFNULL(SUM(IF(m.TrDate BETWEEN v_from AND v_to, m.InGrwt, 0)), 0) AS InwardGrwt,
                       IFNULL(SUM(IF(m.TrDate BETWEEN v_from AND v_to, m.OutGrwt, 0)), 0) AS OutwardGrwt,
                       IFNULL(SUM(IF(m.TrDate BETWEEN v_from AND v_to, m.InNtwt, 0)), 0) AS InwardNtwt,
                       IFNULL(SUM(IF(m.TrDate BETWEEN v_from AND v_to, m.OutNtwt, 0)), 0) AS OutwardNtwt,
                       IFNULL(SUM(IF(m.TrDate <= v_to, m.InGrwt - m.OutGrwt, 0)), 0) AS MfgNetGrwt
                FROM tbl_Register_Master rm
                LEFT JOIN tbl_Stock_Movements m ON m.RegisterId = rm.RegisterID AND m.DocType LIKE 'MFG\_%'
                WHERE rm.RegisterID IN (4, 5, 6, 7, 8, 9, 22, 23) OR m.MovementId IS NOT NULL
                GROUP BY rm.RegisterID, rm.RegisterCode, rm.RegisterName, rm.SortOrder
                ORDER BY rm.SortOrder, rm.RegisterID;

            ELSEIF v_type = 'LOSS_RECOVERY' THEN
                SELECT l.loss_id AS LossId, j.job_no AS JobNo, p.process_name AS ProcessName, l.worker_name AS WorkerName,
                       l.loss_type AS LossType, l.loss_date AS LossDate, l.expected_recovery_date AS ExpectedRecoveryDate,
                       l.purity AS Purity, l.original_pending_wt AS OriginalPendingWt, l.recovered_wt AS RecoveredWt,
                       l.written_off_wt AS WrittenOffWt,
                       l.original_pending_wt - l.recovered_wt - l.written_off_wt AS PendingBalanceWt,
                       CASE WHEN l.original_pending_wt - l.recovered_wt - l.written_off_wt <= 0 THEN 'RECOVERED'
                            WHEN l.expected_recovery_date < CURDATE() THEN 'OVERDUE' ELSE 'OPEN' END AS Status,
                       IF(l.original_pending_wt - l.recovered_wt - l.written_off_wt > 0 AND l.expected_recovery_date < CURDATE(),
                          DATEDIFF(CURDATE(), l.expected_recovery_date), 0) AS OverdueDays
                FROM tbl_Mfg_Losses l
                JOIN tbl_Mfg_Job_Cards j ON j.job_id = l.job_id
                LEFT JOIN tbl_Mfg_Processes p ON p.process_id = l.process_id
                WHERE DATE(l.loss_date) BETWEEN v_from AND v_to
                  AND (v_job <= 0 OR l.job_id = v_job) AND (v_pid <= 0 OR l.process_id = v_pid)
                  AND (v_wid <= 0 OR l.worker_id = v_wid)
                  AND (v_status = 'ALL'
                       OR (v_status = 'OPEN' AND l.original_pending_wt - l.recovered_wt - l.written_off_wt > 0)
                       OR (v_status = 'OVERDUE' AND l.original_pending_wt - l.recovered_wt - l.written_off_wt > 0
                           AND l.expected_recovery_date < CURDATE())
                       OR (v_status = 'RECOVERED' AND l.original_pending_wt - l.recovered_wt - l.written_off_wt <= 0))
                ORDER BY l.loss_date, l.loss_id;

                SELECT r.recovery_no AS RecoveryNo, r.recovery_date AS RecoveryDate, j.job_no AS JobNo,
                       p.process_name AS ProcessName, l.worker_name AS WorkerName, r.recovered_wt AS RecoveredWt,
                       r.recovered_purity AS RecoveredPurity, r.writeoff_wt AS WriteOffWt,
                       r.remaining_pending_wt AS RemainingPendingWt, IFNULL(rm.RegisterCode, '') AS RegisterCode,
                       r.stock_ledger_id AS StockLedgerId, r.remarks AS Remarks
                FROM tbl_Mfg_Loss_Recoveries r
                JOIN tbl_Mfg_Losses l ON l.loss_id = r.loss_id
                JOIN tbl_Mfg_Job_Cards j ON j.job_id = l.job_id
                LEFT JOIN tbl_Mfg_Processes p ON p.process_id = l.process_id
                LEFT JOIN tbl_Register_Master rm ON rm.RegisterID = r.register_id
                WHERE DATE(r.recovery_date) BETWEEN v_from AND v_to
                  AND (v_job <= 0 OR l.job_id = v_job) AND (v_pid <= 0 OR l.process_id = v_pid)
                  AND (v_wid <= 0 OR l.worker_id = v_wid)
                ORDER BY r.recovery_date, r.recovery_id;

            ELSEIF v_type = 'STONE' THEN
                SELECT j.job_no AS JobNo, j.design_code AS DesignCode, s.stone_name AS StoneName, s.stone_type AS StoneType,
                       s.stone_size_mm AS StoneSizeMm, s.is_color_stone AS IsColorStone,
                       s.required_pcs AS RequiredPcs, s.required_cts AS RequiredCts,
                       s.issued_pcs AS IssuedPcs, s.issued_cts AS IssuedCts, s.set_pcs AS SetPcs, s.set_cts AS SetCts,
                       s.returned_pcs AS ReturnedPcs, s.returned_cts AS ReturnedCts,
                       s.broken_pcs AS BrokenPcs, s.broken_cts AS BrokenCts, s.residue_cts AS ResidueCts,
                       s.issued_cts - s.set_cts - s.returned_cts - s.broken_cts - s.residue_cts AS VarianceCts
                FROM tbl_Mfg_Job_Stones s
                JOIN tbl_Mfg_Job_Cards j ON j.job_id = s.job_id
                WHERE j.job_date BETWEEN v_from AND v_to
                  AND (v_job <= 0 OR s.job_id = v_job)
                  AND (v_search = '' OR s.stone_name LIKE CONCAT('%', v_search, '%') OR j.job_no LIKE CONCAT('%', v_search, '%'))
                ORDER BY j.job_no, s.stone_entry_id;

            ELSEIF v_type = 'FINISHED_STOCK' THEN
                SELECT q.qc_no AS QcNo, q.qc_date AS QcDate, j.job_no AS JobNo, j.item_name AS ItemName,
                       q.worker_name AS WorkerName, q.units_received AS UnitsReceived, q.units_approved AS UnitsApproved,
                       q.units_rejected AS UnitsRejected, q.weight_received AS WeightReceived,
                       q.weight_approved AS WeightApproved, q.weight_rejected AS WeightRejected,
                       q.rejection_reason AS RejectionReason, IFNULL(p.process_name, '') AS ReworkProcess,
                       q.checked_by AS CheckedBy, q.transfer_to_stock AS TransferredToStock,
                       q.transferred_wt AS TransferredWt, q.huid AS Huid, q.barcodes AS Barcodes
                FROM tbl_Mfg_Qc_Inspections q
                JOIN tbl_Mfg_Job_Cards j ON j.job_id = q.job_id
                LEFT JOIN tbl_Mfg_Processes p ON p.process_id = q.rework_process_id
                WHERE DATE(q.qc_date) BETWEEN v_from AND v_to
                  AND (v_job <= 0 OR q.job_id = v_job) AND (v_wid <= 0 OR q.worker_id = v_wid)
                ORDER BY q.qc_date, q.qc_id;

                SELECT m.Barcode, j.job_no AS JobNo, b.Category, b.Item, b.Make, b.Huid, b.Grwt, b.Stwt, b.Dwt,
                       b.Ntwt, b.Purity, IFNULL(rm.RegisterCode, '') AS RegisterCode, m.RegisterName,
                       IFNULL(b.Status, '') AS StockStatus, m.TrDate AS TransferDate
                FROM tbl_Stock_Movements m
                JOIN tbl_Mfg_Qc_Inspections q ON q.qc_id = m.DocId
                JOIN tbl_Mfg_Job_Cards j ON j.job_id = q.job_id
                LEFT JOIN tbl_Barcode_Stock b ON b.Barcode = m.Barcode
                LEFT JOIN tbl_Register_Master rm ON rm.RegisterID = m.RegisterId
                WHERE m.DocType = 'MFG_FINISHED' AND m.TrDate BETWEEN v_from AND v_to
                  AND (v_job <= 0 OR q.job_id = v_job) AND (v_wid <= 0 OR q.worker_id = v_wid)
                ORDER BY m.TrDate, m.MovementId;

            ELSE
                SELECT 'ERROR' AS Status, CONCAT('Unknown report type ', v_type, '.') AS Message;
            END IF;
        END;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Mfg_General: unknown OpMode';
    END IF;
END$$
DELIMITER ;

-- sp_Mfg_Job (company database): designs, job cards and what the production floor posts against
-- them (tables in tables/mfg.sql). Saves answer one Status ('SUCCESS' / 'ERROR') and Message row
-- (MfgService turns ERROR into the message the screen shows).
--   GET_JOB_CARDS          0 the dashboard counts and weights (ActiveJobsCount = In Progress,
--                          PendingJobsCount, CompletedJobsCount, MetalInProcessWt of the open jobs,
--                          TotalPendingLossWt, TotalProcessLossWt = direct + recoverable loss,
--                          TotalScrapCollectedWt), 1 the job cards, newest first
--   GET_JOB_DETAILS        JobId (or JobNo) -> 0 the job with its design, 1 its stages (every
--                          active process in sequence; process_entry_id 0 until the job enters
--                          it), 2 gold / alloy issues, 3 process transactions, 4 stones, 5 scrap
--                          receipts, 6 recoverable losses, 7 QC inspections
--   SAVE_JOB_CARD          JobId (0 new), JobNo, JobDate, CustomerOrderNo, DesignId / DesignCode,
--                          ItemName, CategoryName, MetalName, CaratPurity, TargetUnits,
--                          TargetPurity, TargetColour, TargetGrossWt, TargetNetWt, ExpectedDiaCts,
--                          ExpectedColorCts, CurrentProcess, Status, TargetDate, Remarks ->
--                          Status, Message, JobId, JobNo. A new job takes the next MFG_JOB number
--                          (JOB/<year>/0001) when JobNo is blank or the number previewed; a typed
--                          number must be free. Refuses a blank item, a purity outside 0-100 and a
--                          new design on a job whose design is locked.
--   ATTACH_DESIGN          JobId, DesignId; refused once the job's design is locked
--                          (both set the job's stones: the design's stones x target units)
--   SAVE_DESIGN            DesignId (0 new), DesignCode, QrId, ItemName, CategoryName, MetalName,
--                          CaratPurity, GrossWt, NetWt, DiamondCts, ColorCts, TotalStonePcs,
--                          ImageBase64, StlFileName, StlFileSize, StlFileBase64, TechChartName,
--                          TechChartType, TechChartBase64, ThumbnailBase64, Description,
--                          Stones[] (StoneName, StoneType, StoneSizeMm, Pcs, CaratWeight,
--                          IsColorStone) -> Status, Message, DesignId, DesignCode, QrId. A new
--                          design takes the next number (QR-1001 ...) when QrId is blank or taken;
--                          refuses a blank item / category, GrossWt <= 0, a design code another
--                          design has and an edit of a design a job card uses.
--   ISSUE_GOLD_AND_ALLOY   JobId, WorkerId, WorkerName, StdGoldRegisterId, StdGoldWt, StdGoldPurity,
--                          TargetPurity, TargetColour, AlloyPurity, IssuedAlloyWt, AlloyRegisterId,
--                          AlloyBreakdownJson, Remarks: the standard gold goes out of its register,
--                          the alloy out of the registers of its recipe components (the
--                          breakdown; what it does not cover, out of AlloyRegisterId)
--   SAVE_PROCESS_TRANSACTION JobId, ProcessEntryId / ProcessId, WorkerId, WorkerName,
--                          StdGoldRegisterId, UnitsIssued, InputWt, InputPurity, AlloyWt,
--                          AccessoriesWt, StoneWtAdded, UnitsReturned, OutputWt, DirectLossWt,
--                          ScrapReturnedWt, ScrapPurity, RecoverableLossWt, OtherReturnWt,
--                          ScrapRegisterId, MarkCompleted, Remarks. Writes (or, for the same
--                          worker at the same stage, rewrites) the worker's transaction; refuses a
--                          return side (output + losses + scrap + other) above the weight issued
--                          (input + alloy + accessories + stones) and more units back than issued.
--                          Scrap goes into ScrapRegisterId, a recoverable loss becomes a pending
--                          loss due after the process's recovery days. MarkCompleted closes the
--                          stage and moves the job on to its next open stage.
--   SAVE_STONE_TRANSACTION JobId, WorkerId, WorkerName, TxnMode ISSUE / RETURN, StoneName,
--                          StoneType, StoneSizeMm, IsColorStone, UnitsInSetting, IssuedPcs,
--                          IssuedCts, UsedPcs, UsedCts, UnusedReturnPcs, UnusedReturnCts,
--                          BrokenPcs, BrokenCts, ResidueCts, Remarks; stones go out of / unused
--                          ones back into register 5 (colour) or 6; a return above what the setter
--                          holds is refused
--   SAVE_QC_AND_TRANSFER   JobId, ProcessEntryId, WorkerId, WorkerName, UnitsReceived, UnitsApproved,
--                          UnitsRejected, WeightReceived, WeightApproved, WeightRejected,
--                          RejectionReason, ReworkTargetProcessId, CheckedBy,
--                          TransferToFinishedStock, Huid, MakeName, Remarks -> Status, Message,
--                          Barcode (the new tags, comma list). Approved pieces transferred become
--                          one tag each (tbl_Barcode_Stock, next B-number of the barcode series)
--                          in register 9 NDR when the job has diamonds, else 8 NGR.
--   GET_PENDING_LOSSES     Status OPEN / OVERDUE / RECOVERED / ALL, ProcessId, WorkerId, JobId
--                          (0 = all) -> 0 the losses, 1 the recoveries
--   SAVE_LOSS_RECOVERY     LossId, RecoveredWt, RecoveredPurity, WriteOffWt, CentralRegisterId,
--                          Remarks; the recovered metal goes into CentralRegisterId; refuses more
--                          than the balance (0.001 g tolerance)
--   SAVE_MELTING_BATCH     MeltBatchNo (blank / previewed: the next MFG_MELT number), MeltDate,
--                          MetalType, SourcePurity, PureGoldWt, TargetCarat, CopperAdded,
--                          AlloyAdded, ActualOutput, OperatorName, Remarks
-- Numbers come from sp_GetNextSequenceNumber (no branch code, the financial year): MFG_JOB JOB,
-- MFG_ISSUE MGI, MFG_TXN MPT, MFG_SCRAP MSR, MFG_RECOVERY MLR, MFG_QC MQC, MFG_MELT MB.
-- Stock postings go to tbl_Stock_Movements (BranchId 1) with DocType MFG_ISSUE, MFG_SCRAP,
-- MFG_RECOVERY, MFG_STONE, MFG_FINISHED and RefNo the job number.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Mfg_Job(IN p_data LONGTEXT)
main: BEGIN
    DECLARE v_op VARCHAR(60) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_fy VARCHAR(10);
    DECLARE v_peek VARCHAR(100);
    DECLARE v_no VARCHAR(100);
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

    IF v_op = 'GET_JOB_CARDS' THEN
        SELECT IFNULL(SUM(j.status = 'In Progress'), 0) AS ActiveJobsCount,
               IFNULL(SUM(j.status = 'Pending'), 0) AS PendingJobsCount,
               IFNULL(SUM(j.status = 'Completed'), 0) AS CompletedJobsCount,
               COUNT(j.job_id) AS TotalJobsCount,
               ROUND(IFNULL(SUM(IF(j.status <> 'Completed', b.metal_in_process_wt, 0)), 0), 3) AS MetalInProcessWt,
               ROUND(IFNULL(SUM(b.pending_loss_wt), 0), 3) AS TotalPendingLossWt,
               ROUND(IFNULL(SUM(b.direct_loss_wt + b.recoverable_loss_wt), 0), 3) AS TotalProcessLossWt,
               ROUND(IFNULL(SUM(b.scrap_returned_wt), 0), 3) AS TotalScrapCollectedWt
        FROM tbl_Mfg_Job_Cards j
        JOIN vw_Mfg_Job_Balances b ON b.job_id = j.job_id;

        SELECT j.job_id, j.job_no, j.job_date, j.customer_order_no, j.design_id, j.design_code, j.design_locked,
               j.item_name, j.category_name, j.metal_name, j.carat_purity, j.target_units, j.completed_units,
               j.rejected_units, j.transferred_units, j.target_purity, j.target_colour, j.target_gross_wt,
               j.target_net_wt, j.expected_dia_cts AS expected_diamond_cts, j.expected_color_cts,
               j.current_process, j.current_process_id, j.status, j.target_date, j.remarks,
               b.std_gold_issued_wt, b.alloy_issued_wt, b.scrap_returned_wt, b.pending_loss_wt, b.metal_in_process_wt
        FROM tbl_Mfg_Job_Cards j
        JOIN vw_Mfg_Job_Balances b ON b.job_id = j.job_id
        ORDER BY j.job_id DESC;

    ELSEIF v_op = 'GET_JOB_DETAILS' THEN
        BEGIN
            DECLARE v_job INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.JobId'), 0);
            DECLARE v_jobno VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.JobNo'), ''));

            IF v_job <= 0 THEN
                SELECT IFNULL(MAX(job_id), 0) INTO v_job FROM tbl_Mfg_Job_Cards WHERE job_no = v_jobno;
            END IF;
            SELECT job_no INTO v_jobno FROM tbl_Mfg_Job_Cards WHERE job_id = v_job;

            -- 0: the job and its design
            SELECT j.job_id, j.job_no, j.job_date, j.customer_order_no, j.design_id, j.design_code, j.design_locked,
                   j.item_name, j.category_name, j.metal_name, j.carat_purity, j.target_units, j.completed_units,
                   j.rejected_units, j.transferred_units, j.target_purity, j.target_colour, j.target_gross_wt,
                   j.target_net_wt, j.expected_dia_cts AS expected_diamond_cts, j.expected_color_cts,
                   j.current_process, j.current_process_id, j.status, j.target_date, j.remarks,
                   d.qr_id AS design_qr_id, d.thumbnail_base64 AS design_thumbnail_base64,
                   d.image_base64 AS design_image_base64, d.gross_wt AS design_unit_gross_wt,
                   d.net_wt AS design_unit_net_wt, d.diamond_cts AS design_unit_dia_cts,
                   d.color_cts AS design_unit_color_cts,
                   b.std_gold_issued_wt, b.alloy_issued_wt, b.stage_added_wt, b.scrap_returned_wt, b.direct_loss_wt,
                   b.recoverable_loss_wt, b.pending_loss_wt, b.transferred_wt, b.metal_in_process_wt
            FROM tbl_Mfg_Job_Cards j
            JOIN vw_Mfg_Job_Balances b ON b.job_id = j.job_id
            LEFT JOIN tbl_Mfg_Designs d ON d.design_id = j.design_id
            WHERE j.job_id = v_job;

            -- 1: the stages
            SELECT IFNULL(s.process_entry_id, 0) AS process_entry_id, j.job_id, j.job_no,
                   p.process_id, p.process_code, p.process_name, p.process_category, p.sequence_no AS process_order,
                   p.is_outsource, p.recovery_days, s.artisan_id, IFNULL(s.artisan_name, '') AS artisan_name,
                   IFNULL(t.units_in, 0) AS units_in, IFNULL(t.gross_wt, 0) AS weight_in, s.issue_date,
                   IFNULL(t.input_wt, 0) AS issue_gross_wt,
                   IFNULL((SELECT x.input_purity FROM tbl_Mfg_Process_Txns x WHERE x.process_entry_id = s.process_entry_id
                           ORDER BY x.updated_at DESC, x.mfg_txn_id DESC LIMIT 1), 0) AS input_purity,
                   IFNULL(t.pure_wt, 0) AS pure_wt, j.carat_purity AS tar_carat, j.target_purity AS tar_touch,
                   0 AS copper_added, IFNULL(t.alloy_wt, 0) AS alloy_added, IFNULL(t.accessories_wt, 0) AS accessories_added,
                   IFNULL(t.stone_wt_added, 0) AS stone_wt_added, IFNULL(t.gross_wt, 0) AS gross_wt,
                   IFNULL(t.units_out, 0) AS units_out, IFNULL(t.output_wt, 0) AS weight_out, s.receive_date,
                   IFNULL(t.output_wt, 0) AS receive_gross_wt, IFNULL(t.direct_loss_wt, 0) AS direct_loss_wt,
                   IFNULL(t.scrap_wt, 0) AS scrap_dust_wt, IFNULL(t.recoverable_loss_wt, 0) AS recoverable_loss_wt,
                   IFNULL(t.other_return_wt, 0) AS other_return_wt, IFNULL(t.variance_wt, 0) AS unexplained_variance_wt,
                   IFNULL(t.direct_loss_wt + t.recoverable_loss_wt + t.pos_variance_wt, 0) AS net_loss_wt,
                   IF(IFNULL(t.gross_wt, 0) > 0,
                      ROUND((t.direct_loss_wt + t.recoverable_loss_wt + t.pos_variance_wt) * 100 / t.gross_wt, 2), 0) AS loss_pct,
                   IFNULL(s.status, 'Pending') AS status, IFNULL(s.remarks, '') AS receive_remarks,
                   (SELECT COUNT(*) FROM tbl_Mfg_Worker_Process_Map m JOIN tbl_Mfg_Workers w ON w.worker_id = m.worker_id
                    WHERE m.process_id = p.process_id AND m.is_active = 1 AND w.is_active = 1) AS mapped_workers_count,
                   IF(p.process_category IN ('Stone Setting', 'Final Finishing', 'Quality Checking')
                      OR p.sequence_no >= v_stone_seq, 1, 0) AS has_units
            FROM tbl_Mfg_Job_Cards j
            JOIN tbl_Mfg_Processes p
            LEFT JOIN tbl_Mfg_Job_Stages s ON s.job_id = j.job_id AND s.process_id = p.process_id
            LEFT JOIN (SELECT x.process_entry_id, SUM(x.units_issued) AS units_in, SUM(x.input_wt) AS input_wt,
                              SUM(x.pure_wt) AS pure_wt, SUM(x.alloy_wt) AS alloy_wt,
                              SUM(x.accessories_wt) AS accessories_wt, SUM(x.stone_wt_added) AS stone_wt_added,
                              SUM(x.gross_wt) AS gross_wt, SUM(x.units_returned) AS units_out,
                              SUM(x.output_wt) AS output_wt, SUM(x.direct_loss_wt) AS direct_loss_wt,
                              SUM(x.scrap_returned_wt) AS scrap_wt, SUM(x.recoverable_loss_wt) AS recoverable_loss_wt,
                              SUM(x.other_return_wt) AS other_return_wt, SUM(x.unexplained_variance_wt) AS variance_wt,
                              SUM(GREATEST(x.unexplained_variance_wt, 0)) AS pos_variance_wt
                       FROM tbl_Mfg_Process_Txns x WHERE x.job_id = v_job
                       GROUP BY x.process_entry_id) t ON t.process_entry_id = s.process_entry_id
            WHERE j.job_id = v_job AND (p.is_active = 1 OR s.process_entry_id IS NOT NULL)
            ORDER BY p.sequence_no, p.process_id;

            -- 2: gold / alloy issues
            SELECT g.issue_id, g.issue_no, g.issue_date, g.job_id, v_jobno AS job_no, g.worker_id, g.worker_name,
                   g.std_gold_register_id, g.std_gold_wt, g.std_gold_purity, g.target_purity, g.target_colour,
                   g.alloy_purity, g.required_alloy_wt, g.issued_alloy_wt, g.alloy_register_id,
                   g.alloy_breakdown_json, g.expected_total_wt, g.expected_purity, g.remarks
            FROM tbl_Mfg_Gold_Issues g
            WHERE g.job_id = v_job
            ORDER BY g.issue_date, g.issue_id;

            -- 3: process transactions
            SELECT x.mfg_txn_id, x.txn_no, x.txn_date, x.job_id, v_jobno AS job_no, x.process_entry_id, x.process_id,
                   p.process_name, p.process_category, x.worker_id, x.worker_name, x.txn_type, x.std_gold_register_id,
                   x.units_issued, x.input_wt, x.input_purity, x.pure_wt, x.tar_carat, x.tar_touch, x.alloy_wt,
                   x.accessories_wt, x.stone_wt_added, x.gross_wt, x.units_returned, x.output_wt, x.direct_loss_wt,
                   x.scrap_returned_wt, x.scrap_purity, x.recoverable_loss_wt, x.other_return_wt,
                   x.unexplained_variance_wt, x.status, x.remarks
            FROM tbl_Mfg_Process_Txns x
            LEFT JOIN tbl_Mfg_Processes p ON p.process_id = x.process_id
            WHERE x.job_id = v_job
            ORDER BY p.sequence_no, x.txn_date, x.mfg_txn_id;

            -- 4: stones
            SELECT s.stone_entry_id, s.job_id, s.stone_type, s.stone_name, s.sieve_size, s.stone_size_mm,
                   s.is_color_stone, s.required_pcs, s.required_cts, s.issued_pcs, s.issued_cts, s.set_pcs, s.set_cts,
                   s.returned_pcs, s.returned_cts, s.broken_pcs, s.broken_cts, s.residue_cts,
                   s.issued_cts - s.set_cts - s.returned_cts - s.broken_cts - s.residue_cts AS variance_cts
            FROM tbl_Mfg_Job_Stones s
            WHERE s.job_id = v_job
            ORDER BY s.stone_entry_id;

            -- 5: scrap receipts
            SELECT r.scrap_receipt_id, r.receipt_no, r.receipt_date, r.job_id, r.orig_mfg_txn_id,
                   IFNULL(p.process_name, '') AS process_name, r.worker_name, r.material_type, r.gross_wt, r.purity,
                   r.net_pure_wt, r.register_id, r.assay_status, r.stock_ledger_id
            FROM tbl_Mfg_Scrap_Receipts r
            LEFT JOIN tbl_Mfg_Processes p ON p.process_id = r.process_id
            WHERE r.job_id = v_job
            ORDER BY r.receipt_date, r.scrap_receipt_id;

            -- 6: recoverable losses
            SELECT l.loss_id, l.orig_mfg_txn_id, l.job_id, v_jobno AS job_no, l.process_id,
                   IFNULL(p.process_name, '') AS process_name, l.worker_id, l.worker_name, l.loss_type, l.material_type,
                   l.purity, l.original_pending_wt, l.recovered_wt, l.written_off_wt,
                   l.original_pending_wt - l.recovered_wt - l.written_off_wt AS pending_balance_wt,
                   l.expected_recovery_date, l.loss_date,
                   CASE WHEN l.original_pending_wt - l.recovered_wt - l.written_off_wt <= 0 THEN 'RECOVERED'
                        WHEN l.expected_recovery_date < CURDATE() THEN 'OVERDUE' ELSE 'OPEN' END AS status,
                   IF(l.original_pending_wt - l.recovered_wt - l.written_off_wt > 0 AND l.expected_recovery_date < CURDATE(),
                      DATEDIFF(CURDATE(), l.expected_recovery_date), 0) AS overdue_days,
                   l.remarks
            FROM tbl_Mfg_Losses l
            LEFT JOIN tbl_Mfg_Processes p ON p.process_id = l.process_id
            WHERE l.job_id = v_job
            ORDER BY l.loss_date, l.loss_id;

            -- 7: QC inspections
            SELECT q.qc_id, q.qc_no, q.qc_date, q.job_id, q.process_entry_id, q.worker_id, q.worker_name,
                   q.units_received, q.units_approved, q.units_rejected, q.weight_received, q.weight_approved,
                   q.weight_rejected, q.rejection_reason, q.rework_process_id, q.checked_by, q.transfer_to_stock,
                   q.transferred_wt, q.huid, q.make_name, q.register_id, q.barcodes, q.remarks
            FROM tbl_Mfg_Qc_Inspections q
            WHERE q.job_id = v_job
            ORDER BY q.qc_date, q.qc_id;
        END;

    ELSEIF v_op IN ('SAVE_JOB_CARD', 'ATTACH_DESIGN') THEN
        job_save: BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.JobId'), 0);
            DECLARE v_did INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.DesignId'), 0);
            DECLARE v_dcode VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.DesignCode'), ''));
            DECLARE v_item VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.ItemName'), ''));
            DECLARE v_purity DECIMAL(10,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.TargetPurity'), 91.6);
            DECLARE v_units INT DEFAULT GREATEST(IFNULL(JSON_VALUE(p_data, '$.TargetUnits'), 0), 0);
            DECLARE v_date DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.JobDate'), ''), CURDATE()), 10));
            DECLARE v_tdate VARCHAR(20) DEFAULT LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.TargetDate'), '')), 10);
            DECLARE v_cproc VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.CurrentProcess'), ''));
            DECLARE v_cpid INT DEFAULT NULL;
            DECLARE v_exists INT DEFAULT 0;
            DECLARE v_locked TINYINT DEFAULT 0;
            DECLARE v_old_did INT DEFAULT NULL;
            DECLARE v_old_no VARCHAR(50) DEFAULT '';
            DECLARE v_jfy VARCHAR(10);
            DECLARE v_design_found INT DEFAULT 0;

            SET v_no = TRIM(IFNULL(JSON_VALUE(p_data, '$.JobNo'), ''));
            SELECT COUNT(*), MAX(design_locked), MAX(design_id), MAX(job_no)
              INTO v_exists, v_locked, v_old_did, v_old_no
            FROM tbl_Mfg_Job_Cards WHERE job_id = v_id;
            IF v_did <= 0 AND v_dcode <> '' AND v_op = 'SAVE_JOB_CARD' THEN
                SELECT IFNULL(MAX(design_id), 0) INTO v_did FROM tbl_Mfg_Designs WHERE design_code = v_dcode;
            END IF;
            SELECT COUNT(*) INTO v_design_found FROM tbl_Mfg_Designs WHERE design_id = v_did;

            IF v_op = 'ATTACH_DESIGN' THEN
                IF v_exists = 0 THEN
                    SELECT 'ERROR' AS Status, 'The job card was not found.' AS Message;
                    LEAVE job_save;
                ELSEIF v_design_found = 0 THEN
                    SELECT 'ERROR' AS Status, 'The design was not found.' AS Message;
                    LEAVE job_save;
                ELSEIF v_locked = 1 AND IFNULL(v_old_did, 0) <> v_did THEN
                    SELECT 'ERROR' AS Status,
                           CONCAT('Job card ', v_old_no, ' is already in production; its design is locked.') AS Message;
                    LEAVE job_save;
                END IF;
                START TRANSACTION;
                UPDATE tbl_Mfg_Job_Cards j
                JOIN tbl_Mfg_Designs d ON d.design_id = v_did
                SET j.item_name = IF(TRIM(j.item_name) IN ('', 'GOLD JEWELLERY'), d.item_name, j.item_name),
                    j.target_gross_wt = IF(j.target_gross_wt <= 0, d.gross_wt * GREATEST(j.target_units, 1), j.target_gross_wt),
                    j.target_net_wt = IF(j.target_net_wt <= 0, d.net_wt * GREATEST(j.target_units, 1), j.target_net_wt),
                    j.expected_dia_cts = d.diamond_cts * GREATEST(j.target_units, 1),
                    j.expected_color_cts = d.color_cts * GREATEST(j.target_units, 1),
                    j.design_id = d.design_id, j.design_code = d.design_code
                WHERE j.job_id = v_id;
            ELSE
                IF v_item = '' THEN
                    SELECT 'ERROR' AS Status, 'Please enter the Jewellery Item Name for the Job Card.' AS Message;
                    LEAVE job_save;
                ELSEIF v_purity <= 0 OR v_purity > 100 THEN
                    SELECT 'ERROR' AS Status, 'Target Purity must be between 1.00% and 100.00%.' AS Message;
                    LEAVE job_save;
                ELSEIF v_id > 0 AND v_exists = 0 THEN
                    SELECT 'ERROR' AS Status, 'The job card was not found.' AS Message;
                    LEAVE job_save;
                ELSEIF v_did > 0 AND v_design_found = 0 THEN
                    SELECT 'ERROR' AS Status, 'The design was not found.' AS Message;
                    LEAVE job_save;
                ELSEIF v_locked = 1 AND IFNULL(v_old_did, 0) <> GREATEST(v_did, 0) THEN
                    SELECT 'ERROR' AS Status,
                           CONCAT('Job card ', v_old_no, ' is already in production; its design is locked.') AS Message;
                    LEAVE job_save;
                END IF;

                SET v_jfy = CONCAT(LPAD(MOD(YEAR(v_date) - IF(MONTH(v_date) < 4, 1, 0), 100), 2, '0'), '-',
                                   LPAD(MOD(YEAR(v_date) + IF(MONTH(v_date) < 4, 0, 1), 100), 2, '0'));
                IF v_exists = 0 THEN
                    CALL sp_GetNextSequenceNumber('PEEK:MFG_JOB', '', v_jfy, 'JOB', v_peek);
                    IF v_no <> '' AND v_no <> v_peek
                       AND EXISTS (SELECT 1 FROM tbl_Mfg_Job_Cards WHERE job_no = v_no) THEN
                        SELECT 'ERROR' AS Status, CONCAT('Job No ', v_no, ' already exists.') AS Message;
                        LEAVE job_save;
                    END IF;
                ELSE
                    IF v_no = '' THEN
                        SET v_no = v_old_no;
                    ELSEIF EXISTS (SELECT 1 FROM tbl_Mfg_Job_Cards WHERE job_no = v_no AND job_id <> v_id) THEN
                        SELECT 'ERROR' AS Status, CONCAT('Job No ', v_no, ' already exists.') AS Message;
                        LEAVE job_save;
                    END IF;
                END IF;

                SELECT MIN(process_id) INTO v_cpid FROM tbl_Mfg_Processes WHERE process_name = v_cproc;
                IF v_cpid IS NULL AND v_exists = 0 THEN
                    SELECT process_id INTO v_cpid FROM tbl_Mfg_Processes WHERE is_active = 1
                    ORDER BY sequence_no, process_id LIMIT 1;
                END IF;

                START TRANSACTION;
                IF v_exists = 0 THEN
                    IF v_no = '' OR v_no = v_peek THEN
                        REPEAT
                            CALL sp_GetNextSequenceNumber('MFG_JOB', '', v_jfy, 'JOB', v_no);
                        UNTIL NOT EXISTS (SELECT 1 FROM tbl_Mfg_Job_Cards WHERE job_no = v_no) END REPEAT;
                    END IF;
                    INSERT INTO tbl_Mfg_Job_Cards (job_no, job_date, status)
                    VALUES (v_no, v_date, IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.Status')), ''), 'Pending'));
                    SET v_id = LAST_INSERT_ID();
                END IF;
                UPDATE tbl_Mfg_Job_Cards
                SET job_no = v_no, job_date = v_date,
                    customer_order_no = TRIM(IFNULL(JSON_VALUE(p_data, '$.CustomerOrderNo'), '')),
                    design_id = IF(v_did > 0, v_did, NULL),
                    design_code = IFNULL((SELECT d.design_code FROM tbl_Mfg_Designs d WHERE d.design_id = v_did), ''),
                    item_name = v_item,
                    category_name = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.CategoryName')), ''), 'GOLD JEWELLERY'),
                    metal_name = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.MetalName')), ''), 'GOLD'),
                    carat_purity = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.CaratPurity')), ''), '22K'),
                    target_units = v_units, target_purity = v_purity,
                    target_colour = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.TargetColour')), ''), 'Yellow Gold'),
                    target_gross_wt = IFNULL(JSON_VALUE(p_data, '$.TargetGrossWt'), 0),
                    target_net_wt = IFNULL(JSON_VALUE(p_data, '$.TargetNetWt'), 0),
                    expected_dia_cts = IFNULL(JSON_VALUE(p_data, '$.ExpectedDiaCts'), 0),
                    expected_color_cts = IFNULL(JSON_VALUE(p_data, '$.ExpectedColorCts'), 0),
                    current_process_id = IFNULL(v_cpid, current_process_id),
                    current_process = IFNULL((SELECT p.process_name FROM tbl_Mfg_Processes p
                                               WHERE p.process_id = IFNULL(v_cpid, current_process_id)), current_process),
                    target_date = IF(v_tdate = '', NULL, DATE(v_tdate)),
                    remarks = TRIM(IFNULL(JSON_VALUE(p_data, '$.Remarks'), ''))
                WHERE job_id = v_id;
            END IF;

            -- The job's stones: the design's stones x target units; rows already worked on keep
            -- their postings (their requirement follows the design or drops to 0).
            DELETE s FROM tbl_Mfg_Job_Stones s
            WHERE s.job_id = v_id AND s.issued_pcs = 0 AND s.issued_cts = 0
              AND NOT EXISTS (SELECT 1 FROM tbl_Mfg_Stone_Txns x WHERE x.stone_entry_id = s.stone_entry_id);
            UPDATE tbl_Mfg_Job_Stones SET required_pcs = 0, required_cts = 0 WHERE job_id = v_id;
            UPDATE tbl_Mfg_Job_Stones s
            JOIN tbl_Mfg_Job_Cards j ON j.job_id = s.job_id
            JOIN (SELECT ds.design_id, ds.stone_name, ds.stone_size_mm, ds.is_color_stone,
                         SUM(ds.pcs) AS pcs, SUM(ds.carat_weight) AS cts
                  FROM tbl_Mfg_Design_Stones ds
                  GROUP BY ds.design_id, ds.stone_name, ds.stone_size_mm, ds.is_color_stone) d
              ON d.design_id = j.design_id AND d.stone_name = s.stone_name AND d.stone_size_mm = s.stone_size_mm
             AND d.is_color_stone = s.is_color_stone
            SET s.required_pcs = d.pcs * GREATEST(j.target_units, 1), s.required_cts = d.cts * GREATEST(j.target_units, 1)
            WHERE s.job_id = v_id;
            INSERT INTO tbl_Mfg_Job_Stones (job_id, stone_name, stone_type, stone_size_mm, is_color_stone, required_pcs, required_cts)
            SELECT j.job_id, d.stone_name, MAX(d.stone_type), d.stone_size_mm, d.is_color_stone,
                   SUM(d.pcs) * GREATEST(j.target_units, 1), SUM(d.carat_weight) * GREATEST(j.target_units, 1)
            FROM tbl_Mfg_Job_Cards j
            JOIN tbl_Mfg_Design_Stones d ON d.design_id = j.design_id
            WHERE j.job_id = v_id
              AND NOT EXISTS (SELECT 1 FROM tbl_Mfg_Job_Stones s
                              WHERE s.job_id = j.job_id AND s.stone_name = d.stone_name
                                AND s.stone_size_mm = d.stone_size_mm AND s.is_color_stone = d.is_color_stone)
            GROUP BY j.job_id, j.target_units, d.stone_name, d.stone_size_mm, d.is_color_stone
            ORDER BY MIN(d.sl_no);
            COMMIT;

            IF v_op = 'ATTACH_DESIGN' THEN
                SELECT 'SUCCESS' AS Status,
                       CONCAT('Design ', d.design_code, ' attached to Job Card ', j.job_no, '.') AS Message,
                       j.job_id AS JobId, j.job_no AS JobNo
                FROM tbl_Mfg_Job_Cards j JOIN tbl_Mfg_Designs d ON d.design_id = j.design_id
                WHERE j.job_id = v_id;
            ELSE
                SELECT 'SUCCESS' AS Status,
                       CONCAT('Job Card ', v_no, IF(v_exists = 0, ' created.', ' updated.')) AS Message,
                       v_id AS JobId, v_no AS JobNo;
            END IF;
        END;

    ELSEIF v_op = 'SAVE_DESIGN' THEN
        design_save: BEGIN
            DECLARE v_id INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.DesignId'), 0);
            DECLARE v_code VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.DesignCode'), '')));
            DECLARE v_qr VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.QrId'), '')));
            DECLARE v_item VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.ItemName'), ''));
            DECLARE v_cat VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.CategoryName'), ''));
            DECLARE v_gross DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.GrossWt'), 0);
            DECLARE v_stones LONGTEXT DEFAULT JSON_QUERY(p_data, '$.Stones');
            DECLARE v_exists INT DEFAULT 0;
            DECLARE v_jobs INT DEFAULT 0;
            DECLARE v_seq INT DEFAULT 0;
            DECLARE v_n INT DEFAULT 0;

            SELECT COUNT(*), IFNULL(MAX(design_seq), 0), IFNULL(MAX(qr_id), '') INTO v_exists, v_seq, v_peek
            FROM tbl_Mfg_Designs WHERE design_id = v_id;
            SELECT COUNT(*) INTO v_jobs FROM tbl_Mfg_Job_Cards WHERE design_id = v_id AND v_id > 0;

            IF v_item = '' THEN
                SELECT 'ERROR' AS Status, 'Item Name is required.' AS Message;
                LEAVE design_save;
            ELSEIF v_cat = '' THEN
                SELECT 'ERROR' AS Status, 'Category is required.' AS Message;
                LEAVE design_save;
            ELSEIF v_gross <= 0 THEN
                SELECT 'ERROR' AS Status, 'Gross Weight must be greater than zero.' AS Message;
                LEAVE design_save;
            ELSEIF v_id > 0 AND v_exists = 0 THEN
                SELECT 'ERROR' AS Status, 'The design was not found.' AS Message;
                LEAVE design_save;
            ELSEIF v_jobs > 0 THEN
                SELECT 'ERROR' AS Status,
                       CONCAT('Design ', v_code, ' cannot be edited because it has already undergone a Job Card.') AS Message;
                LEAVE design_save;
            END IF;

            IF v_exists = 1 THEN
                SET v_qr = v_peek;
            ELSE
                SELECT IFNULL(MAX(design_seq), 0) + 1 INTO v_n FROM tbl_Mfg_Designs;
                IF v_qr REGEXP '[-/][0-9]+$' THEN
                    SET v_seq = CAST(REGEXP_SUBSTR(v_qr, '[0-9]+$') AS UNSIGNED);
                    SET v_seq = IF(v_seq > 1000, v_seq - 1000, v_seq);
                END IF;
                IF v_qr = '' OR v_seq <= 0 OR EXISTS (SELECT 1 FROM tbl_Mfg_Designs WHERE qr_id = v_qr) THEN
                    SET v_seq = v_n;
                    SET v_qr = CONCAT('QR-', 1000 + v_seq);
                END IF;
            END IF;
            IF v_code = '' THEN
                SET v_code = CONCAT('DSN', 1000 + v_seq, '/', DATE_FORMAT(CURDATE(), '%y'));
            END IF;
            IF EXISTS (SELECT 1 FROM tbl_Mfg_Designs WHERE design_code = v_code AND design_id <> v_id) THEN
                SELECT 'ERROR' AS Status, CONCAT('Design code ', v_code, ' already exists.') AS Message;
                LEAVE design_save;
            END IF;

            START TRANSACTION;
            IF v_exists = 0 THEN
                INSERT INTO tbl_Mfg_Designs (design_code, qr_id, design_seq) VALUES (v_code, v_qr, v_seq);
                SET v_id = LAST_INSERT_ID();
            END IF;
            UPDATE tbl_Mfg_Designs
            SET design_code = v_code, qr_id = v_qr, design_seq = v_seq, item_name = v_item, category_name = v_cat,
                metal_name = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.MetalName')), ''), 'GOLD'),
                carat_purity = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.CaratPurity')), ''), '18K'),
                gross_wt = v_gross,
                net_wt = IFNULL(JSON_VALUE(p_data, '$.NetWt'), 0),
                diamond_cts = IFNULL(JSON_VALUE(p_data, '$.DiamondCts'), 0),
                color_cts = IFNULL(JSON_VALUE(p_data, '$.ColorCts'), 0),
                total_stone_pcs = IFNULL(JSON_VALUE(p_data, '$.TotalStonePcs'), 0),
                image_base64 = JSON_VALUE(p_data, '$.ImageBase64'),
                stl_file_name = IFNULL(JSON_VALUE(p_data, '$.StlFileName'), ''),
                stl_file_size = IFNULL(JSON_VALUE(p_data, '$.StlFileSize'), 0),
                stl_file_base64 = JSON_VALUE(p_data, '$.StlFileBase64'),
                tech_chart_name = IFNULL(JSON_VALUE(p_data, '$.TechChartName'), ''),
                tech_chart_type = IFNULL(JSON_VALUE(p_data, '$.TechChartType'), ''),
                tech_chart_base64 = JSON_VALUE(p_data, '$.TechChartBase64'),
                thumbnail_base64 = JSON_VALUE(p_data, '$.ThumbnailBase64'),
                description = LEFT(IFNULL(JSON_VALUE(p_data, '$.Description'), ''), 500)
            WHERE design_id = v_id;

            DELETE FROM tbl_Mfg_Design_Stones WHERE design_id = v_id;
            IF v_stones IS NOT NULL AND JSON_VALID(v_stones) THEN
                INSERT INTO tbl_Mfg_Design_Stones (design_id, sl_no, stone_name, stone_type, stone_size_mm, pcs,
                                                   carat_weight, is_color_stone)
                SELECT v_id, s.sl, TRIM(s.stone_name), IFNULL(NULLIF(TRIM(s.stone_type), ''), 'DIAMOND'),
                       IFNULL(s.size_mm, 0), IFNULL(s.pcs, 0), IFNULL(s.cts, 0), IF(IFNULL(s.is_color, 0) = 1, 1, 0)
                FROM JSON_TABLE(v_stones, '$[*]' COLUMNS (
                         sl FOR ORDINALITY,
                         stone_name VARCHAR(100) PATH '$.StoneName',
                         stone_type VARCHAR(30) PATH '$.StoneType',
                         size_mm DECIMAL(10,3) PATH '$.StoneSizeMm',
                         pcs INT PATH '$.Pcs',
                         cts DECIMAL(12,3) PATH '$.CaratWeight',
                         is_color INT PATH '$.IsColorStone')) s
                WHERE TRIM(IFNULL(s.stone_name, '')) <> '';
            END IF;
            COMMIT;

            SELECT 'SUCCESS' AS Status, CONCAT('Design ', v_code, IF(v_exists = 0, ' saved.', ' updated.')) AS Message,
                   v_id AS DesignId, v_code AS DesignCode, v_qr AS QrId;
        END;

    ELSEIF v_op = 'ISSUE_GOLD_AND_ALLOY' THEN
        gold_issue: BEGIN
            DECLARE v_job INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.JobId'), 0);
            DECLARE v_wid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.WorkerId'), 0);
            DECLARE v_wname VARCHAR(150) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.WorkerName'), ''));
            DECLARE v_sreg INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.StdGoldRegisterId'), 22);
            DECLARE v_std DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.StdGoldWt'), 0);
            DECLARE v_stdp DECIMAL(10,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.StdGoldPurity'), 99.9);
            DECLARE v_tgtp DECIMAL(10,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.TargetPurity'), 91.6);
            DECLARE v_colour VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.TargetColour'), ''));
            DECLARE v_alp DECIMAL(10,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.AlloyPurity'), 0);
            DECLARE v_alloy DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.IssuedAlloyWt'), 0);
            DECLARE v_areg INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.AlloyRegisterId'), 4);
            DECLARE v_bd LONGTEXT DEFAULT JSON_VALUE(p_data, '$.AlloyBreakdownJson');
            DECLARE v_jobno VARCHAR(50) DEFAULT NULL;
            DECLARE v_metal VARCHAR(50) DEFAULT 'GOLD';
            DECLARE v_carat VARCHAR(20) DEFAULT '';
            DECLARE v_req DECIMAL(14,3) DEFAULT 0;
            DECLARE v_total DECIMAL(14,3) DEFAULT 0;
            DECLARE v_bdsum DECIMAL(14,3) DEFAULT 0;
            DECLARE v_issue INT DEFAULT 0;
            DECLARE v_wcode VARCHAR(30) DEFAULT '';

            SELECT job_no, metal_name, carat_purity INTO v_jobno, v_metal, v_carat
            FROM tbl_Mfg_Job_Cards WHERE job_id = v_job;
            IF v_wid > 0 THEN
                SELECT worker_code, IF(v_wname = '', worker_name, v_wname) INTO v_wcode, v_wname
                FROM tbl_Mfg_Workers WHERE worker_id = v_wid;
            END IF;

            IF v_jobno IS NULL THEN
                SELECT 'ERROR' AS Status, 'Please select an active Job Card first.' AS Message;
                LEAVE gold_issue;
            ELSEIF v_std <= 0 THEN
                SELECT 'ERROR' AS Status, 'Standard Gold Weight must be greater than zero.' AS Message;
                LEAVE gold_issue;
            ELSEIF v_alloy < 0 THEN
                SELECT 'ERROR' AS Status, 'Alloy weight cannot be negative.' AS Message;
                LEAVE gold_issue;
            ELSEIF v_tgtp <= v_alp OR v_stdp < v_tgtp THEN
                SELECT 'ERROR' AS Status, 'Standard Gold Purity must be >= Target Purity > Alloy Purity.' AS Message;
                LEAVE gold_issue;
            END IF;

            SET v_req = ROUND(v_std * (v_stdp - v_tgtp) / (v_tgtp - v_alp), 3);
            SET v_total = v_std + v_alloy;
            IF v_bd IS NOT NULL AND JSON_VALID(v_bd) THEN
                SELECT IFNULL(SUM(GREATEST(IFNULL(b.wt, 0), 0)), 0) INTO v_bdsum
                FROM JSON_TABLE(v_bd, '$[*]' COLUMNS (wt DECIMAL(14,3) PATH '$.weightGrams')) b;
            ELSE
                SET v_bd = NULL;
            END IF;
            IF v_bdsum > v_alloy + 0.001 THEN
                SET v_bd = NULL;
                SET v_bdsum = 0;
            END IF;

            START TRANSACTION;
            CALL sp_GetNextSequenceNumber('MFG_ISSUE', '', v_fy, 'MGI', v_no);
            INSERT INTO tbl_Mfg_Gold_Issues
                (issue_no, issue_date, job_id, worker_id, worker_name, std_gold_register_id, std_gold_wt, std_gold_purity,
                 target_purity, target_colour, alloy_purity, required_alloy_wt, issued_alloy_wt, alloy_register_id,
                 alloy_breakdown_json, expected_total_wt, expected_purity, remarks)
            VALUES (v_no, NOW(), v_job, v_wid, v_wname, v_sreg, v_std, v_stdp, v_tgtp,
                    IF(v_colour = '', 'Yellow Gold', v_colour), v_alp, v_req, v_alloy, v_areg,
                    JSON_VALUE(p_data, '$.AlloyBreakdownJson'), v_total,
                    ROUND((v_std * v_stdp + v_alloy * v_alp) / v_total, 3),
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.Remarks'), '')));
            SET v_issue = LAST_INSERT_ID();

            -- the standard gold out of its register
            INSERT INTO tbl_Stock_Movements (BranchId, TrDate, DocType, DocId, DocNo, RefNo, RegisterId, RegisterName,
                                             Category, Metal, Purity, PartyCode, PartyName, OutGrwt, OutNtwt)
            SELECT 1, CURDATE(), 'MFG_ISSUE', v_issue, v_no, v_jobno, v_sreg, IFNULL(rm.RegisterName, ''),
                   IFNULL(rm.Category, 'STANDARD GOLD'), v_metal,
                   TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM CAST(v_stdp AS CHAR))), v_wcode, v_wname, v_std, v_std
            FROM (SELECT 1 AS one) x LEFT JOIN tbl_Register_Master rm ON rm.RegisterID = v_sreg;

            -- the alloy out of its components' registers, the rest out of AlloyRegisterId
            IF v_bdsum > 0 THEN
                INSERT INTO tbl_Stock_Movements (BranchId, TrDate, DocType, DocId, DocNo, RefNo, RegisterId, RegisterName,
                                                 Category, Metal, Purity, PartyCode, PartyName, OutGrwt, OutNtwt)
                SELECT 1, CURDATE(), 'MFG_ISSUE', v_issue, v_no, v_jobno, c.reg, IFNULL(rm.RegisterName, ''),
                       IFNULL(rm.Category, 'COPPER'), c.component, '', v_wcode, v_wname, c.wt, c.wt
                FROM (SELECT TRIM(IFNULL(b.component, '')) AS component, b.wt,
                             IFNULL((SELECT r.register_id FROM tbl_Mfg_Alloy_Recipes r
                                     WHERE r.is_active = 1 AND r.component_name = TRIM(b.component)
                                       AND r.target_colour = IF(v_colour = '', 'Yellow Gold', v_colour)
                                     ORDER BY (r.target_carat = v_carat) DESC, (r.target_carat = 'ALL') DESC, r.recipe_id
                                     LIMIT 1), v_areg) AS reg
                      FROM JSON_TABLE(v_bd, '$[*]' COLUMNS (component VARCHAR(100) PATH '$.component',
                                                            wt DECIMAL(14,3) PATH '$.weightGrams')) b
                      WHERE IFNULL(b.wt, 0) > 0) c
                LEFT JOIN tbl_Register_Master rm ON rm.RegisterID = c.reg;
            END IF;
            IF v_alloy - v_bdsum > 0.0005 THEN
                INSERT INTO tbl_Stock_Movements (BranchId, TrDate, DocType, DocId, DocNo, RefNo, RegisterId, RegisterName,
                                                 Category, Metal, Purity, PartyCode, PartyName, OutGrwt, OutNtwt)
                SELECT 1, CURDATE(), 'MFG_ISSUE', v_issue, v_no, v_jobno, v_areg, IFNULL(rm.RegisterName, ''),
                       IFNULL(rm.Category, 'COPPER'), 'ALLOY', '', v_wcode, v_wname, v_alloy - v_bdsum, v_alloy - v_bdsum
                FROM (SELECT 1 AS one) x LEFT JOIN tbl_Register_Master rm ON rm.RegisterID = v_areg;
            END IF;

            UPDATE tbl_Mfg_Job_Cards SET status = 'In Progress' WHERE job_id = v_job AND status = 'Pending';
            COMMIT;

            SELECT 'SUCCESS' AS Status,
                   CONCAT('Issue ', v_no, ' posted to Job Card ', v_jobno, ': ', FORMAT(v_std, 3), ' g standard gold + ',
                          FORMAT(v_alloy, 3), ' g alloy.') AS Message,
                   v_no AS IssueNo;
        END;

    ELSEIF v_op = 'SAVE_PROCESS_TRANSACTION' THEN
        proc_txn: BEGIN
            DECLARE v_job INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.JobId'), 0);
            DECLARE v_peid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ProcessEntryId'), 0);
            DECLARE v_pid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ProcessId'), 0);
            DECLARE v_wid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.WorkerId'), 0);
            DECLARE v_wname VARCHAR(150) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.WorkerName'), ''));
            DECLARE v_sreg INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.StdGoldRegisterId'), 22);
            DECLARE v_uin INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.UnitsIssued'), 0);
            DECLARE v_input DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.InputWt'), 0);
            DECLARE v_inp DECIMAL(10,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.InputPurity'), 0);
            DECLARE v_alloy DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.AlloyWt'), 0);
            DECLARE v_acc DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.AccessoriesWt'), 0);
            DECLARE v_stone DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.StoneWtAdded'), 0);
            DECLARE v_uout INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.UnitsReturned'), 0);
            DECLARE v_output DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.OutputWt'), 0);
            DECLARE v_direct DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.DirectLossWt'), 0);
            DECLARE v_scrap DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.ScrapReturnedWt'), 0);
            DECLARE v_scrapp DECIMAL(10,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.ScrapPurity'), 0);
            DECLARE v_recov DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.RecoverableLossWt'), 0);
            DECLARE v_other DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.OtherReturnWt'), 0);
            DECLARE v_screg INT DEFAULT IFNULL(NULLIF(JSON_VALUE(p_data, '$.ScrapRegisterId'), '0'), 7);
            DECLARE v_mark TINYINT DEFAULT IF(IFNULL(JSON_VALUE(p_data, '$.MarkCompleted'), '0') IN ('1', 'true'), 1, 0);
            DECLARE v_remarks VARCHAR(500) DEFAULT LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.Remarks'), '')), 500);
            DECLARE v_jobno VARCHAR(50) DEFAULT NULL;
            DECLARE v_metal VARCHAR(50) DEFAULT 'GOLD';
            DECLARE v_carat VARCHAR(20) DEFAULT '';
            DECLARE v_touch DECIMAL(10,3) DEFAULT 0;
            DECLARE v_pname VARCHAR(100) DEFAULT NULL;
            DECLARE v_pcat VARCHAR(50) DEFAULT '';
            DECLARE v_pseq INT DEFAULT 0;
            DECLARE v_rdays INT DEFAULT 30;
            DECLARE v_wcode VARCHAR(30) DEFAULT NULL;
            DECLARE v_gross DECIMAL(14,3) DEFAULT 0;
            DECLARE v_back DECIMAL(14,3) DEFAULT 0;
            DECLARE v_txn INT DEFAULT NULL;
            DECLARE v_txnno VARCHAR(50) DEFAULT '';
            DECLARE v_loss INT DEFAULT NULL;
            DECLARE v_settled DECIMAL(14,3) DEFAULT 0;
            DECLARE v_stage_pid INT DEFAULT NULL;
            DECLARE v_next_pid INT DEFAULT NULL;
            DECLARE v_mov BIGINT DEFAULT NULL;
            DECLARE v_msg VARCHAR(500) DEFAULT '';

            SELECT job_no, metal_name, carat_purity, target_purity INTO v_jobno, v_metal, v_carat, v_touch
            FROM tbl_Mfg_Job_Cards WHERE job_id = v_job;
            IF v_peid > 0 THEN
                SELECT process_id INTO v_stage_pid FROM tbl_Mfg_Job_Stages WHERE process_entry_id = v_peid AND job_id = v_job;
                IF v_stage_pid IS NULL THEN
                    SET v_peid = 0;
                ELSE
                    SET v_pid = v_stage_pid;
                END IF;
            END IF;
            SELECT process_name, process_category, sequence_no, recovery_days INTO v_pname, v_pcat, v_pseq, v_rdays
            FROM tbl_Mfg_Processes WHERE process_id = v_pid;
            SELECT worker_code, IF(v_wname = '', worker_name, v_wname) INTO v_wcode, v_wname
            FROM tbl_Mfg_Workers WHERE worker_id = v_wid;
            SET v_gross = v_input + v_alloy + v_acc + v_stone;
            SET v_back = v_output + v_direct + v_scrap + v_recov + v_other;
            IF v_peid = 0 THEN
                SELECT process_entry_id INTO v_peid FROM tbl_Mfg_Job_Stages WHERE job_id = v_job AND process_id = v_pid;
                SET v_peid = IFNULL(v_peid, 0);
            END IF;
            SELECT mfg_txn_id, txn_no INTO v_txn, v_txnno
            FROM tbl_Mfg_Process_Txns WHERE process_entry_id = v_peid AND worker_id = v_wid AND v_peid > 0;
            SELECT l.loss_id, l.recovered_wt + l.written_off_wt INTO v_loss, v_settled
            FROM tbl_Mfg_Losses l WHERE l.orig_mfg_txn_id = v_txn AND v_txn IS NOT NULL;

            IF v_jobno IS NULL THEN
                SELECT 'ERROR' AS Status, 'Please select a Job Card.' AS Message;
                LEAVE proc_txn;
            ELSEIF v_pname IS NULL THEN
                SELECT 'ERROR' AS Status, 'Please select a Process stage.' AS Message;
                LEAVE proc_txn;
            ELSEIF v_wcode IS NULL THEN
                SELECT 'ERROR' AS Status, 'Please select an active mapped Worker.' AS Message;
                LEAVE proc_txn;
            ELSEIF LEAST(v_uin, v_uout) < 0 OR LEAST(v_input, v_alloy, v_acc, v_stone, v_output, v_direct, v_scrap,
                                                    v_recov, v_other) < 0 THEN
                SELECT 'ERROR' AS Status, 'Weights and units cannot be negative.' AS Message;
                LEAVE proc_txn;
            ELSEIF v_gross <= 0 THEN
                SELECT 'ERROR' AS Status, 'Please enter the weight issued to the worker.' AS Message;
                LEAVE proc_txn;
            ELSEIF v_back > v_gross + 0.0005 THEN
                SELECT 'ERROR' AS Status,
                       CONCAT('Returned weight (', FORMAT(v_back, 3), ' g: output + loss + scrap + other return) is more than ',
                              'the weight issued (', FORMAT(v_gross, 3), ' g).') AS Message;
                LEAVE proc_txn;
            ELSEIF v_uout > v_uin THEN
                SELECT 'ERROR' AS Status,
                       CONCAT('Units returned (', v_uout, ') are more than the units issued (', v_uin, ').') AS Message;
                LEAVE proc_txn;
            ELSEIF v_loss IS NOT NULL AND v_recov + 0.0005 < v_settled THEN
                SELECT 'ERROR' AS Status,
                       CONCAT('The recoverable loss of this entry has already been recovered / written off (',
                              FORMAT(v_settled, 3), ' g); it cannot be less than that.') AS Message;
                LEAVE proc_txn;
            END IF;

            START TRANSACTION;
            IF v_peid = 0 THEN
                INSERT INTO tbl_Mfg_Job_Stages (job_id, process_id, status) VALUES (v_job, v_pid, 'In Progress');
                SET v_peid = LAST_INSERT_ID();
            END IF;
            IF v_txn IS NULL THEN
                CALL sp_GetNextSequenceNumber('MFG_TXN', '', v_fy, 'MPT', v_txnno);
                INSERT INTO tbl_Mfg_Process_Txns (txn_no, txn_date, job_id, process_entry_id, process_id, worker_id)
                VALUES (v_txnno, NOW(), v_job, v_peid, v_pid, v_wid);
                SET v_txn = LAST_INSERT_ID();
            END IF;
            UPDATE tbl_Mfg_Process_Txns
            SET worker_name = v_wname, std_gold_register_id = v_sreg, units_issued = v_uin, input_wt = v_input,
                input_purity = v_inp, pure_wt = ROUND(v_input * v_inp / 100, 3), tar_carat = v_carat, tar_touch = v_touch,
                alloy_wt = v_alloy, accessories_wt = v_acc, stone_wt_added = v_stone, gross_wt = v_gross,
                units_returned = v_uout, output_wt = v_output, direct_loss_wt = v_direct, scrap_returned_wt = v_scrap,
                scrap_purity = v_scrapp, scrap_register_id = v_screg, recoverable_loss_wt = v_recov,
                other_return_wt = v_other,
                unexplained_variance_wt = IF(v_output > 0 OR v_direct > 0 OR v_scrap > 0 OR v_recov > 0, v_gross - v_back, 0),
                status = IF(v_mark = 1 OR v_output > 0, 'COMPLETED', 'ISSUED'), remarks = v_remarks
            WHERE mfg_txn_id = v_txn;

            -- scrap into the scrap register (a rewrite replaces the entry's earlier receipt)
            DELETE FROM tbl_Stock_Movements WHERE DocType = 'MFG_SCRAP' AND DocId = v_txn;
            DELETE FROM tbl_Mfg_Scrap_Receipts WHERE orig_mfg_txn_id = v_txn;
            IF v_scrap > 0 THEN
                CALL sp_GetNextSequenceNumber('MFG_SCRAP', '', v_fy, 'MSR', v_no);
                INSERT INTO tbl_Stock_Movements (BranchId, TrDate, DocType, DocId, DocNo, RefNo, RegisterId, RegisterName,
                                                 Category, Metal, Purity, PartyCode, PartyName, InGrwt, InNtwt)
                SELECT 1, CURDATE(), 'MFG_SCRAP', v_txn, v_no, v_jobno, v_screg, IFNULL(rm.RegisterName, ''),
                       IFNULL(rm.Category, 'MELTED GOLD'), v_metal,
                       TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM CAST(v_scrapp AS CHAR))), v_wcode, v_wname,
                       v_scrap, v_scrap
                FROM (SELECT 1 AS one) x LEFT JOIN tbl_Register_Master rm ON rm.RegisterID = v_screg;
                SET v_mov = LAST_INSERT_ID();
                INSERT INTO tbl_Mfg_Scrap_Receipts (receipt_no, receipt_date, job_id, orig_mfg_txn_id, process_id, worker_id,
                                                    worker_name, material_type, gross_wt, purity, net_pure_wt, register_id,
                                                    stock_ledger_id)
                VALUES (v_no, NOW(), v_job, v_txn, v_pid, v_wid, v_wname, CONCAT(v_metal, ' SCRAP'), v_scrap, v_scrapp,
                        ROUND(v_scrap * v_scrapp / 100, 3), v_screg, v_mov);
            END IF;

            -- the recoverable loss, pending until recovered or written off
            IF v_recov > 0 AND v_loss IS NULL THEN
                INSERT INTO tbl_Mfg_Losses (loss_date, job_id, orig_mfg_txn_id, process_id, worker_id, worker_name, loss_type,
                                            material_type, purity, original_pending_wt, expected_recovery_date, status, remarks)
                VALUES (NOW(), v_job, v_txn, v_pid, v_wid, v_wname, CONCAT(v_pname, ' LOSS'), v_metal, v_touch, v_recov,
                        CURDATE() + INTERVAL IFNULL(v_rdays, 30) DAY, 'OPEN', v_remarks);
            ELSEIF v_recov > 0 THEN
                UPDATE tbl_Mfg_Losses
                SET original_pending_wt = v_recov, worker_id = v_wid, worker_name = v_wname, purity = v_touch,
                    status = IF(v_recov - recovered_wt - written_off_wt > 0.0005, 'OPEN', 'RECOVERED')
                WHERE loss_id = v_loss;
            ELSEIF v_loss IS NOT NULL THEN
                DELETE FROM tbl_Mfg_Losses WHERE loss_id = v_loss;
            END IF;

            -- the stage, and where the job now stands
            UPDATE tbl_Mfg_Job_Stages
            SET artisan_id = v_wid, artisan_name = v_wname, issue_date = IFNULL(issue_date, NOW()),
                status = IF(v_mark = 1, 'Completed', 'In Progress'),
                receive_date = IF(v_mark = 1, NOW(), receive_date), remarks = v_remarks
            WHERE process_entry_id = v_peid;
            IF v_mark = 1 THEN
                SELECT p.process_id INTO v_next_pid
                FROM tbl_Mfg_Processes p
                LEFT JOIN tbl_Mfg_Job_Stages s ON s.job_id = v_job AND s.process_id = p.process_id
                WHERE p.is_active = 1 AND (p.sequence_no > v_pseq OR (p.sequence_no = v_pseq AND p.process_id > v_pid))
                  AND IFNULL(s.status, 'Pending') <> 'Completed'
                ORDER BY p.sequence_no, p.process_id LIMIT 1;
            END IF;
            SET v_next_pid = IFNULL(v_next_pid, v_pid);
            UPDATE tbl_Mfg_Job_Cards
            SET design_locked = 1, status = IF(status = 'Pending', 'In Progress', status),
                current_process_id = v_next_pid,
                current_process = (SELECT process_name FROM tbl_Mfg_Processes WHERE process_id = v_next_pid)
            WHERE job_id = v_job;
            COMMIT;

            SET v_msg = CONCAT(v_pname, ' entry ', v_txnno, ' saved for ', v_wname, ' (Job Card ', v_jobno, ')',
                               IF(v_mark = 1, '; stage completed.', '.'));
            SELECT 'SUCCESS' AS Status, v_msg AS Message, v_txn AS MfgTxnId, v_peid AS ProcessEntryId;
        END;

    ELSEIF v_op = 'SAVE_STONE_TRANSACTION' THEN
        stone_txn: BEGIN
            DECLARE v_job INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.JobId'), 0);
            DECLARE v_wid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.WorkerId'), 0);
            DECLARE v_wname VARCHAR(150) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.WorkerName'), ''));
            DECLARE v_mode VARCHAR(10) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.TxnMode'), '')));
            DECLARE v_sname VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.StoneName'), ''));
            DECLARE v_stype VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.StoneType'), ''));
            DECLARE v_size DECIMAL(10,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.StoneSizeMm'), 0);
            DECLARE v_color TINYINT DEFAULT IF(IFNULL(JSON_VALUE(p_data, '$.IsColorStone'), '0') IN ('1', 'true'), 1, 0);
            DECLARE v_ipcs INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.IssuedPcs'), 0);
            DECLARE v_icts DECIMAL(12,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.IssuedCts'), 0);
            DECLARE v_upcs INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.UsedPcs'), 0);
            DECLARE v_ucts DECIMAL(12,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.UsedCts'), 0);
            DECLARE v_rpcs INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.UnusedReturnPcs'), 0);
            DECLARE v_rcts DECIMAL(12,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.UnusedReturnCts'), 0);
            DECLARE v_bpcs INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BrokenPcs'), 0);
            DECLARE v_bcts DECIMAL(12,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.BrokenCts'), 0);
            DECLARE v_res DECIMAL(12,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.ResidueCts'), 0);
            DECLARE v_jobno VARCHAR(50) DEFAULT NULL;
            DECLARE v_wcode VARCHAR(30) DEFAULT '';
            DECLARE v_entry INT DEFAULT NULL;
            DECLARE v_hold_pcs INT DEFAULT 0;
            DECLARE v_hold_cts DECIMAL(12,3) DEFAULT 0;
            DECLARE v_reg INT;
            DECLARE v_stx INT;

            SET v_reg = IF(v_color = 1, 5, 6);
            IF v_sname = '' THEN SET v_sname = v_stype; END IF;
            IF v_stype = '' THEN SET v_stype = IF(v_color = 1, 'COLOUR STONE', 'DIAMOND'); END IF;
            SELECT job_no INTO v_jobno FROM tbl_Mfg_Job_Cards WHERE job_id = v_job;
            SELECT worker_code, IF(v_wname = '', worker_name, v_wname) INTO v_wcode, v_wname
            FROM tbl_Mfg_Workers WHERE worker_id = v_wid;
            SELECT stone_entry_id, issued_pcs - set_pcs - returned_pcs - broken_pcs,
                   issued_cts - set_cts - returned_cts - broken_cts - residue_cts
              INTO v_entry, v_hold_pcs, v_hold_cts
            FROM tbl_Mfg_Job_Stones
            WHERE job_id = v_job AND stone_name = v_sname
            ORDER BY (stone_size_mm = v_size AND is_color_stone = v_color) DESC, stone_entry_id LIMIT 1;

            IF v_jobno IS NULL THEN
                SELECT 'ERROR' AS Status, 'Please select a Job Card.' AS Message;
                LEAVE stone_txn;
            ELSEIF v_mode NOT IN ('ISSUE', 'RETURN') THEN
                SELECT 'ERROR' AS Status, 'Stone transaction must be ISSUE or RETURN.' AS Message;
                LEAVE stone_txn;
            ELSEIF v_sname = '' THEN
                SELECT 'ERROR' AS Status, 'Please select a stone.' AS Message;
                LEAVE stone_txn;
            ELSEIF LEAST(v_ipcs, v_upcs, v_rpcs, v_bpcs) < 0 OR LEAST(v_icts, v_ucts, v_rcts, v_bcts, v_res) < 0 THEN
                SELECT 'ERROR' AS Status, 'Stone pieces and carats cannot be negative.' AS Message;
                LEAVE stone_txn;
            ELSEIF v_mode = 'ISSUE' AND v_ipcs = 0 AND v_icts = 0 THEN
                SELECT 'ERROR' AS Status, 'Please enter the stone pieces / carats issued.' AS Message;
                LEAVE stone_txn;
            ELSEIF v_mode = 'RETURN' AND v_upcs + v_rpcs + v_bpcs = 0 AND v_ucts + v_rcts + v_bcts + v_res = 0 THEN
                SELECT 'ERROR' AS Status, 'Please enter the stones set, returned or broken.' AS Message;
                LEAVE stone_txn;
            ELSEIF v_mode = 'RETURN' AND (v_ucts + v_rcts + v_bcts + v_res > IFNULL(v_hold_cts, 0) + 0.0005
                                          OR v_upcs + v_rpcs + v_bpcs > IFNULL(v_hold_pcs, 0)) THEN
                SELECT 'ERROR' AS Status,
                       CONCAT('Stones returned (', v_upcs + v_rpcs + v_bpcs, ' pcs / ', FORMAT(v_ucts + v_rcts + v_bcts + v_res, 3),
                              ' cts) are more than the setter holds (', IFNULL(v_hold_pcs, 0), ' pcs / ',
                              FORMAT(IFNULL(v_hold_cts, 0), 3), ' cts).') AS Message;
                LEAVE stone_txn;
            END IF;

            START TRANSACTION;
            IF v_entry IS NULL THEN
                INSERT INTO tbl_Mfg_Job_Stones (job_id, stone_name, stone_type, stone_size_mm, is_color_stone)
                VALUES (v_job, v_sname, v_stype, v_size, v_color);
                SET v_entry = LAST_INSERT_ID();
            END IF;
            IF v_mode = 'ISSUE' THEN
                UPDATE tbl_Mfg_Job_Stones SET issued_pcs = issued_pcs + v_ipcs, issued_cts = issued_cts + v_icts
                WHERE stone_entry_id = v_entry;
            ELSE
                UPDATE tbl_Mfg_Job_Stones
                SET set_pcs = set_pcs + v_upcs, set_cts = set_cts + v_ucts,
                    returned_pcs = returned_pcs + v_rpcs, returned_cts = returned_cts + v_rcts,
                    broken_pcs = broken_pcs + v_bpcs, broken_cts = broken_cts + v_bcts, residue_cts = residue_cts + v_res
                WHERE stone_entry_id = v_entry;
            END IF;
            INSERT INTO tbl_Mfg_Stone_Txns (txn_date, job_id, stone_entry_id, worker_id, worker_name, txn_mode,
                                            units_in_setting, issued_pcs, issued_cts, used_pcs, used_cts, unused_return_pcs,
                                            unused_return_cts, broken_pcs, broken_cts, residue_cts, register_id, remarks)
            VALUES (NOW(), v_job, v_entry, v_wid, v_wname, v_mode, IFNULL(JSON_VALUE(p_data, '$.UnitsInSetting'), 0),
                    IF(v_mode = 'ISSUE', v_ipcs, 0), IF(v_mode = 'ISSUE', v_icts, 0),
                    IF(v_mode = 'RETURN', v_upcs, 0), IF(v_mode = 'RETURN', v_ucts, 0),
                    IF(v_mode = 'RETURN', v_rpcs, 0), IF(v_mode = 'RETURN', v_rcts, 0),
                    IF(v_mode = 'RETURN', v_bpcs, 0), IF(v_mode = 'RETURN', v_bcts, 0), IF(v_mode = 'RETURN', v_res, 0),
                    v_reg, LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.Remarks'), '')), 500));
            SET v_stx = LAST_INSERT_ID();

            -- stones out of / unused stones back into the stone register (grams = carats x 0.2)
            IF (v_mode = 'ISSUE') OR (v_rpcs > 0 OR v_rcts > 0) THEN
                INSERT INTO tbl_Stock_Movements (BranchId, TrDate, DocType, DocId, DocNo, RefNo, RegisterId, RegisterName,
                                                 Category, Metal, Purity, PartyCode, PartyName,
                                                 InPcs, InGrwt, InStwt, InDct, OutPcs, OutGrwt, OutStwt, OutDct)
                SELECT 1, CURDATE(), 'MFG_STONE', v_stx, CONCAT('ST-', v_stx), v_jobno, v_reg, IFNULL(rm.RegisterName, ''),
                       IFNULL(rm.Category, 'STONES'), v_sname, '', IFNULL(v_wcode, ''), v_wname,
                       IF(v_mode = 'RETURN', v_rpcs, 0), IF(v_mode = 'RETURN', ROUND(v_rcts * 0.2, 3), 0),
                       IF(v_mode = 'RETURN', ROUND(v_rcts * 0.2, 3), 0), IF(v_mode = 'RETURN', v_rcts, 0),
                       IF(v_mode = 'ISSUE', v_ipcs, 0), IF(v_mode = 'ISSUE', ROUND(v_icts * 0.2, 3), 0),
                       IF(v_mode = 'ISSUE', ROUND(v_icts * 0.2, 3), 0), IF(v_mode = 'ISSUE', v_icts, 0)
                FROM (SELECT 1 AS one) x LEFT JOIN tbl_Register_Master rm ON rm.RegisterID = v_reg;
            END IF;
            UPDATE tbl_Mfg_Job_Cards SET design_locked = 1, status = IF(status = 'Pending', 'In Progress', status)
            WHERE job_id = v_job;
            COMMIT;

            SELECT 'SUCCESS' AS Status,
                   CONCAT('Stone ', LOWER(v_mode), ' of ', v_sname, ' saved for Job Card ', v_jobno, '.') AS Message;
        END;

    ELSEIF v_op = 'SAVE_QC_AND_TRANSFER' THEN
        qc_save: BEGIN
            DECLARE v_job INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.JobId'), 0);
            DECLARE v_peid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ProcessEntryId'), 0);
            DECLARE v_wid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.WorkerId'), 0);
            DECLARE v_wname VARCHAR(150) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.WorkerName'), ''));
            DECLARE v_urec INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.UnitsReceived'), 0);
            DECLARE v_uapp INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.UnitsApproved'), 0);
            DECLARE v_urej INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.UnitsRejected'), 0);
            DECLARE v_wrec DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.WeightReceived'), 0);
            DECLARE v_wapp DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.WeightApproved'), 0);
            DECLARE v_wrej DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.WeightRejected'), 0);
            DECLARE v_rework INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ReworkTargetProcessId'), 0);
            DECLARE v_transfer TINYINT DEFAULT IF(IFNULL(JSON_VALUE(p_data, '$.TransferToFinishedStock'), '0') IN ('1', 'true'), 1, 0);
            DECLARE v_huid VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Huid'), '')));
            DECLARE v_make VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.MakeName'), ''));
            DECLARE v_jobno VARCHAR(50) DEFAULT NULL;
            DECLARE v_j_units INT DEFAULT 0;
            DECLARE v_j_done INT DEFAULT 0;
            DECLARE v_pid INT DEFAULT NULL;
            DECLARE v_reg INT DEFAULT 8;
            DECLARE v_qc INT DEFAULT 0;
            DECLARE v_txn INT DEFAULT NULL;
            DECLARE v_txnno VARCHAR(50) DEFAULT '';
            DECLARE v_codes VARCHAR(2000) DEFAULT '';
            DECLARE v_start BIGINT DEFAULT 100001;
            DECLARE v_end BIGINT DEFAULT 999999;
            DECLARE v_last BIGINT DEFAULT NULL;
            DECLARE v_code VARCHAR(30);
            DECLARE v_i INT DEFAULT 0;
            DECLARE v_pc_wt DECIMAL(14,3) DEFAULT 0;
            DECLARE v_stwt DECIMAL(14,3) DEFAULT 0;
            DECLARE v_dno DECIMAL(10,2) DEFAULT 0;
            DECLARE v_dwt DECIMAL(14,3) DEFAULT 0;
            DECLARE v_did INT DEFAULT NULL;
            DECLARE v_completed TINYINT DEFAULT 0;
            DECLARE v_next_pid INT DEFAULT NULL;

            SELECT job_no, target_units, completed_units, design_id INTO v_jobno, v_j_units, v_j_done, v_did
            FROM tbl_Mfg_Job_Cards WHERE job_id = v_job;
            IF v_peid > 0 THEN
                SELECT process_id INTO v_pid FROM tbl_Mfg_Job_Stages WHERE process_entry_id = v_peid AND job_id = v_job;
            END IF;
            IF v_pid IS NULL THEN
                SET v_peid = 0;
                SELECT process_id INTO v_pid FROM tbl_Mfg_Processes
                WHERE process_category = 'Quality Checking' OR process_code = 'QC'
                ORDER BY is_active DESC, sequence_no DESC LIMIT 1;
                SELECT process_entry_id INTO v_peid FROM tbl_Mfg_Job_Stages WHERE job_id = v_job AND process_id = v_pid;
                SET v_peid = IFNULL(v_peid, 0);
            END IF;
            IF v_wid > 0 THEN
                SELECT IF(v_wname = '', worker_name, v_wname) INTO v_wname FROM tbl_Mfg_Workers WHERE worker_id = v_wid;
            END IF;

            IF v_jobno IS NULL THEN
                SELECT 'ERROR' AS Status, 'Please select a Job Card.' AS Message;
                LEAVE qc_save;
            ELSEIF v_pid IS NULL THEN
                SELECT 'ERROR' AS Status, 'There is no Quality Checking process in the process master.' AS Message;
                LEAVE qc_save;
            ELSEIF v_urec <= 0 OR v_wrec <= 0 THEN
                SELECT 'ERROR' AS Status, 'Units Received and Weight Received must be greater than zero.' AS Message;
                LEAVE qc_save;
            ELSEIF LEAST(v_uapp, v_urej) < 0 OR LEAST(v_wapp, v_wrej) < 0 THEN
                SELECT 'ERROR' AS Status, 'Approved and rejected figures cannot be negative.' AS Message;
                LEAVE qc_save;
            ELSEIF v_uapp + v_urej > v_urec OR v_wapp + v_wrej > v_wrec + 0.0005 THEN
                SELECT 'ERROR' AS Status, 'Approved + Rejected cannot be more than what was received for QC.' AS Message;
                LEAVE qc_save;
            END IF;

            -- finished pieces of a diamond job go to NDR, the rest to NGR
            IF EXISTS (SELECT 1 FROM tbl_Mfg_Job_Cards WHERE job_id = v_job AND expected_dia_cts > 0)
               OR EXISTS (SELECT 1 FROM tbl_Mfg_Job_Stones WHERE job_id = v_job AND is_color_stone = 0
                          AND (set_cts > 0 OR required_cts > 0)) THEN
                SET v_reg = 9;
            END IF;
            SELECT IFNULL(SUM(IF(s.is_color_stone = 0, s.pcs, 0)), 0), IFNULL(SUM(IF(s.is_color_stone = 0, s.carat_weight, 0)), 0),
                   ROUND(IFNULL(SUM(s.carat_weight), 0) * 0.2, 3)
              INTO v_dno, v_dwt, v_stwt
            FROM tbl_Mfg_Design_Stones s WHERE s.design_id = v_did;

            START TRANSACTION;
            CALL sp_GetNextSequenceNumber('MFG_QC', '', v_fy, 'MQC', v_no);
            INSERT INTO tbl_Mfg_Qc_Inspections
                (qc_no, qc_date, job_id, process_entry_id, worker_id, worker_name, units_received, units_approved,
                 units_rejected, weight_received, weight_approved, weight_rejected, rejection_reason, rework_process_id,
                 checked_by, transfer_to_stock, transferred_wt, huid, make_name, register_id, remarks)
            VALUES (v_no, NOW(), v_job, v_peid, v_wid, v_wname, v_urec, v_uapp, v_urej, v_wrec, v_wapp, v_wrej,
                    LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.RejectionReason'), '')), 500), v_rework,
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.CheckedBy'), '')), v_transfer,
                    IF(v_transfer = 1 AND v_uapp > 0, v_wapp, 0), v_huid, v_make,
                    IF(v_transfer = 1 AND v_uapp > 0, v_reg, NULL),
                    LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.Remarks'), '')), 500));
            SET v_qc = LAST_INSERT_ID();

            -- the QC stage: what came in, what passed, what went back
            IF v_peid = 0 THEN
                INSERT INTO tbl_Mfg_Job_Stages (job_id, process_id, status) VALUES (v_job, v_pid, 'In Progress');
                SET v_peid = LAST_INSERT_ID();
                UPDATE tbl_Mfg_Qc_Inspections SET process_entry_id = v_peid WHERE qc_id = v_qc;
            END IF;
            SELECT mfg_txn_id INTO v_txn FROM tbl_Mfg_Process_Txns WHERE process_entry_id = v_peid AND worker_id = v_wid;
            IF v_txn IS NULL THEN
                CALL sp_GetNextSequenceNumber('MFG_TXN', '', v_fy, 'MPT', v_txnno);
                INSERT INTO tbl_Mfg_Process_Txns (txn_no, txn_date, txn_type, job_id, process_entry_id, process_id, worker_id,
                                                  worker_name, tar_carat, tar_touch)
                SELECT v_txnno, NOW(), 'QC', v_job, v_peid, v_pid, v_wid, v_wname, carat_purity, target_purity
                FROM tbl_Mfg_Job_Cards WHERE job_id = v_job;
                SET v_txn = LAST_INSERT_ID();
            END IF;
            UPDATE tbl_Mfg_Process_Txns
            SET units_issued = units_issued + v_urec, input_wt = input_wt + v_wrec, gross_wt = gross_wt + v_wrec,
                units_returned = units_returned + v_uapp, output_wt = output_wt + v_wapp,
                other_return_wt = other_return_wt + v_wrej,
                unexplained_variance_wt = unexplained_variance_wt + (v_wrec - v_wapp - v_wrej),
                status = 'COMPLETED', worker_name = v_wname
            WHERE mfg_txn_id = v_txn;

            -- approved pieces into finished stock: one tag each, the weight shared out evenly
            IF v_transfer = 1 AND v_uapp > 0 THEN
                SELECT StNo, EdNo INTO v_start, v_end
                FROM tbl_Barcode_Series WHERE BranchId = 1 AND TerNo = 1 AND IsActive = 1 LIMIT 1;
                SELECT MAX(n) INTO v_last
                FROM (SELECT CAST(SUBSTRING(Barcode, 2) AS UNSIGNED) AS n FROM tbl_Temp_Barcodes WHERE Barcode REGEXP '^B[0-9]+$'
                      UNION ALL
                      SELECT CAST(SUBSTRING(Barcode, 2) AS UNSIGNED) FROM tbl_Barcode_Stock WHERE Barcode REGEXP '^B[0-9]+$') b
                WHERE n BETWEEN v_start AND v_end;
                SET v_last = IFNULL(v_last, v_start - 1);
                SET v_i = 1;
                WHILE v_i <= v_uapp DO
                    SET v_last = v_last + 1;
                    SET v_code = CONCAT('B', v_last);
                    SET v_pc_wt = IF(v_i < v_uapp, ROUND(v_wapp / v_uapp, 3), v_wapp - ROUND(v_wapp / v_uapp, 3) * (v_uapp - 1));
                    INSERT INTO tbl_Barcode_Stock (Barcode, BranchId, TerNo, Category, Huid, Supplier, Metal, Item, Make,
                                                   Grwt, Stwt, Dno, Dwt, Ntwt, Purity, DesignId, Status, StatusRef)
                    SELECT v_code, 1, 1, j.category_name, IF(v_i = 1, v_huid, ''), 'IN-HOUSE MANUFACTURING', j.metal_name,
                           j.item_name, v_make, v_pc_wt, LEAST(v_stwt, v_pc_wt), v_dno, v_dwt,
                           v_pc_wt - LEAST(v_stwt, v_pc_wt), j.target_purity, j.design_id, 'IN_STOCK', j.job_no
                    FROM tbl_Mfg_Job_Cards j WHERE j.job_id = v_job;
                    INSERT INTO tbl_Barcode_Stock_Stones (Barcode, SlNo, StoneName, StoneType, Nos, Cts)
                    SELECT v_code, ROW_NUMBER() OVER (ORDER BY s.sl_no, s.design_stone_id), s.stone_name,
                           IF(s.is_color_stone = 1, 'S', 'D'), s.pcs, s.carat_weight
                    FROM tbl_Mfg_Design_Stones s WHERE s.design_id = v_did;
                    INSERT INTO tbl_Barcode_Registers (Barcode, RegisterId, TransferId) VALUES (v_code, v_reg, 0)
                    ON DUPLICATE KEY UPDATE RegisterId = v_reg, TransferId = 0;
                    INSERT INTO tbl_Stock_Movements (BranchId, TrDate, DocType, DocId, DocNo, RefNo, RegisterId, RegisterName,
                                                     Category, Metal, Purity, PartyName, Barcode,
                                                     InPcs, InGrwt, InStwt, InDct, InNtwt)
                    SELECT 1, CURDATE(), 'MFG_FINISHED', v_qc, v_no, j.job_no, v_reg, IFNULL(rm.RegisterName, ''),
                           j.category_name, j.metal_name,
                           TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM CAST(j.target_purity AS CHAR))), v_wname, v_code,
                           1, v_pc_wt, LEAST(v_stwt, v_pc_wt), v_dwt, v_pc_wt - LEAST(v_stwt, v_pc_wt)
                    FROM tbl_Mfg_Job_Cards j LEFT JOIN tbl_Register_Master rm ON rm.RegisterID = v_reg
                    WHERE j.job_id = v_job;
                    SET v_codes = CONCAT_WS(',', NULLIF(v_codes, ''), v_code);
                    SET v_i = v_i + 1;
                END WHILE;
                UPDATE tbl_Mfg_Qc_Inspections SET barcodes = v_codes WHERE qc_id = v_qc;
            END IF;

            -- the job: done when every target piece has passed with nothing rejected
            SET v_completed = IF(v_urej = 0 AND v_j_done + v_uapp >= GREATEST(v_j_units, 1), 1, 0);
            SET v_next_pid = IF(v_completed = 0 AND v_rework > 0
                                AND EXISTS (SELECT 1 FROM tbl_Mfg_Processes WHERE process_id = v_rework), v_rework, v_pid);
            UPDATE tbl_Mfg_Job_Stages
            SET artisan_id = v_wid, artisan_name = v_wname, issue_date = IFNULL(issue_date, NOW()),
                status = IF(v_completed = 1, 'Completed', 'In Progress'),
                receive_date = IF(v_completed = 1, NOW(), receive_date)
            WHERE process_entry_id = v_peid;
            IF v_next_pid <> v_pid THEN
                UPDATE tbl_Mfg_Job_Stages SET status = 'In Progress' WHERE job_id = v_job AND process_id = v_next_pid;
            END IF;
            UPDATE tbl_Mfg_Job_Cards
            SET completed_units = completed_units + v_uapp, rejected_units = rejected_units + v_urej,
                transferred_units = transferred_units + IF(v_transfer = 1, v_uapp, 0),
                status = IF(v_completed = 1, 'Completed', 'In Progress'), design_locked = 1,
                current_process_id = v_next_pid,
                current_process = (SELECT process_name FROM tbl_Mfg_Processes WHERE process_id = v_next_pid)
            WHERE job_id = v_job;
            COMMIT;

            SELECT 'SUCCESS' AS Status,
                   CONCAT('QC ', v_no, ' saved for Job Card ', v_jobno, ': ', v_uapp, ' approved, ', v_urej, ' rejected',
                          IF(v_completed = 1, '; job card completed.', '.')) AS Message,
                   v_codes AS Barcode;
        END;

    ELSEIF v_op = 'GET_PENDING_LOSSES' THEN
        BEGIN
            DECLARE v_status VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Status'), 'OPEN')));
            DECLARE v_pid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.ProcessId'), 0);
            DECLARE v_wid INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.WorkerId'), 0);
            DECLARE v_job INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.JobId'), 0);

            IF v_status = '' THEN SET v_status = 'ALL'; END IF;

            SELECT l.loss_id, l.orig_mfg_txn_id, l.job_id, j.job_no, l.process_id, IFNULL(p.process_name, '') AS process_name,
                   l.worker_id, l.worker_name, l.loss_type, l.material_type, l.purity, l.original_pending_wt,
                   l.recovered_wt, l.written_off_wt,
                   l.original_pending_wt - l.recovered_wt - l.written_off_wt AS pending_balance_wt,
                   l.expected_recovery_date, l.loss_date,
                   CASE WHEN l.original_pending_wt - l.recovered_wt - l.written_off_wt <= 0 THEN 'RECOVERED'
                        WHEN l.expected_recovery_date < CURDATE() THEN 'OVERDUE' ELSE 'OPEN' END AS status,
                   IF(l.original_pending_wt - l.recovered_wt - l.written_off_wt > 0 AND l.expected_recovery_date < CURDATE(),
                      DATEDIFF(CURDATE(), l.expected_recovery_date), 0) AS overdue_days,
                   l.remarks
            FROM tbl_Mfg_Losses l
            JOIN tbl_Mfg_Job_Cards j ON j.job_id = l.job_id
            LEFT JOIN tbl_Mfg_Processes p ON p.process_id = l.process_id
            WHERE (v_pid <= 0 OR l.process_id = v_pid) AND (v_wid <= 0 OR l.worker_id = v_wid)
              AND (v_job <= 0 OR l.job_id = v_job)
              AND (v_status = 'ALL'
                   OR (v_status = 'OPEN' AND l.original_pending_wt - l.recovered_wt - l.written_off_wt > 0)
                   OR (v_status = 'OVERDUE' AND l.original_pending_wt - l.recovered_wt - l.written_off_wt > 0
                       AND l.expected_recovery_date < CURDATE())
                   OR (v_status = 'RECOVERED' AND l.original_pending_wt - l.recovered_wt - l.written_off_wt <= 0))
            ORDER BY l.expected_recovery_date, l.loss_id;

            SELECT r.recovery_id, r.recovery_no, r.recovery_date, r.loss_id, l.orig_mfg_txn_id, j.job_no,
                   IFNULL(p.process_name, '') AS process_name, l.worker_name, r.recovered_wt, r.recovered_purity,
                   r.assay_status, r.writeoff_wt AS unrecovered_writeoff_wt, r.remaining_pending_wt, r.register_id,
                   r.stock_ledger_id, r.remarks, r.created_by
            FROM tbl_Mfg_Loss_Recoveries r
            JOIN tbl_Mfg_Losses l ON l.loss_id = r.loss_id
            JOIN tbl_Mfg_Job_Cards j ON j.job_id = l.job_id
            LEFT JOIN tbl_Mfg_Processes p ON p.process_id = l.process_id
            WHERE (v_pid <= 0 OR l.process_id = v_pid) AND (v_wid <= 0 OR l.worker_id = v_wid)
              AND (v_job <= 0 OR l.job_id = v_job)
            ORDER BY r.recovery_date DESC, r.recovery_id DESC;
        END;

    ELSEIF v_op = 'SAVE_LOSS_RECOVERY' THEN
        loss_rec: BEGIN
            DECLARE v_loss INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.LossId'), 0);
            DECLARE v_rec DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.RecoveredWt'), 0);
            DECLARE v_recp DECIMAL(10,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.RecoveredPurity'), 0);
            DECLARE v_wo DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.WriteOffWt'), 0);
            DECLARE v_reg INT DEFAULT IFNULL(NULLIF(JSON_VALUE(p_data, '$.CentralRegisterId'), '0'), 7);
            DECLARE v_remarks VARCHAR(500) DEFAULT LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.Remarks'), '')), 500);
            DECLARE v_bal DECIMAL(14,3) DEFAULT NULL;
            DECLARE v_jobno VARCHAR(50) DEFAULT '';
            DECLARE v_metal VARCHAR(50) DEFAULT 'GOLD';
            DECLARE v_wname VARCHAR(150) DEFAULT '';
            DECLARE v_rid INT DEFAULT 0;
            DECLARE v_mov BIGINT DEFAULT NULL;
            DECLARE v_left DECIMAL(14,3) DEFAULT 0;

            SELECT l.original_pending_wt - l.recovered_wt - l.written_off_wt, j.job_no, l.material_type, l.worker_name
              INTO v_bal, v_jobno, v_metal, v_wname
            FROM tbl_Mfg_Losses l JOIN tbl_Mfg_Job_Cards j ON j.job_id = l.job_id
            WHERE l.loss_id = v_loss;

            IF v_bal IS NULL THEN
                SELECT 'ERROR' AS Status, 'Please select a Pending Loss transaction first.' AS Message;
                LEAVE loss_rec;
            ELSEIF v_bal <= 0 THEN
                SELECT 'ERROR' AS Status, 'This loss has no pending balance left.' AS Message;
                LEAVE loss_rec;
            ELSEIF v_rec < 0 OR v_wo < 0 THEN
                SELECT 'ERROR' AS Status, 'Recovered and write-off weights cannot be negative.' AS Message;
                LEAVE loss_rec;
            ELSEIF v_rec + v_wo <= 0 THEN
                SELECT 'ERROR' AS Status, 'Recovered Weight or Write-Off Weight must be greater than zero.' AS Message;
                LEAVE loss_rec;
            ELSEIF v_rec + v_wo > v_bal + 0.001 THEN
                SELECT 'ERROR' AS Status,
                       CONCAT('Total of Recovered (', FORMAT(v_rec, 3), ' g) + Write-Off (', FORMAT(v_wo, 3),
                              ' g) cannot exceed Pending Balance (', FORMAT(v_bal, 3), ' g).') AS Message;
                LEAVE loss_rec;
            END IF;
            -- within the tolerance, the write-off (else the recovery) takes exactly the balance
            IF v_rec + v_wo > v_bal THEN
                IF v_wo > 0 THEN SET v_wo = GREATEST(v_bal - v_rec, 0); ELSE SET v_rec = v_bal; END IF;
            END IF;
            SET v_left = GREATEST(v_bal - v_rec - v_wo, 0);

            START TRANSACTION;
            CALL sp_GetNextSequenceNumber('MFG_RECOVERY', '', v_fy, 'MLR', v_no);
            IF v_rec > 0 THEN
                INSERT INTO tbl_Stock_Movements (BranchId, TrDate, DocType, DocId, DocNo, RefNo, RegisterId, RegisterName,
                                                 Category, Metal, Purity, PartyName, InGrwt, InNtwt)
                SELECT 1, CURDATE(), 'MFG_RECOVERY', v_loss, v_no, v_jobno, v_reg, IFNULL(rm.RegisterName, ''),
                       IFNULL(rm.Category, 'MELTED GOLD'), v_metal,
                       TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM CAST(v_recp AS CHAR))), v_wname, v_rec, v_rec
                FROM (SELECT 1 AS one) x LEFT JOIN tbl_Register_Master rm ON rm.RegisterID = v_reg;
                SET v_mov = LAST_INSERT_ID();
            END IF;
            INSERT INTO tbl_Mfg_Loss_Recoveries (recovery_no, recovery_date, loss_id, recovered_wt, recovered_purity,
                                                 writeoff_wt, remaining_pending_wt, register_id, assay_status,
                                                 stock_ledger_id, remarks)
            VALUES (v_no, NOW(), v_loss, v_rec, v_recp, v_wo, v_left, v_reg,
                    IF(v_rec > 0, 'Pending Assay', 'Written Off'), v_mov, v_remarks);
            SET v_rid = LAST_INSERT_ID();
            UPDATE tbl_Stock_Movements SET DocId = v_rid WHERE MovementId = v_mov;
            UPDATE tbl_Mfg_Losses
            SET recovered_wt = recovered_wt + v_rec, written_off_wt = written_off_wt + v_wo,
                status = IF(v_left > 0, 'OPEN', 'RECOVERED')
            WHERE loss_id = v_loss;
            COMMIT;

            SELECT 'SUCCESS' AS Status,
                   CONCAT('Recovery ', v_no, ' posted: ', FORMAT(v_rec, 3), ' g recovered, ', FORMAT(v_wo, 3),
                          ' g written off, ', FORMAT(v_left, 3), ' g still pending.') AS Message;
        END;

    ELSEIF v_op = 'SAVE_MELTING_BATCH' THEN
        melt_save: BEGIN
            DECLARE v_date DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.MeltDate'), ''), CURDATE()), 10));
            DECLARE v_pure DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.PureGoldWt'), 0);
            DECLARE v_copper DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.CopperAdded'), 0);
            DECLARE v_alloy DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.AlloyAdded'), 0);
            DECLARE v_out DECIMAL(14,3) DEFAULT IFNULL(JSON_VALUE(p_data, '$.ActualOutput'), 0);

            SET v_no = TRIM(IFNULL(JSON_VALUE(p_data, '$.MeltBatchNo'), ''));
            CALL sp_GetNextSequenceNumber('PEEK:MFG_MELT', '', v_fy, 'MB', v_peek);
            IF v_pure <= 0 THEN
                SELECT 'ERROR' AS Status, 'Pure Gold weight must be greater than zero.' AS Message;
                LEAVE melt_save;
            ELSEIF v_no <> '' AND v_no <> v_peek AND EXISTS (SELECT 1 FROM tbl_Mfg_Melting_Batches WHERE melt_batch_no = v_no) THEN
                SELECT 'ERROR' AS Status, CONCAT('Melting batch ', v_no, ' already exists.') AS Message;
                LEAVE melt_save;
            END IF;

            START TRANSACTION;
            IF v_no = '' OR v_no = v_peek THEN
                REPEAT
                    CALL sp_GetNextSequenceNumber('MFG_MELT', '', v_fy, 'MB', v_no);
                UNTIL NOT EXISTS (SELECT 1 FROM tbl_Mfg_Melting_Batches WHERE melt_batch_no = v_no) END REPEAT;
            END IF;
            INSERT INTO tbl_Mfg_Melting_Batches (melt_batch_no, melt_date, metal_type, source_purity, pure_gold_wt, target_carat,
                                                 copper_added, alloy_added, actual_output, melt_loss, operator_name, remarks)
            VALUES (v_no, v_date, IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.MetalType')), ''), 'GOLD'),
                    IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.SourcePurity')), ''), '24K'), v_pure,
                    IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.TargetCarat')), ''), '18K'), v_copper, v_alloy, v_out,
                    IF(v_out > 0, v_pure + v_copper + v_alloy - v_out, 0),
                    TRIM(IFNULL(JSON_VALUE(p_data, '$.OperatorName'), '')),
                    LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.Remarks'), '')), 500));
            COMMIT;

            SELECT 'SUCCESS' AS Status, CONCAT('Melting batch ', v_no, ' saved.') AS Message, v_no AS MeltBatchNo;
        END;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Mfg_Job: unknown OpMode';
    END IF;
END$$
DELIMITER ;

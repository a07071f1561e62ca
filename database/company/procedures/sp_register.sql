-- sp_register (company database): the stock register statement and the live stock report, both
-- adding up tbl_Stock_Movements and the register opening balances (tbl_Stock_Opening).
-- A register's stock at a date: the opening balance of its latest financial year (FinYear, from
-- 1 April) on or before that date, plus the movements from that 1 April on; without an opening
-- balance, all earlier movements. Opening balances are company-wide, so a view narrowed to a
-- branch, a party or a purity adds up movements alone.
--   GET_CATEGORY_FLAGS   RegisterName -> IsDiamond, AllowAddWeight of the categories kept in it
--   GET_FILTERS          0 registers with opening balances, 1 parties, 2 purities, 3 register
--                        groups, 4 registers with movements
--   STOCK_REGISTER_DATA  FromDate, ToDate, RegisterName, BranchId, PartyCode, Purity ->
--                        0 the opening (one row), 1 the documents of the period
--   LIVE_STOCK_SUMMARY   FinYear, BranchId, ToDate -> 0 stock by register / category / metal /
--                        purity, 1 loose stones, 2 alloys
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_register(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_reg VARCHAR(100) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.RegisterName'), '')));
    DECLARE v_branch INT DEFAULT IFNULL(JSON_VALUE(p_data, '$.BranchId'), 0);

    IF v_op = 'GET_CATEGORY_FLAGS' THEN
        SELECT IFNULL(MAX(c.IsDiamond), 0) AS IsDiamond, IFNULL(MAX(c.AllowAddWeight), 0) AS AllowAddWeight
        FROM tbl_Categories c
        WHERE COALESCE(NULLIF(TRIM(c.RegisterName), ''), CONCAT(c.CategoryName, ' REGISTER')) = v_reg;

    ELSEIF v_op = 'GET_FILTERS' THEN
        SELECT DISTINCT rm.RegisterName
        FROM tbl_Stock_Opening o
        JOIN tbl_Register_Master rm ON rm.RegisterID = o.RegisterID
        ORDER BY rm.RegisterName;

        SELECT DISTINCT m.PartyCode AS AcCode, m.PartyName AS AcName
        FROM tbl_Stock_Movements m
        WHERE m.PartyCode <> ''
        ORDER BY m.PartyName;

        SELECT DISTINCT m.Purity AS PurityName
        FROM tbl_Stock_Movements m
        WHERE m.Purity <> ''
        ORDER BY m.Purity DESC;

        SELECT GroupName, MIN(SortOrder) AS SortOrder
        FROM tbl_Register_Master
        GROUP BY GroupName
        ORDER BY MIN(SortOrder), GroupName;

        SELECT DISTINCT m.RegisterName
        FROM tbl_Stock_Movements m
        WHERE m.RegisterName <> ''
        ORDER BY m.RegisterName;

    ELSEIF v_op = 'STOCK_REGISTER_DATA' THEN
        BEGIN
            DECLARE v_from DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.FromDate'), ''), CURDATE()), 10));
            DECLARE v_to DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.ToDate'), ''), CURDATE()), 10));
            DECLARE v_party VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.PartyCode'), ''));
            DECLARE v_pur VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Purity'), '')));
            DECLARE v_regid INT DEFAULT (SELECT RegisterID FROM tbl_Register_Master WHERE RegisterName = v_reg);
            DECLARE v_fy INT;
            DECLARE v_oby INT DEFAULT NULL;
            DECLARE v_start DATE DEFAULT '1000-01-01';

            IF v_pur LIKE '--%' THEN
                SET v_pur = '';
            END IF;
            SET v_fy = YEAR(v_from) - IF(MONTH(v_from) < 4, 1, 0);
            IF v_branch <= 0 AND v_party = '' AND v_pur = '' AND v_regid IS NOT NULL THEN
                SELECT MAX(FinYear) INTO v_oby FROM tbl_Stock_Opening WHERE RegisterID = v_regid AND FinYear <= v_fy;
                IF v_oby IS NOT NULL THEN
                    SET v_start = MAKEDATE(v_oby, 1) + INTERVAL 3 MONTH;
                END IF;
            END IF;

            -- 0: the opening, as totals in and out (and, for a refining register, as receipts,
            -- issues and losses).
            SELECT v_reg AS RegisterName,
                   IFNULL(o.Grwt, 0) + IFNULL(m.InGrwt, 0) AS TotalInGross,
                   IFNULL(o.Stwt, 0) + IFNULL(m.InStwt, 0) AS TotalInStwt,
                   IFNULL(o.Dwt, 0) + IFNULL(m.InDct, 0) AS TotalInDct,
                   IFNULL(o.Adwt, 0) + IFNULL(m.InAdwt, 0) AS TotalInAddWt,
                   IFNULL(o.Ntwt24 + o.Ntwt22 + o.Ntwt18, 0) + IFNULL(m.InNtwt, 0) AS TotalInNet,
                   IFNULL(m.OutGrwt, 0) AS TotalOutGross, IFNULL(m.OutStwt, 0) AS TotalOutStwt,
                   IFNULL(m.OutDct, 0) AS TotalOutDct, IFNULL(m.OutAdwt, 0) AS TotalOutAddWt,
                   IFNULL(m.OutNtwt, 0) AS TotalOutNet,
                   IFNULL(o.Grwt, 0) + IFNULL(m.InGrwt, 0) AS TotalReceipt, IFNULL(m.OutGrwt, 0) AS TotalIssue,
                   IFNULL(m.LossWt, 0) AS TotalLoss, IFNULL(m.DiffWt, 0) AS TotalDiff
            FROM (SELECT 1 AS one) x
            LEFT JOIN tbl_Stock_Opening o ON o.RegisterID = v_regid AND o.FinYear = v_oby
            LEFT JOIN (SELECT SUM(InGrwt) AS InGrwt, SUM(InStwt) AS InStwt, SUM(InDct) AS InDct, SUM(InAdwt) AS InAdwt,
                              SUM(InNtwt) AS InNtwt, SUM(OutGrwt) AS OutGrwt, SUM(OutStwt) AS OutStwt,
                              SUM(OutDct) AS OutDct, SUM(OutAdwt) AS OutAdwt, SUM(OutNtwt) AS OutNtwt,
                              SUM(LossWt) AS LossWt, SUM(DiffWt) AS DiffWt
                       FROM tbl_Stock_Movements
                       WHERE RegisterName = v_reg AND TrDate >= v_start AND TrDate < v_from
                         AND (v_branch <= 0 OR BranchId = v_branch)
                         AND (v_party = '' OR PartyCode = v_party)
                         AND (v_pur = '' OR Purity = v_pur OR CONCAT(Purity, ' KARAT') = v_pur)) m ON 1 = 1;

            -- 1: one row per document of the period.
            SELECT m.TrDate AS ProcessDate, m.DocType, m.DocNo AS RefNo,
                   CASE WHEN m.DocType = 'REFINING' THEN m.RefNo
                        WHEN SUM(m.InGrwt) > 0 OR SUM(m.InNtwt) > 0 THEN m.DocNo END AS Purbillno,
                   CASE WHEN m.DocType = 'REFINING' THEN NULLIF(m.DocNo, '')
                        WHEN SUM(m.OutGrwt) > 0 OR SUM(m.OutNtwt) > 0 THEN m.DocNo END AS IssueVoucherNo,
                   m.PartyCode, m.PartyName AS SupplierName, m.PartyName AS CustomerName,
                   SUM(m.InGrwt) AS ReceiptGross, SUM(m.InStwt) AS ReceiptStwt, SUM(m.InDct) AS ReceiptDct,
                   SUM(m.InAdwt) AS ReceiptAddWt, SUM(m.InNtwt) AS ReceiptNet,
                   SUM(m.OutGrwt) AS IssueGross, SUM(m.OutStwt) AS IssueStwt, SUM(m.OutDct) AS IssueDct,
                   SUM(m.OutAdwt) AS IssueAddWt, SUM(m.OutNtwt) AS IssueNet,
                   SUM(m.LossWt) AS LossOnPurification, SUM(m.DiffWt) AS DiffWt
            FROM tbl_Stock_Movements m
            WHERE m.RegisterName = v_reg AND m.TrDate BETWEEN v_from AND v_to
              AND (v_branch <= 0 OR m.BranchId = v_branch)
              AND (v_party = '' OR m.PartyCode = v_party)
              AND (v_pur = '' OR m.Purity = v_pur OR CONCAT(m.Purity, ' KARAT') = v_pur)
            GROUP BY m.TrDate, m.DocType, m.DocId, m.DocNo, m.RefNo, m.PartyCode, m.PartyName
            ORDER BY m.TrDate, MIN(m.MovementId);
        END;

    ELSEIF v_op = 'LIVE_STOCK_SUMMARY' THEN
        BEGIN
            DECLARE v_to DATE DEFAULT DATE(LEFT(IFNULL(NULLIF(JSON_VALUE(p_data, '$.ToDate'), ''), CURDATE()), 10));
            DECLARE v_fy INT DEFAULT IFNULL(NULLIF(JSON_VALUE(p_data, '$.FinYear'), '0'), 0);
            DECLARE v_fystart DATE;

            IF v_fy <= 0 THEN
                SET v_fy = YEAR(v_to) - IF(MONTH(v_to) < 4, 1, 0);
            END IF;
            SET v_fystart = MAKEDATE(v_fy, 1) + INTERVAL 3 MONTH;

            -- 0: metal stock. Opening is the stock at the year's start (a register's opening
            -- balance, on its own row, plus the movements since that balance's year), inward and
            -- outward the movements from then to ToDate.
            SELECT x.CategoryName, x.RegisterName, x.MetalName, x.Purity, x.TouchPct,
                   x.OpGrwt AS OpeningGrwt, x.OpNtwt AS OpeningNtwt,
                   x.InPcs AS InwardPcs, x.InGrwt AS InwardGrwt, x.InStwt AS InwardStwt, x.InDct AS InwardDiaCts,
                   x.InNtwt AS InwardNtwt,
                   x.OutPcs AS OutwardPcs, x.OutGrwt AS OutwardGrwt, x.OutStwt AS OutwardStwt, x.OutDct AS OutwardDiaCts,
                   x.OutNtwt AS OutwardNtwt,
                   x.OpPcs + x.InPcs - x.OutPcs AS ClosingPcs,
                   x.OpGrwt + x.InGrwt - x.OutGrwt AS ClosingGrwt,
                   x.OpStwt + x.InStwt - x.OutStwt AS ClosingStwt,
                   x.OpDct + x.InDct - x.OutDct AS ClosingDiaCts,
                   x.OpNtwt + x.InNtwt - x.OutNtwt AS ClosingNtwt,
                   ROUND(IF(x.IsOpening = 1, x.OpPure,
                            (x.OpNtwt + x.InNtwt - x.OutNtwt) * x.TouchPct / 100), 3) AS Pure24KWt
            FROM (
                SELECT s.*,
                       CASE WHEN s.PurityVal <= 0 THEN 0
                            ELSE COALESCE(f.Fineness,
                                          IF(s.PurityVal <= 24, ROUND(s.PurityVal * 100 / 24, 3), s.PurityVal)) END AS TouchPct
                FROM (
                    SELECT 0 AS IsOpening, m.RegisterName, m.Category AS CategoryName, m.Metal AS MetalName, m.Purity,
                           CAST(IFNULL(NULLIF(m.Purity, ''), '0') AS DECIMAL(10,3)) AS PurityVal,
                           SUM(IF(m.TrDate < v_fystart, m.InPcs - m.OutPcs, 0)) AS OpPcs,
                           SUM(IF(m.TrDate < v_fystart, m.InGrwt - m.OutGrwt, 0)) AS OpGrwt,
                           SUM(IF(m.TrDate < v_fystart, m.InStwt - m.OutStwt, 0)) AS OpStwt,
                           SUM(IF(m.TrDate < v_fystart, m.InDct - m.OutDct, 0)) AS OpDct,
                           SUM(IF(m.TrDate < v_fystart, m.InNtwt - m.OutNtwt, 0)) AS OpNtwt,
                           0 AS OpPure,
                           SUM(IF(m.TrDate >= v_fystart, m.InPcs, 0)) AS InPcs,
                           SUM(IF(m.TrDate >= v_fystart, m.InGrwt, 0)) AS InGrwt,
                           SUM(IF(m.TrDate >= v_fystart, m.InStwt, 0)) AS InStwt,
                           SUM(IF(m.TrDate >= v_fystart, m.InDct, 0)) AS InDct,
                           SUM(IF(m.TrDate >= v_fystart, m.InNtwt, 0)) AS InNtwt,
                           SUM(IF(m.TrDate >= v_fystart, m.OutPcs, 0)) AS OutPcs,
                           SUM(IF(m.TrDate >= v_fystart, m.OutGrwt, 0)) AS OutGrwt,
                           SUM(IF(m.TrDate >= v_fystart, m.OutStwt, 0)) AS OutStwt,
                           SUM(IF(m.TrDate >= v_fystart, m.OutDct, 0)) AS OutDct,
                           SUM(IF(m.TrDate >= v_fystart, m.OutNtwt, 0)) AS OutNtwt
                    FROM tbl_Stock_Movements m
                    LEFT JOIN (SELECT RegisterID, MAX(FinYear) AS oby FROM tbl_Stock_Opening
                               WHERE FinYear <= v_fy GROUP BY RegisterID) ob
                           ON v_branch <= 0 AND ob.RegisterID = m.RegisterId
                    WHERE m.TrDate <= v_to
                      AND (v_branch <= 0 OR m.BranchId = v_branch)
                      AND (ob.oby IS NULL OR m.TrDate >= MAKEDATE(ob.oby, 1) + INTERVAL 3 MONTH)
                    GROUP BY m.RegisterName, m.Category, m.Metal, m.Purity

                    UNION ALL

                    SELECT 1, rm.RegisterName,
                           IFNULL((SELECT MIN(c.CategoryName) FROM tbl_Categories c
                                   WHERE COALESCE(NULLIF(TRIM(c.RegisterName), ''), CONCAT(c.CategoryName, ' REGISTER')) = rm.RegisterName),
                                  rm.RegisterName),
                           rm.Category, '', 0,
                           0, o.Grwt, o.Stwt, o.Dwt, o.Ntwt24 + o.Ntwt22 + o.Ntwt18,
                           o.Ntwt24 * 0.999 + o.Ntwt22 * 0.916 + o.Ntwt18 * 0.75,
                           0, 0, 0, 0, 0, 0, 0, 0, 0, 0
                    FROM (SELECT RegisterID, MAX(FinYear) AS oby FROM tbl_Stock_Opening
                          WHERE FinYear <= v_fy GROUP BY RegisterID) ob
                    JOIN tbl_Stock_Opening o ON o.RegisterID = ob.RegisterID AND o.FinYear = ob.oby
                    JOIN tbl_Register_Master rm ON rm.RegisterID = o.RegisterID
                    WHERE v_branch <= 0
                ) s
                -- A join, not a subquery on s's columns: the server may merge s away and then not
                -- find them ("Unknown column 's.MetalName'").
                LEFT JOIN (SELECT mt.MetalName, p.Karat, MAX(p.Fineness) AS Fineness
                           FROM tbl_Purities p JOIN tbl_Metals mt ON mt.MetalId = p.MetalId
                           WHERE p.Fineness > 0
                           GROUP BY mt.MetalName, p.Karat) f
                       ON f.MetalName = s.MetalName AND f.Karat = s.PurityVal
            ) x
            ORDER BY x.RegisterName, x.CategoryName, x.MetalName, x.PurityVal DESC;

            -- 1: loose stones and 2: alloys have no movements in this ledger yet; the report
            -- gets the tables it reads, empty.
            SELECT '' AS StoneCategory, '' AS StoneName, '' AS StoneShape, '' AS RegisterName,
                   0 AS OpeningPcs, 0.000 AS OpeningCts, 0.000 AS OpeningGrams, 0 AS InwardPcs, 0.000 AS InwardCts,
                   0.000 AS InwardGrams, 0 AS OutwardPcs, 0.000 AS OutwardCts, 0.000 AS OutwardGrams,
                   0 AS BalancePcs, 0.000 AS BalanceCts, 0.000 AS BalanceGrams
            FROM DUAL WHERE 1 = 0;

            SELECT '' AS AlloyCategory, '' AS AlloyName, '' AS RegisterName, '' AS TargetColours,
                   0.000 AS AvgRatioPct, 0.000 AS OpeningWt, 0.000 AS InwardWt, 0.000 AS OutwardWt, 0.000 AS ClosingWt
            FROM DUAL WHERE 1 = 0;
        END;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_register: unknown OpMode';
    END IF;
END$$
DELIMITER ;

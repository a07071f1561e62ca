-- sp_GetStockRegisterSummary (company database, named parameter p_FinYear, the starting year of
-- a financial year): one row per active register with its opening balance for that year, for
-- the Register Opening Balances window. A register without a saved balance for the year shows
-- its stock carried forward to 1 April (its latest earlier balance plus the movements since,
-- or all earlier movements), net weight split into 24 / 22 / 18 karat by the movements' purity.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_GetStockRegisterSummary(IN p_FinYear INT)
BEGIN
    DECLARE v_fystart DATE DEFAULT MAKEDATE(p_FinYear, 1) + INTERVAL 3 MONTH;

    SELECT r.RegisterID, r.RegisterCode AS Reg, r.RegisterName AS RegName, r.Category, r.Dmode,
           IF(o.RegisterID IS NOT NULL, o.Grwt, IFNULL(p.Grwt, 0) + IFNULL(m.Grwt, 0)) AS OpGrwt,
           IF(o.RegisterID IS NOT NULL, o.Stwt, IFNULL(p.Stwt, 0) + IFNULL(m.Stwt, 0)) AS OpStwt,
           IF(o.RegisterID IS NOT NULL, o.Dwt, IFNULL(p.Dwt, 0) + IFNULL(m.Dct, 0)) AS OpDwt,
           IF(o.RegisterID IS NOT NULL, o.Adwt, IFNULL(p.Adwt, 0) + IFNULL(m.Adwt, 0)) AS OpAdwt,
           IF(o.RegisterID IS NOT NULL, o.Ntwt24, IFNULL(p.Ntwt24, 0) + IFNULL(m.Ntwt24, 0)) AS OpNtwt24,
           IF(o.RegisterID IS NOT NULL, o.Ntwt22, IFNULL(p.Ntwt22, 0) + IFNULL(m.Ntwt22, 0)) AS OpNtwt22,
           IF(o.RegisterID IS NOT NULL, o.Ntwt18, IFNULL(p.Ntwt18, 0) + IFNULL(m.Ntwt18, 0)) AS OpNtwt18,
           IF(o.RegisterID IS NOT NULL, o.Amt, IFNULL(p.Amt, 0)) AS OpAmt
    FROM tbl_Register_Master r
    LEFT JOIN tbl_Stock_Opening o ON o.RegisterID = r.RegisterID AND o.FinYear = p_FinYear
    LEFT JOIN (SELECT RegisterID, MAX(FinYear) AS oby FROM tbl_Stock_Opening
               WHERE FinYear < p_FinYear GROUP BY RegisterID) pb ON pb.RegisterID = r.RegisterID
    LEFT JOIN tbl_Stock_Opening p ON p.RegisterID = pb.RegisterID AND p.FinYear = pb.oby
    LEFT JOIN (SELECT mv.RegisterName, pr.oby,
                      SUM(mv.InGrwt - mv.OutGrwt) AS Grwt, SUM(mv.InStwt - mv.OutStwt) AS Stwt,
                      SUM(mv.InDct - mv.OutDct) AS Dct, SUM(mv.InAdwt - mv.OutAdwt) AS Adwt,
                      SUM(IF(mv.PurityVal = 24 OR mv.PurityVal >= 99, mv.InNtwt - mv.OutNtwt, 0)) AS Ntwt24,
                      SUM(IF(mv.PurityVal = 22 OR mv.PurityVal BETWEEN 91 AND 92, mv.InNtwt - mv.OutNtwt, 0)) AS Ntwt22,
                      SUM(IF(mv.PurityVal IN (18, 75), mv.InNtwt - mv.OutNtwt, 0)) AS Ntwt18
               FROM (SELECT m.*, CAST(IFNULL(NULLIF(m.Purity, ''), '0') AS DECIMAL(10,3)) AS PurityVal
                     FROM tbl_Stock_Movements m WHERE m.TrDate < v_fystart) mv
               JOIN tbl_Register_Master rr ON rr.RegisterName = mv.RegisterName
               LEFT JOIN (SELECT RegisterID, MAX(FinYear) AS oby FROM tbl_Stock_Opening
                          WHERE FinYear < p_FinYear GROUP BY RegisterID) pr ON pr.RegisterID = rr.RegisterID
               WHERE pr.oby IS NULL OR mv.TrDate >= MAKEDATE(pr.oby, 1) + INTERVAL 3 MONTH
               GROUP BY mv.RegisterName, pr.oby) m ON m.RegisterName = r.RegisterName
    WHERE r.IsActive = 1
    ORDER BY r.SortOrder, r.RegisterName;
END$$
DELIMITER ;

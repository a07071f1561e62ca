-- sp_Sales_LookupBarcode (company database), called with the named parameter p_Barcode by the
-- retail sales and sales-return rows: the tag in the barcode stock (tbl_Barcode_Stock), whatever
-- its status, since a sales return scans a sold tag; selling a tag that is no longer in stock is
-- refused when the trial is confirmed (sp_Retail CONFIRM_TRIAL). No row: the barcode is unknown.
-- HasStones is the tag's stone count; CalcSchg / CalcDchg the sale value of its stones and of its
-- diamonds (stone type D). ExistingTid is an open trial whose sales lines hold the tag (NULL: none).
-- Purity is given as text without trailing zeros ("22", "91.6").
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Sales_LookupBarcode(IN p_Barcode VARCHAR(50))
BEGIN
    DECLARE v_barcode VARCHAR(50) DEFAULT TRIM(IFNULL(p_Barcode, ''));

    SELECT b.Barcode, b.Metal, b.Item, b.Make, b.Grwt, b.Stwt, b.Dwt, b.Adwt, b.Ntwt, b.Tagwt, b.Dno, b.Huid,
           CAST(NULLIF(b.DesignId, '') AS SIGNED) AS DesignId,
           IF(LOCATE('.', b.Purity) > 0, TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM b.Purity)), b.Purity) AS Purity,
           b.Supplier, b.McPer, b.LessPer, b.UnitPrice, b.GramRs, b.S_Schg, b.S_Dchg, b.S_Mchg,
           b.P_Rate, b.P_Schg, b.P_Dchg, b.P_Mchg,
           IFNULL(st.StoneCount, 0) AS HasStones, IFNULL(st.CalcSchg, 0) AS CalcSchg,
           IFNULL(st.CalcDchg, 0) AS CalcDchg,
           (SELECT MIN(t.Tid) FROM TempTran t JOIN tbl_Trial_Master m ON m.Tid = t.Tid AND m.IsConfirmed = 0
            WHERE t.Barcode = b.Barcode) AS ExistingTid
    FROM tbl_Barcode_Stock b
    LEFT JOIN (
        SELECT s.Barcode, COUNT(*) AS StoneCount,
               SUM(IF(s.StoneType = 'D', 0, s.SChg)) AS CalcSchg,
               SUM(IF(s.StoneType = 'D', s.SChg, 0)) AS CalcDchg
        FROM (SELECT bs.Barcode, bs.SChg,
                     UPPER(COALESCE(NULLIF(TRIM(bs.StoneType), ''),
                                    (SELECT sm.StoneType FROM tbl_Stones sm WHERE sm.StoneName = bs.StoneName
                                     ORDER BY sm.StoneCode LIMIT 1),
                                    (SELECT sn.StoneTypeCode FROM tbl_Stone_Names sn WHERE sn.StoneName = bs.StoneName),
                                    'S')) AS StoneType
              FROM tbl_Barcode_Stock_Stones bs WHERE bs.Barcode = v_barcode) s
        GROUP BY s.Barcode
    ) st ON st.Barcode = b.Barcode
    WHERE b.Barcode = v_barcode;
END$$
DELIMITER ;

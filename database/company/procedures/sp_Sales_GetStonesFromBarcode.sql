-- sp_Sales_GetStonesFromBarcode (company database), called with the named parameter p_Barcode by
-- the retail sales rows: the stones of the tag (tbl_Barcode_Stock_Stones), one row each, with their
-- sale value (SChg) and stone type (D for a diamond): the type stored with the stone, else the
-- stone masters', else S.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Sales_GetStonesFromBarcode(IN p_Barcode VARCHAR(50))
BEGIN
    SELECT bs.Barcode, bs.SlNo, bs.StoneName, bs.Nos, bs.Cts, bs.PChg, bs.SChg,
           UPPER(COALESCE(NULLIF(TRIM(bs.StoneType), ''),
                          (SELECT sm.StoneType FROM tbl_Stones sm WHERE sm.StoneName = bs.StoneName
                           ORDER BY sm.StoneCode LIMIT 1),
                          (SELECT sn.StoneTypeCode FROM tbl_Stone_Names sn WHERE sn.StoneName = bs.StoneName),
                          'S')) AS StoneType
    FROM tbl_Barcode_Stock_Stones bs
    WHERE bs.Barcode = TRIM(IFNULL(p_Barcode, ''))
    ORDER BY bs.SlNo;
END$$
DELIMITER ;

-- fn_Sales_BarcodeInStock (company database): 1 when the tag is in stock, else 0. A tag is in stock
-- when barcoding has put it in tbl_Barcodes and it has not left: every wholesale sale line
-- (tbl_Sales_Items) and every confirmed retail trial's sales line (TempTran) holding it takes it
-- out, every confirmed retail trial's return line (tbl_Trial_Return) brings it back. Deleting a
-- sale therefore puts its tags back in stock.
DROP FUNCTION IF EXISTS fn_Sales_BarcodeInStock;
DELIMITER $$
CREATE FUNCTION fn_Sales_BarcodeInStock(p_Barcode VARCHAR(50)) RETURNS TINYINT
READS SQL DATA
BEGIN
    DECLARE v_out INT DEFAULT 0;
    DECLARE v_in INT DEFAULT 0;
    SET p_Barcode = TRIM(IFNULL(p_Barcode, ''));
    IF p_Barcode = '' OR NOT EXISTS (SELECT 1 FROM tbl_Barcodes WHERE Barcode = p_Barcode) THEN
        RETURN 0;
    END IF;
    SELECT (SELECT COUNT(*) FROM tbl_Sales_Items WHERE Barcode = p_Barcode)
         + (SELECT COUNT(*) FROM TempTran t JOIN tbl_Trial_Master m ON m.Tid = t.Tid
            WHERE t.Barcode = p_Barcode AND m.IsConfirmed = 1)
      INTO v_out;
    SELECT COUNT(*) INTO v_in
    FROM tbl_Trial_Return r JOIN tbl_Trial_Master m ON m.Tid = r.Tid
    WHERE r.Barcode = p_Barcode AND m.IsConfirmed = 1;
    RETURN IF(v_out <= v_in, 1, 0);
END$$
DELIMITER ;

-- fn_Sales_BarcodeInStock (company database): 1 when the tag is in the barcode stock and in stock
-- (tbl_Barcode_Stock.Status IN_STOCK: not sold, issued or otherwise moved out), else 0.
DELIMITER $$
CREATE OR REPLACE FUNCTION fn_Sales_BarcodeInStock(p_Barcode VARCHAR(50)) RETURNS TINYINT
READS SQL DATA
BEGIN
    RETURN EXISTS (SELECT 1 FROM tbl_Barcode_Stock
                   WHERE Barcode = TRIM(IFNULL(p_Barcode, '')) AND Status = 'IN_STOCK');
END$$
DELIMITER ;

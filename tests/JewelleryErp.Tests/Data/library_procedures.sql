-- Test data: small procedures that exercise GarsaVia's and BizObjs' calling conventions.
DROP TABLE IF EXISTS test_items;
CREATE TABLE test_items (Id INT AUTO_INCREMENT PRIMARY KEY, ItemName VARCHAR(50), Qty INT);
INSERT INTO test_items (ItemName, Qty) VALUES ('Ring', 2), ('Chain', 5);

DROP PROCEDURE IF EXISTS sp_test_items;
DELIMITER $$
CREATE PROCEDURE sp_test_items(IN p_MinQty INT)
BEGIN
  SELECT ItemName, Qty FROM test_items WHERE Qty >= p_MinQty ORDER BY Id;
END$$
DELIMITER ;

DROP PROCEDURE IF EXISTS sp_test_add_item;
DELIMITER $$
CREATE PROCEDURE sp_test_add_item(IN p_ItemName VARCHAR(50), IN p_Qty INT)
BEGIN
  INSERT INTO test_items (ItemName, Qty) VALUES (p_ItemName, p_Qty);
END$$
DELIMITER ;

-- JSON p_data form: several result sets, the middle one carrying SalesId when OpMode is SALE.
DROP PROCEDURE IF EXISTS sp_test_sets;
DELIMITER $$
CREATE PROCEDURE sp_test_sets(IN p_data LONGTEXT)
BEGIN
  DECLARE v_op VARCHAR(30) DEFAULT JSON_VALUE(p_data, '$.OpMode');
  IF v_op = 'FAIL' THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Bill number already used';
  END IF;
  SELECT 'first' AS Label;
  IF v_op = 'SALE' THEN
    SELECT 42 AS SalesId, JSON_VALUE(p_data, '$.Customer') AS Customer,
           JSON_LENGTH(p_data, '$.Details') AS DetailCount,
           JSON_VALUE(p_data, '$.Details[1].Weight') AS SecondWeight;
  END IF;
  SELECT 'last' AS Label;
END$$
DELIMITER ;

-- sp_AI_LogImportMetrics (company database; called with named parameters by the invoice import):
-- logs one imported file in ai_import_log (timings of OCR, AI and validation, outcome) and gives back
-- the new LogId, to which the extracted fields are then attached.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_AI_LogImportMetrics(
    IN p_FileName VARCHAR(260),
    IN p_SupplierName VARCHAR(200),
    IN p_InvoiceNo VARCHAR(100),
    IN p_ImportStatus VARCHAR(20),
    IN p_OcrMs INT,
    IN p_AiMs INT,
    IN p_ValMs INT,
    IN p_TotalMs INT,
    IN p_ErrorMsg TEXT,
    OUT p_LogId BIGINT)
BEGIN
    INSERT INTO ai_import_log (FileName, SupplierName, InvoiceNo, ImportStatus, OcrMs, AiMs, ValMs, TotalMs, ErrorMsg)
    VALUES (IFNULL(p_FileName, ''), IFNULL(p_SupplierName, ''), IFNULL(p_InvoiceNo, ''), IFNULL(p_ImportStatus, ''),
            IFNULL(p_OcrMs, 0), IFNULL(p_AiMs, 0), IFNULL(p_ValMs, 0),
            IFNULL(p_TotalMs, IFNULL(p_OcrMs, 0) + IFNULL(p_AiMs, 0) + IFNULL(p_ValMs, 0)), p_ErrorMsg);
    SET p_LogId = LAST_INSERT_ID();
END$$
DELIMITER ;

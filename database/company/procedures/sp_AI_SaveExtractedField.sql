-- sp_AI_SaveExtractedField (company database; called with named parameters by the invoice import):
-- keeps one field read from an imported invoice (what was extracted, what the user corrected it to,
-- the confidence, where it was read) under the file's log row. Saving the same field of the same log
-- again replaces it.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_AI_SaveExtractedField(
    IN p_LogId BIGINT,
    IN p_FieldName VARCHAR(100),
    IN p_ExtractedValue TEXT,
    IN p_CorrectedValue TEXT,
    IN p_Confidence DOUBLE,
    IN p_SourceText TEXT,
    IN p_PageNumber INT,
    IN p_WarningMessage TEXT)
BEGIN
    INSERT INTO wb_ai_extracted_fields
        (LogId, FieldName, ExtractedValue, CorrectedValue, Confidence, SourceText, PageNumber, WarningMessage)
    VALUES (p_LogId, p_FieldName, p_ExtractedValue, p_CorrectedValue, IFNULL(p_Confidence, 0), p_SourceText,
            IFNULL(p_PageNumber, 1), p_WarningMessage)
    ON DUPLICATE KEY UPDATE
        ExtractedValue = VALUES(ExtractedValue), CorrectedValue = VALUES(CorrectedValue),
        Confidence = VALUES(Confidence), SourceText = VALUES(SourceText), PageNumber = VALUES(PageNumber),
        WarningMessage = VALUES(WarningMessage), UpdatedAt = NOW();
END$$
DELIMITER ;

-- Print template chosen per company and document type (Print Template Settings,
-- TemplateResolver). Named parameters p_OpMode, p_CompanyId, p_CompanyCode, p_DocumentType,
-- p_TemplateCode, p_data (sent empty, unused). OpMode:
--   RESOLVE_STYLE  -> TemplateCode for the company and document type; no row when none is
--                     mapped. The company is the registry's one with code p_CompanyCode, else
--                     p_CompanyId: at print time TemplateResolver sends the document's branch id
--                     as p_CompanyId, with the open company's code.
--   SAVE_MAPPING   upserts the company's template for the document type.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_PdfMapping(
    IN p_OpMode       VARCHAR(50),
    IN p_CompanyId    INT,
    IN p_CompanyCode  VARCHAR(50),
    IN p_DocumentType VARCHAR(100),
    IN p_TemplateCode VARCHAR(100),
    IN p_data         LONGTEXT)
BEGIN
    IF p_OpMode = 'RESOLVE_STYLE' THEN
        SELECT TemplateCode FROM pdf_mapping
         WHERE DocumentType = p_DocumentType
           AND CompanyId = COALESCE((SELECT CompanyId FROM companies WHERE CompanyCode = p_CompanyCode LIMIT 1),
                                    p_CompanyId)
         LIMIT 1;

    ELSEIF p_OpMode = 'SAVE_MAPPING' THEN
        IF COALESCE(p_CompanyId, 0) <= 0 OR COALESCE(p_DocumentType, '') = '' THEN
            SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Company and document type are required.';
        END IF;
        INSERT INTO pdf_mapping (CompanyId, DocumentType, CompanyCode, TemplateCode)
        VALUES (p_CompanyId, p_DocumentType, COALESCE(p_CompanyCode, ''), COALESCE(p_TemplateCode, ''))
        ON DUPLICATE KEY UPDATE CompanyCode = VALUES(CompanyCode), TemplateCode = VALUES(TemplateCode);

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_PdfMapping: unknown OpMode.';
    END IF;
END$$
DELIMITER ;

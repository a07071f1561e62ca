-- sp_Doc_Save (company database): the documents (scanned bills, photos, PDFs) attached to a purchase.
-- The screen sends snake_case keys and op_mode beside OpMode.
--   GET_DOCS    doc_type and purchase_id (or, without an id, bill_invoice_no): the documents, oldest
--               first, with their content (FileBase64) and dates formatted dd-MM-yyyy
--   SAVE_DOC    stores a document (purchase_id, bill_invoice_no, bill_date, trdate, doc_name,
--               mime_type, file_base64, file_size, remarks, created_by); with doc_id it replaces that
--               document's content (a cropped image). A document without content is refused.
--   DELETE_DOC  removes document doc_id
-- Each answers Status (SUCCESS / FAILED) and Message; SAVE_DOC also DocId.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Doc_Save(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(IFNULL(JSON_VALUE(p_data, '$.OpMode'), JSON_VALUE(p_data, '$.op_mode')), '')));
    DECLARE v_type VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(NULLIF(JSON_VALUE(p_data, '$.doc_type'), ''), 'PURCHASE')));
    DECLARE v_docid BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.doc_id'), 0);
    DECLARE v_pid BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.purchase_id'), 0);
    DECLARE v_bill VARCHAR(60) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.bill_invoice_no'), '')));
    DECLARE v_file LONGTEXT DEFAULT JSON_VALUE(p_data, '$.file_base64');

    IF v_op = 'GET_DOCS' THEN
        SELECT DocId, DocType, PurchaseId, BillInvoiceNo, DATE_FORMAT(BillDate, '%d-%m-%Y') AS BillDateFormatted,
               DATE_FORMAT(TrDate, '%d-%m-%Y') AS TrDateFormatted, DocName, MimeType, FileSize, Remarks, CreatedBy,
               DATE_FORMAT(CreatedAt, '%d-%m-%Y %H:%i') AS CreatedAtFormatted, FileBase64
        FROM tbl_Purchase_Documents
        WHERE DocType = v_type
          AND ((v_pid > 0 AND PurchaseId = v_pid) OR (v_pid <= 0 AND v_bill <> '' AND BillInvoiceNo = v_bill))
        ORDER BY DocId;

    ELSEIF v_op = 'SAVE_DOC' THEN
        IF IFNULL(v_file, '') = '' THEN
            SELECT 'FAILED' AS Status, 'The document has no content.' AS Message, v_docid AS DocId;
        ELSEIF v_docid > 0 THEN
            UPDATE tbl_Purchase_Documents
            SET FileBase64 = v_file,
                FileSize = IFNULL(JSON_VALUE(p_data, '$.file_size'), CHAR_LENGTH(v_file)),
                MimeType = LEFT(TRIM(IFNULL(NULLIF(JSON_VALUE(p_data, '$.mime_type'), ''), MimeType)), 100),
                DocName = LEFT(TRIM(IFNULL(NULLIF(JSON_VALUE(p_data, '$.doc_name'), ''), DocName)), 260),
                Remarks = LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.remarks'), Remarks)), 500)
            WHERE DocId = v_docid;
            IF ROW_COUNT() > 0 OR EXISTS (SELECT 1 FROM tbl_Purchase_Documents WHERE DocId = v_docid) THEN
                SELECT 'SUCCESS' AS Status, 'Document saved.' AS Message, v_docid AS DocId;
            ELSE
                SELECT 'FAILED' AS Status, 'The document no longer exists.' AS Message, v_docid AS DocId;
            END IF;
        ELSE
            INSERT INTO tbl_Purchase_Documents
                (DocType, PurchaseId, BillInvoiceNo, BillDate, TrDate, DocName, MimeType, FileBase64, FileSize, Remarks, CreatedBy)
            VALUES
                (v_type, v_pid, v_bill,
                 DATE(LEFT(JSON_VALUE(p_data, '$.bill_date'), 10)),
                 IFNULL(DATE(LEFT(JSON_VALUE(p_data, '$.trdate'), 10)), CURDATE()),
                 LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.doc_name'), '')), 260),
                 LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.mime_type'), '')), 100),
                 v_file,
                 IFNULL(JSON_VALUE(p_data, '$.file_size'), CHAR_LENGTH(v_file)),
                 LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.remarks'), '')), 500),
                 LEFT(TRIM(IFNULL(JSON_VALUE(p_data, '$.created_by'), '')), 100));
            SELECT 'SUCCESS' AS Status, 'Document saved.' AS Message, LAST_INSERT_ID() AS DocId;
        END IF;

    ELSEIF v_op = 'DELETE_DOC' THEN
        DELETE FROM tbl_Purchase_Documents WHERE DocId = v_docid;
        IF ROW_COUNT() > 0 THEN
            SELECT 'SUCCESS' AS Status, 'Document deleted.' AS Message;
        ELSE
            SELECT 'FAILED' AS Status, 'The document does not exist.' AS Message;
        END IF;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Doc_Save: unknown OpMode';
    END IF;
END$$
DELIMITER ;

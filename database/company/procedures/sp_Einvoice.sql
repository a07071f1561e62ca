-- sp_Einvoice (company database): the auto and manual e-invoice / e-way bill screens and the GST API
-- account (MastersIndiaApiService).
-- E-invoices are the sales bills of sales.sql's tbl_Sales whose buyer has a GSTIN (B2B: the bill's
-- BillingGSTIN, else the customer ledger's: the sales of the Sales and of the Issue screen); e-way
-- bills are the vouchers of issue.sql's tbl_Issue_Header (the delivery challans of both screens; a
-- CREATE BUNDLE voucher moves no goods and is left out). Each row keeps its own state: EDocStatus (PENDING,
-- GENERATED, FAILED, CANCELLED), Irn, AckNo, AckDate, EwayBillNo, EwayBillDate, QrCode.
-- A bill is pending while its status is not GENERATED / CANCELLED and it has no IRN. Bills are
-- e-invoiced in order: bill date, then the number at the end of the bill number, then SalesId (as
-- the screens sort them).
--   LOAD_DATA                the sales bills (SalesId ...), then the issue vouchers (IssueId ...)
--   CHECK_EINVOICE_SEQUENCE  SalesId -> Status ERROR with PendingBillNo and Message when an earlier
--                            bill is still pending, else Status OK
--   GET_SALES_FOR_EINVOICE   SalesId -> the bill's header (BillInvoiceNo ...) with the party's address
--   GET_ISSUE_FOR_EWAYBILL   IssueId -> the voucher's header (BillInvoiceNo ...) with the party's address
--   UPDATE_EINVOICE_STATUS   SalesId, Status, Irn, AckNo (AckDate, QrCode): a key left out keeps the
--                            stored value
--   UPDATE_EWAYBILL_STATUS   IssueId, Status, EwbNo (EwbDate): likewise
--   GET_SELLER_BRANCH        -> GSTIN of the GST API account's branch (the account's own Gstin when
--                            the branch has none)
--   GET_DOC_DETAILS          DocType E-INVOICE / E-WAYBILL, Id -> the document's item lines
--   SAVE_MANUAL_MODAL        DocType, Id, Irn, AckNo, AckDate, EwbNo, EwbDate, QrCode as typed ->
--                            Status / Message; an IRN is refused while an earlier bill is pending
--   UPDATE_SYNC_RECORD       DocNo, Irn, AckNo, AckDate, EwbNo, EwbDate, QrCode from the portal's
--                            response file -> AffectedRows (the bills and vouchers of that number);
--                            a blank value keeps what is stored
--   GET_GST_API_SETTINGS / SAVE_GST_API_SETTINGS  the one row of masters.sql's tbl_Gst_Api_Settings
--                            (the GSTIN settings page edits the same row through sp_settings_advanced)
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_Einvoice(IN p_data LONGTEXT)
BEGIN
    DECLARE v_op VARCHAR(50) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.OpMode'), '')));
    DECLARE v_doctype VARCHAR(20) DEFAULT UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.DocType'), '')));
    DECLARE v_salesId BIGINT DEFAULT 0;
    DECLARE v_billNo VARCHAR(60) DEFAULT NULL;
    DECLARE v_billDate DATE DEFAULT NULL;
    DECLARE v_billNum DECIMAL(65,0) DEFAULT 0;
    DECLARE v_pending VARCHAR(60) DEFAULT NULL;

    -- The earliest pending B2B bill before the bill being e-invoiced (CHECK_EINVOICE_SEQUENCE, and an
    -- IRN saved by hand).
    IF v_op = 'CHECK_EINVOICE_SEQUENCE' OR (v_op = 'SAVE_MANUAL_MODAL' AND v_doctype = 'E-INVOICE') THEN
        SET v_salesId = IFNULL(IF(v_op = 'CHECK_EINVOICE_SEQUENCE', JSON_VALUE(p_data, '$.SalesId'),
                                  JSON_VALUE(p_data, '$.Id')), 0);
        SELECT BillInvoiceNo, BillDate,
               CAST(IFNULL(NULLIF(REGEXP_SUBSTR(TRIM(BillInvoiceNo), '[0-9]+$'), ''), '0') AS DECIMAL(65,0))
          INTO v_billNo, v_billDate, v_billNum
        FROM tbl_Sales WHERE SalesId = v_salesId;

        IF v_billNo IS NOT NULL THEN
            SELECT x.BillInvoiceNo INTO v_pending
            FROM (
                SELECT s.SalesId, s.BillInvoiceNo, s.BillDate,
                       CAST(IFNULL(NULLIF(REGEXP_SUBSTR(TRIM(s.BillInvoiceNo), '[0-9]+$'), ''), '0') AS DECIMAL(65,0)) AS BillNum
                FROM tbl_Sales s
                LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = s.CustomerId
                WHERE s.SalesId <> v_salesId
                  AND s.EDocStatus NOT IN ('GENERATED', 'CANCELLED') AND s.Irn = ''
                  AND UPPER(COALESCE(NULLIF(TRIM(s.BillingGSTIN), ''), NULLIF(TRIM(l.GSTIN), ''), '')) NOT IN ('', 'URP')
                  AND s.BillDate <= v_billDate
            ) x
            WHERE x.BillDate < v_billDate
               OR IF(x.BillNum > 0 AND v_billNum > 0 AND x.BillNum <> v_billNum, x.BillNum < v_billNum, x.SalesId < v_salesId)
            ORDER BY x.BillDate, x.BillNum, x.SalesId
            LIMIT 1;
        END IF;
    END IF;

    IF v_op = 'LOAD_DATA' THEN
        SELECT s.SalesId, s.BillInvoiceNo, DATE_FORMAT(s.BillDate, '%Y-%m-%d') AS TrDate,
               IFNULL(NULLIF(l.AcName, ''), s.CustomerId) AS PartyName,
               UPPER(COALESCE(NULLIF(TRIM(s.BillingGSTIN), ''), NULLIF(TRIM(l.GSTIN), ''), '')) AS GstNo,
               s.TotalGrossWt AS Grwt, s.TotalNetWt AS Ntwt, s.TaxableValue AS Amount,
               s.CGSTAmount + s.SGSTAmount + s.IGSTAmount AS GstAmount, s.TotalValue,
               s.EDocStatus AS Status, s.Irn AS IrnOrEwbNo, s.Irn, s.AckNo, s.AckDate, s.EwayBillNo,
               s.EwayBillDate, IFNULL(s.QrCode, '') AS QrCode
        FROM tbl_Sales s
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = s.CustomerId
        WHERE UPPER(COALESCE(NULLIF(TRIM(s.BillingGSTIN), ''), NULLIF(TRIM(l.GSTIN), ''), '')) NOT IN ('', 'URP')
        ORDER BY s.BillDate, s.SalesId;

        SELECT h.IssueId, h.BillInvoiceNo, DATE_FORMAT(h.BillDate, '%Y-%m-%d') AS TrDate,
               IFNULL(NULLIF(l.AcName, ''), h.PartyId) AS PartyName,
               UPPER(COALESCE(NULLIF(TRIM(h.BillingGSTIN), ''), NULLIF(TRIM(l.GSTIN), ''), '')) AS GstNo,
               h.TotGrwt AS Grwt, h.TotNtwt AS Ntwt, h.TaxableValue AS Amount,
               h.TotCgst + h.TotSgst + h.TotIgst AS GstAmount, h.TotalValue,
               h.EDocStatus AS Status, h.EwayBillNo AS IrnOrEwbNo, h.Irn, h.AckNo, h.AckDate, h.EwayBillNo,
               h.EwayBillDate, IFNULL(h.QrCode, '') AS QrCode
        FROM tbl_Issue_Header h
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = h.PartyId
        WHERE h.Purpose <> 'CREATE BUNDLE'
        ORDER BY h.BillDate, h.IssueId;

    ELSEIF v_op = 'CHECK_EINVOICE_SEQUENCE' THEN
        IF v_pending IS NOT NULL THEN
            SELECT 'ERROR' AS Status, v_pending AS PendingBillNo,
                   CONCAT('E-Invoice must be done in sequential bill number order. Bill No ''', v_pending,
                          ''' has not been e-invoiced yet and must be processed before Bill No ''', v_billNo, '''.') AS Message;
        ELSE
            SELECT 'OK' AS Status, '' AS PendingBillNo, '' AS Message;
        END IF;

    ELSEIF v_op = 'GET_SALES_FOR_EINVOICE' THEN
        SELECT s.SalesId, s.BillInvoiceNo, DATE_FORMAT(s.BillDate, '%Y-%m-%d') AS TrDate, s.CustomerId,
               IFNULL(NULLIF(l.AcName, ''), s.CustomerId) AS PartyName,
               UPPER(COALESCE(NULLIF(TRIM(s.BillingGSTIN), ''), NULLIF(TRIM(l.GSTIN), ''), '')) AS GstNo,
               s.BillingAddress, IFNULL(l.Address1, '') AS PartyAddress1, IFNULL(NULLIF(l.Post, ''), IFNULL(l.District, '')) AS PartyPlace,
               IFNULL(l.Pin, '') AS PartyPin, IFNULL(NULLIF(l.StateCode, ''), LEFT(COALESCE(NULLIF(TRIM(s.BillingGSTIN), ''), l.GSTIN, ''), 2)) AS PartyStateCode,
               s.ShippingName, s.ShippingAddress, s.ShippingGSTIN, s.BranchId,
               s.TotalGrossWt AS Grwt, s.TotalNetWt AS Ntwt, s.TaxableValue, s.CGSTAmount, s.SGSTAmount,
               s.IGSTAmount, s.RoundOff, s.TotalValue, s.NetAmount, s.EDocStatus AS Status, s.Irn, s.AckNo
        FROM tbl_Sales s
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = s.CustomerId
        WHERE s.SalesId = IFNULL(JSON_VALUE(p_data, '$.SalesId'), 0);

    ELSEIF v_op = 'GET_ISSUE_FOR_EWAYBILL' THEN
        SELECT h.IssueId, h.TransType, h.BillInvoiceNo, DATE_FORMAT(h.BillDate, '%Y-%m-%d') AS TrDate, h.PartyId,
               IFNULL(NULLIF(l.AcName, ''), h.PartyId) AS PartyName,
               UPPER(COALESCE(NULLIF(TRIM(h.BillingGSTIN), ''), NULLIF(TRIM(l.GSTIN), ''), '')) AS GstNo,
               h.BillingAddress, IFNULL(l.Address1, '') AS PartyAddress1, IFNULL(NULLIF(l.Post, ''), IFNULL(l.District, '')) AS PartyPlace,
               IFNULL(l.Pin, '') AS PartyPin, IFNULL(NULLIF(l.StateCode, ''), LEFT(COALESCE(NULLIF(TRIM(h.BillingGSTIN), ''), l.GSTIN, ''), 2)) AS PartyStateCode,
               h.ShippingName, h.ShippingAddress, h.ShippingGSTIN, h.BranchId, h.Purpose,
               h.TransportMode, h.TransporterName, h.TransporterGSTIN, h.TransporterID, h.VehicleNumber,
               h.VehicleType, h.Distance, h.TotGrwt AS Grwt, h.TotNtwt AS Ntwt, h.TaxableValue, h.TotCgst,
               h.TotSgst, h.TotIgst, h.TotalValue, h.NetAmount, h.EDocStatus AS Status, h.EwayBillNo
        FROM tbl_Issue_Header h
        LEFT JOIN tbl_Acc_Ledgers l ON l.AcCode = h.PartyId
        WHERE h.IssueId = IFNULL(JSON_VALUE(p_data, '$.IssueId'), 0);

    ELSEIF v_op = 'UPDATE_EINVOICE_STATUS' THEN
        UPDATE tbl_Sales
        SET EDocStatus = IFNULL(NULLIF(UPPER(TRIM(JSON_VALUE(p_data, '$.Status'))), ''), EDocStatus),
            Irn = IFNULL(JSON_VALUE(p_data, '$.Irn'), Irn),
            AckNo = IFNULL(JSON_VALUE(p_data, '$.AckNo'), AckNo),
            AckDate = IFNULL(JSON_VALUE(p_data, '$.AckDate'), AckDate),
            QrCode = IFNULL(JSON_VALUE(p_data, '$.QrCode'), QrCode)
        WHERE SalesId = IFNULL(JSON_VALUE(p_data, '$.SalesId'), 0);
        SELECT 'SUCCESS' AS Status, 'E-invoice status saved.' AS Message;

    ELSEIF v_op = 'UPDATE_EWAYBILL_STATUS' THEN
        UPDATE tbl_Issue_Header
        SET EDocStatus = IFNULL(NULLIF(UPPER(TRIM(JSON_VALUE(p_data, '$.Status'))), ''), EDocStatus),
            EwayBillNo = IFNULL(JSON_VALUE(p_data, '$.EwbNo'), EwayBillNo),
            EwayBillDate = IFNULL(JSON_VALUE(p_data, '$.EwbDate'), EwayBillDate)
        WHERE IssueId = IFNULL(JSON_VALUE(p_data, '$.IssueId'), 0);
        SELECT 'SUCCESS' AS Status, 'E-way bill status saved.' AS Message;

    ELSEIF v_op = 'GET_SELLER_BRANCH' THEN
        SELECT b.BranchId, IFNULL(b.BranchName, '') AS BranchName,
               UPPER(COALESCE(NULLIF(TRIM(b.GSTIN), ''), NULLIF(TRIM(g.Gstin), ''), '')) AS GSTIN,
               IFNULL(b.Address1, '') AS Address1, IFNULL(b.District, '') AS District, IFNULL(b.StateCode, '') AS StateCode,
               IFNULL(b.Pin, '') AS Pin
        FROM (SELECT 1 AS one) x
        LEFT JOIN (SELECT BranchId, Gstin FROM tbl_Gst_Api_Settings ORDER BY SettingId LIMIT 1) g ON 1 = 1
        LEFT JOIN tbl_Branches b ON b.BranchId = (
            SELECT b2.BranchId FROM tbl_Branches b2
            ORDER BY b2.BranchId = IFNULL(g.BranchId, 0) DESC, b2.IsDefaultBranch DESC, b2.IsHeadOffice DESC, b2.BranchId
            LIMIT 1);

    ELSEIF v_op = 'GET_DOC_DETAILS' THEN
        IF v_doctype = 'E-INVOICE' THEN
            SELECT SlNo, ItemName, Barcode, Huid, Purity, Grwt, Ntwt, Rate, RowAmount, CGSTPer, SGSTPer, IGSTPer,
                   CGSTAmount, SGSTAmount, IGSTAmount
            FROM tbl_Sales_Items
            WHERE SalesId = IFNULL(JSON_VALUE(p_data, '$.Id'), 0)
            ORDER BY SlNo, SalesItemId;
        ELSE
            SELECT SlNo, ItemName, Barcode, Huid, Purity, Grwt, Ntwt, Rate, TotalValue, CGSTPer, SGSTPer, IGSTPer,
                   CGSTAmount, SGSTAmount, IGSTAmount
            FROM tbl_Issue_Details
            WHERE IssueId = IFNULL(JSON_VALUE(p_data, '$.Id'), 0)
            ORDER BY SlNo, IssueDetailId;
        END IF;

    ELSEIF v_op = 'SAVE_MANUAL_MODAL' THEN
        BEGIN
            DECLARE v_id BIGINT DEFAULT IFNULL(JSON_VALUE(p_data, '$.Id'), 0);
            DECLARE v_irn VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.Irn'), ''));
            DECLARE v_ackNo VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.AckNo'), ''));
            DECLARE v_ackDate VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.AckDate'), ''));
            DECLARE v_ewbNo VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.EwbNo'), ''));
            DECLARE v_ewbDate VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.EwbDate'), ''));
            DECLARE v_qr TEXT DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.QrCode'), ''));

            IF v_doctype = 'E-INVOICE' THEN
                IF v_billNo IS NULL THEN
                    SELECT 'ERROR' AS Status, 'Sales bill not found.' AS Message;
                ELSEIF v_irn <> '' AND v_pending IS NOT NULL THEN
                    SELECT 'ERROR' AS Status,
                           CONCAT('E-Invoice must be done in sequential bill number order. Skipping a bill is prohibited. Bill No ''',
                                  v_pending, ''' has not been e-invoiced yet and must be processed before Bill No ''',
                                  v_billNo, '''.') AS Message;
                ELSE
                    UPDATE tbl_Sales
                    SET Irn = v_irn, AckNo = v_ackNo, AckDate = v_ackDate, EwayBillNo = v_ewbNo,
                        EwayBillDate = v_ewbDate, QrCode = v_qr,
                        EDocStatus = IF(v_irn <> '', 'GENERATED', IF(EDocStatus = 'GENERATED', 'PENDING', EDocStatus))
                    WHERE SalesId = v_id;
                    SELECT 'SUCCESS' AS Status, CONCAT('E-invoice details of ', v_billNo, ' saved.') AS Message;
                END IF;
            ELSEIF v_doctype = 'E-WAYBILL' THEN
                IF NOT EXISTS (SELECT 1 FROM tbl_Issue_Header WHERE IssueId = v_id) THEN
                    SELECT 'ERROR' AS Status, 'Issue voucher not found.' AS Message;
                ELSE
                    UPDATE tbl_Issue_Header
                    SET Irn = v_irn, AckNo = v_ackNo, AckDate = v_ackDate, EwayBillNo = v_ewbNo,
                        EwayBillDate = v_ewbDate, QrCode = v_qr,
                        EDocStatus = IF(v_ewbNo <> '', 'GENERATED', IF(EDocStatus = 'GENERATED', 'PENDING', EDocStatus))
                    WHERE IssueId = v_id;
                    SELECT 'SUCCESS' AS Status, 'E-way bill details saved.' AS Message;
                END IF;
            ELSE
                SELECT 'ERROR' AS Status, 'Unknown document type.' AS Message;
            END IF;
        END;

    ELSEIF v_op = 'UPDATE_SYNC_RECORD' THEN
        BEGIN
            DECLARE v_docNo VARCHAR(60) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.DocNo'), ''));
            DECLARE v_irn VARCHAR(100) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.Irn'), ''));
            DECLARE v_ackNo VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.AckNo'), ''));
            DECLARE v_ackDate VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.AckDate'), ''));
            DECLARE v_ewbNo VARCHAR(50) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.EwbNo'), ''));
            DECLARE v_ewbDate VARCHAR(30) DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.EwbDate'), ''));
            DECLARE v_qr TEXT DEFAULT TRIM(IFNULL(JSON_VALUE(p_data, '$.QrCode'), ''));
            DECLARE v_count INT DEFAULT 0;

            IF v_docNo <> '' AND (v_irn <> '' OR v_ewbNo <> '') THEN
                SET v_count = (SELECT COUNT(*) FROM tbl_Sales WHERE BillInvoiceNo = v_docNo)
                            + (SELECT COUNT(*) FROM tbl_Issue_Header WHERE BillInvoiceNo = v_docNo);
                UPDATE tbl_Sales
                SET Irn = IF(v_irn <> '', v_irn, Irn), AckNo = IF(v_ackNo <> '', v_ackNo, AckNo),
                    AckDate = IF(v_ackDate <> '', v_ackDate, AckDate),
                    EwayBillNo = IF(v_ewbNo <> '', v_ewbNo, EwayBillNo),
                    EwayBillDate = IF(v_ewbDate <> '', v_ewbDate, EwayBillDate),
                    QrCode = IF(v_qr <> '', v_qr, QrCode),
                    EDocStatus = IF(v_irn <> '', 'GENERATED', EDocStatus)
                WHERE BillInvoiceNo = v_docNo;
                UPDATE tbl_Issue_Header
                SET Irn = IF(v_irn <> '', v_irn, Irn), AckNo = IF(v_ackNo <> '', v_ackNo, AckNo),
                    AckDate = IF(v_ackDate <> '', v_ackDate, AckDate),
                    EwayBillNo = IF(v_ewbNo <> '', v_ewbNo, EwayBillNo),
                    EwayBillDate = IF(v_ewbDate <> '', v_ewbDate, EwayBillDate),
                    QrCode = IF(v_qr <> '', v_qr, QrCode),
                    EDocStatus = IF(v_ewbNo <> '', 'GENERATED', EDocStatus)
                WHERE BillInvoiceNo = v_docNo;
            END IF;
            SELECT v_count AS AffectedRows;
        END;

    ELSEIF v_op = 'GET_GST_API_SETTINGS' THEN
        SELECT SettingId, BranchId, ClientId, ClientSecret, Gstin, Username, Password, IsSandbox, ApiBaseUrl
        FROM tbl_Gst_Api_Settings ORDER BY SettingId LIMIT 1;

    ELSEIF v_op = 'SAVE_GST_API_SETTINGS' THEN
        BEGIN
            DECLARE v_id INT DEFAULT NULL;
            SELECT SettingId INTO v_id FROM tbl_Gst_Api_Settings
            WHERE SettingId = IFNULL(JSON_VALUE(p_data, '$.SettingId'), 0);
            IF v_id IS NULL THEN
                SELECT MIN(SettingId) INTO v_id FROM tbl_Gst_Api_Settings;
            END IF;
            IF v_id IS NULL THEN
                INSERT INTO tbl_Gst_Api_Settings (BranchId) VALUES (1);
                SET v_id = LAST_INSERT_ID();
            END IF;
            UPDATE tbl_Gst_Api_Settings
            SET BranchId = IFNULL(NULLIF(JSON_VALUE(p_data, '$.BranchId'), '0'), 1),
                ClientId = TRIM(IFNULL(JSON_VALUE(p_data, '$.ClientId'), '')),
                ClientSecret = TRIM(IFNULL(JSON_VALUE(p_data, '$.ClientSecret'), '')),
                Gstin = UPPER(TRIM(IFNULL(JSON_VALUE(p_data, '$.Gstin'), ''))),
                Username = TRIM(IFNULL(JSON_VALUE(p_data, '$.Username'), '')),
                Password = IFNULL(JSON_VALUE(p_data, '$.Password'), ''),
                IsSandbox = IF(IFNULL(JSON_VALUE(p_data, '$.IsSandbox'), '1') IN ('1', 'true'), 1, 0),
                ApiBaseUrl = IFNULL(NULLIF(TRIM(JSON_VALUE(p_data, '$.ApiBaseUrl')), ''), 'https://api.mastersindia.co')
            WHERE SettingId = v_id;
            SELECT 'SUCCESS' AS Status, 'GST API settings saved.' AS Message, v_id AS SettingId;
        END;

    ELSE
        SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'sp_Einvoice: unknown OpMode';
    END IF;
END$$
DELIMITER ;

-- Test data of PurchaseTests (company erp_test_purchase): every purchase-side table emptied, then the
-- masters a purchase needs: one branch, the GOLD JEWELLERY category (barcoded in detail, 3% GST,
-- its purchase ledgers) and the OLD GOLD category, purities and bill purities, two suppliers (one
-- in the branch's state, one outside it, with a TDS threshold of 1,00,000 at 0.1%), a service, an
-- item with a make and its selling rules, a tag and the terminal's barcode series. The suppliers carry no
-- PIN code: a six-digit PIN makes the purchase screen look it up at an outside host.
DELETE FROM tbl_Purchase_Details;
DELETE FROM tbl_Purchase_Services;
DELETE FROM tbl_Purchase_Documents;
DELETE FROM tbl_Purchase_Master;
DELETE FROM tbl_Temp_Barcode_Stones;
DELETE FROM tbl_Temp_Barcodes;
DELETE FROM tbl_Barcode_Stock_Stones;
DELETE FROM tbl_Barcode_Stock;
DELETE FROM tbl_Rate_Fixing;
DELETE FROM DailyRates;
DELETE FROM tbl_Board_Rate_Fetch_Rates;
DELETE FROM tbl_Board_Rate_Fetches;
DELETE FROM tbl_Board_Rate_Approval_Rates;
DELETE FROM tbl_Board_Rate_Approvals;
DELETE FROM ai_import_log;
DELETE FROM wb_ai_extracted_fields;
DELETE FROM ai_invoice_corrections;
DELETE FROM tbl_Stock_Movements;
DELETE FROM tbl_Acc_Vouchers;
DELETE FROM tbl_Master_Items;
DELETE FROM tbl_Makes;
DELETE FROM tbl_Item_Categories;
DELETE FROM tbl_Items;
DELETE FROM tbl_Tags;
DELETE FROM tbl_Barcode_Series;
DELETE FROM tbl_Services;
DELETE FROM tbl_Refine_Settings;
DELETE FROM tbl_Bill_Purities;
DELETE FROM tbl_Purities;
DELETE FROM tbl_Metals WHERE MetalId > 3;
UPDATE tbl_Metals SET BaseRate = 0;
DELETE FROM tbl_Categories;
DELETE FROM tbl_Hsn;
DELETE FROM tbl_Branches;
DELETE FROM tbl_Acc_Ledgers WHERE AcCode <> 'C1001';
UPDATE tbl_System_Settings SET SettingValue = '' WHERE SettingKey = 'BOARD_RATE_FEED_URL';

INSERT INTO tbl_Branches (BranchId, BranchCode, BranchName, State, StateCode, IsHeadOffice, IsDefaultBranch)
VALUES (1, 'KCH', 'KOCHI', 'KERALA', '32', 1, 1);

INSERT INTO tbl_Hsn (HSNID, HSNCode, HSNDescription, GSTPercent, CGSTPercent, SGSTPercent, IGSTPercent)
VALUES (1, '7113', 'GOLD JEWELLERY', 3, 1.5, 1.5, 3), (2, '9988', 'JOB WORK', 18, 9, 9, 18);

INSERT INTO tbl_Categories (CategoryId, CategoryName, CategoryType, MetalId, HSNID, DetailedBarcoding, AllowPurchase,
                            AllowCustomerPurchase, BosPrefix, RegisterName, PurIntraAcCode, PurInterAcCode,
                            PurCgstAcCode, PurSgstAcCode, PurIgstAcCode, BillMode, ReceiptType)
VALUES (1, 'GOLD JEWELLERY', 'NEW', 1, 1, 1, 1, 0, '', 'GOLD REGISTER', 'P1001', 'P1002', 'P1003', 'P1004', 'P1005',
        'BOTH', 'TAX_INVOICE'),
       (2, 'OLD GOLD', 'OLD', 1, NULL, 0, 0, 1, 'OG', 'OLD GOLD REGISTER', '', '', '', '', '', 'BOTH', 'TAX_INVOICE');

INSERT INTO tbl_Purities (PurityId, MetalId, PurityName, Karat, Fineness, Rate)
VALUES (1, 1, '22K', 22, 91.6, 6000), (2, 1, '24K', 24, 99.5, 6500);
INSERT INTO tbl_Bill_Purities (MetalId, BPurity) VALUES (1, 91.6), (1, 99.5);

INSERT INTO tbl_Acc_Ledgers (AcCode, AcName, Gid, LedgerType, Mobile, GSTIN, PAN, Address1, Post, Pin, State, StateCode,
                             TdsThreshold, TdsPercent)
VALUES ('S1001', 'KERALA GOLD HOUSE', 'L2110', 'SUPPLIER', '9847000001', '32AABCK1234F1Z5', '', 'MG ROAD', 'ERNAKULAM',
        '', 'KERALA', '32', 100000, 0.1),
       ('S1002', 'MUMBAI CHAINS', 'L2110', 'SUPPLIER', '9820000002', '27AAACM5678K1Z2', '', 'ZAVERI BAZAR', 'MUMBAI',
        '', 'MAHARASHTRA', '27', 5000000, 0.1),
       ('P1001', 'GOLD PURCHASE A/C (INTRA)', 'E5110', 'GENERAL', '', '', '', '', '', '', '', '', 0, 0),
       ('P1002', 'GOLD PURCHASE A/C (INTER)', 'E5110', 'GENERAL', '', '', '', '', '', '', '', '', 0, 0),
       ('P1003', 'CGST INPUT', 'A1100', 'GENERAL', '', '', '', '', '', '', '', '', 0, 0),
       ('P1004', 'SGST INPUT', 'A1100', 'GENERAL', '', '', '', '', '', '', '', '', 0, 0),
       ('P1005', 'IGST INPUT', 'A1100', 'GENERAL', '', '', '', '', '', '', '', '', 0, 0);

INSERT INTO tbl_Services (ServiceId, ServiceName, GstPer, ServiceType, HSNID) VALUES (1, 'HALLMARKING', 18, 'PURCHASE', 2);

INSERT INTO tbl_Items (ItemCode, ItemName) VALUES (1, 'RING'), (2, 'CHAIN');
INSERT INTO tbl_Item_Categories (ItemCode, CategoryId) VALUES (1, 1), (2, 1);
INSERT INTO tbl_Makes (MakeCode, CategoryId, MakeName) VALUES (1, 1, 'CASTING');
INSERT INTO tbl_Tags (TagCode, TagName, TagWt) VALUES (1, 'PLAIN', 0.050);
INSERT INTO tbl_Master_Items (CategoryId, ItemCode, MakeCode, TagCode, BranchId, MCPer, LessPer, GramRs)
VALUES (1, 1, 1, 1, 0, 8, 0, 0), (1, 2, 1, 1, 0, 6, 0, 0);
INSERT INTO tbl_Barcode_Series (BranchId, TerNo, StNo, EdNo) VALUES (1, 1, 500001, 500999);

-- IssueTests: the documents of the last run go; the masters the Issue, Receipt, Refining, Note,
-- Register Transfer and Stock Register screens read are put back as the tests expect them.
DELETE FROM tbl_Issue_Header; DELETE FROM tbl_Issue_Details; DELETE FROM tbl_Issue_Services;
DELETE FROM tbl_Receipt_Header; DELETE FROM tbl_Receipt_Details; DELETE FROM tbl_Receipt_Services;
DELETE FROM tbl_Refining_Header; DELETE FROM tbl_Refining_Processes;
DELETE FROM tbl_CD_Notes; DELETE FROM tbl_CD_Note_Items;
DELETE FROM tbl_Register_Transfers; DELETE FROM tbl_Register_Transfer_Details; DELETE FROM tbl_Barcode_Registers;
DELETE FROM tbl_Stock_Movements; DELETE FROM tbl_Stock_Opening; DELETE FROM tbl_Doc_Sequences;
DELETE FROM tbl_Barcode_Stock; DELETE FROM tbl_Purchase_Master; DELETE FROM tbl_Purchase_Details;
DELETE FROM tbl_Register_Master; DELETE FROM tbl_Refine_Settings;
DELETE FROM tbl_Issue_Purposes; DELETE FROM tbl_Categories; DELETE FROM tbl_Branches;
DELETE FROM tbl_Acc_Ledgers WHERE AcCode IN ('K001', 'S001', 'R001');

INSERT INTO tbl_Branches (BranchId, BranchCode, BranchName, StateCode) VALUES (1, 'MMC', 'MAIN', '32');
INSERT INTO tbl_Acc_Ledgers (AcCode, AcName, Gid, LedgerType, BranchId, StateCode, Address1) VALUES
    ('K001', 'RAVI KARIGAR', 'L2110', 'KARIGAR', 1, '32', 'MAIN ROAD'),
    ('S001', 'SHAH SUPPLIERS', 'L2110', 'SUPPLIER', 1, '32', 'GOLD STREET'),
    ('R001', 'PURE REFINERS', 'L2110', 'SUPPLIER', 1, '32', 'MELT LANE');
INSERT INTO tbl_Categories (CategoryId, CategoryName, CategoryType, MetalId, AllowBranchPrefix, IssueVoucherPrefix,
                            BillPrefix, ReceiptPrefix, RegisterName, AllowSales) VALUES
    (1, 'GOLD ORNAMENTS', 'NEW', 1, 0, 'GI', 'GS', 'GR', 'GOLD REGISTER', 1),
    (3, 'DIAMOND JEWELLERY', 'NEW', 1, 0, 'DI', 'DS', 'DR', 'GOLD REGISTER', 1);
UPDATE tbl_Categories SET IsDiamond = 1 WHERE CategoryId = 3;
INSERT INTO tbl_Register_Master (RegisterID, RegisterCode, RegisterName, Category, SortOrder) VALUES
    (1, 'GR', 'GOLD REGISTER', 'GOLD', 1), (2, 'SR', 'SHOWROOM REGISTER', 'GOLD', 2);
INSERT INTO tbl_Issue_Purposes (PurposeId, IssueTypeId, PurposeName, TransactionNature, RuleCode, ReceiptLabel) VALUES
    (1, 1, 'FOR JOB WORK', 'JOB_WORK_ISSUE', 'INTERNAL_PROCESS', 'FROM JOB WORK'),
    (2, 1, 'FOR SALE', 'SALE', 'CASH_SETTLEMENT', 'NOT APPLICABLE'),
    (3, 1, 'FOR APPROVAL', 'SAME_STOCK_RETURN', 'SAME_STOCK_RETURN', 'FROM APPROVAL');
INSERT INTO tbl_Barcode_Stock (Barcode, BranchId, Category, Metal, Item, Make, Grwt, Stwt, Ntwt, Purity, Status) VALUES
    ('G1001', 1, 'GOLD ORNAMENTS', 'GOLD', 'RING', 'CASTING', 10.000, 0.500, 9.500, 91.600, 'IN_STOCK'),
    ('G1002', 1, 'GOLD ORNAMENTS', 'GOLD', 'CHAIN', 'HANDMADE', 20.000, 0, 20.000, 91.600, 'SOLD'),
    ('D1001', 1, 'DIAMOND JEWELLERY', 'GOLD', 'RING', 'CASTING', 5.000, 0, 4.800, 91.600, 'IN_STOCK');

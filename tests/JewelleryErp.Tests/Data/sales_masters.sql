-- Test data of SalesTests (company erp_test_sales): the masters a sale needs (branch in Kerala with
-- its regional managers, gold and diamond categories with 3% GST and their prefixes, a 22K purity
-- with its rate, item and make, sale and approval purposes, a service, a salesman), a customer in
-- the branch's state and one in another state, three gold tags and a diamond one in stock. Run
-- before every test: the documents of earlier tests are removed and the tags put back in stock.

DELETE FROM tbl_Sales_Services;
DELETE FROM tbl_Sales_Items;
DELETE FROM tbl_Sales;
DELETE FROM tbl_Sales_Issue_Items;
DELETE FROM tbl_Sales_Issues;
DELETE FROM tbl_Acc_Vouchers WHERE SourceType = 'SALES';
DELETE FROM TempTran;
DELETE FROM tbl_Trial_Purchase;
DELETE FROM tbl_Trial_Return;
DELETE FROM tbl_Trial_Order;
DELETE FROM tbl_Trial_Master;
DELETE FROM SCHEME_TRIAL_ITEMS;
DELETE FROM SCHEME_TRIAL;
DELETE FROM tbl_Stock_Movements WHERE DocType IN ('SALES_INV', 'SALES_ISS', 'POS_SALE', 'POS_RETURN', 'POS_PURCHASE');
DELETE FROM tbl_Doc_Sequences;

REPLACE INTO tbl_Branches (BranchId, BranchCode, BranchName, Address1, District, State, StateCode, GSTIN,
    RMMobile1, RMMobile2, IsHeadOffice, IsDefaultBranch)
VALUES (1, 'MMC', 'MAIN BRANCH', 'MG ROAD', 'ERNAKULAM', 'KERALA', '32', '32AAAAA1111A1Z1',
    '9800000001', '9800000002', 1, 1);

REPLACE INTO tbl_Hsn (HSNID, HSNCode, HSNDescription, GSTPercent, CGSTPercent, SGSTPercent, IGSTPercent)
VALUES (1, '7113', 'GOLD JEWELLERY', 3, 1.5, 1.5, 3);

-- Diamond bills are numbered without the branch code.
REPLACE INTO tbl_Categories (CategoryId, CategoryName, MetalId, HSNID, IsDiamond, AllowSales, AllowBranchPrefix,
    BillPrefix, IssueVoucherPrefix, BillStartNo, RegisterName)
VALUES (1, 'GOLD JEWELLERY', 1, 1, 0, 1, 1, 'GJ', 'GJI', '1', 'GOLD REGISTER'),
       (2, 'DIAMOND JEWELLERY', 1, 1, 1, 1, 0, 'DJ', 'DJI', '1', 'DIAMOND REGISTER');

REPLACE INTO tbl_Purities (PurityId, MetalId, PurityName, Karat, Fineness, Rate)
VALUES (1, 1, '22K', 22, 91.6, 6000);

REPLACE INTO tbl_Items (ItemCode, ItemName) VALUES (101, 'RING');
REPLACE INTO tbl_Item_Categories (ItemCode, CategoryId) VALUES (101, 1), (101, 2);
REPLACE INTO tbl_Makes (MakeCode, CategoryId, MakeName) VALUES (201, 1, 'PLAIN'), (201, 2, 'PLAIN');

REPLACE INTO tbl_Issue_Purposes (PurposeId, IssueTypeId, PurposeName, TransactionNature)
VALUES (1, 1, 'FOR SALE', 'SALE'), (2, 1, 'APPROVAL', 'ISSUE');

REPLACE INTO tbl_Services (ServiceId, ServiceName, GstPer, ServiceType) VALUES (1, 'HALLMARKING', 18, 'SALES');

REPLACE INTO tbl_Staff (StaffCode, StaffName, BranchId) VALUES ('1001', 'ANU', 1);

REPLACE INTO tbl_Acc_Ledgers (AcCode, AcName, Gid, Mobile, GSTIN, Address1, District, State, StateCode, LedgerType)
VALUES ('S9001', 'LOCAL JEWELS', 'SUNDRY DEBTORS', '9000000001', '32BBBBB2222B1Z2', 'BROADWAY', 'ERNAKULAM', 'KERALA',
        '32', 'SUPPLIER'),
       ('S9002', 'BANGALORE GOLD', 'SUNDRY DEBTORS', '9000000002', '29CCCCC3333C1Z3', 'MG ROAD', 'BANGALORE',
        'KARNATAKA', '29', 'SUPPLIER');

-- T1001: 10 g ring, 0.5 g stones; its stones and making cost 250 + 800.
DELETE FROM tbl_Barcode_Stock_Stones WHERE Barcode IN ('T1001', 'T1002', 'T1003', 'D2001');
DELETE FROM tbl_Barcode_Stock WHERE Barcode IN ('T1001', 'T1002', 'T1003', 'D2001');
INSERT INTO tbl_Barcode_Stock (Barcode, Category, Huid, Metal, Item, Make, Grwt, Stwt, Ntwt, Tagwt, Purity,
    S_Schg, S_Mchg, P_Schg, P_Mchg)
VALUES ('T1001', 'GOLD JEWELLERY', 'HU1001', 'GOLD', 'RING', 'PLAIN', 10, 0.5, 9.5, 0.2, 22, 300, 900, 250, 800),
       ('T1002', 'GOLD JEWELLERY', 'HU1002', 'GOLD', 'RING', 'PLAIN', 4.25, 0, 4.25, 0.1, 22, 0, 500, 0, 333.33),
       ('T1003', 'GOLD JEWELLERY', 'HU1003', 'GOLD', 'RING', 'PLAIN', 8, 0, 8, 0.1, 22, 0, 700, 0, 600);
-- D2001: 5 g ring set with 1 ct of diamonds worth 15000.
INSERT INTO tbl_Barcode_Stock (Barcode, Category, Huid, Metal, Item, Make, Grwt, Dno, Dwt, Ntwt, Purity, P_Dchg)
VALUES ('D2001', 'DIAMOND JEWELLERY', 'HU2001', 'GOLD', 'RING', 'PLAIN', 5, 4, 1, 4.8, 22, 15000);
INSERT INTO tbl_Barcode_Stock_Stones (Barcode, SlNo, StoneName, StoneType, Nos, Cts, PChg, SChg)
VALUES ('T1001', 1, 'RUBY', 'S', 2, 2.5, 250, 300);

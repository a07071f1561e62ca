-- sp_OldPurchase (company database): the saves of the old-purchase entry screen. They send what the
-- purchase entry screen sends to sp_Purchase (SAVE_PURCHASE: a supplier's bill; SAVE_OLD_PURCHASE:
-- old gold bought from a customer), so sp_Purchase does the work and answers PurchaseId,
-- BillInvoiceNo, Status, Message.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_OldPurchase(IN p_data LONGTEXT)
BEGIN
    CALL sp_Purchase(p_data);
END$$
DELIMITER ;

-- sp_OldPur_General (company database): the lookups and checks of the old-purchase entry screen
-- (GET_SUPPLIERS, GET_SERVICES, GET_BILL_PURITIES, GET_ALLOWED_MELT_SUPPLIERS, CHECK_DUPLICATE_BILL,
-- GET_CUMULATIVE_PURCHASES, CHECK_REFINE_SETTINGS, GENERATE_OLD_GOLD_BILL_NO, GET_PURCHASE_BY_ID,
-- GET_OLD_PURCHASE). They are the purchase entry screen's, answered by Sp_Purchase_Gen, which also
-- reads this screen's CurrentPurchaseId and StartDate / EndDate keys.
DELIMITER $$
CREATE OR REPLACE PROCEDURE sp_OldPur_General(IN p_data LONGTEXT)
BEGIN
    CALL Sp_Purchase_Gen(p_data);
END$$
DELIMITER ;

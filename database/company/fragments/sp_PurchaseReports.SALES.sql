-- Fragment for sp_PurchaseReports (not a procedure of its own): the Sales report's OpModes
-- SALES_REPORT, SALES_PRINT, SALES_EDIT_INFO and SALES_DELETE. Paste the branch between the
-- comment marks below into sp_PurchaseReports' dispatch on the OpMode (rename v_op to the
-- procedure's OpMode variable). It hands the call, p_data as received, to sp_PurchaseReports_Sales
-- (database/company/procedures/sp_PurchaseReports_Sales.sql), whose result sets reach the caller as
-- they are: SALES_PRINT gives 2 result sets (header, lines), the others one.
-- GET_SUPPLIERS, which the Sales report also sends, is shared with the Issue report and is not here.
-- (sp_PurchaseReports on main already carries this branch, as IF v_op LIKE 'SALES\_%'.)
-- This file holds only comments, so install.sh (which loads every .sql outside procedures/) runs
-- it as a no-op.
/*
    ELSEIF v_op IN ('SALES_REPORT', 'SALES_PRINT', 'SALES_EDIT_INFO', 'SALES_DELETE') THEN
        CALL sp_PurchaseReports_Sales(p_data);
*/
-- In a searched CASE dispatch (CASE WHEN ...) the same branch reads:
/*
        WHEN v_op IN ('SALES_REPORT', 'SALES_PRINT', 'SALES_EDIT_INFO', 'SALES_DELETE') THEN
            CALL sp_PurchaseReports_Sales(p_data);
*/

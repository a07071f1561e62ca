Imports System.Collections.ObjectModel
Imports JewelleryErp
Imports JewelleryErp.Master.Accounts
Imports MySql.Data.MySqlClient

''' <summary>
''' The accounts screens (menu Accounts, the ledger statement beside the cash book, the balance sheet
''' report): the view models load, select and total as the screens do; saves, and the screens whose
''' view-model methods end in a message box or a window (manual voucher, cash and journal books,
''' customer receipt, daily expense), go through DBHelper with the payload the screen builds.
''' </summary>
<Collection("Database")>
Public Class AccountsTests

    ''' <summary>
    ''' The database that DatabaseFixture prepares and that Sql writes to. Every test of the class
    ''' works in this one schema, and the xUnit collection "Database" keeps them from running in
    ''' parallel.
    ''' </summary>
    Private Const Company As String = "erp_test_accounts"
    ''' <summary>
    ''' Shared and read-only, so Today and Year are taken once for the class. Every voucher date and
    ''' series number in a test run, built as prefix-Year-0001, agrees even if the run crosses
    ''' midnight.
    ''' </summary>
    Private Shared ReadOnly Today As Date = Date.Today
    Private Shared ReadOnly Year As String = Date.Today.Year.ToString()

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts clean. Vouchers and opening
    ''' balances are gone, the T-prefixed daybooks, ledgers and groups the tests make are dropped,
    ''' and all remaining ledgers have zero openings. Seeded rows such as C1001 and the E5200 group
    ''' are kept, because only codes starting with T are deleted.
    ''' </summary>
    Public Sub New()
        DatabaseFixture.Prepare(Company)
        Sql("DELETE FROM tbl_Acc_Vouchers; DELETE FROM tbl_Acc_Opening_Balances;
             DELETE FROM tbl_Acc_Daybooks WHERE LinkedAcCode LIKE 'T%'; DELETE FROM tbl_Acc_Ledgers WHERE AcCode LIKE 'T%';
             DELETE FROM tbl_Acc_Groups WHERE Gid LIKE 'T%'; UPDATE tbl_Acc_Ledgers SET OpeningDr = 0, OpeningCr = 0;")
    End Sub

    <Fact>
    Public Sub AccountGroups_SavedListedAndGuarded()
        ' T100 hangs under the seeded E5200 and T101 under T100. This gives the two-level chain
        ' that the guards below need.
        Assert.Equal("SUCCESS", Group("T100", "TEST EXPENSES", "E5200"))
        Assert.Equal("SUCCESS", Group("T101", "TEST SUB EXPENSES", "T100"))

        Dim vm As New AccountGroupsViewModel()
        vm.SelectedGroup = RowOf(vm.GroupsList, "Gid", "T101")
        ' These are the values the Group helper always sends (EXPENSE, DEBIT, AffectProfit 1,
        ' IsActive 1), read back through the selected row.
        Assert.Equal(("TEST SUB EXPENSES", "T100", "EXPENSE", "DEBIT", True, True), (vm.Gname, vm.ParentId, vm.Category, vm.Nature, vm.AffectProfit, vm.IsActive))
        Assert.Contains(vm.ParentGroupsLookup, Function(p) p.DisplayName = "T100 - TEST EXPENSES")
        ' The group being edited is not offered as its own parent.
        Assert.DoesNotContain(vm.ParentGroupsLookup, Function(p) p.Gid = "T101")

        ' The screen shows Status / Message: a name taken, a parent with sub-groups, a group over its own sub-group.
        Assert.Equal("ERROR", Group("T102", "TEST EXPENSES", ""))
        ' T101's parent is T100, so making T101 the parent of T100 would form a loop.
        Assert.Equal("ERROR", Group("T100", "TEST EXPENSES", "T101"))
        ' T100 cannot be deleted while T101 is under it. Once the leaf T101 is deleted,
        ' RefreshCommand reloads the list without it.
        Assert.Equal("ERROR", Result(GarsaVia.DBHelper.ExecuteAccGroups("DELETE_GROUP", New With {.Gid = "T100"})))
        Assert.Equal("SUCCESS", Result(GarsaVia.DBHelper.ExecuteAccGroups("DELETE_GROUP", New With {.Gid = "T101"})))
        vm.RefreshCommand.Execute(Nothing)
        Assert.DoesNotContain("T101", Column(vm.GroupsList, "Gid"))
    End Sub

    <Fact>
    Public Sub AccountLedger_SavedFilteredAndDuplicateGstinFound()
        Ledger("TSUP1", "TEST GOLD TRADERS", "L2110", "SUPPLIER", creditDays:=30, gstin:="32AAAAA0000A1Z5")
        Ledger("TSUP2", "TEST GOLD TRADERS BRANCH", "SUNDRY CREDITORS", "SUPPLIER", gstin:="32AAAAA0000A1Z5")
        Ledger("TGEN1", "TEST GENERAL HEAD", "E5200", "GENERAL", creditDays:=15)

        Dim vm As New AccountLedgerViewModel()
        ' The lowercase search still finds both "TEST GOLD ..." names. The SUPPLIER filter then
        ' drops TGEN1.
        vm.SearchText = "test gold"
        vm.SelectedFilterType = "SUPPLIER"
        Assert.Equal({"TSUP1", "TSUP2"}, Column(vm.LedgersList, "AcCode"))
        vm.SelectedLedger = vm.LedgersList(0)
        ' TSUP1 carries a GSTIN, so the GST section is expected open and the 30 credit days come
        ' back as saved.
        Assert.Equal(("TEST GOLD TRADERS", "L2110", 30, "32AAAAA0000A1Z5", True), (vm.AcName, vm.Gid, vm.CreditDays, vm.GSTIN, vm.IsGstExpanded))
        Assert.Equal("L2110", RowOf(vm.LedgersList, "AcCode", "TSUP2")("Gid").ToString())
        ' After the search is cleared TGEN1 is listed again. It was saved with 15 credit days, yet
        ' the screen is expected to show 0 for this GENERAL ledger.
        vm.ClearSearchCommand.Execute(Nothing)
        vm.SelectedLedger = RowOf(vm.LedgersList, "AcCode", "TGEN1")
        Assert.Equal(0, vm.CreditDays)

        ' The save warns of a GSTIN held by another ledger, never of the ledger's own.
        Assert.Equal((True, "TSUP2", "TEST GOLD TRADERS BRANCH"), GstinLookupService.CheckExistingGstin("32aaaaa0000a1z5", "TSUP1").ToValueTuple())
        ' With no code excluded, any holder of the GSTIN counts, including TSUP1 itself.
        Assert.True(GstinLookupService.CheckExistingGstin("32AAAAA0000A1Z5", "").Item1)
        ' Saving an existing code again overwrites the ledger. TSUP2's GSTIN is cleared here,
        ' which leaves TSUP1 as the only holder, so excluding TSUP1 finds none.
        Ledger("TSUP2", "TEST GOLD TRADERS BRANCH", "L2110", "SUPPLIER")
        Assert.False(GstinLookupService.CheckExistingGstin("32AAAAA0000A1Z5", "TSUP1").Item1)

        GarsaVia.DBHelper.ExecuteAccLedger("DELETE", New Dictionary(Of String, Object) From {{"AcCode", "TSUP2"}})
        ' A ledger created by the test can be deleted. The seeded cash account C1001 is refused
        ' with a message containing "protected".
        Assert.Contains("protected", Assert.ThrowsAny(Of Exception)(Sub() GarsaVia.DBHelper.ExecuteAccLedger("DELETE", New Dictionary(Of String, Object) From {{"AcCode", "C1001"}})).Message)
        vm.RefreshCommand.Execute(Nothing)
        Assert.DoesNotContain("TSUP2", Column(vm.LedgersList, "AcCode"))
    End Sub

    <Fact>
    Public Sub OpeningBalances_SavedAndCarriedIntoClosingBalances()
        Ledger("TPTY1", "TEST PARTY", "A1150", "GENERAL")
        Dim opening As New OpeningBalanceViewModel()
        Dim party = opening.AccountsList.Single(Function(r) r.AcCode = "TPTY1")
        party.OpeningDr = 2500D
        party.OpGold = 10.5D
        opening.AccountsList.Single(Function(r) r.AcCode = "C1001").OpeningDr = 1000D
        ' TotalDr is 2500 for TPTY1 plus 1000 for C1001, which makes 3500. Only TPTY1 has gold, so
        ' TotalGold is 10.5.
        Assert.Equal((3500D, 10.5D), (opening.TotalDr, opening.TotalGold))
        ' SaveOpeningBalances: every row of the list as one Records batch.
        GarsaVia.DBHelper.ExecuteAccBalanceSheet("SAVE_OPENING", New Dictionary(Of String, Object) From {{"Records",
            opening.AccountsList.Select(Function(r) New Dictionary(Of String, Object) From {
                {"AcCode", r.AcCode}, {"OpeningDr", r.OpeningDr}, {"OpeningCr", r.OpeningCr}, {"OpGold", r.OpGold}, {"OpSilver", r.OpSilver}}).ToList()}})

        opening.RefreshCommand.Execute(Nothing)
        opening.SearchText = "tpty1"
        ' After the search only TPTY1 is left, and TotalDr drops from 3500 to 2500. The totals
        ' therefore follow the filtered rows. NetBalance is text formatted with a Dr suffix.
        Assert.Equal(("2,500.00 Dr", 10.5D, 2500D), (opening.FilteredAccounts.Single().NetBalance, opening.FilteredAccounts.Single().OpGold, opening.TotalDr))

        ' The party is debited 400 and cash is credited 400.
        Voucher("PAYMENT", 1, "CP-" & Year & "-0001", Today, "ADVANCE PAID", ("TPTY1", 400D, 0D), ("C1001", 0D, 400D))
        Dim closing As New ClosingBalanceViewModel()
        Dim p = closing.AccountsList.Single(Function(r) r.AcCode = "TPTY1")
        Dim cash = closing.AccountsList.Single(Function(r) r.AcCode = "C1001")
        ' The party's closing is 2500 opening plus 400 debit, which is 2900 Dr, with the 10.5 gold
        ' carried. Cash is 1000 minus the 400 credit, which is 600.
        Assert.Equal((2500D, 400D, 2900D, 10.5D, "Dr"), (p.OpeningBalance, p.TotalDebit, p.ClosingBalance, p.ClosingGold, p.BalanceType))
        Assert.Equal((1000D, 400D, 600D), (cash.OpeningBalance, cash.TotalCredit, cash.ClosingBalance))
        ' A voucher after the as-on date is left out.
        closing.AsOnDate = Today.AddDays(-1)
        ' With the as-on date set to yesterday, today's 400 voucher is left out and only the 2500
        ' opening remains.
        Assert.Equal(2500D, closing.AccountsList.Single(Function(r) r.AcCode = "TPTY1").ClosingBalance)
    End Sub

    <Fact>
    Public Sub ManualVoucher_SeenInDayBookCashBookAndLedgerStatement()
        Ledger("TPTY1", "TEST PARTY", "A1150", "GENERAL", openingDr:=1000D)
        Dim statement As New LedgerReportViewModel()
        ' Before the period: cash paid to the party.
        Voucher("PAYMENT", 1, "CP-2000-0001", statement.FromDate.AddDays(-1), "EARLIER", ("TPTY1", 200D, 0D), ("C1001", 0D, 200D))
        Dim receipt = ManualVoucher("CASH RECEIPT", "TPTY1", 500D, "CASH RECEIVED")
        Dim payment = ManualVoucher("CASH PAYMENT", "TPTY1", 150D, "")
        Assert.Equal(("CR-" & Year & "-0001", "CP-" & Year & "-0001"), (receipt, payment))

        Dim daybook As New DaybookViewModel()
        ' Daybook 1 is the cash book. Its opening of -200 comes from the earlier voucher, which
        ' credited C1001 by 200.
        daybook.SelectedDaybookId = 1
        Assert.Equal(-200D, daybook.OpeningBalance)
        ' Sno restarts at 1 for each voucher, and each voucher has two lines.
        Assert.Equal({"1", "2", "1", "2"}, Column(daybook.TransactionsList, "Sno"))
        ' The receipt lists cash before the party and the payment lists the party before cash,
        ' matching the line order ManualVoucher sends.
        Assert.Equal({"C1001", "TPTY1", "TPTY1", "C1001"}, Column(daybook.TransactionsList, "AcCode"))
        ' The debits are 500 cash plus 150 party, which is 650, and the credits match.
        Assert.Equal((650D, 650D, True), (daybook.TotalDebit, daybook.TotalCredit, daybook.IsBalanced))
        ' The empty narration became "CASH PAYMENT - REF: ", and it is expected back without its
        ' trailing space.
        Assert.Equal("CASH PAYMENT - REF:", Column(daybook.TransactionsList, "Narration")(2))
        daybook.SearchText = receipt
        ' Searching by the receipt's number leaves its two lines, 500 on each side.
        Assert.Equal((2, 500D, 500D), (daybook.TotalRowsCount, daybook.TotalDebit, daybook.TotalCredit))

        ' The cash book (LoadCashBookStatement): every cash and bank account, the cash lines flagged.
        Dim cashBook = GarsaVia.DBHelper.ExecuteAccBookDataSet("STATEMENT", New Dictionary(Of String, Object) From {
            {"OpMode", "STATEMENT"}, {"FromDate", statement.FromDate.ToString("yyyy-MM-dd")}, {"ToDate", Today.ToString("yyyy-MM-dd")}, {"AcCode", ""}})
        ' The lines on cash or bank accounts carry 500 received (Dr) and 150 paid (Cr).
        Dim cashLines = cashBook.Tables(1).Select("IsCashBankAc = 1")
        Assert.Equal(-200D, Convert.ToDecimal(cashBook.Tables(0).Rows(0)("NetOpeningBalance")))
        Assert.Equal((500D, 150D), (cashLines.Sum(Function(r) CDec(r("Debit"))), cashLines.Sum(Function(r) CDec(r("Credit")))))
        ' There are two vouchers of two lines each in the period, and the earlier voucher falls
        ' before FromDate.
        Assert.Equal(4, cashBook.Tables(1).Rows.Count)

        statement.SelectedLedgerCode = "TPTY1"
        ' The party's opening is 1000 plus the 200 paid to it before the period, which is 1200.
        Assert.Equal(1200D, statement.OpeningBalance)
        ' The running balance after the 500 receipt is 1200 - 500 = 700, and the 150 payment
        ' brings it back to 850.
        Assert.Equal({"700.00", "850.00"}, statement.StatementView.Cast(Of DataRowView)().Select(Function(r) CDec(r("Balance")).ToString("0.00")))
        Assert.Equal({"CASH", "CASH"}, Column(statement.StatementView, "AccHead"))
        ' Both closing properties are expected to read 850 here.
        Assert.Equal((850D, 850D), (statement.ClosingBalance, statement.ClosingBalanceCredit))
    End Sub

    <Fact>
    Public Sub JournalVoucher_InTheJournalBook_UnbalancedRefused()
        Ledger("TEXP1", "TEST WAGES", "E5200", "GENERAL")
        ' A journal goes to the MAIN daybook, and this is the first of the JV series.
        Dim first = ManualVoucher("JOURNAL ENTRY", "TEXP1", 300D, "WAGES PROVISION")
        ' A number taken meanwhile is replaced by the next free one of the series.
        Dim second = Voucher("JOURNAL", 2, first, Today, "WAGES", ("TEXP1", 50D, 0D), ("C1001", 0D, 50D))
        ' Voucher returns the number actually saved. Callers must use that returned number, not
        ' the one they sent.
        Assert.Equal(("JV-" & Year & "-0001", "JV-" & Year & "-0002"), (first, second))

        ' A debit of 1000 against a credit of 900 is refused, and the message names the imbalance.
        Dim unbalanced = Assert.ThrowsAny(Of Exception)(Sub() Voucher("JOURNAL", 2, "JV-" & Year & "-0009", Today, "", ("TEXP1", 1000D, 0D), ("C1001", 0D, 900D)))
        Assert.Contains("not balanced", unbalanced.Message)

        ' LoadJournalEntries: the lines are the second result set.
        Dim book = GarsaVia.DBHelper.ExecuteAccBookDataSet("JOURNAL_BOOK", New Dictionary(Of String, Object) From {
            {"FromDate", FinancialYearHelper.GetCurFinYearStartDate().ToString("yyyy-MM-dd")}, {"ToDate", Today.ToString("yyyy-MM-dd")}})
        Dim lines = book.Tables(1).Rows.Cast(Of DataRow)()
        ' The lines come voucher by voucher, two for each voucher.
        Assert.Equal({first, first, second, second}, lines.Select(Function(r) r("VoucherNo").ToString()))
        ' The debits are 300 + 50 = 350, and so are the credits.
        Assert.Equal((350D, 350D), (lines.Sum(Function(r) CDec(r("Debit"))), lines.Sum(Function(r) CDec(r("Credit")))))
        ' The first line is the debit on TEXP1, so its head is that ledger's name.
        Assert.Equal("TEST WAGES", lines.First()("AccHead").ToString())
    End Sub

    <Fact>
    Public Sub CustomerReceipt_AllocatedFifoAcrossTwoBills()
        Ledger("TCUS1", "TEST CUSTOMER", "A1130", "CUSTOMER")
        Ledger("TSAL1", "TEST SALES", "I4110", "GENERAL")
        ' INV-901 is dated 20 days ago and INV-902 5 days ago. Together they make a due of 5000 +
        ' 3000 = 8000.
        SalesBill(901, "INV-901", 20, "TCUS1", 5000D)
        SalesBill(902, "INV-902", 5, "TCUS1", 3000D)
        Dim customers = GarsaVia.DBHelper.ExecuteAccVouchers("GET_CUSTOMERS_WITH_DUE")
        Assert.Equal(8000D, CDec(RowOf(customers.DefaultView, "AcCode", "TCUS1")("TotalDue")))

        ' OnCustomerChanged loads the bills oldest first; the received amount is spread over them.
        Dim vm = Uninitialized(Of CustomerReceiptFifoViewModel)()
        vm.OutstandingBills = New ObservableCollection(Of BillAllocationItem)(Bills("TCUS1"))
        vm.TotalCustomerDue = vm.OutstandingBills.Sum(Function(b) b.OutstandingAmount)
        ' 6500 clears the older INV-901 (5000) in full. The remaining 1500 goes to INV-902,
        ' leaving 8000 - 6500 = 1500 still due.
        vm.AmountReceived = 6500D
        Assert.Equal({5000D, 1500D}, vm.OutstandingBills.Select(Function(b) b.AllocatedAmount))
        Assert.Equal((6500D, 1500D), (vm.TotalAllocatedAmount, vm.RemainingCustomerDue))

        ' ExecuteSave: cash debited, the customer credited, the bills' allocations.
        Dim saved = GarsaVia.DBHelper.ExecuteAccVouchers("SAVE_VOUCHER", New Dictionary(Of String, Object) From {
            {"BranchId", 1}, {"DaybookId", 1}, {"VoucherNo", "BR-" & Year & "-0001"}, {"VoucherType", "RECEIPT"},
            {"VoucherDate", Today.ToString("yyyy-MM-dd")}, {"RefNo", ""}, {"RefDate", Today.ToString("yyyy-MM-dd")},
            {"Narration", "CUSTOMER RECEIPT"}, {"Amount", vm.AmountReceived}, {"CreatedBy", "ADMIN"},
            {"Details", New List(Of Object) From {Line("C1001", vm.AmountReceived, 0D), Line("TCUS1", 0D, vm.AmountReceived)}},
            {"Allocations", vm.OutstandingBills.Where(Function(b) b.AllocatedAmount > 0D).Select(Function(b) CObj(New Dictionary(Of String, Object) From {
                {"SalesId", b.SalesId}, {"BillInvoiceNo", b.BillInvoiceNo}, {"AllocatedAmount", b.AllocatedAmount}})).ToList()}})
        Assert.Equal("SUCCESS", Result(saved))

        ' INV-901 is fully settled, so it no longer appears among the outstanding bills. INV-902
        ' shows 3000 original, 1500 settled and 1500 outstanding.
        Dim left = Bills("TCUS1").Single()
        Assert.Equal(("INV-902", 3000D, 1500D, 1500D), (left.BillInvoiceNo, left.OriginalAmount, left.SettledAmount, left.OutstandingAmount))
    End Sub

    <Fact>
    Public Sub DailyExpense_PostedFromTheExpenseHeads()
        Ledger("TEXP1", "TEST RENT", "E5200", "GENERAL")
        Ledger("TPUR1", "TEST PURCHASE HEAD", "E5110", "GENERAL")
        ' A ledger under E5200 is offered as an expense head, while one under the purchase group
        ' E5110 is not.
        Dim heads = Column(GarsaVia.DBHelper.ExecuteAccVouchers("GET_EXPENSE_HEADS").DefaultView, "AcCode")
        Assert.Contains("TEXP1", heads)
        Assert.DoesNotContain("TPUR1", heads)

        ' ExecuteSave: the head debited, the cash / bank account paid from credited.
        Dim no = NextVoucherNo("CP")
        Voucher("PAYMENT", 1, no, Today, "TEST RENT PAID TO OWNER", ("TEXP1", 1200D, 0D), ("C1001", 0D, 1200D))
        Assert.Equal(("CP-" & Year & "-0001", "CP-" & Year & "-0002"), (no, NextVoucherNo("CP")))

        Dim statement As New LedgerReportViewModel()
        statement.SelectedLedgerCode = "TEXP1"
        ' The head has a single line, and its closing is the 1200 debit.
        Assert.Equal(("TEST RENT PAID TO OWNER", 1200D), (Column(statement.StatementView, "Narration").Single(), statement.ClosingBalance))
    End Sub

    <Fact>
    Public Sub CreditAndDebitNotes_PostTheirVouchers_AgainstTheInvoiceCategoryLedgers()
        Ledger("TCUS1", "TEST CUSTOMER", "A1130", "CUSTOMER")
        Ledger("TSUP1", "TEST SUPPLIER", "L2110", "SUPPLIER")
        Ledger("TSAL1", "TEST SALES", "I4110", "GENERAL")
        Ledger("TPUR1", "TEST PURCHASE", "E5110", "GENERAL")
        Ledger("TGST1", "TEST GST", "L2120", "GENERAL")
        ' Category 990 maps the sale and purchase accounts to the test ledgers. Invoices TS-1 and
        ' TP-1 carry that category, so notes against them post to TSAL1, TPUR1 and TGST1.
        Sql("INSERT INTO tbl_Categories (CategoryId, CategoryName, SaleIntraAcCode, SaleCgstAcCode, SaleSgstAcCode, PurIntraAcCode,
                 PurCgstAcCode, PurSgstAcCode) VALUES (990, 'TEST NOTES', 'TSAL1', 'TGST1', 'TGST1', 'TPUR1', 'TGST1', 'TGST1');
             INSERT INTO tbl_Sales (BillInvoiceNo, BillDate, BillCategory, CustomerId) VALUES ('TS-1', CURDATE(), 'TEST NOTES', 'TCUS1');
             INSERT INTO tbl_Purchase_Master (BillInvoiceNo, BillDate, BillCategory, SupplierId, DocType)
             VALUES ('TP-1', CURDATE(), 'TEST NOTES', 'TSUP1', 'PURCHASE');")
        ' NoteEntryViewModel.ExecuteSaveNote's payload: a sales return credits the customer, a purchase return debits the supplier.
        Assert.NotEqual(DBNull.Value, Note("SALES_CREDIT", "TCUS1", "TS-1", 1000D, 30D)("VoucherId"))
        Assert.NotEqual(DBNull.Value, Note("PURCHASE_DEBIT", "TSUP1", "TP-1", 2000D, 60D)("VoucherId"))

        Dim statement As New LedgerReportViewModel()
        statement.SelectedLedgerCode = "TCUS1"
        ' The customer is credited with the taxable 1000 plus 30 GST, which is 1030, and credits
        ' read as negative.
        Assert.Equal((-1030D, 1030D), (statement.ClosingBalance, statement.TotalCredit))
        statement.SelectedLedgerCode = "TSUP1"
        ' The supplier is debited with 2000 plus 60 GST, which is 2060.
        Assert.Equal((2060D, 2060D), (statement.ClosingBalance, statement.TotalDebit))
        Dim closing = New ClosingBalanceViewModel().AccountsList.ToDictionary(Function(r) r.AcCode, Function(r) r.ClosingBalance)
        ' TSAL1 takes the 1000 return as a debit and TPUR1 the 2000 as a credit. TGST1 nets the 30
        ' debited on the sales side against the 60 credited on the purchase side, which gives -30.
        Assert.Equal({-1030D, 2060D, 1000D, -2000D, -30D}, {"TCUS1", "TSUP1", "TSAL1", "TPUR1", "TGST1"}.Select(Function(c) closing(c)))
    End Sub

    <Fact>
    Public Sub BalanceSheet_DuesOverdueAndOnTime()
        Ledger("TCUS1", "TEST CUSTOMER", "A1130", "CUSTOMER", creditDays:=10)
        Ledger("TSAL1", "TEST SALES", "I4110", "GENERAL")
        SalesBill(901, "INV-901", 30, "TCUS1", 5000D)
        SalesBill(902, "INV-902", 0, "TCUS1", 3000D)
        Voucher("RECEIPT", 1, "CR-" & Year & "-0001", Today, "", ("C1001", 1000D, 0D), ("TCUS1", 0D, 1000D))
        ' The 1000 receipt is tied to INV-901 directly, taking the VoucherId of the only RECEIPT
        ' voucher.
        Sql("INSERT INTO tbl_Acc_Bill_Allocations (VoucherId, SalesId, BillInvoiceNo, AllocatedAmount)
             SELECT VoucherId, 901, 'INV-901', 1000 FROM tbl_Acc_Vouchers WHERE VoucherType = 'RECEIPT';")

        Dim vm As New BalanceSheetReportViewModel()
        ' The range reaches back 60 days, so the 30-day-old bill is included.
        vm.FromDate = Today.AddDays(-60)
        Assert.Equal({"INV-901", "INV-902"}, Column(vm.BalanceSheetList, "BillInvoiceNo"))
        ' INV-901 is left with 5000 - 1000 = 4000 and is overdue, since 30 days is past the 10
        ' credit days. INV-902 is today's 3000 and is on time. The total is 7000.
        Assert.Equal((2, 7000D, 1, 4000D, 3000D), (vm.TotalCount, vm.TotalAmount, vm.OverdueCount, vm.OverdueAmount, vm.OnTimeAmount))
        vm.OverdueFilter = "OVERDUE"
        Assert.Equal({"INV-901"}, Column(vm.BalanceSheetList, "BillInvoiceNo"))
    End Sub

    <Fact>
    Public Sub LedgerGstDetails_FetchedFromTheStandIn()
        Const gstin As String = "32AABCG1234M1ZX"
        ' Two ledgers already hold the GSTIN: one at the principal place of business, one elsewhere.
        Ledger("TSUP3", "GOLDLINE TRICHY", "L2110", "SUPPLIER", gstin:=gstin)
        Ledger("TSUP4", "GOLDLINE THRISSUR", "L2110", "SUPPLIER", gstin:=gstin)
        Sql("UPDATE tbl_Acc_Ledgers SET Address1 = 'NH BYPASS', Post = 'TRICHY', Pin = '620001' WHERE AcCode = 'TSUP3';
             UPDATE tbl_Acc_Ledgers SET Address1 = '14/220, SWARNA TOWERS, 2ND FLOOR', Pin = '680001' WHERE AcCode = 'TSUP4';")

        Using api = StandIn.Server("GstinLookupApi", "--username", "U1", "--password", "P1", "--client-id", "C1", "--client-secret", "S1")
            GstinSettings(api.Url)
            ' ExecuteFetchGstDetails: the lookup, then the stored ledgers' other places of business.
            Dim result = GstinLookupService.FetchGstinDetailsAsync(gstin.ToLower()).GetAwaiter().GetResult()
            Assert.True(result.IsSuccess, result.ErrorMessage)
            Assert.Equal(("GOLDLINE ORNAMENTS PRIVATE LIMITED", "GOLDLINE ORNAMENTS", "Active", "AABCG1234M", "32"),
                         (result.LegalName, result.TradeName, result.Status, result.Pan, result.StateCode))
            ' The principal address comes from the service in its own casing, not from the
            ' uppercase ledger rows.
            Assert.Equal(("14/220, Swarna Towers, 2nd Floor", "Thrissur", "680001"), (result.AddressLine1, result.City, result.PinCode))
            Assert.Equal({"Thrissur", "Kochi", "Kozhikode"}, result.Branches.Select(Function(b) b.City))
            GstinLookupService.AppendExistingDatabaseLedgerBranches(gstin, "", result.Branches)
            ' TSUP4's address and PIN match the principal place, so it adds nothing. TSUP3 in
            ' TRICHY is appended as a fourth branch.
            Assert.Equal({"Thrissur", "Kochi", "Kozhikode", "TRICHY"}, result.Branches.Select(Function(b) b.City))
            ' The appended branch takes the ledger's name as its trade name and the ledger's PIN.
            Assert.Equal(("GOLDLINE TRICHY", "620001"), (result.Branches(3).TradeName, result.Branches(3).PinCode))
        End Using
    End Sub

    ' ---- helpers -----------------------------------------------------------------------------

    ''' <summary>GstinSettingsViewModel's save: the API account and the server it is reached at.</summary>
    Private Shared Sub GstinSettings(url As String)
        GarsaVia.DBHelper.ExecuteSettingsAdvancedNonQuery("GSTIN", "SAVE", New Dictionary(Of String, Object) From {
            {"ClientId", "C1"}, {"ClientSecret", "S1"}, {"Gstin", ""}, {"Username", "U1"}, {"Password", "P1"}, {"AuthKey", ""},
            {"IsSandbox", 1}, {"EnableLiveLookup", 1}, {"ApiBaseUrl", url}})
    End Sub


    ''' <summary>AccountGroupsViewModel.SaveGroup's payload; the Status answered.</summary>
    Private Shared Function Group(gid As String, name As String, parent As String) As String
        ' Every group is saved as an active EXPENSE / DEBIT group. Only the answered Status is
        ' returned.
        Return Result(GarsaVia.DBHelper.ExecuteAccGroups("SAVE_GROUP", New With {.Gid = gid, .Gname = name, .ParentId = parent,
            .Category = "EXPENSE", .Nature = "DEBIT", .AffectProfit = 1, .AllowSubGroups = 1, .IsSystemGroup = 0, .Description = "",
            .SortOrder = 0, .IsActive = 1}))
    End Function

    ''' <summary>AccountLedgerViewModel.SaveLedger's payload.</summary>
    Private Shared Sub Ledger(code As String, name As String, gid As String, type As String, Optional creditDays As Integer = 0,
                              Optional gstin As String = "", Optional openingDr As Decimal = 0D)
        ' CreditDays and CreditPeriod both take creditDays. Saving with an existing code
        ' overwrites that ledger.
        GarsaVia.DBHelper.ExecuteAccLedger("SAVE", New Dictionary(Of String, Object) From {
            {"AcCode", code}, {"AcName", name}, {"Gid", gid}, {"TradeName", ""}, {"LegalName", ""}, {"RegistrationStatus", ""},
            {"TaxpayerType", ""}, {"Constitution", ""}, {"OpeningDr", openingDr}, {"OpeningCr", 0D}, {"CreditDays", creditDays},
            {"CreditPeriod", creditDays}, {"CreditLimit", 0D}, {"Mobile", ""}, {"Email", ""}, {"GSTIN", gstin}, {"PAN", ""},
            {"Address1", ""}, {"Address2", ""}, {"Address3", ""}, {"Post", ""}, {"Pin", ""}, {"District", ""}, {"State", ""},
            {"StateCode", ""}, {"LedgerType", type}, {"IsActive", 1}, {"TdsThreshold", 0D}, {"TdsPercent", 0D},
            {"PassbookImage", ""}, {"IdProofImage", ""}})
    End Sub

    ''' <summary>
    ''' ManualVoucherEntryWindow: the next number of the mode's series, the mode's daybook (CASH, or
    ''' MAIN for a journal), the party against the daybook's linked account (C1001 when it has none).
    ''' </summary>
    Private Shared Function ManualVoucher(mode As String, party As String, amount As Decimal, narration As String) As String
        ' The mode decides everything here. A mode containing JOURNAL uses the first MAIN daybook
        ' and the JV series. "CASH RECEIPT" maps to CR and "CASH PAYMENT" to CP, both using the
        ' first CASH daybook.
        Dim books = GarsaVia.DBHelper.ExecuteAccVouchersDataSet("GET_DAYBOOKS_AND_LEDGERS").Tables(0)
        Dim book = books.Select(If(mode.Contains("JOURNAL"), "DaybookType = 'MAIN'", "DaybookType = 'CASH'"))(0)
        Dim linked = If(book("LinkedAcCode").ToString() = "", "C1001", book("LinkedAcCode").ToString())
        ' Any mode other than the two cash modes gets the JV prefix.
        Dim prefix = If(mode = "CASH RECEIPT", "CR", If(mode = "CASH PAYMENT", "CP", "JV"))
        Dim type = If(mode.Contains("RECEIPT"), "RECEIPT", If(mode.Contains("JOURNAL"), "JOURNAL", "PAYMENT"))
        ' This gives the "CASH PAYMENT - REF: " narration checked in the day book.
        If narration = "" Then narration = $"{mode} - REF: "
        ' A receipt debits the linked account and credits the party. Payments and journals do the
        ' reverse, debiting the party and crediting the linked account.
        If type = "RECEIPT" Then
            Return Voucher(type, CInt(book("DaybookId")), NextVoucherNo(prefix), Today, narration, (linked, amount, 0D), (party, 0D, amount))
        End If
        Return Voucher(type, CInt(book("DaybookId")), NextVoucherNo(prefix), Today, narration, (party, amount, 0D), (linked, 0D, amount))
    End Function

    Private Shared Function NextVoucherNo(prefix As String) As String
        ' Reads the series' next number for the prefix and this Year.
        Return GarsaVia.DBHelper.ExecuteAccVouchers("GET_NEXT_VOUCHER_NO", New Dictionary(Of String, Object) From {
            {"Prefix", prefix}, {"Year", Year}}).Rows(0)("NextVoucherNo").ToString()
    End Function

    ''' <summary>SAVE_VOUCHER as the voucher screens send it; the voucher number saved.</summary>
    Private Shared Function Voucher(type As String, daybookId As Integer, no As String, day As Date, narration As String,
                                    ParamArray lines As (AcCode As String, Dr As Decimal, Cr As Decimal)()) As String
        ' The payload has no BranchId. Amount is the sum of the debits, and every line repeats the
        ' voucher's narration.
        Dim dt = GarsaVia.DBHelper.ExecuteAccVouchers("SAVE_VOUCHER", New Dictionary(Of String, Object) From {
            {"DaybookId", daybookId}, {"VoucherNo", no}, {"VoucherType", type}, {"VoucherDate", day.ToString("yyyy-MM-dd")},
            {"RefNo", ""}, {"RefDate", day.ToString("yyyy-MM-dd")}, {"Narration", narration}, {"Amount", lines.Sum(Function(l) l.Dr)},
            {"Details", lines.Select(Function(l) Line(l.AcCode, l.Dr, l.Cr, narration)).ToList()}})
        Return dt.Rows(0)("VoucherNo").ToString()
    End Function

    ''' <summary>
    ''' Used without a narration by the customer receipt.
    ''' </summary>
    Private Shared Function Line(acCode As String, dr As Decimal, cr As Decimal, Optional narration As String = "") As Object
        Return New Dictionary(Of String, Object) From {{"AcCode", acCode}, {"DrAmount", dr}, {"CrAmount", cr}, {"Narration", narration}}
    End Function

    ''' <summary>A sale's posting (accounts.sql): the SALES voucher of the SalesId, the customer debited.</summary>
    Private Shared Sub SalesBill(salesId As Integer, billNo As String, daysAgo As Integer, customer As String, amount As Decimal)
        ' The values are put straight into the SQL text. The voucher goes to daybook 3, marked
        ' with SourceType SALES and SourceId salesId. Its lines debit the customer and credit
        ' TSAL1, so that ledger must be created first.
        Sql($"INSERT INTO tbl_Acc_Vouchers (BranchId, DaybookId, VoucherNo, VoucherType, VoucherDate, RefNo, Amount, SourceType, SourceId)
              VALUES (1, 3, '{billNo}', 'SALES', CURDATE() - INTERVAL {daysAgo} DAY, '{billNo}', {amount}, 'SALES', {salesId});
              INSERT INTO tbl_Acc_Voucher_Lines (VoucherId, `LineNo`, AcCode, DrAmount, CrAmount)
              VALUES (LAST_INSERT_ID(), 1, '{customer}', {amount}, 0), (LAST_INSERT_ID(), 2, 'TSAL1', 0, {amount});")
    End Sub

    ''' <summary>SAVE_NOTE as NoteEntryViewModel sends it, one line, the tax split CGST / SGST; the answer row.</summary>
    Private Shared Function Note(category As String, party As String, invoice As String, taxable As Decimal, gst As Decimal) As DataRow
        ' GST is split in half, so 30 becomes 15 CGST plus 15 SGST, and TotalAmount is taxable
        ' plus GST. The note number is left empty for the save to assign.
        Return GarsaVia.DBHelper.ExecuteCDNotes("SAVE_NOTE", New With {.OpMode = "SAVE_NOTE", .BranchId = 1, .NoteNo = "",
            .NoteDate = Today.ToString("yyyy-MM-dd"), .NoteCategory = category, .AdjustmentType = "GOODS_RETURN", .PartyType = "",
            .PartyName = party, .PartyAcCode = party, .OriginalInvoiceNo = invoice, .OriginalInvoiceDate = Today.ToString("yyyy-MM-dd"),
            .Reason = "RETURN", .TotGrwt = 0D, .TotNetwt = 0D, .TaxableAmount = taxable, .CgstAmount = gst / 2, .SgstAmount = gst / 2,
            .IgstAmount = 0D, .TotalAmount = taxable + gst, .Remarks = "", .IsGoodsReturn = 0, .Items = New List(Of Object) From {
                New With {.ItemDescription = "RING", .Category = "TEST NOTES", .TaxableValue = taxable, .GstRate = 3D,
                          .CgstAmount = gst / 2, .SgstAmount = gst / 2, .IgstAmount = 0D, .TotalAmount = taxable + gst}}}).Rows(0)
    End Function

    ''' <summary>The customer receipt's bills as OnCustomerChanged builds them.</summary>
    Private Shared Function Bills(customer As String) As List(Of BillAllocationItem)
        Dim dt = GarsaVia.DBHelper.ExecuteAccVouchers("GET_CUSTOMER_OUTSTANDING_BILLS", New Dictionary(Of String, Object) From {{"CustomerId", customer}})
        ' SlNo counts from 1 in row order, and RemainingBalance starts equal to the outstanding
        ' amount.
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r, i) New BillAllocationItem With {
            .SlNo = i + 1, .SalesId = Convert.ToInt64(r("SalesId")), .BillInvoiceNo = r("BillInvoiceNo").ToString(),
            .BillDate = r("BillDate").ToString(), .OriginalAmount = CDec(r("OriginalAmount")), .SettledAmount = CDec(r("SettledAmount")),
            .OutstandingAmount = CDec(r("OutstandingAmount")), .RemainingBalance = CDec(r("OutstandingAmount"))}).ToList()
    End Function

    Private Shared Function Result(dt As DataTable) As String
        ' Reads the Status column of the first answer row.
        Return dt.Rows(0)("Status").ToString()
    End Function

    Private Shared Sub Sql(text As String)
        ' Runs a multi-statement text on the test company's database in a connection opened and
        ' disposed for this call.
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            Call New MySqlCommand(text, cn).ExecuteNonQuery()
        End Using
    End Sub

End Class

Imports System.IO
Imports JewelleryErp
Imports MySql.Data.MySqlClient

''' <summary>
''' Issue and receipt, refining, credit / debit notes, register transfer, stock register and the
''' issue / receipt / stock reports, through the view models and services the screens drive. Where a
''' view-model method ends in a message box or touches another WPF type, the test runs it up to that
''' point (the work before it is done) or goes through the service beneath it.
''' </summary>
<Collection("Database")>
Public Class IssueTests

    Private Const Company As String = "erp_test_issue"

    Public Sub New()
        DatabaseFixture.Prepare(Company, "issue_data.sql")
    End Sub

    <Fact>
    Public Sub IssueSaved_PulledIntoReceipt_ClearsPending_BothReported()
        Dim issue = IssueWithRow("FOR JOB WORK", "G1001")
        Assert.Equal((10D, 9.5D), (issue.IssueRows(0).Grwt, issue.IssueRows(0).Ntwt))
        Dim saved = SaveIssue(issue)
        Assert.True(saved.ok, saved.sData)
        Dim plain = IssueWithRow("FOR JOB WORK", "")
        plain.IssueRows(0).Grwt = 4D
        Dim second = SaveIssue(plain)
        Assert.True(second.ok, second.sData)

        ' The receipt screen's header and Save button: the party lists its pending vouchers; each is
        ' received in turn under the number the screen offers.
        Dim offered As New List(Of String)
        For Each voucher In {saved.sData, second.sData}
            Dim receipt As New ReceiptEntryViewModel()
            receipt.SelectedSupplier = receipt.SuppliersList.Single(Function(s) s.AcCode = "K001")
            receipt.SelectedIssueVoucher = receipt.PendingIssueVouchers.Single(Function(p) p.DocumentNo = voucher)
            offered.Add(receipt.ReceiptNo)
            Assert.True(UntilWpf(Sub() receipt.SaveCommand.Execute(Nothing)))
        Next

        Dim again As New ReceiptEntryViewModel()
        again.SelectedSupplier = again.SuppliersList.Single(Function(s) s.AcCode = "K001")
        Assert.Empty(again.PendingIssueVouchers)

        Dim issues As New IssueReportViewModel()
        Assert.Equal({saved.sData, second.sData}, Column(issues.SalesList, "BillInvoiceNo").OrderBy(Function(n) n))
        Dim receipts = Partly(Of ReceiptReportViewModel)()
        receipts.LoadReceipts()
        Assert.Equal(offered.OrderBy(Function(n) n), Column(receipts.ReceiptsList, "ReceiptNo").OrderBy(Function(n) n))
        Assert.Equal(14D, receipts.TotalGrossWt)
    End Sub

    <Fact>
    Public Sub IssueEdit_RecalledAndResavedUnderItsNumber()
        Dim saved = SaveIssue(IssueWithRow("FOR JOB WORK", "G1001"))
        ' LoadTransactionForEdit touches the dispatcher; its recall is read as the method sends it.
        Dim ds = GarsaVia.DBHelper.ExecuteIssueGeneralDataSet("GET_TRANSACTION_FOR_EDIT", New With {.InvoiceNo = saved.sData, .Id = 0L})
        Dim head = ds.Tables(0).Rows(0)
        Assert.Equal(("ISSUE", "K001", "FOR JOB WORK"), (head("TransType").ToString(), head("SupplierId").ToString(), head("Purpose").ToString()))
        Assert.Equal(("G1001", "GOLD ORNAMENTS"), (ds.Tables(1).Rows(0)("Barcode").ToString(), ds.Tables(1).Rows(0)("Item").ToString()))

        ' The recalled voucher saved again with a plain 4 g row in place of the tag.
        Dim edit = IssueWithRow("FOR JOB WORK", "")
        SetField(edit, "_editingIssueId", Convert.ToInt64(head("IssueId")))
        edit.BillInvoiceNo = saved.sData
        edit.IssueRows(0).Grwt = 4D
        Dim again = SaveIssue(edit)
        Assert.Equal((True, saved.sData), (again.ok, again.sData))
        Assert.Equal(4D, Convert.ToDecimal(Scalar("SELECT SUM(Grwt) FROM tbl_Issue_Details")))
        Assert.Equal("IN_STOCK", Scalar("SELECT Status FROM tbl_Barcode_Stock WHERE Barcode = 'G1001'"))
    End Sub

    <Fact>
    Public Sub IssueServices_SavedWithTheVoucher()
        ' The service window is for a diamond row.
        Dim issue = IssueWithRow("FOR JOB WORK", "D1001", "DIAMOND JEWELLERY")
        ' OpenServiceModalCommand leaves a blank service row for the modal's grid.
        issue.ServiceRows.Clear()
        CallPrivate(issue, "EnsureEmptyServiceRow")
        Dim svc = issue.ServiceRows.Single()
        svc.Service = "HALLMARKING"
        svc.Value = 100D
        issue.ShippingName = "RAVI KARIGAR"
        Dim saved = SaveIssue(issue)
        Assert.True(saved.ok, saved.sData)
        Assert.Equal("HALLMARKING", Scalar("SELECT ServiceName FROM tbl_Issue_Services"))
        Assert.Equal("RAVI KARIGAR", Scalar("SELECT ShippingName FROM tbl_Issue_Header"))
    End Sub

    <Fact>
    Public Sub ReceiptEdit_RecallsItsRows()
        Dim saved = SaveIssue(IssueWithRow("FOR JOB WORK", "G1001"))
        ' Received in two rows through the summary grid (F9 adds the second) and the Save button.
        Dim receipt = PulledReceipt()
        Dim receiptNo = receipt.ReceiptNo
        receipt.SummaryRows(0).Grwt = 6D
        receipt.AddRowCommand.Execute(Nothing)
        receipt.SummaryRows(1).Grwt = 4D
        UntilWpf(Sub() receipt.SaveCommand.Execute(Nothing))
        Assert.Equal(receipt.SummaryRows.Sum(Function(r) r.Pure), Convert.ToDecimal(Scalar("SELECT SUM(Pure) FROM tbl_Receipt_Details")))

        Dim edit As New ReceiptEntryViewModel()
        edit.LoadTransactionForEdit(receiptNo)
        Assert.Equal((receiptNo, saved.sData), (edit.ReceiptNo, edit.IssueVoucherNo))
        Assert.Equal({6D, 4D}, edit.SummaryRows.Select(Function(r) r.Grwt))
        ' Saved again in place, the receipt still clears the voucher (a new receipt is not offered it).
        UntilWpf(Sub() edit.SaveCommand.Execute(Nothing))
        Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM tbl_Receipt_Header")))
        Dim fresh As New ReceiptEntryViewModel()
        fresh.LoadPendingIssueVouchers()
        Assert.Empty(fresh.PendingIssueVouchers)
    End Sub

    <Fact>
    Public Sub Reports_DeleteIssueAndReceipt()
        Dim saved = SaveIssue(IssueWithRow("FOR JOB WORK", "G1001"))
        UntilWpf(AddressOf PulledReceipt().SaveEntry)

        ' The delete actions confirm in a window first; they send these payloads.
        Dim issues As New IssueReportViewModel()
        Dim row = issues.SalesList(0)
        Dim refused = GarsaVia.DBHelper.ExecutePurchaseReports("ISSUE_DELETE", New With {.SalesId = row("SalesId"), .IssueId = row("SalesId"), .BillInvoiceNo = saved.sData})
        Assert.Equal("ERROR", refused.Rows(0)("Status").ToString())

        Dim receipts = Partly(Of ReceiptReportViewModel)()
        receipts.LoadReceipts()
        GarsaVia.DBHelper.ExecutePurchaseReports("RECEIPT_DELETE", CObj(New With {.ReceiptId = receipts.ReceiptsList(0)("ReceiptID")}))
        Dim deleted = GarsaVia.DBHelper.ExecutePurchaseReports("ISSUE_DELETE", New With {.SalesId = row("SalesId"), .IssueId = row("SalesId"), .BillInvoiceNo = saved.sData})
        Assert.Equal("SUCCESS", deleted.Rows(0)("Status").ToString())
        issues.LoadSales()
        receipts.LoadReceipts()
        Assert.Equal((0, 0), (issues.TotalCount, receipts.TotalCount))
        Assert.Equal("IN_STOCK", Scalar("SELECT Status FROM tbl_Barcode_Stock WHERE Barcode = 'G1001'"))
    End Sub

    <Fact>
    Public Sub IssueVoucherPrint_CarriesRowsPastTheItemBlockToASecondPage()
        ' GenerateAndPrintIssueInvoice's delivery challan (its print data built beneath the WPF
        ' parts) for a voucher of thirteen rows: the item block holds twelve, so the thirteenth goes
        ' on a second page, with the totals drawn once after it instead of over the rows.
        Dim hdr As New SalesHeaderData With {.BranchId = 1, .CustomerName = "RAVI KARIGAR", .BillNo = "ISS/13", .TranNo = "", .DocumentTitle = "Delivery Challan"}
        Dim rows = Enumerable.Range(1, 13).Select(Function(i) New SalesRowData With {.Name = "GOLD ORNAMENTS", .Hsn = "7113", .GrsWt = 1D, .NetWt = 1D}).ToList()
        Dim pdf = Path.Combine(Path.GetTempPath(), "IssueInvoice_ISS_13.pdf")
        Dim template = TemplateResolver.ResolveTemplate(hdr.BranchId, "DELIVERY_CHALLAN")
        Assert.IsType(Of Selnelio_IssVoc_Tmpl)(template)
        SalesTests.WithWindowsFonts(Sub() Assert.True(template.GeneratePdf(pdf, New InvoicePrintData With {.OriginalSalesHeader = hdr, .OriginalSalesRows = rows})))
        Dim text = SalesTests.PdfStrings(pdf)
        Assert.Equal((2, 1, "13.000"), (New iTextSharp.text.pdf.PdfReader(pdf).NumberOfPages, text.FindAll(Function(t) t = "TOTAL").Count, text(text.IndexOf("TOTAL") + 1)))
    End Sub

    <Fact>
    Public Sub Note_AgainstASavedInvoice()
        Dim sale = IssueWithRow("FOR SALE", "G1001")
        sale.TaxableValue = 60000D
        sale.NetAmount = 61800D
        sale.IssueRows(0).Rate = 6000D
        Dim saved = SaveIssue(sale)
        Assert.True(saved.ok, saved.sData)

        ' The note screen as its view drives it: category, search, the invoice chosen from the grid,
        ' a returned line, the reason, Save (its closing message box is WPF).
        Dim note = SalesNoteOn(saved.sData)
        Assert.Equal((saved.sData, "CUSTOMER"), (note.OriginalInvoiceNo, note.SelectedPartyType))
        note.InvoiceItems.Single().ReturnQty = 1D
        Assert.True(note.GrandTotal > 0D)
        note.SelectedReason = note.ReasonsList(0)
        Assert.True(UntilWpf(Sub() note.SaveNoteCommand.Execute(Nothing)))

        note.SearchInvoicesCommand.Execute(Nothing)
        Assert.Equal(note.GrandTotal, note.InvoicesList.Single().AdjustedAmount)
        ' The note's voucher credits the party's ledger statement.
        Dim statement As New LedgerReportViewModel()
        statement.SelectedLedgerCode = note.SelectedPartyAcCode
        Assert.Equal(note.GrandTotal, statement.TotalCredit)
    End Sub

    <Fact>
    Public Sub Note_GoodsReturnOfOnePieceOfALine_CreditsThatPiece()
        ' A line of two pieces (24.200 g, making 2000, stone charge 1800); one of them (12.100 g,
        ' making 1000, stone charge 900) comes back.
        Dim sale = IssueWithRow("FOR SALE", "G1001")
        Dim line = sale.IssueRows(0)
        line.Unit = 2 : line.Grwt = 24.2D : line.Stwt = 0D : line.Rate = 6000D : line.Mchg = 2000D : line.Schg = 1800D
        Dim saved = SaveIssue(sale)
        Assert.True(saved.ok, saved.sData)

        Dim note = SalesNoteOn(saved.sData)
        Dim row = note.InvoiceItems.Single()
        row.ReturnQty = 1D : row.Grwt = 12.1D : row.Mchg = 1000D : row.Schg = 900D
        Assert.True(UntilWpf(Sub() note.SaveNoteCommand.Execute(Nothing)))
        ' 12.100 x 6000 + 1000 + 900 = 74500.00 and 3% GST: 76735.00, half the line's 153470.00.
        note.SearchInvoicesCommand.Execute(Nothing)
        Assert.Equal(76735D, note.InvoicesList.Single().AdjustedAmount)
        ' The members typed above are editable cells of the view's item grid.
        Dim editable = Xml.Linq.XDocument.Load(Path.Combine(DatabaseFixture.RepoRoot, "003_JewelleryErp", "src", "NoteEntryView.xaml")).
            Descendants().Single(Function(e) e.Attributes().Any(Function(a) a.Name.LocalName = "Name" AndAlso a.Value = "ItemsGrid")).
            Descendants().Where(Function(e) e.Name.LocalName = "DataGridTextColumn" AndAlso e.Attribute("IsReadOnly") Is Nothing).
            Select(Function(e) Text.RegularExpressions.Regex.Match(e.Attribute("Binding").Value, "\{Binding (\w+)").Groups(1).Value)
        Assert.Subset(editable.ToHashSet(), {"ReturnQty", "Grwt", "Mchg", "Schg"}.ToHashSet())
    End Sub

    <Fact>
    Public Sub Note_GoodsReturnOfADiamondLine_TakesStoneWeightAsCarats()
        ' A pair in a diamond category: 10.000 g less 2.50 ct of stones and 1.00 ct of diamonds is
        ' 9.300 g; at 7150 with making 1500 and diamond charge 30000 the line is 97995.00.
        Dim sale = IssueWithRow("FOR SALE", "D1001", "DIAMOND JEWELLERY")
        Dim line = sale.IssueRows(0)
        line.Unit = 2 : line.Grwt = 10D : line.Stwt = 2.5D : line.Dct = 1D : line.Rate = 7150D : line.Mchg = 1500D : line.Dchg = 30000D
        Dim saved = SaveIssue(sale)
        Assert.True(saved.ok, saved.sData)

        Dim note = SalesNoteOn(saved.sData)
        Dim row = note.InvoiceItems.Single()
        ' One piece typed is priced as the sale prices it: 4.650 g, half the line.
        row.ReturnQty = 1D : row.Grwt = 5D : row.Stwt = 1.25D : row.Dct = 0.5D : row.Mchg = 750D : row.Dchg = 15000D
        Assert.Equal((4.65D, 48997.5D), (row.Netwt, row.TaxableValue))

        ' Loaded whole, the line comes back at the invoice's net weight, to stock and the register.
        note.SelectedInvoice = Nothing
        note.SelectedInvoice = note.InvoicesList.Single()
        Assert.Equal((9.3D, 97995D), (note.InvoiceItems.Single().Netwt, note.InvoiceItems.Single().TaxableValue))
        note.SelectedReason = note.ReasonsList(0)
        Assert.True(UntilWpf(Sub() note.SaveNoteCommand.Execute(Nothing)))
        Assert.Equal("9.300 9.300", Scalar("SELECT CONCAT_WS(' ', (SELECT Netwt FROM tbl_CD_Note_Items), (SELECT InNtwt FROM tbl_Stock_Movements WHERE DocType = 'NOTE'))"))
    End Sub

    <Fact>
    Public Sub Note_ValueDifferenceOnAnIgstInvoice_IsIgstOnly()
        ' A sale to a party of another state carries IGST; the category names its interstate ledgers.
        Sql("UPDATE tbl_Categories SET SaleInterAcCode = 'SINTER', SaleIgstAcCode = 'OIGST' WHERE CategoryId = 1")
        Dim sale = IssueWithRow("FOR SALE", "G1001")
        sale.IssueRows(0).Rate = 6000D
        sale.IsLocalSupplier = False
        sale.IGSTAmount = 1710D
        Dim saved = SaveIssue(sale)

        ' A sales debit note for a rate 100 higher on the 9.5 g line.
        Dim note = SalesNoteOn(saved.sData, debit:=True)
        note.IsValueDifference = True
        note.InvoiceItems.Single().NewRate = 6100D
        note.SelectedReason = note.ReasonsList(0)
        Assert.True(UntilWpf(Sub() note.SaveNoteCommand.Execute(Nothing)))
        Assert.Equal((0D, 0D, 28.5D), (note.CgstAmount, note.SgstAmount, note.IgstAmount))
        Assert.Equal("K001 978.50 0.00; SINTER 0.00 950.00; OIGST 0.00 28.50", Scalar(
            "SELECT GROUP_CONCAT(l.AcCode, ' ', l.DrAmount, ' ', l.CrAmount ORDER BY l.`LineNo` SEPARATOR '; ') " &
            "FROM tbl_Acc_Voucher_Lines l JOIN tbl_Acc_Vouchers v ON v.VoucherId = l.VoucherId " &
            "WHERE v.SourceType = 'NOTE' AND v.SourceId = (SELECT NoteId FROM tbl_CD_Notes)"))
    End Sub

    <Fact>
    Public Sub ChallanFromTheSalesScreen_IsAnIssue_SaleFromTheIssueScreen_IsASale()
        ' The Sales screen's save (SaveEntry hands the payload and the scanned row to ViewModelSales)
        ' with a purpose that is not a sale: the receipt pulls the challan and the issue report lists it.
        ' The receipt's parties come through DataCache, which another test class may have filled.
        DataCache.Clear()
        Dim entry = Partly(Of SalesEntryViewModel)()
        SetField(entry, "_billCategory", "GOLD ORNAMENTS")
        entry.SelectedIssueType = entry.IssueTypesList.First(Function(t) t.IssueTypeName = "OUTWARD")
        entry.SelectedPurpose = entry.PurposesList.Single(Function(p) p.PurposeName = "FOR APPROVAL")
        entry.SelectedSupplier = entry.SuppliersList.Single(Function(s) s.AcCode = "S001")
        Dim row As New SalesRowViewModel(entry) With {.SlNo = 1}
        entry.IssueRows.Add(row)
        row.Barcode = "G1001"
        Using conn As New MySqlConnection(DataCache.ConnectionString)
            conn.Open()
            Dim save As New ViewModelSales(conn) With {.Header = entry.SalesPayload({row}.ToList(), False)}
            save.SalesItemsList.Add(New SalesItems(save) With {
                .Barcode = row.Barcode, .Unit = row.Unit, .Grwt = row.Grwt, .Ntwt = row.Ntwt, .TableName = "ISSUE_ITEMS"})
            Assert.True(save.Save(save.SalesItemsList, entry.IssueId, "MANUAL"))
        End Using
        Dim receipt As New ReceiptEntryViewModel()
        receipt.SelectedSupplier = receipt.SuppliersList.Single(Function(s) s.AcCode = "S001")
        Dim challan = receipt.PendingIssueVouchers.Single()
        Assert.Equal(10D, challan.TotalGrossWt)
        Assert.Equal({challan.DocumentNo}, Column(New IssueReportViewModel().SalesList, "BillInvoiceNo"))

        ' The Issue screen's save with a purpose of nature SALE: a sales invoice, in the sales report.
        Dim sale = SaveIssue(IssueWithRow("FOR SALE", "D1001", "DIAMOND JEWELLERY"))
        Assert.True(sale.ok, sale.sData)
        Assert.Equal({sale.sData}, Column(New SalesReportViewModel().SalesList, "BillInvoiceNo"))
        Assert.Equal({challan.DocumentNo}, Column(New IssueReportViewModel().SalesList, "BillInvoiceNo"))
    End Sub

    <Fact>
    Public Sub Transfer_SavedThenCancelled_RegistersBackWhereTheyWere()
        Opening(1, 100D)
        Dim before = Balances()
        Dim repo As New RegisterTransferRepository()
        Assert.Equal({"GOLD REGISTER", "SHOWROOM REGISTER"}, repo.GetActiveRegisters().Select(Function(r) r.RegisterName))
        Dim row = repo.CheckBarcode("G1001", 1).Rows(0)
        Dim err As String = ""
        Assert.True(RegisterTransferValidator.ValidateBarcode(row, 1, 1, "", Nothing, {}, err), err)

        Dim header As New RegisterTransferHeaderModel With {.BranchId = 1, .FromRegisterId = 1, .ToRegisterId = 2,
            .TransferDate = Date.Today, .Metal = "GOLD", .Purity = 91.6D, .TotalQty = 1, .TotalGrwt = 10D, .TotalNtwt = 9.5D}
        Dim service As New RegisterTransferService()
        service.SaveTransfer(header, New List(Of RegisterTransferDetailModel) From {
            New RegisterTransferDetailModel With {.BarcodeId = CInt(row("BarcodeId")), .Barcode = "G1001", .Metal = "GOLD", .Grwt = 10D, .Ntwt = 9.5D, .Purity = 91.6D}})
        Assert.Equal((90D, 10D), Balances())

        Dim history = repo.GetTransferHistory(1)
        Assert.Equal((header.TransferNo, "COMPLETED"), (history.Rows(0)("TransferNo").ToString(), history.Rows(0)("Status").ToString()))
        service.CancelTransfer(header.TransferId)
        Assert.Equal(before, Balances())
        Assert.Equal("CANCELLED", repo.GetTransferHistory(1).Rows(0)("Status").ToString())
        Assert.Contains("already cancelled", Assert.ThrowsAny(Of Exception)(Sub() service.CancelTransfer(header.TransferId)).Message)
    End Sub

    <Fact>
    Public Sub Transfer_RefusesABarcodeNotInStock()
        Dim repo As New RegisterTransferRepository()
        Dim err As String = ""
        Assert.False(RegisterTransferValidator.ValidateBarcode(repo.CheckBarcode("G1002", 1).Rows(0), 1, 1, "", Nothing, {}, err))
        Assert.Contains("'SOLD'", err)
        ' The same barcode sent to the save anyway.
        Dim header As New RegisterTransferHeaderModel With {.BranchId = 1, .FromRegisterId = 1, .ToRegisterId = 2, .TransferDate = Date.Today}
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Call New RegisterTransferService().SaveTransfer(header,
            New List(Of RegisterTransferDetailModel) From {New RegisterTransferDetailModel With {.Barcode = "G1002"}}))
        Assert.Contains("not in stock", ex.Message)
        Assert.Equal(0L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM tbl_Register_Transfers")))
    End Sub

    <Fact>
    Public Sub StockRegister_OpeningPlusMovementsIsClosing()
        Opening(1, 100D)
        ' Goods out on approval come back into the same category (job work comes back as jewellery).
        Dim saved = SaveIssue(IssueWithRow("FOR APPROVAL", "G1001"))
        Dim receipt = PulledReceipt()
        receipt.SummaryRows(0).Grwt = 8D
        UntilWpf(AddressOf receipt.SaveEntry)

        ' The screen's constructor stops at its filter lists (WPF); the register and dates are set as
        ' the filter row sets them, then searched.
        Dim reg = Partly(Of StockRegisterViewModel)()
        reg.SelectedRegisterName = "GOLD REGISTER"
        reg.FromDate = StockRegisterViewModel.GetFinYearStartDate(Date.Today)
        reg.ToDate = Date.Today
        reg.SearchCommand.Execute(Nothing)
        Assert.Equal((100D, 8D, 10D), (reg.OpeningBalanceGross, reg.TotalReceiptGross, reg.TotalIssueGross))
        Assert.Equal(reg.OpeningBalanceGross + reg.TotalReceiptGross - reg.TotalIssueGross, reg.ClosingBalanceGross)
        Assert.Equal(reg.ClosingBalanceGross, reg.RegisterList.Last().BalanceGrossWt)
        Assert.Equal(saved.sData, reg.RegisterList.Single(Function(r) r.IssueGrossWt > 0).IssueVoucherNo)
        Dim pdf = Path.Combine(Path.GetTempPath(), "StockRegister_IssueTests.pdf")
        StockRegisterPdf.GenerateReport(pdf, reg)
        Assert.StartsWith("%PDF", File.ReadAllText(pdf).Substring(0, 4))
    End Sub

    <Fact>
    Public Sub StockOpening_SavedAndShownInTheLiveStockReport()
        Dim year = If(Date.Today.Month >= 4, Date.Today.Year, Date.Today.Year - 1)
        Dim vm As New StockRegisterOpeningViewModel(year)
        Assert.Equal({"GOLD REGISTER", "SHOWROOM REGISTER"}, vm.OpeningItems.Select(Function(i) i.RegName))
        vm.OpeningItems(0).Grwt = 250D
        vm.OpeningItems(0).Ntwt22 = 240D
        Assert.True(UntilWpf(Sub() vm.SaveCommand.Execute(Nothing)))

        Assert.Equal(250D, New StockRegisterOpeningViewModel(year).OpeningItems(0).Grwt)
        Dim report As New StockReportViewModel()
        Dim gold = report.MetalStockList.Single(Function(m) m.RegisterName = "GOLD REGISTER")
        Assert.Equal((250D, 240D), (gold.ClosingGrwt, gold.ClosingNtwt))
        Assert.Equal(250D, report.SumMetalClosingGrwt)
    End Sub

    <Fact>
    Public Sub Refining_ProcessSavedWithItsSaleBill()
        Sql("INSERT INTO tbl_Purchase_Master (PurchaseId, SupplierId, BillInvoiceNo, BillDate, BillCategory, BillRate, TaxableValue)
             VALUES (501, 'R001', 'MG/1', CURDATE(), 'MELTED GOLD', 6000, 630000)",
            "INSERT INTO tbl_Purchase_Details (PurchaseId, SlNo, Grwt, Ntwt, Purity) VALUES (501, 1, 100.6, 100, '91.6'), (501, 2, 5, 5, '75')",
            "INSERT INTO tbl_Categories (CategoryId, CategoryName, MetalId, RegisterName) VALUES (2, 'MELTED GOLD', 1, 'GOLD REGISTER')",
            "CALL sp_Purchase_Post(501, 1)",
            "DELETE FROM tbl_Base_Process",
            "INSERT INTO tbl_Base_Process (PID, Process, Categories, Purity) VALUES (1, 'PURIFICATION', 'MELTED GOLD', 'YES'), (2, 'REFINING', 'MELTED GOLD', 'NO')",
            "INSERT INTO tbl_Refine_Settings (SupplierId, RefChg, GstRate) VALUES ('R001', 6, 18)")
        Dim vm As New RefiningViewModel()
        vm.SelectedPurchase = vm.PurchaseBills.Cast(Of DataRowView)().Single(Function(r) r("BillInvoiceNo").ToString() = "MG/1")
        Assert.Equal({"PURIFICATION", "REFINING"}, vm.ProcessesGrid.Select(Function(p) p.ProcessName))
        Assert.True(vm.SaveCommand.CanExecute(Nothing))
        vm.AssPtyString = "92"
        vm.ProcessesGrid(1).LossString = "0.5"
        Assert.True(UntilWpf(Sub() vm.SaveCommand.Execute(Nothing)))

        Dim saleNo = Scalar("SELECT SaleInvoiceNo FROM tbl_Refining_Header WHERE Purbillno = 'MG/1'").ToString()
        Assert.NotEmpty(saleNo)
        Dim again As New RefiningViewModel()
        again.SelectedPurchase = again.PurchaseBills.Cast(Of DataRowView)().Single(Function(r) r("BillInvoiceNo").ToString() = "MG/1")
        Assert.Equal("Update", again.SaveButtonText)
        Assert.Equal((92D, 0.5D), (again.AssPty, again.ProcessesGrid(1).Loss))

        ' The bill's register, under each of its purities and unfiltered: gone out as it came in.
        Dim reg = Partly(Of StockRegisterViewModel)()
        reg.SelectedRegisterName = "GOLD REGISTER"
        reg.FromDate = Date.Today
        reg.ToDate = Date.Today
        For Each purity In {"91.6", "75", "-- ALL PURITIES --"}
            reg.SelectedPurity = purity
            reg.SearchCommand.Execute(Nothing)
            Assert.Equal((reg.TotalReceiptGross, 0D, 0D), (reg.TotalIssueGross, reg.ClosingBalanceGross, reg.ClosingBalanceNet))
        Next
        Assert.Equal(105.6D, reg.TotalReceiptGross)
    End Sub

    <Fact>
    Public Sub RefineChargeSettings_SavedPerRefiner()
        Dim vm As New RefineChargeSettingsViewModel()
        Assert.Contains(vm.SuppliersList, Function(s) s.AcCode = "R001")
        vm.SelectedSupplierId = "R001"
        vm.RefChg = 7.5D
        vm.GstRate = 18D
        Assert.True(UntilWpf(Sub() vm.SaveCommand.Execute(Nothing)))
        Dim again As New RefineChargeSettingsViewModel()
        Assert.Equal(7.5D, Convert.ToDecimal(again.SettingsList(0)("RefChg")))
        Assert.Equal("PURE REFINERS", again.SettingsList(0)("SupplierName").ToString())
    End Sub

    <Fact>
    Public Sub RegisterMaster_SavedListedAndDeleted()
        Dim vm As New RegisterMasterViewModel()
        vm.RegisterCode = "dr"
        vm.RegisterName = "Diamond Register"
        vm.GroupName = "STONES & GEMS"
        Assert.True(UntilWpf(Sub() vm.SaveCommand.Execute(Nothing)))
        Dim again As New RegisterMasterViewModel()
        again.SelectedGroupFilter = "STONES & GEMS"
        again.SelectedRegister = RowOf(again.RegistersList, "RegisterName", "DIAMOND REGISTER")
        Assert.Equal(("DR", "STONES & GEMS"), (again.RegisterCode, again.GroupName))
        ' A second register under the same code is refused.
        Dim dup = GarsaVia.DBHelper.ExecuteSettingsAdvanced("REGISTER_MASTER", "SAVE", New With {.RegisterID = 0, .RegisterCode = "DR", .RegisterName = "OTHER"})
        Assert.NotEqual("SUCCESS", dup.Rows(0)("Status").ToString())
        ' Delete stops at its confirmation; Yes sends the selected register, as below.
        Assert.True(UntilWpf(Sub() again.DeleteCommand.Execute(Nothing)))
        Dim deleted = GarsaVia.DBHelper.ExecuteSettingsAdvanced("REGISTER_MASTER", "DELETE", New With {.RegisterID = again.RegisterId, .RegisterName = again.RegisterName})
        Assert.Equal("SUCCESS", deleted.Rows(0)("Status").ToString())
        again.RefreshCommand.Execute(Nothing)
        Assert.DoesNotContain("DIAMOND REGISTER", Column(again.RegistersList, "RegisterName"))
    End Sub

    <Fact>
    Public Sub IssueOfUntaggedStock_ByWeightThroughTheSummaryRow()
        ' The barcode grid left blank, the Summary tab's row (ClearForm's blank one) typed.
        Dim issue = IssueWithRow("FOR JOB WORK", "")
        issue.AddSummaryRow()
        Dim sum = issue.SummaryRows.Single()
        sum.Unit = 2 : sum.Grwt = 12.5D : sum.Stwt = 0.5D : sum.Rate = 6000D
        sum.Purity = sum.RowPuritiesList.Single(Function(p) p = "18") ' the view's Purity cell picks from this list
        Assert.True(issue.IsBarcodeGridEmpty())
        ' SaveEntry (its method reaches the WPF dispatcher) turns each summary row with Grwt into
        ' an item row of the category's metal, item and make, and saves those.
        Dim cat = issue.BillCategory
        Dim metal = issue.ResolveMetalNameForCategory(cat), item = issue.GetDefaultItemForCategory(cat)
        Dim rebuilt As New IssueRowViewModel(issue) With {.SlNo = sum.SlNo, .Unit = sum.Unit, .Metal = metal, .ItemName = item,
            .Make = issue.GetDefaultMakeForCategory(cat, metal, item), .Purity = sum.Purity, .Grwt = sum.Grwt, .Stwt = sum.Stwt,
            .Ntwt = sum.Ntwt, .Rate = sum.Rate, .TotalValue = sum.TotalValue}
        Dim saved = SaveIssue(issue, {rebuilt})
        Assert.True(saved.ok, saved.sData)
        Assert.Equal("2 12.500 0.500 12.000 18 6000.00", Scalar("SELECT CONCAT_WS(' ', Unit, Grwt, Stwt, Ntwt, Purity, Rate) FROM tbl_Issue_Details"))
        ' 18 karat is 75 % pure (no purity master here): 12 g net hold 9 g pure.
        Assert.Equal("75.000 9.000", Scalar("SELECT CONCAT_WS(' ', PurityPct, PureWt) FROM tbl_Issue_Details"))
    End Sub

    <Fact>
    Public Sub IssueSummaryRow_RateLookupFailing_IsReported()
        Dim issue = IssueWithRow("FOR JOB WORK", "")
        issue.AddSummaryRow()
        Dim sum = issue.SummaryRows.Single()
        sum.Purity = "18"
        ' The company database out of reach, the purity's rate lookup fails: a message box (WPF) says so.
        GarsaVia.DBHelper.CurrentCompany = "erp_test_unreachable"
        Try
            Assert.True(UntilWpf(Sub() sum.UpdateRateFromPurity()))
        Finally
            GarsaVia.DBHelper.CurrentCompany = Company
        End Try
    End Sub

    <Fact>
    Public Sub IssueRow_ClearedWithItsCharges_TotalsZero()
        Dim row = IssueWithRow("FOR JOB WORK", "").IssueRows(0)
        row.Grwt = 5D : row.Rate = 6000D : row.Schg = 100D : row.Mchg = 250D
        row.ClearRow()
        Assert.Equal((0D, 0D, 0D), (row.Schg, row.Mchg, row.TotalValue))
    End Sub

    ' ---- helpers -----------------------------------------------------------------------------

    ''' <summary>
    ''' The issue screen's view model with its masters loaded (its constructor stops at ClearForm's
    ''' first WPF call), a type, purpose, party and category chosen, and one barcode row typed.
    ''' </summary>
    Private Shared Function IssueWithRow(purpose As String, barcode As String, Optional category As String = "GOLD ORNAMENTS") As IssueEntryViewModel
        Dim vm = Partly(Of IssueEntryViewModel)()
        ' As ClearForm sets the header: while recalling (the category setter commits the grids'
        ' edits otherwise), then the number is previewed.
        SetField(vm, "_isRecalling", True)
        vm.SelectedIssueType = vm.IssueTypesList.Single(Function(t) t.IssueTypeName = "OUTWARD")
        vm.SelectedPurpose = vm.PurposesList.Single(Function(p) p.PurposeName = purpose)
        vm.BillCategory = category
        vm.SelectedSupplier = vm.SuppliersList.Single(Function(s) s.AcCode = "K001")
        SetField(vm, "_isRecalling", False)
        CallPrivate(vm, "AutoGenerateDocumentNo")
        Dim row As New IssueRowViewModel(vm) With {.SlNo = 1}
        row.Barcode = barcode
        vm.IssueRows.Add(row)
        Return vm
    End Function

    ''' <summary>What SaveEntry's deferred save runs: _dataAccess.SaveIssueVoucher over ItemRows (the barcode grid's rows, or those given).</summary>
    Private Shared Function SaveIssue(vm As IssueEntryViewModel, Optional rows As IssueRowViewModel() = Nothing) As (ok As Boolean, sData As String)
        SetProperty(vm, "ItemRows", If(rows, vm.IssueRows.ToArray()).ToList())
        Dim access = GetField(vm, "_dataAccess")
        Return CType(CallPrivate(access, "SaveIssueVoucher", vm), ValueTuple(Of Boolean, String))
    End Function

    ''' <summary>The Credit / Debit Note screen on a sales invoice: its type chosen, the number searched and the invoice picked.</summary>
    Private Shared Function SalesNoteOn(invoiceNo As String, Optional debit As Boolean = False) As NoteEntryViewModel
        Dim note As New NoteEntryViewModel()
        If debit Then note.IsSalesDebit = True Else note.IsSalesCredit = True
        note.SearchText = invoiceNo
        note.SearchInvoicesCommand.Execute(Nothing)
        note.SelectedInvoice = note.InvoicesList.Single()
        Return note
    End Function

    ''' <summary>A receipt for K001 with the party's pending issue voucher pulled in, as its header's supplier box and DC No. list do.</summary>
    Private Shared Function PulledReceipt() As ReceiptEntryViewModel
        Dim receipt As New ReceiptEntryViewModel()
        receipt.SelectedSupplier = receipt.SuppliersList.Single(Function(s) s.AcCode = "K001")
        receipt.SelectedIssueVoucher = receipt.PendingIssueVouchers.Single()
        Return receipt
    End Function

    ''' <summary>The opening of a register for this financial year, as the opening window saves it.</summary>
    Private Shared Sub Opening(registerId As Integer, grwt As Decimal)
        Dim year = If(Date.Today.Month >= 4, Date.Today.Year, Date.Today.Year - 1)
        JewelleryErp.Utilities.Getdata("sp_StockOp_Save", New Dictionary(Of String, Object) From {
            {"p_FinYear", year}, {"p_RegisterID", registerId}, {"p_Grwt", grwt}, {"p_Stwt", 0D}, {"p_Dwt", 0D}, {"p_Adwt", 0D},
            {"p_Ntwt24", 0D}, {"p_Ntwt22", grwt}, {"p_Ntwt18", 0D}, {"p_Amt", 0D}}, "I")
    End Sub

    ''' <summary>The closing gross weights of the gold and showroom registers in the live stock report.</summary>
    Private Shared Function Balances() As (Decimal, Decimal)
        Dim report As New StockReportViewModel()
        Dim closing = Function(name As String) report.MetalStockList.Where(Function(m) m.RegisterName = name).Sum(Function(m) m.ClosingGrwt)
        Return (closing("GOLD REGISTER"), closing("SHOWROOM REGISTER"))
    End Function

    Private Shared Sub Sql(ParamArray statements As String())
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            For Each s In statements
                Using cmd As New MySqlCommand(s, cn) : cmd.ExecuteNonQuery() : End Using
            Next
        End Using
    End Sub

    Private Shared Function Scalar(sql As String) As String
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            Return Convert.ToString(New MySqlCommand(sql, cn).ExecuteScalar())
        End Using
    End Function

End Class

Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports MySql.Data.MySqlClient

''' <summary>
''' Sales entry, the sales report and the invoice, the retail point of sale and counter billing,
''' driven through their view models down to the test company's database (masters and tags from
''' Data/sales_masters.sql, reloaded before each test).
''' </summary>
<Collection("Database")>
Public Class SalesTests

    Private Const Company As String = "erp_test_sales"
    Private Const Gold As String = "GOLD JEWELLERY"

    Public Sub New()
        DatabaseFixture.Prepare(Company, "sales_masters.sql")
        DataCache.Clear()
        BranchHelper.GetAllBranches(True)
    End Sub

    <Fact>
    Public Sub SalesEntry_LoadsMastersAndPreviewsTheNextNumber()
        Dim vm = OpenSalesEntry(Gold)
        Assert.Equal({Gold, "DIAMOND JEWELLERY"}, vm.ItemsList)
        Assert.Contains("HALLMARKING", vm.ServicesList)
        Assert.Equal({"BANGALORE GOLD", "LOCAL JEWELS"}, vm.SuppliersList.Select(Function(s) s.Name))
        Assert.Equal("FOR SALE", vm.SelectedPurpose.PurposeName)

        vm.SelectedSupplier = Customer(vm, "S9001")
        Dim expected = $"GJ/MMC/{FinYear()}/0001"
        Assert.Equal(expected, vm.BillInvoiceNo)
        ' The preview consumes nothing: the number is previewed again, then the save takes it.
        vm.SelectedSupplier = Customer(vm, "S9002")
        Assert.Equal(expected, vm.BillInvoiceNo)
        Assert.Equal(expected, Save(vm, Scan(vm, "T1001"))("BillInvoiceNo").ToString())
        Assert.Equal($"GJ/MMC/{FinYear()}/0002", SequenceManager.PeekNextDocumentNumber("SALES", "MMC", FinYear(), "GJ"))
    End Sub

    <Fact>
    Public Sub ItemRows_ScanTagsResolveCodesAndTakeTheRate()
        Dim vm = OpenSalesEntry(Gold)
        Dim tag = Scan(vm, "T1001")
        Assert.Equal({"GOLD", "RING", "PLAIN", "22", "HU1001"}, {tag.Metal, tag.ItemName, tag.Make, tag.Purity, tag.Huid})
        Assert.Equal({1D, 10D, 0.5D, 9.5D, 6000D}, {tag.Unit, tag.Grwt, tag.Stwt, tag.Ntwt, tag.Rate})
        ' Net weight at the purity's rate, with the tag's stone (250) and making (800) costs.
        Assert.Equal(58050D, tag.TotalValue)

        ' A tag that is not in stock fills nothing, so the row is not saved.
        Dim unknown = Scan(vm, "T9999")
        Assert.Equal({0D, 0D, 0D}, {unknown.Unit, unknown.Grwt, unknown.TotalValue})
        Assert.Equal(58050D, vm.ItemsTotalValue)

        ' Codes typed in a row become names; the purity brings its rate.
        Dim typed As New SalesRowViewModel(vm)
        typed.Metal = "1"
        typed.ItemName = "101"
        typed.Make = "201"
        typed.Purity = "22"
        typed.Grwt = 2.5D
        Assert.Equal({"GOLD", "RING", "PLAIN"}, {typed.Metal, typed.ItemName, typed.Make})
        Assert.Equal(15000D, typed.TotalValue)
        ' Names typed in lower case stay when the row's lists are refreshed.
        Dim lower As New SalesRowViewModel(vm) With {.Metal = "GOLD", .ItemName = "ring", .Make = "plain"}
        lower.UpdateRowLists()
        Assert.Equal({"ring", "plain"}, {lower.ItemName, lower.Make})

        ' The remote diamond pull reads the same lookup for the party of the tag.
        Dim pulled = GarsaVia.DBHelper.ExecuteSalesGeneral("GET_BARCODE_INFO", New Dictionary(Of String, Object) From {{"Barcode", "T1001"}})
        Assert.True(pulled.Columns.Contains("ClientCode") AndAlso pulled.Columns.Contains("ClientName"))

        vm.ClearGridEntries()
        Assert.Equal(1, vm.IssueRows.Count)
        Assert.Equal(0D, vm.NetAmount)
    End Sub

    <Fact>
    Public Sub ItemGridRow_TypedByHand_IsSavedAndRecalled()
        ' SalesEntryView's header: category (put in place by OpenSalesEntry, as its setter first
        ' cancels the grids' edits through WPF), type, Bill To, purpose and date.
        Dim vm = OpenSalesEntry(Gold)
        vm.SelectedSupplier = Customer(vm, "S9001")
        vm.SelectedPurpose = vm.PurposesList.Single(Function(p) p.PurposeName = "FOR SALE")
        Dim billDate = FinancialYearHelper.GetCurFinYearStartDate()
        vm.IssueDate = billDate
        ' Two rows by the grid's Add row, then its Design, CustDesign, Gypcs, Gwt and Less cells; the
        ' metal, purity and rate come from the bill category, so the first row lets the second be added.
        For Each typed In {(2, 2.5D, 0.5D), (1, 4D, 0D)}
            vm.AddRowCommand.Execute(Nothing)
            Dim row = vm.IssueRows.Last()
            row.ItemName = "RING" : row.Make = "PLAIN" : row.Unit = typed.Item1 : row.Grwt = typed.Item2 : row.Stwt = typed.Item3
        Next

        ' Save: SaveEntry finds the header complete and hands on the rows with weight.
        Dim sale = Save(vm, vm.IssueRows.ToArray())
        Assert.Equal({"LOCAL JEWELS", billDate.ToString("d")}, {sale("CustomerName").ToString(), CDate(sale("BillDate")).ToString("d")})
        Assert.Equal({36000D}, Amounts(sale, "TaxableValue"))
        Dim lines = GarsaVia.DBHelper.ExecuteSalesGeneralDataSet("GET_TRANSACTION_FOR_EDIT", New With {.InvoiceNo = sale("BillInvoiceNo"), .Id = 0L}).Tables(1).Rows.Cast(Of DataRow)()
        Assert.Equal({"", "RING", "PLAIN", "GOLD"}, {"Barcode", "ItemName", "Make", "Metal"}.Select(Function(c) lines(0)(c).ToString()))
        Assert.Equal({2D, 2.5D, 0.5D, 2D, 6000D, 12000D}, {"Unit", "Grwt", "Stwt", "Ntwt", "Rate", "RowAmount"}.Select(Function(c) CDec(lines(0)(c))))
        Assert.Equal({1D, 4D, 24000D}, {"Unit", "Grwt", "RowAmount"}.Select(Function(c) CDec(lines(1)(c))))

        ' A row of 18 karat (no purity master for it) is 75 % pure: its 4 g net hold 3 g pure.
        vm.AddRowCommand.Execute(Nothing)
        Dim eighteen = vm.IssueRows.Last()
        eighteen.ItemName = "RING" : eighteen.Make = "PLAIN" : eighteen.Purity = "18" : eighteen.Unit = 1 : eighteen.Grwt = 4D : eighteen.Rate = 4500D
        Assert.Equal(75D, CDec(vm.SalesPayload({eighteen}.ToList(), False).Details(0).PurityPct))
        Dim sale18 = Save(vm, eighteen)
        Dim line18 = GarsaVia.DBHelper.ExecuteSalesGeneralDataSet("GET_TRANSACTION_FOR_EDIT", New With {.InvoiceNo = sale18("BillInvoiceNo"), .Id = 0L}).Tables(1).Rows(0)
        Assert.Equal({4D, 75D, 3D}, {"Ntwt", "Touch", "Pure"}.Select(Function(c) CDec(line18(c))))
    End Sub

    <Fact>
    Public Sub Sale_IsFoundInTheReportAndPrintedToAnInvoicePdf()
        Dim vm = OpenSalesEntry(Gold)
        vm.SelectedSupplier = Customer(vm, "S9001")
        Save(vm, Scan(vm, "T1001"))

        Dim report As New SalesReportViewModel()
        report.SupplierSearchText = "LOCAL"
        report.SearchCommand.Execute(Nothing)
        Dim sale = report.SalesList.Cast(Of DataRowView)().Single()
        Assert.Equal("LOCAL JEWELS", sale("CustomerName").ToString())
        Assert.Equal(59792D, CDec(sale("TotalAmount")))
        Assert.Equal(59792D, report.TotalNetAmount)

        Dim text = PdfStrings(PrintInvoice(Convert.ToInt64(sale("SalesId"))))
        Assert.Contains($"Invoice No  :  GJ/MMC/{FinYear()}/0001", text)
        Assert.Contains("₹ " & 59792D.ToString("N2"), text)
        ' The tag left the stock with the sale.
        Assert.Equal(0, Lookup("T1001").Rows.Count)

        ' A sale of thirteen lines is more than the item band's twelve rows: the thirteenth goes
        ' on to a second page, and the total row is printed once, after it.
        Dim longSale = OpenSalesEntry(Gold)
        longSale.SelectedSupplier = Customer(longSale, "S9001")
        For i = 1 To 13
            longSale.AddRowCommand.Execute(Nothing)
            Dim row = longSale.IssueRows.Last()
            row.ItemName = "RING" : row.Make = "PLAIN" : row.Unit = 1 : row.Grwt = i
        Next
        Dim longId = Convert.ToInt64(Save(longSale, longSale.IssueRows.ToArray())("SalesId"))
        ' The same with the template a branch's TAX_INVOICE mapping may name instead.
        For Each template In {New Galrevex_SlsInvoce_Tmpl(), TemplateResolver.GetTemplateByStyleCode("Selnelio_Slsinv_Tmpl")}
            Dim pdf = PrintInvoice(longId, template)
            Assert.Equal(2, New iTextSharp.text.pdf.PdfReader(pdf).NumberOfPages)
            Assert.Single(PdfStrings(pdf), "TOTAL")
        Next
    End Sub

    <Fact>
    Public Sub Challan_IsSavedAsAnIssueUnderTheIssueNumbers()
        Dim vm = OpenSalesEntry(Gold)
        vm.SelectedSupplier = Customer(vm, "S9001")
        vm.SelectedPurpose = vm.PurposesList.Single(Function(p) p.PurposeName = "APPROVAL")
        Dim tag = Scan(vm, "T1002")
        ' No GST on goods sent on approval.
        Assert.Equal({25833.33D, 0D, 25833D}, {vm.TaxableValue, vm.CGSTAmount, vm.NetAmount})
        Dim expected = $"GJI/MMC/{FinYear()}/0001"
        Assert.Equal(expected, vm.BillInvoiceNo)

        SaveEntry(vm, tag)
        Dim issue = GarsaVia.DBHelper.ExecuteSalesGeneral("GET_TRANSACTION_FOR_EDIT", New With {.InvoiceNo = expected, .Id = 0L}).Rows(0)
        Assert.Equal({"ISSUE", "S9001", "APPROVAL"}, {issue("TransType").ToString(), issue("SupplierId").ToString(), issue("Purpose").ToString()})
        Assert.Equal(0, New SalesReportViewModel().TotalCount)
        ' The tag is out on approval.
        Assert.Equal(0, Lookup("T1002").Rows.Count)
    End Sub

    <Fact>
    Public Sub SummaryGridSale_LinesTakeTheCategoryDefaults()
        Dim vm = OpenSalesEntry(Gold)
        vm.SelectedSupplier = Customer(vm, "S9001")
        Dim summary As New SalesSummaryRowViewModel(vm)
        vm.SummaryRows.Add(summary)
        summary.Grwt = 2
        Assert.Equal({"22", "12000.00"}, {summary.Purity, summary.TotalValue.ToString()})
        ' A purity the rate lookup does not price takes the cached rate, not the one before.
        summary.Purity = "18"
        Assert.Equal(DataCache.GetPurityRate("GOLD", "18"), summary.Rate)
        summary.Purity = "22"

        ' SaveEntry with an empty barcode grid: the header from the summary rows rebuilt with the
        ' category's metal, item and make; the lines handed with category, weight and rate alone.
        Dim rebuilt As New SalesRowViewModel(vm) With {
            .Metal = vm.ResolveMetalNameForCategory(Gold), .ItemName = vm.GetDefaultItemForCategory(Gold),
            .Make = vm.GetDefaultMakeForCategory(Gold), .Purity = summary.Purity, .Grwt = summary.Grwt}
        Using conn As New MySqlConnection(DataCache.ConnectionString)
            conn.Open()
            Dim saveView As New ViewModelSales(conn) With {.Header = vm.SalesPayload({rebuilt}.ToList(), True)}
            saveView.SalesItemsList.Add(New SalesItems(saveView) With {
                .Category = Gold, .Unit = summary.Unit, .Grwt = summary.Grwt, .Rate = summary.Rate, .TableName = "ISSUE_ITEMS"})
            Assert.True(saveView.Save(saveView.SalesItemsList, vm.IssueId, "MANUAL"))
        End Using
        Dim sale = New SalesReportViewModel().SalesList.Cast(Of DataRowView)().Single()
        Assert.Equal({12000D, 12360D}, Amounts(sale, "TaxableValue", "TotalAmount"))
        Dim line = GarsaVia.DBHelper.ExecutePurchaseReportsDataSet("SALES_PRINT", New With {.SalesId = sale("SalesId")}).Tables(1).Rows(0)
        Assert.Equal({"GOLD", "RING", "PLAIN", "22"}, {"Metal", "ItemName", "Make", "Purity"}.Select(Function(c) line(c).ToString()))
    End Sub

    <Fact>
    Public Sub SavedInvoices_SplitGstByStateAndRoundOff()
        Dim vm = OpenSalesEntry(Gold)
        Dim rows = {Scan(vm, "T1001"), Scan(vm, "T1002")}
        ' 9.5 g and 4.25 g at 6000 with stone 250 and making 800 + 333.33.
        Assert.Equal({58050D, 25833.33D}, rows.Select(Function(r) r.TotalValue))

        vm.SelectedSupplier = Customer(vm, "S9001")
        Dim local = Save(vm, rows)
        vm.SelectedSupplier = Customer(vm, "S9002")
        Dim interState = Save(vm, rows)

        For Each sale In {local, interState}
            Assert.Equal({83883.33D, 86399.83D, 0.17D, 86400D}, Amounts(sale, "TaxableValue", "TotalValue", "RoundOff", "TotalAmount"))
        Next
        Assert.Equal({1258.25D, 1258.25D, 0D}, Amounts(local, "CGSTAmount", "SGSTAmount", "IGSTAmount"))
        Assert.Equal({0D, 0D, 2516.5D}, Amounts(interState, "CGSTAmount", "SGSTAmount", "IGSTAmount"))

        Dim lines = GarsaVia.DBHelper.ExecutePurchaseReportsDataSet("SALES_PRINT", New With {.SalesId = local("SalesId")}).Tables(1)
        Assert.Equal({58050D, 25833.33D}, lines.Rows.Cast(Of DataRow)().Select(Function(r) CDec(r("RowAmount"))))
    End Sub

    <Fact>
    Public Sub Sale_WithServicesAndShipping_IsRecalledAndEdited()
        Dim vm = OpenSalesEntry("DIAMOND JEWELLERY")
        vm.SelectedSupplier = Customer(vm, "S9001")
        Dim ring = Scan(vm, "D2001")
        ' 5 g less 1 ct of diamonds (0.2 g) at 6000, with the diamonds' 15000.
        Assert.Equal(43800D, ring.TotalValue)
        ' The service modal's grid edits the blank row the entry keeps for it.
        vm.EnsureEmptyServiceRow()
        vm.ServiceRows(0).Service = "HALLMARKING"
        vm.ServiceRows(0).Value = 1000
        vm.IsSameAsBillingAddress = False
        vm.ShippingName = "LOCAL JEWELS GODOWN"
        vm.ShippingAddress1 = "MARKET ROAD"
        vm.ModeOfTransport = "Road"
        vm.TransporterName = "KERALA CARRIERS"
        vm.VehicleNumber = "KL07AB1234"
        vm.LrGrNo = "LR55"
        vm.LrDate = Date.Today
        vm.Distance = 12
        Dim sale = Save(vm, ring)
        Assert.Equal({44800D, 747D, 747D}, Amounts(sale, "TaxableValue", "CGSTAmount", "SGSTAmount"))
        ' A category numbered without the branch: the number previewed is the number saved.
        Assert.Equal($"DJ/GEN/{FinYear()}/0001", vm.BillInvoiceNo)
        Assert.Equal(vm.BillInvoiceNo, sale("BillInvoiceNo").ToString())

        ' The sales report's Edit recalls the bill as LoadTransactionForEdit asks for it.
        Dim recalled = GarsaVia.DBHelper.ExecuteSalesGeneralDataSet("GET_TRANSACTION_FOR_EDIT", New With {.InvoiceNo = sale("BillInvoiceNo"), .Id = 0L})
        Dim header = recalled.Tables(0).Rows(0)
        Assert.Equal({"SALES", "S9001", "LOCAL JEWELS GODOWN", "MARKET ROAD", "KERALA CARRIERS", "KL07AB1234", "LR55"},
                     {"TransType", "CustomerId", "ShippingName", "ShippingAddress", "TransporterName", "VehicleNumber", "LRNo"}.Select(Function(c) header(c).ToString()))
        Assert.Equal("D2001", recalled.Tables(1).Rows(0)("Barcode").ToString())
        Dim service = recalled.Tables(2).Rows(0)
        Assert.Equal({"HALLMARKING", "1000.00", "90.00", "90.00"}, {service("ServiceName").ToString(), service("ServiceValue").ToString(), service("CGSTAmount").ToString(), service("SGSTAmount").ToString()})

        ' Saved again as the recalled sale (the id LoadTransactionForEdit keeps): same bill, new lines.
        SetField(vm, "_editingSalesId", Convert.ToInt64(header("SalesId")))
        vm.ServiceRows.Clear()
        vm.UpdateTotals()
        Dim edited = Save(vm, ring)
        Assert.Equal(sale("SalesId").ToString(), edited("SalesId").ToString())
        Assert.Equal(sale("BillInvoiceNo").ToString(), edited("BillInvoiceNo").ToString())
        Assert.Equal({43800D}, Amounts(edited, "TaxableValue"))
        Assert.Single(New SalesReportViewModel().SalesList.Cast(Of DataRowView)())
    End Sub

    <Fact>
    Public Sub SalesReport_EditInfoAndDelete()
        Dim vm = OpenSalesEntry(Gold)
        vm.SelectedSupplier = Customer(vm, "S9002")
        Dim sale = Save(vm, Scan(vm, "T1001"))

        Dim info = GarsaVia.DBHelper.ExecutePurchaseReports("SALES_EDIT_INFO", New With {.SalesId = sale("SalesId")}).Rows(0)
        Assert.Equal({sale("BillInvoiceNo").ToString(), "BANGALORE GOLD", "29"}, {info("BillInvoiceNo").ToString(), info("AcName").ToString(), info("StateCode").ToString()})

        ' DeleteSalesAction's call once the captcha is answered.
        Dim delete = Function() GarsaVia.DBHelper.ExecutePurchaseReports("SALES_DELETE", New With {.SalesId = sale("SalesId"), .BillInvoiceNo = sale("BillInvoiceNo")}).Rows(0)("Status").ToString()
        Assert.Equal("SUCCESS", delete())
        Assert.Equal("NOT_FOUND", delete())
        Dim report As New SalesReportViewModel()
        Assert.Equal(0, report.TotalCount)
        ' The tag is back in stock.
        Assert.Equal(1, Lookup("T1001").Rows.Count)
    End Sub

    <Fact>
    Public Sub PosTrial_IsSavedEditedAndConfirmed()
        Dim pos As New Retail_MasterViewModel()
        Assert.Equal(1001, pos.TransactionId)
        pos.SmanInputText = "1001 5"
        pos.ValidateAndFormatSman()
        Assert.Equal({"1001 05 00", "ANU"}, {pos.SmanId, pos.SmanName})

        Dim ring As New Retail_SalesViewModel(pos)
        pos.SalesRows.Add(ring)
        ring.Metal = "GOLD"
        ring.ItemName = "RING"
        ring.Make = "PLAIN"
        ring.Purity = "22"
        ring.Grwt = 5
        ring.Rate = 6000
        pos.UpdateTotals()
        Assert.Equal({30000D, 900D, 30900D}, {pos.TotalAmount, pos.TotalGst, pos.GrandTotal})
        SaveTrial(pos, ring, 1001)

        ' Edit trial: the trial comes back from LOAD_* with its old gold and advance.
        Dim edit As New Retail_MasterViewModel()
        Assert.True(edit.LoadTrialSummary(1001))
        Assert.Equal("1001 05 00", edit.SmanId)
        Assert.Equal({30000D, 900D, 3000D, 2000D}, {edit.EditSummaryRows(0).Amount, edit.EditSummaryRows(0).Gst, edit.EditSummaryRows(1).Amount, edit.EditSummaryRows(3).Amount})

        ' A scheme instalment taken with the trial is kept beside it and printed on its slip.
        Assert.True(Retail_SchemeTrialFileManager.SaveToTemp(1001, "1001", "ANU", "MAIN BRANCH", "ADMIN",
            {New SchemeTrialRowModel With {.IsNewJoin = True, .Name = "ASHA", .Mobile = "9000000009", .SchemeName = "GOLD PLAN", .Emi = 1000}}))
        Assert.Equal("ASHA", Retail_SchemeTrialFileManager.LoadFromTemp(1001).Single().Name)

        ' Confirm: the walk-in customer's ledger, the trial with the tag scanned last, then CONFIRM_TRIAL.
        GarsaVia.DBHelper.ExecuteAccLedger("SAVE", New Dictionary(Of String, Object) From {
            {"AcCode", "CUST-9000000009"}, {"AcName", "ASHA"}, {"Gid", "SUNDRY DEBTORS"}, {"Mobile", "9000000009"},
            {"GSTIN", ""}, {"State", "KERALA"}, {"StateCode", "32"}, {"LedgerType", "CUSTOMER"}, {"IsActive", 1}})
        DataCache.RefreshCustomers()
        pos.CustomersList = DataCache.GetCustomersList()
        pos.CustomerSearchMobile = "9000000009"
        pos.SearchCustomerCommand.Execute(Nothing)
        Assert.Equal({"CUST-9000000009", "ASHA"}, {pos.SelectedCustomer.AcCode, pos.CustomerName})
        SaveTrial(pos, ring, 1001, "T1003")
        Dim confirm = Sub() GarsaVia.DBHelper.ExecuteRetail("CONFIRM_TRIAL", New With {.Tid = 1001, .CustomerId = "CUST-9000000009", .SchemeId = "", .SchemeAmount = 0D})
        confirm()
        Retail_SchemeTrialFileManager.ConfirmTemp(1001)
        Assert.Equal(0, Lookup("T1003").Rows.Count)
        Assert.Equal(1, Convert.ToInt32(GarsaVia.DBHelper.ExecuteRetail("LOAD_MASTER", New With {.Tid = 1001}).Rows(0)("IsConfirmed")))
        Assert.Contains("already confirmed", Assert.ThrowsAny(Of Exception)(confirm).Message)
        Assert.Equal(1002, New Retail_MasterViewModel().TransactionId)

        ' Another trial holding the sold tag is refused at its confirmation.
        SaveTrial(pos, ring, 1002, "T1003")
        Assert.Contains("T1003 is no longer in stock", Assert.ThrowsAny(Of Exception)(Sub() GarsaVia.DBHelper.ExecuteRetail("CONFIRM_TRIAL", New With {.Tid = 1002})).Message)
        ' The POS scan itself finds no tag that is not in the stock.
        Assert.Equal(0, GarsaVia.DBHelper.ExecuteQuery("sp_Sales_LookupBarcode", New Dictionary(Of String, Object) From {{"p_Barcode", "T9999"}}, True).Rows.Count)
    End Sub

    <Fact>
    Public Sub PosTrial_ScannedTagWeightsAreEdited()
        ' Retail_EditBar: a heavier weight joins another tag, which must be in stock and of the same item.
        Dim joined = GarsaVia.DBHelper.ExecuteRetail("LOOKUP_TEMP_BARCODE", New With {.Barcode = "T1003"}).Rows(0)
        Assert.Equal({"GOLD", "RING"}, {joined("Metal").ToString(), joined("Item").ToString()})
        Assert.Equal(0, GarsaVia.DBHelper.ExecuteRetail("LOOKUP_TEMP_BARCODE", New With {.Barcode = "T9999"}).Rows.Count)

        Dim pos As New Retail_MasterViewModel()
        Dim ring As New Retail_SalesViewModel(pos) With {.Metal = "GOLD", .ItemName = "RING", .Make = "PLAIN", .Purity = "22"}
        ring.Grwt = 5
        ring.Rate = 6000
        ring.UpdateEditedBarcodeValues(8.5D, 0D, 0D, 8.5D, 700D)
        Assert.True(ring.IsBarcodeEdited)
        Assert.Equal(51700D, ring.TotalAmount)
    End Sub

    <Fact>
    Public Sub PosRow_UnfixedBill_MetalCostIsNetWeightAtTheTouchRate()
        ' An Unfixed bill's rate already carries the row's touch (RecalculateRate).
        Dim pos As New Retail_MasterViewModel()
        Dim ring As New Retail_SalesViewModel(pos) With {.Metal = "GOLD", .ItemName = "RING", .Make = "PLAIN", .Purity = "22"}
        pos.SalesRows.Add(ring)
        ring.Grwt = 5
        pos.BillMode = "Unfixed"
        pos.BillPurity = "100"
        pos.BillRate = 10300
        Assert.InRange(ring.Touch, 1D, 99.99D)
        Assert.Equal(5D * ring.Rate, ring.MtlCost)
    End Sub

    ''' <summary>
    ''' Retail_Master's menu buttons run MenuCommand, whose ExecuteMenuOption shows WPF message boxes,
    ''' so its branches are driven here: 1-4 open their screen through the salesman prompt, 8 the confirm card.
    ''' </summary>
    <Fact>
    Public Sub PosMenu_OpensEachScreenOnItsFlag()
        Dim pos As New Retail_MasterViewModel()
        CallPrivate(pos, "OpenGridModeWithSman", Retail_MasterViewModel.POSState.PurchaseMode)
        Assert.Equal({True, True, False}, {pos.IsSmanPromptVisible, pos.IsSmanTextBoxVisible, pos.IsPurchaseVisible})
        pos.SmanInputText = "1001"
        pos.ValidateAndFormatSman()
        Assert.Equal({False, True}, {pos.IsMainMenuVisible, pos.IsPurchaseVisible})
        Assert.Single(pos.PurchaseRows)

        Dim screens = {(Retail_MasterViewModel.POSState.SalesMode, Function() pos.IsSalesVisible AndAlso pos.SalesRows.Count = 1),
                       (Retail_MasterViewModel.POSState.SReturnMode, Function() pos.IsSReturnVisible AndAlso pos.SReturnRows.Count = 1),
                       (Retail_MasterViewModel.POSState.AdvanceMode, Function() pos.IsAdvanceVisible AndAlso pos.AdvanceRows.Count = 1)}
        For Each s In screens
            CallPrivate(pos, "OpenGridModeWithSman", s.Item1)
            Assert.True(s.Item2())
        Next
        pos.OpenConfirmMode()
        Assert.Equal({True, False}, {pos.IsConfirmVisible, pos.IsAdvanceVisible})
    End Sub

    <Fact>
    Public Sub CounterBilling_LoadsTheTrialApprovesDiscountAndPrints()
        ' A confirmed trial of a sale, an old-gold purchase, a return and an advance is billed at the
        ' grand total the point of sale makes of those rows (17187.74 to the rupee).
        Dim pos As New Retail_MasterViewModel()
        Dim ring As New Retail_SalesViewModel(pos) With {.Metal = "GOLD", .ItemName = "RING", .Make = "PLAIN", .Purity = "22"}
        ring.Grwt = 5
        ring.Rate = 6000
        Dim returned As New Retail_SalesViewModel(pos) With {.Metal = "GOLD", .ItemName = "RING", .Make = "PLAIN", .Purity = "22"}
        returned.Grwt = 2.057D
        returned.Rate = 6000
        pos.SalesRows.Add(ring)
        pos.SReturnRows.Add(returned)
        pos.PurchaseRows.Add(New Retail_PurchaseViewModel(pos) With {.Grwt = 0.5D, .Rate = 6000})
        pos.AdvanceRows.Add(New Retail_AdvanceViewModel(pos) With {.Amount = 2000})
        pos.UpdateTotals()
        Assert.Equal(17188D, pos.GrandTotal)
        SaveTrial(pos, ring, 1001, "", "S9002", returned)
        GarsaVia.DBHelper.ExecuteRetail("CONFIRM_TRIAL", New With {.Tid = 1001, .CustomerId = "S9002", .SchemeId = "", .SchemeAmount = 0D})

        Dim billing As New BillingViewModel() With {.Conno = "1001"}
        billing.LoadConnoCommand.Execute(Nothing)
        Assert.Equal({pos.GrandTotal, 0D, 0D, pos.GrandTotal}, {billing.TotalValue, billing.Discount, billing.SplDiscount, billing.NetAmount})
        Assert.Equal("RING", billing.Items.Single().ItemName)
        Assert.StartsWith("BANGALORE GOLD", billing.BillingAddressLines)
        Assert.Contains("GSTIN: 29CCCCC3333C1Z3", billing.BillingAddressLines)
        Assert.True(billing.IsInterStateBilling)
        Assert.Equal("CLT-S01001", billing.ConfirmedBillNo)

        ' The extra discount OTP goes to the branch's regional managers.
        Assert.Equal({"9800000001", "9800000002"}, BranchHelper.GetRegionalManagerMobiles(0))

        ' BillPrintoutsWindow's Print writes the bill PDF (then shows it in a WPF viewer).
        Dim printouts As New BillPrintoutsViewModel(billing.ConfirmedBillNo, billing.FinancialYearSuffix) With {.IsDuplicate = True}
        Dim pdf = Path.Combine(Path.GetTempPath(), "BILL_CLT_S01001.pdf")
        CallPrivate(printouts, "GenerateBillPdf", pdf, "MAIN BRANCH", printouts.SelectedBranch, printouts.StartingNo & printouts.FinancialYearSuffix, "DUPLICATE")
        Dim content = Text.Encoding.Latin1.GetString(New iTextSharp.text.pdf.PdfReader(pdf).GetPageContent(1))
        Assert.Contains("(Invoice No: CLT-S01001/24-25)", content)
        Assert.Contains("(RETAIL TAX INVOICE - [DUPLICATE])", content)
        ' Its lines are the bill's own, the trial's sales lines the Billing window shows.
        Assert.Contains("(RING)", content)
        Assert.Contains($"({billing.Items.Single().Amount:N2})", content)
    End Sub

    ' ---- helpers ----

    ''' <summary>
    ''' The sales entry as MainViewModel opens it. Its constructor loads the masters and then resets
    ''' the form (ClearForm), whose first step cancels the WPF grids' pending edits through
    ''' CollectionViewSource, absent on Linux: the constructor runs on a bare instance and stops
    ''' there; the bill category is then put in place as a recalled bill's is, and the OUTWARD
    ''' type with its FOR SALE purpose chosen as ClearForm chooses them.
    ''' </summary>
    Private Shared Function OpenSalesEntry(category As String) As SalesEntryViewModel
        Dim vm = Uninitialized(Of SalesEntryViewModel)()
        Assert.Throws(Of TargetInvocationException)(Function() GetType(SalesEntryViewModel).GetConstructor(Type.EmptyTypes).Invoke(vm, Nothing))
        SetField(vm, "_billCategory", category)
        vm.SelectedIssueType = vm.IssueTypesList.First(Function(t) t.IssueTypeName = "OUTWARD")
        Return vm
    End Function

    Private Shared Function Customer(vm As SalesEntryViewModel, acCode As String) As SupplierItem
        Return vm.SuppliersList.First(Function(s) s.AcCode = acCode)
    End Function

    ''' <summary>A tag scanned into a new row of the barcode grid.</summary>
    Private Shared Function Scan(vm As SalesEntryViewModel, barcode As String) As SalesRowViewModel
        Dim row As New SalesRowViewModel(vm) With {.SlNo = vm.IssueRows.Count + 1}
        vm.IssueRows.Add(row)
        row.Barcode = barcode
        Return row
    End Function

    Private Shared Function Amounts(sale As DataRowView, ParamArray columns As String()) As Decimal()
        Return columns.Select(Function(c) CDec(sale(c))).ToArray()
    End Function

    Private Shared Function Lookup(barcode As String) As DataTable
        Return GarsaVia.DBHelper.ExecuteSalesGeneral("GET_BARCODE_INFO", New Dictionary(Of String, Object) From {{"Barcode", barcode}})
    End Function

    ''' <summary>A sale saved from the entry, as the sales report then lists it.</summary>
    Private Shared Function Save(vm As SalesEntryViewModel, ParamArray rows As SalesRowViewModel()) As DataRowView
        SaveEntry(vm, rows)
        Return New SalesReportViewModel().SalesList.Cast(Of DataRowView)().Last()
    End Function

    ''' <summary>
    ''' SaveEntry's save (it runs on the WPF dispatcher): the barcode grid's rows handed to
    ''' ViewModelSales as SalesItems over DataCache.ConnectionString with the entry's payload.
    ''' </summary>
    Private Shared Sub SaveEntry(vm As SalesEntryViewModel, ParamArray rows As SalesRowViewModel())
        Using conn As New MySqlConnection(DataCache.ConnectionString)
            conn.Open()
            Dim saveView As New ViewModelSales(conn)
            saveView.ShippingAddress1 = vm.ShippingAddress1
            saveView.Header = vm.SalesPayload(rows.ToList(), False)
            For Each row In rows
                saveView.SalesItemsList.Add(New SalesItems(saveView) With {
                    .Barcode = row.Barcode, .Huid = row.Huid, .Tagwt = row.Tagwt, .PurCost = row.PurCost,
                    .Unit = row.Unit, .Grwt = row.Grwt, .Rate = row.Rate, .Value = row.TotalValue, .Schg = row.Schg,
                    .Dchg = row.Dchg, .Mchg = row.Mchg, .OthChg = row.OthChg, .Stwt = row.Stwt, .Dno = row.Dno,
                    .Dct = row.Dct, .Adwt = row.Adwt, .Ntwt = row.Ntwt, .Rdate = row.Rdate, .TransNo = row.TransNo,
                    .MetalName = row.Metal, .ItemName = row.ItemName, .MakeName = row.Make, .PurityName = row.Purity,
                    .StonesName = row.Stones, .DiamondName = row.Diamond, .Category = row.Category,
                    .BillHeadOldGoldId = vm.IssueId, .BillNo = Nothing, .BillSno = 0, .TableName = "ISSUE_ITEMS"})
            Next
            Assert.True(saveView.Save(saveView.SalesItemsList, vm.IssueId, "MANUAL"))
        End Using
    End Sub

    ''' <summary>
    ''' Retail_MasterViewModel.SaveTrialData's SAVE_ALL (its error messages are WPF message boxes):
    ''' the sales row, with a scanned tag after it when given, an old-gold purchase of 3000, the
    ''' returned row when given and an advance of 2000.
    ''' </summary>
    Private Shared Sub SaveTrial(pos As Retail_MasterViewModel, row As Retail_SalesViewModel, tid As Integer, Optional tag As String = "", Optional customerId As String = "", Optional returned As Retail_SalesViewModel = Nothing)
        Dim sales As New List(Of Dictionary(Of String, Object)) From {
            New Dictionary(Of String, Object) From {{"Slno", 1}, {"Barcode", ""}, {"Category", Gold}, {"Metal", row.Metal},
                {"Item", row.ItemName}, {"Make", row.Make}, {"Unit", row.Unit}, {"Grwt", row.Grwt}, {"Ntwt", row.Ntwt},
                {"Rate", row.Rate}, {"Purity", row.Purity}, {"Amount", row.TotalAmount}, {"GstPer", 3D}}}
        If tag <> "" Then sales.Add(New Dictionary(Of String, Object) From {{"Slno", 2}, {"Barcode", tag}, {"Category", Gold},
            {"Metal", "GOLD"}, {"Item", "RING"}, {"Make", "PLAIN"}, {"Unit", 1}, {"Grwt", 8D}, {"Ntwt", 8D}, {"Amount", 48600D}})
        Dim result = GarsaVia.DBHelper.ExecuteRetail("SAVE_ALL", New Dictionary(Of String, Object) From {
            {"OpMode", "SAVE_ALL"}, {"Tid", tid}, {"Sman", "1001"}, {"AP", "05"}, {"SP", "00"}, {"CustomerId", customerId},
            {"SchemeId", ""}, {"SchemeAmount", 0D}, {"GrossAmt", pos.GrandTotal}, {"Sales", sales},
            {"Purchase", New List(Of Object) From {New Dictionary(Of String, Object) From {{"Slno", 1}, {"ItemName", Gold},
                {"Grwt", 0.5D}, {"Rate", 6000D}, {"Ntwt", 0.5D}, {"Amount", 3000D}, {"TaxOldType", ""}}}},
            {"Return", If(returned Is Nothing, New List(Of Object), New List(Of Object) From {New Dictionary(Of String, Object) From {
                {"Slno", 1}, {"Metal", returned.Metal}, {"Item", returned.ItemName}, {"Make", returned.Make}, {"Grwt", returned.Grwt},
                {"Ntwt", returned.Ntwt}, {"Rate", returned.Rate}, {"Purity", returned.Purity}, {"Amount", returned.TotalAmount}}})},
            {"Order", New List(Of Object) From {New Dictionary(Of String, Object) From {{"OrdNo", "7"}, {"Amount", 2000D}, {"Remarks", "CHAIN"}}}}})
        Assert.Equal("SUCCESS", result.Rows(0)("Status").ToString())
    End Sub

    Friend Shared ReadOnly FontFile As String = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"

    ''' <summary>
    ''' The sales report's Print (PrintInvoiceAction) beneath its WPF parts: the invoice as
    ''' SALES_PRINT returns it, drawn by the default tax-invoice template or the one given. The
    ''' templates read the Windows fonts folder; here it is a folder of the test's own holding a
    ''' Linux font under the names they ask for.
    ''' </summary>
    Private Shared Function PrintInvoice(salesId As Long, Optional template As IInvoiceTemplate = Nothing) As String
        Dim ds = GarsaVia.DBHelper.ExecutePurchaseReportsDataSet("SALES_PRINT", New With {.SalesId = salesId})
        Dim b = ds.Tables(0).Rows(0)
        Dim header As New SalesHeaderData With {
            .BranchId = Convert.ToInt32(b("BranchId")), .CustomerName = b("CustomerName").ToString(),
            .CustomerGstin = b("CustomerGstin").ToString(), .BillNo = b("BillInvoiceNo").ToString(),
            .BillDate = Convert.ToDateTime(b("BillDate")).ToString("dd-MM-yyyy"),
            .TaxableValue = Convert.ToDecimal(b("TaxableValue")), .CgstAmount = Convert.ToDecimal(b("CGSTAmount")),
            .SgstAmount = Convert.ToDecimal(b("SGSTAmount")), .IgstAmount = Convert.ToDecimal(b("IGSTAmount")),
            .RoundOff = Convert.ToDecimal(b("RoundOff")), .TotalAmount = Convert.ToDecimal(b("TotalAmount")),
            .BillCategory = b("BillCategory").ToString()}
        Dim rows = ds.Tables(1).Rows.Cast(Of DataRow)().Select(Function(r) New SalesRowData With {
            .Name = r("BillCategory").ToString(), .Hsn = "7113", .GrsWt = Convert.ToDecimal(r("Grwt")),
            .NetWt = Convert.ToDecimal(r("Ntwt")), .RatePerGram = Convert.ToDecimal(r("Rate")),
            .Mc = Convert.ToDecimal(r("Mchg")), .Amount = Convert.ToDecimal(r("RowAmount"))}).ToList()

        Dim pdf = Path.Combine(Path.GetTempPath(), $"SalesInvoice_{salesId}.pdf")
        WithWindowsFonts(Sub() Assert.True(If(template, New Galrevex_SlsInvoce_Tmpl()).GeneratePdf(pdf, New InvoicePrintData With {.OriginalSalesHeader = header, .OriginalSalesRows = rows})))
        Return pdf
    End Function

    ''' <summary>
    ''' Runs a template's drawing with $HOME/.fonts holding a Linux font under the Windows font
    ''' names the templates ask for.
    ''' </summary>
    Friend Shared Sub WithWindowsFonts(draw As Action)
        Dim home = Environment.GetEnvironmentVariable("HOME")
        Dim fonts = Path.Combine(Path.GetTempPath(), "erp_sales_fonts")
        Directory.CreateDirectory(Path.Combine(fonts, ".fonts"))
        For Each name In {"segoeui.ttf", "segoeuib.ttf", "segoeuii.ttf", "seguisb.ttf"}
            File.Copy(FontFile, Path.Combine(fonts, ".fonts", name), True)
        Next
        Try
            Environment.SetEnvironmentVariable("HOME", fonts)
            draw()
        Finally
            Environment.SetEnvironmentVariable("HOME", home)
        End Try
    End Sub

    ''' <summary>
    ''' The text strings a PDF's pages show, decoded through the ToUnicode maps of its embedded
    ''' fonts (iTextSharp writes one bfrange line per glyph used).
    ''' </summary>
    Friend Shared Function PdfStrings(pdf As String) As List(Of String)
        Dim reader As New iTextSharp.text.pdf.PdfReader(pdf)
        Dim glyphs As New Dictionary(Of Integer, Char)
        For i = 1 To reader.XrefSize - 1
            Dim stream = TryCast(reader.GetPdfObject(i), iTextSharp.text.pdf.PrStream)
            If stream Is Nothing Then Continue For
            Dim cmap = Text.Encoding.ASCII.GetString(iTextSharp.text.pdf.PdfReader.GetStreamBytes(stream))
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(cmap, "<([0-9a-f]{4})><\1><([0-9a-f]{4})>")
                glyphs(Convert.ToInt32(m.Groups(1).Value, 16)) = ChrW(Convert.ToInt32(m.Groups(2).Value, 16))
            Next
        Next
        Dim result As New List(Of String)
        For page = 1 To reader.NumberOfPages
            Dim parser As New iTextSharp.text.pdf.PdfContentParser(New iTextSharp.text.pdf.PrTokeniser(reader.GetPageContent(page)))
            Dim operands As New List(Of iTextSharp.text.pdf.PdfObject)()
            While parser.Parse(operands).Count > 0
                For Each shown In operands.OfType(Of iTextSharp.text.pdf.PdfString)()
                    Dim b = shown.GetOriginalBytes()
                    result.Add(New String(Enumerable.Range(0, b.Length \ 2).Select(Function(k) glyphs.GetValueOrDefault(b(2 * k) * 256 + b(2 * k + 1), "?"c)).ToArray()))
                Next
            End While
        Next
        Return result
    End Function

    Private Shared Function FinYear() As String
        Dim start = If(Date.Today.Month < 4, Date.Today.Year - 1, Date.Today.Year)
        Return $"{start Mod 100:00}-{(start + 1) Mod 100:00}"
    End Function

    ''' <summary>
    ''' The point of sale's sales grid: its code-behind walks the columns by index (Barcode 1, a manual
    ''' row's first cell 3, Stwt last at 14), so the XAML defines them in that order on the row's members.
    ''' </summary>
    <Fact>
    Public Sub PosSalesGrid_ColumnsFollowTheKeyboardFlow()
        Dim grid = Xml.Linq.XDocument.Load(Path.Combine(DatabaseFixture.RepoRoot, "003_JewelleryErp", "src", "Retail_Sales.xaml")).
            Descendants().Single(Function(e) e.Name.LocalName = "DataGrid")
        Assert.Equal("False", grid.Attribute("AutoGenerateColumns")?.Value)
        Dim columns = grid.Elements().Single(Function(e) e.Name.LocalName = "DataGrid.Columns").Elements().ToList()
        Dim paths = columns.Select(Function(c) Text.RegularExpressions.Regex.Match(c.ToString(), "\{Binding (\w+)").Groups(1).Value).ToList()
        Assert.Equal(15, paths.Count)
        Assert.Equal({"Barcode", "Barcode", "Metal", "Stwt"}, {columns(1).Attribute("Header").Value, paths(1), paths(3), paths(14)})
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(String.Concat(columns), "\{Binding (\w+)")
            Assert.NotNull(GetType(Retail_SalesViewModel).GetProperty(m.Groups(1).Value))
        Next
        ' F1 opens the edit bar only on the column its code-behind names: that must be the Barcode column.
        Dim codeBehind = File.ReadAllText(Path.Combine(DatabaseFixture.RepoRoot, "003_JewelleryErp", "src", "Retail_Sales.xaml.vb"))
        Dim f1Column = CInt(Text.RegularExpressions.Regex.Match(codeBehind, "If e\.Key = Key\.F1 Then[\s\S]*?If colIndex = (\d+)").Groups(1).Value)
        Assert.Equal("Barcode", columns(f1Column).Attribute("Header").Value)
    End Sub

End Class

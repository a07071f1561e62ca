Imports System.IO
Imports JewelleryErp
Imports MySql.Data.MySqlClient

''' <summary>
''' Purchase, old purchase, barcoding and tags, rate fixing and board rates, invoice import and the
''' purchase reports, through the view models and services the screens drive. Where a view model's
''' own method ends in a message box (WPF), the test sends the payload that method builds through
''' the call it makes. The outside servers are the stand-ins in stubs/, started from their built dll.
''' </summary>
<Collection("Database")>
Public Class PurchaseTests
    Implements IDisposable

    ''' <summary>
    ''' This name is used by DatabaseFixture.Prepare, by Scalar and Sql, and by SaveApproval's
    ''' company argument.
    ''' </summary>
    Private Const Company As String = "erp_test_purchase"

    Public Sub New()
        ' The company is prepared with purchase_data.sql, which provides the suppliers, masters,
        ' series and tags the tests below find.
        DatabaseFixture.Prepare(Company, "purchase_data.sql")
        ' The cache is cleared on entry as well, so lookups come from this database and not from
        ' whatever an earlier test left behind.
        DataCache.Clear()
    End Sub

    ''' <summary>
    ''' xUnit calls Dispose after every test in this class, whether the test passed or failed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DataCache.Clear() ' the cache is process-wide: leave it empty for the other tests
        ' The Daily Rate screen starts the board-rate monitor (a 5-minute timer of the one service):
        ' stop it, or it would fetch for whichever company a later test is using.
        CType(GetField(AkgsmaRateService.Instance, "_monitorTimer"), Threading.Timer)?.Dispose()
        ' Clearing the field means the shared instance no longer holds the disposed timer.
        SetField(AkgsmaRateService.Instance, "_monitorTimer", Nothing)
    End Sub

    ' ---------------------------------------------------------------------------------------------
    '  Purchase entry
    ' ---------------------------------------------------------------------------------------------

    <Fact>
    Public Sub PurchaseEntry_OpensWithItsMasters()
        Dim vm As New PurchaseEntryViewModel()
        ' The names are sorted here because their load order is not under test.
        Assert.Equal({"KERALA GOLD HOUSE", "MUMBAI CHAINS"}, vm.SuppliersList.Select(Function(s) s.Name).OrderBy(Function(n) n))
        Assert.Equal({"GOLD JEWELLERY"}, vm.ItemsList) ' OLD GOLD is not bought from suppliers
        Assert.Equal({"HALLMARKING"}, vm.ServicesList)
        ' The purities are listed as karat numbers, while BillPuritiesList below uses fineness
        ' text such as 91.6.
        Assert.Equal({"24", "22"}, vm.PuritiesList)
        Assert.Equal("GOLD JEWELLERY", vm.BillCategory)
        Assert.Contains("91.6", vm.BillPuritiesList)
        ' A new bill starts with one blank row, which NewBill fills before it adds any more.
        Assert.Single(vm.PurchaseRows)

        ' Supplier uses Single, so a missing or repeated AcCode fails the test right away.
        vm.SelectedSupplier = Supplier(vm, "S1002")
        Assert.False(vm.IsLocalSupplier) ' a Maharashtra GSTIN against the Kerala branch
    End Sub

    <Fact>
    Public Sub Purchase_SavedTaggedFinalised_AndShownByTheBarcodingStatusReport()
        ' Two rows: 10.5 g and 4.2 g at 6,000, with making charges of 400 and 150.
        Dim vm = NewBill("KGH/101", "S1001", (10.5D, 6000D, 400D), (4.2D, 6000D, 150D))
        vm.ServiceRows(0).Service = "HALLMARKING"
        vm.ServiceRows(0).Value = 200D
        ' UpdateTotals has to run after the service row is edited, or the row's GST and the bill
        ' totals stay stale.
        vm.UpdateTotals()
        ' S1001 is local, so the 18% falls on CGST plus SGST: 200 × 0.18 = 36.
        Assert.Equal(0.18D * 200D, vm.ServiceRows(0).CGST + vm.ServiceRows(0).SGST)
        Dim id = Save(vm)

        ' The bill is posted: into the category's register and to the supplier as a purchase voucher.
        Assert.Equal(14.7D, CDec(Scalar($"SELECT SUM(InGrwt) FROM tbl_Stock_Movements WHERE DocType = 'PURCHASE' AND DocId = {id} AND RegisterName = 'GOLD REGISTER'")))
        ' The supplier's credit line equals the bill's NetAmount.
        Assert.Equal(vm.NetAmount, CDec(Scalar($"SELECT l.CrAmount FROM tbl_Acc_Voucher_Lines l JOIN tbl_Acc_Vouchers v ON v.VoucherId = l.VoucherId WHERE v.SourceType = 'PURCHASE' AND v.SourceId = {id} AND l.AcCode = 'S1001'")))
        ' Debits minus credits over all lines of the bill's vouchers come to zero.
        Assert.Equal(0D, CDec(Scalar($"SELECT SUM(l.DrAmount - l.CrAmount) FROM tbl_Acc_Voucher_Lines l JOIN tbl_Acc_Vouchers v ON v.VoucherId = l.VoucherId WHERE v.SourceId = {id}")))

        ' Barcoding: the lot is offered, its lines come back with their share of the service.
        Dim bc As New BarcodingViewModel()
        ' Choosing the purchase loads its metal, its pending lines and the items that can be
        ' tagged.
        bc.SelectedPurchase = bc.AllPurchases.Single(Function(p) p.PurchaseId = id)
        Assert.Equal("GOLD", bc.Metal)
        Assert.Equal({10.5D, 4.2D}, bc.PendingItems.Select(Function(p) p.OriginalGrwt))
        ' The 200 of service is shared out over the lines, and the shares add back to 200.
        Assert.Equal(200D, bc.PendingItems.Sum(Function(p) p.ServiceCost))
        Assert.Equal({"CHAIN", "RING"}, bc.SetItemsList.Select(Function(i) i.Name))

        ' Each line becomes one tag: item, make (their selling rules and tag weight come in), weight, Save.
        For Each line In bc.PendingItems.ToList()
            TagLine(bc, line, "RING", line.OriginalGrwt)
            ' Both tags get MC% 8 even though the lines carried different purchase making charges
            ' (400 and 150).
            Assert.Equal(8D, bc.BarcodedTags.Last().McPer)
        Next
        ' The barcodes run on from 500001, where the seeded series for terminal 1 starts, as the
        ' series test lists.
        Assert.Equal({"B500001", "B500002"}, bc.BarcodedTags.Select(Function(t) t.Barcode))
        Assert.True(bc.IsFinaliseEnabled)

        ' The status report shows the lot in progress, then (FinalisePurchase's call) finalised.
        Assert.Equal(2, CInt(BarcodeReport(1).Single(Function(r) r("PurchaseId") = id)("BarcodeCount")))
        ' This is the call FinalisePurchase makes; it is made here directly, without the screen's
        ' message box.
        GarsaVia.DBHelper.ExecuteBarcoding("FINALISE_PURCHASE", New With {.PurchaseId = bc.SelectedPurchase.PurchaseId})
        ' Once finalised, the lot moves to table 0 with its bill number, supplier, total weight
        ' and tag count.
        Dim done = BarcodeReport(0).Single(Function(r) r("PurchaseId") = id)
        Assert.Equal(("KGH/101", "KERALA GOLD HOUSE", 14.7D, 2L), (done("BillInvoiceNo").ToString(), done("SupplierName").ToString(), CDec(done("TotalGrwt")), CLng(done("BarcodeCount"))))
        Assert.Empty(BarcodeReport(1))
        ' A fresh barcoding screen no longer offers the finalised lot.
        Assert.Empty(New BarcodingViewModel().AllPurchases)
        ' The second tag sits in barcode stock as IN_STOCK with the bill's category and its line
        ' weight.
        Assert.Equal("IN_STOCK", CStr(Scalar("SELECT Status FROM tbl_Barcode_Stock WHERE Barcode = 'B500002' AND Category = 'GOLD JEWELLERY' AND Grwt = 4.2")))
    End Sub

    <Fact>
    Public Sub DuplicateSupplierBill_IsRefused()
        Dim first = Save(NewBill("KGH/7", "S1001", (5D, 6000D, 0D)))

        ' The screen's check (CHECK_DUPLICATE_BILL, as SaveEntry sends it) and the save itself.
        Dim again = NewBill("kgh/7", "S1001", (2D, 6000D, 0D))
        Assert.Equal(1, DuplicateCount(again))
        ' Save upper-cases the number too, and the procedure refuses it with a message that names
        ' the supplier.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() Save(again))
        Assert.Contains("already exists for supplier 'KERALA GOLD HOUSE'", ex.Message)

        ' The same number from another supplier, and the bill itself being edited, pass.
        Assert.Equal(0, DuplicateCount(NewBill("KGH/7", "S1002", (1D, 6000D, 0D))))
        Dim edit = NewBill("KGH/7", "S1001", (6D, 6000D, 0D))
        ' With CurrentPurchaseId set to the first bill, that bill is left out of the duplicate
        ' check.
        edit.CurrentPurchaseId = first
        Assert.Equal(0, DuplicateCount(edit))
        ' Saving with an existing id updates that bill and returns the same id.
        Assert.Equal(first, Save(edit))
        ' The details are replaced rather than added: 6 g, not 5 + 6 = 11.
        Assert.Equal(6D, CDec(Scalar($"SELECT SUM(Grwt) FROM tbl_Purchase_Details WHERE PurchaseId = {first}")))
    End Sub

    <Fact>
    Public Sub Tds_IsAppliedOnceTheSuppliersCumulativePurchasesPassTheThreshold()
        ' KERALA GOLD HOUSE: threshold 1,00,000 at 0.1%.
        Dim first = NewBill("KGH/1", "S1001", (10D, 8000D, 0D))
        ' 10 g × 8,000 = 80,000 is below the threshold, so no TDS.
        Assert.Equal((80000D, 0D), (first.TaxableValue, first.TDSAmount))
        Save(first)

        ' 80,000 before this bill + 50,000 = 1,30,000: TDS on the 30,000 above the threshold.
        Dim second = NewBill("KGH/2", "S1001", (5D, 10000D, 0D))
        ' 30,000 × 0.1% = 30.
        Assert.Equal(30D, second.TDSAmount)
        ' TDS is taken off the bill's total: TotalAmount = TotalValue − 30.
        Assert.Equal(second.TotalValue - 30D, second.TotalAmount)
        Save(second)
        ' The TDS worked out on the screen is the one stored with the bill.
        Assert.Equal(30D, CDec(Scalar("SELECT TdsAmount FROM tbl_Purchase_Master WHERE BillInvoiceNo = 'KGH/2'")))

        ' Once past the threshold, the whole of the next bill; the other supplier is still below its own.
        Assert.Equal(10D, NewBill("KGH/3", "S1001", (1D, 10000D, 0D)).TDSAmount)
        ' S1002's 2,00,000 bill still gives no TDS, because each supplier's purchases are counted
        ' against its own settings.
        Assert.Equal(0D, NewBill("MC/1", "S1002", (20D, 10000D, 0D)).TDSAmount)
    End Sub

    <Fact>
    Public Sub QuickLedger_CreatesASupplierThePurchaseScreenThenOffers()
        ' QuickLedgerModal's Save with the payload it sends, then the screen reloads its suppliers.
        Dim saved = GarsaVia.DBHelper.ExecuteAccReports("QUICK_LEDGER_SAVE", New With {
            .AcName = "THRISSUR BULLION", .Mobile = "9895012345", .Address1 = "ROUND SOUTH", .Address2 = "", .Post = "THRISSUR",
            .Pin = "680001", .District = "THRISSUR", .State = "KERALA", .StateCode = "32", .PassbookImage = "", .BranchId = 1})
        ' The new ledger's code comes back in the first row of the save's result.
        Dim acCode = saved.Rows(0)("AcCode").ToString()
        ' The lookup by mobile finds the same code and name that were saved.
        Dim found = GarsaVia.DBHelper.ExecuteAccReports("QUICK_LEDGER_LOOKUP", New With {.Mobile = "9895012345"})
        Assert.Equal((acCode, "THRISSUR BULLION"), (found.Rows(0)("AcCode").ToString(), found.Rows(0)("AcName").ToString()))

        Dim vm As New PurchaseEntryViewModel()
        ' ReloadSuppliers rereads the supplier list, and the new ledger appears in it.
        vm.ReloadSuppliers()
        Assert.Contains(vm.SuppliersList, Function(s) s.AcCode = acCode AndAlso s.Name = "THRISSUR BULLION")

        ' The same mobile again updates that ledger rather than making another.
        GarsaVia.DBHelper.ExecuteAccReports("QUICK_LEDGER_SAVE", New With {.AcName = "THRISSUR BULLION CO", .Mobile = "9895012345", .BranchId = 1})
        ' A single ledger holds the mobile after the second save.
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM tbl_Acc_Ledgers WHERE Mobile = '9895012345'")))
    End Sub

    <Fact>
    Public Sub PurchaseLoadedForEdit_ComesBackAsSaved()
        Dim saved = NewBill("KGH/55", "S1001", (10D, 6000D, 300D), (2.5D, 6000D, 0D))
        saved.ServiceRows(0).Service = "HALLMARKING"
        saved.ServiceRows(0).Value = 100D
        saved.UpdateTotals()
        ' The bill carries two rows and a HALLMARKING service of 100 before it is saved.
        Dim id = Save(saved)

        ' Purchase report Edit (by id) and the bill number typed on the screen reach the same bill.
        For Each load In {Sub(vm As PurchaseEntryViewModel) vm.LoadPurchaseForEdit(id), Sub(vm As PurchaseEntryViewModel) vm.LoadPurchaseForEdit("kgh/55")}
            Dim vm As New PurchaseEntryViewModel()
            load(vm)
            ' The supplier comes back as the SupplierItem with S1001's code, and the number comes
            ' back upper-cased.
            Assert.Equal((id, "KGH/55", "S1001"), (vm.CurrentPurchaseId, vm.BillInvoiceNo, vm.SelectedSupplier.AcCode))
            Assert.Equal({10D, 2.5D}, vm.PurchaseRows.Select(Function(r) r.Grwt))
            ' Row totals reloaded from the saved rows equal the ones computed on the bill that was
            ' saved.
            Assert.Equal(saved.PurchaseRows.Select(Function(r) r.TotalAmount), vm.PurchaseRows.Select(Function(r) r.TotalAmount))
            Assert.Equal(("HALLMARKING", 100D), (vm.ServiceRows.Single().Service, vm.ServiceRows.Single().Value))
            ' The bill totals, TDS included, are recomputed on load and match the saved bill's.
            Assert.Equal((saved.TaxableValue, saved.CGSTAmount, saved.TDSAmount, saved.NetAmount), (vm.TaxableValue, vm.CGSTAmount, vm.TDSAmount, vm.NetAmount))
        Next
    End Sub

    <Fact>
    Public Sub OldGold_BoughtFromThePurchaseScreen_AndRecalledByItsBillNumber()
        ' The True argument opens the purchase screen for old gold: only the OLD GOLD item, and a
        ' KCH/OG number.
        Dim vm As New PurchaseEntryViewModel(True)
        Assert.Equal({"OLD GOLD"}, vm.ItemsList)
        ' The year counts from April: months 4 to 12 take Date.Today.Year, and months 1 to 3 take
        ' the year before. Mod 100 keeps two digits, and D2 pads 5 to 05.
        Dim fy = If(Date.Today.Month >= 4, Date.Today.Year, Date.Today.Year - 1) Mod 100
        ' In the empty database this year's first old-gold number ends in /1.
        Dim billNo = $"KCH/OG/{fy:D2}/1"
        Assert.Equal(billNo, vm.BillInvoiceNo)

        ' The seller is typed in by name and mobile, not picked from the suppliers.
        vm.SupplierName = "RADHA K"
        vm.Mobile = "9447000011"
        Dim row = vm.PurchaseRows(0)
        row.ItemName = "OLD CHAIN"
        row.Grwt = 8D
        row.Rate = 5500D
        vm.UpdateTotals()
        Assert.Equal(0D, vm.CGSTAmount + vm.SGSTAmount + vm.IGSTAmount + vm.TDSAmount) ' a bill of supply
        ' This screen saves old gold through ExecutePurchase; the old-purchase screen uses
        ' ExecuteOldPurchase with the same payload.
        SaveOld(vm, Sub(p) GarsaVia.DBHelper.ExecutePurchase("SAVE_OLD_PURCHASE", p))
        ' The 8 g is posted to OLD GOLD REGISTER under the OLD_PURCHASE document type.
        Assert.Equal(8D, CDec(Scalar("SELECT InGrwt FROM tbl_Stock_Movements WHERE DocType = 'OLD_PURCHASE' AND RegisterName = 'OLD GOLD REGISTER'")))

        Dim again As New PurchaseEntryViewModel(True)
        ' After one save, the next screen offers /2.
        Assert.Equal($"KCH/OG/{fy:D2}/2", again.BillInvoiceNo)
        ' The old bill is reloaded by its number alone.
        again.LoadPurchaseForEdit(billNo)
        Assert.Equal(("RADHA K", "9447000011", billNo), (again.SupplierName, again.Mobile, again.BillInvoiceNo))
        ' NetAmount = 8 g × 5,500 = 44,000, with no tax on a bill of supply.
        Assert.Equal(("OLD CHAIN", 8D, 44000D), (again.PurchaseRows.Single().ItemName, again.PurchaseRows.Single().Grwt, again.NetAmount))
    End Sub

    ' ---------------------------------------------------------------------------------------------
    '  Old purchase entry
    ' ---------------------------------------------------------------------------------------------

    <Fact>
    Public Sub OldPurchaseEntry_OpensWithItsMastersAndTheNextBillNumber()
        Dim vm As New OldPurchaseEntryViewModel()
        Assert.Equal({"OLD GOLD"}, vm.ItemsList)
        Assert.Equal("OLD GOLD", vm.BillCategory)
        Assert.Equal({"HALLMARKING"}, vm.ServicesList)
        ' Both suppliers from the seed are listed here too.
        Assert.Equal(2, vm.SuppliersList.Count)
        ' The number keeps the same KCH/OG pattern and starts at /1 while no old bill exists.
        Assert.Matches("^KCH/OG/[0-9]{2}/1$", vm.BillInvoiceNo)
    End Sub

    <Fact>
    Public Sub OldPurchaseEntry_ChecksSavesAndRecalls()
        ' The checks the screen makes through sp_OldPur_General, with its own keys.
        Save(NewBill("KGH/9", "S1001", (10D, 8000D, 0D)))
        ' The start of the financial year, 1 April, is found by the same April rule as above.
        Dim fyStart = New Date(If(Date.Today.Month >= 4, Date.Today.Year, Date.Today.Year - 1), 4, 1)
        ' The range runs from 1 April to one year on less a day, the following 31 March. The
        ' 80,000 is the single bill saved just before.
        Assert.Equal(80000D, CDec(GarsaVia.DBHelper.ExecuteOldPurGeneralScalar("GET_CUMULATIVE_PURCHASES", New With {
            .SupplierId = "S1001", .StartDate = fyStart.ToString("yyyy-MM-dd"), .EndDate = fyStart.AddYears(1).AddDays(-1).ToString("yyyy-MM-dd"), .CurrentInvoiceNo = ""})))
        ' The old-purchase procedure's duplicate check names the current bill CurrentPurchaseId,
        ' where the purchase screen sends PurchaseId.
        Assert.Equal(1, CInt(GarsaVia.DBHelper.ExecuteOldPurGeneralScalar("CHECK_DUPLICATE_BILL", New With {
            .BranchId = 1, .BillInvoiceNo = "KGH/9", .SupplierId = "S1001", .CurrentPurchaseId = 0L})))
        ' S1001 has no refine settings, so the check gives 0.
        Assert.Equal(0, CInt(GarsaVia.DBHelper.ExecuteOldPurGeneralScalar("CHECK_REFINE_SETTINGS", New With {.SupplierId = "S1001"})))

        Dim vm As New OldPurchaseEntryViewModel()
        ' The offered number is kept before saving, to recall the bill by it afterwards.
        Dim billNo = vm.BillInvoiceNo
        vm.SupplierName = "MOHAN DAS"
        vm.Mobile = "9446000022"
        vm.PurchaseRows(0).ItemName = "OLD BANGLE"
        vm.PurchaseRows(0).Grwt = 12D
        vm.PurchaseRows(0).Rate = 5000D
        vm.UpdateTotals()
        ' The old-purchase screen sends the same payload through ExecuteOldPurchase.
        SaveOld(vm, Sub(p) GarsaVia.DBHelper.ExecuteOldPurchase("SAVE_OLD_PURCHASE", p))

        Dim recalled As New OldPurchaseEntryViewModel()
        recalled.LoadPurchaseForEdit(billNo)
        Assert.Equal(("MOHAN DAS", billNo, 12D), (recalled.SupplierName, recalled.BillInvoiceNo, recalled.PurchaseRows.Single().Grwt))
        ' The recalled bill's net equals the one computed before saving.
        Assert.Equal(vm.NetAmount, recalled.NetAmount)
        ' Once this bill is saved, a new screen offers a different number.
        Assert.NotEqual(billNo, New OldPurchaseEntryViewModel().BillInvoiceNo)
    End Sub

    ' ---------------------------------------------------------------------------------------------
    '  Barcoding and tags
    ' ---------------------------------------------------------------------------------------------

    <Fact>
    Public Sub Tags_AreEditedDeletedAndKeptWithinTheLot()
        ' A RUBY slab from 0 to 5 ct for category 1 at 900, so the tag screen has a stone to
        ' offer.
        Sql("INSERT INTO tbl_Stones (StoneName, StoneType, CtFrom, CtTo, StoneRate, AppliedCategories) VALUES ('RUBY', 'S', 0, 5, 900, '1')")
        Dim id = Save(NewBill("KGH/61", "S1001", (10D, 6000D, 0D)))
        Dim bc As New BarcodingViewModel()
        bc.SelectedPurchase = bc.AllPurchases.Single(Function(p) p.PurchaseId = id)
        ' The one-row bill gives a single pending line of 10 g.
        Dim line = bc.PendingItems.Single()

        ' A tag with a stone from the stone window (HAS_STONES opens it for this category).
        Assert.True(bc.HasStonesForCategory("GOLD JEWELLERY"))
        bc.SelectedPendingItem = line
        ' The stone row is added before the tag is saved, so it is stored with that tag.
        bc.CurrentStones.Add(New BarcodeStoneRowViewModel With {.StoneName = "RUBY", .Nos = 2, .Cts = 0.5D, .PChg = 400D, .SChg = 600D})
        ' 6 g of the 10 g line becomes the first tag.
        TagLine(bc, line, "RING", 6D)
        Dim first = bc.BarcodedTags.Single()
        Assert.Equal(4D, line.Grwt) ' what is left of the line

        ' More than is left (beyond the 100 mg allowance) is refused.
        Dim refused As String = Nothing
        ' ValidationFailed passes the field name and the message; only the field is kept.
        AddHandler bc.ValidationFailed, Sub(field, message) refused = field
        ' 4.2 g against 4 g left is over by 0.2 g, beyond the 0.1 g allowance, so the save is
        ' refused on Grwt.
        TagLine(bc, line, "CHAIN", 4.2D)
        Assert.Equal("Grwt", refused)
        ' The refused tag is not added.
        Assert.Single(bc.BarcodedTags)

        ' Editing the tag rewrites it under the same barcode; deleting it (after the captcha) puts the weight back.
        bc.SelectedBarcodedTag = first
        bc.Grwt = 5.5D
        UntilWpf(Sub() bc.SaveTagCommand.Execute(Nothing))
        ' A single temp row stands for the tag: the same barcode, now 5.5 g.
        Assert.Equal((first.Barcode, 5.5D), (CStr(Scalar("SELECT Barcode FROM tbl_Temp_Barcodes")), CDec(Scalar("SELECT Grwt FROM tbl_Temp_Barcodes"))))
        ' The edit keeps the tag's stone and its SChg of 600.
        Assert.Equal(("RUBY", 600D), (CStr(Scalar("SELECT StoneName FROM tbl_Temp_Barcode_Stones")), CDec(Scalar("SELECT SChg FROM tbl_Temp_Barcode_Stones"))))
        ' A new screen rebuilds the tag, stones included, from the database.
        Dim reopened As New BarcodingViewModel()
        reopened.SelectedPurchase = reopened.AllPurchases.Single(Function(p) p.PurchaseId = id)
        Assert.Equal(("RUBY", 2), (reopened.BarcodedTags.Single().StoneDetails.Single().StoneName, reopened.BarcodedTags.Single().StoneDetails.Single().Nos))

        ' DeleteCommand takes the tag itself as its parameter.
        UntilWpf(Sub() bc.DeleteCommand.Execute(first))
        Assert.Empty(bc.BarcodedTags)
        ' The line is back to its full 10 g after the delete.
        Assert.Equal(10D, line.Grwt)
        ' No temp barcode is left for the lot.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM tbl_Temp_Barcodes")))
    End Sub

    <Fact>
    Public Sub Tag_WithoutSellingRules_TakesThePurchaseMakingChargeAsItIs()
        ' A single 10 g line with a purchase making charge of 500.
        Dim id = Save(NewBill("KGH/62", "S1001", (10D, 6000D, 500D)))
        Dim bc As New BarcodingViewModel()
        bc.SelectedPurchase = bc.AllPurchases.Single(Function(p) p.PurchaseId = id)
        bc.SelectedPendingItem = bc.PendingItems.Single()
        ' MC%, piece rate and gram rate are all set to zero, so the selling side has no rule of
        ' its own to work from.
        bc.SelectedMCPer = 0D
        bc.SlPieceRate = 0D
        bc.SellingGramRs = 0D
        ' The weight is set last, after the rules are zeroed, and the charges below are read at 5
        ' g.
        bc.Grwt = 5D
        ' Half the line's weight carries half its making charge: 500 / 10 x 5.
        Assert.Equal((250D, 250D), (bc.PurMChg.Value, bc.SlMChg.Value))
    End Sub

    <Fact>
    Public Sub CustomTag_OffersTheTagMasterWithItsTolerance()
        ' CustomTagViewModel takes its window (WPF): its own members run on an instance made without it.
        Sql("UPDATE tbl_Tags SET CorrFactor = 0.010 WHERE TagCode = 1; INSERT INTO tbl_Tags (TagCode, TagName, TagWt, CorrFactor) VALUES (2, 'STUDDED', 0.080, 0.005)")
        Dim vm = Uninitialized(Of CustomTagViewModel)()
        ' The private loader fills AvailableTags from the tag master.
        CallPrivate(vm, "LoadAvailableTags")
        ' Tag 1 is listed as PLAIN, the name the seed gives it.
        Assert.Equal({"PLAIN", "STUDDED"}, vm.AvailableTags.Select(Function(t) t.TagName))

        ' The window's list: choosing a tag shows its tolerance.
        vm.SelectedTag = vm.AvailableTags.Single(Function(t) t.TagName = "STUDDED")
        Assert.Equal(0.005D, vm.CorrFactorDisplay)

        ' A weight outside the tag's tolerance is not kept; one within it is kept on this PC.
        vm.NewTagWt = 0.09D
        UntilWpf(Sub() vm.Save())
        ' ReadValue returns "" for a value that was never written.
        Assert.Equal("", RegistryHelper.ReadValue("Tagwts", "TagWt_2"))
        vm.NewTagWt = 0.084D
        UntilWpf(Sub() vm.Save())
        ' The weight is stored as text under TagWt_ followed by the tag code, and tag 1's entry
        ' stays empty.
        Assert.Equal(("0.084", ""), (RegistryHelper.ReadValue("Tagwts", "TagWt_2"), RegistryHelper.ReadValue("Tagwts", "TagWt_1")))
    End Sub

    <Fact>
    Public Sub BarcodeSeries_AndTagMasters()
        ' Barcode Series page: a terminal's range; a second series for the same terminal is refused.
        Dim series As New BarcodeSeriesViewModel()
        ' A series is keyed by branch and terminal (TerNo), with a range from StNo to EdNo.
        series.SelectedBranchId = 1
        series.TerNo = 2
        series.StNo = 700001
        series.EdNo = 700999
        series.IsActive = True
        UntilWpf(Sub() series.SaveCommand.Execute(Nothing))
        series.RefreshCommand.Execute(Nothing)
        ' The list shows the seeded terminal-1 series from 500001 alongside the new one for
        ' terminal 2.
        Assert.Equal({"1:500001", "2:700001"}, series.SeriesList.Cast(Of DataRowView).Select(Function(r) $"{r("TerNo")}:{r("StNo")}"))
        ' SeriesId 0 asks for another new series, again for terminal 2.
        series.SeriesId = 0
        series.TerNo = 2
        series.StNo = 1
        series.EdNo = 2
        UntilWpf(Sub() series.SaveCommand.Execute(Nothing))
        ' The refusal leaves terminal 2's stored series as it was, starting at 700001.
        Assert.Equal(700001L, CLng(Scalar("SELECT StNo FROM tbl_Barcode_Series WHERE TerNo = 2")))
        ' No barcode has been used from the new series yet, so the next one is B followed by its
        ' first number.
        Assert.Equal("B700001", New BarcodingViewModel().GenerateNextBarcode(1, 2))

        ' Tags page.
        Dim tags As New TagsViewModel()
        tags.TagCode = 2
        ' The name is typed in lower case and saved upper-cased, as FANCY.
        tags.TagName = "fancy"
        tags.TagWt = 0.08D
        tags.CorrFactor = 0.01D
        UntilWpf(Sub() tags.SaveTagCommand.Execute(Nothing))
        Assert.Equal({"PLAIN", "FANCY"}, tags.TagsList.Cast(Of DataRowView).Select(Function(r) r("TagName").ToString()))
        GarsaVia.DBHelper.ExecuteSettingsAdvancedNonQuery("TAG", "DELETE", New With {.TagCode = 2}) ' after its confirmation box
        ' The delete went past the view model, so RefreshCommand rereads the list.
        tags.RefreshCommand.Execute(Nothing)
        Assert.Equal({"PLAIN"}, tags.TagsList.Cast(Of DataRowView).Select(Function(r) r("TagName").ToString()))
        ' A reload while the search matches nothing leaves no tag selected.
        tags.SearchText = "FANCY"
        tags.RefreshCommand.Execute(Nothing)
        Assert.Null(tags.SelectedTag)
    End Sub

    ' ---------------------------------------------------------------------------------------------
    '  Rate fixing and board rates
    ' ---------------------------------------------------------------------------------------------

    <Fact>
    Public Sub UnfixedPurchase_IsFixedAtARate()
        ' An unfixed bill: 10 g of 22 K booked at the provisional 91.6 rate.
        Dim bill As New PurchaseEntryViewModel()
        bill.SelectedSupplier = Supplier(bill, "S1001")
        ' The bill is held open to be fixed later, against a provisional rate and purity.
        bill.BillInvoiceNo = "KGH/U1"
        bill.BillMode = "Unfixed"
        bill.BillPurity = "91.6"
        bill.BillRate = 6180D
        ' The row is entered as 22 karat against the bill purity of 91.6.
        bill.PurchaseRows(0).Purity = "22"
        bill.PurchaseRows(0).Grwt = 10D
        bill.UpdateTotals()
        ' This is the bill that GET_UNFIXED_PURCHASES lists below.
        Dim id = Save(bill)

        ' RateFixingViewModel's loads end in WPF message boxes on error, so the screen's calls are made
        ' here with its payloads and its own selection and arithmetic run on an instance.
        Assert.Equal($"PF-{Date.Today.Year}-0001", CStr(GarsaVia.DBHelper.ExecuteRatefixingScalar("GENERATE_DOC_NO", Nothing)))
        Assert.Contains(GarsaVia.DBHelper.ExecuteRatefixing("GET_SUPPLIERS", Nothing).Rows.Cast(Of DataRow), Function(r) r("AcCode").ToString() = "S1001")
        ' The view model is made without its constructor, whose loads would show message boxes on
        ' error.
        Dim vm = Uninitialized(Of RateFixingViewModel)()
        vm.UnfixedPurchases = GarsaVia.DBHelper.ExecuteRatefixing("GET_UNFIXED_PURCHASES", New With {.AcCode = "S1001"})
        ' Choosing the row sets FixedQty to the 10 g still open and ProvisionalRate to 6,180.
        vm.SelectedPurchaseRow = vm.UnfixedPurchases.DefaultView(0)
        Assert.Equal((10D, 6180D), (vm.FixedQty, vm.ProvisionalRate))

        ' Fix 4 g at 6,300: 480 more payable; the rest stays open.
        vm.FixedQty = 4D
        vm.FinalRate = 6300D
        ' 4 g × (6,300 − 6,180) = 480. The final rate is higher than the provisional one, so the
        ' difference is an INCREASE.
        Assert.Equal((480D, "INCREASE"), (vm.RateDiffAmount, vm.DiffType))
        ' The screen's SAVE_FIXING payload is built from the view model's computed values.
        GarsaVia.DBHelper.ExecuteRatefixing("SAVE_FIXING", New With {
            .OpMode = "SAVE_FIXING", .BranchId = 1, .FixingDocNo = $"PF-{Date.Today.Year}-0001", .FixingDate = Date.Today.ToString("yyyy-MM-dd"),
            .PurchaseId = id, .SupplierAcCode = "S1001", .SupplierName = "KERALA GOLD HOUSE", .FixedQty = vm.FixedQty,
            .ProvisionalRate = vm.ProvisionalRate, .FinalRate = vm.FinalRate, .ProvisionalValue = vm.ProvisionalValue,
            .FinalValue = vm.FinalValue, .RateDiffAmount = vm.RateDiffAmount, .DiffType = vm.DiffType, .SupplierRef = "", .Remarks = ""})
        ' 10 − 4 = 6 g remains open on the bill.
        Assert.Equal(6D, CDec(GarsaVia.DBHelper.ExecuteRatefixing("GET_UNFIXED_PURCHASES", New With {.AcCode = "S1001"}).Rows(0)("RemainingQty")))

        ' More than is left is refused by the procedure too; the rest is fixed and the bill closes.
        Dim fixing = Function(qty As Decimal) CObj(New With {.OpMode = "SAVE_FIXING", .BranchId = 1, .FixingDocNo = "", .FixingDate = Date.Today.ToString("yyyy-MM-dd"),
            .PurchaseId = id, .SupplierAcCode = "S1001", .SupplierName = "KERALA GOLD HOUSE", .FixedQty = qty, .ProvisionalRate = 6180D, .FinalRate = 6100D,
            .ProvisionalValue = qty * 6180D, .FinalValue = qty * 6100D, .RateDiffAmount = qty * 80D, .DiffType = "DECREASE", .SupplierRef = "", .Remarks = ""})
        ' 7 g against the 6 g that remain is refused.
        Assert.Contains("cannot exceed remaining", Assert.ThrowsAny(Of Exception)(Function() GarsaVia.DBHelper.ExecuteRatefixing("SAVE_FIXING", fixing(7D))).Message)
        GarsaVia.DBHelper.ExecuteRatefixing("SAVE_FIXING", fixing(6D))
        ' Once all 10 g are fixed, the bill drops out of the unfixed list.
        Assert.Empty(GarsaVia.DBHelper.ExecuteRatefixing("GET_UNFIXED_PURCHASES", New With {.AcCode = "S1001"}).Rows)
        ' The fixing sent without a number was given 0002, and the bill is marked as rate-fixed.
        Assert.Equal(("PF-" & Date.Today.Year & "-0002", 1), (CStr(Scalar("SELECT MAX(FixingDocNo) FROM tbl_Rate_Fixing")), CInt(Scalar($"SELECT IsRateFixed FROM tbl_Purchase_Master WHERE PurchaseId = {id}"))))
    End Sub

    <Fact>
    Public Sub DailyBoardRates_AreShownAndSaved()
        ' Metal 4 and its 99.5 purity at 7,000 feed the standard-gold rows, and an 18K purity
        ' joins gold's. Each statement runs as its own command.
        Sql("INSERT INTO tbl_Metals (MetalId, MetalName, BaseRate) VALUES (4, 'STANDARD GOLD', 0)",
            "INSERT INTO tbl_Purities (PurityId, MetalId, PurityName, Karat, Fineness, Rate) VALUES (3, 4, '99.5', 99.5, 99.5, 7000), (4, 1, '18K', 18, 75, 5000)",
            "UPDATE tbl_Metals SET BaseRate = 90 WHERE MetalName = 'SILVER'")
        ' Finally clears the cache even if an assertion fails, so the reload below reads the
        ' database afresh.
        Try
            Dim vm = Partly(Of DailyRateViewModel)()
            ' The 99.5 rate as entered, followed by two rates derived from it.
            Assert.Equal({7000D, 7028.14D, 7034.47D}, vm.StandardGoldItems.Select(Function(i) i.Rate))
            Assert.Equal({"24K", "22K", "18K"}, vm.GoldPurityItems.Select(Function(i) i.PurityName))
            Assert.Equal(90D, vm.OtherMetalItems.Single(Function(i) i.MetalName = "SILVER").Rate)

            ' New rates typed in (the 99.5 rate carries the derived ones), saved as SaveDailyRates saves them.
            vm.StandardGoldItems(0).Rate = 7100D
            vm.GoldPurityItems.Single(Function(i) i.PurityName = "22K").Rate = 6500D
            vm.OtherMetalItems.Single(Function(i) i.MetalName = "SILVER").Rate = 95D
            ' The derived rows follow the edited 99.5 rate at once.
            Assert.Equal(7128.54D, vm.StandardGoldItems(1).Rate)
            ' The private core does the saving, without the message box that follows it.
            CallPrivate(vm, "SaveDailyRatesCore") ' SaveDailyRates then shows its message box
        Finally
            DataCache.Clear()
        End Try

        ' A new view model, built after the cache was cleared, reads the saved rates back.
        Dim again = Partly(Of DailyRateViewModel)()
        Assert.Equal(7100D, again.StandardGoldItems(0).Rate)
        Assert.Equal(6500D, again.GoldPurityItems.Single(Function(i) i.PurityName = "22K").Rate)
        Assert.Equal(95D, again.OtherMetalItems.Single(Function(i) i.MetalName = "SILVER").Rate)
        ' Today's rows in DailyRates number at least five.
        Assert.True(CLng(Scalar("SELECT COUNT(*) FROM DailyRates WHERE RateDate = CURDATE()")) >= 5)
    End Sub

    <Fact>
    Public Async Function BoardRateMonitor_FetchesThePublishedRatesAndRecordsTheirApproval() As Task
        ' A unique temporary file, so parallel or repeated runs never share it.
        Dim ratesFile = Path.Combine(Path.GetTempPath(), $"board-rates-{Guid.NewGuid():N}.json")
        ' The silver entry is written with a lower-case metalType, and it comes back upper-cased.
        File.WriteAllText(ratesFile, "{""publishedDate"": ""05/06/2026"", ""rates"": [" &
            "{""metalType"": ""GOLD"", ""purity"": ""916"", ""displayName"": ""Gold 22K (916)"", ""ratePerGram"": 7150.00}," &
            "{""metalType"": ""GOLD"", ""purity"": ""750"", ""displayName"": ""Gold 18K (750)"", ""ratePerGram"": 5860.00}," &
            "{""metalType"": ""silver"", ""purity"": ""999"", ""displayName"": ""Silver"", ""ratePerGram"": 98.00}]}")
        Try
            ' Not configured yet: the fetch fails and is recorded as failed.
            Dim failed = Await AkgsmaRateService.Instance.FetchAndRecordRatesAsync(True)
            Assert.Equal((False, "The board-rate feed address is not configured."), (failed.IsSuccess, failed.ErrorMessage))

            Using feed = StandIn.Server("BoardRateFeed", "--rates", ratesFile)
                ' The feed's Url, plus /rates, becomes the BOARD_RATE_FEED_URL setting that the
                ' service reads.
                Sql($"UPDATE tbl_System_Settings SET SettingValue = '{feed.Url}/rates' WHERE SettingKey = 'BOARD_RATE_FEED_URL'")
                Dim fetched = Await AkgsmaRateService.Instance.FetchAndRecordRatesAsync(True)
                Assert.True(fetched.IsSuccess, fetched.ErrorMessage)
                ' The published date text is kept exactly as the feed gave it.
                Assert.Equal("05/06/2026", fetched.PublishedDateText)
                ' Metal types are upper-cased, and rates are formatted with no decimals for the
                ' comparison.
                Assert.Equal({"GOLD 916 7150", "GOLD 750 5860", "SILVER 999 98"}, fetched.Rates.Select(Function(r) $"{r.MetalType} {r.Purity} {r.PublishedRate:0}"))
            End Using

            ' Table 0 holds the fetch status and table 1 the published rates.
            Dim live = AkgsmaRateService.Instance.GetDbLiveRates()
            Assert.False(IsDBNull(live.Tables(0).Rows(0)("LastSuccessfulFetchAt")))
            Assert.Equal(3, live.Tables(1).Rows.Count)
            ' The published text is read day first and month second.
            Assert.Equal(New Date(2026, 6, 5), CDate(live.Tables(1).Rows(0)("PublishedDateTime")))
            ' One fetch row for the failure and one for the success.
            Assert.Equal(2L, CLng(Scalar("SELECT COUNT(*) FROM tbl_Board_Rate_Fetches")))

            ' The Daily Rate screen compares them with the ERP rates (its monitor hands it the result
            ' through the dispatcher); confirming records the approval.
            Dim vm = Partly(Of DailyRateViewModel)()
            ' The monitor's last result is handed straight to the private updater, with no
            ' dispatcher involved.
            CallPrivate(vm, "UpdateAkgsmaRowsFromResult", AkgsmaRateService.Instance.LastResult)
            Dim gold22 = vm.AkgsmaRates.Single(Function(r) r.MetalType = "GOLD" AndAlso r.Purity = "916")
            ' For 916 the published 7,150 sits beside the ERP's 6,000.
            Assert.Equal((7150D, 6000D), (gold22.PublishedRate, gold22.CurrentErpRate))
            ' The published and ERP rates differ, so confirmation is still pending.
            Assert.True(vm.HasUnconfirmedChanges)
            ' Each row is copied into an AkgsmaRateDto and saved with the user, branch 1, this
            ' company and a note.
            AkgsmaRateService.Instance.SaveApproval(vm.AkgsmaRates.Select(Function(r) New AkgsmaRateDto With {
                .MetalType = r.MetalType, .Purity = r.Purity, .DisplayName = r.DisplayName, .PublishedRate = r.PublishedRate,
                .CurrentErpRate = r.CurrentErpRate}).ToList(), "ADMIN", 1, Company, "Manually confirmed from AKGSMA Board Rate monitor")
            ' The approval keeps both the published and the ERP rate for each purity.
            Assert.Equal((7150D, 6000D), (CDec(Scalar("SELECT PublishedRate FROM tbl_Board_Rate_Approval_Rates WHERE Purity = '916'")), CDec(Scalar("SELECT CurrentErpRate FROM tbl_Board_Rate_Approval_Rates WHERE Purity = '916'"))))
        Finally
            ' The rates file is removed even when an assertion above fails.
            File.Delete(ratesFile)
        End Try
    End Function

    ' ---------------------------------------------------------------------------------------------
    '  Invoice import
    ' ---------------------------------------------------------------------------------------------

    <Fact>
    Public Async Function AzureSettings_TestTheConnectionAndKeepTheEndpoint() As Task
        Using service = StandIn.Server("DocumentAnalysisApi", "--key", "stand-in-key")
            ' The endpoint is passed with a trailing slash here and without one below, so both
            ' forms get tested.
            Dim ok = Await AzureDocumentIntelligenceService.TestConnectionAsync(service.Url & "/", "stand-in-key")
            Assert.True(ok.Item1, ok.Item2)
            ' A wrong key gives False, and the message carries the server's 401.
            Dim refused = Await AzureDocumentIntelligenceService.TestConnectionAsync(service.Url, "wrong-key")
            Assert.False(refused.Item1)
            Assert.Contains("401", refused.Item2)
        End Using
        ' The dialog's Save.
        RegistryHelper.SetAzureDocIntelligenceEndpoint(" http://127.0.0.1:1 ")
        RegistryHelper.SetAzureDocIntelligenceKey("k")
        ' An empty model falls back to prebuilt-invoice.
        RegistryHelper.SetAzureDocIntelligenceModel("")
        ' The endpoint and the key are both set, which is enough for IsConfigured.
        Assert.True(AzureDocumentIntelligenceService.IsConfigured())
        Assert.Equal(("http://127.0.0.1:1", "prebuilt-invoice"), (AzureDocumentIntelligenceService.GetEndpoint(), AzureDocumentIntelligenceService.GetModelId()))
    End Function

    <Fact>
    Public Async Function InvoiceFile_ImportedThroughTheDocumentAnalysisService_AndSavedAsAPurchase() As Task
        ' The second item's description is a parameter, so the next invoice can repeat it for the
        ' learned correction.
        Dim pdf = InvoicePdf("KGH/26/77", "22KT GOLD CHAIN")
        Try
            Using service = StandIn.Server("DocumentAnalysisApi", "--key", "stand-in-key")
                ' The analysis service is pointed at the server through the same registry settings
                ' that the dialog saves.
                RegistryHelper.SetAzureDocIntelligenceEndpoint(service.Url)
                RegistryHelper.SetAzureDocIntelligenceKey("stand-in-key")
                RegistryHelper.SetAzureDocIntelligenceModel("prebuilt-invoice")

                ' RunParser: analyse, match the supplier, apply what was learned, validate, log.
                Dim result = Await New AzureDocumentIntelligenceService().AnalyzeInvoiceAsync(pdf)
                ' The dotted invoice date in the text is parsed into a Date, and the GSTIN is
                ' taken from the supplier block.
                Assert.Equal(("KGH/26/77", New Date(2026, 6, 5), "32AABCK1234F1Z5"), (result.Header.InvoiceNo.Value, result.Header.InvoiceDate.Value, result.Supplier.SupplierGSTIN.Value))
                ' Each table line yields its description, its gross weight, its amount and an item
                ' inferred from the description (RING, CHAIN).
                Assert.Equal({"22KT GOLD RING|10.000|60000.00|RING", "22KT GOLD CHAIN|5.000|30000.00|CHAIN"},
                             result.Items.Select(Function(i) $"{i.Description.Value}|{i.GrossWeight.Value:F3}|{i.Amount.Value:F2}|{i.Item.Value}"))
                ' Taxable 90,000, plus CGST and SGST of 1,350 each at 1.5%, makes the final
                ' 92,700.
                Assert.Equal((90000D, 1350D, 1350D, 92700D), (result.TaxSummary.TaxableAmount.Value, result.TaxSummary.CGSTAmount.Value, result.TaxSummary.SGSTAmount.Value, result.TaxSummary.FinalAmount.Value))
                Assert.Contains("Invoice No: KGH/26/77", result.RawText)
                ' The private resolver matches the GSTIN and name to supplier S1001. It is called
                ' on an instance made without the constructor.
                Dim supplierId = CStr(CallPrivate(Uninitialized(Of InvoiceImportViewModel)(), "ResolveSupplierId", result.Supplier.SupplierGSTIN.Value, result.Supplier.SupplierName.Value))
                Assert.Equal("S1001", supplierId)
                ' Warnings may remain, but no message may be an error.
                Assert.DoesNotContain(InvoiceValidationService.ValidateInvoice(result), Function(m) Not m.IsWarning)
                ' The log call returns the id under which the extracted fields are stored next.
                Dim logId = Await InvoiceImportRepository.LogImportMetricsAsync(result, 0, 1200, 5, "SUCCESS", "")
                Await InvoiceImportRepository.SaveExtractedFieldsAsync(logId, result)
                ' The invoice number is stored as an extracted field under that log id.
                Assert.Equal("KGH/26/77", CStr(Scalar($"SELECT ExtractedValue FROM wb_ai_extracted_fields WHERE LogId = {logId} AND FieldName = 'InvoiceNo'")))

                ' Save: the user's item correction is learned, the invoice becomes a purchase of the supplier.
                result.Items(1).Item.Value = "NECKLACE"
                ' The learning key is ItemType_ followed by the description, recording CHAIN
                ' corrected to NECKLACE for this supplier.
                Await InvoiceCorrectionLearningService.SaveCorrectionAsync(supplierId, "ItemType_22KT GOLD CHAIN", "CHAIN", "NECKLACE", "22KT GOLD CHAIN")
                Assert.True(Await InvoiceImportRepository.SavePurchaseTransactionAsync(result, supplierId))
                ' PurchaseId 0 with the bill number finds the saved purchase by its number.
                Dim bill = GarsaVia.DBHelper.ExecutePurchaseGenDataSet("GET_PURCHASE_BY_ID", New With {.PurchaseId = 0L, .BillInvoiceNo = "KGH/26/77", .Tid = "KGH/26/77"})
                Assert.Equal(("S1001", 92700D), (bill.Tables(0).Rows(0)("SupplierId").ToString(), CDec(bill.Tables(0).Rows(0)("NetAmount"))))
                ' Both lines are saved with their weights of 10 g and 5 g.
                Assert.Equal({10D, 5D}, bill.Tables(1).Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Grwt"))))
                Assert.Equal("GOLD JEWELLERY", bill.Tables(0).Rows(0)("BillCategory").ToString()) ' the category of the metal its lines name
                ' The imported bill is offered for barcoding under its invoice number.
                Assert.Contains(New BarcodingViewModel().AllPurchases, Function(p) p.PurchaseNo = "KGH/26/77")
                ' Saving the same invoice a second time is refused.
                Dim again = Await Assert.ThrowsAnyAsync(Of Exception)(Function() InvoiceImportRepository.SavePurchaseTransactionAsync(result, supplierId))
                Assert.Contains("already exists", again.Message)

                ' The next invoice of that supplier comes in with the learned item.
                Dim pdf2 = InvoicePdf("KGH/26/78", "22KT GOLD CHAIN")
                Try
                    Dim nextOne = Await New AzureDocumentIntelligenceService().AnalyzeInvoiceAsync(pdf2)
                    ' Learned corrections are applied after analysis, so the item inferred as
                    ' CHAIN becomes NECKLACE.
                    Await InvoiceCorrectionLearningService.ApplyLearnedCorrectionsAsync(supplierId, nextOne)
                    Assert.Equal("NECKLACE", nextOne.Items(1).Item.Value)
                Finally
                    ' Each temporary PDF is deleted in its own Finally block.
                    File.Delete(pdf2)
                End Try
            End Using
        Finally
            File.Delete(pdf)
        End Try
    End Function

    ' ---------------------------------------------------------------------------------------------
    '  Reports
    ' ---------------------------------------------------------------------------------------------

    <Fact>
    Public Sub PurchaseReport_SearchesPrintsAndDeletes()
        Dim kgh = Save(NewBill("KGH/21", "S1001", (5D, 6000D, 0D)))
        Dim mc = Save(NewBill("MC/21", "S1002", (3D, 6000D, 0D)))
        ' The third bill is old gold, saved through ExecuteOldPurchase.
        Dim old As New OldPurchaseEntryViewModel()
        old.SupplierName = "GEETHA"
        old.PurchaseRows(0).Grwt = 2D
        old.PurchaseRows(0).Rate = 5000D
        old.UpdateTotals()
        SaveOld(old, Sub(p) GarsaVia.DBHelper.ExecuteOldPurchase("SAVE_OLD_PURCHASE", p))

        Dim vm As New PurchaseReportViewModel()
        Assert.Equal(3, vm.TotalCount) ' supplier bills and old gold alike
        ' Choosing S1002 and searching narrows the list to MC/21.
        vm.SelectedSupplier = vm.SuppliersList.Single(Function(s) s.AcCode = "S1002")
        vm.SearchCommand.Execute(Nothing)
        Assert.Equal(mc, CLng(vm.PurchasesList.Cast(Of DataRowView).Single()("PurchaseId")))
        ' S1002's bill is interstate, so the report's IGST total equals the bill's stored TotIgst.
        Assert.Equal(CDec(Scalar($"SELECT TotIgst FROM tbl_Purchase_Master WHERE PurchaseId = {mc}")), vm.TotalIgst)

        ' Print reads the bill back (PURCHASE_PRINT for a supplier's voucher: header, lines, services;
        ' OLD_PURCHASE_PRINT for an old-gold bill of supply) and draws it with the Windows fonts.
        Dim voucher = GarsaVia.DBHelper.ExecutePurchaseReportsDataSet("PURCHASE_PRINT", New Dictionary(Of String, Object) From {{"PurchaseId", mc}})
        ' The supplier's GSTIN begins with state 27 while the branch's state code is 32, which is
        ' why this bill carries IGST.
        Assert.Equal(("27AAACM5678K1Z2", "32", 3D), (voucher.Tables(0).Rows(0)("SupplierGstin").ToString(), voucher.Tables(0).Rows(0)("BranchStateCode").ToString(), CDec(voucher.Tables(1).Rows(0)("Grwt"))))
        ' An old-gold bill is read for printing by its invoice number, with PurchaseId 0.
        Dim bos = GarsaVia.DBHelper.ExecutePurchaseReportsDataSet("OLD_PURCHASE_PRINT", New Dictionary(Of String, Object) From {{"PurchaseId", 0L}, {"InvoiceNo", old.BillInvoiceNo}})
        Assert.Equal(("GEETHA", 2D), (bos.Tables(0).Rows(0)("CustomerName").ToString(), CDec(bos.Tables(1).Rows(0)("Grwt"))))

        ' Delete (after the captcha): refused once the lot is being tagged, else the bill and its postings go.
        Sql($"INSERT INTO tbl_Temp_Barcodes (Barcode, PurchaseId) VALUES ('B999', {kgh})")
        ' The refusal comes back as the status BARCODED, not as an exception.
        Assert.Equal("BARCODED", DeletePurchase(kgh))
        Assert.Equal("SUCCESS", DeletePurchase(mc))
        ' The sum of three counts is zero: the bill, its stock movements and its vouchers are all
        ' gone.
        Assert.Equal(0L, CLng(Scalar($"SELECT (SELECT COUNT(*) FROM tbl_Purchase_Master WHERE PurchaseId = {mc}) + (SELECT COUNT(*) FROM tbl_Stock_Movements WHERE DocId = {mc}) + (SELECT COUNT(*) FROM tbl_Acc_Vouchers WHERE SourceId = {mc})")))
    End Sub

    <Fact>
    Public Sub PurchaseDocuments_AreUploadedListedAndDeleted()
        Dim id = Save(NewBill("KGH/31", "S1001", (5D, 6000D, 0D)))
        ' DocumentUploadViewModel's SAVE_DOC payload (UploadFile of a PDF), then its own list.
        Dim pdfBase64 = Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("%PDF-1.4 scanned bill"))
        ' The document procedure takes snake_case keys, op_mode included.
        GarsaVia.DBHelper.ExecuteDocSave("SAVE_DOC", New With {
            .op_mode = "SAVE_DOC", .doc_type = "PURCHASE", .purchase_id = id, .bill_invoice_no = "KGH/31", .bill_date = Date.Today.ToString("yyyy-MM-dd"),
            .trdate = Date.Today.ToString("yyyy-MM-dd"), .doc_name = "bill.pdf", .mime_type = "application/pdf", .file_base64 = pdfBase64,
            .file_size = 21, .remarks = "", .created_by = "ADMIN"})

        ' Its GET_DOCS payload, read back through its own column lookups (its list holds WPF images).
        Dim docs = GarsaVia.DBHelper.ExecuteDocSave("GET_DOCS", New With {.op_mode = "GET_DOCS", .doc_type = "PURCHASE", .purchase_id = id, .bill_invoice_no = "KGH/31"})
        Dim doc = docs.Rows.Cast(Of DataRow).Single()
        ' GetColumnString tries the names in order and uses the first column that exists.
        Dim col = Function(names As String()) DocumentUploadViewModel.GetColumnString(docs, doc, names)
        ' The bill date comes back formatted as dd-MM-yyyy.
        Assert.Equal(("bill.pdf", "application/pdf", pdfBase64, Date.Today.ToString("dd-MM-yyyy")),
                     (col({"DocName", "doc_name"}), col({"MimeType", "mime_type"}), col({"FileBase64", "file_base64"}), col({"BillDateFormatted", "bill_date"})))

        ' DeleteDocument's DELETE_DOC payload; the bill then has no documents.
        Dim docId = DocumentUploadViewModel.GetColumnLong(docs, doc, "DocId", "doc_id", "id")
        Dim del = GarsaVia.DBHelper.ExecuteDocSave("DELETE_DOC", New With {.op_mode = "DELETE_DOC", .doc_type = "PURCHASE", .doc_id = docId})
        Assert.Equal("SUCCESS", del.Rows(0)("Status").ToString())
        ' After the delete, GET_DOCS returns no rows for the bill.
        Assert.Empty(GarsaVia.DBHelper.ExecuteDocSave("GET_DOCS", New With {.op_mode = "GET_DOCS", .doc_type = "PURCHASE", .purchase_id = id, .bill_invoice_no = "KGH/31"}).Rows)
    End Sub

    <Fact>
    Public Sub OldPurchaseReport_SearchesPrintsAndDeletes()
        For Each name In {"LEELA", "SUMA"}
            Dim entry As New OldPurchaseEntryViewModel()
            entry.SupplierName = name
            entry.PurchaseRows(0).Grwt = 4D
            entry.PurchaseRows(0).Rate = 5000D
            entry.UpdateTotals()
            ' Each bill is 4 g × 5,000 = 20,000.
            SaveOld(entry, Sub(p) GarsaVia.DBHelper.ExecuteOldPurchase("SAVE_OLD_PURCHASE", p))
        Next

        Dim vm As New OldPurchaseReportViewModel()
        vm.SearchCommand.Execute(Nothing)
        ' Two bills, 8 g and 40,000 in all.
        Assert.Equal((2, 8D, 40000D), (vm.TotalCount, vm.TotalGrwt, vm.TotalNetAmount))
        ' The lower-case query still finds SUMA's bill.
        vm.SearchQuery = "suma"
        vm.SearchCommand.Execute(Nothing)
        Dim billNo = vm.OldPurchasesList.Cast(Of DataRowView).Single()("BillInvoiceNo").ToString()

        ' PrintBillAction's read is keyed by bill number only.
        Dim bos = GarsaVia.DBHelper.ExecutePurchaseReportsDataSet("OLD_PURCHASE_PRINT", New With {.BillInvoiceNo = billNo}) ' PrintBillAction's data
        Assert.Equal(("SUMA", 4D, 20000D), (bos.Tables(0).Rows(0)("CustomerName").ToString(), CDec(bos.Tables(1).Rows(0)("Grwt")), CDec(bos.Tables(1).Rows(0)("Amount"))))

        ' The old-bill delete is also keyed by bill number and reports its outcome as a status.
        Dim del = GarsaVia.DBHelper.ExecutePurchaseReports("OLD_PURCHASE_DELETE", New With {.BillInvoiceNo = billNo})
        Assert.Equal("SUCCESS", del.Rows(0)("Status").ToString())
        vm.SearchQuery = ""
        vm.SearchCommand.Execute(Nothing)
        ' With the query cleared, one bill remains.
        Assert.Equal(1, vm.TotalCount)
    End Sub

    <Fact>
    Public Sub OldPurchaseReport_NetTotalAndReprintCarryTheSavedRoundOff()
        Dim entry As New OldPurchaseEntryViewModel()
        entry.SupplierName = "RAVI"
        entry.PurchaseRows(0).Grwt = 4D
        entry.PurchaseRows(0).Rate = 5000D
        entry.UpdateTotals()
        ' RoundOff is set after UpdateTotals, and the report's net is 20,000 + 0.50.
        entry.RoundOff = 0.5D
        SaveOld(entry, Sub(p) GarsaVia.DBHelper.ExecuteOldPurchase("SAVE_OLD_PURCHASE", p))
        Dim report As New OldPurchaseReportViewModel() With {.SearchQuery = "ravi"}
        report.SearchCommand.Execute(Nothing)
        Dim billNo = report.OldPurchasesList.Cast(Of DataRowView).Single()("BillInvoiceNo").ToString()
        Assert.Equal(20000.5D, report.TotalNetAmount)

        ' PdfStrings gives the PDF's text pieces in order.
        Dim text = SalesTests.PdfStrings(ReprintOldBill(report, billNo))
        ' The first piece after the "Round off" label is the round-off and the third is the net.
        Assert.Equal(("0.50", "₹ 20,000.50"), (text(text.IndexOf("Round off") + 1), text(text.IndexOf("Round off") + 3)))
    End Sub

    ''' <summary>
    ''' The report's Print, which writes the bill to Invoices (then opens a WPF viewer); its
    ''' template reads the fonts folder.
    ''' </summary>
    Private Shared Function ReprintOldBill(report As OldPurchaseReportViewModel, billNo As String) As String
        ' The slashes in the bill number become underscores, so the bill number can be used in the
        ' file name.
        Dim pdf = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Invoices", $"OldPurchaseInvoice_{billNo.Replace("/", "_")}.pdf")
        ' Any earlier file is removed, so the returned path can only point to this print's output.
        If File.Exists(pdf) Then File.Delete(pdf)
        ' The print runs inside WithWindowsFonts, and UntilWpf carries its WPF part.
        SalesTests.WithWindowsFonts(Sub() UntilWpf(Sub() report.PrintBillCommand.Execute(billNo)))
        Return pdf
    End Function

    <Fact>
    Public Sub OldPurchaseReport_ReprintCarriesRowsPastTheItemSlotToASecondPage()
        ' The item slot holds twelve rows: the thirteenth goes on a second page, with the totals
        ' drawn once after it instead of over the rows.
        Dim entry As New OldPurchaseEntryViewModel()
        entry.SupplierName = "MANI"
        ' Thirteen rows: the first already exists, and each later pass adds one before filling it.
        For i = 0 To 12
            If i > 0 Then entry.AddRowCommand.Execute(Nothing)
            entry.PurchaseRows(i).Grwt = 1D
            entry.PurchaseRows(i).Rate = 5000D
        Next
        entry.UpdateTotals()
        SaveOld(entry, Sub(p) GarsaVia.DBHelper.ExecuteOldPurchase("SAVE_OLD_PURCHASE", p))
        Dim report As New OldPurchaseReportViewModel() With {.SearchQuery = "mani"}
        report.SearchCommand.Execute(Nothing)
        Dim billNo = report.OldPurchasesList.Cast(Of DataRowView).Single()("BillInvoiceNo").ToString()

        Dim pdf = ReprintOldBill(report, billNo)
        Dim text = SalesTests.PdfStrings(pdf)
        ' Two pages, a single TOTAL, and 13 × 5,000 = 65,000 six pieces after it.
        Assert.Equal((2, 1, "65,000.00"), (New iTextSharp.text.pdf.PdfReader(pdf).NumberOfPages, text.FindAll(Function(t) t = "TOTAL").Count, text(text.IndexOf("TOTAL") + 6)))
    End Sub

    <Fact>
    Public Sub OldPurchaseEntry_ElevenBillsInARowGetElevenNumbers()
        ' Each opening offers the next number and the save keeps it: the tenth was once cut to /1, overwriting the first.
        Dim billNos As New List(Of String)
        For i = 1 To 11
            Dim vm As New OldPurchaseEntryViewModel()
            vm.SupplierName = $"CUSTOMER {i}"
            ' Each bill gets a different weight (i grams), so no two bills are the same.
            vm.PurchaseRows(0).Grwt = i
            vm.PurchaseRows(0).Rate = 5000D
            vm.UpdateTotals()
            ' The offered number is kept before saving, to show that each save keeps it.
            billNos.Add(vm.BillInvoiceNo)
            SaveOld(vm, Sub(p) GarsaVia.DBHelper.ExecuteOldPurchase("SAVE_OLD_PURCHASE", p))
        Next
        ' Eleven distinct numbers, the last ending in /11, and eleven saved rows.
        Assert.Equal(11, billNos.Distinct().Count())
        Assert.EndsWith("/11", billNos.Last())
        Assert.Equal(11L, CLng(Scalar("SELECT COUNT(*) FROM tbl_Purchase_Master WHERE DocType = 'OLD_PURCHASE'")))
    End Sub

    ' ---------------------------------------------------------------------------------------------
    '  Helpers
    ' ---------------------------------------------------------------------------------------------

    Private Shared Function Supplier(vm As PurchaseEntryViewModel, acCode As String) As SupplierItem
        Return vm.SuppliersList.Single(Function(s) s.AcCode = acCode)
    End Function

    ''' <summary>A bill on the purchase screen: supplier, bill number, then one row per (grwt, rate, mchg).</summary>
    Private Shared Function NewBill(billNo As String, supplierCode As String, ParamArray rows As (Grwt As Decimal, Rate As Decimal, Mchg As Decimal)()) As PurchaseEntryViewModel
        Dim vm As New PurchaseEntryViewModel()
        ' The supplier is chosen before anything else, since IsLocalSupplier and TDS depend on it.
        vm.SelectedSupplier = Supplier(vm, supplierCode)
        vm.BillInvoiceNo = billNo
        For i As Integer = 0 To rows.Length - 1
            ' The screen starts with one row, so rows after the first are added through
            ' AddRowCommand.
            If i > 0 Then vm.AddRowCommand.Execute(Nothing)
            Dim row = vm.PurchaseRows(i)
            row.Grwt = rows(i).Grwt
            row.Rate = rows(i).Rate
            row.Mchg = rows(i).Mchg
        Next
        ' UpdateTotals runs once after all rows are filled, to compute the totals, the GST and the
        ' TDS.
        vm.UpdateTotals()
        Return vm
    End Function

    ''' <summary>SaveEntry's SAVE_PURCHASE call with the payload it builds; returns the PurchaseId.</summary>
    Private Shared Function Save(vm As PurchaseEntryViewModel) As Long
        ' The HSN comes from the first CategoriesTable row whose name matches BillCategory.
        Dim hsn = vm.CategoriesTable.Select($"CategoryName = '{vm.BillCategory}'")(0)("HSN").ToString()
        ' Only rows with Grwt above zero are sent, numbered 1 onward after filtering. Each line's
        ' GST is rounded to two decimals: 1,000 at 1.5% gives 15.00.
        Dim details = vm.PurchaseRows.Where(Function(r) r.Grwt > 0).Select(Function(r, i) CObj(New With {
            .SlNo = i + 1, .Description = r.Description.ToUpper(), .Unit = r.Unit, .Grwt = r.Grwt, .Stwt = r.Stwt, .Dwt = r.Dwt,
            .Adwt = r.Adwt, .Ntwt = r.Ntwt, .Rate = r.Rate, .Purity = r.Purity.ToUpper(), .Touch = r.Touch, .Pure = r.Pure,
            .Schg = r.Schg, .Dchg = r.Dchg, .Achg = r.Achg, .Mchg = r.Mchg, .MtlCost = r.MtlCost, .RowAmount = r.TotalAmount,
            .CGSTPer = vm.CGSTPer, .SGSTPer = vm.SGSTPer, .IGSTPer = vm.IGSTPer,
            .CGSTAmount = Math.Round(r.TotalAmount * (vm.CGSTPer / 100D), 2), .SGSTAmount = Math.Round(r.TotalAmount * (vm.SGSTPer / 100D), 2),
            .IGSTAmount = Math.Round(r.TotalAmount * (vm.IGSTPer / 100D), 2), .HSN = hsn, .HSNCode = hsn})).ToList()
        ' Services need a name and a value above zero. For a local supplier the tax splits into
        ' CGST and SGST at half the rate each; otherwise the whole goes to IGST (18% on 200: 18 +
        ' 18 or 36).
        Dim services = vm.ServiceRows.Where(Function(s) Not String.IsNullOrWhiteSpace(s.Service) AndAlso s.Value > 0).Select(Function(s) CObj(New With {
            .ServiceName = s.Service.ToUpper(), .HSN = If(s.HSN, ""), .HSNCode = If(s.HSN, ""), .ServiceBillNo = If(s.BillNo, "").ToUpper(),
            .ServiceValue = s.Value, .CGSTAmount = If(vm.IsLocalSupplier, s.CGST, 0D), .SGSTAmount = If(vm.IsLocalSupplier, s.SGST, 0D),
            .IGSTAmount = If(vm.IsLocalSupplier, 0D, s.CGST + s.SGST), .CGSTPer = If(vm.IsLocalSupplier, s.GstPer / 2D, 0D),
            .SGSTPer = If(vm.IsLocalSupplier, s.GstPer / 2D, 0D), .IGSTPer = If(vm.IsLocalSupplier, 0D, s.GstPer),
            .TotalAmount = s.Total, .Rdof = s.Rdof, .NetAmount = s.NetAmount})).ToList()
        ' The branch is the supplier's, or 1 when it has none. Text fields are upper-cased and
        ' remarks trimmed.
        Dim result = GarsaVia.DBHelper.ExecutePurchase("SAVE_PURCHASE", New With {
            .PurchaseId = vm.CurrentPurchaseId, .BranchId = vm.SelectedSupplier.BranchId.GetValueOrDefault(1),
            .BillInvoiceNo = vm.BillInvoiceNo.ToUpper(), .BillDate = vm.BillDate.ToString("yyyy-MM-dd"), .SupplierId = vm.SelectedSupplier.AcCode,
            .ReceiptType = vm.ReceiptType.ToUpper(), .BillMode = vm.BillMode.ToUpper(), .BillRate = vm.BillRate,
            .BillPurity = If(vm.BillPurity, "").ToUpper(), .BillCategory = vm.BillCategory.ToUpper(), .TaxableValue = vm.TaxableValue,
            .TotCgst = vm.CGSTAmount, .TotSgst = vm.SGSTAmount, .TotIgst = vm.IGSTAmount, .RoundOff = vm.RoundOff,
            .TdsAmount = vm.TDSAmount, .NetAmount = vm.NetAmount, .TotalAmount = vm.TotalAmount, .Remarks = If(vm.Remarks, "").Trim(),
            .Details = details, .Services = services})
        ' The procedure returns the bill's id in its first row.
        Return CLng(result.Rows(0)("PurchaseId"))
    End Function

    ''' <summary>CHECK_DUPLICATE_BILL as the purchase screen sends it.</summary>
    Private Shared Function DuplicateCount(vm As PurchaseEntryViewModel) As Integer
        ' The number and the supplier code are trimmed and upper-cased, so kgh/7 counts against
        ' KGH/7.
        Return CInt(GarsaVia.DBHelper.ExecutePurchaseGenScalar("CHECK_DUPLICATE_BILL", New With {
            .BranchId = vm.SelectedSupplier.BranchId.GetValueOrDefault(1), .BillInvoiceNo = vm.BillInvoiceNo.Trim().ToUpper(),
            .SupplierId = vm.SelectedSupplier.AcCode.Trim().ToUpper(), .PurchaseId = vm.CurrentPurchaseId}))
    End Function

    ''' <summary>The tag screen: pick the pending line, the item and its make, type the weight, Save (SaveTag; its
    ''' closing message box is WPF).</summary>
    Private Shared Sub TagLine(bc As BarcodingViewModel, line As BarcodingRowViewModel, item As String, grwt As Decimal)
        bc.SelectedPendingItem = line
        ' The item is picked by name with Single, so it must appear exactly once among the set
        ' items.
        bc.SelectedSetItem = bc.SetItemsList.Single(Function(i) i.Name = item)
        ' Single requires the chosen item to have exactly one make.
        bc.SelectedMakeLookup = bc.MakesLookupList.Single()
        bc.Grwt = grwt
        ' The weight is set before the save, and UntilWpf runs SaveTagCommand.
        UntilWpf(Sub() bc.SaveTagCommand.Execute(Nothing))
    End Sub

    ''' <summary>One table of BARCODE_REPORTS as PurchaseBarcodingReportsWindow reads it: 0 finalised, 1 in progress, 2 pending.</summary>
    Private Shared Function BarcodeReport(table As Integer) As List(Of DataRow)
        Return GarsaVia.DBHelper.ExecutePurchaseReportsDataSet("BARCODE_REPORTS", Nothing).Tables(table).Rows.Cast(Of DataRow)().ToList()
    End Function

    ''' <summary>SaveEntry's SAVE_OLD_PURCHASE payload (both old-purchase screens send the same).</summary>
    Private Shared Sub SaveOld(vm As Object, send As Action(Of Object))
        ' vm is late-bound, so either old-purchase screen can be passed. Only rows with weight are
        ' sent, numbered from 1.
        Dim rows = CType(vm.PurchaseRows, IEnumerable(Of PurchaseRowViewModel)).Where(Function(r) r.Grwt > 0).Select(Function(r, i) CObj(New With {
            .Slno = i + 1, .ItemName = If(r.ItemName, "").ToUpper(), .Grwt = r.Grwt, .Stwt = r.Stwt, .Dipwt = r.Dipwt, .Ntwt = r.Ntwt,
            .Purity = If(r.Purity, "").ToUpper(), .XrfValue = r.XrfValue, .Rate = r.Rate, .Schg = r.Schg, .Dchg = r.Dchg,
            .Amount = r.TotalAmount, .TaxOldType = If(r.TaxOldType, "").ToUpper()})).ToList()
        ' The branch is fixed at 1 and the address fields are sent empty.
        send(New With {
            .BranchId = 1, .BillInvoiceNo = CStr(vm.BillInvoiceNo).ToUpper(), .BillDate = CDate(vm.BillDate).ToString("yyyy-MM-dd"),
            .BillCategory = CStr(vm.BillCategory).ToUpper(), .CustomerName = CStr(vm.SupplierName).ToUpper(), .Mobile = If(CStr(vm.Mobile), ""),
            .Address1 = "", .Address2 = "", .Pin = "", .Post = "", .District = "", .State = "", .TotalAmount = CDec(vm.TotalAmount),
            .NetAmount = CDec(vm.NetAmount), .Remarks = "", .Details = rows})
    End Sub

    ''' <summary>PURCHASE_DELETE as the purchase report sends it once the captcha is passed.</summary>
    Private Shared Function DeletePurchase(id As Long) As String
        Return GarsaVia.DBHelper.ExecutePurchaseReports("PURCHASE_DELETE", New Dictionary(Of String, Object) From {{"PurchaseId", id}}).Rows(0)("Status").ToString()
    End Function

    ''' <summary>A supplier's invoice as a PDF (written with iTextSharp, as the program writes its own).</summary>
    Private Shared Function InvoicePdf(invoiceNo As String, secondItem As String) As String
        ' A unique temporary path that the caller deletes.
        Dim file = Path.Combine(Path.GetTempPath(), $"invoice-{Guid.NewGuid():N}.pdf")
        ' The lines are laid out as an invoice: supplier, GSTIN, number, date, a table with its
        ' columns split by pipes, and the tax totals.
        Dim lines = {"KERALA GOLD HOUSE", "GSTIN: 32AABCK1234F1Z5", "Address: MG Road, Ernakulam", "TAX INVOICE",
                     $"Invoice No: {invoiceNo}", "Invoice Date: 05.06.2026", "BILLED TO:", "SREE JEWELLERS", "Customer GSTIN: 32AAAFX0000X1Z2",
                     "SlNo | Description | HSN Code | Gross Wt | Net Wt | Rate/gm | Stone Charge | Amount",
                     "1 | 22KT GOLD RING | 711319 | 10.000 | 10.000 | 6000.00 | 0.00 | 60000.00",
                     $"2 | {secondItem} | 711319 | 5.000 | 5.000 | 6000.00 | 0.00 | 30000.00",
                     "Taxable Value: 90000.00", "CGST (1.5%): 1350.00", "SGST (1.5%): 1350.00", "Final Amount: 92700.00"}
        Using fs As New FileStream(file, FileMode.Create)
            Dim doc As New iTextSharp.text.Document(iTextSharp.text.PageSize.A4)
            ' The writer ties the document to the file stream.
            iTextSharp.text.pdf.PdfWriter.GetInstance(doc, fs)
            doc.Open()
            For Each l In lines
                doc.Add(New iTextSharp.text.Paragraph(l, iTextSharp.text.FontFactory.GetFont(iTextSharp.text.FontFactory.HELVETICA, 10)))
            Next
            ' The document is closed before the stream's Using ends, so the PDF is complete before
            ' the file closes.
            doc.Close()
        End Using
        Return file
    End Function

    Private Shared Function Scalar(sql As String) As Object
        ' Each call opens its own connection and closes it with Using.
        Using cn = GarsaVia.DBHelper.CreateConnection(Company), cmd As New MySqlCommand(sql, cn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Sub Sql(ParamArray statements As String())
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            For Each s In statements
                ' The statements run in the order given, each as its own command, all on one
                ' connection.
                Using cmd As New MySqlCommand(s, cn) : cmd.ExecuteNonQuery() : End Using
            Next
        End Using
    End Sub

End Class

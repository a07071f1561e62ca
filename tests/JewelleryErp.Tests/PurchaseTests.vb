Imports System.Diagnostics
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

    Private Const Company As String = "erp_test_purchase"

    Public Sub New()
        DatabaseFixture.Prepare(Company, "purchase_data.sql")
        DataCache.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DataCache.Clear() ' the cache is process-wide: leave it empty for the other tests
    End Sub

    ' ---------------------------------------------------------------------------------------------
    '  Purchase entry
    ' ---------------------------------------------------------------------------------------------

    <Fact>
    Public Sub PurchaseEntry_OpensWithItsMasters()
        Dim vm As New PurchaseEntryViewModel()
        Assert.Equal({"KERALA GOLD HOUSE", "MUMBAI CHAINS"}, vm.SuppliersList.Select(Function(s) s.Name).OrderBy(Function(n) n))
        Assert.Equal({"GOLD JEWELLERY"}, vm.ItemsList) ' OLD GOLD is not bought from suppliers
        Assert.Equal({"HALLMARKING"}, vm.ServicesList)
        Assert.Equal({"24", "22"}, vm.PuritiesList)
        Assert.Equal("GOLD JEWELLERY", vm.BillCategory)
        Assert.Contains("91.6", vm.BillPuritiesList)
        Assert.Single(vm.PurchaseRows)

        vm.SelectedSupplier = Supplier(vm, "S1002")
        Assert.False(vm.IsLocalSupplier) ' a Maharashtra GSTIN against the Kerala branch
    End Sub

    <Fact>
    Public Sub Purchase_SavedTaggedFinalised_AndShownByTheBarcodingStatusReport()
        Dim vm = NewBill("KGH/101", "S1001", (10.5D, 6000D, 400D), (4.2D, 6000D, 150D))
        vm.ServiceRows(0).Service = "HALLMARKING"
        vm.ServiceRows(0).Value = 200D
        vm.UpdateTotals()
        Assert.Equal(0.18D * 200D, vm.ServiceRows(0).CGST + vm.ServiceRows(0).SGST)
        Dim id = Save(vm)

        ' The bill is posted: into the category's register and to the supplier as a purchase voucher.
        Assert.Equal(14.7D, CDec(Scalar($"SELECT SUM(InGrwt) FROM tbl_Stock_Movements WHERE DocType = 'PURCHASE' AND DocId = {id} AND RegisterName = 'GOLD REGISTER'")))
        Assert.Equal(vm.NetAmount, CDec(Scalar($"SELECT l.CrAmount FROM tbl_Acc_Voucher_Lines l JOIN tbl_Acc_Vouchers v ON v.VoucherId = l.VoucherId WHERE v.SourceType = 'PURCHASE' AND v.SourceId = {id} AND l.AcCode = 'S1001'")))
        Assert.Equal(0D, CDec(Scalar($"SELECT SUM(l.DrAmount - l.CrAmount) FROM tbl_Acc_Voucher_Lines l JOIN tbl_Acc_Vouchers v ON v.VoucherId = l.VoucherId WHERE v.SourceId = {id}")))

        ' Barcoding: the lot is offered, its lines come back with their share of the service.
        Dim bc As New BarcodingViewModel()
        bc.SelectedPurchase = bc.AllPurchases.Single(Function(p) p.PurchaseId = id)
        Assert.Equal("GOLD", bc.Metal)
        Assert.Equal({10.5D, 4.2D}, bc.PendingItems.Select(Function(p) p.OriginalGrwt))
        Assert.Equal(200D, bc.PendingItems.Sum(Function(p) p.ServiceCost))
        Assert.Equal({"CHAIN", "RING"}, bc.SetItemsList.Select(Function(i) i.Name))

        ' Each line becomes one tag, as SaveTag makes it after the item, make and weight are picked.
        For Each line In bc.PendingItems.ToList()
            bc.SelectedPendingItem = line
            bc.SelectedSetItem = bc.SetItemsList.Single(Function(i) i.Name = "RING")
            bc.SelectedMakeLookup = bc.MakesLookupList.Single()
            Assert.Equal((8D, 0.05D), (bc.SelectedMCPer.Value, bc.SelectedTagWt.Value))
            bc.AddCustomTag(Tag(bc, line, bc.GetNextBarcode()))
        Next
        Assert.Equal({"B500001", "B500002"}, bc.BarcodedTags.Select(Function(t) t.Barcode))
        Assert.True(bc.IsFinaliseEnabled)

        ' The status report shows the lot in progress, then (FinalisePurchase's call) finalised.
        Assert.Equal(2, CInt(BarcodeReport(1).Single(Function(r) r("PurchaseId") = id)("BarcodeCount")))
        GarsaVia.DBHelper.ExecuteBarcoding("FINALISE_PURCHASE", New With {.PurchaseId = bc.SelectedPurchase.PurchaseId})
        Dim done = BarcodeReport(0).Single(Function(r) r("PurchaseId") = id)
        Assert.Equal(("KGH/101", "KERALA GOLD HOUSE", 14.7D, 2L), (done("BillInvoiceNo").ToString(), done("SupplierName").ToString(), CDec(done("TotalGrwt")), CLng(done("BarcodeCount"))))
        Assert.Empty(BarcodeReport(1))
        Assert.Empty(New BarcodingViewModel().AllPurchases)
        Assert.Equal("IN_STOCK", CStr(Scalar("SELECT Status FROM tbl_Barcode_Stock WHERE Barcode = 'B500002' AND Category = 'GOLD JEWELLERY' AND Grwt = 4.2")))
    End Sub

    <Fact>
    Public Sub DuplicateSupplierBill_IsRefused()
        Dim first = Save(NewBill("KGH/7", "S1001", (5D, 6000D, 0D)))

        ' The screen's check (CHECK_DUPLICATE_BILL, as SaveEntry sends it) and the save itself.
        Dim again = NewBill("kgh/7", "S1001", (2D, 6000D, 0D))
        Assert.Equal(1, DuplicateCount(again))
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() Save(again))
        Assert.Contains("already exists for supplier 'KERALA GOLD HOUSE'", ex.Message)

        ' The same number from another supplier, and the bill itself being edited, pass.
        Assert.Equal(0, DuplicateCount(NewBill("KGH/7", "S1002", (1D, 6000D, 0D))))
        Dim edit = NewBill("KGH/7", "S1001", (6D, 6000D, 0D))
        edit.CurrentPurchaseId = first
        Assert.Equal(0, DuplicateCount(edit))
        Assert.Equal(first, Save(edit))
        Assert.Equal(6D, CDec(Scalar($"SELECT SUM(Grwt) FROM tbl_Purchase_Details WHERE PurchaseId = {first}")))
    End Sub

    <Fact>
    Public Sub Tds_IsAppliedOnceTheSuppliersCumulativePurchasesPassTheThreshold()
        ' KERALA GOLD HOUSE: threshold 1,00,000 at 0.1%.
        Dim first = NewBill("KGH/1", "S1001", (10D, 8000D, 0D))
        Assert.Equal((80000D, 0D), (first.TaxableValue, first.TDSAmount))
        Save(first)

        ' 80,000 before this bill + 50,000 = 1,30,000: TDS on the 30,000 above the threshold.
        Dim second = NewBill("KGH/2", "S1001", (5D, 10000D, 0D))
        Assert.Equal(30D, second.TDSAmount)
        Assert.Equal(second.TotalValue - 30D, second.TotalAmount)
        Save(second)
        Assert.Equal(30D, CDec(Scalar("SELECT TdsAmount FROM tbl_Purchase_Master WHERE BillInvoiceNo = 'KGH/2'")))

        ' Once past the threshold, the whole of the next bill; the other supplier is still below its own.
        Assert.Equal(10D, NewBill("KGH/3", "S1001", (1D, 10000D, 0D)).TDSAmount)
        Assert.Equal(0D, NewBill("MC/1", "S1002", (20D, 10000D, 0D)).TDSAmount)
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
        vm.SelectedSupplier = Supplier(vm, supplierCode)
        vm.BillInvoiceNo = billNo
        For i As Integer = 0 To rows.Length - 1
            If i > 0 Then vm.AddRowCommand.Execute(Nothing)
            Dim row = vm.PurchaseRows(i)
            row.Grwt = rows(i).Grwt
            row.Rate = rows(i).Rate
            row.Mchg = rows(i).Mchg
        Next
        vm.UpdateTotals()
        Return vm
    End Function

    ''' <summary>SaveEntry's SAVE_PURCHASE call with the payload it builds; returns the PurchaseId.</summary>
    Private Shared Function Save(vm As PurchaseEntryViewModel) As Long
        Dim hsn = vm.CategoriesTable.Select($"CategoryName = '{vm.BillCategory}'")(0)("HSN").ToString()
        Dim details = vm.PurchaseRows.Where(Function(r) r.Grwt > 0).Select(Function(r, i) CObj(New With {
            .SlNo = i + 1, .Description = r.Description.ToUpper(), .Unit = r.Unit, .Grwt = r.Grwt, .Stwt = r.Stwt, .Dwt = r.Dwt,
            .Adwt = r.Adwt, .Ntwt = r.Ntwt, .Rate = r.Rate, .Purity = r.Purity.ToUpper(), .Touch = r.Touch, .Pure = r.Pure,
            .Schg = r.Schg, .Dchg = r.Dchg, .Achg = r.Achg, .Mchg = r.Mchg, .MtlCost = r.MtlCost, .RowAmount = r.TotalAmount,
            .CGSTPer = vm.CGSTPer, .SGSTPer = vm.SGSTPer, .IGSTPer = vm.IGSTPer,
            .CGSTAmount = Math.Round(r.TotalAmount * (vm.CGSTPer / 100D), 2), .SGSTAmount = Math.Round(r.TotalAmount * (vm.SGSTPer / 100D), 2),
            .IGSTAmount = Math.Round(r.TotalAmount * (vm.IGSTPer / 100D), 2), .HSN = hsn, .HSNCode = hsn})).ToList()
        Dim services = vm.ServiceRows.Where(Function(s) Not String.IsNullOrWhiteSpace(s.Service) AndAlso s.Value > 0).Select(Function(s) CObj(New With {
            .ServiceName = s.Service.ToUpper(), .HSN = If(s.HSN, ""), .HSNCode = If(s.HSN, ""), .ServiceBillNo = If(s.BillNo, "").ToUpper(),
            .ServiceValue = s.Value, .CGSTAmount = If(vm.IsLocalSupplier, s.CGST, 0D), .SGSTAmount = If(vm.IsLocalSupplier, s.SGST, 0D),
            .IGSTAmount = If(vm.IsLocalSupplier, 0D, s.CGST + s.SGST), .CGSTPer = If(vm.IsLocalSupplier, s.GstPer / 2D, 0D),
            .SGSTPer = If(vm.IsLocalSupplier, s.GstPer / 2D, 0D), .IGSTPer = If(vm.IsLocalSupplier, 0D, s.GstPer),
            .TotalAmount = s.Total, .Rdof = s.Rdof, .NetAmount = s.NetAmount})).ToList()
        Dim result = GarsaVia.DBHelper.ExecutePurchase("SAVE_PURCHASE", New With {
            .PurchaseId = vm.CurrentPurchaseId, .BranchId = vm.SelectedSupplier.BranchId.GetValueOrDefault(1),
            .BillInvoiceNo = vm.BillInvoiceNo.ToUpper(), .BillDate = vm.BillDate.ToString("yyyy-MM-dd"), .SupplierId = vm.SelectedSupplier.AcCode,
            .ReceiptType = vm.ReceiptType.ToUpper(), .BillMode = vm.BillMode.ToUpper(), .BillRate = vm.BillRate,
            .BillPurity = If(vm.BillPurity, "").ToUpper(), .BillCategory = vm.BillCategory.ToUpper(), .TaxableValue = vm.TaxableValue,
            .TotCgst = vm.CGSTAmount, .TotSgst = vm.SGSTAmount, .TotIgst = vm.IGSTAmount, .RoundOff = vm.RoundOff,
            .TdsAmount = vm.TDSAmount, .NetAmount = vm.NetAmount, .TotalAmount = vm.TotalAmount, .Remarks = If(vm.Remarks, "").Trim(),
            .Details = details, .Services = services})
        Return CLng(result.Rows(0)("PurchaseId"))
    End Function

    ''' <summary>CHECK_DUPLICATE_BILL as the purchase screen sends it.</summary>
    Private Shared Function DuplicateCount(vm As PurchaseEntryViewModel) As Integer
        Return CInt(GarsaVia.DBHelper.ExecutePurchaseGenScalar("CHECK_DUPLICATE_BILL", New With {
            .BranchId = vm.SelectedSupplier.BranchId.GetValueOrDefault(1), .BillInvoiceNo = vm.BillInvoiceNo.Trim().ToUpper(),
            .SupplierId = vm.SelectedSupplier.AcCode.Trim().ToUpper(), .PurchaseId = vm.CurrentPurchaseId}))
    End Function

    ''' <summary>A tag of a whole pending line, built as BarcodingViewModel.SaveTag builds it.</summary>
    Private Shared Function Tag(bc As BarcodingViewModel, line As BarcodingRowViewModel, barcode As String) As BarcodingRowViewModel
        Return New BarcodingRowViewModel() With {
            .SlNo = bc.BarcodedTags.Count + 1, .PurchaseDetailSlNo = line.SlNo, .PurchaseId = CInt(bc.SelectedPurchase.PurchaseId),
            .Description = bc.SelectedItemName, .Unit = line.Unit, .Grwt = line.OriginalGrwt, .Ntwt = line.OriginalGrwt,
            .Rate = line.Rate, .Purity = line.Purity, .Mchg = Math.Round(bc.SlMChg.GetValueOrDefault(0)), .MtlCost = line.MtlCost,
            .TotalAmount = line.TotalAmount, .Barcode = barcode, .Metal = bc.Metal, .Item = bc.SelectedItemName,
            .Make = bc.SelectedMake, .Tagwt = bc.SelectedTagWt.GetValueOrDefault(0), .S_Mchg = Math.Round(bc.SlMChg.GetValueOrDefault(0)),
            .P_Rate = line.Rate, .P_Mchg = Math.Round(bc.PurMChg.GetValueOrDefault(0)), .Supplier = bc.SelectedPurchaseSupplier,
            .McPer = bc.SelectedMCPer.GetValueOrDefault(0), .LessPer = bc.SelectedLessPer.GetValueOrDefault(0),
            .UnitPrice = line.Rate, .GramRs = bc.SellingGramRs, .DesignId = 0}
    End Function

    ''' <summary>One table of BARCODE_REPORTS as PurchaseBarcodingReportsWindow reads it: 0 finalised, 1 in progress, 2 pending.</summary>
    Private Shared Function BarcodeReport(table As Integer) As List(Of DataRow)
        Return GarsaVia.DBHelper.ExecutePurchaseReportsDataSet("BARCODE_REPORTS", Nothing).Tables(table).Rows.Cast(Of DataRow)().ToList()
    End Function

    Private Shared Function Scalar(sql As String) As Object
        Using cn = GarsaVia.DBHelper.CreateConnection(Company), cmd As New MySqlCommand(sql, cn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Sub Sql(ParamArray statements As String())
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            For Each s In statements
                Using cmd As New MySqlCommand(s, cn) : cmd.ExecuteNonQuery() : End Using
            Next
        End Using
    End Sub

End Class

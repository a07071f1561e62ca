Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json.Nodes
Imports JewelleryErp

''' <summary>
''' E-invoice and e-way bill: the auto list's generation through MastersIndiaApiService against the
''' e-invoice API stand-in, the GST API account (GSTIN settings page and its API test through
''' GstinLookupService against the GSTIN lookup stand-in), the manual e-invoice (edit, JSON export
''' read back by the import) and the invoice validation. The list screens' view models end their
''' loads in a message box, so the list is read through the LOAD_DATA they bind; the manual
''' screen's export and import are called beneath their file dialogs.
''' </summary>
<Collection("Database")>
Public Class EInvoiceTests

    ''' <summary>
    ''' Name of the company database that this class prepares and writes to. The constructor and
    ''' `Sql` both use it.
    ''' </summary>
    Private Const Company As String = "erp_test_einvoice"
    ''' <summary>
    ''' Branch 1's GSTIN. It is also the GSTIN of the saved API account and the first part of the
    ''' string hashed into the expected IRN. The `32` prefix matches the branch's state code.
    ''' </summary>
    Private Const SellerGstin As String = "32AAACK1234F1Z9"
    ''' <summary>
    ''' GL001's GSTIN, sent as `BillingGSTIN` on every sale. The validation test reuses it as a
    ''' supplier GSTIN because it has a valid format.
    ''' </summary>
    Private Const BuyerGstin As String = "32AABCG1234M1ZX"
    ' The GST API account the stand-ins are started with.
    Private Shared ReadOnly ApiAccount As String() = {"--username", "U", "--password", "P", "--client-id", "C", "--client-secret", "S"}

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this reset runs before every test in the
    ''' class.
    ''' </summary>
    Public Sub New()
        DatabaseFixture.Prepare(Company)
        ' Clears sales, issues, stock, vouchers, document sequences and API settings so each test
        ' starts from bill 0001. It then writes branch 1 (code 14, state 32) and the GL001 party.
        ' `REPLACE` lets the ledger row be rewritten whether or not it already exists.
        Sql("DELETE FROM tbl_Sales; DELETE FROM tbl_Sales_Items; DELETE FROM tbl_Sales_Services; DELETE FROM tbl_Issue_Header;
             DELETE FROM tbl_Issue_Details; DELETE FROM tbl_Issue_Services; DELETE FROM tbl_Stock_Movements;
             DELETE FROM tbl_Acc_Voucher_Lines; DELETE FROM tbl_Acc_Vouchers; DELETE FROM tbl_Doc_Sequences;
             DELETE FROM tbl_Gst_Api_Settings; DELETE FROM tbl_Branches;
             INSERT INTO tbl_Branches (BranchId, BranchCode, BranchName, Address1, District, State, StateCode, Pin, GSTIN)
             VALUES (1, '14', 'KBT GOLD CALICUT', 'MAVOOR ROAD', 'KOZHIKODE', 'KERALA', '32', '673004', '" & SellerGstin & "');
             REPLACE INTO tbl_Acc_Ledgers (AcCode, AcName, GSTIN, Address1, Post, Pin, StateCode)
             VALUES ('GL001', 'GOLDLINE ORNAMENTS', '" & BuyerGstin & "', 'SWARNA TOWERS', 'THRISSUR', '680001', '32');")
        ' Called only after the branch row above has been inserted, so the branch list it reads
        ' sees branch 1 as written here.
        BranchHelper.GetAllBranches(True)
    End Sub

    <Fact>
    Public Async Function SavedSale_EInvoiced_IrnFromTheApiStoredAndListed() As Task
        ' Taxable 100000 with CGST 1500 and SGST 1500 gives 3% GST split evenly. `SaveSale` makes
        ' the net amount 103000.
        Dim sale = SaveSale("2025-06-10", 100000D, 1500D, 1500D)
        ' The number is prefix GS, branch code 14, financial year 25-26 and sequence 0001. It is
        ' 0001 because the constructor emptied `tbl_Doc_Sequences`.
        Assert.Equal("GS/14/25-26/0001", sale.BillNo)
        Using api = StandIn.Server("EInvoiceApi", ApiAccount)
            Account(api.Url)
            ' Generation is keyed only by the sale id. The service reads the bill and the saved
            ' account itself.
            Dim res = Await MastersIndiaApiService.GenerateEInvoiceAsync(sale.Id)
            Assert.True(res.Success, res.Message)

            ' The IRN is the API's: SHA-256 of the seller GSTIN, financial year, type and number.
            Dim irn = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(SellerGstin & "2025-26INV" & sale.BillNo))).ToLowerInvariant()
            Assert.Equal(irn, res.Irn)
            ' Table 0 of `LOAD_DATA` holds sales, so the row is found by `SalesId`.
            Dim row = ListRow(0, "SalesId", sale.Id)
            Assert.Equal(("GENERATED", irn), (row("Status").ToString(), row("IrnOrEwbNo").ToString()))
            ' Fifteen digits in all: two digits, the state code 32, then eleven digits.
            Assert.Matches("^\d{2}32\d{11}$", row("AckNo").ToString())
            ' The signed QR code has three dot-separated parts, as a signed token does.
            Assert.Equal(3, row("QrCode").ToString().Split("."c).Length)
        End Using
    End Function

    <Fact>
    Public Async Function EInvoice_LaterBillWaitsForTheEarlierOne() As Task
        ' The first bill is dated a day before the second, so it holds sequence 0001 and the
        ' second holds 0002.
        Dim first = SaveSale("2025-06-10", 50000D, 750D, 750D)
        Dim second = SaveSale("2025-06-11", 80000D, 1200D, 1200D)
        Using api = StandIn.Server("EInvoiceApi", ApiAccount)
            Account(api.Url)
            ' The second bill is asked for first. The refusal names the earlier bill that still
            ' lacks an IRN.
            Dim refused = Await MastersIndiaApiService.GenerateEInvoiceAsync(second.Id)
            Assert.False(refused.Success)
            Assert.Contains($"Bill No '{first.BillNo}' has not been e-invoiced yet", refused.Message)
            ' The refused bill keeps an empty `IrnOrEwbNo`, so nothing was stored for it.
            Assert.Equal("", ListRow(0, "SalesId", second.Id)("IrnOrEwbNo").ToString())

            ' Once the earlier bill has its IRN, the same request for the later bill succeeds.
            Assert.True((Await MastersIndiaApiService.GenerateEInvoiceAsync(first.Id)).Success)
            Dim res = Await MastersIndiaApiService.GenerateEInvoiceAsync(second.Id)
            Assert.True(res.Success, res.Message)
            ' The IRN returned by the API is the one the list shows for the second bill.
            Assert.Equal(res.Irn, ListRow(0, "SalesId", second.Id)("IrnOrEwbNo").ToString())
        End Using
    End Function

    <Fact>
    Public Async Function EInvoice_Refusals_WrongCredentialsAndABadBuyerGstin() As Task
        Dim sale = SaveSale("2025-06-10", 100000D, 1500D, 1500D)
        Using api = StandIn.Server("EInvoiceApi", ApiAccount)
            ' Wrong password: no token, nothing sent, the bill stays pending.
            Account(api.Url, "WRONG")
            Dim res = Await MastersIndiaApiService.GenerateEInvoiceAsync(sale.Id)
            Assert.False(res.Success)
            Assert.StartsWith("Masters India Auth Failed", res.Message)
            Dim row = ListRow(0, "SalesId", sale.Id)
            ' An authentication failure leaves the status `PENDING`, whereas the API refusal below
            ' leaves it `FAILED`.
            Assert.Equal(("PENDING", ""), (row("Status").ToString(), row("IrnOrEwbNo").ToString()))

            ' A buyer GSTIN with a wrong check character: the API refuses it and the bill is marked FAILED.
            Sql($"UPDATE tbl_Sales SET BillingGSTIN = '32AABCG1234M1ZY' WHERE SalesId = {sale.Id}")
            ' Restores the correct password, so this time the request reaches the API and the bad
            ' GSTIN is what gets refused.
            Account(api.Url)
            res = Await MastersIndiaApiService.GenerateEInvoiceAsync(sale.Id)
            Assert.False(res.Success)
            Assert.Contains("wrong check character", res.Message)
            row = ListRow(0, "SalesId", sale.Id)
            ' The failed bill still has no IRN stored.
            Assert.Equal(("FAILED", ""), (row("Status").ToString(), row("IrnOrEwbNo").ToString()))
        End Using
    End Function

    <Fact>
    Public Async Function IssueVoucher_EWaybillFromTheApiStoredAndListed() As Task
        ' An issue voucher (prefix DC, `IsSaleTrans` 0) with no tax. Its 180000 value is 20 g net
        ' at 9000, and the header carries the transport details an e-way bill needs.
        Dim saved = GarsaVia.DBHelper.ExecuteIssue("SAVE_ISSUE", New With {
            .TrDate = "2025-06-12", .Category = "GOLD", .PartyID = "GL001", .BillingAddress = "", .BillingGSTIN = BuyerGstin,
            .Purpose = "APPROVAL", .TransportMode = "ROAD", .VehicleNumber = "KL11AB1234", .VehicleType = "REGULAR", .DistanceKM = 120D,
            .TotalGrossWt = 20.5D, .TotalNetWt = 20D, .TaxableValue = 180000D, .CGST = 0D, .SGST = 0D, .IGST = 0D, .RoundOff = 0D,
            .TotalValue = 180000D, .NetAmount = 180000D, .SalesPrefix = "DC", .FinYear = "25-26", .IsSummaryGrid = 1, .BranchId = 1,
            .SalesId = 0, .IssueId = 0, .IsSaleTrans = 0, .Stones = New List(Of Object), .Services = New List(Of Object),
            .Details = {New With {.SlNo = 1, .ItemName = "BANGLE", .GrossWt = 20.5D, .NetWt = 20D, .Rate = 9000D, .TotalValue = 180000D}}})
        ' `SAVE_ISSUE` answers with the new `IssueId` in its first row.
        Dim issueId = CLng(saved.Rows(0)("IssueId"))
        Using api = StandIn.Server("EInvoiceApi", ApiAccount)
            Account(api.Url)
            Dim res = Await MastersIndiaApiService.GenerateEWaybillAsync(issueId)
            Assert.True(res.Success, res.Message)
            ' The e-way bill number is 32 followed by ten digits, twelve in all.
            Assert.Matches("^32\d{10}$", res.EwbNo)
            ' Table 1 of `LOAD_DATA` lists issue vouchers, keyed by `IssueId` rather than
            ' `SalesId`.
            Dim row = ListRow(1, "IssueId", issueId)
            Assert.Equal(("GENERATED", res.EwbNo), (row("Status").ToString(), row("IrnOrEwbNo").ToString()))
            ' A generated e-way bill also gets a date in the list.
            Assert.NotEqual("", row("EwayBillDate").ToString())
        End Using
    End Function

    <Fact>
    Public Async Function GstApiCredentials_SavedOnTheGstinPage_ReadByBothScreens_AndTested() As Task
        Using lookup = StandIn.Server("GstinLookupApi", ApiAccount)
            ' The GSTIN page's save (GstinSettingsViewModel.SaveSettings asks for the super-admin role).
            SaveGstinPage(lookup.Url, "P")
            ' The page's view model is built after the save, so the values it shows are read from
            ' the stored settings.
            Dim vm As New GstinSettingsViewModel()
            Assert.Equal(("C", SellerGstin, "U", lookup.Url), (vm.ClientId, vm.Gstin, vm.Username, vm.ApiBaseUrl))
            ' The e-invoice service reads the same stored settings, so both screens share one
            ' account.
            Dim einvoice = MastersIndiaApiService.LoadSettings()
            Assert.Equal(("C", SellerGstin, lookup.Url), (einvoice.ClientId, einvoice.Gstin, einvoice.ApiBaseUrl))

            ' "Test API" looks up the account's own GSTIN (ExecuteTestApi).
            Dim found = Await GstinLookupService.FetchGstinDetailsAsync(vm.Gstin)
            Assert.True(found.IsSuccess, found.ErrorMessage)
            Assert.Equal(("KERALA BULLION TRADERS LIMITED", "KBT GOLD", "Active"), (found.LegalName, found.TradeName, found.Status))

            ' Re-saving with a wrong password makes the next lookup fail. The lookup therefore
            ' uses the stored password at call time.
            SaveGstinPage(lookup.Url, "WRONG")
            Dim refused = Await GstinLookupService.FetchGstinDetailsAsync(vm.Gstin)
            Assert.False(refused.IsSuccess)
            Assert.StartsWith("Authentication failed", refused.ErrorMessage)
        End Using
    End Function

    <Fact>
    Public Sub ManualEInvoice_ExportedJsonReadBackByTheImport()
        Dim sale = SaveSale("2025-06-10", 100000D, 1500D, 1500D)
        ' The view model is created without running its constructor, so only the private methods
        ' called below are exercised.
        Dim vm = Uninitialized(Of ManualEInvoiceViewModel)()
        ' Builds one grid item from the sale's list row and asks for the export JSON.
        Dim json = CStr(CallPrivate(vm, "GenerateNicCompliantJson", New List(Of ManualEInvoiceItem) From {ManualItem(ListRow(0, "SalesId", sale.Id), sale.Id)}))

        ' The export is a JSON array with one object per bill, so one item gives exactly one bill.
        Dim bills = JsonNode.Parse(json).AsArray()
        Dim bill = bills.Single().AsObject()
        Assert.Equal((sale.BillNo, SellerGstin, BuyerGstin, "CHAIN"),
                     (bill("DocDtls")("No").ToString(), bill("SellerDtls")("Gstin").ToString(), bill("BuyerDtls")("Gstin").ToString(),
                      bill("ItemList")(0)("PrdDesc").ToString()))
        ' A same-state bill splits its tax into CGST and SGST.
        Assert.Equal((1500D, 1500D, 0D), (bill("ValDtls")("CgstVal").GetValue(Of Decimal)(), bill("ValDtls")("SgstVal").GetValue(Of Decimal)(), bill("ValDtls")("IgstVal").GetValue(Of Decimal)()))

        ' The portal answers each bill with its IRN, acknowledgement and signed QR code.
        bill("Irn") = "f3a9c1d2e4b5a6978877665544332211ffeeddccbbaa00998877665544332211"
        ' The portal's response fields are written into the exported bill, so the import reads
        ' back the same shape the export produced.
        bill("AckNo") = 112510000012345L
        bill("AckDt") = "2025-06-10 11:45:00"
        bill("SignedQRCode") = "eyJhbGciOiJSUzI1NiJ9.eyJkYXRhIjoiLi4uIn0.c2ln"
        ' A GUID in format `N` (32 hex digits) keeps the temporary file name unique between runs.
        Dim responseFile = Path.Combine(Path.GetTempPath(), $"GST_Bulk_Response_{Guid.NewGuid():N}.json")
        File.WriteAllText(responseFile, bills.ToJsonString())
        Try
            ' The import returns the number of bills it applied. It is 1 here, matched to the sale
            ' through its bill details.
            Assert.Equal(1, CInt(CallPrivate(vm, "ImportJsonResponse", responseFile)))
        Finally
            ' Deleted in `Finally`, so the file is removed even when the assertion fails.
            File.Delete(responseFile)
        End Try
        Dim row = ListRow(0, "SalesId", sale.Id)
        ' The imported IRN, acknowledgement number and date are stored and the status becomes
        ' `GENERATED`.
        Assert.Equal(("GENERATED", "f3a9c1d2e4b5a6978877665544332211ffeeddccbbaa00998877665544332211", "112510000012345", "2025-06-10 11:45:00"),
                     (row("Status").ToString(), row("Irn").ToString(), row("AckNo").ToString(), row("AckDate").ToString()))
    End Sub

    <Fact>
    Public Sub ManualEInvoice_EditSavedInBillOrder()
        Dim first = SaveSale("2025-06-10", 50000D, 750D, 750D)
        Dim second = SaveSale("2025-06-11", 80000D, 1200D, 1200D)

        ' SaveManualModal's payload: the later bill is refused while the earlier one has no IRN.
        Dim refused = GarsaVia.DBHelper.ExecuteEinvoice("SAVE_MANUAL_MODAL", ManualEdit(second.Id, "IRN-OF-SECOND"))
        Assert.Equal("ERROR", refused.Rows(0)("Status").ToString())
        Assert.Contains($"Bill No '{first.BillNo}' has not been e-invoiced yet", refused.Rows(0)("Message").ToString())

        ' Saving the earlier bill first lets the later one pass.
        Assert.Equal("SUCCESS", GarsaVia.DBHelper.ExecuteEinvoice("SAVE_MANUAL_MODAL", ManualEdit(first.Id, "IRN-OF-FIRST")).Rows(0)("Status").ToString())
        Assert.Equal("SUCCESS", GarsaVia.DBHelper.ExecuteEinvoice("SAVE_MANUAL_MODAL", ManualEdit(second.Id, "IRN-OF-SECOND")).Rows(0)("Status").ToString())
        Dim row = ListRow(0, "SalesId", second.Id)
        ' `AckNo` comes from `ManualEdit`: `A-` followed by the sale id.
        Assert.Equal(("GENERATED", "IRN-OF-SECOND", "A-" & second.Id), (row("Status").ToString(), row("Irn").ToString(), row("AckNo").ToString()))
    End Sub

    <Fact>
    Public Sub InvoiceValidation_BadGstinBlocksTheSave()
        Dim invoice As New InvoiceImportResult()
        ' The two GSTINs are swapped relative to the sales tests. Both are 15 characters in a
        ' valid format, so no message results.
        invoice.Supplier.SupplierGSTIN.Value = BuyerGstin
        invoice.Customer.CustomerGSTIN.Value = SellerGstin
        Dim item As New InvoiceItemDto()
        item.Item.Value = "RING" : item.Purity.Value = "22K"
        ' 10 g net of 22K at an amount of 73440.
        item.GrossWeight.Value = 10.5D : item.NetWeight.Value = 10D : item.Amount.Value = 73440D
        invoice.Items.Add(item)
        invoice.TaxSummary.TaxableAmount.Value = 73440D
        ' 1.5% of 73440 is 1101.6 for each of CGST and SGST, and 73440 + 2 × 1101.6 = 75643.2.
        invoice.TaxSummary.CGSTAmount.Value = 1101.6D : invoice.TaxSummary.SGSTAmount.Value = 1101.6D
        invoice.TaxSummary.FinalAmount.Value = 75643.2D
        Assert.Empty(InvoiceValidationService.ValidateInvoice(invoice))

        ' InvoiceImportViewModel.RunValidation allows the save only without a blocking (non-warning) message.
        invoice.Supplier.SupplierGSTIN.Value = "32AABCG1234M1Z"
        Dim messages = InvoiceValidationService.ValidateInvoice(invoice)
        ' Exactly one message: on `SupplierGSTIN`, with `IsWarning` False, which makes it a
        ' blocking message.
        Assert.Equal({("SupplierGSTIN", "Supplier GSTIN does not match Indian GSTIN format.", False)},
                     messages.Select(Function(m) (m.FieldName, m.Message, m.IsWarning)))
    End Sub

    ' ---------------------------------------------------------------------------------------------

    ''' <summary>
    ''' A B2B sale to GL001 saved as the Sales entry saves it (SalesEntryViewModel.SaveTransaction):
    ''' one 10 g line of the given value, taxes in the header.
    ''' </summary>
    Private Function SaveSale(trDate As String, taxable As Decimal, cgst As Decimal, sgst As Decimal) As (Id As Long, BillNo As String)
        ' One CHAIN line (10.5 g gross, 10 g net, 22K at 9000) valued at the taxable amount.
        ' Line-level tax is zero and the taxes sit in the header. For example, 100000 + 1500 +
        ' 1500 gives `TotalValue` and `NetAmount` of 103000.
        Dim res = GarsaVia.DBHelper.ExecuteSales("SAVE_SALES", New With {
            .TrDate = trDate, .Category = "GOLD", .PartyID = "GL001", .BillingAddress = "", .BillingGSTIN = BuyerGstin,
            .ShippingName = "", .ShippingAddress = "", .ShippingGSTIN = "", .Purpose = "SALE", .DistanceKM = 0D,
            .TotalGrossWt = 10.5D, .TotalStWt = 0D, .TotalAdWt = 0D, .TotalNetWt = 10D, .TaxableValue = taxable, .CGST = cgst,
            .SGST = sgst, .IGST = 0D, .RoundOff = 0D, .TotalValue = taxable + cgst + sgst, .NetAmount = taxable + cgst + sgst,
            .Remarks = "", .SalesPrefix = "GS", .FinYear = "25-26", .IsSummaryGrid = 0, .BranchId = 1, .SalesId = 0, .IssueId = 0,
            .IsSaleTrans = 1, .Stones = New List(Of Object), .Services = New List(Of Object),
            .Details = {New With {.SlNo = 1, .ItemName = "CHAIN", .GrossWt = 10.5D, .NetWt = 10D, .Purity = "22K", .Rate = 9000D,
                                  .TotalValue = taxable, .CGSTAmount = 0D, .SGSTAmount = 0D, .IGSTAmount = 0D}}})
        ' `SAVE_SALES` answers with the new `SalesId` and the generated `BillInvoiceNo` in its
        ' first row.
        Return (CLng(res.Rows(0)("SalesId")), res.Rows(0)("BillInvoiceNo").ToString())
    End Function

    ''' <summary>
    ''' The GST API account as the e-invoice panel saves it, pointed at the stand-in.
    ''' </summary>
    Private Sub Account(url As String, Optional password As String = "P")
        MastersIndiaApiService.SaveSettings(New MastersIndiaApiService.MastersIndiaSettings With {
            .ClientId = "C", .ClientSecret = "S", .Gstin = SellerGstin, .Username = "U", .Password = password, .ApiBaseUrl = url})
    End Sub

    ''' <summary>
    ''' The payload GstinSettingsViewModel.SaveSettings sends.
    ''' </summary>
    Private Sub SaveGstinPage(url As String, password As String)
        GarsaVia.DBHelper.ExecuteSettingsAdvancedNonQuery("GSTIN", "SAVE", New Dictionary(Of String, Object) From {
            {"ClientId", "C"}, {"ClientSecret", "S"}, {"Gstin", SellerGstin}, {"Username", "U"}, {"Password", password},
            {"AuthKey", ""}, {"IsSandbox", 1}, {"EnableLiveLookup", 1}, {"ApiBaseUrl", url}})
    End Sub

    ''' <summary>
    ''' The payload ManualEInvoiceViewModel.SaveManualModal sends for a sales bill.
    ''' </summary>
    Private Shared Function ManualEdit(salesId As Long, irn As String) As Dictionary(Of String, Object)
        ' The acknowledgement number is derived from the sales id, so each bill's stored value is
        ' predictable. The e-way bill and QR fields are left empty.
        Return New Dictionary(Of String, Object) From {
            {"DocType", "E-INVOICE"}, {"Id", salesId}, {"Irn", irn}, {"AckNo", "A-" & salesId}, {"AckDate", "2025-06-12"},
            {"EwbNo", ""}, {"EwbDate", ""}, {"QrCode", ""}}
    End Function

    ''' <summary>
    ''' The row of the list (LOAD_DATA table 0: sales, 1: issue vouchers) the screens build their grids from.
    ''' </summary>
    Private Shared Function ListRow(table As Integer, idColumn As String, id As Long) As DataRow
        ' `LOAD_DATA` is run afresh on each call, so the row reflects every change made earlier in
        ' the test.
        Dim ds = GarsaVia.DBHelper.ExecuteEinvoiceDataSet("LOAD_DATA")
        ' `Single` fails the test if the id is missing or appears twice in the table.
        Return ds.Tables(table).AsEnumerable().Single(Function(r) CLng(r(idColumn)) = id)
    End Function

    ''' <summary>
    ''' A grid row as ManualEInvoiceViewModel.LoadData makes it.
    ''' </summary>
    Private Shared Function ManualItem(row As DataRow, id As Long) As ManualEInvoiceItem
        ' Copies the columns the export needs from a list row, including the current status and
        ' IRN.
        Return New ManualEInvoiceItem With {
            .Id = id, .DocType = "E-INVOICE", .BillNo = row("BillInvoiceNo").ToString(), .TrDate = row("TrDate").ToString(),
            .PartyName = row("PartyName").ToString(), .GstNo = row("GstNo").ToString(), .Grwt = CDec(row("Grwt")), .Ntwt = CDec(row("Ntwt")),
            .Amount = CDec(row("Amount")), .GstAmount = CDec(row("GstAmount")), .TotalValue = CDec(row("TotalValue")),
            .Status = row("Status").ToString(), .Irn = row("Irn").ToString()}
    End Function

    Private Shared Sub Sql(text As String)
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            ' `MySqlScript` splits the text on its delimiter, so the constructor's
            ' semicolon-separated batch runs as separate statements.
            Call New MySql.Data.MySqlClient.MySqlScript(cn, text).Execute()
        End Using
    End Sub

End Class

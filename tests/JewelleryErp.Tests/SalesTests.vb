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

    Public Sub New()
        DatabaseFixture.Prepare(Company, "sales_masters.sql")
        DataCache.Clear()
        BranchHelper.GetAllBranches(True)
    End Sub

    <Fact>
    Public Sub SalesEntry_LoadsMastersAndPreviewsTheNextNumber()
        Dim vm = OpenSalesEntry()
        Assert.Contains("GOLD JEWELLERY", vm.ItemsList)
        Assert.Contains("HALLMARKING", vm.ServicesList)
        Assert.Equal({"BANGALORE GOLD", "LOCAL JEWELS"}, vm.SuppliersList.Select(Function(s) s.Name))
        Assert.Equal("FOR SALE", vm.SelectedPurpose.PurposeName)

        vm.SelectedSupplier = Customer(vm, "S9001")
        Dim expected = "GJ/MMC/" & FinYear() & "/0001"
        Assert.Equal(expected, vm.BillInvoiceNo)
        ' The preview consumes nothing: the number is previewed again, then the save takes it.
        vm.SelectedSupplier = Customer(vm, "S9002")
        Assert.Equal(expected, vm.BillInvoiceNo)
        Assert.Equal(expected, Save(vm, Scan(vm, "T1001"))("BillInvoiceNo").ToString())
    End Sub

    <Fact>
    Public Sub Scratch()
        Dim dt = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_STAFF", Nothing)
        Dim log = String.Join(",", dt.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName & ":" & c.DataType.Name)) & " rows " & dt.Rows.Count & " " & DataCache.GetStaffName("1001")
        Throw New Exception(log)
    End Sub

    ' ---- helpers ----

    ''' <summary>
    ''' The sales entry as MainViewModel opens it. Its constructor loads the masters and then resets
    ''' the form (ClearForm), whose first step cancels the WPF grids' pending edits through
    ''' CollectionViewSource, absent on Linux: the constructor runs on a bare instance and stops
    ''' there, and the category ClearForm picks is put in place as a recalled bill's is.
    ''' </summary>
    Private Shared Function OpenSalesEntry() As SalesEntryViewModel
        Dim vm = DirectCast(RuntimeHelpers.GetUninitializedObject(GetType(SalesEntryViewModel)), SalesEntryViewModel)
        Assert.Throws(Of TargetInvocationException)(Function() GetType(SalesEntryViewModel).GetConstructor(Type.EmptyTypes).Invoke(vm, Nothing))
        GetType(SalesEntryViewModel).GetField("_billCategory", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(vm, vm.ItemsList(0))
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

    ''' <summary>
    ''' SaveEntry's save (it runs on the WPF dispatcher): the barcode grid's rows handed to
    ''' ViewModelSales over DataCache.ConnectionString with the entry's payload. Returns the sale as
    ''' the sales report lists it.
    ''' </summary>
    Private Shared Function Save(vm As SalesEntryViewModel, ParamArray rows As SalesRowViewModel()) As DataRowView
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
        Dim report As New SalesReportViewModel()
        Return report.SalesList.Cast(Of DataRowView)().Last()
    End Function

    Private Shared ReadOnly FontFile As String = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"

    ''' <summary>
    ''' The sales report's print (PrintInvoiceAction) beneath its WPF parts: the invoice as
    ''' SALES_PRINT returns it, drawn by the default tax-invoice template. The templates read the
    ''' Windows fonts folder; here it is a folder of the test's own holding a Linux font under the
    ''' names they ask for.
    ''' </summary>
    Private Shared Function PrintInvoice(salesId As Long) As String
        Dim ds = GarsaVia.DBHelper.ExecutePurchaseReportsDataSet("SALES_PRINT", New With {.SalesId = salesId})
        Dim b = ds.Tables(0).Rows(0)
        Dim header As New SalesHeaderData With {
            .BranchId = Convert.ToInt32(b("BranchId")), .CustomerName = b("CustomerName").ToString(),
            .CustomerGstin = b("CustomerGstin").ToString(), .BillNo = b("BillInvoiceNo").ToString(),
            .TranDate = Convert.ToDateTime(b("BillDate")).ToString("dd-MM-yyyy"),
            .TaxableValue = Convert.ToDecimal(b("TaxableValue")), .CgstAmount = Convert.ToDecimal(b("CGSTAmount")),
            .SgstAmount = Convert.ToDecimal(b("SGSTAmount")), .IgstAmount = Convert.ToDecimal(b("IGSTAmount")),
            .RoundOff = Convert.ToDecimal(b("RoundOff")), .TotalAmount = Convert.ToDecimal(b("TotalAmount")),
            .BillCategory = b("BillCategory").ToString()}
        header.BillDate = header.TranDate
        Dim rows = ds.Tables(1).Rows.Cast(Of DataRow)().Select(Function(r) New SalesRowData With {
            .Name = r("BillCategory").ToString(), .Hsn = "7113", .GrsWt = Convert.ToDecimal(r("Grwt")),
            .NetWt = Convert.ToDecimal(r("Ntwt")), .RatePerGram = Convert.ToDecimal(r("Rate")),
            .Mc = Convert.ToDecimal(r("Mchg")), .Amount = Convert.ToDecimal(r("RowAmount"))}).ToList()

        Dim home = Environment.GetEnvironmentVariable("HOME")
        Dim fonts = Path.Combine(Path.GetTempPath(), "erp_sales_fonts")
        Directory.CreateDirectory(Path.Combine(fonts, ".fonts"))
        For Each name In {"segoeui.ttf", "segoeuib.ttf", "segoeuii.ttf", "seguisb.ttf"}
            File.Copy(FontFile, Path.Combine(fonts, ".fonts", name), True)
        Next
        Dim pdf = Path.Combine(Path.GetTempPath(), $"SalesInvoice_{salesId}.pdf")
        Try
            Environment.SetEnvironmentVariable("HOME", fonts)
            Dim data = New InvoicePrintData With {.OriginalSalesHeader = header, .OriginalSalesRows = rows}
            Assert.True(New Galrevex_SlsInvoce_Tmpl().GeneratePdf(pdf, data))
        Finally
            Environment.SetEnvironmentVariable("HOME", home)
        End Try
        Return pdf
    End Function

    ''' <summary>
    ''' The text strings a PDF's pages show, decoded through the ToUnicode maps of its embedded
    ''' fonts (iTextSharp writes one bfrange line per glyph used).
    ''' </summary>
    Private Shared Function PdfStrings(pdf As String) As List(Of String)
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
                For Each operand In operands
                    Dim str = TryCast(operand, iTextSharp.text.pdf.PdfString)
                    If str Is Nothing Then Continue For
                    Dim b = str.GetOriginalBytes()
                    Dim text As New Text.StringBuilder()
                    For i = 0 To b.Length - 2 Step 2
                        Dim ch As Char
                        If glyphs.TryGetValue(b(i) * 256 + b(i + 1), ch) Then text.Append(ch)
                    Next
                    result.Add(text.ToString())
                Next
            End While
        Next
        Return result
    End Function

    Private Shared Function FinYear() As String
        Dim d = Date.Today
        Dim start = If(d.Month < 4, d.Year - 1, d.Year)
        Return $"{start Mod 100:00}-{(start + 1) Mod 100:00}"
    End Function

End Class

' Renders a scheme passbook as a PDF with iTextSharp by drawing text, a Code 39 barcode, a rule
' and notices at fixed page coordinates. It also renders A4 application form pages that carry one
' barcode per application number. Passbook input can arrive as a scheme number, generic invoice
' print data, cart/basic/payment models, or an explicit header with rows. Each of these is turned
' into a SchemePassbookHeaderData plus a row list, and every path ends in the header-and-rows
' GeneratePassbookPdf overload, which does the drawing. The weight-or-amount layout and the
' monthly EMI day come from the header or from scheme definitions loaded through
' SchemeDataService; when neither gives a value, a WPF message box is shown and generation returns
' False. The Print and PrintPassbook entry points write into a PrintTemp folder under the
' application directory and open the result through the shell.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' Holds no state besides constants. Every drawing and font-loading helper is Shared, and the
''' instance members are the IInvoiceTemplate implementation plus the three GeneratePassbookPdf
''' overloads.
''' </summary>
Public Class Scheme_Passbook_Tmpl
    Implements IInvoiceTemplate

    ''' <summary>
    ''' US Letter portrait in points (8.5 x 11 inches at 72 points per inch). Every passbook Y
    ''' constant is measured from the top of this height through YFromTop, so changing PAGE_HEIGHT
    ''' moves every drawn element.
    ''' </summary>
    Private Const PAGE_WIDTH As Single = 612.0F
    Private Const PAGE_HEIGHT As Single = 792.0F

    ' Top-to-bottom geometry (converted to iTextSharp bottom-to-top internally).
    Private Const Y_TOP_SCHEME_NAME As Single = 101.04F
    ''' <summary>
    ''' Baseline of the Code 39 font text, or the lower-left placement point of the fallback barcode
    ''' image. The readable code sits 8.76 points lower, at Y_TOP_CHIT_NO.
    ''' </summary>
    Private Const Y_TOP_BARCODE As Single = 129.0F
    Private Const Y_TOP_CHIT_NO As Single = 137.76F
    Private Const Y_TOP_SCH_NO As Single = 152.16F

    ''' <summary>
    ''' The customer block stacks the heading, then the name, address lines and mobile number
    ''' CUST_LINE_STEP apart from Y_TOP_CUST_FIRST_LINE. DrawCustomerDetailsSection stops address
    ''' lines before 298.64, which keeps them above the table header at 320.64.
    ''' </summary>
    Private Const Y_TOP_CUST_HEADER As Single = 188.4F
    Private Const Y_TOP_CUST_FIRST_LINE As Single = 203.28F
    Private Const CUST_LINE_STEP As Single = 10.8F

    ''' <summary>
    ''' Zero-based row n on a page sits at Y_TOP_FIRST_ROW + n * ROW_STEP, so the 20th row lands at
    ''' 335.52 + 19 * 10.08 = 527.04, comfortably above the total rule.
    ''' </summary>
    Private Const Y_TOP_TABLE_HEADER As Single = 320.64F
    Private Const Y_TOP_FIRST_ROW As Single = 335.52F
    Private Const ROW_STEP As Single = 10.08F
    ''' <summary>
    ''' Sets the page count and the slice of rows each page receives. A row at index 24 would land
    ''' at 335.52 + 24 * 10.08 = 577.44, below the total rule at 573.12, so raising this past 24
    ''' needs the totals section moved too.
    ''' </summary>
    Private Const MAX_ROWS_PER_PAGE As Integer = 20

    Private Const Y_TOP_TOTAL_LINE As Single = 573.12F
    Private Const Y_TOP_TOTAL_TEXT As Single = 582.0F

    ''' <summary>
    ''' The two notice lines near the page foot are printed on every page by DrawFooterSection.
    ''' </summary>
    Private Const Y_TOP_MALAYALAM_NOTICE As Single = 647.76F
    Private Const Y_TOP_ENGLISH_NOTICE As Single = 664.08F

    ' X-geometry.
    Private Const X_SCHEME_NAME As Single = 181.32F
    Private Const X_BARCODE As Single = 184.68F
    Private Const X_BARCODE_CENTER As Single = 228.12F
    Private Const X_CUST_DETAILS As Single = 181.44F

    ''' <summary>
    ''' X_COL_SL and the HDR/VAL values are left edges for DrawTextAt. X_RIGHT_AMOUNT and
    ''' X_RIGHT_WEIGHT are right edges used with ALIGN_RIGHT, so numbers line up on their last digit
    ''' and totals align with the column above.
    ''' </summary>
    Private Const X_COL_SL As Single = 166.92F
    Private Const X_HDR_AMOUNT As Single = 198.59F
    Private Const X_RIGHT_AMOUNT As Single = 228.73F
    Private Const X_HDR_RECDATE As Single = 253.26F
    Private Const X_VAL_RECDATE As Single = 253.32F

    ''' <summary>
    ''' Weight and target date share the area between receipt date and payment mode. Only one of the
    ''' two is drawn, chosen by the weight-mode flag.
    ''' </summary>
    Private Const X_HDR_WEIGHT As Single = 313.75F
    Private Const X_RIGHT_WEIGHT As Single = 340.3F

    Private Const X_HDR_TARDATE As Single = 307.25F
    Private Const X_VAL_TARDATE As Single = 307.32F

    Private Const X_HDR_PMODE As Single = 368.41F
    Private Const X_VAL_PMODE As Single = 368.44F

    ''' <summary>
    ''' The horizontal rule above the totals runs between these two X values at Y_TOP_TOTAL_LINE.
    ''' </summary>
    Private Const X_TOTAL_LINE_START As Single = 172.8F
    Private Const X_TOTAL_LINE_END As Single = 410.4F
    Private Const X_MALAYALAM_NOTICE As Single = 166.08F
    Private Const X_ENGLISH_NOTICE As Single = 181.8F

    ' A4 Application form geometry (595.32 x 841.92 points).
    Private Const APP_PAGE_WIDTH As Single = 595.32F
    ''' <summary>
    ''' A4 size in points, with APP_X_CENTER at half the width. Application form positions subtract
    ''' the top offset from APP_PAGE_HEIGHT directly; YFromTop is not used there because it is tied
    ''' to the Letter-size PAGE_HEIGHT.
    ''' </summary>
    Private Const APP_PAGE_HEIGHT As Single = 841.92F
    Private Const APP_X_CENTER As Single = 297.66F
    Private Const APP_Y_TOP_COMPANY As Single = 130.32F
    Private Const APP_Y_TOP_SCHEME As Single = 149.04F
    Private Const APP_Y_TOP_BARCODE As Single = 730.8F
    Private Const APP_Y_TOP_APPNO_TEXT As Single = 750.84F

    ''' <summary>Generates scheme passbook PDF from InvoicePrintData (template-driven printing pipeline).</summary>
    Public Function GeneratePdf(outputPath As String, data As InvoicePrintData) As Boolean _
        Implements IInvoiceTemplate.GeneratePdf

        Try
            ' Null data ends with False and shows no message box.
            If data Is Nothing Then Return False

            ' If invoice stores the original passbook header in OriginalSalesHeader, reuse it directly.
            Dim invHeader = TryCast(data.OriginalSalesHeader, SchemePassbookHeaderData)
            If invHeader IsNot Nothing Then
                ' Rows are used only when OriginalSalesRows already holds passbook rows. Any other
                ' type, or Nothing, becomes an empty list, which still prints a header and totals
                ' page.
                Dim invRows As IEnumerable(Of SchemePassbookRowData) = TryCast(data.OriginalSalesRows, IEnumerable(Of SchemePassbookRowData))
                Return GeneratePassbookPdf(outputPath, invHeader, If(invRows, New List(Of SchemePassbookRowData)()))
            End If

            ' In this second stored shape, the cart model sits in the header slot, the basic
            ' customer model rides in OriginalOldGolds, and payments ride in OriginalSalesRows. A
            ' missing basic model passes on as Nothing and is handled by the cart overload.
            Dim invCart = TryCast(data.OriginalSalesHeader, SchemeClientCartModel)
            If invCart IsNot Nothing Then
                Dim invBasic = TryCast(data.OriginalOldGolds, SchemeClientBasicModel)
                Dim invPayments As IEnumerable(Of SchemePaymentModel) = TryCast(data.OriginalSalesRows, IEnumerable(Of SchemePaymentModel))
                Return GeneratePassbookPdf(outputPath, invCart, invBasic, If(invPayments, New List(Of SchemePaymentModel)()))
            End If

            ' Fallback that maps generic invoice fields onto a passbook header. The scheme name
            ' comes from CategoryName, else the company TradeName, else blank. A blank name makes
            ' the resolvers in the line-based overload show an error and return Nothing unless the
            ' header already carries an explicit mode and EMI day.
            Dim header As New SchemePassbookHeaderData()
            header.SchemeName = If(Not String.IsNullOrWhiteSpace(data.Invoice?.CategoryName), data.Invoice.CategoryName.Trim(), If(Not String.IsNullOrWhiteSpace(data.Company?.TradeName), data.Company.TradeName.Trim(), ""))
            header.SchNo = If(data.Invoice?.InvoiceNo, "").Trim()
            ' The chit number, which becomes the barcode, is taken from the first non-blank of
            ' EWayBillNo, CustomerId and the invoice number.
            header.ChitNo = If(Not String.IsNullOrWhiteSpace(data.Invoice?.EWayBillNo), data.Invoice.EWayBillNo.Trim(), If(Not String.IsNullOrWhiteSpace(data.Customer?.CustomerId), data.Customer.CustomerId.Trim(), If(data.Invoice?.InvoiceNo, "").Trim()))
            header.CustomerName = If(data.Customer?.CustomerName, "").Trim()
            header.MobileNumber = If(data.Customer?.Phone, "").Trim()
            header.TotalAmount = If(data.Totals IsNot Nothing, data.Totals.GrandTotal, 0D)
            ' Net weight is used when positive, otherwise gross. Without Totals, both amount and
            ' weight stay 0, and the line-based overload then recomputes them from the rows.
            header.TotalWeight = If(data.Totals IsNot Nothing AndAlso data.Totals.TotalNetWeight > 0D, data.Totals.TotalNetWeight, If(data.Totals IsNot Nothing, data.Totals.TotalGrossWeight, 0D))

            ' Address parts go through AddValidAddressLine, which drops blanks, placeholders and
            ' case-insensitive duplicates.
            If data.Customer IsNot Nothing Then
                AddValidAddressLine(header.AddressLines, data.Customer.AddressLine1)
                AddValidAddressLine(header.AddressLines, data.Customer.AddressLine2)
                AddValidAddressLine(header.AddressLines, data.Customer.District)
                AddValidAddressLine(header.AddressLines, data.Customer.City)
                AddValidAddressLine(header.AddressLines, data.Customer.PinCode)
            End If

            Dim rows As New List(Of SchemePassbookRowData)()
            If data.Items IsNot Nothing Then
                ' Running 1-based position, used as SlNo for any item whose own SlNo is not
                ' positive.
                Dim idx As Integer = 1
                For Each item In data.Items
                    ' A zero TotalAmount falls back to TaxableValue and a zero NetWeight to
                    ' GrossWeight. ItemName is printed as the payment mode (CASH when blank), and
                    ' Huid becomes the receipt date text, else the invoice date as dd.MM.yyyy.
                    Dim amount As Decimal = If(item.TotalAmount <> 0D, item.TotalAmount, item.TaxableValue)
                    Dim weight As Decimal = If(item.NetWeight <> 0D, item.NetWeight, item.GrossWeight)
                    Dim paymentMode As String = If(Not String.IsNullOrWhiteSpace(item.ItemName), item.ItemName.Trim(), "CASH")
                    Dim dateText As String = If(Not String.IsNullOrWhiteSpace(item.Huid), item.Huid.Trim(), data.Invoice.InvoiceDate.ToString("dd.MM.yyyy"))
                    rows.Add(New SchemePassbookRowData() With {
                        .SlNo = If(item.SlNo > 0, item.SlNo, idx),
                        .Amount = amount,
                        .ReceiptDate = data.Invoice.InvoiceDate,
                        .ReceiptDateText = dateText,
                        .Weight = weight,
                        .PaymentMode = paymentMode,
                        .ReceiptNo = If(item.Barcode, "")
                    })
                    idx += 1
                Next
            End If

            ' Every shape of input ends here, so the mode/EMI-day resolution and the drawing rules
            ' are shared.
            Return GeneratePassbookPdf(outputPath, header, rows)
        Catch ex As Exception
            ' Any exception while mapping or drawing is reported only through the False result,
            ' with no message.
            Return False
        End Try
    End Function

    ''' <summary>Generates the passbook PDF into the PrintTemp folder and opens it in the default PDF viewer.</summary>
    Public Sub Print(data As InvoicePrintData) Implements IInvoiceTemplate.Print
        Try
            ' Output folder under the application base directory, created when it does not exist
            ' yet.
            Dim tempPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PrintTemp")
            If Not Directory.Exists(tempPath) Then Directory.CreateDirectory(tempPath)
            ' Slashes and colons in the invoice number are replaced so it can sit inside a file
            ' name. A missing number becomes PASSBOOK.
            Dim safeNo = If(data?.Invoice?.InvoiceNo, "PASSBOOK").Replace("/", "_").Replace("\0", "").Replace(":", "_")
            ' The second-resolution timestamp keeps repeated prints of one number from overwriting
            ' each other unless they fall in the same second.
            Dim outputPath = Path.Combine(tempPath, $"Passbook_{safeNo}_{System.DateTime.Now:yyyyMMddHHmmss}.pdf")
            ' The viewer opens only when generation succeeded. A scheme-resolution failure has
            ' already been shown by the resolver; other failures inside GeneratePdf are silent.
            If GeneratePdf(outputPath, data) Then
                Process.Start(New ProcessStartInfo(outputPath) With {.UseShellExecute = True})
            End If
        Catch ex As Exception
            ' Catches failures in folder creation or viewer launch; GeneratePdf catches its own
            ' exceptions, so they never reach here.
            ShowPrintError("Unable to print passbook: " & ex.Message, "Passbook Print Error")
        End Try
    End Sub

    ''' <summary>Loads all scheme data from the database using schno, then generates the passbook PDF.</summary>
    Public Function GeneratePassbookPdf(outputPath As String, schno As String) As Boolean
        ' A blank scheme number fails at once, without a database call or message.
        If String.IsNullOrWhiteSpace(schno) Then Return False

        ' The returned tuple holds the cart in Item1 (required), the basic customer details in
        ' Item2 (may be Nothing) and the payment list in Item3.
        Dim data = SchemeDataService.GetSchemeDetails(schno)
        If data Is Nothing OrElse data.Item1 Is Nothing Then Return False

        Dim cart As SchemeClientCartModel = data.Item1
        Dim basic As SchemeClientBasicModel = data.Item2

        ' Payments may be Nothing or empty; the cart overload then reloads them or builds a
        ' summary row.
        Return GeneratePassbookPdf(outputPath, cart, basic, data.Item3)
    End Function

    ''' <summary>Builds header/rows from the cart/basic/payment models and delegates to the line-based generator.</summary>
    Public Function GeneratePassbookPdf(outputPath As String, cart As SchemeClientCartModel, basic As SchemeClientBasicModel, payments As IEnumerable(Of SchemePaymentModel)) As Boolean
        ' Without a cart there is no scheme name, chit or totals, so the overload returns False
        ' before any lookup.
        If cart Is Nothing Then Return False

        ' Weight mode and EMI day must come from scheme settings in DB.
        Dim schemeName As String = If(Not String.IsNullOrWhiteSpace(cart.SchemeName), cart.SchemeName.Trim().ToUpperInvariant(), "")
        ' Passing Nothing forces a lookup in the scheme definitions. On failure the resolver has
        ' already shown a message box, so returning False here ends quietly.
        Dim isWeightScheme As System.Nullable(Of Boolean) = ResolveIsWeightScheme(schemeName, Nothing)
        If Not isWeightScheme.HasValue Then Return False

        Dim schemeEmiDay As System.Nullable(Of Integer) = ResolveSchemeEmiDay(schemeName, Nothing)
        If Not schemeEmiDay.HasValue Then Return False

        ' The resolved day is stored on the header together with the mode. The line-based overload
        ' then returns both directly instead of querying definitions again, because the day
        ' already passed the 1–28 check.
        Dim resolvedEmiDay As Integer = schemeEmiDay.Value

        Dim header As New SchemePassbookHeaderData()
        header.SchemeName = schemeName
        header.IsWeightMode = isWeightScheme
        header.EmiTargetDay = resolvedEmiDay
        ' The chit number is the first non-blank of ChitNo, EgCode and SchNo, and it becomes the
        ' printed barcode.
        header.ChitNo = If(Not String.IsNullOrWhiteSpace(cart.ChitNo), cart.ChitNo.Trim(), If(Not String.IsNullOrWhiteSpace(cart.EgCode), cart.EgCode.Trim(), If(cart.SchNo, "").Trim()))
        header.SchNo = If(cart.SchNo, "").Trim()
        header.EgCode = If(cart.EgCode, "").Trim()
        ' Cart name and mobile win; the basic model fills them in only when the cart's value is
        ' blank.
        header.CustomerName = If(Not String.IsNullOrWhiteSpace(cart.CustomerName), cart.CustomerName.Trim(), If(basic?.CustomerName, "").Trim())
        header.MobileNumber = If(Not String.IsNullOrWhiteSpace(cart.MobileNumber), cart.MobileNumber.Trim(), If(basic?.MobileNumber, "").Trim())

        If basic IsNot Nothing Then
            ' Each address part may sit in either of two fields, and the first non-blank wins.
            ' District falls back to City, and Pincode falls back to Pin.
            Dim address1 As String = If(Not String.IsNullOrWhiteSpace(basic.Address1), basic.Address1, basic.AddressLine1)
            Dim address2 As String = If(Not String.IsNullOrWhiteSpace(basic.Address2), basic.Address2, basic.AddressLine2)

            AddValidAddressLine(header.AddressLines, address1)
            AddValidAddressLine(header.AddressLines, address2)
            AddValidAddressLine(header.AddressLines, basic.Address3)
            AddValidAddressLine(header.AddressLines, If(Not String.IsNullOrWhiteSpace(basic.District), basic.District, basic.City))
            AddValidAddressLine(header.AddressLines, basic.Post)
            AddValidAddressLine(header.AddressLines, If(Not String.IsNullOrWhiteSpace(basic.Pincode), basic.Pincode, basic.Pin))
        End If

        ' ToList materialises the payments once, so counting, sorting and summing do not
        ' re-enumerate the caller's sequence.
        Dim paymentList As List(Of SchemePaymentModel) = If(payments IsNot Nothing, payments.ToList(), New List(Of SchemePaymentModel)())
        ' With no payments supplied, the scheme details are reloaded first. If those carry none
        ' either, payment history for this scheme number is queried from ten years ago up to
        ' tomorrow, which includes today's payments.
        If paymentList.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(cart.SchNo) Then
            Dim detailsByScheme = SchemeDataService.GetSchemeDetails(cart.SchNo)
            If detailsByScheme IsNot Nothing AndAlso detailsByScheme.Item3 IsNot Nothing AndAlso detailsByScheme.Item3.Count > 0 Then
                paymentList = detailsByScheme.Item3
            Else
                paymentList = SchemeDataService.GetPaymentHistory(System.DateTime.Today.AddYears(-10), System.DateTime.Today.AddDays(1), "", "", cart.SchNo, "")
            End If
        End If

        Dim rows As New List(Of SchemePassbookRowData)()
        If paymentList IsNot Nothing AndAlso paymentList.Count > 0 Then
            ' Rows print sorted by installment number, then payment date, even when payments
            ' arrive unordered. An installment number of 0 sorts ahead of numbered ones.
            Dim ordered As List(Of SchemePaymentModel) = paymentList.OrderBy(Function(p) p.InstallmentNo).ThenBy(Function(p) p.PaymentDate).ToList()
            Dim totalWeight As Decimal = ordered.Sum(Function(p) p.GoldWeight)
            Dim totalAmount As Decimal = ordered.Sum(Function(p) p.EmiAmount)
            ' The first target date is anchored on the earliest sorted payment's date, else the
            ' join date, else today, combined with the EMI day. Each row's target is that date
            ' plus (SlNo - 1) months, so installment 3 falls two months after installment 1.
            Dim firstTargetDate As System.DateTime = ComputeFirstTargetDate(If(ordered(0).PaymentDate > System.DateTime.MinValue, ordered(0).PaymentDate, If(cart.JoinDate > System.DateTime.MinValue, cart.JoinDate, System.DateTime.Today)), resolvedEmiDay)
            Dim serial As Integer = 1

            For Each p In ordered
                ' A non-positive installment number takes the running serial, which counts every
                ' payment seen so far starting at 1.
                Dim slNo As Integer = If(p.InstallmentNo > 0, p.InstallmentNo, serial)
                Dim rowWeight As Decimal = p.GoldWeight
                ' When no payment records gold weight but the cart has an accumulated weight, the
                ' weight is shared out by amount. For example, 3.000 g over EMIs of 1000 and 2000
                ' gives 1.000 and 2.000, each rounded to three decimals. A single payment takes
                ' the whole weight, and a zero total amount leaves every row at 0.
                If totalWeight = 0D AndAlso cart.GoldWeightAccumulated > 0D Then
                    If ordered.Count = 1 Then
                        rowWeight = cart.GoldWeightAccumulated
                    ElseIf totalAmount > 0D Then
                        rowWeight = Math.Round(cart.GoldWeightAccumulated * (p.EmiAmount / totalAmount), 3)
                    End If
                End If
                ' Because the EMI day never exceeds 28, adding months never has to pull the day
                ' back to a shorter month's end.
                Dim targetDate As System.DateTime = firstTargetDate.AddMonths(slNo - 1)

                rows.Add(New SchemePassbookRowData() With {
                    .SlNo = slNo,
                    .Amount = p.EmiAmount,
                    .ReceiptDate = p.PaymentDate,
                    .ReceiptDateText = If(p.PaymentDate > System.DateTime.MinValue, p.PaymentDate.ToString("dd.MM.yyyy"), ""),
                    .TargetDate = targetDate,
                    .TargetDateText = targetDate.ToString("dd.MM.yyyy"),
                    .Weight = rowWeight,
                    .PaymentMode = If(Not String.IsNullOrWhiteSpace(p.PaymentMode), p.PaymentMode.Trim().ToUpperInvariant(), "CASH"),
                    .ReceiptNo = If(p.ReceiptNo, "")
                })
                serial += 1
            Next
        ElseIf cart.PaidInstallments > 0 OrElse cart.TotalPaidAmount > 0D Then
            Dim joinDate As System.DateTime = If(cart.JoinDate > System.DateTime.MinValue, cart.JoinDate, System.DateTime.Today)
            Dim firstTargetDate As System.DateTime = ComputeFirstTargetDate(joinDate, resolvedEmiDay)
            rows.Add(New SchemePassbookRowData() With {
                .SlNo = 1,
                .Amount = If(cart.TotalPaidAmount > 0D, cart.TotalPaidAmount, cart.MonthlyEmi),
                .ReceiptDate = joinDate,
                .ReceiptDateText = joinDate.ToString("dd.MM.yyyy"),
                .TargetDate = firstTargetDate,
                .TargetDateText = firstTargetDate.ToString("dd.MM.yyyy"),
                .Weight = cart.GoldWeightAccumulated,
                .PaymentMode = "CASH"
            })
        End If

        ' Header totals are the sums of the built rows, and a non-positive weight sum falls back
        ' to the cart's accumulated weight. With no rows at all, the cart's own paid amount and
        ' weight are printed.
        If rows.Count > 0 Then
            header.TotalAmount = rows.Sum(Function(r) r.Amount)
            header.TotalWeight = If(rows.Sum(Function(r) r.Weight) <= 0D, cart.GoldWeightAccumulated, rows.Sum(Function(r) r.Weight))
        Else
            header.TotalAmount = cart.TotalPaidAmount
            header.TotalWeight = cart.GoldWeightAccumulated
        End If

        Return GeneratePassbookPdf(outputPath, header, rows)
    End Function

    ''' <summary>Generates the passbook PDF from explicit header and row data with iTextSharp.</summary>
    Public Function GeneratePassbookPdf(outputPath As String, header As SchemePassbookHeaderData, rows As IEnumerable(Of SchemePassbookRowData)) As Boolean
        Try
            ' A null header becomes a default instance, so the drawing helpers never dereference
            ' Nothing.
            If header Is Nothing Then header = New SchemePassbookHeaderData()
            Dim rowList As List(Of SchemePassbookRowData) = If(rows IsNot Nothing, rows.ToList(), New List(Of SchemePassbookRowData)())

            ' Weight mode and EMI day must come from scheme settings in DB.
            Dim isWeightScheme As System.Nullable(Of Boolean) = ResolveIsWeightScheme(header.SchemeName, header.IsWeightMode)
            If Not isWeightScheme.HasValue Then Return False
            Dim isWeight As Boolean = isWeightScheme.Value

            ' An EmiTargetDay of 0 or less counts as unset. A value above 28 fails the explicit
            ' range check inside the resolver and falls through to the definition lookup.
            Dim schemeEmiDay As System.Nullable(Of Integer) = ResolveSchemeEmiDay(header.SchemeName, If(header.EmiTargetDay > 0, New System.Nullable(Of Integer)(header.EmiTargetDay), Nothing))
            If Not schemeEmiDay.HasValue Then Return False
            Dim resolvedEmiDay As Integer = schemeEmiDay.Value

            ' Registers code-page encodings such as CP1252, used by the Arial, barcode and legacy
            ' Malayalam fonts, before iTextSharp creates any of them.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

            ' The target folder is created only when the path names one. A bare file name is
            ' written relative to the current directory.
            Dim folder = Path.GetDirectoryName(outputPath)
            If Not String.IsNullOrWhiteSpace(folder) AndAlso Not Directory.Exists(folder) Then
                Directory.CreateDirectory(folder)
            End If

            ' FileMode.Create truncates an existing file. FileShare.None makes the open fail, and
            ' the method return False, while the same file is held open elsewhere, for example by
            ' a viewer.
            Using fs As New FileStream(outputPath, FileMode.Create, FileAccess.Write, FileShare.None)
                ' Zero margins, because every element is placed at absolute coordinates through
                ' DirectContent rather than through document flow.
                Using doc As New Document(New Rectangle(PAGE_WIDTH, PAGE_HEIGHT), 0F, 0F, 0F, 0F)
                    Dim writer = PdfWriter.GetInstance(doc, fs)
                    doc.Open()

                    Dim cb = writer.DirectContent
                    Dim bfArialBold = LoadArialBaseFont(True)
                    Dim bfArialRegular = LoadArialBaseFont(False)
                    Dim bfBarcode39 = LoadBarcode39BaseFont()
                    ' LoadMalayalamBaseFont sets this ByRef to say whether the font found is one
                    ' of the legacy candidates, which decides the notice text DrawFooterSection
                    ' prints.
                    Dim isMalayalamLegacy = False
                    Dim bfMalayalam = LoadMalayalamBaseFont(isMalayalamLegacy)

                    ' Non-zero header totals win. A zero total is recomputed across all rows, not
                    ' one page's, and the same grand totals print on every page.
                    Dim grandTotalAmount As Decimal = header.TotalAmount
                    Dim grandTotalWeight As Decimal = header.TotalWeight
                    If rowList.Count > 0 Then
                        If grandTotalAmount = 0D Then
                            grandTotalAmount = rowList.Sum(Function(r) r.Amount)
                        End If
                        If grandTotalWeight = 0D Then
                            grandTotalWeight = rowList.Sum(Function(r) r.Weight)
                        End If
                    End If

                    ' Fill any blank TargetDateText from the scheme's EMI day configuration.
                    If Not isWeight AndAlso rowList.Count > 0 Then
                        ' Only amount-mode passbooks show target dates. Rows that already have
                        ' TargetDateText keep it; the rest use their own TargetDate, or else the
                        ' first target date (anchored on the first row's receipt date or today)
                        ' plus (SlNo - 1) months.
                        Dim firstTargetDate = ComputeFirstTargetDate(If(rowList(0).ReceiptDate > System.DateTime.MinValue, rowList(0).ReceiptDate, System.DateTime.Today), resolvedEmiDay)
                        For i As Integer = 0 To rowList.Count - 1
                            If String.IsNullOrWhiteSpace(rowList(i).TargetDateText) Then
                                Dim slNo = If(rowList(i).SlNo > 0, rowList(i).SlNo, i + 1)
                                Dim targetDate As System.DateTime = If(rowList(i).TargetDate > System.DateTime.MinValue, rowList(i).TargetDate, firstTargetDate.AddMonths(slNo - 1))
                                rowList(i).TargetDateText = targetDate.ToString("dd.MM.yyyy")
                            End If
                        Next
                    End If

                    ' For example, 45 rows give Ceiling(45 / 20) = 3 pages. No rows still give one
                    ' page, so the header, totals and footer are always printed.
                    Dim pageCount As Integer = Math.Max(1, CInt(Math.Ceiling(rowList.Count / CDbl(MAX_ROWS_PER_PAGE))))

                    For pageIdx As Integer = 0 To pageCount - 1
                        ' A new page is started before every page except the first, which doc.Open
                        ' already created.
                        If pageIdx > 0 Then doc.NewPage()

                        ' Page 2 takes rows 21 to 40. DrawInstallmentsTable restarts at the
                        ' first-row baseline on every page.
                        Dim pageRows As List(Of SchemePassbookRowData) = rowList.Skip(pageIdx * MAX_ROWS_PER_PAGE).Take(MAX_ROWS_PER_PAGE).ToList()

                        ' Every section except the table is drawn identically on each page, so
                        ' each page stands alone with full customer details and grand totals.
                        DrawHeaderSection(cb, header, bfArialBold, bfArialRegular, bfBarcode39)
                        DrawCustomerDetailsSection(cb, header, bfArialBold, bfArialRegular)
                        DrawInstallmentsTable(cb, pageRows, isWeight, bfArialBold, bfArialRegular)
                        DrawTotalsSection(cb, grandTotalAmount, grandTotalWeight, isWeight, bfArialBold)
                        DrawFooterSection(cb, header, bfMalayalam, isMalayalamLegacy, bfArialRegular)
                    Next

                    ' Closing the document writes out the PDF before the stream is disposed.
                    doc.Close()
                End Using
            End Using

            Return True
        Catch
            ' Font, file and drawing errors all surface only as False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the file name from the scheme number and opens the viewer only when preview is True
    ''' and generation succeeded. With preview False, the PDF is just left in PrintTemp.
    ''' </summary>
    Public Shared Sub PrintPassbook(schno As String, Optional preview As Boolean = True)
        Dim template As New Scheme_Passbook_Tmpl()
        Dim tempPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PrintTemp")
        If Not Directory.Exists(tempPath) Then Directory.CreateDirectory(tempPath)
        Dim safeNo = If(schno, "PASSBOOK").Trim().Replace("/", "_").Replace(":", "_")
        Dim outputPath = Path.Combine(tempPath, $"Passbook_{safeNo}_{System.DateTime.Now:yyyyMMddHHmmss}.pdf")
        If template.GeneratePassbookPdf(outputPath, schno) Then
            If preview Then Process.Start(New ProcessStartInfo(outputPath) With {.UseShellExecute = True})
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the scheme-number overload, starting from already loaded cart, basic and
    ''' payment models. A null cart gives a PASSBOOK file name and then a False result.
    ''' </summary>
    Public Shared Sub PrintPassbook(cart As SchemeClientCartModel, basic As SchemeClientBasicModel, payments As IEnumerable(Of SchemePaymentModel), Optional preview As Boolean = True)
        Dim template As New Scheme_Passbook_Tmpl()
        Dim tempPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PrintTemp")
        If Not Directory.Exists(tempPath) Then Directory.CreateDirectory(tempPath)
        Dim safeNo = If(cart?.SchNo, "PASSBOOK").Trim().Replace("/", "_").Replace(":", "_")
        Dim outputPath = Path.Combine(tempPath, $"Passbook_{safeNo}_{System.DateTime.Now:yyyyMMddHHmmss}.pdf")
        If template.GeneratePassbookPdf(outputPath, cart, basic, payments) Then
            If preview Then Process.Start(New ProcessStartInfo(outputPath) With {.UseShellExecute = True})
        End If
    End Sub

    ''' <summary>
    ''' Same flow, starting from a prepared header and rows; the header's SchNo names the file.
    ''' </summary>
    Public Shared Sub PrintPassbook(header As SchemePassbookHeaderData, rows As IEnumerable(Of SchemePassbookRowData), Optional preview As Boolean = True)
        Dim template As New Scheme_Passbook_Tmpl()
        Dim tempPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PrintTemp")
        If Not Directory.Exists(tempPath) Then Directory.CreateDirectory(tempPath)
        Dim safeNo = If(header?.SchNo, "PASSBOOK").Trim().Replace("/", "_").Replace(":", "_")
        Dim outputPath = Path.Combine(tempPath, $"Passbook_{safeNo}_{System.DateTime.Now:yyyyMMddHHmmss}.pdf")
        If template.GeneratePassbookPdf(outputPath, header, rows) Then
            If preview Then Process.Start(New ProcessStartInfo(outputPath) With {.UseShellExecute = True})
        End If
    End Sub

    ''' <summary>
    ''' Returns the explicit mode when it has a value. Otherwise it takes the first definition whose
    ''' trimmed Scheme equals the trimmed name, ignoring case. Each failure (blank name, lookup
    ''' exception, empty definition list or no match) shows a message box and returns Nothing, so
    ''' callers only need to test HasValue.
    ''' </summary>
    Private Shared Function ResolveIsWeightScheme(schemeName As String, explicitMode As System.Nullable(Of Boolean)) As System.Nullable(Of Boolean)
        If explicitMode.HasValue Then Return explicitMode
        Dim normalizedSchemeName As String = If(schemeName, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedSchemeName) Then
            ShowPrintError("Scheme name is missing. Unable to determine passbook format.", "Passbook Print Error")
            Return Nothing
        End If
        Try
            Dim definitions = SchemeDataService.GetSchemeDefinitions()
            If definitions IsNot Nothing AndAlso definitions.Count > 0 Then
                Dim definition = definitions.FirstOrDefault(Function(d) String.Equals(If(d.Scheme, "").Trim(), normalizedSchemeName, StringComparison.OrdinalIgnoreCase))
                If definition IsNot Nothing Then Return definition.IsWeightMode
            End If
        Catch ex As Exception
            ShowPrintError("Error reading scheme definition for '" & normalizedSchemeName & "': " & ex.Message, "Passbook Print Error")
            Return Nothing
        End Try
        ShowPrintError("Scheme definition for '" & normalizedSchemeName & "' was not found in the scheme settings table.", "Passbook Print Error")
        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts an explicit day only within 1–28, which keeps every month's target date valid. A
    ''' configured day outside that range is reported as an error and never clamped, so an invalid
    ''' setting stops the print instead of shifting dates silently.
    ''' </summary>
    Private Shared Function ResolveSchemeEmiDay(schemeName As String, explicitDay As System.Nullable(Of Integer)) As System.Nullable(Of Integer)
        If explicitDay.HasValue AndAlso explicitDay.Value >= 1 AndAlso explicitDay.Value <= 28 Then Return explicitDay.Value
        Dim normalizedSchemeName As String = If(schemeName, "").Trim()
        If String.IsNullOrWhiteSpace(normalizedSchemeName) Then
            ShowPrintError("Scheme name is missing. Unable to determine EMI target date.", "Passbook Print Error")
            Return Nothing
        End If
        Try
            Dim definitions = SchemeDataService.GetSchemeDefinitions()
            If definitions IsNot Nothing AndAlso definitions.Count > 0 Then
                Dim definition = definitions.FirstOrDefault(Function(d) String.Equals(If(d.Scheme, "").Trim(), normalizedSchemeName, StringComparison.OrdinalIgnoreCase))
                If definition IsNot Nothing Then
                    If definition.Emidate >= 1 AndAlso definition.Emidate <= 28 Then
                        Return definition.Emidate
                    End If
                    ShowPrintError("Invalid EMI target day (" & definition.Emidate & ") configured in scheme settings for '" & normalizedSchemeName & "'.", "Passbook Print Error")
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            ShowPrintError("Error reading EMI date from scheme definition for '" & normalizedSchemeName & "': " & ex.Message, "Passbook Print Error")
            Return Nothing
        End Try
        ShowPrintError("Scheme definition for '" & normalizedSchemeName & "' was not found in the scheme settings table.", "Passbook Print Error")
        Return Nothing
    End Function

    ''' <summary>
    ''' Shows a print error to the user. Kept apart from the resolve and form helpers so that only an
    ''' error touches WPF.
    ''' </summary>
    Private Shared Sub ShowPrintError(text As String, caption As String)
        ' Modal WPF message box that blocks the calling thread until dismissed. A failing resolve
        ' therefore interrupts generation before the caller sees Nothing.
        MessageBox.Show(text, caption, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    ''' <summary>
    ''' Returns the first date on or after the base date whose day equals the EMI day. A base on day
    ''' 15 with EMI day 10 gives day 10 of the next month; a base on day 5 gives day 10 of the same
    ''' month, and a base on day 10 gives that same day. Clamping to 1–28 keeps the constructed date
    ''' valid in every month, and an unset base date falls back to today.
    ''' </summary>
    Private Shared Function ComputeFirstTargetDate(firstReceiptDate As System.DateTime, emiDay As Integer) As System.DateTime
        Dim safeEmiDay As Integer = Math.Max(1, Math.Min(28, emiDay))
        Dim baseDate As System.DateTime = If(firstReceiptDate > System.DateTime.MinValue, firstReceiptDate, System.DateTime.Today)
        Dim targetDate As New System.DateTime(baseDate.Year, baseDate.Month, safeEmiDay)
        If baseDate.Day > safeEmiDay Then targetDate = targetDate.AddMonths(1)
        Return targetDate
    End Function

    ''' <summary>
    ''' Adds a trimmed address part unless it is blank, one of the placeholders 0, - or ., or
    ''' already listed ignoring case. A district equal to the city is therefore printed once.
    ''' </summary>
    Private Shared Sub AddValidAddressLine(targetList As List(Of String), value As String)
        If targetList Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then Return
        Dim cleaned As String = value.Trim()
        If cleaned = "0" OrElse cleaned = "-" OrElse cleaned = "." Then Return
        If targetList.Any(Function(existing) String.Equals(existing, cleaned, StringComparison.OrdinalIgnoreCase)) Then Return
        targetList.Add(cleaned)
    End Sub

    ' All coordinates are top-to-bottom in PDF points and converted here to iTextSharp bottom-left.
    Private Shared Function YFromTop(yTopPt As Single) As Single
        ' For example, a top offset of 101.04 becomes 792 - 101.04 = 690.96 above the bottom edge.
        Return PAGE_HEIGHT - yTopPt
    End Function

    ''' <summary>
    ''' Draws the scheme name, a barcode of the chit number (or of the scheme number when the chit
    ''' is blank), the plain code under the barcode and the scheme number below that. SaveState and
    ''' RestoreState keep the fill colour from leaking into later sections.
    ''' </summary>
    Private Shared Sub DrawHeaderSection(cb As PdfContentByte, header As SchemePassbookHeaderData, bfArialBold As BaseFont, bfArialRegular As BaseFont, bfBarcode39 As BaseFont)
        cb.SaveState()
        cb.SetColorFill(BaseColor.BLACK)

        Dim schemeName As String = If(header.SchemeName, "").Trim()
        DrawTextAt(cb, bfArialBold, 8.0248F, X_SCHEME_NAME, YFromTop(Y_TOP_SCHEME_NAME), schemeName)

        Dim barcodeText As String = If(Not String.IsNullOrWhiteSpace(header.ChitNo), header.ChitNo.Trim(), If(header.SchNo, "").Trim())
        If Not String.IsNullOrWhiteSpace(barcodeText) Then
            ' Asterisks are the Code 39 start/stop characters. Trimming any at the ends and adding
            ' one pair means 123 and *123* both encode as *123*, while the readable caption shows
            ' 123.
            Dim cleanCode As String = barcodeText.Trim("*"c)
            Dim encodedText As String = "*" & cleanCode & "*"
            If bfBarcode39 IsNot Nothing Then
                DrawTextAt(cb, bfBarcode39, 27.9071F, X_BARCODE, YFromTop(Y_TOP_BARCODE), encodedText)
            Else
                ' With no Code 39 font file, iTextSharp's Barcode39 draws the bars as an image
                ' instead. StartStopText False and a null Font suppress its own caption, because
                ' the code is drawn separately below.
                Dim code39 As New Barcode39()
                code39.Code = cleanCode
                code39.StartStopText = False
                code39.Font = Nothing
                code39.BarHeight = 20.0F
                code39.X = 0.78F
                Dim img = code39.CreateImageWithBarcode(cb, BaseColor.BLACK, BaseColor.BLACK)
                img.SetAbsolutePosition(X_BARCODE, YFromTop(Y_TOP_BARCODE))
                cb.AddImage(img)
            End If
            ' Centred on X_BARCODE_CENTER, so codes of any length stay centred under the barcode.
            DrawTextAligned(cb, bfArialRegular, 8.983F, PdfContentByte.ALIGN_CENTER, X_BARCODE_CENTER, YFromTop(Y_TOP_CHIT_NO), cleanCode)
        End If

        ' The scheme number prints even when it also served as the barcode because the chit was
        ' blank.
        If Not String.IsNullOrWhiteSpace(header.SchNo) Then
            DrawTextAligned(cb, bfArialRegular, 8.983F, PdfContentByte.ALIGN_CENTER, X_BARCODE_CENTER, YFromTop(Y_TOP_SCH_NO), header.SchNo.Trim())
        End If
        cb.RestoreState()
    End Sub

    ''' <summary>
    ''' The heading is always drawn. Name, address lines and mobile number move up one step each
    ''' only when present, so blank fields leave no gaps.
    ''' </summary>
    Private Shared Sub DrawCustomerDetailsSection(cb As PdfContentByte, header As SchemePassbookHeaderData, bfArialBold As BaseFont, bfArialRegular As BaseFont)
        cb.SaveState()
        cb.SetColorFill(BaseColor.BLACK)
        DrawTextAt(cb, bfArialBold, 8.983F, X_CUST_DETAILS, YFromTop(Y_TOP_CUST_HEADER), "Customer Details")
        Dim yTop As Single = Y_TOP_CUST_FIRST_LINE
        If Not String.IsNullOrWhiteSpace(header.CustomerName) Then
            DrawTextAt(cb, bfArialRegular, 8.983F, X_CUST_DETAILS, YFromTop(yTop), header.CustomerName.Trim())
            yTop += CUST_LINE_STEP
        End If
        If header.AddressLines IsNot Nothing Then
            For Each line In header.AddressLines
                ' Address lines stop once the next baseline would reach 298.64. After a name, that
                ' leaves room for eight lines at 214.08 through 289.68. The mobile number goes at
                ' the next position without that limit.
                If Not String.IsNullOrWhiteSpace(line) AndAlso line.Trim() <> "0" AndAlso yTop < 298.64F Then
                    DrawTextAt(cb, bfArialRegular, 8.983F, X_CUST_DETAILS, YFromTop(yTop), line.Trim())
                    yTop += CUST_LINE_STEP
                End If
            Next
        End If
        ' A mobile number of "0" counts as absent, just like the placeholder filtering of
        ' addresses.
        If Not String.IsNullOrWhiteSpace(header.MobileNumber) AndAlso header.MobileNumber.Trim() <> "0" Then
            DrawTextAt(cb, bfArialRegular, 8.983F, X_CUST_DETAILS, YFromTop(yTop), header.MobileNumber.Trim())
        End If
        cb.RestoreState()
    End Sub

    ''' <summary>
    ''' The header row always prints, with Weight or Tar.Date chosen by mode. Each row then draws
    ''' number, amount, receipt date, weight or target date, and payment mode, all upper-cased where
    ''' text.
    ''' </summary>
    Private Shared Sub DrawInstallmentsTable(cb As PdfContentByte, rows As List(Of SchemePassbookRowData), isWeightMode As Boolean, bfArialBold As BaseFont, bfArialRegular As BaseFont)
        cb.SaveState()
        cb.SetColorFill(BaseColor.BLACK)
        Dim headerY = YFromTop(Y_TOP_TABLE_HEADER)
        DrawTextAt(cb, bfArialBold, 8.0248F, X_COL_SL, headerY, "Sl")
        DrawTextAt(cb, bfArialBold, 8.0248F, X_HDR_AMOUNT, headerY, "Amount")
        DrawTextAt(cb, bfArialBold, 8.0248F, X_HDR_RECDATE, headerY, "Rec.Date")
        If isWeightMode Then
            DrawTextAt(cb, bfArialBold, 8.0248F, X_HDR_WEIGHT, headerY, "Weight")
        Else
            DrawTextAt(cb, bfArialBold, 8.0248F, X_HDR_TARDATE, headerY, "Tar.Date")
        End If
        DrawTextAt(cb, bfArialBold, 8.0248F, X_HDR_PMODE, headerY, "P.Mode")

        If rows IsNot Nothing Then
            For rowIdx As Integer = 0 To rows.Count - 1
                Dim row = rows(rowIdx)
                ' The row index is relative to this page's slice, so every page starts at the same
                ' height.
                Dim yPos = YFromTop(Y_TOP_FIRST_ROW + (rowIdx * ROW_STEP))
                ' A non-positive SlNo falls back to the position on the page, which restarts at 1
                ' on each page.
                Dim slText = If(row.SlNo > 0, row.SlNo.ToString(), (rowIdx + 1).ToString())
                Dim amountText = FormatPassbookAmount(row.Amount)
                ' Prepared text wins; otherwise a set ReceiptDate is formatted as dd.MM.yyyy, and
                ' an unset one prints blank.
                Dim recDateText = If(Not String.IsNullOrWhiteSpace(row.ReceiptDateText), row.ReceiptDateText.Trim(), If(row.ReceiptDate > System.DateTime.MinValue, row.ReceiptDate.ToString("dd.MM.yyyy"), ""))
                Dim pModeText = If(row.PaymentMode, "").Trim().ToUpperInvariant()
                DrawTextAt(cb, bfArialRegular, 8.0248F, X_COL_SL, yPos, slText)
                DrawTextAligned(cb, bfArialRegular, 8.0248F, PdfContentByte.ALIGN_RIGHT, X_RIGHT_AMOUNT, yPos, amountText)
                DrawTextAt(cb, bfArialRegular, 8.0248F, X_VAL_RECDATE, yPos, recDateText)
                If isWeightMode Then
                    ' Weights always show three decimals, for example 1.5 prints as 1.500.
                    Dim weightText = row.Weight.ToString("0.000")
                    DrawTextAligned(cb, bfArialRegular, 8.0248F, PdfContentByte.ALIGN_RIGHT, X_RIGHT_WEIGHT, yPos, weightText)
                Else
                    ' The target date comes from its text, then from TargetDate, and last from the
                    ' receipt date text, so the column is never blank while a receipt date exists.
                    Dim targetDateText As String
                    If Not String.IsNullOrWhiteSpace(row.TargetDateText) Then
                        targetDateText = row.TargetDateText.Trim()
                    ElseIf row.TargetDate > System.DateTime.MinValue Then
                        targetDateText = row.TargetDate.ToString("dd.MM.yyyy")
                    Else
                        targetDateText = recDateText
                    End If
                    DrawTextAt(cb, bfArialRegular, 8.0248F, X_VAL_TARDATE, yPos, targetDateText)
                End If
                DrawTextAt(cb, bfArialRegular, 8.0248F, X_VAL_PMODE, yPos, pModeText)
            Next
        End If
        cb.RestoreState()
    End Sub

    ''' <summary>
    ''' Draws a 0.72-point rule and the Total line. The amounts are right-aligned to the same edges
    ''' as the table columns so they sit under their figures.
    ''' </summary>
    Private Shared Sub DrawTotalsSection(cb As PdfContentByte, totalAmount As Decimal, totalWeight As Decimal, isWeightMode As Boolean, bfArialBold As BaseFont)
        cb.SaveState()
        Dim totalY = YFromTop(Y_TOP_TOTAL_LINE)
        cb.SetColorStroke(BaseColor.BLACK)
        cb.SetLineWidth(0.72F)
        cb.SetLineCap(PdfContentByte.LINE_CAP_BUTT)
        cb.MoveTo(X_TOTAL_LINE_START, totalY)
        cb.LineTo(X_TOTAL_LINE_END, totalY)
        cb.Stroke()

        cb.SetColorFill(BaseColor.BLACK)
        Dim totalTextY = YFromTop(Y_TOP_TOTAL_TEXT)
        DrawTextAt(cb, bfArialBold, 8.0248F, X_COL_SL, totalTextY, "Total :")
        DrawTextAligned(cb, bfArialBold, 8.0248F, PdfContentByte.ALIGN_RIGHT, X_RIGHT_AMOUNT, totalTextY, FormatPassbookAmount(totalAmount))
        ' Amount-mode passbooks print only the amount total; the weight total appears only in
        ' weight mode, matching the table's column.
        If isWeightMode Then
            DrawTextAligned(cb, bfArialBold, 8.0248F, PdfContentByte.ALIGN_RIGHT, X_RIGHT_WEIGHT, totalTextY, totalWeight.ToString("0.000"))
        End If
        cb.RestoreState()
    End Sub

    ''' <summary>
    ''' The Malayalam notice is drawn only when a Malayalam font was found. The legacy flag picks
    ''' between the header's legacy or Unicode notice, falling back to the matching built-in
    ''' default, so the text matches the font's encoding. The English notice is always drawn.
    ''' </summary>
    Private Shared Sub DrawFooterSection(cb As PdfContentByte, header As SchemePassbookHeaderData, bfMalayalam As BaseFont, isLegacyMalayalamFont As Boolean, bfArialRegular As BaseFont)
        cb.SaveState()
        cb.SetColorFill(BaseColor.BLACK)
        If bfMalayalam IsNot Nothing Then
            Dim malayalamText As String = If(isLegacyMalayalamFont, If(Not String.IsNullOrWhiteSpace(header.MalayalamNoticeLegacy), header.MalayalamNoticeLegacy, "kvIow t¢mkv sN¿p¶Xn\v Xncn¨dnbÂ tcJ \nÀ_ÔamWv."), If(Not String.IsNullOrWhiteSpace(header.MalayalamNoticeUnicode), header.MalayalamNoticeUnicode, "സ്കീം ക്ലോസ് ചെയ്യുന്നതിന് തിരിച്ചറിയൽ രേഖ നിർബന്ധമാണ്."))
            DrawTextAt(cb, bfMalayalam, 9.4621F, X_MALAYALAM_NOTICE, YFromTop(Y_TOP_MALAYALAM_NOTICE), malayalamText)
        End If
        Dim englishText As String = If(Not String.IsNullOrWhiteSpace(header.EnglishNotice), header.EnglishNotice, "Identity card is necessary while closing the scheme.")
        DrawTextAt(cb, bfArialRegular, 8.983F, X_ENGLISH_NOTICE, YFromTop(Y_TOP_ENGLISH_NOTICE), englishText)
        cb.RestoreState()
    End Sub

    ''' <summary>
    ''' A null font or empty text is a silent no-op. Callers rely on this to skip blank fields and
    ''' fonts that failed to load without checks of their own.
    ''' </summary>
    Private Shared Sub DrawTextAt(cb As PdfContentByte, bf As BaseFont, fontSize As Single, x As Single, y As Single, text As String)
        If bf Is Nothing OrElse String.IsNullOrEmpty(text) Then Return
        cb.BeginText()
        cb.SetFontAndSize(bf, fontSize)
        cb.SetTextMatrix(x, y)
        cb.ShowText(text)
        cb.EndText()
    End Sub

    ''' <summary>
    ''' x is the left edge, the centre or the right edge depending on alignment, with no rotation.
    ''' </summary>
    Private Shared Sub DrawTextAligned(cb As PdfContentByte, bf As BaseFont, fontSize As Single, alignment As Integer, x As Single, y As Single, text As String)
        If bf Is Nothing OrElse String.IsNullOrEmpty(text) Then Return
        cb.BeginText()
        cb.SetFontAndSize(bf, fontSize)
        cb.ShowTextAligned(alignment, text, x, y, 0.0F)
        cb.EndText()
    End Sub

    ''' <summary>
    ''' Whole amounts print without decimals and others with at most two. For example, 1500 gives
    ''' 1500, 1500.5 gives 1500.5 and 1500.456 gives 1500.46.
    ''' </summary>
    Private Shared Function FormatPassbookAmount(amount As Decimal) As String
        If amount = Math.Truncate(amount) Then Return amount.ToString("0")
        Return amount.ToString("0.##")
    End Function

    ''' <summary>Generates A4 application form PDF pages for the requested scheme application numbers.</summary>
    Public Shared Function GenerateApplicationFormsPdf(outputPath As String,
                                                       schemeName As String,
                                                       schemePrefix As String,
                                                       branchPrefix As String,
                                                       startNo As Long,
                                                       endNo As Long,
                                                       Optional companyTitle As String = "IXNENEX LORMEVIK") As Boolean
        ' Produces one A4 page per application number from startNo to endNo inclusive, so 101 to
        ' 103 gives three pages. endNo below startNo returns False before any file or folder is
        ' created.
        Try
            If endNo < startNo Then Return False

            Dim folder = Path.GetDirectoryName(outputPath)
            If Not String.IsNullOrWhiteSpace(folder) AndAlso Not Directory.Exists(folder) Then
                Directory.CreateDirectory(folder)
            End If

            ' Fonts load before the input checks. Calibri bold falls back to Arial bold, which
            ' itself falls back to built-in Helvetica bold.
            Dim bfCalibriBold = LoadCalibriBoldBaseFont()
            Dim bfArialRegular = LoadArialBaseFont(False)
            Dim bfBarcode39 = LoadBarcode39BaseFont()
            If String.IsNullOrWhiteSpace(schemeName) Then
                ShowPrintError("Scheme Name is missing. Cannot print application forms.", "Application Form Print Error")
                Return False
            End If
            If String.IsNullOrWhiteSpace(schemePrefix) Then
                ShowPrintError("Scheme Prefix is not configured for '" & schemeName & "' in scheme settings.", "Application Form Print Error")
                Return False
            End If
            If String.IsNullOrWhiteSpace(branchPrefix) Then
                ShowPrintError("Branch Code/Prefix is not configured for the current branch.", "Application Form Print Error")
                Return False
            End If

            ' Company title, scheme name and both prefixes are trimmed and upper-cased. A blank
            ' title falls back to the parameter's default value.
            Dim headerTitle As String = If(String.IsNullOrWhiteSpace(companyTitle), "IXNENEX LORMEVIK", companyTitle.Trim().ToUpper())
            Dim normalizedSchemeName As String = schemeName.Trim().ToUpper()
            Dim normalizedBranchPrefix As String = branchPrefix.Trim().ToUpper()
            Dim normalizedSchemePrefix As String = schemePrefix.Trim().ToUpper()
            Dim pageSize As New Rectangle(APP_PAGE_WIDTH, APP_PAGE_HEIGHT)

            Using fs As New FileStream(outputPath, FileMode.Create, FileAccess.Write, FileShare.None)
                Using doc As New Document(pageSize, 0F, 0F, 0F, 0F)
                    Dim writer = PdfWriter.GetInstance(doc, fs)
                    doc.Open()
                    Dim cb = writer.DirectContent
                    Dim firstPage As Boolean = True
                    For appNo As Long = startNo To endNo
                        If Not firstPage Then doc.NewPage()
                        firstPage = False

                        cb.SaveState()

                        ' Header title (two segments).
                        cb.SetRGBColorFill(128, 128, 128)
                        ' Title and scheme name are centred on the page in grey; the fill is
                        ' switched back to black before the barcode.
                        DrawTextAligned(cb, bfCalibriBold, 14.04F, PdfContentByte.ALIGN_CENTER, APP_X_CENTER, APP_PAGE_HEIGHT - APP_Y_TOP_COMPANY, headerTitle)
                        DrawTextAligned(cb, bfCalibriBold, 18.0F, PdfContentByte.ALIGN_CENTER, APP_X_CENTER, APP_PAGE_HEIGHT - APP_Y_TOP_SCHEME, normalizedSchemeName)

                        ' Barcode section.
                        cb.SetRGBColorFill(0, 0, 0)
                        ' The barcode encodes branch prefix + scheme prefix + number, while the
                        ' caption shows only branch prefix + number. Branch AB, scheme GS and
                        ' number 101 encode ABGS101 and display AB101. Numbers carry no zero
                        ' padding.
                        Dim appText As String = $"{normalizedBranchPrefix}{normalizedSchemePrefix}{appNo}"
                        Dim encodedText As String = $"*{appText}*"
                        Dim displayNumber As String = $"{normalizedBranchPrefix}{appNo}"
                        Dim barcodeTopY As Single = APP_PAGE_HEIGHT - APP_Y_TOP_BARCODE

                        ' With the font, the encoded text is centred on APP_X_CENTER. With the
                        ' image fallback, the left edge moves left by half the scaled width to
                        ' centre it, and the image rises upward from barcodeTopY.
                        If bfBarcode39 IsNot Nothing Then
                            DrawTextAligned(cb, bfBarcode39, 24.0F, PdfContentByte.ALIGN_CENTER, APP_X_CENTER, barcodeTopY, encodedText)
                        Else
                            Dim code39 As New Barcode39()
                            code39.Code = appText
                            code39.StartStopText = False
                            code39.Font = Nothing
                            code39.BarHeight = 18.0F
                            code39.X = 0.85F
                            Dim img = code39.CreateImageWithBarcode(cb, BaseColor.BLACK, BaseColor.BLACK)
                            img.SetAbsolutePosition(APP_X_CENTER - (img.ScaledWidth / 2.0F), barcodeTopY)
                            cb.AddImage(img)
                        End If

                        DrawTextAligned(cb, bfArialRegular, 9.96F, PdfContentByte.ALIGN_CENTER, APP_X_CENTER, APP_PAGE_HEIGHT - APP_Y_TOP_APPNO_TEXT, displayNumber)
                        ' Each page's state is restored, so the colours set for one page do not
                        ' carry into the next.
                        cb.RestoreState()
                    Next
                    doc.Close()
                End Using
            End Using

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Convenience helper that generates the PDF and optionally opens it in the default viewer.</summary>
    Public Shared Function PrintApplicationForms(schemeName As String,
                                                 schemePrefix As String,
                                                 branchPrefix As String,
                                                 startNo As Long,
                                                 endNo As Long,
                                                 Optional openViewer As Boolean = True,
                                                 Optional outputPath As String = Nothing,
                                                 Optional companyTitle As String = "IXNENEX LORMEVIK") As String
        ' An explicit outputPath is used as given. Otherwise the file goes to a
        ' JewelleryErp_Passbooks folder under the user temp directory, with invalid file-name
        ' characters in the prefix replaced by underscores. The result is the written path on
        ' success and an empty string on failure.
        Dim finalPath As String = outputPath
        If String.IsNullOrWhiteSpace(finalPath) Then
            Dim safePrefix = If(String.IsNullOrWhiteSpace(schemePrefix), "SCH", schemePrefix.Trim())
            For Each ch In Path.GetInvalidFileNameChars()
                safePrefix = safePrefix.Replace(ch, "_"c)
            Next
            Dim tempPath = Path.Combine(Path.GetTempPath(), "JewelleryErp_Passbooks")
            If Not Directory.Exists(tempPath) Then Directory.CreateDirectory(tempPath)
            finalPath = Path.Combine(tempPath, $"SchemeAppForms_{safePrefix}_{startNo}_to_{endNo}_{System.DateTime.Now:yyyyMMdd_HHmmss}.pdf")
        End If

        If GenerateApplicationFormsPdf(finalPath, schemeName, schemePrefix, branchPrefix, startNo, endNo, companyTitle) Then
            ' The viewer opens only when requested and when the file really exists after
            ' generation.
            If openViewer AndAlso File.Exists(finalPath) Then
                Process.Start(New ProcessStartInfo(finalPath) With {.UseShellExecute = True})
            End If
            Return finalPath
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Uses the embedded system Calibri bold when its file exists. Otherwise, including on any load
    ''' error, it falls back to the Arial loader.
    ''' </summary>
    Private Shared Function LoadCalibriBoldBaseFont() As BaseFont
        Try
            Dim fontsDir As String = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)
            Dim calibriBoldPath As String = Path.Combine(fontsDir, "calibrib.ttf")
            If File.Exists(calibriBoldPath) Then
                Return BaseFont.CreateFont(calibriBoldPath, BaseFont.CP1252, BaseFont.EMBEDDED)
            End If
        Catch
        End Try

        Return LoadArialBaseFont(True)
    End Function

    ''' <summary>
    ''' Uses the embedded system Arial, regular or bold, when the file exists. Otherwise, including
    ''' on any load error, it falls back to standard Helvetica, which is not embedded, so this
    ''' method always returns a font.
    ''' </summary>
    Private Shared Function LoadArialBaseFont(isBold As Boolean) As BaseFont
        Try
            Dim fontsDir As String = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)
            Dim fileName As String = If(isBold, "arialbd.ttf", "arial.ttf")
            Dim fullPath As String = Path.Combine(fontsDir, fileName)
            If File.Exists(fullPath) Then
                Return BaseFont.CreateFont(fullPath, BaseFont.CP1252, BaseFont.EMBEDDED)
            End If
        Catch
        End Try

        Return BaseFont.CreateFont(If(isBold, BaseFont.HELVETICA_BOLD, BaseFont.HELVETICA), BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
    End Function

    ''' <summary>
    ''' Looks in per-user fonts, then system fonts, then a Fonts folder beside the application, for
    ''' either of two Code 39 file names, and the first existing file wins. Nothing tells callers to
    ''' draw an image barcode instead.
    ''' </summary>
    Private Shared Function LoadBarcode39BaseFont() As BaseFont
        Try
            Dim userFonts As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft", "Windows", "Fonts")
            Dim systemFonts As String = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)
            Dim compatibleFonts As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fonts")

            Dim candidates As String() = {
                Path.Combine(userFonts, "FRE3OF9X.TTF"),
                Path.Combine(userFonts, "FREE3OF9.TTF"),
                Path.Combine(systemFonts, "FRE3OF9X.TTF"),
                Path.Combine(systemFonts, "FREE3OF9.TTF"),
                Path.Combine(compatibleFonts, "FRE3OF9X.TTF"),
                Path.Combine(compatibleFonts, "FREE3OF9.TTF")
            }

            For Each fullPath In candidates
                If File.Exists(fullPath) Then
                    Return BaseFont.CreateFont(fullPath, BaseFont.CP1252, BaseFont.EMBEDDED)
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Legacy candidates are tried first and loaded with CP1252; the Unicode candidates in the
    ''' system font folder are loaded with Identity-H. The ByRef flag tells the caller which notice
    ''' text matches the font found. Nothing means no font, and the Malayalam line is left out.
    ''' </summary>
    Private Shared Function LoadMalayalamBaseFont(ByRef isLegacyKarthika As Boolean) As BaseFont
        isLegacyKarthika = False
        Try
            Dim userFonts As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft", "Windows", "Fonts")
            Dim systemFonts As String = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)
            Dim compatibleFonts As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fonts")

            Dim legacyCandidates As String() = {
                Path.Combine(userFonts, "Malayalam.ttf"),
                Path.Combine(systemFonts, "Malayalam.ttf"),
                Path.Combine(compatibleFonts, "Malayalam.ttf"),
                Path.Combine(userFonts, "ML-TTKarthikaBold.ttf"),
                Path.Combine(systemFonts, "ML-TTKarthikaBold.ttf")
            }
            For Each candidate In legacyCandidates
                If File.Exists(candidate) Then
                    isLegacyKarthika = True
                    Return BaseFont.CreateFont(candidate, BaseFont.CP1252, BaseFont.EMBEDDED)
                End If
            Next

            Dim unicodeCandidates As String() = {
                Path.Combine(systemFonts, "kartikab.ttf"),
                Path.Combine(systemFonts, "kartika.ttf"),
                Path.Combine(systemFonts, "NirmalaB.ttf"),
                Path.Combine(systemFonts, "Nirmala.ttf")
            }
            For Each candidate In unicodeCandidates
                If File.Exists(candidate) Then
                    isLegacyKarthika = False
                    Return BaseFont.CreateFont(candidate, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function
End Class

' Turns the header and row objects of four kinds of document (sales invoice, old purchase,
' purchase voucher and issue voucher) into one InvoicePrintData shape, so a single print path can
' render any of them. Each shared mapper creates a new InvoicePrintData and keeps the raw inputs
' in its Original* properties. It copies header fields into Company, Customer, Invoice and Totals
' only when a header is given, then numbers the rows from 1 and adds their weights and charges
' into Totals. The mappers share no state, so they can be called in any order. The small classes
' below carry old purchase headers and purchase voucher rows and services into these mappers.
Imports System.Windows

' --- DATA TRANSFER OBJECT FOR OLD PURCHASE ---
Public Class OldPurchaseHeaderData
    Public Property CustomerName As String
    Public Property Address1 As String
    Public Property Address2 As String
    Public Property Pin As String
    Public Property Post As String
    Public Property District As String
    Public Property State As String
    Public Property Mobile As String
    Public Property BillNo As String
    Public Property BillDate As String
    ''' <summary>
    ''' MapFromOldPurchaseData prints TotalAmount as the taxable amount and uses NetAmount for the
    ''' grand total and the amount in words.
    ''' </summary>
    Public Property TotalAmount As Decimal
    Public Property RoundOff As Decimal
    Public Property NetAmount As Decimal
    Public Property Remarks As String
    Public Property BranchId As Integer
    ''' <summary>
    ''' These initializers mean the string properties start with a value rather than Nothing when a
    ''' caller leaves them unset.
    ''' </summary>
    Public Property DocumentTitle As String = "Bill of Supply"
    Public Property BillCategory As String = ""
    Public Property CategoryName As String = ""
    Public Property BillMode As String = "CASH"
End Class
' --- MAPPER SERVICE ---
Public Class PrintDataService

    ''' <summary>
    ''' oldGolds, oldSilvers and receipts are typed Object and are only stored, never read here, so
    ''' whatever shape the caller passes reaches the Original* properties unchanged.
    ''' </summary>
    Public Shared Function MapFromSalesInvoiceData (header As SalesHeaderData, rows As List (Of SalesRowData), Optional oldGolds As Object = Nothing, Optional oldSilvers As Object = Nothing, Optional receipts As Object = Nothing, Optional docType As String = "TAX_INVOICE") As InvoicePrintData
        Dim printData As New InvoicePrintData()

        ' Store original data
        printData.OriginalSalesHeader = header
        printData.OriginalSalesRows = rows
        printData.OriginalOldGolds = oldGolds
        printData.OriginalOldSilvers = oldSilvers
        printData.OriginalReceipts = receipts

        ' With a Nothing header, Company, Customer, Invoice and Totals keep what a new
        ' InvoicePrintData holds, but rows and terms are still added.
        If header IsNot Nothing Then
            printData.Company.CompanyId = header.BranchId
            ' First, check if we have a directly set Company Name
            Dim compName As String = ""
            ' The company name is chosen in order: the application resource CurrentCompanyName if
            ' it is present and non-blank, then the current branch name, then the fixed fallback
            ' on the next assignment. Checking Application.Current first avoids a null dereference
            ' when no WPF application object exists.
            If Application.Current IsNot Nothing AndAlso Application.Current.Resources("CurrentCompanyName") IsNot Nothing Then
                compName = Application.Current.Resources("CurrentCompanyName").ToString()
            End If
            If String.IsNullOrWhiteSpace(compName) Then
                compName = BranchHelper.GetCurrentBranchName()
            End If

            printData.Company.LegalName = If(String.IsNullOrWhiteSpace(compName), "SPACE ERP", compName)

            ' A blank or whitespace-only name prints as WALK-IN CUSTOMER.
            printData.Customer.CustomerName = If(String.IsNullOrWhiteSpace(header.CustomerName), "WALK-IN CUSTOMER", header.CustomerName)
            printData.Customer.Gstin = header.CustomerGstin

            ' CustomerAddress wins, and CustomerAddress1 is used only when it is blank. This
            ' mapper sets no second address line.
            printData.Customer.AddressLine1 = If(String.IsNullOrWhiteSpace(header.CustomerAddress), header.CustomerAddress1, header.CustomerAddress)

            printData.Invoice.InvoiceNo = header.BillNo

            Dim bDate As Date
            ' The TryParse result is ignored, so an empty or unparseable BillDate leaves bDate at
            ' Date.MinValue (1 January 0001). Parsing follows the current culture.
            Date.TryParse(header.BillDate, bDate)
            printData.Invoice.InvoiceDate = bDate

            printData.Invoice.DocumentType = docType

            printData.Totals.TaxableAmount = header.TaxableValue
            printData.Totals.TotalCgst = header.CgstAmount
            printData.Totals.TotalSgst = header.SgstAmount
            printData.Totals.TotalIgst = header.IgstAmount
            printData.Totals.RoundOff = header.RoundOff
            ' GrandTotal and the amount in words both come from TotalAmount, so they always agree.
            ' RoundOff is copied for display and not applied again.
            printData.Totals.GrandTotal = header.TotalAmount

            printData.Totals.AmountInWords = General_fn.AmountToWords(header.TotalAmount)
        End If

        If rows IsNot Nothing Then
            Dim sNo As Integer = 1
            ' sNo numbers rows by list position, so rows A and B print as 1 and 2 whatever their
            ' stored order fields say.
            For Each r In rows
                Dim item As New InvoiceItemPrintInfo With {
                    .SlNo = sNo,
                    .ItemName = r.Name,
                    .HsnCode = r.Hsn,
                    .GrossWeight = r.GrsWt,
                    .NetWeight = r.NetWt,
                    .Touch = r.Touch,
                    .PureWeight = r.PureWt,
                    .MakingCharge = r.Mc,
                    .StoneAmount = r.StnAmt,
                    .Rate = r.RatePerGram,
                    .TotalAmount = r.Amount
                }
                printData.Items.Add(item)
                sNo += 1

                ' The totals are built by adding each row onto the new object's values, so two
                ' rows of 10.5 g and 4.25 g raise TotalGrossWeight by 14.75.
                printData.Totals.TotalGrossWeight += r.GrsWt
                printData.Totals.TotalNetWeight += r.NetWt
                printData.Totals.TotalPureWeight += r.PureWt
                printData.Totals.TotalMakingCharge += r.Mc
                printData.Totals.TotalStoneAmount += r.StnAmt
            Next
        End If

        ' The three terms are appended on every call in this fixed order, even when header and
        ' rows are Nothing.
        printData.TermsAndConditions.Add("1. Goods once sold will not be taken back or exchanged unless specified.")
        printData.TermsAndConditions.Add("2. All disputes subject to local jurisdiction only.")
        printData.TermsAndConditions.Add("3. E. & O.E.")

        Return printData
    End Function
    ' --- NEW MAPPER FOR OLD PURCHASE ---
    Public Shared Function MapFromOldPurchaseData (header As OldPurchaseHeaderData, rows As List (Of OldPurchaseRowData), Optional docType As String = "BILL_OF_SUPPLY") As InvoicePrintData
        ' Unlike the sales mapper, this one sets no company name, tax amounts or terms, and a
        ' blank customer name prints as CUSTOMER.
        Dim printData As New InvoicePrintData()

        ' Store original data for direct print calls if needed
        printData.OriginalSalesHeader = header
        ' The same Original* properties now hold old-purchase types, so code reading them cannot
        ' assume they are sales objects.
        printData.OriginalSalesRows = rows

        If header IsNot Nothing Then
            printData.Company.CompanyId = header.BranchId

            printData.Customer.CustomerName = If(String.IsNullOrWhiteSpace(header.CustomerName), "CUSTOMER", header.CustomerName)
            printData.Customer.AddressLine1 = header.Address1
            printData.Customer.AddressLine2 = header.Address2
            printData.Customer.District = header.District
            printData.Customer.State = header.State
            printData.Customer.PinCode = header.Pin
            printData.Customer.Phone = header.Mobile

            printData.Invoice.InvoiceNo = header.BillNo

            Dim bDate As Date
            Date.TryParse(header.BillDate, bDate)
            printData.Invoice.InvoiceDate = bDate

            printData.Invoice.DocumentType = docType

            ' NetAmount, not TotalAmount, drives GrandTotal and the amount in words.
            printData.Totals.TaxableAmount = header.TotalAmount
            printData.Totals.RoundOff = header.RoundOff
            printData.Totals.GrandTotal = header.NetAmount

            printData.Totals.AmountInWords = General_fn.AmountToWords(header.NetAmount)
        End If

        If rows IsNot Nothing Then
            Dim sNo As Integer = 1
            For Each r In rows
                ' Every row gets the same fixed HsnCode. Schg goes into StoneAmount, while Touch,
                ' PureWeight and MakingCharge are left unset.
                Dim item As New InvoiceItemPrintInfo With {
                    .SlNo = sNo,
                    .ItemName = r.ItemName,
                    .HsnCode = "7113",
                    .Purity = r.Purity,
                    .GrossWeight = r.Grwt,
                    .NetWeight = r.Ntwt,
                    .Rate = r.Rate,
                    .StoneAmount = r.Schg,
                    .TotalAmount = r.Amount
                }
                printData.Items.Add(item)
                sNo += 1

                ' Only gross and net weight are totalled here. Stone amounts appear per row but
                ' are not summed.
                printData.Totals.TotalGrossWeight += r.Grwt
                printData.Totals.TotalNetWeight += r.Ntwt
            Next
        End If

        Return printData
    End Function
    Public Shared Function MapFromPurchaseVoucherData (header As VoucherHeaderData, rows As List (Of VoucherRowData), Optional services As List(Of VoucherServiceData) = Nothing, Optional docType As String = "PURCHASE_VOUCHER") As InvoicePrintData
        ' The supplier is printed through the Customer section, and the optional services list is
        ' kept in the OriginalReceipts property.
        Dim printData As New InvoicePrintData()

        ' Store original data but also convert to unified format
        printData.OriginalSalesHeader = header
        printData.OriginalSalesRows = rows
        ' Services are only stored, not turned into printable items or added to any total.
        printData.OriginalReceipts = services

        If header IsNot Nothing Then
            printData.Company.CompanyId = header.BranchId

            printData.Customer.CustomerName = If(String.IsNullOrWhiteSpace(header.SupplierName), "SUPPLIER", header.SupplierName)
            printData.Customer.AddressLine1 = header.SupplierAddress
            printData.Customer.Gstin = header.SupplierGstin

            printData.Invoice.InvoiceNo = header.BillNo

            Dim bDate As Date
            Date.TryParse(header.BillDate, bDate)
            printData.Invoice.InvoiceDate = bDate

            printData.Invoice.DocumentType = docType

            printData.Totals.TaxableAmount = header.TaxableValue
            printData.Totals.TotalCgst = header.CgstAmount
            printData.Totals.TotalSgst = header.SgstAmount
            printData.Totals.TotalIgst = header.IgstAmount
            printData.Totals.RoundOff = header.RoundOff
            ' GrandTotal and the words use NetAmount, whereas the sales mapper uses TotalAmount.
            printData.Totals.GrandTotal = header.NetAmount

            printData.Totals.AmountInWords = General_fn.AmountToWords(header.NetAmount)
        End If

        If rows IsNot Nothing Then
            Dim sNo As Integer = 1
            For Each r In rows
                ' This is the same row mapping as for sales, except that the rate comes from Rate
                ' instead of RatePerGram.
                Dim item As New InvoiceItemPrintInfo With {
                    .SlNo = sNo,
                    .ItemName = r.Name,
                    .HsnCode = r.Hsn,
                    .GrossWeight = r.GrsWt,
                    .NetWeight = r.NetWt,
                    .Touch = r.Touch,
                    .PureWeight = r.PureWt,
                    .MakingCharge = r.Mc,
                    .StoneAmount = r.StnAmt,
                    .Rate = r.Rate,
                    .TotalAmount = r.Amount
                }
                printData.Items.Add(item)
                sNo += 1

                printData.Totals.TotalGrossWeight += r.GrsWt
                printData.Totals.TotalNetWeight += r.NetWt
                printData.Totals.TotalPureWeight += r.PureWt
                printData.Totals.TotalMakingCharge += r.Mc
                printData.Totals.TotalStoneAmount += r.StnAmt
            Next
        End If

        Return printData
    End Function
    Public Shared Function MapFromIssueVoucherData (header As IssueHeaderData, rows As List (Of IssueRowData), Optional docType As String = "DELIVERY_CHALLAN") As InvoicePrintData
        ' The issue mapper fills the fullest customer block of the four: both address lines,
        ' district, state, PIN and GSTIN.
        Dim printData As New InvoicePrintData()

        ' Store original data for direct print calls
        printData.OriginalSalesHeader = header
        printData.OriginalSalesRows = rows

        If header IsNot Nothing Then
            printData.Company.CompanyId = header.BranchId

            printData.Customer.CustomerName = If(String.IsNullOrWhiteSpace(header.CustomerName), "CUSTOMER", header.CustomerName)
            ' This uses the same fallback as sales: CustomerAddress, or CustomerAddress1 when that
            ' is blank.
            printData.Customer.AddressLine1 = If(String.IsNullOrWhiteSpace(header.CustomerAddress), header.CustomerAddress1, header.CustomerAddress)
            printData.Customer.AddressLine2 = header.CustomerAddress2
            printData.Customer.District = header.CustomerDistrict
            printData.Customer.State = header.CustomerState
            printData.Customer.PinCode = header.CustomerPin
            printData.Customer.Gstin = header.CustomerGstin

            printData.Invoice.InvoiceNo = header.BillNo

            Dim bDate As Date
            Date.TryParse(header.BillDate, bDate)
            printData.Invoice.InvoiceDate = bDate

            printData.Invoice.DocumentType = docType

            ' Map Category Name
            printData.Invoice.CategoryName = If (Not String.IsNullOrWhiteSpace(header.BillCategory), header.BillCategory, header.CategoryName)

            printData.Totals.TaxableAmount = header.TaxableValue
            printData.Totals.RoundOff = header.RoundOff
            ' GrandTotal and the words come from TotalAmount.
            printData.Totals.GrandTotal = header.TotalAmount

            printData.Totals.AmountInWords = General_fn.AmountToWords(header.TotalAmount)
        End If

        If rows IsNot Nothing Then
            Dim sNo As Integer = 1
            For Each r In rows
                Dim item As New InvoiceItemPrintInfo With {
                    .SlNo = sNo,
                    .ItemName = r.Name,
                    .HsnCode = r.Hsn,
                    .GrossWeight = r.GrsWt,
                    .NetWeight = r.NetWt,
                    .Touch = r.Touch,
                    .PureWeight = r.PureWt,
                    .MakingCharge = r.Mc,
                    .StoneAmount = r.StnAmt,
                    .Rate = r.RatePerGram,
                    .TotalAmount = r.Amount
                }
                printData.Items.Add(item)
                sNo += 1

                printData.Totals.TotalGrossWeight += r.GrsWt
                printData.Totals.TotalNetWeight += r.NetWt
                printData.Totals.TotalPureWeight += r.PureWt
                printData.Totals.TotalMakingCharge += r.Mc
                printData.Totals.TotalStoneAmount += r.StnAmt
            Next
        End If

        Return printData
    End Function

End Class


''' <summary>
''' This class adds nothing of its own, so the shared mappers can be called through either class
''' name with identical results.
''' </summary>
Public Class InvoicePrintDataService
    Inherits PrintDataService

End Class
''' <summary>
''' One purchase voucher row as read by MapFromPurchaseVoucherData; Dchg and DiaAmt are not copied
''' into printable items.
''' </summary>
Public Class VoucherRowData
    Public Property Name As String
    Public Property Hsn As String
    Public Property GrsWt As Decimal
    Public Property NetWt As Decimal
    Public Property Rate As Decimal
    Public Property Touch As Decimal
    Public Property PureWt As Decimal
    Public Property StnAmt As Decimal
    Public Property Dchg As Decimal
    Public Property Mc As Decimal
    Public Property Amount As Decimal
    ''' <summary>
    ''' DiaAmt has no storage of its own and simply reads and writes Dchg, so setting DiaAmt to 250
    ''' makes Dchg 250 and the reverse.
    ''' </summary>
    Public Property DiaAmt As Decimal
        Get
            Return Dchg
        End Get
        Set (value As Decimal)
            Dchg = value
        End Set
    End Property
End Class

''' <summary>
''' One service line of a purchase voucher; the mapper only passes the whole list through
''' OriginalReceipts and reads none of these values.
''' </summary>
Public Class VoucherServiceData
    Public Property ServiceName As String
    Public Property Value As Decimal
    Public Property CGST As Decimal
    Public Property SGST As Decimal
    Public Property NetAmount As Decimal
End Class

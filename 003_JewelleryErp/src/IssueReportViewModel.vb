' Drives a report screen that lists issue vouchers for a date range and an optional supplier,
' totals their tax and amount columns, and acts on a chosen grid row. The constructor wires the
' commands, fills the supplier list behind a leading all-suppliers entry and runs a first load.
' Search, Reset and the date overrides all lead to LoadSales. LoadSales builds a filter from the
' selected supplier or the typed text, then refreshes the grid and totals. Row commands take a
' DataRowView and either print a PDF through the shared GenerateAndPrintIssueInvoice, open the
' entry screen for edit, or delete after a confirmation and reload.
Imports System.ComponentModel
Imports System.Windows
Imports GarsaVia

Public Class IssueReportViewModel
    Inherits ReportViewModelBase

    ' === LISTS FOR COMBOBOX ===
    Private _suppliersList As List(Of SupplierItem)
    ''' <summary>
    ''' Shares its backing field with CustomersList, so a list set through either name is the one
    ''' both return.
    ''' </summary>
    Public Property SuppliersList As List(Of SupplierItem)
        Get
            Return _suppliersList
        End Get
        Set(value As List(Of SupplierItem))
            SetProperty(_suppliersList, value)
        End Set
    End Property

    ''' <summary>
    ''' Alias of SuppliersList: it reads the same field and writes through SuppliersList's setter,
    ''' so the two names always hold the same list.
    ''' </summary>
    Public Property CustomersList As List(Of SupplierItem)
        Get
            Return _suppliersList
        End Get
        Set(value As List(Of SupplierItem))
            SuppliersList = value
        End Set
    End Property

    ' === FILTER PROPERTIES ===
    Private _selectedSupplier As SupplierItem
    Public Property SelectedSupplier As SupplierItem
        Get
            Return _selectedSupplier
        End Get
        Set(value As SupplierItem)
            ' On a change the supplier's AcCode is written straight into the code field, bypassing
            ' its setter, so SelectedCustomerCode is notified by hand here. Clearing the selection
            ' gives an empty code, which LoadSales treats as no supplier filter. The all-suppliers
            ' entry has an empty AcCode, so picking it clears the code as well.
            If SetProperty(_selectedSupplier, value) Then
                If value IsNot Nothing Then
                    _selectedCustomerCode = value.AcCode
                Else
                    _selectedCustomerCode = ""
                End If
                OnPropertyChanged(NameOf(SelectedCustomerCode))
            End If
        End Set
    End Property

    Private _supplierSearchText As String = ""
    Public Property SupplierSearchText As String
        Get
            Return _supplierSearchText
        End Get
        Set(value As String)
            ' Blank text drops both the selection and the code, while the all-suppliers marker
            ' text clears only the code. Any other text leaves the selection untouched, so a
            ' supplier picked earlier keeps driving LoadSales until the text is blanked.
            If SetProperty(_supplierSearchText, value) Then
                If String.IsNullOrWhiteSpace(value) Then
                    _selectedSupplier = Nothing
                    _selectedCustomerCode = ""
                    OnPropertyChanged(NameOf(SelectedSupplier))
                    OnPropertyChanged(NameOf(SelectedCustomerCode))
                Else
                    If value = "-- ALL SUPPLIERS --" Then
                        _selectedCustomerCode = ""
                        OnPropertyChanged(NameOf(SelectedCustomerCode))
                    End If
                End If
            End If
        End Set
    End Property

    Private _selectedCustomerCode As String = ""
    ''' <summary>
    ''' Holds the AcCode used as the supplier filter when SelectedSupplier is Nothing; empty means
    ''' no code filter.
    ''' </summary>
    Public Property SelectedCustomerCode As String
        Get
            Return _selectedCustomerCode
        End Get
        Set(value As String)
            SetProperty(_selectedCustomerCode, value)
        End Set
    End Property

    ' Grid Data
    Private _salesList As DataView
    ''' <summary>
    ''' Default view of the last report table. The row commands expect DataRowView items like the
    ''' ones this view yields.
    ''' </summary>
    Public Property SalesList As DataView
        Get
            Return _salesList
        End Get
        Set(value As DataView)
            SetProperty(_salesList, value)
        End Set
    End Property

    Private _totalCount As Integer = 0
    ''' <summary>
    ''' The count and the five totals below are recomputed together by LoadSales on each load and
    ''' set to zero when the query returns no table.
    ''' </summary>
    Public Property TotalCount As Integer
        Get
            Return _totalCount
        End Get
        Set(value As Integer)
            SetProperty(_totalCount, value)
        End Set
    End Property

    Private _totalTaxableValue As Decimal = 0
    Public Property TotalTaxableValue As Decimal
        Get
            Return _totalTaxableValue
        End Get
        Set(value As Decimal)
            SetProperty(_totalTaxableValue, value)
        End Set
    End Property

    Private _totalCgst As Decimal = 0
    Public Property TotalCgst As Decimal
        Get
            Return _totalCgst
        End Get
        Set(value As Decimal)
            SetProperty(_totalCgst, value)
        End Set
    End Property

    Private _totalSgst As Decimal = 0
    Public Property TotalSgst As Decimal
        Get
            Return _totalSgst
        End Get
        Set(value As Decimal)
            SetProperty(_totalSgst, value)
        End Set
    End Property

    Private _totalIgst As Decimal = 0
    Public Property TotalIgst As Decimal
        Get
            Return _totalIgst
        End Get
        Set(value As Decimal)
            SetProperty(_totalIgst, value)
        End Set
    End Property

    Private _totalNetAmount As Decimal = 0
    Public Property TotalNetAmount As Decimal
        Get
            Return _totalNetAmount
        End Get
        Set(value As Decimal)
            SetProperty(_totalNetAmount, value)
        End Set
    End Property

    ' Commands
    Public Property SearchCommand As RelayCommand
    Public Property ResetCommand As RelayCommand
    Public Property PrintVoucherCommand As RelayCommand
    Public Property EditSalesCommand As RelayCommand
    Public Property DeleteSalesCommand As RelayCommand

    ''' <summary>
    ''' The commands must exist before the first load. LoadCustomers runs before LoadSales so the
    ''' list, the all-suppliers selection and the marker text are in place when the first filter is
    ''' built. Errors in either call end in a message box instead of escaping the constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        SearchCommand = New RelayCommand(AddressOf LoadSales)
        ResetCommand = New RelayCommand(AddressOf ResetFilters)
        PrintVoucherCommand = New RelayCommand(AddressOf PrintInvoiceAction)
        EditSalesCommand = New RelayCommand(AddressOf EditSalesAction)
        DeleteSalesCommand = New RelayCommand(AddressOf DeleteSalesAction)

        LoadCustomers()
        LoadSales()
    End Sub

    Private Sub LoadCustomers()
        Try
            Dim custList = New List(Of SupplierItem)
            ' Sentinel entry with an empty AcCode. It stays first so FirstOrDefault selects it
            ' here and in ResetFilters, and LoadSales skips it by its empty code.
            custList.Add(New SupplierItem("", Nothing, "-- ALL SUPPLIERS --", "", "", "", "", "", "", "", "", "", "", "", 0D, 0D, ""))

            ' The cached supplier table is used when present; only a missing cache triggers the
            ' GET_SUPPLIERS query with an empty-object parameter string.
            Dim dt = DataCache.SuppliersTable
            If dt Is Nothing Then
                dt = DBHelper.ExecutePurchaseReports("GET_SUPPLIERS", "{}")
            End If

            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    ' Each column is read only when the table has it and the cell is not DBNull,
                    ' with an empty string as fallback, so a table from either source may omit
                    ' columns.
                    Dim name As String = If(dt.Columns.Contains("AcName") AndAlso Not IsDBNull(row("AcName")), Convert.ToString(row("AcName")), "")
                    ' Rows with a blank name are left out, as are rows whose upper-cased name
                    ' contains CASH, e.g. "Cash Sales" becomes "CASH SALES" and is skipped.
                    If String.IsNullOrWhiteSpace(name) OrElse name.ToUpper().Contains("CASH") Then Continue For

                    ' When a LedgerType value exists it must trim and upper-case to SUPPLIER, so "
                    ' supplier " passes and "CUSTOMER" is skipped. Rows with no LedgerType column
                    ' or a DBNull value are kept.
                    If dt.Columns.Contains("LedgerType") AndAlso Not IsDBNull(row("LedgerType")) AndAlso row("LedgerType").ToString.Trim.ToUpper <> "SUPPLIER" Then Continue For

                    Dim acCode = If(dt.Columns.Contains("AcCode") AndAlso Not IsDBNull(row("AcCode")), Convert.ToString(row("AcCode")), "")
                    ' CType(Nothing, Integer?) types both If branches as Integer?, so a missing
                    ' BranchId stays Nothing instead of becoming 0.
                    Dim branchId As Integer? = If(dt.Columns.Contains("BranchId") AndAlso Not IsDBNull(row("BranchId")), Convert.ToInt32(row("BranchId")), CType(Nothing, Integer?))
                    Dim email = If(dt.Columns.Contains("Email") AndAlso Not IsDBNull(row("Email")), Convert.ToString(row("Email")), "")
                    Dim mob = If(dt.Columns.Contains("Mobile") AndAlso Not IsDBNull(row("Mobile")), Convert.ToString(row("Mobile")), "")
                    Dim gstin = If(dt.Columns.Contains("GSTIN") AndAlso Not IsDBNull(row("GSTIN")), Convert.ToString(row("GSTIN")), "")
                    custList.Add(New SupplierItem(acCode, branchId, name, email, mob, gstin, "", "", "", "", "", "", "", "", 0D, 0D, ""))
                Next
            End If

            ' Setting the list, then its first entry, then the marker text leaves the selected
            ' code empty, which is the unfiltered starting state.
            SuppliersList = custList
            SelectedSupplier = custList.FirstOrDefault
            SupplierSearchText = "-- ALL SUPPLIERS --"

        Catch ex As Exception
            ' SuppliersList is assigned only at the end of the Try, so a failure keeps its
            ' previous value (Nothing on first load). LoadSales copes with that through its
            ' null-conditional lookup.
            MessageBoxHelper.MsgBox("Error loading suppliers: " & ex.Message, vbCritical, "Database Error")
        End Try
    End Sub

    ''' <summary>
    ''' Also run by the Search command, Reset, every date change, a successful delete and the return
    ''' from the edit screen.
    ''' </summary>
    Public Sub LoadSales()
        Try
            ' A selected supplier's code wins, and the stored code is used only when nothing is
            ' selected. The all-suppliers entry contributes an empty code.
            Dim searchCustName As String = If(SelectedSupplier IsNot Nothing, SelectedSupplier.AcCode, SelectedCustomerCode)
            Dim searchSup As String = If(SupplierSearchText, "").Trim()

            ' The marker text means no text filter.
            If searchSup = "-- ALL SUPPLIERS --" Then searchSup = ""

            If String.IsNullOrEmpty(searchCustName) AndAlso Not String.IsNullOrEmpty(searchSup) Then
                ' Only a supplier whose whole name equals the text resolves a code. Partial text
                ' is left to the free-text search. The AcCode check keeps the
                ' "-- ALL SUPPLIERS --" entry from matching.
                Dim sup = SuppliersList?.FirstOrDefault(Function(s) s.AcCode <> "" AndAlso s.Name.Equals(searchSup, StringComparison.OrdinalIgnoreCase))
                If sup IsNot Nothing Then searchCustName = sup.AcCode
            End If

            ' Typed text is sent only when no supplier code was resolved, so the two filters never
            ' go out together. For example, "XYZ" matching no full supplier name gives CustomerId
            ' "" and CustomerSearch "XYZ". Text equal to a supplier's name gives that AcCode and
            ' an empty search.
            Dim searchSal As String = If(String.IsNullOrEmpty(searchCustName), searchSup, "")

            ' Dates are sent as yyyy-MM-dd text, and both filter fields are turned into strings
            ' that are empty when unused, never Nothing.
            Dim p = New With {
                .FromDate = FromDate.ToString("yyyy-MM-dd"),
                .ToDate = ToDate.ToString("yyyy-MM-dd"),
                .CustomerId = If(String.IsNullOrEmpty(searchCustName), "", searchCustName),
                .CustomerSearch = If(String.IsNullOrEmpty(searchSal), "", searchSal)
            }
            Dim dt = DBHelper.ExecutePurchaseReports("ISSUE_REPORT", p)

            If dt IsNot Nothing Then
                ' Display columns are added only when the result lacks them. They receive copies
                ' of the tax amounts with DBNull turned into 0, so the grid shows zeros rather
                ' than blanks.
                If Not dt.Columns.Contains("DisplayCGST") Then dt.Columns.Add("DisplayCGST", GetType(Decimal))
                If Not dt.Columns.Contains("DisplaySGST") Then dt.Columns.Add("DisplaySGST", GetType(Decimal))
                If Not dt.Columns.Contains("DisplayIGST") Then dt.Columns.Add("DisplayIGST", GetType(Decimal))

                Dim tTaxable As Decimal = 0D
                Dim tCgst As Decimal = 0D
                Dim tSgst As Decimal = 0D
                Dim tIgst As Decimal = 0D
                Dim tNetAmt As Decimal = 0D

                For Each r As DataRow In dt.Rows
                    ' Missing columns or DBNull cells count as 0, so the totals still add up over
                    ' partial rows.
                    Dim taxableValue As Decimal = If(dt.Columns.Contains("TaxableValue") AndAlso Not IsDBNull(r("TaxableValue")), Convert.ToDecimal(r("TaxableValue")), 0.00D)
                    Dim cgstAmt As Decimal = If(dt.Columns.Contains("CGSTAmount") AndAlso Not IsDBNull(r("CGSTAmount")), Convert.ToDecimal(r("CGSTAmount")), 0.00D)
                    Dim sgstAmt As Decimal = If(dt.Columns.Contains("SGSTAmount") AndAlso Not IsDBNull(r("SGSTAmount")), Convert.ToDecimal(r("SGSTAmount")), 0.00D)
                    Dim igstAmt As Decimal = If(dt.Columns.Contains("IGSTAmount") AndAlso Not IsDBNull(r("IGSTAmount")), Convert.ToDecimal(r("IGSTAmount")), 0.00D)
                    Dim netAmt As Decimal = If(dt.Columns.Contains("TotalAmount") AndAlso Not IsDBNull(r("TotalAmount")), Convert.ToDecimal(r("TotalAmount")), 0.00D)

                    r("DisplayCGST") = cgstAmt
                    r("DisplaySGST") = sgstAmt
                    r("DisplayIGST") = igstAmt

                    tTaxable += taxableValue
                    tCgst += cgstAmt
                    tSgst += sgstAmt
                    tIgst += igstAmt
                    tNetAmt += netAmt
                Next

                ' For example, two rows with taxable values 10000 and 5000 and CGST 150 and 75
                ' give TotalCount 2, TotalTaxableValue 15000 and TotalCgst 225.
                TotalCount = dt.Rows.Count
                TotalTaxableValue = tTaxable
                TotalCgst = tCgst
                TotalSgst = tSgst
                TotalIgst = tIgst
                TotalNetAmount = tNetAmt
                SalesList = dt.DefaultView
            Else
                ' With no table, the count and totals go to zero and the grid is cleared.
                TotalCount = 0
                TotalTaxableValue = 0D
                TotalCgst = 0D
                TotalSgst = 0D
                TotalIgst = 0D
                TotalNetAmount = 0D
                SalesList = Nothing
            End If

            ' Raised again after the assignment so the grid rebinds even if SetProperty saw no
            ' change, for instance Nothing replacing Nothing.
            OnPropertyChanged(NameOf(SalesList))

        Catch ex As Exception
            ' An error before the final assignments leaves the previous grid and totals on screen.
            MessageBoxHelper.MsgBox("Error loading issue report data: " & ex.Message, vbCritical, "Database Error")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the dates to the financial-year start through today and restores the all-suppliers
    ''' entry and marker text. QuickDateFilter is set to FIN_YEAR to match those dates before the
    ''' reload.
    ''' </summary>
    Private Sub ResetFilters()
        FromDate = FinancialYearHelper.GetCurFinYearStartDate(Nothing)
        ToDate = Date.Today
        SelectedSupplier = SuppliersList?.FirstOrDefault
        SelectedCustomerCode = ""
        SupplierSearchText = "-- ALL SUPPLIERS --"
        QuickDateFilter = "FIN_YEAR"
        LoadSales()
    End Sub

    ' ==============================================================
    ' == AUTOMATIC RE-FILTER ON DATE CHANGES ===
    ' ==============================================================

    Protected Overrides Sub OnFromDateChanged()
        ' Each date edit, and each quick-range choice below, reruns the query with the current
        ' supplier filter.
        LoadSales()
    End Sub

    Protected Overrides Sub OnToDateChanged()
        LoadSales()
    End Sub

    Protected Overrides Sub OnQuickDateApplied()
        LoadSales()
    End Sub

    ' === ACTION LOGIC FOR ROW STRUCTURE ===

    ' Print Invoice
    Private Sub PrintInvoiceAction(parameter As Object)
        ' Parameters that are not a DataRowView make DirectCast throw and are ignored. Otherwise
        ' the row's SalesId goes to the shared printer with the default ISSUE type.
        If parameter Is Nothing Then Return
        Dim rowView As DataRowView = Nothing
        Try
            rowView = DirectCast(parameter, DataRowView)
        Catch
            Return ' Not a DataRowView
        End Try

        If rowView IsNot Nothing Then
            GenerateAndPrintIssueInvoice(Convert.ToInt64(rowView("SalesId")))
        End If
    End Sub

    ''' <summary>
    ''' This method is Shared, so it can print a voucher without a report instance. transType
    ''' "SALES" prints the sale salesId (sales live in their own table, apart from the vouchers).
    ''' </summary>
    Public Shared Sub GenerateAndPrintIssueInvoice(salesId As Long, Optional transType As String = "ISSUE")
        ' Reads a header table and an optional item table from ISSUE_PRINT and maps them into
        ' SalesHeaderData and SalesRowData. It then renders a PDF in the application's Invoices
        ' folder and opens it. Any error, including template or file errors, ends in a message
        ' box.
        Try
            Dim hdr As New SalesHeaderData()
            Dim items As New List(Of SalesRowData)()
            Dim isSalesVoucher As Boolean = False

            Dim p = New With {.SalesId = salesId, .TransType = transType}
            Dim ds = DBHelper.ExecutePurchaseReportsDataSet("ISSUE_PRINT", p)

            ' Nothing is printed without a header row.
            If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
                MessageBoxHelper.MsgBox("Invoice not found.", vbExclamation, "Print Error")
                Return
            End If

            Dim headerRow = ds.Tables(0).Rows(0)
            ' Only an exact, case-sensitive TableType of SALES makes a sales invoice. Anything
            ' else, including a missing column, prints as a delivery challan with IsIssueVoucher
            ' set.
            isSalesVoucher = (If(ds.Tables(0).Columns.Contains("TableType") AndAlso Not IsDBNull(headerRow("TableType")), headerRow("TableType").ToString(), "") = "SALES")

            ' Every header field falls back to a fixed default when its column is missing or its
            ' value is DBNull.
            Dim branchStateCode = If(ds.Tables(0).Columns.Contains("BranchStateCode") AndAlso Not IsDBNull(headerRow("BranchStateCode")), headerRow("BranchStateCode").ToString(), "33")
            Dim customerGstin = If(ds.Tables(0).Columns.Contains("CustomerGstin") AndAlso Not IsDBNull(headerRow("CustomerGstin")), headerRow("CustomerGstin").ToString(), "")
            Dim taxableValue As Decimal = If(ds.Tables(0).Columns.Contains("TaxableValue") AndAlso Not IsDBNull(headerRow("TaxableValue")), Convert.ToDecimal(headerRow("TaxableValue")), 0.00D)
            Dim cgstAmount As Decimal = If(ds.Tables(0).Columns.Contains("CGSTAmount") AndAlso Not IsDBNull(headerRow("CGSTAmount")), Convert.ToDecimal(headerRow("CGSTAmount")), 0.00D)
            Dim sgstAmount As Decimal = If(ds.Tables(0).Columns.Contains("SGSTAmount") AndAlso Not IsDBNull(headerRow("SGSTAmount")), Convert.ToDecimal(headerRow("SGSTAmount")), 0.00D)
            Dim igstAmount As Decimal = If(ds.Tables(0).Columns.Contains("IGSTAmount") AndAlso Not IsDBNull(headerRow("IGSTAmount")), Convert.ToDecimal(headerRow("IGSTAmount")), 0.00D)
            Dim totalAmount As Decimal = If(ds.Tables(0).Columns.Contains("TotalAmount") AndAlso Not IsDBNull(headerRow("TotalAmount")), Convert.ToDecimal(headerRow("TotalAmount")), 0.00D)

            hdr.BranchId = If(ds.Tables(0).Columns.Contains("BranchId") AndAlso Not IsDBNull(headerRow("BranchId")), Convert.ToInt32(headerRow("BranchId")), 1)
            hdr.CustomerName = If(ds.Tables(0).Columns.Contains("CustomerName") AndAlso Not IsDBNull(headerRow("CustomerName")), headerRow("CustomerName").ToString(), "")
            hdr.CustomerAddress = If(ds.Tables(0).Columns.Contains("CustomerAddress") AndAlso Not IsDBNull(headerRow("CustomerAddress")), headerRow("CustomerAddress").ToString(), "")
            hdr.CustomerGstin = customerGstin
            hdr.CustomerState = If(ds.Tables(0).Columns.Contains("CustomerState") AndAlso Not IsDBNull(headerRow("CustomerState")), headerRow("CustomerState").ToString(), "KERALA")
            hdr.CustomerStateCode = If(ds.Tables(0).Columns.Contains("CustomerStateCode") AndAlso Not IsDBNull(headerRow("CustomerStateCode")), headerRow("CustomerStateCode").ToString(), "32")
            ' The bill date is written as dd-MM-yyyy text, or today's date when absent, and that
            ' same string is reused for BillDate. TranNo is the numeric id, not the bill number.
            hdr.TranDate = If(ds.Tables(0).Columns.Contains("BillDate") AndAlso Not IsDBNull(headerRow("BillDate")), Convert.ToDateTime(headerRow("BillDate")).ToString("dd-MM-yyyy"), Date.Today.ToString("dd-MM-yyyy"))
            hdr.TranNo = salesId.ToString()
            hdr.BillNo = If(ds.Tables(0).Columns.Contains("BillInvoiceNo") AndAlso Not IsDBNull(headerRow("BillInvoiceNo")), headerRow("BillInvoiceNo").ToString(), "")
            hdr.BillDate = hdr.TranDate
            hdr.Rate = If(ds.Tables(0).Columns.Contains("BillRate") AndAlso Not IsDBNull(headerRow("BillRate")), Convert.ToDecimal(headerRow("BillRate")), 0.00D)
            hdr.BillMode = If(ds.Tables(0).Columns.Contains("BillMode") AndAlso Not IsDBNull(headerRow("BillMode")), headerRow("BillMode").ToString(), "CREDIT")
            hdr.TaxableValue = taxableValue
            hdr.CgstAmount = cgstAmount
            hdr.SgstAmount = sgstAmount
            hdr.IgstAmount = igstAmount
            hdr.RoundOff = If(ds.Tables(0).Columns.Contains("RoundOff") AndAlso Not IsDBNull(headerRow("RoundOff")), Convert.ToDecimal(headerRow("RoundOff")), 0.00D)
            hdr.TotalAmount = totalAmount
            ' Remarks and the user name are fixed text. The document title follows the TableType
            ' check.
            hdr.Remarks = "ORIGINAL FOR RECIPIENT"
            hdr.Username = "ADMINISTRATOR"
            hdr.DocumentTitle = If(isSalesVoucher, "Sales Invoice", "Delivery Challan")
            hdr.IsIssueVoucher = Not isSalesVoucher

            ' GST Rates from Category Cache
            Dim cat As String = ""
            ' The category comes from the first item row when there is one, otherwise from the
            ' header's BillCategory, and it may stay empty.
            If ds.Tables.Count > 1 AndAlso ds.Tables(1).Rows.Count > 0 Then
                cat = If(ds.Tables(1).Columns.Contains("BillCategory") AndAlso Not IsDBNull(ds.Tables(1).Rows(0)("BillCategory")), ds.Tables(1).Rows(0)("BillCategory").ToString(), "")
            End If
            If String.IsNullOrWhiteSpace(cat) AndAlso ds.Tables(0).Columns.Contains("BillCategory") AndAlso Not IsDBNull(headerRow("BillCategory")) Then
                cat = headerRow("BillCategory").ToString()
            End If

            hdr.BillCategory = cat
            hdr.CategoryName = cat

            ' Percentages are derived from the stored amounts and rounded to two places. The
            ' cached category rates (Item1, Item2 and Item3 used as CGST, SGST and IGST) fill in
            ' only when the taxable value is zero or no tax amount exists. Example: taxable 20000
            ' with CGST 300 and SGST 300 gives 1.5 and 1.5 and IGST 0. IGST 600 alone gives IGST 3
            ' and zero split rates.
            Dim rates = DataCache.GetCategoryGstRates(cat)
            If cgstAmount > 0D OrElse sgstAmount > 0D Then
                hdr.CgstPer = If(taxableValue > 0D, Math.Round((cgstAmount / taxableValue) * 100D, 2), rates.Item1)
                hdr.SgstPer = If(taxableValue > 0D, Math.Round((sgstAmount / taxableValue) * 100D, 2), rates.Item2)
                hdr.IgstPer = 0D
            ElseIf igstAmount > 0D Then
                hdr.CgstPer = 0D
                hdr.SgstPer = 0D
                hdr.IgstPer = If(taxableValue > 0D, Math.Round((igstAmount / taxableValue) * 100D, 2), rates.Item3)
            Else
                hdr.CgstPer = rates.Item1
                hdr.SgstPer = rates.Item2
                hdr.IgstPer = rates.Item3
            End If

            ' Each item row becomes one SalesRowData, so an item table with no rows prints with an
            ' empty list.
            If ds.Tables.Count > 1 Then
                For Each r As DataRow In ds.Tables(1).Rows
                    ' A missing, null or empty category prints as GOLD JEWELLERY. The same name
                    ' picks the HSN: a category containing DIAMOND in any case gets the longer
                    ' code.
                    Dim rowCategory As String = If(ds.Tables(1).Columns.Contains("BillCategory") AndAlso Not IsDBNull(r("BillCategory")), r("BillCategory").ToString(), "GOLD JEWELLERY")
                    If String.IsNullOrEmpty(rowCategory) Then rowCategory = "GOLD JEWELLERY"

                    Dim grWt As Decimal = If(ds.Tables(1).Columns.Contains("Grwt") AndAlso Not IsDBNull(r("Grwt")), Convert.ToDecimal(r("Grwt")), 0.000D)
                    Dim ntWt As Decimal = If(ds.Tables(1).Columns.Contains("Ntwt") AndAlso Not IsDBNull(r("Ntwt")), Convert.ToDecimal(r("Ntwt")), 0.000D)
                    Dim stnWt As Decimal = If(ds.Tables(1).Columns.Contains("Stwt") AndAlso Not IsDBNull(r("Stwt")), Convert.ToDecimal(r("Stwt")), 0.000D)
                    Dim diaWt As Decimal = If(ds.Tables(1).Columns.Contains("Dct") AndAlso Not IsDBNull(r("Dct")), Convert.ToDecimal(r("Dct")), 0.000D)
                    Dim rowAmt As Decimal = If(ds.Tables(1).Columns.Contains("RowAmount") AndAlso Not IsDBNull(r("RowAmount")), Convert.ToDecimal(r("RowAmount")), 0.00D)
                    Dim stnAmt As Decimal = If(ds.Tables(1).Columns.Contains("Schg") AndAlso Not IsDBNull(r("Schg")), Convert.ToDecimal(r("Schg")), 0.00D)
                    Dim diaAmt As Decimal = If(ds.Tables(1).Columns.Contains("DiaAmt") AndAlso Not IsDBNull(r("DiaAmt")), Convert.ToDecimal(r("DiaAmt")), 0.00D)
                    Dim ratePerGram As Decimal = If(ds.Tables(1).Columns.Contains("Rate") AndAlso Not IsDBNull(r("Rate")), Convert.ToDecimal(r("Rate")), 0.00D)
                    Dim hsn = If(rowCategory.ToUpper().Contains("DIAMOND"), "71131910", "7113")
                    ' The row's rate is the sum of its three percentages, e.g. 1.5 + 1.5 + 0 = 3.
                    ' When that sum is zero or negative, the cached third rate for the row's own
                    ' category is used.
                    Dim rowGstRate As Decimal = If(ds.Tables(1).Columns.Contains("CGSTPer") AndAlso Not IsDBNull(r("CGSTPer")), Convert.ToDecimal(r("CGSTPer")), 0.00D) +
                                                If(ds.Tables(1).Columns.Contains("SGSTPer") AndAlso Not IsDBNull(r("SGSTPer")), Convert.ToDecimal(r("SGSTPer")), 0.00D) +
                                                If(ds.Tables(1).Columns.Contains("IGSTPer") AndAlso Not IsDBNull(r("IGSTPer")), Convert.ToDecimal(r("IGSTPer")), 0.00D)

                    If rowGstRate <= 0D Then
                        rowGstRate = DataCache.GetCategoryGstRates(rowCategory).Item3
                    End If

                    items.Add(New SalesRowData() With {
                        .Name = rowCategory,
                        .Hsn = hsn,
                        .GrsWt = grWt,
                        .StnWt = stnWt,
                        .DiaWt = diaWt,
                        .NetWt = ntWt,
                        .Touch = If(ds.Tables(1).Columns.Contains("Touch") AndAlso Not IsDBNull(r("Touch")), Convert.ToDecimal(r("Touch")), 0.000D),
                        .PureWt = If(ds.Tables(1).Columns.Contains("Pure") AndAlso Not IsDBNull(r("Pure")), Convert.ToDecimal(r("Pure")), 0.000D),
                        .StnAmt = stnAmt,
                        .DiaAmt = diaAmt,
                        .Mc = If(ds.Tables(1).Columns.Contains("Mchg") AndAlso Not IsDBNull(r("Mchg")), Convert.ToDecimal(r("Mchg")), 0.00D),
                        .OthChg = If(ds.Tables(1).Columns.Contains("OthChg") AndAlso Not IsDBNull(r("OthChg")), Convert.ToDecimal(r("OthChg")), 0.00D),
                        .RatePerGram = ratePerGram,
                        .Amount = rowAmt,
                        .GstRate = rowGstRate
                    })
                Next
            End If

            ' === GENERATE PDF ===
            Dim invoicesDir As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Invoices")
            ' The Invoices folder sits beside the executable and is created on first use.
            If Not System.IO.Directory.Exists(invoicesDir) Then System.IO.Directory.CreateDirectory(invoicesDir)

            Dim frmtype = If(isSalesVoucher, "TAX_INVOICE", "DELIVERY_CHALLAN")
            Dim baseFileName = If(isSalesVoucher, "SalesInvoice", "IssueInvoice")
            ' Slashes in the bill number become underscores so it forms a single file name: bill
            ' A/12 on an issue voucher gives IssueInvoice_A_12.pdf, and an empty bill number gives
            ' IssueInvoice_.pdf.
            Dim pdfPath As String = System.IO.Path.Combine(invoicesDir, $"{baseFileName}_{hdr.BillNo.Replace("/", "_")}.pdf")

            ' The same form type string is passed both to the data mapping and to the branch's
            ' template lookup.
            Dim invoiceData = PrintDataService.MapFromSalesInvoiceData(hdr, items, Nothing, Nothing, Nothing, frmtype)
            Dim template = TemplateResolver.ResolveTemplate(hdr.BranchId, frmtype)
            template.GeneratePdf(pdfPath, invoiceData)

            Try
                ' Shell execute opens the PDF with the program the system associates with it. If
                ' that throws, the file is sent to the printer instead.
                System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo With {
                    .FileName = pdfPath,
                    .UseShellExecute = True
                })
            Catch
                PrinterSettingsManager.PrintPdfDocument(pdfPath)
            End Try

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error generating invoice PDF: " & ex.Message, vbCritical, "Print Error")
        End Try
    End Sub

    ' Edit Sales
    Private Sub EditSalesAction(parameter As Object)
        ' Looks up ISSUE_EDIT_INFO for the row and opens the issue entry screen on the found bill
        ' number. The report comes back and reloads when the entry screen calls
        ' ReturnToReportAction.
        If parameter Is Nothing Then Return
        Dim rowView As DataRowView = Nothing
        Try
            rowView = DirectCast(parameter, DataRowView)
        Catch : Return : End Try

        If rowView IsNot Nothing Then
            Dim salesId As Long = Convert.ToInt64(rowView("SalesId"))
            Dim billInvoiceNo As String = If(IsDBNull(rowView("BillInvoiceNo")), "", rowView("BillInvoiceNo").ToString())
            Try
                Dim p = New With {.SalesId = salesId, .IssueId = salesId, .BillInvoiceNo = billInvoiceNo}
                Dim dt = DBHelper.ExecutePurchaseReports("ISSUE_EDIT_INFO", p)

                ' The grid's bill number is the fallback caption, and a non-blank BillInvoiceNo
                ' from the lookup replaces it. When both are blank, the not-found message is
                ' shown.
                Dim voucherTypeCaption As String = billInvoiceNo

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim r = dt.Rows(0)
                    If Not IsDBNull(r("BillInvoiceNo")) AndAlso Not String.IsNullOrWhiteSpace(r("BillInvoiceNo").ToString()) Then
                        voucherTypeCaption = Convert.ToString(r("BillInvoiceNo"))
                    End If
                End If

                If Not String.IsNullOrWhiteSpace(voucherTypeCaption) Then
                    ' The main window's DataContext must be a MainViewModel; a failed cast lands
                    ' in the catch below.
                    Dim mainVm = DirectCast(DirectCast(Application.Current.MainWindow, FrameworkElement).DataContext, MainViewModel)
                    Dim issueEntryVm As New IssueEntryViewModel()

                    ' Captures this report instance, so returning shows the same filters and dates
                    ' before the reload.
                    issueEntryVm.ReturnToReportAction = Sub()
                                                            mainVm.CurrentViewModel = Me
                                                            Me.LoadSales()
                                                        End Sub

                    ' The busy flag and message are set before the screen switch so the entry view
                    ' opens already in its wait state.
                    issueEntryVm.IsSaving = True
                    issueEntryVm.SavingStatusMessage = "Recalling Issue Invoice... Please wait..."

                    mainVm.CurrentViewModel = issueEntryVm

                    ' Queued at Background priority, which is below rendering, so the switched
                    ' view can draw before the transaction load runs on the UI thread.
                    Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                   issueEntryVm.LoadTransactionForEdit(voucherTypeCaption)
                                                               End Sub, System.Windows.Threading.DispatcherPriority.Background)
                Else
                    MessageBoxHelper.MsgBox("Invoice details not found.", vbExclamation, "Edit Error")
                End If

            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error loading issue details for edit: " & ex.Message, vbCritical, "Edit Error")
            End Try
        End If
    End Sub

    ' Delete Sales
    Private Sub DeleteSalesAction(parameter As Object)
        ' Bad parameters are ignored. The voucher number shown and sent falls back to the SalesId
        ' text when BillInvoiceNo is null.
        If parameter Is Nothing Then Return
        Dim rowView As DataRowView = Nothing
        Try
            rowView = DirectCast(parameter, DataRowView)
        Catch : Return : End Try
        If rowView Is Nothing Then Return

        Dim salesId As Long = Convert.ToInt64(rowView("SalesId"))
        Dim voucherNo As String = If(IsDBNull(rowView("BillInvoiceNo")), salesId.ToString(), rowView("BillInvoiceNo").ToString())

        Try
            ' Nothing is sent unless the confirmation returns True.
            If DeleteCaptchaWindow.ConfirmDelete($"Issue Voucher '{voucherNo}'") Then
                Dim p = New With {.SalesId = salesId, .IssueId = salesId, .BillInvoiceNo = voucherNo}
                Dim dt = DBHelper.ExecutePurchaseReports("ISSUE_DELETE", p)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ' The first result row carries Status and Message. Only an exact SUCCESS shows
                    ' the info box and reloads; any other status shows its message as a
                    ' restriction and keeps the grid as it is.
                    Dim status As String = Convert.ToString(dt.Rows(0)("Status"))
                    Dim msg As String = Convert.ToString(dt.Rows(0)("Message"))
                    If status = "SUCCESS" Then
                        MessageBoxHelper.MsgBox(msg, vbInformation, "Deleted")
                        LoadSales()
                    Else
                        MessageBoxHelper.MsgBox(msg, vbExclamation, "Delete Restricted")
                    End If
                Else
                    MessageBoxHelper.MsgBox("No response from server.", vbExclamation, "Delete Error")
                End If
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error deleting issue voucher: " & ex.Message, vbCritical, "Delete Error")
        End Try
    End Sub

End Class

' Backs a sales report screen: it builds a supplier picker list, queries sales rows for a date
' range and an optional supplier, adds display tax columns and sums the totals the view binds to.
' The supplier filter is held in three linked values, SelectedSupplier, SelectedCustomerCode and
' SupplierSearchText, whose setters keep each other in step. LoadSales reads those values to
' decide whether to filter by account code or by typed text. The constructor loads suppliers
' before the first report so a selection exists, and the date overrides and the reset command each
' call LoadSales again. Row commands take the grid's DataRowView and either reprint the invoice as
' a PDF, open it in the sales entry screen for editing, or delete it after confirmation and
' reload.
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class SalesReportViewModel
    Inherits ReportViewModelBase

    ''' <summary>
    ''' Picker items; once LoadCustomers has run, the first entry is the "-- ALL SUPPLIERS --" item
    ''' with an empty AcCode, and the real suppliers follow.
    ''' </summary>
    Private _suppliersList As List(Of SupplierItem)
    Private _selectedSupplier As SupplierItem
    ''' <summary>
    ''' The account code LoadSales filters on when no SelectedSupplier is set; the SelectedSupplier
    ''' and SupplierSearchText setters overwrite it directly and raise its change notice themselves.
    ''' </summary>
    Private _selectedCustomerCode As String = ""   ' set to customer you want default
    Private _supplierSearchText As String = ""
    Private _salesList As DataView

    ' Totals
    Private _totalCount As Integer = 0
    ''' <summary>
    ''' Backing fields for the footer totals; LoadSales recomputes all of them on every run rather
    ''' than adjusting them row by row.
    ''' </summary>
    Private _totalTaxableValue As Decimal = 0
    Private _totalCgst As Decimal = 0
    Private _totalSgst As Decimal = 0
    Private _totalIgst As Decimal = 0
    Private _totalNetAmount As Decimal = 0

    Public Property SuppliersList As List(Of SupplierItem)
        Get
            Return _suppliersList
        End Get
        Set(value As List(Of SupplierItem))
            SetProperty(_suppliersList, value)
        End Set
    End Property

    ' Compatibility alias for XAML bindings
    Public Property CustomersList As List(Of SupplierItem)
        Get
            ' Reads and writes the same list as SuppliersList, so both binding names always show
            ' one collection and raise one change notice.
            Return _suppliersList
        End Get
        Set(value As List(Of SupplierItem))
            SuppliersList = value
        End Set
    End Property

    Public Property SelectedSupplier As SupplierItem
        Get
            Return _selectedSupplier
        End Get
        Set(value As SupplierItem)
            ' The code is only synced when SetProperty reports a real change, so re-selecting the
            ' same item leaves a manually set SelectedCustomerCode alone.
            If SetProperty(_selectedSupplier, value) Then
                If value IsNot Nothing Then
                    ' New item selected from popup -> use saved AcCode
                    _selectedCustomerCode = value.AcCode
                Else
                    _selectedCustomerCode = ""
                End If
                ' The backing field is written directly rather than through the
                ' SelectedCustomerCode setter, so the notice must be raised here or bindings on
                ' the code would go stale.
                OnPropertyChanged(NameOf(SelectedCustomerCode))
            End If
        End Set
    End Property

    ' Search text for the supplier box
    Public Property SupplierSearchText As String
        Get
            Return _supplierSearchText
        End Get
        Set(value As String)
            ' Text that is neither blank nor the all-suppliers label changes nothing else here;
            ' LoadSales later turns that text into a code or a search string.
            If SetProperty(_supplierSearchText, value) Then
                ' Special case: clear selection when text is cleared
                If String.IsNullOrWhiteSpace(value) Then
                    ' Backing fields are cleared directly, which skips the SelectedSupplier
                    ' setter's own sync, so both notices are raised by hand just below.
                    _selectedSupplier = Nothing
                    _selectedCustomerCode = ""
                    OnPropertyChanged(NameOf(SelectedSupplier))
                    OnPropertyChanged(NameOf(SelectedCustomerCode))
                    Return
                End If

                ' Choosing the all-suppliers label clears the code but keeps SelectedSupplier as
                ' it is, which is normally the all-suppliers item with its empty AcCode.
                If value = "-- ALL SUPPLIERS --" Then
                    _selectedCustomerCode = ""
                    OnPropertyChanged(NameOf(SelectedCustomerCode))
                    Return
                End If
            End If
        End Set
    End Property

    Public Property SelectedCustomerCode As String
        Get
            Return _selectedCustomerCode
        End Get
        Set(value As String)
            SetProperty(_selectedCustomerCode, value)
        End Set
    End Property

    Public Property SalesList As DataView
        Get
            Return _salesList
        End Get
        Set(value As DataView)
            SetProperty(_salesList, value)
        End Set
    End Property

    Public Property TotalCount As Integer
        Get
            Return _totalCount
        End Get
        Set(value As Integer)
            SetProperty(_totalCount, value)
        End Set
    End Property

    Public Property TotalTaxableValue As Decimal
        Get
            Return _totalTaxableValue
        End Get
        Set(value As Decimal)
            SetProperty(_totalTaxableValue, value)
        End Set
    End Property

    Public Property TotalCgst As Decimal
        Get
            Return _totalCgst
        End Get
        Set(value As Decimal)
            SetProperty(_totalCgst, value)
        End Set
    End Property

    Public Property TotalSgst As Decimal
        Get
            Return _totalSgst
        End Get
        Set(value As Decimal)
            SetProperty(_totalSgst, value)
        End Set
    End Property

    Public Property TotalIgst As Decimal
        Get
            Return _totalIgst
        End Get
        Set(value As Decimal)
            SetProperty(_totalIgst, value)
        End Set
    End Property

    Public Property TotalNetAmount As Decimal
        Get
            Return _totalNetAmount
        End Get
        Set(value As Decimal)
            SetProperty(_totalNetAmount, value)
        End Set
    End Property
    Public Property SearchCommand As RelayCommand
    Public Property ResetCommand As RelayCommand
    Public Property PrintVoucherCommand As RelayCommand
    Public Property EditSalesCommand As RelayCommand
    Public Property DeleteSalesCommand As RelayCommand

    Public Sub New()
        ' LoadSales, ResetFilters and the row actions are all wired as commands; the row actions
        ' expect the grid row as their parameter.
        SearchCommand = New RelayCommand(AddressOf LoadSales)
        ResetCommand = New RelayCommand(AddressOf ResetFilters)
        PrintVoucherCommand = New RelayCommand(AddressOf PrintInvoiceAction)
        EditSalesCommand = New RelayCommand(AddressOf EditSalesAction)
        DeleteSalesCommand = New RelayCommand(AddressOf DeleteSalesAction)

        ' Suppliers must be loaded first: LoadCustomers selects the all-suppliers item and sets
        ' the label text, and LoadSales reads both to build its first filter.
        LoadCustomers()
        LoadSales()
    End Sub


    Private Sub LoadCustomers()
        Try
            Dim customers As New List(Of SupplierItem)
            ' Entry with an empty AcCode and no branch; selecting it means no supplier filter.
            customers.Add(New SupplierItem("", Nothing, "-- ALL SUPPLIERS --", "", "", "", "", "", "", "", "", "", "", "", 0, 0, ""))

            Dim custTable = DataCache.SuppliersTable
            ' The cached supplier table is preferred, and the database is only queried when the
            ' cache holds nothing.
            If custTable Is Nothing Then custTable = GarsaVia.DBHelper.ExecutePurchaseReports("GET_SUPPLIERS", "{}")

            If custTable IsNot Nothing Then
                For Each row As DataRow In custTable.Rows
                    Dim name As String = If(custTable.Columns.Contains("AcName") AndAlso Not IsDBNull(row("AcName")), Convert.ToString(row("AcName")), "")
                    ' Blank names are dropped, and so is any name containing "CASH" in any letter
                    ' case, for example "Cash Sales".
                    If String.IsNullOrWhiteSpace(name) OrElse name.ToUpper().Contains("CASH") Then Continue For

                    ' The ledger type filter applies only when the column exists and has a value,
                    ' so rows without a type are kept.
                    If custTable.Columns.Contains("LedgerType") AndAlso Not IsDBNull(row("LedgerType")) Then
                        If row("LedgerType").ToString().Trim().ToUpper() <> "SUPPLIER" Then Continue For
                    End If

                    Dim code As String = If(custTable.Columns.Contains("AcCode") AndAlso Not IsDBNull(row("AcCode")), Convert.ToString(row("AcCode")), "")
                    ' BranchId stays Nothing when the column is missing or null; each other field
                    ' falls back to an empty string.
                    Dim branchId As Integer? = If(custTable.Columns.Contains("BranchId") AndAlso Not IsDBNull(row("BranchId")), Convert.ToInt32(row("BranchId")), CType(Nothing, Integer?))
                    Dim mail As String = If(custTable.Columns.Contains("Email") AndAlso Not IsDBNull(row("Email")), Convert.ToString(row("Email")), "")
                    Dim mobile As String = If(custTable.Columns.Contains("Mobile") AndAlso Not IsDBNull(row("Mobile")), Convert.ToString(row("Mobile")), "")
                    Dim gstin As String = If(custTable.Columns.Contains("GSTIN") AndAlso Not IsDBNull(row("GSTIN")), Convert.ToString(row("GSTIN")), "")

                    customers.Add(New SupplierItem(code, branchId, name, mail, mobile, gstin, "", "", "", "", "", "", "", "", 0, 0, ""))
                Next
            End If

            SuppliersList = customers
            ' Selecting the first item runs the SelectedSupplier setter, so the code becomes the
            ' sentinel's empty AcCode; if loading threw earlier, none of these three assignments
            ' happens.
            SelectedSupplier = customers.FirstOrDefault()
            SupplierSearchText = "-- ALL SUPPLIERS --"
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading suppliers: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Public Sub LoadSales()
        Try
            ' A selected supplier wins even when its AcCode is empty, as for the all-suppliers
            ' item; only with no selection does a directly set SelectedCustomerCode count.
            Dim customerCode As String = If(SelectedSupplier IsNot Nothing, SelectedSupplier.AcCode, SelectedCustomerCode)
            ' If() guards against a Nothing search text, and the all-suppliers label is mapped to
            ' an empty string so it never becomes a search term.
            Dim supName As String = If(SupplierSearchText, "").Trim()
            If supName = "-- ALL SUPPLIERS --" Then supName = ""

            ' The name lookup runs only when no code has been resolved yet. Among suppliers with
            ' a code, an exact name wins, ignoring case; otherwise the first whose name contains
            ' the text. For example, "gold" picks a supplier named "Gold" if listed, else the
            ' first listed name containing "gold".
            If String.IsNullOrEmpty(customerCode) AndAlso Not String.IsNullOrEmpty(supName) Then
                Dim found = If(SuppliersList?.FirstOrDefault(Function(s) s.AcCode <> "" AndAlso s.Name.Equals(supName, StringComparison.OrdinalIgnoreCase)), SuppliersList?.FirstOrDefault(Function(s) s.AcCode <> "" AndAlso s.Name.IndexOf(supName, StringComparison.OrdinalIgnoreCase) >= 0))
                If found IsNot Nothing Then customerCode = found.AcCode
            End If

            ' Typed text is sent only when no code was resolved. For example, a selected supplier
            ' with code "S01" sends CustomerId "S01" and an empty CustomerSearch, while unmatched
            ' text "abc" sends an empty CustomerId and CustomerSearch "abc".
            Dim searchText As String = If(String.IsNullOrEmpty(customerCode), supName, "")
            Dim filter = New With {
                .FromDate = FromDate.ToString("yyyy-MM-dd"),
                .ToDate = ToDate.ToString("yyyy-MM-dd"),
                .CustomerId = If(String.IsNullOrEmpty(customerCode), "", customerCode),
                .CustomerSearch = If(String.IsNullOrEmpty(searchText), "", searchText)
            }


            ' Dates go to the database as yyyy-MM-dd strings, and the filter object is handed over
            ' as built.
            Dim dt = GarsaVia.DBHelper.ExecutePurchaseReports("SALES_REPORT", filter)

            If dt IsNot Nothing Then
                ' Add display columns for UI
                If Not dt.Columns.Contains("DisplayCGST") Then dt.Columns.Add("DisplayCGST", GetType(Decimal))
                ' Columns are only added when absent, so running LoadSales again on a table that
                ' already has them does not throw a duplicate-column error.
                If Not dt.Columns.Contains("DisplaySGST") Then dt.Columns.Add("DisplaySGST", GetType(Decimal))
                If Not dt.Columns.Contains("DisplayIGST") Then dt.Columns.Add("DisplayIGST", GetType(Decimal))

                ' Reset totals
                Dim tTaxable As Decimal = 0
                Dim tCgst As Decimal = 0
                Dim tSgst As Decimal = 0
                Dim tIgst As Decimal = 0
                Dim tNet As Decimal = 0

                For Each row As DataRow In dt.Rows
                    ' Read row values
                    Dim taxable = If(dt.Columns.Contains("TaxableValue") AndAlso Not IsDBNull(row("TaxableValue")), Convert.ToDecimal(row("TaxableValue")), 0.00D)
                    Dim cgst = If(dt.Columns.Contains("CGSTAmount") AndAlso Not IsDBNull(row("CGSTAmount")), Convert.ToDecimal(row("CGSTAmount")), 0.00D)
                    Dim sgst = If(dt.Columns.Contains("SGSTAmount") AndAlso Not IsDBNull(row("SGSTAmount")), Convert.ToDecimal(row("SGSTAmount")), 0.00D)
                    Dim igst = If(dt.Columns.Contains("IGSTAmount") AndAlso Not IsDBNull(row("IGSTAmount")), Convert.ToDecimal(row("IGSTAmount")), 0.00D)
                    Dim netAmt = If(dt.Columns.Contains("TotalAmount") AndAlso Not IsDBNull(row("TotalAmount")), Convert.ToDecimal(row("TotalAmount")), 0.00D)

                    ' Populate Display Columns
                    row("DisplayCGST") = cgst
                    ' The display columns always hold a number, 0 where the source was null, so
                    ' the grid never shows a blank tax cell.
                    row("DisplaySGST") = sgst
                    row("DisplayIGST") = igst

                    ' Accumulate
                    tTaxable += taxable
                    tCgst += cgst
                    tSgst += sgst
                    tIgst += igst
                    tNet += netAmt
                Next

                ' Totals are summed into locals and published once at the end; TotalCount is the
                ' row count, including rows whose amounts read as 0.
                TotalCount = dt.Rows.Count
                TotalTaxableValue = tTaxable
                TotalCgst = tCgst
                TotalSgst = tSgst
                TotalIgst = tIgst
                TotalNetAmount = tNet
                SalesList = dt.DefaultView
            Else
                ' A null result zeroes every total and clears the grid, so figures from the
                ' previous filter are not left on screen.
                TotalCount = 0
                TotalTaxableValue = 0
                TotalCgst = 0
                TotalSgst = 0
                TotalIgst = 0
                TotalNetAmount = 0
                SalesList = Nothing
            End If

            ' Raised even when SetProperty saw no change, for example Nothing replaced by Nothing,
            ' so the grid rebinds after every load.
            OnPropertyChanged(NameOf(SalesList))

        Catch ex As Exception
            ' When an error occurs, the totals and list keep whatever values had already been
            ' assigned before the failure.
            MessageBoxHelper.MsgBox("Error loading sales report data: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub ResetFilters()
        ' The dates are reset to the start of the current financial year and today, the selection
        ' goes back to the all-suppliers item, and the quick filter is set to "FIN_YEAR" before an
        ' explicit reload.
        FromDate = FinancialYearHelper.GetCurFinYearStartDate(Nothing)
        ToDate = Date.Today
        SelectedSupplier = SuppliersList?.FirstOrDefault()
        ' Cleared after the selection, because assigning SelectedSupplier copies its AcCode into
        ' this code.
        SelectedCustomerCode = ""
        SupplierSearchText = "-- ALL SUPPLIERS --"
        QuickDateFilter = "FIN_YEAR"
        LoadSales()
    End Sub

    Protected Overrides Sub OnFromDateChanged()
        ' Each date or quick-filter override reruns the full query with the current supplier
        ' filter.
        LoadSales()
    End Sub

    Protected Overrides Sub OnToDateChanged()
        LoadSales()
    End Sub

    Protected Overrides Sub OnQuickDateApplied()
        LoadSales()
    End Sub

    Private Sub PrintInvoiceAction(parameter As Object)
        ' The parameter must be a DataRowView from the grid; anything else makes the action return
        ' without a message.
        If parameter Is Nothing Then Return

        Dim rowView As DataRowView = Nothing

        Try
            rowView = CType(parameter, DataRowView)
        Catch ex As Exception
            Return
        End Try

        If rowView Is Nothing Then Return

        ' SalesId is the only key used from the row; everything printed is fetched again from the
        ' database.
        Dim salesId As Long = Convert.ToInt64(rowView("SalesId"))

        Try
            Dim headerData As New SalesHeaderData()
            Dim salesData As New List(Of SalesRowData)

            ' 1. Fetch Sales Data
            Dim v = New With {.SalesId = salesId}
            ' Table 0 holds the invoice header, and table 1, if present, holds one row per item.
            Dim ds = GarsaVia.DBHelper.ExecutePurchaseReportsDataSet("SALES_PRINT", v)

            If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
                MessageBoxHelper.MsgBox("Sales invoice not found.", MsgBoxStyle.Exclamation, "Print Error")
                Return
            End If

            Dim billRow = ds.Tables(0).Rows(0)

            Dim branchStateCode As String = "32"
            If ds.Tables(0).Columns.Contains("BranchStateCode") AndAlso Not IsDBNull(billRow("BranchStateCode")) Then
                branchStateCode = billRow("BranchStateCode").ToString()
            End If

            Dim customerGstin As String = If(ds.Tables(0).Columns.Contains("CustomerGstin") AndAlso Not IsDBNull(billRow("CustomerGstin")), billRow("CustomerGstin").ToString(), "")

            ' --- TAX AMOUNTS ---
            Dim taxableValue As Decimal = If(ds.Tables(0).Columns.Contains("TaxableValue") AndAlso Not IsDBNull(billRow("TaxableValue")), Convert.ToDecimal(billRow("TaxableValue")), 0.00D)
            Dim cgstAmt As Decimal = If(ds.Tables(0).Columns.Contains("CGSTAmount") AndAlso Not IsDBNull(billRow("CGSTAmount")), Convert.ToDecimal(billRow("CGSTAmount")), 0.00D)
            Dim sgstAmt As Decimal = If(ds.Tables(0).Columns.Contains("SGSTAmount") AndAlso Not IsDBNull(billRow("SGSTAmount")), Convert.ToDecimal(billRow("SGSTAmount")), 0.00D)
            Dim igstAmt As Decimal = If(ds.Tables(0).Columns.Contains("IGSTAmount") AndAlso Not IsDBNull(billRow("IGSTAmount")), Convert.ToDecimal(billRow("IGSTAmount")), 0.00D)
            Dim totalAmount As Decimal = If(ds.Tables(0).Columns.Contains("TotalAmount") AndAlso Not IsDBNull(billRow("TotalAmount")), Convert.ToDecimal(billRow("TotalAmount")), 0.00D)

            ' Each header field has its own fallback when its column is missing or null: BranchId
            ' 1, state "KERALA", state code "32", bill mode "CREDIT", and today's date.
            headerData.BranchId = If(ds.Tables(0).Columns.Contains("BranchId") AndAlso Not IsDBNull(billRow("BranchId")), Convert.ToInt32(billRow("BranchId")), 1)
            headerData.CustomerName = If(ds.Tables(0).Columns.Contains("CustomerName") AndAlso Not IsDBNull(billRow("CustomerName")), billRow("CustomerName").ToString(), "")
            headerData.CustomerAddress = If(ds.Tables(0).Columns.Contains("CustomerAddress") AndAlso Not IsDBNull(billRow("CustomerAddress")), billRow("CustomerAddress").ToString(), "")
            headerData.CustomerAddress1 = If(ds.Tables(0).Columns.Contains("Address1") AndAlso Not IsDBNull(billRow("Address1")), billRow("Address1").ToString(), "")
            headerData.CustomerAddress2 = If(ds.Tables(0).Columns.Contains("Address2") AndAlso Not IsDBNull(billRow("Address2")), billRow("Address2").ToString(), "")
            headerData.CustomerPost = If(ds.Tables(0).Columns.Contains("Post") AndAlso Not IsDBNull(billRow("Post")), billRow("Post").ToString(), "")
            headerData.CustomerPin = If(ds.Tables(0).Columns.Contains("Pin") AndAlso Not IsDBNull(billRow("Pin")), billRow("Pin").ToString(), "")
            headerData.CustomerDistrict = If(ds.Tables(0).Columns.Contains("District") AndAlso Not IsDBNull(billRow("District")), billRow("District").ToString(), "")
            headerData.CustomerGstin = customerGstin
            headerData.CustomerState = If(ds.Tables(0).Columns.Contains("CustomerState") AndAlso Not IsDBNull(billRow("CustomerState")), billRow("CustomerState").ToString(), "KERALA")
            headerData.CustomerStateCode = If(ds.Tables(0).Columns.Contains("CustomerStateCode") AndAlso Not IsDBNull(billRow("CustomerStateCode")), billRow("CustomerStateCode").ToString(), "32")
            ' The bill date is formatted as dd-MM-yyyy and reused as BillDate, and the sales id
            ' stands in as the transaction number.
            headerData.TranDate = If(ds.Tables(0).Columns.Contains("BillDate") AndAlso Not IsDBNull(billRow("BillDate")), Convert.ToDateTime(billRow("BillDate")).ToString("dd-MM-yyyy"), Date.Today.ToString("dd-MM-yyyy"))
            headerData.TranNo = salesId.ToString() ' Using SalesId as TranNo
            headerData.BillNo = If(ds.Tables(0).Columns.Contains("BillInvoiceNo") AndAlso Not IsDBNull(billRow("BillInvoiceNo")), billRow("BillInvoiceNo").ToString(), "")
            headerData.BillDate = headerData.TranDate
            headerData.Rate = If(ds.Tables(0).Columns.Contains("BillRate") AndAlso Not IsDBNull(billRow("BillRate")), Convert.ToDecimal(billRow("BillRate")), 0.00D)
            headerData.BillMode = If(ds.Tables(0).Columns.Contains("BillMode") AndAlso Not IsDBNull(billRow("BillMode")), billRow("BillMode").ToString(), "CREDIT")
            headerData.TaxableValue = taxableValue
            headerData.CgstAmount = cgstAmt
            headerData.SgstAmount = sgstAmt
            headerData.IgstAmount = igstAmt
            headerData.RoundOff = If(ds.Tables(0).Columns.Contains("RoundOff") AndAlso Not IsDBNull(billRow("RoundOff")), Convert.ToDecimal(billRow("RoundOff")), 0.00D)
            headerData.TotalAmount = totalAmount
            headerData.Remarks = "RE-PRINTED"
            headerData.Username = "ADMINISTRATOR"

            ' Dynamically attach rate percentages
            If taxableValue > 0 Then
                ' Each rate is worked back from the amounts. For example, taxable 10000 with CGST
                ' 150 gives 150 / 10000 × 100 = 1.5. A rate is set only when both the taxable
                ' value and that tax amount are positive, which also avoids dividing by zero.
                If cgstAmt > 0 Then headerData.CgstPer = Math.Round((cgstAmt / taxableValue) * 100, 2)
                If sgstAmt > 0 Then headerData.SgstPer = Math.Round((sgstAmt / taxableValue) * 100, 2)
                If igstAmt > 0 Then headerData.IgstPer = Math.Round((igstAmt / taxableValue) * 100, 2)
            End If

            ' Take the category from the first item row if available
            Dim billCategory As String = ""
            ' The category is taken from the first item row first, then from the header, and
            ' finally defaults to "GOLD JEWELLERY"; the result is used as both BillCategory and
            ' CategoryName.
            If ds.Tables.Count > 1 AndAlso ds.Tables(1).Rows.Count > 0 Then
                Dim firstItemRow = ds.Tables(1).Rows(0)
                billCategory = If(ds.Tables(1).Columns.Contains("BillCategory") AndAlso Not IsDBNull(firstItemRow("BillCategory")), firstItemRow("BillCategory").ToString(), "")
            End If
            ' If not found in items, check billRow
            If String.IsNullOrWhiteSpace(billCategory) AndAlso ds.Tables(0).Columns.Contains("BillCategory") AndAlso Not IsDBNull(billRow("BillCategory")) Then
                billCategory = billRow("BillCategory").ToString()
            End If
            If String.IsNullOrWhiteSpace(billCategory) Then
                billCategory = "GOLD JEWELLERY"
            End If

            headerData.BillCategory = billCategory
            headerData.CategoryName = billCategory

            ' 3. Populate Item Details
            If ds.Tables.Count > 1 Then
                For Each itemRow As DataRow In ds.Tables(1).Rows

                    ' Each item row uses its own category, falling back to "GOLD JEWELLERY" when
                    ' the value is null or empty, and every row gets the fixed HSN "7113".
                    Dim itemCategory As String = If(ds.Tables(1).Columns.Contains("BillCategory") AndAlso Not IsDBNull(itemRow("BillCategory")), itemRow("BillCategory").ToString(), "GOLD JEWELLERY")
                    If String.IsNullOrEmpty(itemCategory) Then itemCategory = "GOLD JEWELLERY"

                    ' Missing weight or charge columns become 0, and GstRate is the sum of the
                    ' row's three percentages, for example 1.5 + 1.5 + 0 = 3.
                    salesData.Add(New SalesRowData() With {
                            .Name = itemCategory,
                            .Hsn = "7113",
                            .GrsWt = If(ds.Tables(1).Columns.Contains("Grwt") AndAlso Not IsDBNull(itemRow("Grwt")), Convert.ToDecimal(itemRow("Grwt")), 0.000D),
                            .StnWt = If(ds.Tables(1).Columns.Contains("Stwt") AndAlso Not IsDBNull(itemRow("Stwt")), Convert.ToDecimal(itemRow("Stwt")), 0.000D),
                            .DiaWt = If(ds.Tables(1).Columns.Contains("Dct") AndAlso Not IsDBNull(itemRow("Dct")), Convert.ToDecimal(itemRow("Dct")), 0.000D),
                            .NetWt = If(ds.Tables(1).Columns.Contains("Ntwt") AndAlso Not IsDBNull(itemRow("Ntwt")), Convert.ToDecimal(itemRow("Ntwt")), 0.000D),
                            .Touch = If(ds.Tables(1).Columns.Contains("Touch") AndAlso Not IsDBNull(itemRow("Touch")), Convert.ToDecimal(itemRow("Touch")), 0.000D),
                            .PureWt = If(ds.Tables(1).Columns.Contains("Pure") AndAlso Not IsDBNull(itemRow("Pure")), Convert.ToDecimal(itemRow("Pure")), 0.000D),
                            .StnAmt = If(ds.Tables(1).Columns.Contains("Schg") AndAlso Not IsDBNull(itemRow("Schg")), Convert.ToDecimal(itemRow("Schg")), 0.00D),
                            .DiaAmt = If(ds.Tables(1).Columns.Contains("Dchg") AndAlso Not IsDBNull(itemRow("Dchg")), Convert.ToDecimal(itemRow("Dchg")), 0.00D),
                            .Mc = If(ds.Tables(1).Columns.Contains("Mchg") AndAlso Not IsDBNull(itemRow("Mchg")), Convert.ToDecimal(itemRow("Mchg")), 0.00D),
                            .OthChg = If(ds.Tables(1).Columns.Contains("OthChg") AndAlso Not IsDBNull(itemRow("OthChg")), Convert.ToDecimal(itemRow("OthChg")), 0.00D),
                            .RatePerGram = If(ds.Tables(1).Columns.Contains("Rate") AndAlso Not IsDBNull(itemRow("Rate")), Convert.ToDecimal(itemRow("Rate")), 0.00D),
                            .Amount = If(ds.Tables(1).Columns.Contains("RowAmount") AndAlso Not IsDBNull(itemRow("RowAmount")), Convert.ToDecimal(itemRow("RowAmount")), 0.00D),
                            .GstRate = If(ds.Tables(1).Columns.Contains("CGSTPer") AndAlso Not IsDBNull(itemRow("CGSTPer")), Convert.ToDecimal(itemRow("CGSTPer")), 0.00D) + If(ds.Tables(1).Columns.Contains("SGSTPer") AndAlso Not IsDBNull(itemRow("SGSTPer")), Convert.ToDecimal(itemRow("SGSTPer")), 0.00D) + If(ds.Tables(1).Columns.Contains("IGSTPer") AndAlso Not IsDBNull(itemRow("IGSTPer")), Convert.ToDecimal(itemRow("IGSTPer")), 0.00D)
                        })
                Next
            End If

            ' 4. Generate Tax Invoice (sales print is always Tax Invoice template)
            Dim pdfPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Invoices")
            ' PDFs go to an Invoices folder beside the executable, which is created on first use.
            If Not System.IO.Directory.Exists(pdfPath) Then System.IO.Directory.CreateDirectory(pdfPath)
            ' Slashes in the bill number would be read as folder separators, so they are replaced;
            ' for example, bill "A/12" becomes SalesInvoice_A_12.pdf.
            Dim outputPath As String = System.IO.Path.Combine(pdfPath, $"SalesInvoice_{headerData.BillNo.Replace("/", "_")}.pdf")

            Dim pdfData = PrintDataService.MapFromSalesInvoiceData(headerData, salesData, Nothing, Nothing, Nothing, "TAX_INVOICE")
            ' The template is looked up by the header's branch and the fixed "TAX_INVOICE" kind,
            ' and the file is written before it is sent to the printer.
            TemplateResolver.ResolveTemplate(headerData.BranchId, "TAX_INVOICE").GeneratePdf(outputPath, pdfData)

            ' 5. Print PDF
            PrinterSettingsManager.PrintPdfDocument(outputPath)

        Catch ex As Exception
            ' Any failure while fetching, building, writing or printing ends up here with a single
            ' message.
            MessageBoxHelper.MsgBox("Error generating invoice PDF: " & ex.Message, MsgBoxStyle.Critical, "Print Error")
        End Try
    End Sub

    Private Sub EditSalesAction(parameter As Object)
        If parameter Is Nothing Then Return

        Dim rowView As DataRowView = Nothing

        Try
            rowView = CType(parameter, DataRowView)
        Catch ex As Exception
            Return
        End Try

        If rowView Is Nothing Then Return

        ' As with printing, only SalesId is taken from the grid row, and the edit details are
        ' fetched fresh.
        Dim salesId As Long = Convert.ToInt64(rowView("SalesId"))

        Try
            ' 1. Fetch the invoice info
            Dim p = New With {.SalesId = salesId}
            Dim dt = GarsaVia.DBHelper.ExecutePurchaseReports("SALES_EDIT_INFO", p)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' 2. Build the customer item
                Dim dr As DataRow = dt.Rows(0)
                ' Unlike the print path, these columns are read without existence checks, so a
                ' missing column raises and is reported by the catch below.
                Dim billNo As String = Convert.ToString(dr("BillInvoiceNo"))
                Dim customerId As String = Convert.ToString(dr("CustomerId"))
                Dim branchId As String = If(dr("BranchId") Is DBNull.Value, "", Convert.ToString(dr("BranchId")))
                Dim customerName As String = Convert.ToString(dr("AcName"))
                Dim email As String = If(dr("Email") Is DBNull.Value, "", Convert.ToString(dr("Email")))
                Dim gstin As String = If(dr("GSTIN") Is DBNull.Value, "", Convert.ToString(dr("GSTIN")))
                Dim address1 As String = If(dr("Address1") Is DBNull.Value, "", Convert.ToString(dr("Address1")))
                Dim address2 As String = If(dr("Address2") Is DBNull.Value, "", Convert.ToString(dr("Address2")))
                Dim address3 As String = If(dr("Address3") Is DBNull.Value, "", Convert.ToString(dr("Address3")))
                Dim post As String = If(dr("Post") Is DBNull.Value, "", Convert.ToString(dr("Post")))
                Dim pin As String = If(dr("Pin") Is DBNull.Value, "", Convert.ToString(dr("Pin")))
                Dim district As String = If(dr("District") Is DBNull.Value, "", Convert.ToString(dr("District")))
                Dim state As String = If(dr("State") Is DBNull.Value, "", Convert.ToString(dr("State")))
                Dim stateCode As String = If(dr("StateCode") Is DBNull.Value, "", Convert.ToString(dr("StateCode")))

                Dim customerItem As New CustomerItem(customerId, branchId, customerName, email, gstin, address1, address2, address3, post, pin, district, state, stateCode, "", "")

                ' 3. Navigate to SalesEntryViewModel
                Dim mainVM As MainViewModel = CType(CType(System.Windows.Application.Current.MainWindow, System.Windows.FrameworkElement).DataContext, MainViewModel)

                Dim salesEntryVM As New SalesEntryViewModel()
                ' Set the Return action to go back to the report
                salesEntryVM.ReturnToReportAction = Sub()
                                                        mainVM.CurrentViewModel = Me
                                                        Me.LoadSales()
                                                    End Sub

                ' The busy state and message are set before the screen switch, so the entry screen
                ' first appears with its waiting message.
                salesEntryVM.IsSaving = True
                salesEntryVM.SavingStatusMessage = "Recalling Sale Invoice... Please wait..."
                mainVM.CurrentViewModel = salesEntryVM

                ' Loading is queued at Background priority, below rendering, so the switched
                ' screen and its message can draw before the bill is loaded by its number.
                System.Windows.Application.Current.Dispatcher.BeginInvoke(
                    Sub() salesEntryVM.LoadTransactionForEdit(billNo),
                    System.Windows.Threading.DispatcherPriority.Background
                )
            Else
                MessageBoxHelper.MsgBox("Invoice details not found.", MsgBoxStyle.Exclamation, "Edit Error")
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading sales details for edit: " & ex.Message, MsgBoxStyle.Critical, "Edit Error")
        End Try
    End Sub


    Private Sub DeleteSalesAction(parameter As Object)
        If parameter Is Nothing Then Return

        Dim rowView As DataRowView = Nothing
        Try
            rowView = CType(parameter, DataRowView)
        Catch ex As Exception
            Return
        End Try
        If rowView Is Nothing Then Return

        Dim salesId As Long = Convert.ToInt64(rowView("SalesId"))
        ' A null bill number falls back to the sales id text, so the confirmation prompt always
        ' names something.
        Dim billNo As String = If(IsDBNull(rowView("BillInvoiceNo")), salesId.ToString(), rowView("BillInvoiceNo").ToString())

        Try
            ' Nothing is sent unless the confirmation window returns True.
            If DeleteCaptchaWindow.ConfirmDelete($"Sales Invoice '{billNo}'") Then
                Dim p = New With {.SalesId = salesId, .BillInvoiceNo = billNo}
                Dim dt = GarsaVia.DBHelper.ExecutePurchaseReports("SALES_DELETE", p)

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim status = Convert.ToString(dt.Rows(0)("Status"))
                    Dim msg = Convert.ToString(dt.Rows(0)("Message"))
                    ' Only the exact text "SUCCESS" counts as deleted and triggers a reload; any
                    ' other status shows the database's message as a restriction, and the list is
                    ' left unchanged.
                    If status = "SUCCESS" Then
                        MessageBoxHelper.MsgBox(msg, MsgBoxStyle.Information, "Deleted")
                        LoadSales()
                    Else
                        MessageBoxHelper.MsgBox(msg, MsgBoxStyle.Exclamation, "Delete Restricted")
                    End If
                Else
                    ' A null or empty response is reported separately from a refusal.
                    MessageBoxHelper.MsgBox("No response from server.", MsgBoxStyle.Exclamation, "Delete Error")
                End If
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error deleting sales invoice: " & ex.Message, MsgBoxStyle.Critical, "Delete Error")
        End Try
    End Sub

End Class

' Lists purchase invoices for a date range and an optional supplier, adds up their taxable value,
' CGST, SGST, IGST and net amount, and offers print, edit, delete and document-upload commands for
' each row. The constructor wires the commands, fills the supplier picker with an "ALL SUPPLIERS"
' placeholder first, and then runs the first report load. The supplier filter is held in three
' linked pieces of state: the selected item, its code and the typed search text. The setters keep
' the code in step with the other two, and LoadPurchases reads all three to choose between a code
' filter and a name search. Printing follows one of two paths, a regular purchase voucher or an
' old-purchase bill of supply, chosen by bill category or invoice prefix.
Imports System.IO
Imports System.Windows.Documents
Imports GarsaVia

Public Class PurchaseReportViewModel
    Inherits ReportViewModelBase

#Region "Filter Properties"

    ''' <summary>
    ''' Holds the items for the supplier picker. After LoadSuppliers runs, the first entry is the
    ''' placeholder, whose AcCode is empty.
    ''' </summary>
    Private _suppliersList As List(Of SupplierItem)
    Public Property SuppliersList As List(Of SupplierItem)
        Get
            Return _suppliersList
        End Get
        Set(ByVal value As List(Of SupplierItem))
            SetProperty(_suppliersList, value, "SuppliersList")
        End Set
    End Property

    Private _selectedSupplier As SupplierItem
    ''' <summary>
    ''' Selecting a supplier copies its AcCode straight into the backing field rather than going
    ''' through SelectedSupplierCode, so the change notification is raised by hand. Choosing the
    ''' placeholder yields an empty code, which means no supplier filter.
    ''' </summary>
    Public Property SelectedSupplier As SupplierItem
        Get
            Return _selectedSupplier
        End Get
        Set(ByVal value As SupplierItem)
            ' The code is only synced when SetProperty returns True. Re-assigning the same item
            ' leaves the code alone, even if the code was changed elsewhere in the meantime.
            If SetProperty(_selectedSupplier, value, "SelectedSupplier") Then
                If value IsNot Nothing Then
                    _selectedSupplierCode = value.AcCode
                Else
                    _selectedSupplierCode = ""
                End If
                OnPropertyChanged("SelectedSupplierCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' An empty string here means no supplier code is resolved. LoadPurchases then falls back to
    ''' searching by the typed name.
    ''' </summary>
    Private _selectedSupplierCode As String = ""
    Private _supplierSearchText As String = ""
    ''' <summary>
    ''' Blank text clears both the selection and the code. The placeholder text clears only the code
    ''' and leaves SelectedSupplier as it is. Any other text changes neither, so a code picked
    ''' earlier stays in force until the selection changes.
    ''' </summary>
    Public Property SupplierSearchText As String
        Get
            Return _supplierSearchText
        End Get
        Set(ByVal value As String)
            If SetProperty(_supplierSearchText, value, "SupplierSearchText") Then
                If String.IsNullOrWhiteSpace(value) Then
                    ' If text is cleared, it means user wants to clear selection or start new search
                    _selectedSupplier = Nothing
                    _selectedSupplierCode = ""
                    ' Both backing fields were written directly above, so bindings only learn of
                    ' the change from these explicit notifications.
                    OnPropertyChanged("SelectedSupplier")
                    OnPropertyChanged("SelectedSupplierCode")
                ElseIf value = "-- ALL SUPPLIERS --" Then
                    ' Specifically treat "-- ALL SUPPLIERS --" as clearing the selected code
                    _selectedSupplierCode = ""
                    OnPropertyChanged("SelectedSupplierCode")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' ResetFilters sets this directly. The other filter setters write its backing field instead.
    ''' </summary>
    Public Property SelectedSupplierCode As String
        Get
            Return _selectedSupplierCode
        End Get
        Set(ByVal value As String)
            SetProperty(_selectedSupplierCode, value, "SelectedSupplierCode")
        End Set
    End Property

#End Region

#Region "Result Properties"

    ''' <summary>
    ''' Holds the DefaultView of the last report table. EditPurchaseAction and UploadDocumentAction
    ''' scan it to find a row by PurchaseId, so they only see rows from the most recent load.
    ''' </summary>
    Private _purchasesList As DataView
    Public Property PurchasesList As DataView
        Get
            Return _purchasesList
        End Get
        Set(ByVal value As DataView)
            SetProperty(_purchasesList, value, "PurchasesList")
        End Set
    End Property

    ' Totals Properties
    Private _totalCount As Integer = 0
    ''' <summary>
    ''' This total and the ones below are recomputed by each successful LoadPurchases. If a load
    ''' fails, they keep their previous values.
    ''' </summary>
    Public Property TotalCount As Integer
        Get
            Return _totalCount
        End Get
        Set(ByVal value As Integer)
            SetProperty(_totalCount, value, "TotalCount")
        End Set
    End Property

    Private _totalTaxableValue As Decimal = 0
    Public Property TotalTaxableValue As Decimal
        Get
            Return _totalTaxableValue
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_totalTaxableValue, value, "TotalTaxableValue")
        End Set
    End Property

    Private _totalCgst As Decimal = 0
    Public Property TotalCgst As Decimal
        Get
            Return _totalCgst
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_totalCgst, value, "TotalCgst")
        End Set
    End Property

    Private _totalSgst As Decimal = 0
    Public Property TotalSgst As Decimal
        Get
            Return _totalSgst
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_totalSgst, value, "TotalSgst")
        End Set
    End Property

    Private _totalIgst As Decimal = 0
    Public Property TotalIgst As Decimal
        Get
            Return _totalIgst
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_totalIgst, value, "TotalIgst")
        End Set
    End Property

    Private _totalNetAmount As Decimal = 0
    Public Property TotalNetAmount As Decimal
        Get
            Return _totalNetAmount
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_totalNetAmount, value, "TotalNetAmount")
        End Set
    End Property

    ''' <summary>
    ''' PrintVoucherCommand and EditPurchaseCommand need a parameter convertible to Int64.
    ''' UploadDocumentCommand and DeletePurchaseCommand also accept the grid's DataRowView.
    ''' </summary>
    Public Property SearchCommand As RelayCommand
    Public Property ResetCommand As RelayCommand
    Public Property PrintVoucherCommand As RelayCommand
    Public Property EditPurchaseCommand As RelayCommand
    Public Property DeletePurchaseCommand As RelayCommand
    Public Property UploadDocumentCommand As RelayCommand

    ''' <summary>
    ''' The commands are created before any data load. LoadSuppliers runs before LoadPurchases so
    ''' that the placeholder selection is in place and the first report is unfiltered by supplier.
    ''' </summary>
    Public Sub New()
        SearchCommand = New RelayCommand(AddressOf LoadPurchases)
        ResetCommand = New RelayCommand(AddressOf ResetFilters)
        PrintVoucherCommand = New RelayCommand(AddressOf PrintVoucherAction)
        EditPurchaseCommand = New RelayCommand(AddressOf EditPurchaseAction)
        DeletePurchaseCommand = New RelayCommand(AddressOf DeletePurchaseAction)
        UploadDocumentCommand = New RelayCommand(AddressOf UploadDocumentAction)
        LoadSuppliers()
        LoadPurchases()
    End Sub

#End Region

#Region "Methods"

    Private Sub LoadSuppliers()
        Try

            Dim list As New List(Of SupplierItem)

            ' Add a "ALL SUPPLIERS" placeholder
            list.Add(New SupplierItem("", Nothing, "-- ALL SUPPLIERS --", "", "", "", "", "", "", "", "", "", "", "", 0D, 0D, ""))

            ' The cached suppliers table is preferred. The GET_SUPPLIERS query runs only when the
            ' cache is Nothing.
            Dim ds = DataCache.SuppliersTable
            If ds Is Nothing Then ds = DBHelper.ExecuteGeneralQueries("GET_SUPPLIERS", Nothing)
            If ds IsNot Nothing Then
                For Each row As DataRow In ds.Rows
                    Dim name As String = If(ds.Columns.Contains("AcName") AndAlso Not IsDBNull(row("AcName")), Convert.ToString(row("AcName")), "")
                    ' Blank names are dropped, and so is any name containing CASH in any letter
                    ' case. For example, "Cash Purchase" is skipped.
                    If String.IsNullOrWhiteSpace(name) OrElse name.ToUpper().Contains("CASH") Then
                        Continue For
                    End If

                    ' Apply SUPPLIER ledger type filter (skip non-Supplier rows)
                    If ds.Columns.Contains("LedgerType") AndAlso Not IsDBNull(row("LedgerType")) Then
                        ' Only a non-null LedgerType other than SUPPLIER excludes a row. Rows
                        ' without that column, or with a null value, are kept.
                        If row("LedgerType").ToString().Trim().ToUpper() <> "SUPPLIER" Then Continue For
                    End If

                    ' Missing or null columns become "" (or Nothing for BranchId). The remaining
                    ' positional arguments are fixed blanks and zeros.
                    Dim item As New SupplierItem(
                    If(ds.Columns.Contains("AcCode") AndAlso Not IsDBNull(row("AcCode")), Convert.ToString(row("AcCode")), ""),
                    If(ds.Columns.Contains("BranchId") AndAlso Not IsDBNull(row("BranchId")), CType(Convert.ToInt32(row("BranchId")), Integer?), Nothing),
                    name,
                    If(ds.Columns.Contains("Email") AndAlso Not IsDBNull(row("Email")), Convert.ToString(row("Email")), ""),
                    If(ds.Columns.Contains("Mobile") AndAlso Not IsDBNull(row("Mobile")), Convert.ToString(row("Mobile")), ""),
                    If(ds.Columns.Contains("GSTIN") AndAlso Not IsDBNull(row("GSTIN")), Convert.ToString(row("GSTIN")), ""),
                    "", "", "", "", "", "", "", "",
                    0D, 0D, "")
                    list.Add(item)
                Next
            End If

            ' The list is assigned before the selection so that the selected item is already among
            ' the picker's items.
            SuppliersList = list

            ' UI requirement: default to "ALL SUPPLIERS"
            SelectedSupplier = list.FirstOrDefault()
            ' The placeholder text clears the code once more. The code is already "" because the
            ' first item is the placeholder. If the load throws, only the message box appears and
            ' the picker may stay unfilled.
            SupplierSearchText = "-- ALL SUPPLIERS --"

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading suppliers: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ''' <summary>
    ''' Public because the purchase entry screen's return action calls it to refresh this same
    ''' instance after an edit.
    ''' </summary>
    Public Sub LoadPurchases()
        Try
            ' Step 1: Resolve SupplierId and SupplierSearch from SelectedSupplier or SupplierSearchText.
            Dim supplierId As String = If(SelectedSupplier IsNot Nothing, SelectedSupplier.AcCode, SelectedSupplierCode)
            ' Null text counts as empty, and the placeholder text is mapped to "", so neither one
            ' triggers a name search.
            Dim supplierSearch As String = If(SupplierSearchText, "").Trim()
            If supplierSearch = "-- ALL SUPPLIERS --" Then
                supplierSearch = ""
            End If

            ' If user typed a specific name and no code resolved,
            ' attempt to resolve the supplier code from the in-memory SuppliersList by name.
            If String.IsNullOrEmpty(supplierId) AndAlso Not String.IsNullOrEmpty(supplierSearch) Then
                ' Entries with an empty AcCode are skipped, which excludes the placeholder.
                ' An exact name wins; otherwise the first supplier in list order whose name
                ' contains the text. Typing "GOLD" picks a supplier named GOLD if listed, else the
                ' first name containing GOLD.
                Dim matchedSupplier = If(SuppliersList?.FirstOrDefault(Function(s) s.AcCode <> "" AndAlso s.Name.Equals(supplierSearch, StringComparison.OrdinalIgnoreCase)), SuppliersList?.FirstOrDefault(Function(s) s.AcCode <> "" AndAlso s.Name.IndexOf(supplierSearch, StringComparison.OrdinalIgnoreCase) >= 0))
                ' When neither an exact nor a partial name matches, supplierId stays empty and the
                ' typed text is sent as a search instead.
                If matchedSupplier IsNot Nothing Then
                    supplierId = matchedSupplier.AcCode
                End If
            End If

            ' Exactly one filter is sent to the database. Typing "Ram" with no match sends
            ' SupplierId "" and SupplierSearch "Ram". A typed name that resolves to code "S01"
            ' sends SupplierId "S01" and SupplierSearch "".
            Dim supplierSearchParam As String = If(String.IsNullOrEmpty(supplierId), supplierSearch, "")

            ' Step 2: Prepare parameters for DB call
            Dim params As New Dictionary(Of String, Object) From {
            {"FromDate", FromDate.ToString("yyyy-MM-dd")},
            {"ToDate", ToDate.ToString("yyyy-MM-dd")},
            {"SupplierId", If(String.IsNullOrEmpty(supplierId), "", supplierId)},
            {"SupplierSearch", If(String.IsNullOrEmpty(supplierSearchParam), "", supplierSearchParam)}
        }

            ' Step 3: Call DB
            Dim dt As DataTable = DBHelper.ExecutePurchaseReports("PURCHASE_REPORT", params)
            ' A Nothing result becomes an empty table, so the grid clears and every total drops to
            ' zero instead of throwing.
            If dt Is Nothing Then dt = New DataTable()

            ' Step 4: Enrich data with IGST correctly (not doubling CGST + SGST)
            ' Add display columns if they don't exist
            If Not dt.Columns.Contains("DisplayCGST") Then dt.Columns.Add("DisplayCGST", GetType(Decimal))
            If Not dt.Columns.Contains("DisplaySGST") Then dt.Columns.Add("DisplaySGST", GetType(Decimal))
            If Not dt.Columns.Contains("DisplayIGST") Then dt.Columns.Add("DisplayIGST", GetType(Decimal))

            ' These are running sums for the footer totals, built in the same pass that fills the
            ' display columns.
            Dim totT As Decimal = 0, totC As Decimal = 0, totS As Decimal = 0, totI As Decimal = 0, totN As Decimal = 0

            For Each r As DataRow In dt.Rows
                ' The amount columns read here must exist in the result, or the indexer throws and
                ' the catch shows a database error. DBNull counts as zero.
                Dim tv As Decimal = If(IsDBNull(r("TaxableValue")), 0.00D, Convert.ToDecimal(r("TaxableValue")))
                Dim cgstAmt As Decimal = If(IsDBNull(r("CGSTAmount")), 0.00D, Convert.ToDecimal(r("CGSTAmount")))
                Dim sgstAmt As Decimal = If(IsDBNull(r("SGSTAmount")), 0.00D, Convert.ToDecimal(r("SGSTAmount")))
                Dim igstAmt As Decimal = If(IsDBNull(r("IGSTAmount")), 0.00D, Convert.ToDecimal(r("IGSTAmount")))
                Dim na As Decimal = If(IsDBNull(r("NetAmount")), 0.00D, Convert.ToDecimal(r("NetAmount")))

                ' Fallback: If NetAmount is 0 but TotalAmount exists, use TotalAmount
                If na = 0D AndAlso dt.Columns.Contains("TotalAmount") AndAlso Not IsDBNull(r("TotalAmount")) Then
                    ' The fallback is written back into the row so the grid shows the same figure
                    ' the total uses. For example, NetAmount 0 with TotalAmount 10500 shows 10500
                    ' and adds 10500 to the net total. It applies only when NetAmount is zero or
                    ' null.
                    na = Convert.ToDecimal(r("TotalAmount"))
                    r("NetAmount") = na ' Update the actual column
                End If

                ' Populate display columns correctly
                r("DisplayCGST") = cgstAmt
                r("DisplaySGST") = sgstAmt
                ' The stored IGST is shown as it is. Unlike PrintVoucherAction, nothing here moves
                ' CGST and SGST into IGST for inter-state suppliers.
                r("DisplayIGST") = igstAmt

                ' Accumulate totals
                totT += tv
                totC += cgstAmt
                totS += sgstAmt
                totI += igstAmt
                totN += na
            Next

            ' Step 5: Update totals and UI
            TotalCount = dt.Rows.Count
            TotalTaxableValue = totT
            TotalCgst = totC
            TotalSgst = totS
            TotalIgst = totI
            TotalNetAmount = totN
            ' The view is assigned after the totals. If anything throws earlier, the previous list
            ' stays on screen alongside the previous totals.
            PurchasesList = dt.DefaultView

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading purchases: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ''' <summary>
    ''' The final LoadPurchases ensures one reload with every filter reset, whatever the date
    ''' setters trigger on their own along the way.
    ''' </summary>
    Private Sub ResetFilters()
        ' Reset filters back to current financial year default
        FromDate = FinancialYearHelper.GetCurFinYearStartDate(Nothing)
        ToDate = DateTime.Today
        ' Selects the placeholder again. The result is Nothing if suppliers never loaded.
        SelectedSupplier = SuppliersList?.FirstOrDefault()
        SelectedSupplierCode = ""
        ' Setting the placeholder text clears only the code. The selection was already reset
        ' above.
        SupplierSearchText = "-- ALL SUPPLIERS --"
        QuickDateFilter = "FIN_YEAR"
        LoadPurchases()
    End Sub

    ''' <summary>
    ''' Any date change, made by hand or through a quick filter, re-runs the whole report query.
    ''' </summary>
    Protected Overrides Sub OnFromDateChanged()
        LoadPurchases()
    End Sub

    Protected Overrides Sub OnToDateChanged()
        LoadPurchases()
    End Sub

    Protected Overrides Sub OnQuickDateApplied()
        LoadPurchases()
    End Sub

#End Region

    ''' <summary>
    ''' A parameter that cannot convert to Int64 is ignored silently. The PURCHASE_PRINT dataset is
    ''' read as header (table 0), items (table 1) and services (table 2).
    ''' </summary>
    Private Sub PrintVoucherAction(parameter As Object)
        If parameter Is Nothing Then Return
        Dim purchaseId As Long = 0
        Try
            purchaseId = Convert.ToInt64(parameter)
        Catch ex As Exception
            Return
        End Try
        Try
            Dim ds As DataSet = DBHelper.ExecutePurchaseReportsDataSet("PURCHASE_PRINT", New Dictionary(Of String, Object) From {{"PurchaseId", purchaseId}})
            If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
                MessageBoxHelper.MsgBox("Purchase invoice not found.", MsgBoxStyle.Exclamation, "Print Error")
                Return
            End If
            Dim row As DataRow = ds.Tables(0).Rows(0)

            ' Detect Old Purchase (BillCategory = 'OLD GOLD' / 'OLD' or OP- invoice prefix)
            Dim billCat As String = If(IsDBNull(row("BillCategory")), "", row("BillCategory").ToString().Trim().ToUpper())
            Dim invoiceNo As String = If(IsDBNull(row("BillInvoiceNo")), "", row("BillInvoiceNo").ToString().Trim())
            ' Old purchases are printed as a bill of supply through a separate method. The check
            ' here accepts only these category values and the OP- prefix. EditPurchaseAction also
            ' accepts an OG prefix and /OGP/.
            If billCat = "OLD GOLD" OrElse billCat = "OLD" OrElse invoiceNo.StartsWith("OP-") Then
                PrintOldPurchaseBillOfSupply(purchaseId, invoiceNo)
                Return
            End If

            Dim headerData As New VoucherHeaderData()
            Dim rowsList As New List(Of VoucherRowData)()
            Dim servicesList As New List(Of VoucherServiceData)()

            ' GST Type Logic
            Dim branchStateCode As String = If(IsDBNull(row("BranchStateCode")), "32", row("BranchStateCode").ToString())
            Dim supplierGstin As String = If(IsDBNull(row("SupplierGstin")), "", row("SupplierGstin").ToString())
            Dim party_GSTCode As String = ""
            If supplierGstin.Length >= 2 Then party_GSTCode = supplierGstin.Substring(0, 2)

            Dim taxableValue As Decimal = If(IsDBNull(row("TaxableValue")), 0.00D, Convert.ToDecimal(row("TaxableValue")))
            Dim cgstAmt As Decimal = If(IsDBNull(row("CGSTAmount")), 0.00D, Convert.ToDecimal(row("CGSTAmount")))
            Dim sgstAmt As Decimal = If(IsDBNull(row("SGSTAmount")), 0.00D, Convert.ToDecimal(row("SGSTAmount")))
            ' NetAmount falls back to a positive TotalAmount, otherwise to the computed sum.
            Dim totalAmount As Decimal = If(row.Table.Columns.Contains("TotalAmount") AndAlso Not IsDBNull(row("TotalAmount")), Convert.ToDecimal(row("TotalAmount")), 0.00D)
            ' NetAmount comes from the column when present. Otherwise it falls back to a positive
            ' TotalAmount, and otherwise to a computed sum. Example: NetAmount null, TotalAmount
            ' 0, taxable 1000, CGST 15 and SGST 15 give net 1030. The next line then also sets
            ' totalAmount to 1030.
            Dim netAmount As Decimal = If(row.Table.Columns.Contains("NetAmount") AndAlso Not IsDBNull(row("NetAmount")), Convert.ToDecimal(row("NetAmount")),
                                          If(totalAmount > 0, totalAmount, taxableValue + cgstAmt + sgstAmt))
            If totalAmount = 0 Then totalAmount = netAmount
            Dim roundOff As Decimal = If(row.Table.Columns.Contains("RoundOff") AndAlso Not IsDBNull(row("RoundOff")), Convert.ToDecimal(row("RoundOff")), 0.00D)
            Dim tdsAmount As Decimal = If(row.Table.Columns.Contains("TdsAmount") AndAlso Not IsDBNull(row("TdsAmount")), Convert.ToDecimal(row("TdsAmount")), 0.00D)
            ' TotalValue is worked out before the IGST conversion, so its default keeps CGST plus
            ' SGST even when these are later shown as IGST.
            Dim totalValue As Decimal = If(row.Table.Columns.Contains("TotalValue") AndAlso Not IsDBNull(row("TotalValue")), Convert.ToDecimal(row("TotalValue")), taxableValue + cgstAmt + sgstAmt)

            Dim igstAmt As Decimal = 0.00D
            ' A supplier state code that differs from the branch's marks the bill as inter-state.
            ' CGST plus SGST become IGST and both are zeroed. Example: CGST 15 and SGST 15 give
            ' IGST 30. If both are zero, IGST is net minus taxable, so net 1030 and taxable 1000
            ' give 30.
            If party_GSTCode <> "" AndAlso party_GSTCode <> branchStateCode Then
                igstAmt = If(cgstAmt > 0 OrElse sgstAmt > 0, cgstAmt + sgstAmt, netAmount - taxableValue)
                cgstAmt = 0 : sgstAmt = 0
            End If

            ' Header
            headerData.BranchId = Convert.ToInt32(row("BranchId"))
            headerData.SupplierName = If(IsDBNull(row("SupplierName")), "", row("SupplierName").ToString())
            Dim supplierAddressParts As New List(Of String)
            If Not IsDBNull(row("SupplierAddress")) AndAlso Not String.IsNullOrEmpty(row("SupplierAddress").ToString()) Then supplierAddressParts.Add(row("SupplierAddress").ToString())
            ' There is only one address part today, so the join just passes it through or yields
            ' "" when the address is null or empty.
            headerData.SupplierAddress = String.Join(", ", supplierAddressParts)
            headerData.SupplierGstin = supplierGstin
            headerData.TranDate = Convert.ToDateTime(row("BillDate")).ToString("dd-MM-yyyy")
            headerData.TranNo = purchaseId.ToString()
            headerData.BillNo = If(IsDBNull(row("BillInvoiceNo")), "", row("BillInvoiceNo").ToString())
            headerData.BillDate = Convert.ToDateTime(row("BillDate")).ToString("dd-MM-yyyy")
            headerData.Rate = If(IsDBNull(row("BillRate")), 0.00D, Convert.ToDecimal(row("BillRate")))
            headerData.BillMode = If(IsDBNull(row("BillMode")), "", row("BillMode").ToString())
            headerData.TaxableValue = taxableValue
            headerData.CgstAmount = cgstAmt
            headerData.SgstAmount = sgstAmt
            headerData.IgstAmount = igstAmt
            headerData.TotalValue = totalValue
            headerData.TdsAmount = tdsAmount
            headerData.TdsPer = If(row.Table.Columns.Contains("TdsPercent") AndAlso Not IsDBNull(row("TdsPercent")), Convert.ToDecimal(row("TdsPercent")), 0.00D)
            headerData.TotalAmount = totalAmount
            headerData.RoundOff = roundOff
            headerData.NetAmount = netAmount
            ' A missing or empty remark prints as RE-PRINTED.
            headerData.Remarks = If(row.Table.Columns.Contains("Remarks") AndAlso Not IsDBNull(row("Remarks")) AndAlso Not String.IsNullOrEmpty(row("Remarks").ToString()),
                                    row("Remarks").ToString(), "RE-PRINTED")
            headerData.Username = "ADMINISTRATOR"

            ' Rows: Actual bill items
            If ds.Tables.Count > 1 Then
                For Each item As DataRow In ds.Tables(1).Rows
                    ' Both null and empty categories default to GOLD JEWELLERY. Every item row
                    ' gets the same fixed HSN code.
                    Dim billCategory As String = If(IsDBNull(item("BillCategory")), "GOLD JEWELLERY", item("BillCategory").ToString())
                    If String.IsNullOrEmpty(billCategory) Then billCategory = "GOLD JEWELLERY"

                    rowsList.Add(New VoucherRowData() With {
                        .Name = billCategory,
                        .Hsn = "7113",
                        .GrsWt = If(IsDBNull(item("Grwt")), 0.000D, Convert.ToDecimal(item("Grwt"))),
                        .NetWt = If(IsDBNull(item("Ntwt")), 0.000D, Convert.ToDecimal(item("Ntwt"))),
                        .Rate = If(IsDBNull(item("Rate")), 0.00D, Convert.ToDecimal(item("Rate"))),
                        .Touch = If(IsDBNull(item("Touch")), 0.000D, Convert.ToDecimal(item("Touch"))),
                        .PureWt = If(IsDBNull(item("Pure")), 0.000D, Convert.ToDecimal(item("Pure"))),
                        .StnAmt = If(IsDBNull(item("Schg")), 0.00D, Convert.ToDecimal(item("Schg"))),
                        .Dchg = If(item.Table.Columns.Contains("Dchg") AndAlso Not IsDBNull(item("Dchg")), Convert.ToDecimal(item("Dchg")), 0.00D),
                        .Mc = If(IsDBNull(item("Mchg")), 0.00D, Convert.ToDecimal(item("Mchg"))),
                        .Amount = If(IsDBNull(item("RowAmount")), 0.00D, Convert.ToDecimal(item("RowAmount")))
                    })
                Next
            End If

            ' Services 
            If ds.Tables.Count > 2 Then
                For Each svc As DataRow In ds.Tables(2).Rows
                    ' Service CGST and SGST must be present and convertible. IGST is optional: any
                    ' failure reading it, such as a missing column or DBNull, leaves it at 0.
                    Dim sCgst As Decimal = Convert.ToDecimal(svc("CGSTAmount")), sSgst As Decimal = Convert.ToDecimal(svc("SGSTAmount"))

                    Dim IGST As Decimal = 0
                    Try
                        IGST = Convert.ToDecimal(svc("IGSTAmount"))
                    Catch ex As Exception
                    End Try

                    Dim sCgst2 = sCgst
                    Dim sSgst2 = sSgst
                    ' When IGST is positive, the printed CGST and SGST are each half of it,
                    ' rounded to two places with Math.Round's default to-even rule. IGST 18.05
                    ' prints 9.02 twice. The net below still adds the stored CGST, SGST and IGST.
                    If IGST > 0 Then
                        sCgst2 = Math.Round(IGST / 2, 2)
                        sSgst2 = Math.Round(IGST / 2, 2)
                    End If

                    Dim sName As String = Convert.ToString(svc("ServiceName"))
                    Dim sVal As Decimal = Convert.ToDecimal(svc("ServiceValue"))
                    Dim sRoundOff As Decimal = Convert.ToDecimal(svc("Rdof"))
                    ' The service net includes the service's own round-off on top of its value and
                    ' all three taxes.
                    Dim sNet As Decimal = sVal + sCgst + sSgst + IGST + sRoundOff
                    servicesList.Add(New VoucherServiceData() With {.ServiceName = sName, .Value = sVal, .CGST = sCgst2, .SGST = sSgst2, .NetAmount = sNet})
                Next
            End If

            ' Generate and print voucher using template system
            Dim updatesDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Vouchers")
            ' The PDF goes into a Vouchers folder under the application's base directory, which is
            ' created on first use. Only "/" in the bill number is replaced, so "PB/12" becomes
            ' PurchaseVoucher_PB_12.pdf. Reprinting the same bill overwrites the earlier file.
            If Not Directory.Exists(updatesDir) Then Directory.CreateDirectory(updatesDir)
            Dim pdfPath As String = Path.Combine(updatesDir, $"PurchaseVoucher_{headerData.BillNo.Replace("/", "_")}.pdf")
            ' The data is mapped to the shared print model, rendered with the branch's
            ' PURCHASE_VOUCHER template, and then sent to the printer.
            Dim invoiceData As InvoicePrintData = PrintDataService.MapFromPurchaseVoucherData(headerData, rowsList, servicesList, "PURCHASE_VOUCHER")
            TemplateResolver.ResolveTemplate(headerData.BranchId, "PURCHASE_VOUCHER").GeneratePdf(pdfPath, invoiceData)
            PrinterSettingsManager.PrintPdfDocument(pdfPath)

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error generating voucher PDF: " & ex.Message, MsgBoxStyle.Critical, "Print Error")
        End Try
    End Sub

    ''' <summary>
    ''' The invoice number and category come from the loaded grid rows, not from the database. If
    ''' the ID is not among them, both stay empty and the purchase opens in the regular entry
    ''' screen.
    ''' </summary>
    Private Sub EditPurchaseAction(parameter As Object)
        If parameter Is Nothing Then Return
        Dim purchaseId As Long = 0
        Try
            purchaseId = Convert.ToInt64(parameter)
        Catch ex As Exception
            Return
        End Try
        Try
            ' Detect whether this is an Old Purchase by finding invoice + category from report data
            Dim invoiceNo As String = ""
            Dim billCategory As String = ""

            If Me.PurchasesList IsNot Nothing Then
                For Each drv As DataRowView In Me.PurchasesList
                    ' A null PurchaseId in any row scanned before the match makes Convert throw.
                    ' The catch below reports that as an edit error.
                    If drv.Row.Table.Columns.Contains("PurchaseId") AndAlso Convert.ToInt64(drv("PurchaseId")) = purchaseId Then
                        If drv.Row.Table.Columns.Contains("BillInvoiceNo") AndAlso Not IsDBNull(drv("BillInvoiceNo")) Then
                            invoiceNo = drv("BillInvoiceNo").ToString().Trim()
                        End If
                        If drv.Row.Table.Columns.Contains("BillCategory") AndAlso Not IsDBNull(drv("BillCategory")) Then
                            billCategory = drv("BillCategory").ToString().Trim().ToUpper()
                        End If
                        Exit For
                    End If
                Next
            End If

            ' An old purchase is recognised by category OLD GOLD or OLD, by an OP- or OG invoice
            ' prefix, or by /OGP/ anywhere in the invoice number.
            Dim isOldPurchase As Boolean = (billCategory = "OLD GOLD" OrElse billCategory = "OLD" OrElse
                                            invoiceNo.StartsWith("OP-") OrElse invoiceNo.StartsWith("OG") OrElse
                                            invoiceNo.Contains("/OGP/"))

            ' The main window's DataContext must be a MainViewModel, or CType throws and the edit
            ' error is shown.
            Dim mainVm As MainViewModel = CType(System.Windows.Application.Current.MainWindow.DataContext, MainViewModel)

            If isOldPurchase Then
                ' The old-purchase editor is loaded by invoice number, not by ID. On return it
                ' navigates to a new OldPurchaseReportViewModel, not back to this instance.
                Dim oldVm As New OldPurchaseEntryViewModel()
                ' Override close action to return to Old Purchase Report
                oldVm.ReturnToReportAction = Sub()
                                                 mainVm.CurrentViewModel = New OldPurchaseReportViewModel()
                                             End Sub
                oldVm.LoadOldPurchaseForEdit(invoiceNo)
                mainVm.CurrentViewModel = oldVm
            Else
                ' The regular editor returns to this same instance and reloads it, so saved
                ' changes appear under the filters that were active.
                Dim entryVm As New PurchaseEntryViewModel()
                ' Override close action to reload this report after save
                entryVm.ReturnToReportAction = Sub()
                                                   mainVm.CurrentViewModel = Me
                                                   Me.LoadPurchases()
                                               End Sub
                ' The purchase is loaded before navigating, so the entry screen is populated by
                ' the time it becomes current.
                entryVm.LoadPurchaseForEdit(purchaseId)
                ' Navigate
                mainVm.CurrentViewModel = entryVm
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading purchase details for edit: " & ex.Message, MsgBoxStyle.Critical, "Edit Error")
        End Try
    End Sub

    ''' <summary>
    ''' A DataRowView supplies every field directly. A bare ID is matched against the loaded rows,
    ''' and when none matches, the date defaults to today and the names stay blank. Any failure
    ''' while reading the parameter returns silently.
    ''' </summary>
    Private Sub UploadDocumentAction(parameter As Object)
        If parameter Is Nothing Then Return

        Dim purchaseId As Long = 0
        Dim invoiceNumber As String = ""
        Dim invoiceDate As DateTime = DateTime.Today
        Dim supplierName As String = ""

        Try
            If TypeOf parameter Is DataRowView Then
                ' We have the entire row from the DataGrid — no round-trip needed!
                Dim drv As DataRowView = CType(parameter, DataRowView)
                purchaseId = Convert.ToInt64(drv("PurchaseId"))
                invoiceNumber = If(IsDBNull(drv("BillInvoiceNo")), "", drv("BillInvoiceNo").ToString())
                invoiceDate = If(IsDBNull(drv("BillDate")), DateTime.Today, Convert.ToDateTime(drv("BillDate")))
                supplierName = If(IsDBNull(drv("SupplierName")), "", drv("SupplierName").ToString())
            Else
                ' Backward compat: just a PurchaseId (long)
                purchaseId = Convert.ToInt64(parameter)
                ' Try to find the row in PurchasesList
                If PurchasesList IsNot Nothing Then
                    For Each drv As DataRowView In PurchasesList
                        If Convert.ToInt64(drv("PurchaseId")) = purchaseId Then
                            invoiceNumber = If(IsDBNull(drv("BillInvoiceNo")), "", drv("BillInvoiceNo").ToString())
                            invoiceDate = If(IsDBNull(drv("BillDate")), DateTime.Today, Convert.ToDateTime(drv("BillDate")))
                            supplierName = If(IsDBNull(drv("SupplierName")), "", drv("SupplierName").ToString())
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Return
        End Try

        ' The dialog is skipped only when there is neither a positive ID nor an invoice number.
        If purchaseId <= 0 AndAlso String.IsNullOrWhiteSpace(invoiceNumber) Then Return

        Try
            ' The window opens modally, owned by the main window. Focus returns here once it is
            ' closed.
            Dim docWin As New DocumentUploadWindow(purchaseId, invoiceNumber, invoiceDate, supplierName)
            docWin.Owner = System.Windows.Application.Current.MainWindow
            docWin.ShowDialog()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error opening document upload screen: " & ex.Message, MsgBoxStyle.Critical, "Document Error")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the old-purchase header and item rows from OLD_PURCHASE_PRINT, then writes and prints
    ''' a bill-of-supply PDF. When the header table is empty, headerData keeps whatever its
    ''' constructor sets and the PDF is still attempted.
    ''' </summary>
    Private Sub PrintOldPurchaseBillOfSupply(purchaseId As Long, invoiceNo As String)
        Try
            Dim headerData As New OldPurchaseHeaderData()
            Dim rowsList As New List(Of OldPurchaseRowData)()
            Dim ds As DataSet = DBHelper.ExecutePurchaseReportsDataSet("OLD_PURCHASE_PRINT",
                New Dictionary(Of String, Object) From {{"PurchaseId", purchaseId}, {"InvoiceNo", invoiceNo}})
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim row As DataRow = ds.Tables(0).Rows(0)
                headerData.CustomerName = If(IsDBNull(row("CustomerName")), "CUSTOMER", row("CustomerName").ToString())
                ' Null, empty and whitespace names all print as CUSTOMER.
                If String.IsNullOrWhiteSpace(headerData.CustomerName) Then headerData.CustomerName = "CUSTOMER"
                headerData.Address1 = If(row.Table.Columns.Contains("Address1") AndAlso Not IsDBNull(row("Address1")), row("Address1").ToString(), "")
                headerData.Address2 = If(row.Table.Columns.Contains("Address2") AndAlso Not IsDBNull(row("Address2")), row("Address2").ToString(), "")
                ' A missing state prints as the fixed state name shown here.
                headerData.State = If(row.Table.Columns.Contains("State") AndAlso Not IsDBNull(row("State")), row("State").ToString(), "KERALA")
                headerData.Mobile = If(row.Table.Columns.Contains("Mobile") AndAlso Not IsDBNull(row("Mobile")), row("Mobile").ToString(), "")
                ' Without a BillNo column, the invoice number passed in is used. The same value
                ' also names the PDF file.
                headerData.BillNo = If(row.Table.Columns.Contains("BillNo") AndAlso Not IsDBNull(row("BillNo")), row("BillNo").ToString(), invoiceNo)
                Dim billDtStr As String = If(Not IsDBNull(row("BillDate")), row("BillDate").ToString(), "")
                Dim billDt As DateTime
                ' The date is parsed from its string form under the current culture. An
                ' unparseable or null date prints as today.
                If DateTime.TryParse(billDtStr, billDt) Then
                    headerData.BillDate = billDt.ToString("dd-MM-yyyy")
                Else
                    headerData.BillDate = DateTime.Today.ToString("dd-MM-yyyy")
                End If
                headerData.TotalAmount = If(row.Table.Columns.Contains("TotalAmount") AndAlso Not IsDBNull(row("TotalAmount")), Convert.ToDecimal(row("TotalAmount")), 0D)
                ' Net falls back to TotalAmount, which itself defaults to 0.
                headerData.NetAmount = If(row.Table.Columns.Contains("NetAmount") AndAlso Not IsDBNull(row("NetAmount")), Convert.ToDecimal(row("NetAmount")), headerData.TotalAmount)
                ' The branch is fixed at 1 for every old-purchase print, whatever branch the
                ' purchase belongs to.
                headerData.BranchId = 1
            End If
            If ds IsNot Nothing AndAlso ds.Tables.Count > 1 Then
                ' Serial numbers start at 1 and follow the row order returned by the query.
                Dim slNo As Integer = 1
                For Each item As DataRow In ds.Tables(1).Rows
                    ' Null, empty and whitespace item names print as OLD GOLD. Every item column
                    ' is optional and defaults to 0 or "".
                    Dim itemName As String = If(item.Table.Columns.Contains("ItemName") AndAlso Not IsDBNull(item("ItemName")), item("ItemName").ToString(), "OLD GOLD")
                    If String.IsNullOrWhiteSpace(itemName) Then itemName = "OLD GOLD"
                    Dim r As New OldPurchaseRowData()
                    r.SlNo = slNo
                    r.ItemName = itemName
                    r.Grwt = If(item.Table.Columns.Contains("Grwt") AndAlso Not IsDBNull(item("Grwt")), Convert.ToDecimal(item("Grwt")), 0D)
                    r.Stwt = If(item.Table.Columns.Contains("Stwt") AndAlso Not IsDBNull(item("Stwt")), Convert.ToDecimal(item("Stwt")), 0D)
                    r.Dipwt = If(item.Table.Columns.Contains("Dipwt") AndAlso Not IsDBNull(item("Dipwt")), Convert.ToDecimal(item("Dipwt")), 0D)
                    r.Ntwt = If(item.Table.Columns.Contains("Ntwt") AndAlso Not IsDBNull(item("Ntwt")), Convert.ToDecimal(item("Ntwt")), 0D)
                    r.Purity = If(item.Table.Columns.Contains("Purity") AndAlso Not IsDBNull(item("Purity")), item("Purity").ToString(), "")
                    r.XrfValue = If(item.Table.Columns.Contains("XrfValue") AndAlso Not IsDBNull(item("XrfValue")), Convert.ToDecimal(item("XrfValue")), 0D)
                    r.Rate = If(item.Table.Columns.Contains("Rate") AndAlso Not IsDBNull(item("Rate")), Convert.ToDecimal(item("Rate")), 0D)
                    r.Schg = If(item.Table.Columns.Contains("Schg") AndAlso Not IsDBNull(item("Schg")), Convert.ToDecimal(item("Schg")), 0D)
                    r.Dchg = If(item.Table.Columns.Contains("Dchg") AndAlso Not IsDBNull(item("Dchg")), Convert.ToDecimal(item("Dchg")), 0D)
                    r.Amount = If(item.Table.Columns.Contains("Amount") AndAlso Not IsDBNull(item("Amount")), Convert.ToDecimal(item("Amount")), 0D)
                    rowsList.Add(r)
                    slNo += 1
                Next
            End If
            ' Old-purchase PDFs go into an Invoices folder under the base directory. As with
            ' vouchers, a reprint with the same bill number overwrites the earlier file.
            Dim updatesDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Invoices")
            If Not Directory.Exists(updatesDir) Then Directory.CreateDirectory(updatesDir)
            Dim pdfPath As String = Path.Combine(updatesDir, $"OldPurchaseInvoice_{headerData.BillNo.Replace("/", "_")}.pdf")
            Selnelio_BillSpy_Tmpl.GenerateInvoice(pdfPath, headerData, rowsList)
            PrinterSettingsManager.PrintPdfDocument(pdfPath)
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error generating Old Purchase Bill of Supply PDF: " & ex.Message, MsgBoxStyle.Critical, "Print Error")
        End Try
    End Sub

    ''' <summary>
    ''' Takes a DataRowView or an ID. Unconvertible parameters and non-positive IDs return without
    ''' any prompt.
    ''' </summary>
    Private Sub DeletePurchaseAction(parameter As Object)
        If parameter Is Nothing Then Return
        Dim purchaseId As Long = 0
        Try
            If TypeOf parameter Is DataRowView Then
                purchaseId = Convert.ToInt64(CType(parameter, DataRowView)("PurchaseId"))
            Else
                purchaseId = Convert.ToInt64(parameter)
            End If
        Catch ex As Exception
            Return
        End Try

        If purchaseId <= 0 Then Return

        Try
            ' Trigger CAPTCHA-protected delete confirmation dialog
            If DeleteCaptchaWindow.ConfirmDelete($"Purchase Invoice (ID: {purchaseId})") Then
                Dim dtResult As DataTable = DBHelper.ExecutePurchaseReports("PURCHASE_DELETE",
                    New Dictionary(Of String, Object) From {{"PurchaseId", purchaseId}})

                ' The first result row carries Status and Message. Only an exact SUCCESS triggers
                ' a reload; any other status is shown as a restriction. An empty or Nothing result
                ' shows nothing at all.
                If dtResult IsNot Nothing AndAlso dtResult.Rows.Count > 0 Then
                    Dim status As String = Convert.ToString(dtResult.Rows(0)("Status"))
                    Dim msg As String = Convert.ToString(dtResult.Rows(0)("Message"))

                    If status = "SUCCESS" Then
                        MessageBoxHelper.MsgBox(msg, MsgBoxStyle.Information, "Deleted")
                        LoadPurchases()
                    Else
                        MessageBoxHelper.MsgBox(msg, MsgBoxStyle.Exclamation, "Delete Restricted")
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error deleting purchase invoice: " & ex.Message, MsgBoxStyle.Critical, "Delete Error")
        End Try
    End Sub

End Class

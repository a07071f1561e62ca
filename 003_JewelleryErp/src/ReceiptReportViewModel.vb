' Drives a receipt report screen: it builds a supplier filter list, queries receipts for a date
' range and supplier, and exposes the rows and their column totals to the view. The constructor
' loads suppliers before receipts so that LoadReceipts can resolve a typed name against the list.
' SelectedSupplier, SupplierSearchText and SelectedCustomerCode share one code field, and their
' setters keep it in step. LoadReceipts reads all three to filter by account code, by name text,
' or not at all. Date changes, search, reset and delete each rerun LoadReceipts, and the edit
' command reloads when control returns from the editor.
Imports System.Collections.Generic
Imports System.Data
Imports System.Windows
Imports GarsaVia

''' <summary>
''' The date range fields (FromDate, ToDate, QuickDateFilter) and the change hooks overridden below
''' are inherited from ReportViewModelBase.
''' </summary>
Public Class ReceiptReportViewModel
    Inherits ReportViewModelBase

    ' --- Filter Section ---
    Private _suppliersList As List(Of SupplierItem)
    ''' <summary>
    ''' When LoadCustomers fills this list, entry 0 is the placeholder item, which has an empty
    ''' AcCode.
    ''' </summary>
    Public Property SuppliersList As List(Of SupplierItem)
        Get
            Return _suppliersList
        End Get
        Set(ByVal value As List(Of SupplierItem))
            SetProperty(_suppliersList, value, "SuppliersList")
        End Set
    End Property

    ''' <summary>
    ''' Alias over the same backing field as SuppliersList. Setting it goes through SuppliersList,
    ''' so the change is raised under "SuppliersList", not "CustomersList".
    ''' </summary>
    Public Property CustomersList As List(Of SupplierItem)
        Get
            Return _suppliersList
        End Get
        Set(ByVal value As List(Of SupplierItem))
            SuppliersList = value
        End Set
    End Property

    Private _selectedSupplier As SupplierItem
    Public Property SelectedSupplier As SupplierItem
        Get
            Return _selectedSupplier
        End Get
        Set(ByVal value As SupplierItem)
            ' When SetProperty returns True, the shared code field is written directly, bypassing
            ' its own setter, and its change is raised by hand. A null selection sets the code to
            ' "".
            If SetProperty(_selectedSupplier, value, "SelectedSupplier") Then
                If value IsNot Nothing Then
                    _selectedCustomerCode = value.AcCode
                Else
                    _selectedCustomerCode = ""
                End If
                OnPropertyChanged("SelectedCustomerCode")
            End If
        End Set
    End Property

    Private _supplierSearchText As String = ""
    Public Property SupplierSearchText As String
        Get
            Return _supplierSearchText
        End Get
        Set(ByVal value As String)
            ' Blank text clears both the selection and the code. The placeholder text clears only
            ' the code and keeps the current selection. Any other text leaves both untouched, so a
            ' typed name is resolved later by LoadReceipts.
            If SetProperty(_supplierSearchText, value, "SupplierSearchText") Then
                If String.IsNullOrWhiteSpace(value) Then
                    _selectedSupplier = Nothing
                    _selectedCustomerCode = ""
                    OnPropertyChanged("SelectedSupplier")
                    OnPropertyChanged("SelectedCustomerCode")
                ElseIf value = "-- ALL SUPPLIERS --" Then
                    ' Placeholder — no filter
                    _selectedCustomerCode = ""
                    OnPropertyChanged("SelectedCustomerCode")
                End If
            End If
        End Set
    End Property

    Private _selectedCustomerCode As String = ""
    ''' <summary>
    ''' LoadReceipts uses this code only when SelectedSupplier is null.
    ''' </summary>
    Public Property SelectedCustomerCode As String
        Get
            Return _selectedCustomerCode
        End Get
        Set(ByVal value As String)
            SetProperty(_selectedCustomerCode, value, "SelectedCustomerCode")
        End Set
    End Property

    ' --- List ---
    Private _receiptsList As DataView
    Public Property ReceiptsList As DataView
        Get
            Return _receiptsList
        End Get
        Set(ByVal value As DataView)
            SetProperty(_receiptsList, value, "ReceiptsList")
        End Set
    End Property

    ' --- Totals (filter-based, not viewport) ---
    Private _totalCount As Integer = 0
    ''' <summary>
    ''' These totals are summed over every row LoadReceipts gets back from the query, whatever the
    ''' grid scrolls or filters.
    ''' </summary>
    Public Property TotalCount As Integer
        Get
            Return _totalCount
        End Get
        Set(ByVal value As Integer)
            SetProperty(_totalCount, value, "TotalCount")
        End Set
    End Property

    Private _totalGrossWt As Decimal = 0
    Public Property TotalGrossWt As Decimal
        Get
            Return _totalGrossWt
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_totalGrossWt, value, "TotalGrossWt")
        End Set
    End Property

    Private _totalNetWt As Decimal = 0
    Public Property TotalNetWt As Decimal
        Get
            Return _totalNetWt
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_totalNetWt, value, "TotalNetWt")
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

    ' --- Commands ---
    Public Property SearchCommand As RelayCommand
    Public Property ResetCommand As RelayCommand
    Public Property PrintVoucherCommand As RelayCommand
    Public Property EditReceiptCommand As RelayCommand
    Public Property DeleteReceiptCommand As RelayCommand

    ''' <summary>
    ''' LoadCustomers must run before LoadReceipts, because the name lookup in LoadReceipts searches
    ''' SuppliersList.
    ''' </summary>
    Public Sub New()
        SearchCommand = New RelayCommand(AddressOf LoadReceipts, Nothing)
        ResetCommand = New RelayCommand(AddressOf ResetFilters, Nothing)
        PrintVoucherCommand = New RelayCommand(AddressOf PrintReceiptAction, Nothing)
        EditReceiptCommand = New RelayCommand(AddressOf EditReceiptAction, Nothing)
        DeleteReceiptCommand = New RelayCommand(AddressOf DeleteReceiptAction, Nothing)

        LoadCustomers()
        LoadReceipts()
    End Sub

    ''' <summary>
    ''' Builds the supplier list with the placeholder first, reading DataCache and falling back to
    ''' the GET_SUPPLIERS query. An exception is shown in a message box and leaves the previous list
    ''' and selection as they were.
    ''' </summary>
    Private Sub LoadCustomers()
        Try
            Dim list As New List(Of SupplierItem)
            ' Add "All Suppliers" placeholder
            list.Add(New SupplierItem("", Nothing, "-- ALL SUPPLIERS --", "", "", "", "", "", "", "", "", "", "", "", 0, 0, ""))

            ' Source from DataCache
            Dim suppliersTable As DataTable = DataCache.SuppliersTable

            ' Fallback: if the cache is not loaded, query the DB
            If suppliersTable Is Nothing Then
                suppliersTable = DBHelper.ExecuteGeneralQueries("GET_SUPPLIERS", Nothing)
            End If

            If suppliersTable IsNot Nothing Then
                For Each row As DataRow In suppliersTable.Rows
                    ' Each column is read only when the table has it and the value is not DBNull.
                    ' A missing column therefore gives "" (or Nothing for BranchId) instead of
                    ' throwing.
                    Dim name As String = If(suppliersTable.Columns.Contains("AcName") AndAlso Not IsDBNull(row("AcName")), Convert.ToString(row("AcName")), "")
                    Dim ledgerType As String = If(suppliersTable.Columns.Contains("LedgerType") AndAlso Not IsDBNull(row("LedgerType")), row("LedgerType").ToString().Trim().ToUpper(), "")

                    ' Exclude cash ledgers and non-supplier ledgers
                    If String.IsNullOrWhiteSpace(name) OrElse name.ToUpper().Contains("CASH") Then Continue For
                    ' Besides blank names, a row is dropped when its name contains "CASH" in any
                    ' case (e.g. "Petty Cash"), or when it has a non-null LedgerType other than
                    ' SUPPLIER after trimming and upper-casing. Rows with no LedgerType column or
                    ' a null LedgerType are kept.
                    If suppliersTable.Columns.Contains("LedgerType") AndAlso Not IsDBNull(row("LedgerType")) AndAlso ledgerType <> "SUPPLIER" Then Continue For

                    Dim acCode As String = If(suppliersTable.Columns.Contains("AcCode") AndAlso Not IsDBNull(row("AcCode")), Convert.ToString(row("AcCode")), "")
                    Dim branchId As Integer? = If(suppliersTable.Columns.Contains("BranchId") AndAlso Not IsDBNull(row("BranchId")), Convert.ToInt32(row("BranchId")), CType(Nothing, Integer?))
                    Dim email As String = If(suppliersTable.Columns.Contains("Email") AndAlso Not IsDBNull(row("Email")), Convert.ToString(row("Email")), "")
                    Dim mobile As String = If(suppliersTable.Columns.Contains("Mobile") AndAlso Not IsDBNull(row("Mobile")), Convert.ToString(row("Mobile")), "")
                    Dim gstin As String = If(suppliersTable.Columns.Contains("GSTIN") AndAlso Not IsDBNull(row("GSTIN")), Convert.ToString(row("GSTIN")), "")

                    list.Add(New SupplierItem(acCode, branchId, name, email, mobile, gstin, "", "", "", "", "", "", "", "", 0, 0, ""))
                Next
            End If

            ' Selecting entry 0 and then setting the placeholder text leaves the code empty, which
            ' LoadReceipts treats as no supplier filter.
            SuppliersList = list
            SelectedSupplier = list.FirstOrDefault()
            SupplierSearchText = "-- ALL SUPPLIERS --"

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading suppliers: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the supplier filter, runs the RECEIPT_REPORT query, fills the display tax columns
    ''' and the totals, then publishes the rows. An exception during the query or the summing goes
    ''' to a message box before any total or the list is reassigned, so the previous results stay on
    ''' screen.
    ''' </summary>
    Public Sub LoadReceipts()
        Try
            ' A selected supplier's AcCode takes precedence over SelectedCustomerCode and over any
            ' typed name. The placeholder entry has an empty AcCode, so selecting it yields no
            ' code.
            Dim supplierCode As String = If(SelectedSupplier IsNot Nothing, SelectedSupplier.AcCode, SelectedCustomerCode)
            Dim supplierName As String = If(SupplierSearchText, "").Trim()

            ' Strip placeholder
            If supplierName = "-- ALL SUPPLIERS --" Then supplierName = ""

            ' If no code selected but a name is typed, look up the supplier by name
            If String.IsNullOrEmpty(supplierCode) AndAlso Not String.IsNullOrEmpty(supplierName) Then
                ' Case-insensitive containment, first hit in list order. Entries with an empty
                ' AcCode, including the placeholder, are skipped. An exact name later in the list
                ' beats an earlier partial one.
                Dim supplier = If(SuppliersList?.FirstOrDefault(Function(s) s.AcCode <> "" AndAlso s.Name.Equals(supplierName, StringComparison.OrdinalIgnoreCase)), SuppliersList?.FirstOrDefault(Function(s) s.AcCode <> "" AndAlso s.Name.IndexOf(supplierName, StringComparison.OrdinalIgnoreCase) >= 0))
                ' Example: the typed text "gold" matches no name exactly, but "Gold Traders" with
                ' code S01 contains it, so the code becomes S01. With no match, the code stays
                ' empty and the text is sent as a search instead.
                If supplier IsNot Nothing Then
                    supplierCode = supplier.AcCode
                End If
            End If

            ' Build name filter param
            Dim paramName As String = If(String.IsNullOrEmpty(supplierCode), supplierName, "")

            ' At most one of CustomerId and CustomerSearch is non-empty. A resolved code is sent
            ' with an empty search; otherwise the trimmed text is sent. For example, "gold" with
            ' no matching supplier gives CustomerId "" and CustomerSearch "gold". Both empty means
            ' no supplier filter.
            Dim args = New With {
                .OpMode = "RECEIPT_REPORT",
                .FromDate = FromDate.ToString("yyyy-MM-dd"),
                .ToDate = ToDate.ToString("yyyy-MM-dd"),
                .CustomerId = If(String.IsNullOrEmpty(supplierCode), "", supplierCode),
                .CustomerSearch = If(String.IsNullOrEmpty(paramName), "", paramName)}

            Dim dt As DataTable = DBHelper.ExecutePurchaseReports("RECEIPT_REPORT", CObj(args))

            ' A null result becomes an empty table, so the grid clears and every total becomes 0.
            If dt Is Nothing Then dt = New DataTable()

            ' Ensure display columns exist
            If Not dt.Columns.Contains("DisplayCGST") Then dt.Columns.Add("DisplayCGST", GetType(Decimal))
            ' The display tax columns are added as Decimal only when the query did not return
            ' them, so the loop below can always write to them.
            If Not dt.Columns.Contains("DisplaySGST") Then dt.Columns.Add("DisplaySGST", GetType(Decimal))
            If Not dt.Columns.Contains("DisplayIGST") Then dt.Columns.Add("DisplayIGST", GetType(Decimal))

            ' Calculate totals
            Dim totalGross As Decimal = 0
            Dim totalNet As Decimal = 0
            Dim totalTaxable As Decimal = 0
            Dim totalCgst As Decimal = 0
            Dim totalSgst As Decimal = 0
            Dim totalIgst As Decimal = 0
            Dim totalAmount As Decimal = 0

            For Each row As DataRow In dt.Rows
                ' Each source column must exist in the result. If one is missing, the row lookup
                ' throws and the catch reports it before any total is assigned. DBNull values
                ' count as 0.
                Dim grossRaw As Decimal = If(IsDBNull(row("TotalGrossWt")), 0.00D, Convert.ToDecimal(row("TotalGrossWt")))
                Dim netRaw As Decimal = If(IsDBNull(row("TotalNetWt")), 0.00D, Convert.ToDecimal(row("TotalNetWt")))
                Dim taxableRaw As Decimal = If(IsDBNull(row("TaxableValue")), 0.00D, Convert.ToDecimal(row("TaxableValue")))
                Dim cgstRaw As Decimal = If(IsDBNull(row("CGSTAmount")), 0.00D, Convert.ToDecimal(row("CGSTAmount")))
                Dim sgstRaw As Decimal = If(IsDBNull(row("SGSTAmount")), 0.00D, Convert.ToDecimal(row("SGSTAmount")))
                Dim igstRaw As Decimal = If(IsDBNull(row("IGSTAmount")), 0.00D, Convert.ToDecimal(row("IGSTAmount")))
                Dim amountRaw As Decimal = If(IsDBNull(row("TotalAmount")), 0.00D, Convert.ToDecimal(row("TotalAmount")))

                ' The copied amounts have already had DBNull turned into 0, so the display columns
                ' never hold DBNull.
                row("DisplayCGST") = cgstRaw
                row("DisplaySGST") = sgstRaw
                row("DisplayIGST") = igstRaw

                totalGross += grossRaw
                totalNet += netRaw
                totalTaxable += taxableRaw
                totalCgst += cgstRaw
                totalSgst += sgstRaw
                totalIgst += igstRaw
                totalAmount += amountRaw
            Next

            ' Update totals
            TotalCount = dt.Rows.Count
            ' Example: two rows with TotalAmount 1000 and DBNull give TotalNetAmount 1000 and
            ' TotalCount 2.
            TotalGrossWt = totalGross
            TotalNetWt = totalNet
            TotalTaxableValue = totalTaxable
            TotalCgst = totalCgst
            TotalSgst = totalSgst
            TotalIgst = totalIgst
            TotalNetAmount = totalAmount

            ReceiptsList = dt.DefaultView
            ' Raised in addition to the setter, so listeners are notified whether or not
            ' SetProperty raised its own event for this value.
            OnPropertyChanged("ReceiptsList")

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading receipt report data: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ''' <summary>
    ''' If LoadCustomers failed, SuppliersList is null and the selection becomes Nothing, which also
    ''' clears the code. The closing LoadReceipts runs the query with every filter back at its
    ''' default.
    ''' </summary>
    Private Sub ResetFilters()
        FromDate = FinancialYearHelper.GetCurFinYearStartDate(Nothing)
        ToDate = DateTime.Today
        SelectedSupplier = SuppliersList?.FirstOrDefault()
        SelectedCustomerCode = ""
        SupplierSearchText = "-- ALL SUPPLIERS --"
        QuickDateFilter = "FIN_YEAR"
        LoadReceipts()
    End Sub

    ''' <summary>
    ''' Each date hook reruns the query, so any change to the range refreshes both the list and the
    ''' totals.
    ''' </summary>
    Protected Overrides Sub OnFromDateChanged()
        LoadReceipts()
    End Sub

    Protected Overrides Sub OnToDateChanged()
        LoadReceipts()
    End Sub

    Protected Overrides Sub OnQuickDateApplied()
        LoadReceipts()
    End Sub

    ''' <summary>
    ''' Acts only on a DataRowView passed from the grid; anything else returns silently. Shows an
    ''' information message naming the receipt, with empty quotes when ReceiptNo is DBNull.
    ''' </summary>
    Private Sub PrintReceiptAction(ByVal parameter As Object)
        If parameter Is Nothing Then Return

        Dim row As DataRowView = Nothing
        Try
            row = TryCast(parameter, DataRowView)
        Catch ex As Exception
            Return
        End Try

        If row Is Nothing Then Return

        Dim receiptNo As String = If(IsDBNull(row("ReceiptNo")), "", row("ReceiptNo").ToString())
        Dim formatted As String = String.Format("Receipt Voucher '{0}' print requested.", receiptNo)
        MessageBoxHelper.MsgBox(formatted, MsgBoxStyle.Information, "Print")
    End Sub

    ''' <summary>
    ''' Opens the receipt entry screen for the clicked row, then loads that receipt into it.
    ''' </summary>
    Private Sub EditReceiptAction(ByVal parameter As Object)
        If parameter Is Nothing Then Return

        Dim row As DataRowView = Nothing
        Try
            row = TryCast(parameter, DataRowView)
        Catch ex As Exception
            Return
        End Try

        If row Is Nothing Then Return

        Dim receiptId As Long = Convert.ToInt64(row("ReceiptID"))

        Try
            ' Expects the main window's DataContext to be a MainViewModel; any other type makes
            ' CType throw, and the catch shows the edit error.
            Dim mainVm As MainViewModel = CType(CType(Application.Current.MainWindow, FrameworkElement).DataContext, MainViewModel)
            Dim editVm As New ReceiptEntryViewModel()
            ' On return, this report becomes the current view again and reloads, so changes saved
            ' in the editor appear in the list and totals.
            editVm.ReturnToReportAction = Sub()
                                              mainVm.CurrentViewModel = Me
                                              Me.LoadReceipts()
                                          End Sub
            mainVm.NavigateTo(editVm, Nothing)
            ' Queued at Background priority, so the load runs only after the dispatcher has
            ' finished higher-priority work such as laying out the newly shown editor.
            Application.Current.Dispatcher.BeginInvoke(Sub() editVm.LoadTransactionForEdit(receiptId), System.Windows.Threading.DispatcherPriority.Background)
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading receipt details for edit: " & ex.Message, MsgBoxStyle.Critical, "Edit Error")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the clicked receipt after confirmation, reports the result and reloads the report.
    ''' </summary>
    Private Sub DeleteReceiptAction(ByVal parameter As Object)
        If parameter Is Nothing Then Return

        Dim row As DataRowView = Nothing
        Try
            row = TryCast(parameter, DataRowView)
        Catch ex As Exception
            Return
        End Try

        If row Is Nothing Then Return

        Dim receiptId As Long = Convert.ToInt64(row("ReceiptID"))
        ' When ReceiptNo is DBNull, the numeric ReceiptID is used as the name in the prompts.
        Dim receiptNo As String = If(IsDBNull(row("ReceiptNo")), receiptId.ToString(), row("ReceiptNo").ToString())

        Try
            Dim confirm As MsgBoxResult = MessageBoxHelper.MsgBox(String.Format("Are you sure you want to delete Receipt Voucher '{0}'?", receiptNo), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete")
            ' Any answer other than Yes returns before the database is touched.
            If confirm <> MsgBoxResult.Yes Then Return

            Dim resultTable As DataTable = DBHelper.ExecutePurchaseReports("RECEIPT_DELETE", CObj(New With {.ReceiptId = receiptId}))

            Dim message = String.Format("Receipt Voucher '{0}' deleted successfully.", receiptNo)
            ' A Message column in the first result row replaces the default success text.
            If resultTable IsNot Nothing AndAlso resultTable.Rows.Count > 0 AndAlso resultTable.Columns.Contains("Message") Then
                message = resultTable.Rows(0)("Message").ToString()
            End If

            MessageBoxHelper.MsgBox(message, MsgBoxStyle.Information, "Deleted")
            ' Reloading removes the deleted row and recomputes every total from the fresh query.
            LoadReceipts()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error deleting receipt voucher: " & ex.Message, MsgBoxStyle.Critical, "Delete Error")
        End Try
    End Sub

End Class

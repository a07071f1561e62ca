' Backs a screen that lists sales and issue documents still needing e-invoice or e-waybill
' details, lets the user enter those details by hand, exports chosen rows as JSON or CSV, and
' imports a response file that writes the returned numbers back to the database. LoadData reads
' both document tables into _allItems. Each change of tab or search text runs ApplyFilter, which
' rebuilds GridItems from that list. Selection and exports work on GridItems, while the sequence
' checks look at _allItems. Before an E-INVOICE row is saved or exported, GetEarlierPendingBill
' and the bulk gap scans refuse the action when an earlier bill still has no IRN. A successful
' save, or an import that updates at least one row, ends with LoadData, so the grid is rebuilt
' from the database.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports Microsoft.Win32
Imports GarsaVia

Partial Public Class ManualEInvoiceViewModel
    Inherits ViewModelBase

    ' Raw dataset rows
    Private _allItems As New List(Of ManualEInvoiceItem)

    ''' <summary>
    ''' The tab is held as its display text. ApplyFilter compares it with literal strings, so this
    ''' default and the strings set by the tab commands must match those literals exactly; any other
    ''' value falls through to the show-everything branch.
    ''' </summary>
    Private _selectedTab As String = "Pending E-Invoice (Sales)"
    Public Property SelectedTab As String
        Get
            Return _selectedTab
        End Get
        Set(value As String)
            If SetProperty(_selectedTab, value, "SelectedTab") Then
                ApplyFilter()
            End If
        End Set
    End Property

    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' The search is layered on the current tab's filter, so changing the text re-runs the
            ' whole tab filter and sort as well.
            If SetProperty(_searchText, value, "SearchText") Then
                ApplyFilter()
            End If
        End Set
    End Property

    Private _isLoading As Boolean = False
    Public Property IsLoading As Boolean
        Get
            Return _isLoading
        End Get
        Set(value As Boolean)
            SetProperty(_isLoading, value, "IsLoading")
        End Set
    End Property

    Private _isSelectAll As Boolean = False
    Public Property IsSelectAll As Boolean
        Get
            Return _isSelectAll
        End Get
        Set(value As Boolean)
            ' Only rows now in GridItems are changed; rows hidden by the tab or search keep their
            ' flag. GridItems holds the same objects as _allItems, so a row's IsSelected survives
            ' a filter change and shows again when the row comes back.
            If SetProperty(_isSelectAll, value, "IsSelectAll") Then
                For Each item In GridItems
                    item.IsSelected = value
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' ApplyFilter replaces this with a new collection rather than clearing and refilling it, so
    ''' the setter's change notification is what brings the new rows to the grid.
    ''' </summary>
    Private _gridItems As New ObservableCollection(Of ManualEInvoiceItem)
    Public Property GridItems As ObservableCollection(Of ManualEInvoiceItem)
        Get
            Return _gridItems
        End Get
        Set(value As ObservableCollection(Of ManualEInvoiceItem))
            SetProperty(_gridItems, value, "GridItems")
        End Set
    End Property

    ' Modal binding fields
    Private _isManualModalOpen As Boolean = False
    Public Property IsManualModalOpen As Boolean
        Get
            Return _isManualModalOpen
        End Get
        Set(value As Boolean)
            SetProperty(_isManualModalOpen, value, "IsManualModalOpen")
        End Set
    End Property

    ''' <summary>
    ''' The row being edited in the modal. The Modal properties below hold copies of its values, so
    ''' typing in the modal does not touch the row until SaveManualModal writes them back.
    ''' </summary>
    Private _editingItem As ManualEInvoiceItem = Nothing
    Public Property EditingItem As ManualEInvoiceItem
        Get
            Return _editingItem
        End Get
        Set(value As ManualEInvoiceItem)
            SetProperty(_editingItem, value, "EditingItem")
        End Set
    End Property

    ''' <summary>
    ''' Filled from the row for display only; SaveManualModal does not send it, so editing it has no
    ''' effect on the database.
    ''' </summary>
    Private _modalBillNo As String = ""
    Public Property ModalBillNo As String
        Get
            Return _modalBillNo
        End Get
        Set(value As String)
            SetProperty(_modalBillNo, value, "ModalBillNo")
        End Set
    End Property

    Private _modalIrn As String = ""
    Public Property ModalIrn As String
        Get
            Return _modalIrn
        End Get
        Set(value As String)
            SetProperty(_modalIrn, value, "ModalIrn")
        End Set
    End Property

    Private _modalAckNo As String = ""
    Public Property ModalAckNo As String
        Get
            Return _modalAckNo
        End Get
        Set(value As String)
            SetProperty(_modalAckNo, value, "ModalAckNo")
        End Set
    End Property

    ''' <summary>
    ''' Dates are kept as text and sent without parsing; SaveManualModal sends a null or blank entry
    ''' as an empty string.
    ''' </summary>
    Private _modalAckDate As String = ""
    Public Property ModalAckDate As String
        Get
            Return _modalAckDate
        End Get
        Set(value As String)
            SetProperty(_modalAckDate, value, "ModalAckDate")
        End Set
    End Property

    Private _modalEwayBillNo As String = ""
    Public Property ModalEwayBillNo As String
        Get
            Return _modalEwayBillNo
        End Get
        Set(value As String)
            SetProperty(_modalEwayBillNo, value, "ModalEwayBillNo")
        End Set
    End Property

    Private _modalEwayBillDate As String = ""
    Public Property ModalEwayBillDate As String
        Get
            Return _modalEwayBillDate
        End Get
        Set(value As String)
            SetProperty(_modalEwayBillDate, value, "ModalEwayBillDate")
        End Set
    End Property

    Private _modalQrCode As String = ""
    Public Property ModalQrCode As String
        Get
            Return _modalQrCode
        End Get
        Set(value As String)
            SetProperty(_modalQrCode, value, "ModalQrCode")
        End Set
    End Property

    ' Commands
    Public Property RefreshCommand As RelayCommand
    Public Property SelectSalesTabCommand As RelayCommand
    Public Property SelectIssueTabCommand As RelayCommand
    Public Property SelectCompletedTabCommand As RelayCommand
    Public Property SelectAllTabCommand As RelayCommand
    Public Property ExportSelectedJsonCommand As RelayCommand
    Public Property ExportSelectedExcelCommand As RelayCommand
    Public Property ImportResponseCommand As RelayCommand
    Public Property OpenManualModalCommand As RelayCommand
    Public Property SaveManualModalCommand As RelayCommand
    Public Property CloseManualModalCommand As RelayCommand
    Public Property ExportSingleJsonCommand As RelayCommand

    Public Sub New()
        ' Refresh replaces every item object, so selections made on the old objects do not carry
        ' over.
        RefreshCommand = New RelayCommand(Sub() LoadData(), Nothing)

        ' Each tab command only sets SelectedTab; the property setter does the filtering.
        SelectSalesTabCommand = New RelayCommand(Sub() SelectedTab = "Pending E-Invoice (Sales)", Nothing)
        SelectIssueTabCommand = New RelayCommand(Sub() SelectedTab = "Pending E-Waybill (Issue)", Nothing)
        SelectCompletedTabCommand = New RelayCommand(Sub() SelectedTab = "Completed Documents", Nothing)
        SelectAllTabCommand = New RelayCommand(Sub() SelectedTab = "All", Nothing)

        ExportSelectedJsonCommand = New RelayCommand(Sub() ExportBulkJson(), Nothing)
        ExportSelectedExcelCommand = New RelayCommand(Sub() ExportBulkExcel(), Nothing)
        ImportResponseCommand = New RelayCommand(Sub() ImportResponseFile(), Nothing)

        ' The command parameter is expected to be the grid row; TryCast turns anything else into
        ' Nothing, which OpenManualModal and ExportSingleItemJson ignore.
        OpenManualModalCommand = New RelayCommand(Sub(param) OpenManualModal(TryCast(param, ManualEInvoiceItem)), Nothing)
        SaveManualModalCommand = New RelayCommand(Sub() SaveManualModal(), Nothing)
        ' Closing only hides the modal; EditingItem and the Modal values stay as they were until
        ' the next OpenManualModal overwrites them.
        CloseManualModalCommand = New RelayCommand(Sub() IsManualModalOpen = False, Nothing)
        ExportSingleJsonCommand = New RelayCommand(Sub(param) ExportSingleItemJson(TryCast(param, ManualEInvoiceItem)), Nothing)

        ' Building this view model queries the database; LoadData shows its own errors in a
        ' message box, so they do not reach the caller.
        LoadData()
    End Sub

    ''' <summary>
    ''' Loads raw datasets from the database.
    ''' </summary>
    Public Sub LoadData()
        IsLoading = True
        ' The list is cleared before the query. A failed load therefore leaves only the rows added
        ' before the exception, and Finally still runs ApplyFilter to show them.
        _allItems.Clear()

        Try
            ' The LOAD_DATA result is read as sales rows in table 0 and issue rows in table 1. A
            ' missing second table just means no E-WAYBILL rows.
            Dim ds = DBHelper.ExecuteEinvoiceDataSet("LOAD_DATA", Nothing)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Dim dtSales = ds.Tables(0)
                For Each row As DataRow In dtSales.Rows
                    ' Convert.ToInt64 and Convert.ToDecimal throw on a DBNull value, so one null
                    ' id or amount ends the rest of the load. Text columns use ToString, which
                    ' turns DBNull into an empty string.
                    Dim itm As New ManualEInvoiceItem With {
                        .Id = Convert.ToInt64(row("SalesId")),
                        .DocType = "E-INVOICE",
                        .BillNo = row("BillInvoiceNo").ToString(),
                        .TrDate = row("TrDate").ToString(),
                        .PartyName = row("PartyName").ToString(),
                        .GstNo = row("GstNo").ToString(),
                        .Grwt = Convert.ToDecimal(row("Grwt")),
                        .Ntwt = Convert.ToDecimal(row("Ntwt")),
                        .Amount = Convert.ToDecimal(row("Amount")),
                        .GstAmount = Convert.ToDecimal(row("GstAmount")),
                        .TotalValue = Convert.ToDecimal(row("TotalValue")),
                        .Status = row("Status").ToString(),
                        .Irn = row("Irn").ToString(),
                        .AckNo = row("AckNo").ToString(),
                        .AckDate = row("AckDate").ToString(),
                        .EwayBillNo = row("EwayBillNo").ToString(),
                        .EwayBillDate = row("EwayBillDate").ToString(),
                        .QrCode = row("QrCode").ToString()
                    }
                    _allItems.Add(itm)
                Next
            End If

            If ds IsNot Nothing AndAlso ds.Tables.Count > 1 Then
                Dim dtIssue = ds.Tables(1)
                For Each row As DataRow In dtIssue.Rows
                    ' Issue rows are keyed by IssueId and marked E-WAYBILL; every other field is
                    ' read from the same column names as the sales table.
                    Dim itm As New ManualEInvoiceItem With {
                        .Id = Convert.ToInt64(row("IssueId")),
                        .DocType = "E-WAYBILL",
                        .BillNo = row("BillInvoiceNo").ToString(),
                        .TrDate = row("TrDate").ToString(),
                        .PartyName = row("PartyName").ToString(),
                        .GstNo = row("GstNo").ToString(),
                        .Grwt = Convert.ToDecimal(row("Grwt")),
                        .Ntwt = Convert.ToDecimal(row("Ntwt")),
                        .Amount = Convert.ToDecimal(row("Amount")),
                        .GstAmount = Convert.ToDecimal(row("GstAmount")),
                        .TotalValue = Convert.ToDecimal(row("TotalValue")),
                        .Status = row("Status").ToString(),
                        .Irn = row("Irn").ToString(),
                        .AckNo = row("AckNo").ToString(),
                        .AckDate = row("AckDate").ToString(),
                        .EwayBillNo = row("EwayBillNo").ToString(),
                        .EwayBillDate = row("EwayBillDate").ToString(),
                        .QrCode = row("QrCode").ToString()
                    }
                    _allItems.Add(itm)
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("Failed to load records: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            IsLoading = False
            ' Running ApplyFilter in Finally refreshes GridItems on success and failure alike, and
            ' that also clears the select-all box.
            ApplyFilter()
        End Try
    End Sub

    ''' <summary>
    ''' Filters and sorts items dynamically based on current tabs and search query.
    ''' </summary>
    Private Sub ApplyFilter()
        Dim filtered = _allItems.AsEnumerable()

        ' Both pending tabs sort by transaction date, then by the number at the end of the bill
        ' number, then by Id. A TrDate that does not parse in the current culture sorts last
        ' through Date.MaxValue. Example on one date: SB/9 and SB/10 give keys 9 and 10, so SB/9
        ' comes first, where a plain string sort would put SB/10 first.
        If SelectedTab = "Pending E-Invoice (Sales)" Then
            ' A sales row counts as pending when its Status is PENDING or its Irn is blank, so a
            ' PENDING row with an IRN filled in still shows here.
            filtered = filtered.Where(Function(x) x.DocType = "E-INVOICE" AndAlso (x.Status = "PENDING" OrElse String.IsNullOrWhiteSpace(x.Irn))) _
                               .OrderBy(Function(x) If(Date.TryParse(x.TrDate, Nothing), Date.Parse(x.TrDate), Date.MaxValue)) _
                               .ThenBy(Function(x) ExtractTrailingNumber(x.BillNo)) _
                               .ThenBy(Function(x) x.Id)
        ElseIf SelectedTab = "Pending E-Waybill (Issue)" Then
            filtered = filtered.Where(Function(x) x.DocType = "E-WAYBILL" AndAlso (x.Status = "PENDING" OrElse String.IsNullOrWhiteSpace(x.EwayBillNo))) _
                               .OrderBy(Function(x) If(Date.TryParse(x.TrDate, Nothing), Date.Parse(x.TrDate), Date.MaxValue)) _
                               .ThenBy(Function(x) ExtractTrailingNumber(x.BillNo)) _
                               .ThenBy(Function(x) x.Id)
        ElseIf SelectedTab = "Completed Documents" Then
            ' Rows of either type qualify, so a row can show both here and in a pending tab. For
            ' example, an E-WAYBILL row with an IRN but no e-waybill number passes both tests.
            filtered = filtered.Where(Function(x) x.Status = "GENERATED" OrElse Not String.IsNullOrWhiteSpace(x.Irn) OrElse Not String.IsNullOrWhiteSpace(x.EwayBillNo)) _
                               .OrderByDescending(Function(x) x.Id)
        Else
            ' The All tab, and any tab text not matched above, shows every row with the newest Id
            ' first.
            filtered = filtered.OrderByDescending(Function(x) x.Id)
        End If

        ' The search runs after sorting, and Where keeps that order. Matching is a
        ' case-insensitive substring test on bill number, party name and GSTIN, using the trimmed
        ' search text.
        If Not String.IsNullOrWhiteSpace(SearchText) Then
            Dim upperSearch = SearchText.Trim().ToUpper()
            filtered = filtered.Where(Function(x) x.BillNo.ToUpper().Contains(upperSearch) OrElse
                                                  x.PartyName.ToUpper().Contains(upperSearch) OrElse
                                                  x.GstNo.ToUpper().Contains(upperSearch))
        End If

        GridItems = New ObservableCollection(Of ManualEInvoiceItem)(filtered.ToList())
        ' The field is reset directly because the setter would loop over the new rows and clear
        ' their IsSelected flags; the explicit notification then unticks the header box.
        _isSelectAll = False
        OnPropertyChanged(NameOf(IsSelectAll))
    End Sub

    ''' <summary>
    ''' Extracts trailing numeric sequence from bill number string.
    ''' </summary>
    Private Function ExtractTrailingNumber(billNo As String) As Long
        ' Only digits at the very end count, after trimming. "SB/2024/045" gives 45, while "45A",
        ' a blank value and a digit run too long for Long all give 0. Such bills therefore share
        ' key 0 and sort ahead of numbered bills on the same date.
        If String.IsNullOrWhiteSpace(billNo) Then Return 0
        Dim match = System.Text.RegularExpressions.Regex.Match(billNo.Trim(), "\d+$")
        Dim val As Long
        If match.Success AndAlso Long.TryParse(match.Value, val) Then
            Return val
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Checks if bill 'a' is earlier in the sequence than bill 'b'.
    ''' </summary>
    Private Function IsEarlier(a As ManualEInvoiceItem, b As ManualEInvoiceItem) As Boolean
        ' Nothing, or the same Id, is never earlier, so an item cannot block itself.
        If a Is Nothing OrElse b Is Nothing OrElse a.Id = b.Id Then Return False

        Dim dateA As Date, dateB As Date
        Dim hasDateA = Date.TryParse(a.TrDate, dateA)
        Dim hasDateB = Date.TryParse(b.TrDate, dateB)

        ' Dates decide only when both parse and fall on different days. Time of day is ignored
        ' here, while the sort keys elsewhere compare the full parsed value.
        If hasDateA AndAlso hasDateB AndAlso dateA.Date <> dateB.Date Then
            Return dateA.Date < dateB.Date
        End If

        Dim numA = ExtractTrailingNumber(a.BillNo)
        Dim numB = ExtractTrailingNumber(b.BillNo)
        ' Numbers decide only when both are positive and differ; otherwise Id breaks the tie.
        ' Example on the same day: SB/7 (Id 50) and SB/7A (Id 20) give 7 and 0, so Id makes SB/7A
        ' the earlier one.
        If numA > 0 AndAlso numB > 0 AndAlso numA <> numB Then
            Return numA < numB
        End If

        Return a.Id < b.Id
    End Function

    ''' <summary>
    ''' Scans current dataset items to verify sequence compliance (no pending missing invoices).
    ''' </summary>
    Private Function GetEarlierPendingBill(item As ManualEInvoiceItem) As String
        ' Returns the bill number of the earliest unfinished E-INVOICE before item, or an empty
        ' string when there is none. Stage 1 treats a row as unfinished when its Irn is blank and
        ' its Status is neither GENERATED nor CANCELLED. That is narrower than the pending-tab
        ' test. The earliest match is picked with the same keys the grid sorts by.
        If item Is Nothing Then Return ""

        ' Stage 1: Check pending items already loaded in current ViewModel dataset
        Dim earliestPending = _allItems.Where(Function(x) x.DocType = "E-INVOICE" AndAlso
                                                         x.Id <> item.Id AndAlso
                                                         x.Status <> "GENERATED" AndAlso
                                                         x.Status <> "CANCELLED" AndAlso
                                                         String.IsNullOrWhiteSpace(x.Irn) AndAlso
                                                         Me.IsEarlier(x, item)) _
                                       .OrderBy(Function(x) If(Date.TryParse(x.TrDate, Nothing), Date.Parse(x.TrDate), Date.MaxValue)) _
                                       .ThenBy(Function(x) ExtractTrailingNumber(x.BillNo)) _
                                       .ThenBy(Function(x) x.Id) _
                                       .FirstOrDefault()

        ' A loaded match answers without a database call; the database is asked only when no
        ' loaded row is earlier.
        If earliestPending IsNot Nothing Then Return earliestPending.BillNo

        ' Stage 2: Ask the database directly (catches out-of-view pending bills outside filter range)
        Try
            ' The id is sent as SalesId, so this check applies only to E-INVOICE rows. A
            ' failure here is thrown on, so the export or save stops.
            Dim dt As DataTable = DBHelper.ExecuteEinvoice("CHECK_EINVOICE_SEQUENCE", New With {.SalesId = item.Id})
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row = dt.Rows(0)
                ' Only a first row with Status ERROR blocks. Any other status, or no rows, means
                ' the sequence is in order.
                If row("Status").ToString() = "ERROR" Then
                    Return row("PendingBillNo").ToString()
                End If
            End If
        Catch ex As Exception
            Throw
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Opens the manual modal to enter e-Invoice / e-Waybill numbers manually.
    ''' </summary>
    Private Sub OpenManualModal(item As ManualEInvoiceItem)
        ' Values are copied rather than bound to the row, so closing the modal without saving
        ' leaves the row as it was.
        If item Is Nothing Then Return
        EditingItem = item
        ModalBillNo = item.BillNo
        ModalIrn = item.Irn
        ModalAckNo = item.AckNo
        ModalAckDate = item.AckDate
        ModalEwayBillNo = item.EwayBillNo
        ModalEwayBillDate = item.EwayBillDate
        ModalQrCode = item.QrCode
        IsManualModalOpen = True
    End Sub

    ''' <summary>
    ''' Saves manually entered e-Invoice / e-Waybill metadata directly to database.
    ''' </summary>
    Private Sub SaveManualModal()
        If EditingItem Is Nothing Then Return

        ' Only E-INVOICE rows are checked for sequence; E-WAYBILL rows save without the check. The
        ' check runs before the Try below, so a database error from its second stage is not caught
        ' by this method's handler.
        If EditingItem.DocType = "E-INVOICE" Then
            Dim prevPending = GetEarlierPendingBill(EditingItem)
            If Not String.IsNullOrEmpty(prevPending) Then
                MessageBox.Show("E-Invoice must be done in sequential bill number order. Skipping a bill is prohibited." & vbCrLf & vbCrLf &
                                $"Bill No '{prevPending}' has not been e-invoiced yet and must be processed before Bill No '{EditingItem.BillNo}'.",
                                "Sequential Order Required", MessageBoxButton.OK, MessageBoxImage.Warning)
                ' Returning here keeps the modal open with the typed values, so the user can save
                ' again once the earlier bill is done.
                Return
            End If
        End If

        Try
            Dim dict As New Dictionary(Of String, Object) From {
                {"DocType", EditingItem.DocType},
                {"Id", EditingItem.Id},
                {"Irn", ModalIrn.Trim()},
                {"AckNo", ModalAckNo.Trim()},
                {"AckDate", If(String.IsNullOrWhiteSpace(ModalAckDate), "", ModalAckDate.Trim())},
                {"EwbNo", ModalEwayBillNo.Trim()},
                {"EwbDate", If(String.IsNullOrWhiteSpace(ModalEwayBillDate), "", ModalEwayBillDate.Trim())},
                {"QrCode", ModalQrCode.Trim()}
            }
            Dim queryResult As DataTable = DBHelper.ExecuteEinvoice("SAVE_MANUAL_MODAL", dict)
            ' SAVE_MANUAL_MODAL can refuse the save with Status ERROR and a Message, which is
            ' shown under the sequence title. No rows, or any other status, counts as success.
            If queryResult IsNot Nothing AndAlso queryResult.Rows.Count > 0 Then
                Dim statusMsg = queryResult.Rows(0)("Status").ToString()
                If statusMsg = "ERROR" Then
                    MessageBox.Show(queryResult.Rows(0)("Message").ToString(), "Sequential Order Required", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
            End If

            ' Update the UI binding model item immediately for smooth feedback
            EditingItem.Irn = ModalIrn.Trim()
            EditingItem.AckNo = ModalAckNo.Trim()
            EditingItem.AckDate = ModalAckDate.Trim()
            EditingItem.EwayBillNo = ModalEwayBillNo.Trim()
            EditingItem.EwayBillDate = ModalEwayBillDate.Trim()
            EditingItem.QrCode = ModalQrCode.Trim()
            ' Status becomes GENERATED locally whatever was entered, even with an empty IRN.
            ' LoadData below then replaces every item, so the grid ends up showing the database's
            ' own status.
            EditingItem.Status = "GENERATED"

            IsManualModalOpen = False
            MessageBox.Show("E-Invoice / E-Waybill details updated successfully!", "Saved", MessageBoxButton.OK, MessageBoxImage.Information)
            ' LoadData builds new item objects, so afterwards EditingItem refers to an object that
            ' is no longer in the grid.
            LoadData()
        Catch ex As Exception
            MessageBox.Show("Failed to update details: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Generates clean NIC-compatible JSON bulk file ready for GST Portal Bulk Upload and writes to disk.
    ''' </summary>
    Private Sub ExportBulkJson()
        ' Capture items marked with IsSelected checkbox in the grid
        Dim selectedItems As List(Of ManualEInvoiceItem) = GridItems.Where(Function(x) x.IsSelected).ToList()

        ' If nothing is checked, default to all items displayed in the grid
        If selectedItems.Count = 0 Then selectedItems = GridItems.ToList()

        ' When nothing is ticked, the export falls back to every visible row, so it follows the
        ' current tab and search; only an empty grid stops here.
        If selectedItems.Count = 0 Then
            MessageBox.Show("No items available to export.", "Info", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' Only E-INVOICE rows go through the sequence checks; E-WAYBILL rows in the same selection
        ' are exported without them. The invoices are sorted with the grid keys so First and Last
        ' are the earliest and latest selected.
        Dim einvItems = selectedItems.Where(Function(x) x.DocType = "E-INVOICE").ToList()
        If einvItems.Count > 0 Then
            einvItems = einvItems.OrderBy(Function(x) If(Date.TryParse(x.TrDate, Nothing), Date.Parse(x.TrDate), Date.MaxValue)) _
                                 .ThenBy(Function(x) ExtractTrailingNumber(x.BillNo)) _
                                 .ThenBy(Function(x) x.Id) _
                                 .ToList()

            Dim firstSelected = einvItems.First()
            ' The earliest selected bill must have nothing unfinished before it; the later
            ' selected bills are covered by the gap scan below.
            Dim prevPending = GetEarlierPendingBill(firstSelected)
            If Not String.IsNullOrEmpty(prevPending) Then
                MessageBox.Show("E-Invoice must be done in sequential bill number order. Skipping a bill is prohibited." & vbCrLf & vbCrLf &
                                $"Bill No '{prevPending}' has not been e-invoiced yet and must be processed before Bill No '{firstSelected.BillNo}'.",
                                "Sequential Order Required", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' Verify sequence integrity within multiselected items
            Dim allPendingEInvItems = _allItems.Where(Function(x) x.DocType = "E-INVOICE" AndAlso (x.Status = "PENDING" OrElse String.IsNullOrWhiteSpace(x.Irn))) _
                                              .OrderBy(Function(x) If(Date.TryParse(x.TrDate, Nothing), Date.Parse(x.TrDate), Date.MaxValue)) _
                                              .ThenBy(Function(x) ExtractTrailingNumber(x.BillNo)) _
                                              .ThenBy(Function(x) x.Id).ToList()

            Dim lastSelectedBill = einvItems.Last()

            Dim selectedIdsSet As New HashSet(Of Long)(einvItems.Select(Function(z) z.Id))
            ' Walks the pending invoices in order up to the last selected one and stops on the
            ' first that is earlier than it but not selected. Example: SB/10, SB/11 and SB/12 are
            ' pending on one date, and SB/10 and SB/12 are ticked. SB/10 passes the first check,
            ' but SB/11 is earlier than SB/12 and not in the set, so the export stops and names
            ' SB/11.
            For Each pItem In allPendingEInvItems
                ' Rows sorted after the last selected bill are never reached; IsEarlier still has
                ' the final say for each row before it.
                If pItem.Id = lastSelectedBill.Id Then Exit For
                If IsEarlier(pItem, lastSelectedBill) AndAlso Not selectedIdsSet.Contains(pItem.Id) Then
                    MessageBox.Show("E-Invoice must be done in sequential bill number order. Skipping a bill is prohibited." & vbCrLf & vbCrLf &
                                    $"Bill No '{pItem.BillNo}' was skipped in your selection. Please select bills in unbroken sequence.",
                                    "Sequential Order Required", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
            Next
        End If

        ' The default file name carries the current local time to the second, in the pattern
        ' GST_Bulk_Export_yyyyMMdd_HHmmss.json.
        Dim dlg As New SaveFileDialog With {
            .Filter = "JSON Files (*.json)|*.json",
            .FileName = $"GST_Bulk_Export_{DateTime.Now:yyyyMMdd_HHmmss}.json"
        }
        If dlg.ShowDialog() = True Then
            Try
                ' selectedItems goes in grid order, not as the sorted einvItems, and includes any
                ' E-WAYBILL rows. Errors from JSON generation, such as a missing seller GSTIN or a
                ' failed detail query, land in the Catch below before anything is written.
                Dim jsonString As String = GenerateNicCompliantJson(selectedItems)
                File.WriteAllText(dlg.FileName, jsonString, Encoding.UTF8)
                MessageBox.Show($"Successfully exported {selectedItems.Count} record(s) to JSON file for GST Portal upload!", "Export Success", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                MessageBox.Show("Export failed: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Generates a NIC-compliant JSON bulk export file for an individual single row.
    ''' </summary>
    Private Sub ExportSingleItemJson(item As ManualEInvoiceItem)
        If item Is Nothing Then Return

        ' Only E-INVOICE rows get the sequence check here. There is no gap scan, since only one
        ' bill is exported.
        If item.DocType = "E-INVOICE" Then
            Dim prevPending = GetEarlierPendingBill(item)
            If Not String.IsNullOrEmpty(prevPending) Then
                MessageBox.Show("E-Invoice must be done in sequential bill number order. Skipping a bill is prohibited." & vbCrLf & vbCrLf &
                                $"Bill No '{prevPending}' has not been e-invoiced yet and must be processed before Bill No '{item.BillNo}'.",
                                "Sequential Order Required", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
        End If

        Dim selectedItems As New List(Of ManualEInvoiceItem) From {item}
        Dim dlg As New SaveFileDialog With {
            .Filter = "JSON Files (*.json)|*.json",
            .FileName = $"{item.BillNo.Replace("/", "_")}_EInvoice.json"
        }
        If dlg.ShowDialog() = True Then
            Try
                Dim jsonString As String = GenerateNicCompliantJson(selectedItems)
                File.WriteAllText(dlg.FileName, jsonString, Encoding.UTF8)
                MessageBox.Show($"Exported {item.BillNo} to JSON file!", "Export Success", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                MessageBox.Show("Export failed: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Generates a standard NIC-compliant e-Invoice / e-Waybill JSON equivalent to desktop app model.
    ''' </summary>
    Private Function GenerateNicCompliantJson(items As List(Of ManualEInvoiceItem)) As String
        ' The legal name is the first tuple item of the branch lookup, while the GSTIN is read
        ' from the database below.
        Dim sellerName As String = BranchHelper.GetCurrentBranchAndDistrict().Item1
        ' This stays blank when the branch lookup fails or returns a blank GSTIN.
        Dim sellerGst As String = ""

        ' Query fresh GSTIN of the seller branch from the database before generating bulk files
        Try
            Dim sellerDt As DataTable = DBHelper.ExecuteEinvoice("GET_SELLER_BRANCH", Nothing)
            ' A null or blank GSTIN from the database keeps the value above. A lookup error
            ' also leaves it blank.
            If sellerDt IsNot Nothing AndAlso sellerDt.Rows.Count > 0 AndAlso Not IsDBNull(sellerDt.Rows(0)("GSTIN")) Then
                Dim freshGst = sellerDt.Rows(0)("GSTIN").ToString().Trim()
                If Not String.IsNullOrWhiteSpace(freshGst) Then
                    sellerGst = freshGst
                End If
            End If
        Catch
            ' A lookup error leaves the GSTIN blank and is reported below
        End Try
        ' Throwing here stops every bill in the batch, and callers show the message as an export
        ' failure.
        If String.IsNullOrWhiteSpace(sellerGst) Then
            Throw New InvalidOperationException("Seller GSTIN could not be read from the branch record.")
        End If

        Dim billsList As New List(Of Object)

        ' Each bill becomes one dictionary and later one element of a JSON array, so a single-row
        ' export still yields an array. Seller and buyer address, location and PIN values are
        ' fixed literals, not read from any record.
        For Each item In items
            Dim invDict As New Dictionary(Of String, Object)
            invDict("Version") = "1.03"
            invDict("TranDtls") = New Dictionary(Of String, Object) From {
                {"TaxSch", "GST"},
                {"SupTyp", "B2B"},
                {"RegRev", "N"},
                {"IgstOnIntr", "N"}
            }
            ' Typ is INV and Dt is TrDate as loaded, with no reformatting, for both document
            ' types.
            invDict("DocDtls") = New Dictionary(Of String, Object) From {
                {"Typ", "INV"},
                {"No", item.BillNo},
                {"Dt", item.TrDate}
            }
            invDict("SellerDtls") = New Dictionary(Of String, Object) From {
                {"Gstin", sellerGst},
                {"LglName", sellerName},
                {"Addr1", "Branch Address"},
                {"Loc", "District"},
                {"Pin", 680503},
                {"Stcd", "32"}
            }
            ' A blank GSTIN is sent as URP. Place of supply and buyer state code are the GSTIN's
            ' first two characters, or "32", the seller's Stcd, when the GSTIN has fewer than two.
            invDict("BuyerDtls") = New Dictionary(Of String, Object) From {
                {"Gstin", If(String.IsNullOrWhiteSpace(item.GstNo), "URP", item.GstNo)},
                {"LglName", item.PartyName},
                {"Pos", If(item.GstNo.Length >= 2, item.GstNo.Substring(0, 2), "32")},
                {"Addr1", "Party Address"},
                {"Loc", "City"},
                {"Pin", 680001},
                {"Stcd", If(item.GstNo.Length >= 2, item.GstNo.Substring(0, 2), "32")}
            }

            Dim itemListArray As New List(Of Object)
            Dim slNo As Integer = 1

            If item.DocType = "E-INVOICE" Then
                ' Each bill costs one GET_DOC_DETAILS query made outside any Try, so a failure
                ' stops the whole batch.
                Dim detailsDt As DataTable = DBHelper.ExecuteEinvoice("GET_DOC_DETAILS", New With {.DocType = "E-INVOICE", .Id = item.Id})
                If detailsDt IsNot Nothing AndAlso detailsDt.Rows.Count > 0 Then
                    For Each d As DataRow In detailsDt.Rows
                        ' Each value comes from the first listed column that is present and has a
                        ' value, so the code copes with differently named result columns. A blank
                        ' description becomes GOLD JEWELLERY, and a missing number becomes 0.
                        Dim pDesc As String = GetRowString(d, "Item", "ItemName", "ItemDesc")
                        If String.IsNullOrWhiteSpace(pDesc) Then pDesc = "GOLD JEWELLERY"
                        Dim qty As Decimal = GetRowDecimal(d, "Ntwt", "NetWt", "Grwt")
                        Dim unitPrice As Decimal = GetRowDecimal(d, "Rate", "SaleCost")
                        Dim totAmt As Decimal = GetRowDecimal(d, "RowAmount", "TotalValue", "Amount")
                        Dim cgst As Decimal = GetRowDecimal(d, "CGSTAmount", "CgstAmt")
                        Dim sgst As Decimal = GetRowDecimal(d, "SGSTAmount", "SgstAmt")
                        Dim igst As Decimal = GetRowDecimal(d, "IGSTAmount", "IgstAmt")

                        ' HsnCd, Unit and GstRt are fixed on every line. TotAmt, AssAmt and
                        ' TotItemVal all take the same row total, and the tax amounts come
                        ' straight from the detail row. GstRt is a Double, so it serializes as 3.
                        Dim itmDict As New Dictionary(Of String, Object) From {
                            {"SlNo", slNo.ToString()},
                            {"PrdDesc", pDesc},
                            {"IsServc", "N"},
                            {"HsnCd", "7113"},
                            {"Qty", qty},
                            {"Unit", "GMS"},
                            {"UnitPrice", unitPrice},
                            {"TotAmt", totAmt},
                            {"AssAmt", totAmt},
                            {"GstRt", 3.00},
                            {"IgstAmt", igst},
                            {"CgstAmt", cgst},
                            {"SgstAmt", sgst},
                            {"TotItemVal", totAmt}
                        }
                        itemListArray.Add(itmDict)
                        slNo += 1
                    Next
                End If
            ElseIf item.DocType = "E-WAYBILL" Then
                Dim detailsDt As DataTable = DBHelper.ExecuteEinvoice("GET_DOC_DETAILS", New With {.DocType = "E-WAYBILL", .Id = item.Id})
                If detailsDt IsNot Nothing AndAlso detailsDt.Rows.Count > 0 Then
                    For Each d As DataRow In detailsDt.Rows
                        ' Issue lines take the description from ItemId first and prefer SaleCost
                        ' and TotalValue over Rate and RowAmount, the reverse of the sales order.
                        Dim pDesc As String = GetRowString(d, "ItemId", "Item", "ItemName")
                        If String.IsNullOrWhiteSpace(pDesc) Then pDesc = "GOLD JEWELLERY"
                        Dim qty As Decimal = GetRowDecimal(d, "Ntwt", "NetWt", "Grwt")
                        Dim unitPrice As Decimal = GetRowDecimal(d, "SaleCost", "Rate")
                        Dim totAmt As Decimal = GetRowDecimal(d, "TotalValue", "RowAmount", "Amount")
                        Dim cgst As Decimal = GetRowDecimal(d, "CGSTAmount", "CgstAmt")
                        Dim sgst As Decimal = GetRowDecimal(d, "SGSTAmount", "SgstAmt")
                        Dim igst As Decimal = GetRowDecimal(d, "IGSTAmount", "IgstAmt")

                        Dim itmDict As New Dictionary(Of String, Object) From {
                            {"SlNo", slNo.ToString()},
                            {"PrdDesc", pDesc},
                            {"IsServc", "N"},
                            {"HsnCd", "7113"},
                            {"Qty", qty},
                            {"Unit", "GMS"},
                            {"UnitPrice", unitPrice},
                            {"TotAmt", totAmt},
                            {"AssAmt", totAmt},
                            {"GstRt", 3.00},
                            {"IgstAmt", igst},
                            {"CgstAmt", cgst},
                            {"SgstAmt", sgst},
                            {"TotItemVal", totAmt}
                        }
                        itemListArray.Add(itmDict)
                        slNo += 1
                    Next
                End If
            End If

            ' The seller state code is "32", so a buyer in the same state splits the tax into
            ' CGST and SGST.
            Dim buyerStcd As String = If(item.GstNo.Length >= 2, item.GstNo.Substring(0, 2), "32")
            Dim isIntraState As Boolean = (buyerStcd = "32")
            ' Header taxes split the loaded GstAmount. Example, intra-state with GstAmount 100.01:
            ' Math.Round(50.005, 2) rounds half to even, giving CGST 50.00. SGST takes the
            ' remainder, 50.01, so the two always add back to GstAmount. Inter-state puts the
            ' whole amount in IGST.
            Dim hdrCgst As Decimal = If(isIntraState, Math.Round(item.GstAmount / 2D, 2), 0D)
            Dim hdrSgst As Decimal = If(isIntraState, item.GstAmount - hdrCgst, 0D)
            Dim hdrIgst As Decimal = If(isIntraState, 0D, item.GstAmount)

            ' A single summary line is built from header values only when the detail query gave no
            ' rows. Otherwise the lines keep their own tax values while ValDtls uses the header
            ' split, and nothing compares the two.
            If itemListArray.Count = 0 Then
                Dim itmDict As New Dictionary(Of String, Object) From {
                    {"SlNo", "1"},
                    {"PrdDesc", "GOLD JEWELLERY"},
                    {"IsServc", "N"},
                    {"HsnCd", "7113"},
                    {"Qty", item.Ntwt},
                    {"Unit", "GMS"},
                    {"UnitPrice", item.Amount},
                    {"TotAmt", item.Amount},
                    {"AssAmt", item.Amount},
                    {"GstRt", 3.00},
                    {"IgstAmt", hdrIgst},
                    {"CgstAmt", hdrCgst},
                    {"SgstAmt", hdrSgst},
                    {"TotItemVal", item.TotalValue}
                }
                itemListArray.Add(itmDict)
            End If

            invDict("ItemList") = itemListArray
            ' RndOffAmt is always 0. AssVal and TotInvVal come from the loaded Amount and
            ' TotalValue, not from a sum of the lines.
            invDict("ValDtls") = New Dictionary(Of String, Object) From {
                {"AssVal", item.Amount},
                {"CgstVal", hdrCgst},
                {"SgstVal", hdrSgst},
                {"IgstVal", hdrIgst},
                {"RndOffAmt", 0D},
                {"TotInvVal", item.TotalValue}
            }
            billsList.Add(invDict)
        Next

        ' Dictionaries serialize as JSON objects keyed by their dictionary keys, and decimals as
        ' JSON numbers; indentation only affects layout.
        Dim options As New System.Text.Json.JsonSerializerOptions With {.WriteIndented = True}
        Return System.Text.Json.JsonSerializer.Serialize(billsList, options)
    End Function

    ''' <summary>
    ''' Generates an offline CSV file equivalent to desktop Excel offline invoice generator.
    ''' </summary>
    Private Sub ExportBulkExcel()
        ' Uses the same selection fallback and the same two sequence checks as ExportBulkJson, so
        ' a change to one needs the same change in the other.
        Dim selectedItems As List(Of ManualEInvoiceItem) = GridItems.Where(Function(x) x.IsSelected).ToList()
        If selectedItems.Count = 0 Then selectedItems = GridItems.ToList()
        If selectedItems.Count = 0 Then
            MessageBox.Show("No items available to export.", "Info", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim einvItems = selectedItems.Where(Function(x) x.DocType = "E-INVOICE").ToList()
        If einvItems.Count > 0 Then
            einvItems = einvItems.OrderBy(Function(x) If(Date.TryParse(x.TrDate, Nothing), Date.Parse(x.TrDate), Date.MaxValue)) _
                                 .ThenBy(Function(x) ExtractTrailingNumber(x.BillNo)) _
                                 .ThenBy(Function(x) x.Id) _
                                 .ToList()

            Dim firstSelected = einvItems.First()
            Dim prevPending = GetEarlierPendingBill(firstSelected)
            If Not String.IsNullOrEmpty(prevPending) Then
                MessageBox.Show("E-Invoice must be done in sequential bill number order. Skipping a bill is prohibited." & vbCrLf & vbCrLf &
                                $"Bill No '{prevPending}' has not been e-invoiced yet and must be processed before Bill No '{firstSelected.BillNo}'.",
                                "Sequential Order Required", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' Verify sequence integrity within multiselected items
            Dim allPendingEInvItems = _allItems.Where(Function(x) x.DocType = "E-INVOICE" AndAlso (x.Status = "PENDING" OrElse String.IsNullOrWhiteSpace(x.Irn))) _
                                              .OrderBy(Function(x) If(Date.TryParse(x.TrDate, Nothing), Date.Parse(x.TrDate), Date.MaxValue)) _
                                              .ThenBy(Function(x) ExtractTrailingNumber(x.BillNo)) _
                                              .ThenBy(Function(x) x.Id).ToList()

            Dim lastSelectedBill = einvItems.Last()

            Dim selectedIdsSet As New HashSet(Of Long)(einvItems.Select(Function(z) z.Id))
            For Each pItem In allPendingEInvItems
                If pItem.Id = lastSelectedBill.Id Then Exit For
                If IsEarlier(pItem, lastSelectedBill) AndAlso Not selectedIdsSet.Contains(pItem.Id) Then
                    MessageBox.Show("E-Invoice must be done in sequential bill number order. Skipping a bill is prohibited." & vbCrLf & vbCrLf &
                                    $"Bill No '{pItem.BillNo}' was skipped in your selection. Please select bills in unbroken sequence.",
                                    "Sequential Order Required", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
            Next
        End If

        Dim dlg As New SaveFileDialog With {
            .Filter = "CSV Files (*.csv)|*.csv",
            .FileName = $"GST_Bulk_Offline_{DateTime.Now:yyyyMMdd_HHmmss}.csv"
        }
        If dlg.ShowDialog() = True Then
            Try
                Dim sb As New StringBuilder()
                ' Matching headers of the desktop offline export report
                sb.AppendLine("BillNo,Date,DocType,PartyName,GSTIN,GrossWt,NetWt,TaxableAmount,GSTAmount,TotalValue,Status,IRN,EWayBillNo")

                For Each row In selectedItems
                    ' Text fields are wrapped in quotes, but only PartyName has its inner quotes
                    ' doubled. Numbers are written unquoted with default formatting, and rows
                    ' follow grid order.
                    sb.AppendLine($"""{row.BillNo}"",""{row.TrDate}"",""{row.DocType}"",""{EscapeCsvQuotes(row.PartyName)}"",""{row.GstNo}"",{row.Grwt},{row.Ntwt},{row.Amount},{row.GstAmount},{row.TotalValue},""{row.Status}"",""{row.Irn}"",""{row.EwayBillNo}""")
                Next

                File.WriteAllText(dlg.FileName, sb.ToString(), Encoding.UTF8)
                MessageBox.Show($"Successfully exported {selectedItems.Count} record(s) to CSV Excel offline file!", "Export Success", MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                MessageBox.Show("Export failed: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Imports response file (JSON/CSV) from GST Portal to populate IRNs in the database.
    ''' </summary>
    Private Sub ImportResponseFile()
        Dim dlg As New OpenFileDialog With {
            .Filter = "GST Portal Response Files (*.csv;*.json;*.txt;*.xlsx)|*.csv;*.json;*.txt;*.xlsx|All Files (*.*)|*.*"
        }
        If dlg.ShowDialog() = True Then
            Try
                Dim filePath As String = dlg.FileName
                ' The extension is lower-cased, so .JSON and .json both take the JSON path; every
                ' other file is read as delimited text.
                Dim ext = System.IO.Path.GetExtension(filePath).ToLower()

                Dim updateCount As Integer = 0
                If ext = ".json" Then
                    updateCount = ImportJsonResponse(filePath)
                Else
                    ' Treat .csv, .txt, or .xlsx (if saved as delimited text) or any other readable text
                    updateCount = ImportCsvOrTextResponse(filePath)
                End If

                ' The count is the sum of AffectedRows from the database, so it can differ from
                ' the number of bills read. The grid reloads only when the count is above zero. An
                ' exception stops the import midway, and rows already updated stay updated.
                If updateCount > 0 Then
                    MessageBox.Show($"Successfully imported GST Portal response file! Updated {updateCount} record(s) with IRN, Ack No & E-Waybill details.", "Import Complete", MessageBoxButton.OK, MessageBoxImage.Information)
                    LoadData()
                Else
                    MessageBox.Show("No matching records were updated. Please verify that the imported file contains valid Bill/Voucher numbers and IRN/E-Waybill details.", "Import Result", MessageBoxButton.OK, MessageBoxImage.Warning)
                End If

            Catch ex As Exception
                MessageBox.Show("Failed to parse/import GST Portal response file: " & ex.Message, "Import Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Function ImportJsonResponse(filePath As String) As Integer
        Dim jsonString As String = File.ReadAllText(filePath, Encoding.UTF8)
        Dim updatedCount As Integer = 0

        ' The root may be an array of bills or a single bill object. Any other root kind yields no
        ' bills and a count of 0, and malformed JSON makes Parse throw, which the caller reports.
        Using doc As System.Text.Json.JsonDocument = System.Text.Json.JsonDocument.Parse(jsonString)
            Dim root As System.Text.Json.JsonElement = doc.RootElement
            Dim billsArray As New List(Of System.Text.Json.JsonElement)

            If root.ValueKind = System.Text.Json.JsonValueKind.Array Then
                For Each element In root.EnumerateArray()
                    billsArray.Add(element)
                Next
            ElseIf root.ValueKind = System.Text.Json.JsonValueKind.Object Then
                billsArray.Add(root)
            End If

            For Each billObj In billsArray
                ' Values are looked up only at each bill's top level; the key lists are tried in
                ' order.
                Dim billNo As String = GetJsonString(billObj, "BillNo", "DocNo", "No", "BillInvoiceNo", "DocumentNumber", "InvoiceNo")
                ' A bill as exported (and the portal's answer built on it) holds its number under DocDtls.
                Dim docDtls As System.Text.Json.JsonElement
                If billNo = "" AndAlso billObj.ValueKind = System.Text.Json.JsonValueKind.Object AndAlso billObj.TryGetProperty("DocDtls", docDtls) Then billNo = GetJsonString(docDtls, "No")
                Dim irn As String = GetJsonString(billObj, "Irn", "IRN", "InvoiceReferenceNumber")
                Dim ackNo As String = GetJsonString(billObj, "AckNo", "AckNo", "AcknowledgementNumber")
                Dim ackDate As String = GetJsonString(billObj, "AckDt", "AckDate", "AcknowledgementDate")
                Dim ewbNo As String = GetJsonString(billObj, "EwbNo", "EwayBillNo", "EwbNumber")
                Dim ewbDate As String = GetJsonString(billObj, "EwbDt", "EwayBillDate", "EwbDate")
                Dim qrCode As String = GetJsonString(billObj, "SignedQRCode", "QrCode", "QR")

                ' A bill is sent to the database only when it has a number and at least an IRN or
                ' an e-waybill number; ack and QR values on their own are ignored.
                If Not String.IsNullOrWhiteSpace(billNo) Then
                    If Not String.IsNullOrWhiteSpace(irn) OrElse Not String.IsNullOrWhiteSpace(ewbNo) Then
                        updatedCount += UpdateDatabaseRecord(billNo, irn, ackNo, ackDate, ewbNo, ewbDate, qrCode)
                    End If
                End If
            Next
        End Using

        Return updatedCount
    End Function

    ''' <summary>
    ''' The first line must be the header, followed by at least one data line. Columns are located
    ''' once by header name, and a file with no recognisable bill-number column updates nothing.
    ''' </summary>
    Private Function ImportCsvOrTextResponse(filePath As String) As Integer
        Dim lines As String() = File.ReadAllLines(filePath, Encoding.UTF8)
        If lines.Length < 2 Then Return 0

        Dim headerLine As String = lines(0)
        Dim cols As String() = SplitCsvLine(headerLine)

        Dim idxBillNo As Integer = FindColumnIndex(cols, "BillNo", "DocNo", "BillInvoiceNo", "InvoiceNo", "Document Number", "Bill / Voucher No")
        ' The bare "No" is tried only after the longer names fail, because FindColumnIndex also
        ' matches headers that merely contain the target. With headers "Sl,Ack No,No", for
        ' example, it returns the Ack No column.
        If idxBillNo = -1 Then idxBillNo = FindColumnIndex(cols, "No")
        Dim idxIrn As Integer = FindColumnIndex(cols, "Irn", "IRN", "Invoice Reference Number")
        Dim idxAckNo As Integer = FindColumnIndex(cols, "AckNo", "Ack No", "Acknowledgement No")
        Dim idxAckDate As Integer = FindColumnIndex(cols, "AckDate", "Ack Date", "Acknowledgement Date")
        Dim idxEwbNo As Integer = FindColumnIndex(cols, "EwbNo", "EwayBillNo", "E-Way Bill No", "Ewb No")
        Dim idxEwbDate As Integer = FindColumnIndex(cols, "EwbDate", "EwayBillDate", "E-Way Bill Date", "Ewb Date")
        Dim idxQrCode As Integer = FindColumnIndex(cols, "QrCode", "QR Code", "SignedQRCode")

        If idxBillNo = -1 Then Return 0

        Dim updatedCount As Integer = 0
        For i As Integer = 1 To lines.Length - 1
            ' Data lines are trimmed before splitting, while the header is not; blank lines are
            ' skipped.
            Dim line = lines(i).Trim()
            If String.IsNullOrWhiteSpace(line) Then Continue For

            Dim lineCols As String() = SplitCsvLine(line)
            Dim billNo = GetColVal(lineCols, idxBillNo)
            Dim irn = GetColVal(lineCols, idxIrn)
            Dim ackNo = GetColVal(lineCols, idxAckNo)
            Dim ackDate = GetColVal(lineCols, idxAckDate)
            Dim ewbNo = GetColVal(lineCols, idxEwbNo)
            Dim ewbDate = GetColVal(lineCols, idxEwbDate)
            Dim qrCode = GetColVal(lineCols, idxQrCode)

            If Not String.IsNullOrWhiteSpace(billNo) Then
                If Not String.IsNullOrWhiteSpace(irn) OrElse Not String.IsNullOrWhiteSpace(ewbNo) Then
                    updatedCount += UpdateDatabaseRecord(billNo, irn, ackNo, ackDate, ewbNo, ewbDate, qrCode)
                End If
            End If
        Next

        Return updatedCount
    End Function

    ''' <summary>
    ''' Rows are matched by document number only. The number is trimmed; the other values are sent
    ''' as received, which means untrimmed on the JSON path. A result with no rows, or without an
    ''' AffectedRows column, counts as 0 updated.
    ''' </summary>
    Private Function UpdateDatabaseRecord(docNo As String, irn As String, ackNo As String, ackDate As String, ewbNo As String, ewbDate As String, qrCode As String) As Integer
        Dim affected As Integer = 0
        docNo = docNo.Trim()

        Dim dict As New Dictionary(Of String, Object) From {
            {"DocNo", docNo},
            {"Irn", irn},
            {"AckNo", ackNo},
            {"AckDate", ackDate},
            {"EwbNo", ewbNo},
            {"EwbDate", ewbDate},
            {"QrCode", qrCode}
        }
        Dim queryResult As DataTable = DBHelper.ExecuteEinvoice("UPDATE_SYNC_RECORD", dict)
        If queryResult IsNot Nothing AndAlso queryResult.Rows.Count > 0 Then
            If queryResult.Columns.Contains("AffectedRows") Then
                ' Convert.ToInt32 throws on DBNull, which ends the whole import through the
                ' caller's handler.
                affected = Convert.ToInt32(queryResult.Rows(0)("AffectedRows"))
            End If
        End If

        Return affected
    End Function

    ''' <summary>
    ''' Keys are tried in order and matched case-sensitively, as TryGetProperty does. A string
    ''' returns its text and a number its raw text, so 1120 stays "1120" as written. A key whose
    ''' value is null, boolean, object or array is skipped and the next key is tried.
    ''' </summary>
    Private Function GetJsonString(elem As System.Text.Json.JsonElement, ParamArray keys As String()) As String
        If elem.ValueKind <> System.Text.Json.JsonValueKind.Object Then Return ""
        For Each key In keys
            Dim tmpElem As System.Text.Json.JsonElement
            If elem.TryGetProperty(key, tmpElem) Then
                Dim prop = elem.GetProperty(key)
                If prop.ValueKind = System.Text.Json.JsonValueKind.String Then
                    Return prop.GetString()
                ElseIf prop.ValueKind = System.Text.Json.JsonValueKind.Number Then
                    Return prop.GetRawText()
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Headers and targets are compared after removing spaces, underscores and hyphens and
    ''' lower-casing; headers also lose their quotes. The outer loop runs over headers, so the
    ''' leftmost header matching any target wins. With "Invoice No,Bill No", the BillNo search
    ''' returns 0 because "invoiceno" is one of its targets.
    ''' </summary>
    Private Function FindColumnIndex(headers As String(), ParamArray targets As String()) As Integer
        For i As Integer = 0 To headers.Length - 1
            Dim normalizedHeader = headers(i).Replace("""", "").Replace(" ", "").Replace("_", "").Replace("-", "").Trim().ToLower()
            For Each t In targets
                Dim normalizedTarget = t.Replace(" ", "").Replace("_", "").Replace("-", "").Trim().ToLower()
                If normalizedHeader = normalizedTarget OrElse normalizedHeader.Contains(normalizedTarget) Then
                    Return i
                End If
            Next
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Removes every double quote, not just the surrounding ones, and trims. An index of -1, or one
    ''' past the end of a short line, gives an empty string.
    ''' </summary>
    Private Function GetColVal(cols As String(), idx As Integer) As String
        If idx >= 0 AndAlso idx < cols.Length Then
            Return cols(idx).Replace("""", "").Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Splits on commas and tabs outside quotes. Quote characters only toggle the quoted state and
    ''' are dropped, so a doubled quote vanishes: "A ""B""" gives A B. A trailing delimiter yields a
    ''' final empty field, and an empty line yields one empty field.
    ''' </summary>
    Private Function SplitCsvLine(line As String) As String()
        Dim list As New List(Of String)
        Dim inQuotes As Boolean = False
        Dim current As New StringBuilder()
        For Each c In line
            If c = """"c Then
                inQuotes = Not inQuotes
            ElseIf c = ","c OrElse c = vbTab Then
                If Not inQuotes Then
                    list.Add(current.ToString())
                    current.Clear()
                Else
                    current.Append(c)
                End If
            Else
                current.Append(c)
            End If
        Next
        list.Add(current.ToString())
        Return list.ToArray()
    End Function


    ''' <summary>
    ''' Returns the first listed column that exists, is not DBNull and is not blank after trimming.
    ''' With Item blank and ItemName set, for example, ItemName is used. The result is an empty
    ''' string when no column qualifies.
    ''' </summary>
    Private Function GetRowString(row As DataRow, ParamArray colNames As String()) As String
        For Each colName In colNames
            If row.Table.Columns.Contains(colName) AndAlso Not IsDBNull(row(colName)) Then
                Dim str = row(colName).ToString().Trim()
                If Not String.IsNullOrWhiteSpace(str) Then Return str
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' A column that exists and converts ends the search even when its value is 0, so later
    ''' fallback columns are not consulted. A value that fails to convert moves on to the next name,
    ''' and 0 is returned when none works.
    ''' </summary>
    Private Function GetRowDecimal(row As DataRow, ParamArray colNames As String()) As Decimal
        For Each colName In colNames
            If row.Table.Columns.Contains(colName) AndAlso Not IsDBNull(row(colName)) Then
                Try
                    Return Convert.ToDecimal(row(colName))
                Catch
                    Continue For
                End Try
            End If
        Next
        Return 0D
    End Function

    ''' <summary>
    ''' Doubles each quote for use inside a quoted CSV field, so 12" Chain becomes 12"" Chain;
    ''' Nothing becomes an empty string.
    ''' </summary>
    Private Function EscapeCsvQuotes(value As String) As String
        Return If(value, "").Replace("""", """""")
    End Function
End Class

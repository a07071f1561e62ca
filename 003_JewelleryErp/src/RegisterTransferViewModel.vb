' Drives a screen that moves scanned stock barcodes from one register to another within a branch,
' and cancels earlier transfers from a history list. The constructor loads branches, registers and
' history, then resets the form. Scanning looks up a barcode (or every child of a bundle), checks
' it through the validator, and adds it to ScannedItems. The first item added fixes LockedMetal
' and LockedPurity for the rest of the batch, and CalculateTotals refreshes the totals after each
' change. Saving builds a header from those totals and the locks, passes it with a copy of the
' items to the service, and then resets the form.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Windows

Partial Public Class RegisterTransferViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Each view model instance creates its own service and repository; the service handles save
    ''' and cancel, and the repository handles every lookup.
    ''' </summary>
    Private ReadOnly _service As New RegisterTransferService()
    Private ReadOnly _repo As New RegisterTransferRepository()

    Private _branchesList As DataTable
    Public Property BranchesList As DataTable
        Get
            Return _branchesList
        End Get
        Set(value As DataTable)
            SetProperty(_branchesList, value, "BranchesList")
        End Set
    End Property

    Private _selectedBranchId As Integer
    Public Property SelectedBranchId As Integer
        Get
            Return _selectedBranchId
        End Get
        Set(value As Integer)
            ' SetProperty returns True only when the value actually changes, so the history
            ' reloads once per real branch switch and not on a repeated assignment.
            If SetProperty(_selectedBranchId, value, "SelectedBranchId") Then
                LoadHistory()
            End If
        End Set
    End Property

    Private _fromRegistersList As List(Of StockRegisterModel)
    Public Property FromRegistersList As List(Of StockRegisterModel)
        Get
            Return _fromRegistersList
        End Get
        Set(value As List(Of StockRegisterModel))
            SetProperty(_fromRegistersList, value, "FromRegistersList")
        End Set
    End Property

    Private _toRegistersList As List(Of StockRegisterModel)
    Public Property ToRegistersList As List(Of StockRegisterModel)
        Get
            Return _toRegistersList
        End Get
        Set(value As List(Of StockRegisterModel))
            SetProperty(_toRegistersList, value, "ToRegistersList")
        End Set
    End Property

    Private _selectedFromRegisterId As Integer
    Public Property SelectedFromRegisterId As Integer
        Get
            Return _selectedFromRegisterId
        End Get
        Set(value As Integer)
            ' The old id is kept so the change can be undone if the user declines to clear the
            ' scanned items.
            Dim previousFromId As Integer = _selectedFromRegisterId
            If SetProperty(_selectedFromRegisterId, value, "SelectedFromRegisterId") Then
                ' This only warns and keeps the value. The same-register rule is enforced again in
                ' ScanBarcode and SaveTransfer. The > 0 guard stops the warning when both ids are
                ' reset to 0.
                If _selectedFromRegisterId = _selectedToRegisterId AndAlso _selectedFromRegisterId > 0 Then
                    MessageBox.Show("Source and Destination registers cannot be the same.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
                End If

                ' Items already scanned belong to the previous source register.
                If _scannedItems.Count > 0 Then
                    If MessageBox.Show("Changing the source register will clear the currently scanned items. Do you want to proceed?", "Confirm Clear", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        ClearScannedItems()
                    Else
                        ' Restoring through SetProperty writes the field directly rather than
                        ' calling this setter again, so the confirmation does not repeat. It still
                        ' raises a change notification so the bound control moves back to the old
                        ' register.
                        SetProperty(_selectedFromRegisterId, previousFromId, "SelectedFromRegisterId")
                    End If
                End If
            End If
        End Set
    End Property

    Private _selectedToRegisterId As Integer
    Public Property SelectedToRegisterId As Integer
        Get
            Return _selectedToRegisterId
        End Get
        Set(value As Integer)
            ' Unlike the source setter, a new destination does not touch the scanned items,
            ' because the validator is only given the source register.
            If SetProperty(_selectedToRegisterId, value, "SelectedToRegisterId") Then
                If _selectedFromRegisterId = _selectedToRegisterId AndAlso _selectedToRegisterId > 0 Then
                    MessageBox.Show("Source and Destination registers cannot be the same.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
                End If
            End If
        End Set
    End Property

    Private _barcodeText As String = ""
    Public Property BarcodeText As String
        Get
            Return _barcodeText
        End Get
        Set(value As String)
            SetProperty(_barcodeText, value, "BarcodeText")
        End Set
    End Property

    ''' <summary>
    ''' Every add, remove and clear in this class goes through this field. Each of those paths then
    ''' calls CalculateTotals so the totals and the lock stay in step with the list.
    ''' </summary>
    Private _scannedItems As New ObservableCollection(Of RegisterTransferDetailModel)()
    Public Property ScannedItems As ObservableCollection(Of RegisterTransferDetailModel)
        Get
            Return _scannedItems
        End Get
        Set(value As ObservableCollection(Of RegisterTransferDetailModel))
            SetProperty(_scannedItems, value, "ScannedItems")
        End Set
    End Property

    Private _selectedScannedItem As RegisterTransferDetailModel
    Public Property SelectedScannedItem As RegisterTransferDetailModel
        Get
            Return _selectedScannedItem
        End Get
        Set(value As RegisterTransferDetailModel)
            SetProperty(_selectedScannedItem, value, "SelectedScannedItem")
        End Set
    End Property

    Private _historyTable As DataTable
    Public Property HistoryTable As DataTable
        Get
            Return _historyTable
        End Get
        Set(value As DataTable)
            SetProperty(_historyTable, value, "HistoryTable")
        End Set
    End Property

    Private _selectedHistoryRow As DataRowView
    Public Property SelectedHistoryRow As DataRowView
        Get
            Return _selectedHistoryRow
        End Get
        Set(value As DataRowView)
            SetProperty(_selectedHistoryRow, value, "SelectedHistoryRow")
        End Set
    End Property

    ''' <summary>
    ''' Empty while nothing is scanned; set from the first item added and passed to the validator
    ''' for every later scan.
    ''' </summary>
    Private _lockedMetal As String = ""
    Public Property LockedMetal As String
        Get
            Return _lockedMetal
        End Get
        Private Set(value As String)
            SetProperty(_lockedMetal, value, "LockedMetal")
        End Set
    End Property

    Private _lockedPurity As Decimal? = Nothing
    Public Property LockedPurity As Decimal?
        Get
            Return _lockedPurity
        End Get
        Private Set(value As Decimal?)
            SetProperty(_lockedPurity, value, "LockedPurity")
            ' Keeps the display text in step with the value: Nothing shows "None", and a purity of
            ' 91.6 shows "91.6%", formatted with the current culture.
            If value Is Nothing Then
                Me.LockedPurityText = "None"
            Else
                Me.LockedPurityText = $"{CDec(value)}%"
            End If
        End Set
    End Property

    Private _lockedPurityText As String = "None"
    Public Property LockedPurityText As String
        Get
            Return _lockedPurityText
        End Get
        Private Set(value As String)
            SetProperty(_lockedPurityText, value, "LockedPurityText")
        End Set
    End Property

    Private _totalQty As Integer = 0
    Public Property TotalQty As Integer
        Get
            Return _totalQty
        End Get
        Private Set(value As Integer)
            SetProperty(_totalQty, value, "TotalQty")
        End Set
    End Property

    Private _totalGrwt As Decimal = 0
    Public Property TotalGrwt As Decimal
        Get
            Return _totalGrwt
        End Get
        Private Set(value As Decimal)
            SetProperty(_totalGrwt, value, "TotalGrwt")
        End Set
    End Property

    Private _totalStwt As Decimal = 0
    Public Property TotalStwt As Decimal
        Get
            Return _totalStwt
        End Get
        Private Set(value As Decimal)
            SetProperty(_totalStwt, value, "TotalStwt")
        End Set
    End Property

    Private _totalDno As Decimal = 0
    Public Property TotalDno As Decimal
        Get
            Return _totalDno
        End Get
        Private Set(value As Decimal)
            SetProperty(_totalDno, value, "TotalDno")
        End Set
    End Property

    Private _totalDwt As Decimal = 0
    Public Property TotalDwt As Decimal
        Get
            Return _totalDwt
        End Get
        Private Set(value As Decimal)
            SetProperty(_totalDwt, value, "TotalDwt")
        End Set
    End Property

    Private _totalAdwt As Decimal = 0
    Public Property TotalAdwt As Decimal
        Get
            Return _totalAdwt
        End Get
        Private Set(value As Decimal)
            SetProperty(_totalAdwt, value, "TotalAdwt")
        End Set
    End Property

    Private _totalNtwt As Decimal = 0
    Public Property TotalNtwt As Decimal
        Get
            Return _totalNtwt
        End Get
        Private Set(value As Decimal)
            SetProperty(_totalNtwt, value, "TotalNtwt")
        End Set
    End Property

    ''' <summary>
    ''' Order matters. LoadBranches selects the first branch, and that triggers a history load.
    ''' ResetScreen then clears the form and loads history a second time.
    ''' </summary>
    Public Sub New()
        LoadBranches()
        LoadRegisters()
        ResetScreen()
    End Sub

    Private Sub LoadBranches()
        Try
            ' Copy gives the view its own DataTable, separate from the one the helper returns.
            Dim dt As DataTable = BranchHelper.GetAllBranches(False).Copy()
            Me.BranchesList = dt

            If dt.Rows.Count > 0 Then
                ' When the table has no rows, the branch id stays 0, and LoadHistory then does
                ' nothing.
                Me.SelectedBranchId = Convert.ToInt32(dt.Rows(0)("BranchId"))
            End If
        Catch ex As Exception
            MessageBox.Show($"Error loading branches: {ex.Message}", "Database Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub LoadRegisters()
        Try
            Dim registers = _repo.GetActiveRegisters()
            Me.FromRegistersList = registers
            ' The destination list is a new list holding the same register objects, so the two
            ' selectors are bound to distinct collections.
            Me.ToRegistersList = New List(Of StockRegisterModel)(registers)
        Catch ex As Exception
            MessageBox.Show($"Error loading registers: {ex.Message}", "Database Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub LoadHistory()
        ' With no valid branch, the method returns early and the previously loaded table stays in
        ' place.
        If SelectedBranchId <= 0 Then Return
        Try
            Me.HistoryTable = _repo.GetTransferHistory(SelectedBranchId)
        Catch ex As Exception
            MessageBox.Show($"Error loading transfer history: {ex.Message}", "Database Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Public ReadOnly Property ScanBarcodeCommand As New RelayCommand(AddressOf ScanBarcode)
    ''' <summary>
    ''' Order of checks: empty text is ignored silently, then both registers must be chosen and must
    ''' differ, and only then is the repository queried.
    ''' </summary>
    Private Sub ScanBarcode()
        Dim barcodeStr = BarcodeText.Trim()
        If String.IsNullOrEmpty(barcodeStr) Then Return

        If SelectedFromRegisterId <= 0 Then
            MessageBox.Show("Please select a Source Register first.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        If SelectedToRegisterId <= 0 Then
            MessageBox.Show("Please select a Destination Register first.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        If SelectedFromRegisterId = SelectedToRegisterId Then
            MessageBox.Show("Source and Destination registers cannot be the same.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Try
            ' The lookup is limited to the selected branch. When the barcode is a bundle, one row
            ' comes back per child; otherwise the first row is the item itself.
            Dim dt = _repo.CheckBarcode(barcodeStr, SelectedBranchId)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                MessageBox.Show($"Barcode '{barcodeStr}' not found.", "Barcode Error", MessageBoxButton.OK, MessageBoxImage.Error)
                BarcodeText = ""
                Return
            End If

            ' Check if it is a bundle
            If Convert.ToInt32(dt.Rows(0)("IsBundle")) = 1 Then
                ' It's a bundle. Extract all child items.
                Dim addedCount As Integer = 0
                ' Each child goes through the same validation as a single scan. Any child already
                ' in the list (compared ignoring case) or failing validation is skipped without a
                ' message.
                For Each row As DataRow In dt.Rows
                    Dim childBarcode As String = row("Barcode").ToString()
                    ' Check if this child is already scanned
                    If Not _scannedItems.Any(Function(x) x.Barcode.Equals(childBarcode, StringComparison.OrdinalIgnoreCase)) Then
                        Dim validationErr As String = ""
                        ' The lock is read fresh on every pass. After the first child is added to
                        ' an empty list, the later children must match that child's metal and
                        ' purity.
                        Dim valid = RegisterTransferValidator.ValidateBarcode(row, SelectedBranchId, SelectedFromRegisterId, LockedMetal, LockedPurity, _scannedItems.Select(Function(x) x.Barcode), validationErr)
                        If valid Then
                            Dim item As New RegisterTransferDetailModel() With {
                                .BarcodeId = Convert.ToInt32(row("BarcodeId")),
                                .Barcode = row("Barcode").ToString(),
                                .Huid = row("Huid").ToString(),
                                .Supplier = row("Supplier").ToString(),
                                .Metal = row("Metal").ToString(),
                                .Item = row("Item").ToString(),
                                .Make = row("Make").ToString(),
                                .Grwt = Convert.ToDecimal(row("Grwt")),
                                .Stwt = Convert.ToDecimal(row("Stwt")),
                                .Dno = Convert.ToDecimal(row("Dno")),
                                .Dwt = Convert.ToDecimal(row("Dwt")),
                                .Adwt = Convert.ToDecimal(row("Adwt")),
                                .Ntwt = Convert.ToDecimal(row("Ntwt")),
                                .Tagwt = Convert.ToDecimal(row("Tagwt")),
                                .Purity = Convert.ToDecimal(row("Purity")),
                                .McPer = Convert.ToDecimal(row("McPer")),
                                .LessPer = Convert.ToDecimal(row("LessPer")),
                                .UnitPrice = Convert.ToDecimal(row("UnitPrice")),
                                .GramRs = Convert.ToDecimal(row("GramRs")),
                                .S_Schg = Convert.ToDecimal(row("S_Schg")),
                                .S_Dchg = Convert.ToDecimal(row("S_Dchg")),
                                .S_Mchg = Convert.ToDecimal(row("S_Mchg")),
                                .P_Rate = Convert.ToDecimal(row("P_Rate")),
                                .P_Schg = Convert.ToDecimal(row("P_Schg")),
                                .P_Dchg = Convert.ToDecimal(row("P_Dchg")),
                                .P_Mchg = Convert.ToDecimal(row("P_Mchg")),
                                .PurchaseDetailSlNo = Convert.ToInt32(row("PurchaseDetailSlNo"))
                            }

                            ' The lock is taken only when the list was empty, so the first valid
                            ' item fixes metal and purity for the whole batch.
                            If _scannedItems.Count = 0 Then
                                LockedMetal = item.Metal
                                LockedPurity = item.Purity
                            End If

                            _scannedItems.Add(item)
                            addedCount += 1
                        End If
                    End If
                Next

                ' If no child was added, for example because every child was already scanned, the
                ' totals are left as they were and the barcode text stays in the box.
                If addedCount > 0 Then
                    CalculateTotals()
                    BarcodeText = ""
                End If

            Else
                ' Not a bundle, single item.
                Dim row = dt.Rows(0)
                Dim validationErr As String = ""
                ' Here a failed validation is shown to the user together with the validator's
                ' message, unlike in the bundle path.
                Dim valid = RegisterTransferValidator.ValidateBarcode(row, SelectedBranchId, SelectedFromRegisterId, LockedMetal, LockedPurity, _scannedItems.Select(Function(x) x.Barcode), validationErr)

                If Not valid Then
                    MessageBox.Show(validationErr, "Barcode Error", MessageBoxButton.OK, MessageBoxImage.Warning)
                    BarcodeText = ""
                    Return
                End If

                Dim item As New RegisterTransferDetailModel() With {
                    .BarcodeId = Convert.ToInt32(row("BarcodeId")),
                    .Barcode = row("Barcode").ToString(),
                    .Huid = row("Huid").ToString(),
                    .Supplier = row("Supplier").ToString(),
                    .Metal = row("Metal").ToString(),
                    .Item = row("Item").ToString(),
                    .Make = row("Make").ToString(),
                    .Grwt = Convert.ToDecimal(row("Grwt")),
                    .Stwt = Convert.ToDecimal(row("Stwt")),
                    .Dno = Convert.ToDecimal(row("Dno")),
                    .Dwt = Convert.ToDecimal(row("Dwt")),
                    .Adwt = Convert.ToDecimal(row("Adwt")),
                    .Ntwt = Convert.ToDecimal(row("Ntwt")),
                    .Tagwt = Convert.ToDecimal(row("Tagwt")),
                    .Purity = Convert.ToDecimal(row("Purity")),
                    .McPer = Convert.ToDecimal(row("McPer")),
                    .LessPer = Convert.ToDecimal(row("LessPer")),
                    .UnitPrice = Convert.ToDecimal(row("UnitPrice")),
                    .GramRs = Convert.ToDecimal(row("GramRs")),
                    .S_Schg = Convert.ToDecimal(row("S_Schg")),
                    .S_Dchg = Convert.ToDecimal(row("S_Dchg")),
                    .S_Mchg = Convert.ToDecimal(row("S_Mchg")),
                    .P_Rate = Convert.ToDecimal(row("P_Rate")),
                    .P_Schg = Convert.ToDecimal(row("P_Schg")),
                    .P_Dchg = Convert.ToDecimal(row("P_Dchg")),
                    .P_Mchg = Convert.ToDecimal(row("P_Mchg")),
                    .PurchaseDetailSlNo = Convert.ToInt32(row("PurchaseDetailSlNo"))
                }

                ' Same locking rule as in the bundle path: only the first item in an empty list
                ' sets the lock.
                If _scannedItems.Count = 0 Then
                    LockedMetal = item.Metal
                    LockedPurity = item.Purity
                End If

                _scannedItems.Add(item)
                CalculateTotals()
                BarcodeText = ""
            End If

        Catch ex As Exception
            ' Any failure lands here, including a missing column or a value Convert cannot turn
            ' into a number. Children added earlier in the bundle loop stay in the list, and
            ' totals are recalculated for them.
            CalculateTotals()
            MessageBox.Show($"Error scanning barcode: {ex.Message}", "Database Error", MessageBoxButton.OK, MessageBoxImage.Error)
            BarcodeText = ""
        End Try
    End Sub

    Public ReadOnly Property RemoveItemCommand As New RelayCommand(AddressOf RemoveItem)
    ''' <summary>
    ''' Does nothing without a selection. Once the list becomes empty the lock is released, so the
    ''' next scan may start a batch of a different metal and purity.
    ''' </summary>
    Private Sub RemoveItem()
        If SelectedScannedItem Is Nothing Then Return

        _scannedItems.Remove(SelectedScannedItem)
        CalculateTotals()

        If _scannedItems.Count = 0 Then
            LockedMetal = ""
            LockedPurity = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Each total is the sum over all scanned items, rounded to 3 decimals with .NET's default
    ''' round-half-to-even. For example, Grwt values of 10.1234 and 5.0007 sum to 15.1241 and show
    ''' as 15.124, while a sum of exactly 2.0005 shows as 2.000. TotalQty counts items, so a bundle
    ''' adds one per child added.
    ''' </summary>
    Private Sub CalculateTotals()
        Me.TotalQty = _scannedItems.Count
        Me.TotalGrwt = Math.Round(_scannedItems.Sum(Function(x) x.Grwt), 3)
        Me.TotalStwt = Math.Round(_scannedItems.Sum(Function(x) x.Stwt), 3)
        Me.TotalDno = Math.Round(_scannedItems.Sum(Function(x) x.Dno), 3)
        Me.TotalDwt = Math.Round(_scannedItems.Sum(Function(x) x.Dwt), 3)
        Me.TotalAdwt = Math.Round(_scannedItems.Sum(Function(x) x.Adwt), 3)
        Me.TotalNtwt = Math.Round(_scannedItems.Sum(Function(x) x.Ntwt), 3)
    End Sub

    Public ReadOnly Property SaveCommand As New RelayCommand(AddressOf SaveTransfer)
    Private Sub SaveTransfer()
        ' These checks repeat the ones in ScanBarcode because the registers can be changed after
        ' items are scanned. The setters only warn and do not block.
        If SelectedFromRegisterId <= 0 OrElse SelectedToRegisterId <= 0 Then
            MessageBox.Show("Please select both Source and Destination registers.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        If SelectedFromRegisterId = SelectedToRegisterId Then
            MessageBox.Show("Source and Destination registers cannot be the same.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        If _scannedItems.Count = 0 Then
            MessageBox.Show("Please scan at least one barcode to transfer.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Whenever items exist the lock has been set, so GetValueOrDefault gives the first item's
        ' purity here. The totals are taken from the rounded values already on display.
        Dim header As New RegisterTransferHeaderModel() With {
            .BranchId = SelectedBranchId,
            .FromRegisterId = SelectedFromRegisterId,
            .ToRegisterId = SelectedToRegisterId,
            .Metal = LockedMetal,
            .Purity = LockedPurity.GetValueOrDefault(),
            .TotalQty = TotalQty,
            .TotalGrwt = TotalGrwt,
            .TotalStwt = TotalStwt,
            .TotalDno = TotalDno,
            .TotalDwt = TotalDwt,
            .TotalAdwt = TotalAdwt,
            .TotalNtwt = TotalNtwt
        }

        Try
            If MessageBox.Show($"Are you sure you want to save this Register Transfer of {TotalQty} barcode(s)?", "Confirm Save", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                ' The service receives a separate list, so later changes to ScannedItems do not
                ' affect what it was given. The success message reads TransferNo from the header
                ' after this call, so it shows whatever the service stored there.
                _service.SaveTransfer(header, New List(Of RegisterTransferDetailModel)(_scannedItems))
                MessageBox.Show($"Register Transfer saved successfully! Document No: {header.TransferNo}", "Success", MessageBoxButton.OK, MessageBoxImage.Information)
                ' The form is reset only after a confirmed save that did not throw. On failure the
                ' scanned items stay so the user can try again.
                ResetScreen()
            End If
        Catch ex As Exception
            MessageBox.Show($"Error saving register transfer: {ex.Message}", "Save Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Public ReadOnly Property ResetCommand As New RelayCommand(AddressOf ResetScreen)
    Private Sub ResetScreen()
        ' The items are cleared before the source id is set to 0. With the list already empty, the
        ' source setter does not ask for confirmation.
        ClearScannedItems()
        SelectedFromRegisterId = 0
        SelectedToRegisterId = 0
        BarcodeText = ""
        ' Refreshes the history so a transfer just saved appears in the list.
        LoadHistory()
    End Sub

    Private Sub ClearScannedItems()
        _scannedItems.Clear()
        LockedMetal = ""
        LockedPurity = Nothing
        ' Recalculating with an empty list sets every total back to 0.
        CalculateTotals()
    End Sub

    Public ReadOnly Property CancelTransferCommand As New RelayCommand(AddressOf CancelTransfer)
    Private Sub CancelTransfer()
        If SelectedHistoryRow Is Nothing Then
            MessageBox.Show("Please select a transfer record from the history panel to cancel.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' The history row must provide TransferId, TransferNo and Status columns. A missing column
        ' or an id that cannot be converted throws here, outside any Try block.
        Dim transferId = Convert.ToInt64(SelectedHistoryRow("TransferId"))
        Dim transferNo = SelectedHistoryRow("TransferNo").ToString()
        Dim status = SelectedHistoryRow("Status").ToString()

        ' The status comparison is exact and case-sensitive. Any other status value goes on to the
        ' confirmation.
        If status = "CANCELLED" Then
            MessageBox.Show("This transfer is already cancelled.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If MessageBox.Show($"Are you sure you want to cancel Register Transfer '{transferNo}'? This will return all transferred barcodes to their source registers.", "Confirm Cancellation", MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.Yes Then
            Try
                _service.CancelTransfer(transferId)
                MessageBox.Show($"Transfer '{transferNo}' has been cancelled successfully.", "Success", MessageBoxButton.OK, MessageBoxImage.Information)
                ' History reloads only after a successful cancel so that the row shows its new
                ' status.
                LoadHistory()
            Catch ex As Exception
                MessageBox.Show($"Error cancelling transfer: {ex.Message}", "Cancellation Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

End Class

' Drives the loss-and-recovery screen. It pulls pending manufacturing losses and their recovery
' history from MfgService into two grids, filtered by status, process and worker, and totals the
' loaded rows into footer figures. Choosing a pending loss seeds a draft recovery (recovered
' weight, purity, write-off, remarks), and each change to the recovered or write-off weight
' refreshes a remaining-balance preview. Posting checks the draft against the selected balance,
' saves it through the service, then reloads the grids so the new balances and history show. The
' constructor wires the commands and loads the lookups before the first pending-loss query, and
' any filter change that SetProperty accepts runs that query again.
Imports System.Collections.ObjectModel
Imports System.Windows

''' <summary>
''' ViewModel representing the MVVM interactions, live state, and calculations for the Loss and Recovery screen.
''' </summary>
Partial Public Class MfgLossRecoveryViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' One service instance serves every lookup, load and save on this screen.
    ''' </summary>
    Private ReadOnly _service As New MfgService()

    ' ── Lookup Dropdown Collections ──
    Private _StatusFilterList As ObservableCollection(Of String) = New ObservableCollection(Of String) From {"OPEN", "OVERDUE", "RECOVERED", "ALL"}
    ''' <summary>
    ''' These values feed SelectedStatusFilter, which starts at "OPEN" and is passed unchanged to
    ''' GetPendingLosses.
    ''' </summary>
    Public Property StatusFilterList() As ObservableCollection(Of String)
        Get
            Return _StatusFilterList
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            _StatusFilterList = value
        End Set
    End Property

    ''' <summary>
    ''' LoadFilterLookups refills this list, putting an "ALL PROCESSES" entry with Id 0 ahead of the
    ''' service's processes.
    ''' </summary>
    Private _ProcessesFilterList As ObservableCollection(Of MfgProcessMasterModel) = New ObservableCollection(Of MfgProcessMasterModel)()
    Public Property ProcessesFilterList() As ObservableCollection(Of MfgProcessMasterModel)
        Get
            Return _ProcessesFilterList
        End Get
        Set(ByVal value As ObservableCollection(Of MfgProcessMasterModel))
            _ProcessesFilterList = value
        End Set
    End Property

    ''' <summary>
    ''' LoadFilterLookups refills this list, putting an "ALL WORKERS" entry with Id 0 ahead of the
    ''' service's artisans.
    ''' </summary>
    Private _WorkersFilterList As ObservableCollection(Of MfgArtisanModel) = New ObservableCollection(Of MfgArtisanModel)()
    Public Property WorkersFilterList() As ObservableCollection(Of MfgArtisanModel)
        Get
            Return _WorkersFilterList
        End Get
        Set(ByVal value As ObservableCollection(Of MfgArtisanModel))
            _WorkersFilterList = value
        End Set
    End Property

    ' ── Filter Selection Bindings ──
    Private _selectedStatusFilter As String = "OPEN"
    Public Property SelectedStatusFilter() As String
        Get
            Return _selectedStatusFilter
        End Get
        Set(ByVal value As String)
            ' Each filter setter re-queries only when SetProperty returns True. A reload also
            ' replaces the selection and the draft recovery fields.
            If Me.SetProperty(_selectedStatusFilter, value, "SelectedStatusFilter") Then
                LoadPendingLosses()
            End If
        End Set
    End Property

    ''' <summary>
    ''' 0 is the starting value and the Id of the "ALL PROCESSES" entry. It is sent to
    ''' GetPendingLosses as is.
    ''' </summary>
    Private _selectedProcessFilterId As Integer = 0
    Public Property SelectedProcessFilterId() As Integer
        Get
            Return _selectedProcessFilterId
        End Get
        Set(ByVal value As Integer)
            If Me.SetProperty(_selectedProcessFilterId, value, "SelectedProcessFilterId") Then
                LoadPendingLosses()
            End If
        End Set
    End Property

    ''' <summary>
    ''' 0 is the starting value and the Id of the "ALL WORKERS" entry. It is sent to
    ''' GetPendingLosses as is.
    ''' </summary>
    Private _selectedWorkerFilterId As Integer = 0
    Public Property SelectedWorkerFilterId() As Integer
        Get
            Return _selectedWorkerFilterId
        End Get
        Set(ByVal value As Integer)
            If Me.SetProperty(_selectedWorkerFilterId, value, "SelectedWorkerFilterId") Then
                LoadPendingLosses()
            End If
        End Set
    End Property

    ' ── Balance & Grid Summary Metrics ──
    Private _totalOriginalLossWt As Decimal = 0.0000D
    ''' <summary>
    ''' Only LoadPendingLosses writes the footer totals. They are sums over the rows it just loaded,
    ''' so they follow the active filters.
    ''' </summary>
    Public Property TotalOriginalLossWt() As Decimal
        Get
            Return _totalOriginalLossWt
        End Get
        Set(ByVal value As Decimal)
            Me.SetProperty(_totalOriginalLossWt, value, "TotalOriginalLossWt")
        End Set
    End Property

    Private _totalRecoveredWt As Decimal = 0.0000D
    Public Property TotalRecoveredWt() As Decimal
        Get
            Return _totalRecoveredWt
        End Get
        Set(ByVal value As Decimal)
            Me.SetProperty(_totalRecoveredWt, value, "TotalRecoveredWt")
        End Set
    End Property

    Private _totalWriteOffWt As Decimal = 0.0000D
    Public Property TotalWriteOffWt() As Decimal
        Get
            Return _totalWriteOffWt
        End Get
        Set(ByVal value As Decimal)
            Me.SetProperty(_totalWriteOffWt, value, "TotalWriteOffWt")
        End Set
    End Property

    Private _totalPendingBalanceWt As Decimal = 0.0000D
    Public Property TotalPendingBalanceWt() As Decimal
        Get
            Return _totalPendingBalanceWt
        End Get
        Set(ByVal value As Decimal)
            Me.SetProperty(_totalPendingBalanceWt, value, "TotalPendingBalanceWt")
        End Set
    End Property

    ''' <summary>
    ''' Counts only rows that are overdue and still carry a positive pending balance.
    ''' </summary>
    Private _overdueRecordsCount As Integer = 0
    Public Property OverdueRecordsCount() As Integer
        Get
            Return _overdueRecordsCount
        End Get
        Set(ByVal value As Integer)
            Me.SetProperty(_overdueRecordsCount, value, "OverdueRecordsCount")
        End Set
    End Property

    ' ── Active Data Collection Grids ──
    Private _PendingLossesList As ObservableCollection(Of MfgLossPendingModel) = New ObservableCollection(Of MfgLossPendingModel)()
    ''' <summary>
    ''' LoadPendingLosses rebuilds this list in place with Clear and Add, so the bound grid keeps
    ''' the same collection instance. The setter raises no change notification.
    ''' </summary>
    Public Property PendingLossesList() As ObservableCollection(Of MfgLossPendingModel)
        Get
            Return _PendingLossesList
        End Get
        Set(ByVal value As ObservableCollection(Of MfgLossPendingModel))
            _PendingLossesList = value
        End Set
    End Property

    Private _RecoveryHistoryList As ObservableCollection(Of MfgLossRecoveryModel) = New ObservableCollection(Of MfgLossRecoveryModel)()
    ''' <summary>
    ''' Holds table 1 of the GetPendingLosses result. It stays empty when the service returns only
    ''' one table.
    ''' </summary>
    Public Property RecoveryHistoryList() As ObservableCollection(Of MfgLossRecoveryModel)
        Get
            Return _RecoveryHistoryList
        End Get
        Set(ByVal value As ObservableCollection(Of MfgLossRecoveryModel))
            _RecoveryHistoryList = value
        End Set
    End Property

    ' ── Active Loss Record Metadata ──
    Private _selectedPendingLoss As MfgLossPendingModel
    Public Property SelectedPendingLoss() As MfgLossPendingModel
        Get
            Return _selectedPendingLoss
        End Get
        Set(ByVal value As MfgLossPendingModel)
            ' When SetProperty accepts a new loss, the draft defaults to recovering the whole
            ' pending balance at that loss's purity with no write-off, so the preview starts at 0.
            If Me.SetProperty(_selectedPendingLoss, value, "SelectedPendingLoss") Then
                ' When the selection becomes Nothing, the draft fields keep their previous values.
                If value IsNot Nothing Then
                    ' Dynamically set initial recovery defaults to match selected loss
                    RecoveredWt = value.PendingBalanceWt
                    RecoveredPurity = value.Purity
                    WriteOffWt = 0.0000D
                    RecoveryRemarks = String.Format("Recovery against {0} ({1})", value.LossType, value.JobNo)
                    ' If the RecoveredWt and WriteOffWt setters report no change, they skip the
                    ' recalculation, so this call keeps the preview tied to the newly selected
                    ' loss.
                    RecalculateRemainingPreview()
                End If
            End If
            ' This is raised on every assignment, changed or not, so bindings to HasSelectedLoss
            ' refresh even when a reload re-selects.
            OnPropertyChanged("HasSelectedLoss")
        End Set
    End Property

    Public ReadOnly Property HasSelectedLoss As Boolean
        Get
            ' False when nothing is selected or the row's LossId is 0 or negative.
            ' ExecutePostLossRecovery applies the same test before saving.
            Return _selectedPendingLoss IsNot Nothing AndAlso _selectedPendingLoss.LossId > 0
        End Get
    End Property

    ' ── Recovery Processing Drafts ──
    Private _recoveredWt As Decimal = 0.0000D
    Public Property RecoveredWt() As Decimal
        Get
            Return _recoveredWt
        End Get
        Set(ByVal value As Decimal)
            ' Only the two weight fields trigger a recalculation. Purity and remarks have no
            ' effect on the preview.
            If Me.SetProperty(_recoveredWt, value, "RecoveredWt") Then
                RecalculateRemainingPreview()
            End If
        End Set
    End Property

    Private _recoveredPurity As Decimal = 91.6D
    Public Property RecoveredPurity() As Decimal
        Get
            Return _recoveredPurity
        End Get
        Set(ByVal value As Decimal)
            ' Purity is passed to SaveLossRecovery but plays no part in the preview or in
            ' validation.
            Me.SetProperty(_recoveredPurity, value, "RecoveredPurity")
        End Set
    End Property

    Private _writeOffWt As Decimal = 0.0000D
    Public Property WriteOffWt() As Decimal
        Get
            Return _writeOffWt
        End Get
        Set(ByVal value As Decimal)
            If Me.SetProperty(_writeOffWt, value, "WriteOffWt") Then
                RecalculateRemainingPreview()
            End If
        End Set
    End Property

    Private _remainingBalancePreview As Decimal = 0.0000D
    ''' <summary>
    ''' Display only. ExecutePostLossRecovery validates against PendingBalanceWt directly, not
    ''' against this value.
    ''' </summary>
    Public Property RemainingBalancePreview() As Decimal
        Get
            Return _remainingBalancePreview
        End Get
        Set(ByVal value As Decimal)
            Me.SetProperty(_remainingBalancePreview, value, "RemainingBalancePreview")
        End Set
    End Property

    ' Central Melted Gold (ID = 7)
    Private _centralRegisterId As Integer = 7
    ''' <summary>
    ''' Sent as the register argument of SaveLossRecovery. Nothing in this class assigns it after
    ''' initialisation.
    ''' </summary>
    Public Property CentralRegisterId() As Integer
        Get
            Return _centralRegisterId
        End Get
        Set(ByVal value As Integer)
            Me.SetProperty(_centralRegisterId, value, "CentralRegisterId")
        End Set
    End Property

    Private _recoveryRemarks As String = ""
    Public Property RecoveryRemarks() As String
        Get
            Return _recoveryRemarks
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_recoveryRemarks, value, "RecoveryRemarks")
        End Set
    End Property

    ''' <summary>
    ''' Previews what would remain on the selected loss: balance minus recovered minus write-off,
    ''' rounded to 3 decimals and floored at 0. Example: balance 5.000, recovered 3.250 and
    ''' write-off 1.000 give 0.750. Recovered 6.000 with no write-off gives -1.000, which is shown
    ''' as 0.
    ''' </summary>
    Private Sub RecalculateRemainingPreview()
        ' With no selection there is no balance to subtract from, so the preview reads 0.
        If _selectedPendingLoss Is Nothing Then
            RemainingBalancePreview = 0.0000D
            Return
        End If

        Dim balance = Math.Round(_selectedPendingLoss.PendingBalanceWt - (_recoveredWt + _writeOffWt), 3)
        ' The floor only hides over-entry in the preview. ExecutePostLossRecovery is what refuses
        ' totals above the balance.
        If balance < 0D Then balance = 0D
        RemainingBalancePreview = balance
    End Sub

    ' ── Commands ──
    Public Property RefreshCommand() As RelayCommand
        Get
            Return _RefreshCommand
        End Get
        Set(ByVal value As RelayCommand)
            _RefreshCommand = value
        End Set
    End Property
    Private _RefreshCommand As RelayCommand

    Public Property PostLossRecoveryCommand() As RelayCommand
        Get
            Return _PostLossRecoveryCommand
        End Get
        Set(ByVal value As RelayCommand)
            _PostLossRecoveryCommand = value
        End Set
    End Property
    Private _PostLossRecoveryCommand As RelayCommand

    Public Property FullWriteOffRestCommand() As RelayCommand
        Get
            Return _FullWriteOffRestCommand
        End Get
        Set(ByVal value As RelayCommand)
            _FullWriteOffRestCommand = value
        End Set
    End Property
    Private _FullWriteOffRestCommand As RelayCommand

    Public Sub New()
        ' Initialize Commands
        RefreshCommand = New RelayCommand(AddressOf LoadAllData, Nothing)
        PostLossRecoveryCommand = New RelayCommand(AddressOf ExecutePostLossRecovery, Nothing)
        FullWriteOffRestCommand = New RelayCommand(
            Sub()
                If SelectedPendingLoss IsNot Nothing Then
                    ' Writes off whatever the current recovered weight leaves. With a balance of
                    ' 5.000 and 3.250 recovered, this sets the write-off to 1.750 and the preview
                    ' to 0. If the recovered weight already covers or exceeds the balance, the
                    ' write-off becomes 0.
                    WriteOffWt = Math.Max(0D, Math.Round(SelectedPendingLoss.PendingBalanceWt - RecoveredWt, 3))
                End If
            End Sub, Nothing)

        ' Initial data load
        LoadAllData()
    End Sub

    ' ════════════════════════════════════════════════════════════════════════
    ' DATA LOADING & ASSEMBLY
    ' ════════════════════════════════════════════════════════════════════════

    Public Sub LoadAllData()
        ' A failure in either step shows a single message. If the lookups fail, the pending-loss
        ' query does not run.
        Try
            LoadFilterLookups()
            LoadPendingLosses()
        Catch ex As Exception
            MessageBox.Show("Error loading Loss Recovery screen: " & ex.Message, "Loss Recovery Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Both lists are cleared and rebuilt on every call, with the "all" entry at index 0 ahead of
    ''' the service rows.
    ''' </summary>
    Private Sub LoadFilterLookups()
        ' Load Processes Dropdown
        ProcessesFilterList.Clear()
        ' Its Id 0 matches the starting SelectedProcessFilterId, the value GetPendingLosses
        ' receives when no single process is chosen.
        ProcessesFilterList.Add(New MfgProcessMasterModel() With {.ProcessId = 0, .ProcessName = "ALL PROCESSES"})
        For Each proc In _service.GetProcesses(False)
            ProcessesFilterList.Add(proc)
        Next

        ' Load Workers Dropdown
        WorkersFilterList.Clear()
        ' Its Id 0 matches the starting SelectedWorkerFilterId in the same way.
        WorkersFilterList.Add(New MfgArtisanModel() With {.ArtisanId = 0, .ArtisanName = "ALL WORKERS"})
        For Each wkr In _service.GetArtisans(False)
            WorkersFilterList.Add(wkr)
        Next
    End Sub

    ''' <summary>
    ''' Runs the pending-loss query for the current filters and rebuilds both grids, the footer
    ''' totals and the selection from the result. Rows of table 0 become pending losses and are
    ''' summed; rows of table 1 become history. It is called by each filter setter, by LoadAllData
    ''' and after a post.
    ''' </summary>
    Public Sub LoadPendingLosses()
        Dim ds = _service.GetPendingLosses(SelectedStatusFilter, SelectedProcessFilterId, SelectedWorkerFilterId, 0)

        ' Clearing happens before the null check, so a Nothing result leaves empty grids, zero
        ' totals and no selection.
        PendingLossesList.Clear()
        RecoveryHistoryList.Clear()

        Dim sumOrig As Decimal = 0.0000D
        Dim sumRecovered As Decimal = 0.0000D
        Dim sumWriteOff As Decimal = 0.0000D
        Dim sumBalance As Decimal = 0.0000D
        Dim overdueCount As Integer = 0

        If ds IsNot Nothing Then
            ' ── Load Pending Losses Table (Index 0) ──
            If ds.Tables.Count > 0 Then
                ' Nullable columns fall back to "" or 0, and negative overdue days become 0. Dates
                ' become display strings. The other columns are converted directly, so a DBNull in
                ' them raises an exception to the caller.
                For Each r As DataRow In ds.Tables(0).Rows
                    Dim loss As New MfgLossPendingModel() With {
                        .LossId = Convert.ToInt32(r("loss_id")),
                        .OrigMfgTxnId = Convert.ToInt32(r("orig_mfg_txn_id")),
                        .JobId = Convert.ToInt32(r("job_id")),
                        .JobNo = r("job_no").ToString(),
                        .ProcessId = Convert.ToInt32(r("process_id")),
                        .ProcessName = r("process_name").ToString(),
                        .WorkerId = Convert.ToInt32(r("worker_id")),
                        .WorkerName = r("worker_name").ToString(),
                        .LossType = r("loss_type").ToString(),
                        .MaterialType = r("material_type").ToString(),
                        .Purity = Convert.ToDecimal(r("purity")),
                        .OriginalPendingWt = Convert.ToDecimal(r("original_pending_wt")),
                        .RecoveredWt = Convert.ToDecimal(r("recovered_wt")),
                        .WrittenOffWt = Convert.ToDecimal(r("written_off_wt")),
                        .PendingBalanceWt = Convert.ToDecimal(r("pending_balance_wt")),
                        .ExpectedRecoveryDate = If(IsDBNull(r("expected_recovery_date")), "", Convert.ToDateTime(r("expected_recovery_date")).ToString("dd-MMM-yyyy")),
                        .LossDate = If(IsDBNull(r("loss_date")), "", Convert.ToDateTime(r("loss_date")).ToString("dd-MMM-yyyy HH:mm")),
                        .Status = r("status").ToString(),
                        .OverdueDays = If(IsDBNull(r("overdue_days")), 0, Math.Max(0, Convert.ToInt32(r("overdue_days")))),
                        .Remarks = If(IsDBNull(r("remarks")), "", r("remarks").ToString())
                    }
                    PendingLossesList.Add(loss)

                    ' Sum statistics
                    sumOrig += loss.OriginalPendingWt
                    sumRecovered += loss.RecoveredWt
                    sumWriteOff += loss.WrittenOffWt
                    sumBalance += loss.PendingBalanceWt

                    ' A row counts only if it is overdue and still has a positive balance, so a
                    ' flagged row with a zero balance adds nothing.
                    If loss.IsOverdue AndAlso loss.PendingBalanceWt > 0D Then
                        overdueCount += 1
                    End If
                Next
            End If

            ' ── Load Recovery History Table (Index 1) ──
            If ds.Tables.Count > 1 Then
                ' Read only when the service returns a second table. stock_ledger_id, remarks and
                ' created_by fall back to 0 or "" on DBNull; the other columns are converted
                ' directly.
                For Each r As DataRow In ds.Tables(1).Rows
                    Dim recovery As New MfgLossRecoveryModel() With {
                        .RecoveryId = Convert.ToInt32(r("recovery_id")),
                        .RecoveryNo = r("recovery_no").ToString(),
                        .RecoveryDate = Convert.ToDateTime(r("recovery_date")).ToString("dd-MMM-yyyy HH:mm"),
                        .LossId = Convert.ToInt32(r("loss_id")),
                        .OrigMfgTxnId = Convert.ToInt32(r("orig_mfg_txn_id")),
                        .JobNo = r("job_no").ToString(),
                        .ProcessName = r("process_name").ToString(),
                        .WorkerName = r("worker_name").ToString(),
                        .RecoveredWt = Convert.ToDecimal(r("recovered_wt")),
                        .RecoveredPurity = Convert.ToDecimal(r("recovered_purity")),
                        .AssayStatus = r("assay_status").ToString(),
                        .UnrecoveredWriteoffWt = Convert.ToDecimal(r("unrecovered_writeoff_wt")),
                        .RemainingPendingWt = Convert.ToDecimal(r("remaining_pending_wt")),
                        .StockLedgerId = If(IsDBNull(r("stock_ledger_id")), 0L, Convert.ToInt64(r("stock_ledger_id"))),
                        .Remarks = If(IsDBNull(r("remarks")), "", r("remarks").ToString()),
                        .CreatedBy = If(IsDBNull(r("created_by")), "", r("created_by").ToString())
                    }
                    RecoveryHistoryList.Add(recovery)
                Next
            End If
        End If

        ' Update aggregate dashboard footers
        TotalOriginalLossWt = sumOrig
        TotalRecoveredWt = sumRecovered
        TotalWriteOffWt = sumWriteOff
        TotalPendingBalanceWt = sumBalance
        OverdueRecordsCount = overdueCount

        ' Auto-select first pending record
        If PendingLossesList.Count > 0 Then
            ' Assigning the first row runs the SelectedPendingLoss setter, which reseeds the draft
            ' to recover that row's full balance. After a post, this replaces the posted draft
            ' values.
            SelectedPendingLoss = PendingLossesList(0)
        Else
            ' An empty result clears the selection, which turns HasSelectedLoss False.
            SelectedPendingLoss = Nothing
        End If
    End Sub

    ' ════════════════════════════════════════════════════════════════════════
    ' BUSINESS CONTROLS & SAVING LOGIC
    ' ════════════════════════════════════════════════════════════════════════

    Private Sub ExecutePostLossRecovery()
        Try
            ' Mirrors HasSelectedLoss, so a missing or non-positive LossId never reaches the
            ' service.
            If SelectedPendingLoss Is Nothing OrElse SelectedPendingLoss.LossId <= 0 Then
                MessageBox.Show("Please select an open Pending Loss transaction from the grid first.", "Select Pending Loss", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' Either weight alone may be zero, but their sum must be positive.
            If RecoveredWt + WriteOffWt <= 0D Then
                MessageBox.Show("Please enter either Recovered Weight (g) or Unrecovered Write-Off Weight (g) > 0.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' Allows 0.001 g over the balance to absorb rounding. With a balance of 2.000, a total
            ' of 2.001 passes and 2.002 is refused.
            If RecoveredWt + WriteOffWt > SelectedPendingLoss.PendingBalanceWt + 0.001D Then
                MessageBox.Show(String.Format("Total of Recovered ({0:N3} g) + Write-Off ({1:N3} g) cannot exceed Pending Balance ({2:N3} g).", RecoveredWt, WriteOffWt, SelectedPendingLoss.PendingBalanceWt), "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' The returned string heads the success message. An exception here jumps to the outer
            ' Catch and skips the reload.
            Dim result = _service.SaveLossRecovery(SelectedPendingLoss.LossId, RecoveredWt, RecoveredPurity, WriteOffWt, CentralRegisterId, RecoveryRemarks)

            ' Reload records
            Try
                ' A separate Try reports a refresh failure after a successful save as a warning,
                ' not as a failed posting. The success message still follows.
                LoadPendingLosses()
            Catch reloadEx As Exception
                MessageBox.Show("Loss Recovery was posted, but the pending list could not be refreshed: " & reloadEx.Message, "Loss Recovery Refresh", MessageBoxButton.OK, MessageBoxImage.Warning)
            End Try

            ' Appends a fixed second line after the service's result text.
            MessageBox.Show(result & String.Format("{0}Recovered metal has been credited to Central Melted Gold Register (7=MGR).", Environment.NewLine), "Loss Recovery Posted", MessageBoxButton.OK, MessageBoxImage.Information)

        Catch ex As Exception
            ' Reached by failures in the save itself, and in that case the grids are not reloaded.
            MessageBox.Show("Error posting Loss Recovery: " & ex.Message, "Loss Recovery Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class

' Backs the manufacturing dashboard screen. It pulls counts, weights, job cards, process and
' worker reports and stock balances from an MfgService instance, and exposes them as bindable
' properties and collections. LoadDashboardData is the single loader: the constructor runs it
' once, and RefreshCommand and OpenNewJobCardCommand run it again. While walking the job cards it
' builds one progress row per job and also tallies jobs per current process, and that tally is
' then joined by process name onto the six-month pipeline report. Navigation works only through
' the optional portal view model, by running its commands or by switching its current view to the
' production view model.
Imports System.Collections.ObjectModel
Imports System.Windows.Threading

Partial Public Class MfgDashboardViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Each dashboard instance creates and keeps its own service, and every fetch in
    ''' LoadDashboardData goes through it.
    ''' </summary>
    Private ReadOnly _service As New MfgService()
    ''' <summary>
    ''' May be Nothing when constructed without a portal; every navigation command and
    ''' ExecuteOpenJobInProduction then do nothing.
    ''' </summary>
    Private ReadOnly _portalVM As ManufacturingPortalViewModel

    ' ==========================================
    ' ⭐ 1. TILE SUMMARY & TOTALS TRACKING CARDS
    ' ==========================================
    Private _totalJobsCount As Integer = 0
    ''' <summary>
    ''' Set from the number of job cards returned by the job list fetch, not from the dashboard
    ''' summary table.
    ''' </summary>
    Public Property TotalJobsCount As Integer
        Get
            Return _totalJobsCount
        End Get
        Set(value As Integer)
            ' SetProperty receives the property name as a literal string, so renaming a property
            ' means changing this text as well.
            SetProperty(_totalJobsCount, value, "TotalJobsCount")
        End Set
    End Property

    ''' <summary>
    ''' Read from the first row of the dashboard summary table. It becomes 0 when its column is
    ''' missing or null, but it keeps its old value when the table has no rows at all.
    ''' </summary>
    Private _activeJobsCount As Integer = 0
    Public Property ActiveJobsCount As Integer
        Get
            Return _activeJobsCount
        End Get
        Set(value As Integer)
            SetProperty(_activeJobsCount, value, "ActiveJobsCount")
        End Set
    End Property

    Private _pendingJobsCount As Integer = 0
    Public Property PendingJobsCount As Integer
        Get
            Return _pendingJobsCount
        End Get
        Set(value As Integer)
            SetProperty(_pendingJobsCount, value, "PendingJobsCount")
        End Set
    End Property

    Private _completedJobsCount As Integer = 0
    Public Property CompletedJobsCount As Integer
        Get
            Return _completedJobsCount
        End Get
        Set(value As Integer)
            SetProperty(_completedJobsCount, value, "CompletedJobsCount")
        End Set
    End Property

    Private _totalDesignsCount As Integer = 0
    Public Property TotalDesignsCount As Integer
        Get
            Return _totalDesignsCount
        End Get
        Set(value As Integer)
            SetProperty(_totalDesignsCount, value, "TotalDesignsCount")
        End Set
    End Property

    ''' <summary>
    ''' Unlike the job counts, this weight is only assigned when its column exists and is not null,
    ''' so otherwise the previous value stays on screen.
    ''' </summary>
    Private _metalInProcessWt As Decimal = 0D
    Public Property MetalInProcessWt As Decimal
        Get
            Return _metalInProcessWt
        End Get
        Set(value As Decimal)
            SetProperty(_metalInProcessWt, value, "MetalInProcessWt")
        End Set
    End Property

    ''' <summary>
    ''' Sum over all job cards of the standard gold issued weight, or of the target gross weight for
    ''' a job whose standard weight is zero or less.
    ''' </summary>
    Private _totalGoldIssuedWt As Decimal = 0D
    Public Property TotalGoldIssuedWt As Decimal
        Get
            Return _totalGoldIssuedWt
        End Get
        Set(value As Decimal)
            SetProperty(_totalGoldIssuedWt, value, "TotalGoldIssuedWt")
        End Set
    End Property

    Private _totalAlloyIssuedWt As Decimal = 0D
    Public Property TotalAlloyIssuedWt As Decimal
        Get
            Return _totalAlloyIssuedWt
        End Get
        Set(value As Decimal)
            SetProperty(_totalAlloyIssuedWt, value, "TotalAlloyIssuedWt")
        End Set
    End Property

    ''' <summary>
    ''' Plain sum of each job card's scrap returned weight, recomputed from zero on every load.
    ''' </summary>
    Private _totalScrapReturnedWt As Decimal = 0D
    Public Property TotalScrapReturnedWt As Decimal
        Get
            Return _totalScrapReturnedWt
        End Get
        Set(value As Decimal)
            SetProperty(_totalScrapReturnedWt, value, "TotalScrapReturnedWt")
        End Set
    End Property

    ''' <summary>
    ''' Assigned under the same rule as MetalInProcessWt: a missing or null column leaves the
    ''' previous value in place.
    ''' </summary>
    Private _totalPendingLossWt As Decimal = 0D
    Public Property TotalPendingLossWt As Decimal
        Get
            Return _totalPendingLossWt
        End Get
        Set(value As Decimal)
            SetProperty(_totalPendingLossWt, value, "TotalPendingLossWt")
        End Set
    End Property

    ' ==========================================
    ' ⭐ 2. MODERN LIST COLLECTIONS
    ' ==========================================
    Public Property JobProgressList As New ObservableCollection(Of MfgJobProgressItem)()
    ''' <summary>
    ''' Rebuilt on each load with one item per process report row, and the active-job count is
    ''' joined in by process name.
    ''' </summary>
    Public Property StagePipelineList As New ObservableCollection(Of MfgStagePipelineSummaryItem)()
    ''' <summary>
    ''' The loader replaces this with a new view rather than filling it in place, so the change is
    ''' announced by hand after assignment. When the worker report returns no table, the old view
    ''' remains.
    ''' </summary>
    Public Property WorkerSummaryList As DataView
    ''' <summary>
    ''' Holds only stock rows whose register ID is in the fixed set checked in LoadDashboardData.
    ''' </summary>
    Public Property StockRegistersList As New ObservableCollection(Of MfgStockRegisterBalanceModel)()

    ' Selection Tracking
    Private _selectedJobProgressItem As MfgJobProgressItem
    ''' <summary>
    ''' Fallback job for ExecuteOpenJobInProduction when the command runs without a job as its
    ''' parameter.
    ''' </summary>
    Public Property SelectedJobProgressItem As MfgJobProgressItem
        Get
            Return _selectedJobProgressItem
        End Get
        Set(value As MfgJobProgressItem)
            SetProperty(_selectedJobProgressItem, value, "SelectedJobProgressItem")
        End Set
    End Property

    ' ==========================================
    ' ⭐ 3. DASHBOARD COMMANDS
    ' ==========================================
    Public Property RefreshCommand As RelayCommand
    Public Property OpenNewJobCardCommand As RelayCommand
    Public Property GoToDesignCreationCommand As RelayCommand
    Public Property GoToProductionCommand As RelayCommand
    Public Property GoToLossRecoveryCommand As RelayCommand
    Public Property GoToReportsCommand As RelayCommand
    Public Property OpenSelectedJobInProductionCommand As RelayCommand

    ' ==========================================
    ' ⭐ 4. CONSTRUCTOR
    ' ==========================================
    Public Sub New(Optional portalVM As ManufacturingPortalViewModel = Nothing)
        _portalVM = portalVM

        ' Reloads every card and list. It is wired before the first load below.
        RefreshCommand = New RelayCommand(AddressOf LoadDashboardData)

        ' Opens the job card modal on the production view model and, once that call returns,
        ' reloads the dashboard. Without a portal it does neither.
        OpenNewJobCardCommand = New RelayCommand(
            Sub()
                If _portalVM IsNot Nothing Then
                    _portalVM.ProductionVM.OpenNewJobCardModal()
                    ' Refresh dashboard data cards instantly right after save/reopen
                    LoadDashboardData()
                End If
            End Sub)

        GoToDesignCreationCommand = New RelayCommand(
            Sub()
                ' The null-conditional calls make these four navigation commands do nothing when
                ' the portal or its command is missing.
                _portalVM?.ShowDesignCreationCommand?.Execute(Nothing)
            End Sub)

        GoToProductionCommand = New RelayCommand(
            Sub()
                _portalVM?.ShowProductionCommand?.Execute(Nothing)
            End Sub)

        GoToLossRecoveryCommand = New RelayCommand(
            Sub()
                _portalVM?.ShowLossRecoveryCommand?.Execute(Nothing)
            End Sub)

        GoToReportsCommand = New RelayCommand(
            Sub()
                _portalVM?.ShowReportsCommand?.Execute(Nothing)
            End Sub)

        OpenSelectedJobInProductionCommand = New RelayCommand(AddressOf ExecuteOpenJobInProduction)

        ' The first load runs during construction, so creating the view model performs every
        ' service call and may show the failure message box.
        LoadDashboardData()
    End Sub

    ' ==========================================
    ' ⭐ 5. BEHAVIOR METHODS
    ' ==========================================
Public Sub ExecuteOpenJobInProduction(Optional param As Object = Nothing)
    ' A job passed as the command parameter takes priority. Any other parameter type falls back to
    ' the current selection.
    Dim progItem = TryCast(param, MfgJobProgressItem)
    If progItem Is Nothing Then progItem = SelectedJobProgressItem

    If progItem IsNot Nothing AndAlso _portalVM IsNot Nothing Then
        ' Production data is reloaded first, so the search below runs against its current job
        ' list.
        _portalVM.ProductionVM.LoadAllWorkspaceData()

        ' Matches on either ID or job number, taking the first hit in list order.
        Dim match = _portalVM.ProductionVM.JobsList.FirstOrDefault(
            Function(j) j.JobId = progItem.JobId OrElse j.JobNo = progItem.JobNo)

        ' When nothing matches, the production view keeps whatever job it had selected, but the
        ' view switch below still happens.
        If match IsNot Nothing Then
            _portalVM.ProductionVM.SelectedJob = match
        End If

        ' ✅ JustSwitch workspace view using ProductionVM
        _portalVM.CurrentViewModel = _portalVM.ProductionVM
    End If
End Sub

    Public Sub LoadDashboardData()
        ' Any exception ends the load and shows a message. Values and lists already filled keep their
        ' new contents. A list cleared before its fetch stays empty.
        Try
            ' 1. Fetch compiled dashboard counts
            Dim ds As DataSet = _service.LoadDashboard()

            ' Only the first row of the first table is read. An empty or missing dataset skips
            ' this block and leaves all five values as they were.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim dt = ds.Tables(0)
                Dim r = dt.Rows(0)

                ActiveJobsCount = If(dt.Columns.Contains("ActiveJobsCount") AndAlso Not IsDBNull(r("ActiveJobsCount")), Convert.ToInt32(r("ActiveJobsCount")), 0)
                PendingJobsCount = If(dt.Columns.Contains("PendingJobsCount") AndAlso Not IsDBNull(r("PendingJobsCount")), Convert.ToInt32(r("PendingJobsCount")), 0)
                CompletedJobsCount = If(dt.Columns.Contains("CompletedJobsCount") AndAlso Not IsDBNull(r("CompletedJobsCount")), Convert.ToInt32(r("CompletedJobsCount")), 0)
                If dt.Columns.Contains("MetalInProcessWt") AndAlso Not IsDBNull(r("MetalInProcessWt")) Then MetalInProcessWt = Convert.ToDecimal(r("MetalInProcessWt"))
                If dt.Columns.Contains("TotalPendingLossWt") AndAlso Not IsDBNull(r("TotalPendingLossWt")) Then TotalPendingLossWt = Convert.ToDecimal(r("TotalPendingLossWt"))
            End If

            ' 2. Total Designs Count fetch
            Dim designs = _service.GetDesigns()
            ' Any non-null designs result is counted, so an empty one gives 0.
            TotalDesignsCount = If(designs IsNot Nothing, designs.Count, 0)

            ' 3. Load dynamic total processes dynamically from the real process master to support unlisted custom steps
            Dim allProcs = _service.GetProcesses(False)
            ' The number of processes is the denominator for every job's progress. With no process
            ' list or an empty one it falls back to 10, so an unmatched job then shows Stage 1/10.
            Dim totalStepsCount As Integer = If(allProcs IsNot Nothing AndAlso allProcs.Count > 0, allProcs.Count, 10)

            ' 4. Dynamic Teal Progress Tracking: Fetch actual open jobs list and dynamically calculate custom gold issued/wastage
            Dim allJobs = _service.GetJobCardsList()
            TotalJobsCount = allJobs.Count
            ' The three totals below are summed in locals and only assigned after the loop, while
            ' this list is refilled row by row as jobs are read.
            JobProgressList.Clear()

            Dim sumGoldIssued As Decimal = 0D
            Dim sumAlloyIssued As Decimal = 0D
            Dim sumScrapReturned As Decimal = 0D
            ' Counts jobs per current process name, ignoring case, for the pipeline's active-job
            ' column. It is keyed by the job's own text, so a name that is absent from the
            ' pipeline report is counted but never shown.
            Dim stageTransactionCounters As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

            For Each job In allJobs
                ' A job with standard gold weight 0 and target gross weight 12.5 adds 12.5 here.
                sumGoldIssued += If(job.StdGoldIssuedWt > 0D, job.StdGoldIssuedWt, job.TargetGrossWt)
                sumAlloyIssued += job.AlloyIssuedWt
                sumScrapReturned += job.ScrapReturnedWt

                ' Dynamical computation of step
                Dim dynStep As Integer = 1

                ' Completed jobs jump straight to the last step and are left out of the
                ' per-process tally. Other jobs need a current process and a loaded process list
                ' to move off step 1.
                If String.Equals(job.Status, "Completed", StringComparison.OrdinalIgnoreCase) Then
                    dynStep = totalStepsCount
                ElseIf Not String.IsNullOrWhiteSpace(job.CurrentProcess) AndAlso allProcs IsNot Nothing Then
                    Dim procMatch = allProcs.FirstOrDefault(Function(p) String.Equals(p.ProcessName, job.CurrentProcess, StringComparison.OrdinalIgnoreCase))
                    If procMatch IsNot Nothing Then
                        ' The sequence number is clamped into 1 to totalStepsCount. For example,
                        ' with 8 processes a sequence of 12 shows as step 8 and a sequence of 0 as
                        ' step 1.
                        dynStep = Math.Max(1, Math.Min(totalStepsCount, procMatch.SequenceNo))
                    End If

                    ' ⭐ Increment THIS SPECIFIC JOB'S current transaction stage counter incrementally
                    If Not stageTransactionCounters.ContainsKey(job.CurrentProcess) Then
                        stageTransactionCounters(job.CurrentProcess) = 0
                    End If
                    stageTransactionCounters(job.CurrentProcess) += 1
                End If

                ' 5. Smart Percentage calculation factoring pending "Not Started" job signals which put the bar at 10%
                Dim calculatedPct As Double = Math.Round((CDbl(dynStep) / totalStepsCount) * 100.0, 0)
                ' A Pending job still on step 1 is pinned to 10% whatever the step count. A
                ' Pending job matched to a later step keeps its computed value.
                If String.Equals(job.Status, "Pending", StringComparison.OrdinalIgnoreCase) AndAlso dynStep = 1 Then
                    calculatedPct = 10.0
                ElseIf String.Equals(job.Status, "Completed", StringComparison.OrdinalIgnoreCase) Then
                    calculatedPct = 100.0
                End If

                ' Completed jobs get a fixed process text and a label built from totalStepsCount.
                ' SourceJob carries the original job card, while ExecuteOpenJobInProduction
                ' matches by JobId and JobNo instead.
                JobProgressList.Add(New MfgJobProgressItem() With {
                    .JobId = job.JobId,
                    .JobNo = job.JobNo,
                    .JobDateText = job.JobDate.ToString("dd/MM/yyyy"),
                    .ItemName = job.ItemName,
                    .CategoryName = job.CategoryName,
                    .DesignCode = If(String.IsNullOrWhiteSpace(job.DesignCode), "Not Attached", job.DesignCode),
                    .PurityAndColour = $"{job.CaratPurity} ({job.TargetPurity:N2}%) • {job.TargetColour}",
                    .UnitsDisplay = job.UnitsDisplay,
                    .GoldWt = job.WeightDisplay,
                    .ScrapWt = job.ScrapReturnedWt,
                    .PendingLossWt = job.PendingLossWt,
                    .CurrentProcess = If(String.Equals(job.Status, "Completed", StringComparison.OrdinalIgnoreCase), "10. Quality Checking (Done)", job.CurrentProcess),
                    .Status = job.Status,
                    .StageStepNumber = dynStep,
                    .TotalStages = totalStepsCount,
                    .ProgressPct = calculatedPct,
                    .ProgressLabel = If(String.Equals(job.Status, "Completed", StringComparison.OrdinalIgnoreCase), $"Completed ({totalStepsCount}/{totalStepsCount} • 100%)", $"Stage {dynStep}/{totalStepsCount} ({calculatedPct:0}%)"),
                    .SourceJob = job
                })
            Next

            ' Assigned only after the whole job loop has run, so a failure inside the loop leaves
            ' the three previous totals untouched.
            TotalGoldIssuedWt = sumGoldIssued
            TotalAlloyIssuedWt = sumAlloyIssued
            TotalScrapReturnedWt = sumScrapReturned

            ' 3. Compile Exact Six-Month Pipeline from recorded factual step movements
            StagePipelineList.Clear()
            ' Both reports cover six months back through tomorrow's date, so the window reaches
            ' past today. The remaining arguments are passed as fixed values.
            Dim dsPipeline As DataSet = _service.GetMfgReports("PROCESS", DateTime.Today.AddMonths(-6), DateTime.Today.AddDays(1), 0, 0, 0, "ALL", "PROCESS_TO_WORKER", "")

            If dsPipeline IsNot Nothing AndAlso dsPipeline.Tables.Count > 0 Then
                For Each pRow As DataRow In dsPipeline.Tables(0).Rows
                    ' A null process name becomes an empty string, which finds no active-job tally
                    ' and shows 0.
                    Dim procName As String = If(IsDBNull(pRow("ProcessName")), "", pRow("ProcessName").ToString())
                    ' The dictionary ignores case, so a report name that differs from a job's
                    ' process only in letter case still picks up that job's count.
                    Dim activeCount As Integer = If(stageTransactionCounters.ContainsKey(procName), stageTransactionCounters(procName), 0)

                    StagePipelineList.Add(New MfgStagePipelineSummaryItem() With {
                    .SequenceNo = If(IsDBNull(pRow("SequenceNo")), 1, Convert.ToInt32(pRow("SequenceNo"))),
                    .ProcessName = procName,
                    .ProcessCategory = If(IsDBNull(pRow("ProcessCategory")), "", pRow("ProcessCategory").ToString()),
                    .ActiveJobsAtStage = activeCount,
                    .TransactionsCount = If(IsDBNull(pRow("TransactionsCount")), 0, Convert.ToInt32(pRow("TransactionsCount"))),
                    .WeightIn = If(IsDBNull(pRow("WeightIn")), 0D, Convert.ToDecimal(pRow("WeightIn"))),
                    .WeightOut = If(IsDBNull(pRow("WeightOut")), 0D, Convert.ToDecimal(pRow("WeightOut"))),
                    .ScrapWt = If(IsDBNull(pRow("ScrapReturnedWt")), 0D, Convert.ToDecimal(pRow("ScrapReturnedWt"))),
                    .RecoverableLossWt = If(IsDBNull(pRow("RecoverableLossWt")), 0D, Convert.ToDecimal(pRow("RecoverableLossWt"))),
                    .WipBalanceWt = If(IsDBNull(pRow("WipBalanceWt")), 0D, Convert.ToDecimal(pRow("WipBalanceWt")))
                })
                Next
            End If

            ' 4. Compile Six-Month Worker performance summary list
            Dim dsWorkers As DataSet = _service.GetMfgReports("WORKER", DateTime.Today.AddMonths(-6), DateTime.Today.AddDays(1), 0, 0, 0, "ALL", "PROCESS_TO_WORKER", "")
            If dsWorkers IsNot Nothing AndAlso dsWorkers.Tables.Count > 0 Then
                ' Only the first table's default view is bound, so sorting or filtering applied to
                ' that view from the screen works on the report table itself.
                WorkerSummaryList = dsWorkers.Tables(0).DefaultView
                OnPropertyChanged(NameOf(WorkerSummaryList))
            End If

            ' 5. Compile active darbaar warehouse register balance segments list using real warehouse stock data
            StockRegistersList.Clear()
            Dim dsStock As DataSet = _service.GetStockRegistersForMfg()
            If dsStock IsNot Nothing AndAlso dsStock.Tables.Count > 0 Then
                Dim stockDt = dsStock.Tables(0)
                For Each row As DataRow In stockDt.Rows
                    ' A missing or null RegisterID reads as 0, which is not in the accepted set,
                    ' so such rows are dropped.
                    Dim rId As Integer = If(stockDt.Columns.Contains("RegisterID") AndAlso Not IsDBNull(row("RegisterID")), Convert.ToInt32(row("RegisterID")), 0)
                    ' Only these eight register IDs are kept. Rows appear in the table's own
                    ' order, not in the order written here.
                    If rId = 22 OrElse rId = 23 OrElse rId = 7 OrElse rId = 4 OrElse rId = 5 OrElse rId = 6 OrElse rId = 8 OrElse rId = 9 Then
                        StockRegistersList.Add(New MfgStockRegisterBalanceModel() With {
                        .RegisterId = rId,
                        .RegisterCode = If(stockDt.Columns.Contains("RegisterCode") AndAlso Not IsDBNull(row("RegisterCode")), row("RegisterCode").ToString(), ""),
                        .RegisterName = If(stockDt.Columns.Contains("RegisterName") AndAlso Not IsDBNull(row("RegisterName")), row("RegisterName").ToString(), ""),
                        .AvailableGrwt = If(stockDt.Columns.Contains("AvailableGrwt") AndAlso Not IsDBNull(row("AvailableGrwt")), Convert.ToDecimal(row("AvailableGrwt")), 0D),
                        .AvailableNtwt = If(stockDt.Columns.Contains("AvailableNtwt") AndAlso Not IsDBNull(row("AvailableNtwt")), Convert.ToDecimal(row("AvailableNtwt")), 0D)
                    })
                    End If
                Next
            End If

        Catch ex As Exception
            ' Shown modally from inside the loader, so a failure during the constructor's first
            ' load holds construction until the message is dismissed.
            MsgBox("Dashboard data could not be loaded: " & ex.Message, MsgBoxStyle.Exclamation, "Manufacturing Dashboard")
        End Try
    End Sub

End Class

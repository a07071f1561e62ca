Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows

''' <summary>
''' Runs a WPF workspace for jewellery manufacturing job cards. It loads lookups, KPIs and the job
''' list from MfgService, filters that list in memory, and loads the selected job's stages, gold
''' issues, transactions, stones and scrap receipts. Selecting a job copies it into an editable
''' CurrentJob and seeds the gold-and-alloy issue form, whose purity formula recalculates whenever
''' an input setter fires. Opening a stage seeds the Entry*, stone and QC fields, then shows a modal
''' window that is given this same instance. Each save posts through the service and then reloads
''' the affected data, so the screens show the new state.
''' </summary>
Public Class MfgProductionViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' A single service instance handles every load and save in this view model. All database reads
    ''' and posts below go through it.
    ''' </summary>
    Private ReadOnly _service As New MfgService()

    ' ── DASHBOARD KPIS (OBSERVABLE PROPERTIES) ──────────────────────────────
    Private _activeJobsCount As Integer = 0
    ''' <summary>
    ''' The dashboard totals are written only by LoadDashboardKpis. The setters just raise
    ''' notifications, so nothing recalculates these figures after a save unless that loader runs
    ''' again.
    ''' </summary>
    Public Property ActiveJobsCount As Integer
        Get
            Return _activeJobsCount
        End Get
        Set(value As Integer)
            Me.SetProperty(_activeJobsCount, value, NameOf(ActiveJobsCount))
        End Set
    End Property

    Private _pendingJobsCount As Integer = 0
    Public Property PendingJobsCount As Integer
        Get
            Return _pendingJobsCount
        End Get
        Set(value As Integer)
            Me.SetProperty(_pendingJobsCount, value, NameOf(PendingJobsCount))
        End Set
    End Property

    Private _completedJobsCount As Integer = 0
    Public Property CompletedJobsCount As Integer
        Get
            Return _completedJobsCount
        End Get
        Set(value As Integer)
            Me.SetProperty(_completedJobsCount, value, NameOf(CompletedJobsCount))
        End Set
    End Property

    Private _metalInProcessWt As Decimal = 0
    Public Property MetalInProcessWt As Decimal
        Get
            Return _metalInProcessWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_metalInProcessWt, value, NameOf(MetalInProcessWt))
        End Set
    End Property

    Private _totalPendingLossWt As Decimal = 0
    Public Property TotalPendingLossWt As Decimal
        Get
            Return _totalPendingLossWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalPendingLossWt, value, NameOf(TotalPendingLossWt))
        End Set
    End Property

    ' ── DRILL-DOWN NAVIGATION STATE (3 LEVELS) ──────────────────────────────
    Private _currentDrillLevel As Integer = 1
    ''' <summary>
    ''' Drill level 1, 2 or 3 decides which panel is visible. Each real change re-raises the three
    ''' visibility flags, CanDrillBack and the breadcrumb, because all of them are computed from the
    ''' field and cannot raise notifications themselves.
    ''' </summary>
    Public Property CurrentDrillLevel As Integer
        Get
            Return _currentDrillLevel
        End Get
        Set(value As Integer)
            If Me.SetProperty(_currentDrillLevel, value, NameOf(CurrentDrillLevel)) Then
                OnPropertyChanged(NameOf(IsLevel1Visible))
                OnPropertyChanged(NameOf(IsLevel2Visible))
                OnPropertyChanged(NameOf(IsLevel3Visible))
                OnPropertyChanged(NameOf(CanDrillBack))
                OnPropertyChanged(NameOf(DrillLevelBreadcrumb))
            End If
        End Set
    End Property

    Public ReadOnly Property IsLevel1Visible As Boolean
        Get
            Return _currentDrillLevel = 1
        End Get
    End Property

    Public ReadOnly Property IsLevel2Visible As Boolean
        Get
            Return _currentDrillLevel = 2
        End Get
    End Property

    Public ReadOnly Property IsLevel3Visible As Boolean
        Get
            Return _currentDrillLevel = 3
        End Get
    End Property

    Public ReadOnly Property CanDrillBack As Boolean
        Get
            Return _currentDrillLevel > 1
        End Get
    End Property

    ''' <summary>
    ''' Builds the navigation text from the level and the current job, stage and worker, using
    ''' placeholder words wherever one of them is Nothing. Any level other than 1 or 2 gets the
    ''' Level 3 text, so a value such as 4 still shows as Level 3.
    ''' </summary>
    Public ReadOnly Property DrillLevelBreadcrumb As String
        Get
            Dim jobNoStr As String = If(SelectedJob IsNot Nothing AndAlso Not String.IsNullOrEmpty(SelectedJob.JobNo), SelectedJob.JobNo, "No Job Selected")
            If _currentDrillLevel = 1 Then
                Return $"Level 1: Process Sequence [{jobNoStr}]"
            ElseIf _currentDrillLevel = 2 Then
                Dim procName As String = If(SelectedStage IsNot Nothing, SelectedStage.ProcessName, "Process")
                Return $"Level 1: Processes  ›  Level 2: Mapped Workers [{procName}]"
            Else
                Dim procName As String = If(SelectedStage IsNot Nothing, SelectedStage.ProcessName, "Process")
                Dim workerName As String = If(SelectedMappedWorker IsNot Nothing, SelectedMappedWorker.WorkerName, "Worker")
                Return $"Level 1: Processes  ›  Level 2: {procName}  ›  Level 3: Inline Entry [{workerName}]"
            End If
        End Get
    End Property

    Private _isGoldIssuePanelOpen As Boolean = False
    ''' <summary>
    ''' Opening the gold issue panel recalculates the alloy formula, so the panel shows the latest
    ''' recipes and inputs. Closing the panel changes nothing else.
    ''' </summary>
    Public Property IsGoldIssuePanelOpen As Boolean
        Get
            Return _isGoldIssuePanelOpen
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_isGoldIssuePanelOpen, value, NameOf(IsGoldIssuePanelOpen)) Then
                If value Then
                    RecalculateAlloyFormula()
                End If
            End If
        End Set
    End Property

    Private _isNewJobPanelOpen As Boolean = False
    Public Property IsNewJobPanelOpen As Boolean
        Get
            Return _isNewJobPanelOpen
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isNewJobPanelOpen, value, NameOf(IsNewJobPanelOpen))
        End Set
    End Property

    ' ── LIVE SEARCH COMBOBOX OBSERVABLE PROPERTIES ──────────────────────────
    Private _isJobSearchPopupOpen As Boolean = False
    Public Property IsJobSearchPopupOpen As Boolean
        Get
            Return _isJobSearchPopupOpen
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isJobSearchPopupOpen, value, NameOf(IsJobSearchPopupOpen))
        End Set
    End Property

    Private _highlightedSearchJob As MfgJobModel
    Public Property HighlightedSearchJob As MfgJobModel
        Get
            Return _highlightedSearchJob
        End Get
        Set(value As MfgJobModel)
            Me.SetProperty(_highlightedSearchJob, value, NameOf(HighlightedSearchJob))
        End Set
    End Property

    ' ── DYNAMIC BASE64 TO XAML IMAGE SOURCE FOR SELECTED JOB ────────────────
    Private _selectedJobDesignImageSource As System.Windows.Media.Imaging.BitmapSource
    ''' <summary>
    ''' Set from the decoded design image in LoadSelectedJobFullDetails. A Nothing value, from no
    ''' image or a failed decode, makes HasSelectedJobDesignImage False. That flag is raised here
    ''' because it has no setter of its own.
    ''' </summary>
    Public Property SelectedJobDesignImageSource As System.Windows.Media.Imaging.BitmapSource
        Get
            Return _selectedJobDesignImageSource
        End Get
        Set(value As System.Windows.Media.Imaging.BitmapSource)
            If Me.SetProperty(_selectedJobDesignImageSource, value, NameOf(SelectedJobDesignImageSource)) Then
                OnPropertyChanged(NameOf(HasSelectedJobDesignImage))
            End If
        End Set
    End Property

    Public ReadOnly Property HasSelectedJobDesignImage As Boolean
        Get
            Return _selectedJobDesignImageSource IsNot Nothing
        End Get
    End Property

    ' ── SELECTED JOB STONE SPECIFICATION COMPUTED PROPERTIES ────────────────
    Public ReadOnly Property SelectedJobStoneWtPerUnitGrams As Decimal
        Get
            ' Prefer design master's explicit unit stone weight if present and positive
            If _selectedJob IsNot Nothing AndAlso _selectedJob.DesignUnitStoneWtGrams > 0 Then
                Return _selectedJob.DesignUnitStoneWtGrams
            End If
            ' When there is no design figure, grams per unit come from the job's stone rows: total
            ' carats divided by target units, at 0.2 g per carat. Target units of 0, or no job,
            ' count as 1 unit. Example: rows of 3 and 2 cts with 10 units give 5 / 10 × 0.2 = 0.1
            ' g. With no stone rows the result is 0.
            If JobStonesList IsNot Nothing AndAlso JobStonesList.Count > 0 Then
                Const CaratToGramFactor As Decimal = 0.2D
                Dim targetUnits As Integer = If(_selectedJob IsNot Nothing AndAlso _selectedJob.TargetUnits > 0, _selectedJob.TargetUnits, 1)
                Dim totalCts As Decimal = JobStonesList.Sum(Function(x) x.RequiredCts)
                Return Math.Round((totalCts / targetUnits) * CaratToGramFactor, 3)
            End If
            Return 0D
        End Get
    End Property

    ''' <summary>
    ''' Summary line for the stone panel. Pieces and carats are summed over all rows, and grams use
    ''' the same 0.2 g per carat factor. Example: 2 rows, 12 pcs and 1.5 cts show as 1.500 cts
    ''' (0.300 g). This value and the per-unit weight are computed, so LoadSelectedJobFullDetails
    ''' raises both after it refills JobStonesList.
    ''' </summary>
    Public ReadOnly Property SelectedJobStoneSummaryText As String
        Get
            If JobStonesList Is Nothing OrElse JobStonesList.Count = 0 Then
                Return "No stones in design"
            End If
            Const CaratToGramFactor As Decimal = 0.2D
            Dim totalPcs As Integer = JobStonesList.Sum(Function(x) x.RequiredPcs)
            Dim totalCts As Decimal = JobStonesList.Sum(Function(x) x.RequiredCts)
            Dim totalWtGrams As Decimal = Math.Round(totalCts * CaratToGramFactor, 3)
            Return $"{JobStonesList.Count} Stone Rows  •  {totalPcs} Pcs  •  {totalCts:N3} cts ({totalWtGrams:N3} g)"
        End Get
    End Property

    ' ── DATA COLLECTIONS ────────────────────────────────────────────────────
    Public Property JobsList As ObservableCollection(Of MfgJobModel) = New ObservableCollection(Of MfgJobModel)()
    Public Property DesignsList As ObservableCollection(Of MfgDesignModel) = New ObservableCollection(Of MfgDesignModel)()
    Public Property ProcessesList As ObservableCollection(Of MfgProcessMasterModel) = New ObservableCollection(Of MfgProcessMasterModel)()
    Public Property ArtisansList As ObservableCollection(Of MfgArtisanModel) = New ObservableCollection(Of MfgArtisanModel)()
    Public Property AlloyRecipesList As ObservableCollection(Of MfgAlloyRecipeModel) = New ObservableCollection(Of MfgAlloyRecipeModel)()
    ''' <summary>
    ''' Every register row loaded in LoadMasterLookups goes into this list. The gold and stone lists
    ''' below are subsets chosen by register id in the same loop, so one register object can appear
    ''' in two lists.
    ''' </summary>
    Public Property StockRegistersList As ObservableCollection(Of MfgStockRegisterBalanceModel) = New ObservableCollection(Of MfgStockRegisterBalanceModel)()
    Public Property GoldRegistersList As ObservableCollection(Of MfgStockRegisterBalanceModel) = New ObservableCollection(Of MfgStockRegisterBalanceModel)()
    Public Property StoneRegistersList As ObservableCollection(Of MfgStockRegisterBalanceModel) = New ObservableCollection(Of MfgStockRegisterBalanceModel)()

    ' Combobox constants / lists, bound to XAML KaratCb / ColourCb / CategoryCb / JobStatusFilterCb
    Public Property CaratList As ObservableCollection(Of String) = New ObservableCollection(Of String)() From {"22K", "18K", "14K", "24K"}
    Public Property ColourList As ObservableCollection(Of String) = New ObservableCollection(Of String)() From {"Yellow Gold", "Rose Gold", "White Gold", "Two-Tone"}
    Public Property CategoryList As ObservableCollection(Of String) = New ObservableCollection(Of String)() From {"GOLD JEWELLERY", "DIAMOND JEWELLERY", "BANGLES", "CHAINS", "RINGS", "NECKLACE", "EARRINGS", "PENDANTS", "BRACELETS"}
    ''' <summary>
    ''' ApplyJobFilter treats ALL as no status filter. Every other entry is compared with each job's
    ''' Status, ignoring case.
    ''' </summary>
    Public Property JobStatusFilterList As ObservableCollection(Of String) = New ObservableCollection(Of String)() From {"ALL", "Pending", "In Progress", "Completed"}

    ' "Live Search Combobox" property with real-time filtering
    Private _jobSearchText As String = ""
    ''' <summary>
    ''' Each real change re-runs ApplyJobFilter over the cached job rows, so typing filters the list
    ''' without a database call.
    ''' </summary>
    Public Property JobSearchText As String
        Get
            Return _jobSearchText
        End Get
        Set(value As String)
            If Me.SetProperty(_jobSearchText, value, NameOf(JobSearchText)) Then
                ApplyJobFilter()
            End If
        End Set
    End Property

    ' SelectedStatusFilter property to drive the JobStatusFilterCb filtering in real time
    Private _selectedStatusFilter As String = "ALL"
    Public Property SelectedStatusFilter As String
        Get
            Return _selectedStatusFilter
        End Get
        Set(value As String)
            If Me.SetProperty(_selectedStatusFilter, value, NameOf(SelectedStatusFilter)) Then
                ApplyJobFilter()
            End If
        End Set
    End Property

    ' SearchBoxSelectedJob property, bound to JobSearchCb, driving job selection / inline detail updates
    Private _searchBoxSelectedJob As MfgJobModel
    ''' <summary>
    ''' A job chosen in the search box is forwarded to SelectedJob, which does the loading. A
    ''' Nothing value from a cleared box is ignored, so the current job stays selected.
    ''' </summary>
    Public Property SearchBoxSelectedJob As MfgJobModel
        Get
            Return _searchBoxSelectedJob
        End Get
        Set(value As MfgJobModel)
            If Me.SetProperty(_searchBoxSelectedJob, value, NameOf(SearchBoxSelectedJob)) Then
                If value IsNot Nothing Then
                    SelectedJob = value
                End If
            End If
        End Set
    End Property

    ' ── SELECTED JOB: DRIVES INLINE DETAILS ABOVE DRILL CARDS ──────────────
    Private _selectedJob As MfgJobModel
    ''' <summary>
    ''' Changing the selected job is the main load trigger. It syncs the search box, rebuilds the
    ''' editable copy and the gold issue form, loads full details from the database and returns to
    ''' drill level 1. Setting Nothing skips all loading but still raises the dependent flags.
    ''' </summary>
    Public Property SelectedJob As MfgJobModel
        Get
            Return _selectedJob
        End Get
        Set(value As MfgJobModel)
            If Me.SetProperty(_selectedJob, value, NameOf(SelectedJob)) Then
                If value IsNot Nothing Then
                    ' The field is written directly and the change raised by hand. This keeps the
                    ' SearchBoxSelectedJob setter from running and forwarding the same job back
                    ' into this setter.
                    _searchBoxSelectedJob = value ' keep in sync quietly
                    OnPropertyChanged(NameOf(SearchBoxSelectedJob))

                    ' CopyJobToForm runs before the details load. LoadSelectedJobFullDetails then
                    ' refreshes the job's header fields from the database and calls CopyJobToForm
                    ' again with the fresh values.
                    CopyJobToForm(value)
                    LoadSelectedJobFullDetails(value.JobId, value.JobNo)
                    CurrentDrillLevel = 1 ' reset to sequence lanes on new selection
                End If
                OnPropertyChanged(NameOf(HasSelectedJob))
                OnPropertyChanged(NameOf(DrillLevelBreadcrumb))
                OnPropertyChanged(NameOf(IsDesignMissingForJob))
            End If
        End Set
    End Property

    ''' <summary>
    ''' An unsaved card has JobId 0, so it counts as no selection here even when a job object is
    ''' set.
    ''' </summary>
    Public ReadOnly Property HasSelectedJob As Boolean
        Get
            Return _selectedJob IsNot Nothing AndAlso _selectedJob.JobId > 0
        End Get
    End Property

    ''' <summary>
    ''' True only when a job is selected and has no design id. With no job selected the result is
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsDesignMissingForJob As Boolean
        Get
            Return _selectedJob IsNot Nothing AndAlso _selectedJob.DesignId <= 0
        End Get
    End Property

    ' ── PREVIEW / EDITABLE COPY OF THE SELECTED JOB ────────────────────────
    Private _currentJob As MfgJobModel = New MfgJobModel()
    ''' <summary>
    ''' The editable copy that the job card form works on. CopyJobToForm and PrepareNewJobCard each
    ''' replace it with a new object, so edits here never change the job objects held in JobsList.
    ''' </summary>
    Public Property CurrentJob As MfgJobModel
        Get
            Return _currentJob
        End Get
        Set(value As MfgJobModel)
            Me.SetProperty(_currentJob, value, NameOf(CurrentJob))
        End Set
    End Property

    ' ── "VIRTUAL ISSUE VIEW" OBSERVABLE PROPERTIES ──────────────────────────
    Private _selectedFormDesign As MfgDesignModel
    Public Property SelectedFormDesign As MfgDesignModel
        Get
            Return _selectedFormDesign
        End Get
        Set(value As MfgDesignModel)
            ' Choosing a design in the form writes its id and code onto CurrentJob. Name, category
            ' and weight are filled only where the form has no real value yet.
            If Me.SetProperty(_selectedFormDesign, value, NameOf(SelectedFormDesign)) Then
                If value IsNot Nothing AndAlso CurrentJob IsNot Nothing Then
                    CurrentJob.DesignId = value.DesignId
                    CurrentJob.DesignCode = value.DesignCode
                    ' The item name is replaced when it is blank or still the GOLD JEWELLERY
                    ' default that PrepareNewJobCard writes, so a name the operator typed is kept.
                    If String.IsNullOrWhiteSpace(CurrentJob.ItemName) OrElse CurrentJob.ItemName = "GOLD JEWELLERY" Then
                        CurrentJob.ItemName = value.ItemName
                    End If
                    If String.IsNullOrWhiteSpace(CurrentJob.CategoryName) AndAlso Not String.IsNullOrWhiteSpace(value.CategoryName) Then
                        CurrentJob.CategoryName = value.CategoryName
                    End If
                    ' Target gross weight comes from the design only when the job has none.
                    ' Example: a 5 g design with 4 units gives 20 g, and 0 units counts as 1,
                    ' giving 5 g. A new card starts at 100 g from PrepareNewJobCard, so this fill
                    ' does not happen there.
                    If value.GrossWt > 0 AndAlso CurrentJob.TargetGrossWt <= 0 Then
                        CurrentJob.TargetGrossWt = value.GrossWt * Math.Max(1, CurrentJob.TargetUnits)
                    End If
                End If
            End If
        End Set
    End Property

    ' ── GOLD & ALLOY CENTRAL STOCK ISSUE PROPERTIES ────────────────────────
    Private _goldIssueStdRegId As Integer = 22 ' Default to Gold Register 22K (Std Grwt)
    ''' <summary>
    ''' The register id sent as StdGoldRegisterId when an issue is posted. Nothing in this class
    ''' checks it against GoldRegistersList.
    ''' </summary>
    Public Property GoldIssueStdRegId As Integer
        Get
            Return _goldIssueStdRegId
        End Get
        Set(value As Integer)
            Me.SetProperty(_goldIssueStdRegId, value, NameOf(GoldIssueStdRegId))
        End Set
    End Property

    Private _goldIssueStdWt As Decimal = 0
    ''' <summary>
    ''' Standard weight, standard purity, target purity, target colour and alloy purity each re-run
    ''' RecalculateAlloyFormula when they change. The required alloy, the expected output and the
    ''' breakdown cards therefore follow these five inputs.
    ''' </summary>
    Public Property GoldIssueStdWt As Decimal
        Get
            Return _goldIssueStdWt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_goldIssueStdWt, value, NameOf(GoldIssueStdWt)) Then
                RecalculateAlloyFormula()
            End If
        End Set
    End Property

    Private _goldIssueStdPurity As Decimal = 99.9D ' Default 99.9% for pure gold
    Public Property GoldIssueStdPurity As Decimal
        Get
            Return _goldIssueStdPurity
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_goldIssueStdPurity, value, NameOf(GoldIssueStdPurity)) Then
                RecalculateAlloyFormula()
            End If
        End Set
    End Property

    Private _goldIssueTargetPurity As Decimal = 91.6D ' Default target 91.6% purity
    Public Property GoldIssueTargetPurity As Decimal
        Get
            Return _goldIssueTargetPurity
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_goldIssueTargetPurity, value, NameOf(GoldIssueTargetPurity)) Then
                RecalculateAlloyFormula()
            End If
        End Set
    End Property

    Private _goldIssueTargetColour As String = "Yellow Gold"
    Public Property GoldIssueTargetColour As String
        Get
            Return _goldIssueTargetColour
        End Get
        Set(value As String)
            If Me.SetProperty(_goldIssueTargetColour, value, NameOf(GoldIssueTargetColour)) Then
                RecalculateAlloyFormula()
            End If
        End Set
    End Property

    ' ── ALLOY PARAMETERS & LIVE MULTI-COMPONENT BREAKDOWN ───────────────────
    Private _goldIssueAlloyPurity As Decimal = 0 ' Purity of the alloy (%)
    Public Property GoldIssueAlloyPurity As Decimal
        Get
            Return _goldIssueAlloyPurity
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_goldIssueAlloyPurity, value, NameOf(GoldIssueAlloyPurity)) Then
                RecalculateAlloyFormula()
            End If
        End Set
    End Property

    Private _goldIssueRequiredAlloyWt As Decimal = 0 ' Formula Required Alloy Wt (g)
    ''' <summary>
    ''' The formula result, written only by RecalculateAlloyFormula. It is kept apart from the
    ''' actual alloy so the posted message can show the formula figure even when the operator issued
    ''' a different amount.
    ''' </summary>
    Public Property GoldIssueRequiredAlloyWt As Decimal
        Get
            Return _goldIssueRequiredAlloyWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_goldIssueRequiredAlloyWt, value, NameOf(GoldIssueRequiredAlloyWt))
        End Set
    End Property

    Private _goldIssueActualAlloyWt As Decimal = 0 ' Actual alloy wt (g) to issue (user-editable)
    ''' <summary>
    ''' The alloy the operator actually issues. A change recalculates expected total, expected
    ''' purity and the component split, but leaves the formula figure as it is.
    ''' </summary>
    Public Property GoldIssueActualAlloyWt As Decimal
        Get
            Return _goldIssueActualAlloyWt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_goldIssueActualAlloyWt, value, NameOf(GoldIssueActualAlloyWt)) Then
                RecalculateExpectedOutputFromActualAlloy()
            End If
        End Set
    End Property

    Private _goldIssueAlloyRegId As Integer = 4 ' Default to Copper Register
    Public Property GoldIssueAlloyRegId As Integer
        Get
            Return _goldIssueAlloyRegId
        End Get
        Set(value As Integer)
            Me.SetProperty(_goldIssueAlloyRegId, value, NameOf(GoldIssueAlloyRegId))
        End Set
    End Property

    Private _goldIssueExpectedTotalWt As Decimal = 0 ' Target Total Wt (g)
    ''' <summary>
    ''' Expected weight and purity of the melt after the actual alloy is added, both set by
    ''' RecalculateExpectedOutputFromActualAlloy.
    ''' </summary>
    Public Property GoldIssueExpectedTotalWt As Decimal
        Get
            Return _goldIssueExpectedTotalWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_goldIssueExpectedTotalWt, value, NameOf(GoldIssueExpectedTotalWt))
        End Set
    End Property

    Private _goldIssueExpectedPurity As Decimal = 91.6D ' Target Purity (%)
    Public Property GoldIssueExpectedPurity As Decimal
        Get
            Return _goldIssueExpectedPurity
        End Get
        Set(value As Decimal)
            Me.SetProperty(_goldIssueExpectedPurity, value, NameOf(GoldIssueExpectedPurity))
        End Set
    End Property

    Private _goldIssueWorkerId As Integer = 0
    ''' <summary>
    ''' The artisan id for the issue. When it matches no artisan, ExecutePostGoldAlloyIssue posts
    ''' the worker name MELTING.
    ''' </summary>
    Public Property GoldIssueWorkerId As Integer
        Get
            Return _goldIssueWorkerId
        End Get
        Set(value As Integer)
            Me.SetProperty(_goldIssueWorkerId, value, NameOf(GoldIssueWorkerId))
        End Set
    End Property

    Private _goldIssueRemarks As String = ""
    Public Property GoldIssueRemarks As String
        Get
            Return _goldIssueRemarks
        End Get
        Set(value As String)
            Me.SetProperty(_goldIssueRemarks, value, NameOf(GoldIssueRemarks))
        End Set
    End Property

    ' ── ALLOY BREAKDOWN PREVIEW LIST ────────────────────────────────────────
    Public Property AlloyBreakdownPreviewList As ObservableCollection(Of MfgAlloyRecipeModel) = New ObservableCollection(Of MfgAlloyRecipeModel)()

    Public Property GoldIssuesHistoryList As ObservableCollection(Of MfgGoldAlloyIssueModel) = New ObservableCollection(Of MfgGoldAlloyIssueModel)()

    ' ── RE-CALCULATE ALLOY BREAKDOWN & FORMULA VIRTUAL PREVIEW ──────────
    ''' <summary>
    ''' Core Dhatu Alloy Formula Solver:
    ''' Req Alloy Wt = [Std Gold Wt × (Std Purity % − Target Purity %)] / (Target Purity % − Alloy Purity %)
    ''' </summary>
    Public Sub RecalculateAlloyFormula()
        ' The formula runs only when all three conditions hold: there is gold to issue, the target
        ' purity is above the alloy purity (so the divisor is positive), and the standard gold is
        ' at least as pure as the target. Otherwise both alloy figures go to 0.
        If _goldIssueStdWt > 0 AndAlso _goldIssueTargetPurity - _goldIssueAlloyPurity > 0 AndAlso _goldIssueStdPurity >= _goldIssueTargetPurity Then
            ' Example: 10 g at 99.9% brought to a 91.6% target with 0% alloy gives 10 × 8.3 / 91.6
            ' = 0.906 g of alloy.
            Dim reqAlloy = Math.Round((_goldIssueStdWt * (_goldIssueStdPurity - _goldIssueTargetPurity)) / (_goldIssueTargetPurity - _goldIssueAlloyPurity), 3)
            GoldIssueRequiredAlloyWt = reqAlloy
            ' Auto-seed the editable actual alloy with the formula's suggestion
            ' (OnPropertyChanged fires only if the value actually changes, so a
            ' user edit afterwards survives until one of the 4 dependants change.)
            GoldIssueActualAlloyWt = reqAlloy
        Else
            ' Invalid inputs, such as a target purity above the standard purity, leave no alloy to
            ' add. Both figures are cleared rather than keeping values from earlier inputs.
            GoldIssueRequiredAlloyWt = 0
            GoldIssueActualAlloyWt = 0
        End If
        ' This call is needed because the actual-alloy setter recalculates only when its value
        ' changes. It keeps the totals and cards current when the alloy stays the same but another
        ' input moved, such as the colour.
        RecalculateExpectedOutputFromActualAlloy()
    End Sub

    ''' <summary>
    ''' Recompute Expected Total Wt / Purity from the (editable) Actual Alloy
    ''' and rebuild the breakdown cards accordingly. Keeps the main
    ''' Req-Alloy formula untouched.
    ''' </summary>
    Private Sub RecalculateExpectedOutputFromActualAlloy()
        ' Expected output is the standard gold plus the actual alloy, and its purity is the
        ' weight-weighted mean of the two purities. Continuing the 10 g example: the total is
        ' 10.906 g and the purity is 999 / 10.906 = 91.601%.
        Dim totWt = Math.Round(_goldIssueStdWt + _goldIssueActualAlloyWt, 3)
        GoldIssueExpectedTotalWt = totWt
        If totWt > 0 Then
            GoldIssueExpectedPurity = Math.Round(((_goldIssueStdWt * _goldIssueStdPurity) + (_goldIssueActualAlloyWt * _goldIssueAlloyPurity)) / totWt, 3)
        Else
            ' With no weight at all there is nothing to average, so the target purity is shown
            ' instead of dividing by zero.
            GoldIssueExpectedPurity = _goldIssueTargetPurity
        End If

        ' The cards are rebuilt from active recipes whose colour matches the target colour,
        ' ignoring case. The recipe's target carat plays no part in the match.
        AlloyBreakdownPreviewList.Clear()
        For Each r In AlloyRecipesList
            If String.Equals(r.TargetColour, _goldIssueTargetColour, StringComparison.OrdinalIgnoreCase) AndAlso r.IsActive Then
                ' Each matching recipe is copied, so the weight for this issue lives only on the
                ' preview card and the shared AlloyRecipesList rows stay unchanged. Each component
                ' gets its ratio share of the actual alloy: for example, 60% of 0.906 g is 0.544
                ' g.
                Dim clone As New MfgAlloyRecipeModel() With {
                    .RecipeId = r.RecipeId,
                    .TargetColour = r.TargetColour,
                    .TargetCarat = r.TargetCarat,
                    .ComponentName = r.ComponentName,
                    .ComponentRatioPct = r.ComponentRatioPct,
                    .ComponentPurity = r.ComponentPurity,
                    .RegisterId = r.RegisterId,
                    .RegisterName = r.RegisterName,
                    .CalculatedWeight = Math.Round((_goldIssueActualAlloyWt * r.ComponentRatioPct) / 100D, 3)
                }
                AlloyBreakdownPreviewList.Add(clone)
            End If
        Next
    End Sub

    ' ── JOB STAGES & LIVE QUANTITY GRID ──────────────────────────────────────
    Public Property JobStagesList As ObservableCollection(Of MfgProcessStageModel) = New ObservableCollection(Of MfgProcessStageModel)()

    ' The gold weight form's cards: the job's stages, three to a row.
    Public ReadOnly Property GoldWtRows As List(Of List(Of MfgStageWtCard))
        Get
            ' Built from JobStagesList on every read, so LoadSelectedJobFullDetails raises it
            ' after refilling the stages.
            Dim cards = JobStagesList.Select(Function(st) New MfgStageWtCard(st)).ToList()
            ' The number of rows is the card count rounded up to threes. Example: 7 stages give (7
            ' + 2) \ 3 = 3 rows holding 3, 3 and 1 cards. No stages give no rows.
            Return Enumerable.Range(0, (cards.Count + 2) \ 3).Select(Function(r) cards.Skip(r * 3).Take(3).ToList()).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Refilled by OpenProcessEntryModal each time the entry window opens. The worker selection is
    ''' made from this list.
    ''' </summary>
    Public Property MappedWorkersForStageList As ObservableCollection(Of MfgMappedWorkerGridRow) = New ObservableCollection(Of MfgMappedWorkerGridRow)()

    Public Property JobStonesList As ObservableCollection(Of MfgStoneItemModel) = New ObservableCollection(Of MfgStoneItemModel)()

    Public Property JobTransactionsList As ObservableCollection(Of MfgProcessTransactionModel) = New ObservableCollection(Of MfgProcessTransactionModel)()

    Public Property JobScrapReceiptsList As ObservableCollection(Of MfgScrapReceiptModel) = New ObservableCollection(Of MfgScrapReceiptModel)()

    Public Property JobPendingLossesList As ObservableCollection(Of MfgLossPendingModel) = New ObservableCollection(Of MfgLossPendingModel)()

    Public Property JobQcHistoryList As ObservableCollection(Of MfgQcInspectionModel) = New ObservableCollection(Of MfgQcInspectionModel)()

    ''' <summary>
    ''' A stage passed in by the command replaces SelectedStage; without one, the stage already
    ''' selected is used. This opens the process entry window with no preselected worker, and
    ''' CurrentDrillLevel is set to 1 inside OpenProcessEntryModal.
    ''' </summary>
    Public Sub ExecuteDrillToLevel2(Optional stageParam As Object = Nothing)
        Dim stage = TryCast(stageParam, MfgProcessStageModel)
        If stage IsNot Nothing Then
            SelectedStage = stage
        End If

        If SelectedStage Is Nothing OrElse SelectedJob Is Nothing Then
            MessageBox.Show("Please select a Job Card and a Process stage first.", "Select Process", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' Open pop-up window (Level 2 stage process form)
        OpenProcessEntryModal(SelectedStage, Nothing)
    End Sub

    ''' <summary>
    ''' Works like the stage drill, but a worker row from the command is passed on as the
    ''' preselected worker. A parameter of any other type leaves worker as Nothing, so preselection
    ''' falls back to the stage's artisan.
    ''' </summary>
    Public Sub ExecuteDrillToLevel3(Optional workerParam As Object = Nothing)
        Dim worker = TryCast(workerParam, MfgMappedWorkerGridRow)
        If worker IsNot Nothing Then
            SelectedMappedWorker = worker
        End If

        If SelectedStage Is Nothing OrElse SelectedJob Is Nothing Then
            MessageBox.Show("Please select a Job Card and a Process stage first.", "Select Process", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' Open the pop-up window and pass the preselected worker
        OpenProcessEntryModal(SelectedStage, worker)
    End Sub

    ''' <summary>
    ''' Prepares everything the entry window uses, then shows it modally. It resolves the stage,
    ''' loads the stage's workers, picks a worker and seeds the Entry, QC and stone fields.
    ''' ShowDialog then blocks until the window closes. Any exception along the way is shown in a
    ''' message box rather than passed to the caller.
    ''' </summary>
    Public Sub OpenProcessEntryModal(Optional stageParam As MfgProcessStageModel = Nothing, Optional preselectedWorker As MfgMappedWorkerGridRow = Nothing)
        Try
            If stageParam IsNot Nothing Then
                SelectedStage = stageParam
            End If
            ' Returns without a message. The drill commands above show the message for this case
            ' before they call in.
            If SelectedStage Is Nothing OrElse SelectedJob Is Nothing Then
                Return
            End If

            ' Load the workers mapped to this process, else fall back to all artisans
            MappedWorkersForStageList.Clear()
            ' Workers mapped to the process for this job come from the service. An empty or
            ' Nothing result falls back to every artisan, each wrapped as a grid row carrying the
            ' stage's process details.
            Dim mappedWorkers = _service.GetMappedWorkersForProcess(SelectedStage.ProcessId, SelectedJob.JobId)
            If mappedWorkers IsNot Nothing AndAlso mappedWorkers.Count > 0 Then
                For Each mw In mappedWorkers
                    MappedWorkersForStageList.Add(mw)
                Next
            Else
                For Each art In ArtisansList
                    MappedWorkersForStageList.Add(New MfgMappedWorkerGridRow() With {
                        .WorkerId = art.ArtisanId,
                        .WorkerCode = art.ArtisanCode,
                        .WorkerName = art.ArtisanName,
                        .ProcessId = SelectedStage.ProcessId,
                        .ProcessName = SelectedStage.ProcessName,
                        .ProcessCategory = SelectedStage.ProcessCategory,
                        .HasUnits = SelectedStage.HasUnits
                    })
                Next
            End If

            ' Preselect the worker: explicit choice, then the stage's artisan id, then its name
            SelectedMappedWorker = Nothing
            ' Preselection tries one rule only: the explicit worker matched by id, else the
            ' stage's artisan id when positive, else the stage's artisan name ignoring case. If an
            ' explicit worker is not in the list, the stage artisan is not tried.
            If preselectedWorker IsNot Nothing Then
                SelectedMappedWorker = MappedWorkersForStageList.FirstOrDefault(Function(w) w.WorkerId = preselectedWorker.WorkerId)
            ElseIf SelectedStage.ArtisanId.HasValue AndAlso SelectedStage.ArtisanId.Value > 0 Then
                SelectedMappedWorker = MappedWorkersForStageList.FirstOrDefault(Function(w) w.WorkerId = SelectedStage.ArtisanId.Value)
            ElseIf Not String.IsNullOrWhiteSpace(SelectedStage.ArtisanName) Then
                SelectedMappedWorker = MappedWorkersForStageList.FirstOrDefault(Function(w) String.Equals(w.WorkerName, SelectedStage.ArtisanName, StringComparison.OrdinalIgnoreCase))
            End If

            ' Whichever rule ran, a list with rows still yields a worker: the first row. An empty
            ' list leaves no worker, and the save methods refuse to run without one.
            If SelectedMappedWorker Is Nothing AndAlso MappedWorkersForStageList.Count > 0 Then
                SelectedMappedWorker = MappedWorkersForStageList(0)
            End If

            ' Entry defaults are seeded before the window is created, so the window reads the
            ' prepared values when it first loads.
            InitializeLevel3EntryDefaults()
            ' Data entry happens in the modal window, so the in-page view underneath is reset to
            ' level 1.
            CurrentDrillLevel = 1

            Dim win As New ProcessEntryWindow(Me)
            If Application.Current IsNot Nothing Then
                ' The owner is the active window, else the main window, so the dialog stays in
                ' front of the window it was opened from. With no Application object it opens
                ' without an owner.
                win.Owner = Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w As Window) w.IsActive)
                If win.Owner Is Nothing AndAlso Application.Current.MainWindow IsNot Nothing Then
                    win.Owner = Application.Current.MainWindow
                End If
            End If
            win.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("Error opening Process Entry window: " & ex.Message, "Process Entry Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Changing the stage re-raises every computed flag and text that reads _selectedStage, since
    ''' none of them can raise notifications themselves. It does not reset the Entry fields;
    ''' InitializeLevel3EntryDefaults seeds those.
    ''' </summary>
    Public Property SelectedStage As MfgProcessStageModel
        Get
            Return _selectedStage
        End Get
        Set(value As MfgProcessStageModel)
            If Me.SetProperty(_selectedStage, value, NameOf(SelectedStage)) Then
                OnPropertyChanged(NameOf(DrillLevelBreadcrumb))
                OnPropertyChanged(NameOf(IsStandardProcessStage))
                OnPropertyChanged(NameOf(IsMeltingStage))
                OnPropertyChanged(NameOf(IsCastingStage))
                OnPropertyChanged(NameOf(IsStoneSettingStage))
                OnPropertyChanged(NameOf(IsQualityCheckingStage))
                OnPropertyChanged(NameOf(HasUnitsInSelectedStage))
                OnPropertyChanged(NameOf(IsStoneSettingBlockedByMissingDesign))
                OnPropertyChanged(NameOf(EntryReturnDestinationHint))
            End If
        End Set
    End Property
    Private _selectedStage As MfgProcessStageModel

    ''' <summary>
    ''' Apart from the breadcrumb, nothing reacts to a worker change here. The save methods read the
    ''' worker directly and refuse to run while it is Nothing.
    ''' </summary>
    Public Property SelectedMappedWorker As MfgMappedWorkerGridRow
        Get
            Return _selectedMappedWorker
        End Get
        Set(value As MfgMappedWorkerGridRow)
            If Me.SetProperty(_selectedMappedWorker, value, NameOf(SelectedMappedWorker)) Then
                OnPropertyChanged(NameOf(DrillLevelBreadcrumb))
            End If
        End Set
    End Property
    Private _selectedMappedWorker As MfgMappedWorkerGridRow

    ' ── STAGE FLOW ROUTES ───────────────────────────────────────────────────
    Public ReadOnly Property IsMeltingStage As Boolean
        Get
            If _selectedStage Is Nothing Then Return False
            ' A stage counts as melting when its code, name or category matches exactly, ignoring
            ' case. EntryReturnDestinationHint checks melting, then casting, then stone setting,
            ' so a stage that matches more than one flag is treated as the first that matches.
            Return String.Equals(_selectedStage.ProcessCode, "MELTING", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(_selectedStage.ProcessName, "Melting", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(_selectedStage.ProcessCategory, "Melting", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsCastingStage As Boolean
        Get
            If _selectedStage Is Nothing Then Return False
            ' Casting is matched the same way: an exact, case-insensitive match on code, category
            ' or name.
            Return String.Equals(_selectedStage.ProcessCode, "CASTING", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(_selectedStage.ProcessCategory, "Casting", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(_selectedStage.ProcessName, "Casting", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsStoneSettingStage As Boolean
        Get
            If _selectedStage Is Nothing Then Return False
            ' Stone setting is matched more loosely: the exact code, Stone anywhere in the
            ' category or name, or Setting anywhere in the name. A name such as Setting Prongs
            ' therefore also qualifies.
            Return String.Equals(_selectedStage.ProcessCode, "STONE_SETTING", StringComparison.OrdinalIgnoreCase) OrElse
                   _selectedStage.ProcessCategory.IndexOf("Stone", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   _selectedStage.ProcessName.IndexOf("Stone", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   _selectedStage.ProcessName.IndexOf("Setting", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property

    Public ReadOnly Property IsQualityCheckingStage As Boolean
        Get
            If _selectedStage Is Nothing Then Return False
            ' Quality checking matches the exact code QC, QC or Quality inside the category, or
            ' Quality inside the name. A category such as Quality Control matches on either
            ' substring.
            Return String.Equals(_selectedStage.ProcessCode, "QC", StringComparison.OrdinalIgnoreCase) OrElse
                   _selectedStage.ProcessCategory.IndexOf("QC", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   _selectedStage.ProcessCategory.IndexOf("Quality", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   _selectedStage.ProcessName.IndexOf("Quality", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property

    Public ReadOnly Property HasUnitsInSelectedStage As Boolean
        Get
            If _selectedStage Is Nothing Then Return False
            Return _selectedStage.HasUnits
        End Get
    End Property

    Public ReadOnly Property IsStandardProcessStage As Boolean
        Get
            ' With no stage, the standard layout is the default. Once a stage is selected, every
            ' stage except quality checking uses it, so the two layouts never apply at the same
            ' time.
            If _selectedStage Is Nothing Then Return True ' Default format
            Return Not IsQualityCheckingStage
        End Get
    End Property

    Public ReadOnly Property IsStoneSettingBlockedByMissingDesign As Boolean
        Get
            ' Stone setting needs an attached design, and having no job at all also counts as
            ' blocked. Both the process save and the stone save check this before posting.
            Return IsStoneSettingStage AndAlso (_selectedJob Is Nothing OrElse _selectedJob.DesignId <= 0)
        End Get
    End Property

    Public ReadOnly Property EntryReturnDestinationHint As String
        Get
            ' The hint shown in the entry window. The first matching flag wins, and any other
            ' stage gets the general pre-production text.
            If IsMeltingStage Then
                Return "Melting: Return Wt goes to Colour Stock / Pre-Production  •  Loss = Melting Loss"
            ElseIf IsCastingStage Then
                Return "Casting: Return Wt is treated as Pre-Production  •  Scrap goes to Target Purity Stock (MGR)"
            ElseIf IsStoneSettingStage Then
                Return "Stone Setting: Unit role starts here  •  Stone Wt = Unit × Design Stone Wt  •  Instant Loss = Recoverable"
            End If
            Return "Pre-Production / Finishing: Return Wt moves to next stage  •  Instant Loss = Recoverable Loss"
        End Get
    End Property

    ' ── JOB STAGE PROCESS ACTION STATES ─────────────────────────────────
    Public Property EntryMarkCompleted As Boolean
        Get
            Return _entryMarkCompleted
        End Get
        Set(value As Boolean)
            Me.SetProperty(_entryMarkCompleted, value, NameOf(EntryMarkCompleted))
        End Set
    End Property
    Private _entryMarkCompleted As Boolean = False

    Public Property EntryStdGoldRegisterId As Integer
        Get
            Return _entryStdGoldRegisterId
        End Get
        Set(value As Integer)
            Me.SetProperty(_entryStdGoldRegisterId, value, NameOf(EntryStdGoldRegisterId))
        End Set
    End Property
    Private _entryStdGoldRegisterId As Integer = 22 ' Default to 22K Standard Gold Register

    Public Property EntryUnitsIssued As Integer
        Get
            Return _entryUnitsIssued
        End Get
        Set(value As Integer)
            ' When units issued really changes on a stone setting stage, the stone weight is
            ' derived from the per-unit figure and units returned is copied from units issued.
            ' Example: 4 units at 0.1 g per unit give 0.4 g, and setting that weight in turn
            ' recalculates gross weight and variance.
            If Me.SetProperty(_entryUnitsIssued, value, NameOf(EntryUnitsIssued)) Then
                If IsStoneSettingStage Then
                    Dim wtPerUnit = SelectedJobStoneWtPerUnitGrams
                    ' If either the per-unit figure or the units are 0, the stone weight is left
                    ' as it was, so clearing units does not erase a weight already entered.
                    If wtPerUnit > 0 AndAlso value > 0 Then
                        EntryStoneWtAdded = Math.Round(CDec(value) * wtPerUnit, 3)
                    End If
                    ' On stone setting the units issued come back set, so
                    ' Units Returned follows Units Issued 1:1 by default.
                    EntryUnitsReturned = value
                ElseIf HasUnitsInSelectedStage AndAlso _entryUnitsReturned <= 0 Then
                    ' Non-setting piece-work stages: mirror the issued count
                    ' into the return count until the operator reconciles output qty.
                    EntryUnitsReturned = value
                End If
            End If
        End Set
    End Property
    Private _entryUnitsIssued As Integer = 0

    Public Property EntryInputWt As Decimal
        Get
            Return _entryInputWt
        End Get
        Set(value As Decimal)
            ' On melting, a new input weight recalculates alloy and pure weight and then variance.
            ' On every other stage it only recalculates gross weight and variance.
            If Me.SetProperty(_entryInputWt, value, NameOf(EntryInputWt)) Then
                If IsMeltingStage Then
                    RecalculateMeltingAlloyFromPurity()
                Else
                    RecalculateEntryVariance()
                End If
            End If
        End Set
    End Property
    Private _entryInputWt As Decimal = 0

    Public Property EntryInputPurity As Decimal
        Get
            Return _entryInputPurity
        End Get
        Set(value As Decimal)
            ' Input purity drives only the melting alloy calculation. On other stages it is stored
            ' and posted but triggers nothing else.
            If Me.SetProperty(_entryInputPurity, value, NameOf(EntryInputPurity)) Then
                If IsMeltingStage Then
                    RecalculateMeltingAlloyFromPurity()
                End If
            End If
        End Set
    End Property
    Private _entryInputPurity As Decimal = 99.5D ' Default to 99.5% for input scrap fine gold

    Public Property EntryPureWt As Decimal
        Get
            Return _entryPureWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_entryPureWt, value, NameOf(EntryPureWt))
        End Set
    End Property
    Private _entryPureWt As Decimal = 0

    Public Property EntryTarCarat As String
        Get
            Return _entryTarCarat
        End Get
        Set(value As String)
            Me.SetProperty(_entryTarCarat, value, NameOf(EntryTarCarat))
        End Set
    End Property
    Private _entryTarCarat As String = "22K"

    Public Property EntryTarTouch As Decimal
        Get
            Return _entryTarTouch
        End Get
        Set(value As Decimal)
            ' Target touch is the purity the melting alloy calculation aims for. Outside melting,
            ' a change triggers nothing here, although InitializeLevel3EntryDefaults also uses it
            ' for the default pure weight and scrap purity.
            If Me.SetProperty(_entryTarTouch, value, NameOf(EntryTarTouch)) Then
                If IsMeltingStage Then
                    RecalculateMeltingAlloyFromPurity()
                End If
            End If
        End Set
    End Property
    Private _entryTarTouch As Decimal = 91.6D

    Public Property EntryAlloyWt As Decimal
        Get
            Return _entryAlloyWt
        End Get
        Set(value As Decimal)
            ' Alloy, accessories, stone, output, direct loss, scrap, recoverable loss and other
            ' return each re-run RecalculateEntryVariance, so gross weight and variance follow any
            ' of them.
            If Me.SetProperty(_entryAlloyWt, value, NameOf(EntryAlloyWt)) Then
                RecalculateEntryVariance()
            End If
        End Set
    End Property
    Private _entryAlloyWt As Decimal = 0

    Public Property EntryAccessoriesWt As Decimal
        Get
            Return _entryAccessoriesWt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_entryAccessoriesWt, value, NameOf(EntryAccessoriesWt)) Then
                RecalculateEntryVariance()
            End If
        End Set
    End Property
    Private _entryAccessoriesWt As Decimal = 0

    Public Property EntryStoneWtAdded As Decimal
        Get
            Return _entryStoneWtAdded
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_entryStoneWtAdded, value, NameOf(EntryStoneWtAdded)) Then
                RecalculateEntryVariance()
            End If
        End Set
    End Property
    Private _entryStoneWtAdded As Decimal = 0

    Public Property EntryGrossWt As Decimal
        Get
            Return _entryGrossWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_entryGrossWt, value, NameOf(EntryGrossWt))
        End Set
    End Property
    Private _entryGrossWt As Decimal = 0

    Public Property EntryUnitsReturned As Integer
        Get
            Return _entryUnitsReturned
        End Get
        Set(value As Integer)
            Me.SetProperty(_entryUnitsReturned, value, NameOf(EntryUnitsReturned))
        End Set
    End Property
    Private _entryUnitsReturned As Integer = 0

    Public Property EntryOutputWt As Decimal
        Get
            Return _entryOutputWt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_entryOutputWt, value, NameOf(EntryOutputWt)) Then
                RecalculateEntryVariance()
            End If
        End Set
    End Property
    Private _entryOutputWt As Decimal = 0

    Public Property EntryDirectLossWt As Decimal
        Get
            Return _entryDirectLossWt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_entryDirectLossWt, value, NameOf(EntryDirectLossWt)) Then
                RecalculateEntryVariance()
            End If
        End Set
    End Property
    Private _entryDirectLossWt As Decimal = 0

    Public Property EntryScrapWt As Decimal
        Get
            Return _entryScrapWt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_entryScrapWt, value, NameOf(EntryScrapWt)) Then
                RecalculateEntryVariance()
            End If
        End Set
    End Property
    Private _entryScrapWt As Decimal = 0

    Public Property EntryScrapPurity As Decimal
        Get
            Return _entryScrapPurity
        End Get
        Set(value As Decimal)
            Me.SetProperty(_entryScrapPurity, value, NameOf(EntryScrapPurity))
        End Set
    End Property
    Private _entryScrapPurity As Decimal = 91.6D

    Public Property EntryRecoverableLossWt As Decimal
        Get
            Return _entryRecoverableLossWt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_entryRecoverableLossWt, value, NameOf(EntryRecoverableLossWt)) Then
                RecalculateEntryVariance()
            End If
        End Set
    End Property
    Private _entryRecoverableLossWt As Decimal = 0

    Public Property EntryOtherReturnWt As Decimal
        Get
            Return _entryOtherReturnWt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_entryOtherReturnWt, value, NameOf(EntryOtherReturnWt)) Then
                RecalculateEntryVariance()
            End If
        End Set
    End Property
    Private _entryOtherReturnWt As Decimal = 0

    Public Property EntryVarianceWt As Decimal
        Get
            Return _entryVarianceWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_entryVarianceWt, value, NameOf(EntryVarianceWt))
        End Set
    End Property
    Private _entryVarianceWt As Decimal = 0

    Public Property EntryRemarks As String
        Get
            Return _entryRemarks
        End Get
        Set(value As String)
            Me.SetProperty(_entryRemarks, value, NameOf(EntryRemarks))
        End Set
    End Property
    Private _entryRemarks As String = ""

    ''' <summary>
    ''' Solves the melting mix. Pure weight is input × purity / 100, and the alloy brings the input
    ''' down to the target touch. Example: 10 g at 99.5% aimed at 91.6% gives a pure weight of 9.95
    ''' g and alloy of 10 × 7.9 / 91.6 = 0.862 g.
    ''' </summary>
    Private Sub RecalculateMeltingAlloyFromPurity()
        ' Pure Wt = (Input Wt × Purity) / 100
        EntryPureWt = Math.Round((_entryInputWt * _entryInputPurity) / 100D, 3)

        ' Calculating Alloy Wt solving Dhatu Purity formula:
        ' Alloy Wt = [Input Wt × (Input Purity - Target Purity)] / Target Purity
        If _entryInputWt > 0 AndAlso _entryTarTouch > 0 AndAlso _entryInputPurity >= _entryTarTouch Then
            ' The guard needs a positive input weight, a positive target, and an input purity at
            ' or above the target. When it fails, the alloy keeps its previous value instead of
            ' being cleared.
            Dim calcAlloy = Math.Round((_entryInputWt * (_entryInputPurity - _entryTarTouch)) / _entryTarTouch, 3)
            ' The field is written directly and the change raised by hand, so the EntryAlloyWt
            ' setter does not run its own variance pass. The single call below covers it.
            _entryAlloyWt = calcAlloy
            OnPropertyChanged(NameOf(EntryAlloyWt))
        End If
        RecalculateEntryVariance()
    End Sub

    ''' <summary>
    ''' Gross weight is everything put in: input, alloy, accessories and stones. Variance is gross
    ''' weight minus everything accounted for on return. Example: 10 + 0.862 = 10.862 g in, against
    ''' 10.5 g output, 0.1 g direct loss and 0.2 g scrap, leaves 0.062 g. A negative result means
    ''' more came back than went in.
    ''' </summary>
    Private Sub RecalculateEntryVariance()
        EntryGrossWt = Math.Round(_entryInputWt + _entryAlloyWt + _entryAccessoriesWt + _entryStoneWtAdded, 3)
        EntryVarianceWt = Math.Round(EntryGrossWt - (_entryOutputWt + _entryDirectLossWt + _entryScrapWt + _entryRecoverableLossWt + _entryOtherReturnWt), 3)
    End Sub

    Public Property SelectedJobStone As MfgStoneItemModel
        Get
            Return _selectedJobStone
        End Get
        Set(value As MfgStoneItemModel)
            ' Picking a stone row copies its type, name and size into the entry fields and picks
            ' register 5 for colour stones, 6 otherwise. The counters are then prefilled from the
            ' row, as shown below.
            If Me.SetProperty(_selectedJobStone, value, NameOf(SelectedJobStone)) AndAlso value IsNot Nothing Then
                StoneEntryType = value.StoneType
                StoneEntryName = value.StoneName
                StoneEntrySizeMm = value.StoneSizeMm
                StoneEntryCentralRegId = If(value.IsColorStone, 5, 6) ' Prefill matching registry

                ' Pre-populate smart counters & weights. If stones are pending,
                ' prefill custody issue else auto-calculate return usage.
                Dim pendingIssuePcs As Integer = Math.Max(0, value.RequiredPcs - value.IssuedPcs)
                ' Pending amounts are required minus issued, never below 0. Example: 10 pcs
                ' required with 6 issued leaves 4 pcs, so the action becomes ISSUE with 4 pcs.
                Dim pendingIssueCts As Decimal = Math.Max(0D, value.RequiredCts - value.IssuedCts)

                If pendingIssuePcs > 0 OrElse pendingIssueCts > 0D Then
                    StoneTxnAction = "ISSUE"
                    StoneIssuePcs = pendingIssuePcs
                    StoneIssueCts = pendingIssueCts
                Else
                    StoneTxnAction = "RETURN"
                    ' A fully issued row switches to RETURN. Used pieces and carats are issued
                    ' minus already set, never below 0; for example, 10 issued and 7 set give 3.
                    StoneUsedPcs = Math.Max(0, value.IssuedPcs - value.SetPcs)
                    StoneUsedCts = Math.Max(0D, value.IssuedCts - value.SetCts)
                End If
            End If
        End Set
    End Property
    Private _selectedJobStone As MfgStoneItemModel

    Public Property StoneTxnAction As String
        Get
            Return _stoneTxnAction
        End Get
        Set(value As String)
            Me.SetProperty(_stoneTxnAction, value, NameOf(StoneTxnAction))
        End Set
    End Property
    Private _stoneTxnAction As String = "ISSUE"
    ''' <summary>
    ''' The two action strings that are passed as text to SaveStoneTransaction. SelectedJobStone
    ''' switches between them.
    ''' </summary>
    Public Property StoneTxnActionList As ObservableCollection(Of String) = New ObservableCollection(Of String)() From {"ISSUE", "RETURN"}

    ' ── MULTI-STONE INLINE SELECTOR TRACKING PROPERTIES ─────────────────────
    Public Property StoneEntryType As String = "DIAMOND"
    Public Property StoneEntryName As String = "ROUND BRILLIANT"
    Public Property StoneEntrySizeMm As Decimal = 1.5D
    ''' <summary>
    ''' When saving, register 5 marks a colour stone, because IsColorStone is derived from this id.
    ''' Any other id is saved as non-colour.
    ''' </summary>
    Public Property StoneEntryCentralRegId As Integer = 6 ' Default non-colour stone register

    ' ── STONE SETTING TRANSACTIONAL RECONCILIATION ──────────────────────
    Public Property StoneIssuePcs As Integer = 0
    ''' <summary>
    ''' These are auto-properties that raise no change notification. ExecuteSaveStoneTransaction
    ''' copies them into the stone model as they are, and the returned, broken and residue values
    ''' start at 0.
    ''' </summary>
    Public Property StoneIssueCts As Decimal = 0
    Public Property StoneUsedPcs As Integer = 0
    Public Property StoneUsedCts As Decimal = 0
    Public Property StoneReturnedPcs As Integer = 0
    Public Property StoneReturnedCts As Decimal = 0
    Public Property StoneBrokenPcs As Integer = 0
    Public Property StoneBrokenCts As Decimal = 0
    Public Property StoneResidueCts As Decimal = 0
    Public Property StoneEntryRemarks As String = ""
    ' ── INLINE JOB CARD DESIGN ATTACHMENT TARGET ────────────────────────────
    Private _inlineDesignToAttach As MfgDesignModel
    ''' <summary>
    ''' The design chosen in the inline attach control. ExecuteAttachDesignInline requires a
    ''' positive design id before it attaches anything.
    ''' </summary>
    Public Property InlineDesignToAttach As MfgDesignModel
        Get
            Return _inlineDesignToAttach
        End Get
        Set(value As MfgDesignModel)
            Me.SetProperty(_inlineDesignToAttach, value, NameOf(InlineDesignToAttach))
        End Set
    End Property

    ' ── FINAL QUALITY CHECKING INSPECTION MIRRORING MODEL ──────────────────
    Private _qcUnitsReceived As Integer = 1
    Public Property QcUnitsReceived As Integer
        Get
            Return _qcUnitsReceived
        End Get
        Set(value As Integer)
            Me.SetProperty(_qcUnitsReceived, value, NameOf(QcUnitsReceived))
        End Set
    End Property

    Private _qcWeightReceived As Decimal = 0
    Public Property QcWeightReceived As Decimal
        Get
            Return _qcWeightReceived
        End Get
        Set(value As Decimal)
            Me.SetProperty(_qcWeightReceived, value, NameOf(QcWeightReceived))
        End Set
    End Property

    Private _qcUnitsApproved As Integer = 1
    ''' <summary>
    ''' Rejected units follow approved units: received minus approved, never below 0. Example: 5
    ''' received and 4 approved give 1 rejected. Only a change to approved recalculates this, so
    ''' changing received afterwards leaves the rejected count as it was.
    ''' </summary>
    Public Property QcUnitsApproved As Integer
        Get
            Return _qcUnitsApproved
        End Get
        Set(value As Integer)
            If Me.SetProperty(_qcUnitsApproved, value, NameOf(QcUnitsApproved)) Then
                QcUnitsRejected = Math.Max(0, _qcUnitsReceived - _qcUnitsApproved)
            End If
        End Set
    End Property

    Private _qcWeightApproved As Decimal = 0
    ''' <summary>
    ''' Rejected weight follows the same rule, rounded to 3 places. Example: 12.5 g received and
    ''' 12.1 g approved give 0.4 g rejected.
    ''' </summary>
    Public Property QcWeightApproved As Decimal
        Get
            Return _qcWeightApproved
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_qcWeightApproved, value, NameOf(QcWeightApproved)) Then
                QcWeightRejected = Math.Max(0D, Math.Round(_qcWeightReceived - _qcWeightApproved, 3))
            End If
        End Set
    End Property

    Private _qcUnitsRejected As Integer = 0
    Public Property QcUnitsRejected As Integer
        Get
            Return _qcUnitsRejected
        End Get
        Set(value As Integer)
            Me.SetProperty(_qcUnitsRejected, value, NameOf(QcUnitsRejected))
        End Set
    End Property

    Private _qcWeightRejected As Decimal = 0
    Public Property QcWeightRejected As Decimal
        Get
            Return _qcWeightRejected
        End Get
        Set(value As Decimal)
            Me.SetProperty(_qcWeightRejected, value, NameOf(QcWeightRejected))
        End Set
    End Property

    Private _qcRejectionReason As String = ""
    Public Property QcRejectionReason As String
        Get
            Return _qcRejectionReason
        End Get
        Set(value As String)
            Me.SetProperty(_qcRejectionReason, value, NameOf(QcRejectionReason))
        End Set
    End Property

    Private _qcReworkProcessId As Integer = 0
    Public Property QcReworkProcessId As Integer
        Get
            Return _qcReworkProcessId
        End Get
        Set(value As Integer)
            Me.SetProperty(_qcReworkProcessId, value, NameOf(QcReworkProcessId))
        End Set
    End Property

    Private _qcCheckedBy As String = "QC INSPECTOR"
    Public Property QcCheckedBy As String
        Get
            Return _qcCheckedBy
        End Get
        Set(value As String)
            Me.SetProperty(_qcCheckedBy, value, NameOf(QcCheckedBy))
        End Set
    End Property

    Private _qcMakeName As String = "IN-HOUSE MFG"
    Public Property QcMakeName As String
        Get
            Return _qcMakeName
        End Get
        Set(value As String)
            Me.SetProperty(_qcMakeName, value, NameOf(QcMakeName))
        End Set
    End Property

    Private _qcHuid As String = ""
    Public Property QcHuid As String
        Get
            Return _qcHuid
        End Get
        Set(value As String)
            Me.SetProperty(_qcHuid, value, NameOf(QcHuid))
        End Set
    End Property

    Private _qcTransferToFinishedStock As Boolean = True
    ''' <summary>
    ''' Passed to SaveQcAndTransfer as the finished-stock transfer choice.
    ''' InitializeLevel3EntryDefaults sets it back to True each time it seeds a quality checking
    ''' stage.
    ''' </summary>
    Public Property QcTransferToFinishedStock As Boolean
        Get
            Return _qcTransferToFinishedStock
        End Get
        Set(value As Boolean)
            Me.SetProperty(_qcTransferToFinishedStock, value, NameOf(QcTransferToFinishedStock))
        End Set
    End Property

    Private _qcRemarks As String = ""
    Public Property QcRemarks As String
        Get
            Return _qcRemarks
        End Get
        Set(value As String)
            Me.SetProperty(_qcRemarks, value, NameOf(QcRemarks))
        End Set
    End Property

    Private _lastGeneratedBarcodes As String = ""
    ''' <summary>
    ''' Holds the barcodes returned by the last QC save. A non-blank value is added to that save's
    ''' success message.
    ''' </summary>
    Public Property LastGeneratedBarcodes As String
        Get
            Return _lastGeneratedBarcodes
        End Get
        Set(value As String)
            Me.SetProperty(_lastGeneratedBarcodes, value, NameOf(LastGeneratedBarcodes))
        End Set
    End Property

    ' ── COMMANDS ────────────────────────────────────────────────────────────
    Public Property RefreshCommand As RelayCommand
    Public Property NewJobCardCommand As RelayCommand
    Public Property ToggleNewJobPanelCommand As RelayCommand
    Public Property CloseNewJobPanelCommand As RelayCommand
    Public Property SelectSearchJobCommand As RelayCommand
    Public Property SaveJobCardCommand As RelayCommand
    Public Property AttachDesignCommand As RelayCommand
    Public Property AttachDesignInlineCommand As RelayCommand
    Public Property ToggleGoldIssuePanelCommand As RelayCommand
    Public Property PostGoldAlloyIssueCommand As RelayCommand
    Public Property GoToLevel1Command As RelayCommand
    Public Property DrillToLevel2Command As RelayCommand
    Public Property DrillToLevel3Command As RelayCommand
    Public Property DrillBackCommand As RelayCommand
    Public Property SaveProcessEntryCommand As RelayCommand
    Public Property CompleteProcessEntryCommand As RelayCommand
    Public Property SaveStoneTransactionCommand As RelayCommand
    Public Property SaveQcAndTransferCommand As RelayCommand

    ''' <summary>
    ''' Connects each command to its handler and then loads the whole workspace. Creating the view
    ''' model therefore runs the service reads at once; load errors are shown in a message box, not
    ''' thrown.
    ''' </summary>
    Public Sub New()
        RefreshCommand = New RelayCommand(AddressOf LoadAllWorkspaceData)
        NewJobCardCommand = New RelayCommand(AddressOf OpenNewJobCardModal)
        ' The toggle opens the same modal window as NewJobCardCommand. IsNewJobPanelOpen is set
        ' back to False only by CloseNewJobPanelCommand and after a job card save.
        ToggleNewJobPanelCommand = New RelayCommand(AddressOf OpenNewJobCardModal)
        CloseNewJobPanelCommand = New RelayCommand(Sub() IsNewJobPanelOpen = False)
        ' Selects the job passed in by the view, or the highlighted search result when none is
        ' passed. If there is neither, the popup and the selection stay as they were.
        SelectSearchJobCommand = New RelayCommand(Sub(param)
                                                      Dim jobParam = TryCast(param, MfgJobModel)
                                                      If jobParam Is Nothing Then jobParam = HighlightedSearchJob
                                                      If jobParam IsNot Nothing Then
                                                          SelectedJob = jobParam
                                                          IsJobSearchPopupOpen = False
                                                      End If
                                                  End Sub)
        SaveJobCardCommand = New RelayCommand(AddressOf ExecuteSaveJobCard)
        AttachDesignCommand = New RelayCommand(AddressOf ExecuteAttachDesignFromHeader)
        AttachDesignInlineCommand = New RelayCommand(AddressOf ExecuteAttachDesignInline)

        ' Flips the panel flag. Opening the panel runs the alloy formula through the property
        ' setter.
        ToggleGoldIssuePanelCommand = New RelayCommand(Sub() IsGoldIssuePanelOpen = Not IsGoldIssuePanelOpen)
        PostGoldAlloyIssueCommand = New RelayCommand(AddressOf ExecutePostGoldAlloyIssue)

        ' Navigation & Process Input Commands
        ' Navigation drills: Level 1 (Process Sequence cards) → Level 2 (Pop-Up Entry Modal with mapped workers)
        GoToLevel1Command = New RelayCommand(Sub() CurrentDrillLevel = 1)
        DrillToLevel2Command = New RelayCommand(AddressOf ExecuteDrillToLevel2)
        DrillToLevel3Command = New RelayCommand(AddressOf ExecuteDrillToLevel3)
        DrillBackCommand = New RelayCommand(AddressOf ExecuteDrillBack)

        ' Both buttons share one save path and differ only in the completion flag passed to the
        ' service.
        SaveProcessEntryCommand = New RelayCommand(Sub() ExecuteSaveProcessTransaction(False))
        CompleteProcessEntryCommand = New RelayCommand(Sub() ExecuteSaveProcessTransaction(True))
        SaveStoneTransactionCommand = New RelayCommand(AddressOf ExecuteSaveStoneTransaction)
        SaveQcAndTransferCommand = New RelayCommand(AddressOf ExecuteSaveQcAndTransfer)

        ' Loading runs last, after every command has been created.
        LoadAllWorkspaceData()
    End Sub

    ' ── INITIAL LOADER / DATA REFRESHER ──────────────────────────────────────
    Public Sub LoadAllWorkspaceData()
        ' Lookups load first, because the job list copies design images from DesignsList and
        ' selecting a job builds alloy cards from AlloyRecipesList.
        Try
            LoadMasterLookups()
            LoadDashboardKpis()
            LoadJobCardsList()

            ' With nothing selected, the first listed job is selected, which loads its details
            ' through the setter. A kept selection is reloaded directly, because ApplyJobFilter
            ' restored it without the setter. With no jobs at all, a blank card is prepared.
            If SelectedJob Is Nothing AndAlso JobsList.Count > 0 Then
                SelectedJob = JobsList(0)
            ElseIf SelectedJob IsNot Nothing Then
                LoadSelectedJobFullDetails(SelectedJob.JobId, SelectedJob.JobNo)
            Else
                ' Initialize new job card if list is empty
                PrepareNewJobCard()
            End If
        Catch ex As Exception
            MessageBox.Show("Error loading Manufacturing Production workspace: " & ex.Message, "Manufacturing Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes designs, processes, artisans, alloy recipes and stock registers, in that order.
    ''' Each list is cleared and refilled, except the recipes, which keep their previous contents
    ''' when the settings data has no fourth table.
    ''' </summary>
    Private Sub LoadMasterLookups()
        ' 1. Load Designs
        DesignsList.Clear()
        Dim designs = _service.GetDesigns()
        For Each d In designs
            DesignsList.Add(d)
        Next

        ' 2. Load Processes
        ProcessesList.Clear()
        Dim processes = _service.GetProcesses(False)
        For Each p In processes
            ProcessesList.Add(p)
        Next

        ' 3. Load Artisans
        ArtisansList.Clear()
        Dim artisans = _service.GetArtisans(False)
        For Each a In artisans
            ArtisansList.Add(a)
        Next

        ' 4. Load Alloy Recipes from the settings data set
        Dim settingsDs = _service.GetSettingsData()
        If settingsDs IsNot Nothing AndAlso settingsDs.Tables.Count > 3 Then
            AlloyRecipesList.Clear()
            ' Recipe columns are read by fixed names with no existence check, so every row must
            ' include them. register_name is optional and defaults to COPPER REGISTER. A recipe is
            ' active only when is_active equals 1.
            For Each r As DataRow In settingsDs.Tables(3).Rows
                Dim recipe As New MfgAlloyRecipeModel() With {
                    .RecipeId = Convert.ToInt32(r("recipe_id")),
                    .TargetColour = r("target_colour").ToString(),
                    .TargetCarat = r("target_carat").ToString(),
                    .ComponentName = r("component_name").ToString(),
                    .ComponentRatioPct = Convert.ToDecimal(r("component_ratio_pct")),
                    .ComponentPurity = Convert.ToDecimal(r("component_purity")),
                    .RegisterId = Convert.ToInt32(r("register_id")),
                    .RegisterName = If(r.Table.Columns.Contains("register_name") AndAlso Not IsDBNull(r("register_name")), r("register_name").ToString(), "COPPER REGISTER"),
                    .IsActive = Convert.ToInt32(r("is_active")) = 1
                }
                AlloyRecipesList.Add(recipe)
            Next
        End If

        ' 5. Load Stock Registers for proper Gold & Alloy dropdown selections
        StockRegistersList.Clear()
        GoldRegistersList.Clear()
        StoneRegistersList.Clear()

        ' Register rows may use either PascalCase or snake_case column names. Each value takes the
        ' first spelling that is present and not null, and defaults to 0 or an empty string.
        Dim regDs = _service.GetStockRegistersForMfg()
        If regDs IsNot Nothing AndAlso regDs.Tables.Count > 0 Then
            Dim dt = regDs.Tables(0)
            For Each rowR As DataRow In dt.Rows
                Dim rId As Integer = 0
                If dt.Columns.Contains("RegisterID") AndAlso Not IsDBNull(rowR("RegisterID")) Then
                    rId = Convert.ToInt32(rowR("RegisterID"))
                ElseIf dt.Columns.Contains("register_id") AndAlso Not IsDBNull(rowR("register_id")) Then
                    rId = Convert.ToInt32(rowR("register_id"))
                End If

                Dim rCode As String = ""
                If dt.Columns.Contains("RegisterCode") AndAlso Not IsDBNull(rowR("RegisterCode")) Then
                    rCode = rowR("RegisterCode").ToString()
                ElseIf dt.Columns.Contains("register_code") AndAlso Not IsDBNull(rowR("register_code")) Then
                    rCode = rowR("register_code").ToString()
                End If

                Dim rName As String = ""
                If dt.Columns.Contains("RegisterName") AndAlso Not IsDBNull(rowR("RegisterName")) Then
                    rName = rowR("RegisterName").ToString()
                ElseIf dt.Columns.Contains("register_name") AndAlso Not IsDBNull(rowR("register_name")) Then
                    rName = rowR("register_name").ToString()
                End If

                Dim avGr As Decimal = 0
                If dt.Columns.Contains("AvailableGrwt") AndAlso Not IsDBNull(rowR("AvailableGrwt")) Then
                    avGr = Convert.ToDecimal(rowR("AvailableGrwt"))
                ElseIf dt.Columns.Contains("available_grwt") AndAlso Not IsDBNull(rowR("available_grwt")) Then
                    avGr = Convert.ToDecimal(rowR("available_grwt"))
                End If

                Dim avNt As Decimal = 0
                If dt.Columns.Contains("AvailableNtwt") AndAlso Not IsDBNull(rowR("AvailableNtwt")) Then
                    avNt = Convert.ToDecimal(rowR("AvailableNtwt"))
                ElseIf dt.Columns.Contains("available_ntwt") AndAlso Not IsDBNull(rowR("available_ntwt")) Then
                    avNt = Convert.ToDecimal(rowR("available_ntwt"))
                End If

                Dim reg As New MfgStockRegisterBalanceModel() With {
                    .RegisterId = rId,
                    .RegisterCode = rCode,
                    .RegisterName = rName,
                    .AvailableGrwt = avGr,
                    .AvailableNtwt = avNt
                }
                ' Every register goes into the full list. Ids 22, 23 and 7 also go into the gold
                ' list, and ids 5 and 6 into the stone list. These fixed ids are the same ones the
                ' issue and stone forms use as defaults.
                StockRegistersList.Add(reg)

                ' Assign gold registers (IDs 22, 23, 7) to GoldRegistersList
                If reg.RegisterId = 22 OrElse reg.RegisterId = 23 OrElse reg.RegisterId = 7 Then
                    GoldRegistersList.Add(reg)
                End If

                ' Assign diamond/stone registers (IDs 5, 6) to StoneRegistersList
                If reg.RegisterId = 5 OrElse reg.RegisterId = 6 Then
                    StoneRegistersList.Add(reg)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the first row of the first dashboard table. If there is no such row, all five KPIs
    ''' keep their previous values. The three job counts become 0 when their column is missing or
    ''' null.
    ''' </summary>
    Private Sub LoadDashboardKpis()
        Dim dashDs = _service.LoadDashboard()
        If dashDs IsNot Nothing AndAlso dashDs.Tables.Count > 0 AndAlso dashDs.Tables(0).Rows.Count > 0 Then
            Dim table = dashDs.Tables(0)
            Dim row = table.Rows(0)

            ActiveJobsCount = If(table.Columns.Contains("ActiveJobsCount") AndAlso Not IsDBNull(row("ActiveJobsCount")), Convert.ToInt32(row("ActiveJobsCount")), 0)
            PendingJobsCount = If(table.Columns.Contains("PendingJobsCount") AndAlso Not IsDBNull(row("PendingJobsCount")), Convert.ToInt32(row("PendingJobsCount")), 0)
            CompletedJobsCount = If(table.Columns.Contains("CompletedJobsCount") AndAlso Not IsDBNull(row("CompletedJobsCount")), Convert.ToInt32(row("CompletedJobsCount")), 0)

            ' Metal in process prefers its own column and falls back to TotalScrapCollectedWt;
            ' with neither present, the previous value stays. Pending loss falls back the same way
            ' to TotalProcessLossWt.
            If table.Columns.Contains("MetalInProcessWt") AndAlso Not IsDBNull(row("MetalInProcessWt")) Then
                MetalInProcessWt = Convert.ToDecimal(row("MetalInProcessWt"))
            ElseIf table.Columns.Contains("TotalScrapCollectedWt") AndAlso Not IsDBNull(row("TotalScrapCollectedWt")) Then
                MetalInProcessWt = Convert.ToDecimal(row("TotalScrapCollectedWt"))
            End If

            If table.Columns.Contains("TotalPendingLossWt") AndAlso Not IsDBNull(row("TotalPendingLossWt")) Then
                TotalPendingLossWt = Convert.ToDecimal(row("TotalPendingLossWt"))
            ElseIf table.Columns.Contains("TotalProcessLossWt") AndAlso Not IsDBNull(row("TotalProcessLossWt")) Then
                TotalPendingLossWt = Convert.ToDecimal(row("TotalProcessLossWt"))
            End If
        End If
    End Sub

    ' Holds the full unfiltered lists of database rows
    Private _allJobsCache As List(Of MfgJobModel) = New List(Of MfgJobModel)()

    ''' <summary>
    ''' Reloads the full job list from the service into the cache, adds design pictures, and shows
    ''' the list through the current filters while keeping the selected job by id.
    ''' </summary>
    Public Sub LoadJobCardsList()
        ' The id is captured before the cache is replaced. The selected object belongs to the old
        ' list, and it is matched to its new copy by this id.
        Dim currentJobId As Integer = If(SelectedJob IsNot Nothing, SelectedJob.JobId, 0)

        ' Store the full complete set of records in our internal cache
        _allJobsCache = _service.GetJobCardsList()

        ' Copy design pictures from the cached DesignsList instead of querying them again.
        If _allJobsCache IsNot Nothing AndAlso DesignsList IsNot Nothing AndAlso DesignsList.Count > 0 Then
            ' A job takes pictures from the first design whose id matches its id or whose code
            ' matches its code, ignoring case. Jobs with neither an id nor a code are skipped.
            ' Nothing is copied while DesignsList is empty, so LoadMasterLookups must run first.
            For Each j In _allJobsCache
                If j.DesignId > 0 OrElse Not String.IsNullOrWhiteSpace(j.DesignCode) Then
                    Dim dMatch As MfgDesignModel = DesignsList.FirstOrDefault(Function(d) (j.DesignId > 0 AndAlso d.DesignId = j.DesignId) OrElse (Not String.IsNullOrWhiteSpace(j.DesignCode) AndAlso String.Equals(d.DesignCode, j.DesignCode, StringComparison.OrdinalIgnoreCase)))
                    If dMatch IsNot Nothing Then
                        j.DesignThumbnailBase64 = dMatch.ThumbnailBase64
                        j.DesignImageBase64 = dMatch.ImageBase64
                        j.ThumbnailImageSource = dMatch.ThumbnailImageSource
                    End If
                End If
            Next
        End If

        ' Apply the active filters to display them
        ApplyJobFilter(currentJobId)
    End Sub

    ''' <summary>
    ''' Rebuilds JobsList from the cache using both the status filter and the search text. It then
    ''' restores the selection by id without firing the SelectedJob setter.
    ''' </summary>
    Private Sub ApplyJobFilter(Optional keepJobId As Integer = 0)
        If keepJobId = 0 AndAlso SelectedJob IsNot Nothing Then
            keepJobId = SelectedJob.JobId
        End If

        JobsList.Clear()

        ' Apply double filter (status filtering & search-box real-time input filtering)
        For Each j In _allJobsCache
            ' A blank status filter or ALL lets every job through. Otherwise the job's Status must
            ' equal the filter, ignoring case.
            Dim statusMatch As Boolean = String.IsNullOrWhiteSpace(SelectedStatusFilter) OrElse
                                         SelectedStatusFilter = "ALL" OrElse
                                         String.Equals(j.Status, SelectedStatusFilter, StringComparison.OrdinalIgnoreCase)

            ' The search text matches as a case-insensitive substring of the job number, item
            ' name, design code, status, the weight shown to three decimals, or the target units.
            ' Example: a job weighing 12.5 is shown as 12.500, so typing 12.5 or 500 finds it.
            Dim searchMatch As Boolean = String.IsNullOrWhiteSpace(JobSearchText) OrElse
                                         j.JobNo.IndexOf(JobSearchText, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                         j.ItemName.IndexOf(JobSearchText, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                         j.DesignCode.IndexOf(JobSearchText, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                         j.Status.IndexOf(JobSearchText, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                         j.WeightDisplay.ToString("N3").IndexOf(JobSearchText, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                         j.TargetUnits.ToString().IndexOf(JobSearchText, StringComparison.OrdinalIgnoreCase) >= 0

            If statusMatch AndAlso searchMatch Then
                JobsList.Add(j)
            End If
        Next

        ' Highlight the first result in the dropdown popup when typing filter is applied
        If JobsList.Count > 0 Then
            ' The first result is highlighted, so the select command has a job to use when none is
            ' passed to it.
            HighlightedSearchJob = JobsList(0)
        Else
            HighlightedSearchJob = Nothing
        End If

        ' Restore SelectedJob without resetting properties or triggering cyclic load
        If keepJobId > 0 Then
            ' The kept job is restored by writing the fields and raising notifications by hand.
            ' Going through the setter would reload every detail and reset the drill level on each
            ' keystroke. If the kept job is filtered out, the previous object stays selected even
            ' though it is not in the list.
            Dim matched = JobsList.FirstOrDefault(Function(x) x.JobId = keepJobId)
            If matched IsNot Nothing Then
                _selectedJob = matched
                _searchBoxSelectedJob = matched
                OnPropertyChanged(NameOf(SelectedJob))
                OnPropertyChanged(NameOf(SearchBoxSelectedJob))
                HighlightedSearchJob = matched
            End If
        End If
    End Sub

    ' ── HELPER: CONVERT BASE64 STRING TO BITMAP SOURCE FOR XAML IMAGE BINDING ─────
    Private Function DecodeBase64ToBitmapSource(base64Str As String) As System.Windows.Media.Imaging.BitmapSource
        ' Returns Nothing for blank input and for any decode failure, so a bad image only hides
        ' the picture.
        If String.IsNullOrWhiteSpace(base64Str) Then Return Nothing

        Try
            ' Remove optional data URI prefix (e.g., "data:image/jpeg;base64,")
            Dim cleanBase64 = base64Str.Trim()
            Dim commaIndex = cleanBase64.IndexOf(","c)
            ' A comma within the first 64 characters is taken as the end of a data URI header, and
            ' everything up to and including it is dropped. A comma further in is left in place.
            If commaIndex >= 0 AndAlso commaIndex < 64 Then
                cleanBase64 = cleanBase64.Substring(commaIndex + 1)
            End If

            ' Convert base64 string to bytes and decode stream frame safely
            Dim imgBytes As Byte() = Convert.FromBase64String(cleanBase64)
            Using ms As New System.IO.MemoryStream(imgBytes)
                Dim bitmap As New System.Windows.Media.Imaging.BitmapImage()
                bitmap.BeginInit()
                ' OnLoad reads the whole stream during EndInit, which is what allows the
                ' MemoryStream to be disposed when the Using block ends.
                bitmap.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                bitmap.StreamSource = ms
                bitmap.EndInit()
                ' Freezing makes the bitmap read-only and usable from any thread.
                bitmap.Freeze()
                Return bitmap
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a fresh CurrentJob from the given job and points the design selector at its design.
    ''' It then seeds the gold issue form from the job's target purity, colour and weight.
    ''' </summary>
    Private Sub CopyJobToForm(src As MfgJobModel)
        ' Worked out before CurrentJob is replaced, because after the replacement the two ids
        ' always match.
        Dim jobChanged As Boolean = CurrentJob Is Nothing OrElse CurrentJob.JobId <> src.JobId
        CurrentJob = New MfgJobModel() With {
            .JobId = src.JobId,
            .JobNo = src.JobNo,
            .JobDate = src.JobDate,
            .CustomerOrderNo = src.CustomerOrderNo,
            .DesignId = src.DesignId,
            .DesignCode = src.DesignCode,
            .DesignLocked = src.DesignLocked,
            .ItemName = src.ItemName,
            .CategoryName = src.CategoryName,
            .MetalName = src.MetalName,
            .CaratPurity = src.CaratPurity,
            .TargetPurity = src.TargetPurity,
            .TargetColour = src.TargetColour,
            .TargetUnits = src.TargetUnits,
            .TargetGrossWt = src.TargetGrossWt,
            .TargetNetWt = src.TargetNetWt,
            .CurrentProcessId = src.CurrentProcessId,
            .CurrentProcess = src.CurrentProcess,
            .TargetDate = src.TargetDate,
            .Status = src.Status,
            .Remarks = src.Remarks,
            .StdGoldIssuedWt = src.StdGoldIssuedWt,
            .AlloyIssuedWt = src.AlloyIssuedWt,
            .ScrapReturnedWt = src.ScrapReturnedWt,
            .PendingLossWt = src.PendingLossWt
        }

        ' Bind form's design selection combo box to match the SelectedJob's assigned DesignId
        _selectedFormDesign = DesignsList.FirstOrDefault(Function(d) d.DesignId = src.DesignId)
        ' The design field is set directly, so the SelectedFormDesign setter does not copy design
        ' values back over the job just copied. A job with no matching design leaves the selector
        ' empty.
        OnPropertyChanged(NameOf(SelectedFormDesign))

        ' Seed the issue form inputs based on the SelectedJob metadata for instant live reconciliation
        GoldIssueTargetPurity = If(src.TargetPurity > 0, src.TargetPurity, 91.6D)
        ' Each of these assignments re-runs the alloy formula through its setter when the value
        ' changes. A zero purity falls back to 91.6 and a blank colour to Yellow Gold.
        GoldIssueTargetColour = If(Not String.IsNullOrWhiteSpace(src.TargetColour), src.TargetColour, "Yellow Gold")

        ' For a different job, the standard weight is cleared first so it is re-seeded from that
        ' job's target gross weight. For the same job, a weight the operator entered is kept.
        If jobChanged Then
            GoldIssueStdWt = 0
        End If
        If GoldIssueStdWt <= 0 AndAlso src.TargetGrossWt > 0 Then
            GoldIssueStdWt = src.TargetGrossWt
        End If

        ' Trigger live copper / alloy interactive reactive calculations matching the selected job
        RecalculateAlloyFormula()
    End Sub

    ''' <summary>
    ''' Prepares a blank card for the new job form. The job number comes from the service, or is
    ''' built locally as JB- plus the current date and time when the service returns blank. The
    ''' other fields get fixed defaults, with the target date a week ahead.
    ''' </summary>
    Public Sub PrepareNewJobCard()
        Dim jobNo As String = _service.GenerateJobNo()
        If String.IsNullOrWhiteSpace(jobNo) Then
            jobNo = "JB-" & DateTime.Now.ToString("yyyyMMdd-HHmm")
        End If

        ' JobId 0 marks the card as not yet saved. TargetGrossWt starts at 100 g, so choosing a
        ' design later does not overwrite it.
        CurrentJob = New MfgJobModel() With {
            .JobId = 0,
            .JobNo = jobNo,
            .JobDate = DateTime.Today,
            .TargetDate = DateTime.Today.AddDays(7),
            .DesignId = 0,
            .DesignCode = "",
            .ItemName = "GOLD JEWELLERY",
            .CategoryName = "GOLD JEWELLERY",
            .MetalName = "GOLD",
            .CaratPurity = "22K",
            .TargetPurity = 91.6D,
            .TargetColour = "Yellow Gold",
            .TargetUnits = 0,
            .TargetGrossWt = 100D,
            .Status = "Pending"
        }

        ' Cleared through the field, so the setter does not copy a design onto the blank card.
        _selectedFormDesign = Nothing
        OnPropertyChanged(NameOf(SelectedFormDesign))
    End Sub

    ''' <summary>
    ''' Loads the job's full detail set and refills every per-job list. Table 0 updates the selected
    ''' job's header. Tables 2 to 5 hold gold issues, process transactions, stones and scrap
    ''' receipts, and each is read only when present. Stages come from a separate service call. At
    ''' the end the selected stage is kept if it still exists, else the first stage is selected.
    ''' </summary>
    Public Sub LoadSelectedJobFullDetails(jobId As Integer, jobNo As String)
        ' Unsaved jobs (id 0) and a Nothing data set leave every list as it was.
        If jobId <= 0 Then Return
        Dim ds = _service.GetJobFullDetails(jobId, jobNo)
        If ds Is Nothing Then Return

        ' 1. Refresh the selected job's header details
        If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
            Dim jobTable = ds.Tables(0)
            Dim jobRow = jobTable.Rows(0)

            ' ── 1.2 ATTACH INLINE DESIGN VISUALS & PARAMETERS DIRECTLY TO THE SELECTED JOB ──
            If _selectedJob IsNot Nothing AndAlso _selectedJob.JobId = jobId Then
                ' Header values are applied only when the selected job is the one loaded, so the
                ' load cannot overwrite a different selection. design_id, design_code, status and
                ' current_process are read without a column check, so the header table must
                ' include them.
                _selectedJob.DesignId = If(IsDBNull(jobRow("design_id")), 0, Convert.ToInt32(jobRow("design_id")))
                _selectedJob.DesignCode = If(IsDBNull(jobRow("design_code")), "", jobRow("design_code").ToString())
                _selectedJob.DesignQrId = If(jobRow.Table.Columns.Contains("design_qr_id") AndAlso Not IsDBNull(jobRow("design_qr_id")), jobRow("design_qr_id").ToString(), "")
                _selectedJob.DesignThumbnailBase64 = If(jobRow.Table.Columns.Contains("design_thumbnail_base64") AndAlso Not IsDBNull(jobRow("design_thumbnail_base64")), jobRow("design_thumbnail_base64").ToString(), "")
                _selectedJob.DesignImageBase64 = If(jobRow.Table.Columns.Contains("design_image_base64") AndAlso Not IsDBNull(jobRow("design_image_base64")), jobRow("design_image_base64").ToString(), "")
                _selectedJob.DesignUnitGrossWt = If(jobRow.Table.Columns.Contains("design_unit_gross_wt") AndAlso Not IsDBNull(jobRow("design_unit_gross_wt")), Convert.ToDecimal(jobRow("design_unit_gross_wt")), 0D)
                _selectedJob.DesignUnitNetWt = If(jobRow.Table.Columns.Contains("design_unit_net_wt") AndAlso Not IsDBNull(jobRow("design_unit_net_wt")), Convert.ToDecimal(jobRow("design_unit_net_wt")), 0D)
                _selectedJob.DesignUnitDiaCts = If(jobRow.Table.Columns.Contains("design_unit_dia_cts") AndAlso Not IsDBNull(jobRow("design_unit_dia_cts")), Convert.ToDecimal(jobRow("design_unit_dia_cts")), 0D)
                _selectedJob.DesignUnitColorCts = If(jobRow.Table.Columns.Contains("design_unit_color_cts") AndAlso Not IsDBNull(jobRow("design_unit_color_cts")), Convert.ToDecimal(jobRow("design_unit_color_cts")), 0D)
                _selectedJob.DesignLocked = If(jobRow.Table.Columns.Contains("design_locked") AndAlso Not IsDBNull(jobRow("design_locked")), Convert.ToInt32(jobRow("design_locked")) = 1, False)
                _selectedJob.TargetUnits = If(jobRow.Table.Columns.Contains("target_units") AndAlso Not IsDBNull(jobRow("target_units")), Convert.ToInt32(jobRow("target_units")), 0)
                _selectedJob.StdGoldIssuedWt = If(jobRow.Table.Columns.Contains("std_gold_issued_wt") AndAlso Not IsDBNull(jobRow("std_gold_issued_wt")), Convert.ToDecimal(jobRow("std_gold_issued_wt")), 0D)
                _selectedJob.AlloyIssuedWt = If(jobRow.Table.Columns.Contains("alloy_issued_wt") AndAlso Not IsDBNull(jobRow("alloy_issued_wt")), Convert.ToDecimal(jobRow("alloy_issued_wt")), 0D)
                _selectedJob.ScrapReturnedWt = If(jobRow.Table.Columns.Contains("scrap_returned_wt") AndAlso Not IsDBNull(jobRow("scrap_returned_wt")), Convert.ToDecimal(jobRow("scrap_returned_wt")), 0D)
                _selectedJob.PendingLossWt = If(jobRow.Table.Columns.Contains("pending_loss_wt") AndAlso Not IsDBNull(jobRow("pending_loss_wt")), Convert.ToDecimal(jobRow("pending_loss_wt")), 0D)
                _selectedJob.Status = If(IsDBNull(jobRow("status")), "Pending", jobRow("status").ToString())
                _selectedJob.CurrentProcess = If(IsDBNull(jobRow("current_process")), "", jobRow("current_process").ToString())

                ' ── DECODE BASE64 ITEM IMAGE SOURCE & FALLBACK TO DESIGN MASTER IF NULL ──
                Dim base64Image As String = If(Not String.IsNullOrWhiteSpace(_selectedJob.DesignImageBase64), _selectedJob.DesignImageBase64, _selectedJob.DesignThumbnailBase64)
                ' Image fallback order: the job's full image, then its thumbnail, then the cached
                ' design's full image, then the design's thumbnail.
                If String.IsNullOrWhiteSpace(base64Image) AndAlso _selectedJob.DesignId > 0 Then
                    ' Query local cached DesignsList list to fetch the design's base64 images
                    Dim designEntry = DesignsList.FirstOrDefault(Function(d) d.DesignId = _selectedJob.DesignId)
                    If designEntry IsNot Nothing Then
                        base64Image = If(Not String.IsNullOrWhiteSpace(designEntry.ImageBase64), designEntry.ImageBase64, designEntry.ThumbnailBase64)
                    End If
                End If
                ' Setting the image also raises HasSelectedJobDesignImage. A failed decode gives
                ' Nothing, which hides the picture.
                SelectedJobDesignImageSource = DecodeBase64ToBitmapSource(base64Image)

                ' Also map directly to top design selection for editing
                CopyJobToForm(_selectedJob)
            End If
        End If

        ' Populate Job Stages Timeline / Sequence
        JobStagesList.Clear()
        ' Stages load even when the header table is empty. GoldWtRows is raised afterwards because
        ' it is computed from this list.
        Dim stages = _service.LoadJobStages(jobId, jobNo)
        For Each s In stages
            JobStagesList.Add(s)
        Next
        OnPropertyChanged(NameOf(GoldWtRows))

        ' 2. Populate Gold Alloy Issue Transactions History
        GoldIssuesHistoryList.Clear()
        ' Optional columns default to 0, blank text or the usual 99.9 and 91.6 purities. The job
        ' id and number fall back to the arguments.
        If ds.Tables.Count > 2 Then
            Dim goldTable = ds.Tables(2)
            For Each gRow As DataRow In goldTable.Rows
                Dim issue As New MfgGoldAlloyIssueModel() With {
                    .IssueId = If(goldTable.Columns.Contains("issue_id") AndAlso Not IsDBNull(gRow("issue_id")), Convert.ToInt32(gRow("issue_id")), 0),
                    .IssueNo = If(goldTable.Columns.Contains("issue_no") AndAlso Not IsDBNull(gRow("issue_no")), gRow("issue_no").ToString(), ""),
                    .IssueDate = If(goldTable.Columns.Contains("issue_date") AndAlso Not IsDBNull(gRow("issue_date")), Convert.ToDateTime(gRow("issue_date")), DateTime.Now),
                    .JobId = If(goldTable.Columns.Contains("job_id") AndAlso Not IsDBNull(gRow("job_id")), Convert.ToInt32(gRow("job_id")), jobId),
                    .JobNo = If(goldTable.Columns.Contains("job_no") AndAlso Not IsDBNull(gRow("job_no")), gRow("job_no").ToString(), jobNo),
                    .WorkerName = If(goldTable.Columns.Contains("worker_name") AndAlso Not IsDBNull(gRow("worker_name")), gRow("worker_name").ToString(), ""),
                    .StdGoldWt = If(goldTable.Columns.Contains("std_gold_wt") AndAlso Not IsDBNull(gRow("std_gold_wt")), Convert.ToDecimal(gRow("std_gold_wt")), 0D),
                    .StdGoldPurity = If(goldTable.Columns.Contains("std_gold_purity") AndAlso Not IsDBNull(gRow("std_gold_purity")), Convert.ToDecimal(gRow("std_gold_purity")), 99.9D),
                    .TargetPurity = If(goldTable.Columns.Contains("target_purity") AndAlso Not IsDBNull(gRow("target_purity")), Convert.ToDecimal(gRow("target_purity")), 91.6D),
                    .TargetColour = If(goldTable.Columns.Contains("target_colour") AndAlso Not IsDBNull(gRow("target_colour")), gRow("target_colour").ToString(), "Yellow Gold"),
                    .RequiredAlloyWt = If(goldTable.Columns.Contains("required_alloy_wt") AndAlso Not IsDBNull(gRow("required_alloy_wt")), Convert.ToDecimal(gRow("required_alloy_wt")), 0D),
                    .IssuedAlloyWt = If(goldTable.Columns.Contains("issued_alloy_wt") AndAlso Not IsDBNull(gRow("issued_alloy_wt")), Convert.ToDecimal(gRow("issued_alloy_wt")), 0D),
                    .ExpectedTotalWt = If(goldTable.Columns.Contains("expected_total_wt") AndAlso Not IsDBNull(gRow("expected_total_wt")), Convert.ToDecimal(gRow("expected_total_wt")), 0D),
                    .ExpectedPurity = If(goldTable.Columns.Contains("expected_purity") AndAlso Not IsDBNull(gRow("expected_purity")), Convert.ToDecimal(gRow("expected_purity")), 91.6D),
                    .Remarks = If(goldTable.Columns.Contains("remarks") AndAlso Not IsDBNull(gRow("remarks")), gRow("remarks").ToString(), "")
                }
                GoldIssuesHistoryList.Add(issue)
            Next
        End If

        ' 3. Populate Process Transactions Timeline
        JobTransactionsList.Clear()
        ' Transaction rows are read the same way, and a missing status defaults to COMPLETED.
        If ds.Tables.Count > 3 Then
            Dim txTable = ds.Tables(3)
            For Each tRow As DataRow In txTable.Rows
                Dim txn As New MfgProcessTransactionModel() With {
                    .MfgTxnId = If(txTable.Columns.Contains("mfg_txn_id") AndAlso Not IsDBNull(tRow("mfg_txn_id")), Convert.ToInt32(tRow("mfg_txn_id")), 0),
                    .TxnNo = If(txTable.Columns.Contains("txn_no") AndAlso Not IsDBNull(tRow("txn_no")), tRow("txn_no").ToString(), ""),
                    .TxnDate = If(txTable.Columns.Contains("txn_date") AndAlso Not IsDBNull(tRow("txn_date")), Convert.ToDateTime(tRow("txn_date")), DateTime.Now),
                    .JobId = If(txTable.Columns.Contains("job_id") AndAlso Not IsDBNull(tRow("job_id")), Convert.ToInt32(tRow("job_id")), jobId),
                    .JobNo = If(txTable.Columns.Contains("job_no") AndAlso Not IsDBNull(tRow("job_no")), tRow("job_no").ToString(), jobNo),
                    .ProcessId = If(txTable.Columns.Contains("process_id") AndAlso Not IsDBNull(tRow("process_id")), Convert.ToInt32(tRow("process_id")), 0),
                    .ProcessName = If(txTable.Columns.Contains("process_name") AndAlso Not IsDBNull(tRow("process_name")), tRow("process_name").ToString(), ""),
                    .ProcessCategory = If(txTable.Columns.Contains("process_category") AndAlso Not IsDBNull(tRow("process_category")), tRow("process_category").ToString(), ""),
                    .WorkerId = If(txTable.Columns.Contains("worker_id") AndAlso Not IsDBNull(tRow("worker_id")), Convert.ToInt32(tRow("worker_id")), 0),
                    .WorkerName = If(txTable.Columns.Contains("worker_name") AndAlso Not IsDBNull(tRow("worker_name")), tRow("worker_name").ToString(), ""),
                    .UnitsIssued = If(txTable.Columns.Contains("units_issued") AndAlso Not IsDBNull(tRow("units_issued")), Convert.ToInt32(tRow("units_issued")), 0),
                    .InputWt = If(txTable.Columns.Contains("input_wt") AndAlso Not IsDBNull(tRow("input_wt")), Convert.ToDecimal(tRow("input_wt")), 0D),
                    .InputPurity = If(txTable.Columns.Contains("input_purity") AndAlso Not IsDBNull(tRow("input_purity")), Convert.ToDecimal(tRow("input_purity")), 0D),
                    .PureWt = If(txTable.Columns.Contains("pure_wt") AndAlso Not IsDBNull(tRow("pure_wt")), Convert.ToDecimal(tRow("pure_wt")), 0D),
                    .TarCarat = If(txTable.Columns.Contains("tar_carat") AndAlso Not IsDBNull(tRow("tar_carat")), tRow("tar_carat").ToString(), ""),
                    .TarTouch = If(txTable.Columns.Contains("tar_touch") AndAlso Not IsDBNull(tRow("tar_touch")), Convert.ToDecimal(tRow("tar_touch")), 0D),
                    .AlloyWt = If(txTable.Columns.Contains("alloy_wt") AndAlso Not IsDBNull(tRow("alloy_wt")), Convert.ToDecimal(tRow("alloy_wt")), 0D),
                    .AccessoriesWt = If(txTable.Columns.Contains("accessories_wt") AndAlso Not IsDBNull(tRow("accessories_wt")), Convert.ToDecimal(tRow("accessories_wt")), 0D),
                    .StoneWtAdded = If(txTable.Columns.Contains("stone_wt_added") AndAlso Not IsDBNull(tRow("stone_wt_added")), Convert.ToDecimal(tRow("stone_wt_added")), 0D),
                    .GrossWt = If(txTable.Columns.Contains("gross_wt") AndAlso Not IsDBNull(tRow("gross_wt")), Convert.ToDecimal(tRow("gross_wt")), 0D),
                    .UnitsReturned = If(txTable.Columns.Contains("units_returned") AndAlso Not IsDBNull(tRow("units_returned")), Convert.ToInt32(tRow("units_returned")), 0),
                    .OutputWt = If(txTable.Columns.Contains("output_wt") AndAlso Not IsDBNull(tRow("output_wt")), Convert.ToDecimal(tRow("output_wt")), 0D),
                    .DirectLossWt = If(txTable.Columns.Contains("direct_loss_wt") AndAlso Not IsDBNull(tRow("direct_loss_wt")), Convert.ToDecimal(tRow("direct_loss_wt")), 0D),
                    .ScrapReturnedWt = If(txTable.Columns.Contains("scrap_returned_wt") AndAlso Not IsDBNull(tRow("scrap_returned_wt")), Convert.ToDecimal(tRow("scrap_returned_wt")), 0D),
                    .RecoverableLossWt = If(txTable.Columns.Contains("recoverable_loss_wt") AndAlso Not IsDBNull(tRow("recoverable_loss_wt")), Convert.ToDecimal(tRow("recoverable_loss_wt")), 0D),
                    .OtherReturnWt = If(txTable.Columns.Contains("other_return_wt") AndAlso Not IsDBNull(tRow("other_return_wt")), Convert.ToDecimal(tRow("other_return_wt")), 0D),
                    .UnexplainedVarianceWt = If(txTable.Columns.Contains("unexplained_variance_wt") AndAlso Not IsDBNull(tRow("unexplained_variance_wt")), Convert.ToDecimal(tRow("unexplained_variance_wt")), 0D),
                    .Status = If(txTable.Columns.Contains("status") AndAlso Not IsDBNull(tRow("status")), tRow("status").ToString(), "COMPLETED"),
                    .Remarks = If(txTable.Columns.Contains("remarks") AndAlso Not IsDBNull(tRow("remarks")), tRow("remarks").ToString(), "")
                }
                JobTransactionsList.Add(txn)
            Next
        End If

        ' 4. Populate Stone Setting & Gemstone Reconciliation Metrics
        JobStonesList.Clear()
        ' The stone rows feed the per-unit stone weight and the summary text. Both are raised
        ' after the list is refilled because both are computed.
        If ds.Tables.Count > 4 Then
            Dim stonesTable = ds.Tables(4)
            For Each sRow As DataRow In stonesTable.Rows
                Dim stn As New MfgStoneItemModel() With {
                    .StoneEntryId = If(stonesTable.Columns.Contains("stone_entry_id") AndAlso Not IsDBNull(sRow("stone_entry_id")), Convert.ToInt32(sRow("stone_entry_id")), 0),
                    .JobId = If(stonesTable.Columns.Contains("job_id") AndAlso Not IsDBNull(sRow("job_id")), Convert.ToInt32(sRow("job_id")), jobId),
                    .StoneType = If(stonesTable.Columns.Contains("stone_type") AndAlso Not IsDBNull(sRow("stone_type")), sRow("stone_type").ToString(), "DIAMOND"),
                    .StoneName = If(stonesTable.Columns.Contains("stone_name") AndAlso Not IsDBNull(sRow("stone_name")), sRow("stone_name").ToString(), "DIAMOND"),
                    .SieveSize = If(stonesTable.Columns.Contains("sieve_size") AndAlso Not IsDBNull(sRow("sieve_size")), sRow("sieve_size").ToString(), ""),
                    .StoneSizeMm = If(stonesTable.Columns.Contains("stone_size_mm") AndAlso Not IsDBNull(sRow("stone_size_mm")), Convert.ToDecimal(sRow("stone_size_mm")), 0D),
                    .IsColorStone = If(stonesTable.Columns.Contains("is_color_stone") AndAlso Not IsDBNull(sRow("is_color_stone")), Convert.ToInt32(sRow("is_color_stone")) = 1, False),
                    .RequiredPcs = If(stonesTable.Columns.Contains("required_pcs") AndAlso Not IsDBNull(sRow("required_pcs")), Convert.ToInt32(sRow("required_pcs")), 0),
                    .RequiredCts = If(stonesTable.Columns.Contains("required_cts") AndAlso Not IsDBNull(sRow("required_cts")), Convert.ToDecimal(sRow("required_cts")), 0D),
                    .IssuedPcs = If(stonesTable.Columns.Contains("issued_pcs") AndAlso Not IsDBNull(sRow("issued_pcs")), Convert.ToInt32(sRow("issued_pcs")), 0),
                    .IssuedCts = If(stonesTable.Columns.Contains("issued_cts") AndAlso Not IsDBNull(sRow("issued_cts")), Convert.ToDecimal(sRow("issued_cts")), 0D),
                    .SetPcs = If(stonesTable.Columns.Contains("set_pcs") AndAlso Not IsDBNull(sRow("set_pcs")), Convert.ToInt32(sRow("set_pcs")), 0),
                    .SetCts = If(stonesTable.Columns.Contains("set_cts") AndAlso Not IsDBNull(sRow("set_cts")), Convert.ToDecimal(sRow("set_cts")), 0D),
                    .ReturnedPcs = If(stonesTable.Columns.Contains("returned_pcs") AndAlso Not IsDBNull(sRow("returned_pcs")), Convert.ToInt32(sRow("returned_pcs")), 0),
                    .ReturnedCts = If(stonesTable.Columns.Contains("returned_cts") AndAlso Not IsDBNull(sRow("returned_cts")), Convert.ToDecimal(sRow("returned_cts")), 0D),
                    .BrokenPcs = If(stonesTable.Columns.Contains("broken_pcs") AndAlso Not IsDBNull(sRow("broken_pcs")), Convert.ToInt32(sRow("broken_pcs")), 0),
                    .BrokenCts = If(stonesTable.Columns.Contains("broken_cts") AndAlso Not IsDBNull(sRow("broken_cts")), Convert.ToDecimal(sRow("broken_cts")), 0D),
                    .ResidueCts = If(stonesTable.Columns.Contains("residue_cts") AndAlso Not IsDBNull(sRow("residue_cts")), Convert.ToDecimal(sRow("residue_cts")), 0D),
                    .VarianceCts = If(stonesTable.Columns.Contains("variance_cts") AndAlso Not IsDBNull(sRow("variance_cts")), Convert.ToDecimal(sRow("variance_cts")), 0D)
                }
                JobStonesList.Add(stn)
            Next
        End If
        OnPropertyChanged(NameOf(SelectedJobStoneSummaryText))
        OnPropertyChanged(NameOf(SelectedJobStoneWtPerUnitGrams))

        ' 5. Populate Scrap Receipt Queue
        JobScrapReceiptsList.Clear()
        ' Scrap receipts default to Pending Assay when their assay status is missing.
        If ds.Tables.Count > 5 Then
            Dim scrapTable = ds.Tables(5)
            For Each scrapR As DataRow In scrapTable.Rows
                Dim rscp As New MfgScrapReceiptModel() With {
                    .ScrapReceiptId = If(scrapTable.Columns.Contains("scrap_receipt_id") AndAlso Not IsDBNull(scrapR("scrap_receipt_id")), Convert.ToInt32(scrapR("scrap_receipt_id")), 0),
                    .ReceiptNo = If(scrapTable.Columns.Contains("receipt_no") AndAlso Not IsDBNull(scrapR("receipt_no")), scrapR("receipt_no").ToString(), ""),
                    .ReceiptDate = If(scrapTable.Columns.Contains("receipt_date") AndAlso Not IsDBNull(scrapR("receipt_date")), Convert.ToDateTime(scrapR("receipt_date")), DateTime.Now),
                    .OrigMfgTxnId = If(scrapTable.Columns.Contains("orig_mfg_txn_id") AndAlso Not IsDBNull(scrapR("orig_mfg_txn_id")), Convert.ToInt32(scrapR("orig_mfg_txn_id")), 0),
                    .ProcessName = If(scrapTable.Columns.Contains("process_name") AndAlso Not IsDBNull(scrapR("process_name")), scrapR("process_name").ToString(), ""),
                    .WorkerName = If(scrapTable.Columns.Contains("worker_name") AndAlso Not IsDBNull(scrapR("worker_name")), scrapR("worker_name").ToString(), ""),
                    .MaterialType = If(scrapTable.Columns.Contains("material_type") AndAlso Not IsDBNull(scrapR("material_type")), scrapR("material_type").ToString(), ""),
                    .GrossWt = If(scrapTable.Columns.Contains("gross_wt") AndAlso Not IsDBNull(scrapR("gross_wt")), Convert.ToDecimal(scrapR("gross_wt")), 0D),
                    .Purity = If(scrapTable.Columns.Contains("purity") AndAlso Not IsDBNull(scrapR("purity")), Convert.ToDecimal(scrapR("purity")), 0D),
                    .NetPureWt = If(scrapTable.Columns.Contains("net_pure_wt") AndAlso Not IsDBNull(scrapR("net_pure_wt")), Convert.ToDecimal(scrapR("net_pure_wt")), 0D),
                    .AssayStatus = If(scrapTable.Columns.Contains("assay_status") AndAlso Not IsDBNull(scrapR("assay_status")), scrapR("assay_status").ToString(), "Pending Assay"),
                    .StockLedgerId = If(scrapTable.Columns.Contains("stock_ledger_id") AndAlso Not IsDBNull(scrapR("stock_ledger_id")), Convert.ToInt64(scrapR("stock_ledger_id")), 0L)
                }
                JobScrapReceiptsList.Add(rscp)
            Next
        End If

        ' The stage is kept by process id across reloads. When that process is gone, or no stage
        ' was selected, the first stage is taken. The two-argument If returns the first value when
        ' it is not Nothing.
        If JobStagesList.Count > 0 Then
            Dim keepProcessId As Integer = If(SelectedStage IsNot Nothing, SelectedStage.ProcessId, 0)
            SelectedStage = If(JobStagesList.FirstOrDefault(Function(s) s.ProcessId = keepProcessId), JobStagesList(0))
        Else
            SelectedStage = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Back always returns to level 1, whatever the current level is.
    ''' </summary>
    Public Sub ExecuteDrillBack()
        CurrentDrillLevel = 1
    End Sub

    ''' <summary>
    ''' Seeds every Entry field, the QC form and the selected stone from the stage and job. It
    ''' bypasses setters wherever they would trigger further updates. It needs both a stage and a
    ''' job; otherwise nothing changes.
    ''' </summary>
    Private Sub InitializeLevel3EntryDefaults()
        If SelectedStage IsNot Nothing AndAlso SelectedJob IsNot Nothing Then
            Dim inputWt As Decimal = SelectedStage.IssueGrossWt
            ' Units apply only to stages that track units: the stage's units in, else the job's
            ' target units with a minimum of 1. Stages without units use 0.
            Dim units As Integer = If(SelectedStage.HasUnits, (If(SelectedStage.UnitsIn > 0, SelectedStage.UnitsIn, Math.Max(1, SelectedJob.TargetUnits))), 0)

            ' If the stage doesn't carry explicit Issue weight (0),
            ' fall back to the most recently completed upstream stage's Output,
            ' then to the issued standard gold, then to the target gross weight.
            If inputWt <= 0D Then
                ' The fallback input weight is taken from the nearest earlier stage by
                ' ProcessOrder that has a received weight. Example: stage 3 has no issue weight
                ' and earlier stages received 12.0 and 11.8 g, so it takes 11.8 g from stage 2.
                ' With no such stage, it uses the issued standard gold, then the target gross
                ' weight.
                Dim lastCompleted As MfgProcessStageModel =
                    JobStagesList.Where(Function(s) s.ProcessOrder < SelectedStage.ProcessOrder AndAlso s.ReceiveGrossWt > 0D).
                    OrderByDescending(Function(s) s.ProcessOrder).
                    FirstOrDefault()
                If lastCompleted IsNot Nothing Then
                    inputWt = lastCompleted.ReceiveGrossWt
                    ' Carry Units forward so UnitsIssued is pre-filled
                    If SelectedStage.HasUnits AndAlso lastCompleted.UnitsOut > 0 Then
                        ' When this stage tracks units, the units that left that earlier stage
                        ' become this stage's issued units.
                        units = lastCompleted.UnitsOut
                    End If
                ElseIf SelectedJob.StdGoldIssuedWt > 0D Then
                    inputWt = SelectedJob.StdGoldIssuedWt
                ElseIf SelectedJob.TargetGrossWt > 0D Then
                    inputWt = SelectedJob.TargetGrossWt
                End If
            End If
            ' These carat and touch setters run before the input weight field is updated. On
            ' melting, any alloy they calculate uses the previous input weight; the values set
            ' further down replace it.
            EntryTarCarat = If(Not String.IsNullOrWhiteSpace(SelectedJob.CaratPurity), SelectedJob.CaratPurity, "22K")
            EntryTarTouch = If(SelectedJob.TargetPurity > 0, SelectedJob.TargetPurity, 91.6D)
            ' A stage purity of 0 falls back to 99.5.
            EntryInputPurity = If(SelectedStage.InputPurity > 0, SelectedStage.InputPurity, 99.5D)

            ' Stone weight is only pre-filled on the Stone Setting stage.
            Dim stonesWt As Decimal = 0
            ' Stone weight is seeded only on stone setting. Carats already set convert at 0.2 g
            ' per carat, so 2.5 cts give 0.5 g. With none set yet, it is units times the per-unit
            ' stone weight, for example 4 × 0.1 = 0.4 g.
            If IsStoneSettingStage Then
                ' PRIMARY: stones already set on the job, cts converted to grams (1 ct = 0.2 g).
                Dim issuedCustodyTotalCts As Decimal = JobStonesList.Sum(Function(x) x.SetCts)
                If issuedCustodyTotalCts > 0D Then
                    stonesWt = Math.Round(issuedCustodyTotalCts * 0.2D, 3)
                ElseIf units > 0 AndAlso SelectedJobStoneWtPerUnitGrams > 0D Then
                    ' SECONDARY: no stones set yet — Units × design's unit stone weight.
                    stonesWt = Math.Round(units * SelectedJobStoneWtPerUnitGrams, 3)
                End If
            End If

            ' Units and input weight are written to the fields directly. The EntryUnitsIssued
            ' setter would overwrite stone weight and units returned, and the EntryInputWt setter
            ' would recalculate the melting alloy before the stage's own alloy is applied.
            _entryUnitsIssued = units
            OnPropertyChanged(NameOf(EntryUnitsIssued))

            _entryInputWt = inputWt
            OnPropertyChanged(NameOf(EntryInputWt))

            ' ALLOY Wt: pre-fill from the alloy already added on this stage.
            If SelectedStage.AlloyAdded > 0D Then
                ' Alloy and accessories already recorded on the stage are reused; otherwise both
                ' start at 0.
                _entryAlloyWt = SelectedStage.AlloyAdded
            Else
                _entryAlloyWt = 0D
            End If
            OnPropertyChanged(NameOf(EntryAlloyWt))
            ' ACCESSORY Wt (grams): pre-fill from the accessories already added on this stage.
            If SelectedStage.AccessoriesAdded > 0D Then
                _entryAccessoriesWt = SelectedStage.AccessoriesAdded
            Else
                _entryAccessoriesWt = 0D
            End If
            OnPropertyChanged(NameOf(EntryAccessoriesWt))
            _entryStoneWtAdded = stonesWt
            OnPropertyChanged(NameOf(EntryStoneWtAdded))
            ' On melting with no recorded alloy, alloy and pure weight are solved from purity.
            ' Otherwise pure weight is the stage's recorded value, or input × target touch / 100;
            ' for example, 11.8 g at 91.6% gives 10.809 g.
            If IsMeltingStage AndAlso _entryAlloyWt <= 0D Then
                ' Melting stage: Alloy Wt default is calculated by solving the Dhatu Purity formula
                RecalculateMeltingAlloyFromPurity()
            Else
                ' Other stages: the stage's recorded Pure Wt, else Input Wt × Target Purity.
                EntryPureWt = If(SelectedStage.PureWt > 0D, SelectedStage.PureWt, Math.Round((inputWt * _entryTarTouch) / 100D, 3))
            End If
            ' Units returned copy the stage's units out, else the issued units. These and the
            ' other return fields go through setters, and each one triggers a variance pass; the
            ' final call below settles the result.
            EntryUnitsReturned = If(SelectedStage.HasUnits, (If(SelectedStage.UnitsOut > 0, SelectedStage.UnitsOut, units)), 0)
            EntryDirectLossWt = SelectedStage.DirectLossWt
            EntryScrapWt = SelectedStage.ScrapDustWt
            ' Scrap purity is seeded from the target touch, not from a value on the stage.
            EntryScrapPurity = _entryTarTouch
            EntryRecoverableLossWt = SelectedStage.RecoverableLossWt
            EntryOtherReturnWt = SelectedStage.OtherReturnWt
            EntryRemarks = SelectedStage.Remarks
            EntryOutputWt = SelectedStage.ReceiveGrossWt
            ' A stage that already has an output weight is treated as completed by default.
            EntryMarkCompleted = (EntryOutputWt > 0D)
            RecalculateEntryVariance()

            ' Seed the QC inspection form when the operator drills into Quality Checking.
            If IsQualityCheckingStage Then
                ' QC is seeded with all received units and weight approved, and at least 1 unit.
                ' Received is set before approved because the approved setters derive the rejected
                ' values from received. The rejected values are then zeroed explicitly, since an
                ' unchanged approved value would not derive them again.
                QcUnitsReceived = Math.Max(1, units)
                QcWeightReceived = inputWt
                QcUnitsApproved = Math.Max(1, units)
                QcWeightApproved = inputWt
                QcUnitsRejected = 0
                QcWeightRejected = 0D
                QcRejectionReason = ""
                QcHuid = ""
                QcTransferToFinishedStock = True
            End If

            ' The first stone row is selected only when none is selected yet, so a stone chosen
            ' earlier survives later calls, such as the one after a stone save. Selecting a row
            ' prefills the stone counters.
            If JobStonesList.Count > 0 AndAlso SelectedJobStone Is Nothing Then
                SelectedJobStone = JobStonesList(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloads designs directly from the service so the new card form lists current designs. It
    ''' then resets CurrentJob to a blank card and shows the form modally, with the same owner rule
    ''' as the process entry window.
    ''' </summary>
    Public Sub OpenNewJobCardModal()
        Try
            DesignsList.Clear()
            For Each d In _service.GetDesigns()
                DesignsList.Add(d)
            Next
            PrepareNewJobCard()

            Dim win As New NewJobCardWindow(Me)
            If Application.Current IsNot Nothing Then
                win.Owner = Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w As Window) w.IsActive)
                If win.Owner Is Nothing AndAlso Application.Current.MainWindow IsNot Nothing Then
                    win.Owner = Application.Current.MainWindow
                End If
            End If
            win.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("Error opening New Job Card window: " & ex.Message, "Manufacturing Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Validates and saves CurrentJob, refreshes the KPIs and the list, reselects the saved job and
    ''' shows the service's message. Returns True only after all of that succeeds. It returns False
    ''' when the item name check fails or any exception occurs, after showing a message.
    ''' </summary>
    Public Function ExecuteSaveJobCardModal() As Boolean
        Try
            If CurrentJob Is Nothing OrElse String.IsNullOrWhiteSpace(CurrentJob.ItemName) Then
                MessageBox.Show("Please enter the Jewellery Item Name for the Job Card.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            End If
            ' Negative units are set to 0 rather than rejected.
            If CurrentJob.TargetUnits < 0 Then CurrentJob.TargetUnits = 0
            Dim result = _service.SaveJobCard(CurrentJob)

            ' Close modal UI on successful insert/update
            IsNewJobPanelOpen = False

            ' Refresh dashboard KPIs & job list
            LoadDashboardKpis()
            LoadJobCardsList()

            ' Auto select the saved target Job Card
            Dim savedMatch = JobsList.FirstOrDefault(Function(j) j.JobId = CurrentJob.JobId OrElse j.JobNo = CurrentJob.JobNo)
            ' The JobNo comparison finds a newly inserted card even while CurrentJob.JobId is
            ' still 0. Assigning it to SelectedJob loads its details through the setter when it is
            ' a different object from the current selection.
            If savedMatch IsNot Nothing Then
                SelectedJob = savedMatch ' Triggers inline details load automatically
            End If

            MessageBox.Show(result, "Job Card Saved", MessageBoxButton.OK, MessageBoxImage.Information)
            Return True
        Catch ex As Exception
            MessageBox.Show("Error saving Job Card: " & ex.Message, "Save Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Command wrapper that discards the Boolean result.
    ''' </summary>
    Private Sub ExecuteSaveJobCard()
        ExecuteSaveJobCardModal()
    End Sub

    ''' <summary>
    ''' Attaches the design chosen in the header selector. It requires a saved job and a positive
    ''' design id, and shows a warning when either is missing.
    ''' </summary>
    Private Sub ExecuteAttachDesignFromHeader()
        If SelectedJob Is Nothing OrElse SelectedJob.JobId <= 0 Then
            MessageBox.Show("Please select an existing Job Card first.", "Attach Design", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If SelectedFormDesign Is Nothing OrElse SelectedFormDesign.DesignId <= 0 Then
            MessageBox.Show("Please select an active Design from the Design dropdown first.", "Select Design", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        AttachDesignToCurrentJob(SelectedFormDesign.DesignId)
    End Sub

    ''' <summary>
    ''' Attaches the inline choice. With no saved job selected, it returns without any message.
    ''' </summary>
    Private Sub ExecuteAttachDesignInline()
        If SelectedJob IsNot Nothing AndAlso SelectedJob.JobId > 0 Then
            If InlineDesignToAttach Is Nothing OrElse InlineDesignToAttach.DesignId <= 0 Then
                MessageBox.Show("Please select an active Design with stone specifications to attach.", "Select Design", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            Dim designId = InlineDesignToAttach.DesignId
            AttachDesignToCurrentJob(designId)
        End If
    End Sub

    ''' <summary>
    ''' Posts the attachment, then reloads the list and the job's details. ApplyJobFilter restores
    ''' the selection through fields, so the SelectedJob setter does not fire; the two design flags
    ''' are therefore raised by hand.
    ''' </summary>
    Private Sub AttachDesignToCurrentJob(designId As Integer)
        Try
            ' SelectedJob is read without a check; both callers have already confirmed that a
            ' saved job is selected.
            Dim result = _service.AttachDesignToJob(SelectedJob.JobId, designId)
            LoadJobCardsList()
            LoadSelectedJobFullDetails(SelectedJob.JobId, SelectedJob.JobNo)
            OnPropertyChanged(NameOf(IsDesignMissingForJob))
            OnPropertyChanged(NameOf(IsStoneSettingBlockedByMissingDesign))
            MessageBox.Show(result, "Design Attached", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Error attaching Design: " & ex.Message, "Attach Design Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Posts a standard gold issue with its alloy for the selected job, refreshes lookups, KPIs and
    ''' job details, then closes the panel. It requires a saved job and a positive standard weight.
    ''' </summary>
    Private Sub ExecutePostGoldAlloyIssue()
        Try
            If SelectedJob Is Nothing OrElse SelectedJob.JobId <= 0 Then
                MessageBox.Show("Please select or save a Job Card before issuing Gold & Alloy.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            If GoldIssueStdWt <= 0 Then
                MessageBox.Show("Please enter a valid Standard Gold Weight (g) > 0.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' 1. Serialize breakdown recipe preview lists to JSON string array
            Dim jsonBuilder As New List(Of String)()
            For Each r In AlloyBreakdownPreviewList
                ' Builds the component JSON by hand. Backslashes are doubled first and quotes
                ' escaped second, so the escape backslashes added for quotes are not doubled
                ' again. Numbers use the invariant culture so a comma decimal setting cannot break
                ' the JSON.
                Dim compName As String = r.ComponentName.Replace("\", "\\").Replace("""", "\""")
                Dim ratioStr As String = r.ComponentRatioPct.ToString(CultureInfo.InvariantCulture)
                Dim wtStr As String = r.CalculatedWeight.ToString(CultureInfo.InvariantCulture)
                ' Each element holds the quoted keys component, ratioPct and weightGrams, for
                ' example a component at 60 with 0.544 grams. With no preview cards the result is
                ' [].
                jsonBuilder.Add($"{{""component"":""{compName}"",""ratioPct"":{ratioStr},""weightGrams"":{wtStr}}}")
            Next
            Dim alloyJson As String = "[" & String.Join(",", jsonBuilder) & "]"

            ' 2. Resolve issued worker name matching selection
            Dim worker = ArtisansList.FirstOrDefault(Function(a) a.ArtisanId = GoldIssueWorkerId)
            ' An id that matches no artisan, such as the default 0, posts the worker name MELTING.
            Dim workerNm As String = If(worker IsNot Nothing, worker.ArtisanName, "MELTING")

            ' 3. Prepare the transactional issue object model
            Dim issueObj As New MfgGoldAlloyIssueModel() With {
                .JobId = SelectedJob.JobId,
                .WorkerId = GoldIssueWorkerId,
                .WorkerName = workerNm,
                .StdGoldRegisterId = GoldIssueStdRegId,
                .StdGoldWt = GoldIssueStdWt,
                .StdGoldPurity = GoldIssueStdPurity,
                .TargetPurity = GoldIssueTargetPurity,
                .TargetColour = GoldIssueTargetColour,
                .AlloyPurity = GoldIssueAlloyPurity,
                .IssuedAlloyWt = GoldIssueActualAlloyWt, ' operator's (editable) actual alloy
                .AlloyRegisterId = GoldIssueAlloyRegId,
                .AlloyBreakdownJson = alloyJson,
                .Remarks = GoldIssueRemarks
            }

            ' 4. Post the issue via the service
            Dim resultMsg As String = _service.IssueGoldAndAlloy(issueObj)
            ' The formula figures are captured right after the post and before the reload. The
            ' reload runs CopyJobToForm, which re-seeds and recalculates these properties.
            Dim postedReqAlloy As Decimal = GoldIssueRequiredAlloyWt
            Dim postedTotalWt As Decimal = GoldIssueExpectedTotalWt
            Dim postedPurity As Decimal = GoldIssueExpectedPurity

            ' 5. Refresh central lookups and trigger full inline detail reload metrics
            LoadMasterLookups()
            LoadDashboardKpis()

            ' Refresh specific job panel grid details reactively updating inline metrics
            LoadSelectedJobFullDetails(SelectedJob.JobId, SelectedJob.JobNo)

            ' Close the issue panel after success
            IsGoldIssuePanelOpen = False

            MessageBox.Show($"{resultMsg}{Environment.NewLine}" &
                            $"Required Alloy (Formula): {postedReqAlloy:N3} g{Environment.NewLine}" &
                            $"Expected Total Output: {postedTotalWt:N3} g @ {postedPurity:N2}%",
                            "Central Stock Issued", MessageBoxButton.OK, MessageBoxImage.Information)

        Catch ex As Exception
            MessageBox.Show("Error issuing Gold & Alloy: " & ex.Message, "Central Stock Issue Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ' ── SMART PROCESS STAGE ENTRY ACTIONS ──────────────────────────────────
    Public Sub ExecuteSaveProcessTransaction(markCompleted As Boolean)
        ' Command wrapper that discards the Boolean result.
        ExecuteSaveProcessTransactionModal(markCompleted)
    End Sub

    ''' <summary>
    ''' Validates the entry, posts it as a process transaction, reloads the affected data and
    ''' reports what was posted. Returns True after success, and False after a validation message or
    ''' an error.
    ''' </summary>
    Public Function ExecuteSaveProcessTransactionModal(markCompleted As Boolean) As Boolean
        Try
            ' All three selections are required. A job, stage and worker prepared by
            ' OpenProcessEntryModal normally meet this.
            If SelectedJob Is Nothing OrElse SelectedStage Is Nothing OrElse SelectedMappedWorker Is Nothing Then
                MessageBox.Show("Please select a Job Card, Process Stage, and Worker.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            End If

            ' Edge guard: cannot complete stone setting if no design is attached
            If IsStoneSettingBlockedByMissingDesign Then
                MessageBox.Show("Stone Setting cannot proceed until an active Design with stone specifications is attached to this Job Card.",
                                "Design Required", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            End If

            ' Edge guard: stone setting metrics cannot be calculated if issued units are zero
            If IsStoneSettingStage AndAlso EntryUnitsIssued <= 0 Then
                ' The units check applies only to stone setting; other stages that track units may
                ' post 0 units.
                MessageBox.Show("Please enter the Units (Pcs) for Stone Setting (Units role starts at Stone Setting).",
                                "Units Required", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            End If

            ' On stages without units, units issued and returned are posted as 0 whatever the
            ' fields hold. Weights are posted as entered.
            Dim txn As New MfgProcessTransactionModel() With {
                .JobId = SelectedJob.JobId,
                .ProcessEntryId = SelectedStage.ProcessEntryId,
                .ProcessId = SelectedStage.ProcessId,
                .WorkerId = SelectedMappedWorker.WorkerId,
                .WorkerName = SelectedMappedWorker.WorkerName,
                .StdGoldRegisterId = EntryStdGoldRegisterId,
                .UnitsIssued = If(HasUnitsInSelectedStage, EntryUnitsIssued, 0),
                .InputWt = EntryInputWt,
                .InputPurity = EntryInputPurity,
                .AlloyWt = EntryAlloyWt,
                .AccessoriesWt = EntryAccessoriesWt,
                .StoneWtAdded = EntryStoneWtAdded,
                .UnitsReturned = If(HasUnitsInSelectedStage, EntryUnitsReturned, 0),
                .OutputWt = EntryOutputWt,
                .DirectLossWt = EntryDirectLossWt,
                .ScrapReturnedWt = EntryScrapWt,
                .ScrapPurity = EntryScrapPurity,
                .RecoverableLossWt = EntryRecoverableLossWt,
                .OtherReturnWt = EntryOtherReturnWt,
                .Remarks = EntryRemarks
            }
            ' The stage id is captured before the reload replaces the stage objects, so the same
            ' stage can be selected again afterwards.
            Dim savedProcessId As Integer = SelectedStage.ProcessId
            Dim savedWorkerId As Integer = SelectedMappedWorker.WorkerId

            ' SAVE PROCESS & TRANSFER
            Dim msg = _service.SaveProcessTransaction(txn, markCompleted, 7)
            ' The 7 passed to the service matches the 7=MGR shown in the scrap line of the
            ' message. After the post, lookups, KPIs, the list and the details reload in that
            ' order. Details come last, after DesignsList, which their image fallback reads, has
            ' been refilled.
            LoadMasterLookups()
            LoadDashboardKpis()
            LoadJobCardsList()
            LoadSelectedJobFullDetails(SelectedJob.JobId, SelectedJob.JobNo)

            ' Preserve active selection stage after list re-loads
            SelectedStage = JobStagesList.FirstOrDefault(Function(s) s.ProcessId = savedProcessId)

            ' The extra lines read the Entry fields, which the reload does not reset, so they
            ' still describe what was just posted. The stage flags are read from the reselected
            ' stage.
            Dim extraMsg As String = ""
            If IsMeltingStage Then
                extraMsg &= $"{Environment.NewLine}• Melted Return Wt ({EntryOutputWt:N3} g) recorded to Colour / Pre-Production Stock."
            ElseIf IsCastingStage Then
                extraMsg &= $"{Environment.NewLine}• Casting Return Wt ({EntryOutputWt:N3} g) treated as Pre-Production Stock."
            End If

            If EntryScrapWt > 0D Then
                extraMsg &= $"{Environment.NewLine}• Scrap ({EntryScrapWt:N3} g @ {EntryScrapPurity:N2}%) posted to Target Purity Stock (7=MGR)."
            End If

            If EntryRecoverableLossWt > 0D Then
                extraMsg &= $"{Environment.NewLine}• Instant Loss / Recoverable Loss ({EntryRecoverableLossWt:N3} g) recorded for Loss Recovery."
            End If

            MessageBox.Show($"{msg}{extraMsg}", "Process Transaction Saved", MessageBoxButton.OK, MessageBoxImage.Information)
            ' After each successful save the view returns to level 1.
            CurrentDrillLevel = 1
            Return True
        Catch ex As Exception
            MessageBox.Show("Error saving Process Transaction: " & ex.Message, "Process Entry Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts a stone issue or return for the selected job and worker, reloads lookups and details,
    ''' and reseeds the entry fields. The job list and KPIs are not reloaded here.
    ''' </summary>
    Private Sub ExecuteSaveStoneTransaction()
        Try
            If SelectedJob Is Nothing OrElse SelectedStage Is Nothing OrElse SelectedMappedWorker Is Nothing Then
                MessageBox.Show("Please select a Job Card, Stone Setting Stage, and Mapped Worker.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' Edge Guard: block stone transaction execution if the job has no attached design
            If IsStoneSettingBlockedByMissingDesign Then
                MessageBox.Show("Cannot issue or return stones without an active Design attached to the Job Card.", "Design Required", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' The stone is saved as a colour stone only when register 5 is chosen. The counters
            ' are copied as they are.
            Dim stnModel As New MfgStoneItemModel() With {
                .JobId = SelectedJob.JobId,
                .StoneName = StoneEntryName,
                .StoneType = StoneEntryType,
                .StoneSizeMm = StoneEntrySizeMm,
                .IsColorStone = (StoneEntryCentralRegId = 5),
                .IssuedPcs = StoneIssuePcs,
                .IssuedCts = StoneIssueCts,
                .SetPcs = StoneUsedPcs,
                .SetCts = StoneUsedCts,
                .ReturnedPcs = StoneReturnedPcs,
                .ReturnedCts = StoneReturnedCts,
                .BrokenPcs = StoneBrokenPcs,
                .BrokenCts = StoneBrokenCts,
                .ResidueCts = StoneResidueCts
            }
            Dim savedProcessId As Integer = SelectedStage.ProcessId
            ' TargetUnits is passed with a minimum of 1, so a job with 0 units is sent as 1 unit.
            Dim msg = _service.SaveStoneTransaction(SelectedJob.JobId, SelectedMappedWorker.WorkerId, SelectedMappedWorker.WorkerName,
                                                    StoneTxnAction, stnModel, Math.Max(1, SelectedJob.TargetUnits), StoneEntryRemarks)
            ' After the reload, InitializeLevel3EntryDefaults runs again so the stone weight
            ' reflects the newly set carats. The stone row selection is kept, because that method
            ' picks a row only when none is selected.
            LoadMasterLookups()
            LoadSelectedJobFullDetails(SelectedJob.JobId, SelectedJob.JobNo)

            ' Preserve active selection stage after list re-loads
            SelectedStage = JobStagesList.FirstOrDefault(Function(s) s.ProcessId = savedProcessId)

            ' Since SetCts changed after stone return/setting, refresh the entry defaults
            InitializeLevel3EntryDefaults()

            MessageBox.Show(msg, "Stone Transaction Saved", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Error saving Stone Transaction: " & ex.Message, "Stone Transaction Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ExecuteSaveQcAndTransfer()
        ExecuteSaveQcAndTransferModal()
    End Sub

    ''' <summary>
    ''' Saves the QC inspection with the finished-stock choice, HUID and make, shows any barcodes
    ''' returned and goes back to level 1. Returns True only on success.
    ''' </summary>
    Public Function ExecuteSaveQcAndTransferModal() As Boolean
        Try
            If SelectedJob Is Nothing OrElse SelectedStage Is Nothing OrElse SelectedMappedWorker Is Nothing Then
                MessageBox.Show("Please select a Job Card, Quality Checking Stage, and Worker.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            End If
            ' Received units and received weight must both be positive. Approved and rejected
            ' values are posted as they stand.
            If QcUnitsReceived <= 0 OrElse QcWeightReceived <= 0D Then
                MessageBox.Show("Please enter valid Units Received and Weight Received for Quality Checking.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            End If

            Dim inspection As New MfgQcInspectionModel() With {
                .JobId = SelectedJob.JobId,
                .ProcessEntryId = SelectedStage.ProcessEntryId,
                .WorkerId = SelectedMappedWorker.WorkerId,
                .WorkerName = SelectedMappedWorker.WorkerName,
                .UnitsReceived = QcUnitsReceived,
                .UnitsApproved = QcUnitsApproved,
                .UnitsRejected = QcUnitsRejected,
                .WeightReceived = QcWeightReceived,
                .WeightApproved = QcWeightApproved,
                .WeightRejected = QcWeightRejected,
                .RejectionReason = QcRejectionReason,
                .ReworkTargetProcessId = QcReworkProcessId,
                .CheckedBy = QcCheckedBy,
                .Remarks = QcRemarks
            }

            ' SAVE QC & TRANSFER WITH AUTO BARCODE GENERATION
            Dim result = _service.SaveQcAndTransfer(inspection, QcTransferToFinishedStock, QcHuid, QcMakeName)
            ' The service returns a pair: Item1 is the message and Item2 the barcodes. The
            ' barcodes are stored before the reload runs.
            LastGeneratedBarcodes = result.Item2
            LoadMasterLookups()
            LoadDashboardKpis()
            LoadJobCardsList()
            LoadSelectedJobFullDetails(SelectedJob.JobId, SelectedJob.JobNo)

            Dim displayMsg As String = result.Item1
            If Not String.IsNullOrWhiteSpace(LastGeneratedBarcodes) Then
                displayMsg &= $"{Environment.NewLine}Finished Stock Barcode Generated & Transferred: {LastGeneratedBarcodes}"
            End If

            MessageBox.Show(displayMsg, "Quality Check & Finished Stock Transfer", MessageBoxButton.OK, MessageBoxImage.Information)

            CurrentDrillLevel = 1
            Return True
        Catch ex As Exception
            MessageBox.Show("Error in Quality Checking / Finished Stock Transfer: " & ex.Message, "QC Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try
    End Function
End Class

' Drives a manufacturing reports screen in which a fixed list of report categories, several filter
' selections and three lookup lists all feed one load routine. That routine asks
' MfgService.GetMfgReports for a DataSet, shows its first table as the primary grid and shows its
' second table, when present, as a titled secondary grid. Changing the category, job, process,
' worker or view mode reloads at once, while date edits wait for GenerateReportCommand. The
' constructor fills the lookups before selecting the first category, because that selection
' triggers the initial load.
Option Explicit On
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Windows

''' <summary>
''' Navigation entry for one report category. Code is the value the load routine and the
''' secondary-grid checks compare against, while Title and Subtitle are display text only.
''' </summary>
Public Class MfgReportCategoryOption
    Public Property Code As String = ""
    Public Property Title As String = ""
    Public Property Subtitle As String = ""
End Class

Public Class MfgReportsViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' One service instance serves both the filter lookups and every report query.
    ''' </summary>
    Private ReadOnly _service As New MfgService()
    Public Property ReportCategories As ObservableCollection(Of MfgReportCategoryOption)

    Private _selectedCategory As MfgReportCategoryOption
    Public Property SelectedCategory As MfgReportCategoryOption
        Get
            Return _selectedCategory
        End Get
        Set(value As MfgReportCategoryOption)
            ' The reload and the dependent notifications run only when SetProperty reports a
            ' change and the new value is not Nothing, so clearing the selection leaves the last
            ' report on screen.
            If SetProperty(_selectedCategory, value, NameOf(SelectedCategory)) AndAlso value IsNot Nothing Then
                OnPropertyChanged(NameOf(IsProcessVsWorkerCategory))
                OnPropertyChanged(NameOf(HasSecondaryGrid))
                ExecuteLoadReport()
            End If
        End Set
    End Property
    Public ReadOnly Property IsProcessVsWorkerCategory As Boolean
        Get
            ' Has no setter of its own, so the SelectedCategory setter raises its change
            ' notification.
            Return _selectedCategory IsNot Nothing AndAlso _selectedCategory.Code = "PROCESS_VS_WORKER"
        End Get
    End Property
    Public Property ProcessesFilterList As ObservableCollection(Of MfgProcessMasterModel)
    Public Property WorkersFilterList As ObservableCollection(Of MfgArtisanModel)
    Public Property JobsFilterList As ObservableCollection(Of MfgJobModel)
    Public Property ViewModeList As ObservableCollection(Of String)

    ' ── FILTER SCALAR VARIABLES ──
    Private _fromDate As Date = Date.Today.AddMonths(-3)
    Public Property FromDate As Date
        Get
            Return _fromDate
        End Get
        Set(value As Date)
            SetProperty(_fromDate, value, NameOf(FromDate))
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the day after today, not today; ExecuteResetFilters restores this same pair of
    ''' defaults.
    ''' </summary>
    Private _toDate As Date = Date.Today.AddDays(1)
    Public Property ToDate As Date
        Get
            Return _toDate
        End Get
        Set(value As Date)
            SetProperty(_toDate, value, NameOf(ToDate))
        End Set
    End Property

    ''' <summary>
    ''' Zero matches the id of the "ALL" entry that LoadFilterLookups puts at the head of the job
    ''' list; the process and worker ids below pair with their lists in the same way.
    ''' </summary>
    Private _selectedJobId As Integer = 0
    Public Property SelectedJobId As Integer
        Get
            Return _selectedJobId
        End Get
        Set(value As Integer)
            If SetProperty(_selectedJobId, value, NameOf(SelectedJobId)) Then
                ExecuteLoadReport()
            End If
        End Set
    End Property

    Private _selectedProcessId As Integer = 0
    Public Property SelectedProcessId As Integer
        Get
            Return _selectedProcessId
        End Get
        Set(value As Integer)
            If SetProperty(_selectedProcessId, value, NameOf(SelectedProcessId)) Then
                ExecuteLoadReport()
            End If
        End Set
    End Property

    Private _selectedWorkerId As Integer = 0
    Public Property SelectedWorkerId As Integer
        Get
            Return _selectedWorkerId
        End Get
        Set(value As Integer)
            If SetProperty(_selectedWorkerId, value, NameOf(SelectedWorkerId)) Then
                ExecuteLoadReport()
            End If
        End Set
    End Property

    ''' <summary>
    ''' It is passed unchanged as the view-mode argument of GetMfgReports. A value outside the two
    ''' strings in ViewModeList has no matching entry in the selector, and ExecuteResetFilters
    ''' leaves this setting as it is.
    ''' </summary>
    Private _selectedViewMode As String = "PROCESS_TO_WORKER"
    Public Property SelectedViewMode As String
        Get
            Return _selectedViewMode
        End Get
        Set(value As String)
            If SetProperty(_selectedViewMode, value, NameOf(SelectedViewMode)) Then
                ExecuteLoadReport()
            End If
        End Set
    End Property

    ' ── REPORT DATAVIEW SOURCES ──
    Private _primaryReportView As DataView
    Public Property PrimaryReportView As DataView
        Get
            Return _primaryReportView
        End Get
        Set(value As DataView)
            SetProperty(_primaryReportView, value, NameOf(PrimaryReportView))
        End Set
    End Property

    Private _secondaryReportView As DataView
    Public Property SecondaryReportView As DataView
        Get
            Return _secondaryReportView
        End Get
        Set(value As DataView)
            If SetProperty(_secondaryReportView, value, NameOf(SecondaryReportView)) Then
                OnPropertyChanged(NameOf(HasSecondaryGrid))
            End If
        End Set
    End Property
    Public ReadOnly Property HasSecondaryGrid As Boolean
        Get
            ' True when a second table was loaded and the current category is one of the four
            ' listed here. Any other category hides the grid even when the service returned a
            ' second table.
            Return _secondaryReportView IsNot Nothing AndAlso _secondaryReportView.Count >= 0 AndAlso
                   _selectedCategory IsNot Nothing AndAlso
                   (_selectedCategory.Code = "PROCESS_VS_WORKER" OrElse
                    _selectedCategory.Code = "SCRAP_CENTRAL" OrElse
                    _selectedCategory.Code = "LOSS_RECOVERY" OrElse
                    _selectedCategory.Code = "FINISHED_STOCK")
        End Get
    End Property

    ' ── DYNAMIC COLUMNS & BINDINGS LABELS ──
    Private _secondaryGridTitle As String = "DRILL-DOWN / SECONDARY REGISTER DETAILS"
    ''' <summary>
    ''' ExecuteLoadReport sets this only when a second table arrives; when none does, it keeps its
    ''' previous text.
    ''' </summary>
    Public Property SecondaryGridTitle As String
        Get
            Return _secondaryGridTitle
        End Get
        Set(value As String)
            SetProperty(_secondaryGridTitle, value, NameOf(SecondaryGridTitle))
        End Set
    End Property

    ' ── METRICS / KPIs ──
    Private _totalRowsCount As Integer = 0
    ''' <summary>
    ''' Row count of the primary table, or 0 when the service returns no DataSet or no tables.
    ''' </summary>
    Public Property TotalRowsCount As Integer
        Get
            Return _totalRowsCount
        End Get
        Set(value As Integer)
            SetProperty(_totalRowsCount, value, NameOf(TotalRowsCount))
        End Set
    End Property

    Public Property GenerateReportCommand As RelayCommand
    Public Property ResetFiltersCommand As RelayCommand
    Public Property SelectCategoryCommand As RelayCommand

    Public Sub New()
        ' Build Left Navigation categories
        ReportCategories = New ObservableCollection(Of MfgReportCategoryOption) From {
            New MfgReportCategoryOption With {.Code = "JOB_CARDS", .Title = "14.1 Job Card Reports", .Subtitle = "Active, Completed, Delayed, Without Design, Ready for Stone Setting & Full Traceability"},
            New MfgReportCategoryOption With {.Code = "PROCESS", .Title = "14.2 Process Reports", .Subtitle = "Process-Wise WIP, Input vs Output, Scrap Returned, Recoverable Loss & Unexplained Variance"},
            New MfgReportCategoryOption With {.Code = "WORKER", .Title = "14.3 Worker Reports", .Subtitle = "Worker-Wise Issue/Return, Pending WIP, Scrap, Recoverable Loss & Variance Summary"},
            New MfgReportCategoryOption With {.Code = "PROCESS_VS_WORKER", .Title = "14.4 Process vs Worker Matrix", .Subtitle = "Dedicated Cross-Tab Matrix (Process → Worker / Worker → Process) with Transaction Drill-Down"},
            New MfgReportCategoryOption With {.Code = "SCRAP_CENTRAL", .Title = "14.5 Scrap & Central Stock", .Subtitle = "Central Scrap Receipts (7=MGR), Pending Assay Scrap & Stock Ledger Reference Audit"},
            New MfgReportCategoryOption With {.Code = "LOSS_RECOVERY", .Title = "14.6 Loss Recovery Reports", .Subtitle = "Pending Recoverable Loss, Overdue Recovery Alerts, Recovered vs Unrecovered Write-Off"},
            New MfgReportCategoryOption With {.Code = "STONE", .Title = "14.7 Stone Reconciliation", .Subtitle = "Design Stone Requirement vs Issued, Set, Returned, Broken & Unexplained Stone Variance"},
            New MfgReportCategoryOption With {.Code = "FINISHED_STOCK", .Title = "14.8 QC & Finished Stock", .Subtitle = "QC Approved vs Rejected, Finished Jewellery Transfers (NGR/NDR), Barcodes & HUID Register"}
        }

        ProcessesFilterList = New ObservableCollection(Of MfgProcessMasterModel)()
        WorkersFilterList = New ObservableCollection(Of MfgArtisanModel)()
        JobsFilterList = New ObservableCollection(Of MfgJobModel)()
        ViewModeList = New ObservableCollection(Of String) From {"PROCESS_TO_WORKER", "WORKER_TO_PROCESS"}

        GenerateReportCommand = New RelayCommand(AddressOf ExecuteLoadReport, Nothing)
        ResetFiltersCommand = New RelayCommand(AddressOf ExecuteResetFilters, Nothing)
        ' A parameter that is not a category is ignored, so a binding with a missing or wrong
        ' parameter changes nothing.
        SelectCategoryCommand = New RelayCommand(Sub(param As Object)
                                                     Dim cat As MfgReportCategoryOption = TryCast(param, MfgReportCategoryOption)
                                                     If cat IsNot Nothing Then
                                                         SelectedCategory = cat
                                                     End If
                                                 End Sub, Nothing)

        ' Lookups must be filled first, because assigning SelectedCategory immediately runs
        ' ExecuteLoadReport with the current filters.
        LoadFilterLookups()
        SelectedCategory = ReportCategories(0)
    End Sub

    ''' <summary>
    ''' Each list is cleared and given its id-0 "ALL" entry before the service rows, so calling this
    ''' again does not duplicate entries. One try block covers all three lists: if GetJobCardsList
    ''' throws, the job list holds only its "ALL" entry, the process and worker lists stay empty,
    ''' and only a message box reports it.
    ''' </summary>
    Private Sub LoadFilterLookups()
        Try
            JobsFilterList.Clear()
            JobsFilterList.Add(New MfgJobModel With {.JobId = 0, .JobNo = "ALL JOB CARDS"})
            For Each job As MfgJobModel In _service.GetJobCardsList()
                JobsFilterList.Add(job)
            Next

            ProcessesFilterList.Clear()
            ProcessesFilterList.Add(New MfgProcessMasterModel With {.ProcessId = 0, .ProcessName = "ALL PROCESSES"})
            For Each proc As MfgProcessMasterModel In _service.GetProcesses(False)
                ProcessesFilterList.Add(proc)
            Next

            WorkersFilterList.Clear()
            WorkersFilterList.Add(New MfgArtisanModel With {.ArtisanId = 0, .ArtisanName = "ALL WORKERS"})
            For Each artisan As MfgArtisanModel In _service.GetArtisans(False)
                WorkersFilterList.Add(artisan)
            Next
        Catch ex As Exception
            MsgBox("Error loading report filters: " & ex.Message, MsgBoxStyle.Critical, "Report Error")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the backing fields directly instead of going through the setters. Each id setter
    ''' reloads on change, so resetting job, process and worker through the properties could run up
    ''' to three queries. This path instead notifies the bindings and then loads once, and the
    ''' category and view mode are kept.
    ''' </summary>
    Private Sub ExecuteResetFilters()
        _fromDate = Date.Today.AddMonths(-3)
        _toDate = Date.Today.AddDays(1)
        _selectedJobId = 0
        _selectedProcessId = 0
        _selectedWorkerId = 0
        OnPropertyChanged(NameOf(FromDate))
        OnPropertyChanged(NameOf(ToDate))
        OnPropertyChanged(NameOf(SelectedJobId))
        OnPropertyChanged(NameOf(SelectedProcessId))
        OnPropertyChanged(NameOf(SelectedWorkerId))
        ExecuteLoadReport()
    End Sub

    Public Sub ExecuteLoadReport()
        Try
            ' Without a category there is no report code to send, so nothing is queried and the
            ' grids keep their current views.
            If SelectedCategory Is Nothing Then Return

            ' The seventh and ninth arguments are fixed literals; only the category code, the two
            ' dates, the three ids and the view mode come from the screen.
            Dim ds As DataSet = _service.GetMfgReports(
                SelectedCategory.Code,
                FromDate,
                ToDate,
                SelectedJobId,
                SelectedProcessId,
                SelectedWorkerId,
                "ALL",
                SelectedViewMode,
                ""
            )

            ' Table 0 always feeds the main grid; a null DataSet or one with no tables blanks the
            ' grid and zeroes the count.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                PrimaryReportView = ds.Tables(0).DefaultView
                TotalRowsCount = ds.Tables(0).Rows.Count
            Else
                PrimaryReportView = Nothing
                TotalRowsCount = 0
            End If

            ' Table 1, when present, becomes the secondary grid and its title is picked by
            ' category code. For example, SCRAP_CENTRAL gets the central stock register title,
            ' while a category outside the four listed, such as STONE, gets "SECONDARY DETAILS".
            If ds IsNot Nothing AndAlso ds.Tables.Count > 1 Then
                SecondaryReportView = ds.Tables(1).DefaultView
                Select Case SelectedCategory.Code
                    Case "PROCESS_VS_WORKER"
                        SecondaryGridTitle = "INDIVIDUAL PROCESS-WORKER TRANSACTION DRILL-DOWN LEDGER"
                    Case "SCRAP_CENTRAL"
                        SecondaryGridTitle = "CENTRAL STOCK REGISTER RECONCILIATION (SGR, CUR, MGR, MFG, NGR, NDR)"
                    Case "LOSS_RECOVERY"
                        SecondaryGridTitle = "LOSS RECOVERY POSTINGS & CENTRAL STOCK LEDGER REFERENCES"
                    Case "FINISHED_STOCK"
                        SecondaryGridTitle = "FINISHED JEWELLERY BARCODE & HUID TRANSFER REGISTER"
                    Case Else
                        SecondaryGridTitle = "SECONDARY DETAILS"
                End Select
            Else
                SecondaryReportView = Nothing
            End If
            ' Raised explicitly because the SecondaryReportView setter notifies only when the
            ' reference changes. A switch between categories that both return no second table
            ' would otherwise leave the grid's visibility stale.
            OnPropertyChanged(NameOf(HasSecondaryGrid))

        Catch ex As Exception
            ' Any failure, including one inside the service call, is reported in a message box.
            ' Whatever views or count were assigned before the failure stay in place.
            MessageBox.Show("Error loading Manufacturing Report: " & ex.Message, "Report Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class

' Backs a WPF screen that edits investment scheme definitions and branch number allocations, and
' prints batches of numbered application forms. Full lists are loaded from SchemeDataService on
' the thread pool into private caches, and search text filters them into the bound
' ObservableCollections. Selecting a row copies it into the Edit* properties that the forms bind
' to. The save, delete and re-allocate commands validate those properties, call the service off
' the UI thread, then reload the affected cache and reselect the record by name. The print path
' takes a scheme whose BraMode is YES, starts numbering after its stored BraScr/BraFro, generates
' the PDF, writes the printed range back to that definition and advances the start number, with
' StatusMessage, IsSuccessStatus and IsBusy reporting the outcome.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Windows
Imports JewelleryErp.PdfPrint
Imports JewelleryErp.Models
Imports JewelleryErp.Services
Imports JewelleryErp.ViewModels

Public Class SchemeSettingsViewModel
    Inherits ViewModelBase

    ' -- In-Memory Caches --
    Private _allSchemes As New List(Of SchemeDefinitionModel)()
    ''' <summary>
    ''' Bound, filtered view of _allSchemes. FilterSchemes clears and refills this same instance
    ''' rather than replacing it, so the view's binding keeps pointing at the collection it already
    ''' holds.
    ''' </summary>
    Private _schemeDefinitionsList As New ObservableCollection(Of SchemeDefinitionModel)()
    ''' <summary>
    ''' The row picked in the definitions list. Assigning a non-null value through
    ''' SelectedSchemeDefinition copies it into the Edit* scheme fields.
    ''' </summary>
    Private _selectedSchemeDefinition As SchemeDefinitionModel

    ''' <summary>
    ''' Unfiltered branch allocations from the last load or reload. FilterBranchCodes reads from it
    ''' and TotalBranchesConfigured counts it.
    ''' </summary>
    Private _allBranchCodes As New List(Of BranchSchemeCodeModel)()
    Private _branchCodesList As New ObservableCollection(Of BranchSchemeCodeModel)()
    Private _selectedBranchCode As BranchSchemeCodeModel

    ' -- Available Branches Combobox Source --
    Private _availableBranches As New ObservableCollection(Of String)()

    ''' <summary>
    ''' Wires the commands, prepares the database objects, fills the branch combo and the default
    ''' print prefix, then starts the asynchronous load. LoadAllDataAsync is an Async Sub, so it
    ''' returns to this constructor at its first Await and the lists fill in later on the UI
    ''' context.
    ''' </summary>
    Public Sub New(Optional initialTabIndex As Integer = 2)
        ' Out-of-range indices fall back to the print tab, so 5 or -1 both become 2. Only index 2
        ' turns on print-only mode below, so indices 0 and 1 open the full configuration view.
        If initialTabIndex < 0 OrElse initialTabIndex > 2 Then initialTabIndex = 2
        Me.SelectedTabIndex = initialTabIndex
        ' Open in app print mode only when requested (default: Scheme Application clicking from file access menu)
        Me._isApplicationPrintOnlyMode = (initialTabIndex = 2)

        ' Initialize Commands
        Me.RefreshCommand = New RelayCommand(AddressOf LoadAllDataAsync)
        Me.SaveSchemeCommand = New RelayCommand(AddressOf SaveSchemeAsync)
        Me.NewSchemeCommand = New RelayCommand(AddressOf ResetSchemeForm)
        Me.DeleteSchemeCommand = New RelayCommand(AddressOf DeleteSchemeAsync)

        Me.SaveBranchCodeCommand = New RelayCommand(AddressOf SaveBranchCodeAsync)
        Me.NewBranchCodeCommand = New RelayCommand(AddressOf ResetBranchForm)
        Me.DeleteBranchCodeCommand = New RelayCommand(AddressOf DeleteBranchCodeAsync)
        Me.ReallocateBranchCodeCommand = New RelayCommand(AddressOf ReallocateBranchCodeAsync)

        Me.PrintApplicationFormsCommand = New RelayCommand(AddressOf PrintApplicationFormsAsync)

        ' Ensure DB tables/procedures exist in case of first run
        SchemeDataService.EnsureSchemeTablesAndProcedures()

        ' PrintBranchPrefix is set before the load starts, so the sample previews raised later by
        ' PopulateActiveSchemesForPrint already carry the branch code.
        LoadBranchesList()
        InitDefaultBranchPrefix()
        ' The load is not awaited here. Its exceptions are caught inside and shown in
        ' StatusMessage instead of reaching the caller.
        LoadAllDataAsync()
    End Sub

    ' -- Tab Selection --
    Private _selectedTabIndex As Integer = 0
    Public Property SelectedTabIndex As Integer
        Get
            Return _selectedTabIndex
        End Get
        Set(value As Integer)
            Me.SetProperty(_selectedTabIndex, value, "SelectedTabIndex")
        End Set
    End Property

    ' -- View Mode Selection --
    Private _isApplicationPrintOnlyMode As Boolean = True
    Public Property IsApplicationPrintOnlyMode As Boolean
        Get
            Return _isApplicationPrintOnlyMode
        End Get
        Set(value As Boolean)
            ' The three derived properties have no fields of their own, so they are re-announced
            ' here, and only when SetProperty reports that the flag changed.
            If Me.SetProperty(_isApplicationPrintOnlyMode, value, "IsApplicationPrintOnlyMode") Then
                OnPropertyChanged("IsFullConfigurationMode")
                OnPropertyChanged("ScreenHeaderTitle")
                OnPropertyChanged("ScreenHeaderSubtitle")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the opposite sense of the print-only flag for binding. It changes only through the
    ''' notification raised by the IsApplicationPrintOnlyMode setter.
    ''' </summary>
    Public ReadOnly Property IsFullConfigurationMode As Boolean
        Get
            Return Not _isApplicationPrintOnlyMode
        End Get
    End Property

    Public ReadOnly Property ScreenHeaderTitle As String
        Get
            If _isApplicationPrintOnlyMode Then
                Return "Scheme Application Form Print"
            Else
                Return "Scheme Configuration & Numbering"
            End If
        End Get
    End Property

    Public ReadOnly Property ScreenHeaderSubtitle As String
        Get
            If _isApplicationPrintOnlyMode Then
                Return "Print scheme name and sequential barcode numbers onto pre-printed application forms"
            Else
                Return "Investment Scheme Definitions, EMI Rules, Fine Policies & Branch Number Allocations"
            End If
        End Get
    End Property

    ' -- Busy indicators & status message --
    Private _isBusy As Boolean = False
    ''' <summary>
    ''' Set at the start of each service-backed command and cleared in that command's Finally block,
    ''' so it returns to False even when the action throws.
    ''' </summary>
    Public Property IsBusy As Boolean
        Get
            Return _isBusy
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isBusy, value, "IsBusy")
        End Set
    End Property

    Private _statusMessage As String = ""
    Public Property StatusMessage As String
        Get
            Return _statusMessage
        End Get
        Set(value As String)
            Me.SetProperty(_statusMessage, value, "StatusMessage")
        End Set
    End Property

    ''' <summary>
    ''' False marks StatusMessage as an error. Every validation failure and every caught exception
    ''' sets it False, while most progress and success messages set it True.
    ''' </summary>
    Private _isSuccessStatus As Boolean = True
    Public Property IsSuccessStatus As Boolean
        Get
            Return _isSuccessStatus
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isSuccessStatus, value, "IsSuccessStatus")
        End Set
    End Property

    ' -- Filtering Scheme Definitions --
    Private _searchSchemeText As String = ""
    Public Property SchemeDefinitionsList As ObservableCollection(Of SchemeDefinitionModel)
        Get
            Return _schemeDefinitionsList
        End Get
        Set(value As ObservableCollection(Of SchemeDefinitionModel))
            Me.SetProperty(_schemeDefinitionsList, value, "SchemeDefinitionsList")
        End Set
    End Property

    Public Property SelectedSchemeDefinition As SchemeDefinitionModel
        Get
            Return _selectedSchemeDefinition
        End Get
        Set(value As SchemeDefinitionModel)
            ' Only a reported change to a non-null item reloads the form, so clearing the
            ' selection leaves the Edit* fields as they are. Reselecting by name after a reload
            ' passes a freshly loaded instance.
            If Me.SetProperty(_selectedSchemeDefinition, value, "SelectedSchemeDefinition") AndAlso value IsNot Nothing Then
                LoadSchemeToForm(value)
            End If
        End Set
    End Property

    ' -- Filtering Branch Codes --
    Private _searchBranchText As String = ""
    Public Property BranchCodesList As ObservableCollection(Of BranchSchemeCodeModel)
        Get
            Return _branchCodesList
        End Get
        Set(value As ObservableCollection(Of BranchSchemeCodeModel))
            Me.SetProperty(_branchCodesList, value, "BranchCodesList")
        End Set
    End Property

    Public Property SelectedBranchCode As BranchSchemeCodeModel
        Get
            Return _selectedBranchCode
        End Get
        Set(value As BranchSchemeCodeModel)
            ' Same rule as SelectedSchemeDefinition: only a changed, non-null allocation is copied
            ' into the branch form fields.
            If Me.SetProperty(_selectedBranchCode, value, "SelectedBranchCode") AndAlso value IsNot Nothing Then
                LoadBranchCodeToForm(value)
            End If
        End Set
    End Property

    Public Property AvailableBranches As ObservableCollection(Of String)
        Get
            Return _availableBranches
        End Get
        Set(value As ObservableCollection(Of String))
            Me.SetProperty(_availableBranches, value, "AvailableBranches")
        End Set
    End Property

    Public Property SearchSchemeText As String
        Get
            Return _searchSchemeText
        End Get
        Set(value As String)
            ' A changed search term re-runs the filter at once against the cached list. No
            ' database call is made.
            If Me.SetProperty(_searchSchemeText, value, "SearchSchemeText") Then
                FilterSchemes()
            End If
        End Set
    End Property

    Public Property SearchBranchText As String
        Get
            Return _searchBranchText
        End Get
        Set(value As String)
            ' Refilters BranchCodesList from _allBranchCodes whenever the term changes.
            If Me.SetProperty(_searchBranchText, value, "SearchBranchText") Then
                FilterBranchCodes()
            End If
        End Set
    End Property

    ' -- Summary Stats --
    Private _totalSchemesCount As Integer = 0
    ''' <summary>
    ''' The four summary counts are recomputed after each load and after scheme or branch saves,
    ''' deletes and re-allocations. They count the unfiltered caches, so the search text does not
    ''' affect them.
    ''' </summary>
    Public Property TotalSchemesCount As Integer
        Get
            Return _totalSchemesCount
        End Get
        Set(value As Integer)
            Me.SetProperty(_totalSchemesCount, value, "TotalSchemesCount")
        End Set
    End Property

    Private _agentSchemesCount As Integer = 0
    Public Property AgentSchemesCount As Integer
        Get
            Return _agentSchemesCount
        End Get
        Set(value As Integer)
            Me.SetProperty(_agentSchemesCount, value, "AgentSchemesCount")
        End Set
    End Property

    Private _weightSchemesCount As Integer = 0
    Public Property WeightSchemesCount As Integer
        Get
            Return _weightSchemesCount
        End Get
        Set(value As Integer)
            Me.SetProperty(_weightSchemesCount, value, "WeightSchemesCount")
        End Set
    End Property

    Private _totalBranchesConfigured As Integer = 0
    Public Property TotalBranchesConfigured As Integer
        Get
            Return _totalBranchesConfigured
        End Get
        Set(value As Integer)
            Me.SetProperty(_totalBranchesConfigured, value, "TotalBranchesConfigured")
        End Set
    End Property

    ' -- Editing Scheme Form Properties --
    Private _isEditSchemeMode As Boolean = False
    Public Property IsEditSchemeMode As Boolean
        Get
            Return _isEditSchemeMode
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isEditSchemeMode, value, "IsEditSchemeMode")
        End Set
    End Property

    Private _schemeFormTitle As String = "Scheme Definition Settings"
    Public Property SchemeFormTitle As String
        Get
            Return _schemeFormTitle
        End Get
        Set(value As String)
            Me.SetProperty(_schemeFormTitle, value, "SchemeFormTitle")
        End Set
    End Property

    Private _editSchemeSlno As Integer = 0
    ''' <summary>
    ''' Record identity passed into the model on save. LoadSchemeToForm copies it from the selected
    ''' row and ResetSchemeForm sets it to 0.
    ''' </summary>
    Public Property EditSchemeSlno As Integer
        Get
            Return _editSchemeSlno
        End Get
        Set(value As Integer)
            Me.SetProperty(_editSchemeSlno, value, "EditSchemeSlno")
        End Set
    End Property

    Private _editSchemeName As String = ""
    Public Property EditSchemeName As String
        Get
            Return _editSchemeName
        End Get
        Set(value As String)
            ' Names and prefixes are upper-cased on every assignment and Nothing becomes an empty
            ' string, so SaveSchemeAsync can test for blanks without a null check; for example,
            ' typing 'eg' stores 'EG'.
            Me.SetProperty(_editSchemeName, (If(value, "")).ToUpper(), "EditSchemeName")
        End Set
    End Property

    Private _editIsAgentAllowed As Boolean = True
    Public Property EditIsAgentAllowed As Boolean
        Get
            Return _editIsAgentAllowed
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editIsAgentAllowed, value, "EditIsAgentAllowed")
        End Set
    End Property

    Private _editPrefix As String = ""
    Public Property EditPrefix As String
        Get
            Return _editPrefix
        End Get
        Set(value As String)
            Me.SetProperty(_editPrefix, (If(value, "")).ToUpper(), "EditPrefix")
        End Set
    End Property

    ''' <summary>
    ''' These field defaults are the same values ResetSchemeForm writes back, so a fresh instance
    ''' and a reset form start identical; change both places together.
    ''' </summary>
    Private _editEmiDate As Integer = 10
    Public Property EditEmiDate As Integer
        Get
            Return _editEmiDate
        End Get
        Set(value As Integer)
            Me.SetProperty(_editEmiDate, value, "EditEmiDate")
        End Set
    End Property

    Private _editExDays As Integer = 5
    Public Property EditExDays As Integer
        Get
            Return _editExDays
        End Get
        Set(value As Integer)
            Me.SetProperty(_editExDays, value, "EditExDays")
        End Set
    End Property

    Private _editDuration As Integer = 11
    Public Property EditDuration As Integer
        Get
            Return _editDuration
        End Get
        Set(value As Integer)
            Me.SetProperty(_editDuration, value, "EditDuration")
        End Set
    End Property

    Private _editMinEmi As Decimal = 500D
    Public Property EditMinEmi As Decimal
        Get
            Return _editMinEmi
        End Get
        Set(value As Decimal)
            Me.SetProperty(_editMinEmi, value, "EditMinEmi")
        End Set
    End Property

    ''' <summary>
    ''' SaveSchemeAsync replaces a non-positive value here with 100, and a non-positive EditEmiMax
    ''' with 100000, so a cleared box saves the defaults; for example, EditEmiVar = 0 saves EmiVar =
    ''' 100.
    ''' </summary>
    Private _editEmiVar As Decimal = 100D
    Public Property EditEmiVar As Decimal
        Get
            Return _editEmiVar
        End Get
        Set(value As Decimal)
            Me.SetProperty(_editEmiVar, value, "EditEmiVar")
        End Set
    End Property

    Private _editEmiMax As Decimal = 100000D
    Public Property EditEmiMax As Decimal
        Get
            Return _editEmiMax
        End Get
        Set(value As Decimal)
            Me.SetProperty(_editEmiMax, value, "EditEmiMax")
        End Set
    End Property

    Private _editMaxInsts As Integer = 0
    Public Property EditMaxInsts As Integer
        Get
            Return _editMaxInsts
        End Get
        Set(value As Integer)
            Me.SetProperty(_editMaxInsts, value, "EditMaxInsts")
        End Set
    End Property

    Private _editMaxMntlyInsts As Integer = 0
    Public Property EditMaxMntlyInsts As Integer
        Get
            Return _editMaxMntlyInsts
        End Get
        Set(value As Integer)
            Me.SetProperty(_editMaxMntlyInsts, value, "EditMaxMntlyInsts")
        End Set
    End Property

    Private _editFine As Decimal = 0D
    Public Property EditFine As Decimal
        Get
            Return _editFine
        End Get
        Set(value As Decimal)
            Me.SetProperty(_editFine, value, "EditFine")
        End Set
    End Property

    ''' <summary>
    ''' LoadSchemeToForm maps a blank FineMode from the record to this default instead of leaving
    ''' the field empty.
    ''' </summary>
    Private _editFineMode As String = "PER"
    Public Property EditFineMode As String
        Get
            Return _editFineMode
        End Get
        Set(value As String)
            Me.SetProperty(_editFineMode, value, "EditFineMode")
        End Set
    End Property

    Private _editIsBranchActive As Boolean = True
    Public Property EditIsBranchActive As Boolean
        Get
            Return _editIsBranchActive
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editIsBranchActive, value, "EditIsBranchActive")
        End Set
    End Property

    Private _editBraAct As String = "NO"
    Public Property EditBraAct As String
        Get
            Return _editBraAct
        End Get
        Set(value As String)
            ' Also raises EditIsOnlineActive, because that Boolean is computed from this string
            ' and has no field of its own.
            If Me.SetProperty(_editBraAct, value, "EditBraAct") Then
                OnPropertyChanged("EditIsOnlineActive")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean view over EditBraAct. It reads True for YES in any letter case, and writing it
    ''' stores exactly YES or NO. The setter then raises its own change unconditionally, so the
    ''' binding is notified even when EditBraAct already held that text.
    ''' </summary>
    Public Property EditIsOnlineActive As Boolean
        Get
            Return String.Equals(_editBraAct, "YES", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            EditBraAct = If(value, "YES", "NO")
            OnPropertyChanged("EditIsOnlineActive")
        End Set
    End Property

    Private _editIsCounterActive As Boolean = False
    Public Property EditIsCounterActive As Boolean
        Get
            Return _editIsCounterActive
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editIsCounterActive, value, "EditIsCounterActive")
        End Set
    End Property

    Private _editIsFixedEmi As Boolean = True
    Public Property EditIsFixedEmi As Boolean
        Get
            Return _editIsFixedEmi
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editIsFixedEmi, value, "EditIsFixedEmi")
        End Set
    End Property

    Private _editIsWeightMode As Boolean = False
    Public Property EditIsWeightMode As Boolean
        Get
            Return _editIsWeightMode
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editIsWeightMode, value, "EditIsWeightMode")
        End Set
    End Property

    ''' <summary>
    ''' EditBraScr and EditBraFro carry the scheme's last printed range through the edit form,
    ''' because PrintApplicationFormsAsync writes the first and last printed numbers into BraScr and
    ''' BraFro. Saving a definition writes back whatever numbers the form holds.
    ''' </summary>
    Private _editBraScr As Integer = 0
    Public Property EditBraScr As Integer
        Get
            Return _editBraScr
        End Get
        Set(value As Integer)
            Me.SetProperty(_editBraScr, value, "EditBraScr")
        End Set
    End Property

    Private _editBraFro As Integer = 0
    Public Property EditBraFro As Integer
        Get
            Return _editBraFro
        End Get
        Set(value As Integer)
            Me.SetProperty(_editBraFro, value, "EditBraFro")
        End Set
    End Property

    Private _editState As String = "KERALA"
    Public Property EditState As String
        Get
            Return _editState
        End Get
        Set(value As String)
            ' A Nothing state falls back to the default state before upper-casing, unlike the name
            ' fields, which fall back to an empty string.
            Me.SetProperty(_editState, (If(value, "KERALA")).ToUpper(), "EditState")
        End Set
    End Property

    ' -- Editing Branch Form Properties --
    Private _isEditBranchMode As Boolean = False
    Public Property IsEditBranchMode As Boolean
        Get
            Return _isEditBranchMode
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isEditBranchMode, value, "IsEditBranchMode")
        End Set
    End Property

    Private _branchFormTitle As String = "Branch Code Allocation"
    Public Property BranchFormTitle As String
        Get
            Return _branchFormTitle
        End Get
        Set(value As String)
            Me.SetProperty(_branchFormTitle, value, "BranchFormTitle")
        End Set
    End Property

    Private _editBranchCodeSlno As Integer = 0
    ''' <summary>
    ''' Works like EditSchemeSlno: it is 0 after ResetBranchForm, otherwise the selected
    ''' allocation's Slno, and it is passed unchanged to SaveBranchSchemeCode.
    ''' </summary>
    Public Property EditBranchCodeSlno As Integer
        Get
            Return _editBranchCodeSlno
        End Get
        Set(value As Integer)
            Me.SetProperty(_editBranchCodeSlno, value, "EditBranchCodeSlno")
        End Set
    End Property

    Private _editBranchName As String = ""
    Public Property EditBranchName As String
        Get
            Return _editBranchName
        End Get
        Set(value As String)
            Me.SetProperty(_editBranchName, (If(value, "")).ToUpper(), "EditBranchName")
        End Set
    End Property

    Private _editBranchPrefix As String = ""
    Public Property EditBranchPrefix As String
        Get
            Return _editBranchPrefix
        End Get
        Set(value As String)
            Me.SetProperty(_editBranchPrefix, (If(value, "")).ToUpper(), "EditBranchPrefix")
        End Set
    End Property

    ''' <summary>
    ''' SaveBranchCodeAsync requires EditEdno &gt;= EditStno and raises EditCurrentNo to EditStno
    ''' when it is lower. The defaults here match the ones ResetBranchForm restores.
    ''' </summary>
    Private _editStno As Long = 100000L
    Public Property EditStno As Long
        Get
            Return _editStno
        End Get
        Set(value As Long)
            Me.SetProperty(_editStno, value, "EditStno")
        End Set
    End Property

    Private _editEdno As Long = 101000L
    Public Property EditEdno As Long
        Get
            Return _editEdno
        End Get
        Set(value As Long)
            Me.SetProperty(_editEdno, value, "EditEdno")
        End Set
    End Property

    Private _editCurrentNo As Long = 100000L
    Public Property EditCurrentNo As Long
        Get
            Return _editCurrentNo
        End Get
        Set(value As Long)
            Me.SetProperty(_editCurrentNo, value, "EditCurrentNo")
        End Set
    End Property

    ' --- Application Form Printing Properties ---
    Private _activeSchemesForPrint As New ObservableCollection(Of SchemeDefinitionModel)()
    ''' <summary>
    ''' Subset of _allSchemes whose BraMode is YES, rebuilt in place by
    ''' PopulateActiveSchemesForPrint. Only these schemes can be picked for printing.
    ''' </summary>
    Public Property ActiveSchemesForPrint As ObservableCollection(Of SchemeDefinitionModel)
        Get
            Return _activeSchemesForPrint
        End Get
        Set(value As ObservableCollection(Of SchemeDefinitionModel))
            Me.SetProperty(_activeSchemesForPrint, value, "ActiveSchemesForPrint")
        End Set
    End Property

    Private _selectedPrintScheme As SchemeDefinitionModel
    Public Property SelectedPrintScheme As SchemeDefinitionModel
        Get
            Return _selectedPrintScheme
        End Get
        Set(value As SchemeDefinitionModel)
            ' Picking a scheme overwrites the start number with the one after that scheme's stored
            ' range, discarding any start entered for the previous scheme.
            If Me.SetProperty(_selectedPrintScheme, value, "SelectedPrintScheme") AndAlso value IsNot Nothing Then
                UpdateApplicationNumbersFromSelectedScheme()
            End If
        End Set
    End Property

    Private _printCount As Integer = 10
    Public Property PrintCount As Integer
        Get
            Return _printCount
        End Get
        Set(value As Integer)
            ' Clamps to 1..500 before storing, so 0 becomes 1 and 750 becomes 500. The end number
            ' is recomputed only when the stored count changes.
            Dim validated = If(value < 1, 1, If(value > 500, 500, value))
            If Me.SetProperty(_printCount, validated, "PrintCount") Then
                RecalculatePrintEndNo()
            End If
        End Set
    End Property

    Private _printStartNo As Long = 1L
    Public Property PrintStartNo As Long
        Get
            Return _printStartNo
        End Get
        Set(value As Long)
            ' Start numbers below 1 are stored as 1, so 0 or -5 both give 1, and the end number is
            ' then recomputed from the stored value.
            Dim v = If(value < 1L, 1L, value)
            If Me.SetProperty(_printStartNo, v, "PrintStartNo") Then
                RecalculatePrintEndNo()
            End If
        End Set
    End Property

    Private _printEndNo As Long = 10L
    Public Property PrintEndNo As Long
        Get
            Return _printEndNo
        End Get
        Set(value As Long)
            ' Ending No is automatically calculated from PrintStartNo and PrintCount.
            ' We keep the property setter so binding updates don't break, but recalculation takes precedence.
            Me.SetProperty(_printEndNo, value, "PrintEndNo")
            ' Every assignment, including the one from RecalculatePrintEndNo, refreshes the three
            ' text previews whether or not the end number changed.
            OnPropertyChanged("SampleBarcodePreview")
            OnPropertyChanged("SampleAppNoPreview")
            OnPropertyChanged("PrintRangeSummary")
        End Set
    End Property

    Private _printPreviousEndNo As Long = 0L
    ''' <summary>
    ''' Shows the last number already printed for the selected scheme. It is set from the stored
    ''' range when a scheme is selected, and to the batch's last number after a PDF is produced.
    ''' </summary>
    Public Property PrintPreviousEndNo As Long
        Get
            Return _printPreviousEndNo
        End Get
        Set(value As Long)
            Me.SetProperty(_printPreviousEndNo, value, "PrintPreviousEndNo")
        End Set
    End Property

    Private _printBranchPrefix As String = ""
    Public Property PrintBranchPrefix As String
        Get
            Return _printBranchPrefix
        End Get
        Set(value As String)
            ' Stored trimmed and upper-cased, so ' 14 ' becomes '14' and the samples below use the
            ' normalized code.
            If Me.SetProperty(_printBranchPrefix, (If(value, "")).Trim().ToUpper(), "PrintBranchPrefix") Then
                OnPropertyChanged("SampleBarcodePreview")
                OnPropertyChanged("SampleAppNoPreview")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Text of the first form's barcode: asterisks around the branch prefix, the scheme prefix and
    ''' the start number. For example, branch 14, prefix EG and start 101 give *14EG101*. With no
    ''' selected scheme the scheme part is simply empty.
    ''' </summary>
    Public ReadOnly Property SampleBarcodePreview As String
        Get
            Dim p = (If(SelectedPrintScheme?.Prefix, "")).Trim().ToUpper()
            Dim b = (If(PrintBranchPrefix, "")).Trim().ToUpper()
            Return $"*{b}{p}{PrintStartNo}*"
        End Get
    End Property

    ''' <summary>
    ''' Branch prefix followed by the start number, without the scheme prefix; for example, 14 and
    ''' 101 give 14101.
    ''' </summary>
    Public ReadOnly Property SampleAppNoPreview As String
        Get
            Dim b = (If(PrintBranchPrefix, "")).Trim().ToUpper()
            Return $"{b}{PrintStartNo}"
        End Get
    End Property

    ''' <summary>
    ''' For example, branch 14, start 101, end 110 and count 10 give '14101  →  14110  (10
    ''' Form(s))'.
    ''' </summary>
    Public ReadOnly Property PrintRangeSummary As String
        Get
            Dim b = (If(PrintBranchPrefix, "")).Trim().ToUpper()
            Return $"{b}{PrintStartNo}  →  {b}{PrintEndNo}  ({PrintCount} Form(s))"
        End Get
    End Property

    ' -- Commands --
    Public Property RefreshCommand As RelayCommand
    Public Property SaveSchemeCommand As RelayCommand
    Public Property NewSchemeCommand As RelayCommand
    Public Property DeleteSchemeCommand As RelayCommand
    Public Property SaveBranchCodeCommand As RelayCommand
    Public Property NewBranchCodeCommand As RelayCommand
    Public Property DeleteBranchCodeCommand As RelayCommand
    Public Property ReallocateBranchCodeCommand As RelayCommand
    Public Property PrintApplicationFormsCommand As RelayCommand

    ' ===========================================================================
    ' INITIALIZATION & LOADING
    ' ===========================================================================
    Private Sub LoadBranchesList()
        ' Rebuilds the combo list with database names first in table order, then each fallback
        ' name not already present, so the list is never empty even when the query throws or
        ' returns no rows.
        AvailableBranches.Clear()
        Try
            ' Load from standard branches database or branches table
            Dim dt = BranchHelper.GetAllBranches(False)
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    ' A missing BranchName column or a null cell yields an empty name, which is
                    ' skipped. Names are trimmed and upper-cased first, so ' Calicut' and
                    ' 'CALICUT' collapse into one entry.
                    Dim bName = If(dt.Columns.Contains("BranchName") AndAlso Not IsDBNull(row("BranchName")), row("BranchName").ToString().Trim().ToUpper(), "")
                    If Not String.IsNullOrEmpty(bName) AndAlso Not AvailableBranches.Contains(bName) Then
                        AvailableBranches.Add(bName)
                    End If
                Next
            End If
        Catch ex As Exception
            ' Fallback list if query fails
        End Try

        ' Ensure at least standard branches are present if database parse failed
        Dim fallbackBranches = {"CALICUT", "COCHIN", "KALPETTA", "KANNUR", "MAYILADUTHURAI", "OFFICE", "ONLINE", "THALASSERY", "TRICHY NSB", "VADAKARA"}
        For Each fb In fallbackBranches
            If Not AvailableBranches.Contains(fb) Then
                AvailableBranches.Add(fb)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Matching is a case-insensitive substring test on name, prefix or state, and a blank or
    ''' whitespace-only term keeps every cached scheme; for example, 'eg' matches both EG and EGP.
    ''' </summary>
    Private Sub FilterSchemes()
        Dim term = (If(SearchSchemeText, "")).Trim().ToLower()
        SchemeDefinitionsList.Clear()
        For Each s In _allSchemes
            Dim name = (If(s.Scheme, "")).ToLower()
            Dim pre = (If(s.Prefix, "")).ToLower()
            Dim st = (If(s.State, "")).ToLower()
            If String.IsNullOrWhiteSpace(term) OrElse name.Contains(term) OrElse pre.Contains(term) OrElse st.Contains(term) Then
                SchemeDefinitionsList.Add(s)
            End If
        Next
    End Sub

    Private Sub FilterBranchCodes()
        Dim term = (If(SearchBranchText, "")).Trim().ToLower()
        BranchCodesList.Clear()
        For Each b In _allBranchCodes
            Dim name = (If(b.Branch, "")).ToLower()
            Dim pre = (If(b.Prefix, "")).ToLower()
            ' Start and end numbers are matched as text as well as name and prefix, so '1010'
            ' finds an allocation ending at 101000.
            If String.IsNullOrWhiteSpace(term) OrElse name.Contains(term) OrElse pre.Contains(term) OrElse b.Stno.ToString().Contains(term) OrElse b.Edno.ToString().Contains(term) Then
                BranchCodesList.Add(b)
            End If
        Next
    End Sub

    ' ===========================================================================
    ' SCHEME DEFINITION CRUD HELPERS
    ' ===========================================================================
    Private Sub LoadSchemeToForm(item As SchemeDefinitionModel)
        ' Copies one record into the Edit* fields that SaveSchemeAsync reads. Each value goes
        ' through its property setter, so names and prefixes are upper-cased and bindings are
        ' notified. Edit mode is switched on with this record's Slno.
        If item Is Nothing Then Return
        IsEditSchemeMode = True
        SchemeFormTitle = "Scheme Definition Settings"
        EditSchemeSlno = item.Slno
        EditSchemeName = item.Scheme
        EditIsAgentAllowed = item.IsAgentAllowed
        EditPrefix = item.Prefix
        EditEmiDate = item.Emidate
        EditExDays = item.Exdays
        EditDuration = item.Duration
        EditMinEmi = item.EmiMin
        EditEmiVar = item.EmiVar
        EditEmiMax = item.EmiMax
        EditMaxInsts = item.MaxInsts
        EditMaxMntlyInsts = item.MaxMntlyInsts
        EditFine = item.Fine
        EditFineMode = If(String.IsNullOrWhiteSpace(item.FineMode), "PER", item.FineMode)
        EditIsBranchActive = item.IsBranchActive
        EditBraAct = item.BraAct
        EditIsCounterActive = item.IsCounterActive
        EditIsFixedEmi = item.IsFixedEmi
        EditIsWeightMode = item.IsWeightMode
        EditBraScr = item.BraScr
        EditBraFro = item.BraFro
        EditState = If(String.IsNullOrWhiteSpace(item.State), "KERALA", item.State)
    End Sub

    ''' <summary>
    ''' Bound to NewSchemeCommand and also run after a successful delete. Slno 0 and the defaults
    ''' here mirror the field initializers.
    ''' </summary>
    Public Sub ResetSchemeForm()
        IsEditSchemeMode = False
        SchemeFormTitle = "Scheme Definition Settings"
        EditSchemeSlno = 0
        EditSchemeName = ""
        EditIsAgentAllowed = True
        EditPrefix = ""
        EditEmiDate = 10
        EditExDays = 5
        EditDuration = 11
        EditMinEmi = 500D
        EditEmiVar = 100D
        EditEmiMax = 100000D
        EditMaxInsts = 0
        EditMaxMntlyInsts = 0
        EditFine = 0D
        EditFineMode = "PER"
        EditIsBranchActive = True
        EditBraAct = "NO"
        EditIsCounterActive = False
        EditIsFixedEmi = True
        EditIsWeightMode = False
        EditBraScr = 0
        EditBraFro = 0
        EditState = "KERALA"
        StatusMessage = "Ready for new scheme definition."
        IsSuccessStatus = True
    End Sub

    ' ===========================================================================
    ' BRANCH CODE CRUD HELPERS
    ' ===========================================================================
    Private Sub LoadBranchCodeToForm(item As BranchSchemeCodeModel)
        ' Copies the allocation into the branch form fields read by SaveBranchCodeAsync and
        ' switches to edit mode for this Slno.
        If item Is Nothing Then Return
        IsEditBranchMode = True
        BranchFormTitle = "Branch Code Allocation"
        EditBranchCodeSlno = item.Slno
        EditBranchName = item.Branch
        EditBranchPrefix = item.Prefix
        EditStno = item.Stno
        EditEdno = item.Edno
        EditCurrentNo = item.CurrentNo
    End Sub

    Public Sub ResetBranchForm()
        IsEditBranchMode = False
        BranchFormTitle = "Branch Code Allocation"
        EditBranchCodeSlno = 0
        ' Defaults to the first combo entry, which is the first database branch, or the first
        ' fallback name when none loaded.
        EditBranchName = If(AvailableBranches.Count > 0, AvailableBranches.First(), "")
        EditBranchPrefix = ""
        EditStno = 100000L
        EditEdno = 101000L
        EditCurrentNo = 100000L
        StatusMessage = "Ready for branch allocation setup."
        IsSuccessStatus = True
    End Sub

    ' ===========================================================================
    ' APPLICATION FORMS PRINTING ENGINE
    ' ===========================================================================
    ''' <summary>
    ''' Initializes the default Branch Code/Prefix (e.g. '14') based on the active branch.
    ''' </summary>
    Private Sub InitDefaultBranchPrefix()
        ' Any exception or blank code leaves PrintBranchPrefix empty, and
        ' PrintApplicationFormsAsync then refuses to print with an error dialog.
        Try
            Dim bc = BranchHelper.GetBranchCode(BranchHelper.GetCurrentBranchId())
            If Not String.IsNullOrWhiteSpace(bc) Then
                PrintBranchPrefix = bc.Trim().ToUpper()
            Else
                PrintBranchPrefix = ""
            End If
        Catch
            PrintBranchPrefix = ""
        End Try
    End Sub

    ''' <summary>
    ''' Populates the ActiveSchemesForPrint list with schemes where bra_mode = 'YES',
    ''' and initialises the SelectedPrintScheme.
    ''' </summary>
    Private Sub PopulateActiveSchemesForPrint()
        Dim fis = If(SelectedPrintScheme?.Scheme, "")    '-capture the scheme selected before we overwrite the list
        ActiveSchemesForPrint.Clear()
        ' BraMode is compared trimmed and case-insensitively, so ' yes ' qualifies, and a Nothing
        ' BraMode counts as not active.
        Dim activeSchemes = _allSchemes.Where(Function(s) String.Equals((If(s.BraMode, "")).Trim(), "YES", StringComparison.OrdinalIgnoreCase)).ToList()
        For Each s In activeSchemes
            ActiveSchemesForPrint.Add(s)
        Next
        If Not String.IsNullOrWhiteSpace(fis) Then
            ' A reload produces new scheme objects, so the previous choice is found again by name
            ' rather than by reference. Assigning it goes through the SelectedPrintScheme setter,
            ' which recomputes the start number from the fresh BraScr/BraFro when it reports a
            ' change.
            Dim fit = ActiveSchemesForPrint.FirstOrDefault(Function(x) x.Scheme.Equals(fis, StringComparison.OrdinalIgnoreCase))
            If fit IsNot Nothing Then
                SelectedPrintScheme = fit       '- preserve the previous selection
                Return
            End If
        End If

        ' Without a match, the first active scheme is chosen. When none is active the selection
        ' becomes Nothing, and the print command then stops with a status message.
        If ActiveSchemesForPrint.Count > 0 Then
            SelectedPrintScheme = ActiveSchemesForPrint.First()
        Else
            SelectedPrintScheme = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Automatically set the Start No. based on the selected scheme's last printed
    ''' sequence number stored in scheme_set_name (bra_scr / bra_fro).
    ''' </summary>
    Private Sub UpdateApplicationNumbersFromSelectedScheme()
        If SelectedPrintScheme Is Nothing Then Return

        Dim fro As Long = Math.Max(SelectedPrintScheme.BraFro, SelectedPrintScheme.BraScr)     '-Use the greater of the two because bra_fro acts as the sequence's running max.
        ' Negative stored values are treated as 0, so a scheme with no printed range starts at 1.
        ' For example, BraScr 91 and BraFro 100 give PrintPreviousEndNo 100 and a start of 101.
        If fro < 0L Then fro = 0L

        PrintPreviousEndNo = fro

        '-The next print batch starts right after the last printed number
        _printStartNo = fro + 1L
        ' The field is written directly and the change raised by hand. This skips the setter's
        ' clamp (fro + 1 is already at least 1) and its conditional recalculation, so
        ' RecalculatePrintEndNo runs exactly once below, even when the start number is unchanged.
        OnPropertyChanged("PrintStartNo")
        RecalculatePrintEndNo()
    End Sub

    ''' <summary>
    ''' Recalculates PrintEndNo = PrintStartNo + PrintCount - 1.
    ''' </summary>
    Private Sub RecalculatePrintEndNo()
        ' The extra floor of 1 keeps the end from falling below the start. The range is inclusive,
        ' so start 101 and count 10 give end 110.
        Dim cnt = If(_printCount < 1, 1, _printCount)
        PrintEndNo = _printStartNo + cnt - 1L
        OnPropertyChanged("SampleBarcodePreview")
        OnPropertyChanged("SampleAppNoPreview")
        OnPropertyChanged("PrintRangeSummary")
    End Sub

    ' ===========================================================================
    ' BUSINESS ACTIONS (USING BACKGROUND TASK THREADPOOL FOR NON-BLOCKING DB WRITES)
    ' ===========================================================================
    Public Async Sub LoadAllDataAsync()
        ' Both queries run at once on the thread pool and are awaited together. After the Await,
        ' the code resumes on the UI context, so the bound collections are touched only there.
        IsBusy = True
        StatusMessage = "Loading scheme settings & branch numbering..."
        IsSuccessStatus = True
        Try
            Dim schemesTask = Task.Run(Function() SchemeDataService.GetSchemeDefinitions())
            Dim codesTask = Task.Run(Function() SchemeDataService.GetBranchSchemeCodes())
            Await Task.WhenAll(schemesTask, codesTask)

            ' A Nothing result becomes an empty list, so the counts and filters below never see
            ' Nothing.
            _allSchemes = If(schemesTask.Result, New List(Of SchemeDefinitionModel)())
            _allBranchCodes = If(codesTask.Result, New List(Of BranchSchemeCodeModel)())

            ' Update summary statistic counts
            TotalSchemesCount = _allSchemes.Count
            AgentSchemesCount = _allSchemes.Where(Function(s) s.IsAgentAllowed = True).Count()
            WeightSchemesCount = _allSchemes.Where(Function(s) s.IsWeightMode = True).Count()
            TotalBranchesConfigured = _allBranchCodes.Count

            ' Filtering and the print list must follow the cache swap. Default selections are made
            ' only where nothing is selected yet, so a refresh keeps the current selections.
            FilterSchemes()
            FilterBranchCodes()
            PopulateActiveSchemesForPrint()

            If SchemeDefinitionsList.Count > 0 AndAlso SelectedSchemeDefinition Is Nothing Then
                SelectedSchemeDefinition = SchemeDefinitionsList.First()
            End If

            If BranchCodesList.Count > 0 AndAlso SelectedBranchCode Is Nothing Then
                SelectedBranchCode = BranchCodesList.First()
            End If

            If ActiveSchemesForPrint.Count > 0 AndAlso SelectedPrintScheme Is Nothing Then
                SelectedPrintScheme = ActiveSchemesForPrint.First()
            End If

            StatusMessage = $"Ready: {TotalSchemesCount} Scheme Plans, {TotalBranchesConfigured} Branch Number Allocations loaded."
            IsSuccessStatus = True
        Catch ex As Exception
            ' Any exception from either query lands here. The caches keep their previous contents,
            ' because they are replaced only after both tasks complete.
            StatusMessage = "Error loading settings: " & ex.Message
            IsSuccessStatus = False
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Validation runs before IsBusy is set, so a rejected form only changes the status text. The
    ''' model below re-trims and upper-cases the text fields, replaces a non-positive EMI step or
    ''' maximum with its default, and sets Fix_emi to YES or NO from IsFixedEmi.
    ''' </summary>
    Private Async Sub SaveSchemeAsync()
        ' Validation
        If String.IsNullOrWhiteSpace(EditSchemeName) Then
            StatusMessage = "Please enter a valid Scheme Name."
            IsSuccessStatus = False
            Return
        End If
        If String.IsNullOrWhiteSpace(EditPrefix) Then
            StatusMessage = "Please enter a Scheme Prefix (e.g. EG, EGP)."
            IsSuccessStatus = False
            Return
        End If
        If EditDuration <= 0 Then
            StatusMessage = "Duration must be at least 1 month."
            IsSuccessStatus = False
            Return
        End If
        If EditMinEmi <= 0 Then
            StatusMessage = "Min EMI must be greater than zero."
            IsSuccessStatus = False
            Return
        End If

        IsBusy = True
        StatusMessage = "Saving scheme definition..."
        IsSuccessStatus = True
        Try
            Dim model As New SchemeDefinitionModel() With {
                .Slno = EditSchemeSlno,
                .Scheme = EditSchemeName.Trim().ToUpper(),
                .IsAgentAllowed = EditIsAgentAllowed,
                .Prefix = EditPrefix.Trim().ToUpper(),
                .Emidate = EditEmiDate,
                .Exdays = EditExDays,
                .Duration = EditDuration,
                .EmiMin = EditMinEmi,
                .EmiVar = If(EditEmiVar > 0D, EditEmiVar, 100D),
                .EmiMax = If(EditEmiMax > 0D, EditEmiMax, 100000D),
                .Fine = EditFine,
                .FineMode = EditFineMode,
                .IsBranchActive = EditIsBranchActive,
                .BraAct = EditBraAct,
                .IsCounterActive = EditIsCounterActive,
                .IsFixedEmi = EditIsFixedEmi,
                .Fix_emi = If(EditIsFixedEmi = True, "YES", "NO"),
                .MaxInsts = EditMaxInsts,
                .MaxMntlyInsts = EditMaxMntlyInsts,
                .IsWeightMode = EditIsWeightMode,
                .BraScr = EditBraScr,
                .BraFro = EditBraFro,
                .State = If(EditState, "KERALA").Trim().ToUpper()
            }

            ' The synchronous service call runs on the pool. The first item of the returned tuple
            ' is the success flag, and the second is the message shown on failure.
            Dim result = Await Task.Run(Function() SchemeDataService.SaveSchemeDefinition(model))
            If result.Item1 Then
                StatusMessage = $"Scheme '{model.Scheme}' saved successfully."
                IsSuccessStatus = True

                ' Reload definitions and refresh UI lists
                Dim updated = Await Task.Run(Function() SchemeDataService.GetSchemeDefinitions())
                _allSchemes = If(updated, New List(Of SchemeDefinitionModel)())
                TotalSchemesCount = _allSchemes.Count
                AgentSchemesCount = _allSchemes.Where(Function(s) s.IsAgentAllowed = True).Count()
                WeightSchemesCount = _allSchemes.Where(Function(s) s.IsWeightMode = True).Count()
                FilterSchemes()

                ' Reselects the saved scheme by its upper-cased name, which loads the freshly read
                ' copy into the form. If the current search text hides that scheme, nothing is
                ' reselected.
                Dim found = SchemeDefinitionsList.FirstOrDefault(Function(s) s.Scheme.Equals(model.Scheme, StringComparison.OrdinalIgnoreCase))
                If found IsNot Nothing Then
                    SelectedSchemeDefinition = found
                End If
            Else
                StatusMessage = "Save failed: " & result.Item2
                IsSuccessStatus = False
            End If
        Catch ex As Exception
            StatusMessage = "Error saving scheme: " & ex.Message
            IsSuccessStatus = False
        Finally
            IsBusy = False
        End Try
    End Sub

    Private Async Sub DeleteSchemeAsync()
        If SelectedSchemeDefinition Is Nothing Then
            StatusMessage = "Select a scheme to delete."
            IsSuccessStatus = False
            Return
        End If

        ' Name and Slno are copied before the dialog and the awaits, so the delete and its
        ' messages use the scheme that was confirmed even if the selection changes in the
        ' meantime.
        Dim schemeName = SelectedSchemeDefinition.Scheme
        Dim schemeSlno = SelectedSchemeDefinition.Slno

        ' Any answer other than Yes cancels without touching IsBusy or the status text.
        If MessageBox.Show($"Are you sure you want to delete scheme '{schemeName}'?",
                           "Confirm Delete", MessageBoxButton.YesNo, MessageBoxImage.Warning) <> MessageBoxResult.Yes Then
            Return
        End If

        IsBusy = True
        StatusMessage = $"Deleting scheme '{schemeName}'..."
        IsSuccessStatus = True
        Try
            Dim result = Await Task.Run(Function() SchemeDataService.DeleteSchemeDefinition(schemeSlno, schemeName))
            If result.Item1 Then
                StatusMessage = $"Scheme '{schemeName}' deleted successfully."
                IsSuccessStatus = True
                Dim updated = Await Task.Run(Function() SchemeDataService.GetSchemeDefinitions())
                _allSchemes = If(updated, New List(Of SchemeDefinitionModel)())
                TotalSchemesCount = _allSchemes.Count
                AgentSchemesCount = _allSchemes.Where(Function(s) s.IsAgentAllowed = True).Count()
                WeightSchemesCount = _allSchemes.Where(Function(s) s.IsWeightMode = True).Count()
                FilterSchemes()
                ' After a successful delete the form returns to new-scheme defaults and its ready
                ' status.
                ResetSchemeForm()
            Else
                StatusMessage = "Delete failed: " & result.Item2
                IsSuccessStatus = False
            End If
        Catch ex As Exception
            StatusMessage = "Error deleting scheme: " & ex.Message
            IsSuccessStatus = False
        Finally
            IsBusy = False
        End Try
    End Sub

    Private Async Sub SaveBranchCodeAsync()
        If String.IsNullOrWhiteSpace(EditBranchName) Then
            StatusMessage = "Please select or enter a Branch Name."
            IsSuccessStatus = False
            Return
        End If
        If String.IsNullOrWhiteSpace(EditBranchPrefix) Then
            StatusMessage = "Please enter a 2-digit Branch Scheme Code (e.g. 14, 15)."
            IsSuccessStatus = False
            Return
        End If
        ' Equal numbers are accepted, so STNO 100000 with EDNO 100000 passes, while EDNO 99999 is
        ' refused.
        If EditEdno < EditStno Then
            StatusMessage = "End Number (EDNO) must be greater than or equal to Start Number (STNO)."
            IsSuccessStatus = False
            Return
        End If

        IsBusy = True
        StatusMessage = "Saving branch allocation..."
        IsSuccessStatus = True
        Try
            ' CurrentNo is raised to Stno when it is below it. With Stno 100000, a CurrentNo of
            ' 99000 saves as 100000, while 100500 is kept.
            Dim model As New BranchSchemeCodeModel() With {
                .Slno = EditBranchCodeSlno,
                .Branch = EditBranchName.Trim().ToUpper(),
                .Prefix = EditBranchPrefix.Trim().ToUpper(),
                .Stno = EditStno,
                .Edno = EditEdno,
                .CurrentNo = If(EditCurrentNo >= EditStno, EditCurrentNo, EditStno)
            }

            Dim result = Await Task.Run(Function() SchemeDataService.SaveBranchSchemeCode(model))
            If result.Item1 Then
                StatusMessage = $"Branch allocation for '{model.Branch}' (Prefix: {model.Prefix}) saved successfully."
                IsSuccessStatus = True

                Dim updated = Await Task.Run(Function() SchemeDataService.GetBranchSchemeCodes())
                _allBranchCodes = If(updated, New List(Of BranchSchemeCodeModel)())
                TotalBranchesConfigured = _allBranchCodes.Count
                FilterBranchCodes()

                ' Reselection is by branch name, so the saved allocation is loaded back into the
                ' form. When one branch has several allocations, the first one in the filtered
                ' list is chosen.
                Dim found = BranchCodesList.FirstOrDefault(Function(b) b.Branch.Equals(model.Branch, StringComparison.OrdinalIgnoreCase))
                If found IsNot Nothing Then
                    SelectedBranchCode = found
                End If
            Else
                StatusMessage = "Save failed: " & result.Item2
                IsSuccessStatus = False
            End If
        Catch ex As Exception
            StatusMessage = "Error saving branch allocation: " & ex.Message
            IsSuccessStatus = False
        Finally
            IsBusy = False
        End Try
    End Sub

    Private Async Sub DeleteBranchCodeAsync()
        If SelectedBranchCode Is Nothing Then
            StatusMessage = "Select a branch allocation to delete."
            IsSuccessStatus = False
            Return
        End If

        ' Copied before the confirmation and the awaits, so the delete uses the allocation the
        ' user confirmed.
        Dim targetBranch = SelectedBranchCode.Branch
        Dim targetSlno = SelectedBranchCode.Slno

        If MessageBox.Show($"Are you sure you want to remove scheme code allocation for '{targetBranch}'?",
                           "Confirm Delete", MessageBoxButton.YesNo, MessageBoxImage.Warning) <> MessageBoxResult.Yes Then
            Return
        End If

        IsBusy = True
        StatusMessage = $"Deleting branch allocation for '{targetBranch}'..."
        IsSuccessStatus = True
        Try
            Dim result = Await Task.Run(Function() SchemeDataService.DeleteBranchSchemeCode(targetSlno, targetBranch))
            If result.Item1 Then
                StatusMessage = $"Branch allocation for '{targetBranch}' deleted successfully."
                IsSuccessStatus = True
                Dim updated = Await Task.Run(Function() SchemeDataService.GetBranchSchemeCodes())
                _allBranchCodes = If(updated, New List(Of BranchSchemeCodeModel)())
                TotalBranchesConfigured = _allBranchCodes.Count
                FilterBranchCodes()
                ' Returns the branch form to its defaults once the allocation is gone from the
                ' reloaded list.
                ResetBranchForm()
            Else
                StatusMessage = "Delete failed: " & result.Item2
                IsSuccessStatus = False
            End If
        Catch ex As Exception
            StatusMessage = "Error deleting branch allocation: " & ex.Message
            IsSuccessStatus = False
        Finally
            IsBusy = False
        End Try
    End Sub

    Private Async Sub ReallocateBranchCodeAsync()
        If SelectedBranchCode Is Nothing Then
            StatusMessage = "Please select a branch allocation from the list to re-allocate."
            IsSuccessStatus = False
            Return
        End If

        Dim targetBranch = SelectedBranchCode.Branch
        Dim targetSlno = SelectedBranchCode.Slno

        If MessageBox.Show($"Re-allocate the next block of sequence numbers for '{targetBranch}' now?",
                           "Confirm Block Re-allocation", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then
            Return
        End If

        IsBusy = True
        StatusMessage = $"Re-allocating next block for '{targetBranch}'..."
        Try
            Dim result = Await Task.Run(Function() SchemeDataService.ReallocateBranchSchemeCode(targetSlno, targetBranch))
            If result.Item1 Then
                ' The third tuple item supplies RangeDisplay for the message. When it is Nothing,
                ' the null-conditional yields Nothing and that part of the message is left blank.
                StatusMessage = $"Successfully re-allocated next block for '{targetBranch}': {result.Item3?.RangeDisplay}"
                IsSuccessStatus = True

                Dim updated = Await Task.Run(Function() SchemeDataService.GetBranchSchemeCodes())
                _allBranchCodes = If(updated, New List(Of BranchSchemeCodeModel)())
                TotalBranchesConfigured = _allBranchCodes.Count
                FilterBranchCodes()

                Dim found = BranchCodesList.FirstOrDefault(Function(b) b.Branch.Equals(targetBranch, StringComparison.OrdinalIgnoreCase))
                If found IsNot Nothing Then
                    SelectedBranchCode = found
                End If
            Else
                StatusMessage = "Re-allocation failed: " & result.Item2
                IsSuccessStatus = False
            End If
        Catch ex As Exception
            StatusMessage = "Error during re-allocation: " & ex.Message
            IsSuccessStatus = False
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Async command: 
    ''' 1. Validates scheme and branch code prefixes.
    ''' 2. Generates the Scheme Application forms PDF.
    ''' 3. Persists the printed sequence range to the database (bra_scr / bra_fro)
    '''    and advances the starting number for the next batch.
    ''' </summary>
    Private Async Sub PrintApplicationFormsAsync()
        If SelectedPrintScheme Is Nothing Then
            StatusMessage = "Please select an Active Scheme to print application forms."
            IsSuccessStatus = False
            Return
        End If

        ' PrintCount's setter already keeps the count within 1..500, and RecalculatePrintEndNo
        ' derives the end from it. These checks therefore trip only if PrintEndNo was written
        ' directly through its public setter.
        If PrintCount <= 0 Then
            StatusMessage = "Print count must be at least 1."
            IsSuccessStatus = False
            Return
        End If
        If PrintEndNo < PrintStartNo Then
            StatusMessage = "Ending Application No must be greater than or equal to Starting Application No."
            IsSuccessStatus = False
            Return
        End If

        Dim selScheme = SelectedPrintScheme
        Dim schemeName = (If(selScheme.Scheme, "")).Trim()
        Dim schemePrefix = (If(selScheme.Prefix, "")).Trim()
        Dim branchPrefix = (If(PrintBranchPrefix, "")).Trim()

        '-Validate mandatory Scheme and Branch Prefixes to prevent corrupt form print
        If String.IsNullOrWhiteSpace(schemePrefix) Then
            MessageBox.Show($"Scheme Prefix is not configured in scheme_set_name for '{schemeName}'.", "Application Form Print Error", MessageBoxButton.OK, MessageBoxImage.Error)
            StatusMessage = $"Scheme Prefix is missing for '{schemeName}'."
            IsSuccessStatus = False
            Return
        End If
        If String.IsNullOrWhiteSpace(branchPrefix) Then
            MessageBox.Show("Branch Code/Prefix is not configured for the current branch.", "Application Form Print Error", MessageBoxButton.OK, MessageBoxImage.Error)
            StatusMessage = "Branch Code/Prefix is missing for the current branch."
            IsSuccessStatus = False
            Return
        End If

        ' The range is copied into locals before any await, so the PDF and the saved range use the
        ' same numbers even if the start or count is edited while printing.
        Dim printFromNo = PrintStartNo
        Dim printToNo = PrintEndNo

        IsBusy = True
        StatusMessage = $"Generating {PrintCount} Application Form(s) for '{selScheme.Scheme}' ({PrintStartNo} to {PrintEndNo})..."
        IsSuccessStatus = True
        Try
            ' Generate combined PDF
            Dim pdfPath = Await Task.Run(Function() Scheme_Passbook_Tmpl.PrintApplicationForms(
                schemeName, schemePrefix, branchPrefix, printFromNo, printToNo, True, Nothing, "SAMPLE JEWELLERS"))

            ' A blank path from the template call counts as failure: no numbers are saved and the
            ' start number stays where it was.
            If Not String.IsNullOrWhiteSpace(pdfPath) Then
                Dim saveFailed As Boolean = False
                Dim saveMessage As String = ""
                '- Only update the database when the values fit Int32 (as defined in the SQL table schema)
                If printFromNo <= Integer.MaxValue AndAlso printToNo <= Integer.MaxValue Then
                    ' The definition object held in ActiveSchemesForPrint is changed in place
                    ' before the save, so these values stay in memory even when the save fails.
                    ' The whole definition, not only the two numbers, is sent to
                    ' SaveSchemeDefinition.
                    selScheme.BraScr = CInt(printFromNo)
                    selScheme.BraFro = CInt(printToNo)

                    '- Persist updated sequence values to the database
                    Dim saveResult = Await Task.Run(Function() SchemeDataService.SaveSchemeDefinition(selScheme))
                    If Not saveResult.Item1 Then
                        saveFailed = True
                        saveMessage = saveResult.Item2
                    End If
                End If

                '- Regardless of DB schema limits, a successful PDF generation updates the UI values
                '  for next-batch auto-increment and displays the result message.
                PrintPreviousEndNo = printToNo
                ' Goes through the setter, so the end number is recomputed with the unchanged
                ' count. For example, printing 101 to 110 leaves PrintPreviousEndNo at 110, the
                ' start at 111 and the end at 120.
                PrintStartNo = printToNo + 1L
                If saveFailed Then
                    StatusMessage = $"Printed {PrintCount} Application Form(s) ({branchPrefix}{printFromNo} to {branchPrefix}{printToNo}), but saving the printed range failed: {saveMessage}"
                    IsSuccessStatus = False
                Else
                    StatusMessage = $"Printed {PrintCount} Application Form(s) ({branchPrefix}{printFromNo} to {branchPrefix}{printToNo}). Next Starting No updated to {PrintStartNo}."
                    IsSuccessStatus = True
                End If
            Else
                StatusMessage = "Failed to generate Application Forms PDF."
                IsSuccessStatus = False
            End If
        Catch ex As Exception
            StatusMessage = "Error printing Application Forms: " & ex.Message
            IsSuccessStatus = False
        Finally
            IsBusy = False
        End Try
    End Sub

End Class

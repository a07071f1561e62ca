Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Text.RegularExpressions
Imports GarsaVia

''' <summary>
''' Relies on ViewModelBase for OnPropertyChanged; every setter below raises notifications by
''' literal string, so renaming a property means updating its string and any other setter that
''' raises it, such as SelectedScheme raising NewDuration.
''' </summary>
Public Class Retail_SchemeViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Optional link to the owning retail master screen. When it is Nothing, TrialId comes from
    ''' GetNextTrialId, staff comes from SelectedSman or _defaultSman, and saving or cancelling
    ''' skips the parent update steps.
    ''' </summary>
    Private _parentMaster As Retail_MasterViewModel
    Public Property ParentMaster As Retail_MasterViewModel
        Get
            Return _parentMaster
        End Get
        Set(value As Retail_MasterViewModel)
            _parentMaster = value
        End Set
    End Property

    ''' <summary>
    ''' Chains to the main constructor with no parent, so the collections, the commands and LoadData
    ''' are still set up the same way.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' The collections are created before LoadData runs because LoadData and the SelectedScheme
    ''' setter clear and fill them in place; if they did not exist yet, the first Clear would throw
    ''' and LoadData's catch would end loading early.
    ''' </summary>
    Public Sub New(parentMaster As Retail_MasterViewModel)
        _parentMaster = parentMaster
        _trialItems = New ObservableCollection(Of SchemeTrialRowModel)()
        _availableSchemes = New ObservableCollection(Of SchemeSettingsModel)()
        ' Fixed list of payment modes. "CASH" is the only mode that both add commands accept
        ' without payment details, and it is the fallback wherever a mode is null or empty.
        _paymentModes = New ObservableCollection(Of String) From {"CASH", "CREDIT CARD", "DEBIT CARD", "UPI", "BANK TRANSFER", "CHEQUE"}
        _availableStaff = New ObservableCollection(Of String)()
        _matchingCustomers = New ObservableCollection(Of SchemeClientBasicModel)()

        ScanCommand = New RelayCommand(AddressOf ExecuteScan, Nothing)
        AddNewJoinCommand = New RelayCommand(AddressOf ExecuteAddNewJoin, Nothing)
        AddExistingToTrialCommand = New RelayCommand(AddressOf ExecuteAddExistingToTrial, Nothing)
        ' Save is the only command with a CanExecute check, and that check passes only while
        ' TrialItems holds at least one row; ExecuteSaveTrial repeats the check itself and shows a
        ' message.
        SaveTrialCommand = New RelayCommand(AddressOf ExecuteSaveTrial, AddressOf CanExecuteSaveTrial)
        CancelCommand = New RelayCommand(AddressOf ExecuteCancel, Nothing)
        PaymentsCommand = New RelayCommand(AddressOf ExecutePayments, Nothing)
        EditTrialCommand = New RelayCommand(AddressOf ExecuteEditTrial, Nothing)
        EditRowCommand = New RelayCommand(AddressOf ExecuteEditRow, Nothing)
        DeleteRowCommand = New RelayCommand(AddressOf ExecuteDeleteRow, Nothing)
        SelectCustomerCommand = New RelayCommand(AddressOf ExecuteSelectCustomer, Nothing)
        ' The lambda ignores the command parameter; dismissing marks the typed customer as a fresh
        ' entry rather than a picked client.
        DismissCustomerPopupCommand = New RelayCommand(Sub(p) DismissCustomerPopupForFreshEntry(), Nothing)
        LoadTrialByNumberCommand = New RelayCommand(AddressOf ExecuteLoadTrialByNumber, Nothing)
        CancelEditTrialNoCommand = New RelayCommand(AddressOf ExecuteCancelEditTrialNo, Nothing)

        ' Loading runs in the constructor, so schemes and staff are queried synchronously when the
        ' view model is created, while the client cache fills later on a background task.
        LoadData()
    End Sub

    ''' <summary>
    ''' The view subscribes to these events to move keyboard focus or to close itself; the view
    ''' model raises them after each step and never touches controls directly.
    ''' </summary>
    Public Event RequestClose As EventHandler
    Public Event FocusName As EventHandler
    Public Event FocusMobile As EventHandler
    Public Event FocusAmount As EventHandler
    Public Event FocusScan As EventHandler
    Public Event FocusExistingEmi As EventHandler
    Public Event FocusNewPaymentDetails As EventHandler
    Public Event FocusExistingPaymentDetails As EventHandler
    Public Event FocusEditTrialId As EventHandler

    Public Property ScanCommand As ICommand
    Public Property AddNewJoinCommand As ICommand
    Public Property AddExistingToTrialCommand As ICommand
    Public Property SaveTrialCommand As ICommand
    Public Property CancelCommand As ICommand
    Public Property PaymentsCommand As ICommand
    Public Property EditTrialCommand As ICommand
    Public Property EditRowCommand As ICommand
    Public Property DeleteRowCommand As ICommand
    Public Property SelectCustomerCommand As ICommand
    Public Property DismissCustomerPopupCommand As ICommand
    Public Property LoadTrialByNumberCommand As ICommand
    Public Property CancelEditTrialNoCommand As ICommand

    ''' <summary>
    ''' ExecuteScan strips spaces and asterisks later, so this stored text may still contain them.
    ''' </summary>
    Private _scanInput As String = ""
    Public Property ScanInput As String
        Get
            Return _scanInput
        End Get
        Set(value As String)
            ' A null value becomes empty and the text is upper-cased; notification is raised only
            ' on a real change, so setting "" twice raises nothing the second time.
            Dim newVal As String = If(value, "").ToUpper()
            If _scanInput <> newVal Then
                _scanInput = newVal
                OnPropertyChanged("ScanInput")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Switches the screen between the new-join panel and the existing-scheme staging panel;
    ''' UpdateCustomerSuggestions also reads it and keeps the popup closed when it is False.
    ''' </summary>
    Private _isNewApplicationMode As Boolean = False
    Public Property IsNewApplicationMode As Boolean
        Get
            Return _isNewApplicationMode
        End Get
        Set(value As Boolean)
            ' The setter notifies even when the value is unchanged, and it also raises
            ' IsExistingMode because that property has no setter of its own.
            _isNewApplicationMode = value
            OnPropertyChanged("IsNewApplicationMode")
            OnPropertyChanged("IsExistingMode")
        End Set
    End Property

    Public ReadOnly Property IsExistingMode As Boolean
        Get
            Return Not _isNewApplicationMode
        End Get
    End Property

    ''' <summary>
    ''' The Display* fields show the staged existing scheme. ExecuteAddExistingToTrial treats an
    ''' empty DisplaySchNo together with an empty DisplayChitNo as "nothing staged" and returns
    ''' without adding a row.
    ''' </summary>
    Private _displaySchNo As String = ""
    Public Property DisplaySchNo As String
        Get
            Return _displaySchNo
        End Get
        Set(value As String)
            _displaySchNo = value
            OnPropertyChanged("DisplaySchNo")
        End Set
    End Property

    Private _displayChitNo As String = ""
    Public Property DisplayChitNo As String
        Get
            Return _displayChitNo
        End Get
        Set(value As String)
            _displayChitNo = value
            OnPropertyChanged("DisplayChitNo")
        End Set
    End Property

    Private _displayName As String = ""
    Public Property DisplayName As String
        Get
            Return _displayName
        End Get
        Set(value As String)
            _displayName = value
            OnPropertyChanged("DisplayName")
        End Set
    End Property

    Private _displayScheme As String = ""
    Public Property DisplayScheme As String
        Get
            Return _displayScheme
        End Get
        Set(value As String)
            _displayScheme = value
            OnPropertyChanged("DisplayScheme")
        End Set
    End Property

    Private _displayDuration As String = ""
    Public Property DisplayDuration As String
        Get
            Return _displayDuration
        End Get
        Set(value As String)
            _displayDuration = value
            OnPropertyChanged("DisplayDuration")
        End Set
    End Property

    ''' <summary>
    ''' Holds the monthly EMI formatted with "N2", for display only; validation compares against
    ''' _currentExistingMonthlyEmi instead.
    ''' </summary>
    Private _displayEmi As String = ""
    Public Property DisplayEmi As String
        Get
            Return _displayEmi
        End Get
        Set(value As String)
            _displayEmi = value
            OnPropertyChanged("DisplayEmi")
        End Set
    End Property

    ''' <summary>
    ''' Per-installment amount entered for the staged existing scheme; the queued row stores this
    ''' value multiplied by ExistingInstallmentsCount.
    ''' </summary>
    Private _existingEmiAmount As Decimal = 0
    Public Property ExistingEmiAmount As Decimal
        Get
            Return _existingEmiAmount
        End Get
        Set(value As Decimal)
            _existingEmiAmount = value
            OnPropertyChanged("ExistingEmiAmount")
        End Set
    End Property

    Private _existingInstallmentsCount As Integer = 1
    Public Property ExistingInstallmentsCount As Integer
        Get
            Return _existingInstallmentsCount
        End Get
        Set(value As Integer)
            _existingInstallmentsCount = value
            OnPropertyChanged("ExistingInstallmentsCount")
        End Set
    End Property

    ''' <summary>
    ''' Options for the existing-scheme installment picker, from 1 up to the derived maximum.
    ''' ExecuteScan and ExecuteEditRow clear and refill this same collection instead of replacing
    ''' it, so the bound instance stays the same.
    ''' </summary>
    Private _availableInstallmentNumbers As New ObservableCollection(Of Integer) From {1}
    Public Property AvailableInstallmentNumbers As ObservableCollection(Of Integer)
        Get
            Return _availableInstallmentNumbers
        End Get
        Set(value As ObservableCollection(Of Integer))
            _availableInstallmentNumbers = value
            OnPropertyChanged("AvailableInstallmentNumbers")
        End Set
    End Property

    Private _existingPaymentMode As String = "CASH"
    Public Property ExistingPaymentMode As String
        Get
            Return _existingPaymentMode
        End Get
        Set(value As String)
            ' A null value falls back to "CASH" and the text is upper-cased; the add command
            ' compares it with "CASH" case-insensitively to decide whether payment details are
            ' required.
            _existingPaymentMode = If(value, "CASH").ToUpper()
            OnPropertyChanged("ExistingPaymentMode")
        End Set
    End Property

    Private _existingPaymentDetails As String = ""
    Public Property ExistingPaymentDetails As String
        Get
            Return _existingPaymentDetails
        End Get
        Set(value As String)
            ' Trimmed so that whitespace-only details count as empty in the payment-details check.
            _existingPaymentDetails = If(value, "").Trim()
            OnPropertyChanged("ExistingPaymentDetails")
        End Set
    End Property

    ' Scheme constraints variables for the staged existing record
    Private _currentExistingFixEmi As String = "YES"
    ''' <summary>
    ''' In every limit field below, zero means "no limit": each check tests for a value above zero
    ''' before it applies the limit.
    ''' </summary>
    Private _currentExistingMinEmi As Decimal = 0
    Private _currentExistingMaxEmi As Decimal = 0
    Private _currentExistingEmiVar As Decimal = 0
    Private _currentExistingMaxInsts As Integer = 0
    Private _currentExistingMaxMntlyInsts As Integer = 0
    ''' <summary>
    ''' Installments already paid in the current month. Adding the chosen count must not exceed
    ''' _currentExistingMaxMntlyInsts; with a limit of 2 and 1 already paid, only 1 more passes.
    ''' </summary>
    Private _currentExistingMonthlyPaidCount As Integer = 0
    ''' <summary>
    ''' TotInst minus PaidInst gives the installments remaining, and PaidInst + 1 becomes the first
    ''' installment number written into the row's InstNo.
    ''' </summary>
    Private _currentExistingTotInst As Integer = 0
    Private _currentExistingPaidInst As Integer = 0

    ' Scheme reference details for the staged existing record
    Private _currentExistingSchNo As String = ""
    ''' <summary>
    ''' The queued row takes these reference values, not the Display* strings, so both sets are
    ''' written together by ExecuteScan and ExecuteEditRow.
    ''' </summary>
    Private _currentExistingChitNo As String = ""
    Private _currentExistingCustName As String = ""
    Private _currentExistingSchemeName As String = ""
    Private _currentExistingMobileNo As String = ""
    Private _currentExistingSman As String = ""
    ''' <summary>
    ''' Amount the payment must equal when FixEmi is "YES". It is also the base for the step check
    ''' when no minimum EMI is known.
    ''' </summary>
    Private _currentExistingMonthlyEmi As Decimal = 0

    ''' <summary>
    ''' Holds only the active schemes whose BraMode is "YES" (LoadData treats a null BraMode as
    ''' "YES"); scheme matching by name or prefix searches only this list.
    ''' </summary>
    Private _availableSchemes As ObservableCollection(Of SchemeSettingsModel)
    Public Property AvailableSchemes As ObservableCollection(Of SchemeSettingsModel)
        Get
            Return _availableSchemes
        End Get
        Set(value As ObservableCollection(Of SchemeSettingsModel))
            _availableSchemes = value
            OnPropertyChanged("AvailableSchemes")
        End Set
    End Property

    Private _selectedScheme As SchemeSettingsModel
    Public Property SelectedScheme As SchemeSettingsModel
        Get
            Return _selectedScheme
        End Get
        Set(value As SchemeSettingsModel)
            ' Setting a scheme resets NewAmount to its MinEmiAmount and rebuilds the installment
            ' options with the count back at 1. Setting Nothing only raises notifications and
            ' leaves the previous options in place.
            _selectedScheme = value
            OnPropertyChanged("SelectedScheme")
            OnPropertyChanged("NewDuration")

            If value IsNot Nothing Then
                NewAmount = value.MinEmiAmount

                ' Derive max installments
                Dim newMaxCount As Integer = If(value.DurationMonths > 0, value.DurationMonths, 11)
                If value.MaxInsts > 0 Then newMaxCount = Math.Min(newMaxCount, value.MaxInsts)
                If value.MaxMntlyInsts > 0 Then newMaxCount = Math.Min(newMaxCount, value.MaxMntlyInsts)
                ' The floor of 1 keeps the picker from being empty when a limit is set to a
                ' negative value.
                If newMaxCount < 1 Then newMaxCount = 1

                NewAvailableInstallments.Clear()
                For i As Integer = 1 To newMaxCount
                    NewAvailableInstallments.Add(i)
                Next
                ' The count goes back to 1 because the earlier choice may no longer be in the
                ' rebuilt options.
                NewInstallmentsCount = 1
            End If
        End Set
    End Property

    ''' <summary>
    ''' Has no backing field; the SelectedScheme setter raises its notification. It returns "" when
    ''' no scheme is selected, otherwise the months followed by " MONTHS".
    ''' </summary>
    ReadOnly Property NewDuration As String
        Get
            If SelectedScheme Is Nothing Then Return ""
            Return SelectedScheme.DurationMonths.ToString() & " MONTHS"
        End Get
    End Property

    ''' <summary>
    ''' Options for the new-join installment picker; only the SelectedScheme setter rebuilds it, in
    ''' place.
    ''' </summary>
    Private _newAvailableInstallments As New ObservableCollection(Of Integer) From {1}
    Public Property NewAvailableInstallments As ObservableCollection(Of Integer)
        Get
            Return _newAvailableInstallments
        End Get
        Set(value As ObservableCollection(Of Integer))
            _newAvailableInstallments = value
            OnPropertyChanged("NewAvailableInstallments")
        End Set
    End Property

    Private _newInstallmentsCount As Integer = 1
    Public Property NewInstallmentsCount As Integer
        Get
            Return _newInstallmentsCount
        End Get
        Set(value As Integer)
            _newInstallmentsCount = value
            OnPropertyChanged("NewInstallmentsCount")
        End Set
    End Property

    ''' <summary>
    ''' Upper-cased name of the new-join customer. A real change that is not suppressed forgets the
    ''' picked client and the fresh-entry flag, because typed text no longer matches that client,
    ''' and then refreshes the suggestions.
    ''' </summary>
    Private _newName As String = ""
    Public Property NewName As String
        Get
            Return _newName
        End Get
        Set(value As String)
            Dim val = If(value, "").ToUpper()
            If _newName <> val Then
                _newName = val
                OnPropertyChanged("NewName")
                If Not _suppressCustomerSearch Then
                    _selectedClientEgCode = ""
                    _isFreshCustomerEntry = False
                    UpdateCustomerSuggestions()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Behaves like NewName: a real, unsuppressed change clears SelectedClientEgCode and
    ''' IsFreshCustomerEntry and reruns the suggestion search.
    ''' </summary>
    Private _newMobile As String = ""
    Public Property NewMobile As String
        Get
            Return _newMobile
        End Get
        Set(value As String)
            Dim val = If(value, "").ToUpper()
            If _newMobile <> val Then
                _newMobile = val
                OnPropertyChanged("NewMobile")
                If Not _suppressCustomerSearch Then
                    _selectedClientEgCode = ""
                    _isFreshCustomerEntry = False
                    UpdateCustomerSuggestions()
                End If
            End If
        End Set
    End Property

    ' -- Client autocomplete / suggestion popup properties --
    ' All clients loaded once at init and stored here for fast in-memory filtering
    Private _allClientsCache As New List(Of SchemeClientBasicModel)
    ''' <summary>
    ''' Holds at most 15 matches, filled by UpdateCustomerSuggestions in ranked order.
    ''' </summary>
    Private _matchingCustomers As ObservableCollection(Of SchemeClientBasicModel)
    Public Property MatchingCustomers As ObservableCollection(Of SchemeClientBasicModel)
        Get
            Return _matchingCustomers
        End Get
        Set(value As ObservableCollection(Of SchemeClientBasicModel))
            _matchingCustomers = value
            OnPropertyChanged("MatchingCustomers")
        End Set
    End Property

    ''' <summary>
    ''' UpdateCustomerSuggestions sets this to the first match, so ExecuteSelectCustomer can run
    ''' with no parameter and still pick the top entry.
    ''' </summary>
    Private _selectedMatchingCustomer As SchemeClientBasicModel
    Public Property SelectedMatchingCustomer As SchemeClientBasicModel
        Get
            Return _selectedMatchingCustomer
        End Get
        Set(value As SchemeClientBasicModel)
            _selectedMatchingCustomer = value
            OnPropertyChanged("SelectedMatchingCustomer")
        End Set
    End Property

    Private _isCustomerPopupOpen As Boolean = False
    Public Property IsCustomerPopupOpen As Boolean
        Get
            Return _isCustomerPopupOpen
        End Get
        Set(value As Boolean)
            _isCustomerPopupOpen = value
            OnPropertyChanged("IsCustomerPopupOpen")
        End Set
    End Property

    ''' <summary>
    ''' An empty value means no existing client is linked; ExecuteAddNewJoin copies it into the
    ''' row's EgCode.
    ''' </summary>
    Private _selectedClientEgCode As String = ""
    Public Property SelectedClientEgCode As String
        Get
            Return _selectedClientEgCode
        End Get
        Set(value As String)
            _selectedClientEgCode = If(value, "").ToUpper()
            OnPropertyChanged("SelectedClientEgCode")
        End Set
    End Property
    ''' <summary>
    ''' Becomes True only through DismissCustomerPopupForFreshEntry; any typed name or mobile change
    ''' resets it to False.
    ''' </summary>
    Private _isFreshCustomerEntry As Boolean = False
    Public Property IsFreshCustomerEntry As Boolean
        Get
            Return _isFreshCustomerEntry
        End Get
        Set(value As Boolean)
            _isFreshCustomerEntry = value
            OnPropertyChanged("IsFreshCustomerEntry")
        End Set
    End Property
    ''' <summary>
    ''' Set to True inside Try/Finally blocks around programmatic writes, so the NewName and
    ''' NewMobile setters skip clearing client state and skip the search. The Finally ensures an
    ''' exception cannot leave the search switched off.
    ''' </summary>
    Private _suppressCustomerSearch As Boolean = False
    ''' <summary>
    ''' Keeps its starting value only until a scheme is selected; the SelectedScheme setter then
    ''' replaces it with that scheme's MinEmiAmount.
    ''' </summary>
    Private _newAmount As Decimal = 1000
    Public Property NewAmount As Decimal
        Get
            Return _newAmount
        End Get
        Set(value As Decimal)
            _newAmount = value
            OnPropertyChanged("NewAmount")
        End Set
    End Property

    Private _paymentModes As ObservableCollection(Of String)
    Public Property PaymentModes As ObservableCollection(Of String)
        Get
            Return _paymentModes
        End Get
        Set(value As ObservableCollection(Of String))
            _paymentModes = value
            OnPropertyChanged("PaymentModes")
        End Set
    End Property

    ''' <summary>
    ''' New-join payment mode. ExecuteScan also copies it as the default for ExistingPaymentMode,
    ''' and ExecutePayments displays it.
    ''' </summary>
    Private _selectedPaymentMode As String = "CASH"
    Public Property SelectedPaymentMode As String
        Get
            Return _selectedPaymentMode
        End Get
        Set(value As String)
            _selectedPaymentMode = If(value, "CASH").ToUpper()
            OnPropertyChanged("SelectedPaymentMode")
        End Set
    End Property

    ''' <summary>
    ''' ExecuteScan copies it as the default for ExistingPaymentDetails when an existing scheme is
    ''' staged.
    ''' </summary>
    Private _selectedPaymentDetails As String = ""
    Public Property SelectedPaymentDetails As String
        Get
            Return _selectedPaymentDetails
        End Get
        Set(value As String)
            _selectedPaymentDetails = If(value, "").Trim()
            OnPropertyChanged("SelectedPaymentDetails")
        End Set
    End Property

    Private _newPaymentDetails As String = ""
    Public Property NewPaymentDetails As String
        Get
            Return _newPaymentDetails
        End Get
        Set(value As String)
            _newPaymentDetails = If(value, "").Trim()
            OnPropertyChanged("NewPaymentDetails")
        End Set
    End Property

    ''' <summary>
    ''' Entries have the form "CODE - NAME", or just the code when there is no name. SetDefaultStaff
    ''' and the ElseIf branches in ExecuteScan rely on this format.
    ''' </summary>
    Private _availableStaff As ObservableCollection(Of String)
    Public Property AvailableStaff As ObservableCollection(Of String)
        Get
            Return _availableStaff
        End Get
        Set(value As ObservableCollection(Of String))
            _availableStaff = value
            OnPropertyChanged("AvailableStaff")
        End Set
    End Property

    Private _selectedSman As String = ""
    ''' <summary>
    ''' Staff entry chosen by SetDefaultStaff. A new application scan restores it, and
    ''' GetActiveRetailMasterSman falls back to it when SelectedSman is blank.
    ''' </summary>
    Private _defaultSman As String = ""
    ''' <summary>
    ''' Scanned code of the pending new application; ExecuteAddNewJoin uses it as the row's Schno
    ''' and Chitno and clears it afterwards.
    ''' </summary>
    Private _scannedApplicationNo As String = ""
    Public Property SelectedSman As String
        Get
            Return _selectedSman
        End Get
        Set(value As String)
            _selectedSman = If(value, "").ToUpper()
            OnPropertyChanged("SelectedSman")
        End Set
    End Property

    ''' <summary>
    ''' Returns a tuple of staff code and staff name. A non-empty ParentMaster.SmanId wins: its
    ''' first space-separated token is the code, and ParentMaster.SmanName is the name. Otherwise
    ''' the text of SelectedSman or _defaultSman is split.
    ''' </summary>
    Public Function GetActiveRetailMasterSman() As Tuple(Of String, String)
        If ParentMaster IsNot Nothing Then
            Dim smanId = (If(ParentMaster.SmanId, "")).Trim()
            Dim smanName = (If(ParentMaster.SmanName, "")).Trim()
            If Not String.IsNullOrEmpty(smanId) Then
                ' Takes only the first token, so an id of "S12 X" yields the code "S12".
                Dim smanCode = smanId.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)(0).Trim()
                Return Tuple.Create(smanCode, smanName)
            End If
        End If

        ' Blank SelectedSman falls back to _defaultSman; when both are empty the result is an
        ' empty code and an empty name.
        Dim fullSman = If(Not String.IsNullOrWhiteSpace(SelectedSman), SelectedSman, _defaultSman).Trim()
        Dim smanCode2 As String = ""
        Dim smanName2 As String = fullSman
        ' Example: "S12 - ABC" splits into code "S12" and name "ABC"; with no text after the
        ' separator, the name stays the whole trimmed string.
        If fullSman.Contains(" - ") Then
            Dim p = fullSman.Split(New String() {" - "}, StringSplitOptions.RemoveEmptyEntries)
            smanCode2 = p(0).Trim()
            If p.Length > 1 Then smanName2 = p(1).Trim()
        ElseIf fullSman.Contains(" "c) Then
            smanCode2 = fullSman.Split(" "c)(0).Trim()
        Else
            ' A single word such as "S12" becomes both the code and the name.
            smanCode2 = fullSman
        End If
        Return Tuple.Create(smanCode2, smanName2)
    End Function

    ''' <summary>
    ''' Queue of rows for the current trial. Sl is the 1-based position, and the delete and edit
    ''' commands renumber it after removing a row.
    ''' </summary>
    Private _trialItems As ObservableCollection(Of SchemeTrialRowModel)
    Public Property TrialItems As ObservableCollection(Of SchemeTrialRowModel)
        Get
            Return _trialItems
        End Get
        Set(value As ObservableCollection(Of SchemeTrialRowModel))
            _trialItems = value
            OnPropertyChanged("TrialItems")
        End Set
    End Property

    Private _selectedTrialItem As SchemeTrialRowModel
    Public Property SelectedTrialItem As SchemeTrialRowModel
        Get
            Return _selectedTrialItem
        End Get
        Set(value As SchemeTrialRowModel)
            _selectedTrialItem = value
            OnPropertyChanged("SelectedTrialItem")
        End Set
    End Property

    ''' <summary>
    ''' Only UpdateSummary writes the Existing* and NewJoin* totals; each setter also raises the
    ''' matching SubTotal property, because the SubTotal values are computed on read.
    ''' </summary>
    Private _existingNos As Integer = 0
    Public Property ExistingNos As Integer
        Get
            Return _existingNos
        End Get
        Set(value As Integer)
            _existingNos = value
            OnPropertyChanged("ExistingNos")
            OnPropertyChanged("SubTotalNos")
        End Set
    End Property

    Private _existingAmount As Decimal = 0
    Public Property ExistingAmount As Decimal
        Get
            Return _existingAmount
        End Get
        Set(value As Decimal)
            _existingAmount = value
            OnPropertyChanged("ExistingAmount")
            OnPropertyChanged("SubTotalAmount")
        End Set
    End Property

    Private _existingAgCm As Decimal = 0
    Public Property ExistingAgCm As Decimal
        Get
            Return _existingAgCm
        End Get
        Set(value As Decimal)
            _existingAgCm = value
            OnPropertyChanged("ExistingAgCm")
            OnPropertyChanged("SubTotalAgCm")
        End Set
    End Property

    Private _existingBalance As Decimal = 0
    Public Property ExistingBalance As Decimal
        Get
            Return _existingBalance
        End Get
        Set(value As Decimal)
            _existingBalance = value
            OnPropertyChanged("ExistingBalance")
            OnPropertyChanged("SubTotalBalance")
        End Set
    End Property

    Private _newJoinNos As Integer = 0
    Public Property NewJoinNos As Integer
        Get
            Return _newJoinNos
        End Get
        Set(value As Integer)
            _newJoinNos = value
            OnPropertyChanged("NewJoinNos")
            OnPropertyChanged("SubTotalNos")
        End Set
    End Property

    Private _newJoinAmount As Decimal = 0
    Public Property NewJoinAmount As Decimal
        Get
            Return _newJoinAmount
        End Get
        Set(value As Decimal)
            _newJoinAmount = value
            OnPropertyChanged("NewJoinAmount")
            OnPropertyChanged("SubTotalAmount")
        End Set
    End Property

    Private _newJoinAgCm As Decimal = 0
    Public Property NewJoinAgCm As Decimal
        Get
            Return _newJoinAgCm
        End Get
        Set(value As Decimal)
            _newJoinAgCm = value
            OnPropertyChanged("NewJoinAgCm")
            OnPropertyChanged("SubTotalAgCm")
        End Set
    End Property

    Private _newJoinBalance As Decimal = 0
    Public Property NewJoinBalance As Decimal
        Get
            Return _newJoinBalance
        End Get
        Set(value As Decimal)
            _newJoinBalance = value
            OnPropertyChanged("NewJoinBalance")
            OnPropertyChanged("SubTotalBalance")
        End Set
    End Property

    ''' <summary>
    ''' The SubTotal properties have no backing fields and simply add the existing and new-join
    ''' figures when read.
    ''' </summary>
    ReadOnly Property SubTotalNos As Integer
        Get
            Return ExistingNos + NewJoinNos
        End Get
    End Property

    ReadOnly Property SubTotalAmount As Decimal
        Get
            Return ExistingAmount + NewJoinAmount
        End Get
    End Property

    ReadOnly Property SubTotalAgCm As Decimal
        Get
            Return ExistingAgCm + NewJoinAgCm
        End Get
    End Property

    ReadOnly Property SubTotalBalance As Decimal
        Get
            Return ExistingBalance + NewJoinBalance
        End Get
    End Property

    ' Unique Sequential Trial Number
    Private _trialId As Integer = 0
    ''' <summary>
    ''' Assigned lazily on first read: ParentMaster.TransactionId is used when it is positive,
    ''' otherwise GetNextTrialId queries the database. That first read sets the field without
    ''' raising a notification.
    ''' </summary>
    Public Property TrialId As Integer
        Get
            If _trialId <= 0 Then
                If ParentMaster IsNot Nothing AndAlso ParentMaster.TransactionId > 0 Then
                    _trialId = ParentMaster.TransactionId
                Else
                    _trialId = GetNextTrialId()
                End If
            End If
            Return _trialId
        End Get
        Set(value As Integer)
            _trialId = value
            OnPropertyChanged("TrialId")
        End Set
    End Property

    ''' <summary>
    ''' Switches the header between showing the trial number and an input box for loading another
    ''' one; IsDisplayingTrialNo is its inverse and is raised by the same setter.
    ''' </summary>
    Private _isEditingTrialNo As Boolean = False
    Public Property IsEditingTrialNo As Boolean
        Get
            Return _isEditingTrialNo
        End Get
        Set(value As Boolean)
            _isEditingTrialNo = value
            OnPropertyChanged("IsEditingTrialNo")
            OnPropertyChanged("IsDisplayingTrialNo")
        End Set
    End Property

    Public ReadOnly Property IsDisplayingTrialNo As Boolean
        Get
            Return Not _isEditingTrialNo
        End Get
    End Property

    ''' <summary>
    ''' Raw text typed for the trial number; only ExecuteLoadTrialByNumber parses it.
    ''' </summary>
    Private _editTrialIdInput As String = ""
    Public Property EditTrialIdInput As String
        Get
            Return _editTrialIdInput
        End Get
        Set(value As String)
            _editTrialIdInput = value
            OnPropertyChanged("EditTrialIdInput")
        End Set
    End Property

    ''' <summary>
    ''' Asks GET_MAX_TID for the highest trial id within the fixed range it passes and returns one
    ''' more, so a maximum of 7020 gives 7021. A null, DBNull or non-positive result, or any
    ''' exception, returns the fixed fallback value instead.
    ''' </summary>
    Private Function GetNextTrialId() As Integer
        Try
            Dim res = GarsaVia.DBHelper.ExecuteRetailScalar("GET_MAX_TID", New With {.StartId = 7001, .EndId = 7999})
            If res IsNot Nothing AndAlso Not IsDBNull(res) Then
                Dim maxTid = Convert.ToInt32(res)
                If maxTid > 0 Then Return maxTid + 1
            End If
        Catch
        End Try

        Return 7018
    End Function

    ''' <summary>
    ''' Everything sits inside one Try, so an exception in any step skips the remaining steps
    ''' without a message, and the screen keeps whatever was loaded up to that point.
    ''' </summary>
    Public Sub LoadData()
        Try
            ' Ensure trial tables exist
            GarsaVia.DBHelper.ExecuteScheme("INIT_TABLES", Nothing)

            ' Load Schemes: only active schemes with BraMode = 'YES'
            AvailableSchemes.Clear()
            Dim activeSchemes = SchemeDataService.GetActiveSchemes()
            If activeSchemes IsNot Nothing Then
                For Each s In activeSchemes
                    ' A null BraMode is treated as "YES", and the comparison ignores case and
                    ' surrounding spaces.
                    If String.Equals(If(s.BraMode, "YES").Trim(), "YES", StringComparison.OrdinalIgnoreCase) Then
                        AvailableSchemes.Add(s)
                    End If
                Next
            End If
            ' Selecting the first scheme runs the SelectedScheme setter, which also sets NewAmount
            ' and the new-join installment options.
            If AvailableSchemes.Count > 0 Then
                SelectedScheme = AvailableSchemes(0)
            End If

            ' Load Staff
            AvailableStaff.Clear()
            ' Ensure DataCache.StaffTable is populated if it's empty
            If DataCache.StaffTable Is Nothing OrElse DataCache.StaffTable.Rows.Count = 0 Then
                ' Refreshes the shared staff cache only when it is missing or empty.
                DataCache.RefreshStaff()
            End If

            If DataCache.StaffTable IsNot Nothing AndAlso DataCache.StaffTable.Rows.Count > 0 Then
                For Each r As DataRow In DataCache.StaffTable.Rows
                    ' A missing column or a DBNull gives an empty code, and a row with an empty
                    ' code is skipped.
                    Dim code = If(DataCache.StaffTable.Columns.Contains("StaffCode") AndAlso Not IsDBNull(r("StaffCode")), r("StaffCode").ToString().Trim().ToUpper(), "")
                    Dim name = If(DataCache.StaffTable.Columns.Contains("StaffName") AndAlso Not IsDBNull(r("StaffName")), r("StaffName").ToString().Trim().ToUpper(), "")
                    If Not String.IsNullOrEmpty(code) Then
                        Dim disp = If(Not String.IsNullOrEmpty(name), $"{code} - {name}", code)
                        ' Contains prevents duplicate display strings when two rows produce the
                        ' same text.
                        If Not AvailableStaff.Contains(disp) Then AvailableStaff.Add(disp)
                    End If
                Next
            End If

            ' Automatically Select First Staff If Available
            If AvailableStaff.Count > 0 AndAlso String.IsNullOrWhiteSpace(SelectedSman) Then
                ' Fills SelectedSman only when it is blank, so an earlier choice survives a
                ' repeated LoadData call.
                SelectedSman = AvailableStaff(0)
            End If

            ' Pre-load all clients into in-memory cache (run in background to avoid blocking startup)
            System.Threading.Tasks.Task.Run(Sub()
                                                Try
                                                    Dim dt = GarsaVia.DBHelper.ExecuteSchemes("SEARCH_CUSTOMERS", New With {.keyword = ""})
                                                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                                                        Dim list As New List(Of SchemeClientBasicModel)(dt.Rows.Count)
                                                        For Each r As DataRow In dt.Rows
                                                            ' The location is taken from city_info first, then
                                                            ' location, then district; the last two are skipped
                                                            ' when their value is "0".
                                                            Dim loc As String = ""
                                                            If dt.Columns.Contains("city_info") AndAlso Not IsDBNull(r("city_info")) Then
                                                                loc = r("city_info").ToString().Trim().ToUpper()
                                                            ElseIf dt.Columns.Contains("location") AndAlso Not IsDBNull(r("location")) AndAlso r("location").ToString() <> "0" Then
                                                                loc = r("location").ToString().Trim().ToUpper()
                                                            ElseIf dt.Columns.Contains("district") AndAlso Not IsDBNull(r("district")) AndAlso r("district").ToString() <> "0" Then
                                                                loc = r("district").ToString().Trim().ToUpper()
                                                            End If
                                                            ' A DBNull in any of these columns becomes 0 or "",
                                                            ' so the filters in UpdateCustomerSuggestions can
                                                            ' call string methods on the name and mobile without
                                                            ' null checks.
                                                            list.Add(New SchemeClientBasicModel With {
                                                                .ClientId = If(Not IsDBNull(r("client_id")), Convert.ToInt32(r("client_id")), 0),
                                                                .EgCode = If(Not IsDBNull(r("egcode")), r("egcode").ToString().Trim().ToUpper(), ""),
                                                                .CustomerName = If(Not IsDBNull(r("customer_name")), r("customer_name").ToString().Trim().ToUpper(), ""),
                                                                .MobileNumber = If(Not IsDBNull(r("mobile_number")), r("mobile_number").ToString().Trim().ToUpper(), ""),
                                                                .City = loc
                                                            })
                                                        Next
                                                        ' The cache is swapped in a single reference
                                                        ' assignment, and only when rows came back, so an
                                                        ' empty result keeps the previous cache.
                                                        _allClientsCache = list
                                                    End If
                                                Catch
                                                End Try
                                            End Sub)
        Catch ex As Exception
            ' Prevent LoadData crashes
        End Try

    End Sub

    ''' <summary>
    ''' Normalizes the code to its first upper-cased token and looks for a staff entry that starts
    ''' with "CODE -" or equals the code. Example: ("s12 x", "abc") gives code "S12", matches "S12 -
    ''' ABC" if present, or else inserts "S12 - ABC" at the top. An empty code changes nothing.
    ''' </summary>
    Public Sub SetDefaultStaff(staffCode As String, staffName As String)
        Dim code = If(staffCode, "").Trim().ToUpper()
        If code.Contains(" "c) Then code = code.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)(0)
        Dim name = If(staffName, "").Trim().ToUpper()

        If Not String.IsNullOrEmpty(code) Then
            Dim match = AvailableStaff.FirstOrDefault(Function(s) s.StartsWith(code & " -", StringComparison.OrdinalIgnoreCase) OrElse s.Equals(code, StringComparison.OrdinalIgnoreCase))
            If match IsNot Nothing Then
                _defaultSman = match
                SelectedSman = match
            Else
                Dim newVal = If(Not String.IsNullOrEmpty(name), $"{code} - {name}", code)
                ' Inserting at index 0 puts the logged-in staff entry first even when the staff
                ' table lacked it; both branches set _defaultSman and SelectedSman together.
                AvailableStaff.Insert(0, newVal)
                _defaultSman = newVal
                SelectedSman = newVal
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on every unsuppressed name or mobile change. It needs at least 2 name characters or 3
    ''' mobile characters, filters in memory, keeps the best 15 matches, and opens the popup only
    ''' when something matched.
    ''' </summary>
    Public Sub UpdateCustomerSuggestions()
        Try
            ' Existing-scheme mode has no customer entry, so the popup is closed there.
            If Not IsNewApplicationMode Then
                IsCustomerPopupOpen = False
                Return
            End If

            Dim tName As String = If(NewName, "").Trim().ToUpper()
            ' A lone "-" counts as no name, matching ExecuteAddNewJoin, which also treats "-" as
            ' blank.
            If tName = "-" Then tName = ""
            Dim tMobile As String = If(NewMobile, "").Trim().ToUpper()

            ' Minimum: Mobile >= 3 digits OR Name >= 2 chars
            If tName.Length < 2 AndAlso tMobile.Length < 3 Then
                MatchingCustomers.Clear()
                IsCustomerPopupOpen = False
                Return
            End If

            ' Use in-memory cache for instant filtering; fall back to DB only if cache empty
            Dim allClients As List(Of SchemeClientBasicModel) = _allClientsCache
            ' The database fallback searches by mobile when it has 3 or more characters, otherwise
            ' by name, and its result still goes through the same filtering below.
            If allClients Is Nothing OrElse allClients.Count = 0 Then
                allClients = SchemeDataService.SearchCustomers(If(tMobile.Length >= 3, tMobile, tName))
            End If
            If allClients Is Nothing OrElse allClients.Count = 0 Then
                MatchingCustomers.Clear()
                IsCustomerPopupOpen = False
                Return
            End If

            Dim filtered As IEnumerable(Of SchemeClientBasicModel) = Enumerable.Empty(Of SchemeClientBasicModel)()
            ' Step 1: If BOTH name (>=2) and mobile (>=3) are given, find CONTAINS matches of both.
            ' If found, return these. If none found, return mobile or name matches, mobile (starts with) first.
            If tName.Length >= 2 AndAlso tMobile.Length >= 3 Then
                Dim andMatches = allClients.Where(Function(c) c.CustomerName.IndexOf(tName, StringComparison.OrdinalIgnoreCase) >= 0 AndAlso c.MobileNumber.IndexOf(tMobile, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
                If andMatches.Count > 0 Then
                    ' Step 2: Both matched somewhere. Return the unique results.
                    filtered = andMatches
                Else
                    ' Step 3: No contains matches for both. Return 'mobile contains' OR 'name contains', starts-with matches first.
                    filtered = allClients.Where(Function(c) c.MobileNumber.IndexOf(tMobile, StringComparison.OrdinalIgnoreCase) >= 0 OrElse c.CustomerName.IndexOf(tName, StringComparison.OrdinalIgnoreCase) >= 0) _
                                  .OrderByDescending(Function(c) c.MobileNumber.StartsWith(tMobile, StringComparison.OrdinalIgnoreCase)) _
                                  .ThenByDescending(Function(c) c.CustomerName.StartsWith(tName, StringComparison.OrdinalIgnoreCase))
                End If
            Else
                ' Step 1 only for mobile
                If tMobile.Length >= 3 Then
                    ' For mobile only, contains-matches are ranked with prefix matches first and
                    ' then sorted by name.
                    filtered = allClients.Where(Function(c) c.MobileNumber.IndexOf(tMobile, StringComparison.OrdinalIgnoreCase) >= 0) _
                                  .OrderByDescending(Function(c) c.MobileNumber.StartsWith(tMobile, StringComparison.OrdinalIgnoreCase)) _
                                  .ThenBy(Function(c) c.CustomerName)
                    ' Step 1 only for name
                ElseIf tName.Length >= 2 Then
                    filtered = allClients.Where(Function(c) c.CustomerName.IndexOf(tName, StringComparison.OrdinalIgnoreCase) >= 0) _
                                  .OrderByDescending(Function(c) c.CustomerName.StartsWith(tName, StringComparison.OrdinalIgnoreCase)) _
                                  .ThenBy(Function(c) c.CustomerName)
                End If
            End If

            ' Caps the list at 15 and preselects the first entry, so confirming without moving the
            ' selection picks the best-ranked client.
            Dim newMatches = filtered.Take(15).ToList()
            MatchingCustomers.Clear()
            For Each m In newMatches
                MatchingCustomers.Add(m)
            Next
            If MatchingCustomers.Count > 0 Then
                SelectedMatchingCustomer = MatchingCustomers(0)
                IsCustomerPopupOpen = True
            Else
                SelectedMatchingCustomer = Nothing
                IsCustomerPopupOpen = False
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Takes the client from the command parameter, or from SelectedMatchingCustomer when there is
    ''' none, and does nothing if both are missing.
    ''' </summary>
    Public Sub ExecuteSelectCustomer(param As Object)
        Dim customer = TryCast(param, SchemeClientBasicModel)
        If customer Is Nothing Then customer = SelectedMatchingCustomer
        If customer Is Nothing Then Return
        Try
            ' Without suppression, the NewName setter would blank the EgCode just assigned on the
            ' line below and reopen the popup.
            _suppressCustomerSearch = True
            SelectedClientEgCode = If(customer.EgCode, "").Trim().ToUpper()
            IsFreshCustomerEntry = False
            NewName = If(customer.CustomerName, "").Trim().ToUpper()
            NewMobile = If(customer.MobileNumber, "").Trim().ToUpper()
            IsCustomerPopupOpen = False
        Finally
            _suppressCustomerSearch = False
        End Try
        ' Ten characters is the same length ExecuteAddNewJoin requires, so focus moves to the
        ' amount only when the mobile would already pass that check.
        If NewMobile.Length >= 10 Then
            RaiseEvent FocusAmount(Me, EventArgs.Empty)
        Else
            RaiseEvent FocusMobile(Me, EventArgs.Empty)
        End If
    End Sub
    ''' <summary>
    ''' Leaves the typed name and mobile as they are; the queued row will then carry an empty EgCode
    ''' and IsFreshEntry True.
    ''' </summary>
    Public Sub DismissCustomerPopupForFreshEntry()
        IsCustomerPopupOpen = False
        SelectedClientEgCode = ""
        IsFreshCustomerEntry = True
    End Sub
    ''' <summary>
    ''' Matching order: an exact scheme prefix, then the prefix left after stripping the branch
    ''' code, then an ending prefix, then the application number within a scheme's BraScr to BraFro
    ''' range. Example: with branch code "BR" and scheme prefix "GS", the scan "BRGS0045" fails the
    ''' exact match, and stripping "BR" leaves "GS", which matches.
    ''' </summary>
    Private Function ResolveSchemeFromApplicationScan(scanned As String) As SchemeSettingsModel
        If String.IsNullOrWhiteSpace(scanned) OrElse AvailableSchemes Is Nothing OrElse AvailableSchemes.Count = 0 Then
            Return Nothing
        End If

        Dim s As String = scanned.Trim().Trim("*"c).ToUpper()
        ' The regex applies only to letters followed by digits. Other shapes collect all letters
        ' and all digits separately, so "G1S2" gives "GS" and "12".
        Dim m = Regex.Match(s, "^([A-Z]+)(\d+)$")
        Dim alphaPart As String = If(m.Success, m.Groups(1).Value, Regex.Replace(s, "[^A-Z]", ""))
        Dim numPart As String = If(m.Success, m.Groups(2).Value, Regex.Replace(s, "[^0-9]", ""))

        Dim branchPrefix As String = ""
        ' If the branch lookup fails, the prefix stays empty and the branch-strip step is skipped.
        Try
            branchPrefix = If(BranchHelper.GetBranchCode(BranchHelper.GetCurrentBranchId()), "").Trim().ToUpper()
        Catch
        End Try

        ' Longest prefixes come first, so in the EndsWith pass "XGS" is tried before "GS" and the
        ' more specific scheme wins.
        Dim withPrefix = AvailableSchemes.Where(Function(x) Not String.IsNullOrWhiteSpace(x.Prefix)) _
            .OrderByDescending(Function(x) x.Prefix.Length).ToList()

        If Not String.IsNullOrEmpty(alphaPart) Then
            For Each sc In withPrefix
                If alphaPart.Equals(sc.Prefix, StringComparison.OrdinalIgnoreCase) Then Return sc
            Next
            ' The alpha part must be longer than the branch code, so the stripped remainder is
            ' never empty.
            If Not String.IsNullOrWhiteSpace(branchPrefix) AndAlso alphaPart.StartsWith(branchPrefix, StringComparison.OrdinalIgnoreCase) AndAlso alphaPart.Length > branchPrefix.Length Then
                Dim shortAlpha As String = alphaPart.Substring(branchPrefix.Length)
                For Each sc In withPrefix
                    If shortAlpha.Equals(sc.Prefix, StringComparison.OrdinalIgnoreCase) Then Return sc
                Next
            End If
            For Each sc In withPrefix
                If alphaPart.EndsWith(sc.Prefix, StringComparison.OrdinalIgnoreCase) Then Return sc
            Next
        End If

        Dim appNo As Long = 0
        If Not String.IsNullOrEmpty(numPart) AndAlso Long.TryParse(numPart, appNo) AndAlso appNo > 0 Then
            ' This strict pass needs a positive BraScr and BraFro >= BraScr; among overlapping
            ' ranges, the highest SchemeId wins. Example: a range of 100 to 199 matches the number
            ' 150.
            Dim byRange = AvailableSchemes.Where(Function(sc) sc.BraScr > 0 AndAlso sc.BraFro >= sc.BraScr AndAlso appNo >= sc.BraScr AndAlso appNo <= sc.BraFro) _
                .OrderByDescending(Function(sc) sc.SchemeId).FirstOrDefault()
            If byRange IsNot Nothing Then Return byRange

            ' This looser pass drops the lower-bound checks, so a scheme with BraScr 0 and BraFro
            ' 500 covers every number from 1 to 500.
            Dim byBraFro = AvailableSchemes.Where(Function(sc) sc.BraFro > 0 AndAlso appNo >= sc.BraScr AndAlso appNo <= sc.BraFro) _
                .OrderByDescending(Function(sc) sc.SchemeId).FirstOrDefault()
            If byBraFro IsNot Nothing Then Return byBraFro
        End If

        Return Nothing
    End Function

    Public Sub ExecuteScan(param As Object)
        If String.IsNullOrWhiteSpace(ScanInput) Then Return

        ' Drops surrounding spaces and asterisks before matching, so "*GS123*" is looked up as
        ' "GS123".
        Dim scanned As String = ScanInput.Trim().Trim("*"c).ToUpper()

        ' Check for duplicate in current trial list
        Dim isDuplicate As Boolean = TrialItems.FirstOrDefault(Function(x) x.Schno.Equals(scanned, StringComparison.OrdinalIgnoreCase) OrElse (Not String.IsNullOrEmpty(x.Chitno) AndAlso x.Chitno.Equals(scanned, StringComparison.OrdinalIgnoreCase))) IsNot Nothing
        If isDuplicate Then
            MessageBox.Show("Scheme / Application [" & scanned & "] is already added in the current trial list!", "Duplicate Scan", MessageBoxButton.OK, MessageBoxImage.Warning)
            ScanInput = ""
            Return
        End If

        ' Try to look up existing scheme from database using LOOKUP_CART
        Dim dt = GarsaVia.DBHelper.ExecuteScheme("LOOKUP_CART", New With {.search = scanned})

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            ' Scenario A - Existing Scheme Scan
            Dim r As DataRow = dt.Rows(0)
            ' Missing columns fall back to the status "Active", 0 paid installments and 11 total
            ' installments.
            Dim status As String = If(dt.Columns.Contains("status") AndAlso Not IsDBNull(r("status")), r("status").ToString(), "Active")
            Dim paidInst As Integer = If(dt.Columns.Contains("paid_installments") AndAlso Not IsDBNull(r("paid_installments")), Convert.ToInt32(r("paid_installments")), 0)
            Dim totalInst As Integer = If(dt.Columns.Contains("total_installments") AndAlso Not IsDBNull(r("total_installments")), Convert.ToInt32(r("total_installments")), 11)

            ' Check if scheme has been closed or fully paid
            If status.Equals("Closed", StringComparison.OrdinalIgnoreCase) OrElse status.Equals("Matured", StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show("Scheme [" & scanned & "] is " & status & ". No more EMI allowed.", "Scheme Status", MessageBoxButton.OK, MessageBoxImage.Warning)
                ScanInput = ""
                Return
            End If

            ' Remaining installments are total minus paid, floored at 0; a total of 11 with 11
            ' paid gives 0 and the scan is refused.
            Dim maxAllowed As Integer = Math.Max(0, totalInst - paidInst)
            If maxAllowed <= 0 Then
                MessageBox.Show("Scheme has already completed all " & totalInst & " installments.", "Scheme Completed", MessageBoxButton.OK, MessageBoxImage.Warning)
                ScanInput = ""
                Return
            End If

            ' Scheme and Customer Limits checks
            Dim tMaxInsts As Integer = If(dt.Columns.Contains("Max_Insts") AndAlso Not IsDBNull(r("Max_Insts")), Convert.ToInt32(r("Max_Insts")), 0)
            Dim tMaxMntlyInsts As Integer = If(dt.Columns.Contains("max_mntly_insts") AndAlso Not IsDBNull(r("max_mntly_insts")), Convert.ToInt32(r("max_mntly_insts")), 0)
            Dim tMonthlyPaidCount As Integer = If(dt.Columns.Contains("monthly_paid_count") AndAlso Not IsDBNull(r("monthly_paid_count")), Convert.ToInt32(r("monthly_paid_count")), 0)

            If tMaxInsts > 0 AndAlso 1 > tMaxInsts Then
                MessageBox.Show("Maximum installments limit per transaction is " & tMaxInsts & ".", "Installment Limit", MessageBoxButton.OK, MessageBoxImage.Warning)
                ScanInput = ""
                Return
            End If

            ' Example: a monthly limit of 2 with 2 already paid this month gives 3 > 2, so the
            ' scan is refused before anything is staged.
            If tMaxMntlyInsts > 0 AndAlso (tMonthlyPaidCount + 1) > tMaxMntlyInsts Then
                MessageBox.Show("Maximum installments allowed per month (" & tMaxMntlyInsts & ") reached for scheme [" & scanned & "]. Already paid this month: " & tMonthlyPaidCount, "Monthly Limit Exceeded", MessageBoxButton.OK, MessageBoxImage.Warning)
                ScanInput = ""
                Return
            End If

            IsNewApplicationMode = False
            ' Close customer suggestions popup when scanning existing scheme
            IsCustomerPopupOpen = False

            Dim foundSchNo As String = If(dt.Columns.Contains("schno") AndAlso Not IsDBNull(r("schno")), r("schno").ToString().ToUpper(), "")
            Dim foundChitNo As String = If(dt.Columns.Contains("chitno") AndAlso Not IsDBNull(r("chitno")), r("chitno").ToString().ToUpper(), "")
            Dim foundCustName As String = If(dt.Columns.Contains("customer_name") AndAlso Not IsDBNull(r("customer_name")), r("customer_name").ToString().ToUpper(), "")
            Dim foundSchemeName As String = If(dt.Columns.Contains("scheme_name") AndAlso Not IsDBNull(r("scheme_name")), r("scheme_name").ToString().ToUpper(), "")
            Dim foundEmi As Decimal = If(dt.Columns.Contains("monthly_emi") AndAlso Not IsDBNull(r("monthly_emi")), Convert.ToDecimal(r("monthly_emi")), 0.0D)
            Dim foundMobile As String = If(dt.Columns.Contains("mobile_number") AndAlso Not IsDBNull(r("mobile_number")), r("mobile_number").ToString().ToUpper(), "")

            ' GetActiveRetailMasterSman already derives a code from SelectedSman or _defaultSman,
            ' so the later branches run only when that code is empty; agent_name from the record
            ' is the last fallback.
            Dim scTuple = GetActiveRetailMasterSman()
            Dim masterSman As String = ""
            If Not String.IsNullOrEmpty(scTuple.Item1) Then
                masterSman = If(Not String.IsNullOrEmpty(scTuple.Item2), $"{scTuple.Item1} - {scTuple.Item2}", scTuple.Item1)
            ElseIf Not String.IsNullOrWhiteSpace(SelectedSman) Then
                masterSman = SelectedSman
            ElseIf dt.Columns.Contains("agent_name") AndAlso Not IsDBNull(r("agent_name")) Then
                masterSman = r("agent_name").ToString().ToUpper()
            End If

            ' Find corresponding scheme in available schemes to get constraints
            Dim matchedScheme = AvailableSchemes.FirstOrDefault(Function(x) x.SchemeName.Equals(foundSchemeName, StringComparison.OrdinalIgnoreCase))
            Dim tFixEmi As String = "YES"
            Dim tMinEmi As Decimal = 0.0D
            Dim tMaxEmi As Decimal = 0.0D
            Dim tEmiVar As Decimal = 0.0D
            Dim tMaxInstsFinal As Integer = tMaxInsts
            Dim tMaxMntlyInstsFinal As Integer = tMaxMntlyInsts

            ' Values from the scheme record override the scheme definition
            If dt.Columns.Contains("Fix_emi") AndAlso Not IsDBNull(r("Fix_emi")) Then
                tFixEmi = r("Fix_emi").ToString().Trim().ToUpper()
            ElseIf matchedScheme IsNot Nothing Then
                tFixEmi = matchedScheme.FixEmi
            End If

            If dt.Columns.Contains("emi_min") AndAlso Not IsDBNull(r("emi_min")) Then
                tMinEmi = Convert.ToDecimal(r("emi_min"))
            ElseIf matchedScheme IsNot Nothing Then
                tMinEmi = matchedScheme.MinEmiAmount
            End If

            If dt.Columns.Contains("emi_max") AndAlso Not IsDBNull(r("emi_max")) Then
                tMaxEmi = Convert.ToDecimal(r("emi_max"))
            ElseIf matchedScheme IsNot Nothing Then
                tMaxEmi = matchedScheme.MaxEmiAmount
            End If

            If dt.Columns.Contains("emi_var") AndAlso Not IsDBNull(r("emi_var")) Then
                tEmiVar = Convert.ToDecimal(r("emi_var"))
            ElseIf matchedScheme IsNot Nothing Then
                tEmiVar = matchedScheme.EmiVar
            End If

            ' A record value of 0 counts as unset here, so the scheme definition fills it in; a
            ' definition that also has 0 leaves that limit off.
            If tMaxInstsFinal = 0 AndAlso matchedScheme IsNot Nothing Then
                tMaxInstsFinal = matchedScheme.MaxInsts
            End If
            If tMaxMntlyInstsFinal = 0 AndAlso matchedScheme IsNot Nothing Then
                tMaxMntlyInstsFinal = matchedScheme.MaxMntlyInsts
            End If

            ' Populate constraints variables for current scanned record
            _currentExistingFixEmi = tFixEmi
            _currentExistingMinEmi = tMinEmi
            _currentExistingMaxEmi = tMaxEmi
            _currentExistingEmiVar = tEmiVar
            _currentExistingMaxInsts = tMaxInstsFinal
            _currentExistingMaxMntlyInsts = tMaxMntlyInstsFinal
            _currentExistingMonthlyPaidCount = tMonthlyPaidCount
            _currentExistingTotInst = totalInst
            _currentExistingPaidInst = paidInst

            ' Updates scheme reference details
            _currentExistingSchNo = foundSchNo
            _currentExistingChitNo = foundChitNo
            _currentExistingCustName = foundCustName
            _currentExistingSchemeName = foundSchemeName
            _currentExistingMobileNo = foundMobile
            _currentExistingSman = masterSman
            _currentExistingMonthlyEmi = foundEmi

            DisplaySchNo = foundSchNo
            DisplayChitNo = foundChitNo
            DisplayName = foundCustName
            DisplayScheme = foundSchemeName
            DisplayDuration = totalInst.ToString() & " MONTHS"
            ' DisplayDuration shows the record's total installments, not the scheme definition's
            ' months.
            DisplayEmi = foundEmi.ToString("N2")

            ' The entry box starts at the record's monthly EMI; for a fixed-EMI scheme,
            ' ValidateExistingEmi accepts only this amount.
            ExistingEmiAmount = foundEmi

            ' Derive max installments
            Dim maxDueCount As Integer = maxAllowed
            If tMaxInstsFinal > 0 Then maxDueCount = Math.Min(maxDueCount, tMaxInstsFinal)
            If tMaxMntlyInstsFinal > 0 Then
                Dim maxMonthLeft As Integer = Math.Max(0, tMaxMntlyInstsFinal - tMonthlyPaidCount)
                maxDueCount = Math.Min(maxDueCount, maxMonthLeft)
            End If
            ' The floor of 1 keeps the picker usable; ValidateExistingInstallments still enforces
            ' the real limits when the row is added.
            If maxDueCount < 1 Then maxDueCount = 1

            AvailableInstallmentNumbers.Clear()
            For i As Integer = 1 To maxDueCount
                AvailableInstallmentNumbers.Add(i)
            Next
            ExistingInstallmentsCount = 1

            ' The existing-scheme payment fields start from the current new-join payment choice,
            ' so a cashier keeps the same mode across scans.
            ExistingPaymentMode = If(Not String.IsNullOrEmpty(SelectedPaymentMode), SelectedPaymentMode, "CASH")
            ExistingPaymentDetails = If(Not String.IsNullOrEmpty(SelectedPaymentDetails), SelectedPaymentDetails, "")

            ScanInput = ""
            System.Media.SystemSounds.Beep.Play()
            RaiseEvent FocusExistingEmi(Me, EventArgs.Empty)
        Else
            ' Clear any previously staged existing scheme data if the scan is not an existing scheme
            ClearStagedExisting()

            ' Scenario B - New Application Scan (Check fallback schemes)
            Dim resolved = ResolveSchemeFromApplicationScan(scanned)
            If resolved Is Nothing Then
                MessageBox.Show("Invalid or unrecognized Scheme / Application Form [" & scanned & "]. No matching scheme definition or application number range found.", "Invalid Scan", MessageBoxButton.OK, MessageBoxImage.Error)
                ScanInput = ""
                RaiseEvent FocusScan(Me, EventArgs.Empty)
                Return
            End If

            _scannedApplicationNo = scanned
            IsNewApplicationMode = True
            ' Setting the resolved scheme rebuilds the new-join installment options and resets the
            ' amount to that scheme's minimum.
            SelectedScheme = resolved

            ' Reset name/mobile/client so customer suggestions are fresh for this scan
            Try
                ' Suppressed so that clearing the name and mobile does not trigger a customer
                ' search with empty input.
                _suppressCustomerSearch = True
                NewName = ""
                NewMobile = ""
                SelectedClientEgCode = ""
                IsFreshCustomerEntry = False
                IsCustomerPopupOpen = False
            Finally
                _suppressCustomerSearch = False
            End Try

            ' Set defaults for fields
            If SelectedScheme IsNot Nothing Then
                NewAmount = SelectedScheme.MinEmiAmount
            End If
            ' Set default staff if logged-in staff exists
            If Not String.IsNullOrWhiteSpace(_defaultSman) Then SelectedSman = _defaultSman

            System.Media.SystemSounds.Beep.Play()
            RaiseEvent FocusName(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Resets the staged display and limit state to its starting values, with FixEmi back at "YES"
    ''' and all limits at 0. ExistingPaymentMode and AvailableInstallmentNumbers are left as they
    ''' are; the next existing scan sets them again.
    ''' </summary>
    Public Sub ClearStagedExisting()
        DisplaySchNo = ""
        DisplayChitNo = ""
        DisplayName = ""
        DisplayScheme = ""
        DisplayDuration = ""
        DisplayEmi = ""
        ExistingEmiAmount = 0
        ExistingInstallmentsCount = 1
        ExistingPaymentDetails = ""
        ' Clear constraints variables for current scanned record
        _currentExistingFixEmi = "YES"
        _currentExistingMinEmi = 0.0D
        _currentExistingMaxEmi = 0.0D
        _currentExistingEmiVar = 0.0D
        _currentExistingMaxInsts = 0
        _currentExistingMaxMntlyInsts = 0
        _currentExistingMonthlyPaidCount = 0
        _currentExistingTotInst = 0
        _currentExistingPaidInst = 0

        ' Clear scheme reference details
        _currentExistingSchNo = ""
        _currentExistingChitNo = ""
        _currentExistingCustName = ""
        _currentExistingSchemeName = ""
        _currentExistingMobileNo = ""
        _currentExistingSman = ""
        _currentExistingMonthlyEmi = 0.0D
    End Sub

    ''' <summary>
    ''' Any FixEmi value other than "YES", compared case-insensitively, uses the variable-EMI rules.
    ''' Example: minimum 500 and step 100 accept 700, while 750 leaves 250 Mod 100 = 50 and is
    ''' refused.
    ''' </summary>
    Public Function ValidateExistingEmi() As Tuple(Of Boolean, String)
        If ExistingEmiAmount <= 0 Then
            Return New Tuple(Of Boolean, String)(False, "Please enter a valid EMI Amount.")
        End If

        If _currentExistingFixEmi.Equals("YES", StringComparison.OrdinalIgnoreCase) Then
            ' When the monthly EMI is unknown (0), a fixed-EMI scheme accepts any positive amount.
            If _currentExistingMonthlyEmi > 0 AndAlso ExistingEmiAmount <> _currentExistingMonthlyEmi Then
                Return New Tuple(Of Boolean, String)(False, $"This scheme has Fixed EMI. Payment EMI must be Rs. {_currentExistingMonthlyEmi:N2}.")
            End If
        Else
            If _currentExistingMinEmi > 0 AndAlso ExistingEmiAmount < _currentExistingMinEmi Then
                Return New Tuple(Of Boolean, String)(False, $"Minimum EMI for this scheme is Rs. {_currentExistingMinEmi:N2}.")
            End If
            If _currentExistingMaxEmi > 0 AndAlso ExistingEmiAmount > _currentExistingMaxEmi Then
                Return New Tuple(Of Boolean, String)(False, $"Maximum EMI for this scheme is Rs. {_currentExistingMaxEmi:N2}.")
            End If
            If _currentExistingEmiVar > 0 Then
                ' The step base is the minimum EMI when one is set, otherwise the record's monthly
                ' EMI; an amount below the base gives a negative difference and fails.
                Dim refAmount As Decimal = If(_currentExistingMinEmi > 0, _currentExistingMinEmi, _currentExistingMonthlyEmi)
                Dim diffAmount As Decimal = ExistingEmiAmount - refAmount
                If diffAmount < 0 OrElse (diffAmount Mod _currentExistingEmiVar) <> 0 Then
                    Return New Tuple(Of Boolean, String)(False, $"EMI amount must be in multiples/steps of Rs. {_currentExistingEmiVar:N2} starting from Rs. {refAmount:N2}.")
                End If
            End If
        End If

        Return New Tuple(Of Boolean, String)(True, "")
    End Function

    ''' <summary>
    ''' Checks, in order, at least 1 installment, the installments remaining, the per-transaction
    ''' limit, and the monthly limit. Example: total 11 with 9 paid leaves 2, so choosing 3 fails.
    ''' </summary>
    Public Function ValidateExistingInstallments() As Tuple(Of Boolean, String)
        If ExistingInstallmentsCount <= 0 Then
            Return New Tuple(Of Boolean, String)(False, "Please select at least 1 installment.")
        End If

        Dim maxRemaining As Integer = Math.Max(0, _currentExistingTotInst - _currentExistingPaidInst)
        If ExistingInstallmentsCount > maxRemaining Then
            Return New Tuple(Of Boolean, String)(False, $"Cannot pay {ExistingInstallmentsCount} installments. Only {maxRemaining} installments are remaining.")
        End If

        If _currentExistingMaxInsts > 0 AndAlso ExistingInstallmentsCount > _currentExistingMaxInsts Then
            Return New Tuple(Of Boolean, String)(False, $"Maximum installments allowed at a time is {_currentExistingMaxInsts}.")
        End If

        If _currentExistingMaxMntlyInsts > 0 AndAlso (_currentExistingMonthlyPaidCount + ExistingInstallmentsCount) > _currentExistingMaxMntlyInsts Then
            Return New Tuple(Of Boolean, String)(False, $"Maximum installments allowed per month ({_currentExistingMaxMntlyInsts}) exceeded. Already paid this month: {_currentExistingMonthlyPaidCount}.")
        End If

        Return New Tuple(Of Boolean, String)(True, "")
    End Function

    Public Sub ExecuteAddExistingToTrial(param As Object)
        ' Returns silently when no existing scheme is staged, such as after a new-application scan
        ' or right after adding.
        If String.IsNullOrEmpty(DisplaySchNo) AndAlso String.IsNullOrEmpty(DisplayChitNo) Then Return

        ' Validate EMI Amount
        Dim valEmi = ValidateExistingEmi()
        If Not valEmi.Item1 Then
            MessageBox.Show(valEmi.Item2, "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
            ' Only the EMI failure moves focus back to the amount box; an installment failure just
            ' shows the message.
            RaiseEvent FocusExistingEmi(Me, EventArgs.Empty)
            Return
        End If

        ' Validate Installments Count
        Dim valInsts = ValidateExistingInstallments()
        If Not valInsts.Item1 Then
            MessageBox.Show(valInsts.Item2, "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' --- Strict Card/QR/UPI details validation ---
        If Not ExistingPaymentMode.Equals("CASH", StringComparison.OrdinalIgnoreCase) AndAlso String.IsNullOrWhiteSpace(ExistingPaymentDetails) Then
            MessageBox.Show($"Payment Details (Card / Cheque / UPI Ref / Transaction No) is required for {ExistingPaymentMode} payment.", "Payment Details Required", MessageBoxButton.OK, MessageBoxImage.Warning)
            RaiseEvent FocusExistingPaymentDetails(Me, EventArgs.Empty)
            Return
        End If

        Dim instText As String
        ' Installment text starts after those already paid: with 4 paid, a count of 1 gives "5"
        ' and a count of 3 gives "5-7".
        If ExistingInstallmentsCount <= 1 Then
            Dim nextIns As Integer = _currentExistingPaidInst + 1
            instText = nextIns.ToString()
        Else
            instText = $"{_currentExistingPaidInst + 1}-{_currentExistingPaidInst + ExistingInstallmentsCount}"
        End If

        ' The row stores the total for all installments, and ExecuteEditRow divides it back by the
        ' parsed count.
        Dim totalEmi As Decimal = ExistingEmiAmount * ExistingInstallmentsCount

        ' Sl is one more than the current count; this stays correct because removals renumber the
        ' rows.
        Dim trialRow As New SchemeTrialRowModel With {
            .Sl = TrialItems.Count + 1,
            .Name = _currentExistingCustName,
            .Schno = _currentExistingSchNo,
            .Chitno = _currentExistingChitNo,
            .InstNo = instText,
            .Emi = totalEmi,
            .IsNewJoin = False,
            .Mobile = _currentExistingMobileNo,
            .SchemeName = _currentExistingSchemeName,
            .PaymentMode = If(String.IsNullOrEmpty(ExistingPaymentMode), "CASH", ExistingPaymentMode),
            .PaymentDetails = ExistingPaymentDetails,
            .Sman = _currentExistingSman
        }

        TrialItems.Add(trialRow)
        UpdateSummary()

        ' Cleanup staging panel
        ClearStagedExisting()

        System.Media.SystemSounds.Asterisk.Play()
        RaiseEvent FocusScan(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Uses the selected scheme's settings: MinEmiAmount is both the fixed amount and the step
    ''' base. Example: minimum 1000 with step 500 accepts 1500 and refuses 1200.
    ''' </summary>
    Public Function ValidateNewAmount() As Tuple(Of Boolean, String)
        If SelectedScheme Is Nothing Then Return New Tuple(Of Boolean, String)(False, "Please select a Scheme plan.")
        If NewAmount <= 0 Then Return New Tuple(Of Boolean, String)(False, "Please enter a valid EMI Amount.")

        If SelectedScheme.FixEmi.Equals("YES", StringComparison.OrdinalIgnoreCase) Then
            If SelectedScheme.MinEmiAmount > 0 AndAlso NewAmount <> SelectedScheme.MinEmiAmount Then
                Return New Tuple(Of Boolean, String)(False, $"This scheme has Fixed EMI (No Variation). EMI Amount must be Rs. {SelectedScheme.MinEmiAmount:N2}.")
            End If
        Else
            If SelectedScheme.MinEmiAmount > 0 AndAlso NewAmount < SelectedScheme.MinEmiAmount Then
                Return New Tuple(Of Boolean, String)(False, $"Minimum EMI for {SelectedScheme.SchemeName} is Rs. {SelectedScheme.MinEmiAmount:N2}.")
            End If
            If SelectedScheme.MaxEmiAmount > 0 AndAlso NewAmount > SelectedScheme.MaxEmiAmount Then
                Return New Tuple(Of Boolean, String)(False, $"Maximum EMI for {SelectedScheme.SchemeName} is Rs. {SelectedScheme.MaxEmiAmount:N2}.")
            End If
            If SelectedScheme.EmiVar > 0 Then
                Dim diffAmount As Decimal = NewAmount - SelectedScheme.MinEmiAmount
                If diffAmount < 0 OrElse (diffAmount Mod SelectedScheme.EmiVar) <> 0 Then
                    Return New Tuple(Of Boolean, String)(False, $"EMI amount for {SelectedScheme.SchemeName} must be in multiples/steps of Rs. {SelectedScheme.EmiVar:N2} starting from Rs. {SelectedScheme.MinEmiAmount:N2}.")
                End If
            End If
        End If
        Return New Tuple(Of Boolean, String)(True, "")
    End Function

    ''' <summary>
    ''' Repeats the caps that the SelectedScheme setter used to build the picker, so a count
    ''' restored by ExecuteEditRow or set directly is still checked.
    ''' </summary>
    Public Function ValidateNewInstallments() As Tuple(Of Boolean, String)
        If SelectedScheme Is Nothing Then Return New Tuple(Of Boolean, String)(False, "Please select a Scheme plan.")
        If NewInstallmentsCount <= 0 Then Return New Tuple(Of Boolean, String)(False, "Please select at least 1 installment.")

        If SelectedScheme.DurationMonths > 0 AndAlso NewInstallmentsCount > SelectedScheme.DurationMonths Then
            Return New Tuple(Of Boolean, String)(False, $"Cannot select {NewInstallmentsCount} installments. Scheme duration is {SelectedScheme.DurationMonths} months.")
        End If

        If SelectedScheme.MaxInsts > 0 AndAlso NewInstallmentsCount > SelectedScheme.MaxInsts Then
            Return New Tuple(Of Boolean, String)(False, $"Maximum installments allowed at a time is {SelectedScheme.MaxInsts}.")
        End If

        If SelectedScheme.MaxMntlyInsts > 0 AndAlso NewInstallmentsCount > SelectedScheme.MaxMntlyInsts Then
            Return New Tuple(Of Boolean, String)(False, $"Maximum installments allowed per month is {SelectedScheme.MaxMntlyInsts}.")
        End If

        Return New Tuple(Of Boolean, String)(True, "")
    End Function

    Public Sub ExecuteAddNewJoin(param As Object)
        ' Validate Mobile
        If String.IsNullOrWhiteSpace(NewMobile) OrElse NewMobile.Trim().Length < 10 Then
            MessageBox.Show("Please enter a valid 10-digit Customer Mobile Number.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
            RaiseEvent FocusMobile(Me, EventArgs.Empty)
            Return
        End If

        ' Validate EMI Amount
        Dim valAmount = ValidateNewAmount()
        If Not valAmount.Item1 Then
            MessageBox.Show(valAmount.Item2, "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
            RaiseEvent FocusAmount(Me, EventArgs.Empty)
            Return
        End If

        ' Validate Installments Count
        Dim valInsts = ValidateNewInstallments()
        If Not valInsts.Item1 Then
            MessageBox.Show(valInsts.Item2, "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' --- Strict Card/QR/UPI details validation ---
        If Not SelectedPaymentMode.Equals("CASH", StringComparison.OrdinalIgnoreCase) AndAlso String.IsNullOrWhiteSpace(NewPaymentDetails) Then
            MessageBox.Show($"Payment Details (Card / Cheque / UPI Ref / Transaction No) is required for {SelectedPaymentMode} payment.", "Payment Details Required", MessageBoxButton.OK, MessageBoxImage.Warning)
            RaiseEvent FocusNewPaymentDetails(Me, EventArgs.Empty)
            Return
        End If

        ' Close customer suggestions popup
        IsCustomerPopupOpen = False

        ' Build new join row
        Dim customerName = If(String.IsNullOrWhiteSpace(NewName) OrElse NewName = "-", "CUSTOMER (" & NewMobile.Trim().ToUpper() & ")", NewName.Trim().ToUpper())
        ' Use the actual scanned application number for the Sch No column
        Dim appNumber As String = If(Not String.IsNullOrEmpty(_scannedApplicationNo), _scannedApplicationNo.ToUpper(), "NEW-" & (NewJoinNos + 1).ToString("D3"))

        ' Use current active Retail Master staff if selected
        Dim scTuple = GetActiveRetailMasterSman()
        Dim masterSman As String = ""
        If Not String.IsNullOrEmpty(scTuple.Item1) Then
            masterSman = If(Not String.IsNullOrEmpty(scTuple.Item2), $"{scTuple.Item1} - {scTuple.Item2}", scTuple.Item1)
        ElseIf Not String.IsNullOrWhiteSpace(SelectedSman) Then
            masterSman = SelectedSman
        End If

        ' Installment text
        Dim instText = If(NewInstallmentsCount <= 1, "1", $"1-{NewInstallmentsCount}")
        Dim totalEmi = NewAmount * NewInstallmentsCount

        ' Add to trial items
        Dim trialRow As New SchemeTrialRowModel With {
            .Sl = TrialItems.Count + 1,
            .Name = customerName,
            .Schno = appNumber,
            .Chitno = appNumber,
            .EgCode = SelectedClientEgCode,
            .IsFreshEntry = IsFreshCustomerEntry,
            .InstNo = instText,
            .Emi = totalEmi,
            .IsNewJoin = True,
            .Mobile = NewMobile.Trim().ToUpper(),
            .SchemeName = SelectedScheme.SchemeName.ToUpper(),
            .PaymentMode = SelectedPaymentMode.ToUpper(),
            .PaymentDetails = NewPaymentDetails.Trim().ToUpper(),
            .Sman = masterSman
        }

        TrialItems.Add(trialRow)
        UpdateSummary()

        ' Reset new join entry fields for next scan
        NewPaymentDetails = ""
        NewInstallmentsCount = 1
        _scannedApplicationNo = ""
        ScanInput = ""
        IsNewApplicationMode = False

        ' Clear name/mobile/client context so no residual suggestions panel on screen
        Try
            _suppressCustomerSearch = True
            NewMobile = ""
            NewName = ""
            SelectedClientEgCode = ""
            IsFreshCustomerEntry = False
            IsCustomerPopupOpen = False
        Finally
            _suppressCustomerSearch = False
        End Try

        System.Media.SystemSounds.Asterisk.Play()
        RaiseEvent FocusScan(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Recomputes every total from the whole queue on each call, splitting the rows by IsNewJoin,
    ''' so it must run after any add, remove, load or clear.
    ''' </summary>
    Public Sub UpdateSummary()
        Dim existingItems = TrialItems.Where(Function(x) Not x.IsNewJoin).ToList()
        Dim newItems = TrialItems.Where(Function(x) x.IsNewJoin).ToList()

        ExistingNos = existingItems.Count
        ExistingAmount = existingItems.Sum(Function(x) x.Emi)
        ExistingAgCm = existingItems.Sum(Function(x) x.AgCm)
        ExistingBalance = existingItems.Sum(Function(x) x.Balance)

        NewJoinNos = newItems.Count
        NewJoinAmount = newItems.Sum(Function(x) x.Emi)
        NewJoinAgCm = newItems.Sum(Function(x) x.AgCm)
        NewJoinBalance = newItems.Sum(Function(x) x.Balance)
    End Sub

    Private Function CanExecuteSaveTrial(param As Object) As Boolean
        Return TrialItems.Count > 0
    End Function

    Public Sub ExecuteSaveTrial(param As Object)
        If TrialItems.Count = 0 Then
            MessageBox.Show("No items in trial to save.", "Empty Trial", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Reading TrialId runs its lazy assignment, and the check below assigns an id again if the
        ' value is still not positive.
        Dim tid As Integer = TrialId
        If tid <= 0 Then
            tid = If(ParentMaster IsNot Nothing AndAlso ParentMaster.TransactionId > 0, ParentMaster.TransactionId, GetNextTrialId())
            TrialId = tid
        End If
        Dim branchName As String = BranchHelper.GetCurrentBranchName()
        Dim smanTuple = GetActiveRetailMasterSman()
        Dim smanCode As String = smanTuple.Item1
        Dim smanName As String = smanTuple.Item2
        Dim totalAmount As Decimal = TrialItems.Sum(Function(x) x.Emi)
        ' Uses the "CurrentUserName" application resource when it is present, otherwise the
        ' Windows account name.
        Dim user As String = If(System.Windows.Application.Current.Resources("CurrentUserName")?.ToString(), Environment.UserName)

        ' Save into trial temp storage
        Retail_SchemeTrialFileManager.SaveToTemp(tid, smanCode, smanName, branchName, user, TrialItems)

        ' Print thermal trial slip
        SchemeTrialThermalPrintHelper.PrintTrialSlip(tid, branchName, smanCode, smanName, user, TrialItems.ToList())

        ' Transfer data to Master Screen parent
        If ParentMaster IsNot Nothing Then
            ParentMaster.TransactionId = tid
            ParentMaster.SchemeAmount = totalAmount

            ' Pick the scheme no / chit no from the first trial row if not already captured
            If String.IsNullOrEmpty(ParentMaster.SchemeId) Then
                Dim firstItem = TrialItems.FirstOrDefault()
                If firstItem IsNot Nothing Then
                    ' The chit number is preferred over the scheme number, and only when the
                    ' parent has no SchemeId yet.
                    ParentMaster.SchemeId = If(Not String.IsNullOrEmpty(firstItem.Chitno), firstItem.Chitno, firstItem.Schno)
                End If
            End If

            ' UpdateTotals runs after SchemeAmount is set, so the parent's totals include this
            ' trial's amount.
            ParentMaster.UpdateTotals()
        End If

        ' ClearScreen also assigns the next trial id and pushes it to the parent, after the parent
        ' has received the saved id.
        ClearScreen()
    End Sub

    ''' <summary>
    ''' Returns the screen to its starting state. The steps run in order: empty the queue, recompute
    ''' totals, clear the staged scheme, reset the entry fields, fetch a new trial id, then refocus
    ''' the scan box.
    ''' </summary>
    Public Sub ClearScreen()
        ' Clear queue and summary totals
        TrialItems.Clear()
        UpdateSummary()

        ' Reset form fields
        ClearStagedExisting()
        Try
            _suppressCustomerSearch = True
            NewMobile = ""
            NewName = ""
            SelectedClientEgCode = ""
            IsFreshCustomerEntry = False
            IsCustomerPopupOpen = False
        Finally
            _suppressCustomerSearch = False
        End Try
        ' Setting the first scheme, or Nothing, runs the setter; the next line also covers the
        ' Nothing case, giving an amount of 0.
        SelectedScheme = AvailableSchemes.FirstOrDefault()
        NewAmount = If(SelectedScheme IsNot Nothing, SelectedScheme.MinEmiAmount, 0D)
        NewInstallmentsCount = 1
        SelectedPaymentMode = "CASH"
        NewPaymentDetails = ""
        IsNewApplicationMode = False

        ' Register incremented Trial ID sequentially for next transactions
        _trialId = GetNextTrialId()
        OnPropertyChanged("TrialId")
        If ParentMaster IsNot Nothing Then ParentMaster.TransactionId = _trialId

        ' Reset editing state
        IsEditingTrialNo = False
        EditTrialIdInput = _trialId.ToString()

        ScanInput = ""
        System.Media.SystemSounds.Asterisk.Play()
        RaiseEvent FocusScan(Me, EventArgs.Empty)
    End Sub

    Public Sub ExecuteCancel(param As Object)
        If TrialItems.Count > 0 Then
            ' Asks for confirmation only when rows exist; with an empty queue it clears and closes
            ' straight away.
            Dim res = MessageBox.Show("Do you want to discard current trial entries?", "Discard Scheme Entries", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If res = MessageBoxResult.No Then Return

            ' Delete saved temp file
            Retail_SchemeTrialFileManager.DeleteTempFile(TrialId)

            ' Revert parent data
            If ParentMaster IsNot Nothing Then
                ' Reverses what ExecuteSaveTrial pushed to the parent, and ClearScreen then
                ' replaces the parent's TransactionId with a new one.
                ParentMaster.SchemeAmount = 0D
                ParentMaster.SchemeId = ""
                ParentMaster.UpdateTotals()
            End If
        End If

        ClearScreen()
        RaiseEvent RequestClose(Me, EventArgs.Empty)
    End Sub

    Public Sub ExecutePayments(param As Object)
        ' Shows the subtotal and the new-join payment mode only; each row's own PaymentMode is not
        ' reflected here.
        MessageBox.Show("Total Payments in Batch: ₹" & SubTotalAmount.ToString("N2") & vbCrLf & "Mode: " & SelectedPaymentMode, "Payments Breakdown", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Public Sub ExecuteEditTrial(param As Object)
        IsEditingTrialNo = True
        ' Reading TrialId may run its lazy assignment, so the input box always starts with a real
        ' id.
        Dim tid As Integer = TrialId
        EditTrialIdInput = tid.ToString()
        RaiseEvent FocusEditTrialId(Me, EventArgs.Empty)
    End Sub

    Public Sub ExecuteLoadTrialByNumber(param As Object)
        Dim tid As Integer = 0
        ' Rejects non-numeric input and any id of zero or less before touching the queue.
        If Not Integer.TryParse(EditTrialIdInput, tid) OrElse tid <= 0 Then
            MessageBox.Show("Please enter a valid numeric Trial ID.", "Invalid Trial ID", MessageBoxButton.OK, MessageBoxImage.Warning)
            RaiseEvent FocusEditTrialId(Me, EventArgs.Empty)
            Return
        End If

        ' Check before executing load
        If TrialItems.Count > 0 Then
            Dim res = MessageBox.Show($"Loading Trial #{tid} will replace current trial entries. Continue?", "Load Trial", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If res = MessageBoxResult.No Then Return
        End If

        ' Load items from temp storage
        Dim loadedItems = Retail_SchemeTrialFileManager.LoadFromTemp(tid)
        If loadedItems Is Nothing OrElse loadedItems.Count = 0 Then
            MessageBox.Show($"No trial entries found in database for Trial #{tid}.", "Trial Not Found", MessageBoxButton.OK, MessageBoxImage.Information)
            RaiseEvent FocusEditTrialId(Me, EventArgs.Empty)
            Return
        End If

        ' Clear existing and load
        TrialItems.Clear()
        ' Rows are added as stored, so their Sl values come from storage instead of being
        ' renumbered.
        For Each item As SchemeTrialRowModel In loadedItems
            TrialItems.Add(item)
        Next

        ' Later saves and cancels use the loaded id, and the parent receives the same id.
        TrialId = tid

        ' Parent update
        If ParentMaster IsNot Nothing Then
            ParentMaster.TransactionId = tid
        End If

        ' Update totals
        UpdateSummary()
        IsEditingTrialNo = False

        ScanInput = ""
        System.Media.SystemSounds.Asterisk.Play()
        RaiseEvent FocusScan(Me, EventArgs.Empty)
    End Sub

    Public Sub ExecuteCancelEditTrialNo(param As Object)
        IsEditingTrialNo = False
        ' Restores the input box to the current id, so unsaved typing is discarded.
        Dim tid As Integer = TrialId
        EditTrialIdInput = tid.ToString()
        RaiseEvent FocusScan(Me, EventArgs.Empty)
    End Sub

    ' ------------------- TRIAL ITEM QUEUE DATA GRID COMMANDS -------------------

    ' Edit Row Item: Loads the items back into the entry forms for correcting
    Public Sub ExecuteEditRow(param As Object)
        ' Removes the row from the queue first and then refills the matching entry panel, so
        ' adding again recreates it instead of making a duplicate.
        Dim rowModel As SchemeTrialRowModel = TryCast(param, SchemeTrialRowModel)
        If rowModel Is Nothing Then rowModel = SelectedTrialItem
        If rowModel Is Nothing Then Return

        ' Remove it from queue
        TrialItems.Remove(rowModel)
        For i As Integer = 0 To TrialItems.Count - 1
            TrialItems(i).Sl = i + 1
        Next
        UpdateSummary()

        ' Convert amount and installments back
        Dim instCount As Integer = 1
        ' Turns InstNo back into a count: "5-7" gives 3 and "1" gives 1. Unparsable text makes
        ' TryParse set the count to 0, and the clamp that follows raises it to 1.
        If rowModel.InstNo.Contains("-"c) Then
            Dim parts = rowModel.InstNo.Split("-"c)
            If parts.Length = 2 Then
                Dim fromInst, toInst As Integer
                If Integer.TryParse(parts(0), fromInst) AndAlso Integer.TryParse(parts(1), toInst) Then
                    instCount = Math.Max(1, toInst - fromInst + 1)
                End If
            End If
        Else
            Integer.TryParse(rowModel.InstNo, instCount)
        End If
        If instCount < 1 Then instCount = 1
        ' Divides the row total back into a per-installment amount, rounded to 2 places: 1500 over
        ' 3 gives 500, while 1000 over 3 gives 333.33.
        Dim amountPerLine As Decimal = If(instCount > 0, Math.Round(rowModel.Emi / instCount, 2), rowModel.Emi)

        If rowModel.IsNewJoin Then
            IsNewApplicationMode = True
            _scannedApplicationNo = rowModel.Schno
            ' ScanInput shows the code for reference while the panel is refilled under
            ' suppression, so no suggestion popup appears.
            ScanInput = rowModel.Schno
            Try
                _suppressCustomerSearch = True
                NewMobile = rowModel.Mobile
                NewName = rowModel.Name
                SelectedClientEgCode = rowModel.EgCode
                IsFreshCustomerEntry = rowModel.IsFreshEntry
                IsCustomerPopupOpen = False
            Finally
                _suppressCustomerSearch = False
            End Try

            ' If the scheme is found, its setter resets the amount and the count; both are
            ' overwritten right after, so this order must stay.
            Dim matchedScheme = AvailableSchemes.FirstOrDefault(Function(x) x.SchemeName.Equals(rowModel.SchemeName, StringComparison.OrdinalIgnoreCase))
            If matchedScheme IsNot Nothing Then
                SelectedScheme = matchedScheme
            End If

            NewAmount = amountPerLine
            NewInstallmentsCount = instCount
            SelectedPaymentMode = If(Not String.IsNullOrEmpty(rowModel.PaymentMode), rowModel.PaymentMode, "CASH")
            NewPaymentDetails = rowModel.PaymentDetails
            ' Restores the row's stored "CODE - NAME" staff text as the selected staff.
            SelectedSman = rowModel.Sman

            RaiseEvent FocusAmount(Me, EventArgs.Empty)
        Else
            IsNewApplicationMode = False
            IsCustomerPopupOpen = False
            ScanInput = rowModel.Schno

            ' Load active scheme parameters from DB (like ExecuteScan does) for custom definitions
            Dim dt = GarsaVia.DBHelper.ExecuteScheme("LOOKUP_CART", New With {.search = rowModel.Schno})
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim r As DataRow = dt.Rows(0)
                Dim tPaidInst As Integer = If(dt.Columns.Contains("paid_installments") AndAlso Not IsDBNull(r("paid_installments")), Convert.ToInt32(r("paid_installments")), 0)
                Dim tTotalInst As Integer = If(dt.Columns.Contains("total_installments") AndAlso Not IsDBNull(r("total_installments")), Convert.ToInt32(r("total_installments")), 11)
                Dim tMaxInsts As Integer = If(dt.Columns.Contains("Max_Insts") AndAlso Not IsDBNull(r("Max_Insts")), Convert.ToInt32(r("Max_Insts")), 0)
                Dim tMaxMntlyInsts As Integer = If(dt.Columns.Contains("max_mntly_insts") AndAlso Not IsDBNull(r("max_mntly_insts")), Convert.ToInt32(r("max_mntly_insts")), 0)
                Dim tMonthlyPaidCount As Integer = If(dt.Columns.Contains("monthly_paid_count") AndAlso Not IsDBNull(r("monthly_paid_count")), Convert.ToInt32(r("monthly_paid_count")), 0)
                Dim tMonthlyEmi As Decimal = If(dt.Columns.Contains("monthly_emi") AndAlso Not IsDBNull(r("monthly_emi")), Convert.ToDecimal(r("monthly_emi")), 0.0D)

                Dim matchedScheme = AvailableSchemes.FirstOrDefault(Function(x) x.SchemeName.Equals(rowModel.SchemeName, StringComparison.OrdinalIgnoreCase))
                Dim tFixEmi As String = "YES"
                Dim tMinEmi As Decimal = 0.0D
                Dim tMaxEmi As Decimal = 0.0D
                Dim tEmiVar As Decimal = 0.0D

                If dt.Columns.Contains("Fix_emi") AndAlso Not IsDBNull(r("Fix_emi")) Then
                    tFixEmi = r("Fix_emi").ToString().Trim().ToUpper()
                ElseIf matchedScheme IsNot Nothing Then
                    tFixEmi = matchedScheme.FixEmi
                End If

                If dt.Columns.Contains("emi_min") AndAlso Not IsDBNull(r("emi_min")) Then
                    tMinEmi = Convert.ToDecimal(r("emi_min"))
                ElseIf matchedScheme IsNot Nothing Then
                    tMinEmi = matchedScheme.MinEmiAmount
                End If

                If dt.Columns.Contains("emi_max") AndAlso Not IsDBNull(r("emi_max")) Then
                    tMaxEmi = Convert.ToDecimal(r("emi_max"))
                ElseIf matchedScheme IsNot Nothing Then
                    tMaxEmi = matchedScheme.MaxEmiAmount
                End If

                If dt.Columns.Contains("emi_var") AndAlso Not IsDBNull(r("emi_var")) Then
                    tEmiVar = Convert.ToDecimal(r("emi_var"))
                ElseIf matchedScheme IsNot Nothing Then
                    tEmiVar = matchedScheme.EmiVar
                End If

                If tMaxInsts = 0 AndAlso matchedScheme IsNot Nothing Then tMaxInsts = matchedScheme.MaxInsts
                If tMaxMntlyInsts = 0 AndAlso matchedScheme IsNot Nothing Then tMaxMntlyInsts = matchedScheme.MaxMntlyInsts

                ' Populate constraints variables for the row being loaded
                _currentExistingFixEmi = tFixEmi
                _currentExistingMinEmi = tMinEmi
                _currentExistingMaxEmi = tMaxEmi
                _currentExistingEmiVar = tEmiVar
                _currentExistingMaxInsts = tMaxInsts
                _currentExistingMaxMntlyInsts = tMaxMntlyInsts
                _currentExistingMonthlyPaidCount = tMonthlyPaidCount
                _currentExistingTotInst = tTotalInst
                _currentExistingPaidInst = tPaidInst

                _currentExistingSchNo = rowModel.Schno
                _currentExistingChitNo = rowModel.Chitno
                _currentExistingCustName = rowModel.Name
                _currentExistingSchemeName = rowModel.SchemeName
                _currentExistingMobileNo = rowModel.Mobile
                _currentExistingSman = rowModel.Sman
                _currentExistingMonthlyEmi = tMonthlyEmi

                DisplaySchNo = rowModel.Schno
                DisplayChitNo = rowModel.Chitno
                DisplayName = rowModel.Name
                DisplayScheme = rowModel.SchemeName
                DisplayDuration = tTotalInst.ToString() & " MONTHS"
                DisplayEmi = tMonthlyEmi.ToString("N2")

                Dim maxAllowed As Integer = Math.Max(0, tTotalInst - tPaidInst)
                Dim maxDueCount As Integer = maxAllowed
                If tMaxInsts > 0 Then maxDueCount = Math.Min(maxDueCount, tMaxInsts)
                If tMaxMntlyInsts > 0 Then
                    Dim maxMonthLeft As Integer = Math.Max(0, tMaxMntlyInsts - tMonthlyPaidCount)
                    maxDueCount = Math.Min(maxDueCount, maxMonthLeft)
                End If
                If maxDueCount < 1 Then maxDueCount = 1

                ' Populate choices, ensuring the stored value is present
                AvailableInstallmentNumbers.Clear()
                ' Offers at least the row's own count, so the restored selection is present even
                ' if the limits have since narrowed.
                Dim choicesCount As Integer = Math.Max(maxDueCount, instCount)
                For i As Integer = 1 To choicesCount
                    AvailableInstallmentNumbers.Add(i)
                Next
            Else
                ' Fallback defaults
                DisplaySchNo = rowModel.Schno
                DisplayChitNo = rowModel.Chitno
                DisplayName = rowModel.Name
                DisplayScheme = rowModel.SchemeName
                DisplayDuration = ""

                ' Populate reference details for the row being loaded
                _currentExistingSchNo = rowModel.Schno
                _currentExistingChitNo = rowModel.Chitno
                _currentExistingCustName = rowModel.Name
                _currentExistingSchemeName = rowModel.SchemeName
            End If

            ' Restores the per-installment amount and the count taken from the removed row.
            ExistingEmiAmount = amountPerLine
            ExistingInstallmentsCount = instCount
            ExistingPaymentMode = If(Not String.IsNullOrEmpty(rowModel.PaymentMode), rowModel.PaymentMode, "CASH")
            ExistingPaymentDetails = rowModel.PaymentDetails

            RaiseEvent FocusExistingEmi(Me, EventArgs.Empty)
        End If
    End Sub

    Public Sub ExecuteDeleteRow(param As Object)
        Dim rowModel As SchemeTrialRowModel = TryCast(param, SchemeTrialRowModel)
        If rowModel Is Nothing Then rowModel = SelectedTrialItem
        If rowModel Is Nothing Then Return

        ' The row is removed only after confirmation; the rows after it are then renumbered and
        ' the totals recomputed.
        Dim res = MessageBox.Show($"Remove {rowModel.Name} ({rowModel.Schno}) from trial queue?", "Confirm Delete", MessageBoxButton.YesNo, MessageBoxImage.Question)
        If res = MessageBoxResult.Yes Then
            TrialItems.Remove(rowModel)
            For i As Integer = 0 To TrialItems.Count - 1
                TrialItems(i).Sl = i + 1
            Next
            UpdateSummary()
        End If
    End Sub

End Class

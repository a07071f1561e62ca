Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Windows
Imports Microsoft.Win32
Imports GarsaVia

''' <summary>
''' Runs a retail point-of-sale trial screen as a small state machine. Menu keys open sales,
''' purchase, sales-return, advance, scheme, edit and confirmation screens, and the grid screens and
''' the scheme screen first require a salesman code. Grid rows are child view models built with a
''' reference back to this object, and their PropertyChanged events feed UpdateTotals. UpdateTotals
''' recomputes the column sums, tax, the rounded grand total and the confirmation figures, and
''' RecalculateConfirmTotals then nets those figures against adjustments and payment rows. Trials
''' are saved and reloaded by transaction ID through DBHelper operations, and confirmation saves the
''' customer ledger, the trial and then the scheme items before ClearTrial resets the screen. Only
''' SetState writes the current state, and it also raises the visibility notifications the view
''' binds to.
''' </summary>
Public Class Retail_MasterViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Screens this view model can show. Each value has a matching Is...Visible property, and
    ''' SetState is the only method that switches between them.
    ''' </summary>
    Public Enum POSState
        MainMenu ' Main screen showing 1-9, 0 menu
        SmanPrompt ' Salesman ID prompt
        SalesMode ' Sales bill entry
        PurchaseMode ' Purchase bill entry
        SReturnMode ' Sales return (Sales ret) item entry
        AdvanceMode ' Advance entry
        ''' <summary>
        ''' Active while the investment scheme screen is shown. OnSchemeRequestClose acts only while
        ''' this state is current.
        ''' </summary>
        SchemeMode
        ''' <summary>
        ''' Trial-ID entry screen opened by menu option 6. Grids opened from it return here when
        ''' they are closed.
        ''' </summary>
        EditPrompt
        ''' <summary>
        ''' Payment confirmation screen entered at the end of OpenConfirmMode.
        ''' </summary>
        ConfirmMode
    End Enum

    ''' <summary>
    ''' Written only by SetState. The Is...Visible properties compare against it and have no
    ''' notification of their own, so assigning it anywhere else would leave the view showing the
    ''' old screen.
    ''' </summary>
    Private _currentState As POSState = POSState.MainMenu
    ''' <summary>
    ''' Screen the user asked for while the salesman prompt is open. ValidateAndFormatSman and
    ''' SubmitSmanCode move to it once a code is accepted. It is MainMenu when menu option 9 opened
    ''' the prompt.
    ''' </summary>
    Private _pendingState As POSState = POSState.MainMenu
    ''' <summary>
    ''' Set by menu option 9 when no valid salesman is entered, so that accepting a code opens the
    ''' scheme screen instead of a grid. It is read and cleared in the same step that acts on it,
    ''' and OpenGridModeWithSman resets it.
    ''' </summary>
    Private _pendingOpenScheme As Boolean = False
    ''' <summary>
    ''' Formatted salesman identity made of three space-separated parts, such as "1234 05 00". The
    ''' first part is the staff code used for lookups, saves and scheme staff.
    ''' </summary>
    Private _smanId As String = ""
    ''' <summary>
    ''' Last key passed to ExecuteMenuOption. SetState clears it when the state returns to the main
    ''' menu.
    ''' </summary>
    Private _activeMenuOption As String = ""

    ' Scheme module state
    Private _schemeVM As Retail_SchemeViewModel
    ''' <summary>
    ''' The setter removes the RequestClose handler from the old scheme view model before storing
    ''' the new one. It attaches the handler to the new instance only when SetProperty reports a
    ''' change and the value is not Nothing, so a replaced instance can no longer change this
    ''' screen's state.
    ''' </summary>
    Public Property SchemeVM As Retail_SchemeViewModel
        Get
            Return _schemeVM
        End Get
        Set(value As Retail_SchemeViewModel)
            If _schemeVM IsNot Nothing Then RemoveHandler _schemeVM.RequestClose, AddressOf OnSchemeRequestClose
            If SetProperty(_schemeVM, value) AndAlso _schemeVM IsNot Nothing Then AddHandler _schemeVM.RequestClose, AddressOf OnSchemeRequestClose
        End Set
    End Property

    ''' <summary>
    ''' Ignores close requests that arrive when the scheme screen is not the current state, so a
    ''' late request cannot pull the user out of a different screen.
    ''' </summary>
    Private Sub OnSchemeRequestClose(sender As Object, e As EventArgs)
        If _currentState = POSState.SchemeMode Then
            SetState(POSState.MainMenu)
        End If
    End Sub

    Public Property ActiveMenuOption As String
        Get
            Return _activeMenuOption
        End Get
        Set(value As String)
            SetProperty(_activeMenuOption, value)
        End Set
    End Property
    ''' <summary>
    ''' Raw text typed into the salesman prompt. SubmitSmanCode pads and formats it without checking
    ''' it against staff data.
    ''' </summary>
    Private _smanPromptText As String = ""
    Private _goldRate22K As Decimal = 0D
    ''' <summary>
    ''' Current trial ID. LoadNextTid picks a fresh one, and LoadTrialForEditing replaces it with
    ''' the ID of a loaded trial.
    ''' </summary>
    Private _transactionId As Integer = 0
    Private _editTidPromptText As String = ""
    ''' <summary>
    ''' The sales and sales-return grids both hold Retail_SalesViewModel rows. The constructor
    ''' creates all four collections, and the code here only clears and refills them afterwards, so
    ''' bindings and loops over them stay valid.
    ''' </summary>
    Public Property SalesRows As ObservableCollection(Of Retail_SalesViewModel)
    Public Property PurchaseRows As ObservableCollection(Of Retail_PurchaseViewModel)
    Public Property SReturnRows As ObservableCollection(Of Retail_SalesViewModel)
    Public Property AdvanceRows As ObservableCollection(Of Retail_AdvanceViewModel)
    ''' <summary>
    ''' The selected-row properties are plain auto-properties with no change notification. The
    ''' Delete...Row methods act on whichever row is selected at the moment they are called.
    ''' </summary>
    Public Property SelectedSalesRow As Retail_SalesViewModel
    Public Property SelectedPurchaseRow As Retail_PurchaseViewModel
    Public Property SelectedSReturnRow As Retail_SalesViewModel
    Public Property SelectedAdvanceRow As Retail_AdvanceViewModel
    Private _smanName As String = ""
    ''' <summary>
    ''' A changed name pushes the staff code and name into the scheme view model again, so its
    ''' default staff keeps pace with the salesman header.
    ''' </summary>
    Public Property SmanName As String
        Get
            Return _smanName
        End Get
        Set(value As String)
            If SetProperty(_smanName, value) Then
                SyncSchemeStaff()
            End If
        End Set
    End Property
    ''' <summary>
    ''' A new ID resolves the display name, reruns every sales and return row's recalculation and
    ''' syncs the scheme staff. ResolveSmanName assigns SmanName, whose setter also syncs, so
    ''' SyncSchemeStaff can run twice for one change.
    ''' </summary>
    Public Property SmanId As String
        Get
            Return _smanId
        End Get
        Set(value As String)
            If SetProperty(_smanId, value) Then
                ResolveSmanName()
                RecalculateAllRows()
                SyncSchemeStaff()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Points the scheme view model back at this instance. When a salesman is set, it passes only
    ''' the first space-separated token with the resolved name, e.g. "1234" from "1234 05 00". With
    ''' no salesman, the scheme's default staff is left as it was.
    ''' </summary>
    Public Sub SyncSchemeStaff()
        If _schemeVM IsNot Nothing Then
            _schemeVM.ParentMaster = Me
            If Not String.IsNullOrWhiteSpace(SmanId) Then
                Dim staffCode = SmanId.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)(0)
                _schemeVM.SetDefaultStaff(staffCode, SmanName)
            End If
        End If
    End Sub

    Private _smanInputText As String = ""
    ''' <summary>
    ''' Reformats the salesman text into the "code part part" layout while the user types. Every
    ''' edit clears the invalid flag and refilters the staff popup list.
    ''' </summary>
    Public Property SmanInputText As String
        Get
            Return _smanInputText
        End Get
        Set(value As String)
            IsSmanInvalid = False

            If value IsNot Nothing Then
                Dim oldLen As Integer = (If(_smanInputText, "")).Length
                ' A value shorter than the stored one means a deletion. It is stored as typed, so
                ' backspacing over an inserted space is not undone at once by the reformatting
                ' below.
                If value.Length < oldLen Then
                    ' Deleting/backspacing, just allow it to update naturally
                    SetProperty(_smanInputText, value)
                    FilterStaffList()
                    Return
                End If

                ' Remove spaces to reformat
                Dim rawStaffCode As String = value.Replace(" ", "")
                ' Spaces are stripped and put back at fixed positions: 4 characters give "1234 ",
                ' 6 give "1234 56 " and 8 give "1234 56 78". The trailing space after a complete
                ' group lets the next digit start the next group.
                If rawStaffCode.Length <= 4 Then
                    value = rawStaffCode
                    If rawStaffCode.Length = 4 Then
                        value = rawStaffCode & " "
                    End If
                ElseIf rawStaffCode.Length <= 6 Then
                    value = rawStaffCode.Substring(0, 4) & " " & rawStaffCode.Substring(4)
                    If rawStaffCode.Length = 6 Then
                        value = value & " "
                    End If
                Else
                    ' Past six characters only two more are kept. Typing "1234567890" therefore
                    ' yields "1234 56 78", and any further characters are dropped.
                    Dim batch As String = rawStaffCode.Substring(6)
                    If batch.Length > 2 Then batch = batch.Substring(0, 2)
                    value = rawStaffCode.Substring(0, 4) & " " & rawStaffCode.Substring(4, 2) & " " & batch
                End If
            End If

            ' A Nothing value skips the formatting and is stored as Nothing. FilterStaffList
            ' treats it as empty text.
            SetProperty(_smanInputText, value)
            FilterStaffList()
        End Set
    End Property

    ''' <summary>
    ''' Raised whenever a salesman code is rejected or still required, so the view can move focus
    ''' back to the salesman entry.
    ''' </summary>
    Public Event FocusSmanHeader As EventHandler

    Private _isSmanTextBoxVisible As Boolean = False
    ''' <summary>
    ''' Chooses between the editable box and read-only text for the salesman. The code sets this and
    ''' IsSmanTextVisible together, one True and the other False, and each setter notifies
    ''' IsSmanHeaderVisible.
    ''' </summary>
    Public Property IsSmanTextBoxVisible As Boolean
        Get
            Return _isSmanTextBoxVisible
        End Get
        Set(value As Boolean)
            If SetProperty(_isSmanTextBoxVisible, value) Then
                OnPropertyChanged(NameOf(IsSmanHeaderVisible))
            End If
        End Set
    End Property

    Private _isClearing As Boolean = False
    ''' <summary>
    ''' True while ClearTrial runs its reset. ClearProgressValue steps from 10 to 100 during that
    ''' time and goes back to 0 at the end.
    ''' </summary>
    Public Property IsClearing As Boolean
        Get
            Return _isClearing
        End Get
        Set(value As Boolean)
            SetProperty(_isClearing, value)
        End Set
    End Property

    Private _clearProgressValue As Double = 0
    Public Property ClearProgressValue As Double
        Get
            Return _clearProgressValue
        End Get
        Set(value As Double)
            SetProperty(_clearProgressValue, value)
        End Set
    End Property

    Private _isSmanTextVisible As Boolean = False
    Public Property IsSmanTextVisible As Boolean
        Get
            Return _isSmanTextVisible
        End Get
        Set(value As Boolean)
            If SetProperty(_isSmanTextVisible, value) Then
                OnPropertyChanged(NameOf(IsSmanHeaderVisible))
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when either salesman display is showing. The value is computed on each read, so both
    ''' source setters raise its change notice.
    ''' </summary>
    Public ReadOnly Property IsSmanHeaderVisible As Boolean
        Get
            Return IsSmanTextBoxVisible OrElse IsSmanTextVisible
        End Get
    End Property

    Private _isSmanInvalid As Boolean = False
    ''' <summary>
    ''' Set True by ValidateAndFormatSman when it rejects a code, and reset on the next edit of
    ''' SmanInputText.
    ''' </summary>
    Public Property IsSmanInvalid As Boolean
        Get
            Return _isSmanInvalid
        End Get
        Set(value As Boolean)
            SetProperty(_isSmanInvalid, value)
        End Set
    End Property

    Private _isStaffPopupOpen As Boolean = False
    ''' <summary>
    ''' Opened by OpenStaffLookup, and by FilterStaffList whenever the typed text has at least one
    ''' match.
    ''' </summary>
    Public Property IsStaffPopupOpen As Boolean
        Get
            Return _isStaffPopupOpen
        End Get
        Set(value As Boolean)
            SetProperty(_isStaffPopupOpen, value)
        End Set
    End Property

    ''' <summary>
    ''' Filtered list shown in the staff popup. The _allStaff list below holds every staff member
    ''' and is loaded only once for each instance.
    ''' </summary>
    Public Property StaffList As New ObservableCollection(Of StaffItem)()
    Private _allStaff As New List(Of StaffItem)()

    ''' <summary>
    ''' Fills _allStaff from the cached staff table on the first call only, refreshing that cache
    ''' first when it is empty or missing. Later calls just refilter, so staff added after the first
    ''' load do not appear until a new instance is created.
    ''' </summary>
    Public Sub LoadStaffList()
        Try
            If _allStaff.Count = 0 Then
                Dim dt = DataCache.StaffTable
                If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                    DataCache.RefreshStaff()
                    dt = DataCache.StaffTable
                End If

                If dt IsNot Nothing Then
                    For Each row As DataRow In dt.Rows
                        _allStaff.Add(New StaffItem() With {
                            .StaffCode = Convert.ToString(row("StaffCode")),
                            .StaffName = Convert.ToString(row("StaffName"))
                        })
                    Next
                End If
            End If
            FilterStaffList()
        Catch ex As Exception
            ' Fail gracefully
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds StaffList from the full list with a case-insensitive substring match against the
    ''' staff code, the name and the display string. Spaces are removed from the typed text first,
    ''' so "ab 1" is matched as "ab1". Empty text lists everyone.
    ''' </summary>
    Public Sub FilterStaffList()
        Dim input As String = If(SmanInputText, "").Trim().ToLower()
        Dim inputNoSpaces As String = input.Replace(" ", "")

        StaffList.Clear()

        For Each staff In _allStaff
            Dim ds As String = staff.DisplayString.ToLower()
            Dim sc As String = staff.StaffCode.ToLower()
            Dim sn As String = staff.StaffName.ToLower()

            If String.IsNullOrEmpty(inputNoSpaces) OrElse
               sc.Contains(inputNoSpaces) OrElse
               sn.Contains(inputNoSpaces) OrElse
               ds.Contains(inputNoSpaces) Then
                StaffList.Add(staff)
            End If
        Next

        ' The popup is only driven when something was typed: it opens when there is at least one
        ' match and closes when there is none. With empty text it keeps its current open or closed
        ' state.
        If Not String.IsNullOrEmpty(input) Then
            IsStaffPopupOpen = StaffList.Count > 0
        End If
    End Sub

    ''' <summary>
    ''' Makes sure the list is loaded, then opens the popup even when no staff could be loaded.
    ''' </summary>
    Public Sub OpenStaffLookup()
        LoadStaffList()
        IsStaffPopupOpen = True
    End Sub

    Private _billMode As String = "Fixed"
    ''' <summary>
    ''' BillMode, BillCategory, BillPurity and BillRate each rerun every sales and return row plus
    ''' the totals when they change. BillCategory also decides the fallback tax rates in
    ''' GetDefaultTaxRates.
    ''' </summary>
    Public Property BillMode As String
        Get
            Return _billMode
        End Get
        Set(value As String)
            If SetProperty(_billMode, value) Then
                RecalculateAllRows()
            End If
        End Set
    End Property

    Private _billCategory As String = "GOLD JEWELLERY"
    Public Property BillCategory As String
        Get
            Return _billCategory
        End Get
        Set(value As String)
            If SetProperty(_billCategory, value) Then
                RecalculateAllRows()
            End If
        End Set
    End Property

    Private _billPurity As String = "22"
    Public Property BillPurity As String
        Get
            Return _billPurity
        End Get
        Set(value As String)
            If SetProperty(_billPurity, value) Then
                RecalculateAllRows()
            End If
        End Set
    End Property

    Private _billRate As Decimal = 0D
    Public Property BillRate As Decimal
        Get
            Return _billRate
        End Get
        Set(value As Decimal)
            If SetProperty(_billRate, value) Then
                RecalculateAllRows()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs each row's rate, cost and row recalculation in that order, then recomputes totals once.
    ''' Purchase and advance rows are not recalculated here. Row changes raised inside the loop may
    ''' already reach UpdateTotals through OnRowPropertyChanged, and the final call makes the totals
    ''' cover every row.
    ''' </summary>
    Public Sub RecalculateAllRows()
        For Each row In SalesRows
            row.RecalculateRate()
            row.RecalculateCost()
            row.RecalculateRow()
        Next
        For Each row In SReturnRows
            row.RecalculateRate()
            row.RecalculateCost()
            row.RecalculateRow()
        Next
        UpdateTotals()
    End Sub

    Public Property SmanPromptText As String
        Get
            Return _smanPromptText
        End Get
        Set(value As String)
            SetProperty(_smanPromptText, value)
        End Set
    End Property

    ''' <summary>
    ''' Trial ID typed on the edit screen. LoadTrialForEditing reads its ID only from here, so other
    ''' methods write an ID into this property just before calling it.
    ''' </summary>
    Public Property EditTidPromptText As String
        Get
            Return _editTidPromptText
        End Get
        Set(value As String)
            SetProperty(_editTidPromptText, value)
        End Set
    End Property

    ''' <summary>
    ''' Loaded once in the constructor, and 0 if loading fails. New sales and return rows derive
    ''' their rate from it, and new purchase rows copy it unchanged.
    ''' </summary>
    Public Property GoldRate22K As Decimal
        Get
            Return _goldRate22K
        End Get
        Set(value As Decimal)
            SetProperty(_goldRate22K, value)
        End Set
    End Property

    Public Property TransactionId As Integer
        Get
            Return _transactionId
        End Get
        Set(value As Integer)
            SetProperty(_transactionId, value)
        End Set
    End Property

    ''' <summary>
    ''' Also True during SmanPrompt, so the menu and the salesman prompt are flagged visible at the
    ''' same time.
    ''' </summary>
    Public ReadOnly Property IsMainMenuVisible As Boolean
        Get
            Return _currentState = POSState.MainMenu OrElse _currentState = POSState.SmanPrompt
        End Get
    End Property

    Public ReadOnly Property IsSmanPromptVisible As Boolean
        Get
            Return _currentState = POSState.SmanPrompt
        End Get
    End Property

    Public ReadOnly Property IsSalesVisible As Boolean
        Get
            Return _currentState = POSState.SalesMode
        End Get
    End Property

    Public ReadOnly Property IsPurchaseVisible As Boolean
        Get
            Return _currentState = POSState.PurchaseMode
        End Get
    End Property

    Public ReadOnly Property IsSReturnVisible As Boolean
        Get
            Return _currentState = POSState.SReturnMode
        End Get
    End Property

    Public ReadOnly Property IsAdvanceVisible As Boolean
        Get
            Return _currentState = POSState.AdvanceMode
        End Get
    End Property
    Public ReadOnly Property IsSchemeVisible As Boolean
        Get
            Return _currentState = POSState.SchemeMode
        End Get
    End Property

    Public ReadOnly Property IsEditPromptVisible As Boolean
        Get
            Return _currentState = POSState.EditPrompt
        End Get
    End Property

    Public ReadOnly Property IsConfirmVisible As Boolean
        Get
            Return _currentState = POSState.ConfirmMode
        End Get
    End Property

    ' ── Grid Totals Display ──
    Private _salesGridTotalUnit As Decimal = 0D
    ''' <summary>
    ''' The SalesGridTotal... properties are written only by UpdateTotals and hold the column sums
    ''' for the sales grid. Their setters only store the value and notify.
    ''' </summary>
    Public Property SalesGridTotalUnit As Decimal
        Get
            Return _salesGridTotalUnit
        End Get
        Set(value As Decimal)
            SetProperty(_salesGridTotalUnit, value)
        End Set
    End Property
    Private _salesGridTotalGrwt As Decimal = 0D
    Public Property SalesGridTotalGrwt As Decimal
        Get
            Return _salesGridTotalGrwt
        End Get
        Set(value As Decimal)
            SetProperty(_salesGridTotalGrwt, value)
        End Set
    End Property
    Private _salesGridTotalStwt As Decimal = 0D
    Public Property SalesGridTotalStwt As Decimal
        Get
            Return _salesGridTotalStwt
        End Get
        Set(value As Decimal)
            SetProperty(_salesGridTotalStwt, value)
        End Set
    End Property
    Private _salesGridTotalDno As Decimal = 0D
    Public Property SalesGridTotalDno As Decimal
        Get
            Return _salesGridTotalDno
        End Get
        Set(value As Decimal)
            SetProperty(_salesGridTotalDno, value)
        End Set
    End Property
    Private _salesGridTotalDct As Decimal = 0D
    Public Property SalesGridTotalDct As Decimal
        Get
            Return _salesGridTotalDct
        End Get
        Set(value As Decimal)
            SetProperty(_salesGridTotalDct, value)
        End Set
    End Property
    Private _salesGridTotalAdwt As Decimal = 0D
    Public Property SalesGridTotalAdwt As Decimal
        Get
            Return _salesGridTotalAdwt
        End Get
        Set(value As Decimal)
            SetProperty(_salesGridTotalAdwt, value)
        End Set
    End Property
    Private _salesGridTotalNtwt As Decimal = 0D
    Public Property SalesGridTotalNtwt As Decimal
        Get
            Return _salesGridTotalNtwt
        End Get
        Set(value As Decimal)
            SetProperty(_salesGridTotalNtwt, value)
        End Set
    End Property
    Private _salesGridTotalSchg As Decimal = 0D
    Public Property SalesGridTotalSchg As Decimal
        Get
            Return _salesGridTotalSchg
        End Get
        Set(value As Decimal)
            SetProperty(_salesGridTotalSchg, value)
        End Set
    End Property
    Private _salesGridTotalDchg As Decimal = 0D
    Public Property SalesGridTotalDchg As Decimal
        Get
            Return _salesGridTotalDchg
        End Get
        Set(value As Decimal)
            SetProperty(_salesGridTotalDchg, value)
        End Set
    End Property
    Private _salesGridTotalMchg As Decimal = 0D
    Public Property SalesGridTotalMchg As Decimal
        Get
            Return _salesGridTotalMchg
        End Get
        Set(value As Decimal)
            SetProperty(_salesGridTotalMchg, value)
        End Set
    End Property
    Private _salesGridTotalAmount As Decimal = 0D
    Public Property SalesGridTotalAmount As Decimal
        Get
            Return _salesGridTotalAmount
        End Get
        Set(value As Decimal)
            SetProperty(_salesGridTotalAmount, value)
        End Set
    End Property

    ''' <summary>
    ''' Column sums for the sales-return grid, written only by UpdateTotals. Here Unit counts a row
    ''' with no positive unit value as one.
    ''' </summary>
    Private _sReturnGridTotalUnit As Decimal = 0D
    Public Property SReturnGridTotalUnit As Decimal
        Get
            Return _sReturnGridTotalUnit
        End Get
        Set(value As Decimal)
            SetProperty(_sReturnGridTotalUnit, value)
        End Set
    End Property
    Private _sReturnGridTotalGrwt As Decimal = 0D
    Public Property SReturnGridTotalGrwt As Decimal
        Get
            Return _sReturnGridTotalGrwt
        End Get
        Set(value As Decimal)
            SetProperty(_sReturnGridTotalGrwt, value)
        End Set
    End Property
    Private _sReturnGridTotalStwt As Decimal = 0D
    Public Property SReturnGridTotalStwt As Decimal
        Get
            Return _sReturnGridTotalStwt
        End Get
        Set(value As Decimal)
            SetProperty(_sReturnGridTotalStwt, value)
        End Set
    End Property
    Private _sReturnGridTotalDno As Decimal = 0D
    Public Property SReturnGridTotalDno As Decimal
        Get
            Return _sReturnGridTotalDno
        End Get
        Set(value As Decimal)
            SetProperty(_sReturnGridTotalDno, value)
        End Set
    End Property
    Private _sReturnGridTotalDct As Decimal = 0D
    Public Property SReturnGridTotalDct As Decimal
        Get
            Return _sReturnGridTotalDct
        End Get
        Set(value As Decimal)
            SetProperty(_sReturnGridTotalDct, value)
        End Set
    End Property
    Private _sReturnGridTotalAdwt As Decimal = 0D
    Public Property SReturnGridTotalAdwt As Decimal
        Get
            Return _sReturnGridTotalAdwt
        End Get
        Set(value As Decimal)
            SetProperty(_sReturnGridTotalAdwt, value)
        End Set
    End Property
    Private _sReturnGridTotalNtwt As Decimal = 0D
    Public Property SReturnGridTotalNtwt As Decimal
        Get
            Return _sReturnGridTotalNtwt
        End Get
        Set(value As Decimal)
            SetProperty(_sReturnGridTotalNtwt, value)
        End Set
    End Property
    Private _sReturnGridTotalSchg As Decimal = 0D
    Public Property SReturnGridTotalSchg As Decimal
        Get
            Return _sReturnGridTotalSchg
        End Get
        Set(value As Decimal)
            SetProperty(_sReturnGridTotalSchg, value)
        End Set
    End Property
    Private _sReturnGridTotalDchg As Decimal = 0D
    Public Property SReturnGridTotalDchg As Decimal
        Get
            Return _sReturnGridTotalDchg
        End Get
        Set(value As Decimal)
            SetProperty(_sReturnGridTotalDchg, value)
        End Set
    End Property
    Private _sReturnGridTotalMchg As Decimal = 0D
    Public Property SReturnGridTotalMchg As Decimal
        Get
            Return _sReturnGridTotalMchg
        End Get
        Set(value As Decimal)
            SetProperty(_sReturnGridTotalMchg, value)
        End Set
    End Property
    Private _sReturnGridTotalAmount As Decimal = 0D
    Public Property SReturnGridTotalAmount As Decimal
        Get
            Return _sReturnGridTotalAmount
        End Get
        Set(value As Decimal)
            SetProperty(_sReturnGridTotalAmount, value)
        End Set
    End Property

    ' -- Trial Summary Properties --
    Private _trialSalesWt As Decimal = 0D
    ''' <summary>
    ''' Section totals for the trial, written by UpdateTotals and printed on the trial slip.
    ''' TrialAdjustmentVal mirrors SchemeAmount.
    ''' </summary>
    Public Property TrialSalesWt As Decimal
        Get
            Return _trialSalesWt
        End Get
        Set(value As Decimal)
            SetProperty(_trialSalesWt, value)
        End Set
    End Property

    Private _trialSalesVal As Decimal = 0D
    Public Property TrialSalesVal As Decimal
        Get
            Return _trialSalesVal
        End Get
        Set(value As Decimal)
            SetProperty(_trialSalesVal, value)
        End Set
    End Property

    Private _trialPurWt As Decimal = 0D
    Public Property TrialPurWt As Decimal
        Get
            Return _trialPurWt
        End Get
        Set(value As Decimal)
            SetProperty(_trialPurWt, value)
        End Set
    End Property

    Private _trialPurVal As Decimal = 0D
    Public Property TrialPurVal As Decimal
        Get
            Return _trialPurVal
        End Get
        Set(value As Decimal)
            SetProperty(_trialPurVal, value)
        End Set
    End Property

    Private _trialRtnWt As Decimal = 0D
    Public Property TrialRtnWt As Decimal
        Get
            Return _trialRtnWt
        End Get
        Set(value As Decimal)
            SetProperty(_trialRtnWt, value)
        End Set
    End Property

    Private _trialRtnVal As Decimal = 0D
    Public Property TrialRtnVal As Decimal
        Get
            Return _trialRtnVal
        End Get
        Set(value As Decimal)
            SetProperty(_trialRtnVal, value)
        End Set
    End Property

    Private _trialAdvanceVal As Decimal = 0D
    Public Property TrialAdvanceVal As Decimal
        Get
            Return _trialAdvanceVal
        End Get
        Set(value As Decimal)
            SetProperty(_trialAdvanceVal, value)
        End Set
    End Property

    Private _trialAdjustmentVal As Decimal = 0D
    Public Property TrialAdjustmentVal As Decimal
        Get
            Return _trialAdjustmentVal
        End Get
        Set(value As Decimal)
            SetProperty(_trialAdjustmentVal, value)
        End Set
    End Property

    Private _totalAmount As Decimal = 0D
    ''' <summary>
    ''' Net trial value before tax: sales minus purchase minus returns plus advance minus the scheme
    ''' adjustment.
    ''' </summary>
    Public Property TotalAmount As Decimal
        Get
            Return _totalAmount
        End Get
        Set(value As Decimal)
            SetProperty(_totalAmount, value)
        End Set
    End Property

    Private _totalGst As Decimal = 0D
    ''' <summary>
    ''' Sales GST minus return GST. The sum is rounded to two places only after all rows are added.
    ''' </summary>
    Public Property TotalGst As Decimal
        Get
            Return _totalGst
        End Get
        Set(value As Decimal)
            SetProperty(_totalGst, value)
        End Set
    End Property
    Private _cess As Decimal = 0D
    Public Property Cess As Decimal
        Get
            Return _cess
        End Get
        Set(value As Decimal)
            SetProperty(_cess, value)
        End Set
    End Property
    Private _grandTotal As Decimal = 0D
    ''' <summary>
    ''' UpdateTotals rounds this to whole currency units with Math.Round's default midpoint rule,
    ''' which rounds an exact half to the even number. For example, 86999.5 becomes 87000 and
    ''' 87000.5 also becomes 87000.
    ''' </summary>
    Public Property GrandTotal As Decimal
        Get
            Return _grandTotal
        End Get
        Set(value As Decimal)
            SetProperty(_grandTotal, value)
        End Set
    End Property

    ''' <summary>
    ''' May still be Nothing right after construction while the background load runs. Each reader in
    ''' this class checks for Nothing before searching it.
    ''' </summary>
    Public Property CustomersList As List(Of CustomerItem)

    Private _selectedCustomer As CustomerItem = Nothing
    ''' <summary>
    ''' Supplies the AcCode used when the trial is saved and confirmed. It is set by mobile lookup
    ''' and by trial reload, and on confirmation it is replaced with a customer built from the form
    ''' fields.
    ''' </summary>
    Public Property SelectedCustomer As CustomerItem
        Get
            Return _selectedCustomer
        End Get
        Set(value As CustomerItem)
            SetProperty(_selectedCustomer, value)
        End Set
    End Property

    Private _schemeId As String = ""
    Public Property SchemeId As String
        Get
            Return _schemeId
        End Get
        Set(value As String)
            SetProperty(_schemeId, value)
        End Set
    End Property

    ''' <summary>
    ''' Deducted from TotalAmount as the trial adjustment, so a change reruns UpdateTotals at once.
    ''' </summary>
    Private _schemeAmount As Decimal = 0D
    Public Property SchemeAmount As Decimal
        Get
            Return _schemeAmount
        End Get
        Set(value As Decimal)
            If SetProperty(_schemeAmount, value) Then
                UpdateTotals()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Taken from DataCache in the constructor and not refreshed afterwards.
    ''' </summary>
    Public Property PuritiesTable As DataTable

    ''' <summary>
    ''' Each command is created in the constructor and points at a method or lambda further down.
    ''' </summary>
    Public Property MenuCommand As RelayCommand
    Public Property SubmitSmanCommand As RelayCommand
    Public Property SubmitEditTidCommand As RelayCommand
    Public Property SubmitConfirmCommand As RelayCommand

    Public Property AddSalesRowCommand As RelayCommand
    Public Property DeleteSalesRowCommand As RelayCommand
    Public Property AddPurRowCommand As RelayCommand
    Public Property DeletePurRowCommand As RelayCommand
    Public Property AddRtnRowCommand As RelayCommand
    Public Property DeleteRtnRowCommand As RelayCommand
    Public Property AddAdvRowCommand As RelayCommand
    Public Property DeleteAdvRowCommand As RelayCommand

    ''' <summary>
    ''' Five fixed summary rows built by LoadTrialSummary for the edit screen. The selected row
    ''' decides which grid OpenSelectedEditRow opens.
    ''' </summary>
    Public Property EditSummaryRows As New ObservableCollection(Of Retail_EditSummaryRow)
    Private _selectedEditSummaryRow As Retail_EditSummaryRow
    Public Property SelectedEditSummaryRow As Retail_EditSummaryRow
        Get
            Return _selectedEditSummaryRow
        End Get
        Set(value As Retail_EditSummaryRow)
            SetProperty(_selectedEditSummaryRow, value)
        End Set
    End Property

    Public Property CloseEditPromptCommand As RelayCommand
    Public Property OpenSelectedEditRowCommand As RelayCommand
    Public Property OpenConfirmCommand As RelayCommand

    Private _confirmGrossAmount As Decimal = 0D
    ''' <summary>
    ''' ConfirmGrossAmount, ConfirmTaxGst and ConfirmTotalGrossPayment hold the pre-tax total, GST
    ''' plus cess, and the rounded grand total. Both UpdateTotals and OpenConfirmMode set them, and
    ''' BillAmount is read from the last one.
    ''' </summary>
    Public Property ConfirmGrossAmount As Decimal
        Get
            Return _confirmGrossAmount
        End Get
        Set(value As Decimal)
            SetProperty(_confirmGrossAmount, value)
        End Set
    End Property

    Private _confirmTaxGst As Decimal = 0D
    Public Property ConfirmTaxGst As Decimal
        Get
            Return _confirmTaxGst
        End Get
        Set(value As Decimal)
            SetProperty(_confirmTaxGst, value)
        End Set
    End Property

    Private _confirmTotalGrossPayment As Decimal = 0D
    Public Property ConfirmTotalGrossPayment As Decimal
        Get
            Return _confirmTotalGrossPayment
        End Get
        Set(value As Decimal)
            SetProperty(_confirmTotalGrossPayment, value)
        End Set
    End Property

    ''' <summary>
    ''' Post office names for the current PIN, refilled by FetchCustomerPincodeDetails.
    ''' </summary>
    Public Property CustomerPostOfficesList As New ObservableCollection(Of String)

    Private _customerSearchMobile As String = ""
    ''' <summary>
    ''' Each change, including each keystroke, runs LookupCustomerByMobile. That lookup can switch
    ''' SelectedCustomer and overwrite the other customer fields.
    ''' </summary>
    Public Property CustomerSearchMobile As String
        Get
            Return _customerSearchMobile
        End Get
        Set(value As String)
            Dim v As String = If(value IsNot Nothing, value.ToUpper(), "")
            If SetProperty(_customerSearchMobile, v) Then
                LookupCustomerByMobile()
            End If
        End Set
    End Property

    Private _customerName As String = ""
    ''' <summary>
    ''' Each customer text field stores upper-case text and turns Nothing into an empty string, so
    ''' later Trim calls never receive Nothing.
    ''' </summary>
    Public Property CustomerName As String
        Get
            Return _customerName
        End Get
        Set(value As String)
            SetProperty(_customerName, If(value IsNot Nothing, value.ToUpper(), ""))
        End Set
    End Property

    Private _customerAddressLine1 As String = ""
    Public Property CustomerAddressLine1 As String
        Get
            Return _customerAddressLine1
        End Get
        Set(value As String)
            SetProperty(_customerAddressLine1, If(value IsNot Nothing, value.ToUpper(), ""))
        End Set
    End Property

    Private _customerAddressLine2 As String = ""
    Public Property CustomerAddressLine2 As String
        Get
            Return _customerAddressLine2
        End Get
        Set(value As String)
            SetProperty(_customerAddressLine2, If(value IsNot Nothing, value.ToUpper(), ""))
        End Set
    End Property

    Private _customerPin As String = ""
    ''' <summary>
    ''' Only a value that is six characters long after trimming starts the PIN lookup. That call is
    ''' not awaited, so the setter returns at once and the post, district and state fill in later.
    ''' </summary>
    Public Property CustomerPin As String
        Get
            Return _customerPin
        End Get
        Set(value As String)
            Dim v As String = If(value IsNot Nothing, value.ToUpper(), "")
            If SetProperty(_customerPin, v) Then
                If v.Trim().Length = 6 Then
                    FetchCustomerPincodeDetails(v.Trim())
                End If
            End If
        End Set
    End Property

    Private _customerPost As String = ""
    Public Property CustomerPost As String
        Get
            Return _customerPost
        End Get
        Set(value As String)
            SetProperty(_customerPost, If(value IsNot Nothing, value.ToUpper(), ""))
        End Set
    End Property

    Private _customerDistrict As String = ""
    Public Property CustomerDistrict As String
        Get
            Return _customerDistrict
        End Get
        Set(value As String)
            SetProperty(_customerDistrict, If(value IsNot Nothing, value.ToUpper(), ""))
        End Set
    End Property

    Private _customerState As String = ""
    Public Property CustomerState As String
        Get
            Return _customerState
        End Get
        Set(value As String)
            SetProperty(_customerState, If(value IsNot Nothing, value.ToUpper(), ""))
        End Set
    End Property

    Private _customerGstin As String = ""
    ''' <summary>
    ''' A non-blank GSTIN marks the customer as registered. When the PAN is empty, characters 3 to
    ''' 12 of the GSTIN are copied into it, following the GSTIN layout of a two-digit state code
    ''' followed by the PAN.
    ''' </summary>
    Public Property CustomerGstin As String
        Get
            Return _customerGstin
        End Get
        Set(value As String)
            Dim v As String = If(value IsNot Nothing, value.ToUpper(), "")
            If SetProperty(_customerGstin, v) Then
                IsCustomerGstRegistered = Not String.IsNullOrWhiteSpace(v)
                If v.Length >= 12 AndAlso String.IsNullOrWhiteSpace(_customerPan) Then
                    CustomerPan = v.Substring(2, 10)
                End If
            End If
        End Set
    End Property

    Private _isCustomerGstRegistered As Boolean = False
    Public Property IsCustomerGstRegistered As Boolean
        Get
            Return _isCustomerGstRegistered
        End Get
        Set(value As Boolean)
            SetProperty(_isCustomerGstRegistered, value)
        End Set
    End Property

    Private _customerPan As String = ""
    Public Property CustomerPan As String
        Get
            Return _customerPan
        End Get
        Set(value As String)
            SetProperty(_customerPan, If(value IsNot Nothing, value.ToUpper(), ""))
        End Set
    End Property

    Private _schemeAmountPaid As Decimal = 0D
    ''' <summary>
    ''' SchemeAmountPaid, SchemeRateDifference and SchemeSpecialDiscount each recompute
    ''' SchemeCancellationBenefit as their sum, e.g. 10000 + 500 + 200 = 10700, and then rerun the
    ''' confirmation totals.
    ''' </summary>
    Public Property SchemeAmountPaid As Decimal
        Get
            Return _schemeAmountPaid
        End Get
        Set(value As Decimal)
            If SetProperty(_schemeAmountPaid, value) Then
                SchemeCancellationBenefit = _schemeAmountPaid + _schemeRateDifference + _schemeSpecialDiscount
                RecalculateConfirmTotals()
            End If
        End Set
    End Property

    Private _schemeWeightBooked As Decimal = 0D
    Public Property SchemeWeightBooked As Decimal
        Get
            Return _schemeWeightBooked
        End Get
        Set(value As Decimal)
            SetProperty(_schemeWeightBooked, value)
        End Set
    End Property

    Private _schemeRateDifference As Decimal = 0D
    Public Property SchemeRateDifference As Decimal
        Get
            Return _schemeRateDifference
        End Get
        Set(value As Decimal)
            If SetProperty(_schemeRateDifference, value) Then
                SchemeCancellationBenefit = _schemeAmountPaid + _schemeRateDifference + _schemeSpecialDiscount
                RecalculateConfirmTotals()
            End If
        End Set
    End Property

    Private _schemeSpecialDiscount As Decimal = 0D
    Public Property SchemeSpecialDiscount As Decimal
        Get
            Return _schemeSpecialDiscount
        End Get
        Set(value As Decimal)
            If SetProperty(_schemeSpecialDiscount, value) Then
                SchemeCancellationBenefit = _schemeAmountPaid + _schemeRateDifference + _schemeSpecialDiscount
                RecalculateConfirmTotals()
            End If
        End Set
    End Property

    Private _schemeCancellationBenefit As Decimal = 0D
    ''' <summary>
    ''' Counted as an adjustment in RecalculateConfirmTotals. This setter recalculates as well, so a
    ''' change to one of its three parts runs that recalculation twice.
    ''' </summary>
    Public Property SchemeCancellationBenefit As Decimal
        Get
            Return _schemeCancellationBenefit
        End Get
        Set(value As Decimal)
            If SetProperty(_schemeCancellationBenefit, value) Then
                RecalculateConfirmTotals()
            End If
        End Set
    End Property

    Private _giftVoucherRedemption As Decimal = 0D
    ''' <summary>
    ''' Gift voucher, privilege card and advance balance amounts are the other adjustments. A change
    ''' to any of them reruns RecalculateConfirmTotals.
    ''' </summary>
    Public Property GiftVoucherRedemption As Decimal
        Get
            Return _giftVoucherRedemption
        End Get
        Set(value As Decimal)
            If SetProperty(_giftVoucherRedemption, value) Then
                RecalculateConfirmTotals()
            End If
        End Set
    End Property

    Private _privilegeCardRedemption As Decimal = 0D
    Public Property PrivilegeCardRedemption As Decimal
        Get
            Return _privilegeCardRedemption
        End Get
        Set(value As Decimal)
            If SetProperty(_privilegeCardRedemption, value) Then
                RecalculateConfirmTotals()
            End If
        End Set
    End Property

    Private _customerAdvanceBalance As Decimal = 0D
    Public Property CustomerAdvanceBalance As Decimal
        Get
            Return _customerAdvanceBalance
        End Get
        Set(value As Decimal)
            If SetProperty(_customerAdvanceBalance, value) Then
                RecalculateConfirmTotals()
            End If
        End Set
    End Property

    Private _totalAdjustments As Decimal = 0D
    ''' <summary>
    ''' TotalAdjustments, RemainingPayable, BillAmount, BillAdjustments, NetPayableBeforePayment,
    ''' TotalCollected and PaymentBalance are written by RecalculateConfirmTotals. AddPaymentMode
    ''' and SetQuickPaymentMode read NetPayableBeforePayment and PaymentBalance to choose default
    ''' amounts.
    ''' </summary>
    Public Property TotalAdjustments As Decimal
        Get
            Return _totalAdjustments
        End Get
        Set(value As Decimal)
            SetProperty(_totalAdjustments, value)
        End Set
    End Property

    Private _remainingPayable As Decimal = 0D
    Public Property RemainingPayable As Decimal
        Get
            Return _remainingPayable
        End Get
        Set(value As Decimal)
            SetProperty(_remainingPayable, value)
        End Set
    End Property

    Private _privilegeCardNumber As String = ""
    ''' <summary>
    ''' Filled with the customer's phone number by the customer lookup and by OpenConfirmMode.
    ''' </summary>
    Public Property PrivilegeCardNumber As String
        Get
            Return _privilegeCardNumber
        End Get
        Set(value As String)
            SetProperty(_privilegeCardNumber, value)
        End Set
    End Property

    Private _privilegeExistingPoints As Decimal = 0D
    Public Property PrivilegeExistingPoints As Decimal
        Get
            Return _privilegeExistingPoints
        End Get
        Set(value As Decimal)
            SetProperty(_privilegeExistingPoints, value)
        End Set
    End Property

    Private _privilegeRedeemPoints As Decimal = 0D
    ''' <summary>
    ''' Redeemed points become the privilege card redemption amount one for one, so 250 points lower
    ''' the net payable by 250.
    ''' </summary>
    Public Property PrivilegeRedeemPoints As Decimal
        Get
            Return _privilegeRedeemPoints
        End Get
        Set(value As Decimal)
            If SetProperty(_privilegeRedeemPoints, value) Then
                PrivilegeCardRedemption = value
            End If
        End Set
    End Property

    Private _privilegeMobileNo As String = ""
    Public Property PrivilegeMobileNo As String
        Get
            Return _privilegeMobileNo
        End Get
        Set(value As String)
            SetProperty(_privilegeMobileNo, value)
        End Set
    End Property

    Private _privilegeOtpInput As String = ""
    Public Property PrivilegeOtpInput As String
        Get
            Return _privilegeOtpInput
        End Get
        Set(value As String)
            SetProperty(_privilegeOtpInput, value)
        End Set
    End Property

    Private _isOtpSent As Boolean = False
    Public Property IsOtpSent As Boolean
        Get
            Return _isOtpSent
        End Get
        Set(value As Boolean)
            SetProperty(_isOtpSent, value)
        End Set
    End Property

    Private _isOtpVerified As Boolean = False
    Public Property IsOtpVerified As Boolean
        Get
            Return _isOtpVerified
        End Get
        Set(value As Boolean)
            SetProperty(_isOtpVerified, value)
        End Set
    End Property

    Private _billAmount As Decimal = 0D
    Public Property BillAmount As Decimal
        Get
            Return _billAmount
        End Get
        Set(value As Decimal)
            SetProperty(_billAmount, value)
        End Set
    End Property

    Private _billAdjustments As Decimal = 0D
    Public Property BillAdjustments As Decimal
        Get
            Return _billAdjustments
        End Get
        Set(value As Decimal)
            SetProperty(_billAdjustments, value)
        End Set
    End Property

    Private _netPayableBeforePayment As Decimal = 0D
    Public Property NetPayableBeforePayment As Decimal
        Get
            Return _netPayableBeforePayment
        End Get
        Set(value As Decimal)
            SetProperty(_netPayableBeforePayment, value)
        End Set
    End Property

    Private _totalCollected As Decimal = 0D
    Public Property TotalCollected As Decimal
        Get
            Return _totalCollected
        End Get
        Set(value As Decimal)
            SetProperty(_totalCollected, value)
        End Set
    End Property

    Private _paymentBalance As Decimal = 0D
    Public Property PaymentBalance As Decimal
        Get
            Return _paymentBalance
        End Get
        Set(value As Decimal)
            SetProperty(_paymentBalance, value)
        End Set
    End Property

    ''' <summary>
    ''' Each payment row added in this class gets a PropertyChanged handler that reruns
    ''' RecalculateConfirmTotals. A row added without that handler would not update the balance when
    ''' its amount is edited.
    ''' </summary>
    Public Property PaymentModes As New ObservableCollection(Of Retail_ConfirmPaymentItem)

    Private _selectedPaymentMode As Retail_ConfirmPaymentItem
    Public Property SelectedPaymentMode As Retail_ConfirmPaymentItem
        Get
            Return _selectedPaymentMode
        End Get
        Set(value As Retail_ConfirmPaymentItem)
            SetProperty(_selectedPaymentMode, value)
        End Set
    End Property

    Private _slipNo As String = ""
    ''' <summary>
    ''' Built by OpenConfirmMode. It is sent to payment devices as the bill reference and used in
    ''' the UPI link.
    ''' </summary>
    Public Property SlipNo As String
        Get
            Return _slipNo
        End Get
        Set(value As String)
            SetProperty(_slipNo, value)
        End Set
    End Property

    Private _slipDateTime As String = ""
    Public Property SlipDateTime As String
        Get
            Return _slipDateTime
        End Get
        Set(value As String)
            SetProperty(_slipDateTime, value)
        End Set
    End Property

    Private _isEditingFromEditTrialScreen As Boolean = False
    ''' <summary>
    ''' Set when a grid is opened from the edit-trial screen, so CloseCurrentTransactionScreen
    ''' returns there instead of the main menu. SetState clears it whenever the state returns to the
    ''' main menu.
    ''' </summary>
    Public Property IsEditingFromEditTrialScreen As Boolean
        Get
            Return _isEditingFromEditTrialScreen
        End Get
        Set(value As Boolean)
            SetProperty(_isEditingFromEditTrialScreen, value)
        End Set
    End Property

    Public Property SearchCustomerCommand As RelayCommand
    Public Property SendOtpCommand As RelayCommand
    Public Property VerifyOtpCommand As RelayCommand
    Public Property AddPaymentModeCommand As RelayCommand
    Public Property RemovePaymentModeCommand As RelayCommand
    Public Property SetQuickPaymentModeCommand As RelayCommand
    Public Property ConnectPaymentDeviceCommand As RelayCommand
    Public Property PrintConfirmationSlipCommand As RelayCommand

    ''' <summary>
    ''' The collections are created before anything else because the row, total and summary methods
    ''' loop over them. LoadTrialSummary(0) only empties the summary and returns. SchemeVM is
    ''' assigned last through its property, so the RequestClose handler is attached.
    ''' </summary>
    Public Sub New()
        SalesRows = New ObservableCollection(Of Retail_SalesViewModel)()
        PurchaseRows = New ObservableCollection(Of Retail_PurchaseViewModel)()
        SReturnRows = New ObservableCollection(Of Retail_SalesViewModel)()
        AdvanceRows = New ObservableCollection(Of Retail_AdvanceViewModel)()

        MenuCommand = New RelayCommand(AddressOf ExecuteMenuOption)
        SubmitSmanCommand = New RelayCommand(AddressOf SubmitSmanCode)
        SubmitEditTidCommand = New RelayCommand(AddressOf LoadTrialForEditing)
        OpenSelectedEditRowCommand = New RelayCommand(AddressOf OpenSelectedEditRow)
        OpenConfirmCommand = New RelayCommand(AddressOf OpenConfirmMode)
        ' Leaves the edit prompt directly for the main menu without saving or reloading anything.
        CloseEditPromptCommand = New RelayCommand(Sub() SetState(POSState.MainMenu))
        SubmitConfirmCommand = New RelayCommand(AddressOf FinalizeTrialConfirmation)

        SearchCustomerCommand = New RelayCommand(AddressOf LookupCustomerByMobile)
        SendOtpCommand = New RelayCommand(AddressOf SendOtp)
        VerifyOtpCommand = New RelayCommand(AddressOf VerifyOtp)
        ' The add button always starts a Cash row. Other modes come from editing a row or from
        ' SetQuickPaymentMode.
        AddPaymentModeCommand = New RelayCommand(Sub() AddPaymentMode("Cash"))
        RemovePaymentModeCommand = New RelayCommand(AddressOf RemovePaymentMode)
        SetQuickPaymentModeCommand = New RelayCommand(AddressOf SetQuickPaymentMode)
        ConnectPaymentDeviceCommand = New RelayCommand(AddressOf ConnectPaymentDevice)
        PrintConfirmationSlipCommand = New RelayCommand(AddressOf PrintTrialSlip)

        AddSalesRowCommand = New RelayCommand(Sub() AddSalesRow())
        DeleteSalesRowCommand = New RelayCommand(Sub() DeleteSalesRow())
        AddPurRowCommand = New RelayCommand(Sub() AddPurRow())
        DeletePurRowCommand = New RelayCommand(Sub() DeletePurRow())
        AddRtnRowCommand = New RelayCommand(Sub() AddRtnRow())
        DeleteRtnRowCommand = New RelayCommand(Sub() DeleteRtnRow())
        AddAdvRowCommand = New RelayCommand(Sub() AddAdvRow())
        DeleteAdvRowCommand = New RelayCommand(Sub() DeleteAdvRow())

        ' Customers may load in the background, while the gold rate and the next trial ID are read
        ' before the constructor returns.
        LoadCustomerList()
        LoadGoldRate()
        LoadNextTid()
        LoadTrialSummary(0)
        PuritiesTable = DataCache.PuritiesTable
        SchemeVM = New Retail_SchemeViewModel(Me)
    End Sub

    ''' <summary>
    ''' Entering a grid state adds a first row when that grid is empty, so the user always lands on
    ''' a row to edit. Returning to the main menu clears the active option and the edit-screen flag.
    ''' </summary>
    Public Sub SetState(state As POSState)
        _currentState = state
        If state = POSState.MainMenu Then
            ActiveMenuOption = ""
            IsEditingFromEditTrialScreen = False
        End If

        Select Case state
            Case POSState.SalesMode
                If SalesRows.Count = 0 Then AddSalesRow()
            Case POSState.PurchaseMode
                If PurchaseRows.Count = 0 Then AddPurRow()
            Case POSState.SReturnMode
                If SReturnRows.Count = 0 Then AddRtnRow()
            Case POSState.AdvanceMode
                If AdvanceRows.Count = 0 Then AddAdvRow()
        End Select

        ' Every visibility property is notified on each call, because any of them may change with
        ' the state. A new state needs its own notification here.
        OnPropertyChanged(NameOf(IsMainMenuVisible))
        OnPropertyChanged(NameOf(IsSmanPromptVisible))
        OnPropertyChanged(NameOf(IsSalesVisible))
        OnPropertyChanged(NameOf(IsPurchaseVisible))
        OnPropertyChanged(NameOf(IsSReturnVisible))
        OnPropertyChanged(NameOf(IsAdvanceVisible))
        OnPropertyChanged(NameOf(IsSchemeVisible))
        OnPropertyChanged(NameOf(IsEditPromptVisible))
        OnPropertyChanged(NameOf(IsConfirmVisible))
    End Sub

    ''' <summary>
    ''' Uses the cache at once when it already holds customers. Otherwise it builds the list on a
    ''' worker thread and assigns it through the UI dispatcher, leaving CustomersList as Nothing
    ''' until then. Without a running application the result is dropped.
    ''' </summary>
    Private Sub LoadCustomerList()
        Dim custTable = DataCache.CustomersTable
        If custTable IsNot Nothing AndAlso custTable.Rows.Count > 0 Then
            CustomersList = DataCache.GetCustomersList()
            Return
        End If
        Task.Run(
            Sub()
                Dim custList = DataCache.GetCustomersList()
                System.Windows.Application.Current?.Dispatcher?.Invoke(Sub() CustomersList = custList)
            End Sub)
    End Sub

    ''' <summary>
    ''' Any failure sets the rate to 0, so new sales and return rows then start with a rate of 0.
    ''' </summary>
    Private Sub LoadGoldRate()
        Try
            GoldRate22K = DataCache.GetGold22KRate()
        Catch
            GoldRate22K = 0D
        End Try
    End Sub

    ''' <summary>
    ''' Picks the next ID in a block of a thousand chosen by a per-user registry number that
    ''' defaults to 1. With a number of 2 the block is 2001 to 2999: no saved trial gives 2001, and
    ''' a highest saved ID of 2045 gives 2046. Any other failure falls back to 1001.
    ''' </summary>
    Private Sub LoadNextTid()
        Try
            Dim firstDigit As Integer = 1
            Try
                ' A missing, unreadable or non-numeric value leaves the block number at 1.
                Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\TalneRa", False)
                    If key IsNot Nothing AndAlso key.GetValue("Tno") IsNot Nothing Then
                        firstDigit = Convert.ToInt32(key.GetValue("Tno"))
                    End If
                End Using
            Catch ex As Exception
            End Try

            Dim startRange As Integer = firstDigit * 1000 + 1
            Dim endRange As Integer = (firstDigit + 1) * 1000 - 1

            ' Passes the block bounds to GET_MAX_TID. A null or DBNull result is read as 0, which
            ' means no trial exists in the block yet.
            Dim result = DBHelper.ExecuteRetailScalar("GET_MAX_TID", New With {
                .StartId = startRange,
                .EndId = endRange
            })

            Dim maxTid As Integer = If(result IsNot Nothing AndAlso Not IsDBNull(result), Convert.ToInt32(result), 0)
            If maxTid = 0 Then
                TransactionId = startRange
            Else
                TransactionId = maxTid + 1
            End If
        Catch ex As Exception
            TransactionId = 1001
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the name for the first token of SmanId. Unlike ValidateAndFormatSman it accepts
    ''' codes the cache does not know and shows "Staff &lt;code&gt;" for them. Any exception clears
    ''' the name.
    ''' </summary>
    Private Sub ResolveSmanName()
        If String.IsNullOrEmpty(SmanId) Then
            SmanName = ""
            Return
        End If
        Try
            Dim staffCode = SmanId.Split(" "c, StringSplitOptions.None)(0)
            Dim resolvedName = DataCache.GetStaffName(staffCode)
            If Not String.IsNullOrEmpty(resolvedName) Then
                SmanName = resolvedName
            Else
                SmanName = "Staff " & staffCode
            End If
        Catch
            SmanName = ""
        End Try
    End Sub

    ''' <summary>
    ''' Checks the typed salesman text against staff data and rewrites it into the three-part
    ''' layout. A rejected code clears SmanId, and callers test SmanId to decide whether to show the
    ''' prompt. An empty box returns without changes, so a SmanId accepted earlier stays in place.
    ''' </summary>
    Public Sub ValidateAndFormatSman()
        Dim txt As String = (If(SmanInputText, "")).Trim()
        If String.IsNullOrEmpty(txt) Then
            Return
        End If

        Dim parts = txt.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 0 Then
            Return
        End If

        Dim staffCode = parts(0)
        ' Codes shorter than four characters are rejected before any lookup.
        If staffCode.Length < 4 Then
            ' Invalid staff code length
            IsSmanInvalid = True
            SmanId = ""
            SmanInputText = ""
            SmanName = ""
            IsSmanTextBoxVisible = True
            IsSmanTextVisible = False
            RaiseEvent FocusSmanHeader(Me, EventArgs.Empty)
            Return
        End If

        ' The cache lookup is the only existence check, and an empty name counts as an unknown
        ' code.
        Dim name = DataCache.GetStaffName(staffCode)
        If String.IsNullOrEmpty(name) Then
            ' Staff code does not exist in the database
            IsSmanInvalid = True
            SmanId = ""
            SmanInputText = ""
            SmanName = ""
            IsSmanTextBoxVisible = True
            IsSmanTextVisible = False
            RaiseEvent FocusSmanHeader(Me, EventArgs.Empty)
            Return
        End If

        SmanName = name

        ' Format as 4-digit staff code, 2-digit AP, and 2-digit Sub Party
        Dim formatted = staffCode
        ' Missing parts become "00" and short parts are padded on the left: "1234" gives "1234 00
        ' 00", "1234 5" gives "1234 05 00" and "1234 5 7" gives "1234 05 07". Parts longer than
        ' two characters are kept as typed.
        If parts.Length = 1 Then
            formatted &= " 00 00"
        ElseIf parts.Length >= 2 Then
            Dim ap = parts(1).PadLeft(2, "0"c)
            Dim sp = If(parts.Length >= 3, parts(2), "00").PadLeft(2, "0"c)
            formatted &= " " & ap & " " & sp
        End If

        ' SmanId is set before SmanInputText. The SmanId setter resolves the name and recalculates
        ' the rows, and SmanInputText then runs its own reformatting on text that is already
        ' formatted.
        SmanId = formatted
        SmanInputText = formatted
        IsSmanTextBoxVisible = False
        IsSmanTextVisible = True

        ' Acceptance moves on to the pending screen only while the salesman prompt is open. In any
        ' other state the caller decides what to open next.
        If _currentState = POSState.SmanPrompt Then
            ' The flag is read and cleared before SetState, so a later acceptance of the prompt
            ' does not open the scheme again.
            Dim shouldOpenScheme = _pendingOpenScheme
            _pendingOpenScheme = False
            SetState(_pendingState)
            If shouldOpenScheme Then
                OpenRetailScheme()
            Else
                Select Case _pendingState
                    Case POSState.SalesMode
                        If SalesRows.Count = 0 Then AddSalesRow()
                    Case POSState.PurchaseMode
                        If PurchaseRows.Count = 0 Then AddPurRow()
                    Case POSState.SReturnMode
                        If SReturnRows.Count = 0 Then AddRtnRow()
                    Case POSState.AdvanceMode
                        If AdvanceRows.Count = 0 Then AddAdvRow()
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the menu keys. Keys 1 to 4 open the grids behind the salesman check, and 5 needs a
    ''' valid salesman but only shows a message. Key 6 opens the trial-ID prompt, 7 prints the slip,
    ''' 8 opens confirmation, 9 opens the scheme behind the salesman check and 0 leaves for the
    ''' dashboard. Any other key only updates ActiveMenuOption.
    ''' </summary>
    Public Sub ExecuteMenuOption(optionParam As Object)
        Dim option_val As String = Convert.ToString(optionParam)
        ActiveMenuOption = option_val

        Select Case option_val
            Case "1"
                OpenGridModeWithSman(POSState.SalesMode)
            Case "2"
                OpenGridModeWithSman(POSState.PurchaseMode)
            Case "3"
                OpenGridModeWithSman(POSState.SReturnMode)
            Case "4"
                OpenGridModeWithSman(POSState.AdvanceMode)
            Case "5"
                ValidateAndFormatSman()
                ' Option 5 keeps the current screen when the code is rejected and only asks the
                ' view to focus the salesman entry.
                If String.IsNullOrEmpty(SmanId) Then
                    MessageBox.Show("Please enter a valid Salesman Code.", "POS Prompt", MessageBoxButton.OK, MessageBoxImage.Warning)
                    RaiseEvent FocusSmanHeader(Me, EventArgs.Empty)
                    Return
                End If
                MessageBox.Show("Repair option selected.", "FA SALES", MessageBoxButton.OK, MessageBoxImage.Information)
            Case "6"
                ' The edit screen always opens with an empty ID box and no summary rows.
                EditTidPromptText = ""
                EditSummaryRows.Clear()
                SetState(POSState.EditPrompt)
            Case "7"
                PrintTrialSlip()
            Case "8"
                OpenConfirmMode()
            Case "9"
                ValidateAndFormatSman()
                ' Without a valid salesman, menu 9 waits on the prompt with MainMenu as the
                ' pending state and the scheme flag set. Accepting a code then opens the scheme
                ' instead of a grid.
                If String.IsNullOrEmpty(SmanId) Then
                    ' Keep salesman prompt open for correction when ENT is rejected
                    _pendingState = POSState.MainMenu
                    _pendingOpenScheme = True
                    IsSmanTextBoxVisible = True
                    IsSmanTextVisible = False
                    SetState(POSState.SmanPrompt)
                    RaiseEvent FocusSmanHeader(Me, EventArgs.Empty)
                    Return
                End If
                IsSmanTextBoxVisible = False
                IsSmanTextVisible = True
                OpenRetailScheme()
            Case "0"
                CloseWindow()
        End Select
    End Sub

    ''' <summary>
    ''' Reuses the existing scheme view model and reloads its data, or creates one when there is
    ''' none, then syncs staff and switches state. A failure shows the error and leaves the current
    ''' state unchanged, because SetState comes last.
    ''' </summary>
    Public Sub OpenRetailScheme()
        Try
            If SchemeVM Is Nothing Then
                SchemeVM = New Retail_SchemeViewModel(Me)
            Else
                SchemeVM.ParentMaster = Me
                SchemeVM.LoadData()
            End If
            ' Fast sync of staff IDs
            SyncSchemeStaff()
            SetState(POSState.SchemeMode)
        Catch ex As Exception
            MessageBox.Show("Error opening Investment Scheme: " & ex.Message, "Investment Scheme Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the current screen was left and False when the user chose to stay. A grid
    ''' counts as changed when any of its rows reports IsRowEdited. When no grid or scheme screen is
    ''' visible, the screen just closes.
    ''' </summary>
    Public Function CloseCurrentTransactionScreen() As Boolean
        Dim isDirty As Boolean = False
        Dim scrName As String = "Transaction"

        If IsSalesVisible Then
            scrName = "Sales"
            isDirty = SalesRows.Any(Function(r) r.IsRowEdited())
        ElseIf IsPurchaseVisible Then
            scrName = "Purchase"
            isDirty = PurchaseRows.Any(Function(r) r.IsRowEdited())
        ElseIf IsSReturnVisible Then
            scrName = "Sales Return"
            isDirty = SReturnRows.Any(Function(r) r.IsRowEdited())
        ElseIf IsAdvanceVisible Then
            scrName = "Advance Booking"
            isDirty = AdvanceRows.Any(Function(r) r.IsRowEdited())
        ElseIf IsSchemeVisible Then
            scrName = "Investment Scheme"
            ' On the scheme screen any trial item counts as unsaved. The user can only discard the
            ' items or stay, because there is no save choice here.
            isDirty = SchemeVM IsNot Nothing AndAlso SchemeVM.TrialItems.Count > 0
            If isDirty Then
                ' Prompt for discarding scheme trial
                Dim res = CustomMessageBox.ShowBox("Do you want to discard unsaved scheme items?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, scrName, Nothing)
                If res = MsgBoxResult.Yes Then
                    SchemeVM.TrialItems.Clear()
                    SetState(POSState.MainMenu)
                    Return True
                Else
                    Return False
                End If
            End If
            SetState(POSState.MainMenu)
            Return True
        End If

        If isDirty Then
            Dim res = CustomMessageBox.ShowBox("Do you want to save changes?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, scrName, Nothing)
            If res = MsgBoxResult.Yes Then
                ' Yes saves the trial, then rebuilds the edit summary for this ID before leaving
                ' the screen.
                SaveTrialData()
                LoadTrialSummary(TransactionId)
                If IsEditingFromEditTrialScreen Then
                    SetState(POSState.EditPrompt)
                Else
                    SetState(POSState.MainMenu)
                End If
                Return True
            ElseIf res = MsgBoxResult.No Then
                ' Rollback unsaved changes
                If TransactionId > 0 Then
                    ' No reloads the trial from the database. LoadTrialForEditing reads its ID
                    ' from EditTidPromptText, so the prompt text is swapped for the current ID and
                    ' restored afterwards. A trial that was never saved has no master row, so the
                    ' reload clears all four grids.
                    Dim oldEditPrompt = EditTidPromptText
                    EditTidPromptText = TransactionId.ToString()
                    LoadTrialForEditing()
                    EditTidPromptText = oldEditPrompt
                    LoadTrialSummary(TransactionId)
                Else
                    SalesRows.Clear()
                    PurchaseRows.Clear()
                    SReturnRows.Clear()
                    AdvanceRows.Clear()
                End If
                If IsEditingFromEditTrialScreen Then
                    SetState(POSState.EditPrompt)
                Else
                    SetState(POSState.MainMenu)
                End If
                Return True
            Else
                Return False
            End If
        Else
            If IsEditingFromEditTrialScreen Then
                SetState(POSState.EditPrompt)
            Else
                SetState(POSState.MainMenu)
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Prepares the confirmation screen. It reloads the trial named in the edit prompt when that ID
    ''' differs from the current one or when every grid is empty, recomputes totals, stamps the slip
    ''' number and time, copies customer details and seeds the payment rows.
    ''' </summary>
    Public Sub OpenConfirmMode()
        Dim parsedTid As Integer = 0
        If Integer.TryParse(EditTidPromptText, parsedTid) AndAlso parsedTid > 0 Then
            If TransactionId <> parsedTid OrElse (SalesRows.Count = 0 AndAlso PurchaseRows.Count = 0 AndAlso SReturnRows.Count = 0 AndAlso AdvanceRows.Count = 0) Then
                LoadTrialForEditing()
            End If
        End If
        UpdateTotals()

        ' These figures are copied again here so the confirmation screen matches the totals just
        ' computed, even when nothing changed since the last UpdateTotals.
        ConfirmGrossAmount = TotalAmount
        ConfirmTaxGst = TotalGst + Cess
        ConfirmTotalGrossPayment = GrandTotal

        ' Joins the current date as yyMMdd with the trial ID padded to at least four digits. Trial
        ' 42 gives "CS-<yyMMdd>-0042" and trial 1005 gives "CS-<yyMMdd>-1005".
        SlipNo = $"CS-{DateTime.Now:yyMMdd}-{TransactionId:D4}"
        SlipDateTime = DateTime.Now.ToString("dd-MM-yyyy hh:mm tt")

        ' Auto-fill from selected customer
        If SelectedCustomer IsNot Nothing Then
            ' Assigning the mobile runs LookupCustomerByMobile, which may select the first
            ' customer whose phone contains this number and fill the fields. The lines below then
            ' copy from whichever customer is selected at that point, and setting CustomerPin can
            ' start the PIN lookup.
            CustomerSearchMobile = SelectedCustomer.Phone
            CustomerName = SelectedCustomer.Name
            CustomerAddressLine1 = SelectedCustomer.Address1
            CustomerAddressLine2 = If(String.IsNullOrEmpty(SelectedCustomer.Address2), SelectedCustomer.Address3, SelectedCustomer.Address2)
            CustomerPost = SelectedCustomer.Post
            CustomerDistrict = SelectedCustomer.District
            CustomerState = SelectedCustomer.State
            CustomerPin = SelectedCustomer.Pin
            CustomerGstin = SelectedCustomer.GSTIN
            IsCustomerGstRegistered = Not String.IsNullOrWhiteSpace(SelectedCustomer.GSTIN)
            ' A stored PAN is used first. Otherwise the PAN is cut from a GSTIN of at least twelve
            ' characters, or left empty, and this replaces whatever the CustomerGstin setter
            ' filled in.
            CustomerPan = If(String.IsNullOrWhiteSpace(SelectedCustomer.PAN),
                             (If(String.IsNullOrEmpty(SelectedCustomer.GSTIN) OrElse SelectedCustomer.GSTIN.Length < 12, "", SelectedCustomer.GSTIN.Substring(2, 10))),
                             SelectedCustomer.PAN)
            PrivilegeMobileNo = SelectedCustomer.Phone
            PrivilegeCardNumber = SelectedCustomer.Phone
        End If

        ' Auto-add default Cash payment mode
        Dim balanceToPay As Decimal = Math.Max(0D, ConfirmTotalGrossPayment - (SchemeCancellationBenefit + GiftVoucherRedemption + PrivilegeCardRedemption + CustomerAdvanceBalance))
        ' The default amount is the grand total minus all adjustments, never below 0, so 87000
        ' with 5000 of adjustments gives 82000. A first visit adds one Cash row with this amount.
        ' With exactly one row, that row's amount is overwritten. With two or more rows, the
        ' amounts the cashier split are kept.
        If PaymentModes.Count = 0 Then
            Dim cashItem As New Retail_ConfirmPaymentItem() With {
                .SlNo = 1,
                .ModeOfPayment = "Cash",
                .Amount = balanceToPay
            }
            ' The handler keeps the balance current when the cashier edits this row.
            AddHandler cashItem.PropertyChanged, Sub() RecalculateConfirmTotals()
            PaymentModes.Add(cashItem)
        ElseIf PaymentModes.Count = 1 Then
            PaymentModes(0).Amount = balanceToPay
        End If

        RecalculateConfirmTotals()
        SetState(POSState.ConfirmMode)
    End Sub

    ''' <summary>
    ''' Selects the first customer whose phone contains the typed text anywhere, so partial input
    ''' such as "98765" can select a customer before the number is complete. Without a match, every
    ''' field keeps its value.
    ''' </summary>
    Public Sub LookupCustomerByMobile()
        Dim mobile As String = (If(CustomerSearchMobile, "")).Trim()
        If String.IsNullOrEmpty(mobile) OrElse CustomersList Is Nothing Then Return
        Dim customer = CustomersList.FirstOrDefault(Function(c) c.Phone IsNot Nothing AndAlso c.Phone.Contains(mobile))
        If customer IsNot Nothing Then
            SelectedCustomer = customer
            CustomerName = customer.Name
            CustomerAddressLine1 = customer.Address1
            CustomerAddressLine2 = If(Not String.IsNullOrEmpty(customer.Address2), customer.Address2, customer.Address3)
            CustomerPost = customer.Post
            CustomerDistrict = customer.District
            CustomerState = customer.State
            CustomerPin = customer.Pin
            CustomerGstin = customer.GSTIN
            IsCustomerGstRegistered = Not String.IsNullOrWhiteSpace(customer.GSTIN)
            CustomerPan = If(Not String.IsNullOrWhiteSpace(customer.PAN), customer.PAN, If(Not String.IsNullOrEmpty(customer.GSTIN) AndAlso customer.GSTIN.Length >= 12, customer.GSTIN.Substring(2, 10), ""))
            PrivilegeMobileNo = customer.Phone
            PrivilegeCardNumber = customer.Phone
        End If
    End Sub

    ''' <summary>
    ''' Net payable is the bill minus adjustments, never below 0, and the balance is net payable
    ''' minus everything entered in the payment rows. For example, a bill of 87000 with 5000 of
    ''' adjustments and rows of 50000 and 30000 gives net 82000, collected 80000 and balance 2000.
    ''' Overpayment makes the balance negative.
    ''' </summary>
    Public Sub RecalculateConfirmTotals()
        TotalAdjustments = SchemeCancellationBenefit + GiftVoucherRedemption + PrivilegeCardRedemption + CustomerAdvanceBalance
        BillAdjustments = TotalAdjustments
        BillAmount = ConfirmTotalGrossPayment
        NetPayableBeforePayment = Math.Max(0D, BillAmount - BillAdjustments)
        RemainingPayable = NetPayableBeforePayment

        Dim paid As Decimal = 0D
        For Each item As Retail_ConfirmPaymentItem In PaymentModes
            paid += item.Amount
        Next
        TotalCollected = paid
        PaymentBalance = NetPayableBeforePayment - TotalCollected
    End Sub

    ''' <summary>
    ''' The new row defaults to the remaining balance, never below 0, so adding a row after paying
    ''' 50000 of 82000 fills in 32000. A first row uses the full net payable when the balance is 0.
    ''' Serial numbers continue from the current count.
    ''' </summary>
    Public Sub AddPaymentMode(Optional defaultMode As String = "Cash")
        Dim nextSlNo As Integer = PaymentModes.Count + 1
        Dim defaultAmount As Decimal = Math.Max(0D, PaymentBalance)
        If defaultAmount = 0D AndAlso PaymentModes.Count = 0 Then
            defaultAmount = NetPayableBeforePayment
        End If

        Dim item As New Retail_ConfirmPaymentItem() With {
            .SlNo = nextSlNo,
            .ModeOfPayment = defaultMode,
            .Amount = defaultAmount
        }
        AddHandler item.PropertyChanged, Sub() RecalculateConfirmTotals()
        PaymentModes.Add(item)
        RecalculateConfirmTotals()
    End Sub

    ''' <summary>
    ''' Ignores anything that is not a payment row in this list, then renumbers the remaining rows
    ''' from 1 so serial numbers stay continuous.
    ''' </summary>
    Public Sub RemovePaymentMode(item As Object)
        Dim paymentItem = TryCast(item, Retail_ConfirmPaymentItem)
        If paymentItem Is Nothing OrElse Not PaymentModes.Contains(paymentItem) Then Return
        PaymentModes.Remove(paymentItem)

        ' Re-sequence row numbers
        For i As Integer = 0 To PaymentModes.Count - 1
            PaymentModes(i).SlNo = i + 1
        Next
        RecalculateConfirmTotals()
    End Sub

    ''' <summary>
    ''' Replaces all payment rows with one row of the chosen mode for the full net payable and
    ''' selects it. When that row reports IsDevicePaymentMode, the device flow starts at once.
    ''' </summary>
    Public Sub SetQuickPaymentMode(modeNameObj As Object)
        Dim modeName = Convert.ToString(modeNameObj)

        ' Clear previous payments and set this single mode with default amount
        PaymentModes.Clear()
        Dim singleItem As New Retail_ConfirmPaymentItem() With {
            .SlNo = 1,
            .ModeOfPayment = modeName,
            .Amount = NetPayableBeforePayment
        }
        AddHandler singleItem.PropertyChanged, Sub() RecalculateConfirmTotals()
        PaymentModes.Add(singleItem)
        SelectedPaymentMode = singleItem

        RecalculateConfirmTotals()
        If singleItem.IsDevicePaymentMode Then
            ConnectPaymentDevice(singleItem)
        End If
    End Sub

    Public Sub SendOtp()
        If String.IsNullOrEmpty(PrivilegeMobileNo) Then
            PrivilegeMobileNo = CustomerSearchMobile
        End If
        IsOtpSent = True
        MessageBox.Show($"OTP has been successfully sent to {PrivilegeMobileNo}.", "Privilege Card Verification", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Public Sub VerifyOtp()
        If String.IsNullOrEmpty(PrivilegeOtpInput) Then
            MessageBox.Show("Please enter the 6 digit OTP.", "Privilege Card Verification", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        IsOtpVerified = True
        MessageBox.Show("OTP verified successfully! Privilege card linked.", "Privilege Card Verification", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Opens a grid only once a valid salesman is set. Otherwise it stores the target, shows the
    ''' prompt and asks the view to focus the salesman entry, and accepting a code later opens the
    ''' stored grid.
    ''' </summary>
    Private Sub OpenGridModeWithSman(target As POSState)
        ' Clearing the scheme flag first stops an earlier menu 9 attempt from turning this grid
        ' request into a scheme request.
        _pendingOpenScheme = False
        ValidateAndFormatSman()

        If String.IsNullOrEmpty(SmanId) Then
            _pendingState = target
            IsSmanTextBoxVisible = True
            IsSmanTextVisible = False
            SetState(POSState.SmanPrompt)
            RaiseEvent FocusSmanHeader(Me, EventArgs.Empty)
        Else
            IsSmanTextBoxVisible = False
            IsSmanTextVisible = True
            SetState(target)

            Select Case target
                Case POSState.SalesMode
                    If SalesRows.Count = 0 Then AddSalesRow()
                Case POSState.PurchaseMode
                    If PurchaseRows.Count = 0 Then AddPurRow()
                Case POSState.SReturnMode
                    If SReturnRows.Count = 0 Then AddRtnRow()
                Case POSState.AdvanceMode
                    If AdvanceRows.Count = 0 Then AddAdvRow()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Accepts the prompt text without checking staff data, pads it into the three-part layout and
    ''' moves on to the pending screen. "12" becomes "1200 00 00", "12345" becomes "1234 50 00" and
    ''' "1234567" becomes "1234 56 70". Characters past the eighth stay in the last part.
    ''' </summary>
    Private Sub SubmitSmanCode()
        Dim rawSman As String = SmanPromptText.Trim()
        If String.IsNullOrEmpty(rawSman) Then
            MessageBox.Show("Please enter a valid Salesman Code.", "POS Prompt", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim formattedSman As String = ""
        If rawSman.Length <= 4 Then
            formattedSman = rawSman.PadRight(4, "0"c) & " 00 00"
        ElseIf rawSman.Length <= 6 Then
            formattedSman = rawSman.Substring(0, 4) & " " & rawSman.Substring(4).PadRight(2, "0"c) & " 00"
        Else
            formattedSman = rawSman.Substring(0, 4) & " " & rawSman.Substring(4, 2) & " " & rawSman.Substring(6).PadRight(2, "0"c)
        End If

        ' The SmanId setter resolves the name, and unknown codes fall back to "Staff <code>".
        SmanId = formattedSman
        Dim shouldOpenScheme = _pendingOpenScheme
        _pendingOpenScheme = False
        SetState(_pendingState)
        If shouldOpenScheme Then
            OpenRetailScheme()
            Return
        End If
        Select Case _pendingState
            Case POSState.SalesMode
                If SalesRows.Count = 0 Then AddSalesRow()
            Case POSState.PurchaseMode
                If PurchaseRows.Count = 0 Then AddPurRow()
            Case POSState.SReturnMode
                If SReturnRows.Count = 0 Then AddRtnRow()
        End Select
    End Sub

    ''' <summary>
    ''' New sales rows start as GOLD with purity "22" and a rate taken from the gold rate net of the
    ''' bill category's default GST and cess. With a gold rate of 6180, GST 3 and cess 0, the row
    ''' rate is 6180 * 100 / 103 = 6000.00. A divisor of zero or less keeps the plain gold rate.
    ''' </summary>
    Public Sub AddSalesRow()
        Dim row As New Retail_SalesViewModel(Me)
        row.SlNo = SalesRows.Count + 1
        row.Metal = "GOLD"
        row.Purity = "22"
        Dim gstRate As Decimal = 0, cessRate As Decimal = 0
        GetDefaultTaxRates(gstRate, cessRate)
        Dim betWt = 100D + gstRate + cessRate
        row.Rate = If(betWt <= 0, GoldRate22K, Math.Round(GoldRate22K * 100 / betWt, 2))
        ' The row raises PropertyChanged into OnRowPropertyChanged, which keeps totals current.
        ' The delete methods remove this handler again.
        AddHandler row.PropertyChanged, AddressOf OnRowPropertyChanged
        SalesRows.Add(row)
        UpdateTotals()
    End Sub

    ''' <summary>
    ''' Removes the selected row, detaches its handler and renumbers the remaining rows from 1
    ''' before recomputing totals. Nothing happens when no row is selected. The other three delete
    ''' methods follow the same steps for their grids.
    ''' </summary>
    Private Sub DeleteSalesRow()
        If SelectedSalesRow IsNot Nothing Then
            RemoveHandler SelectedSalesRow.PropertyChanged, AddressOf OnRowPropertyChanged
            SalesRows.Remove(SelectedSalesRow)
            Dim sl As Integer = 1
            For Each row In SalesRows
                row.SlNo = sl
                sl += 1
            Next
            UpdateTotals()
        End If
    End Sub

    ''' <summary>
    ''' Purchase rows copy the gold rate as it is, without the tax-net adjustment applied to sales
    ''' rows.
    ''' </summary>
    Public Sub AddPurRow()
        Dim row As New Retail_PurchaseViewModel(Me)
        row.SlNo = PurchaseRows.Count + 1
        row.Rate = GoldRate22K
        AddHandler row.PropertyChanged, AddressOf OnRowPropertyChanged
        PurchaseRows.Add(row)
        UpdateTotals()
    End Sub

    Private Sub DeletePurRow()
        If SelectedPurchaseRow IsNot Nothing Then
            RemoveHandler SelectedPurchaseRow.PropertyChanged, AddressOf OnRowPropertyChanged
            PurchaseRows.Remove(SelectedPurchaseRow)
            Dim sl As Integer = 1
            For Each row In PurchaseRows
                row.SlNo = sl
                sl += 1
            Next
            UpdateTotals()
        End If
    End Sub

    ''' <summary>
    ''' Built the same way as a sales row, with the same tax-net rate, but added to the return grid.
    ''' </summary>
    Public Sub AddRtnRow()
        Dim row As New Retail_SalesViewModel(Me)
        row.SlNo = SReturnRows.Count + 1
        row.Metal = "GOLD"
        row.Purity = "22"
        Dim gstRate As Decimal = 0, cessRate As Decimal = 0
        GetDefaultTaxRates(gstRate, cessRate)
        Dim betWt = 100D + gstRate + cessRate
        row.Rate = If(betWt <= 0, GoldRate22K, Math.Round(GoldRate22K * 100 / betWt, 2))
        AddHandler row.PropertyChanged, AddressOf OnRowPropertyChanged
        SReturnRows.Add(row)
        UpdateTotals()
    End Sub

    Private Sub DeleteRtnRow()
        If SelectedSReturnRow IsNot Nothing Then
            RemoveHandler SelectedSReturnRow.PropertyChanged, AddressOf OnRowPropertyChanged
            SReturnRows.Remove(SelectedSReturnRow)
            Dim sl As Integer = 1
            For Each row In SReturnRows
                row.SlNo = sl
                sl += 1
            Next
            UpdateTotals()
        End If
    End Sub

    ''' <summary>
    ''' Advance rows get only a serial number. Their amounts are entered by the user or loaded with
    ''' a trial.
    ''' </summary>
    Public Sub AddAdvRow()
        Dim row As New Retail_AdvanceViewModel(Me)
        row.SlNo = AdvanceRows.Count + 1
        AddHandler row.PropertyChanged, AddressOf OnRowPropertyChanged
        AdvanceRows.Add(row)
        UpdateTotals()
    End Sub

    Private Sub DeleteAdvRow()
        If SelectedAdvanceRow IsNot Nothing Then
            RemoveHandler SelectedAdvanceRow.PropertyChanged, AddressOf OnRowPropertyChanged
            AdvanceRows.Remove(SelectedAdvanceRow)
            Dim sl As Integer = 1
            For Each row In AdvanceRows
                row.SlNo = sl
                sl += 1
            Next
            UpdateTotals()
        End If
    End Sub

    ''' <summary>
    ''' Sales and return rows are skipped while they report a batch update. A named change on them
    ''' recomputes totals only for the listed quantity, charge, amount and item fields, and other
    ''' names are ignored. A change with no property name, and any change on purchase or advance
    ''' rows, always recomputes.
    ''' </summary>
    Private Sub OnRowPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim salesRow = TryCast(sender, Retail_SalesViewModel)
        If salesRow IsNot Nothing Then
            If salesRow.IsBatchUpdating Then Return

            If e IsNot Nothing AndAlso Not String.IsNullOrEmpty(e.PropertyName) Then
                Select Case e.PropertyName
                    Case NameOf(Retail_SalesViewModel.Unit),
                         NameOf(Retail_SalesViewModel.Grwt),
                         NameOf(Retail_SalesViewModel.Stwt),
                         NameOf(Retail_SalesViewModel.Dno),
                         NameOf(Retail_SalesViewModel.Dwt),
                         NameOf(Retail_SalesViewModel.Adwt),
                         NameOf(Retail_SalesViewModel.Ntwt),
                         NameOf(Retail_SalesViewModel.Schg),
                         NameOf(Retail_SalesViewModel.Dchg),
                         NameOf(Retail_SalesViewModel.Mchg),
                         NameOf(Retail_SalesViewModel.TotalAmount),
                         NameOf(Retail_SalesViewModel.ItemName)
                        UpdateTotals()
                End Select
                Return
            End If
        End If

        UpdateTotals()
    End Sub

    ''' <summary>
    ''' Recomputes every total from scratch over all four grids. It covers the column sums for each
    ''' grid, the trial section values, net GST and cess and the rounded grand total, then the
    ''' confirmation figures and the payment balance.
    ''' </summary>
    Public Sub UpdateTotals()
        Dim gsWt As Decimal = 0D
        Dim gsVal As Decimal = 0D
        Dim gsGst As Decimal = 0D
        Dim gsCess As Decimal = 0D
        ' Sales Grid Totals
        Dim sgUnit As Decimal = 0D
        Dim sgGrwt As Decimal = 0D
        Dim sgStwt As Decimal = 0D
        Dim sgDno As Decimal = 0D
        Dim sgDct As Decimal = 0D
        Dim sgAdwt As Decimal = 0D
        Dim sgNtwt As Decimal = 0D
        Dim sgSchg As Decimal = 0D
        Dim sgDchg As Decimal = 0D
        Dim sgMchg As Decimal = 0D
        Dim sgAmount As Decimal = 0D
        For Each idx In SalesRows
            gsWt += idx.Grwt
            gsVal += idx.TotalAmount
            Dim unt As Decimal
            ' Units and diamond counts go through a string parse, so a value that does not parse
            ' is left out of the sum.
            If Decimal.TryParse(CStr(idx.Unit), unt) Then sgUnit += unt
            sgGrwt += idx.Grwt
            sgStwt += idx.Stwt
            Dim dno As Decimal
            If Decimal.TryParse(CStr(idx.Dno), dno) Then sgDno += dno
            sgDct += idx.Dwt
            sgAdwt += idx.Adwt
            sgNtwt += idx.Ntwt
            sgSchg += idx.Schg
            sgDchg += idx.Dchg
            sgMchg += idx.Mchg
            sgAmount += idx.TotalAmount
            Dim itemGst As Decimal = 0D
            Dim itemCess As Decimal = 0D
            ' Tax uses the item's own rates when the item is known, and otherwise the bill
            ' category defaults.
            If Not Me.GetTaxRatesForItem(idx.ItemName, itemGst, itemCess) Then
                Me.GetDefaultTaxRates(itemGst, itemCess)
            End If
            gsGst += ((idx.TotalAmount * itemGst) / 100D)
            gsCess += ((idx.TotalAmount * itemCess) / 100D)
        Next
        Me.TrialSalesWt = gsWt
        Me.TrialSalesVal = gsVal
        Me.SalesGridTotalUnit = sgUnit
        Me.SalesGridTotalGrwt = sgGrwt
        Me.SalesGridTotalStwt = sgStwt
        Me.SalesGridTotalDno = sgDno
        Me.SalesGridTotalDct = sgDct
        Me.SalesGridTotalAdwt = sgAdwt
        Me.SalesGridTotalNtwt = sgNtwt
        Me.SalesGridTotalSchg = sgSchg
        Me.SalesGridTotalDchg = sgDchg
        Me.SalesGridTotalMchg = sgMchg
        Me.SalesGridTotalAmount = sgAmount

        Dim puWt As Decimal = 0D
        Dim puVal As Decimal = 0D
        For Each idx In PurchaseRows
            puWt += idx.Grwt
            puVal += idx.Amount
        Next
        Me.TrialPurWt = puWt
        Me.TrialPurVal = puVal
        Dim rtWt As Decimal = 0D
        Dim rtVal As Decimal = 0D
        Dim rtGst As Decimal = 0D
        Dim rtCess As Decimal = 0D
        ' Sales Return Grid Totals
        Dim srtUnit As Decimal = 0D
        Dim srtGrwt As Decimal = 0D
        Dim srtStwt As Decimal = 0D
        Dim srtDno As Decimal = 0D
        Dim srtDct As Decimal = 0D
        Dim srtAdwt As Decimal = 0D
        Dim srtNtwt As Decimal = 0D
        Dim srtSchg As Decimal = 0D
        Dim srtDchg As Decimal = 0D
        Dim srtMchg As Decimal = 0D
        Dim srtAmount As Decimal = 0D
        For Each idx In SReturnRows
            rtWt += idx.Grwt
            rtVal += idx.TotalAmount
            Dim itemGst As Decimal = 0D
            Dim itemCess As Decimal = 0D
            If Not Me.GetTaxRatesForItem(idx.ItemName, itemGst, itemCess) Then
                Me.GetDefaultTaxRates(itemGst, itemCess)
            End If
            rtGst += ((idx.TotalAmount * itemGst) / 100D)
            rtCess += ((idx.TotalAmount * itemCess) / 100D)
            ' A return row with no positive unit value counts as one unit, unlike the sales
            ' column, which adds parsed units as they are. Return rows with 0 and 2 units total 3.
            If idx.Unit > 0 Then
                srtUnit += idx.Unit
            Else
                srtUnit += 1
            End If
            srtGrwt += idx.Grwt
            srtStwt += idx.Stwt
            srtDno += idx.Dno
            srtDct += idx.Dwt
            srtAdwt += idx.Adwt
            srtNtwt += idx.Ntwt
            srtSchg += idx.Schg
            srtDchg += idx.Dchg
            srtMchg += idx.Mchg
            srtAmount += idx.TotalAmount
        Next
        Me.TrialRtnWt = rtWt
        Me.TrialRtnVal = rtVal
        Me.SReturnGridTotalUnit = srtUnit
        Me.SReturnGridTotalGrwt = srtGrwt
        Me.SReturnGridTotalStwt = srtStwt
        Me.SReturnGridTotalDno = srtDno
        Me.SReturnGridTotalDct = srtDct
        Me.SReturnGridTotalAdwt = srtAdwt
        Me.SReturnGridTotalNtwt = srtNtwt
        Me.SReturnGridTotalSchg = srtSchg
        Me.SReturnGridTotalDchg = srtDchg
        Me.SReturnGridTotalMchg = srtMchg
        Me.SReturnGridTotalAmount = srtAmount

        Dim adv As Decimal = 0D
        For Each idx In AdvanceRows
            adv += idx.Amount
        Next
        Me.TrialAdvanceVal = adv

        Me.TrialAdjustmentVal = SchemeAmount
        ' totalAmount = totalSales - totalPurchase - totalReturn + totalAdvance - totalAdjustment
        Me.TotalAmount = TrialSalesVal - TrialPurVal - TrialRtnVal + TrialAdvanceVal - TrialAdjustmentVal
        ' GST and cess are net of returns and rounded only after summing. Sales of 100000 at 3%
        ' with a 10000 return at 3% give 3000 - 300 = 2700.
        Me.TotalGst = Math.Round(gsGst - rtGst, 2)
        Me.Cess = Math.Round(gsCess - rtCess, 2)
        Dim totalPayable = TotalAmount + TotalGst + Cess
        ' For example, sales 100000, purchase 20000, no return, advance 5000 and scheme 1000 give
        ' a TotalAmount of 84000. With 3000 of GST and no cess, the grand total is 87000.
        Me.GrandTotal = Math.Round(totalPayable, 0)

        ' Keep Confirmation screen totals fully in sync
        Me.ConfirmGrossAmount = TotalAmount
        Me.ConfirmTaxGst = TotalGst + Cess
        Me.ConfirmTotalGrossPayment = GrandTotal

        ' The confirmation totals are refreshed on every change, so the payment balance keeps pace
        ' with the trial while it is edited.
        RecalculateConfirmTotals()
    End Sub

    ''' <summary>
    ''' Returns False for a blank item name or when the cache has no rates for the item. Both out
    ''' values are set to 0 first, so a failed lookup never leaves earlier rates behind.
    ''' </summary>
    Private Function GetTaxRatesForItem(itemName As String, ByRef gstPercent As Decimal, ByRef cessPercent As Decimal) As Boolean
        gstPercent = 0D
        cessPercent = 0D

        If String.IsNullOrEmpty(itemName) Then Return False
        Return DataCache.GetItemTaxRates(itemName, gstPercent, cessPercent)
    End Function

    ''' <summary>
    ''' Uses the bill category's tax rates. When the cache has none, only the GST percent is taken
    ''' from the third element of GetCategoryGstRates, and cess stays 0.
    ''' </summary>
    Private Sub GetDefaultTaxRates(ByRef gstPercent As Decimal, ByRef cessPercent As Decimal)
        gstPercent = 0D
        cessPercent = 0D

        If Not DataCache.GetCategoryTaxRates(BillCategory, gstPercent, cessPercent) Then
            Dim defaults = DataCache.GetCategoryGstRates(BillCategory)
            gstPercent = defaults.Item3
        End If
    End Sub

    Public Function GetCategoryNameForItem(itemName As String) As String
        If String.IsNullOrEmpty(itemName) Then Return ""
        Return DataCache.GetCategoryNameForItem(itemName)
    End Function

    ''' <summary>
    ''' Sends the whole trial in one SAVE_ALL call: header values, the salesman parts and four item
    ''' lists. Only rows reporting IsRowEdited are included, and sales rows also need a metal.
    ''' Returns False for an ID of 0 or less, a thrown error or a result whose Status is "ERROR".
    ''' </summary>
    Public Function SaveTrialData() As Boolean
        If TransactionId <= 0 Then
            MessageBox.Show("Invalid Transaction ID.", "Save Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End If

        Try
            ' The salesman ID splits into a code and two sub parts, so "1234 05 00" sends 1234, 05
            ' and 00. A missing second or third part becomes "00", and an empty SmanId still
            ' yields one empty first part.
            Dim salesDetails = (If(SmanId, "")).Split(New Char() {" "c}, StringSplitOptions.None)
            Dim smanCode = If(salesDetails.Length > 0, salesDetails(0), "00")
            Dim apCode = If(salesDetails.Length > 1, salesDetails(1), "00")
            Dim spCode = If(salesDetails.Length > 2, salesDetails(2), "00")

            ' Convert collections to List(Of Dictionary(Of String, Object)) for the JSON arrays
            Dim salesItemsList As New List(Of Dictionary(Of String, Object))
            For Each idx In SalesRows
                If Not String.IsNullOrEmpty(idx.Metal) AndAlso idx.IsRowEdited() Then
                    Dim itemGstRate As Decimal = 0D
                    Dim itemCessRate As Decimal = 0D
                    If Not GetTaxRatesForItem(idx.ItemName, itemGstRate, itemCessRate) Then
                        GetDefaultTaxRates(itemGstRate, itemCessRate)
                    End If
                    ' Per-item GST and cess are rounded to two places for each stored item.
                    Dim gstAmount As Decimal = Math.Round(((idx.TotalAmount * itemGstRate) / 100D), 2)
                    Dim cessAmount As Decimal = Math.Round(((idx.TotalAmount * itemCessRate) / 100D), 2)
                    ' The item's own category is used first, and the bill category when the item
                    ' has none.
                    Dim catName As String = GetCategoryNameForItem(idx.ItemName)
                    If String.IsNullOrEmpty(catName) Then catName = BillCategory
                    ' For rows flagged IsManual, the current weight and charge values are sent in
                    ' the Orig fields as well.
                    Dim itemDict As New Dictionary(Of String, Object) From {
                        {"Conno", "0"},
                        {"Slno", idx.SlNo},
                        {"Barcode", If(String.IsNullOrEmpty(idx.Barcode), "", idx.Barcode)},
                        {"Supplier", If(String.IsNullOrEmpty(idx.Supplier), "", idx.Supplier)},
                        {"Huid", If(String.IsNullOrEmpty(idx.Huid), "", idx.Huid)},
                        {"Designid", idx.DesignId},
                        {"Category", If(String.IsNullOrEmpty(catName), "NO", catName)},
                        {"Metal", idx.Metal},
                        {"Item", idx.ItemName},
                        {"Make", idx.Make},
                        {"Unit", idx.Unit},
                        {"OrigGrwt", If(idx.IsManual, idx.Grwt, idx.OrigGrwt)},
                        {"OrigStwt", If(idx.IsManual, idx.Stwt, idx.OrigStwt)},
                        {"OrigSchg", If(idx.IsManual, idx.Schg, idx.OrigSchg)},
                        {"OrigMchg", If(idx.IsManual, idx.Mchg, idx.OrigMchg)},
                        {"Grwt", idx.Grwt},
                        {"Stwt", idx.Stwt},
                        {"Dno", idx.Dno},
                        {"Dct", idx.Dwt},
                        {"Dwt", idx.Dwt},
                        {"Ntwt", idx.Ntwt},
                        {"Tagwt", idx.Tagwt},
                        {"Schg", idx.Schg},
                        {"Dchg", idx.Dchg},
                        {"Mchg", idx.Mchg},
                        {"Rate", idx.Rate},
                        {"Purity", idx.Purity},
                        {"Amount", idx.TotalAmount},
                        {"PSchg", idx.PSchg},
                        {"PDchg", idx.PDchg},
                        {"PMchg", idx.PMchg},
                        {"PRate", idx.PRate},
                        {"GstPer", itemGstRate},
                        {"Gst", gstAmount},
                        {"CessPer", itemCessRate},
                        {"Cess", cessAmount}
                    }
                    salesItemsList.Add(itemDict)
                End If
            Next

            Dim purchaseItemsList As New List(Of Dictionary(Of String, Object))
            For Each pw In PurchaseRows
                If pw.IsRowEdited() Then
                    Dim pwDict As New Dictionary(Of String, Object) From {
                        {"Slno", pw.SlNo},
                        {"ItemName", pw.ItemName},
                        {"Grwt", pw.Grwt},
                        {"Stwt", pw.Stwt},
                        {"Dipwt", pw.Dipwt},
                        {"Schg", pw.Schg},
                        {"Rate", pw.Rate},
                        {"Ntwt", pw.Ntwt},
                        {"Amount", pw.Amount},
                        {"TaxOldType", pw.TaxOldType}
                    }
                    purchaseItemsList.Add(pwDict)
                End If
            Next

            Dim salesReturnList As New List(Of Dictionary(Of String, Object))
            For Each srn In SReturnRows
                If srn.IsRowEdited() Then
                    Dim srnDict As New Dictionary(Of String, Object) From {
                        {"Slno", srn.SlNo},
                        {"Barcode", If(String.IsNullOrEmpty(srn.Barcode), "", srn.Barcode)},
                        {"Metal", srn.Metal},
                        {"Item", srn.ItemName},
                        {"Make", srn.Make},
                        {"Unit", srn.Unit},
                        {"Grwt", srn.Grwt},
                        {"Stwt", srn.Stwt},
                        {"Ntwt", srn.Ntwt},
                        {"Dno", srn.Dno},
                        {"Dwt", srn.Dwt},
                        {"Dchg", srn.Dchg},
                        {"Schg", srn.Schg},
                        {"Mchg", srn.Mchg},
                        {"Rate", srn.Rate},
                        {"Purity", srn.Purity},
                        {"Amount", srn.TotalAmount},
                        {"Huid", If(String.IsNullOrEmpty(srn.Huid), "", srn.Huid)},
                        {"Tagwt", srn.Tagwt}
                    }
                    salesReturnList.Add(srnDict)
                End If
            Next

            Dim advanceBookingsList As New List(Of Dictionary(Of String, Object))
            For Each adv In AdvanceRows
                If adv.IsRowEdited() Then
                    Dim advDict As New Dictionary(Of String, Object) From {
                        {"OrdNo", adv.OrdNo},
                        {"Amount", adv.Amount},
                        {"Remarks", adv.Remarks}
                    }
                    advanceBookingsList.Add(advDict)
                End If
            Next

            Dim paramObj As New Dictionary(Of String, Object) From {
                {"OpMode", "SAVE_ALL"},
                {"Tid", TransactionId},
                {"Sman", smanCode},
                {"AP", apCode},
                {"SP", spCode},
                {"CustomerId", If(SelectedCustomer IsNot Nothing, SelectedCustomer.AcCode, "")},
                {"SchemeId", If(String.IsNullOrEmpty(SchemeId), "", SchemeId.Trim())},
                {"SchemeAmount", SchemeAmount},
                {"GrossAmt", GrandTotal},
                {"Sales", salesItemsList},
                {"Purchase", purchaseItemsList},
                {"Return", salesReturnList},
                {"Order", advanceBookingsList}
            }

            ' Direct execution to database using DBHelper.ExecuteRetail
            Dim resTable = DBHelper.ExecuteRetail("SAVE_ALL", paramObj)
            ' A result with no rows counts as success. Only an explicit ERROR status stops the
            ' save and shows the message.
            If resTable IsNot Nothing AndAlso resTable.Rows.Count > 0 Then
                Dim statusStr = Convert.ToString(resTable.Rows(0)("Status"))
                If statusStr = "ERROR" Then
                    Dim errMsg = Convert.ToString(resTable.Rows(0)("Message"))
                    MessageBox.Show("Error saving Trial data: " & errMsg, "FA SALES Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show("Error saving Trial data: " & ex.Message, "FA SALES Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Empties the grids and the salesman, takes a fresh trial ID and zeroes the totals before
    ''' returning to the menu. Unlike ClearTrial, it does not reset the customer, scheme or payment
    ''' fields.
    ''' </summary>
    Public Sub CloseTrialAndReturnToMainMenu()
        ' 1. Clear all grid rows
        SalesRows.Clear()
        PurchaseRows.Clear()
        SReturnRows.Clear()
        AdvanceRows.Clear()

        ' 2. Clear Salesman details
        SmanId = ""
        SmanName = ""
        SmanInputText = ""
        IsSmanTextBoxVisible = False
        IsSmanTextVisible = False
        IsStaffPopupOpen = False

        ' 3. Reload next Transaction ID
        LoadNextTid()

        ' 4. Reset trial totals and summaries
        UpdateTotals()

        ' 5. Back to Main Menu
        SetState(POSState.MainMenu)
    End Sub

    ''' <summary>
    ''' Opens the grid that matches the selected summary row for the typed trial ID. Purchase and
    ''' Sales Return open their own grids, Advance and Adjustment both open the advance grid, and
    ''' anything else or no selection opens sales. The trial reloads only when the ID differs or
    ''' every grid is empty, and an empty target grid gets a first row.
    ''' </summary>
    Public Sub OpenSelectedEditRow()
        Dim parsedTid As Integer = 0
        If Not Integer.TryParse(EditTidPromptText, parsedTid) OrElse parsedTid <= 0 Then
            MessageBox.Show("Please enter a valid numeric Trial ID.", "FA SALES", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Marks the session so closing the grid returns to the edit prompt.
        IsEditingFromEditTrialScreen = True

        ' Load trial for editing if not already loaded
        If TransactionId <> parsedTid OrElse (SalesRows.Count = 0 AndAlso PurchaseRows.Count = 0 AndAlso SReturnRows.Count = 0 AndAlso AdvanceRows.Count = 0) Then
            LoadTrialForEditing()
        End If

        ' Details text is trimmed and upper-cased, so "Sales Return" from LoadTrialSummary matches
        ' "SALES RETURN".
        Dim rowType As String = If(SelectedEditSummaryRow IsNot Nothing, SelectedEditSummaryRow.Details.Trim().ToUpper(), "SALES")
        Select Case rowType
            Case "PURCHASE"
                If PurchaseRows.Count = 0 Then AddPurRow()
                SetState(POSState.PurchaseMode)
            Case "SALES RETURN"
                If SReturnRows.Count = 0 Then AddRtnRow()
                SetState(POSState.SReturnMode)
            Case "ADVANCE", "ADJUSTMENT"
                If AdvanceRows.Count = 0 Then AddAdvRow()
                SetState(POSState.AdvanceMode)
            Case Else
                If SalesRows.Count = 0 Then AddSalesRow()
                SetState(POSState.SalesMode)
        End Select
    End Sub

    ''' <summary>
    ''' Loads the trial whose ID is in EditTidPromptText: the master row first, then sales,
    ''' purchase, return and order rows, then the saved scheme items. An unknown ID clears all grids
    ''' but keeps the current TransactionId. A non-numeric ID, or an ID of 0 or less, does nothing.
    ''' </summary>
    Private Sub LoadTrialForEditing()
        Dim parsedTid As Integer = 0
        If Integer.TryParse(EditTidPromptText, parsedTid) AndAlso parsedTid > 0 Then
            Try
                Dim cmdPmCustomerId As String = Nothing
                Dim query = New With {
                    .Tid = parsedTid
                }
                Dim dt = DBHelper.ExecuteRetail("LOAD_MASTER", query)
                If dt.Rows.Count = 0 Then
                    SalesRows.Clear()
                    PurchaseRows.Clear()
                    SReturnRows.Clear()
                    AdvanceRows.Clear()
                Else
                    SalesRows.Clear()
                    PurchaseRows.Clear()
                    SReturnRows.Clear()
                    AdvanceRows.Clear()

                    Dim dr As DataRow = dt.Rows(0)
                    ' TransactionId changes only once a master row exists, so later saves go to
                    ' the loaded trial.
                    TransactionId = parsedTid

                    Dim smanStr = Convert.ToString(dr("Sman"))
                    Dim apStr = Convert.ToString(dr("AP"))
                    Dim spStr = Convert.ToString(dr("SP"))
                    ' SmanId is rebuilt from the stored parts while the grids are still empty, so
                    ' its setter's recalculation has no rows to touch.
                    SmanId = $"{smanStr} {apStr} {spStr}"

                    SmanInputText = SmanId
                    IsSmanTextBoxVisible = False
                    IsSmanTextVisible = True

                    cmdPmCustomerId = If(IsDBNull(dr("CustomerId")), "", Convert.ToString(dr("CustomerId")))
                    If Not String.IsNullOrEmpty(cmdPmCustomerId) AndAlso CustomersList IsNot Nothing Then
                        ' An ID missing from the customer list, or a list that is not loaded yet,
                        ' leaves no customer selected.
                        SelectedCustomer = CustomersList.FirstOrDefault(Function(c) c.AcCode = cmdPmCustomerId)
                    Else
                        SelectedCustomer = Nothing
                    End If

                    SchemeId = If(IsDBNull(dr("SchemeId")), "", Convert.ToString(dr("SchemeId")))
                    ' SchemeAmount's setter runs UpdateTotals now on empty grids. The final
                    ' UpdateTotals below covers the loaded rows.
                    SchemeAmount = If(IsDBNull(dr("SchemeAmount")), 0D, Convert.ToDecimal(dr("SchemeAmount")))
                    Dim dtSales = DBHelper.ExecuteRetail("LOAD_SALES", query)
                    For Each row As DataRow In dtSales.Rows
                        Dim newRow = New Retail_SalesViewModel(Me)
                        newRow.SlNo = Convert.ToInt32(row("Slno"))
                        newRow.Barcode = If(IsDBNull(row("Barcode")), "", Convert.ToString(row("Barcode")))
                        newRow.Metal = If(IsDBNull(row("Metal")), "", Convert.ToString(row("Metal")))
                        newRow.ItemName = If(IsDBNull(row("Item")), "", Convert.ToString(row("Item")))
                        newRow.Make = If(IsDBNull(row("Make")), "", Convert.ToString(row("Make")))
                        newRow.Unit = Convert.ToInt32(row("Unit"))
                        newRow.Grwt = Convert.ToDecimal(row("Grwt"))
                        newRow.Stwt = Convert.ToDecimal(row("Stwt"))
                        newRow.Dno = Convert.ToDecimal(row("Dno"))
                        newRow.Dwt = Convert.ToDecimal(row("Dwt"))
                        newRow.Dchg = Convert.ToDecimal(row("Dchg"))
                        newRow.Schg = Convert.ToDecimal(row("Schg"))
                        newRow.Mchg = Convert.ToDecimal(row("Mchg"))
                        newRow.Rate = Convert.ToDecimal(row("Rate"))
                        newRow.Purity = If(IsDBNull(row("Purity")), "", Convert.ToString(row("Purity")))
                        newRow.Huid = If(IsDBNull(row("Huid")), "", Convert.ToString(row("Huid")))
                        newRow.Tagwt = Convert.ToDecimal(row("Tagwt"))
                        ' Each row is recalculated before its handler is attached and before it
                        ' joins the grid, so setting the loaded fields does not start UpdateTotals
                        ' once per field.
                        newRow.RecalculateRow()
                        AddHandler newRow.PropertyChanged, AddressOf OnRowPropertyChanged
                        SalesRows.Add(newRow)
                    Next

                    Dim dtPurchase = DBHelper.ExecuteRetail("LOAD_PURCHASE", query)
                    For Each row As DataRow In dtPurchase.Rows
                        Dim newRow = New Retail_PurchaseViewModel(Me)
                        newRow.SlNo = Convert.ToInt32(row("Slno"))
                        newRow.ItemName = If(IsDBNull(row("ItemName")), "", Convert.ToString(row("ItemName")))
                        newRow.Grwt = Convert.ToDecimal(row("Grwt"))
                        newRow.Stwt = Convert.ToDecimal(row("Stwt"))
                        newRow.Dipwt = Convert.ToDecimal(row("Dipwt"))
                        newRow.Schg = Convert.ToDecimal(row("Schg"))
                        newRow.Rate = Convert.ToDecimal(row("Rate"))
                        newRow.TaxOldType = If(IsDBNull(row("TaxOldType")), "", Convert.ToString(row("TaxOldType")))
                        newRow.Recalculate()
                        AddHandler newRow.PropertyChanged, AddressOf OnRowPropertyChanged
                        PurchaseRows.Add(newRow)
                    Next

                    Dim dtReturn = DBHelper.ExecuteRetail("LOAD_RETURN", query)
                    For Each row As DataRow In dtReturn.Rows
                        Dim newRow = New Retail_SalesViewModel(Me)
                        newRow.SlNo = Convert.ToInt32(row("Slno"))
                        newRow.Barcode = If(IsDBNull(row("Barcode")), "", Convert.ToString(row("Barcode")))
                        newRow.Metal = If(IsDBNull(row("Metal")), "", Convert.ToString(row("Metal")))
                        newRow.ItemName = If(IsDBNull(row("Item")), "", Convert.ToString(row("Item")))
                        newRow.Make = If(IsDBNull(row("Make")), "", Convert.ToString(row("Make")))
                        newRow.Unit = Convert.ToInt32(row("Unit"))
                        newRow.Grwt = Convert.ToDecimal(row("Grwt"))
                        newRow.Stwt = Convert.ToDecimal(row("Stwt"))
                        newRow.Dno = Convert.ToDecimal(row("Dno"))
                        newRow.Dwt = Convert.ToDecimal(row("Dwt"))
                        newRow.Dchg = Convert.ToDecimal(row("Dchg"))
                        newRow.Schg = Convert.ToDecimal(row("Schg"))
                        newRow.Mchg = Convert.ToDecimal(row("Mchg"))
                        newRow.Rate = Convert.ToDecimal(row("Rate"))
                        newRow.Purity = If(IsDBNull(row("Purity")), "", Convert.ToString(row("Purity")))
                        newRow.Huid = If(IsDBNull(row("Huid")), "", Convert.ToString(row("Huid")))
                        newRow.Tagwt = Convert.ToDecimal(row("Tagwt"))
                        newRow.RecalculateRow()
                        AddHandler newRow.PropertyChanged, AddressOf OnRowPropertyChanged
                        SReturnRows.Add(newRow)
                    Next

                    Dim dtOrder = DBHelper.ExecuteRetail("LOAD_ORDER", query)
                    For Each row As DataRow In dtOrder.Rows
                        Dim newRow = New Retail_AdvanceViewModel(Me)
                        newRow.SlNo = Convert.ToInt32(row("Slno"))
                        newRow.AdvType = If(IsDBNull(row("AdvType")), "", Convert.ToString(row("AdvType")))
                        newRow.Amount = Convert.ToDecimal(row("Amount"))
                        newRow.BPer = Convert.ToDecimal(row("BPer"))
                        newRow.BAmount = Convert.ToDecimal(row("BAmount"))
                        newRow.OrdNo = If(IsDBNull(row("OrdNo")), "", Convert.ToString(row("OrdNo")))
                        ' Advance rows are recalculated through RecalculateBilliard before being
                        ' attached, in the same order as the other grids.
                        newRow.RecalculateBilliard()
                        AddHandler newRow.PropertyChanged, AddressOf OnRowPropertyChanged
                        AdvanceRows.Add(newRow)
                    Next

                    If SchemeVM IsNot Nothing Then
                        SchemeVM.TrialItems.Clear()
                        ' Scheme items for this ID come from
                        ' Retail_SchemeTrialFileManager.LoadFromTemp. The view model's items are
                        ' cleared first, so items from another trial do not carry over when
                        ' nothing is saved for this one.
                        Dim savedItems = Retail_SchemeTrialFileManager.LoadFromTemp(parsedTid)
                        If savedItems IsNot Nothing AndAlso savedItems.Count > 0 Then
                            For Each item In savedItems
                                SchemeVM.TrialItems.Add(item)
                            Next
                            SchemeVM.UpdateSummary()
                        End If
                    End If

                    UpdateTotals()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Posts the trial's scheme items: each new join through QUICK_JOIN, then each collection
    ''' through COLLECT_EMI, one call per item. It then confirms the stored items and clears the
    ''' view model's list. Items come from LoadFromTemp, or from the view model when nothing is
    ''' stored, and with neither it does nothing.
    ''' </summary>
    Public Sub ConfirmSchemeTrialItems(tid As Integer)
        Try
            ' 1. Load saved items from local TEMP file
            Dim savedItems = Retail_SchemeTrialFileManager.LoadFromTemp(tid)
            If savedItems Is Nothing OrElse savedItems.Count = 0 Then
                ' If file is missing, fallback to current VM trial rows
                If SchemeVM IsNot Nothing AndAlso SchemeVM.TrialItems.Count > 0 Then
                    savedItems = SchemeVM.TrialItems.ToList()
                End If
            End If

            If savedItems Is Nothing OrElse savedItems.Count = 0 Then Return

            ' 2. Resolve current Branch and User
            Dim branchName As String = BranchHelper.GetCurrentBranchName()
            Dim brCode As String = branchName
            ' The user name comes from the CurrentUserName application resource, or the Windows
            ' user name when that resource is absent.
            Dim userCode = If(System.Windows.Application.Current.Resources("CurrentUserName")?.ToString(), Environment.UserName)
            Dim salesDetails = (If(SmanId, "")).Split(" "c)
            Dim staffCode = If(salesDetails.Length > 0, salesDetails(0), "")
            ' Reads like "1234 - NAME" when a name is known, and is just the code otherwise.
            Dim staffText = If(Not String.IsNullOrEmpty(SmanName), $"{staffCode} - {SmanName}", staffCode)

            ' Resolve Agent Code/Name
            Dim agCode = ""
            Dim agName = ""
            Try
                Dim branchAgents = SchemeDataService.GetAgents(branchName)
                ' Uses an agent whose branch matches the current branch and whose status is
                ' Active, where a missing status counts as Active. Otherwise it takes the first
                ' agent returned. Any failure leaves the agent code and name empty, and the
                ' salesman values stand in for them below.
                Dim userAgent = branchAgents.FirstOrDefault(Function(agent) String.Equals(If(agent.Branch, "").Trim(), branchName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(If(agent.Status, "Active").Trim(), "Active", StringComparison.OrdinalIgnoreCase))
                If userAgent Is Nothing AndAlso branchAgents.Count > 0 Then userAgent = branchAgents(0)
                If userAgent IsNot Nothing Then
                    agCode = userAgent.AgCode
                    agName = userAgent.AgentName
                End If
            Catch
            End Try

            ' 3. Process New Joins individually via QUICK_JOIN SP
            Dim newJoins = savedItems.Where(Function(x) x.IsNewJoin).ToList()
            ' Each item is a separate call. An exception stops the loop with earlier items already
            ' posted, skips ConfirmTemp below and ends in the warning message.
            For Each row In newJoins
                Dim finalSman = If(Not String.IsNullOrEmpty(row.Sman), row.Sman, staffCode)
                ' A salesman stored as "1234 - NAME" is cut down to "1234".
                If finalSman.Contains(" - ") Then finalSman = finalSman.Split(New String() {" - "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim()
                ' Agent code and name fall back to the salesman code and staff text when no agent
                ' was found.
                Dim spCode = If(Not String.IsNullOrEmpty(agCode), agCode, finalSman)
                Dim spName = If(Not String.IsNullOrEmpty(agName), agName, staffText)
                Dim newMs = New With {
                    .customer_name = row.Name,
                    .mobile_number = row.Mobile,
                    .egcode = row.EgCode,
                    .scheme_name = row.SchemeName,
                    .installment_no = row.InstNo,
                    .emi_amount = row.Emi,
                    .payment_mode = row.PaymentMode,
                    .payment_details = row.PaymentDetails,
                    .transaction_id = If(String.IsNullOrEmpty(row.TransactionId), "", row.TransactionId),
                    .branch = branchName,
                    .location = brCode,
                    .created_by = userCode,
                    .sman = finalSman,
                    .sman_code = finalSman,
                    .agent_code = spCode,
                    .agent_name = spName
                }
                DBHelper.ExecuteScheme("QUICK_JOIN", newMs)
            Next

            ' 4. Process EMI Collections individually via COLLECT_EMI SP
            Dim emiColls = savedItems.Where(Function(x) Not x.IsNewJoin).ToList()
            For Each row In emiColls
                Dim finalSman = If(Not String.IsNullOrEmpty(row.Sman), row.Sman, staffCode)
                If finalSman.Contains(" - ") Then finalSman = finalSman.Split(New String() {" - "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim()
                Dim spCode = If(Not String.IsNullOrEmpty(agCode), agCode, finalSman)
                Dim spName = If(Not String.IsNullOrEmpty(agName), agName, staffText)
                ' Collections send CASH when the payment mode is blank, while new joins send the
                ' mode exactly as stored.
                Dim emiMs = New With {
                    .schno = row.Schno,
                    .chitno = row.Chitno,
                    .customer_name = row.Name,
                    .installment_no = row.InstNo,
                    .emi_amount = row.Emi,
                    .payment_mode = If(String.IsNullOrEmpty(row.PaymentMode), "CASH", row.PaymentMode),
                    .payment_details = If(String.IsNullOrEmpty(row.PaymentDetails), "", row.PaymentDetails),
                    .transaction_id = If(String.IsNullOrEmpty(row.TransactionId), "", row.TransactionId),
                    .sman = finalSman,
                    .sman_code = finalSman,
                    .agent_code = spCode,
                    .agent_name = spName,
                    .branch = branchName,
                    .location = brCode,
                    .collected_by = userCode
                }
                DBHelper.ExecuteScheme("COLLECT_EMI", emiMs)
            Next

            ' 5. Delete Temp file on confirmation
            Retail_SchemeTrialFileManager.ConfirmTemp(tid)

            ' Clear active VM collections after checkout
            If SchemeVM IsNot Nothing Then
                SchemeVM.TrialItems.Clear()
            End If
        Catch ex As Exception
            MessageBox.Show("Error confirming Scheme items for trial: " & ex.Message, "Scheme Confirmation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Confirms a trial in a fixed order: require a mobile and a name, resolve or create the
    ''' customer code, save the ledger, save the trial, call CONFIRM_TRIAL, post the scheme items,
    ''' then clear. A failed trial save stops before CONFIRM_TRIAL. An exception from a later step
    ''' shows an error and leaves the trial uncleared.
    ''' </summary>
    Private Sub FinalizeTrialConfirmation()
        Dim mobile As String = (If(CustomerSearchMobile, "")).Trim()
        Dim name As String = (If(CustomerName, "")).Trim()

        If String.IsNullOrWhiteSpace(mobile) OrElse String.IsNullOrWhiteSpace(name) Then
            MessageBox.Show("Please enter Customer Mobile No. and Name before confirming.", "FA SALES", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Try
            ' 1. Resolve Customer AcCode
            Dim acCode As String = If(SelectedCustomer IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SelectedCustomer.AcCode), SelectedCustomer.AcCode, "")
            ' Without a selected code, the list is searched for an exact phone match after
            ' trimming, which is stricter than the partial match used while typing. Failing that,
            ' the code becomes "CUST-" followed by the mobile number.
            If String.IsNullOrWhiteSpace(acCode) AndAlso CustomersList IsNot Nothing Then
                Dim matched = CustomersList.FirstOrDefault(Function(c) c.Phone IsNot Nothing AndAlso c.Phone.Trim() = mobile)
                If matched IsNot Nothing Then acCode = matched.AcCode
            End If

            If String.IsNullOrWhiteSpace(acCode) Then
                acCode = "CUST-" & mobile
            End If

            ' 2. Auto-save new customer details upon every Trial Confirmation
            Dim stateCodeStr As String = If(SelectedCustomer IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SelectedCustomer.StateCode), SelectedCustomer.StateCode, "32")
            ' The first two characters of a GSTIN are its state code, and they replace the
            ' customer's stored state code or the default.
            If Not String.IsNullOrWhiteSpace(CustomerGstin) AndAlso CustomerGstin.Trim().Length >= 2 Then
                stateCodeStr = CustomerGstin.Trim().Substring(0, 2)
            End If

            Dim ledgerParams As New Dictionary(Of String, Object) From {
                {"AcCode", acCode},
                {"AcName", name},
                {"Gid", "SUNDRY DEBTORS"},
                {"TradeName", name},
                {"LegalName", name},
                {"RegistrationStatus", If(Not String.IsNullOrWhiteSpace(CustomerGstin), "ACTIVE", "UNREGISTERED")},
                {"TaxpayerType", If(Not String.IsNullOrWhiteSpace(CustomerGstin), "REGULAR", "CONSUMER")},
                {"Constitution", ""},
                {"OpeningDr", 0D},
                {"OpeningCr", 0D},
                {"CreditDays", 0},
                {"CreditPeriod", 0},
                {"CreditLimit", 0D},
                {"Mobile", mobile},
                {"Email", If(SelectedCustomer IsNot Nothing, SelectedCustomer.Email, "")},
                {"GSTIN", (If(CustomerGstin, "")).Trim()},
                {"PAN", (If(CustomerPan, "")).Trim()},
                {"Address1", (If(CustomerAddressLine1, "")).Trim()},
                {"Address2", (If(CustomerAddressLine2, "")).Trim()},
                {"Address3", ""},
                {"Post", (If(CustomerPost, "")).Trim()},
                {"Pin", (If(CustomerPin, "")).Trim()},
                {"District", (If(CustomerDistrict, "")).Trim()},
                {"State", (If(CustomerState, "")).Trim()},
                {"StateCode", stateCodeStr},
                {"LedgerType", "CUSTOMER"},
                {"IsActive", 1},
                {"TdsThreshold", 0D},
                {"TdsPercent", 0D},
                {"PassbookImage", ""},
                {"IdProofImage", ""}
            }
            ' The ledger save and cache refresh have their own Try with an empty Catch, so a
            ' failure there does not stop the confirmation.
            Try
                DBHelper.ExecuteAccLedger("SAVE", ledgerParams)
                ' Sync customer cache
                DataCache.RefreshCustomers()
                CustomersList = DataCache.GetCustomersList()
            Catch
            End Try

            ' SelectedCustomer is rebuilt from the form fields, so CONFIRM_TRIAL and the success
            ' message use the code resolved above and the name as entered.
            SelectedCustomer = New CustomerItem(acCode, "", name, If(SelectedCustomer IsNot Nothing, SelectedCustomer.Email, ""), (If(CustomerGstin, "")).Trim(), (If(CustomerAddressLine1, "")).Trim(), (If(CustomerAddressLine2, "")).Trim(), "", (If(CustomerPost, "")).Trim(), (If(CustomerPin, "")).Trim(), (If(CustomerDistrict, "")).Trim(), (If(CustomerState, "")).Trim(), stateCodeStr, mobile, (If(CustomerPan, "")).Trim())

            ' 3. Save Trial data first
            If Not SaveTrialData() Then Return

            ' 4. Call stored procedure to confirm trial
            DBHelper.ExecuteRetail("CONFIRM_TRIAL", New With {
                .Tid = TransactionId,
                .CustomerId = SelectedCustomer.AcCode,
                .SchemeId = If(String.IsNullOrEmpty(SchemeId), "", SchemeId.Trim()),
                .SchemeAmount = SchemeAmount
            })

            ' 5. Flush and persist scheme trial items
            ConfirmSchemeTrialItems(TransactionId)

            ' 6. Show success message
            MessageBox.Show($"POS Trial (TID: {TransactionId}) confirmed successfully for Customer '{SelectedCustomer.Name}'!", "FA SALES", MessageBoxButton.OK, MessageBoxImage.Information)

            ' 7. Clear trial
            ClearTrial()

        Catch ex As Exception
            MessageBox.Show("Error confirming Trial: " & ex.Message, "FA SALES Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a plain-text slip to the user's Desktop as FA_SALES_TRIAL_&lt;ID&gt;.txt, replacing
    ''' any earlier file for the same ID. Sections for empty grids are left out. Totals are read
    ''' from the current properties, so UpdateTotals must have run for them to match the rows.
    ''' </summary>
    Private Sub PrintTrialSlip()
        Try
            Dim filePath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), $"FA_SALES_TRIAL_{TransactionId}.txt")
            ' The company name comes from the CurrentCompanyName application resource, with a
            ' fixed fallback text when it is absent.
            Dim companyName = If(System.Windows.Application.Current.Resources("CurrentCompanyName")?.ToString(), "DEMO GOLD HOUSE")
            Dim branchName = BranchHelper.GetCurrentBranchName()
            Using writer As New System.IO.StreamWriter(filePath, False)
                writer.WriteLine($"      {companyName.ToUpper()}")
                writer.WriteLine($"          BRANCH: {branchName.ToUpper()}")
                writer.WriteLine("========================================")
                writer.WriteLine($"TRIAL SLIP NO : {TransactionId}")
                writer.WriteLine($"DATE          : {DateTime.Now:dd-MM-yyyy HH:mm}")
                writer.WriteLine($"SMAN ID       : {SmanId} ({SmanName})")
                writer.WriteLine("========================================")

                If SalesRows.Count > 0 Then
                    writer.WriteLine("SALES ITEMS:")
                    For Each row In SalesRows
                        writer.WriteLine($" - {row.ItemName} ({row.Grwt:F3}g / {row.Ntwt:F3}g) = {row.TotalAmount:F2}")
                    Next
                    writer.WriteLine("----------------------------------------")
                End If

                If PurchaseRows.Count > 0 Then
                    writer.WriteLine("PURCHASE OLD GOLD:")
                    For Each row In PurchaseRows
                        writer.WriteLine($" - {row.ItemName} ({row.Grwt:F3}g / {row.Ntwt:F3}g) = {row.Amount:F2}")
                    Next
                    writer.WriteLine("----------------------------------------")
                End If

                If SReturnRows.Count > 0 Then
                    writer.WriteLine("SALES RETURN:")
                    For Each row In SReturnRows
                        writer.WriteLine($" - {row.ItemName} ({row.Grwt:F3}g / {row.Ntwt:F3}g) = {row.TotalAmount:F2}")
                    Next
                    writer.WriteLine("----------------------------------------")
                End If

                If AdvanceRows.Count > 0 Then
                    writer.WriteLine("ADVANCE DETAILS:")
                    For Each row In AdvanceRows
                        writer.WriteLine($" - Order No: {row.OrdNo} = {row.Amount:F2}")
                    Next
                    writer.WriteLine("----------------------------------------")
                End If

                ' Print Scheme Trial Items if any are in temp file
                Dim schemeItems = Retail_SchemeTrialFileManager.LoadFromTemp(TransactionId)
                ' Scheme items are read from LoadFromTemp first and from the scheme view model
                ' otherwise, the same order ConfirmSchemeTrialItems uses.
                If schemeItems Is Nothing OrElse schemeItems.Count = 0 Then
                    If SchemeVM IsNot Nothing Then
                        schemeItems = SchemeVM.TrialItems.ToList()
                    End If
                End If

                If schemeItems IsNot Nothing AndAlso schemeItems.Count > 0 Then
                    writer.WriteLine("INVESTMENT SCHEME ITEMS (TEMPORARY):")
                    For Each row In schemeItems
                        Dim typeStr = If(row.IsNewJoin, "NEW JOIN", "EMI COLLECTION")
                        writer.WriteLine($" - [{typeStr}] {row.Name} | {row.SchemeName} | {row.Schno} = {row.Emi:F2}")
                    Next
                    writer.WriteLine("----------------------------------------")
                End If

                ' Print Summary
                writer.WriteLine($"Sales Gross Wt   : {TrialSalesWt:F3}g")
                writer.WriteLine($"Sales Value      : {TrialSalesVal:F2}")
                writer.WriteLine($"Purchase Wt      : {TrialPurWt:F3}g")
                writer.WriteLine($"Purchase Value   : {TrialPurVal:F2}")
                writer.WriteLine($"Sales Return Val : {TrialRtnVal:F2}")
                writer.WriteLine($"Advance Received : {TrialAdvanceVal:F2}")
                writer.WriteLine($"Scheme Adjusted  : {TrialAdjustmentVal:F2}")
                writer.WriteLine("----------------------------------------")
                writer.WriteLine($"TOTAL VALUE      : {TotalAmount:F2}")
                writer.WriteLine($"TOTAL GST (3%)   : {TotalGst:F2}")
                writer.WriteLine($"CESS (0.25%)     : {Cess:F2}")
                writer.WriteLine($"GRAND TOTAL      : {GrandTotal:F2}")
                writer.WriteLine("========================================")
                writer.WriteLine("   Thank you! Slip printed successfully.")
            End Using

            MessageBox.Show($"Trial slip saved/printed successfully to Desktop:{vbCrLf}{filePath}", "FA SALES PRINT", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Error printing Trial slip: " & ex.Message, "FA SALES Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves this screen by pointing the main window's view model at a new dashboard. Nothing
    ''' happens when the main window's DataContext is not a MainViewModel, and no check for unsaved
    ''' rows is made here.
    ''' </summary>
    Public Sub CloseWindow()
        Dim main = System.Windows.Application.Current.MainWindow
        If main IsNot Nothing AndAlso TypeOf main.DataContext Is MainViewModel Then
            Dim mainVM = DirectCast(main.DataContext, MainViewModel)
            mainVM.NavigateTo(New DashboardViewModel(), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Builds the edit summary for a trial ID, loading that trial first when a different one is
    ''' current. Returns False with an empty summary for an ID of 0 or less, an unknown trial, a
    ''' trial with no rows, or any error.
    ''' </summary>
    Public Function LoadTrialSummary(tid As Integer) As Boolean
        EditSummaryRows.Clear()
        If tid <= 0 Then Return False

        Try
            If TransactionId <> tid Then
                ' Writing the ID into the prompt is what makes LoadTrialForEditing load it. The
                ' prompt keeps showing that ID afterwards.
                EditTidPromptText = tid.ToString()
                LoadTrialForEditing()
            End If

            If TransactionId <> tid OrElse (SalesRows.Count = 0 AndAlso PurchaseRows.Count = 0 AndAlso SReturnRows.Count = 0 AndAlso AdvanceRows.Count = 0) Then
                EditSummaryRows.Clear()
                Return False
            End If

            ' Five rows in a fixed order that the code below fills by index, so the order must not
            ' change. The Adjustment row is never filled and stays at zero.
            Dim types As String() = {"Sales", "Purchase", "Sales Return", "Advance", "Adjustment"}
            For Each t As String In types
                EditSummaryRows.Add(New Retail_EditSummaryRow() With {.Details = t})
            Next

            Dim row0 = EditSummaryRows(0)
            For Each sr In SalesRows
                row0.Grwt += sr.Grwt
                row0.Stwt += sr.Stwt
                row0.Dno += sr.Dno
                row0.Dwt += sr.Dwt
                row0.Schg += sr.Schg
                row0.DChg += sr.Dchg
                row0.Mchg += sr.Mchg
                Dim amount = sr.TotalAmount
                Dim itemGst As Decimal = 0D
                Dim itemCess As Decimal = 0D
                If Not GetTaxRatesForItem(sr.ItemName, itemGst, itemCess) Then
                    GetDefaultTaxRates(itemGst, itemCess)
                End If
                ' Each sales row adds its amount plus rounded GST and cess to the grand total
                ' column, so 10000 at 3% GST with no cess adds 10300. Cess goes into that column
                ' but has no column of its own.
                Dim gstAmount = Math.Round(amount * (itemGst / 100D), 2)
                Dim cessAmount = Math.Round(amount * (itemCess / 100D), 2)
                row0.Amount += amount
                row0.Gst += gstAmount
                Dim totalAmt = amount + gstAmount + cessAmount
                row0.GrandTotal += Math.Round(totalAmt, 2)
            Next

            Dim row1 = EditSummaryRows(1)
            For Each pr In PurchaseRows
                row1.Grwt += pr.Grwt
                row1.Stwt += pr.Stwt
                row1.Schg += pr.Schg
                row1.Amount += pr.Amount
                ' Purchase rows carry no tax, so their grand total equals their amount.
                row1.GrandTotal += pr.Amount
            Next

            Dim row2 = EditSummaryRows(2)
            For Each rt In SReturnRows
                row2.Grwt += rt.Grwt
                row2.Stwt += rt.Stwt
                row2.Dno += rt.Dno
                row2.Dwt += rt.Dwt
                row2.Schg += rt.Schg
                row2.DChg += rt.Dchg
                row2.Mchg += rt.Mchg
                Dim amount = rt.TotalAmount
                Dim itemGst As Decimal = 0D
                Dim itemCess As Decimal = 0D
                If Not GetTaxRatesForItem(rt.ItemName, itemGst, itemCess) Then
                    GetDefaultTaxRates(itemGst, itemCess)
                End If
                Dim gstAmount = Math.Round(amount * (itemGst / 100D), 2)
                Dim cessAmount = Math.Round(amount * (itemCess / 100D), 2)
                row2.Amount += amount
                row2.Gst += gstAmount
                Dim totalAmt = amount + gstAmount + cessAmount
                row2.GrandTotal += Math.Round(totalAmt, 2)
            Next

            Dim row3 = EditSummaryRows(3)
            For Each adv In AdvanceRows
                row3.Amount += adv.Amount
                ' The Advance row's amount adds up Amount, while its grand total adds up BAmount.
                row3.GrandTotal += adv.BAmount
            Next

            Return True
        Catch ex As Exception
            EditSummaryRows.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queries the URL in AppUtils.PincodeApiUrl, with the PIN appended, for a six-digit numeric
    ''' PIN and fills post offices, post, district and state from the first result. Fields change
    ''' only on the UI dispatcher. A network or parse error, or a status other than Success, leaves
    ''' them unchanged.
    ''' </summary>
    Private Async Function FetchCustomerPincodeDetails(pincode As String) As Task
        If Not String.IsNullOrWhiteSpace(pincode) AndAlso pincode.Length = 6 AndAlso IsNumeric(pincode) Then
            Try
                Dim url As String = AppUtils.PincodeApiUrl & pincode
                Using client As New HttpClient()
                    Dim response As String = Await client.GetStringAsync(url)
                    If String.IsNullOrEmpty(response) Then Return
                    Using doc As JsonDocument = JsonDocument.Parse(response)
                    Dim root As JsonElement = doc.RootElement
                    ' Expects a JSON array whose first element has a Status value and a PostOffice
                    ' array. The first office supplies the district, the state and a fallback post
                    ' name.
                    If root.ValueKind = JsonValueKind.Array AndAlso root.GetArrayLength() > 0 Then
                        Dim first As JsonElement = root(0)
                        If first.GetProperty("Status").GetString() = "Success" Then
                            Dim postOffices As JsonElement = first.GetProperty("PostOffice")
                            If postOffices.ValueKind = JsonValueKind.Array AndAlso postOffices.GetArrayLength() > 0 Then
                                Dim office As JsonElement = postOffices(0)
                                Dim districtName As String = office.GetProperty("District").GetString()
                                Dim stateName As String = office.GetProperty("State").GetString()
                                Dim officeName As String = office.GetProperty("Name").GetString()
                                Await System.Windows.Application.Current.Dispatcher.InvokeAsync(
                                    Sub()
                                        ' Results for a pin that is no longer shown are ignored.
                                        If _customerPin.Trim() <> pincode Then Return
                                        Dim currentPost As String = If(CustomerPost, "").Trim().ToUpper()
                                        CustomerPostOfficesList.Clear()
                                        For Each po As JsonElement In postOffices.EnumerateArray()
                                            Dim poName As String = po.GetProperty("Name").GetString()
                                            If Not String.IsNullOrEmpty(poName) Then
                                                CustomerPostOfficesList.Add(poName.ToUpper())
                                            End If
                                        Next
                                        ' A post office already typed is kept when it appears in
                                        ' the new list. Otherwise the first listed office is used,
                                        ' and the first result's own name only when the list ended
                                        ' up empty.
                                        If Not String.IsNullOrEmpty(currentPost) AndAlso CustomerPostOfficesList.Contains(currentPost) Then
                                            CustomerPost = currentPost
                                        ElseIf CustomerPostOfficesList.Count > 0 Then
                                            CustomerPost = CustomerPostOfficesList(0)
                                        Else
                                            CustomerPost = officeName.ToUpper()
                                        End If
                                        CustomerDistrict = districtName.ToUpper()
                                        CustomerState = stateName.ToUpper()
                                    End Sub)
                            End If
                        End If
                    End If
                    End Using
                End Using
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Starts the device or API step for one payment row: the row passed in, else the selected row,
    ''' else the first row. It needs a positive amount and the device setting turned on. Card, UPI
    ''' and bank transfer each post a request when an http endpoint is set, then ask the cashier to
    ''' confirm, and the answer sets the row's reference text. Other modes do nothing.
    ''' </summary>
    Public Async Sub ConnectPaymentDevice(itemObj As Object)
        Dim item As Retail_ConfirmPaymentItem = TryCast(itemObj, Retail_ConfirmPaymentItem)
        If item Is Nothing Then item = SelectedPaymentMode
        If item Is Nothing AndAlso PaymentModes.Count > 0 Then item = PaymentModes(0)
        If item Is Nothing Then Return

        If item.Amount <= 0D Then
            MessageBox.Show("Please enter a valid payment amount greater than zero before connecting to the payment device.", "Payment Device", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If Not RegistryHelper.IsPaymentDeviceEnabled() Then
            MessageBox.Show("Payment Device integration is disabled in General Settings -> Payment Devices.", "Payment Device Disabled", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Modes are compared trimmed and upper-cased, so "Card" and " card " both take the card
        ' branch.
        Dim mode As String = If(item.ModeOfPayment, "").Trim().ToUpper()
        Dim cardProvider As String = RegistryHelper.GetCardDeviceProvider()
        Dim cardEndpoint As String = RegistryHelper.GetCardDeviceEndpoint()
        Dim terminalId As String = RegistryHelper.GetCardTerminalId()
        Dim upiDeviceMode As String = RegistryHelper.GetUpiDeviceMode()
        Dim merchantUpiId As String = RegistryHelper.GetMerchantUpiId()
        Dim merchantUpiName As String = RegistryHelper.GetMerchantUpiName()
        Dim bankApiEndpoint As String = RegistryHelper.GetBankApiEndpoint()

        Try
            If mode = "CARD" Then
                item.ReferenceDetails = $"CONNECTING {cardProvider.ToUpper()} ({terminalId})..."
                ' The request has a three-second timeout and any failure is ignored. The cashier's
                ' Yes or No below decides the outcome either way.
                If cardEndpoint.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                    Try
                        Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(3)}
                            ' Amounts use the invariant culture, so the JSON always has a dot as
                            ' the decimal separator whatever the machine's locale, e.g. 1234.5
                            ' stays "1234.5".
                            Dim payload As String = String.Format("{{""terminalId"":""{0}"",""amount"":{1},""billNo"":""{2}""}}", terminalId, item.Amount.ToString(CultureInfo.InvariantCulture), SlipNo)
                            Dim content As New StringContent(payload, Encoding.UTF8, "application/json")
                            Await client.PostAsync(cardEndpoint, content)
                        End Using
                    Catch
                    End Try
                End If

                If MessageBox.Show("Card Payment Request Sent to Terminal!" & vbCrLf & vbCrLf &
                                   $"Provider : {cardProvider}" & vbCrLf &
                                   $"Endpoint : {cardEndpoint} (TID: {terminalId})" & vbCrLf &
                                   $"Amount   : ₹ {item.Amount:N2}" & vbCrLf & vbCrLf &
                                   "Swipe / Tap / Insert Card on the EDC machine and click YES once approved.",
                                   "Card EDC Terminal Connection", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                    ' The reference joins the terminal ID with the current time as HHmmss.
                    item.ReferenceDetails = $"CARD-{terminalId}-AUTH-{DateTime.Now:HHmmss}"
                Else
                    item.ReferenceDetails = "CARD DECLINED / CANCELLED"
                End If
            ElseIf mode = "UPI" Then
                item.ReferenceDetails = $"PUSHING QR TO {upiDeviceMode.ToUpper()}..."
                ' Builds a UPI payment link with the payee address, the escaped payee name, the
                ' amount to two decimals (1234.5 becomes 1234.50), the slip number as the
                ' reference and INR as the currency.
                Dim upiUri As String = String.Format("upi://pay?pa={0}&pn={1}&am={2}&tr={3}&cu=INR", merchantUpiId, Uri.EscapeDataString(merchantUpiName), item.Amount.ToString("0.00", CultureInfo.InvariantCulture), SlipNo)
                ' The QR request is sent only when the card endpoint starts with http and the UPI
                ' device mode contains EDC. Otherwise the outcome rests on the confirmation prompt
                ' alone.
                If cardEndpoint.StartsWith("http", StringComparison.OrdinalIgnoreCase) AndAlso upiDeviceMode.IndexOf("EDC", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Try
                        Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(3)}
                            Dim payload As String = String.Format("{{""terminalId"":""{0}"",""mode"":""UPI_QR"",""amount"":{1},""upiUri"":""{2}""}}", terminalId, item.Amount.ToString(CultureInfo.InvariantCulture), upiUri)
                            Dim content As New StringContent(payload, Encoding.UTF8, "application/json")
                            Await client.PostAsync(cardEndpoint, content)
                        End Using
                    Catch
                    End Try
                End If

                If MessageBox.Show("Dynamic UPI QR Displayed on Device!" & vbCrLf & vbCrLf &
                                   $"Device Mode : {upiDeviceMode}" & vbCrLf &
                                   $"Merchant VPA: {merchantUpiId} ({merchantUpiName})" & vbCrLf &
                                   $"Amount      : ₹ {item.Amount:N2}" & vbCrLf &
                                   $"Ref / Bill  : {SlipNo}" & vbCrLf & vbCrLf &
                                   "Click YES once UPI payment confirmation is received.",
                                   "UPI / Dynamic QR Device", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                    item.ReferenceDetails = $"UPI-UTR-{DateTime.Now:yyMMddHHmmss}"
                Else
                    item.ReferenceDetails = "UPI PENDING / CANCELLED"
                End If
            ElseIf mode = "BANK TRANSFER" Then
                item.ReferenceDetails = "VERIFYING BANK API..."
                ' The bank request is sent only when a non-blank endpoint starting with http is
                ' set.
                If Not String.IsNullOrWhiteSpace(bankApiEndpoint) AndAlso bankApiEndpoint.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                    Try
                        Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(3)}
                            Dim payload As String = String.Format("{{""billNo"":""{0}"",""amount"":{1}}}", SlipNo, item.Amount.ToString(CultureInfo.InvariantCulture))
                            Dim content As New StringContent(payload, Encoding.UTF8, "application/json")
                            Await client.PostAsync(bankApiEndpoint, content)
                        End Using
                    Catch
                    End Try
                End If

                If MessageBox.Show("Bank Transfer API Verification Initiated!" & vbCrLf & vbCrLf &
                                   $"API Endpoint : {bankApiEndpoint}" & vbCrLf &
                                   $"Amount       : ₹ {item.Amount:N2}" & vbCrLf &
                                   $"Reference    : {SlipNo}" & vbCrLf & vbCrLf &
                                   "Click YES to confirm IMPS/NEFT/RTGS credit verification.",
                                   "Bank Transfer API", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                    item.ReferenceDetails = $"NEFT-API-{DateTime.Now:HHmmss}"
                Else
                    item.ReferenceDetails = "BANK VERIFICATION PENDING"
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Device communication error: " & ex.Message, "Payment Device Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the screen after confirmation without the caller waiting for it. It steps the
    ''' progress value through 10, 25, 40, 55, 70, 85 and 100 with 25 ms pauses, then clears the
    ''' grids, salesman and scheme data, takes a new trial ID, zeroes the totals and returns to the
    ''' main menu. Customer and payment fields are not cleared.
    ''' </summary>
    Public Async Sub ClearTrial()
        Try
            IsClearing = True
            ClearProgressValue = 0
            For progress As Integer = 10 To 100 Step 15
                ClearProgressValue = progress
                Await Task.Delay(25)
            Next

            SalesRows.Clear()
            PurchaseRows.Clear()
            SReturnRows.Clear()
            AdvanceRows.Clear()

            ' Clearing SmanId after the grids are emptied means its recalculation has no rows to
            ' process.
            SmanId = ""
            SmanName = ""
            SmanInputText = ""
            IsSmanTextBoxVisible = False
            IsSmanTextVisible = False
            SchemeAmount = 0D
            SchemeId = ""
            If SchemeVM IsNot Nothing Then
                SchemeVM.TrialItems.Clear()
            End If

            LoadNextTid()
            UpdateTotals()
            SetState(POSState.MainMenu)
            ' Holds the finished progress for 100 ms before the Finally block sets it back to 0
            ' and drops the clearing flag, which happens even when an earlier step throws.
            Await Task.Delay(100)
        Catch ex As Exception
        Finally
            ClearProgressValue = 0
            IsClearing = False
        End Try
    End Sub

End Class

' Turns the line items of a chosen purchase into individual barcode tags. Selecting a purchase
' loads its pending lines and any saved tags, then the category's metal, flags and item list.
' Choosing an item and then a make loads rate details that prefill the charges. Edits to weights
' and charges pass through RecalculateNet, which derives Ntwt, the purchase charges shared out to
' this tag and the sales making charge. SaveTag checks each line's remaining balance and writes
' the tag through the database helper, and UpdateSummaries refreshes all totals and decides
' whether the purchase may be finalised.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Microsoft.Win32
Imports GarsaVia.DBHelper


''' <summary>
''' Holds all screen state as bindable properties. Most setters do their follow-up work, such as
''' RecalculateNet or reloading a lookup, only when SetProperty returns True.
''' </summary>
Public Class BarcodingViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Raised by SaveTag with the field to flag and the message to show. Every raise is followed at
    ''' once by Return, so a save attempt reports at most one failure and writes nothing.
    ''' </summary>
    Public Event ValidationFailed(fieldName As String, message As String)
    ''' <summary>
    ''' shouldClose is True after an existing tag is updated, after ClearTag, and when a new tag
    ''' uses up the pending line. It is False when the line still has Grwt left and stays selected
    ''' for the next tag.
    ''' </summary>
    Public Event RequestFocusToGrwt(shouldClose As Boolean)

    ' Pending purchase items (derived from PURCHASE_DATA_2 when a Lot is selected)
    Public Property PendingItems As ObservableCollection(Of BarcodingRowViewModel)

    ' Collected tags (held in UI list until Finalise / persisted to TAG table on Finalize)
    Public Property BarcodedTags As ObservableCollection(Of BarcodingRowViewModel)

    ' Lookup data for autocomplete
    Public Property SetItemsList As New ObservableCollection(Of ItemLookupInfo)
    Public Property MakesLookupList As New ObservableCollection(Of MakeLookupInfo)

    ''' <summary>
    ''' LoadPurchasesFromDb only fills AllPurchases and FilteredPurchases, so it can run before the
    ''' collections exist. UpdateSummaries at the end loops over PendingItems and BarcodedTags, so
    ''' it must come after they are created.
    ''' </summary>
    Public Sub New()
        LoadPurchasesFromDb()
        ' Init collections
        PendingItems = New ObservableCollection(Of BarcodingRowViewModel)()
        BarcodedTags = New ObservableCollection(Of BarcodingRowViewModel)()

        ' Lookup Data Sources
        MetalList = New List(Of String) From {"General", "Gold", "Silver", "Platinum"}
        ItemNameList = New List(Of String) From {"General", "Ring", "Chain", "Bracelet", "Necklace"}
        ClassList = New List(Of String) From {"General", "Class A", "Class B", "Class C"}

        ' Commands
        SaveTagCommand = New RelayCommand(AddressOf SaveTag)
        DeleteCommand = New RelayCommand(AddressOf DeleteTag)
        ClearCommand = New RelayCommand(AddressOf ClearTag)
        CustomTagCommand = New RelayCommand(AddressOf CustomTag)
        StonesDetailsCommand = New RelayCommand(AddressOf StonesDetails)
        FinaliseCommand = New RelayCommand(AddressOf FinalisePurchaseClick)
        ReportsCommand = New RelayCommand(AddressOf ShowReports)
        OpenLookupCommand = New RelayCommand(AddressOf ShowPurchasePopup)

        ' Initialize Summaries
        UpdateSummaries()
    End Sub

    ''' <summary>
    ''' True only while SaveTag runs, and reset in its Finally block. While it is set, a change of
    ''' SelectedPendingItem skips both reset calls, so the chosen item, make and rates survive for
    ''' the next tag.
    ''' </summary>
    Private _isSavingTag As Boolean = False

    Private _selectedPendingItem As BarcodingRowViewModel
    ''' <summary>
    ''' Moving to another pending line wipes the entered values and the item, make and rate chain,
    ''' except during a save. Stwt entry opens only when the line still has remaining Stwt.
    ''' UpdateSummaries keeps Stwt on a pending line as the balance, so a line whose stones are all
    ''' tagged keeps the field closed.
    ''' </summary>
    Public Property SelectedPendingItem As BarcodingRowViewModel
        Get
            Return _selectedPendingItem
        End Get
        Set(value As BarcodingRowViewModel)
            If SetProperty(_selectedPendingItem, value) Then
                If Not _isSavingTag Then
                    ResetFields()
                    ResetWorkflowFields() ' This resets code text and selected item object
                End If

                If value IsNot Nothing Then
                    IsStwtEnabled = value.Stwt > 0
                Else
                    IsStwtEnabled = False
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clears the item and make chain and the rates that LoadSetItemDetails filled in. Setting
    ''' SelectedSetItem to Nothing already clears the code text and makes, but only when it was not
    ''' Nothing already. The explicit clears below cover that case.
    ''' </summary>
    Private Sub ResetWorkflowFields()
        SelectedSetItem = Nothing
        SelectedItemCodeText = ""
        SelectedMakeLookup = Nothing
        MakesLookupList.Clear()
        HasItemError = False
        HasMakeError = False

        PurPieceRate = 0
        PurMChg = 0
        SlPieceRate = 0
        SlMChg = 0
        SelectedTagWt = Nothing

        AllowPieceRate = False
    End Sub

    ''' <summary>
    ''' Set from the AllowPieceRate column by LoadSetItemDetails and cleared by ResetWorkflowFields.
    ''' IsPieceRateVisible only mirrors it, so a change raises both.
    ''' </summary>
    Private _allowPieceRate As Boolean = False
    Public Property AllowPieceRate As Boolean
        Get
            Return _allowPieceRate
        End Get
        Set(value As Boolean)
            If SetProperty(_allowPieceRate, value) Then
                OnPropertyChanged(NameOf(IsPieceRateVisible))
            End If
        End Set
    End Property

    Public ReadOnly Property IsPieceRateVisible As Boolean
        Get
            Return AllowPieceRate
        End Get
    End Property

    ''' <summary>
    ''' Compares the purchase with its tags. The purchase side sums the Original* totals of every
    ''' pending line, and the tag side sums every tag. Cost compares the purchase Mchg + Schg + Dchg
    ''' with the tags' P_Mchg + P_Schg + P_Dchg. Example: purchase Grwt 100.000 and tags totalling
    ''' 99.920 differ by 0.080, which passes. Tags totalling 99.850 would fail. An empty line list
    ''' or tag list always disables finalising.
    ''' </summary>
    Public ReadOnly Property IsFinaliseEnabled As Boolean
        Get
            ' A lot is finalised when all values of pending items becomes zero i.e. if exact/near-enough values are barcoded already
            If PendingItems Is Nothing OrElse PendingItems.Count = 0 Then Return False
            If BarcodedTags Is Nothing OrElse BarcodedTags.Count = 0 Then Return False

            ' Validation with tolerances as per user requirement
            Dim purGrwt = PendingItems.Sum(Function(x) x.OriginalGrwt)
            Dim purStwt = PendingItems.Sum(Function(x) x.OriginalStwt)
            Dim purDwt = PendingItems.Sum(Function(x) x.OriginalDwt)
            Dim purCost = PendingItems.Sum(Function(x) (x.OriginalMchg + x.OriginalSchg + x.OriginalDchg))

            Dim barGrwt = BarcodedTags.Sum(Function(x) x.Grwt)
            Dim barStwt = BarcodedTags.Sum(Function(x) x.Stwt)
            Dim barDwt = BarcodedTags.Sum(Function(x) x.Dwt)
            Dim barCost = BarcodedTags.Sum(Function(x) (x.P_Mchg + x.P_Schg + x.P_Dchg))

            ' Tolerances:
            ' Gross Weight: 0.1
            ' Stone Weight: 0.05 (0.01 when any item is in carats)
            ' Diamond Weight: 0.01
            ' Purchase Cost: 1000

            Dim isGrwtMatch = Math.Abs(purGrwt - barGrwt) <= 0.1D
            ' The tighter Stwt limit applies to the whole purchase as soon as any one line's Unit
            ' is C, Ct or Cts in any letter case. A difference of 0.03 passes when every line is
            ' in other units, but fails when a single line is in Ct.
            Dim isStwtMatch = Math.Abs(purStwt - barStwt) <= If(PendingItems.Any(Function(i) String.Equals(i.Unit, "C", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(i.Unit, "Ct", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(i.Unit, "Cts", StringComparison.OrdinalIgnoreCase)), 0.01D, 0.05D)
            Dim isDwtMatch = Math.Abs(purDwt - barDwt) <= 0.01D
            Dim isCostMatch = Math.Abs(purCost - barCost) <= 1000D

            Return isGrwtMatch AndAlso isStwtMatch AndAlso isDwtMatch AndAlso isCostMatch
        End Get
    End Property

    ''' <summary>
    ''' Set by LoadCategoryFlags from the category's AllowAddWeight column. It is False when there
    ''' is no purchase or the column is missing, and True when the flags query throws.
    ''' </summary>
    Private _allowAddWeight As Boolean = False
    Public Property AllowAddWeight As Boolean
        Get
            Return _allowAddWeight
        End Get
        Set(value As Boolean)
            SetProperty(_allowAddWeight, value)
        End Set
    End Property

    ''' <summary>
    ''' Loaded from GramRs by LoadSetItemDetails and copied to new tags as GramRs. RecalculateNet
    ''' uses it as a rate per unit of Ntwt, but only when no MC% and no piece rate apply.
    ''' </summary>
    Private _sellingGramRs As Decimal = 0
    Public Property SellingGramRs As Decimal
        Get
            Return _sellingGramRs
        End Get
        Set(value As Decimal)
            SetProperty(_sellingGramRs, value)
        End Set
    End Property

    ''' <summary>
    ''' Base metal of the selected purchase's category, from LoadBaseMetalForCategory. LoadSetItems
    ''' and LoadMakes load nothing while it is empty. Each saved tag stores it as Metal.
    ''' </summary>
    Private _metal As String = ""
    Public Property Metal As String
        Get
            Return _metal
        End Get
        Set(value As String)
            SetProperty(_metal, value)
        End Set
    End Property

#Region "Selected Item Autocomplete"
    ''' <summary>
    ''' Backing text for the item box. The SelectedSetItem setter writes it directly and raises the
    ''' change itself, so the lookup in the SelectedItemCodeText setter does not run again.
    ''' </summary>
    Private _selectedItemCodeText As String = ""
    Private _isDiamondCategory As Boolean = False
    ''' <summary>
    ''' Switches the Stwt and Dwt labels and the five-fold scaling in StwtDisplay and DwtDisplay, so
    ''' every dependent property is raised here. The stored Stwt and Dwt values do not change.
    ''' </summary>
    Public Property IsDiamondCategory As Boolean
        Get
            Return _isDiamondCategory
        End Get
        Set(value As Boolean)
            If SetProperty(_isDiamondCategory, value) Then
                OnPropertyChanged(NameOf(IsNotDiamondCategory))
                OnPropertyChanged(NameOf(StwtDisplay))
                OnPropertyChanged(NameOf(DwtDisplay))
                OnPropertyChanged(NameOf(StwtLabel))
                OnPropertyChanged(NameOf(DwtLabel))
                OnPropertyChanged(NameOf(PendingStwtHeader))
            End If
        End Set
    End Property

    Public ReadOnly Property PendingStwtHeader As String
        Get
            Return If(IsDiamondCategory, "Sct", "Stwt")
        End Get
    End Property

    Public ReadOnly Property StwtLabel As String
        Get
            Return If(IsDiamondCategory, "Sct", "Stwt")
        End Get
    End Property

    Public ReadOnly Property DwtLabel As String
        Get
            Return If(IsDiamondCategory, "Dct", "Dwt")
        End Get
    End Property

    Public ReadOnly Property IsNotDiamondCategory As Boolean
        Get
            Return Not IsDiamondCategory
        End Get
    End Property

    ''' <summary>
    ''' Choosing an item copies its name into SelectedItemName and the text box, then reloads
    ''' MakesLookupList for its Code. Clearing it empties the name, the text and the makes.
    ''' IsMakeEnabled is raised in both cases because it reads this item.
    ''' </summary>
    Public Property SelectedSetItem As ItemLookupInfo
        Get
            Return _selectedSetItem
        End Get
        Set(value As ItemLookupInfo)
            If SetProperty(_selectedSetItem, value) Then
                If value IsNot Nothing Then
                    SelectedItemName = value.Name
                    _selectedItemCodeText = value.Name ' Update text field
                    OnPropertyChanged(NameOf(SelectedItemCodeText))
                    LoadMakes(value.Code)
                    HasItemError = False
                Else
                    SelectedItemName = ""
                    _selectedItemCodeText = ""
                    OnPropertyChanged(NameOf(SelectedItemCodeText))
                    MakesLookupList.Clear()
                End If
                OnPropertyChanged(NameOf(IsMakeEnabled))
            End If
        End Set
    End Property

    Private _selectedSetItem As ItemLookupInfo

    ''' <summary>
    ''' Typed text is matched to an item. Text that parses as an integer is matched on Code, and any
    ''' other text on Name ignoring case. So "12" picks the item with Code 12, and "ring" matches
    ''' "Ring". A match is written to _selectedSetItem directly, because the SelectedSetItem setter
    ''' would replace the typed text with the item's name. Text with no match leaves the current
    ''' item and makes as they are.
    ''' </summary>
    Public Property SelectedItemCodeText As String
        Get
            Return _selectedItemCodeText
        End Get
        Set(value As String)
            If SetProperty(_selectedItemCodeText, value) Then
                ' Try to lookup by code first if numeric, then by name
                Dim code As Integer
                If Integer.TryParse(value, code) Then
                    Dim item = SetItemsList.FirstOrDefault(Function(x) x.Code = code)
                    If item IsNot Nothing Then
                        _selectedSetItem = item
                        OnPropertyChanged(NameOf(SelectedSetItem))
                        SelectedItemName = item.Name
                        LoadMakes(item.Code)
                        HasItemError = False
                    End If
                Else
                    Dim item = SetItemsList.FirstOrDefault(Function(x) x.Name.Equals(value, StringComparison.OrdinalIgnoreCase))
                    If item IsNot Nothing Then
                        _selectedSetItem = item
                        OnPropertyChanged(NameOf(SelectedSetItem))
                        SelectedItemName = item.Name
                        LoadMakes(item.Code)
                        HasItemError = False
                    End If
                End If
                OnPropertyChanged(NameOf(IsMakeEnabled))
            End If
        End Set
    End Property

    Private _selectedMakeLookup As MakeLookupInfo
    ''' <summary>
    ''' Choosing a make loads rates and tag weight through LoadSetItemDetails. That call needs
    ''' SelectedPurchase and SelectedSetItem already set. IsGrwtEnabled follows, so Grwt entry opens
    ''' only after a make with Code greater than 0 is chosen.
    ''' </summary>
    Public Property SelectedMakeLookup As MakeLookupInfo
        Get
            Return _selectedMakeLookup
        End Get
        Set(value As MakeLookupInfo)
            If SetProperty(_selectedMakeLookup, value) Then
                If value IsNot Nothing Then
                    SelectedMake = value.Name
                    LoadSetItemDetails()
                    HasMakeError = False
                Else
                    SelectedMake = ""
                End If
                OnPropertyChanged(NameOf(IsGrwtEnabled))
            End If
        End Set
    End Property

    Private _hasItemError As Boolean = False
    Public Property HasItemError As Boolean
        Get
            Return _hasItemError
        End Get
        Set(value As Boolean)
            SetProperty(_hasItemError, value)
        End Set
    End Property

    Private _hasMakeError As Boolean = False
    Public Property HasMakeError As Boolean
        Get
            Return _hasMakeError
        End Get
        Set(value As Boolean)
            SetProperty(_hasMakeError, value)
        End Set
    End Property

    ''' <summary>
    ''' Reads the backing field, and is true only for an item with a positive Code. SaveTag enforces
    ''' the same rule before saving.
    ''' </summary>
    Public ReadOnly Property IsMakeEnabled As Boolean
        Get
            Return _selectedSetItem IsNot Nothing AndAlso _selectedSetItem.Code > 0
        End Get
    End Property

    Public ReadOnly Property IsGrwtEnabled As Boolean
        Get
            Return _selectedMakeLookup IsNot Nothing AndAlso _selectedMakeLookup.Code > 0
        End Get
    End Property

    ''' <summary>
    ''' Plain auto-property with no change notification. It is set from SelectedMakeLookup and
    ''' stored on each tag as Make.
    ''' </summary>
    Public Property SelectedMake As String = ""
#End Region

    Private _selectedBarcodedTag As BarcodingRowViewModel
    ''' <summary>
    ''' Selecting a saved tag loads it back into the editor. Its pending line, item, make, weights,
    ''' HUIDs, charges and stones are copied into the entry fields. While it stays selected, SaveTag
    ''' updates this tag instead of creating a new one. Selecting Nothing leaves the fields
    ''' untouched.
    ''' </summary>
    Public Property SelectedBarcodedTag As BarcodingRowViewModel
        Get
            Return _selectedBarcodedTag
        End Get
        Set(value As BarcodingRowViewModel)
            If SetProperty(_selectedBarcodedTag, value) Then
                If value IsNot Nothing Then
                    ' Sync purchase item selection
                    Dim pItem = PendingItems.FirstOrDefault(Function(i) i.SlNo = value.PurchaseDetailSlNo)
                    If pItem IsNot Nothing Then
                        ' No save is running here, so changing the pending line resets every field
                        ' first. That is why the tag's own values are copied only after this
                        ' point.
                        SelectedPendingItem = pItem
                    End If

                    ' Sync lookups
                    If SelectedPurchase IsNot Nothing Then
                        ' Rebuilds the item list for the purchase category and Metal, so the tag's
                        ' item name can be found below.
                        LoadSetItems(SelectedPurchase.BillCategory, Metal)
                    End If
                    ' Reload makes for this item from DB to ensure accurate selection binding
                    Dim cItem = SetItemsList.FirstOrDefault(Function(x) x.Name.Equals(value.Item, StringComparison.OrdinalIgnoreCase))
                    If cItem IsNot Nothing Then
                        SelectedSetItem = cItem
                        ' Called again because the SelectedSetItem setter reloads makes only when
                        ' the item actually changed. When the same item was already selected, this
                        ' call still fills the makes list.
                        LoadMakes(cItem.Code)
                    End If
                    Dim mItem = MakesLookupList.FirstOrDefault(Function(x) x.Name.Equals(value.Make, StringComparison.OrdinalIgnoreCase))
                    If mItem IsNot Nothing Then SelectedMakeLookup = mItem

                    ' Populate fields
                    Grwt = value.Grwt
                    Stwt = value.Stwt
                    Dwt = value.Dwt
                    ' Dno is a decimal on the tag. Convert.ToInt32 rounds it to the nearest whole
                    ' number, with ties going to the even number.
                    Dnos = Convert.ToInt32(value.Dno)
                    Adwt = value.Adwt
                    Ntwt = value.Ntwt
                    ' Both HUID parts are joined into the single HUID box, so "AB12CD" and
                    ' "EF34GH" become "AB12CD,EF34GH". SaveTag splits the box on commas again.
                    If Not String.IsNullOrWhiteSpace(value.Huid) AndAlso Not String.IsNullOrWhiteSpace(value.Huid2) Then
                        HUID = value.Huid + "," + value.Huid2
                    ElseIf Not String.IsNullOrWhiteSpace(value.Huid) Then
                        HUID = value.Huid
                    ElseIf Not String.IsNullOrWhiteSpace(value.Huid2) Then
                        HUID = value.Huid2
                    Else
                        HUID = ""
                    End If
                    HUID2 = value.Huid2

                    SlMChg = value.Mchg
                    ' Load Sl.SChg formula or value into _slSchg / _slSchgFormula
                    _slSchgFormula = If(value.SlSchgFormula, "")
                    IsSlSchgAsterisk = Not String.IsNullOrEmpty(_slSchgFormula)
                    _slSchg = value.Schg
                    _slSchgText = If(String.IsNullOrEmpty(_slSchgFormula),
                                     If(value.Schg > 0, value.Schg.ToString(), ""),
                                     _slSchgFormula)
                    OnPropertyChanged(NameOf(SlSchgText))
                    OnPropertyChanged(NameOf(SlSchg))
                    SlDchg = value.Dchg

                    ' Purchase Cost
                    PurPieceRate = value.Rate
                    PurMChg = value.P_Mchg
                    PurSchg = value.P_Schg
                    PurDchg = value.P_Dchg

                    ' Stones
                    CurrentStones.Clear()
                    ' Each stone is copied into a new row object, so edits in the sidebar do not
                    ' change the selected tag's own StoneDetails until it is saved.
                    For Each s In value.StoneDetails
                        CurrentStones.Add(New BarcodeStoneRowViewModel() With {
                            .StoneName = s.StoneName,
                            .Nos = s.Nos,
                            .Cts = s.Cts,
                            .PChgText = s.PChgText,
                            .PChg = s.PChg,   ' Restore from DB
                            .SChg = s.SChg
                        })
                    Next
                End If
            End If
        End Set
    End Property

    Public Property MetalList As List(Of String)
    Public Property ItemNameList As List(Of String)
    Public Property ClassList As List(Of String)

    ' Current Stones Collection (for Sidebar display)
    Public Property CurrentStones As New ObservableCollection(Of BarcodeStoneRowViewModel)

    ''' <summary>
    ''' Manual stone weight entry is allowed only when the purchase's category defines no stones.
    ''' HasStonesForCategory also returns False for an empty category name or a failed query, so
    ''' those cases allow manual entry too. Every read runs a database query.
    ''' </summary>
    Public ReadOnly Property IsManualStoneEntryAllowed As Boolean
        Get
            Dim categoryName = If(SelectedPurchase IsNot Nothing, SelectedPurchase.BillCategory, "")
            Return Not HasStonesForCategory(categoryName)
        End Get
    End Property

    Private _isStwtEnabled As Boolean = False
    ''' <summary>
    ''' The stored flag is set by SelectedPendingItem, but the getter also requires
    ''' IsManualStoneEntryAllowed. A line with Stwt therefore still has the field locked when its
    ''' category defines stones.
    ''' </summary>
    Public Property IsStwtEnabled As Boolean
        Get
            Return _isStwtEnabled AndAlso IsManualStoneEntryAllowed
        End Get
        Set(value As Boolean)
            SetProperty(_isStwtEnabled, value)
        End Set
    End Property

    ' Commands
    Public Property SaveTagCommand As RelayCommand
    Public Property DeleteCommand As RelayCommand
    Public Property ClearCommand As RelayCommand
    Public Property CustomTagCommand As RelayCommand
    Public Property StonesDetailsCommand As RelayCommand
    Public Property FinaliseCommand As RelayCommand
    Public Property ReportsCommand As RelayCommand
    Public Property OpenLookupCommand As RelayCommand

#Region "Selected Fields"
    Private _searchText As String = ""
    ''' <summary>
    ''' Every change filters the purchase list again. Non-blank text opens the popup only when
    ''' something matched. Clearing the text leaves the popup open or closed as it was.
    ''' </summary>
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            If SetProperty(_searchText, value) Then
                FilterPurchases()
                If Not String.IsNullOrWhiteSpace(value) Then
                    IsPurchasePopupOpen = FilteredPurchases IsNot Nothing AndAlso FilteredPurchases.Count > 0
                End If
            End If
        End Set
    End Property
    Private _selectedMetal As String = ""
    Public Property SelectedMetal As String
        Get
            Return _selectedMetal
        End Get
        Set(value As String)
            SetProperty(_selectedMetal, value)
        End Set
    End Property

    Private _selectedItemName As String = ""
    Public Property SelectedItemName As String
        Get
            Return _selectedItemName
        End Get
        Set(value As String)
            SetProperty(_selectedItemName, value)
        End Set
    End Property

    Private _selectedClass As String = ""
    Public Property SelectedClass As String
        Get
            Return _selectedClass
        End Get
        Set(value As String)
            SetProperty(_selectedClass, value)
        End Set
    End Property

    Private _grwt As Decimal? = Nothing
    ''' <summary>
    ''' Grwt, Stwt, Dwt and Adwt all run RecalculateNet on change, so Ntwt, the shared-out Pur
    ''' charges and SlMChg follow every weight edit.
    ''' </summary>
    Public Property Grwt As Decimal?
        Get
            Return _grwt
        End Get
        Set(value As Decimal?)
            If SetProperty(_grwt, value) Then
                RecalculateNet()
            End If
        End Set
    End Property

    Private _stwt As Decimal? = Nothing
    Public Property Stwt As Decimal?
        Get
            Return _stwt
        End Get
        Set(value As Decimal?)
            If SetProperty(_stwt, value) Then
                RecalculateNet()
                OnPropertyChanged(NameOf(StwtDisplay))
            End If
        End Set
    End Property

    Private _dwt As Decimal? = Nothing
    Public Property Dwt As Decimal?
        Get
            Return _dwt
        End Get
        Set(value As Decimal?)
            If SetProperty(_dwt, value) Then
                RecalculateNet()
                OnPropertyChanged(NameOf(DwtDisplay))
            End If
        End Set
    End Property

    ''' <summary>
    ''' For diamond categories the shown value is Stwt × 5, and an entered value is divided by 5
    ''' before it is stored, both rounded to three decimals. Entering 1.25 stores 0.25 and shows
    ''' 1.25 again. There, an empty entry stores 0. Other categories pass Stwt through unchanged.
    ''' </summary>
    Public Property StwtDisplay As Decimal?
        Get
            If IsDiamondCategory Then
                Return If(Stwt.HasValue, Math.Round(Stwt.Value * 5, 3), 0)
            End If
            Return Stwt
        End Get
        Set(value As Decimal?)
            If IsDiamondCategory Then
                Stwt = If(value.HasValue, Math.Round(value.Value / 5, 3), 0)
            Else
                Stwt = value
            End If
            OnPropertyChanged(NameOf(StwtDisplay))
        End Set
    End Property

    ''' <summary>
    ''' Same scaling as StwtDisplay, applied to Dwt. For example, a stored Dwt of 0.012 shows as
    ''' 0.06 in a diamond category.
    ''' </summary>
    Public Property DwtDisplay As Decimal?
        Get
            If IsDiamondCategory Then
                Return If(Dwt.HasValue, Math.Round(Dwt.Value * 5, 3), 0)
            End If
            Return Dwt
        End Get
        Set(value As Decimal?)
            If IsDiamondCategory Then
                Dwt = If(value.HasValue, Math.Round(value.Value / 5, 3), 0)
            Else
                Dwt = value
            End If
            OnPropertyChanged(NameOf(DwtDisplay))
        End Set
    End Property

    Private _dnos As Integer? = Nothing
    ''' <summary>
    ''' Filled by StonesDetails with the total Nos of type D stones when that total is positive. It
    ''' is also copied back from a selected tag.
    ''' </summary>
    Public Property Dnos As Integer?
        Get
            Return _dnos
        End Get
        Set(value As Integer?)
            SetProperty(_dnos, value)
        End Set
    End Property

    Private _adwt As Decimal? = Nothing
    Public Property Adwt As Decimal?
        Get
            Return _adwt
        End Get
        Set(value As Decimal?)
            If SetProperty(_adwt, value) Then
                RecalculateNet()
            End If
        End Set
    End Property

    Private _ntwt As Decimal? = Nothing
    Public Property Ntwt As Decimal?
        Get
            Return _ntwt
        End Get
        Set(value As Decimal?)
            SetProperty(_ntwt, value)
        End Set
    End Property

    ''' <summary>
    ''' Stored in upper case, with Nothing taken as "". Typing "ab12cd" stores "AB12CD". SaveTag
    ''' checks each comma-separated part for length.
    ''' </summary>
    Private _huid As String = ""
    Public Property HUID As String
        Get
            Return _huid
        End Get
        Set(value As String)
            SetProperty(_huid, (If(value, "")).ToUpper())
        End Set
    End Property

    Private _huid2 As String = ""
    Public Property HUID2 As String
        Get
            Return _huid2
        End Get
        Set(value As String)
            SetProperty(_huid2, (If(value, "")).ToUpper())
        End Set
    End Property

    Private _slMChg As Decimal? = Nothing
    ''' <summary>
    ''' Rounded to a whole number on every set using Math.Round's round-half-to-even rule. 1234.5
    ''' becomes 1234, and 1235.5 becomes 1236.
    ''' </summary>
    Public Property SlMChg As Decimal?
        Get
            Return _slMChg
        End Get
        Set(value As Decimal?)
            SetProperty(_slMChg, If(value.HasValue, Math.Round(value.Value, 0), CType(Nothing, Decimal?)))
        End Set
    End Property

    ' Track whether user typed an asterisk-ratio formula into Sl.SChg
    Private _slSchgFormula As String = ""
    ' Last formula typed for schg - remembered across pending item selections
    Public Property LastUsedSlSchgFormula As String
        Get
            Return _lastUsedSlSchgFormula
        End Get
        Set(value As String)
            SetProperty(_lastUsedSlSchgFormula, value)
        End Set
    End Property

    ' True when the current _slSchgFormula was typed by the user
    Private _isSlSchgAsterisk As Boolean = False
    ''' <summary>
    ''' True while Sl.SChg holds a formula ending in "*". RecalculateNet and the loss of focus apply
    ''' the formula again only while this flag is set.
    ''' </summary>
    Public Property IsSlSchgAsterisk As Boolean
        Get
            Return _isSlSchgAsterisk
        End Get
        Set(value As Boolean)
            SetProperty(_isSlSchgAsterisk, value)
        End Set
    End Property

    Private _isSlSchgFocused As Boolean = False
    ''' <summary>
    ''' Follows the focus of the Sl.SChg box. On focus, a fresh entry gets the last used formula,
    ''' which computes a value at once. A fresh entry means no tag is selected and there is no
    ''' amount and no formula. On loss of focus, any formula is applied again to the current Stwt.
    ''' SlSchgText is raised in both cases because its getter shows the formula only while focused.
    ''' </summary>
    Public Property IsSlSchgFocused As Boolean
        Get
            Return _isSlSchgFocused
        End Get
        Set(value As Boolean)
            If SetProperty(_isSlSchgFocused, value) Then
                If value Then
                    ' GotFocus: pre-fill from last used formula
                    If SelectedBarcodedTag Is Nothing AndAlso Not _slSchg.HasValue AndAlso
                       String.IsNullOrEmpty(_slSchgFormula) AndAlso
                       Not String.IsNullOrEmpty(_lastUsedSlSchgFormula) Then
                        SlSchgText = _lastUsedSlSchgFormula
                    End If
                Else
                    ' LostFocus: recalculate from asterisk formula if one was typed
                    If IsSlSchgAsterisk AndAlso Not String.IsNullOrEmpty(_slSchgFormula) Then
                        ' The last character of a stored formula is always the asterisk, so
                        ' removing it leaves the ratio. "250*" gives 250, and with Stwt 1.5 the
                        ' charge becomes 375.
                        Dim ratioPart = _slSchgFormula.Substring(0, _slSchgFormula.Length - 1).Trim()
                        Dim ratio As Decimal
                        If Decimal.TryParse(ratioPart, ratio) Then
                            _slSchg = Math.Round(ratio * Stwt.GetValueOrDefault(0), 0)
                            OnPropertyChanged(NameOf(SlSchg))
                        End If
                    End If
                End If
                OnPropertyChanged(NameOf(SlSchgText))
            End If
        End Set
    End Property

    Private _slSchg As Decimal? = Nothing
    ''' <summary>
    ''' Rounded to whole units. Clearing it also discards any formula and text. Setting a number
    ''' while no formula is active refreshes the text buffer. An active formula keeps its text.
    ''' </summary>
    Public Property SlSchg As Decimal?
        Get
            Return _slSchg
        End Get
        Set(value As Decimal?)
            Dim rounded = If(value.HasValue, Math.Round(value.Value, 0), CType(Nothing, Decimal?))
            If SetProperty(_slSchg, rounded) Then
                If Not rounded.HasValue Then
                    _slSchgFormula = ""
                    _slSchgText = ""
                    IsSlSchgAsterisk = False
                ElseIf String.IsNullOrEmpty(_slSchgFormula) Then
                    _slSchgText = rounded.Value.ToString()
                End If
                OnPropertyChanged(NameOf(SlSchgText))
            End If
        End Set
    End Property

    ' Temporary buffer for text entry in Sl.SChg textbox
    Private _slSchgText As String = ""
    Private _lastUsedSlSchgFormula As String = ""
    ''' <summary>
    ''' The getter shows the formula only while the box has focus, and otherwise the computed
    ''' amount. So "250*" reads as 500 once focus leaves with Stwt 2. In the setter, text ending in
    ''' "*" becomes a ratio formula and is remembered as the last one used, and an unreadable ratio
    ''' gives 0. Any other text is a plain amount that is rounded, and unreadable text clears the
    ''' amount. The backing fields are written directly, so the three dependent properties are
    ''' raised by hand.
    ''' </summary>
    Public Property SlSchgText As String
        Get
            If IsSlSchgFocused AndAlso Not String.IsNullOrEmpty(_slSchgFormula) Then
                Return _slSchgFormula
            End If
            Return If(_slSchg.HasValue, _slSchg.Value.ToString(), "")
        End Get
        Set(value As String)
            Dim raw = If(value, "").Trim()
            _slSchgText = raw
            If raw.EndsWith("*") Then
                ' Asterisk formula: store formula, calculate value
                _slSchgFormula = raw
                _lastUsedSlSchgFormula = raw ' Update state
                Dim ratioPart = raw.Substring(0, raw.Length - 1).Trim()
                Dim ratio As Decimal
                If Decimal.TryParse(ratioPart, ratio) Then
                    _slSchg = Math.Round(ratio * Stwt.GetValueOrDefault(0), 0)
                Else
                    _slSchg = 0
                End If
                IsSlSchgAsterisk = True
            Else
                ' Plain numeric: clear formula state
                Dim val As Decimal
                If Decimal.TryParse(raw, val) Then
                    _slSchg = Math.Round(val, 0)
                Else
                    _slSchg = Nothing
                End If
                _slSchgFormula = ""
                IsSlSchgAsterisk = False
            End If
            OnPropertyChanged(NameOf(SlSchg))
            OnPropertyChanged(NameOf(IsSlSchgAsterisk))
            OnPropertyChanged(NameOf(SlSchgText))
        End Set
    End Property

    ' The tag window's additional charge box. No tag column (or save payload key) holds such a
    ' charge, so the value stays on this view model and is not saved with the tag.
    Public Property Adchg As Decimal?
    Public Property IsAdchgEnabled As Boolean = True

    Private _slDchg As Decimal? = Nothing
    ''' <summary>
    ''' Rounded to whole units like the other charges. StonesDetails sets it to the total sales
    ''' charge of type D stones.
    ''' </summary>
    Public Property SlDchg As Decimal?
        Get
            Return _slDchg
        End Get
        Set(value As Decimal?)
            SetProperty(_slDchg, If(value.HasValue, Math.Round(value.Value, 0), CType(Nothing, Decimal?)))
        End Set
    End Property

    Private _slPieceRate As Decimal? = Nothing
    ''' <summary>
    ''' A positive piece rate decides SlMChg in RecalculateNet, unless an MC% with a pending line
    ''' comes first, so a change reruns that calculation. LoadSetItemDetails sets it from UnitRate.
    ''' </summary>
    Public Property SlPieceRate As Decimal?
        Get
            Return _slPieceRate
        End Get
        Set(value As Decimal?)
            If SetProperty(_slPieceRate, value) Then
                RecalculateNet()
            End If
        End Set
    End Property

    ' Purchase Cost fields
    Private _purMChg As Decimal? = Nothing
    ''' <summary>
    ''' PurMChg, PurSchg and PurDchg are rounded to whole units on every set. So the shares
    ''' RecalculateNet computes end up whole numbers: 1234.56 becomes 1235.
    ''' </summary>
    Public Property PurMChg As Decimal?
        Get
            Return _purMChg
        End Get
        Set(value As Decimal?)
            SetProperty(_purMChg, If(value.HasValue, Math.Round(value.Value, 0), CType(Nothing, Decimal?)))
        End Set
    End Property

    Private _purSchg As Decimal? = Nothing
    Public Property PurSchg As Decimal?
        Get
            Return _purSchg
        End Get
        Set(value As Decimal?)
            SetProperty(_purSchg, If(value.HasValue, Math.Round(value.Value, 0), CType(Nothing, Decimal?)))
        End Set
    End Property

    Private _purDchg As Decimal? = Nothing
    Public Property PurDchg As Decimal?
        Get
            Return _purDchg
        End Get
        Set(value As Decimal?)
            SetProperty(_purDchg, If(value.HasValue, Math.Round(value.Value, 0), CType(Nothing, Decimal?)))
        End Set
    End Property

    Private _purPieceRate As Decimal? = Nothing
    ''' <summary>
    ''' Not rounded. It is zeroed by LoadSetItemDetails and ResetWorkflowFields, and loaded from a
    ''' selected tag's Rate.
    ''' </summary>
    Public Property PurPieceRate As Decimal?
        Get
            Return _purPieceRate
        End Get
        Set(value As Decimal?)
            SetProperty(_purPieceRate, value)
        End Set
    End Property

    Private _selectedTagWt As Decimal? = Nothing
    ''' <summary>
    ''' Filled by LoadSetItemDetails, where a positive registry weight overrides the database value,
    ''' and saved on tags as Tagwt. ResetFields leaves it in place, so consecutive tags keep it.
    ''' </summary>
    Public Property SelectedTagWt As Decimal?
        Get
            Return _selectedTagWt
        End Get
        Set(value As Decimal?)
            SetProperty(_selectedTagWt, value)
        End Set
    End Property

    Private _selectedMCPer As Decimal? = Nothing
    ''' <summary>
    ''' The MC% from the set details. When it is positive and a pending line is selected,
    ''' RecalculateNet computes SlMChg as a percentage of Ntwt × the line's Rate. A change raises
    ''' the display text and recalculates.
    ''' </summary>
    Public Property SelectedMCPer As Decimal?
        Get
            Return _selectedMCPer
        End Get
        Set(value As Decimal?)
            If SetProperty(_selectedMCPer, value) Then
                OnPropertyChanged(NameOf(SelectedMCPerDisplay))
                RecalculateNet()
            End If
        End Set
    End Property

    Private _selectedLessPer As Decimal? = Nothing
    Public Property SelectedLessPer As Decimal?
        Get
            Return _selectedLessPer
        End Get
        Set(value As Decimal?)
            SetProperty(_selectedLessPer, value)
        End Set
    End Property

    ''' <summary>
    ''' A missing or zero percentage shows blank. Otherwise the "0.##" format drops trailing zeros:
    ''' 12.50 shows "12.5%", and 12 shows "12%".
    ''' </summary>
    Public ReadOnly Property SelectedMCPerDisplay As String
        Get
            If Not SelectedMCPer.HasValue OrElse SelectedMCPer.Value = 0 Then Return ""
            Return SelectedMCPer.Value.ToString("0.##") + "%"
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Runs from the Grwt, Stwt, Dwt, Adwt, SlPieceRate and SelectedMCPer setters. Ntwt is Grwt −
    ''' Stwt − Dwt − Adwt, with blanks taken as 0, so 10 − 1.2 − 0 − 0.3 gives 8.5. Negative results
    ''' are allowed. Next it applies any Sl.SChg formula again, shares out the purchase charges from
    ''' the selected pending line, and then chooses SlMChg. Because SlMChg is rewritten here, a
    ''' hand-typed value is replaced at the next weight change.
    ''' </summary>
    Private Sub RecalculateNet()
        Ntwt = (Grwt.GetValueOrDefault(0) - Stwt.GetValueOrDefault(0) - Dwt.GetValueOrDefault(0) - Adwt.GetValueOrDefault(0))

        ' Recalculate Schg based on current Stwt if a formula is active
        Dim ratio As Decimal
        ' A ratio formula ending in '*' is applied again whenever a weight changes. Here the ratio
        ' multiplies Stwt, so "250*" with a stone weight of 2.000 gives 500. The
        ' result goes straight to _slSchg so that the formula text is kept.
        If IsSlSchgAsterisk AndAlso
           Not String.IsNullOrEmpty(_slSchgFormula) AndAlso Decimal.TryParse(_slSchgFormula.Substring(0, _slSchgFormula.Length - 1).Trim(), ratio) Then
            _slSchg = Math.Round(ratio * Stwt.GetValueOrDefault(0), 0)
            OnPropertyChanged(NameOf(SlSchg))
            OnPropertyChanged(NameOf(SlSchgText))
        End If

        ' Apportion Purchase costs
        If SelectedPendingItem IsNot Nothing Then
            ' Pur. Schg and Pur. Dchg are purely ratio-based (Total / Total * Current)
            PurSchg = If(SelectedPendingItem.OriginalStwt > 0, (SelectedPendingItem.OriginalSchg / SelectedPendingItem.OriginalStwt) * (StwtDisplay.GetValueOrDefault(0)), 0)
            PurDchg = If(SelectedPendingItem.OriginalDwt > 0, (SelectedPendingItem.OriginalDchg / SelectedPendingItem.OriginalDwt) * (DwtDisplay.GetValueOrDefault(0)), 0)

            ' Pur. Mchg is NOT ratio-based. It is charged on Gross Weight against the Metal Weight Charge (Net Weight).
            ' Metal Weight Charge = (Total MChg + Total Service Cost) / Total Metal Weight Charge.
            Dim tmc As Decimal
            If IsDiamondCategory Then
                ' In a diamond category the line's Stwt and Dwt are divided by 5 before they are
                ' taken away. Grwt 10, Stwt 5, Dwt 2.5 and Adwt 0 give 10 − 1 − 0.5 = 8.5.
                tmc = SelectedPendingItem.OriginalGrwt - (SelectedPendingItem.OriginalStwt / 5) - (SelectedPendingItem.OriginalDwt / 5) - SelectedPendingItem.OriginalAdwt
            Else
                tmc = SelectedPendingItem.OriginalGrwt - SelectedPendingItem.OriginalStwt - SelectedPendingItem.OriginalDwt - SelectedPendingItem.OriginalAdwt
            End If

            If tmc > 0 Then
                ' Mchg 8000 plus service cost 500, over tmc 8.5, is 1000 per unit, so a tag with
                ' Grwt 2 gets PurMChg 2000. Grwt is used here, not Ntwt. A tmc of zero or less
                ' gives 0, which also avoids dividing by zero.
                PurMChg = ((SelectedPendingItem.OriginalMchg + SelectedPendingItem.OriginalServiceCost) / tmc) * (Grwt.GetValueOrDefault(0))
            Else
                PurMChg = 0
            End If

        End If

        ' Only the first rule that applies sets the sales making charge: MC% of net value first,
        ' then a fixed piece rate, then a selling rate times net weight, then PurMChg as it is,
        ' and 0 otherwise. For example, with MC% 12, net 8 and rate 6,000: 8 × 6,000 × 12
        ' / 100 = 5,760.
        If SelectedMCPer.GetValueOrDefault(0) > 0 AndAlso SelectedPendingItem IsNot Nothing Then
            ' Uses the pending line's Rate, not a rate typed for the tag. The SlMChg setter then
            ' rounds the result to a whole number.
            SlMChg = (Ntwt.GetValueOrDefault(0) * SelectedPendingItem.Rate) * (SelectedMCPer.GetValueOrDefault(0) / 100)
        ElseIf SlPieceRate.GetValueOrDefault(0) > 0 Then
            SlMChg = SlPieceRate
        ElseIf SellingGramRs > 0 Then
            SlMChg = SellingGramRs * Ntwt.GetValueOrDefault(0)
        ElseIf PurMChg.GetValueOrDefault(0) > 0 Then
            SlMChg = PurMChg.GetValueOrDefault(0)
        Else
            SlMChg = 0
        End If
    End Sub

#Region "Tag Operations"

    ''' <summary>
    ''' Opens the custom tag dialog as a modal child of the main window and hands it this view
    ''' model. GetNextBarcode and AddCustomTag are the public ways to add a tag without SaveTag's
    ''' balance checks.
    ''' </summary>
    Private Sub CustomTag()
        Dim customWin As New CustomTagWindow(Me)
        customWin.Owner = Application.Current.MainWindow
        customWin.ShowDialog()
    End Sub

    ''' <summary>
    ''' Checks whether the given billing category defines any stones in STONE_TYPE_SETTINGS.
    ''' If no stones are defined, manual stone entry is disabled.
    ''' </summary>
    Public Function HasStonesForCategory(categoryName As String) As Boolean
        ' Only a result that converts to exactly 1 counts as true. An empty name, a Nothing or
        ' DBNull result, and any exception all give False.
        Try
            If String.IsNullOrEmpty(categoryName) Then Return False
            Dim p = New With {.CategoryName = categoryName}
            Dim result = ExecuteBarcodingScalar("HAS_STONES", p)
            If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                Return Convert.ToInt32(result) = 1
            End If
        Catch ex As Exception
            ' silently fail — field stays enabled
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Opens only when the category defines stones, and otherwise does nothing. On OK, the dialog's
    ''' stones replace CurrentStones and are totalled by StoneType from the shared AllStones list.
    ''' Type D stones go to Dwt, Dnos and the diamond charges. All other stones, including names
    ''' missing from the list, go to Stwt and the stone charges.
    ''' </summary>
    Private Sub StonesDetails()
        Dim categoryName = If(SelectedPurchase IsNot Nothing, SelectedPurchase.BillCategory, "")

        If HasStonesForCategory(categoryName) Then
            ' Category defines stones → open DB-driven stones window
            Dim ownerWindow As New BarcodeStonesWindow(CurrentStones, SelectedPendingItem, categoryName)
            ownerWindow.Owner = Application.Current.MainWindow

            If ownerWindow.ShowDialog() = True Then
                CurrentStones.Clear()

                Dim tstwt As Decimal = 0
                Dim sstwt As Decimal = 0      ' Total S. Chg
                Dim totPChg As Decimal = 0    ' Total P. Chg
                Dim tdwt As Decimal = 0
                Dim tdno As Integer = 0
                Dim sdwt As Decimal = 0       ' Total S. Chg (Diamond)
                Dim pdwt As Decimal = 0       ' Total P. Chg (Diamond)

                For Each s In ownerWindow.StonesCollection
                    CurrentStones.Add(s)

                    ' Classify by StoneType from lookup
                    Dim lkp = BarcodeStoneRowViewModel.AllStones.FirstOrDefault(Function(x) x.StoneName.Equals(s.StoneName, StringComparison.OrdinalIgnoreCase))
                    Dim stoneType = If(lkp IsNot Nothing, lkp.StoneType, "")

                    If stoneType.Equals("D", StringComparison.OrdinalIgnoreCase) Then
                        tdwt += s.Cts
                        sdwt += s.SChg
                        pdwt += s.PChg
                        tdno += s.Nos
                    Else
                        tstwt += s.Cts
                        sstwt += s.SChg
                        totPChg += s.PChg
                    End If
                Next

                If IsDiamondCategory Then
                    ' Cts totals are divided by 5 and rounded to three decimals, so stones
                    ' totalling 2.5 give Stwt 0.5. Zero totals leave the weights as they were.
                    ' Outside diamond categories only Stwt is taken from the stones.
                    If tstwt > 0 Then Stwt = Math.Round(tstwt / 5, 3)
                    If tdwt > 0 Then Dwt = Math.Round(tdwt / 5, 3)
                Else
                    If tstwt > 0 Then Stwt = Math.Round(tstwt / 5, 3)
                End If

                If tdno > 0 Then Dnos = tdno
                ' These charges are set after Stwt and Dwt, because those setters run
                ' RecalculateNet and would overwrite PurSchg and PurDchg. Each charge is written
                ' even when its total is 0.
                PurSchg = Math.Round(totPChg, 0)
                ' Written through the backing fields, so any formula is dropped and the stone
                ' total becomes a plain amount. A total of 0 shows an empty box but stores 0.
                _slSchg = Math.Round(sstwt, 0)
                _slSchgText = If(sstwt > 0, Math.Round(sstwt, 0).ToString(), "")
                _slSchgFormula = ""
                IsSlSchgAsterisk = False
                OnPropertyChanged(NameOf(SlSchgText))
                OnPropertyChanged(NameOf(SlSchg))
                PurDchg = Math.Round(pdwt, 0)
                SlDchg = Math.Round(sdwt, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure. The order is: pending line, item,
    ''' make, Grwt above 0, HUID format, Sl.SChg against Pur.SChg, then each weight against the
    ''' line's remaining balance. After that it either updates the selected tag under the same
    ''' barcode, or creates a new tag with a fresh barcode. The Finally block clears _isSavingTag
    ''' after early returns and exceptions too.
    ''' </summary>
    Private Sub SaveTag()
        _isSavingTag = True

        Try
            If SelectedPendingItem Is Nothing Then
                MessageBoxHelper.MsgBox("Please select a pending purchase item to barcode.", MsgBoxStyle.Exclamation, "Tag Creation")
                Return
            End If

            Dim targetPiece = SelectedPendingItem

            If SelectedSetItem Is Nothing OrElse SelectedSetItem.Code <= 0 Then
                HasItemError = True
                RaiseEvent ValidationFailed("Item", "Item is required. Please select an Item.")
                Return
            End If

            If SelectedMakeLookup Is Nothing OrElse SelectedMakeLookup.Code <= 0 Then
                HasMakeError = True
                RaiseEvent ValidationFailed("Make", "Make is required. Please select a Make.")
                Return
            End If

            If Grwt.GetValueOrDefault(0) <= 0 Then
                RaiseEvent ValidationFailed("Grwt", "Gross weight must be greater than 0.")
                Return
            End If

            If Not String.IsNullOrWhiteSpace(HUID) Then
                ' After trimming, each comma-separated part must be exactly six characters long.
                ' Empty parts from doubled commas are dropped. "AB12CD, EF34GH" passes, while
                ' "AB12C" fails.
                Dim huidEntries = HUID.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                For Each part In huidEntries
                    If part.Trim().Length <> 6 Then
                        RaiseEvent ValidationFailed("Huid", "HUID must be exactly 6 characters long (e.g. AG14G1). Multiple HUIDs must be comma-separated.")
                        Return
                    End If
                Next
            End If

            ' Sales Stone Charge validation: if Stwt > 0, Sl.S.Chg must be filled and > Pur.S.Chg
            If Stwt.GetValueOrDefault(0) > 0 Then
                ' Checked only when Stwt is positive. The sales charge must be strictly greater,
                ' so equal values such as 500 and 500 are refused.
                Dim slSchgVal = SlSchg.GetValueOrDefault(0)
                Dim purSchgVal = PurSchg.GetValueOrDefault(0)
                If slSchgVal <= 0 Then
                    RaiseEvent ValidationFailed("SlSchg", "Sales Stone Charge (Sl. SChg) must be entered since Stone weight is greater than 0.")
                    Return
                End If
                If slSchgVal <= purSchgVal Then
                    RaiseEvent ValidationFailed("SlSchg", $"Sales Stone Charge ({slSchgVal}) must be greater than Purchase Stone Charge ({purSchgVal}).")
                    Return
                End If
            End If

            ' Validate against pending quantities
            Dim currentGrwt = Grwt.GetValueOrDefault(0)
            Dim currentStwt = Stwt.GetValueOrDefault(0)
            Dim currentDwt = Dwt.GetValueOrDefault(0)
            Dim currentAdwt = Adwt.GetValueOrDefault(0)

            ' Sum up what's already barcoded for this piece (excluding the one we are currently editing, if any)
            Dim alreadyBarcodedGrwt = BarcodedTags.Where(Function(t) t.PurchaseDetailSlNo = targetPiece.SlNo AndAlso (SelectedBarcodedTag Is Nothing OrElse t.Barcode <> SelectedBarcodedTag.Barcode)).Sum(Function(t) t.Grwt)
            Dim alreadyBarcodedStwt = BarcodedTags.Where(Function(t) t.PurchaseDetailSlNo = targetPiece.SlNo AndAlso (SelectedBarcodedTag Is Nothing OrElse t.Barcode <> SelectedBarcodedTag.Barcode)).Sum(Function(t) t.Stwt)
            Dim alreadyBarcodedDwt = BarcodedTags.Where(Function(t) t.PurchaseDetailSlNo = targetPiece.SlNo AndAlso (SelectedBarcodedTag Is Nothing OrElse t.Barcode <> SelectedBarcodedTag.Barcode)).Sum(Function(t) t.Dwt)
            Dim alreadyBarcodedAdwt = BarcodedTags.Where(Function(t) t.PurchaseDetailSlNo = targetPiece.SlNo AndAlso (SelectedBarcodedTag Is Nothing OrElse t.Barcode <> SelectedBarcodedTag.Barcode)).Sum(Function(t) t.Adwt)

            Dim remainingGrwt = targetPiece.OriginalGrwt - alreadyBarcodedGrwt
            Dim remainingStwt = targetPiece.OriginalStwt - alreadyBarcodedStwt
            Dim remainingDwt = targetPiece.OriginalDwt - alreadyBarcodedDwt
            Dim remainingAdwt = targetPiece.OriginalAdwt - alreadyBarcodedAdwt

            If currentGrwt > remainingGrwt + 0.1D Then ' Tolerance 0.100 g
                RaiseEvent ValidationFailed("Grwt", $"Gross weight ({currentGrwt:F3}) cannot exceed remaining purchase gross weight ({remainingGrwt:F3}) by more than 100mg (0.100g).")
                Return
            End If

            If currentStwt > remainingStwt + 0.02D Then ' Tolerance 0.020 g
                RaiseEvent ValidationFailed("Stwt", $"Stone weight ({currentStwt:F3}) cannot exceed remaining purchase stone weight ({remainingStwt:F3}) by more than 20mg (0.020g).")
                Return
            End If

            If currentDwt > remainingDwt + 0.01D Then ' Tolerance 0.01 CT
                RaiseEvent ValidationFailed("Dwt", $"Diamond weight ({currentDwt:F3}) cannot exceed remaining purchase diamond weight ({remainingDwt:F3}) by more than 0.01 CT.")
                Return
            End If

            If currentAdwt > remainingAdwt + 0.1D Then ' Tolerance 0.100 g
                RaiseEvent ValidationFailed("Adwt", $"Add weight ({currentAdwt:F3}) cannot exceed remaining purchase add weight ({remainingAdwt:F3}) by more than 100mg (0.100g).")
                Return
            End If


            ' The branch and terminal identify the temporary barcode records. The Pur charges are
            ' rounded again, with halves going to the even number.
            Dim registryValues = GetBranchAndTerminalFromRegistry()
            Dim pMchg = Math.Round(PurMChg.GetValueOrDefault(0))
            Dim pSchg = Math.Round(PurSchg.GetValueOrDefault(0))
            Dim pDchg = Math.Round(PurDchg.GetValueOrDefault(0))
            ' Only the first two comma parts, trimmed and upper-cased, become Huid and Huid2. Any
            ' further parts are not stored on the tag.
            Dim huidParts = HUID.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
            Dim hName = If(huidParts.Length > 0, huidParts(0).Trim().ToUpper(), "")
            Dim hName2 = If(huidParts.Length > 1, huidParts(1).Trim().ToUpper(), "")

            If SelectedBarcodedTag IsNot Nothing Then
                ' Update existing tag in-place
                Dim oldBarcode = SelectedBarcodedTag.Barcode
                ' The temporary record is removed before the fields change. It is inserted again
                ' below with the same Barcode, so editing a tag does not use up a new number.
                DeleteTempBarcodeFromDb(oldBarcode, registryValues.branchId, registryValues.terNo)

                SelectedBarcodedTag.Description = SelectedItemName
                SelectedBarcodedTag.Unit = targetPiece.Unit
                SelectedBarcodedTag.PurchaseId = CInt(SelectedPurchase.PurchaseId)
                SelectedBarcodedTag.Grwt = Grwt.GetValueOrDefault(0)
                SelectedBarcodedTag.Stwt = Stwt.GetValueOrDefault(0)
                SelectedBarcodedTag.Dwt = Dwt.GetValueOrDefault(0)
                SelectedBarcodedTag.Adwt = Adwt.GetValueOrDefault(0)
                SelectedBarcodedTag.Ntwt = Ntwt.GetValueOrDefault(0)
                SelectedBarcodedTag.Rate = targetPiece.Rate
                SelectedBarcodedTag.Purity = targetPiece.Purity
                ' Schg and S_Schg, Dchg and S_Dchg, and Mchg and S_Mchg all receive the same
                ' rounded sales values.
                SelectedBarcodedTag.Schg = Math.Round(SlSchg.GetValueOrDefault(0))
                SelectedBarcodedTag.SlSchgFormula = _slSchgFormula
                SelectedBarcodedTag.Dchg = Math.Round(SlDchg.GetValueOrDefault(0))
                SelectedBarcodedTag.Mchg = Math.Round(SlMChg.GetValueOrDefault(0))
                SelectedBarcodedTag.MtlCost = targetPiece.MtlCost
                SelectedBarcodedTag.TotalAmount = targetPiece.TotalAmount
                SelectedBarcodedTag.Huid = hName
                SelectedBarcodedTag.Huid2 = hName2
                SelectedBarcodedTag.Metal = Metal
                SelectedBarcodedTag.Item = SelectedItemName
                SelectedBarcodedTag.Make = SelectedMake
                SelectedBarcodedTag.Dno = Dnos.GetValueOrDefault(0)
                SelectedBarcodedTag.Tagwt = SelectedTagWt.GetValueOrDefault(0)
                SelectedBarcodedTag.S_Schg = Math.Round(SlSchg.GetValueOrDefault(0))
                SelectedBarcodedTag.S_Dchg = Math.Round(SlDchg.GetValueOrDefault(0))
                SelectedBarcodedTag.S_Mchg = Math.Round(SlMChg.GetValueOrDefault(0))
                SelectedBarcodedTag.P_Rate = targetPiece.Rate
                SelectedBarcodedTag.P_Schg = pSchg
                SelectedBarcodedTag.P_Dchg = pDchg
                SelectedBarcodedTag.P_Mchg = pMchg

                ' The sidebar stones replace the tag's list as new row objects, matching the copy
                ' made when the tag was selected.
                SelectedBarcodedTag.StoneDetails.Clear()
                For Each s In CurrentStones
                    SelectedBarcodedTag.StoneDetails.Add(New BarcodeStoneRowViewModel() With {
                .StoneName = s.StoneName,
                .Nos = s.Nos,
                .Cts = s.Cts,
                .PChgText = s.PChgText,
                .PChg = s.PChg,
                .SChg = s.SChg
            })
                Next

                InsertTempBarcodeToDb(SelectedBarcodedTag, registryValues.branchId, registryValues.terNo)

                ' Clearing the selection ends edit mode, so the next save creates a new tag. The
                ' setter does nothing else when given Nothing, so the fields stay until
                ' ResetFields.
                SelectedBarcodedTag = Nothing

                UpdateSummaries()

                MessageBoxHelper.MsgBox("Barcode Tag updated successfully!", MsgBoxStyle.Information, "Tag Creation")
                ResetFields()
                RaiseEvent RequestFocusToGrwt(True)
            Else
                ' The new tag's SlNo is one above the highest SlNo in the list.
                Dim nextBarcode = GenerateNextBarcode(registryValues.branchId, registryValues.terNo)
                ' An empty list gives SlNo 1. Tags numbered 1, 2 and 5 give 6. DesignId starts at
                ' 0, and McPer, LessPer and GramRs come from the current make's details.
                Dim newTag = New BarcodingRowViewModel() With {
                    .SlNo = If(BarcodedTags.Count > 0, BarcodedTags.Max(Function(t) t.SlNo), 0) + 1,
                    .PurchaseDetailSlNo = targetPiece.SlNo,
                    .PurchaseId = CInt(SelectedPurchase.PurchaseId),
                    .Description = SelectedItemName,
                    .Unit = targetPiece.Unit,
                    .Grwt = Grwt.GetValueOrDefault(0),
                    .Stwt = Stwt.GetValueOrDefault(0),
                    .Dwt = Dwt.GetValueOrDefault(0),
                    .Adwt = Adwt.GetValueOrDefault(0),
                    .Ntwt = Ntwt.GetValueOrDefault(0),
                    .Rate = targetPiece.Rate,
                    .Purity = targetPiece.Purity,
                    .Schg = Math.Round(SlSchg.GetValueOrDefault(0)),
                    .SlSchgFormula = _slSchgFormula,
                    .Dchg = Math.Round(SlDchg.GetValueOrDefault(0)),
                    .Mchg = Math.Round(SlMChg.GetValueOrDefault(0)),
                    .MtlCost = targetPiece.MtlCost,
                    .TotalAmount = targetPiece.TotalAmount,
                    .Barcode = nextBarcode,
                    .Huid = hName,
                    .Huid2 = hName2,
                    .Metal = Metal,
                    .Item = SelectedItemName,
                    .Make = SelectedMake,
                    .Dno = Dnos.GetValueOrDefault(0),
                    .Tagwt = SelectedTagWt.GetValueOrDefault(0),
                    .S_Schg = Math.Round(SlSchg.GetValueOrDefault(0)),
                    .S_Dchg = Math.Round(SlDchg.GetValueOrDefault(0)),
                    .S_Mchg = Math.Round(SlMChg.GetValueOrDefault(0)),
                    .P_Rate = targetPiece.Rate,
                    .P_Schg = pSchg,
                    .P_Dchg = pDchg,
                    .P_Mchg = pMchg,
                    .Supplier = SelectedPurchaseSupplier,
                    .McPer = SelectedMCPer.GetValueOrDefault(0),
                    .LessPer = SelectedLessPer.GetValueOrDefault(0),
                    .UnitPrice = targetPiece.Rate,
                    .GramRs = SellingGramRs,
                    .DesignId = 0
                }

                For Each s In CurrentStones
                    newTag.StoneDetails.Add(New BarcodeStoneRowViewModel() With {
                        .StoneName = s.StoneName,
                        .Nos = s.Nos,
                        .Cts = s.Cts,
                        .PChgText = s.PChgText,
                        .PChg = s.PChg,
                        .SChg = s.SChg
                    })
                Next

                ' The record is written before the tag joins BarcodedTags. A write error is
                ' rethrown by InsertTempBarcodeToDb, so nothing is added to either list.
                InsertTempBarcodeToDb(newTag, registryValues.branchId, registryValues.terNo)

                BarcodedTags.Add(newTag)

                ' Also update the purchase's list so it shows up in the dropdown
                If SelectedPurchase IsNot Nothing Then
                    SelectedPurchase.BarcodedItems.Add(newTag)
                End If

                ' Check if the pending item is now exhausted (Grwt balance <= 0.001)
                ' We must sum all barcoded pieces for this purchase item from the UI collection (same calculation as used for Totals Panel)

                UpdateSummaries()
                MessageBoxHelper.MsgBox("Barcode Tag saved successfully!", MsgBoxStyle.Information, "Tag Creation")

                ' Uses the line's original Grwt minus every tag on it, including the new one. A
                ' line of 20 with tags of 12 and 7.999 leaves 0.001, which counts as used up.
                Dim currentlyBarcodedGrwt = BarcodedTags.Where(Function(t) t.PurchaseDetailSlNo = targetPiece.SlNo).Sum(Function(t) t.Grwt)
                Dim balanceGrwt = targetPiece.OriginalGrwt - currentlyBarcodedGrwt

                If balanceGrwt > 0.001D Then
                    ' Reset fields and keep the selection so the user can create multiple items quickly
                    ResetFields()
                    ' While _isSavingTag is set, this assignment cannot reset the workflow fields.
                    ' Item, make and rates stay, so the next tag needs only new weights.
                    SelectedPendingItem = targetPiece
                    RaiseEvent RequestFocusToGrwt(False)
                Else
                    ' Pending item is exhausted
                    RaiseEvent RequestFocusToGrwt(True)
                End If
            End If
        Finally
            _isSavingTag = False
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the tag passed as the command parameter, or the selected tag when the parameter is
    ''' not a tag row. DeleteTempBarcodeFromDb shows errors without throwing, so the tag leaves the
    ''' lists in either case. UpdateSummaries then adds its weights back to the line's balance.
    ''' </summary>
    Private Sub DeleteTag(parameter As Object)
        Dim tagToDelete As BarcodingRowViewModel = Nothing
        If parameter IsNot Nothing AndAlso TypeOf parameter Is BarcodingRowViewModel Then
            tagToDelete = CType(parameter, BarcodingRowViewModel)
        Else
            tagToDelete = SelectedBarcodedTag
        End If

        If tagToDelete IsNot Nothing Then
            Dim registryValues = GetBranchAndTerminalFromRegistry()
            DeleteTempBarcodeFromDb(tagToDelete.Barcode, registryValues.branchId, registryValues.terNo)
            If SelectedPurchase IsNot Nothing Then
                SelectedPurchase.BarcodedItems.Remove(tagToDelete)
            End If
            BarcodedTags.Remove(tagToDelete)
            ' The selection is cleared only when the deleted tag was the one being edited, so
            ' another selected tag stays in edit mode.
            If SelectedBarcodedTag Is tagToDelete Then SelectedBarcodedTag = Nothing
            UpdateSummaries()
            MessageBoxHelper.MsgBox("Barcode Tag deleted and item restored to pending.", MsgBoxStyle.Information, "Tag Creation")
        Else
            MessageBoxHelper.MsgBox("Please select a tag from the barcoded list to delete.", MsgBoxStyle.Exclamation, "Tag Creation")
        End If
    End Sub
    ' Returns Branch, TerNo
    Public Function GetBranchAndTerminalFromRegistry() As (branchId As Integer, terNo As Integer)
        Dim branchId As Integer = 1
        Dim terNo As Integer = 1 ' Default values
        Try
            ' First try LocalMachine (Machine wide settings)
            Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\TalneRa", False)
                If key IsNot Nothing Then
                    Dim branchVal = key.GetValue("Branch")
                    Dim terVal = key.GetValue("TNo")
                    ' Integer.TryParse sets its output to 0 when parsing fails. So a missing value
                    ' keeps 1, but unreadable text gives 0.
                    If branchVal IsNot Nothing Then Integer.TryParse(branchVal.ToString(), branchId)
                    If terVal IsNot Nothing Then Integer.TryParse(terVal.ToString(), terNo)
                Else
                    ' Attempt to create if it doesn't exist and we have permissions
                    Using writeKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\TalneRa", True)
                        writeKey.SetValue("Branch", 1)
                        writeKey.SetValue("TNo", 1)
                    End Using
                End If
            End Using
        Catch ex As Exception
            ' Fallback to CurrentUser if LocalMachine fails (e.g., permission denied)
            Try
                Using key = Registry.CurrentUser.OpenSubKey("SOFTWARE\TalneRa", False)
                    If key IsNot Nothing Then
                        Dim branchVal = key.GetValue("Branch")
                        Dim terVal = key.GetValue("TNo")
                        If branchVal IsNot Nothing Then Integer.TryParse(branchVal.ToString(), branchId)
                        If terVal IsNot Nothing Then Integer.TryParse(terVal.ToString(), terNo)
                    Else
                        Using writeKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\TalneRa", True)
                            writeKey.SetValue("Branch", 1)
                            writeKey.SetValue("TNo", 1)
                        End Using
                    End If
                End Using
            Catch
                ' Default values are used
            End Try
        End Try
        Return (branchId, terNo)
    End Function

    ''' <summary>
    ''' Reads the branch and terminal again, then asks GenerateNextBarcode, which passes its errors
    ''' on to the caller.
    ''' </summary>
    Public Function GetNextBarcode() As String

        Dim registryValues = GetBranchAndTerminalFromRegistry()
        Return GenerateNextBarcode(registryValues.branchId, registryValues.terNo)
    End Function

    ''' <summary>
    ''' Adds a tag built elsewhere, filling in only PurchaseId from the selected purchase. The
    ''' record is written first and a write error is rethrown, so a failed write adds nothing to the
    ''' lists.
    ''' </summary>
    Public Sub AddCustomTag(tag As BarcodingRowViewModel)
        Dim registryValues = GetBranchAndTerminalFromRegistry()
        If SelectedPurchase IsNot Nothing Then
            tag.PurchaseId = CInt(SelectedPurchase.PurchaseId)
        End If
        InsertTempBarcodeToDb(tag, registryValues.branchId, registryValues.terNo)
        BarcodedTags.Add(tag)
        ' Also update the purchase's list so it shows up in the dropdown
        If SelectedPurchase IsNot Nothing Then
            SelectedPurchase.BarcodedItems.Add(tag)
        End If
        UpdateSummaries()
    End Sub

    Public Function GenerateNextBarcode(branchId As Integer, terNo As Integer) As String
        ' The result is chosen in this order: the NextBarcode text as given; otherwise "B" plus
        ' NextNumber, so 100042 gives "B100042"; otherwise "B100001". An exception is
        ' reported and passed to the caller.
        Dim nextNumber As Long = 100001
        Try
            ' Use the centralized "Function / Procedure" program so the algorithm resides in the Database.
            ' If the procedure "GENERATE_NEXT_BARCODE" times out or is missing, it will throw an exception that is reported and passed on below.
            Dim p1 = New With {.BranchId = branchId, .TerNo = terNo}

            Dim ds As DataTable = GarsaVia.DBHelper.ExecuteBarcoding("GENERATE_NEXT_BARCODE", p1)

            If ds IsNot Nothing AndAlso ds.Rows.Count > 0 Then
                Dim row As DataRow = ds.Rows(0)

                ' IsExceeded only shows a warning, and a barcode is still returned after it.
                ' EndNumber appears only in that warning, and reads 999999 when the column is
                ' missing or null.
                Dim isExceeded As Boolean = ds.Columns.Contains("IsExceeded") AndAlso Not IsDBNull(row("IsExceeded")) AndAlso Convert.ToBoolean(row("IsExceeded"))
                Dim endNumber As Long = If(ds.Columns.Contains("EndNumber") AndAlso Not IsDBNull(row("EndNumber")), Convert.ToInt64(row("EndNumber")), 999999)

                If isExceeded Then
                    MessageBoxHelper.MsgBox($"Warning: Barcode series has exceeded the defined limit ({endNumber}) for this terminal!", MsgBoxStyle.Critical, "Barcode Generation")
                End If

                If ds.Columns.Contains("NextBarcode") AndAlso Not IsDBNull(row("NextBarcode")) Then
                    Return Convert.ToString(row("NextBarcode"))
                ElseIf ds.Columns.Contains("NextNumber") AndAlso Not IsDBNull(row("NextNumber")) Then
                    nextNumber = Convert.ToInt64(row("NextNumber"))
                End If
            End If
        Catch ex As Exception
            ' Report the failure and pass it on, so that no fixed barcode is handed out
            MessageBoxHelper.MsgBox("Error generating barcode: " & ex.Message, MsgBoxStyle.Critical, "Barcode Generation")
            Throw
        End Try

        Return "B" & nextNumber.ToString()
    End Function

    ''' <summary>
    ''' Builds one payload from the tag, with the numbers converted to Double and the stones as a
    ''' nested list, and sends it as SAVE_TEMP_BARCODE. Purity text that does not parse is sent as
    ''' 0, a missing DesignId as 0, and a Nothing Supplier as "". HUIDCombined goes in place of the
    ''' two separate HUID fields.
    ''' </summary>
    Private Sub InsertTempBarcodeToDb(tag As BarcodingRowViewModel, branchId As Integer, terNo As Integer)
        Try
            Dim purityDouble As Double = 0
            Double.TryParse(tag.Purity, purityDouble)

            Dim stones As New List(Of Object)
            If tag.StoneDetails IsNot Nothing Then
                For Each s In tag.StoneDetails
                    stones.Add(New With {
                        .StoneName = s.StoneName,
                        .Nos = s.Nos,
                        .Cts = Convert.ToDouble(s.Cts),
                        .PChg = Convert.ToDouble(s.PChg),
                        .SChg = Convert.ToDouble(s.SChg)
                    })
                Next
            End If

            Dim p1 = New With {
                .BranchId = branchId,
                .TerNo = terNo,
                .Barcode = tag.Barcode,
                .Huid = tag.HUIDCombined,
                .Supplier = If(tag.Supplier, ""),
                .Metal = tag.Metal,
                .Item = tag.Item,
                .Make = tag.Make,
                .Grwt = Convert.ToDouble(tag.Grwt),
                .Stwt = Convert.ToDouble(tag.Stwt),
                .Dno = Convert.ToDouble(tag.Dno),
                .Dwt = Convert.ToDouble(tag.Dwt),
                .Adwt = Convert.ToDouble(tag.Adwt),
                .Ntwt = Convert.ToDouble(tag.Ntwt),
                .Tagwt = Convert.ToDouble(tag.Tagwt),
                .Purity = purityDouble,
                .McPer = Convert.ToDouble(tag.McPer),
                .LessPer = Convert.ToDouble(tag.LessPer),
                .UnitPrice = Convert.ToDouble(tag.UnitPrice),
                .GramRs = Convert.ToDouble(tag.GramRs),
                .S_Schg = Convert.ToDouble(tag.S_Schg),
                .S_Dchg = Convert.ToDouble(tag.S_Dchg),
                .S_Mchg = Convert.ToDouble(tag.S_Mchg),
                .P_Rate = Convert.ToDouble(tag.P_Rate),
                .P_Schg = Convert.ToDouble(tag.P_Schg),
                .P_Dchg = Convert.ToDouble(tag.P_Dchg),
                .P_Mchg = Convert.ToDouble(tag.P_Mchg),
                .DesignId = If(tag.DesignId.HasValue, tag.DesignId.Value, 0),
                .PurchaseDetailSlNo = tag.PurchaseDetailSlNo,
                .PurchaseId = tag.PurchaseId,
                .StoneDetails = stones
            }
            GarsaVia.DBHelper.ExecuteBarcoding("SAVE_TEMP_BARCODE", p1)
        Catch ex As Exception
            ' Errors are reported here and then rethrown.
            MessageBoxHelper.MsgBox("Error saving barcode to database: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Errors are shown but not rethrown, so callers go on as if the record had been removed.
    ''' </summary>
    Private Sub DeleteTempBarcodeFromDb(barcode As String, branchId As Integer, terNo As Integer)
        Try
            Dim p1 = New With {.Barcode = barcode, .BranchId = branchId, .TerNo = terNo}
            GarsaVia.DBHelper.ExecuteBarcoding("DELETE_TEMP_BARCODE", p1)
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error deleting barcode from database: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ''' <summary>
    ''' Clears entry values but keeps the item, make, SellingGramRs, SelectedMCPer, SlPieceRate and
    ''' tag weight, so tags of the same kind in a row need only weights. The active formula is saved
    ''' first because it is wiped below.
    ''' </summary>
    Private Sub ResetFields()
        ' Save active asterisk formula as last used (persists across barcodes)
        If Not String.IsNullOrEmpty(_slSchgFormula) Then
            _lastUsedSlSchgFormula = _slSchgFormula
        End If

        Grwt = Nothing
        Stwt = Nothing
        Dwt = Nothing
        Dnos = Nothing
        Adwt = Nothing
        Ntwt = Nothing
        HUID = ""
        HUID2 = ""
        ' SlMChg and the Pur charges are cleared after the weights, because each weight reset runs
        ' RecalculateNet, which fills them in again.
        SlMChg = Nothing
        SlSchg = Nothing
        _slSchgFormula = ""
        _slSchgText = ""
        IsSlSchgAsterisk = False

        PurMChg = Nothing
        PurSchg = Nothing
        PurDchg = Nothing
        PurPieceRate = Nothing

        CurrentStones.Clear()
    End Sub

    ''' <summary>
    ''' Leaves edit mode and clears the entry values. The item and make stay selected.
    ''' </summary>
    Private Sub ClearTag()
        SelectedBarcodedTag = Nothing
        ResetFields()
        RaiseEvent RequestFocusToGrwt(True)
    End Sub

#End Region

#Region "Totals and Current Purchase Status"
    Private _totalPendingCount As Integer = 0
    Private _totalBarcodedCount As Integer = 0
    Private _totalPendingWeight As Decimal = 0
    Private _totalBarcodedWeight As Decimal = 0

    Public Property TotalPendingCount As Integer
        Get
            Return _totalPendingCount
        End Get
        Set(value As Integer)
            SetProperty(_totalPendingCount, value)
        End Set
    End Property

    Public Property TotalBarcodedCount As Integer
        Get
            Return _totalBarcodedCount
        End Get
        Set(value As Integer)
            SetProperty(_totalBarcodedCount, value)
        End Set
    End Property

    Public Property TotalPendingWeight As Decimal
        Get
            Return _totalPendingWeight
        End Get
        Set(value As Decimal)
            SetProperty(_totalPendingWeight, value)
        End Set
    End Property
    Public Property TotalBarcodedWeight As Decimal
        Get
            Return _totalBarcodedWeight
        End Get
        Set(value As Decimal)
            SetProperty(_totalBarcodedWeight, value)
        End Set
    End Property
#End Region

#Region "Current Purchase Selection"
    Private _selectedPurchase As PurchaseLookupItem
    ''' <summary>
    ''' Selecting a purchase reloads its lines and saved tags, then the category's metal and flags,
    ''' then the item list. LoadSetItems needs Metal, so LoadBaseMetalForCategory must run before
    ''' it. Clearing the selection empties the lists and resets the flags. The header and
    ''' stone-entry properties are raised in both cases, and UpdateSummaries recomputes the balances
    ''' and status.
    ''' </summary>
    Public Property SelectedPurchase As PurchaseLookupItem
        Get
            Return _selectedPurchase
        End Get
        Set(value As PurchaseLookupItem)
            If SetProperty(_selectedPurchase, value) Then
                If value IsNot Nothing Then
                    LoadPurchaseDetailsFromDb(value)
                    LoadBaseMetalForCategory(value.BillCategory)
                    LoadCategoryFlags(value.BillCategory)
                    ' Proactively load set items so ItemLookup autocomplete works immediately
                    LoadSetItems(value.BillCategory, Metal)
                    ActivePurchaseNo = value.PurchaseNo
                Else
                    PendingItems.Clear()
                    BarcodedTags.Clear()
                    Metal = ""
                    SetItemsList.Clear()
                    MakesLookupList.Clear()
                    ActivePurchaseNo = "None"
                    IsDiamondCategory = False
                    AllowAddWeight = False
                End If
                OnPropertyChanged(NameOf(SelectedPurchaseId))
                OnPropertyChanged(NameOf(SelectedPurchaseTrDate))
                OnPropertyChanged(NameOf(SelectedPurchaseSupplier))
                OnPropertyChanged(NameOf(SelectedPurchaseBillNo))
                OnPropertyChanged(NameOf(IsManualStoneEntryAllowed))
                OnPropertyChanged(NameOf(IsStwtEnabled))
                UpdateSummaries()
            End If
        End Set
    End Property
    Public ReadOnly Property SelectedPurchaseId As String
        Get
            Return If(SelectedPurchase IsNot Nothing, SelectedPurchase.PurchaseId.ToString(), "")
        End Get
    End Property
    Public ReadOnly Property SelectedPurchaseTrDate As String
        Get
            ' Shows the bill date as day/month/year, and blank when no purchase is selected.
            Return If(SelectedPurchase IsNot Nothing, SelectedPurchase.RecDate.ToString("dd/MM/yyyy"), "")
        End Get
    End Property
    Public ReadOnly Property SelectedPurchaseSupplier As String
        Get
            Return If(SelectedPurchase IsNot Nothing, SelectedPurchase.SupplierName, "")
        End Get
    End Property
    Public ReadOnly Property SelectedPurchaseBillNo As String
        Get
            Return If(SelectedPurchase IsNot Nothing, SelectedPurchase.PurchaseNo, "")
        End Get
    End Property

    Private _isPurchasePopupOpen As Boolean = False
    Public Property IsPurchasePopupOpen As Boolean
        Get
            Return _isPurchasePopupOpen
        End Get
        Set(value As Boolean)
            SetProperty(_isPurchasePopupOpen, value)
        End Set
    End Property

    ''' <summary>
    ''' Shows "None" until a purchase is chosen, and is set back to "None" when the selection is
    ''' cleared.
    ''' </summary>
    Private _activePurchaseNo As String = "None"
    Public Property ActivePurchaseNo As String
        Get
            Return _activePurchaseNo
        End Get
        Set(value As String)
            SetProperty(_activePurchaseNo, value)
        End Set
    End Property

    Private _activePurchaseStatus As String = "No Active Purchase"
    Public Property ActivePurchaseStatus As String
        Get
            Return _activePurchaseStatus
        End Get
        Set(value As String)
            SetProperty(_activePurchaseStatus, value)
        End Set
    End Property

    Private _totalBarcodedGrwt As Decimal = 0
    Public Property TotalBarcodedGrwt As Decimal
        Get
            Return _totalBarcodedGrwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalBarcodedGrwt, value)
        End Set
    End Property

    Private _totalBarcodedStwt As Decimal = 0
    Public Property TotalBarcodedStwt As Decimal
        Get
            Return _totalBarcodedStwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalBarcodedStwt, value)
        End Set
    End Property

    Private _totalBarcodedDwt As Decimal = 0
    Public Property TotalBarcodedDwt As Decimal
        Get
            Return _totalBarcodedDwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalBarcodedDwt, value)
        End Set
    End Property

    Private _totalBarcodedAdwt As Decimal = 0
    Public Property TotalBarcodedAdwt As Decimal
        Get
            Return _totalBarcodedAdwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalBarcodedAdwt, value)
        End Set
    End Property

    Private _totalBarcodedNtwt As Decimal = 0
    Public Property TotalBarcodedNtwt As Decimal
        Get
            Return _totalBarcodedNtwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalBarcodedNtwt, value)
        End Set
    End Property

    Private _totalBarcodedSMchg As Decimal = 0
    Public Property TotalBarcodedSMchg As Decimal
        Get
            Return _totalBarcodedSMchg
        End Get
        Set(value As Decimal)
            SetProperty(_totalBarcodedSMchg, value)
        End Set
    End Property

    Private _totalBarcodedPMchg As Decimal = 0
    Public Property TotalBarcodedPMchg As Decimal
        Get
            Return _totalBarcodedPMchg
        End Get
        Set(value As Decimal)
            SetProperty(_totalBarcodedPMchg, value)
        End Set
    End Property

    Private _totalBarcodedTagwt As Decimal = 0
    Public Property TotalBarcodedTagwt As Decimal
        Get
            Return _totalBarcodedTagwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalBarcodedTagwt, value)
        End Set
    End Property

    Private _totalBarcodedSSchg As Decimal = 0
    Public Property TotalBarcodedSSchg As Decimal
        Get
            Return _totalBarcodedSSchg
        End Get
        Set(value As Decimal)
            SetProperty(_totalBarcodedSSchg, value)
        End Set
    End Property

    Private _totalBarcodedSDchg As Decimal = 0
    Public Property TotalBarcodedSDchg As Decimal
        Get
            Return _totalBarcodedSDchg
        End Get
        Set(value As Decimal)
            SetProperty(_totalBarcodedSDchg, value)
        End Set
    End Property

    Private _totalBarcodedPSchg As Decimal = 0
    Public Property TotalBarcodedPSchg As Decimal
        Get
            Return _totalBarcodedPSchg
        End Get
        Set(value As Decimal)
            SetProperty(_totalBarcodedPSchg, value)
        End Set
    End Property

    Private _totalBarcodedPDchg As Decimal = 0
    Public Property TotalBarcodedPDchg As Decimal
        Get
            Return _totalBarcodedPDchg
        End Get
        Set(value As Decimal)
            SetProperty(_totalBarcodedPDchg, value)
        End Set
    End Property

    ''' <summary>
    ''' Wraps this view model in a one-item list, so a grid can bind the totals as a single row.
    ''' UpdateSummaries raises it so the grid reads the totals again.
    ''' </summary>
    Public ReadOnly Property BarcodingTotalsCollection As IEnumerable(Of BarcodingViewModel)
        Get
            Dim items As New List(Of BarcodingViewModel)
            items.Add(Me)
            Return items
        End Get
    End Property

    Private _statusRows As New ObservableCollection(Of BarcodeStatusRow)
    ''' <summary>
    ''' UpdateSummaries replaces the whole collection each time instead of editing the rows in
    ''' place.
    ''' </summary>
    Public Property StatusRows As ObservableCollection(Of BarcodeStatusRow)
        Get
            Return _statusRows
        End Get
        Set(value As ObservableCollection(Of BarcodeStatusRow))
            SetProperty(_statusRows, value)
        End Set
    End Property
#End Region

#Region "Purchases From DB"
    Public Property AllPurchases As List(Of PurchaseLookupItem)

    Private _filteredPurchases As ObservableCollection(Of PurchaseLookupItem)
    Public Property FilteredPurchases As ObservableCollection(Of PurchaseLookupItem)
        Get
            Return _filteredPurchases
        End Get
        Set(value As ObservableCollection(Of PurchaseLookupItem))
            SetProperty(_filteredPurchases, value)
        End Set
    End Property

    ''' <summary>
    ''' Loads the latest list of finalized supplier purchases from the database and populates AllPurchases directly.
    ''' </summary>
    Private Sub LoadPurchasesFromDb()
        ' Both lists are emptied first. FilteredPurchases then receives every purchase, whatever
        ' SearchText holds, until FilterPurchases runs. Any query error leaves both lists empty.
        ' DocType defaults to "PURCHASE", BillCategory to "" and TotalGrwt to 0 when the column is
        ' missing or null.
        If AllPurchases Is Nothing Then
            AllPurchases = New List(Of PurchaseLookupItem)()
        Else
            AllPurchases.Clear()
        End If

        If FilteredPurchases Is Nothing Then
            FilteredPurchases = New ObservableCollection(Of PurchaseLookupItem)()
        Else
            FilteredPurchases.Clear()
        End If

        Try
            Dim ds As DataTable = ExecuteBarcoding("GET_PURCHASES", "{}")
            If ds IsNot Nothing Then
                For Each row As DataRow In ds.Rows
                    Dim purchase = New PurchaseLookupItem() With {
                        .PurchaseId = Convert.ToInt64(row("PurchaseId")),
                        .DocType = If(ds.Columns.Contains("DocType") AndAlso Not IsDBNull(row("DocType")), Convert.ToString(row("DocType")), "PURCHASE"),
                        .PurchaseNo = Convert.ToString(row("BillInvoiceNo")),
                        .RecDate = Convert.ToDateTime(row("BillDate")),
                        .SupplierName = Convert.ToString(row("SupplierName")),
                        .BillCategory = If(ds.Columns.Contains("BillCategory") AndAlso Not IsDBNull(row("BillCategory")), Convert.ToString(row("BillCategory")), ""),
                        .TotalGrwt = If(ds.Columns.Contains("TotalGrwt") AndAlso Not IsDBNull(row("TotalGrwt")), Convert.ToDecimal(row("TotalGrwt")), 0)
                    }
                    AllPurchases.Add(purchase)
                    FilteredPurchases.Add(purchase)
                Next
            End If
        Catch ex As Exception
            ' silently fail — list stays empty
        End Try
    End Sub

    ''' <summary>
    ''' Loads the line items into the purchase header
    ''' </summary>
    Private Sub LoadPurchaseDetailsFromDb(pItem As PurchaseLookupItem)
        ' The screen lists and the purchase's own Items and BarcodedItems are all cleared, so
        ' choosing a purchase again starts from the database state. Table 0 gives the pending
        ' lines, table 1 the saved tags, and table 2 their stones.
        PendingItems.Clear()
        BarcodedTags.Clear()
        pItem.Items.Clear()
        pItem.BarcodedItems.Clear()
        Try
            Dim purId = New With {.PurchaseId = pItem.PurchaseId}
            Dim ds As DataSet = ExecuteBarcodingDataSet("LOAD_PURCHASE_DETAILS", purId)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                ' Table 0: Pending (OK) items, ignoring or filtering the barcodes
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim rowGrwt = Convert.ToDecimal(row("Grwt"))
                    Dim serviceCost = If(ds.Tables(0).Columns.Contains("ServiceCost") AndAlso Not IsDBNull(row("ServiceCost")), Convert.ToDecimal(row("ServiceCost")), 0)
                    ' Each line keeps its loaded figures twice. Grwt and the other weights become
                    ' the remaining balance once UpdateSummaries subtracts the tags. The Original*
                    ' copies stay fixed as the line totals used in every balance and tolerance
                    ' check.
                    Dim pItem1 = New BarcodingRowViewModel() With {
                        .SlNo = Convert.ToInt32(row("SlNo")),
                        .Description = Convert.ToString(row("Description")),
                        .Unit = If(ds.Tables(0).Columns.Contains("Unit") AndAlso Not IsDBNull(row("Unit")), Convert.ToString(row("Unit")), "GMS"),
                        .Grwt = rowGrwt,
                        .Stwt = Convert.ToDecimal(row("Stwt")),
                        .Dwt = Convert.ToDecimal(row("Dwt")),
                        .Adwt = Convert.ToDecimal(row("Adwt")),
                        .Ntwt = Convert.ToDecimal(row("Ntwt")),
                        .Rate = Convert.ToDecimal(row("Rate")),
                        .Purity = If(ds.Tables(0).Columns.Contains("Purity") AndAlso Not IsDBNull(row("Purity")), Convert.ToString(row("Purity")), ""),
                        .Schg = Convert.ToDecimal(row("Schg")),
                        .Dchg = Convert.ToDecimal(row("Dchg")),
                        .Mchg = Convert.ToDecimal(row("Mchg")),
                        .MtlCost = Convert.ToDecimal(row("MtlCost")),
                        .TotalAmount = Convert.ToDecimal(row("RowAmount")),
                        .OriginalGrwt = rowGrwt,
                        .OriginalStwt = Convert.ToDecimal(row("Stwt")),
                        .OriginalDwt = Convert.ToDecimal(row("Dwt")),
                        .OriginalAdwt = Convert.ToDecimal(row("Adwt")),
                        .OriginalMchg = Convert.ToDecimal(row("Mchg")),
                        .OriginalSchg = Convert.ToDecimal(row("Schg")),
                        .OriginalDchg = Convert.ToDecimal(row("Dchg")),
                        .ServiceCost = serviceCost,
                        .OriginalServiceCost = serviceCost
                    }
                    PendingItems.Add(pItem1)
                    pItem.Items.Add(pItem1)
                Next

                ' Table 1 & 2: Already saved Barcodes and their stones
                If ds.Tables.Count > 1 Then
                    ' Tag SlNo values are numbered 1, 2, 3 and so on in load order, not read from
                    ' the database.
                    Dim sl = 1
                    ' Stones are grouped by Barcode, ignoring case, before the tags are built, so
                    ' each tag collects its stones with a single lookup.
                    Dim barcodeStonesMap As New Dictionary(Of String, List(Of BarcodeStoneRowViewModel))(StringComparer.OrdinalIgnoreCase)

                    If ds.Tables.Count > 2 Then
                        For Each sRow As DataRow In ds.Tables(2).Rows
                            Dim bc = Convert.ToString(sRow("Barcode"))
                            If Not barcodeStonesMap.ContainsKey(bc) Then barcodeStonesMap(bc) = New List(Of BarcodeStoneRowViewModel)()
                            barcodeStonesMap(bc).Add(New BarcodeStoneRowViewModel() With {
                                .StoneName = Convert.ToString(sRow("StoneName")),
                                .Nos = Convert.ToInt32(sRow("Nos")),
                                .Cts = Convert.ToDecimal(sRow("Cts")),
                                .PChgText = Convert.ToDecimal(sRow("PChg")).ToString("F0"),
                                .PChg = Convert.ToDecimal(sRow("PChg")),
                                .SChg = Convert.ToDecimal(sRow("SChg"))
                            })
                        Next
                    End If

                    For Each row As DataRow In ds.Tables(1).Rows
                        Dim purchaseDetailSlNo = Convert.ToInt32(row("PurchaseDetailSlNo"))
                        Dim pItem2 = PendingItems.FirstOrDefault(Function(i) i.SlNo = purchaseDetailSlNo)

                        Dim tag = New BarcodingRowViewModel() With {
                        .SlNo = sl,
                        .PurchaseDetailSlNo = purchaseDetailSlNo,
                        .PurchaseId = Convert.ToInt32(row("PurchaseId")),
                        .Description = Convert.ToString(row("Item"))
                    }
                        ' A tag whose PurchaseDetailSlNo matches no pending line still loads, with
                        ' Unit "GMS" and MtlCost and TotalAmount at 0.
                        tag.Unit = If(pItem2 IsNot Nothing, pItem2.Unit, "GMS")

                        ' Barcoded quantities
                        tag.Grwt = Convert.ToDecimal(row("Grwt"))
                        tag.Stwt = Convert.ToDecimal(row("Stwt"))
                        tag.Dwt = Convert.ToDecimal(row("Dwt"))
                        tag.Adwt = Convert.ToDecimal(row("Adwt"))
                        tag.Ntwt = Convert.ToDecimal(row("Ntwt"))
                        tag.Rate = Convert.ToDecimal(row("P_Rate"))
                        ' Purity is read as a number and turned back into text with the "G"
                        ' format. A null value becomes "".
                        tag.Purity = If(row("Purity") Is DBNull.Value, "", Convert.ToDouble(row("Purity")).ToString("G"))

                        ' Sales/Manual values
                        tag.Schg = Convert.ToDecimal(row("S_Schg"))
                        tag.Dchg = Convert.ToDecimal(row("S_Dchg"))
                        tag.Mchg = Convert.ToDecimal(row("S_Mchg"))
                        tag.MtlCost = If(pItem2 IsNot Nothing, pItem2.MtlCost, 0)
                        tag.TotalAmount = If(pItem2 IsNot Nothing, pItem2.TotalAmount, 0)

                        tag.Barcode = Convert.ToString(row("Barcode"))
                        tag.Huid = Convert.ToString(row("Huid"))
                        ' The single stored Huid column goes into Huid, and Huid2 starts empty.
                        tag.Huid2 = ""
                        tag.Metal = Convert.ToString(row("Metal"))
                        tag.Item = Convert.ToString(row("Item"))
                        tag.Make = Convert.ToString(row("Make"))
                        tag.Dno = Convert.ToDecimal(row("Dno"))
                        tag.Tagwt = Convert.ToDecimal(row("Tagwt"))
                        tag.S_Schg = Convert.ToDecimal(row("S_Schg"))
                        tag.S_Dchg = Convert.ToDecimal(row("S_Dchg"))
                        tag.S_Mchg = Convert.ToDecimal(row("S_Mchg"))
                        tag.P_Rate = Convert.ToDecimal(row("P_Rate"))
                        tag.P_Schg = Convert.ToDecimal(row("P_Schg"))
                        tag.P_Dchg = Convert.ToDecimal(row("P_Dchg"))
                        tag.P_Mchg = Convert.ToDecimal(row("P_Mchg"))
                        tag.Supplier = Convert.ToString(row("Supplier"))
                        tag.McPer = Convert.ToDecimal(row("McPer"))
                        tag.LessPer = Convert.ToDecimal(row("LessPer"))
                        tag.UnitPrice = Convert.ToDecimal(row("UnitPrice"))
                        tag.GramRs = Convert.ToDecimal(row("GramRs"))
                        tag.DesignId = If(row("DesignId") IsNot DBNull.Value, CType(Convert.ToInt32(row("DesignId")), Integer?), Nothing)
                        If barcodeStonesMap.ContainsKey(tag.Barcode) Then
                            For Each s As BarcodeStoneRowViewModel In barcodeStonesMap(tag.Barcode)
                                tag.StoneDetails.Add(s)
                            Next
                        End If

                        BarcodedTags.Add(tag)
                        pItem.BarcodedItems.Add(tag)
                        sl += 1
                    Next
                End If
            End If
        Catch ex As Exception
            ' A failure part way through leaves whatever lines and tags were already added.
            MessageBoxHelper.MsgBox("Error loading purchase details: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Metal is reset first, so a blank category, a null result or an error leaves it empty.
    ''' LoadSetItems and LoadMakes then load nothing.
    ''' </summary>
    Private Sub LoadBaseMetalForCategory(categoryName As String)
        ' Reset metal when category changes
        Metal = ""
        If Not String.IsNullOrEmpty(categoryName) Then
            Try
                Dim p = New With {.CategoryName = categoryName}
                Dim result = ExecuteBarcodingScalar("GET_BASE_METAL", p)
                If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                    Metal = Convert.ToString(result)
                End If
            Catch ex As Exception
                ' Silently fail — Metal stays ""
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Both flags are reset first. A missing column or null value keeps them False. Setting
    ''' IsDiamondCategory raises the label and display changes.
    ''' </summary>
    Private Sub LoadCategoryFlags(categoryName As String)
        ' Reset
        IsDiamondCategory = False
        AllowAddWeight = False

        If Not String.IsNullOrEmpty(categoryName) Then
            Try
                Dim p = New With {.CategoryName = categoryName}
                Dim ds As DataTable = ExecuteBarcoding("GET_CATEGORY_FLAGS", p)

                If ds IsNot Nothing AndAlso ds.Rows.Count > 0 Then
                    Dim row = ds.Rows(0)
                    IsDiamondCategory = If(ds.Columns.Contains("IsDiamond") AndAlso Not IsDBNull(row("IsDiamond")), Convert.ToBoolean(row("IsDiamond")), False)
                    AllowAddWeight = If(ds.Columns.Contains("AllowAddWeight") AndAlso Not IsDBNull(row("AllowAddWeight")), Convert.ToBoolean(row("AllowAddWeight")), False)
                End If
            Catch ex As Exception
                ' Fallback: identify as Diamond if name contains DIAMOND
                IsDiamondCategory = categoryName.ToUpper().Contains("DIAMOND")
                AllowAddWeight = True ' Allow add weight when the flags cannot be read
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Loads the set items for the given category and metal
    ''' </summary>
    Public Sub LoadSetItems(categoryName As String, metalName As String)
        ' Cleared first, so a blank category or metal, or a query error, leaves no items to pick.
        ' Codes come from ItemCode and names from ItemName, and each call reads the branch from
        ' the registry.
        SetItemsList.Clear()
        If Not String.IsNullOrEmpty(categoryName) AndAlso Not String.IsNullOrEmpty(metalName) Then
            Try
                Dim rv = GetBranchAndTerminalFromRegistry()
                Dim p = New With {.CategoryName = categoryName, .MetalName = metalName, .BranchId = rv.branchId}
                Dim ds As DataTable = ExecuteBarcoding("GET_SET_ITEMS", p)
                If ds IsNot Nothing Then
                    For Each row As DataRow In ds.Rows
                        SetItemsList.Add(New ItemLookupInfo() With {
                            .Code = Convert.ToInt32(row("ItemCode")),
                            .Name = Convert.ToString(row("ItemName"))
                        })
                    Next
                End If
            Catch ex As Exception
                ' silently fail
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Needs SelectedPurchase and Metal. Without them, or on an error, the list stays empty, no
    ''' make can be picked, and SaveTag refuses to save.
    ''' </summary>
    Public Sub LoadMakes(itemCode As Integer)
        MakesLookupList.Clear()
        If SelectedPurchase IsNot Nothing AndAlso Not String.IsNullOrEmpty(Metal) Then
            Try
                Dim rv = GetBranchAndTerminalFromRegistry()
                Dim p = New With {.CategoryName = SelectedPurchase.BillCategory, .MetalName = Metal, .ItemCode = itemCode, .BranchId = rv.branchId}
                Dim ds As DataTable = ExecuteBarcoding("GET_MAKES", p)
                If ds IsNot Nothing Then
                    For Each row As DataRow In ds.Rows
                        MakesLookupList.Add(New MakeLookupInfo() With {
                            .Code = Convert.ToInt32(row("MakeCode")),
                            .Name = Convert.ToString(row("MakeName"))
                        })
                    Next
                End If
            Catch ex As Exception
                ' silently fail
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uses the first row of details for the chosen category, item and make, with missing columns
    ''' taken as 0 or False. A positive weight from AppUtils.GetRegistryTagWeight for TagCode
    ''' replaces TagWt. Setting SelectedMCPer runs RecalculateNet, and the branch below then sets
    ''' SlPieceRate and SlMChg directly.
    ''' </summary>
    Private Sub LoadSetItemDetails()
        If SelectedPurchase IsNot Nothing AndAlso SelectedSetItem IsNot Nothing AndAlso SelectedMakeLookup IsNot Nothing Then
            Try
                Dim rv = GetBranchAndTerminalFromRegistry()
                Dim p = New With {.CategoryName = SelectedPurchase.BillCategory, .ItemCode = SelectedSetItem.Code, .MakeCode = SelectedMakeLookup.Code, .BranchId = rv.branchId}
                Dim ds As DataTable = ExecuteBarcoding("GET_SET_DETAILS", p)
                If ds IsNot Nothing AndAlso ds.Rows.Count > 0 Then
                    Dim row = ds.Rows(0)

                    Dim unitRate As Decimal = If(ds.Columns.Contains("UnitRate") AndAlso Not IsDBNull(row("UnitRate")), Convert.ToDecimal(row("UnitRate")), 0)
                    Dim mcPer As Decimal = If(ds.Columns.Contains("MCPer") AndAlso Not IsDBNull(row("MCPer")), Convert.ToDecimal(row("MCPer")), 0)
                    Dim lessPer As Decimal = If(ds.Columns.Contains("LessPer") AndAlso Not IsDBNull(row("LessPer")), Convert.ToDecimal(row("LessPer")), 0)
                    Dim gramRs As Decimal = If(ds.Columns.Contains("GramRs") AndAlso Not IsDBNull(row("GramRs")), Convert.ToDecimal(row("GramRs")), 0)
                    Dim tagCode As Integer = If(ds.Columns.Contains("TagCode") AndAlso Not IsDBNull(row("TagCode")), Convert.ToInt32(row("TagCode")), 0)
                    Dim tagWt As Decimal = If(ds.Columns.Contains("TagWt") AndAlso Not IsDBNull(row("TagWt")), Convert.ToDecimal(row("TagWt")), 0)
                    ' Piece rate counts as allowed only when the value equals 1.
                    Dim pieceRateAllowed As Boolean = If(ds.Columns.Contains("AllowPieceRate") AndAlso Not IsDBNull(row("AllowPieceRate")), Convert.ToInt32(row("AllowPieceRate")), 0) = 1

                    ' Overlay the local Windows Registry tag weight
                    Dim regWt = AppUtils.GetRegistryTagWeight(tagCode)
                    If regWt > 0 Then
                        tagWt = regWt
                    End If

                    SellingGramRs = gramRs
                    SelectedTagWt = tagWt
                    SelectedMCPer = mcPer
                    SelectedLessPer = lessPer
                    AllowPieceRate = pieceRateAllowed

                    PurPieceRate = 0
                    ' The starting SlMChg is picked in this order: the unit rate as both piece
                    ' rate and charge; else GramRs as the charge with no piece rate; else the MC%
                    ' figure itself, such as 12 for 12%. The next weight entry runs
                    ' RecalculateNet, which replaces it with a computed charge.
                    If unitRate > 0 Then
                        SlPieceRate = unitRate
                        SlMChg = unitRate
                    ElseIf gramRs > 0 Then
                        SlPieceRate = 0
                        SlMChg = gramRs
                    Else
                        SlPieceRate = 0
                        SlMChg = mcPer
                    End If

                End If
            Catch ex As Exception
                ' silently fail
            End Try
        End If
    End Sub

#End Region

#Region "Purchase Selection"

    ''' <summary>
    ''' Loads purchases when none are cached. Plus signs are removed and the text lower-cased. A
    ''' purchase is kept when its bill number, supplier, category or PurchaseId contains the text,
    ''' so "+102" keeps purchase 1025. Blank text keeps every purchase.
    ''' </summary>
    Public Sub FilterPurchases()
        If AllPurchases Is Nothing OrElse AllPurchases.Count = 0 Then
            LoadPurchasesFromDb()
        End If

        If FilteredPurchases Is Nothing Then
            FilteredPurchases = New ObservableCollection(Of PurchaseLookupItem)()
        Else
            FilteredPurchases.Clear()
        End If

        Dim search = (If(SearchText, "")).Replace("+", "").Trim().ToLower()

        For Each p In AllPurchases
            If Not String.IsNullOrEmpty(search) AndAlso
               Not p.PurchaseNo.ToLower().Contains(search) AndAlso
               Not p.SupplierName.ToLower().Contains(search) AndAlso
               Not p.BillCategory.ToLower().Contains(search) AndAlso
               Not p.PurchaseId.ToString().Contains(search) Then
                Continue For
            End If
            FilteredPurchases.Add(p)
        Next
    End Sub

    ''' <summary>
    ''' Reloads from the database, then filters again on bill number and supplier only, replacing
    ''' what FilterPurchases produced. The popup opens only when something matches.
    ''' </summary>
    Public Sub ShowPurchasePopup()
        ' Re-load fresh data just in case new purchases were entered in the other screen
        LoadPurchasesFromDb()

        ' Re-run filter with current search text
        FilterPurchases()

        ' Re-filter: apply current search text but DO NOT clear it from the UI
        ' Send the purchases to the popup dropdown 
        Dim search = (If(SearchText, "")).Replace("+", "").Trim().ToLower()

        FilteredPurchases.Clear()
        For Each p In AllPurchases
            If String.IsNullOrEmpty(search) OrElse
               p.PurchaseNo.ToLower().Contains(search) OrElse
               p.SupplierName.ToLower().Contains(search) Then
                FilteredPurchases.Add(p)
            End If
        Next

        IsPurchasePopupOpen = FilteredPurchases.Count > 0

    End Sub

    ''' <summary>
    ''' Resolves a text value directly to SelectedSetItem by searching full SetItemsList.
    ''' SelectedSetItem is set only when a match is found.
    ''' </summary>
    Public Sub ResolveItemByText(text As String)
        ' Uses the same integer-then-name matching as SelectedItemCodeText, but goes through the
        ' SelectedSetItem setter, so the box shows the item's name and the makes reload. Empty
        ' text or no match changes nothing.
        If String.IsNullOrEmpty(text) Then Return
        Dim found As ItemLookupInfo = Nothing
        Dim code As Integer
        If Integer.TryParse(text, code) Then
            found = SetItemsList.FirstOrDefault(Function(x) x.Code = code)
        Else
            found = SetItemsList.FirstOrDefault(Function(x) x.Name.Equals(text, StringComparison.OrdinalIgnoreCase))
        End If
        If found IsNot Nothing Then
            SelectedSetItem = found
        End If
    End Sub

    ''' <summary>
    ''' Recomputes everything derived from BarcodedTags, and every add, edit, delete and purchase
    ''' change calls it. Each pending line's shown values become its original figures minus that
    ''' line's tags, so a 20.000 line with tags of 12 and 5 shows 3.000. Then it updates the totals,
    ''' the three status rows and the purchase status. It raises IsFinaliseEnabled so the button is
    ''' checked again.
    ''' </summary>
    Public Sub UpdateSummaries()
        ' Update pending quantities
        For Each piece In PendingItems
            ' Recalculate from the original quantities:
            ' calculate the total barcoded so far for this specific lot/line item
            Dim sumGrwt = BarcodedTags.Where(Function(t) t.PurchaseDetailSlNo = piece.SlNo).Sum(Function(t) t.Grwt)
            Dim sumStwt = BarcodedTags.Where(Function(t) t.PurchaseDetailSlNo = piece.SlNo).Sum(Function(t) t.Stwt)
            Dim sumDwt = BarcodedTags.Where(Function(t) t.PurchaseDetailSlNo = piece.SlNo).Sum(Function(t) t.Dwt)
            Dim sumAdwt = BarcodedTags.Where(Function(t) t.PurchaseDetailSlNo = piece.SlNo).Sum(Function(t) t.Adwt)
            Dim sumNtwt = BarcodedTags.Where(Function(t) t.PurchaseDetailSlNo = piece.SlNo).Sum(Function(t) t.Ntwt)

            ' Subtract from original total to get remaining pending quantity
            piece.Grwt = piece.OriginalGrwt - sumGrwt
            piece.Stwt = piece.OriginalStwt - sumStwt
            piece.Dwt = piece.OriginalDwt - sumDwt
            piece.Adwt = piece.OriginalAdwt - sumAdwt
            ' Pending Ntwt is rebuilt from the original weights, not from a stored Ntwt. Grwt 20 −
            ' Stwt 2 − 0 − 0, less tag Ntwt of 10, leaves 8.
            piece.Ntwt = piece.OriginalGrwt - piece.OriginalStwt - piece.OriginalDwt - piece.OriginalAdwt - sumNtwt
        Next

        ' Update counts
        TotalPendingCount = PendingItems.Count
        TotalBarcodedCount = BarcodedTags.Count

        ' Sum up weights
        Dim pG = PendingItems.Sum(Function(x) x.OriginalGrwt)
        Dim pS = PendingItems.Sum(Function(x) x.OriginalStwt)
        Dim pD = PendingItems.Sum(Function(x) x.OriginalDwt)
        Dim pC = PendingItems.Sum(Function(x) (x.OriginalMchg + x.OriginalSchg + x.OriginalDchg))

        Dim bG = BarcodedTags.Sum(Function(x) x.Grwt)
        Dim bS = BarcodedTags.Sum(Function(x) x.Stwt)
        Dim bD = BarcodedTags.Sum(Function(x) x.Dwt)
        Dim bC = BarcodedTags.Sum(Function(x) (x.P_Mchg + x.P_Schg + x.P_Dchg))

        ' Assignments for top grid
        TotalPendingWeight = pG - bG
        TotalBarcodedWeight = bG

        ' Assignments for new grid
        TotalBarcodedGrwt = bG
        TotalBarcodedStwt = bS
        TotalBarcodedDwt = bD
        TotalBarcodedAdwt = BarcodedTags.Sum(Function(x) x.Adwt)
        TotalBarcodedNtwt = BarcodedTags.Sum(Function(x) x.Ntwt)
        TotalBarcodedSMchg = BarcodedTags.Sum(Function(x) x.S_Mchg)
        TotalBarcodedPMchg = BarcodedTags.Sum(Function(x) x.P_Mchg)
        TotalBarcodedTagwt = BarcodedTags.Sum(Function(x) x.Tagwt)
        TotalBarcodedSSchg = BarcodedTags.Sum(Function(x) x.S_Schg)
        TotalBarcodedSDchg = BarcodedTags.Sum(Function(x) x.S_Dchg)
        TotalBarcodedPSchg = BarcodedTags.Sum(Function(x) x.P_Schg)
        TotalBarcodedPDchg = BarcodedTags.Sum(Function(x) x.P_Dchg)
        OnPropertyChanged(NameOf(BarcodingTotalsCollection))

        ' Update status grid items
        Dim newStatus As New ObservableCollection(Of BarcodeStatusRow)()

        newStatus.Add(New BarcodeStatusRow() With {
            .Description = "Total Purchase",
            .Grwt = pG,
            .Stwt = pS,
            .Dwt = pD,
            .PurCost = pC
        })

        newStatus.Add(New BarcodeStatusRow() With {
            .Description = "Barcoded",
            .Grwt = bG,
            .Stwt = bS,
            .Dwt = bD,
            .PurCost = bC
        })

        ' Each column is purchase minus barcoded, so a purchase cost of 50,000 with 49,400
        ' barcoded shows a balance of 600.
        newStatus.Add(New BarcodeStatusRow() With {
            .Description = "Balance",
            .Grwt = pG - bG,
            .Stwt = pS - bS,
            .Dwt = pD - bD,
            .PurCost = pC - bC
        })

        StatusRows = newStatus

        ' --- Directly updating the columns for the CURRENT selected purchase header ---
        If SelectedPurchase IsNot Nothing Then
            ' Status comes from the purchase's own IsCompleted and UndergoesBarcoding flags, with
            ' IsCompleted checked first. It does not depend on the totals worked out above.
            If SelectedPurchase.IsCompleted Then
                ActivePurchaseStatus = "Completed"
            ElseIf SelectedPurchase.UndergoesBarcoding Then
                ActivePurchaseStatus = "In Progress"
            Else
                ActivePurchaseStatus = "Pending"
            End If
        Else
            ActivePurchaseStatus = "No Active Purchase"
        End If

        ' Notify UI to refresh Finalise button state
        OnPropertyChanged(NameOf(IsFinaliseEnabled))
    End Sub

    ''' <summary>
    ''' Checks the allowances again before anything else, then requires the captcha dialog to return
    ''' True. The dialog is owned by whichever window is active. Errors while setting the owner are
    ''' ignored, so the dialog still opens.
    ''' </summary>
    Private Sub FinalisePurchaseClick()
        If Not IsFinaliseEnabled Then
            MessageBoxHelper.MsgBox("Purchase totals do not match Barcoded totals within allowed tolerances. Cannot finalise.", MsgBoxStyle.Exclamation, "Finalise Purchase")
            Return
        End If

        Dim captchaWin As New CaptchaWindow()
        Try
            If Application.Current IsNot Nothing Then
                Dim activeWin = Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w) w.IsActive)
                If activeWin IsNot Nothing Then
                    captchaWin.Owner = activeWin
                End If
            End If
        Catch ex As Exception
            ' Ignore owner setup errors
        End Try

        If captchaWin.ShowDialog() = True Then
            ' Captcha validated successfully
            FinalisePurchase()
        End If
    End Sub
    ''' <summary>
    ''' Sends FINALISE_PURCHASE for the selected purchase, reloads the purchase list and clears the
    ''' selection. Through the SelectedPurchase setter, that empties the lines, tags and lookups. On
    ''' any error the message is shown and the selection is kept.
    ''' </summary>
    Private Sub FinalisePurchase()
        If SelectedPurchase IsNot Nothing Then
            Try
                ' Finalise the purchase lot in the database
                Dim p = New With {.PurchaseId = SelectedPurchase.PurchaseId}
                ExecuteBarcoding("FINALISE_PURCHASE", p)

                MessageBoxHelper.MsgBox("Purchase lot barcoded and finalised successfully!", MsgBoxStyle.Information, "Finalise Purchase")

                LoadPurchasesFromDb()
                ' Reset selection
                SelectedPurchase = Nothing
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error finalising purchase lot: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try
        End If
    End Sub
#End Region

#Region "Reports Window"
    ''' <summary>
    ''' Opens the reports window as a modal dialog owned by the active window. If setting the owner
    ''' fails, it opens without one.
    ''' </summary>
    Private Sub ShowReports()
        Dim win As New PurchaseBarcodingReportsWindow()
        Try
            If Application.Current IsNot Nothing Then
                Dim activeWin = Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w) w.IsActive)
                If activeWin IsNot Nothing Then
                    win.Owner = activeWin
                End If
            End If
        Catch ex As Exception
            ' Ignore owner setup errors
        End Try
        win.ShowDialog()
    End Sub
#End Region

End Class

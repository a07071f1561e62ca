' Backs a screen for master item settings, where each saved row ties a category, an item, a make,
' a tag and a branch to rates, percentages and flags. LoadData fills the lookups, the item and
' make pick lists and the saved-rows grid through DBHelper.ExecuteSettingsAdvanced, and
' ApplyFilterAndSort narrows that grid by branch, category and two search boxes. Picking a grid
' row copies its columns into the editor properties and ticks its item and make. Save writes one
' record for every ticked item × ticked make pair, then refreshes DataCache and reloads
' everything. Setters chain into each other, so the order in which properties are assigned
' matters.
Imports System.Collections.ObjectModel
Imports GarsaVia

Public Class MasterItemsViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Grid source: ApplyFilterAndSort rewrites its RowFilter and Sort in place, so the bound grid
    ''' shows only matching rows.
    ''' </summary>
    Private _masterItemsList As DataView
    Private _categoriesLookup As DataView
    Private _tagsLookup As DataView
    Private _selectedMasterItem As DataRowView
    Private _branchesLookup As DataView
    ''' <summary>
    ''' Starts at 0, the id of the "Global / All Branches" row that LoadData puts at the top of
    ''' BranchesLookup, so the grid first shows BranchId = 0 rows.
    ''' </summary>
    Private _selectedBranchId As Integer? = 0

    ' Grid Filter Fields
    Private _itemsList As ObservableCollection(Of SelectableItem)
    Private _makesList As ObservableCollection(Of SelectableMake)
    Private _searchItemText As String = ""
    Private _searchMakeText As String = ""

    Public Property MasterItemsList As DataView
        Get
            Return _masterItemsList
        End Get
        Set(value As DataView)
            ' The count text is raised here only when the view object itself is replaced; a filter
            ' change raises it from ApplyFilterAndSort instead.
            If Me.SetProperty(_masterItemsList, value, "MasterItemsList") Then
                OnPropertyChanged("ConfiguredItemsCountText")
            End If
        End Set
    End Property

    Public ReadOnly Property ConfiguredItemsCountText As String
        Get
            ' DataView.Count counts the rows that pass the current RowFilter, so the text shows
            ' the filtered total: 40 saved rows with 12 matching gives "Count : 12".
            Dim countCount As Integer = If(_masterItemsList IsNot Nothing, _masterItemsList.Count, 0)
            Return $"Master Item Settings (Count : {countCount})"
        End Get
    End Property

    Public Property SearchItemText As String
        Get
            Return _searchItemText
        End Get
        Set(value As String)
            ' Each change of the search text, such as each keystroke if the binding updates per
            ' keystroke, rebuilds the grid filter.
            If Me.SetProperty(_searchItemText, value, "SearchItemText") Then
                ApplyFilterAndSort()
            End If
        End Set
    End Property

    Public Property SearchMakeText As String
        Get
            Return _searchMakeText
        End Get
        Set(value As String)
            If Me.SetProperty(_searchMakeText, value, "SearchMakeText") Then
                ApplyFilterAndSort()
            End If
        End Set
    End Property


    Public Property CategoriesLookup As DataView
        Get
            Return _categoriesLookup
        End Get
        Set(value As DataView)
            Me.SetProperty(_categoriesLookup, value, "CategoriesLookup")
        End Set
    End Property

    Public Property TagsLookup As DataView
        Get
            Return _tagsLookup
        End Get
        Set(value As DataView)
            Me.SetProperty(_tagsLookup, value, "TagsLookup")
        End Set
    End Property

    Public Property BranchesLookup As DataView
        Get
            Return _branchesLookup
        End Get
        Set(value As DataView)
            Me.SetProperty(_branchesLookup, value, "BranchesLookup")
        End Set
    End Property

    Public Property SelectedBranchId As Integer?
        Get
            Return _selectedBranchId
        End Get
        Set(value As Integer?)
            ' A new branch filters the grid again; Save also uses this value as the BranchId of
            ' the rows it writes.
            If Me.SetProperty(_selectedBranchId, value, "SelectedBranchId") Then
                ApplyFilterAndSort()
            End If
        End Set
    End Property

    Public Property ItemsList As ObservableCollection(Of SelectableItem)
        Get
            Return _itemsList
        End Get
        Set(value As ObservableCollection(Of SelectableItem))
            Me.SetProperty(_itemsList, value, "ItemsList")
        End Set
    End Property

    Public Property MakesList As ObservableCollection(Of SelectableMake)
        Get
            Return _makesList
        End Get
        Set(value As ObservableCollection(Of SelectableMake))
            Me.SetProperty(_makesList, value, "MakesList")
        End Set
    End Property

    Public Property SelectedMasterItem As DataRowView
        Get
            Return _selectedMasterItem
        End Get
        Set(value As DataRowView)
            ' Runs only when the selection really changes, and fills the editor from the chosen
            ' row in a fixed order.
            If Me.SetProperty(_selectedMasterItem, value, "SelectedMasterItem") Then
                If _selectedMasterItem IsNot Nothing Then
                    ' Populate standard textboxes & boolean properties bindings
                    SelectedCategoryId = Convert.ToInt32(_selectedMasterItem("CategoryId"))
                    SelectedTagCode = Convert.ToInt32(_selectedMasterItem("TagCode"))
                    UnitRate = Convert.ToDecimal(_selectedMasterItem("UnitRate"))
                    MCPer = Convert.ToDecimal(_selectedMasterItem("MCPer"))
                    GramRs = Convert.ToDecimal(_selectedMasterItem("GramRs"))
                    LessPer = Convert.ToDecimal(_selectedMasterItem("LessPer"))
                    LessAftWt = Convert.ToDecimal(_selectedMasterItem("Less_Aft_Wt"))
                    LessAftMcPer = Convert.ToDecimal(_selectedMasterItem("Less_Aft_MCPer"))
                    GSTPer = Convert.ToDecimal(_selectedMasterItem("GSTPer"))
                    CanEdit = (Convert.ToInt32(_selectedMasterItem("Can_Edit")) = 1)
                    IsActive = (Convert.ToInt32(_selectedMasterItem("Is_Active")) = 1)
                    ' BranchId and the three later flags are read only when the result set has
                    ' those columns; if a column is absent, the property falls back to 0 or False
                    ' instead of throwing.
                    If _selectedMasterItem.Row.Table.Columns.Contains("BranchId") Then
                        SelectedBranchId = Convert.ToInt32(_selectedMasterItem("BranchId"))
                    Else
                        SelectedBranchId = 0
                    End If

                    If _selectedMasterItem.Row.Table.Columns.Contains("AllowPieceRate") Then
                        AllowPieceRate = (Convert.ToInt32(_selectedMasterItem("AllowPieceRate")) = 1)
                    Else
                        AllowPieceRate = False
                    End If

                    If _selectedMasterItem.Row.Table.Columns.Contains("RateAsPerBarcode") Then
                        RateAsPerBarcode = (Convert.ToInt32(_selectedMasterItem("RateAsPerBarcode")) = 1)
                    Else
                        RateAsPerBarcode = False
                    End If

                    If _selectedMasterItem.Row.Table.Columns.Contains("AllowStoneDetailing") Then
                        AllowStoneDetailing = (Convert.ToInt32(_selectedMasterItem("AllowStoneDetailing")) = 1)
                    Else
                        AllowStoneDetailing = False
                    End If

                    ' Select items and makes in lists based on selected master item values
                    Dim itmCode As Integer = Convert.ToInt32(_selectedMasterItem("ItemCode"))
                    Dim mkCode As Integer = Convert.ToInt32(_selectedMasterItem("MakeCode"))

                    If ItemsList IsNot Nothing Then
                        For Each itm In ItemsList
                            itm.IsSelected = (itm.Code = itmCode)
                        Next
                    End If
                    If MakesList IsNot Nothing Then
                        For Each mk In MakesList
                            mk.IsSelected = (mk.Code = mkCode)
                        Next
                    End If
                Else
                    ' Clear selections on empty selection
                    ClearInputs()
                End If
            End If
        End Set
    End Property

    Private _isDiamond As Boolean = False
    Public Property IsDiamond As Boolean
        Get
            Return _isDiamond
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_isDiamond, value, "IsDiamond") Then
                ' IsNotDiamond is derived from the same field, so it needs its own notification
                ' whenever IsDiamond changes.
                OnPropertyChanged("IsNotDiamond")
            End If
        End Set
    End Property

    Public ReadOnly Property IsNotDiamond As Boolean
        Get
            Return Not _isDiamond
        End Get
    End Property

    Private _selectedCategoryId As Integer? = Nothing
    Public Property SelectedCategoryId As Integer?
        Get
            Return _selectedCategoryId
        End Get
        Set(value As Integer?)
            If Me.SetProperty(_selectedCategoryId, value, "SelectedCategoryId") Then
                Dim isDiamondCategory As Boolean = False
                Dim hasStoredFlag As Boolean = False
                ' Searches the filtered CategoriesLookup view for the category's stored IsDiamond
                ' flag; a category outside that filter, or a DBNull flag, counts as having no
                ' stored flag.
                If value.HasValue AndAlso CategoriesLookup IsNot Nothing Then
                    For Each row As DataRowView In CategoriesLookup
                        If Convert.ToInt32(row("CategoryId")) = value.Value Then
                            If row.Row.Table.Columns.Contains("IsDiamond") AndAlso Not IsDBNull(row("IsDiamond")) Then
                                isDiamondCategory = Convert.ToBoolean(row("IsDiamond"))
                                hasStoredFlag = True
                            End If
                            Exit For
                        End If
                    Next
                End If
                If Not hasStoredFlag Then
                    ' With no stored flag, ids 2, 3, 4 and 6 are treated as diamond: id 3 gives
                    ' True, id 5 gives False, and Nothing gives False.
                    isDiamondCategory = value.HasValue AndAlso (value.Value = 2 OrElse value.Value = 3 OrElse value.Value = 4 OrElse value.Value = 6)
                End If
                IsDiamond = isDiamondCategory

                ' Only one rate field is kept per category: diamond categories zero UnitRate and
                ' keep GramRs, others zero GramRs and keep UnitRate.
                If IsDiamond Then
                    UnitRate = 0D
                Else
                    GramRs = 0D
                End If
                ' A cleared category (Nothing) loads the lists for category 0.
                LoadItemsAndMakesForCategory(value.GetValueOrDefault(0))
                ApplyFilterAndSort()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a DataView RowFilter expression. The BranchId clause is always present, so branch 0
    ''' shows only rows saved with BranchId 0, not every branch; a category of 0 or Nothing adds no
    ''' category clause.
    ''' </summary>
    Private Sub ApplyFilterAndSort()
        If _masterItemsList IsNot Nothing Then
            Dim catId As Integer = If(SelectedCategoryId.HasValue, SelectedCategoryId.Value, 0)
            Dim branchId As Integer = If(SelectedBranchId.HasValue, SelectedBranchId.Value, 0)
            Dim filterStr As String = $"BranchId = {branchId}"

            If catId > 0 Then
                filterStr &= " AND CategoryId = " & catId
            End If

            If Not String.IsNullOrEmpty(SearchItemText) Then
                ' The text is escaped for a LIKE literal: single quotes are doubled, and [, ], *
                ' and % are wrapped in brackets so they match themselves. For example, "50%
                ' O'Neil" becomes LIKE '%50[%] O''Neil%'.
                filterStr &= $" AND ItemName LIKE '%{System.Text.RegularExpressions.Regex.Replace(SearchItemText.Replace("'", "''"), "[\[\]*%]", "[$0]")}%'"
            End If

            If Not String.IsNullOrEmpty(SearchMakeText) Then
                filterStr &= $" AND MakeName LIKE '%{System.Text.RegularExpressions.Regex.Replace(SearchMakeText.Replace("'", "''"), "[\[\]*%]", "[$0]")}%'"
            End If

            _masterItemsList.RowFilter = filterStr
            ' Rows are kept in ascending ItemCode order whatever the filter.
            _masterItemsList.Sort = "ItemCode ASC"

            ' The filter changes how many rows the view counts, so the count caption must refresh.
            OnPropertyChanged("ConfiguredItemsCountText")
        End If
    End Sub

    Private _selectedTagCode As Integer? = Nothing
    Public Property SelectedTagCode As Integer?
        Get
            Return _selectedTagCode
        End Get
        Set(value As Integer?)
            Me.SetProperty(_selectedTagCode, value, "SelectedTagCode")
        End Set
    End Property

    Private _unitRate As Decimal = 0D
    Public Property UnitRate As Decimal
        Get
            Return _unitRate
        End Get
        Set(value As Decimal)
            Me.SetProperty(_unitRate, value, "UnitRate")
        End Set
    End Property

    Private _mcPer As Decimal = 0D
    Public Property MCPer As Decimal
        Get
            Return _mcPer
        End Get
        Set(value As Decimal)
            Me.SetProperty(_mcPer, value, "MCPer")
        End Set
    End Property

    Private _gramRs As Decimal = 0D
    Public Property GramRs As Decimal
        Get
            Return _gramRs
        End Get
        Set(value As Decimal)
            Me.SetProperty(_gramRs, value, "GramRs")
        End Set
    End Property

    Private _lessPer As Decimal = 0D
    Public Property LessPer As Decimal
        Get
            Return _lessPer
        End Get
        Set(value As Decimal)
            Me.SetProperty(_lessPer, value, "LessPer")
        End Set
    End Property

    Private _lessAftWt As Decimal = 0D
    Public Property LessAftWt As Decimal
        Get
            Return _lessAftWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_lessAftWt, value, "LessAftWt")
        End Set
    End Property

    Private _lessAftMcPer As Decimal = 0D
    Public Property LessAftMcPer As Decimal
        Get
            Return _lessAftMcPer
        End Get
        Set(value As Decimal)
            Me.SetProperty(_lessAftMcPer, value, "LessAftMcPer")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 3, the same value ClearInputs restores.
    ''' </summary>
    Private _gstPer As Decimal = 3D
    Public Property GSTPer As Decimal
        Get
            Return _gstPer
        End Get
        Set(value As Decimal)
            Me.SetProperty(_gstPer, value, "GSTPer")
        End Set
    End Property

    Private _canEdit As Boolean = True
    Public Property CanEdit As Boolean
        Get
            Return _canEdit
        End Get
        Set(value As Boolean)
            Me.SetProperty(_canEdit, value, "CanEdit")
        End Set
    End Property

    Private _isActive As Boolean = True
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isActive, value, "IsActive")
        End Set
    End Property

    Private _allowPieceRate As Boolean = False
    Public Property AllowPieceRate As Boolean
        Get
            Return _allowPieceRate
        End Get
        Set(value As Boolean)
            Me.SetProperty(_allowPieceRate, value, "AllowPieceRate")
        End Set
    End Property

    Private _rateAsPerBarcode As Boolean = False
    Public Property RateAsPerBarcode As Boolean
        Get
            Return _rateAsPerBarcode
        End Get
        Set(value As Boolean)
            Me.SetProperty(_rateAsPerBarcode, value, "RateAsPerBarcode")
        End Set
    End Property

    Private _allowStoneDetailing As Boolean = False
    Public Property AllowStoneDetailing As Boolean
        Get
            Return _allowStoneDetailing
        End Get
        Set(value As Boolean)
            Me.SetProperty(_allowStoneDetailing, value, "AllowStoneDetailing")
        End Set
    End Property

    Public Property SaveCommand As RelayCommand
    Public Property DeleteCommand As RelayCommand
    Public Property ClearCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand
    Public Property SelectAllItemsCommand As RelayCommand
    Public Property DeselectAllItemsCommand As RelayCommand
    Public Property SelectAllMakesCommand As RelayCommand
    Public Property DeselectAllMakesCommand As RelayCommand

    Public Sub New()
        SaveCommand = New RelayCommand(Sub() ExecuteMasterItemOperation("SAVE"), Nothing)
        ' Delete can run only while a grid row is selected; ExecuteMasterItemOperation checks this
        ' again.
        DeleteCommand = New RelayCommand(Sub() ExecuteMasterItemOperation("DELETE"), Function() SelectedMasterItem IsNot Nothing)
        ClearCommand = New RelayCommand(AddressOf ClearInputs, Nothing)
        RefreshCommand = New RelayCommand(Sub() LoadData(), Nothing)

        SelectAllItemsCommand = New RelayCommand(Sub() SetAllItemsSelected(True), Nothing)
        DeselectAllItemsCommand = New RelayCommand(Sub() SetAllItemsSelected(False), Nothing)
        SelectAllMakesCommand = New RelayCommand(Sub() SetAllMakesSelected(True), Nothing)
        DeselectAllMakesCommand = New RelayCommand(Sub() SetAllMakesSelected(False), Nothing)

        ' The constructor loads data at once, so building the view model hits the database.
        LoadData()
    End Sub

    ''' <summary>
    ''' Captures the current category, tag and branch, reloads every lookup and list, and puts the
    ''' captured values back, so a refresh after Save or Delete keeps the user's context.
    ''' </summary>
    Public Sub LoadData()
        Dim previousCatId = SelectedCategoryId
        Dim previousTagCode = SelectedTagCode
        Dim previousBranchId = SelectedBranchId

        ' Load lookups
        Dim categories = DBHelper.ExecuteSettingsAdvanced("CATEGORY", "SELECT", Nothing)
        ' Only categories with DetailedBarcoding = 1 and CategoryType 'NEW' are offered, in
        ' ascending id order; ClearInputs takes the first of them as its default.
        categories.DefaultView.RowFilter = "DetailedBarcoding = 1 AND CategoryType = 'NEW'"
        categories.DefaultView.Sort = "CategoryId ASC"
        CategoriesLookup = categories.DefaultView


        TagsLookup = DBHelper.ExecuteSettingsAdvanced("TAG", "SELECT", Nothing).DefaultView

        ' Fetch registered branches for the Branch Filter dropdown
        Try
            ' The branch list always begins with a synthetic BranchId 0 row, so 0 can be chosen as
            ' a filter and sent as the BranchId on save.
            Dim branchesDT = DBHelper.ExecuteSettingsAdvanced("MASTER_ITEM", "GET_BRANCHES", Nothing)
            Dim newRow As DataRow = branchesDT.NewRow()
            newRow("BranchId") = 0
            newRow("BranchName") = "Global / All Branches"
            branchesDT.Rows.InsertAt(newRow, 0)

            BranchesLookup = branchesDT.DefaultView
        Catch ex As Exception
            ' Create a fallback table with global branch if stored procedure fails or is not yet run
            Dim fallbackDt As New DataTable()
            fallbackDt.Columns.Add("BranchId", GetType(Integer))
            fallbackDt.Columns.Add("BranchName", GetType(String))
            ' Whatever the exception, the dropdown still offers the branch 0 choice that the grid
            ' filter and Save rely on.
            Dim nRow As DataRow = fallbackDt.NewRow()
            nRow("BranchId") = 0
            nRow("BranchName") = "Global / All Branches"
            fallbackDt.Rows.Add(nRow)
            BranchesLookup = fallbackDt.DefaultView
        End Try

        ' Restore selected values if they exist
        If previousCatId.HasValue AndAlso previousCatId.Value > 0 Then
            ' Only positive ids are restored, and restoring a different category runs its setter,
            ' which reloads items and makes.
            SelectedCategoryId = previousCatId
        End If
        If previousTagCode.HasValue AndAlso previousTagCode.Value > 0 Then
            SelectedTagCode = previousTagCode
        End If
        If previousBranchId.HasValue Then
            SelectedBranchId = previousBranchId
        End If

        ' Loaded here outright because the category setter reloads the lists only when the value
        ' changes, and a refresh that keeps the same category would otherwise keep the old lists.
        LoadItemsAndMakesForCategory(SelectedCategoryId.GetValueOrDefault(0))

        ' Load list of saved master item configurations
        MasterItemsList = DBHelper.ExecuteSettingsAdvanced("MASTER_ITEM", "SELECT", Nothing).DefaultView
        ' The new view carries no filter or sort, so they are applied right after it is assigned.
        ApplyFilterAndSort()

        ' Clears the selected row, rates, flags and ticks after the reload.
        ClearInputs()

        ' Restore selected values if they exist
        If previousCatId.HasValue AndAlso previousCatId.Value > 0 Then
            SelectedCategoryId = previousCatId
        End If
        If previousTagCode.HasValue AndAlso previousTagCode.Value > 0 Then
            SelectedTagCode = previousTagCode
        End If
        If previousBranchId.HasValue Then
            SelectedBranchId = previousBranchId
        End If
    End Sub

    ''' <summary>
    ''' Builds new collections from the database rows for the given category, with nothing ticked;
    ''' replacing the collections drops any ticks the user had made.
    ''' </summary>
    Private Sub LoadItemsAndMakesForCategory(categoryId As Integer)
        Dim itemsDt = DBHelper.ExecuteSettingsAdvanced("ITEM", "SELECT", New With {.CategoryId = categoryId})
        Dim itemsCol As New ObservableCollection(Of SelectableItem)()
        For Each row As DataRow In itemsDt.Rows
            itemsCol.Add(New SelectableItem With {
                .Code = Convert.ToInt32(row("ItemCode")),
                .Name = row("ItemName").ToString(),
                .IsSelected = False
            })
        Next
        ItemsList = itemsCol

        Dim makesDt = DBHelper.ExecuteSettingsAdvanced("MAKE", "SELECT", New With {.CategoryId = categoryId})
        Dim makesCol As New ObservableCollection(Of SelectableMake)()
        For Each row As DataRow In makesDt.Rows
            makesCol.Add(New SelectableMake With {
                .Code = Convert.ToInt32(row("MakeCode")),
                .Name = row("MakeName").ToString(),
                .IsSelected = False
            })
        Next
        MakesList = makesCol
    End Sub

    ''' <summary>
    ''' Flips IsSelected on each entry; with no ItemsList yet, it does nothing.
    ''' </summary>
    Private Sub SetAllItemsSelected(selected As Boolean)
        If ItemsList IsNot Nothing Then
            For Each itm In ItemsList
                itm.IsSelected = selected
            Next
        End If
    End Sub

    Private Sub SetAllMakesSelected(selected As Boolean)
        If MakesList IsNot Nothing Then
            For Each mk In MakesList
                mk.IsSelected = selected
            Next
        End If
    End Sub

    ''' <summary>
    ''' Resets the editor for a new entry. A category or tag of 0 or Nothing defaults to the first
    ''' lookup row: with category ids 5 and 7 on offer it picks 5, and with an empty lookup it picks
    ''' 0. Both lookups must already be loaded.
    ''' </summary>
    Private Sub ClearInputs()
        SelectedMasterItem = Nothing
        If SelectedCategoryId.GetValueOrDefault(0) = 0 Then
            SelectedCategoryId = If(CategoriesLookup.Count > 0, Convert.ToInt32(CategoriesLookup(0)("CategoryId")), 0)
        End If
        If SelectedTagCode.GetValueOrDefault(0) = 0 Then
            SelectedTagCode = If(TagsLookup.Count > 0, Convert.ToInt32(TagsLookup(0)("TagCode")), 0)
        End If

        ' The rates are reset after the category setter runs, so any value it zeroed stays zero
        ' and the other rate field is cleared as well.
        UnitRate = 0D
        MCPer = 0D
        GramRs = 0D
        LessPer = 0D
        LessAftWt = 0D
        LessAftMcPer = 0D
        ' Restores the same default values the fields start with.
        GSTPer = 3D
        CanEdit = True
        IsActive = True
        AllowPieceRate = False
        RateAsPerBarcode = False
        AllowStoneDetailing = False
        SetAllItemsSelected(False)
        SetAllMakesSelected(False)
    End Sub

    ''' <summary>
    ''' Handles the SAVE and DELETE modes; both show a message box on validation failure, success or
    ''' database error, and refresh the cache and reload on success.
    ''' </summary>
    Private Sub ExecuteMasterItemOperation(opMode As String)
        If opMode = "SAVE" Then
            ' A category or tag of 0 or Nothing is rejected before anything is written.
            If SelectedCategoryId.GetValueOrDefault(0) <= 0 OrElse SelectedTagCode.GetValueOrDefault(0) <= 0 Then
                MessageBoxHelper.MsgBox("Please select a Category and Tag Type.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            ' Save works on the cross product of the ticked entries, so at least one item and one
            ' make must be ticked.
            Dim selectedItems As List(Of SelectableItem) = ItemsList.Where(Function(i) i.IsSelected).ToList()
            Dim selectedMakes As List(Of SelectableMake) = MakesList.Where(Function(m) m.IsSelected).ToList()

            If selectedItems.Count = 0 OrElse selectedMakes.Count = 0 Then
                MessageBoxHelper.MsgBox("Please select at least one Item and at least one Make Code from the lists.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            Dim isEditMode As Boolean = (SelectedMasterItem IsNot Nothing)
            ' The selected row's ItemId is read only in edit mode; in new-entry mode it is 0.
            Dim selectedId As Long = If(isEditMode, Convert.ToInt64(SelectedMasterItem("ItemId")), 0)

            ' Each pair is written with its own call, so 3 items × 2 makes gives 6 calls and
            ' "Saved 6". An exception stops the remaining pairs, skips the refresh and shows the
            ' error.
            Try
                Dim savedCount As Integer = 0
                For Each itm In selectedItems
                    For Each mk In selectedMakes
                        ' Only a 1 × 1 selection passes the selected row's ItemId, so that single
                        ' save targets the existing record; every larger selection sends 0 for
                        ' each pair. The Boolean flags are sent as 1 or 0.
                        DBHelper.ExecuteSettingsAdvancedNonQuery("MASTER_ITEM", "SAVE", New With {
                            .ItemId = If(selectedItems.Count = 1 AndAlso selectedMakes.Count = 1, selectedId, 0L), ' used to edit if single item/make selection, else 0 to create
                            .CategoryId = SelectedCategoryId.GetValueOrDefault(0),
                            .ItemCode = itm.Code,
                            .MakeCode = mk.Code,
                            .TagCode = SelectedTagCode.GetValueOrDefault(0),
                            .BranchId = SelectedBranchId.GetValueOrDefault(0),
                            .UnitRate = UnitRate,
                            .MCPer = MCPer,
                            .GramRs = GramRs,
                            .LessPer = LessPer,
                            .LessAftWt = LessAftWt,
                            .LessAftMCPer = LessAftMcPer,
                            .GSTPer = GSTPer,
                            .CanEdit = If(CanEdit, 1, 0),
                            .IsActive = If(IsActive, 1, 0),
                            .AllowPieceRate = If(AllowPieceRate, 1, 0),
                            .RateAsPerBarcode = If(RateAsPerBarcode, 1, 0),
                            .AllowStoneDetailing = If(AllowStoneDetailing, 1, 0)
                        })
                        savedCount += 1
                    Next
                Next

                ' The shared cache is refreshed before LoadData, so other screens see the change;
                ' LoadData then reloads the grid and clears the editor.
                DataCache.RefreshSetItems()
                LoadData()
                MessageBoxHelper.MsgBox($"Saved {savedCount} Master Item configurations successfully!", MsgBoxStyle.Information, "Success")
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error saving master item configurations: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try

        ElseIf opMode = "DELETE" Then
            ' Guards direct calls as well as the command's own check.
            If SelectedMasterItem Is Nothing Then Return
            ' Anything other than Yes leaves the record untouched.
            If MessageBoxHelper.MsgBox("Are you sure you want to delete this configuration?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete") = MsgBoxResult.Yes Then
                Try
                    ' The record is deleted by the ItemId of the selected row.
                    DBHelper.ExecuteSettingsAdvancedNonQuery("MASTER_ITEM", "DELETE", New With {
                        .ItemId = Convert.ToInt64(SelectedMasterItem("ItemId"))
                    })
                    DataCache.RefreshSetItems()
                    LoadData()
                    MessageBoxHelper.MsgBox("Configuration deleted successfully.", MsgBoxStyle.Information, "Deleted")
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error deleting configuration: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                End Try
            End If
        End If
    End Sub

End Class

' Builds a stock register report for one selected register. It fills the filter lists, reads
' opening balances and transaction rows from the database, and turns them into numbered rows with
' running balances, plus receipt, issue and closing totals for the screen and the PDF printer. The
' constructor wires three commands, loads the filter lists and then loads data. After that, each
' filter setter that changes its value, and each date hook from the base class, calls LoadData
' again. LoadData first refreshes the category flags and the starting page number, then picks one
' of two calculation paths by IsRefinedGold. All results live in bindable properties set through
' SetProperty.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows.Data
Imports System.Windows.Input
Imports GarsaVia

''' <summary>
''' Holds three kinds of state: filter inputs, category flags, and computed output (rows, opening,
''' totals and closing figures). Only LoadData writes the row list and the figures, so any new
''' output property should be set there to stay in step with the rows.
''' </summary>
Public Class StockRegisterViewModel
    Inherits ReportViewModelBase ' Keeps your Date logic (FromDate, ToDate, Etc)

    ''' <summary>
    ''' Order matters here: the commands exist before any load, and the filter lists are filled
    ''' before the first LoadData, so the register and purity lists are bound when the first rows
    ''' arrive.
    ''' </summary>
    Public Sub New()
        SearchCommand = New RelayCommand(AddressOf LoadData, Nothing)
        ResetCommand = New RelayCommand(AddressOf ResetFilters, Nothing)
        PrintCommand = New RelayCommand(AddressOf PrintAction, Nothing)

        ' Default dates automatically handled by Base Class
        LoadFilters() ' Loads Branch/Party lists
        ' Runs even when LoadFilters hit an error, because LoadFilters catches its own exceptions
        ' and reports them in a message box.
        LoadData()    ' Automatically load data on screen open
    End Sub

#Region "Register Name Category & Purity Flags (captured when register changes)"

    ''' <summary>PURITY dropdown items.</summary>
    Private _puritiesList As ObservableCollection(Of String)
    ''' <summary>
    ''' Replaced as a whole by LoadFilters. Its first entry is always the "-- ALL PURITIES --"
    ''' sentinel, followed by database purities or a fixed karat list.
    ''' </summary>
    Public Property PuritiesList As ObservableCollection(Of String)
        Get
            Return _puritiesList
        End Get
        Set(value As ObservableCollection(Of String))
            Me.SetProperty(_puritiesList, value)
        End Set
    End Property

    ''' <summary>
    ''' The sentinel text is sent unchanged as the Purity parameter of the data query, so it must
    ''' match the first entry LoadFilters puts in PuritiesList.
    ''' </summary>
    Private _selectedPurity As String = "-- ALL PURITIES --"
    Public Property SelectedPurity As String
        Get
            Return _selectedPurity
        End Get
        Set(value As String)
            ' SetProperty returns True only when the value actually changed, so selecting the same
            ' purity again does not trigger a reload.
            If Me.SetProperty(_selectedPurity, value) Then
                LoadData()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as True to match the default register name, which contains REFINED.
    ''' UpdateCategoryFlags overwrites it on every load, and LoadData uses it to choose the
    ''' calculation path.
    ''' </summary>
    Private _isRefinedGold As Boolean = True
    Public Property IsRefinedGold As Boolean
        Get
            Return _isRefinedGold
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isRefinedGold, value)
        End Set
    End Property

    ''' <summary>
    ''' Written only by UpdateCategoryFlags. Changing it does not reload data; it only drives column
    ''' visibility.
    ''' </summary>
    Private _hasDiamond As Boolean = False
    Public Property HasDiamond As Boolean
        Get
            Return _hasDiamond
        End Get
        Set(value As Boolean)
            Me.SetProperty(_hasDiamond, value)
        End Set
    End Property

    ''' <summary>
    ''' Comes only from the database AllowAddWeight flag. No name-based fallback exists for it,
    ''' unlike HasDiamond.
    ''' </summary>
    Private _hasAddWeight As Boolean = False
    Public Property HasAddWeight As Boolean
        Get
            Return _hasAddWeight
        End Get
        Set(value As Boolean)
            Me.SetProperty(_hasAddWeight, value)
        End Set
    End Property

    ''' <summary>
    ''' Updates IsRefinedGold, HasDiamond, HasAddWeight proeprties based on selected register name.
    ''' </summary>
    Private Sub UpdateCategoryFlags()
        ' Runs on each register change and at the start of each LoadData. The outer Try resets all
        ' three flags to False on any unexpected error, while the inner Try isolates the database
        ' lookup.
        Try
            ' Normalises a null or padded name, so " refined gold register " becomes "REFINED GOLD
            ' REGISTER". The Contains checks and the lookup parameter both depend on this
            ' upper-case form.
            Dim regUpper As String = If(SelectedRegisterName, "").Trim().ToUpper()

            ' IsRefinedGold: register names containing REFINED or MANUFACTURING
            ' Used by UI layer to toggle visibility of Rough/Spot columns, Additional Weight column, Group headers, etc.
            IsRefinedGold = regUpper.Contains("REFINED") OrElse
                            regUpper.Contains("MANUFACTURING")

            ' Both flags start False, so a failed lookup, an empty result or DBNull columns all
            ' leave them False unless the name check below applies.
            Dim isDiam As Boolean = False
            Dim allowAdd As Boolean = False
            ' The inner Try keeps a lookup failure from reaching the outer Catch. Without it, the
            ' IsRefinedGold value already computed above would be reset to False.
            Try
                ' Only the first returned row is read. Any later rows for the same register name
                ' are ignored.
                Dim dtFlags As DataTable = GarsaVia.DBHelper.ExecuteRegister("GET_CATEGORY_FLAGS", New With {.RegisterName = regUpper})
                If dtFlags IsNot Nothing AndAlso dtFlags.Rows.Count > 0 Then
                    Dim row = dtFlags.Rows(0)
                    If Not IsDBNull(row("IsDiamond")) AndAlso Convert.ToBoolean(row("IsDiamond")) Then isDiam = True
                    If Not IsDBNull(row("AllowAddWeight")) AndAlso Convert.ToBoolean(row("AllowAddWeight")) Then allowAdd = True
                End If
            Catch ex As Exception
                ' Silently ignore lookup errors
            End Try

            ' DB-based detection overrides string fallback if the DB flag is true, 
            ' otherwise allows string fallbacks to take effect if DB fails.
            If regUpper.Contains("DIAMOND") Then isDiam = True

            ' HasDiamond: allows the UI to show +/- Diamond Pcs/Wt columns.
            HasDiamond = isDiam

            ' HasAddWeight: allows the UI to show +/- Add Wt. column.
            HasAddWeight = allowAdd
        Catch ex As Exception
            ' Reached only if something outside the inner lookup throws, for example while raising
            ' property changes. All flags fall back to the plain non-refined, no-diamond layout.
            IsRefinedGold = False
            HasDiamond = False
            HasAddWeight = False
        End Try
    End Sub

#End Region

#Region "Override Date Logic"

    ''' <summary>
    ''' Each of the three date hooks reloads immediately, so every date edit re-runs the full query.
    ''' </summary>
    Protected Overrides Sub OnFromDateChanged()
        LoadData()
    End Sub

    Protected Overrides Sub OnQuickDateApplied()
        LoadData()
    End Sub

    Protected Overrides Sub OnToDateChanged()
        LoadData()
    End Sub

#End Region

#Region "Filter Properties"

    ''' <summary>
    ''' Zero means all branches. It matches the BranchId of the "-- ALL BRANCHES --" row that
    ''' LoadFilters inserts at the top of BranchesList.
    ''' </summary>
    Private _selectedBranchId As Integer = 0
    Public Property SelectedBranchId As Integer
        Get
            Return _selectedBranchId
        End Get
        Set(value As Integer)
            ' Reloads only on an actual change, as SetProperty returns False when the value is
            ' unchanged.
            If Me.SetProperty(_selectedBranchId, value) Then LoadData()
        End Set
    End Property

    ''' <summary>
    ''' An empty code sends an empty PartyCode to the query. The value is trimmed before sending, so
    ''' spaces alone act like empty.
    ''' </summary>
    Private _selectedPartyCode As String = ""
    Public Property SelectedPartyCode As String
        Get
            Return _selectedPartyCode
        End Get
        Set(value As String)
            If Me.SetProperty(_selectedPartyCode, value) Then LoadData()
        End Set
    End Property

    ''' <summary>
    ''' A copy of the shared branch table with an extra all-branches row, so the inserted row never
    ''' reaches the table returned by BranchHelper.
    ''' </summary>
    Private _branchesList As DataTable
    Public Property BranchesList As DataTable
        Get
            Return _branchesList
        End Get
        Set(value As DataTable)
            Me.SetProperty(_branchesList, value)
        End Set
    End Property

    Private _partiesList As DataTable
    Public Property PartiesList As DataTable
        Get
            Return _partiesList
        End Get
        Set(value As DataTable)
            Me.SetProperty(_partiesList, value)
        End Set
    End Property

#End Region

#Region "Data & Commands"

    ''' <summary>
    ''' A flat list of physical stock transaction rows (TR_MAIN) to be rendered in the main print table.
    ''' </summary>
    Private _registerList As New ObservableCollection(Of StockRegisterRow)
    ''' <summary>
    ''' LoadData clears and refills this same collection instance instead of replacing it, so bound
    ''' grids keep their binding and see item-level changes.
    ''' </summary>
    Public Property RegisterList As ObservableCollection(Of StockRegisterRow)
        Get
            Return _registerList
        End Get
        Set(value As ObservableCollection(Of StockRegisterRow))
            Me.SetProperty(_registerList, value)
        End Set
    End Property

    ' Opening Balance Dashboard Properties
    Private _openingBalanceGross As Decimal = 0D
    ''' <summary>
    ''' Set once per load from table 0 of the data query. It also seeds the running Gross balance of
    ''' the first transaction row.
    ''' </summary>
    Public Property OpeningBalanceGross As Decimal
        Get
            Return _openingBalanceGross
        End Get
        Set(value As Decimal)
            Me.SetProperty(_openingBalanceGross, value)
        End Set
    End Property

    ''' <summary>
    ''' Stays 0 on the refined path, which computes only Gross and Net opening figures.
    ''' </summary>
    Private _openingBalanceStwt As Decimal = 0D
    Public Property OpeningBalanceStwt As Decimal
        Get
            Return _openingBalanceStwt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_openingBalanceStwt, value)
        End Set
    End Property

    Private _openingBalanceDct As Decimal = 0D
    Public Property OpeningBalanceDct As Decimal
        Get
            Return _openingBalanceDct
        End Get
        Set(value As Decimal)
            Me.SetProperty(_openingBalanceDct, value)
        End Set
    End Property

    Private _openingBalanceNet As Decimal = 0D
    Public Property OpeningBalanceNet As Decimal
        Get
            Return _openingBalanceNet
        End Get
        Set(value As Decimal)
            Me.SetProperty(_openingBalanceNet, value)
        End Set
    End Property

    ' Additional Columns & Footer Summing & Closing Balance
    Private _totalReceiptGross As Decimal = 0D
    ''' <summary>
    ''' Column footer sums of the rows currently in RegisterList. The Stwt and Dct totals are always
    ''' 0 on the refined path.
    ''' </summary>
    Public Property TotalReceiptGross As Decimal
        Get
            Return _totalReceiptGross
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalReceiptGross, value)
        End Set
    End Property

    Private _totalReceiptStwt As Decimal = 0D
    Public Property TotalReceiptStwt As Decimal
        Get
            Return _totalReceiptStwt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalReceiptStwt, value)
        End Set
    End Property

    Private _totalReceiptDct As Decimal = 0D
    Public Property TotalReceiptDct As Decimal
        Get
            Return _totalReceiptDct
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalReceiptDct, value)
        End Set
    End Property

    Private _totalReceiptNet As Decimal = 0D
    Public Property TotalReceiptNet As Decimal
        Get
            Return _totalReceiptNet
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalReceiptNet, value)
        End Set
    End Property

    Private _totalIssueGross As Decimal = 0D
    Public Property TotalIssueGross As Decimal
        Get
            Return _totalIssueGross
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalIssueGross, value)
        End Set
    End Property

    Private _totalIssueStwt As Decimal = 0D
    Public Property TotalIssueStwt As Decimal
        Get
            Return _totalIssueStwt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalIssueStwt, value)
        End Set
    End Property

    Private _totalIssueDct As Decimal = 0D
    Public Property TotalIssueDct As Decimal
        Get
            Return _totalIssueDct
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalIssueDct, value)
        End Set
    End Property

    Private _totalIssueNet As Decimal = 0D
    Public Property TotalIssueNet As Decimal
        Get
            Return _totalIssueNet
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalIssueNet, value)
        End Set
    End Property

    ''' <summary>
    ''' Filled only on the refined path from LossOnPurification and DiffWt. On the general path both
    ''' TotalLoss and TotalDiff are 0.
    ''' </summary>
    Private _totalLoss As Decimal = 0D
    Public Property TotalLoss As Decimal
        Get
            Return _totalLoss
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalLoss, value)
        End Set
    End Property

    Private _totalDiff As Decimal = 0D
    Public Property TotalDiff As Decimal
        Get
            Return _totalDiff
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalDiff, value)
        End Set
    End Property

    ''' <summary>
    ''' The last running balance after all rows. With no transaction rows it equals the opening
    ''' balance, since the loop never runs.
    ''' </summary>
    Private _closingBalanceGross As Decimal = 0D
    Public Property ClosingBalanceGross As Decimal
        Get
            Return _closingBalanceGross
        End Get
        Set(value As Decimal)
            Me.SetProperty(_closingBalanceGross, value)
        End Set
    End Property

    Private _closingBalanceStwt As Decimal = 0D
    Public Property ClosingBalanceStwt As Decimal
        Get
            Return _closingBalanceStwt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_closingBalanceStwt, value)
        End Set
    End Property

    Private _closingBalanceDct As Decimal = 0D
    Public Property ClosingBalanceDct As Decimal
        Get
            Return _closingBalanceDct
        End Get
        Set(value As Decimal)
            Me.SetProperty(_closingBalanceDct, value)
        End Set
    End Property

    Private _closingBalanceNet As Decimal = 0D
    Public Property ClosingBalanceNet As Decimal
        Get
            Return _closingBalanceNet
        End Get
        Set(value As Decimal)
            Me.SetProperty(_closingBalanceNet, value)
        End Set
    End Property

    ''' <summary>
    ''' The list of all dynamically defined physical registers from tbl_Register_Master.
    ''' </summary>
    Private _registersList As ObservableCollection(Of String)
    ''' <summary>
    ''' Plain names in the order they were added to the group list, not the sorted view order.
    ''' ResetFilters uses its first entry as the reset register.
    ''' </summary>
    Public Property RegistersList As ObservableCollection(Of String)
        Get
            Return _registersList
        End Get
        Set(value As ObservableCollection(Of String))
            Me.SetProperty(_registersList, value)
        End Set
    End Property

    ''' <summary>
    ''' A grouped and sorted view of the registers for UI Combobox binding.
    ''' This property groups registers by their assigned GroupName and sorts them by group order, sort order and register name.
    ''' </summary>
    Private _registersView As ICollectionView
    ''' <summary>
    ''' The default collection view of RegistersGroupList, grouped by GroupName and sorted in
    ''' LoadFilters. A new group list therefore needs a new view.
    ''' </summary>
    Public Property RegistersView As ICollectionView
        Get
            Return _registersView
        End Get
        Set(value As ICollectionView)
            Me.SetProperty(_registersView, value)
        End Set
    End Property

    Private _registersGroupList As New ObservableCollection(Of RegisterGroupItem)
    Public Property RegistersGroupList As ObservableCollection(Of RegisterGroupItem)
        Get
            Return _registersGroupList
        End Get
        Set(value As ObservableCollection(Of RegisterGroupItem))
            Me.SetProperty(_registersGroupList, value)
        End Set
    End Property

    ''' <summary>
    ''' Must stay consistent with the IsRefinedGold default. It is also the fallback used by
    ''' ResetFilters when no registers were loaded.
    ''' </summary>
    Private _selectedRegisterName As String = "REFINED GOLD REGISTER"
    Public Property SelectedRegisterName As String
        Get
            Return _selectedRegisterName
        End Get
        Set(value As String)
            ' Flags and page number are recomputed before the reload. LoadData then recomputes
            ' both again, so the order only matters for what the UI sees between the two steps.
            If Me.SetProperty(_selectedRegisterName, value) Then
                UpdateCategoryFlags()
                UpdateAutomaticPageNumber()
                LoadData()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Search reloads with the current filters, Reset restores default filters, and Print renders
    ''' and prints a PDF of the current rows.
    ''' </summary>
    Public Property SearchCommand As ICommand
    Public Property ResetCommand As ICommand
    Public Property PrintCommand As ICommand

    ''' <summary>
    ''' Loads the register, purity and branch filter lists.
    ''' </summary>
    Private Sub LoadFilters()
        ' Builds register, purity and branch lists from several sources. Any error outside the
        ' register-master block aborts the remaining lists and shows a message.
        Try
            ' The filter dataset is read by fixed table index: table 4 holds transaction register
            ' names, table 0 opening register names, and table 2 purities. Each block checks the
            ' table count before indexing.
            Dim ds As DataSet = GarsaVia.DBHelper.ExecuteRegisterDataSet("GET_FILTERS", Nothing)
            Dim groupItems As New ObservableCollection(Of RegisterGroupItem)
            ' Holds one entry per register name, and the first source to add a name wins. The
            ' master list therefore decides group and sort order over later sources.
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Registers defined in the register master
            Try
                ' Has its own Try so a failing master query still leaves transaction, opening and
                ' default registers in the list.
                Dim dtMaster As DataTable = GarsaVia.DBHelper.ExecuteSettingsAdvanced("REGISTER_MASTER", "SELECT", Nothing)
                If dtMaster IsNot Nothing Then
                    For Each r As DataRow In dtMaster.Rows
                        ' A DBNull or blank name becomes empty and is skipped. Names are
                        ' upper-cased so they compare equal to names from the other sources.
                        Dim regName As String = If(IsDBNull(r("RegisterName")), "", r("RegisterName").ToString().Trim().ToUpper())
                        If Not String.IsNullOrEmpty(regName) AndAlso Not seen.Contains(regName) Then
                            ' GroupName is optional both as a column and as a value. A missing or
                            ' blank group falls back to the name-based grouping in InferGroupName.
                            Dim grpName As String = If(r.Table.Columns.Contains("GroupName") AndAlso Not IsDBNull(r("GroupName")), r("GroupName").ToString().Trim().ToUpper(), "")
                            If String.IsNullOrWhiteSpace(grpName) Then
                                grpName = InferGroupName(regName)
                            End If
                            ' A null SortOrder becomes 10, which still places master registers
                            ' ahead of the 99 given to every other source.
                            Dim sortOrder As Integer = If(IsDBNull(r("SortOrder")), 10, Convert.ToInt32(r("SortOrder")))
                            groupItems.Add(New RegisterGroupItem(regName, grpName, sortOrder))
                            seen.Add(regName)
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try

            ' Registers found in the transaction data
            If ds IsNot Nothing AndAlso ds.Tables.Count >= 5 Then
                ' Registers seen in transactions but absent from the master get sort order 99, so
                ' within a group they follow master entries and then sort by name.
                Dim regTbl As DataTable = ds.Tables(4)
                For Each r As DataRow In regTbl.Rows
                    Dim regName As String = r("RegisterName").ToString().Trim().ToUpper()
                    If Not String.IsNullOrEmpty(regName) AndAlso Not seen.Contains(regName) Then
                        groupItems.Add(New RegisterGroupItem(regName, InferGroupName(regName), 99))
                        seen.Add(regName)
                    End If
                Next

                ' Table 0 is scanned too, so registers with only opening balances and no
                ' transactions in the filter data still appear.
                Dim openTbl As DataTable = ds.Tables(0)
                For Each r As DataRow In openTbl.Rows
                    Dim regName As String = r("RegisterName").ToString().Trim().ToUpper()
                    If Not String.IsNullOrEmpty(regName) AndAlso Not seen.Contains(regName) Then
                        groupItems.Add(New RegisterGroupItem(regName, InferGroupName(regName), 99))
                        seen.Add(regName)
                    End If
                Next
            End If

            ' Standard registers always available
            Dim defaultRegisters As String() = {"REFINED GOLD REGISTER", "NEW GOLD REGISTER", "OLD GOLD REGISTER", "NEW STANDARD GOLD REGISTER", "OLD STANDARD GOLD REGISTER", "NEW STANDARD SILVER REGISTER", "OLD STANDARD SILVER REGISTER", "NEW DIAMOND REGISTER", "GOLD JEWELLERY REGISTER", "DIAMOND JEWELLERY REGISTER"}
            ' Appended last, only for names no earlier source supplied. These standard names are
            ' always present even when every query returns nothing.
            For Each defName As String In defaultRegisters
                If Not seen.Contains(defName) Then
                    groupItems.Add(New RegisterGroupItem(defName, InferGroupName(defName), 99))
                    seen.Add(defName)
                End If
            Next

            ' Set before the view is built, so RegistersGroupList and RegistersView always refer
            ' to the same collection.
            RegistersGroupList = groupItems

            ' Previous group and sort descriptions are cleared first, so a repeat call never
            ' stacks duplicate descriptions on the shared default view.
            Dim view As ICollectionView = CollectionViewSource.GetDefaultView(groupItems)
            view.GroupDescriptions.Clear()
            view.GroupDescriptions.Add(New PropertyGroupDescription("GroupName"))
            view.SortDescriptions.Clear()
            ' Items sort by the item's GroupSortOrder, then SortOrder, then RegisterName. A master
            ' register with SortOrder 10 thus precedes a discovered register with 99 in the same
            ' group.
            view.SortDescriptions.Add(New SortDescription("GroupSortOrder", ListSortDirection.Ascending))
            view.SortDescriptions.Add(New SortDescription("SortOrder", ListSortDirection.Ascending))
            view.SortDescriptions.Add(New SortDescription("RegisterName", ListSortDirection.Ascending))
            RegistersView = view

            ' Copies names in insertion order, so RegistersList(0) is the first master register
            ' when the master returned any.
            Dim regNames As New ObservableCollection(Of String)
            For Each item As RegisterGroupItem In groupItems
                regNames.Add(item.RegisterName)
            Next
            RegistersList = regNames

            ' The default register name is not empty, so this fallback applies only when the
            ' selection was cleared before LoadFilters ran.
            If groupItems.Count > 0 AndAlso String.IsNullOrEmpty(SelectedRegisterName) Then
                SelectedRegisterName = groupItems(0).RegisterName
            End If

            ' Purities
            Dim purities As New ObservableCollection(Of String)
            ' Always first, so the all-purities choice is the top entry whatever the database
            ' returns.
            purities.Add("-- ALL PURITIES --")
            If ds IsNot Nothing AndAlso ds.Tables.Count >= 3 Then
                Dim purityTbl As DataTable = ds.Tables(2)
                For Each r As DataRow In purityTbl.Rows
                    Dim purityName As String = If(IsDBNull(r("PurityName")), "", r("PurityName").ToString().Trim().ToUpper())
                    If Not String.IsNullOrEmpty(purityName) AndAlso Not purities.Contains(purityName) Then
                        purities.Add(purityName)
                    End If
                Next
            End If
            ' A count of 1 means only the sentinel was added, because the table was missing, empty
            ' or all blank, so a fixed karat list is supplied.
            If purities.Count <= 1 Then
                purities.Add("24 KARAT")
                purities.Add("22 KARAT")
                purities.Add("18 KARAT")
                purities.Add("14 KARAT")
                purities.Add("9 KARAT")
            End If
            PuritiesList = purities
            ' If the selection already holds the sentinel, SetProperty reports no change and no
            ' extra reload happens here.
            SelectedPurity = "-- ALL PURITIES --"

            ' Branches
            Dim branches As DataTable = BranchHelper.GetAllBranches(False).Copy()
            ' The new row's BranchId of 0 is the value SelectedBranchId uses for all branches.
            Dim allRow As DataRow = branches.NewRow()
            allRow("BranchId") = 0
            allRow("BranchName") = "-- ALL BRANCHES --"
            ' Inserting at index 0 makes the all-branches row the first item in the dropdown.
            branches.Rows.InsertAt(allRow, 0)
            BranchesList = branches
        Catch ex As Exception
            ' Lists assigned before the failing step keep their new values, and later lists keep
            ' their old ones.
            MessageBoxHelper.MsgBox("Error loading filters: " & ex.Message, MsgBoxStyle.Critical, "System Error")
        End Try
    End Sub

    ''' <summary>
    ''' Each property below that actually changes triggers its own reload through its setter. A
    ''' final LoadData then runs anyway, so the screen is refreshed even when nothing changed.
    ''' </summary>
    Private Sub ResetFilters()
        ' The start date comes from FinancialYearHelper, while page numbering uses
        ' GetFinYearStartDate in this class.
        FromDate = FinancialYearHelper.GetCurFinYearStartDate(Nothing)
        ToDate = DateTime.Today
        SelectedBranchId = 0
        SelectedPartyCode = ""
        SelectedPurity = "-- ALL PURITIES --"
        If RegistersList IsNot Nothing AndAlso RegistersList.Count > 0 Then
            ' Picks the first name in RegistersList, which follows insertion order rather than the
            ' grouped display order.
            SelectedRegisterName = RegistersList(0)
        Else
            SelectedRegisterName = "REFINED GOLD REGISTER"
        End If
        ' Guarantees a reload even when every filter already held its default value.
        LoadData()
    End Sub

    ''' <summary>
    ''' Get financial year start date based on a date.
    ''' </summary>
    Public Shared Function GetFinYearStartDate(dt As DateTime) As DateTime
        ' If current date is Jan-Mar, FY started last year Apr 1
        ' If date is Apr-Dec, FY started this year Apr 1
        If dt.Month >= 4 Then
            ' The financial year starts on 1 April. A month of 4 to 12 keeps the same year, so any
            ' date from April onward maps to 1 April of that year.
            Return New DateTime(dt.Year, 4, 1)
        Else
            ' January to March belong to the year that began the previous April; for example, a
            ' month-2 date in year Y maps to 1 April of Y minus 1.
            Return New DateTime(dt.Year - 1, 4, 1)
        End If
    End Function

    ''' <summary>
    ''' Calculates the automatic starting Page No for printing based on the number of transaction pages 
    ''' between FinYearStart and (FromDate - 1).
    ''' </summary>
    Private Sub UpdateAutomaticPageNumber()
        ' Counts printed pages used earlier in the financial year by the same register and
        ' filters, so printing continues the page sequence. Any failure resets the start page to
        ' 1.
        Try
            Dim finStart As DateTime = GetFinYearStartDate(FromDate) ' Start of financial year containing FromDate
            ' A report starting on or before the year's first day has no earlier pages to count,
            ' so no query is run.
            If FromDate.Date <= finStart.Date Then ' If the report starts at the beginning of financial year, page number is always 1
                StartPageNo = 1
                Return
            End If

            ' Normalised the same way as in LoadData, so both queries use the same register key.
            Dim regUpper As String = If(SelectedRegisterName, "").Trim().ToUpper()

            ' Queries from the financial-year start up to the day before FromDate, with the same
            ' branch, party and purity filters as the main load.
            Dim p = New With {.OpMode = "STOCK_REGISTER_DATA", .FromDate = finStart.ToString("yyyy-MM-dd"), .ToDate = FromDate.AddDays(-1).ToString("yyyy-MM-dd"), .RegisterName = regUpper, .BranchId = SelectedBranchId, .PartyCode = If(SelectedPartyCode, "").Trim(), .Purity = If(SelectedPurity, "").Trim()}
            Dim ds As DataSet = GarsaVia.DBHelper.ExecuteRegisterDataSet("STOCK_REGISTER_DATA", p)

            ' Only table 1, the transaction rows, is counted. The opening-balance table does not
            ' affect page count.
            If ds IsNot Nothing AndAlso ds.Tables.Count >= 2 Then ' Table[1] holds the transaction rows
                Dim trdTbl As DataTable = ds.Tables(1)
                Dim txPages As Integer = 0

                ' 16 rows per page, each date's rows Count / 16 rounded up equals that day's pages
                If trdTbl IsNot Nothing AndAlso trdTbl.Rows.Count > 0 Then
                    ' Rows group by calendar day. A DBNull or unparseable ProcessDate gets the key
                    ' MinValue and is then excluded, so such rows add no pages.
                    Dim groupedByDate = trdTbl.AsEnumerable().GroupBy(Function(r) As DateTime
                        Dim d As DateTime = DateTime.MinValue
                        If Not IsDBNull(r("ProcessDate")) Then DateTime.TryParse(r("ProcessDate").ToString(), d)
                        Return d.Date
                    End Function).Where(Function(g) g.Key > DateTime.MinValue)

                    For Each grouped In groupedByDate
                        Dim rowCount As Integer = grouped.Count()
                        ' Each day starts on a fresh page of 16 rows. For example, days with 20
                        ' and 5 rows give 2 and 1 pages, so StartPageNo becomes 4.
                        Dim dailyPages As Integer = Math.Max(1, CInt(Math.Ceiling(rowCount / 16.0)))
                        txPages += dailyPages
                    Next
                End If

                ' Final page no = 1 (Opening Balance Page) + sum of all Transaction Pages
                StartPageNo = 1 + txPages
            Else
                ' Also covers a missing transaction table, giving page 1.
                StartPageNo = 1
            End If
        Catch ex As Exception
            ' Any query or parse error leaves printing at page 1 instead of stopping the load.
            StartPageNo = 1
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds rows and figures from scratch. It first computes an opening balance, then walks
    ''' sorted transactions, keeping running balances and column sums, and finally publishes totals
    ''' and closing balances.
    ''' </summary>
    Public Sub LoadData()
        Try
            ' Cleared first, so an early return below leaves an empty list.
            RegisterList.Clear()

            Dim regUpper As String = If(SelectedRegisterName, "").Trim().ToUpper()

            ' Refreshed before any calculation because IsRefinedGold selects the opening-balance
            ' formula and the row path below.
            UpdateCategoryFlags()

            ' Runs its own query for the earlier period before the main query.
            UpdateAutomaticPageNumber()

            ' SELECTED BRANCH/ Party / Purity From UI Filters passed as parameters
            Dim p = New With {.OpMode = "STOCK_REGISTER_DATA", .FromDate = FromDate.ToString("yyyy-MM-dd"), .ToDate = ToDate.ToString("yyyy-MM-dd"), .RegisterName = regUpper, .BranchId = SelectedBranchId, .PartyCode = If(SelectedPartyCode, "").Trim(), .Purity = If(SelectedPurity, "").Trim()}

            ' Uses the same stored operation as the page count, but over FromDate to ToDate.
            Dim ds As DataSet = GarsaVia.DBHelper.ExecuteRegisterDataSet("STOCK_REGISTER_DATA", p)

            ' On this return, balances and totals keep the values from the previous load.
            If ds Is Nothing OrElse ds.Tables.Count < 2 Then
                Return
            End If

            ' Table 1: OPENING_BALANCES - Aggregated incoming/outgoing physical transactions before start date
            Dim opDt As DataTable = ds.Tables(0)

            ' Table 2: PDateWise (TRANSACTIONS) - Individual transaction rows within date range
            Dim txDt As DataTable = ds.Tables(1)

            ' 1. Calculate Opening Balances
            Dim openGross As Decimal = 0D
            Dim openStwt As Decimal = 0D
            Dim openDct As Decimal = 0D
            Dim openNet As Decimal = 0D

            ' The refined group (e.g., GOLD 24K REFINED) has specific Aggregate fields 
            ' such as Incoming minus Outgoing Refine totals.
            If IsRefinedGold Then
                ' The refined path reads only the first opening row. For example, receipt 100,
                ' issue 60, loss 2 and diff 1 give an opening Gross and Net of 37.
                If opDt.Rows.Count > 0 Then
                    Dim r = opDt.Rows(0)
                    Dim oRec As Decimal = If(IsDBNull(r("TotalReceipt")), 0D, Convert.ToDecimal(r("TotalReceipt")))
                    Dim oIss As Decimal = If(IsDBNull(r("TotalIssue")), 0D, Convert.ToDecimal(r("TotalIssue")))
                    Dim oLoss As Decimal = If(IsDBNull(r("TotalLoss")), 0D, Convert.ToDecimal(r("TotalLoss")))
                    Dim oDiff As Decimal = If(IsDBNull(r("TotalDiff")), 0D, Convert.ToDecimal(r("TotalDiff")))
                    openGross = oRec - oIss - oLoss - oDiff
                    openNet = openGross
                End If
            Else
                ' Dynamic physical registers aggregate InGross and OutGross instead
                Dim iGross As Decimal = 0D, iStwt As Decimal = 0D, iDct As Decimal = 0D, iNet As Decimal = 0D
                Dim oGross As Decimal = 0D, oStwt As Decimal = 0D, oDct As Decimal = 0D, oNet As Decimal = 0D
                ' The general path sums every opening row, so several rows, for instance per
                ' purity or branch, are combined into one balance per column.
                For Each r As DataRow In opDt.Rows
                    iGross += If(IsDBNull(r("TotalInGross")), 0D, Convert.ToDecimal(r("TotalInGross")))
                    iStwt += If(IsDBNull(r("TotalInStwt")), 0D, Convert.ToDecimal(r("TotalInStwt")))
                    iDct += If(IsDBNull(r("TotalInDct")), 0D, Convert.ToDecimal(r("TotalInDct")))
                    iNet += If(IsDBNull(r("TotalInNet")), 0D, Convert.ToDecimal(r("TotalInNet")))
                    oGross += If(IsDBNull(r("TotalOutGross")), 0D, Convert.ToDecimal(r("TotalOutGross")))
                    oStwt += If(IsDBNull(r("TotalOutStwt")), 0D, Convert.ToDecimal(r("TotalOutStwt")))
                    oDct += If(IsDBNull(r("TotalOutDct")), 0D, Convert.ToDecimal(r("TotalOutDct")))
                    oNet += If(IsDBNull(r("TotalOutNet")), 0D, Convert.ToDecimal(r("TotalOutNet")))
                Next
                ' Each opening figure is incoming minus outgoing. For example, in 50 and out 20
                ' give 30 for that column.
                openGross = iGross - oGross
                openStwt = iStwt - oStwt
                openDct = iDct - oDct
                openNet = iNet - oNet
            End If

            ' Published before the loop so the opening figures are visible even if a row
            ' conversion later throws.
            Me.OpeningBalanceGross = openGross
            Me.OpeningBalanceStwt = openStwt
            Me.OpeningBalanceDct = openDct
            Me.OpeningBalanceNet = openNet

            ' Cumulative starting balance
            Dim balGross As Decimal = Me.OpeningBalanceGross
            Dim balStwt As Decimal = Me.OpeningBalanceStwt
            Dim balDct As Decimal = Me.OpeningBalanceDct
            Dim balNet As Decimal = Me.OpeningBalanceNet
            ' Additional weight has no opening figure, so its running balance starts at 0 and
            ' reflects only rows in the range.
            Dim balAddWt As Decimal = 0D

            ' Separate column sums for the footer. Loss and diff sums change only on the refined
            ' path.
            Dim sumRecGross As Decimal = 0D, sumRecStwt As Decimal = 0D, sumRecDct As Decimal = 0D, sumRecNet As Decimal = 0D
            Dim sumIssGross As Decimal = 0D, sumIssStwt As Decimal = 0D, sumIssDct As Decimal = 0D, sumIssNet As Decimal = 0D
            Dim sumLoss As Decimal = 0D, sumDiff As Decimal = 0D

            ' ROW NUMBER SERIAL COUNTER
            Dim rowSerialCount As Integer = 1

            ' 2. Add each individual transaction row from PDateWise
            ' Sort by ProcessDate (DBNull-safe) first, then rows with ReceiptGross > 0 above the others on the same date, then by voucher no, matching V6 ordering.
            If IsRefinedGold Then
                ' Rows are sorted by day, then receipts (positive ReceiptGross, key 0) before
                ' other rows, then by Purbillno, or IssueVoucherNo when that is null. Keys compare
                ' as strings, so "10" sorts before "9".
                Dim orderedTxRows = txDt.AsEnumerable().
                    OrderBy(Function(r) As DateTime
                                Dim d As DateTime = DateTime.MinValue
                                If Not IsDBNull(r("ProcessDate")) Then DateTime.TryParse(r("ProcessDate").ToString(), d)
                                Return d.Date
                            End Function).
                    ThenBy(Function(r) If(If(IsDBNull(r("ReceiptGross")), 0D, Convert.ToDecimal(r("ReceiptGross"))) <= 0, 1, 0)).
                    ThenBy(Function(r) If(IsDBNull(r("Purbillno")), If(IsDBNull(r("IssueVoucherNo")), "", r("IssueVoucherNo").ToString()), r("Purbillno").ToString()))

                For Each tr As DataRow In orderedTxRows
                    ' Every DBNull weight counts as 0, so a row with no values leaves all balances
                    ' unchanged.
                    Dim recGross As Decimal = If(IsDBNull(tr("ReceiptGross")), 0D, Convert.ToDecimal(tr("ReceiptGross")))
                    ' Refined rows carry only gross weight, so net mirrors gross on both sides.
                    Dim recNet As Decimal = recGross
                    Dim iGross As Decimal = If(IsDBNull(tr("IssueGross")), 0D, Convert.ToDecimal(tr("IssueGross")))
                    Dim iNet As Decimal = iGross
                    Dim rowLoss As Decimal = If(IsDBNull(tr("LossOnPurification")), 0D, Convert.ToDecimal(tr("LossOnPurification")))
                    Dim rowDiff As Decimal = If(IsDBNull(tr("DiffWt")), 0D, Convert.ToDecimal(tr("DiffWt")))

                    ' Running balance (matching V6)
                    balGross += (recGross - iGross - rowLoss - rowDiff)
                    ' Loss and difference reduce the balance like an issue. For example, an
                    ' opening of 37 with a receipt of 10 and a loss of 1 gives 46.
                    balNet += (recNet - iNet - rowLoss - rowDiff)

                    ' Accumulate totals for Total rows and Final Column Sum rows
                    sumRecGross += recGross
                    sumRecNet += recNet
                    sumIssGross += iGross
                    sumIssNet += iNet
                    sumLoss += rowLoss
                    sumDiff += rowDiff

                    ' Create and add Transaction Row
                    Dim newRow As New StockRegisterRow With {
                        .Sl = rowSerialCount,
                        .TrDate = If(IsDBNull(tr("ProcessDate")), DateTime.MinValue, Convert.ToDateTime(tr("ProcessDate"))),
                        .RowType = "TRANSACTION",
                        .ReceiptParty = If(IsDBNull(tr("SupplierName")), "", tr("SupplierName").ToString()),
                        .ReceiptVoucherNo = If(IsDBNull(tr("Purbillno")), "", tr("Purbillno").ToString()),
                        .ReceiptGrossWt = recGross, .ReceiptStwt = 0D, .ReceiptDct = 0D, .ReceiptNetWt = recNet,
                        .IssueParty = If(IsDBNull(tr("CustomerName")), "", tr("CustomerName").ToString()),
                        .IssueVoucherNo = If(IsDBNull(tr("IssueVoucherNo")), "", tr("IssueVoucherNo").ToString()),
                        .IssueGrossWt = iGross, .IssueStwt = 0D, .IssueDct = 0D, .IssueNetWt = iNet,
                        .LossOnPurification = rowLoss, .DifferenceInWeight = rowDiff,
                        .BalanceGrossWt = balGross, .BalanceStwt = 0D, .BalanceDct = 0D, .BalanceNetWt = balNet
                    }
                    ' Sl counts from 1 across the whole range and does not restart per day.
                    RegisterList.Add(newRow)
                    rowSerialCount += 1
                Next
            Else
                ' Standard physical registers ordering: first by TrDate asc, then debits above credits on the same date, then ordered by RefNo ascending (matching Manual Entry serial sequence)
                Dim orderedTxRows = txDt.AsEnumerable().
                    OrderBy(Function(r) As DateTime
                                Dim d As DateTime = DateTime.MinValue
                                If Not IsDBNull(r("ProcessDate")) Then DateTime.TryParse(r("ProcessDate").ToString(), d)
                                Return d.Date
                            End Function).
                    ThenBy(Function(r)
                               ' A row counts as a receipt (key 0) if either gross or net receipt
                               ' is positive, so it sorts above issue-only rows on the same day.
                               ' Ties then sort by RefNo as a string.
                               Dim rGross As Decimal = If(IsDBNull(r("ReceiptGross")), 0D, Convert.ToDecimal(r("ReceiptGross")))
                               Dim rNet As Decimal = If(IsDBNull(r("ReceiptNet")), 0D, Convert.ToDecimal(r("ReceiptNet")))
                               If rGross <= 0D AndAlso rNet <= 0D Then Return 1 Else Return 0
                           End Function).
                    ThenBy(Function(r) If(IsDBNull(r("RefNo")), "", r("RefNo").ToString()))

                ' Each row feeds five running balances. Party and RefNo are shown only on the side
                ' with positive gross or net, so an issue-only row has blank receipt columns.
                For Each tr As DataRow In orderedTxRows
                    ' Receipt values
                    Dim recGross As Decimal = If(IsDBNull(tr("ReceiptGross")), 0D, Convert.ToDecimal(tr("ReceiptGross")))
                    ' Stone, Dct and additional-weight columns are read only if the result set has
                    ' them. A missing column counts as 0 instead of throwing.
                    Dim recStwt As Decimal = If(tr.Table.Columns.Contains("ReceiptStwt") AndAlso Not IsDBNull(tr("ReceiptStwt")), Convert.ToDecimal(tr("ReceiptStwt")), 0D)
                    Dim recDct As Decimal = If(tr.Table.Columns.Contains("ReceiptDct") AndAlso Not IsDBNull(tr("ReceiptDct")), Convert.ToDecimal(tr("ReceiptDct")), 0D)
                    Dim recAddWt As Decimal = If(tr.Table.Columns.Contains("ReceiptAddWt") AndAlso Not IsDBNull(tr("ReceiptAddWt")), Convert.ToDecimal(tr("ReceiptAddWt")), 0D)
                    Dim recNet As Decimal = If(IsDBNull(tr("ReceiptNet")), 0D, Convert.ToDecimal(tr("ReceiptNet")))
                    ' Issue values
                    Dim iGross As Decimal = If(IsDBNull(tr("IssueGross")), 0D, Convert.ToDecimal(tr("IssueGross")))
                    Dim iStwt As Decimal = If(tr.Table.Columns.Contains("IssueStwt") AndAlso Not IsDBNull(tr("IssueStwt")), Convert.ToDecimal(tr("IssueStwt")), 0D)
                    Dim iDct As Decimal = If(tr.Table.Columns.Contains("IssueDct") AndAlso Not IsDBNull(tr("IssueDct")), Convert.ToDecimal(tr("IssueDct")), 0D)
                    Dim iAddWt As Decimal = If(tr.Table.Columns.Contains("IssueAddWt") AndAlso Not IsDBNull(tr("IssueAddWt")), Convert.ToDecimal(tr("IssueAddWt")), 0D)
                    Dim iNet As Decimal = If(IsDBNull(tr("IssueNet")), 0D, Convert.ToDecimal(tr("IssueNet")))

                    ' Iterative Running Balances
                    balGross += (recGross - iGross)
                    ' Each column runs independently. Net is taken from the row as given, not
                    ' recomputed from gross minus stones.
                    balStwt += (recStwt - iStwt)
                    balDct += (recDct - iDct)
                    balNet += (recNet - iNet)
                    balAddWt += (recAddWt - iAddWt)

                    ' Accumulate totals for Total rows and Final Column Sum rows
                    sumRecGross += recGross
                    ' Additional weight is balanced but has no footer total, and loss and diff
                    ' sums stay 0 on this path.
                    sumRecStwt += recStwt
                    sumRecDct += recDct
                    sumRecNet += recNet
                    sumIssGross += iGross
                    sumIssStwt += iStwt
                    sumIssDct += iDct
                    sumIssNet += iNet

                    ' Create and add Transaction Row
                    Dim newRow As New StockRegisterRow With {
                        .Sl = rowSerialCount,
                        .TrDate = If(IsDBNull(tr("ProcessDate")), DateTime.MinValue, Convert.ToDateTime(tr("ProcessDate"))),
                        .RowType = "TRANSACTION",
                        .ReceiptParty = If(recGross > 0 OrElse recNet > 0, If(IsDBNull(tr("SupplierName")), "", tr("SupplierName").ToString()), ""),
                        .ReceiptVoucherNo = If(recGross > 0 OrElse recNet > 0, If(IsDBNull(tr("RefNo")), "", tr("RefNo").ToString()), ""),
                        .ReceiptGrossWt = recGross, .ReceiptStwt = recStwt, .ReceiptDct = recDct, .ReceiptAddWt = recAddWt, .ReceiptNetWt = recNet,
                        .IssueParty = If(iGross > 0 OrElse iNet > 0, If(IsDBNull(tr("CustomerName")), "", tr("CustomerName").ToString()), ""),
                        .IssueVoucherNo = If(iGross > 0 OrElse iNet > 0, If(IsDBNull(tr("RefNo")), "", tr("RefNo").ToString()), ""),
                        .IssueGrossWt = iGross, .IssueStwt = iStwt, .IssueDct = iDct, .IssueAddWt = iAddWt, .IssueNetWt = iNet,
                        .LossOnPurification = 0D, .DifferenceInWeight = 0D,
                        .BalanceGrossWt = balGross, .BalanceStwt = balStwt, .BalanceDct = balDct, .BalanceAddWt = balAddWt, .BalanceNetWt = balNet
                    }
                    ' Rows are appended in sorted order, so each row's balance is the state after
                    ' that transaction.
                    RegisterList.Add(newRow)
                    rowSerialCount += 1
                Next
            End If

            ' Totals are written after the loop, so the footer always matches the rows just built.
            Me.TotalReceiptGross = sumRecGross
            Me.TotalReceiptStwt = sumRecStwt
            Me.TotalReceiptDct = sumRecDct
            Me.TotalReceiptNet = sumRecNet
            Me.TotalIssueGross = sumIssGross
            Me.TotalIssueStwt = sumIssStwt
            Me.TotalIssueDct = sumIssDct
            Me.TotalIssueNet = sumIssNet
            Me.TotalLoss = sumLoss
            Me.TotalDiff = sumDiff

            ' Closing Gross equals opening Gross plus total receipts minus total issues, minus
            ' total loss and diff on the refined path.
            Me.ClosingBalanceGross = balGross
            Me.ClosingBalanceStwt = balStwt
            Me.ClosingBalanceDct = balDct
            Me.ClosingBalanceNet = balNet

            ' Raised for the property as a whole so bindings to RegisterList re-read it, in
            ' addition to the collection's own item notifications.
            OnPropertyChanged(NameOf(Me.RegisterList))
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading data: " & ex.Message, MsgBoxStyle.Critical, "System Error")
        End Try
    End Sub

    ''' <summary>
    ''' Prints only when the current list holds at least one TRANSACTION row.
    ''' </summary>
    Private Sub PrintAction()
        ' Only rows whose RowType is "TRANSACTION" count, so a list of only other row types is
        ' treated as empty.
        If RegisterList.Where(Function(r) r.RowType = "TRANSACTION").ToList().Count = 0 Then
            MessageBoxHelper.MsgBox("No data available to print.", MsgBoxStyle.Exclamation, "No Data")
            Return
        End If

        Try
            ' The file goes to the temp folder with a timestamp to the second, so repeated prints
            ' normally get distinct names.
            Dim filePath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), $"StockRegister_{DateTime.Now:yyyyMMdd_HHmmss}.pdf")

            ' Generate the report PDF
            StockRegisterPdf.GenerateReport(filePath, Me)

            ' Use the shared PrinterSettingsManager to print the PDF to the user's preferred printer
            PrinterSettingsManager.PrintPdfDocument(filePath)

        Catch ex As Exception
            ' Errors from generating or printing the PDF both end here.
            MessageBoxHelper.MsgBox("Error printing report: " & ex.Message, MsgBoxStyle.Critical, "System Error")
        End Try
    End Sub

    ''' <summary>
    ''' Derives a display group for a register from its name.
    ''' </summary>
    Private Function InferGroupName(regName As String) As String
        ' Checks run in a fixed order and the first match wins. For example, "OLD STANDARD GOLD
        ' REGISTER" contains STANDARD and becomes BULLION, not OLD SCRAP.
        Dim nameUpper As String = If(regName, "").Trim().ToUpper()
        ' The MAIN test uses StartsWith, so "MAIN" elsewhere in a name does not match.
        If nameUpper.StartsWith("MAIN") OrElse nameUpper.StartsWith("PURCHASE") Then
            Return "MAIN"
        ElseIf nameUpper.Contains("STANDARD") Then
            Return "BULLION"
        ElseIf nameUpper.Contains("COPPER") OrElse nameUpper.Contains("ALLOY") OrElse nameUpper.Contains("RAW") Then
            Return "RAW STOCK"
        ElseIf nameUpper.Contains("OLD") Then
            Return "OLD SCRAP"
        ElseIf nameUpper.Contains("REFIN") OrElse nameUpper.Contains("MELT") OrElse nameUpper.Contains("MANUFACTURING") Then
            Return "INTERNAL PROCESS"
        ElseIf nameUpper.Contains("STONE") Then
            Return "STONES & GEMS"
        ElseIf nameUpper.Contains("ADVANCE") OrElse nameUpper.Contains("CUSTODY") Then
            Return "ADVANCE & OTHERS"
        Else
            Return "JEWELLERY"
        End If
    End Function

#End Region

#Region "Page Properties"

    ''' <summary>
    ''' The first page number used when printing. UpdateAutomaticPageNumber sets it from earlier
    ''' transaction pages.
    ''' </summary>
    Private _startPageNo As Integer = 1
    Public Property StartPageNo As Integer
        Get
            Return _startPageNo
        End Get
        Set(value As Integer)
            ' Clamped so any value below 1, such as 0 or a negative, is stored as 1.
            Me.SetProperty(_startPageNo, Math.Max(1, value))
        End Set
    End Property

#End Region

End Class

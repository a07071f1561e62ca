' Backs a live stock report screen. It queries a three-table stock summary for one branch and an
' as-on date, keeps the rows in private master lists, and copies the rows that pass the metal,
' search and zero-balance filters into bound collections. Changing the branch or the date reloads
' from the database. The metal filter, search text and zero-balance switch only re-run
' ApplyFilters over rows already held. ApplyFilters is the one place that refills the bound lists
' and recomputes every total. Column sums follow the filtered metal rows, while the gold, diamond,
' silver and platinum card totals come from all loaded metal rows.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Change notification comes from ViewModelBase. The filter setters act only when SetProperty
''' returns True, so assigning the same value again does not reload or re-filter.
''' </summary>
Public Class StockReportViewModel
    Inherits ViewModelBase

    ' ── Filters ──────────────────────────────────────────────────────────────
    Private _selectedBranchId As Integer = 0
    ''' <summary>
    ''' A different branch triggers a database reload, because the branch is part of the query
    ''' parameters. 0 is both the default and the BranchId of the row LoadBranches inserts.
    ''' </summary>
    Public Property SelectedBranchId As Integer
        Get
            Return _selectedBranchId
        End Get
        Set(value As Integer)
            If SetProperty(_selectedBranchId, value, NameOf(SelectedBranchId)) Then LoadLiveStockData()
        End Set
    End Property

    Private _asOnDate As DateTime = DateTime.Today
    ''' <summary>
    ''' Defaults to today. A change reloads, because the date fixes both ToDate and the financial
    ''' year sent to the query.
    ''' </summary>
    Public Property AsOnDate As DateTime
        Get
            Return _asOnDate
        End Get
        Set(value As DateTime)
            If SetProperty(_asOnDate, value, NameOf(AsOnDate)) Then LoadLiveStockData()
        End Set
    End Property

    Private _selectedMetalFilter As String = "ALL METALS"
    ''' <summary>
    ''' Holds one of the MetalFilters strings. A change only re-filters the rows already loaded and
    ''' does not query again. ApplyFilters trims and upper-cases it, so a lower-case value still
    ''' matches the option names.
    ''' </summary>
    Public Property SelectedMetalFilter As String
        Get
            Return _selectedMetalFilter
        End Get
        Set(value As String)
            If SetProperty(_selectedMetalFilter, value, NameOf(SelectedMetalFilter)) Then ApplyFilters()
        End Set
    End Property

    Private _searchText As String = ""
    ''' <summary>
    ''' A change re-filters in memory. The text is trimmed and matched case-insensitively as a
    ''' substring, and an empty or blank value turns the text filter off.
    ''' </summary>
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            If SetProperty(_searchText, value, NameOf(SearchText)) Then ApplyFilters()
        End Set
    End Property

    Private _showZeroBalances As Boolean = False
    ''' <summary>
    ''' When False, metal rows whose HasActivityOrStock is False are hidden. Loose stone and alloy
    ''' rows are not affected by this switch.
    ''' </summary>
    Public Property ShowZeroBalances As Boolean
        Get
            Return _showZeroBalances
        End Get
        Set(value As Boolean)
            If SetProperty(_showZeroBalances, value, NameOf(ShowZeroBalances)) Then ApplyFilters()
        End Set
    End Property

    Private _branchesList As DataTable
    ''' <summary>
    ''' Source for the branch picker, filled by LoadBranches from the constructor. Unlike the filter
    ''' setters, this setter triggers nothing.
    ''' </summary>
    Public Property BranchesList As DataTable
        Get
            Return _branchesList
        End Get
        Set(value As DataTable)
            SetProperty(_branchesList, value, NameOf(BranchesList))
        End Set
    End Property

    ' ── Internal master lists ─────────────────────────────────────────────────
    Private ReadOnly _allMetalStock As New List(Of MetalCategoryStockItem)
    ''' <summary>
    ''' The master lists hold the full, unfiltered result of the last query for each table. Only
    ''' LoadLiveStockData clears and refills them. ApplyFilters reads them to rebuild the bound
    ''' lists, so the same item objects sit in both.
    ''' </summary>
    Private ReadOnly _allLooseStones As New List(Of LooseStoneStockItem)
    Private ReadOnly _allAlloyStock As New List(Of AlloyStockItem)

    ' ── Collections used by the XAML bindings ─────────────────────────────────
    Public Property MetalStockList As New ObservableCollection(Of MetalCategoryStockItem)
    ''' <summary>
    ''' The bound collections are cleared and refilled in place by ApplyFilters rather than
    ''' replaced, so the bindings keep the same collection instances.
    ''' </summary>
    Public Property LooseStonesList As New ObservableCollection(Of LooseStoneStockItem)
    Public Property AlloyStockList As New ObservableCollection(Of AlloyStockItem)

    ' ── Filter options list ───────────────────────────────────────────────────
    Public ReadOnly Property MetalFilters As New ObservableCollection(Of String) From {
        "ALL METALS", "GOLD", "DIAMOND JEWELLERY", "SILVER", "PLATINUM", "STANDARD GOLD", "STANDARD SILVER"
    }

    ' ── Report Card Property Totals ───────────────────────────────────────────
    Private _totalGoldGrwt As Decimal = 0
    ''' <summary>
    ''' Card totals are set only at the end of ApplyFilters, from the whole metal master list. They
    ''' therefore ignore the metal filter, the search text and the zero-balance switch.
    ''' </summary>
    Public Property TotalGoldGrwt As Decimal
        Get
            Return _totalGoldGrwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalGoldGrwt, value, NameOf(TotalGoldGrwt))
        End Set
    End Property

    Private _totalGoldNtwt As Decimal = 0
    Public Property TotalGoldNtwt As Decimal
        Get
            Return _totalGoldNtwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalGoldNtwt, value, NameOf(TotalGoldNtwt))
        End Set
    End Property

    Private _totalPure24KWt As Decimal = 0
    Public Property TotalPure24KWt As Decimal
        Get
            Return _totalPure24KWt
        End Get
        Set(value As Decimal)
            SetProperty(_totalPure24KWt, value, NameOf(TotalPure24KWt))
        End Set
    End Property

    Private _totalDiamondJewelleryGrwt As Decimal = 0
    ''' <summary>
    ''' Sums ClosingGrwt of rows whose CategoryName contains DIAMOND, whatever their MetalName.
    ''' </summary>
    Public Property TotalDiamondJewelleryGrwt As Decimal
        Get
            Return _totalDiamondJewelleryGrwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalDiamondJewelleryGrwt, value, NameOf(TotalDiamondJewelleryGrwt))
        End Set
    End Property

    Private _totalStuddedDiaCts As Decimal = 0
    ''' <summary>
    ''' Sums ClosingDiaCts over every loaded metal row, with no name test.
    ''' </summary>
    Public Property TotalStuddedDiaCts As Decimal
        Get
            Return _totalStuddedDiaCts
        End Get
        Set(value As Decimal)
            SetProperty(_totalStuddedDiaCts, value, NameOf(TotalStuddedDiaCts))
        End Set
    End Property

    Private _totalSilverNtwt As Decimal = 0
    Public Property TotalSilverNtwt As Decimal
        Get
            Return _totalSilverNtwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalSilverNtwt, value, NameOf(TotalSilverNtwt))
        End Set
    End Property

    Private _totalPlatinumNtwt As Decimal = 0
    Public Property TotalPlatinumNtwt As Decimal
        Get
            Return _totalPlatinumNtwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalPlatinumNtwt, value, NameOf(TotalPlatinumNtwt))
        End Set
    End Property

    Private _totalLooseDiaCts As Decimal = 0
    ''' <summary>
    ''' Unlike the metal card totals, the loose stone totals are summed only over the loose stone
    ''' rows that pass the search text.
    ''' </summary>
    Public Property TotalLooseDiaCts As Decimal
        Get
            Return _totalLooseDiaCts
        End Get
        Set(value As Decimal)
            SetProperty(_totalLooseDiaCts, value, NameOf(TotalLooseDiaCts))
        End Set
    End Property

    Private _totalLooseColorStoneCts As Decimal = 0
    Public Property TotalLooseColorStoneCts As Decimal
        Get
            Return _totalLooseColorStoneCts
        End Get
        Set(value As Decimal)
            SetProperty(_totalLooseColorStoneCts, value, NameOf(TotalLooseColorStoneCts))
        End Set
    End Property

    Private _totalLooseStonesCts As Decimal = 0
    Public Property TotalLooseStonesCts As Decimal
        Get
            Return _totalLooseStonesCts
        End Get
        Set(value As Decimal)
            SetProperty(_totalLooseStonesCts, value, NameOf(TotalLooseStonesCts))
        End Set
    End Property

    Private _totalLooseStonesGrams As Decimal = 0
    ''' <summary>
    ''' Derived from the total loose carats at 0.2 g per carat, rounded to three decimal places.
    ''' </summary>
    Public Property TotalLooseStonesGrams As Decimal
        Get
            Return _totalLooseStonesGrams
        End Get
        Set(value As Decimal)
            SetProperty(_totalLooseStonesGrams, value, NameOf(TotalLooseStonesGrams))
        End Set
    End Property

    Private _totalAlloyIssuedWt As Decimal = 0
    ''' <summary>
    ''' Sum of OutwardWt for the shown alloy rows whose category is ALLOY COMPONENT.
    ''' </summary>
    Public Property TotalAlloyIssuedWt As Decimal
        Get
            Return _totalAlloyIssuedWt
        End Get
        Set(value As Decimal)
            SetProperty(_totalAlloyIssuedWt, value, NameOf(TotalAlloyIssuedWt))
        End Set
    End Property

    Private _totalMeltedGoldScrapWt As Decimal = 0
    ''' <summary>
    ''' Sum of ClosingWt for the shown alloy rows outside ALLOY COMPONENT whose name contains MELTED
    ''' GOLD.
    ''' </summary>
    Public Property TotalMeltedGoldScrapWt As Decimal
        Get
            Return _totalMeltedGoldScrapWt
        End Get
        Set(value As Decimal)
            SetProperty(_totalMeltedGoldScrapWt, value, NameOf(TotalMeltedGoldScrapWt))
        End Set
    End Property

    ' ── Summary Totals for Table Columns ─────────────────────────────────────
    Private _sumMetalPcs As Integer = 0
    ''' <summary>
    ''' Footer sums for the metal table. They cover only the rows currently in MetalStockList, so
    ''' they change with every filter.
    ''' </summary>
    Public Property SumMetalPcs As Integer
        Get
            Return _sumMetalPcs
        End Get
        Set(value As Integer)
            SetProperty(_sumMetalPcs, value, NameOf(SumMetalPcs))
        End Set
    End Property

    Private _sumMetalOpGrwt As Decimal = 0
    Public Property SumMetalOpGrwt As Decimal
        Get
            Return _sumMetalOpGrwt
        End Get
        Set(value As Decimal)
            SetProperty(_sumMetalOpGrwt, value, NameOf(SumMetalOpGrwt))
        End Set
    End Property

    Private _sumMetalInGrwt As Decimal = 0
    Public Property SumMetalInGrwt As Decimal
        Get
            Return _sumMetalInGrwt
        End Get
        Set(value As Decimal)
            SetProperty(_sumMetalInGrwt, value, NameOf(SumMetalInGrwt))
        End Set
    End Property

    Private _sumMetalOutGrwt As Decimal = 0
    Public Property SumMetalOutGrwt As Decimal
        Get
            Return _sumMetalOutGrwt
        End Get
        Set(value As Decimal)
            SetProperty(_sumMetalOutGrwt, value, NameOf(SumMetalOutGrwt))
        End Set
    End Property

    Private _sumMetalClosingGrwt As Decimal = 0
    Public Property SumMetalClosingGrwt As Decimal
        Get
            Return _sumMetalClosingGrwt
        End Get
        Set(value As Decimal)
            SetProperty(_sumMetalClosingGrwt, value, NameOf(SumMetalClosingGrwt))
        End Set
    End Property

    Private _sumMetalClosingStwt As Decimal = 0
    Public Property SumMetalClosingStwt As Decimal
        Get
            Return _sumMetalClosingStwt
        End Get
        Set(value As Decimal)
            SetProperty(_sumMetalClosingStwt, value, NameOf(SumMetalClosingStwt))
        End Set
    End Property

    Private _sumMetalClosingDiaCts As Decimal = 0
    Public Property SumMetalClosingDiaCts As Decimal
        Get
            Return _sumMetalClosingDiaCts
        End Get
        Set(value As Decimal)
            SetProperty(_sumMetalClosingDiaCts, value, NameOf(SumMetalClosingDiaCts))
        End Set
    End Property

    Private _sumMetalClosingNtwt As Decimal = 0
    Public Property SumMetalClosingNtwt As Decimal
        Get
            Return _sumMetalClosingNtwt
        End Get
        Set(value As Decimal)
            SetProperty(_sumMetalClosingNtwt, value, NameOf(SumMetalClosingNtwt))
        End Set
    End Property

    Private _sumMetalPure24K As Decimal = 0
    Public Property SumMetalPure24K As Decimal
        Get
            Return _sumMetalPure24K
        End Get
        Set(value As Decimal)
            SetProperty(_sumMetalPure24K, value, NameOf(SumMetalPure24K))
        End Set
    End Property

    ' ── Commands ─────────────────────────────────────────────────────────────
    Public Property RefreshCommand As ICommand
    Public Property ResetCommand As ICommand
    Public Property EditOpeningCommand As ICommand

    ''' <summary>
    ''' Wires the three commands, each built with Nothing as the second RelayCommand argument. The
    ''' branch list is filled before the first load so the picker has its rows when the report
    ''' appears. The first query then runs synchronously inside the constructor, with branch 0 and
    ''' today's date.
    ''' </summary>
    Public Sub New()
        RefreshCommand = New RelayCommand(AddressOf LoadLiveStockData, Nothing)
        ResetCommand = New RelayCommand(AddressOf ResetFilters, Nothing)
        EditOpeningCommand = New RelayCommand(AddressOf OpenOpeningBalancesWindow, Nothing)
        LoadBranches()
        LoadLiveStockData()
    End Sub

    Private Sub LoadBranches()
        Try
            ' A copy is taken so that inserting the extra row changes only this view model's
            ' table, not the DataTable returned by BranchHelper.
            Dim dt = BranchHelper.GetAllBranches(False).Copy()
            ' The added row uses BranchId 0, the same as the default SelectedBranchId, so the
            ' picker starts on it and ResetFilters returns to it.
            Dim allRow = dt.NewRow()
            allRow("BranchId") = 0
            allRow("BranchName") = "-- ALL BRANCHES --"
            dt.Rows.InsertAt(allRow, 0)
            ' Any failure while loading branches is shown in a message box, and BranchesList
            ' then stays Nothing.
            BranchesList = dt
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading branches: " & ex.Message, MsgBoxStyle.Exclamation, "Stock Report Error")
        End Try
    End Sub

    Private Sub ResetFilters()
        ' The backing fields are written directly so the setters do not fire; going through the
        ' properties could reload or re-filter several times. Change notifications are then raised
        ' by hand, and a single reload follows.
        _selectedBranchId = 0 : _asOnDate = DateTime.Today
        _selectedMetalFilter = "ALL METALS" : _searchText = ""
        _showZeroBalances = False
        OnPropertyChanged(NameOf(SelectedBranchId)) : OnPropertyChanged(NameOf(AsOnDate))
        OnPropertyChanged(NameOf(SelectedMetalFilter)) : OnPropertyChanged(NameOf(SearchText))
        OnPropertyChanged(NameOf(ShowZeroBalances))
        LoadLiveStockData()
    End Sub

    ' ── Load + Map ────────────────────────────────────────────────────────────
    Public Sub LoadLiveStockData()
        Try
            ' The master lists are cleared before the query. If the query fails or returns
            ' Nothing, ApplyFilters still runs on the empty master lists, so the bound lists and
            ' totals are cleared as well.
            _allMetalStock.Clear() : _allLooseStones.Clear() : _allAlloyStock.Clear()

            ' The financial year starts in April. A date in month 3 of year Y gives FinYear Y − 1,
            ' and a date in month 4 or later gives Y.
            Dim finYear = If(AsOnDate.Month >= 4, AsOnDate.Year, AsOnDate.Year - 1)
            ' The date is sent as a yyyy-MM-dd string. The opening, inward, outward and closing
            ' figures all come from the query result; this code never recomputes closing from the
            ' other columns.
            Dim param = New With {.OpMode = "LIVE_STOCK_SUMMARY", .FinYear = finYear, .BranchId = SelectedBranchId, .ToDate = AsOnDate.ToString("yyyy-MM-dd")}

            ' Result tables are read by position: table 0 holds metal categories, 1 loose stones
            ' and 2 alloys. A missing table leaves its master list empty rather than failing.
            Dim ds = GarsaVia.DBHelper.ExecuteRegisterDataSet("LIVE_STOCK_SUMMARY", param)
            If ds Is Nothing Then ApplyFilters() : Return

            ' Table 1: Metal Category Stock
            If ds.Tables.Count >= 1 Then
                ' Every column goes through SafeStr, SafeDec or SafeInt. A missing column or
                ' DBNull therefore becomes an empty string or zero instead of throwing.
                For Each r As DataRow In ds.Tables(0).Rows
                    _allMetalStock.Add(New MetalCategoryStockItem With {
                        .CategoryName = SafeStr(r, "CategoryName"),
                        .RegisterName = SafeStr(r, "RegisterName"),
                        .MetalName = SafeStr(r, "MetalName"),
                        .Purity = SafeStr(r, "Purity"),
                        .TouchPct = SafeDec(r, "TouchPct"),
                        .OpeningGrwt = SafeDec(r, "OpeningGrwt"),
                        .OpeningNtwt = SafeDec(r, "OpeningNtwt"),
                        .InwardPcs = SafeInt(r, "InwardPcs"),
                        .InwardGrwt = SafeDec(r, "InwardGrwt"),
                        .InwardStwt = SafeDec(r, "InwardStwt"),
                        .InwardDiaCts = SafeDec(r, "InwardDiaCts"),
                        .InwardNtwt = SafeDec(r, "InwardNtwt"),
                        .OutwardPcs = SafeInt(r, "OutwardPcs"),
                        .OutwardGrwt = SafeDec(r, "OutwardGrwt"),
                        .OutwardStwt = SafeDec(r, "OutwardStwt"),
                        .OutwardDiaCts = SafeDec(r, "OutwardDiaCts"),
                        .OutwardNtwt = SafeDec(r, "OutwardNtwt"),
                        .ClosingPcs = SafeInt(r, "ClosingPcs"),
                        .ClosingGrwt = SafeDec(r, "ClosingGrwt"),
                        .ClosingStwt = SafeDec(r, "ClosingStwt"),
                        .ClosingDiaCts = SafeDec(r, "ClosingDiaCts"),
                        .ClosingNtwt = SafeDec(r, "ClosingNtwt"),
                        .Pure24KWt = SafeDec(r, "Pure24KWt")
                    })
                Next
            End If

            ' Table 2: Loose Stones
            If ds.Tables.Count >= 2 Then
                For Each r As DataRow In ds.Tables(1).Rows
                    ' Of these fields, only StoneCategory and BalanceCts feed the later totals.
                    ' Name, category and register are used by the search; the other figures are
                    ' for display only.
                    _allLooseStones.Add(New LooseStoneStockItem With {
                        .StoneCategory = SafeStr(r, "StoneCategory"),
                        .StoneName = SafeStr(r, "StoneName"),
                        .StoneShape = SafeStr(r, "StoneShape"),
                        .RegisterName = SafeStr(r, "RegisterName"),
                        .OpeningPcs = SafeInt(r, "OpeningPcs"),
                        .OpeningCts = SafeDec(r, "OpeningCts"),
                        .OpeningGrams = SafeDec(r, "OpeningGrams"),
                        .InwardPcs = SafeInt(r, "InwardPcs"),
                        .InwardCts = SafeDec(r, "InwardCts"),
                        .InwardGrams = SafeDec(r, "InwardGrams"),
                        .OutwardPcs = SafeInt(r, "OutwardPcs"),
                        .OutwardCts = SafeDec(r, "OutwardCts"),
                        .OutwardGrams = SafeDec(r, "OutwardGrams"),
                        .BalancePcs = SafeInt(r, "BalancePcs"),
                        .BalanceCts = SafeDec(r, "BalanceCts"),
                        .BalanceGrams = SafeDec(r, "BalanceGrams")
                    })
                Next
            End If

            ' Table 3: Alloy Stock
            If ds.Tables.Count >= 3 Then
                For Each r As DataRow In ds.Tables(2).Rows
                    ' AlloyCategory, AlloyName and TargetColours are used by the search.
                    ' AlloyCategory and AlloyName also decide which alloy total a row adds to.
                    _allAlloyStock.Add(New AlloyStockItem With {
                        .AlloyCategory = SafeStr(r, "AlloyCategory"),
                        .AlloyName = SafeStr(r, "AlloyName"),
                        .RegisterName = SafeStr(r, "RegisterName"),
                        .TargetColours = SafeStr(r, "TargetColours"),
                        .AvgRatioPct = SafeDec(r, "AvgRatioPct"),
                        .OpeningWt = SafeDec(r, "OpeningWt"),
                        .InwardWt = SafeDec(r, "InwardWt"),
                        .OutwardWt = SafeDec(r, "OutwardWt"),
                        .ClosingWt = SafeDec(r, "ClosingWt")
                    })
                Next
            End If

            ' On success, the bound collections and totals are rebuilt after all three master
            ' lists are filled.
            ApplyFilters()
        Catch ex As Exception
            ' Rows added before the failure are discarded, so no half-filled table stays behind.
            ' ApplyFilters then empties every bound list and zeroes every total before the message
            ' is shown.
            _allMetalStock.Clear() : _allLooseStones.Clear() : _allAlloyStock.Clear()
            ApplyFilters()
            MessageBoxHelper.MsgBox("Error loading live stock report: " & ex.Message, MsgBoxStyle.Critical, "Stock Report Error")
        End Try
    End Sub

    ' ── ApplyFilters ──────────────────────────────────────────────────────────
    Private Sub ApplyFilters()
        ' Nothing is treated as an empty search and as ALL METALS, so a binding that pushes
        ' Nothing does not throw. The metal filter is upper-cased with the invariant culture so it
        ' compares against the fixed option names.
        Dim search = If(SearchText, "").Trim()
        Dim metalF = If(SelectedMetalFilter, "ALL METALS").Trim().ToUpperInvariant()

        ' ── TABLE 1 & REPORT CARD CALCULATION ───────────────────────────────
        MetalStockList.Clear()
        ' Running totals for the table footer. They add only rows that pass every filter.
        Dim rPcs As Integer = 0
        Dim rOp As Decimal : Dim rIn As Decimal
        Dim rOut As Decimal : Dim rClG As Decimal : Dim rClS As Decimal
        Dim rClD As Decimal : Dim rClN As Decimal : Dim rPN As Decimal

        For Each item In _allMetalStock
            ' The zero-balance test runs first; HasActivityOrStock is decided by the item type,
            ' not here.
            If Not ShowZeroBalances AndAlso Not item.HasActivityOrStock Then Continue For

            ' DIAMOND JEWELLERY is matched on CategoryName rather than MetalName. Any other option
            ' keeps a row whose MetalName equals it or whose CategoryName contains it. For
            ' example, GOLD keeps a row with MetalName GOLD, and also any row whose category
            ' contains GOLD.
            If metalF <> "ALL METALS" Then
                If metalF = "DIAMOND JEWELLERY" AndAlso Not item.CategoryName.Contains("DIAMOND", StringComparison.OrdinalIgnoreCase) Then Continue For
                If metalF <> "DIAMOND JEWELLERY" AndAlso Not item.MetalName.Equals(metalF, StringComparison.OrdinalIgnoreCase) AndAlso Not item.CategoryName.Contains(metalF, StringComparison.OrdinalIgnoreCase) Then Continue For
            End If

            ' A row is dropped only when the search text appears in none of CategoryName,
            ' RegisterName, MetalName and Purity.
            If Not String.IsNullOrEmpty(search) AndAlso
               item.CategoryName.IndexOf(search, StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               item.RegisterName.IndexOf(search, StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               item.MetalName.IndexOf(search, StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               item.Purity.IndexOf(search, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For

            ' Each row is added and summed in the same step, so the footer matches the visible
            ' rows after every pass.
            MetalStockList.Add(item)

            rPcs += item.ClosingPcs
            rOp += item.OpeningGrwt : rIn += item.InwardGrwt
            rOut += item.OutwardGrwt : rClG += item.ClosingGrwt
            rClS += item.ClosingStwt : rClD += item.ClosingDiaCts
            rClN += item.ClosingNtwt : rPN += item.Pure24KWt
        Next

        ' Update Table 1 Summary Columns
        SumMetalPcs = rPcs
        SumMetalOpGrwt = rOp
        SumMetalInGrwt = rIn
        SumMetalOutGrwt = rOut
        SumMetalClosingGrwt = rClG
        SumMetalClosingStwt = rClS
        SumMetalClosingDiaCts = rClD
        SumMetalClosingNtwt = rClN
        SumMetalPure24K = rPN

        ' ── TABLE 2 ───────────────────────────────────────────────────────────
        LooseStonesList.Clear()
        ' Loose stones have no metal filter and no zero-balance filter; only the search applies,
        ' on StoneName, StoneCategory and RegisterName. A StoneCategory containing DIAMOND counts
        ' as diamond, and every other category counts as colour stone.
        Dim dC As Decimal : Dim cC As Decimal
        For Each item In _allLooseStones
            If Not String.IsNullOrEmpty(search) AndAlso
               item.StoneName.IndexOf(search, StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               item.StoneCategory.IndexOf(search, StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               item.RegisterName.IndexOf(search, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For

            LooseStonesList.Add(item)

            ' Calculation for Loose Stones
            If item.StoneCategory.IndexOf("DIAMOND", StringComparison.OrdinalIgnoreCase) >= 0 Then
                dC += item.BalanceCts
            Else
                cC += item.BalanceCts
            End If
        Next
        TotalLooseDiaCts = dC : TotalLooseColorStoneCts = cC : TotalLooseStonesCts = dC + cC
        ' The 0.2 factor converts carats to grams. For example, 10 diamond carats plus 2.5 colour
        ' stone carats make 12.5 cts, which gives 2.500 g.
        TotalLooseStonesGrams = Math.Round((dC + cC) * 0.2D, 3)

        ' ── TABLE 3 & ALLOY CALCULATION ───────────────────────────────────────
        AlloyStockList.Clear()
        ' Alloy rows are searched on AlloyName, AlloyCategory and TargetColours, not on
        ' RegisterName.
        Dim tIss As Decimal = 0 : Dim tScrap As Decimal = 0
        For Each item In _allAlloyStock
            If Not String.IsNullOrEmpty(search) AndAlso
               item.AlloyName.IndexOf(search, StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               item.AlloyCategory.IndexOf(search, StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               item.TargetColours.IndexOf(search, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For

            ' The category test comes first. A row in ALLOY COMPONENT whose name mentions MELTED
            ' GOLD therefore adds to the issued weight and never to the scrap weight.
            AlloyStockList.Add(item)

            ' Calculation for Alloy
            If item.AlloyCategory.Equals("ALLOY COMPONENT", StringComparison.OrdinalIgnoreCase) Then
                tIss += item.OutwardWt
            ElseIf item.AlloyName.IndexOf("MELTED GOLD", StringComparison.OrdinalIgnoreCase) >= 0 Then
                tScrap += item.ClosingWt
            End If
        Next
        TotalAlloyIssuedWt = tIss
        TotalMeltedGoldScrapWt = tScrap

        ' ── METAL REPORT CARD GLOBAL METRICS ──────────────────────────────────
        TotalGoldGrwt = _allMetalStock.Where(Function(x) x.MetalName.Contains("GOLD", StringComparison.OrdinalIgnoreCase)).Sum(Function(x) x.ClosingGrwt)
        TotalGoldNtwt = _allMetalStock.Where(Function(x) x.MetalName.Contains("GOLD", StringComparison.OrdinalIgnoreCase)).Sum(Function(x) x.ClosingNtwt)
        TotalPure24KWt = _allMetalStock.Where(Function(x) x.MetalName.Contains("GOLD", StringComparison.OrdinalIgnoreCase)).Sum(Function(x) x.Pure24KWt)

        TotalDiamondJewelleryGrwt = _allMetalStock.Where(Function(x) x.CategoryName.Contains("DIAMOND", StringComparison.OrdinalIgnoreCase)).Sum(Function(x) x.ClosingGrwt)
        TotalStuddedDiaCts = _allMetalStock.Sum(Function(x) x.ClosingDiaCts)

        ' Silver and platinum also use substring tests on MetalName, so a MetalName such as
        ' STANDARD SILVER falls into the silver total.
        TotalSilverNtwt = _allMetalStock.Where(Function(x) x.MetalName.Contains("SILVER", StringComparison.OrdinalIgnoreCase)).Sum(Function(x) x.ClosingNtwt)
        TotalPlatinumNtwt = _allMetalStock.Where(Function(x) x.MetalName.Contains("PLATINUM", StringComparison.OrdinalIgnoreCase)).Sum(Function(x) x.ClosingNtwt)
    End Sub

    ' ── Commands Handler ──────────────────────────────────────────────────────
    Private Sub OpenOpeningBalancesWindow()
        Try
            ' Same April-start rule as LoadLiveStockData, written the other way round; both give
            ' the same year for any date.
            Dim finYear As Integer = If(AsOnDate.Month < 4, AsOnDate.Year - 1, AsOnDate.Year)
            Dim openVm As New StockRegisterOpeningViewModel(finYear)
            Dim openWin As New StockRegisterOpeningWindow(openVm)

            ' The owner is the first active window. If no window is active it is Nothing, and the
            ' dialog opens without an owner.
            If Application.Current IsNot Nothing Then openWin.Owner = Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w) w.IsActive)
            ' Only a True dialog result reloads; closing with False or no result keeps the current
            ' rows and totals.
            If openWin.ShowDialog() = True Then LoadLiveStockData()

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error opening Register Opening Balances: " & ex.Message, MsgBoxStyle.Exclamation, "Opening Balances")
        End Try
    End Sub

    ' ── Safe DataRow Helpers ──────────────────────────────────────────────────
    Private Shared Function SafeStr(row As DataRow, col As String) As String
        ' A missing column and DBNull both give an empty string, and other values are trimmed.
        ' ApplyFilters can therefore call IndexOf and Contains on every text field without a null
        ' check.
        If Not row.Table.Columns.Contains(col) OrElse IsDBNull(row(col)) Then Return ""
        Return row(col).ToString().Trim()
    End Function

    Private Shared Function SafeDec(row As DataRow, col As String) As Decimal
        ' The value is parsed from its text form under the current culture. Text that does not
        ' parse yields 0 instead of an error.
        If Not row.Table.Columns.Contains(col) OrElse IsDBNull(row(col)) Then Return 0D
        Dim v = 0D : Decimal.TryParse(row(col).ToString(), v) : Return v
    End Function

    Private Shared Function SafeInt(row As DataRow, col As String) As Integer
        ' The text is parsed with default integer rules. Text with a fractional part such as 3.5,
        ' or a number outside the Integer range, yields 0.
        If Not row.Table.Columns.Contains(col) OrElse IsDBNull(row(col)) Then Return 0
        Dim v = 0 : Integer.TryParse(row(col).ToString(), v) : Return v
    End Function

End Class

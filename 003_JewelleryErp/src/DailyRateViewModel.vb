' Keeps the daily board-rate screen: it reads metal and purity rates from the database into three
' editable lists, saves them back, and sets them beside rates published by AKGSMA, which a shared
' background service fetches. LoadData turns a two-table data set into the lists and computes the
' 99.9 and 99.99 standard gold rates from the 99.5 base, and SaveDailyRatesCore flattens the lists
' into one SAVE_RATES call before refreshing DataCache. Published rates reach AkgsmaRates, keyed
' by metal type and purity, from three sources: a database snapshot, the service's cached or fresh
' result, and its RatesUpdated event. Each is moved onto the UI thread when an application
' dispatcher exists. Successful updates end in SyncErpRatesToAkgsmaRows, which copies the matching
' ERP rate onto each published row, so the ERP lists must be loaded first, as the constructor
' does.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Windows
Imports JewelleryErp.Services
Imports GarsaVia

''' <summary>
''' Every status property below stores its value through SetProperty from ViewModelBase. The three
''' item lists are cleared and rebuilt by each LoadData, while AkgsmaRates rows are only added or
''' updated in place and are not removed anywhere in this class.
''' </summary>
Public Class DailyRateViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' LoadData adds three rows here in a fixed order: the editable 99.5 base rate, then the 99.9
    ''' and 99.99 rates computed from it, which the base row's OnRateChangedAction keeps in step
    ''' when the base changes.
    ''' </summary>
    Public Property StandardGoldItems As New ObservableCollection(Of DynamicRateItemViewModel)
    ''' <summary>
    ''' Holds gold purities with a karat below 90, highest karat first; SyncErpRatesToAkgsmaRows and
    ''' ConfirmAndApplyAkgsmaRates look up the 22 and 18 karat rates in this list.
    ''' </summary>
    Public Property GoldPurityItems As New ObservableCollection(Of DynamicRateItemViewModel)
    ''' <summary>
    ''' Filled in order with standard silver, silver and platinum, each taken from its first purity
    ''' row or else its metal row, then with the remaining metals as one row each or one row per
    ''' purity.
    ''' </summary>
    Public Property OtherMetalItems As New ObservableCollection(Of DynamicRateItemViewModel)

    ' UI Status Properties
    Private _currentDateString As String = ""
    ''' <summary>
    ''' Set once in the constructor to the long local date, and reused by LoadInitialFromDb as the
    ''' published date text when a stored rate has no PublishedDateTime.
    ''' </summary>
    Public Property CurrentDateString As String
        Get
            Return _currentDateString
        End Get
        Set(value As String)
            SetProperty(_currentDateString, value)
        End Set
    End Property
    Private _statusMessage As String = ""
    ''' <summary>
    ''' Written by LoadData when loading fails and by SaveDailyRates; IsSuccess is set with it,
    ''' false for errors and true only after a successful save.
    ''' </summary>
    Public Property StatusMessage As String
        Get
            Return _statusMessage
        End Get
        Set(value As String)
            SetProperty(_statusMessage, value)
        End Set
    End Property
    Private _isSuccess As Boolean = False
    Public Property IsSuccess As Boolean
        Get
            Return _isSuccess
        End Get
        Set(value As Boolean)
            SetProperty(_isSuccess, value)
        End Set
    End Property
    Private _stdGoldMetalId As Integer = 0

    ' Commands
    Public Property SaveCommand As RelayCommand
    Public Property CloseCommand As RelayCommand
    ''' <summary>
    ''' Reruns LoadData, which clears and rebuilds every list from the database, so rate edits not
    ''' yet saved are replaced by the stored values.
    ''' </summary>
    Public Property RefreshCommand As RelayCommand

    ' AKGSMA Live Web Sync
    Public Property AkgsmaRates As New ObservableCollection(Of AkgsmaRateRowViewModel)

    Private _isFetchingAkgsma As Boolean = False
    ''' <summary>
    ''' True while LoadAkgsmaRatesAsync runs; its Finally block sets it back to False even when the
    ''' fetch throws.
    ''' </summary>
    Public Property IsFetchingAkgsma As Boolean
        Get
            Return _isFetchingAkgsma
        End Get
        Set(value As Boolean)
            SetProperty(_isFetchingAkgsma, value)
        End Set
    End Property

    Private _akgsmaStatusMessage As String = "Checking AKGSMA website..."
    ''' <summary>
    ''' Shows this starting text until the first fetch result, success or failure, replaces it.
    ''' </summary>
    Public Property AkgsmaStatusMessage As String
        Get
            Return _akgsmaStatusMessage
        End Get
        Set(value As String)
            SetProperty(_akgsmaStatusMessage, value)
        End Set
    End Property

    Private _isAkgsmaLive As Boolean = False
    ''' <summary>
    ''' Turns True after a successful fetch or when the stored header has a last successful fetch
    ''' time; it goes back to False only when LoadAkgsmaRatesAsync catches an exception while
    ''' AkgsmaRates is empty.
    ''' </summary>
    Public Property IsAkgsmaLive As Boolean
        Get
            Return _isAkgsmaLive
        End Get
        Set(value As Boolean)
            SetProperty(_isAkgsmaLive, value)
        End Set
    End Property

    Private _publishedDateString As String = ""
    ''' <summary>
    ''' Taken from the fetch result's published date text, or today's date as dd/MM/yyyy when that
    ''' text is blank, and copied onto every row the result touches.
    ''' </summary>
    Public Property PublishedDateString As String
        Get
            Return _publishedDateString
        End Get
        Set(value As String)
            SetProperty(_publishedDateString, value)
        End Set
    End Property

    Private _lastFetchTimeText As String = "Checking..."
    ''' <summary>
    ''' Reads "Live • Fetched " followed by a dd/MM/yyyy hh:mm tt time, taken from either the fetch
    ''' result or the stored last successful fetch.
    ''' </summary>
    Public Property LastFetchTimeText As String
        Get
            Return _lastFetchTimeText
        End Get
        Set(value As String)
            SetProperty(_lastFetchTimeText, value)
        End Set
    End Property

    Private _hasUnconfirmedChanges As Boolean = False
    ''' <summary>
    ''' Recomputed at the end of every SyncErpRatesToAkgsmaRows call: True while any published row's
    ''' DifferenceType is anything other than SYNCED.
    ''' </summary>
    Public Property HasUnconfirmedChanges As Boolean
        Get
            Return _hasUnconfirmedChanges
        End Get
        Set(value As Boolean)
            SetProperty(_hasUnconfirmedChanges, value)
        End Set
    End Property

    ''' <summary>
    ''' Passes True so LoadAkgsmaRatesAsync asks the service to fetch again instead of reusing its
    ''' cached LastResult.
    ''' </summary>
    Public Property RefreshAkgsmaCommand As RelayCommand
    ''' <summary>
    ''' Changes nothing unless the user answers Yes in the confirmation box that
    ''' ConfirmAndApplyAkgsmaRates builds.
    ''' </summary>
    Public Property ConfirmAndApplyAkgsmaCommand As RelayCommand

    ' The view model currently attached to the service's RatesUpdated event.
    Private Shared _activeRatesListener As DailyRateViewModel

    ''' <summary>
    ''' The order matters. The listener is attached before monitoring starts, so an event raised as
    ''' soon as monitoring begins already has a handler. The ERP lists are loaded before any
    ''' published rows, so each sync has ERP rates to compare. The stored snapshot is shown before
    ''' any service result arrives.
    ''' </summary>
    Public Sub New()
        CurrentDateString = DateTime.Now.ToString("dddd, dd MMMM yyyy")
        SaveCommand = New RelayCommand(AddressOf SaveDailyRates, Nothing)
        CloseCommand = New RelayCommand(AddressOf ClosePage, Nothing)
        RefreshCommand = New RelayCommand(AddressOf LoadData, Nothing)
        ' LoadAkgsmaRatesAsync is an Async Sub, so the command starts it and returns without
        ' waiting; the method's own Try blocks report any failure.
        RefreshAkgsmaCommand = New RelayCommand(Sub() LoadAkgsmaRatesAsync(True), Nothing)
        ConfirmAndApplyAkgsmaCommand = New RelayCommand(AddressOf ConfirmAndApplyAkgsmaRates, Nothing)

        ' Listen to updates from central monitoring service; only the shown screen stays attached
        AttachRatesListener()

        ' Start central background monitoring
        AkgsmaRateService.Instance.StartBackgroundMonitoring(5)

        LoadData()
        LoadInitialFromDb()
        ' False lets the service's LastResult be reused when one exists, so opening the screen
        ' then starts no fetch of its own.
        LoadAkgsmaRatesAsync(False)
    End Sub

    ''' <summary>
    ''' Rebuilds the three item lists from one SELECT data set. Standard gold is found first by
    ''' name, then its rate and purity ids are taken from purity rows; gold purities are filtered
    ''' and sorted next, and the other metals are added last. Any rate that is missing or does not
    ''' parse becomes 0.
    ''' </summary>
    Public Sub LoadData()
        ' Any exception from here on ends the load with an error status, for example Convert.ToInt32 on a null
        ' MetalId or PurityId. The lists keep whatever was added before it, and
        ' SyncErpRatesToAkgsmaRows still runs afterwards.
        Try
            ' Clearing first makes each call replace the lists rather than append to them.
            StandardGoldItems.Clear()
            GoldPurityItems.Clear()
            OtherMetalItems.Clear()

            Dim dtMetal As DataTable = Nothing
            Dim dtPurity As DataTable = Nothing
            ' The inner Try only rethrows, so a query failure goes straight to the outer Catch
            ' with all three lists still empty.
            Try
                ' Table 0 holds metals and table 1 purities. An empty query leaves both
                ' Nothing, so only the three standard gold rows are shown, all at rate 0 with id
                ' 0. A failed query ends the load with the lists empty.
                Dim ds = DBHelper.ExecuteRateDataSet("SELECT", Nothing)
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then dtMetal = ds.Tables(0)
                    If ds.Tables.Count > 1 Then dtPurity = ds.Tables(1)
                End If
            Catch
                Throw
            End Try

            ' Collect metal IDs that have explicit purity entries
            Dim metalIdsWithPurity As New HashSet(Of Integer)
            ' These ids decide in step 3d whether a remaining metal is listed per purity or as a
            ' single metal row.
            If dtPurity IsNot Nothing Then
                For Each pr As DataRow In dtPurity.Rows
                    If pr.Table.Columns.Contains("MetalId") AndAlso Not IsDBNull(pr("MetalId")) Then
                        metalIdsWithPurity.Add(Convert.ToInt32(pr("MetalId")))
                    End If
                Next
            End If

            ' 1. Get Standard Gold Base Rate
            Dim stdGoldBaseRate As Decimal = 0
            ' These defaults apply when no metal row matches: id 0, the name STANDARD GOLD and
            ' rate 0. The purity ids stay 0 unless a purity row below supplies them.
            Dim stdGoldMetalId As Integer = 0
            Dim stdGoldName As String = "STANDARD GOLD"
            Dim stdGoldPurityId99_5 As Integer = 0
            Dim stdGoldPurityId999 As Integer = 0
            Dim stdGoldPurityId9999 As Integer = 0

            If dtMetal IsNot Nothing Then
                For Each r As DataRow In dtMetal.Rows
                    Dim mName As String = If(IsDBNull(r("MetalName")), "", r("MetalName").ToString().Trim().ToUpper())
                    ' Names are trimmed and upper-cased first, so "Standard Gold 24" or " std gold
                    ' " both match; only the first matching metal row is used.
                    If mName.Contains("STANDARD GOLD") OrElse mName = "STD GOLD" Then
                        stdGoldMetalId = Convert.ToInt32(r("MetalId"))
                        _stdGoldMetalId = stdGoldMetalId
                        stdGoldName = r("MetalName").ToString()
                        If r.Table.Columns.Contains("BaseRate") AndAlso Not IsDBNull(r("BaseRate")) Then
                            ' A BaseRate that does not parse sets the base rate to 0, because
                            ' TryParse writes 0 to its output on failure.
                            Decimal.TryParse(r("BaseRate").ToString(), stdGoldBaseRate)
                        End If
                        Exit For
                    End If
                Next
            End If

            If dtPurity IsNot Nothing Then
                For Each r As DataRow In dtPurity.Rows
                    Dim rMetalName As String = If(r.Table.Columns.Contains("MetalName") AndAlso Not IsDBNull(r("MetalName")), r("MetalName").ToString().Trim().ToUpper(), "")
                    Dim rMetalId As Integer = If(r.Table.Columns.Contains("MetalId") AndAlso Not IsDBNull(r("MetalId")), Convert.ToInt32(r("MetalId")), 0)

                    Dim rKarat As Decimal = 0
                    If r.Table.Columns.Contains("Karat") AndAlso Not IsDBNull(r("Karat")) Then
                        Decimal.TryParse(r("Karat").ToString(), rKarat)
                    End If

                    Dim viewPurityId As Integer = Convert.ToInt32(r("PurityId"))
                    Dim pRate As Decimal = 0
                    If r.Table.Columns.Contains("Rate") AndAlso Not IsDBNull(r("Rate")) Then
                        Decimal.TryParse(r("Rate").ToString(), pRate)
                    End If

                    ' A purity row belongs to standard gold by metal id or by the same name test
                    ' as above. While no standard gold metal was found the id is 0, so rows whose
                    ' MetalId is null also pass.
                    If rMetalId = stdGoldMetalId OrElse rMetalName.Contains("STANDARD GOLD") OrElse rMetalName = "STD GOLD" Then
                        ' The 99.5 band takes karats within 0.1, so 99.42 matches and 99.6 does
                        ' not. The 99.9 and 99.99 bands take karats within 0.05, and the ElseIf
                        ' order gives 99.9 any value in their overlap, such as 99.945.
                        If Math.Abs(rKarat - 99.5D) < 0.1D Then
                            stdGoldPurityId99_5 = viewPurityId
                            ' A positive 99.5 purity rate overrides the metal's BaseRate, so 7000
                            ' on the metal and 7100 on the purity gives 7100, while 0 keeps the
                            ' metal rate. With several matching rows the last positive one wins.
                            If pRate > 0 Then
                                stdGoldBaseRate = pRate
                            End If
                        ElseIf Math.Abs(rKarat - 99.9D) < 0.05D Then
                            stdGoldPurityId999 = viewPurityId
                        ElseIf Math.Abs(rKarat - 99.99D) < 0.05D Then
                            stdGoldPurityId9999 = viewPurityId
                        End If
                    End If
                Next
            End If

            ' 1a. Standard Gold base rate for 99.5 (basic)
            Dim std1Item As New DynamicRateItemViewModel With {
                .ItemType = "METAL",
                .Id = If(stdGoldPurityId99_5 > 0, stdGoldPurityId99_5, stdGoldMetalId),
                .MetalId = stdGoldMetalId,
                .MetalName = stdGoldName,
                .PurityName = "99.5",
                .Karat = 99.5D,
                .DisplayLabel = "Std gold rate 99.5 :",
                .Rate = stdGoldBaseRate
            }

            ' 1b. Standard Gold 99.9 (Derived Rate)
            Dim derived999Rate As Decimal = If(stdGoldBaseRate > 0, Math.Round((stdGoldBaseRate * 999D / 995.0D), 2), 0D)
            ' Worked example: a base of 7000 gives 7000 × 999 / 995 = 7028.1407…, rounded to
            ' 7028.14; a base of 0 or less gives 0.
            Dim derived999Item As New DynamicRateItemViewModel With {
                .ItemType = "DERIVED_999",
                .Id = stdGoldPurityId999,
                .MetalId = stdGoldMetalId,
                .MetalName = stdGoldName,
                .PurityName = "99.9",
                .Karat = 99.9D,
                .DisplayLabel = "Std gold rate 99.9 :",
                .Rate = derived999Rate
            }

            ' 1c. Standard Gold 99.99 (Derived Rate)
            Dim derived9999Rate As Decimal = If(stdGoldBaseRate > 0, Math.Round((stdGoldBaseRate * 99.99D / 99.5D), 2), 0D)
            ' The same base of 7000 gives 7000 × 99.99 / 99.5 = 7034.4723…, rounded to 7034.47.
            ' Each ratio is applied to the base directly, not to the 99.9 rate.
            Dim derived9999Item As New DynamicRateItemViewModel With {
                .ItemType = "DERIVED_9999",
                .Id = stdGoldPurityId9999,
                .MetalId = stdGoldMetalId,
                .MetalName = stdGoldName,
                .PurityName = "99.99",
                .Karat = 99.99D,
                .DisplayLabel = "Std gold rate 99.99 :",
                .Rate = derived9999Rate
            }

            ' Recalculate derived rates whenever the base rate changes
            std1Item.OnRateChangedAction = Sub(val As Decimal)
                                               ' The handler is not yet set when the initializers
                                               ' assign Rate, which is why the starting derived
                                               ' values are computed above. Afterwards, a base of 0
                                               ' or less resets both derived rates to 0.
                                               If val > 0 Then
                                                   derived999Item.Rate = Math.Round((val * 999D / 995.0D), 2)
                                                   derived9999Item.Rate = Math.Round((val * 99.99D / 99.5D), 2)
                                               Else
                                                   derived999Item.Rate = 0D
                                                   derived9999Item.Rate = 0D
                                               End If
                                           End Sub
            ' The add order is fixed as base, 99.9, then 99.99, and SaveDailyRatesCore sends the
            ' rows in this order, each with PurityId equal to its Id.
            StandardGoldItems.Add(std1Item)
            StandardGoldItems.Add(derived999Item)
            StandardGoldItems.Add(derived9999Item)

            ' 2. Get Gold Purity Rates from dtPurity (Filter: Rows related to GOLD with karat < 90)
            If dtPurity IsNot Nothing Then
                ' Keeps rows whose metal id is 1 or whose name is exactly GOLD, then drops names
                ' containing STANDARD and karats of 90 or more; a row with no karat counts as 0
                ' and is kept. Karats 22 and 18 come out 22 first, then 18.
                Dim filteredPurityRows = dtPurity.AsEnumerable().Where(Function(r)
                                                                           Dim mName As String = If(r.Table.Columns.Contains("MetalName") AndAlso Not IsDBNull(r("MetalName")), r("MetalName").ToString().Trim().ToUpper(), "")
                                                                           Dim mId As Integer = If(r.Table.Columns.Contains("MetalId") AndAlso Not IsDBNull(r("MetalId")), Convert.ToInt32(r("MetalId")), 0)

                                                                           Dim k As Decimal = 0
                                                                           If r.Table.Columns.Contains("Karat") AndAlso Not IsDBNull(r("Karat")) Then
                                                                               Decimal.TryParse(r("Karat").ToString(), k)
                                                                           End If

                                                                           ' Only include GOLD metal purities entries with karat less than 90 to avoid Standard Gold duplicates
                                                                           If mId = 1 OrElse mName = "GOLD" Then
                                                                               Return Not mName.Contains("STANDARD") AndAlso k < 90
                                                                           End If

                                                                           Return False
                                                                       End Function).OrderByDescending(Function(r)
                                                                                                           Dim k As Decimal = 0
                                                                                                           If r.Table.Columns.Contains("Karat") AndAlso Not IsDBNull(r("Karat")) Then
                                                                                                               Decimal.TryParse(r("Karat").ToString(), k)
                                                                                                           End If
                                                                                                           Return k
                                                                                                       End Function).ToList()

                For Each row In filteredPurityRows
                    Dim pId As Integer = Convert.ToInt32(row("PurityId"))
                    Dim mId As Integer = Convert.ToInt32(row("MetalId"))
                    Dim pName As String = If(IsDBNull(row("PurityName")), "", row("PurityName").ToString().Trim())
                    ' MetalName falls back to GOLD here because the filter also admits rows with
                    ' metal id 1 and no name.
                    Dim mName As String = If(row.Table.Columns.Contains("MetalName") AndAlso Not IsDBNull(row("MetalName")), row("MetalName").ToString().Trim(), "GOLD")
                    Dim k As Decimal = 0
                    If row.Table.Columns.Contains("Karat") AndAlso Not IsDBNull(row("Karat")) Then
                        Decimal.TryParse(row("Karat").ToString(), k)
                    End If
                    Dim f As Decimal = 0
                    If row.Table.Columns.Contains("Fineness") AndAlso Not IsDBNull(row("Fineness")) Then
                        Decimal.TryParse(row("Fineness").ToString(), f)
                    End If
                    Dim r As Decimal = 0
                    If row.Table.Columns.Contains("Rate") AndAlso Not IsDBNull(row("Rate")) Then
                        Decimal.TryParse(row("Rate").ToString(), r)
                    End If

                    ' Example: metal GOLD with purity name "22K" and karat 22 gives "Gold (22k)
                    ' :". Karat is stored on the item so the 22 and 18 karat lookups can match it.
                    Dim lbl = FormatDisplayLabel("PURITY", mName, pName, k)

                    GoldPurityItems.Add(New DynamicRateItemViewModel With {
                        .ItemType = "PURITY",
                        .Id = pId,
                        .MetalId = mId,
                        .MetalName = mName,
                        .PurityName = pName,
                        .Karat = k,
                        .Fineness = f,
                        .DisplayLabel = lbl,
                        .Rate = r
                    })
                Next
            End If

            ' 3. Get Other Metal rates such as Silver, Platinum, etc.
            If dtMetal IsNot Nothing Then
                ' 3a. Standard Silver
                Dim hasStdSilverInPurity As Boolean = False
                ' Only the first purity row whose metal name contains STANDARD SILVER or equals
                ' STD SILVER is shown. Its metal and purity names are fixed to STANDARD SILVER, so
                ' the later Contains("SILVER") lookups match it.
                If dtPurity IsNot Nothing Then
                    For Each r As DataRow In dtPurity.Rows
                        Dim mName As String = If(r.Table.Columns.Contains("MetalName") AndAlso Not IsDBNull(r("MetalName")), r("MetalName").ToString().Trim().ToUpper(), "")
                        If mName.Contains("STANDARD SILVER") OrElse mName = "STD SILVER" Then
                            Dim pId As Integer = Convert.ToInt32(r("PurityId"))
                            Dim mId As Integer = Convert.ToInt32(r("MetalId"))
                            Dim pRate As Decimal = 0
                            If r.Table.Columns.Contains("Rate") AndAlso Not IsDBNull(r("Rate")) Then
                                Decimal.TryParse(r("Rate").ToString(), pRate)
                            End If

                            OtherMetalItems.Add(New DynamicRateItemViewModel With {
                                .ItemType = "PURITY",
                                .Id = pId,
                                .MetalId = mId,
                                .MetalName = "STANDARD SILVER",
                                .PurityName = "STANDARD SILVER",
                                .DisplayLabel = "Standard silver rate :",
                                .Rate = pRate
                            })
                            hasStdSilverInPurity = True
                            Exit For
                        End If
                    Next
                End If

                ' With no such purity row, the first metal row passing the same name test is used
                ' as a METAL item, so its PurityId is saved as 0; its MetalName keeps the stored
                ' casing.
                If Not hasStdSilverInPurity Then
                    For Each r As DataRow In dtMetal.Rows
                        Dim mId As Integer = Convert.ToInt32(r("MetalId"))
                        Dim mName As String = If(IsDBNull(r("MetalName")), "", r("MetalName").ToString().Trim())
                        Dim mRate As Decimal = 0
                        If r.Table.Columns.Contains("BaseRate") AndAlso Not IsDBNull(r("BaseRate")) Then
                            Decimal.TryParse(r("BaseRate").ToString(), mRate)
                        End If

                        If mName.ToUpper().Contains("STANDARD SILVER") OrElse mName.ToUpper().Equals("STD SILVER") Then
                            OtherMetalItems.Add(New DynamicRateItemViewModel With {
                                .ItemType = "METAL",
                                .Id = mId,
                                .MetalId = mId,
                                .MetalName = mName,
                                .DisplayLabel = "Standard silver rate :",
                                .Rate = mRate
                            })
                            Exit For
                        End If
                    Next
                End If

                ' 3b. Silver
                Dim hasSilverInPurity As Boolean = False
                ' Silver makes the same two-step choice, but only names equal to SILVER after
                ' trimming and upper-casing match, so STANDARD SILVER rows are not taken again
                ' here.
                If dtPurity IsNot Nothing Then
                    For Each r As DataRow In dtPurity.Rows
                        Dim mName As String = If(r.Table.Columns.Contains("MetalName") AndAlso Not IsDBNull(r("MetalName")), r("MetalName").ToString().Trim().ToUpper(), "")
                        If mName = "SILVER" Then
                            Dim pId As Integer = Convert.ToInt32(r("PurityId"))
                            Dim mId As Integer = Convert.ToInt32(r("MetalId"))
                            Dim pRate As Decimal = 0
                            If r.Table.Columns.Contains("Rate") AndAlso Not IsDBNull(r("Rate")) Then
                                Decimal.TryParse(r("Rate").ToString(), pRate)
                            End If

                            OtherMetalItems.Add(New DynamicRateItemViewModel With {
                                .ItemType = "PURITY",
                                .Id = pId,
                                .MetalId = mId,
                                .MetalName = "SILVER",
                                .PurityName = If(IsDBNull(r("PurityName")), "", r("PurityName").ToString().Trim()),
                                .DisplayLabel = "Silver :",
                                .Rate = pRate
                            })
                            hasSilverInPurity = True
                            Exit For
                        End If
                    Next
                End If

                If Not hasSilverInPurity Then
                    For Each r As DataRow In dtMetal.Rows
                        Dim mId As Integer = Convert.ToInt32(r("MetalId"))
                        Dim mName As String = If(IsDBNull(r("MetalName")), "", r("MetalName").ToString().Trim())
                        Dim mRate As Decimal = 0
                        If r.Table.Columns.Contains("BaseRate") AndAlso Not IsDBNull(r("BaseRate")) Then
                            Decimal.TryParse(r("BaseRate").ToString(), mRate)
                        End If

                        If mName.ToUpper() = "SILVER" Then
                            OtherMetalItems.Add(New DynamicRateItemViewModel With {
                                .ItemType = "METAL",
                                .Id = mId,
                                .MetalId = mId,
                                .MetalName = mName,
                                .DisplayLabel = "Silver :",
                                .Rate = mRate
                            })
                            Exit For
                        End If
                    Next
                End If

                ' 3c. Platinum
                Dim hasPlatinumInPurity As Boolean = False
                ' Platinum repeats the pattern with the name PLATINUM; a purity row, when present,
                ' keeps its purity name and is saved with its PurityId.
                If dtPurity IsNot Nothing Then
                    For Each r As DataRow In dtPurity.Rows
                        Dim mName As String = If(r.Table.Columns.Contains("MetalName") AndAlso Not IsDBNull(r("MetalName")), r("MetalName").ToString().Trim().ToUpper(), "")
                        If mName = "PLATINUM" Then
                            Dim pId As Integer = Convert.ToInt32(r("PurityId"))
                            Dim mId As Integer = Convert.ToInt32(r("MetalId"))
                            Dim pRate As Decimal = 0
                            If r.Table.Columns.Contains("Rate") AndAlso Not IsDBNull(r("Rate")) Then
                                Decimal.TryParse(r("Rate").ToString(), pRate)
                            End If

                            OtherMetalItems.Add(New DynamicRateItemViewModel With {
                                .ItemType = "PURITY",
                                .Id = pId,
                                .MetalId = mId,
                                .MetalName = "PLATINUM",
                                .PurityName = If(IsDBNull(r("PurityName")), "", r("PurityName").ToString().Trim()),
                                .DisplayLabel = "Platinum :",
                                .Rate = pRate
                            })
                            hasPlatinumInPurity = True
                            Exit For
                        End If
                    Next
                End If

                ' Only when no PLATINUM purity row exists does the first PLATINUM metal row supply
                ' the rate, from its BaseRate.
                If Not hasPlatinumInPurity Then
                    For Each r As DataRow In dtMetal.Rows
                        Dim mId As Integer = Convert.ToInt32(r("MetalId"))
                        Dim mName As String = If(IsDBNull(r("MetalName")), "", r("MetalName").ToString().Trim())
                        Dim mRate As Decimal = 0
                        If r.Table.Columns.Contains("BaseRate") AndAlso Not IsDBNull(r("BaseRate")) Then
                            Decimal.TryParse(r("BaseRate").ToString(), mRate)
                        End If

                        If mName.ToUpper() = "PLATINUM" Then
                            OtherMetalItems.Add(New DynamicRateItemViewModel With {
                                .ItemType = "METAL",
                                .Id = mId,
                                .MetalId = mId,
                                .MetalName = mName,
                                .DisplayLabel = "Platinum :",
                                .Rate = mRate
                            })
                            Exit For
                        End If
                    Next
                End If

                ' 3d. Add all other metals (excluding Gold, Silver, Platinum) dynamically
                For Each r As DataRow In dtMetal.Rows
                    ' Each metal row is visited once more here. Names equal to GOLD, SILVER or
                    ' PLATINUM are skipped, as are names containing STANDARD GOLD or STANDARD
                    ' SILVER.
                    Dim mId As Integer = Convert.ToInt32(r("MetalId"))
                    Dim mName As String = If(IsDBNull(r("MetalName")), "", r("MetalName").ToString().Trim())
                    Dim mUpper As String = mName.ToUpper()
                    Dim mRate As Decimal = 0
                    If r.Table.Columns.Contains("BaseRate") AndAlso Not IsDBNull(r("BaseRate")) Then
                        Decimal.TryParse(r("BaseRate").ToString(), mRate)
                    End If

                    ' Skip handled core metals and derived standard metals
                    If mUpper = "GOLD" OrElse mUpper = "SILVER" OrElse mUpper = "PLATINUM" Then
                        Continue For
                    End If
                    If mUpper.Contains("STANDARD GOLD") OrElse mUpper.Contains("STANDARD SILVER") Then
                        Continue For
                    End If

                    ' A metal with purity rows gets one PURITY item per row, found with the
                    ' DataTable filter MetalId = id; a metal with none gets one METAL item priced
                    ' from BaseRate. Example: metal PALLADIUM with purity "950" is labelled
                    ' "Palladium (950) :".
                    If metalIdsWithPurity.Contains(mId) AndAlso dtPurity IsNot Nothing Then
                        ' Metal has purities list
                        Dim purities = dtPurity.Select($"MetalId = {mId}")
                        For Each prow In purities
                            Dim pId As Integer = Convert.ToInt32(prow("PurityId"))
                            Dim pName As String = If(IsDBNull(prow("PurityName")), "", prow("PurityName").ToString().Trim())
                            Dim pRate As Decimal = 0
                            If prow.Table.Columns.Contains("Rate") AndAlso Not IsDBNull(prow("Rate")) Then
                                Decimal.TryParse(prow("Rate").ToString(), pRate)
                            End If

                            OtherMetalItems.Add(New DynamicRateItemViewModel With {
                                .ItemType = "PURITY",
                                .Id = pId,
                                .MetalId = mId,
                                .MetalName = mName,
                                .PurityName = pName,
                                .DisplayLabel = FormatDisplayLabel("PURITY", mName, pName, 0),
                                .Rate = pRate
                            })
                        Next
                    Else
                        ' Simple metal
                        OtherMetalItems.Add(New DynamicRateItemViewModel With {
                            .ItemType = "METAL",
                            .Id = mId,
                            .MetalId = mId,
                            .MetalName = mName,
                            .DisplayLabel = FormatDisplayLabel("METAL", mName, "", 0),
                            .Rate = mRate
                        })
                    End If
                Next
            End If

        Catch ex As Exception
            ' Report the load failure on the screen
            StatusMessage = "Error loading board rates: " & ex.Message
            IsSuccess = False
        End Try

        ' Sync loaded ERP rates into any bound AKGSMA target items
        SyncErpRatesToAkgsmaRows()
    End Sub

    ''' <summary>
    ''' Trims the text, upper-cases the first character and lower-cases the rest, so "STANDARD
    ''' SILVER" becomes "Standard silver". Blank or null input gives "", and a single character is
    ''' just upper-cased.
    ''' </summary>
    Public Shared Function ToSentenceCase(str As String) As String
        If String.IsNullOrWhiteSpace(str) Then Return ""
        str = str.Trim()
        If str.Length = 1 Then Return str.ToUpper()
        Return Char.ToUpper(str(0)) & str.Substring(1).ToLower()
    End Function

    ''' <summary>
    ''' Works from the upper-cased metal name. Known METAL names map to fixed labels, and other
    ''' metals get "Name :". PURITY labels for GOLD prefer the whole-number karat, while other
    ''' metals reuse the purity name when it already contains the metal name.
    ''' </summary>
    Private Function FormatDisplayLabel(itemType As String, metalName As String, purityName As String, karat As Decimal) As String
        Dim mName = If(metalName, "").Trim().ToUpper()
        Dim pName = If(purityName, "").Trim()

        If itemType = "METAL" Then
            If mName = "STANDARD GOLD" OrElse mName = "STD GOLD" Then Return "Std gold rate 99.5 :"
            If mName = "STANDARD SILVER" OrElse mName = "STD SILVER" Then Return "Standard silver rate :"
            If mName = "SILVER" Then Return "Silver :"
            If mName = "PLATINUM" Then Return "Platinum :"
            Return ToSentenceCase(mName) & " :"
        Else
            ' PURITY
            If mName = "GOLD" Then
                ' CInt rounds halves to the even number, so karat 22 and karat 22.5 both give
                ' "Gold (22k) :"; a GOLD purity with no karat falls back to its purity name.
                If karat > 0 Then
                    Return $"Gold ({CInt(karat)}k) :"
                ElseIf pName.ToUpper().StartsWith("GOLD") Then
                    Return ToSentenceCase(pName) & " :"
                Else
                    Return "Gold (" & pName.ToLower() & ") :"
                End If
            Else
                ' Example: metal PALLADIUM with purity "PALLADIUM 500" gives "Palladium 500 :",
                ' while purity "950" gives "Palladium (950) :".
                If pName.ToUpper().Contains(mName) Then
                    Return ToSentenceCase(pName) & " :"
                Else
                    Return ToSentenceCase(mName) & " (" & pName.ToLower() & ") :"
                End If
            End If
        End If
    End Function

#Region "AKGSMA Live Monitoring & Compare"

    ''' <summary>
    ''' Moves the service's RatesUpdated handler to this view model. The view calls it again
    ''' whenever it shows this view model, so a screen reopened with Back receives updates again.
    ''' </summary>
    Public Sub AttachRatesListener()
        ' Returning early when this instance is already attached keeps the handler from being
        ' added twice, which would process each update twice.
        If _activeRatesListener Is Me Then Return
        If _activeRatesListener IsNot Nothing Then
            ' Detaching the previous instance means at most one view model reacts to RatesUpdated,
            ' and the service event no longer holds a reference to that instance.
            RemoveHandler AkgsmaRateService.Instance.RatesUpdated, AddressOf _activeRatesListener.OnAkgsmaRatesUpdated
        End If
        AddHandler AkgsmaRateService.Instance.RatesUpdated, AddressOf OnAkgsmaRatesUpdated
        _activeRatesListener = Me
    End Sub

    ''' <summary>
    ''' Handles the service's RatesUpdated event for whichever view model AttachRatesListener last
    ''' attached.
    ''' </summary>
    Private Sub OnAkgsmaRatesUpdated(sender As Object, e As AkgsmaFetchResult)
        ' Event raised from the service's background monitoring; process it on the UI thread.
        If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
            ' BeginInvoke queues the update and returns at once, so the monitoring thread does not
            ' wait for the UI; with no application dispatcher the update runs on the raising
            ' thread.
            Application.Current.Dispatcher.BeginInvoke(Sub() UpdateAkgsmaRowsFromResult(e))
        Else
            UpdateAkgsmaRowsFromResult(e)
        End If
    End Sub

    ''' <summary>
    ''' Runs the action inline when there is no dispatcher or when already on the UI thread.
    ''' Otherwise Invoke blocks the calling thread until the UI thread has run it, so callers see
    ''' the changes once it returns.
    ''' </summary>
    Private Sub RunOnDispatcher(action As System.Action)
        If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
            If Application.Current.Dispatcher.CheckAccess() Then
                action()
            Else
                Application.Current.Dispatcher.Invoke(action)
            End If
        Else
            action()
        End If
    End Sub

    ''' <summary>
    ''' Shows the published rates stored in the database before any live result. Table 1 holds rate
    ''' rows by metal type and purity; table 0 is a header whose LastSuccessfulFetchAt marks the
    ''' screen live. Any exception is swallowed, leaving whatever rows were already added.
    ''' </summary>
    Private Sub LoadInitialFromDb()
        RunOnDispatcher(Sub()
                            Try
                                Dim ds As DataSet = AkgsmaRateService.Instance.GetDbLiveRates()
                                ' With fewer than two tables, nothing is loaded and no sync runs.
                                If ds IsNot Nothing AndAlso ds.Tables.Count > 1 Then
                                    Dim dtRates As DataTable = ds.Tables(1)
                                    For Each r As DataRow In dtRates.Rows
                                        Dim metalType = If(IsDBNull(r("MetalType")), "", r("MetalType").ToString())
                                        Dim purity = If(IsDBNull(r("Purity")), "", r("Purity").ToString())
                                        Dim rate As Decimal = 0
                                        If Not IsDBNull(r("RatePerGram")) Then
                                            Decimal.TryParse(r("RatePerGram").ToString(), rate)
                                        End If
                                        ' The fallback is the long date from CurrentDateString, so
                                        ' a row without a PublishedDateTime, or one that fails to
                                        ' convert, shows that text instead of dd/MM/yyyy.
                                        Dim publishedDate = CurrentDateString
                                        If dtRates.Columns.Contains("PublishedDateTime") AndAlso Not IsDBNull(r("PublishedDateTime")) Then
                                            Try
                                                publishedDate = Convert.ToDateTime(r("PublishedDateTime")).ToString("dd/MM/yyyy")
                                            Catch
                                            End Try
                                        End If

                                        ' Rows are matched on both MetalType and Purity by exact
                                        ' string comparison, so calling this again updates
                                        ' existing rows instead of adding duplicates.
                                        Dim row = AkgsmaRates.FirstOrDefault(Function(role) role.MetalType = metalType AndAlso role.Purity = purity)
                                        If row Is Nothing Then
                                            ' Only GOLD 916, GOLD 750 and SILVER of any purity get
                                            ' fixed names; any other pair is shown as metal type
                                            ' and purity joined by a space, for example "PLATINUM
                                            ' 950".
                                            Dim disp = If(metalType = "GOLD" AndAlso purity = "916", "Gold 22K (916)",
                                                          If(metalType = "GOLD" AndAlso purity = "750", "Gold 18K (750)",
                                                          If(metalType = "SILVER", "Silver (1gm)",
                                                          $"{metalType} {purity}")))
                                            row = New AkgsmaRateRowViewModel With {
                                                .MetalType = metalType,
                                                .Purity = purity,
                                                .DisplayName = disp,
                                                .PublishedDateText = publishedDate,
                                                .PublishedRate = rate
                                            }
                                            AkgsmaRates.Add(row)
                                        Else
                                            row.PublishedRate = rate
                                            row.PublishedDateText = publishedDate
                                        End If
                                    Next

                                    ' Also populate headers
                                    If ds.Tables(0).Rows.Count > 0 Then
                                        ' Only the first header row is read, and IsAkgsmaLive is
                                        ' not cleared when its fetch time is null.
                                        Dim h = ds.Tables(0).Rows(0)
                                        If Not IsDBNull(h("LastSuccessfulFetchAt")) Then
                                            Dim dt = Convert.ToDateTime(h("LastSuccessfulFetchAt"))
                                            LastFetchTimeText = $"Live • Fetched {dt:dd/MM/yyyy hh:mm tt}"
                                            IsAkgsmaLive = True
                                        End If
                                    End If

                                    ' Sync loaded ERP rates into AKGSMA row targets
                                    SyncErpRatesToAkgsmaRows()
                                End If
                            Catch ex As Exception
                                ' Handle silently
                            End Try
                        End Sub)
    End Sub

    ''' <summary>
    ''' Applies one fetch result, and a null result changes nothing. On success the headers, rows
    ''' and comparison are refreshed. On failure only the status message changes, plus a database
    ''' load when no rows exist yet.
    ''' </summary>
    Private Sub UpdateAkgsmaRowsFromResult(result As AkgsmaFetchResult)
        If result Is Nothing Then Return

        If result.IsSuccess Then
            IsAkgsmaLive = True
            PublishedDateString = If(Not String.IsNullOrWhiteSpace(result.PublishedDateText), result.PublishedDateText, DateTime.Today.ToString("dd/MM/yyyy"))
            LastFetchTimeText = $"Live • Fetched {result.RetrievedDateTime:dd/MM/yyyy hh:mm tt}"
            AkgsmaStatusMessage = $"Published rates for {PublishedDateString} loaded from AKGSMA."

            ' Each published rate updates the row with the same MetalType and Purity or adds a new
            ' one; rows absent from this result keep their previous rate and date.
            For Each dto In result.Rates
                Dim row = AkgsmaRates.FirstOrDefault(Function(r) r.MetalType = dto.MetalType AndAlso r.Purity = dto.Purity)
                If row Is Nothing Then
                    row = New AkgsmaRateRowViewModel With {
                        .MetalType = dto.MetalType,
                        .Purity = dto.Purity,
                        .DisplayName = dto.DisplayName,
                        .PublishedDateText = PublishedDateString,
                        .PublishedRate = dto.PublishedRate
                    }
                    AkgsmaRates.Add(row)
                Else
                    row.PublishedRate = dto.PublishedRate
                    row.PublishedDateText = PublishedDateString
                End If
            Next

            ' Update targets from current ERP values
            SyncErpRatesToAkgsmaRows()
        Else
            ' Existing rows stay on screen after a failed fetch, and the stored snapshot is read
            ' only when there is nothing to show; IsAkgsmaLive is left as it was.
            If AkgsmaRates.Count = 0 Then
                LoadInitialFromDb()
            End If
            AkgsmaStatusMessage = "Fetch warning: " & result.ErrorMessage
        End If
    End Sub

    ''' <summary>
    ''' Sets each published row's CurrentErpRate from the ERP lists and lets the row recompute its
    ''' difference. Rows with no rule here, or with no matching ERP item, get 0.
    ''' </summary>
    Private Sub SyncErpRatesToAkgsmaRows()
        ' Update CurrentErpRate for active targets
        For Each row In AkgsmaRates
            Dim currentErpRate As Decimal = 0

            ' GOLD 916 takes the first gold purity, in list order, with karat 22 or a purity name
            ' containing "22" or "916"; GOLD 750 does the same with 18 and "750".
            If row.MetalType = "GOLD" AndAlso row.Purity = "916" Then
                For Each itm In GoldPurityItems
                    If itm.Karat = 22D OrElse itm.PurityName.Contains("22") OrElse itm.PurityName.Contains("916") Then
                        currentErpRate = itm.Rate
                        Exit For
                    End If
                Next
            ElseIf row.MetalType = "GOLD" AndAlso row.Purity = "750" Then
                For Each itm In GoldPurityItems
                    If itm.Karat = 18D OrElse itm.PurityName.Contains("18") OrElse itm.PurityName.Contains("750") Then
                        currentErpRate = itm.Rate
                        Exit For
                    End If
                Next
            ElseIf row.MetalType = "SILVER" Then
                ' SILVER takes the first item whose MetalName contains upper-case "SILVER".
                ' Standard silver is added to the list before silver, so an upper-case standard
                ' silver entry is the one read.
                For Each itm In OtherMetalItems
                    If itm.MetalName.Contains("SILVER") Then
                        currentErpRate = itm.Rate
                        Exit For
                    End If
                Next
            End If

            ' CurrentErpRate is set before RecalculateDifference, so the row's DifferenceType
            ' reflects the new value before HasUnconfirmedChanges is computed below.
            row.CurrentErpRate = currentErpRate
            row.RecalculateDifference()
        Next

        HasUnconfirmedChanges = AkgsmaRates.Any(Function(r) r.DifferenceType <> "SYNCED")
    End Sub

    ''' <summary>
    ''' After confirmation, copies each published rate into every matching ERP item, records the
    ''' approval through the service, saves the daily rates and recomputes the comparison. If a step
    ''' throws, an error box is shown, and ERP items already changed in memory keep their new rates.
    ''' </summary>
    Private Sub ConfirmAndApplyAkgsmaRates()
        If AkgsmaRates.Count = 0 Then
            CustomMessageBox.ShowBox("No AKGSMA published rates available to apply.", MsgBoxStyle.Information, "Info", Nothing)
            Return
        End If

        ' The message lists every published row, marking rows whose DifferenceType is SYNCED as
        ' already matching the ERP.
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("Please confirm applying the following official AKGSMA Kerala Board Rates to the ERP:")
        sb.AppendLine()
        For Each r In AkgsmaRates
            If r.DifferenceType <> "SYNCED" Then
                sb.AppendLine($"• {r.DisplayName}: ₹{r.PublishedRate:N2} / gm  (Current ERP: ₹{r.CurrentErpRate:N2} | Diff: {r.DifferenceText})")
            Else
                sb.AppendLine($"• {r.DisplayName}: ₹{r.PublishedRate:N2} / gm  (Already matches ERP)")
            End If
        Next
        sb.AppendLine()
        sb.AppendLine("CRITICAL: This will update the active board rates used in all Wholesale and Retail billing screens.")
        sb.AppendLine("Do you want to proceed?")

        If CustomMessageBox.ShowBox(sb.ToString(), MsgBoxStyle.YesNo, "Confirm Rate Approval", Nothing) = MsgBoxResult.Yes Then
            Try
                ' 1. Update ERP internal dynamic items with official published values
                For Each r In AkgsmaRates
                    ' Unlike the sync, these loops have no Exit For. Every gold purity matching
                    ' 22/916 or 18/750, and every item whose MetalName contains SILVER, gets the
                    ' published rate.
                    If r.MetalType = "GOLD" AndAlso r.Purity = "916" Then
                        For Each itm In GoldPurityItems
                            If itm.Karat = 22D OrElse itm.PurityName.Contains("22") OrElse itm.PurityName.Contains("916") Then
                                itm.Rate = r.PublishedRate
                            End If
                        Next
                    ElseIf r.MetalType = "GOLD" AndAlso r.Purity = "750" Then
                        For Each itm In GoldPurityItems
                            If itm.Karat = 18D OrElse itm.PurityName.Contains("18") OrElse itm.PurityName.Contains("750") Then
                                itm.Rate = r.PublishedRate
                            End If
                        Next
                    ElseIf r.MetalType = "SILVER" Then
                        For Each itm In OtherMetalItems
                            If itm.MetalName.Contains("SILVER") Then
                                itm.Rate = r.PublishedRate
                            End If
                        Next
                    End If
                Next

                ' 2. Persist approval using the service
                Dim results As New List(Of AkgsmaRateDto)
                ' All rows are sent, SYNCED ones included. CurrentErpRate still holds the value
                ' from before the update above, because rows are only re-synced after saving.
                For Each r In AkgsmaRates
                    results.Add(New AkgsmaRateDto With {
                        .MetalType = r.MetalType,
                        .Purity = r.Purity,
                        .DisplayName = r.DisplayName,
                        .PublishedRate = r.PublishedRate,
                        .CurrentErpRate = r.CurrentErpRate
                    })
                Next

                ' ADMIN is kept when there is no main window, its DataContext is not a
                ' MainViewModel, the user name is blank, or reading it throws.
                Dim approverUsername As String = "ADMIN"
                Try
                    Dim mainWin As Window = Application.Current.MainWindow
                    If mainWin IsNot Nothing AndAlso TypeOf mainWin.DataContext Is MainViewModel Then
                        Dim mainVM = CType(mainWin.DataContext, MainViewModel)
                        If Not String.IsNullOrWhiteSpace(mainVM.CurrentUserName) Then
                            approverUsername = mainVM.CurrentUserName
                        End If
                    End If
                Catch
                End Try

                ' Runs before SaveDailyRatesCore, so an exception here skips the rate save and the
                ' final sync and goes to the error box.
                AkgsmaRateService.Instance.SaveApproval(results, approverUsername, 1, DBHelper.CurrentCompany, "Manually confirmed from AKGSMA Board Rate monitor")

                ' 3. Save active ERP board rates to DailyRates table as usual
                SaveDailyRatesCore()

                ' 4. Refresh target comparison bindings and change highlights
                SyncErpRatesToAkgsmaRows()

                CustomMessageBox.ShowBox("Kerala Gold Board Rates have been confirmed and applied to ERP billing successfully!", MsgBoxStyle.Information, "Rates Confirmed", Nothing)

            Catch ex As Exception
                CustomMessageBox.ShowBox("Error applying rates: " & ex.Message, MsgBoxStyle.Critical, "Error", Nothing)
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Saves the three lists, reports success in both the status text and a message box, and
    ''' returns to the home screen; on failure the page stays open with the error shown.
    ''' </summary>
    Private Sub SaveDailyRates()
        ' When all three lists are empty, for example after a failed query, nothing is saved.
        If StandardGoldItems.Count = 0 AndAlso GoldPurityItems.Count = 0 AndAlso OtherMetalItems.Count = 0 Then
            CustomMessageBox.ShowBox("No metal or purity settings found to save.", MsgBoxStyle.Information, "Info", Nothing)
            Return
        End If

        Try
            SaveDailyRatesCore()
            StatusMessage = "Today's board rates saved successfully!"
            IsSuccess = True
            CustomMessageBox.ShowBox("Today's board rates saved successfully!", MsgBoxStyle.Information, "Board rates saved", Nothing)
            ClosePage()
        Catch ex As Exception
            StatusMessage = "Error saving board rates: " & ex.Message
            IsSuccess = False
            CustomMessageBox.ShowBox("Error saving board rates: " & ex.Message, MsgBoxStyle.Critical, "Error", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Flattens all three lists into dictionaries holding ItemType, Id, MetalId, PurityId and Rate,
    ''' and sends them as one Rates parameter to SAVE_RATES. It then refreshes the cached purities,
    ''' bill purities and metals. Exceptions propagate to the caller.
    ''' </summary>
    Private Sub SaveDailyRatesCore()
        Dim items As New List(Of Dictionary(Of String, Object))

        ' Populate items from Standard Gold
        For Each item In StandardGoldItems
            ' For both gold lists, PurityId repeats Id on every row. That includes the METAL-type
            ' standard gold row, whose Id is its 99.5 purity id when one was found and its metal
            ' id otherwise.
            items.Add(New Dictionary(Of String, Object) From {
                {"ItemType", item.ItemType},
                {"Id", item.Id},
                {"MetalId", item.MetalId},
                {"PurityId", item.Id},
                {"Rate", item.Rate}
            })
        Next

        ' Populate items from Gold Purities
        For Each item In GoldPurityItems
            items.Add(New Dictionary(Of String, Object) From {
                {"ItemType", item.ItemType},
                {"Id", item.Id},
                {"MetalId", item.MetalId},
                {"PurityId", item.Id},
                {"Rate", item.Rate}
            })
        Next

        ' Populate items from Other Metals
        For Each item In OtherMetalItems
            ' Here PurityId is Id only for PURITY rows, so a simple metal sends PurityId 0.
            items.Add(New Dictionary(Of String, Object) From {
                {"ItemType", item.ItemType},
                {"Id", item.Id},
                {"MetalId", item.MetalId},
                {"PurityId", If(item.ItemType = "PURITY", item.Id, 0)},
                {"Rate", item.Rate}
            })
        Next

        Dim params As New Dictionary(Of String, Object) From {
            {"Rates", items}
        }

        ' The cache refresh comes after this call, so an exception from the save leaves the caches
        ' untouched.
        DBHelper.ExecuteRate("SAVE_RATES", params)

        ' Refresh the global cache to reflect updated rates everywhere
        DataCache.RefreshPurities()
        DataCache.RefreshBillPurities()
        DataCache.RefreshMetals()
    End Sub

    ''' <summary>
    ''' Returns to the home screen through MainViewModel's OpenHomeCommand. With no main window, a
    ''' different DataContext or no command set, it does nothing.
    ''' </summary>
    Private Sub ClosePage()
        Dim mainWin As Window = Application.Current.MainWindow
        If mainWin IsNot Nothing Then
            Dim mainVM As MainViewModel = TryCast(mainWin.DataContext, MainViewModel)
            If mainVM IsNot Nothing Then
                mainVM.OpenHomeCommand?.Execute(Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the fetching state, then takes the service's cached LastResult when one exists and no
    ''' fetch is forced; otherwise it awaits a fetch. The result is applied on the UI thread. As an
    ''' Async Sub it cannot be awaited by callers, so every error is handled inside.
    ''' </summary>
    Public Async Sub LoadAkgsmaRatesAsync(Optional forceFetch As Boolean = False)
        RunOnDispatcher(Sub()
                            IsFetchingAkgsma = True
                            AkgsmaStatusMessage = "Checking AKGSMA website for published rates..."
                        End Sub)
        Try
            Dim newResult As AkgsmaFetchResult = Nothing
            ' On opening, a cached result is reused as is; RefreshAkgsmaCommand passes True and so
            ' always fetches.
            If Not forceFetch AndAlso AkgsmaRateService.Instance.LastResult IsNot Nothing Then
                newResult = AkgsmaRateService.Instance.LastResult
            Else
                ' The await may resume on a thread other than the UI thread, which is why each
                ' step after it goes through RunOnDispatcher.
                newResult = Await AkgsmaRateService.Instance.FetchAndRecordRatesAsync(forceFetch)
            End If
            RunOnDispatcher(Sub() UpdateAkgsmaRowsFromResult(newResult))
        Catch ex As Exception
            ' A thrown fetch keeps the screen marked live while rows from an earlier load are
            ' still shown, and marks it not live only when there are none.
            RunOnDispatcher(Sub()
                                AkgsmaStatusMessage = "Warning: " & ex.Message
                                If AkgsmaRates.Count > 0 Then
                                    IsAkgsmaLive = True
                                Else
                                    IsAkgsmaLive = False
                                End If
                            End Sub)
        Finally
            ' Runs whether the fetch succeeded, returned a failed result or threw, so the fetching
            ' indicator is always cleared.
            RunOnDispatcher(Sub() IsFetchingAkgsma = False)
        End Try
    End Sub

End Class

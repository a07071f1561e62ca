''' <summary>
''' Holds shared in-memory copies of master tables such as metals, categories, items, makes,
''' purities, set items, suppliers and customers, along with lookup maps derived from them, so
''' screens can get lists, turn codes into names and read tax rates without querying each time.
''' InitializeCacheProgress loads everything under a lock. It first tries one multi-table query and,
''' if that yields fewer than 15 tables or throws, calls each Refresh method instead; set items are
''' refreshed afterwards on either path. Each Populate method stores its table and builds its maps
''' in new collections before assigning them to the shared fields, and the makes lists are rebuilt
''' whenever makes or set items change. Getter helpers reload their table when it is Nothing,
''' normalise keys to trimmed upper case, and fall back from specific composite keys to broader
''' ones; most database errors are swallowed, leaving earlier cache contents in place.
''' </summary>
Public Class DataCache
#Region "Private Storage"
    ''' <summary>
    ''' Raw tables as handed back by the query layer. Each stays Nothing until a Populate or Refresh
    ''' call stores a non-null result, and many getters treat Nothing as the cue to reload that one
    ''' table on demand.
    ''' </summary>
    Private Shared _metalsTable As DataTable
    Private Shared _categoriesTable As DataTable
    Private Shared _itemsTable As DataTable
    Private Shared _makesTable As DataTable
    Private Shared _tagsTable As DataTable
    Private Shared _puritiesTable As DataTable
    Private Shared _advancesTable As DataTable
    Private Shared _oldGoldRulesTable As DataTable
    Private Shared _usersTable As DataTable
    Private Shared _setItemsTable As DataTable
    Private Shared _suppliersTable As DataTable
    Private Shared _servicesTable As DataTable
    Private Shared _stonesTable As DataTable
    Private Shared _staffTable As DataTable
    Private Shared _customersTable As DataTable
    Private Shared _branchesTable As DataTable
    Private Shared _issueTypesTable As DataTable
    Private Shared _issuePurposesTable As DataTable
    Private Shared _billPuritiesTable As DataTable
    Private Shared _processTable As DataTable
    Private Shared _refineTable As DataTable
    Private Shared _invoiceStylesTable As DataTable
    Private Shared _systemSettingsTable As DataTable
    Private Shared _accountGroupsTable As DataTable
    ''' <summary>
    ''' Only InitializeCacheProgress and Clear take this lock, so those two never interleave; the
    ''' Populate, Refresh and getter methods run without it.
    ''' </summary>
    Private Shared ReadOnly _lockObj As New Object()
    ''' <summary>
    ''' Becomes True once a load reaches its end by either route, even when individual fallback
    ''' refreshes swallowed errors, and returns to False only through Clear.
    ''' </summary>
    Private Shared _isInitialized As Boolean = False
#End Region

#Region "Public Properties"
    Public Shared ReadOnly Property IsInitialized As Boolean
        Get
            Return _isInitialized
        End Get
    End Property

    ''' <summary>
    ''' Connection string of the open company's database, built from the DBHelper settings.
    ''' </summary>
    Public Shared ReadOnly Property ConnectionString As String
        Get
            ' Read through on every access rather than stored, so it reflects whatever DBHelper
            ' reports at the moment of the call.
            Return GarsaVia.DBHelper.GetConnectionString()
        End Get
    End Property

    ''' <summary>
    ''' This getter and the similar plain ones below hand back the field directly: Nothing before
    ''' initialization or after Clear, with no reload attempted. Callers that need on-demand loading
    ''' go through helpers such as GetCustomersList or GetStaffName.
    ''' </summary>
    Public Shared ReadOnly Property CustomersTable As DataTable
        Get
            Return _customersTable
        End Get
    End Property

    Public Shared ReadOnly Property StaffTable As DataTable
        Get
            Return _staffTable
        End Get
    End Property

    Public Shared ReadOnly Property SuppliersTable As DataTable
        Get
            ' Reloads when the table is absent, lacks the AcName column, or has no rows. A
            ' supplier list that is genuinely empty therefore triggers a RefreshSuppliers query on
            ' each read.
            If _suppliersTable Is Nothing OrElse Not _suppliersTable.Columns.Contains("AcName") OrElse _suppliersTable.Rows.Count = 0 Then
                RefreshSuppliers()
            End If
            Return _suppliersTable
        End Get
    End Property

    Public Shared ReadOnly Property ServicesTable As DataTable
        Get
            Return _servicesTable
        End Get
    End Property

    Public Shared ReadOnly Property PuritiesTable As DataTable
        Get
            Return _puritiesTable
        End Get
    End Property

    Public Shared ReadOnly Property CategoriesTable As DataTable
        Get
            Return _categoriesTable
        End Get
    End Property

    Public Shared ReadOnly Property MakesTable As DataTable
        Get
            Return _makesTable
        End Get
    End Property

    Public Shared ReadOnly Property ItemsTable As DataTable
        Get
            Return _itemsTable
        End Get
    End Property

    Public Shared ReadOnly Property BranchesTable As DataTable
        Get
            Return _branchesTable
        End Get
    End Property

    Public Shared ReadOnly Property IssueTypesTable As DataTable
        Get
            Return _issueTypesTable
        End Get
    End Property

    Public Shared ReadOnly Property IssuePurposesTable As DataTable
        Get
            Return _issuePurposesTable
        End Get
    End Property

    Public Shared ReadOnly Property BillPuritiesTable As DataTable
        Get
            Return _billPuritiesTable
        End Get
    End Property

    Public Shared ReadOnly Property ProcessTable As DataTable
        Get
            Return _processTable
        End Get
    End Property

    Public Shared ReadOnly Property RefineTable As DataTable
        Get
            Return _refineTable
        End Get
    End Property

    Public Shared ReadOnly Property InvoiceStylesTable As DataTable
        Get
            Return _invoiceStylesTable
        End Get
    End Property

    Public Shared ReadOnly Property AccountGroupsTable As DataTable
        Get
            Return _accountGroupsTable
        End Get
    End Property

    Public Shared ReadOnly Property SystemSettingsTable As DataTable
        Get
            Return _systemSettingsTable
        End Get
    End Property
#End Region

#Region "Initialization & Refresh"
    ''' <summary>
    ''' Preloads all relevant setup and masters data into static caches, reporting progress through the callback.
    ''' </summary>
    Public Shared Sub InitializeCacheProgress(progressCallback As Action(Of String, Integer))
        ' The lock spans the whole load, so a Clear issued meanwhile waits until both the tables
        ' and the derived maps have been rebuilt.
        SyncLock _lockObj
            Try
                If progressCallback IsNot Nothing Then
                    ' Progress values run 20, 60, 100 on the bulk path; the fallback reports its
                    ' own sequence from 10 to 95 before the final 100.
                    progressCallback.Invoke("Loading all necessary basic data from DB layer...", 20)
                End If

                Dim loadSuccess As Boolean = False
                Try
                    ' Load all basic settings masters in a single trip to the database layer
                    Dim ds = GarsaVia.DBHelper.ExecuteGeneralQueriesDataSet("GET_ALL_BASIC_DATA", Nothing)
                    ' The bulk result is accepted only with at least 15 tables; a shorter or
                    ' missing dataset sends control to the per-table fallback. With 15 to 21
                    ' tables the trailing fields keep their earlier values: 16 tables fill
                    ' everything up to issue purposes, while bill purities, process, refine,
                    ' invoice styles, system settings and account groups stay as they were.
                    If ds IsNot Nothing AndAlso ds.Tables.Count >= 15 Then
                        If progressCallback IsNot Nothing Then
                            ' Metals are populated before purities so that PopulatePurities can
                            ' turn a MetalId into a name through the metal code map without
                            ' another query. PopulateMakes rebuilds the makes cache against
                            ' whatever set-items table is already held; RefreshSetItems below
                            ' rebuilds it again with fresh set items.
                            progressCallback.Invoke("Populating ultra-fast in-memory RAM caches...", 60)
                        End If

                        ' Table 1: METALS (Populates internal dictionaries/lists)
                        If ds.Tables.Count > 0 Then PopulateMetals(ds.Tables(0))
                        ' Table 2: CATEGORIES (Populates internal dictionaries)
                        If ds.Tables.Count > 1 Then PopulateCategories(ds.Tables(1))
                        ' Table 3: ITEMS (Populates internal dictionaries)
                        If ds.Tables.Count > 2 Then PopulateItems(ds.Tables(2))
                        ' Table 4: MAKES (Populates internal dictionaries)
                        If ds.Tables.Count > 3 Then PopulateMakes(ds.Tables(3))
                        ' Table 5: TAGS
                        If ds.Tables.Count > 4 Then _tagsTable = ds.Tables(4)
                        ' Table 6: PURITY (Populates internal dictionaries)
                        If ds.Tables.Count > 5 Then PopulatePurities(ds.Tables(5))
                        ' Table 7: SUPPLIERS
                        If ds.Tables.Count > 6 Then _suppliersTable = ds.Tables(6)
                        ' Table 8: CUSTOMERS
                        If ds.Tables.Count > 7 Then _customersTable = ds.Tables(7)
                        ' Table 9: SERVICES
                        If ds.Tables.Count > 8 Then _servicesTable = ds.Tables(8)
                        ' Table 10: ADVANCES
                        If ds.Tables.Count > 9 Then _advancesTable = ds.Tables(9)
                        ' Table 11: OLD GOLD RULES
                        If ds.Tables.Count > 10 Then _oldGoldRulesTable = ds.Tables(10)
                        ' Table 12: STAFF
                        If ds.Tables.Count > 11 Then _staffTable = ds.Tables(11)
                        ' Table 13: STONES (Populates internal lists)
                        If ds.Tables.Count > 12 Then PopulateStones(ds.Tables(12))
                        ' Table 14: BRANCHES
                        If ds.Tables.Count > 13 Then _branchesTable = ds.Tables(13)
                        ' Table 15: ISSUE TYPES
                        If ds.Tables.Count > 14 Then _issueTypesTable = ds.Tables(14)
                        ' Table 16: ISSUE PURPOSES
                        If ds.Tables.Count > 15 Then _issuePurposesTable = ds.Tables(15)
                        ' Table 17: BILL PURITIES
                        If ds.Tables.Count > 16 Then _billPuritiesTable = ds.Tables(16)
                        ' Table 18: PROCESS LIST
                        If ds.Tables.Count > 17 Then _processTable = ds.Tables(17)
                        ' Table 19: REFINE SETTINGS
                        If ds.Tables.Count > 18 Then _refineTable = ds.Tables(18)
                        ' Table 20: INVOICE STYLES
                        If ds.Tables.Count > 19 Then _invoiceStylesTable = ds.Tables(19)
                        ' Table 21: SYSTEM SETTINGS
                        If ds.Tables.Count > 20 Then _systemSettingsTable = ds.Tables(20)
                        ' Table 22: ACCOUNT GROUPS
                        If ds.Tables.Count > 21 Then _accountGroupsTable = ds.Tables(21)

                        ' Set only after every assignment succeeded. If a populate step throws,
                        ' for instance on a missing column, the tables already assigned stay
                        ' replaced and the fallback below reloads each table individually.
                        loadSuccess = True
                    End If
                Catch ex As Exception
                    ' Silent pass to trigger fallback if there is an issue
                End Try

                ' Each Refresh swallows its own errors, so one failing query does not stop the
                ' rest. RefreshMetals precedes RefreshPurities for the same code-map reason as on
                ' the bulk path. Invoice styles, system settings and account groups have no
                ' refresh call here and keep whatever they held.
                If Not loadSuccess Then
                    If progressCallback IsNot Nothing Then progressCallback.Invoke("Loading Metals & Purities...", 10)
                    RefreshMetals()
                    RefreshPurities()
                    If progressCallback IsNot Nothing Then progressCallback.Invoke("Loading Categories & Taxes...", 25)
                    RefreshCategories()
                    If progressCallback IsNot Nothing Then progressCallback.Invoke("Loading Items & Tags...", 40)
                    RefreshItems()
                    RefreshTags()
                    If progressCallback IsNot Nothing Then progressCallback.Invoke("Loading Makes & Set Items...", 55)
                    RefreshMakes()

                    If progressCallback IsNot Nothing Then progressCallback.Invoke("Loading Suppliers & Services...", 70)
                    RefreshSuppliers()
                    RefreshServices()

                    If progressCallback IsNot Nothing Then progressCallback.Invoke("Loading Advances & Old Gold Rules...", 85)
                    RefreshAdvances()
                    RefreshOldGoldRules()
                    RefreshStones()
                    RefreshUsers()

                    If progressCallback IsNot Nothing Then progressCallback.Invoke("Loading Retail Customers & Staff...", 95)
                    RefreshCustomers()
                    RefreshStaff()
                    RefreshBranches()
                    RefreshIssueTypesAndPurposes()
                    RefreshBillPurities()
                    RefreshProcessAndRefine()
                End If

                ' Runs on both paths once makes are present, so the final makes cache combines set
                ' items with the makes table.
                RefreshSetItems()

                ' Reached even if every fallback query failed silently, so IsInitialized means the
                ' load ran, not that the tables are filled.
                _isInitialized = True
                If progressCallback IsNot Nothing Then
                    progressCallback.Invoke("System ready for high-speed operation!", 100)
                End If
            Catch ex As Exception
                ' Failsafe: report completion even when loading fails
                If progressCallback IsNot Nothing Then
                    ' Only the progress callback sees completion here; _isInitialized keeps its
                    ' previous value.
                    progressCallback.Invoke("System ready!", 100)
                End If
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Preloads all relevant setup and masters data into static caches.
    ''' </summary>
    Public Shared Sub InitializeCache()
        ' Passing Nothing makes every progress report inside the load a no-op.
        InitializeCacheProgress(Nothing)
    End Sub

    Public Shared Sub RefreshAll()
        ' Reloads without calling Clear first, so any table the load does not return keeps its old
        ' contents, and lookup maps are replaced only where a populate step runs.
        InitializeCache()
    End Sub

    Public Shared Sub Clear()
        ' Tables go back to Nothing so the lazy getters reload them, while the derived collections
        ' are emptied in place. Lists already returned by getters are separate copies and are
        ' unaffected.
        SyncLock _lockObj
            _metalsTable = Nothing
            _categoriesTable = Nothing
            _itemsTable = Nothing
            _makesTable = Nothing
            _tagsTable = Nothing
            _puritiesTable = Nothing
            _advancesTable = Nothing
            _oldGoldRulesTable = Nothing
            _usersTable = Nothing
            _setItemsTable = Nothing
            _suppliersTable = Nothing
            _servicesTable = Nothing
            _stonesTable = Nothing
            _staffTable = Nothing
            _customersTable = Nothing
            _branchesTable = Nothing
            _issueTypesTable = Nothing
            _issuePurposesTable = Nothing
            _billPuritiesTable = Nothing
            _processTable = Nothing
            _refineTable = Nothing
            _invoiceStylesTable = Nothing
            _systemSettingsTable = Nothing
            _accountGroupsTable = Nothing
            _cachedMetalsList.Clear()
            _cachedStoneNames.Clear()
            _cachedItemsByMetal.Clear()
            _cachedMakesByMetalItem.Clear()
            _cachedPuritiesByMetal.Clear()
            _metalCodeMap.Clear()
            _itemCodeMap.Clear()
            _makeCodeMap.Clear()
            _setItemsMap.Clear()
            _canEditMap.Clear()
            _itemCategoryMap.Clear()
            _categoryTaxRatesMap.Clear()
            _itemTaxRatesMap.Clear()
            _isInitialized = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds the distinct upper-case metal name list and a MetalId-to-name map. For rows (1, "
    ''' gold "), (2, "Silver") and (3, "GOLD") the list becomes GOLD, SILVER and the map 1→GOLD,
    ''' 2→SILVER, 3→GOLD; a repeated MetalId keeps the last name. A DBNull MetalId makes
    ''' Convert.ToInt32 throw before anything is swapped in.
    ''' </summary>
    Public Shared Sub PopulateMetals(ByVal dt As DataTable)
        If dt Is Nothing Then Return
        _metalsTable = dt
        Dim metalsList As New List(Of String)
        Dim metalCodeMap As New Dictionary(Of Integer, String)
        For Each row As DataRow In dt.Rows
            Dim code As Integer = Convert.ToInt32(row.Item("MetalId"))
            Dim name As String = row.Item("MetalName").ToString().Trim().ToUpper()
            If Not metalsList.Contains(name) Then metalsList.Add(name)
            metalCodeMap(code) = name
        Next
        ' The shared fields keep pointing at the old collections until the loop has finished, then
        ' switch over with one assignment each.
        _cachedMetalsList = metalsList
        _metalCodeMap = metalCodeMap
    End Sub

    Public Shared Sub RefreshMetals()
        Try
            ' Any query error is swallowed, and PopulateMetals ignores a Nothing result, so a
            ' failed refresh keeps the previous metals.
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_METALS", Nothing)
            PopulateMetals(dt)
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    Public Shared ReadOnly Property MetalsTable As DataTable
        Get
            ' Loads on first use only; an empty but non-null table is not reloaded.
            If _metalsTable Is Nothing Then RefreshMetals()
            Return _metalsTable
        End Get
    End Property

    Public Shared Sub PopulateCategories(ByVal dt As DataTable)
        If dt Is Nothing Then Return
        _categoriesTable = dt
        ' Keyed case-insensitively by trimmed upper-case category name, each value being a (GST,
        ' cess) pair. Rows with a blank or null name are skipped.
        Dim taxMap As New Dictionary(Of String, (GstRate As Decimal, CessRate As Decimal))(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In dt.Rows
            Dim catName As String = If(dt.Columns.Contains("CategoryName") AndAlso Not IsDBNull(row("CategoryName")), row("CategoryName").ToString().Trim().ToUpper(), "")
            If String.IsNullOrEmpty(catName) Then Continue For
            Dim gst As Decimal = 0
            Dim cess As Decimal = 0
            ' GSTPercent wins when present. Otherwise CGST plus SGST is used if that sum is
            ' positive, else IGST: CGST 1.5 and SGST 1.5 give 3; CGST 0, SGST 0 and IGST 3 also
            ' give 3; all three null give 0.
            If dt.Columns.Contains("GSTPercent") AndAlso Not IsDBNull(row("GSTPercent")) Then
                gst = Convert.ToDecimal(row("GSTPercent"))
            Else
                Dim cgst As Decimal = If(dt.Columns.Contains("CGST") AndAlso Not IsDBNull(row("CGST")), Convert.ToDecimal(row("CGST")), 0D)
                Dim sgst As Decimal = If(dt.Columns.Contains("SGST") AndAlso Not IsDBNull(row("SGST")), Convert.ToDecimal(row("SGST")), 0D)
                Dim igst As Decimal = If(dt.Columns.Contains("IGST") AndAlso Not IsDBNull(row("IGST")), Convert.ToDecimal(row("IGST")), 0D)
                gst = If(cgst + sgst > 0, cgst + sgst, igst)
            End If
            If dt.Columns.Contains("CessPercent") AndAlso Not IsDBNull(row("CessPercent")) Then
                cess = Convert.ToDecimal(row("CessPercent"))
            End If
            ' A later row with the same name overwrites the earlier pair.
            taxMap(catName) = (gst, cess)
        Next
        _categoryTaxRatesMap = taxMap
        ' GetItemTaxRates caches item rates that come from category rates, so those item rates are
        ' discarded whenever categories are repopulated.
        _itemTaxRatesMap = New Dictionary(Of String, (GstRate As Decimal, CessRate As Decimal))(StringComparer.OrdinalIgnoreCase)
    End Sub

    Public Shared Sub RefreshCategories()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_CATEGORIES", Nothing)
            If dt IsNot Nothing Then
                PopulateCategories(dt)
            End If
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    ''' <summary>
    ''' Derives three maps in one pass: item names per metal, item code to name, and item name to
    ''' category. If code 5 is RING under GOLD and BANGLE under SILVER, the code map holds
    ''' GOLD_5→RING, SILVER_5→BANGLE and 5→RING, because the bare code keeps the first name seen.
    ''' ItemCode must convert to Integer or the pass throws.
    ''' </summary>
    Public Shared Sub PopulateItems(ByVal dt As DataTable)
        If dt Is Nothing Then Return
        _itemsTable = dt
        Dim itemsByMetal As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Dim itemCodeMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim itemCategoryMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim allItemsList As New List(Of String)
        For Each row As DataRow In dt.Rows
            Dim code As Integer = Convert.ToInt32(row.Item("ItemCode"))
            Dim name As String = row.Item("ItemName").ToString().Trim().ToUpper()
            Dim metalName As String = row.Item("MetalName").ToString().Trim().ToUpper()
            Dim categoryName As String = If(dt.Columns.Contains("CategoryName") AndAlso Not IsDBNull(row("CategoryName")), row("CategoryName").ToString().Trim().ToUpper(), "")
            If Not allItemsList.Contains(name) Then allItemsList.Add(name)
            ' The first non-empty category seen for a name is kept; later rows for the same item
            ' name under another category do not change it.
            If Not String.IsNullOrEmpty(name) AndAlso Not String.IsNullOrEmpty(categoryName) AndAlso Not itemCategoryMap.ContainsKey(name) Then
                itemCategoryMap(name) = categoryName
            End If
            If Not itemsByMetal.ContainsKey(metalName) Then itemsByMetal(metalName) = New List(Of String)
            If Not itemsByMetal(metalName).Contains(name) Then itemsByMetal(metalName).Add(name)
            ' The metal-qualified key always takes the latest row, unlike the bare-code key below,
            ' which is written only once.
            itemCodeMap(metalName & "_" & code.ToString()) = name
            If Not itemCodeMap.ContainsKey(code.ToString()) Then itemCodeMap(code.ToString()) = name
        Next
        ' The empty key holds every distinct item name across metals and is the catch-all when
        ' GetItemsByMetal cannot match a metal. Assigning it last overwrites any list that rows
        ' with a blank MetalName had built under the same key.
        itemsByMetal("") = allItemsList
        _cachedItemsByMetal = itemsByMetal
        _itemCodeMap = itemCodeMap
        _itemCategoryMap = itemCategoryMap
    End Sub

    Public Shared Sub RefreshItems()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_ITEMS", Nothing)
            PopulateItems(dt)
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    ''' <summary>
    ''' Maps each make code both bare and prefixed with its metal, with the last row winning for
    ''' each key. Code 7 named PLAIN under GOLD gives the keys 7 and GOLD_7; rows with a blank metal
    ''' add only the bare key.
    ''' </summary>
    Public Shared Sub PopulateMakes(ByVal dt As DataTable)
        If dt Is Nothing Then Return
        _makesTable = dt
        Dim makeCodeMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In dt.Rows
            Dim code As Integer = Convert.ToInt32(row.Item("MakeCode"))
            Dim name As String = row.Item("MakeName").ToString().Trim().ToUpper()
            Dim metalName As String = row.Item("MetalName").ToString().Trim().ToUpper()
            makeCodeMap(code.ToString()) = name
            If Not String.IsNullOrEmpty(metalName) Then
                makeCodeMap(metalName & "_" & code.ToString()) = name
            End If
        Next
        _makeCodeMap = makeCodeMap
        ' The makes lists depend on both this table and the set-items table, so they are rebuilt
        ' whenever either changes.
        RebuildMakesCache()
    End Sub

    Public Shared Sub RefreshMakes()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_MAKES", Nothing)
            PopulateMakes(dt)
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    Public Shared Sub RefreshTags()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_TAGS", Nothing)
            ' Tags have no derived map; only the table is kept, and a Nothing result leaves the
            ' old one.
            If dt IsNot Nothing Then _tagsTable = dt
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    ''' <summary>
    ''' Formats purity add value string into clean numeric format eg: "22.0"
    ''' </summary>
    Public Shared Function FormatPurityNumber(ByVal input As String) As String
        ' Trims, drops one trailing K, and parses with invariant culture first, then the current
        ' culture. Parsed numbers are written with up to two decimals and no trailing zeros: "22K"
        ' gives "22", "22.0" gives "22", "91.60" gives "91.6", "91.666" gives "91.67". Text that
        ' does not parse, such as "abc", comes back trimmed but otherwise unchanged.
        If String.IsNullOrWhiteSpace(input) Then Return ""
        Dim cleanVal As String = input.Trim()
        If cleanVal.EndsWith("K", StringComparison.OrdinalIgnoreCase) Then
            cleanVal = cleanVal.Substring(0, cleanVal.Length - 1).Trim()
        End If
        Dim number As Decimal
        ' NumberStyles.Any also accepts thousands separators and currency symbols, so "1,000"
        ' yields "1000".
        If Decimal.TryParse(cleanVal, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, number) OrElse
           Decimal.TryParse(cleanVal, number) Then
            Return number.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return cleanVal
    End Function

    ''' <summary>
    ''' Groups distinct formatted purities by upper-case metal name. The metal comes from MetalName,
    ''' then from MetalId through ResolveMetalCode, which loads metals itself if the metals table is
    ''' Nothing. Karat is preferred, and Fineness is used when Karat is blank or "0": a row with
    ''' Karat 0 and Fineness 916 contributes "916", while a row with both zero or null contributes
    ''' nothing, though its metal still gets an entry.
    ''' </summary>
    Public Shared Sub PopulatePurities(ByVal dt As DataTable)
        If dt Is Nothing Then Return
        _puritiesTable = dt
        Dim processedMap As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In dt.Rows
            Dim metalName As String = If(IsDBNull(row("MetalName")), "", row("MetalName").ToString().Trim().ToUpper())
            If String.IsNullOrEmpty(metalName) AndAlso row.Table.Columns.Contains("MetalId") Then
                If Not IsDBNull(row("MetalId")) Then
                    metalName = ResolveMetalCode(Convert.ToInt32(row("MetalId"))).Trim().ToUpper()
                End If
            End If
            ' Rows that resolve to no metal are filed under GOLD, so this method never creates an
            ' empty-string key.
            If String.IsNullOrEmpty(metalName) Then metalName = "GOLD"
            If Not processedMap.ContainsKey(metalName) Then processedMap(metalName) = New List(Of String)
            Dim rowKarat As String = ""
            If row.Table.Columns.Contains("Karat") AndAlso Not IsDBNull(row("Karat")) Then
                rowKarat = FormatPurityNumber(row("Karat").ToString())
            End If
            ' The Fineness fallback also covers a Karat such as "0.00", which formats to "0".
            If String.IsNullOrWhiteSpace(rowKarat) OrElse rowKarat = "0" Then
                If row.Table.Columns.Contains("Fineness") AndAlso Not IsDBNull(row("Fineness")) Then
                    rowKarat = FormatPurityNumber(row("Fineness").ToString())
                End If
            End If
            If Not String.IsNullOrWhiteSpace(rowKarat) AndAlso rowKarat <> "0" Then
                If Not processedMap(metalName).Contains(rowKarat) Then processedMap(metalName).Add(rowKarat)
            End If
        Next
        _cachedPuritiesByMetal = processedMap
    End Sub

    ''' <summary>
    ''' As with the other Refresh methods, errors are swallowed and PopulatePurities ignores a
    ''' Nothing table, so the previous purities survive a failed query.
    ''' </summary>
    Public Shared Sub RefreshPurities()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_PURITIES", Nothing)
            PopulatePurities(dt)
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    ''' <summary>
    ''' This and the following simple refreshes replace a single table only when the query returns
    ''' something; an exception or Nothing leaves the previous table in place.
    ''' </summary>
    Public Shared Sub RefreshAdvances()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_ADVANCES", Nothing)
            If dt IsNot Nothing Then _advancesTable = dt
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    Public Shared Sub RefreshOldGoldRules()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_OLD_GOLD_RULES", Nothing)
            If dt IsNot Nothing Then _oldGoldRulesTable = dt
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    Public Shared Sub RefreshUsers()
        Try
            ' Unlike its siblings, this uses the three-argument query call with a leading "COMMON"
            ' argument.
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("COMMON", "GET_USERS", Nothing)
            If dt IsNot Nothing Then _usersTable = dt
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    Public Shared Sub RefreshStaff()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_STAFF", Nothing)
            If dt IsNot Nothing Then _staffTable = dt
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    Public Shared Sub RefreshCustomers()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_CUSTOMERS", Nothing)
            If dt IsNot Nothing Then _customersTable = dt
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    Public Shared Sub RefreshBranches()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_BRANCHES", Nothing)
            If dt IsNot Nothing Then _branchesTable = dt
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    Public Shared Sub RefreshIssueTypesAndPurposes()
        Try
            ' Both queries share one Try, so an exception from the issue-types query skips the
            ' purposes query.
            Dim dt1 As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_ISSUE_TYPES", Nothing)
            If dt1 IsNot Nothing Then _issueTypesTable = dt1
            Dim dt2 As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_ISSUE_PURPOSES", Nothing)
            If dt2 IsNot Nothing Then _issuePurposesTable = dt2
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    Public Shared Sub RefreshBillPurities()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_BILL_PURITIES", Nothing)
            If dt IsNot Nothing Then _billPuritiesTable = dt
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    Public Shared Sub RefreshProcessAndRefine()
        Try
            ' As above, a failure in the process query means the refine settings are not queried.
            Dim dt1 As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_PROCESS_LIST", Nothing)
            If dt1 IsNot Nothing Then _processTable = dt1
            Dim dt2 As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_REFINE_SETTINGS", Nothing)
            If dt2 IsNot Nothing Then _refineTable = dt2
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    ''' <summary>
    ''' Indexes each set-item row by METAL_ITEM_MAKE_BranchId and records its edit flag under the
    ''' same key. A missing or null BranchId counts as 0, and a missing or null Can_Edit counts as
    ''' editable.
    ''' </summary>
    Public Shared Sub RefreshSetItems()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteSettingsAdvanced("SET_ITEMS", "SELECT", Nothing)
            If dt Is Nothing Then Return
            _setItemsTable = dt
            Dim setItemsMap As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
            Dim canEditMap As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
            For Each row As DataRow In dt.Rows
                Dim metal As String = row("MetalName").ToString().Trim().ToUpper()
                Dim item As String = row("ItemName").ToString().Trim().ToUpper()
                Dim make As String = row("MakeName").ToString().Trim().ToUpper()
                Dim bId As Integer = If(dt.Columns.Contains("BranchId") AndAlso Not IsDBNull(row("BranchId")), Convert.ToInt32(row("BranchId")), 0)
                Dim canEdit As Boolean = True
                ' Can_Edit may arrive as a Boolean, a number or text. A Boolean is used directly,
                ' and an integer is editable only when it equals 1, so 2 is not. Other text goes
                ' through Convert.ToBoolean, where "True" or "False" parse and anything else
                ' throws and abandons the whole refresh.
                If dt.Columns.Contains("Can_Edit") AndAlso Not IsDBNull(row("Can_Edit")) Then
                    Dim v = row("Can_Edit")
                    If TypeOf v Is Boolean Then
                        canEdit = CBool(v)
                    Else
                        Dim iv As Integer
                        If Integer.TryParse(v.ToString(), iv) Then
                            canEdit = (iv = 1)
                        Else
                            canEdit = Convert.ToBoolean(v)
                        End If
                    End If
                End If
                ' Each row also seeds the branch-0 key if it is empty, and a row explicitly for
                ' branch 0 always writes that key, so it wins over a borrowed row in any order.
                ' GOLD/RING/PLAIN for branch 3 seeds GOLD_RING_PLAIN_0; a later branch-0 row
                ' replaces it, and an earlier one blocks the seeding.
                Dim key As String = $"{metal}_{item}_{make}_{bId}"
                Dim keyGlobal As String = $"{metal}_{item}_{make}_0"
                setItemsMap(key) = row
                If Not setItemsMap.ContainsKey(keyGlobal) Then setItemsMap(keyGlobal) = row
                canEditMap(key) = canEdit
                If Not canEditMap.ContainsKey(keyGlobal) Then canEditMap(keyGlobal) = canEdit
            Next
            _setItemsMap = setItemsMap
            _canEditMap = canEditMap
            ' Set items feed the makes lists, so those are rebuilt after the new table is stored.
            RebuildMakesCache()
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    ''' <summary>
    ''' Produces make lists under four key shapes: METAL_ITEM, METAL_, _ITEM and the catch-all. Set
    ''' items feed all three specific shapes, while the makes table feeds only METAL_. For set item
    ''' GOLD/RING/PLAIN and make SILVER/CAST the result is GOLD_RING, GOLD_ and _RING → PLAIN,
    ''' SILVER_ → CAST, and both "" and "_" → PLAIN, CAST. Blank make names are skipped.
    ''' </summary>
    Private Shared Sub RebuildMakesCache()
        Try
            Dim makesMap As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
            Dim allMakesList As New List(Of String)
            If _setItemsTable IsNot Nothing Then
                For Each sir As DataRow In _setItemsTable.Rows
                    Dim m As String = sir("MetalName").ToString().Trim().ToUpper()
                    Dim i As String = sir("ItemName").ToString().Trim().ToUpper()
                    Dim mk As String = sir("MakeName").ToString().Trim().ToUpper()
                    If String.IsNullOrWhiteSpace(mk) Then Continue For
                    If Not allMakesList.Contains(mk) Then allMakesList.Add(mk)
                    Dim key1 As String = $"{m}_{i}"
                    If Not makesMap.ContainsKey(key1) Then makesMap(key1) = New List(Of String)
                    If Not makesMap(key1).Contains(mk) Then makesMap(key1).Add(mk)
                    Dim key2 As String = $"{m}_"
                    If Not makesMap.ContainsKey(key2) Then makesMap(key2) = New List(Of String)
                    If Not makesMap(key2).Contains(mk) Then makesMap(key2).Add(mk)
                    Dim key3 As String = $"_{i}"
                    If Not makesMap.ContainsKey(key3) Then makesMap(key3) = New List(Of String)
                    If Not makesMap(key3).Contains(mk) Then makesMap(key3).Add(mk)
                Next
            End If
            If _makesTable IsNot Nothing Then
                For Each mr As DataRow In _makesTable.Rows
                    Dim m As String = mr("MetalName").ToString().Trim().ToUpper()
                    Dim mk As String = mr("MakeName").ToString().Trim().ToUpper()
                    If String.IsNullOrWhiteSpace(mk) Then Continue For
                    If Not allMakesList.Contains(mk) Then allMakesList.Add(mk)
                    Dim key4 As String = $"{m}_"
                    If Not makesMap.ContainsKey(key4) Then makesMap(key4) = New List(Of String)
                    If Not makesMap(key4).Contains(mk) Then makesMap(key4).Add(mk)
                Next
            End If
            ' "_" is the key a lookup with blank metal and blank item builds, so it points at the
            ' same all-makes list as "", overriding anything set items stored there.
            makesMap("") = allMakesList
            makesMap("_") = allMakesList
            _cachedMakesByMetalItem = makesMap
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    ''' <summary>
    ''' A result is accepted only if it has the AcName column. Without it the purchase-side query is
    ''' tried, and if that also lacks the column the previous table stays. An exception from the
    ''' first query skips the second because both share one Try.
    ''' </summary>
    Public Shared Sub RefreshSuppliers()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_SUPPLIERS", Nothing)
            If dt IsNot Nothing AndAlso dt.Columns.Contains("AcName") Then
                _suppliersTable = dt
            Else
                ' Fallback to the purchase query
                dt = GarsaVia.DBHelper.ExecutePurchaseGen("GET_SUPPLIERS", Nothing)
                If dt IsNot Nothing AndAlso dt.Columns.Contains("AcName") Then
                    _suppliersTable = dt
                End If
            End If
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    Public Shared Sub RefreshServices()
        Try
            ' Services come from the settings call with a "SELECT" action rather than from the
            ' general query set used by most refreshes.
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteSettingsAdvanced("SERVICE", "SELECT", Nothing)
            If dt IsNot Nothing Then _servicesTable = dt
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub
#End Region

#Region "Typed Getter Helpers"
    ''' <summary>
    ''' Returns a fresh copy of the distinct metal names, so callers may change it freely; the list
    ''' is empty when no metals loaded.
    ''' </summary>
    Public Shared Function GetMetalsByCategory(ByVal categoryName As String) As List(Of String)
        If _metalsTable Is Nothing Then RefreshMetals()
        If _cachedMetalsList.Count > 0 Then Return New List(Of String)(_cachedMetalsList)
        Return New List(Of String)
    End Function

    ''' <summary>
    ''' Checks if the specified category is a diamond/stone category from the categories table.
    ''' </summary>
    Public Shared Function IsDiamondCategory(ByVal categoryName As String) As Boolean
        ' A category counts as diamond when its row has IsDiamond 1 or CategoryType DIAMOND.
        ' Otherwise the name decides, including when the row is missing or the lookup throws:
        ' "DIAMOND RING" is true even with IsDiamond 0, and "GOLD RING" with no flags is false.
        ' Single quotes are doubled so the name stays a valid Select literal.
        If String.IsNullOrWhiteSpace(categoryName) Then Return False

        Try
            If _categoriesTable Is Nothing Then
                RefreshCategories()
            End If

            If _categoriesTable IsNot Nothing Then
                Dim rows As DataRow() = _categoriesTable.Select($"CategoryName = '{categoryName.Replace("'", "''")}'")
                If rows.Length > 0 Then
                    Dim row As DataRow = rows(0)
                    If _categoriesTable.Columns.Contains("IsDiamond") AndAlso Not IsDBNull(row("IsDiamond")) AndAlso Convert.ToInt32(row("IsDiamond")) = 1 Then
                        Return True
                    End If
                    If _categoriesTable.Columns.Contains("CategoryType") AndAlso Not IsDBNull(row("CategoryType")) AndAlso String.Equals(row("CategoryType").ToString(), "DIAMOND", StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            ' Ignore
        End Try

        Return categoryName.ToUpper().Contains("DIAMOND")
    End Function

    ''' <summary>
    ''' Checks if the specified category is an old gold category type.
    ''' </summary>
    Public Shared Function IsOldCategory(ByVal categoryName As String) As Boolean
        ' Returns True only for a matched row whose trimmed CategoryType is OLD, ignoring case.
        ' When the Select finds nothing, the rows are scanned with trimmed, case-insensitive
        ' names, so " old gold " still matches a row named OLD GOLD. A missing CategoryType
        ' column, a null type or a lookup error gives False.
        If String.IsNullOrWhiteSpace(categoryName) Then Return False

        Try
            If _categoriesTable Is Nothing Then
                RefreshCategories()
            End If

            If _categoriesTable IsNot Nothing Then
                Dim rows As DataRow() = _categoriesTable.Select($"CategoryName = '{categoryName.Replace("'", "''")}'")
                If rows.Length = 0 Then
                    ' Try case-insensitive match
                    For Each row As DataRow In _categoriesTable.Rows
                        If String.Equals(If(row("CategoryName") IsNot DBNull.Value, row("CategoryName").ToString().Trim(), ""), categoryName.Trim(), StringComparison.OrdinalIgnoreCase) Then
                            rows = New DataRow() {row}
                            Exit For
                        End If
                    Next
                End If

                If rows.Length > 0 Then
                    Dim row As DataRow = rows(0)
                    If _categoriesTable.Columns.Contains("CategoryType") AndAlso Not IsDBNull(row("CategoryType")) Then
                        Return String.Equals(row("CategoryType").ToString().Trim(), "OLD", StringComparison.OrdinalIgnoreCase)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Ignore
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Checks if add weight is allowed for the specified category.
    ''' </summary>
    Public Shared Function IsAddWtAllowedForCategory(ByVal categoryName As String) As Boolean
        ' Defaults to allowing: a blank name, no matching row, a missing or null AllowAddWeight,
        ' or an error all give True. Only a stored value other than 1, such as 0, returns False.
        If String.IsNullOrWhiteSpace(categoryName) Then Return True

        Try
            If _categoriesTable Is Nothing Then
                RefreshCategories()
            End If

            If _categoriesTable IsNot Nothing Then
                Dim rows As DataRow() = _categoriesTable.Select($"CategoryName = '{categoryName.Replace("'", "''")}'")
                If rows.Length > 0 Then
                    Dim row As DataRow = rows(0)
                    If _categoriesTable.Columns.Contains("AllowAddWeight") AndAlso Not IsDBNull(row("AllowAddWeight")) Then
                        Return Convert.ToInt32(row("AllowAddWeight")) = 1
                    End If
                End If
            End If
        Catch ex As Exception
            ' Ignore
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Gets CGST, SGST and IGST percentages for the specified category from the Categories table.
    ''' </summary>
    Public Shared Function GetCategoryGstRates(ByVal categoryName As String) As (CGST As Decimal, SGST As Decimal, IGST As Decimal)
        ' Reads CGST, SGST and IGST from the category row, then fills gaps in this order:
        ' GSTPercent into IGST, the category tax map or its query, the first positive GSTPercent
        ' when the table has no CategoryName column, CGST plus SGST into IGST, and finally halving
        ' IGST. Row CGST 1.5 and SGST 1.5 gives (1.5, 1.5, 3); a row with only GSTPercent 3 also
        ' gives (1.5, 1.5, 3).
        Dim cgstRate As Decimal = 0
        Dim sgstRate As Decimal = 0
        Dim igstRate As Decimal = 0

        If Not String.IsNullOrWhiteSpace(categoryName) Then
            Try
                If _categoriesTable Is Nothing Then
                    RefreshCategories()
                End If

                If _categoriesTable IsNot Nothing Then
                    Dim rows As DataRow() = _categoriesTable.Select($"CategoryName = '{categoryName.Replace("'", "''")}'")
                    If rows.Length = 0 Then
                        For Each row As DataRow In _categoriesTable.Rows
                            If String.Equals(If(row("CategoryName") IsNot DBNull.Value, row("CategoryName").ToString().Trim(), ""), categoryName, StringComparison.OrdinalIgnoreCase) Then
                                rows = New DataRow() {row}
                                Exit For
                            End If
                        Next
                    End If
                    If rows.Length > 0 Then
                        Dim row As DataRow = rows(0)
                        If row.Table.Columns.Contains("CGST") AndAlso Not IsDBNull(row("CGST")) Then cgstRate = Convert.ToDecimal(row("CGST"))
                        If row.Table.Columns.Contains("SGST") AndAlso Not IsDBNull(row("SGST")) Then sgstRate = Convert.ToDecimal(row("SGST"))
                        If row.Table.Columns.Contains("IGST") AndAlso Not IsDBNull(row("IGST")) Then igstRate = Convert.ToDecimal(row("IGST"))

                        ' Fallback for GSTPercent column override if IGST is 0
                        If igstRate = 0 AndAlso row.Table.Columns.Contains("GSTPercent") AndAlso Not IsDBNull(row("GSTPercent")) Then
                            igstRate = Convert.ToDecimal(row("GSTPercent"))
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Ignore
            End Try

            ' Fallback for category GST using the tax map
            If igstRate = 0 AndAlso cgstRate = 0 AndAlso sgstRate = 0 Then
                Dim fallbackGst As Decimal = 0
                Dim fallbackCess As Decimal = 0
                ' GetCategoryTaxRates reports success for a zero rate too, so the positive check
                ' keeps a zero from counting as a found rate; this path may run a database query.
                If GetCategoryTaxRates(categoryName, fallbackGst, fallbackCess) AndAlso fallbackGst > 0 Then
                    igstRate = fallbackGst
                End If
            End If
        End If

        ' First row with valid GSTPercent fallback when the table has no category names to match
        If igstRate = 0 AndAlso cgstRate = 0 AndAlso sgstRate = 0 AndAlso Not String.IsNullOrWhiteSpace(categoryName) Then
            ' A table without a CategoryName column makes the Select above throw, and the catch
            ' absorbs it; this loop then takes the first positive GSTPercent from any row as a
            ' table-wide rate.
            If _categoriesTable IsNot Nothing AndAlso Not _categoriesTable.Columns.Contains("CategoryName") Then
                For Each row As DataRow In _categoriesTable.Rows
                    If row.Table.Columns.Contains("GSTPercent") AndAlso Not IsDBNull(row("GSTPercent")) Then
                        Dim p As Decimal = Convert.ToDecimal(row("GSTPercent"))
                        If p > 0 Then
                            igstRate = p
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        If igstRate = 0 Then
            If cgstRate > 0 OrElse sgstRate > 0 Then
                ' Combine CGST/SGST when IGST is missing
                igstRate = cgstRate + sgstRate
            End If
        End If

        ' Split combined GSTPercent into standard 50/50 breakdown if sub-components are 0
        If cgstRate = 0 AndAlso sgstRate = 0 AndAlso igstRate > 0 Then
            ' Math.Round uses banker's rounding by default, so IGST 3.05 splits into 1.52 and
            ' 1.52, and IGST 3 into 1.5 and 1.5; the halves may sum to less than IGST.
            cgstRate = Math.Round(igstRate / 2, 2)
            sgstRate = Math.Round(igstRate / 2, 2)
        End If

        Return (cgstRate, sgstRate, igstRate)
    End Function

    ''' <summary>
    ''' Gets the category name mapped exactly to the specific item name.
    ''' </summary>
    Public Shared Function GetCategoryNameForItem(ByVal itemName As String) As String
        ' Matches on the trimmed upper-case name. The in-memory map answers first; otherwise one
        ' scalar query runs and a non-empty answer is added to the map. Empty or failed answers
        ' are not stored, so an unknown item queries again on every call.
        If String.IsNullOrWhiteSpace(itemName) Then Return ""
        Dim upperName As String = itemName.Trim().ToUpper()

        ' Loads items only when the table is Nothing; a loaded table that lacks the item goes
        ' straight to the query.
        If _itemsTable Is Nothing Then RefreshItems()

        If _itemCategoryMap.ContainsKey(upperName) Then
            Return _itemCategoryMap(upperName)
        End If

        ' In-memory map populated during DataCache retrieval
        ' If not found, fall back to a direct query for the category mapping
        Try
            Dim categoryNameObj = GarsaVia.DBHelper.ExecuteRetailScalar("GET_ITEM_CATEGORY", New With {.ItemName = upperName})
            If categoryNameObj IsNot Nothing AndAlso Not IsDBNull(categoryNameObj) Then
                Dim categoryName As String = Convert.ToString(categoryNameObj).Trim().ToUpper()
                If Not String.IsNullOrEmpty(categoryName) Then
                    _itemCategoryMap(upperName) = categoryName
                    Return categoryName
                End If
            End If
        Catch ex As Exception
            ' Fallback to empty on error
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Returns GST percent from Categories if a match is found, otherwise falls back to the query GET_CATEGORY_TAX_RATES
    ''' </summary>
    Public Shared Function GetCategoryTaxRates(ByVal categoryName As String, ByRef gstPercent As Decimal, ByRef cessPercent As Decimal) As Boolean
        ' Answers from the category tax map filled by PopulateCategories, then from a
        ' GET_CATEGORY_TAX_RATES query whose first row is cached under the upper-case name. True
        ' means rates were found, even if they are zero.
        If String.IsNullOrWhiteSpace(categoryName) Then Return False
        Dim upperCategoryName As String = categoryName.Trim().ToUpper()

        If _categoriesTable Is Nothing Then RefreshCategories()

        If _categoryTaxRatesMap.ContainsKey(upperCategoryName) Then
            Dim rates = _categoryTaxRatesMap(upperCategoryName)
            gstPercent = rates.GstRate
            cessPercent = rates.CessRate
            Return True
        End If

        ' Fallback to a direct query for the tax rates
        Try
            ' Only the first row counts, and both GSTPercent and CessPercent must convert, or the
            ' catch leads to False.
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteRetail("GET_CATEGORY_TAX_RATES", New With {.CategoryName = upperCategoryName})
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                gstPercent = Convert.ToDecimal(dt.Rows(0)("GSTPercent"))
                cessPercent = Convert.ToDecimal(dt.Rows(0)("CessPercent"))
                _categoryTaxRatesMap(upperCategoryName) = (gstPercent, cessPercent)
                Return True
            End If
        Catch ex As Exception
            ' Fallback on query error
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns GST and cess percent for an item via its category, otherwise falls back to the query GET_ITEM_TAX_RATES
    ''' </summary>
    Public Shared Function GetItemTaxRates(ByVal itemName As String, ByRef gstPercent As Decimal, ByRef cessPercent As Decimal) As Boolean
        ' Tries three sources in order and caches any success per item: the item cache, the item's
        ' category through GetCategoryNameForItem and GetCategoryTaxRates, then a
        ' GET_ITEM_TAX_RATES query. If RING maps to a category with GST 3 and cess 0, the first
        ' call stores RING → (3, 0) and later calls return it without touching categories.
        If String.IsNullOrWhiteSpace(itemName) Then Return False
        Dim upperItemName As String = itemName.Trim().ToUpper()

        ' This map is filled only by lookups. Clear empties it, and repopulating categories
        ' replaces it.
        If _itemTaxRatesMap.ContainsKey(upperItemName) Then
            Dim rates = _itemTaxRatesMap(upperItemName)
            gstPercent = rates.GstRate
            cessPercent = rates.CessRate
            Return True
        End If

        ' Try getting tax rates via the mapped category name
        Dim catName As String = GetCategoryNameForItem(upperItemName)
        ' The category route can itself run two queries, one for the category name and one for its
        ' rates, before the item query is tried.
        If Not String.IsNullOrEmpty(catName) AndAlso GetCategoryTaxRates(catName, gstPercent, cessPercent) Then
            _itemTaxRatesMap(upperItemName) = (gstPercent, cessPercent)
            Return True
        End If

        ' Fallback to a direct item query
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteRetail("GET_ITEM_TAX_RATES", New With {.ItemName = upperItemName})
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                gstPercent = Convert.ToDecimal(dt.Rows(0)("GSTPercent"))
                cessPercent = Convert.ToDecimal(dt.Rows(0)("CessPercent"))
                _itemTaxRatesMap(upperItemName) = (gstPercent, cessPercent)
                Return True
            End If
        Catch ex As Exception
            ' Fallback
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns a copy of the item names for a metal. A numeric argument is taken as a MetalId, so
    ''' "1" becomes GOLD when metal 1 is GOLD. Nothing, a blank or an unknown metal returns the
    ''' all-items list held under the empty key.
    ''' </summary>
    Public Shared Function GetItemsByMetal(ByVal metalName As String) As List(Of String)
        If _itemsTable Is Nothing Then RefreshItems()
        ' Resolve numeric metal ID to name first
        Dim key As String = If(metalName, "").Trim().ToUpper()
        If IsNumeric(key) Then
            Dim mName As String = ResolveMetalCode(Convert.ToInt32(key))
            If Not String.IsNullOrEmpty(mName) Then key = mName.Trim().ToUpper()
        End If
        If _cachedItemsByMetal.ContainsKey(key) Then
            Return New List(Of String)(_cachedItemsByMetal(key))
        ElseIf _cachedItemsByMetal.ContainsKey("") Then
            Return New List(Of String)(_cachedItemsByMetal(""))
        End If
        Return New List(Of String)
    End Function

    ''' <summary>
    ''' Resolves numeric metal and item codes to names, then tries METAL_ITEM, METAL_, _ITEM and
    ''' finally all makes, skipping empty lists. GOLD with RING but no GOLD_RING entry falls to
    ''' GOLD_; a blank metal with item ANKLET gets the _ANKLET list if any, otherwise the all-makes
    ''' list held under "_".
    ''' </summary>
    Public Shared Function GetMakesByMetalAndItem(ByVal metalName As String, ByVal itemName As String) As List(Of String)
        If _makesTable Is Nothing Then RefreshMakes()

        Dim mKey As String = If(metalName, "").Trim().ToUpper()
        If IsNumeric(mKey) Then
            Dim mName As String = ResolveMetalCode(Convert.ToInt32(mKey))
            If Not String.IsNullOrEmpty(mName) Then mKey = mName.Trim().ToUpper()
        End If

        Dim iKey As String = If(itemName, "").Trim().ToUpper()
        If IsNumeric(iKey) Then
            ' The item code is resolved within the metal just resolved, so code 5 with GOLD picks
            ' GOLD_5 before falling back to the bare code.
            Dim iName As String = ResolveItemCode(Convert.ToInt32(iKey), mKey)
            If Not String.IsNullOrEmpty(iName) Then iKey = iName.Trim().ToUpper()
        End If

        Dim key1 As String = $"{mKey}_{iKey}"
        If _cachedMakesByMetalItem.ContainsKey(key1) AndAlso _cachedMakesByMetalItem(key1).Count > 0 Then
            Return New List(Of String)(_cachedMakesByMetalItem(key1))
        End If

        Dim key2 As String = $"{mKey}_"
        If _cachedMakesByMetalItem.ContainsKey(key2) AndAlso _cachedMakesByMetalItem(key2).Count > 0 Then
            Return New List(Of String)(_cachedMakesByMetalItem(key2))
        End If

        Dim key3 As String = $"_{iKey}"
        If _cachedMakesByMetalItem.ContainsKey(key3) AndAlso _cachedMakesByMetalItem(key3).Count > 0 Then
            Return New List(Of String)(_cachedMakesByMetalItem(key3))
        End If

        If _cachedMakesByMetalItem.ContainsKey("") Then
            Return New List(Of String)(_cachedMakesByMetalItem(""))
        End If
        Return New List(Of String)
    End Function

    Public Shared Function GetPuritiesByMetal(ByVal metalName As String) As List(Of String)
        If _puritiesTable Is Nothing Then RefreshPurities()
        ' Only Nothing defaults to GOLD. An empty string stays empty and looks up the empty key,
        ' which PopulatePurities does not create, so the result is an empty list.
        Dim key As String = If(metalName, "GOLD").Trim().ToUpper()
        If IsNumeric(key) Then
            Dim mName As String = ResolveMetalCode(Convert.ToInt32(key))
            If Not String.IsNullOrEmpty(mName) Then key = mName.Trim().ToUpper()
        End If
        Dim resultList As New List(Of String)
        If _cachedPuritiesByMetal.ContainsKey(key) AndAlso _cachedPuritiesByMetal(key).Count > 0 Then
            ' Values are re-formatted and deduplicated in stored order; PopulatePurities already
            ' formats them, so formatting again leaves them unchanged.
            For Each rawVal In _cachedPuritiesByMetal(key)
                Dim formatted = FormatPurityNumber(rawVal)
                If Not String.IsNullOrWhiteSpace(formatted) AndAlso Not resultList.Contains(formatted) Then resultList.Add(formatted)
            Next
        ElseIf _cachedPuritiesByMetal.ContainsKey("") AndAlso _cachedPuritiesByMetal("").Count > 0 Then
            For Each rawVal In _cachedPuritiesByMetal("")
                Dim formatted = FormatPurityNumber(rawVal)
                If Not String.IsNullOrWhiteSpace(formatted) AndAlso Not resultList.Contains(formatted) Then resultList.Add(formatted)
            Next
        End If
        Return resultList
    End Function

    ''' <summary>
    ''' Lists AdvName for each advance row in table order; an error partway through returns the
    ''' names gathered so far.
    ''' </summary>
    Public Shared Function GetAdvanceNames() As List(Of String)
        Dim names As New List(Of String)
        If _advancesTable Is Nothing Then RefreshAdvances()
        If _advancesTable Is Nothing Then Return names
        Try
            For Each row As DataRow In _advancesTable.Rows
                names.Add(row("AdvName").ToString())
            Next
        Catch ex As Exception
            ' Ignore
        End Try
        Return names
    End Function

    ''' <summary>
    ''' Unknown codes give an empty string, which callers such as GetItemsByMetal treat as keeping
    ''' the original key.
    ''' </summary>
    Public Shared Function ResolveMetalCode(ByVal code As Integer) As String
        If _metalsTable Is Nothing Then RefreshMetals()
        If _metalCodeMap.ContainsKey(code) Then Return _metalCodeMap(code)
        Return ""
    End Function

    ''' <summary>
    ''' Tries METAL_code first, then the bare code, which holds the first item seen with that code.
    ''' With GOLD_5 → RING and SILVER_5 → BANGLE, (5, "SILVER") gives BANGLE and (5, "COPPER") gives
    ''' RING.
    ''' </summary>
    Public Shared Function ResolveItemCode(ByVal code As Integer, ByVal metalName As String) As String
        If _itemsTable Is Nothing Then RefreshItems()
        Dim compKey As String = $"{If(metalName, "").Trim().ToUpper()}_{code}"
        If _itemCodeMap.ContainsKey(compKey) Then Return _itemCodeMap(compKey)
        If _itemCodeMap.ContainsKey(code.ToString()) Then Return _itemCodeMap(code.ToString())
        Return ""
    End Function

    ''' <summary>
    ''' Tries the most specific key first: (7, "GOLD", "RING") checks GOLD_RING_7, then GOLD_7, then
    ''' 7, and returns an empty string if none is present.
    ''' </summary>
    Public Shared Function ResolveMakeCode(ByVal code As Integer, ByVal metalName As String, ByVal itemName As String) As String
        If _makesTable Is Nothing Then RefreshMakes()
        Dim compKey1 As String = $"{If(metalName, "").Trim().ToUpper()}_{If(itemName, "").Trim().ToUpper()}_{code}"
        If _makeCodeMap.ContainsKey(compKey1) Then Return _makeCodeMap(compKey1)
        Dim compKey2 As String = $"{If(metalName, "").Trim().ToUpper()}_{code}"
        If _makeCodeMap.ContainsKey(compKey2) Then Return _makeCodeMap(compKey2)
        If _makeCodeMap.ContainsKey(code.ToString()) Then Return _makeCodeMap(code.ToString())
        Return ""
    End Function

    ''' <summary>
    ''' Keeps distinct upper-case stone names in table order.
    ''' </summary>
    Public Shared Sub PopulateStones(ByVal dt As DataTable)
        If dt Is Nothing Then Return
        _stonesTable = dt
        Dim stonesList As New List(Of String)
        For Each row As DataRow In dt.Rows
            Dim name As String = row("StoneName").ToString().Trim().ToUpper()
            If Not stonesList.Contains(name) Then stonesList.Add(name)
        Next
        _cachedStoneNames = stonesList
    End Sub

    Public Shared Sub RefreshStones()
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_STONES", Nothing)
            PopulateStones(dt)
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    ''' <summary>
    ''' Loads on first use and hands back a copy, so callers cannot change the cache through it.
    ''' </summary>
    Public Shared Function GetStoneNames() As List(Of String)
        If _stonesTable Is Nothing Then RefreshStones()
        Return New List(Of String)(_cachedStoneNames)
    End Function

    ''' <summary>
    ''' Builds a pick list for old-purchase entries: names of OLD-type categories, then item names
    ''' belonging to those categories, deduplicated. A passed collection is cleared and receives the
    ''' OLD categories flagged IsDiamond. If nothing qualifies, every category name is returned
    ''' instead.
    ''' </summary>
    Public Shared Function GetOldPurchaseItems(Optional ByVal diamondCategories As ICollection(Of String) = Nothing) As List(Of String)
        Dim items As New List(Of String)
        If diamondCategories IsNot Nothing Then diamondCategories.Clear()
        If _categoriesTable Is Nothing Then RefreshCategories()
        If _itemsTable Is Nothing Then RefreshItems()
        Try
            If _categoriesTable IsNot Nothing Then
                Dim catRows() As DataRow = _categoriesTable.Select("CategoryType = 'OLD'")
                For Each row As DataRow In catRows
                    Dim catName As String = row("CategoryName").ToString().Trim().ToUpper()
                    If Not items.Contains(catName) Then items.Add(catName)
                    ' Convert.ToBoolean accepts a Boolean or a numeric flag, so IsDiamond 1 and
                    ' True both count.
                    If diamondCategories IsNot Nothing AndAlso _categoriesTable.Columns.Contains("IsDiamond") AndAlso Not IsDBNull(row("IsDiamond")) AndAlso Convert.ToBoolean(row("IsDiamond")) Then
                        If Not diamondCategories.Contains(catName) Then diamondCategories.Add(catName)
                    End If
                Next
            End If
            If _itemsTable IsNot Nothing AndAlso _categoriesTable IsNot Nothing Then
                Dim oldCatRows() As DataRow = _categoriesTable.Select("CategoryType = 'OLD'")
                For Each catRow As DataRow In oldCatRows
                    Dim catId As Integer = Convert.ToInt32(catRow("CategoryId"))
                    ' Items link to categories by CategoryId; if either table lacks that column
                    ' the lookup throws, and the catch returns the names collected so far.
                    Dim itemRows() As DataRow = _itemsTable.Select($"CategoryId = {catId}")
                    For Each itemRow As DataRow In itemRows
                        Dim itemName As String = itemRow("ItemName").ToString().Trim().ToUpper()
                        If Not items.Contains(itemName) Then items.Add(itemName)
                    Next
                Next
            End If
        Catch ex As Exception
            ' Ignore
        End Try
        ' The all-categories fallback also applies when an exception left the list empty.
        If items.Count = 0 AndAlso _categoriesTable IsNot Nothing Then
            For Each row As DataRow In _categoriesTable.Rows
                Dim name As String = row("CategoryName").ToString().Trim().ToUpper()
                If Not items.Contains(name) Then items.Add(name)
            Next
        End If
        Return items
    End Function

    ''' <summary>
    ''' Finds the metal for a name that may be a category or an item, then returns that metal's
    ''' formatted purities. The metal comes from a category with that name, then from the item's
    ''' category, then from the first metal whose name occurs inside the text, so "OLD GOLD" matches
    ''' GOLD.
    ''' </summary>
    Public Shared Function GetOldPurchasePurities(ByVal itemName As String) As List(Of String)
        Dim purities As New List(Of String)
        If _categoriesTable Is Nothing Then RefreshCategories()
        If _itemsTable Is Nothing Then RefreshItems()
        If _puritiesTable Is Nothing Then RefreshPurities()
        Dim metalId As Integer = 0
        Dim iName As String = If(itemName, "").Trim().ToUpper()
        Try
            If Not String.IsNullOrEmpty(iName) Then
                If _categoriesTable IsNot Nothing Then
                    Dim catRows() As DataRow = _categoriesTable.Select($"CategoryName = '{iName.Replace("'", "''")}'")
                    If catRows.Length > 0 AndAlso Not IsDBNull(catRows(0)("MetalId")) Then metalId = Convert.ToInt32(catRows(0)("MetalId"))
                End If
                If metalId = 0 AndAlso _itemsTable IsNot Nothing Then
                    Dim itemRows() As DataRow = _itemsTable.Select($"ItemName = '{iName.Replace("'", "''")}'")
                    If itemRows.Length > 0 AndAlso _categoriesTable IsNot Nothing Then
                        ' The item's CategoryId is looked up in categories so the item borrows
                        ' that category's MetalId.
                        Dim catId As Integer = Convert.ToInt32(itemRows(0)("CategoryId"))
                        Dim catRows() As DataRow = _categoriesTable.Select($"CategoryId = {catId}")
                        If catRows.Length > 0 AndAlso Not IsDBNull(catRows(0)("MetalId")) Then metalId = Convert.ToInt32(catRows(0)("MetalId"))
                    End If
                End If
                If metalId = 0 Then
                    If _metalsTable Is Nothing Then RefreshMetals()
                    If _metalsTable IsNot Nothing Then
                        For Each mrow As DataRow In _metalsTable.Rows
                            Dim mName As String = If(IsDBNull(mrow("MetalName")), "", mrow("MetalName").ToString().Trim().ToUpper())
                            ' Substring matching follows table order, so a name containing two
                            ' metal names takes whichever metal row comes first.
                            If Not String.IsNullOrEmpty(mName) AndAlso iName.Contains(mName) Then
                                metalId = Convert.ToInt32(mrow("MetalId"))
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            ' With no metal found, an empty name is passed, which GetPuritiesByMetal answers from
            ' the empty key.
            Dim metalPurities As List(Of String) = GetPuritiesByMetal(If(metalId > 0, ResolveMetalCode(metalId), ""))
            For Each purityVal In metalPurities
                Dim formatted = FormatPurityNumber(purityVal)
                If Not String.IsNullOrWhiteSpace(formatted) AndAlso Not purities.Contains(formatted) Then purities.Add(formatted)
            Next
        Catch ex As Exception
            ' Ignore
        End Try
        Return purities
    End Function

    ''' <summary>
    ''' Returns the first row whose AdvName equals the trimmed name, or Nothing. The row belongs to
    ''' the cached table, so edits to it change the cache.
    ''' </summary>
    Public Shared Function GetAdvanceDetails(ByVal advName As String) As DataRow
        If _advancesTable Is Nothing Then RefreshAdvances()
        If _advancesTable Is Nothing OrElse String.IsNullOrWhiteSpace(advName) Then Return Nothing
        Try
            Dim rows As DataRow() = _advancesTable.Select($"AdvName = '{advName.Trim().Replace("'", "''")}'")
            If rows.Length > 0 Then Return rows(0)
        Catch ex As Exception
            ' Ignore
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up by trimmed StaffCode; an unknown code, a null name or an error gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetStaffName(ByVal staffCode As String) As String
        If _staffTable Is Nothing Then RefreshStaff()
        If _staffTable Is Nothing OrElse String.IsNullOrWhiteSpace(staffCode) Then Return ""
        Try
            Dim escCode As String = staffCode.Trim().Replace("'", "''")
            Dim rows As DataRow() = _staffTable.Select($"StaffCode = '{escCode}'")
            If rows.Length > 0 AndAlso Not IsDBNull(rows(0)("StaffName")) Then Return Convert.ToString(rows(0)("StaffName"))
        Catch ex As Exception
            ' Ignore
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Tries the branch-specific key, then the branch-0 key built by RefreshSetItems, and reloads
    ''' set items when the map is empty. GOLD/RING/PLAIN for branch 3 uses the branch-3 row if one
    ''' exists, otherwise the explicit or seeded branch-0 row; a combination absent from set items
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetSetItemRow(ByVal metal As String, ByVal item As String, ByVal make As String, ByVal branchId As Integer) As DataRow
        If _setItemsTable Is Nothing OrElse _setItemsMap.Count = 0 Then RefreshSetItems()
        Dim mStr As String = If(metal, "").Trim().ToUpper()
        Dim iStr As String = If(item, "").Trim().ToUpper()
        Dim mkStr As String = If(make, "").Trim().ToUpper()
        Dim key As String = $"{mStr}_{iStr}_{mkStr}_{branchId}"
        If _setItemsMap.ContainsKey(key) Then Return _setItemsMap(key)
        Dim globalKey As String = $"{mStr}_{iStr}_{mkStr}_0"
        If _setItemsMap.ContainsKey(globalKey) Then Return _setItemsMap(globalKey)
        Return Nothing
    End Function

    Public Shared Function CanEditSetItem(ByVal metal As String, ByVal item As String, ByVal make As String, ByVal branchId As Integer) As Boolean
        ' Any blank part counts as editable, decided before the cache is consulted.
        If String.IsNullOrWhiteSpace(metal) OrElse String.IsNullOrWhiteSpace(item) OrElse String.IsNullOrWhiteSpace(make) Then Return True
        If _setItemsTable Is Nothing OrElse _canEditMap.Count = 0 Then RefreshSetItems()
        Dim mStr As String = metal.Trim().ToUpper()
        Dim iStr As String = item.Trim().ToUpper()
        Dim mkStr As String = make.Trim().ToUpper()
        Dim key As String = $"{mStr}_{iStr}_{mkStr}_{branchId}"
        If _canEditMap.ContainsKey(key) Then Return _canEditMap(key)
        Dim globalKey As String = $"{mStr}_{iStr}_{mkStr}_0"
        If _canEditMap.ContainsKey(globalKey) Then Return _canEditMap(globalKey)
        ' A full combination missing from set items counts as not editable, the opposite of the
        ' blank-input case.
        Return False
    End Function

    ''' <summary>
    ''' A row qualifies when its metal matches or either metal is blank, and then when PurityName
    ''' equals the text or Karat or Fineness is within 0.01 of the number. "22K" becomes 22 and
    ''' matches a Karat of 22 or 22.00. The first qualifying row with a non-null Rate wins; a
    ''' qualifying row whose Rate is null is passed over.
    ''' </summary>
    Public Shared Function GetPurityRate(ByVal metal As String, ByVal purityStr As String) As Decimal
        If _puritiesTable Is Nothing Then RefreshPurities()
        If _puritiesTable Is Nothing Then Return 0D
        Try
            Dim mtl As String = If(metal, "").Trim().ToUpper()
            Dim pStr As String = If(purityStr, "").Trim()
            If pStr.EndsWith("K", StringComparison.OrdinalIgnoreCase) Then pStr = pStr.Substring(0, pStr.Length - 1).Trim()
            Dim targetPurity As Decimal = 0
            ' Parsing here uses the current culture, unlike FormatPurityNumber, which tries
            ' invariant culture first.
            Dim isNumericPurity As Boolean = Decimal.TryParse(pStr, targetPurity)
            For Each row As DataRow In _puritiesTable.Rows
                Dim rowMtl As String = If(IsDBNull(row("MetalName")), "", row("MetalName").ToString().Trim().ToUpper())
                Dim mtlMatch As Boolean = String.IsNullOrEmpty(mtl) OrElse String.IsNullOrEmpty(rowMtl) OrElse rowMtl = mtl
                If mtlMatch Then
                    Dim matches As Boolean = False
                    If row.Table.Columns.Contains("PurityName") AndAlso Not IsDBNull(row("PurityName")) AndAlso row("PurityName").ToString().Trim().Equals(pStr, StringComparison.OrdinalIgnoreCase) Then matches = True
                    If Not matches AndAlso isNumericPurity AndAlso row.Table.Columns.Contains("Karat") AndAlso Not IsDBNull(row("Karat")) Then
                        Dim kt As Decimal
                        If Decimal.TryParse(row("Karat").ToString(), kt) AndAlso Math.Abs(kt - targetPurity) < 0.01D Then matches = True
                    End If
                    If Not matches AndAlso isNumericPurity AndAlso row.Table.Columns.Contains("Fineness") AndAlso Not IsDBNull(row("Fineness")) Then
                        Dim fn As Decimal
                        If Decimal.TryParse(row("Fineness").ToString(), fn) AndAlso Math.Abs(fn - targetPurity) < 0.01D Then matches = True
                    End If
                    If matches Then
                        If row.Table.Columns.Contains("Rate") AndAlso Not IsDBNull(row("Rate")) Then Return Convert.ToDecimal(row("Rate"))
                    End If
                End If
            Next
            ' Fallback for GOLD purity when not found in Purities table
            If (mtl = "GOLD" OrElse String.IsNullOrEmpty(mtl)) AndAlso isNumericPurity AndAlso targetPurity > 0 Then
                ' Gold with no matching row is priced from the 22 karat rate.
                Dim baseGoldRate As Decimal = GetGold22KRate()
                If baseGoldRate > 0 Then
                    ' Calculate rate based on 22K baseline
                    If targetPurity <= 24 Then
                        ' Values up to 24 are read as karats: a base of 6000 for 18 gives 6000 /
                        ' 22 × 18 = 4909.09.
                        Return Math.Round((baseGoldRate / 22) * targetPurity, 2)
                    Else
                        ' Larger values are scaled against 91.6: a base of 6000 for 75 gives 6000
                        ' / 91.6 × 75 = 4912.66.
                        Return Math.Round((baseGoldRate / 91.6D) * targetPurity, 2)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Ignore
        End Try
        Return 0D
    End Function

    ''' <summary>
    ''' Picks the first GOLD row with a positive rate whose Karat starts with "22" or whose
    ''' PurityName contains "22". Failing that it takes the first GOLD row with any positive rate,
    ''' else 0. MetalName is compared exactly after upper-casing, so rows that carry only a MetalId
    ''' are not considered.
    ''' </summary>
    Public Shared Function GetGold22KRate() As Decimal
        If _puritiesTable Is Nothing Then RefreshPurities()
        If _puritiesTable IsNot Nothing Then
            Try
                For Each row As DataRow In _puritiesTable.Rows
                    Dim rowMtl As String = If(IsDBNull(row("MetalName")), "", row("MetalName").ToString().Trim().ToUpper())
                    If rowMtl = "GOLD" Then
                        Dim rowKarat As String = If(row.Table.Columns.Contains("Karat") AndAlso Not IsDBNull(row("Karat")), row("Karat").ToString().Trim(), "")
                        Dim rowPurityName As String = If(row.Table.Columns.Contains("PurityName") AndAlso Not IsDBNull(row("PurityName")), row("PurityName").ToString().Trim().ToUpper(), "")
                        If rowKarat.StartsWith("22") OrElse rowPurityName.Contains("22") Then
                            If row.Table.Columns.Contains("Rate") AndAlso Not IsDBNull(row("Rate")) Then
                                Dim rate22 As Decimal = Convert.ToDecimal(row("Rate"))
                                If rate22 > 0 Then Return rate22
                            End If
                        End If
                    End If
                Next
                For Each row As DataRow In _puritiesTable.Rows
                    Dim rowMtl As String = If(IsDBNull(row("MetalName")), "", row("MetalName").ToString().Trim().ToUpper())
                    If rowMtl = "GOLD" Then
                        If row.Table.Columns.Contains("Rate") AndAlso Not IsDBNull(row("Rate")) Then
                            Dim anyRate As Decimal = Convert.ToDecimal(row("Rate"))
                            If anyRate > 0 Then Return anyRate
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Ignore
            End Try
        End If
        Return 0D
    End Function

    ''' <summary>
    ''' Maps each customer row to a CustomerItem. AcCode and AcName must exist as columns, all other
    ''' columns are read only when present, and nulls become empty strings. An error partway through
    ''' returns the customers built so far.
    ''' </summary>
    Public Shared Function GetCustomersList() As List(Of CustomerItem)
        Dim list As New List(Of CustomerItem)
        If _customersTable Is Nothing Then RefreshCustomers()
        If _customersTable IsNot Nothing Then
            Try
                For Each row As DataRow In _customersTable.Rows
                    Dim code As String = If(IsDBNull(row("AcCode")), "", Convert.ToString(row("AcCode")))
                    Dim branchId As String = If(row.Table.Columns.Contains("BranchId") AndAlso Not IsDBNull(row("BranchId")), Convert.ToString(row("BranchId")), "")
                    Dim name As String = If(IsDBNull(row("AcName")), "", Convert.ToString(row("AcName")))
                    Dim email As String = If(row.Table.Columns.Contains("Email") AndAlso Not IsDBNull(row("Email")), Convert.ToString(row("Email")), "")
                    Dim gstin As String = If(row.Table.Columns.Contains("GSTIN") AndAlso Not IsDBNull(row("GSTIN")), Convert.ToString(row("GSTIN")), "")
                    Dim address1 As String = If(row.Table.Columns.Contains("Address1") AndAlso Not IsDBNull(row("Address1")), Convert.ToString(row("Address1")), "")
                    Dim address2 As String = If(row.Table.Columns.Contains("Address2") AndAlso Not IsDBNull(row("Address2")), Convert.ToString(row("Address2")), "")
                    Dim address3 As String = If(row.Table.Columns.Contains("Address3") AndAlso Not IsDBNull(row("Address3")), Convert.ToString(row("Address3")), "")
                    Dim post As String = If(row.Table.Columns.Contains("Post") AndAlso Not IsDBNull(row("Post")), Convert.ToString(row("Post")), "")
                    Dim pin As String = If(row.Table.Columns.Contains("Pin") AndAlso Not IsDBNull(row("Pin")), Convert.ToString(row("Pin")), "")
                    Dim district As String = If(row.Table.Columns.Contains("District") AndAlso Not IsDBNull(row("District")), Convert.ToString(row("District")), "")
                    Dim state As String = If(row.Table.Columns.Contains("State") AndAlso Not IsDBNull(row("State")), Convert.ToString(row("State")), "")
                    Dim stateCode As String = If(row.Table.Columns.Contains("StateCode") AndAlso Not IsDBNull(row("StateCode")), Convert.ToString(row("StateCode")), "")
                    Dim mobile As String = If(row.Table.Columns.Contains("Mobile") AndAlso Not IsDBNull(row("Mobile")), Convert.ToString(row("Mobile")), "")
                    Dim pan As String = If(row.Table.Columns.Contains("PAN") AndAlso Not IsDBNull(row("PAN")), Convert.ToString(row("PAN")), "")
                    list.Add(New CustomerItem(code, branchId, name, email, gstin, address1, address2, address3, post, pin, district, state, stateCode, mobile, pan))
                Next
            Catch ex As Exception
                ' Ignore
            End Try
        End If
        Return list
    End Function

#End Region

#Region "Private Fields"
    ''' <summary>
    ''' These start as empty collections so lookups work before any load. Populate methods replace
    ''' them with newly built ones, while Clear empties the current ones in place.
    ''' </summary>
    Private Shared _cachedMetalsList As New List(Of String)
    Private Shared _cachedStoneNames As New List(Of String)
    Private Shared _cachedItemsByMetal As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private Shared _cachedMakesByMetalItem As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private Shared _cachedPuritiesByMetal As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private Shared _metalCodeMap As New Dictionary(Of Integer, String)
    Private Shared _itemCodeMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _makeCodeMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _setItemsMap As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
    Private Shared _canEditMap As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Private Shared _itemCategoryMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Filled by PopulateCategories and extended by successful GET_CATEGORY_TAX_RATES lookups.
    ''' </summary>
    Private Shared _categoryTaxRatesMap As New Dictionary(Of String, (GstRate As Decimal, CessRate As Decimal))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Starts empty after each category load and grows only through GetItemTaxRates.
    ''' </summary>
    Private Shared _itemTaxRatesMap As New Dictionary(Of String, (GstRate As Decimal, CessRate As Decimal))(StringComparer.OrdinalIgnoreCase)
#End Region
End Class

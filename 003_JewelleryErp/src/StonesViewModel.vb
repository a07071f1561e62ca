' Backs a two-part stone screen: a rate setup grid of stone rows read from and written to the
' database through DBHelper, and a stone names catalog edited through StoneNameCatalogService. The
' constructor loads the catalog before the grid because LoadData looks up each row's stone name in
' StoneNamesCatalog, adds any missing names to that in-memory list, and copies classification and
' colours into extra grid columns. Choosing a grid row, typing a stone name or picking a catalog
' item all flow into the same setup fields. Several setters write backing fields directly so that
' StoneName and SelectedCatalogStoneName do not keep re-triggering each other. The catalog editor
' fields carry chained defaults: the classification sets the type code, and the type code sets the
' stone-number flag.
Imports System.Data
Imports System.Collections.ObjectModel

Imports BizObjs
Imports GarsaVia
Public Class StonesViewModel
    Inherits ViewModelBase

    Private Shared _stoneShapesByCode As Dictionary(Of Integer, String)

    ''' <summary>
    ''' Options and palette are built before any command or load runs, because loading the catalog
    ''' selects its first item and that selection highlights entries in these collections; without
    ''' them there would be nothing to highlight.
    ''' </summary>
    Public Sub New()
        ' Initialize the new default UI classification options & color palette selections
        InitializeClassificationAndColorOptions()

        ' Save & Delete commands
        SaveStoneCommand = New RelayCommand(Sub() ExecuteStoneOperation("SAVE"), Nothing)
        ' Delete is enabled only while a grid row is selected; save and the other commands pass no
        ' condition.
        DeleteStoneCommand = New RelayCommand(Sub() ExecuteStoneOperation("DELETE"), Function() SelectedStone IsNot Nothing)

        ' Add new command (resets fields)
        AddNewCommand = New RelayCommand(AddressOf ClearForm, Nothing)

        ' Clear search repository filter
        ClearSearchCommand = New RelayCommand(Sub() SearchText = "", Nothing)

        ' Refresh
        RefreshCommand = New RelayCommand(Sub()
                                              ' Refresh reloads the catalog before the grid, in
                                              ' the same order as the constructor, but keeps the
                                              ' category list loaded at construction.
                                              LoadMasterStoneCatalog()
                                              LoadData()
                                          End Sub, Nothing)

        ' Toggle sections
        OpenStoneRateSetupCommand = New RelayCommand(Sub() IsStoneNamesSubSection = False, Nothing)
        ' Both section commands only flip IsStoneNamesSubSection; its setter also announces
        ' IsStoneRateSetupSection so the other panel updates.
        OpenStoneNamesMasterCommand = New RelayCommand(Sub() IsStoneNamesSubSection = True, Nothing)

        ' Stone Names Master Commands
        SaveMasterStoneNameCommand = New RelayCommand(AddressOf ExecuteSaveMasterStoneName, Nothing)
        ClearMasterStoneNameCommand = New RelayCommand(AddressOf ClearMasterStoneForm, Nothing)
        DeleteMasterStoneNameCommand = New RelayCommand(AddressOf ExecuteDeleteMasterStoneName, Nothing)
        SelectClassificationOptionCommand = New RelayCommand(AddressOf ExecuteSelectClassificationOption, Nothing)
        SelectColorSwatchCommand = New RelayCommand(AddressOf ExecuteSelectColorSwatch, Nothing)
        FilterByClassificationCommand = New RelayCommand(Sub(param)
                                                             ' A null parameter leaves the tab filter unchanged;
                                                             ' any other value becomes the filter text through
                                                             ' ToString.
                                                             If param IsNot Nothing Then SelectedClassificationFilter = param.ToString()
                                                         End Sub, Nothing)
        ClearMasterSearchCommand = New RelayCommand(Sub() MasterSearchText = "", Nothing)
        ' Used from the catalog screen to push the selected or just-typed catalog entry into the
        ' rate setup form and switch back to it.
        UseMasterStoneInSetupCommand = New RelayCommand(AddressOf ExecuteUseMasterStoneInSetup, Nothing)

        ' Load master stone names into the catalog first
        LoadMasterStoneCatalog()

        ' Load UI
        LoadCategories()
        ' Categories must be in place before LoadData, which builds its id-to-name map from
        ' CategoriesList to fill the CategoryNames column.
        LoadData()
    End Sub

    ''' <summary>Initializes the list of default UI parameters & colour badges options.</summary>
    Private Sub InitializeClassificationAndColorOptions()
        ' Each option pairs a classification with the stone type code its chip suggests; only
        ' Diamond starts selected, matching the editor's initial NewMasterClassification of
        ' "Diamond".
        ClassificationOptions = New ObservableCollection(Of StoneClassificationOption) From {
            New StoneClassificationOption With {
                .ClassificationName = "Diamond",
                .ShortLabel = "Diamond",
                .DefaultStoneType = "D",
                .BadgeHex = "#0284C7",
                .IsSelected = True
            },
            New StoneClassificationOption With {
                .ClassificationName = "Precious",
                .ShortLabel = "Precious",
                .DefaultStoneType = "P",
                .BadgeHex = "#19B56B",
                .IsSelected = False
            },
            New StoneClassificationOption With {
                .ClassificationName = "Semi-precious",
                .ShortLabel = "Semi-precious",
                .DefaultStoneType = "S",
                .BadgeHex = "#298EE0",
                .IsSelected = False
            },
            New StoneClassificationOption With {
                .ClassificationName = "Lab-created gemstone",
                .ShortLabel = "Lab-created",
                .DefaultStoneType = "S",
                .BadgeHex = "#9B59B6",
                .IsSelected = False
            },
            New StoneClassificationOption With {
                .ClassificationName = "Simulated gemstone",
                .ShortLabel = "Simulated",
                .DefaultStoneType = "N",
                .BadgeHex = "#F39C12",
                .IsSelected = False
            },
            New StoneClassificationOption With {
                .ClassificationName = "Organic gemstone",
                .ShortLabel = "Organic",
                .DefaultStoneType = "S",
                .BadgeHex = "#E67E22",
                .IsSelected = False
            }
        }

        ColorPalette = New ObservableCollection(Of StoneColorPaletteItem)(StoneNameCatalogService.GetDefaultColorPalette())
        ' The first swatch is highlighted only when the service returns at least one colour; an
        ' empty palette leaves nothing selected.
        If ColorPalette.Count > 0 Then ColorPalette(0).IsSelected = True
    End Sub

    Private Sub LoadMasterStoneCatalog()
        ' Load isolated UI catalog storage list
        Dim list As New List(Of StoneNameMasterItem)()
        ' If loading throws, the user sees the error and the catalog becomes an empty list, so the
        ' later LoadData adds every grid stone name to it afresh.
        Try
            list = StoneNameCatalogService.LoadCatalog()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading stone names: " & ex.Message, vbCritical, "Database Error")
        End Try
        StoneNamesCatalog = New ObservableCollection(Of StoneNameMasterItem)(list)
        ' The filtered list is rebuilt from the fresh catalog with the current tab and search text
        ' still applied.
        ApplyMasterCatalogFilter()
        ' The first visible item is auto-selected only when nothing is selected yet, so a reload
        ' keeps an existing selection.
        If FilteredStoneNamesCatalog IsNot Nothing AndAlso FilteredStoneNamesCatalog.Count > 0 AndAlso SelectedMasterStoneItem Is Nothing Then
            SelectedMasterStoneItem = FilteredStoneNamesCatalog(0)
        End If
    End Sub

    Private Sub ApplyMasterCatalogFilter()
        If StoneNamesCatalog Is Nothing Then Return
        Dim filtered = StoneNamesCatalog.AsEnumerable()

        ' Apply classifications selected filter tabs
        If Not String.IsNullOrWhiteSpace(SelectedClassificationFilter) AndAlso Not String.Equals(SelectedClassificationFilter, "All", StringComparison.OrdinalIgnoreCase) Then
            ' Matching is a case-insensitive substring test, so a tab value of "Precious" also
            ' keeps items classified "Semi-precious".
            filtered = filtered.Where(Function(x) x.Classification.IndexOf(SelectedClassificationFilter, StringComparison.OrdinalIgnoreCase) >= 0)
        End If

        ' Apply text search query filter
        If Not String.IsNullOrWhiteSpace(MasterSearchText) Then
            Dim querySearch = MasterSearchText.Trim()
            filtered = filtered.Where(Function(x)
                                          ' The trimmed search text is matched as a
                                          ' case-insensitive substring against name, shape,
                                          ' classification and colour name, and a hit in any one
                                          ' of the four keeps the item. Each pass replaces
                                          ' FilteredStoneNamesCatalog with a new collection rather
                                          ' than editing the old one.
                                          Return x.StoneName.IndexOf(querySearch, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                                 x.StoneShape.IndexOf(querySearch, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                                 x.Classification.IndexOf(querySearch, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                                 x.ColorName.IndexOf(querySearch, StringComparison.OrdinalIgnoreCase) >= 0
                                      End Function)
        End If

        Dim result = filtered.ToList()
        FilteredStoneNamesCatalog = New ObservableCollection(Of StoneNameMasterItem)(result)
        ' Example: one match gives "1 Stone Name"; zero or twelve matches give "0 Stone Names" or
        ' "12 Stone Names".
        MasterCountText = If(result.Count = 1, "1 Stone Name", $"{result.Count} Stone Names")
    End Sub

    ''' <summary>
    ''' Called from the StoneName setter whenever the name actually changes. When the service has no
    ''' entry for the name, none of the indicator, shape, type or stone-number fields change.
    ''' </summary>
    Private Sub SyncSelectedStoneIndicators(stoneNameVal As String)
        Dim catalogItem = StoneNameCatalogService.FindStoneMaster(stoneNameVal)
        If catalogItem IsNot Nothing Then
            ' Automatically fill indicator highlights based on master file
            SelectedStoneClassification = catalogItem.Classification
            SelectedStoneColorHex = catalogItem.ColorHex
            SelectedStoneColorName = catalogItem.ColorName

            ' A catalog entry with a blank shape falls back to the shape guessed from the name;
            ' for example, "SOUTH SEA PEARL" gives CABOCHON.
            StoneShape = If(String.IsNullOrWhiteSpace(catalogItem.StoneShape), InferDefaultShapeFromName(stoneNameVal), catalogItem.StoneShape)

            ' Auto-configure classification default traits directly onto form parameters
            If Not String.IsNullOrWhiteSpace(catalogItem.StoneTypeCode) Then
                ' A blank type code keeps the current StoneType instead of letting the setter
                ' reset it to "D".
                StoneType = catalogItem.StoneTypeCode
            End If
            IsStoneNoRequired = catalogItem.IsStoneNoRequired

            ' Sync the selected item on grid binding to trigger grid highlighting binding feedback
            If _selectedCatalogStoneName Is Nothing OrElse Not String.Equals(_selectedCatalogStoneName.StoneName, stoneNameVal, StringComparison.OrdinalIgnoreCase) Then
                Dim matched = If(StoneNamesCatalog IsNot Nothing, StoneNamesCatalog.FirstOrDefault(Function(x) String.Equals(x.StoneName, stoneNameVal, StringComparison.OrdinalIgnoreCase)), Nothing)
                ' The grid selection is found by name in the in-memory catalog, ignoring case, and
                ' is Nothing when the service knows a name the list lacks. Writing the field
                ' instead of the property skips the SelectedCatalogStoneName setter, which would
                ' write StoneName and fill these same fields again.
                _selectedCatalogStoneName = matched ' set directly to avoid looping setter hook
                OnPropertyChanged(NameOf(SelectedCatalogStoneName))
            End If
        End If
    End Sub

    Private Sub UpdateClassificationOptionSelection(classification As String)
        If ClassificationOptions IsNot Nothing Then
            For Each opt In ClassificationOptions
                ' Only the option whose name matches, ignoring case, stays selected; an unknown
                ' classification clears every option.
                opt.IsSelected = String.Equals(opt.ClassificationName, classification, StringComparison.OrdinalIgnoreCase)
            Next
        End If
    End Sub

    Private Sub UpdateColorPaletteSelection(hex As String)
        If ColorPalette IsNot Nothing Then
            For Each col In ColorPalette
                ' Colour chips follow the same rule: a hex code not in the palette leaves no chip
                ' selected.
                col.IsSelected = String.Equals(col.ColorHex, hex, StringComparison.OrdinalIgnoreCase)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Handles a click on a classification chip in the editor. The explicit defaults here also run
    ''' when the classification did not change, a case in which the NewMasterClassification setter
    ''' would have skipped them.
    ''' </summary>
    Private Sub ExecuteSelectClassificationOption(param As Object)
        Dim opt = TryCast(param, StoneClassificationOption)
        If opt IsNot Nothing Then
            ' Automatically populate appropriate defaults for master file editor fields
            NewMasterClassification = opt.ClassificationName
            ' The service picks the type code from the classification and the current editor name;
            ' the type code setter then normalizes it and sets the stone-number flag from it.
            NewMasterStoneTypeCode = StoneNameCatalogService.GetDefaultStoneTypeForClassification(opt.ClassificationName, NewMasterStoneName)
            ' Match Stone No. Req toggles default based on classification
            NewMasterIsStoneNoRequired = String.Equals(NewMasterStoneTypeCode, "D", StringComparison.OrdinalIgnoreCase)
        End If
    End Sub

    Private Sub ExecuteSelectColorSwatch(param As Object)
        Dim col = TryCast(param, StoneColorPaletteItem)
        If col IsNot Nothing Then
            ' Setting the hex also re-highlights the matching palette chip through the
            ' NewMasterColorHex setter.
            NewMasterColorHex = col.ColorHex
            NewMasterColorName = col.ColorName
        End If
    End Sub

    Private Sub ClearMasterStoneForm(param As Object)
        ' Writing the field and raising the notification deselects the grid item without going
        ' through the setter, which copies nothing for a Nothing value anyway.
        _selectedMasterStoneItem = Nothing
        OnPropertyChanged(NameOf(SelectedMasterStoneItem))
        NewMasterStoneName = ""
        NewMasterStoneShape = "ROUND"
        ' Setting the classification first lets its setter derive a type code and flag; the
        ' explicit "D" and True that follow then fix the result, whatever the service returned.
        NewMasterClassification = "Diamond"
        NewMasterStoneTypeCode = "D"
        NewMasterIsStoneNoRequired = True
        NewMasterColorHex = "#E0F2FE"
        NewMasterColorName = "Diamond Ice White"
        ' These three numbers are the same defaults as the property initializers and as the
        ' LoadData fallback for generated catalog entries.
        NewMasterSpecificGravity = 3.52D
        NewMasterRefractiveIndex = 2.42D
        NewMasterMohsHardness = 10D
    End Sub

    Private Sub ExecuteSaveMasterStoneName(param As Object)
        ' Only the name is checked; every other field already holds a value because of its
        ' setter's defaults.
        If String.IsNullOrWhiteSpace(NewMasterStoneName) Then
            MessageBoxHelper.MsgBox("Please enter a valid Stone Name.", vbExclamation, "Validation Error")
            Return
        End If

        ' The name is stored trimmed and in upper case, so later case-insensitive lookups by name
        ' find it; a blank shape is saved as ROUND.
        Dim item As New StoneNameMasterItem With {
            .StoneName = NewMasterStoneName.Trim().ToUpperInvariant(),
            .StoneShape = If(String.IsNullOrWhiteSpace(NewMasterStoneShape), "ROUND", NewMasterStoneShape.Trim().ToUpperInvariant()),
            .Classification = NewMasterClassification,
            .StoneTypeCode = NewMasterStoneTypeCode,
            .IsStoneNoRequired = NewMasterIsStoneNoRequired,
            .ColorHex = NewMasterColorHex,
            .ColorName = NewMasterColorName,
            .SpecificGravity = NewMasterSpecificGravity,
            .RefractiveIndex = NewMasterRefractiveIndex,
            .MohsHardness = NewMasterMohsHardness
        }

        ' Exceptions from the service are not caught here, so nothing after this call runs when it
        ' throws.
        StoneNameCatalogService.SaveStoneMasterItem(item)

        ' Reload and match the saved item
        LoadMasterStoneCatalog()
        ' The entry is looked up by name in the reloaded list so that the selection points at an
        ' object in StoneNamesCatalog.
        Dim matched = StoneNamesCatalog.FirstOrDefault(Function(x) String.Equals(x.StoneName, item.StoneName, StringComparison.OrdinalIgnoreCase))
        If matched IsNot Nothing Then
            SelectedMasterStoneItem = matched

            ' Automatically fill visual indicator highlights on stone setup
            StoneName = matched.StoneName
            StoneShape = matched.StoneShape
            StoneType = matched.StoneTypeCode
            IsStoneNoRequired = matched.IsStoneNoRequired
        End If

        ' Reload details grid
        LoadData()

        MessageBoxHelper.MsgBox($"Stone Name '{item.StoneName}' (Shape: {item.StoneShape}, {item.Classification}, Stone No: {item.StoneNoRequiredText}) saved with colour '{item.ColorName}'!", vbInformation, "Stone Name Saved")
    End Sub

    Private Sub ExecuteDeleteMasterStoneName(param As Object)
        ' Nothing happens unless a selected entry with a name exists.
        If SelectedMasterStoneItem Is Nothing OrElse String.IsNullOrWhiteSpace(SelectedMasterStoneItem.StoneName) Then Return
        Dim nameToDelete = SelectedMasterStoneItem.StoneName

        If MessageBoxHelper.MsgBox($"Remove '{nameToDelete}' from Stone Names catalog?", vbQuestion Or vbYesNo, "Confirm Delete") = vbYes Then
            StoneNameCatalogService.DeleteStoneMasterItem(nameToDelete)
            ' The reload runs before the clear. The deleted entry is still
            ' SelectedMasterStoneItem, so the reload does not auto-select the first item, and the
            ' clear then empties both the editor and the selection.
            LoadMasterStoneCatalog()
            ClearMasterStoneForm(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' There are two paths. With a catalog selection, that entry is copied. With no selection but a
    ''' typed name, the editor is first saved as a catalog entry, and then its values are copied.
    ''' </summary>
    Private Sub ExecuteUseMasterStoneInSetup(param As Object)
        If SelectedMasterStoneItem IsNot Nothing Then
            ' ClearForm resets StoneCode, carats, rate and every category tick, so the setup no
            ' longer carries the code or categories of the previously selected grid row.
            ClearForm()
            StoneName = SelectedMasterStoneItem.StoneName
            StoneShape = SelectedMasterStoneItem.StoneShape
            StoneType = SelectedMasterStoneItem.StoneTypeCode
            IsStoneNoRequired = SelectedMasterStoneItem.IsStoneNoRequired

            ' Mirror synchronization directly to ensure bindings pick up the update correctly
            SelectedCatalogStoneName = SelectedMasterStoneItem

            ' Switches back to Stone Rate setup screen along with saved classification colour selection indicator
            IsStoneNamesSubSection = False
        ElseIf Not String.IsNullOrWhiteSpace(NewMasterStoneName) Then
            ' Auto-link and save record if actively edited but not saved
            ExecuteSaveMasterStoneName(Nothing)
            ' The save above ends with LoadData, which fills the form from the first grid row;
            ' ClearForm wipes that before the editor values are copied in.
            ClearForm()
            ' When the save found its entry again, selecting it has already refilled the editor
            ' fields from the stored item, so these lines copy what was saved.
            StoneName = NewMasterStoneName
            StoneShape = NewMasterStoneShape
            StoneType = NewMasterStoneTypeCode
            IsStoneNoRequired = NewMasterIsStoneNoRequired
            IsStoneNamesSubSection = False
        End If
    End Sub

    Private Sub LoadCategories()
        Dim list As New ObservableCollection(Of CategorySelectionItem)()
        Try
            ' A failed query leaves CategoriesList as Nothing, so rows then show no category
            ' names and saving a rate is refused.
            Dim dtCats As DataTable = DBHelper.ExecuteSettingsAdvanced("STONE", "GET_CATEGORIES", Nothing)
            ' CategoryId goes through Convert.ToInt32; a value that fails to convert throws into
            ' the catch and discards the whole list, not just that row.
            For Each r As DataRow In dtCats.Rows
                list.Add(New CategorySelectionItem With {
                    .CategoryId = Convert.ToInt32(r("CategoryId")),
                    .CategoryName = r("CategoryName").ToString(),
                    .IsSelected = False
                })
            Next
        Catch ex As Exception
            list = Nothing
        End Try
        CategoriesList = list
    End Sub

    ''' <summary>
    ''' Reads every stone rate row, adds display-only columns and fills them row by row, then makes
    ''' the table's default view the grid source. It relies on CategoriesList and StoneNamesCatalog
    ''' having been loaded first.
    ''' </summary>
    Private Sub LoadData()
        Try
            Dim dt As DataTable = DBHelper.ExecuteSettingsAdvanced("STONE", "SELECT", Nothing)

            ' Display columns are added only when the query did not return them, so the per-row
            ' writes below always have a column to write to. Saving builds its own parameters and
            ' never reads these columns.
            If Not dt.Columns.Contains("CategoryNames") Then
                dt.Columns.Add("CategoryNames", GetType(String))
            End If

            If Not dt.Columns.Contains("Classification") Then
                dt.Columns.Add("Classification", GetType(String))
            End If
            If Not dt.Columns.Contains("ClassificationBadgeHex") Then
                dt.Columns.Add("ClassificationBadgeHex", GetType(String))
            End If
            If Not dt.Columns.Contains("StudioColorHex") Then
                dt.Columns.Add("StudioColorHex", GetType(String))
            End If
            If Not dt.Columns.Contains("StoneShape") Then
                dt.Columns.Add("StoneShape", GetType(String))
            End If

            ' Keys are id strings because AppliedCategories holds comma-separated ids; for
            ' example, "1,3" with a map of 1→Rings and 3→Pendants yields "Rings, Pendants". Ids
            ' missing from the map are dropped.
            Dim catMap As New Dictionary(Of String, String)
            If CategoriesList IsNot Nothing Then
                For Each cat In CategoriesList
                    catMap(cat.CategoryId.ToString()) = cat.CategoryName
                Next
            End If

            ' Auto-populate any missing legacy stones into the catalog cache
            Dim newAdded As Boolean = False

            For Each row As DataRow In dt.Rows
                ' RemoveEmptyEntries drops the blanks in values such as "1,,3"; a missing column
                ' or DBNull counts as no categories.
                Dim catArr = (If(dt.Columns.Contains("AppliedCategories") AndAlso Not IsDBNull(row("AppliedCategories")), row("AppliedCategories").ToString(), "")).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                Dim namesList As New List(Of String)
                For Each ct In catArr
                    If catMap.ContainsKey(ct) Then
                        namesList.Add(catMap(ct))
                    End If
                Next
                row("CategoryNames") = String.Join(", ", namesList)

                ' Auto-populate any missing legacy stones into the catalog cache
                Dim sgName As String = If(dt.Columns.Contains("StoneName") AndAlso Not IsDBNull(row("StoneName")), row("StoneName").ToString().Trim(), "")
                ' A missing or null StoneType is treated as "D" for the catalog defaults below.
                Dim sgType As String = If(dt.Columns.Contains("StoneType") AndAlso Not IsDBNull(row("StoneType")), row("StoneType").ToString().Trim(), "D")

                ' Automatically resolve shape code from legacy database rows
                If IsDBNull(row("StoneShape")) OrElse String.IsNullOrWhiteSpace(row("StoneShape").ToString()) Then
                    row("StoneShape") = InferDefaultShapeFromName(sgName)
                End If

                If Not String.IsNullOrWhiteSpace(sgName) AndAlso StoneNamesCatalog IsNot Nothing Then
                    Dim masterCheck = StoneNamesCatalog.FirstOrDefault(Function(x) String.Equals(x.StoneName, sgName, StringComparison.OrdinalIgnoreCase))
                    ' Names missing from the in-memory catalog are added to StoneNamesCatalog
                    ' only; nothing here calls the service to store them.
                    If masterCheck Is Nothing Then
                        ' Derive appropriate defaults based on legacy classification extraction
                        Dim derivedClsSearch As StoneNameMasterItem = StoneNameCatalogService.FindStoneMaster(sgName)
                        ' This is the fallback classification from the type code: "D" in any case
                        ' gives Diamond, "P" gives Precious, "S" gives Semi-precious, and anything
                        ' else, including "N" or "C", gives Simulated gemstone.
                        Dim baseClass As String = If(String.Equals(sgType, "D", StringComparison.OrdinalIgnoreCase), "Diamond",
                                                    If(sgType = "P", "Precious",
                                                       If(sgType = "S", "Semi-precious", "Simulated gemstone")))

                        ' A "D" row is always Diamond; otherwise a service match wins over the
                        ' code-based guess. Example: a row "RUBY" with type "P" and no service
                        ' match becomes Precious, with stone numbers not required, code "P", and
                        ' the default colour and gravity values.
                        Dim finalClass As String = If(String.Equals(sgType, "D", StringComparison.OrdinalIgnoreCase), "Diamond",
                                                     If(derivedClsSearch IsNot Nothing, derivedClsSearch.Classification, baseClass))

                        ' Ids are the list's Count plus one at the moment of adding; for example,
                        ' the first generated entry in a 40-item catalog gets 41.
                        Dim genStone As New StoneNameMasterItem With {
                            .Id = StoneNamesCatalog.Count + 1,
                            .StoneName = sgName.ToUpperInvariant(),
                            .StoneShape = If(Not IsDBNull(row("StoneShape")) AndAlso Not String.IsNullOrWhiteSpace(row("StoneShape").ToString()), row("StoneShape").ToString(), InferDefaultShapeFromName(sgName)),
                            .Classification = finalClass,
                            .StoneTypeCode = If(String.Equals(sgType, "c", StringComparison.OrdinalIgnoreCase), "N", sgType),
                            .IsStoneNoRequired = String.Equals(finalClass, "Diamond", StringComparison.OrdinalIgnoreCase),
                            .ColorHex = If(derivedClsSearch IsNot Nothing, derivedClsSearch.ColorHex, "#E0F2FE"),
                            .ColorName = If(derivedClsSearch IsNot Nothing, derivedClsSearch.ColorName, "Diamond Ice White"),
                            .SpecificGravity = If(derivedClsSearch IsNot Nothing, derivedClsSearch.SpecificGravity, 3.52D),
                            .RefractiveIndex = If(derivedClsSearch IsNot Nothing, derivedClsSearch.RefractiveIndex, 2.42D),
                            .MohsHardness = If(derivedClsSearch IsNot Nothing, derivedClsSearch.MohsHardness, 10D)
                        }
                        StoneNamesCatalog.Add(genStone)
                        newAdded = True
                        ' The new entry is used for this row's grid columns and is found by later
                        ' rows with the same name, so each missing name is added once per load.
                        masterCheck = genStone
                    End If
                    ' Map master traits onto record for grid column mapping
                    row("Classification") = masterCheck.Classification
                    row("ClassificationBadgeHex") = masterCheck.ClassificationBadgeHex
                    row("StudioColorHex") = masterCheck.ColorHex
                Else
                    ' Assign defaults if catalog match fails
                    row("Classification") = "Precious"
                    row("ClassificationBadgeHex") = "#19B56B"
                    row("StudioColorHex") = "#E0F2FE"
                End If
            Next

            ' Refiltering is needed only when names were added, because Add changes
            ' StoneNamesCatalog but not the separate FilteredStoneNamesCatalog.
            If newAdded Then ApplyMasterCatalogFilter()

            StonesList = dt.DefaultView
            ' The new view starts unfiltered, so the current SearchText is reapplied and the count
            ' text refreshed.
            ApplyFilter()

            If StonesList.Count > 0 Then
                ' A reload always moves the selection to the first visible row and refills the
                ' setup form from it. An empty result clears the selection, and if a row was
                ' selected before, the setter then resets the form with ClearForm.
                SelectedStone = StonesList(0)
            Else
                SelectedStone = Nothing
            End If
        Catch ex As Exception
            ' Any error ends here with a message, including one raised while filling the form from
            ' the first row.
            MessageBoxHelper.MsgBox("Error loading stones: " & ex.Message, vbCritical, "Database Error")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a DataView RowFilter from SearchText; a blank search shows every row.
    ''' </summary>
    Private Sub ApplyFilter()
        If StonesList Is Nothing Then Return
        Try
            If String.IsNullOrWhiteSpace(SearchText) Then
                StonesList.RowFilter = ""
            Else
                ' Single quotes are doubled so the text stays inside the filter's string literal,
                ' and [, ], * and % are wrapped in brackets so LIKE matches them literally: "50%"
                ' becomes "50[%]", and "O'NEIL" becomes "O''NEIL".
                Dim q = System.Text.RegularExpressions.Regex.Replace(SearchText.Trim().Replace("'", "''"), "[\[\]*%]", "[$0]")
                Dim numericCode As Integer
                ' Whole-number text also matches StoneCode exactly: "12" finds code 12 plus any
                ' name, category or classification containing "12". "1.5" is not an integer, so it
                ' only searches text.
                If Integer.TryParse(q, numericCode) Then
                    StonesList.RowFilter = $"StoneCode = {numericCode} OR StoneName LIKE '%{q}%' OR CategoryNames LIKE '%{q}%' OR Classification LIKE '%{q}%'"
                Else
                    StonesList.RowFilter = $"StoneName LIKE '%{q}%' OR CategoryNames LIKE '%{q}%' OR Classification LIKE '%{q}%'"
                End If
            End If
            UpdateRecordCount()
        Catch ex As Exception
            ' An expression error clears the filter, so the grid shows all rows rather than none.
            StonesList.RowFilter = ""
            UpdateRecordCount()
        End Try
    End Sub

    Private Sub UpdateRecordCount()
        Dim count = If(StonesList IsNot Nothing, StonesList.Count, 0)
        ' Counts the rows visible after the filter; a Nothing view counts as 0 and gives "0
        ' Stones".
        RecordCountText = If(count = 1, "1 Stone", $"{count} Stones")
    End Sub

    ''' <summary>
    ''' Resets the setup form for a new entry. StoneName is set before shape and type because its
    ''' setter may copy those from the catalog, and the explicit ROUND and D that follow then win.
    ''' IsStoneNoRequired is not reset and keeps whatever the name sync left.
    ''' </summary>
    Private Sub ClearForm()
        StoneCode = 0
        StoneName = "ROUND BRILLIANT DIAMOND"
        StoneShape = "ROUND"
        StoneType = "D"

        CtFrom = 0
        CtTo = 0
        StoneRate = 0
        IsActive = True

        ' Unticks every category; with no category list there is nothing to reset.
        If CategoriesList IsNot Nothing Then
            For Each cat In CategoriesList
                cat.IsSelected = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Handles both grid commands, chosen by the literal "SAVE" or "DELETE"; any other string does
    ''' nothing.
    ''' </summary>
    Private Sub ExecuteStoneOperation(opMode As String)
        If opMode = "SAVE" Then
            If String.IsNullOrWhiteSpace(StoneName) Then
                MessageBoxHelper.MsgBox("Please select or enter a valid Stone Name.", vbExclamation, "Validation Error")
                Return
            End If
            ' Equal bounds pass, so 0 to 0 is accepted; only a reversed range, such as 2.00 to
            ' 1.50, is refused.
            If CtTo < CtFrom Then
                MessageBoxHelper.MsgBox("Carat To range cannot be less than Carat From.", vbExclamation, "Validation Error")
                Return
            End If
            If CategoriesList Is Nothing Then
                MessageBoxHelper.MsgBox("Categories could not be loaded, so the stone cannot be saved.", vbExclamation, "Validation Error")
                Return
            End If

            Dim selectedCats As New List(Of String)
            If CategoriesList IsNot Nothing Then
                For Each cat In CategoriesList
                    If cat.IsSelected Then selectedCats.Add(cat.CategoryId.ToString())
                Next
            End If
            ' Ids are joined with commas and no spaces, the form that LoadData and SelectedStone
            ' split on; no ticked categories gives an empty string.
            Dim joinedCats = String.Join(",", selectedCats)

            Try
                ' StoneCode comes from the selected row, or is 0 after ClearForm. The name is
                ' trimmed and upper-cased, and IsActive is sent as 1 or 0.
                DBHelper.ExecuteSettingsAdvancedNonQuery("STONE", "SAVE", New With {
                    .StoneCode = StoneCode,
                    .StoneName = StoneName.Trim().ToUpper(),
                    .StoneShape = StoneShape,
                    .StoneType = StoneType,
                    .CtFrom = CtFrom,
                    .CtTo = CtTo,
                    .StoneRate = StoneRate,
                    .IsActive = If(IsActive, 1, 0),
                    .AppliedCategories = joinedCats
                })
                ' The reload selects the first grid row, which is not necessarily the row just
                ' saved.
                LoadData()
                MessageBoxHelper.MsgBox("Stone details saved successfully!", vbInformation, "Success")
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error saving stone: " & ex.Message, vbCritical, "Database Error")
            End Try

        ElseIf opMode = "DELETE" Then
            If SelectedStone Is Nothing Then Return
            ' Name and code are read before the confirmation; the delete itself sends only the
            ' code.
            Dim selectedName = SelectedStone("StoneName").ToString()
            Dim selectedCode As Integer = Convert.ToInt32(SelectedStone("StoneCode"))
            If MessageBoxHelper.MsgBox($"Are you sure you want to delete stone '{selectedName}'?", vbQuestion Or vbYesNo, "Confirm Delete") = vbYes Then
                Try
                    DBHelper.ExecuteSettingsAdvancedNonQuery("STONE", "DELETE", New With {.StoneCode = selectedCode})
                    LoadData()
                    MessageBoxHelper.MsgBox("Stone deleted successfully.", vbInformation, "Deleted")
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error deleting stone: " & ex.Message, vbCritical, "Database Error")
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Guesses a shape from words in a name and returns the first rule that matches; Nothing or
    ''' blank names give ROUND.
    ''' </summary>
    Public Shared Function InferDefaultShapeFromName(stoneNameVal As String) As String
        Dim n = If(stoneNameVal, "").Trim().ToUpperInvariant()
        ' Order matters. PEARL is tested before PEAR because "PEARL" contains "PEAR", so "PEARL"
        ' gives CABOCHON. A name with two shape words, such as "OVAL PRINCESS", gets the earlier
        ' rule's PRINCESS.
        If n.Contains("PEARL") OrElse n.Contains("CORAL") Then Return "CABOCHON"
        If n.Contains("PRINCESS") Then Return "PRINCESS"
        If n.Contains("OVAL") Then Return "OVAL"
        If n.Contains("MARQUISE") Then Return "MARQUISE"
        ' DROP also maps to PEAR, so "TEARDROP RUBY" gives PEAR.
        If n.Contains("PEAR") OrElse n.Contains("DROP") Then Return "PEAR"
        ' Only the phrase "EMERALD CUT" counts; a plain "EMERALD" name falls through to ROUND.
        If n.Contains("EMERALD CUT") Then Return "EMERALD CUT"
        If n.Contains("CUSHION") Then Return "CUSHION"
        If n.Contains("HEART") Then Return "HEART"
        If n.Contains("BAGUETTE") Then Return "BAGUETTE"
        If n.Contains("RADIANT") Then Return "RADIANT"
        If n.Contains("ASSCHER") Then Return "ASSCHER"
        If n.Contains("TRILLION") Then Return "TRILLION"
        If n.Contains("POLKI") OrElse n.Contains("UNCUT") Then Return "POLKI / UNCUT"

        Return "ROUND"
    End Function

    ''' <summary>
    ''' Holds the same six names, in the same order, as ClassificationOptions.
    ''' </summary>
    Private _MasterClassificationList As New List(Of String) From {
        "Diamond", "Precious", "Semi-precious",
        "Lab-created gemstone", "Simulated gemstone", "Organic gemstone"
    }

    Public ReadOnly Property MasterClassificationList As List(Of String)
        Get
            Return _MasterClassificationList
        End Get
    End Property

    Private _isStoneNamesSubSection As Boolean = False
    ''' <summary>
    ''' Chooses which panel is shown: true means the stone names catalog, false the rate setup.
    ''' </summary>
    Public Property IsStoneNamesSubSection As Boolean
        Get
            Return _isStoneNamesSubSection
        End Get
        Set(ByVal value As Boolean)
            ' IsStoneRateSetupSection is derived from this field, so its change is announced here
            ' as well.
            If Me.SetProperty(_isStoneNamesSubSection, value) Then
                OnPropertyChanged(NameOf(IsStoneRateSetupSection))
            End If
        End Set
    End Property

    Public ReadOnly Property IsStoneRateSetupSection As Boolean
        Get
            Return Not _isStoneNamesSubSection
        End Get
    End Property

    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(ByVal value As String)
            ' Every change refilters the grid immediately.
            If Me.SetProperty(_searchText, value) Then
                ApplyFilter()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shown until the first LoadData sets a real count.
    ''' </summary>
    Private _recordCountText As String = "Loading..."
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_recordCountText, value)
        End Set
    End Property

    Public Property ClearSearchCommand As RelayCommand

    Private _stonesList As DataView
    Public Property StonesList As DataView
        Get
            Return _stonesList
        End Get
        Set(ByVal value As DataView)
            Me.SetProperty(_stonesList, value)
        End Set
    End Property

    Private _selectedStone As DataRowView
    ''' <summary>
    ''' Selecting a grid row copies its values into the setup form; a change of selection to Nothing
    ''' resets the form.
    ''' </summary>
    Public Property SelectedStone As DataRowView
        Get
            Return _selectedStone
        End Get
        Set(ByVal value As DataRowView)
            If Me.SetProperty(_selectedStone, value) Then
                If _selectedStone IsNot Nothing Then
                    StoneCode = Convert.ToInt32(_selectedStone("StoneCode"))
                    ' StoneName is set first because its setter syncs shape, type and the
                    ' stone-number flag from the catalog; the row's own shape and type then
                    ' override them. IsStoneNoRequired is not read from the row and stays as the
                    ' sync left it.
                    StoneName = _selectedStone("StoneName").ToString()

                    ' Shape updates synchronously
                    If _selectedStone.Row.Table.Columns.Contains("StoneShape") AndAlso Not IsDBNull(_selectedStone("StoneShape")) AndAlso Not String.IsNullOrWhiteSpace(_selectedStone("StoneShape").ToString()) Then
                        StoneShape = _selectedStone("StoneShape").ToString()
                    Else
                        StoneShape = InferDefaultShapeFromName(StoneName)
                    End If

                    StoneType = _selectedStone("StoneType").ToString()
                    CtFrom = Convert.ToDecimal(_selectedStone("CtFrom"))
                    CtTo = Convert.ToDecimal(_selectedStone("CtTo"))
                    StoneRate = Convert.ToDecimal(_selectedStone("StoneRate"))
                    IsActive = Convert.ToBoolean(_selectedStone("IsActive"))

                    Dim appliedCats = (If(_selectedStone.Row.Table.Columns.Contains("AppliedCategories") AndAlso Not IsDBNull(_selectedStone("AppliedCategories")), _selectedStone("AppliedCategories").ToString(), "")).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

                    If CategoriesList IsNot Nothing Then
                        For Each cat In CategoriesList
                            ' Ids are matched exactly on the split values, so "1,12" ticks
                            ' categories 1 and 12 but not 2.
                            cat.IsSelected = appliedCats.Contains(cat.CategoryId.ToString())
                        Next
                    End If
                Else
                    ClearForm()
                End If
            End If
        End Set
    End Property

    Private _stoneCode As Integer
    Public Property StoneCode As Integer
        Get
            Return _stoneCode
        End Get
        Set(ByVal value As Integer)
            Me.SetProperty(_stoneCode, value)
        End Set
    End Property

    Private _stoneName As String = "ROUND BRILLIANT DIAMOND"
    Public Property StoneName As String
        Get
            Return _stoneName
        End Get
        Set(ByVal value As String)
            ' The name is stored in upper case, with Nothing as an empty string. The catalog sync
            ' runs only when the value actually changes, so setting the same name twice does not
            ' reapply catalog traits.
            Dim finalVal = If(value?.ToUpperInvariant(), "")
            If Me.SetProperty(_stoneName, finalVal) Then
                SyncSelectedStoneIndicators(finalVal)
            End If
        End Set
    End Property

    ''' <summary>Currently selected row identifier from the Stone Names UI grid catalog.</summary>
    Private _selectedCatalogStoneName As StoneNameMasterItem
    ''' <summary>
    ''' Set when an item is picked in the setup screen's catalog grid.
    ''' </summary>
    Public Property SelectedCatalogStoneName As StoneNameMasterItem
        Get
            Return _selectedCatalogStoneName
        End Get
        Set(ByVal value As StoneNameMasterItem)
            If Me.SetProperty(_selectedCatalogStoneName, value) AndAlso value IsNot Nothing Then
                ' StoneName is written through its field so that SyncSelectedStoneIndicators does
                ' not run a second lookup; the fields it would set are assigned here from the
                ' chosen item instead. Deselecting with Nothing changes nothing else.
                _stoneName = value.StoneName.ToUpperInvariant()
                OnPropertyChanged(NameOf(StoneName))

                SelectedStoneClassification = value.Classification
                SelectedStoneColorHex = value.ColorHex
                SelectedStoneColorName = value.ColorName

                ' Automatically sync detail properties to grid visual form
                If Not String.IsNullOrWhiteSpace(value.StoneTypeCode) Then
                    StoneType = value.StoneTypeCode
                End If
                StoneShape = If(String.IsNullOrWhiteSpace(value.StoneShape), InferDefaultShapeFromName(value.StoneName), value.StoneShape)
                IsStoneNoRequired = value.IsStoneNoRequired
            End If
        End Set
    End Property

    ''' <summary>Classification name indicator state representation for highlighting grid bindings.</summary>
    Private _selectedStoneClassification As String = "Diamond"
    Public Property SelectedStoneClassification As String
        Get
            Return _selectedStoneClassification
        End Get
        Set(value As String)
            If Me.SetProperty(_selectedStoneClassification, value) Then
                ' The badge brush is computed from this value, so its change is announced too.
                OnPropertyChanged(NameOf(SelectedStoneClassificationBrush))
            End If
        End Set
    End Property

    Public ReadOnly Property SelectedStoneClassificationBrush As System.Windows.Media.Brush
        Get
            Return StoneNameCatalogService.HexToBrush(StoneNameCatalogService.GetClassificationBadgeHex(_selectedStoneClassification), "#19B56B")
        End Get
    End Property

    ''' <summary>Active stone setup colour hex value.</summary>
    Private _selectedStoneColorHex As String = "#E0F2FE"
    Public Property SelectedStoneColorHex As String
        Get
            Return _selectedStoneColorHex
        End Get
        Set(value As String)
            If Me.SetProperty(_selectedStoneColorHex, value) Then
                OnPropertyChanged(NameOf(SelectedStoneColorBrush))
            End If
        End Set
    End Property

    Public ReadOnly Property SelectedStoneColorBrush As System.Windows.Media.Brush
        Get
            Return StoneNameCatalogService.HexToBrush(_selectedStoneColorHex, "#E0F2FE")
        End Get
    End Property

    Private _selectedStoneColorName As String = "Diamond Ice White"
    Public Property SelectedStoneColorName As String
        Get
            Return _selectedStoneColorName
        End Get
        Set(value As String)
            Me.SetProperty(_selectedStoneColorName, value)
        End Set
    End Property

    Private _stoneShape As String = "ROUND"
    Public Property StoneShape As String
        Get
            Return _stoneShape
        End Get
        Set(ByVal value As String)
            ' Blank input becomes ROUND; other values are trimmed and upper-cased, so "oval " is
            ' stored as "OVAL".
            Me.SetProperty(_stoneShape, If(String.IsNullOrWhiteSpace(value), "ROUND", value.Trim().ToUpperInvariant()))
        End Set
    End Property

    Private _stoneType As String = "D"
    Public Property StoneType As String
        Get
            Return _stoneType
        End Get
        Set(ByVal value As String)
            ' Normalize legacy C types to N
            Dim finalVal = If(String.IsNullOrWhiteSpace(value), "D", value.Trim().ToUpperInvariant())
            ' Example: " c " trims and upper-cases to "C", which then becomes "N"; blank input
            ' becomes "D".
            If finalVal = "C" Then finalVal = "N"
            If Me.SetProperty(_stoneType, finalVal) Then
                OnPropertyChanged(NameOf(StoneTypeDisplay))
            End If
        End Set
    End Property

    Public ReadOnly Property StoneTypeDisplay As String
        Get
            ' Unknown codes display as Diamond, the same as the blank default.
            Select Case If(_stoneType, "D").Trim().ToUpperInvariant()
                Case "D"
                    Return "Diamond (D)"
                Case "P"
                    Return "Precious (P)"
                Case "S"
                    Return "Semi Precious (S)"
                Case "N", "C"
                    Return "Normal Stones (N)"
                Case Else
                    Return "Diamond (D)"
            End Select
        End Get
    End Property

    Private _isStoneNoRequired As Boolean = True
    Public Property IsStoneNoRequired As Boolean
        Get
            Return _isStoneNoRequired
        End Get
        Set(ByVal value As Boolean)
            If Me.SetProperty(_isStoneNoRequired, value) Then
                OnPropertyChanged(NameOf(StoneNoRequiredDisplay))
            End If
        End Set
    End Property

    Public ReadOnly Property StoneNoRequiredDisplay As String
        Get
            Return If(_isStoneNoRequired, "Required (Yes)", "Not Required (No)")
        End Get
    End Property

    Private _ctFrom As Decimal = 0D
    ''' <summary>
    ''' CtFrom and CtTo bound the carat range that the save checks.
    ''' </summary>
    Public Property CtFrom As Decimal
        Get
            Return _ctFrom
        End Get
        Set(ByVal value As Decimal)
            Me.SetProperty(_ctFrom, value)
        End Set
    End Property

    Private _ctTo As Decimal = 0D
    Public Property CtTo As Decimal
        Get
            Return _ctTo
        End Get
        Set(ByVal value As Decimal)
            Me.SetProperty(_ctTo, value)
        End Set
    End Property

    Private _stoneRate As Decimal = 0D
    Public Property StoneRate As Decimal
        Get
            Return _stoneRate
        End Get
        Set(ByVal value As Decimal)
            Me.SetProperty(_stoneRate, value)
        End Set
    End Property

    Private _isActive As Boolean = True
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_isActive, value)
        End Set
    End Property

    Private _categoriesList As ObservableCollection(Of CategorySelectionItem)
    ''' <summary>
    ''' Nothing here means LoadCategories failed; saving is then refused, and LoadData leaves
    ''' CategoryNames empty.
    ''' </summary>
    Public Property CategoriesList As ObservableCollection(Of CategorySelectionItem)
        Get
            Return _categoriesList
        End Get
        Set(ByVal value As ObservableCollection(Of CategorySelectionItem))
            Me.SetProperty(_categoriesList, value)
        End Set
    End Property

#Region "Masters Catalogue Properties & Commands"

    ''' <summary>List of available Stone Classification types.</summary>
    Public Property ClassificationOptions As ObservableCollection(Of StoneClassificationOption)

    ''' <summary>Palette of available colour chips.</summary>
    Public Property ColorPalette As ObservableCollection(Of StoneColorPaletteItem)

    ''' <summary>Standard set of Stone shapes.</summary>
    Private _ShapesList As New List(Of String) From {
        "ROUND", "PRINCESS", "OVAL", "MARQUISE", "PEAR",
        "EMERALD CUT", "CUSHION", "HEART", "BAGUETTE", "RADIANT",
        "ASSCHER", "TRILLION", "CABOCHON", "POLKI / UNCUT", "BEADS"
    }

    ''' <summary>In-memory representation of the stone names catalog.</summary>
    Private _stoneNamesCatalog As ObservableCollection(Of StoneNameMasterItem)
    ''' <summary>
    ''' Holds every catalog entry, including names LoadData added from grid rows;
    ''' ApplyMasterCatalogFilter derives the filtered copy from it.
    ''' </summary>
    Public Property StoneNamesCatalog As ObservableCollection(Of StoneNameMasterItem)
        Get
            Return _stoneNamesCatalog
        End Get
        Set(ByVal value As ObservableCollection(Of StoneNameMasterItem))
            Me.SetProperty(_stoneNamesCatalog, value)
        End Set
    End Property

    ''' <summary>The live filtered resultset exposed to the catalog Grid.</summary>
    Private _filteredStoneNamesCatalog As ObservableCollection(Of StoneNameMasterItem)
    Public Property FilteredStoneNamesCatalog As ObservableCollection(Of StoneNameMasterItem)
        Get
            Return _filteredStoneNamesCatalog
        End Get
        Set(ByVal value As ObservableCollection(Of StoneNameMasterItem))
            Me.SetProperty(_filteredStoneNamesCatalog, value)
        End Set
    End Property

    ''' <summary>Select stone, row, currently in the catalog master screen for editing.</summary>
    Private _selectedMasterStoneItem As StoneNameMasterItem
    Public Property SelectedMasterStoneItem As StoneNameMasterItem
        Get
            Return _selectedMasterStoneItem
        End Get
        Set(ByVal value As StoneNameMasterItem)
            ' Order matters. The name is set before the classification because the classification
            ' setter derives a type code from the name. The item's own type code and flag are set
            ' after it, so they overwrite those derived defaults. Deselecting leaves the editor
            ' values in place.
            If Me.SetProperty(_selectedMasterStoneItem, value) AndAlso value IsNot Nothing Then
                NewMasterStoneName = value.StoneName
                NewMasterStoneShape = If(String.IsNullOrWhiteSpace(value.StoneShape), InferDefaultShapeFromName(value.StoneName), value.StoneShape)
                NewMasterClassification = value.Classification
                NewMasterStoneTypeCode = value.StoneTypeCode
                ' The type code setter also resets the flag from the code, so the item's stored
                ' flag has to be assigned afterwards.
                NewMasterIsStoneNoRequired = value.IsStoneNoRequired
                NewMasterColorHex = value.ColorHex
                NewMasterColorName = value.ColorName
                NewMasterSpecificGravity = value.SpecificGravity
                NewMasterRefractiveIndex = value.RefractiveIndex
                NewMasterMohsHardness = value.MohsHardness

                ' Highlight options in editor pane
                UpdateClassificationOptionSelection(value.Classification)
                UpdateColorPaletteSelection(value.ColorHex)
            End If
        End Set
    End Property

    ''' <summary>Quick Stone Names search text.</summary>
    Private _masterSearchText As String = ""
    Public Property MasterSearchText As String
        Get
            Return _masterSearchText
        End Get
        Set(ByVal value As String)
            If Me.SetProperty(_masterSearchText, value) Then
                ' Each change rebuilds the filtered catalog immediately.
                ApplyMasterCatalogFilter()
            End If
        End Set
    End Property

    ''' <summary>Filter Classification selection tab selection indicator.</summary>
    Private _selectedClassificationFilter As String = "All"
    Public Property SelectedClassificationFilter As String
        Get
            Return _selectedClassificationFilter
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as "All", which ApplyMasterCatalogFilter treats as no tab filter.
            If Me.SetProperty(_selectedClassificationFilter, If(value, "All")) Then
                ApplyMasterCatalogFilter()
            End If
        End Set
    End Property

    ''' <summary>Readout summary view indicator text (e.g., "12 Stone Names").</summary>
    Private _masterCountText As String = "0 Stone Names"
    Public Property MasterCountText As String
        Get
            Return _masterCountText
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_masterCountText, value)
        End Set
    End Property

    ''' <summary>Currently edited Stone Name text field.</summary>
    Private _newMasterStoneName As String = ""
    Public Property NewMasterStoneName As String
        Get
            Return _newMasterStoneName
        End Get
        Set(ByVal value As String)
            ' The name is upper-cased but not trimmed; trimming happens on save.
            Me.SetProperty(_newMasterStoneName, If(value, "").ToUpperInvariant())
        End Set
    End Property

    ''' <summary>Selected Stone shape (e.g., Round)</summary>
    Private _newMasterStoneShape As String = "ROUND"
    Public Property NewMasterStoneShape As String
        Get
            Return _newMasterStoneShape
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_newMasterStoneShape, If(String.IsNullOrWhiteSpace(value), "ROUND", value.Trim().ToUpperInvariant()))
        End Set
    End Property

    ''' <summary>Selected Classification type selection text string.</summary>
    Private _newMasterClassification As String = "Diamond"
    Public Property NewMasterClassification As String
        Get
            Return _newMasterClassification
        End Get
        Set(ByVal value As String)
            ' Nothing becomes "Precious". A changed classification re-highlights the chips and
            ' derives the type code and stone-number flag. The flag is set last, by whether the
            ' classification is Diamond, and overrides the flag the type code setter just derived.
            If Me.SetProperty(_newMasterClassification, If(value, "Precious")) Then
                OnPropertyChanged(NameOf(NewMasterClassificationBrush))
                UpdateClassificationOptionSelection(_newMasterClassification)

                ' Auto-sync the default Stone type Code and Stone No. requirement from the classification
                NewMasterStoneTypeCode = StoneNameCatalogService.GetDefaultStoneTypeForClassification(_newMasterClassification, _newMasterStoneName)
                NewMasterIsStoneNoRequired = String.Equals(_newMasterClassification, "Diamond", StringComparison.OrdinalIgnoreCase)
            End If
        End Set
    End Property

    Public ReadOnly Property NewMasterClassificationBrush As System.Windows.Media.Brush
        Get
            Return StoneNameCatalogService.HexToBrush(StoneNameCatalogService.GetClassificationBadgeHex(_newMasterClassification), "#19B56B")
        End Get
    End Property

    ''' <summary>Currently selected Type code string (D, P, S, N)</summary>
    Private _newMasterStoneTypeCode As String = "D"
    Public Property NewMasterStoneTypeCode As String
        Get
            Return _newMasterStoneTypeCode
        End Get
        Set(ByVal value As String)
            ' Normalize legacy C types to N
            Dim finalVal = If(String.IsNullOrWhiteSpace(value), "D", value.Trim().ToUpperInvariant())
            If finalVal = "C" Then finalVal = "N"
            If Me.SetProperty(_newMasterStoneTypeCode, finalVal) Then
                ' Changing the code resets the flag so that only "D" requires stone numbers, which
                ' means a manual flag choice is lost when the code changes afterwards.
                NewMasterIsStoneNoRequired = (finalVal = "D") ' Synchronize default Stone No Req off TypeCode
            End If
        End Set
    End Property

    ''' <summary>Master Editor — Stone No. Required Toggle.</summary>
    Private _newMasterIsStoneNoRequired As Boolean = True
    Public Property NewMasterIsStoneNoRequired As Boolean
        Get
            Return _newMasterIsStoneNoRequired
        End Get
        Set(value As Boolean)
            ' Both the badge text and its brush read this field, so both are announced.
            If Me.SetProperty(_newMasterIsStoneNoRequired, value) Then
                OnPropertyChanged(NameOf(NewMasterStoneNoRequiredText))
                OnPropertyChanged(NameOf(NewMasterStoneNoRequiredBadgeBrush))
            End If
        End Set
    End Property

    Public ReadOnly Property NewMasterStoneNoRequiredText As String
        Get
            Return If(_newMasterIsStoneNoRequired, "Nos: Required", "Nos: Not Req.")
        End Get
    End Property

    Public ReadOnly Property NewMasterStoneNoRequiredBadgeBrush As System.Windows.Media.Brush
        Get
            Return StoneNameCatalogService.HexToBrush(If(_newMasterIsStoneNoRequired, "#0284C7", "#64748B"), "#64748B")
        End Get
    End Property

    ''' <summary>
    ''' Pairs for a yes/no picker, with the same labels as StoneNoRequiredDisplay.
    ''' </summary>
    Private _StoneNoRequiredList As New List(Of KeyValuePair(Of Boolean, String)) From {
        New KeyValuePair(Of Boolean, String)(True, "Required (Yes)"),
        New KeyValuePair(Of Boolean, String)(False, "Not Required (No)")
    }

    Public ReadOnly Property StoneNoRequiredList As List(Of KeyValuePair(Of Boolean, String))
        Get
            Return _StoneNoRequiredList
        End Get
    End Property

    ''' <summary>Selected colour hex chip value.</summary>
    Private _newMasterColorHex As String = "#E0F2FE"
    Public Property NewMasterColorHex As String
        Get
            Return _newMasterColorHex
        End Get
        Set(ByVal value As String)
            ' Blank input falls back to the default hex, and the palette highlight follows the
            ' stored value.
            If Me.SetProperty(_newMasterColorHex, If(String.IsNullOrWhiteSpace(value), "#E0F2FE", value.Trim())) Then
                OnPropertyChanged(NameOf(NewMasterColorBrush))
                UpdateColorPaletteSelection(_newMasterColorHex)
            End If
        End Set
    End Property

    Public ReadOnly Property NewMasterColorBrush As System.Windows.Media.Brush
        Get
            Return StoneNameCatalogService.HexToBrush(_newMasterColorHex, "#E0F2FE")
        End Get
    End Property

    ''' <summary>Master configuration Color Description / Name.</summary>
    Private _newMasterColorName As String = "Diamond Ice White"
    Public Property NewMasterColorName As String
        Get
            Return _newMasterColorName
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_newMasterColorName, If(value, ""))
        End Set
    End Property

    ''' <summary>Master Specific Gravity value.</summary>
    Private _newMasterSpecificGravity As Decimal = 3.52D
    Public Property NewMasterSpecificGravity As Decimal
        Get
            Return _newMasterSpecificGravity
        End Get
        Set(ByVal value As Decimal)
            Me.SetProperty(_newMasterSpecificGravity, value)
        End Set
    End Property

    ''' <summary>Master Refractive Index value.</summary>
    Private _newMasterRefractiveIndex As Decimal = 2.42D
    Public Property NewMasterRefractiveIndex As Decimal
        Get
            Return _newMasterRefractiveIndex
        End Get
        Set(ByVal value As Decimal)
            Me.SetProperty(_newMasterRefractiveIndex, value)
        End Set
    End Property

    ''' <summary>Master Mohs hardness rating.</summary>
    Private _newMasterMohsHardness As Decimal = 10D
    Public Property NewMasterMohsHardness As Decimal
        Get
            Return _newMasterMohsHardness
        End Get
        Set(ByVal value As Decimal)
            Me.SetProperty(_newMasterMohsHardness, value)
        End Set
    End Property

    ''' <summary>
    ''' Offers four codes; "C" is absent because both type code setters store it as "N".
    ''' </summary>
    Private _TypesList As New List(Of KeyValuePair(Of String, String)) From {
        New KeyValuePair(Of String, String)("D", "Diamond (D)"),
        New KeyValuePair(Of String, String)("P", "Precious (P)"),
        New KeyValuePair(Of String, String)("S", "Semi Precious (S)"),
        New KeyValuePair(Of String, String)("N", "Normal Stones (N)")
    }

    Public ReadOnly Property TypesList As List(Of KeyValuePair(Of String, String))
        Get
            Return _TypesList
        End Get
    End Property

    ''' <summary>
    ''' The list includes BEADS, which InferDefaultShapeFromName never returns, so that shape comes
    ''' only from a user's choice or from stored data.
    ''' </summary>
    Public ReadOnly Property ShapesList As List(Of String)
        Get
            Return _ShapesList
        End Get
    End Property

    ''' <summary>
    ''' All of these command instances are created in the constructor.
    ''' </summary>
    Public Property SaveStoneCommand As RelayCommand
    Public Property DeleteStoneCommand As RelayCommand
    Public Property AddNewCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand
    Public Property OpenStoneRateSetupCommand As RelayCommand
    Public Property OpenStoneNamesMasterCommand As RelayCommand
    Public Property SaveMasterStoneNameCommand As RelayCommand
    Public Property ClearMasterStoneNameCommand As RelayCommand
    Public Property DeleteMasterStoneNameCommand As RelayCommand
    Public Property SelectClassificationOptionCommand As RelayCommand
    Public Property SelectColorSwatchCommand As RelayCommand
    Public Property FilterByClassificationCommand As RelayCommand
    Public Property ClearMasterSearchCommand As RelayCommand
    Public Property UseMasterStoneInSetupCommand As RelayCommand
#End Region

End Class

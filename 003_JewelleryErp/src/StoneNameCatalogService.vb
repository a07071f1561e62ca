' Builds and caches a catalog of stone master records read from the STONE_NAMES_MASTER settings
' table, and fills gaps by inferring classification, type code, color and physical values from
' keywords in a stone name. Lookups go through FindStoneMaster, which loads the catalog on first
' use through GetCachedCatalog and LoadCatalog and falls back to InferMetadataForStoneName for
' names that are not in it. The shared cached list is the only shared state: LoadCatalog replaces
' it, SaveStoneMasterItem and DeleteStoneMasterItem edit it in place before writing to the
' database, and a failed write clears it so the next lookup reloads. Color hex strings from
' records or inference become frozen WPF brushes through HexToBrush.
Imports System.Windows.Media
Imports GarsaVia

''' <summary>
''' Every member is Shared, so all callers in the process see the same catalog and the same cache.
''' </summary>
Public Class StoneNameCatalogService
    ''' <summary>
    ''' Nothing until a load succeeds. LoadCatalog replaces it, Save and Delete change its contents,
    ''' and a failed database write sets it back to Nothing. GetCachedCatalog returns this same list
    ''' object, so callers who change the returned list change the cache.
    ''' </summary>
    Private Shared _cachedCatalog As List(Of StoneNameMasterItem)

    ''' <summary>
    ''' Turns a hex color string into a frozen SolidColorBrush. A blank hex uses fallbackHex
    ''' instead. A missing leading "#" is added, so "ff0000" becomes "#ff0000" and parses as red.
    ''' </summary>
    Public Shared Function HexToBrush(hex As String, Optional fallbackHex As String = "#19B56B") As Brush
        ' ColorConverter throws on a string it cannot parse. That includes a bad fallbackHex, so
        ' every failure ends in the fixed brush built in the Catch block.
        Try
            Dim value As String = If(String.IsNullOrWhiteSpace(hex), fallbackHex, hex.Trim())
            If Not value.StartsWith("#") Then
                value = "#" & value
            End If
            Dim parsedColor As Color = CType(ColorConverter.ConvertFromString(value), Color)
            Dim solidBrush As New SolidColorBrush(parsedColor)
            ' A frozen brush cannot be changed afterwards, and WPF lets it be shared across
            ' threads and reused without copying.
            solidBrush.Freeze()
            Return solidBrush
        Catch
            ' Uses the same RGB bytes as the default fallbackHex "#19B56B". It ignores the
            ' fallbackHex argument, because that argument may be the very value that failed to
            ' parse.
            Dim fallbackBrush As New SolidColorBrush(Color.FromRgb(&H19, &HB5, &H6B))
            fallbackBrush.Freeze()
            Return fallbackBrush
        End Try
    End Function

    ''' <summary>
    ''' Picks a badge color by looking for substrings in the lowercased classification, and the
    ''' first match wins. "Lab-created gemstone" matches "lab", "Semi-precious" matches "semi", and
    ''' "Precious" matches none of them, so it gets the default "#19B56B". A null classification is
    ''' treated as empty and also gets the default.
    ''' </summary>
    Public Shared Function GetClassificationBadgeHex(classification As String) As String
        Dim value As String = (If(classification, "")).Trim().ToLowerInvariant()
        If value.Contains("diamond") Then Return "#0284C7"
        If value.Contains("semi") Then Return "#298EE0"
        If value.Contains("lab") Then Return "#9B59B6"
        If value.Contains("simulat") Then Return "#F39C12"
        If value.Contains("organic") Then Return "#E67E22"
        Return "#19B56B"
    End Function

    ''' <summary>
    ''' The stone name is checked before the classification. Any name containing DIAMOND, except
    ''' AMERICAN DIAMOND, returns "D" whatever the classification says.
    ''' </summary>
    Public Shared Function GetDefaultStoneTypeForClassification(classification As String, stoneName As String) As String
        Dim nameValue = (If(stoneName, "")).Trim().ToUpperInvariant()
        If nameValue.Contains("DIAMOND") AndAlso Not nameValue.Contains("AMERICAN DIAMOND") Then
            Return "D"
        End If

        ' Substring checks run in order. For example ("Simulated gemstone", "AMERICAN DIAMOND")
        ' skips the name rule and returns "N", ("Lab-created gemstone", "MOISSANITE") returns "S",
        ' and ("Precious", "RUBY") matches nothing and returns "P".
        Dim value As String = (If(classification, "")).Trim().ToLowerInvariant()
        If value.Contains("diamond") Then Return "D"
        If value.Contains("semi") Then Return "S"
        If value.Contains("lab") Then Return "S"
        If value.Contains("simulat") Then Return "N"
        If value.Contains("organic") Then Return "S"
        Return "P"
    End Function

    ''' <summary>
    ''' Builds a new list of 24 named colors on each call, so callers may change it freely. Every
    ''' ColorHex and ColorName pair that InferMetadataForStoneName assigns appears in this list with
    ''' the same name.
    ''' </summary>
    Public Shared Function GetDefaultColorPalette() As List(Of StoneColorPaletteItem)
        Return New List(Of StoneColorPaletteItem) From {
            New StoneColorPaletteItem() With {.ColorHex = "#E0F2FE", .ColorName = "Diamond Ice White"},
            New StoneColorPaletteItem() With {.ColorHex = "#E11D48", .ColorName = "Ruby Crimson"},
            New StoneColorPaletteItem() With {.ColorHex = "#2ECC71", .ColorName = "Emerald Green"},
            New StoneColorPaletteItem() With {.ColorHex = "#0D5C9E", .ColorName = "Sapphire Blue"},
            New StoneColorPaletteItem() With {.ColorHex = "#FFD700", .ColorName = "Canary Yellow"},
            New StoneColorPaletteItem() With {.ColorHex = "#FF69B4", .ColorName = "Rose Pink"},
            New StoneColorPaletteItem() With {.ColorHex = "#E5E7EB", .ColorName = "Silver White"},
            New StoneColorPaletteItem() With {.ColorHex = "#FFFFFF", .ColorName = "Pure White (CZ)"},
            New StoneColorPaletteItem() With {.ColorHex = "#FAF8F0", .ColorName = "Moissanite Cream"},
            New StoneColorPaletteItem() With {.ColorHex = "#F5EBE0", .ColorName = "Pearl Off-White"},
            New StoneColorPaletteItem() With {.ColorHex = "#FF6B4A", .ColorName = "Coral Red-Orange"},
            New StoneColorPaletteItem() With {.ColorHex = "#4F5D75", .ColorName = "Tanzanite Indigo"},
            New StoneColorPaletteItem() With {.ColorHex = "#64DFDF", .ColorName = "Aquamarine Cyan"},
            New StoneColorPaletteItem() With {.ColorHex = "#E2E2DF", .ColorName = "Opal Mist"},
            New StoneColorPaletteItem() With {.ColorHex = "#9B5DE5", .ColorName = "Amethyst Purple"},
            New StoneColorPaletteItem() With {.ColorHex = "#D4AF37", .ColorName = "Citrine Gold"},
            New StoneColorPaletteItem() With {.ColorHex = "#7F1D1D", .ColorName = "Garnet Deep Red"},
            New StoneColorPaletteItem() With {.ColorHex = "#0F766E", .ColorName = "Tourmaline Teal"},
            New StoneColorPaletteItem() With {.ColorHex = "#84CC16", .ColorName = "Peridot Lime"},
            New StoneColorPaletteItem() With {.ColorHex = "#374151", .ColorName = "Onyx Charcoal"},
            New StoneColorPaletteItem() With {.ColorHex = "#D16F3E", .ColorName = "Hessonite Amber"},
            New StoneColorPaletteItem() With {.ColorHex = "#38BDF8", .ColorName = "Topaz Sky Blue"},
            New StoneColorPaletteItem() With {.ColorHex = "#14B8A6", .ColorName = "Turquoise Jade"},
            New StoneColorPaletteItem() With {.ColorHex = "#A16207", .ColorName = "Cat's Eye Honey"}
        }
    End Function

    ''' <summary>
    ''' Guesses a full master record from keywords in the uppercased, trimmed name. The record
    ''' starts with semi-precious, "S", Hessonite Amber defaults, and then the first matching ElseIf
    ''' branch overwrites them. Because the first match wins, branch order decides overlaps. "YELLOW
    ''' SAPPHIRE" hits the canary branch before the generic sapphire one, and "YELLOW TOPAZ" hits
    ''' the citrine branch before the topaz one. A name that matches no branch keeps the defaults.
    ''' </summary>
    Public Shared Function InferMetadataForStoneName(stoneName As String) As StoneNameMasterItem
        Dim value = (If(stoneName, "")).Trim().ToUpperInvariant()
        Dim item As New StoneNameMasterItem() With {
            .StoneName = value,
            .StoneShape = StonesViewModel.InferDefaultShapeFromName(value),
            .Classification = "Semi-precious",
            .StoneTypeCode = "S",
            .IsStoneNoRequired = False,
            .ColorHex = "#D16F3E",
            .ColorName = "Hessonite Amber",
            .SpecificGravity = 2.7D,
            .RefractiveIndex = 1.55D,
            .MohsHardness = 7D
        }

        ' AMERICAN is excluded so that "AMERICAN DIAMOND" falls through to the simulated branch
        ' further down. A name containing CVD or LAB becomes a lab-created stone with code "S" and
        ' no stone number required. Other diamonds get "D" and require a stone number.
        If value.Contains("DIAMOND") AndAlso Not value.Contains("AMERICAN") Then
            Dim isLab As Boolean = value.Contains("CVD") OrElse value.Contains("LAB")
            item.Classification = If(isLab, "Lab-created gemstone", "Diamond")
            item.StoneTypeCode = If(isLab, "S", "D")
            item.IsStoneNoRequired = Not isLab
            ' POLKI or UNCUT diamonds take the pearl off-white color, and all other diamonds take
            ' ice white. A plain "POLKI" without DIAMOND is handled later by the pearl branch and
            ' classed as organic.
            item.ColorHex = If(value.Contains("POLKI") OrElse value.Contains("UNCUT"), "#F5EBE0", "#E0F2FE")
            item.ColorName = If(value.Contains("POLKI") OrElse value.Contains("UNCUT"), "Pearl Off-White", "Diamond Ice White")
            item.SpecificGravity = 3.52D
            item.RefractiveIndex = 2.42D
            item.MohsHardness = 10D
        ElseIf value.Contains("RUBY") OrElse value.Contains("ALEXAND") OrElse value.Contains("SPINEL") OrElse value.Contains("MANIK") Then
            item.Classification = "Precious"
            item.StoneTypeCode = "P"
            item.ColorHex = "#E11D48"
            item.ColorName = "Ruby Crimson"
            item.SpecificGravity = 3.95D
            item.RefractiveIndex = 1.76D
            item.MohsHardness = 9D
        ElseIf (value.Contains("EMERALD") AndAlso Not value.Contains("DIAMOND")) OrElse value.Contains("JADE") OrElse value.Contains("PANNA") OrElse value.Contains("TSAVORITE") OrElse value.Contains("AVENTURINE") OrElse value.Contains("MALACHITE") Then
            ' Only names containing EMERALD are precious. Jade, panna, tsavorite, aventurine and
            ' malachite share the green color but stay semi-precious.
            item.Classification = If(value.Contains("EMERALD"), "Precious", "Semi-precious")
            item.StoneTypeCode = If(value.Contains("EMERALD"), "P", "S")
            item.ColorHex = "#2ECC71"
            item.ColorName = "Emerald Green"
            item.SpecificGravity = 2.72D
            item.RefractiveIndex = 1.58D
            item.MohsHardness = 7.8D
        ElseIf value.Contains("YELLOW SAPPHIRE") OrElse value.Contains("PUKHRAJ") OrElse value.Contains("CANARY") Then
            item.Classification = "Precious"
            item.StoneTypeCode = "P"
            item.ColorHex = "#FFD700"
            item.ColorName = "Canary Yellow"
            item.SpecificGravity = 4D
            item.RefractiveIndex = 1.76D
            item.MohsHardness = 9D
        ElseIf value.Contains("PINK") OrElse value.Contains("ROSE") OrElse value.Contains("MORGANITE") OrElse value.Contains("KUNZITE") OrElse value.Contains("RHODONITE") Then
            ' PINK SAPPHIRE reaches this branch before the generic sapphire branch, so it gets the
            ' pink color and is still marked precious because it contains SAPPHIRE.
            item.Classification = If(value.Contains("SAPPHIRE"), "Precious", "Semi-precious")
            item.StoneTypeCode = If(value.Contains("SAPPHIRE"), "P", "S")
            item.ColorHex = "#FF69B4"
            item.ColorName = "Rose Pink"
            item.SpecificGravity = 3.1D
            item.RefractiveIndex = 1.62D
            item.MohsHardness = 7.5D
        ElseIf value.Contains("WHITE SAPPHIRE") OrElse value.Contains("MOONSTONE") OrElse value.Contains("SILVER") Then
            ' WHITE SAPPHIRE is precious here. MOONSTONE and SILVER names share the silver-white
            ' color as semi-precious.
            item.Classification = If(value.Contains("SAPPHIRE"), "Precious", "Semi-precious")
            item.StoneTypeCode = If(value.Contains("SAPPHIRE"), "P", "S")
            item.ColorHex = "#E5E7EB"
            item.ColorName = "Silver White"
            item.SpecificGravity = 3.5D
            item.RefractiveIndex = 1.65D
            item.MohsHardness = 8D
        ElseIf value.Contains("SAPPHIRE") OrElse value.Contains("NEELAM") OrElse value.Contains("LAPIS") OrElse value.Contains("IOLITE") OrElse value.Contains("KYANITE") Then
            ' Only SAPPHIRE and NEELAM count as precious in this branch. LAPIS, IOLITE and KYANITE
            ' take the same blue as semi-precious.
            item.Classification = If(value.Contains("SAPPHIRE") OrElse value.Contains("NEELAM"), "Precious", "Semi-precious")
            item.StoneTypeCode = If(value.Contains("SAPPHIRE") OrElse value.Contains("NEELAM"), "P", "S")
            item.ColorHex = "#0D5C9E"
            item.ColorName = "Sapphire Blue"
            item.SpecificGravity = 4D
            item.RefractiveIndex = 1.76D
            item.MohsHardness = 9D
        ElseIf value.Contains("ZIRCON") OrElse value.Contains("AMERICAN DIAMOND") OrElse value = "AD" OrElse value.Contains("(AD)") OrElse value.Contains("CZ") OrElse value.Contains("SYNTHETIC") Then
            item.Classification = "Simulated gemstone"
            item.StoneTypeCode = "N"
            item.ColorHex = "#FFFFFF"
            item.ColorName = "Pure White (CZ)"
            item.SpecificGravity = 5.68D
            item.RefractiveIndex = 2.15D
            item.MohsHardness = 8.5D
        ElseIf value.Contains("MOISSANITE") Then
            item.Classification = "Lab-created gemstone"
            item.StoneTypeCode = "S"
            item.ColorHex = "#FAF8F0"
            item.ColorName = "Moissanite Cream"
            item.SpecificGravity = 3.22D
            item.RefractiveIndex = 2.65D
            item.MohsHardness = 9.3D
        ElseIf value.Contains("PEARL") OrElse value.Contains("MOTI") OrElse value.Contains("POLKI") Then
            item.Classification = "Organic gemstone"
            item.StoneTypeCode = "S"
            item.ColorHex = "#F5EBE0"
            item.ColorName = "Pearl Off-White"
            item.SpecificGravity = 2.73D
            item.RefractiveIndex = 1.53D
            item.MohsHardness = 3D
        ElseIf value.Contains("CORAL") OrElse value.Contains("MOONGA") OrElse value.Contains("CARNELIAN") Then
            ' Coral and moonga count as organic, and carnelian shares the color as semi-precious.
            item.Classification = If(value.Contains("CORAL") OrElse value.Contains("MOONGA"), "Organic gemstone", "Semi-precious")
            item.StoneTypeCode = "S"
            item.ColorHex = "#FF6B4A"
            item.ColorName = "Coral Red-Orange"
            item.SpecificGravity = 2.65D
            item.RefractiveIndex = 1.65D
            item.MohsHardness = 3.5D
        ElseIf value.Contains("AGATE") OrElse value.Contains("HESSONITE") OrElse value.Contains("GOMED") OrElse value.Contains("AMBER") OrElse value.Contains("SUNSTONE") Then
            ' AMBER is the only organic name in this branch. The other keywords reuse the default
            ' hessonite values and differ only in classification.
            item.Classification = If(value.Contains("AMBER"), "Organic gemstone", "Semi-precious")
            item.StoneTypeCode = "S"
            item.ColorHex = "#D16F3E"
            item.ColorName = "Hessonite Amber"
            item.SpecificGravity = 2.65D
            item.RefractiveIndex = 1.54D
            item.MohsHardness = 7D
        ElseIf value.Contains("TANZANITE") Then
            item.Classification = "Semi-precious"
            item.StoneTypeCode = "S"
            item.ColorHex = "#4F5D75"
            item.ColorName = "Tanzanite Indigo"
            item.SpecificGravity = 3.35D
            item.RefractiveIndex = 1.69D
            item.MohsHardness = 6.5D
        ElseIf value.Contains("AQUA") OrElse value.Contains("AQUM") Then
            item.Classification = "Semi-precious"
            item.StoneTypeCode = "S"
            item.ColorHex = "#64DFDF"
            item.ColorName = "Aquamarine Cyan"
            item.SpecificGravity = 2.72D
            item.RefractiveIndex = 1.57D
            item.MohsHardness = 7.5D
        ElseIf value.Contains("OPAL") Then
            item.Classification = "Semi-precious"
            item.StoneTypeCode = "S"
            item.ColorHex = "#E2E2DF"
            item.ColorName = "Opal Mist"
            item.SpecificGravity = 2.1D
            item.RefractiveIndex = 1.45D
            item.MohsHardness = 6D
        ElseIf value.Contains("AMETHYST") OrElse value.Contains("PURPLE") OrElse value.Contains("VIOLET") OrElse value.Contains("FLUORITE") Then
            item.Classification = "Semi-precious"
            item.StoneTypeCode = "S"
            item.ColorHex = "#9B5DE5"
            item.ColorName = "Amethyst Purple"
            item.SpecificGravity = 2.65D
            item.RefractiveIndex = 1.54D
            item.MohsHardness = 7D
        ElseIf value.Contains("CITRINE") OrElse value.Contains("GOLD") OrElse value.Contains("YELLOW") Then
            item.Classification = "Semi-precious"
            item.StoneTypeCode = "S"
            item.ColorHex = "#D4AF37"
            item.ColorName = "Citrine Gold"
            item.SpecificGravity = 2.65D
            item.RefractiveIndex = 1.54D
            item.MohsHardness = 7D
        ElseIf value.Contains("GARNET") OrElse value.Contains("PYROPE") OrElse value.Contains("ALMANDINE") OrElse value.Contains("RHODOLITE") Then
            item.Classification = "Semi-precious"
            item.StoneTypeCode = "S"
            item.ColorHex = "#7F1D1D"
            item.ColorName = "Garnet Deep Red"
            item.SpecificGravity = 3.8D
            item.RefractiveIndex = 1.76D
            item.MohsHardness = 7.5D
        ElseIf value.Contains("TOURMALINE") Then
            item.Classification = "Semi-precious"
            item.StoneTypeCode = "S"
            item.ColorHex = "#0F766E"
            item.ColorName = "Tourmaline Teal"
            item.SpecificGravity = 3.06D
            item.RefractiveIndex = 1.62D
            item.MohsHardness = 7D
        ElseIf value.Contains("PERIDOT") OrElse value.Contains("GREEN") Then
            item.Classification = "Semi-precious"
            item.StoneTypeCode = "S"
            item.ColorHex = "#84CC16"
            item.ColorName = "Peridot Lime"
            item.SpecificGravity = 3.34D
            item.RefractiveIndex = 1.65D
            item.MohsHardness = 6.5D
        ElseIf value.Contains("TOPAZ") OrElse value.Contains("BLUE") Then
            item.Classification = "Semi-precious"
            item.StoneTypeCode = "S"
            item.ColorHex = "#38BDF8"
            item.ColorName = "Topaz Sky Blue"
            item.SpecificGravity = 3.53D
            item.RefractiveIndex = 1.61D
            item.MohsHardness = 8D
        ElseIf value.Contains("TURQUOISE") OrElse value.Contains("FIROZA") Then
            item.Classification = "Semi-precious"
            item.StoneTypeCode = "S"
            item.ColorHex = "#14B8A6"
            item.ColorName = "Turquoise Jade"
            item.SpecificGravity = 2.76D
            item.RefractiveIndex = 1.61D
            item.MohsHardness = 6D
        ElseIf value.Contains("BLACK") OrElse value.Contains("ONYX") OrElse value.Contains("HEMATITE") OrElse value.Contains("OBSIDIAN") Then
            item.Classification = "Semi-precious"
            item.StoneTypeCode = "S"
            item.ColorHex = "#374151"
            item.ColorName = "Onyx Charcoal"
            item.SpecificGravity = 2.65D
            item.RefractiveIndex = 1.54D
            item.MohsHardness = 7D
        ElseIf value.Contains("CAT") OrElse value.Contains("TIGER") OrElse value.Contains("LEHSUNIA") OrElse value.Contains("SMOKY") OrElse value.Contains("BRONZ") Then
            item.Classification = "Semi-precious"
            item.StoneTypeCode = "S"
            item.ColorHex = "#A16207"
            item.ColorName = "Cat's Eye Honey"
            item.SpecificGravity = 3.73D
            item.RefractiveIndex = 1.75D
            item.MohsHardness = 8.5D
        End If

        ' Always returns a new item that is never added to the cached catalog.
        Return item
    End Function

    ''' <summary>
    ''' A blank name gives ice white. Any other name goes through FindStoneMaster, which returns a
    ''' catalog record or an inferred one.
    ''' </summary>
    Public Shared Function GetStoneColorBrush(stoneName As String) As Brush
        If String.IsNullOrWhiteSpace(stoneName) Then
            Return HexToBrush("#E0F2FE", "#E0F2FE")
        End If

        Dim master = FindStoneMaster(stoneName)
        ' A catalog record with a blank ColorHex falls through to the color inferred from the
        ' name. It does not fall through to ice white.
        If master IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(master.ColorHex) Then
            Return HexToBrush(master.ColorHex, "#E0F2FE")
        End If

        ' The name inference always sets a color, so a blank fallback is not reached here. Only an
        ' unparsable stored hex ends up in HexToBrush's fixed green.
        Dim inferred = InferMetadataForStoneName(stoneName)
        Return HexToBrush(inferred.ColorHex, "#E0F2FE")
    End Function

    ''' <summary>
    ''' FindStoneMaster returns a record, stored or inferred, for every non-blank name. So
    ''' fallbackStoneType decides the answer only when stoneName is blank, and then only "D" (any
    ''' case) returns True.
    ''' </summary>
    Public Shared Function IsStoneNoRequiredForStone(stoneName As String, Optional fallbackStoneType As String = "") As Boolean
        If Not String.IsNullOrWhiteSpace(stoneName) Then
            Dim master = FindStoneMaster(stoneName)
            If master IsNot Nothing Then
                Return master.IsStoneNoRequired
            End If
        End If
        Return String.Equals(fallbackStoneType, "D", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reads every row of the stone names table into records keyed by name, ignoring case. Missing
    ''' or null columns get diamond-like defaults: type "D", "Precious", ice white, specific gravity
    ''' 3.52, refractive index 2.42, hardness 10. The loaded list becomes the cache and is returned.
    ''' </summary>
    Public Shared Function LoadCatalog() As List(Of StoneNameMasterItem)
        ' Keys ignore case, so a later row whose name differs only in case replaces the earlier
        ' record. That record keeps the later row's spelling.
        Dim mergedByName As New Dictionary(Of String, StoneNameMasterItem)(StringComparer.OrdinalIgnoreCase)

        ' Any failure while reading rows, such as a missing StoneName column or an unconvertible
        ' number, is passed to the caller and nothing is cached.
        Try
            ' A Nothing table is treated like an empty one. The method then caches and returns an
            ' empty list.
            Dim dt As DataTable = DBHelper.ExecuteSettingsAdvanced("STONE_NAMES_MASTER", "SELECT", Nothing)
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    Dim stoneName As String = If(IsDBNull(row("StoneName")), "", row("StoneName").ToString().Trim())
                    If String.IsNullOrWhiteSpace(stoneName) Then Continue For

                    Dim stoneTypeCode As String = If(dt.Columns.Contains("StoneTypeCode") AndAlso Not IsDBNull(row("StoneTypeCode")), row("StoneTypeCode").ToString(), "D")
                    ' A stored type code "c" or "C" is read as "N".
                    If String.Equals(stoneTypeCode, "c", StringComparison.OrdinalIgnoreCase) Then stoneTypeCode = "N"
                    Dim classificationValue As String = If(dt.Columns.Contains("Classification") AndAlso Not IsDBNull(row("Classification")), row("Classification").ToString(), "Precious")

                    ' A non-lab, non-American diamond name left at "Precious", either stored or by
                    ' default, becomes "Diamond". That also sets the IsStoneNoRequired default
                    ' below to True when the column is missing.
                    If stoneName.ToUpperInvariant().Contains("DIAMOND") AndAlso Not stoneName.ToUpperInvariant().Contains("AMERICAN") AndAlso Not stoneName.ToUpperInvariant().Contains("CVD") AndAlso Not stoneName.ToUpperInvariant().Contains("LAB") AndAlso String.Equals(classificationValue, "Precious", StringComparison.OrdinalIgnoreCase) Then
                        classificationValue = "Diamond"
                    End If

                    ' A blank or missing shape is inferred from the name.
                    Dim shapeValue As String = If(dt.Columns.Contains("StoneShape") AndAlso Not IsDBNull(row("StoneShape")) AndAlso Not String.IsNullOrWhiteSpace(row("StoneShape").ToString()), row("StoneShape").ToString(), StonesViewModel.InferDefaultShapeFromName(stoneName))
                    ' "PEAR" is kept for other stones but changed to "CABOCHON" for PEARL. A
                    ' stored "ROUND" is treated as a weak value and replaced when the name
                    ' suggests a different shape.
                    If String.Equals(stoneName, "PEARL", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(shapeValue, "PEAR", StringComparison.OrdinalIgnoreCase) Then
                        shapeValue = "CABOCHON"
                    ElseIf String.Equals(shapeValue, "ROUND", StringComparison.OrdinalIgnoreCase) Then
                        Dim inferredShape As String = StonesViewModel.InferDefaultShapeFromName(stoneName)
                        If Not String.Equals(inferredShape, "ROUND", StringComparison.OrdinalIgnoreCase) Then shapeValue = inferredShape
                    End If

                    ' Any non-zero stored value means True. Without the column, only the "Diamond"
                    ' classification requires a stone number.
                    Dim noRequired As Boolean = If(dt.Columns.Contains("IsStoneNoRequired") AndAlso Not IsDBNull(row("IsStoneNoRequired")), Convert.ToInt32(row("IsStoneNoRequired")) <> 0, String.Equals(classificationValue, "Diamond", StringComparison.OrdinalIgnoreCase))

                    mergedByName(stoneName) = New StoneNameMasterItem() With {
                        .Id = If(dt.Columns.Contains("Id") AndAlso Not IsDBNull(row("Id")), Convert.ToInt32(row("Id")), 0),
                        .StoneName = stoneName,
                        .StoneShape = shapeValue,
                        .Classification = classificationValue,
                        .StoneTypeCode = stoneTypeCode,
                        .IsStoneNoRequired = noRequired,
                        .ColorHex = If(dt.Columns.Contains("ColorHex") AndAlso Not IsDBNull(row("ColorHex")), row("ColorHex").ToString(), "#E0F2FE"),
                        .ColorName = If(dt.Columns.Contains("ColorName") AndAlso Not IsDBNull(row("ColorName")), row("ColorName").ToString(), ""),
                        .SpecificGravity = If(dt.Columns.Contains("SpecificGravity") AndAlso Not IsDBNull(row("SpecificGravity")), Convert.ToDecimal(row("SpecificGravity")), 3.52D),
                        .RefractiveIndex = If(dt.Columns.Contains("RefractiveIndex") AndAlso Not IsDBNull(row("RefractiveIndex")), Convert.ToDecimal(row("RefractiveIndex")), 2.42D),
                        .MohsHardness = If(dt.Columns.Contains("MohsHardness") AndAlso Not IsDBNull(row("MohsHardness")), Convert.ToDecimal(row("MohsHardness")), 10D)
                    }
                Next
            End If
        Catch
            Throw
        End Try

        ' Ids are renumbered 1 to n in the dictionary's enumeration order, and the Id read from
        ' each row is discarded. SaveStoneMasterItem relies on this numbering when it gives a new
        ' item Count + 1.
        Dim finalList As New List(Of StoneNameMasterItem)()
        Dim runningId As Integer = 1
        For Each item In mergedByName.Values
            item.Id = runningId
            runningId += 1
            finalList.Add(item)
        Next

        ' Reached only when reading succeeded. An empty result is cached too, but GetCachedCatalog
        ' treats an empty cache as not loaded and reloads on every call.
        _cachedCatalog = finalList
        Return finalList
    End Function

    Public Shared Function GetCachedCatalog() As List(Of StoneNameMasterItem)
        ' A cache that is Nothing or empty triggers a load on each call, so an empty table costs
        ' one database read per lookup.
        If _cachedCatalog Is Nothing OrElse _cachedCatalog.Count = 0 Then
            ' A failed load gives an empty list here, and nothing is cached.
            Try
                Return LoadCatalog()
            Catch
                Return New List(Of StoneNameMasterItem)()
            End Try
        End If
        ' Returns the shared list itself, not a copy.
        Return _cachedCatalog
    End Function

    Public Shared Function FindStoneMaster(stoneName As String) As StoneNameMasterItem
        ' The catalog is loaded before the blank check, so even a blank name can trigger a
        ' database read.
        Dim catalog = GetCachedCatalog()
        If String.IsNullOrWhiteSpace(stoneName) Then Return Nothing
        Dim key = stoneName.Trim()
        ' The match trims the input and ignores case. A miss returns an inferred record that is
        ' not cached, so the next lookup of that name infers again.
        Dim existing = catalog.FirstOrDefault(Function(x) String.Equals(x.StoneName, key, StringComparison.OrdinalIgnoreCase))
        If existing IsNot Nothing Then Return existing
        Return InferMetadataForStoneName(key)
    End Function

    ''' <summary>
    ''' Writes a record to the cache and then to the database. A null item or a blank name does
    ''' nothing.
    ''' </summary>
    Public Shared Sub SaveStoneMasterItem(item As StoneNameMasterItem)
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.StoneName) Then Exit Sub

        Dim catalog = GetCachedCatalog()
        ' When the last load failed, this catalog is a fresh empty list that is not cached, so the
        ' change below is lost once the method returns. Only the database call keeps it.
        Dim existing = catalog.FirstOrDefault(Function(x) String.Equals(x.StoneName, item.StoneName.Trim(), StringComparison.OrdinalIgnoreCase))
        If existing IsNot Nothing Then
            ' The cached record is updated in place and keeps its Id. Its name is stored
            ' uppercased and trimmed, but its shape is copied exactly as given.
            existing.StoneName = item.StoneName.Trim().ToUpperInvariant()
            existing.StoneShape = item.StoneShape
            existing.Classification = item.Classification
            existing.StoneTypeCode = item.StoneTypeCode
            existing.IsStoneNoRequired = item.IsStoneNoRequired
            existing.ColorHex = item.ColorHex
            existing.ColorName = item.ColorName
            existing.SpecificGravity = item.SpecificGravity
            existing.RefractiveIndex = item.RefractiveIndex
            existing.MohsHardness = item.MohsHardness
        Else
            item.StoneName = item.StoneName.Trim().ToUpperInvariant()
            ' The new Id continues LoadCatalog's 1 to n numbering. For a catalog of 12 records,
            ' the new item gets 13. The caller's own item object is added to the cache, so later
            ' changes the caller makes to it show in the cache.
            item.Id = catalog.Count + 1
            catalog.Add(item)
        End If

        ' A database error after the cache has changed clears the cache, so the next call reloads
        ' it from the table, and the error is passed to the caller.
        Try
            ' The database receives normalized values: the name uppercased and trimmed, a blank
            ' shape sent as "ROUND" and other shapes uppercased, and the flag sent as 1 or 0.
            DBHelper.ExecuteSettingsAdvancedNonQuery("STONE_NAMES_MASTER", "SAVE", New With {
                .StoneName = item.StoneName.Trim().ToUpperInvariant(),
                .StoneShape = If(String.IsNullOrWhiteSpace(item.StoneShape), "ROUND", item.StoneShape.Trim().ToUpperInvariant()),
                .Classification = item.Classification,
                .StoneTypeCode = item.StoneTypeCode,
                .IsStoneNoRequired = If(item.IsStoneNoRequired, 1, 0),
                .ColorHex = item.ColorHex,
                .ColorName = item.ColorName,
                .SpecificGravity = item.SpecificGravity,
                .RefractiveIndex = item.RefractiveIndex,
                .MohsHardness = item.MohsHardness
            })
        Catch
            _cachedCatalog = Nothing
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Removes the record from the cache and then from the database. A blank name does nothing.
    ''' </summary>
    Public Shared Sub DeleteStoneMasterItem(stoneName As String)
        If String.IsNullOrWhiteSpace(stoneName) Then Exit Sub
        Dim catalog = GetCachedCatalog()
        Dim existing = catalog.FirstOrDefault(Function(x) String.Equals(x.StoneName, stoneName.Trim(), StringComparison.OrdinalIgnoreCase))
        ' The cached record is removed before the database call. A failed delete clears the cache
        ' and is passed to the caller, so the name returns on the next load if the row
        ' remains.
        If existing IsNot Nothing Then catalog.Remove(existing)

        Try
            ' The trimmed name is sent in the case the caller gave, without uppercasing, even
            ' though saved names are stored uppercased.
            DBHelper.ExecuteSettingsAdvancedNonQuery("STONE_NAMES_MASTER", "DELETE", New With {
                .StoneName = stoneName.Trim()
            })
        Catch
            _cachedCatalog = Nothing
            Throw
        End Try
    End Sub
End Class

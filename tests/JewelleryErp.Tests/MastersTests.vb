Imports JewelleryErp
Imports MySql.Data.MySqlClient

''' <summary>
''' The Advanced Settings master pages (SettingsWindow → SettingsViewModel → each page's view model):
''' the view models load and select as the pages do; saves and deletes, whose view-model methods end
''' in a message box, go through DBHelper with the payload the view model builds.
''' </summary>
<Collection("Database")>
Public Class MastersTests

    ''' <summary>
    ''' The same name goes to DatabaseFixture.Prepare and to DBHelper.CreateConnection in Sql, so
    ''' the raw statements reach the company the fixture prepared.
    ''' </summary>
    Private Const Company As String = "erp_test_masters"

    ''' <summary>
    ''' xUnit builds a new instance for every test, so this clean-up runs before each one. The
    ''' "Database" collection keeps these tests from running alongside the others in that
    ''' collection.
    ''' </summary>
    Public Sub New()
        DatabaseFixture.Prepare(Company)
        ' Empties every master these tests write but keeps metals 1 to 3 (GOLD, SILVER, PLATINUM)
        ' and drops ledgers coded P9..., the prefix of the head made in the categories test.
        ' Leftover rows would otherwise trip the "already exists" checks.
        Sql("DELETE FROM tbl_Purities; DELETE FROM tbl_Metals WHERE MetalId > 3; DELETE FROM tbl_Categories;
             DELETE FROM tbl_Items; DELETE FROM tbl_Item_Categories; DELETE FROM tbl_Makes; DELETE FROM tbl_Tags;
             DELETE FROM tbl_Master_Items; DELETE FROM tbl_Stones; DELETE FROM tbl_Stone_Names; DELETE FROM tbl_Hsn;
             DELETE FROM tbl_Register_Master; DELETE FROM tbl_Acc_Ledgers WHERE AcCode LIKE 'P9%';")
    End Sub

    <Fact>
    Public Sub Metals_AndTheirPurities()
        ' MetalId 0 makes a new metal, and the id it is given is read back from MetalsList.
        Run("METAL", "SAVE", New With {.MetalId = 0, .MetalName = "COPPER", .BaseRate = 750D})
        Run("METAL", "SAVE", New With {.MetalId = 0, .MetalName = "BRASS", .BaseRate = 400D})
        Dim vm As New MetalsViewModel()
        ' Assigning SelectedMetal fills the editor from the row: BaseRate comes back as 750, and
        ' the metal's purities load into PuritiesList.
        vm.SelectedMetal = RowOf(vm.MetalsList, "MetalName", "COPPER")
        Assert.Equal(750D, vm.BaseRate)
        ' Copper's id as the DataRow holds it, passed unchanged into the purity payloads and the
        ' refused delete.
        Dim copper = vm.SelectedMetal("MetalId")
        Run("PURITY", "SAVE", New With {.PurityId = 0, .MetalId = copper, .PurityName = "C99", .Karat = 23.8D, .Fineness = 99D, .Rate = 800D})
        Run("PURITY", "SAVE", New With {.PurityId = 0, .MetalId = copper, .PurityName = "C90", .Karat = 21.6D, .Fineness = 90D, .Rate = 700D})

        ' BRASS has no purities, so its delete goes through, unlike copper's at the end.
        Run("METAL", "DELETE", New With {.MetalId = RowOf(vm.MetalsList, "MetalName", "BRASS")("MetalId")})
        ' Run bypasses the view model, so RefreshCommand rereads the lists before they are
        ' checked.
        vm.RefreshCommand.Execute(Nothing)
        ' The three kept metals come first and COPPER follows; BRASS is gone.
        Assert.Equal({"GOLD", "SILVER", "PLATINUM", "COPPER"}, Column(vm.MetalsList, "MetalName"))
        vm.SelectedMetal = RowOf(vm.MetalsList, "MetalName", "COPPER")
        Assert.Equal({"C99", "C90"}, Column(vm.PuritiesList, "PurityName"))
        vm.SelectedPurity = vm.PuritiesList(1)
        ' The second purity's values land in Karat, Fineness and PurityRate, which is the
        ' payload's Rate.
        Assert.Equal((21.6D, 90D, 700D), (vm.Karat, vm.Fineness, vm.PurityRate))

        Refused("already exists", "METAL", New With {.MetalId = 0, .MetalName = "COPPER", .BaseRate = 1D})
        ' COPPER now has purities, which BRASS did not, and its delete is refused.
        Refused("cannot be deleted", "METAL", New With {.MetalId = copper}, "DELETE")
    End Sub

    <Fact>
    Public Sub Categories_TaxLedgersLogoAndRegister()
        ' HSN row 71 is the TaxId the category below saves.
        Sql("INSERT INTO tbl_Hsn (HSNID, HSNCode, HSNDescription, GSTPercent, IsActive) VALUES (71, '7113', 'GOLD JEWELLERY', 3, 1);")
        ' AutoAssignLedgers makes the heads through EnsureCategoryLedgerHead, with this payload.
        GarsaVia.DBHelper.ExecuteAccLedger("ENSURE_HEAD", New With {.AcCode = "P91001", .AcName = "GOLD 22K PURCHASE A/C (INTRA)", .Gid = "E5110", .LedgerType = "GENERAL", .IsLocked = 1})
        GarsaVia.DBHelper.ExecuteSettingsAdvanced("REGISTER_MASTER", "SAVE", New With {.RegisterID = 0, .RegisterCode = "GR", .RegisterName = "GOLD REGISTER"})
        ' CategoryId is given (91), not 0. The HSN, register, ledger head P91001 and both base64
        ' images are attached by these keys.
        Run("CATEGORY", "SAVE", New With {.CategoryId = 91, .CategoryName = "GOLD 22K", .CategoryType = "NEW", .MetalId = 1, .TaxId = 71,
            .RegisterName = "GOLD REGISTER", .PurIntraAcCode = "P91001", .LogoBase64 = "bG9nbw==", .SignatureBase64 = "c2ln"})
        ' This second category has no tax, register or ledger and is deleted next, which leaves
        ' GOLD 22K alone.
        Run("CATEGORY", "SAVE", New With {.CategoryId = 92, .CategoryName = "SILVER", .CategoryType = "NEW", .MetalId = 2, .TaxId = 0})

        Run("CATEGORY", "DELETE", New With {.CategoryId = 92})
        ' No category is selected explicitly, yet the field checks below find category 91's
        ' values.
        Dim vm As New CategoriesViewModel()
        Assert.Contains(vm.AccountsList, Function(a) a.AcCode = "P91001")
        Assert.Contains(vm.RegistersList, Function(r) r.RegisterName = "GOLD REGISTER")
        ' HSNDisplay joins the code and the description with " - ".
        Assert.Contains("7113 - GOLD JEWELLERY", Column(vm.HsnTable.DefaultView, "HSNDisplay"))
        Assert.Equal({"GOLD 22K"}, Column(vm.CategoriesList, "CategoryName"))
        ' TaxId 71 comes back as HsnId, a Long.
        Assert.Equal((91, 1, 71L, "GOLD REGISTER", "P91001"), (vm.CategoryId, vm.MetalId, vm.HsnId, vm.RegisterName, vm.PurIntraAcCode))
        ' The base64 strings come back exactly as sent.
        Assert.Equal(("bG9nbw==", "c2ln"), (vm.LogoBase64, vm.SignatureBase64))

        ' A new id with an existing name is refused.
        Refused("already exists", "CATEGORY", New With {.CategoryId = 93, .CategoryName = "GOLD 22K"})
    End Sub

    <Fact>
    Public Sub Items_AndTheirCategoryMappings()
        Categories(1, 2)
        ' ItemsViewModel's save: the name, then one mapping per ticked category.
        Run("ITEM", "UPDATE_NAME", New With {.ItemCode = 501, .ItemName = "RING"})
        ' Each ticked category is its own SAVE_MAPPING call, and each call repeats the item name.
        Run("ITEM", "SAVE_MAPPING", New With {.ItemCode = 501, .CategoryId = 1, .ItemName = "RING"})
        Run("ITEM", "SAVE_MAPPING", New With {.ItemCode = 501, .CategoryId = 2, .ItemName = "RING"})
        Run("ITEM", "UPDATE_NAME", New With {.ItemCode = 502, .ItemName = "CHAIN"})
        Run("ITEM", "SAVE_MAPPING", New With {.ItemCode = 502, .CategoryId = 1, .ItemName = "CHAIN"})

        ' DELETE_MAPPING removes one item–category pair; DELETE removes item 502 as a whole.
        Run("ITEM", "DELETE_MAPPING", New With {.ItemCode = 501, .CategoryId = 2})
        Run("ITEM", "DELETE", New With {.ItemCode = 502})
        Dim vm As New ItemsViewModel()
        Assert.Equal({"RING"}, Column(vm.ItemsList, "ItemName"))
        vm.SelectedItem = vm.ItemsList(0)
        ' Selecting RING ticks only category 1, because its mapping to 2 was deleted.
        Assert.Equal({1}, vm.CategoriesList.Where(Function(c) c.IsSelected).Select(Function(c) c.CategoryId))

        ' A new code (503) carrying RING's name is refused.
        Refused("already exists", "ITEM", New With {.ItemCode = 503, .ItemName = "RING"}, "UPDATE_NAME")
    End Sub

    <Fact>
    Public Sub Makes_PerCategory()
        Categories(1, 2)
        ' MakesViewModel's save: the make's unticked rows go (a new make has none), then one row per ticked category.
        Run("MAKE", "DELETE", New With {.MakeCode = 11})
        ' Each SAVE writes one row for make 11 in one category. GroupName is a comma-separated
        ' list.
        For Each cat In {1, 2}
            Run("MAKE", "SAVE", New With {.MakeCode = 11, .CategoryId = cat, .MakeName = "CASTING", .GroupName = "GENERAL,DIAMOND"})
        Next
        Run("MAKE", "SAVE", New With {.MakeCode = 12, .CategoryId = 1, .MakeName = "HANDMADE", .GroupName = "GENERAL"})

        ' With a CategoryId, DELETE removes only make 11's row for category 2, and its category-1
        ' row stays.
        Run("MAKE", "DELETE", New With {.MakeCode = 11, .CategoryId = 2})
        Dim vm As New MakesViewModel()
        ' MakesList holds one row per make and category, so at this point each make shows one row.
        Assert.Equal({"CASTING", "HANDMADE"}, Column(vm.MakesList, "MakeName"))
        vm.SelectedMake = vm.MakesList(0)
        ' The stored "GENERAL,DIAMOND" is split at the comma, and both names are ticked in stored
        ' order.
        Assert.Equal({"GENERAL", "DIAMOND"}, vm.GroupNamesList.Where(Function(g) g.IsSelected).Select(Function(g) g.Name))
        Assert.Equal({1}, vm.CategoriesList.Where(Function(c) c.IsSelected).Select(Function(c) c.CategoryId))

        ' Make 13 cannot take HANDMADE in category 1, where make 12 already has it.
        Refused("already exists", "MAKE", New With {.MakeCode = 13, .CategoryId = 1, .MakeName = "HANDMADE", .GroupName = "GENERAL"})

        ' The page's save of make 11 as HANDMADE, which category 1 refuses, keeps the make's rows.
        Run("MAKE", "SAVE", New With {.MakeCode = 11, .CategoryId = 2, .MakeName = "CASTING", .GroupName = "GENERAL"})
        vm.RefreshCommand.Execute(Nothing)
        vm.SelectedMake = vm.MakesList(0)
        ' The new name is one that make 12 already holds in category 1.
        vm.MakeName = "HANDMADE"
        ' UntilWpf runs the page's save command, and the assertion requires it to return True.
        Assert.True(UntilWpf(Sub() vm.SaveMakeCommand.Execute(Nothing)))
        vm.RefreshCommand.Execute(Nothing)
        ' Rows are ordered by make code and then category, and make 11 keeps both rows under
        ' CASTING.
        Assert.Equal({"11 CASTING 1", "11 CASTING 2", "12 HANDMADE 1"},
                     vm.MakesList.Cast(Of DataRowView)().Select(Function(r) $"{r("MakeCode")} {r("MakeName")} {r("CategoryId")}"))
    End Sub

    <Fact>
    Public Sub MasterItems_ItemTimesMake()
        Categories(1)
        ' Item 501 is mapped to category 1, the category under which the page lists RING.
        Run("ITEM", "SAVE_MAPPING", New With {.ItemCode = 501, .CategoryId = 1, .ItemName = "RING"})
        Run("MAKE", "SAVE", New With {.MakeCode = 11, .CategoryId = 1, .MakeName = "CASTING", .GroupName = "GENERAL"})
        Run("MAKE", "SAVE", New With {.MakeCode = 12, .CategoryId = 1, .MakeName = "HANDMADE", .GroupName = "GENERAL"})
        Run("TAG", "SAVE", New With {.TagCode = 1, .TagName = "NORMAL", .TagWt = 0D, .CorrFactor = 0D})
        For Each mk In {11, 12}
            ' ItemId 0 adds a master item for item 501 with make 11 and then make 12, each at
            ' 12.5% MC.
            Run("MASTER_ITEM", "SAVE", MasterItem(0L, mk, 12.5D))
        Next

        Dim vm As New MasterItemsViewModel()
        ' With one category and one tag present, the constructor has already selected both.
        Assert.Equal((1, 1), (vm.SelectedCategoryId.Value, vm.SelectedTagCode.Value))
        Assert.Equal({"RING"}, vm.ItemsList.Select(Function(i) i.Name))
        Assert.Equal({"CASTING", "HANDMADE"}, Column(vm.MasterItemsList, "MakeName"))
        Dim first = vm.MasterItemsList(0)("ItemId")
        ' Resaving the CASTING row with make 12 would repeat the item 501 × make 12 row, so the
        ' save is refused.
        Refused("already exists", "MASTER_ITEM", MasterItem(CLng(first), 12, 1D))

        Run("MASTER_ITEM", "DELETE", New With {.ItemId = first})
        vm.RefreshCommand.Execute(Nothing)
        vm.SelectedMasterItem = vm.MasterItemsList(0)
        ' Selecting the remaining row fills MCPer and GSTPer from the payload and ticks only make
        ' 12.
        Assert.Equal((12.5D, 3D, True), (vm.MCPer, vm.GSTPer, vm.MakesList.Single(Function(m) m.IsSelected).Code = 12))
    End Sub

    <Fact>
    Public Sub Stones_RateSlabs()
        Categories(1, 2)
        ' StoneCode 0 adds a slab. AppliedCategories holds category ids separated by commas.
        Run("STONE", "SAVE", Stone(0, 0D, 1D, 5000D, "1,2"))
        Run("STONE", "SAVE", Stone(0, 1D, 2D, 7000D, "2"))

        Dim vm As New StonesViewModel()
        ' The ids in AppliedCategories are shown as category names joined with ", ".
        Assert.Equal({"FIRST, SECOND", "SECOND"}, Column(vm.StonesList, "CategoryNames"))
        Run("STONE", "DELETE", New With {.StoneCode = vm.StonesList(0)("StoneCode")})
        vm.RefreshCommand.Execute(Nothing)
        ' After the refresh the fields hold the remaining 1–2 ct slab without any explicit
        ' selection.
        Assert.Equal((1D, 2D, 7000D, "RUBY"), (vm.CtFrom, vm.CtTo, vm.StoneRate, vm.StoneName))
        Assert.Equal({2}, vm.CategoriesList.Where(Function(c) c.IsSelected).Select(Function(c) c.CategoryId))

        ' The same name over the same 1–2 ct range is refused, although the rate and categories
        ' differ.
        Refused("already exists", "STONE", Stone(0, 1D, 2D, 1D, ""))
    End Sub

    <Fact>
    Public Sub StoneNames_Catalogue()
        For Each name In {"EMERALD", "BLUE SAPPHIRE"}
            StoneNameCatalogService.SaveStoneMasterItem(New StoneNameMasterItem With {
                .StoneName = name, .StoneShape = "OVAL", .Classification = "Precious", .StoneTypeCode = "P",
                .ColorHex = "#2ECC71", .ColorName = "Emerald Green", .SpecificGravity = 2.72D, .RefractiveIndex = 1.58D, .MohsHardness = 7.8D})
        Next
        ' A blank name is not saved.
        StoneNameCatalogService.SaveStoneMasterItem(New StoneNameMasterItem With {.StoneName = "  "})
        ' The page deletes the name as listed; the service sends it trimmed, as typed.
        StoneNameCatalogService.DeleteStoneMasterItem(" blue sapphire ")

        Dim vm As New StonesViewModel()
        ' Single holds only if the blank name was skipped and the padded, lower-case delete
        ' removed BLUE SAPPHIRE.
        Dim emerald = vm.StoneNamesCatalog.Single()
        Assert.Equal(("EMERALD", "OVAL", "P", "Emerald Green", 7.8D), (emerald.StoneName, emerald.StoneShape, emerald.StoneTypeCode, emerald.ColorName, emerald.MohsHardness))
    End Sub

    ' ---- helpers -----------------------------------------------------------------------------

    Private Shared Function MasterItem(itemId As Long, makeCode As Integer, mcPer As Decimal) As Object
        ' Every payload shares category 1, item 501, tag 1, branch 0 and 3% GST; only the id, the
        ' make and MCPer vary.
        Return New With {.ItemId = itemId, .CategoryId = 1, .ItemCode = 501, .MakeCode = makeCode, .TagCode = 1, .BranchId = 0,
            .UnitRate = 0D, .MCPer = mcPer, .GramRs = 0D, .LessPer = 0D, .LessAftWt = 0D, .LessAftMCPer = 0D, .GSTPer = 3D,
            .CanEdit = 1, .IsActive = 1, .AllowPieceRate = 0, .RateAsPerBarcode = 0, .AllowStoneDetailing = 0}
    End Function

    Private Shared Function Stone(code As Integer, ctFrom As Decimal, ctTo As Decimal, rate As Decimal, cats As String) As Object
        ' Every stone payload is RUBY, OVAL, type P and active; only the code, the carat range,
        ' the rate and the categories vary.
        Return New With {.StoneCode = code, .StoneName = "RUBY", .StoneShape = "OVAL", .StoneType = "P", .CtFrom = ctFrom, .CtTo = ctTo,
            .StoneRate = rate, .IsActive = 1, .AppliedCategories = cats}
    End Function

    ''' <summary>Categories 1 FIRST and 2 SECOND, gold, detailed barcoding (the master items' lookup).</summary>
    Private Shared Sub Categories(ParamArray ids As Integer())
        For Each id In ids
            ' Id 1 is named FIRST and any other id SECOND, all under metal 1.
            Run("CATEGORY", "SAVE", New With {.CategoryId = id, .CategoryName = If(id = 1, "FIRST", "SECOND"), .CategoryType = "NEW", .MetalId = 1, .DetailedBarcoding = 1})
        Next
    End Sub

    Private Shared Sub Run(section As String, opMode As String, payload As Object)
        ' Calls go straight to DBHelper without the page's message boxes, so a refusal reaches the
        ' caller as an exception.
        GarsaVia.DBHelper.ExecuteSettingsAdvancedNonQuery(section, opMode, payload)
    End Sub

    Private Shared Sub Refused(message As String, section As String, payload As Object, Optional opMode As String = "SAVE")
        ' ThrowsAny accepts any exception type. Only part of its message is matched, and opMode
        ' defaults to SAVE.
        Assert.Contains(message, Assert.ThrowsAny(Of Exception)(Sub() Run(section, opMode, payload)).Message)
    End Sub

    Private Shared Sub Sql(text As String)
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            ' The whole text runs as one command, so several semicolon-separated statements go in
            ' one call.
            Call New MySqlCommand(text, cn).ExecuteNonQuery()
        End Using
    End Sub

End Class

Imports System.Text.Json
Imports JewelleryErp
Imports MySql.Data.MySqlClient

''' <summary>
''' Advanced Settings sub-pages (advances, old-gold rules, HSN, services, branches, bill purities,
''' base processes, issue types) and the start-up cache. Each page is opened with the settings window's
''' own command and loaded and reloaded through its view model; saves and deletes send the view model's
''' payload through the call it makes (its Save / Delete end in a message box, which needs WPF).
''' </summary>
<Collection("Database")>
Public Class AdvancedSettingsTests

    ''' <summary>
    ''' Each test class works in its own company database; DatabaseFixture installs it afresh only
    ''' on the first Prepare of a run, so the tests below clear and refill the tables they read
    ''' instead of relying on an empty schema.
    ''' </summary>
    Private Const Company As String = "erp_test_masters2"
    ' A 1x1 PNG, as a logo or signature is stored.
    Private Const Png As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNkYPhfDwAChwGA60e6kgAAAABJRU5ErkJggg=="

    Public Sub New()
        ' xUnit makes a new instance for every test, so this repoints DBHelper at the test company
        ' and empties DataCache before each test method.
        DatabaseFixture.Prepare(Company)
    End Sub

    ''' <summary>Opens a page as the settings window's navigation button does.</summary>
    Private Shared Function Open(Of T)(show As Func(Of SettingsViewModel, RelayCommand)) As T
        ' A fresh settings view model per call, so no page state carries over from an earlier
        ' Open.
        Dim settings As New SettingsViewModel()
        ' Running the navigation command is what sets CurrentViewModel; T must match the page that
        ' command shows, or the cast below throws InvalidCastException.
        show(settings).Execute(Nothing)
        Return CType(CObj(settings.CurrentViewModel), T)
    End Function

    Private Shared Sub Sql(ParamArray statements As String())
        ' All statements share one connection and run in the order given, so a caller lists rows
        ' that refer to a table before the table's own rows.
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            For Each s In statements
                Using cmd As New MySqlCommand(s, cn) : cmd.ExecuteNonQuery() : End Using
            Next
        End Using
    End Sub

    Private Shared Sub Save(section As String, payload As Object)
        ' Goes through the same DBHelper call the pages use, bypassing the view model and its
        ' message box; the page sees the change only after its RefreshCommand runs.
        GarsaVia.DBHelper.ExecuteSettingsAdvancedNonQuery(section, "SAVE", payload)
    End Sub

    Private Shared Sub Delete(section As String, payload As Object)
        GarsaVia.DBHelper.ExecuteSettingsAdvancedNonQuery(section, "DELETE", payload)
    End Sub

    Private Shared Function Refused(act As Action) As String
        ' ThrowsAny fails the test if the call succeeds, so this both proves the save was refused
        ' and returns the server's message for a substring check.
        Return Assert.ThrowsAny(Of Exception)(act).Message
    End Function

    ' AdvancesViewModel sends only OpMode inside p_data (no Section), through Utilities.Getdata.
    Private Shared Sub Advance(values As Dictionary(Of String, Object))
        ' The dictionary's keys become the JSON property names inside p_data, so OpMode alone
        ' picks save or delete for the procedure.
        JewelleryErp.Utilities.Getdata("sp_settings_advanced", New Dictionary(Of String, Object) From {
            {"p_data", JsonSerializer.Serialize(values)}}, "I")
    End Sub

    Private Shared Function AdvanceRow(id As Integer, name As String) As Dictionary(Of String, Object)
        ' The id is given by the caller rather than left at 0, so a duplicate name can be tried
        ' under a new id to show the check is by name.
        Return New Dictionary(Of String, Object) From {
            {"OpMode", "SAVE"}, {"AdvId", id}, {"AdvName", name}, {"AdvType", "FIXED"}, {"MinAmount", 500D},
            {"MinPercent", 10D}, {"MaxPercent", 90D}, {"ValidDays", 30}, {"IsActive", 1}}
    End Function

    <Fact>
    Public Sub Advances_SaveReloadDelete()
        ' Clears the table so the counts below are exact.
        Sql("DELETE FROM tbl_Advances")
        Advance(AdvanceRow(1, "GOLD BOOKING"))
        Advance(AdvanceRow(2, "SILVER BOOKING"))

        Dim vm = Open(Of AdvancesViewModel)(Function(w) w.ShowAdvancesCommand)
        ' The count text is the row count followed by the page's noun, with nothing filtered yet.
        Assert.Equal("2 Advances", vm.RecordCountText)
        ' The first row is selected on load and fills the form.
        Assert.Equal(("GOLD BOOKING", "FIXED", 500D, 90D, 30), (vm.AdvName, vm.AdvType, vm.MinAmount, vm.MaxPercent, vm.ValidDays))

        ' Id 3 is new but the name repeats row 1, and the save is refused; nothing is stored, so
        ' id 3 is free again for the save further down.
        Assert.Contains("already used", Refused(Sub() Advance(AdvanceRow(3, "GOLD BOOKING"))))

        Advance(New Dictionary(Of String, Object) From {{"OpMode", "DELETE"}, {"AdvId", 1}})
        ' The delete went round the view model, so only a refresh drops the row from AdvancesList.
        vm.RefreshCommand.Execute(Nothing)
        Assert.Equal({"SILVER BOOKING"}, vm.AdvancesList.Cast(Of DataRowView).Select(Function(r) r("AdvName").ToString()))

        Advance(AdvanceRow(3, "GOLD 50% ADVANCE"))
        vm.RefreshCommand.Execute(Nothing)
        vm.SearchText = "50% adv"
        ' After the delete and the new row there are 2 advances; the lower-case search "50% adv"
        ' matches only "GOLD 50% ADVANCE", so the text shows the filtered count of the total and
        ' the match ignores case.
        Assert.Equal("1 of 2 Advances", vm.RecordCountText)
    End Sub

    <Fact>
    Public Sub OldGoldRules_SaveReloadDelete()
        ' Category 901 is type OLD and 902 is NEW, so the page's category list can be checked to
        ' offer only the OLD one.
        Sql("DELETE FROM tbl_Old_Gold_Rules", "DELETE FROM tbl_Categories WHERE CategoryId IN (901, 902)",
            "INSERT INTO tbl_Categories (CategoryId, CategoryName, CategoryType) VALUES (901, 'OLD GOLD', 'OLD'), (902, 'GOLD ORN', 'NEW')")
        ' RuleId 0 asks for a new rule; the two saves below differ only in OldType.
        Dim rule = Function(name As String, type As String) New With {.RuleId = 0, .OldItem = name, .OldType = type,
            .RateMinus = 50D, .RatePlus = 0D, .DepWtMinus = 0.2D, .DepWtPlus = 0D, .IsActive = 1}
        Save("OLD_GOLD_RULE", rule("OLD GOLD", "KDM"))
        Save("OLD_GOLD_RULE", rule("OLD GOLD", "HALLMARKED"))

        Dim vm = Open(Of OldGoldRulesViewModel)(Function(w) w.ShowOldGoldRulesCommand)
        ' Only the OLD category appears, so the page filters the categories by type.
        Assert.Equal({"OLD GOLD"}, vm.CategoriesList.Cast(Of DataRowView).Select(Function(r) r("CategoryName").ToString()))
        Assert.Equal("2 Rules", vm.RecordCountText)
        ' As the assert shows, the second row is the KDM rule, not the first one saved; selecting
        ' it fills the form fields and RuleId.
        vm.SelectedRule = vm.RulesList(1)
        Assert.Equal(("KDM", 50D, 0.2D), (vm.OldType, vm.RateMinus, vm.DepWtMinus))

        ' The same item and type in lower case is refused, so the duplicate check ignores case.
        Assert.Contains("already exists", Refused(Sub() Save("OLD_GOLD_RULE", rule("old gold", "kdm"))))

        ' RuleId is the selected KDM rule's, so the HALLMARKED rule is what remains.
        Delete("OLD_GOLD_RULE", New With {.RuleId = vm.RuleId})
        vm.RefreshCommand.Execute(Nothing)
        Assert.Equal({"HALLMARKED"}, vm.RulesList.Cast(Of DataRowView).Select(Function(r) r("OldType").ToString()))
    End Sub

    Private Shared Function Hsn(code As String, description As String, gst As Decimal) As Object
        ' The code goes in both HSN and HsnCode; CGST and SGST are each half the GST and IGST the
        ' whole, so 3 gives 1.5, 1.5 and 3.
        Return New With {.HsnId = 0L, .HSN = code, .HsnCode = code, .HsnDescription = description, .CategoryId = 0,
            .GstPercent = gst, .CgstPercent = gst / 2, .SgstPercent = gst / 2, .IgstPercent = gst, .CessPercent = 0D,
            .UnitCode = "GMS", .IsActive = 1}
    End Function

    <Fact>
    Public Sub Hsn_SaveReloadDelete()
        ' Categories are unlinked and services removed before the HSN rows they may point at are
        ' deleted.
        Sql("UPDATE tbl_Categories SET HSNID = NULL", "DELETE FROM tbl_Services", "DELETE FROM tbl_Hsn")
        Save("HSN", Hsn("7113", "GOLD JEWELLERY", 3D))
        Save("HSN", Hsn("9985", "MAKING SERVICE", 18D))

        Dim vm = Open(Of HsnViewModel)(Function(w) w.ShowHsnCommand)
        ' The page's category list starts with a placeholder row for an HSN tied to no category.
        Assert.Equal("-- NO CATEGORY --", vm.CategoriesTable.Rows(0)("CategoryName").ToString())
        Assert.Equal("2 HSN Codes", vm.RecordCountText)
        vm.SelectedHsn = vm.HsnList(0)
        ' CategoryId was saved as 0 and reads back as an empty Integer?, while CGST reads 1.5 from
        ' the 3 percent GST.
        Assert.Equal(("7113", "GOLD JEWELLERY", 3D, 1.5D, "GMS", CType(Nothing, Integer?)),
                     (vm.HsnCode, vm.HsnDescription, vm.GSTPercent, vm.CGSTPercent, vm.UnitCode, vm.CategoryId))

        ' A repeated code with another description is refused, so uniqueness is by code.
        Assert.Contains("already exists", Refused(Sub() Save("HSN", Hsn("7113", "OTHER", 3D))))

        Delete("HSN", New With {.HsnId = vm.HsnId})
        vm.RefreshCommand.Execute(Nothing)
        Assert.Equal({"9985"}, vm.HsnList.Cast(Of DataRowView).Select(Function(r) r("HSN").ToString()))
    End Sub

    <Fact>
    Public Sub Services_SaveReloadDelete()
        Sql("UPDATE tbl_Categories SET HSNID = NULL", "DELETE FROM tbl_Services", "DELETE FROM tbl_Hsn")
        Save("HSN", Hsn("9988", "JOB WORK", 5D))
        ' The HSN table holds just the one row saved above, so its first row carries the id the
        ' service links to.
        Dim hsnId = Convert.ToInt32(GarsaVia.DBHelper.ExecuteSettingsAdvanced("HSN", "SELECT").Rows(0)("HSNID"))
        Dim service = Function(name As String, hsn As Integer) New With {.ServiceId = 0, .ServiceName = name, .GstPer = 18D,
            .IsActive = 1, .ServiceType = "SALE", .HSNID = hsn}
        Save("SERVICE", service("HALLMARKING", hsnId))
        ' HSNID 0 saves a service linked to no HSN.
        Save("SERVICE", service("POLISHING", 0))

        Dim vm = Open(Of ServicesViewModel)(Function(w) w.ShowServicesCommand)
        ' The HSN picker starts with a no-HSN row and shows each code as "code - description".
        Assert.Equal({"-- NO HSN --", "9988 - JOB WORK"}, vm.HsnTable.Rows.Cast(Of DataRow).Select(Function(r) r("HSNDisplay").ToString()))
        Assert.Equal("2 Services", vm.RecordCountText)
        vm.SelectedService = vm.ServicesList(0)
        ' HsnId is converted so it can be compared with the integer id read back at the top of the
        ' test.
        Assert.Equal(("HALLMARKING", 18D, "SALE", hsnId), (vm.ServiceName, vm.GstPer, vm.ServiceType, Convert.ToInt32(vm.HsnId)))

        ' POLISHING already exists, so a second save of the same name is refused.
        Assert.Contains("already exists", Refused(Sub() Save("SERVICE", service("POLISHING", 0))))

        Delete("SERVICE", New With {.ServiceId = vm.ServiceId})
        vm.RefreshCommand.Execute(Nothing)
        Assert.Equal({"POLISHING"}, vm.ServicesList.Cast(Of DataRowView).Select(Function(r) r("ServiceName").ToString()))
    End Sub

    Private Shared Function Branch(code As String, name As String, gstin As String, ledger As String) As Object
        ' Logo and signature carry the same small PNG so the round trip and the image decoding can
        ' be checked.
        Return New With {.BranchId = 0, .BranchCode = code, .ShortName = code, .BranchName = name, .Address1 = "MAIN ROAD",
            .Address2 = "", .Address3 = "", .District = "THRISSUR", .State = "KERALA", .StateCode = "32", .Pin = "680001",
            .Phone = "", .RMMobile1 = "9000000001", .RMMobile2 = "", .RMMobile3 = "", .RMMobile4 = "", .Email = "", .Website = "",
            .Fax = "", .GSTIN = gstin, .PAN = "", .BankName = "", .BankBranch = "", .IFSC = "", .AccountNo = "", .PayQRCode = "",
            .LogoBase64 = Png, .SignatureBase64 = Png, .BranchLedgerCode = ledger, .IsHeadOffice = 1, .IsDefaultBranch = 0,
            .IsActive = 1, .PrintLogoOnly = 0}
    End Function

    <Fact>
    Public Sub Branches_SaveReloadDelete_AndBranchHelperReadsThem()
        ' Barcode series and master items are cleared before the branches themselves.
        Sql("DELETE FROM tbl_Barcode_Series", "DELETE FROM tbl_Master_Items", "DELETE FROM tbl_Branches")
        Save("BRANCH", Branch("TSR", "THRISSUR", "32ABCDE1234F1Z5", "C1001"))
        ' A branch with no ledger code, to show the ledger is optional.
        Save("BRANCH", Branch("EKM", "ERNAKULAM", "32ABCDE1234F2Z4", Nothing))

        Dim vm = Open(Of BranchesViewModel)(Function(w) w.ShowBranchesCommand)
        ' The ledger picker shows each account as "code - name"; C1001 must come with the
        ' installed company data.
        Assert.Contains(vm.LedgerAccountsList.Rows.Cast(Of DataRow), Function(r) r("DisplayName").ToString() = "C1001 - CASH")
        Assert.Equal("2 Branches", vm.RecordCountText)
        vm.SelectedBranch = vm.BranchesList(0)
        Assert.Equal(("TSR", "32ABCDE1234F1Z5", "C1001", Png, Png), (vm.BranchCode, vm.GSTIN, vm.BranchLedgerCode, vm.LogoBase64, vm.SignatureBase64))

        ' The id of the TSR branch, selected above, is used by every helper lookup and by the
        ' delete.
        Dim id = vm.BranchId
        ' Called with True before the helper's lookups by id, so they see the branches saved
        ' above.
        BranchHelper.GetAllBranches(True)
        Assert.Equal("32", BranchHelper.GetBranchStateCode(id))
        ' Of the four mobile fields only the first is filled, and only that one comes back.
        Assert.Equal({"9000000001"}, BranchHelper.GetRegionalManagerMobiles(id))
        ' The stored base64 decodes to an image, so the logo survived the save unchanged.
        Assert.NotNull(BranchHelper.GetImageFromBase64(BranchHelper.GetBranchRow(id)("LogoBase64").ToString()))

        ' The lower-case code "tsr" is refused, so the branch code check ignores case.
        Assert.Contains("already used", Refused(Sub() Save("BRANCH", Branch("tsr", "OTHER", "", Nothing))))

        Delete("BRANCH", New With {.BranchId = id})
        vm.RefreshCommand.Execute(Nothing)
        Assert.Equal({"EKM"}, vm.BranchesList.Cast(Of DataRowView).Select(Function(r) r("BranchCode").ToString()))
    End Sub

    <Fact>
    Public Sub BillPurities_SaveReloadDelete()
        Sql("DELETE FROM tbl_Bill_Purities")
        ' Metal 1 is the one the assert below finds named GOLD in the metals list.
        Save("BILL_PURITY", New With {.BPurityId = 0, .MetalId = 1, .BPurity = 91.6D})

        Dim vm = Open(Of BillPuritiesViewModel)(Function(w) w.ShowBillPuritiesCommand)
        Assert.Contains(vm.MetalsList.Cast(Of DataRowView), Function(r) r("MetalName").ToString() = "GOLD")
        ' The footer's Save (its success message needs WPF), then its Refresh.
        vm.SelectedMetalId = 1
        vm.BPurity = 75D
        Assert.True(UntilWpf(Sub() vm.SaveCommand.Execute(Nothing)))
        vm.RefreshCommand.Execute(Nothing)
        ' One purity from the direct save plus the one from the page's own Save.
        Assert.Equal("2 Purities", vm.RecordCountText)
        vm.SelectedPurity = vm.PuritiesList(0)
        ' Selecting the first row puts its metal and purity back into the form fields.
        Assert.Equal((1, 91.6D), (vm.SelectedMetalId, vm.BPurity))

        ' The same metal and purity as the page's saved 75 is refused.
        Assert.Contains("already exists", Refused(Sub() Save("BILL_PURITY", New With {.BPurityId = 0, .MetalId = 1, .BPurity = 75D})))

        ' Delete stops at its confirmation; Yes sends the selected purity's id, as below.
        Assert.True(UntilWpf(Sub() vm.DeleteCommand.Execute(Nothing)))
        ' BPurityId is that of the row selected above, the 91.6 purity.
        Delete("BILL_PURITY", New With {.BPurityId = vm.BPurityId})
        vm.RefreshCommand.Execute(Nothing)
        ' Only the purity saved through the page remains.
        Assert.Equal({75D}, vm.PuritiesList.Cast(Of DataRowView).Select(Function(r) Convert.ToDecimal(r("BPurity"))))
    End Sub

    <Fact>
    Public Sub BaseProcess_SaveReloadDelete()
        Sql("DELETE FROM tbl_Base_Process", "DELETE FROM tbl_Categories WHERE CategoryId IN (911, 912)",
            "INSERT INTO tbl_Categories (CategoryId, CategoryName) VALUES (911, 'BP RING'), (912, 'BP CHAIN')")
        ' Categories are stored as one comma-separated list of names, not as ids.
        Dim process = Function(name As String) New With {.PID = 0, .Categories = "BP RING, BP CHAIN", .Process = name,
            .Purity = "YES", .MinLPer = 0.5D, .MaxLPer = 2D}
        Save("BASE_PROCESS", process("MELTING"))
        Save("BASE_PROCESS", process("REFINING"))

        Dim vm = Open(Of BaseProcessViewModel)(Function(w) w.ShowBaseProcessCommand)
        Assert.Equal("2 Processes", vm.RecordCountText)
        vm.SelectedProcess = vm.ProcessesList(0)
        Assert.Equal(("MELTING", "YES", 2D), (vm.Process, vm.Purity, vm.MaxLPer))
        ' The page splits that list and ticks both categories; the names are sorted because the
        ' checklist's order is not the saved order.
        Assert.Equal({"BP CHAIN", "BP RING"}, vm.CategoriesList.Where(Function(c) c.IsSelected).Select(Function(c) c.CategoryName).OrderBy(Function(n) n))

        ' A process name already saved is refused.
        Assert.Contains("already exists", Refused(Sub() Save("BASE_PROCESS", process("MELTING"))))

        Delete("BASE_PROCESS", New With {.PID = vm.PID})
        vm.RefreshCommand.Execute(Nothing)
        Assert.Equal({"REFINING"}, vm.ProcessesList.Cast(Of DataRowView).Select(Function(r) r("Process").ToString()))
    End Sub

    <Fact>
    Public Sub IssueTypes_SaveReloadDelete_WithWorkflowRules()
        Sql("DELETE FROM tbl_Issue_Purposes", "DELETE FROM tbl_Categories WHERE CategoryId IN (921, 922)",
            "INSERT INTO tbl_Categories (CategoryId, CategoryName) VALUES (921, 'IT RING'), (922, 'IT CHAIN')")
        Dim vm = Open(Of IssueTypesViewModel)(Function(w) w.ShowIssueTypesCommand)
        ' With no type selected, the page starts on the same-stock-return rule.
        Assert.Equal("SAME_STOCK_RETURN", vm.SelectedWorkflowRule.Code)
        ' Single throws unless exactly one rule has this code.
        Dim sale = vm.WorkflowRulesList.Single(Function(r) r.Code = "CASH_SETTLEMENT")
        Assert.False(sale.IsReceiptApplicable)

        ' The payloads SaveType builds for a same-stock purpose limited to one category and a sale.
        Save("ISSUE_TYPE", New With {.PurposeId = 0, .IssueTypeId = 1, .IssueTypeName = "OUTWARD", .TransactionNature = "FOR_HALLMARK",
            .RuleCode = "SAME_STOCK_RETURN", .IssueLabel = "FOR HALLMARK", .ReceiptLabel = "FROM HALLMARK",
            .FromCategory = "IT RING", .ToCategory = "[SAME CATEGORY]"})
        ' The sale payload copies its type, nature, code and receipt label from the rule itself,
        ' as the page does.
        Save("ISSUE_TYPE", New With {.PurposeId = 0, .IssueTypeId = sale.IssueTypeId, .IssueTypeName = sale.IssueTypeName,
            .TransactionNature = sale.TransactionNature, .RuleCode = sale.Code, .IssueLabel = "FOR SALE",
            .ReceiptLabel = sale.DefaultReceiptLabel, .FromCategory = "[ALL CATEGORIES]", .ToCategory = "[NOT APPLICABLE]"})

        ' Both saves went round the view model, so the list is reloaded here.
        vm.RefreshCommand.Execute(Nothing)
        Assert.Equal("2 Types", vm.RecordCountText)
        vm.SelectedType = vm.TypesList(0)
        Assert.Equal(("FOR HALLMARK", "FROM HALLMARK", "Same Stock Return"), (vm.IssueLabel, vm.ReceiptLabel, vm.SelectedWorkflowRule.DisplayName))
        ' Only IT RING is ticked, matching the single FromCategory saved.
        Assert.Equal({"IT RING"}, vm.CategoriesList.Where(Function(c) c.IsSelected).Select(Function(c) c.CategoryName))
        vm.SelectedType = vm.TypesList(1)
        Assert.Equal("CASH_SETTLEMENT", vm.SelectedWorkflowRule.Code)
        ' "[NOT APPLICABLE]" leaves no target category ticked.
        Assert.DoesNotContain(vm.TargetCategoriesList, Function(c) c.IsSelected)

        ' A payload carrying only a label repeating "FOR SALE" in lower case is refused, so the
        ' label is what must be unique, regardless of case.
        Assert.Contains("already exists", Refused(Sub() Save("ISSUE_TYPE", New With {.PurposeId = 0, .IssueLabel = "for sale"})))

        ' The first row is the hallmark type, so the sale type is what remains.
        Delete("ISSUE_TYPE", New With {.PurposeId = Convert.ToInt32(vm.TypesList(0)("PurposeId"))})
        vm.RefreshCommand.Execute(Nothing)
        Assert.Equal({"FOR SALE"}, vm.TypesList.Cast(Of DataRowView).Select(Function(r) r("IssueLabel").ToString()))
    End Sub

    <Fact>
    Public Sub DataCache_RefreshAll_FillsEveryListFromOneCall()
        ' Every table the cache reads gets one known row; INSERT IGNORE keeps a tag row that may
        ' already exist from failing the batch.
        Sql("DELETE FROM tbl_Master_Items", "DELETE FROM tbl_Item_Categories", "DELETE FROM tbl_Items", "DELETE FROM tbl_Makes",
            "DELETE FROM tbl_Purities", "DELETE FROM tbl_Stones", "DELETE FROM tbl_Staff", "DELETE FROM tbl_Advances",
            "DELETE FROM tbl_Categories WHERE CategoryId = 931",
            "INSERT INTO tbl_Categories (CategoryId, CategoryName, MetalId) VALUES (931, 'DC GOLD', 1)",
            "INSERT INTO tbl_Items (ItemCode, ItemName) VALUES (1, 'RING')", "INSERT INTO tbl_Item_Categories VALUES (1, 931)",
            "INSERT INTO tbl_Makes (MakeCode, CategoryId, MakeName) VALUES (1, 931, 'CASTING')",
            "INSERT INTO tbl_Purities (MetalId, PurityName, Karat, Fineness, Rate) VALUES (1, '22K', 22, 91.6, 6000)",
            "INSERT INTO tbl_Stones (StoneName) VALUES ('RUBY')", "INSERT INTO tbl_Staff (StaffCode, StaffName) VALUES ('S1', 'ANU')",
            "INSERT INTO tbl_Advances (AdvId, AdvName) VALUES (1, 'GOLD BOOKING')",
            "INSERT IGNORE INTO tbl_Tags (TagCode, TagName) VALUES (1, 'PLAIN')")

        ' Clearing first makes IsInitialized below depend on this RefreshAll alone.
        DataCache.Clear()
        DataCache.RefreshAll()
        Try
            Assert.True(DataCache.IsInitialized)
            ' Account groups come only with the single GET_ALL_BASIC_DATA call (no per-table fallback).
            Assert.Contains(DataCache.AccountGroupsTable.Rows.Cast(Of DataRow), Function(r) r("Gid").ToString() = "E5110")
            Assert.Equal("GOLD", DataCache.ResolveMetalCode(1))
            Assert.Contains("RING", DataCache.GetItemsByMetal("GOLD"))
            Assert.Contains("CASTING", DataCache.GetMakesByMetalAndItem("GOLD", ""))
            Assert.Equal("CASTING", DataCache.ResolveMakeCode(1, "GOLD", "RING"))
            ' Purities come back as the Karat value, 22, not the PurityName "22K", and the rate
            ' lookup uses the same key.
            Assert.Equal({"22"}, DataCache.GetPuritiesByMetal("GOLD"))
            Assert.Equal(6000D, DataCache.GetPurityRate("GOLD", "22"))
            Assert.Equal({"RUBY"}, DataCache.GetStoneNames())
            Assert.Equal({"GOLD BOOKING"}, DataCache.GetAdvanceNames())
            Assert.Equal("ANU", DataCache.GetStaffName("S1"))
            ' These tables are only checked to be loaded, not for their contents.
            For Each t In {DataCache.CategoriesTable, DataCache.ItemsTable, DataCache.MakesTable, DataCache.BranchesTable,
                           DataCache.IssueTypesTable, DataCache.IssuePurposesTable, DataCache.BillPuritiesTable, DataCache.ProcessTable,
                           DataCache.RefineTable, DataCache.InvoiceStylesTable, DataCache.SystemSettingsTable, DataCache.ServicesTable,
                           DataCache.CustomersTable, DataCache.StaffTable, DataCache.PuritiesTable, DataCache.MetalsTable}
                Assert.NotNull(t)
            Next
        Finally
            DataCache.Clear() ' the cache is process-wide: leave it empty for the other tests
        End Try
    End Sub

    <Fact>
    Public Sub DataCache_CategoryWithoutGst_TakesNoOtherCategorysRate()
        ' An in-memory table with no database, holding just the columns the GST lookup reads.
        Dim cats As New DataTable()
        cats.Columns.Add("CategoryName")
        cats.Columns.Add("GSTPercent", GetType(Decimal))
        cats.Rows.Add("DC SILVER", 3D)
        ' The zero-GST category comes after one with 3 percent, so a lookup that fell back to
        ' another row would return 3.
        cats.Rows.Add("DC GOLD", 0D)
        ' PopulateCategories fills the shared cache directly, so the Finally below must clear it.
        DataCache.PopulateCategories(cats)
        Try
            ' IGST is the category's own GST percent: 3 for DC SILVER and 0 for DC GOLD.
            Assert.Equal(3D, DataCache.GetCategoryGstRates("DC SILVER").IGST)
            Assert.Equal(0D, DataCache.GetCategoryGstRates("DC GOLD").IGST)
        Finally
            DataCache.Clear()
        End Try
    End Sub

End Class

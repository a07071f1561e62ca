Imports System.IO
Imports JewelleryErp
Imports MySql.Data.MySqlClient

''' <summary>
''' The Manufacturing window (sidebar Manufacturing → ManufacturingWindow → its pages). The dashboard
''' view model loads as the window shows it; the other pages' view models load and save through
''' message boxes and dialogs (WPF), so their jobs go through MfgService with the models and payloads
''' those view models build, and the tables they read back are read by the columns they read.
''' </summary>
<Collection("Database")>
Public Class ManufacturingTests

    ''' <summary>
    ''' Name of the company database that Prepare, Sql and the MfgService calls work against.
    ''' </summary>
    Private Const Company As String = "erp_test_mfg"
    ''' <summary>
    ''' One service per test instance, shared by the test and every helper it calls.
    ''' </summary>
    Private ReadOnly Svc As New MfgService()

    Public Sub New()
        DatabaseFixture.Prepare(Company)
        ' All manufacturing, stock and barcode tables are emptied, so each test starts from zero.
        ' QR-1001, WRK-001, the Single() lookups on job and design lists, and the register
        ' balances all depend on it.
        Sql("DELETE FROM tbl_Mfg_Job_Cards; DELETE FROM tbl_Mfg_Job_Stages; DELETE FROM tbl_Mfg_Gold_Issues;
             DELETE FROM tbl_Mfg_Process_Txns; DELETE FROM tbl_Mfg_Scrap_Receipts; DELETE FROM tbl_Mfg_Losses;
             DELETE FROM tbl_Mfg_Loss_Recoveries; DELETE FROM tbl_Mfg_Job_Stones; DELETE FROM tbl_Mfg_Stone_Txns;
             DELETE FROM tbl_Mfg_Qc_Inspections; DELETE FROM tbl_Mfg_Designs; DELETE FROM tbl_Mfg_Design_Stones;
             DELETE FROM tbl_Mfg_Workers; DELETE FROM tbl_Mfg_Worker_Process_Map; DELETE FROM tbl_Mfg_Alloy_Recipes;
             DELETE FROM tbl_Mfg_Processes; DELETE FROM tbl_Stock_Movements; DELETE FROM tbl_Stock_Opening;
             DELETE FROM tbl_Barcode_Stock; DELETE FROM tbl_Barcode_Stock_Stones; DELETE FROM tbl_Barcode_Registers;")
        ' The process master is seeded again (mfg.sql seeds an empty one).
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            ' The script runs after the deletes. Worker and Stage look processes up by code
            ' (MELTING, CASTING, FILING, QC, STONE_SETTING), so the master must be seeded before
            ' any test body runs.
            Call New MySqlScript(cn, File.ReadAllText(Path.Combine(DatabaseFixture.RepoRoot, "database", "company", "tables", "mfg.sql"))).Execute()
        End Using
    End Sub

    <Fact>
    Public Sub JobCard_GoldIssueTwoStagesLossRecoveryQc_DashboardAndReports()
        ' Opening stock: 100 g standard gold (SGR), 5 g copper (CUR).
        Opening(22, 100D) : Opening(4, 5D)
        Dim melter = Worker("RAVI", "MELTING"), caster = Worker("SURESH", "CASTING"), checker = Worker("QC ANIL", "QC")
        ' One component at 100% means the whole alloy weight is drawn from register 4 as copper.
        Svc.SaveAlloyRecipe(New MfgAlloyRecipeModel With {.TargetColour = "Yellow Gold", .TargetCarat = "ALL", .ComponentName = "Copper",
                                                          .ComponentRatioPct = 100D, .RegisterId = 4, .IsActive = True})
        Dim job = NewJob(units:=1)

        ' Gold & alloy issue, as ExecutePostGoldAlloyIssue posts it: 10 g at 99.9 brought to 91.6 with
        ' the formula's alloy, split by the Yellow Gold recipe.
        Dim alloy = Math.Round(10D * (99.9D - 91.6D) / 91.6D, 3)
        Svc.IssueGoldAndAlloy(New MfgGoldAlloyIssueModel With {
            .JobId = job.JobId, .WorkerId = melter.ArtisanId, .WorkerName = melter.ArtisanName, .StdGoldRegisterId = 22,
            .StdGoldWt = 10D, .StdGoldPurity = 99.9D, .TargetPurity = 91.6D, .TargetColour = "Yellow Gold", .AlloyPurity = 0D,
            .IssuedAlloyWt = alloy, .AlloyRegisterId = 4,
            .AlloyBreakdownJson = $"[{{""component"":""Copper"",""ratioPct"":100,""weightGrams"":{alloy}}}]"})
        ' Register 22 drops from 100 to 90 g, and register 4 drops from 5 to 5 − 0.906 = 4.094 g.
        Assert.Equal((90D, 5D - alloy), (Register(22).AvailableGrwt, Register(4).AvailableGrwt))

        ' Stage 1, melting: the gold and its alloy in, 0.020 g lost outright.
        Stage(job, "MELTING", melter, 10D, alloy, output:=10.886D, direct:=0.02D)
        ' Stage 2, casting: scrap back to MGR and a recoverable loss.
        Stage(job, "CASTING", caster, 10.886D, 0D, output:=10.6D, scrap:=0.18D, recoverable:=0.106D)
        Dim mid = Svc.LoadDashboard().Tables(0).Rows(0)
        ' Casting has balanced: 10.6 out + 0.18 scrap + 0.106 loss = 10.886 in. Before QC the job
        ' is active, with 10.6 g in process and 0.106 g loss pending.
        Assert.Equal((1, 10.6D, 0.106D), (CInt(mid("ActiveJobsCount")), CDec(mid("MetalInProcessWt")), CDec(mid("TotalPendingLossWt"))))

        ' Loss recovery: 0.100 g back into MGR, the rest written off.
        Dim pending = Svc.GetPendingLosses("OPEN", 0, 0, 0)
        ' The columns MfgLossRecoveryViewModel.LoadPendingLosses reads from both tables.
        Assert.Empty("loss_id orig_mfg_txn_id job_id job_no process_id process_name worker_id worker_name loss_type material_type purity original_pending_wt recovered_wt written_off_wt pending_balance_wt expected_recovery_date loss_date status overdue_days remarks".Split(" "c).Where(Function(c) Not pending.Tables(0).Columns.Contains(c)))
        Assert.Empty("recovery_id recovery_no recovery_date loss_id orig_mfg_txn_id job_no process_name worker_name recovered_wt recovered_purity assay_status unrecovered_writeoff_wt remaining_pending_wt stock_ledger_id remarks created_by".Split(" "c).Where(Function(c) Not pending.Tables(1).Columns.Contains(c)))
        Dim loss = pending.Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal((0.106D, "CASTING"), (CDec(loss("pending_balance_wt")), loss("process_name").ToString()))
        ' 0.1 recovered + 0.01 written off = 0.11 g, which exceeds the 0.106 g pending, so the
        ' save is refused.
        Assert.Contains("cannot exceed Pending Balance", Assert.ThrowsAny(Of Exception)(Sub() Svc.SaveLossRecovery(CInt(loss("loss_id")), 0.1D, 91.6D, 0.01D, 7, "")).Message)
        ' 0.1 + 0.006 = 0.106 g clears the balance exactly, which is why no OPEN loss remains.
        Svc.SaveLossRecovery(CInt(loss("loss_id")), 0.1D, 91.6D, 0.006D, 7, "Recovery against CASTING LOSS")
        Assert.Empty(Svc.GetPendingLosses("OPEN", 0, 0, 0).Tables(0).Rows)

        ' QC passes the piece into finished stock (NGR) as one tag.
        Dim qcStage = Stages(job).Single(Function(s) s.ProcessCode = "QC")
        Dim qc = Svc.SaveQcAndTransfer(New MfgQcInspectionModel With {
            .JobId = job.JobId, .ProcessEntryId = qcStage.ProcessEntryId, .WorkerId = checker.ArtisanId, .WorkerName = checker.ArtisanName,
            .UnitsReceived = 1, .UnitsApproved = 1, .WeightReceived = 10.6D, .WeightApproved = 10.6D, .CheckedBy = "QC INSPECTOR"}, True, "", "IN-HOUSE MFG")
        Assert.Matches("^B\d+$", qc.Barcode)
        Assert.Equal(10.6D, Register(8).AvailableGrwt)
        ' Register 7 holds 0.18 g of casting scrap plus the 0.1 g recovery: 0.28 g.
        Assert.Equal(0.28D, Register(7).AvailableGrwt)

        ' The dashboard as the window opens it.
        Dim dash As New MfgDashboardViewModel()
        ' After QC the only job is completed, and nothing is left in process or pending loss.
        Assert.Equal((1, 0, 1, 0D, 0D), (dash.CompletedJobsCount, dash.ActiveJobsCount, dash.TotalJobsCount, dash.MetalInProcessWt, dash.TotalPendingLossWt))
        Assert.Equal((10D, alloy, 0.18D), (dash.TotalGoldIssuedWt, dash.TotalAlloyIssuedWt, dash.TotalScrapReturnedWt))
        Assert.Equal(100.0, dash.JobProgressList.Single().ProgressPct)
        Dim casting = dash.StagePipelineList.Single(Function(p) p.ProcessName = "CASTING")
        Assert.Equal((10.886D, 10.6D, 0.18D, 0.106D), (casting.WeightIn, casting.WeightOut, casting.ScrapWt, casting.RecoverableLossWt))
        ' Zero balances are dropped, and the rows are sorted into the expected order by their
        ' position in {22, 4, 7, 8}.
        Assert.Equal({(22, 90D), (4, 5D - alloy), (7, 0.28D), (8, 10.6D)},
                     dash.StockRegistersList.Where(Function(r) r.AvailableGrwt <> 0).Select(Function(r) (r.RegisterId, r.AvailableGrwt)).OrderBy(Function(r) Array.IndexOf({22, 4, 7, 8}, r.RegisterId)))

        ' The reports page.
        Dim jobRow = Report("JOB_CARDS").Tables(0).Rows(0)
        Assert.Equal(("Completed", 10.6D, 0D, 0D), (jobRow("Status").ToString(), CDec(jobRow("FinishedWt")), CDec(jobRow("PendingLossWt")), CDec(jobRow("MetalInProcessWt"))))
        Dim lossRep = Report("LOSS_RECOVERY")
        Assert.Equal(("RECOVERED", 0.1D, 0.006D), (lossRep.Tables(0).Rows(0)("Status").ToString(), CDec(lossRep.Tables(0).Rows(0)("RecoveredWt")), CDec(lossRep.Tables(0).Rows(0)("WrittenOffWt"))))
        Dim scrap = Report("SCRAP_CENTRAL")
        Assert.Equal(0.18D, CDec(scrap.Tables(0).Rows(0)("GrossWt")))
        ' The scrap register's net is the same 0.28 g, counting the recovery as well as the scrap.
        Assert.Equal(0.28D, CDec(scrap.Tables(1).Select("RegisterId = 7")(0)("MfgNetGrwt")))
        Dim finished = Report("FINISHED_STOCK")
        Assert.Equal((qc.Barcode, 10.6D, "NGR"), (finished.Tables(1).Rows(0)("Barcode").ToString(), CDec(finished.Tables(1).Rows(0)("Grwt")), finished.Tables(1).Rows(0)("RegisterCode").ToString()))
        Dim suresh = Report("WORKER").Tables(0).Select("WorkerName = 'SURESH'")(0)
        ' The caster received melting's 10.886 g and returned 10.6 g. Returned weight excludes
        ' scrap and loss, and nothing is pending after the recovery.
        Assert.Equal((10.886D, 10.6D, 0D), (CDec(suresh("IssuedWt")), CDec(suresh("ReturnedWt")), CDec(suresh("PendingLossWt"))))
    End Sub

    <Fact>
    Public Sub ProcessEntry_ReturnMoreThanIssued_Refused()
        Dim w = Worker("RAVI", "FILING")
        Dim job = NewJob(units:=1)
        ' Returned weight 4.9 + scrap 0.2 = 5.1 g, which is more than the 5 g issued.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Stage(job, "FILING", w, 5D, 0D, output:=4.9D, scrap:=0.2D))
        Assert.Contains("more than the weight issued", ex.Message)
        ' Table 3 holds the job's process transactions, so an empty table shows the refused entry
        ' left nothing behind.
        Assert.Empty(Svc.GetJobFullDetails(job.JobId, job.JobNo).Tables(3).Rows)
    End Sub

    <Fact>
    Public Sub Design_WithStlFileAndStones_SavedListedAndLockedOnceUsed()
        ' A 10 mm cube, as a binary STL file.
        Dim stl = Path.Combine(Path.GetTempPath(), "mfg_cube.stl")
        ' The file is 84 + 12 × 50 = 684 bytes: a header, a count and twelve 50-byte triangles.
        File.WriteAllBytes(stl, CubeStl(10.0F))
        Dim bytes = File.ReadAllBytes(stl)
        Dim nextCode = Svc.GetNextDesignCode()
        ' QR-1001 is the first number only because the designs table was emptied.
        Assert.Equal("QR-1001", nextCode.QrId)

        ' ExecuteSaveDesign: the code built from category and item, the STL attached as the browse
        ' step attaches it, the stone rows with a name and a weight (a "+" is dropped).
        Dim design As New MfgDesignModel With {
            .DesignCode = MfgDesignCreationViewModel.BuildCategoryItemDesignCode("Diamond", "Ring", 1), .QrId = nextCode.QrId,
            .ItemName = "Ring", .CategoryName = "Diamond", .MetalName = "GOLD", .CaratPurity = "18K", .GrossWt = 15.5D, .NetWt = 15.34D,
            .DiamondCts = 0.6D, .ColorCts = 0.2D, .TotalStonePcs = 12, .StlFileName = Path.GetFileName(stl), .StlFileSize = bytes.Length,
            .StlFileBase64 = Convert.ToBase64String(bytes), .ThumbnailBase64 = "iVBORw0KGgo=", .Description = "Ring - Diamond"}
        ' The trailing "+" is gone from the saved name, as the stone comparison below expects.
        design.Stones.Add(New MfgDesignStoneModel With {.StoneName = "ROUND BRILLIANT DIAMOND+", .StoneSizeMm = 1.5D, .StoneNos = 10, .StoneWeight = 0.6D})
        design.Stones.Add(New MfgDesignStoneModel With {.StoneName = "RUBY", .StoneSizeMm = 2D, .StoneNos = 2, .StoneWeight = 0.2D})
        ' This stone has no weight, so only two of the three stones come back.
        design.Stones.Add(New MfgDesignStoneModel With {.StoneName = "EMERALD", .StoneNos = 1, .StoneWeight = 0D})
        Dim saved = Svc.SaveDesign(design)
        ' The expected code ends in the current year's last two digits.
        Assert.Equal(($"DRG1001/{Date.Today:yy}", "QR-1001"), (saved.DesignCode, saved.QrId))

        Dim listed = Svc.GetDesigns().Single()
        ' StlFileSize is compared as a Long, the type the listing returns.
        Assert.Equal((15.5D, 0.6D, 0.2D, "mfg_cube.stl", CLng(bytes.Length)), (listed.GrossWt, listed.DiamondCts, listed.ColorCts, listed.StlFileName, listed.StlFileSize))
        Dim details = Svc.GetDesignDetails(listed.DesignId, listed.DesignCode)
        ' The STL bytes must survive the base64 round trip unchanged.
        Assert.Equal(bytes, Convert.FromBase64String(details.Tables(0).Rows(0)("stl_file_base64").ToString()))
        Assert.Equal({("ROUND BRILLIANT DIAMOND", 10, 0.6D, 0), ("RUBY", 2, 0.2D, 1)},
                     details.Tables(1).Rows.Cast(Of DataRow).Select(Function(r) (r("stone_name").ToString(), CInt(r("pcs")), CDec(r("carat_weight")), CInt(r("is_color_stone")))))

        ' Once a job card uses it the design can no longer be edited.
        NewJob(units:=1, design:=listed)
        listed.GrossWt = 16D
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Svc.SaveDesign(listed))
        Assert.Contains("already undergone a Job Card", ex.Message)
        ' Numbering has still moved on to QR-1002 after the one saved design.
        Assert.Equal("QR-1002", Svc.GetNextDesignCode().QrId)
    End Sub

    <Fact>
    Public Sub NewJobCard_NumberedWithDesignStonesPerUnit_AttachRefusedOnceLocked()
        Dim ring = SavedDesign("Ring", ("ROUND BRILLIANT DIAMOND", 10, 0.5D), ("RUBY", 2, 0.2D))
        Dim pendant = SavedDesign("Pendant", ("ROUND BRILLIANT DIAMOND", 4, 0.2D))
        ' GenerateJobNo only previews the number. The card saved with it keeps it, and the preview
        ' after that save is a different number.
        Dim preview = Svc.GenerateJobNo()
        Dim job = NewJob(units:=3, design:=ring)
        Assert.Equal((preview, "Pending", ring.DesignCode), (job.JobNo, job.Status, job.DesignCode))
        Assert.NotEqual(preview, Svc.GenerateJobNo())
        ' Design stones are multiplied by the 3 units: 10 × 3 = 30 pcs and 0.5 × 3 = 1.5 ct; 2 × 3
        ' = 6 pcs and 0.2 × 3 = 0.6 ct.
        Assert.Equal({("ROUND BRILLIANT DIAMOND", 30, 1.5D), ("RUBY", 6, 0.6D)}, JobStones(job).Select(Function(s) (s.Name, s.Pcs, s.Cts)))

        ' Attach another design from the production page, then production begins and locks it.
        Svc.AttachDesignToJob(job.JobId, pendant.DesignId)
        ' The pendant's stones replace the ring's rather than adding to them: 4 × 3 = 12 pcs and
        ' 0.2 × 3 = 0.6 ct.
        Assert.Equal({("ROUND BRILLIANT DIAMOND", 12, 0.6D)}, JobStones(job).Select(Function(s) (s.Name, s.Pcs, s.Cts)))
        ' The first process entry starts production, and production locks the design.
        Stage(job, "MELTING", Worker("RAVI", "MELTING"), 10D, 0D)
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Svc.AttachDesignToJob(job.JobId, ring.DesignId))
        Assert.Contains("design is locked", ex.Message)
        ' A typed job number another card has is refused.
        Dim dup As New MfgJobModel With {.JobNo = job.JobNo, .ItemName = "RING", .TargetPurity = 91.6D}
        ' A hand-typed number that another card already has is refused.
        Assert.Contains("already exists", Assert.ThrowsAny(Of Exception)(Sub() Svc.SaveJobCard(dup)).Message)
    End Sub

    <Fact>
    Public Sub ProductionWorkspace_JobListDetailsAndMappedWorkers()
        Opening(22, 50D)
        Dim ravi = Worker("RAVI", "FILING"), mohan = Worker("MOHAN", "FILING")
        Dim job = NewJob(units:=1)
        ' The gold is already at the target purity, so no alloy is issued. The issue has a
        ' WorkerName but no WorkerId.
        Svc.IssueGoldAndAlloy(New MfgGoldAlloyIssueModel With {.JobId = job.JobId, .WorkerName = "MELTING", .StdGoldRegisterId = 22,
            .StdGoldWt = 5D, .StdGoldPurity = 91.6D, .TargetPurity = 91.6D, .AlloyRegisterId = 4, .AlloyBreakdownJson = "[]"})
        Stage(job, "FILING", ravi, 5D, 0D)

        Dim listed = Svc.GetJobCardsList().Single()
        ' DesignLocked is true even though the card has no design, because a stage has been
        ' posted.
        Assert.Equal(("In Progress", "FILING", 5D, True), (listed.Status, listed.CurrentProcess, listed.StdGoldIssuedWt, listed.DesignLocked))
        Dim ds = Svc.GetJobFullDetails(job.JobId, job.JobNo)
        Assert.Equal(5D, CDec(ds.Tables(2).Rows(0)("std_gold_wt")))
        Assert.Equal(("RAVI", "ISSUED"), (ds.Tables(3).Rows(0)("worker_name").ToString(), ds.Tables(3).Rows(0)("status").ToString()))
        Dim filing = Stages(job).Single(Function(s) s.ProcessCode = "FILING")
        ' Both RAVI and MOHAN are mapped to FILING, which gives the count of 2.
        Assert.Equal(("In Progress", 5D, 2), (filing.Status, filing.IssueGrossWt, filing.MappedWorkersCount))
        Dim mapped = Svc.GetMappedWorkersForProcess(filing.ProcessId, job.JobId)
        Assert.Equal({("MOHAN", "Available", 0D), ("RAVI", "In Process", 5D)}, mapped.Select(Function(m) (m.WorkerName, m.WorkerStatus, m.IssuedWt)))
        ' 50 − 5 = 45. Only the gold issue drew on register 22; the FILING entry naming that
        ' register drew nothing more.
        Assert.Equal(45D, Register(22).AvailableGrwt)
    End Sub

    <Fact>
    Public Sub Stones_IssueReturnOverReturnRefused_QcIntoDiamondRegister()
        Dim setter = Worker("KIRAN", "STONE_SETTING")
        Dim job = NewJob(units:=1, design:=SavedDesign("Ring", ("ROUND BRILLIANT DIAMOND", 10, 0.5D)))
        Dim stone = Function(issuedPcs As Integer, issuedCts As Decimal, setPcs As Integer, setCts As Decimal, brokenPcs As Integer, brokenCts As Decimal) _
            New MfgStoneItemModel With {.JobId = job.JobId, .StoneName = "ROUND BRILLIANT DIAMOND", .StoneType = "DIAMOND", .StoneSizeMm = 1.5D,
                                        .IssuedPcs = issuedPcs, .IssuedCts = issuedCts, .SetPcs = setPcs, .SetCts = setCts, .BrokenPcs = brokenPcs, .BrokenCts = brokenCts}
        ' ExecuteSaveStoneTransaction: issue 11 stones to the setter, 10 come back set and 1 broken.
        Svc.SaveStoneTransaction(job.JobId, setter.ArtisanId, setter.ArtisanName, "ISSUE", stone(11, 0.55D, 0, 0D, 0, 0D), 1, "")
        ' 12 returned set is more than the 11 issued.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Svc.SaveStoneTransaction(job.JobId, setter.ArtisanId, setter.ArtisanName, "RETURN", stone(0, 0D, 12, 0.6D, 0, 0D), 1, ""))
        Assert.Contains("more than the setter holds", ex.Message)
        ' 10 set + 1 broken = 11, which balances the issue exactly.
        Svc.SaveStoneTransaction(job.JobId, setter.ArtisanId, setter.ArtisanName, "RETURN", stone(0, 0D, 10, 0.5D, 1, 0.05D), 1, "")
        Dim row = Svc.GetJobFullDetails(job.JobId, job.JobNo).Tables(4).Rows(0)
        Assert.Equal((10, 11, 10, 1, 0D), (CInt(row("required_pcs")), CInt(row("issued_pcs")), CInt(row("set_pcs")), CInt(row("broken_pcs")), CDec(row("variance_cts"))))
        ' No opening stock was posted for register 6, so stone movements take it below zero.
        Assert.Equal(-0.11D, Register(6).AvailableGrwt)

        ' QC of a diamond job: the tag goes to NDR carrying the design's stones.
        Dim qc = Svc.SaveQcAndTransfer(New MfgQcInspectionModel With {.JobId = job.JobId, .WorkerName = "QC", .UnitsReceived = 1, .UnitsApproved = 1,
                                                                       .WeightReceived = 4.2D, .WeightApproved = 4.2D}, True, "ab1234", "IN-HOUSE MFG")
        Dim tag = Report("FINISHED_STOCK").Tables(1).Rows(0)
        Assert.Equal((qc.Barcode, "NDR", "AB1234", 0.1D), (tag("Barcode").ToString(), tag("RegisterCode").ToString(), tag("Huid").ToString(), CDec(tag("Stwt"))))
        Assert.Equal("Completed", Svc.GetJobCardsList().Single().Status)
        Assert.Equal(0D, CDec(Report("STONE").Tables(0).Rows(0)("VarianceCts")))
    End Sub

    <Fact>
    Public Sub Settings_ProcessesWorkersMapsAndAlloyRecipes()
        ' A new process as ExecuteSaveProcess sends it: upper-cased, code from the name, at sequence 3.
        Svc.SaveProcess(New MfgProcessMasterModel With {.ProcessCode = "HAND_ENGRAVING", .ProcessName = "HAND ENGRAVING", .ProcessCategory = "Pre-Finishing",
                                                        .SequenceNo = 3, .StandardLossPct = 0.5D, .RecoveryDays = 7, .IsActive = True})
        ' The names are re-queried on every call, so each assertion sees the current order of the
        ' first four active processes.
        Dim names = Function() Svc.GetProcesses(True).Select(Function(p) p.ProcessName).Take(4).ToArray()
        Assert.Equal({"MELTING", "CASTING", "HAND ENGRAVING", "FILING"}, names())
        Dim engraving = Svc.GetProcesses(True).Single(Function(p) p.ProcessName = "HAND ENGRAVING")
        ' "UP" swaps the process with the one before it.
        Svc.ReorderProcess(engraving.ProcessId, "UP")
        Assert.Equal({"MELTING", "HAND ENGRAVING", "CASTING", "FILING"}, names())
        ' A name already in use is refused even when the code is new.
        Assert.Contains("already exists", Assert.ThrowsAny(Of Exception)(Sub() Svc.SaveProcess(New MfgProcessMasterModel With {.ProcessName = "CASTING", .ProcessCode = "CAST2"})).Message)

        ' Workers: the code is given by the database, the maps are ticked one process at a time.
        Dim w = Worker("RAVI", "HAND_ENGRAVING", "FILING")
        ' WRK-001 holds only because the workers table was emptied.
        Assert.Equal("WRK-001", w.ArtisanCode)
        ' Unticking a map keeps the row with is_active 0, as table 2 shows, while MappedProcesses
        ' lists only the active FILING map.
        Svc.SaveWorkerProcessMap(w.ArtisanId, engraving.ProcessId, False)
        Dim ds = Svc.GetSettingsData()
        Assert.Equal({("FILING", 1), ("HAND ENGRAVING", 0)}, ds.Tables(2).Rows.Cast(Of DataRow).Select(Function(r) (r("process_name").ToString(), CInt(r("is_active")))).OrderBy(Function(r) r.Item1))
        Assert.Equal("FILING", Svc.GetArtisans().Single().MappedProcesses)

        ' A used process cannot be deleted; an unused one can.
        Stage(NewJob(units:=1), "FILING", w, 3D, 0D)
        ' Posting an entry makes FILING a used process. HAND ENGRAVING can still be deleted
        ' despite its inactive map row.
        Assert.Contains("cannot be deleted", Assert.ThrowsAny(Of Exception)(Sub() Svc.DeleteProcess(Svc.GetProcesses().Single(Function(p) p.ProcessCode = "FILING").ProcessId)).Message)
        Svc.DeleteProcess(engraving.ProcessId)
        Assert.DoesNotContain("HAND ENGRAVING", names())

        ' Alloy recipes, one component per save; a component the colour and carat have is refused.
        Svc.SaveAlloyRecipe(New MfgAlloyRecipeModel With {.TargetColour = "Rose Gold", .TargetCarat = "ALL", .ComponentName = "Copper", .ComponentRatioPct = 80D, .RegisterId = 4, .IsActive = True})
        Svc.SaveAlloyRecipe(New MfgAlloyRecipeModel With {.TargetColour = "Rose Gold", .TargetCarat = "ALL", .ComponentName = "Silver", .ComponentRatioPct = 20D, .RegisterId = 4, .IsActive = True})
        ' Colour, carat and component together must be unique, so a second Copper entry for Rose
        ' Gold is refused.
        Assert.Contains("already has the component", Assert.ThrowsAny(Of Exception)(Sub() Svc.SaveAlloyRecipe(New MfgAlloyRecipeModel With {.TargetColour = "Rose Gold", .TargetCarat = "ALL", .ComponentName = "Copper"})).Message)
        Dim recipes = Svc.GetSettingsData().Tables(3)
        ' Both components point at register 4, so both show its register name.
        Assert.Equal({("Copper", 80D, "COPPER REGISTER"), ("Silver", 20D, "COPPER REGISTER")},
                     recipes.Rows.Cast(Of DataRow).Select(Function(r) (r("component_name").ToString(), CDec(r("component_ratio_pct")), r("register_name").ToString())))
    End Sub

    ' ── helpers ────────────────────────────────────────────────────────────

    ''' <summary>A worker saved and mapped to processes, as the settings page does.</summary>
    Private Function Worker(name As String, ParamArray processCodes As String()) As MfgArtisanModel
        Dim w As New MfgArtisanModel With {.ArtisanName = name, .IsActive = True}
        ' SaveWorker fills ArtisanId and ArtisanCode into the model, and the maps below rely on
        ' that id.
        Svc.SaveWorker(w)
        For Each code In processCodes
            ' Single throws if the code is missing from the process master or appears in it twice.
            Svc.SaveWorkerProcessMap(w.ArtisanId, Svc.GetProcesses().Single(Function(p) p.ProcessCode = code).ProcessId, True)
        Next
        Return w
    End Function

    ''' <summary>A job card saved from NewJobCardWindow as PrepareNewJobCard fills it.</summary>
    Private Function NewJob(units As Integer, Optional design As MfgDesignModel = Nothing) As MfgJobModel
        Dim job As New MfgJobModel With {.JobNo = Svc.GenerateJobNo(), .JobDate = Date.Today, .TargetDate = Date.Today.AddDays(7),
            .ItemName = "GOLD JEWELLERY", .CategoryName = "GOLD JEWELLERY", .MetalName = "GOLD", .CaratPurity = "22K",
            .TargetPurity = 91.6D, .TargetColour = "Yellow Gold", .TargetUnits = units, .TargetGrossWt = 10D, .Status = "Pending"}
        ' In a single-line If, both colon-separated assignments depend on the condition.
        If design IsNot Nothing Then job.DesignId = design.DesignId : job.DesignCode = design.DesignCode
        Svc.SaveJobCard(job)
        ' The card is re-read from the list so callers get Status, DesignCode and the other listed
        ' fields.
        Return Svc.GetJobCardsList().Single(Function(j) j.JobId = job.JobId)
    End Function

    Private Function Stages(job As MfgJobModel) As List(Of MfgProcessStageModel)
        Return Svc.LoadJobStages(job.JobId, job.JobNo)
    End Function

    ''' <summary>A process entry saved from ProcessEntryWindow (ExecuteSaveProcessTransactionModal).</summary>
    Private Sub Stage(job As MfgJobModel, code As String, w As MfgArtisanModel, input As Decimal, alloy As Decimal,
                      Optional output As Decimal = 0D, Optional direct As Decimal = 0D, Optional scrap As Decimal = 0D,
                      Optional recoverable As Decimal = 0D)
        Dim st = Stages(job).Single(Function(s) s.ProcessCode = code)
        ' The entry always names register 22 and uses input purity 99.5 and scrap purity 91.6.
        ' output > 0 and 7 are passed exactly as the window sends them.
        Svc.SaveProcessTransaction(New MfgProcessTransactionModel With {
            .JobId = job.JobId, .ProcessEntryId = st.ProcessEntryId, .ProcessId = st.ProcessId, .WorkerId = w.ArtisanId,
            .WorkerName = w.ArtisanName, .StdGoldRegisterId = 22, .InputWt = input, .InputPurity = 99.5D, .AlloyWt = alloy,
            .OutputWt = output, .DirectLossWt = direct, .ScrapReturnedWt = scrap, .ScrapPurity = 91.6D,
            .RecoverableLossWt = recoverable}, output > 0D, 7)
    End Sub

    ''' <summary>A design saved from the design page with its stones.</summary>
    Private Function SavedDesign(item As String, ParamArray stones As (Name As String, Pcs As Integer, Cts As Decimal)()) As MfgDesignModel
        Dim code = Svc.GetNextDesignCode()
        ' DesignCode is left empty. The lookup below finds the design by d.DesignCode, which
        ' depends on SaveDesign writing the assigned code back into d.
        Dim d As New MfgDesignModel With {.DesignCode = "", .QrId = code.QrId, .ItemName = item, .CategoryName = "Diamond", .GrossWt = 4D,
                                          .DiamondCts = stones.Sum(Function(s) s.Cts)}
        For Each s In stones
            d.Stones.Add(New MfgDesignStoneModel With {.StoneName = s.Name, .StoneNos = s.Pcs, .StoneWeight = s.Cts, .StoneSizeMm = 1.5D})
        Next
        Svc.SaveDesign(d)
        Return Svc.GetDesigns().Single(Function(x) x.DesignCode = d.DesignCode)
    End Function

    Private Function JobStones(job As MfgJobModel) As IEnumerable(Of (Name As String, Pcs As Integer, Cts As Decimal))
        Return Svc.GetJobFullDetails(job.JobId, job.JobNo).Tables(4).Rows.Cast(Of DataRow).
            Select(Function(r) (r("stone_name").ToString(), CInt(r("required_pcs")), CDec(r("required_cts"))))
    End Function

    ''' <summary>A binary STL of a cube of the given side: 12 triangles, wound outwards.</summary>
    Private Shared Function CubeStl(side As Single) As Byte()
        ' Bits 0, 1 and 2 of the corner index select x, y and z. For example, i = 5 gives (side,
        ' 0, side).
        Dim v = Function(i As Integer) New Single() {If((i And 1) <> 0, side, 0F), If((i And 2) <> 0, side, 0F), If((i And 4) <> 0, side, 0F)}
        ' Two triangles for each of the six faces, with the corner order giving outward-facing
        ' triangles.
        Dim faces = {{0, 2, 3}, {0, 3, 1}, {4, 5, 7}, {4, 7, 6}, {0, 1, 5}, {0, 5, 4}, {2, 6, 7}, {2, 7, 3}, {0, 4, 6}, {0, 6, 2}, {1, 3, 7}, {1, 7, 5}}
        Using ms As New MemoryStream(), bw As New BinaryWriter(ms)
            ' An 80-byte zero header followed by the triangle count as a UInt32.
            bw.Write(New Byte(79) {}) : bw.Write(CUInt(12))
            For f = 0 To 11
                ' The normal is written as three zero floats, 12 bytes.
                bw.Write(New Single() {0F, 0F, 0F}.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
                For k = 0 To 2
                    ' Three corners of three floats each, 36 bytes.
                    For Each c In v(faces(f, k)) : bw.Write(c) : Next
                Next
                ' The 2-byte attribute count ends each 50-byte triangle.
                bw.Write(CUShort(0))
            Next
            Return ms.ToArray()
        End Using
    End Function

    Private Function Register(id As Integer) As MfgStockRegisterBalanceModel
        ' DataTable.Select filters by id; (0) throws if the register has no row.
        Dim r = Svc.GetStockRegistersForMfg().Tables(0).Select($"RegisterID = {id}")(0)
        Return New MfgStockRegisterBalanceModel With {.RegisterId = id, .AvailableGrwt = CDec(r("AvailableGrwt"))}
    End Function

    Private Function Report(type As String) As DataSet
        ' The window runs from three months back to tomorrow, so entries dated today are included.
        Return Svc.GetMfgReports(type, Date.Today.AddMonths(-3), Date.Today.AddDays(1), 0, 0, 0, "ALL", "PROCESS_TO_WORKER", "")
    End Function

    Private Shared Sub Opening(registerId As Integer, grwt As Decimal)
        ' The financial year starts in April, so January to March belong to the previous year: a
        ' March date in year Y gives Y − 1.
        Dim fy = Date.Today.Year - If(Date.Today.Month < 4, 1, 0)
        ' Invariant culture guarantees "." as the decimal separator in the SQL text whatever the
        ' machine's locale.
        Sql($"INSERT INTO tbl_Stock_Opening (FinYear, RegisterID, Grwt) VALUES ({fy}, {registerId}, {grwt.ToString(Globalization.CultureInfo.InvariantCulture)})")
    End Sub

    ''' <summary>
    ''' Runs against the company database, and a single call can carry several statements, as the
    ''' constructor's deletes do.
    ''' </summary>
    Private Shared Sub Sql(text As String)
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            Using cmd As New MySqlCommand(text, cn) : cmd.ExecuteNonQuery() : End Using
        End Using
    End Sub
End Class

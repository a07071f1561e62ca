' Maps the manufacturing screens' reads and writes onto four DBHelper entry points: ExecuteMfg,
' ExecuteMfgDataSet, ExecuteMfgGeneral and ExecuteMfgGeneralDataSet. Each method passes an
' operation string, usually with an anonymous parameter object whose OpMode repeats that string,
' and either returns the raw DataTable or DataSet or turns rows into model objects. Row mapping
' fills gaps with fixed defaults. Columns checked with Columns.Contains may be absent from the
' result, while unchecked columns must be present. Save methods return the result table unchanged,
' so the caller decides what a result means. The class holds no fields, so calls need no set order
' and share no state.
Imports GarsaVia

Public Class MfgRepository
    ''' <summary>
    ''' Returns every table produced by GET_JOB_CARDS. GetJobCardsList runs the same operation but
    ''' reads only the second table, so the first table is reached only through this method.
    ''' </summary>
    Public Function GetDashboardData() As DataSet
        Return DBHelper.ExecuteMfgDataSet("GET_JOB_CARDS", Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Builds one MfgJobModel per row of the second GET_JOB_CARDS table. The method returns an
    ''' empty list, never Nothing, when the call gives no result or fewer than two tables.
    ''' </summary>
    Public Function GetJobCardsList() As List(Of MfgJobModel)
        Dim jobs As New List(Of MfgJobModel)
        Dim ds As DataSet = DBHelper.ExecuteMfgDataSet("GET_JOB_CARDS", Nothing, Nothing)
        ' Tables(1) is read by index, so the check needs at least two tables. A result with only
        ' one table yields an empty list instead of an IndexOutOfRangeException.
        If ds IsNot Nothing AndAlso ds.Tables.Count > 1 Then
            Dim dt = ds.Tables(1)
            For Each row As DataRow In dt.Rows
                ' Two column rules apply here. Fields guarded by Columns.Contains tolerate a
                ' missing column and fall back to a default. Unguarded ones such as job_no,
                ' job_date, design_id or status throw if the column is absent. job_id is also
                ' converted without a null check, so a DBNull there throws. As a worked case, a
                ' null target_purity gives 91.6, a null target_units gives 1, and a design_locked
                ' of 2 gives False, because only exactly 1 counts as locked. job_date is parsed
                ' from its string form with Date.Parse, so the current culture applies.
                jobs.Add(New MfgJobModel With {
                    .JobId = Convert.ToInt32(row("job_id")),
                    .JobNo = row("job_no").ToString(),
                    .JobDate = If(IsDBNull(row("job_date")), Date.Today, Date.Parse(row("job_date").ToString())),
                    .DesignId = If(IsDBNull(row("design_id")), 0, Convert.ToInt32(row("design_id"))),
                    .DesignCode = If(IsDBNull(row("design_code")), "", row("design_code").ToString()),
                    .ItemName = If(dt.Columns.Contains("item_name") AndAlso Not IsDBNull(row("item_name")), row("item_name").ToString(), "GOLD JEWELLERY"),
                    .CategoryName = If(IsDBNull(row("category_name")), "GOLD JEWELLERY", row("category_name").ToString()),
                    .MetalName = If(IsDBNull(row("metal_name")), "GOLD", row("metal_name").ToString()),
                    .CaratPurity = If(IsDBNull(row("carat_purity")), "22K", row("carat_purity").ToString()),
                    .TargetUnits = If(dt.Columns.Contains("target_units") AndAlso Not IsDBNull(row("target_units")), Convert.ToInt32(row("target_units")), 1),
                    .CompletedUnits = If(dt.Columns.Contains("completed_units") AndAlso Not IsDBNull(row("completed_units")), Convert.ToInt32(row("completed_units")), 0),
                    .RejectedUnits = If(dt.Columns.Contains("rejected_units") AndAlso Not IsDBNull(row("rejected_units")), Convert.ToInt32(row("rejected_units")), 0),
                    .TransferredUnits = If(dt.Columns.Contains("transferred_units") AndAlso Not IsDBNull(row("transferred_units")), Convert.ToInt32(row("transferred_units")), 0),
                    .TargetPurity = If(dt.Columns.Contains("target_purity") AndAlso Not IsDBNull(row("target_purity")), Convert.ToDecimal(row("target_purity")), 91.6D),
                    .TargetColour = If(dt.Columns.Contains("target_colour") AndAlso Not IsDBNull(row("target_colour")), row("target_colour").ToString(), "Yellow Gold"),
                    .TargetGrossWt = If(IsDBNull(row("target_gross_wt")), 0D, Convert.ToDecimal(row("target_gross_wt"))),
                    .TargetNetWt = If(IsDBNull(row("target_net_wt")), 0D, Convert.ToDecimal(row("target_net_wt"))),
                    .ExpectedDiamondCts = If(IsDBNull(row("expected_diamond_cts")), 0D, Convert.ToDecimal(row("expected_diamond_cts"))),
                    .ExpectedColorCts = If(dt.Columns.Contains("expected_color_cts") AndAlso Not IsDBNull(row("expected_color_cts")), Convert.ToDecimal(row("expected_color_cts")), 0D),
                    .CurrentProcess = If(IsDBNull(row("current_process")), "Casting", row("current_process").ToString()),
                    .CurrentProcessId = If(dt.Columns.Contains("current_process_id") AndAlso Not IsDBNull(row("current_process_id")), Convert.ToInt32(row("current_process_id")), 1),
                    .Status = If(IsDBNull(row("status")), "Pending", row("status").ToString()),
                    .DesignLocked = If(dt.Columns.Contains("design_locked") AndAlso Not IsDBNull(row("design_locked")), Convert.ToInt32(row("design_locked")) = 1, False),
                    .Remarks = If(IsDBNull(row("remarks")), "", row("remarks").ToString()),
                    .StdGoldIssuedWt = If(dt.Columns.Contains("std_gold_issued_wt") AndAlso Not IsDBNull(row("std_gold_issued_wt")), Convert.ToDecimal(row("std_gold_issued_wt")), 0D),
                    .AlloyIssuedWt = If(dt.Columns.Contains("alloy_issued_wt") AndAlso Not IsDBNull(row("alloy_issued_wt")), Convert.ToDecimal(row("alloy_issued_wt")), 0D),
                    .ScrapReturnedWt = If(dt.Columns.Contains("scrap_returned_wt") AndAlso Not IsDBNull(row("scrap_returned_wt")), Convert.ToDecimal(row("scrap_returned_wt")), 0D),
                    .PendingLossWt = If(dt.Columns.Contains("pending_loss_wt") AndAlso Not IsDBNull(row("pending_loss_wt")), Convert.ToDecimal(row("pending_loss_wt")), 0D)
                })
            Next
        End If
        ' Rows are added in the order the result table returns them, and no sorting or
        ' de-duplication happens here.
        Return jobs
    End Function

#Region "GET methods"
    ''' <summary>
    ''' The Boolean becomes 1 or 0 in IncludeInactive, and the default False sends 0. The same
    ''' operation name goes both as the first argument and as OpMode.
    ''' </summary>
    Public Function GetProcesses(Optional includeInactive As Boolean = False) As List(Of MfgProcessMasterModel)
        Dim procs As New List(Of MfgProcessMasterModel)
        Dim p = New With {.OpMode = "GET_PROCESSES", .IncludeInactive = If(includeInactive, 1, 0)}
        Dim dt = DBHelper.ExecuteMfgGeneral("GET_PROCESSES", p, Nothing)
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                ' SequenceNo falls back to display_order when sequence_no is missing or null. For
                ' example, a null sequence_no with display_order 4 gives a SequenceNo and a
                ' DisplayOrder of 4. For that reason display_order must exist and be non-null in
                ' every row. IsActive defaults to True when its column is absent, and RecoveryDays
                ' defaults to 30.
                procs.Add(New MfgProcessMasterModel With {
                    .ProcessId = Convert.ToInt32(row("process_id")),
                    .ProcessCode = If(dt.Columns.Contains("process_code") AndAlso Not IsDBNull(row("process_code")), row("process_code").ToString(), ""),
                    .ProcessName = row("process_name").ToString(),
                    .ProcessCategory = If(dt.Columns.Contains("process_category") AndAlso Not IsDBNull(row("process_category")), row("process_category").ToString, "Pre-Finishing"),
                    .SequenceNo = If(dt.Columns.Contains("sequence_no") AndAlso Not IsDBNull(row("sequence_no")), Convert.ToInt32(row("sequence_no")), Convert.ToInt32(row("display_order"))),
                    .DisplayOrder = Convert.ToInt32(row("display_order")),
                    .StandardLossPct = If(IsDBNull(row("standard_loss_pct")), 0D, Convert.ToDecimal(row("standard_loss_pct"))),
                    .IsOutsource = If(dt.Columns.Contains("is_outsource") AndAlso Not IsDBNull(row("is_outsource")), Convert.ToInt32(row("is_outsource")) = 1, False),
                    .IsActive = If(dt.Columns.Contains("is_active") AndAlso Not IsDBNull(row("is_active")), Convert.ToInt32(row("is_active")) = 1, True),
                    .RecoveryDays = If(dt.Columns.Contains("recovery_days") AndAlso Not IsDBNull(row("recovery_days")), Convert.ToInt32(row("recovery_days")), 30),
                    .UsedTxCount = If(dt.Columns.Contains("used_tx_count") AndAlso Not IsDBNull(row("used_tx_count")), Convert.ToInt32(row("used_tx_count")), 0)
                })
            Next
        End If
        Return procs
    End Function

    ''' <summary>
    ''' Same shape as GetProcesses: includeInactive travels as 1 or 0, and each row becomes one
    ''' MfgArtisanModel.
    ''' </summary>
    Public Function GetArtisans(Optional includeInactive As Boolean = False) As List(Of MfgArtisanModel)
        Dim workers As New List(Of MfgArtisanModel)
        Dim p = New With {.OpMode = "GET_ARTISANS", .IncludeInactive = If(includeInactive, 1, 0)}
        Dim dt = DBHelper.ExecuteMfgGeneral("GET_ARTISANS", p, Nothing)
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                ' Mobile is read from the phone column. A null allowed_loss_pct becomes 1, but the
                ' column itself must exist. artisan_id, artisan_code and artisan_name have no
                ' guards, so a null artisan_id throws on conversion.
                workers.Add(New MfgArtisanModel With {
                    .ArtisanId = Convert.ToInt32(row("artisan_id")),
                    .ArtisanCode = row("artisan_code").ToString(),
                    .ArtisanName = row("artisan_name").ToString(),
                    .Mobile = If(dt.Columns.Contains("phone") AndAlso Not IsDBNull(row("phone")), row("phone").ToString(), ""),
                    .SkillCategory = If(IsDBNull(row("skill_category")), "", row("skill_category").ToString()),
                    .AllowedLossPct = If(IsDBNull(row("allowed_loss_pct")), 1D, Convert.ToDecimal(row("allowed_loss_pct"))),
                    .IsActive = If(dt.Columns.Contains("is_active") AndAlso Not IsDBNull(row("is_active")), Convert.ToInt32(row("is_active")) = 1, True),
                    .MappedProcesses = If(dt.Columns.Contains("mapped_processes") AndAlso Not IsDBNull(row("mapped_processes")), row("mapped_processes").ToString(), ""),
                    .UsedTxCount = If(dt.Columns.Contains("used_tx_count") AndAlso Not IsDBNull(row("used_tx_count")), Convert.ToInt32(row("used_tx_count")), 0)
                })
            Next
        End If
        Return workers
    End Function

    ''' <summary>
    ''' Sends no parameter object and returns the whole DataSet, leaving callers to pick tables by
    ''' position or name.
    ''' </summary>
    Public Function GetSettingsData() As DataSet
        Return DBHelper.ExecuteMfgGeneralDataSet("GET_SETTINGS_DATA", Nothing, Nothing)
    End Function
#End Region

#Region "Saves setting data"
    ''' <summary>
    ''' Booleans are flattened to 1 or 0. Only the listed fields are sent, so DisplayOrder and
    ''' UsedTxCount on the model never reach the save, and ordering travels as SequenceNo alone.
    ''' </summary>
    Public Function SaveProcess(proc As MfgProcessMasterModel) As DataTable
        Dim svrepr = New With {.OpMode = "SAVE_PROCESS", .ProcessId = proc.ProcessId, .ProcessCode = proc.ProcessCode, .ProcessName = proc.ProcessName, .ProcessCategory = proc.ProcessCategory, .SequenceNo = proc.SequenceNo, .StandardLossPct = proc.StandardLossPct, .IsOutsource = If(proc.IsOutsource, 1, 0), .IsActive = If(proc.IsActive, 1, 0), .RecoveryDays = proc.RecoveryDays}
        Return DBHelper.ExecuteMfgGeneral("SAVE_PROCESS", svrepr, Nothing)
    End Function

    ''' <summary>
    ''' direction is forwarded as given; this method does not check which strings are meaningful.
    ''' Moving a process is a separate call from SaveProcess.
    ''' </summary>
    Public Function ReorderProcess(processId As Integer, direction As String) As DataTable
        Dim svrepr = New With {.OpMode = "REORDER_PROCESS", .ProcessId = processId, .Direction = direction}
        Return DBHelper.ExecuteMfgGeneral("REORDER_PROCESS", svrepr, Nothing)
    End Function

    ''' <summary>
    ''' Only the id is sent. Any rule about processes already used in transactions, such as the
    ''' count shown in UsedTxCount, lives outside this method, and its outcome comes back in the
    ''' returned table.
    ''' </summary>
    Public Function DeleteProcess(processId As Integer) As DataTable
        Dim svrepr = New With {.OpMode = "DELETE_PROCESS", .ProcessId = processId}
        Return DBHelper.ExecuteMfgGeneral("DELETE_PROCESS", svrepr, Nothing)
    End Function

    ''' <summary>
    ''' Artisan fields are renamed to Worker parameters here: ArtisanId becomes WorkerId,
    ''' ArtisanCode becomes WorkerCode and ArtisanName becomes WorkerName. AllowedLossPct and
    ''' MappedProcesses are not part of the parameter object.
    ''' </summary>
    Public Function SaveWorker(worker As MfgArtisanModel) As DataTable
        Dim svrepr = New With {.OpMode = "SAVE_WORKER", .WorkerId = worker.ArtisanId, .WorkerCode = worker.ArtisanCode, .WorkerName = worker.ArtisanName, .Mobile = worker.Mobile, .SkillCategory = worker.SkillCategory, .IsActive = If(worker.IsActive, 1, 0)}
        Return DBHelper.ExecuteMfgGeneral("SAVE_WORKER", svrepr, Nothing)
    End Function

    ''' <summary>
    ''' Each call sends one worker–process pair with an active flag of 1 or 0. Mapping a worker to
    ''' three processes therefore takes three calls.
    ''' </summary>
    Public Function SaveWorkerProcessMap(workerId As Integer, processId As Integer, isActive As Boolean) As DataTable
        Dim svrepr = New With {.OpMode = "SAVE_WORKER_PROCESS_MAP", .WorkerId = workerId, .ProcessId = processId, .IsActive = If(isActive, 1, 0)}
        Return DBHelper.ExecuteMfgGeneral("SAVE_WORKER_PROCESS_MAP", svrepr, Nothing)
    End Function

    ''' <summary>
    ''' Each call carries a single component name, ratio and purity with its target colour and
    ''' carat. A recipe made of several components needs one call per component.
    ''' </summary>
    Public Function SaveAlloyRecipe(recipe As MfgAlloyRecipeModel) As DataTable
        Dim svrepr = New With {.OpMode = "SAVE_ALLOY_RECIPE", .RecipeId = recipe.RecipeId, .TargetColour = recipe.TargetColour, .TargetCarat = recipe.TargetCarat, .ComponentName = recipe.ComponentName, .ComponentRatioPct = recipe.ComponentRatioPct, .ComponentPurity = recipe.ComponentPurity, .RegisterId = recipe.RegisterId, .IsActive = If(recipe.IsActive, 1, 0)}
        Return DBHelper.ExecuteMfgGeneral("SAVE_ALLOY_RECIPE", svrepr, Nothing)
    End Function
#End Region

#Region "Item Entry methods"
#Region "process Entry methods"
    ''' <summary>
    ''' Columns here use PascalCase, such as WorkerId, not the snake_case read elsewhere in the
    ''' class. The rows come from the process and job pair that is sent.
    ''' </summary>
    Public Function GetMappedWorkersForProcess(processId As Integer, jobId As Integer) As List(Of MfgMappedWorkerGridRow)
        Dim list As New List(Of MfgMappedWorkerGridRow)
        Dim p = New With {.OpMode = "GET_MAPPED_WORKERS_FOR_PROCESS", .ProcessId = processId, .JobId = jobId}
        Dim dt = DBHelper.ExecuteMfgGeneral("GET_MAPPED_WORKERS_FOR_PROCESS", p, Nothing)
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                ' Only HasUnits and DirectLossWt are guarded against absent columns; every other
                ' column must be present. Numeric nulls become 0, and a null WorkerStatus becomes
                ' Available. WorkerId, WorkerCode, WorkerName, ProcessId and ProcessName are read
                ' without null checks.
                list.Add(New MfgMappedWorkerGridRow With {
                    .WorkerId = Convert.ToInt32(row("WorkerId")),
                    .WorkerCode = row("WorkerCode").ToString(),
                    .WorkerName = row("WorkerName").ToString(),
                    .Mobile = If(IsDBNull(row("Mobile")), "", row("Mobile").ToString()),
                    .ProcessId = Convert.ToInt32(row("ProcessId")),
                    .ProcessName = row("ProcessName").ToString(),
                    .ProcessCategory = If(IsDBNull(row("ProcessCategory")), "", row("ProcessCategory").ToString()),
                    .HasUnits = If(dt.Columns.Contains("HasUnits") AndAlso Not IsDBNull(row("HasUnits")), Convert.ToInt32(row("HasUnits")) = 1, False),
                    .IssuedUnits = If(IsDBNull(row("IssuedUnits")), 0, Convert.ToInt32(row("IssuedUnits"))),
                    .IssuedWt = If(IsDBNull(row("IssuedWt")), 0D, Convert.ToDecimal(row("IssuedWt"))),
                    .ReturnedUnits = If(IsDBNull(row("ReturnedUnits")), 0, Convert.ToInt32(row("ReturnedUnits"))),
                    .ReturnedWt = If(IsDBNull(row("ReturnedWt")), 0D, Convert.ToDecimal(row("ReturnedWt"))),
                    .DirectLossWt = If(dt.Columns.Contains("DirectLossWt") AndAlso Not IsDBNull(row("DirectLossWt")), Convert.ToDecimal(row("DirectLossWt")), 0D),
                    .ScrapWt = If(IsDBNull(row("ScrapWt")), 0D, Convert.ToDecimal(row("ScrapWt"))),
                    .PendingLossWt = If(IsDBNull(row("PendingLossWt")), 0D, Convert.ToDecimal(row("PendingLossWt"))),
                    .OtherReturnWt = If(IsDBNull(row("OtherReturnWt")), 0D, Convert.ToDecimal(row("OtherReturnWt"))),
                    .VarianceWt = If(IsDBNull(row("VarianceWt")), 0D, Convert.ToDecimal(row("VarianceWt"))),
                    .TxCount = If(IsDBNull(row("TxCount")), 0, Convert.ToInt32(row("TxCount"))),
                    .WorkerStatus = If(IsDBNull(row("WorkerStatus")), "Available", row("WorkerStatus").ToString())
                })
            Next
        End If
        Return list
    End Function

#End Region

    ''' <summary>
    ''' Passes no parameters and returns the full DataSet for the caller to split into registers.
    ''' </summary>
    Public Function GetStockRegistersForMfg() As DataSet
        Return DBHelper.ExecuteMfgGeneralDataSet("GET_STOCK_REGISTERS_FOR_MFG", Nothing, Nothing)
    End Function
#End Region

#Region "Design operations"
    ''' <summary>
    ''' Returns a named tuple. Both parts are empty strings when no row comes back. Each part is
    ''' also empty on its own when its column is missing or null, so a caller can get a code with an
    ''' empty QR id.
    ''' </summary>
    Public Function GetNextDesignCode() As (NextDesignCode As String, NextQrId As String)
        Dim dt = DBHelper.ExecuteMfgGeneral("GET_NEXT_DESIGN_CODE", Nothing, Nothing)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim code = If(dt.Columns.Contains("NextDesignCode") AndAlso Not IsDBNull(dt.Rows(0)("NextDesignCode")), dt.Rows(0)("NextDesignCode").ToString(), "")
            Dim qr = If(dt.Columns.Contains("NextQrId") AndAlso Not IsDBNull(dt.Rows(0)("NextQrId")), dt.Rows(0)("NextQrId").ToString(), "")
            Return (code, qr)
        End If
        Return ("", "")
    End Function

    ''' <summary>
    ''' Takes the first column of every row by position, whatever that column is named.
    ''' </summary>
    Public Function GetMfgItems() As List(Of String)
        Dim list As New List(Of String)
        Dim dt = DBHelper.ExecuteMfgGeneral("GET_ITEMS", Nothing, Nothing)
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                list.Add(row(0).ToString())
            Next
        End If
        ' The fixed list is used whenever nothing was read, whether the call returned Nothing or
        ' zero rows. A database list is never merged with these names.
        If list.Count = 0 Then list.AddRange({"Earrings", "Ring", "Necklace", "Pendant", "Bangle", "Bracelet", "Chain", "Nose Pin", "Anklet", "Mangalsutra", "Studs", "Coin", "Other"})
        Return list
    End Function

    ''' <summary>
    ''' Same pattern as GetMfgItems: the first column of each row is read by position.
    ''' </summary>
    Public Function GetMfgCategories() As List(Of String)
        Dim list As New List(Of String)
        Dim dt = DBHelper.ExecuteMfgGeneral("GET_CATEGORIES", Nothing, Nothing)
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                list.Add(row(0).ToString())
            Next
        End If
        ' These fallback names appear only when the query yields no rows or no table.
        If list.Count = 0 Then list.AddRange({"Diamond", "Gold", "Platinum", "Silver", "Gemstone", "Polki", "Kundan", "Jadau"})
        Return list
    End Function

    ''' <summary>
    ''' Sends a design header with its stones in one ExecuteMfg call. design.Stones must not be
    ''' Nothing, or the For Each throws a NullReferenceException.
    ''' </summary>
    Public Function SaveDesign(design As MfgDesignModel) As DataTable
        Dim stonesData As New List(Of Object)
        For Each s In design.Stones
            ' Joining with an empty string turns a Nothing name into an empty string before
            ' Replace runs. Every plus sign is then removed and the result trimmed, so " + Round "
            ' becomes "Round" and "+" alone becomes empty.
            Dim cleanName = (s.StoneName & "").Replace("+", "").Trim()
            ' A stone is kept only if its cleaned name is non-blank and its weight is above zero.
            ' A placeholder row with weight 0 is dropped, and so is a row whose name held only
            ' plus signs.
            If Not String.IsNullOrWhiteSpace(cleanName) AndAlso s.StoneWeight > 0 Then
                stonesData.Add(New With {
                .StoneName = cleanName,
                .StoneType = If(s.IsColorStone, "COLOUR STONE", "DIAMOND"),
                .StoneSizeMm = s.StoneSizeMm,
                .Pcs = s.StoneNos,
                .CaratWeight = s.StoneWeight,
                .IsColorStone = If(s.IsColorStone, 1, 0)
            })
            End If
        Next
        ' Stones go as a nested list in Stones, with StoneNos renamed Pcs and StoneWeight renamed
        ' CaratWeight. The totals DiamondCts, ColorCts and TotalStonePcs come from the design as
        ' given and are not recomputed from the filtered stones. A dropped stone can therefore
        ' still be counted in them.
        Dim pms = New With {.OpMode = "SAVE_DESIGN", .DesignId = design.DesignId, .DesignCode = design.DesignCode, .QrId = design.QrId, .ItemName = design.ItemName, .CategoryName = design.CategoryName, .MetalName = design.MetalName, .CaratPurity = design.CaratPurity, .GrossWt = design.GrossWt, .NetWt = design.NetWt, .DiamondCts = design.DiamondCts, .ColorCts = design.ColorCts, .TotalStonePcs = design.TotalStonePcs, .ImageBase64 = design.ImageBase64, .StlFileName = design.StlFileName, .StlFileSize = design.StlFileSize, .StlFileBase64 = design.StlFileBase64, .TechChartName = design.TechChartName, .TechChartType = design.TechChartType, .TechChartBase64 = design.TechChartBase64, .ThumbnailBase64 = design.ThumbnailBase64, .Description = design.Description, .Stones = stonesData}
        Return DBHelper.ExecuteMfg("SAVE_DESIGN", pms, Nothing)
    End Function

    ''' <summary>
    ''' Maps the target_* columns onto the plain model names, so target_gross_wt fills GrossWt. A
    ''' null carat_purity defaults to 18K here, while GetJobCardsList uses 22K. StlFileBase64 and
    ''' TechChartBase64 are not read, so they keep whatever MfgDesignModel starts them at.
    ''' </summary>
    Public Function GetDesigns() As List(Of MfgDesignModel)
        Dim list As New List(Of MfgDesignModel)
        Dim dt = DBHelper.ExecuteMfgGeneral("GET_DESIGNS", Nothing, Nothing)
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                ' design_id, design_code, category_name, metal_name, carat_purity and description
                ' are read without Columns.Contains, so those columns must exist in the result.
                Dim d As New MfgDesignModel With {
                    .DesignId = Convert.ToInt32(row("design_id")),
                    .DesignCode = row("design_code").ToString(),
                    .QrId = If(dt.Columns.Contains("qr_id") AndAlso Not IsDBNull(row("qr_id")), row("qr_id").ToString(), ""),
                    .ItemName = If(dt.Columns.Contains("item_name") AndAlso Not IsDBNull(row("item_name")), row("item_name").ToString(), ""),
                    .CategoryName = If(Not IsDBNull(row("category_name")), row("category_name").ToString(), ""),
                    .MetalName = If(Not IsDBNull(row("metal_name")), row("metal_name").ToString(), "GOLD"),
                    .CaratPurity = If(Not IsDBNull(row("carat_purity")), row("carat_purity").ToString(), "18K"),
                    .GrossWt = If(dt.Columns.Contains("target_gross_wt") AndAlso Not IsDBNull(row("target_gross_wt")), Convert.ToDecimal(row("target_gross_wt")), 0D),
                    .NetWt = If(dt.Columns.Contains("target_net_wt") AndAlso Not IsDBNull(row("target_net_wt")), Convert.ToDecimal(row("target_net_wt")), 0D),
                    .DiamondCts = If(dt.Columns.Contains("target_diamond_cts") AndAlso Not IsDBNull(row("target_diamond_cts")), Convert.ToDecimal(row("target_diamond_cts")), 0D),
                    .ColorCts = If(dt.Columns.Contains("target_color_cts") AndAlso Not IsDBNull(row("target_color_cts")), Convert.ToDecimal(row("target_color_cts")), 0D),
                    .TotalStonePcs = If(dt.Columns.Contains("total_stone_pcs") AndAlso Not IsDBNull(row("total_stone_pcs")), Convert.ToInt32(row("total_stone_pcs")), 0),
                    .ImageBase64 = If(dt.Columns.Contains("image_base64") AndAlso Not IsDBNull(row("image_base64")), row("image_base64").ToString(), ""),
                    .StlFileName = If(dt.Columns.Contains("stl_file_name") AndAlso Not IsDBNull(row("stl_file_name")), row("stl_file_name").ToString(), ""),
                    .StlFileSize = If(dt.Columns.Contains("stl_file_size") AndAlso Not IsDBNull(row("stl_file_size")), Convert.ToInt64(row("stl_file_size")), 0L),
                    .TechChartName = If(dt.Columns.Contains("tech_chart_name") AndAlso Not IsDBNull(row("tech_chart_name")), row("tech_chart_name").ToString(), ""),
                    .TechChartType = If(dt.Columns.Contains("tech_chart_type") AndAlso Not IsDBNull(row("tech_chart_type")), row("tech_chart_type").ToString(), ""),
                    .ThumbnailBase64 = If(dt.Columns.Contains("thumbnail_base64") AndAlso Not IsDBNull(row("thumbnail_base64")), row("thumbnail_base64").ToString(), ""),
                    .Description = If(Not IsDBNull(row("description")), row("description").ToString(), ""),
                    .JobCardCount = If(dt.Columns.Contains("job_card_count") AndAlso Not IsDBNull(row("job_card_count")), Convert.ToInt32(row("job_card_count")), 0)
                }
                list.Add(d)
            Next
        End If
        Return list
    End Function

    ''' <summary>
    ''' designId and designCode are sent together, and designCode is an empty string when omitted.
    ''' </summary>
    Public Function GetDesignDetails(designId As Integer, Optional designCode As String = "") As DataSet
        Dim p = New With {.OpMode = "GET_DESIGN_DETAILS", .DesignId = designId, .DesignCode = designCode}
        Return DBHelper.ExecuteMfgGeneralDataSet("GET_DESIGN_DETAILS", p, Nothing)
    End Function
#End Region

#Region "Job Card operations"
#Region "GET methods"
    ''' <summary>
    ''' Returns an empty string when there is no result, no row or no NextJobNo column. A DBNull
    ''' value also yields an empty string, because DBNull.ToString returns String.Empty.
    ''' </summary>
    Public Function GetNextJobNo() As String
        Dim dt = DBHelper.ExecuteMfgGeneral("GET_NEXT_JOB_NO", Nothing, Nothing)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso dt.Columns.Contains("NextJobNo") Then
            Return dt.Rows(0)("NextJobNo").ToString()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Same contract as GetNextJobNo, but it reads the NextBatchNo column.
    ''' </summary>
    Public Function GetNextMeltBatchNo() As String
        Dim dt = DBHelper.ExecuteMfgGeneral("GET_NEXT_MELT_BATCH", Nothing, Nothing)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso dt.Columns.Contains("NextBatchNo") Then
            Return dt.Rows(0)("NextBatchNo").ToString()
        End If
        Return ""
    End Function
#End Region

#Region "Save methods"
    ''' <summary>
    ''' Dates go as yyyy-MM-dd strings, and a TargetDate with no value becomes an empty string.
    ''' ExpectedDiamondCts is sent under the shorter name ExpectedDiaCts. The unit counters,
    ''' CurrentProcessId and DesignLocked are not part of the save.
    ''' </summary>
    Public Function SaveJob(job As MfgJobModel) As DataTable
        Dim p = New With {.OpMode = "SAVE_JOB_CARD", .JobId = job.JobId, .JobNo = job.JobNo, .JobDate = job.JobDate.ToString("yyyy-MM-dd"), .CustomerOrderNo = job.CustomerOrderNo, .DesignId = job.DesignId, .DesignCode = job.DesignCode, .ItemName = job.ItemName, .CategoryName = job.CategoryName, .MetalName = job.MetalName, .CaratPurity = job.CaratPurity, .TargetUnits = job.TargetUnits, .TargetPurity = job.TargetPurity, .TargetColour = job.TargetColour, .TargetGrossWt = job.TargetGrossWt, .TargetNetWt = job.TargetNetWt, .ExpectedDiaCts = job.ExpectedDiamondCts, .ExpectedColorCts = job.ExpectedColorCts, .CurrentProcess = job.CurrentProcess, .Status = job.Status, .TargetDate = If(job.TargetDate.HasValue, job.TargetDate.Value.ToString("yyyy-MM-dd"), ""), .Remarks = job.Remarks}
        Return DBHelper.ExecuteMfg("SAVE_JOB_CARD", p, Nothing)
    End Function

    ''' <summary>
    ''' Links an existing design to an existing job by id only; no design fields are copied here.
    ''' </summary>
    Public Function AttachDesignToJob(jobId As Integer, designId As Integer) As DataTable
        Dim p = New With {.OpMode = "ATTACH_DESIGN", .JobId = jobId, .DesignId = designId}
        Return DBHelper.ExecuteMfg("ATTACH_DESIGN", p, Nothing)
    End Function

    ''' <summary>
    ''' jobId and jobNo are both sent. GetJobReconciliation issues this identical request.
    ''' </summary>
    Public Function GetJobDetails(jobId As Integer, jobNo As String) As DataSet
        Dim p = New With {.OpMode = "GET_JOB_DETAILS", .JobId = jobId, .JobNo = jobNo}
        Return DBHelper.ExecuteMfgDataSet("GET_JOB_DETAILS", p, Nothing)
    End Function
#End Region
#End Region

#Region "Process Entry Operations"

#Region "Save Methods"
    ''' <summary>Saves Gold + Alloy Issue to Production Floor. Supports alloy breakdown JSON.</summary>
    Public Function IssueGoldAndAlloy(issue As MfgGoldAlloyIssueModel) As DataTable
        ' AlloyBreakdownJson is forwarded as the string the caller built; it is not parsed or
        ' checked here. The standard gold and the alloy each carry their own register id.
        Dim p = New With {.OpMode = "ISSUE_GOLD_AND_ALLOY", .JobId = issue.JobId, .WorkerId = issue.WorkerId, .WorkerName = issue.WorkerName, .StdGoldRegisterId = issue.StdGoldRegisterId, .StdGoldWt = issue.StdGoldWt, .StdGoldPurity = issue.StdGoldPurity, .TargetPurity = issue.TargetPurity, .TargetColour = issue.TargetColour, .AlloyPurity = issue.AlloyPurity, .IssuedAlloyWt = issue.IssuedAlloyWt, .AlloyRegisterId = issue.AlloyRegisterId, .AlloyBreakdownJson = issue.AlloyBreakdownJson, .Remarks = issue.Remarks}
        Return DBHelper.ExecuteMfg("ISSUE_GOLD_AND_ALLOY", p, Nothing)
    End Function

    ''' <summary>Save transaction of the selected process. Pass markCompleted=True to mark this process as done.</summary>
    Public Function SaveProcessTransaction(txn As MfgProcessTransactionModel, markCompleted As Boolean, Optional scrapRegId As Integer = 7) As DataTable
        ' markCompleted becomes 1 or 0. scrapRegId is sent as ScrapRegisterId and defaults to 7
        ' when the caller leaves it out, whatever the transaction model holds.
        Dim p = New With {.OpMode = "SAVE_PROCESS_TRANSACTION", .JobId = txn.JobId, .ProcessEntryId = txn.ProcessEntryId, .ProcessId = txn.ProcessId, .WorkerId = txn.WorkerId, .WorkerName = txn.WorkerName, .StdGoldRegisterId = txn.StdGoldRegisterId, .UnitsIssued = txn.UnitsIssued, .InputWt = txn.InputWt, .InputPurity = txn.InputPurity, .AlloyWt = txn.AlloyWt, .AccessoriesWt = txn.AccessoriesWt, .StoneWtAdded = txn.StoneWtAdded, .UnitsReturned = txn.UnitsReturned, .OutputWt = txn.OutputWt, .DirectLossWt = txn.DirectLossWt, .ScrapReturnedWt = txn.ScrapReturnedWt, .ScrapPurity = txn.ScrapPurity, .RecoverableLossWt = txn.RecoverableLossWt, .OtherReturnWt = txn.OtherReturnWt, .ScrapRegisterId = scrapRegId, .MarkCompleted = If(markCompleted, 1, 0), .Remarks = txn.Remarks}
        Return DBHelper.ExecuteMfg("SAVE_PROCESS_TRANSACTION", p, Nothing)
    End Function

    ''' <summary>
    ''' Adapts the stage model to SaveProcessTransaction, always with markCompleted False and the
    ''' default scrap register.
    ''' </summary>
    Public Function SaveProcessStage(stage As MfgProcessStageModel) As DataTable
        ' A Nothing ArtisanId becomes worker id 0. AlloyAdded and CopperAdded are summed into
        ' AlloyWt, so 0.8 and 0.4 are sent as a single 1.2. Fields not set here, such as
        ' InputPurity, DirectLossWt, ScrapPurity and StdGoldRegisterId, keep the transaction
        ' model's initial values.
        Return SaveProcessTransaction(New MfgProcessTransactionModel With {
            .JobId = stage.JobId,
            .ProcessEntryId = stage.ProcessEntryId,
            .ProcessId = stage.ProcessId,
            .WorkerId = If(stage.ArtisanId, 0),
            .WorkerName = stage.ArtisanName,
            .UnitsIssued = stage.UnitsIn,
            .InputWt = stage.IssueGrossWt,
            .AlloyWt = stage.AlloyAdded + stage.CopperAdded,
            .StoneWtAdded = stage.StoneWtAdded,
            .UnitsReturned = stage.UnitsOut,
            .OutputWt = stage.ReceiveGrossWt,
            .ScrapReturnedWt = stage.ScrapDustWt,
            .RecoverableLossWt = stage.RecoverableLossWt,
            .OtherReturnWt = stage.OtherReturnWt,
            .Remarks = stage.Remarks
        }, False)
    End Function

    ''' <summary>
    ''' A blank StoneName falls back to StoneType. Set quantities go as UsedPcs and UsedCts, and
    ''' returned quantities as UnusedReturnPcs and UnusedReturnCts. txnMode and unitsInSetting are
    ''' passed through unchanged.
    ''' </summary>
    Public Function SaveStoneTransaction(jobId As Integer, workerId As Integer, workerName As String, txnMode As String, stone As MfgStoneItemModel, unitsInSetting As Integer, remarks As String) As DataTable
        Dim p = New With {.OpMode = "SAVE_STONE_TRANSACTION", .JobId = jobId, .WorkerId = workerId, .WorkerName = workerName, .TxnMode = txnMode, .StoneName = If(String.IsNullOrWhiteSpace(stone.StoneName), stone.StoneType, stone.StoneName), .StoneType = stone.StoneType, .StoneSizeMm = stone.StoneSizeMm, .IsColorStone = If(stone.IsColorStone, 1, 0), .UnitsInSetting = unitsInSetting, .IssuedPcs = stone.IssuedPcs, .IssuedCts = stone.IssuedCts, .UsedPcs = stone.SetPcs, .UsedCts = stone.SetCts, .UnusedReturnPcs = stone.ReturnedPcs, .UnusedReturnCts = stone.ReturnedCts, .BrokenPcs = stone.BrokenPcs, .BrokenCts = stone.BrokenCts, .ResidueCts = stone.ResidueCts, .Remarks = remarks}
        Return DBHelper.ExecuteMfg("SAVE_STONE_TRANSACTION", p, Nothing)
    End Function

    ''' <summary>
    ''' A Nothing huid becomes an empty string before trimming, so trimming never fails, and " X1 "
    ''' is sent as "X1". makeName is sent without trimming. transferToStock becomes 1 or 0.
    ''' </summary>
    Public Function SaveQcAndTransfer(qc As MfgQcInspectionModel, transferToStock As Boolean, huid As String, makeName As String) As DataTable
        Dim p = New With {.OpMode = "SAVE_QC_AND_TRANSFER", .JobId = qc.JobId, .ProcessEntryId = qc.ProcessEntryId, .WorkerId = qc.WorkerId, .WorkerName = qc.WorkerName, .UnitsReceived = qc.UnitsReceived, .UnitsApproved = qc.UnitsApproved, .UnitsRejected = qc.UnitsRejected, .WeightReceived = qc.WeightReceived, .WeightApproved = qc.WeightApproved, .WeightRejected = qc.WeightRejected, .RejectionReason = qc.RejectionReason, .ReworkTargetProcessId = qc.ReworkTargetProcessId, .CheckedBy = qc.CheckedBy, .TransferToFinishedStock = If(transferToStock, 1, 0), .Huid = (If(huid, "")).Trim, .MakeName = makeName, .Remarks = qc.Remarks}
        Return DBHelper.ExecuteMfg("SAVE_QC_AND_TRANSFER", p, Nothing)
    End Function

    ''' <summary>
    ''' All four filters are sent as given, and what a zero id or empty status means is decided by
    ''' the operation.
    ''' </summary>
    Public Function GetPendingLosses(status As String, processId As Integer, workerId As Integer, jobId As Integer) As DataSet
        Dim p = New With {.OpMode = "GET_PENDING_LOSSES", .Status = status, .ProcessId = processId, .WorkerId = workerId, .JobId = jobId}
        Return DBHelper.ExecuteMfgDataSet("GET_PENDING_LOSSES", p, Nothing)
    End Function

    ''' <summary>
    ''' Recovered weight and written-off weight travel as separate values, so one loss can be part
    ''' recovered and part written off. The recovered metal's register goes as CentralRegisterId.
    ''' </summary>
    Public Function SaveLossRecovery(lossId As Integer, recoveredWt As Decimal, recoveredPurity As Decimal, writeOffWt As Decimal, centralRegId As Integer, remarks As String) As DataTable
        Dim p = New With {.OpMode = "SAVE_LOSS_RECOVERY", .LossId = lossId, .RecoveredWt = recoveredWt, .RecoveredPurity = recoveredPurity, .WriteOffWt = writeOffWt, .CentralRegisterId = centralRegId, .Remarks = remarks}
        Return DBHelper.ExecuteMfg("SAVE_LOSS_RECOVERY", p, Nothing)
    End Function

    ''' <summary>
    ''' Only the date part of fromDate and toDate is sent as yyyy-MM-dd, so any time of day is
    ''' dropped. This is one of the general-DataSet reads, unlike GetPendingLosses.
    ''' </summary>
    Public Function GetMfgReports(reportType As String, fromDate As Date, toDate As Date, jobId As Integer, processId As Integer, workerId As Integer, status As String, groupMode As String, searchText As String) As DataSet
        Dim p = New With {.OpMode = "GET_MFG_REPORTS", .ReportType = reportType, .FromDate = fromDate.ToString("yyyy-MM-dd"), .ToDate = toDate.ToString("yyyy-MM-dd"), .JobId = jobId, .ProcessId = processId, .WorkerId = workerId, .Status = status, .GroupMode = groupMode, .SearchText = searchText}
        Return DBHelper.ExecuteMfgGeneralDataSet("GET_MFG_REPORTS", p, Nothing)
    End Function
#End Region

#Region "Melting Batch"
    ''' <summary>
    ''' MeltDate is sent as yyyy-MM-dd. Batch weights and the operator go as given, and no batch
    ''' number is generated here, so GetNextMeltBatchNo is the separate source for one.
    ''' </summary>
    Public Function SaveMeltingBatch(batch As MfgMeltingBatchModel) As DataTable
        Dim p = New With {.OpMode = "SAVE_MELTING_BATCH", .MeltBatchNo = batch.MeltBatchNo, .MeltDate = batch.MeltDate.ToString("yyyy-MM-dd"), .MetalType = batch.MetalType, .SourcePurity = batch.SourcePurity, .PureGoldWt = batch.PureGoldWt, .TargetCarat = batch.TargetCarat, .CopperAdded = batch.CopperAdded, .AlloyAdded = batch.AlloyAdded, .ActualOutput = batch.ActualOutput, .OperatorName = batch.OperatorName, .Remarks = batch.Remarks}
        Return DBHelper.ExecuteMfg("SAVE_MELTING_BATCH", p, Nothing)
    End Function
#End Region

#Region "Reconciliation"
    ''' <summary>
    ''' Sends the same GET_JOB_DETAILS request as GetJobDetails and returns that DataSet, so both
    ''' methods give the same tables for the same job.
    ''' </summary>
    Public Function GetJobReconciliation(jobId As Integer, jobNo As String) As DataSet
        Dim p = New With {.OpMode = "GET_JOB_DETAILS", .JobId = jobId, .JobNo = jobNo}
        Return DBHelper.ExecuteMfgDataSet("GET_JOB_DETAILS", p, Nothing)
    End Function
#End Region

#End Region

End Class

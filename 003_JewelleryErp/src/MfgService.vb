' Sits between the screens and MfgRepository for the manufacturing module, checking inputs before
' each repository call and turning the repository's result tables into messages or exceptions.
' Read methods hand back the repository's DataSets and lists unchanged. Most save methods pass the
' first row of the returned DataTable to ExtractResponseMessage, which returns its Message or
' throws when its Status is ERROR. SaveWorker, SaveDesign and SaveJobCard also copy generated ids
' and codes back onto the model passed in, so the caller's object holds the saved keys afterwards.
' The repository instance is the only state the class keeps.
Option Strict On
Option Explicit On

Imports System.Data

Public Class MfgService
    ''' <summary>
    ''' Each MfgService creates its own repository when it is constructed, and every method in the
    ''' class goes through this one instance.
    ''' </summary>
    Private ReadOnly _repo As New MfgRepository()

    ' ==========================================
    ' DASHBOARD & MASTERS
    ' ==========================================

    Public Function LoadDashboard() As DataSet
        Return _repo.GetDashboardData()
    End Function

    Public Function GetJobCardsList() As List(Of MfgJobModel)
        Return _repo.GetJobCardsList()
    End Function

    ''' <summary>
    ''' Active records only unless the caller asks for inactive ones. The flag is passed on
    ''' unchanged.
    ''' </summary>
    Public Function GetProcesses(Optional includeInactive As Boolean = False) As List(Of MfgProcessMasterModel)
        Return _repo.GetProcesses(includeInactive)
    End Function

    Public Function GetArtisans(Optional includeInactive As Boolean = False) As List(Of MfgArtisanModel)
        Return _repo.GetArtisans(includeInactive)
    End Function

    Public Function GetSettingsData() As DataSet
        Return _repo.GetSettingsData()
    End Function

    Public Function SaveProcess(ByVal proc As MfgProcessMasterModel) As String
        ' A blank or whitespace-only name is rejected here, so the repository is never called and
        ' nothing is saved.
        If String.IsNullOrWhiteSpace(proc.ProcessName) Then
            Throw New ArgumentException("Process Name is required.")
        End If

        Dim result = _repo.SaveProcess(proc)
        ' ExtractResponseMessage either returns the procedure's message or throws it as an
        ' exception when the status is ERROR.
        Return ExtractResponseMessage(result)
    End Function

    Public Function ReorderProcess(ByVal processId As Integer, ByVal direction As String) As String
        ' The direction string is not checked here. Any value is passed on for the repository to
        ' interpret.
        Dim result = _repo.ReorderProcess(processId, direction)
        Return ExtractResponseMessage(result)
    End Function

    Public Function DeleteProcess(ByVal processId As Integer) As String
        Dim result = _repo.DeleteProcess(processId)
        Return ExtractResponseMessage(result)
    End Function

    Public Function SaveWorker(ByVal worker As MfgArtisanModel) As String
        If String.IsNullOrWhiteSpace(worker.ArtisanName) Then
            Throw New ArgumentException("Worker Name is required.")
        End If

        ' The returned WorkerId and WorkerCode are copied onto the model before
        ' ExtractResponseMessage checks the status. The copy therefore happens even when that row
        ' then reports ERROR.
        Dim result = _repo.SaveWorker(worker)
        If result IsNot Nothing AndAlso result.Rows.Count > 0 Then
            Dim row As DataRow = result.Rows(0)
            ' Both columns are optional. A result without them leaves the model's ArtisanId and
            ' ArtisanCode as they were.
            If result.Columns.Contains("WorkerId") AndAlso Not IsDBNull(row("WorkerId")) Then
                worker.ArtisanId = Convert.ToInt32(row("WorkerId"))
            End If
            If result.Columns.Contains("WorkerCode") AndAlso Not IsDBNull(row("WorkerCode")) Then
                worker.ArtisanCode = row("WorkerCode").ToString()
            End If
        End If

        Return ExtractResponseMessage(result)
    End Function

    Public Function SaveWorkerProcessMap(ByVal workerId As Integer, ByVal processId As Integer, ByVal isActive As Boolean) As String
        ' The same call both activates and deactivates a worker-to-process mapping, depending on
        ' isActive.
        Dim result = _repo.SaveWorkerProcessMap(workerId, processId, isActive)
        Return ExtractResponseMessage(result)
    End Function

    Public Function SaveAlloyRecipe(ByVal recipe As MfgAlloyRecipeModel) As String
        If String.IsNullOrWhiteSpace(recipe.ComponentName) Then
            Throw New ArgumentException("Component Name is required.")
        End If

        Dim result = _repo.SaveAlloyRecipe(recipe)
        Return ExtractResponseMessage(result)
    End Function

    Public Function GetMappedWorkersForProcess(ByVal processId As Integer, ByVal jobId As Integer) As List(Of MfgMappedWorkerGridRow)
        ' The job id is forwarded together with the process id, so the rows can depend on the job
        ' as well as the process.
        Return _repo.GetMappedWorkersForProcess(processId, jobId)
    End Function

    ' ==========================================
    ' MANUFACTURING ITEM MASTER (Design)
    ' ==========================================

    Public Function GetStockRegistersForMfg() As DataSet
        Return _repo.GetStockRegistersForMfg()
    End Function

    Public Function GenerateJobNo() As String
        Return _repo.GetNextJobNo()
    End Function

    Public Function GenerateMeltBatchNo() As String
        Return _repo.GetNextMeltBatchNo()
    End Function

    ''' <summary>
    ''' Returns the repository's pair of next design code and QR id as a named tuple.
    ''' </summary>
    Public Function GetNextDesignCode() As (DesignCode As String, QrId As String)
        Return _repo.GetNextDesignCode()
    End Function

    Public Function GetMfgItems() As List(Of String)
        Return _repo.GetMfgItems()
    End Function

    Public Function GetMfgCategories() As List(Of String)
        Return _repo.GetMfgCategories()
    End Function

    Public Function GetDesigns() As List(Of MfgDesignModel)
        Return _repo.GetDesigns()
    End Function

    Public Function GetDesignDetails(ByVal designId As Integer, Optional ByVal designCode As String = "") As DataSet
        ' Both keys are forwarded. designCode is an empty string when the caller omits it.
        Return _repo.GetDesignDetails(designId, designCode)
    End Function

    Public Function SaveDesign(ByVal design As MfgDesignModel) As (Status As String, Message As String, DesignCode As String, QrId As String)
        ' Checks the item name, the category and a positive gross weight before calling the
        ' repository. A weight of 0 or any negative value is refused.
        If String.IsNullOrWhiteSpace(design.ItemName) Then
            Throw New ArgumentException("Item Name is required.")
        End If
        If String.IsNullOrWhiteSpace(design.CategoryName) Then
            Throw New ArgumentException("Category is required.")
        End If
        If design.GrossWt <= 0 Then
            Throw New ArgumentException("Gross Weight must be greater than zero.")
        End If

        Dim result = _repo.SaveDesign(design)

        ' This method reads the result row itself instead of using ExtractResponseMessage, because
        ' it also needs DesignCode and QrId. Status and Message are read without a column check,
        ' so a result missing either column makes the DataRow indexer throw. The ERROR comparison
        ' here is case-sensitive.
        If result IsNot Nothing AndAlso result.Rows.Count > 0 Then
            Dim row As DataRow = result.Rows(0)
            Dim status As String = row("Status").ToString()
            Dim message As String = row("Message").ToString()
            If status = "ERROR" Then Throw New Exception(message)

            ' When the procedure returns no code, the value already on the model is kept. This
            ' covers a code the caller filled in earlier from GetNextDesignCode.
            Dim generatedDesignCode As String = If(result.Columns.Contains("DesignCode") AndAlso Not IsDBNull(row("DesignCode")), row("DesignCode").ToString(), design.DesignCode)
            Dim generatedQrId As String = If(result.Columns.Contains("QrId") AndAlso Not IsDBNull(row("QrId")), row("QrId").ToString(), design.QrId)

            ' Writes the final code and QR id back onto the caller's model, so later calls can use
            ' them without reloading.
            design.DesignCode = generatedDesignCode
            design.QrId = generatedQrId
            Return (status, message, generatedDesignCode, generatedQrId)
        Else
            Throw New Exception("No response received from sp_Mfg_Job.")
        End If
    End Function

    ' ==========================================
    ' JOB CARD ENGINE & SC MAPPING
    ' ==========================================

    Public Function SaveJobCard(ByVal job As MfgJobModel) As String
        ' 1. Validations
        If job.TargetUnits < 0 Then job.TargetUnits = 0
        ' Accepts any purity greater than 0 and up to 100. For example, 91.6 passes, while 0 and
        ' 100.01 throw. The line just above has already clamped negative target units to 0.
        If job.TargetPurity <= 0 OrElse job.TargetPurity > 100 Then
            Throw New ArgumentException("Target Purity must be between 1.00% and 100.00%.")
        End If

        Dim result = _repo.SaveJob(job)

        ' Same handling as SaveDesign. The status is checked first, and JobId and JobNo are copied
        ' onto the model only after a non-ERROR row, so a new card gets its generated id and
        ' number.
        If result IsNot Nothing AndAlso result.Rows.Count > 0 Then
            Dim row As DataRow = result.Rows(0)
            Dim status As String = row("Status").ToString()
            Dim message As String = row("Message").ToString()

            If status = "ERROR" Then Throw New Exception(message)

            If result.Columns.Contains("JobId") AndAlso Not IsDBNull(row("JobId")) Then
                job.JobId = Convert.ToInt32(row("JobId"))
            End If
            If result.Columns.Contains("JobNo") AndAlso Not IsDBNull(row("JobNo")) Then
                job.JobNo = row("JobNo").ToString()
            End If

            Return message
        Else
            Throw New Exception("No response received from sp_Mfg_Job.")
        End If
    End Function

    Public Function AttachDesignToJob(ByVal jobId As Integer, ByVal designId As Integer) As String
        ' A value of 0 or less means nothing was selected. Both ids must be positive before the
        ' repository is called.
        If jobId <= 0 Then Throw New ArgumentException("Please select a Job Card first.")
        If designId <= 0 Then Throw New ArgumentException("Please select a valid Design to attach.")

        Dim result = _repo.AttachDesignToJob(jobId, designId)
        Return ExtractResponseMessage(result)
    End Function

    Public Function GetJobFullDetails(ByVal jobId As Integer, ByVal jobNo As String) As DataSet
        ' LoadJobStages calls the same repository method again, so loading details and stages
        ' costs two queries.
        Return _repo.GetJobDetails(jobId, jobNo)
    End Function

    Public Function LoadJobStages(jobId As Integer, jobNo As String) As List(Of MfgProcessStageModel)
        Dim stages As New List(Of MfgProcessStageModel)()
        Dim ds = _repo.GetJobDetails(jobId, jobNo)

        ' Stage rows are expected in the second table (index 1). A null DataSet or one with a
        ' single table gives an empty list rather than an error.
        If ds IsNot Nothing AndAlso ds.Tables.Count > 1 Then
            Dim dt = ds.Tables(1)
            For Each row As DataRow In dt.Rows
                ' Columns read without a Columns.Contains check (process_entry_id, job_id, job_no,
                ' process_name, process_order, artisan_id, the issue and receive fields,
                ' net_loss_wt, loss_pct, status, receive_remarks) must exist, or the indexer
                ' throws. NULL values get defaults: process_order 1, process_category
                ' "Pre-Finishing", recovery_days 30, status "Pending", dates Date.MinValue and
                ' numbers 0. is_outsource and has_units are True only when the value equals 1, so
                ' 2 maps to False.
                Dim stage As New MfgProcessStageModel() With {
                    .ProcessEntryId = Convert.ToInt32(row("process_entry_id")),
                    .JobId = Convert.ToInt32(row("job_id")),
                    .JobNo = row("job_no").ToString(),
                    .ProcessId = If(dt.Columns.Contains("process_id") AndAlso Not IsDBNull(row("process_id")), Convert.ToInt32(row("process_id")), 0),
                    .ProcessCode = If(dt.Columns.Contains("process_code") AndAlso Not IsDBNull(row("process_code")), row("process_code").ToString(), ""),
                    .ProcessName = row("process_name").ToString(),
                    .ProcessCategory = If(dt.Columns.Contains("process_category") AndAlso Not IsDBNull(row("process_category")), row("process_category").ToString(), "Pre-Finishing"),
                    .ProcessOrder = If(IsDBNull(row("process_order")), 1, Convert.ToInt32(row("process_order"))),
                    .IsOutsource = If(dt.Columns.Contains("is_outsource") AndAlso Not IsDBNull(row("is_outsource")), Convert.ToInt32(row("is_outsource")) = 1, False),
                    .RecoveryDays = If(dt.Columns.Contains("recovery_days") AndAlso Not IsDBNull(row("recovery_days")), Convert.ToInt32(row("recovery_days")), 30),
                    .ArtisanId = If(IsDBNull(row("artisan_id")), 0, Convert.ToInt32(row("artisan_id"))),
                    .ArtisanName = If(IsDBNull(row("artisan_name")), "", row("artisan_name").ToString()),
                    .UnitsIn = If(dt.Columns.Contains("units_in") AndAlso Not IsDBNull(row("units_in")), Convert.ToInt32(row("units_in")), 0),
                    .WeightIn = If(dt.Columns.Contains("weight_in") AndAlso Not IsDBNull(row("weight_in")), Convert.ToDecimal(row("weight_in")), 0D),
                    .IssueDate = If(IsDBNull(row("issue_date")), Date.MinValue, Convert.ToDateTime(row("issue_date"))),
                    .IssueGrossWt = If(IsDBNull(row("issue_gross_wt")), 0D, Convert.ToDecimal(row("issue_gross_wt"))),
                    .InputPurity = If(dt.Columns.Contains("input_purity") AndAlso Not IsDBNull(row("input_purity")), Convert.ToDecimal(row("input_purity")), 0D),
                    .PureWt = If(dt.Columns.Contains("pure_wt") AndAlso Not IsDBNull(row("pure_wt")), Convert.ToDecimal(row("pure_wt")), 0D),
                    .TarCarat = If(dt.Columns.Contains("tar_carat") AndAlso Not IsDBNull(row("tar_carat")), row("tar_carat").ToString(), ""),
                    .TarTouch = If(dt.Columns.Contains("tar_touch") AndAlso Not IsDBNull(row("tar_touch")), Convert.ToDecimal(row("tar_touch")), 0D),
                    .CopperAdded = If(IsDBNull(row("copper_added")), 0D, Convert.ToDecimal(row("copper_added"))),
                    .AlloyAdded = If(IsDBNull(row("alloy_added")), 0D, Convert.ToDecimal(row("alloy_added"))),
                    .AccessoriesAdded = If(IsDBNull(row("accessories_added")), 0D, Convert.ToDecimal(row("accessories_added"))),
                    .StoneWtAdded = If(dt.Columns.Contains("stone_wt_added") AndAlso Not IsDBNull(row("stone_wt_added")), Convert.ToDecimal(row("stone_wt_added")), 0D),
                    .GrossWt = If(dt.Columns.Contains("gross_wt") AndAlso Not IsDBNull(row("gross_wt")), Convert.ToDecimal(row("gross_wt")), 0D),
                    .UnitsOut = If(dt.Columns.Contains("units_out") AndAlso Not IsDBNull(row("units_out")), Convert.ToInt32(row("units_out")), 0),
                    .WeightOut = If(dt.Columns.Contains("weight_out") AndAlso Not IsDBNull(row("weight_out")), Convert.ToDecimal(row("weight_out")), 0D),
                    .ReceiveDate = If(IsDBNull(row("receive_date")), Date.MinValue, Convert.ToDateTime(row("receive_date"))),
                    .ReceiveGrossWt = If(IsDBNull(row("receive_gross_wt")), 0D, Convert.ToDecimal(row("receive_gross_wt"))),
                    .DirectLossWt = If(dt.Columns.Contains("direct_loss_wt") AndAlso Not IsDBNull(row("direct_loss_wt")), Convert.ToDecimal(row("direct_loss_wt")), 0D),
                    .ScrapDustWt = If(IsDBNull(row("scrap_dust_wt")), 0D, Convert.ToDecimal(row("scrap_dust_wt"))),
                    .RecoverableLossWt = If(dt.Columns.Contains("recoverable_loss_wt") AndAlso Not IsDBNull(row("recoverable_loss_wt")), Convert.ToDecimal(row("recoverable_loss_wt")), 0D),
                    .OtherReturnWt = If(dt.Columns.Contains("other_return_wt") AndAlso Not IsDBNull(row("other_return_wt")), Convert.ToDecimal(row("other_return_wt")), 0D),
                    .UnexplainedVarianceWt = If(dt.Columns.Contains("unexplained_variance_wt") AndAlso Not IsDBNull(row("unexplained_variance_wt")), Convert.ToDecimal(row("unexplained_variance_wt")), 0D),
                    .NetLossWt = If(IsDBNull(row("net_loss_wt")), 0D, Convert.ToDecimal(row("net_loss_wt"))),
                    .LossPct = If(IsDBNull(row("loss_pct")), 0D, Convert.ToDecimal(row("loss_pct"))),
                    .Status = If(IsDBNull(row("status")), "Pending", row("status").ToString()),
                    .Remarks = If(IsDBNull(row("receive_remarks")), "", row("receive_remarks").ToString()),
                    .MappedWorkersCount = If(dt.Columns.Contains("mapped_workers_count") AndAlso Not IsDBNull(row("mapped_workers_count")), Convert.ToInt32(row("mapped_workers_count")), 0),
                    .HasUnits = If(dt.Columns.Contains("has_units") AndAlso Not IsDBNull(row("has_units")), Convert.ToInt32(row("has_units")) = 1, False)
                }
                ' The list keeps the row order of the result table. No sorting by process_order is
                ' done here.
                stages.Add(stage)
            Next
        End If

        Return stages
    End Function

    ' ==========================================
    ' MATERIALS & TRANSACTIONS
    ' ==========================================

    Public Function IssueGoldAndAlloy(ByVal issue As MfgGoldAlloyIssueModel) As String
        ' The job and a positive standard gold weight are checked first.
        If issue.JobId <= 0 Then Throw New ArgumentException("Please select an active Job Card first.")
        If issue.StdGoldWt <= 0 Then Throw New ArgumentException("Standard Gold Weight must be greater than zero.")
        ' Requires StdGoldPurity >= TargetPurity > AlloyPurity. For example, 99.5 / 91.6 / 0
        ' passes and equal standard and target purities are allowed. Target 91.6 with alloy 91.6
        ' fails, and so does standard 91.0 below target 91.6.
        If issue.TargetPurity <= issue.AlloyPurity OrElse issue.StdGoldPurity < issue.TargetPurity Then
            Throw New ArgumentException("Standard Gold Purity must be >= Target Purity > Alloy Purity.")
        End If

        Dim result = _repo.IssueGoldAndAlloy(issue)
        Return ExtractResponseMessage(result)
    End Function

    ''' <summary>
    ''' scrapRegId defaults to 7 when the caller omits it and is passed unchanged to the repository,
    ''' along with markCompleted.
    ''' </summary>
    Public Function SaveProcessTransaction(ByVal txn As MfgProcessTransactionModel, ByVal markCompleted As Boolean, Optional ByVal scrapRegId As Integer = 7) As String
        If txn.JobId <= 0 Then Throw New ArgumentException("Please select a Job Card.")
        ' Only the job id and worker id are checked here. Weights and other transaction fields go
        ' to the repository unvalidated.
        If txn.WorkerId <= 0 Then Throw New ArgumentException("Please select an active mapped Worker.")

        Dim result = _repo.SaveProcessTransaction(txn, markCompleted, scrapRegId)
        Return ExtractResponseMessage(result)
    End Function

    Public Function SaveStage(ByVal stage As MfgProcessStageModel) As String
        ' No validation happens in this layer. The stage is passed straight through and only the
        ' response is interpreted.
        Dim result = _repo.SaveProcessStage(stage)
        Return ExtractResponseMessage(result)
    End Function

    Public Function SaveStoneTransaction(ByVal jobId As Integer, ByVal workerId As Integer, ByVal workerName As String, ByVal txnMode As String, ByVal stone As MfgStoneItemModel, ByVal unitsInSetting As Integer, ByVal remarks As String) As String
        If jobId <= 0 Then Throw New ArgumentException("Please select a Job Card.")
        If workerId <= 0 Then Throw New ArgumentException("Please select a mapped Stone Setting Worker.")

        ' workerName, txnMode, stone, unitsInSetting and remarks are forwarded without checks.
        ' Only the job and worker ids are validated.
        Dim result = _repo.SaveStoneTransaction(jobId, workerId, workerName, txnMode, stone, unitsInSetting, remarks)
        Return ExtractResponseMessage(result)
    End Function

    ' ==========================================
    ' QC & COMPLETION
    ' ==========================================

    Public Function SaveQcAndTransfer(ByVal qc As MfgQcInspectionModel, ByVal transferToStock As Boolean, ByVal huid As String, ByVal makeName As String) As (Message As String, Barcode As String)
        If qc.JobId <= 0 Then Throw New ArgumentException("Please select a Job Card.")
        ' Units and weight must both be positive. A QC entry with units but zero weight is
        ' refused.
        If qc.UnitsReceived <= 0 OrElse qc.WeightReceived <= 0 Then Throw New ArgumentException("Units Received and Weight Received must be greater than zero.")

        Dim result = _repo.SaveQcAndTransfer(qc, transferToStock, huid, makeName)
        ' The message is extracted first, so an ERROR status throws before any barcode is read.
        Dim msg = ExtractResponseMessage(result)

        Dim bCode As String = ""
        ' The barcode comes back as an empty string when the result has no Barcode column or the
        ' value is NULL.
        If result IsNot Nothing AndAlso result.Rows.Count > 0 AndAlso result.Columns.Contains("Barcode") AndAlso Not IsDBNull(result.Rows(0)("Barcode")) Then
            bCode = result.Rows(0)("Barcode").ToString()
        End If

        Return (msg, bCode)
    End Function

    Public Function GetPendingLosses(ByVal status As String, ByVal processId As Integer, ByVal workerId As Integer, ByVal jobId As Integer) As DataSet
        ' All four filters are forwarded unchanged. Their meaning is left to the repository.
        Return _repo.GetPendingLosses(status, processId, workerId, jobId)
    End Function

    Public Function SaveLossRecovery(ByVal lossId As Integer, ByVal recoveredWt As Decimal, ByVal recoveredPurity As Decimal, ByVal writeOffWt As Decimal, ByVal centralRegId As Integer, ByVal remarks As String) As String
        ' The loss id must be a positive selection.
        If lossId <= 0 Then
            Throw New ArgumentException("Please select a Pending Loss transaction first.")
        End If
        ' Only the sum of recovered and written-off weight is checked. For example, 0 + 1.25
        ' passes and 0 + 0 fails. recoveredPurity and centralRegId are not checked here.
        If (recoveredWt + writeOffWt) <= 0 Then
            Throw New ArgumentException("Recovered Weight or Write-Off Weight must be greater than zero.")
        End If

        Dim result = _repo.SaveLossRecovery(lossId, recoveredWt, recoveredPurity, writeOffWt, centralRegId, remarks)
        Return ExtractResponseMessage(result)
    End Function

    ' ==========================================
    ' REPORTS & RECONCILIATION
    ' ==========================================

    Public Function GetMfgReports(reportType As String, fromDate As Date, toDate As Date,
                               jobId As Integer, processId As Integer, workerId As Integer,
                               status As String, groupMode As String, searchText As String) As DataSet
        ' All report filters, including date range, grouping and search text, pass through
        ' unchanged.
        Return _repo.GetMfgReports(reportType, fromDate, toDate, jobId, processId, workerId, status, groupMode, searchText)
    End Function

    Public Function SaveMeltingBatch(ByVal batch As MfgMeltingBatchModel) As String
        ' Pure gold weight is the only field checked in this layer.
        If batch.PureGoldWt <= 0 Then Throw New ArgumentException("Pure Gold weight must be greater than zero.")

        Dim result = _repo.SaveMeltingBatch(batch)
        Return ExtractResponseMessage(result)
    End Function

    Public Function LoadReconciliation(ByVal jobId As Integer, ByVal jobNo As String) As DataSet
        ' Pass-through. The reconciliation DataSet is returned exactly as the repository builds
        ' it.
        Return _repo.GetJobReconciliation(jobId, jobNo)
    End Function

    ' ==========================================
    ' INTERNAL HELPERS
    ' ==========================================

    Private Function ExtractResponseMessage(ByVal dt As DataTable) As String
        ' Only the first row is read. A null or empty table falls through to the exception at the
        ' end.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim row As DataRow = dt.Rows(0)
            ' A missing or NULL Status counts as SUCCESS, and a missing Message becomes "Operation
            ' completed.". A result without these columns therefore still counts as success.
            Dim status As String = If(dt.Columns.Contains("Status") AndAlso Not IsDBNull(row("Status")), row("Status").ToString(), "SUCCESS")
            Dim message As String = If(dt.Columns.Contains("Message") AndAlso Not IsDBNull(row("Message")), row("Message").ToString(), "Operation completed.")

            ' The comparison ignores case, so "error" and "Error" also throw. The procedure's
            ' message becomes the exception text.
            If status.Equals("ERROR", StringComparison.OrdinalIgnoreCase) Then
                Throw New Exception(message)
            End If
            Return message
        End If
        ' Callers always get either a message or an exception, never an empty result.
        Throw New Exception("No response received from manufacturing stored procedure.")
    End Function
End Class

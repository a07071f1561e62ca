''' <summary>
''' These are plain properties with no change notification. StageStepNumber, TotalStages,
''' ProgressPct and ProgressLabel are independent fields and stay consistent only if they are set
''' together. For example, step 3 of 10 gives 30 and "Stage 3/10 (30%)". The defaults describe step
''' 1 of 10.
''' </summary>
Public Class MfgJobProgressItem
    Property JobId As Integer = 0
    Property JobNo As String = ""
    Property JobDateText As String = ""
    Property ItemName As String = ""
    Property CategoryName As String = ""
    Property DesignCode As String = ""
    Property PurityAndColour As String = ""
    ''' <summary>Display string for the units.</summary>
    Property UnitsDisplay As String = "—"
    ''' <summary>
    ''' Weights use Decimal, so sums add up exactly without binary rounding.
    ''' </summary>
    Property GoldWt As Decimal = 0D
    Property ScrapWt As Decimal = 0D
    Property PendingLossWt As Decimal = 0D
    Property CurrentProcess As String = ""
    ''' <summary>Status label, e.g. Pending.</summary>
    Property Status As String = "Pending"
    ''' <summary>1-based sequence number of the current stage.</summary>
    Property StageStepNumber As Integer = 1
    ''' <summary>Total number of stages for this job.</summary>
    Property TotalStages As Integer = 10
    ''' <summary>Stage-based progress 0–100.</summary>
    Property ProgressPct As Double = 10
    ''' <summary>e.g. "Stage 3/10 (30%)"</summary>
    Property ProgressLabel As String = "Stage 1/10 (10%)"
    ''' <summary>Back-reference to the source job model.</summary>
    Property SourceJob As MfgJobModel
End Class

''' <summary>
''' Stage-wise summary row.
''' </summary>
Public Class MfgStagePipelineSummaryItem
    ''' <summary>
    ''' SequenceNo defaults to 1, matching StageStepNumber being 1-based.
    ''' </summary>
    Property SequenceNo As Integer = 1
    Property ProcessName As String = ""
    Property ProcessCategory As String = ""
    ''' <summary>Number of active jobs at this stage.</summary>
    Property ActiveJobsAtStage As Integer = 0
    Property TransactionsCount As Integer = 0
    Property WeightIn As Decimal = 0D
    Property WeightOut As Decimal = 0D
    Property ScrapWt As Decimal = 0D
    Property RecoverableLossWt As Decimal = 0D
    Property WipBalanceWt As Decimal = 0D
End Class

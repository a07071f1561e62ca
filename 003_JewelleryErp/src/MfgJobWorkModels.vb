''' <summary>
''' MfgMeltingBatchModel - melting batch: source gold, target carat, alloy and melt loss.
''' </summary>
Public Class MfgMeltingBatchModel
    Inherits ViewModelBase

    Private _meltId As Integer
    Private _meltBatchNo As String = ""
    ''' <summary>
    ''' Captured once when the model is constructed, so a batch created before midnight keeps the
    ''' earlier day until it is set explicitly.
    ''' </summary>
    Private _meltDate As DateTime = DateTime.Today
    Private _metalType As String = "GOLD"
    Private _sourcePurity As String = "24K"
    ''' <summary>
    ''' Kept in step with _sourcePurity only by the SourcePurity setter. The 99.9 default matches
    ''' the "24K" default label, and no public property exposes this field.
    ''' </summary>
    Private _sourceFineness As Decimal = 99.9D
    Private _pureGoldWt As Decimal = 0
    Private _targetCarat As String = "18K"
    ''' <summary>
    ''' Kept in step with _targetCarat only by the TargetCarat setter. The 75.0 default matches the
    ''' "18K" default label and is the divisor in RecalculateMelting.
    ''' </summary>
    Private _targetFineness As Decimal = 75.0D
    Private _copperAdded As Decimal = 0
    Private _alloyAdded As Decimal = 0
    ''' <summary>
    ''' Derived by RecalculateMelting from pure gold weight and the two finenesses; any value set
    ''' through AlloyRequired is overwritten on the next input change.
    ''' </summary>
    Private _alloyRequired As Decimal = 0
    Private _expectedOutput As Decimal = 0
    Private _actualOutput As Decimal = 0
    ''' <summary>
    ''' Derived by RecalculateActualLoss and never negative, because a weight gain is clamped to
    ''' zero there.
    ''' </summary>
    Private _meltLoss As Decimal = 0
    Private _meltLossPct As Decimal = 0
    Private _allowedLossPct As Decimal = 0.5D
    Private _operatorName As String = "MELTING SECTION"
    Private _remarks As String = ""

    Public Property MeltId As Integer
        Get
            Return _meltId
        End Get
        Set(value As Integer)
            SetProperty(_meltId, value, NameOf(MeltId))
        End Set
    End Property

    Public Property MeltBatchNo As String
        Get
            Return _meltBatchNo
        End Get
        Set(value As String)
            SetProperty(_meltBatchNo, value, NameOf(MeltBatchNo))
        End Set
    End Property

    Public Property MeltDate As DateTime
        Get
            Return _meltDate
        End Get
        Set(value As DateTime)
            SetProperty(_meltDate, value, NameOf(MeltDate))
        End Set
    End Property

    Public Property MetalType As String
        Get
            Return _metalType
        End Get
        Set(value As String)
            SetProperty(_metalType, value, NameOf(MetalType))
        End Set
    End Property

    Public Property SourcePurity As String
        Get
            Return _sourcePurity
        End Get
        Set(value As String)
            ' The fineness lookup and the recalculation run only when SetProperty reports a
            ' change. Only the exact labels listed are mapped; any other label keeps the previous
            ' fineness, so the numbers follow whatever purity was last recognised. The fineness
            ' field is written directly and raises no notification of its own.
            If SetProperty(_sourcePurity, value, NameOf(SourcePurity)) Then
                If value = "24K (99.9%)" OrElse value = "99.9" OrElse value = "24K" Then _sourceFineness = 99.9D
                If value = "99.5" Then _sourceFineness = 99.5D
                If value = "99.99" Then _sourceFineness = 99.99D
                RecalculateMelting()
            End If
        End Set
    End Property

    Public Property PureGoldWt As Decimal
        Get
            Return _pureGoldWt
        End Get
        Set(value As Decimal)
            ' Pure gold weight feeds both the expected-output formula and the loss input total.
            ' RecalculateMelting covers both because it ends by calling RecalculateActualLoss.
            If SetProperty(_pureGoldWt, value, NameOf(PureGoldWt)) Then
                RecalculateMelting()
            End If
        End Set
    End Property

    Public Property TargetCarat As String
        Get
            Return _targetCarat
        End Get
        Set(value As String)
            ' Mapping works as it does for SourcePurity: both the short and the
            ' percentage-suffixed labels are accepted, and an unlisted carat leaves the previous
            ' target fineness in place before recalculating.
            If SetProperty(_targetCarat, value, NameOf(TargetCarat)) Then
                If value = "22K" OrElse value = "22K (91.6%)" Then _targetFineness = 91.6D
                If value = "18K" OrElse value = "18K (75.0%)" Then _targetFineness = 75.0D
                If value = "14K" OrElse value = "14K (58.5%)" Then _targetFineness = 58.5D
                RecalculateMelting()
            End If
        End Set
    End Property

    Public Property CopperAdded As Decimal
        Get
            Return _copperAdded
        End Get
        Set(value As Decimal)
            ' Copper only enters the actual-loss input total. It does not change ExpectedOutput or
            ' AlloyRequired, which depend on gold weight and fineness alone.
            If SetProperty(_copperAdded, value, NameOf(CopperAdded)) Then
                RecalculateActualLoss()
            End If
        End Set
    End Property

    Public Property AlloyAdded As Decimal
        Get
            Return _alloyAdded
        End Get
        Set(value As Decimal)
            ' Alloy actually added is what counts toward loss input, not AlloyRequired, so the two
            ' can differ without affecting each other.
            If SetProperty(_alloyAdded, value, NameOf(AlloyAdded)) Then
                RecalculateActualLoss()
            End If
        End Set
    End Property

    Public Property AlloyRequired As Decimal
        Get
            Return _alloyRequired
        End Get
        Set(value As Decimal)
            SetProperty(_alloyRequired, value, NameOf(AlloyRequired))
        End Set
    End Property

    Public Property ExpectedOutput As Decimal
        Get
            Return _expectedOutput
        End Get
        Set(value As Decimal)
            SetProperty(_expectedOutput, value, NameOf(ExpectedOutput))
        End Set
    End Property

    Public Property ActualOutput As Decimal
        Get
            Return _actualOutput
        End Get
        Set(value As Decimal)
            ' Setting the weighed output is what makes loss figures appear; while it stays zero,
            ' RecalculateActualLoss reports no loss at all.
            If SetProperty(_actualOutput, value, NameOf(ActualOutput)) Then
                RecalculateActualLoss()
            End If
        End Set
    End Property

    Public Property MeltLoss As Decimal
        Get
            Return _meltLoss
        End Get
        Set(value As Decimal)
            SetProperty(_meltLoss, value, NameOf(MeltLoss))
        End Set
    End Property

    Public Property MeltLossPct As Decimal
        Get
            Return _meltLossPct
        End Get
        Set(value As Decimal)
            SetProperty(_meltLossPct, value, NameOf(MeltLossPct))
        End Set
    End Property

    Public Property OperatorName As String
        Get
            Return _operatorName
        End Get
        Set(value As String)
            SetProperty(_operatorName, value, NameOf(OperatorName))
        End Set
    End Property

    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            SetProperty(_remarks, value, NameOf(Remarks))
        End Set
    End Property

    ''' <summary>
    ''' Recalculates melting formulas (Alloy required, expected output) based on input Gold and targets.
    ''' </summary>
    Public Sub RecalculateMelting()
        ' The fineness guard keeps the division below safe from zero. With no positive gold weight
        ' the else branch makes expected output equal the entered weight and requires no alloy.
        ' Example: 10 g at 99.9 toward 75.0 gives pure 9.99, expected 9.99 / 75 × 100 = 13.32,
        ' alloy 13.32 − 10 = 3.32.
        If _pureGoldWt > 0 AndAlso _targetFineness > 0 Then
            Dim pureGold As Decimal = (_pureGoldWt * _sourceFineness) / 100D
            ExpectedOutput = Math.Round((pureGold / _targetFineness) * 100D, 3)
            ' Reads back the already rounded ExpectedOutput, so the alloy figure is the difference
            ' of two three-decimal values.
            AlloyRequired = Math.Round(ExpectedOutput - _pureGoldWt, 3)
        Else
            ExpectedOutput = _pureGoldWt
            AlloyRequired = 0
        End If
        ' Loss depends on _pureGoldWt as well, so it is refreshed after every melting
        ' recalculation, not just when weights or output change.
        RecalculateActualLoss()
    End Sub

    ''' <summary>
    ''' Recalculates melt loss and loss percentage based on input weights and actual output.
    ''' </summary>
    Public Sub RecalculateActualLoss()
        ' Sums the weights really put into the crucible. AlloyRequired is advice only and is not
        ' part of this total.
        Dim totalInput As Decimal = _pureGoldWt + _copperAdded + _alloyAdded
        If _actualOutput > 0 Then
            Dim loss As Decimal = totalInput - _actualOutput
            ' A weight gain, with output above input, is reported as zero loss rather than a
            ' negative figure. Example: input 13.32, output 13.20 gives loss 0.12 and 0.12 / 13.32
            ' × 100 ≈ 0.90 percent.
            If loss < 0 Then loss = 0
            MeltLoss = loss
            ' Protects the percentage from division by zero. If output is positive while input is
            ' zero, the loss is already clamped to zero, so the percentage is zero too.
            If totalInput > 0 Then
                MeltLossPct = Math.Round((loss / totalInput) * 100D, 2)
            Else
                MeltLossPct = 0
            End If
        Else
            ' Before any output is weighed, the loss is shown as zero instead of the whole input
            ' appearing lost.
            MeltLoss = 0
            MeltLossPct = 0
        End If
    End Sub
End Class

''' <summary>
''' MfgProcessStageModel - one production stage of a job: issue, additions, receive and loss.
''' </summary>
Public Class MfgProcessStageModel
    Inherits ViewModelBase

    Private _processEntryId As Integer
    Private _jobId As Integer
    Private _jobNo As String = ""
    Private _processId As Integer = 0
    Private _processCode As String = ""          ' MELTING, CASTING, FILING, COLOUR_ETCHING etc
    Private _processName As String = ""          ' display name
    Private _processCategory As String = "Pre-Finishing"
    Private _processOrder As Integer = 1         ' 1, 2, 3, 4 — user defined sequence
    Private _isOutsource As Boolean = False
    Private _recoveryDays As Integer = 30         ' default recovery days for dates
    ''' <summary>
    ''' Nullable so a stage can exist with no artisan assigned.
    ''' </summary>
    Private _artisanId As Integer?
    Private _artisanName As String = ""

    ' Unit count (UnitsIn) and weight being processed
    Private _unitsIn As Integer = 0
    ''' <summary>
    ''' Tracked separately from the issue and receive weights; the loss calculation never reads this
    ''' value.
    ''' </summary>
    Private _weightIn As Decimal = 0

    Private _issueDate As Date?
    Private _issueGrossWt As Decimal = 0          ' Issue (Gross)
    Private _inputPurity As Decimal = 0          ' Gold Purity / Stone Avg Purity (%)
    ''' <summary>
    ''' Stored as entered; no code in this class computes it from purity.
    ''' </summary>
    Private _pureWt As Decimal = 0               ' Gold Purity Calculated / Est. Touch (Gm)
    Private _tarCarat As String = ""             ' Target Carat
    Private _tarTouch As Decimal = 0             ' Target Touch (%)
    Private _copperAdded As Decimal = 0           ' Copper added to gold
    Private _alloyAdded As Decimal = 0            ' Alloy added to gold
    Private _accessoriesAdded As Decimal = 0      ' Accessories added
    Private _stoneWtAdded As Decimal = 0         ' Stone weight added
    ''' <summary>
    ''' Zero means no explicit gross weight; the GrossWt getter then composes one from issue weight
    ''' plus additions.
    ''' </summary>
    Private _grossWt As Decimal = 0               ' Input gold gross weight + additions (Gross Wt)
    Private _unitsOut As Integer = 0             ' Unit count leaving
    Private _weightOut As Decimal = 0            ' Actual gold/total weight leaving

    Private _receiveDate As Date?                 ' Actual return date
    Private _receiveGrossWt As Decimal = 0        ' Receive (Gross Wt) / Product weight returned
    Private _directLossWt As Decimal = 0          ' Direct production loss (gm)
    Private _scrapDustWt As Decimal = 0           ' Scrap/Dust loss recovered (gm)
    Private _recoverableLossWt As Decimal = 0     ' Recoverable loss (gm)
    Private _otherReturnWt As Decimal = 0         ' Other Return Wt (rework/sample)
    ''' <summary>
    ''' Rewritten on every RecalculateLoss call, so a value set directly lasts only until the next
    ''' weight change.
    ''' </summary>
    Private _unexplainedVarianceWt As Decimal = 0 ' Unexplained variance not booked as loss
    Private _netLossWt As Decimal = 0             ' Total accounted loss
    Private _lossPct As Decimal = 0              ' Loss % of total input for this stage
    ''' <summary>
    ''' Compared against _lossPct by IsLossExceeded. A stage is flagged only when its loss is
    ''' strictly above this value.
    ''' </summary>
    Private _allowedLossPct As Decimal = 2.0D   ' Default alert threshold

    Private _status As String = "Pending"         ' Pending, In-Process, Completed
    Private _remarks As String = ""
    Private _mappedWorkersCount As Integer = 0   ' How many workers assigned to this stage
    ''' <summary>
    ''' Gates the unit display properties. When False, both unit columns show a dash whatever the
    ''' counts are.
    ''' </summary>
    Private _hasUnits As Boolean = False          ' Process handles products and physical inventory?

    Public Property ProcessEntryId As Integer
        Get
            Return _processEntryId
        End Get
        Set(value As Integer)
            SetProperty(_processEntryId, value, NameOf(ProcessEntryId))
        End Set
    End Property

    Public Property JobId As Integer
        Get
            Return _jobId
        End Get
        Set(value As Integer)
            SetProperty(_jobId, value, NameOf(JobId))
        End Set
    End Property

    Public Property JobNo As String
        Get
            Return _jobNo
        End Get
        Set(value As String)
            SetProperty(_jobNo, value, NameOf(JobNo))
        End Set
    End Property

    Public Property ProcessId As Integer
        Get
            Return _processId
        End Get
        Set(value As Integer)
            SetProperty(_processId, value, NameOf(ProcessId))
        End Set
    End Property

    Public Property ProcessCode As String
        Get
            Return _processCode
        End Get
        Set(value As String)
            SetProperty(_processCode, value, NameOf(ProcessCode))
        End Set
    End Property

    Public Property ProcessName As String
        Get
            Return _processName
        End Get
        Set(value As String)
            ' A null name becomes empty and the rest is upper-cased, so the upper-case name checks
            ' in IssueTypeDescription and PurityOrStoneSummaryDisplay match regardless of input
            ' case. Re-entering the same name in another case raises no change.
            SetProperty(_processName, If(value, "").ToUpperInvariant(), NameOf(ProcessName))
        End Set
    End Property

    Public Property ProcessCategory As String
        Get
            Return _processCategory
        End Get
        Set(value As String)
            SetProperty(_processCategory, value, NameOf(ProcessCategory))
        End Set
    End Property

    Public Property ProcessOrder As Integer
        Get
            Return _processOrder
        End Get
        Set(value As Integer)
            SetProperty(_processOrder, value, NameOf(ProcessOrder))
        End Set
    End Property

    Public Property IsOutsource As Boolean
        Get
            Return _isOutsource
        End Get
        Set(value As Boolean)
            SetProperty(_isOutsource, value, NameOf(IsOutsource))
        End Set
    End Property

    Public Property RecoveryDays As Integer
        Get
            Return _recoveryDays
        End Get
        Set(value As Integer)
            SetProperty(_recoveryDays, value, NameOf(RecoveryDays))
        End Set
    End Property

    Public Property ArtisanId As Integer?
        Get
            Return _artisanId
        End Get
        Set(value As Integer?)
            SetProperty(_artisanId, value, NameOf(ArtisanId))
        End Set
    End Property

    Public Property ArtisanName As String
        Get
            Return _artisanName
        End Get
        Set(value As String)
            SetProperty(_artisanName, value, NameOf(ArtisanName))
        End Set
    End Property

    Public Property UnitsIn As Integer
        Get
            Return _unitsIn
        End Get
        Set(value As Integer)
            ' UnitsInDisplay and the stone-setting summary both read _unitsIn, so bound views are
            ' told to refresh them here.
            If SetProperty(_unitsIn, value, NameOf(UnitsIn)) Then
                OnPropertyChanged(NameOf(UnitsInDisplay))
                OnPropertyChanged(NameOf(PurityOrStoneSummaryDisplay))
            End If
        End Set
    End Property

    Public Property WeightIn As Decimal
        Get
            Return _weightIn
        End Get
        Set(value As Decimal)
            ' Changing WeightIn triggers no recalculation; loss uses IssueGrossWt instead.
            SetProperty(_weightIn, value, NameOf(WeightIn))
        End Set
    End Property

    Public Property IssueDate As Date?
        Get
            Return _issueDate
        End Get
        Set(value As Date?)
            SetProperty(_issueDate, value, NameOf(IssueDate))
        End Set
    End Property

    Public Property IssueGrossWt As Decimal
        Get
            Return _issueGrossWt
        End Get
        Set(value As Decimal)
            ' Issue weight is the base of totalIn, so each change re-runs the loss figures.
            If SetProperty(_issueGrossWt, value, NameOf(IssueGrossWt)) Then RecalculateLoss()
        End Set
    End Property

    Public Property CopperAdded As Decimal
        Get
            Return _copperAdded
        End Get
        Set(value As Decimal)
            If SetProperty(_copperAdded, value, NameOf(CopperAdded)) Then RecalculateLoss()
        End Set
    End Property

    Public Property AlloyAdded As Decimal
        Get
            Return _alloyAdded
        End Get
        Set(value As Decimal)
            If SetProperty(_alloyAdded, value, NameOf(AlloyAdded)) Then RecalculateLoss()
        End Set
    End Property

    Public Property AccessoriesAdded As Decimal
        Get
            Return _accessoriesAdded
        End Get
        Set(value As Decimal)
            ' Accessories count toward both the loss input and the casting summary text, so both
            ' are refreshed.
            If SetProperty(_accessoriesAdded, value, NameOf(AccessoriesAdded)) Then
                RecalculateLoss()
                OnPropertyChanged(NameOf(PurityOrStoneSummaryDisplay))
            End If
        End Set
    End Property

    Public Property StoneWtAdded As Decimal
        Get
            Return _stoneWtAdded
        End Get
        Set(value As Decimal)
            ' Stone weight raises the input total and appears in the stone-setting summary, so
            ' both are refreshed.
            If SetProperty(_stoneWtAdded, value, NameOf(StoneWtAdded)) Then
                RecalculateLoss()
                OnPropertyChanged(NameOf(PurityOrStoneSummaryDisplay))
            End If
        End Set
    End Property

    Public Property UnitsOut As Integer
        Get
            Return _unitsOut
        End Get
        Set(value As Integer)
            ' Only UnitsOutDisplay depends on this count. The summary text reads units in, not
            ' units out.
            If SetProperty(_unitsOut, value, NameOf(UnitsOut)) Then
                OnPropertyChanged(NameOf(UnitsOutDisplay))
            End If
        End Set
    End Property

    Public Property WeightOut As Decimal
        Get
            Return _weightOut
        End Get
        Set(value As Decimal)
            ' No recalculation follows; WeightOut takes no part in the loss figures.
            SetProperty(_weightOut, value, NameOf(WeightOut))
        End Set
    End Property

    Public Property ReceiveDate As Date?
        Get
            Return _receiveDate
        End Get
        Set(value As Date?)
            SetProperty(_receiveDate, value, NameOf(ReceiveDate))
        End Set
    End Property

    Public Property ReceiveGrossWt As Decimal
        Get
            Return _receiveGrossWt
        End Get
        Set(value As Decimal)
            ' Received weight is the main part of grossCaptured. A positive value also switches on
            ' the variance calculation in RecalculateLoss.
            If SetProperty(_receiveGrossWt, value, NameOf(ReceiveGrossWt)) Then RecalculateLoss()
        End Set
    End Property

    Public Property ScrapDustWt As Decimal
        Get
            Return _scrapDustWt
        End Get
        Set(value As Decimal)
            ' Scrap and dust count as captured weight, which lowers the unexplained variance, but
            ' they are not added to NetLossWt themselves.
            If SetProperty(_scrapDustWt, value, NameOf(ScrapDustWt)) Then RecalculateLoss()
        End Set
    End Property

    Public Property RecoverableLossWt As Decimal
        Get
            Return _recoverableLossWt
        End Get
        Set(value As Decimal)
            ' Recoverable loss is counted twice in intent: as captured weight, which reduces
            ' variance, and as booked loss in NetLossWt.
            If SetProperty(_recoverableLossWt, value, NameOf(RecoverableLossWt)) Then RecalculateLoss()
        End Set
    End Property

    Public Property OtherReturnWt As Decimal
        Get
            Return _otherReturnWt
        End Get
        Set(value As Decimal)
            ' Other returns reduce variance like received weight. On their own they do not turn
            ' the variance calculation on, because RecalculateLoss does not test them.
            If SetProperty(_otherReturnWt, value, NameOf(OtherReturnWt)) Then RecalculateLoss()
        End Set
    End Property

    Public Property UnexplainedVarianceWt As Decimal
        Get
            Return _unexplainedVarianceWt
        End Get
        Set(value As Decimal)
            ' Normally written only by RecalculateLoss. A positive value means weight issued but
            ' not accounted for; a negative one means more came back than went in.
            SetProperty(_unexplainedVarianceWt, value, NameOf(UnexplainedVarianceWt))
        End Set
    End Property

    Public Property NetLossWt As Decimal
        Get
            Return _netLossWt
        End Get
        Set(value As Decimal)
            SetProperty(_netLossWt, value, NameOf(NetLossWt))
        End Set
    End Property

    Public Property LossPct As Decimal
        Get
            Return _lossPct
        End Get
        Set(value As Decimal)
            ' IsLossExceeded reads this field. Its change notification is raised by
            ' RecalculateLoss and AllowedLossPct, not by this setter.
            SetProperty(_lossPct, value, NameOf(LossPct))
        End Set
    End Property

    Public Property AllowedLossPct As Decimal
        Get
            Return _allowedLossPct
        End Get
        Set(value As Decimal)
            If SetProperty(_allowedLossPct, value, NameOf(AllowedLossPct)) Then
                ' The flag depends on the threshold too, so a new threshold re-announces it.
                OnPropertyChanged(NameOf(IsLossExceeded))
            End If
        End Set
    End Property

    Public ReadOnly Property IsLossExceeded As Boolean
        Get
            ' Strict comparison: a loss exactly at the allowance, for example 2.00 against 2.0, is
            ' not flagged.
            Return _lossPct > _allowedLossPct
        End Get
    End Property

    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            SetProperty(_status, value, NameOf(Status))
        End Set
    End Property

    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            SetProperty(_remarks, value, NameOf(Remarks))
        End Set
    End Property

    Public Property MappedWorkersCount As Integer
        Get
            Return _mappedWorkersCount
        End Get
        Set(value As Integer)
            SetProperty(_mappedWorkersCount, value, NameOf(MappedWorkersCount))
        End Set
    End Property

    Public Property InputPurity As Decimal
        Get
            Return _inputPurity
        End Get
        Set(value As Decimal)
            ' Purity only shows in the melting summary text, so that display is refreshed; no
            ' weight figure changes.
            If SetProperty(_inputPurity, value, NameOf(InputPurity)) Then
                OnPropertyChanged(NameOf(PurityOrStoneSummaryDisplay))
            End If
        End Set
    End Property

    Public Property PureWt As Decimal
        Get
            Return _pureWt
        End Get
        Set(value As Decimal)
            SetProperty(_pureWt, value, NameOf(PureWt))
        End Set
    End Property

    Public Property TarCarat As String
        Get
            Return _tarCarat
        End Get
        Set(value As String)
            ' The target carat appears in the melting summary text, so that display is refreshed.
            If SetProperty(_tarCarat, value, NameOf(TarCarat)) Then
                OnPropertyChanged(NameOf(PurityOrStoneSummaryDisplay))
            End If
        End Set
    End Property

    Public Property TarTouch As Decimal
        Get
            Return _tarTouch
        End Get
        Set(value As Decimal)
            If SetProperty(_tarTouch, value, NameOf(TarTouch)) Then
                OnPropertyChanged(NameOf(PurityOrStoneSummaryDisplay))
            End If
        End Set
    End Property

    Public Property GrossWt As Decimal
        Get
            ' If explicit GrossWt has been set, return it; otherwise compose dynamically
            If _grossWt > 0 Then Return _grossWt
            ' Same sum as totalIn in RecalculateLoss. Example: issue 10, copper 0.5, stone 1.2
            ' gives 11.7. An explicit positive value takes priority, and setting it back to zero
            ' returns to the composed value.
            Return _issueGrossWt + _copperAdded + _alloyAdded + _accessoriesAdded + _stoneWtAdded
        End Get
        Set(value As Decimal)
            ' RecalculateLoss never reads this explicit value; loss is always based on the
            ' composed total.
            SetProperty(_grossWt, value, NameOf(GrossWt))
        End Set
    End Property

    Public Property DirectLossWt As Decimal
        Get
            Return _directLossWt
        End Get
        Set(value As Decimal)
            ' Direct loss is both captured weight and booked loss. A positive value also switches
            ' on the variance calculation.
            If SetProperty(_directLossWt, value, NameOf(DirectLossWt)) Then RecalculateLoss()
        End Set
    End Property

    Public Property HasUnits As Boolean
        Get
            Return _hasUnits
        End Get
        Set(value As Boolean)
            ' Both unit displays depend on this flag, so both are re-announced.
            If SetProperty(_hasUnits, value, NameOf(HasUnits)) Then
                OnPropertyChanged(NameOf(UnitsInDisplay))
                OnPropertyChanged(NameOf(UnitsOutDisplay))
            End If
        End Set
    End Property

    Public ReadOnly Property UnitsInDisplay As String
        Get
            ' Shows a dash when units are not tracked or the count is zero or negative, instead of
            ' a misleading 0.
            If Not _hasUnits OrElse _unitsIn <= 0 Then Return "—"
            Return _unitsIn.ToString()
        End Get
    End Property

    Public ReadOnly Property UnitsOutDisplay As String
        Get
            If Not _hasUnits OrElse _unitsOut <= 0 Then Return "—"
            Return _unitsOut.ToString()
        End Get
    End Property

    Public ReadOnly Property AdditionTotalWt As Decimal
        Get
            ' The same additions as GrossWt minus the issued weight. It has no backing field and
            ' is refreshed through RecalculateLoss.
            Return _alloyAdded + _copperAdded + _accessoriesAdded + _stoneWtAdded
        End Get
    End Property

    Public ReadOnly Property IssueTypeDescription As String
        Get
            ' Null-safe upper-casing so the comparisons below do not depend on case or fail on a
            ' missing value.
            Dim codeU As String = If(_processCode, "").ToUpperInvariant()
            Dim nameU As String = If(_processName, "").ToUpperInvariant()
            Dim catU As String = If(_processCategory, "").ToUpperInvariant()

            ' Checks run in order and the first match wins. For example, a name containing both
            ' SETTING and QUALITY is described as stone setting. Category text uses spaces where
            ' codes use underscores.
            If codeU = "MELTING" OrElse nameU = "MELTING" Then
                Return "No Stone/metal issue"
            ElseIf codeU = "CASTING" OrElse nameU = "CASTING" Then
                Return "pre production issue/Accessories issue"
            ElseIf codeU = "STONE_SETTING" OrElse catU = "STONE SETTING" OrElse nameU.Contains("SETTING") Then
                Return "pre production issue Stone Yes"
            ElseIf codeU = "QC" OrElse catU = "QUALITY CHECKING" OrElse nameU.Contains("QUALITY") Then
                Return "QC & Finished Stock"
            Else
                Return "pre production issue"
            End If
        End Get
    End Property

    Public ReadOnly Property PurityOrStoneSummaryDisplay As String
        Get
            Dim codeU As String = If(_processCode, "").ToUpperInvariant()
            Dim nameU As String = If(_processName, "").ToUpperInvariant()

            ' Unlike IssueTypeDescription, this summary ignores the category and tests only code
            ' and name. Stages matching none of the three branches fall through to the dash.
            If codeU = "MELTING" OrElse nameU = "MELTING" Then
                If _inputPurity > 0 Then
                    ' A blank carat is omitted together with its trailing space. Example: purity
                    ' 99.9, carat "18K", touch 75 gives "99.9% → 18K 75.0%"; with no carat it
                    ' gives "99.9% → 75.0%".
                    Dim target As String = If(String.IsNullOrWhiteSpace(_tarCarat), "", $"{_tarCarat} ")
                    Return $"{_inputPurity:N1}% → {target}{_tarTouch:N1}%"
                Else
                    Return "Std Gold → Target"
                End If
            ElseIf codeU = "CASTING" OrElse nameU = "CASTING" Then
                If _accessoriesAdded > 0 Then
                    ' Three-decimal gram format. Example: 1.5 shows as "Acc: +1.500g".
                    Return $"Acc: +{_accessoriesAdded:N3}g"
                Else
                    Return "—"
                End If
            ElseIf codeU = "STONE_SETTING" OrElse nameU.Contains("SETTING") Then
                ' Example: 12 units with 0.36 g of stone shows "12*stone (+0.360g)". Without a
                ' unit count only the weight is shown.
                If _stoneWtAdded > 0 AndAlso _unitsIn > 0 Then
                    Return $"{_unitsIn}*stone (+{_stoneWtAdded:N3}g)"
                ElseIf _stoneWtAdded > 0 Then
                    Return $"+{_stoneWtAdded:N3}g"
                Else
                    Return "Unit * stone"
                End If
            End If

            Return "—"
        End Get
    End Property

    Public Sub RecalculateLoss()
        ' Recomputed from the parts every time, so an explicit _grossWt never affects the loss
        ' figures.
        Dim totalIn As Decimal = _issueGrossWt + _copperAdded + _alloyAdded + _accessoriesAdded + _stoneWtAdded
        ' Everything weighed back or booked against the stage, whether it is a loss or a return.
        Dim grossCaptured As Decimal = _receiveGrossWt + _directLossWt + _scrapDustWt + _recoverableLossWt + _otherReturnWt
        Dim residualVariance As Decimal = totalIn - grossCaptured

        ' Variance is taken only once some receive or loss figure exists. Otherwise a freshly
        ' issued stage would show its whole issue as unexplained loss. OtherReturnWt alone does
        ' not qualify.
        If _receiveGrossWt > 0 OrElse _directLossWt > 0 OrElse _scrapDustWt > 0 OrElse _recoverableLossWt > 0 Then
            UnexplainedVarianceWt = residualVariance
        Else
            UnexplainedVarianceWt = 0
        End If

        ' Only a positive variance, meaning missing weight, adds to loss; a surplus is ignored.
        ' Example: in 11.7, receive 11.0, direct 0.2, scrap 0.1, recoverable 0.1 gives variance
        ' 0.3, loss 0.6 and 0.6 / 11.7 × 100 ≈ 5.13 percent, above the 2.0 default.
        Dim totalLoss As Decimal = _directLossWt + _recoverableLossWt + Math.Max(0D, UnexplainedVarianceWt)
        NetLossWt = totalLoss
        ' Avoids dividing by zero when nothing has been issued or added.
        If totalIn > 0 Then
            LossPct = Math.Round((totalLoss / totalIn) * 100D, 2)
        Else
            LossPct = 0
        End If

        ' These three are computed and have no setter of their own. Without these calls, bound
        ' views would keep stale gross, addition and alert values after a weight edit.
        OnPropertyChanged(NameOf(GrossWt))
        OnPropertyChanged(NameOf(AdditionTotalWt))
        OnPropertyChanged(NameOf(IsLossExceeded))
    End Sub
End Class

''' <summary>
''' MfgStoneItemModel - per-unit and total stone requirements of a job, with issue,
''' setting, breakage and return tracking.
''' </summary>
Public Class MfgStoneItemModel
    Inherits ViewModelBase

    Private _stoneEntryId As Integer
    Private _jobId As Integer
    Private _jobNo As String = ""
    ''' <summary>
    ''' Defaults describe a diamond line in a stone-setting stage until the loader overwrites them.
    ''' </summary>
    Private _processName As String = "Stone Setting"
    Private _stoneName As String = "DIAMOND"
    Private _stoneType As String = "DIAMOND"
    Private _sieveSize As String = ""
    Private _stoneSizeMm As Decimal = 0D
    Private _isColorStone As Boolean = False
    Private _packetBarcode As String = ""

    ' Product & Stone count ratio
    Private _reqPcsPerUnit As Integer = 0       ' Required pieces per unit
    ''' <summary>
    ''' Per-unit ratio only; this class does not derive RequiredPcs or RequiredCts from it, so the
    ''' totals must be set separately.
    ''' </summary>
    Private _reqCtsPerUnit As Decimal = 0       ' Required carat per unit

    ' Total requirement
    Private _requiredPcs As Integer = 0
    ''' <summary>
    ''' A total requirement that no setter here recalculates when per-unit values change.
    ''' </summary>
    Private _requiredCts As Decimal = 0

    ' Transaction flow
    Private _issuedPcs As Integer = 0
    ''' <summary>
    ''' Issue, set, broken and returned quantities are plain stored values. No code here checks that
    ''' they balance or derives the variance fields from them.
    ''' </summary>
    Private _issuedCts As Decimal = 0
    Private _setPcs As Integer = 0
    Private _setCts As Decimal = 0
    Private _brokenPcs As Integer = 0
    Private _brokenCts As Decimal = 0
    Private _returnedPcs As Integer = 0
    Private _returnedCts As Decimal = 0
    ''' <summary>
    ''' Residue is tracked in carats only, with no piece-count counterpart.
    ''' </summary>
    Private _residueCts As Decimal = 0
    Private _variancePcs As Integer = 0
    ''' <summary>
    ''' Stored as given, like the piece variance; this class never computes either from the flow
    ''' fields.
    ''' </summary>
    Private _varianceCts As Decimal = 0
    ''' <summary>
    ''' The upper-case default differs from the stage model's "Pending", so status comparisons
    ''' across the two classes must allow for case.
    ''' </summary>
    Private _status As String = "PENDING"

    Public Property StoneEntryId As Integer
        Get
            Return _stoneEntryId
        End Get
        Set(value As Integer)
            SetProperty(_stoneEntryId, value, NameOf(StoneEntryId))
        End Set
    End Property

    Public Property JobId As Integer
        Get
            Return _jobId
        End Get
        Set(value As Integer)
            SetProperty(_jobId, value, NameOf(JobId))
        End Set
    End Property

    Public Property JobNo As String
        Get
            Return _jobNo
        End Get
        Set(value As String)
            SetProperty(_jobNo, value, NameOf(JobNo))
        End Set
    End Property

    Public Property ProcessName As String
        Get
            Return _processName
        End Get
        Set(value As String)
            SetProperty(_processName, value, NameOf(ProcessName))
        End Set
    End Property

    Public Property StoneName As String
        Get
            Return _stoneName
        End Get
        Set(value As String)
            SetProperty(_stoneName, value, NameOf(StoneName))
        End Set
    End Property

    Public Property StoneType As String
        Get
            Return _stoneType
        End Get
        Set(value As String)
            SetProperty(_stoneType, value, NameOf(StoneType))
        End Set
    End Property

    Public Property SieveSize As String
        Get
            Return _sieveSize
        End Get
        Set(value As String)
            SetProperty(_sieveSize, value, NameOf(SieveSize))
        End Set
    End Property

    Public Property StoneSizeMm As Decimal
        Get
            Return _stoneSizeMm
        End Get
        Set(value As Decimal)
            SetProperty(_stoneSizeMm, value, NameOf(StoneSizeMm))
        End Set
    End Property

    Public Property IsColorStone As Boolean
        Get
            Return _isColorStone
        End Get
        Set(value As Boolean)
            SetProperty(_isColorStone, value, NameOf(IsColorStone))
        End Set
    End Property

    Public Property PacketBarcode As String
        Get
            Return _packetBarcode
        End Get
        Set(value As String)
            SetProperty(_packetBarcode, value, NameOf(PacketBarcode))
        End Set
    End Property

    Public Property ReqPcsPerUnit As Integer
        Get
            Return _reqPcsPerUnit
        End Get
        Set(value As Integer)
            SetProperty(_reqPcsPerUnit, value, NameOf(ReqPcsPerUnit))
        End Set
    End Property

    Public Property ReqCtsPerUnit As Decimal
        Get
            Return _reqCtsPerUnit
        End Get
        Set(value As Decimal)
            SetProperty(_reqCtsPerUnit, value, NameOf(ReqCtsPerUnit))
        End Set
    End Property

    Public Property RequiredPcs As Integer
        Get
            Return _requiredPcs
        End Get
        Set(value As Integer)
            ' Stores the total without touching the per-unit fields or any variance.
            SetProperty(_requiredPcs, value, NameOf(RequiredPcs))
        End Set
    End Property

    Public Property RequiredCts As Decimal
        Get
            Return _requiredCts
        End Get
        Set(value As Decimal)
            SetProperty(_requiredCts, value, NameOf(RequiredCts))
        End Set
    End Property

    Public Property IssuedPcs As Integer
        Get
            Return _issuedPcs
        End Get
        Set(value As Integer)
            SetProperty(_issuedPcs, value, NameOf(IssuedPcs))
        End Set
    End Property

    Public Property IssuedCts As Decimal
        Get
            Return _issuedCts
        End Get
        Set(value As Decimal)
            SetProperty(_issuedCts, value, NameOf(IssuedCts))
        End Set
    End Property

    Public Property SetPcs As Integer
        Get
            Return _setPcs
        End Get
        Set(value As Integer)
            SetProperty(_setPcs, value, NameOf(SetPcs))
        End Set
    End Property

    Public Property SetCts As Decimal
        Get
            Return _setCts
        End Get
        Set(value As Decimal)
            SetProperty(_setCts, value, NameOf(SetCts))
        End Set
    End Property

    Public Property BrokenPcs As Integer
        Get
            Return _brokenPcs
        End Get
        Set(value As Integer)
            SetProperty(_brokenPcs, value, NameOf(BrokenPcs))
        End Set
    End Property

    Public Property BrokenCts As Decimal
        Get
            Return _brokenCts
        End Get
        Set(value As Decimal)
            SetProperty(_brokenCts, value, NameOf(BrokenCts))
        End Set
    End Property

    Public Property ReturnedPcs As Integer
        Get
            Return _returnedPcs
        End Get
        Set(value As Integer)
            SetProperty(_returnedPcs, value, NameOf(ReturnedPcs))
        End Set
    End Property

    Public Property ReturnedCts As Decimal
        Get
            Return _returnedCts
        End Get
        Set(value As Decimal)
            SetProperty(_returnedCts, value, NameOf(ReturnedCts))
        End Set
    End Property

    Public Property ResidueCts As Decimal
        Get
            Return _residueCts
        End Get
        Set(value As Decimal)
            SetProperty(_residueCts, value, NameOf(ResidueCts))
        End Set
    End Property

    Public Property VariancePcs As Integer
        Get
            Return _variancePcs
        End Get
        Set(value As Integer)
            ' Any variance check has to set this value explicitly, since nothing in the class
            ' updates it.
            SetProperty(_variancePcs, value, NameOf(VariancePcs))
        End Set
    End Property

    Public Property VarianceCts As Decimal
        Get
            Return _varianceCts
        End Get
        Set(value As Decimal)
            SetProperty(_varianceCts, value, NameOf(VarianceCts))
        End Set
    End Property

    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            ' Changing status triggers no other recalculation or notification.
            SetProperty(_status, value, NameOf(Status))
        End Set
    End Property
End Class

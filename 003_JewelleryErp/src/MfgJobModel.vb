' Holds one manufacturing job's editable state for data binding: identity, design link, unit
' counts, purity and weight targets, issued and returned metal weights, process position and
' design images. Every stored property writes through ViewModelBase.SetProperty. The DesignId,
' DesignCode, DesignUnitDiaCts and DesignUnitColorCts setters use its Boolean result, and raise
' extra notifications for the read-only properties that read those fields only when it returns
' True. The read-only properties keep no state of their own. They rebuild display text and the
' stone weight from the backing fields on every read, and several of them share the WeightDisplay
' fallback and the HasDesignAttached test. Field initializers give a new job a 22K, 91.6% yellow
' gold profile, the Melting process with id 1, Pending status and a target date seven days out.
Imports System.Windows.Media.Imaging

''' <summary>
''' Represents a manufacturing/production job.
''' Raises change notifications via ViewModelBase so that bindings update
''' when properties are changed.
''' </summary>
Public Class MfgJobModel
    Inherits ViewModelBase

    ' ── Backing fields ────────────────────────────────────────────────────────

    Private _jobId As Integer
    Private _jobNo As String = ""
    ''' <summary>
    ''' Date.Today is read once, when each instance is constructed, so a new job gets a date with no
    ''' time of day and the value is not refreshed later unless JobDate is assigned.
    ''' </summary>
    Private _jobDate As Date = Date.Today
    Private _customerOrderNo As String = ""

    Private _designId As Integer = 0
    Private _designCode As String = ""
    ''' <summary>
    ''' The item, category, metal and purity defaults describe a plain gold piece. They are
    ''' independent strings, and nothing here keeps them consistent with one another or with
    ''' TargetPurity.
    ''' </summary>
    Private _itemName As String = "GOLD JEWELLERY"
    Private _categoryName As String = "GOLD JEWELLERY"
    Private _metalName As String = "GOLD"
    Private _caratPurity As String = "22K"

    Private _targetUnits As Integer = 0
    Private _completedUnits As Integer = 0
    Private _rejectedUnits As Integer = 0
    Private _transferredUnits As Integer = 0

    ''' <summary>
    ''' This is a percentage, not a fraction. 91.6 pairs with the "22K" default of CaratPurity, but
    ''' changing CaratPurity does not update this field, and the search and title texts print it
    ''' with two decimals as 91.60.
    ''' </summary>
    Private _targetPurity As Decimal = 91.6D
    Private _targetColour As String = "Yellow Gold"
    Private _targetGrossWt As Decimal = 0D
    Private _targetNetWt As Decimal = 0D

    Private _expectedDiamondCts As Decimal = 0D
    Private _expectedColorCts As Decimal = 0D

    ''' <summary>
    ''' The job starts as "Melting" with id 1. This initializer bypasses the CurrentProcess setter,
    ''' so the text keeps its mixed case until a value is assigned, after which it is stored
    ''' upper-cased. The name and the id are separate fields that nothing here keeps in step.
    ''' </summary>
    Private _currentProcess As String = "Melting"
    Private _currentProcessId As Integer = 1
    Private _status As String = "Pending"

    ''' <summary>
    ''' Nullable so a job can have no target date. The default of seven days after the construction
    ''' date is computed once per instance.
    ''' </summary>
    Private _targetDate As Date? = Date.Today.AddDays(7)
    Private _designLocked As Boolean = False
    Private _remarks As String = ""

    ''' <summary>
    ''' StdGoldIssuedWt plus AlloyIssuedWt is the actual weight that WeightDisplay prefers over
    ''' TargetGrossWt. The scrap and pending-loss weights are only stored and feed no computed value
    ''' in this class.
    ''' </summary>
    Private _stdGoldIssuedWt As Decimal = 0D
    Private _alloyIssuedWt As Decimal = 0D
    Private _scrapReturnedWt As Decimal = 0D
    Private _pendingLossWt As Decimal = 0D

    Private _designQrId As String = ""
    ''' <summary>
    ''' Design images are held as Base64 text. Nothing in this class decodes them, so
    ''' ThumbnailImageSource is set independently of these two strings.
    ''' </summary>
    Private _designThumbnailBase64 As String = ""
    Private _designImageBase64 As String = ""
    Private _thumbnailImageSource As BitmapSource

    ' Per-unit design snapshot fields.
    Private _designUnitGrossWt As Decimal = 0D
    Private _designUnitNetWt As Decimal = 0D
    ''' <summary>
    ''' The two carat values here feed DesignUnitStoneWtGrams. The gross and net unit weights are
    ''' only stored and are not multiplied by TargetUnits anywhere in this class.
    ''' </summary>
    Private _designUnitDiaCts As Decimal = 0D
    Private _designUnitColorCts As Decimal = 0D

    ' ── Properties with change notification ───────────────────────────────────
    ' Bindable properties use SetProperty so bindings re-evaluate whenever the
    ' property changes. Some setters also notify dependent computed properties.

    Public Property JobId As Integer
        Get
            Return _jobId
        End Get
        Set(value As Integer)
            Me.SetProperty(_jobId, value, NameOf(JobId))
        End Set
    End Property

    ''' <summary>Unique manufacturing job number.</summary>
    Public Property JobNo As String
        Get
            Return _jobNo
        End Get
        Set(value As String)
            Me.SetProperty(_jobNo, value, NameOf(JobNo))
        End Set
    End Property

    Public Property JobDate As Date
        Get
            Return _jobDate
        End Get
        Set(value As Date)
            Me.SetProperty(_jobDate, value, NameOf(JobDate))
        End Set
    End Property

    ''' <summary>Customer POC / external Order No.</summary>
    Public Property CustomerOrderNo As String
        Get
            Return _customerOrderNo
        End Get
        Set(value As String)
            Me.SetProperty(_customerOrderNo, value, NameOf(CustomerOrderNo))
        End Set
    End Property

    Public Property DesignId As Integer
        Get
            Return _designId
        End Get
        Set(value As Integer)
            ' The dependent notifications are raised only when SetProperty returns True.
            ' HasDesignAttached and DesignDisplayText both read _designId, so without these calls
            ' a bound display would keep the old attachment state.
            If Me.SetProperty(_designId, value, NameOf(DesignId)) Then
                OnPropertyChanged(NameOf(HasDesignAttached))
                OnPropertyChanged(NameOf(DesignDisplayText))
            End If
        End Set
    End Property

    Public Property DesignCode As String
        Get
            Return _designCode
        End Get
        Set(value As String)
            ' Follows the same pattern as DesignId. The attachment test needs both fields, so a
            ' change to either one re-announces the same two properties.
            If Me.SetProperty(_designCode, value, NameOf(DesignCode)) Then
                OnPropertyChanged(NameOf(HasDesignAttached))
                OnPropertyChanged(NameOf(DesignDisplayText))
            End If
        End Set
    End Property

    Public Property ItemName As String
        Get
            Return _itemName
        End Get
        Set(value As String)
            Me.SetProperty(_itemName, value, NameOf(ItemName))
        End Set
    End Property

    Public Property CategoryName As String
        Get
            Return _categoryName
        End Get
        Set(value As String)
            Me.SetProperty(_categoryName, value, NameOf(CategoryName))
        End Set
    End Property

    Public Property MetalName As String
        Get
            Return _metalName
        End Get
        Set(value As String)
            Me.SetProperty(_metalName, value, NameOf(MetalName))
        End Set
    End Property

    ''' <summary>Carat purity grade (e.g. "22K", "18K", "14K").</summary>
    Public Property CaratPurity As String
        Get
            Return _caratPurity
        End Get
        Set(value As String)
            Me.SetProperty(_caratPurity, value, NameOf(CaratPurity))
        End Set
    End Property

    ''' <summary>Target quantity of pieces for this job (e.g. 10 pcs).</summary>
    Public Property TargetUnits As Integer
        Get
            Return _targetUnits
        End Get
        Set(value As Integer)
            Me.SetProperty(_targetUnits, value, NameOf(TargetUnits))
        End Set
    End Property

    Public Property CompletedUnits As Integer
        Get
            Return _completedUnits
        End Get
        Set(value As Integer)
            Me.SetProperty(_completedUnits, value, NameOf(CompletedUnits))
        End Set
    End Property

    Public Property RejectedUnits As Integer
        Get
            Return _rejectedUnits
        End Get
        Set(value As Integer)
            Me.SetProperty(_rejectedUnits, value, NameOf(RejectedUnits))
        End Set
    End Property

    Public Property TransferredUnits As Integer
        Get
            Return _transferredUnits
        End Get
        Set(value As Integer)
            Me.SetProperty(_transferredUnits, value, NameOf(TransferredUnits))
        End Set
    End Property

    ''' <summary>Target purity percentage (e.g. 91.6).</summary>
    Public Property TargetPurity As Decimal
        Get
            Return _targetPurity
        End Get
        Set(value As Decimal)
            Me.SetProperty(_targetPurity, value, NameOf(TargetPurity))
        End Set
    End Property

    ''' <summary>Target colour descriptor (e.g. "Yellow Gold", "Rose Gold").</summary>
    Public Property TargetColour As String
        Get
            Return _targetColour
        End Get
        Set(value As String)
            Me.SetProperty(_targetColour, value, NameOf(TargetColour))
        End Set
    End Property

    Public Property TargetGrossWt As Decimal
        Get
            Return _targetGrossWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_targetGrossWt, value, NameOf(TargetGrossWt))
        End Set
    End Property

    Public Property TargetNetWt As Decimal
        Get
            Return _targetNetWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_targetNetWt, value, NameOf(TargetNetWt))
        End Set
    End Property

    Public Property ExpectedDiamondCts As Decimal
        Get
            Return _expectedDiamondCts
        End Get
        Set(value As Decimal)
            Me.SetProperty(_expectedDiamondCts, value, NameOf(ExpectedDiamondCts))
        End Set
    End Property

    Public Property ExpectedColorCts As Decimal
        Get
            Return _expectedColorCts
        End Get
        Set(value As Decimal)
            Me.SetProperty(_expectedColorCts, value, NameOf(ExpectedColorCts))
        End Set
    End Property

    Public Property CurrentProcess As String
        Get
            Return _currentProcess
        End Get
        Set(value As String)
            ' A Nothing value is stored as an empty string, and any text is upper-cased with the
            ' invariant culture, so assigning "casting" or "Casting" stores "CASTING" either way.
            Me.SetProperty(_currentProcess, If(value, "").ToUpperInvariant(), NameOf(CurrentProcess))
        End Set
    End Property

    Public Property CurrentProcessId As Integer
        Get
            Return _currentProcessId
        End Get
        Set(value As Integer)
            Me.SetProperty(_currentProcessId, value, NameOf(CurrentProcessId))
        End Set
    End Property

    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            Me.SetProperty(_status, value, NameOf(Status))
        End Set
    End Property

    Public Property TargetDate As Date?
        Get
            Return _targetDate
        End Get
        Set(value As Date?)
            Me.SetProperty(_targetDate, value, NameOf(TargetDate))
        End Set
    End Property

    Public Property DesignLocked As Boolean
        Get
            Return _designLocked
        End Get
        Set(value As Boolean)
            Me.SetProperty(_designLocked, value, NameOf(DesignLocked))
        End Set
    End Property

    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            Me.SetProperty(_remarks, value, NameOf(Remarks))
        End Set
    End Property

    Public Property StdGoldIssuedWt As Decimal
        Get
            Return _stdGoldIssuedWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_stdGoldIssuedWt, value, NameOf(StdGoldIssuedWt))
        End Set
    End Property

    Public Property AlloyIssuedWt As Decimal
        Get
            Return _alloyIssuedWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_alloyIssuedWt, value, NameOf(AlloyIssuedWt))
        End Set
    End Property

    Public Property ScrapReturnedWt As Decimal
        Get
            Return _scrapReturnedWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_scrapReturnedWt, value, NameOf(ScrapReturnedWt))
        End Set
    End Property

    Public Property PendingLossWt As Decimal
        Get
            Return _pendingLossWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_pendingLossWt, value, NameOf(PendingLossWt))
        End Set
    End Property

    Public Property DesignQrId As String
        Get
            Return _designQrId
        End Get
        Set(value As String)
            Me.SetProperty(_designQrId, value, NameOf(DesignQrId))
        End Set
    End Property

    Public Property DesignThumbnailBase64 As String
        Get
            Return _designThumbnailBase64
        End Get
        Set(value As String)
            Me.SetProperty(_designThumbnailBase64, value, NameOf(DesignThumbnailBase64))
        End Set
    End Property

    Public Property DesignImageBase64 As String
        Get
            Return _designImageBase64
        End Get
        Set(value As String)
            Me.SetProperty(_designImageBase64, value, NameOf(DesignImageBase64))
        End Set
    End Property

    ''' <summary>
    ''' Thumbnail image of the attached design for display.
    ''' </summary>
    Public Property ThumbnailImageSource As BitmapSource
        Get
            Return _thumbnailImageSource
        End Get
        Set(value As BitmapSource)
            Me.SetProperty(_thumbnailImageSource, value, NameOf(ThumbnailImageSource))
        End Set
    End Property

    Public Property DesignUnitGrossWt As Decimal
        Get
            Return _designUnitGrossWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_designUnitGrossWt, value, NameOf(DesignUnitGrossWt))
        End Set
    End Property

    Public Property DesignUnitNetWt As Decimal
        Get
            Return _designUnitNetWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_designUnitNetWt, value, NameOf(DesignUnitNetWt))
        End Set
    End Property

    Public Property DesignUnitDiaCts As Decimal
        Get
            Return _designUnitDiaCts
        End Get
        Set(value As Decimal)
            ' Only the two carat setters re-announce DesignUnitStoneWtGrams, because that property
            ' reads both carat fields.
            If Me.SetProperty(_designUnitDiaCts, value, NameOf(DesignUnitDiaCts)) Then
                OnPropertyChanged(NameOf(DesignUnitStoneWtGrams))
            End If
        End Set
    End Property

    Public Property DesignUnitColorCts As Decimal
        Get
            Return _designUnitColorCts
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_designUnitColorCts, value, NameOf(DesignUnitColorCts)) Then
                OnPropertyChanged(NameOf(DesignUnitStoneWtGrams))
            End If
        End Set
    End Property

    ' ── Computed / convenience properties ────────────────────────────────────

    Public ReadOnly Property DesignUnitStoneWtGrams As Decimal
        Get
            ' Carats are converted to grams at 0.2 g per carat and rounded to three places with
            ' Decimal's default banker's rounding. For example, 1.25 ct of diamonds plus 0.50 ct
            ' of colour stones gives 1.75 × 0.2 = 0.350 g, and a total of 0.0125 ct gives 0.0025,
            ' which rounds to 0.002.
            Return Math.Round((_designUnitDiaCts + _designUnitColorCts) * 0.2D, 3)
        End Get
    End Property

    Public ReadOnly Property HasDesignAttached As Boolean
        Get
            ' Both conditions must hold. An id of 0 or less, or a code that is empty or
            ' whitespace, counts as no design, so a code without an id is not treated as attached.
            Return _designId > 0 AndAlso Not String.IsNullOrWhiteSpace(_designCode)
        End Get
    End Property

    Public ReadOnly Property DesignDisplayText As String
        Get
            If Not HasDesignAttached Then
                ' When no design is attached, this fixed text replaces the code. Otherwise the
                ' design code is returned as stored.
                Return "Not Attached (Optional before Stone Setting)"
            End If
            Return _designCode
        End Get
    End Property

    Public ReadOnly Property UnitsDisplay As String
        Get
            ' Zero and negative targets are both shown as a dash; otherwise 10 becomes "10 Pcs".
            ' The search and title properties below repeat this rule inline instead of calling
            ' this property.
            If _targetUnits <= 0 Then Return "—"
            Return $"{_targetUnits} Pcs"
        End Get
    End Property

    Public ReadOnly Property WeightDisplay As Decimal
        Get
            ' Adds issued gold and alloy, and shows the target gross weight when that sum is 0 or
            ' below. For example, 10.000 + 0.900 shows 10.900, while 0 + 0 with TargetGrossWt 12.5
            ' shows 12.5.
            Dim actual = _stdGoldIssuedWt + _alloyIssuedWt
            Return If(actual > 0D, actual, _targetGrossWt)
        End Get
    End Property

    ''' <summary>
    ''' Pre-formatted job summary for the search combobox item.
    ''' Format: "JOB-NO  |  Item Name  |  Wt: X.XXX g  |  Tar.Qty: N Pcs  |  STATUS"
    ''' </summary>
    Public ReadOnly Property SearchSummaryDisplay As String
        Get
            Dim qtyStr = If(_targetUnits > 0, $"{_targetUnits} Pcs", "—")
            ' N3 formats with the current culture, so separators follow regional settings. A job
            ' MJ-7 for GOLD RING with 10.9 g, 10 pieces and status Pending reads "MJ-7  |  GOLD
            ' RING  |  Wt: 10.900 g  |  Tar.Qty: 10 Pcs  |  Pending".
            Return $"{_jobNo}  |  {_itemName}  |  Wt: {WeightDisplay:N3} g  |  Tar.Qty: {qtyStr}  |  {_status}"
        End Get
    End Property

    ''' <summary>Job number, item name and attached design code, used as the search box primary line.</summary>
    Public ReadOnly Property SearchBoxPrimaryText As String
        Get
            ' The design code is appended in brackets only when HasDesignAttached holds; otherwise
            ' the line is just the job number and item name.
            Dim designTxt = If(HasDesignAttached, $" [{_designCode}]", "")
            Return $"{_jobNo} — {_itemName}{designTxt}"
        End Get
    End Property

    ''' <summary>Secondary details line for the job search.</summary>
    Public ReadOnly Property SearchBoxSecondaryText As String
        Get
            Dim qtyStr = If(_targetUnits > 0, $"{_targetUnits} Pcs", "—")
            ' Purity appears twice: the CaratPurity grade text and the TargetPurity percentage
            ' with two decimals, as in "Purity: 22K (91.60% Yellow Gold)". The two come from
            ' separate fields and can differ.
            Return $"Status: {_status}  |  Wt: {WeightDisplay:N3} g  |  TarQty: {qtyStr}  |  Purity: {_caratPurity} ({_targetPurity:N2}% {_targetColour})"
        End Get
    End Property

    Public ReadOnly Property DisplayTitle As String
        Get
            ' Unlike the search texts, a missing design is spelled out as " [No Design]". For
            ' example, job MJ-7 with design D12, 10.9 g, 10 pieces, 91.6 and Yellow Gold in
            ' Pending status gives "MJ-7 [D12] — Wt: 10.900g | Tar.Qty: 10 Pcs | 91.60% Yellow
            ' Gold | Pending".
            Dim designTxt = If(HasDesignAttached, $" [{_designCode}]", " [No Design]")
            Dim qtyStr = If(_targetUnits > 0, $"{_targetUnits} Pcs", "—")
            Return $"{_jobNo}{designTxt} — Wt: {WeightDisplay:N3}g | Tar.Qty: {qtyStr} | {_targetPurity:N2}% {_targetColour} | {_status}"
        End Get
    End Property

End Class

''' <summary>
''' The data behind "I'm giving job X to goldsmith Y; here's the gold to use +
''' the alloy needed based on his settings."
''' </summary>
Public Class MfgGoldAlloyIssueModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Every setter in this class assigns its field directly; none goes through SetProperty, unlike
    ''' CalculatedWeight in the recipe model.
    ''' </summary>
    Private _IssueId As Integer
    Public Property IssueId() As Integer
        Get
            Return _IssueId
        End Get
        Set(ByVal value As Integer)
            _IssueId = value
        End Set
    End Property

    Private _IssueNo As String = ""
    Public Property IssueNo() As String
        Get
            Return _IssueNo
        End Get
        Set(ByVal value As String)
            _IssueNo = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Date.Now at the moment the model is created, so it carries local time of day and
    ''' not just a date.
    ''' </summary>
    Private _IssueDate As Date = Date.Now
    Public Property IssueDate() As Date
        Get
            Return _IssueDate
        End Get
        Set(ByVal value As Date)
            _IssueDate = value
        End Set
    End Property

    ''' <summary>
    ''' JobId and JobNo are separate fields; setting the id does not fill in the number, so both
    ''' must be set together.
    ''' </summary>
    Private _JobId As Integer
    Public Property JobId() As Integer
        Get
            Return _JobId
        End Get
        Set(ByVal value As Integer)
            _JobId = value
        End Set
    End Property

    Private _JobNo As String = ""
    Public Property JobNo() As String
        Get
            Return _JobNo
        End Get
        Set(ByVal value As String)
            _JobNo = value
        End Set
    End Property

    ''' <summary>
    ''' WorkerId and WorkerName are likewise independent, and the name is not looked up from the id
    ''' here.
    ''' </summary>
    Private _WorkerId As Integer
    Public Property WorkerId() As Integer
        Get
            Return _WorkerId
        End Get
        Set(ByVal value As Integer)
            _WorkerId = value
        End Set
    End Property

    Private _WorkerName As String = ""
    Public Property WorkerName() As String
        Get
            Return _WorkerName
        End Get
        Set(ByVal value As String)
            _WorkerName = value
        End Set
    End Property

    ' -- Standard (source) gold --

    Private _StdGoldRegisterId As Integer = 22
    ''' <summary>
    ''' Defaults to 22 while AlloyRegisterId defaults to 4, so the gold and alloy sides point at
    ''' different register ids unless a caller changes them.
    ''' </summary>
    Public Property StdGoldRegisterId() As Integer
        Get
            Return _StdGoldRegisterId
        End Get
        Set(ByVal value As Integer)
            _StdGoldRegisterId = value
        End Set
    End Property

    Private _StdGoldWt As Decimal = 0D
    Public Property StdGoldWt() As Decimal
        Get
            Return _StdGoldWt
        End Get
        Set(ByVal value As Decimal)
            _StdGoldWt = value
        End Set
    End Property

    ''' <summary>
    ''' Source purity 99.9 and target purity 91.6 are on the same scale; nothing here checks that
    ''' the target stays below the source.
    ''' </summary>
    Private _StdGoldPurity As Decimal = 99.9D
    Public Property StdGoldPurity() As Decimal
        Get
            Return _StdGoldPurity
        End Get
        Set(ByVal value As Decimal)
            _StdGoldPurity = value
        End Set
    End Property

    ' -- Target (alloy-finished) specification --

    Private _TargetPurity As Decimal = 91.6D
    Public Property TargetPurity() As Decimal
        Get
            Return _TargetPurity
        End Get
        Set(ByVal value As Decimal)
            _TargetPurity = value
        End Set
    End Property

    Private _TargetColour As String = "Yellow Gold"
    Public Property TargetColour() As String
        Get
            Return _TargetColour
        End Get
        Set(ByVal value As String)
            _TargetColour = value
        End Set
    End Property

    ' -- Alloy plan --

    ' Combined weight of alloy metals to add to pure gold
    Private _RequiredAlloyWt As Decimal = 0D
    ''' <summary>
    ''' This value is stored, not calculated from StdGoldWt and the purities, so whatever fills the
    ''' model must keep it consistent with them.
    ''' </summary>
    Public Property RequiredAlloyWt() As Decimal
        Get
            Return _RequiredAlloyWt
        End Get
        Set(ByVal value As Decimal)
            _RequiredAlloyWt = value
        End Set
    End Property

    ''' <summary>
    ''' Kept separate from RequiredAlloyWt so the weight actually handed over can differ from the
    ''' plan; no comparison between the two happens in this class.
    ''' </summary>
    Private _IssuedAlloyWt As Decimal = 0D
    Public Property IssuedAlloyWt() As Decimal
        Get
            Return _IssuedAlloyWt
        End Get
        Set(ByVal value As Decimal)
            _IssuedAlloyWt = value
        End Set
    End Property

    ' Average fineness of the alloy blend
    Private _AlloyPurity As Decimal = 0D
    ''' <summary>
    ''' Starts at 0, not at any gold purity, until a caller fills it in.
    ''' </summary>
    Public Property AlloyPurity() As Decimal
        Get
            Return _AlloyPurity
        End Get
        Set(ByVal value As Decimal)
            _AlloyPurity = value
        End Set
    End Property

    ' Default alloy register
    Private _AlloyRegisterId As Integer = 4
    ''' <summary>
    ''' The default 4 is the same as the default RegisterId in the recipe model.
    ''' </summary>
    Public Property AlloyRegisterId() As Integer
        Get
            Return _AlloyRegisterId
        End Get
        Set(ByVal value As Integer)
            _AlloyRegisterId = value
        End Set
    End Property

    ''' <summary>
    ''' Held as raw text, empty by default; this class neither parses nor validates it.
    ''' </summary>
    Private _AlloyBreakdownJson As String = ""
    Public Property AlloyBreakdownJson() As String
        Get
            Return _AlloyBreakdownJson
        End Get
        Set(ByVal value As String)
            _AlloyBreakdownJson = value
        End Set
    End Property

    ' -- Expected result --

    Private _ExpectedTotalWt As Decimal = 0D
    ''' <summary>
    ''' Stored as given; it is not summed here from StdGoldWt and RequiredAlloyWt.
    ''' </summary>
    Public Property ExpectedTotalWt() As Decimal
        Get
            Return _ExpectedTotalWt
        End Get
        Set(ByVal value As Decimal)
            _ExpectedTotalWt = value
        End Set
    End Property

    ' Purity of the whole lot (gold + alloy together)
    Private _ExpectedPurity As Decimal = 91.6D
    ''' <summary>
    ''' Starts equal to the TargetPurity default but is a separate field, so changing TargetPurity
    ''' leaves this value where it was.
    ''' </summary>
    Public Property ExpectedPurity() As Decimal
        Get
            Return _ExpectedPurity
        End Get
        Set(ByVal value As Decimal)
            _ExpectedPurity = value
        End Set
    End Property

    ' -- Audit footprint --

    Private _GoldLedgerId As Long = 0
    ''' <summary>
    ''' The three ledger ids are Long values that stay 0 until assigned.
    ''' </summary>
    Public Property GoldLedgerId() As Long
        Get
            Return _GoldLedgerId
        End Get
        Set(ByVal value As Long)
            _GoldLedgerId = value
        End Set
    End Property

    Private _AlloyLedgerId As Long = 0
    Public Property AlloyLedgerId() As Long
        Get
            Return _AlloyLedgerId
        End Get
        Set(ByVal value As Long)
            _AlloyLedgerId = value
        End Set
    End Property

    Private _MfgInLedgerId As Long = 0
    Public Property MfgInLedgerId() As Long
        Get
            Return _MfgInLedgerId
        End Get
        Set(ByVal value As Long)
            _MfgInLedgerId = value
        End Set
    End Property

    Private _Remarks As String = ""
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property

End Class

' Holds one manufacturing process master record: code, name, category, ordering, standard loss
' percentage, in-house or outsource flag, recovery days and usage count, as a bindable object on
' ViewModelBase. Only ProcessName goes through the base class's SetProperty, and it normalises the
' value to upper case. Every other setter assigns its field directly without notification.
' StatusText and OutsourceText turn the two Boolean flags into display labels on every read.
Imports BizObjs
Public Class MfgProcessMasterModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Backing field for ProcessName; it only ever receives upper-cased, non-null text through that
    ''' property's setter.
    ''' </summary>
    Private _processName As String = ""

    Private _ProcessId As Integer
    Public Property ProcessId As Integer
        Get
            Return _ProcessId
        End Get
        Set(value As Integer)
            _ProcessId = value
        End Set
    End Property

    Private _ProcessCode As String = ""
    Public Property ProcessCode As String
        Get
            Return _ProcessCode
        End Get
        Set(value As String)
            _ProcessCode = value
        End Set
    End Property

    Public Property ProcessName As String
        Get
            Return _processName
        End Get
        Set(value As String)
            ' A Nothing value becomes "" before upper-casing, so the stored name is never null,
            ' for example "polish" is stored as "POLISH". The change goes through SetProperty with
            ' the property name, unlike the other fields here.
            Me.SetProperty(_processName, If(value, "").ToUpperInvariant(), "ProcessName")
        End Set
    End Property

    ''' <summary>
    ''' New records default to the "Pre-Finishing" category, a sequence and display order of 1, zero
    ''' standard loss, in-house, active and 30 recovery days.
    ''' </summary>
    Private _ProcessCategory As String = "Pre-Finishing"
    Public Property ProcessCategory As String
        Get
            Return _ProcessCategory
        End Get
        Set(value As String)
            _ProcessCategory = value
        End Set
    End Property

    ''' <summary>
    ''' SequenceNo and DisplayOrder are kept as separate values, and nothing here keeps them equal
    ''' or unique across records.
    ''' </summary>
    Private _SequenceNo As Integer = 1
    Public Property SequenceNo As Integer
        Get
            Return _SequenceNo
        End Get
        Set(value As Integer)
            _SequenceNo = value
        End Set
    End Property

    Private _DisplayOrder As Integer = 1
    Public Property DisplayOrder As Integer
        Get
            Return _DisplayOrder
        End Get
        Set(value As Integer)
            _DisplayOrder = value
        End Set
    End Property

    Private _StandardLossPct As Decimal = 0D
    Public Property StandardLossPct As Decimal
        Get
            Return _StandardLossPct
        End Get
        Set(value As Decimal)
            _StandardLossPct = value
        End Set
    End Property

    Private _IsOutsource As Boolean = False
    Public Property IsOutsource As Boolean
        Get
            Return _IsOutsource
        End Get
        Set(value As Boolean)
            _IsOutsource = value
        End Set
    End Property

    Private _IsActive As Boolean = True
    Public Property IsActive As Boolean
        Get
            Return _IsActive
        End Get
        Set(value As Boolean)
            _IsActive = value
        End Set
    End Property

    Private _RecoveryDays As Integer = 30
    Public Property RecoveryDays As Integer
        Get
            Return _RecoveryDays
        End Get
        Set(value As Integer)
            _RecoveryDays = value
        End Set
    End Property

    Private _UsedTxCount As Integer = 0
    Public Property UsedTxCount As Integer
        Get
            Return _UsedTxCount
        End Get
        Set(value As Integer)
            _UsedTxCount = value
        End Set
    End Property

    Public ReadOnly Property StatusText As String
        Get
            Return If(IsActive, "Active", "Inactive")
        End Get
    End Property

    ''' <summary>
    ''' IsOutsource False gives "In-House" and True gives "Outsource".
    ''' </summary>
    Public ReadOnly Property OutsourceText As String
        Get
            Return If(IsOutsource, "Outsource", "In-House")
        End Get
    End Property
End Class

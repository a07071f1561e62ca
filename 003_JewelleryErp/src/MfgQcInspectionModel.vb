''' <summary>
''' Quality-control inspection record for a manufacturing job.
''' </summary>
Public Class MfgQcInspectionModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Every setter in this class assigns its field directly instead of calling SetProperty.
    ''' Despite inheriting ViewModelBase, changes made here raise no change notification.
    ''' </summary>
    Private _qcId As Integer
    Private _qcNo As String = ""
    ''' <summary>
    ''' Date.Now is read at construction and includes the time of day, so each new inspection
    ''' carries its creation moment until CheckDate is set.
    ''' </summary>
    Private _checkDate As Date = Date.Now
    Private _jobId As Integer
    Private _jobNo As String = ""
    Private _processEntryId As Integer
    Private _workerId As Integer
    Private _workerName As String = ""
    ''' <summary>
    ''' Nothing enforces that approved plus rejected equals received, or that any count is
    ''' non-negative. For example, 10 received, 8 approved and 2 rejected is consistent, but 10, 8
    ''' and 5 is stored just as readily.
    ''' </summary>
    Private _unitsReceived As Integer = 0
    Private _unitsApproved As Integer = 0
    Private _unitsRejected As Integer = 0
    ''' <summary>
    ''' The weight counterparts of the unit counts follow the same rule: received, approved and
    ''' rejected weights are stored independently, with no balancing or rounding.
    ''' </summary>
    Private _weightReceived As Decimal = 0D
    Private _weightApproved As Decimal = 0D
    Private _weightRejected As Decimal = 0D
    Private _rejectionReason As String = ""
    ''' <summary>
    ''' The rework target process id defaults to 0. It is stored without any check against
    ''' RejectionReason or UnitsRejected.
    ''' </summary>
    Private _reworkTargetProcessId As Integer = 0
    ''' <summary>
    ''' A new inspection defaults to checker "ADMIN" and, further down, status "APPROVED". Both are
    ''' plain strings that callers can overwrite.
    ''' </summary>
    Private _checkedBy As String = "ADMIN"
    Private _remarks As String = ""
    ''' <summary>
    ''' The transferred units and weight are separate from the approved figures. Nothing here limits
    ''' them to the approved amounts.
    ''' </summary>
    Private _transferredUnits As Integer = 0
    Private _transferredWt As Decimal = 0D
    Private _status As String = "APPROVED"
    ''' <summary>
    ''' All generated barcodes share this one string field, and this class applies no separator or
    ''' format to it.
    ''' </summary>
    Private _generatedBarcodes As String = ""

    ''' <summary>
    ''' The constructor adds no logic. Every default comes from the field initializers above, which
    ''' run before its body.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Property QcId As Integer
        Get
            Return _qcId
        End Get
        Set(value As Integer)
            _qcId = value
        End Set
    End Property

    Public Property QcNo As String
        Get
            Return _qcNo
        End Get
        Set(value As String)
            _qcNo = value
        End Set
    End Property

    Public Property CheckDate As Date
        Get
            Return _checkDate
        End Get
        Set(value As Date)
            _checkDate = value
        End Set
    End Property

    Public Property JobId As Integer
        Get
            Return _jobId
        End Get
        Set(value As Integer)
            _jobId = value
        End Set
    End Property

    Public Property JobNo As String
        Get
            Return _jobNo
        End Get
        Set(value As String)
            _jobNo = value
        End Set
    End Property

    Public Property ProcessEntryId As Integer
        Get
            Return _processEntryId
        End Get
        Set(value As Integer)
            _processEntryId = value
        End Set
    End Property

    Public Property WorkerId As Integer
        Get
            Return _workerId
        End Get
        Set(value As Integer)
            _workerId = value
        End Set
    End Property

    Public Property WorkerName As String
        Get
            Return _workerName
        End Get
        Set(value As String)
            _workerName = value
        End Set
    End Property

    Public Property UnitsReceived As Integer
        Get
            Return _unitsReceived
        End Get
        Set(value As Integer)
            _unitsReceived = value
        End Set
    End Property

    Public Property UnitsApproved As Integer
        Get
            Return _unitsApproved
        End Get
        Set(value As Integer)
            _unitsApproved = value
        End Set
    End Property

    Public Property UnitsRejected As Integer
        Get
            Return _unitsRejected
        End Get
        Set(value As Integer)
            _unitsRejected = value
        End Set
    End Property

    Public Property WeightReceived As Decimal
        Get
            Return _weightReceived
        End Get
        Set(value As Decimal)
            _weightReceived = value
        End Set
    End Property

    Public Property WeightApproved As Decimal
        Get
            Return _weightApproved
        End Get
        Set(value As Decimal)
            _weightApproved = value
        End Set
    End Property

    Public Property WeightRejected As Decimal
        Get
            Return _weightRejected
        End Get
        Set(value As Decimal)
            _weightRejected = value
        End Set
    End Property

    Public Property RejectionReason As String
        Get
            Return _rejectionReason
        End Get
        Set(value As String)
            _rejectionReason = value
        End Set
    End Property

    Public Property ReworkTargetProcessId As Integer
        Get
            Return _reworkTargetProcessId
        End Get
        Set(value As Integer)
            _reworkTargetProcessId = value
        End Set
    End Property

    Public Property CheckedBy As String
        Get
            Return _checkedBy
        End Get
        Set(value As String)
            _checkedBy = value
        End Set
    End Property

    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            _remarks = value
        End Set
    End Property

    Public Property TransferredUnits As Integer
        Get
            Return _transferredUnits
        End Get
        Set(value As Integer)
            _transferredUnits = value
        End Set
    End Property

    Public Property TransferredWt As Decimal
        Get
            Return _transferredWt
        End Get
        Set(value As Decimal)
            _transferredWt = value
        End Set
    End Property

    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            _status = value
        End Set
    End Property

    Public Property GeneratedBarcodes As String
        Get
            Return _generatedBarcodes
        End Get
        Set(value As String)
            _generatedBarcodes = value
        End Set
    End Property

End Class

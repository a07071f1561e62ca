''' <summary>
''' Represents one row of a collection entry: which scheme account and customer a payment is for,
''' the instalment it settles, the EMI and fine charged, and how it is paid. Each setter stores its
''' value and raises a notification for its own name, even when the value is unchanged. The EMI and
''' fine setters also announce TotalPayAmount, the only computed member. Nothing here ties
''' NextInstallmentNo to TotalInstallments or keeps the amounts non-negative.
''' </summary>
Public Class SchemeCollectionItemModel
    Inherits ViewModelBase

    Private _slNo As Integer
    Private _schNo As String = ""
    Private _chitNo As String = ""
    Private _egCode As String = ""
    Private _customerName As String = ""
    Private _mobileNumber As String = ""
    Private _schemeName As String = ""
    Private _agCode As String = ""
    Private _agentName As String = ""
    ''' <summary>
    ''' The defaults describe the first of eleven instalments, paid in "Cash", with row status
    ''' "Valid". They are starting values only.
    ''' </summary>
    Private _nextInstallmentNo As Integer = 1
    Private _totalInstallments As Integer = 11
    Private _emiAmount As Decimal = 0D
    Private _fineAmount As Decimal = 0D
    Private _paymentMode As String = "Cash"
    Private _remarks As String = ""
    Private _status As String = "Valid"

    ''' <summary>
    ''' Nothing in this class assigns SlNo, so a caller filling a list must set it for each row.
    ''' </summary>
    Public Property SlNo As Integer
        Get
            Return _slNo
        End Get
        Set(value As Integer)
            _slNo = value
            OnPropertyChanged("SlNo")
        End Set
    End Property

    Public Property SchNo As String
        Get
            Return _schNo
        End Get
        Set(value As String)
            _schNo = value
            OnPropertyChanged("SchNo")
        End Set
    End Property

    Public Property ChitNo As String
        Get
            Return _chitNo
        End Get
        Set(value As String)
            _chitNo = value
            OnPropertyChanged("ChitNo")
        End Set
    End Property

    Public Property EgCode As String
        Get
            Return _egCode
        End Get
        Set(value As String)
            _egCode = value
            OnPropertyChanged("EgCode")
        End Set
    End Property

    Public Property CustomerName As String
        Get
            Return _customerName
        End Get
        Set(value As String)
            _customerName = value
            OnPropertyChanged("CustomerName")
        End Set
    End Property

    Public Property MobileNumber As String
        Get
            Return _mobileNumber
        End Get
        Set(value As String)
            _mobileNumber = value
            OnPropertyChanged("MobileNumber")
        End Set
    End Property

    Public Property SchemeName As String
        Get
            Return _schemeName
        End Get
        Set(value As String)
            _schemeName = value
            OnPropertyChanged("SchemeName")
        End Set
    End Property

    Public Property AgCode As String
        Get
            Return _agCode
        End Get
        Set(value As String)
            _agCode = value
            OnPropertyChanged("AgCode")
        End Set
    End Property

    Public Property AgentName As String
        Get
            Return _agentName
        End Get
        Set(value As String)
            _agentName = value
            OnPropertyChanged("AgentName")
        End Set
    End Property

    ''' <summary>
    ''' Stored without bounds checks; a value above TotalInstallments is accepted as it is.
    ''' </summary>
    Public Property NextInstallmentNo As Integer
        Get
            Return _nextInstallmentNo
        End Get
        Set(value As Integer)
            _nextInstallmentNo = value
            OnPropertyChanged("NextInstallmentNo")
        End Set
    End Property

    Public Property TotalInstallments As Integer
        Get
            Return _totalInstallments
        End Get
        Set(value As Integer)
            _totalInstallments = value
            OnPropertyChanged("TotalInstallments")
        End Set
    End Property

    Public Property EmiAmount As Decimal
        Get
            Return _emiAmount
        End Get
        Set(value As Decimal)
            _emiAmount = value
            OnPropertyChanged("EmiAmount")
            ' TotalPayAmount has no backing field or setter, so both amounts that feed it must
            ' raise its name; this line covers EMI changes.
            OnPropertyChanged("TotalPayAmount")
        End Set
    End Property

    Public Property FineAmount As Decimal
        Get
            Return _fineAmount
        End Get
        Set(value As Decimal)
            _fineAmount = value
            OnPropertyChanged("FineAmount")
            ' This does the same for the fine, so a bound total refreshes when either part
            ' changes.
            OnPropertyChanged("TotalPayAmount")
        End Set
    End Property

    ''' <summary>
    ''' The sum is recomputed on every read, e.g. EmiAmount 1000 and FineAmount 50 give 1050; with
    ''' no fine it equals the EMI. The arithmetic is Decimal, so no binary rounding enters the
    ''' total.
    ''' </summary>
    Public ReadOnly Property TotalPayAmount As Decimal
        Get
            Return EmiAmount + FineAmount
        End Get
    End Property

    Public Property PaymentMode As String
        Get
            Return _paymentMode
        End Get
        Set(value As String)
            _paymentMode = value
            OnPropertyChanged("PaymentMode")
        End Set
    End Property

    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            _remarks = value
            OnPropertyChanged("Remarks")
        End Set
    End Property

    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            _status = value
            OnPropertyChanged("Status")
        End Set
    End Property

End Class

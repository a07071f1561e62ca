''' <summary>
''' Holds one customer's enrolment in a scheme as a bindable record: identity codes, contact and
''' nominee details, the instalment plan, running payment totals, dates, agent and branch. Every
''' setter stores the value and then calls OnPropertyChanged with the property's own name, without
''' comparing against the old value, so assigning the same value still raises a notification. The
''' only derived member is InstallmentProgress, which is rebuilt on each read and announced by the
''' two setters it depends on. Nothing here checks that the counts, amounts or dates agree with one
''' another.
''' </summary>
Public Class SchemeClientCartModel
    Inherits ViewModelBase

    Private _cartId As Integer
    ''' <summary>
    ''' String fields start as empty strings rather than Nothing, so a new cart can be bound or
    ''' concatenated without null checks. The setters pass Nothing through unchanged, so this holds
    ''' only until a caller assigns it.
    ''' </summary>
    Private _schNo As String = ""
    Private _chitNo As String = ""
    Private _egCode As String = ""
    Private _customerName As String = ""
    Private _mobileNumber As String = ""
    Private _schemeName As String = ""
    Private _monthlyEmi As Decimal = 0D
    ''' <summary>
    ''' The defaults describe an eleven-instalment plan with nothing yet paid. They are starting
    ''' values only and are not read from any scheme definition.
    ''' </summary>
    Private _totalInstallments As Integer = 11
    Private _paidInstallments As Integer = 0
    Private _totalPaidAmount As Decimal = 0D
    Private _goldWeightAccumulated As Decimal = 0D
    Private _joinDate As Date = Date.Today
    ''' <summary>
    ''' Both dates are computed once, when the object is created. MaturityDate is eleven calendar
    ''' months after the creation day, not after JoinDate, and later changes to JoinDate or
    ''' TotalInstallments do not move it. AddMonths clamps to the month end, so a start on the 31st
    ''' lands on the last day of a shorter target month.
    ''' </summary>
    Private _maturityDate As Date = Date.Today.AddMonths(11)
    Private _agCode As String = ""
    Private _agentName As String = ""
    Private _nomineeName As String = ""
    Private _nomineeRelation As String = ""
    Private _nomineeMobile As String = ""
    ''' <summary>
    ''' A new cart starts as "Active"; the setter accepts any string.
    ''' </summary>
    Private _status As String = "Active"
    Private _branch As String = ""
    Private _location As String = ""
    Private _createdBy As String = ""

    Public Property CartId As Integer
        Get
            Return _cartId
        End Get
        Set(value As Integer)
            _cartId = value
            OnPropertyChanged("CartId")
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

    Public Property MonthlyEmi As Decimal
        Get
            Return _monthlyEmi
        End Get
        Set(value As Decimal)
            _monthlyEmi = value
            OnPropertyChanged("MonthlyEmi")
        End Set
    End Property

    Public Property TotalInstallments As Integer
        Get
            Return _totalInstallments
        End Get
        Set(value As Integer)
            _totalInstallments = value
            OnPropertyChanged("TotalInstallments")
            ' InstallmentProgress has no setter of its own, so every input it reads must raise its
            ' name; this line covers changes to the total.
            OnPropertyChanged("InstallmentProgress")
        End Set
    End Property

    Public Property PaidInstallments As Integer
        Get
            Return _paidInstallments
        End Get
        Set(value As Integer)
            _paidInstallments = value
            OnPropertyChanged("PaidInstallments")
            ' This does the same for the paid count. Without it, a bound "3 / 11" label would stay
            ' stale after a payment is recorded.
            OnPropertyChanged("InstallmentProgress")
        End Set
    End Property

    ''' <summary>
    ''' Rebuilt on every read by joining the two counts, e.g. PaidInstallments 3 and
    ''' TotalInstallments 11 give "3 / 11". There is no clamping, so a paid count above the total
    ''' shows as written, e.g. "12 / 11".
    ''' </summary>
    Public ReadOnly Property InstallmentProgress As String
        Get
            Return PaidInstallments & " / " & TotalInstallments
        End Get
    End Property

    ''' <summary>
    ''' Stored as given. Nothing here recomputes it from MonthlyEmi and PaidInstallments, so a
    ''' caller recording a payment must update both this and PaidInstallments.
    ''' </summary>
    Public Property TotalPaidAmount As Decimal
        Get
            Return _totalPaidAmount
        End Get
        Set(value As Decimal)
            _totalPaidAmount = value
            OnPropertyChanged("TotalPaidAmount")
        End Set
    End Property

    ''' <summary>
    ''' Also a plain stored total, with no link here to the amounts paid.
    ''' </summary>
    Public Property GoldWeightAccumulated As Decimal
        Get
            Return _goldWeightAccumulated
        End Get
        Set(value As Decimal)
            _goldWeightAccumulated = value
            OnPropertyChanged("GoldWeightAccumulated")
        End Set
    End Property

    Public Property JoinDate As Date
        Get
            Return _joinDate
        End Get
        Set(value As Date)
            _joinDate = value
            OnPropertyChanged("JoinDate")
        End Set
    End Property

    Public Property MaturityDate As Date
        Get
            Return _maturityDate
        End Get
        Set(value As Date)
            _maturityDate = value
            OnPropertyChanged("MaturityDate")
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

    Public Property NomineeName As String
        Get
            Return _nomineeName
        End Get
        Set(value As String)
            _nomineeName = value
            OnPropertyChanged("NomineeName")
        End Set
    End Property

    Public Property NomineeRelation As String
        Get
            Return _nomineeRelation
        End Get
        Set(value As String)
            _nomineeRelation = value
            OnPropertyChanged("NomineeRelation")
        End Set
    End Property

    Public Property NomineeMobile As String
        Get
            Return _nomineeMobile
        End Get
        Set(value As String)
            _nomineeMobile = value
            OnPropertyChanged("NomineeMobile")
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

    Public Property Branch As String
        Get
            Return _branch
        End Get
        Set(value As String)
            _branch = value
            OnPropertyChanged("Branch")
        End Set
    End Property

    Public Property Location As String
        Get
            Return _location
        End Get
        Set(value As String)
            _location = value
            OnPropertyChanged("Location")
        End Set
    End Property

    Public Property CreatedBy As String
        Get
            Return _createdBy
        End Get
        Set(value As String)
            _createdBy = value
            OnPropertyChanged("CreatedBy")
        End Set
    End Property

End Class

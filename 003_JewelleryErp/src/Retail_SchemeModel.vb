''' <summary>
''' Holds one scheme instalment payment as a flat set of read-write properties, each backed by a
''' private field with a default value. Every setter stores the value and then calls
''' OnPropertyChanged from ViewModelBase, passing the property name as a literal string, so renaming
''' a property means changing that string too. Setters do no validation and no equality check:
''' Nothing, negative amounts or an unchanged value are all stored and still reported. No property
''' is computed from another, so GoldWeight is not worked out from EmiAmount and GoldRate, and
''' callers must set all three.
''' </summary>
Public Class Retail_SchemeModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Has no initializer, so a new record starts with PaymentId 0.
    ''' </summary>
    Private _PaymentId As Integer
    ''' <summary>
    ''' String fields start as "" so bindings see empty text rather than Nothing, until a caller
    ''' assigns Nothing through a setter.
    ''' </summary>
    Private _ReceiptNo As String = ""
    Private _SchNo As String = ""
    Private _EgCode As String = ""
    Private _CustomerName As String = ""
    ''' <summary>
    ''' A new record counts as the first instalment until set. It is an Integer here, while
    ''' SchemeTrialRowModel keeps its instalment number as the string "1".
    ''' </summary>
    Private _InstallmentNo As Integer = 1
    ''' <summary>
    ''' EmiAmount, GoldRate and GoldWeight all start at 0 and are not tied to each other by any code
    ''' here.
    ''' </summary>
    Private _EmiAmount As Decimal = 0
    Private _GoldRate As Decimal = 0
    Private _GoldWeight As Decimal = 0
    ''' <summary>
    ''' Defaults to "Cash" in this casing, whereas SchemeTrialRowModel and
    ''' Retail_SchemeTrialFileManager use "CASH", so matching the two needs a case-insensitive
    ''' comparison.
    ''' </summary>
    Private _PaymentMode As String = "Cash"
    Private _PaymentDetails As String = ""
    Private _TransactionId As String = ""
    ''' <summary>
    ''' Date.Today is read when the object is constructed, so the time part is midnight and an
    ''' object built before midnight keeps the earlier day.
    ''' </summary>
    Private _PaymentDate As Date = Date.Today
    Private _AgCode As String = ""
    Private _AgentName As String = ""
    Private _Remarks As String = ""
    Private _Branch As String = ""
    Private _Location As String = ""
    Private _CollectedBy As String = ""

    Public Property PaymentId As Integer
        Get
            Return _PaymentId
        End Get
        Set(value As Integer)
            _PaymentId = value
            OnPropertyChanged("PaymentId")
        End Set
    End Property

    Public Property ReceiptNo As String
        Get
            Return _ReceiptNo
        End Get
        Set(value As String)
            _ReceiptNo = value
            OnPropertyChanged("ReceiptNo")
        End Set
    End Property

    Public Property SchNo As String
        Get
            Return _SchNo
        End Get
        Set(value As String)
            _SchNo = value
            OnPropertyChanged("SchNo")
        End Set
    End Property

    Public Property EgCode As String
        Get
            Return _EgCode
        End Get
        Set(value As String)
            _EgCode = value
            OnPropertyChanged("EgCode")
        End Set
    End Property

    Public Property CustomerName As String
        Get
            Return _CustomerName
        End Get
        Set(value As String)
            _CustomerName = value
            OnPropertyChanged("CustomerName")
        End Set
    End Property

    Public Property InstallmentNo As Integer
        Get
            Return _InstallmentNo
        End Get
        Set(value As Integer)
            _InstallmentNo = value
            OnPropertyChanged("InstallmentNo")
        End Set
    End Property

    Public Property EmiAmount As Decimal
        Get
            Return _EmiAmount
        End Get
        Set(value As Decimal)
            _EmiAmount = value
            OnPropertyChanged("EmiAmount")
        End Set
    End Property

    Public Property GoldRate As Decimal
        Get
            Return _GoldRate
        End Get
        Set(value As Decimal)
            _GoldRate = value
            OnPropertyChanged("GoldRate")
        End Set
    End Property

    Public Property GoldWeight As Decimal
        Get
            Return _GoldWeight
        End Get
        Set(value As Decimal)
            _GoldWeight = value
            OnPropertyChanged("GoldWeight")
        End Set
    End Property

    Public Property PaymentMode As String
        Get
            Return _PaymentMode
        End Get
        Set(value As String)
            _PaymentMode = value
            OnPropertyChanged("PaymentMode")
        End Set
    End Property

    Public Property PaymentDetails As String
        Get
            Return _PaymentDetails
        End Get
        Set(value As String)
            _PaymentDetails = value
            OnPropertyChanged("PaymentDetails")
        End Set
    End Property

    Public Property TransactionId As String
        Get
            Return _TransactionId
        End Get
        Set(value As String)
            _TransactionId = value
            OnPropertyChanged("TransactionId")
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps whatever time part the caller supplies, unlike the midnight default.
    ''' </summary>
    Public Property PaymentDate As Date
        Get
            Return _PaymentDate
        End Get
        Set(value As Date)
            _PaymentDate = value
            OnPropertyChanged("PaymentDate")
        End Set
    End Property

    Public Property AgCode As String
        Get
            Return _AgCode
        End Get
        Set(value As String)
            _AgCode = value
            OnPropertyChanged("AgCode")
        End Set
    End Property

    Public Property AgentName As String
        Get
            Return _AgentName
        End Get
        Set(value As String)
            _AgentName = value
            OnPropertyChanged("AgentName")
        End Set
    End Property

    Public Property Remarks As String
        Get
            Return _Remarks
        End Get
        Set(value As String)
            _Remarks = value
            OnPropertyChanged("Remarks")
        End Set
    End Property

    Public Property Branch As String
        Get
            Return _Branch
        End Get
        Set(value As String)
            _Branch = value
            OnPropertyChanged("Branch")
        End Set
    End Property

    Public Property Location As String
        Get
            Return _Location
        End Get
        Set(value As String)
            _Location = value
            OnPropertyChanged("Location")
        End Set
    End Property

    Public Property CollectedBy As String
        Get
            Return _CollectedBy
        End Get
        Set(value As String)
            _CollectedBy = value
            OnPropertyChanged("CollectedBy")
        End Set
    End Property

End Class

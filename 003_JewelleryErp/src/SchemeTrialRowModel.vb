''' <summary>
''' Holds one editable row of a scheme trial batch, the unit that Retail_SchemeTrialFileManager
''' saves and reloads. Unlike Retail_SchemeModel, its setters only store the value and never call
''' OnPropertyChanged, so setting a property raises no change notification from this class. Its
''' defaults match what LoadFromTemp substitutes for missing columns: empty strings, InstNo "1",
''' PaymentMode "CASH" and zero amounts.
''' </summary>
Public Class SchemeTrialRowModel
    Inherits ViewModelBase

    ''' <summary>
    ''' SaveToTemp ignores this value and renumbers rows 1, 2, 3 in list order. LoadFromTemp
    ''' restores the stored number, or the row's position when none is stored.
    ''' </summary>
    Private _Sl As Integer
    Private _Name As String = ""
    Private _Schno As String = ""
    Private _Chitno As String = ""
    Private _EgCode As String = ""
    ''' <summary>
    ''' Separate from IsNewJoin; SaveToTemp writes only IsNewJoin.
    ''' </summary>
    Private _IsFreshEntry As Boolean = False
    ''' <summary>
    ''' Kept as text. SaveToTemp substitutes "1" only for Nothing, so an empty string is saved
    ''' unchanged.
    ''' </summary>
    Private _InstNo As String = "1"
    ''' <summary>
    ''' LoadFromTempFile sums this across rows into TotalAmount.
    ''' </summary>
    Private _Emi As Decimal = 0
    ''' <summary>
    ''' Saved as 1 or 0 and read back with Convert.ToBoolean, which turns any non-zero number into
    ''' True.
    ''' </summary>
    Private _IsNewJoin As Boolean = False
    Private _Mobile As String = ""
    Private _SchemeName As String = ""
    Private _PaymentMode As String = "CASH"
    Private _PaymentDetails As String = ""
    Private _TransactionId As String = ""
    ''' <summary>
    ''' On save, a non-empty smanCode passed to SaveToTemp overrides this value. On load it comes
    ''' from the Sman column, or from AgentName when Sman is missing or null.
    ''' </summary>
    Private _Sman As String = ""
    Private _AgCm As Decimal = 0
    Private _Balance As Decimal = 0

    Public Property Sl As Integer
        Get
            Return _Sl
        End Get
        Set(value As Integer)
            _Sl = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public Property Schno As String
        Get
            Return _Schno
        End Get
        Set(value As String)
            _Schno = value
        End Set
    End Property

    Public Property Chitno As String
        Get
            Return _Chitno
        End Get
        Set(value As String)
            _Chitno = value
        End Set
    End Property

    Public Property EgCode As String
        Get
            Return _EgCode
        End Get
        Set(value As String)
            _EgCode = value
        End Set
    End Property

    Public Property IsFreshEntry As Boolean
        Get
            Return _IsFreshEntry
        End Get
        Set(value As Boolean)
            _IsFreshEntry = value
        End Set
    End Property

    Public Property InstNo As String
        Get
            Return _InstNo
        End Get
        Set(value As String)
            _InstNo = value
        End Set
    End Property

    Public Property Emi As Decimal
        Get
            Return _Emi
        End Get
        Set(value As Decimal)
            _Emi = value
        End Set
    End Property

    Public Property IsNewJoin As Boolean
        Get
            Return _IsNewJoin
        End Get
        Set(value As Boolean)
            _IsNewJoin = value
        End Set
    End Property

    Public Property Mobile As String
        Get
            Return _Mobile
        End Get
        Set(value As String)
            _Mobile = value
        End Set
    End Property

    Public Property SchemeName As String
        Get
            Return _SchemeName
        End Get
        Set(value As String)
            _SchemeName = value
        End Set
    End Property

    Public Property PaymentMode As String
        Get
            Return _PaymentMode
        End Get
        Set(value As String)
            _PaymentMode = value
        End Set
    End Property

    Public Property PaymentDetails As String
        Get
            Return _PaymentDetails
        End Get
        Set(value As String)
            _PaymentDetails = value
        End Set
    End Property

    Public Property TransactionId As String
        Get
            Return _TransactionId
        End Get
        Set(value As String)
            _TransactionId = value
        End Set
    End Property

    Public Property Sman As String
        Get
            Return _Sman
        End Get
        Set(value As String)
            _Sman = value
        End Set
    End Property

    Public Property AgCm As Decimal
        Get
            Return _AgCm
        End Get
        Set(value As Decimal)
            _AgCm = value
        End Set
    End Property

    Public Property Balance As Decimal
        Get
            Return _Balance
        End Get
        Set(value As Decimal)
            _Balance = value
        End Set
    End Property

End Class

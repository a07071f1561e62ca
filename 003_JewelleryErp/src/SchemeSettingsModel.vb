''' <summary>
''' Holds one scheme's settings as a bindable record: name and type, duration, EMI limits and
''' variation, instalment caps, bonus, fine, grace period, gold-rate benefit type, active flag and
''' branch-related codes. Unlike SchemeDefinitionModel, every setter writes the field and raises its
''' notification unconditionally, with no SetProperty check, and no property is derived from
''' another. The text setters for FixEmi, Prefix, BraMode and BraAct trim and upper-case their input
''' and supply their own fallback for Nothing. ToString yields the scheme name, so any display that
''' falls back to ToString shows the name.
''' </summary>
Public Class SchemeSettingsModel
    Inherits ViewModelBase

    Private _schemeId As Integer
    Private _schemeName As String = ""
    ''' <summary>
    ''' The defaults describe an eleven-month "Monthly EMI" scheme with EMI from 500 to 100000 and
    ''' FixEmi "YES". They also set one bonus month, no fine, five grace days and the scheme as
    ''' active.
    ''' </summary>
    Private _schemeType As String = "Monthly EMI"
    Private _durationMonths As Integer = 11
    Private _minEmiAmount As Decimal = 500D
    Private _maxEmiAmount As Decimal = 100000D
    Private _emiVar As Decimal = 100D
    Private _fixEmi As String = "YES"
    Private _maxInsts As Integer = 0
    Private _maxMntlyInsts As Integer = 0
    ''' <summary>
    ''' Stored independently of FixEmi. Nothing here keeps this Boolean in agreement with the
    ''' "YES"/"NO" text.
    ''' </summary>
    Private _emiVariationAllowed As Boolean = False
    Private _bonusMonths As Integer = 1
    Private _bonusAmount As Decimal = 0D
    Private _finePerDay As Decimal = 0D
    Private _gracePeriodDays As Integer = 5
    Private _goldRateBenefitType As String = "Booking Day Rate"
    Private _isActive As Boolean = True

    Public Property SchemeId As Integer
        Get
            Return _schemeId
        End Get
        Set(value As Integer)
            _schemeId = value
            OnPropertyChanged("SchemeId")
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

    Public Property SchemeType As String
        Get
            Return _schemeType
        End Get
        Set(value As String)
            _schemeType = value
            OnPropertyChanged("SchemeType")
        End Set
    End Property

    Public Property DurationMonths As Integer
        Get
            Return _durationMonths
        End Get
        Set(value As Integer)
            _durationMonths = value
            OnPropertyChanged("DurationMonths")
        End Set
    End Property

    Public Property MinEmiAmount As Decimal
        Get
            Return _minEmiAmount
        End Get
        Set(value As Decimal)
            _minEmiAmount = value
            OnPropertyChanged("MinEmiAmount")
        End Set
    End Property

    Public Property MaxEmiAmount As Decimal
        Get
            Return _maxEmiAmount
        End Get
        Set(value As Decimal)
            _maxEmiAmount = value
            OnPropertyChanged("MaxEmiAmount")
        End Set
    End Property

    Public Property EmiVar As Decimal
        Get
            Return _emiVar
        End Get
        Set(value As Decimal)
            _emiVar = value
            OnPropertyChanged("EmiVar")
        End Set
    End Property

    Public Property FixEmi As String
        Get
            Return _fixEmi
        End Get
        Set(value As String)
            ' Nothing becomes "YES"; any other input is trimmed and upper-cased, so " no " is
            ' stored as "NO". An empty or blank string is stored as "" rather than falling back to
            ' "YES".
            _fixEmi = If(value, "YES").Trim().ToUpper()
            OnPropertyChanged("FixEmi")
        End Set
    End Property

    Public Property MaxInsts As Integer
        Get
            Return _maxInsts
        End Get
        Set(value As Integer)
            _maxInsts = value
            OnPropertyChanged("MaxInsts")
        End Set
    End Property

    Public Property MaxMntlyInsts As Integer
        Get
            Return _maxMntlyInsts
        End Get
        Set(value As Integer)
            _maxMntlyInsts = value
            OnPropertyChanged("MaxMntlyInsts")
        End Set
    End Property

    Public Property EmiVariationAllowed As Boolean
        Get
            Return _emiVariationAllowed
        End Get
        Set(value As Boolean)
            _emiVariationAllowed = value
            OnPropertyChanged("EmiVariationAllowed")
        End Set
    End Property

    Public Property BonusMonths As Integer
        Get
            Return _bonusMonths
        End Get
        Set(value As Integer)
            _bonusMonths = value
            OnPropertyChanged("BonusMonths")
        End Set
    End Property

    Public Property BonusAmount As Decimal
        Get
            Return _bonusAmount
        End Get
        Set(value As Decimal)
            _bonusAmount = value
            OnPropertyChanged("BonusAmount")
        End Set
    End Property

    Public Property FinePerDay As Decimal
        Get
            Return _finePerDay
        End Get
        Set(value As Decimal)
            _finePerDay = value
            OnPropertyChanged("FinePerDay")
        End Set
    End Property

    Public Property GracePeriodDays As Integer
        Get
            Return _gracePeriodDays
        End Get
        Set(value As Integer)
            _gracePeriodDays = value
            OnPropertyChanged("GracePeriodDays")
        End Set
    End Property

    Public Property GoldRateBenefitType As String
        Get
            Return _goldRateBenefitType
        End Get
        Set(value As String)
            _goldRateBenefitType = value
            OnPropertyChanged("GoldRateBenefitType")
        End Set
    End Property

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            _isActive = value
            OnPropertyChanged("IsActive")
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Returns SchemeName as it is, so an unnamed scheme shows as an empty string.
        Return SchemeName
    End Function

    ''' <summary>
    ''' These branch and prefix fields share names and defaults with SchemeDefinitionModel. Here,
    ''' though, the text setters trim, upper-case and supply a fallback for Nothing, which that
    ''' class does only for Prefix and without trimming.
    ''' </summary>
    Private _prefix As String = ""
    Public Property Prefix As String
        Get
            Return _prefix
        End Get
        Set(value As String)
            ' Nothing becomes an empty string; anything else is trimmed and upper-cased, e.g. " ab
            ' " gives "AB".
            _prefix = If((value IsNot Nothing), value.Trim().ToUpper(), "")
            OnPropertyChanged("Prefix")
        End Set
    End Property

    Private _braMode As String = "YES"
    Public Property BraMode As String
        Get
            Return _braMode
        End Get
        Set(value As String)
            ' Nothing falls back to the default "YES", while an empty or blank string becomes "".
            ' The two inputs are therefore not treated alike.
            _braMode = If((value IsNot Nothing), value.Trim().ToUpper(), "YES")
            OnPropertyChanged("BraMode")
        End Set
    End Property

    Private _braAct As String = "NO"
    Public Property BraAct As String
        Get
            Return _braAct
        End Get
        Set(value As String)
            ' The same rule applies here, with "NO" as the fallback to match the field's default.
            _braAct = If((value IsNot Nothing), value.Trim().ToUpper(), "NO")
            OnPropertyChanged("BraAct")
        End Set
    End Property

    ''' <summary>
    ''' Plain integers that start at zero and are stored without range checks.
    ''' </summary>
    Private _braScr As Integer = 0
    Public Property BraScr As Integer
        Get
            Return _braScr
        End Get
        Set(value As Integer)
            _braScr = value
            OnPropertyChanged("BraScr")
        End Set
    End Property

    Private _braFro As Integer = 0
    Public Property BraFro As Integer
        Get
            Return _braFro
        End Get
        Set(value As Integer)
            _braFro = value
            OnPropertyChanged("BraFro")
        End Set
    End Property

End Class

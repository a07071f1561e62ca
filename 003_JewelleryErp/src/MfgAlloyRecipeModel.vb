''' <summary>
''' Holds one component line of an alloy recipe: a named component with its ratio and purity, scoped
''' by a target colour and carat, plus the register it is tied to and an active flag. All stored
''' values are plain fields with defaults. CalculatedWeight is kept apart as a working value that is
''' not persisted, and it is the only setter here that goes through the base class's SetProperty.
''' </summary>
Public Class MfgAlloyRecipeModel
    Inherits ViewModelBase

#Region " Properties "

    Private _RecipeId As Integer
    Public Property RecipeId() As Integer
        Get
            Return _RecipeId
        End Get
        Set(ByVal value As Integer)
            _RecipeId = value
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

    ''' <summary>
    ''' Carat is held as text with the default "ALL", so it can hold a non-numeric value alongside
    ''' ordinary carat labels.
    ''' </summary>
    Private _TargetCarat As String = "ALL"
    Public Property TargetCarat() As String
        Get
            Return _TargetCarat
        End Get
        Set(ByVal value As String)
            _TargetCarat = value
        End Set
    End Property

    Private _ComponentName As String = ""
    Public Property ComponentName() As String
        Get
            Return _ComponentName
        End Get
        Set(ByVal value As String)
            _ComponentName = value
        End Set
    End Property

    ''' <summary>
    ''' Ratio and purity both start at 0, and nothing in this class checks their range or that the
    ''' ratios of several recipe lines add up to any total.
    ''' </summary>
    Private _ComponentRatioPct As Decimal = 0D
    Public Property ComponentRatioPct() As Decimal
        Get
            Return _ComponentRatioPct
        End Get
        Set(ByVal value As Decimal)
            _ComponentRatioPct = value
        End Set
    End Property

    Private _ComponentPurity As Decimal = 0D
    Public Property ComponentPurity() As Decimal
        Get
            Return _ComponentPurity
        End Get
        Set(ByVal value As Decimal)
            _ComponentPurity = value
        End Set
    End Property

    ''' <summary>
    ''' RegisterId and RegisterName are independent fields with matching defaults; setting one never
    ''' updates the other.
    ''' </summary>
    Private _RegisterId As Integer = 4
    Public Property RegisterId() As Integer
        Get
            Return _RegisterId
        End Get
        Set(ByVal value As Integer)
            _RegisterId = value
        End Set
    End Property

    Private _RegisterName As String = "COPPER REGISTER"
    Public Property RegisterName() As String
        Get
            Return _RegisterName
        End Get
        Set(ByVal value As String)
            _RegisterName = value
        End Set
    End Property

    Private _IsActive As Boolean = True
    Public Property IsActive() As Boolean
        Get
            Return _IsActive
        End Get
        Set(ByVal value As Boolean)
            _IsActive = value
        End Set
    End Property

#End Region

#Region " Calculated (not persisted) "

    Private _calculatedWeight As Decimal = 0D
    Public Property CalculatedWeight() As Decimal
        Get
            Return _calculatedWeight
        End Get
        Set(ByVal value As Decimal)
            ' Unlike every other setter in this class, this one routes through SetProperty instead
            ' of assigning the field directly.
            Me.SetProperty(_calculatedWeight, value, "CalculatedWeight")
        End Set
    End Property

#End Region

End Class

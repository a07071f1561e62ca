' Holds one artisan's master record (identity, contact, skill category, allowed loss percentage,
' active flag, mapped processes and a usage count) as a bindable object on top of ViewModelBase.
' Every setter here assigns its backing field directly and raises no change notification in this
' class. The read-only properties are computed from the stored fields on every read: WorkerId and
' WorkerName mirror ArtisanId and ArtisanName, and DisplayName and StatusText format them for
' display.
Imports BizObjs
Public Class MfgArtisanModel
    Inherits ViewModelBase

    Private _ArtisanId As Integer
    Public Property ArtisanId As Integer
        Get
            Return _ArtisanId
        End Get
        Set(value As Integer)
            _ArtisanId = value
        End Set
    End Property

    Private _ArtisanCode As String = ""
    Public Property ArtisanCode As String
        Get
            Return _ArtisanCode
        End Get
        Set(value As String)
            _ArtisanCode = value
        End Set
    End Property

    Private _ArtisanName As String = ""
    Public Property ArtisanName As String
        Get
            Return _ArtisanName
        End Get
        Set(value As String)
            _ArtisanName = value
        End Set
    End Property

    Private _Mobile As String = ""
    Public Property Mobile As String
        Get
            Return _Mobile
        End Get
        Set(value As String)
            _Mobile = value
        End Set
    End Property

    ''' <summary>
    ''' A new artisan starts in the "ALL" skill category until a caller assigns a narrower one.
    ''' </summary>
    Private _SkillCategory As String = "ALL"
    Public Property SkillCategory As String
        Get
            Return _SkillCategory
        End Get
        Set(value As String)
            _SkillCategory = value
        End Set
    End Property

    ''' <summary>
    ''' The allowed loss defaults to 1.0 percent rather than zero, so an unset record still permits
    ''' some loss.
    ''' </summary>
    Private _AllowedLossPct As Decimal = 1.0D
    Public Property AllowedLossPct As Decimal
        Get
            Return _AllowedLossPct
        End Get
        Set(value As Decimal)
            _AllowedLossPct = value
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

    Private _MappedProcesses As String = ""
    Public Property MappedProcesses As String
        Get
            Return _MappedProcesses
        End Get
        Set(value As String)
            _MappedProcesses = value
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

    ''' <summary>
    ''' WorkerId and WorkerName just return ArtisanId and ArtisanName, so the same object can be
    ''' bound where worker-named members are expected.
    ''' </summary>
    Public ReadOnly Property WorkerId As Integer
        Get
            Return ArtisanId
        End Get
    End Property

    Public ReadOnly Property WorkerName As String
        Get
            Return ArtisanName
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            ' Joins code and name with " - ", for example code "A07" and name "SETTER" give "A07 -
            ' SETTER"; with both left at their "" defaults the result is " - ".
            Return $"{ArtisanCode} - {ArtisanName}"
        End Get
    End Property

    Public ReadOnly Property StatusText As String
        Get
            ' The label is recomputed from IsActive on each read, so it follows the flag without
            ' being stored separately.
            Return If(IsActive, "Active", "Inactive")
        End Get
    End Property
End Class

Partial Public Class CompanyItemModel
    Inherits ViewModelBase
    ''' <summary>
    ''' Each private field backs one public property below, and every setter writes it only through
    ''' SetProperty, the same call whose result the CompanyCode and CompanyName setters test.
    ''' </summary>
    Private _companyId As Integer
    Private _companyCode As String
    Private _companyName As String
    Private _databaseName As String
    Private _isActive As Boolean
    Private _createdAt As String
    Private _sessionsList As String
    Private _currentSessionName As String
    Private _assignedUsersCount As Integer
    ''' <summary>
    ''' Placeholder shown until real permissions arrive. Nothing in this class recomputes it when
    ''' SectionsModel changes.
    ''' </summary>
    Private _sectionsSummary As String = "12 / 12 Active"
    ''' <summary>
    ''' Holds the permissions object by reference; a caller that assigns it must also set
    ''' SectionsSummary itself if the summary text is to match.
    ''' </summary>
    Private _sectionsModel As CompanySectionPermissions

    Public Property CompanyId As Integer
        Get
            Return _companyId
        End Get
        Set(value As Integer)
            SetProperty(_companyId, value, "CompanyId")
        End Set
    End Property

    Public Property CompanyCode As String
        Get
            Return _companyCode
        End Get
        Set(value As String)
            ' DisplayText is built from CompanyCode and CompanyName, so both setters raise its
            ' change, but only when SetProperty reports that the value changed.
            If SetProperty(_companyCode, value, "CompanyCode") Then OnPropertyChanged("DisplayText")
        End Set
    End Property

    Public Property CompanyName As String
        Get
            Return _companyName
        End Get
        Set(value As String)
            If SetProperty(_companyName, value, "CompanyName") Then OnPropertyChanged("DisplayText")
        End Set
    End Property

    Public Property DatabaseName As String
        Get
            Return _databaseName
        End Get
        Set(value As String)
            SetProperty(_databaseName, value, "DatabaseName")
        End Set
    End Property

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            SetProperty(_isActive, value, "IsActive")
        End Set
    End Property

    ''' <summary>
    ''' Kept as text; this class never parses or formats it, so the stored string is exactly what
    ''' the caller supplied.
    ''' </summary>
    Public Property CreatedAt As String
        Get
            Return _createdAt
        End Get
        Set(value As String)
            SetProperty(_createdAt, value, "CreatedAt")
        End Set
    End Property

    ''' <summary>
    ''' SessionsList is a single string, not a collection, and CurrentSessionName is never checked
    ''' against it here.
    ''' </summary>
    Public Property SessionsList As String
        Get
            Return _sessionsList
        End Get
        Set(value As String)
            SetProperty(_sessionsList, value, "SessionsList")
        End Set
    End Property

    Public Property CurrentSessionName As String
        Get
            Return _currentSessionName
        End Get
        Set(value As String)
            SetProperty(_currentSessionName, value, "CurrentSessionName")
        End Set
    End Property

    ''' <summary>
    ''' No range check: zero or a negative count is stored as given.
    ''' </summary>
    Public Property AssignedUsersCount As Integer
        Get
            Return _assignedUsersCount
        End Get
        Set(value As Integer)
            SetProperty(_assignedUsersCount, value, "AssignedUsersCount")
        End Set
    End Property

    Public Property SectionsSummary As String
        Get
            Return _sectionsSummary
        End Get
        Set(value As String)
            SetProperty(_sectionsSummary, value, "SectionsSummary")
        End Set
    End Property

    Public Property SectionsModel As CompanySectionPermissions
        Get
            Return _sectionsModel
        End Get
        Set(value As CompanySectionPermissions)
            ' Notification fires only when the reference is replaced; permission changes made
            ' inside the existing object do not pass through this setter.
            SetProperty(_sectionsModel, value, "SectionsModel")
        End Set
    End Property

    ''' <summary>
    ''' Computed on every read with no backing field, so its value is always current, but bindings
    ''' refresh it only when the CompanyCode or CompanyName setter raises its change.
    ''' </summary>
    Public ReadOnly Property DisplayText As String
        Get
            ' Example: name "Gold House" with code "GH1" gives "Gold House (GH1)". A blank or
            ' whitespace name gives just "GH1".
            If Not String.IsNullOrWhiteSpace(CompanyName) Then Return $"{CompanyName} ({CompanyCode})"
            ' With a name but no code, interpolation turns Nothing into empty text, so "Gold
            ' House" gives "Gold House ()"; with a blank name and no code the result is Nothing.
            Return CompanyCode
        End Get
    End Property

End Class

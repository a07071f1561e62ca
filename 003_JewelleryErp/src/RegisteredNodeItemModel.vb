' Holds one registered device row for binding: identity, activation state, registration and
' last-login values kept as preformatted strings, and three separate strings describing its
' assigned companies. Every setter raises a change notification through SetProperty, and IsActive
' also refreshes the derived StatusText.
Partial Public Class RegisteredNodeItemModel
    Inherits ViewModelBase
    Private _nodeId As Integer
    Private _deviceId As String
    Private _deviceName As String
    Private _isActive As Boolean
    Private _registeredDate As String
    Private _lastLogin As String
    ''' <summary>
    ''' Stored as given; nothing here derives it from LastLogin, so the two can disagree if only one
    ''' is updated.
    ''' </summary>
    Private _daysSinceLastLogin As Integer
    ''' <summary>
    ''' The three assigned-company strings are independent fields; none is computed from another, so
    ''' whoever fills the row must keep them consistent.
    ''' </summary>
    Private _assignedCompaniesList As String
    Private _assignedCompanyNames As String
    Private _assignedCompanyIds As String

    Public Property NodeID As Integer
        Get
            Return _nodeId
        End Get
        Set(value As Integer)
            SetProperty(_nodeId, value, "NodeID")
        End Set
    End Property

    Public Property DeviceID As String
        Get
            Return _deviceId
        End Get
        Set(value As String)
            SetProperty(_deviceId, value, "DeviceID")
        End Set
    End Property

    Public Property DeviceName As String
        Get
            Return _deviceName
        End Get
        Set(value As String)
            SetProperty(_deviceName, value, "DeviceName")
        End Set
    End Property

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            ' StatusText has no backing field, so it is re-announced here, and only when IsActive
            ' actually changes.
            If SetProperty(_isActive, value, "IsActive") Then OnPropertyChanged("StatusText")
        End Set
    End Property

    Public Property RegisteredDate As String
        Get
            Return _registeredDate
        End Get
        Set(value As String)
            SetProperty(_registeredDate, value, "RegisteredDate")
        End Set
    End Property

    Public Property LastLogin As String
        Get
            Return _lastLogin
        End Get
        Set(value As String)
            SetProperty(_lastLogin, value, "LastLogin")
        End Set
    End Property

    Public Property DaysSinceLastLogin As Integer
        Get
            Return _daysSinceLastLogin
        End Get
        Set(value As Integer)
            SetProperty(_daysSinceLastLogin, value, "DaysSinceLastLogin")
        End Set
    End Property

    Public Property AssignedCompaniesList As String
        Get
            Return _assignedCompaniesList
        End Get
        Set(value As String)
            SetProperty(_assignedCompaniesList, value, "AssignedCompaniesList")
        End Set
    End Property

    Public Property AssignedCompanyNames As String
        Get
            Return _assignedCompanyNames
        End Get
        Set(value As String)
            SetProperty(_assignedCompanyNames, value, "AssignedCompanyNames")
        End Set
    End Property

    Public Property AssignedCompanyIds As String
        Get
            Return _assignedCompanyIds
        End Get
        Set(value As String)
            SetProperty(_assignedCompanyIds, value, "AssignedCompanyIds")
        End Set
    End Property

    Public ReadOnly Property StatusText As String
        Get
            ' Only two states exist: every inactive node shares the combined "Blocked / Pending"
            ' label, since no other field here tells them apart, and active nodes show "Active".
            If Not IsActive Then Return "Blocked / Pending"
            Return "Active"
        End Get
    End Property

End Class

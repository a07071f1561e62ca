' Holds one section permission for a user: descriptive text fields, a per-user IsEnabled flag, and
' an IsCompanyAvailable flag that defaults to True. CanUserToggle and AvailabilityBadgeText are
' computed from IsCompanyAvailable and not stored, so its setter raises change notices for both
' whenever SetProperty reports a change. For example, setting it to False makes CanUserToggle
' False and the badge read "Disabled by Company". IsEnabled is independent and is not reset by
' that change.
Partial Public Class UserSectionPermissionItem
    Inherits ViewModelBase

    Public Property Key As String = ""
    Public Property ParentSectionKey As String = ""
    Public Property DisplayName As String = ""
    Public Property Category As String = ""
    Public Property IconKind As String = ""
    Public Property Description As String = ""

    Private _isEnabled As Boolean
    Public Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
        Set(value As Boolean)
            SetProperty(_isEnabled, value, "IsEnabled")
        End Set
    End Property

    Private _isCompanyAvailable As Boolean = True
    Public Property IsCompanyAvailable As Boolean
        Get
            Return _isCompanyAvailable
        End Get
        Set(value As Boolean)
            If SetProperty(_isCompanyAvailable, value, "IsCompanyAvailable") Then
                OnPropertyChanged(NameOf(CanUserToggle))
                OnPropertyChanged(NameOf(AvailabilityBadgeText))
            End If
        End Set
    End Property

    Public ReadOnly Property CanUserToggle As Boolean
        Get
            Return IsCompanyAvailable
        End Get
    End Property

    Public ReadOnly Property AvailabilityBadgeText As String
        Get
            Return If(IsCompanyAvailable, "Active in Company", "Disabled by Company")
        End Get
    End Property
End Class

' Keeps track of which settings page is on screen through CurrentViewModel and changes it only
' through its commands. Each page view model is built on first read and then reused, so switching
' away and back returns to the same instance. The user management and icon viewer commands require
' IsSuperUser. The appearance and general commands go through CheckUserAccess. Both checks read
' the current user's role, name and permission flags from Application.Current.Resources, with
' Application.Current.Properties as a fallback for the role. The constructor wires every command
' before it sets the opening page.
Imports System.Windows

Public Class GeneralSettingsPortalViewModel
    Inherits ViewModelBase

    ' General Settings = Appearance & User settings ONLY
    Private _currentViewModel As Object
    ''' <summary>
    ''' Every command below changes the visible page only by assigning this property, so anything
    ''' that shows the current page should bind here rather than to the page properties directly.
    ''' </summary>
    Public Property CurrentViewModel As Object
        Get
            Return _currentViewModel
        End Get
        Set(value As Object)
            Me.SetProperty(_currentViewModel, value)
        End Set
    End Property

    ' Sub-ViewModels for the 6 tabs
    Private _appearanceSettingsVM As AppearanceSettingsViewModel
    ''' <summary>
    ''' This is created on first access and cached in the field, so any edits made on the page are
    ''' still there when the user comes back to this tab. The other page properties below follow the
    ''' same pattern.
    ''' </summary>
    Public ReadOnly Property AppearanceSettingsVM As AppearanceSettingsViewModel
        Get
            If _appearanceSettingsVM Is Nothing Then
                _appearanceSettingsVM = New AppearanceSettingsViewModel()
            End If
            Return _appearanceSettingsVM
        End Get
    End Property

    Private _posBarcodeSettingsVM As PosBarcodeSettingsViewModel
    Public ReadOnly Property PosBarcodeSettingsVM As PosBarcodeSettingsViewModel
        Get
            If _posBarcodeSettingsVM Is Nothing Then
                _posBarcodeSettingsVM = New PosBarcodeSettingsViewModel()
            End If
            Return _posBarcodeSettingsVM
        End Get
    End Property

    Private _userManagementSettingsVM As UserManagementSettingsViewModel
    Public ReadOnly Property UserManagementSettingsVM As UserManagementSettingsViewModel
        Get
            If _userManagementSettingsVM Is Nothing Then
                _userManagementSettingsVM = New UserManagementSettingsViewModel()
            End If
            Return _userManagementSettingsVM
        End Get
    End Property

    Private _printerSettingsVM As PrinterSettingsViewModel
    Public ReadOnly Property PrinterSettingsVM As PrinterSettingsViewModel
        Get
            If _printerSettingsVM Is Nothing Then
                _printerSettingsVM = New PrinterSettingsViewModel()
            End If
            Return _printerSettingsVM
        End Get
    End Property

    Private _scaleSettingsVM As ScaleSettingsViewModel
    Public ReadOnly Property ScaleSettingsVM As ScaleSettingsViewModel
        Get
            If _scaleSettingsVM Is Nothing Then
                _scaleSettingsVM = New ScaleSettingsViewModel()
            End If
            Return _scaleSettingsVM
        End Get
    End Property

    ' The window's own sections (font, theme, users list, payment devices) bind this one.
    Private _generalSettingsVM As GeneralSettingsViewModel
    Public ReadOnly Property GeneralSettingsVM As GeneralSettingsViewModel
        Get
            If _generalSettingsVM Is Nothing Then
                _generalSettingsVM = New GeneralSettingsViewModel()
            End If
            Return _generalSettingsVM
        End Get
    End Property

    Private _iconViewerVM As IconViewerViewModel
    Public ReadOnly Property IconViewerVM As IconViewerViewModel
        Get
            If _iconViewerVM Is Nothing Then
                _iconViewerVM = New IconViewerViewModel()
            End If
            Return _iconViewerVM
        End Get
    End Property

    ' Commands needed for the 6 tabs
    Public Property ShowAppearanceSettingsCommand As RelayCommand
    Public Property ShowPosBarcodeSettingsCommand As RelayCommand
    Public Property ShowUserManagementCommand As RelayCommand
    Public Property ShowPrintersCommand As RelayCommand
    Public Property ShowScaleSettingsCommand As RelayCommand

    ' Super User only - controls visibility of User Management and Icon Pack Viewer
    Public Property ShowIconViewerCommand As RelayCommand
    ''' <summary>
    ''' This is recomputed on every read, so a role change in application resources is picked up on
    ''' the next command. The role comes from Resources("CurrentUserRole"), falling back to
    ''' Properties("UserRole") when that is null or blank. TryCast turns non-string values into
    ''' Nothing. It returns True for SUPER, SUPER_ADMIN or "SUPER ADMIN" in any letter case, or for
    ''' the user name "Super". For example, role "super_admin" gives True, and role Nothing with
    ''' user name "SUPER" also gives True.
    ''' </summary>
    Public ReadOnly Property IsSuperUser As Boolean
        Get
            Dim currentRole = TryCast(Application.Current.Resources("CurrentUserRole"), String)
            If String.IsNullOrWhiteSpace(currentRole) Then
                currentRole = TryCast(Application.Current.Properties("UserRole"), String)
            End If
            Dim currentUserName = TryCast(Application.Current.Resources("CurrentUserName"), String)
            Return String.Equals(currentRole, "SUPER", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(currentRole, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(currentRole, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(currentUserName, "Super", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
    Public Property ShowGeneralSettingsCommand As RelayCommand
    Public Sub New()
        MyBase.New()

        ' --- Initialize the Sub-Page Commands ---
        ' Only user-added permission checks are enforced here.
        ' Appearance/General Settings remain open by default.
        ShowAppearanceSettingsCommand = New RelayCommand(Sub()
                                                             ' If access is denied, CheckUserAccess has already
                                                             ' shown the message, and the current page stays as
                                                             ' it was.
                                                             If CheckUserAccess("CanAccessGeneralSettings", "General Settings") Then
                                                                 CurrentViewModel = AppearanceSettingsVM
                                                             End If
                                                         End Sub, Nothing)
        ' The POS barcode, printer and scale pages have no permission check, so any user who can
        ' open this portal can switch to them.
        ShowPosBarcodeSettingsCommand = New RelayCommand(Sub()
                                                             CurrentViewModel = PosBarcodeSettingsVM
                                                         End Sub, Nothing)
        ShowUserManagementCommand = New RelayCommand(Sub()
                                                         ' When the check fails, the message is shown and the
                                                         ' handler returns before the assignment, so the
                                                         ' previously shown page remains.
                                                         If Not IsSuperUser Then
                                                             CustomMessageBox.ShowBox("Access Denied: Only Super User accounts can access User Management.", MsgBoxStyle.Exclamation, "Permission Error", Nothing)
                                                             Return
                                                         End If
                                                         CurrentViewModel = UserManagementSettingsVM
                                                     End Sub, Nothing)
        ShowPrintersCommand = New RelayCommand(Sub()
                                                   CurrentViewModel = PrinterSettingsVM
                                               End Sub, Nothing)
        ShowScaleSettingsCommand = New RelayCommand(Sub()
                                                        CurrentViewModel = ScaleSettingsVM
                                                    End Sub, Nothing)
        ShowIconViewerCommand = New RelayCommand(Sub()
                                                     If Not IsSuperUser Then
                                                         CustomMessageBox.ShowBox("Access Denied: Icon Pack Viewer is restricted to Super Users.", MsgBoxStyle.Exclamation, "Permission Error", Nothing)
                                                         Return
                                                     End If
                                                     CurrentViewModel = IconViewerVM
                                                 End Sub, Nothing)
        ShowGeneralSettingsCommand = New RelayCommand(Sub()
                                                          ' This uses the same permission key and the same
                                                          ' target page as the appearance command, so both
                                                          ' buttons lead to the appearance page.
                                                          If CheckUserAccess("CanAccessGeneralSettings", "General Settings") Then
                                                              CurrentViewModel = AppearanceSettingsVM
                                                          End If
                                                      End Sub, Nothing)

        ' Set the default opening page
        CurrentViewModel = AppearanceSettingsVM
    End Sub

    ''' <summary>
    ''' A SUPER role, in any letter case, skips all checks. Only the CurrentUserRole resource is
    ''' looked at here, with no fallback and none of the other super-user spellings that IsSuperUser
    ''' accepts. Otherwise access is refused only when the key exists and converts to False. A
    ''' stored False or "False", or a Nothing value, gives a message and False. If the key is
    ''' absent, the result is True. A stored string other than True or False makes Convert.ToBoolean
    ''' throw a FormatException.
    ''' </summary>
    Private Function CheckUserAccess(permissionKey As String, sectionTitle As String) As Boolean
        Dim role = TryCast(Application.Current.Resources("CurrentUserRole"), String)
        If String.Equals(role, "SUPER", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        ' Only block if user HAS a permission AND it's explicitly set to False (user-added)
        If Application.Current.Resources.Contains(permissionKey) AndAlso
           Not Convert.ToBoolean(Application.Current.Resources(permissionKey)) Then
            CustomMessageBox.ShowBox($"Access Denied: You do not have permission to access the '{sectionTitle}' section.", MsgBoxStyle.Exclamation, "Permission Error", Nothing)
            Return False
        End If

        ' If no permission data (original/default user) → allow access
        Return True
    End Function

End Class

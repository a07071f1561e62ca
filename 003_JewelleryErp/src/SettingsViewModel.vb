' Hosts a settings screen in which one child view model per section is built lazily, one command
' per section opens it, and the shown section is whichever object CurrentViewModel holds. The role
' checks read the current user's role and name from application resources, falling back to
' application properties, and they gate the user management, general and appearance sections.
' Leaving the scale section stops its testing before the new section is stored. The constructor
' wires every command and then opens the branches section as the starting view.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows

Partial Public Class SettingsViewModel
    Inherits ViewModelBase

    ' ── SUPER USER accessor — checks multiple sources so it's robust ──
    Public ReadOnly Property IsSuperUser() As Boolean
        Get
            ' The role comes from the "CurrentUserRole" resource, and the "UserRole" application
            ' property is used only when that resource is missing, not a string, empty or
            ' whitespace. The user name is read only from the resource here, whereas
            ' IsCompanyAdmin also falls back to the "UserName" property.
            Dim role As String = TryCast(Application.Current.Resources("CurrentUserRole"), String)
            If String.IsNullOrWhiteSpace(role) Then
                role = TryCast(Application.Current.Properties("UserRole"), String)
            End If
            Dim userName As String = TryCast(Application.Current.Resources("CurrentUserName"), String)
            ' All comparisons ignore case, so a role of "super admin" matches the third test and a
            ' user named "SUPER" matches the last. When role and name are both Nothing, every
            ' String.Equals call returns False, so the result is False.
            Return String.Equals(role, "SUPER", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(role, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(role, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(userName, "Super", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' This uses the same resource-then-property fallback as IsSuperUser, but it applies the
    ''' fallback to the user name as well. None of the super-user spellings is listed here, so a
    ''' role of "SUPER" alone makes this False.
    ''' </summary>
    Public ReadOnly Property IsCompanyAdmin() As Boolean
        Get
            Dim role As String = TryCast(Application.Current.Resources("CurrentUserRole"), String)
            If String.IsNullOrWhiteSpace(role) Then
                role = TryCast(Application.Current.Properties("UserRole"), String)
            End If

            Dim userName As String = TryCast(Application.Current.Resources("CurrentUserName"), String)
            If String.IsNullOrWhiteSpace(userName) Then
                userName = TryCast(Application.Current.Properties("UserName"), String)
            End If

            ' For example, a role of "Admin" matches the third test, and a user name of "ADMIN"
            ' with no role matches the last one.
            Return String.Equals(role, "COMPANY_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(role, "COMPANY ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(role, "ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(userName, "admin", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Grants user management to super users, to company admins, or to anyone whose
    ''' "CanAccessUserManagement" resource converts to True. The ShowUserManagementCommand handler
    ''' reads this property before it opens that section.
    ''' </summary>
    Public ReadOnly Property CanManageUsers() As Boolean
        Get
            Dim hasPermission As Boolean = False

            ' The Contains check means a missing key leaves the permission False instead of
            ' reading an absent resource. Convert.ToBoolean turns a stored Nothing into False and
            ' parses strings such as "True" or "false", but a string like "yes" throws a
            ' FormatException.
            If Application.Current.Resources.Contains("CanAccessUserManagement") Then
                hasPermission = Convert.ToBoolean(Application.Current.Resources("CanAccessUserManagement"))
            End If

            ' OrElse stops at the first True, so when the user is a super user the company-admin
            ' lookups are not performed.
            Return IsSuperUser OrElse IsCompanyAdmin OrElse hasPermission
        End Get
    End Property

    Private _currentViewModel As ViewModelBase
    ''' <summary>
    ''' Holds the section object that the settings view currently shows, and every Show command
    ''' changes the section only by assigning this property.
    ''' </summary>
    Public Property CurrentViewModel As ViewModelBase
        Get
            Return _currentViewModel
        End Get
        Set(value As ViewModelBase)
            ' Pause scale test when user switches away, if currently scanning
            If _currentViewModel IsNot Nothing AndAlso
               value IsNot _currentViewModel AndAlso
               TypeOf _currentViewModel Is ScaleSettingsViewModel Then
                ' StopTesting runs while the scale view model is still stored as current, before
                ' SetProperty replaces it. The identity test above means that reassigning the same
                ' scale instance does not stop its test.
                DirectCast(_currentViewModel, ScaleSettingsViewModel).StopTesting()
            End If
            SetProperty(_currentViewModel, value, "CurrentViewModel")
        End Set
    End Property

    ''' <summary>
    ''' Each section view model below is created on its first read and then kept in its field.
    ''' Switching back to a section therefore returns the same instance with the state it had when
    ''' the user left it.
    ''' </summary>
    Private _metalsVM As MetalsViewModel
    Public ReadOnly Property MetalsVM() As MetalsViewModel
        Get
            If _metalsVM Is Nothing Then
                _metalsVM = New MetalsViewModel()
            End If
            Return _metalsVM
        End Get
    End Property


    Private _categoriesVM As CategoriesViewModel
    Public ReadOnly Property CategoriesVM() As CategoriesViewModel
        Get
            If _categoriesVM Is Nothing Then
                _categoriesVM = New CategoriesViewModel()
            End If
            Return _categoriesVM
        End Get
    End Property


    Private _itemsVM As ItemsViewModel
    Public ReadOnly Property ItemsVM() As ItemsViewModel
        Get
            If _itemsVM Is Nothing Then
                _itemsVM = New ItemsViewModel()
            End If
            Return _itemsVM
        End Get
    End Property

    Private _makesVM As MakesViewModel
    Public ReadOnly Property MakesVM() As MakesViewModel
        Get
            If _makesVM Is Nothing Then
                _makesVM = New MakesViewModel()
            End If
            Return _makesVM
        End Get
    End Property

    Private _tagsVM As TagsViewModel
    Public ReadOnly Property TagsVM() As TagsViewModel
        Get
            If _tagsVM Is Nothing Then
                _tagsVM = New TagsViewModel()
            End If
            Return _tagsVM
        End Get
    End Property

    Private _masterItemsVM As MasterItemsViewModel
    Public ReadOnly Property MasterItemsVM() As MasterItemsViewModel
        Get
            If _masterItemsVM Is Nothing Then
                _masterItemsVM = New MasterItemsViewModel()
            End If
            Return _masterItemsVM
        End Get
    End Property


    Private _stonesVM As StonesViewModel
    Public ReadOnly Property StonesVM() As StonesViewModel
        Get
            If _stonesVM Is Nothing Then
                _stonesVM = New StonesViewModel()
            End If
            Return _stonesVM
        End Get
    End Property

    Private _advancesVM As AdvancesViewModel
    Public ReadOnly Property AdvancesVM() As AdvancesViewModel
        Get
            If _advancesVM Is Nothing Then
                _advancesVM = New AdvancesViewModel()
            End If
            Return _advancesVM
        End Get
    End Property

    Private _oldGoldRulesVM As OldGoldRulesViewModel
    Public ReadOnly Property OldGoldRulesVM() As OldGoldRulesViewModel
        Get
            If _oldGoldRulesVM Is Nothing Then
                _oldGoldRulesVM = New OldGoldRulesViewModel()
            End If
            Return _oldGoldRulesVM
        End Get
    End Property

    Private _iconViewerVM As IconViewerViewModel
    Public ReadOnly Property IconViewerVM() As IconViewerViewModel
        Get
            If _iconViewerVM Is Nothing Then
                _iconViewerVM = New IconViewerViewModel()
            End If
            Return _iconViewerVM
        End Get
    End Property

    Private _servicesVM As ServicesViewModel
    Public ReadOnly Property ServicesVM() As ServicesViewModel
        Get
            If _servicesVM Is Nothing Then
                _servicesVM = New ServicesViewModel()
            End If
            Return _servicesVM
        End Get
    End Property

    Private _branchesVM As BranchesViewModel
    Public ReadOnly Property BranchesVM() As BranchesViewModel
        Get
            If _branchesVM Is Nothing Then
                _branchesVM = New BranchesViewModel()
            End If
            Return _branchesVM
        End Get
    End Property

    Private _printerSettingsVM As PrinterSettingsViewModel
    Public ReadOnly Property PrinterSettingsVM() As PrinterSettingsViewModel
        Get
            If _printerSettingsVM Is Nothing Then
                _printerSettingsVM = New PrinterSettingsViewModel()
            End If
            Return _printerSettingsVM
        End Get
    End Property

    Private _billPuritiesVM As BillPuritiesViewModel
    Public ReadOnly Property BillPuritiesVM() As BillPuritiesViewModel
        Get
            If _billPuritiesVM Is Nothing Then
                _billPuritiesVM = New BillPuritiesViewModel()
            End If
            Return _billPuritiesVM
        End Get
    End Property

    Private _barcodeSeriesVM As BarcodeSeriesViewModel
    Public ReadOnly Property BarcodeSeriesVM() As BarcodeSeriesViewModel
        Get
            If _barcodeSeriesVM Is Nothing Then
                _barcodeSeriesVM = New BarcodeSeriesViewModel()
            End If
            Return _barcodeSeriesVM
        End Get
    End Property

    Private _baseProcessVM As BaseProcessViewModel
    Public ReadOnly Property BaseProcessVM() As BaseProcessViewModel
        Get
            If _baseProcessVM Is Nothing Then
                _baseProcessVM = New BaseProcessViewModel()
            End If
            Return _baseProcessVM
        End Get
    End Property


    Private _issueTypesVM As IssueTypesViewModel
    Public ReadOnly Property IssueTypesVM() As IssueTypesViewModel
        Get
            If _issueTypesVM Is Nothing Then
                _issueTypesVM = New IssueTypesViewModel()
            End If
            Return _issueTypesVM
        End Get
    End Property

    Private _refineChargeSettingsVM As RefineChargeSettingsViewModel
    Public ReadOnly Property RefineChargeSettingsVM() As RefineChargeSettingsViewModel
        Get
            If _refineChargeSettingsVM Is Nothing Then
                _refineChargeSettingsVM = New RefineChargeSettingsViewModel()
            End If
            Return _refineChargeSettingsVM
        End Get
    End Property

    Private _hsnVM As HsnViewModel
    Public ReadOnly Property HsnVM() As HsnViewModel
        Get
            If _hsnVM Is Nothing Then
                _hsnVM = New HsnViewModel()
            End If
            Return _hsnVM
        End Get
    End Property

    Private _registerMasterVM As RegisterMasterViewModel
    Public ReadOnly Property RegisterMasterVM() As RegisterMasterViewModel
        Get
            If _registerMasterVM Is Nothing Then
                _registerMasterVM = New RegisterMasterViewModel()
            End If
            Return _registerMasterVM
        End Get
    End Property

    Private _appearanceSettingsVM As AppearanceSettingsViewModel
    Public ReadOnly Property AppearanceSettingsVM() As AppearanceSettingsViewModel
        Get
            If _appearanceSettingsVM Is Nothing Then
                _appearanceSettingsVM = New AppearanceSettingsViewModel()
            End If
            Return _appearanceSettingsVM
        End Get
    End Property

    Private _posBarcodeSettingsVM As PosBarcodeSettingsViewModel
    Public ReadOnly Property PosBarcodeSettingsVM() As PosBarcodeSettingsViewModel
        Get
            If _posBarcodeSettingsVM Is Nothing Then
                _posBarcodeSettingsVM = New PosBarcodeSettingsViewModel()
            End If
            Return _posBarcodeSettingsVM
        End Get
    End Property

    Private _userManagementSettingsVM As UserManagementSettingsViewModel
    Public ReadOnly Property UserManagementSettingsVM() As UserManagementSettingsViewModel
        Get
            If _userManagementSettingsVM Is Nothing Then
                _userManagementSettingsVM = New UserManagementSettingsViewModel()
            End If
            Return _userManagementSettingsVM
        End Get
    End Property

    Private _generalSettingsVM As GeneralSettingsViewModel
    Public ReadOnly Property GeneralSettingsVM() As GeneralSettingsViewModel
        Get
            If _generalSettingsVM Is Nothing Then
                _generalSettingsVM = New GeneralSettingsViewModel()
            End If
            Return _generalSettingsVM
        End Get
    End Property

    ' ── SCALE SETTINGS ──
    Private _scaleSettingsVM As ScaleSettingsViewModel
    ''' <summary>
    ''' The CurrentViewModel setter recognises this instance by its type when the user leaves the
    ''' scale section, and it stops this instance's testing at that point.
    ''' </summary>
    Public ReadOnly Property ScaleSettingsVM() As ScaleSettingsViewModel
        Get
            If _scaleSettingsVM Is Nothing Then
                _scaleSettingsVM = New ScaleSettingsViewModel()
            End If
            Return _scaleSettingsVM
        End Get
    End Property

    ' Commands
    '-------------------------------------------------------------------------
    Public Property ShowMetalsCommand() As RelayCommand
    ''' <summary>
    ''' Every command is assigned once in the constructor, and nothing outside it sets them. When
    ''' run, each command at most assigns CurrentViewModel, and a few of them first pass an access
    ''' check.
    ''' </summary>
    Public Property ShowCategoriesCommand() As RelayCommand
    Public Property ShowItemsCommand() As RelayCommand
    Public Property ShowMakesCommand() As RelayCommand
    Public Property ShowTagsCommand() As RelayCommand
    Public Property ShowMasterItemsCommand() As RelayCommand
    Public Property ShowStonesCommand() As RelayCommand
    Public Property ShowStoneNamesMasterCommand() As RelayCommand
    Public Property ShowAdvancesCommand() As RelayCommand
    Public Property ShowOldGoldRulesCommand() As RelayCommand
    Public Property ShowIconViewerCommand() As RelayCommand
    Public Property ShowServicesCommand() As RelayCommand
    Public Property ShowBranchesCommand() As RelayCommand
    Public Property ShowPrintersCommand() As RelayCommand
    Public Property ShowBillPuritiesCommand() As RelayCommand
    Public Property ShowBarcodeSeriesCommand() As RelayCommand
    Public Property ShowBaseProcessCommand() As RelayCommand
    Public Property ShowIssueTypesCommand() As RelayCommand
    Public Property ShowRefineSettingsCommand() As RelayCommand
    Public Property ShowHsnCommand() As RelayCommand
    Public Property ShowRegisterMasterCommand() As RelayCommand
    Public Property ShowGeneralSettingsCommand() As RelayCommand
    ''' <summary>
    ''' Uses the same create-on-first-read pattern as the other sections, written on a single line.
    ''' </summary>
    Private _gstinSettingsVM As GstinSettingsViewModel
    Public ReadOnly Property GstinSettingsVM() As GstinSettingsViewModel
        Get
            If _gstinSettingsVM Is Nothing Then _gstinSettingsVM = New GstinSettingsViewModel()
            Return _gstinSettingsVM
        End Get
    End Property
    Public Property ShowScaleSettingsCommand() As RelayCommand
    Public Property ShowAppearanceSettingsCommand() As RelayCommand
    Public Property ShowPosBarcodeSettingsCommand() As RelayCommand
    Public Property ShowUserManagementCommand() As RelayCommand
    Public Property ShowGstinSettingsCommand() As RelayCommand
    Private _schemeSettingsVM As SchemeSettingsViewModel
    Public ReadOnly Property SchemeSettingsVM() As SchemeSettingsViewModel
        Get
            ' Built once with a fixed constructor argument of 0, and then reused like the other
            ' sections.
            If _schemeSettingsVM Is Nothing Then _schemeSettingsVM = New SchemeSettingsViewModel(0)
            Return _schemeSettingsVM
        End Get
    End Property
    Public Property ShowSchemeSettingsCommand() As RelayCommand

    Public Sub New()
        ' Initialize commands
        ShowMetalsCommand = New RelayCommand(Sub() CurrentViewModel = MetalsVM, Nothing)
        ShowCategoriesCommand = New RelayCommand(Sub() CurrentViewModel = CategoriesVM, Nothing)
        ShowItemsCommand = New RelayCommand(Sub() CurrentViewModel = ItemsVM, Nothing)
        ShowMakesCommand = New RelayCommand(Sub() CurrentViewModel = MakesVM, Nothing)
        ShowTagsCommand = New RelayCommand(Sub() CurrentViewModel = TagsVM, Nothing)
        ShowMasterItemsCommand = New RelayCommand(Sub() CurrentViewModel = MasterItemsVM, Nothing)

        ' The stones command and the stone names command share one StonesVM instance and differ
        ' only in IsStoneNamesSubSection. The flag is set before the assignment, so the instance
        ' already has the intended subsection when it becomes current.
        ShowStonesCommand = New RelayCommand(Sub()
                                                 StonesVM.IsStoneNamesSubSection = False
                                                 CurrentViewModel = StonesVM
                                             End Sub, Nothing)

        ShowStoneNamesMasterCommand = New RelayCommand(Sub()
                                                           StonesVM.IsStoneNamesSubSection = True
                                                           CurrentViewModel = StonesVM
                                                       End Sub, Nothing)

        ShowAdvancesCommand = New RelayCommand(Sub() CurrentViewModel = AdvancesVM, Nothing)
        ShowOldGoldRulesCommand = New RelayCommand(Sub() CurrentViewModel = OldGoldRulesVM, Nothing)
        ShowIconViewerCommand = New RelayCommand(Sub() CurrentViewModel = IconViewerVM, Nothing)
        ShowServicesCommand = New RelayCommand(Sub() CurrentViewModel = ServicesVM, Nothing)
        ShowBranchesCommand = New RelayCommand(Sub() CurrentViewModel = BranchesVM, Nothing)
        ShowPrintersCommand = New RelayCommand(Sub() CurrentViewModel = PrinterSettingsVM, Nothing)
        ShowBillPuritiesCommand = New RelayCommand(Sub() CurrentViewModel = BillPuritiesVM, Nothing)
        ShowBarcodeSeriesCommand = New RelayCommand(Sub() CurrentViewModel = BarcodeSeriesVM, Nothing)
        ShowBaseProcessCommand = New RelayCommand(Sub() CurrentViewModel = BaseProcessVM, Nothing)
        ShowIssueTypesCommand = New RelayCommand(Sub() CurrentViewModel = IssueTypesVM, Nothing)
        ShowRefineSettingsCommand = New RelayCommand(Sub() CurrentViewModel = RefineChargeSettingsVM, Nothing)
        ShowHsnCommand = New RelayCommand(Sub() CurrentViewModel = HsnVM, Nothing)
        ShowRegisterMasterCommand = New RelayCommand(Sub() CurrentViewModel = RegisterMasterVM, Nothing)
        ' The general and appearance commands open GeneralSettingsVM and AppearanceSettingsVM
        ' behind the same "CanAccessGeneralSettings" check. When access is denied, the current
        ' section stays unchanged.
        ShowGeneralSettingsCommand = New RelayCommand(Sub()
                                                          ' If CheckUserAccess returns False, it has already
                                                          ' shown its own denial message, so no message is
                                                          ' needed here.
                                                          If CheckUserAccess("CanAccessGeneralSettings", "General Settings") Then
                                                              CurrentViewModel = GeneralSettingsVM
                                                          End If
                                                      End Sub, Nothing)
        ShowScaleSettingsCommand = New RelayCommand(Sub() CurrentViewModel = ScaleSettingsVM, Nothing)
        ShowAppearanceSettingsCommand = New RelayCommand(Sub()
                                                             If CheckUserAccess("CanAccessGeneralSettings", "General Settings") Then
                                                                 CurrentViewModel = AppearanceSettingsVM
                                                             End If
                                                         End Sub, Nothing)
        ShowPosBarcodeSettingsCommand = New RelayCommand(Sub() CurrentViewModel = PosBarcodeSettingsVM, Nothing)
        ' Unlike the general and appearance sections, this command checks CanManageUsers rather
        ' than CheckUserAccess, so company admins and super-user role spellings such as
        ' "SUPER_ADMIN" are admitted here.
        ShowUserManagementCommand = New RelayCommand(
        Sub()
            If Not CanManageUsers Then
                CustomMessageBox.ShowBox(
                    "Access Denied: Only Super User or Company Admin accounts can access User Management.",
                    MsgBoxStyle.Exclamation,
                    "Permission Error",
                    Nothing)
                ' Returning early keeps the previous section on screen, because CurrentViewModel
                ' is never assigned when access is denied.
                Return
            End If

            CurrentViewModel = UserManagementSettingsVM
        End Sub, Nothing)
        ShowGstinSettingsCommand = New RelayCommand(Sub() CurrentViewModel = GstinSettingsVM, Nothing)
        ShowSchemeSettingsCommand = New RelayCommand(Sub() CurrentViewModel = SchemeSettingsVM, Nothing)
        ' At this point _currentViewModel is still Nothing, so the setter's scale-stop check is
        ' skipped and Branches becomes the first section shown.
        CurrentViewModel = BranchesVM
    End Sub

    ''' <summary>
    ''' Decides whether a gated section may open, and shows the denial message itself when it
    ''' refuses. The super-user bypass looks only at the "CurrentUserRole" resource and only at the
    ''' exact word "SUPER", ignoring case, so it does not use the property fallback or the other
    ''' spellings that IsSuperUser accepts. For example, a role of "super" returns True at once, a
    ''' permission key holding "False" shows the message and returns False, and an absent key
    ''' returns True.
    ''' </summary>
    Private Function CheckUserAccess(permissionKey As String, sectionTitle As String) As Boolean
        ' 1. Super User Bypass
        Dim role As String = TryCast(Application.Current.Resources("CurrentUserRole"), String)
        If String.Equals(role, "SUPER", StringComparison.OrdinalIgnoreCase) Then Return True

        ' 2. Check Specific Permission
        If Application.Current.Resources.Contains(permissionKey) Then
            ' Convert.ToBoolean accepts a stored Boolean or a string such as "false", and a stored
            ' Nothing converts to False, which denies access. A non-Boolean string throws here
            ' instead of denying access.
            Dim allowed As Boolean = Convert.ToBoolean(Application.Current.Resources(permissionKey))
            If Not allowed Then
                CustomMessageBox.ShowBox(
            $"Access Denied: You do not have permission to access the '{sectionTitle}' section.",
            MsgBoxStyle.Exclamation,
            "Permission Error",
            Nothing
        )
                Return False
            End If
        End If

        ' This line is reached both when the key holds True and when the key is absent, so access
        ' is granted by default.
        Return True
    End Function
End Class

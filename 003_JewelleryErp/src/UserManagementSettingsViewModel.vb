Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Data

Public Class UserManagementSettingsViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Backing store for both UsersList and FilteredUsersView. LoadUsers clears and refills this
    ''' same instance rather than replacing it, so the default collection view and any bindings keep
    ''' pointing at the same object across reloads.
    ''' </summary>
    Private _usersList As New ObservableCollection(Of UserModel)
    ''' <summary>
    ''' Companies shown for assignment, filled by LoadMetadata. Every item has
    ''' OnCompanyItemPropertyChanged attached, so a single IsSelected change triggers a full
    ''' section-availability recompute; code that sets IsSelected on many items detaches the handler
    ''' first and recomputes once afterwards.
    ''' </summary>
    Private _companiesList As New ObservableCollection(Of UserCompanyAssignmentModel)
    ''' <summary>
    ''' The user whose saved values were copied into the Edit* fields. Only the SelectedUser setter
    ''' fills those fields; ClearUserForm sets this back to Nothing.
    ''' </summary>
    Private _selectedUser As UserModel

    ' Search text and record counters
    Private _searchText As String = ""
    ''' <summary>
    ''' Free-text filter over the users grid; the filter and the record counter are recomputed only
    ''' when SetProperty reports that the text changed, so assigning the same value twice does no
    ''' extra work.
    ''' </summary>
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' Reapplies the view filter and rewrites RecordCountText, so the grid and the counter
            ' always move together.
            If Me.SetProperty(_searchText, value, "SearchText") Then
                ApplyFilter()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds either "N Users" when no search is active or "N of M Users" while a search filter is
    ''' applied; ApplyFilter is the only writer shown.
    ''' </summary>
    Private _recordCountText As String = "0 Users"
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            Me.SetProperty(_recordCountText, value, "RecordCountText")
        End Set
    End Property

    ''' <summary>
    ''' Order matters here: every command exists before any data loads, the sections catalog is
    ''' built before its view is wired, companies load before users and before availability is
    ''' computed, and the tree is synced from the Edit* flags last.
    ''' </summary>
    Public Sub New()
        ' Going through the SearchText property rather than the field makes the setter run
        ' ApplyFilter, which removes the view filter and resets the counter to the full user
        ' count.
        ClearSearchCommand = New RelayCommand(Sub()
                                                  SearchText = ""
                                              End Sub)
        ' Tab index 1 is the permissions tab and 0 the users tab; nothing else here changes
        ' SelectedTabIndex.
        NavigateToPermissionsTabCommand = New RelayCommand(Sub() SelectedTabIndex = 1)
        NavigateToUsersTabCommand = New RelayCommand(Sub() SelectedTabIndex = 0)

        ' The command parameter arrives as Object; Convert.ToString turns Nothing into an empty
        ' string, which IsCategoryAll and FilterUserSectionItem both treat the same as "All".
        FilterUserCategoryCommand = New RelayCommand(Sub(cat)
                                                         UserSelectedCategoryFilter = Convert.ToString(cat)
                                                     End Sub)

        ClearUserSectionSearchCommand = New RelayCommand(Sub() UserSectionSearchText = "")
        SelectAllUserSectionsCommand = New RelayCommand(AddressOf ExecuteSelectAllUserSections)
        ClearAllUserSectionsCommand = New RelayCommand(AddressOf ExecuteClearAllUserSections)
        ' Bound to the same SaveUser as SaveUserCommand, so saving from the permissions tab also
        ' writes name, password, role and company assignment, not just the section switches.
        SaveUserPermissionsCommand = New RelayCommand(AddressOf SaveUser)
        ResetUserPermissionsCommand = New RelayCommand(AddressOf ExecuteResetUserPermissions)
        ' Each preset passes a fixed role name; ApplyRolePreset also writes that name into
        ' EditUserRole, which later decides the area-lock bypass in SyncFlagsToUserSections.
        ApplyRoleAdminCommand = New RelayCommand(Sub() ApplyRolePreset("ADMIN"))
        ApplyRoleAccountantCommand = New RelayCommand(Sub() ApplyRolePreset("ACCOUNTANT"))
        ApplyRoleSalesCommand = New RelayCommand(Sub() ApplyRolePreset("SALES_USER"))
        ApplyRolePurchaseCommand = New RelayCommand(Sub() ApplyRolePreset("PURCHASE_USER"))
        ApplyRoleViewerCommand = New RelayCommand(Sub() ApplyRolePreset("VIEWER"))

        ' Must run before SetupUserSectionsView, which does nothing but raise notifications while
        ' _userSectionsList is still Nothing.
        InitUserSectionsCatalog()
        SetupUserSectionsView()

        ' Companies are loaded before users and before availability is computed, because
        ' UpdateCompanySectionAvailability reads IsSelected and matches the session company
        ' against this list.
        LoadMetadata()
        LoadUsers()

        ' Works out which sections the relevant companies expose; it ends by calling
        ' SyncFlagsToUserSections in every path that completes.
        UpdateCompanySectionAvailability()

        ' Pushes the initial Edit* flag defaults and the empty menu JSON into the per-section
        ' items once availability is known.
        SyncFlagsToUserSections()
    End Sub

    ''' <summary>
    ''' Returns True when the current session user has Super (developer) privileges.
    ''' Super user is recognised by login username "Super" OR role "SUPER", "SUPER_ADMIN" or "SUPER ADMIN".
    ''' </summary>
    Public ReadOnly Property IsSuperUser As Boolean
        Get
            ' The role is looked up first in application resources and then in application
            ' properties; the username is read from resources only. Nothing is cached, so each
            ' read reflects the current session values.
            Dim role = TryCast(System.Windows.Application.Current.Resources("CurrentUserRole"), String)
            If String.IsNullOrWhiteSpace(role) Then
                role = TryCast(System.Windows.Application.Current.Properties("UserRole"), String)
            End If
            Dim userName = TryCast(System.Windows.Application.Current.Resources("CurrentUserName"), String)
            ' Case-insensitive exact matches; for example a role of "super admin" or a resource
            ' username of "SUPER" both qualify, while "SuperUser" does not.
            Return String.Equals(role, "SUPER", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(role, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(role, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(userName, "Super", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the current session user is a Company Admin (manages users within
    ''' their own company).
    ''' Company admin is recognised by role "COMPANY_ADMIN", "COMPANY ADMIN", "ADMIN" or login username "admin".
    ''' </summary>
    Public ReadOnly Property IsCompanyAdmin As Boolean
        Get
            ' Same role lookup as IsSuperUser, but here the username also falls back to
            ' application properties when the resource value is blank.
            Dim role = TryCast(System.Windows.Application.Current.Resources("CurrentUserRole"), String)
            If String.IsNullOrWhiteSpace(role) Then
                role = TryCast(System.Windows.Application.Current.Properties("UserRole"), String)
            End If
            Dim userName = TryCast(System.Windows.Application.Current.Resources("CurrentUserName"), String)
            If String.IsNullOrWhiteSpace(userName) Then
                userName = TryCast(System.Windows.Application.Current.Properties("UserName"), String)
            End If
            ' A plain "ADMIN" role or the username "admin" counts as company admin. The checks are
            ' independent of IsSuperUser, so one session can satisfy both.
            Return String.Equals(role, "COMPANY_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(role, "COMPANY ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(role, "ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(userName, "admin", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' True whenever the current user is allowed to manage users/permissions (super or
    ''' company admin).
    ''' </summary>
    Public ReadOnly Property CanManageUsers As Boolean
        Get
            ' Gate checked at the top of SaveUser and DeleteUser; a session that is neither super
            ' nor company admin gets an Access Denied message and nothing is written.
            Return IsSuperUser OrElse IsCompanyAdmin
        End Get
    End Property

    ''' <summary>
    ''' True when editing the per-user section switches panel should be enabled in the UI.
    ''' Both super users and company admins can configure individual user section access.
    ''' </summary>
    Public ReadOnly Property CanEditSectionPermissions As Boolean
        Get
            ' Currently identical to CanManageUsers, so the section panel is enabled exactly when
            ' user management is allowed.
            Return CanManageUsers
        End Get
    End Property

    Public ReadOnly Property UsersList As ObservableCollection(Of UserModel)
        Get
            Return _usersList
        End Get
    End Property

    Public ReadOnly Property CompaniesList As ObservableCollection(Of UserCompanyAssignmentModel)
        Get
            Return _companiesList
        End Get
    End Property

    ''' <summary>
    ''' A new list is built on every read, so the choice follows the session at the moment of
    ''' binding. Only super sessions get SUPER_ADMIN; SaveUser separately rejects super-type roles
    ''' for non-super sessions.
    ''' </summary>
    Public ReadOnly Property UserRolesList As List(Of String)
        Get
            ' Company admins can only delegate these roles to their own company users
            If Me.IsSuperUser Then
                Return New List(Of String) From {"SUPER_ADMIN", "COMPANY_ADMIN", "ACCOUNTANT", "SALES_USER", "PURCHASE_USER", "VIEWER", "ADMIN", "USER"}
            Else
                Return New List(Of String) From {"COMPANY_ADMIN", "ACCOUNTANT", "SALES_USER", "PURCHASE_USER", "VIEWER", "ADMIN", "USER"}
            End If
        End Get
    End Property

#Region "Search & Record Counter"
    Private _ClearSearchCommand As RelayCommand
    Public Property ClearSearchCommand As RelayCommand
        Get
            Return _ClearSearchCommand
        End Get
        Set(value As RelayCommand)
            _ClearSearchCommand = value
        End Set
    End Property

    ''' <summary>
    ''' GetDefaultView returns the same view object each time for the same collection, so the filter
    ''' set in ApplyFilter stays on the view that the grid displays.
    ''' </summary>
    Public ReadOnly Property FilteredUsersView As ICollectionView
        Get
            Return CollectionViewSource.GetDefaultView(_usersList)
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the users filter from _searchText and recomputes the counter. It is called when the
    ''' search text changes and again after every LoadUsers, so a reload keeps the current search
    ''' applied.
    ''' </summary>
    Private Sub ApplyFilter()
        Dim view = FilteredUsersView
        ' Returns early when no default view is available, leaving the counter untouched.
        If view Is Nothing Then Return

        If String.IsNullOrWhiteSpace(_searchText) Then
            ' Removing the filter shows every loaded user, and the counter becomes the plain
            ' total.
            view.Filter = Nothing
            RecordCountText = $"{_usersList.Count} Users"
        Else
            ' The search is trimmed and upper-cased once, outside the predicate. For example, "
            ' adm " becomes "ADM", which matches a name "admin", a role "COMPANY_ADMIN" or a
            ' companies list containing "Adm".
            Dim upperSearch = _searchText.Trim().ToUpper()
            view.Filter = Function(obj)
                              Dim user = TryCast(obj, UserModel)
                              ' Any item that is not a UserModel is hidden rather than raising an
                              ' error.
                              If user Is Nothing Then Return False
                              Dim matchUser = (user.UserName IsNot Nothing AndAlso user.UserName.ToUpper().Contains(upperSearch)) OrElse
                                              (user.UserRole IsNot Nothing AndAlso user.UserRole.ToUpper().Contains(upperSearch)) OrElse
                                              (user.AssignedCompaniesList IsNot Nothing AndAlso user.AssignedCompaniesList.ToUpper().Contains(upperSearch))
                              Return matchUser
                          End Function

            ' Calculate counts based on filtered collection
            Dim count = view.Cast(Of Object)().Count()
            ' Counts by enumerating the filtered view. For example, 3 matches out of 12 loaded
            ' users gives "3 of 12 Users".
            RecordCountText = $"{count} of {_usersList.Count} Users"
        End If
    End Sub
#End Region

#Region "UI Navigation & Permission Commands"
    Private _NavigateToPermissionsTabCommand As RelayCommand
    Public Property NavigateToPermissionsTabCommand As RelayCommand
        Get
            Return _NavigateToPermissionsTabCommand
        End Get
        Set(value As RelayCommand)
            _NavigateToPermissionsTabCommand = value
        End Set
    End Property

    Private _NavigateToUsersTabCommand As RelayCommand
    Public Property NavigateToUsersTabCommand As RelayCommand
        Get
            Return _NavigateToUsersTabCommand
        End Get
        Set(value As RelayCommand)
            _NavigateToUsersTabCommand = value
        End Set
    End Property

    Private _FilterUserCategoryCommand As RelayCommand
    Public Property FilterUserCategoryCommand As RelayCommand
        Get
            Return _FilterUserCategoryCommand
        End Get
        Set(value As RelayCommand)
            _FilterUserCategoryCommand = value
        End Set
    End Property

    Private _ClearUserSectionSearchCommand As RelayCommand
    Public Property ClearUserSectionSearchCommand As RelayCommand
        Get
            Return _ClearUserSectionSearchCommand
        End Get
        Set(value As RelayCommand)
            _ClearUserSectionSearchCommand = value
        End Set
    End Property

    Private _SelectAllUserSectionsCommand As RelayCommand
    Public Property SelectAllUserSectionsCommand As RelayCommand
        Get
            Return _SelectAllUserSectionsCommand
        End Get
        Set(value As RelayCommand)
            _SelectAllUserSectionsCommand = value
        End Set
    End Property

    Private _ClearAllUserSectionsCommand As RelayCommand
    Public Property ClearAllUserSectionsCommand As RelayCommand
        Get
            Return _ClearAllUserSectionsCommand
        End Get
        Set(value As RelayCommand)
            _ClearAllUserSectionsCommand = value
        End Set
    End Property

    Private _SaveUserPermissionsCommand As RelayCommand
    Public Property SaveUserPermissionsCommand As RelayCommand
        Get
            Return _SaveUserPermissionsCommand
        End Get
        Set(value As RelayCommand)
            _SaveUserPermissionsCommand = value
        End Set
    End Property

    Private _ResetUserPermissionsCommand As RelayCommand
    Public Property ResetUserPermissionsCommand As RelayCommand
        Get
            Return _ResetUserPermissionsCommand
        End Get
        Set(value As RelayCommand)
            _ResetUserPermissionsCommand = value
        End Set
    End Property

    Private _ApplyRoleAdminCommand As RelayCommand
    Public Property ApplyRoleAdminCommand As RelayCommand
        Get
            Return _ApplyRoleAdminCommand
        End Get
        Set(value As RelayCommand)
            _ApplyRoleAdminCommand = value
        End Set
    End Property

    Private _ApplyRoleAccountantCommand As RelayCommand
    Public Property ApplyRoleAccountantCommand As RelayCommand
        Get
            Return _ApplyRoleAccountantCommand
        End Get
        Set(value As RelayCommand)
            _ApplyRoleAccountantCommand = value
        End Set
    End Property

    Private _ApplyRoleSalesCommand As RelayCommand
    Public Property ApplyRoleSalesCommand As RelayCommand
        Get
            Return _ApplyRoleSalesCommand
        End Get
        Set(value As RelayCommand)
            _ApplyRoleSalesCommand = value
        End Set
    End Property

    Private _ApplyRolePurchaseCommand As RelayCommand
    Public Property ApplyRolePurchaseCommand As RelayCommand
        Get
            Return _ApplyRolePurchaseCommand
        End Get
        Set(value As RelayCommand)
            _ApplyRolePurchaseCommand = value
        End Set
    End Property

    Private _ApplyRoleViewerCommand As RelayCommand
    Public Property ApplyRoleViewerCommand As RelayCommand
        Get
            Return _ApplyRoleViewerCommand
        End Get
        Set(value As RelayCommand)
            _ApplyRoleViewerCommand = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Selecting a user copies its saved values into the Edit* fields, ticks its assigned companies
    ''' and rebuilds the permission tree. Setting Nothing only stores the value; the Edit* fields
    ''' keep whatever they held before.
    ''' </summary>
    Public Property SelectedUser As UserModel
        Get
            Return _selectedUser
        End Get
        Set(value As UserModel)
            ' The copy block runs only when the selection actually changed and the new value is a
            ' user, so re-selecting the same row does not discard unsaved edits.
            If Me.SetProperty(_selectedUser, value, "SelectedUser") AndAlso value IsNot Nothing Then
                ' Populate editing fields
                EditUserId = value.UserId
                EditUserName = value.UserName
                ' LoadUsers always stores an empty Password on each model, so this clears the
                ' password box. SaveUser demands a password only when EditUserId is zero or below.
                EditPassword = value.Password
                ' A blank stored role is shown as "USER", which is also the role sent on save when
                ' the field is blank.
                EditUserRole = If(String.IsNullOrWhiteSpace(value.UserRole), "USER", value.UserRole)
                EditIsActive = value.IsActive
                ' Section permission flags
                EditCanAccessRetail = value.CanAccessRetail
                EditCanAccessPurchase = value.CanAccessPurchase
                EditCanAccessIssueSales = value.CanAccessIssueSales
                EditCanAccessBarcoding = value.CanAccessBarcoding
                EditCanAccessCreditDebitNote = value.CanAccessCreditDebitNote
                EditCanAccessEInvoiceEWaybill = value.CanAccessEInvoiceEWaybill
                EditCanAccessReports = value.CanAccessReports
                EditCanAccessAccounts = value.CanAccessAccounts
                EditCanAccessRefining = value.CanAccessRefining
                EditCanAccessSettings = value.CanAccessSettings
                EditCanAccessUserManagement = value.CanAccessUserManagement
                EditCanAccessGeneralSettings = value.CanAccessGeneralSettings
                ' The menu JSON is set before availability is recomputed below, because that
                ' recompute ends in SyncFlagsToUserSections, which reads this JSON to decide each
                ' section switch.
                _editMenuPermissionsJson = If(value.MenuPermissionsJson, "")

                ' Parse the assigned company IDs
                Dim assignedCompanyIds As New List(Of String)
                If Not String.IsNullOrWhiteSpace(value.AssignedCompanyIds) Then
                    ' Splits the stored id list and trims each part; for example "1, 3" gives "1"
                    ' and "3", so companies 1 and 3 get ticked.
                    assignedCompanyIds = value.AssignedCompanyIds.Split(","c).Select(Function(s) s.Trim()).ToList()
                End If

                ' Select companies matching IDs in assigned list (availability is worked out once, below)
                For Each comp In _companiesList
                    ' The handler is detached while IsSelected is set so that each company does
                    ' not trigger its own availability recompute; one recompute follows after the
                    ' loop.
                    RemoveHandler comp.PropertyChanged, AddressOf OnCompanyItemPropertyChanged
                    ' Compares as strings, so an id stored with a leading zero such as "03" would
                    ' not tick company 3.
                    comp.IsSelected = assignedCompanyIds.Contains(comp.CompanyId.ToString())
                    AddHandler comp.PropertyChanged, AddressOf OnCompanyItemPropertyChanged
                Next

                ' ── Sync section flags → section-by-section treeview ──
                UpdateCompanySectionAvailability()

                ' Clears any earlier status message, but only when a user is picked; clearing the
                ' selection leaves the message in place.
                UserMessage = ""
            End If
        End Set
    End Property

    Private _editUserId As Integer = 0
    ''' <summary>
    ''' Zero or below means a new, unsaved user; ClearUserForm sets -1. SaveUser sends this value as
    ''' the user id to save.
    ''' </summary>
    Public Property EditUserId As Integer
        Get
            Return _editUserId
        End Get
        Set(value As Integer)
            Me.SetProperty(_editUserId, value, "EditUserId")
            ' Raised on every assignment, even when the id is unchanged, because IsEditingUser
            ' also depends on _selectedUser.
            OnPropertyChanged("IsEditingUser")
            ' Auto-select the user when an ID is set programmatically (e.g. after clicking + pick from dropdown)
            If value > 0 Then
                ' When code sets a positive id that differs from the current selection, the
                ' matching loaded user is selected, which fills the rest of the form through
                ' SelectedUser.
                If _selectedUser Is Nothing OrElse _selectedUser.UserId <> value Then
                    Dim u = _usersList.FirstOrDefault(Function(x) x.UserId = value)
                    ' An id that matches no loaded user leaves the current selection and the Edit*
                    ' fields as they are.
                    If u IsNot Nothing Then
                        SelectedUser = u
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when the user detail/edit panel should be visible: a user is selected
    ''' and EditUserId is not negative (ClearUserForm sets it to -1).
    ''' </summary>
    Public ReadOnly Property IsEditingUser As Boolean
        Get
            ' True when a user is selected. False right after ClearUserForm (EditUserId = -1).
            Return _selectedUser IsNot Nothing AndAlso Not (_editUserId < 0)
        End Get
    End Property

    Private _editUserName As String = ""
    Public Property EditUserName As String
        Get
            Return _editUserName
        End Get
        Set(value As String)
            Me.SetProperty(_editUserName, value, "EditUserName")
        End Set
    End Property

    Private _editPassword As String = ""
    Public Property EditPassword As String
        Get
            Return _editPassword
        End Get
        Set(value As String)
            Me.SetProperty(_editPassword, value, "EditPassword")
        End Set
    End Property

    ''' <summary>
    ''' Besides being saved, this role decides in SyncFlagsToUserSections whether the tree ignores
    ''' the Edit* area flags (admin-type roles) or honours them.
    ''' </summary>
    Private _editUserRole As String = "USER"
    Public Property EditUserRole As String
        Get
            Return _editUserRole
        End Get
        Set(value As String)
            Me.SetProperty(_editUserRole, value, "EditUserRole")
        End Set
    End Property

    ''' <summary>
    ''' New-user forms start active; SaveUser sends 1 or 0.
    ''' </summary>
    Private _editIsActive As Boolean = True
    Public Property EditIsActive As Boolean
        Get
            Return _editIsActive
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editIsActive, value, "EditIsActive")
        End Set
    End Property

    ' ── Section permission properties ──
    Private _editCanAccessRetail As Boolean = True
    ''' <summary>
    ''' Each field default matches what ClearUserForm assigns, so a freshly constructed view model
    ''' and a cleared form show the same starting switches.
    ''' </summary>
    Public Property EditCanAccessRetail As Boolean
        Get
            Return _editCanAccessRetail
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editCanAccessRetail, value, "EditCanAccessRetail")
        End Set
    End Property

    Private _editCanAccessPurchase As Boolean = False
    Public Property EditCanAccessPurchase As Boolean
        Get
            Return _editCanAccessPurchase
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editCanAccessPurchase, value, "EditCanAccessPurchase")
        End Set
    End Property

    Private _editCanAccessIssueSales As Boolean = True
    Public Property EditCanAccessIssueSales As Boolean
        Get
            Return _editCanAccessIssueSales
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editCanAccessIssueSales, value, "EditCanAccessIssueSales")
        End Set
    End Property

    Private _editCanAccessBarcoding As Boolean = False
    Public Property EditCanAccessBarcoding As Boolean
        Get
            Return _editCanAccessBarcoding
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editCanAccessBarcoding, value, "EditCanAccessBarcoding")
        End Set
    End Property

    Private _editCanAccessCreditDebitNote As Boolean = True
    Public Property EditCanAccessCreditDebitNote As Boolean
        Get
            Return _editCanAccessCreditDebitNote
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editCanAccessCreditDebitNote, value, "EditCanAccessCreditDebitNote")
        End Set
    End Property

    Private _editCanAccessEInvoiceEWaybill As Boolean = True
    Public Property EditCanAccessEInvoiceEWaybill As Boolean
        Get
            Return _editCanAccessEInvoiceEWaybill
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editCanAccessEInvoiceEWaybill, value, "EditCanAccessEInvoiceEWaybill")
        End Set
    End Property

    Private _editCanAccessReports As Boolean = True
    Public Property EditCanAccessReports As Boolean
        Get
            Return _editCanAccessReports
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editCanAccessReports, value, "EditCanAccessReports")
        End Set
    End Property

    Private _editCanAccessAccounts As Boolean = False
    Public Property EditCanAccessAccounts As Boolean
        Get
            Return _editCanAccessAccounts
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editCanAccessAccounts, value, "EditCanAccessAccounts")
        End Set
    End Property

    Private _editCanAccessRefining As Boolean = False
    Public Property EditCanAccessRefining As Boolean
        Get
            Return _editCanAccessRefining
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editCanAccessRefining, value, "EditCanAccessRefining")
        End Set
    End Property

    Private _editCanAccessSettings As Boolean = False
    Public Property EditCanAccessSettings As Boolean
        Get
            Return _editCanAccessSettings
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editCanAccessSettings, value, "EditCanAccessSettings")
        End Set
    End Property

    ' Alias of EditCanAccessSettings for bindings that use this name.
    Public Property EditCanAccessAdvanceSettings As Boolean
        Get
            ' Reads the same field as EditCanAccessSettings, so both names always report the same
            ' value.
            Return _editCanAccessSettings
        End Get
        Set(value As Boolean)
            ' SetProperty notifies under the alias name only, so the original name is raised by
            ' hand to update bindings that use EditCanAccessSettings.
            Me.SetProperty(_editCanAccessSettings, value, "EditCanAccessAdvanceSettings")
            OnPropertyChanged("EditCanAccessSettings")
        End Set
    End Property

    Private _editCanAccessUserManagement As Boolean = False

    ''' <summary>
    ''' UserManagement permission is always reported as True and cannot be changed.
    ''' </summary>
    Public Property EditCanAccessUserManagement As Boolean
        Get
            ' Always True and the setter ignores input, so assignments in ClearUserForm and
            ' UpdateCompanySectionAvailability have no effect, and SaveUser always sends
            ' p_CanUserMgmt as 1 because CompanyHasUserManagement is also fixed to True.
            Return True
        End Get
        Set(value As Boolean)
            ' Intentionally no-op: UserManagement cannot be toggled off via UI
        End Set
    End Property

    Private _editCanAccessGeneralSettings As Boolean = True
    Public Property EditCanAccessGeneralSettings As Boolean
        Get
            Return _editCanAccessGeneralSettings
        End Get
        Set(value As Boolean)
            Me.SetProperty(_editCanAccessGeneralSettings, value, "EditCanAccessGeneralSettings")
        End Set
    End Property

    ' ── Company-level section availability (used only for treeview Enabled flag) ──
    Private _companyHasRetail As Boolean = True
    ''' <summary>
    ''' Company-level flags start True and are recomputed by UpdateCompanySectionAvailability from
    ''' the selected companies. GetCompanyFlagForKey uses them as a fallback for item availability,
    ''' and SaveUser ANDs each with the matching Edit* flag.
    ''' </summary>
    Public Property CompanyHasRetail As Boolean
        Get
            Return _companyHasRetail
        End Get
        Set(value As Boolean)
            Me.SetProperty(_companyHasRetail, value, "CompanyHasRetail")
        End Set
    End Property

    Private _companyHasPurchase As Boolean = True
    Public Property CompanyHasPurchase As Boolean
        Get
            Return _companyHasPurchase
        End Get
        Set(value As Boolean)
            Me.SetProperty(_companyHasPurchase, value, "CompanyHasPurchase")
        End Set
    End Property

    Private _companyHasIssueSales As Boolean = True
    Public Property CompanyHasIssueSales As Boolean
        Get
            Return _companyHasIssueSales
        End Get
        Set(value As Boolean)
            Me.SetProperty(_companyHasIssueSales, value, "CompanyHasIssueSales")
        End Set
    End Property

    Private _companyHasBarcoding As Boolean = True
    Public Property CompanyHasBarcoding As Boolean
        Get
            Return _companyHasBarcoding
        End Get
        Set(value As Boolean)
            Me.SetProperty(_companyHasBarcoding, value, "CompanyHasBarcoding")
        End Set
    End Property

    Private _companyHasCreditDebitNote As Boolean = True
    Public Property CompanyHasCreditDebitNote As Boolean
        Get
            Return _companyHasCreditDebitNote
        End Get
        Set(value As Boolean)
            Me.SetProperty(_companyHasCreditDebitNote, value, "CompanyHasCreditDebitNote")
        End Set
    End Property

    Private _companyHasEInvoiceEWaybill As Boolean = True
    Public Property CompanyHasEInvoiceEWaybill As Boolean
        Get
            Return _companyHasEInvoiceEWaybill
        End Get
        Set(value As Boolean)
            Me.SetProperty(_companyHasEInvoiceEWaybill, value, "CompanyHasEInvoiceEWaybill")
        End Set
    End Property

    Private _companyHasReports As Boolean = True
    Public Property CompanyHasReports As Boolean
        Get
            Return _companyHasReports
        End Get
        Set(value As Boolean)
            Me.SetProperty(_companyHasReports, value, "CompanyHasReports")
        End Set
    End Property

    Private _companyHasAccounts As Boolean = True
    Public Property CompanyHasAccounts As Boolean
        Get
            Return _companyHasAccounts
        End Get
        Set(value As Boolean)
            Me.SetProperty(_companyHasAccounts, value, "CompanyHasAccounts")
        End Set
    End Property

    Private _companyHasRefining As Boolean = True
    Public Property CompanyHasRefining As Boolean
        Get
            Return _companyHasRefining
        End Get
        Set(value As Boolean)
            Me.SetProperty(_companyHasRefining, value, "CompanyHasRefining")
        End Set
    End Property

    Private _companyHasSettings As Boolean = True
    Public Property CompanyHasSettings As Boolean
        Get
            Return _companyHasSettings
        End Get
        Set(value As Boolean)
            Me.SetProperty(_companyHasSettings, value, "CompanyHasSettings")
        End Set
    End Property

    ' Alias of CompanyHasSettings for bindings that use this name.
    ' Both CompanyHasSettings and CompanyHasAdvanceSettings delegate to the same field.
    Public Property CompanyHasAdvanceSettings As Boolean
        Get
            ' Shares the field with CompanyHasSettings, so both names read and write the same
            ' availability.
            Return _companyHasSettings
        End Get
        Set(value As Boolean)
            ' Notifies under the alias name, then raises CompanyHasSettings so bindings on either
            ' name update.
            Me.SetProperty(_companyHasSettings, value, "CompanyHasAdvanceSettings")
            OnPropertyChanged("CompanyHasSettings")
        End Set
    End Property

    Private _companyHasUserManagement As Boolean = True

    ''' <summary>
    ''' User Management is always company-available — it cannot be excluded per company.
    ''' The setter is a no-op to prevent any external code from disabling it.
    ''' </summary>
    Public Property CompanyHasUserManagement As Boolean
        Get
            ' Always True; the assignments in UpdateCompanySectionAvailability are ignored, so the
            ' later check that would clear EditCanAccessUserManagement never fires.
            Return True
        End Get
        Set(value As Boolean)
            ' Intentionally no-op: User Management availability is fixed as always-on
        End Set
    End Property

    Private _companyHasGeneralSettings As Boolean = True
    Public Property CompanyHasGeneralSettings As Boolean
        Get
            Return _companyHasGeneralSettings
        End Get
        Set(value As Boolean)
            Me.SetProperty(_companyHasGeneralSettings, value, "CompanyHasGeneralSettings")
        End Set
    End Property

    ' ── Section-level availability (populated from DB) ──
    Private _companySectionsMap As Dictionary(Of Integer, CompanySectionPermissions)
    ''' <summary>
    ''' Per-section availability keyed by catalog key, compared case-insensitively. When a key is
    ''' present it overrides the parent-level company flag in SyncFlagsToUserSections. It is rebuilt
    ''' from scratch on each availability recompute.
    ''' </summary>
    Private _companyViewAvailabilityMap As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Per-section on/off settings for the user being edited, as JSON. It is loaded from the
    ''' selected user, rebuilt by SyncUserSectionsToFlags, reset to empty by ClearUserForm, and
    ''' saved separately after the main user record.
    ''' </summary>
    Private _editMenuPermissionsJson As String = ""

    Private _userRolesList As New List(Of String) From {"SUPER_ADMIN", "COMPANY_ADMIN", "ACCOUNTANT", "SALES_USER", "PURCHASE_USER", "VIEWER", "ADMIN", "USER"}

    Private _selectedTabIndex As Integer = 0
    ''' <summary>
    ''' Bound tab selector; only the two navigation commands change it.
    ''' </summary>
    Public Property SelectedTabIndex As Integer
        Get
            Return _selectedTabIndex
        End Get
        Set(value As Integer)
            Me.SetProperty(_selectedTabIndex, value, "SelectedTabIndex")
        End Set
    End Property

    ' --- Database User Section Permission Settings Properties ---
    Private _userSectionsList As ObservableCollection(Of UserSectionPermissionItem)
    ''' <summary>
    ''' The permission tree items. Assigning a different collection rewires the filtered view and
    ''' the change handlers through SetupUserSectionsView.
    ''' </summary>
    Public Property UserSectionsList As ObservableCollection(Of UserSectionPermissionItem)
        Get
            Return _userSectionsList
        End Get
        Set(value As ObservableCollection(Of UserSectionPermissionItem))
            ' Runs only when SetProperty reports a change, so assigning the same collection again
            ' does not re-create the view filter.
            If Me.SetProperty(_userSectionsList, value, "UserSectionsList") Then
                SetupUserSectionsView()
            End If
        End Set
    End Property

    Private _filteredUserSectionsView As ICollectionView
    ''' <summary>
    ''' The view set up by SetupUserSectionsView; it is Nothing until that runs with a non-empty
    ''' list reference, which is why every caller checks it before Refresh.
    ''' </summary>
    Public ReadOnly Property FilteredUserSectionsView As ICollectionView
        Get
            Return _filteredUserSectionsView
        End Get
    End Property

    Private _userSectionSearchText As String = ""
    Public Property UserSectionSearchText As String
        Get
            Return _userSectionSearchText
        End Get
        Set(value As String)
            ' Only a real change refreshes the view, which re-runs FilterUserSectionItem over
            ' every item.
            If Me.SetProperty(_userSectionSearchText, value, "UserSectionSearchText") Then
                If _filteredUserSectionsView IsNot Nothing Then
                    _filteredUserSectionsView.Refresh()
                End If
            End If
        End Set
    End Property

    Private _userSelectedCategoryFilter As String = "All"
    Public Property UserSelectedCategoryFilter As String
        Get
            Return _userSelectedCategoryFilter
        End Get
        Set(value As String)
            ' A changed category refreshes the tree and raises every IsCategory* flag, so only one
            ' category toggle shows as selected.
            If Me.SetProperty(_userSelectedCategoryFilter, value, "UserSelectedCategoryFilter") Then
                If _filteredUserSectionsView IsNot Nothing Then
                    _filteredUserSectionsView.Refresh()
                End If
                OnPropertyChanged("IsCategoryAll")
                OnPropertyChanged("IsCategoryRetail")
                OnPropertyChanged("IsCategoryWholesale")
                OnPropertyChanged("IsCategoryAccounts")
                OnPropertyChanged("IsCategoryReports")
                OnPropertyChanged("IsCategoryConfig")
            End If
        End Set
    End Property

    Public ReadOnly Property IsCategoryAll As Boolean
        Get
            ' Blank or "All", in any case, counts as no category filter; this matches the test in
            ' FilterUserSectionItem.
            Return String.IsNullOrWhiteSpace(_userSelectedCategoryFilter) OrElse String.Equals(_userSelectedCategoryFilter, "All", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsCategoryRetail As Boolean
        Get
            Return String.Equals(_userSelectedCategoryFilter, "Retail & Sales", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsCategoryWholesale As Boolean
        Get
            Return String.Equals(_userSelectedCategoryFilter, "Inward & Wholesale", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsCategoryAccounts As Boolean
        Get
            Return String.Equals(_userSelectedCategoryFilter, "Financial Accounts", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsCategoryReports As Boolean
        Get
            Return String.Equals(_userSelectedCategoryFilter, "Reports & Audit", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsCategoryConfig As Boolean
        Get
            Return String.Equals(_userSelectedCategoryFilter, "Configuration", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' True when the category has at least one item the session may see: a super session sees every
    ''' item, other sessions only items whose company makes them available.
    ''' </summary>
    Private Function HasVisibleItemsInCategory(categoryName As String) As Boolean
        If _userSectionsList Is Nothing Then Return False
        ' For example, if every "Configuration" item has IsCompanyAvailable False, a company admin
        ' gets False here while a super session still gets True.
        Return _userSectionsList.Any(Function(s) String.Equals(s.Category, categoryName, StringComparison.OrdinalIgnoreCase) AndAlso (Me.IsSuperUser OrElse s.IsCompanyAvailable))
    End Function

    Public ReadOnly Property HasCategoryRetail As Boolean
        Get
            Return HasVisibleItemsInCategory("Retail & Sales")
        End Get
    End Property

    Public ReadOnly Property HasCategoryWholesale As Boolean
        Get
            Return HasVisibleItemsInCategory("Inward & Wholesale")
        End Get
    End Property

    Public ReadOnly Property HasCategoryAccounts As Boolean
        Get
            Return HasVisibleItemsInCategory("Financial Accounts")
        End Get
    End Property

    Public ReadOnly Property HasCategoryReports As Boolean
        Get
            Return HasVisibleItemsInCategory("Reports & Audit")
        End Get
    End Property

    Public ReadOnly Property HasCategoryConfig As Boolean
        Get
            Return HasVisibleItemsInCategory("Configuration")
        End Get
    End Property

    ''' <summary>
    ''' Shows how many sections are switched on against how many the session can see. A super
    ''' session counts every item, others count only company-available items; for example 20 items,
    ''' 15 available and 6 on gives "6 / 20" for super and "6 / 15" otherwise.
    ''' </summary>
    Public ReadOnly Property ActiveUserSectionsSummary As String
        Get
            If _userSectionsList Is Nothing Then Return "0 / 0 Modules Allowed"
            Dim companyList As List(Of UserSectionPermissionItem)
            If Not Me.IsSuperUser Then
                companyList = _userSectionsList.Where(Function(s) s.IsCompanyAvailable).ToList()
            Else
                companyList = _userSectionsList.ToList()
            End If
            Dim total As Integer = companyList.Count
            ' Both branches count only items that are on and company-available, so a super session
            ' is never credited with an unavailable section.
            Dim allowed As Integer = companyList.Where(Function(s) s.IsEnabled AndAlso s.IsCompanyAvailable).Count()
            Return $"{allowed} / {total} Modules Allowed"
        End Get
    End Property

    ''' <summary>
    ''' Builds the tree items from the default section catalog. IsEnabled and IsCompanyAvailable are
    ''' not set here; they are filled by the first SyncFlagsToUserSections.
    ''' </summary>
    Private Sub InitUserSectionsCatalog()
        _userSectionsList = New ObservableCollection(Of UserSectionPermissionItem)()
        For Each item In CompanySectionPermissions.GetDefaultSectionCatalog()
            ' ── User Management can never be toggled off — exclude it from the configurable list ──
            If String.Equals(item.Key, "UserManagement", StringComparison.OrdinalIgnoreCase) Then Continue For
            ' Copies only descriptive fields from the catalog, so the items start from whatever
            ' defaults UserSectionPermissionItem declares until the first sync.
            _userSectionsList.Add(New UserSectionPermissionItem With {
                .Key = item.Key,
                .ParentSectionKey = item.ParentSectionKey,
                .DisplayName = item.DisplayName,
                .Category = item.Category,
                .IconKind = item.IconKind,
                .Description = item.Description
            })
        Next
    End Sub

    ''' <summary>
    ''' Points the filtered view at the current items, installs the filter and makes sure every item
    ''' reports IsEnabled changes back here.
    ''' </summary>
    Private Sub SetupUserSectionsView()
        If _userSectionsList IsNot Nothing Then
            _filteredUserSectionsView = CollectionViewSource.GetDefaultView(_userSectionsList)
            ' Assigning Filter on a WPF collection view re-evaluates it at once, so the tree is
            ' filtered as soon as this line runs.
            _filteredUserSectionsView.Filter = New Predicate(Of Object)(AddressOf FilterUserSectionItem)

            For Each item In _userSectionsList
                ' Removing before adding keeps each item at exactly one subscription when this
                ' runs more than once; removing a handler that was never attached does nothing.
                RemoveHandler item.PropertyChanged, AddressOf OnUserSectionItemPropertyChanged
                AddHandler item.PropertyChanged, AddressOf OnUserSectionItemPropertyChanged
            Next
        End If

        ' Raised even when the list is Nothing, so bindings re-read the view and the summary in
        ' both cases.
        OnPropertyChanged("FilteredUserSectionsView")
        OnPropertyChanged("ActiveUserSectionsSummary")
    End Sub

    ''' <summary>
    ''' Any switch toggled in the tree rebuilds the Edit* flags and the menu JSON. During a bulk
    ''' sync the guard in SyncUserSectionsToFlags makes these calls return at once.
    ''' </summary>
    Private Sub OnUserSectionItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "IsEnabled" Then
            SyncUserSectionsToFlags()
        End If
    End Sub

    ''' <summary>
    ''' Three tests in order: company availability (super sessions skip it), category, then text
    ''' search. An item must pass all three to appear.
    ''' </summary>
    Private Function FilterUserSectionItem(obj As Object) As Boolean
        Dim item = TryCast(obj, UserSectionPermissionItem)
        If item Is Nothing Then Return False

        ' Company admin can only see items whose company view is enabled
        If Not Me.IsSuperUser AndAlso Not item.IsCompanyAvailable Then Return False

        ' Category filter
        If Not String.IsNullOrEmpty(_userSelectedCategoryFilter) AndAlso Not String.Equals(_userSelectedCategoryFilter, "All", StringComparison.OrdinalIgnoreCase) Then
            ' The category must match exactly apart from case; for example with "Reports & Audit"
            ' chosen, an item in "Configuration" is hidden.
            If Not String.Equals(item.Category, _userSelectedCategoryFilter, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        End If

        ' Section Name/Description Search Filter
        If Not String.IsNullOrWhiteSpace(_userSectionSearchText) Then
            ' Case-insensitive substring search over display name, description and category; for
            ' example "audit" shows every item whose category is "Reports & Audit" even when its
            ' name does not contain the word.
            Dim appt = _userSectionSearchText.Trim()
            Dim matchName = item.DisplayName IsNot Nothing AndAlso item.DisplayName.IndexOf(appt, StringComparison.OrdinalIgnoreCase) >= 0
            Dim matchDesc = item.Description IsNot Nothing AndAlso item.Description.IndexOf(appt, StringComparison.OrdinalIgnoreCase) >= 0
            Dim matchCat = item.Category IsNot Nothing AndAlso item.Category.IndexOf(appt, StringComparison.OrdinalIgnoreCase) >= 0

            If Not (matchName OrElse matchDesc OrElse matchCat) Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Maps a section's parent key to the matching Edit* area switch. "RetailRate" reads
    ''' EditCanAccessRetail, and "Settings" reads the field shared with the Advance alias.
    ''' </summary>
    Private Function GetParentFlagForKey(parentSectionKey As String) As Boolean
        Select Case parentSectionKey
            Case "RetailRate" : Return Me.EditCanAccessRetail
            Case "Purchase" : Return Me.EditCanAccessPurchase
            Case "IssueSales" : Return Me.EditCanAccessIssueSales
            Case "Barcoding" : Return Me.EditCanAccessBarcoding
            Case "CreditDebitNote" : Return Me.EditCanAccessCreditDebitNote
            Case "EInvoiceEWaybill" : Return Me.EditCanAccessEInvoiceEWaybill
            Case "Refining" : Return Me.EditCanAccessRefining
            Case "Accounts" : Return Me.EditCanAccessAccounts
            Case "Reports" : Return Me.EditCanAccessReports
            Case "Settings" : Return Me.EditCanAccessSettings
            Case "GeneralSettings" : Return Me.EditCanAccessGeneralSettings
        End Select
        ' Any parent key not listed, including a Nothing key, counts as allowed.
        Return True
    End Function

    ''' <summary>
    ''' Parent-key lookup of company-level availability; it is consulted only when
    ''' _companyViewAvailabilityMap has no entry for the item's own key.
    ''' </summary>
    Private Function GetCompanyFlagForKey(parentSectionKey As String) As Boolean
        Select Case parentSectionKey
            Case "RetailRate" : Return Me.CompanyHasRetail
            Case "Purchase" : Return Me.CompanyHasPurchase
            Case "IssueSales" : Return Me.CompanyHasIssueSales
            Case "Barcoding" : Return Me.CompanyHasBarcoding
            Case "CreditDebitNote" : Return Me.CompanyHasCreditDebitNote
            Case "EInvoiceEWaybill" : Return Me.CompanyHasEInvoiceEWaybill
            Case "Refining" : Return Me.CompanyHasRefining
            Case "Accounts" : Return Me.CompanyHasAccounts
            Case "Reports" : Return Me.CompanyHasReports
            Case "Settings" : Return Me.CompanyHasSettings
            Case "GeneralSettings" : Return Me.CompanyHasGeneralSettings
        End Select
        ' Unlisted parent keys count as available to the company.
        Return True
    End Function

    ''' <summary>
    ''' Set while one direction of the tree/flag sync is running, so item change events and the
    ''' reverse sync do not feed back into each other.
    ''' </summary>
    Private _isSyncingUserSections As Boolean = False

    ''' <summary>
    ''' Pushes company availability, the Edit* area flags and the menu JSON into each tree item.
    ''' This is the flags-to-tree direction; SyncUserSectionsToFlags is the reverse.
    ''' </summary>
    Private Sub SyncFlagsToUserSections()
        ' Skips entirely when the tree does not exist or a sync is already in progress.
        If _userSectionsList Is Nothing OrElse _isSyncingUserSections Then Return
        _isSyncingUserSections = True

        ' Parse current menu permissions JSON
        Dim permissionsMap = CompanySectionPermissions.ParseMenuPermissions(_editMenuPermissionsJson)

        ' Role determines bypass for area access locks and child visibility
        Dim bypassAreaLock As Boolean = String.Equals(Me.EditUserRole, "ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                                       String.Equals(Me.EditUserRole, "COMPANY_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                                       String.Equals(Me.EditUserRole, "COMPANY ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                                       String.Equals(Me.EditUserRole, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                                       String.Equals(Me.EditUserRole, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                                       String.Equals(Me.EditUserRole, "SUPER", StringComparison.OrdinalIgnoreCase) OrElse
                                       String.Equals(Me.EditUserName, "admin", StringComparison.OrdinalIgnoreCase)

        ' Availability is decided first, because an unavailable item is forced off whatever the
        ' user's flags or JSON say.
        For Each item In _userSectionsList
            Dim isCompany As Boolean = GetCompanyFlagForKey(item.ParentSectionKey)
            ' A per-key entry from the availability map overrides the parent-level company flag,
            ' so one view can be hidden while its parent area stays available.
            If _companyViewAvailabilityMap IsNot Nothing AndAlso _companyViewAvailabilityMap.ContainsKey(item.Key) Then
                isCompany = _companyViewAvailabilityMap(item.Key)
            End If
            item.IsCompanyAvailable = isCompany

            If Not isCompany Then
                item.IsEnabled = False
            Else
                ' Admin-type roles, or the username "admin", ignore the Edit* area switches, so
                ' their sections follow only the JSON and company availability.
                Dim parentAllowed As Boolean = bypassAreaLock OrElse GetParentFlagForKey(item.ParentSectionKey)

                Dim menuAllowed As Boolean = True
                ' An explicit False in the JSON always turns the item off, while an explicit True
                ' or a missing key falls back to the parent flag. For example, a SALES_USER with
                ' Accounts off and an Accounts item set to true stays off, but the same item under
                ' role ADMIN turns on.
                If permissionsMap IsNot Nothing AndAlso permissionsMap.TryGetValue(item.Key, menuAllowed) Then
                    ' If explicitly stated false, it's disabled. Otherwise, enable if parent allows it.
                    item.IsEnabled = If(menuAllowed, parentAllowed, False)
                Else
                    ' No explicit JSON setting -> use parent flag
                    item.IsEnabled = parentAllowed
                End If
            End If
        Next

        ' The guard is cleared before the category check below, because assigning
        ' UserSelectedCategoryFilter refreshes the view and must not be blocked.
        _isSyncingUserSections = False

        ' Prevent selecting empty tabs visually
        If Not Me.IsCategoryAll AndAlso Not HasVisibleItemsInCategory(_userSelectedCategoryFilter) Then
            ' If the chosen category no longer has any visible items after this sync, the filter
            ' falls back to "All" so the tree is not left empty.
            UserSelectedCategoryFilter = "All"
        End If

        If _filteredUserSectionsView IsNot Nothing Then
            _filteredUserSectionsView.Refresh()
        End If
        ' Summary and category flags depend on the IsEnabled and IsCompanyAvailable values just
        ' written, so they are re-raised here.
        OnPropertyChanged("ActiveUserSectionsSummary")
        OnPropertyChanged("HasCategoryRetail")
        OnPropertyChanged("HasCategoryWholesale")
        OnPropertyChanged("HasCategoryAccounts")
        OnPropertyChanged("HasCategoryReports")
        OnPropertyChanged("HasCategoryConfig")
    End Sub

    ''' <summary>
    ''' Rebuilds the menu JSON and the Edit* area flags from the tree. An area is on when any of its
    ''' child items is on and company-available.
    ''' </summary>
    Private Sub SyncUserSectionsToFlags()
        If _userSectionsList Is Nothing OrElse _isSyncingUserSections Then Return
        _isSyncingUserSections = True

        ' Reconstruct permissions map from individual section selections
        Dim permissionsMap As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        For Each item In _userSectionsList
            ' Every item gets an entry, so the saved JSON lists each catalog key except
            ' UserManagement; an unavailable item is always written as false.
            permissionsMap(item.Key) = (item.IsEnabled AndAlso item.IsCompanyAvailable)
        Next

        ' Update property inside ViewModel
        _editMenuPermissionsJson = CompanySectionPermissions.SerializeMenuPermissions(permissionsMap)

        ' Infer root section flags from items
        Me._editCanAccessRetail = _userSectionsList.Any(Function(x) x.ParentSectionKey = "RetailRate" AndAlso x.IsEnabled AndAlso x.IsCompanyAvailable)
        Me._editCanAccessPurchase = _userSectionsList.Any(Function(x) x.ParentSectionKey = "Purchase" AndAlso x.IsEnabled AndAlso x.IsCompanyAvailable)
        Me._editCanAccessIssueSales = _userSectionsList.Any(Function(x) x.ParentSectionKey = "IssueSales" AndAlso x.IsEnabled AndAlso x.IsCompanyAvailable)
        Me._editCanAccessBarcoding = _userSectionsList.Any(Function(x) x.ParentSectionKey = "Barcoding" AndAlso x.IsEnabled AndAlso x.IsCompanyAvailable)
        Me._editCanAccessCreditDebitNote = _userSectionsList.Any(Function(x) x.ParentSectionKey = "CreditDebitNote" AndAlso x.IsEnabled AndAlso x.IsCompanyAvailable)
        Me._editCanAccessEInvoiceEWaybill = _userSectionsList.Any(Function(x) x.ParentSectionKey = "EInvoiceEWaybill" AndAlso x.IsEnabled AndAlso x.IsCompanyAvailable)
        Me._editCanAccessRefining = _userSectionsList.Any(Function(x) x.ParentSectionKey = "Refining" AndAlso x.IsEnabled AndAlso x.IsCompanyAvailable)
        Me._editCanAccessAccounts = _userSectionsList.Any(Function(x) x.ParentSectionKey = "Accounts" AndAlso x.IsEnabled AndAlso x.IsCompanyAvailable)
        Me._editCanAccessReports = _userSectionsList.Any(Function(x) x.ParentSectionKey = "Reports" AndAlso x.IsEnabled AndAlso x.IsCompanyAvailable)
        Me._editCanAccessSettings = _userSectionsList.Any(Function(x) x.ParentSectionKey = "Settings" AndAlso x.IsEnabled AndAlso x.IsCompanyAvailable)
        ' UserManagement flag is always treated as enabled — not driven by section items
        Me._editCanAccessGeneralSettings = _userSectionsList.Any(Function(x) x.ParentSectionKey = "GeneralSettings" AndAlso x.IsEnabled AndAlso x.IsCompanyAvailable)

        ' The fields above were written directly, bypassing the property setters, so each area's
        ' change notification is raised here by hand.
        OnPropertyChanged("EditCanAccessRetail")
        OnPropertyChanged("EditCanAccessPurchase")
        OnPropertyChanged("EditCanAccessIssueSales")
        OnPropertyChanged("EditCanAccessBarcoding")
        OnPropertyChanged("EditCanAccessCreditDebitNote")
        OnPropertyChanged("EditCanAccessEInvoiceEWaybill")
        OnPropertyChanged("EditCanAccessRefining")
        OnPropertyChanged("EditCanAccessAccounts")
        OnPropertyChanged("EditCanAccessReports")
        OnPropertyChanged("EditCanAccessSettings")
        ' EditCanAccessUserManagement intentionally excluded — always True, not driven by section items
        OnPropertyChanged("EditCanAccessGeneralSettings")

        ' Cleared before the category fallback and refresh for the same reason as in
        ' SyncFlagsToUserSections.
        _isSyncingUserSections = False

        If Not Me.IsCategoryAll AndAlso Not HasVisibleItemsInCategory(_userSelectedCategoryFilter) Then
            UserSelectedCategoryFilter = "All"
        End If

        If _filteredUserSectionsView IsNot Nothing Then
            _filteredUserSectionsView.Refresh()
        End If
        OnPropertyChanged("ActiveUserSectionsSummary")
        OnPropertyChanged("HasCategoryRetail")
        OnPropertyChanged("HasCategoryWholesale")
        OnPropertyChanged("HasCategoryAccounts")
        OnPropertyChanged("HasCategoryReports")
        OnPropertyChanged("HasCategoryConfig")
    End Sub

    ''' <summary>
    ''' Sets the role and switches tree items on or off by parent area, never enabling an item that
    ''' the companies do not make available. Each item change triggers its own reverse sync; the
    ''' final call makes sure the flags and JSON reflect the complete preset.
    ''' </summary>
    Public Sub ApplyRolePreset(roleName As String)
        ' Without the tree there is nothing to set, so even the role is left unchanged.
        If _userSectionsList Is Nothing Then Return
        Me.EditUserRole = roleName

        ' Matching ignores case. Roles not listed, such as "USER" or "VIEWER_X", fall through to
        ' Case Else.
        Select Case roleName.ToUpperInvariant()
            Case "ADMIN", "COMPANY_ADMIN", "SUPER_ADMIN"
                For Each item In _userSectionsList
                    ' Every available item is switched on and every unavailable one off, so
                    ' admin-type presets mirror company availability exactly.
                    item.IsEnabled = item.IsCompanyAvailable
                Next
                Me.UserMessage = $"Applied '{roleName}' role preset: all company-enabled modules activated."

            Case "ACCOUNTANT"
                For Each item In _userSectionsList
                    Select Case item.ParentSectionKey
                        ' For example, under ACCOUNTANT an available Reports item turns on, while
                        ' a Purchase item turns off even if the company offers it.
                        Case "Accounts", "Reports", "CreditDebitNote", "GeneralSettings"
                            item.IsEnabled = item.IsCompanyAvailable
                        Case Else
                            item.IsEnabled = False
                    End Select
                Next
                Me.UserMessage = "Applied 'ACCOUNTANT' role preset: Financial Accounts, Notes, and Reports activated."

            Case "SALES_USER"
                For Each item In _userSectionsList
                    Select Case item.ParentSectionKey
                        Case "RetailRate", "IssueSales", "CreditDebitNote", "EInvoiceEWaybill", "Reports"
                            item.IsEnabled = item.IsCompanyAvailable
                        Case Else
                            item.IsEnabled = False
                    End Select
                Next
                Me.UserMessage = "Applied 'SALES_USER' role preset: Retail POS, Sales, Notes & Reports activated."

            Case "PURCHASE_USER"
                For Each item In _userSectionsList
                    Select Case item.ParentSectionKey
                        Case "Purchase", "Barcoding", "CreditDebitNote", "Refining", "Reports"
                            item.IsEnabled = item.IsCompanyAvailable
                        Case Else
                            item.IsEnabled = False
                    End Select
                Next
                Me.UserMessage = "Applied 'PURCHASE_USER' role preset: Purchase, Barcoding, Notes & Refining activated."

            Case "VIEWER"
                For Each item In _userSectionsList
                    Select Case item.ParentSectionKey
                        Case "Reports"
                            item.IsEnabled = item.IsCompanyAvailable
                        Case Else
                            item.IsEnabled = False
                    End Select
                Next
                Me.UserMessage = "Applied 'VIEWER' role preset: Read-only Reports & Audit access activated."

            ' Default preset for any other role: retail, sales, notes, e-invoice, reports and
            ' general settings, each limited by company availability.
            Case Else
                For Each item In _userSectionsList
                    Select Case item.ParentSectionKey
                        Case "RetailRate", "IssueSales", "CreditDebitNote", "EInvoiceEWaybill", "Reports", "GeneralSettings"
                            item.IsEnabled = item.IsCompanyAvailable
                        Case Else
                            item.IsEnabled = False
                    End Select
                Next
                Me.UserMessage = $"Applied '{roleName}' role default permissions."
        End Select

        ' Rebuilds the menu JSON and area flags once more so they reflect the full preset, not
        ' just the last item changed.
        SyncUserSectionsToFlags()
    End Sub

    ''' <summary>
    ''' Turns on only items the companies make available. When the filtered view exists, only items
    ''' passing the current category and search filters are touched.
    ''' </summary>
    Private Sub ExecuteSelectAllUserSections()
        If _filteredUserSectionsView IsNot Nothing Then
            ' Enumerating the collection view yields only items that pass FilterUserSectionItem,
            ' so hidden items keep their current state.
            For Each item As UserSectionPermissionItem In _filteredUserSectionsView
                If item.IsCompanyAvailable Then item.IsEnabled = True
            Next
        ElseIf _userSectionsList IsNot Nothing Then
            For Each item In _userSectionsList
                If item.IsCompanyAvailable Then item.IsEnabled = True
            Next
        End If
        SyncUserSectionsToFlags()
        Me.UserMessage = "All visible sections enabled."
    End Sub

    ''' <summary>
    ''' Turns off only the items currently visible through the filter, falling back to the whole
    ''' list when no view exists.
    ''' </summary>
    Private Sub ExecuteClearAllUserSections()
        If _filteredUserSectionsView IsNot Nothing Then
            For Each item As UserSectionPermissionItem In _filteredUserSectionsView
                item.IsEnabled = False
            Next
        ElseIf _userSectionsList IsNot Nothing Then
            For Each item In _userSectionsList
                item.IsEnabled = False
            Next
        End If
        SyncUserSectionsToFlags()
        Me.UserMessage = "All visible sections disabled."
    End Sub

    ''' <summary>
    ''' Discards unsaved switch changes by copying the selected user's stored flags and menu JSON
    ''' back, then rebuilding the tree. Name, password, role and company ticks are not touched; with
    ''' no selection it does nothing.
    ''' </summary>
    Private Sub ExecuteResetUserPermissions()
        If Me.SelectedUser IsNot Nothing Then
            ' Restore flags from active user model settings
            Me.EditCanAccessRetail = Me.SelectedUser.CanAccessRetail
            Me.EditCanAccessPurchase = Me.SelectedUser.CanAccessPurchase
            Me.EditCanAccessIssueSales = Me.SelectedUser.CanAccessIssueSales
            Me.EditCanAccessBarcoding = Me.SelectedUser.CanAccessBarcoding
            Me.EditCanAccessCreditDebitNote = Me.SelectedUser.CanAccessCreditDebitNote
            Me.EditCanAccessEInvoiceEWaybill = Me.SelectedUser.CanAccessEInvoiceEWaybill
            Me.EditCanAccessReports = Me.SelectedUser.CanAccessReports
            Me.EditCanAccessAccounts = Me.SelectedUser.CanAccessAccounts
            Me.EditCanAccessRefining = Me.SelectedUser.CanAccessRefining
            Me.EditCanAccessSettings = Me.SelectedUser.CanAccessSettings
            Me.EditCanAccessGeneralSettings = Me.SelectedUser.CanAccessGeneralSettings
            ' The JSON must be restored before the sync below, because SyncFlagsToUserSections
            ' reads it for each item.
            _editMenuPermissionsJson = If(Me.SelectedUser.MenuPermissionsJson, "")

            ' Rebuilds the tree from the restored flags, applying current company availability
            ' again.
            SyncFlagsToUserSections()
            Me.UserMessage = $"Reset permissions to saved values for '{Me.SelectedUser.UserName}'."
        End If
    End Sub

    Private _userMessage As String = ""
    ''' <summary>
    ''' Status text for the panel; HasUserMessage is raised with it because that flag depends on the
    ''' same field.
    ''' </summary>
    Public Property UserMessage As String
        Get
            Return _userMessage
        End Get
        Set(value As String)
            Me.SetProperty(_userMessage, value, "UserMessage")
            OnPropertyChanged("HasUserMessage")
        End Set
    End Property

    Public ReadOnly Property HasUserMessage As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(_userMessage)
        End Get
    End Property

    Private _userMessageType As String = "Success"
    ''' <summary>
    ''' SaveUser, DeleteUser and LoadUsers set "Success" or "Error"; the value persists until one of
    ''' them writes it again.
    ''' </summary>
    Public Property UserMessageType As String
        Get
            Return _userMessageType
        End Get
        Set(value As String)
            Me.SetProperty(_userMessageType, value, "UserMessageType")
        End Set
    End Property

    ' Commands
    Private _saveUserCommand As ICommand
    ''' <summary>
    ''' Created on first read and reused afterwards.
    ''' </summary>
    Public ReadOnly Property SaveUserCommand As ICommand
        Get
            If _saveUserCommand Is Nothing Then
                _saveUserCommand = New RelayCommand(Sub() SaveUser())
            End If
            Return _saveUserCommand
        End Get
    End Property

    Private _deleteUserCommand As ICommand
    Public ReadOnly Property DeleteUserCommand As ICommand
        Get
            If _deleteUserCommand Is Nothing Then
                _deleteUserCommand = New RelayCommand(Sub() DeleteUser())
            End If
            Return _deleteUserCommand
        End Get
    End Property

    Private _newUserCommand As ICommand
    Public ReadOnly Property NewUserCommand As ICommand
        Get
            If _newUserCommand Is Nothing Then
                _newUserCommand = New RelayCommand(Sub() ClearUserForm())
            End If
            Return _newUserCommand
        End Get
    End Property

    ''' <summary>
    ''' Reads a boolean column, returning defaultVal when the row is Nothing, the column is missing,
    ''' the value is DBNull or conversion fails.
    ''' </summary>
    Private Function GetBool(row As DataRow, colName As String, Optional defaultVal As Boolean = True) As Boolean
        If row Is Nothing OrElse Not row.Table.Columns.Contains(colName) OrElse IsDBNull(row(colName)) Then
            Return defaultVal
        End If
        Try
            ' Numeric values convert as zero to False and anything else to True; a string such as
            ' "yes" throws on conversion and yields defaultVal.
            Return Convert.ToBoolean(row(colName))
        Catch
            Return defaultVal
        End Try
    End Function

    ''' <summary>
    ''' Reloads the company list. Handlers are detached from the old items first so cleared items no
    ''' longer trigger availability recomputes.
    ''' </summary>
    Private Sub LoadMetadata()
        Try
            For Each item In _companiesList
                RemoveHandler item.PropertyChanged, AddressOf OnCompanyItemPropertyChanged
            Next
            _companiesList.Clear()
            Dim db As New GarsaVia.DBHelper()
            ' The metadata call passes an empty parameter string, and only the first table of the
            ' result is read.
            Dim ds = db.MySelectSP_mysql("COMMON", "sp_Ctrl_GetMetadata", "")

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim comp = New UserCompanyAssignmentModel With {
                        .CompanyId = Convert.ToInt32(row("CompanyId")),
                        .CompanyCode = row("CompanyCode").ToString(),
                        .CompanyName = row("CompanyName").ToString(),
                        .DatabaseName = row("DatabaseName").ToString(),
                        .IsSelected = False
                    }
                    ' Attached before the item is added, so ticking a company in the UI recomputes
                    ' section availability.
                    AddHandler comp.PropertyChanged, AddressOf OnCompanyItemPropertyChanged
                    _companiesList.Add(comp)
                Next
            End If
        Catch ex As Exception
            ' Fallback dummy records if DB fetch fails
            If _companiesList.Count = 0 Then
                ' The fixed fallback companies are used only when the list is still empty after
                ' the failure; if some rows had loaded before the error, those are kept instead.
                Dim defaults = New List(Of UserCompanyAssignmentModel) From {
                    New UserCompanyAssignmentModel With {.CompanyId = 1, .CompanyCode = "JEWELLERY", .CompanyName = "Jewellery", .DatabaseName = "jewellery", .IsSelected = False},
                    New UserCompanyAssignmentModel With {.CompanyId = 2, .CompanyCode = "NORTHGEM", .CompanyName = "Northgem", .DatabaseName = "northgem", .IsSelected = False},
                    New UserCompanyAssignmentModel With {.CompanyId = 3, .CompanyCode = "BRIGHTSTONE", .CompanyName = "Brightstone Gems", .DatabaseName = "brightstone", .IsSelected = False}
                }
                For Each d In defaults
                    AddHandler d.PropertyChanged, AddressOf OnCompanyItemPropertyChanged
                    _companiesList.Add(d)
                Next
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Any IsSelected change recomputes availability, and through it the tree.
    ''' </summary>
    Private Sub OnCompanyItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "IsSelected" Then
            UpdateCompanySectionAvailability()
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the section-level availability from the DB.
    ''' Called when the company selection or the selected user changes.
    ''' </summary>
    Public Sub UpdateCompanySectionAvailability()
        ' Fetch section permissions from DB — keep the previous map if this fails
        Try
            ' Reloads every company's section settings on each call; on failure the previous map
            ' is kept, or an empty one is used the first time.
            _companySectionsMap = CompanySectionService.GetAllCompanySections()
        Catch
            If _companySectionsMap Is Nothing Then
                _companySectionsMap = New Dictionary(Of Integer, CompanySectionPermissions)()
            End If
        End Try

        ' The UI ticks come first; the fallbacks below run only when none are ticked.
        Dim selectedCompanyIds As New List(Of Integer)
        For Each comp In _companiesList
            If comp.IsSelected Then
                selectedCompanyIds.Add(comp.CompanyId)
            End If
        Next

        ' Fallback: if no companies are selected in the UI (e.g. brand-new record or very early binding),
        ' we look for the assigned companies from the selected user OR use the session's current company.
        If selectedCompanyIds.Count = 0 Then
            Dim targetCompanyId As Integer = 0
            Dim targetCompanyCode As String = Nothing

            ' For a non-super session the session company is used: first by matching id or
            ' code/name in the list, otherwise by the raw session id when it is positive.
            If Not Me.IsSuperUser Then
                ' Standard Company user active session lock
                If System.Windows.Application.Current.Resources.Contains("CurrentCompanyId") AndAlso System.Windows.Application.Current.Resources("CurrentCompanyId") IsNot Nothing Then
                    Integer.TryParse(System.Windows.Application.Current.Resources("CurrentCompanyId").ToString(), targetCompanyId)
                End If
                targetCompanyCode = TryCast(System.Windows.Application.Current.Resources("CurrentCompany"), String)

                ' Find matching company in the dropdown collection to get definite CompanyId
                Dim matchComp = _companiesList.FirstOrDefault(Function(c) (targetCompanyId > 0 AndAlso c.CompanyId = targetCompanyId) OrElse (Not String.IsNullOrWhiteSpace(targetCompanyCode) AndAlso (c.CompanyCode.Equals(targetCompanyCode, StringComparison.OrdinalIgnoreCase) OrElse c.CompanyName.Equals(targetCompanyCode, StringComparison.OrdinalIgnoreCase))))
                ' A list match wins; for example session code "ABC" matching a company with code
                ' "abc" gives that company's id even when no session id is set.
                If matchComp IsNot Nothing Then
                    selectedCompanyIds.Add(matchComp.CompanyId)
                ElseIf targetCompanyId > 0 Then
                    selectedCompanyIds.Add(targetCompanyId)
                End If
            Else
                ' Superuser viewing a user. Load user's assigned companies to show section availability
                If SelectedUser IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SelectedUser.AssignedCompanyIds) Then
                    ' A super session with nothing ticked falls back to the selected user's stored
                    ' ids; parts that are not positive integers are skipped.
                    Dim idParts = SelectedUser.AssignedCompanyIds.Split(","c)
                    For Each part In idParts
                        Dim temp = 0
                        If Integer.TryParse(part.Trim(), temp) AndAlso temp > 0 Then
                            selectedCompanyIds.Add(temp)
                        End If
                    Next
                End If
            End If
        End If

        ' With no company found at all, every section is treated as available, so nothing is
        ' hidden or forced off.
        If selectedCompanyIds.Count = 0 Then
            CompanyHasRetail = True
            CompanyHasPurchase = True
            CompanyHasIssueSales = True
            CompanyHasBarcoding = True
            CompanyHasCreditDebitNote = True
            CompanyHasEInvoiceEWaybill = True
            CompanyHasReports = True
            CompanyHasAccounts = True
            CompanyHasRefining = True
            CompanyHasSettings = True
            CompanyHasUserManagement = True
            CompanyHasGeneralSettings = True
            ' Every catalog key, including UserManagement, is marked available so the map
            ' overrides nothing.
            _companyViewAvailabilityMap.Clear()
            For Each item In CompanySectionPermissions.GetDefaultSectionCatalog()
                _companyViewAvailabilityMap(item.Key) = True
            Next
            ' The tree is synced before the early return so the all-available state reaches the
            ' items.
            SyncFlagsToUserSections()
            Return
        End If

        ' Each flag starts False and becomes True if any selected company enables the area, so
        ' availability is the union across companies.
        Dim hasRetail As Boolean = False
        Dim hasPurchase As Boolean = False
        Dim hasIssueSales As Boolean = False
        Dim hasBarcoding As Boolean = False
        Dim hasCreditDebitNote As Boolean = False
        Dim hasEInvoiceEWaybill As Boolean = False
        Dim hasReports As Boolean = False
        Dim hasAccounts As Boolean = False
        Dim hasRefining As Boolean = False
        Dim hasSettings As Boolean = False
        Dim hasUserManagement As Boolean = False
        Dim hasGeneralSettings As Boolean = False

        Dim defaultCatalog As List(Of CompanySectionItem) = CompanySectionPermissions.GetDefaultSectionCatalog()
        ' Every catalog key starts unavailable; a key becomes available below only if at least one
        ' selected company enables that view.
        _companyViewAvailabilityMap.Clear()
        For Each item In defaultCatalog
            _companyViewAvailabilityMap(item.Key) = False
        Next

        For Each compId In selectedCompanyIds
            Dim sectionPerms As CompanySectionPermissions = Nothing
            ' Companies missing from the bulk map are fetched one by one and cached in the map for
            ' later items.
            If _companySectionsMap IsNot Nothing AndAlso _companySectionsMap.ContainsKey(compId) Then
                sectionPerms = _companySectionsMap(compId)
            Else
                sectionPerms = CompanySectionService.GetCompanySections(compId)
                If _companySectionsMap IsNot Nothing Then
                    _companySectionsMap(compId) = sectionPerms
                End If
            End If

            ' A company with no section settings contributes nothing, so it cannot make any
            ' section available.
            If sectionPerms Is Nothing Then Continue For

            If sectionPerms.CanAccessRetail Then hasRetail = True
            If sectionPerms.CanAccessPurchase Then hasPurchase = True
            If sectionPerms.CanAccessIssueSales Then hasIssueSales = True
            If sectionPerms.CanAccessBarcoding Then hasBarcoding = True
            If sectionPerms.CanAccessCreditDebitNote Then hasCreditDebitNote = True
            If sectionPerms.CanAccessEInvoiceEWaybill Then hasEInvoiceEWaybill = True
            If sectionPerms.CanAccessReports Then hasReports = True
            If sectionPerms.CanAccessAccounts Then hasAccounts = True
            If sectionPerms.CanAccessRefining Then hasRefining = True
            If sectionPerms.CanAccessSettings Then hasSettings = True
            If sectionPerms.CanAccessUserManagement Then hasUserManagement = True
            If sectionPerms.CanAccessGeneralSettings Then hasGeneralSettings = True

            ' For example, with companies 1 and 3 selected, a view enabled only in company 3 is
            ' still available; it stays unavailable only when neither enables it.
            For Each item In defaultCatalog
                If sectionPerms.IsViewEnabled(item.Key, item.ParentSectionKey) Then
                    _companyViewAvailabilityMap(item.Key) = True
                End If
            Next
        Next

        ' UserManagement is always company-available — no DB section can disable it
        CompanyHasRetail            = hasRetail
        ' Assigned through the properties so bindings that show company availability update.
        CompanyHasPurchase          = hasPurchase
        CompanyHasIssueSales        = hasIssueSales
        CompanyHasBarcoding         = hasBarcoding
        CompanyHasCreditDebitNote   = hasCreditDebitNote
        CompanyHasEInvoiceEWaybill  = hasEInvoiceEWaybill
        CompanyHasReports           = hasReports
        CompanyHasAccounts          = hasAccounts
        CompanyHasRefining          = hasRefining
        CompanyHasSettings          = hasSettings
        CompanyHasUserManagement    = hasUserManagement
        CompanyHasGeneralSettings   = hasGeneralSettings

        ' ── Ensure disabled sections cannot be permitted by the user ──
        If Not CompanyHasRetail Then EditCanAccessRetail = False
        ' An area the companies do not offer is forced off in the user's edit flags, so it cannot
        ' be saved as allowed.
        If Not CompanyHasPurchase Then EditCanAccessPurchase = False
        If Not CompanyHasIssueSales Then EditCanAccessIssueSales = False
        If Not CompanyHasBarcoding Then EditCanAccessBarcoding = False
        If Not CompanyHasCreditDebitNote Then EditCanAccessCreditDebitNote = False
        If Not CompanyHasEInvoiceEWaybill Then EditCanAccessEInvoiceEWaybill = False
        If Not CompanyHasReports Then EditCanAccessReports = False
        If Not CompanyHasAccounts Then EditCanAccessAccounts = False
        If Not CompanyHasRefining Then EditCanAccessRefining = False
        If Not CompanyHasSettings Then EditCanAccessSettings = False
        If Not CompanyHasUserManagement Then EditCanAccessUserManagement = False
        If Not CompanyHasGeneralSettings Then EditCanAccessGeneralSettings = False

        ' Sync section-level availability into the treeview items
        SyncFlagsToUserSections()
    End Sub

    ''' <summary>
    ''' Reloads users for the current session and reapplies the search filter. Non-super sessions
    ''' see only users of their session company and never super-type accounts.
    ''' </summary>
    Public Sub LoadUsers()
        Try
            _usersList.Clear()

            ' Fetch all menu permissions in one go from the control schema
            Dim allMenuPerms As Dictionary(Of Integer, String) = Nothing
            Try
                ' One bulk fetch of every user's menu JSON; if it fails an empty map is used and
                ' each row's own column is tried instead.
                allMenuPerms = CompanySectionService.GetAllUserMenuPermissions()
            Catch
                allMenuPerms = New Dictionary(Of Integer, String)()
            End Try

            Dim db As New GarsaVia.DBHelper()
            ' The read operation sends the full parameter set with placeholder values; only
            ' p_OpMode selects the read.
            Dim ds = db.MySelectSP_mysql("COMMON", "sp_Ctrl_ManageUsers", GarsaVia.Utilities.SerializeJson(New Dictionary(Of String, Object) From {
                {"p_OpMode", "SELECT_USERS"},
                {"p_UserId", 0},
                {"p_UserName", ""},
                {"p_Password", ""},
                {"p_UserRole", ""},
                {"p_IsActive", 1},
                {"p_CompanyIds", ""},
                {"p_CanRetail", 1},
                {"p_CanPurchase", 1},
                {"p_CanSales", 1},
                {"p_CanBarcode", 1},
                {"p_CanNote", 1},
                {"p_CanEInvoice", 1},
                {"p_CanReports", 1},
                {"p_CanAccounts", 1},
                {"p_CanRefining", 1},
                {"p_CanSettings", 1},
                {"p_CanUserMgmt", 1},
                {"p_CanGeneralSettings", 1},
                {"p_PasswordHash", ""},
                {"p_PasswordSalt", ""}
            }))

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                ' Read once for all rows; if the resource is missing, Convert.ToString yields an
                ' empty string.
                Dim sessionCompanyId = Convert.ToString(System.Windows.Application.Current.Resources("CurrentCompanyId"))
                For Each row As DataRow In ds.Tables(0).Rows
                    ' A missing or DBNull id becomes 0, which non-super sessions then skip below.
                    Dim uId As Integer = If(row.Table.Columns.Contains("UserId") AndAlso Not IsDBNull(row("UserId")), Convert.ToInt32(row("UserId")), 0)
                    Dim uName As String = If(row.Table.Columns.Contains("UserName") AndAlso Not IsDBNull(row("UserName")), row("UserName").ToString().Trim(), "")
                    ' A missing or DBNull role becomes "USER"; a present value is trimmed.
                    Dim uRole As String = If(Not row.Table.Columns.Contains("UserRole") OrElse IsDBNull(row("UserRole")), "USER", row("UserRole").ToString().Trim())

                    ' Hide SUPER_ADMIN records from company admins
                    If (uId = 0 OrElse
                        String.Equals(uRole, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                        String.Equals(uRole, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                        String.Equals(uRole, "SUPER", StringComparison.OrdinalIgnoreCase) OrElse
                        String.Equals(uName, "Super", StringComparison.OrdinalIgnoreCase)) AndAlso Not Me.IsSuperUser Then
                        ' Super-type rows, id 0 rows and the "Super" username are skipped only for
                        ' non-super sessions.
                        Continue For
                    End If

                    ' Company admins see the users of their own company only
                    If Not Me.IsSuperUser AndAlso Not If(row.Table.Columns.Contains("AssignedCompanyIds") AndAlso Not IsDBNull(row("AssignedCompanyIds")), row("AssignedCompanyIds").ToString(), "").Split(","c).Contains(sessionCompanyId) Then
                        ' The id list is split on commas without trimming. With session id "2",
                        ' "1,2" is kept but "1, 2" is skipped; with an empty session id only users
                        ' with an empty list match.
                        Continue For
                    End If

                    Dim menuPerms As String = ""
                    ' Use batched result if available
                    If allMenuPerms IsNot Nothing AndAlso allMenuPerms.ContainsKey(uId) Then
                        ' The bulk result wins over the row's own MenuPermissions column.
                        menuPerms = allMenuPerms(uId)
                    ElseIf row.Table.Columns.Contains("MenuPermissions") AndAlso Not IsDBNull(row("MenuPermissions")) Then
                        menuPerms = Convert.ToString(row("MenuPermissions"))
                    End If

                    ' Password is always left empty, so existing passwords are never shown;
                    ' missing boolean columns default to True and a missing companies list shows
                    ' "None".
                    Dim modelItem = New UserModel With {
                        .UserId = uId,
                        .UserName = uName,
                        .Password = "",
                        .UserRole = If(String.IsNullOrWhiteSpace(uRole), "USER", uRole),
                        .IsActive = GetBool(row, "IsActive", True),
                        .CreatedAt = If(row.Table.Columns.Contains("CreatedAt") AndAlso Not IsDBNull(row("CreatedAt")), Convert.ToDateTime(row("CreatedAt")).ToString("dd-MM-yyyy"), ""),
                        .AssignedCompaniesList = If(row.Table.Columns.Contains("AssignedCompaniesList") AndAlso Not IsDBNull(row("AssignedCompaniesList")), row("AssignedCompaniesList").ToString(), "None"),
                        .AssignedCompanyIds = If(row.Table.Columns.Contains("AssignedCompanyIds") AndAlso Not IsDBNull(row("AssignedCompanyIds")), row("AssignedCompanyIds").ToString(), ""),
                        .CanAccessRetail = GetBool(row, "CanAccessRetail", True),
                        .CanAccessPurchase = GetBool(row, "CanAccessPurchase", True),
                        .CanAccessIssueSales = GetBool(row, "CanAccessIssueSales", True),
                        .CanAccessBarcoding = GetBool(row, "CanAccessBarcoding", True),
                        .CanAccessCreditDebitNote = GetBool(row, "CanAccessCreditDebitNote", True),
                        .CanAccessEInvoiceEWaybill = GetBool(row, "CanAccessEInvoiceEWaybill", True),
                        .CanAccessReports = GetBool(row, "CanAccessReports", True),
                        .CanAccessAccounts = GetBool(row, "CanAccessAccounts", True),
                        .CanAccessRefining = GetBool(row, "CanAccessRefining", True),
                        .CanAccessSettings = GetBool(row, "CanAccessSettings", True),
                        .CanAccessUserManagement = GetBool(row, "CanAccessUserManagement", True),
                        .CanAccessGeneralSettings = GetBool(row, "CanAccessGeneralSettings", True),
                        .MenuPermissionsJson = menuPerms
                    }

                    _usersList.Add(modelItem)
                Next
            End If

            ' Keeps the current search applied and the counter correct after the list was rebuilt.
            ApplyFilter()

        Catch ex As Exception
            ' A failure leaves whatever rows were added before it in the list.
            UserMessage = "Error loading users: " & ex.Message
            UserMessageType = "Error"
        End Try
    End Sub

    ''' <summary>
    ''' Validates the form, works out company ids, writes the user, then saves the menu JSON under
    ''' the returned id. If the edited account is the logged-in user, the live menu is refreshed; it
    ''' then reloads the list and clears the form.
    ''' </summary>
    Public Sub SaveUser()
        If Not Me.CanManageUsers Then
            UserMessage = "Access Denied: Only Super User or Company Admin can create or modify users."
            UserMessageType = "Error"
            Return
        End If

        ' Each failed check sets an error message and returns before anything is written.
        If String.IsNullOrWhiteSpace(EditUserName) Then
            UserMessage = "Username is required."
            UserMessageType = "Error"
            Return
        End If

        ' The reserved name is refused whatever the session's own privileges.
        If EditUserName.Trim().Equals("Super", StringComparison.OrdinalIgnoreCase) Then
            UserMessage = "Username 'Super' is reserved for system developers."
            UserMessageType = "Error"
            Return
        End If

        ' A user's password is not read back: left blank, an existing user's stored password is kept
        If String.IsNullOrWhiteSpace(EditPassword) AndAlso EditUserId <= 0 Then
            ' Only new users (EditUserId zero or below) need a password; an existing user may
            ' leave it blank.
            UserMessage = "Password is required."
            UserMessageType = "Error"
            Return
        End If

        ' ── Company Admin cannot create/promote a user to SUPER_ADMIN role ──
        If Not Me.IsSuperUser Then
            ' Non-super sessions may not assign any super-type role; the user list offered to them
            ' omits SUPER_ADMIN, and this check covers roles typed or set by other means.
            If String.Equals(EditUserRole, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(EditUserRole, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(EditUserRole, "SUPER", StringComparison.OrdinalIgnoreCase) Then
                UserMessage = "Validation Error: Company Admin cannot create or assign a Super Admin account."
                UserMessageType = "Error"
                Return
            End If
        End If

        ' Explicit safety check for Super user modification
        If Not Me.IsSuperUser AndAlso SelectedUser IsNot Nothing AndAlso SelectedUser.UserName.Equals("Super", StringComparison.OrdinalIgnoreCase) Then
            ' Only a super session may change the account named "Super".
            UserMessage = "Only a Super User can modify the 'Super' user account."
            UserMessageType = "Error"
            Return
        End If

        Dim companyIdsStr As String = ""
        ' A super session must tick at least one company; the ticked ids become the assignment.
        If Me.IsSuperUser Then
            ' Super user can assign any set of companies; a user must belong to at least one
            Dim selIds = _companiesList.Where(Function(c) c.IsSelected).Select(Function(c) c.CompanyId.ToString()).ToList()
            If selIds.Count = 0 Then
                UserMessage = "Please select at least one company for this user."
                UserMessageType = "Error"
                Return
            End If
            ' For example, ticking companies 1 and 3 gives "1,3".
            companyIdsStr = String.Join(",", selIds)
        Else
            ' Company admin: preserve existing AssignedCompanyIds (user stays in same companies)
            If SelectedUser IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SelectedUser.AssignedCompanyIds) Then
                ' A company admin cannot change an existing user's company assignment; the stored
                ' list is sent back unchanged.
                companyIdsStr = SelectedUser.AssignedCompanyIds
            Else
                ' New user being created by company admin — default to admin's current company
                Dim fallbackTgtId As Integer = 0
                ' For a new user the fallback order is: list company matching the session id or
                ' code/name, then the raw session id, then the first loaded company.
                If System.Windows.Application.Current.Resources.Contains("CurrentCompanyId") AndAlso System.Windows.Application.Current.Resources("CurrentCompanyId") IsNot Nothing Then
                    Integer.TryParse(System.Windows.Application.Current.Resources("CurrentCompanyId").ToString(), fallbackTgtId)
                End If
                Dim fallbackTgtCode As String = TryCast(System.Windows.Application.Current.Resources("CurrentCompany"), String)
                Dim matchedComp = _companiesList.FirstOrDefault(Function(c) (fallbackTgtId > 0 AndAlso c.CompanyId = fallbackTgtId) OrElse (Not String.IsNullOrWhiteSpace(fallbackTgtCode) AndAlso (c.CompanyCode.Equals(fallbackTgtCode, StringComparison.OrdinalIgnoreCase) OrElse c.CompanyName.Equals(fallbackTgtCode, StringComparison.OrdinalIgnoreCase))))
                If matchedComp IsNot Nothing Then
                    companyIdsStr = matchedComp.CompanyId.ToString()
                ElseIf fallbackTgtId > 0 Then
                    companyIdsStr = fallbackTgtId.ToString()
                ElseIf _companiesList.Count > 0 Then
                    companyIdsStr = _companiesList(0).CompanyId.ToString()
                End If
            End If
        End If

        ' Any failure from here on becomes an "Error saving user" message, and the list is not
        ' reloaded.
        Try
            ' Ensure the section flags and menu permissions reflect the treeview state
            SyncUserSectionsToFlags()

            ' Hash Plain + Encrypt Password
            Dim plainPassword As String = EditPassword.Trim()
            ' Each save generates a fresh salt, so the stored hash changes even when the password
            ' does not; the encrypted form of the same password is sent as well.
            Dim salt As String = GarsaVia.PasswordSecurityService.GenerateRandomSalt()
            Dim hash As String = GarsaVia.PasswordSecurityService.ComputeSha256(plainPassword, salt)
            Dim encryptedPassword As String = GarsaVia.PasswordSecurityService.EncryptPassword(plainPassword)

            Dim db As New GarsaVia.DBHelper()

            ' Each area flag is sent as 1 only when both the company offers the area and the user
            ' is allowed it.
            Dim spOptions = New Dictionary(Of String, Object) From {
                {"p_OpMode", "SAVE_USER"},
                {"p_UserId", EditUserId},
                {"p_UserName", EditUserName.Trim()},
                {"p_Password", encryptedPassword},
                {"p_UserRole", If(String.IsNullOrWhiteSpace(EditUserRole), "USER", EditUserRole)},
                {"p_IsActive", If(EditIsActive, 1, 0)},
                {"p_CompanyIds", companyIdsStr},
                {"p_CanRetail", If(CompanyHasRetail AndAlso EditCanAccessRetail, 1, 0)},
                {"p_CanPurchase", If(CompanyHasPurchase AndAlso EditCanAccessPurchase, 1, 0)},
                {"p_CanSales", If(CompanyHasIssueSales AndAlso EditCanAccessIssueSales, 1, 0)},
                {"p_CanBarcode", If(CompanyHasBarcoding AndAlso EditCanAccessBarcoding, 1, 0)},
                {"p_CanNote", If(CompanyHasCreditDebitNote AndAlso EditCanAccessCreditDebitNote, 1, 0)},
                {"p_CanEInvoice", If(CompanyHasEInvoiceEWaybill AndAlso EditCanAccessEInvoiceEWaybill, 1, 0)},
                {"p_CanReports", If(CompanyHasReports AndAlso EditCanAccessReports, 1, 0)},
                {"p_CanAccounts", If(CompanyHasAccounts AndAlso EditCanAccessAccounts, 1, 0)},
                {"p_CanRefining", If(CompanyHasRefining AndAlso EditCanAccessRefining, 1, 0)},
                {"p_CanSettings", If(CompanyHasSettings AndAlso EditCanAccessSettings, 1, 0)},
                {"p_CanUserMgmt", If(CompanyHasUserManagement AndAlso EditCanAccessUserManagement, 1, 0)},
                {"p_CanGeneralSettings", If(CompanyHasGeneralSettings AndAlso EditCanAccessGeneralSettings, 1, 0)},
                {"p_PasswordHash", hash},
                {"p_PasswordSalt", salt}
            }

            Dim spParams = GarsaVia.Utilities.SerializeJson(spOptions)

            Dim ds = db.MySelectSP_mysql("COMMON", "sp_Ctrl_ManageUsers", spParams)
            ' Starts as the form id and is replaced by the id the procedure returns, which is what
            ' lets a newly created user receive its menu permissions.
            Dim savedUserId As Integer = EditUserId

            ' With no result rows the save continues and the previous status message stays.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim row = ds.Tables(0).Rows(0)
                Dim status = row("Status").ToString()
                Dim messageStr = If(ds.Tables(0).Columns.Contains("Message"), row("Message").ToString(), "")

                If ds.Tables(0).Columns.Contains("UserId") AndAlso Not IsDBNull(row("UserId")) Then
                    Integer.TryParse(row("UserId").ToString(), savedUserId)
                End If

                ' An ERROR status stops here, so the menu JSON is not saved and the form is kept
                ' for correction.
                If status = "ERROR" Then
                    UserMessage = messageStr
                    UserMessageType = "Error"
                    Return
                End If

                UserMessage = messageStr
                UserMessageType = "Success"
            End If

            ' Save menu permissions JSON to DB
            Dim targetUserName As String = EditUserName.Trim()
            Dim targetMenuPerms As String = _editMenuPermissionsJson
            ' The menu JSON is written in a separate call after the user record, keyed by the
            ' resolved id and the trimmed name.
            CompanySectionService.SaveUserMenuPermissions(savedUserId, targetUserName, targetMenuPerms)

            ' If saving the account of the CURRENTLY LOGGED IN USER, reload the sidebar instantly
            Try
                ' Matching is by trimmed, case-insensitive username against the session's current
                ' user.
                Dim currUserName As String = If(System.Windows.Application.Current.Resources.Contains("CurrentUserName"), Convert.ToString(System.Windows.Application.Current.Resources("CurrentUserName")), "")
                If Not String.IsNullOrWhiteSpace(currUserName) AndAlso String.Equals(currUserName.Trim(), targetUserName, StringComparison.OrdinalIgnoreCase) Then
                    Dim currSections As CompanySectionPermissions = Nothing
                    If System.Windows.Application.Current.Resources.Contains("CurrentCompanySections") Then
                        currSections = TryCast(System.Windows.Application.Current.Resources("CurrentCompanySections"), CompanySectionPermissions)
                    End If
                    Dim currUserRow As DataRow = If(System.Windows.Application.Current.Resources.Contains("CurrentUserRow"), TryCast(System.Windows.Application.Current.Resources("CurrentUserRow"), DataRow), Nothing)

                    ' Re-applies the session's view permissions with the JSON just saved.
                    CompanySectionService.ApplySessionViewPermissions(
                        currUserRow,
                        currSections,
                        Me.IsSuperUser,
                        Me.IsCompanyAdmin,
                        targetMenuPerms)

                    ' Trigger live view refresh of MainWindow Sidebar CollectionView
                    Dim mw = System.Windows.Application.Current.MainWindow
                    ' Refreshes the main window's menu only when its data context is a
                    ' MainViewModel.
                    If mw IsNot Nothing AndAlso TypeOf mw.DataContext Is MainViewModel Then
                        Dim mvm = TryCast(mw.DataContext, MainViewModel)
                        If mvm IsNot Nothing Then
                            mvm.RefreshMenuAccess()
                        End If
                    End If
                End If
            Catch
                ' Silently fail to avoid blocking main save workflow
            End Try

            ' The list is reloaded before the form is cleared; the success message survives
            ' because clearing sets SelectedUser to Nothing, which does not reset the message.
            LoadUsers()
            ClearUserForm()
        Catch ex As Exception
            UserMessage = "Error saving user: " & ex.Message
            UserMessageType = "Error"
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected user after role checks and a Yes/No confirmation, then reloads the list
    ''' and clears the form.
    ''' </summary>
    Public Sub DeleteUser()
        If Not Me.CanManageUsers Then
            UserMessage = "Access Denied: Only Super User or Company Admin can delete users."
            UserMessageType = "Error"
            Return
        End If

        ' No selection, or a selected row with id 0, counts as nothing to delete.
        If SelectedUser Is Nothing OrElse SelectedUser.UserId = 0 Then
            UserMessage = "Please select a user to delete."
            UserMessageType = "Error"
            Return
        End If

        ' Prevent deleting Super Admin account
        If SelectedUser.UserId = 0 OrElse
           String.Equals(SelectedUser.UserRole, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(SelectedUser.UserRole, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(SelectedUser.UserName, "Super", StringComparison.OrdinalIgnoreCase) Then
            UserMessage = "Access Denied: The Super Admin account cannot be deleted."
            UserMessageType = "Error"
            Return
        End If

        ' Any answer other than Yes aborts without touching the database.
        Dim confirm = CustomMessageBox.ShowBox($"Are you sure you want to delete user '{SelectedUser.UserName}'?",
                                       MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete", Nothing)
        If confirm <> MsgBoxResult.Yes Then Return

        Try
            Dim db As New GarsaVia.DBHelper()
            ' Only p_OpMode and p_UserId matter for the delete; the other entries are fixed
            ' placeholders.
            Dim spOptions = New Dictionary(Of String, Object) From {
                {"p_OpMode", "DELETE_USER"},
                {"p_UserId", SelectedUser.UserId},
                {"p_UserName", ""},
                {"p_Password", ""},
                {"p_UserRole", ""},
                {"p_IsActive", 1},
                {"p_CompanyIds", ""},
                {"p_CanRetail", 1},
                {"p_CanPurchase", 1},
                {"p_CanSales", 1},
                {"p_CanBarcode", 1},
                {"p_CanNote", 1},
                {"p_CanEInvoice", 1},
                {"p_CanReports", 1},
                {"p_CanAccounts", 1},
                {"p_CanRefining", 1},
                {"p_CanSettings", 1},
                {"p_CanUserMgmt", 1},
                {"p_CanGeneralSettings", 1},
                {"p_PasswordHash", ""},
                {"p_PasswordSalt", ""}
            }
            Dim spParams = GarsaVia.Utilities.SerializeJson(spOptions)

            Dim ds = db.MySelectSP_mysql("COMMON", "sp_Ctrl_ManageUsers", spParams)
            ' Only an explicit ERROR status stops here; an empty result counts as success.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(0).Rows(0)("Status").ToString() = "ERROR" Then
                UserMessage = ds.Tables(0).Rows(0)("Message").ToString()
                UserMessageType = "Error"
                Return
            End If

            ' The message is built before LoadUsers and ClearUserForm, while SelectedUser still
            ' holds the deleted user.
            UserMessage = $"User '{SelectedUser.UserName}' deleted successfully."
            UserMessageType = "Success"

            LoadUsers()
            ClearUserForm()
        Catch ex As Exception
            UserMessage = "Error deleting user: " & ex.Message
            UserMessageType = "Error"
        End Try
    End Sub

    ''' <summary>
    ''' Resets the form to a new-user state with default switches, ticks the session company for
    ''' non-super sessions, drops the selection and recomputes availability.
    ''' </summary>
    Public Sub ClearUserForm()
        ' Setting -1 first makes IsEditingUser False, and a negative id does not trigger the
        ' auto-select in the EditUserId setter.
        EditUserId = -1
        EditUserName = ""
        EditPassword = ""
        EditUserRole = "USER"
        EditIsActive = True
        ' With the JSON empty, the next sync lets each item follow its parent area flag.
        _editMenuPermissionsJson = ""
        ' Default section permissions
        EditCanAccessRetail = True
        EditCanAccessPurchase = False
        EditCanAccessIssueSales = True
        EditCanAccessBarcoding = False
        EditCanAccessCreditDebitNote = True
        EditCanAccessEInvoiceEWaybill = True
        EditCanAccessReports = True
        EditCanAccessAccounts = False
        EditCanAccessRefining = False
        EditCanAccessSettings = False
        ' Has no effect, because the property's setter ignores assignments.
        EditCanAccessUserManagement = False
        EditCanAccessGeneralSettings = True

        ' Initialize companies selection based on current context
        Dim cId As Integer = 0
        If System.Windows.Application.Current.Resources.Contains("CurrentCompanyId") AndAlso System.Windows.Application.Current.Resources("CurrentCompanyId") IsNot Nothing Then
            Integer.TryParse(System.Windows.Application.Current.Resources("CurrentCompanyId").ToString(), cId)
        End If

        Dim cCode As String = TryCast(System.Windows.Application.Current.Resources("CurrentCompany"), String)

        ' Handlers are detached while IsSelected is set, so availability is recomputed once at the
        ' end instead of once per company.
        For Each comp In _companiesList
            RemoveHandler comp.PropertyChanged, AddressOf OnCompanyItemPropertyChanged
            ' A non-super session gets its own company ticked, matched by id or code/name; a super
            ' session starts with nothing ticked.
            If Not Me.IsSuperUser Then
                ' Company admin: auto-select and lock to their own company
                comp.IsSelected = (cId > 0 AndAlso comp.CompanyId = cId) OrElse
                                  (Not String.IsNullOrWhiteSpace(cCode) AndAlso
                                   (comp.CompanyCode.Equals(cCode, StringComparison.OrdinalIgnoreCase) OrElse
                                    comp.CompanyName.Equals(cCode, StringComparison.OrdinalIgnoreCase)))
            Else
                comp.IsSelected = False
            End If
            AddHandler comp.PropertyChanged, AddressOf OnCompanyItemPropertyChanged
        Next

        ' With a super session and nothing ticked, the availability recompute that follows finds
        ' no selected user either, so every section becomes available.
        SelectedUser = Nothing

        ' Sync section availability after form is cleared
        UpdateCompanySectionAvailability()
    End Sub
End Class

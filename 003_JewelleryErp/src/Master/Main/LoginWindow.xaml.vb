' Runs a two-step sign-in. The credentials and device identity go to a stored procedure that
' returns an authentication status, and a second procedure then returns the companies the user may
' open. With one company the session starts at once; with more, a selection panel is shown.
' Starting a session sets the static database routing and the registry defaults, publishes the
' user and company values as application resources, applies section permissions, warms the caches,
' then opens MainWindow and closes this window. The private fields hold the signed-in user between
' the two steps: btnLogin_Click fills them, the role display and permission code read them, and
' btnBackToLogin_Click clears them.
Imports MahApps.Metro.IconPacks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports GarsaVia
Partial Public Class LoginWindow

    ''' <summary>
    ''' Zero while no user is signed in. It is set from the authentication row and replaced by the
    ''' chosen company's own UserId when that value is positive.
    ''' </summary>
    Private _authenticatedUserId As Integer = 0
    Private _authenticatedUserName As String = ""
    ''' <summary>
    ''' Raw role code from the authentication row, or "USER" when the column is missing or null. It
    ''' is used as the fallback role whenever the company row carries none.
    ''' </summary>
    Private _authenticatedUserRole As String = ""
    Private _authenticatedUserRow As DataRow = Nothing
    ''' <summary>
    ''' Filled only after a successful sign-in, bound to the company combo box, cleared by the back
    ''' button, and read to build the AuthorizedDatabases resource.
    ''' </summary>
    Private _authorizedCompanies As New List(Of AuthorizedCompanyItem)()

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Application.ApplyThemeColorFromRegistry()
        Application.ApplyFontSizeFromRegistry()
        txtUsername.Focus()
        Keyboard.Focus(txtUsername)
        ' Registers the device in the background with False so the window shows without waiting
        ' for it. Every exception is swallowed, and the sign-in path calls EnsureDeviceRegistered
        ' again inside its own task.
        Task.Run(Sub()
                     Try
                         DeviceIdentityService.EnsureDeviceRegistered(False)
                     Catch
                         '  Don't block login if device identity fails in background
                     End Try
                 End Sub)
    End Sub

    Private Sub Header_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' The header is the drag handle for moving the window, and only a left-button press starts
        ' the drag.
        If e.ChangedButton = MouseButton.Left Then DragMove()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        ' Closing ends the whole application, not just this window.
        Application.Current.Shutdown()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Application.Current.Shutdown()
    End Sub

    Private Sub btnShowPassword_Checked(sender As Object, e As RoutedEventArgs) Handles btnShowPassword.Checked
        ' Copies the masked password into the plain text box before swapping which box is visible,
        ' so the text carries over to the box the user sees.
        txtPasswordUnmasked.Text = txtPassword.Password
        txtPasswordUnmasked.Visibility = Visibility.Visible
        txtPassword.Visibility = Visibility.Collapsed
        txtPasswordUnmasked.Focus()

        If txtPasswordUnmasked.Text.Length > 0 Then
            ' Puts the caret after the existing text so typing continues at the end.
            txtPasswordUnmasked.CaretIndex = txtPasswordUnmasked.Text.Length
        End If
    End Sub

    Private Sub btnShowPassword_Unchecked(sender As Object, e As RoutedEventArgs) Handles btnShowPassword.Unchecked
        ' Writes the visible text back into the PasswordBox before it is shown again, so edits
        ' made while unmasked are kept.
        txtPassword.Password = txtPasswordUnmasked.Text
        txtPassword.Visibility = Visibility.Visible
        txtPasswordUnmasked.Visibility = Visibility.Collapsed
        txtPassword.Focus()
    End Sub

    Private Sub txtPassword_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles txtPassword.PasswordChanged
        ' Each of the two change handlers copies only from the box that is currently visible. This
        ' keeps both boxes equal and stops an update from echoing back into the box being edited.
        If Not btnShowPassword.IsChecked Then
            txtPasswordUnmasked.Text = txtPassword.Password
        End If
    End Sub

    Private Sub txtPasswordUnmasked_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPasswordUnmasked.TextChanged
        If btnShowPassword.IsChecked = True Then
            txtPassword.Password = txtPasswordUnmasked.Text
        End If
    End Sub

    ''' <summary>
    ''' Leaves the company step and drops every session value, so a later sign-in starts from
    ''' nothing. The username is kept and selected for quick retyping.
    ''' </summary>
    Private Sub btnBackToLogin_Click(sender As Object, e As RoutedEventArgs)
        ' Reset session state
        _authenticatedUserId = 0
        _authenticatedUserName = ""
        _authenticatedUserRole = ""
        _authenticatedUserRow = Nothing
        _authorizedCompanies.Clear()

        ' Switch UI back to credentials
        pnlCompanySelection.Visibility = Visibility.Collapsed
        pnlCredentials.Visibility = Visibility.Visible

        ' Reset headers
        lblHeaderTitle.Text = "Welcome Back"
        lblHeaderSubtitle.Text = "Please sign in to access the system."

        ' Reset fields
        txtPassword.Password = ""
        txtPasswordUnmasked.Text = ""
        txtUsername.Focus()
        txtUsername.SelectAll()
    End Sub

    ''' <summary>
    ''' The company list is fetched at sign-in from the database in use, so after the database
    ''' settings change the window goes back to the sign-in step and the next sign-in lists the
    ''' companies of the new database.
    ''' </summary>
    Public Sub InitializeCompanyList()
        ' Reuses the back handler with Nothing for both arguments; that handler reads neither of
        ' them.
        btnBackToLogin_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Opens the database connection settings over this window. A save there re-reads the settings
    ''' and calls InitializeCompanyList on this window.
    ''' </summary>
    Private Sub btnDatabaseSettings_Click(sender As Object, e As RoutedEventArgs)
        ' Making this window the owner keeps the settings dialog modal over the sign-in window.
        Dim settingsWindow As New DatabaseSettingsWindow() With {.Owner = Me}
        settingsWindow.ShowDialog()
    End Sub

    Private Sub cmbAuthorizedCompany_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        UpdateAuthenticatedUserRoleDisplay()
    End Sub

    ''' <summary>
    ''' Chooses the label text in this order: the selected company's RoleName, then its RoleCode
    ''' with underscores turned into spaces and passed through ToSentenceCase, then the first
    ''' company's RoleName, then the user's own role treated the same way, and finally "User".
    ''' </summary>
    Private Sub UpdateAuthenticatedUserRoleDisplay()
        Dim selectedComp As AuthorizedCompanyItem = TryCast(cmbAuthorizedCompany.SelectedItem, AuthorizedCompanyItem)
        Dim roleNameToDisplay As String = ""

        If selectedComp IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(selectedComp.RoleName) Then
            roleNameToDisplay = selectedComp.RoleName
        ElseIf selectedComp IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(selectedComp.RoleCode) Then
            roleNameToDisplay = Jewelleryerp.BranchHelper.ToSentenceCase(selectedComp.RoleCode.Replace("_", " "))
        ElseIf _authorizedCompanies.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(_authorizedCompanies(0).RoleName) Then
            roleNameToDisplay = _authorizedCompanies(0).RoleName
        ElseIf Not String.IsNullOrWhiteSpace(_authenticatedUserRole) Then
            roleNameToDisplay = Jewelleryerp.BranchHelper.ToSentenceCase(_authenticatedUserRole.Replace("_", " "))
        Else
            roleNameToDisplay = "User"
        End If

        lblAuthenticatedUser.Text = $"Signed in as: {roleNameToDisplay}"

    End Sub

    ''' <summary>
    ''' Publishes the session to Application.Current.Resources under fixed keys and applies section
    ''' permissions for the chosen company. The role name follows the same fallback chain as the
    ''' label, without the first-company step.
    ''' </summary>
    Private Sub ApplySessionUserPermissions(uRow As DataRow, comp As AuthorizedCompanyItem)
        Dim roleNameToDisplay As String = ""

        If comp IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(comp.RoleName) Then
            roleNameToDisplay = comp.RoleName
        ElseIf comp IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(comp.RoleCode) Then
            roleNameToDisplay = Jewelleryerp.BranchHelper.ToSentenceCase(comp.RoleCode.Replace("_", " "))
        ElseIf Not String.IsNullOrWhiteSpace(_authenticatedUserRole) Then
            roleNameToDisplay = Jewelleryerp.BranchHelper.ToSentenceCase(_authenticatedUserRole.Replace("_", " "))
        Else
            roleNameToDisplay = "User"
        End If

        Application.Current.Resources("CurrentUserId") = _authenticatedUserId
        Application.Current.Resources("CurrentUserName") = _authenticatedUserName
        ' CurrentUserRole prefers the company's RoleCode and falls back to the user's global role
        ' when the company value is blank.
        Application.Current.Resources("CurrentUserRole") = If(Not String.IsNullOrWhiteSpace(comp.RoleCode), comp.RoleCode, _authenticatedUserRole)
        Application.Current.Resources("CurrentUserRoleName") = roleNameToDisplay
        ' The company code is upper-cased here, matching the value ProceedWithCompanySession gives
        ' DBHelper.CurrentCompany and the registry.
        Application.Current.Resources("CurrentCompany") = comp.CompanyCode.ToUpper()
        Application.Current.Resources("CurrentCompanyName") = comp.CompanyName
        Application.Current.Resources("CurrentCompanyId") = If(comp IsNot Nothing, comp.CompanyId, 0)
        Application.Current.Resources("CurrentUserRow") = uRow

        ' Store the database names of all authorized companies for the session
        Dim authorizedDatabases As New List(Of String)
        If _authorizedCompanies IsNot Nothing Then
            For Each c In _authorizedCompanies
                If Not String.IsNullOrWhiteSpace(c.DatabaseName) Then
                    Dim dbKey = c.DatabaseName.Trim().ToLowerInvariant()
                    If Not authorizedDatabases.Contains(dbKey) Then
                        authorizedDatabases.Add(dbKey)
                    End If
                End If
            Next
        End If
        Application.Current.Resources("AuthorizedDatabases") = authorizedDatabases

        ' Load section permissions for this specific company
        Dim compPerms As CompanySectionPermissions = Nothing
        ' Permissions are fetched only for a positive CompanyId. Otherwise an empty
        ' CompanySectionPermissions is used, so the apply call below never receives Nothing.
        If comp IsNot Nothing AndAlso comp.CompanyId > 0 Then
            compPerms = CompanySectionService.GetCompanySections(comp.CompanyId)
        End If
        If compPerms Is Nothing Then
            compPerms = New CompanySectionPermissions()
        End If

        ' The company role code wins when it is present. The checks below also test the user's
        ' global role, so a global "SUPER" makes the user a super admin in every company. The
        ' global test for super admin accepts only "SUPER" and "SUPER_ADMIN", while the company
        ' role also accepts "SUPER ADMIN".
        Dim userRoleCode = If(comp IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(comp.RoleCode), comp.RoleCode, _authenticatedUserRole)
        Dim isSuperAdmin = String.Equals(userRoleCode, "SUPER", StringComparison.OrdinalIgnoreCase) OrElse
                            String.Equals(userRoleCode, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                            String.Equals(userRoleCode, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                            String.Equals(_authenticatedUserRole, "SUPER", StringComparison.OrdinalIgnoreCase) OrElse
                            String.Equals(_authenticatedUserRole, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase)

        ' The admin test is separate from the super-admin test, so a user can get both flags. Both
        ' are passed to ApplySessionViewPermissions.
        Dim isCompanyAdmin = String.Equals(userRoleCode, "COMPANY_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                              String.Equals(userRoleCode, "COMPANY ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                              String.Equals(userRoleCode, "ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                              String.Equals(_authenticatedUserRole, "COMPANY_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                              String.Equals(_authenticatedUserRole, "COMPANY ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                              String.Equals(_authenticatedUserRole, "ADMIN", StringComparison.OrdinalIgnoreCase)

        CompanySectionService.ApplySessionViewPermissions(uRow, compPerms, isSuperAdmin, isCompanyAdmin, Nothing)
    End Sub

    Private Function GetRowBool(row As DataRow, colName As String, defaultValue As Boolean) As Boolean
        ' Returns the default when the column is absent or holds DBNull. Otherwise the value goes
        ' through Convert.ToBoolean.
        If row.Table.Columns.Contains(colName) AndAlso Not IsDBNull(row(colName)) Then
            Return Convert.ToBoolean(row(colName))
        End If
        Return defaultValue
    End Function

        ''' <summary>
        ''' The username is trimmed but the password is not, and the password check rejects only an
        ''' empty string. The password is read from whichever box is visible.
        ''' </summary>
        Private Async Sub btnLogin_Click(sender As Object, e As RoutedEventArgs)
        Dim username = txtUsername.Text.Trim()
        Dim password = If(btnShowPassword.IsChecked, txtPasswordUnmasked.Text, txtPassword.Password)

        If String.IsNullOrWhiteSpace(username) Then
            lblError.Text = "Please enter a username."
            lblError.Visibility = Visibility.Visible
            txtUsername.Focus()
            Return
        End If

        If String.IsNullOrEmpty(password) Then
            lblError.Text = "Please enter a password."
            lblError.Visibility = Visibility.Visible
            txtPassword.Focus()
            Return
        End If

        lblError.Visibility = Visibility.Collapsed

        ' Show loading overlay and disable buttons to prevent multiple clicks
        pnlLoginLoadingOverlay.Visibility = Visibility.Visible
        ' Both buttons stay disabled until one of the result branches below turns them back on.
        btnLogin.IsEnabled = False
        btnCancel.IsEnabled = False

        ' Force UI thread to render the overlay before starting synchronous DB calls
        Await Task.Delay(300)

        ' These locals are written inside the Task.Run closure and read only after it is awaited,
        ' so they are complete before they are used.
        Dim authSuccess = False
        Dim authErrorMsg = ""
        Dim companies As New List(Of AuthorizedCompanyItem)()
        Dim loggedUserRow As DataRow = Nothing

        Await Task.Run(Sub()
                           Try
                               Dim currentDeviceId = DeviceIdentityService.GetDeviceId()
                               Dim deviceKeyHash = DeviceIdentityService.GetDeviceKeyHash()
                               ' Registration runs with True only when the username is "Super",
                               ' ignoring case. When the returned row carries a ChallengeNonce,
                               ' that nonce is signed before authentication is attempted.
                               Dim bootstrapRegistration As DataRow = DeviceIdentityService.EnsureDeviceRegistered(String.Equals(username, "Super", StringComparison.OrdinalIgnoreCase))
                               If bootstrapRegistration IsNot Nothing AndAlso bootstrapRegistration.Table.Columns.Contains("ChallengeNonce") AndAlso Not IsDBNull(bootstrapRegistration("ChallengeNonce")) Then
                                   DeviceIdentityService.SignChallenge(Convert.ToString(bootstrapRegistration("ChallengeNonce")))
                               End If
                               Dim db As New DBHelper()
                               Dim authJson = GarsaVia.Utilities.SerializeJson(New Dictionary(Of String, Object) From {
                                   {"p_UserName", username},
                                    {"p_Password", password},
                                    {"p_DeviceId", currentDeviceId},
                                   {"p_DeviceKeyHash", deviceKeyHash}
                               })
                               ' Parameters go to the stored procedure in the COMMON database as
                               ' one JSON object built from the dictionary.
                               Dim authDs = db.MySelectSP_mysql("COMMON", "sp_Ctrl_Authenticate", authJson)

                               If authDs IsNot Nothing AndAlso authDs.Tables.Count > 0 AndAlso authDs.Tables(0).Rows.Count > 0 Then
                                   Dim row = authDs.Tables(0).Rows(0)
                                   ' A missing AuthStatus column gives an empty status, which
                                   ' falls through to the generic message in the final Else.
                                   Dim authStatus = If(row.Table.Columns.Contains("AuthStatus"), row("AuthStatus").ToString().Trim(), "")

                                   If String.Equals(authStatus, "SUCCESS", StringComparison.OrdinalIgnoreCase) Then
                                       loggedUserRow = row
                                       ' Main user row found
                                       Dim userId As Integer = If(loggedUserRow.Table.Columns.Contains("UserId") AndAlso Not IsDBNull(loggedUserRow("UserId")), Convert.ToInt32(loggedUserRow("UserId")), 0)

                                       Dim compJson = GarsaVia.Utilities.SerializeJson(New Dictionary(Of String, Object) From {
                                           {"p_UserId", userId},
                                           {"p_DeviceId", currentDeviceId},
                                           {"p_Password", password}
                                       })
                                       Dim comDs = db.MySelectSP_mysql("COMMON", "sp_Ctrl_GetUserCompanies", compJson)

                                       If comDs IsNot Nothing AndAlso comDs.Tables.Count > 0 AndAlso comDs.Tables(0).Rows.Count > 0 Then
                                           ' Populate Authorized Companies list
                                           For Each companyRow As DataRow In comDs.Tables(0).Rows
                                               ' A company row may carry its own UserId and
                                               ' otherwise inherits the main one. CompanyId,
                                               ' CompanyCode, CompanyName and DatabaseName are read
                                               ' without column checks, so a missing column throws
                                               ' and reaches the Catch below as a service error.
                                               Dim compUserId As Integer = If(companyRow.Table.Columns.Contains("UserId") AndAlso Not IsDBNull(companyRow("UserId")), Convert.ToInt32(companyRow("UserId")), userId)
                                               companies.Add(New AuthorizedCompanyItem With {
                                                   .CompanyId = Convert.ToInt32(companyRow("CompanyId")),
                                                   .CompanyCode = companyRow("CompanyCode").ToString().Trim(),
                                                   .CompanyName = companyRow("CompanyName").ToString().Trim(),
                                                   .DatabaseName = companyRow("DatabaseName").ToString().Trim(),
                                                   .RoleCode = If(companyRow.Table.Columns.Contains("RoleCode") AndAlso Not IsDBNull(companyRow("RoleCode")), companyRow("RoleCode").ToString().Trim(), ""),
                                                   .RoleName = If(companyRow.Table.Columns.Contains("RoleName") AndAlso Not IsDBNull(companyRow("RoleName")), companyRow("RoleName").ToString().Trim(), ""),
                                                   .UserId = compUserId,
                                                   .UserRow = companyRow  ' store full Row
                                               })
                                           Next
                                           ' Sign-in counts as successful only when at least one
                                           ' company row came back, so every later step can rely
                                           ' on a non-empty list.
                                           authSuccess = True
                                       Else
                                           ' User is active, but has no authorized active companies for this device/profile
                                           authErrorMsg = $"Account is authenticated, but no active company is authorized for your profile on this device ({currentDeviceId}). Contact administrator."
                                       End If

                                   ElseIf String.Equals(authStatus, "DEVICE_NOT_REGISTERED", StringComparison.OrdinalIgnoreCase) Then
                                       ' Each known status gets its own message, and the device
                                       ' messages include the device ID for the administrator. Any
                                       ' unrecognised status gets the generic text in the Else.
                                       authErrorMsg = $"Device not registered (ID: {currentDeviceId}). Contact administrator."
                                   ElseIf String.Equals(authStatus, "DEVICE_KEY_MISMATCH", StringComparison.OrdinalIgnoreCase) Then
                                       authErrorMsg = $"Device security key mismatch (ID: {currentDeviceId}). Contact administrator."
                                   ElseIf String.Equals(authStatus, "DEVICE_NO_COMPANY", StringComparison.OrdinalIgnoreCase) Then
                                       authErrorMsg = $"Device ({currentDeviceId}) is not assigned to any company. Contact administrator."
                                   ElseIf String.Equals(authStatus, "INACTIVE_USER", StringComparison.OrdinalIgnoreCase) Then
                                       authErrorMsg = "Account is inactive. Please contact an administrator."
                                   ElseIf String.Equals(authStatus, "INVALID_PASSWORD", StringComparison.OrdinalIgnoreCase) Then
                                       authErrorMsg = "Invalid password. Please try again."
                                   Else
                                       authErrorMsg = "Invalid username or account not authorized on this device."
                                   End If
                               Else
                                   ' No result set or no row at all is reported as a general
                                   ' failure, without naming which check failed.
                                   authErrorMsg = "Invalid username or password, or account is inactive."
                               End If
                           Catch ex As Exception
                               ' Exceptions are caught inside the task, so they appear on the
                               ' error label instead of escaping the Async Sub. The message is
                               ' passed through SanitizeDbErrorMessage before display.
                               authErrorMsg = "Authentication service error: " & DBHelper.SanitizeDbErrorMessage(ex.Message)
                           End Try
                       End Sub)

        ' Execution is back on the UI thread after the Await, so the fields and controls can be
        ' set directly.
        If authSuccess AndAlso loggedUserRow IsNot Nothing Then

            _authenticatedUserRow = loggedUserRow
            _authenticatedUserId = If(loggedUserRow.Table.Columns.Contains("UserId") AndAlso Not IsDBNull(loggedUserRow("UserId")), Convert.ToInt32(loggedUserRow("UserId")), 0)
            ' Prefers the server's UserName and falls back to the name that was typed.
            _authenticatedUserName = If(loggedUserRow.Table.Columns.Contains("UserName") AndAlso Not IsDBNull(loggedUserRow("UserName")), loggedUserRow("UserName").ToString(), username)
            _authenticatedUserRole = If(loggedUserRow.Table.Columns.Contains("UserRole") AndAlso Not IsDBNull(loggedUserRow("UserRole")), loggedUserRow("UserRole").ToString(), "USER")
            _authorizedCompanies = companies

            ' If user belongs to only one company, auto-proceed
            If _authorizedCompanies.Count = 1 Then
                ' With exactly one company the selection panel is skipped. The loading overlay
                ' stays up because ProceedWithCompanySession keeps it visible.
                Await ProceedWithCompanySession(_authorizedCompanies(0))
            Else
                ' Show company selection panel
                pnlLoginLoadingOverlay.Visibility = Visibility.Collapsed
                btnLogin.IsEnabled = True
                btnCancel.IsEnabled = True

                lblHeaderTitle.Text = "Select Company"
                lblHeaderSubtitle.Text = "Choose the company you want to work with."

                ' Reaching this branch means two or more companies, because a successful sign-in
                ' always has at least one.
                cmbAuthorizedCompany.ItemsSource = _authorizedCompanies

                ' Preselect registry-defined company if exists
                Dim regComp = RegistryHelper.GetCompany()
                ' Preselects the company last saved by ProceedWithCompanySession, matching the
                ' code without regard to case. Without a match, the first company is selected.
                Dim defaultComp = _authorizedCompanies.FirstOrDefault(Function(c) c.CompanyCode.Equals(regComp, StringComparison.OrdinalIgnoreCase))
                If defaultComp IsNot Nothing Then
                    cmbAuthorizedCompany.SelectedItem = defaultComp
                Else
                    cmbAuthorizedCompany.SelectedIndex = 0
                End If

                ' Refreshes the role label after the list is bound and an item is selected.
                UpdateAuthenticatedUserRoleDisplay()

                pnlCredentials.Visibility = Visibility.Collapsed
                pnlCompanySelection.Visibility = Visibility.Visible
                cmbAuthorizedCompany.Focus()
            End If

        Else
            ' Restore button states
            pnlLoginLoadingOverlay.Visibility = Visibility.Collapsed
            ' On failure the credentials panel stays visible and the password is selected so it
            ' can be retyped.
            btnLogin.IsEnabled = True
            btnCancel.IsEnabled = True

            lblError.Text = authErrorMsg
            lblError.Visibility = Visibility.Visible
            txtPassword.Focus()
            txtPassword.SelectAll()
        End If
    End Sub

    Private Async Sub btnProceedCompany_Click(sender As Object, e As RoutedEventArgs)
        ' Any SelectedItem that is not an AuthorizedCompanyItem is treated as no selection.
        Dim selectedComp = TryCast(cmbAuthorizedCompany.SelectedItem, AuthorizedCompanyItem)

        If selectedComp Is Nothing Then
            lblCompanyError.Text = "Please select a company to continue."
            lblCompanyError.Visibility = Visibility.Visible
            Return
        End If

        lblCompanyError.Visibility = Visibility.Collapsed
        Await ProceedWithCompanySession(selectedComp)
    End Sub

    ''' <summary>
    ''' Starts the session for one company. The static routing and registry values are written
    ''' before permissions are applied and before the cache task runs. On success this window
    ''' closes, so it is never reused afterwards.
    ''' </summary>
    Private Async Function ProceedWithCompanySession(comp As AuthorizedCompanyItem) As Task
        ' Show loading visual states
        pnlLoginLoadingOverlay.Visibility = Visibility.Visible
        btnProceedCompany.IsEnabled = False
        btnBackToLogin.IsEnabled = False

        ' For example, code "ab" with database "Shop_A" becomes CurrentCompany "AB" and
        ' DefaultDatabase "shop_a".
        Dim selectedCompCode = comp.CompanyCode.ToUpper()
        Dim globalDbName = comp.DatabaseName.ToLowerInvariant()

        ' Set static routing and registry defaults immediately
        GarsaVia.DBHelper.CurrentCompany = selectedCompCode
        GarsaVia.DBHelper.DefaultDatabase = globalDbName

        ' Saving the company here is what lets the next sign-in preselect it through
        ' RegistryHelper.GetCompany.
        RegistryHelper.SetCompany(selectedCompCode)
        RegistryHelper.SetDbName(globalDbName)

        ' Grab user data row before existing form closes
        Dim userRow = If(comp IsNot Nothing AndAlso comp.UserRow IsNot Nothing, comp.UserRow, _authenticatedUserRow)

        ' Update session resources and security permissions
        If comp IsNot Nothing AndAlso comp.UserId > 0 Then
            _authenticatedUserId = comp.UserId
        End If
        ' If applying permissions or warming the cache throws, all four buttons are re-enabled and
        ' the error goes to whichever panel is visible. The window stays open so the user can
        ' retry or go back.
        Try
            ApplySessionUserPermissions(userRow, comp)

            ' warmup RAM cache on background thread
            Await Task.Run(Sub()
                               ' Clear any stale query-level cache from the previous session
                               ' so the incoming company starts clean.
                               DataCache.Clear()
                               ' Warm the branch cache
                               BranchHelper.GetAllBranches(True)
                               ' Pre-load lookup tables into the RAM cache
                               DataCache.RefreshAll()
                           End Sub)
        Catch ex As Exception
            pnlLoginLoadingOverlay.Visibility = Visibility.Collapsed
            btnProceedCompany.IsEnabled = True
            btnBackToLogin.IsEnabled = True
            btnLogin.IsEnabled = True
            btnCancel.IsEnabled = True
            Dim errLabel = If(pnlCompanySelection.Visibility = Visibility.Visible, lblCompanyError, lblError)
            errLabel.Text = "Unable to load company session: " & DBHelper.SanitizeDbErrorMessage(ex.Message)
            errLabel.Visibility = Visibility.Visible
            Return
        End Try

        ' Lets pending UI work at background priority run before the main window is built.
        Await Dispatcher.Yield(DispatcherPriority.Background)

        ' Instantiate and display the main window
        Dim main As New MainWindow()
        ' The new window becomes Application.MainWindow and is shown before this window closes.
        Application.Current.MainWindow = main
        main.Show()
        Me.Close()
    End Function
End Class

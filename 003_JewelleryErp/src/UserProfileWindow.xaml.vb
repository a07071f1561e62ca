Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MahApps.Metro.IconPacks
Imports GarsaVia

''' <summary>
''' Modal profile dialog. It fills the header labels from application resources, with fallbacks, and
''' finds the signed-in user's row through the user-list stored procedure. It then lets the user
''' change their password: the current password is checked against that row's salted hash, and the
''' change is saved through the same procedure.
''' </summary>
Public Class UserProfileWindow
    Inherits Window

    ''' <summary>
    ''' Row matched in LoadUserProfile. It stays Nothing when the user list cannot be read or no row
    ''' matches. In that case no stored hash is found, so btnUpdatePassword_Click always rejects the
    ''' current password.
    ''' </summary>
    Private _currentUserRow As DataRow = Nothing
    ''' <summary>
    ''' Holds the resolved login name. It is shown in lblUsername, used as the fallback key when
    ''' matching the row by UserName, and sent trimmed as p_UserName when saving.
    ''' </summary>
    Private _currentUserName As String = ""
    ''' <summary>
    ''' Resolved role code. Saving uses it only when the matched row has no usable UserRole value.
    ''' </summary>
    Private _currentUserRole As String = ""

    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent so the named labels and buttons exist. LoadUserProfile
        ' catches its own exceptions, so a database failure shows a message instead of breaking
        ' construction.
        LoadUserProfile()
    End Sub

    ''' <summary>
    ''' Opens the dialog modally. The owner is the given window, or else the application's main
    ''' window, so the dialog stays tied to an open window. ShowDialog blocks until the dialog
    ''' closes.
    ''' </summary>
    Public Shared Sub ShowProfile(Optional owner As Window = Nothing)
        Dim win As New UserProfileWindow()
        If owner IsNot Nothing Then
            win.Owner = owner
        ElseIf Application.Current?.MainWindow IsNot Nothing Then
            win.Owner = Application.Current.MainWindow
        End If
        win.ShowDialog()
    End Sub

    Private Sub Window_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = System.Windows.Input.Key.Escape Then Me.Close()
    End Sub

    Private Sub Header_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
            Try
                ' DragMove throws when the left button is no longer pressed, for example after a
                ' very quick click. The empty Catch discards that so a header click never surfaces
                ' an error.
                Me.DragMove()
            Catch
            End Try
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Every value is looked up in order: Application.Resources first, then Application.Properties,
    ''' then a hard-coded default. The labels are set before the database is queried, so they still
    ''' show even if the user lookup fails.
    ''' </summary>
    Private Sub LoadUserProfile()
        Try
            ' 1. Get the currently logged in username from active Application Resources/Properties
            _currentUserName = TryCast(Application.Current.Resources("CurrentUserName"), String)
            If String.IsNullOrWhiteSpace(_currentUserName) Then
                _currentUserName = TryCast(Application.Current.Properties("UserName"), String)
            End If
            ' Ends the name chain: Resources "CurrentUserName", then Properties "UserName", then
            ' "Super".
            If String.IsNullOrWhiteSpace(_currentUserName) Then _currentUserName = "Super"
            ' The role uses the same chain, Resources "CurrentUserRole" then Properties
            ' "UserRole", defaulting to "SUPER".
            _currentUserRole = TryCast(Application.Current.Resources("CurrentUserRole"), String)
            If String.IsNullOrWhiteSpace(_currentUserRole) Then
                _currentUserRole = TryCast(Application.Current.Properties("UserRole"), String)
            End If
            If String.IsNullOrWhiteSpace(_currentUserRole) Then _currentUserRole = "SUPER"
            lblUsername.Text = _currentUserName
            Dim friendlyRole = TryCast(Application.Current.Resources("CurrentUserRoleName"), String)
            If String.IsNullOrWhiteSpace(friendlyRole) Then
                ' With no display name stored, underscores in the role code become spaces before
                ' sentence-casing, so "COMPANY_ADMIN" is passed on as "COMPANY ADMIN".
                friendlyRole = BranchHelper.ToSentenceCase(_currentUserRole.Replace("_", " "))
            End If
            lblRole.Text = friendlyRole
            Dim company = TryCast(Application.Current.Resources("CurrentCompany"), String)
            If String.IsNullOrWhiteSpace(company) Then
                company = GarsaVia.DBHelper.CurrentCompany
            End If
            ' The company is upper-cased for display, and "ERP" is shown when neither the resource
            ' nor DBHelper.CurrentCompany gives a value.
            lblCompany.Text = If(Not String.IsNullOrWhiteSpace(company), company.ToUpperInvariant(), "ERP")
            ' Item1 is the branch name and Item2 the district. A district shows as "Name
            ' (District)", a name alone shows as the name, and neither shows "Main Branch".
            Dim branchDistrict = BranchHelper.GetCurrentBranchAndDistrict()
            Dim currentBranchName = branchDistrict.Item1
            Dim currentBranchDistrict = branchDistrict.Item2
            If Not String.IsNullOrWhiteSpace(currentBranchDistrict) Then
                lblBranch.Text = $"{currentBranchName} ({currentBranchDistrict})"
            ElseIf Not String.IsNullOrWhiteSpace(currentBranchName) Then
                lblBranch.Text = currentBranchName
            Else
                lblBranch.Text = "Main Branch"
            End If
            ' The timestamp records when the dialog opened and is never refreshed afterwards.
            lblSessionInfo.Text = $"Active Session • {DateTime.Now:dd MMM yyyy, hh:mm tt}"
            If btnDatabaseBackup IsNot Nothing Then
                ' The backup button is shown only to authorized users. btnDatabaseBackup_Click
                ' still repeats the check before opening the backup window.
                btnDatabaseBackup.Visibility = If(DatabaseBackupEngine.IsUserAuthorizedForBackup(), Visibility.Visible, Visibility.Collapsed)
            End If
            Try
                Dim db = New GarsaVia.DBHelper()
                ' The SELECT_USERS call sends every key that the SAVE_USER call uses, filled with
                ' neutral values, so both calls share one parameter shape.
                Dim spParams As New Dictionary(Of String, Object) From {
                    {"p_OpMode", "SELECT_USERS"},
                    {"p_UserId", 0}, {"p_UserName", ""}, {"p_Password", ""}, {"p_UserRole", ""}, {"p_IsActive", 1},
                    {"p_CompanyIds", ""}, {"p_CanRetail", 1}, {"p_CanPurchase", 1}, {"p_CanSales", 1}, {"p_CanBarcode", 1},
                    {"p_CanNote", 1}, {"p_CanEInvoice", 1}, {"p_CanReports", 1}, {"p_CanAccounts", 1}, {"p_CanRefining", 1},
                    {"p_CanSettings", 1}, {"p_CanUserMgmt", 1}, {"p_CanGeneralSettings", 1}, {"p_PasswordHash", ""}, {"p_PasswordSalt", ""}
                }
                ' Only the first table of the returned DataSet is searched for the user.
                Dim ds = db.MySelectSP_mysql("COMMON", "sp_Ctrl_ManageUsers", GarsaVia.Utilities.SerializeJson(spParams))
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                    Dim matchedId = 0
                    ' The first pass matches by id. A missing or unparsable "CurrentUserId" leaves
                    ' matchedId at 0, which skips straight to the name match.
                    If Application.Current.Resources.Contains("CurrentUserId") Then Integer.TryParse(Application.Current.Resources("CurrentUserId")?.ToString(), matchedId)
                    If matchedId > 0 Then
                        For Each row As DataRow In ds.Tables(0).Rows
                            If row.Table.Columns.Contains("UserId") AndAlso Not IsDBNull(row("UserId")) AndAlso Convert.ToInt32(row("UserId")) = matchedId Then
                                _currentUserRow = row
                                Exit For
                            End If
                        Next
                    End If
                    ' The name fallback trims both sides and ignores case, so " admin " matches
                    ' "Admin". The first matching row wins, and the id match takes priority.
                    If _currentUserRow Is Nothing Then
                        For Each row As DataRow In ds.Tables(0).Rows
                            If row.Table.Columns.Contains("UserName") AndAlso Not IsDBNull(row("UserName")) AndAlso row("UserName").ToString().Trim().Equals(_currentUserName.Trim(), StringComparison.OrdinalIgnoreCase) Then
                                _currentUserRow = row
                                Exit For
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' Inner failures, such as the query or row matching, are reported here while the
                ' labels set earlier stay filled in.
                ShowMessage("Error loading user profile: " & ex.Message, True)
            End Try
        Catch ex As Exception
            ShowMessage("Error loading user profile: " & ex.Message, True)
        End Try
    End Sub

    ' ── Toggle Visibility Handlers ──
    Private Sub btnToggleCurrentPass_Click(sender As Object, e As RoutedEventArgs)
        TogglePasswordVisibility(txtCurrentPassword, txtCurrentPasswordUnmasked, iconCurrentPassEye)
    End Sub

    Private Sub btnToggleNewPass_Click(sender As Object, e As RoutedEventArgs)
        TogglePasswordVisibility(txtNewPassword, txtNewPasswordUnmasked, iconNewPassEye)
    End Sub

    Private Sub btnToggleConfirmPass_Click(sender As Object, e As RoutedEventArgs)
        TogglePasswordVisibility(txtConfirmPassword, txtConfirmPasswordUnmasked, iconConfirmPassEye)
    End Sub

    ''' <summary>
    ''' The PasswordBox and the TextBox take turns being the visible control for one field. The
    ''' value is copied into the control about to appear before the visibilities swap, so the field
    ''' keeps what was typed, and focus moves to the newly visible control.
    ''' </summary>
    Private Sub TogglePasswordVisibility(pb As PasswordBox, tb As TextBox, icon As PackIconMaterial)
        If tb.Visibility = Visibility.Visible Then
            ' Switch to Masked (PasswordBox visible)
            pb.Password = tb.Text
            pb.Visibility = Visibility.Visible
            tb.Visibility = Visibility.Collapsed
            icon.Kind = PackIconMaterialKind.EyeOutline ' Normal eye icon
            pb.Focus()
        Else
            ' Switch to Unmasked (TextBox visible)
            tb.Text = pb.Password
            tb.Visibility = Visibility.Visible
            pb.Visibility = Visibility.Collapsed
            icon.Kind = PackIconMaterialKind.EyeOffOutline ' Closed eye icon
            tb.Focus()
            ' Set Caret to End
            If tb.Text.Length > 0 Then tb.CaretIndex = tb.Text.Length
        End If
    End Sub

    ' ── Sync PasswordBox to Text ──
    Private Sub txtCurrentPassword_PasswordChanged(sender As Object, e As RoutedEventArgs)
        ' Each sync handler copies only while its own control is the visible one. Writing into the
        ' hidden control fires that control's change handler, but the handler sees its control
        ' hidden and does not copy back, so the two never loop.
        If txtCurrentPasswordUnmasked.Visibility = Visibility.Collapsed Then
            txtCurrentPasswordUnmasked.Text = txtCurrentPassword.Password
        End If
    End Sub

    Private Sub txtCurrentPasswordUnmasked_TextChanged(sender As Object, e As TextChangedEventArgs)
        If txtCurrentPasswordUnmasked.Visibility = Visibility.Visible Then
            txtCurrentPassword.Password = txtCurrentPasswordUnmasked.Text
        End If
    End Sub

    Private Sub txtNewPassword_PasswordChanged(sender As Object, e As RoutedEventArgs)
        If txtNewPasswordUnmasked.Visibility = Visibility.Collapsed Then
            txtNewPasswordUnmasked.Text = txtNewPassword.Password
        End If
    End Sub

    Private Sub txtNewPasswordUnmasked_TextChanged(sender As Object, e As TextChangedEventArgs)
        If txtNewPasswordUnmasked.Visibility = Visibility.Visible Then
            txtNewPassword.Password = txtNewPasswordUnmasked.Text
        End If
    End Sub

    Private Sub txtConfirmPassword_PasswordChanged(sender As Object, e As RoutedEventArgs)
        If txtConfirmPasswordUnmasked.Visibility = Visibility.Collapsed Then
            txtConfirmPasswordUnmasked.Text = txtConfirmPassword.Password
        End If
    End Sub

    Private Sub txtConfirmPasswordUnmasked_TextChanged(sender As Object, e As TextChangedEventArgs)
        If txtConfirmPasswordUnmasked.Visibility = Visibility.Visible Then
            txtConfirmPassword.Password = txtConfirmPasswordUnmasked.Text
        End If
    End Sub

    ' ── Update Password Action ──
    Private Sub btnUpdatePassword_Click(sender As Object, e As RoutedEventArgs)
        ' Reads whichever control is visible. The sync handlers keep both holding the same value,
        ' so this just takes the one the user is editing.
        Dim currentPwd As String = If(txtCurrentPasswordUnmasked.Visibility = Visibility.Visible, txtCurrentPasswordUnmasked.Text, txtCurrentPassword.Password)
        Dim newPwd As String = If(txtNewPasswordUnmasked.Visibility = Visibility.Visible, txtNewPasswordUnmasked.Text, txtNewPassword.Password)
        Dim confirmPwd As String = If(txtConfirmPasswordUnmasked.Visibility = Visibility.Visible, txtConfirmPasswordUnmasked.Text, txtConfirmPassword.Password)

        ' Validation 1: All fields required
        If String.IsNullOrWhiteSpace(currentPwd) Then
            ShowMessage("Please enter your current password.", True)
            txtCurrentPassword.Focus()
            Return
        End If
        If String.IsNullOrWhiteSpace(newPwd) Then
            ShowMessage("Please enter a new password.", True)
            txtNewPassword.Focus()
            Return
        End If
        ' The minimum is three characters, counted before the value is trimmed for saving.
        If newPwd.Length < 3 Then
            ShowMessage("New password must be at least 3 characters long.", True)
            txtNewPassword.Focus()
            Return
        End If
        ' Confirmation must equal the new password exactly. The focus moves to the masked box even
        ' if the unmasked one is showing.
        If newPwd <> confirmPwd Then
            ShowMessage("New password and confirmation password do not match.", True)
            txtConfirmPassword.Focus()
            Return
        End If

        ' Rejects reuse by comparing the raw entered text, before any hashing.
        If newPwd = currentPwd Then
            ShowMessage("New password must be different from your current password.", True)
            txtNewPassword.Focus()
            Return
        End If

        ' Validation 2: Check current password against the stored salted hash, as the sign-in does
        Dim isCurrentMatch As Boolean = False
        Dim dbCurPassStored As String = ""
        ' The stored hash is read only if the column exists and is not null. An empty or missing
        ' hash leaves isCurrentMatch False.
        If _currentUserRow IsNot Nothing AndAlso _currentUserRow.Table.Columns.Contains("PasswordHash") AndAlso Not IsDBNull(_currentUserRow("PasswordHash")) Then
            dbCurPassStored = _currentUserRow("PasswordHash").ToString().Trim()
        End If
        If Not String.IsNullOrEmpty(dbCurPassStored) Then
            ' The entered password is trimmed and hashed with the row's stored salt, then compared
            ' to the stored hash ignoring case. A null salt converts to an empty string.
            isCurrentMatch = String.Equals(GarsaVia.PasswordSecurityService.ComputeSha256(currentPwd.Trim(), Convert.ToString(_currentUserRow("PasswordSalt"))), dbCurPassStored, StringComparison.OrdinalIgnoreCase)
        End If

        If Not isCurrentMatch Then
            ShowMessage("The current password you entered is incorrect.", True)
            txtCurrentPassword.Focus()
            Return
        End If

        ' ── Proceed to save updates ──
        Try
            ' Saving is reached only after a successful match, which needs a row, so userId and
            ' userRole normally come from _currentUserRow.
            Dim userId As Integer = 0
            Dim userRole As String = _currentUserRole
            If _currentUserRow IsNot Nothing AndAlso _currentUserRow.Table.Columns.Contains("UserId") AndAlso Not IsDBNull(_currentUserRow("UserId")) Then
                userId = Convert.ToInt32(_currentUserRow("UserId"))
            End If
            If _currentUserRow IsNot Nothing AndAlso _currentUserRow.Table.Columns.Contains("UserRole") AndAlso Not IsDBNull(_currentUserRow("UserRole")) Then
                userRole = _currentUserRow("UserRole").ToString()
            End If
            ' Sends the row's AssignedCompanyIds back unchanged, so the save keeps the user's
            ' company assignments; without a value it sends an empty string.
            Dim compIds As String = If(_currentUserRow IsNot Nothing AndAlso _currentUserRow.Table.Columns.Contains("AssignedCompanyIds") AndAlso Not IsDBNull(_currentUserRow("AssignedCompanyIds")), _currentUserRow("AssignedCompanyIds").ToString(), "")
            Dim cleanNewPlain As String = newPwd.Trim()
            ' A fresh salt is made for every change. The new hash is stored with it, and an
            ' encrypted form of the same trimmed password is sent as p_Password.
            Dim newSaltVal As String = GarsaVia.PasswordSecurityService.GenerateRandomSalt()
            Dim newHashVal As String = GarsaVia.PasswordSecurityService.ComputeSha256(cleanNewPlain, newSaltVal)
            Dim encryptedPasswordHex As String = GarsaVia.PasswordSecurityService.EncryptPassword(cleanNewPlain)
            ' Each p_Can flag is taken from the matching application resource and turned into 1 or
            ' 0, so the save rewrites the permissions from the current session's values. A missing
            ' resource converts to 0.
            Dim spParams As New Dictionary(Of String, Object) From {
                {"p_OpMode", "SAVE_USER"},
                {"p_UserId", userId},
                {"p_UserName", _currentUserName.Trim()},
                {"p_Password", encryptedPasswordHex},
                {"p_UserRole", If(String.IsNullOrWhiteSpace(userRole), "SUPER ADMIN", userRole)},
                {"p_IsActive", 1},
                {"p_CompanyIds", compIds},
                {"p_CanRetail", If(Convert.ToBoolean(Application.Current.Resources("CanAccessRetail")), 1, 0)},
                {"p_CanPurchase", If(Convert.ToBoolean(Application.Current.Resources("CanAccessPurchase")), 1, 0)},
                {"p_CanSales", If(Convert.ToBoolean(Application.Current.Resources("CanAccessIssueSales")), 1, 0)},
                {"p_CanBarcode", If(Convert.ToBoolean(Application.Current.Resources("CanAccessBarcoding")), 1, 0)},
                {"p_CanNote", If(Convert.ToBoolean(Application.Current.Resources("CanAccessCreditDebitNote")), 1, 0)},
                {"p_CanEInvoice", If(Convert.ToBoolean(Application.Current.Resources("CanAccessEInvoiceEWaybill")), 1, 0)},
                {"p_CanReports", If(Convert.ToBoolean(Application.Current.Resources("CanAccessReports")), 1, 0)},
                {"p_CanAccounts", If(Convert.ToBoolean(Application.Current.Resources("CanAccessAccounts")), 1, 0)},
                {"p_CanRefining", If(Convert.ToBoolean(Application.Current.Resources("CanAccessRefining")), 1, 0)},
                {"p_CanSettings", If(Convert.ToBoolean(Application.Current.Resources("CanAccessSettings")), 1, 0)},
                {"p_CanUserMgmt", If(Convert.ToBoolean(Application.Current.Resources("CanAccessUserManagement")), 1, 0)},
                {"p_CanGeneralSettings", If(Convert.ToBoolean(Application.Current.Resources("CanAccessGeneralSettings")), 1, 0)},
                {"p_PasswordHash", newHashVal},
                {"p_PasswordSalt", newSaltVal}
            }
            Dim db = New GarsaVia.DBHelper()
            ' The returned DataSet is ignored, so any call that does not throw counts as a
            ' success.
            db.MySelectSP_mysql("COMMON", "sp_Ctrl_ManageUsers", GarsaVia.Utilities.SerializeJson(spParams))
            ' Updates the cached row so a second change in the same dialog checks against the new
            ' hash and salt instead of the old ones.
            If _currentUserRow IsNot Nothing AndAlso _currentUserRow.Table.Columns.Contains("Password") Then
                _currentUserRow("Password") = encryptedPasswordHex
            End If
            If _currentUserRow IsNot Nothing AndAlso _currentUserRow.Table.Columns.Contains("PasswordHash") Then
                _currentUserRow("PasswordHash") = newHashVal
                _currentUserRow("PasswordSalt") = newSaltVal
            End If
            ShowMessage("Password updated successfully!", False)
            ' Empties all six boxes. The success message stays visible because ShowMessage leaves
            ' the panel shown.
            ClearInputs()
        Catch ex As Exception
            ShowMessage("Failed to update password: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a flag as 1 or 0. It checks the named column in the matched row first, then the
    ''' application resource of the same name, and returns 1 when both are missing or unconvertible.
    ''' For example, with no row and no resource it returns 1.
    ''' </summary>
    Private Function GetPermissionVal(colName As String) As Integer
        If _currentUserRow IsNot Nothing AndAlso _currentUserRow.Table.Columns.Contains(colName) AndAlso Not IsDBNull(_currentUserRow(colName)) Then
            Try
                Return If(Convert.ToBoolean(_currentUserRow(colName)), 1, 0)
            Catch
            End Try
        End If
        If Application.Current.Resources.Contains(colName) Then
            Try
                Return If(Convert.ToBoolean(Application.Current.Resources(colName)), 1, 0)
            Catch
            End Try
        End If
        Return 1
    End Function

    Private Sub ClearInputs()
        txtCurrentPassword.Password = ""
        txtCurrentPasswordUnmasked.Text = ""
        txtNewPassword.Password = ""
        txtNewPasswordUnmasked.Text = ""
        txtConfirmPassword.Password = ""
        txtConfirmPasswordUnmasked.Text = ""
    End Sub

    ''' <summary>
    ''' Restyles the single message panel with either the error palette and alert icon or the
    ''' success palette and check icon. The panel stays visible until the next call replaces its
    ''' text.
    ''' </summary>
    Private Sub ShowMessage(msg As String, isError As Boolean)
        lblMessage.Text = msg
        If isError Then
            pnlMessage.Background = New SolidColorBrush(Color.FromRgb(254, 242, 242))
            pnlMessage.BorderBrush = New SolidColorBrush(Color.FromRgb(252, 165, 165))
            pnlMessage.BorderThickness = New Thickness(1)
            iconMessage.Kind = PackIconMaterialKind.AlertCircleOutline
            iconMessage.Foreground = New SolidColorBrush(Color.FromRgb(220, 38, 38))
            lblMessage.Foreground = New SolidColorBrush(Color.FromRgb(185, 28, 28))
        Else
            pnlMessage.Background = New SolidColorBrush(Color.FromRgb(236, 253, 245))
            pnlMessage.BorderBrush = New SolidColorBrush(Color.FromRgb(167, 243, 208))
            pnlMessage.BorderThickness = New Thickness(1)
            iconMessage.Kind = PackIconMaterialKind.CheckCircleOutline
            iconMessage.Foreground = New SolidColorBrush(Color.FromRgb(5, 150, 105))
            lblMessage.Foreground = New SolidColorBrush(Color.FromRgb(4, 120, 87))
        End If
        pnlMessage.Visibility = Visibility.Visible
    End Sub

    Private Sub btnSignOut_Click(sender As Object, e As RoutedEventArgs)

        ' Sign-out continues only when the backup window check returns True for the "signing out"
        ' action.
        If DatabaseBackupWindow.CheckAndEnforceCloseForAction("signing out") Then
            Dim confirm = CustomMessageBox.ShowBox(
                    "Are you sure you want to sign out and return to the login screen?",
                    vbQuestion + vbYesNo, "Sign Out Confirmation", Nothing)

            ' This dialog is closed before PerformSignOut runs, and its Owner is passed so the
            ' sign-out works from the window that opened the profile.
            If confirm = MsgBoxResult.Yes Then
                ' Close this profile window first
                Me.Close()

                ' Perform sign out on the main window passing this window's owner
                MainWindow.PerformSignOut(Me.Owner)
            End If
        End If
    End Sub

    Private Sub btnDatabaseBackup_Click(sender As Object, e As RoutedEventArgs)
        ' Repeats the authorization check made when the button's visibility was set, then opens
        ' the backup window modally with this dialog as its owner.
        If Not DatabaseBackupEngine.IsUserAuthorizedForBackup() Then
            CustomMessageBox.ShowBox("Access Denied: The Database Backup Utility is restricted to Company Admins and Super Admins only.", vbExclamation + vbOKOnly, "Security Restriction", Nothing)
            Return
        End If
        DatabaseBackupWindow.ShowModal(Me)
    End Sub
End Class

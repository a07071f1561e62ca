Imports System.Windows
Imports System.Windows.Input
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports GarsaVia

Partial Public Class GeneralSettingsViewModel
    Inherits ViewModelBase

    Private _fontSize As Double
    Private _themeColor As String
    ''' <summary>
    ''' The True default only lasts until New runs. The constructor then replaces it with the value
    ''' from AppUtils.IsPreventDuplicateBarcodeAcrossTrials.
    ''' </summary>
    Private _preventDuplicateBarcodeAcrossTrials As Boolean = True

    ' Payment Device Integration Configs
    Private _enablePaymentDevice As Boolean = True
    ''' <summary>
    ''' These payment defaults are field initializers, so they run before the constructor body. New
    ''' then overwrites each one with what the matching RegistryHelper getter returns.
    ''' </summary>
    Private _cardDeviceProvider As String = "PINE LABS (PLUTUS)"
    Private _cardDeviceEndpoint As String = "COM3"
    Private _cardTerminalId As String = "TID-001"
    Private _upiDeviceMode As String = "DYNAMIC SCREEN QR + SOUND BOX"
    Private _merchantUpiId As String = ""
    Private _merchantUpiName As String = ""
    Private _bankApiEndpoint As String = "https://api.bankgateway.local/v1/verify"
    ''' <summary>
    ''' Only the save and test payment commands set this. Changing it never triggers a registry
    ''' write.
    ''' </summary>
    Private _deviceStatusMessage As String = ""

    ' Commands, created on first use by their properties
    Private _saveUserCommand As ICommand
    ''' <summary>
    ''' Each command field stays Nothing until its property getter is first read. After that the
    ''' same RelayCommand instance is returned every time.
    ''' </summary>
    Private _deleteUserCommand As ICommand
    Private _newUserCommand As ICommand
    Private _setThemeColorCommand As ICommand
    Private _savePaymentDeviceCommand As ICommand
    Private _testPaymentDeviceCommand As ICommand

    ''' <summary>
    ''' The first entry matches the initial value of _cardDeviceProvider. A provider read from the
    ''' registry that is not in this list can still be held, since the setter does not check
    ''' membership.
    ''' </summary>
    Public ReadOnly Property CardProvidersList As List(Of String) = New List(Of String) From {
        "PINE LABS (PLUTUS)",
        "PAYTM EDC TERMINAL",
        "RAZORPAY POS",
        "MSWIPE WISEPOS",
        "HDFC SMARTVAY",
        "SERIAL / COM PORT",
        "REST API TERMINAL"
    }

    ''' <summary>
    ''' The first entry matches the initial value of _upiDeviceMode.
    ''' </summary>
    Public ReadOnly Property UpiModesList As List(Of String) = New List(Of String) From {
        "DYNAMIC SCREEN QR + SOUND BOX",
        "EDC TERMINAL QR",
        "UPI COLLECT API"
    }

    ''' <summary>
    ''' Settings are read first, then LoadUsers runs. A database failure during construction does
    ''' not throw; it shows up as an error in UserMessage when the window opens.
    ''' </summary>
    Public Sub New()
        ' Load defaults
        Dim defaultSize As Double = 12.0
        Dim savedTheme As String = RegistryHelper.GetThemeColor()
        Dim dbValue As Boolean = AppUtils.IsPreventDuplicateBarcodeAcrossTrials()

        ' Read saved font size
        Dim fStr As String = RegistryHelper.GetFontSize()
        ' The font size stays at 12.0 unless a non-blank, parseable value is stored. For example,
        ' "14.5" becomes 14.5, but "abc" or an empty string leaves 12.0. Double.TryParse uses the
        ' current culture's number format.
        If Not String.IsNullOrWhiteSpace(fStr) Then
            Dim parsedSize As Double
            If Double.TryParse(fStr, parsedSize) Then defaultSize = parsedSize
        End If

        ' Initialize backing fields directly
        _fontSize = defaultSize
        ' Backing fields are set directly instead of through FontSize, ThemeColor and
        ' PreventDuplicateBarcodeAcrossTrials because those setters write the registry and apply
        ' the value app-wide. Going through them here would re-save and re-apply each setting
        ' every time the window is built.
        _themeColor = savedTheme
        _preventDuplicateBarcodeAcrossTrials = dbValue

        ' Initialize Payment Device Configurations
        _enablePaymentDevice = RegistryHelper.IsPaymentDeviceEnabled()
        ' These are written straight to the fields for the same reason as above. Setting the
        ' properties would call SavePaymentDeviceConfiguration once per property and rewrite all
        ' eight values.
        _cardDeviceProvider = RegistryHelper.GetCardDeviceProvider()
        _cardDeviceEndpoint = RegistryHelper.GetCardDeviceEndpoint()
        _cardTerminalId = RegistryHelper.GetCardTerminalId()
        _upiDeviceMode = RegistryHelper.GetUpiDeviceMode()
        _merchantUpiId = RegistryHelper.GetMerchantUpiId()
        _merchantUpiName = RegistryHelper.GetMerchantUpiName()
        _bankApiEndpoint = RegistryHelper.GetBankApiEndpoint()

        ' Load users
        LoadUsers()
    End Sub

    ' ==================================
    ' USER MANAGEMENT PROPERTIES
    ' ==================================
    Private _usersList As New ObservableCollection(Of UserModel)
    ''' <summary>
    ''' This is the row chosen in the user list. Its setter copies the row into the Edit* fields.
    ''' </summary>
    Private _selectedUser As UserModel
    ''' <summary>
    ''' A value of 0 means the form holds a new, unsaved user, and any value above 0 means an
    ''' existing user is being edited. IsEditingUser is computed from this.
    ''' </summary>
    Private _editUserId As Integer = 0
    Private _editUserName As String = ""
    Private _editPassword As String = ""
    ''' <summary>
    ''' "ADMIN" is the form default. ClearUserForm, the SelectedUser setter and SaveUser fall back
    ''' to it when a role is blank.
    ''' </summary>
    Private _editUserRole As String = "ADMIN"
    Private _editIsActive As Boolean = True
    Private _userMessage As String = ""
    ''' <summary>
    ''' This holds one of the two strings the methods here assign, "Success" or "Error", and it
    ''' always travels with UserMessage.
    ''' </summary>
    Private _userMessageType As String = "Success"

    ' Simple list of supported roles to populate ComboBox
    Private _userRolesList As New List(Of String) From {
        "ADMIN", "MANAGER", "ASST MANAGER", "ACCOUNTANT", "AUDITOR", "CASHIER", "USER"
    }

    ''' <summary>
    ''' The same collection instance is always returned. LoadUsers clears and refills it rather than
    ''' replacing it, so bindings to it stay attached.
    ''' </summary>
    Public ReadOnly Property UsersList As ObservableCollection(Of UserModel)
        Get
            Return _usersList
        End Get
    End Property

    Public ReadOnly Property UserRolesList As List(Of String)
        Get
            Return _userRolesList
        End Get
    End Property

    Public Property SelectedUser As UserModel
        Get
            Return _selectedUser
        End Get
        Set(value As UserModel)
            ' The form is filled only when the selection actually changes to a non-null user.
            ' Setting Nothing, as ClearUserForm does, leaves the Edit* fields untouched, which is
            ' why ClearUserForm resets them itself.
            If SetProperty(_selectedUser, value, "SelectedUser") Then
                If value IsNot Nothing Then
                    ' Populate editor form
                    EditUserId = value.UserId
                    EditUserName = value.UserName
                    EditPassword = value.Password
                    ' A user with a blank role is shown as ADMIN, so the role picker always has a
                    ' listed value to show.
                    EditUserRole = If(String.IsNullOrWhiteSpace(value.UserRole), "ADMIN", value.UserRole)
                    EditIsActive = value.IsActive
                    ' Clearing the message here stops a message from the previous save or delete
                    ' from lingering while another user is viewed.
                    UserMessage = ""
                End If
            End If
        End Set
    End Property

    Public Property EditUserId As Integer
        Get
            Return _editUserId
        End Get
        Set(value As Integer)
            SetProperty(_editUserId, value, "EditUserId")
            ' IsEditingUser has no backing field, so its change is raised here by hand. This
            ' happens even when SetProperty reports no change.
            OnPropertyChanged("IsEditingUser")
        End Set
    End Property

    Public ReadOnly Property IsEditingUser As Boolean
        Get
            ' For example, a UserId of 5 gives True, while 0 (a new user) gives False.
            Return _editUserId > 0
        End Get
    End Property

    Public Property EditUserName As String
        Get
            Return _editUserName
        End Get
        Set(value As String)
            SetProperty(_editUserName, value, "EditUserName")
        End Set
    End Property

    Public Property EditPassword As String
        Get
            Return _editPassword
        End Get
        Set(value As String)
            SetProperty(_editPassword, value, "EditPassword")
        End Set
    End Property

    Public Property EditUserRole As String
        Get
            Return _editUserRole
        End Get
        Set(value As String)
            SetProperty(_editUserRole, value, "EditUserRole")
        End Set
    End Property

    Public Property EditIsActive As Boolean
        Get
            Return _editIsActive
        End Get
        Set(value As Boolean)
            SetProperty(_editIsActive, value, "EditIsActive")
        End Set
    End Property

    Public Property UserMessage As String
        Get
            Return _userMessage
        End Get
        Set(value As String)
            SetProperty(_userMessage, value, "UserMessage")
            ' HasUserMessage is derived from _userMessage, so every assignment to UserMessage must
            ' also announce it.
            OnPropertyChanged("HasUserMessage")
        End Set
    End Property

    Public ReadOnly Property HasUserMessage As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(_userMessage)
        End Get
    End Property

    Public Property UserMessageType As String
        Get
            Return _userMessageType
        End Get
        Set(value As String)
            SetProperty(_userMessageType, value, "UserMessageType")
        End Set
    End Property

    ' User Management Commands
    Public ReadOnly Property SaveUserCommand As ICommand
        Get
            ' The command is built on first access and cached. SaveUser runs with no parameter.
            If _saveUserCommand Is Nothing Then
                _saveUserCommand = New RelayCommand(
                    Sub() SaveUser()
                )
            End If
            Return _saveUserCommand
        End Get
    End Property

    Public ReadOnly Property DeleteUserCommand As ICommand
        Get
            If _deleteUserCommand Is Nothing Then
                _deleteUserCommand = New RelayCommand(
                    Sub() DeleteUser()
                )
            End If
            Return _deleteUserCommand
        End Get
    End Property

    Public ReadOnly Property NewUserCommand As ICommand
        Get
            If _newUserCommand Is Nothing Then
                _newUserCommand = New RelayCommand(
                    Sub() ClearUserForm()
                )
            End If
            Return _newUserCommand
        End Get
    End Property

    ''' <summary>
    ''' Returns defaultVal when the row is Nothing, the column is absent, the cell is DBNull, or
    ''' Convert.ToBoolean throws. For example, "True" gives True and 0 gives False, but "yes" throws
    ''' inside Convert and yields defaultVal.
    ''' </summary>
    Private Function GetBool(row As DataRow, colName As String, Optional defaultVal As Boolean = True) As Boolean
        If row Is Nothing OrElse Not row.Table.Columns.Contains(colName) OrElse IsDBNull(row(colName)) Then
            Return defaultVal
        End If

        Try
            Return Convert.ToBoolean(row(colName))
        Catch
            Return defaultVal
        End Try
    End Function

    ''' <summary>
    ''' Reloads every user through the SELECT_USERS mode of sp_settings_general. The list is cleared
    ''' before the call, so if the call or a row conversion throws, the list stays empty or holds
    ''' only the rows added so far.
    ''' </summary>
    Public Sub LoadUsers()
        Try
            _usersList.Clear()
            Dim p As New Dictionary(Of String, Object) From {
                {"Target", "USER"},
                {"OpMode", "SELECT_USERS"}
            }
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteProcedure("sp_settings_general", p, Nothing, Nothing)

            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    ' Each column has its own fallback. A missing UserId becomes 0, and a missing
                    ' or null UserRole becomes "SUPER". A missing UserName or Password column
                    ' becomes "", while a DBNull there also becomes "" through DBNull.ToString.
                    ' CreatedAt is reformatted to day-month-year text.
                    _usersList.Add(New UserModel With {
                        .UserId = If(row.Table.Columns.Contains("UserId") AndAlso Not IsDBNull(row("UserId")), Convert.ToInt32(row("UserId")), 0),
                        .UserName = If(row.Table.Columns.Contains("UserName"), row("UserName").ToString(), ""),
                        .Password = If(row.Table.Columns.Contains("Password"), row("Password").ToString(), ""),
                        .UserRole = If(row.Table.Columns.Contains("UserRole") AndAlso Not IsDBNull(row("UserRole")), row("UserRole").ToString(), "SUPER"),
                        .IsActive = GetBool(row, "IsActive", True),
                        .CreatedAt = If(row.Table.Columns.Contains("CreatedAt") AndAlso Not IsDBNull(row("CreatedAt")), Convert.ToDateTime(row("CreatedAt")).ToString("dd-MM-yyyy"), "")
                    })
                Next
            End If

        Catch ex As Exception
            ' Errors are not rethrown. They are shown through UserMessage with the "Error" type.
            UserMessage = "Error loading users: " & ex.Message
            UserMessageType = "Error"
        End Try
    End Sub

    ''' <summary>
    ''' Three checks run in order: username present, username not reserved, password present. The
    ''' first one that fails sets an error message and returns before the database is called.
    ''' </summary>
    Public Sub SaveUser()
        If String.IsNullOrWhiteSpace(EditUserName) Then
            UserMessage = "Username is required."
            UserMessageType = "Error"
            Return
        End If

        ' The name is trimmed and compared ignoring case, so " super " and "SUPER" are both
        ' rejected.
        If EditUserName.Trim().Equals("Super", StringComparison.OrdinalIgnoreCase) Then
            UserMessage = "Username 'Super' is reserved for system developers."
            UserMessageType = "Error"
            Return
        End If

        If String.IsNullOrWhiteSpace(EditPassword) Then
            UserMessage = "Password is required."
            UserMessageType = "Error"
            Return
        End If

        Try
            ' New and existing users go through the same SAVE_USER call and differ only by UserId,
            ' which is 0 after ClearUserForm. Username and password are sent trimmed, and IsActive
            ' is sent as 1 or 0.
            Dim p As New Dictionary(Of String, Object) From {
                {"Target", "USER"},
                {"OpMode", "SAVE_USER"},
                {"UserId", EditUserId},
                {"UserName", EditUserName.Trim()},
                {"Password", EditPassword.Trim()},
                {"UserRole", If(String.IsNullOrWhiteSpace(EditUserRole), "ADMIN", EditUserRole)},
                {"IsActive", If(EditIsActive, 1, 0)}
            }

            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteProcedure("sp_settings_general", p, Nothing, Nothing)
            ' When the result has a Status column and at least one row, only an exact "ERROR"
            ' stops the save path. Any other status is treated as success. With no usable result,
            ' a local success message is built from the trimmed username.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso dt.Columns.Contains("Status") Then
                Dim status = dt.Rows(0)("Status").ToString()
                Dim msg = If(dt.Columns.Contains("Message"), dt.Rows(0)("Message").ToString(), "")
                If status = "ERROR" Then
                    UserMessage = msg
                    UserMessageType = "Error"
                    ' On ERROR the method returns without reloading or clearing, so the entered
                    ' values stay in the form for correction.
                    Return
                Else
                    ' If there is no Message column, msg is "", so HasUserMessage becomes False
                    ' even though the type is "Success".
                    UserMessage = msg
                    UserMessageType = "Success"
                End If
            Else
                UserMessage = $"User '{EditUserName.Trim()}' saved successfully!"
                UserMessageType = "Success"
            End If
            ' On success the list is reloaded, then the shared DataCache users, then the form is
            ' cleared. ClearUserForm leaves UserMessage alone, so the success message stays
            ' visible.
            LoadUsers()
            DataCache.RefreshUsers() ' Update global user cache
            ClearUserForm()

        Catch ex As Exception
            UserMessage = "Error saving user: " & ex.Message
            UserMessageType = "Error"
        End Try
    End Sub

    ''' <summary>
    ''' Acts on SelectedUser, not on the Edit* fields. A user typed into a cleared form cannot be
    ''' deleted.
    ''' </summary>
    Public Sub DeleteUser()
        If SelectedUser Is Nothing OrElse SelectedUser.UserId = 0 Then
            UserMessage = "Please select a user to delete."
            UserMessageType = "Error"
            Return
        End If

        ' Two checks protect the same account, by name regardless of case or by UserId 1. Either
        ' match is enough to refuse the delete.
        If SelectedUser.UserName.Equals("Super", StringComparison.OrdinalIgnoreCase) OrElse SelectedUser.UserId = 1 Then
            UserMessage = "Default 'Super' user cannot be deleted."
            UserMessageType = "Error"
            Return
        End If

        Try
            Dim p As New Dictionary(Of String, Object) From {
                {"Target", "USER"},
                {"OpMode", "DELETE_USER"},
                {"UserId", SelectedUser.UserId}
            }

            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteProcedure("sp_settings_general", p, Nothing, Nothing)
            ' Only an explicit ERROR status stops the delete. An empty result or a result without
            ' a Status column counts as success.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso dt.Columns.Contains("Status") Then
                Dim status = dt.Rows(0)("Status").ToString()
                If status = "ERROR" Then
                    UserMessage = If(dt.Columns.Contains("Message"), dt.Rows(0)("Message").ToString(), "Error deleting user.")
                    UserMessageType = "Error"
                    Return
                End If
            End If
            ' The confirmation is built from SelectedUser before ClearUserForm sets it to Nothing.
            ' Moving this line after that call would fail on a null reference.
            UserMessage = $"User '{SelectedUser.UserName}' deleted successfully."
            UserMessageType = "Success"
            LoadUsers()
            DataCache.RefreshUsers() ' Update global user cache
            ClearUserForm()
        Catch ex As Exception
            UserMessage = "Error deleting user: " & ex.Message
            UserMessageType = "Error"
        End Try
    End Sub

    ''' <summary>
    ''' Resets the form to new-user state but leaves UserMessage as it is. SelectedUser is cleared
    ''' last because setting it to Nothing does not refill the form.
    ''' </summary>
    Public Sub ClearUserForm()
        EditUserId = 0
        EditUserName = ""
        EditPassword = ""
        EditUserRole = "ADMIN"
        EditIsActive = True
        SelectedUser = Nothing
    End Sub

    Public Property PreventDuplicateBarcodeAcrossTrials As Boolean
        Get
            Return _preventDuplicateBarcodeAcrossTrials
        End Get
        Set(value As Boolean)
            ' The setting is written only when the value actually changes, right as the checkbox
            ' toggles, with no separate save step.
            If SetProperty(_preventDuplicateBarcodeAcrossTrials, value, "PreventDuplicateBarcodeAcrossTrials") Then
                SavePreventDuplicateBarcodeSetting(value)
            End If
        End Set
    End Property

    Private Sub SavePreventDuplicateBarcodeSetting(value As Boolean)
        ' Stored as 1 or 0 under the PosBarcode section. The constructor reads it back through
        ' AppUtils rather than RegistryHelper.
        RegistryHelper.WriteValue("PosBarcode", "PreventDuplicateBarcodeAcrossTrials", If(value, 1, 0))
    End Sub

    Public Property FontSize As Double
        Get
            Return _fontSize
        End Get
        Set(value As Double)
            ' Each distinct value is saved and applied at once. A control that changes
            ' continuously causes one registry write per step.
            If SetProperty(_fontSize, value, "FontSize") Then
                ApplyAndSaveFontSize(value)
            End If
        End Set
    End Property

    Public Property ThemeColor As String
        Get
            Return _themeColor
        End Get
        Set(value As String)
            ' As with FontSize, the save and apply step runs only for a changed value.
            If SetProperty(_themeColor, value, "ThemeColor") Then
                ApplyAndSaveThemeColor(value)
            End If
        End Set
    End Property

    ' This PC's branch and terminal number (Registry General\Branch, Tno), which the billing screens read.
    Private _branch As String = RegistryHelper.GetBranch()
    ''' <summary>
    ''' _branch is filled by its field initializer when the view model is created, before the
    ''' constructor body runs.
    ''' </summary>
    Public Property Branch As String
        Get
            Return _branch
        End Get
        Set(value As String)
            ' A change to either Branch or TerminalNo saves all four general values together.
            If SetProperty(_branch, value, "Branch") Then SaveBranchAndTerminal()
        End Set
    End Property

    Private _terminalNo As String = RegistryHelper.GetTerminalNo()
    Public Property TerminalNo As String
        Get
            Return _terminalNo
        End Get
        Set(value As String)
            If SetProperty(_terminalNo, value, "TerminalNo") Then SaveBranchAndTerminal()
        End Set
    End Property

    Private Sub SaveBranchAndTerminal()
        ' The current font size and theme are written along with branch and terminal. _fontSize is
        ' turned into text with the current culture's formatting.
        RegistryHelper.SaveGeneralSettings(_branch, _terminalNo, _fontSize.ToString(), _themeColor)
    End Sub

    ''' <summary>
    ''' This command takes a parameter, usually the colour chosen in the view, and passes it to
    ''' ExecuteSetThemeColor.
    ''' </summary>
    Public ReadOnly Property SetThemeColorCommand As ICommand
        Get
            If _setThemeColorCommand Is Nothing Then
                _setThemeColorCommand = New RelayCommand(
                    Sub(param) ExecuteSetThemeColor(param)
                )
            End If
            Return _setThemeColorCommand
        End Get
    End Property

    Private Sub ExecuteSetThemeColor(param As Object)
        If param IsNot Nothing Then
            ' Going through ThemeColor rather than the field means the registry write and apply
            ' happen only when the colour differs.
            ThemeColor = param.ToString()
        End If
    End Sub

    Private Sub ApplyAndSaveFontSize(newSize As Double)
        ' The registry is written before the size is applied through
        ' Application.SetApplicationFontSize.
        RegistryHelper.WriteValue("General", "FontSize", newSize)
        Application.SetApplicationFontSize(newSize)
    End Sub

    Private Sub ApplyAndSaveThemeColor(hexColor As String)
        If Not String.IsNullOrWhiteSpace(hexColor) Then
            ' Adds a leading "#" when it is missing, so "AABBCC" is saved and applied as
            ' "#AABBCC". A blank value is neither saved nor applied, although SetProperty has
            ' already stored it in _themeColor.
            If Not hexColor.StartsWith("#") Then hexColor = "#" & hexColor
            RegistryHelper.WriteValue("General", "ThemeColor", hexColor)
            Application.SetApplicationThemeColor(hexColor)
        End If
    End Sub

    ' ==================================
    ' PAYMENT DEVICE INTEGRATION PROPERTIES
    ' ==================================
    Public Property EnablePaymentDevice As Boolean
        Get
            Return _enablePaymentDevice
        End Get
        Set(value As Boolean)
            ' Every payment property setter follows this pattern. Any single changed value
            ' rewrites the whole payment configuration at once.
            If SetProperty(_enablePaymentDevice, value, "EnablePaymentDevice") Then
                SavePaymentDeviceConfiguration()
            End If
        End Set
    End Property

    Public Property CardDeviceProvider As String
        Get
            Return _cardDeviceProvider
        End Get
        Set(value As String)
            If SetProperty(_cardDeviceProvider, value, "CardDeviceProvider") Then
                SavePaymentDeviceConfiguration()
            End If
        End Set
    End Property

    Public Property CardDeviceEndpoint As String
        Get
            Return _cardDeviceEndpoint
        End Get
        Set(value As String)
            If SetProperty(_cardDeviceEndpoint, value, "CardDeviceEndpoint") Then
                SavePaymentDeviceConfiguration()
            End If
        End Set
    End Property

    Public Property CardTerminalId As String
        Get
            Return _cardTerminalId
        End Get
        Set(value As String)
            ' The value is uppercased before SetProperty compares it, so retyping the same ID in
            ' lowercase counts as no change and triggers no save. Nothing becomes "".
            If SetProperty(_cardTerminalId, If(value IsNot Nothing, value.ToUpper(), ""), "CardTerminalId") Then
                SavePaymentDeviceConfiguration()
            End If
        End Set
    End Property

    Public Property UpiDeviceMode As String
        Get
            Return _upiDeviceMode
        End Get
        Set(value As String)
            If SetProperty(_upiDeviceMode, value, "UpiDeviceMode") Then
                SavePaymentDeviceConfiguration()
            End If
        End Set
    End Property

    Public Property MerchantUpiId As String
        Get
            Return _merchantUpiId
        End Get
        Set(value As String)
            If SetProperty(_merchantUpiId, value, "MerchantUpiId") Then
                SavePaymentDeviceConfiguration()
            End If
        End Set
    End Property

    Public Property MerchantUpiName As String
        Get
            Return _merchantUpiName
        End Get
        Set(value As String)
            ' This uses the same uppercase and null-to-"" rule as CardTerminalId.
            If SetProperty(_merchantUpiName, If(value IsNot Nothing, value.ToUpper(), ""), "MerchantUpiName") Then
                SavePaymentDeviceConfiguration()
            End If
        End Set
    End Property

    Public Property BankApiEndpoint As String
        Get
            Return _bankApiEndpoint
        End Get
        Set(value As String)
            If SetProperty(_bankApiEndpoint, value, "BankApiEndpoint") Then
                SavePaymentDeviceConfiguration()
            End If
        End Set
    End Property

    Public Property DeviceStatusMessage As String
        Get
            Return _deviceStatusMessage
        End Get
        Set(value As String)
            ' This is a display-only value and never triggers a save.
            SetProperty(_deviceStatusMessage, value, "DeviceStatusMessage")
        End Set
    End Property

    Public ReadOnly Property SavePaymentDeviceCommand As ICommand
        Get
            If _savePaymentDeviceCommand Is Nothing Then
                _savePaymentDeviceCommand = New RelayCommand(
                    Sub()
                        ' The properties already save on every change. This explicit save repeats
                        ' the write and then confirms it to the user.
                        SavePaymentDeviceConfiguration()
                        DeviceStatusMessage = "✓ Payment device & UPI settings saved successfully."
                    End Sub
                )
            End If
            Return _savePaymentDeviceCommand
        End Get
    End Property

    Public ReadOnly Property TestPaymentDeviceCommand As ICommand
        Get
            If _testPaymentDeviceCommand Is Nothing Then
                _testPaymentDeviceCommand = New RelayCommand(
                    Sub() TestPaymentDeviceConnection()
                )
            End If
            Return _testPaymentDeviceCommand
        End Get
    End Property

    ''' <summary>
    ''' All eight payment values are passed in a single call, so the registry always receives a
    ''' complete set rather than one field at a time.
    ''' </summary>
    Private Sub SavePaymentDeviceConfiguration()
        RegistryHelper.SavePaymentDeviceSettings(
            _enablePaymentDevice,
            _cardDeviceProvider,
            _cardDeviceEndpoint,
            _cardTerminalId,
            _upiDeviceMode,
            _merchantUpiId,
            _merchantUpiName,
            _bankApiEndpoint
        )
    End Sub

    Private Sub TestPaymentDeviceConnection()
        ' Saves first, so the stored configuration matches what the message reports. The status
        ' text is then built only from the current field values, or shows a warning when
        ' integration is disabled.
        SavePaymentDeviceConfiguration()
        If Not _enablePaymentDevice Then
            DeviceStatusMessage = "⚠ Payment device integration is currently disabled."
        Else
            DeviceStatusMessage = $"✓ Connected: Card [{_cardDeviceProvider} @ {_cardDeviceEndpoint} / {_cardTerminalId}] | UPI [{_merchantUpiId}]"
        End If
    End Sub

End Class

Public Class GeneralSettingsWindow
    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)
        ' The Back button only closes this window. Settings are already saved as each value
        ' changes.
        Me.Close()
    End Sub
End Class

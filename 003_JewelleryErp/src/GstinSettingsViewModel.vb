' Keeps the GSTIN lookup service settings for one settings screen. The constructor loads a single
' stored row into bindable properties, and SaveSettings writes every property back in one call.
' Saving is gated by IsSuperUser twice: once as the command's CanExecute and again inside
' SaveSettings, because the method is public. ExecuteTestApi runs a live lookup with the form's
' GSTIN and reports the outcome through TestStatusMessage and a message box, holding IsTestingApi
' true while it runs. Load errors only reach TestStatusMessage, while save and test errors also
' raise a dialog.
Imports System.Windows
Imports GarsaVia
Imports System.Collections.Generic

Public Class GstinSettingsViewModel
    Inherits ViewModelBase

#Region "Properties"
    Private _clientId As String = ""
    Public Property ClientId As String
        Get
            Return _clientId
        End Get
        Set(value As String)
            ' Null is stored as an empty string, so the save parameters never carry Nothing for
            ' this field.
            Me.SetProperty(_clientId, If(value, ""), NameOf(ClientId))
        End Set
    End Property

    Private _clientSecret As String = ""
    Public Property ClientSecret As String
        Get
            Return _clientSecret
        End Get
        Set(value As String)
            Me.SetProperty(_clientSecret, If(value, ""), NameOf(ClientSecret))
        End Set
    End Property

    Private _gstin As String = ""
    Public Property Gstin As String
        Get
            Return _gstin
        End Get
        Set(value As String)
            ' The value is stored uppercased, so typing "ab12" keeps "AB12". Values read by
            ' LoadSettings pass through this setter too and are uppercased the same way.
            Me.SetProperty(_gstin, If(value, "").ToUpper(), NameOf(Gstin))
        End Set
    End Property

    Private _username As String = ""
    Public Property Username As String
        Get
            Return _username
        End Get
        Set(value As String)
            Me.SetProperty(_username, If(value, ""), NameOf(Username))
        End Set
    End Property

    Private _password As String = ""
    Public Property Password As String
        Get
            Return _password
        End Get
        Set(value As String)
            Me.SetProperty(_password, value, NameOf(Password))
        End Set
    End Property

    Private _authKey As String = ""
    Public Property AuthKey As String
        Get
            Return _authKey
        End Get
        Set(value As String)
            Me.SetProperty(_authKey, If(value, ""), NameOf(AuthKey))
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, which is also the value LoadSettings uses when the stored column is null.
    ''' </summary>
    Private _isSandbox As Boolean = True
    Public Property IsSandbox As Boolean
        Get
            Return _isSandbox
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isSandbox, value, NameOf(IsSandbox))
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, and LoadSettings restores True when the column is absent or null.
    ''' </summary>
    Private _enableLiveLookup As Boolean = True
    Public Property EnableLiveLookup As Boolean
        Get
            Return _enableLiveLookup
        End Get
        Set(value As Boolean)
            Me.SetProperty(_enableLiveLookup, value, NameOf(EnableLiveLookup))
        End Set
    End Property

    Private _apiBaseUrl As String = "https://api.mastersindia.co"
    Public Property ApiBaseUrl As String
        Get
            Return _apiBaseUrl
        End Get
        Set(value As String)
            ' Null falls back to the same default base address the field starts with, which is
            ' also what LoadSettings uses for a null column.
            Me.SetProperty(_apiBaseUrl, If(value, "https://api.mastersindia.co"), NameOf(ApiBaseUrl))
        End Set
    End Property

    ''' <summary>
    ''' Single status line for the screen, written by load errors, by a successful save (with the
    ''' time) and by each stage of the API test.
    ''' </summary>
    Private _testStatusMessage As String = ""
    Public Property TestStatusMessage As String
        Get
            Return _testStatusMessage
        End Get
        Set(value As String)
            Me.SetProperty(_testStatusMessage, value, NameOf(TestStatusMessage))
        End Set
    End Property

    ''' <summary>
    ''' True only while ExecuteTestApi is running; its Finally block clears it even when the lookup
    ''' throws.
    ''' </summary>
    Private _isTestingApi As Boolean = False
    Public Property IsTestingApi As Boolean
        Get
            Return _isTestingApi
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isTestingApi, value, NameOf(IsTestingApi))
        End Set
    End Property

    ''' <summary>
    ''' Recomputed from application-wide state on every read, with nothing cached. The role comes
    ''' from the CurrentUserRole resource, falling back to the UserRole application property when
    ''' the resource is missing, not a string, empty or whitespace.
    ''' </summary>
    Public ReadOnly Property IsSuperUser As Boolean
        Get
            Dim role As String = TryCast(Application.Current.Resources("CurrentUserRole"), String)
            If String.IsNullOrWhiteSpace(role) Then
                role = TryCast(Application.Current.Properties("UserRole"), String)
            End If
            Dim userName As String = TryCast(Application.Current.Resources("CurrentUserName"), String)

            ' Each match is ordinal and case-insensitive, so "super_admin" counts, and any single
            ' match is enough. For example, role "Admin" with user name "super" still yields True
            ' through the last check.
            Return (String.Equals(role, "SUPER", StringComparison.OrdinalIgnoreCase) OrElse
                    String.Equals(role, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                    String.Equals(role, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                    String.Equals(role, "Super Admin", StringComparison.OrdinalIgnoreCase) OrElse
                    String.Equals(userName, "Super", StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
#End Region

#Region "Commands"
    Public Property SaveSettingsCommand As RelayCommand
    Public Property TestApiCommand As RelayCommand
    Public Property LoadSettingsCommand As RelayCommand
#End Region

    Public Sub New()
        ' Save is offered only while IsSuperUser is True; the other two commands have no
        ' condition.
        SaveSettingsCommand = New RelayCommand(AddressOf SaveSettings, Function() IsSuperUser)
        TestApiCommand = New RelayCommand(AddressOf ExecuteTestApi)
        LoadSettingsCommand = New RelayCommand(AddressOf LoadSettings)

        ' Loading at construction lets the bound fields show stored values at once. If loading
        ' fails, the defaults stay and the error goes to TestStatusMessage.
        LoadSettings()
    End Sub

    Public Sub LoadSettings()
        Try
            ' Only the first row is read; a null or empty result leaves every property at its
            ' current value.
            Dim dt As DataTable = DBHelper.ExecuteSettingsAdvanced("GSTIN", "SELECT", Nothing)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                ' DBNull becomes an empty string before each setter runs, so Gstin is still
                ' uppercased by its own setter.
                ClientId = If(row("ClientId") Is DBNull.Value, "", row("ClientId").ToString())
                ClientSecret = If(row("ClientSecret") Is DBNull.Value, "", row("ClientSecret").ToString())
                Gstin = If(row("Gstin") Is DBNull.Value, "", row("Gstin").ToString())
                Username = If(row("Username") Is DBNull.Value, "", row("Username").ToString())
                Password = If(row("Password") Is DBNull.Value, "", row("Password").ToString())

                ' Convert.ToBoolean turns a stored bit or number into True for anything nonzero,
                ' which matches the 1 or 0 that SaveSettings writes.
                IsSandbox = If(row("IsSandbox") Is DBNull.Value, True, Convert.ToBoolean(row("IsSandbox")))
                ApiBaseUrl = If(row("ApiBaseUrl") Is DBNull.Value, "https://api.mastersindia.co", row("ApiBaseUrl").ToString())

                ' These two columns are checked first because reading a column the result lacks
                ' would throw and abort the rest of the load. A missing or null value gives the
                ' default.
                If dt.Columns.Contains("EnableLiveLookup") AndAlso row("EnableLiveLookup") IsNot DBNull.Value Then
                    EnableLiveLookup = Convert.ToBoolean(row("EnableLiveLookup"))
                Else
                    EnableLiveLookup = True
                End If

                If dt.Columns.Contains("AuthKey") AndAlso row("AuthKey") IsNot DBNull.Value Then
                    AuthKey = row("AuthKey").ToString()
                Else
                    AuthKey = ""
                End If


            End If
        Catch ex As Exception
            ' No dialog is shown here, and properties assigned before the failing column keep
            ' their new values.
            TestStatusMessage = "Error loading Master India settings: " & ex.Message
        End Try
    End Sub

    Public Sub SaveSettings()
        ' Checked again because SaveSettings is public and can be called without going through the
        ' command's CanExecute.
        If Not IsSuperUser Then
            CustomMessageBox.ShowBox("Access Denied: Only SUPER Admin role can save Master India GSTIN settings.", MsgBoxStyle.Exclamation, "Security Warning", Nothing)
            Return
        End If

        Try
            ' All nine values go in one SAVE call, so every stored field is overwritten, empty
            ' strings included. The booleans are sent as 1 or 0.
            Dim params As New Dictionary(Of String, Object) From {
                {"ClientId", ClientId},
                {"ClientSecret", ClientSecret},
                {"Gstin", Gstin},
                {"Username", Username},
                {"Password", Password},
                {"AuthKey", AuthKey},
                {"IsSandbox", If(IsSandbox, 1, 0)},
                {"EnableLiveLookup", If(EnableLiveLookup, 1, 0)},
                {"ApiBaseUrl", ApiBaseUrl}
            }

            DBHelper.ExecuteSettingsAdvancedNonQuery("GSTIN", "SAVE", params)

            CustomMessageBox.ShowBox("Master India GSTIN Settings saved successfully!", MsgBoxStyle.Information, "Settings Saved", Nothing)
            ' Uses 24-hour time, e.g. "Settings saved successfully at 14:05:09".
            TestStatusMessage = "Settings saved successfully at " & DateTime.Now.ToString("HH:mm:ss")
        Catch ex As Exception
            ' On failure only the dialog reports the error; TestStatusMessage keeps its earlier
            ' text.
            CustomMessageBox.ShowBox("Error saving settings: " & ex.Message, MsgBoxStyle.Critical, "Database Error", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub, so callers cannot await it or see its exceptions; everything after the first two
    ''' lines is covered by the Try below. IsTestingApi is raised before the await so the screen
    ''' shows progress at once.
    ''' </summary>
    Public Async Sub ExecuteTestApi()
        IsTestingApi = True
        TestStatusMessage = "Testing Master India API Connection..."

        Try
            ' Uses the GSTIN currently in the form, whether saved or not. A blank or whitespace
            ' value falls back to a fixed GSTIN so the test can still run.
            Dim testGstin As String = If(Not String.IsNullOrWhiteSpace(Gstin), Gstin, "32AAAAA0000A1Z5")
            Dim result As GstinDetailsResult = Await GstinLookupService.FetchGstinDetailsAsync(testGstin)

            ' A lookup that returns without success shows result.ErrorMessage; thrown exceptions
            ' take the Catch path instead.
            If result.IsSuccess Then
                TestStatusMessage = $"✓ API Connection Successful! Fetched: {result.PreferredLedgerName} ({result.Gstin}) - Status: {result.Status}"
                CustomMessageBox.ShowBox("Master India API Test Passed!" & vbCrLf & vbCrLf &
                             $"Sample GSTIN: {result.Gstin}" & vbCrLf &
                             $"Legal Name: {result.LegalName}" & vbCrLf &
                             $"Trade Name: {result.TradeName}" & vbCrLf &
                             $"State: {result.State} ({result.StateCode})" & vbCrLf &
                             $"Status: {result.Status}",
                             MsgBoxStyle.Information, "API Test Success", Nothing)
            Else
                TestStatusMessage = "❌ API Connection Failed: " & result.ErrorMessage
                CustomMessageBox.ShowBox("Master India API Test Failed: " & result.ErrorMessage, MsgBoxStyle.Exclamation, "API Test Failed", Nothing)
            End If
        Catch ex As Exception
            TestStatusMessage = "❌ Error testing API: " & ex.Message
            CustomMessageBox.ShowBox("Error testing API: " & ex.Message, MsgBoxStyle.Critical, "Error", Nothing)
        Finally
            ' Reset in Finally so that success, failure and exceptions all leave the flag False.
            IsTestingApi = False
        End Try
    End Sub
End Class

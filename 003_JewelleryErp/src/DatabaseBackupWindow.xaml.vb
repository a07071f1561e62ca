' Hosts a single-instance window for backing up the current user's databases and decrypting backup
' files. The shared _activeInstance is set when a window is constructed and cleared when it
' closes. ShowUtility, CheckAndEnforceCloseForAction and ForceClose use it to reuse, block on, or
' shut that window. Window_Loaded loads settings and fills the grid with the databases the user is
' assigned. The backup buttons feed ExecuteBackupsAsync, which runs DatabaseBackupEngine on each
' profile in turn while _isBackingUp and the cancellation source lock the controls and guard the
' closing path.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Public Class DatabaseBackupWindow
    Private _settings As BackupAppSettings
    ''' <summary>
    ''' Holds the same profile objects as _settings.Databases, not copies (TryCast on the type shows
    ''' it is a class), so status and last-backup values written to a row are what SaveSettings
    ''' later persists.
    ''' </summary>
    Private _databaseList As New ObservableCollection(Of DatabaseBackupProfile)()
    ''' <summary>
    ''' Replaced at the start of every backup run; Cancel, OnClosing and ForceClose all signal
    ''' through whichever source is current.
    ''' </summary>
    Private _cancellationTokenSource As CancellationTokenSource = Nothing
    ''' <summary>
    ''' Read by OnClosing, the click guards and IsBackupRunning; ForceClose clears it so its Close
    ''' call skips the confirmation prompt.
    ''' </summary>
    Private _isBackingUp As Boolean = False
    ''' <summary>
    ''' Assigned in the constructor, before the window is shown, so IsWindowOpen also checks
    ''' IsLoaded rather than trusting this field alone.
    ''' </summary>
    Private Shared _activeInstance As DatabaseBackupWindow = Nothing

    Public Shared ReadOnly Property ActiveInstance As DatabaseBackupWindow
        Get
            Return _activeInstance
        End Get
    End Property

    Public Shared ReadOnly Property IsWindowOpen As Boolean
        Get
            Return _activeInstance IsNot Nothing AndAlso _activeInstance.IsLoaded
        End Get
    End Property

    Public ReadOnly Property IsBackupRunning As Boolean
        Get
            Return _isBackingUp
        End Get
    End Property

    ''' <summary>
    ''' Delegates straight to ShowUtility, so it behaves identically, including the authorization
    ''' check and reuse of an open window.
    ''' </summary>
    Public Shared Sub ShowModal(Optional ownerWindow As Window = Nothing)
        ShowUtility(ownerWindow)
    End Sub

    Public Shared Sub ShowUtility(Optional ownerWindow As Window = Nothing)
        ' The check runs before any window exists, so an unauthorized user never constructs one;
        ' Window_Loaded repeats it for windows created directly through New.
        If Not DatabaseBackupEngine.IsUserAuthorizedForBackup() Then
            CustomMessageBox.ShowBox("Access Denied: The Database Backup Utility is restricted to Company Admins and Super Admins only.", MsgBoxStyle.Exclamation, "Security Restriction", Nothing)
            Return
        End If

        ' Only one window is kept: if one is already loaded it is restored from minimized and
        ' brought forward instead of creating a second.
        If _activeInstance IsNot Nothing AndAlso _activeInstance.IsLoaded Then
            Try
                If _activeInstance.WindowState = WindowState.Minimized Then
                    _activeInstance.WindowState = WindowState.Normal
                End If
                _activeInstance.Activate()
                _activeInstance.Focus()
            Catch
            End Try
            Return
        End If

        Dim win As New DatabaseBackupWindow()
        ' An explicit owner wins; otherwise the application's main window is used, and with
        ' neither the window opens unowned.
        If ownerWindow IsNot Nothing Then
            win.Owner = ownerWindow
        ElseIf Application.Current IsNot Nothing AndAlso Application.Current.MainWindow IsNot Nothing Then
            win.Owner = Application.Current.MainWindow
        End If
        win.Show()
    End Sub

    ''' <summary>
    ''' Returns True only when no backup window is loaded; otherwise it brings the window forward,
    ''' explains why, and returns False so the caller abandons its action. actionName is placed
    ''' after "before ", so it should read as a phrase such as an "-ing" verb phrase.
    ''' </summary>
    Public Shared Function CheckAndEnforceCloseForAction(actionName As String) As Boolean
        If _activeInstance IsNot Nothing AndAlso _activeInstance.IsLoaded Then
            Try
                If _activeInstance.WindowState = WindowState.Minimized Then
                    _activeInstance.WindowState = WindowState.Normal
                End If
                _activeInstance.Activate()
                _activeInstance.Focus()
            Catch
            End Try

            ' The wording depends on whether a backup is running, but the result is False in both
            ' cases.
            If _activeInstance.IsBackupRunning Then
                CustomMessageBox.ShowBox($"A database backup operation is currently in progress.{vbCrLf}{vbCrLf}Please wait for the backup operation to complete, or cancel it and close the Database Backup window before {actionName}.", MsgBoxStyle.Exclamation, "Backup In Progress", Nothing)
            Else
                CustomMessageBox.ShowBox($"The Database Backup window is currently open.{vbCrLf}{vbCrLf}Please close the Database Backup window before {actionName}.", MsgBoxStyle.Exclamation, "Close Backup Window Required", Nothing)
            End If
            Return False
        End If
        Return True
    End Function

    Public Shared Sub ForceClose()
        Try
            If _activeInstance IsNot Nothing Then
                Dim win = _activeInstance
                ' The field is cleared first so Window_Closed and later calls see no active window
                ' even if Close fails partway.
                _activeInstance = Nothing
                Try
                    ' Clearing the flag before Close makes OnClosing skip the Yes/No prompt, and
                    ' the token is cancelled so the engine call can stop.
                    win._isBackingUp = False
                    win._cancellationTokenSource?.Cancel()
                Catch
                End Try
                win.Close()
            End If

            If Application.Current IsNot Nothing Then
                ' A second sweep closes any other DatabaseBackupWindow the application still
                ' lists; ToList copies the collection first because closing a window changes
                ' Application.Current.Windows.
                For Each win As Window In Application.Current.Windows.OfType(Of DatabaseBackupWindow)().ToList()
                    Try
                        win.Close()
                    Catch
                    End Try
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
        ' While a backup runs, closing requires a Yes answer; any other answer sets e.Cancel and
        ' the window stays open.
        If _isBackingUp Then
            Dim result = CustomMessageBox.ShowBox("A database backup operation is currently in progress." & vbCrLf & vbCrLf & "Closing this window will cancel the ongoing backup." & vbCrLf & vbCrLf & "Are you sure you want to cancel the backup and close the window?",
                                          MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, "Cancel Backup & Close", Nothing)
            If result <> MsgBoxResult.Yes Then
                e.Cancel = True
                Return
            End If
            Try
                ' Only signals cancellation; the running ExecuteBackupsAsync loop still finishes
                ' its Finally block after the window begins closing.
                _cancellationTokenSource?.Cancel()
            Catch
            End Try
        End If
        MyBase.OnClosing(e)
    End Sub

    Public Sub New()
        InitializeComponent()
        _activeInstance = Me
        AddHandler Me.Loaded, AddressOf Window_Loaded
        AddHandler Me.Closed, AddressOf Window_Closed
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs)
        ' Clears the shared reference only if it still points to this window, so a newer instance
        ' is not forgotten when an older one closes.
        If _activeInstance Is Me Then
            _activeInstance = Nothing
        End If
    End Sub
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' Repeats the authorization check for windows constructed without going through
        ' ShowUtility, closing them before any settings or data load.
        If Not DatabaseBackupEngine.IsUserAuthorizedForBackup() Then
            CustomMessageBox.ShowBox("Access Denied: The Database Backup Utility is restricted to Company Admins and Super Admins only.", MsgBoxStyle.Exclamation, "Security Restriction", Nothing)
            Me.Close()
            Return
        End If

        Try
            ' Load settings
            _settings = DatabaseBackupConfigManager.LoadSettings()

            ' Validate backup path
            If String.IsNullOrWhiteSpace(_settings.BackupDestinationPath) OrElse Not Directory.Exists(_settings.BackupDestinationPath) Then
                ' Used when the saved folder is blank or missing: a "Dumps" folder beside the
                ' executable, until Browse saves another one in the settings. If it cannot be
                ' created, the outer Catch reports it and the grid is never bound.
                _settings.BackupDestinationPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dumps")
                ' The blank-or-missing case falls back to the folder beside the executable; an
                ' exception from the inner CreateDirectory escapes to the outer Catch.
                If Not Directory.Exists(_settings.BackupDestinationPath) Then
                    Try
                        Directory.CreateDirectory(_settings.BackupDestinationPath)
                    Catch
                        ' Fallback
                        _settings.BackupDestinationPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dumps")
                        If Not Directory.Exists(_settings.BackupDestinationPath) Then
                            Directory.CreateDirectory(_settings.BackupDestinationPath)
                        End If
                    End Try
                End If
            End If

            ' Restore UI values
            TxtBackupDir.Text = _settings.BackupDestinationPath
            ChkCompressZip.IsChecked = _settings.CompressAsZip
            ' The encryption box is forced on whenever the window opens, regardless of the saved
            ' EncryptBackup value.
            If ChkEncryptAes IsNot Nothing Then ChkEncryptAes.IsChecked = True
            ' The decrypt tool is shown only to super admins; its click handler checks again,
            ' because visibility alone does not stop the handler from running.
            If BtnDecryptTool IsNot Nothing Then BtnDecryptTool.Visibility = If(DatabaseBackupEngine.IsSuperAdmin(), Visibility.Visible, Visibility.Collapsed)
            ' Binding happens before ReloadDatabaseList fills the collection; ObservableCollection
            ' notifies the grid of each Add.
            GridDatabases.ItemsSource = _databaseList

            ' Load database profiles for grid (Dynamically load assigned databases only)
            ReloadDatabaseList()
        Catch ex As Exception
            MessageBox.Show("Initialization error: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ReloadDatabaseList()
        _databaseList.Clear()
        Dim assignedDbs = DatabaseBackupEngine.GetAssignedDatabasesForCurrentUser()

        For Each profile In _settings.Databases
            ' A Nothing result from the engine means the user is unrestricted; an empty collection
            ' instead hides every profile.
            If assignedDbs Is Nothing Then
                ' No restriction - show all
                _databaseList.Add(profile)
            Else
                ' Restricted user - show only assigned databases
                If assignedDbs.Contains(profile.Database.Trim().ToLowerInvariant()) Then
                    _databaseList.Add(profile)
                End If
            End If
        Next
    End Sub

    Private Sub ChkSelectAll_Click(sender As Object, e As RoutedEventArgs)
        ' An indeterminate (Nothing) state counts as unchecked; only rows currently shown in the
        ' grid are changed, not hidden profiles.
        Dim isChecked = ChkSelectAll.IsChecked.GetValueOrDefault(False)
        For Each profile In _databaseList
            profile.IsSelected = isChecked
        Next
    End Sub

    Private Sub ChkOptions_Changed(sender As Object, e As RoutedEventArgs)
        ' Events raised before Window_Loaded assigns _settings are ignored, so nothing is saved
        ' while the controls initialise.
        If _settings IsNot Nothing Then
            _settings.CompressAsZip = ChkCompressZip.IsChecked.GetValueOrDefault(True)
            _settings.EncryptBackup = ChkEncryptAes.IsChecked.GetValueOrDefault(True)
            DatabaseBackupConfigManager.SaveSettings(_settings)
        End If
    End Sub

    Private Sub BtnBrowseDir_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.OpenFolderDialog()
        dlg.Title = "Select Destination Folder for Database Backups"
        dlg.InitialDirectory = TxtBackupDir.Text

        ' ShowDialog returns a Nullable Boolean; comparing with True treats both Cancel and
        ' Nothing as no choice, leaving the path unchanged.
        If dlg.ShowDialog() = True Then
            TxtBackupDir.Text = dlg.FolderName
            _settings.BackupDestinationPath = dlg.FolderName
            DatabaseBackupConfigManager.SaveSettings(_settings)
        End If
    End Sub

    Private Sub BtnOpenDir_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim dirPath As String = TxtBackupDir.Text
            ' Creates the folder when missing so Explorer has something to open; a creation
            ' failure lands in the Catch and is reported.
            If Not Directory.Exists(dirPath) Then
                Directory.CreateDirectory(dirPath)
            End If
            Dim psi As New ProcessStartInfo("explorer.exe", dirPath) With {.UseShellExecute = True}
            Process.Start(psi)
        Catch ex As Exception
            MessageBox.Show("Failed to open directory: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        ' Only requests cancellation: the backup loop checks the token before each database, and
        ' the engine receives it for the current one. The button is disabled so the request is
        ' sent once, and SetUiBackupState restores its label afterwards.
        If _cancellationTokenSource IsNot Nothing AndAlso Not _cancellationTokenSource.IsCancellationRequested Then
            _cancellationTokenSource.Cancel()
            BtnCancel.IsEnabled = False
            BtnCancel.Content = "Cancelling..."
        End If
    End Sub

    ''' <summary>
    ''' Cancel is the only control enabled during a backup; per-row backup buttons are not toggled
    ''' here, which is why the click handlers check _isBackingUp themselves.
    ''' </summary>
    Private Sub SetUiBackupState(isBackingUp As Boolean)
        BtnBackupSelected.IsEnabled = Not isBackingUp
        BtnBrowseDir.IsEnabled = Not isBackingUp
        ChkCompressZip.IsEnabled = Not isBackingUp
        ChkEncryptAes.IsEnabled = Not isBackingUp
        ChkSelectAll.IsEnabled = Not isBackingUp
        BtnDecryptTool.IsEnabled = Not isBackingUp
        BtnCancel.IsEnabled = isBackingUp
        BtnCancel.Content = "Cancel"
    End Sub

    Private Sub BtnDecryptTool_Click(sender As Object, e As RoutedEventArgs)
        If Not DatabaseBackupEngine.IsSuperAdmin() Then
            CustomMessageBox.ShowBox("Access Denied: Only Super Admins are authorized to decrypt or read protected backup files.", MsgBoxStyle.Exclamation, "Security Restriction", Nothing)
            Return
        End If

        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.Title = "Select Encrypted Backup File to Decrypt"
        dlg.Filter = "Encrypted Backup Files (*.enc)|*.enc|All Files (*.*)|*.*"
        dlg.InitialDirectory = TxtBackupDir.Text

        If dlg.ShowDialog() = True Then
            Dim encryptedFilePath As String = dlg.FileName
            Dim decryptedFilePath As String = encryptedFilePath
            ' The output path strips a trailing ".enc" (four characters), so "shop.zip.enc"
            ' becomes "shop.zip", while "shop.bak" becomes "shop.bak.decrypted".
            If decryptedFilePath.EndsWith(".enc", StringComparison.OrdinalIgnoreCase) Then
                decryptedFilePath = decryptedFilePath.Substring(0, decryptedFilePath.Length - 4)
            Else
                decryptedFilePath &= ".decrypted"
            End If

            ' Uses the same settings password that ExecuteBackupsAsync passes to the engine when
            ' encrypting.
            If DatabaseBackupEngine.DecryptFile(encryptedFilePath, decryptedFilePath, _settings.EncryptionPassword) Then
                MessageBox.Show("File decrypted successfully!" & vbCrLf & vbCrLf & "Readable file saved to:" & vbCrLf & decryptedFilePath, "Decryption Successful", MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                MessageBox.Show("Failed to decrypt backup file. Invalid file format or encryption key.", "Decryption Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
    End Sub

    Private Async Sub BtnBackupSingle_Click(sender As Object, e As RoutedEventArgs)
        If _isBackingUp Then
            MessageBox.Show("Another backup process is currently in progress.", "Busy", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim btn As Button = TryCast(sender, Button)
        ' The row's button carries its profile in Tag; a button without one is ignored silently.
        Dim profile As DatabaseBackupProfile = TryCast(btn?.Tag, DatabaseBackupProfile)
        If profile Is Nothing Then Return

        Dim targets As New List(Of DatabaseBackupProfile) From {profile}
        Await ExecuteBackupsAsync(targets)
    End Sub

    Private Async Sub BtnBackupSelected_Click(sender As Object, e As RoutedEventArgs)
        If _isBackingUp Then
            MessageBox.Show("Another backup process is currently in progress.", "Busy", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Collected from the displayed list only, so profiles filtered out by ReloadDatabaseList
        ' cannot be backed up from here.
        Dim selected = _databaseList.Where(Function(x) x.IsSelected).ToList()
        If selected.Count = 0 Then
            MessageBox.Show("Please select at least one database to backup.", "No Databases Selected", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Await ExecuteBackupsAsync(selected)
    End Sub

    Private Async Function ExecuteBackupsAsync(targets As List(Of DatabaseBackupProfile)) As Task
        ' The flag and a new token source are set before the first Await, so a second click that
        ' arrives while this run is awaiting sees the busy state.
        _isBackingUp = True
        _cancellationTokenSource = New CancellationTokenSource()

        SetUiBackupState(True)

        ' Options are read from the controls once at the start, so later changes do not affect
        ' this run.
        Dim baseDestPath As String = TxtBackupDir.Text
        Dim compressZip As Boolean = ChkCompressZip.IsChecked.GetValueOrDefault(True)
        Dim encryptFiles As Boolean = ChkEncryptAes.IsChecked.GetValueOrDefault(True)

        Dim encryptionPassword = _settings.EncryptionPassword

        Dim totalTargets As Integer = targets.Count
        Dim successCount As Integer = 0
        Dim errors As New List(Of String)
        Dim totalBytesWritten As Long = 0
        Dim startTime = Stopwatch.StartNew()

        Try
            For i As Integer = 0 To totalTargets - 1
                ' Cancellation is checked between databases; the profile being processed when
                ' Cancel is pressed ends however the engine handles the token.
                If _cancellationTokenSource.IsCancellationRequested Then Exit For

                Dim profile As DatabaseBackupProfile = targets(i)
                profile.Status = "Backing Up..."
                profile.Progress = 0
                profile.ProgressText = "Connecting..."
                profile.ErrorMessage = ""

                Dim progress As New Action(Of Double, String)(
                    Sub(pct, text)
                        ' Dispatcher.Invoke runs the update on the window's UI thread and works
                        ' from any thread, so the engine can report from wherever it runs.
                        Dispatcher.Invoke(Sub()
                                                profile.Progress = pct
                                                profile.ProgressText = text
                                            End Sub)
                    End Sub)

                ' Await background task with report of progress
                Dim result As BackupResult = Await DatabaseBackupEngine.BackupDatabaseAsync(profile, baseDestPath, compressZip, encryptFiles, encryptionPassword, progress, _cancellationTokenSource.Token)

                If result.Success Then
                    successCount += 1
                    totalBytesWritten += result.FileSizeBytes

                    profile.Status = "Completed"
                    profile.Progress = 100
                    profile.ProgressText = "Done"
                    profile.ErrorMessage = ""

                    profile.LastBackupTime = DateTime.Now
                    profile.LastBackupSize = result.FormattedSize
                    profile.LastBackupFile = result.FilePath
                Else
                    profile.Status = "Failed"
                    ' Long messages are cut to fit the row: anything over 45 characters keeps its
                    ' first 42 plus "...", so a 60-character error shows as 45 characters, while
                    ' ErrorMessage keeps the full text.
                    profile.ProgressText = If(result.Message.Length > 45, result.Message.Substring(0, 42) & "...", result.Message)
                    profile.ErrorMessage = result.Message
                    errors.Add(profile.Database & ": " & result.Message)
                End If
                ' Settings are saved after every database, so completed backups keep their
                ' LastBackup values even if a later one fails or the run is cancelled.
                DatabaseBackupConfigManager.SaveSettings(_settings)
            Next

            startTime.Stop()
            ' After a cancellation only the cancellation notice appears, even if some databases
            ' finished successfully.
            If _cancellationTokenSource.IsCancellationRequested Then
                MessageBox.Show("Backup process was cancelled by user.", "Cancelled", MessageBoxButton.OK, MessageBoxImage.Warning)
            Else
                Dim encryptMsg = If(encryptFiles, " Files are protected with AES-256 encryption.", "")
                Dim totalSecondsStr = startTime.Elapsed.TotalSeconds.ToString("F1")

                If errors.Count = 0 Then
                    MessageBox.Show("All " & successCount.ToString() & " selected database(s) backed up successfully!" & vbCrLf & vbCrLf & "Location: " & baseDestPath & vbCrLf & "Time: " & totalSecondsStr & "s" & encryptMsg, "Backup Completed", MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    Dim errorReport = "Backup completed with " & errors.Count.ToString() & " error(s):" & vbCrLf & String.Join(vbCrLf, errors)
                    MessageBox.Show(errorReport, "Backup Finished with Warnings", MessageBoxButton.OK, MessageBoxImage.Warning)
                End If
            End If

        Catch ex As Exception
            MessageBox.Show("Unexpected error during backup: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Runs on success, error and cancellation alike, unlocking the controls and allowing
            ' new backups or a prompt-free close.
            _isBackingUp = False
            SetUiBackupState(False)
        End Try
    End Function

    Private Sub Header_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' DragMove requires the left button to be down, so other buttons are filtered out.
        If e.ChangedButton = Input.MouseButton.Left Then
            Me.DragMove()
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        ' Goes through OnClosing, so a running backup still triggers the cancel-and-close
        ' confirmation.
        Me.Close()
    End Sub

    Private Sub BtnViewSingle_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim dir As String = TxtBackupDir.Text
            ' Unlike BtnOpenDir_Click, this handler does not create a missing folder; it only
            ' reports that the folder does not exist.
            If Directory.Exists(dir) Then
                Dim psi As New ProcessStartInfo("explorer.exe", dir) With {.UseShellExecute = True}
                Process.Start(psi)
            Else
                CustomMessageBox.ShowBox($"Backup directory does not exist yet: {dir}", MsgBoxStyle.Information, "View Backup", Nothing)
            End If
        Catch ex As Exception
            CustomMessageBox.ShowBox("Unable to open folder: " & ex.Message, MsgBoxStyle.Critical, "Error", Nothing)
        End Try
    End Sub
End Class

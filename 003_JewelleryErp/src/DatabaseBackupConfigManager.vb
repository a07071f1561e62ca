Imports System.IO
Imports System.Text.Json
Imports GarsaVia

''' <summary>
''' Outcome of one database backup run by DatabaseBackupEngine.
''' </summary>
Public Class BackupResult
    Public Property Success As Boolean
    Public Property Message As String = ""
    Public Property FilePath As String = ""
    Public Property FileSizeBytes As Long
    Public Property Duration As TimeSpan
    Public Property IsEncrypted As Boolean
    Public Property TotalTables As Integer
    Public Property TotalRows As Long

    ''' <summary>
    ''' The file size in binary units: 512 gives "512 B", 1536 gives "1.5 KB", 5242880 "5.00 MB".
    ''' </summary>
    Public ReadOnly Property FormattedSize As String
        Get
            If FileSizeBytes < 1024 Then Return $"{FileSizeBytes} B"
            If FileSizeBytes < 1024L * 1024 Then Return (FileSizeBytes / 1024.0).ToString("F1") & " KB"
            If FileSizeBytes < 1024L * 1024 * 1024 Then Return (FileSizeBytes / (1024.0 * 1024)).ToString("F2") & " MB"
            Return (FileSizeBytes / (1024.0 * 1024 * 1024)).ToString("F2") & " GB"
        End Get
    End Property
End Class

''' <summary>
''' The backup screen's settings, kept between runs: the destination folder, the zip and
''' encryption choices and one profile per database with its last backup.
''' </summary>
Public Class BackupAppSettings
    Public Property BackupDestinationPath As String = ""
    Public Property CompressAsZip As Boolean = True
    Public Property EncryptBackup As Boolean = True
    Public Property EncryptionPassword As String = ""
    Public Property Databases As New List(Of DatabaseBackupProfile)
End Class

''' <summary>
''' Keeps BackupAppSettings in BackupSettings.json beside the program. The company databases
''' listed in the common database (sp_Ctrl_GetMetadata) that have no profile yet are added on load,
''' connecting with the current DBHelper settings.
''' </summary>
Public Class DatabaseBackupConfigManager

    Private Shared ReadOnly SettingsFilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BackupSettings.json")

    Public Shared Function LoadSettings() As BackupAppSettings
        Dim settings As BackupAppSettings = Nothing
        Try
            If File.Exists(SettingsFilePath) Then
                settings = JsonSerializer.Deserialize(Of BackupAppSettings)(File.ReadAllText(SettingsFilePath))
            End If
        Catch ex As Exception
            ' An unreadable file starts over with the defaults.
        End Try
        If settings Is Nothing Then settings = New BackupAppSettings()
        If settings.Databases Is Nothing Then settings.Databases = New List(Of DatabaseBackupProfile)

        Try
            Dim db As New DBHelper()
            Dim metaDs As DataSet = db.MySelectSP_mysql("COMMON", "sp_Ctrl_GetMetadata", "")
            If metaDs IsNot Nothing AndAlso metaDs.Tables.Count > 0 Then
                For Each row As DataRow In metaDs.Tables(0).Rows
                    If IsDBNull(row("DatabaseName")) Then Continue For
                    Dim dbName As String = row("DatabaseName").ToString().Trim().ToLowerInvariant()
                    If dbName = "" OrElse settings.Databases.Any(Function(p) String.Equals(p.Database, dbName, StringComparison.OrdinalIgnoreCase)) Then Continue For
                    settings.Databases.Add(New DatabaseBackupProfile With {
                        .CompanyName = If(row.Table.Columns.Contains("CompanyName") AndAlso Not IsDBNull(row("CompanyName")), row("CompanyName").ToString().Trim(), dbName.ToUpperInvariant()),
                        .Database = dbName,
                        .Server = DBHelper.Server,
                        .Port = DBHelper.Port,
                        .UserId = DBHelper.UserId,
                        .Password = DBHelper.Password
                    })
                Next
            End If
        Catch ex As Exception
            ' Without the common database the saved profiles are shown alone.
        End Try
        Return settings
    End Function

    Public Shared Sub SaveSettings(settings As BackupAppSettings)
        Try
            File.WriteAllText(SettingsFilePath, JsonSerializer.Serialize(settings, New JsonSerializerOptions With {.WriteIndented = True}))
        Catch ex As Exception
            ' A failed write keeps the settings in memory for this session only.
        End Try
    End Sub

End Class

' Holds one MySQL database's connection settings together with the backup state shown for it, and
' reports state changes through PropertyChanged so a bound view can refresh. The connection
' settings are plain properties that raise no change events. Selection, status, progress and
' last-backup details raise events only when their value actually changes. The two colour
' properties are worked out from the Status text, so the Status setter raises their events as
' well. GetConnectionString turns the current settings into a MySQL connection string.
Imports MySql.Data.MySqlClient

Public Class DatabaseBackupProfile
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName would fill in the name automatically, but every setter passes it
    ''' explicitly, which lets Status and LastBackupTime also raise events for the read-only
    ''' properties derived from them.
    ''' </summary>
    Private Sub NotifyPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    Private _isSelected As Boolean = True
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            ' VB's <> on Strings treats Nothing as equal to "", so in the string setters below,
            ' assigning Nothing over an empty value changes nothing and raises no event.
            If _isSelected <> value Then
                _isSelected = value
                NotifyPropertyChanged("IsSelected")
            End If
        End Set
    End Property
    ''' <summary>
    ''' These settings raise no change events, so a view bound to them will not refresh if code
    ''' changes them.
    ''' </summary>
    Public Property CompanyName As String = ""
    Public Property Server As String = GarsaVia.DBHelper.DefaultServer
    Public Property Port As Integer = 3306
    Public Property Database As String = ""
    Public Property UserId As String = "root"
    Public Property Password As String = "YOUR_DATABASE_PASSWORD"
    Public Property ConvertZeroDatetime As Boolean = True

    Private _status As String = "Ready"
    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            If _status <> value Then
                _status = value
                NotifyPropertyChanged("Status")
                ' StatusColor and StatusBgColor have no setters and read _status, so their events
                ' are raised here.
                NotifyPropertyChanged("StatusColor")
                NotifyPropertyChanged("StatusBgColor")
            End If
        End Set
    End Property

    Public ReadOnly Property StatusColor As String
        Get
            ' Matching ignores case but needs the exact text: "Backing up..." gives blue. "Backup
            ' failed: timeout" falls to Case Else and contains "fail", giving red. Unknown text
            ' such as "Queued" gives the same grey as "Ready".
            Select Case _status.ToLower()
                Case "ready" : Return "#64748B"
                Case "connecting...", "testing..." : Return "#D97706"
                Case "backing up...", "in progress..." : Return "#2563EB"
                Case "success", "completed", "connected", "done" : Return "#059669"
                Case Else
                    If _status.ToLower().Contains("fail") OrElse _status.ToLower().Contains("error") Then Return "#DC2626"
                    Return "#64748B"
            End Select
        End Get
    End Property

    Public ReadOnly Property StatusBgColor As String
        Get
            ' Uses the same status groups as StatusColor, with paler shades. When a status is
            ' added, both lists have to be updated together.
            Select Case _status.ToLower()
                Case "ready" : Return "#F1F5F9"
                Case "connecting...", "testing..." : Return "#FEF3C7"
                Case "backing up...", "in progress..." : Return "#EFF6FF"
                Case "success", "completed", "connected", "done" : Return "#ECFDF5"
                Case Else
                    If _status.ToLower().Contains("fail") OrElse _status.ToLower().Contains("error") Then Return "#FEE2E2"
                    Return "#F1F5F9"
            End Select
        End Get
    End Property

    Private _progress As Double = 0
    Public Property Progress As Double
        Get
            Return _progress
        End Get
        Set(value As Double)
            ' Uses exact Double comparison, and no range is enforced, so the caller decides the
            ' scale.
            If _progress <> value Then
                _progress = value
                NotifyPropertyChanged("Progress")
            End If
        End Set
    End Property

    Private _progressText As String = "Ready"
    Public Property ProgressText As String
        Get
            Return _progressText
        End Get
        Set(value As String)
            If _progressText <> value Then
                _progressText = value
                NotifyPropertyChanged("ProgressText")
            End If
        End Set
    End Property

    Private _lastBackupTime As Date? = Nothing
    Public Property LastBackupTime As Date?
        Get
            Return _lastBackupTime
        End Get
        Set(value As Date?)
            ' Nullable.Equals treats two empty values as equal, and an empty value and a set value
            ' as different, so clearing an already empty time raises nothing.
            If Not Nullable.Equals(_lastBackupTime, value) Then
                _lastBackupTime = value
                NotifyPropertyChanged("LastBackupTime")
                NotifyPropertyChanged("LastBackupTimeFormatted")
            End If
        End Set
    End Property

    Public ReadOnly Property LastBackupTimeFormatted As String
        Get
            ' Uses a 24-hour clock, so 2:05:09 PM shows as "14:05:09" after the date. It shows
            ' "Never" until a time is set.
            Return If(_lastBackupTime.HasValue, _lastBackupTime.Value.ToString("yyyy-MM-dd HH:mm:ss"), "Never")
        End Get
    End Property

    ''' <summary>
    ''' The size is kept as display text, with "-" as the placeholder before any backup has set it.
    ''' </summary>
    Private _lastBackupSize As String = "-"
    Public Property LastBackupSize As String
        Get
            Return _lastBackupSize
        End Get
        Set(value As String)
            If _lastBackupSize <> value Then
                _lastBackupSize = value
                NotifyPropertyChanged("LastBackupSize")
            End If
        End Set
    End Property

    Private _lastBackupFile As String = ""
    Public Property LastBackupFile As String
        Get
            Return _lastBackupFile
        End Get
        Set(value As String)
            If _lastBackupFile <> value Then
                _lastBackupFile = value
                NotifyPropertyChanged("LastBackupFile")
            End If
        End Set
    End Property

    Private _errorMessage As String = ""
    Public Property ErrorMessage As String
        Get
            Return _errorMessage
        End Get
        Set(value As String)
            If _errorMessage <> value Then
                _errorMessage = value
                NotifyPropertyChanged("ErrorMessage")
            End If
        End Set
    End Property

    Public Function GetConnectionString() As String
        Dim builder As New MySqlConnectionStringBuilder()
        builder.Server = Server
        ' A negative Port makes CUInt throw an OverflowException before any connection is tried.
        builder.Port = CUInt(Port)
        builder.Database = Database
        builder.UserID = UserId
        builder.Password = Password
        builder.ConvertZeroDateTime = ConvertZeroDatetime
        ' This is always on, whatever the profile says. Only ConvertZeroDateTime can be set per
        ' profile.
        builder.AllowZeroDateTime = True
        builder.ConnectionTimeout = 30
        ' Commands get 600 seconds, twenty times the 30-second connect limit, so long-running
        ' queries on large tables are not cut off.
        builder.DefaultCommandTimeout = 600
        ' utf8mb4 carries the full four-byte range of UTF-8, not MySQL's older three-byte utf8.
        builder.CharacterSet = "utf8mb4"
        ' MySql.Data sets keep-alive through a Windows-only socket call, so elsewhere it is left
        ' off (as DBHelper does).
        If OperatingSystem.IsWindows() Then builder.Keepalive = 60
        ' The string reflects the settings at the moment of the call, so changes made afterwards
        ' need a fresh call.
        Return builder.ConnectionString
    End Function
End Class

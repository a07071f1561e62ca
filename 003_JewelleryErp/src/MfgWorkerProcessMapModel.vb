''' <summary>
''' Represents one row mapping a worker to a process, with worker and process identity, a sequence
''' number and an active flag. Only ProcessName, IsActive and StatusText take part in change
''' notification; the other auto-properties raise none.
''' </summary>
Public Class MfgWorkerProcessMapModel
    Inherits ViewModelBase
    Public Property MapId As Integer
    Public Property WorkerId As Integer
    Public Property WorkerCode As String = ""
    Public Property WorkerName As String = ""
    Public Property Mobile As String = ""
    Private _processName As String = ""
    Public Property ProcessId As Integer
    Public Property ProcessCode As String = ""
    Public Property ProcessName As String
        Get
            Return _processName
        End Get
        Set(value As String)
            ' Null becomes empty, and the name is stored upper-cased with invariant rules, so
            ' "polish" and "Polish" both read back as "POLISH".
            SetProperty(_processName, If(value, "").ToUpperInvariant(), "ProcessName")
        End Set
    End Property
    Public Property ProcessCategory As String = ""
    Public Property SequenceNo As Integer = 1
    Private _isActive As Boolean = True
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            If SetProperty(_isActive, value, "IsActive") Then
                OnPropertyChanged("StatusText")
            End If
        End Set
    End Property
    Public ReadOnly Property StatusText As String
        Get
            Return If(_isActive, "Mapped (Active)", "Unmapped")
        End Get
    End Property
End Class

' Holds a branch, a prefix, a serial number Slno and an inclusive numeric range from Stno to Edno,
' with CurrentNo and RemainingCount counters that are only stored here and are set from outside.
' Every setter goes through ViewModelBase.SetProperty. The Stno and Edno setters also refresh the
' two read-only properties derived from the range, and only when SetProperty reports that the
' value changed.
Partial Public Class BranchSchemeCodeModel
    Inherits ViewModelBase

    Private _slno As Integer = 0
    Private _branch As String = ""
    Private _prefix As String = ""
    Private _stno As Long = 0
    Private _edno As Long = 0

    Private _currentNo As Long = 0
    Private _remainingCount As Long = 0

    Public Property Slno As Integer
        Get
            Return _slno
        End Get
        Set(value As Integer)
            SetProperty(_slno, value, "Slno")
        End Set
    End Property

    Public Property Branch As String
        Get
            Return _branch
        End Get
        Set(value As String)
            ' Null is stored as an empty string and any other text is upper-cased first, so "mg
            ' road" is stored and read back as "MG ROAD".
            SetProperty(_branch, If(value, "").ToUpper(), "Branch")
        End Set
    End Property

    Public Property Prefix As String
        Get
            Return _prefix
        End Get
        Set(value As String)
            SetProperty(_prefix, If(value, "").ToUpper(), "Prefix")
        End Set
    End Property

    Public Property Stno As Long
        Get
            Return _stno
        End Get
        Set(value As Long)
            If SetProperty(_stno, value, "Stno") Then
                ' RangeDisplay and TotalCapacity are computed from the fields on each read, so
                ' bindings to them refresh only through these extra notices.
                OnPropertyChanged("RangeDisplay")
                OnPropertyChanged("TotalCapacity")
            End If
        End Set
    End Property

    Public Property Edno As Long
        Get
            Return _edno
        End Get
        Set(value As Long)
            If SetProperty(_edno, value, "Edno") Then
                OnPropertyChanged("RangeDisplay")
                OnPropertyChanged("TotalCapacity")
            End If
        End Set
    End Property

    Public Property CurrentNo As Long
        Get
            Return _currentNo
        End Get
        Set(value As Long)
            SetProperty(_currentNo, value, "CurrentNo")
        End Set
    End Property

    Public Property RemainingCount As Long
        Get
            Return _remainingCount
        End Get
        Set(value As Long)
            SetProperty(_remainingCount, value, "RemainingCount")
        End Set
    End Property

    Public ReadOnly Property RangeDisplay As String
        Get
            Return $"{_stno} - {_edno}"
        End Get
    End Property

    Public ReadOnly Property TotalCapacity As Long
        Get
            ' The range counts both ends: Stno 100 and Edno 199 give 100. A reversed range such as
            ' Stno 200 and Edno 150 gives 0 rather than a negative count.
            If _edno >= _stno Then
                Return (_edno - _stno) + 1
            End If
            Return 0
        End Get
    End Property
End Class

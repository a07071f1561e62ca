''' <summary>
''' Holds one grid row for a worker mapped to a process, carrying issued and returned counts and
''' weights, loss, scrap and variance figures, a transaction count and a status. The stored figures
''' arrive ready-made and are not cross-checked or derived from one another. A few read-only
''' properties compute pending units and the display text for the unit columns from HasUnits and the
''' counts each time they are read. ProcessName is the only value reshaped on the way in.
''' </summary>
Public Class MfgMappedWorkerGridRow
    Inherits ViewModelBase

#Region " Properties "

    Private _WorkerId As Integer
    Public Property WorkerId() As Integer
        Get
            Return _WorkerId
        End Get
        Set(ByVal value As Integer)
            _WorkerId = value
        End Set
    End Property

    Private _WorkerCode As String = ""
    Public Property WorkerCode() As String
        Get
            Return _WorkerCode
        End Get
        Set(ByVal value As String)
            _WorkerCode = value
        End Set
    End Property

    Private _WorkerName As String = ""
    Public Property WorkerName() As String
        Get
            Return _WorkerName
        End Get
        Set(ByVal value As String)
            _WorkerName = value
        End Set
    End Property

    Private _Mobile As String = ""
    Public Property Mobile() As String
        Get
            Return _Mobile
        End Get
        Set(ByVal value As String)
            _Mobile = value
        End Set
    End Property

    ''' <summary>
    ''' ProcessId and ProcessName are set separately; the name is not looked up from the id.
    ''' </summary>
    Private _ProcessId As Integer
    Public Property ProcessId() As Integer
        Get
            Return _ProcessId
        End Get
        Set(ByVal value As Integer)
            _ProcessId = value
        End Set
    End Property

    Private _processName As String = ""
    Public Property ProcessName() As String
        Get
            Return _processName
        End Get
        Set(ByVal value As String)
            ' Null becomes "" and the text is upper-cased with invariant culture rules, so
            ' "polish" is stored and read back as "POLISH". It is the only setter in this class
            ' that goes through SetProperty.
            Me.SetProperty(_processName, If(value, "").ToUpperInvariant(), "ProcessName")
        End Set
    End Property

    Private _ProcessCategory As String = ""
    Public Property ProcessCategory() As String
        Get
            Return _ProcessCategory
        End Get
        Set(ByVal value As String)
            _ProcessCategory = value
        End Set
    End Property

    ''' <summary>
    ''' HasUnits affects only the two display properties; PendingUnits ignores it.
    ''' </summary>
    Private _HasUnits As Boolean = False
    Public Property HasUnits() As Boolean
        Get
            Return _HasUnits
        End Get
        Set(ByVal value As Boolean)
            _HasUnits = value
        End Set
    End Property

    Private _IssuedUnits As Integer = 0
    Public Property IssuedUnits() As Integer
        Get
            Return _IssuedUnits
        End Get
        Set(ByVal value As Integer)
            _IssuedUnits = value
        End Set
    End Property

    Private _IssuedWt As Decimal = 0D
    Public Property IssuedWt() As Decimal
        Get
            Return _IssuedWt
        End Get
        Set(ByVal value As Decimal)
            _IssuedWt = value
        End Set
    End Property

    Private _ReturnedUnits As Integer = 0
    Public Property ReturnedUnits() As Integer
        Get
            Return _ReturnedUnits
        End Get
        Set(ByVal value As Integer)
            _ReturnedUnits = value
        End Set
    End Property

    Private _ReturnedWt As Decimal = 0D
    Public Property ReturnedWt() As Decimal
        Get
            Return _ReturnedWt
        End Get
        Set(ByVal value As Decimal)
            _ReturnedWt = value
        End Set
    End Property

    Private _DirectLossWt As Decimal = 0D
    Public Property DirectLossWt() As Decimal
        Get
            Return _DirectLossWt
        End Get
        Set(ByVal value As Decimal)
            _DirectLossWt = value
        End Set
    End Property

    Private _ScrapWt As Decimal = 0D
    Public Property ScrapWt() As Decimal
        Get
            Return _ScrapWt
        End Get
        Set(ByVal value As Decimal)
            _ScrapWt = value
        End Set
    End Property

    Private _PendingLossWt As Decimal = 0D
    Public Property PendingLossWt() As Decimal
        Get
            Return _PendingLossWt
        End Get
        Set(ByVal value As Decimal)
            _PendingLossWt = value
        End Set
    End Property

    Private _OtherReturnWt As Decimal = 0D
    Public Property OtherReturnWt() As Decimal
        Get
            Return _OtherReturnWt
        End Get
        Set(ByVal value As Decimal)
            _OtherReturnWt = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as supplied; it is not computed here from the issued, returned, loss, scrap or
    ''' other-return weights.
    ''' </summary>
    Private _VarianceWt As Decimal = 0D
    Public Property VarianceWt() As Decimal
        Get
            Return _VarianceWt
        End Get
        Set(ByVal value As Decimal)
            _VarianceWt = value
        End Set
    End Property

    Private _TxCount As Integer = 0
    Public Property TxCount() As Integer
        Get
            Return _TxCount
        End Get
        Set(ByVal value As Integer)
            _TxCount = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "Available" until a caller sets another status.
    ''' </summary>
    Private _WorkerStatus As String = "Available"
    Public Property WorkerStatus() As String
        Get
            Return _WorkerStatus
        End Get
        Set(ByVal value As String)
            _WorkerStatus = value
        End Set
    End Property

#End Region

#Region " Computed "

    Public ReadOnly Property PendingUnits() As Integer
        Get
            ' Clamped at zero: with 5 issued and 3 returned it gives 2, but with 5 issued and 7
            ' returned it gives 0 instead of -2.
            Return Math.Max(0, IssuedUnits - ReturnedUnits)
        End Get
    End Property

    Public ReadOnly Property IssuedUnitsDisplay() As String
        Get
            ' Shows a dash when the row has no units or the count is 0 or less, so HasUnits True
            ' with IssuedUnits 0 shows "—", never "0"; with 4 issued it shows "4".
            If HasUnits AndAlso IssuedUnits > 0 Then Return IssuedUnits.ToString()
            Return "—"
        End Get
    End Property

    Public ReadOnly Property ReturnedUnitsDisplay() As String
        Get
            ' Follows the same rule as the issued display, so 0 returned units also shows "—".
            If HasUnits AndAlso ReturnedUnits > 0 Then Return ReturnedUnits.ToString()
            Return "—"
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Represents one assay recovery record against a Gold Loss entry.
''' </summary>
Public Class MfgLossRecoveryModel
    Inherits ViewModelBase

    ''' <summary>
    ''' The setters below write these fields directly without calling SetProperty. Changing a
    ''' property after the model is bound therefore raises no change notification from this class.
    ''' </summary>
    Private _RecoveryId As Integer
    Private _RecoveryNo As String = ""
    ''' <summary>
    ''' The recovery date is kept as text. This class neither parses nor checks it, so its format is
    ''' whatever the caller supplies.
    ''' </summary>
    Private _RecoveryDate As String = ""
    ''' <summary>
    ''' Both link ids default to 0 and are stored exactly as given, with no check that they are
    ''' positive.
    ''' </summary>
    Private _LossId As Integer
    Private _OrigMfgTxnId As Integer
    Private _JobNo As String = ""
    Private _ProcessName As String = ""
    Private _WorkerName As String = ""
    ''' <summary>
    ''' The recovered, written-off and remaining weights are independent values that each start at
    ''' 0. Nothing here checks that they add up to the loss they relate to.
    ''' </summary>
    Private _RecoveredWt As Decimal = 0D
    ''' <summary>
    ''' The recovered purity is stored as given, with no range check and no link to RecoveredWt.
    ''' </summary>
    Private _RecoveredPurity As Decimal = 0D
    ''' <summary>
    ''' New records start with the status text "Pending Assay", and any other string can be
    ''' assigned.
    ''' </summary>
    Private _AssayStatus As String = "Pending Assay"
    Private _UnrecoveredWriteoffWt As Decimal = 0D
    Private _RemainingPendingWt As Decimal = 0D
    ''' <summary>
    ''' Held as Long, unlike the Integer ids above, and 0 until assigned.
    ''' </summary>
    Private _StockLedgerId As Long = 0L
    Private _Remarks As String = ""
    Private _CreatedBy As String = ""

    Public Property RecoveryId As Integer
        Get
            Return _RecoveryId
        End Get
        Set(value As Integer)
            _RecoveryId = value
        End Set
    End Property

    Public Property RecoveryNo As String
        Get
            Return _RecoveryNo
        End Get
        Set(value As String)
            _RecoveryNo = value
        End Set
    End Property

    Public Property RecoveryDate As String
        Get
            Return _RecoveryDate
        End Get
        Set(value As String)
            _RecoveryDate = value
        End Set
    End Property

    Public Property LossId As Integer
        Get
            Return _LossId
        End Get
        Set(value As Integer)
            _LossId = value
        End Set
    End Property

    Public Property OrigMfgTxnId As Integer
        Get
            Return _OrigMfgTxnId
        End Get
        Set(value As Integer)
            _OrigMfgTxnId = value
        End Set
    End Property

    Public Property JobNo As String
        Get
            Return _JobNo
        End Get
        Set(value As String)
            _JobNo = value
        End Set
    End Property

    Public Property ProcessName As String
        Get
            Return _ProcessName
        End Get
        Set(value As String)
            _ProcessName = value
        End Set
    End Property

    Public Property WorkerName As String
        Get
            Return _WorkerName
        End Get
        Set(value As String)
            _WorkerName = value
        End Set
    End Property

    Public Property RecoveredWt As Decimal
        Get
            Return _RecoveredWt
        End Get
        Set(value As Decimal)
            _RecoveredWt = value
        End Set
    End Property

    Public Property RecoveredPurity As Decimal
        Get
            Return _RecoveredPurity
        End Get
        Set(value As Decimal)
            _RecoveredPurity = value
        End Set
    End Property

    Public Property AssayStatus As String
        Get
            Return _AssayStatus
        End Get
        Set(value As String)
            _AssayStatus = value
        End Set
    End Property

    Public Property UnrecoveredWriteoffWt As Decimal
        Get
            Return _UnrecoveredWriteoffWt
        End Get
        Set(value As Decimal)
            _UnrecoveredWriteoffWt = value
        End Set
    End Property

    Public Property RemainingPendingWt As Decimal
        Get
            Return _RemainingPendingWt
        End Get
        Set(value As Decimal)
            _RemainingPendingWt = value
        End Set
    End Property

    Public Property StockLedgerId As Long
        Get
            Return _StockLedgerId
        End Get
        Set(value As Long)
            _StockLedgerId = value
        End Set
    End Property

    Public Property Remarks As String
        Get
            Return _Remarks
        End Get
        Set(value As String)
            _Remarks = value
        End Set
    End Property

    Public Property CreatedBy As String
        Get
            Return _CreatedBy
        End Get
        Set(value As String)
            _CreatedBy = value
        End Set
    End Property

End Class

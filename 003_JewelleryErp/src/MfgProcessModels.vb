' Holds data for three manufacturing records in a jewellery workflow: a process issue/return
' transaction with its input, added, output and loss weights, a scrap receipt, and a pending loss
' entry. Each class derives from ViewModelBase and is a set of properties backed by private
' fields. Setters store values as given, with no validation, rounding or calculation between
' fields. Constructors seed the strings they touch with non-Nothing text and fix default weights,
' purities and status codes. The only derived value is IsOverdue on the pending-loss model, read
' from its status and day count.
Imports System.ComponentModel
''' <summary>
''' One process step for a job and worker, kept as flat weights: what went in (InputWt, InputPurity,
''' PureWt), what was added (AlloyWt, AccessoriesWt, StoneWtAdded), what came back (OutputWt,
''' ScrapReturnedWt) and the loss and variance weights, plus the matching unit counts.
''' </summary>
Public Class MfgProcessTransactionModel
    Inherits ViewModelBase
    ''' <summary>
    ''' Backing fields for the four properties declared below without an access modifier; the other
    ''' properties declare their own fields just above them.
    ''' </summary>
    Private _MfgTxnId As Integer
    Private _OutputWt As Decimal
    Private _Status As String
    Private _Remarks As String

    ''' <summary>
    ''' Seeds TxnType ISSUE_RETURN, Status COMPLETED, a 22K target with touch 91.6, input purity
    ''' 99.5 and scrap purity 91.6, with every weight at 0. MfgTxnId, JobId, ProcessEntryId,
    ''' ProcessId and WorkerId are not assigned and keep the Integer default of 0.
    ''' </summary>
    Public Sub New()
        TxnNo = ""
        ' Date.Now carries the local time of day as well as the date, so two records made on the
        ' same day compare unequal unless the caller takes .Date.
        TxnDate = Date.Now
        JobNo = ""
        ProcessName = ""
        ProcessCategory = ""
        WorkerName = ""
        TxnType = "ISSUE_RETURN"
        ' Fixed default register id; it stays 22 unless it is set after construction.
        StdGoldRegisterId = 22
        UnitsIssued = 0
        InputWt = 0D
        ' Purities here are on a 0 to 100 scale (99.5, 91.6), so finding fine content means weight
        ' times purity divided by 100, e.g. 10 g at 91.6 gives 9.16 g; this class never performs
        ' that step itself.
        InputPurity = 99.5D
        ' PureWt starts at 0 and is not derived from InputWt and InputPurity; it holds whatever
        ' the caller assigns.
        PureWt = 0D
        TarCarat = "22K"
        ' 22/24 is about 91.67 percent, which matches the 91.6 touch. The two fields are
        ' independent, though: setting TarCarat to another value does not change TarTouch.
        TarTouch = 91.6D
        AlloyWt = 0D
        AccessoriesWt = 0D
        StoneWtAdded = 0D
        GrossWt = 0D
        UnitsReturned = 0
        OutputWt = 0D
        DirectLossWt = 0D
        ScrapReturnedWt = 0D
        ScrapPurity = 91.6D
        RecoverableLossWt = 0D
        OtherReturnWt = 0D
        ' Stored, not calculated; it is not worked out from input, output and loss weights
        ' anywhere in this class.
        UnexplainedVarianceWt = 0D
        Status = "COMPLETED"
        Remarks = ""
    End Sub

    ''' <summary>
    ''' A property with no access modifier is Public in a VB class, so this behaves the same as the
    ''' explicit Public Property declarations around it.
    ''' </summary>
    Property MfgTxnId As Integer
        Get
            Return _MfgTxnId
        End Get
        Set
            _MfgTxnId = Value
        End Set
    End Property

    Private _TxnNo As String
    Public Property TxnNo() As String
        Get
            Return _TxnNo
        End Get
        Set(ByVal value As String)
            _TxnNo = value
        End Set
    End Property

    Private _TxnDate As Date
    Public Property TxnDate() As Date
        Get
            Return _TxnDate
        End Get
        Set(ByVal value As Date)
            _TxnDate = value
        End Set
    End Property

    Private _JobId As Integer
    Public Property JobId() As Integer
        Get
            Return _JobId
        End Get
        Set(ByVal value As Integer)
            _JobId = value
        End Set
    End Property

    Private _JobNo As String
    Public Property JobNo() As String
        Get
            Return _JobNo
        End Get
        Set(ByVal value As String)
            _JobNo = value
        End Set
    End Property

    Private _ProcessEntryId As Integer
    Public Property ProcessEntryId() As Integer
        Get
            Return _ProcessEntryId
        End Get
        Set(ByVal value As Integer)
            _ProcessEntryId = value
        End Set
    End Property

    Private _ProcessId As Integer
    Public Property ProcessId() As Integer
        Get
            Return _ProcessId
        End Get
        Set(ByVal value As Integer)
            _ProcessId = value
        End Set
    End Property

    Private _ProcessName As String
    Public Property ProcessName() As String
        Get
            Return _ProcessName
        End Get
        Set(ByVal value As String)
            _ProcessName = value
        End Set
    End Property

    Private _ProcessCategory As String
    Public Property ProcessCategory() As String
        Get
            Return _ProcessCategory
        End Get
        Set(ByVal value As String)
            _ProcessCategory = value
        End Set
    End Property

    Private _WorkerId As Integer
    Public Property WorkerId() As Integer
        Get
            Return _WorkerId
        End Get
        Set(ByVal value As Integer)
            _WorkerId = value
        End Set
    End Property

    Private _WorkerName As String
    Public Property WorkerName() As String
        Get
            Return _WorkerName
        End Get
        Set(ByVal value As String)
            _WorkerName = value
        End Set
    End Property

    Private _TxnType As String
    ''' <summary>
    ''' Free text; ISSUE_RETURN from the constructor is the only value this class sets, and nothing
    ''' restricts it to a fixed list.
    ''' </summary>
    Public Property TxnType() As String
        Get
            Return _TxnType
        End Get
        Set(ByVal value As String)
            _TxnType = value
        End Set
    End Property

    Private _StdGoldRegisterId As Integer
    Public Property StdGoldRegisterId() As Integer
        Get
            Return _StdGoldRegisterId
        End Get
        Set(ByVal value As Integer)
            _StdGoldRegisterId = value
        End Set
    End Property

    Private _UnitsIssued As Integer
    ''' <summary>
    ''' Unit count kept as Integer beside the Decimal weights; it is not compared with UnitsReturned
    ''' here.
    ''' </summary>
    Public Property UnitsIssued() As Integer
        Get
            Return _UnitsIssued
        End Get
        Set(ByVal value As Integer)
            _UnitsIssued = value
        End Set
    End Property

    Private _InputWt As Decimal
    Public Property InputWt() As Decimal
        Get
            Return _InputWt
        End Get
        Set(ByVal value As Decimal)
            _InputWt = value
        End Set
    End Property

    Private _InputPurity As Decimal
    Public Property InputPurity() As Decimal
        Get
            Return _InputPurity
        End Get
        Set(ByVal value As Decimal)
            _InputPurity = value
        End Set
    End Property

    Private _PureWt As Decimal
    Public Property PureWt() As Decimal
        Get
            Return _PureWt
        End Get
        Set(ByVal value As Decimal)
            _PureWt = value
        End Set
    End Property

    Private _TarCarat As String
    Public Property TarCarat() As String
        Get
            Return _TarCarat
        End Get
        Set(ByVal value As String)
            _TarCarat = value
        End Set
    End Property

    Private _TarTouch As Decimal
    Public Property TarTouch() As Decimal
        Get
            Return _TarTouch
        End Get
        Set(ByVal value As Decimal)
            _TarTouch = value
        End Set
    End Property

    Private _AlloyWt As Decimal
    Public Property AlloyWt() As Decimal
        Get
            Return _AlloyWt
        End Get
        Set(ByVal value As Decimal)
            _AlloyWt = value
        End Set
    End Property

    Private _AccessoriesWt As Decimal
    Public Property AccessoriesWt() As Decimal
        Get
            Return _AccessoriesWt
        End Get
        Set(ByVal value As Decimal)
            _AccessoriesWt = value
        End Set
    End Property

    Private _StoneWtAdded As Decimal
    Public Property StoneWtAdded() As Decimal
        Get
            Return _StoneWtAdded
        End Get
        Set(ByVal value As Decimal)
            _StoneWtAdded = value
        End Set
    End Property

    Private _GrossWt As Decimal
    ''' <summary>
    ''' Not summed from InputWt, AlloyWt, AccessoriesWt and StoneWtAdded; changing any of those
    ''' leaves GrossWt unchanged.
    ''' </summary>
    Public Property GrossWt() As Decimal
        Get
            Return _GrossWt
        End Get
        Set(ByVal value As Decimal)
            _GrossWt = value
        End Set
    End Property

    Private _UnitsReturned As Integer
    Public Property UnitsReturned() As Integer
        Get
            Return _UnitsReturned
        End Get
        Set(ByVal value As Integer)
            _UnitsReturned = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the _OutputWt field declared at the top of the class rather than one beside the
    ''' property.
    ''' </summary>
    Property OutputWt As Decimal
        Get
            Return _OutputWt
        End Get
        Set
            _OutputWt = Value
        End Set
    End Property

    Private _DirectLossWt As Decimal
    Public Property DirectLossWt() As Decimal
        Get
            Return _DirectLossWt
        End Get
        Set(ByVal value As Decimal)
            _DirectLossWt = value
        End Set
    End Property

    Private _ScrapReturnedWt As Decimal
    Public Property ScrapReturnedWt() As Decimal
        Get
            Return _ScrapReturnedWt
        End Get
        Set(ByVal value As Decimal)
            _ScrapReturnedWt = value
        End Set
    End Property

    Private _ScrapPurity As Decimal
    ''' <summary>
    ''' Independent of InputPurity; the constructor gives it 91.6 while InputPurity starts at 99.5.
    ''' </summary>
    Public Property ScrapPurity() As Decimal
        Get
            Return _ScrapPurity
        End Get
        Set(ByVal value As Decimal)
            _ScrapPurity = value
        End Set
    End Property

    Private _RecoverableLossWt As Decimal
    Public Property RecoverableLossWt() As Decimal
        Get
            Return _RecoverableLossWt
        End Get
        Set(ByVal value As Decimal)
            _RecoverableLossWt = value
        End Set
    End Property

    Private _OtherReturnWt As Decimal
    Public Property OtherReturnWt() As Decimal
        Get
            Return _OtherReturnWt
        End Get
        Set(ByVal value As Decimal)
            _OtherReturnWt = value
        End Set
    End Property

    Private _UnexplainedVarianceWt As Decimal
    Public Property UnexplainedVarianceWt() As Decimal
        Get
            Return _UnexplainedVarianceWt
        End Get
        Set(ByVal value As Decimal)
            _UnexplainedVarianceWt = value
        End Set
    End Property

    ''' <summary>
    ''' Free text code; the constructor sets COMPLETED and the setter accepts any string, including
    ''' Nothing.
    ''' </summary>
    Property Status As String
        Get
            Return _Status
        End Get
        Set
            _Status = Value
        End Set
    End Property

    Property Remarks As String
        Get
            Return _Remarks
        End Get
        Set
            _Remarks = Value
        End Set
    End Property
End Class

''' <summary>
''' Scrap material received from a job's process step, linked back to the originating transaction
''' through OrigMfgTxnId, with gross weight, purity and net pure weight held as separate stored
''' values and a ledger link in StockLedgerId.
''' </summary>
Public Class MfgScrapReceiptModel
    Inherits ViewModelBase
    Private _ScrapReceiptId As Integer
    Private _CentralRegisterId As Integer
    Private _Remarks As String

    ''' <summary>
    ''' Purity and NetPureWt start at 0 and AssayStatus at Pending Assay, whose mixed case and space
    ''' differ from the upper-case codes in the other two classes, so any comparison against it must
    ''' use this exact text. ScrapReceiptId, OrigMfgTxnId, JobId, ProcessId and WorkerId are not
    ''' assigned and stay 0.
    ''' </summary>
    Public Sub New()
        ReceiptNo = ""
        ReceiptDate = Date.Now
        JobNo = ""
        ProcessName = ""
        WorkerName = ""
        MaterialType = ""
        GrossWt = 0D
        Purity = 0D
        NetPureWt = 0D
        AssayStatus = "Pending Assay"
        ' Fixed default register id; it stays 7 unless it is set after construction.
        CentralRegisterId = 7
        StockLedgerId = 0
        Remarks = ""
    End Sub

    Public Property ScrapReceiptId() As Integer
        Get
            Return _ScrapReceiptId
        End Get
        Set(ByVal value As Integer)
            _ScrapReceiptId = value
        End Set
    End Property
    Private _ReceiptNo As String
    Public Property ReceiptNo() As String
        Get
            Return _ReceiptNo
        End Get
        Set(ByVal value As String)
            _ReceiptNo = value
        End Set
    End Property
    Private _ReceiptDate As Date
    Public Property ReceiptDate() As Date
        Get
            Return _ReceiptDate
        End Get
        Set(ByVal value As Date)
            _ReceiptDate = value
        End Set
    End Property
    ''' <summary>
    ''' Links the receipt to a transaction id of the same Integer type as MfgTxnId; 0 until a caller
    ''' assigns it.
    ''' </summary>
    Private _OrigMfgTxnId As Integer

    Private _MaterialType As String
    Private _GrossWt As Decimal
    Private _Purity As Decimal
    Private _NetPureWt As Decimal
    Private _AssayStatus As String
    Public Property OrigMfgTxnId() As Integer
        Get
            Return _OrigMfgTxnId
        End Get
        Set(ByVal value As Integer)
            _OrigMfgTxnId = value
        End Set
    End Property

    Private _JobId As Integer
    Public Property JobId() As Integer
        Get
            Return _JobId
        End Get
        Set(ByVal value As Integer)
            _JobId = value
        End Set
    End Property

    Private _JobNo As String
    Public Property JobNo() As String
        Get
            Return _JobNo
        End Get
        Set(ByVal value As String)
            _JobNo = value
        End Set
    End Property
    Private _ProcessId As Integer
    Private _ProcessName As String
    Private _WorkerId As Integer
    Private _WorkerName As String

    Public Property ProcessId() As Integer
        Get
            Return _ProcessId
        End Get
        Set(ByVal value As Integer)
            _ProcessId = value
        End Set
    End Property

    Public Property ProcessName() As String
        Get
            Return _ProcessName
        End Get
        Set(ByVal value As String)
            _ProcessName = value
        End Set
    End Property

    Public Property WorkerId() As Integer
        Get
            Return _WorkerId
        End Get
        Set(ByVal value As Integer)
            _WorkerId = value
        End Set
    End Property

    Public Property WorkerName() As String
        Get
            Return _WorkerName
        End Get
        Set(ByVal value As String)
            _WorkerName = value
        End Set
    End Property
    Property MaterialType As String
        Get
            Return _MaterialType
        End Get
        Set
            _MaterialType = Value
        End Set
    End Property

    Public Property GrossWt() As Decimal
        Get
            Return _GrossWt
        End Get
        Set(ByVal value As Decimal)
            _GrossWt = value
        End Set
    End Property
    Public Property Purity() As Decimal
        Get
            Return _Purity
        End Get
        Set(ByVal value As Decimal)
            _Purity = value
        End Set
    End Property
    ''' <summary>
    ''' Not recomputed when GrossWt or Purity change: after setting GrossWt to 5 and Purity to 80,
    ''' this still reads 0 until it is set directly.
    ''' </summary>
    Public Property NetPureWt() As Decimal
        Get
            Return _NetPureWt
        End Get
        Set(ByVal value As Decimal)
            _NetPureWt = value
        End Set
    End Property

    ''' <summary>
    ''' Free text; Pending Assay from the constructor is the only value set here.
    ''' </summary>
    Property AssayStatus As String
        Get
            Return _AssayStatus
        End Get
        Set
            _AssayStatus = Value
        End Set
    End Property

    Public Property CentralRegisterId() As Integer
        Get
            Return _CentralRegisterId
        End Get
        Set(ByVal value As Integer)
            _CentralRegisterId = value
        End Set
    End Property
    ''' <summary>
    ''' Long, unlike the Integer ids beside it, so copying it into an Integer needs an explicit
    ''' conversion that throws above Integer.MaxValue.
    ''' </summary>
    Private _StockLedgerId As Long
    Public Property StockLedgerId() As Long
        Get
            Return _StockLedgerId
        End Get
        Set(ByVal value As Long)
            _StockLedgerId = value
        End Set
    End Property
    Property Remarks As String
        Get
            Return _Remarks
        End Get
        Set
            _Remarks = Value
        End Set
    End Property

End Class

''' <summary>
''' A loss weight awaiting recovery or write-off for a job, process and worker. Original, recovered,
''' written-off and balance weights are independent stored values, and IsOverdue is derived from
''' Status and OverdueDays.
''' </summary>
Public Class MfgLossPendingModel
    Inherits ViewModelBase
    Private _LossId As Integer

    ''' <summary>
    ''' Defaults are MaterialType GOLD, purity 91.6, Status PENDING and all weights and OverdueDays
    ''' at 0, so a fresh instance reports IsOverdue as False. LossId, OrigMfgTxnId, JobId, ProcessId
    ''' and WorkerId keep the Integer default of 0.
    ''' </summary>
    Public Sub New()
        JobNo = ""
        ProcessName = ""
        WorkerName = ""
        LossType = ""
        MaterialType = "GOLD"
        Purity = 91.6D
        OriginalPendingWt = 0D
        RecoveredWt = 0D
        WrittenOffWt = 0D
        ' Not derived from the other three weights: with OriginalPendingWt 2, RecoveredWt 0.5 and
        ' WrittenOffWt 0.3, this still holds whatever was assigned, not 1.2.
        PendingBalanceWt = 0D
        ' Both dates are strings starting empty, not Date values; nothing here parses them, so
        ' their format is whatever the caller writes.
        ExpectedRecoveryDate = ""
        LossDate = ""
        Status = "PENDING"
        OverdueDays = 0
        Remarks = ""
    End Sub

    Public Property LossId() As Integer
        Get
            Return _LossId
        End Get
        Set(ByVal value As Integer)
            _LossId = value
        End Set
    End Property
    Private _OrigMfgTxnId As Integer
    Private _JobId As Integer
    Public Property OrigMfgTxnId() As Integer
        Get
            Return _OrigMfgTxnId
        End Get
        Set(ByVal value As Integer)
            _OrigMfgTxnId = value
        End Set
    End Property
    Public Property JobId() As Integer
        Get
            Return _JobId
        End Get
        Set(ByVal value As Integer)
            _JobId = value
        End Set
    End Property
    Private _JobNo As String
    Public Property JobNo() As String
        Get
            Return _JobNo
        End Get
        Set(ByVal value As String)
            _JobNo = value
        End Set
    End Property
    Private _ProcessId As Integer
    Private _ProcessName As String
    Private _WorkerId As Integer
    Private _WorkerName As String

    Public Property ProcessId() As Integer
        Get
            Return _ProcessId
        End Get
        Set(ByVal value As Integer)
            _ProcessId = value
        End Set
    End Property

    Public Property ProcessName() As String
        Get
            Return _ProcessName
        End Get
        Set(ByVal value As String)
            _ProcessName = value
        End Set
    End Property

    Public Property WorkerId() As Integer
        Get
            Return _WorkerId
        End Get
        Set(ByVal value As Integer)
            _WorkerId = value
        End Set
    End Property

    Public Property WorkerName() As String
        Get
            Return _WorkerName
        End Get
        Set(ByVal value As String)
            _WorkerName = value
        End Set
    End Property
    Private _LossType As String
    Property LossType As String
        Get
            Return _LossType
        End Get
        Set
            _LossType = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads _MaterialType, which is declared a few lines below; VB resolves class members
    ''' regardless of their position in the class.
    ''' </summary>
    Property MaterialType As String
        Get
            Return _MaterialType
        End Get
        Set
            _MaterialType = Value
        End Set
    End Property

    Private _MaterialType As String
    Private _Purity As Decimal
    Property Purity As Decimal
        Get
            Return _Purity
        End Get
        Set
            _Purity = Value
        End Set
    End Property

    Private _OriginalPendingWt As Decimal
    Private _RecoveredWt As Decimal
    Private _WrittenOffWt As Decimal
    Property OriginalPendingWt As Decimal
        Get
            Return _OriginalPendingWt
        End Get
        Set
            _OriginalPendingWt = Value
        End Set
    End Property

    Property RecoveredWt As Decimal
        Get
            Return _RecoveredWt
        End Get
        Set
            _RecoveredWt = Value
        End Set
    End Property

    Property WrittenOffWt As Decimal
        Get
            Return _WrittenOffWt
        End Get
        Set
            _WrittenOffWt = Value
        End Set
    End Property

    Private _PendingBalanceWt As Decimal
    Property PendingBalanceWt As Decimal
        Get
            Return _PendingBalanceWt
        End Get
        Set
            _PendingBalanceWt = Value
        End Set
    End Property

    Private _ExpectedRecoveryDate As String
    ''' <summary>
    ''' Not consulted by IsOverdue, so a past expected date alone does not mark the entry overdue.
    ''' </summary>
    Property ExpectedRecoveryDate As String
        Get
            Return _ExpectedRecoveryDate
        End Get
        Set
            _ExpectedRecoveryDate = Value
        End Set
    End Property

    Private _LossDate As String
    Private _Status As String
    Private _OverdueDays As Integer
    Public Property LossDate As String
        Get
            Return _LossDate
        End Get
        Set(ByVal value As String)
            _LossDate = value
        End Set
    End Property
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property
    ''' <summary>
    ''' Any Integer is accepted; only values above 0 count toward IsOverdue, so 0 or a negative
    ''' count adds nothing.
    ''' </summary>
    Public Property OverdueDays() As Integer
        Get
            Return _OverdueDays
        End Get
        Set(ByVal value As Integer)
            _OverdueDays = value
        End Set
    End Property

    Private _Remarks As String
    Property Remarks As String
        Get
            Return _Remarks
        End Get
        Set
            _Remarks = Value
        End Set
    End Property

    ''' <summary>
    ''' Computed on each read and has no setter. Either condition is enough: Status OVERDUE with
    ''' OverdueDays 0 gives True, PENDING with 3 gives True, and PENDING with 0 or -1 gives False.
    ''' The match on Status uses the = operator against the exact text OVERDUE.
    ''' </summary>
    Public ReadOnly Property IsOverdue As Boolean
        Get
            Return Status = "OVERDUE" OrElse OverdueDays > 0
        End Get
    End Property

End Class

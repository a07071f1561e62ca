' Represents one bill in a payment allocation grid. It carries the bill's original, settled and
' outstanding amounts plus an editable AllocatedAmount. Setting the allocation recalculates
' RemainingBalance and Status. Status stays "UNTOUCHED" until RecalculateStatus runs, and the
' other setters do not call it, so callers that load OutstandingAmount or SettledAmount must call
' it themselves.
Namespace Master.Accounts
Public Class BillAllocationItem
    Inherits ViewModelBase

    Private _slNo As Integer
    Public Property SlNo As Integer
        Get
            Return _slNo
        End Get
        Set(value As Integer)
            Me.SetProperty(_slNo, value, "SlNo")
        End Set
    End Property

    Private _salesId As Long
    Public Property SalesId As Long
        Get
            Return _salesId
        End Get
        Set(value As Long)
            Me.SetProperty(_salesId, value, "SalesId")
        End Set
    End Property

    Private _billInvoiceNo As String = ""
    Public Property BillInvoiceNo As String
        Get
            Return _billInvoiceNo
        End Get
        Set(value As String)
            Me.SetProperty(_billInvoiceNo, value, "BillInvoiceNo")
        End Set
    End Property

    Private _billDate As String = ""
    Public Property BillDate As String
        Get
            Return _billDate
        End Get
        Set(value As String)
            Me.SetProperty(_billDate, value, "BillDate")
        End Set
    End Property

    Private _originalAmount As Decimal
    Public Property OriginalAmount As Decimal
        Get
            Return _originalAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_originalAmount, value, "OriginalAmount")
        End Set
    End Property

    Private _settledAmount As Decimal
    Public Property SettledAmount As Decimal
        Get
            Return _settledAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_settledAmount, value, "SettledAmount")
        End Set
    End Property

    Private _outstandingAmount As Decimal
    Public Property OutstandingAmount As Decimal
        Get
            Return _outstandingAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_outstandingAmount, value, "OutstandingAmount")
        End Set
    End Property

    Private _allocatedAmount As Decimal
    Public Property AllocatedAmount As Decimal
        Get
            Return _allocatedAmount
        End Get
        Set(value As Decimal)
            ' The recalculation runs only when the allocated amount actually changes.
            If Me.SetProperty(_allocatedAmount, value, "AllocatedAmount") Then
                RecalculateStatus()
            End If
        End Set
    End Property

    Public Sub RecalculateStatus()
        ' The remaining balance is clamped at zero, so over-allocation never goes negative. For
        ' example, outstanding 1000 with 400 allocated leaves 600 and "PARTIAL", while 1200
        ' allocated leaves 0 and "FULL SETTLEMENT".
        RemainingBalance = Math.Max(0D, OutstandingAmount - _allocatedAmount)
        ' An outstanding amount of zero or less gives "SETTLED" regardless of any allocation.
        If OutstandingAmount <= 0 Then
            Status = "SETTLED"
        ElseIf _allocatedAmount > 0 Then
            If RemainingBalance <= 0 Then
                Status = "FULL SETTLEMENT"
            Else
                Status = "PARTIAL"
            End If
        ElseIf SettledAmount > 0 Then
            Status = "PARTIALLY SETTLED"
        Else
            Status = "PENDING"
        End If
    End Sub

    Private _remainingBalance As Decimal
    Public Property RemainingBalance As Decimal
        Get
            Return _remainingBalance
        End Get
        Set(value As Decimal)
            Me.SetProperty(_remainingBalance, value, "RemainingBalance")
        End Set
    End Property

    ''' <summary>
    ''' This initial value appears only until the first RecalculateStatus call.
    ''' </summary>
    Private _status As String = "UNTOUCHED"
    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            Me.SetProperty(_status, value, "Status")
        End Set
    End Property
End Class
End Namespace

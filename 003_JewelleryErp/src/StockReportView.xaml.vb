' Provides a WPF user control for a stock report and two plain data classes for its rows and
' register choices. StockRegisterRow carries receipt, issue and balance weights for one register
' line, and its Display properties turn them into text according to RowType. RegisterGroupItem
' pairs a register name with a group and maps that group to a fixed rank for ordering.
Imports System.Windows
Imports System.Windows.Controls
Imports BizObjs.CoreLib
Imports BizObjs.Master

Partial Public Class StockReportView
    Inherits UserControl

    ''' <summary>
    ''' InitializeComponent loads the layout declared in the matching XAML and must run before any
    ''' named element of that layout is used.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class

Public Class StockRegisterRow
    Public Property Sl As Integer
    Public Property TrDate As Date?
    ''' <summary>
    ''' Display getters compare this value exactly and case-sensitively, so an unlisted value blanks
    ''' DisplaySl and DisplayDate but gets the transaction rule for weights.
    ''' </summary>
    Public Property RowType As String = "TRANSACTION"  ' DEFAULT: OPENING | TRANSACTION | DAILY | YEARLY | CLOSING

    Public Property ReceiptParty As String
    Public Property ReceiptVoucherNo As String
    Public Property ReceiptGrossWt As Decimal
    Public Property ReceiptStwt As Decimal
    Public Property ReceiptDct As Decimal
    Public Property ReceiptAddWt As Decimal
    Public Property ReceiptNetWt As Decimal

    Public Property IssueParty As String
    Public Property IssueVoucherNo As String
    Public Property IssueGrossWt As Decimal
    Public Property IssueStwt As Decimal
    Public Property IssueDct As Decimal
    Public Property IssueAddWt As Decimal
    Public Property IssueNetWt As Decimal

    Public Property LossOnPurification As Decimal
    Public Property DifferenceInWeight As Decimal
    Public Property BalanceGrossWt As Decimal
    Public Property BalanceStwt As Decimal
    Public Property BalanceDct As Decimal
    Public Property BalanceAddWt As Decimal
    Public Property BalanceNetWt As Decimal

#Region "Display Properties (hide zeros for transaction rows)"

    Public ReadOnly Property DisplaySl As String
        Get
            ' Only transaction rows show a serial number; opening, summary and closing rows leave
            ' it blank.
            Return If(RowType <> "TRANSACTION", "", Sl.ToString())
        End Get
    End Property
    Public ReadOnly Property DisplayDate As String
        Get
            ' Blank for non-transaction rows and for a missing date; otherwise the day comes
            ' first, with two-digit day and month and a four-digit year.
            Return If(RowType <> "TRANSACTION", "", If(TrDate.HasValue, TrDate.Value.ToString("dd-MM-yyyy"), ""))
        End Get
    End Property
    Public ReadOnly Property DisplayReceiptGross As String
        Get
            ' Opening rows show nothing here. Summary and closing rows always show three decimals,
            ' so zero becomes "0.000". Transaction rows show only positive values, so 12.5 becomes
            ' "12.500" while 0 or a negative weight stays blank.
            If RowType = "OPENING" Then Return ""
            If RowType = "DAILY" OrElse RowType = "YEARLY" OrElse RowType = "CLOSING" Then Return ReceiptGrossWt.ToString("F3")
            Return If(ReceiptGrossWt > 0, ReceiptGrossWt.ToString("F3"), "")
        End Get
    End Property
    Public ReadOnly Property DisplayReceiptNet As String
        Get
            If RowType = "OPENING" Then Return ""
            If RowType = "DAILY" OrElse RowType = "YEARLY" OrElse RowType = "CLOSING" Then Return ReceiptNetWt.ToString("F3")
            Return If(ReceiptNetWt > 0, ReceiptNetWt.ToString("F3"), "")
        End Get
    End Property
    Public ReadOnly Property DisplayIssueGross As String
        Get
            If RowType = "OPENING" Then Return ""
            If RowType = "DAILY" OrElse RowType = "YEARLY" OrElse RowType = "CLOSING" Then Return IssueGrossWt.ToString("F3")
            Return If(IssueGrossWt > 0, IssueGrossWt.ToString("F3"), "")
        End Get
    End Property
    Public ReadOnly Property DisplayIssueNet As String
        Get
            If RowType = "OPENING" Then Return ""
            If RowType = "DAILY" OrElse RowType = "YEARLY" OrElse RowType = "CLOSING" Then Return IssueNetWt.ToString("F3")
            Return If(IssueNetWt > 0, IssueNetWt.ToString("F3"), "")
        End Get
    End Property
    Public ReadOnly Property DisplayLoss As String
        Get
            If RowType = "OPENING" Then Return ""
            If RowType = "DAILY" OrElse RowType = "YEARLY" OrElse RowType = "CLOSING" Then Return LossOnPurification.ToString("F3")
            Return If(LossOnPurification > 0, LossOnPurification.ToString("F3"), "")
        End Get
    End Property
    Public ReadOnly Property DisplayDiff As String
        Get
            If RowType = "OPENING" Then Return ""
            If RowType = "DAILY" OrElse RowType = "YEARLY" OrElse RowType = "CLOSING" Then Return DifferenceInWeight.ToString("F3")
            ' Unlike the other weight columns, a transaction row shows any non-zero difference, so
            ' -0.25 becomes "-0.250" instead of being hidden.
            Return If(DifferenceInWeight <> 0, DifferenceInWeight.ToString("F3"), "")
        End Get
    End Property

#End Region

End Class

' ── RegisterGroupItem ──
Public Class RegisterGroupItem
    Public Property RegisterName As String = ""
    Public Property GroupName As String = "JEWELLERY"
    Public Property SortOrder As Integer = 10
    ''' <summary>
    ''' Independent of SortOrder: a rank derived only from GroupName.
    ''' </summary>
    Public ReadOnly Property GroupSortOrder As Integer
        Get
            ' A null name counts as empty, and trimming and upper-casing make " bullion " rank 3.
            ' Two spellings share rank 5, and anything unmatched, including empty, gets 9 and
            ' sorts after every named group.
            Select Case If(GroupName, "").ToUpper().Trim()
                Case "MAIN" : Return 1
                Case "JEWELLERY" : Return 2
                Case "BULLION" : Return 3
                Case "RAW STOCK" : Return 4
                Case "OLD SCRAP", "OLD METAL / SCRAP" : Return 5
                Case "INTERNAL PROCESS" : Return 6
                Case "STONES & GEMS" : Return 7
                Case "ADVANCE & OTHERS" : Return 8
                Case Else : Return 9
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Replaces the property defaults. A Nothing group stays Nothing, which GroupSortOrder still
    ''' handles.
    ''' </summary>
    Public Sub New(name As String, group As String, Optional sort As Integer = 10)
        RegisterName = name
        GroupName = group
        SortOrder = sort
    End Sub
    ''' <summary>
    ''' Any place that renders this object as plain text shows just the register name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return RegisterName
    End Function
End Class

''' <summary>
''' Holds one account's balances for a closing balance report. BalanceType reads only the sign of
''' ClosingBalance, giving "Dr" for positive, "Cr" for negative and "-" for zero. The other
''' properties are plain auto-properties that raise no change notifications.
''' </summary>
Public Class ClosingBalanceRowModel
    Inherits ViewModelBase

    Public Property AcCode As String
    Public Property AcName As String
    Public Property GroupName As String
    Public Property OpeningBalance As Decimal
    Public Property TotalDebit As Decimal
    Public Property TotalCredit As Decimal
    Public Property ClosingBalance As Decimal
    Public Property ClosingGold As Decimal
    Public Property ClosingSilver As Decimal

    Public ReadOnly Property BalanceType As String
        Get
            If ClosingBalance > 0 Then Return "Dr"
            If ClosingBalance < 0 Then Return "Cr"
            Return "-"
        End Get
    End Property
End Class

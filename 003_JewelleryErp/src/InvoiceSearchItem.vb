''' <summary>
''' Carries one invoice's number, date, party, type and amounts as plain auto-properties. Only
''' IsSelected goes through SetProperty and raises a change notification, so a bound view sees
''' selection changes but not later edits to the other values. Status starts as "Open".
''' </summary>
Public Class InvoiceSearchItem
    Inherits ViewModelBase

    Public Property InvoiceId As Long
    Public Property InvoiceNo As String = ""
    Public Property InvoiceDate As DateTime
    Public Property PartyName As String = ""
    Public Property PartyAcCode As String = ""
    Public Property InvoiceType As String = ""
    Public Property TotalAmount As Decimal
    Public Property AdjustedAmount As Decimal
    Public Property BalanceAvailable As Decimal
    Public Property Status As String = "Open"

    Private _isSelected As Boolean = False
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isSelected, value, NameOf(IsSelected))
        End Set
    End Property
End Class

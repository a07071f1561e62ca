''' <summary>
''' Holds the data for an issue document. IssueRowData carries one item line: weights, touch, stone
''' and diamond figures, charges, rate per gram, amount and GST rate. IssueHeaderData carries the
''' billing and shipping parties, numbering, dates, bill mode, totals and CGST/SGST/IGST percentages
''' for the whole document. Neither class computes anything, so PureWt, Amount, TaxableValue and
''' TotalAmount stay exactly as assigned, and callers must keep rows and header totals consistent.
''' TranDate, BillDate, TranNo and BillNo are plain strings that are never parsed. A new header
''' starts with BranchId 1, BillMode "CREDIT" and DocumentTitle "Delivery Challan".
''' </summary>
Public Class IssueRowData
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property Name As String
    Public Property Hsn As String
    Public Property GrsWt As Decimal
    Public Property NetWt As Decimal
    Public Property Touch As Decimal
    Public Property PureWt As Decimal
    Public Property StnWt As Decimal
    Public Property DiaWt As Decimal
    Public Property StnAmt As Decimal
    Public Property DiaAmt As Decimal
    Public Property Mc As Decimal
    Public Property OthChg As Decimal
    Public Property RatePerGram As Decimal
    Public Property Amount As Decimal
    Public Property GstRate As Decimal
End Class

Public Class IssueHeaderData
    Public Property BranchId As Integer = 1
    Public Property CustomerName As String
    Public Property CustomerAddress As String
    Public Property CustomerAddress1 As String
    Public Property CustomerAddress2 As String
    Public Property CustomerPost As String
    Public Property CustomerPin As String
    Public Property CustomerDistrict As String
    Public Property CustomerGstin As String
    Public Property CustomerState As String
    Public Property CustomerStateCode As String

    Public Property ShippingName As String
    Public Property ShippingAddress1 As String
    Public Property ShippingAddress2 As String
    Public Property ShippingAddress3 As String
    Public Property ShippingGstin As String
    Public Property ShippingState As String
    Public Property ShippingStateCode As String

    Public Property TranDate As String
    Public Property TranNo As String
    Public Property BillNo As String
    Public Property BillDate As String
    Public Property Rate As Decimal
    Public Property BillMode As String = "CREDIT"
    Public Property TaxableValue As Decimal
    Public Property RoundOff As Decimal
    Public Property TotalAmount As Decimal
    Public Property Remarks As String
    Public Property Username As String
    Public Property DocumentTitle As String = "Delivery Challan"
    Public Property BillCategory As String
    Public Property CategoryName As String
    Public Property CgstPer As Decimal
    Public Property SgstPer As Decimal
    Public Property IgstPer As Decimal
End Class

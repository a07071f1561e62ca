''' <summary>
''' Carries the header values of one sales document as plain auto-properties with no logic: customer
''' and shipping party details, transaction and bill numbers, tax amounts and percentages, totals
''' and document flags. Dates are held as strings, so no format is parsed or checked here. Money and
''' percentage fields are Decimal and start at zero, while strings start as Nothing until assigned.
''' Nothing in the class computes totals or relates the tax fields to each other, so the code that
''' fills it decides whether they agree.
''' </summary>
Public Class SalesHeaderData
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
    Public Property BillMode As String

    Public Property TaxableValue As Decimal
    Public Property CgstAmount As Decimal
    Public Property SgstAmount As Decimal
    Public Property IgstAmount As Decimal
    Public Property CgstPer As Decimal
    Public Property SgstPer As Decimal
    Public Property IgstPer As Decimal

    Public Property RoundOff As Decimal
    Public Property TotalAmount As Decimal
    Public Property Remarks As String
    Public Property Username As String
    Public Property BranchId As Integer
    Public Property IRN As String
    Public Property DocumentTitle As String
    Public Property IsIssueVoucher As Boolean
    Public Property IsBillOfSupply As Boolean
    Public Property IsOldPurchase As Boolean
    Public Property BillCategory As String
    Public Property CategoryName As String
End Class

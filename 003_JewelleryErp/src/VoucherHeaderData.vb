''' <summary>
''' Carries the header values of one supplier voucher as plain auto-properties: supplier details,
''' transaction and bill identifiers, tax amounts and percentages, Tds figures and totals. Dates are
''' strings, and money fields are Decimal and start at zero. No property is computed here, so
''' TotalValue, TotalAmount and NetAmount hold only what the filling code assigns.
''' </summary>
Public Class VoucherHeaderData

    Public Property SupplierName As String
    Public Property SupplierAddress As String
    Public Property SupplierGstin As String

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

    Public Property TotalValue As Decimal
    Public Property TdsPer As Decimal
    Public Property TdsAmount As Decimal
    Public Property RoundOff As Decimal
    Public Property TotalAmount As Decimal
    Public Property NetAmount As Decimal

    Public Property Remarks As String
    Public Property Username As String
    Public Property BranchId As Integer
    Public Property BillCategory As String
    Public Property CategoryName As String

End Class

''' <summary>
''' One line (Sales, Purchase, Sales Return, Advance, Adjustment) of the summary shown when an
''' existing trial is opened for editing.
''' </summary>
Public Class Retail_EditSummaryRow
    Public Property Details As String
    Public Property Grwt As Decimal
    Public Property Stwt As Decimal
    Public Property Dno As Decimal
    Public Property Dwt As Decimal
    Public Property Schg As Decimal
    Public Property DChg As Decimal
    Public Property Mchg As Decimal
    Public Property Amount As Decimal
    Public Property Gst As Decimal
    Public Property GrandTotal As Decimal
End Class

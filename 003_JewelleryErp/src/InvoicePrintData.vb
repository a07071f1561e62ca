''' <summary>
''' Bundles everything an invoice printout needs: company, customer, header, item lines, totals and
''' terms. Each section starts as an empty object or list, so it is never Nothing on a new instance.
''' The untyped Original* properties default to Nothing.
''' </summary>
Public Class InvoicePrintData
    Public Property Company As New CompanyPrintInfo
    Public Property Customer As New CustomerPrintInfo
    Public Property Invoice As New InvoiceHeaderInfo
    Public Property Items As New List(Of InvoiceItemPrintInfo)
    Public Property Totals As New InvoiceTotalsInfo
    Public Property TermsAndConditions As New List(Of String)

    Public Property AuthorizedSignatoryText As String = "Authorized Signatory"

    Public Property OriginalSalesHeader As Object = Nothing
    Public Property OriginalSalesRows As Object = Nothing
    Public Property OriginalOldGolds As Object = Nothing
    Public Property OriginalOldSilvers As Object = Nothing
    Public Property OriginalReceipts As Object = Nothing
End Class

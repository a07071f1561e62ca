''' <summary>
''' Code-behind for ManualEInvoiceView. The XAML declares an empty user control.
''' </summary>
Public Class ManualEInvoiceView
End Class

''' <summary>
''' Code-behind for ManualEInvoiceView; the XAML binds ManualEInvoiceViewModel.
''' </summary>
Public Class ManualEInvoiceView
End Class

''' <summary>
''' Turns the text read from a supplier invoice into the fields of an import.
''' </summary>
Public Interface IJewelleryInvoiceParser
    Function ParseInvoiceAsync(rawText As String, filePath As String) As Task(Of InvoiceImportResult)
End Interface

''' <summary>
''' A printable document layout. TemplateResolver discovers every class implementing it and
''' picks one per company and document type; the code of a template is its class name.
''' </summary>
Public Interface IInvoiceTemplate
    ''' <summary>Writes the document to outputPath; False when it could not be made.</summary>
    Function GeneratePdf(outputPath As String, data As InvoicePrintData) As Boolean
    ''' <summary>Makes the document and sends it to the printer.</summary>
    Sub Print(data As InvoicePrintData)
End Interface

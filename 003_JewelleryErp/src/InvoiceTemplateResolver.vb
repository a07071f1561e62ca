''' <summary>
''' Concrete subclass of TemplateResolver that adds no members of its own.
''' </summary>
Public Class InvoiceTemplateResolver
    Inherits TemplateResolver

End Class

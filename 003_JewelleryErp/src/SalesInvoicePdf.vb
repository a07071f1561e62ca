''' <summary>
''' Declares a class that adds nothing to its base Selnelio_Slsinv_Tmpl and takes all of its
''' behaviour from it.
''' </summary>
Public Class SalesInvoicePdf
    Inherits Selnelio_Slsinv_Tmpl

End Class

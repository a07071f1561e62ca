' Declares two subclasses of Selnelio_BillSpy_Tmpl that add nothing, so both behave exactly like
' that base.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports BizObjs.Builders.PrintedInvoices

Public Class OldPurchaseTemplate
    Inherits Selnelio_BillSpy_Tmpl

End Class

Public Class OldPurchaseInvoiceData
    Inherits Selnelio_BillSpy_Tmpl

End Class

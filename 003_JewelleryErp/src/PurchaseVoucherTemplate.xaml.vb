''' <summary>
''' Empty subclass, so any change to Selnelio_PurVoc_Tmpl also changes PurchaseVoucherPdf.
''' </summary>
Public Class PurchaseVoucherTemplate
    Inherits Selnelio_PurVoc_Tmpl


End Class

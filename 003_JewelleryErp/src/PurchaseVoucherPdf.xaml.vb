''' <summary>
''' Declares no members; all behaviour comes from Selnelio_PurVoc_Tmpl, shared with
''' PurchaseVoucherTemplate.
''' </summary>
Public Class PurchaseVoucherPdf
    Inherits Selnelio_PurVoc_Tmpl


End Class

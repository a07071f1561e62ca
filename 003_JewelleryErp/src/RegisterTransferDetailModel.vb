''' <summary>
''' Holds one item line of a register transfer as plain settable properties with no logic of its
''' own. RegisterTransferService.SaveTransfer copies only BarcodeId, Barcode, Metal, Item, Make,
''' Purity and the seven values Grwt through Tagwt into each item it sends. Huid, Supplier, McPer,
''' LessPer, the UnitPrice through P_Mchg fields, DetailId, TransferId and PurchaseDetailSlNo are
''' not passed on there.
''' </summary>
Public Class RegisterTransferDetailModel

    Public Property DetailId As Long
    Public Property TransferId As Long
    Public Property BarcodeId As Integer
    Public Property Barcode As String
    Public Property Huid As String
    Public Property Supplier As String
    Public Property Metal As String
    Public Property Item As String
    Public Property Make As String
    
    Public Property Grwt As Decimal
    Public Property Stwt As Decimal
    Public Property Dno As Decimal
    Public Property Dwt As Decimal
    Public Property Adwt As Decimal
    Public Property Ntwt As Decimal
    Public Property Tagwt As Decimal
    Public Property Purity As Decimal
    Public Property McPer As Decimal
    Public Property LessPer As Decimal
    
    Public Property UnitPrice As Decimal
    Public Property GramRs As Decimal
    
    Public Property S_Schg As Decimal
    Public Property S_Dchg As Decimal
    Public Property S_Mchg As Decimal
    Public Property P_Rate As Decimal
    Public Property P_Schg As Decimal
    Public Property P_Dchg As Decimal
    Public Property P_Mchg As Decimal
    
    Public Property PurchaseDetailSlNo As Integer
    
End Class

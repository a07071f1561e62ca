''' <summary>
''' Code-behind for a purchase entry window that declares no members or handlers of its own.
''' </summary>
Public Class PurchaseEntryWindow
End Class

''' <summary>
''' Declares the old purchase report view's class, which adds no members or logic of its own.
''' </summary>
Public Class OldPurchaseReportView
End Class

''' <summary>
''' Declares the view class, which has no members or logic of its own.
''' </summary>
Public Class CustomerReceiptFifoView
End Class

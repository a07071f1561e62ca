''' <summary>
''' View model used by <see cref="PurchaseFixingView"/>.
''' All of the DBHelper logic already lives on
''' <see cref="RateFixingViewModel"/>.
''' </summary>
Public Class PurchaseFixingViewModel
    Inherits RateFixingViewModel
End Class

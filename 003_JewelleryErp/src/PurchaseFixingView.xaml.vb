' Code-behind for the purchase fixing screen; everything is inherited from RateFixingView.
Imports System.Windows.Controls

Public Class PurchaseFixingView
    Inherits RateFixingView
End Class

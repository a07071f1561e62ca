Imports System.Windows.Controls

Partial Public Class RateFixingView
    Inherits UserControl
End Class

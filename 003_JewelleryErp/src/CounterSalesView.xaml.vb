Imports System.Windows.Controls

Partial Public Class CounterSalesView
    Inherits UserControl

End Class

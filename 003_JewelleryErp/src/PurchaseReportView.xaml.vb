Imports System.Windows.Controls
Partial Public Class PurchaseReportView : Inherits UserControl

End Class

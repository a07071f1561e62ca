Imports System.Windows.Controls

Public Partial Class SalesReportView
    Inherits UserControl

End Class

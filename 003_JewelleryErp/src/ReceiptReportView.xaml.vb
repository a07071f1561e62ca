' Code-behind for the receipt report view; its constructor only builds the XAML-defined control
' tree.
Imports System.Windows.Controls

Partial Public Class ReceiptReportView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class

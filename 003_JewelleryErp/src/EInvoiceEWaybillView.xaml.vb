' XAML user control whose constructor loads its markup through InitializeComponent.
Imports System.Windows.Controls

Public Class EInvoiceEWaybillView
    Inherits UserControl

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
End Class

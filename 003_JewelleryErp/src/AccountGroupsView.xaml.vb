' Code-behind for a WPF user control that only builds its XAML-defined content.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class AccountGroupsView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class

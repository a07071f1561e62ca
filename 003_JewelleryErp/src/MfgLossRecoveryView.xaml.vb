' WPF user control code-behind whose constructor only loads its XAML-defined layout.
Imports System.Windows.Controls

Public Class MfgLossRecoveryView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class

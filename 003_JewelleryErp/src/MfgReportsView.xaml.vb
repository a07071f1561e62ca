' Code-behind for the manufacturing reports control; its constructor only builds the XAML-defined
' layout through InitializeComponent.
Option Explicit On
Public Class MfgReportsView
    Inherits System.Windows.Controls.UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class

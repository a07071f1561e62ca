' Code-behind for the manufacturing settings control; its constructor only builds the XAML-defined
' layout through InitializeComponent.
Option Explicit On
Public Class MfgSettingsView
    Inherits System.Windows.Controls.UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class

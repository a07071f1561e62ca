' A WPF UserControl subclass that declares no members or logic of its own.
Imports System.Windows.Controls

Public Class DashboardView
    Inherits System.Windows.Controls.UserControl
End Class

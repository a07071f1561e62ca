''' <summary>
''' Code-behind for a user control; declares no members of its own.
''' </summary>
Public Class DaybookView
    Inherits System.Windows.Controls.UserControl
End Class

' Empty code-behind for a user control; it adds no logic of its own.
Imports System.Windows.Controls

Public Class DailyExpenseView
    Inherits UserControl
End Class

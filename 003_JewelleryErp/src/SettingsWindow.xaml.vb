' Code-behind for a settings window whose back button just closes the window.
Imports System.Windows

Public Class SettingsWindow
    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
End Class

' Code-behind whose back button simply closes the manufacturing window.
Imports System.Windows

Public Class ManufacturingWindow

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)
        ' Close the window.
        Me.Close()
    End Sub

End Class

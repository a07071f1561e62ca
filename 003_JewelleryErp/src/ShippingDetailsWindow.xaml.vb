Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Shipping address and transport details of a sales or issue entry. The opener sets the entry's
''' view model as DataContext and shows the window as a dialog; the fields bind to it directly, so
''' nothing is handed back when the window closes.
''' </summary>
Public Class ShippingDetailsWindow

    Private Sub BtnDone_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Esc closes the window, the same as Done.
        If e.Key = Key.Escape Then
            e.Handled = True
            Close()
        End If
    End Sub

End Class

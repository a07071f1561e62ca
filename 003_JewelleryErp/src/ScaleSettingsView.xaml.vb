' Makes Enter move focus to the next control on the scale settings form, as Tab would.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ScaleSettingsView
    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
            ' Buttons are skipped so Enter still activates them.
            If focusedElement IsNot Nothing AndAlso Not TypeOf focusedElement Is Button Then
                Dim request = New TraversalRequest(FocusNavigationDirection.Next)
                focusedElement.MoveFocus(request)
                e.Handled = True
            End If
        End If
    End Sub
End Class

' Lets Enter move focus to the next control on the form. Buttons keep their normal Enter behavior.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ServicesView

    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim element As UIElement = TryCast(Keyboard.FocusedElement, UIElement)
            If element IsNot Nothing AndAlso Not TypeOf element Is Button Then
                Dim direction As FocusNavigationDirection = FocusNavigationDirection.Next
                Dim request As New TraversalRequest(direction)
                element.MoveFocus(request)
                ' Marking the key handled stops the focused control from also processing the Enter
                ' press.
                e.Handled = True
            End If
        End If
    End Sub

End Class

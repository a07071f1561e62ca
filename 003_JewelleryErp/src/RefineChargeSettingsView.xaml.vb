' Turns Enter into a move to the next focusable control, except when a button has focus, so Enter
' still presses buttons.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class RefineChargeSettingsView

    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim focusedElement As UIElement = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing AndAlso Not TypeOf focusedElement Is Button Then
                Dim request As New TraversalRequest(FocusNavigationDirection.Next)
                focusedElement.MoveFocus(request)
                ' Marking the key handled keeps Enter from reaching the control that just lost
                ' focus.
                e.Handled = True
            End If
        End If
    End Sub

End Class

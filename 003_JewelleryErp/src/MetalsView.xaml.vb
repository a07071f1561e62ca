' Makes Enter move keyboard focus to the next control on the metals form, so users can step
' through fields with Enter.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class MetalsView

    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)


        If e.Key = Key.Enter Then
            Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing Then
                ' Buttons are left out so Enter stays unhandled there and can still press the
                ' focused button.
                If TypeOf focusedElement IsNot Button Then
                    Dim updateRequest As New TraversalRequest(FocusNavigationDirection.Next)
                    focusedElement.MoveFocus(updateRequest)
                    e.Handled = True
                End If
            End If
        End If

    End Sub

End Class

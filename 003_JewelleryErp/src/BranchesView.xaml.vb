' Lets Enter move focus to the next element in tab order, like Tab, unless a button has focus. The
' handled flag stops the moved Enter from reaching the original control.
Imports System.Windows

Public Class BranchesView
    Private Sub Form_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Enter Then
            Dim element = TryCast(Input.Keyboard.FocusedElement, UIElement)
            If element IsNot Nothing AndAlso Not TypeOf element Is System.Windows.Controls.Button Then
                Dim request As New Input.TraversalRequest(Input.FocusNavigationDirection.Next)
                element.MoveFocus(request)
                e.Handled = True
            End If
        End If
    End Sub
End Class

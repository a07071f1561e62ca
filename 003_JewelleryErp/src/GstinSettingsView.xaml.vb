Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class GstinSettingsView

    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' 1. Check if the key pressed was ENTER
        If e.Key = Key.Enter Then
            ' 2. Get the currently focused element
            Dim current = TryCast(Keyboard.FocusedElement, UIElement)

            If current IsNot Nothing Then
                ' 3. Exception: If focus is ALREADY on a button, allow standard Enter to handle it
                If TypeOf current Is Button Then Return

                ' 4. Move Focus manually (Forward)
                Dim request As New TraversalRequest(FocusNavigationDirection.Next)
                current.MoveFocus(request)

                ' 5. Mark event as handled
                e.Handled = True
            End If
        End If
    End Sub

End Class

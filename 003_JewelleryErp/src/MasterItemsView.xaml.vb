' Makes Enter act like Tab on the form: focus moves to the next element and the key is consumed.
' On buttons, Enter keeps its normal click.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class MasterItemsView
    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing Then
                If TypeOf focusedElement Is Button Then Return
                Dim request As New TraversalRequest(FocusNavigationDirection.Next)
                focusedElement.MoveFocus(request)
                e.Handled = True
            End If
        End If
    End Sub
End Class

' Makes Enter move focus to the next control, except inside a text box that accepts returns, where
' Enter still inserts a new line.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class RegisterMasterView
    Inherits System.Windows.Controls.UserControl

    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim tb = TryCast(e.OriginalSource, TextBox)
            ' Returning without setting Handled lets the multi-line text box receive Enter as
            ' usual.
            If tb IsNot Nothing AndAlso tb.AcceptsReturn Then
                Return
            End If
            Dim request As New TraversalRequest(FocusNavigationDirection.Next)
            Dim focusedElement As UIElement = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing Then
                focusedElement.MoveFocus(request)
                e.Handled = True
            End If
        End If
    End Sub
End Class

Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' The Old Gold Rules page of the settings window (OldGoldRulesViewModel).
''' </summary>
Public Class OldGoldRulesView
    ''' <summary>
    ''' Enter moves focus to the next control like Tab, except on a button, where it is left to
    ''' press the button.
    ''' </summary>
    Private Sub Form_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing AndAlso Not TypeOf focusedElement Is System.Windows.Controls.Button Then
                focusedElement.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                e.Handled = True
            End If
        End If
    End Sub
End Class

' Code-behind for the advances screen; besides building the view, it turns the Enter key into a
' move to the next focusable control.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class AdvancesView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim uiElement As UIElement = TryCast(Keyboard.FocusedElement, UIElement)
            ' Buttons are left out so Enter still clicks them, and marking the event handled stops
            ' the key from going any further.
            If uiElement IsNot Nothing AndAlso Not TypeOf uiElement Is Button Then
                Dim request As New System.Windows.Input.TraversalRequest(FocusNavigationDirection.[Next])
                uiElement.MoveFocus(request)
                e.Handled = True
            End If
        End If
    End Sub

End Class

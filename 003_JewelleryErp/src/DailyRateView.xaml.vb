' Code-behind for the daily rate screen. It hands live rate updates to whichever
' DailyRateViewModel becomes the data context, and it makes text boxes select their whole content
' on entry and move on when Enter is pressed.
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Nodes
Public Class DailyRateView

    Private Sub DailyRateView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' The screen being shown takes over the live rate updates.
        Dim vm = TryCast(e.NewValue, DailyRateViewModel)
        If vm IsNot Nothing Then vm.AttachRatesListener()
    End Sub

    Private Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim tb = TryCast(sender, TextBox)
        If tb IsNot Nothing Then tb.SelectAll()
    End Sub

    ''' <summary>
    ''' Swallowing the first click on an unfocused box stops the mouse from placing the caret and
    ''' clearing the selection. Focusing the box instead fires TextBox_GotFocus, which selects all.
    ''' </summary>
    Private Sub TextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim tb = TryCast(sender, TextBox)
        If tb IsNot Nothing AndAlso Not tb.IsKeyboardFocusWithin Then
            e.Handled = True
            tb.Focus()
        End If
    End Sub

    Private Sub TextBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim tb = TryCast(sender, TextBox)
            If tb IsNot Nothing Then
                Dim request As New TraversalRequest(FocusNavigationDirection.Next)
                tb.MoveFocus(request)
                e.Handled = True
            End If
        End If
    End Sub

End Class

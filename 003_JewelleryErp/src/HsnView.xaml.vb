' Code-behind for the HSN screen: Enter moves focus to the next control, and the add-category
' button switches the host settings window to its categories page.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class HsnView
    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim element = TryCast(Keyboard.FocusedElement, UIElement)
            If element IsNot Nothing Then
                ' Buttons keep Enter so it still clicks them; for any other control, Handled stops
                ' the key from reaching the field.
                If TypeOf element IsNot Button Then
                    Dim request = New TraversalRequest(FocusNavigationDirection.Next)
                    element.MoveFocus(request)
                    e.Handled = True
                End If
            End If
        End If
    End Sub

    Private Sub AddCategoryButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim parentWindow As Window = Window.GetWindow(Me)
        ' Does nothing unless the hosting window's DataContext is a SettingsViewModel.
        If parentWindow IsNot Nothing AndAlso TypeOf parentWindow.DataContext Is SettingsViewModel Then
            Dim settingsVM = DirectCast(parentWindow.DataContext, SettingsViewModel)
            settingsVM.CurrentViewModel = settingsVM.CategoriesVM
        End If
    End Sub
End Class

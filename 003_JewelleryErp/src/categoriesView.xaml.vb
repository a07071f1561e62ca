''' <summary>
''' Handles the add-HSN button by switching the containing window's SettingsViewModel so that it
''' shows its HSN view model.
''' </summary>
Public Class CategoriesView
    Private Sub AddHsnButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' GetWindow returns Nothing when this control is not inside a window, and the click then
        ' does nothing.
        Dim parentWindow = System.Windows.Window.GetWindow(Me)
        If parentWindow IsNot Nothing AndAlso TypeOf parentWindow.DataContext Is SettingsViewModel Then
            Dim mainVM = DirectCast(parentWindow.DataContext, SettingsViewModel)
            mainVM.CurrentViewModel = mainVM.HsnVM
        End If
    End Sub

End Class

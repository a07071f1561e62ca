' Code-behind that passes the selected job-progress row to the dashboard view model to open it in
' production, on a double-click or a plain Enter.
Imports System.Windows.Input

Public Class MfgDashboardView

    Private ReadOnly Property VM As MfgDashboardViewModel
        Get
            ' This is Nothing whenever DataContext is not a dashboard view model, which both
            ' handlers check before acting.
            Return TryCast(DataContext, MfgDashboardViewModel)
        End Get
    End Property

    Private Sub JobProgressGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If VM Is Nothing OrElse VM.SelectedJobProgressItem Is Nothing Then Return
        VM.ExecuteOpenJobInProduction(VM.SelectedJobProgressItem)
    End Sub

    Private Sub JobProgressGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Open the selected job in production: plain Enter only
        If e.Key <> Key.Enter OrElse Keyboard.Modifiers <> ModifierKeys.None Then Return
        If VM Is Nothing OrElse VM.SelectedJobProgressItem Is Nothing Then Return
        ' Enter is marked handled only once a row will be opened, so Enter with no selection still
        ' reaches the grid's own handling.
        e.Handled = True
        VM.ExecuteOpenJobInProduction(VM.SelectedJobProgressItem)
    End Sub
End Class

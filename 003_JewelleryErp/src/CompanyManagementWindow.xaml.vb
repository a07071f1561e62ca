' Shows company management as a modal dialog bound to a new CompanyManagementViewModel; ShowModal
' creates it, picks an owner and blocks until Escape or the close button.
Imports System.Windows
Imports System.Windows.Input

Public Class CompanyManagementWindow

    Private _viewModel As CompanyManagementViewModel

    Public Sub New()
        InitializeComponent()
        _viewModel = New CompanyManagementViewModel()
        DataContext = _viewModel
    End Sub

    Public Shared Sub ShowModal(Optional owner As Window = Nothing)
        Dim view = New CompanyManagementWindow()
        ' An explicit owner wins; otherwise the main window is used, and with neither the dialog
        ' stays unowned.
        If owner IsNot Nothing Then
            view.Owner = owner
        ElseIf Application.Current?.MainWindow IsNot Nothing Then
            view.Owner = Application.Current.MainWindow
        End If
        view.ShowDialog()
    End Sub

    Private Sub Window_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then Close()
    End Sub

    Private Sub Header_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            ' DragMove throws if the left button is already released, so failures are ignored.
            Try : DragMove() : Catch : End Try
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

End Class

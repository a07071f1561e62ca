' Code-behind for a modal window whose DataContext is a new UserManagementSettingsViewModel. It
' handles showing the dialog, closing on Esc or the close button, and dragging by the header.
Imports System.Windows
Imports System.Windows.Input

Public Class UserManagementWindow
    Private _viewModel As UserManagementSettingsViewModel

    Public Sub New()
        InitializeComponent()
        _viewModel = New UserManagementSettingsViewModel()
        Me.DataContext = _viewModel
    End Sub

    Public Shared Sub ShowModal(Optional owner As Window = Nothing)
        Dim win As New UserManagementWindow()
        If owner IsNot Nothing Then
            win.Owner = owner
        ElseIf Application.Current?.MainWindow IsNot Nothing Then
            win.Owner = Application.Current.MainWindow
        End If
        win.ShowDialog()
    End Sub

    Private Sub Window_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then Me.Close()
    End Sub

    Private Sub Header_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            Try
                ' DragMove throws if the left button has already been released, and the empty
                ' Catch ignores that.
                Me.DragMove()
            Catch
            End Try
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
End Class

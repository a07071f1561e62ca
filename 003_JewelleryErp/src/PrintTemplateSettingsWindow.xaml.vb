' Hosts the template settings view model as its DataContext. ShowModal checks the role and user
' name held in application resources before opening the window as a modal dialog. Escape and the
' close button close the window, and a left-drag on the header moves it.
Imports System.Windows
Imports System.Windows.Input

Partial Public Class PrintTemplateSettingsWindow
    Private _viewModel As PrintTemplateSettingsViewModel

    Public Sub New()
        InitializeComponent()
        _viewModel = New PrintTemplateSettingsViewModel()
        Me.DataContext = _viewModel
    End Sub

    Public Shared Sub ShowModal(Optional owner As Window = Nothing)
        ' TryCast yields Nothing for a missing or non-string resource, and Nothing matches none of
        ' the names below, so access is refused.
        Dim role As String = TryCast(Application.Current.Resources("CurrentUserRole"), String)
        Dim user As String = TryCast(Application.Current.Resources("CurrentUserName"), String)

        If Not (String.Equals(role, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(role, "SUPERUSER", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(role, "SUPER", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(user, "Super", StringComparison.OrdinalIgnoreCase)) Then
            CustomMessageBox.ShowBox("Access Denied: Only Super Admin can configure print templates.", MsgBoxStyle.Exclamation, "Super User Exclusive", Nothing)
            Return
        End If

        Dim win As New PrintTemplateSettingsWindow()
        ' An explicit owner wins; otherwise the main window is used when there is one.
        If owner IsNot Nothing Then
            win.Owner = owner
        ElseIf Application.Current?.MainWindow IsNot Nothing Then
            win.Owner = Application.Current.MainWindow
        End If
        win.ShowDialog()
    End Sub

    Private Sub Window_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then Close()
    End Sub

    Private Sub Header_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            ' DragMove throws when the left button is not pressed; that exception is ignored.
            Try : DragMove() : Catch : End Try
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class

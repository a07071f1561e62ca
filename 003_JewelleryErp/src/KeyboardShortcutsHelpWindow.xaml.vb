' Shows a keyboard shortcuts help dialog that can be dragged by its header and closed by its
' button, Escape or F1. ShowHelp is the shared entry point: it brings an already open instance
' forward instead of opening a second one, picks an owner window, and reports any failure to the
' trace log and a message box.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class KeyboardShortcutsHelpWindow
    Inherits Window

    Private Sub Header_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' DragMove only works while the left button is held down, so other buttons are ignored.
        If e.ChangedButton = MouseButton.Left Then
            DragMove()
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub Window_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape OrElse e.Key = Key.F1 Then
            Close()
        End If
    End Sub

    Public Shared Sub ShowHelp(Optional ownerWindow As Window = Nothing)
        Try
            ' A found instance is only activated, so at most one help window is opened through
            ' this method.
            Dim existingWindow = Application.Current.Windows.OfType(Of KeyboardShortcutsHelpWindow)().FirstOrDefault()
            If existingWindow IsNot Nothing Then
                existingWindow.Activate()
            Else
                Dim helpWindow As New KeyboardShortcutsHelpWindow()
                If ownerWindow IsNot Nothing Then
                    helpWindow.Owner = ownerWindow
                ElseIf Application.Current IsNot Nothing AndAlso Application.Current.MainWindow IsNot Nothing AndAlso Application.Current.MainWindow.IsVisible Then
                    helpWindow.Owner = Application.Current.MainWindow
                End If
                ' ShowDialog blocks the caller until the help window closes.
                helpWindow.ShowDialog()
            End If
        Catch ex As Exception
            ' The full exception goes to the trace log; the user sees only its message.
            System.Diagnostics.Trace.TraceError("KeyboardShortcutsHelpWindow.ShowHelp: " & ex.ToString())
            MessageBox.Show("Unable to open the keyboard shortcuts help." & Environment.NewLine & ex.Message, "Keyboard Shortcuts", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class

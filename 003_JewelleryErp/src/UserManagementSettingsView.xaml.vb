' Code-behind for the user management settings screen; pressing Enter moves focus forward instead
' of leaving it on the focused control.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class UserManagementSettingsView
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim fe = TryCast(Keyboard.FocusedElement, UIElement)
            If fe IsNot Nothing AndAlso TypeOf fe IsNot Button Then
                fe.MoveFocus(New TraversalRequest(System.Windows.Input.FocusNavigationDirection.Next))
                ' Marking the key handled stops the Enter from reaching the focused control
                ' afterwards.
                e.Handled = True
            End If
        End If
    End Sub
End Class

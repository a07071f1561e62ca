' A WPF user control whose key handler makes Enter move focus to the next control.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports BizObjs
Partial Public Class IssueTypesView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim element As UIElement = TryCast(Keyboard.FocusedElement, UIElement)
            ' Buttons are skipped so Enter still presses them.
            If element IsNot Nothing AndAlso Not TypeOf element Is Button Then
                Dim request As New TraversalRequest(FocusNavigationDirection.Next)
                element.MoveFocus(request)
                ' Marking the key handled keeps the focused control from also acting on Enter.
                e.Handled = True
            End If
        End If
    End Sub

End Class

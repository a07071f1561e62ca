' Code-behind for the appearance settings screen: Enter moves focus to the next control, and
' pressing and dragging on the colour canvas reports each pointer position to the view model.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows

Public Class AppearanceSettingsView
    Inherits UserControl

    Private _isDragging As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim uiElement As UIElement = TryCast(Keyboard.FocusedElement, UIElement)
            If uiElement IsNot Nothing AndAlso Not TypeOf uiElement Is Button Then
                Dim request As New System.Windows.Input.TraversalRequest(FocusNavigationDirection.[Next])
                uiElement.MoveFocus(request)
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub ColorCanvas_MouseDown(sender As Object, e As MouseButtonEventArgs)
        _isDragging = True
        ' Capturing the mouse keeps MouseMove and MouseUp arriving after the pointer leaves the
        ' canvas, so a drag ends cleanly wherever the button is released.
        ColorCanvas.CaptureMouse()
        UpdateCanvasPosition(e.GetPosition(ColorCanvas))
    End Sub

    Private Sub ColorCanvas_MouseMove(sender As Object, e As MouseEventArgs)
        If _isDragging Then
            UpdateCanvasPosition(e.GetPosition(ColorCanvas))
        End If
    End Sub

    Private Sub ColorCanvas_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If _isDragging Then
            _isDragging = False
            ColorCanvas.ReleaseMouseCapture()
        End If
    End Sub

    Private Sub UpdateCanvasPosition(pos As Point)
        Dim vm As AppearanceSettingsViewModel = TryCast(Me.DataContext, AppearanceSettingsViewModel)
        If vm IsNot Nothing Then
            ' The position is passed with the canvas's current size so the view model can scale
            ' it; if the DataContext is not that view model, the move is ignored.
            vm.UpdateFromCanvasPosition(pos.X, pos.Y, ColorCanvas.ActualWidth, ColorCanvas.ActualHeight)
        End If
    End Sub

    Private Sub ColorPicker_Click(sender As Object, e As RoutedEventArgs)

    End Sub

End Class

''' <summary>
''' Dialog code-behind that binds the given view model as DataContext. It closes with DialogResult
''' True when the view model raises RequestClose, and with False from the close or cancel buttons.
''' </summary>
Public Class StockRegisterOpeningWindow
    Public Sub New(vm As StockRegisterOpeningViewModel)
        InitializeComponent()
        DataContext = vm
        AddHandler vm.RequestClose, Sub()
                                        ' In WPF, setting DialogResult throws unless the window
                                        ' was opened with ShowDialog.
                                        Me.DialogResult = True
                                        Me.Close()
                                    End Sub
    End Sub

    Private Sub Window_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' DragMove is only valid while the left button is down, hence the check.
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then DragMove()
    End Sub
    Private Sub CloseButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False : Me.Close()
    End Sub
    Private Sub CancelButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False : Me.Close()
    End Sub
End Class

' Code-behind for the bill printout dialog. It wires the view model's RequestClose to closing the
' window whenever DataContext changes, and that path closes with DialogResult True, while the
' close button and Escape close with False.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Partial Class BillPrintoutsWindow
    Inherits Window

    Public Sub New()
        Me.New(New BillPrintoutsViewModel())
    End Sub

    Public Sub New(viewModel As BillPrintoutsViewModel)
        InitializeComponent()
        Me.DataContext = viewModel
    End Sub

    ''' <summary>
    ''' Moving the handler from the old model to the new one keeps a replaced model from closing
    ''' this window.
    ''' </summary>
    Private Sub Window_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim oldVM = TryCast(e.OldValue, BillPrintoutsViewModel)
        If oldVM IsNot Nothing Then
            RemoveHandler oldVM.RequestClose, AddressOf OnRequestClose
        End If

        Dim newVM = TryCast(e.NewValue, BillPrintoutsViewModel)
        If newVM IsNot Nothing Then
            AddHandler newVM.RequestClose, AddressOf OnRequestClose
        End If
    End Sub

    Private Sub OnRequestClose(sender As Object, e As EventArgs)
        ' Setting DialogResult requires the window to have been shown with ShowDialog.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub Header_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' DragMove works only while the left button is down, which is why the button is checked
        ' first.
        If e.ChangedButton = MouseButton.Left Then
            Me.DragMove()
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(e As System.Windows.Input.KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.Key = Key.Escape Then
            Me.DialogResult = False
            Me.Close()
        End If
    End Sub

End Class

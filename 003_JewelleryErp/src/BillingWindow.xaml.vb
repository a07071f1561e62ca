Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Partial Public Class BillingWindow
    Public Sub New()
        Me.New(New BillingViewModel())
    End Sub

    Public Sub New(ByVal viewModel As BillingViewModel)
        InitializeComponent()
        ' Assigning DataContext here raises DataContextChanged, which is what attaches
        ' RequestClose for the constructed view model.
        Me.DataContext = viewModel
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If txtConno IsNot Nothing Then
            txtConno.Focus()
            txtConno.SelectAll()
        End If
    End Sub

    Private Sub Window_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim oldVm = TryCast(e.OldValue, BillingViewModel)
        If oldVm IsNot Nothing Then
            ' Unhooking the old view model stops it from closing this window later.
            RemoveHandler oldVm.RequestClose, AddressOf OnRequestClose
        End If
        Dim newVm = TryCast(e.NewValue, BillingViewModel)
        If newVm IsNot Nothing Then
            AddHandler newVm.RequestClose, AddressOf OnRequestClose
        End If
    End Sub

    Private Sub OnRequestClose(ByVal sender As Object, ByVal e As EventArgs)
        ' Setting DialogResult requires the window to be opened with ShowDialog; this path reports
        ' True, while the close button and Escape report False.
        DialogResult = True
        Me.Close()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub Header_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' DragMove is valid only while the left button is held down.
        If e.ChangedButton = MouseButton.Left Then
            Me.DragMove()
        End If
    End Sub

    Private Sub txtConno_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' Reload the entered conno
            e.Handled = True
            Dim vm = TryCast(Me.DataContext, BillingViewModel)
            If vm IsNot Nothing Then
                vm.ExecuteLoadConno(Nothing)
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            Me.DialogResult = False
            Me.Close()
        End If
    End Sub
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' This catches Escape pressed anywhere outside the conno box.
        If e.Key = Key.Escape Then
            Me.DialogResult = False
            Me.Close()
        End If
    End Sub
End Class

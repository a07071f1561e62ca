' Code-behind for a WPF refining window. It creates a RefiningViewModel as the data context, and
' once the window has loaded it listens for the view model's focus-request and save-completed
' events; save-completed closes the window. Pressing plus inside the grid moves focus to the assay
' purity box. When the purity box or a grid cell loses focus, its text is rewritten from the
' numeric value with two decimals.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class RefiningWindow
    Private WithEvents _viewModel As RefiningViewModel
    Public Sub New()

        InitializeComponent()

        _viewModel = New RefiningViewModel()
        Me.DataContext = _viewModel

        ' The view-model subscriptions wait for Loaded, so events raised during construction reach
        ' no handler here.
        AddHandler Loaded, AddressOf OnLoaded
    End Sub

    Private Sub OnLoaded(sender As Object, e As RoutedEventArgs)
        AddHandler _viewModel.RequestFocusToAssPty, AddressOf FocusAssayPurity
        AddHandler _viewModel.SaveCompleted, AddressOf OnSaveCompleted
    End Sub

    Private Sub OnUnloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
    End Sub

    Private Sub Window_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        If e.ChangedButton = Input.MouseButton.Left Then
            Try
                ' DragMove throws when the left button is no longer down, and that exception is
                ' swallowed.
                Me.DragMove()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub FocusAssayPurity()
        txtAssPty.Focus()
        txtAssPty.SelectAll()
    End Sub

    Private Sub DataGrid_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Key.Add OrElse e.Key = Key.OemPlus Then
            ' Marking the key handled stops the grid from processing the plus key itself.
            e.Handled = True
            FocusAssayPurity()
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub OnSaveCompleted()
        Me.Close()
    End Sub

    Private Sub cellTextBox_Loaded(sender As Object, e As RoutedEventArgs)
        Dim TxtBox = TryCast(sender, TextBox)
        If Not TxtBox Is Nothing Then
            TxtBox.Focus()
            TxtBox.SelectAll()
        End If
    End Sub

    Private Sub txtAssPty_LostFocus(sender As Object, e As RoutedEventArgs)
        ' Rewrites the text from the stored number, so an AssPty of 91.5 shows as "91.50".
        _viewModel.AssPtyString = _viewModel.AssPty.ToString("F2")
    End Sub

    Private Sub cellTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim txtBox = TryCast(sender, TextBox)
        If txtBox Is Nothing Then Exit Sub
        Dim processItem = TryCast(txtBox.DataContext, RefiningViewModel.RefiningProcessItem)
        If processItem Is Nothing Then Exit Sub

        ' Applies the same formatting to the row's loss, so 0.5 shows as "0.50".
        processItem.LossString = processItem.Loss.ToString("F2")
    End Sub
End Class

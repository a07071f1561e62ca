' Handles the keyboard on a barcode transfer screen. Enter in the barcode box runs the view
' model's scan command, Delete in the grid removes the selected row, and F2 jumps to
' ComboFromRegister. After a scan or removal, focus goes back to the barcode box, ready for the
' next scan.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class RegisterTransferView
    Inherits UserControl

    Private Sub RegisterTransferView_Loaded(sender As Object, e As RoutedEventArgs)
        FocusBarcodeField()
    End Sub

    Private Sub FocusBarcodeField()
        TxtBarcode.Focus()
        Keyboard.Focus(TxtBarcode)
    End Sub

    Private Sub TxtBarcode_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' A TextBox's Text binding normally updates its source only when focus leaves, so it
            ' is pushed here for the scan command to read the current text.
            Dim bindingExpression = TxtBarcode.GetBindingExpression(TextBox.TextProperty)
            If bindingExpression IsNot Nothing Then
                bindingExpression.UpdateSource()
            End If

            ' DirectCast lets a missing DataContext through as Nothing but throws for any other
            ' type.
            Dim vm = DirectCast(DataContext, RegisterTransferViewModel)
            If vm IsNot Nothing Then
                vm.ScanBarcodeCommand.Execute(Nothing)
            End If

            e.Handled = True
            FocusBarcodeField()
        End If
    End Sub

    Private Sub GridScannedItems_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Delete Then
            Dim vm = DirectCast(DataContext, RegisterTransferViewModel)
            If vm IsNot Nothing AndAlso vm.SelectedScannedItem IsNot Nothing Then
                vm.RemoveItemCommand.Execute(Nothing)
                e.Handled = True
                FocusBarcodeField()
            End If
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.Key = Key.F2 Then
            ComboFromRegister.Focus()
            e.Handled = True
        End If
    End Sub

End Class

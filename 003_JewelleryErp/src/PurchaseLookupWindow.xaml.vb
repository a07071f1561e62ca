' Lets the user pick one purchase bill from the dgBills grid and returns it through SelectedBill
' and DialogResult. Double-click and the select button both go through SelectAndClose, which
' closes with True only when a bill row is selected. The close button returns False.
Imports System.Windows

Public Class PurchaseLookupWindow

    Public Property SelectedBill As DataRowView

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Window_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If e.ChangedButton = Input.MouseButton.Left Then
            ' DragMove throws if the left button is no longer pressed, so the exception is
            ' swallowed.
            Try
                Me.DragMove()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub dgBills_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        SelectAndClose()
    End Sub

    Private Sub btnSelect_Click(sender As Object, e As RoutedEventArgs)
        SelectAndClose()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub SelectAndClose()
        ' TryCast gives Nothing when nothing is selected or the item is not a DataRowView, so both
        ' cases show the warning.
        SelectedBill = TryCast(dgBills.SelectedItem, DataRowView)
        If SelectedBill IsNot Nothing Then
            Me.DialogResult = True
            Me.Close()
        Else
            MessageBoxHelper.MsgBox("Please select a purchase bill from the list.",
                       MsgBoxStyle.Exclamation, "No Selection")
        End If
    End Sub

End Class

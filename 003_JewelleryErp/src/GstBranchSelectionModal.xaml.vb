' Shows a modal list of branch options for one GSTIN and returns the user's pick. The constructor
' fills the grid and preselects the first entry; the Select button and a double-click both go
' through ConfirmSelection, which stores SelectedBranch and closes with DialogResult True, while
' the close button and Escape close with False. Callers read SelectedBranch after ShowDialog
' returns True.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class GstBranchSelectionModal
    Inherits Window

    ''' <summary>
    ''' Stays Nothing unless a row was confirmed.
    ''' </summary>
    Public Property SelectedBranch As GstBranchOption

    Public Sub New(gstin As String, branchesList As List(Of GstBranchOption))
        InitializeComponent()
        
        TxtGstinHeader.Text = $"GSTIN: {gstin} — Multiple Branch Locations Detected ({branchesList.Count})"
        DgBranches.ItemsSource = branchesList
        
        ' Select the first branch
        If branchesList IsNot Nothing AndAlso branchesList.Count > 0 Then
            DgBranches.SelectedIndex = 0
        End If
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Lets the window be dragged by its title bar while the left button is held.
        If e.ButtonState = MouseButtonState.Pressed Then DragMove()
    End Sub

    Private Sub Select_Click(sender As Object, e As RoutedEventArgs)
        ConfirmSelection()
    End Sub

    Private Sub DgBranches_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ConfirmSelection()
    End Sub

    Private Sub ConfirmSelection()
        ' Without a selected row the dialog stays open and asks for one.
        If DgBranches.SelectedItem IsNot Nothing Then
            SelectedBranch = CType(DgBranches.SelectedItem, GstBranchOption)
            DialogResult = True
            Close()
        Else
            MessageBox.Show("Please select a branch from the list.", "Selection Required", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            DialogResult = False
            Close()
        End If
    End Sub
End Class

' Drives keyboard and mouse navigation for a three-level drill-down screen whose state lives in
' the view model. Enter or double-click on the level 1 grid drills into level 2, and Enter or
' double-click on the level 2 grid drills into level 3. Escape, or Left on the level 2 grid, asks
' the view model to drill back. After every drill change, FocusActiveDrillGrid reads the view
' model's CurrentDrillLevel and moves keyboard focus to the grid or box for that level.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Public Class MfgProductionView
    ''' <summary>
    ''' Null whenever the DataContext is unset or of another type, which is why every handler checks
    ''' it before use.
    ''' </summary>
    Private ReadOnly Property VM As MfgProductionViewModel
        Get
            Return TryCast(Me.DataContext, MfgProductionViewModel)
        End Get
    End Property
    Private Sub UserControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        FocusActiveDrillGrid()
    End Sub
    ''' <summary>
    ''' Focuses a selected row at levels 1 and 2, not just the grid, so arrow keys and Enter act on
    ''' a row straight away.
    ''' </summary>
    Private Sub FocusActiveDrillGrid()
        ' Queued at Input priority so it runs after pending layout and binding work from the drill
        ' change, when the newly shown grid and its rows exist.
        Dispatcher.BeginInvoke(New Action(Sub()
                                              If VM Is Nothing Then Exit Sub
                                              If VM.CurrentDrillLevel = 1 AndAlso Level1ProcessGrid IsNot Nothing Then
                                                  Level1ProcessGrid.Focus()
                                                  ' Selects the first row only when nothing is
                                                  ' selected, so a selection kept when returning to a
                                                  ' level is left alone.
                                                  If Level1ProcessGrid.SelectedIndex < 0 AndAlso Level1ProcessGrid.Items.Count > 0 Then
                                                      Level1ProcessGrid.SelectedIndex = 0
                                                  End If
                                                  If Level1ProcessGrid.SelectedItem IsNot Nothing Then
                                                      ' ContainerFromItem returns Nothing if the row has
                                                      ' no generated container yet, for example when it is
                                                      ' virtualized off screen; the grid-level focus then
                                                      ' stands.
                                                      Dim row = TryCast(Level1ProcessGrid.ItemContainerGenerator.ContainerFromItem(Level1ProcessGrid.SelectedItem), System.Windows.Controls.DataGridRow)
                                                      If row IsNot Nothing Then row.Focus()
                                                  End If
                                              ElseIf VM.CurrentDrillLevel = 2 AndAlso Level2WorkerGrid IsNot Nothing Then
                                                  Level2WorkerGrid.Focus()
                                                  If Level2WorkerGrid.SelectedIndex < 0 AndAlso Level2WorkerGrid.Items.Count > 0 Then
                                                      Level2WorkerGrid.SelectedIndex = 0
                                                  End If
                                                  If Level2WorkerGrid.SelectedItem IsNot Nothing Then
                                                      Dim row = TryCast(Level2WorkerGrid.ItemContainerGenerator.ContainerFromItem(Level2WorkerGrid.SelectedItem), System.Windows.Controls.DataGridRow)
                                                      If row IsNot Nothing Then row.Focus()
                                                  End If
                                              ElseIf VM.CurrentDrillLevel = 3 AndAlso EntryGoldWtBox IsNot Nothing Then
                                                  ' SelectAll lets a typed value replace the current
                                                  ' weight instead of being appended to it.
                                                  EntryGoldWtBox.Focus()
                                                  EntryGoldWtBox.SelectAll()
                                              End If
                                          End Sub), DispatcherPriority.Input)
    End Sub
    Private Sub Level1ProcessGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If VM Is Nothing OrElse VM.SelectedStage Is Nothing Then Exit Sub
        VM.ExecuteDrillToLevel2(VM.SelectedStage)
        FocusActiveDrillGrid()
    End Sub
    Private Sub Level1ProcessGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Modified Enter keys fall through to the grid's default handling.
        If e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.None AndAlso VM IsNot Nothing AndAlso VM.SelectedStage IsNot Nothing Then
            ' Marking the key handled stops the DataGrid's own Enter behaviour of moving to the
            ' next row.
            e.Handled = True
            VM.ExecuteDrillToLevel2(VM.SelectedStage)
            FocusActiveDrillGrid()
        End If
    End Sub
    Private Sub Level2WorkerGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If VM Is Nothing OrElse VM.SelectedMappedWorker Is Nothing Then Exit Sub
        VM.ExecuteDrillToLevel3(VM.SelectedMappedWorker)
        FocusActiveDrillGrid()
    End Sub
    Private Sub Level2WorkerGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            If VM IsNot Nothing AndAlso VM.SelectedMappedWorker IsNot Nothing Then
                e.Handled = True
                VM.ExecuteDrillToLevel3(VM.SelectedMappedWorker)
                FocusActiveDrillGrid()
            End If
        ElseIf e.Key = Key.Escape OrElse e.Key = Key.Left Then
            If VM IsNot Nothing Then
                e.Handled = True
                VM.ExecuteDrillBack()
                FocusActiveDrillGrid()
            End If
        End If
    End Sub
    Private Sub UserControl_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Preview events tunnel from the outer control inward, so this runs before the grid
        ' handlers and only takes Escape when the view model reports that it can drill back.
        If e.Key = Key.Escape AndAlso VM IsNot Nothing AndAlso VM.CanDrillBack Then
            e.Handled = True
            VM.ExecuteDrillBack()
            FocusActiveDrillGrid()
        End If
    End Sub
End Class

' Drives keyboard-first entry for a receipt screen. Enter walks a fixed order of header controls
' and then moves into the summary grid. Inside the grid, Enter, the arrow keys, Delete and a plus
' key commit edits, move between editable cells, and add or remove rows. IsCellEditable decides
' which cells navigation may land on, using column state, header text and view-model category
' flags, and UpdateColumnVisibility uses the same flags. Most focus changes are queued on the
' dispatcher because rows, cells and editing elements only exist after a layout pass. A view-model
' subscription re-runs column visibility, and the totals grid copies the summary grid's column
' widths after each layout pass.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class ReceiptEntryView
    Inherits UserControl

    ''' <summary>
    ''' Shared by all instances, so the TextBox class handlers, which act on every TextBox in the
    ''' application and not only inside this control, are registered once per process. Registering
    ''' them again would make each handler run more than once per event.
    ''' </summary>
    Private Shared _textBoxClassHandlersRegistered As Boolean

    Public Sub New()
        Try
            InitializeComponent()
            If Not _textBoxClassHandlersRegistered Then
                _textBoxClassHandlersRegistered = True
                ' Global select-on-focus for TextBoxes
                EventManager.RegisterClassHandler(GetType(TextBox), UIElement.GotFocusEvent,
                    New RoutedEventHandler(AddressOf TextBox_GotFocus))
                ' Clicking an unfocused TextBox would normally place the caret and clear the
                ' selection made on focus. The mouse-down handler below takes focus first and
                ' marks the click handled, so the selection made by TextBox_GotFocus stays in
                ' place.
                EventManager.RegisterClassHandler(GetType(TextBox), UIElement.PreviewMouseLeftButtonDownEvent,
                    New MouseButtonEventHandler(AddressOf TextBox_PreviewMouseLeftButtonDown))
            End If
        Catch ex As Exception
            ' Construction errors, including XAML load failures raised by InitializeComponent, are
            ' shown in a dialog and not passed on to the code that creates the view.
            MessageBox.Show("Exception: " & ex.Message & vbCrLf & "Stack Trace: " & ex.StackTrace, "Error inside ReceiptEntryView New", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Focus is queued at Input priority so that FocusControl or FocusSummaryGridAndEdit searches
    ''' the visual tree after the current loading work has run.
    ''' </summary>
    Private Sub ReceiptEntryView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dispatcher.BeginInvoke(CType(Sub()
                                         If dpTransactionDate IsNot Nothing Then
                                             FocusControl(dpTransactionDate)
                                         Else
                                             ' Without the date picker, focus falls back to the
                                             ' first editable cell of row 0 in the summary grid.
                                             FocusSummaryGridAndEdit()
                                         End If
                                     End Sub, Action), System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' Re-applies the starting focus each time the control becomes visible again, not only on first
    ''' load. When the control is hidden, NewValue is False and nothing happens.
    ''' </summary>
    Private Sub ReceiptEntryView_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If CBool(e.NewValue) Then
            Dispatcher.BeginInvoke(CType(Sub()
                                             If dpTransactionDate IsNot Nothing Then
                                                 FocusControl(dpTransactionDate)
                                             Else
                                                 FocusSummaryGridAndEdit()
                                             End If
                                         End Sub, Action), System.Windows.Threading.DispatcherPriority.Input)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing while the grid is hidden, because a hidden grid's cells cannot take focus.
    ''' </summary>
    Public Sub FocusSummaryGridAndEdit()
        If SummaryGrid IsNot Nothing AndAlso SummaryGrid.IsVisible Then
            MoveFocusToDataGrid(SummaryGrid)
        End If
    End Sub

    ''' <summary>
    ''' F2 saves and F3 starts a new receipt from anywhere in the control. This is a preview
    ''' (tunnelling) handler, so once a key is marked handled here, the grid and header handlers
    ''' below never receive it. If the DataContext is not a ReceiptEntryViewModel, every key passes
    ''' through unchanged.
    ''' </summary>
    Private Sub UserControl_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim vm = TryCast(Me.DataContext, ReceiptEntryViewModel)
        If vm IsNot Nothing Then
            If e.Key = Key.F2 Then
                vm.SaveCommand.Execute(Nothing)
                e.Handled = True
            ElseIf e.Key = Key.F3 Then
                vm.NewCommand.Execute(Nothing)
                e.Handled = True
            End If
        End If
    End Sub

#Region "Global TextBox Handlers"
    ''' <summary>
    ''' Class handler for every TextBox. Selecting all text on focus lets the user replace a value
    ''' by typing straight away.
    ''' </summary>
    Private Shared Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim tb = TryCast(sender, TextBox)
        If tb IsNot Nothing Then tb.SelectAll()
    End Sub

    ''' <summary>
    ''' Only the first click into an unfocused TextBox is swallowed. It focuses the box, which
    ''' selects all through TextBox_GotFocus, and marks the event handled so default caret placement
    ''' does not undo that selection. Later clicks, made while focus is already inside, behave
    ''' normally and move the caret.
    ''' </summary>
    Private Shared Sub TextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim tb = TryCast(sender, TextBox)
        If tb IsNot Nothing AndAlso Not tb.IsKeyboardFocusWithin Then
            tb.Focus()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Gives grid cells single-click editing: one click selects the row, makes the cell current,
    ''' starts editing and focuses the editor.
    ''' </summary>
    Private Sub DataGridCell_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim cell = TryCast(sender, DataGridCell)
        If cell IsNot Nothing Then
            Dim originalSource = TryCast(e.OriginalSource, DependencyObject)
            If originalSource IsNot Nothing Then
                ' Clicks on a button, toggle button or check box inside the cell are left to that
                ' control, so its own click action still fires.
                If FindVisualParent(Of Button)(originalSource) IsNot Nothing OrElse
                   FindVisualParent(Of ToggleButton)(originalSource) IsNot Nothing OrElse
                   FindVisualParent(Of CheckBox)(originalSource) IsNot Nothing Then
                    Return
                End If
            End If
            ' Cells that are already editing, or are read-only, keep the default behaviour, so
            ' clicks inside an open editor still move the caret.
            If Not cell.IsEditing AndAlso Not cell.IsReadOnly Then
                Dim grid = FindVisualParent(Of DataGrid)(cell)
                If grid IsNot Nothing Then
                    If Not cell.IsFocused Then cell.Focus()
                    Dim row = FindVisualParent(Of DataGridRow)(cell)
                    If row IsNot Nothing Then
                        ' SelectedIndex, SelectedItem and the row's IsSelected are all set before
                        ' BeginEdit. The navigation methods take the current row from
                        ' SelectedItem, so it must match the clicked row.
                        Dim rowIdx = grid.ItemContainerGenerator.IndexFromContainer(row)
                        grid.SelectedIndex = rowIdx
                        grid.SelectedItem = row.Item
                        row.IsSelected = True
                    End If
                    ' BeginEdit acts on CurrentCell, so CurrentCell is pointed at the clicked cell
                    ' first.
                    grid.CurrentCell = New DataGridCellInfo(cell)
                    grid.BeginEdit()
                    ' BeginEdit builds the editing template, but that template can only be found
                    ' in the visual tree on a later dispatcher pass. The search for its TextBox or
                    ' ComboBox is therefore queued. A ComboBox editor also has its drop-down
                    ' opened so a choice can be made at once.
                    Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input,
                        CType(Sub()
                                  Dim tb = FindVisualChild(Of TextBox)(cell)
                                  If tb IsNot Nothing AndAlso Not tb.IsReadOnly Then
                                      tb.Focus()
                                      tb.SelectAll()
                                  Else
                                      Dim cb = FindVisualChild(Of ComboBox)(cell)
                                      If cb IsNot Nothing Then
                                          cb.Focus()
                                          cb.IsDropDownOpen = True
                                      End If
                                  End If
                              End Sub, Action))
                End If
            End If
        End If
    End Sub
#End Region

#Region "DataGrid Handlers"

    ''' <summary>
    ''' Runs on every edit start, including edits started by typing or by the navigation methods. On
    ''' the next Input pass it focuses the editor's TextBox and selects its text, so typing replaces
    ''' the old value. If there is no TextBox, it focuses the ComboBox.
    ''' </summary>
    Private Sub DataGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        Dispatcher.BeginInvoke(CType(Sub()
                                         Dim tb = FindVisualChild(Of TextBox)(e.EditingElement)
                                         If tb IsNot Nothing Then
                                             tb.Focus()
                                             tb.SelectAll()
                                         Else
                                             Dim cb = FindVisualChild(Of ComboBox)(e.EditingElement)
                                             If cb IsNot Nothing Then cb.Focus()
                                         End If
                                     End Sub, Action), System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' Recalculate runs only when an edit is committed. Cancelled edits skip it, and rows of other
    ''' item types are ignored.
    ''' </summary>
    Private Sub SummaryGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        If e.EditAction = DataGridEditAction.Commit Then
            Dim row = TryCast(e.Row.Item, ReceiptSummaryRowViewModel)
            If row IsNot Nothing Then row.Recalculate()
        End If
    End Sub

    ''' <summary>
    ''' Keyboard handling for the summary grid. Each branch commits the pending cell edit before
    ''' moving focus, so the typed value is written back and CellEditEnding can trigger the row's
    ''' Recalculate.
    ''' </summary>
    Private Sub SummaryGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim grid = TryCast(sender, DataGrid)
        If grid IsNot Nothing Then
            ' Key.Add, or the key whose numeric value is 141, commits both the cell and the row.
            ' The key is marked handled, so no character is typed into the editor.
            If e.Key = Key.Add OrElse CInt(e.Key) = 141 Then
                grid.CommitEdit(DataGridEditingUnit.Cell, True)
                grid.CommitEdit(DataGridEditingUnit.Row, True)
                e.Handled = True
                Return
            End If
            If e.Key = Key.Delete Then
                Dim tb = TryCast(TryCast(Keyboard.FocusedElement, UIElement), TextBox)
                ' Delete removes the row only when the key would not delete a character: no
                ' TextBox has focus, the box is read-only, some text is selected, or the caret is
                ' at the end. Example: text "125" with the caret at 1 and nothing selected passes
                ' the key through and deletes "2". With the caret at 3, the row is removed.
                ' Because TextBoxes select all on focus, a cell just entered has a selection, so
                ' Delete removes the row.
                If tb Is Nothing OrElse tb.IsReadOnly OrElse tb.SelectedText.Length <> 0 OrElse tb.CaretIndex >= tb.Text.Length Then
                    e.Handled = True
                    grid.CommitEdit(DataGridEditingUnit.Cell, True)
                    grid.CommitEdit(DataGridEditingUnit.Row, True)
                    Dim vm = TryCast(Me.DataContext, ReceiptEntryViewModel)
                    ' RemoveRowCommand is given no parameter, so the view model decides which row
                    ' it removes. CanExecute is checked first.
                    If vm IsNot Nothing AndAlso vm.RemoveRowCommand.CanExecute(Nothing) Then vm.RemoveRowCommand.Execute(Nothing)
                End If
                ' Returns in both cases, so Delete never reaches the arrow-key branch below.
                Return
            End If
            ' Enter commits only the cell and then moves right. It wraps to the next row, or
            ' appends a new row at the end. Marking it handled stops the grid's default move down.
            If e.Key = Key.Enter Then
                e.Handled = True
                grid.CommitEdit(DataGridEditingUnit.Cell, True)
                NavigateToNextEditableCell(grid)
                Return
            End If
            ' Arrow keys move between cells unless the focused control still needs them. An open
            ' combo drop-down keeps all four arrows for its list. A TextBox keeps Left and Right
            ' while the caret can still move inside its text. Example: in "42" with the caret at
            ' 1, Left moves the caret; with the caret at 0, Left goes to the previous editable
            ' cell.
            If e.Key = Key.Left OrElse e.Key = Key.Right OrElse e.Key = Key.Up OrElse e.Key = Key.Down Then
                Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
                If focusedElement IsNot Nothing Then
                    Dim combo = FindVisualParent(Of ComboBox)(focusedElement)
                    If combo IsNot Nothing AndAlso combo.IsDropDownOpen Then Return
                    Dim tb = TryCast(focusedElement, TextBox)
                    If tb IsNot Nothing Then
                        If (e.Key = Key.Left AndAlso tb.CaretIndex > 0) OrElse
                           (e.Key = Key.Right AndAlso tb.CaretIndex < tb.Text.Length) Then
                            Return
                        End If
                    End If
                End If
                ' Up and Down inside a TextBox always navigate, because the caret check above
                ' covers only Left and Right.
                e.Handled = True
                grid.CommitEdit(DataGridEditingUnit.Cell, True)
                Select Case e.Key
                    Case Key.Left
                        NavigateToPreviousEditableCell(grid)
                    Case Key.Right
                        NavigateToNextEditableCell(grid)
                    Case Key.Up
                        NavigateToVerticalCell(grid, -1)
                    Case Key.Down
                        NavigateToVerticalCell(grid, 1)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' The single rule for whether navigation may stop on a cell, used by every horizontal move and
    ''' by MoveFocusToDataGrid. Hidden or read-only columns are never targets. For
    ''' ReceiptSummaryRowViewModel rows, columns are matched by header text, so changing a header in
    ''' XAML changes navigation. Items of any other type pass with only the column checks.
    ''' </summary>
    Private Function IsCellEditable(rowItem As Object, column As DataGridColumn) As Boolean
        If column Is Nothing OrElse column.IsReadOnly OrElse column.Visibility <> Visibility.Visible Then
            Return False
        End If
        Dim row = TryCast(rowItem, ReceiptSummaryRowViewModel)
        If row IsNot Nothing Then
            Dim header As String = column.Header?.ToString()
            ' These headers are skipped on every row, even where the column itself is not marked
            ' read-only.
            If header = "Sl" OrElse header = "Category" OrElse header = "Ntwt" OrElse
               header = "Pure" OrElse header = "MtlCost" Then Return False
            Dim vm = TryCast(Me.DataContext, ReceiptEntryViewModel)
            ' In special-grid mode, only the weight column for the active category, plus Rate and
            ' Total Amount, can be reached. The category flags are tested in order, so if several
            ' are set the first one wins. If none is set, no header is excluded at this step.
            ' Example: in loose-diamond mode, "Grwt" returns False, while "Dwt" goes on to the
            ' per-row checks below.
            If vm IsNot Nothing AndAlso vm.IsSpecialGridCategory Then
                Dim isLooseDiamond As Boolean = vm.IsLooseDiamondCategory
                Dim isLooseStones As Boolean = vm.IsLooseStonesCategory
                Dim isCopperOrAlloy As Boolean = vm.IsCopperOrAlloyCategory
                If isLooseDiamond Then
                    ' The empty Then branch lets allowed headers fall through to the per-row
                    ' read-only checks. Contains also matches longer headers that include the
                    ' text.
                    If header = "Dwt" OrElse (header IsNot Nothing AndAlso header.Contains("Dwt")) OrElse
                       header = "Rate" OrElse header = "Total Amount" Then
                    Else
                        Return False
                    End If
                ElseIf isLooseStones Then
                    If header = "Stwt" OrElse (header IsNot Nothing AndAlso header.Contains("Stwt")) OrElse
                       header = "Rate" OrElse header = "Total Amount" Then
                    Else
                        Return False
                    End If
                ElseIf isCopperOrAlloy Then
                    If header <> "Grwt" AndAlso Not (header IsNot Nothing AndAlso header.Contains("Grwt")) _
                       AndAlso header <> "Rate" AndAlso header <> "Total Amount" Then
                        Return False
                    End If
                End If
            End If
            ' Per-row flags can lock individual weight or rate cells, so the same column may be a
            ' target on one row and skipped on the next.
            If header = "Stwt" OrElse (header IsNot Nothing AndAlso header.Contains("Stwt")) Then
                If row.IsStwtReadOnly Then Return False
            End If
            If header = "Dwt" OrElse (header IsNot Nothing AndAlso header.Contains("Dwt")) Then
                If row.IsDwtReadOnly Then Return False
            End If
            If header = "Rate" AndAlso row.IsRateReadOnly Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Searches right from the current column in the current row. If nothing there is editable, it
    ''' moves to the first editable cell of the next row. Past the last row, it asks the view model
    ''' to add a row and edits that row's first editable cell. The current row comes from
    ''' SelectedItem, not CurrentCell.Item.
    ''' </summary>
    Private Sub NavigateToNextEditableCell(grid As DataGrid)
        Dim currentCell = grid.CurrentCell
        If currentCell.Column Is Nothing Then Return
        Dim currentItem = grid.SelectedItem
        If currentItem Is Nothing Then Return
        ' Example: with the current column at index 3 in a ten-column grid, the search starts at 4
        ' and stops at the first editable column up to index 9.
        Dim colIdx = grid.Columns.IndexOf(currentCell.Column) + 1
        Dim targetColumn As DataGridColumn = Nothing
        While colIdx < grid.Columns.Count
            Dim col = grid.Columns(colIdx)
            If IsCellEditable(currentItem, col) Then
                targetColumn = col
                Exit While
            End If
            colIdx += 1
        End While
        If targetColumn IsNot Nothing Then
            Dim newColIdx = grid.Columns.IndexOf(targetColumn)
            ' CurrentCell is set before the queued FocusAndEditCell runs, because its BeginEdit
            ' works on CurrentCell.
            grid.CurrentCell = New DataGridCellInfo(currentItem, targetColumn)
            Dim rowIdx = grid.Items.IndexOf(currentItem)
            FocusAndEditCell(grid, rowIdx, newColIdx)
            Return
        End If
        ' If the next row exists but has no editable column, the method returns and focus stays
        ' where it was.
        Dim nextRowIdx = grid.Items.IndexOf(grid.SelectedItem) + 1
        If nextRowIdx < grid.Items.Count Then
            Dim nextItem = grid.Items(nextRowIdx)
            Dim firstEditCol As DataGridColumn = Nothing
            For Each col In grid.Columns
                If IsCellEditable(nextItem, col) Then firstEditCol = col : Exit For
            Next
            If firstEditCol IsNot Nothing Then
                grid.SelectedIndex = nextRowIdx
                Dim newColIdx = grid.Columns.IndexOf(firstEditCol)
                grid.CurrentCell = New DataGridCellInfo(nextItem, firstEditCol)
                FocusAndEditCell(grid, nextRowIdx, newColIdx)
                Return
            End If
        Else
            Dim vm = TryCast(Me.DataContext, ReceiptEntryViewModel)
            If vm IsNot Nothing Then
                vm.AddRowCommand.Execute(Nothing)
                ' Reached only from the last row. On the next Input pass, the last item is taken
                ' as the new row, so this relies on AddRowCommand appending the row and on the
                ' grid's Items being updated by then.
                Dispatcher.BeginInvoke(CType(Sub()
                                                 Dim newRowIdx = grid.Items.Count - 1
                                                 If newRowIdx >= 0 Then
                                                     grid.SelectedIndex = newRowIdx
                                                     Dim newItem = grid.Items(newRowIdx)
                                                     For Each col In grid.Columns
                                                         If IsCellEditable(newItem, col) Then
                                                             Dim newColIdx = grid.Columns.IndexOf(col)
                                                             grid.CurrentCell = New DataGridCellInfo(newItem, col)
                                                             FocusAndEditCell(grid, newRowIdx, newColIdx)
                                                             Return
                                                         End If
                                                     Next
                                                 End If
                                             End Sub, Action), System.Windows.Threading.DispatcherPriority.Input)
            Else
                ' With no view model, no row can be added, so the pending row edit is committed
                ' and focus stays on the current cell.
                grid.CommitEdit(DataGridEditingUnit.Row, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of NavigateToNextEditableCell, moving left. At the start of a row it wraps to the
    ''' last editable cell of the previous row. On the first row it stops and adds nothing.
    ''' </summary>
    Private Sub NavigateToPreviousEditableCell(grid As DataGrid)
        Dim currentCell = grid.CurrentCell
        If currentCell.Column Is Nothing Then Return
        Dim currentItem = grid.SelectedItem
        If currentItem Is Nothing Then Return
        Dim colIdx = grid.Columns.IndexOf(currentCell.Column) - 1
        Dim targetColumn As DataGridColumn = Nothing
        While colIdx >= 0
            Dim col = grid.Columns(colIdx)
            If IsCellEditable(currentItem, col) Then
                targetColumn = col
                Exit While
            End If
            colIdx -= 1
        End While
        If targetColumn IsNot Nothing Then
            Dim newColIdx = grid.Columns.IndexOf(targetColumn)
            grid.CurrentCell = New DataGridCellInfo(currentItem, targetColumn)
            Dim rowIdx = grid.Items.IndexOf(currentItem)
            FocusAndEditCell(grid, rowIdx, newColIdx)
            Return
        End If
        Dim prevRowIdx = grid.Items.IndexOf(grid.SelectedItem) - 1
        If prevRowIdx >= 0 Then
            Dim prevItem = grid.Items(prevRowIdx)
            Dim lastEditCol As DataGridColumn = Nothing
            ' Scans from the rightmost column down, so the last editable column of the previous
            ' row is chosen.
            For i = grid.Columns.Count - 1 To 0 Step -1
                Dim col = grid.Columns(i)
                If IsCellEditable(prevItem, col) Then lastEditCol = col : Exit For
            Next
            If lastEditCol IsNot Nothing Then
                grid.SelectedIndex = prevRowIdx
                Dim newColIdx = grid.Columns.IndexOf(lastEditCol)
                grid.CurrentCell = New DataGridCellInfo(prevItem, lastEditCol)
                FocusAndEditCell(grid, prevRowIdx, newColIdx)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves up (direction -1) or down (+1) in the same column without consulting IsCellEditable,
    ''' so it can land on a cell that horizontal navigation would skip. Outside the row range it
    ''' does nothing, so Down on the last row adds no row, unlike Enter.
    ''' </summary>
    Private Sub NavigateToVerticalCell(grid As DataGrid, direction As Integer)
        Dim currentCell = grid.CurrentCell
        If currentCell.Column Is Nothing Then Return
        Dim targetRowIdx = grid.Items.IndexOf(grid.SelectedItem) + direction
        If targetRowIdx >= 0 AndAlso targetRowIdx < grid.Items.Count Then
            grid.SelectedIndex = targetRowIdx
            Dim targetItem = grid.Items(targetRowIdx)
            Dim targetColumn = currentCell.Column
            Dim colIdx = grid.Columns.IndexOf(targetColumn)
            grid.CurrentCell = New DataGridCellInfo(targetItem, targetColumn)
            FocusAndEditCell(grid, targetRowIdx, colIdx)
        End If
    End Sub

    ''' <summary>
    ''' Starts editing the first editable cell of row 0. Grid focus, selection and CurrentCell are
    ''' set now. Finding the cell container waits for Background priority, and focusing the editor
    ''' waits one more Input pass after BeginEdit. An empty grid, or a first row with no editable
    ''' column, is left alone, and exceptions are discarded.
    ''' </summary>
    Private Sub MoveFocusToDataGrid(grid As DataGrid)
        If grid Is Nothing OrElse grid.Items.Count = 0 Then Return
        Try
            Dim firstItem = grid.Items(0)
            Dim firstColumn As DataGridColumn = Nothing
            For Each col In grid.Columns
                If IsCellEditable(firstItem, col) Then firstColumn = col : Exit For
            Next
            If firstColumn IsNot Nothing Then
                grid.Focus()
                grid.SelectedIndex = 0
                Dim colIdx = grid.Columns.IndexOf(firstColumn)
                grid.CurrentCell = New DataGridCellInfo(firstItem, firstColumn)
                Dispatcher.BeginInvoke(CType(Sub()
                                                 ' Checked again because items or columns can change
                                                 ' between queuing the work and running it.
                                                 If grid IsNot Nothing AndAlso grid.Items.Count > 0 AndAlso colIdx >= 0 AndAlso colIdx < grid.Columns.Count Then
                                                     Dim cell = GetCell(grid, 0, colIdx)
                                                     If cell IsNot Nothing Then
                                                         cell.Focus()
                                                         ' BeginEdit returns False when editing cannot start;
                                                         ' in that case the editor search is skipped and
                                                         ' focus stays on the cell.
                                                         If grid.BeginEdit() Then
                                                             Dispatcher.BeginInvoke(CType(Sub()
                                                                                              If cell IsNot Nothing Then
                                                                                                  Dim tb = FindVisualChild(Of TextBox)(cell)
                                                                                                  If tb IsNot Nothing Then
                                                                                                      tb.Focus()
                                                                                                      tb.SelectAll()
                                                                                                  Else
                                                                                                      Dim cb = FindVisualChild(Of ComboBox)(cell)
                                                                                                      If cb IsNot Nothing Then cb.Focus()
                                                                                                  End If
                                                                                              End If
                                                                                          End Sub, Action), System.Windows.Threading.DispatcherPriority.Input)
                                                         End If
                                                     End If
                                                 End If
                                             End Sub, Action), System.Windows.Threading.DispatcherPriority.Background)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The two-stage focus used by all navigation. The Background pass lets the grid apply the new
    ''' selection and layout so GetCell can find the containers. After BeginEdit succeeds, an Input
    ''' pass focuses the generated TextBox and selects its text, or focuses the ComboBox. Callers
    ''' set CurrentCell to the same cell first, because BeginEdit edits CurrentCell.
    ''' </summary>
    Private Sub FocusAndEditCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer)
        Dispatcher.BeginInvoke(CType(Sub()
                                         Dim cell = GetCell(grid, rowIdx, colIdx)
                                         If cell IsNot Nothing Then
                                             cell.Focus()
                                             If grid.BeginEdit() Then
                                                 Dispatcher.BeginInvoke(CType(Sub()
                                                                                  Dim tb = FindVisualChild(Of TextBox)(cell)
                                                                                  If tb IsNot Nothing Then
                                                                                      tb.Focus()
                                                                                      tb.SelectAll()
                                                                                  Else
                                                                                      Dim cb = FindVisualChild(Of ComboBox)(cell)
                                                                                      If cb IsNot Nothing Then cb.Focus()
                                                                                  End If
                                                                          End Sub, Action), System.Windows.Threading.DispatcherPriority.Input)
                                             End If
                                         End If
                                     End Sub, Action), System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Returns the realized DataGridCell, or Nothing. A row or cell may have no container yet when
    ''' it is virtualized or scrolled out of view. For each missing level, the method forces layout,
    ''' scrolls the item into view and tries once more. Out-of-range indexes and exceptions both
    ''' return Nothing.
    ''' </summary>
    Private Function GetCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer) As DataGridCell
        If grid Is Nothing OrElse rowIdx < 0 OrElse rowIdx >= grid.Items.Count _
           OrElse colIdx < 0 OrElse colIdx >= grid.Columns.Count Then
            Return Nothing
        End If
        Try
            Dim row = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
            If row Is Nothing Then
                grid.UpdateLayout()
                ' Item count is checked again because UpdateLayout can change the item source's
                ' view before ScrollIntoView runs.
                If rowIdx < grid.Items.Count Then
                    grid.ScrollIntoView(grid.Items(rowIdx))
                Else
                    Return Nothing
                End If
                row = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
            End If
            If row IsNot Nothing Then
                Dim presenter = FindVisualChild(Of DataGridCellsPresenter)(row)
                ' A newly created row may not have applied its template yet, so its layout is
                ' forced before a second search for the cells presenter.
                If presenter Is Nothing Then
                    row.UpdateLayout()
                    presenter = FindVisualChild(Of DataGridCellsPresenter)(row)
                End If
                If presenter IsNot Nothing Then
                    ' The presenter indexes cells by column position, matching the order of
                    ' grid.Columns.
                    Dim cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                    If cell Is Nothing Then
                        If colIdx < grid.Columns.Count Then
                            ' Scrolling horizontally to the column makes it realize the cell
                            ' container when column virtualization has skipped it.
                            grid.ScrollIntoView(row.Item, grid.Columns(colIdx))
                        End If
                        grid.UpdateLayout()
                        cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                    End If
                    Return cell
                End If
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first, pre-order search that returns the first descendant of type T; the parent itself
    ''' is not tested. When a cell holds several TextBoxes, the first one in tree order wins.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing
        For i = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim typedChild = TryCast(child, T)
            If typedChild IsNot Nothing Then Return typedChild
            Dim result = FindVisualChild(Of T)(child)
            If result IsNot Nothing Then Return result
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks visual parents only, starting with the element's parent; the element itself is never
    ''' returned. Popup content has its own visual root, so elements inside a drop-down do not reach
    ''' the controls that own them.
    ''' </summary>
    Private Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
        If child Is Nothing Then Return Nothing
        Dim parent = VisualTreeHelper.GetParent(child)
        While parent IsNot Nothing
            Dim typedParent = TryCast(parent, T)
            If typedParent IsNot Nothing Then Return typedParent
            parent = VisualTreeHelper.GetParent(parent)
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Enter moves through the header controls. Enter is left alone on a button, inside an open
    ''' combo box or date picker drop-down, on a combo box item, or while a Searchbox popup is open,
    ''' so those controls can act on it.
    ''' </summary>
    Private Sub HeaderDetails_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim originalSource = TryCast(e.OriginalSource, DependencyObject)
            If originalSource IsNot Nothing Then
                If TypeOf originalSource Is Button OrElse FindVisualParent(Of Button)(originalSource) IsNot Nothing Then
                    Return
                End If
                Dim combo = FindVisualParent(Of ComboBox)(originalSource)
                If combo IsNot Nothing AndAlso combo.IsDropDownOpen Then
                    Return
                End If
                If TypeOf originalSource Is ComboBoxItem OrElse FindVisualParent(Of ComboBoxItem)(originalSource) IsNot Nothing Then
                    Return
                End If
                ' A DatePicker's calendar sits in a popup, so only the open state of an ancestor
                ' DatePicker can be checked here.
                Dim datePicker = FindVisualParent(Of DatePicker)(originalSource)
                If datePicker IsNot Nothing AndAlso datePicker.IsDropDownOpen Then
                    Return
                End If
                ' The Searchbox's results popup is found by searching below the Searchbox, because
                ' the key source may be its text part rather than the popup.
                Dim searchbox = FindVisualParent(Of Searchbox)(originalSource)
                If searchbox IsNot Nothing Then
                    Dim popup = FindVisualChild(Of Popup)(searchbox)
                    If popup IsNot Nothing AndAlso popup.IsOpen Then
                        Return
                    End If
                End If
            End If
            ' Order in which Enter moves focus. The matched index chooses the next control, and
            ' Enter on the last entry moves into the summary grid. A new header control must be
            ' inserted here in its place.
            Dim orderedControls As UIElement() = {
                dpTransactionDate,
                dpDcDate,
                cmbReceiptType,
                cmbDeliveryChallanNo,
                searchSupplier,
                cmbCategory,
                txtReceiptVoucherNo
            }
            Dim currentIndex As Integer = -1
            If originalSource IsNot Nothing Then
                For i = 0 To orderedControls.Length - 1
                    Dim ctl = orderedControls(i)
                    ' The Enter source is usually an inner part of a composite control, such as
                    ' the text box inside a date picker, so ancestry is checked as well as
                    ' identity.
                    If ctl IsNot Nothing AndAlso (ctl Is originalSource OrElse IsVisualAncestorOf(ctl, originalSource)) Then
                        currentIndex = i
                        Exit For
                    End If
                Next
            End If
            ' Keys from controls not in the list are not handled and keep their default behaviour.
            If currentIndex >= 0 Then
                e.Handled = True
                Dim currentCtl = orderedControls(currentIndex)
                If TypeOf currentCtl Is FormTextBox Then
                    Dim ftb = CType(currentCtl, FormTextBox)
                    ftb.UpdateBinding()
                End If
                If currentIndex < orderedControls.Length - 1 Then
                    Dim nextCtl = orderedControls(currentIndex + 1)
                    ' Queued at Input priority so the move happens after the current key event has
                    ' finished routing.
                    Dispatcher.BeginInvoke(CType(Sub() FocusControl(nextCtl), Action), System.Windows.Threading.DispatcherPriority.Input)
                Else
                    Dispatcher.BeginInvoke(CType(Sub() MoveFocusToSummaryGridUnit(), Action), System.Windows.Threading.DispatcherPriority.Input)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Composite form controls are focused, and then their inner TextBox, DatePicker or ComboBox is
    ''' focused, so keyboard focus ends on the part that accepts input. Text parts get SelectAll so
    ''' typing replaces the current value. Nothing is ignored.
    ''' </summary>
    Private Sub FocusControl(ctrl As UIElement)
        If ctrl Is Nothing Then Return
        If TypeOf ctrl Is FormTextBox Then
            Dim ftb As FormTextBox = CType(ctrl, FormTextBox)
            ftb.Focus()
            Dim tb = FindVisualChild(Of TextBox)(ftb)
            If tb IsNot Nothing Then
                tb.Focus()
                tb.SelectAll()
            End If
        ElseIf TypeOf ctrl Is FormDatePicker Then
            Dim fdp As FormDatePicker = CType(ctrl, FormDatePicker)
            fdp.Focus()
            Dim dp = FindVisualChild(Of DatePicker)(fdp)
            If dp IsNot Nothing Then
                dp.Focus()
                ' The text part inside the DatePicker holds the typed date; selecting it lets a
                ' new date be typed over the old one.
                Dim tb = FindVisualChild(Of TextBox)(dp)
                If tb IsNot Nothing Then
                    tb.Focus()
                    tb.SelectAll()
                End If
            End If
        ElseIf TypeOf ctrl Is Searchbox Then
            Dim sb As Searchbox = CType(ctrl, Searchbox)
            sb.Focus()
            Dim tb = FindVisualChild(Of TextBox)(sb)
            If tb IsNot Nothing Then
                tb.Focus()
                tb.SelectAll()
            End If
        ElseIf TypeOf ctrl Is FormComboBox Then
            Dim fcb As FormComboBox = CType(ctrl, FormComboBox)
            fcb.Focus()
            Dim cb = FindVisualChild(Of ComboBox)(fcb)
            If cb IsNot Nothing Then
                cb.Focus()
            End If
        ElseIf TypeOf ctrl Is ComboBox Then
            CType(ctrl, ComboBox).Focus()
        ElseIf TypeOf ctrl Is Button Then
            CType(ctrl, Button).Focus()
        Else
            ctrl.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Unlike FindVisualParent, this includes the starting element, so it returns True when child
    ''' is parent.
    ''' </summary>
    Private Function IsVisualAncestorOf(parent As DependencyObject, child As DependencyObject) As Boolean
        If parent Is Nothing OrElse child Is Nothing Then Return False
        Dim current = child
        While current IsNot Nothing
            If current Is parent Then Return True
            current = VisualTreeHelper.GetParent(current)
        End While
        Return False
    End Function

    ''' <summary>
    ''' Makes sure there is a row to edit: if the view model has no summary rows, one is added
    ''' before MoveFocusToDataGrid looks for the first item.
    ''' </summary>
    Private Sub MoveFocusToSummaryGridUnit()
        If SummaryGrid IsNot Nothing Then
            Dim vm = TryCast(Me.DataContext, ReceiptEntryViewModel)
            If vm IsNot Nothing Then
                If vm.SummaryRows Is Nothing OrElse vm.SummaryRows.Count = 0 Then
                    vm.AddSummaryRow()
                End If
            End If
            MoveFocusToDataGrid(SummaryGrid)
        End If
    End Sub

    ''' <summary>
    ''' Moves the PropertyChanged subscription from the old view model to the new one, so only the
    ''' current view model can change column visibility. Visibility is applied at once for the new
    ''' view model.
    ''' </summary>
    Private Sub ReceiptEntryView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim oldVm = TryCast(e.OldValue, ReceiptEntryViewModel)
        If oldVm IsNot Nothing Then RemoveHandler oldVm.PropertyChanged, AddressOf OnViewModelPropertyChanged
        Dim newVm = TryCast(e.NewValue, ReceiptEntryViewModel)
        If newVm IsNot Nothing Then
            AddHandler newVm.PropertyChanged, AddressOf OnViewModelPropertyChanged
            UpdateColumnVisibility()
        End If
    End Sub

    ''' <summary>
    ''' Only these four properties affect the column layout; changes to any other property are
    ''' ignored here.
    ''' </summary>
    Private Sub OnViewModelPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = NameOf(ReceiptEntryViewModel.IsDiamondVisible) OrElse
           e.PropertyName = NameOf(ReceiptEntryViewModel.IsAlloyVisible) OrElse
           e.PropertyName = NameOf(ReceiptEntryViewModel.IsSpecialGridCategory) OrElse
           e.PropertyName = NameOf(ReceiptEntryViewModel.BillCategory) Then
            UpdateColumnVisibility()
        End If
    End Sub

    ''' <summary>
    ''' Sets the visibility of each summary column and its totals counterpart. In special-grid mode
    ''' it shows the one weight column chosen by category, plus Rate and Total Amount; the totals
    ''' Rate column stays hidden. In normal mode it shows the standard columns and switches the
    ''' Dwt/Dchg and Adwt/Achg groups by IsDiamondVisible and IsAlloyVisible. It reads the same
    ''' category flags as IsCellEditable, so what is visible and what navigation can reach stay in
    ''' step.
    ''' </summary>
    Private Sub UpdateColumnVisibility()
        Dim vm = TryCast(Me.DataContext, ReceiptEntryViewModel)
        ' If any of these elements is Nothing, as when the XAML has not loaded yet, nothing is
        ' changed.
        If vm Is Nothing OrElse colUnit Is Nothing OrElse SummaryGrid Is Nothing OrElse TotalsGrid Is Nothing Then Return
        If vm.IsSpecialGridCategory Then
            Dim isLooseDiamond As Boolean = vm.IsLooseDiamondCategory
            Dim isLooseStones As Boolean = vm.IsLooseStonesCategory
            Dim isCopperOrAlloy As Boolean = vm.IsCopperOrAlloyCategory
            colUnit.Visibility = Visibility.Collapsed
            colGrwt.Visibility = If(isCopperOrAlloy, Visibility.Visible, Visibility.Collapsed)
            colStwt.Visibility = If(isLooseStones, Visibility.Visible, Visibility.Collapsed)
            colDwt.Visibility = If(isLooseDiamond, Visibility.Visible, Visibility.Collapsed)
            colAdwt.Visibility = Visibility.Collapsed
            colNtwt.Visibility = Visibility.Collapsed
            colPurity.Visibility = Visibility.Collapsed
            colTouch.Visibility = Visibility.Collapsed
            colPure.Visibility = Visibility.Collapsed
            colRate.Visibility = Visibility.Visible
            colSchg.Visibility = Visibility.Collapsed
            colDchg.Visibility = Visibility.Collapsed
            colAchg.Visibility = Visibility.Collapsed
            colMchg.Visibility = Visibility.Collapsed
            colMtlCost.Visibility = Visibility.Collapsed
            colTotalAmount.Visibility = Visibility.Visible
            colTotalUnit.Visibility = Visibility.Collapsed
            colTotalGrwt.Visibility = If(isCopperOrAlloy, Visibility.Visible, Visibility.Collapsed)
            colTotalStwt.Visibility = If(isLooseStones, Visibility.Visible, Visibility.Collapsed)
            colTotalDwt.Visibility = If(isLooseDiamond, Visibility.Visible, Visibility.Collapsed)
            colTotalAdwt.Visibility = Visibility.Collapsed
            colTotalNtwt.Visibility = Visibility.Collapsed
            colTotalPurity.Visibility = Visibility.Collapsed
            colTotalTouch.Visibility = Visibility.Collapsed
            colTotalPure.Visibility = Visibility.Collapsed
            colTotalRate.Visibility = Visibility.Collapsed
            colTotalSchg.Visibility = Visibility.Collapsed
            colTotalDchg.Visibility = Visibility.Collapsed
            colTotalAchg.Visibility = Visibility.Collapsed
            colTotalMchg.Visibility = Visibility.Collapsed
            colTotalMtlCost.Visibility = Visibility.Collapsed
        Else
            ' Every column that special-grid mode touches gets a value in this branch too, so
            ' switching modes restores them. The Dwt and Adwt groups are set below.
            colUnit.Visibility = Visibility.Visible
            colGrwt.Visibility = Visibility.Visible
            colStwt.Visibility = Visibility.Visible
            colNtwt.Visibility = Visibility.Visible
            colPurity.Visibility = Visibility.Visible
            colTouch.Visibility = Visibility.Visible
            colPure.Visibility = Visibility.Visible
            colRate.Visibility = Visibility.Visible
            colSchg.Visibility = Visibility.Visible
            colMchg.Visibility = Visibility.Visible
            colMtlCost.Visibility = Visibility.Visible
            colTotalAmount.Visibility = Visibility.Visible
            colTotalUnit.Visibility = Visibility.Visible
            colTotalGrwt.Visibility = Visibility.Visible
            colTotalStwt.Visibility = Visibility.Visible
            colTotalNtwt.Visibility = Visibility.Visible
            colTotalPurity.Visibility = Visibility.Visible
            colTotalTouch.Visibility = Visibility.Visible
            colTotalPure.Visibility = Visibility.Visible
            colTotalRate.Visibility = Visibility.Visible
            colTotalSchg.Visibility = Visibility.Visible
            colTotalMchg.Visibility = Visibility.Visible
            colTotalMtlCost.Visibility = Visibility.Visible
            ' One flag controls the summary and totals columns of the same group together, so a
            ' group's columns are shown or hidden in both grids at once.
            Dim dwtVis As Visibility = If(vm.IsDiamondVisible, Visibility.Visible, Visibility.Collapsed)
            colDwt.Visibility = dwtVis
            colDchg.Visibility = dwtVis
            colTotalDwt.Visibility = dwtVis
            colTotalDchg.Visibility = dwtVis
            Dim adwtVis As Visibility = If(vm.IsAlloyVisible, Visibility.Visible, Visibility.Collapsed)
            colAdwt.Visibility = adwtVis
            colAchg.Visibility = adwtVis
            colTotalAdwt.Visibility = adwtVis
            colTotalAchg.Visibility = adwtVis
        End If
        ' Resynced at once because hidden columns must shrink their totals counterparts to width
        ' 0.
        SyncTotalsColumnWidths()
    End Sub
#End Region

#Region "Layout Synchronization"
    ''' <summary>
    ''' LayoutUpdated fires after layout passes anywhere in the window, so this sync runs often. The
    ''' 0.5 tolerance in SyncTotalsColumnWidths avoids rewriting widths that have not really
    ''' changed.
    ''' </summary>
    Private Sub SummaryGrid_LayoutUpdated(sender As Object, e As EventArgs) Handles SummaryGrid.LayoutUpdated
        SyncTotalsColumnWidths()
    End Sub

    ''' <summary>
    ''' Pairs summary columns with totals-grid column definitions by position, so the totals grid
    ''' must declare its columns in the same order; any extra entries on either side are ignored.
    ''' Example: a column 120.3 wide against a definition of 120.0 differs by 0.3 and is left alone;
    ''' at 121.0, the definition is set to 121.0.
    ''' </summary>
    Private Sub SyncTotalsColumnWidths()
        If SummaryGrid Is Nothing OrElse TotalsGrid Is Nothing Then Return
        For i As Integer = 0 To Math.Min(SummaryGrid.Columns.Count, TotalsGrid.ColumnDefinitions.Count) - 1
            Dim dgCol = SummaryGrid.Columns(i)
            Dim totalsColDef = TotalsGrid.ColumnDefinitions(i)
            Dim actualWidth As Double = 0
            ' A hidden column keeps width 0 in the totals grid, so the remaining totals stay under
            ' their summary columns.
            If dgCol.Visibility = Visibility.Visible Then
                actualWidth = dgCol.ActualWidth
            End If
            If Math.Abs(totalsColDef.Width.Value - actualWidth) > 0.5 Then
                totalsColDef.Width = New GridLength(actualWidth)
            End If
        Next
    End Sub
#End Region

End Class

' Hosts a grid of advance rows bound through the DataContext to a Retail_MasterViewModel and makes
' it behave like a keyboard-driven entry sheet. Typing or Enter on a selected cell starts editing.
' Enter, Tab and the arrow keys commit the edit and move to another visible, editable cell, and
' moving past the last such cell of the last row appends a new row. Each time the control becomes
' visible, it makes sure at least one row exists and opens column index 1 of the first row for
' editing; when it is hidden or unloaded, it cancels the row edit and closes any open combo box
' dropdowns. Focus and edit steps are queued on the dispatcher so they run after the grid has
' built its row and cell containers, and each queued step checks visibility again.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

Public Class Retail_Advance
    Inherits System.Windows.Controls.UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Loaded and IsVisibleChanged run the same branch. A control can be loaded while hidden and
    ''' shown later without another Loaded event, so handling both covers either order. Repeat calls
    ''' are harmless because a row is added only when the collection is empty.
    ''' </summary>
    Private Sub Retail_Advance_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Me.IsVisible Then
            EnsureDefaultRowAndFocus()
        Else
            If AdvanceGrid IsNot Nothing Then
                ' Discards any uncommitted row edit so no cell stays in edit mode while hidden,
                ' then closes dropdown popups that could otherwise stay open over other screens.
                AdvanceGrid.CancelEdit(DataGridEditingUnit.Row)
                CloseAllComboBoxDropdowns(AdvanceGrid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fires on every show and hide, so the default row and the initial focus are applied again
    ''' each time the screen is revisited.
    ''' </summary>
    Private Sub UserControl_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If Me.IsVisible Then
            EnsureDefaultRowAndFocus()
        Else
            If AdvanceGrid IsNot Nothing Then
                AdvanceGrid.CancelEdit(DataGridEditingUnit.Row)
                CloseAllComboBoxDropdowns(AdvanceGrid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only cleans up; unlike the two handlers above, it never adds a row or moves focus.
    ''' </summary>
    Private Sub Retail_Advance_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If AdvanceGrid IsNot Nothing Then
            AdvanceGrid.CancelEdit(DataGridEditingUnit.Row)
            CloseAllComboBoxDropdowns(AdvanceGrid)
        End If
    End Sub

    ''' <summary>
    ''' Adds a first row only when the bound view model has none. If the DataContext is not a
    ''' Retail_MasterViewModel, it still tries to focus whatever rows the grid already shows.
    ''' </summary>
    Private Sub EnsureDefaultRowAndFocus()
        If Not Me.IsVisible Then Return

        Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)

        If vm IsNot Nothing AndAlso vm.AdvanceRows.Count = 0 Then
            vm.AddAdvRow()
        End If

        FocusOrdNoCell()
    End Sub

    ''' <summary>
    ''' Queued at Loaded priority so a row that was just added has a generated container before
    ''' selection and focus are applied. Inside the queued step it checks visibility and the empty
    ''' row list again, because either may have changed before the step runs.
    ''' </summary>
    Private Sub FocusOrdNoCell()
        If Not Me.IsVisible Then Return
        Me.Dispatcher.BeginInvoke(CType(Sub()
                                            If Not Me.IsVisible Then Return
                                            Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
                                            If vm IsNot Nothing AndAlso vm.AdvanceRows.Count = 0 Then vm.AddAdvRow()
                                            If AdvanceGrid IsNot Nothing AndAlso AdvanceGrid.Items.Count > 0 Then
                                                Dim firstItem = AdvanceGrid.Items(0)
                                                ' Column index 1 is the entry point here and in row
                                                ' wrapping during navigation, so the grid must have
                                                ' at least two columns.
                                                Dim firstColumn = AdvanceGrid.Columns(1)
                                                AdvanceGrid.SelectedIndex = 0
                                                AdvanceGrid.CurrentCell = New DataGridCellInfo(firstItem, firstColumn)

                                                FocusAndEditCell(AdvanceGrid, 0, 1)
                                            End If
                                        End Sub, Action), System.Windows.Threading.DispatcherPriority.Loaded)
    End Sub

    ''' <summary>
    ''' Same effect as CloseScreen_Click: the view model closes the current transaction screen;
    ''' nothing happens without a Retail_MasterViewModel DataContext.
    ''' </summary>
    Private Sub BackToMainMenu_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
        If vm IsNot Nothing Then
            vm.CloseCurrentTransactionScreen()
        End If
    End Sub

    Private Sub CloseScreen_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
        If vm IsNot Nothing Then
            vm.CloseCurrentTransactionScreen()
        End If
    End Sub

    ''' <summary>
    ''' Lets a single click start editing a cell instead of first selecting it. Clicks inside
    ''' buttons, combo toggle buttons or popups return early so those controls keep their normal
    ''' behaviour.
    ''' </summary>
    Private Sub AdvanceGrid_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Use OriginalSource for accurate click detection
        Dim clickedElement = TryCast(e.OriginalSource, System.Windows.DependencyObject)
        If clickedElement Is Nothing Then Return

        ' Check if clicking on a Button (like X delete button) or its children - if so, don't interfere
        Dim clickedButton = FindVisualParent(Of System.Windows.Controls.Button)(clickedElement)
        If clickedButton IsNot Nothing Then
            Return ' Let button handle the click (X delete button)
        End If

        ' Check if clicking on a ToggleButton (ComboBox toggle) - if so, don't interfere
        Dim toggleButton = FindVisualParent(Of System.Windows.Controls.Primitives.ToggleButton)(clickedElement)
        If toggleButton IsNot Nothing Then
            Return ' Let ComboBox handle the toggle button click
        End If

        ' Check if clicking on a Popup (ComboBox dropdown) - if so, don't interfere
        Dim popup = FindVisualParent(Of System.Windows.Controls.Primitives.Popup)(clickedElement)
        If popup IsNot Nothing Then
            Return ' Let ComboBox handle the dropdown selection
        End If

        ' Find the clicked cell
        Dim clickedCell = FindVisualParent(Of DataGridCell)(clickedElement)
        ' Clicks outside any cell, for example on headers or empty space, go through to the grid
        ' unchanged.
        If clickedCell Is Nothing Then Return

        ' Only handle if cell is not editing
        If clickedCell.IsEditing OrElse clickedCell.IsReadOnly Then Return
        Dim clickedRow = FindVisualParent(Of DataGridRow)(clickedCell)
        If clickedRow Is Nothing Then Return
        ' Row and current cell are set before BeginEdit, because BeginEdit acts on the grid's
        ' current cell.
        Dim rowIndex = AdvanceGrid.ItemContainerGenerator.IndexFromContainer(clickedRow)
        AdvanceGrid.SelectedIndex = rowIndex
        AdvanceGrid.CurrentCell = New DataGridCellInfo(clickedRow.Item, clickedCell.Column)

        ' The click is not marked handled, so the grid still processes it after editing has
        ' started.
        clickedCell.Focus()
        AdvanceGrid.BeginEdit()
    End Sub

    ''' <summary>
    ''' Runs when an editor is built for a cell. It refreshes the row's metals list so a combo bound
    ''' to it has items, then focuses the editor: a combo box gets its dropdown opened, and a text
    ''' box gets all its text selected so typing replaces it.
    ''' </summary>
    Private Sub AdvanceGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        ' Ensure RowMetalsList is populated before ComboBox tries to bind
        ' This is called automatically when a cell enters edit mode, but we ensure it's set
        Dim advanceVM = TryCast(e.Row.Item, Retail_AdvanceViewModel)
        If advanceVM IsNot Nothing Then
            advanceVM.UpdateRowMetalsList()
        End If

        ' Focus on ComboBox when editing starts and ensure editable
        Dim combo = TryCast(e.EditingElement, ComboBox)
        If combo Is Nothing Then
            combo = FindVisualChild(Of ComboBox)(e.EditingElement)
        End If
        ' Removing each handler before adding it keeps repeated edits of the same combo from
        ' attaching the key and dropdown-closed handlers twice.
        If combo IsNot Nothing Then
            RemoveHandler combo.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
            AddHandler combo.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
            RemoveHandler combo.DropDownClosed, AddressOf ComboBox_DropDownClosed
            AddHandler combo.DropDownClosed, AddressOf ComboBox_DropDownClosed
            ' Closes the dropdown when the editor is torn down, so no popup is left open after the
            ' cell leaves edit mode.
            AddHandler combo.Unloaded, Sub(s As Object, ev As RoutedEventArgs)
                                           Dim unloadedCombo = TryCast(s, ComboBox)
                                           If unloadedCombo IsNot Nothing Then
                                               unloadedCombo.IsDropDownOpen = False
                                           End If
                                       End Sub
            ' Use BeginInvoke to avoid blocking and only focus if still visible
            Me.Dispatcher.BeginInvoke(CType(Sub()
                                                ' Focus is moved only if keyboard focus is still
                                                ' inside the grid, so an edit prepared after the
                                                ' user has moved elsewhere does not pull focus back.
                                                If Me.IsVisible AndAlso AdvanceGrid IsNot Nothing AndAlso AdvanceGrid.IsKeyboardFocusWithin Then
                                                    combo.Focus()
                                                    combo.IsDropDownOpen = True
                                                End If
                                            End Sub, Action), System.Windows.Threading.DispatcherPriority.Input)
        Else
            Dim textBox = TryCast(e.EditingElement, TextBox)
            If textBox Is Nothing Then
                textBox = FindVisualChild(Of TextBox)(e.EditingElement)
            End If
            If textBox IsNot Nothing Then
                textBox.Focus()
                textBox.SelectAll()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pushes the combo's Text binding to the row object as soon as the list closes, so the chosen
    ''' value reaches the source before the cell is committed.
    ''' </summary>
    Private Sub ComboBox_DropDownClosed(sender As Object, e As EventArgs)
        Dim comboBox = TryCast(sender, ComboBox)
        If comboBox IsNot Nothing Then
            Dim bindingExpression = comboBox.GetBindingExpression(ComboBox.TextProperty)
            If bindingExpression IsNot Nothing Then
                bindingExpression.UpdateSource()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keys handled inside a combo editor. Enter and Tab push the Text, SelectedItem and
    ''' SelectedValue bindings (each only if it is bound), close the list, commit the cell and move
    ''' right. Up and Down open a closed list without marking the key handled, so the combo still
    ''' moves its selection. Escape closes an open list and is marked handled so it does not also
    ''' cancel the cell edit; a second Escape reaches the grid.
    ''' </summary>
    Private Sub ComboBox_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Dim combo = TryCast(sender, ComboBox)
        If combo Is Nothing Then Return

        ' Preview events tunnel from the grid down to the combo, so when the grid's own
        ' PreviewKeyDown marks Enter handled first, only Tab reaches this branch.
        If e.Key = Input.Key.Enter OrElse e.Key = Input.Key.Tab Then
            Dim parentGrid = FindVisualParent(Of DataGrid)(combo)
            If parentGrid IsNot Nothing Then
                ' Update bindings
                Dim bindingExpression = combo.GetBindingExpression(ComboBox.TextProperty)
                If bindingExpression IsNot Nothing Then
                    bindingExpression.UpdateSource()
                End If
                Dim selectedItemBinding = combo.GetBindingExpression(Primitives.Selector.SelectedItemProperty)
                If selectedItemBinding IsNot Nothing Then
                    selectedItemBinding.UpdateSource()
                End If
                Dim selectedValueBinding = combo.GetBindingExpression(Primitives.Selector.SelectedValueProperty)
                If selectedValueBinding IsNot Nothing Then
                    selectedValueBinding.UpdateSource()
                End If

                ' Mark as handled
                e.Handled = True

                ' Close dropdown immediately
                combo.IsDropDownOpen = False

                ' Commit and navigate
                parentGrid.CommitEdit(DataGridEditingUnit.Cell, True)
                NavigateToNextEditableCell(parentGrid)
            End If
        ElseIf e.Key = Input.Key.Down OrElse e.Key = Input.Key.Up Then
            If Not combo.IsDropDownOpen Then
                combo.IsDropDownOpen = True
            End If
        ElseIf e.Key = Input.Key.Escape Then
            If combo.IsDropDownOpen Then
                combo.IsDropDownOpen = False
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only committed edits of Retail_AdvanceViewModel rows push the combo text; a cancelled edit
    ''' leaves the source untouched.
    ''' </summary>
    Private Sub AdvanceGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        If e.EditAction = DataGridEditAction.Commit AndAlso TypeOf sender Is DataGrid AndAlso TypeOf e.Row.Item Is Retail_AdvanceViewModel Then
            Dim combo = TryCast(e.EditingElement, ComboBox)
            If combo Is Nothing Then
                combo = FindVisualChild(Of ComboBox)(e.EditingElement)
            End If
            If combo IsNot Nothing Then
                Dim bindingExpression = combo.GetBindingExpression(ComboBox.TextProperty)
                If bindingExpression IsNot Nothing Then
                    bindingExpression.UpdateSource()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keys that start editing when pressed on a selected, non-editing cell: letters, top-row and
    ''' numpad digits, Backspace, period or decimal, and minus or subtract. Shift is not checked, so
    ''' Shift+A also counts.
    ''' </summary>
    Private Function IsTypingKey(key As System.Windows.Input.Key) As Boolean
        If key >= System.Windows.Input.Key.A AndAlso key <= System.Windows.Input.Key.Z Then Return True
        If key >= System.Windows.Input.Key.D0 AndAlso key <= System.Windows.Input.Key.D9 Then Return True
        If key >= System.Windows.Input.Key.NumPad0 AndAlso key <= System.Windows.Input.Key.NumPad9 Then Return True
        If key = System.Windows.Input.Key.Back OrElse key = System.Windows.Input.Key.Decimal OrElse key = System.Windows.Input.Key.OemPeriod Then Return True
        If key = System.Windows.Input.Key.OemMinus OrElse key = System.Windows.Input.Key.Subtract Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Turns a typing key into the text to seed the editor with. Key.D7 gives "D7", and its last
    ''' character is "7"; NumPad3 gives "3"; letters are always lowercase whatever Shift is doing;
    ''' Backspace and any other key give an empty string.
    ''' </summary>
    Private Function GetCharFromKey(key As System.Windows.Input.Key) As String
        If key >= System.Windows.Input.Key.A AndAlso key <= System.Windows.Input.Key.Z Then Return key.ToString().ToLower()
        If key >= System.Windows.Input.Key.D0 AndAlso key <= System.Windows.Input.Key.D9 Then
            Dim charStr = key.ToString()
            Return charStr.Substring(charStr.Length - 1)
        End If
        If key >= System.Windows.Input.Key.NumPad0 AndAlso key <= System.Windows.Input.Key.NumPad9 Then
            Dim charStr = key.ToString()
            Return charStr.Substring(charStr.Length - 1)
        End If
        If key = System.Windows.Input.Key.OemPeriod OrElse key = System.Windows.Input.Key.Decimal Then Return "."
        If key = System.Windows.Input.Key.OemMinus OrElse key = System.Windows.Input.Key.Subtract Then Return "-"
        Return ""
    End Function

    ''' <summary>
    ''' Gives the grid spreadsheet-style keys: typing or Enter starts editing, and Enter or arrow
    ''' keys that leave an editor commit and move. The row index is taken from SelectedItem and the
    ''' column from CurrentCell, so both must point at the same row.
    ''' </summary>
    Private Sub AdvanceGrid_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Dim grid = TryCast(sender, DataGrid)
        If grid Is Nothing Then Return

        ' Ctrl and Alt combinations are excluded, so shortcuts pass through without starting an
        ' edit.
        If IsTypingKey(e.Key) AndAlso (System.Windows.Input.Keyboard.Modifiers And (System.Windows.Input.ModifierKeys.Control Or System.Windows.Input.ModifierKeys.Alt)) = System.Windows.Input.ModifierKeys.None Then
            Dim currentCellInfo = grid.CurrentCell
            If currentCellInfo.Column IsNot Nothing Then
                Dim rowIndex = grid.Items.IndexOf(grid.SelectedItem)
                Dim colIndex = grid.Columns.IndexOf(currentCellInfo.Column)
                Dim cell = GetCell(grid, rowIndex, colIndex)
                If cell IsNot Nothing AndAlso Not cell.IsEditing Then
                    ' Marking the key handled stops it from also arriving as text input, which
                    ' would otherwise add the character twice.
                    e.Handled = True
                    grid.BeginEdit()
                    Dim typedChar = GetCharFromKey(e.Key)
                    Dim isDelete = (e.Key = System.Windows.Input.Key.Back)
                    ' The editor created by BeginEdit is not in the visual tree yet, so seeding is
                    ' queued at Input priority. A text box gets the typed character in place of
                    ' its content with the caret at the end, and Backspace clears it. A combo box
                    ' gets the character only when it is not empty, so Backspace leaves the combo
                    ' text as it was.
                    Me.Dispatcher.BeginInvoke(CType(Sub()
                                                        Dim textBox = FindVisualChild(Of TextBox)(cell)
                                                        If textBox IsNot Nothing Then
                                                            textBox.Focus()
                                                            If isDelete Then
                                                                textBox.Text = ""
                                                            Else
                                                                textBox.Text = typedChar
                                                                textBox.CaretIndex = textBox.Text.Length
                                                            End If
                                                        Else
                                                            Dim comboBox = FindVisualChild(Of ComboBox)(cell)
                                                            If comboBox IsNot Nothing Then
                                                                comboBox.Focus()
                                                                If Not String.IsNullOrEmpty(typedChar) Then
                                                                    comboBox.Text = typedChar
                                                                End If
                                                            End If
                                                        End If
                                                    End Sub, Action), System.Windows.Threading.DispatcherPriority.Input)
                    Return
                End If
            End If
        End If

        ' Enter on a selected but non-editing cell starts editing with all text selected. Enter
        ' inside an editor closes any open list, commits the cell and moves to the next editable
        ' cell.
        If e.Key = Input.Key.Enter Then
            Dim currentCellInfo = grid.CurrentCell
            If currentCellInfo.Column IsNot Nothing Then
                Dim rowIndex = grid.Items.IndexOf(grid.SelectedItem)
                Dim colIndex = grid.Columns.IndexOf(currentCellInfo.Column)
                Dim currentCell = GetCell(grid, rowIndex, colIndex)
                If currentCell IsNot Nothing AndAlso Not currentCell.IsEditing Then
                    e.Handled = True
                    grid.BeginEdit()
                    Me.Dispatcher.BeginInvoke(CType(Sub()
                                                        Dim textBox = FindVisualChild(Of TextBox)(currentCell)
                                                        If textBox IsNot Nothing Then
                                                            textBox.Focus()
                                                            textBox.SelectAll()
                                                        Else
                                                            Dim comboBox = FindVisualChild(Of ComboBox)(currentCell)
                                                            If comboBox IsNot Nothing Then
                                                                comboBox.Focus()
                                                            End If
                                                        End If
                                                    End Sub, Action), System.Windows.Threading.DispatcherPriority.Input)
                    Return
                End If
            End If
            ' Marked handled in every case, so the grid's default Enter behaviour of moving down a
            ' row never also runs.
            e.Handled = True
            Dim focusedElement = TryCast(System.Windows.Input.Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing Then
                Dim comboBox = FindVisualParent(Of ComboBox)(focusedElement)
                If comboBox IsNot Nothing AndAlso comboBox.IsDropDownOpen Then
                    comboBox.IsDropDownOpen = False
                End If
            End If
            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            NavigateToNextEditableCell(grid)
        ElseIf e.Key = Input.Key.Left OrElse e.Key = Input.Key.Right OrElse e.Key = Input.Key.Up OrElse e.Key = Input.Key.Down Then
            Dim focusedElement = TryCast(System.Windows.Input.Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing Then
                Dim comboBox = TryCast(focusedElement, ComboBox)
                If comboBox Is Nothing Then comboBox = FindVisualParent(Of ComboBox)(focusedElement)
                If comboBox Is Nothing Then
                    Dim listItem = TryCast(focusedElement, ComboBoxItem)
                    If listItem Is Nothing Then listItem = FindVisualParent(Of ComboBoxItem)(focusedElement)
                    ' Focus may be on an item of the open list rather than on the combo itself, so
                    ' the owning combo is found through the item's container.
                    If listItem IsNot Nothing Then comboBox = TryCast(ItemsControl.ItemsControlFromItemContainer(listItem), ComboBox)
                End If
                If comboBox IsNot Nothing AndAlso (e.Key = Input.Key.Up OrElse e.Key = Input.Key.Down OrElse comboBox.IsDropDownOpen) Then
                    Return
                End If
                Dim textBox = TryCast(focusedElement, TextBox)
                If textBox IsNot Nothing Then
                    If e.Key = Input.Key.Left AndAlso textBox.CaretIndex > 0 Then Return
                    If e.Key = Input.Key.Right AndAlso textBox.CaretIndex < textBox.Text.Length Then Return
                End If
            End If
            e.Handled = True
            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            Select Case e.Key
                Case Input.Key.Left
                    NavigateToPreviousEditableCell(grid)
                Case Input.Key.Right
                    NavigateToNextEditableCell(grid)
                Case Input.Key.Up
                    NavigateToVerticalCell(grid, -1)
                Case Input.Key.Down
                    NavigateToVerticalCell(grid, 1)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Selects the row, sets the current cell and scrolls it into view right away, then queues the
    ''' focus and BeginEdit at Input priority so the cell container exists after scrolling. Indexes
    ''' out of range are ignored silently. If the cell still cannot be found, the grid itself is
    ''' focused and BeginEdit acts on the current cell set here.
    ''' </summary>
    Private Sub FocusAndEditCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer)
        If grid Is Nothing OrElse Not grid.IsVisible OrElse Not Me.IsVisible Then Return
        If rowIdx < 0 OrElse rowIdx >= grid.Items.Count OrElse colIdx < 0 OrElse colIdx >= grid.Columns.Count Then Return

        Dim targetItem = grid.Items(rowIdx)

        ' scroll + make row selected/current so DataGrid knows which row we're targeting
        grid.SelectedIndex = rowIdx
        grid.SelectedItem = targetItem
        Dim targetColumn = grid.Columns(colIdx)
        grid.CurrentCell = New DataGridCellInfo(targetItem, targetColumn)
        grid.ScrollIntoView(targetItem, targetColumn)

        grid.Dispatcher.BeginInvoke(CType(Sub()
                                              If grid Is Nothing OrElse Not grid.IsVisible OrElse Not Me.IsVisible Then Return

                                              Dim targetCell = GetCell(grid, rowIdx, colIdx)

                                              If targetCell IsNot Nothing Then
                                                  targetCell.Focus()
                                              Else
                                                  grid.Focus()
                                              End If
                                              grid.BeginEdit()
                                          End Sub, Action), System.Windows.Threading.DispatcherPriority.Input)
    End Sub


    ''' <summary>
    ''' Looks right for the first column that is not read-only and is visible. If none is found, it
    ''' goes to column index 1 of the next row. On the last row, it commits the row, asks the view
    ''' model for a new row and edits that row, taking it to be the last grid item. Example: with 5
    ''' columns, current column 2 and column 3 read-only, it lands on column 4; from column 4 on row
    ''' 2 of 3 rows it lands on row 3, column 1. It does nothing unless the selected item is a
    ''' Retail_AdvanceViewModel.
    ''' </summary>
    Private Sub NavigateToNextEditableCell(grid As DataGrid)
        Dim currentCellInfo = grid.CurrentCell
        If currentCellInfo.Column IsNot Nothing Then
            Dim currentColumnIndex = grid.Columns.IndexOf(currentCellInfo.Column)
            Dim advanceVM = TryCast(grid.SelectedItem, Retail_AdvanceViewModel)
            If advanceVM IsNot Nothing Then
                Dim nextColumnIndex = currentColumnIndex + 1
                Dim nextColumn As DataGridColumn = Nothing
                While nextColumnIndex < grid.Columns.Count
                    Dim col = grid.Columns(nextColumnIndex)
                    If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                        nextColumn = col
                        Exit While
                    End If
                    nextColumnIndex += 1
                End While

                If nextColumn IsNot Nothing Then
                    Dim currentItem = grid.SelectedItem
                    Dim nextColIdx = grid.Columns.IndexOf(nextColumn)
                    grid.CurrentCell = New DataGridCellInfo(currentItem, nextColumn)
                    Dim currentRowIdx = grid.Items.IndexOf(currentItem)
                    FocusAndEditCell(grid, currentRowIdx, nextColIdx)
                Else
                    Dim currentRowIndex = grid.Items.IndexOf(grid.SelectedItem)
                    If currentRowIndex + 1 < grid.Items.Count Then
                        FocusAndEditCell(grid, currentRowIndex + 1, 1)
                    Else
                        Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
                        If vm IsNot Nothing Then
                            ' The current row is committed before the new row is added, so the
                            ' edit is not left open while the item collection changes.
                            grid.CommitEdit(DataGridEditingUnit.Row, True)
                            vm.AddAdvRow()
                            Dim newRowIdx = grid.Items.Count - 1
                            If newRowIdx >= 0 Then
                                FocusAndEditCell(grid, newRowIdx, 1)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks left for the first column that is not read-only and is visible. Past the first such
    ''' column it wraps to the last editable, visible column of the row above. On row 0 it only
    ''' leaves the commit done by the caller. Example: from column 1 of row 2 with column 0
    ''' read-only, it goes to row 1's right-most editable column.
    ''' </summary>
    Private Sub NavigateToPreviousEditableCell(grid As DataGrid)
        Dim currentCellInfo = grid.CurrentCell
        If currentCellInfo.Column IsNot Nothing Then
            Dim currentColumnIndex = grid.Columns.IndexOf(currentCellInfo.Column)
            Dim prevColumnIndex = currentColumnIndex - 1
            Dim prevColumn As DataGridColumn = Nothing
            While prevColumnIndex >= 0
                Dim col = grid.Columns(prevColumnIndex)
                If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                    prevColumn = col
                    Exit While
                End If
                prevColumnIndex -= 1
            End While

            If prevColumn IsNot Nothing Then
                Dim currentItem = grid.SelectedItem
                Dim prevColIdx = grid.Columns.IndexOf(prevColumn)
                grid.CurrentCell = New DataGridCellInfo(currentItem, prevColumn)
                Dim rowIdx = grid.Items.IndexOf(currentItem)
                FocusAndEditCell(grid, rowIdx, prevColIdx)
            Else
                Dim currentRowIndex = grid.Items.IndexOf(grid.SelectedItem)
                If currentRowIndex > 0 Then
                    Dim targetRowIndex = currentRowIndex - 1
                    Dim lastColumn As DataGridColumn = Nothing
                    For colIndex = grid.Columns.Count - 1 To 0 Step -1
                        Dim col = grid.Columns(colIndex)
                        If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                            lastColumn = col
                            Exit For
                        End If
                    Next
                    If lastColumn IsNot Nothing Then
                        grid.SelectedIndex = targetRowIndex
                        Dim targetItem = grid.Items(targetRowIndex)
                        Dim lastColIdx = grid.Columns.IndexOf(lastColumn)
                        grid.CurrentCell = New DataGridCellInfo(targetItem, lastColumn)
                        FocusAndEditCell(grid, targetRowIndex, lastColIdx)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves to the same column in the row above (direction -1) or below (direction +1). At the top
    ''' or bottom the target is out of range, so nothing moves and no row is added.
    ''' </summary>
    Private Sub NavigateToVerticalCell(grid As DataGrid, direction As Integer)
        Dim currentCellInfo = grid.CurrentCell
        If currentCellInfo.Column IsNot Nothing Then
            Dim colIdx = grid.Columns.IndexOf(currentCellInfo.Column)
            Dim targetRowIndex = grid.Items.IndexOf(grid.SelectedItem) + direction
            If targetRowIndex >= 0 AndAlso targetRowIndex < grid.Items.Count Then
                grid.SelectedIndex = targetRowIndex
                Dim targetItem = grid.Items(targetRowIndex)
                grid.CurrentCell = New DataGridCellInfo(targetItem, currentCellInfo.Column)
                FocusAndEditCell(grid, targetRowIndex, colIdx)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With row and column virtualization a container may not exist yet. Each missing container
    ''' triggers a ScrollIntoView and one more lookup; if it is still missing, the function returns
    ''' Nothing and callers skip the cell or focus the grid instead.
    ''' </summary>
    Private Function GetCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer) As DataGridCell
        If grid Is Nothing OrElse rowIdx < 0 OrElse rowIdx >= grid.Items.Count OrElse colIdx < 0 OrElse colIdx >= grid.Columns.Count Then
            Return Nothing
        End If

        Dim rowContainer = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        If rowContainer Is Nothing Then
            grid.ScrollIntoView(grid.Items(rowIdx))
            rowContainer = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        End If
        If rowContainer IsNot Nothing Then
            Dim presenter = FindVisualChild(Of Primitives.DataGridCellsPresenter)(rowContainer)
            If presenter IsNot Nothing Then
                Dim cellContainer = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                If cellContainer Is Nothing Then
                    grid.ScrollIntoView(grid.Items(rowIdx), grid.Columns(colIdx))
                    cellContainer = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                End If
                Return cellContainer
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search that checks each child and then that child's whole subtree before the
    ''' next sibling, returning the first match. The starting element itself is never tested, and a
    ''' null start returns Nothing.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(obj As DependencyObject) As T
        If obj Is Nothing Then Return Nothing
        For i = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child = VisualTreeHelper.GetChild(obj, i)
            If child IsNot Nothing AndAlso TypeOf child Is T Then
                Return CType(child, T)
            End If
            Dim childResult = FindVisualChild(Of T)(child)
            If childResult IsNot Nothing Then
                Return childResult
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks up the visual tree starting from the parent, so the element passed in never matches
    ''' itself. For that reason the arrow-key code tests the focused element directly before calling
    ''' this.
    ''' </summary>
    Private Function FindVisualParent(Of T As DependencyObject)(obj As DependencyObject) As T
        Dim parent = VisualTreeHelper.GetParent(obj)
        While parent IsNot Nothing
            If TypeOf parent Is T Then
                Return CType(parent, T)
            End If
            parent = VisualTreeHelper.GetParent(parent)
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Recurses through the whole subtree and keeps descending even below a combo box, so combos
    ''' nested inside cell templates are closed as well.
    ''' </summary>
    Private Sub CloseAllComboBoxDropdowns(parent As DependencyObject)
        If parent Is Nothing Then Return
        For i = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim comboBox = TryCast(child, ComboBox)
            If comboBox IsNot Nothing Then
                comboBox.IsDropDownOpen = False
            End If
            CloseAllComboBoxDropdowns(child)
        Next
    End Sub

End Class

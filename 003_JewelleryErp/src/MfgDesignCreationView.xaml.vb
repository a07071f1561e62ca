' Drives keyboard-first entry on a WPF manufacturing-design form: Enter moves focus from the item
' combo box to the category combo box, then to the gross weight text box, then into the stones
' grid, and a plus key in the grid jumps to the image upload button. Most focus moves are queued
' on the Dispatcher so they run after WPF finishes the current key, layout or row-generation work.
' Inside the grid, StonesGrid_PreviewKeyDown picks a target cell, sets CurrentCell, and calls
' FocusAndEditCell, which finds the realized cell through GetCell and the visual-tree helpers and
' opens it for editing. The view model is read from DataContext through the ViewModel property,
' which is Nothing when the context has another type. Pending grid edits are cancelled when the
' control unloads or its data context changes, and committed before the image browse runs.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class MfgDesignCreationView

    Public Sub New()
        InitializeComponent()
        ' Lifecycle handlers are attached after InitializeComponent so that named elements such as
        ' StonesGrid and ItemComboBox already exist when the handlers run.
        AddHandler Me.Loaded, AddressOf UserControl_Loaded
        AddHandler Me.Unloaded, AddressOf UserControl_Unloaded
        AddHandler Me.DataContextChanged, AddressOf UserControl_DataContextChanged
    End Sub

    Private Sub UserControl_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Cancels the cell edit before the row edit so that a half-typed value is dropped rather
        ' than carried over; any exception from cancelling is swallowed so unloading never fails
        ' on it.
        Try
            If StonesGrid IsNot Nothing Then
                StonesGrid.CancelEdit(DataGridEditingUnit.Cell)
                StonesGrid.CancelEdit(DataGridEditingUnit.Row)
            End If
        Catch
        End Try
    End Sub

    Private ReadOnly Property ViewModel As MfgDesignCreationViewModel
        Get
            ' Gives Nothing when DataContext is not an MfgDesignCreationViewModel; every caller in
            ' this class checks for Nothing before using the result.
            Return TryCast(Me.DataContext, MfgDesignCreationViewModel)
        End Get
    End Property

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' --- 1. Ensure the DataGrid has a selected row so Stones+ never gets stuck ---
        If StonesGrid IsNot Nothing AndAlso StonesGrid.Items.Count > 0 Then
            ' Only fills an empty selection, so a row the user already picked stays selected.
            If StonesGrid.SelectedIndex < 0 Then
                StonesGrid.SelectedIndex = 0
            End If
        End If

        ' --- 2. Initial Focus Management: Ensure Item ComboBox is focused when opened ---
        If ItemComboBox IsNot Nothing Then
            ' Input priority runs the focus call after the pending load work, so it is not
            ' immediately overridden by other focus changes made while the control loads.
            Dispatcher.BeginInvoke(New Action(Sub()
                                                  ItemComboBox.Focus()
                                              End Sub), DispatcherPriority.Input)
        End If
    End Sub

    Private Sub ItemComboBox_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Enter is marked handled so the combo box does not act on it itself; the drop-down is
        ' closed and focus moves to the category combo box once input processing settles.
        If e.Key = Key.Enter Then
            e.Handled = True

            If ItemComboBox IsNot Nothing Then
                ItemComboBox.IsDropDownOpen = False
            End If

            If CategoryComboBox IsNot Nothing Then
                Dispatcher.BeginInvoke(New Action(Sub()
                                                      CategoryComboBox.Focus()
                                                  End Sub), DispatcherPriority.Input)
            End If
        End If
    End Sub

    Private Sub CategoryComboBox_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Same pattern as the item combo box: close the drop-down, then move on to the gross
        ' weight box with its text selected so that typing replaces the old value.
        If e.Key = Key.Enter Then
            e.Handled = True

            If CategoryComboBox IsNot Nothing Then
                CategoryComboBox.IsDropDownOpen = False
            End If

            ' Move focus to GrossWt TextBox and select text
            If GrossWtTextBox IsNot Nothing Then
                Dispatcher.BeginInvoke(New Action(Sub()
                                                      GrossWtTextBox.Focus()
                                                      GrossWtTextBox.SelectAll()
                                                  End Sub), DispatcherPriority.Input)
            End If
        End If
    End Sub

    Private Sub GrossWtTextBox_GotKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        ' Selecting all on every keyboard focus means any new entry overwrites the value instead
        ' of being appended to it.
        If GrossWtTextBox IsNot Nothing Then
            GrossWtTextBox.SelectAll()
        End If
    End Sub

    Private Sub GrossWtTextBox_PreviewTextInput(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        Dim tb = TryCast(sender, TextBox)
        If tb IsNot Nothing Then
            Dim txt As String = e.Text
            ' The whole composition is rejected as soon as one character fails, so a
            ' pasted-by-typing sequence such as "1a" is dropped entirely; minus signs and commas
            ' are rejected too, which keeps the text a non-negative number with a dot separator.
            For i As Integer = 0 To txt.Length - 1
                Dim c As Char = txt(i)
                ' Only allow digits and at most one decimal point
                If Not Char.IsDigit(c) AndAlso c <> "."c Then
                    e.Handled = True
                    Return
                End If
                ' If it's a dot, check if text already contains a dot
                If c = "."c Then
                    ' Example: with "12.5" and no selection, typing "." finds the existing dot and
                    ' is rejected; with all of "12.5" selected the effective text is empty, so "."
                    ' is accepted.
                    Dim currentText = tb.Text
                    ' Ignore the selected text, since typing replaces it
                    Dim effectiveText = If(tb.SelectedText.Length > 0, currentText.Remove(tb.SelectionStart, tb.SelectionLength), currentText)
                    If effectiveText.Contains("."c) Then
                        e.Handled = True
                        Return
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub GrossWtTextBox_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Reformats the text from the numeric GrossWt with up to three decimals in invariant
        ' culture, so 12.5 shows as "12.5" and 3.14159 as "3.142"; a zero or negative weight
        ' leaves the typed text as it is.
        Dim vm = Me.ViewModel
        If vm IsNot Nothing Then
            If vm.GrossWt > 0 Then
                vm.GrossWtText = vm.GrossWt.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture)
            End If
        End If
    End Sub

    Private Sub GrossWtTextBox_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Enter here writes the value into the view model, makes sure a stone row exists, and
        ' starts editing column 1 of the first row.
        If e.Key = Key.Enter Then
            e.Handled = True

            ' Force binding update
            If GrossWtTextBox IsNot Nothing Then
                ' The binding may not have pushed the text yet while focus is still in the box;
                ' UpdateSource makes the view model see the typed value before focus leaves.
                Dim be = GrossWtTextBox.GetBindingExpression(TextBox.TextProperty)
                If be IsNot Nothing Then
                    be.UpdateSource()
                End If
            End If

            ' Move focus to first cell of StonesGrid
            If StonesGrid IsNot Nothing AndAlso StonesGrid.Columns.Count > 1 Then
                ' Ensure the grid has at least one row to edit
                Dim vm = Me.ViewModel
                ' An empty stone list would leave no cell to land on, so one blank row is added
                ' first; the Columns.Count > 1 check guards the column 1 target.
                If vm IsNot Nothing AndAlso vm.Stones.Count = 0 Then
                    vm.AddNewStoneRow()
                End If

                If StonesGrid.Items.Count > 0 Then
                    Dim targetRowIdx As Integer = 0
                    StonesGrid.SelectedIndex = targetRowIdx
                    Dim item = StonesGrid.Items(targetRowIdx)
                    ' CurrentCell is set before FocusAndEditCell because the grid's BeginEdit acts
                    ' on the current cell, not on the cell that receives focus.
                    StonesGrid.CurrentCell = New DataGridCellInfo(item, StonesGrid.Columns(1))
                    FocusAndEditCell(StonesGrid, targetRowIdx, 1)
                End If
            End If
        End If
    End Sub

    Private Sub UserControl_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        ' Drops any pending cell and row edit so it is not carried over onto the rows of the new
        ' data context; exceptions are swallowed so switching context never fails on it.
        Try
            If StonesGrid IsNot Nothing Then
                StonesGrid.CancelEdit(DataGridEditingUnit.Cell)
                StonesGrid.CancelEdit(DataGridEditingUnit.Row)
            End If
        Catch
        End Try
    End Sub

    Private Sub BtnUploadDesignImage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' If a stone cell is still being edited when the user clicks the button, commit it first.
        Try
            If StonesGrid IsNot Nothing Then
                ' Committing with exit-edit-mode True pushes the cell value and then the whole row
                ' to the source, so the stone values are stored before the browse action runs.
                StonesGrid.CommitEdit(DataGridEditingUnit.Cell, True)
                StonesGrid.CommitEdit(DataGridEditingUnit.Row, True)
            End If
        Catch
        End Try

        Dim vm = Me.ViewModel
        If vm IsNot Nothing Then
            ' Nothing is passed as the command parameter; the browse action receives no argument
            ' from this button.
            vm.ExecuteBrowseOriginalImage(Nothing)
        End If
    End Sub

    Private Sub DataGridCell_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Gives single-click editing: a click on an editable cell that is not yet editing selects
        ' its row, makes it current and begins the edit at once.
        Dim cell = TryCast(sender, DataGridCell)
        If cell IsNot Nothing AndAlso Not cell.IsEditing AndAlso Not cell.IsReadOnly Then
            ' Check if the mouse click originated from a Button inside the cell (e.g., Delete button)
            Dim originalDep = TryCast(e.OriginalSource, System.Windows.DependencyObject)
            ' A missing original source is treated like a non-button click; clicks inside a Button
            ' are left alone so the button's own click still works.
            If originalDep Is Nothing OrElse FindVisualParent(Of Button)(originalDep) Is Nothing Then
                ' Not a button, so force the cell to be current and editing immediately
                If Not cell.IsFocused Then
                    cell.Focus()
                End If
                Dim row = FindVisualParent(Of DataGridRow)(cell)
                If row IsNot Nothing Then
                    If Not row.IsSelected Then
                        row.IsSelected = True
                    End If
                    ' Make the clicked cell current and start editing it with a single click
                    If cell.Column IsNot Nothing Then
                        ' The grid is addressed as StonesGrid directly, so this handler only makes
                        ' sense for cells of that grid; the mouse event is handed to BeginEdit so
                        ' the editing element can react to the click.
                        StonesGrid.CurrentCell = New DataGridCellInfo(row.Item, cell.Column)
                        StonesGrid.BeginEdit(e)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ComboBox_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        ' When an editing combo box is created, it takes focus and opens its list, so the choices
        ' show without a second click.
        Dim cb = TryCast(sender, System.Windows.Controls.ComboBox)
        If cb IsNot Nothing Then
            cb.Focus()
            cb.IsDropDownOpen = True
        End If
    End Sub

    Private Sub StonesGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        ' A combo box inside the editing element gets focus and an open drop-down; otherwise a
        ' TextBox, either the editing element itself or one nested in it, is focused with its text
        ' selected.
        Dim cb = FindVisualChild(Of ComboBox)(e.EditingElement)
        If cb IsNot Nothing Then
            cb.Focus()
            cb.IsDropDownOpen = True
        Else
            ' Fallback: If it is a TextBox cell (like Remark), explicitly focus it again after a dispatcher push
            ' to ensure it wins focus from the underlying rendering layout
            Dim txt = TryCast(e.EditingElement, TextBox)
            If txt Is Nothing Then txt = FindVisualChild(Of TextBox)(e.EditingElement)

            If txt IsNot Nothing Then
                txt.Focus()
                txt.SelectAll()
                ' Focus and selection are applied a second time after input processing so that
                ' focus changes made while the cell builds its editor do not leave the TextBox
                ' unfocused.
                Dispatcher.BeginInvoke(New Action(Sub()
                                                      txt.Focus()
                                                      txt.SelectAll()
                                                  End Sub), DispatcherPriority.Input)
            End If
        End If
    End Sub

    Private Sub StonesGrid_RowEditEnding(sender As Object, e As System.Windows.Controls.DataGridRowEditEndingEventArgs)
        ' Once a row edit ends, the row's validation flag is switched on; rows whose item is not
        ' an MfgDesignStoneModel are left untouched.
        Dim item = TryCast(e.Row.Item, MfgDesignStoneModel)
        If item IsNot Nothing Then
            item.IsValidationActive = True
        End If
    End Sub

    Private Sub StonesGrid_PreviewTextInput(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        ' Any text containing a plus sign is swallowed so plus never lands in a cell value; the
        ' plus key is instead handled as a shortcut in StonesGrid_PreviewKeyDown.
        If e.Text IsNot Nothing AndAlso e.Text.Contains("+"c) Then
            e.Handled = True
        End If
    End Sub

    Private Sub StonesGrid_PreviewKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs)
        ' Tunnelling handler that runs before the editing element sees the key: plus leaves the
        ' grid, Enter advances along the row, Delete removes a stone, and arrow keys move between
        ' cells; nothing happens without a view model.
        Dim vm = Me.ViewModel
        If vm IsNot Nothing Then
            ' Key.Add is the numeric pad plus; the integer comparison catches the main keyboard
            ' plus key.
            If e.Key = Key.Add OrElse CInt(e.Key) = 141 Then ' Plus key on the numeric pad or the main keyboard (141 = OemPlus)
                e.Handled = True

                ' Commit the current edit if possible
                Try
                    Dim stoneItem = TryCast(StonesGrid.SelectedItem, MfgDesignStoneModel)
                    ' A row counts as incomplete when its name is blank or just "+", or its weight
                    ' is zero or less; such a row has its edit cancelled rather than committed.
                    If stoneItem IsNot Nothing AndAlso (String.IsNullOrWhiteSpace(stoneItem.StoneName) OrElse stoneItem.StoneName.Trim() = "+" OrElse stoneItem.StoneWeight <= 0) Then
                        ' If row is invalid (e.g. user typed "+" in the stone name), CANCEL the edit instead of committing it.
                        StonesGrid.CancelEdit(DataGridEditingUnit.Cell)
                        StonesGrid.CancelEdit(DataGridEditingUnit.Row)

                        ' Removes stray plus signs from the name, so "Ruby+" becomes "Ruby".
                        If stoneItem.StoneName IsNot Nothing AndAlso stoneItem.StoneName.Contains("+"c) Then
                            stoneItem.StoneName = stoneItem.StoneName.Replace("+", "").Trim()
                        End If
                    Else
                        ' Commit the cell and the row
                        StonesGrid.CommitEdit(DataGridEditingUnit.Cell, True)
                        StonesGrid.CommitEdit(DataGridEditingUnit.Row, True)
                    End If
                Catch
                End Try

                ' Move focus to the design image section (browse button)
                If BtnUploadDesignImage IsNot Nothing Then
                    Dispatcher.BeginInvoke(New Action(Sub()
                                                          ' Both the element focus and the keyboard focus are
                                                          ' set after input processing so the button ends up
                                                          ' with keyboard focus once the grid has finished
                                                          ' handling the key.
                                                          BtnUploadDesignImage.Focus()
                                                          Keyboard.Focus(BtnUploadDesignImage)
                                                      End Sub), DispatcherPriority.Input)
                End If
            ElseIf e.Key = Key.Enter Then
                ' Enter works out the cell the user is on, saves any newly typed stone name,
                ' commits, and moves to the next cell in the row's fixed order.
                Dim currentCell = StonesGrid.CurrentCell
                ' fallback: if datagrid lost current cell (e.g. Enter after dropdown close)
                ' we attempt to recover it from the focused element.
                If Not currentCell.IsValid OrElse currentCell.Column Is Nothing Then
                    Dim focusedElement = TryCast(Keyboard.FocusedElement, DependencyObject)
                    If focusedElement IsNot Nothing Then
                        Dim parentCell = FindVisualParent(Of DataGridCell)(focusedElement)
                        ' The recovered cell pairs the selected row item with the column of the
                        ' cell that holds keyboard focus.
                        If parentCell IsNot Nothing AndAlso parentCell.Column IsNot Nothing AndAlso StonesGrid.SelectedItem IsNot Nothing Then
                            currentCell = New DataGridCellInfo(StonesGrid.SelectedItem, parentCell.Column)
                        End If
                    End If
                End If

                If currentCell.IsValid AndAlso currentCell.Column IsNot Nothing Then
                    ' The move table below uses display order while GetCell and FocusAndEditCell
                    ' use positions in the Columns collection; the two match only as long as the
                    ' columns keep their declared order.
                    Dim colIdx As Integer = currentCell.Column.DisplayIndex
                    Dim item = TryCast(currentCell.Item, MfgDesignStoneModel)
                    If item Is Nothing Then item = TryCast(StonesGrid.SelectedItem, MfgDesignStoneModel)

                    ' Column 1 holds the stone name combo box; free text typed there is trimmed,
                    ' added to AvailableStones when not already listed, and written to the row, so
                    ' " Emerald " becomes a new choice "Emerald".
                    If colIdx = 1 AndAlso item IsNot Nothing Then
                        Dim focusedElement = TryCast(Keyboard.FocusedElement, DependencyObject)
                        Dim stoneCombo = If(focusedElement IsNot Nothing, FindVisualParent(Of ComboBox)(focusedElement), Nothing)
                        If stoneCombo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(stoneCombo.Text) Then
                            Dim newName As String = stoneCombo.Text.Trim()
                            If Not vm.AvailableStones.Contains(newName) Then
                                vm.AvailableStones.Add(newName)
                            End If
                            item.StoneName = newName
                        End If
                    End If

                    ' Immediately commit the edit
                    StonesGrid.CommitEdit(DataGridEditingUnit.Cell, True)

                    ' Move table: 0 to 1, 1 to 2, 2 to 3, 3 to 5 for a colour stone or 4
                    ' otherwise, 4 to 5 when DiamondStnWgt is zero or less or 6 otherwise, 5 to 6,
                    ' and anything else to the next index; for example a diamond row at column 4
                    ' with weight 0.25 goes to 6, which ends the row.
                    Dim nextColIdx As Integer = colIdx + 1
                    If colIdx = 0 Then
                        nextColIdx = 1
                    ElseIf colIdx = 1 Then
                        nextColIdx = 2
                    ElseIf colIdx = 2 Then
                        nextColIdx = 3
                    ElseIf colIdx = 3 Then
                        If item IsNot Nothing AndAlso item.IsColorStone Then
                            nextColIdx = 5 ' Color stone: skip column 4
                        Else
                            nextColIdx = 4
                        End If
                    ElseIf colIdx = 4 Then
                        If item IsNot Nothing AndAlso item.DiamondStnWgt <= 0 Then
                            nextColIdx = 5 ' No diamond weight yet
                        Else
                            nextColIdx = 6 ' Diamond weight entered
                        End If
                    ElseIf colIdx = 5 Then
                        nextColIdx = 6
                    End If

                    ' Targets below 6 that exist stay within the row; target 6 or beyond is
                    ' treated as the end of the row.
                    If nextColIdx < 6 AndAlso nextColIdx < StonesGrid.Columns.Count Then
                        e.Handled = True

                        ' Capture the item object directly to avoid index offsetting during a remap
                        Dim targetItem As Object = If(item, StonesGrid.SelectedItem)
                        Dim targetColumn = StonesGrid.Columns(nextColIdx)
                        StonesGrid.CurrentCell = New DataGridCellInfo(targetItem, targetColumn)
                        ' An item no longer in Items gives -1, and FocusAndEditCell then does
                        ' nothing.
                        Dim fitIndex As Integer = StonesGrid.Items.IndexOf(targetItem)
                        FocusAndEditCell(StonesGrid, fitIndex, nextColIdx)
                    Else
                        ' Last editable cell of the row
                        If item IsNot Nothing Then
                            ' At the end of a row, validation is switched on and the name is
                            ' checked before the weight; the first failure is shown, the key is
                            ' consumed, and focus stays on the row.
                            item.IsValidationActive = True

                            ' Validate the row before leaving it
                            Dim validationError As String = ""
                            If String.IsNullOrWhiteSpace(item.StoneName) Then
                                validationError = "Please select a Stone Name."
                            ElseIf item.StoneWeight <= 0 Then
                                validationError = "Stone weight (cts) must be greater than zero."
                            End If


                            If Not String.IsNullOrEmpty(validationError) Then
                                e.Handled = True
                                MessageBoxHelper.MsgBox(validationError, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Validation Error")
                                Return
                            End If

                            ' Move to the next row if there is one
                            Dim currentIndex As Integer = StonesGrid.Items.IndexOf(item)
                            If currentIndex >= 0 AndAlso currentIndex + 1 < vm.Stones.Count Then
                                e.Handled = True
                                Dim nextIndex As Integer = currentIndex + 1
                                Dim nextItem As MfgDesignStoneModel = vm.Stones(nextIndex)
                                StonesGrid.SelectedIndex = nextIndex
                                StonesGrid.CurrentCell = New DataGridCellInfo(nextItem, StonesGrid.Columns(1))
                                FocusAndEditCell(StonesGrid, nextIndex, 1)
                                Return
                            End If

                            ' On the last row, first jump to any incomplete stone row
                            Dim firstInvalid = vm.Stones.FirstOrDefault(Function(s) String.IsNullOrWhiteSpace(s.StoneName) OrElse s.StoneWeight <= 0)
                            If firstInvalid IsNot Nothing Then
                                e.Handled = True
                                Dim legIdx As Integer = vm.Stones.IndexOf(firstInvalid)
                                StonesGrid.SelectedIndex = legIdx
                                StonesGrid.CurrentCell = New DataGridCellInfo(firstInvalid, StonesGrid.Columns(1))
                                FocusAndEditCell(StonesGrid, legIdx, 1)
                                Return
                            End If

                            ' All rows are complete: append a new row and start editing it
                            e.Handled = True

                            ' Schedule at Background priority so WPF has a chance to commit the row/cell edit
                            ' before we attempt to switch to the new row.
                            Dispatcher.BeginInvoke(New Action(Sub()
                                                                  ' The new row is taken to be the last position,
                                                                  ' matching a row appended by AddNewStoneRow.
                                                                  Dim newItem As MfgDesignStoneModel = vm.AddNewStoneRow()
                                                                  Dim newIdx As Integer = vm.Stones.Count - 1
                                                                  StonesGrid.SelectedIndex = newIdx
                                                                  StonesGrid.CurrentCell = New DataGridCellInfo(newItem, StonesGrid.Columns(1))
                                                                  FocusAndEditCell(StonesGrid, newIdx, 1)
                                                              End Sub), DispatcherPriority.Background)
                        End If
                    End If
                End If
            ElseIf e.Key = Key.Delete Then
                ' Check if a standard TextBox has focus, if it does, let it process "delete character".
                ' If we are on a row container or on the delete button, allow the vm to handle.
                Dim focusedEl = TryCast(Keyboard.FocusedElement, UIElement)
                ' A focused TextBox keeps Delete for deleting characters; otherwise the selected
                ' stone is removed through the view model, and the key is consumed only when a
                ' stone is selected.
                If focusedEl Is Nothing OrElse Not (TypeOf focusedEl Is TextBox) Then
                    Dim stoneToDelete = TryCast(StonesGrid.SelectedItem, MfgDesignStoneModel)
                    If stoneToDelete IsNot Nothing Then
                        e.Handled = True
                        vm.ExecuteRemoveStone(stoneToDelete)
                    End If
                End If
            ElseIf e.Key = Key.Left OrElse e.Key = Key.Right OrElse e.Key = Key.Up OrElse e.Key = Key.Down Then
                ' Handle arrow key navigation, honoring the cursor position in TextBoxes
                ' This prevents WPF's default TextBox behavior from hijacking the key strokes and failing to move cells.
                Dim focusedEl = TryCast(Keyboard.FocusedElement, UIElement)
                ' An open drop-down keeps the arrows for its list; inside a TextBox that is not
                ' fully selected, Left and Right move the caret until it reaches an end, so in
                ' "1.25" with the caret at 0 Left jumps to the previous cell.
                If focusedEl IsNot Nothing Then
                    Dim combo = FindVisualParent(Of ComboBox)(focusedEl)
                    If combo IsNot Nothing AndAlso combo.IsDropDownOpen Then
                        Return ' Let combobox handle it
                    End If

                    Dim focusedTextBox = TryCast(focusedEl, TextBox)
                    If focusedTextBox IsNot Nothing AndAlso focusedTextBox.SelectionLength < focusedTextBox.Text.Length Then
                        ' Allow normal caret movement.
                        If (e.Key = Key.Left AndAlso focusedTextBox.CaretIndex > 0) OrElse (e.Key = Key.Right AndAlso focusedTextBox.CaretIndex < focusedTextBox.Text.Length) Then
                            Return
                        End If
                    End If
                End If

                ' The edit is committed before moving so the value typed in the cell being left is
                ' kept; Up and Down always move between rows here.
                e.Handled = True
                StonesGrid.CommitEdit(DataGridEditingUnit.Cell, True)

                If e.Key = Key.Left Then
                    NavigateToPreviousEditableCell(StonesGrid)
                ElseIf e.Key = Key.Right Then
                    NavigateToNextEditableCell(StonesGrid)
                ElseIf e.Key = Key.Up Then
                    NavigateToVerticalCell(StonesGrid, -1)
                ElseIf e.Key = Key.Down Then
                    NavigateToVerticalCell(StonesGrid, 1)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every caller sets CurrentCell first, since BeginEdit opens the current cell while the
    ''' indices here only locate the cell to focus; out-of-range indices make this a no-op.
    ''' </summary>
    Private Sub FocusAndEditCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer)
        ' Only proceed if indices are valid
        If rowIdx < 0 OrElse rowIdx >= grid.Items.Count OrElse colIdx < 0 OrElse colIdx >= grid.Columns.Count Then Return

        ' Background priority lets pending layout and row generation finish, so a row added just
        ' before this call has a container by the time GetCell runs.
        Dispatcher.BeginInvoke(New Action(Sub()
                                              Dim cell As DataGridCell = GetCell(grid, rowIdx, colIdx)
                                              If cell IsNot Nothing Then
                                                  cell.Focus()
                                                  If grid.BeginEdit() Then
                                                      ' Once editing starts, a second Input-priority step
                                                      ' focuses the editor, choosing a TextBox first so an
                                                      ' editable combo box gets its text box with the text
                                                      ' selected.
                                                      Dispatcher.BeginInvoke(New Action(Sub()
                                                                                            ' Use FindVisualChild explicitly to prioritize hitting the TextBox inside ComboBoxes
                                                                                            Dim txt = FindVisualChild(Of TextBox)(cell)
                                                                                            If txt IsNot Nothing Then
                                                                                                txt.Focus()
                                                                                                txt.SelectAll()
                                                                                            Else
                                                                                                Dim cb = FindVisualChild(Of System.Windows.Controls.ComboBox)(cell)
                                                                                                If cb IsNot Nothing Then cb.Focus()
                                                                                            End If
                                                                                        End Sub), DispatcherPriority.Input)
                                                  End If
                                              End If
                                          End Sub), DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Scans forward from the current column, skipping read-only and non-visible columns and never
    ''' entering the last column; with seven columns, moving right from column 5 finds nothing and
    ''' wraps to column 1 of the next row.
    ''' </summary>
    Private Sub NavigateToNextEditableCell(grid As DataGrid)
        Dim cellInfo = grid.CurrentCell
        If cellInfo.Column IsNot Nothing Then
            Dim nextColIdx = grid.Columns.IndexOf(cellInfo.Column) + 1
            Dim targetCol As DataGridColumn = Nothing
            ' Skip ReadOnly and Hidden columns
            While nextColIdx < grid.Columns.Count - 1 ' Never move into the last column
                Dim col = grid.Columns(nextColIdx)
                If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                    targetCol = col
                    Exit While
                End If
                nextColIdx += 1
            End While

            If targetCol IsNot Nothing Then
                Dim currentItem = grid.SelectedItem
                Dim currentColIdx = grid.Columns.IndexOf(targetCol)
                grid.CurrentCell = New DataGridCellInfo(currentItem, targetCol)
                Dim rowIdx = grid.Items.IndexOf(currentItem)
                FocusAndEditCell(grid, rowIdx, currentColIdx)
            Else
                ' Try next row, start at Stone column (1)
                Dim rowIdx = grid.Items.IndexOf(grid.SelectedItem) + 1
                If rowIdx < grid.Items.Count Then
                    Dim targetColCol = grid.Columns(1)
                    grid.SelectedIndex = rowIdx
                    Dim nextItem = grid.Items(rowIdx)
                    grid.CurrentCell = New DataGridCellInfo(nextItem, targetColCol)
                    FocusAndEditCell(grid, rowIdx, 1)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans backward but never reaches column 0; moving left from column 1 finds nothing and wraps
    ''' to column 5 of the previous row.
    ''' </summary>
    Private Sub NavigateToPreviousEditableCell(grid As DataGrid)
        Dim cellInfo = grid.CurrentCell
        If cellInfo.Column IsNot Nothing Then
            Dim prevColIdx = grid.Columns.IndexOf(cellInfo.Column) - 1
            Dim targetCol As DataGridColumn = Nothing
            ' Skip ReadOnly and Hidden columns going backwards
            While prevColIdx >= 1 ' Skip Delete (index 0)
                Dim col = grid.Columns(prevColIdx)
                If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                    targetCol = col
                    Exit While
                End If
                prevColIdx -= 1
            End While

            If targetCol IsNot Nothing Then
                Dim currentItem = grid.SelectedItem
                Dim currentColIdx = grid.Columns.IndexOf(targetCol)
                grid.CurrentCell = New DataGridCellInfo(currentItem, targetCol)
                Dim rowIdx = grid.Items.IndexOf(currentItem)
                FocusAndEditCell(grid, rowIdx, currentColIdx)
            Else
                ' Try previous row, start at column 5
                Dim rowIdx = grid.Items.IndexOf(grid.SelectedItem) - 1
                If rowIdx >= 0 Then
                    Dim targetColCol = grid.Columns(5)
                    grid.SelectedIndex = rowIdx
                    Dim prevItem = grid.Items(rowIdx)
                    grid.CurrentCell = New DataGridCellInfo(prevItem, targetColCol)
                    FocusAndEditCell(grid, rowIdx, 5)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves one row up or down while keeping the column, clamped into columns 1 to 5; a move past
    ''' the first or last row does nothing.
    ''' </summary>
    Private Sub NavigateToVerticalCell(grid As DataGrid, direction As Integer)
        Dim cellInfo = grid.CurrentCell
        If cellInfo.Column IsNot Nothing Then
            Dim currentRowIdx = grid.Items.IndexOf(grid.SelectedItem)
            Dim newRowIdx = currentRowIdx + direction

            If newRowIdx >= 0 AndAlso newRowIdx < grid.Items.Count Then
                grid.SelectedIndex = newRowIdx
                Dim targetItem = grid.Items(newRowIdx)

                Dim currCol = cellInfo.Column
                Dim colIdx = grid.Columns.IndexOf(currCol)
                ' A column outside 1 to 5, such as 0 or 6, falls back to column 1.
                If colIdx < 1 OrElse colIdx > 5 Then colIdx = 1

                grid.CurrentCell = New DataGridCellInfo(targetItem, grid.Columns(colIdx))
                FocusAndEditCell(grid, newRowIdx, colIdx)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rows and cells may not have containers yet because the grid virtualizes them; each missing
    ''' container triggers a layout pass and scroll into view, then one retry, and Nothing is
    ''' returned if it still does not exist.
    ''' </summary>
    Private Function GetCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer) As DataGridCell
        Dim row = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        If row Is Nothing Then
            grid.UpdateLayout()
            grid.ScrollIntoView(grid.Items(rowIdx))
            row = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        End If

        If row IsNot Nothing Then
            ' The cells of a row live in its DataGridCellsPresenter, whose generator maps the
            ' column position to a DataGridCell.
            Dim presenter = FindVisualChild(Of DataGridCellsPresenter)(row)
            If presenter Is Nothing Then
                row.UpdateLayout()
                presenter = FindVisualChild(Of DataGridCellsPresenter)(row)
            End If
            If presenter IsNot Nothing Then
                Dim cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                If cell Is Nothing Then
                    ' Scrolling to the row and column realizes a cell that is off screen
                    ' horizontally before the second lookup.
                    grid.ScrollIntoView(row.Item, grid.Columns(colIdx))
                    grid.UpdateLayout()
                    cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                End If
                Return cell
            End If
        End If
        Return Nothing
    End Function

    Private Function FindVisualChild(Of T As DependencyObject)(ByVal depObj As DependencyObject) As T
        ' Depth-first search in child order that checks each child before descending, returning
        ' the first match or Nothing.
        If depObj Is Nothing Then Return Nothing
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
            Dim child = VisualTreeHelper.GetChild(depObj, i)
            If TypeOf child Is T Then Return TryCast(child, T)
            Dim result = FindVisualChild(Of T)(child)
            If result IsNot Nothing Then Return result
        Next
        Return Nothing
    End Function

    Private Function FindVisualParent(Of T As DependencyObject)(ByVal child As DependencyObject) As T
        ' The search starts at the parent, so the element passed in is never returned even when it
        ' is of type T; it climbs until a match or the root is reached.
        Dim parentObj = VisualTreeHelper.GetParent(child)
        If parentObj Is Nothing Then Return Nothing
        If TypeOf parentObj Is T Then Return TryCast(parentObj, T)
        Return FindVisualParent(Of T)(parentObj)
    End Function
End Class

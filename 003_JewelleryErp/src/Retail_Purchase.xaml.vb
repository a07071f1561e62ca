' Drives keyboard-first entry in a purchase DataGrid. It seeds a first row through the master view
' model, puts the second column of the first row into edit mode, and keeps cells in edit mode as
' focus moves. The grid's PreviewKeyDown sorts keys into three paths: typing on an idle cell,
' Enter, and arrow keys. Enter and arrow keys commit the cell and call the Navigate helpers, which
' set SelectedIndex and CurrentCell and then call FocusAndEditCell. FocusAndEditCell defers focus
' and BeginEdit through the dispatcher so that PreparingCellForEdit can wire up combo box handlers
' or select the text before the user types. A row whose ItemName is blank pulls forward navigation
' back to column 1, moving past the last row appends one with AddPurRow, and the hide and unload
' handlers cancel row edits and close dropdowns.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' The DataContext is expected to be a Retail_MasterViewModel; every handler here that reads it
''' uses TryCast and skips its view-model work when the cast fails.
''' </summary>
Public Class Retail_Purchase
    Inherits UserControl

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Loaded can fire while the control is not visible, so visibility decides between seeding and
    ''' focusing the grid and throwing away any half-finished row edit.
    ''' </summary>
    Private Sub Retail_Purchase_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Me.IsVisible Then
            EnsureDefaultRowAndFocus()
        Else
            ' Ensure edit is cancelled when switching
            If PurchaseGrid IsNot Nothing Then
                PurchaseGrid.CancelEdit(DataGridEditingUnit.Row)
                CloseAllComboBoxDropdowns(PurchaseGrid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the Loaded logic so that each time the screen is shown or hidden the row seeding,
    ''' focus and cleanup run again, not only on first load.
    ''' </summary>
    Private Sub UserControl_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If Me.IsVisible Then
            EnsureDefaultRowAndFocus()
        Else
            If PurchaseGrid IsNot Nothing Then
                PurchaseGrid.CancelEdit(DataGridEditingUnit.Row)
                CloseAllComboBoxDropdowns(PurchaseGrid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancelling rather than committing discards whatever was typed in the row being edited, and
    ''' closing dropdowns stops a popup staying open after the control leaves the tree.
    ''' </summary>
    Private Sub Retail_Purchase_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If PurchaseGrid IsNot Nothing Then
            PurchaseGrid.CancelEdit(DataGridEditingUnit.Row)
            CloseAllComboBoxDropdowns(PurchaseGrid)
        End If
    End Sub

    ''' <summary>
    ''' Makes sure the grid has at least one row to put focus on; without a view model it still
    ''' calls FocusItemCell, which does nothing when the grid has no items.
    ''' </summary>
    Private Sub EnsureDefaultRowAndFocus()
        If Not Me.IsVisible Then Return

        Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)

        If vm IsNot Nothing AndAlso vm.PurchaseRows.Count = 0 Then
            vm.AddPurRow()
        End If

        FocusItemCell()
    End Sub

    Private Sub FocusItemCell()
        If Not Me.IsVisible Then Return

        ' Deferred to Loaded priority so the grid's rows and columns exist by the time it runs;
        ' the row check is repeated inside because the DataContext or its rows may have changed
        ' between scheduling and running.
        Dispatcher.BeginInvoke(New Action(Sub()
                                              If Not Me.IsVisible Then Return

                                              ' Re-check rows count after potential update
                                              Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
                                              If vm IsNot Nothing AndAlso vm.PurchaseRows.Count = 0 Then
                                                  vm.AddPurRow()
                                              End If

                                              ' Columns(1) is taken as the item-name column, so
                                              ' the grid needs at least two columns;
                                              ' FocusAndEditCell sets selection and the current
                                              ' cell again itself and then begins the edit.
                                              If PurchaseGrid IsNot Nothing AndAlso PurchaseGrid.Items.Count > 0 Then
                                                  Dim firstItem = PurchaseGrid.Items(0)
                                                  Dim colItemName = PurchaseGrid.Columns(1)
                                                  PurchaseGrid.SelectedIndex = 0
                                                  PurchaseGrid.CurrentCell = New DataGridCellInfo(firstItem, colItemName)
                                                  FocusAndEditCell(PurchaseGrid, 0, 1)
                                              End If
                                          End Sub), System.Windows.Threading.DispatcherPriority.Loaded)
    End Sub

    ''' <summary>
    ''' Both close buttons make the same call on the view model and do nothing when there is none.
    ''' </summary>
    Private Sub BackToMainMenu_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
        If vm IsNot Nothing Then vm.CloseCurrentTransactionScreen()
    End Sub

    Private Sub CloseScreen_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
        If vm IsNot Nothing Then vm.CloseCurrentTransactionScreen()

    End Sub

    Private Sub PurchaseGrid_BeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs)
    End Sub

    ''' <summary>
    ''' Makes one click enough to edit a writable cell, instead of a first click that selects and a
    ''' second that edits. Clicks inside buttons, toggle buttons or popups return early so those
    ''' controls handle the click themselves. The event is not marked handled, so the click still
    ''' reaches the cell after edit mode begins.
    ''' </summary>
    Private Sub PurchaseGrid_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim clickedOnControl = TryCast(e.OriginalSource, DependencyObject)
        If clickedOnControl Is Nothing Then Return

        If Me.FindVisualParent(Of Button)(clickedOnControl) IsNot Nothing Then Return
        If Me.FindVisualParent(Of ToggleButton)(clickedOnControl) IsNot Nothing Then Return
        If Me.FindVisualParent(Of Popup)(clickedOnControl) IsNot Nothing Then Return

        Dim cell = Me.FindVisualParent(Of DataGridCell)(clickedOnControl)
        If cell IsNot Nothing AndAlso Not cell.IsEditing AndAlso Not cell.IsReadOnly Then
            Dim row = Me.FindVisualParent(Of DataGridRow)(cell)
            If row IsNot Nothing Then
                ' The row's index in the grid is found from its container so that SelectedIndex
                ' and CurrentCell both point at the clicked cell before BeginEdit.
                Dim rowIndex = PurchaseGrid.ItemContainerGenerator.IndexFromContainer(row)
                PurchaseGrid.SelectedIndex = rowIndex
                PurchaseGrid.CurrentCell = New DataGridCellInfo(row.Item, cell.Column)
                cell.Focus()
                PurchaseGrid.BeginEdit()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when a cell's editor is created: it asks the row view model to refresh its purities
    ''' list, then sets up either a combo box or a text box editor.
    ''' </summary>
    Private Sub PurchaseGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        Dim VM As Retail_PurchaseViewModel = TryCast(e.Row.Item, Retail_PurchaseViewModel)
        If VM IsNot Nothing Then VM.UpdateRowPuritiesList()
        Dim comboBox As ComboBox = TryCast(e.EditingElement, ComboBox)
        ' Template columns can wrap the editor in another element, so the visual tree is searched
        ' when the editing element itself is not the control.
        If comboBox Is Nothing Then comboBox = Me.FindVisualChild(Of ComboBox)(e.EditingElement)

        If comboBox IsNot Nothing Then
            ' Each handler is removed before it is added, so a combo box that is prepared for edit
            ' again still has exactly one subscription and a key press is not handled twice.
            RemoveHandler comboBox.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
            AddHandler comboBox.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
            RemoveHandler comboBox.DropDownClosed, AddressOf ComboBox_DropDownClosed
            AddHandler comboBox.DropDownClosed, AddressOf ComboBox_DropDownClosed

            ' Closes the dropdown when the editor is unloaded, so the list does not stay open
            ' after the cell leaves edit mode.
            AddHandler comboBox.Unloaded, New RoutedEventHandler(Sub(s, ev)
                                                                      Dim cmb = TryCast(s, ComboBox)
                                                                      If cmb IsNot Nothing Then cmb.IsDropDownOpen = False
                                                                  End Sub)

            ' Deferred to Input priority so the editor is in the tree first; the
            ' IsKeyboardFocusWithin check stops the list from opening if focus has already left
            ' the grid, for example after a screen switch.
            Dispatcher.BeginInvoke(Sub()
                                       If Me.IsVisible AndAlso Me.PurchaseGrid IsNot Nothing AndAlso Me.PurchaseGrid.IsKeyboardFocusWithin Then
                                           comboBox.Focus()
                                           comboBox.IsDropDownOpen = True
                                       End If
                                   End Sub, System.Windows.Threading.DispatcherPriority.Input)
            ' Combo box editors stop here and skip the text box setup below.
            Return
        End If

        ' Handle TextBox Focus to ensure Typing works
        Dim textBox As TextBox = TryCast(e.EditingElement, TextBox)
        If textBox Is Nothing Then textBox = Me.FindVisualChild(Of TextBox)(e.EditingElement)

        ' Selecting all the text means the first key typed replaces the old value instead of being
        ' added to it.
        If textBox IsNot Nothing Then
            textBox.Focus()
            textBox.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Pushes the combo box's Text to its source as soon as the list closes, so a pick from the
    ''' list reaches the row without waiting for the cell commit.
    ''' </summary>
    Private Sub ComboBox_DropDownClosed(sender As Object, e As EventArgs)
        Dim cmb = TryCast(sender, ComboBox)
        If cmb IsNot Nothing Then
            Dim be = cmb.GetBindingExpression(ComboBox.TextProperty)
            If be IsNot Nothing Then
                be.UpdateSource()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keyboard handling inside a combo box editor: Enter and Tab commit and move on, Up and Down
    ''' open the list, and Escape closes an open list.
    ''' </summary>
    Private Sub ComboBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        Dim cmb = TryCast(sender, ComboBox)

        If cmb IsNot Nothing Then

            ' When user presses Enter or Tab, manually commit the edit
            If e.Key = Key.Enter OrElse e.Key = Key.Tab Then

                Dim grid = Me.FindVisualParent(Of DataGrid)(cmb)
                If grid IsNot Nothing Then
                    ' Text, SelectedItem and SelectedValue are pushed in turn so that whichever
                    ' one is bound reaches the row before ItemName is checked; any that is not
                    ' bound is skipped.
                    Dim be = cmb.GetBindingExpression(ComboBox.TextProperty)
                    If be IsNot Nothing Then
                        be.UpdateSource()
                    End If

                    ' Also update SelectedItem/SelectedValue
                    Dim beSel = cmb.GetBindingExpression(Selector.SelectedItemProperty)
                    If beSel IsNot Nothing Then
                        beSel.UpdateSource()
                    End If

                    Dim beVal = cmb.GetBindingExpression(Selector.SelectedValueProperty)
                    If beVal IsNot Nothing Then
                        beVal.UpdateSource()
                    End If

                    ' The row is read from grid.SelectedItem, which the navigation code keeps on
                    ' the edited row. A blank ItemName swallows the key and reopens the list, so
                    ' the user stays in the combo box until a name is chosen.
                    Dim currentRow = TryCast(grid.SelectedItem, Retail_PurchaseViewModel)
                    If currentRow IsNot Nothing AndAlso String.IsNullOrWhiteSpace(currentRow.ItemName) Then
                        e.Handled = True
                        cmb.IsDropDownOpen = True
                        Return
                    End If

                    ' Otherwise the list is closed, the cell is committed and focus moves forward
                    ' with the same navigation the grid uses for Enter.
                    e.Handled = True
                    cmb.IsDropDownOpen = False
                    grid.CommitEdit(DataGridEditingUnit.Cell, True)
                    NavigateToNextEditableCell(grid)
                End If
            ElseIf e.Key = Key.Down OrElse e.Key = Key.Up Then
                ' The key is not marked handled, so once the list is open the combo box also uses
                ' the same press to move its selection.
                If Not cmb.IsDropDownOpen Then cmb.IsDropDownOpen = True
            ElseIf e.Key = Key.Escape AndAlso cmb.IsDropDownOpen Then
                cmb.IsDropDownOpen = False
                e.Handled = True
                ' Do not cancel row edit, just close dropdown
            End If
        End If
    End Sub

    ''' <summary>
    ''' A typed value that does not match a list item still has to reach the row, so the combo box
    ''' Text is pushed to its source before the cell edit closes.
    ''' </summary>
    Private Sub PurchaseGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        ' Only force update if committing edit (Enter), do nothing if cancelled (Escape)
        ' This ensures Escape preserves typed text and closes dropdown
        If e.EditAction = DataGridEditAction.Commit AndAlso TypeOf sender Is DataGrid AndAlso TypeOf e.Row.Item Is Retail_PurchaseViewModel Then
            Dim comboBox As ComboBox = TryCast(e.EditingElement, ComboBox)
            If comboBox Is Nothing Then comboBox = Me.FindVisualChild(Of ComboBox)(e.EditingElement)
            If comboBox IsNot Nothing Then
                Dim be = comboBox.GetBindingExpression(ComboBox.TextProperty)
                If be IsNot Nothing Then
                    be.UpdateSource()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decides which key presses start editing an idle cell. Space, other punctuation and function
    ''' keys are not included, so they keep the grid's usual behaviour.
    ''' </summary>
    Private Function IsTypingKey(key As System.Windows.Input.Key) As Boolean
        ' Check for Letters (A-Z)
        If key >= System.Windows.Input.Key.A AndAlso key <= System.Windows.Input.Key.Z Then Return True
        ' Check for Numbers (0-9) on Main keyboard
        If key >= System.Windows.Input.Key.D0 AndAlso key <= System.Windows.Input.Key.D9 Then Return True
        ' Check for Numbers (0-9) on Numpad
        If key >= System.Windows.Input.Key.NumPad0 AndAlso key <= System.Windows.Input.Key.NumPad9 Then Return True
        ' Check for Backspace, Decimal point and Minus
        If key = System.Windows.Input.Key.Back OrElse key = System.Windows.Input.Key.Decimal OrElse key = System.Windows.Input.Key.OemPeriod OrElse key = System.Windows.Input.Key.OemMinus OrElse key = System.Windows.Input.Key.Subtract Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Builds the character from the Key enum name. Letter keys are single letters and come back
    ''' lower case, so Key.G gives "g" whatever the Shift or Caps Lock state. Digit key names end in
    ''' the digit, so Key.D7 gives "7" and Key.NumPad3 gives "3". Any other key falls through to an
    ''' empty result.
    ''' </summary>
    Private Function GetCharFromKey(key As System.Windows.Input.Key) As String
        ' Basic Letter Mapping
        If key >= System.Windows.Input.Key.A AndAlso key <= System.Windows.Input.Key.Z Then Return key.ToString().ToLower()
        If key >= System.Windows.Input.Key.D0 AndAlso key <= System.Windows.Input.Key.D9 Then Return key.ToString().Substring(key.ToString().Length - 1)
        If key >= System.Windows.Input.Key.NumPad0 AndAlso key <= System.Windows.Input.Key.NumPad9 Then Dim s = key.ToString() : Return s.Substring(s.Length - 1)
        If key = System.Windows.Input.Key.OemPeriod OrElse key = System.Windows.Input.Key.Decimal Then Return "."
        If key = System.Windows.Input.Key.OemMinus OrElse key = System.Windows.Input.Key.Subtract Then Return "-"
        Return ""
    End Function

    ''' <summary>
    ''' Routes grid keys three ways: typing on an idle cell starts an edit seeded with that key,
    ''' Enter begins or commits an edit, and arrows commit and move, unless the focused editor needs
    ''' the key itself.
    ''' </summary>
    Private Sub PurchaseGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim grid As DataGrid = TryCast(sender, DataGrid)
        If grid Is Nothing Then Return

        ' Handle Typing on Non-Editing Cell
        If IsTypingKey(e.Key) AndAlso (System.Windows.Input.Keyboard.Modifiers And (System.Windows.Input.ModifierKeys.Control Or System.Windows.Input.ModifierKeys.Alt)) = System.Windows.Input.ModifierKeys.None Then
            Dim cellInfo = grid.CurrentCell
            If cellInfo.Column IsNot Nothing Then
                ' The row comes from SelectedItem and the column from CurrentCell, so this depends
                ' on the navigation helpers setting both together.
                Dim rowIdx = grid.Items.IndexOf(grid.SelectedItem)
                Dim colIdx = grid.Columns.IndexOf(cellInfo.Column)
                Dim cell = GetCell(grid, rowIdx, colIdx)

                ' The key is swallowed and the edit starts, but the editor only exists later, so
                ' the character is put in on the dispatcher. For example, pressing 5 on an idle
                ' cell showing 12.5 leaves the text box holding "5" with the caret after it, while
                ' Backspace empties it.
                If cell IsNot Nothing AndAlso Not cell.IsEditing Then
                    e.Handled = True
                    grid.BeginEdit()
                    Dim ch As String = GetCharFromKey(e.Key)
                    Dim handleBackspace As Boolean = (e.Key = Key.Back)

                    Dispatcher.BeginInvoke(Sub()
                                               Dim txtBox = FindVisualChild(Of TextBox)(cell)
                                               If txtBox IsNot Nothing Then
                                                   txtBox.Focus()
                                                   If handleBackspace Then
                                                       txtBox.Text = ""
                                                   Else
                                                       txtBox.Text = ch
                                                       txtBox.CaretIndex = txtBox.Text.Length
                                                   End If
                                               Else
                                                   ' A cell without a text box may hold a combo box; it
                                                   ' gets the typed character as its Text, and a key
                                                   ' that gives no character leaves the Text as it is.
                                                   Dim cmb = Me.FindVisualChild(Of ComboBox)(cell)
                                                   If cmb IsNot Nothing Then
                                                       ' Focus the ComboBox and pass on the typed character
                                                       cmb.Focus()
                                                       If Not String.IsNullOrEmpty(ch) Then cmb.Text = ch
                                                   End If
                                               End If
                                           End Sub, System.Windows.Threading.DispatcherPriority.Input)
                    Return
                End If
            End If
        End If

        ' On a cell that is not editing, Enter only opens the editor and focuses or selects its
        ' content; it does not move.
        If e.Key = Key.Enter OrElse e.Key = Key.Return Then
            Dim cInfo = grid.CurrentCell

            ' If the cell is NOT editing: Begin Edit instead of Navigate
            If cInfo.Column IsNot Nothing Then
                Dim rowIdx = grid.Items.IndexOf(grid.SelectedItem)
                Dim colIdx = grid.Columns.IndexOf(cInfo.Column)
                Dim cell = GetCell(grid, rowIdx, colIdx)

                If cell IsNot Nothing AndAlso Not cell.IsEditing Then
                    e.Handled = True
                    grid.BeginEdit()

                    ' Defer to allow Edit UI to show if needed, but safe to just focus
                    Dispatcher.BeginInvoke(Sub()
                                               Dim txtBox = FindVisualChild(Of TextBox)(cell)
                                               If txtBox IsNot Nothing Then
                                                   txtBox.Focus()
                                                   txtBox.SelectAll()
                                               Else
                                                   ' Try ComboBox
                                                   Dim cmb = Me.FindVisualChild(Of ComboBox)(cell)
                                                   If cmb IsNot Nothing Then cmb.Focus()
                                               End If
                                           End Sub, System.Windows.Threading.DispatcherPriority.Input)
                    Return
                End If
            End If

            ' If editing, process Enter logic
            e.Handled = True
            Dim activeElement = TryCast(Keyboard.FocusedElement, UIElement)
            If activeElement IsNot Nothing Then
                Dim comboBox = Me.FindVisualParent(Of ComboBox)(activeElement)
                If comboBox IsNot Nothing AndAlso comboBox.IsDropDownOpen Then comboBox.IsDropDownOpen = False
            End If

            ' --- STONE ENTRY INTERCEPTION ---
            If cInfo.Column IsNot Nothing AndAlso grid.Columns.IndexOf(cInfo.Column) = 2 Then
                Dim currentRow = TryCast(grid.SelectedItem, Retail_PurchaseViewModel)
                If currentRow IsNot Nothing AndAlso currentRow.IsDiamondCategory Then
                    grid.CommitEdit(DataGridEditingUnit.Cell, True)
                    OpenStoneDetailsWindow(currentRow)
                    Return ' Do not navigate away if stones are to be entered
                End If
            End If
            ' --------------------------------

            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            NavigateToNextEditableCell(grid)

        ElseIf e.Key = Key.Left OrElse e.Key = Key.Right OrElse e.Key = Key.Up OrElse e.Key = Key.Down Then
            ' Check if the focused editor should handle the key itself
            Dim activeData = TryCast(Keyboard.FocusedElement, UIElement)
            ' The owning combo box is looked for on the element itself, on its ancestors, or
            ' through a focused list item's ItemsControl, because focus may sit on a ComboBoxItem
            ' in the open list.
            If activeData IsNot Nothing Then
                Dim cmb = TryCast(activeData, ComboBox)
                If cmb Is Nothing Then cmb = Me.FindVisualParent(Of ComboBox)(activeData)
                If cmb Is Nothing Then
                    Dim listItem = TryCast(activeData, ComboBoxItem)
                    If listItem Is Nothing Then listItem = Me.FindVisualParent(Of ComboBoxItem)(activeData)
                    If listItem IsNot Nothing Then cmb = TryCast(ItemsControl.ItemsControlFromItemContainer(listItem), ComboBox)
                End If
                ' ComboBox handles Up/Down and navigation inside an open dropdown
                If cmb IsNot Nothing AndAlso (e.Key = Key.Up OrElse e.Key = Key.Down OrElse cmb.IsDropDownOpen) Then Return

                ' Check if TextBox caret is at start/end (allowing navigate with Left/Right)
                Dim txt = TryCast(activeData, TextBox)
                ' With text "123", Left with the caret at 1 just moves the caret, while Left at 0
                ' commits and moves to the previous editable cell; Right behaves the same way at
                ' the end of the text.
                If txt IsNot Nothing Then
                    ' If Left and caret not at 0, allow internal move
                    If e.Key = Key.Left AndAlso txt.CaretIndex > 0 Then Return
                    ' If Right and caret not at end, allow internal move
                    If e.Key = Key.Right AndAlso txt.CaretIndex < txt.Text.Length Then Return
                End If
            End If

            ' Up and Down keep the current column, while Left and Right skip read-only and hidden
            ' columns.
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
    End Sub

    ''' <summary>
    ''' Quietly ignores hidden controls and indices out of range. It sets selection and the current
    ''' cell and scrolls the cell into view so its container can be created, then focuses and edits
    ''' on the dispatcher.
    ''' </summary>
    Private Sub FocusAndEditCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer)
        If grid Is Nothing OrElse Not grid.IsVisible OrElse Not Me.IsVisible Then Return
        If rowIdx < 0 OrElse rowIdx >= grid.Items.Count OrElse colIdx < 0 OrElse colIdx >= grid.Columns.Count Then Return
        Dim item = grid.Items(rowIdx)
        grid.SelectedIndex = rowIdx
        grid.SelectedItem = item
        Dim col = grid.Columns(colIdx)
        grid.CurrentCell = New DataGridCellInfo(item, col)
        grid.ScrollIntoView(item, col)

        ' Delayed call to apply focus, ensuring the cell is prepared for editing (allowing PreparingCellForEdit to fire Focus/SelectAll)
        grid.Dispatcher.BeginInvoke(Sub()
                                        If grid.IsVisible AndAlso Me.IsVisible Then
                                            Dim cell = GetCell(grid, rowIdx, colIdx)
                                            If cell IsNot Nothing Then
                                                cell.Focus()
                                            Else
                                                grid.Focus()
                                            End If
                                            grid.BeginEdit() ' Explicitly enter edit mode to trigger PreparingCellForEdit
                                        End If
                                    End Sub, System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' Forward navigation used by Enter, Right, Tab or Enter in a combo box, and the stone dialog.
    ''' It wraps to column 1 of the next row and appends a row after the last one.
    ''' </summary>
    Private Sub NavigateToNextEditableCell(grid As DataGrid)
        Dim cellInfo = grid.CurrentCell
        If cellInfo.Column Is Nothing Then Return

        ' --- Force Focus to Item Name if Current Row is Empty ---
        Dim row = TryCast(grid.SelectedItem, Retail_PurchaseViewModel)
        If row IsNot Nothing AndAlso String.IsNullOrWhiteSpace(row.ItemName) Then
            Dim currentRowidx = grid.Items.IndexOf(grid.SelectedItem)
            If currentRowidx >= 0 Then
                Dim colItemName = grid.Columns(1)
                grid.CurrentCell = New DataGridCellInfo(grid.SelectedItem, colItemName)
                FocusAndEditCell(grid, currentRowidx, 1)
            End If
            Return
        End If
        ' --------------------------------------------------------

        Dim currentCol = grid.Columns.IndexOf(cellInfo.Column)

        ' Column index 13 is treated as the last stop in a row, whatever editable columns follow
        ' it: the next row's column 1 comes next.
        If currentCol = 13 Then
            Dim nextRowIdx = grid.Items.IndexOf(grid.SelectedItem) + 1
            If nextRowIdx < grid.Items.Count Then
                grid.SelectedIndex = nextRowIdx
                Dim nextItem = grid.Items(nextRowIdx)
                Dim colItemName = grid.Columns(1)
                grid.CurrentCell = New DataGridCellInfo(nextItem, colItemName)
                FocusAndEditCell(grid, nextRowIdx, 1)
            Else
                ' On the last row the whole row is committed first so its edits are pushed before
                ' AddPurRow adds a row; the new row is taken to be the final item. For example,
                ' with 3 rows, focus goes to index 2, column 1.
                Dim VM = TryCast(Me.DataContext, Retail_MasterViewModel)
                If VM IsNot Nothing Then
                    grid.CommitEdit(DataGridEditingUnit.Row, True)
                    VM.AddPurRow()
                    Dim newRowIdx = grid.Items.Count - 1
                    If newRowIdx >= 0 Then
                        grid.SelectedIndex = newRowIdx
                        Dim newItem = grid.Items(newRowIdx)
                        Dim colItemName = grid.Columns(1)
                        grid.CurrentCell = New DataGridCellInfo(newItem, colItemName)
                        FocusAndEditCell(grid, newRowIdx, 1)
                    End If
                End If

            End If
            Return
        End If

        ' Scans forward past read-only and hidden columns; from column 3, with column 4 read-only
        ' and column 5 collapsed, it lands on column 6.
        Dim nextColIdx = currentCol + 1
        Dim targetColumnn As DataGridColumn = Nothing
        While nextColIdx < grid.Columns.Count
            Dim col = grid.Columns(nextColIdx)
            If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                targetColumnn = col
                Exit While
            End If
            nextColIdx += 1
        End While

        If targetColumnn IsNot Nothing Then
            Dim currentItem = grid.SelectedItem
            Dim targetColIdx = grid.Columns.IndexOf(targetColumnn)
            grid.CurrentCell = New DataGridCellInfo(currentItem, targetColumnn)
            Dim rowIdx = grid.Items.IndexOf(currentItem)
            FocusAndEditCell(grid, rowIdx, targetColIdx)
        Else
            Dim nextRowIdx = grid.Items.IndexOf(grid.SelectedItem) + 1
            If nextRowIdx < grid.Items.Count Then
                grid.SelectedIndex = nextRowIdx
                Dim nextItem = grid.Items(nextRowIdx)
                Dim colItemName = grid.Columns(1)
                grid.CurrentCell = New DataGridCellInfo(nextItem, colItemName)
                FocusAndEditCell(grid, nextRowIdx, 1)
            Else
                Dim VM = TryCast(Me.DataContext, Retail_MasterViewModel)
                If VM IsNot Nothing Then
                    grid.CommitEdit(DataGridEditingUnit.Row, True)
                    VM.AddPurRow()
                    Dim newRowIdx = grid.Items.Count - 1
                    If newRowIdx >= 0 Then
                        grid.SelectedIndex = newRowIdx
                        Dim newItem = grid.Items(newRowIdx)
                        Dim colItemName = grid.Columns(1)
                        grid.CurrentCell = New DataGridCellInfo(newItem, colItemName)
                        FocusAndEditCell(grid, newRowIdx, 1)
                    End If
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Moves back past read-only and hidden columns. From the first editable column it goes to the
    ''' last editable column of the previous row; on the first row it stays put. It has no ItemName
    ''' check, so Left can leave a row whose name is blank.
    ''' </summary>
    Private Sub NavigateToPreviousEditableCell(grid As DataGrid)
        Dim cellInfo = grid.CurrentCell
        If cellInfo.Column Is Nothing Then Return
        Dim currentCol = grid.Columns.IndexOf(cellInfo.Column)
        Dim prevColIdx = currentCol - 1
        Dim targetColumn As DataGridColumn = Nothing
        While prevColIdx >= 0
            Dim col = grid.Columns(prevColIdx)
            If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                targetColumn = col
                Exit While
            End If
            prevColIdx -= 1
        End While
        If targetColumn IsNot Nothing Then
            Dim currentItem = grid.SelectedItem
            Dim targetColIdx = grid.Columns.IndexOf(targetColumn)
            grid.CurrentCell = New DataGridCellInfo(currentItem, targetColumn)
            Dim rowIdx = grid.Items.IndexOf(currentItem)
            FocusAndEditCell(grid, rowIdx, targetColIdx)
        Else
            Dim prevRowIdx = grid.Items.IndexOf(grid.SelectedItem) - 1
            If prevRowIdx >= 0 Then
                Dim lastCol As DataGridColumn = Nothing
                For i = grid.Columns.Count - 1 To 0 Step -1
                    Dim col = grid.Columns(i)
                    If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                        lastCol = col
                        Exit For
                    End If
                Next
                If lastCol IsNot Nothing Then
                    grid.SelectedIndex = prevRowIdx
                    Dim prevItem = grid.Items(prevRowIdx)
                    Dim targetColIdx = grid.Columns.IndexOf(lastCol)
                    grid.CurrentCell = New DataGridCellInfo(prevItem, lastCol)
                    FocusAndEditCell(grid, prevRowIdx, targetColIdx)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves one row up or down in the same column; a target outside the rows does nothing, so Down
    ''' on the last row never adds a row.
    ''' </summary>
    Private Sub NavigateToVerticalCell(grid As DataGrid, direction As Integer)
        Dim cellInfo = grid.CurrentCell
        If cellInfo.Column Is Nothing Then Return
        Dim colIdx = grid.Columns.IndexOf(cellInfo.Column)
        Dim nextRowIdx = grid.Items.IndexOf(grid.SelectedItem) + direction
        If nextRowIdx >= 0 AndAlso nextRowIdx < grid.Items.Count Then
            grid.SelectedIndex = nextRowIdx
            Dim nextItem = grid.Items(nextRowIdx)
            grid.CurrentCell = New DataGridCellInfo(nextItem, cellInfo.Column)
            FocusAndEditCell(grid, nextRowIdx, colIdx)
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing for indices out of range. Rows and cells may not have containers under
    ''' virtualization, so it scrolls them into view and looks again, and callers treat Nothing as
    ''' no cell found.
    ''' </summary>
    Private Function GetCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer) As DataGridCell
        If grid Is Nothing OrElse rowIdx < 0 OrElse rowIdx >= grid.Items.Count OrElse colIdx < 0 OrElse colIdx >= grid.Columns.Count Then Return Nothing
        Dim row = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        If row Is Nothing Then
            grid.ScrollIntoView(grid.Items(rowIdx))
            row = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        End If
        If row IsNot Nothing Then
            Dim presenter = FindVisualChild(Of DataGridCellsPresenter)(row)
            If presenter IsNot Nothing Then
                Dim cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                If cell Is Nothing Then
                    grid.ScrollIntoView(row.Item, grid.Columns(colIdx))
                End If
                Return TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Depth-first search that checks each child before that child's own children and returns the
    ''' first match; the starting element itself is never tested.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(obj As DependencyObject) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child = VisualTreeHelper.GetChild(obj, i)

            ' Check if found
            If child IsNot Nothing AndAlso TypeOf child Is T Then
                Return CType(child, T)
            End If

            ' Recurse
            Dim childResult = FindVisualChild(Of T)(child)
            If childResult IsNot Nothing Then
                Return childResult
            End If
        Next

        ' Not found
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts at the parent, so the starting element is never returned even if it is of type T;
    ''' callers that need it test it first with TryCast.
    ''' </summary>
    Private Function FindVisualParent(Of T As DependencyObject)(obj As DependencyObject) As T
        obj = VisualTreeHelper.GetParent(obj)
        While obj IsNot Nothing
            If TypeOf obj Is T Then
                Return CType(obj, T)
            End If
            obj = VisualTreeHelper.GetParent(obj)
        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' Shows the stone entry dialog modally, owned by this window and built from the row's
    ''' StonesCollection. Only a True result writes the dialog's stones back to the row, so
    ''' cancelling keeps the old ones.
    ''' </summary>
    Private Sub OpenStoneDetailsWindow(row As Retail_PurchaseViewModel)
        Dim stoneWin As New Retail_PurStone(row.StonesCollection)
        stoneWin.Owner = Window.GetWindow(Me)

        If stoneWin.ShowDialog() = True Then
            row.UpdateStones(stoneWin.StonesCollection)
        End If

        ' Navigate to Next Cell after closing stone window
        Dispatcher.BeginInvoke(Sub()
                                   NavigateToNextEditableCell(PurchaseGrid)
                               End Sub, System.Windows.Threading.DispatcherPriority.Input)

    End Sub

    ''' <summary>
    ''' Walks the whole visual tree under parent and closes every combo box list it finds; only
    ''' combo boxes that exist as rendered elements are reached.
    ''' </summary>
    Private Sub CloseAllComboBoxDropdowns(parent As DependencyObject)
        ' Helper to close ComboBox dropdowns when performing grid actions
        If parent Is Nothing Then Return

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim cmb = TryCast(child, ComboBox)
            If cmb IsNot Nothing Then
                cmb.IsDropDownOpen = False
            End If
            CloseAllComboBoxDropdowns(child)
        Next
    End Sub
End Class

' Code-behind for a sales-return grid that is run almost entirely from the keyboard. It keeps at
' least one return row in the Retail_MasterViewModel DataContext, starts each visit in the Barcode
' cell (column index 1), and turns typing, Enter, Tab and arrow keys into cell edits, commits and
' moves. A keystroke enters through the grid's PreviewKeyDown or a combobox editor's
' PreviewKeyDown and is committed with CommitEdit. CellEditEnding then pushes the barcode into the
' row's Retail_SalesViewModel, and NavigateToNextEditableCell picks the next cell from that row's
' IsBarcodeScanned, LastBarcodeLookupFailed, Barcode and Stwt values. Every move ends in
' FocusAndEditCell, which sets selection and CurrentCell right away but defers focus and BeginEdit
' to the dispatcher, because row containers may not exist yet. The hide and unload handlers cancel
' the open row edit and close every combobox dropdown so that nothing stays open while the screen
' is off.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class Retail_SalesReturn
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Loaded can run while the control is not visible; in that case no row is seeded and no focus
    ''' is taken, and only the cleanup runs, so an edit started earlier is discarded and no dropdown
    ''' popup stays open.
    ''' </summary>
    Private Sub Retail_SalesReturn_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Me.IsVisible Then
            EnsureDefaultRowAndFocus()
        Else
            ' If loaded but hidden, ensure we clean up
            If SReturnGrid IsNot Nothing Then
                SReturnGrid.CancelEdit(DataGridEditingUnit.Row)
                CloseAllComboBoxDropdowns(SReturnGrid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' This runs on every show and hide after loading. Showing re-seeds the grid and refocuses the
    ''' Barcode cell. Hiding calls CancelEdit on the row, which drops uncommitted cell values
    ''' instead of committing them while off-screen.
    ''' </summary>
    Private Sub UserControl_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If Me.IsVisible Then
            EnsureDefaultRowAndFocus()
        Else
            ' Screen hidden: cleanup
            If SReturnGrid IsNot Nothing Then
                SReturnGrid.CancelEdit(DataGridEditingUnit.Row)
                CloseAllComboBoxDropdowns(SReturnGrid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unloading does the same cleanup as hiding, so an editor torn down with the control does not
    ''' leave an edit pending or a dropdown open.
    ''' </summary>
    Private Sub Retail_SalesReturn_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If SReturnGrid IsNot Nothing Then
            SReturnGrid.CancelEdit(DataGridEditingUnit.Row)
            CloseAllComboBoxDropdowns(SReturnGrid)
        End If
    End Sub

    ''' <summary>
    ''' AddRtnRow is called only when the row collection is empty, so showing the screen again keeps
    ''' rows already entered. If the DataContext is not a Retail_MasterViewModel, no row is created,
    ''' but focusing is still attempted.
    ''' </summary>
    Private Sub EnsureDefaultRowAndFocus()
        If Not Me.IsVisible Then Return

        Dim vm As Retail_MasterViewModel = TryCast(Me.DataContext, Retail_MasterViewModel)
        If vm IsNot Nothing Then
            If vm.SReturnRows.Count = 0 Then
                vm.AddRtnRow()
            End If
        End If

        FocusBarcodeCell()
    End Sub

    ''' <summary>
    ''' The work is deferred to Loaded priority so the grid has had a chance to generate its rows.
    ''' Visibility and the empty-row check are repeated inside the callback because either may have
    ''' changed between scheduling and running.
    ''' </summary>
    Private Sub FocusBarcodeCell()
        If Not Me.IsVisible Then Return

        Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                 If Not Me.IsVisible Then Return

                                                 Dim vm As Retail_MasterViewModel = TryCast(Me.DataContext, Retail_MasterViewModel)
                                                 If vm IsNot Nothing Then
                                                     If vm.SReturnRows.Count = 0 Then
                                                         vm.AddRtnRow()
                                                     End If
                                                 End If

                                                 If SReturnGrid IsNot Nothing AndAlso SReturnGrid.Items.Count > 0 Then
                                                     Dim firstItem = SReturnGrid.Items(0)
                                                     ' Column index 1 is treated as the Barcode column
                                                     ' throughout this file, so reordering the grid's
                                                     ' columns changes where every navigation rule lands.
                                                     Dim barcodeColumn = SReturnGrid.Columns(1) ' Column[Barcode]

                                                     SReturnGrid.SelectedIndex = 0
                                                     SReturnGrid.CurrentCell = New DataGridCellInfo(firstItem, barcodeColumn)

                                                     ' Use the robust method to start editing
                                                     FocusAndEditCell(SReturnGrid, 0, 1)
                                                 End If
                                             End Sub), System.Windows.Threading.DispatcherPriority.Loaded)
    End Sub

    ''' <summary>
    ''' Both close buttons hand closing to the view model and do nothing when the DataContext is not
    ''' a Retail_MasterViewModel.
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
    ''' On rows whose IsRowReadOnly is true, only the column whose header text is exactly "Barcode"
    ''' may enter edit mode. Columns with no header are never cancelled, because the match is by
    ''' header string and not by index.
    ''' </summary>
    Private Sub SReturnGrid_BeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs)
        Dim row As Retail_SalesViewModel = TryCast(e.Row.Item, Retail_SalesViewModel)
        If row IsNot Nothing Then
            ' Validate via ViewModel helper
            If row.IsRowReadOnly Then
                If e.Column.Header IsNot Nothing AndAlso e.Column.Header.ToString() <> "Barcode" Then
                    e.Cancel = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' This gives single-click editing. Clicks inside a Button, a ToggleButton (such as a combobox
    ''' arrow) or a Popup are left to those controls. A click on an editable cell that is not
    ''' already editing selects its row, makes the cell current and starts the edit at once, instead
    ''' of the grid's default two-step click.
    ''' </summary>
    Private Sub SReturnGrid_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Ensure we are clicking on a cell, not a button or dropdown that shouldn't trigger edit
        Dim dependencyObject = TryCast(e.OriginalSource, DependencyObject)
        If dependencyObject Is Nothing Then
            Return
        End If

        ' If the click is on a DataGridCell but we are not in edit mode, start editing on single click
        If FindVisualParent(Of Button)(dependencyObject) Is Nothing AndAlso
           FindVisualParent(Of Primitives.ToggleButton)(dependencyObject) Is Nothing AndAlso
           FindVisualParent(Of Primitives.Popup)(dependencyObject) Is Nothing Then

            Dim cell As DataGridCell = FindVisualParent(Of DataGridCell)(dependencyObject)
            If cell IsNot Nothing AndAlso Not cell.IsEditing AndAlso Not cell.IsReadOnly Then
                ' Get the row and column
                Dim row As DataGridRow = FindVisualParent(Of DataGridRow)(cell)
                If row IsNot Nothing Then
                    Dim rowIndex = SReturnGrid.ItemContainerGenerator.IndexFromContainer(row)
                    SReturnGrid.SelectedIndex = rowIndex
                    SReturnGrid.CurrentCell = New DataGridCellInfo(row.Item, cell.Column)
                    cell.Focus()
                    SReturnGrid.BeginEdit()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' This runs each time a cell's editor is created or reused. Comboboxes are looked for either
    ''' as the editor itself or nested in a template. Each handler is removed before it is added, so
    ''' an editor prepared more than once still gets a single PreviewKeyDown and a single
    ''' DropDownClosed handler.
    ''' </summary>
    Private Sub SReturnGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        Dim combo As ComboBox = TryCast(e.EditingElement, ComboBox)
        If combo Is Nothing Then
            combo = FindVisualChild(Of ComboBox)(e.EditingElement)
        End If

        If combo IsNot Nothing Then
            ' Ensure handlers are only added once.
            RemoveHandler combo.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
            ' Add handler to combobox
            AddHandler combo.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
            ' Update the source when the dropdown closes
            RemoveHandler combo.DropDownClosed, AddressOf ComboBox_DropDownClosed
            AddHandler combo.DropDownClosed, AddressOf ComboBox_DropDownClosed
            ' Close the dropdown when the editor unloads
            AddHandler combo.Unloaded, Sub(s, ev)
                                           Dim cb = TryCast(s, ComboBox)
                                           If cb IsNot Nothing Then cb.IsDropDownOpen = False
                                       End Sub
            ' The dropdown is opened at Input priority, and only if the grid still holds keyboard
            ' focus, so an editor prepared after focus has moved elsewhere does not pop open.
            Dispatcher.BeginInvoke(Sub()
                                       If Me.IsVisible AndAlso SReturnGrid IsNot Nothing AndAlso SReturnGrid.IsKeyboardFocusWithin Then
                                           combo.Focus()
                                           combo.IsDropDownOpen = True
                                       End If
                                   End Sub, System.Windows.Threading.DispatcherPriority.Input)
        Else
            ' Handle standard TextBox for focus and selection
            Dim txt As TextBox = TryCast(e.EditingElement, TextBox)
            If txt Is Nothing Then
                txt = FindVisualChild(Of TextBox)(e.EditingElement)
            End If
            If txt IsNot Nothing Then
                txt.Focus()
                txt.SelectAll()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pushes the Text binding to the row as soon as the dropdown closes, so a value picked with
    ''' the mouse reaches the source without waiting for the cell commit. SelectedItem and
    ''' SelectedValue bindings are not pushed here.
    ''' </summary>
    Private Sub ComboBox_DropDownClosed(sender As Object, e As EventArgs)
        Dim combo As ComboBox = TryCast(sender, ComboBox)
        If combo IsNot Nothing Then
            Dim bindingExpr = combo.GetBindingExpression(ComboBox.TextProperty)
            If bindingExpr IsNot Nothing Then
                bindingExpr.UpdateSource()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enter and Tab push the Text, SelectedItem and SelectedValue bindings, each only if it is
    ''' bound, then close the dropdown, commit the cell and move on through the same
    ''' NavigateToNextEditableCell path as Enter in a text cell. These keys are marked handled only
    ''' when the combobox sits inside a DataGrid.
    ''' </summary>
    Private Sub ComboBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim combo As ComboBox = TryCast(sender, ComboBox)
        If combo Is Nothing Then
            Return
        End If

        If e.Key = Key.Enter OrElse e.Key = Key.Tab Then
            Dim dg = FindVisualParent(Of DataGrid)(combo)
            If dg IsNot Nothing Then
                Dim bindingExpr = combo.GetBindingExpression(ComboBox.TextProperty)
                If bindingExpr IsNot Nothing Then
                    bindingExpr.UpdateSource()
                End If

                Dim selectedBinding = combo.GetBindingExpression(Primitives.Selector.SelectedItemProperty)
                If selectedBinding IsNot Nothing Then
                    selectedBinding.UpdateSource()
                End If

                Dim selectedValueBinding = combo.GetBindingExpression(Primitives.Selector.SelectedValueProperty)
                If selectedValueBinding IsNot Nothing Then
                    selectedValueBinding.UpdateSource()
                End If
                e.Handled = True
                combo.IsDropDownOpen = False
                dg.CommitEdit(DataGridEditingUnit.Cell, True)
                NavigateToNextEditableCell(dg)
                Return
            End If
        ElseIf e.Key = Key.Down OrElse e.Key = Key.Up Then
            ' Open dropdown on Up/Down arrow if closed
            If Not combo.IsDropDownOpen Then
                combo.IsDropDownOpen = True
            End If
        ElseIf e.Key = Key.Escape Then
            ' Escape is consumed only while the dropdown is open, so the first Escape just closes
            ' the list. A second Escape is left unhandled and can reach the grid.
            If combo.IsDropDownOpen Then
                combo.IsDropDownOpen = False
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only on commits, never on cancels. Any combobox Text binding is pushed first, so the
    ''' row already holds the chosen text before the barcode logic reads it.
    ''' </summary>
    Private Sub SReturnGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        If e.EditAction = DataGridEditAction.Commit AndAlso TypeOf sender Is DataGrid Then
            Dim row As Retail_SalesViewModel = TryCast(e.Row.Item, Retail_SalesViewModel)
            If row IsNot Nothing Then
                ' Ensure source is updated before triggering barcode logic
                Dim combo As ComboBox = TryCast(e.EditingElement, ComboBox)
                If combo Is Nothing Then
                    combo = FindVisualChild(Of ComboBox)(e.EditingElement)
                End If
                If combo IsNot Nothing Then
                    Dim bindingExpr = combo.GetBindingExpression(ComboBox.TextProperty)
                    If bindingExpr IsNot Nothing Then
                        bindingExpr.UpdateSource()
                    End If
                End If

                ' Barcode column: apply the typed barcode
                If e.Column.Header IsNot Nothing AndAlso e.Column.Header.ToString() = "Barcode" Then
                    Dim txt As TextBox = TryCast(e.EditingElement, TextBox)
                    If txt IsNot Nothing Then
                        Dim text As String = txt.Text.Trim()
                        If String.IsNullOrEmpty(text) OrElse text = "0" Then
                            txt.Text = ""
                            row.LastBarcodeLookupFailed = False
                            row.Barcode = ""
                            row.IsManual = True
                            row.UpdateRowMetalsList()
                        Else
                            row.Barcode = text
                            If Not row.IsBarcodeScanned Then
                                txt.Text = ""
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Moves to the Barcode cell of the row after SelectedItem. If SelectedItem is not in the list,
    ''' IndexOf gives -1 and the first row is chosen. With 3 rows and index 2 selected, nextIdx is
    ''' 3, which is not below the count of 3, so a new row is added instead.
    ''' </summary>
    Private Sub NavigateToNextBarcodeRow(grid As DataGrid)
        ' Move to the Barcode column of the row after the selected one
        Dim currentIdx = grid.Items.IndexOf(grid.SelectedItem)
        Dim nextIdx = currentIdx + 1
        If nextIdx < grid.Items.Count Then
            ' Focus the next actual data row
            FocusAndEditCell(grid, nextIdx, 1)
        Else
            Dim vm As Retail_MasterViewModel = TryCast(Me.DataContext, Retail_MasterViewModel)
            If vm IsNot Nothing Then
                ' Commit the current row before adding a new one
                grid.CommitEdit(DataGridEditingUnit.Row, True)
                vm.AddRtnRow()
                Dim barcodeColIdx = 1
                Dim newIdx = grid.Items.Count - 1
                If newIdx >= 0 Then
                    FocusAndEditCell(grid, newIdx, barcodeColIdx)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts as typing: letters, top-row and numpad digits, Backspace, decimal point or period,
    ''' and minus. Anything held with Ctrl returns False so shortcuts keep their normal handling.
    ''' Shift is not checked.
    ''' </summary>
    Private Function IsTypingKey(pressedKey As Key) As Boolean
        ' Ctrl shortcuts are left to their normal handling
        If (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then Return False
        ' Alphanumeric keys, numpad digits, Backspace, decimal point and minus
        If (pressedKey >= Key.A AndAlso pressedKey <= Key.Z) OrElse
           (pressedKey >= Key.D0 AndAlso pressedKey <= Key.D9) OrElse
           (pressedKey >= Key.NumPad0 AndAlso pressedKey <= Key.NumPad9) OrElse
           (pressedKey = Key.Back OrElse pressedKey = Key.Decimal OrElse pressedKey = Key.OemPeriod OrElse pressedKey = Key.OemMinus OrElse pressedKey = Key.Subtract) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Letters are always returned in lower case, because Shift is ignored. Digits are the last
    ''' character of the enum name, so Key.D7 ("D7") gives "7" and Key.NumPad3 gives "3". Backspace
    ''' and any unlisted key give an empty string.
    ''' </summary>
    Private Function GetCharFromKey(pressedKey As Key) As String
        If pressedKey >= Key.A AndAlso pressedKey <= Key.Z Then
            Return pressedKey.ToString().ToLower()
        ElseIf pressedKey >= Key.D0 AndAlso pressedKey <= Key.D9 Then
            Dim s = pressedKey.ToString()
            Return s.Substring(s.Length - 1)
        ElseIf pressedKey >= Key.NumPad0 AndAlso pressedKey <= Key.NumPad9 Then
            Dim s = pressedKey.ToString()
            Return s.Substring(s.Length - 1)
        ElseIf pressedKey = Key.Decimal OrElse pressedKey = Key.OemPeriod Then
            Return "."
        ElseIf pressedKey = Key.OemMinus OrElse pressedKey = Key.Subtract Then
            Return "-"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' On a cell that is not editing, a typing key is consumed, the edit starts, and the deferred
    ''' callback replaces the editor text with the typed character and puts the caret at its end. A
    ''' digit typed on a cell showing 42 therefore starts the value over with that digit. Backspace
    ''' starts from an empty box. A combobox gets the character only when one was mapped.
    ''' </summary>
    Private Sub SReturnGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim dg As DataGrid = TryCast(sender, DataGrid)
        If dg IsNot Nothing Then
            ' Handle typing or Backspace to enter edit mode on the current cell
            If IsTypingKey(e.Key) Then
                Dim cellInfo = dg.CurrentCell
                If cellInfo.Column IsNot Nothing Then
                    ' The row index comes from SelectedItem rather than CurrentCell.Item; the
                    ' navigation helpers set both together, so they point at the same row.
                    Dim rowIdx = dg.Items.IndexOf(dg.SelectedItem)
                    Dim colIdx = dg.Columns.IndexOf(cellInfo.Column)
                    Dim cell = GetCell(dg, rowIdx, colIdx)

                    If cell IsNot Nothing AndAlso Not cell.IsEditing Then
                        e.Handled = True
                        dg.BeginEdit()
                        Dim typedChar = GetCharFromKey(e.Key)
                        Dim isBackspace = (e.Key = Key.Back)
                        Dispatcher.BeginInvoke(Sub()
                                                   Dim txtBox = FindVisualChild(Of TextBox)(cell)
                                                   If txtBox IsNot Nothing Then
                                                       txtBox.Focus()
                                                       If isBackspace Then
                                                           txtBox.Text = "" ' Start fresh on Backspace
                                                       Else
                                                           txtBox.Text = typedChar
                                                           txtBox.CaretIndex = txtBox.Text.Length
                                                       End If
                                                   Else
                                                       Dim cmb = FindVisualChild(Of ComboBox)(cell)
                                                       If cmb IsNot Nothing Then
                                                           cmb.Focus()
                                                           If Not String.IsNullOrEmpty(typedChar) Then
                                                               cmb.Text = typedChar
                                                           End If
                                                       End If
                                                   End If
                                               End Sub, System.Windows.Threading.DispatcherPriority.Input)
                        Return
                    End If
                End If
            End If

            ' Handle F1 to Edit Barcode
            If e.Key = Key.F1 Then
                Dim cellInfo = dg.CurrentCell
                If cellInfo.Column IsNot Nothing AndAlso dg.Columns.IndexOf(cellInfo.Column) = 7 Then
                    Dim row = TryCast(dg.SelectedItem, Retail_SalesViewModel)
                    If row IsNot Nothing AndAlso row.IsBarcodeScanned AndAlso row.CheckCanEditForBarcode() Then
                        e.Handled = True
                        OpenEditBarcodeWindow(row)
                        Return
                    End If
                End If
            End If

            ' Handle Enter to trigger CellEditEnding commits
            If e.Key = Key.Enter Then
                Dim cellInfo = dg.CurrentCell
                If cellInfo.Column IsNot Nothing Then
                    Dim rowIdx = dg.Items.IndexOf(dg.SelectedItem)
                    Dim colIdx = dg.Columns.IndexOf(cellInfo.Column)
                    Dim cell = GetCell(dg, rowIdx, colIdx)

                    If cell IsNot Nothing AndAlso Not cell.IsEditing Then
                        e.Handled = True
                        dg.BeginEdit()
                        Dispatcher.BeginInvoke(Sub()
                                                   Dim txtBox = FindVisualChild(Of TextBox)(cell)
                                                   If txtBox IsNot Nothing Then
                                                       txtBox.Focus()
                                                       txtBox.SelectAll()
                                                   Else
                                                       Dim cmb = FindVisualChild(Of ComboBox)(cell)
                                                       If cmb IsNot Nothing Then
                                                           cmb.Focus()
                                                       End If
                                                   End If
                                               End Sub, System.Windows.Threading.DispatcherPriority.Input)
                        Return
                    End If
                End If
                ' This point is also reached when no cell is current. In that case the key is
                ' still consumed, and NavigateToNextEditableCell returns at once because
                ' CurrentCell has no column.
                e.Handled = True
                Dim focusedEl = TryCast(System.Windows.Input.Keyboard.FocusedElement, UIElement)
                If focusedEl IsNot Nothing Then
                    Dim combo = FindVisualParent(Of ComboBox)(focusedEl)
                    If combo IsNot Nothing AndAlso combo.IsDropDownOpen Then
                        combo.IsDropDownOpen = False
                    End If
                End If

                dg.CommitEdit(DataGridEditingUnit.Cell, True)
                NavigateToNextEditableCell(dg)

            ElseIf e.Key = Key.Left OrElse e.Key = Key.Right OrElse e.Key = Key.Up OrElse e.Key = Key.Down Then
                Dim focusedElementArrow = TryCast(System.Windows.Input.Keyboard.FocusedElement, UIElement)
                If focusedElementArrow IsNot Nothing Then
                    Dim combo = FindVisualParent(Of ComboBox)(focusedElementArrow)
                    ' If inside combobox and (Up/Down OR dropdown open), let it do its thing
                    If combo IsNot Nothing AndAlso (e.Key = Key.Up OrElse e.Key = Key.Down OrElse combo.IsDropDownOpen) Then
                        Return
                    End If

                    ' If inside TextBox, let it handle caret movement internally (Left/Right)
                    Dim txtBox = TryCast(focusedElementArrow, TextBox)
                    If txtBox IsNot Nothing Then
                        If (e.Key = Key.Left AndAlso txtBox.CaretIndex > 0) OrElse
                           (e.Key = Key.Right AndAlso txtBox.CaretIndex < txtBox.Text.Length) Then
                            Return
                        End If
                    End If
                End If

                e.Handled = True
                dg.CommitEdit(DataGridEditingUnit.Cell, True)

                Select Case e.Key
                    Case Key.Left
                        NavigateToPreviousEditableCell(dg)
                    Case Key.Right
                        NavigateToNextEditableCell(dg)
                    Case Key.Up
                        NavigateToVerticalCell(dg, -1)
                    Case Key.Down
                        NavigateToVerticalCell(dg, 1)
                End Select
            End If
        End If
    End Sub

    ' Centralized logic to focus and start editing a specific cell
    Private Sub FocusAndEditCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer)
        ' Out-of-range indexes and a hidden grid or control make this a silent no-op, so callers
        ' can pass computed indexes without checking them first. Selection, CurrentCell and
        ' scrolling are applied at once; focus and BeginEdit wait until the scrolled-in row can
        ' have a container.
        If grid Is Nothing OrElse Not grid.IsVisible OrElse Not Me.IsVisible Then Return
        If rowIdx < 0 OrElse rowIdx >= grid.Items.Count Then Return
        If colIdx < 0 OrElse colIdx >= grid.Columns.Count Then Return

        ' 1. Get the item object directly from the collection using the index
        Dim rowItem = grid.Items(rowIdx)

        ' 2. Select the row and Force scroll
        grid.SelectedIndex = rowIdx
        grid.SelectedItem = rowItem
        Dim column = grid.Columns(colIdx)
        grid.CurrentCell = New DataGridCellInfo(rowItem, column)
        grid.ScrollIntoView(rowItem, column)

        ' 3. Dispatcher wait for container and edit mode
        grid.Dispatcher.BeginInvoke(Sub()
                                        ' Visibility is checked again because the screen can be
                                        ' hidden between scheduling and running. If the cell
                                        ' container is still missing, the grid itself is focused,
                                        ' and BeginEdit then applies to CurrentCell.
                                        If grid.IsVisible AndAlso Me.IsVisible Then
                                            Dim cell = GetCell(grid, rowIdx, colIdx)
                                            If cell IsNot Nothing Then
                                                cell.Focus()
                                            Else
                                                grid.Focus()
                                            End If
                                            grid.BeginEdit()
                                        End If
                                    End Sub, System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' Decides where to go after a commit. From the Barcode column there are four cases, in order:
    ''' a scanned row goes to the next row's barcode; a failed lookup re-edits the same barcode; a
    ''' blank or "0" barcode becomes manual entry and goes to column 3; any other barcode stays in
    ''' the Barcode cell. From other columns, the row's last editable column jumps to the next row;
    ''' otherwise the next visible, non-read-only column is used.
    ''' </summary>
    Private Sub NavigateToNextEditableCell(grid As DataGrid)
        Dim cellInfo = grid.CurrentCell
        If cellInfo.Column Is Nothing Then Return

        Dim colIdx = grid.Columns.IndexOf(cellInfo.Column)
        Dim row = TryCast(grid.SelectedItem, Retail_SalesViewModel)
        If row Is Nothing Then Return

        If colIdx = 1 Then
            ' Enter on Barcode column -> jump to next data row (or a new row)
            If row.IsBarcodeScanned Then
                NavigateToNextBarcodeRow(grid)
                Return
            End If

            ' If barcode lookup failed, stay on the same column for the same row
            If row.LastBarcodeLookupFailed Then
                ' The failed-lookup flag is cleared as soon as it is acted on, so the next Enter
                ' on this row is judged on the barcode's state alone.
                row.LastBarcodeLookupFailed = False
                ' Stay on the Barcode column for the same row
                Dim sameRowIdx = grid.Items.IndexOf(row)
                Dim barcodeColumn = grid.Columns(1)
                grid.CurrentCell = New DataGridCellInfo(row, barcodeColumn)
                FocusAndEditCell(grid, sameRowIdx, 1)
                Return
            End If

            ' If the barcode is empty, switch to manual entry and move to column 3
            If String.IsNullOrEmpty(row.Barcode) OrElse row.Barcode = "0" Then
                row.Barcode = ""
                row.IsManual = True
                row.UpdateRowMetalsList()
                ' Barcode field empty: move to column 3
                Dim nextRowIdx = grid.Items.IndexOf(row)
                Dim itemTagColumn = grid.Columns(3)
                grid.CurrentCell = New DataGridCellInfo(row, itemTagColumn)
                FocusAndEditCell(grid, nextRowIdx, 3)
                Return
            End If

            ' Barcode entered but not scanned: stay on the Barcode column
            Dim nextRowIndex = grid.Items.IndexOf(row)
            Dim barcodeColumn2 = grid.Columns(1)
            grid.CurrentCell = New DataGridCellInfo(row, barcodeColumn2)
            FocusAndEditCell(grid, nextRowIndex, 1)
            Return
        End If

        ' Enter on the last editable column jumps to the next row's Barcode column
        Dim isTriggerColumn = False

        ' Stone rows end at column 14, other rows at column 13
        If Decimal.Compare(row.Stwt, 0D) > 0 Then
            If colIdx = 14 Then isTriggerColumn = True
        Else
            If colIdx = 13 Then isTriggerColumn = True
        End If

        If isTriggerColumn Then
            NavigateToNextBarcodeRow(grid)
            Return
        End If

        ' Otherwise, try to move to next editable column
        Dim nextColIdx = colIdx + 1
        Dim nextEditableColumn As DataGridColumn = Nothing
        ' The scan skips read-only and non-visible columns, and skips column 14 on rows without
        ' stone weight. If it runs off the end, the next row's barcode is used instead.
        While nextColIdx < grid.Columns.Count
            Dim col = grid.Columns(nextColIdx)
            If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                ' Skip column 14 for rows without stone weight
                If nextColIdx <> 14 OrElse Decimal.Compare(row.Stwt, 0D) > 0 Then
                    nextEditableColumn = col
                    Exit While
                End If
            End If
            nextColIdx += 1
        End While

        If nextEditableColumn IsNot Nothing Then
            ' Found next editable column in current row
            Dim rowItem = grid.SelectedItem
            Dim nextColIndex = grid.Columns.IndexOf(nextEditableColumn)
            grid.CurrentCell = New DataGridCellInfo(rowItem, nextEditableColumn)
            Dim rowIdx = grid.Items.IndexOf(rowItem)
            FocusAndEditCell(grid, rowIdx, nextColIndex)
        Else
            ' No more editable columns in this row: Move to next row's barcode column
            NavigateToNextBarcodeRow(grid)
        End If
    End Sub

    ''' <summary>
    ''' Within the current row, the backward scan checks only read-only state and visibility when it
    ''' picks the previous column.
    ''' </summary>
    Private Sub NavigateToPreviousEditableCell(grid As DataGrid)
        Dim cellInfo = grid.CurrentCell
        If cellInfo.Column Is Nothing Then Return

        Dim colIdx = grid.Columns.IndexOf(cellInfo.Column)
        Dim prevColIdx = colIdx - 1
        Dim prevEditableColumn As DataGridColumn = Nothing

        While prevColIdx >= 0
            Dim col = grid.Columns(prevColIdx)
            If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                prevEditableColumn = col
                Exit While
            End If
            prevColIdx -= 1
        End While

        If prevEditableColumn IsNot Nothing Then
            Dim rowItem = grid.SelectedItem
            Dim prevColIndex = grid.Columns.IndexOf(prevEditableColumn)
            grid.CurrentCell = New DataGridCellInfo(rowItem, prevEditableColumn)
            Dim rowIdx = grid.Items.IndexOf(rowItem)
            FocusAndEditCell(grid, rowIdx, prevColIndex)
        Else
            ' No more editable columns: Move to previous row's last editable column
            Dim prevRowIdx = grid.Items.IndexOf(grid.SelectedItem) - 1
            If prevRowIdx >= 0 Then
                Dim lastEditableColumn As DataGridColumn = Nothing
                Dim prevRow = TryCast(grid.Items(prevRowIdx), Retail_SalesViewModel)
                For i As Integer = grid.Columns.Count - 1 To 0 Step -1
                    Dim col = grid.Columns(i)
                    ' Skip column 14 for rows without stone weight
                    If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible AndAlso
                       (i <> 14 OrElse prevRow Is Nothing OrElse Decimal.Compare(prevRow.Stwt, 0D) > 0) Then
                        lastEditableColumn = col
                        Exit For
                    End If
                Next
                If lastEditableColumn IsNot Nothing Then
                    grid.SelectedIndex = prevRowIdx
                    Dim rowItem = grid.Items(prevRowIdx)
                    Dim lastColIndex = grid.Columns.IndexOf(lastEditableColumn)
                    grid.CurrentCell = New DataGridCellInfo(rowItem, lastEditableColumn)
                    FocusAndEditCell(grid, prevRowIdx, lastColIndex)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Up and Down keep the same column index. Moving past either end does nothing; unlike Enter on
    ''' the last row, Down never adds a row.
    ''' </summary>
    Private Sub NavigateToVerticalCell(grid As DataGrid, direction As Integer)
        Dim cellInfo = grid.CurrentCell
        If cellInfo.Column Is Nothing Then Return

        Dim colIdx = grid.Columns.IndexOf(cellInfo.Column)
        Dim rowIdx = grid.Items.IndexOf(grid.SelectedItem)
        rowIdx += direction
        If rowIdx >= 0 AndAlso rowIdx < grid.Items.Count Then
            grid.SelectedIndex = rowIdx
            Dim rowItem = grid.Items(rowIdx)
            grid.CurrentCell = New DataGridCellInfo(rowItem, cellInfo.Column)
            FocusAndEditCell(grid, rowIdx, colIdx)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for out-of-range indexes. Because rows and cells may be virtualized, a
    ''' missing row or cell container is scrolled into view and looked up once more at once; it can
    ''' still be Nothing until layout runs, which is why the callers fall back to focusing the grid.
    ''' </summary>
    Private Function GetCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer) As DataGridCell
        If grid Is Nothing OrElse rowIdx < 0 OrElse rowIdx >= grid.Items.Count OrElse colIdx < 0 OrElse colIdx >= grid.Columns.Count Then Return Nothing
        Dim row = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        If row Is Nothing Then
            grid.ScrollIntoView(grid.Items(rowIdx))
            row = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        End If

        If row IsNot Nothing Then
            Dim presenter = FindVisualChild(Of Primitives.DataGridCellsPresenter)(row)
            If presenter IsNot Nothing Then
                Dim cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                If cell Is Nothing Then
                    grid.ScrollIntoView(row.Item, grid.Columns(colIdx))
                    cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                End If
                Return cell
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A depth-first, pre-order search: the first matching descendant in child order wins, and a
    ''' non-matching child's whole subtree is searched before its next sibling. It returns Nothing
    ''' when there is no match.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(obj As DependencyObject) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
            If child IsNot Nothing AndAlso TypeOf child Is T Then
                Return CType(child, T)
            Else
                Dim result = FindVisualChild(Of T)(child)
                If result IsNot Nothing Then Return result
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts from the parent, so the element passed in is never returned even if it is already of
    ''' type T. Only visual parents are followed.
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
    ''' Recurses into every child, including matched comboboxes, so nested comboboxes anywhere under
    ''' the grid are closed as well.
    ''' </summary>
    Private Sub CloseAllComboBoxDropdowns(parent As DependencyObject)
        If parent Is Nothing Then Return
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim combo = TryCast(child, ComboBox)
            If combo IsNot Nothing Then
                combo.IsDropDownOpen = False
            End If
            CloseAllComboBoxDropdowns(child)
        Next
    End Sub

    ''' <summary>
    ''' The dialog is modal and owned by the window hosting this control. Only a True dialog result
    ''' writes the five edited values back to the row; any other result leaves the row unchanged.
    ''' </summary>
    Private Sub OpenEditBarcodeWindow(row As Retail_SalesViewModel)
        Dim editWin As New Retail_EditBar(row)
        editWin.Owner = Window.GetWindow(Me)
        If editWin.ShowDialog() = True Then
            row.UpdateEditedBarcodeValues(editWin.NewGrwt, editWin.NewStwt, editWin.NewSchg, editWin.NewNtwt, editWin.NewMchg)
        End If
    End Sub

End Class

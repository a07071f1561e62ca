Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class Retail_Sales


    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Retail_Sales_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Me.IsVisible Then
            ' Ensure default row exists and focus is set
            EnsureDefaultRowAndFocus()
        Else
            ' Close edit mode
            If SalesGrid IsNot Nothing Then
                ' Hiding or unloading the screen cancels the current row edit, so an uncommitted
                ' cell value is discarded.
                SalesGrid.CancelEdit(DataGridEditingUnit.Row)
                CloseAllComboBoxDropdowns(SalesGrid)
            End If
        End If
    End Sub

    Private Sub UserControl_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If Me.IsVisible Then
            ' When screen becomes visible, ensure default row exists and focus is set
            EnsureDefaultRowAndFocus()
        Else
            ' When screen is hidden, cancel any editing state to prevent dropdowns from being orphaned
            ' Don't change focus - this allows focus to move naturally when clicking menus/funcs
            If SalesGrid IsNot Nothing Then
                SalesGrid.CancelEdit(DataGridEditingUnit.Row)
                ' Close all open ComboBox dropdowns
                CloseAllComboBoxDropdowns(SalesGrid)
            End If
        End If
    End Sub

    Private Sub Retail_Sales_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Clean up when control is unloaded
        If SalesGrid IsNot Nothing Then
            SalesGrid.CancelEdit(DataGridEditingUnit.Row)
            CloseAllComboBoxDropdowns(SalesGrid)
        End If
    End Sub

    Private Sub EnsureDefaultRowAndFocus()
        If Me.IsVisible Then
            Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
            ' The screen always keeps at least one sale line to scan into.
            If vm IsNot Nothing AndAlso vm.SalesRows.Count = 0 Then
                vm.AddSalesRow()
            End If
            FocusBarcodeCell()
        End If
    End Sub

    Private Sub FocusBarcodeCell()
        If Not Me.IsVisible Then Return
        ' Deferred to Loaded priority so the grid has bound and generated its rows. The visibility
        ' and empty-list checks are repeated because either can change before this runs.
        Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                  If Not Me.IsVisible Then Return

                                                  Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
                                                  If vm IsNot Nothing AndAlso vm.SalesRows.Count = 0 Then
                                                      vm.AddSalesRow()
                                                  End If


                                                  If SalesGrid IsNot Nothing AndAlso SalesGrid.Items.Count > 0 Then
                                                      Dim item = SalesGrid.Items(0)
                                                      ' This assumes the grid has at least two columns;
                                                      ' Columns(1) throws otherwise.
                                                      Dim col = SalesGrid.Columns(1) ' Barcode column

                                                      SalesGrid.SelectedIndex = 0
                                                      SalesGrid.CurrentCell = New DataGridCellInfo(item, col)
                                                      FocusAndEditCell(SalesGrid, 0, 1)
                                                  End If
                                              End Sub), DispatcherPriority.Loaded)
    End Sub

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

    Private Sub SalesGrid_BeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs)
        ' Prevent editing if row is read-only (but allow Barcode column for scanning)
        Dim row = TryCast(e.Row.Item, Retail_SalesViewModel)
        ' Columns are matched by header text. On a read-only row only the Barcode cell can still
        ' be edited, so a new scan can be entered. A column with no header is never blocked.
        If row IsNot Nothing AndAlso row.IsRowReadOnly AndAlso e.Column.Header IsNot Nothing AndAlso e.Column.Header.ToString() <> "Barcode" Then
            e.Cancel = True
        End If
    End Sub


    ''' <summary>
    ''' Buttons, dropdown toggles and popup content are checked first so that they keep their own
    ''' click behaviour. The event is never marked handled, so the grid still processes the click.
    ''' </summary>
    Private Sub SalesGrid_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Handle mouse click - enter edit mode on the clicked cell
        Dim source = TryCast(e.OriginalSource, DependencyObject)
        If source Is Nothing Then Return

        ' Don't handle button clicks (like ... button for edit barcode)
        Dim clickedButton = FindVisualParent(Of Button)(source)
        If clickedButton IsNot Nothing Then Return

        ' Don't handle ComboBox dropdown button clicks
        Dim clickedToggle = FindVisualParent(Of Primitives.ToggleButton)(source)
        If clickedToggle IsNot Nothing Then Return

        ' Don't handle clicks inside Popup (ComboBox dropdown content)
        Dim clickedPopup = FindVisualParent(Of Primitives.Popup)(source)
        If clickedPopup IsNot Nothing Then Return

        ' Find the clicked cell
        Dim cell = FindVisualParent(Of DataGridCell)(source)
        If cell Is Nothing Then Return

        ' Don't handle if already in edit mode
        If cell.IsEditing Then Return

        ' Don't handle read-only cells
        If cell.IsReadOnly Then Return

        ' Find the row
        Dim gridRow = FindVisualParent(Of DataGridRow)(cell)
        If gridRow Is Nothing Then Return

        ' Get row index
        Dim rowIdx = SalesGrid.ItemContainerGenerator.IndexFromContainer(gridRow)

        ' Set row as selected
        SalesGrid.SelectedIndex = rowIdx
        ' BeginEdit edits the grid's CurrentCell, so it must point at the clicked cell first.
        SalesGrid.CurrentCell = New DataGridCellInfo(gridRow.Item, cell.Column)

        ' Focus the clicked cell (this ensures the correct cell gets edit mode)
        cell.Focus()

        ' Begin editing - PreparingCellForEdit will handle opening ComboBox dropdown
        SalesGrid.BeginEdit()
    End Sub

    Private Sub SalesGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        ' Auto-open dropdown for ComboBox columns immediately when editing begins
        Dim combo = TryCast(e.EditingElement, ComboBox)
        If combo Is Nothing Then
            ' ComboBox might be nested in template, find it
            combo = FindVisualChild(Of ComboBox)(e.EditingElement)
        End If

        ' Handle ComboBox cells
        If combo IsNot Nothing Then
            ' Remove existing handler to avoid duplicates
            RemoveHandler combo.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
            ' The editing element can be prepared more than once. Removing first keeps exactly one
            ' handler attached; removing a handler that is not attached does nothing.
            AddHandler combo.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown

            ' Close dropdown when edit ends
            RemoveHandler combo.DropDownClosed, AddressOf ComboBox_DropDownClosed
            AddHandler combo.DropDownClosed, AddressOf ComboBox_DropDownClosed

            ' Automatically close ComboBox dropdown when it is unloaded to prevent orphaned dropdowns
            ' This ensures dropdowns don't "hover" on screen when navigating to other screens via menu/func buttons
            AddHandler combo.Unloaded, Sub(s, ev)
                                           Dim cb = TryCast(s, ComboBox)
                                           If cb IsNot Nothing Then
                                               cb.IsDropDownOpen = False
                                           End If
                                       End Sub

            ' Open dropdown - use Input priority so CurrentCell change completes first
            Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                     ' Only open when keyboard focus is within the grid
                                                     If Me.IsVisible AndAlso SalesGrid IsNot Nothing AndAlso SalesGrid.IsKeyboardFocusWithin Then
                                                         combo.Focus()
                                                         combo.IsDropDownOpen = True
                                                     End If
                                                 End Sub), System.Windows.Threading.DispatcherPriority.Input)
        Else
            ' Handle TextBox cells
            Dim txt = TryCast(e.EditingElement, TextBox)
            If txt Is Nothing Then
                txt = FindVisualChild(Of TextBox)(e.EditingElement)
            End If

            If txt IsNot Nothing Then
                ' Select all existing text so typing replaces it immediately
                txt.Focus()
                ' With all text selected, the first keystroke replaces the old value.
                txt.SelectAll()
            End If
        End If
    End Sub

    Private Sub ComboBox_DropDownClosed(sender As Object, e As EventArgs)
        Dim combo = TryCast(sender, ComboBox)
        If combo IsNot Nothing Then
            ' When dropdown closes, ensure the selected value is committed to the grid
            ' This handles the Enter key commit when an item is selected from dropdown
            Dim bindingExpression = combo.GetBindingExpression(System.Windows.Controls.ComboBox.TextProperty)
            If bindingExpression IsNot Nothing Then
                ' UpdateSource writes the ComboBox text to the row now, without waiting for the
                ' binding's own update trigger.
                bindingExpression.UpdateSource()
            End If
        End If
    End Sub

    ''' <summary>
    ''' SalesGrid_PreviewKeyDown tunnels before this handler and always marks Enter as handled, so a
    ''' key the grid handled never arrives here. Inside SalesGrid this handler acts on Tab, on
    ''' Up/Down (the grid lets those through inside a ComboBox) and on Escape.
    ''' </summary>
    Private Sub ComboBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim combo = TryCast(sender, ComboBox)
        If combo Is Nothing Then Return

        ' Handle Tab/Enter when dropdown is open
        If e.Key = Key.Tab OrElse e.Key = Key.Enter Then
            Dim grid = FindVisualParent(Of DataGrid)(combo)
            If grid IsNot Nothing Then
                ' Force binding update before commit
                Dim bindingExpression = combo.GetBindingExpression(ComboBox.TextProperty)
                If bindingExpression IsNot Nothing Then bindingExpression.UpdateSource()

                Dim bindingExpressionSelectedItem = combo.GetBindingExpression(ComboBox.SelectedItemProperty)
                If bindingExpressionSelectedItem IsNot Nothing Then bindingExpressionSelectedItem.UpdateSource()

                Dim bindingExpressionSelectedValue = combo.GetBindingExpression(ComboBox.SelectedValueProperty)
                If bindingExpressionSelectedValue IsNot Nothing Then bindingExpressionSelectedValue.UpdateSource()

                ' Mark as handled to prevent default button behavior and event propagation
                e.Handled = True

                ' Close dropdown first
                combo.IsDropDownOpen = False

                ' Commit edit
                grid.CommitEdit(DataGridEditingUnit.Cell, True)

                ' Navigate to next editable cell
                NavigateToNextEditableCell(grid)
            End If

        ElseIf e.Key = Key.Down OrElse e.Key = Key.Up Then
            ' Handle dropdown opening - allow native ComboBox to handle Down Arrow selection sequencing
            If Not combo.IsDropDownOpen Then
                ' The key is not marked handled, so the ComboBox also applies its own Up/Down
                ' handling.
                combo.IsDropDownOpen = True
                ' Don't set e.Handled = True to allow native behavior where first Down = Open, Second Down = Select First
            End If

        ElseIf e.Key = Key.Escape AndAlso combo.IsDropDownOpen Then
            ' Close dropdown on Escape
            combo.IsDropDownOpen = False
            e.Handled = True
        End If
    End Sub

    Private Sub SalesGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        ' Handle cell edit ending - navigation is handled in SalesGrid_PreviewKeyDown
        ' Just ensure values are committed and handle barcode direct edit
        If e.EditAction = DataGridEditAction.Commit AndAlso TypeOf sender Is DataGrid Then
            Dim row = TryCast(e.Row.Item, Retail_SalesViewModel)
            If row IsNot Nothing Then
                ' Force commit value from ComboBox if applicable
                Dim combo = TryCast(e.EditingElement, ComboBox)
                If combo Is Nothing Then
                    combo = FindVisualChild(Of ComboBox)(e.EditingElement)
                End If
                If combo IsNot Nothing Then
                    Dim expr = combo.GetBindingExpression(System.Windows.Controls.ComboBox.TextProperty)
                    If expr IsNot Nothing Then
                        expr.UpdateSource()
                    End If
                End If

                ' Handle barcode column direct edit (non-scanned barcode)
                ' Properly commit barcode value from TextBox editing element and trigger processing
                If e.Column.Header IsNot Nothing AndAlso e.Column.Header.ToString() = "Barcode" Then
                    Dim txt = TryCast(e.EditingElement, TextBox)
                    If txt IsNot Nothing Then
                        Dim barcodeValue = txt.Text.Trim()

                        ' Handle empty barcode or "0" - treat as manual barcode entry
                        If String.IsNullOrEmpty(barcodeValue) OrElse barcodeValue = "0" Then
                            ' Keep barcode as empty/"0" for manual entry
                            txt.Text = ""
                            ' Reset LastBarcodeLookupFailed flag for empty/"0" barcode to allow normal navigation
                            row.LastBarcodeLookupFailed = False
                            ' Ensure barcode remains empty/null for manual entry
                            row.Barcode = ""
                            ' Explicitly set IsManual = True for empty/"0" barcode (manual entry)
                            row.IsManual = True
                            row.UpdateRowMetalsList()
                            ' Navigation will be handled in SalesGrid_PreviewKeyDown
                        Else
                            ' Commit barcode to the row model
                            row.Barcode = barcodeValue

                            ' Clear text only if NOT scanned (manual)
                            If Not row.IsBarcodeScanned Then
                                txt.Text = ""
                            End If

                            ' Navigation will be handled in SalesGrid_PreviewKeyDown
                        End If
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' If SelectedItem is Nothing, IndexOf returns -1, so rowIndex is 0 and focus goes to the first
    ''' row's barcode.
    ''' </summary>
    Private Sub NavigateToNextBarcodeRow(grid As DataGrid)
        Dim rowIndex = grid.Items.IndexOf(grid.SelectedItem) + 1
        If rowIndex < grid.Items.Count Then
            FocusAndEditCell(grid, rowIndex, 1)
        Else
            ' Last row - add new row and move to barcode
            Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
            If vm IsNot Nothing Then
                ' The open row edit is committed first so the new row is added outside an edit
                ' transaction.
                grid.CommitEdit(DataGridEditingUnit.Row, True)
                vm.AddSalesRow()
                ' This takes the last item as the new row, so AddSalesRow must append to the end
                ' of SalesRows.
                Dim newIndex = grid.Items.Count - 1
                If newIndex >= 0 Then
                    FocusAndEditCell(grid, newIndex, 1)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Must stay in step with GetCharFromKey. Any key accepted here that GetCharFromKey maps to ""
    ''' clears the cell instead of typing.
    ''' </summary>
    Private Function IsTypingKey(key As Key) As Boolean
        ' A-Z, 0-9, Numpad 0-9, Backspace, Decimal, Subtract
        Return (key >= Key.A AndAlso key <= Key.Z) OrElse
                (key >= Key.D0 AndAlso key <= Key.D9) OrElse
                (key >= Key.NumPad0 AndAlso key <= Key.NumPad9) OrElse
                key = Key.Back OrElse
                key = Key.Decimal OrElse key = Key.OemPeriod OrElse
                key = Key.Subtract OrElse key = Key.OemMinus
    End Function

    ''' <summary>
    ''' Key names are used as text. Key.A gives "a" whatever the Shift or Caps Lock state. Key.D5
    ''' gives "5" and Key.NumPad7 gives "7", both from the last character of the name.
    ''' </summary>
    Private Function GetCharFromKey(key As Key) As String
        If key >= Key.A AndAlso key <= Key.Z Then
            Return key.ToString().ToLower()
        End If
        If key >= Key.D0 AndAlso key <= Key.D9 Then
            Dim k = key.ToString()
            Return k.Substring(k.Length - 1)
        End If
        If key >= Key.NumPad0 AndAlso key <= Key.NumPad9 Then
            Dim k = key.ToString()
            Return k.Substring(k.Length - 1)
        End If
        If key = Key.Decimal OrElse key = Key.OemPeriod Then Return "."
        If key = Key.Subtract OrElse key = Key.OemMinus Then Return "-"
        Return ""
    End Function

    Private Sub SalesGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim grid = TryCast(sender, DataGrid)
        If grid Is Nothing Then Return

        ' Handle direct character input (type-to-edit) with delayed edit mode entry
        If IsTypingKey(e.Key) AndAlso (Keyboard.Modifiers And (ModifierKeys.Control Or ModifierKeys.Alt)) = ModifierKeys.None Then
            Dim currentCell = grid.CurrentCell
            If currentCell.Column IsNot Nothing Then
                Dim rowIndex = grid.Items.IndexOf(grid.SelectedItem)
                Dim colIndex = grid.Columns.IndexOf(currentCell.Column)
                Dim cell = GetCell(grid, rowIndex, colIndex)

                If cell IsNot Nothing AndAlso Not cell.IsEditing Then
                    ' Mark as handled to prevent DataGrid from processing it first
                    e.Handled = True

                    grid.BeginEdit()
                    Dim charStr = GetCharFromKey(e.Key)
                    Dim isBackspace = (e.Key = Key.Back) ' Check if it's backspace key

                    ' Delayed focus and text injection
                    Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                             Dim txt = FindVisualChild(Of TextBox)(cell)
                                                             If txt IsNot Nothing Then
                                                                 txt.Focus()
                                                                 If isBackspace Then
                                                                     ' Clear all text when backspace is pressed
                                                                     txt.Text = ""
                                                                 Else
                                                                     ' For other characters, replace the text with the typed character
                                                                     txt.Text = charStr
                                                                     txt.CaretIndex = txt.Text.Length
                                                                 End If
                                                             Else
                                                                 Dim combo = FindVisualChild(Of ComboBox)(cell)
                                                                 If combo IsNot Nothing Then
                                                                     combo.Focus()
                                                                     ' Backspace maps to "" and leaves the ComboBox text
                                                                     ' unchanged.
                                                                     If Not String.IsNullOrEmpty(charStr) Then
                                                                         combo.Text = charStr
                                                                     End If
                                                                 End If
                                                             End If
                                                         End Sub), DispatcherPriority.Input)
                    Return
                End If
            End If
        End If

        ' F1 - Edit Barcode (only on Barcode column)
        If e.Key = Key.F1 Then
            Dim currentCell = grid.CurrentCell
            If currentCell.Column IsNot Nothing Then
                Dim colIndex = grid.Columns.IndexOf(currentCell.Column)
                ' Only handle F1 if on Barcode column (column index 1)
                If colIndex = 1 Then ' Barcode column
                    Dim row = TryCast(grid.SelectedItem, Retail_SalesViewModel)
                    If row IsNot Nothing AndAlso row.IsBarcodeScanned AndAlso row.CheckCanEditForBarcode() Then
                        e.Handled = True
                        OpenEditBarcodeWindow(row)
                        Return ' Exit early, F1 handled
                    End If
                End If
            End If
        End If

        ' The first Enter on a cell that is not editing starts editing and selects the text. An
        ' Enter while editing commits and moves to the next editable cell.
        If e.Key = Key.Enter Then
            Dim currentCell = grid.CurrentCell
            If currentCell.Column IsNot Nothing Then
                Dim rowIndex = grid.Items.IndexOf(grid.SelectedItem)
                Dim colIndex = grid.Columns.IndexOf(currentCell.Column)
                Dim cell = GetCell(grid, rowIndex, colIndex)

                If cell IsNot Nothing AndAlso Not cell.IsEditing Then
                    e.Handled = True
                    grid.BeginEdit()

                    ' Delayed select all
                    Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                             Dim txt = FindVisualChild(Of TextBox)(cell)
                                                             If txt IsNot Nothing Then
                                                                 txt.Focus()
                                                                 txt.SelectAll()
                                                             Else
                                                                 Dim combo = FindVisualChild(Of ComboBox)(cell)
                                                                 If combo IsNot Nothing Then
                                                                     combo.Focus()
                                                                 End If
                                                             End If
                                                         End Sub), DispatcherPriority.Input)
                    Return
                End If
            End If

            ' If editing and Enter pressed, navigate to next cell
            e.Handled = True

            ' Force focus away from ComboBox to prevent stuck dropdowns
            Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing Then
                Dim combo = FindVisualParent(Of ComboBox)(focusedElement)
                If combo IsNot Nothing AndAlso combo.IsDropDownOpen Then
                    combo.IsDropDownOpen = False
                End If
            End If

            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            NavigateToNextEditableCell(grid)
            Return
        End If


        ' Handle Arrow Keys
        If e.Key = Key.Left OrElse e.Key = Key.Right OrElse e.Key = Key.Up OrElse e.Key = Key.Down Then
            ' Check if we are editing text in a TextBox
            Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing Then
                Dim combo = FindVisualParent(Of ComboBox)(focusedElement)
                If combo IsNot Nothing Then
                    ' Let the ComboBox handle Up/Down, and any arrow key while its dropdown is open
                    If e.Key = Key.Up OrElse e.Key = Key.Down OrElse combo.IsDropDownOpen Then
                        Return
                    End If
                End If

                Dim txt = TryCast(focusedElement, TextBox)
                If txt IsNot Nothing Then
                    ' For "125" with the caret at 3, Right leaves the cell. With the caret at 1,
                    ' it only moves the caret.
                    If e.Key = Key.Left AndAlso txt.CaretIndex > 0 Then Return
                    If e.Key = Key.Right AndAlso txt.CaretIndex < txt.Text.Length Then Return
                End If
            End If

            e.Handled = True
            ' Commit before moving, so the value is stored before CurrentCell changes.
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
    ''' Out-of-range indexes, or a hidden grid or control, make this a silent no-op.
    ''' </summary>
    Private Sub FocusAndEditCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer)
        If grid Is Nothing OrElse Not grid.IsVisible OrElse Not Me.IsVisible Then Return
        If rowIdx < 0 OrElse rowIdx >= grid.Items.Count Then Return
        If colIdx < 0 OrElse colIdx >= grid.Columns.Count Then Return

        Dim item = grid.Items(rowIdx)
        grid.SelectedIndex = rowIdx

        ' Also explicitly set SelectedItem to ensure consistency
        grid.SelectedItem = item

        Dim col = grid.Columns(colIdx)

        grid.CurrentCell = New DataGridCellInfo(item, col)

        ' Ensure the cell is visible/scrolled into view
        grid.ScrollIntoView(item, col)

        ' Delayed edit start to ensure visual elements are available after CurrentCell move
        grid.Dispatcher.BeginInvoke(New Action(Sub()
                                                   If grid.IsVisible AndAlso Me.IsVisible Then ' Check IsVisible for BOTH grid AND control
                                                       ' Force focus to cell level to ensure it takes the focus
                                                       Dim cell = GetCell(grid, rowIdx, colIdx)
                                                       If cell IsNot Nothing Then
                                                           cell.Focus()
                                                       Else
                                                           ' Fallback if cell element not ready
                                                           grid.Focus()
                                                       End If
                                                       grid.BeginEdit()
                                                   End If
                                               End Sub), DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' From Barcode (1): a scanned row goes to the next row's barcode. A failed manual lookup stays
    ''' put and clears the flag. An empty or "0" barcode goes to Product Code (3). Any other manual
    ''' barcode stays on Barcode. Every other column moves right or wraps to the next row.
    ''' </summary>
    Private Sub NavigateToNextEditableCell(grid As DataGrid)
        Dim currentCell = grid.CurrentCell
        If currentCell.Column Is Nothing Then Return
        Dim colIndex = grid.Columns.IndexOf(currentCell.Column)
        Dim row = TryCast(grid.SelectedItem, Retail_SalesViewModel)

        If row IsNot Nothing Then
            ' Case 1: Navigating FROM Barcode (Index 1)
            If colIndex = 1 Then ' Barcode column
                If row.IsBarcodeScanned Then
                    NavigateToNextBarcodeRow(grid)
                Else
                    ' Manual Barcode
                    ' Check if barcode lookup failed - if so, stay on the barcode cell
                    If row.LastBarcodeLookupFailed Then
                        ' Reset the flag
                        row.LastBarcodeLookupFailed = False
                        Dim failedRowIndex = grid.Items.IndexOf(row)
                        Dim barcodeCol = grid.Columns(1)
                        grid.CurrentCell = New DataGridCellInfo(row, barcodeCol)
                        FocusAndEditCell(grid, failedRowIndex, 1)
                        Return ' Exit early - stay on barcode cell
                    End If

                    ' Check if barcode is empty or "0" - if so, navigate to Product Code column
                    If String.IsNullOrEmpty(row.Barcode) OrElse row.Barcode = "0" Then
                        ' Empty/"0" barcode - navigate to Product Code column (3)
                        row.Barcode = ""
                        row.IsManual = True
                        row.UpdateRowMetalsList()
                        Dim manualRowIndex = grid.Items.IndexOf(row)
                        Dim productCol = grid.Columns(3) ' Product Code column
                        grid.CurrentCell = New DataGridCellInfo(row, productCol)
                        FocusAndEditCell(grid, manualRowIndex, 3)
                        Return ' Exit early - navigation complete
                    End If

                    ' Stay on barcode column for manual entry that has a valid barcode
                    Dim rowIndex = grid.Items.IndexOf(row)
                    Dim col = grid.Columns(1)
                    grid.CurrentCell = New DataGridCellInfo(row, col)
                    FocusAndEditCell(grid, rowIndex, 1)
                End If
                Return
            End If

            ' Case 2: Navigating FROM any other column
            ' Check if we should jump to next barcode row
            Dim shouldJumpToNextBarcodeRow As Boolean = False
            ' The wrap point depends on Stwt. With Stwt = 0.35, leaving column 14 goes to the next
            ' row. With Stwt = 0 (or negative), column 13 is the last one and the loop below skips
            ' column 14.
            If row.Stwt > 0 Then
                If colIndex = 14 Then ' last column STWT
                    shouldJumpToNextBarcodeRow = True
                End If
            Else
                If colIndex = 13 Then ' last column when Stwt = 0
                    shouldJumpToNextBarcodeRow = True
                End If
            End If

            If shouldJumpToNextBarcodeRow Then
                NavigateToNextBarcodeRow(grid)
                Return
            End If

            ' Standard horizontal navigation - find next available column
            Dim nextColIndex = colIndex + 1
            Dim nextCol As DataGridColumn = Nothing
            While nextColIndex < grid.Columns.Count
                Dim col = grid.Columns(nextColIndex)
                If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible AndAlso
                   Not (nextColIndex = 14 AndAlso row.Stwt <= 0) Then
                    nextCol = col
                    Exit While
                End If
                nextColIndex += 1
            End While

            If nextCol IsNot Nothing Then
                Dim rowItem = grid.SelectedItem
                Dim colIdx = grid.Columns.IndexOf(nextCol)
                grid.CurrentCell = New DataGridCellInfo(rowItem, nextCol)
                Dim rowIdx = grid.Items.IndexOf(rowItem)
                FocusAndEditCell(grid, rowIdx, colIdx)
            Else
                ' No more editable columns, move to next barcode row
                NavigateToNextBarcodeRow(grid)
            End If
        End If
    End Sub

    Private Sub NavigateToPreviousEditableCell(grid As DataGrid)
        Dim currentCell = grid.CurrentCell
        If currentCell.Column Is Nothing Then Return
        Dim colIndex = grid.Columns.IndexOf(currentCell.Column)

        ' Allow navigation to Barcode column (index 1)
        Dim prevColIndex = colIndex - 1
        Dim prevCol As DataGridColumn = Nothing
        While prevColIndex >= 0
            Dim col = grid.Columns(prevColIndex)
            ' Allow navigation to Barcode column
            If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                prevCol = col
                Exit While
            End If
            prevColIndex -= 1
        End While

        If prevCol IsNot Nothing Then
            Dim row = grid.SelectedItem
            Dim colIdx = grid.Columns.IndexOf(prevCol)
            grid.CurrentCell = New DataGridCellInfo(row, prevCol)
            Dim rowIdx = grid.Items.IndexOf(row)
            FocusAndEditCell(grid, rowIdx, colIdx)
        Else
            ' At the first editable cell, this wraps to the last editable, visible column of the
            ' previous row. On the first row nothing happens.
            Dim currentRowIndex = grid.Items.IndexOf(grid.SelectedItem) - 1
            If currentRowIndex >= 0 Then
                Dim lastCol As DataGridColumn = Nothing
                For c = grid.Columns.Count - 1 To 0 Step -1
                    Dim col = grid.Columns(c)
                    If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                        lastCol = col
                        Exit For
                    End If
                Next
                If lastCol IsNot Nothing Then
                    grid.SelectedIndex = currentRowIndex
                    Dim row = grid.Items(currentRowIndex)
                    Dim colIdx = grid.Columns.IndexOf(lastCol)
                    grid.CurrentCell = New DataGridCellInfo(row, lastCol)
                    FocusAndEditCell(grid, currentRowIndex, colIdx)
                End If
            End If
        End If
    End Sub

    Private Sub NavigateToVerticalCell(grid As DataGrid, direction As Integer)
        Dim currentCell = grid.CurrentCell
        If currentCell.Column Is Nothing Then Return
        Dim colIndex = grid.Columns.IndexOf(currentCell.Column)
        Dim targetRowIndex = grid.Items.IndexOf(grid.SelectedItem) + direction

        ' Up/Down never add a row. At the first or last row the key is consumed and nothing moves.
        If targetRowIndex >= 0 AndAlso targetRowIndex < grid.Items.Count Then
            grid.SelectedIndex = targetRowIndex
            Dim row = grid.Items(targetRowIndex)
            grid.CurrentCell = New DataGridCellInfo(row, currentCell.Column)
            FocusAndEditCell(grid, targetRowIndex, colIndex)
        End If
    End Sub

    Private Function GetCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer) As DataGridCell
        If grid Is Nothing Then Return Nothing
        If rowIdx < 0 OrElse rowIdx >= grid.Items.Count Then Return Nothing
        If colIdx < 0 OrElse colIdx >= grid.Columns.Count Then Return Nothing

        ' A virtualised row or cell may have no container. ScrollIntoView is tried once, and
        ' Nothing is returned if it is still not generated. Callers must accept Nothing.
        Dim row = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        ' Handle virtualization: row might not be generated yet if scrolled out
        If row Is Nothing Then
            grid.ScrollIntoView(grid.Items(rowIdx))
            row = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        End If

        If row IsNot Nothing Then
            Dim presenter = FindVisualChild(Of Primitives.DataGridCellsPresenter)(row)
            If presenter IsNot Nothing Then
                Dim cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                ' Handle virtualization: cell might not be generated yet
                If cell Is Nothing Then
                    grid.ScrollIntoView(row.Item, grid.Columns(colIdx))
                    cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                End If
                Return cell
            End If
        End If
        Return Nothing
    End Function


    ' Helper method to find visual children of a specific type
    Private Function FindVisualChild(Of T As DependencyObject)(obj As DependencyObject) As T
        ' Depth-first and pre-order: the first match in template order is returned, and a nested
        ' control is searched before its later siblings.
        For i = 0 To Media.VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child = Media.VisualTreeHelper.GetChild(obj, i)
            If child IsNot Nothing AndAlso TypeOf child Is T Then
                Return DirectCast(child, T)
            End If
            Dim result = FindVisualChild(Of T)(child)
            If result IsNot Nothing Then
                Return result
            End If
        Next
        Return Nothing
    End Function

    ' Helper method to find visual parent of a specific type
    Private Function FindVisualParent(Of T As DependencyObject)(obj As DependencyObject) As T
        Dim parent = Media.VisualTreeHelper.GetParent(obj)
        While parent IsNot Nothing
            If TypeOf parent Is T Then
                Return DirectCast(parent, T)
            End If
            parent = Media.VisualTreeHelper.GetParent(parent)
        End While
        Return Nothing
    End Function

    Private Sub CloseAllComboBoxDropdowns(parent As DependencyObject)
        If parent Is Nothing Then Return

        ' Only the visual tree is walked, so rows and cells that are not realised are not reached.
        For i = 0 To Media.VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = Media.VisualTreeHelper.GetChild(parent, i)
            Dim combo = TryCast(child, ComboBox)
            If combo IsNot Nothing Then
                ' Close dropdown without committing edit (to avoid changing selected values)
                combo.IsDropDownOpen = False
            End If
            ' Recursively check children
            CloseAllComboBoxDropdowns(child)
        Next
    End Sub

    Private Sub OpenEditBarcodeWindow(row As Retail_SalesViewModel)
        Dim editBarcodeWindow As New Retail_EditBar(row)
        ' With the hosting window as Owner, the dialog stays above that window while it is open.
        editBarcodeWindow.Owner = Window.GetWindow(Me)
        ' ShowDialog returns a nullable Boolean. Only True applies the new values; cancelling or
        ' closing the dialog leaves the row unchanged.
        If editBarcodeWindow.ShowDialog() = True Then
            row.UpdateEditedBarcodeValues(
                editBarcodeWindow.NewGrwt,
                editBarcodeWindow.NewStwt,
                editBarcodeWindow.NewSchg,
                editBarcodeWindow.NewNtwt,
                editBarcodeWindow.NewMchg
            )
        End If
    End Sub


End Class

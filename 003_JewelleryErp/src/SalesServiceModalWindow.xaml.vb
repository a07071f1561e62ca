' Drives keyboard-first entry and validation for a grid of service rows held by a
' SalesEntryViewModel, shown as a modal or plain window. ServiceGrid_PreviewKeyDown sends
' Enter/Tab, the arrow keys, plus, Delete and Esc to validation, navigation, apply, row removal or
' cancel. ValidateCurrentCellAndDenyIfInvalid gates each forward move, and
' ServiceGrid_CellEditEnding cancels commits that are invalid. Every focus change ends in
' FocusAndEditCell, which defers its work through the dispatcher so that row and cell containers
' exist first. The shared _isCancellingOrDeleting flag suspends validation while the window closes
' or a row is removed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading
Public Class SalesServiceModalWindow
    ''' <summary>
    ''' Row index where Tab/Enter past the last editable cell of the last row was stopped once. A
    ''' second press on that same row adds a new row. -1 means no stop is pending.
    ''' </summary>
    Private _lastRowStoppedIdx As Integer = -1
    ''' <summary>
    ''' Checked first in CellEditEnding so that the handler returns at once while it is set.
    ''' </summary>
    Private _isHandlingCellEditEnding As Boolean = False
    ''' <summary>
    ''' While True, CellEditEnding and ValidateCurrentCellAndDenyIfInvalid skip their checks. This
    ''' keeps cancelling an edit or removing a row from pulling focus back to a half-filled cell.
    ''' Deletes clear it at Background priority; CloseCancel leaves it set because the window is
    ''' closing.
    ''' </summary>
    Private _isCancellingOrDeleting As Boolean = False

    Public Sub New()
        InitializeComponent()
        ' Keeps the "proxy" resource pointing at whatever view model becomes the DataContext.
        AddHandler DataContextChanged, AddressOf OnDataContextChangedHandler
        AddHandler Loaded, AddressOf OnWindowLoaded
    End Sub

    ' Automatically focus the first cell in edit mode when the modal window opens
    Private Sub OnWindowLoaded(sender As Object, e As RoutedEventArgs)
        ' Queued at Loaded priority so the grid has items and columns by the time the check runs.
        ' FocusAndEditCell then defers again to find the cell container.
        Dispatcher.BeginInvoke(Sub()
                                   ' With no rows or no columns nothing is focused, and the window
                                   ' opens with no active editor.
                                   If ServiceGrid.Items.Count > 0 AndAlso ServiceGrid.Columns.Count > 0 Then
                                       ' Select the first editable cell in the first row (Column 0 = Service Name)
                                       Dim rowIdx As Integer = 0
                                       ServiceGrid.SelectedIndex = rowIdx
                                       FocusAndEditCell(ServiceGrid, rowIdx, 0)
                                   End If
                               End Sub, System.Windows.Threading.DispatcherPriority.Loaded)
    End Sub

    Private Sub OnDataContextChangedHandler(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' TryCast yields Nothing when the resource is not a BindingProxy, and in that case the new
        ' DataContext is simply not forwarded.
        Dim proxy = TryCast(FindResource("proxy"), BindingProxy)
        If proxy IsNot Nothing Then proxy.Data = e.NewValue
    End Sub

    ''' <summary>
    ''' Also called with Nothing arguments by the plus key and by NavigateToNextEditableCell;
    ''' neither argument is read.
    ''' </summary>
    Private Sub BtnApply_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim vm = TryCast(DataContext, SalesEntryViewModel)
            If vm IsNot Nothing AndAlso vm.ServiceRows IsNot Nothing Then

                ' 1. Remove completely empty trailing rows if the user tabbed into them
                If vm.ServiceRows.Count > 1 Then
                    ' Only the final row is examined, and only once. With rows [A, blank, blank],
                    ' just the last blank is removed, and the middle blank then fails the
                    ' service-name check. A lone blank row is never removed because Count must
                    ' exceed 1.
                    Dim lastRow = vm.ServiceRows.Last()
                    If String.IsNullOrWhiteSpace(lastRow.Service) AndAlso lastRow.Value = 0 Then
                        vm.ServiceRows.Remove(lastRow)
                    End If
                End If

                ' 2. Validate remaining rows
                For i As Integer = 0 To vm.ServiceRows.Count - 1
                    Dim row = vm.ServiceRows(i)

                    ' If it's the only row and it's entirely empty, allow empty data (optional billable)
                    If vm.ServiceRows.Count = 1 AndAlso String.IsNullOrWhiteSpace(row.Service) AndAlso row.Value = 0 Then
                        Exit For
                    End If

                    ' A. Service Name Required
                    If String.IsNullOrWhiteSpace(row.Service) Then
                        ' Checks run per row in the order name, GST %, value. Only the first
                        ' failure of the first failing row is reported and focused, and the method
                        ' returns without closing.
                        MessageBox.Show("Please select a service name.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
                        ServiceGrid.SelectedIndex = i
                        FocusAndEditCell(ServiceGrid, i, 0)
                        Return
                    End If

                    ' B. GST % must be > 0
                    If row.GstPer <= 0 Then
                        MessageBox.Show("GST % must be greater than 0 to proceed.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
                        ServiceGrid.SelectedIndex = i
                        ' Indexes 0, 2 and 3 are the Services, GST % and Value positions that
                        ' CellEditEnding and ValidateCurrentCellAndDenyIfInvalid also use.
                        FocusAndEditCell(ServiceGrid, i, 2)
                        Return
                    End If

                    ' C. Value must be > 0
                    If row.Value <= 0 Then
                        MessageBox.Show("Value must be greater than 0 to proceed.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
                        ServiceGrid.SelectedIndex = i
                        FocusAndEditCell(ServiceGrid, i, 3)
                        Return
                    End If
                Next
            End If

            ' DialogResult can only be set on a window shown with ShowDialog, and setting it
            ' closes that window. The thread-modal test picks between that path and a plain Close.
            If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
                DialogResult = True
            Else : Close()
            End If
        Catch
            ' Any exception while validating or closing falls back to a plain Close, and a failure
            ' of that Close is swallowed.
            Try
                Close()
            Catch
            End Try
        End Try
    End Sub

    ' Handles Esc key to close dialog without applying changes.
    Protected Overrides Sub OnPreviewKeyDown(e As System.Windows.Input.KeyEventArgs)
        ' Runs as the key event tunnels through the window, before the grid's own PreviewKeyDown.
        ' Esc therefore cancels even when focus is inside a cell editor.
        If e.Key = Key.Escape Then e.Handled = True : CloseCancel() : Return
        MyBase.OnPreviewKeyDown(e)
    End Sub

    Private Sub BtnClose_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Cancelling on button-down sets _isCancellingOrDeleting before the grid loses focus, so
        ' any commit that the focus change triggers skips validation. Marking the event handled
        ' also stops the later Click.
        CloseCancel()
        e.Handled = True
    End Sub
    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs)
        ' Reached when the button is activated without the mouse-down handler having handled it
        ' first.
        CloseCancel()
    End Sub

    Private Sub CloseCancel()
        ' Set first and never cleared, so the edit-ending handlers cannot start a refocus on a
        ' closing window.
        _isCancellingOrDeleting = True
        Try
            ' Row-level cancel discards uncommitted edits in the current row; any exception is
            ' ignored so closing still goes ahead.
            ServiceGrid.CancelEdit(System.Windows.Controls.DataGridEditingUnit.Row)
        Catch : End Try

        Try
            If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
                DialogResult = False
            Else : Close()
            End If
        Catch
            Try
                Close()
            Catch
            End Try
        End Try
    End Sub

    Private Sub DeleteButton_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Set on press so the edit ending caused by focus leaving the cell skips validation. It is
        ' cleared at Background priority, after the queued input and commit work has run.
        _isCancellingOrDeleting = True
        Dispatcher.BeginInvoke(DispatcherPriority.Background, Sub() _isCancellingOrDeleting = False)
    End Sub

    ' --- Selects all text inside service grid cells on focus so users can type to overwrite ---

    Private Sub DataGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        ' The editing element may be the ComboBox itself or a container holding one, so a direct
        ' cast is tried before a visual-tree search.
        Dim combo = TryCast(e.EditingElement, ComboBox)
        If combo Is Nothing Then combo = FindVisualChild(Of ComboBox)(e.EditingElement)

        If combo IsNot Nothing Then
            ' The inner TextBox is found only when the ComboBox template has an editable text
            ' part. Selecting its text lets typing replace the current name.
            combo.IsDropDownOpen = True
            Dim innerTxt = FindVisualChild(Of TextBox)(combo)
            If innerTxt IsNot Nothing Then
                innerTxt.SelectAll()
            End If
        Else
            Dim txt = TryCast(e.EditingElement, TextBox)
            If txt Is Nothing Then txt = FindVisualChild(Of TextBox)(e.EditingElement)
            If txt IsNot Nothing Then txt.SelectAll()
        End If
    End Sub

    ' ── Tab/Shift+Tab/Arrow Key Navigation ───────────────────────

    Private Sub ServiceGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim grid = TryCast(sender, DataGrid)
        If grid Is Nothing Then Return

        If e.Key = Key.Escape Then
            e.Handled = True
            CloseCancel()
            Return
        End If

        ' Enter and Tab are both handled here, so the DataGrid's own Enter (move down) and Tab
        ' behaviour never run. An open drop-down is closed before the current cell is read.
        If e.Key = Key.Enter OrElse e.Key = Key.Tab Then
            e.Handled = True

            Dim combo = FindVisualParent(Of ComboBox)(TryCast(e.OriginalSource, DependencyObject))
            If combo IsNot Nothing AndAlso combo.IsDropDownOpen Then combo.IsDropDownOpen = False

            ' On failure the validator has already queued focus back to the offending cell, so no
            ' move happens.
            If ValidateCurrentCellAndDenyIfInvalid(grid) Then NavigateToNextEditableCell(grid)
            Return
        End If

        If e.Key = Key.Up Then
            ' Inside a combo, Up only opens the drop-down and leaves the event unhandled, so the
            ' ComboBox moves its own selection. On column 0 outside an editor, that cell's combo
            ' is opened instead of leaving the row.
            Dim combo = FindVisualParent(Of ComboBox)(TryCast(e.OriginalSource, DependencyObject))
            If combo IsNot Nothing Then
                If Not combo.IsDropDownOpen Then combo.IsDropDownOpen = True
                Return
            ElseIf grid.CurrentColumn IsNot Nothing AndAlso grid.Columns.IndexOf(grid.CurrentColumn) = 0 Then
                Dim cell = GetCell(grid, grid.SelectedIndex, 0)
                If cell IsNot Nothing Then
                    Dim innerCombo = FindVisualChild(Of ComboBox)(cell)
                    If innerCombo IsNot Nothing Then
                        If Not innerCombo.IsDropDownOpen Then innerCombo.IsDropDownOpen = True
                        Return
                    End If
                End If
            End If
            ' Reached only when no combo took the key, so the row move is validated first.
            e.Handled = True
            If ValidateCurrentCellAndDenyIfInvalid(grid) Then NavigateToCellRelative(grid, -1, 0)
            Return
        End If

        If e.Key = Key.Down Then
            ' Mirrors the Up branch: Down opens a combo's drop-down rather than leaving the row.
            Dim combo = FindVisualParent(Of ComboBox)(TryCast(e.OriginalSource, DependencyObject))
            If combo IsNot Nothing Then
                If Not combo.IsDropDownOpen Then combo.IsDropDownOpen = True
                Return
            ElseIf grid.CurrentColumn IsNot Nothing AndAlso grid.Columns.IndexOf(grid.CurrentColumn) = 0 Then
                Dim cell = GetCell(grid, grid.SelectedIndex, 0)
                If cell IsNot Nothing Then
                    Dim innerCombo = FindVisualChild(Of ComboBox)(cell)
                    If innerCombo IsNot Nothing Then
                        If Not innerCombo.IsDropDownOpen Then innerCombo.IsDropDownOpen = True
                        Return
                    End If
                End If
            End If
            e.Handled = True
            If ValidateCurrentCellAndDenyIfInvalid(grid) Then NavigateToCellRelative(grid, 1, 0)
            Return
        End If

        If e.Key = Key.Left Then
            ' Left keeps moving the caret inside text until the caret reaches the start. Leaving a
            ' cell to the left is not validated, since it only goes back toward earlier columns.
            If Not IsCaretInsideText(e.OriginalSource, False) Then
                e.Handled = True
                NavigateToCellRelative(grid, 0, -1)
            End If
            Return
        End If

        If e.Key = Key.Right Then
            ' Right leaves a cell only from the end of its text, or from a fully selected text,
            ' and only once the cell passes validation.
            If Not IsCaretInsideText(e.OriginalSource, True) Then
                e.Handled = True
                If ValidateCurrentCellAndDenyIfInvalid(grid) Then
                    NavigateToCellRelative(grid, 0, 1)
                End If
            End If
            Return
        End If

        ' The row is committed before applying so the values being typed reach the row view model.
        ' Because the key is handled, a plus sign can never be typed into a cell.
        If e.Key = Key.Add OrElse e.Key = Key.OemPlus Then
            e.Handled = True
            Try
                grid.CommitEdit(System.Windows.Controls.DataGridEditingUnit.Row, True)
            Catch
            End Try

            BtnApply_Click(Nothing, Nothing)
            Return
        End If

        If e.Key = Key.Delete Then
            Dim handled As Boolean = False
            ' Delete inside an editable TextBox stays a normal character delete. Here "handled"
            ' means "left to the TextBox", not that the event was handled.
            Dim txt = TryCast(e.OriginalSource, TextBox)
            If txt IsNot Nothing AndAlso Not txt.IsReadOnly Then
                handled = True
            End If

            If Not handled Then
                e.Handled = True
                ' Removing the row ends its edit, and the flag makes that edit ending skip
                ' validation. It is cleared at Background priority once the removal work has
                ' settled.
                _isCancellingOrDeleting = True
                Dim item = grid.CurrentItem
                If item IsNot Nothing Then
                    Dim vm = TryCast(DataContext, SalesEntryViewModel)
                    If vm IsNot Nothing AndAlso vm.RemoveServiceRowCommand.CanExecute(item) Then
                        vm.RemoveServiceRowCommand.Execute(item)
                    End If
                End If

                Dispatcher.BeginInvoke(DispatcherPriority.Background, Sub() _isCancellingOrDeleting = False)
            End If
        End If
    End Sub

    ' ── Validation & Visual focus feedback ──────────────────────
    Private Sub ServiceGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        ' Edits that are being cancelled, re-entered, or ended by a row removal or close are left
        ' as they are.
        If _isCancellingOrDeleting OrElse _isHandlingCellEditEnding OrElse e.EditAction = System.Windows.Controls.DataGridEditAction.Cancel Then Return

        Dim rowItem = TryCast(e.Row.Item, SalesServiceRowViewModel)
        If rowItem Is Nothing Then Return

        Dim grid = TryCast(sender, DataGrid)
        ' Columns are matched by header text or by index. The index comes from the Columns
        ' collection, or from DisplayIndex only when the sender is not a DataGrid.
        Dim colIdx As Integer = If(grid IsNot Nothing, grid.Columns.IndexOf(e.Column), e.Column.DisplayIndex)
        Dim colHeader As String = If(e.Column.Header IsNot Nothing, e.Column.Header.ToString().Trim(), "")

        If colHeader.Contains("Services") OrElse colIdx = 0 Then
            Dim combo = FindVisualChild(Of ComboBox)(e.EditingElement)
            Dim val As String = ""
            If combo IsNot Nothing Then
                ' A selected item wins over typed text. Text covers names typed freely into an
                ' editable combo.
                val = If(combo.SelectedItem IsNot Nothing, combo.SelectedItem.ToString(), combo.Text)
            Else
                ' With no combo found, the already-bound row value is checked instead.
                val = rowItem.Service ' Binding processes to the ViewModel intrinsically
            End If

            If String.IsNullOrWhiteSpace(val) Then
                ' e.Cancel keeps the cell in edit mode. The refocus is queued at Input priority so
                ' that it runs after the grid finishes ending the edit.
                e.Cancel = True
                _isHandlingCellEditEnding = True
                Try
                    Dispatcher.BeginInvoke(DispatcherPriority.Input, Sub() FocusAndEditCell(ServiceGrid, e.Row.GetIndex(), 0))
                Finally
                    _isHandlingCellEditEnding = False
                End Try
            Else : rowItem.Service = val.Trim()
            End If
            Return
        End If

        ' Matches "GST %" or index 2. Headers containing CGST or SGST are excluded by the inner
        ' test, so such a column at index 2 falls through to the tax branches below.
        If colHeader = "GST %" OrElse colIdx = 2 Then
            ' Skip validation for generated output columns, since those are wired to Read-Only UI element
            If Not colHeader.Contains("CGST") AndAlso Not colHeader.Contains("SGST") Then
                Dim txt = FindVisualChild(Of TextBox)(e.EditingElement)
                Dim val As Decimal = 0
                If txt IsNot Nothing Then
                    ' Unparseable text leaves val at 0 and is rejected like zero. For example,
                    ' "abc" gives 0 and the edit is cancelled, while "18" gives 18 and GstPer
                    ' becomes 18.
                    Decimal.TryParse(txt.Text, val)
                Else : val = rowItem.GstPer
                End If

                If val <= 0 Then
                    e.Cancel = True
                    _isHandlingCellEditEnding = True
                    Try
                        Dispatcher.BeginInvoke(DispatcherPriority.Input, Sub() FocusAndEditCell(ServiceGrid, e.Row.GetIndex(), 2))
                    Finally
                        _isHandlingCellEditEnding = False
                    End Try
                Else : rowItem.GstPer = val
                End If
                Return
            End If
        End If

        If colHeader = "Value" OrElse colIdx = 3 Then
            Dim txt = FindVisualChild(Of TextBox)(e.EditingElement)
            Dim val As Decimal = 0
            If txt IsNot Nothing Then
                ' Same rule as GST %: "0", "-5" or non-numeric text cancels the edit and refocuses
                ' column 3.
                Decimal.TryParse(txt.Text, val)
            Else : val = rowItem.Value
            End If

            If val <= 0 Then
                e.Cancel = True
                _isHandlingCellEditEnding = True
                Try
                    Dispatcher.BeginInvoke(DispatcherPriority.Input, Sub() FocusAndEditCell(ServiceGrid, e.Row.GetIndex(), 3))
                Finally
                    _isHandlingCellEditEnding = False
                End Try
            Else : rowItem.Value = val
            End If
            Return
        End If

        ' CGST, SGST and Rdof accept any number that parses, including zero or negative values.
        ' Unparseable text leaves the property unchanged and does not cancel the edit.
        If colHeader = "CGST" OrElse colIdx = 4 Then
            Dim txt = FindVisualChild(Of TextBox)(e.EditingElement)
            If txt IsNot Nothing Then
                Dim val As Decimal = 0
                If Decimal.TryParse(txt.Text, val) Then
                    rowItem.CGST = val
                End If
            End If
            Return
        End If

        If colHeader = "SGST" OrElse colIdx = 5 Then
            Dim txt = FindVisualChild(Of TextBox)(e.EditingElement)
            If txt IsNot Nothing Then
                Dim val As Decimal = 0
                If Decimal.TryParse(txt.Text, val) Then
                    rowItem.SGST = val
                End If
            End If
            Return
        End If

        ' Fallback: Handle Rdof edits
        If colHeader = "Rdof" OrElse colIdx = 7 Then
            Dim txt = FindVisualChild(Of TextBox)(e.EditingElement)
            If txt IsNot Nothing Then
                Dim val As Decimal = 0
                If Decimal.TryParse(txt.Text, val) Then
                    rowItem.Rdof = val
                End If
            End If
            Return
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the caret may leave the current cell. The cell is committed first. Then
    ''' the editor's own text is read, because a cancelled commit leaves the value only in the
    ''' editor. The current column is checked, and then every earlier required field.
    ''' </summary>
    Private Function ValidateCurrentCellAndDenyIfInvalid(grid As DataGrid) As Boolean
        If _isCancellingOrDeleting Then Return True

        Dim rowItem = TryCast(grid.SelectedItem, SalesServiceRowViewModel)
        If rowItem Is Nothing Then Return True

        Dim info = grid.CurrentCell
        If info.Column Is Nothing Then Return True

        Dim colIdx As Integer = grid.Columns.IndexOf(info.Column)
        Dim colHeader As String = If(info.Column.Header IsNot Nothing, info.Column.Header.ToString().Trim(), "")

        ' CommitEdit raises CellEditEnding, which may cancel the commit; any exception is ignored
        ' and the editor text is still read.
        Try : grid.CommitEdit(System.Windows.Controls.DataGridEditingUnit.Cell, True) : Catch : End Try

        If colHeader.Contains("Services") OrElse colIdx = 0 Then
            Dim cell = GetCell(grid, grid.SelectedIndex, 0)
            Dim combo = If(cell IsNot Nothing, FindVisualChild(Of ComboBox)(cell), Nothing)
            If combo IsNot Nothing Then
                Dim val As String = If(combo.SelectedItem IsNot Nothing, combo.SelectedItem.ToString(), combo.Text)
                ' Blank combo text never overwrites a Service already stored on the row.
                If Not String.IsNullOrWhiteSpace(val) Then rowItem.Service = val.Trim()
            End If
            If String.IsNullOrWhiteSpace(rowItem.Service) Then FocusAndEditCell(grid, grid.SelectedIndex, 0) : Return False
        End If

        If colHeader = "GST %" OrElse colIdx = 2 Then
            If Not colHeader.Contains("CGST") AndAlso Not colHeader.Contains("SGST") Then
                Dim cell = GetCell(grid, grid.SelectedIndex, 2)
                Dim txt = If(cell IsNot Nothing, FindVisualChild(Of TextBox)(cell), Nothing)
                If txt IsNot Nothing Then
                    Dim val As Decimal = 0
                    ' If the text does not parse, GstPer keeps its previous value, and that value
                    ' is what gets checked.
                    If Decimal.TryParse(txt.Text, val) Then rowItem.GstPer = val
                End If
                If rowItem.GstPer <= 0 Then FocusAndEditCell(grid, grid.SelectedIndex, 2) : Return False
            End If
        End If

        If colHeader = "Value" OrElse colIdx = 3 Then
            Dim cell = GetCell(grid, grid.SelectedIndex, 3)
            Dim txt = If(cell IsNot Nothing, FindVisualChild(Of TextBox)(cell), Nothing)
            If txt IsNot Nothing Then
                Dim val As Decimal = 0
                If Decimal.TryParse(txt.Text, val) Then rowItem.Value = val
            End If
            If rowItem.Value <= 0 Then FocusAndEditCell(grid, grid.SelectedIndex, 3) : Return False
        End If

        ' Prerequisites by position. For example, with focus in column 5, Service set and GstPer
        ' 0, the first test passes. The second test then sends focus to column 2 and returns False
        ' before Value is ever checked.
        If colIdx > 0 AndAlso String.IsNullOrWhiteSpace(rowItem.Service) Then
            FocusAndEditCell(grid, grid.SelectedIndex, 0)
            Return False
        ElseIf colIdx > 2 AndAlso rowItem.GstPer <= 0 Then
            FocusAndEditCell(grid, grid.SelectedIndex, 2)
            Return False
        ElseIf colIdx > 3 AndAlso rowItem.Value <= 0 Then
            FocusAndEditCell(grid, grid.SelectedIndex, 3)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True when an arrow key should move the caret within the text instead of leaving the
    ''' cell. Fully selected text counts as outside, so after SelectAll the arrow leaves at once. A
    ''' source that is not a TextBox also returns False.
    ''' </summary>
    Private Function IsCaretInsideText(originalSource As Object, movingRight As Boolean) As Boolean
        Dim tb As TextBox = TryCast(originalSource, TextBox)
        If tb IsNot Nothing Then
            Dim ss As Integer = tb.SelectionStart
            Dim sl As Integer = tb.SelectionLength

            If sl = tb.Text.Length AndAlso tb.Text.Length > 0 Then
                Return False
            End If

            ' For "250" with the caret at 1: Left gives 1 > 0, so it stays inside. With the caret
            ' at 3, Right gives 3 < 3, which is False, so the caret leaves. Empty text always
            ' leaves.
            If movingRight Then
                Return (ss + sl) < tb.Text.Length
            Else
                Return ss > 0
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' The target row is SelectedIndex plus rowOffset. Column steps skip read-only and hidden
    ''' columns. If no such column exists in that direction, or the row is out of range (for example
    ''' Up on row 0), nothing moves.
    ''' </summary>
    Private Sub NavigateToCellRelative(grid As DataGrid, rowOffset As Integer, colOffset As Integer)
        Dim cellInfo = grid.CurrentCell
        If cellInfo.Column Is Nothing Then Return

        Dim currentColIdx As Integer = grid.Columns.IndexOf(cellInfo.Column)
        Dim currentRowIdx As Integer = grid.SelectedIndex + rowOffset
        Dim currentColOffsetIdx As Integer = currentColIdx

        If colOffset <> 0 Then
            currentColOffsetIdx += colOffset
            While currentColOffsetIdx >= 0 AndAlso currentColOffsetIdx < grid.Columns.Count
                Dim col = grid.Columns(currentColOffsetIdx)
                If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then Exit While
                currentColOffsetIdx += colOffset
            End While
            If currentColOffsetIdx < 0 OrElse currentColOffsetIdx >= grid.Columns.Count Then Return
        End If

        If currentRowIdx >= 0 AndAlso currentRowIdx < grid.Items.Count Then
            grid.SelectedIndex = currentRowIdx
            FocusAndEditCell(grid, currentRowIdx, currentColOffsetIdx)
        End If
    End Sub

    ''' <summary>
    ''' Tries the next editable column in the same row, then the first editable column of the next
    ''' row. On the last row, the first press only records a stop, and a second consecutive press on
    ''' that row adds a row.
    ''' </summary>
    Private Sub NavigateToNextEditableCell(grid As DataGrid)
        Dim cellInfo = grid.CurrentCell
        If cellInfo.Column Is Nothing Then Return
        Dim nextColIdx As Integer = grid.Columns.IndexOf(cellInfo.Column) + 1
        Dim nextRowIdx As Integer = grid.SelectedIndex

        While nextColIdx < grid.Columns.Count
            Dim col = grid.Columns(nextColIdx)
            If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                FocusAndEditCell(grid, nextRowIdx, nextColIdx)
                Return
            End If
            nextColIdx += 1
        End While

        If nextRowIdx + 1 < grid.Items.Count Then
            For colIdx = 0 To grid.Columns.Count - 1
                Dim col = grid.Columns(colIdx)
                If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                    grid.SelectedIndex = nextRowIdx + 1
                    FocusAndEditCell(grid, nextRowIdx + 1, colIdx)
                    Return
                End If
            Next
        Else
            ' For example, on last row 2 the first Tab past the end sets the stop to 2 and stays
            ' put. The next Tab resets it to -1 and runs AddServiceRowCommand.
            If _lastRowStoppedIdx <> nextRowIdx Then _lastRowStoppedIdx = nextRowIdx : Return
            _lastRowStoppedIdx = -1
            Dim vm = TryCast(DataContext, SalesEntryViewModel)
            If vm IsNot Nothing AndAlso vm.AddServiceRowCommand.CanExecute(Nothing) Then
                Dim oldCount As Integer = grid.Items.Count
                vm.AddServiceRowCommand.Execute(Nothing)
                ' The item count shows whether the command actually added a row. The new row is
                ' assumed to be last.
                If grid.Items.Count > oldCount Then
                    ' Automatically focus the new row's first editable cell
                    Dim newRowIdx = grid.Items.Count - 1
                    Dim firstCol As DataGridColumn = Nothing
                    For Each col In grid.Columns
                        If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                            firstCol = col
                            Exit For
                        End If
                    Next
                    If firstCol IsNot Nothing Then
                        grid.SelectedIndex = newRowIdx
                        Dim item = grid.Items(newRowIdx)
                        Dim colIdx = grid.Columns.IndexOf(firstCol)
                        grid.CurrentCell = New DataGridCellInfo(item, firstCol)
                        FocusAndEditCell(grid, newRowIdx, colIdx)
                    End If
                Else
                    ' The add command ran but produced no row, so the entry is treated as finished
                    ' and the dialog is applied.
                    BtnApply_Click(Nothing, Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Two dispatcher passes are used. At Background priority the bounds are re-checked against the
    ''' current items, the cell is made current and editing starts. Only if a container is found and
    ''' BeginEdit succeeds does an Input-priority pass focus the realised editor: it opens a combo's
    ''' drop-down, or selects all of a TextBox.
    ''' </summary>
    Private Sub FocusAndEditCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer)
        Dispatcher.BeginInvoke(Sub()
                                   If rowIdx < 0 OrElse rowIdx >= grid.Items.Count OrElse
                                      colIdx < 0 OrElse colIdx >= grid.Columns.Count Then Return

                                   grid.SelectedIndex = rowIdx
                                   Dim item = grid.Items(rowIdx)
                                   Dim col = grid.Columns(colIdx)
                                   grid.CurrentCell = New DataGridCellInfo(item, col)

                                   Dim cell = GetCell(grid, rowIdx, colIdx)
                                   If cell IsNot Nothing Then
                                       cell.Focus()
                                       If grid.BeginEdit() Then
                                           Dispatcher.BeginInvoke(Sub()
                                                                      Dim combo = FindVisualChild(Of ComboBox)(cell)
                                                                      If combo IsNot Nothing Then
                                                                          combo.Focus()
                                                                          combo.IsDropDownOpen = True
                                                                          Dim txt = FindVisualChild(Of TextBox)(combo)
                                                                          If txt IsNot Nothing Then
                                                                              txt.Focus()
                                                                              txt.SelectAll()
                                                                          End If
                                                                      Else
                                                                          Dim txt = FindVisualChild(Of TextBox)(cell)
                                                                          If txt IsNot Nothing Then
                                                                              txt.Focus()
                                                                              txt.SelectAll()
                                                                          End If
                                                                      End If
                                                                  End Sub, DispatcherPriority.Input)
                                       End If
                                   End If
                               End Sub, DispatcherPriority.Background)
    End Sub

    Private Function GetCell(grid As DataGrid, row As Integer, column As Integer) As DataGridCell
        ' Returns Nothing when the row container has not been generated, for example a virtualised
        ' row. Callers then skip focusing.
        Dim dgRow As DataGridRow = CType(grid.ItemContainerGenerator.ContainerFromIndex(row), DataGridRow)
        If dgRow IsNot Nothing Then
            Dim presenter As DataGridCellsPresenter = FindVisualChild(Of DataGridCellsPresenter)(dgRow)
            If presenter IsNot Nothing Then
                Dim cell As DataGridCell = CType(presenter.ItemContainerGenerator.ContainerFromIndex(column), DataGridCell)
                If cell Is Nothing Then
                    ' Only a missing cell triggers ScrollIntoView. If the cell is still not
                    ' generated straight afterwards, Nothing is returned.
                    grid.ScrollIntoView(dgRow.Item, grid.Columns(column))
                    cell = CType(presenter.ItemContainerGenerator.ContainerFromIndex(column), DataGridCell)
                End If
                Return cell
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search that returns the first match in visual-tree order. A child's subtree is
    ''' searched before its later siblings, and the starting object itself is never tested.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(obj As DependencyObject) As T
        If obj Is Nothing Then Return Nothing
        Dim count As Integer = Media.VisualTreeHelper.GetChildrenCount(obj)
        For i As Integer = 0 To count - 1
            Dim child As DependencyObject = Media.VisualTreeHelper.GetChild(obj, i)
            If child IsNot Nothing AndAlso TypeOf child Is T Then Return CType(child, T)
            Dim res = FindVisualChild(Of T)(child)
            If res IsNot Nothing Then Return res
        Next
        Return Nothing
    End Function

    ' ── Habilita clic simple ("Single Click Edit") para entrar en modo edición y posicionar el cursor ────────
    Private Sub DataGridCell_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim cell = TryCast(sender, DataGridCell)
        If cell Is Nothing Then Return

        Dim dep = TryCast(e.OriginalSource, DependencyObject)
        If dep IsNot Nothing Then
            ' Clicks on buttons, toggle buttons or check boxes inside a cell keep their normal
            ' behaviour and do not start an edit.
            If FindVisualParent(Of Button)(dep) IsNot Nothing OrElse
               FindVisualParent(Of Primitives.ToggleButton)(dep) IsNot Nothing OrElse
               FindVisualParent(Of CheckBox)(dep) IsNot Nothing Then
                Return
            End If
        End If

        ' Cells already editing, and read-only cells, keep the grid's default click handling.
        If cell.IsEditing OrElse cell.IsReadOnly Then Return
        Dim grid = FindVisualParent(Of DataGrid)(cell)
        If grid Is Nothing Then Return
        If Not cell.IsFocused Then cell.Focus()
        Dim row = FindVisualParent(Of DataGridRow)(cell)
        If row IsNot Nothing Then
            Dim idx = grid.ItemContainerGenerator.IndexFromContainer(row)
            ' The row is selected in several ways so that SelectedIndex, which the navigation code
            ' relies on, matches the clicked row.
            grid.SelectedIndex = idx
            grid.SelectedItem = row.Item
            row.IsSelected = True
        End If
        grid.CurrentCell = New DataGridCellInfo(cell)
        ' The event is not marked handled, so the click also continues to the cell's own content.
        grid.BeginEdit()
        ' Defer Focus/SelectAll to ensure the editor control is fully realized.
        Dispatcher.BeginInvoke(DispatcherPriority.Input, Sub()
                                                             ' A read-only TextBox is passed over in favour of a
                                                             ' ComboBox, whose drop-down is opened.
                                                             Dim txt = FindVisualChild(Of TextBox)(cell)
                                                             If txt IsNot Nothing AndAlso Not txt.IsReadOnly Then
                                                                 txt.Focus()
                                                                 txt.SelectAll()
                                                             ElseIf FindVisualChild(Of ComboBox)(cell) IsNot Nothing Then
                                                                 FindVisualChild(Of ComboBox)(cell).Focus()
                                                                 FindVisualChild(Of ComboBox)(cell).IsDropDownOpen = True
                                                             End If
                                                         End Sub)
    End Sub

    ' ══════════════════════════════════════════════════════════════════
    '  TEXTBOX FOCUS — Click directo (PreviewMouseLeftButtonDown)
    ' ══════════════════════════════════════════════════════════════════
    Private Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim txt = TryCast(sender, TextBox)
        ' Selecting everything on focus lets typed input replace the old value.
        If txt IsNot Nothing AndAlso Not txt.IsReadOnly Then
            txt.SelectAll()
        End If
    End Sub

    Private Sub TextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim txt = TryCast(sender, TextBox)
        If txt IsNot Nothing AndAlso Not txt.IsFocused AndAlso Not txt.IsReadOnly Then
            ' Marking the first click handled stops it from placing the caret, which would undo
            ' the SelectAll done in TextBox_GotFocus. Once the TextBox has focus, later clicks
            ' place the caret normally.
            e.Handled = True
            txt.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Walks up the visual tree and returns the nearest ancestor of type T, or Nothing at the root.
    ''' The starting object itself is not tested.
    ''' </summary>
    Private Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
        Dim parentObject = Media.VisualTreeHelper.GetParent(child)
        If parentObject Is Nothing Then Return Nothing
        Dim parent = TryCast(parentObject, T)
        Return If(parent IsNot Nothing, parent, FindVisualParent(Of T)(parentObject))
    End Function
End Class

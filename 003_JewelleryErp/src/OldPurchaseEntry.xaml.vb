Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media

Public Class OldPurchaseEntry

    ''' <summary>
    ''' Validates that all required fields in a row are filled before allowing navigation
    ''' </summary>
    ''' <param name="grid">The DataGrid containing the row</param>
    ''' <param name="rowItem">The row item to validate</param>
    ''' <returns>True if row is valid, False otherwise</returns>
    Private Function ValidateRow(grid As DataGrid, rowItem As Object) As Boolean
        ' Only validate for Item Grid and Old Purchase Grid
        If grid.Name <> "ItemGrid" AndAlso grid.Name <> "PurchaseGrid" Then Return True

        Dim purchaseRow = TryCast(rowItem, PurchaseRowViewModel)
        If purchaseRow Is Nothing Then Return True

        Dim vm = TryCast(DataContext, OldPurchaseEntryViewModel)
        Dim isLooseDiamond = vm IsNot Nothing AndAlso vm.IsLooseDiamondCategory
        Dim isLooseStones = vm IsNot Nothing AndAlso vm.IsLooseStonesCategory

        ' Check if Unit is hidden (for Melted Gold, Refined Gold, Old and Purchase Old)
        ' For OldPurchaseGrid, also check PurchaseOld category
        Dim isMeltedOrRefinedOrOldCategory As Boolean = False
        ' A grid named "PurchaseGrid" starts as old. For this grid, the Unit, SCHG and DCHG checks
        ' below are therefore always skipped, whatever the category.
        Dim isOldGrid As Boolean = (grid.Name = "PurchaseGrid")
        If vm IsNot Nothing AndAlso Not String.IsNullOrEmpty(vm.BillCategory) Then
            Dim categoryName = vm.BillCategory.Trim().ToUpper()
            ' Both spellings of refined gold are matched as they appear in category names.
            If categoryName = "MELTED GOLD" OrElse categoryName = "REFINED GOLD" OrElse categoryName = "REFIND GOLD" Then
                isMeltedOrRefinedOrOldCategory = True
            End If
            If vm.CategoriesTable IsNot Nothing Then
                ' If the lookup throws, it is treated as "not found", and the name test below
                ' still decides.
                Try
                    ' Apostrophes are doubled because DataTable.Select takes a filter expression
                    ' in which a single quote ends the string literal.
                    Dim categoryRow = vm.CategoriesTable.Select($"CategoryName = '{categoryName.Replace("'", "''")}'")
                    If categoryRow.Length > 0 AndAlso vm.CategoriesTable.Columns.Contains("CategoryType") AndAlso categoryRow(0)("CategoryType").ToString().ToUpper() = "OLD" Then
                        isOldGrid = True
                    End If
                Catch ex As Exception
                    ' Ignore exceptions for category lookup
                End Try
            End If
            If Not isOldGrid Then
                ' Any category whose name contains "OLD" counts as old, even when the category
                ' table has no row for it.
                If categoryName.Contains("OLD") OrElse categoryName.Contains("PURCHASEOLD") Then
                    isOldGrid = True
                End If
            End If
        End If

        Dim colGrWt As DataGridColumn = Nothing
        Dim colRate As DataGridColumn = Nothing
        Dim colUnit As DataGridColumn = Nothing
        Dim colSCHG As DataGridColumn = Nothing
        Dim colDCHG As DataGridColumn = Nothing
        Dim colMCHG As DataGridColumn = Nothing

        ' Columns are found by header text. Renaming a header stops validation from focusing that
        ' column, though the check itself still fails the row.
        For Each col As DataGridColumn In grid.Columns
            If col.Header IsNot Nothing Then
                Dim header = col.Header.ToString().Trim().ToUpper()
                If header = "GRWT" Then
                    colGrWt = col
                End If
                If header = "RATE" Then
                    colRate = col
                End If
                If header = "UNIT" Then
                    colUnit = col
                End If
                If header = "SCHG" Then
                    colSCHG = col
                End If
                If header = "DCHG" Then
                    colDCHG = col
                End If
                If header = "MCHG" Then
                    colMCHG = col
                End If
            End If
        Next

        ' For Loose Diamond category, DWT is required instead of Gr.Wt
        ' For Loose Stones category, STWT is required instead of Gr.Wt
        ' For other categories, Gr.Wt is required
        If isLooseDiamond Then
            ' For loose diamonds and loose stones, a missing weight returns without moving focus.
            ' Only the later checks set a cell to edit.
            If purchaseRow.Dwt <= 0 Then
                Return False
            End If
        ElseIf isLooseStones Then
            If purchaseRow.Stwt <= 0 Then
                Return False
            End If
        ElseIf purchaseRow.Grwt <= 0 Then
            ' Set focus to GrWt column
            If colGrWt IsNot Nothing Then
                Dim rowIdx = grid.Items.IndexOf(rowItem)
                grid.CurrentCell = New DataGridCellInfo(rowItem, colGrWt)
                FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(colGrWt))
            End If
            Return False
        End If

        ' Validate Ntwt and Rate ALWAYS
        If purchaseRow.Ntwt <= 0 Then
            ' Set focus to GrWt column
            If colGrWt IsNot Nothing Then
                Dim rowIdx = grid.Items.IndexOf(rowItem)
                grid.CurrentCell = New DataGridCellInfo(rowItem, colGrWt)
                FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(colGrWt))
            End If
            Return False
        End If
        If purchaseRow.Rate <= 0 Then
            ' Set focus to Rate column
            If colRate IsNot Nothing Then
                Dim rowIdx = grid.Items.IndexOf(rowItem)
                grid.CurrentCell = New DataGridCellInfo(rowItem, colRate)
                FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(colRate))
            End If
            Return False
        End If

        ' T.Amount must be > 0
        If purchaseRow.TotalAmount <= 0 Then
            ' Set focus to Rate column
            If colRate IsNot Nothing Then
                Dim rowIdx = grid.Items.IndexOf(rowItem)
                grid.CurrentCell = New DataGridCellInfo(rowItem, colRate)
                FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(colRate))
            End If
            Return False
        End If

        ' Unit is required except for Old, Melted/Refined Gold, Loose Diamond and Loose Stones
        If Not isOldGrid AndAlso Not isMeltedOrRefinedOrOldCategory AndAlso Not isLooseDiamond AndAlso Not isLooseStones AndAlso purchaseRow.Unit <= 0 Then
            If colUnit IsNot Nothing Then
                Dim rowIdx = grid.Items.IndexOf(rowItem)
                grid.CurrentCell = New DataGridCellInfo(rowItem, colUnit)
                FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(colUnit))
            End If
            Return False
        End If

        ' Validate SCHG if STWT is available (only for non-Old grids)
        If Not isOldGrid AndAlso purchaseRow.Stwt > 0 AndAlso purchaseRow.Schg <= 0 Then
            If colSCHG IsNot Nothing Then
                Dim rowIdx = grid.Items.IndexOf(rowItem)
                grid.CurrentCell = New DataGridCellInfo(rowItem, colSCHG)
                FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(colSCHG))
            End If
            Return False
        End If

        ' Validate DCHG if DWT is available (only for non-Old grids)
        If Not isOldGrid AndAlso purchaseRow.Dwt > 0 AndAlso purchaseRow.Dchg <= 0 Then
            ' Set focus to DCHG column
            If colDCHG IsNot Nothing Then
                Dim rowIdx = grid.Items.IndexOf(rowItem)
                grid.CurrentCell = New DataGridCellInfo(rowItem, colDCHG)
                FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(colDCHG))
            End If
            Return False
        End If

        ' MCHG must not be negative
        If purchaseRow.Mchg < 0 Then
            ' Set focus to MCHG column
            If colMCHG IsNot Nothing Then
                Dim rowIdx = grid.Items.IndexOf(rowItem)
                grid.CurrentCell = New DataGridCellInfo(rowItem, colMCHG)
                FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(colMCHG))
            End If
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Class handlers apply process-wide, so they are registered only once.
    ''' </summary>
    Private Shared _textBoxClassHandlersRegistered As Boolean = False

    Public Sub New()
        InitializeComponent()
        If Not _textBoxClassHandlersRegistered Then
            _textBoxClassHandlersRegistered = True
            ' Register GotFocus event handler to select all text when TextBox receives focus
            EventManager.RegisterClassHandler(GetType(TextBox), UIElement.GotFocusEvent, New RoutedEventHandler(AddressOf TextBox_GotFocus))
            ' Register PreviewMouseLeftButtonDown to handle focus when TextBox is not focused yet
            EventManager.RegisterClassHandler(GetType(TextBox), UIElement.PreviewMouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf TextBox_PreviewMouseLeftButtonDown))
        End If
    End Sub

    ''' <summary>
    ''' Handles PreviewKeyDown for the grids: + jumps to Remarks, Delete removes the selected row,
    ''' Enter and arrow keys move between editable cells
    ''' </summary>
    Private Sub ItemGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim grid = TryCast(sender, DataGrid)
        If grid Is Nothing Then Exit Sub

        ' Handle + key on DataGrid cells (Item Grid and Service Grid)
        If e.Key = Key.Add OrElse e.Key = Key.OemPlus Then
            ' Commit any pending edit
            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            grid.CommitEdit(DataGridEditingUnit.Row, True)
            e.Handled = True
            Dim vm = TryCast(Me.DataContext, OldPurchaseEntryViewModel)
            If grid.Name = "ServiceGrid" Then
                ' Deferred to Input priority so focus moves after this key event has finished
                ' routing through the grid.
                Dispatcher.BeginInvoke(Sub()
                                           If txtRemarks IsNot Nothing Then
                                               txtRemarks.Focus()
                                               txtRemarks.SelectAll()
                                           Else
                                               btnSave.Focus()
                                           End If
                                       End Sub, System.Windows.Threading.DispatcherPriority.Input)
            Else
                Dispatcher.BeginInvoke(Sub()
                                           If txtRemarks IsNot Nothing Then
                                               txtRemarks.Focus()
                                               txtRemarks.SelectAll()
                                           Else
                                               btnSave.Focus()
                                           End If
                                       End Sub, System.Windows.Threading.DispatcherPriority.Input)
            End If
            Return
        End If

        If e.Key = Key.Delete Then
            Dim currentFocus = TryCast(Keyboard.FocusedElement, UIElement)
            Dim focusedTextBox = TryCast(currentFocus, TextBox)

            ' If focus is in an editable TextBox with text after the caret, let Delete remove that character
            If focusedTextBox IsNot Nothing Then
                ' Delete removes a character only when the text box is editable, nothing is
                ' selected and the caret is before the end. A selection or a caret at the end
                ' removes the whole row. Since focus selects all text, a freshly entered cell
                ' falls into the removal case.
                If Not focusedTextBox.IsReadOnly AndAlso focusedTextBox.SelectedText.Length = 0 AndAlso focusedTextBox.CaretIndex < focusedTextBox.Text.Length Then
                    Exit Sub
                End If
            End If

            ' Otherwise, handle row deletion
            e.Handled = True
            ' Commit any pending edit
            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            grid.CommitEdit(DataGridEditingUnit.Row, True)

            ' Delete the selected row (for Item Grid, Service Grid, and Old Purchase Grid)
            Dim vm = TryCast(Me.DataContext, OldPurchaseEntryViewModel)
            If vm IsNot Nothing Then
                ' Handle Item Grid and Old Purchase Grid
                If grid.Name = "ItemGrid" OrElse grid.Name = "PurchaseGrid" Then
                    ' No row is passed to the command. The grid's SelectedItem is bound to
                    ' SelectedRow, which is how the current row reaches the view model.
                    If vm.RemoveRowCommand.CanExecute(Nothing) Then
                        vm.RemoveRowCommand.Execute(Nothing)
                    End If
                ElseIf grid.Name = "ServiceGrid" Then
                    ' Handle Service Grid
                    If vm.RemoveServiceRowCommand.CanExecute(Nothing) Then
                        vm.RemoveServiceRowCommand.Execute(Nothing)
                    End If
                End If
            End If
            Exit Sub
        End If

        ' Enter commits only the cell. The row is committed when navigation leaves it or a row is
        ' added.
        If e.Key = Key.Enter Then
            e.Handled = True
            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            ' Navigate to next editable cell
            NavigateToNextEditableCell(grid)
            Exit Sub
        End If

        If e.Key = Key.Left OrElse e.Key = Key.Right OrElse e.Key = Key.Up OrElse e.Key = Key.Down Then
            Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing Then
                ' Arrow keys inside a combo box are left to the combo so it can move through its
                ' list.
                If FindVisualParent(Of ComboBox)(focusedElement) IsNot Nothing Then
                    Return
                End If

                Dim focusedTextBox = TryCast(focusedElement, TextBox)
                If focusedTextBox IsNot Nothing Then
                    ' Left and Right move the caret inside the text until it reaches an edge. Only
                    ' then do they move between cells.
                    If e.Key = Key.Left AndAlso focusedTextBox.CaretIndex > 0 Then
                        Return
                    End If
                    If e.Key = Key.Right AndAlso focusedTextBox.CaretIndex < focusedTextBox.Text.Length Then
                        Return
                    End If
                End If
            End If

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
    ''' Programmatically focus and start editing a cell in the DataGrid
    ''' </summary>
    Private Sub FocusAndEditCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer)
        ' Background priority lets row and cell containers be generated before the cell is looked
        ' up. A cell that is still not realized is silently skipped.
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub()
            Dim cell As DataGridCell = GetCell(grid, rowIdx, colIdx)
            If cell IsNot Nothing Then
                cell.Focus()
                ' Automatically begin edit mode by setting focus on the TextBox/ComboBox inside the cell
                ' Use dispatcher again to ensure cell template is fully rendered before accessing TextBox
                If grid.BeginEdit() Then
                    ' A second deferral waits for the editing template to be in the visual tree
                    ' before looking for its text box or combo.
                    Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, New Action(Sub()
                        Dim txt As TextBox = FindVisualChild(Of TextBox)(cell)
                        If txt IsNot Nothing Then
                            txt.Focus()
                            txt.SelectAll()
                        Else
                            Dim combo As ComboBox = FindVisualChild(Of ComboBox)(cell)
                            If combo IsNot Nothing Then
                                combo.Focus()
                            End If
                        End If
                    End Sub))
                End If
            End If
        End Sub))
    End Sub

    ''' <summary>
    ''' -1 means no row is armed for auto-add. The value is shared by every grid that routes through
    ''' this control.
    ''' </summary>
    Private _lastRowStoppedIdx As Integer = -1

    ''' <summary>
    ''' Navigate to next editable cell in DataGrid row (only visible, editable cells)
    ''' </summary>
    Private Sub NavigateToNextEditableCell(grid As DataGrid)
        ' Without a current column there is no position to move from, so the key does nothing.
        If grid.CurrentCell.Column Is Nothing Then Exit Sub

        Dim currentColIdx As Integer = grid.Columns.IndexOf(grid.CurrentCell.Column)
        Dim rowIdx As Integer = grid.Items.IndexOf(grid.CurrentCell.Item)

        ' Find next editable, visible column in same row
        Dim nextColumn As DataGridColumn = Nothing
        ' Hidden and read-only columns are skipped. Columns collapsed for a category never take
        ' focus.
        For i As Integer = currentColIdx + 1 To grid.Columns.Count - 1
            If Not grid.Columns(i).IsReadOnly AndAlso grid.Columns(i).Visibility = Visibility.Visible Then
                nextColumn = grid.Columns(i)
                Exit For
            End If
        Next

        If nextColumn IsNot Nothing Then
            ' Navigate to next column in same row
            Dim nextColIdx As Integer = grid.Columns.IndexOf(nextColumn)
            FocusAndEditCell(grid, rowIdx, nextColIdx)
        Else
            ' No next column in this row, check if we should move to next row
            Dim currentRowItem = grid.Items(rowIdx)

            ' Validate current row before allowing navigation to next row
            If Not ValidateRow(grid, currentRowItem) Then
                ' Validation failed - stay on current row and focus on the appropriate field
                Return
            End If

            Dim nextRowIdx As Integer = rowIdx + 1

            If nextRowIdx < grid.Items.Count Then
                ' Move to first editable, visible column in next row
                Dim firstEditableColumn As DataGridColumn = Nothing
                For Each col As DataGridColumn In grid.Columns
                    If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                        firstEditableColumn = col
                        Exit For
                    End If
                Next

                If firstEditableColumn IsNot Nothing Then
                    Dim firstColIdx As Integer = grid.Columns.IndexOf(firstEditableColumn)
                    grid.SelectedIndex = nextRowIdx
                    grid.CurrentCell = New DataGridCellInfo(grid.Items(nextRowIdx), firstEditableColumn)
                    FocusAndEditCell(grid, nextRowIdx, firstColIdx)
                End If
            Else
                ' At last row - add new row and move to first column
                Dim vm = TryCast(Me.DataContext, OldPurchaseEntryViewModel)
                If grid.Name = "ItemGrid" OrElse grid.Name = "PurchaseGrid" Then
                    ' If already on that row, add a new one
                    If vm IsNot Nothing Then
                        ' At the last cell of the last row, the first Enter or Right only arms
                        ' this index and stays put. A second press on the same row adds a new row.
                        If _lastRowStoppedIdx <> rowIdx Then
                            _lastRowStoppedIdx = rowIdx
                            Return ' Don't auto-add yet, wait for another key press
                        End If

                        ' Disarms, so that after the add the next last-row stop again needs two
                        ' presses.
                        _lastRowStoppedIdx = -1
                        ' Commit the CURRENT edit into current row item before AddRow clears it!
                        grid.CommitEdit(DataGridEditingUnit.Row, True)
                        vm.AddRowCommand.Execute(Nothing)

                        ' The new row is taken to be the last item in the grid.
                        Dim newRowIdx As Integer = grid.Items.Count - 1
                        If newRowIdx >= 0 Then
                            ' Move to first editable, visible column in new row
                            Dim firstEditableColumn As DataGridColumn = Nothing
                            For Each col As DataGridColumn In grid.Columns
                                If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                                    firstEditableColumn = col
                                    Exit For
                                End If
                            Next

                            If firstEditableColumn IsNot Nothing Then
                                grid.SelectedIndex = newRowIdx
                                Dim newRowItem = grid.Items(newRowIdx)
                                Dim firstColIdx As Integer = grid.Columns.IndexOf(firstEditableColumn)
                                grid.CurrentCell = New DataGridCellInfo(newRowItem, firstEditableColumn)
                                FocusAndEditCell(grid, newRowIdx, firstColIdx)
                            End If
                        End If
                    End If
                ElseIf grid.Name = "ServiceGrid" Then
                    ' Handle Service Grid - trigger service row addition
                    If vm IsNot Nothing Then
                        vm.AddServiceRowCommand.Execute(Nothing)
                        Dim newRowIdx As Integer = grid.Items.Count - 1
                        If newRowIdx >= 0 Then
                            Dim firstEditableColumn As DataGridColumn = Nothing
                            For Each col As DataGridColumn In grid.Columns
                                If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                                    firstEditableColumn = col
                                    Exit For
                                End If
                            Next

                            If firstEditableColumn IsNot Nothing Then
                                grid.SelectedIndex = newRowIdx
                                Dim newRowItem = grid.Items(newRowIdx)
                                Dim firstColIdx As Integer = grid.Columns.IndexOf(firstEditableColumn)
                                grid.CurrentCell = New DataGridCellInfo(newRowItem, firstEditableColumn)
                                FocusAndEditCell(grid, newRowIdx, firstColIdx)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Navigate to previous editable cell in DataGrid row (only visible, editable cells)
    ''' </summary>
    Private Sub NavigateToPreviousEditableCell(grid As DataGrid)
        Dim cell As DataGridCellInfo = grid.CurrentCell
        If cell.Column Is Nothing Then Exit Sub

        Dim currentColIdx As Integer = grid.Columns.IndexOf(cell.Column)

        ' Find previous editable, visible column in same row
        Dim previousColumn As DataGridColumn = Nothing
        For i As Integer = currentColIdx - 1 To 0 Step -1
            Dim col As DataGridColumn = grid.Columns(i)
            If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                previousColumn = col
                Exit For
            End If
        Next

        If previousColumn IsNot Nothing Then
            ' Navigate to previous column in same row
            Dim rowItem As Object = grid.SelectedItem
            Dim prevColIdx As Integer = grid.Columns.IndexOf(previousColumn)
            grid.CurrentCell = New DataGridCellInfo(rowItem, previousColumn)
            Dim rowIdx2 As Integer = grid.Items.IndexOf(rowItem)
            FocusAndEditCell(grid, rowIdx2, prevColIdx)
        Else
            ' No previous column in this row, check if we should move to previous row
            Dim currentRowItem = grid.SelectedItem

            ' Validate current row before allowing navigation to previous row
            If Not ValidateRow(grid, currentRowItem) Then
                ' Validation failed - stay on current row
                Return
            End If

            Dim currentRowIdx As Integer = grid.Items.IndexOf(grid.SelectedItem)
            Dim previousRowIdx As Integer = currentRowIdx - 1

            ' On the first row the current row is still validated, but nothing moves.
            If previousRowIdx >= 0 Then
                ' Move to last editable, visible column in previous row
                Dim lastEditableColumn As DataGridColumn = Nothing
                For i As Integer = grid.Columns.Count - 1 To 0 Step -1
                    Dim col As DataGridColumn = grid.Columns(i)
                    If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                        lastEditableColumn = col
                        Exit For
                    End If
                Next

                If lastEditableColumn IsNot Nothing Then
                    grid.SelectedIndex = previousRowIdx
                    Dim prevRowItem = grid.Items(previousRowIdx)
                    Dim lastColIdx As Integer = grid.Columns.IndexOf(lastEditableColumn)
                    grid.CurrentCell = New DataGridCellInfo(prevRowItem, lastEditableColumn)
                    FocusAndEditCell(grid, previousRowIdx, lastColIdx)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Navigate to cell in same column, adjacent row (direction: -1 for up, 1 for down)
    ''' </summary>
    Private Sub NavigateToVerticalCell(grid As DataGrid, direction As Integer)
        Dim cell As DataGridCellInfo = grid.CurrentCell
        If cell.Column Is Nothing Then Exit Sub

        ' Validate current row before allowing navigation to next/previous row
        Dim currentRowItem = grid.SelectedItem
        ' Up and Down validate the current row even when the move would go past either end. Down
        ' on the last row never adds a row; only Enter or Right does.
        If Not ValidateRow(grid, currentRowItem) Then
            ' Validation failed - stay on current row
            Return
        End If

        Dim currentRowIdx As Integer = grid.Items.IndexOf(grid.SelectedItem)
        Dim newRowIdx As Integer = currentRowIdx + direction

        ' Beyond the first or last row, focus stays where it is.
        If newRowIdx >= 0 AndAlso newRowIdx < grid.Items.Count Then
            grid.SelectedIndex = newRowIdx
            Dim newRowItem = grid.Items(newRowIdx)
            Dim col As DataGridColumn = cell.Column
            Dim colIdx As Integer = grid.Columns.IndexOf(col)
            grid.CurrentCell = New DataGridCellInfo(newRowItem, col)
            FocusAndEditCell(grid, newRowIdx, colIdx)
        End If
    End Sub

    ''' <summary>
    ''' Move focus to DataGrid first editable cell to start editing
    ''' </summary>
    Private Sub MoveFocusToDataGrid(grid As DataGrid)
        ' If grid has rows, find first editable column and move focus there
        If grid.Items.Count > 0 Then
            ' Find first editable, visible column
            Dim firstEditableColumn As DataGridColumn = Nothing
            For Each col As DataGridColumn In grid.Columns
                If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                    firstEditableColumn = col
                    Exit For
                End If
            Next

            If firstEditableColumn IsNot Nothing Then
                grid.Focus()
                grid.SelectedIndex = 0
                Dim firstRow = grid.Items(0)
                Dim colIdx As Integer = grid.Columns.IndexOf(firstEditableColumn)
                grid.CurrentCell = New DataGridCellInfo(firstRow, firstEditableColumn)
                ' Automatically start editing the cell
                Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Sub()
                    Dim cell As DataGridCell = GetCell(grid, 0, colIdx)
                    If cell IsNot Nothing Then
                        cell.Focus()
                        If grid.BeginEdit() Then
                            Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, New Action(Sub()
                                Dim txt As TextBox = FindVisualChild(Of TextBox)(cell)
                                If txt IsNot Nothing Then
                                    txt.Focus()
                                    txt.SelectAll()
                                Else
                                    Dim combo As ComboBox = FindVisualChild(Of ComboBox)(cell)
                                    If combo IsNot Nothing Then
                                        combo.Focus()
                                    End If
                                End If
                            End Sub))
                        End If
                    End If
                End Sub))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Get DataGridCell for a specific row and column index
    ''' </summary>
    Private Function GetCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer) As DataGridCell
        ' With row virtualization, a row scrolled out of view has no container until it is
        ' scrolled into view and laid out.
        Dim row As DataGridRow = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        If row Is Nothing Then
            grid.UpdateLayout()
            grid.ScrollIntoView(grid.Items(rowIdx))
            row = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        End If

        If row IsNot Nothing Then
            Dim presenter As DataGridCellsPresenter = FindVisualChild(Of DataGridCellsPresenter)(row)
            If presenter Is Nothing Then
                row.UpdateLayout()
                presenter = FindVisualChild(Of DataGridCellsPresenter)(row)
            End If

            If presenter IsNot Nothing Then
                Dim cell As DataGridCell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                If cell Is Nothing Then
                    ' Columns are virtualized as well, so the cell may need its own scroll before
                    ' its container exists. Nothing is returned if it still does not exist.
                    grid.ScrollIntoView(row.Item, grid.Columns(colIdx))
                    grid.UpdateLayout()
                    cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                End If
                Return cell
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Handles PreviewMouseLeftButtonDown event for Item Grid cells, Service Grid cells, and Old Purchase Rate cells
    ''' </summary>
    Private Sub DataGridCell_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim grid = TryCast(sender, DataGridCell)
        If grid IsNot Nothing Then
            ' Check if the click originated from a Button or CheckBox inside the cell
            ' If so, don't interfere with the click event
            Dim originalSource = TryCast(e.OriginalSource, DependencyObject)
            If originalSource IsNot Nothing Then
                Dim parentButton = FindVisualParent(Of Button)(originalSource)
                Dim parentToggleButton = FindVisualParent(Of System.Windows.Controls.Primitives.ToggleButton)(originalSource)
                Dim parentCheckBox = FindVisualParent(Of CheckBox)(originalSource)
                ' Buttons, toggle buttons and check boxes inside a cell keep their own click, with
                ' no edit started.
                If parentButton IsNot Nothing OrElse parentToggleButton IsNot Nothing OrElse parentCheckBox IsNot Nothing Then
                    ' Allow the button/checkbox to handle its own click event
                    Return
                End If
            End If

            ' Cells already editing or read-only are left to the grid's default click handling.
            If Not grid.IsEditing AndAlso Not grid.IsReadOnly Then
                Dim parentGrid = FindVisualParent(Of DataGrid)(grid)
                If parentGrid IsNot Nothing Then
                    ' Set focus on the cell
                    If Not grid.IsFocused Then
                        grid.Focus()
                    End If
                    ' Select the row entirely when clicking a cell
                    Dim row As DataGridRow = FindVisualParent(Of DataGridRow)(grid)
                    If row IsNot Nothing Then
                        Dim rowIndex = parentGrid.ItemContainerGenerator.IndexFromContainer(row)
                        parentGrid.SelectedIndex = rowIndex
                        parentGrid.SelectedItem = row.Item
                        ' Also select the row visually
                        row.IsSelected = True
                    End If
                    ' Set CurrentCell and enter edit mode
                    parentGrid.CurrentCell = New DataGridCellInfo(grid)
                    parentGrid.BeginEdit()
                    ' Find TextBox/ComboBox in the cell and set focus
                    Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, New Action(Sub()
                        Dim txt As TextBox = FindVisualChild(Of TextBox)(grid)
                        If txt IsNot Nothing AndAlso Not txt.IsReadOnly Then
                            txt.Focus()
                            txt.SelectAll()
                        Else
                            Dim combo As ComboBox = FindVisualChild(Of ComboBox)(grid)
                            If combo IsNot Nothing Then
                                combo.Focus()
                                ' A click on a combo cell opens its list straight away.
                                combo.IsDropDownOpen = True
                            End If
                        End If
                    End Sub))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles GotFocus event to select all text when TextBox receives focus
    ''' </summary>
    Private Shared Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim txt = TryCast(sender, TextBox)
        If txt IsNot Nothing AndAlso Not txt.IsReadOnly Then
            txt.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Handles PreviewMouseLeftButtonDown to focus TextBox when clicked (before GotFocus)
    ''' </summary>
    Private Shared Sub TextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim txt = TryCast(sender, TextBox)
        If txt IsNot Nothing AndAlso Not txt.IsFocused AndAlso Not txt.IsReadOnly Then
            ' Set focus and mark event as handled so GotFocus will trigger SelectAll
            e.Handled = True
            txt.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Find visual parent of specific type in the visual tree
    ''' </summary>
    Private Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
        ' The search starts at the parent, so the element itself is never returned.
        Dim parent As DependencyObject = VisualTreeHelper.GetParent(child)
        If parent Is Nothing Then Return Nothing

        Dim parentT = TryCast(parent, T)
        If parentT IsNot Nothing Then
            Return parentT
        Else
            Return FindVisualParent(Of T)(parent)
        End If
    End Function

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        ' Deferred so the name box gets focus after the control has finished loading.
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, New Action(Sub()
                                                                                                  If cmbOldName IsNot Nothing Then
                                                                                                      FocusControl(cmbOldName)
                                                                                                  End If
                                                                                              End Sub))
    End Sub

    ''' <summary>
    ''' LayoutUpdated fires on every layout pass, so the totals widths follow column resizing and
    ''' visibility changes.
    ''' </summary>
    Private Sub PurchaseGrid_LayoutUpdated(sender As Object, e As EventArgs) Handles PurchaseGrid.LayoutUpdated
        SyncOldPurchaseTotalsColumnWidths()
    End Sub



    ''' <summary>
    ''' Handles CellEditEnding to remove '*' after edit and recalculate running totals/amounts
    ''' </summary>
    Private Sub ItemGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        If Not TypeOf sender Is DataGrid Then Return

        If e.EditAction = DataGridEditAction.Commit Then
            ' Handle '*' percentage logic
            Dim txt = Me.FindVisualChild(Of TextBox)(e.EditingElement)
            If txt IsNot Nothing AndAlso txt.Text IsNot Nothing Then
                Dim val = txt.Text.Trim()
                ' If the number before "*" parses in neither culture, or the column is not SCHG,
                ' DCHG or MCHG, the text is left as typed, "*" included.
                If val.EndsWith("*") Then
                    Dim numStr = val.Substring(0, val.Length - 1).Trim()
                    Dim parsedVal As Decimal
                    ' The current culture is tried first, then the invariant culture, so "1.5"
                    ' still parses where the decimal separator is a comma.
                    If Decimal.TryParse(numStr, System.Globalization.NumberStyles.Any And Not System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.CurrentCulture, parsedVal) OrElse
                       Decimal.TryParse(numStr, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, parsedVal) Then

                        Dim row = TryCast(e.Row.Item, PurchaseRowViewModel)
                        If row IsNot Nothing Then
                            Dim headerText As String = ""
                            If e.Column.Header IsNot Nothing Then
                                headerText = e.Column.Header.ToString().Trim().ToUpper()
                            End If

                            If headerText = "SCHG" Then
                                ' A value ending in "*" is a rate to expand rather than a charge.
                                ' SCHG becomes STWT divided by 5, times that rate, rounded to 2
                                ' places. For example, STWT 2.5 and "400*" give 2.5 / 5 × 400 =
                                ' 200.00.
                                Dim calculated = Math.Round((row.Stwt / 5D) * parsedVal, 2)
                                ' The result is written with invariant formatting, and only the
                                ' text box holds it until the binding source is updated below.
                                txt.Text = calculated.ToString(System.Globalization.CultureInfo.InvariantCulture)
                            ElseIf headerText = "DCHG" Then
                                ' DCHG with "*" uses the same rule as SCHG but on DWT. For
                                ' example, DWT 0.75 and "1000*" give 0.75 / 5 × 1000 = 150.00.
                                Dim calculated = Math.Round((row.Dwt / 5D) * parsedVal, 2)
                                txt.Text = calculated.ToString(System.Globalization.CultureInfo.InvariantCulture)
                            ElseIf headerText = "MCHG" Then
                                ' MCHG with "*" multiplies NTWT by the rate, with no division. For
                                ' example, NTWT 10.25 and "120*" give 1230.00.
                                Dim calculated = Math.Round(row.Ntwt * parsedVal, 2)
                                txt.Text = calculated.ToString(System.Globalization.CultureInfo.InvariantCulture)
                            End If
                        End If
                    End If
                End If

                ' Sync the modified text back to the view model to avoid BindingGroup not committing it 
                ' when RecalculateRow internally calls CommitEdit and overrides it.
                Dim bindingExpr = txt.GetBindingExpression(TextBox.TextProperty)
                If bindingExpr IsNot Nothing Then
                    bindingExpr.UpdateSource()
                End If
            End If

            Dim rowItem As PurchaseRowViewModel = TryCast(e.Row.Item, PurchaseRowViewModel)
            If rowItem IsNot Nothing Then
                ' Determine which column was edited
                Dim headerText As String = ""
                If e.Column.Header IsNot Nothing Then
                    headerText = e.Column.Header.ToString().Trim().ToUpper()
                End If

                ' If T.AMOUNT (or Amount) column was edited, don't recalculate anything. Just update totals.
                If headerText = "TOTAL AMOUNT" OrElse headerText = "AMOUNT" Then
                    If rowItem.ParentViewModel IsNot Nothing Then
                        rowItem.ParentViewModel.UpdateTotals()
                    End If
                Else
                    ' Recalculate amount from the row and update totals
                    rowItem.RecalculateRow()
                    If rowItem.ParentViewModel IsNot Nothing Then
                        rowItem.ParentViewModel.UpdateTotals()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles PreparingCellForEdit to auto-open ComboBox dropdown on edit for Item Grid
    ''' </summary>
    Private Sub DataGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        ' Check if EditingElement itself is a ComboBox (for IsReadOnly columns like Setting)
        Dim combo = TryCast(e.EditingElement, ComboBox)
        ' The dropdown opens as soon as a combo cell enters edit, and Enter then commits and moves
        ' on.
        If combo IsNot Nothing Then
            ' Open dropdown immediately for IsReadOnly ComboBox
            combo.IsDropDownOpen = True
            ' Also handle keyboard events for ComboBox to allow Enter to navigate
            AddHandler combo.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
        Else
            ' Look for a ComboBox inside the editing element
            combo = Me.FindVisualChild(Of ComboBox)(e.EditingElement)
            If combo IsNot Nothing Then
                ' Open dropdown immediately
                combo.IsDropDownOpen = True
                ' Also handle keyboard events for ComboBox to allow Enter to navigate
                AddHandler combo.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
            Else
                ' Handle TextBox focus for Service Grid and Item Grid cells
                Dim txt = TryCast(e.EditingElement, TextBox)
                If txt Is Nothing Then
                    txt = Me.FindVisualChild(Of TextBox)(e.EditingElement)
                End If

                If txt IsNot Nothing Then
                    ' Deferred so the text box is focused and selected after the grid finishes
                    ' entering edit mode.
                    Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, New Action(Sub()
                        ' Focus and select all text in the TextBox
                        txt.Focus()
                        txt.SelectAll()
                    End Sub))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles PreviewKeyDown for ComboBox in cell edit mode
    ''' </summary>
    Private Sub ComboBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim cb = TryCast(sender, ComboBox)
        If cb Is Nothing Then Exit Sub

        ' With the list closed, the first arrow only opens it. Once open, arrows are not handled
        ' here so the combo moves its selection.
        If e.Key = Key.Up OrElse e.Key = Key.Down Then
            ' Open dropdown if closed, and let the ComboBox handle the arrow key for selection
            If Not cb.IsDropDownOpen Then
                cb.IsDropDownOpen = True
                ' Note: we don't set e.Handled = True so the ComboBox natively handles the arrow movement
                Return
            End If
        ElseIf e.Key = Key.Enter Then
            ' Handle Enter key for ComboBox - close dropdown and move to next cell
            Dim grid = FindVisualParent(Of DataGrid)(cb)
            If grid IsNot Nothing Then
                e.Handled = True
                ' Force binding update
                Dim bindingExpr = cb.GetBindingExpression(ComboBox.TextProperty)
                If bindingExpr IsNot Nothing Then
                    bindingExpr.UpdateSource()
                End If
                bindingExpr = cb.GetBindingExpression(System.Windows.Controls.Primitives.Selector.SelectedItemProperty)
                If bindingExpr IsNot Nothing Then
                    bindingExpr.UpdateSource()
                End If
                bindingExpr = cb.GetBindingExpression(System.Windows.Controls.Primitives.Selector.SelectedValueProperty)
                If bindingExpr IsNot Nothing Then
                    bindingExpr.UpdateSource()
                End If
                cb.IsDropDownOpen = False
                grid.CommitEdit(DataGridEditingUnit.Cell, True)
                ' Navigate to next cell
                NavigateToNextEditableCell(grid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles PreviewKeyDown for Remarks to move focus to Save on + or Enter press
    ''' </summary>
    Private Sub txtRemarks_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Enter and plus move focus to Save without pressing it.
        If e.Key = Key.Add OrElse e.Key = Key.OemPlus OrElse e.Key = Key.Enter Then
            e.Handled = True
            btnSave.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Handles PreviewKeyDown for Old Purchase grid to link navigation with main grids logic
    ''' </summary>
    Private Sub PurchaseGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ItemGrid_PreviewKeyDown(sender, e)
    End Sub

    ''' <summary>
    ''' Handles PreparingCellForEdit for Old Purchase grid
    ''' </summary>
    Private Sub PurchaseGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        DataGrid_PreparingCellForEdit(sender, e)
    End Sub

    ''' <summary>
    ''' Handles CellEditEnding for Old Purchase rate calculation
    ''' </summary>
    Private Sub PurchaseGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        ItemGrid_CellEditEnding(sender, e)
    End Sub

    ''' <summary>
    ''' Handles beginning edit for Old Purchase Rate column
    ''' </summary>
    Private Sub PurchaseGrid_BeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs)
        ' Prevent editing of Rate column when the row's rate is read-only
        Dim rowItem As PurchaseRowViewModel = TryCast(e.Row.Item, PurchaseRowViewModel)
        If rowItem Is Nothing Then Exit Sub

        Dim columnHeader As String = If(e.Column.Header IsNot Nothing, e.Column.Header.ToString().Trim().ToUpper(), "")
        ' Cancelling here makes FocusAndEditCell's BeginEdit return False. Keyboard navigation can
        ' still land on a read-only Rate, because the column itself is not read-only; it just does
        ' not open an editor.
        If columnHeader = "RATE" AndAlso rowItem.IsRateReadOnly Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Syncs the totals column widths once the Old Purchase grid is loaded
    ''' </summary>
    Private Sub PurchaseGrid_Loaded(sender As Object, e As RoutedEventArgs)
        SyncOldPurchaseTotalsColumnWidths()
    End Sub

    ''' <summary>
    ''' Handles SelectionChanged event for ComboBoxes in DataGrid to commit selection immediately
    ''' </summary>
    Private Sub ComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim combo = TryCast(sender, ComboBox)
        ' Only an actual selection pushes the text. Typing alone relies on the PropertyChanged
        ' trigger in the binding.
        If combo IsNot Nothing AndAlso combo.SelectedItem IsNot Nothing Then
            ' Force binding update immediately when selection changes
            Dim bindingExpr = combo.GetBindingExpression(ComboBox.TextProperty)
            If bindingExpr IsNot Nothing Then
                bindingExpr.UpdateSource()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles PreviewKeyDown for Header Fields (Enter navigation)
    ''' </summary>
    Private Sub HeaderField_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' Because Enter is marked handled in the preview phase, the Browse button never
            ' receives it as a key press.
            e.Handled = True
            ' This array defines the Enter order. A field not listed, such as the passbook box,
            ' and the last entry both send Enter on to the grid.
            Dim controls() As UIElement = {
                dpOldTransactionDate,
                txtOldBillNo,
                cmbOldName,
                txtOldMobile,
                txtOldAddress1,
                txtOldAddress2,
                txtOldPin,
                cmbOldPost,
                txtOldDistrict,
                txtOldState,
                btnOldBrowse
            }

            Dim currentIndex As Integer = -1
            Dim originalSource = TryCast(e.OriginalSource, DependencyObject)

            ' Find index by checking if control is sender or contains the original source
            For i As Integer = 0 To controls.Length - 1
                Dim ctrl = controls(i)
                If ctrl IsNot Nothing Then
                    ' Wrapper controls raise the key from an inner part, so the original source is
                    ' matched by ancestry as well as identity.
                    If ctrl Is sender OrElse ctrl Is originalSource OrElse IsVisualAncestorOf(ctrl, originalSource) Then
                        currentIndex = i
                        Exit For
                    End If
                End If
            Next

            ' If found and not the last one, move to next
            If currentIndex >= 0 AndAlso currentIndex < controls.Length - 1 Then
                Dim nextControl = controls(currentIndex + 1)
                Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, New Action(Sub()
                                                                                                          ' Use a helper logic to set focus reliably
                                                                                                          FocusControl(nextControl)
                                                                                                      End Sub))
            Else
                ' Last header field - move to datagrid first editable cell
                MoveFocusToDataGrid(PurchaseGrid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Helper to set focus on a specific control type
    ''' </summary>
    Private Sub FocusControl(ctrl As UIElement)
        If ctrl Is Nothing Then Return

        If TypeOf ctrl Is FormTextBox Then
            CType(ctrl, FormTextBox).Focus()
        ElseIf TypeOf ctrl Is FormDatePicker Then
            Dim fdp = CType(ctrl, FormDatePicker)
            fdp.Focus()
            ' Also focus inner DatePicker for better reliability
            Dim dp = Me.FindVisualChild(Of DatePicker)(fdp)
            If dp IsNot Nothing Then dp.Focus()
        ElseIf TypeOf ctrl Is Searchbox Then
            Dim sb = CType(ctrl, Searchbox)
            sb.Focus()
            ' The inner text box gets focus and selection so a new name can be typed over the old
            ' one at once.
            Dim tb = Me.FindVisualChild(Of TextBox)(sb)
            If tb IsNot Nothing Then
                tb.Focus()
                tb.SelectAll()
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
    ''' Checks if 'child' is part of the visual tree of 'parent'
    ''' </summary>
    Private Function IsVisualAncestorOf(parent As DependencyObject, child As DependencyObject) As Boolean
        While child IsNot Nothing
            If child Is parent Then Return True
            child = VisualTreeHelper.GetParent(child)
        End While
        Return False
    End Function

    ''' <summary>
    ''' Finds a child of a specific type in the visual tree
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing
        ' Depth-first search: the first match in tree order is returned, which is the outer
        ' control when templates nest.
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim result = TryCast(child, T)
            If result Is Nothing Then
                result = FindVisualChild(Of T)(child)
            End If
            If result IsNot Nothing Then Return result
        Next
        Return Nothing
    End Function

    Private Sub SyncOldPurchaseTotalsColumnWidths()
        If PurchaseGrid Is Nothing OrElse OldPurchaseTotalsGrid Is Nothing Then Return
        If PurchaseGrid.Columns.Count = 0 OrElse OldPurchaseTotalsGrid.ColumnDefinitions.Count = 0 Then Return

        ' Columns are paired by index, so the totals grid must list its columns in the same order
        ' as the data grid. Extra columns on either side are ignored.
        For index = 0 To Math.Min(PurchaseGrid.Columns.Count - 1, OldPurchaseTotalsGrid.ColumnDefinitions.Count - 1)
            Dim dataGridColumn = PurchaseGrid.Columns(index)
            Dim totalsColumn = OldPurchaseTotalsGrid.ColumnDefinitions(index)
            If dataGridColumn.Visibility = Visibility.Visible Then
                totalsColumn.Width = New GridLength(dataGridColumn.ActualWidth, GridUnitType.Pixel)
            Else
                ' Hidden grid columns get zero width here so the totals to their right stay under
                ' their own columns.
                totalsColumn.Width = New GridLength(0, GridUnitType.Pixel)
            End If
        Next
    End Sub

End Class

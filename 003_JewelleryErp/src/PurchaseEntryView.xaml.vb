Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports JewelleryErp.Controls

Partial Public Class PurchaseEntryView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Validates a row. Returns True if valid, False if invalid.
    ''' If invalid, it focuses the missing cell and switches it to Edit Mode.
    ''' </summary>
    Private Function ValidateRow(grid As System.Windows.Controls.DataGrid, rowItem As Object) As Boolean
        ' 1. Only validate for Item and Purchase grids
        If grid.Name <> "ItemGrid" AndAlso grid.Name <> "PurchaseGrid" Then Return True

        ' Items of any other type pass unchecked.
        Dim row As PurchaseRowViewModel = TryCast(rowItem, PurchaseRowViewModel)
        If row Is Nothing Then Return True

        Dim vm As PurchaseEntryViewModel = TryCast(DataContext, PurchaseEntryViewModel)
        ' With no view model both flags are False, so the gross weight rules for regular
        ' categories apply.
        Dim isDiamond As Boolean = (vm IsNot Nothing AndAlso vm.IsLooseDiamondCategory)
        Dim isStones As Boolean = (vm IsNot Nothing AndAlso vm.IsLooseStonesCategory)

        ' --- New Logic for Gold Scenarios ---
        ' 1. Check if it's a gold scenario (Melted/Refined) where Unit should be non-editable
        Dim isGoldScenario As Boolean = False

        ' 2. Check if it's a purchase from stock (OLD)
        Dim isPurchaseFromStock As Boolean = (grid.Name = "PurchaseGrid")

        ' An empty BillCategory leaves isGoldScenario False, and leaves isPurchaseFromStock as set
        ' by the grid name.
        If vm IsNot Nothing AndAlso Not String.IsNullOrEmpty(vm.BillCategory) Then
            Dim bcUpper As String = vm.BillCategory.Trim().ToUpper()
            ' Check Melted Gold or Refined Gold
            If bcUpper = "MELTED GOLD" OrElse bcUpper = "REFINED GOLD" OrElse bcUpper = "REFIND GOLD" Then
                isGoldScenario = True
            End If

            ' Check if purchase is from stock (OLD category)
            ' First try to find in CategoriesTable by CategoryType = "OLD"
            If vm.CategoriesTable IsNot Nothing Then
                Try
                    ' Single quotes are doubled because DataTable.Select parses this as a filter
                    ' expression, where a lone quote would end the literal. Only the first
                    ' matching row's CategoryType is read.
                    Dim catRows As DataRow() = vm.CategoriesTable.Select(String.Format("CategoryName = '{0}'", bcUpper.Replace("'", "''")))
                    If catRows.Length > 0 Then
                        If vm.CategoriesTable.Columns.Contains("CategoryType") Then
                            Dim catType As String = catRows(0)("CategoryType").ToString().ToUpper()
                            If catType = "OLD" Then
                                isPurchaseFromStock = True
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' If column doesn't exist or any error, fall through to name check
                End Try
            End If

            ' Also check category name (e.g. "PURCHASEOLD")
            If Not isPurchaseFromStock Then
                If bcUpper.Contains("OLD") OrElse bcUpper.Contains("PURCHASEOLD") Then
                    isPurchaseFromStock = True
                End If
            End If
        End If

        ' Identify columns
        Dim gColGrwt As System.Windows.Controls.DataGridColumn = Nothing
        Dim gColRate As System.Windows.Controls.DataGridColumn = Nothing
        Dim gColUnit As System.Windows.Controls.DataGridColumn = Nothing

        ' Charge Columns
        Dim gColSchg As System.Windows.Controls.DataGridColumn = Nothing
        Dim gColDchg As System.Windows.Controls.DataGridColumn = Nothing
        Dim gColMchg As System.Windows.Controls.DataGridColumn = Nothing

        ' Columns are found by header text, uppercased. Renaming a header in the XAML drops the
        ' focus step for that check, but the check itself still fails the row. Hidden columns are
        ' matched too.
        For Each col As System.Windows.Controls.DataGridColumn In grid.Columns
            If col.Header IsNot Nothing Then
                Dim header As String = col.Header.ToString().Trim().ToUpper()
                If header = "GRWT" Then gColGrwt = col
                If header = "RATE" Then gColRate = col
                If header = "UNIT" Then gColUnit = col
                If header = "SCHG" Then gColSchg = col
                If header = "DCHG" Then gColDchg = col
                If header = "MCHG" Then gColMchg = col
            End If
        Next

        ' Validation Logic

        ' 1. WEIGHT VALIDATION: Stones or Diamond Weight for Item/Purchase grids
        ' For diamond-only categories (LOOSE DIAMOND/LOOSE STONES), allow diamond weight without gross weight
        If isDiamond Then
            ' For diamond-only scenarios, require diamond weight (DWT) > 0
            If row.Dwt <= 0 Then
                ' A missing diamond or stone weight fails the row here without moving focus to any
                ' cell.
                Return False
            Else
                ' If diamond weight is present, skip gross weight validation
                GoTo SkipWeightValidation
            End If
        ElseIf isStones Then
            ' For stones-only scenarios, require stone weight (STWT) > 0
            If row.Stwt <= 0 Then
                Return False
            Else
                ' If stone weight is present, skip gross weight validation
                GoTo SkipWeightValidation
            End If
        End If

        ' For regular categories (GOLD, SILVER), validate gross weight
        If row.Grwt <= 0 Then
            ' Each check returns on its first failure, so focus always lands on the first failing
            ' field. The order of checks here is the order the user is led through.
            If gColGrwt IsNot Nothing Then
                Dim rowIdx As Integer = grid.Items.IndexOf(rowItem)
                ' CurrentCell is set before FocusAndEditCell because the BeginEdit it schedules
                ' acts on the grid's current cell.
                grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(rowItem, gColGrwt)
                FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(gColGrwt))
            End If
            Return False
        End If

' Diamond and stone categories jump here with gross weight unchecked, but net weight is still
' required.
SkipWeightValidation:
        ' 2. NEW WEIGHT VALIDATION (Ntwt) for Item/Purchase grids
        If row.Ntwt <= 0 Then
            ' Ntwt is a read-only column, so a missing net weight sends the user to Grwt instead.
            If gColGrwt IsNot Nothing Then
                Dim rowIdx As Integer = grid.Items.IndexOf(rowItem)
                grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(rowItem, gColGrwt)
                FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(gColGrwt))
            End If
            Return False
        End If

        ' 3. RATE VALIDATION: For Item and Purchase grids
        If row.Rate <= 0 Then
            If gColRate IsNot Nothing Then
                Dim rowIdx As Integer = grid.Items.IndexOf(rowItem)
                grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(rowItem, gColRate)
                FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(gColRate))
            End If
            Return False
        End If

        ' 4. AMOUNT VALIDATION: For Item and Purchase grids
        If row.TotalAmount <= 0 Then
            ' Focus on rate column to allow user to enter amount (it might be auto-calculated)
            If gColRate IsNot Nothing Then
                Dim rowIdx As Integer = grid.Items.IndexOf(rowItem)
                grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(rowItem, gColRate)
                FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(gColRate))
            End If
            Return False
        End If

        ' 4. Unit Validation (skipped for Purchase Grid & Special Scenarios)

        ' Skip Unit validation if:
        ' - Purchase from stock (OLD)
        ' - Gold Scenario (Melted/Refined) -> Unit is disabled
        ' - Diamond/Stones Category -> Unit is disabled
        If Not isPurchaseFromStock AndAlso Not isGoldScenario AndAlso Not isDiamond AndAlso Not isStones Then
            If row.Unit <= 0 Then
                If gColUnit IsNot Nothing Then
                    Dim rowIdx As Integer = grid.Items.IndexOf(rowItem)
                    grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(rowItem, gColUnit)
                    FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(gColUnit))
                End If
                Return False
            End If
        End If

        ' 5. Loose Stones Weight Validation:
        ' If Stwt > 0, Schg (Stones Charges) MUST also be > 0
        ' Skip for purchase from stock entries (no stones involved)
        If Not isPurchaseFromStock AndAlso row.Stwt > 0 Then
            ' Stone weight without a stone charge fails the row. A row with no stone weight may
            ' leave Schg at zero.
            If row.Schg <= 0 Then
                If gColSchg IsNot Nothing Then
                    Dim rowIdx As Integer = grid.Items.IndexOf(rowItem)
                    grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(rowItem, gColSchg)
                    FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(gColSchg))
                End If
                Return False
            End If
        End If

        ' 6. Loose Diamond Weight Validation:
        ' If Dwt > 0, Dchg (Diamond Charges) MUST also be > 0

        ' Skip for purchase from stock entries
        If Not isPurchaseFromStock AndAlso row.Dwt > 0 Then
            ' Diamond weight without a diamond charge fails the row. A row with no diamond weight
            ' may leave Dchg at zero.
            If row.Dchg <= 0 Then
                If gColDchg IsNot Nothing Then
                    Dim rowIdx As Integer = grid.Items.IndexOf(rowItem)
                    grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(rowItem, gColDchg)
                    FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(gColDchg))
                End If
                Return False
            End If
        End If

        ' 7. Making Charge Validation: Can be 0 but must not be negative
        If row.Mchg < 0 Then
            If gColMchg IsNot Nothing Then
                Dim rowIdx As Integer = grid.Items.IndexOf(rowItem)
                grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(rowItem, gColMchg)
                FocusAndEditCell(grid, rowIdx, grid.Columns.IndexOf(gColMchg))
            End If
            Return False
        End If

        ' Validation moves focus only on failure; a passing row leaves CurrentCell as it was.
        Return True
    End Function
    ''' <summary>
    ''' Holds the row index of the last stop at the end of the list, with -1 meaning none. A further
    ''' Enter or Right on the same index adds a row and resets it.
    ''' </summary>
    Private _lastRowStoppedIdx As Integer = -1 ' Track if we already stopped at this row

    ''' <summary>
    ''' Class handlers registered through EventManager apply to every TextBox in the application,
    ''' not only those in this view. The TextBox style in the XAML resources attaches the same two
    ''' handlers inside this view.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        If _textBoxClassHandlersRegistered Then Return
        _textBoxClassHandlersRegistered = True

        ' Register class-level handler for TextBox.GotFocus early to ensure it runs
        ' before any parent/container-level handlers that might intercept focus
        System.Windows.EventManager.RegisterClassHandler(
            GetType(System.Windows.Controls.TextBox),
            System.Windows.UIElement.GotFocusEvent,
            New System.Windows.RoutedEventHandler(AddressOf TextBox_GotFocus))

        ' Register PreviewMouseLeftButtonDown as a class handler to select TextBox text when clicked
        ' This handler will work even if the click event doesn't bubble through the parent container
        System.Windows.EventManager.RegisterClassHandler(
            GetType(System.Windows.Controls.TextBox),
            System.Windows.UIElement.PreviewMouseLeftButtonDownEvent,
            New System.Windows.Input.MouseButtonEventHandler(AddressOf TextBox_PreviewMouseLeftButtonDown))
    End Sub

    Private Shared _textBoxClassHandlersRegistered As Boolean

    ''' <summary>
    ''' ItemGrid and ServiceGrid share this handler. grid.Name decides which rows and commands are
    ''' used, so renaming either grid in the XAML changes behaviour here.
    ''' </summary>
    Private Sub ItemGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim grid As System.Windows.Controls.DataGrid = TryCast(sender, System.Windows.Controls.DataGrid)
        If grid Is Nothing Then Return

        ' NumPad Add or OemPlus: finish the grid and move on to services or remarks
        If e.Key = Key.Add OrElse CInt(e.Key) = 141 Then
            ' Force commit of ANY pending edit in the grid before moving on
            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            ' The cell commit pushes the typed text into the row; the row commit then ends row
            ' editing before focus leaves the grid.
            grid.CommitEdit(DataGridEditingUnit.Row, True)

            ' Handled so the plus key is never typed into the cell being edited.
            e.Handled = True

            Dim vm As PurchaseEntryViewModel = TryCast(DataContext, PurchaseEntryViewModel)

            ' From the Service Grid go to remarks
            If grid.Name = "ServiceGrid" Then
                ' Focus moves on the dispatcher so it happens after this key event has finished
                ' routing.
                Dispatcher.BeginInvoke(Sub()
                                           If txtRemarks IsNot Nothing Then
                                               txtRemarks.Focus()
                                               txtRemarks.SelectAll()
                                           Else
                                               btnSave.Focus()
                                           End If
                                       End Sub, DispatcherPriority.Input)
                Return
            End If

            ' Services are offered only when ServiceGrid is visible and the view model enables
            ' services; otherwise plus goes straight to remarks.
            If ServiceGrid IsNot Nothing AndAlso ServiceGrid.Visibility = Visibility.Visible AndAlso vm IsNot Nothing AndAlso vm.IsServicesVisible Then
                Dispatcher.BeginInvoke(Sub()
                                           ' An empty service list gets one row first, because
                                           ' MoveFocusToDataGrid does nothing on an empty grid.
                                           If vm.ServiceRows.Count = 0 Then
                                               vm.AddServiceRowCommand?.Execute(Nothing)
                                           End If
                                           MoveFocusToDataGrid(ServiceGrid)
                                       End Sub, DispatcherPriority.Input)
            Else
                Dispatcher.BeginInvoke(Sub()
                                           If txtRemarks IsNot Nothing Then
                                               txtRemarks.Focus()
                                               txtRemarks.SelectAll()
                                           Else
                                               btnSave.Focus()
                                           End If
                                       End Sub, DispatcherPriority.Input)
            End If
            Return
        End If

        If e.Key = Key.Delete Then
            ' Delete removes the current row
            Dim editingTextBox As System.Windows.Controls.TextBox = TryCast(TryCast(Keyboard.FocusedElement, System.Windows.UIElement), System.Windows.Controls.TextBox)

            ' Only when NOT editing text, or the text box is read-only, has a selection or the caret is at the end
            If editingTextBox Is Nothing OrElse editingTextBox.IsReadOnly OrElse editingTextBox.SelectedText.Length > 0 OrElse editingTextBox.CaretIndex >= editingTextBox.Text.Length Then
                ' Delete removes the row only when it would not edit text: no TextBox focused, a
                ' read-only box, any selected text, or the caret at the end. With the caret
                ' mid-text, the key goes to the TextBox.
                e.Handled = True
                ' Pending edits are committed before removal so no edit is left open on a row that
                ' is about to go.
                grid.CommitEdit(DataGridEditingUnit.Cell, True)
                grid.CommitEdit(DataGridEditingUnit.Row, True)

                Dim vm As PurchaseEntryViewModel = TryCast(DataContext, PurchaseEntryViewModel)
                If vm IsNot Nothing Then
                    If grid.Name = "ItemGrid" OrElse grid.Name = "PurchaseGrid" Then
                        ' Item and purchase rows use RemoveRowCommand and service rows use
                        ' RemoveServiceRowCommand. A command whose CanExecute is False is skipped
                        ' without effect.
                        If vm.RemoveRowCommand.CanExecute(Nothing) Then vm.RemoveRowCommand.Execute(Nothing)
                    ElseIf grid.Name = "ServiceGrid" Then
                        If vm.RemoveServiceRowCommand.CanExecute(Nothing) Then vm.RemoveServiceRowCommand.Execute(Nothing)
                    End If
                End If
            End If
            ' Else: let the TextBox handle the key.
        ElseIf e.Key = Key.Enter Then
            ' Only the cell is committed here; row validation happens when navigation reaches the
            ' end of the row.
            e.Handled = True
            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            ' Standard Enter = Next Cell.
            NavigateToNextEditableCell(grid)
        ElseIf e.Key = Key.Left OrElse e.Key = Key.Up OrElse e.Key = Key.Right OrElse e.Key = Key.Down Then
            ' ENHANCED: Custom navigation for all 4 arrow keys

            ' Allow arrow keys to behave normally when inside a ComboBox for selection changes
            Dim focusedEl As System.Windows.UIElement = TryCast(Keyboard.FocusedElement, System.Windows.UIElement)
            If focusedEl IsNot Nothing Then
                ' Check if we are inside a ComboBox
                Dim cbx As System.Windows.Controls.ComboBox = FindVisualParent(Of System.Windows.Controls.ComboBox)(focusedEl)
                ' The key is left unhandled so the ComboBox can change its selection.
                If cbx IsNot Nothing Then
                    Return ' typical ComboBox navigation (changing selection)
                End If

                ' For Left/Right, check if we are inside a TextBox and if cursor is NOT at the edge
                Dim txt As System.Windows.Controls.TextBox = TryCast(focusedEl, System.Windows.Controls.TextBox)
                ' Left and Right leave a TextBox only when the caret is at the matching edge; Up
                ' and Down always leave it.
                If txt IsNot Nothing Then
                    ' If Left pressed and caret is not at start, allow text cursor movement
                    If e.Key = Key.Left AndAlso txt.CaretIndex > 0 Then
                        Return
                    End If
                    ' If Right pressed and caret is not at end, allow text cursor movement
                    If e.Key = Key.Right AndAlso txt.CaretIndex < txt.Text.Length Then
                        Return
                    End If
                End If
            End If

            ' Handled before navigating so the DataGrid's own arrow handling does not move the
            ' cell a second time.
            e.Handled = True

            ' Commit any ongoing edit before navigating
            grid.CommitEdit(DataGridEditingUnit.Cell, True)

            ' Navigate based on arrow key direction
            If e.Key = Key.Left Then
                NavigateToPreviousEditableCell(grid)
            ElseIf e.Key = Key.Right Then
                NavigateToNextEditableCell(grid)
            ElseIf e.Key = Key.Up Then
                ' Vertical moves validate the current row before leaving it, in either direction.
                NavigateToVerticalCell(grid, -1)
            ElseIf e.Key = Key.Down Then
                NavigateToVerticalCell(grid, 1)
            End If
        End If
    End Sub

    ' Helper to focus and force edit mode on target cell
    Private Sub FocusAndEditCell(grid As System.Windows.Controls.DataGrid, rowIdx As Integer, colIdx As Integer)
        ' There are two dispatcher hops. Background priority lets layout create the row and cell
        ' containers first. After BeginEdit, an Input-priority pass finds the TextBox, which
        ' exists only once the editing template has been built.
        Dispatcher.BeginInvoke(Sub()
                                   ' A cell that could not be realized is skipped without any
                                   ' focus change.
                                   Dim targetCell As System.Windows.Controls.DataGridCell = GetCell(grid, rowIdx, colIdx)
                                   If targetCell IsNot Nothing Then
                                       targetCell.Focus()

                                       ' BeginEdit edits the grid's current cell, which is why
                                       ' callers set CurrentCell before scheduling this. It
                                       ' returns False when BeginningEdit is cancelled, and then
                                       ' no editor is searched for.
                                       If grid.BeginEdit() Then
                                           Dispatcher.BeginInvoke(Sub()
                                                                      Dim tb As System.Windows.Controls.TextBox = FindVisualChild(Of System.Windows.Controls.TextBox)(targetCell)
                                                                      If tb IsNot Nothing Then
                                                                          tb.Focus()
                                                                          tb.SelectAll()
                                                                      Else
                                                                          Dim combo As System.Windows.Controls.ComboBox = FindVisualChild(Of System.Windows.Controls.ComboBox)(targetCell)
                                                                          If combo IsNot Nothing Then combo.Focus()
                                                                      End If
                                                                  End Sub, DispatcherPriority.Input)
                                       End If
                                   End If
                               End Sub, DispatcherPriority.Background)
    End Sub

    ' Generic method to navigate to the next editable cell from current position
    ' At the end of a valid row it moves to the next row; at the end of the last row
    ' the first press is remembered and the second press adds a new row
    Private Sub NavigateToNextEditableCell(grid As System.Windows.Controls.DataGrid)
        ' With no current cell there is nothing to move from, and the key does nothing.
        If grid.CurrentCell.Column IsNot Nothing Then
            ' Get position info
            Dim currentColIdx As Integer = grid.Columns.IndexOf(grid.CurrentCell.Column)
            Dim currentRowIdx As Integer = grid.Items.IndexOf(grid.CurrentCell.Item)

            ' Find next editable column in current row
            Dim nextCol As System.Windows.Controls.DataGridColumn = Nothing
            ' Editable means not read-only and visible. This skips Ntwt, Pure and Mat.Cost, which
            ' are read-only in the XAML, and any column hidden for the category.
            For i As Integer = currentColIdx + 1 To grid.Columns.Count - 1
                If Not grid.Columns(i).IsReadOnly AndAlso grid.Columns(i).Visibility = System.Windows.Visibility.Visible Then
                    nextCol = grid.Columns(i)
                    Exit For
                End If
            Next

            Dim nextColIdx As Integer

            If nextCol IsNot Nothing Then
                ' Found next column in SAME row
                nextColIdx = grid.Columns.IndexOf(nextCol)
                FocusAndEditCell(grid, currentRowIdx, nextColIdx)
            Else
                ' We are at the END of the row. Need to move to NEXT row or ADD NEW.
                Dim currentItem As Object = grid.Items(currentRowIdx)

                ' VALIDATE current row before moving
                If ValidateRow(grid, currentItem) Then
                    ' Row is valid, proceed to next row
                    Dim nextRowIdx As Integer = currentRowIdx + 1
                    If nextRowIdx < grid.Items.Count Then
                        ' Move to next row, first column
                        Dim firstCol As System.Windows.Controls.DataGridColumn = Nothing
                        For Each col As System.Windows.Controls.DataGridColumn In grid.Columns
                            If Not col.IsReadOnly AndAlso col.Visibility = System.Windows.Visibility.Visible Then
                                firstCol = col
                                Exit For
                            End If
                        Next

                        If firstCol IsNot Nothing Then
                            Dim nextColIdxInNewRow As Integer = grid.Columns.IndexOf(firstCol)

                            ' SelectedIndex is kept in step with the current row because
                            ' NavigateToPreviousEditableCell and NavigateToVerticalCell read the
                            ' row from SelectedItem.
                            grid.SelectedIndex = nextRowIdx
                            grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(currentItem, firstCol)

                            FocusAndEditCell(grid, nextRowIdx, nextColIdxInNewRow)
                        End If
                    Else
                        ' END OF LIST (Add New Item Row)
                        Dim vm As PurchaseEntryViewModel = TryCast(DataContext, PurchaseEntryViewModel)

                        ' If we are on the BOTTOM-MOST item and have valid data:
                        ' First Enter: remember this row
                        ' Second Enter: Add new row
                        If grid.Name = "ItemGrid" OrElse grid.Name = "PurchaseGrid" Then
                            If vm IsNot Nothing Then
                                ' Only add row if already stopped at this row
                                If _lastRowStoppedIdx <> currentRowIdx Then
                                    _lastRowStoppedIdx = currentRowIdx
                                    Return
                                End If

                                ' SECOND PRESS: ADD ROW
                                _lastRowStoppedIdx = -1 ' Reset for next navigation cycle
                                grid.CommitEdit(DataGridEditingUnit.Row, True) ' Commit row before adding
                                ' The new row is taken to be the last item in the list after this
                                ' command runs.
                                vm.AddRowCommand.Execute(Nothing)

                                ' Focus on first column of the NEW row
                                Dim newRowIdx As Integer = grid.Items.Count - 1
                                If newRowIdx >= 0 Then
                                    Dim firstColOfNewRow As System.Windows.Controls.DataGridColumn = Nothing
                                    For Each col As System.Windows.Controls.DataGridColumn In grid.Columns
                                        If Not col.IsReadOnly AndAlso col.Visibility = System.Windows.Visibility.Visible Then
                                            firstColOfNewRow = col
                                            Exit For
                                        End If
                                    Next

                                    If firstColOfNewRow IsNot Nothing Then
                                        grid.SelectedIndex = newRowIdx
                                        Dim newRowItem As Object = grid.Items(newRowIdx)
                                        Dim newColIdx As Integer = grid.Columns.IndexOf(firstColOfNewRow)

                                        grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(newRowItem, firstColOfNewRow)

                                        FocusAndEditCell(grid, newRowIdx, newColIdx)
                                    End If
                                End If
                            End If
                        ElseIf grid.Name = "ServiceGrid" AndAlso vm IsNot Nothing Then
                            ' Add logic for ServiceGrid
                            vm.AddServiceRowCommand.Execute(Nothing)

                            ' Focus on first column of the NEW row
                            Dim newRowIdx As Integer = grid.Items.Count - 1
                            ' Service rows are added on the first press with no two-press step.
                            ' ValidateRow passes every ServiceGrid row, so a service row never
                            ' blocks here.
                            If newRowIdx >= 0 Then
                                Dim firstColOfNewRow As System.Windows.Controls.DataGridColumn = Nothing
                                For Each col As System.Windows.Controls.DataGridColumn In grid.Columns
                                    If Not col.IsReadOnly AndAlso col.Visibility = System.Windows.Visibility.Visible Then
                                        firstColOfNewRow = col
                                        Exit For
                                    End If
                                Next

                                If firstColOfNewRow IsNot Nothing Then
                                    grid.SelectedIndex = newRowIdx
                                    Dim newRowItem As Object = grid.Items(newRowIdx)
                                    Dim newColIdx As Integer = grid.Columns.IndexOf(firstColOfNewRow)

                                    grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(newRowItem, firstColOfNewRow)

                                    FocusAndEditCell(grid, newRowIdx, newColIdx)
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Row INVALID. ValidateRow handles the focusing logic.
                    ' STAY on current row to allow user to fix missing data.
                End If
            End If
        End If
    End Sub

    ' Generic method to navigate to the previous editable cell from current position
    Private Sub NavigateToPreviousEditableCell(grid As System.Windows.Controls.DataGrid)
        ' Get current cell info
        Dim currentCellInfo As System.Windows.Controls.DataGridCellInfo = grid.CurrentCell

        ' The row comes from SelectedItem, not CurrentCell.Item. The navigation paths in this file
        ' set SelectedIndex alongside CurrentCell to keep the two matching.
        If currentCellInfo.Column IsNot Nothing Then
            ' Find current column index
            Dim colIdx As Integer = grid.Columns.IndexOf(currentCellInfo.Column)

            ' Find previous editable column
            Dim prevColIdx As Integer = colIdx - 1
            Dim prevCol As System.Windows.Controls.DataGridColumn = Nothing

            ' Walks left past read-only and hidden columns. prevColIdx ends at -1 when none
            ' remains.
            While prevColIdx >= 0
                Dim col As System.Windows.Controls.DataGridColumn = grid.Columns(prevColIdx)
                If Not col.IsReadOnly AndAlso col.Visibility = System.Windows.Visibility.Visible Then
                    prevCol = col
                    Exit While
                End If
                prevColIdx -= 1
            End While

            ' If found a previous editable column, navigate to it
            If prevCol IsNot Nothing Then
                ' Get the current item
                Dim currentItem As Object = grid.SelectedItem

                Dim prevColRef As System.Windows.Controls.DataGridColumn = prevCol
                Dim prevColIdxRef As Integer = grid.Columns.IndexOf(prevColRef)

                ' Set the cell - this updates CurrentCell
                grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(currentItem, prevColRef)

                ' Get the actual row index from the grid
                Dim rowIdx As Integer = grid.Items.IndexOf(currentItem)

                ' Use FocusAndEditCell which will properly focus and edit the cell
                FocusAndEditCell(grid, rowIdx, prevColIdxRef)
            Else
                ' No previous editable column in current row (leftmost column)
                ' Try to move to previous row (up)
                If ValidateRow(grid, grid.SelectedItem) Then
                    ' From the first editable column, Left validates the row and then moves to the
                    ' last editable cell of the row above. On the first row it stays put.
                    Dim rowIdx As Integer = grid.Items.IndexOf(grid.SelectedItem)
                    Dim newRowIdx As Integer = rowIdx - 1
                    If newRowIdx >= 0 Then
                        ' Find last editable column
                        Dim lastCol As System.Windows.Controls.DataGridColumn = Nothing
                        For i As Integer = grid.Columns.Count - 1 To 0 Step -1
                            Dim col As System.Windows.Controls.DataGridColumn = grid.Columns(i)
                            If Not col.IsReadOnly AndAlso col.Visibility = System.Windows.Visibility.Visible Then
                                lastCol = col
                                Exit For
                            End If
                        Next

                        If lastCol IsNot Nothing Then
                            ' Get the actual row item AFTER changing selection
                            grid.SelectedIndex = newRowIdx
                            Dim newRowItem As Object = grid.Items(newRowIdx)

                            Dim lastColIdx As Integer = grid.Columns.IndexOf(lastCol)

                            ' Set the cell - this updates CurrentCell
                            grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(newRowItem, lastCol)

                            ' Use FocusAndEditCell which will properly focus and edit the cell
                            FocusAndEditCell(grid, newRowIdx, lastColIdx)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ' Helper to navigate vertically (Up/Down arrows) within the same column
    Private Sub NavigateToVerticalCell(grid As System.Windows.Controls.DataGrid, direction As Integer)
        ' Get current cell info
        Dim currentCellInfo As System.Windows.Controls.DataGridCellInfo = grid.CurrentCell

        ' Only process if we have a valid column and the current row is valid
        If currentCellInfo.Column IsNot Nothing AndAlso ValidateRow(grid, grid.SelectedItem) Then
            ' Get current row index
            Dim currentRowIdx As Integer = grid.Items.IndexOf(grid.SelectedItem)

            ' Calculate target row index
            Dim targetRowIdx As Integer = currentRowIdx + direction

            ' Check if we can move in the requested direction
            If targetRowIdx >= 0 AndAlso targetRowIdx < grid.Items.Count Then
                ' Update selection to the new row
                grid.SelectedIndex = targetRowIdx

                ' Get the actual row item AFTER changing selection
                Dim targetRowItem As Object = grid.Items(targetRowIdx)

                ' Store reference to current column
                Dim currentCol As System.Windows.Controls.DataGridColumn = currentCellInfo.Column

                ' Find the column's index in the grid's Columns collection
                Dim colIdx As Integer = grid.Columns.IndexOf(currentCol)

                ' Set the cell - this updates CurrentCell
                grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(targetRowItem, currentCol)

                ' Use FocusAndEditCell which will properly focus and edit the cell
                ' This ensures edit mode stays active instead of exiting
                FocusAndEditCell(grid, targetRowIdx, colIdx)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Focuses the first editable cell of row 0. An empty grid is left without focus, so callers
    ''' that need a cell must make sure a row exists.
    ''' </summary>
    Private Sub MoveFocusToDataGrid(grid As System.Windows.Controls.DataGrid)
        If grid.Items.Count > 0 Then
            ' Move focus to the first EDITABLE cell in the first row for the given grid
            Dim firstCol As System.Windows.Controls.DataGridColumn = Nothing

            ' Find the first EDITABLE column (not IsReadOnly and visibility visible)
            For Each col As System.Windows.Controls.DataGridColumn In grid.Columns
                If Not col.IsReadOnly AndAlso col.Visibility = System.Windows.Visibility.Visible Then
                    firstCol = col
                    Exit For
                End If
            Next

            If firstCol IsNot Nothing Then
                ' Ensure grid gets focus so we can set SelectedItem/CurrentCell
                grid.Focus()

                ' Select first row (index 0)
                grid.SelectedIndex = 0

                Dim rowItem As Object = grid.Items(0)
                Dim colIdx As Integer = grid.Columns.IndexOf(firstCol)

                grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(rowItem, firstCol)

                ' Using Dispatcher to ensure the UI has time to realize the row, then enter edit mode
                Dispatcher.BeginInvoke(Sub()
                                           ' The cell is looked up after layout and then edited in
                                           ' a second Input-priority pass, the same sequence as
                                           ' FocusAndEditCell.
                                           Dim cell As System.Windows.Controls.DataGridCell = GetCell(grid, 0, colIdx)
                                           If cell IsNot Nothing Then
                                               cell.Focus()
                                               If grid.BeginEdit() Then
                                                   Dispatcher.BeginInvoke(Sub()
                                                                              Dim textBox As System.Windows.Controls.TextBox = FindVisualChild(Of System.Windows.Controls.TextBox)(cell)
                                                                              If textBox IsNot Nothing Then
                                                                                  textBox.Focus()
                                                                                  textBox.SelectAll()
                                                                              Else
                                                                                  Dim combo As System.Windows.Controls.ComboBox = FindVisualChild(Of System.Windows.Controls.ComboBox)(cell)
                                                                                  If combo IsNot Nothing Then combo.Focus()
                                                                              End If
                                                                          End Sub, DispatcherPriority.Input)
                                               End If
                                           End If
                                       End Sub, DispatcherPriority.Background)
            End If
        End If
    End Sub

    ' Retrieve a DataGridCell for a given row index and column index
    Private Function GetCell(grid As System.Windows.Controls.DataGrid, rowIdx As Integer, colIdx As Integer) As System.Windows.Controls.DataGridCell
        ' Returns Nothing when no container can be realized. rowIdx must be a valid index, because
        ' Items(rowIdx) below throws for -1 or past the end.
        Dim rowContainer As System.Windows.Controls.DataGridRow = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), System.Windows.Controls.DataGridRow)
        If rowContainer Is Nothing Then
            ' The container might not be generated yet (e.g. scrolling). Force generation.
            grid.UpdateLayout()
            ' A virtualized row outside the viewport has no container until it is scrolled into
            ' view; UpdateLayout runs pending layout first.
            grid.ScrollIntoView(grid.Items(rowIdx))
            rowContainer = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), System.Windows.Controls.DataGridRow)
        End If

        If rowContainer IsNot Nothing Then
            Dim presenter As System.Windows.Controls.Primitives.DataGridCellsPresenter = FindVisualChild(Of System.Windows.Controls.Primitives.DataGridCellsPresenter)(rowContainer)
            If presenter Is Nothing Then
                ' The cells presenter belongs to the row template and can be missing until the row
                ' has been laid out.
                rowContainer.UpdateLayout()
                presenter = FindVisualChild(Of System.Windows.Controls.Primitives.DataGridCellsPresenter)(rowContainer)
            End If

            If presenter IsNot Nothing Then
                Dim cellContainer As System.Windows.Controls.DataGridCell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), System.Windows.Controls.DataGridCell)
                If cellContainer Is Nothing Then
                    ' Cell might not be realized yet, try to ensure the cell is in view
                    grid.ScrollIntoView(rowContainer.Item, grid.Columns(colIdx))
                    grid.UpdateLayout()
                    cellContainer = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), System.Windows.Controls.DataGridCell)
                End If
                Return cellContainer
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A single click enters edit mode. The default DataGrid needs a second click on a cell that is
    ''' not yet current.
    ''' </summary>
    Private Sub DataGridCell_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim cell As System.Windows.Controls.DataGridCell = TryCast(sender, System.Windows.Controls.DataGridCell)
        If cell Is Nothing Then Return

        ' Don't interfere with button clicks or other controls
        Dim originalSource As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        If originalSource IsNot Nothing Then
            If FindVisualParent(Of System.Windows.Controls.Button)(originalSource) IsNot Nothing OrElse
               FindVisualParent(Of System.Windows.Controls.Primitives.ToggleButton)(originalSource) IsNot Nothing OrElse
               FindVisualParent(Of System.Windows.Controls.CheckBox)(originalSource) IsNot Nothing Then
                Return
            End If
        End If


        ' Only work if cell is not already in edit mode and is editable
        If cell.IsEditing OrElse cell.IsReadOnly Then Return

        ' Get the parent DataGrid
        Dim grid As System.Windows.Controls.DataGrid = FindVisualParent(Of System.Windows.Controls.DataGrid)(cell)
        If grid Is Nothing Then Return

        ' Set focus to the cell if not already focused
        If Not cell.IsFocused Then
            cell.Focus()
        End If

        ' Update CurrentCell to this cell
        Dim row As System.Windows.Controls.DataGridRow = FindVisualParent(Of System.Windows.Controls.DataGridRow)(cell)
        If row IsNot Nothing Then
            ' IndexFromContainer maps the clicked row to its item index, so keyboard navigation,
            ' which reads SelectedItem, continues from the clicked row.
            Dim rowIndex As Integer = grid.ItemContainerGenerator.IndexFromContainer(row)
            grid.SelectedIndex = rowIndex
            grid.SelectedItem = row.Item
            row.IsSelected = True
        End If

        ' Set the current cell and enter edit mode
        grid.CurrentCell = New System.Windows.Controls.DataGridCellInfo(cell)
        ' BeginEdit uses the CurrentCell set just above.
        grid.BeginEdit()

        ' Focus the textbox/control inside the cell after edit mode is active
        Dispatcher.BeginInvoke(DispatcherPriority.Input, Sub()
                                                             Dim textBox As System.Windows.Controls.TextBox = FindVisualChild(Of System.Windows.Controls.TextBox)(cell)
                                                             If textBox IsNot Nothing AndAlso Not textBox.IsReadOnly Then
                                                                 textBox.Focus()
                                                                 ' Select all text for quick replacement
                                                                 textBox.SelectAll()
                                                             Else
                                                                 ' For ComboBox cells, focus the combo box and open it
                                                                 Dim combo As System.Windows.Controls.ComboBox = FindVisualChild(Of System.Windows.Controls.ComboBox)(cell)
                                                                 If combo IsNot Nothing Then
                                                                     combo.Focus()
                                                                     combo.IsDropDownOpen = True
                                                                 End If
                                                             End If
                                                         End Sub)
    End Sub

    ' Handler for GotFocus on TextBox to select all text
    Private Shared Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        ' Selecting all on focus makes typing replace the value. Read-only boxes are left alone.
        Dim textBox As System.Windows.Controls.TextBox = TryCast(sender, System.Windows.Controls.TextBox)
        If textBox IsNot Nothing AndAlso Not textBox.IsReadOnly Then
            ' Select all text when receiving focus
            textBox.SelectAll()
        End If
    End Sub

    ' Handler for PreviewMouseLeftButtonDown as a class handler to ensure text selection works
    ' even when the click is handled by a parent DataGridCell handler
    Private Shared Sub TextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim textBox As System.Windows.Controls.TextBox = TryCast(sender, System.Windows.Controls.TextBox)
        ' Only an unfocused box is handled. Swallowing the click keeps mouse-down from placing the
        ' caret and undoing the SelectAll from GotFocus. Once the box is focused, clicks position
        ' the caret normally.
        If textBox IsNot Nothing AndAlso Not textBox.IsFocused AndAlso Not textBox.IsReadOnly Then
            ' If TextBox is not focused, set focus to it
            ' The GotFocus handler will then select all text
            e.Handled = True ' Mark as handled to prevent parent handlers from interfering
            textBox.Focus()
        End If
    End Sub

    ' Helper to find parent of specific type
    Private Function FindVisualParent(Of T As System.Windows.DependencyObject)(child As System.Windows.DependencyObject) As T
        ' The search starts at the parent, so the child itself is never returned even if it is a
        ' T. Returns Nothing at the top of the visual tree.
        Dim parentObject As System.Windows.DependencyObject = VisualTreeHelper.GetParent(child)
        If parentObject Is Nothing Then Return Nothing
        Dim parent As T = TryCast(parentObject, T)
        If parent IsNot Nothing Then
            Return parent
        Else
            Return FindVisualParent(Of T)(parentObject)
        End If
    End Function

    ''' <summary>
    ''' The TextBox comes from the DatePicker template, so it is looked up on the dispatcher after
    ''' the current layout work. If it is missing, the DatePicker itself takes focus.
    ''' </summary>
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        ' Set focus to the first field (Date picker) on form load using Dispatcher to ensure binding completes
        Dispatcher.BeginInvoke(Sub()
                                   ' In DatePicker, the actual editable part is the textbox inside
                                   ' We can try to find the textbox inside the datepicker and focus it
                                   Dim tb As System.Windows.Controls.TextBox = FindVisualChild(Of System.Windows.Controls.TextBox)(dpTransactionDate)
                                   If tb IsNot Nothing Then
                                       tb.Focus()
                                   Else
                                       ' Fallback to focusing the DatePicker itself
                                       dpTransactionDate.Focus()
                                   End If
                               End Sub, DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' Attached to the header row and the bottom totals panel. Enter and plus move focus forward
    ''' like Tab. A focused button is excluded, so Enter reaches it unchanged.
    ''' </summary>
    Private Sub TransactionDetails_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter OrElse e.Key = Key.Add OrElse CInt(e.Key) = 141 Then
            Dim focused As System.Windows.UIElement = TryCast(Keyboard.FocusedElement, System.Windows.UIElement)

            If focused IsNot Nothing AndAlso Not TypeOf focused Is System.Windows.Controls.Button Then
                Dim focusedComboBox As System.Windows.Controls.ComboBox = FindVisualParent(Of System.Windows.Controls.ComboBox)(focused)
                If focusedComboBox IsNot Nothing AndAlso focusedComboBox.IsDropDownOpen Then
                    ' If dropdown is open, let ComboBox handle Enter
                    Return
                End If

                ' Allow navigation from ComboBox when dropdown is closed
                If Not TypeOf focused Is System.Windows.Controls.ComboBoxItem AndAlso FindVisualParent(Of Searchbox)(focused) Is Nothing Then
                    ' Move focus to the next control - BUT intercept Billing Purity (last control) to move to Grid
                    ' OR Bill Mode when Bill Rate is hidden

                    Dim parent As DependencyObject = focused
                    ' Walks up from the focused element because the named combo boxes have inner
                    ' parts that take focus. Focus leaves for ItemGrid at cboBillPurity, or at
                    ' cboBillMode when the bill rate box is collapsed.
                    While parent IsNot Nothing
                        If TypeOf parent Is FrameworkElement Then
                            Dim fe = CType(parent, FrameworkElement)
                            If fe.Name = "cboBillPurity" OrElse (fe.Name = "cboBillMode" AndAlso txtBillRate.Visibility = System.Windows.Visibility.Collapsed) Then
                                e.Handled = True
                                ' If loaded, try move to grid
                                If IsLoaded AndAlso ItemGrid IsNot Nothing Then
                                    MoveFocusToDataGrid(ItemGrid)
                                End If
                                Return
                            End If
                        End If
                        parent = VisualTreeHelper.GetParent(parent)
                    End While

                    e.Handled = True
                    ' A Next traversal follows tab order, so the order of controls in the XAML
                    ' decides the sequence.
                    focused.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recursively finds the first visual child of the specified type.
    ''' </summary>
    Private Function FindVisualChild(Of T As System.Windows.DependencyObject)(parent As System.Windows.DependencyObject) As T
        ' The search is depth-first in child order. The first match wins, even when a shallower
        ' match sits in a later branch.
        If parent Is Nothing Then Return Nothing

        Dim childCount As Integer = VisualTreeHelper.GetChildrenCount(parent)
        For i As Integer = 0 To childCount - 1
            Dim child As System.Windows.DependencyObject = VisualTreeHelper.GetChild(parent, i)
            Dim result As T = TryCast(child, T)
            If result IsNot Nothing Then
                Return result
            End If
            Dim descendant As T = FindVisualChild(Of T)(child)
            If descendant IsNot Nothing Then
                Return descendant
            End If
        Next
        Return Nothing
    End Function

    ' Handle DataContext changes to properly subscribe to new ViewModel PropertyChanged events.
    ' This fixes the issue where columns stay visible after switching categories in "Edit"/"Load" mode,
    ' because Load() replaces the DataContext with a new instance.
    Private Sub PurchaseEntryView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Unsubscribe from old ViewModel
        Dim oldVM As PurchaseEntryViewModel = TryCast(e.OldValue, PurchaseEntryViewModel)
        If oldVM IsNot Nothing Then
            RemoveHandler oldVM.PropertyChanged, AddressOf OnViewModelPropertyChanged
        End If

        ' Subscribe to new ViewModel
        Dim newVM As PurchaseEntryViewModel = TryCast(e.NewValue, PurchaseEntryViewModel)
        If newVM IsNot Nothing Then
            AddHandler newVM.PropertyChanged, AddressOf OnViewModelPropertyChanged
            ' Also apply current visibility state immediately
            UpdateColumnVisibility()
        End If
    End Sub

    ' Respond to ViewModel property changes to update column visibility reactively
    Private Sub OnViewModelPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only these five names refresh the columns. UpdateColumnVisibility also reads
        ' IsLooseDiamondCategory, IsLooseStonesCategory and IsCopperOrAlloyCategory, and a change
        ' to those alone does not trigger a refresh.
        If e.PropertyName = "IsDiamondVisible" OrElse
           e.PropertyName = "IsAlloyVisible" OrElse
           e.PropertyName = "IsSpecialGridCategory" OrElse
           e.PropertyName = "IsOldPurchaseOnly" OrElse
           e.PropertyName = "BillCategory" Then
            UpdateColumnVisibility()
        End If
    End Sub

    ' Core logic to hide/show columns based on ViewModel flags (Diamond, Alloy, etc.)
    Private Sub UpdateColumnVisibility()
        Dim vm As PurchaseEntryViewModel = TryCast(DataContext, PurchaseEntryViewModel)
        If vm IsNot Nothing Then

            ' Handle "Purchase From Stock" (IsOldPurchaseOnly) scenario
            ' Show: Grwt, Stwt, Ntwt, Purity, Rate, Schg, Total Amount
            ' Hide: Unit, Adwt, Touch, Pure, Achg, Mchg, MtlCost
            If vm.IsOldPurchaseOnly Then
                ' IsOldPurchaseOnly takes precedence over IsSpecialGridCategory, because this
                ' branch returns first. Every branch sets each column it governs, so nothing
                ' carries over from a previous category. colCategory is never changed.
                colUnit.Visibility = System.Windows.Visibility.Collapsed
                colGrwt.Visibility = System.Windows.Visibility.Visible
                colStwt.Visibility = System.Windows.Visibility.Visible

                ' Dwt: Show if Diamond category, else hide
                Dim dwtVisibility = If(vm.IsDiamondVisible OrElse (Not String.IsNullOrEmpty(vm.BillCategory) AndAlso vm.BillCategory.ToUpper().Contains("DIAMOND")), System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
                ' Dwt shows for the diamond flag, or for any category name containing DIAMOND in
                ' any letter case.
                colDwt.Visibility = dwtVisibility
                colDchg.Visibility = dwtVisibility
                colTotalDwt.Visibility = dwtVisibility
                colTotalDchg.Visibility = dwtVisibility

                ' Hide Adwt, Touch, Pure, Achg, Mchg, MtlCost; show Ntwt, Purity, Rate, Schg
                colAdwt.Visibility = System.Windows.Visibility.Collapsed
                colNtwt.Visibility = System.Windows.Visibility.Visible
                colPurity.Visibility = System.Windows.Visibility.Visible
                colTouch.Visibility = System.Windows.Visibility.Collapsed
                colPure.Visibility = System.Windows.Visibility.Collapsed
                colRate.Visibility = System.Windows.Visibility.Visible
                colSchg.Visibility = System.Windows.Visibility.Visible
                colAchg.Visibility = System.Windows.Visibility.Collapsed
                colMchg.Visibility = System.Windows.Visibility.Collapsed
                colMtlCost.Visibility = System.Windows.Visibility.Collapsed

                colTotalAmount.Visibility = System.Windows.Visibility.Visible
                colTotalUnit.Visibility = System.Windows.Visibility.Collapsed

                ' Total Columns
                colTotalGrwt.Visibility = System.Windows.Visibility.Visible
                colTotalStwt.Visibility = System.Windows.Visibility.Visible
                ' colTotalDwt matches Dwt
                colTotalAdwt.Visibility = System.Windows.Visibility.Collapsed
                colTotalNtwt.Visibility = System.Windows.Visibility.Visible
                colTotalPurity.Visibility = System.Windows.Visibility.Visible
                colTotalTouch.Visibility = System.Windows.Visibility.Collapsed
                colTotalPure.Visibility = System.Windows.Visibility.Collapsed
                colTotalRate.Visibility = System.Windows.Visibility.Visible
                colTotalSchg.Visibility = System.Windows.Visibility.Visible
                colTotalAchg.Visibility = System.Windows.Visibility.Collapsed
                colTotalMchg.Visibility = System.Windows.Visibility.Collapsed
                colTotalMtlCost.Visibility = System.Windows.Visibility.Collapsed

                Return
            End If

            ' Standard Special Grid Categories (Diamond Only, Stones Only, Copper/Alloy)
            If vm.IsSpecialGridCategory Then
                Dim isDiamonds As Boolean = vm.IsLooseDiamondCategory
                Dim isStones As Boolean = vm.IsLooseStonesCategory
                Dim isCopperOrAlloy As Boolean = vm.IsCopperOrAlloyCategory

                ' Hide Unit Column entirely
                colUnit.Visibility = System.Windows.Visibility.Collapsed

                ' Specific Weight Visibilities
                ' GRWT: Visible if Copper/Alloy, else hidden.
                colGrwt.Visibility = If(isCopperOrAlloy, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
                ' This matches ValidateRow: diamond and stone categories have no Grwt column and
                ' are checked on Dwt or Stwt instead.
                colStwt.Visibility = If(isStones, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
                colDwt.Visibility = If(isDiamonds, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)

                ' Hide Purity/Pure/Touch in these special modes
                colAdwt.Visibility = System.Windows.Visibility.Collapsed
                colNtwt.Visibility = System.Windows.Visibility.Collapsed
                colPurity.Visibility = System.Windows.Visibility.Collapsed
                colTouch.Visibility = System.Windows.Visibility.Collapsed
                colPure.Visibility = System.Windows.Visibility.Collapsed

                ' Rate stays visible in special modes
                colRate.Visibility = System.Windows.Visibility.Visible

                ' Charges
                colSchg.Visibility = System.Windows.Visibility.Collapsed
                colDchg.Visibility = System.Windows.Visibility.Collapsed
                colAchg.Visibility = System.Windows.Visibility.Collapsed
                colMchg.Visibility = System.Windows.Visibility.Collapsed
                colMtlCost.Visibility = System.Windows.Visibility.Collapsed

                ' Total Columns Visibility Logic
                colTotalAmount.Visibility = System.Windows.Visibility.Visible ' Total Amount always visible
                colTotalUnit.Visibility = System.Windows.Visibility.Collapsed ' Unit total hidden

                ' Show weight totals that have corresponding columns
                colTotalGrwt.Visibility = If(isCopperOrAlloy, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
                colTotalStwt.Visibility = If(isStones, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
                colTotalDwt.Visibility = If(isDiamonds, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)

                ' Hide other total columns in these modes
                colTotalAdwt.Visibility = System.Windows.Visibility.Collapsed
                colTotalNtwt.Visibility = System.Windows.Visibility.Collapsed
                colTotalPurity.Visibility = System.Windows.Visibility.Collapsed
                colTotalTouch.Visibility = System.Windows.Visibility.Collapsed
                colTotalPure.Visibility = System.Windows.Visibility.Collapsed
                colTotalRate.Visibility = System.Windows.Visibility.Collapsed
                colTotalSchg.Visibility = System.Windows.Visibility.Collapsed
                colTotalDchg.Visibility = System.Windows.Visibility.Collapsed
                colTotalAchg.Visibility = System.Windows.Visibility.Collapsed
                colTotalMchg.Visibility = System.Windows.Visibility.Collapsed
                colTotalMtlCost.Visibility = System.Windows.Visibility.Collapsed
            Else
                ' Standard Gold/Silver Category (Non-Special)

                ' Restore standard columns
                colUnit.Visibility = System.Windows.Visibility.Visible
                colGrwt.Visibility = System.Windows.Visibility.Visible
                colStwt.Visibility = System.Windows.Visibility.Visible
                colNtwt.Visibility = System.Windows.Visibility.Visible
                colPurity.Visibility = System.Windows.Visibility.Visible
                colTouch.Visibility = System.Windows.Visibility.Visible
                colPure.Visibility = System.Windows.Visibility.Visible
                colRate.Visibility = System.Windows.Visibility.Visible
                colSchg.Visibility = System.Windows.Visibility.Visible
                colMchg.Visibility = System.Windows.Visibility.Visible
                colMtlCost.Visibility = System.Windows.Visibility.Visible

                ' Show all total columns
                colTotalAmount.Visibility = System.Windows.Visibility.Visible
                colTotalUnit.Visibility = System.Windows.Visibility.Visible
                colTotalGrwt.Visibility = System.Windows.Visibility.Visible
                colTotalStwt.Visibility = System.Windows.Visibility.Visible
                colTotalNtwt.Visibility = System.Windows.Visibility.Visible
                colTotalPurity.Visibility = System.Windows.Visibility.Visible
                colTotalTouch.Visibility = System.Windows.Visibility.Visible
                colTotalPure.Visibility = System.Windows.Visibility.Visible
                colTotalRate.Visibility = System.Windows.Visibility.Visible
                colTotalSchg.Visibility = System.Windows.Visibility.Visible
                colTotalMchg.Visibility = System.Windows.Visibility.Visible
                colTotalMtlCost.Visibility = System.Windows.Visibility.Visible

                ' Dwt/Dchg/TotalDwt Visibility
                Dim dwtVis As System.Windows.Visibility = If(vm.IsDiamondVisible, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
                ' Dchg and both totals follow Dwt, so diamond charges are shown only together with
                ' diamond weight.
                colDwt.Visibility = dwtVis
                colDchg.Visibility = dwtVis
                colTotalDwt.Visibility = dwtVis
                colTotalDchg.Visibility = dwtVis

                ' Adwt/Achg/TotalAdwt/TotalAchg Visibility
                Dim adwtVis As System.Windows.Visibility = If(vm.IsAlloyVisible, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
                colAdwt.Visibility = adwtVis
                colAchg.Visibility = adwtVis
                colTotalAdwt.Visibility = adwtVis
                colTotalAchg.Visibility = adwtVis
            End If
        End If
    End Sub

    ' Synchronize total columns width when grid layout changes
    Private Sub ItemGrid_LayoutUpdated(sender As Object, e As EventArgs) Handles ItemGrid.LayoutUpdated
        ' LayoutUpdated fires after any layout pass, not only this grid's, so this runs often and
        ' must stay cheap.
        SyncTotalsColumnWidths()
    End Sub

    Private Sub ServiceGrid_LayoutUpdated(sender As Object, e As EventArgs) Handles ServiceGrid.LayoutUpdated
        SyncServicesTotalsColumnWidths()
    End Sub

    ' Synchronize total columns width with ItemGrid columns width
    Private Sub SyncTotalsColumnWidths()
        If ItemGrid IsNot Nothing AndAlso PurchaseTotalsGrid IsNot Nothing Then
            ' Columns are paired by position: ItemGrid column i sets the width of totals column i.
            ' Extra columns on either side are ignored.
            For i As Integer = 0 To Math.Min(ItemGrid.Columns.Count, PurchaseTotalsGrid.ColumnDefinitions.Count) - 1
                Dim gridCol As System.Windows.Controls.DataGridColumn = ItemGrid.Columns(i)
                Dim totalsColDef As ColumnDefinition = PurchaseTotalsGrid.ColumnDefinitions(i)

                ' Get the actual width of the grid column (use 0 if hidden)
                Dim gridColWidth As Double = 0
                ' A hidden grid column gives width 0, so the matching totals column collapses with
                ' it.
                If gridCol.Visibility = System.Windows.Visibility.Visible Then
                    gridColWidth = gridCol.ActualWidth
                End If

                ' Only update if the width has changed significantly (avoid infinite loop)
                If Math.Abs(totalsColDef.Width.Value - gridColWidth) > 0.5 Then
                    ' Width.Value of a star length such as 85* is the star factor, 85, not pixels,
                    ' so the first pass always replaces it with a pixel width. A 120.3 px column
                    ' against a 120 px definition differs by 0.3 and is left alone. Setting it
                    ' would start another layout pass and another call.
                    totalsColDef.Width = New GridLength(gridColWidth)
                End If
            Next
        End If
    End Sub

    Private Sub SyncServicesTotalsColumnWidths()
        If ServiceGrid IsNot Nothing AndAlso ServicesTotalsGrid IsNot Nothing Then
            For i As Integer = 0 To Math.Min(ServiceGrid.Columns.Count, ServicesTotalsGrid.ColumnDefinitions.Count) - 1
                Dim gridCol As System.Windows.Controls.DataGridColumn = ServiceGrid.Columns(i)
                Dim totalsColDef As ColumnDefinition = ServicesTotalsGrid.ColumnDefinitions(i)

                ' Get the actual width of the grid column (use 0 if hidden)
                Dim gridColWidth As Double = 0
                If gridCol.Visibility = System.Windows.Visibility.Visible Then
                    gridColWidth = gridCol.ActualWidth
                End If

                ' Only update if the width has changed significantly (avoid infinite loop)
                If Math.Abs(totalsColDef.Width.Value - gridColWidth) > 0.5 Then
                    ' Same rule as SyncTotalsColumnWidths, applied to ServiceGrid and its two
                    ' totals columns.
                    totalsColDef.Width = New GridLength(gridColWidth)
                End If
            Next
        End If
    End Sub

    ' Handle keyboard navigation for Billing Purity combo box
    ' Move focus to ItemGrid when Enter key is pressed
    Private Sub BillPurityCombo_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' Enter is taken unless a ComboBox inside cboBillPurity has its dropdown open. If no
            ' ComboBox is found, focus still moves to ItemGrid.
            Dim combo As System.Windows.Controls.ComboBox = FindVisualChild(Of System.Windows.Controls.ComboBox)(Me.cboBillPurity)
            If combo Is Nothing OrElse Not combo.IsDropDownOpen Then
                e.Handled = True
                If Me.IsLoaded AndAlso Me.ItemGrid IsNot Nothing Then
                    MoveFocusToDataGrid(Me.ItemGrid)
                End If
            End If
        End If
    End Sub

    ' Apply the * operator when user finishes editing the SCHG, DCHG or MCHG columns
    Private Sub ItemGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        ' Only a commit is handled; a cancelled edit leaves the row and the totals untouched.
        If TypeOf sender Is System.Windows.Controls.DataGrid AndAlso e.EditAction = DataGridEditAction.Commit Then
            ' Get the editing element if it's a textbox
            Dim textBox As System.Windows.Controls.TextBox = FindVisualChild(Of System.Windows.Controls.TextBox)(e.EditingElement)

            If textBox IsNot Nothing AndAlso textBox.Text IsNot Nothing Then
                Dim inputText As String = textBox.Text.Trim()

                ' Check if text is a number followed by * (like "12*")
                If inputText.EndsWith("*") Then
                    ' The star must be the last character after trimming. "12*" yields 12; "*12"
                    ' or a plain "12" leave the text exactly as typed.
                    Dim nameAndValue As String = inputText.Substring(0, inputText.Length - 1).Trim()

                    ' Try to parse the number
                    Dim value As Decimal = 0
                    ' Current culture is tried first and invariant second, so a dot decimal still
                    ' parses where the current culture uses a comma. NumberStyles.Any also accepts
                    ' signs, currency symbols and thousands separators.
                    Dim parsed As Boolean = Decimal.TryParse(nameAndValue, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture, value)
                    If Not parsed Then
                        parsed = Decimal.TryParse(nameAndValue, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, value)
                    End If

                    If parsed Then
                        Dim row As PurchaseRowViewModel = TryCast(e.Row.Item, PurchaseRowViewModel)

                        If row IsNot Nothing Then
                            ' Get the column header text
                            Dim columnHeader As String = ""
                            ' The header text picks the formula. Renaming SCHG, DCHG or MCHG in
                            ' the XAML turns the star rule off for that column.
                            If e.Column.Header IsNot Nothing Then
                                columnHeader = e.Column.Header.ToString().Trim().ToUpper()
                            End If

                            If columnHeader = "SCHG" Then
                                ' % SCHG = (Stwt / 5) * percentage
                                Dim calculatedValue As Decimal = Math.Round((row.Stwt / 5) * value, 2)
                                ' With Stwt 2.50 and "12*" typed, this writes (2.50 / 5) * 12 =
                                ' 6.00. The result is rounded to two places and written in
                                ' invariant format, whatever the current culture.
                                textBox.Text = calculatedValue.ToString(System.Globalization.CultureInfo.InvariantCulture)

                            ElseIf columnHeader = "DCHG" Then
                                ' % DCHG = (Dwt / 5) * percentage
                                Dim calculatedValue As Decimal = Math.Round((row.Dwt / 5) * value, 2)
                                textBox.Text = calculatedValue.ToString(System.Globalization.CultureInfo.InvariantCulture)

                            ElseIf columnHeader = "MCHG" Then
                                ' % MCHG = Ntwt * percentage
                                Dim calculatedValue As Decimal = Math.Round(row.Ntwt * value, 2)
                                ' With Ntwt 10.250 and "12*" typed, this writes 10.250 * 12 =
                                ' 123.00. Unlike SCHG and DCHG, there is no division by 5.
                                textBox.Text = calculatedValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                            End If
                        End If
                    End If
                End If

                ' Update source manually - BindingOperations might not work here
                Dim expr As System.Windows.Data.BindingExpression = textBox.GetBindingExpression(System.Windows.Controls.TextBox.TextProperty)
                ' UpdateSource runs even when no star was typed, so the box's value reaches the
                ' row before RecalculateRow below reads it.
                If expr IsNot Nothing Then
                    expr.UpdateSource()
                End If
            End If

            ' For all other columns (like UNIT, GRWT), just ensure totals are updated
            Dim row2 As PurchaseRowViewModel = TryCast(e.Row.Item, PurchaseRowViewModel)
            If row2 IsNot Nothing Then
                ' Check which column was edited
                Dim editColName As String = ""
                If e.Column.Header IsNot Nothing Then
                    editColName = e.Column.Header.ToString().Trim().ToUpper()
                End If

                ' Only trigger recalculation for other columns, not for TOTAL AMOUNT (to avoid overwriting manual entry)
                ' Also not for AMOUNT column (used in Purchase grid)
                If editColName <> "TOTAL AMOUNT" AndAlso editColName <> "AMOUNT" Then
                    ' Runs after the UpdateSource above, so the recalculation sees the value just
                    ' committed, including a starred charge.
                    row2.RecalculateRow()
                    ' Also update parent view model totals
                    If row2.ParentViewModel IsNot Nothing Then
                        row2.ParentViewModel.UpdateTotals()
                    End If
                Else
                    ' Just update totals for the edited column
                    If row2.ParentViewModel IsNot Nothing Then
                        row2.ParentViewModel.UpdateTotals()
                    End If
                End If
            End If
        End If
    End Sub

    ' Handle arrow key navigation for ComboBoxes in DataGrid cells
    ' This allows Up/Down/Left/Right arrows to navigate while combo is editable
    Private Sub DataGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        ' Check if the editing element is a ComboBox
        Dim comboBox As System.Windows.Controls.ComboBox = TryCast(e.EditingElement, System.Windows.Controls.ComboBox)

        ' Combo-box cells open their dropdown as soon as editing starts. Enter is then routed
        ' through ComboBox_PreviewKeyDown to commit and move on.
        If comboBox IsNot Nothing Then
            ' Open dropdown immediately so user can scroll with arrow keys
            comboBox.IsDropDownOpen = True

            ' Handle PreviewKeyDown to allow arrow keys to navigate the grid while combo is editable
            AddHandler comboBox.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
        Else
            ' Check for a ComboBox in the container if it's not directly a ComboBox
            ' This handles cases where the template might populate the cell with a container or border
            comboBox = FindVisualChild(Of System.Windows.Controls.ComboBox)(e.EditingElement)
            If comboBox IsNot Nothing Then
                comboBox.IsDropDownOpen = True
                AddHandler comboBox.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
            Else
                ' EDIT MODE ENABLED: Select all text when cell enters edit mode

                ' Get the editing element if it's directly a TextBox
                Dim editingTextBox As System.Windows.Controls.TextBox = TryCast(e.EditingElement, System.Windows.Controls.TextBox)

                If editingTextBox Is Nothing Then
                    ' Try to find a TextBox within the editing element
                    editingTextBox = FindVisualChild(Of System.Windows.Controls.TextBox)(e.EditingElement)
                End If

                ' Selection is deferred to Input priority so the editing TextBox has finished
                ' loading; typing then replaces the whole value.
                If editingTextBox IsNot Nothing Then
                    ' Use Dispatcher to ensure textbox is fully initialized
                    Dispatcher.BeginInvoke(DispatcherPriority.Input, Sub()
                                                                         editingTextBox.Focus()
                                                                         editingTextBox.SelectAll()
                                                                     End Sub)
                End If
            End If
        End If
    End Sub

    ' Allow arrow keys to navigate the grid cell while combobox is editable
    Private Sub ComboBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim comboBox As System.Windows.Controls.ComboBox = TryCast(sender, System.Windows.Controls.ComboBox)
        If comboBox IsNot Nothing Then
            ' Up/Down open the dropdown when it is closed
            ' Let Left/Right be handled by the combobox normally (text editing)
            If e.Key = Key.Up OrElse e.Key = Key.Down Then
                ' Up and Down stay unhandled, so the ComboBox still moves its selection once the
                ' dropdown is open.
                If Not comboBox.IsDropDownOpen Then
                    comboBox.IsDropDownOpen = True
                End If
                ' Don't mark as handled
            ElseIf e.Key = Key.Enter Then
                ' Handle Enter key: commit the selection and move to the next cell
                Dim grid As System.Windows.Controls.DataGrid = FindVisualParent(Of System.Windows.Controls.DataGrid)(comboBox)
                If grid IsNot Nothing Then
                    e.Handled = True

                    ' Update binding source before navigating
                    Dim expr As System.Windows.Data.BindingExpression = comboBox.GetBindingExpression(System.Windows.Controls.ComboBox.TextProperty)
                    ' All three bindings are pushed because a cell template may bind Text,
                    ' SelectedItem or SelectedValue. Whichever one is bound reaches the row before
                    ' CommitEdit ends the edit.
                    If expr IsNot Nothing Then expr.UpdateSource()

                    Dim exprItem As System.Windows.Data.BindingExpression = comboBox.GetBindingExpression(System.Windows.Controls.Primitives.Selector.SelectedItemProperty)
                    If exprItem IsNot Nothing Then exprItem.UpdateSource()

                    Dim exprValue As System.Windows.Data.BindingExpression = comboBox.GetBindingExpression(System.Windows.Controls.Primitives.Selector.SelectedValueProperty)
                    If exprValue IsNot Nothing Then exprValue.UpdateSource()

                    comboBox.IsDropDownOpen = False

                    ' Commit the edit and navigate to next editable cell
                    grid.CommitEdit(DataGridEditingUnit.Cell, True)
                    NavigateToNextEditableCell(grid)
                End If
            End If
            ' Left and Right arrows are handled by the base control for text cursor movement
        End If
    End Sub

    Private Sub txtRemarks_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Add OrElse CInt(e.Key) = 141 OrElse e.Key = Key.Enter Then
            ' Enter and plus only move focus to Save; this handler does not save.
            e.Handled = True
            btnSave.Focus()
        End If
    End Sub


    ' Handle ComboBox selection changes directly - force update to viewmodel
    Private Sub ComboBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim comboBox As System.Windows.Controls.ComboBox = TryCast(sender, System.Windows.Controls.ComboBox)
        ' Only a non-null selection pushes the Text binding; a cleared selection leaves the source
        ' as it was.
        If comboBox IsNot Nothing AndAlso comboBox.SelectedItem IsNot Nothing Then
            ' Force explicit update of the binding
            Dim expression As System.Windows.Data.BindingExpression = comboBox.GetBindingExpression(System.Windows.Controls.ComboBox.TextProperty)
            If expression IsNot Nothing Then
                expression.UpdateSource()
            End If
        End If
    End Sub

    ' Helper to check if a parent dependency object is an ancestor of a child
    Private Function IsVisualAncestorOf(parent As DependencyObject, child As DependencyObject) As Boolean
        ' An element counts as its own ancestor, because child is tested before moving up.
        While child IsNot Nothing
            If child Is parent Then
                Return True
            End If
            child = VisualTreeHelper.GetParent(child)
        End While
        Return False
    End Function

    ' Prevent editing rates if the row's rate is read-only
    Private Sub ItemGrid_BeginningEdit(sender As Object, e As System.Windows.Controls.DataGridBeginningEditEventArgs)
        Dim row As PurchaseRowViewModel = TryCast(e.Row.Item, PurchaseRowViewModel)
        If row IsNot Nothing Then
            ' Only Rate is guarded here. The column is not read-only, so navigation still stops on
            ' it. For rows with IsRateReadOnly, BeginEdit returns False, and FocusAndEditCell
            ' leaves the cell focused without an editor.
            If e.Column.Header IsNot Nothing AndAlso e.Column.Header.ToString().Trim().ToUpper() = "RATE" Then
                If row.IsRateReadOnly Then
                    e.Cancel = True
                End If
            End If
        End If
    End Sub

End Class

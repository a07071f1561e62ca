Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class SalesEntryView
    Inherits UserControl
    Private Shared _textBoxClassHandlersRegistered As Boolean = False
    Public Sub New()
        Try
            InitializeComponent()
            ' App-wide GotFocus handler: select all text when a TextBox receives focus (e.g. Tab or click from another control)
            ' Class handlers are registered only once per application.
            If Not _textBoxClassHandlersRegistered Then
                EventManager.RegisterClassHandler(GetType(TextBox), GotFocusEvent, New RoutedEventHandler(AddressOf TextBox_GotFocus))
                ' Handler for PreviewMouseLeftButtonDown to handle initial click on TextBox
                EventManager.RegisterClassHandler(GetType(TextBox), PreviewMouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf TextBox_PreviewMouseLeftButtonDown))
                _textBoxClassHandlersRegistered = True
            End If
        Catch ex As Exception
            ' The error is shown to the user and then rethrown, so construction still fails for
            ' the caller.
            System.Windows.MessageBox.Show("Exception: " & ex.Message & vbCrLf & "Stack Trace: " & ex.StackTrace, "Error inside SalesEntryView New", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            ' The inner exception is shown in a separate box, with its own stack trace.
            If ex.InnerException IsNot Nothing Then
                System.Windows.MessageBox.Show("Inner Exception: " & ex.InnerException.Message & vbCrLf & "Inner Stack Trace: " & ex.InnerException.StackTrace, "Inner Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            End If
            Throw
        End Try
    End Sub

    Private Sub SalesEntryView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Keep the summary totals row aligned with the summary grid columns
        If SummaryGrid IsNot Nothing Then
            ' Loaded can fire again each time the view is re-attached. Removing the handler first
            ' keeps repeated Loaded events from stacking more subscriptions.
            RemoveHandler SummaryGrid.LayoutUpdated, AddressOf SummaryGrid_LayoutUpdated
            AddHandler SummaryGrid.LayoutUpdated, AddressOf SummaryGrid_LayoutUpdated
        End If
        ' Initialize column visibility when view is loaded (important for startup when view is on dashboard)
        UpdateColumnVisibility()
        ' Input priority lets pending layout finish, so the grid's rows exist before focus is
        ' moved.
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, Sub()
                                                                                      FocusVisibleGridAndEdit()
                                                                                  End Sub)

    End Sub

    ' Handle DataContext changes to update column visibility when view model properties change
    Private Sub SalesEntryView_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Remove handler from old view model
        Dim oldVm = TryCast(e.OldValue, SalesEntryViewModel)
        ' Unsubscribing the old view model stops it from driving column visibility after it has
        ' been replaced.
        If oldVm IsNot Nothing Then
            RemoveHandler oldVm.PropertyChanged, AddressOf OnViewModelPropertyChanged
        End If

        ' Add handler to new view model and initialize visibility
        Dim newVm = TryCast(e.NewValue, SalesEntryViewModel)
        If newVm IsNot Nothing Then
            AddHandler newVm.PropertyChanged, AddressOf OnViewModelPropertyChanged
            ' Initialize column visibility when DataContext is set (important when switching tabs)
            UpdateColumnVisibility()
        End If
    End Sub

    ' Handle view model property changes that affect column visibility
    Private Sub OnViewModelPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Property names are matched as strings, so renaming these properties in the view model
        ' stops this refresh without any error.
        If e.PropertyName = "IsDiamondCategory" OrElse e.PropertyName = "IsAlloyVisible" OrElse e.PropertyName = "BillCategory" Then
            UpdateColumnVisibility()
        End If
    End Sub

    ' Method to dynamically update Dno/DCT/Dchg column visibility based on category
    Public Sub UpdateColumnVisibility()
        Dim vm = TryCast(Me.DataContext, SalesEntryViewModel)
        ' Without a SalesEntryViewModel nothing changes, and the columns keep their last
        ' visibility.
        If vm Is Nothing Then Return

        ' Determine visibility: show diamond columns if diamond category, otherwise hide
        Dim isDiamondVisible As Visibility = If(vm.IsDiamondCategory, Visibility.Visible, Visibility.Collapsed)
        Dim isAlloyVisible As Visibility = If(vm.IsAlloyVisible, Visibility.Visible, Visibility.Collapsed)

        ' Update Item Grid columns
        If colItemDct IsNot Nothing Then colItemDct.Visibility = isDiamondVisible
        If colItemDno IsNot Nothing Then colItemDno.Visibility = isDiamondVisible
        If colItemDchg IsNot Nothing Then colItemDchg.Visibility = isDiamondVisible

        ' Update Summary Grid columns
        If colSummDno IsNot Nothing Then colSummDno.Visibility = isDiamondVisible
        If colSummDct IsNot Nothing Then colSummDct.Visibility = isDiamondVisible
        If colSummDchg IsNot Nothing Then colSummDchg.Visibility = isDiamondVisible
        If colSummOthChg IsNot Nothing Then colSummOthChg.Visibility = isDiamondVisible

        ' Update Totals Grid columns
        If colTotalDno IsNot Nothing Then colTotalDno.Visibility = isDiamondVisible
        If colTotalDct IsNot Nothing Then colTotalDct.Visibility = isDiamondVisible
        If colTotalDchg IsNot Nothing Then colTotalDchg.Visibility = isDiamondVisible
        If colTotalOthChg IsNot Nothing Then colTotalOthChg.Visibility = isDiamondVisible

        ' Item summary grid Dct column (collapse when Diamond is hidden, e.g. SILVER)
        If colSummaryItemDct IsNot Nothing Then colSummaryItemDct.Visibility = isDiamondVisible
        If colTotalSummaryItemDct IsNot Nothing Then colTotalSummaryItemDct.Visibility = isDiamondVisible
        ' When shown, the totals column takes the rendered Dct width, or 1* before the first
        ' layout while ActualWidth is still 0. When hidden, its width is 0. The sync call below
        ' then replaces this with the pixel width.
        If colDefSummaryItemDct IsNot Nothing Then colDefSummaryItemDct.Width = If(isDiamondVisible = Visibility.Visible, If(colSummaryItemDct IsNot Nothing AndAlso colSummaryItemDct.ActualWidth > 0, New GridLength(colSummaryItemDct.ActualWidth), New GridLength(1, GridUnitType.Star)), New GridLength(0))

        ' Adwt column visibility (based on alloy presence)
        If colItemAdwt IsNot Nothing Then colItemAdwt.Visibility = isAlloyVisible
        If colSummAdwt IsNot Nothing Then colSummAdwt.Visibility = isAlloyVisible
        If colTotalAdwt IsNot Nothing Then colTotalAdwt.Visibility = isAlloyVisible

        ' Sync footer column widths after visibility change
        SyncSummaryTotalsColumnWidths()
        ' Both totals rows are synced immediately, so they follow the new visibility without
        ' waiting for the next LayoutUpdated.
        SyncItemSummaryTotalsColumnWidths()
    End Sub

    ' Handle view visibility changes to refresh focus when switching tabs
    Private Sub SalesEntryView_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' When view becomes visible (user switches back to Sales Entry tab), ensure it's focused
        If CBool(e.NewValue) Then
            ' This is deferred at Input priority so the newly shown grid has been laid out before
            ' it is focused.
            Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, Sub()
                                                                                          FocusVisibleGridAndEdit()
                                                                                      End Sub)
        End If
    End Sub

    ' Switch Summary and Item tabs focus to the grid that's currently visible
    Private Sub TabControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If tcMain Is Nothing Then Return
        ' SelectionChanged bubbles up from nested selectors such as the DataGrids and ComboBoxes.
        ' Only a change of the tab itself refocuses the grid.
        If Not Object.ReferenceEquals(e.Source, tcMain) Then Return
        ' Dispatch the focus operation to ensure tab selection is complete
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, Sub()
                                                                                      FocusVisibleGridAndEdit()
                                                                                  End Sub)
    End Sub

    ' Get the currently visible grid (Summary or Item based on active tab)
    Public Function GetActiveVisibleGrid() As DataGrid
        ' Check which tab is selected and return the corresponding grid
        If tcMain IsNot Nothing Then
            ' If no tab is selected (-1) or the matching grid is missing, the grid that is
            ' actually visible is used. When neither grid is visible, Nothing is returned.
            If tcMain.SelectedIndex = 0 AndAlso SummaryGrid IsNot Nothing Then
                Return SummaryGrid
            ElseIf tcMain.SelectedIndex = 1 AndAlso ItemGrid IsNot Nothing Then
                Return ItemGrid
            End If
        End If
        ' Fallback: check which grid is actually visible
        If SummaryGrid IsNot Nothing AndAlso SummaryGrid.IsVisible Then
            Return SummaryGrid
        ElseIf ItemGrid IsNot Nothing AndAlso ItemGrid.IsVisible Then
            Return ItemGrid
        End If
        Return Nothing
    End Function

    ' Focus the active visible grid and put focus into the first editable cell
    Public Sub FocusVisibleGridAndEdit()
        Dim activeGrid As DataGrid = GetActiveVisibleGrid()
        If activeGrid IsNot Nothing Then
            MoveFocusToDataGrid(activeGrid)
        End If
    End Sub

#Region "DataGrid Navigation and Focus"
    ' Validate the current row before navigating so we don't move away from an invalid row
    ' Calls the validation method of SalesRowViewModel or SalesSummaryRowViewModel; any other row type is treated as valid.
    Private Function ValidateRow(grid As DataGrid, rowItem As Object) As Boolean
        Dim errorMessage As String = ""

        ' For Item rows, use IsValidRow() method
        Dim salesRow As SalesRowViewModel = TryCast(rowItem, SalesRowViewModel)
        ' Both casts are tried independently, and an object of neither type passes.
        If salesRow IsNot Nothing Then
            If Not salesRow.IsValidRow(errorMessage) Then
                Return False
            End If
        End If

        ' For Summary rows, use IsValidRow() method
        Dim summaryRow As SalesSummaryRowViewModel = TryCast(rowItem, SalesSummaryRowViewModel)
        If summaryRow IsNot Nothing Then
            If Not summaryRow.IsValidRow(errorMessage) Then
                Return False
            End If
        End If

        Return True
    End Function

    ' Keyboard handling for the input grids
    ' Enter moves focus to the next editable column of the row (and on to the next row).
    ' Tab in the summary grid moves forward, Shift+Tab backward.
    ' Arrow keys move between cells; Delete removes the current item row; + jumps to Mode of Transport.
    Private Sub ItemGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' This handler is shared by SummaryGrid and ItemGrid. Behaviour meant for one grid only is
        ' split by the grid's Name.
        Dim grid = TryCast(sender, DataGrid)
        If grid Is Nothing Then Return

        ' Handle + key to move focus to Mode of Transport
        If e.Key = Key.Add OrElse e.Key = Key.OemPlus Then
            ' Commit any edits before switching focus
            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            e.Handled = True  ' This prevents + from reaching DataGrid/ComboBox

            ' Move focus to the next control (ModeOfTransport in ItemGrid context)
            If grid.Name = "ItemGrid" AndAlso txtModeOfTransport IsNot Nothing Then
                ' Only ItemGrid sends + to Mode of Transport. In SummaryGrid the key is still
                ' swallowed and focus stays where it is.
                txtModeOfTransport.Focus()
            End If
            Return
        End If

        ' Handle Delete key for deleting rows - only handle when NOT editing a text field
        If e.Key = Key.Delete Then
            ' Check if currently editing a text input field
            Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
            Dim focusedTextBox = TryCast(focusedElement, TextBox)

            ' If we're in a text box (edit mode) and there's text after the caret, let Delete pass through
            If focusedTextBox IsNot Nothing AndAlso Not focusedTextBox.IsReadOnly Then
                Dim hasSelection = focusedTextBox.SelectedText.Length > 0
                Dim caretPos = focusedTextBox.CaretIndex
                Dim textLength = focusedTextBox.Text.Length
                ' Delete passes through to the text only when nothing is selected and the caret is
                ' before the end. For example, in "12.5" with the caret at 2, Delete removes ".".
                ' With the caret at 4, or any text selected, the row is deleted instead.
                If Not hasSelection AndAlso caretPos < textLength Then
                    ' There's text after the caret, let Delete remove a character
                    Return
                End If
            End If

            ' The cell and then the row are committed so that pending edits reach the view model
            ' before the remove command runs.
            e.Handled = True
            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            grid.CommitEdit(DataGridEditingUnit.Row, True)

            Dim vm As SalesEntryViewModel = TryCast(DataContext, SalesEntryViewModel)
            If vm IsNot Nothing Then
                ' Only allow row deletion for Item grid (goods grid)
                ' Summary grid rows cannot be deleted via Delete key
                If grid.Name = "ItemGrid" Then
                    If vm.RemoveRowCommand.CanExecute(Nothing) Then
                        vm.RemoveRowCommand.Execute(Nothing)
                    End If
                ElseIf grid.Name = "ServiceGrid" Then
                    If vm.RemoveServiceRowCommand.CanExecute(Nothing) Then
                        vm.RemoveServiceRowCommand.Execute(Nothing)
                    End If
                End If
            End If
            Return
        End If

        ' Handle Enter key for navigation
        If e.Key = Key.Enter Then
            e.Handled = True
            ' Commit any pending edit before navigation to ensure values are saved
            If grid.CommitEdit(DataGridEditingUnit.Cell, True) Then
                NavigateToNextEditableCell(grid)
            End If
            Return
        End If

        ' Handle Tab / Shift+Tab key for navigation in the summary grid
        If e.Key = Key.Tab AndAlso grid.Name = "SummaryGrid" Then
            e.Handled = True
            If grid.CommitEdit(DataGridEditingUnit.Cell, True) Then
                ' Masking with Shift lets Shift+Tab go backward even when Ctrl or Alt is also
                ' held.
                If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                    NavigateToPreviousEditableCell(grid)
                    Return
                End If
                NavigateToNextEditableCell(grid)
            End If
            Return
        End If

        ' Handle Arrow keys
        If e.Key = Key.Up OrElse e.Key = Key.Down OrElse e.Key = Key.Left OrElse e.Key = Key.Right Then
            ' Check if we're actively editing a TextBox - if so, let arrow keys handle text cursor movement
            Dim focusedElement As UIElement = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing Then
                Dim parentCombo As ComboBox = Me.FindVisualParent(Of ComboBox)(focusedElement)
                ' While the dropdown is open, the arrow keys move through its list instead.
                If parentCombo IsNot Nothing AndAlso parentCombo.IsDropDownOpen Then
                    Return
                End If

                ' Up and Down always leave the TextBox. Left leaves only from caret 0, and Right
                ' only from the end of the text.
                Dim focusedText As TextBox = TryCast(focusedElement, TextBox)

                ' If we're in a TextBox during editing, only handle arrow keys at text boundaries
                If focusedText IsNot Nothing Then
                    ' For Left/Right arrows, only navigate if at the start/end of text
                    If (e.Key = Key.Left AndAlso focusedText.CaretIndex > 0) OrElse
                       (e.Key = Key.Right AndAlso focusedText.CaretIndex < focusedText.Text.Length) Then
                        ' Let TextBox handle cursor movement within text, don't commit edit
                        Return
                    End If
                End If
            End If

            ' We handle navigation so prevent DataGrid and ComboBox from doing default navigation
            e.Handled = True

            ' Commit the edit before navigation to ensure values are saved
            If grid.CommitEdit(DataGridEditingUnit.Cell, True) Then
                If e.Key = Key.Left Then
                    ' Left arrow - move to previous cell
                    NavigateToPreviousEditableCell(grid)
                ElseIf e.Key = Key.Right Then
                    ' Right arrow - move to next cell
                    NavigateToNextEditableCell(grid)
                ElseIf e.Key = Key.Up Then
                    ' Up arrow - move to cell in previous row
                    NavigateToVerticalCell(grid, -1)
                ElseIf e.Key = Key.Down Then
                    ' Down arrow - move to cell in next row
                    NavigateToVerticalCell(grid, 1)
                End If
            End If
            Return
        End If
    End Sub

    ' Manually focus and activate edit mode for a specific DataGrid cell
    ' Uses ContainerFromIndex to get the row, then finds the cell within the row
    Private Sub FocusAndEditCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer)
        ' Using BeginInvoke with Background priority to allow layout to complete first
        ' This helps ensure controls exist before we try to find and focus them
        Dispatcher.BeginInvoke(Sub()
                                   ' Get the cell using our helper method
                                   Dim cell = GetCell(grid, rowIdx, colIdx)

                                   ' This work is deferred in two steps. Background priority waits
                                   ' until layout has produced the row and cell containers. After
                                   ' BeginEdit, Input priority waits for the editing TextBox or
                                   ' ComboBox to exist. If the cell still cannot be found, nothing
                                   ' is focused and the CurrentCell set by the caller stands.
                                   If cell IsNot Nothing Then
                                       ' Focus the cell first (this triggers DataGrid to handle the focus)
                                       cell.Focus()

                                       ' Begin edit on the grid (this puts the cell in edit mode,
                                       ' which creates the TextBox/ComboBox inside the cell)
                                       If grid.BeginEdit() Then
                                           ' Use BeginInvoke again to ensure the TextBox is fully created
                                           ' after BeginEdit is called
                                           Dispatcher.BeginInvoke(Sub()
                                                                      ' Try TextBox first (for numeric/text fields like Ntwt, Tagwt, ModeOfTransport)
                                                                      Dim editBox = FindVisualChild(Of TextBox)(cell)
                                                                      ' A TextBox is preferred over a ComboBox when a cell
                                                                      ' holds both.
                                                                      If editBox IsNot Nothing Then
                                                                          editBox.Focus()
                                                                          editBox.SelectAll()          ' Select all text so user can type immediately
                                                                      Else
                                                                          ' Try ComboBox (for column fields like Category, Design, Brand, etc.)
                                                                          Dim editCombo = FindVisualChild(Of ComboBox)(cell)
                                                                          If editCombo IsNot Nothing Then
                                                                              editCombo.Focus()
                                                                          End If
                                                                      End If
                                                                  End Sub, System.Windows.Threading.DispatcherPriority.Input)  ' Wait for TextBox/ComboBox creation to complete
                                       End If
                                   End If
                               End Sub, System.Windows.Threading.DispatcherPriority.Background)  ' Wait for layout to complete
    End Sub

    ' Check if a specific cell should be editable based on row type, column type and selected bill type
    Private Function IsCellEditable(rowItem As Object, column As DataGridColumn) As Boolean
        ' Basic null checks for incoming parameters
        If column Is Nothing OrElse column.IsReadOnly OrElse column.Visibility <> Visibility.Visible Then
            ' Collapsed columns, such as the diamond columns for a non-diamond category, count as
            ' not editable. Keyboard navigation therefore skips them.
            Return False
        End If

        ' First check if row type (SalesRowViewModel or other) matches the column header
        Dim itemRow As SalesRowViewModel = TryCast(rowItem, SalesRowViewModel)
        If itemRow IsNot Nothing Then
            ' Columns are matched by header text, so renaming a header in XAML changes which cells
            ' are editable.
            Dim colName As String = column.Header?.ToString()

            ' Columns that should never be editable even for Goods rows
            If colName = "Sl" OrElse colName = "HUID" OrElse colName = "Unit" OrElse colName = "Dct" OrElse colName = "Dno" OrElse colName = "Addwt" OrElse colName = "Tagwt" OrElse colName = "PurCost" OrElse colName = "Total Value" Then
                Return False
            End If

            ' For Goods rows: Ntwt is view-dependent; others follow existing rules.
            If colName = "Ntwt" Then
                ' Use alloy-aware flag from the view model so split-row Ntwt can still be edited
                ' even when per-row HasAlloy in the VM data is false.
                Return itemRow.IsNtwtEditable
            ElseIf itemRow.HasBarcode Then
                ' A barcoded row is locked except for Barcode. Ntwt is tested first, so on such
                ' rows it still follows IsNtwtEditable.
                Return colName = "Barcode"
            End If
        End If

        ' Check if row type is summary row
        Dim summaryRow As SalesSummaryRowViewModel = TryCast(rowItem, SalesSummaryRowViewModel)
        ' Apart from Category, Total Value and Ntwt, summary rows follow only the column's own
        ' IsReadOnly and visibility.
        If summaryRow IsNot Nothing Then
            Dim colName As String = column.Header?.ToString()
            ' In Summary rows (category totals row), the Category column itself is a header
            ' and should never be editable, even when other columns (Rate, Mkg, etc.) are editable.
            If colName = "Category" OrElse colName = "Total Value" Then
                Return False
            End If
            If colName = "Ntwt" Then
                Return summaryRow.IsNtwtEditable
            End If
        End If

        ' For other row types or unspecified cases, return true
        Return True
    End Function

    ' Navigate to next editable cell in the grid (start from current cell and find next editable cell (in order of columns and then next row if needed))
    ' When reaching the Mchg/Oth.Chg column in a diamond row, open ServiceModal instead of moving to next cell
    Private Sub NavigateToNextEditableCell(grid As DataGrid)
        ' Get current cell info
        Dim currentCellInfo = grid.CurrentCell
        If currentCellInfo.Column Is Nothing Then Return ' No current cell, nothing to do

        ' Special check: If Oth.Chg column is reached in a diamond category row, open modal
        Dim currentColName As String = ""
        If currentCellInfo.Column.Header IsNot Nothing Then
            currentColName = currentCellInfo.Column.Header.ToString()
        End If

        ' The row is read from SelectedItem, not CurrentCell.Item. Every move to another row
        ' therefore sets SelectedIndex as well as CurrentCell, keeping the two in step.
        Dim rowItem As Object = grid.SelectedItem

        ' Check for Oth.Chg column
        If currentColName = "Mchg" OrElse currentColName = "Oth.Chg" Then
            ' Both header names open the service dialog; in the summary grid the charge column is
            ' headed Mchg.
            Dim vm = TryCast(Me.DataContext, SalesEntryViewModel)

            ' Polymorphic class cast - check if this is a summary row first, then item row
            Dim isDiamond As Boolean = False
            Dim grwt As Decimal = 0

            Dim summaryRow = TryCast(rowItem, SalesSummaryRowViewModel)
            If summaryRow IsNot Nothing Then
                ' This is a summary row
                ' (SalesSummaryRowViewModel has its own IsDiamondCategory based on its Description)
                isDiamond = summaryRow.IsDiamondCategory
                grwt = summaryRow.Grwt
            Else
                ' Check if this is an item row
                Dim itemRow = TryCast(rowItem, SalesRowViewModel)
                If itemRow IsNot Nothing AndAlso vm IsNot Nothing Then
                    ' This is an item row
                    ' (SalesRowViewModel doesn't have IsDiamondCategory; use parent SalesEntryViewModel)
                    isDiamond = vm.IsDiamondCategory
                    grwt = itemRow.Grwt
                ElseIf vm IsNot Nothing Then
                    ' Neither summary nor item row - use parent view model's property as fallback
                    isDiamond = vm.IsDiamondCategory
                End If
            End If

            ' A diamond row with a gross weight of 0 or less falls through to normal navigation
            ' instead of opening the dialog.
            If isDiamond AndAlso grwt > 0 Then
                ' Check if command can execute before opening modal
                If vm IsNot Nothing AndAlso vm.OpenServiceModalCommand.CanExecute(rowItem) Then
                    ' Commit the row before opening the modal
                    grid.CommitEdit(DataGridEditingUnit.Row, True)
                    ' Open ServiceModal instead of moving to next cell
                    Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, Sub()
                                                                                                       ' The row was committed before this call was queued
                                                                                                       ' and is committed again here, immediately before
                                                                                                       ' the command runs.
                                                                                                       grid.CommitEdit(DataGridEditingUnit.Row, True)
                                                                                                       vm.OpenServiceModalCommand.Execute(rowItem)
                                                                                                       FocusRateColumnAfterService(grid, rowItem)
                                                                                                   End Sub)
                    ' No move happens here; FocusRateColumnAfterService places focus on the Rate
                    ' cell instead.
                    Return ' Don't navigate to next cell
                End If
            End If
        End If

        ' Find next editable column using IsCellEditable
        Dim nextColIdx As Integer = grid.Columns.IndexOf(currentCellInfo.Column) + 1
        Dim nextCol As DataGridColumn = Nothing
        ' The scan runs rightward from the column after the current one. Columns to the left in
        ' the same row are not revisited.
        While nextColIdx < grid.Columns.Count
            Dim col = grid.Columns(nextColIdx)
            If IsCellEditable(rowItem, col) Then
                nextCol = col
                Exit While
            End If
            nextColIdx += 1
        End While

        ' If next editable column found in this row, move to it
        If nextCol IsNot Nothing Then
            Dim colIdx = grid.Columns.IndexOf(nextCol)
            ' CurrentCell is set immediately, before the deferred focus runs, so a quick second
            ' key press already navigates from the new cell.
            grid.CurrentCell = New DataGridCellInfo(rowItem, nextCol)
            Dim rowIdx = grid.Items.IndexOf(rowItem)
            FocusAndEditCell(grid, rowIdx, colIdx)
        Else
            ' No more editable cells in this row, validate current row before moving to next
            If ValidateRow(grid, grid.SelectedItem) Then
                ' Validation happens only when leaving the row, so an invalid row keeps the cursor
                ' on its last editable cell.
                Dim nextRowIdx As Integer = grid.Items.IndexOf(grid.SelectedItem) + 1
                If nextRowIdx < grid.Items.Count Then
                    Dim nextRowItem = grid.Items(nextRowIdx)
                    ' Find first editable column in next row using IsCellEditable
                    Dim firstEditableCol As DataGridColumn = Nothing
                    For Each col In grid.Columns
                        If IsCellEditable(nextRowItem, col) Then
                            firstEditableCol = col
                            Exit For
                        End If
                    Next

                    If firstEditableCol IsNot Nothing Then
                        ' SelectedIndex must change with the row, because the next navigation
                        ' reads the row from SelectedItem.
                        grid.SelectedIndex = nextRowIdx
                        Dim colIdx = grid.Columns.IndexOf(firstEditableCol)
                        grid.CurrentCell = New DataGridCellInfo(nextRowItem, firstEditableCol)
                        FocusAndEditCell(grid, nextRowIdx, colIdx)
                    End If
                ElseIf grid.Name = "ItemGrid" Then
                    ' No next row in item grid - create a new row and move to first editable cell
                    Dim vm As SalesEntryViewModel = TryCast(DataContext, SalesEntryViewModel)
                    If vm IsNot Nothing Then
                        ' Commit current row edit before adding new row
                        grid.CommitEdit(DataGridEditingUnit.Row, True)

                        ' Add a new row using the view model command
                        vm.AddRowCommand.Execute(Nothing)

                        ' After adding, the grid will have the new row at index Count - 1
                        Dim newRowIdx As Integer = grid.Items.Count - 1
                        ' The add command is taken to append, so the new row is assumed to be the
                        ' last item.
                        If newRowIdx >= 0 Then
                            Dim newRowItem = grid.Items(newRowIdx)
                            ' Find first editable column in the new row using IsCellEditable
                            Dim firstEditableCol As DataGridColumn = Nothing
                            For Each col In grid.Columns
                                If IsCellEditable(newRowItem, col) Then
                                    firstEditableCol = col
                                    Exit For
                                End If
                            Next

                            If firstEditableCol IsNot Nothing Then
                                grid.SelectedIndex = newRowIdx
                                Dim colIdx = grid.Columns.IndexOf(firstEditableCol)
                                grid.CurrentCell = New DataGridCellInfo(newRowItem, firstEditableCol)
                                FocusAndEditCell(grid, newRowIdx, colIdx)
                            End If
                        End If
                    End If
                ElseIf grid.Name = "SummaryGrid" Then
                    ' Summary grid: the first press after reaching the last column
                    ' stops the cursor (do not move to a newly added row yet).
                    ' Only add a new row and move on the second press.
                    Dim vmSummary As SalesEntryViewModel = TryCast(DataContext, SalesEntryViewModel)
                    If vmSummary IsNot Nothing Then
                        ' When the summary grid cannot be edited, reaching the end of the last row
                        ' does nothing.
                        If vmSummary.CanEditSummaryGrid Then
                            Dim rowIdxCurrent As Integer = grid.Items.IndexOf(grid.SelectedItem)

                            ' At the end of the last summary row, two presses on the same row are
                            ' needed. The first press only records the row index and stays put;
                            ' the second adds a row. For example, the first press on row 2 stores
                            ' 2, and the next press on row 2 adds row 3 and resets the field to
                            ' -1.
                            If _summaryRowStoppedIdx <> rowIdxCurrent Then
                                ' First press after reaching the end - stop cursor on current row
                                _summaryRowStoppedIdx = rowIdxCurrent
                                Return
                            Else
                                ' Second press (same row) - add a new row in summary and move to it
                                _summaryRowStoppedIdx = -1
                                ' Commit current row before adding new row
                                grid.CommitEdit(DataGridEditingUnit.Row, True)
                                ' The new summary row is taken to be the last item in the grid.
                                vmSummary.AddSummaryRow()

                                Dim newRowIdx As Integer = grid.Items.Count - 1
                                If newRowIdx >= 0 Then
                                    Dim newRowItem = grid.Items(newRowIdx)
                                    Dim firstEditableCol As DataGridColumn = Nothing
                                    For Each col In grid.Columns
                                        If IsCellEditable(newRowItem, col) Then
                                            firstEditableCol = col
                                            Exit For
                                        End If
                                    Next

                                    If firstEditableCol IsNot Nothing Then
                                        grid.SelectedIndex = newRowIdx
                                        Dim colIdx = grid.Columns.IndexOf(firstEditableCol)
                                        grid.CurrentCell = New DataGridCellInfo(newRowItem, firstEditableCol)
                                        FocusAndEditCell(grid, newRowIdx, colIdx)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' If validation fails, don't move to next row - stay in current row
        End If
    End Sub

    ' Navigate to previous editable cell in the grid (start from current cell and find previous editable cell (in  order of columns and then previous row if needed))
    Private Sub NavigateToPreviousEditableCell(grid As DataGrid)
        ' Get current cell info
        Dim currentCellInfo = grid.CurrentCell
        If currentCellInfo.Column Is Nothing Then Return ' No current cell, nothing to do

        Dim rowItem As Object = grid.SelectedItem

        ' Find previous editable column using IsCellEditable
        Dim prevColIdx As Integer = grid.Columns.IndexOf(currentCellInfo.Column) - 1
        Dim prevCol As DataGridColumn = Nothing
        While prevColIdx >= 0
            Dim col = grid.Columns(prevColIdx)
            If IsCellEditable(rowItem, col) Then
                prevCol = col
                Exit While
            End If
            prevColIdx -= 1
        End While

        ' If previous editable column found in this row, move to it
        If prevCol IsNot Nothing Then
            Dim colIdx = grid.Columns.IndexOf(prevCol)
            grid.CurrentCell = New DataGridCellInfo(rowItem, prevCol)
            Dim rowIdx = grid.Items.IndexOf(rowItem)
            FocusAndEditCell(grid, rowIdx, colIdx)
        Else
            ' No more editable cells in this row, validate current row before moving to previous
            If ValidateRow(grid, grid.SelectedItem) Then
                ' Row changes are blocked while the current row fails validation; moves within a
                ' row are not.
                Dim prevRowIdx As Integer = grid.Items.IndexOf(grid.SelectedItem) - 1
                If prevRowIdx >= 0 Then
                    Dim prevRowItem = grid.Items(prevRowIdx)
                    ' Find last editable column in previous row using IsCellEditable
                    Dim lastEditableCol As DataGridColumn = Nothing
                    ' The scan runs right to left, so moving back from a row's first editable cell
                    ' lands on the previous row's last editable cell.
                    For i As Integer = grid.Columns.Count - 1 To 0 Step -1
                        Dim col = grid.Columns(i)
                        If IsCellEditable(prevRowItem, col) Then
                            lastEditableCol = col
                            Exit For
                        End If
                    Next

                    If lastEditableCol IsNot Nothing Then
                        grid.SelectedIndex = prevRowIdx
                        Dim colIdx = grid.Columns.IndexOf(lastEditableCol)
                        grid.CurrentCell = New DataGridCellInfo(prevRowItem, lastEditableCol)
                        FocusAndEditCell(grid, prevRowIdx, colIdx)
                    End If
                End If
            End If
            ' If validation fails, don't move to previous row - stay in current row
        End If
    End Sub

    ' Navigate to vertically adjacent cell in the grid (same column in next/previous row)
    Private Sub NavigateToVerticalCell(grid As DataGrid, direction As Integer)
        ' Get current cell info
        Dim currentCellInfo = grid.CurrentCell
        If currentCellInfo.Column Is Nothing Then Return ' No current cell, nothing to do

        ' Validate current row before moving vertically
        If Not ValidateRow(grid, grid.SelectedItem) Then Return

        ' Get current row index and calculate target row index
        Dim targetRowIdx As Integer = grid.Items.IndexOf(grid.SelectedItem) + direction

        ' Check if target row index is valid
        If targetRowIdx < 0 OrElse targetRowIdx >= grid.Items.Count Then Return

        ' Get the target row object and same column at the target row
        grid.SelectedIndex = targetRowIdx
        ' Moves past the first or last row are ignored. The same column is kept even if it is not
        ' editable in the target row; BeginEdit is then cancelled by DataGrid_BeginningEdit and
        ' only the cell gets focus.
        Dim targetRowItem = grid.Items(targetRowIdx)
        Dim targetColumn = currentCellInfo.Column
        Dim colIdx = grid.Columns.IndexOf(targetColumn)

        ' Set current cell to target cell and focus/edit it
        grid.CurrentCell = New DataGridCellInfo(targetRowItem, targetColumn)
        FocusAndEditCell(grid, targetRowIdx, colIdx)
    End Sub

    ' Move focus to the DataGrid when it becomes visible
    ' When switching tabs on the dashboard the row looked focused but input could not start.
    ' So, when the datagrid becomes visible, move focus to the datagrid and start editing the first editable cell in the first row.
    ' This allows the user to immediately start typing without needing to click on the datagrid or the cell.
    Private Sub MoveFocusToDataGrid(grid As DataGrid)
        ' An empty grid is left alone. Focus always starts at row 0, not at whatever row was
        ' selected before.
        If grid Is Nothing OrElse grid.Items.Count = 0 Then Return

        ' Any exception while focusing is ignored, so a focus failure does not break loading or
        ' tab switching.
        Try
            ' Find the first editable column of the first row
            Dim rowItem As Object = grid.Items(0)
            Dim firstEditableColumn As DataGridColumn = Nothing
            For Each col As DataGridColumn In grid.Columns
                If IsCellEditable(rowItem, col) Then
                    firstEditableColumn = col
                    Exit For
                End If
            Next

            ' If we found an editable column, focus the datagrid and set the cell
            If firstEditableColumn IsNot Nothing Then
                grid.Focus()
                grid.SelectedIndex = 0      ' Select the first row
                Dim columnIndex As Integer = grid.Columns.IndexOf(firstEditableColumn)     ' Get the index of the first editable column
                grid.CurrentCell = New DataGridCellInfo(rowItem, firstEditableColumn)       ' Set the row and column to be focused

                ' Then also start editing
                Dispatcher.BeginInvoke(Sub()
                                           ' The conditions are checked again because the grid may
                                           ' have changed before this deferred call runs.
                                           If grid Is Nothing OrElse grid.Items.Count = 0 OrElse columnIndex < 0 OrElse columnIndex >= grid.Columns.Count Then Return
                                           ' First, try to find and focus the cell containing the editable control
                                           Dim cell = GetCell(grid, 0, columnIndex)
                                           If cell IsNot Nothing Then
                                               cell.Focus()
                                               ' Begin edit so the TextBox/ComboBox inside the cell is created
                                               If grid.BeginEdit() Then
                                                   Dispatcher.BeginInvoke(Sub()
                                                                              If cell Is Nothing Then Return
                                                                              ' Try to find and focus the TextBox (for text fields)
                                                                              Dim editBox = FindVisualChild(Of TextBox)(cell)
                                                                              If editBox IsNot Nothing Then
                                                                                  ' Focus the TextBox and select all text so user can type immediately
                                                                                  editBox.Focus()
                                                                                  editBox.SelectAll()
                                                                                  Return
                                                                              End If
                                                                              ' If no TextBox, try ComboBox (for column fields)
                                                                              Dim editCombo = FindVisualChild(Of ComboBox)(cell)
                                                                              If editCombo IsNot Nothing Then
                                                                                  editCombo.Focus()
                                                                              End If
                                                                          End Sub, System.Windows.Threading.DispatcherPriority.Input)
                                               End If
                                           End If
                                       End Sub, System.Windows.Threading.DispatcherPriority.Background)      ' Wait for UI to be ready
            End If
        Catch Ex As Exception
            ' Ignore focus errors
        End Try
    End Sub

#End Region

#Region "DataGrid Editing - Enter or Start Typing"
    ' Helper method to get a DataGridCell by row and column index
    Private Function GetCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer) As DataGridCell
        ' Validate parameters - return Nothing if invalid
        If grid Is Nothing OrElse rowIdx < 0 OrElse rowIdx >= grid.Items.Count OrElse colIdx < 0 OrElse colIdx >= grid.Columns.Count Then
            Return Nothing
        End If

        ' Rows and cells are virtualised, so their containers may not exist yet. Each lookup is
        ' retried once after forcing layout or scrolling. Any exception yields Nothing instead of
        ' reaching the focus code.
        Try
            ' Try to get the DataGridRow container using ContainerFromIndex
            ' This returns the visual container for the row, which may be null if not yet materialized
            Dim rowContainer = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)

            ' If row container doesn't exist, try to materialize it by scrolling into view
            If rowContainer Is Nothing Then
                ' Ensure the grid is updated and materialized
                grid.UpdateLayout()

                ' Try scrolling the row into view to force materialization
                If rowIdx < grid.Items.Count Then
                    ' ScrollIntoView takes the item, not its index.
                    grid.ScrollIntoView(grid.Items(rowIdx))
                Else
                    Return Nothing
                End If

                ' Try getting the container again
                rowContainer = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
            End If

            If rowContainer IsNot Nothing Then
                ' Find the DataGridCellsPresenter within the row - this contains the cells
                Dim cellsPresenter = FindVisualChild(Of System.Windows.Controls.Primitives.DataGridCellsPresenter)(rowContainer)

                ' If cells presenter doesn't exist, try to materialize it
                If cellsPresenter Is Nothing Then
                    ' Update the row layout to ensure cells presenter is created
                    rowContainer.UpdateLayout()
                    ' Try finding the cells presenter again
                    cellsPresenter = FindVisualChild(Of System.Windows.Controls.Primitives.DataGridCellsPresenter)(rowContainer)
                End If

                If cellsPresenter IsNot Nothing Then
                    ' Get the cell at the specified column index from the presenter
                    Dim cell = TryCast(cellsPresenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)

                    ' If cell doesn't exist, try to materialize it
                    If cell Is Nothing Then
                        ' Scroll to the cell to ensure it's materialized
                        If colIdx < grid.Columns.Count Then
                            grid.ScrollIntoView(rowContainer.Item, grid.Columns(colIdx))
                        End If
                        grid.UpdateLayout()
                        ' Try getting the cell again
                        cell = TryCast(cellsPresenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                    End If

                    Return cell
                End If
            End If
        Catch ex As Exception
            ' Return Nothing on exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ' Click on a cell starts editing immediately, even in cells where the control is not visible until edit mode is activated
    ' (e.g. numeric/text cells with TextBox like Ntwt, Tagwt, and selection cells with ComboBox like Category, Design, Brand, etc.)
    ' This eliminates the need for a double-click to begin editing.
    ' The current cell is set and focused on mouse down (Preview), edit mode is started,
    ' and finally the TextBox/ComboBox within the cell is focused.
    Private Sub DataGridCell_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim cell = TryCast(sender, DataGridCell)
        If cell Is Nothing Then Exit Sub

        ' Allow button clicks to work normally - don't handle if clicking on a button
        Dim originalSource = TryCast(e.OriginalSource, DependencyObject)
        ' Clicks on buttons, toggle buttons and check boxes inside a cell are left alone, so their
        ' own click handling runs unchanged.
        If originalSource IsNot Nothing Then
            ' Check if the click originated from a button or toggle button
            If Me.FindVisualParent(Of Button)(originalSource) IsNot Nothing OrElse
               Me.FindVisualParent(Of System.Windows.Controls.Primitives.ToggleButton)(originalSource) IsNot Nothing OrElse
               Me.FindVisualParent(Of CheckBox)(originalSource) IsNot Nothing Then
                ' Don't handle - let button click work normally
                Return
            End If
        End If

        ' Special handling for Oth.Chg cell in diamond category rows
        ' Open ServiceModal when clicking on the cell, even if it's already focused
        If cell.Column IsNot Nothing AndAlso cell.Column.Header IsNot Nothing Then
            Dim colName As String = cell.Column.Header.ToString()
            ' Only the "Oth.Chg" header is caught here. Rows in that column that are not diamond,
            ' or have zero weight, return without starting an edit.
            If colName = "Oth.Chg" Then
                Dim vm = TryCast(Me.DataContext, SalesEntryViewModel)
                Dim rowItem = cell.DataContext
                If vm IsNot Nothing AndAlso rowItem IsNot Nothing Then
                    ' Polymorphic class cast - check if this is a summary row first, then item row
                    Dim isDiamond As Boolean = False
                    Dim grwt As Decimal = 0

                    Dim summaryRow = TryCast(rowItem, SalesSummaryRowViewModel)
                    If summaryRow IsNot Nothing Then
                        ' This is a summary row
                        isDiamond = summaryRow.IsDiamondCategory
                        grwt = summaryRow.Grwt
                    Else
                        Dim itemRow = TryCast(rowItem, SalesRowViewModel)
                        If itemRow IsNot Nothing Then
                            ' This is an item row
                            ' (SalesRowViewModel doesn't have IsDiamondCategory; use parent SalesEntryViewModel)
                            isDiamond = vm.IsDiamondCategory
                            grwt = itemRow.Grwt
                        End If
                    End If

                    If isDiamond AndAlso grwt > 0 Then
                        ' Diamond category with Grwt > 0: open ServiceModal
                        e.Handled = True
                        vm.OpenServiceModalCommand.Execute(rowItem)
                        ' Focus Rate column after ServiceModal handles all calculations
                        Dim grid = Me.FindVisualParent(Of DataGrid)(cell)
                        If grid Is Nothing Then
                            grid = GetActiveVisibleGrid()
                        End If
                        FocusRateColumnAfterService(grid, rowItem)
                        Return
                    End If
                    ' Other Oth.Chg clicks keep the default DataGrid behaviour
                    Return
                End If
            End If
        End If

        ' Only handle if not already editing and cell is not read-only
        If Not cell.IsEditing AndAlso Not cell.IsReadOnly Then
            ' Find the parent DataGrid to make it active grid and handle column selection
            Dim grid = Me.FindVisualParent(Of DataGrid)(cell)
            If grid IsNot Nothing Then
                ' Focus the cell if it's not already focused
                ' This ensures the DataGrid knows which cell is active for editing
                If Not cell.IsFocused Then
                    cell.Focus()
                End If

                ' Handle row and column selection
                Dim row = Me.FindVisualParent(Of DataGridRow)(cell)
                If row IsNot Nothing Then
                    ' SelectedIndex and SelectedItem are set so that keyboard navigation, which
                    ' reads SelectedItem as the current row, continues from the clicked row.
                    Dim rowIndex As Integer = grid.ItemContainerGenerator.IndexFromContainer(row)
                    grid.SelectedIndex = rowIndex
                    grid.SelectedItem = row.Item
                    row.IsSelected = True
                End If
                grid.CurrentCell = New DataGridCellInfo(cell)

                ' Start edit mode immediately to show TextBox/ComboBox on first click
                grid.BeginEdit()

                ' After edit mode starts, focus and select the TextBox/ComboBox within the cell
                Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, Sub()
                                                                                              ' First, try to find and focus the TextBox (for numeric/text fields)
                                                                                              ' Only focus if it's not read-only
                                                                                              Dim editBox = FindVisualChild(Of TextBox)(cell)
                                                                                              If editBox IsNot Nothing AndAlso Not editBox.IsReadOnly Then
                                                                                                  ' Focus the TextBox and select all text so user can type immediately
                                                                                                  editBox.Focus()
                                                                                                  editBox.SelectAll()
                                                                                              Else
                                                                                                  ' If no TextBox or TextBox is read-only, try ComboBox (for column fields)
                                                                                                  Dim editCombo = FindVisualChild(Of ComboBox)(cell)
                                                                                                  If editCombo IsNot Nothing Then
                                                                                                      editCombo.Focus()
                                                                                                      ' Opening the dropdown lets a single click show the
                                                                                                      ' list.
                                                                                                      editCombo.IsDropDownOpen = True      ' Opens dropdown so user can select from list
                                                                                                  End If
                                                                                              End If
                                                                                          End Sub)
            End If
        End If
    End Sub

    ' PreviewMouseLeftButtonDown handler specifically for Oth.Chg TextBlock
    ' Open ServiceModal when clicking on the Oth.Chg cell, even if it's already focused
    Private Sub OthChgCell_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' This handler is attached to the charge TextBlocks: Mchg in the summary grid and Dchg in
        ' the item grid. Preview events tunnel from the root, so
        ' DataGridCell_PreviewMouseLeftButtonDown on the enclosing cell runs first. This handler
        ' runs only if the cell handler left the event unhandled. Marking it handled here keeps
        ' the click from reaching the grid's normal mouse handling.
        Dim element As FrameworkElement = TryCast(sender, FrameworkElement)
        If element Is Nothing Then Return

        Dim rowItem = element.DataContext
        Dim vm = TryCast(Me.DataContext, SalesEntryViewModel)
        If vm IsNot Nothing AndAlso rowItem IsNot Nothing Then
            ' Polymorphic class cast - check if this is a summary row first, then item row
            Dim isDiamond As Boolean = False
            Dim grwt As Decimal = 0

            Dim summaryRow = TryCast(rowItem, SalesSummaryRowViewModel)
            If summaryRow IsNot Nothing Then
                ' This is a summary row
                isDiamond = summaryRow.IsDiamondCategory
                grwt = summaryRow.Grwt
            Else
                Dim itemRow = TryCast(rowItem, SalesRowViewModel)
                If itemRow IsNot Nothing Then
                    ' This is an item row
                    ' (SalesRowViewModel doesn't have IsDiamondCategory; use parent SalesEntryViewModel)
                    isDiamond = vm.IsDiamondCategory
                    grwt = itemRow.Grwt
                End If
            End If

            If isDiamond AndAlso grwt > 0 Then
                ' Diamond category with Grwt > 0: open ServiceModal even if already focused
                e.Handled = True
                vm.OpenServiceModalCommand.Execute(rowItem)
                ' Focus Rate column after ServiceModal handles all calculations
                Dim grid = Me.FindVisualParent(Of DataGrid)(element)
                If grid Is Nothing Then
                    grid = GetActiveVisibleGrid()
                End If
                FocusRateColumnAfterService(grid, rowItem)
            End If
        End If
    End Sub

    ' Focus on the Rate cell in the row after ServiceModal closes and start edit mode
    Private Sub FocusRateColumnAfterService(grid As DataGrid, rowItem As Object)
        ' Either argument may be Nothing. The grid falls back to the active visible grid and the
        ' row to the grid's selected item; if either is still missing, nothing is focused.
        If grid Is Nothing Then
            grid = GetActiveVisibleGrid()
        End If
        If grid Is Nothing Then Exit Sub

        If rowItem Is Nothing Then
            rowItem = grid.SelectedItem
        End If
        If rowItem Is Nothing Then Exit Sub

        ' BeginInvoke to run after ServiceModal closes and calculations complete
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Render, Sub()
                                                                                      ' Render priority runs after data-binding updates
                                                                                      ' that are already queued, so values recalculated by
                                                                                      ' the service command have reached the grid before
                                                                                      ' the Rate cell is opened.
                                                                                      Try
                                                                                          ' Get row index - try from grid first, then use SelectedIndex if rowItem not found
                                                                                          Dim rowIdx As Integer = grid.Items.IndexOf(rowItem)
                                                                                          ' If the row item is no longer in Items, the
                                                                                          ' selected index is used; if there is none, nothing
                                                                                          ' is focused.
                                                                                          If rowIdx < 0 Then
                                                                                              ' If row not found, use SelectedIndex as fallback
                                                                                              rowIdx = grid.SelectedIndex
                                                                                          End If
                                                                                          If rowIdx < 0 Then Return

                                                                                          ' Find Rate column index dynamically
                                                                                          Dim rateColumn As DataGridColumn = Nothing
                                                                                          Dim rateColIdx As Integer = -1
                                                                                          For Each col As DataGridColumn In grid.Columns
                                                                                              If col.Header IsNot Nothing AndAlso col.Header.ToString() = "Rate" Then
                                                                                                  rateColumn = col
                                                                                                  rateColIdx = grid.Columns.IndexOf(col)
                                                                                                  Exit For
                                                                                              End If
                                                                                          Next
                                                                                          ' The Rate column is found by its header text. A
                                                                                          ' grid without a Rate header is left unchanged.
                                                                                          If rateColumn Is Nothing Then Return

                                                                                          ' Set CurrentCell and SelectedItem FIRST, then BeginEdit
                                                                                          grid.SelectedIndex = rowIdx
                                                                                          grid.SelectedItem = rowItem
                                                                                          ' Selection and CurrentCell must point at the Rate
                                                                                          ' cell before BeginEdit, because BeginEdit always
                                                                                          ' edits the current cell.
                                                                                          grid.CurrentCell = New DataGridCellInfo(rowItem, rateColumn)
                                                                                          ' Scroll into view to ensure cell is focusable
                                                                                          grid.ScrollIntoView(rowItem, rateColumn)
                                                                                          grid.UpdateLayout()

                                                                                          ' Focus grid first - give keyboard focus to DataGrid
                                                                                          grid.Focus()

                                                                                          ' Focus cell - use GetCell helper which handles materialization
                                                                                          Dim cell = GetCell(grid, rowIdx, rateColIdx)
                                                                                          If cell IsNot Nothing Then
                                                                                              cell.Focus()
                                                                                          End If

                                                                                          ' START EDIT MODE - same as NavigateToNextEditableCell
                                                                                          grid.BeginEdit()
                                                                                          ' Once edit mode started, focus the input editor so the rate can be typed over directly
                                                                                          Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, Sub()
                                                                                                                                                                        Try
                                                                                                                                                                            ' The edit and the cell lookup are repeated at Input
                                                                                                                                                                            ' priority, after the layout forced above, so that
                                                                                                                                                                            ' the editing TextBox can be found.
                                                                                                                                                                            grid.BeginEdit()
                                                                                                                                                                            Dim rateCell = GetCell(grid, rowIdx, rateColIdx)
                                                                                                                                                                            If rateCell IsNot Nothing Then
                                                                                                                                                                                Dim editBox = FindVisualChild(Of TextBox)(rateCell)
                                                                                                                                                                                If editBox IsNot Nothing Then
                                                                                                                                                                                    editBox.Focus()
                                                                                                                                                                                    editBox.SelectAll()
                                                                                                                                                                                End If
                                                                                                                                                                            End If
                                                                                                                                                                        Catch
                                                                                                                                                                        End Try
                                                                                                                                                                    End Sub)
                                                                                      Catch
                                                                                          ' Ignore err
                                                                                      End Try
                                                                                  End Sub)
    End Sub
#End Region

#Region "DataGrid focus"
    ' Handle focus for TextBox controls
    ' When an editable TextBox gets focus, select all its text
    Private Shared Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim txt = TryCast(sender, TextBox)
        If txt IsNot Nothing Then
            ' Only select all text on GotFocus if this is an editable TextBox
            If Not txt.IsReadOnly Then
                ' Read-only TextBoxes keep normal caret placement, so their text can still be
                ' partly selected.
                txt.SelectAll()
            End If
        End If
    End Sub

    ' Global handler: When clicking on a TextBox (from another control), give it focus
    ' This ensures TextBox gets focus on the single click; GotFocus then selects all text
    Private Shared Sub TextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim txt = TryCast(sender, TextBox)
        If txt IsNot Nothing Then
            ' If the TextBox is not focused and not read-only, give it focus
            If Not txt.IsFocused AndAlso Not txt.IsReadOnly Then
                ' Handle the event to prevent default click behavior and ensure TextBox gets focus
                e.Handled = True
                ' Handling the first click stops the mouse-down from placing the caret and wiping
                ' the selection that GotFocus just made. Once the box is focused, clicks behave
                ' normally.
                txt.Focus()
                ' SelectAll will be handled by the GotFocus handler (TextBox_GotFocus)
            End If
        End If
    End Sub

    ' Find parent of type T
    Private Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
        ' The search starts at the parent, so the child itself is never returned. It walks the
        ' visual tree only, and popup content such as an open dropdown's items has its own tree
        ' root, where the search ends.
        Dim parent As DependencyObject = VisualTreeHelper.GetParent(child)
        If parent Is Nothing Then Return Nothing
        Dim parentT As T = TryCast(parent, T)
        If parentT IsNot Nothing Then Return parentT
        Return FindVisualParent(Of T)(parent)
    End Function

    ' Handle Enter and + keys for controls in the transaction details section
    ' Move focus to the next control; from the bill number or purpose field move into the active grid
    Private Sub TransactionDetails_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter OrElse e.Key = Key.Add OrElse e.Key = Key.OemPlus Then
            ' This method should ONLY work for transaction detail controls
            Dim focusedElement As UIElement = TryCast(Keyboard.FocusedElement, UIElement)
            ' Buttons are skipped so that Enter still activates them.
            If focusedElement IsNot Nothing AndAlso Not TypeOf focusedElement Is Button Then
                ' Check if we're currently editing a ComboBox - if so, let the ComboBox handle the key
                Dim parentCombo As ComboBox = Me.FindVisualParent(Of ComboBox)(focusedElement)
                If parentCombo IsNot Nothing AndAlso parentCombo.IsDropDownOpen Then
                    ' ComboBox dropdown is open - let ComboBox handle the key to select item
                    Return
                End If

                ' Don't handle if focus is already on a ComboBoxItem
                If TypeOf focusedElement Is ComboBoxItem Then
                    ' A focused ComboBoxItem sits in the dropdown's popup, whose visual tree does
                    ' not reach the ComboBox. The open-dropdown check above therefore cannot catch
                    ' it.
                    Return
                End If

                ' Don't handle if this is any control inside a Searchbox (BillNo search)
                ' Searchbox handles its own navigation
                Dim searchBox2 As Searchbox = Me.FindVisualParent(Of Searchbox)(focusedElement)
                If searchBox2 IsNot Nothing Then
                    Return
                End If

                ' From the bill invoice number or purpose field, move focus into the active grid
                Dim current As DependencyObject = focusedElement
                While current IsNot Nothing
                    Dim element As FrameworkElement = TryCast(current, FrameworkElement)
                    If element IsNot Nothing Then
                        ' Bill number and purpose end the header section, so Enter or + there
                        ' moves into the active grid instead of to the next control.
                        If element.Name = "txtBillInvoiceNo" OrElse element.Name = "cboPurpose" Then
                            e.Handled = True
                            ' The key stays handled even when the view is not loaded; in that case
                            ' focus does not move.
                            If Not IsLoaded Then Return
                            FocusVisibleGridAndEdit()
                            Return
                        End If
                    End If
                    current = VisualTreeHelper.GetParent(current)
                End While

                e.Handled = True
                ' Any other header control passes focus on in tab order.
                focusedElement.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
            End If
        End If
    End Sub

    ' Find child of type T
    Private Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing

        ' This is a depth-first search where the first match wins. The first TextBox or ComboBox
        ' in child order is returned, even if a cell holds several.
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
            Dim childAsT As T = TryCast(child, T)
            If childAsT IsNot Nothing Then
                Return childAsT
            End If

            Dim descendant As T = FindVisualChild(Of T)(child)
            If descendant IsNot Nothing Then
                Return descendant
            End If
        Next
        Return Nothing
    End Function

    ' Check if a child element is a descendant of a parent element
    Private Function IsVisualDescendantOf(child As DependencyObject, parent As DependencyObject) As Boolean
        Dim current As DependencyObject = child
        While current IsNot Nothing
            ' This returns True also when child and parent are the same element.
            If current Is parent Then
                Return True
            End If
            current = VisualTreeHelper.GetParent(current)
        End While
        Return False
    End Function

    ''' <summary>
    ''' Decides whether a summary-grid TextBox may be left. Purity and Category always pass. Every
    ''' other column needs a non-blank, parseable, non-negative number with no binding or validation
    ''' error. For example, "" and "-1" fail, while "0" and "1,234.5" pass.
    ''' </summary>
    Private Function IsSummaryTextBoxInvalid(tb As TextBox, column As DataGridColumn) As Boolean
        If tb Is Nothing Then Return False

        If column IsNot Nothing Then
            Dim colName As String = column.Header?.ToString()
            ' The decision is made on header text, so renaming the Purity or Category header
            ' changes which columns are exempt.
            Dim isNumericColumn As Boolean = (colName = "Purity" OrElse colName = "Category")
            If isNumericColumn Then Return False
        End If

        If Validation.GetHasError(tb) Then Return True
        If Validation.GetErrors(tb).Count > 0 Then Return True

        Dim bindingExpr As BindingExpression = tb.GetBindingExpression(TextBox.TextProperty)
        If bindingExpr IsNot Nothing AndAlso bindingExpr.HasError Then Return True

        Dim text As String = tb.Text
        If String.IsNullOrWhiteSpace(text) Then Return True

        Dim num As Decimal
        ' Invariant culture is tried first, and with NumberStyles.Any a comma is read as a
        ' thousands separator, so "1,234.5" gives 1234.5. NumberStyles.Any also accepts
        ' parentheses: "(5)" parses as -5 and is then rejected as negative.
        If Not Decimal.TryParse(text.Trim(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, num) AndAlso
           Not Decimal.TryParse(text.Trim(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture, num) Then
            Return True
        End If
        ' Zero is allowed; only values below zero block leaving the cell.
        If num < 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' While the focused summary TextBox holds an invalid value, clicks elsewhere in the summary
    ''' grid are swallowed and focus goes back to that TextBox. Clicks on buttons and inside the
    ''' TextBox itself still go through.
    ''' </summary>
    Private Sub SummaryGrid_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim focusedTB As TextBox = TryCast(Keyboard.FocusedElement, TextBox)
        If focusedTB Is Nothing Then Return
        Dim grid As DataGrid = Me.FindVisualParent(Of DataGrid)(focusedTB)
        ' Only edits in SummaryGrid are guarded this way; a focused TextBox in any other grid is
        ' ignored.
        If grid IsNot SummaryGrid Then Return
        If Not IsSummaryTextBoxInvalid(focusedTB, grid.CurrentColumn) Then Return

        Dim clickedObj As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        If clickedObj Is Nothing Then Return
        If Me.FindVisualParent(Of Button)(clickedObj) IsNot Nothing Then Return
        If IsVisualDescendantOf(clickedObj, focusedTB) Then Return

        e.Handled = True
        focusedTB.Focus()
        focusedTB.SelectAll()
    End Sub

    ''' <summary>
    ''' -1 means no summary row is waiting for a second press at its end. The field is reset only
    ''' when a row is added.
    ''' </summary>
    Private _summaryRowStoppedIdx As Integer = -1
    Private _isHandlingSummaryCellEditEnding As Boolean = False
    Private Sub SummaryGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        ' Only commits are checked. Escape (a cancel) always leaves the cell, even with an invalid
        ' value in it.
        If _isHandlingSummaryCellEditEnding OrElse e.EditAction <> DataGridEditAction.Commit Then Return
        Dim tb As TextBox = TryCast(e.EditingElement, TextBox)
        If tb Is Nothing Then tb = FindVisualChild(Of TextBox)(e.EditingElement)
        If tb Is Nothing Then Return
        Dim bexp As BindingExpression = tb.GetBindingExpression(TextBox.TextProperty)
        If bexp IsNot Nothing Then
            Try
                ' The typed text is pushed to the source first, so that binding and validation
                ' errors reflect what the box holds now. A failing conversion is swallowed here
                ' and is caught by the checks below.
                bexp.UpdateSource()
            Catch
            End Try
        End If
        If Not IsSummaryTextBoxInvalid(tb, e.Column) Then Return

        ' Cancelling a commit keeps the cell in edit mode. CommitEdit then returns False, the key
        ' handler does not navigate, and the user stays on the invalid value.
        e.Cancel = True
        _isHandlingSummaryCellEditEnding = True
        Try
            ' Refocusing is deferred to Input priority so it runs after the DataGrid has finished
            ' its own focus changes for the ending edit.
            Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, Sub()
                                                                                          Try
                                                                                              ' The event args are captured by this deferred call,
                                                                                              ' and the row, its item or the column may be gone by
                                                                                              ' the time it runs.
                                                                                              If SummaryGrid IsNot Nothing AndAlso e.Row IsNot Nothing AndAlso e.Row.Item IsNot Nothing AndAlso e.Column IsNot Nothing Then
                                                                                                  SummaryGrid.CurrentCell = New DataGridCellInfo(e.Row.Item, e.Column)
                                                                                              End If
                                                                                              tb.Focus()
                                                                                              tb.SelectAll()
                                                                                          Catch
                                                                                          End Try
                                                                                      End Sub)
        Finally
            _isHandlingSummaryCellEditEnding = False
        End Try
    End Sub

    Private Sub ItemGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
    End Sub

    Private Sub DataGrid_BeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs)
        ' Every BeginEdit path (keyboard, click or code) passes through here, which makes
        ' IsCellEditable the single gate. A cancelled edit makes BeginEdit return False, and
        ' callers then only focus the cell.
        If Not IsCellEditable(e.Row.Item, e.Column) Then
            e.Cancel = True
        End If
    End Sub

    Private Sub DataGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        ' Handle ComboBox editing - open dropdown when entering edit mode
        Dim combo = TryCast(e.EditingElement, ComboBox)
        If combo IsNot Nothing Then
            ' The dropdown opens as soon as editing starts. The Enter handler is added so that
            ' Enter commits and navigates instead of being consumed by the ComboBox.
            combo.IsDropDownOpen = True
            ' Add preview keydown handler for ComboBoxes to intercept Enter before ComboBox processes it
            AddHandler combo.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
            Return
        End If

        ' If not a ComboBox directly, try to find it within the editing element
        combo = FindVisualChild(Of ComboBox)(e.EditingElement)
        If combo IsNot Nothing Then
            combo.IsDropDownOpen = True
            ' Add preview keydown handler for ComboBoxes to intercept Enter before ComboBox processes it
            AddHandler combo.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
            Return
        End If

        ' Handle TextBox editing - select all text
        Dim editBox = TryCast(e.EditingElement, TextBox)
        If editBox Is Nothing Then
            editBox = FindVisualChild(Of TextBox)(e.EditingElement)
        End If
        If editBox IsNot Nothing Then
            ' Defer text selection until after edit mode is fully initialized
            Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, Sub()
                                                                                          ' Selection is deferred because the editing TextBox
                                                                                          ' can still change its caret after this event.
                                                                                          editBox.SelectAll()
                                                                                      End Sub)
        End If
    End Sub

    Private Sub ComboBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Intercept Enter key in ComboBoxes during DataGrid editing
        If e.Key = Key.Enter Then
            Dim combo = TryCast(sender, ComboBox)
            If combo IsNot Nothing Then
                ' Find the DataGrid this ComboBox belongs to
                ' When Enter is pressed: commit edit and move to next cell
                Dim grid = Me.FindVisualParent(Of DataGrid)(combo)
                If grid IsNot Nothing Then
                    ' Enter is taken over only inside a DataGrid; a ComboBox anywhere else keeps
                    ' its default Enter handling.
                    e.Handled = True

                    ' Explicitly update the ComboBox value before committing the edit
                    Dim textBindingExpr As BindingExpression = combo.GetBindingExpression(ComboBox.TextProperty)
                    ' Each binding that exists is pushed before the commit. Enter therefore keeps
                    ' the chosen value whether the column binds Text, SelectedItem or
                    ' SelectedValue.
                    If textBindingExpr IsNot Nothing Then
                        textBindingExpr.UpdateSource()
                    End If

                    Dim selectedItemBindingExpr As BindingExpression = combo.GetBindingExpression(System.Windows.Controls.Primitives.Selector.SelectedItemProperty)
                    If selectedItemBindingExpr IsNot Nothing Then
                        selectedItemBindingExpr.UpdateSource()
                    End If

                    Dim selectedValueBindingExpr As BindingExpression = combo.GetBindingExpression(System.Windows.Controls.Primitives.Selector.SelectedValueProperty)
                    If selectedValueBindingExpr IsNot Nothing Then
                        selectedValueBindingExpr.UpdateSource()
                    End If

                    ' Close the dropdown
                    combo.IsDropDownOpen = False

                    ' Commit the edit before navigation to ensure values are saved
                    grid.CommitEdit(DataGridEditingUnit.Cell, True)

                    ' Move to next cell from here
                    NavigateToNextEditableCell(grid)
                End If
            End If
        End If
    End Sub
#End Region


#Region "DataGrid column width sync and round off"

    ' Sync Summary Totals Grid column widths with Summary DataGrid when layout changes
    ' This keeps total row columns aligned with body columns when columns are hidden
    Private Sub SummaryGrid_LayoutUpdated(sender As Object, e As EventArgs)
        SyncSummaryTotalsColumnWidths()
    End Sub

    ' Method to sync column widths between Summary DataGrid and Totals Grid
    Private Sub SyncSummaryTotalsColumnWidths()
        If SummaryGrid Is Nothing OrElse SummaryTotalsGrid Is Nothing Then Exit Sub

        ' Both totals grid and datagrid columns share the same indices
        ' Only sync up to the minimum number of columns that exist in both
        Dim maxIndex As Integer = Math.Min(SummaryGrid.Columns.Count, SummaryTotalsGrid.ColumnDefinitions.Count) - 1

        ' Totals columns are matched to grid columns by index, so the column order in both XAML
        ' lists must stay the same. If either side is empty, the bound is -1 and the loop does not
        ' run.
        For idx As Integer = 0 To maxIndex
            Dim gridColumn As DataGridColumn = SummaryGrid.Columns(idx)
            Dim columnDef As ColumnDefinition = SummaryTotalsGrid.ColumnDefinitions(idx)

            ' Use the actual rendered width, but ensure hidden columns don't affect width
            Dim dataGridWidth As Double = 0
            ' A hidden column counts as zero width so that its totals cell collapses too. The
            ' ActualWidth of a collapsed column is never used.
            If gridColumn.Visibility = Visibility.Visible Then
                dataGridWidth = gridColumn.ActualWidth
            End If
            ' For a star length, Width.Value is the star factor. The XAML placeholder "12*"
            ' therefore reads as 12, and the first pass replaces it with the pixel width (e.g.
            ' 150). From then on the totals column has an absolute width.
            Dim currentWidth As Double = columnDef.Width.Value
            ' This runs from LayoutUpdated, and assigning a width starts another layout pass. The
            ' 0.5 px tolerance ends that cycle once the widths match. For example, 120.2 against
            ' 120.5 is left alone.
            If (Math.Abs(currentWidth - dataGridWidth) <= 0.5) Then
                ' Within the tolerance, a visible column is skipped. A hidden column (target 0)
                ' that still has a leftover width such as 0.3 is forced to exactly 0.
                If dataGridWidth <> 0 OrElse currentWidth = 0 Then
                    Continue For
                End If
            End If
            columnDef.Width = New GridLength(dataGridWidth)
        Next
    End Sub

    ' Sync Item Summary Totals Grid column widths with Item Summary DataGrid when layout changes
    ' This keeps total row columns aligned with body columns when Diamond column is collapsed (e.g. SILVER)
    Private Sub ItemSummaryGrid_LayoutUpdated(sender As Object, e As EventArgs)
        SyncItemSummaryTotalsColumnWidths()
    End Sub

    ' Method to sync column widths between Item Summary DataGrid and Item Summary Totals Grid
    Private Sub SyncItemSummaryTotalsColumnWidths()
        If ItemSummaryGrid Is Nothing OrElse ItemSummaryTotalsGrid Is Nothing Then Exit Sub

        Dim maxIndex As Integer = Math.Min(ItemSummaryGrid.Columns.Count, ItemSummaryTotalsGrid.ColumnDefinitions.Count) - 1

        For idx As Integer = 0 To maxIndex
            Dim gridColumn As DataGridColumn = ItemSummaryGrid.Columns(idx)
            Dim columnDef As ColumnDefinition = ItemSummaryTotalsGrid.ColumnDefinitions(idx)

            Dim dataGridWidth As Double = 0
            If gridColumn.Visibility = Visibility.Visible Then
                dataGridWidth = gridColumn.ActualWidth
            End If
            Dim currentWidth As Double = columnDef.Width.Value
            ' This uses the same tolerance rule as SyncSummaryTotalsColumnWidths: skip widths
            ' within 0.5 px, but still force hidden columns to exactly 0.
            If (Math.Abs(currentWidth - dataGridWidth) <= 0.5) Then
                If dataGridWidth <> 0 OrElse currentWidth = 0 Then
                    Continue For
                End If
            End If
            columnDef.Width = New GridLength(dataGridWidth)
        Next
    End Sub

    ' Manual roundoff
    ' The textbox highlights its contents on focus, pushes typed values to the view model on each keystroke,
    ' and commits the final roundoff value on lost focus or Enter.

    ' Handle focus for txtRoundOff - select all text when focused to allow easy manual roundoff editing
    Private Sub txtRoundOff_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim txtBox = TryCast(sender, TextBox)
        If txtBox IsNot Nothing Then
            txtBox.SelectAll()
        End If
    End Sub

    ' On PreviewMouseLeftButtonDown, if the textbox isn't focused, focus it on mouse down
    ' and let the GotFocus handler select all text so the previous roundoff value is highlighted.
    Private Sub txtRoundOff_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim txtBox = TryCast(sender, TextBox)
        ' Only the first click is taken over; once the box is focused, clicks place the caret
        ' normally.
        If txtBox IsNot Nothing Then
            ' Only handle mouse down if the textbox doesn't have keyboard focus
            ' This prevents interference with mouse text selection when already focused
            If Not txtBox.IsKeyboardFocusWithin Then
                ' The GotFocus handler (txtRoundOff_GotFocus) will SelectAll() automatically
                txtBox.Focus()
                ' Handle the event to prevent default click behavior that might interfere with selection
                e.Handled = True
            End If
            ' If already focused, let default mouse behavior handle text selection/cursor placement
        End If
    End Sub

    ' Handle real-time updates as user types in txtRoundOff
    ' On every keystroke, reads the current text value and updates the ViewModel with the new roundoff amount
    Private Sub txtRoundOff_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim txtBox = TryCast(sender, TextBox)
        If txtBox IsNot Nothing Then
            ' Only update if textbox has keyboard focus - update view model on every keystroke
            If txtBox.IsKeyboardFocusWithin Then
                ' This runs only while the box has focus, so text set by the OneWay binding while
                ' unfocused is not fed back to the view model.
                Dim currentText As String = txtBox.Text.Trim()
                ' Get the ViewModel to update properties directly
                Dim viewModel As SalesEntryViewModel = TryCast(Me.DataContext, SalesEntryViewModel)
                If viewModel IsNot Nothing Then
                    ' Handle empty, "-", or "+" case to reset to 0
                    If String.IsNullOrWhiteSpace(currentText) OrElse currentText = "-" OrElse currentText = "+" Then
                        ' Partial input while typing a sign counts as 0: "", "-" and "+" all reset
                        ' the round off.
                        viewModel.SetManualRoundOff(0)
                    Else
                        ' Try to parse the text input
                        Dim roundOffValue As Decimal
                        ' Parsing uses the current culture. Text that does not parse, e.g. "12x",
                        ' leaves the last accepted value in place, while "-0.45" sets -0.45.
                        If Decimal.TryParse(currentText, roundOffValue) Then
                            viewModel.SetManualRoundOff(roundOffValue)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ' Handle lost focus for txtRoundOff to process the final roundoff value after typing is done.
    Private Sub txtRoundOff_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim txtBox = TryCast(sender, TextBox)
        If txtBox IsNot Nothing Then
            ' Get the ViewModel
            Dim viewModel As SalesEntryViewModel = TryCast(Me.DataContext, SalesEntryViewModel)
            If viewModel IsNot Nothing Then
                ' Notify totals to update
                viewModel.NotifyRoundOffChanged()
            End If
            ' Update source and target bindings on LostFocus to ensure changes are picked up
            Dim bindingExpr As BindingExpression = txtBox.GetBindingExpression(TextBox.TextProperty)
            If bindingExpr IsNot Nothing Then
                ' UpdateTarget rewrites the box from RoundOff through the converter, so
                ' leftover partial input such as "-" is replaced by the formatted value.
                bindingExpr.UpdateSource()
                bindingExpr.UpdateTarget()
            End If
        End If
    End Sub

    ' Handle Enter key for txtRoundOff to commit the final roundoff value
    Private Sub txtRoundOff_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Intercept Enter key in txtRoundOff instead of bubbling up to parent Grid
        If e.Key = Key.Enter Then
            Dim txtBox = TryCast(sender, TextBox)
            If txtBox IsNot Nothing Then
                ' Commit the roundoff value and refresh the binding
                Dim viewModel As SalesEntryViewModel = TryCast(Me.DataContext, SalesEntryViewModel)
                If viewModel IsNot Nothing Then
                    viewModel.NotifyRoundOffChanged()
                End If
                Dim bindingExpr As BindingExpression = txtBox.GetBindingExpression(TextBox.TextProperty)
                If bindingExpr IsNot Nothing Then
                    bindingExpr.UpdateSource()
                    ' Focus is still inside the box here, so the text written by UpdateTarget
                    ' raises TextChanged and is parsed into the view model again.
                    bindingExpr.UpdateTarget()
                End If
                ' The text is reselected so the next value can be typed over it.
                txtBox.SelectAll()
            End If
            ' Mark event as handled to prevent bubbling to parent Grid
            e.Handled = True
        End If
    End Sub

#End Region

End Class

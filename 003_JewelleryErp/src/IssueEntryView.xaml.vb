' Drives keyboard and mouse editing for several DataGrids and header fields whose DataContext is
' an IssueEntryViewModel. Grid key handlers commit the current edit, then the navigation methods
' choose the next cell with IsCellEditable and check a row with ValidateRow before leaving it.
' They then defer through the Dispatcher until the cell's visuals exist, start the edit and focus
' its TextBox or ComboBox. Diamond and alloy columns are shown or collapsed from view-model flags,
' and the footer totals grids copy the main grids' column widths. Grids and columns are told apart
' by their Name and Header strings, so renaming them changes behaviour here.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class IssueEntryView
    Inherits UserControl

    ''' <summary>
    ''' Shared across all instances, so the application-wide TextBox class handlers are registered
    ''' by the first view created and never again. Registering twice would run each handler twice
    ''' per event.
    ''' </summary>
    Private Shared _textBoxClassHandlersRegistered As Boolean = False

    Public Sub New()
        Try
            Me.InitializeComponent()
            ' Class handlers apply to every TextBox in the application, not only those inside this
            ' view, and are registered once for the whole application.
            If Not _textBoxClassHandlersRegistered Then
                EventManager.RegisterClassHandler(GetType(TextBox), UIElement.GotFocusEvent, New RoutedEventHandler(AddressOf TextBox_GotFocus))
                EventManager.RegisterClassHandler(GetType(TextBox), UIElement.PreviewMouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf TextBox_PreviewMouseLeftButtonDown))
                _textBoxClassHandlersRegistered = True
            End If
        Catch ex As System.Exception
            ' A failure while building the view is shown with its message and stack trace, and an
            ' inner exception gets a second box. Throw then rethrows the original, so the code
            ' creating the view still sees the failure.
            MessageBox.Show("Exception: " & ex.Message & vbCrLf & "Stack Trace: " & ex.StackTrace, "Error inside IssueEntryView New", MessageBoxButton.OK, MessageBoxImage.Error)
            If ex.InnerException IsNot Nothing Then
                MessageBox.Show("Inner Exception: " & ex.InnerException.Message & vbCrLf & "Inner Stack Trace: " & ex.InnerException.StackTrace, "Inner Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            Throw
        End Try
    End Sub

    Private Sub IssueEntryView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If SummaryGrid IsNot Nothing Then
            ' The handler is removed before it is added, so a view that is unloaded and loaded
            ' again keeps exactly one subscription.
            RemoveHandler SummaryGrid.LayoutUpdated, AddressOf SummaryGrid_LayoutUpdated
            AddHandler SummaryGrid.LayoutUpdated, AddressOf SummaryGrid_LayoutUpdated
        End If
        UpdateColumnVisibility()
        ' Deferred to Input priority so the grid's rows have been generated before
        ' MoveFocusToDataGrid looks for cell containers.
        Me.Dispatcher.BeginInvoke(New Action(Sub() FocusVisibleGridAndEdit()), DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' Moves the PropertyChanged subscription from the old view model to the new one, so a replaced
    ''' view model stops driving this view's columns. A DataContext that is not an
    ''' IssueEntryViewModel leaves the view unsubscribed.
    ''' </summary>
    Private Sub IssueEntryView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim oldVm = TryCast(e.OldValue, IssueEntryViewModel)
        If oldVm IsNot Nothing Then
            RemoveHandler oldVm.PropertyChanged, AddressOf OnViewModelPropertyChanged
        End If
        Dim newVm = TryCast(e.NewValue, IssueEntryViewModel)
        If newVm IsNot Nothing Then
            AddHandler newVm.PropertyChanged, AddressOf OnViewModelPropertyChanged
            UpdateColumnVisibility()
        End If
    End Sub

    Private Sub OnViewModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only these three property names re-run the column update; BillCategory also triggers a
        ' re-read of both flags.
        If e.PropertyName = "IsDiamondCategory" OrElse e.PropertyName = "IsAlloyVisible" OrElse e.PropertyName = "BillCategory" Then
            UpdateColumnVisibility()
        End If
    End Sub

    ''' <summary>
    ''' Applies IsDiamondCategory to every Dct, Dno and Dchg column across the item, summary and
    ''' totals grids, and IsAlloyVisible to the Adwt columns. Each named element is null-checked, so
    ''' a missing one is skipped instead of throwing.
    ''' </summary>
    Public Sub UpdateColumnVisibility()
        Dim vm = TryCast(Me.DataContext, IssueEntryViewModel)
        If vm Is Nothing Then Return

        Dim diaVis = If(vm.IsDiamondCategory, Visibility.Visible, Visibility.Collapsed)
        Dim alloyVis = If(vm.IsAlloyVisible, Visibility.Visible, Visibility.Collapsed)

        If colItemDct IsNot Nothing Then colItemDct.Visibility = diaVis
        If colItemDno IsNot Nothing Then colItemDno.Visibility = diaVis
        If colItemDchg IsNot Nothing Then colItemDchg.Visibility = diaVis
        If colSummDno IsNot Nothing Then colSummDno.Visibility = diaVis
        If colSummDct IsNot Nothing Then colSummDct.Visibility = diaVis
        If colSummDchg IsNot Nothing Then colSummDchg.Visibility = diaVis
        If colTotalDno IsNot Nothing Then colTotalDno.Visibility = diaVis
        If colTotalDct IsNot Nothing Then colTotalDct.Visibility = diaVis
        If colTotalDchg IsNot Nothing Then colTotalDchg.Visibility = diaVis
        If colSummaryItemDct IsNot Nothing Then colSummaryItemDct.Visibility = diaVis
        If colTotalSummaryItemDct IsNot Nothing Then colTotalSummaryItemDct.Visibility = diaVis
        ' A ColumnDefinition has no Visibility, so hiding it means width 0. When shown it copies
        ' the measured width of the matching Dct column, but before that column is measured its
        ' ActualWidth is 0, so a star width is used instead. Example: ActualWidth 72 gives a fixed
        ' 72-pixel column, and ActualWidth 0 gives 1*.
        If colDefSummaryItemDct IsNot Nothing Then
            If diaVis = Visibility.Visible Then
                If colSummaryItemDct IsNot Nothing AndAlso colSummaryItemDct.ActualWidth > 0 Then
                    colDefSummaryItemDct.Width = New GridLength(colSummaryItemDct.ActualWidth)
                Else
                    colDefSummaryItemDct.Width = New GridLength(1, GridUnitType.Star)
                End If
            Else
                colDefSummaryItemDct.Width = New GridLength(0)
            End If
        End If

        If colItemAdwt IsNot Nothing Then colItemAdwt.Visibility = alloyVis
        If colSummAdwt IsNot Nothing Then colSummAdwt.Visibility = alloyVis
        If colTotalAdwt IsNot Nothing Then colTotalAdwt.Visibility = alloyVis

        ' Collapsing or showing columns shifts widths, so both totals footers are re-aligned
        ' straight away instead of waiting for the next layout pass.
        SyncSummaryTotalsColumnWidths()
        SyncItemSummaryTotalsColumnWidths()
    End Sub

    ''' <summary>
    ''' Each time the view becomes visible again, focus returns to the active grid after pending
    ''' input and layout work.
    ''' </summary>
    Private Sub IssueEntryView_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If CBool(e.NewValue) Then
            Me.Dispatcher.BeginInvoke(New Action(Sub() FocusVisibleGridAndEdit()), DispatcherPriority.Input)
        End If
    End Sub

    ''' <summary>
    ''' SelectionChanged bubbles up from nested selectors such as ComboBoxes inside grid cells. Only
    ''' a change whose Source is tcMain itself, a tab switch, moves focus into the grid on the newly
    ''' selected tab.
    ''' </summary>
    Private Sub TabControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If tcMain IsNot Nothing AndAlso e.Source Is tcMain Then
            Me.Dispatcher.BeginInvoke(New Action(Sub() FocusVisibleGridAndEdit()), DispatcherPriority.Input)
        End If
    End Sub

    ''' <summary>
    ''' Tab index 1 means SummaryGrid and 0 means ItemGrid. With another tab selected, without
    ''' tcMain, or with the chosen grid missing, the first of the two grids that is currently
    ''' visible is used, and Nothing when neither is.
    ''' </summary>
    Public Function GetActiveVisibleGrid() As DataGrid
        If tcMain IsNot Nothing Then
            If tcMain.SelectedIndex = 1 AndAlso SummaryGrid IsNot Nothing Then Return SummaryGrid
            If tcMain.SelectedIndex = 0 AndAlso ItemGrid IsNot Nothing Then Return ItemGrid
        End If
        If SummaryGrid IsNot Nothing AndAlso SummaryGrid.IsVisible Then Return SummaryGrid
        If ItemGrid IsNot Nothing AndAlso ItemGrid.IsVisible Then Return ItemGrid
        Return Nothing
    End Function

    Public Sub FocusVisibleGridAndEdit()
        Dim activeGrid = GetActiveVisibleGrid()
        If activeGrid IsNot Nothing Then
            MoveFocusToDataGrid(activeGrid)
        End If
    End Sub

    ''' <summary>
    ''' Only IssueRowViewModel and IssueSummaryRowViewModel rows are checked. The validation message
    ''' is discarded here, so a failing row simply stops navigation, and any other row type,
    ''' including Nothing, passes.
    ''' </summary>
    Private Function ValidateRow(grid As DataGrid, rowItem As Object) As Boolean
        Dim rowData = TryCast(rowItem, IssueRowViewModel)
        If rowData IsNot Nothing Then
            Dim vMsg As String = ""
            If Not rowData.IsValidRow(vMsg) Then
                Return False
            End If
        End If
        
        Dim summaryRowData = TryCast(rowItem, IssueSummaryRowViewModel)
        If summaryRowData IsNot Nothing Then
            Dim vMsg As String = ""
            If Not summaryRowData.IsValidRow(vMsg) Then
                Return False
            End If
        End If
        
        Return True
    End Function

    ''' <summary>
    ''' Each branch commits the cell before acting, so the edited value reaches the row object
    ''' before validation, removal or navigation reads it.
    ''' </summary>
    Private Sub ItemGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim grid = TryCast(sender, DataGrid)
        If grid Is Nothing Then Return

        ' Matches Key.Add or the key whose numeric Key value is 141. On ItemGrid, focus jumps out
        ' of the grid to txtModeOfTransport; in other grids the cell is only committed and the key
        ' is swallowed.
        If e.Key = Key.Add OrElse CType(e.Key, Integer) = 141 Then
            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            e.Handled = True
            If grid.Name = "ItemGrid" Then
                If txtModeOfTransport IsNot Nothing Then txtModeOfTransport.Focus()
            End If
        ElseIf e.Key = Key.Delete Then
            ' --- Delete key: remove the current row ---
            Dim focusedTextBox = TryCast(TryCast(Keyboard.FocusedElement, UIElement), TextBox)
            ' An editable TextBox with no selection and the caret before the end keeps Delete for
            ' deleting a character. Example: in "12.5" with the caret at 2, the character is
            ' deleted. With the caret at 4 (the end), or with text selected, the whole row is
            ' removed instead.
            If focusedTextBox IsNot Nothing AndAlso Not focusedTextBox.IsReadOnly Then
                If focusedTextBox.SelectedText.Length = 0 AndAlso focusedTextBox.CaretIndex < focusedTextBox.Text.Length Then
                    ' Inside text - let Delete do its normal job
                    Return
                End If
            End If

            e.Handled = True
            ' Cell then row are committed so the row leaves edit mode first, because the grid's
            ' collection view rejects removing an item that is still in an edit transaction.
            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            grid.CommitEdit(DataGridEditingUnit.Row, True)

            Dim vm = TryCast(Me.DataContext, IssueEntryViewModel)
            If vm IsNot Nothing Then
                ' Which command runs depends on the grid's Name, and a grid with any other name
                ' removes nothing. Both commands are executed with no parameter, so the view model
                ' decides which row goes.
                If grid.Name = "ItemGrid" AndAlso vm.RemoveRowCommand.CanExecute(Nothing) Then
                    vm.RemoveRowCommand.Execute(Nothing)
                ElseIf grid.Name = "ServiceGrid" AndAlso vm.RemoveServiceRowCommand.CanExecute(Nothing) Then
                    vm.RemoveServiceRowCommand.Execute(Nothing)
                End If
            End If
        ElseIf e.Key = Key.Enter Then
            ' Enter never lets the DataGrid move straight down. It commits and moves right,
            ' wrapping to the next row or adding one at the end.
            e.Handled = True
            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            NavigateToNextEditableCell(grid)
        ElseIf e.Key = Key.Up OrElse e.Key = Key.Down OrElse e.Key = Key.Left OrElse e.Key = Key.Right Then
            Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing Then
                ' While a ComboBox dropdown is open, the arrows are left to it for choosing an
                ' item.
                Dim combo = FindVisualParent(Of ComboBox)(focusedElement)
                If combo IsNot Nothing AndAlso combo.IsDropDownOpen Then Return
                
                Dim txtBox = TryCast(focusedElement, TextBox)
                If txtBox IsNot Nothing Then
                    ' Left and Right only leave a TextBox when the caret is already at the start
                    ' or end, so they still move the caret inside text. Up and Down always leave
                    ' it.
                    If (e.Key = Key.Left AndAlso txtBox.CaretIndex > 0) OrElse
                       (e.Key = Key.Right AndAlso txtBox.CaretIndex < txtBox.Text.Length) Then
                        Return
                    End If
                End If
            End If
            e.Handled = True
            grid.CommitEdit(DataGridEditingUnit.Cell, True)
            Select Case e.Key
                Case Key.Left : NavigateToPreviousEditableCell(grid)
                Case Key.Right : NavigateToNextEditableCell(grid)
                Case Key.Up : NavigateToVerticalCell(grid, -1)
                Case Key.Down : NavigateToVerticalCell(grid, 1)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Two deferred steps. At Background priority, after pending layout has generated the row, the
    ''' cell is found, focused and put into edit. Then at Input priority, once BeginEdit has swapped
    ''' in the editing template, its TextBox is focused with all text selected so typing replaces
    ''' the value, or else its ComboBox is focused. If BeginEdit returns False, for example because
    ''' DataGrid_BeginningEdit cancelled it, the cell only receives focus.
    ''' </summary>
    Private Sub FocusAndEditCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer)
        Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                 Dim cell = GetCell(grid, rowIdx, colIdx)
                                                 If cell IsNot Nothing Then
                                                     cell.Focus()
                                                     If grid.BeginEdit() Then
                                                         Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                                 Dim txtBox = FindVisualChild(Of TextBox)(cell)
                                                                                                 If txtBox IsNot Nothing Then
                                                                                                     txtBox.Focus()
                                                                                                     txtBox.SelectAll()
                                                                                                 Else
                                                                                                     Dim cmbx = FindVisualChild(Of ComboBox)(cell)
                                                                                                     If cmbx IsNot Nothing Then cmbx.Focus()
                                                                                                 End If
                                                                                             End Sub), DispatcherPriority.Input)
                                                     End If
                                                 End If
                                             End Sub), DispatcherPriority.Background)
    End Sub
    
    ''' <summary>
    ''' Shared rule for keyboard navigation and DataGrid_BeginningEdit, keyed on the column's Header
    ''' text, and read-only or non-visible columns are never editable. For item rows a fixed set of
    ''' headers is blocked, Ntwt follows IsNtwtEditable, and a barcoded row allows only Barcode.
    ''' Because the Ntwt check comes first, a barcoded row's Ntwt still follows IsNtwtEditable.
    ''' Summary rows block Category and Total Value, and any other item, such as a new-item
    ''' placeholder, is editable.
    ''' </summary>
    Private Function IsCellEditable(rowItem As Object, column As DataGridColumn) As Boolean
        If column Is Nothing OrElse column.IsReadOnly OrElse column.Visibility <> Visibility.Visible Then
            Return False
        End If

        Dim row = TryCast(rowItem, IssueRowViewModel)
        If row IsNot Nothing Then
            Dim colHeader As String = If(column.Header IsNot Nothing, column.Header.ToString(), "")
            If colHeader = "Sl" OrElse colHeader = "HUID" OrElse colHeader = "Unit" OrElse colHeader = "Dct" OrElse colHeader = "Dno" OrElse colHeader = "Addwt" OrElse colHeader = "Tagwt" OrElse colHeader = "PurCost" OrElse colHeader = "Total Value" Then Return False
            If colHeader = "Ntwt" Then Return row.IsNtwtEditable
            If row.HasBarcode Then Return colHeader = "Barcode"
        End If
        
        Dim summaryRow = TryCast(rowItem, IssueSummaryRowViewModel)
        If summaryRow IsNot Nothing Then
            Dim colHeader As String = If(column.Header IsNot Nothing, column.Header.ToString(), "")
            If colHeader = "Category" OrElse colHeader = "Total Value" Then Return False
            If colHeader = "Ntwt" Then Return summaryRow.IsNtwtEditable
        End If
        
        Return True
    End Function
    
    ''' <summary>
    ''' Moves right from the current cell. Example: from column 2, with column 3 read-only, 4
    ''' collapsed and 5 editable, it lands on column 5. With nothing editable to the right, the row
    ''' must pass ValidateRow before focus goes to the first editable column of the next row. The
    ''' current row is read from SelectedItem, so this relies on SelectedItem being the row holding
    ''' CurrentCell; the methods here set both together.
    ''' </summary>
    Private Sub NavigateToNextEditableCell(grid As DataGrid)
        Dim currentCellInfo = grid.CurrentCell
        If currentCellInfo.Column Is Nothing Then Return

        Dim currentRowItem = grid.SelectedItem
        Dim currentColIndex = grid.Columns.IndexOf(currentCellInfo.Column)
        
        Dim nextEditableColumn As DataGridColumn = Nothing
        For i As Integer = currentColIndex + 1 To grid.Columns.Count - 1
            Dim nextColumn = grid.Columns(i)
            If IsCellEditable(currentRowItem, nextColumn) Then
                nextEditableColumn = nextColumn
                Exit For
            End If
        Next
        
        If nextEditableColumn IsNot Nothing Then
            Dim newColIndex = grid.Columns.IndexOf(nextEditableColumn)
            grid.CurrentCell = New DataGridCellInfo(currentRowItem, nextEditableColumn)
            Dim rowIdx = grid.Items.IndexOf(currentRowItem)
            FocusAndEditCell(grid, rowIdx, newColIndex)
        Else
            If Not ValidateRow(grid, grid.SelectedItem) Then
                Return
            End If
            
            Dim nextRowIndex = grid.Items.IndexOf(grid.SelectedItem) + 1
            If nextRowIndex < grid.Items.Count Then
                Dim nextRowItem = grid.Items(nextRowIndex)
                Dim firstEditableColumn As DataGridColumn = Nothing
                For Each col As DataGridColumn In grid.Columns
                    If IsCellEditable(nextRowItem, col) Then
                        firstEditableColumn = col
                        Exit For
                    End If
                Next
                
                If firstEditableColumn IsNot Nothing Then
                    grid.SelectedIndex = nextRowIndex
                    Dim newColIndex = grid.Columns.IndexOf(firstEditableColumn)
                    grid.CurrentCell = New DataGridCellInfo(nextRowItem, firstEditableColumn)
                    FocusAndEditCell(grid, nextRowIndex, newColIndex)
                End If
            Else
                ' Past the last row, ItemGrid commits the row, asks the view model for a new one,
                ' and treats the grid's last item as that new row. A grid with any other name,
                ' such as ServiceGrid, stays on its last cell.
                If grid.Name = "ItemGrid" Then
                    Dim viewModel = TryCast(Me.DataContext, IssueEntryViewModel)
                    If viewModel IsNot Nothing Then
                        grid.CommitEdit(DataGridEditingUnit.Row, True)
                        viewModel.AddRowCommand.Execute(Nothing)
                        Dim newRowIndex = grid.Items.Count - 1
                        If newRowIndex >= 0 Then
                            Dim newRowItem = grid.Items(newRowIndex)
                            Dim firstEditableColumn As DataGridColumn = Nothing
                            For Each col As DataGridColumn In grid.Columns
                                If IsCellEditable(newRowItem, col) Then
                                    firstEditableColumn = col
                                    Exit For
                                End If
                            Next
                            If firstEditableColumn IsNot Nothing Then
                                grid.SelectedIndex = newRowIndex
                                Dim newColIndex = grid.Columns.IndexOf(firstEditableColumn)
                                grid.CurrentCell = New DataGridCellInfo(newRowItem, firstEditableColumn)
                                FocusAndEditCell(grid, newRowIndex, newColIndex)
                            End If
                        End If
                    End If
                ElseIf grid.Name = "SummaryGrid" Then
                    ' SummaryGrid needs two Enters at the end of its last row before adding one,
                    ' and only while CanEditSummaryGrid is true. Example: on last row index 3, the
                    ' first Enter records 3 and stops, and the second finds 3 again, resets the
                    ' marker to -1 and adds row 4. The marker is only cleared when a row is added,
                    ' so coming back later to the end of row 3 adds a row on the first Enter.
                    Dim viewModel = TryCast(Me.DataContext, IssueEntryViewModel)
                    If viewModel IsNot Nothing AndAlso viewModel.CanEditSummaryGrid Then
                        Dim currentRowIdx = grid.Items.IndexOf(grid.SelectedItem)
                        If _summaryRowStoppedIdx <> currentRowIdx Then
                            _summaryRowStoppedIdx = currentRowIdx
                            Return
                        Else
                            _summaryRowStoppedIdx = -1
                            grid.CommitEdit(DataGridEditingUnit.Row, True)
                            viewModel.AddSummaryRow()
                            Dim newRowIndex = grid.Items.Count - 1
                            If newRowIndex >= 0 Then
                                Dim newRowItem = grid.Items(newRowIndex)
                                Dim firstEditableColumn As DataGridColumn = Nothing
                                For Each col As DataGridColumn In grid.Columns
                                    If IsCellEditable(newRowItem, col) Then
                                        firstEditableColumn = col
                                        Exit For
                                    End If
                                Next
                                If firstEditableColumn IsNot Nothing Then
                                    grid.SelectedIndex = newRowIndex
                                    Dim newColIndex = grid.Columns.IndexOf(firstEditableColumn)
                                    grid.CurrentCell = New DataGridCellInfo(newRowItem, firstEditableColumn)
                                    FocusAndEditCell(grid, newRowIndex, newColIndex)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    
    ''' <summary>
    ''' Mirror of NavigateToNextEditableCell moving left. At the first editable column the row must
    ''' validate, then focus wraps to the last editable column of the previous row. On the first row
    ''' nothing happens and no row is added.
    ''' </summary>
    Private Sub NavigateToPreviousEditableCell(grid As DataGrid)
        Dim currentCellInfo = grid.CurrentCell
        If currentCellInfo.Column Is Nothing Then Return

        Dim currentRowItem = grid.SelectedItem
        Dim currentColIndex = grid.Columns.IndexOf(currentCellInfo.Column)
        
        Dim prevEditableColumn As DataGridColumn = Nothing
        For i As Integer = currentColIndex - 1 To 0 Step -1
            Dim prevColumn = grid.Columns(i)
            If IsCellEditable(currentRowItem, prevColumn) Then
                prevEditableColumn = prevColumn
                Exit For
            End If
        Next
        
        If prevEditableColumn IsNot Nothing Then
            Dim newColIndex = grid.Columns.IndexOf(prevEditableColumn)
            grid.CurrentCell = New DataGridCellInfo(currentRowItem, prevEditableColumn)
            Dim rowIdx = grid.Items.IndexOf(currentRowItem)
            FocusAndEditCell(grid, rowIdx, newColIndex)
        Else
            If Not ValidateRow(grid, grid.SelectedItem) Then
                Return
            End If
            
            Dim prevRowIndex = grid.Items.IndexOf(grid.SelectedItem) - 1
            If prevRowIndex >= 0 Then
                Dim prevRowItem = grid.Items(prevRowIndex)
                Dim lastEditableColumn As DataGridColumn = Nothing
                For i As Integer = grid.Columns.Count - 1 To 0 Step -1
                    Dim col = grid.Columns(i)
                    If IsCellEditable(prevRowItem, col) Then
                        lastEditableColumn = col
                        Exit For
                    End If
                Next
                
                If lastEditableColumn IsNot Nothing Then
                    grid.SelectedIndex = prevRowIndex
                    Dim newColIndex = grid.Columns.IndexOf(lastEditableColumn)
                    grid.CurrentCell = New DataGridCellInfo(prevRowItem, lastEditableColumn)
                    FocusAndEditCell(grid, prevRowIndex, newColIndex)
                End If
            End If
        End If
    End Sub
    
    ''' <summary>
    ''' Moves one row up (-1) or down (+1) in the same column after the current row validates; at
    ''' either end nothing moves. The target cell is not checked with IsCellEditable, so if it is
    ''' not editable, DataGrid_BeginningEdit cancels the edit and the cell is only focused.
    ''' </summary>
    Private Sub NavigateToVerticalCell(grid As DataGrid, direction As Integer)
        Dim currentCellInfo = grid.CurrentCell
        Dim currentColumn = currentCellInfo.Column
        If currentColumn Is Nothing Then Return

        If Not ValidateRow(grid, grid.SelectedItem) Then
            Return
        End If

        Dim targetRowIndex = grid.Items.IndexOf(grid.SelectedItem) + direction
        If targetRowIndex >= 0 AndAlso targetRowIndex < grid.Items.Count Then
            grid.SelectedIndex = targetRowIndex
            Dim targetRowItem = grid.Items(targetRowIndex)
            Dim currentColIndex = grid.Columns.IndexOf(currentColumn)
            grid.CurrentCell = New DataGridCellInfo(targetRowItem, currentColumn)
            FocusAndEditCell(grid, targetRowIndex, currentColIndex)
        End If
    End Sub

    ''' <summary>
    ''' Puts the grid on row 0 and the first editable column of that row. An empty grid, or a first
    ''' row with no editable column, leaves focus unchanged, and any exception is caught and
    ''' dropped.
    ''' </summary>
    Private Sub MoveFocusToDataGrid(grid As DataGrid)
        If grid Is Nothing OrElse grid.Items.Count = 0 Then Return
        
        Try
            Dim firstItem = grid.Items(0)
            Dim firstEditable As DataGridColumn = Nothing
            For Each col As DataGridColumn In grid.Columns
                If IsCellEditable(firstItem, col) Then
                    firstEditable = col
                    Exit For
                End If
            Next
            
            If firstEditable IsNot Nothing Then
                grid.Focus()
                grid.SelectedIndex = 0
                Dim colIdx = grid.Columns.IndexOf(firstEditable)
                grid.CurrentCell = New DataGridCellInfo(firstItem, firstEditable)

                ' Bounds are checked again inside the deferred call because items or columns can
                ' change before it runs. The two dispatcher steps match FocusAndEditCell.
                Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                         If grid.Items.Count > 0 AndAlso colIdx >= 0 AndAlso colIdx < grid.Columns.Count Then
                                                             Dim cell = GetCell(grid, 0, colIdx)
                                                             If cell IsNot Nothing Then
                                                                 cell.Focus()
                                                                 If grid.BeginEdit() Then
                                                                     Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                                             Dim txtBox = FindVisualChild(Of TextBox)(cell)
                                                                                                             If txtBox IsNot Nothing Then
                                                                                                                 txtBox.Focus()
                                                                                                                 txtBox.SelectAll()
                                                                                                             Else
                                                                                                                 Dim cmbx = FindVisualChild(Of ComboBox)(cell)
                                                                                                                 If cmbx IsNot Nothing Then cmbx.Focus()
                                                                                                             End If
                                                                                                         End Sub), DispatcherPriority.Input)
                                                                 End If
                                                             End If
                                                         End If
                                                     End Sub), DispatcherPriority.Background)
            End If
        Catch ex As Exception
        End Try
    End Sub
    
    ''' <summary>
    ''' Returns the realized DataGridCell or Nothing. With row virtualization, an off-screen row has
    ''' no container, so the grid is laid out and scrolled to the row before asking again. The cells
    ''' presenter and the cell are retried the same way, scrolling horizontally to the column when
    ''' needed. Out-of-range indexes and any exception return Nothing, which callers treat as no
    ''' cell to focus.
    ''' </summary>
    Private Function GetCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer) As DataGridCell
        If grid Is Nothing OrElse rowIdx < 0 OrElse rowIdx >= grid.Items.Count OrElse colIdx < 0 OrElse colIdx >= grid.Columns.Count Then Return Nothing
        
        Try
            Dim rowContainer = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
            If rowContainer Is Nothing Then
                grid.UpdateLayout()
                If rowIdx < grid.Items.Count Then
                    grid.ScrollIntoView(grid.Items(rowIdx))
                Else
                    Return Nothing
                End If
                rowContainer = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
            End If
            If rowContainer IsNot Nothing Then
                Dim presenter = FindVisualChild(Of DataGridCellsPresenter)(rowContainer)
                If presenter Is Nothing Then
                    rowContainer.UpdateLayout()
                    presenter = FindVisualChild(Of DataGridCellsPresenter)(rowContainer)
                End If
                If presenter IsNot Nothing Then
                    Dim cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                    If cell Is Nothing Then
                        If colIdx < grid.Columns.Count Then grid.ScrollIntoView(rowContainer.Item, grid.Columns(colIdx))
                        grid.UpdateLayout()
                        cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                    End If
                    Return cell
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Row index of SummaryGrid's last row after the first Enter at its end, or -1 when no such
    ''' stop is pending.
    ''' </summary>
    Private _summaryRowStoppedIdx As Integer = -1

    ''' <summary>
    ''' Single-click editing. A left press on an editable cell focuses it, selects its row, makes it
    ''' current and starts an edit. After input processing, the editing TextBox is focused with its
    ''' text selected, or the ComboBox opens its dropdown. Presses on buttons, toggle buttons or
    ''' check boxes inside the cell are left alone so those controls still get the click.
    ''' </summary>
    Private Sub DataGridCell_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim cell = TryCast(sender, DataGridCell)
        If cell Is Nothing Then Return

        Dim originElement = TryCast(e.OriginalSource, DependencyObject)
        If originElement IsNot Nothing Then
            If FindVisualParent(Of Button)(originElement) IsNot Nothing OrElse FindVisualParent(Of Primitives.ToggleButton)(originElement) IsNot Nothing OrElse FindVisualParent(Of CheckBox)(originElement) IsNot Nothing Then
                Return
            End If
        End If

        ' A cell already editing keeps normal mouse behaviour so a click can place the caret, and
        ' read-only cells never start an edit from here.
        If cell.IsEditing OrElse cell.IsReadOnly Then Return

        Dim parentGrid = FindVisualParent(Of DataGrid)(cell)
        If parentGrid IsNot Nothing Then
            If Not cell.IsFocused Then
                cell.Focus()
            End If

            Dim parentRow = FindVisualParent(Of DataGridRow)(cell)
            If parentRow IsNot Nothing Then
                ' Row index, SelectedItem and IsSelected are all set so the navigation methods,
                ' which read SelectedItem, start from the clicked row.
                Dim rowIndex = parentGrid.ItemContainerGenerator.IndexFromContainer(parentRow)
                parentGrid.SelectedIndex = rowIndex
                parentGrid.SelectedItem = parentRow.Item
                parentRow.IsSelected = True
            End If

            parentGrid.CurrentCell = New DataGridCellInfo(cell)
            parentGrid.BeginEdit()

            Me.Dispatcher.BeginInvoke(DispatcherPriority.Input, New Action(Sub()
                                                                               Dim txtBox = FindVisualChild(Of TextBox)(cell)
                                                                               If txtBox IsNot Nothing AndAlso Not txtBox.IsReadOnly Then
                                                                                   txtBox.Focus()
                                                                                   txtBox.SelectAll()
                                                                               Else
                                                                                   Dim cmbx = FindVisualChild(Of ComboBox)(cell)
                                                                                   If cmbx IsNot Nothing Then
                                                                                       cmbx.Focus()
                                                                                       cmbx.IsDropDownOpen = True
                                                                                   End If
                                                                               End If
                                                                           End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Registered as a class handler in the constructor, so every editable TextBox in the
    ''' application selects all its text on focus.
    ''' </summary>
    Private Shared Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim txtBox = TryCast(sender, TextBox)
        If txtBox IsNot Nothing AndAlso Not txtBox.IsReadOnly Then
            txtBox.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' A press on an unfocused editable TextBox is marked handled, so the TextBox does not place
    ''' the caret and drop the selection made by TextBox_GotFocus. The next click on the now-focused
    ''' box positions the caret normally.
    ''' </summary>
    Private Shared Sub TextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim txtBox = TryCast(sender, TextBox)
        If txtBox IsNot Nothing AndAlso Not txtBox.IsFocused AndAlso Not txtBox.IsReadOnly Then
            e.Handled = True
            txtBox.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Walks up the visual tree starting at the parent, so the element itself is never returned,
    ''' and gives Nothing once the root is passed.
    ''' </summary>
    Private Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
        Dim parent As DependencyObject = VisualTreeHelper.GetParent(child)
        If parent Is Nothing Then Return Nothing
        Dim typedParent = TryCast(parent, T)
        If typedParent IsNot Nothing Then Return typedParent
        Return FindVisualParent(Of T)(parent)
    End Function

    ''' <summary>
    ''' Makes Enter, Add and Key value 141 act like Tab among the header fields, moving focus to the
    ''' next control. Buttons, open dropdowns, ComboBoxItems and anything inside a Searchbox keep
    ''' the key for themselves.
    ''' </summary>
    Private Sub TransactionDetails_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter OrElse e.Key = Key.Add OrElse CType(e.Key, Integer) = 141 Then
            Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedElement Is Nothing OrElse TypeOf focusedElement Is Button Then Return
            
            Dim combo = FindVisualParent(Of ComboBox)(focusedElement)
            If combo IsNot Nothing AndAlso combo.IsDropDownOpen Then Return

            If TypeOf focusedElement Is ComboBoxItem Then Return
            If FindVisualParent(Of Searchbox)(focusedElement) IsNot Nothing Then Return

            ' The walk starts at the focused element itself. Focus in or inside txtBillInvoiceNo
            ' or cboPurpose ends the header section: the key is consumed and focus jumps into the
            ' active grid, or, before the view is loaded, nowhere.
            Dim current As DependencyObject = focusedElement
            While current IsNot Nothing
                Dim fe = TryCast(current, FrameworkElement)
                If fe IsNot Nothing AndAlso (fe.Name = "txtBillInvoiceNo" OrElse fe.Name = "cboPurpose") Then
                    e.Handled = True
                    If Not Me.IsLoaded Then Return
                    FocusVisibleGridAndEdit()
                    Return
                End If
                current = VisualTreeHelper.GetParent(current)
            End While

            e.Handled = True
            focusedElement.MoveFocus(New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.Next))
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search returning the first descendant of type T in child order, never parent
    ''' itself. Used to find the TextBox or ComboBox inside a cell's template.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim typedChild = TryCast(child, T)
            If typedChild IsNot Nothing Then Return typedChild
            Dim childOfChild = FindVisualChild(Of T)(child)
            If childOfChild IsNot Nothing Then Return childOfChild
        Next
        Return Nothing
    End Function

    Private Sub ItemGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
    End Sub

    ''' <summary>
    ''' Cancels every edit attempt, whether by mouse, F2 or typing, on cells IsCellEditable rejects,
    ''' so the grid follows the same rules as keyboard navigation.
    ''' </summary>
    Private Sub DataGrid_BeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs)
        If Not IsCellEditable(e.Row.Item, e.Column) Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' When a cell enters edit mode, its ComboBox, whether the editing element itself or nested
    ''' inside it, opens its dropdown and gets the Enter handler below. Otherwise a TextBox is
    ''' focused with its text selected after input processing. A ComboBox takes precedence, and the
    ''' method returns once one is handled.
    ''' </summary>
    Private Sub DataGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        Dim cmbx = TryCast(e.EditingElement, ComboBox)
        If cmbx IsNot Nothing Then
            cmbx.IsDropDownOpen = True
            AddHandler cmbx.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
            Return
        End If
        
        cmbx = FindVisualChild(Of ComboBox)(e.EditingElement)
        If cmbx IsNot Nothing Then
            cmbx.IsDropDownOpen = True
            AddHandler cmbx.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
            Return
        End If
        
        Dim tbx = TryCast(e.EditingElement, TextBox)
        If tbx Is Nothing Then tbx = FindVisualChild(Of TextBox)(e.EditingElement)
        If tbx IsNot Nothing Then
            Me.Dispatcher.BeginInvoke(DispatcherPriority.Input, New Action(Sub()
                                                                               tbx.Focus()
                                                                               tbx.SelectAll()
                                                                           End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Enter in a ComboBox inside a grid pushes Text, SelectedItem and SelectedValue to their
    ''' sources before the dropdown closes and the cell commits. This way the chosen value is on the
    ''' row object when navigation reads and validates it. Outside a grid, Enter is left to the
    ''' ComboBox.
    ''' </summary>
    Private Sub ComboBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim combo = TryCast(sender, ComboBox)
            If combo Is Nothing Then Return
            Dim grid = FindVisualParent(Of DataGrid)(combo)
            If grid IsNot Nothing Then
                e.Handled = True
                Dim bindingExpression As System.Windows.Data.BindingExpression
                bindingExpression = combo.GetBindingExpression(ComboBox.TextProperty)
                If bindingExpression IsNot Nothing Then bindingExpression.UpdateSource()
                bindingExpression = combo.GetBindingExpression(Selector.SelectedItemProperty)
                If bindingExpression IsNot Nothing Then bindingExpression.UpdateSource()
                bindingExpression = combo.GetBindingExpression(Selector.SelectedValueProperty)
                If bindingExpression IsNot Nothing Then bindingExpression.UpdateSource()
                
                combo.IsDropDownOpen = False
                grid.CommitEdit(DataGridEditingUnit.Cell, True)
                NavigateToNextEditableCell(grid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every layout pass of SummaryGrid, such as a column resize, re-aligns its totals footer.
    ''' </summary>
    Private Sub SummaryGrid_LayoutUpdated(sender As Object, e As EventArgs)
        SyncSummaryTotalsColumnWidths()
    End Sub

    ''' <summary>
    ''' Pairs columns by index up to the shorter of the two counts, so footer columns must follow
    ''' SummaryGrid's column order. A collapsed column gets width 0.
    ''' </summary>
    Private Sub SyncSummaryTotalsColumnWidths()
        If SummaryGrid Is Nothing OrElse SummaryTotalsGrid Is Nothing Then Return

        Dim minCount = Math.Min(SummaryGrid.Columns.Count, SummaryTotalsGrid.ColumnDefinitions.Count)
        For i As Integer = 0 To minCount - 1
            Dim gridCol = SummaryGrid.Columns(i)
            Dim totalsColDef = SummaryTotalsGrid.ColumnDefinitions(i)

            Dim desiredWidth As Double = 0

            If gridCol.Visibility = Visibility.Visible Then
                desiredWidth = gridCol.ActualWidth
            End If

            ' Widths within half a pixel are left alone. Writing Width starts another layout pass
            ' and raises LayoutUpdated again, so the tolerance lets that loop settle. Example: a
            ' footer at 80.2 and a column at 80.6 differ by 0.4 and are not rewritten.
            If Math.Abs(totalsColDef.Width.Value - desiredWidth) > 0.5 Then
                totalsColDef.Width = New GridLength(desiredWidth)
            End If
        Next
    End Sub

    Private Sub ItemSummaryGrid_LayoutUpdated(sender As Object, e As EventArgs)
        SyncItemSummaryTotalsColumnWidths()
    End Sub

    ''' <summary>
    ''' Same index pairing as SyncSummaryTotalsColumnWidths, applied to ItemSummaryGrid and its
    ''' footer.
    ''' </summary>
    Private Sub SyncItemSummaryTotalsColumnWidths()
        If ItemSummaryGrid Is Nothing OrElse ItemSummaryTotalsGrid Is Nothing Then Return

        Dim minCount = Math.Min(ItemSummaryGrid.Columns.Count, ItemSummaryTotalsGrid.ColumnDefinitions.Count)
        For i As Integer = 0 To minCount - 1
            Dim gridCol = ItemSummaryGrid.Columns(i)
            Dim totalsColDef = ItemSummaryTotalsGrid.ColumnDefinitions(i)

            Dim desiredWidth As Double = 0
            
            If gridCol.Visibility = Visibility.Visible Then
                desiredWidth = gridCol.ActualWidth
            End If

            ' The second test forces a hidden column's footer to exactly 0 even when its old width
            ' is under the 0.5 tolerance. Example: a footer at 0.3 with a desired width of 0
            ' differs by only 0.3, yet is still set to 0.
            If Math.Abs(totalsColDef.Width.Value - desiredWidth) > 0.5 OrElse (desiredWidth = 0 AndAlso totalsColDef.Width.Value <> 0) Then
                totalsColDef.Width = New GridLength(desiredWidth)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Enter pushes the typed value into the bound source at once, without moving focus. The key is
    ''' marked handled even when the sender is not a TextBox.
    ''' </summary>
    Private Sub txtRoundOff_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim txt = TryCast(sender, TextBox)
            If txt IsNot Nothing Then
                Dim bindingExpression = txt.GetBindingExpression(TextBox.TextProperty)
                If bindingExpression IsNot Nothing Then
                    bindingExpression.UpdateSource()
                End If
            End If
            e.Handled = True
        End If
    End Sub

End Class

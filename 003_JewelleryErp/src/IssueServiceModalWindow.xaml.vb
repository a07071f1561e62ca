' Runs a dialog for editing a grid of service rows (ServiceGrid) whose DataContext is expected to
' be an IssueEntryViewModel, and makes the grid work mostly from the keyboard. Loaded, mouse and
' key handlers all route through NavigateToCellRelative, NavigateToNextEditableCell and
' FocusAndEditCell, which defer work to the dispatcher so cells exist before they are focused and
' the editor exists before its text is selected. Enter walks right through editable, visible
' columns, then to the next row, and on the last row adds a row via AddServiceRowCommand, but only
' on a second press. Plus applies the dialog and Escape cancels it; both close through
' DialogResult when modal.
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Interop


Public Class IssueServiceModalWindow
    ''' <summary>
    ''' Row index where Enter last reached the end of the last row; -1 means no stop is pending.
    ''' NavigateToNextEditableCell uses it to require two Enter presses before adding a row.
    ''' </summary>
    Private _lastRowStoppedIdx As Integer = -1
    Public Sub New()
        InitializeComponent()
        AddHandler DataContextChanged, AddressOf OnDataContextChangedHandler
        AddHandler Loaded, AddressOf OnWindowLoaded
    End Sub

    Private Sub OnWindowLoaded(sender As Object, e As RoutedEventArgs)
        ' Set focus to the first cell of the last row once the window has loaded
        Dispatcher.BeginInvoke(Sub()
                                   If ServiceGrid.Items.Count > 0 AndAlso ServiceGrid.Columns.Count > 0 Then
                                       Dim lastRowIdx As Integer = ServiceGrid.Items.Count - 1
                                       ServiceGrid.SelectedIndex = lastRowIdx
                                       FocusAndEditCell(ServiceGrid, lastRowIdx, 0)
                                   End If
                               End Sub, DispatcherPriority.Loaded)
    End Sub

    Private Sub OnDataContextChangedHandler(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' The "proxy" resource is handed every new DataContext, so bindings that go through it see
        ' the same view model as the window.
        Dim proxy = TryCast(FindResource("proxy"), BindingProxy)
        If proxy IsNot Nothing Then
            proxy.Data = e.NewValue
        End If
    End Sub

    Private Sub BtnApply_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' If opened as a modal dialog use DialogResult otherwise Close()
            If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
                Me.DialogResult = True
            Else
                Me.Close()
            End If
        Catch ex As Exception
            Try
                Me.Close()
            Catch

            End Try
        End Try
    End Sub

    Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
        ' Handled in the window's preview pass, so Escape cancels even while a cell is editing or
        ' a drop-down is open.
        If e.Key = Key.Escape Then
            e.Handled = True
            CloseCancel()
            Return
        End If
        MyBase.OnPreviewKeyDown(e)
    End Sub

    Private Sub BtnClose_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Acts on the press rather than the release; marking it handled keeps the button from
        ' processing the press, while BtnClose_Click still covers a Click raised any other way.
        CloseCancel()
        e.Handled = True
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs)
        CloseCancel()
    End Sub

    ''' <summary>
    ''' Discards the current row's uncommitted edit first, then closes with DialogResult False using
    ''' the same fallback as BtnApply_Click. Failures in either step are swallowed.
    ''' </summary>
    Private Sub CloseCancel()
        Try
            ServiceGrid.CancelEdit(DataGridEditingUnit.Row)
        Catch
        End Try

        Try
            If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
                Me.DialogResult = False
            Else
                Me.Close()
            End If
        Catch
            Try
                Me.Close()
            Catch

            End Try
        End Try
    End Sub

    Private Sub DataGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        ' Text editors start fully selected so typing replaces the value; combo editors open their
        ' drop-down at once.
        Dim editTextBox = TryCast(e.EditingElement, TextBox)
        If editTextBox IsNot Nothing Then
            editTextBox.SelectAll()
        Else
            Dim editComboBox = TryCast(e.EditingElement, ComboBox)
            If editComboBox IsNot Nothing Then
                editComboBox.IsDropDownOpen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Arrow keys move between cells instead of scrolling, except where a caret or an open
    ''' drop-down should take them.
    ''' </summary>
    Private Sub ServiceGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim grid = TryCast(sender, DataGrid)
        If grid Is Nothing Then Return

        Select Case e.Key
            Case Key.Enter
                e.Handled = True
                NavigateToNextEditableCell(grid)
            Case Key.Up
                ' While a ComboBox drop-down is open, Up and Down are left to the combo to move
                ' through its items.
                Dim combo = FindVisualParent(Of ComboBox)(TryCast(e.OriginalSource, DependencyObject))
                If combo Is Nothing OrElse Not combo.IsDropDownOpen Then
                    e.Handled = True
                    NavigateToCellRelative(grid, -1, 0)
                End If
            Case Key.Down
                Dim combo = FindVisualParent(Of ComboBox)(TryCast(e.OriginalSource, DependencyObject))
                If combo Is Nothing OrElse Not combo.IsDropDownOpen Then
                    e.Handled = True
                    NavigateToCellRelative(grid, 1, 0)
                End If
            Case Key.Left
                ' Left and Right move the caret inside a TextBox until it reaches the text's edge,
                ' then move to the neighbouring editable cell.
                If Not IsCaretInsideText(e.OriginalSource, movingRight:=False) Then
                    e.Handled = True
                    NavigateToCellRelative(grid, 0, -1)
                End If
            Case Key.Right
                If Not IsCaretInsideText(e.OriginalSource, movingRight:=True) Then
                    e.Handled = True
                    NavigateToCellRelative(grid, 0, 1)
                End If
            Case Key.Add, Key.OemPlus
                ' Always handled, so a plus sign can never be typed into a cell. If the row commit
                ' fails or throws, the dialog stays open.
                e.Handled = True
                ' Commit any active edit and close the dialog
                Try
                    If Not grid.CommitEdit(DataGridEditingUnit.Row, True) Then Return
                Catch
                    Return
                End Try
                BtnApply_Click(Nothing, Nothing)
            Case Key.Delete
                ' In an editable TextBox, Delete edits text as usual; elsewhere it clears or
                ' removes the current row.
                Dim treatAsTextEdit As Boolean = False
                Dim originalTextBox = TryCast(e.OriginalSource, TextBox)
                If originalTextBox IsNot Nothing AndAlso Not originalTextBox.IsReadOnly Then
                    treatAsTextEdit = True
                End If
                If Not treatAsTextEdit Then
                    e.Handled = True
                    Dim currentItem = grid.CurrentItem
                    If currentItem Is Nothing Then
                        Return
                    End If
                    Dim vm = TryCast(Me.DataContext, IssueEntryViewModel)
                    ' Rows not in ServiceRows are ignored.
                    If vm Is Nothing OrElse Not vm.ServiceRows.Contains(CType(currentItem, IssueServiceRowViewModel)) Then
                        Return
                    End If
                    Dim rowVm = CType(currentItem, IssueServiceRowViewModel)
                    Dim idx As Integer = vm.ServiceRows.IndexOf(rowVm)
                    ' The first row is never removed, only reset. With three rows, Delete on row 0
                    ' blanks its fields, while Delete on row 2 removes it.
                    If idx = 0 Then
                        Dim row = TryCast(currentItem, IssueServiceRowViewModel)
                        If row IsNot Nothing Then
                            row.Service = ""
                            row.BillNo = ""
                            row.Value = 0D
                            row.GstPer = 0D
                            row.Rdof = 0D
                        End If
                    Else
                        vm.ServiceRows.Remove(CType(currentItem, IssueServiceRowViewModel))
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Returns True when an arrow should move the caret rather than leave the cell. With text
    ''' "125", caret at 3 and nothing selected, Right gives 3+0&lt;3 = False and navigates, Left
    ''' gives 3&gt;0 = True and stays. Fully selected text, empty text and non-TextBox sources all
    ''' give False.
    ''' </summary>
    Private Function IsCaretInsideText(originalSource As Object, movingRight As Boolean) As Boolean
        Dim tb = TryCast(originalSource, TextBox)
        If tb IsNot Nothing Then
            If tb.SelectionLength = tb.Text.Length AndAlso tb.Text.Length > 0 Then Return False
            If movingRight Then
                Return tb.SelectionStart + tb.SelectionLength < tb.Text.Length
            Else
                Return tb.SelectionStart > 0
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' The target row comes from SelectedIndex, not from the current cell's row. Column moves skip
    ''' read-only or hidden columns in the direction of travel; if none is found, or the row is out
    ''' of range, nothing happens.
    ''' </summary>
    Private Sub NavigateToCellRelative(grid As DataGrid, rowOffset As Integer, colOffset As Integer)
        Dim cellInfo As DataGridCellInfo = grid.CurrentCell
        If cellInfo.Column Is Nothing Then Return
        Dim currentColIdx As Integer = grid.Columns.IndexOf(cellInfo.Column)
        Dim currentRowIdx As Integer = grid.SelectedIndex + rowOffset
        Dim targetColIdx As Integer = currentColIdx
        If colOffset <> 0 Then
            targetColIdx += colOffset
            ' Example: current column 2, offset +1, column 3 read-only, column 4 editable gives
            ' target 4. Row moves keep the current column without checking it.
            While targetColIdx >= 0 AndAlso targetColIdx < grid.Columns.Count
                Dim col = grid.Columns(targetColIdx)
                If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then Exit While
                targetColIdx += colOffset
            End While
            If targetColIdx < 0 OrElse targetColIdx >= grid.Columns.Count Then Return
        End If
        If currentRowIdx < 0 OrElse currentRowIdx >= grid.Items.Count Then Return
        grid.SelectedIndex = currentRowIdx
        FocusAndEditCell(grid, currentRowIdx, targetColIdx)
    End Sub

    ''' <summary>
    ''' Moves to the next editable, visible column in this row, else the first such column of the
    ''' next row. On the last row it stops once, and only a second Enter from the same row adds a
    ''' row.
    ''' </summary>
    Private Sub NavigateToNextEditableCell(grid As DataGrid)
        Dim cellInfo As DataGridCellInfo = grid.CurrentCell
        If cellInfo.Column Is Nothing Then Return
        Dim currentItem = grid.SelectedItem
        Dim currentColIdx As Integer = grid.Columns.IndexOf(cellInfo.Column) + 1
        Dim currentRowIdx As Integer = grid.SelectedIndex
        While currentColIdx < grid.Columns.Count
            Dim col = grid.Columns(currentColIdx)
            If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                FocusAndEditCell(grid, currentRowIdx, currentColIdx)
                Return
            End If
            currentColIdx += 1
        End While
        If currentRowIdx + 1 < grid.Items.Count Then
            For colIdx = 0 To grid.Columns.Count - 1
                Dim col = grid.Columns(colIdx)
                If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                    grid.SelectedIndex = currentRowIdx + 1
                    FocusAndEditCell(grid, currentRowIdx + 1, colIdx)
                    Return
                End If
            Next
            ' A next row with no editable column gets no move.
            Return
        End If
        ' Example: last row is 4 and the field is -1, so the first Enter sets it to 4 and returns.
        ' The next Enter from row 4 finds it equal, resets it to -1 and adds a row.
        If _lastRowStoppedIdx <> currentRowIdx Then
            _lastRowStoppedIdx = currentRowIdx
            Return
        End If
        _lastRowStoppedIdx = -1
        Dim vm = TryCast(Me.DataContext, IssueEntryViewModel)
        ' If the command cannot execute, the Enter press does nothing.
        If vm IsNot Nothing AndAlso vm.AddServiceRowCommand.CanExecute(Nothing) Then
            Dim countBefore As Integer = grid.Items.Count
            vm.AddServiceRowCommand.Execute(Nothing)
            ' If the command ran but the grid shows no new item, the dialog is applied and closed
            ' instead.
            If grid.Items.Count > countBefore Then
                Dim newRowIdx As Integer = grid.Items.Count - 1
                Dim firstCol As DataGridColumn = Nothing
                For Each col As DataGridColumn In grid.Columns
                    If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                        firstCol = col
                        Exit For
                    End If
                Next
                If firstCol IsNot Nothing Then
                    grid.SelectedIndex = newRowIdx
                    Dim newItem = grid.Items(newRowIdx)
                    Dim colIdx As Integer = grid.Columns.IndexOf(firstCol)
                    ' CurrentCell is set explicitly so later navigation from the new row has a
                    ' column, since both navigation methods return when it has none.
                    grid.CurrentCell = New DataGridCellInfo(newItem, firstCol)
                    FocusAndEditCell(grid, newRowIdx, colIdx)
                End If
            Else
                BtnApply_Click(Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Two deferrals: Background priority lets selection changes and layout finish so the cell
    ''' container exists, then Input priority runs after BeginEdit has built the editing element. If
    ''' the cell cannot be found or editing does not start, nothing further happens.
    ''' </summary>
    Private Sub FocusAndEditCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer)
        Dispatcher.BeginInvoke(
            Sub()
                Dim cell = GetCell(grid, rowIdx, colIdx)
                If cell IsNot Nothing Then
                    cell.Focus()
                    ' BeginEdit acts on the grid's current cell, so the cell is focused first to
                    ' make it the one edited.
                    If grid.BeginEdit() Then
                        Dispatcher.BeginInvoke(
                            Sub()
                                Dim editingTextBox = FindVisualChild(Of TextBox)(cell)
                                If editingTextBox IsNot Nothing Then
                                    editingTextBox.Focus()
                                    editingTextBox.SelectAll()
                                Else
                                    Dim editingComboBox = FindVisualChild(Of ComboBox)(cell)
                                    If editingComboBox IsNot Nothing Then
                                        editingComboBox.Focus()
                                    End If
                                End If
                            End Sub, DispatcherPriority.Input)
                    End If
                End If
            End Sub, DispatcherPriority.Background)
    End Sub

    Private Function GetCell(grid As DataGrid, row As Integer, column As Integer) As DataGridCell
        ' A row that has no generated container yields Nothing. A missing cell triggers
        ' ScrollIntoView and one retry.
        Dim rowContainer = CType(grid.ItemContainerGenerator.ContainerFromIndex(row), DataGridRow)
        If rowContainer IsNot Nothing Then
            Dim presenter = FindVisualChild(Of Primitives.DataGridCellsPresenter)(rowContainer)
            If presenter IsNot Nothing Then
                Dim cell = CType(presenter.ItemContainerGenerator.ContainerFromIndex(column), DataGridCell)
                If cell Is Nothing Then
                    grid.ScrollIntoView(rowContainer.Item, grid.Columns(column))
                    cell = CType(presenter.ItemContainerGenerator.ContainerFromIndex(column), DataGridCell)
                End If
                Return cell
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search returning the first descendant of type T, checking each child before that
    ''' child's own descendants. The object itself is not tested.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(obj As DependencyObject) As T
        If obj Is Nothing Then Return Nothing
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child = VisualTreeHelper.GetChild(obj, i)
            If TypeOf child Is T Then Return CType(child, T)
            Dim result = FindVisualChild(Of T)(child)
            If result IsNot Nothing Then Return result
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts editing on a single click. Clicks inside buttons, toggle buttons or checkboxes pass
    ''' through untouched, as do clicks on cells already editing or read-only.
    ''' </summary>
    Private Sub DataGridCell_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim cell = TryCast(sender, DataGridCell)
        If cell Is Nothing Then Return
        Dim originalSourceDO = TryCast(e.OriginalSource, DependencyObject)
        If originalSourceDO IsNot Nothing AndAlso (FindVisualParent(Of Button)(originalSourceDO) IsNot Nothing OrElse FindVisualParent(Of Primitives.ToggleButton)(originalSourceDO) IsNot Nothing OrElse FindVisualParent(Of CheckBox)(originalSourceDO) IsNot Nothing) Then Return
        If cell.IsEditing OrElse cell.IsReadOnly Then Return
        Dim dataGrid = FindVisualParent(Of DataGrid)(cell)
        If dataGrid IsNot Nothing Then
            If Not cell.IsFocused Then cell.Focus()
            Dim rowContainer = FindVisualParent(Of DataGridRow)(cell)
            If rowContainer IsNot Nothing Then
                ' Row selection is set through index, item and container so the clicked row
                ' becomes the selected one before editing begins.
                Dim rowIndex = dataGrid.ItemContainerGenerator.IndexFromContainer(rowContainer)
                dataGrid.SelectedIndex = rowIndex
                dataGrid.SelectedItem = rowContainer.Item
                rowContainer.IsSelected = True
            End If
            dataGrid.CurrentCell = New DataGridCellInfo(cell)
            dataGrid.BeginEdit()
            ' Deferred until BeginEdit has produced the editor. Read-only text boxes fall through
            ' to the combo check, and a found combo has its drop-down opened.
            Dispatcher.BeginInvoke(DispatcherPriority.Input,
                 Sub()
                     Dim editingTextBox = FindVisualChild(Of TextBox)(cell)
                     If editingTextBox IsNot Nothing AndAlso Not editingTextBox.IsReadOnly Then
                         editingTextBox.Focus()
                         editingTextBox.SelectAll()
                     Else
                         Dim editingComboBox = FindVisualChild(Of ComboBox)(cell)
                         If editingComboBox IsNot Nothing Then
                             editingComboBox.Focus()
                             editingComboBox.IsDropDownOpen = True
                         End If
                     End If
                 End Sub)
        End If
    End Sub

    Private Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim tb = TryCast(sender, TextBox)
        ' Focused text is fully selected so typing replaces it.
        If tb IsNot Nothing AndAlso Not tb.IsReadOnly Then tb.SelectAll()
    End Sub

    Private Sub TextBox_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim tb = TryCast(sender, TextBox)
        ' The first click on an unfocused TextBox is swallowed so the caret is not placed by the
        ' click, keeping the selection made in TextBox_GotFocus. Later clicks behave normally.
        If tb IsNot Nothing AndAlso Not tb.IsFocused AndAlso Not tb.IsReadOnly Then
            e.Handled = True
            tb.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Walks up the visual tree from the parent of child and returns the nearest ancestor of type
    ''' T, or Nothing once the root is passed. The child itself is never returned.
    ''' </summary>
    Private Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
        Dim parent = VisualTreeHelper.GetParent(child)
        If parent Is Nothing Then Return Nothing
        Dim typedParent = TryCast(parent, T)
        If typedParent IsNot Nothing Then Return typedParent
        Return FindVisualParent(Of T)(parent)
    End Function

End Class

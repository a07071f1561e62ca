' Shows an editable grid of stone rows for one pending barcode item and hands the edited rows back
' through StonesCollection when the dialog closes with DialogResult True. The constructor loads
' the stone catalogue for the category into AvailableStones and the Shared
' BarcodeStoneRowViewModel.AllStones, then copies the caller's rows so edits stay in this window.
' PreviewKeyDown drives keyboard entry: Enter walks the columns and checks a row before adding
' another, arrow keys move between editable cells, and + saves. Every move ends in
' FocusAndEditCell, which waits on the Dispatcher until WPF has built the target cell before
' entering edit mode. Save_Click drops rows with no stone name, then checks each remaining row
' with the same rules Enter uses.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports BizObjs
Imports GarsaVia

Public Class BarcodeStonesWindow

    ''' <summary>
    ''' Holds copies of the caller's rows, not the caller's objects, so nothing changes on the
    ''' caller's side until it reads this after a True DialogResult.
    ''' </summary>
    Public Property StonesCollection As ObservableCollection(Of BarcodeStoneRowViewModel)
    ''' <summary>
    ''' Distinct stone names for the category, in the order the query returned them.
    ''' </summary>
    Public Property AvailableStones As List(Of String)
    Public Property CategoryName As String = ""

    ''' <summary>
    ''' CategoryName must be set before LoadStonesList runs, because that method filters by it.
    ''' pendingItem is stored in a Shared member, so it is visible to every
    ''' BarcodeStoneRowViewModel, including rows created later.
    ''' </summary>
    Public Sub New(existingStones As ObservableCollection(Of BarcodeStoneRowViewModel), ByVal pendingItem As BarcodingRowViewModel, ByVal category As String)
        InitializeComponent()
        CategoryName = category
        BarcodeStoneRowViewModel.SelectedPendingItem = pendingItem

        ' Load available stones list
        LoadStonesList()

        ' Clone existing stones or create new collection
        StonesCollection = New ObservableCollection(Of BarcodeStoneRowViewModel)()

        If existingStones IsNot Nothing Then
            For Each stone In existingStones
                ' Copies only these six values into fresh view models, so later edits in the grid
                ' never touch the objects passed in.
                StonesCollection.Add(New BarcodeStoneRowViewModel() With {
                    .StoneName = stone.StoneName,
                    .Nos = stone.Nos,
                    .Cts = stone.Cts,
                    .PChgText = stone.PChgText,
                    .PChg = stone.PChg,
                    .SChg = stone.SChg
                })
            Next
        End If

        ' Set last so the bindings first read StonesCollection and AvailableStones after both are
        ' filled.
        Me.DataContext = Me
    End Sub

    Private Sub BarcodeStonesWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Ensures there is always one row to type into when the window opens on an empty list.
        If StonesCollection.Count = 0 Then
            StonesCollection.Add(New BarcodeStoneRowViewModel())
        End If

        ' Focus on the grid, select the first row, and open edit
        Dispatcher.BeginInvoke(Sub()
                                   ' Queued at Background priority so it runs after the grid has
                                   ' generated its rows. Without the delay, Items could still be
                                   ' empty and BeginEdit would have no cell to act on.
                                   If StonesGrid.Items.Count > 0 Then
                                       StonesGrid.Focus()
                                       StonesGrid.SelectedIndex = 0
                                       StonesGrid.CurrentCell = New DataGridCellInfo(StonesGrid.Items(0), StonesGrid.Columns(0))
                                       StonesGrid.BeginEdit()
                                   End If
                               End Sub, DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Fills AvailableStones with unique names, but keeps one StoneInfo per query row in AllStones.
    ''' A name listed with several CtFrom/CtTo bands therefore appears once in the picker and
    ''' several times in AllStones, and later FirstOrDefault lookups take the first band's
    ''' StoneType.
    ''' </summary>
    Private Sub LoadStonesList()
        AvailableStones = New List(Of String)()
        Dim tempStoneList As New List(Of StoneInfo)()

        Try
            ' Get category ID for filtering
            Dim catId As Integer = 0
            If Not String.IsNullOrEmpty(CategoryName) Then
                Dim catIdObj = DBHelper.ExecuteGeneralQueriesScalar("GET_CATEGORY_ID", New With {.Name = CategoryName})
                If catIdObj IsNot Nothing AndAlso Not IsDBNull(catIdObj) Then
                    catId = Convert.ToInt32(catIdObj)
                End If
            End If

            ' Get stones filtered by category
            Dim dt = DBHelper.ExecuteGeneralQueries("GET_STONES", Nothing)

            For Each row As DataRow In dt.Rows
                Dim stoneName As String = Convert.ToString(row("StoneName"))
                Dim catsStr As String = If(row("AppliedCategories") Is DBNull.Value, "", row("AppliedCategories").ToString())
                ' AppliedCategories is a comma-separated list of category ids compared as exact
                ' strings. For example, with catId 7, "3,7" includes the stone and "3,17" does
                ' not.
                Dim cats() As String = catsStr.Split(","c, StringSplitOptions.RemoveEmptyEntries)

                ' If catId is specified, filter by it; otherwise include all
                If catId <= 0 OrElse cats.Contains(catId.ToString()) Then
                    If Not AvailableStones.Contains(stoneName) Then
                        AvailableStones.Add(stoneName)
                    End If
                    tempStoneList.Add(New StoneInfo() With {
                        .StoneName = stoneName,
                        .StoneType = Convert.ToString(row("StoneType")),
                        .CtFrom = If(row("CtFrom") Is DBNull.Value, 0D, Convert.ToDecimal(row("CtFrom"))),
                        .CtTo = If(row("CtTo") Is DBNull.Value, 0D, Convert.ToDecimal(row("CtTo"))),
                        .StoneRate = If(row("StoneRate") Is DBNull.Value, 0D, Convert.ToDecimal(row("StoneRate")))
                    })
                End If
            Next
        Catch ex As Exception
            ' Report the error; the lists keep whatever was collected before it.
            MessageBoxHelper.MsgBox("Could not load the stone list: " & ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try

        ' Runs even after an exception, so AllStones is replaced on every call, possibly with a
        ' partial or empty list.
        BarcodeStoneRowViewModel.AllStones = tempStoneList
    End Sub

    ''' <summary>
    ''' Handled in the Preview phase so this runs before the DataGrid's own key handling, such as
    ''' Enter moving down a row.
    ''' </summary>
    Private Sub StonesGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles StonesGrid.PreviewKeyDown
        ' Handle the + key to save
        If e.Key = Key.Add OrElse e.Key = Key.OemPlus Then
            ' Commits the cell being typed in first, so Save_Click validates the value the user
            ' can see rather than the last committed one.
            StonesGrid.CommitEdit(DataGridEditingUnit.Cell, True)
            e.Handled = True
            Save_Click(Nothing, Nothing)
            Return
        End If

        ' Handle Enter key for moving to next column or adding new row on the last column
        If e.Key = Key.Enter Then
            Dim cellInfo As DataGridCellInfo = StonesGrid.CurrentCell
            If cellInfo.IsValid Then
                ' Columns are assumed to sit at 0 Stone Name, 1 Nos, 2 Cts, with the charge
                ' columns after them.
                Dim currentColumnIndex As Integer = cellInfo.Column.DisplayIndex

                ' Commit current edit
                StonesGrid.CommitEdit(DataGridEditingUnit.Cell, True)

                Dim nextColumnIndex As Integer = currentColumnIndex + 1

                ' Validation: If on Stone Name column (index 0) and Stone Type does not require Nos,
                ' skip the Nos column (index 1) and jump to Cts (index 2)
                If currentColumnIndex = 0 Then
                    Dim stoneVm = TryCast(cellInfo.Item, BarcodeStoneRowViewModel)
                    If stoneVm IsNot Nothing Then
                        Dim selectedStone = BarcodeStoneRowViewModel.AllStones.FirstOrDefault(Function(s) s.StoneName.Equals(stoneVm.StoneName, StringComparison.OrdinalIgnoreCase))
                        ' The StoneType comes from the first AllStones entry with the same name,
                        ' ignoring case. An unknown name passes an empty type to the catalogue
                        ' service.
                        Dim isStoneNoRequired As Boolean = StoneNameCatalogService.IsStoneNoRequiredForStone(stoneVm.StoneName, If(selectedStone IsNot Nothing, selectedStone.StoneType, ""))

                        If Not isStoneNoRequired Then
                            ' Clears any Nos entered earlier. For example, picking a stone whose
                            ' type needs no count turns Nos 3 into 0, and Enter lands on Cts
                            ' rather than Nos.
                            stoneVm.Nos = 0
                            nextColumnIndex = 2 ' Jump directly to Cts column
                        End If
                    End If
                End If

                ' Move to next editable column if not the last column
                If nextColumnIndex < StonesGrid.Columns.Count Then
                    ' Marking the key handled stops the grid's default Enter, which would move to
                    ' the row below instead of the next column.
                    e.Handled = True
                    Dim currentItem As Object = StonesGrid.SelectedItem
                    Dim nextColumn = StonesGrid.Columns(nextColumnIndex)
                    StonesGrid.CurrentCell = New DataGridCellInfo(currentItem, nextColumn)

                    Dim nextRowIndex = StonesGrid.Items.IndexOf(currentItem)
                    FocusAndEditCell(StonesGrid, nextRowIndex, nextColumnIndex)
                Else
                    ' At the last column
                    Dim stoneVm = TryCast(cellInfo.Item, BarcodeStoneRowViewModel)

                    ' Validate: Stone Name, Cts, PChg, and SChg must all be filled before adding a new row
                    If stoneVm IsNot Nothing Then
                        ' Switches on the row's validation display so its invalid cells show,
                        ' whether or not the checks below pass.
                        stoneVm.IsValidationActive = True
                        Dim validationError As String = ""

                        ' Same lookup as for column 0, repeated because Stone Name may have
                        ' changed since then.
                        Dim selectedStone = BarcodeStoneRowViewModel.AllStones.FirstOrDefault(Function(s) s.StoneName.Equals(stoneVm.StoneName, StringComparison.OrdinalIgnoreCase))
                        Dim isStoneNoRequired As Boolean = StoneNameCatalogService.IsStoneNoRequiredForStone(stoneVm.StoneName, If(selectedStone IsNot Nothing, selectedStone.StoneType, ""))

                        ' Check Stone Name
                        If String.IsNullOrEmpty(stoneVm.StoneName) Then
                            validationError = "Please select a Stone Name."
                        ElseIf isStoneNoRequired AndAlso stoneVm.Nos <= 0 Then
                            ' Stone Nos is required and zero
                            validationError = "Stone Nos (quantity) is required for this stone."
                        ElseIf stoneVm.Cts <= 0 Then
                            validationError = "Cts (weight) must be greater than zero."
                        ElseIf stoneVm.PChg <= 0 Then
                            validationError = "Purchase Charge (PChg) must be greater than zero."
                        ElseIf stoneVm.SChg <= 0 Then
                            validationError = "Sales Charge (SChg) must be greater than zero."
                        ElseIf stoneVm.SChg < stoneVm.PChg Then
                            validationError = "Sales Charge (SChg) cannot be less than Purchase Charge (PChg)."
                        End If

                        If Not String.IsNullOrEmpty(validationError) Then
                            ' Validation failed - prevent row addition and show error
                            e.Handled = True
                            MessageBoxHelper.MsgBox(validationError, MsgBoxStyle.Exclamation, "Validation Error")
                            Return
                        End If

                        ' Check if any existing row is invalid
                        If StonesCollection.Any(Function(s)
                                                    Return String.IsNullOrWhiteSpace(s.StoneName) OrElse
                                                           s.Cts <= 0 OrElse
                                                           s.PChg <= 0 OrElse
                                                           s.SChg <= 0
                                                End Function) Then
                            e.Handled = True
                            Return
                        End If

                        e.Handled = True ' Prevent the default behavior

                        ' Add a new row
                        Dispatcher.BeginInvoke(Sub()
                                                   Dim newStone As New BarcodeStoneRowViewModel()
                                                   StonesCollection.Add(newStone)
                                                   StonesGrid.SelectedIndex = StonesCollection.Count - 1

                                                   ' Focus on the first column of the NEW last row
                                                   Dim newLastRowIndex = StonesCollection.Count - 1
                                                   StonesGrid.CurrentCell = New DataGridCellInfo(newStone, StonesGrid.Columns(0))
                                                   FocusAndEditCell(StonesGrid, newLastRowIndex, 0)
                                               End Sub, DispatcherPriority.Background)
                    End If
                End If
            End If
        ElseIf e.Key = Key.Left OrElse e.Key = Key.Right OrElse e.Key = Key.Up OrElse e.Key = Key.Down Then
            ' Arrow keys are passed through to the control in two cases: an open ComboBox
            ' dropdown, or a TextBox caret that can still move. For example, Left with the caret
            ' at 3 stays inside the text, while Left at 0 moves to the previous cell. Up and Down
            ' in a TextBox always move between rows.
            Dim activeElement = TryCast(Keyboard.FocusedElement, UIElement)
            If activeElement IsNot Nothing Then
                Dim combo = FindVisualParent(Of ComboBox)(activeElement)
                If combo IsNot Nothing AndAlso combo.IsDropDownOpen Then
                    ' ComboBox dropdown is open, let the arrow keys navigate within the dropdown
                    Return
                End If

                ' Check if it is a TextBox and if the caret can move left/right
                Dim textBox = TryCast(activeElement, TextBox)
                If textBox IsNot Nothing Then
                    If e.Key = Key.Left AndAlso textBox.CaretIndex > 0 Then
                        Return ' Text cursor can move left inside the textbox
                    ElseIf e.Key = Key.Right AndAlso textBox.CaretIndex < textBox.Text.Length Then
                        Return ' Text cursor can move right inside the textbox
                    End If
                End If
            End If

            ' Otherwise, handle DataGrid cell navigation using arrow keys
            e.Handled = True
            ' The edit is committed before moving so the value typed in the cell being left is
            ' kept.
            StonesGrid.CommitEdit(DataGridEditingUnit.Cell, True)

            Select Case e.Key
                Case Key.Left
                    NavigateToPreviousEditableCell(StonesGrid)
                Case Key.Right
                    NavigateToNextEditableCell(StonesGrid)
                Case Key.Up
                    NavigateToVerticalCell(StonesGrid, -1)
                Case Key.Down
                    NavigateToVerticalCell(StonesGrid, 1)
            End Select
        End If

    End Sub


    ''' <summary>
    ''' Uses two dispatcher hops. The Background one waits for layout so GetCell can find a
    ''' generated cell. The Input one waits until BeginEdit has built the editing template, because
    ''' only then does the TextBox or ComboBox exist. SelectAll makes typing replace the old value.
    ''' </summary>
    Private Sub FocusAndEditCell(grid As DataGrid, rowIdx As Integer, colIdx As Integer)
        Dispatcher.BeginInvoke(Sub()
                                   Dim cell = GetCell(grid, rowIdx, colIdx)
                                   If cell IsNot Nothing Then
                                       cell.Focus()
                                       ' BeginEdit returns False when the cell cannot enter edit
                                       ' mode, such as a read-only column, and then only the focus
                                       ' moves.
                                       If grid.BeginEdit() Then
                                           Dispatcher.BeginInvoke(Sub()
                                                                      Dim textBox = FindVisualChild(Of TextBox)(cell)
                                                                      If textBox IsNot Nothing Then
                                                                          textBox.Focus()
                                                                          textBox.SelectAll()
                                                                      Else
                                                                          Dim combo = FindVisualChild(Of ComboBox)(cell)
                                                                          If combo IsNot Nothing Then
                                                                              combo.Focus()
                                                                          End If
                                                                      End If
                                                                  End Sub, DispatcherPriority.Input)
                                       End If
                                   End If
                               End Sub, DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Moves right past read-only or hidden columns. From the last editable column it wraps to the
    ''' first editable column of the next row. On the last row it does nothing, so rows are added
    ''' only through Enter.
    ''' </summary>
    Private Sub NavigateToNextEditableCell(grid As DataGrid)
        Dim cellInfo As DataGridCellInfo = grid.CurrentCell
        If cellInfo.Column Is Nothing Then Return

        Dim nextColumnIndex As Integer = grid.Columns.IndexOf(cellInfo.Column) + 1

        Dim nextColumn As DataGridColumn = Nothing
        While nextColumnIndex < grid.Columns.Count
            Dim col = grid.Columns(nextColumnIndex)
            If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                nextColumn = col
                Exit While
            End If
            nextColumnIndex += 1
        End While

        If nextColumn IsNot Nothing Then
            ' The current row is taken from SelectedItem, so this relies on selection following
            ' the current cell, which every navigation path here keeps by setting SelectedIndex.
            Dim currentItem = grid.SelectedItem
            Dim colIdx = grid.Columns.IndexOf(nextColumn)
            grid.CurrentCell = New DataGridCellInfo(currentItem, nextColumn)
            Dim rowIdx = grid.Items.IndexOf(currentItem)
            FocusAndEditCell(grid, rowIdx, colIdx)
        Else
            Dim currentIndex = grid.Items.IndexOf(grid.SelectedItem)
            Dim nextRowIndex = currentIndex + 1
            If nextRowIndex < grid.Items.Count Then
                Dim firstEditableColumn As DataGridColumn = Nothing
                For Each col As DataGridColumn In grid.Columns
                    If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                        firstEditableColumn = col
                        Exit For
                    End If
                Next

                If firstEditableColumn IsNot Nothing Then
                    grid.SelectedIndex = nextRowIndex
                    Dim nextItem = grid.Items(nextRowIndex)
                    Dim colIdx = grid.Columns.IndexOf(firstEditableColumn)
                    grid.CurrentCell = New DataGridCellInfo(nextItem, firstEditableColumn)
                    FocusAndEditCell(grid, nextRowIndex, colIdx)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of NavigateToNextEditableCell: moves left past read-only or hidden columns, and from
    ''' the first editable column it wraps to the last editable column of the previous row. On the
    ''' first row it stops.
    ''' </summary>
    Private Sub NavigateToPreviousEditableCell(grid As DataGrid)
        Dim cellInfo As DataGridCellInfo = grid.CurrentCell
        If cellInfo.Column Is Nothing Then Return

        Dim prevColumnIndex As Integer = grid.Columns.IndexOf(cellInfo.Column) - 1

        Dim prevColumn As DataGridColumn = Nothing
        While prevColumnIndex >= 0
            Dim col = grid.Columns(prevColumnIndex)
            If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                prevColumn = col
                Exit While
            End If
            prevColumnIndex -= 1
        End While

        If prevColumn IsNot Nothing Then
            Dim currentItem = grid.SelectedItem
            Dim colIdx = grid.Columns.IndexOf(prevColumn)
            grid.CurrentCell = New DataGridCellInfo(currentItem, prevColumn)
            Dim rowIdx = grid.Items.IndexOf(currentItem)
            FocusAndEditCell(grid, rowIdx, colIdx)
        Else
            Dim currentIndex = grid.Items.IndexOf(grid.SelectedItem)
            Dim prevRowIndex = currentIndex - 1
            If prevRowIndex >= 0 Then
                Dim lastEditableColumn As DataGridColumn = Nothing
                For i As Integer = grid.Columns.Count - 1 To 0 Step -1
                    Dim col = grid.Columns(i)
                    If Not col.IsReadOnly AndAlso col.Visibility = Visibility.Visible Then
                        lastEditableColumn = col
                        Exit For
                    End If
                Next

                If lastEditableColumn IsNot Nothing Then
                    grid.SelectedIndex = prevRowIndex
                    Dim prevItem = grid.Items(prevRowIndex)
                    Dim colIdx = grid.Columns.IndexOf(lastEditableColumn)
                    grid.CurrentCell = New DataGridCellInfo(prevItem, lastEditableColumn)
                    FocusAndEditCell(grid, prevRowIndex, colIdx)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' direction is -1 for up and +1 for down. The column stays the same, and a move past the first
    ''' or last row is ignored.
    ''' </summary>
    Private Sub NavigateToVerticalCell(grid As DataGrid, direction As Integer)
        Dim cellInfo As DataGridCellInfo = grid.CurrentCell
        If cellInfo.Column Is Nothing Then Return

        Dim currentColumn = cellInfo.Column
        Dim nextRowIndex As Integer = grid.Items.IndexOf(grid.SelectedItem) + direction

        If nextRowIndex >= 0 AndAlso nextRowIndex < grid.Items.Count Then
            grid.SelectedIndex = nextRowIndex
            Dim nextItem = grid.Items(nextRowIndex)
            Dim colIdx = grid.Columns.IndexOf(currentColumn)
            grid.CurrentCell = New DataGridCellInfo(nextItem, currentColumn)
            FocusAndEditCell(grid, nextRowIndex, colIdx)
        End If
    End Sub

    ''' <summary>
    ''' Rows and cells may be virtualized, so their containers can be Nothing until realized. Each
    ''' miss forces layout and scrolls the target into view, then tries again. It still returns
    ''' Nothing if the cell cannot be produced, and callers skip focusing in that case.
    ''' </summary>
    Private Function GetCell(grid As DataGrid, ByVal rowIdx As Integer, ByVal colIdx As Integer) As DataGridCell
        Dim row = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        If row Is Nothing Then
            grid.UpdateLayout()
            ' ScrollIntoView realizes the row container, and UpdateLayout before it settles any
            ' pending changes so the index lookup matches the current items.
            grid.ScrollIntoView(grid.Items(rowIdx))
            row = TryCast(grid.ItemContainerGenerator.ContainerFromIndex(rowIdx), DataGridRow)
        End If

        If row IsNot Nothing Then
            Dim presenter = FindVisualChild(Of DataGridCellsPresenter)(row)
            ' A newly realized row may not have built its cell presenter yet; one layout pass on
            ' the row creates it.
            If presenter Is Nothing Then
                row.UpdateLayout()
                presenter = FindVisualChild(Of DataGridCellsPresenter)(row)
            End If

            If presenter IsNot Nothing Then
                Dim cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(colIdx), DataGridCell)
                If cell Is Nothing Then
                    ' Scrolling to the column realizes a cell hidden by horizontal column
                    ' virtualization.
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
    ''' Also reached from the + key with Nothing arguments, so it must not depend on sender or e.
    ''' </summary>
    Private Sub Save_Click(sender As Object, ByVal e As RoutedEventArgs)
        ' Filter out empty rows before saving
        Dim emptyOrUnSavedRows = StonesCollection.Where(Function(s) String.IsNullOrWhiteSpace(s.StoneName)).ToList()
        For Each row In emptyOrUnSavedRows
            StonesCollection.Remove(row)
        Next

        ' Returns at the first invalid row, so DialogResult becomes True only when every row
        ' passes. Nos is checked only where the stone type requires it.
        For Each s In StonesCollection
            ' Enable validation for all cells before saving
            s.IsValidationActive = True

            Dim validationError As String = ""

            ' Same rules as the Enter check on the last column, except that the messages name the
            ' stone so the user can find the failing row.
            Dim selectedStone = BarcodeStoneRowViewModel.AllStones.FirstOrDefault(Function(st) st.StoneName.Equals(s.StoneName, StringComparison.OrdinalIgnoreCase))
            Dim isStoneNoRequired As Boolean = StoneNameCatalogService.IsStoneNoRequiredForStone(s.StoneName, If(selectedStone IsNot Nothing, selectedStone.StoneType, ""))

            If String.IsNullOrEmpty(s.StoneName) Then
                validationError = "Please select a Stone Name."
            ElseIf isStoneNoRequired AndAlso s.Nos <= 0 Then
                validationError = $"Stone Nos (quantity) for '{s.StoneName}' is required for this stone."
            ElseIf s.Cts <= 0 Then
                validationError = $"Cts (weight) for '{s.StoneName}' must be greater than zero."
            ElseIf s.PChg <= 0 Then
                validationError = $"Purchase Charge (PChg) for '{s.StoneName}' must be greater than zero."
            ElseIf s.SChg <= 0 Then
                validationError = $"Sales Charge (SChg) for '{s.StoneName}' must be greater than zero."
            ElseIf s.SChg < s.PChg Then
                validationError = $"Sales Charge (SChg) for '{s.StoneName}' cannot be less than Purchase Charge (PChg)."
            End If

            If Not String.IsNullOrEmpty(validationError) Then
                MessageBoxHelper.MsgBox(validationError, MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
        Next

        ' Closing with True is the signal for the caller to take StonesCollection.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, ByVal e As RoutedEventArgs)
        ' Returns False, so the caller keeps whatever stones it had before this window opened.
        Me.DialogResult = False
        Me.Close()
    End Sub


    ''' <summary>
    ''' Opens the dropdown as soon as the ComboBox is created, so choosing a stone needs no extra
    ''' click.
    ''' </summary>
    Private Sub ComboBox_Loaded(sender As Object, ByVal e As RoutedEventArgs)
        ' When a ComboBox inside the DataGrid loads, focus it and drop down the list
        Dim combo = TryCast(sender, ComboBox)
        If combo IsNot Nothing Then
            combo.Focus()
            combo.IsDropDownOpen = True
        End If
    End Sub

    ''' <summary>
    ''' Covers cells whose editing template is reused rather than reloaded, where ComboBox_Loaded
    ''' would not fire again.
    ''' </summary>
    Private Sub StonesGrid_PreparingCellForEdit(sender As Object, ByVal e As DataGridPreparingCellForEditEventArgs)
        ' When a cell enters edit mode, focus the control underneath (like a ComboBox)
        Dim combo = FindVisualChild(Of ComboBox)(e.EditingElement)
        If combo IsNot Nothing Then
            combo.Focus()
            combo.IsDropDownOpen = True
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search that tests each child before its descendants and returns the first match.
    ''' The starting element itself is never tested.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(depObj As DependencyObject) As T
        If depObj Is Nothing Then Return Nothing

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(depObj, i)
            Dim result = TryCast(child, T)
            If result IsNot Nothing Then Return result

            result = FindVisualChild(Of T)(child)
            If result IsNot Nothing Then Return result
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks up the visual tree, skipping the starting element itself, and returns Nothing at the
    ''' root. Only visual parents are followed, so the search stops at a popup's root.
    ''' </summary>
    Private Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
        Dim parentObject As DependencyObject = VisualTreeHelper.GetParent(child)
        If parentObject Is Nothing Then Return Nothing

        Dim parent = TryCast(parentObject, T)
        If parent IsNot Nothing Then Return parent
        Return FindVisualParent(Of T)(parentObject)
    End Function

    ''' <summary>
    ''' Runs for both commit and cancel, so validation display is turned on for every row the user
    ''' has edited.
    ''' </summary>
    Private Sub StonesGrid_RowEditEnding(sender As Object, e As DataGridRowEditEndingEventArgs) Handles StonesGrid.RowEditEnding
        Dim stoneVm = TryCast(e.Row.Item, BarcodeStoneRowViewModel)
        If stoneVm IsNot Nothing Then
            stoneVm.IsValidationActive = True

            If e.EditAction = DataGridEditAction.Commit AndAlso String.IsNullOrWhiteSpace(stoneVm.StoneName) Then
                ' Removal is deferred because the grid is still inside its edit transaction during
                ' this event; changing the collection here would conflict with that edit.
                Dispatcher.BeginInvoke(Sub()
                                           StonesCollection.Remove(stoneVm)
                                       End Sub, DispatcherPriority.Background)
            End If
        End If
    End Sub

End Class

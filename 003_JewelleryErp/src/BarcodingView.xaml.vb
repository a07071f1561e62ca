' Code-behind for the barcoding screen that turns keyboard and mouse gestures into calls on the
' BarcodingViewModel held in DataContext. The search box opens a purchase popup. Picking a
' purchase closes the popup and moves focus to the first pending item. Confirming a pending row or
' a barcoded tag opens the modal tag creation window on the same view model. Each handler casts
' DataContext again and does nothing when it is not a BarcodingViewModel. Each layout pass of the
' barcoded tags grid copies its column widths, visibility and scrollbar state onto the totals grid
' so the two stay aligned.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class BarcodingView

    Private Sub BarcodingView_Loaded(sender As Object, e As RoutedEventArgs)
        ' Set focus to search text box when view loads
        SearchTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Shared by every popup-opening gesture. Focus moves to the list only when the view model
    ''' reports the popup as open after the call, so a request that leaves it closed keeps focus in
    ''' the search box.
    ''' </summary>
    Private Sub TriggerPopup()
        Dim vm As BarcodingViewModel = TryCast(DataContext, BarcodingViewModel)
        If vm IsNot Nothing Then
            vm.ShowPurchasePopup()
            ' Set focus to listbox when popup opens
            If vm.IsPurchasePopupOpen Then
                PurchaseListBox.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs in the preview phase so these keys are consumed before the text box acts on them.
    ''' Marking them handled keeps Enter, Down or the plus keys from reaching the text box as input.
    ''' </summary>
    Private Sub SearchTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Support Enter key for opening popup
        If e.Key = Key.Enter Then
            TriggerPopup()
            e.Handled = True
        ElseIf e.Key = Key.Add Then
            ' Also support the numeric keypad "+" key
            TriggerPopup()
            e.Handled = True
        ElseIf CInt(e.Key) = 141 AndAlso (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
            ' Support Shift+OemPlus for "+" key
            TriggerPopup()
            e.Handled = True
        ElseIf e.Key = Key.Down Then
            ' Support Down arrow key to open popup
            TriggerPopup()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Works on the composed character rather than the physical key, so any layout that produces
    ''' "+" opens the popup. Handling it also keeps "+" out of the search text.
    ''' </summary>
    Private Sub SearchTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' Support "+" character for opening popup (handles all keyboard layouts)
        If e.Text = "+" Then
            TriggerPopup()
            e.Handled = True
        End If
    End Sub
    
    Private Sub PurchaseListBox_KeyDown(sender As Object, e As KeyEventArgs)
        ' Support Enter key for selecting purchase from listbox
        If e.Key = Key.Enter Then
            SelectPurchaseFromListBox()
            e.Handled = True
        End If
    End Sub

    Private Sub PurchaseListBox_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' Support double-click for selecting purchase from listbox
        SelectPurchaseFromListBox()
    End Sub
    
    ''' <summary>
    ''' Walks up from the clicked visual to an enclosing ListBoxItem. Clicks on empty list space or
    ''' anything outside an item find none and select nothing. This relies on SelectedItem already
    ''' pointing at the clicked item by the time the button is released.
    ''' </summary>
    Private Sub PurchaseListBox_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ' Support single click for selecting purchase from listbox
        Dim source As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        While source IsNot Nothing AndAlso Not TypeOf source Is ListBoxItem
            source = VisualTreeHelper.GetParent(source)
        End While

        If source IsNot Nothing Then
            SelectPurchaseFromListBox()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Sets SelectedPurchase before closing the popup. If the selected item is not a
    ''' PurchaseLookupItem, the cast yields Nothing and that is what gets assigned.
    ''' </summary>
    Private Sub SelectPurchaseFromListBox()
        Dim vm As BarcodingViewModel = TryCast(DataContext, BarcodingViewModel)
        If vm IsNot Nothing AndAlso PurchaseListBox.SelectedItem IsNot Nothing Then
            vm.SelectedPurchase = TryCast(PurchaseListBox.SelectedItem, PurchaseLookupItem)
            vm.IsPurchasePopupOpen = False

            ' Set focus to first row in pending items grid after selection
            If PendingItemsGrid.Items.Count > 0 Then
                PendingItemsGrid.SelectedIndex = 0
                ' Deferred at Background priority so the grid has finished its layout and
                ' generated row containers before focus is moved. Calling ContainerFromIndex right
                ' away could return Nothing.
                Dispatcher.BeginInvoke(Sub()
                                            PendingItemsGrid.Focus()
                                            ' Focuses the first cell when it can be found and
                                            ' falls back to the row itself, so keyboard navigation
                                            ' starts inside the grid either way.
                                            Dim firstRow As DataGridRow = TryCast(PendingItemsGrid.ItemContainerGenerator.ContainerFromIndex(0), DataGridRow)
                                            If firstRow IsNot Nothing Then
                                                Dim cell As DataGridCell = GetCell(PendingItemsGrid, firstRow, 0)
                                                If cell IsNot Nothing Then
                                                    cell.Focus()
                                                Else
                                                    firstRow.Focus()
                                                End If
                                            End If
                                        End Sub, DispatcherPriority.Background)
            End If
        End If
    End Sub

    Private Sub PendingItemsGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Marks exactly one row active, the one that is reference-equal to SelectedPendingItem, and
    ''' clears the flag on every other row before the tag window opens.
    ''' </summary>
    Private Sub ConfirmSelectedRow()
        Dim vm As BarcodingViewModel = TryCast(DataContext, BarcodingViewModel)
        If vm IsNot Nothing AndAlso vm.SelectedPendingItem IsNot Nothing Then
            ' Mark only the selected row as active
            For Each row In vm.PendingItems
                row.IsActiveRow = row Is vm.SelectedPendingItem
            Next
            
            ' Open tag creation window for the selected row
            ShowTagCreationWindow()
        End If
    End Sub
    
    ''' <summary>
    ''' Opens a modal dialog owned by the main window, so this call blocks until the dialog closes.
    ''' Both the pending-row path and the barcoded-tag path open the same window on the same view
    ''' model, so what it shows depends on the view model's current selection.
    ''' </summary>
    Private Sub ShowTagCreationWindow()
        Dim vm As BarcodingViewModel = TryCast(DataContext, BarcodingViewModel)
        If vm IsNot Nothing Then
            Dim tagWindow As New TagCreationWindow(vm) With {
                .Owner = Application.Current.MainWindow
            }
            tagWindow.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Uses the preview phase and marks Enter handled so the grid's own Enter handling does not run
    ''' and the selection stays on the row being confirmed.
    ''' </summary>
    Private Sub PendingItemsGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Confirm active cell on Enter at grid level
        If e.Key = Key.Enter Then
            ConfirmSelectedRow()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Only clicks that land inside a DataGridRow confirm. Clicks on headers or empty grid space
    ''' find no row ancestor and are ignored.
    ''' </summary>
    Private Sub PendingItemsGrid_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ' Confirm active cell on mouse click
        Dim source As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        While source IsNot Nothing AndAlso Not TypeOf source Is DataGridRow
            source = VisualTreeHelper.GetParent(source)
        End While

        If source IsNot Nothing Then
            ConfirmSelectedRow()
        End If
    End Sub

    Private Sub BarcodedTagsGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ' Reopen tag window for editing on double-click
        Dim source As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        While source IsNot Nothing AndAlso Not TypeOf source Is DataGridRow
            source = VisualTreeHelper.GetParent(source)
        End While

        If source IsNot Nothing Then
            ConfirmSelectedBarcodedRow()
        End If
    End Sub

    Private Sub BarcodedTagsGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Support Enter key for editing
        If e.Key = Key.Enter Then
            ConfirmSelectedBarcodedRow()
            e.Handled = True
        End If
    End Sub

    Private Sub ConfirmSelectedBarcodedRow()
        Dim vm As BarcodingViewModel = TryCast(DataContext, BarcodingViewModel)
        If vm IsNot Nothing AndAlso vm.SelectedBarcodedTag IsNot Nothing Then
            ' Reopen the tag creation window for editing
            ShowTagCreationWindow()
        End If
    End Sub
    
    ''' <summary>
    ''' Returns the cell at columnIndex in the given row, or Nothing. A row whose template has not
    ''' been applied yet gets ApplyTemplate so its cells presenter exists. A cell not generated yet,
    ''' for example when it is virtualized, is scrolled into view and looked up once more.
    ''' </summary>
    Private Function GetCell(grid As DataGrid, row As DataGridRow, columnIndex As Integer) As DataGridCell
        If row Is Nothing Then Return Nothing
        Dim presenter As DataGridCellsPresenter = FindVisualChild(Of DataGridCellsPresenter)(row)
        If presenter Is Nothing Then
            row.ApplyTemplate()
            presenter = FindVisualChild(Of DataGridCellsPresenter)(row)
        End If
        If presenter IsNot Nothing Then
            Dim cell As DataGridCell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(columnIndex), DataGridCell)
            If cell Is Nothing Then
                grid.ScrollIntoView(row.Item, grid.Columns(columnIndex))
                cell = TryCast(presenter.ItemContainerGenerator.ContainerFromIndex(columnIndex), DataGridCell)
            End If
            Return cell
        End If
        Return Nothing
    End Function
    
    ''' <summary>
    ''' Depth-first search in visual-tree order that returns the first descendant of type T, or
    ''' Nothing when there is none. The object passed in is never checked itself.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(obj As DependencyObject) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
            If child IsNot Nothing AndAlso TypeOf child Is T Then
                Return CType(child, T)
            Else
                Dim childOfChild As T = FindVisualChild(Of T)(child)
                If childOfChild IsNot Nothing Then Return childOfChild
            End If
        Next
        Return Nothing
    End Function

    Private Sub BarcodedTagsGrid_LayoutUpdated(sender As Object, e As EventArgs) Handles BarcodedTagsGrid.LayoutUpdated
        ' Synchronize totals grid column widths and visibility with barcoded tags grid
        SyncTotalsColumnWidths()
    End Sub
    
    ''' <summary>
    ''' Pairs columns by index and only covers the first Math.Min of the two column counts. Because
    ''' each width change triggers another layout pass, a property is written only when it actually
    ''' differs, which keeps LayoutUpdated from looping.
    ''' </summary>
    Private Sub SyncTotalsColumnWidths()
        If BarcodedTagsGrid IsNot Nothing AndAlso BarcodingTotalsGrid IsNot Nothing Then
            Dim columnCount = Math.Min(BarcodedTagsGrid.Columns.Count, BarcodingTotalsGrid.Columns.Count)
            For i As Integer = 0 To columnCount - 1
                Dim mainColumn = BarcodedTagsGrid.Columns(i)
                Dim totalColumn = BarcodingTotalsGrid.Columns(i)
                
                ' Sync visibility
                If totalColumn.Visibility <> mainColumn.Visibility Then
                    totalColumn.Visibility = mainColumn.Visibility
                End If
                
                ' Sync width
                If Math.Abs(totalColumn.ActualWidth - mainColumn.ActualWidth) > 0.5 Then
                    totalColumn.Width = New DataGridLength(mainColumn.ActualWidth)
                End If
            Next
            
            ' Sync scrollbar presence
            SyncTotalsScrollbar()
        End If
    End Sub
    
    ''' <summary>
    ''' Mirrors the main grid's computed vertical scrollbar state onto the totals grid. When the
    ''' main grid shows a scrollbar, the totals grid reserves the same space, so its columns line up
    ''' with the main grid's columns to the left of it.
    ''' </summary>
    Private Sub SyncTotalsScrollbar()
        Dim mainScrollViewer = FindScrollViewerForScrollbar(BarcodedTagsGrid)
        If mainScrollViewer IsNot Nothing AndAlso BarcodingTotalsGrid IsNot Nothing Then
            ' Show vertical scrollbar on totals grid if main grid has it
            If mainScrollViewer.ComputedVerticalScrollBarVisibility = Visibility.Visible Then
                ' Reserve space for scrollbar
                BarcodingTotalsGrid.SetValue(ScrollViewer.VerticalScrollBarVisibilityProperty, ScrollBarVisibility.Visible)
            Else
                ' Hide scrollbar to avoid extra space
                BarcodingTotalsGrid.SetValue(ScrollViewer.VerticalScrollBarVisibilityProperty, ScrollBarVisibility.Disabled)
            End If
        End If
    End Sub
    
    ''' <summary>
    ''' Returns the first ScrollViewer found depth-first below the grid. A Nothing result makes
    ''' SyncTotalsScrollbar do nothing.
    ''' </summary>
    Private Function FindScrollViewerForScrollbar(depObj As DependencyObject) As ScrollViewer
        If depObj Is Nothing Then Return Nothing
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(depObj, i)
            If TypeOf child Is ScrollViewer Then
                Return DirectCast(child, ScrollViewer)
            End If
            Dim result = FindScrollViewerForScrollbar(child)
            If result IsNot Nothing Then Return result
        Next
        Return Nothing
    End Function
End Class

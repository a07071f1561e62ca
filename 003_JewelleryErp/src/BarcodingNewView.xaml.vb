' Code-behind that routes keyboard and mouse input across a search box, a purchase popup list, a
' pending-items grid and a barcoded-tags grid, and keeps a totals grid lined up with the tags
' grid. Keys in the search box open the purchase popup through the view model. Picking a purchase
' closes the popup and moves focus to the first pending row. Confirming a pending row or a
' barcoded tag opens the modal tag window. All shared state sits in the DataContext, fetched by
' TryCast on each call, so nothing happens unless it is a BarcodingViewModel. Each layout pass of
' the tags grid copies its column widths, column visibility and scrollbar state to the totals
' grid.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Public Class Barcoding_newView

    ''' <summary>
    ''' Puts keyboard focus in the search box so the first keystrokes reach it.
    ''' </summary>
    Private Sub BarcodingView_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SearchTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Focus moves into the list only if the view model actually opened the popup, so the arrow
    ''' keys and Enter then act on the list.
    ''' </summary>
    Private Sub TriggerPopup()
        Dim vm As BarcodingViewModel = TryCast(DataContext, BarcodingViewModel)
        If vm IsNot Nothing Then
            vm.ShowPurchasePopup()
            If vm.IsPurchasePopupOpen Then
                PurchaseListBox.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enter, numpad plus, Shift+OemPlus or Down opens the popup. Marking the key handled stops the
    ''' text box from also processing it.
    ''' </summary>
    Private Sub SearchTextBox_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Enter OrElse e.Key = Key.Add OrElse (e.Key = Key.OemPlus AndAlso (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift) OrElse e.Key = Key.Down Then
            TriggerPopup()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Also catches "+" when it arrives as text input, so the character never lands in the box.
    ''' </summary>
    Private Sub SearchTextBox_PreviewTextInput(ByVal sender As Object, ByVal e As TextCompositionEventArgs)
        If e.Text = "+" Then
            TriggerPopup()
            e.Handled = True
        End If
    End Sub

    Private Sub PurchaseListBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Enter Then
            SelectPurchaseFromListBox()
            e.Handled = True
        End If
    End Sub

    Private Sub PurchaseListBox_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        SelectPurchaseFromListBox()
    End Sub

    ''' <summary>
    ''' Walks up from the clicked element to an enclosing ListBoxItem. Clicks on the scrollbar or on
    ''' empty space find none and are ignored. By button-up, the mouse-down has already changed
    ''' SelectedItem to the clicked item.
    ''' </summary>
    Private Sub PurchaseListBox_PreviewMouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim original As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        While original IsNot Nothing AndAlso Not (TypeOf original Is ListBoxItem)
            original = VisualTreeHelper.GetParent(original)
        End While
        If original IsNot Nothing Then
            SelectPurchaseFromListBox()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' TryCast leaves SelectedPurchase as Nothing if the selected item is not a PurchaseLookupItem.
    ''' Row 0 is selected only when the grid has rows.
    ''' </summary>
    Private Sub SelectPurchaseFromListBox()
        Dim vm As BarcodingViewModel = TryCast(DataContext, BarcodingViewModel)
        If vm IsNot Nothing AndAlso PurchaseListBox.SelectedItem IsNot Nothing Then
            vm.SelectedPurchase = TryCast(PurchaseListBox.SelectedItem, PurchaseLookupItem)
            vm.IsPurchasePopupOpen = False
            If PendingItemsGrid.Items.Count > 0 Then
                PendingItemsGrid.SelectedIndex = 0
                ' Focus is deferred at Background priority so the grid can generate row containers
                ' for the newly loaded items first. Run at once, ContainerFromIndex could return
                ' Nothing. If the first cell cannot be found, focus goes to the row instead.
                Dispatcher.BeginInvoke(New Action(Sub()
                                                      PendingItemsGrid.Focus()
                                                      Dim container As DataGridRow = TryCast(PendingItemsGrid.ItemContainerGenerator.ContainerFromIndex(0), DataGridRow)
                                                      If container IsNot Nothing Then
                                                          Dim cell = GetCell(PendingItemsGrid, container, 0)
                                                          If cell IsNot Nothing Then
                                                              cell.Focus()
                                                          Else
                                                              container.Focus()
                                                          End If
                                                      End If
                                                  End Sub), System.Windows.Threading.DispatcherPriority.Background)
            End If
        End If
    End Sub

    Private Sub PendingItemsGrid_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Sets IsActiveRow on each pending item by reference comparison, so only the selected item
    ''' carries the flag when the window opens.
    ''' </summary>
    Private Sub ConfirmSelectedRow()
        Dim vm As BarcodingViewModel = TryCast(DataContext, BarcodingViewModel)
        If vm IsNot Nothing AndAlso vm.SelectedPendingItem IsNot Nothing Then
            For Each item In vm.PendingItems
                item.IsActiveRow = (item Is vm.SelectedPendingItem)
            Next
            ShowTagCreationWindow()
        End If
    End Sub

    ''' <summary>
    ''' The window shares this view model and is owned by the application's main window. ShowDialog
    ''' blocks until it closes.
    ''' </summary>
    Private Sub ShowTagCreationWindow()
        Dim vm As BarcodingViewModel = TryCast(DataContext, BarcodingViewModel)
        If vm IsNot Nothing Then
            Dim win As New TagCreationWindow(vm) With {
                .Owner = Application.Current.MainWindow
            }
            win.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' PreviewKeyDown catches Enter before the DataGrid handles it. Marking it handled keeps the
    ''' DataGrid's default Enter handling from moving the selection down a row.
    ''' </summary>
    Private Sub PendingItemsGrid_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ConfirmSelectedRow()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Clicks on headers or empty grid space have no DataGridRow ancestor and do nothing. Unlike
    ''' Enter, this event is not marked handled.
    ''' </summary>
    Private Sub PendingItemsGrid_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim original As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        While original IsNot Nothing AndAlso Not (TypeOf original Is DataGridRow)
            original = VisualTreeHelper.GetParent(original)
        End While
        If original IsNot Nothing Then
            ConfirmSelectedRow()
        End If
    End Sub

    Private Sub BarcodedTagsGrid_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim original As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        While original IsNot Nothing AndAlso Not (TypeOf original Is DataGridRow)
            original = VisualTreeHelper.GetParent(original)
        End While
        If original IsNot Nothing Then
            ConfirmSelectedBarcodedRow()
        End If
    End Sub

    Private Sub BarcodedTagsGrid_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ConfirmSelectedBarcodedRow()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Needs only SelectedBarcodedTag and leaves the IsActiveRow flags unchanged.
    ''' </summary>
    Private Sub ConfirmSelectedBarcodedRow()
        Dim vm As BarcodingViewModel = TryCast(DataContext, BarcodingViewModel)
        If vm IsNot Nothing AndAlso vm.SelectedBarcodedTag IsNot Nothing Then
            ShowTagCreationWindow()
        End If
    End Sub

    ''' <summary>
    ''' If the cells presenter is not in the visual tree yet, ApplyTemplate builds it. If the cell
    ''' container is virtualised away, ScrollIntoView realises the column and the lookup is retried.
    ''' Returns Nothing if either step still fails.
    ''' </summary>
    Private Function GetCell(ByVal grid As DataGrid, ByVal row As DataGridRow, ByVal columnIndex As Integer) As DataGridCell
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
    ''' Depth-first pre-order search. Each child is tested before its subtree, so the first match on
    ''' the leftmost branch wins. Returns Nothing when there is no match.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(ByVal obj As DependencyObject) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
            If child IsNot Nothing AndAlso TypeOf child Is T Then
                Return CType(child, T)
            End If
            Dim childOfChild As T = FindVisualChild(Of T)(child)
            If childOfChild IsNot Nothing Then
                Return childOfChild
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' LayoutUpdated fires after every layout pass, so the totals grid follows any resize of the
    ''' tags columns.
    ''' </summary>
    Private Sub BarcodedTagsGrid_LayoutUpdated(ByVal sender As Object, ByVal e As EventArgs) Handles BarcodedTagsGrid.LayoutUpdated
        SyncTotalsColumnWidths()
    End Sub

    ''' <summary>
    ''' Columns are paired by index up to the shorter column count, and extra columns in either grid
    ''' are left alone. Widths are written only when they differ by more than 0.5, so a pass that
    ''' changes nothing does not start another layout. For example, 120.3 against 120.0 is skipped,
    ''' while 121 against 120 sets a fixed width of 121.
    ''' </summary>
    Private Sub SyncTotalsColumnWidths()
        Dim tagsGrid As DataGrid = Me.BarcodedTagsGrid
        Dim totalsGrid As DataGrid = Me.BarcodingTotalsGrid
        If tagsGrid Is Nothing OrElse totalsGrid Is Nothing Then Return
        Dim tagCols = tagsGrid.Columns
        Dim totalCols = totalsGrid.Columns
        Dim count As Integer = Math.Min(tagCols.Count, totalCols.Count)
        Dim i As Integer = 0
        While i < count
            Dim tagCol = tagCols(i)
            Dim totalCol = totalCols(i)
            If totalCol.Visibility <> tagCol.Visibility Then
                totalCol.Visibility = tagCol.Visibility
            End If
            If Math.Abs(totalCol.ActualWidth - tagCol.ActualWidth) > 0.5 Then
                totalCol.Width = New DataGridLength(tagCol.ActualWidth)
            End If
            i += 1
        End While
        SyncTotalsScrollbar()
    End Sub

    ''' <summary>
    ''' Mirrors the tags grid's computed vertical scrollbar. A visible bar reserves the same width
    ''' in the totals grid, which keeps the right-hand columns aligned. Disabled reserves none.
    ''' </summary>
    Private Sub SyncTotalsScrollbar()
        If BarcodedTagsGrid Is Nothing OrElse BarcodingTotalsGrid Is Nothing Then Return
        Dim tagsScrollViewer As ScrollViewer = FindScrollViewerForScrollbar(BarcodedTagsGrid)
        If tagsScrollViewer Is Nothing Then Return
        If tagsScrollViewer.ComputedVerticalScrollBarVisibility = Visibility.Visible Then
            Me.BarcodingTotalsGrid.SetValue(ScrollViewer.VerticalScrollBarVisibilityProperty, ScrollBarVisibility.Visible)
        Else
            Me.BarcodingTotalsGrid.SetValue(ScrollViewer.VerticalScrollBarVisibilityProperty, ScrollBarVisibility.Disabled)
        End If
    End Sub

    ''' <summary>
    ''' Same depth-first search as FindVisualChild, specialised to return the first ScrollViewer
    ''' found.
    ''' </summary>
    Private Function FindScrollViewerForScrollbar(ByVal depObj As DependencyObject) As ScrollViewer
        If depObj Is Nothing Then Return Nothing
        Dim i As Integer = 0
        While i < VisualTreeHelper.GetChildrenCount(depObj)
            Dim child As DependencyObject = VisualTreeHelper.GetChild(depObj, i)
            If TypeOf child Is ScrollViewer Then
                Return CType(child, ScrollViewer)
            End If
            Dim result As ScrollViewer = FindScrollViewerForScrollbar(child)
            If result IsNot Nothing Then
                Return result
            End If
            i += 1
        End While
        Return Nothing
    End Function

End Class

Imports System.Windows.Controls.Primitives

Namespace Controls

    ''' <summary>
    ''' Settings for list grids:
    '''   - ShowColumnSettingsMenuItem: right-clicking a column header opens a menu whose "Column
    '''     settings" item lists every column with a tick; unticking one hides that column.
    '''   - ShowMenuWhenHeaderTapped: the same menu also opens on a plain (left) click of a header,
    '''     which then does not sort.
    '''   - EnableCellCopy: Ctrl+C copies the value of the current cell rather than whole rows.
    ''' </summary>
    Public Class DataGridHelper

        Public Shared ReadOnly ShowColumnSettingsMenuItemProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("ShowColumnSettingsMenuItem", GetType(Boolean), GetType(DataGridHelper),
            New PropertyMetadata(False, AddressOf OnShowColumnSettingsMenuItemChanged))

        ''' <summary>
        ''' This setting has no change callback. It is read only inside Grid_PreviewMouseUp, so it
        ''' matters only while ShowColumnSettingsMenuItem is True.
        ''' </summary>
        Public Shared ReadOnly ShowMenuWhenHeaderTappedProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("ShowMenuWhenHeaderTapped", GetType(Boolean), GetType(DataGridHelper),
            New PropertyMetadata(False))

        Public Shared ReadOnly EnableCellCopyProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("EnableCellCopy", GetType(Boolean), GetType(DataGridHelper),
            New PropertyMetadata(False, AddressOf OnEnableCellCopyChanged))

        Public Shared Function GetShowColumnSettingsMenuItem(element As DependencyObject) As Boolean
            Return CBool(element.GetValue(ShowColumnSettingsMenuItemProperty))
        End Function

        Public Shared Sub SetShowColumnSettingsMenuItem(element As DependencyObject, value As Boolean)
            element.SetValue(ShowColumnSettingsMenuItemProperty, value)
        End Sub

        Public Shared Function GetShowMenuWhenHeaderTapped(element As DependencyObject) As Boolean
            Return CBool(element.GetValue(ShowMenuWhenHeaderTappedProperty))
        End Function

        Public Shared Sub SetShowMenuWhenHeaderTapped(element As DependencyObject, value As Boolean)
            element.SetValue(ShowMenuWhenHeaderTappedProperty, value)
        End Sub

        Public Shared Function GetEnableCellCopy(element As DependencyObject) As Boolean
            Return CBool(element.GetValue(EnableCellCopyProperty))
        End Function

        Public Shared Sub SetEnableCellCopy(element As DependencyObject, value As Boolean)
            element.SetValue(EnableCellCopyProperty, value)
        End Sub

        Private Shared Sub OnShowColumnSettingsMenuItemChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim grid = TryCast(d, DataGrid)
            If grid Is Nothing Then Return
            ' The handler is removed before it is added, so the grid never carries it twice.
            RemoveHandler grid.PreviewMouseUp, AddressOf Grid_PreviewMouseUp
            If CBool(e.NewValue) Then AddHandler grid.PreviewMouseUp, AddressOf Grid_PreviewMouseUp
        End Sub

        Private Shared Sub OnEnableCellCopyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim grid = TryCast(d, DataGrid)
            If grid Is Nothing Then Return
            RemoveHandler grid.PreviewKeyDown, AddressOf Grid_PreviewKeyDown
            If CBool(e.NewValue) Then AddHandler grid.PreviewKeyDown, AddressOf Grid_PreviewKeyDown
        End Sub

        Private Shared Sub Grid_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs)
            Dim grid = DirectCast(sender, DataGrid)
            ' The right button always goes on, and the left button goes on only when
            ' ShowMenuWhenHeaderTapped is set. A middle click or any other button returns here.
            If e.ChangedButton <> MouseButton.Right AndAlso
               Not (e.ChangedButton = MouseButton.Left AndAlso GetShowMenuWhenHeaderTapped(grid)) Then Return

            ' Walk up from what was clicked to its column header, if it is one.
            Dim node = TryCast(e.OriginalSource, DependencyObject)
            While node IsNot Nothing AndAlso Not TypeOf node Is DataGridColumnHeader
                ' Elements such as text runs inside a header are not Visuals, so their parent is
                ' found through the logical tree.
                node = If(TypeOf node Is Visual, VisualTreeHelper.GetParent(node), LogicalTreeHelper.GetParent(node))
            End While
            Dim header = TryCast(node, DataGridColumnHeader)
            ' Clicks outside any header, or on a header with no Column, leave the grid's normal
            ' behaviour untouched.
            If header Is Nothing OrElse header.Column Is Nothing Then Return

            Dim settings As New MenuItem With {.Header = "Column settings"}
            For Each column In grid.Columns
                Dim col = column
                ' The tick reflects Visibility when the menu opens. A Hidden column shows
                ' unticked, and ticking it sets it to Visible.
                Dim item As New MenuItem With {
                    .Header = If(col.Header, "").ToString(),
                    .IsCheckable = True,
                    .IsChecked = (col.Visibility = Visibility.Visible),
                    .StaysOpenOnClick = True}
                ' A checkable MenuItem flips IsChecked before it raises Click, so the handler
                ' reads the new state.
                AddHandler item.Click, Sub() col.Visibility = If(item.IsChecked, Visibility.Visible, Visibility.Collapsed)
                settings.Items.Add(item)
            Next
            ' A new menu is built on every click, so it always lists the grid's current columns
            ' and their visibility.
            Dim menu As New ContextMenu With {.PlacementTarget = header}
            menu.Items.Add(settings)
            menu.IsOpen = True
            ' Marking the preview event handled stops the header from processing the click itself,
            ' which is what keeps a left click from sorting.
            e.Handled = True
        End Sub

        Private Shared Sub Grid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
            ' Modifiers must be exactly Control, so Ctrl+Shift+C and other combinations fall
            ' through to the grid's own copy.
            If e.Key <> Key.C OrElse Keyboard.Modifiers <> ModifierKeys.Control Then Return
            Dim cell = DirectCast(sender, DataGrid).CurrentCell
            If cell.Column Is Nothing OrElse cell.Item Is Nothing Then Return
            ' The column supplies its clipboard value for the current row's item. Nothing becomes
            ' an empty string on the clipboard.
            Dim value = cell.Column.OnCopyingCellClipboardContent(cell.Item)
            Clipboard.SetText(If(value, "").ToString())
            ' Handling the key keeps the grid's built-in copy of whole rows from running after the
            ' cell value is set.
            e.Handled = True
        End Sub

    End Class

End Namespace

' A WPF search box that filters an ItemsSource by the typed text and shows the matches in a popup
' list, where the user picks one by mouse or keyboard. SearchQuery and SelectedItem are two-way
' properties kept in step: picking an item writes its display text into the query, and editing the
' query so it no longer matches the selected item clears the selection. Each query change not
' caused by a pick runs FilterItems, which rebuilds the list and decides whether the popup opens.
' The shared _isSelectingItem flag silences the change handlers and FilterItems while one property
' is being written from the other, so the pair never loops. After a pick, a queued dispatcher call
' moves keyboard focus on to the next control.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Runtime.InteropServices
Imports System.Windows.Markup

Partial Public Class Searchbox

#Region "Dependency Properties"

    ''' <summary>
    ''' A new source re-filters the list with the current query but keeps the popup closed.
    ''' </summary>
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
        DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(Searchbox),
        New PropertyMetadata(Nothing, AddressOf OnItemsSourceChanged))

    ''' <summary>
    ''' Binds two-way by default; a change from outside the control pushes the item's display text
    ''' into SearchQuery.
    ''' </summary>
    Public Shared ReadOnly SelectedItemProperty As DependencyProperty =
        DependencyProperty.Register("SelectedItem", GetType(Object), GetType(Searchbox),
        New FrameworkPropertyMetadata(Nothing,
                                      FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                      AddressOf OnSelectedItemChanged))

    Public Shared ReadOnly DisplayMemberPathProperty As DependencyProperty =
        DependencyProperty.Register("DisplayMemberPath", GetType(String), GetType(Searchbox),
        New PropertyMetadata(String.Empty))

    Public Shared ReadOnly SecondaryMemberPathProperty As DependencyProperty =
        DependencyProperty.Register("SecondaryMemberPath", GetType(String), GetType(Searchbox),
        New PropertyMetadata(String.Empty))

    Public Shared ReadOnly ImageMemberPathProperty As DependencyProperty =
        DependencyProperty.Register("ImageMemberPath", GetType(String), GetType(Searchbox),
        New PropertyMetadata(String.Empty))

    Public Shared ReadOnly WatermarkProperty As DependencyProperty =
        DependencyProperty.Register("Watermark", GetType(String), GetType(Searchbox),
        New PropertyMetadata(String.Empty, AddressOf OnWatermarkChanged))

    ''' <summary>
    ''' Binds two-way by default; a change that is not part of a pick may clear a mismatched
    ''' selection and then re-filters.
    ''' </summary>
    Public Shared ReadOnly SearchQueryProperty As DependencyProperty =
        DependencyProperty.Register("SearchQuery", GetType(String), GetType(Searchbox),
        New FrameworkPropertyMetadata(String.Empty,
                                      FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                      AddressOf OnSearchQueryChanged))

    ''' <summary>
    ''' Only the Upper value is acted on here, when an item's display text is copied into
    ''' SearchQuery.
    ''' </summary>
    Public Shared ReadOnly CharacterCasingProperty As DependencyProperty =
        DependencyProperty.Register("CharacterCasing", GetType(System.Windows.Controls.CharacterCasing), GetType(Searchbox),
        New PropertyMetadata(System.Windows.Controls.CharacterCasing.Normal))

    ''' <summary>
    ''' When True, focusing or clicking the box lists every item; when False, the popup opens only
    ''' from a non-empty query, the Down key or the magnifier.
    ''' </summary>
    Public Shared ReadOnly OpenOnFocusProperty As DependencyProperty =
        DependencyProperty.Register("OpenOnFocus", GetType(Boolean), GetType(Searchbox),
        New PropertyMetadata(True))

#End Region

#Region "Public Properties"

    Public Property ItemsSource As IEnumerable
        Get
            Return CType(GetValue(ItemsSourceProperty), IEnumerable)
        End Get
        Set(value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public Property SelectedItem As Object
        Get
            Return GetValue(SelectedItemProperty)
        End Get
        Set(value As Object)
            SetValue(SelectedItemProperty, value)
        End Set
    End Property

    Public Property DisplayMemberPath As String
        Get
            Return CStr(GetValue(DisplayMemberPathProperty))
        End Get
        Set(value As String)
            SetValue(DisplayMemberPathProperty, value)
        End Set
    End Property

    Public Property SecondaryMemberPath As String
        Get
            Return CStr(GetValue(SecondaryMemberPathProperty))
        End Get
        Set(value As String)
            SetValue(SecondaryMemberPathProperty, value)
        End Set
    End Property

    Public Property ImageMemberPath As String
        Get
            Return CStr(GetValue(ImageMemberPathProperty))
        End Get
        Set(value As String)
            SetValue(ImageMemberPathProperty, value)
        End Set
    End Property

    Public Property Watermark As String
        Get
            Return CStr(GetValue(WatermarkProperty))
        End Get
        Set(value As String)
            SetValue(WatermarkProperty, value)
        End Set
    End Property

    Public Property SearchQuery As String
        Get
            Return CStr(GetValue(SearchQueryProperty))
        End Get
        Set(value As String)
            SetValue(SearchQueryProperty, value)
        End Set
    End Property

    Public Property CharacterCasing As System.Windows.Controls.CharacterCasing
        Get
            Return CType(GetValue(CharacterCasingProperty), System.Windows.Controls.CharacterCasing)
        End Get
        Set(value As System.Windows.Controls.CharacterCasing)
            SetValue(CharacterCasingProperty, value)
        End Set
    End Property

    Public Property OpenOnFocus As Boolean
        Get
            Return CBool(GetValue(OpenOnFocusProperty))
        End Get
        Set(value As Boolean)
            SetValue(OpenOnFocusProperty, value)
        End Set
    End Property

#End Region


    ''' <summary>
    ''' True while the code writes SelectedItem and SearchQuery as a pair; both change handlers and
    ''' FilterItems return at once while it is set.
    ''' </summary>
    Private _isSelectingItem As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Dependency Property Changed Handlers"

    Private Shared Sub OnItemsSourceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = CType(d, Searchbox)
        ' Passes openPopup False and showAll False, so swapping the source never opens the popup
        ' by itself.
        control.FilterItems(False, False)
    End Sub

    Private Shared Sub OnSelectedItemChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = CType(d, Searchbox)
        ' A write that is already part of a pick must not start a second round of updates.
        If control._isSelectingItem Then Return
        control._isSelectingItem = True

        If e.NewValue IsNot Nothing Then
            Dim newDisplayValue As String = control.GetDisplayValue(e.NewValue)
            ' Example: a display value of "Gold Ring" becomes "GOLD RING"; the later comparisons
            ' ignore case, so the selection still counts as matching the text.
            If control.CharacterCasing = System.Windows.Controls.CharacterCasing.Upper AndAlso
               Not String.IsNullOrEmpty(newDisplayValue) Then
                newDisplayValue = newDisplayValue.ToUpper()
            End If
            ' The flag is still set here, so OnSearchQueryChanged returns early and neither clears
            ' the new selection nor re-filters.
            control.SearchQuery = newDisplayValue
        Else
            control.SearchQuery = String.Empty
        End If

        control._isSelectingItem = False
    End Sub

    Private Shared Sub OnWatermarkChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    Private Shared Sub OnSearchQueryChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = CType(d, Searchbox)
        ' Query writes made during a pick leave the selection and the list alone.
        If control._isSelectingItem Then Return

        If control.SelectedItem IsNot Nothing Then
            Dim currentDisplayValue = control.GetDisplayValue(control.SelectedItem)
            Dim newQueryValue = If(e.NewValue Is Nothing, "", e.NewValue.ToString())
            ' Example: with "Ring" selected, typing "Rin" differs and clears the selection, while
            ' "RING" matches ignoring case and keeps it.
            If Not String.Equals(currentDisplayValue, newQueryValue, StringComparison.OrdinalIgnoreCase) Then
                ' Raising the flag stops OnSelectedItemChanged from blanking the text the user has
                ' just typed when the selection is cleared.
                control._isSelectingItem = True
                control.SelectedItem = Nothing
                control._isSelectingItem = False
            End If
        End If

        ' Opens only when the text box has focus and either OpenOnFocus is set or the query has
        ' text; FilterItems also requires at least one match.
        Dim shouldOpenPopup = control.SearchTextBox IsNot Nothing AndAlso control.SearchTextBox.IsFocused AndAlso
           (control.OpenOnFocus OrElse Not String.IsNullOrEmpty(control.SearchQuery))
        control.FilterItems(openPopup:=shouldOpenPopup)
    End Sub

#End Region


    ''' <summary>
    ''' Rebuilds the list shown in ResultsListBox from ItemsSource; openPopup asks for the popup
    ''' (still subject to focus and a non-empty result) and showAll skips the text test.
    ''' </summary>
    Private Sub FilterItems(Optional openPopup As Boolean = True, Optional showAll As Boolean = False)
        If _isSelectingItem Then Return

        ' With no source, the list is emptied and the popup closed.
        If ItemsSource Is Nothing Then
            If ResultsListBox IsNot Nothing Then ResultsListBox.ItemsSource = Nothing
            If ResultsPopup IsNot Nothing Then ResultsPopup.IsOpen = False
            Return
        End If

        ' Matching is a lowercase substring test on trimmed text, so "  RiN " matches "Gold ring".
        Dim searchText As String = If(SearchQuery, "").Trim().ToLower()

        ' When the query is just the selected item's display text, the full list is shown rather
        ' than narrowing to that one item, so reopening after a pick offers every choice.
        Dim isSelectionText As Boolean = SelectedItem IsNot Nothing AndAlso
            String.Equals(GetDisplayValue(SelectedItem).Trim(), If(SearchQuery, "").Trim(), StringComparison.OrdinalIgnoreCase)

        ' An empty query, or one starting with "-- all" once lowercased, also lists every item.
        Dim isShowingAll = showAll OrElse String.IsNullOrEmpty(searchText) OrElse searchText.StartsWith("-- all") OrElse isSelectionText

        ' A fresh list is built on each call and replaces the previous one in the ListBox.
        Dim filtered As New ArrayList()

        For Each item In ItemsSource
            ' Null entries are dropped in every mode.
            If item Is Nothing Then Continue For

            If isShowingAll Then
                filtered.Add(item)
            ElseIf TypeOf item Is String Then
                If CStr(item).ToLower().Contains(searchText) Then
                    filtered.Add(item)
                End If
            Else
                ' Example: with DisplayMemberPath "Name" and SecondaryMemberPath "Code", the query
                ' "r12" matches an item whose Code is "R12" even if its Name lacks it.
                Dim displayValue = GetDisplayValue(item).ToLower()
                Dim secondaryValue = GetSecondaryValue(item).ToLower()
                If displayValue.Contains(searchText) OrElse secondaryValue.Contains(searchText) Then
                    filtered.Add(item)
                End If
            End If
        Next

        If ResultsListBox IsNot Nothing Then
            ResultsListBox.ItemsSource = filtered
        End If

        ' A query with no matches closes the popup even when opening was asked for.
        If openPopup AndAlso SearchTextBox IsNot Nothing AndAlso SearchTextBox.IsFocused AndAlso filtered.Count > 0 Then
            If ResultsPopup IsNot Nothing Then ResultsPopup.IsOpen = True
        Else
            If ResultsPopup IsNot Nothing Then ResultsPopup.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Looks up text in order: Nothing gives empty, a String gives itself, no path gives ToString,
    ''' a DataRowView gives the named column with DBNull as empty, and any other object gives the
    ''' named public property read by reflection.
    ''' </summary>
    Private Function GetDisplayValue(item As Object) As String
        If item Is Nothing Then Return String.Empty
        If TypeOf item Is String Then Return item.ToString()
        If String.IsNullOrEmpty(DisplayMemberPath) Then Return item.ToString()

        If TypeOf item Is DataRowView Then
            Dim drv = CType(item, DataRowView)
            If drv.Row.Table.Columns.Contains(DisplayMemberPath) Then
                Dim val = drv(DisplayMemberPath)
                Return If(val IsNot Nothing AndAlso Not IsDBNull(val), val.ToString(), String.Empty)
            Else
                ' A column name that is missing falls back to ToString rather than empty, so the
                ' item still shows some text.
                Return item.ToString()
            End If
        Else
            ' GetProperty takes a single property name, matched case-sensitively; a dotted path
            ' finds nothing and falls back to ToString.
            Dim prop = item.GetType().GetProperty(DisplayMemberPath)
            If prop IsNot Nothing Then
                Dim val = prop.GetValue(item, Nothing)
                Return If(val IsNot Nothing, val.ToString(), String.Empty)
            Else
                Return item.ToString()
            End If
        End If
    End Function

    ''' <summary>
    ''' Same lookup as GetDisplayValue, but every miss returns empty, so a missing secondary path
    ''' never adds matches; plain strings have no secondary value.
    ''' </summary>
    Private Function GetSecondaryValue(item As Object) As String
        If item Is Nothing OrElse TypeOf item Is String Then Return String.Empty
        If String.IsNullOrEmpty(SecondaryMemberPath) Then Return String.Empty

        If TypeOf item Is DataRowView Then
            Dim drv = CType(item, DataRowView)
            If drv.Row.Table.Columns.Contains(SecondaryMemberPath) Then
                Dim val = drv(SecondaryMemberPath)
                Return If(val IsNot Nothing AndAlso Not IsDBNull(val), val.ToString(), String.Empty)
            Else
                Return String.Empty
            End If
        Else
            Dim prop = item.GetType().GetProperty(SecondaryMemberPath)
            If prop IsNot Nothing Then
                Dim val = prop.GetValue(item, Nothing)
                Return If(val IsNot Nothing, val.ToString(), String.Empty)
            Else
                Return String.Empty
            End If
        End If
    End Function


    ''' <summary>
    ''' Selecting all lets typing replace the old text; the list is reset to every item, but the
    ''' popup stays closed until a click, a keystroke or typing opens it.
    ''' </summary>
    Private Sub SearchTextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        If SearchTextBox IsNot Nothing Then
            SearchTextBox.SelectAll()
        End If
        FilterItems(False, True)
    End Sub

    ''' <summary>
    ''' On a click into an unfocused box, the click is swallowed so the TextBox does not place the
    ''' caret and undo SelectAll, and the box is focused in code instead.
    ''' </summary>
    Private Sub SearchTextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If SearchTextBox IsNot Nothing Then
            If Not SearchTextBox.IsKeyboardFocusWithin Then
                e.Handled = True
                SearchTextBox.Focus()
                ' Queued at Input priority so it runs after the focus change and the GotFocus
                ' handler have finished.
                Dispatcher.BeginInvoke(Sub()
                                           SearchTextBox.SelectAll()
                                           If OpenOnFocus Then FilterItems(True, True)
                                       End Sub, DispatcherPriority.Input)
            ElseIf OpenOnFocus Then
                Dispatcher.BeginInvoke(Sub() FilterItems(True, True), DispatcherPriority.Input)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With the popup open, Up and Down move the highlight with wraparound, Enter picks and Escape
    ''' closes; with it closed, Enter moves focus onward and Down reopens a non-empty list.
    ''' </summary>
    Private Sub SearchTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If ResultsPopup.IsOpen Then
            If e.Key = Key.Down Then
                e.Handled = True
                ' Example with 3 rows: Down from index 2 wraps to 0, and Down with nothing
                ' highlighted (index -1) goes to 0.
                If ResultsListBox.SelectedIndex < ResultsListBox.Items.Count - 1 Then
                    ResultsListBox.SelectedIndex += 1
                Else
                    ResultsListBox.SelectedIndex = 0
                End If
                ResultsListBox.ScrollIntoView(ResultsListBox.SelectedItem)
            ElseIf e.Key = Key.Up Then
                e.Handled = True
                ' Up from index 0 or from -1 goes to the last row, index 2 in a 3-row list.
                If ResultsListBox.SelectedIndex > 0 Then
                    ResultsListBox.SelectedIndex -= 1
                Else
                    ResultsListBox.SelectedIndex = ResultsListBox.Items.Count - 1
                End If
                ResultsListBox.ScrollIntoView(ResultsListBox.SelectedItem)
            ElseIf e.Key = Key.Enter Then
                e.Handled = True
                Dim selectedItem = ResultsListBox.SelectedItem
                ' Enter with no highlight takes the first match, so typing and then pressing Enter
                ' picks the top result.
                If selectedItem Is Nothing AndAlso ResultsListBox.Items.Count > 0 Then
                    selectedItem = ResultsListBox.Items(0)
                End If
                If selectedItem IsNot Nothing Then
                    SelectListBoxItem(selectedItem)
                Else
                    ' Reached when the popup is open but the list is empty; it behaves like Enter
                    ' with the popup closed.
                    ResultsPopup.IsOpen = False
                    Dispatcher.BeginInvoke(Sub()
                                               Dim request = New TraversalRequest(FocusNavigationDirection.Next)
                                               SearchTextBox.MoveFocus(request)
                                           End Sub, DispatcherPriority.Input)
                End If
            ElseIf e.Key = Key.Escape Then
                e.Handled = True
                ResultsPopup.IsOpen = False
            End If
        Else
            If e.Key = Key.Enter Then
                e.Handled = True
                Dispatcher.BeginInvoke(Sub()
                                           Dim request = New TraversalRequest(FocusNavigationDirection.Next)
                                           SearchTextBox.MoveFocus(request)
                                       End Sub, DispatcherPriority.Input)
            ElseIf e.Key = Key.Down Then
                If ResultsListBox.Items.Count > 0 Then
                    e.Handled = True
                    ResultsPopup.IsOpen = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A release anywhere inside a row walks up from the clicked element to its ListBoxItem and
    ''' picks its content; clicks outside any row find no item and do nothing.
    ''' </summary>
    Private Sub ResultsListBox_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim clickedElement = CType(e.OriginalSource, DependencyObject)
        Dim clickedItem = FindParent(Of ListBoxItem)(clickedElement)
        If clickedItem IsNot Nothing Then
            SelectListBoxItem(clickedItem.Content)
        End If
    End Sub

    ''' <summary>
    ''' Handles keys once focus is inside the list: Enter picks the highlighted row, and Escape
    ''' closes the popup and hands focus back to the text box.
    ''' </summary>
    Private Sub ResultsListBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            Dim item = ResultsListBox.SelectedItem
            If item IsNot Nothing Then
                SelectListBoxItem(item)
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            ResultsPopup.IsOpen = False
            SearchTextBox.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Recursive walk up the visual tree that starts at the parent, never the element itself, and
    ''' returns Nothing on reaching the root.
    ''' </summary>
    Private Function FindParent(Of T As DependencyObject)(child As DependencyObject) As T
        If child Is Nothing Then Return Nothing
        Dim parent = VisualTreeHelper.GetParent(child)
        If parent Is Nothing Then Return Nothing
        Dim typedParent = TryCast(parent, T)
        If typedParent IsNot Nothing Then Return typedParent
        Return FindParent(Of T)(parent)
    End Function

    ''' <summary>
    ''' Commits a pick, with the flag raised so that neither change handler runs; because of that,
    ''' the Upper casing is applied here as well.
    ''' </summary>
    Private Sub SelectListBoxItem(item As Object)
        _isSelectingItem = True
        SelectedItem = item
        SearchQuery = If(CharacterCasing = System.Windows.Controls.CharacterCasing.Upper,
                         GetDisplayValue(item).ToUpper(), GetDisplayValue(item))

        If ResultsPopup IsNot Nothing Then ResultsPopup.IsOpen = False
        If SearchTextBox IsNot Nothing Then
            ' Focusing the text box first makes the queued MoveFocus traverse from the box rather
            ' than from the list.
            SearchTextBox.Focus()
            SearchTextBox.CaretIndex = SearchTextBox.Text.Length
        End If

        _isSelectingItem = False

        If SearchTextBox IsNot Nothing Then
            ' Runs after the flag is cleared and the current input is processed, moving focus on
            ' as Tab would.
            Dispatcher.BeginInvoke(Sub()
                                       If SearchTextBox IsNot Nothing Then
                                           Dim request = New TraversalRequest(FocusNavigationDirection.Next)
                                           SearchTextBox.MoveFocus(request)
                                       End If
                                   End Sub, DispatcherPriority.Input)
        End If
    End Sub

    ''' <summary>
    ''' Closes the popup once keyboard focus has left both the control and the popup content.
    ''' </summary>
    Protected Overrides Sub OnLostKeyboardFocus(e As System.Windows.Input.KeyboardFocusChangedEventArgs)

        MyBase.OnLostKeyboardFocus(e)
        Dim newFocus = TryCast(e.NewFocus, DependencyObject)
        ' A null new focus also enters the check; IsKeyboardFocusWithin on both trees then
        ' confirms before closing.
        If newFocus Is Nothing OrElse (Not IsOrHasParent(newFocus, Me) AndAlso (ResultsPopup Is Nothing OrElse Not IsOrHasParent(newFocus, ResultsPopup))) Then
            Dim popupHasFocus As Boolean = False
            If ResultsPopup IsNot Nothing AndAlso ResultsPopup.Child IsNot Nothing Then
                popupHasFocus = ResultsPopup.Child.IsKeyboardFocusWithin
            End If
            If Not Me.IsKeyboardFocusWithin AndAlso Not popupHasFocus AndAlso ResultsPopup IsNot Nothing Then
                ResultsPopup.IsOpen = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Climbs from child using the visual parent, falling back to the logical parent where the
    ''' visual one is Nothing; the fallback lets the walk climb out of the popup's own visual tree
    ''' into the Popup element.
    ''' </summary>
    Private Function IsOrHasParent(child As DependencyObject, parent As DependencyObject) As Boolean
        If child Is Nothing OrElse parent Is Nothing Then Return False
        If child Is parent Then Return True

        Dim current = child
        While current IsNot Nothing
            If current Is parent Then Return True
            Dim nextParent = VisualTreeHelper.GetParent(current)
            If nextParent Is Nothing Then
                nextParent = LogicalTreeHelper.GetParent(current)
            End If
            current = nextParent
        End While
        Return False
    End Function

    ''' <summary>
    ''' Toggles the popup: if it is open, the click closes it; otherwise it focuses the box, filters
    ''' by the current query rather than showing all, and forces the popup open, even with an empty
    ''' list.
    ''' </summary>
    Private Sub Magnifier_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        e.Handled = True

        If ResultsPopup IsNot Nothing AndAlso ResultsPopup.IsOpen Then
            ResultsPopup.IsOpen = False
            Return
        End If

        If SearchTextBox IsNot Nothing Then SearchTextBox.Focus()
        FilterItems(True, False)

        If ResultsPopup IsNot Nothing Then ResultsPopup.IsOpen = True
    End Sub

End Class

Imports System.Windows.Controls.Primitives

''' <summary>
''' Attached settings for editable ComboBoxes:
'''   - FilterOnText: while the user types, the list shows only the items whose display text
'''     contains the typed text (ignoring case) and opens; closing the list shows all items again.
'''   - CommitAllOnTab: Tab pushes the typed text, the selected item and the selected value to
'''     their bound sources before focus moves on.
''' </summary>
Public Class ComboBoxTextBehavior

    Public Shared ReadOnly FilterOnTextProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("FilterOnText", GetType(Boolean), GetType(ComboBoxTextBehavior),
        New PropertyMetadata(False, AddressOf OnFilterOnTextChanged))

    Public Shared ReadOnly CommitAllOnTabProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("CommitAllOnTab", GetType(Boolean), GetType(ComboBoxTextBehavior),
        New PropertyMetadata(False, AddressOf OnCommitAllOnTabChanged))

    Public Shared Function GetFilterOnText(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(FilterOnTextProperty))
    End Function

    Public Shared Sub SetFilterOnText(element As DependencyObject, value As Boolean)
        element.SetValue(FilterOnTextProperty, value)
    End Sub

    Public Shared Function GetCommitAllOnTab(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(CommitAllOnTabProperty))
    End Function

    Public Shared Sub SetCommitAllOnTab(element As DependencyObject, value As Boolean)
        element.SetValue(CommitAllOnTabProperty, value)
    End Sub

    Private Shared Sub OnFilterOnTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim cmb = TryCast(d, ComboBox)
        If cmb Is Nothing Then Return
        cmb.RemoveHandler(TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf ComboBox_TextChanged))
        RemoveHandler cmb.DropDownClosed, AddressOf ComboBox_DropDownClosed
        If CBool(e.NewValue) Then
            cmb.AddHandler(TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf ComboBox_TextChanged))
            AddHandler cmb.DropDownClosed, AddressOf ComboBox_DropDownClosed
        End If
    End Sub

    Private Shared Sub OnCommitAllOnTabChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim cmb = TryCast(d, ComboBox)
        If cmb Is Nothing Then Return
        RemoveHandler cmb.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
        If CBool(e.NewValue) Then AddHandler cmb.PreviewKeyDown, AddressOf ComboBox_PreviewKeyDown
    End Sub

    ''' <summary>
    ''' Only typing filters: text that a chosen item puts in the box leaves the list as it is. A
    ''' list whose view cannot filter (a DataView) is left whole.
    ''' </summary>
    Private Shared Sub ComboBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim cmb = DirectCast(sender, ComboBox)
        If Not cmb.IsKeyboardFocusWithin OrElse Not cmb.Items.CanFilter Then Return
        Dim typed = cmb.Text
        If cmb.SelectedItem IsNot Nothing AndAlso ItemText(cmb, cmb.SelectedItem) = typed Then Return

        Dim editBox = TryCast(e.OriginalSource, TextBox)
        Dim caret = If(editBox Is Nothing, typed.Length, editBox.CaretIndex)
        If String.IsNullOrEmpty(typed) Then
            cmb.Items.Filter = Nothing
        Else
            cmb.Items.Filter = Function(item) ItemText(cmb, item).IndexOf(typed, StringComparison.OrdinalIgnoreCase) >= 0
        End If
        cmb.IsDropDownOpen = True
        ' Filtering out the selected item clears the selection, and with it the text: the typed
        ' text and the caret are put back.
        If cmb.Text <> typed Then
            cmb.Text = typed
            If editBox IsNot Nothing Then editBox.CaretIndex = Math.Min(caret, typed.Length)
        End If
    End Sub

    Private Shared Sub ComboBox_DropDownClosed(sender As Object, e As EventArgs)
        Dim cmb = DirectCast(sender, ComboBox)
        If cmb.Items.CanFilter Then cmb.Items.Filter = Nothing
    End Sub

    Private Shared Sub ComboBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Tab Then Return
        Dim cmb = DirectCast(sender, ComboBox)
        For Each prop In {ComboBox.TextProperty, Selector.SelectedItemProperty, Selector.SelectedValueProperty}
            Dim be = cmb.GetBindingExpression(prop)
            If be IsNot Nothing Then be.UpdateSource()
        Next
    End Sub

    ''' <summary>
    ''' The text the ComboBox shows for an item: its DisplayMemberPath field or property, or the
    ''' item itself.
    ''' </summary>
    Friend Shared Function ItemText(cmb As ComboBox, item As Object) As String
        If item Is Nothing Then Return ""
        If String.IsNullOrEmpty(cmb.DisplayMemberPath) Then Return item.ToString()
        Dim row = TryCast(item, DataRowView)
        If row IsNot Nothing Then Return row(cmb.DisplayMemberPath).ToString()
        Dim prop = item.GetType().GetProperty(cmb.DisplayMemberPath)
        Return If(prop Is Nothing, item.ToString(), System.Convert.ToString(prop.GetValue(item)))
    End Function

End Class

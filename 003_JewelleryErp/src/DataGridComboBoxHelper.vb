''' <summary>
''' IsHookedUp hooks an editable ComboBox in a DataGrid cell so that typing into it opens its
''' list, showing the items to pick from while the name is typed.
''' </summary>
Public Class DataGridComboBoxHelper

    Public Shared ReadOnly IsHookedUpProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsHookedUp", GetType(Boolean), GetType(DataGridComboBoxHelper),
        New PropertyMetadata(False, AddressOf OnIsHookedUpChanged))

    Public Shared Function GetIsHookedUp(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(IsHookedUpProperty))
    End Function

    Public Shared Sub SetIsHookedUp(element As DependencyObject, value As Boolean)
        element.SetValue(IsHookedUpProperty, value)
    End Sub

    Private Shared Sub OnIsHookedUpChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim cmb = TryCast(d, ComboBox)
        If cmb Is Nothing Then Return
        RemoveHandler cmb.PreviewTextInput, AddressOf ComboBox_PreviewTextInput
        If CBool(e.NewValue) Then AddHandler cmb.PreviewTextInput, AddressOf ComboBox_PreviewTextInput
    End Sub

    Private Shared Sub ComboBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        Dim cmb = DirectCast(sender, ComboBox)
        If Not cmb.IsDropDownOpen Then cmb.IsDropDownOpen = True
    End Sub

End Class

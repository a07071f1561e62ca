' Stand-in for MaterialDesignThemes' HintAssist.Hint: the hint text an input carries
' (kept as a value; plain WPF templates do not draw it).
Public Class HintAssist
    Public Shared ReadOnly HintProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Hint", GetType(Object), GetType(HintAssist), New PropertyMetadata(Nothing))

    Public Shared Function GetHint(element As DependencyObject) As Object
        Return element.GetValue(HintProperty)
    End Function

    Public Shared Sub SetHint(element As DependencyObject, value As Object)
        element.SetValue(HintProperty, value)
    End Sub
End Class

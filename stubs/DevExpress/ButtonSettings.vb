' Stand-in for DevExpress' ButtonSettings.DisplayMode attached setting (the views set it on a plain
' Button whose content is text, so the plain Button shows it as it is).
Public Enum ButtonDisplayMode
    Text
End Enum

Public Class ButtonSettings
    Public Shared ReadOnly DisplayModeProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("DisplayMode", GetType(ButtonDisplayMode), GetType(ButtonSettings),
                                            New PropertyMetadata(ButtonDisplayMode.Text))

    Public Shared Function GetDisplayMode(element As DependencyObject) As ButtonDisplayMode
        Return CType(element.GetValue(DisplayModeProperty), ButtonDisplayMode)
    End Function

    Public Shared Sub SetDisplayMode(element As DependencyObject, value As ButtonDisplayMode)
        element.SetValue(DisplayModeProperty, value)
    End Sub
End Class

' Stand-in for DevExpress' DXToolTip.ShowMode attached setting: Immediate shows the element's
' ToolTip with no initial delay.
Public Enum ToolTipShowMode
    [Default]   ' the plain WPF delay (unset)
    Immediate
End Enum

Public Class DXToolTip
    Public Shared ReadOnly ShowModeProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("ShowMode", GetType(ToolTipShowMode), GetType(DXToolTip),
                                            New PropertyMetadata(ToolTipShowMode.Default, AddressOf OnShowModeChanged))

    Public Shared Function GetShowMode(element As DependencyObject) As ToolTipShowMode
        Return CType(element.GetValue(ShowModeProperty), ToolTipShowMode)
    End Function

    Public Shared Sub SetShowMode(element As DependencyObject, value As ToolTipShowMode)
        element.SetValue(ShowModeProperty, value)
    End Sub

    Private Shared Sub OnShowModeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If CType(e.NewValue, ToolTipShowMode) = ToolTipShowMode.Immediate Then
            ToolTipService.SetInitialShowDelay(d, 0)
        End If
    End Sub
End Class

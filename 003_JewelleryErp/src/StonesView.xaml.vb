' Gives the stones form Enter-to-advance keyboard navigation and supplies two one-way converters
' for bindings on a stone name. Pressing Enter on a focused element other than a button moves
' focus forward, as Tab would. One converter maps the trimmed name to a brush from the catalogue
' service, and the other collapses the element when the name is blank.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Globalization

Public Class StonesView
    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim element = TryCast(Keyboard.FocusedElement, UIElement)
            ' Buttons are excluded so that Enter still presses them, and focus on anything that is
            ' not a UIElement is ignored.
            If element IsNot Nothing AndAlso Not TypeOf element Is Button Then
                Dim request As New TraversalRequest(FocusNavigationDirection.Next)
                element.MoveFocus(request)
                ' Marking the key handled at the preview stage stops the Enter from reaching the
                ' focused control itself.
                e.Handled = True
            End If
        End If
    End Sub
End Class

Public Class StoneNameToColorBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return StoneNameCatalogService.GetStoneColorBrush(If(value Is Nothing, "", value.ToString().Trim()))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Returning DoNothing leaves the source unchanged, so this converter only works from name
        ' to brush.
        Return Binding.DoNothing
    End Function
End Class

Public Class StoneNameToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(String.IsNullOrWhiteSpace(If(value Is Nothing, "", value.ToString().Trim())), Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

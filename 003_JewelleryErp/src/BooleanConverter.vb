' Five independent, stateless WPF value converters turn bound values into display text, visibility
' or an inverted flag. BooleanConverter shows Yes or No for a flag and reads those words back for
' editors. Three converters map null, empty or true values to Visible or Collapsed.
' InverseBooleanConverter flips a Boolean in both directions. No converter keeps state between
' calls, so one instance can serve any number of bindings.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

''' <summary>
''' Converts Boolean to "Yes"/"No" strings for display and the reverse for editors.
''' </summary>
Public Class BooleanConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A missing value displays as No, the same as False.
        If value Is Nothing Then Return "No"

        Dim boolValue As Boolean = False
        ' Integer and Long count as true only when exactly 1, so 2 or -1 show No; any other type,
        ' including a string such as "True", also shows No.
        If TypeOf value Is Boolean Then
            boolValue = CBool(value)
        ElseIf TypeOf value Is Integer Then
            boolValue = (CInt(value) = 1)
        ElseIf TypeOf value Is Long Then
            boolValue = (CLng(value) = 1)
        End If

        Return If(boolValue, "Yes", "No")
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim strValue = If(value Is Nothing, Nothing, value.ToString())
        ' Both Yes and True read back as True, and anything else, including null, gives False, so
        ' a displayed No round-trips to False.
        Return strValue = "Yes" OrElse strValue = "True"
    End Function
End Class

''' <summary>
''' Converts a null value to Visibility. 
''' Usage: Converter={StaticResource NullToVisibilityConverter}
''' Default: Null -> Collapsed, Not Null -> Visible.
''' Inverse: Use ConverterParameter="Inverse" to reverse behavior.
''' </summary>
Public Class NullToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim isNull = (value Is Nothing)
        ' Only the exact parameter text Inverse flips the mapping; a missing or different
        ' parameter keeps the default. An empty string value is not null, so by default it shows
        ' Visible.
        Dim paramStr = If(parameter Is Nothing, "", parameter.ToString())

        If paramStr = "Inverse" Then
            Return If(isNull, Visibility.Visible, Visibility.Collapsed)
        End If

        Return If(isNull, Visibility.Collapsed, Visibility.Visible)
    End Function
    ''' <summary>
    ''' This converter supports one-way bindings only, because writing back throws.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function


End Class


''' <summary>
''' Inverse of BooleanToVisibility. Returns Visible if string/null is empty, Collapsed otherwise.
''' </summary>
Public Class InverseBooleanToVisibilityConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Null and False show the element, while True or a non-empty string hide it. Any other
        ' type, such as an integer 0 or 5, falls through to Visible.
        If value Is Nothing Then Return Visibility.Visible
        If TypeOf value Is Boolean Then
            Return If(CBool(value), Visibility.Collapsed, Visibility.Visible)
        End If
        If TypeOf value Is String Then
            Return If(String.IsNullOrEmpty(CStr(value)), Visibility.Visible, Visibility.Collapsed)
        End If
        Return Visibility.Visible
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Converts a String (CaratNo) to Visibility.
''' Usage: Converter={StaticResource StringToVisibilityConverter}
''' </summary>
Public Class StringToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' TryCast gives Nothing for a non-string value such as an integer, so that value hides the
        ' element just as whitespace-only text does.
        Dim strVal = TryCast(value, String)
        If String.IsNullOrWhiteSpace(strVal) Then
            Return Visibility.Collapsed ' Hide the inner element/button
        End If
        Return Visibility.Visible ' Show the element/button
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Inverts a Boolean value.
''' </summary>
Public Class InverseBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Boolean Then
            Return Not CBool(value)
        End If
        ' A non-Boolean or null value gives True.
        Return True
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' ConvertBack mirrors Convert, so a two-way binding round-trips a Boolean unchanged
        ' through the flip.
        If TypeOf value Is Boolean Then
            Return Not CBool(value)
        End If
        Return True
    End Function
End Class

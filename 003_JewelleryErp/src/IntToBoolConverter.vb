Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

''' <summary>
''' Converts Integer to Boolean for RadioButton binding (mutually exclusive options).
''' </summary>
Public Class IntToBoolConverter
    Implements IValueConverter

    ''' <summary>
    ''' Shared instance for use without declaring a resource.
    ''' </summary>
    Public Shared ReadOnly Property Instance As New IntToBoolConverter()

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse parameter Is Nothing Then Return False
        ' Values are compared as text, so 2 matches the parameter "2" but not "02".
        Return value.ToString() = parameter.ToString()
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only a checked button writes back the parameter as an Integer. Unchecking writes
        ' nothing (the group's newly checked button sets the value); a parameter that is not a
        ' whole number returns 0.
        If TypeOf value Is Boolean AndAlso Not CBool(value) Then Return Binding.DoNothing
        If value IsNot Nothing AndAlso TypeOf value Is Boolean AndAlso CBool(value) = True Then
            Dim intVal As Integer
            If Integer.TryParse(parameter?.ToString(), intVal) Then
                Return intVal
            End If
        End If
        Return 0
    End Function
End Class

''' <summary>
''' Converts Integer to Visibility for Exemption panel display.
''' Returns Visible when value matches the parameter, Collapsed otherwise.
''' </summary>
Public Class IntToVisibilityConverter
    Implements IValueConverter

    Public Shared ReadOnly Property Instance As New IntToVisibilityConverter()

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse parameter Is Nothing Then Return Visibility.Collapsed
        ' Uses the same text comparison as IntToBoolConverter; Nothing on either side collapses.
        Return If(value.ToString() = parameter.ToString(), Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

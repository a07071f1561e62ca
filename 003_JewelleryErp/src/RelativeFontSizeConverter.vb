Imports System
Imports System.Globalization
Imports System.Windows.Data

Public Class RelativeFontSizeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim baseSize As Double = 12 ' Tamaño predeterminado en caso de error

        ' Intenta convertir el valor proporcionado a un número, si tiene éxito, lo asigna a baseSize
        If value IsNot Nothing AndAlso Double.TryParse(value.ToString(), NumberStyles.Any, CultureInfo.InvariantCulture, baseSize) Then
            ' With no parameter the size drops by one point, so 14 becomes 13.
            Dim adjustment As Double = -1.0 ' Valor de ajuste predeterminado

            ' Convierte el parámetro proporcionado a un número, si tiene éxito, lo asigna a adjustment
            If parameter IsNot Nothing Then
                ' When the parse fails, TryParse sets adjustment to 0. A parameter of "2" turns 14
                ' into 16; "-20" on 14 is clamped to 1.
                Double.TryParse(parameter.ToString(), NumberStyles.Any, CultureInfo.InvariantCulture, adjustment)
            End If

            ' Asegura que el tamaño de la fuente no sea inferior a 1
            Return Math.Max(1.0R, baseSize + adjustment) ' Devuelve el tamaño ajustado de la fuente, asegurándose de que no sea menor a 1
        End If

        ' Reached when value is Nothing or is not a number in invariant-culture format.
        Return 11.0R ' Tamaño predeterminado en caso de que falle la conversión
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

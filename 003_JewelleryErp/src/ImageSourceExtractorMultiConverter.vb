Imports System.Windows
Imports System.Reflection
Imports System.Windows.Data

''' <summary>
''' values holds the item first and a property name second. The parameter "Visibility" returns a
''' Visibility; otherwise the property's value is returned.
''' </summary>
Public Class ImageSourceExtractorMultiConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert

        ' Validar que exista el item y el path
        If values Is Nothing OrElse values.Length < 2 Then
            Return If(parameter?.ToString() = "Visibility", Visibility.Collapsed, Visibility.Visible)
        End If

        Dim item = values(0)
        Dim pathName As String = If(values(1)?.ToString(), "")
        ' This is an exact, case-sensitive match.
        Dim isVisibilityMode As Boolean = parameter?.ToString() = "Visibility"

        ' Caso 1: Si el item o el path viene vacío, ocultar o retornar vacío
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(pathName) Then
            ' A whitespace-only name counts as missing.
            Return If(isVisibilityMode, CObj(Visibility.Collapsed), Nothing)
        End If

        ' Caso 2: Intentar obtener la propiedad del objeto
        Dim propInfo = item.GetType().GetProperty(pathName)
        ' Only public properties are found, matched by exact case.
        If propInfo IsNot Nothing Then
            Dim value = propInfo.GetValue(item, Nothing)
            ' Only Nothing collapses; an empty string or any other non-null value shows.
            If isVisibilityMode Then
                ' Modo Visibility: si hay valor = Visible, si no = Collapsed
                Return If(value IsNot Nothing, Visibility.Visible, Visibility.Collapsed)
            Else
                ' Modo imagen: devolver el valor tal cual (puede ser null o un ImageSource)
                Return value
            End If
        End If

        ' Caso 3: Si la propiedad no se encontró
        Return If(isVisibilityMode, Visibility.Collapsed, Visibility.Visible)

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

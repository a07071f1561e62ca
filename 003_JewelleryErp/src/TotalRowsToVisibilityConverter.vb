Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Shows an element (Visible) while the bound row count is above zero and hides it
    ''' (Collapsed) when there are no rows or the count is not a number.
    ''' </summary>
    Public Class TotalRowsToVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim rows As Integer
            If value IsNot Nothing AndAlso Integer.TryParse(value.ToString(), rows) AndAlso rows > 0 Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace

Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' True when the value is a number greater than zero; Nothing, DBNull and text that is not a
''' number give False.
''' </summary>
Public Class IsGreaterThanZeroToBoolConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim number As Decimal
        If value Is Nothing OrElse IsDBNull(value) Then Return False
        Return Decimal.TryParse(value.ToString(), NumberStyles.Any, culture, number) AndAlso number > 0
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' True when the value holds text: Nothing, DBNull and empty text give False.
''' </summary>
Public Class IsNotNullOrEmptyConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso Not String.IsNullOrEmpty(value.ToString())
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' True when every bound value equals the first one (compared with Object.Equals); no values
''' give False.
''' </summary>
Public Class MultiValueEqualityConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values Is Nothing OrElse values.Length = 0 Then Return False
        Return values.All(Function(v) Object.Equals(v, values(0)))
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Nothing (or DBNull) gives True and any value False. The shared Invert instance gives the
''' reverse, e.g. enabling a button only while something is selected.
''' </summary>
Public Class NullToBoolConverter
    Implements IValueConverter

    Public Shared ReadOnly Invert As New NullToBoolConverter(True)

    Private ReadOnly _invert As Boolean

    Private Sub New(invert As Boolean)
        _invert = invert
    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim isNull = value Is Nothing OrElse IsDBNull(value)
        Return If(_invert, Not isNull, isNull)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Turns the document viewer's ZoomLevel (1.0 = 100%) into the image height. Stored images are
''' at most 1920 pixels on their longer side (DocumentUploadViewModel.CompressImageStream), so a
''' full page at 100% is 1920 units high.
''' </summary>
Public Class ZoomToHeightConverter
    Implements IValueConverter

    Public Shared ReadOnly Instance As New ZoomToHeightConverter()

    Private Const FullPageHeight As Double = 1920

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Double.NaN
        Return System.Convert.ToDouble(value, CultureInfo.InvariantCulture) * FullPageHeight
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Caption of the user form's save button: a user being edited (EditUserId above 0) gives
''' "UPDATE", a new one (0, or -1 after the form is cleared) "SAVE".
''' </summary>
Public Class NewEditConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim userId As Integer
        If value IsNot Nothing AndAlso Integer.TryParse(value.ToString(), userId) AndAlso userId > 0 Then Return "UPDATE"
        Return "SAVE"
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Colour of a user-form message from its UserMessageType: "Error" red, "Success" green, anything
''' else the body text colour.
''' </summary>
Public Class NotificationColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Select Case If(value, "").ToString()
            Case "Error"
                Return Brushes.Red
            Case "Success"
                Return Brushes.Green
            Case Else
                Return Brushes.Black
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Colour of the payment-device status line from the message itself: one starting with "✓"
''' (saved / connected) green, one starting with "⚠" (disabled) orange, anything else gray.
''' </summary>
Public Class DeviceStatusColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim message = If(value, "").ToString()
        If message.StartsWith("✓") Then Return Brushes.Green
        If message.StartsWith("⚠") Then Return Brushes.DarkOrange
        Return Brushes.Gray
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' The user list's status column: IsActive True gives "ACTIVE", anything else "INACTIVE". The
''' list binds it to the cell's Text.
''' </summary>
Public Class UserActiveColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TypeOf value Is Boolean AndAlso CBool(value), "ACTIVE", "INACTIVE")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Shows a round-off amount with two decimals (e.g. -0.45, 0.00); Nothing and text that is not a
''' number give empty text. One-way: the box's own handlers push typed values to the view model.
''' </summary>
Public Class RoundOffValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim amount As Decimal
        If value Is Nothing OrElse IsDBNull(value) OrElse Not Decimal.TryParse(value.ToString(), NumberStyles.Any, culture, amount) Then Return ""
        Return amount.ToString("0.00", culture)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Shows a numeric zero (0, 0D, 0.0) as empty text so the box is blank until a weight is typed.
''' Text is shown as it is: the weight boxes bind text the view model already blanks for zero,
''' and a "0" being typed on the way to "0.5" must stay in the box. Back from the box the text is
''' passed on unchanged.
''' </summary>
Public Class ZeroToEmptyConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        If TypeOf value Is String Then Return value
        If System.Convert.ToDecimal(value, culture) = 0D Then Return ""
        Return System.Convert.ToString(value, culture)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

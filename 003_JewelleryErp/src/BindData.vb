Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Bindings the FormTextBox label row uses in its DataTriggers to hide itself. Each reads the
''' LabelText of the control named RootControl and gives True when the label is empty (""),
''' Nothing, or made only of the character passed as ConverterParameter (a blank).
''' </summary>
Public Class BindData

    Public Shared ReadOnly Property StringEmptyProperty As New Binding("LabelText") With {
        .ElementName = "RootControl", .Converter = New LabelTextCheck(LabelTextCheck.Test.Empty)}

    Public Shared ReadOnly Property StringNullProperty As New Binding("LabelText") With {
        .ElementName = "RootControl", .Converter = New LabelTextCheck(LabelTextCheck.Test.Null)}

    Public Shared ReadOnly Property StringCharacterProperty As New Binding("LabelText") With {
        .ElementName = "RootControl", .Converter = New LabelTextCheck(LabelTextCheck.Test.Character), .ConverterParameter = " "c}

    Private Class LabelTextCheck
        Implements IValueConverter

        Public Enum Test
            Empty
            Null
            Character
        End Enum

        Private ReadOnly _test As Test

        Public Sub New(test As Test)
            _test = test
        End Sub

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim text = TryCast(value, String)
            Select Case _test
                Case Test.Empty
                    Return text IsNot Nothing AndAlso text.Length = 0
                Case Test.Null
                    Return value Is Nothing
                Case Else
                    Return Not String.IsNullOrEmpty(text) AndAlso text.All(Function(c) c = CChar(parameter))
            End Select
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

End Class

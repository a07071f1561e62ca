' Stand-in for Xceed's DecimalUpDown: a text box editing a Decimal? Value, shown with FormatString and
' kept within Minimum..Maximum. It has no spinner buttons (the views set ShowButtonSpinner="False").
Imports System.Globalization

Public Class DecimalUpDown
    Inherits TextBox

    Private _syncing As Boolean

    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register("Value", GetType(Decimal?), GetType(DecimalUpDown),
                                    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                  AddressOf OnValueChanged))
    Public Shared ReadOnly MinimumProperty As DependencyProperty =
        DependencyProperty.Register("Minimum", GetType(Decimal?), GetType(DecimalUpDown), New PropertyMetadata(Nothing))
    Public Shared ReadOnly MaximumProperty As DependencyProperty =
        DependencyProperty.Register("Maximum", GetType(Decimal?), GetType(DecimalUpDown), New PropertyMetadata(Nothing))
    Public Shared ReadOnly FormatStringProperty As DependencyProperty =
        DependencyProperty.Register("FormatString", GetType(String), GetType(DecimalUpDown),
                                    New PropertyMetadata(String.Empty, AddressOf OnValueChanged))
    ''' <summary>
    ''' Stored but never read: this stub draws no spinner buttons whatever the value, whereas the
    ''' toolkit's DecimalUpDown shows or hides its up and down buttons by this property.
    ''' </summary>
    Public Shared ReadOnly ShowButtonSpinnerProperty As DependencyProperty =
        DependencyProperty.Register("ShowButtonSpinner", GetType(Boolean), GetType(DecimalUpDown), New PropertyMetadata(True))

    Public Property Value As Decimal?
        Get
            Return CType(GetValue(ValueProperty), Decimal?)
        End Get
        Set(value As Decimal?)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Property Minimum As Decimal?
        Get
            Return CType(GetValue(MinimumProperty), Decimal?)
        End Get
        Set(value As Decimal?)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    Public Property Maximum As Decimal?
        Get
            Return CType(GetValue(MaximumProperty), Decimal?)
        End Get
        Set(value As Decimal?)
            SetValue(MaximumProperty, value)
        End Set
    End Property

    Public Property FormatString As String
        Get
            Return CStr(GetValue(FormatStringProperty))
        End Get
        Set(value As String)
            SetValue(FormatStringProperty, value)
        End Set
    End Property

    Public Property ShowButtonSpinner As Boolean
        Get
            Return CBool(GetValue(ShowButtonSpinnerProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowButtonSpinnerProperty, value)
        End Set
    End Property

    Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, DecimalUpDown).ShowValue()
    End Sub

    Private Sub ShowValue()
        If _syncing Then Return
        _syncing = True
        Text = If(Value.HasValue, Value.Value.ToString(FormatString, CultureInfo.CurrentCulture), String.Empty)
        _syncing = False
    End Sub

    ' Typing updates Value as it goes; leaving the box clamps it and shows it formatted.
    Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
        MyBase.OnTextChanged(e)
        If _syncing Then Return
        Dim parsed As Decimal
        _syncing = True
        If String.IsNullOrWhiteSpace(Text) Then
            Value = Nothing
        ElseIf Decimal.TryParse(Text, NumberStyles.Number, CultureInfo.CurrentCulture, parsed) Then
            Value = parsed
        End If
        _syncing = False
    End Sub

    Protected Overrides Sub OnLostFocus(e As RoutedEventArgs)
        MyBase.OnLostFocus(e)
        If Value.HasValue Then
            Dim v = Value.Value
            If Minimum.HasValue AndAlso v < Minimum.Value Then v = Minimum.Value
            If Maximum.HasValue AndAlso v > Maximum.Value Then v = Maximum.Value
            Value = v
        End If
        ShowValue()
    End Sub
End Class

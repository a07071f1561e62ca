Namespace UI

    ''' <summary>
    ''' A number box: Value (two-way by default) is shown as the text and kept within
    ''' Minimum..Maximum. The Up and Down keys step it by 1 while EnableIncrementWhenFocused is True,
    ''' the mouse wheel while EnableWheel is True. Typed text becomes the Value when the box is left.
    ''' </summary>
    Public Class JCxNumericUpDown
        Inherits TextBox

        ''' <summary>
        ''' Value is two-way by default, so a binding with no Mode set writes the box's number back
        ''' to its source. Values set from code or a binding are not clamped; only StepBy and
        ''' OnLostFocus apply Minimum and Maximum.
        ''' </summary>
        Public Shared ReadOnly ValueProperty As DependencyProperty =
            DependencyProperty.Register("Value", GetType(Double), GetType(JCxNumericUpDown),
            New FrameworkPropertyMetadata(0.0R, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValueChanged))

        ''' <summary>
        ''' Defaults to the smallest Double, so the range has no practical lower bound unless set.
        ''' If Minimum is above Maximum, the clamps return Minimum: with 5 and 3, any value ends as
        ''' 5.
        ''' </summary>
        Public Shared ReadOnly MinimumProperty As DependencyProperty =
            DependencyProperty.Register("Minimum", GetType(Double), GetType(JCxNumericUpDown), New PropertyMetadata(Double.MinValue))

        Public Shared ReadOnly MaximumProperty As DependencyProperty =
            DependencyProperty.Register("Maximum", GetType(Double), GetType(JCxNumericUpDown), New PropertyMetadata(Double.MaxValue))

        Public Shared ReadOnly EnableIncrementWhenFocusedProperty As DependencyProperty =
            DependencyProperty.Register("EnableIncrementWhenFocused", GetType(Boolean), GetType(JCxNumericUpDown), New PropertyMetadata(True))

        Public Shared ReadOnly EnableWheelProperty As DependencyProperty =
            DependencyProperty.Register("EnableWheel", GetType(Boolean), GetType(JCxNumericUpDown), New PropertyMetadata(True))

        Public Property Value As Double
            Get
                Return CDbl(GetValue(ValueProperty))
            End Get
            Set(value As Double)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Property Minimum As Double
            Get
                Return CDbl(GetValue(MinimumProperty))
            End Get
            Set(value As Double)
                SetValue(MinimumProperty, value)
            End Set
        End Property

        Public Property Maximum As Double
            Get
                Return CDbl(GetValue(MaximumProperty))
            End Get
            Set(value As Double)
                SetValue(MaximumProperty, value)
            End Set
        End Property

        Public Property EnableIncrementWhenFocused As Boolean
            Get
                Return CBool(GetValue(EnableIncrementWhenFocusedProperty))
            End Get
            Set(value As Boolean)
                SetValue(EnableIncrementWhenFocusedProperty, value)
            End Set
        End Property

        Public Property EnableWheel As Boolean
            Get
                Return CBool(GetValue(EnableWheelProperty))
            End Get
            Set(value As Boolean)
                SetValue(EnableWheelProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The change callback runs only when Value changes, and the default 0 never does, so the
        ''' text is filled here once.
        ''' </summary>
        Public Sub New()
            Text = Value.ToString()
        End Sub

        ''' <summary>
        ''' Runs on every change, including ones coming from a binding, and overwrites whatever text
        ''' is being typed.
        ''' </summary>
        Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim box = CType(d, JCxNumericUpDown)
            box.Text = box.Value.ToString()
        End Sub

        Private Sub StepBy(amount As Double)
            ' Example: Value 9.5, Maximum 10 and a step of +1 give Min(10, 10.5) = 10, and then
            ' Max(Minimum, 10) = 10.
            Value = Math.Max(Minimum, Math.Min(Maximum, Value + amount))
        End Sub

        ''' <summary>
        ''' The preview event runs before the TextBox handles the key. Marking it handled stops the
        ''' caret from moving as well.
        ''' </summary>
        Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
            MyBase.OnPreviewKeyDown(e)
            If Not EnableIncrementWhenFocused Then Return
            If e.Key = Key.Up Then
                StepBy(1)
                e.Handled = True
            ElseIf e.Key = Key.Down Then
                StepBy(-1)
                e.Handled = True
            End If
        End Sub

        Protected Overrides Sub OnPreviewMouseWheel(e As MouseWheelEventArgs)
            MyBase.OnPreviewMouseWheel(e)
            If Not EnableWheel Then Return
            ' Only the sign of Delta is read, so each wheel event steps by exactly 1, however
            ' large its delta.
            StepBy(If(e.Delta > 0, 1, -1))
            e.Handled = True
        End Sub

        Protected Overrides Sub OnLostFocus(e As RoutedEventArgs)
            MyBase.OnLostFocus(e)
            Dim typed As Double
            ' TryParse uses the current culture. Example: typing "12.7" with Maximum 10 sets Value
            ' to 10, and the text then shows "10".
            If Double.TryParse(Text, typed) Then Value = Math.Max(Minimum, Math.Min(Maximum, typed))
            ' Text that is not a number, or a number clamped to the range, is replaced by the Value.
            Text = Value.ToString()
        End Sub

    End Class

End Namespace

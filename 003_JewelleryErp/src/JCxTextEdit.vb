Namespace UI

    ''' <summary>
    ''' A text box edited through EditValue (two-way by default): EditValue shows as the text, and
    ''' every edit of the text is written back to EditValue.
    ''' </summary>
    Public Class JCxTextEdit
        Inherits TextBox

        ''' <summary>
        ''' Set while either side is being copied to the other, so the change that copy raises is
        ''' not sent back again.
        ''' </summary>
        Private _syncing As Boolean

        Public Shared ReadOnly EditValueProperty As DependencyProperty =
            DependencyProperty.Register("EditValue", GetType(Object), GetType(JCxTextEdit),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnEditValueChanged))

        Public Property EditValue As Object
            Get
                Return GetValue(EditValueProperty)
            End Get
            Set(value As Object)
                SetValue(EditValueProperty, value)
            End Set
        End Property

        Private Shared Sub OnEditValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim edit = CType(d, JCxTextEdit)
            ' Without this check, typing would set EditValue, which would reset Text and move the
            ' caret.
            If edit._syncing Then Return
            edit._syncing = True
            edit.Text = If(e.NewValue Is Nothing, String.Empty, e.NewValue.ToString())
            edit._syncing = False
        End Sub

        ''' <summary>
        ''' Each keystroke writes Text into EditValue as a String. A bound number or other object is
        ''' therefore replaced by its text after the first edit.
        ''' </summary>
        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            If _syncing Then Return
            _syncing = True
            EditValue = Text
            _syncing = False
        End Sub

    End Class

End Namespace

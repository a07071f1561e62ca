' Stand-in for DevExpress' SimpleButton: a plain WPF Button with the CornerRadius the views set
' (kept as a value; the plain Button template draws square corners).
Public Class SimpleButton
    Inherits Button

    Public Shared ReadOnly CornerRadiusProperty As DependencyProperty =
        DependencyProperty.Register("CornerRadius", GetType(CornerRadius), GetType(SimpleButton),
                                    New PropertyMetadata(New CornerRadius()))

    Public Property CornerRadius As CornerRadius
        Get
            Return CType(GetValue(CornerRadiusProperty), CornerRadius)
        End Get
        Set(value As CornerRadius)
            SetValue(CornerRadiusProperty, value)
        End Set
    End Property
End Class

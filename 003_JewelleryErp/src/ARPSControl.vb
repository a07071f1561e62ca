Namespace CustomeControls

    ''' <summary>
    ''' The quantity editor of the retail purchase grid: an editable box whose pull-down offers the
    ''' quantities 1 to 10. Length is the quantity, typed or picked; text that is not a whole
    ''' number leaves it unchanged.
    ''' </summary>
    Public Class ARPSControl
        Inherits ComboBox

        Private _syncing As Boolean

        Public Shared ReadOnly LengthProperty As DependencyProperty =
            DependencyProperty.Register("Length", GetType(Integer), GetType(ARPSControl),
            New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnLengthChanged))

        Public Property Length As Integer
            Get
                Return CInt(GetValue(LengthProperty))
            End Get
            Set(value As Integer)
                SetValue(LengthProperty, value)
            End Set
        End Property

        Public Sub New()
            IsEditable = True
            For quantity = 1 To 10
                Items.Add(quantity)
            Next
        End Sub

        Private Shared Sub OnLengthChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim box = CType(d, ARPSControl)
            If box._syncing Then Return
            box._syncing = True
            box.Text = box.Length.ToString()
            box._syncing = False
        End Sub

        ' Text changes by typing and by picking from the pull-down alike.
        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property IsNot TextProperty OrElse _syncing Then Return
            Dim quantity As Integer
            If Integer.TryParse(Text, quantity) Then
                _syncing = True
                Length = quantity
                _syncing = False
            End If
        End Sub

    End Class

End Namespace

Class OpeningBalanceView
    ''' <summary>
    ''' InitializeComponent must stay first so the elements declared in XAML exist before any setup
    ''' added below.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class

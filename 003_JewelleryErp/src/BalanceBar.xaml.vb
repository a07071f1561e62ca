' A horizontal bar that splits its width between two balances, each shown in its own grid column.
' Changes to Value1, Value2 or Value1Color all go through one shared callback to
' UpdateLayoutRatios. That method sets Col1Width, Col2Width, IsVal2Visible and CurrentVal1Color
' together. Callers set the values and brushes, not the layout properties: any value written to a
' layout property directly lasts only until the next value change.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class BalanceBar
    Inherits UserControl

#Region "Dependency Properties"

    ''' <summary>Metal balance value (primary)</summary>
    Public Shared ReadOnly Value1Property As DependencyProperty =
        DependencyProperty.Register("Value1", GetType(Double), GetType(BalanceBar),
            New PropertyMetadata(0.0R, AddressOf OnValuePropertyChanged))

    ''' <summary>Fine balance value (secondary)</summary>
    Public Shared ReadOnly Value2Property As DependencyProperty =
        DependencyProperty.Register("Value2", GetType(Double), GetType(BalanceBar),
            New PropertyMetadata(0.0R, AddressOf OnValuePropertyChanged))

    ''' <summary>Primary color (metal = gold fill)</summary>
    Public Shared ReadOnly Value1ColorProperty As DependencyProperty =
        DependencyProperty.Register("Value1Color", GetType(Brush), GetType(BalanceBar),
            New PropertyMetadata(New SolidColorBrush(Color.FromRgb(239, 229, 197)), AddressOf OnValuePropertyChanged))

    ''' <summary>Secondary color (fine = green fill)</summary>
    Public Shared ReadOnly Value2ColorProperty As DependencyProperty =
        DependencyProperty.Register("Value2Color", GetType(Brush), GetType(BalanceBar),
            New PropertyMetadata(New SolidColorBrush(Color.FromRgb(178, 223, 41))))

    ''' <summary>Text pill inside Value1 zone</summary>
    Public Shared ReadOnly Value1TextProperty As DependencyProperty =
        DependencyProperty.Register("Value1Text", GetType(String), GetType(BalanceBar),
            New PropertyMetadata(""))

    ''' <summary>Text pill inside Value2 zone</summary>
    Public Shared ReadOnly Value2TextProperty As DependencyProperty =
        DependencyProperty.Register("Value2Text", GetType(String), GetType(BalanceBar),
            New PropertyMetadata(""))

    ''' <summary>Label shown above the bar</summary>
    Public Shared ReadOnly LabelTextProperty As DependencyProperty =
        DependencyProperty.Register("LabelText", GetType(String), GetType(BalanceBar),
            New PropertyMetadata("Supplier Balance"))

    ''' <summary>ToolTip text for the Metal balance zone</summary>
    Public Shared ReadOnly Value1ToolTipProperty As DependencyProperty =
        DependencyProperty.Register("Value1ToolTip", GetType(String), GetType(BalanceBar),
            New PropertyMetadata("Metal Balance"))

    ''' <summary>ToolTip text for the Fine balance zone</summary>
    Public Shared ReadOnly Value2ToolTipProperty As DependencyProperty =
        DependencyProperty.Register("Value2ToolTip", GetType(String), GetType(BalanceBar),
            New PropertyMetadata("Fine Balance"))

    ' --- Layout Spec properties for the UI Grid to bind to ---
    Public Shared ReadOnly Col1WidthProperty As DependencyProperty =
        DependencyProperty.Register("Col1Width", GetType(GridLength), GetType(BalanceBar), New PropertyMetadata(New GridLength(1, GridUnitType.Star)))

    ''' <summary>
    ''' Zero pixels rather than zero stars, so the second column takes no space at all. Together
    ''' with Col1Width's default, this matches the all-zero result of UpdateLayoutRatios.
    ''' </summary>
    Public Shared ReadOnly Col2WidthProperty As DependencyProperty =
        DependencyProperty.Register("Col2Width", GetType(GridLength), GetType(BalanceBar), New PropertyMetadata(New GridLength(0, GridUnitType.Pixel)))

    ''' <summary>
    ''' Collapsed by default, matching the all-zero state, in which no second zone is shown.
    ''' </summary>
    Public Shared ReadOnly IsVal2VisibleProperty As DependencyProperty =
        DependencyProperty.Register("IsVal2Visible", GetType(Visibility), GetType(BalanceBar), New PropertyMetadata(Visibility.Collapsed))

    ''' <summary>
    ''' The XAML binds this value rather than Value1Color, so the empty state can show white without
    ''' overwriting the caller's Value1Color. It is refreshed from Value1Color when Value1, Value2
    ''' or Value1Color changes, or at construction.
    ''' </summary>
    Public Shared ReadOnly CurrentVal1ColorProperty As DependencyProperty =
        DependencyProperty.Register("CurrentVal1Color", GetType(Brush), GetType(BalanceBar), New PropertyMetadata(Nothing))

#End Region

#Region "CLR Wrappers"

    Public Shadows Property Value1 As Double
        Get
            Return DirectCast(GetValue(Value1Property), Double)
        End Get
        Set(value As Double)
            SetValue(Value1Property, value)
        End Set
    End Property

    Public Shadows Property Value2 As Double
        Get
            Return DirectCast(GetValue(Value2Property), Double)
        End Get
        Set(value As Double)
            SetValue(Value2Property, value)
        End Set
    End Property

    Public Shadows Property Value1Color As Brush
        Get
            Return CType(GetValue(Value1ColorProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(Value1ColorProperty, value)
        End Set
    End Property

    Public Shadows Property Value2Color As Brush
        Get
            Return CType(GetValue(Value2ColorProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(Value2ColorProperty, value)
        End Set
    End Property

    Public Shadows Property Value1Text As String
        Get
            Return DirectCast(GetValue(Value1TextProperty), String)
        End Get
        Set(value As String)
            SetValue(Value1TextProperty, value)
        End Set
    End Property

    Public Shadows Property Value2Text As String
        Get
            Return DirectCast(GetValue(Value2TextProperty), String)
        End Get
        Set(value As String)
            SetValue(Value2TextProperty, value)
        End Set
    End Property

    Public Shadows Property LabelText As String
        Get
            Return DirectCast(GetValue(LabelTextProperty), String)
        End Get
        Set(value As String)
            SetValue(LabelTextProperty, value)
        End Set
    End Property

    Public Shadows Property Col1Width As GridLength
        Get
            Return CType(GetValue(Col1WidthProperty), GridLength)
        End Get
        Set(value As GridLength)
            SetValue(Col1WidthProperty, value)
        End Set
    End Property

    Public Shadows Property Col2Width As GridLength
        Get
            Return CType(GetValue(Col2WidthProperty), GridLength)
        End Get
        Set(value As GridLength)
            SetValue(Col2WidthProperty, value)
        End Set
    End Property

    Public Shadows Property IsVal2Visible As Visibility
        Get
            Return DirectCast(GetValue(IsVal2VisibleProperty), Visibility)
        End Get
        Set(value As Visibility)
            SetValue(IsVal2VisibleProperty, value)
        End Set
    End Property

    Public Property Value1ToolTip As String
        Get
            Return DirectCast(GetValue(Value1ToolTipProperty), String)
        End Get
        Set(value As String)
            SetValue(Value1ToolTipProperty, value)
        End Set
    End Property

    Public Property Value2ToolTip As String
        Get
            Return DirectCast(GetValue(Value2ToolTipProperty), String)
        End Get
        Set(value As String)
            SetValue(Value2ToolTipProperty, value)
        End Set
    End Property

    Public Shadows Property CurrentVal1Color As Brush
        Get
            Return CType(GetValue(CurrentVal1ColorProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(CurrentVal1ColorProperty, value)
        End Set
    End Property
#End Region

#Region "Change Handler"

    ''' <summary>
    ''' Shared by Value1, Value2 and Value1Color. Value2Color has no callback, so changing it alone
    ''' does not rerun the layout.
    ''' </summary>
    Private Shared Sub OnValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The callback is registered only on BalanceBar properties, so the sender is always a
        ' BalanceBar here.
        Dim bar = CType(d, BalanceBar)
        bar.UpdateLayoutRatios()
    End Sub

    ''' <summary>
    ''' Sets column widths, second-zone visibility and the displayed first-zone brush from the two
    ''' values. It checks the cases in order: both zero, second zero, first zero, then both
    ''' positive.
    ''' </summary>
    Private Sub UpdateLayoutRatios()
        ' Only reads Value1 and Value2. Nothing here writes back to them, so the clamping and
        ' layout writes below cannot retrigger this method.
        Dim v1 As Double = Me.Value1
        Dim v2 As Double = Me.Value2

        ' Negatives count as zero only for layout. The stored Value1 and Value2 keep their sign.
        If v1 < 0 Then v1 = 0
        If v2 < 0 Then v2 = 0

        ' Handle 0, 0 case
        If v1 = 0 AndAlso v2 = 0 Then
            ' With nothing to show, the first zone fills the bar and is painted white instead of
            ' Value1Color. Value1Color itself is left untouched, so the caller's brush returns
            ' once a value becomes positive.
            Me.Col1Width = New GridLength(1, GridUnitType.Star)
            Me.Col2Width = New GridLength(0, GridUnitType.Pixel)
            Me.IsVal2Visible = Visibility.Collapsed
            Me.CurrentVal1Color = Brushes.White
            Return
        End If

        ' Every non-empty state restores the caller's brush, which is why this runs before the
        ' remaining cases return.
        Me.CurrentVal1Color = Me.Value1Color

        ' Case Val2 = 0
        If v2 = 0 Then
            ' Only the first balance is positive, e.g. Value1 = 5 and Value2 = -2. The second
            ' value is clamped to 0 and the first zone takes the whole width.
            Me.Col1Width = New GridLength(1, GridUnitType.Star)
            Me.Col2Width = New GridLength(0, GridUnitType.Pixel)
            Me.IsVal2Visible = Visibility.Collapsed
            Return
        End If

        ' Case Val1 = 0
        If v1 = 0 Then
            ' Only the second balance is positive, so the first column shrinks to zero pixels and
            ' the second zone fills the bar. CurrentVal1Color still carries Value1Color here.
            Me.Col1Width = New GridLength(0, GridUnitType.Pixel)
            Me.Col2Width = New GridLength(1, GridUnitType.Star)
            Me.IsVal2Visible = Visibility.Visible
            Return
        End If

        ' Normal case
        Me.Col1Width = New GridLength(v1, GridUnitType.Star)
        ' Star widths split the space in proportion to the values. Value1 = 30 and Value2 = 10
        ' give 30* and 10*, so the zones take 75% and 25% of the width.
        Me.Col2Width = New GridLength(v2, GridUnitType.Star)
        Me.IsVal2Visible = Visibility.Visible
    End Sub

#End Region

#Region "Constructor"

    Public Sub New()
        InitializeComponent()
        ' WPF does not run property-changed callbacks for default values. Without this call,
        ' CurrentVal1Color would stay Nothing until a value changed; with the defaults of 0 and 0
        ' it becomes white.
        UpdateLayoutRatios()
    End Sub

#End Region

End Class

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class SpaceLogoControl
    Inherits UserControl

    ''' <summary>
    ''' Registers DiamondStroke with a Nothing default, so the callback only runs after a brush is
    ''' set, cleared or changed.
    ''' </summary>
    Public Shared ReadOnly DiamondStrokeProperty As DependencyProperty = DependencyProperty.Register(
        "DiamondStroke",
        GetType(Brush),
        GetType(SpaceLogoControl),
        New FrameworkPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnColorChanged)))

    ''' <summary>
    ''' Shares OnColorChanged with DiamondStroke, so changing either property re-applies both
    ''' brushes.
    ''' </summary>
    Public Shared ReadOnly OrbitFillProperty As DependencyProperty = DependencyProperty.Register(
        "OrbitFill",
        GetType(Brush),
        GetType(SpaceLogoControl),
        New FrameworkPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnColorChanged)))

    ''' <summary>
    ''' Wrapper around DiamondStrokeProperty with no logic of its own; all reaction to changes lives
    ''' in OnColorChanged.
    ''' </summary>
    Public Property DiamondStroke As Brush
        Get
            Return CType(GetValue(DiamondStrokeProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(DiamondStrokeProperty, value)
        End Set
    End Property

    Public Property OrbitFill As Brush
        Get
            Return CType(GetValue(OrbitFillProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(OrbitFillProperty, value)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        ' Defaults are applied on Loaded because no change callback fires while both properties
        ' keep their Nothing default.
        AddHandler Loaded, AddressOf OnLoaded
    End Sub

    Private Sub OnLoaded(sender As Object, e As RoutedEventArgs)
        UpdateBrushes()
    End Sub

    ''' <summary>
    ''' Only acts when the sender is a SpaceLogoControl, so a change on any other object does
    ''' nothing.
    ''' </summary>
    Private Shared Sub OnColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim logo As SpaceLogoControl = TryCast(d, SpaceLogoControl)
        If logo IsNot Nothing Then
            logo.UpdateBrushes()
        End If
    End Sub

    ''' <summary>
    ''' Called on Loaded and on each property change; each path is touched only if it exists.
    ''' </summary>
    Private Sub UpdateBrushes()
        If DiamondPath IsNot Nothing Then
            If DiamondStroke IsNot Nothing Then
                ' Assigning a local brush replaces any resource reference set by the else branch
                ' on an earlier call.
                DiamondPath.Stroke = DiamondStroke
            Else
                ' Default to dynamic resource if not set
                DiamondPath.SetResourceReference(Shape.StrokeProperty, "HeaderForegroundBrush")
            End If
        End If

        If OrbitPath IsNot Nothing Then
            If OrbitFill IsNot Nothing Then
                ' When OrbitFill is cleared back to Nothing, each call creates a new brush from
                ' the fixed colour.
                OrbitPath.Fill = OrbitFill
            Else
                ' The orbit default is a fixed colour and does not follow any resource.
                OrbitPath.Fill = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#fcca26"), Color))
            End If
        End If
    End Sub
End Class

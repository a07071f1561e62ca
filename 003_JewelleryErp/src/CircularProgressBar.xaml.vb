Imports System.Windows
Imports System.Windows.Media

Partial Public Class CircularProgressBar
    Inherits System.Windows.Controls.UserControl

#Region "Dependency Properties"

    ''' <summary>
    ''' Gets or sets the current value of the progress bar.
    ''' </summary>
    ''' <remarks>Default is 0.</remarks>
    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(CircularProgressBar.Value),
            GetType(Double),
            GetType(CircularProgressBar),
            New FrameworkPropertyMetadata(
                0R,
                FrameworkPropertyMetadataOptions.AffectsRender,
                AddressOf OnValueChanged))

    ''' <summary>
    ''' Gets or sets the minimum value of the progress bar.
    ''' </summary>
    ''' <remarks>Default is 0.</remarks>
    Public Shared ReadOnly MinimumProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(CircularProgressBar.Minimum),
            GetType(Double),
            GetType(CircularProgressBar),
            New FrameworkPropertyMetadata(0R, AddressOf OnRangeChanged))

    ''' <summary>
    ''' Gets or sets the maximum value of the progress bar.
    ''' </summary>
    ''' <remarks>Default is 100.</remarks>
    Public Shared ReadOnly MaximumProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(CircularProgressBar.Maximum),
            GetType(Double),
            GetType(CircularProgressBar),
            New FrameworkPropertyMetadata(100R, AddressOf OnRangeChanged))

    ''' <summary>
    ''' Gets or sets the thickness of the progress bar stroke.
    ''' </summary>
    ''' <remarks>Default is 3.5.</remarks>
    Public Shared ReadOnly StrokeThicknessProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(CircularProgressBar.StrokeThickness),
            GetType(Double),
            GetType(CircularProgressBar),
            New FrameworkPropertyMetadata(3.5R, AddressOf OnGeometryChanged))

#End Region

#Region "Normal Properties"

    ''' <summary>
    ''' Gets or sets the brush used to paint the progress indicator.
    ''' Default value is <see cref="Brushes.Teal"/>.
    ''' </summary>
    Public Shared ReadOnly IndicatorBrushProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(CircularProgressBar.IndicatorBrush),
            GetType(Brush),
            GetType(CircularProgressBar),
            New FrameworkPropertyMetadata(Brushes.Teal))

    ''' <summary>
    ''' Gets or sets the brush used to paint the background track of the progress bar.
    ''' </summary>
    ''' <remarks>
    ''' Default value is <c>Color.FromRgb(225, 223, 221)</c>.
    ''' </remarks>
    Public Shared ReadOnly TrackBrushProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(CircularProgressBar.TrackBrush),
            GetType(Brush),
            GetType(CircularProgressBar),
            New FrameworkPropertyMetadata(New SolidColorBrush(Color.FromRgb(225, 223, 221))))

    ''' <summary>
    ''' Gets or sets whether the bar shows work of unknown length: a quarter arc turning round
    ''' instead of Value.
    ''' </summary>
    ''' <remarks>Default is False.</remarks>
    Public Shared ReadOnly IsIndeterminateProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(CircularProgressBar.IsIndeterminate),
            GetType(Boolean),
            GetType(CircularProgressBar),
            New FrameworkPropertyMetadata(False, AddressOf OnIsIndeterminateChanged))

#End Region

#Region "Property Accessors"

    ''' <summary>
    ''' Gets or sets the current value of the progress bar.
    ''' </summary>
    ''' <remarks>Default is 0.</remarks>
    Public Property Value() As Double
        Get
            Return CDbl(Me.GetValue(ValueProperty))
        End Get
        Set(ByVal value As Double)
            Me.SetValue(ValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the minimum value of the progress bar.
    ''' </summary>
    ''' <remarks>Default is 0.</remarks>
    Public Property Minimum() As Double
        Get
            Return CDbl(Me.GetValue(MinimumProperty))
        End Get
        Set(ByVal value As Double)
            Me.SetValue(MinimumProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the maximum value of the progress bar.
    ''' </summary>
    ''' <remarks>Default is 100.</remarks>
    Public Property Maximum() As Double
        Get
            Return CDbl(Me.GetValue(MaximumProperty))
        End Get
        Set(ByVal value As Double)
            Me.SetValue(MaximumProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the thickness of the progress bar stroke.
    ''' </summary>
    ''' <remarks>Default is 3.5.</remarks>
    Public Property StrokeThickness() As Double
        Get
            Return CDbl(Me.GetValue(StrokeThicknessProperty))
        End Get
        Set(ByVal value As Double)
            Me.SetValue(StrokeThicknessProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the brush used to paint the progress indicator.
    ''' Default value is <see cref="Brushes.Teal"/>.
    ''' </summary>
    Public Property IndicatorBrush As Brush
        Get
            Return CType(Me.GetValue(IndicatorBrushProperty), Brush)
        End Get
        Set(ByVal value As Brush)
            Me.SetValue(IndicatorBrushProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the brush used to paint the background track of the progress bar.
    ''' </summary>
    ''' <remarks>
    ''' Default value is <c>Color.FromRgb(225, 223, 221)</c>.
    ''' </remarks>
    Public Property TrackBrush As Brush
        Get
            Return CType(Me.GetValue(TrackBrushProperty), Brush)
        End Get
        Set(ByVal value As Brush)
            Me.SetValue(TrackBrushProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether the bar shows work of unknown length.
    ''' </summary>
    Public Property IsIndeterminate As Boolean
        Get
            Return CBool(Me.GetValue(IsIndeterminateProperty))
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(IsIndeterminateProperty, value)
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="CircularProgressBar"/> class.
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()

        ' The arc depends on the control's actual size, which is unknown when the properties are
        ' first set, so the geometry is rebuilt on Loaded and on every resize.
        AddHandler Me.SizeChanged, AddressOf CircularProgressBar_SizeChanged
        AddHandler Me.Loaded, AddressOf CircularProgressBar_Loaded
    End Sub

    Private Sub CircularProgressBar_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UpdateProgress()
    End Sub

    Private Sub CircularProgressBar_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        UpdateProgress()
    End Sub

    ''' <summary>
    ''' The geometry is rebuilt here instead of in OnRender, so AffectsRender alone would not update
    ''' the arc.
    ''' </summary>
    Private Shared Sub OnValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim progress = TryCast(d, CircularProgressBar)
        If progress IsNot Nothing Then progress.UpdateProgress()
    End Sub

    Private Shared Sub OnRangeChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim progress = TryCast(d, CircularProgressBar)
        If progress IsNot Nothing Then progress.UpdateProgress()
    End Sub

    Private Shared Sub OnGeometryChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim progress = TryCast(d, CircularProgressBar)
        If progress IsNot Nothing Then progress.UpdateProgress()
    End Sub

    ''' <summary>
    ''' Starts or stops the endless turn of the arc (one turn a second) around the ring's centre.
    ''' </summary>
    Private Shared Sub OnIsIndeterminateChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim progress = TryCast(d, CircularProgressBar)
        If progress Is Nothing OrElse progress.pathProgress Is Nothing Then Return

        Dim spin As New RotateTransform()
        progress.pathProgress.RenderTransformOrigin = New Point(0.5, 0.5)
        progress.pathProgress.RenderTransform = spin
        If CBool(e.NewValue) Then
            spin.BeginAnimation(RotateTransform.AngleProperty,
                               New Animation.DoubleAnimation(0, 360, New Duration(TimeSpan.FromSeconds(1))) With {
                                   .RepeatBehavior = Animation.RepeatBehavior.Forever})
        End If
        progress.UpdateProgress()
    End Sub

    ''' <summary>
    ''' Rebuilds the progress arc from Value, Minimum, Maximum, StrokeThickness and the current
    ''' size.
    ''' </summary>
    Public Sub UpdateProgress()
        ' Guards against a property callback that runs before InitializeComponent has assigned the
        ' named Path.
        If Me.pathProgress Is Nothing Then Return

        Dim width = Me.ActualWidth
        Dim height = Me.ActualHeight

        ' ActualWidth and ActualHeight are 0 before the first layout pass, so the explicit size is
        ' used instead, or 44 if that is missing.
        If width <= 0 OrElse height <= 0 Then
            width = Me.Width
            height = Me.Height
        End If

        ' Width and Height are NaN when they are not set.
        If Double.IsNaN(width) OrElse width <= 0 Then width = 44.0
        If Double.IsNaN(height) OrElse height <= 0 Then height = 44.0

        Dim thickness = Me.StrokeThickness
        ' This matches Margin="2" on both the Ellipse and the Path in the XAML.
        Dim padding = 2.0
        Dim availableWidth = width - (padding * 2)
        Dim availableHeight = height - (padding * 2)

        Dim diameter = Math.Min(availableWidth, availableHeight)
        ' When the ring would be no wider than its stroke, nothing is drawn and the previous Data
        ' is left in place.
        If diameter <= thickness Then Return

        ' Half the stroke is taken off each side so the stroke stays inside the area. For example,
        ' a 44x44 control gives available size 40, diameter 40, and with thickness 3.5 a radius of
        ' 18.25 around center (20, 20).
        Dim radius = (diameter - thickness) / 2
        ' Coordinates are relative to the Path, which is already inset by its margin.
        Dim centerX = availableWidth / 2
        Dim centerY = availableHeight / 2

        Dim range = Maximum - Minimum
        ' A zero or inverted range is replaced with 100 to avoid dividing by zero. For example,
        ' Minimum = Maximum = 50 with Value = 75 gives ratio 0.25.
        If range <= 0 Then range = 100
        Dim ratio = (Value - Minimum) / range
        ' An indeterminate bar always draws a quarter arc, turned by OnIsIndeterminateChanged.
        If IsIndeterminate Then ratio = 0.25
        If ratio < 0 Then ratio = 0
        If ratio > 1 Then ratio = 1

        ' A near-zero ratio clears the arc instead of drawing a zero-length segment.
        If ratio <= 0.001 Then
            Me.pathProgress.Data = Nothing
            Return
        End If

        Dim angle = ratio * 360.0
        ' An arc whose end point equals its start point draws nothing, so a full ring is kept just
        ' short of 360 degrees.
        If angle >= 360 Then angle = 359.999

        ' The arc starts at the top of the circle (12 o'clock).
        Dim startX = centerX
        Dim startY = centerY - radius

        ' Angle 0 points right in screen coordinates, so 90 is subtracted to measure from the top.
        ' For example, ratio 0.25 gives angle 90, rad 0, and an end point at (centerX + radius,
        ' centerY), which is 3 o'clock.
        Dim rad = (angle - 90) * Math.PI / 180.0
        Dim endX = centerX + (radius * Math.Cos(rad))
        Dim endY = centerY + (radius * Math.Sin(rad))

        ' Without this flag, any sweep past half the circle would be drawn along the short way
        ' round.
        Dim isLargeArc = angle > 180

        Dim figure As New PathFigure With {
            .StartPoint = New Point(startX, startY),
            .IsClosed = False,
            .IsFilled = False
        }

        ' Screen y grows downward, so Clockwise here is clockwise as displayed.
        Dim seg As New ArcSegment With {
            .Point = New Point(endX, endY),
            .Size = New Size(radius, radius),
            .IsLargeArc = isLargeArc,
            .SweepDirection = SweepDirection.Clockwise
        }

        figure.Segments.Add(seg)
        Dim geo As New PathGeometry()
        geo.Figures.Add(figure)
        Me.pathProgress.Data = geo
    End Sub

#End Region
End Class

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

''' <summary>
''' Attached property helper that preserves original font sizes and re-applies
''' the current scale factor, preventing double-scaling when the zoom level changes.
''' </summary>
Public Class FontScaleHelper

    Private Shared _currentScaleFactor As Double = 1.0
    Private Shared _isInitialized As Boolean = False

    ''' <summary>
    ''' Gets or sets the current global scale factor (e.g., 1.0 = 100%, 1.2 = 120%).
    ''' </summary>
    Public Shared Property CurrentScaleFactor As Double
        Get
            Return _currentScaleFactor
        End Get
        Set(value As Double)
            ' Setting the factor alone rescales nothing; ApplyToAllWindows or a later Loaded event
            ' applies it.
            _currentScaleFactor = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the original application-level font size (in device-independent pixels)
    ''' so that scaling always starts from the same baseline.
    ''' </summary>
    Public Shared ReadOnly OriginalFontSizeProperty As DependencyProperty =
        DependencyProperty.RegisterAttached(
            "OriginalFontSize",
            GetType(Double),
            GetType(FontScaleHelper),
            New FrameworkPropertyMetadata(-1.0) ' -1 = not set yet
        )

    ''' <summary>
    ''' OriginalFontSize values: -1 means not yet examined, -2 means permanently skipped, and above
    ''' 0 is the recorded unscaled size. Scaling always starts from that size, so factors do not
    ''' compound: 14 at 1.25 becomes 17.5 and returns to 14 at 1.0.
    ''' </summary>
    Public Shared Function GetOriginalFontSize(d As DependencyObject) As Double
        Return CDbl(d.GetValue(OriginalFontSizeProperty))
    End Function

    Public Shared Sub SetOriginalFontSize(d As DependencyObject, value As Double)
        d.SetValue(OriginalFontSizeProperty, value)
    End Sub

    Public Shared Sub Initialize()
        If _isInitialized Then Return
        ' Without the flag, each call would add another class handler. handledEventsToo is True,
        ' so elements are scaled even when another handler has marked Loaded as handled.
        _isInitialized = True

        ' Register Loaded event handler to scale elements as they are initialized
        EventManager.RegisterClassHandler(GetType(FrameworkElement), FrameworkElement.LoadedEvent, New RoutedEventHandler(AddressOf OnElementLoaded), True)
    End Sub

    Private Shared Sub OnElementLoaded(sender As Object, e As RoutedEventArgs)
        Dim el = TryCast(sender, FrameworkElement)
        If el IsNot Nothing Then
            ' Try scaling the element itself first
            ScaleElement(el)
            
            ' Progressive Scaling: When a VISUAL CONTAINER (UserControl, Window, ContentControl) loads,
            ' we scan its VISUAL CHILDREN (without triggering their logical templates).
            ' This forces controls like DatePicker (inside a UserControl) to scale immediately without lag.
            If TypeOf sender Is System.Windows.Controls.UserControl OrElse TypeOf sender Is Window OrElse TypeOf sender Is System.Windows.Controls.ContentControl Then
                ApplyScaleToSubtree(el)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Scales an individual element's font size based on its original value and the current scale factor.
    ''' </summary>
    Public Shared Sub ScaleElement(d As DependencyObject)
        If d Is Nothing Then Return

        ' SKIP: Never scale icons, sliders and data grid internals.
        Dim fe = TryCast(d, FrameworkElement)
        If fe IsNot Nothing Then
            Dim typeName As String = fe.GetType().Name
            ' Type names are compared exactly, so a subclass of DataGridCell with another name is
            ' still scaled. Slider and Thumb are matched by type, including subclasses.
            If typeName.StartsWith("PackIcon") OrElse TypeOf fe Is Slider OrElse TypeOf fe Is Primitives.Thumb OrElse
               typeName = "DataGridRow" OrElse typeName = "DataGridCell" OrElse typeName = "DataGridCellsPresenter" OrElse
               typeName = "DataGridColumnHeadersPresenter" OrElse typeName = "DatePickerTextBox" Then
                Return
            End If
        End If

        Try
            Dim props As DependencyProperty = Nothing
            
            ' Determine the appropriate property to scale based on type
            If TypeOf d Is Control Then
                props = Control.FontSizeProperty
            ElseIf TypeOf d Is TextBlock Then
                props = TextBlock.FontSizeProperty
            ElseIf TypeOf d Is TextElement Then
                props = TextElement.FontSizeProperty
            End If

            If props IsNot Nothing Then
                ScaleProperty(d, props)
            End If

            ' ALSO: If it's a FrameworkElement, scale the inherited FontSizeProperty
            ' This covers controls that use the inherited property (DatePicker, Materials, etc.)
            If fe IsNot Nothing Then
                ' Only scale the base property for elements that were not scaled
                ' via their direct property above.
                If Not (TypeOf d Is Control) AndAlso Not (TypeOf d Is TextBlock) Then
                    ' Other FrameworkElements get the attached TextElement.FontSize, but only when
                    ' it holds a local value. TextElement instances are not FrameworkElements, so
                    ' only the first branch covers them.
                    ScaleProperty(fe, TextElement.FontSizeProperty)
                End If
            End If
        Catch ex As Exception
            ' Ignore individual element scaling errors
        End Try
    End Sub

    Private Shared Sub ScaleProperty(d As DependencyObject, dp As DependencyProperty)
        Dim originalSize As Double = GetOriginalFontSize(d)
        If originalSize = -2 Then Return ' Ignore elements that we know are bound or complex expressions

        ' Only a plain local Double is recorded. Style setters, inherited values, bindings and
        ' DynamicResource references (Expressions) all give -2, so sizes driven by the FontSize
        ' resources are left to those resources.
        If originalSize <= 0 Then
            ' Only store value if it's a local (hardcoded) value, not a binding or expression
            Dim localVal = d.ReadLocalValue(dp)
            If localVal Is DependencyProperty.UnsetValue OrElse TypeOf localVal Is Expression Then
                SetOriginalFontSize(d, -2) 
                Return
            End If

            If TypeOf localVal IsNot Double Then
                SetOriginalFontSize(d, -2)
                Return
            End If

            originalSize = CDbl(localVal)
            If originalSize <= 0 OrElse Double.IsNaN(originalSize) Then
                SetOriginalFontSize(d, -2)
                Return
            End If
            
            ' Recorded once. A local size set in code later is overwritten with this original
            ' times the factor on the next pass, and a -2 element is never reconsidered.
            SetOriginalFontSize(d, originalSize)
        End If

        ' Calculate target
        Dim targetSize As Double = originalSize * _currentScaleFactor
        
        ' Clean up decimals to avoid tiny updates (e.g. 16.091 vs 16.1)
        targetSize = Math.Round(targetSize, 1)

        ' Only apply if significantly different (> 0.05 tolerance avoids float noise)
        Dim currentValue = CDbl(d.GetValue(dp))
        ' An original of 13 at factor 14/12 gives 15.17, rounded to 15.2. Skipping differences of
        ' 0.05 or less avoids a SetValue on every pass.
        If Math.Abs(currentValue - targetSize) > 0.05 Then
            d.SetValue(dp, targetSize)
        End If
    End Sub

    ''' <summary>
    ''' Recursively traverses the visual tree starting at the root and applies the scale.
    ''' </summary>
    Public Shared Sub ApplyScaleToSubtree(root As DependencyObject)
        If root Is Nothing Then Return

        ' Apply to root
        ' Note: the caller might have already set it, but it's safe to call again as we guard against double-sizing
        ' ONLY doing this for Visual elements. Logical children are handled by the Loaded event of that specific element.
        If TypeOf root Is Visual OrElse TypeOf root Is System.Windows.Media.Media3D.Visual3D Then
            ScaleElement(root)

            ' Recurse into visual children ONLY
            ' We avoid LogicalTreeHelper here to prevent forcing templates on unrendered controls (lazy loading).
            ' Lazy loading will trigger their own Loaded events later.
            Try
                ' Walks the visual tree only. An exception while enumerating stops the remaining
                ' children of this node, but not the caller's loop.
                For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(root) - 1
                    ApplyScaleToSubtree(VisualTreeHelper.GetChild(root, i))
                Next
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Forces a re-scale on the entire visual tree of all currently open windows.
    ''' This should be called when the scale factor changes.
    ''' </summary>
    Public Shared Sub ApplyToAllWindows()
        ' Application.Current.Windows lists the application thread's windows; this method and
        ' every SetValue it triggers must run on that thread.
        For Each win As Window In System.Windows.Application.Current.Windows
            ApplyScaleToSubtree(win)
        Next
    End Sub

End Class

Imports System.Windows.Documents

Namespace Controls

    ''' <summary>
    ''' Icon draws an icon (any content, such as {iconPacks:MaterialDesign Kind=Magnify}) inside a
    ''' TextBox, over its edge; IconPlacement is the side it sits on (Left, the default, or Right).
    ''' </summary>
    Public Class TextBoxHelper

        ''' <summary>
        ''' Icon defaults to Nothing, which means no icon is drawn. Each change runs OnIconChanged,
        ''' which rebuilds the adorner.
        ''' </summary>
        Public Shared ReadOnly IconProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Icon", GetType(Object), GetType(TextBoxHelper),
            New PropertyMetadata(Nothing, AddressOf OnIconChanged))

        ''' <summary>
        ''' IconPlacement uses the same callback as Icon, so moving the icon to the other side
        ''' redraws it. The default is Left.
        ''' </summary>
        Public Shared ReadOnly IconPlacementProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("IconPlacement", GetType(HorizontalAlignment), GetType(TextBoxHelper),
            New PropertyMetadata(HorizontalAlignment.Left, AddressOf OnIconChanged))

        Public Shared Function GetIcon(element As DependencyObject) As Object
            Return element.GetValue(IconProperty)
        End Function

        Public Shared Sub SetIcon(element As DependencyObject, value As Object)
            element.SetValue(IconProperty, value)
        End Sub

        Public Shared Function GetIconPlacement(element As DependencyObject) As HorizontalAlignment
            Return CType(element.GetValue(IconPlacementProperty), HorizontalAlignment)
        End Function

        Public Shared Sub SetIconPlacement(element As DependencyObject, value As HorizontalAlignment)
            element.SetValue(IconPlacementProperty, value)
        End Sub

        ' The icon goes on the text box's adorner layer, which exists once the box is loaded.
        Private Shared Sub OnIconChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            ' Setting the property on anything other than a TextBox does nothing.
            Dim box = TryCast(d, TextBox)
            If box Is Nothing Then Return
            ' The handler is removed before it is added, so the box keeps exactly one Loaded
            ' handler however often Icon or IconPlacement changes. The icon is rebuilt on every
            ' later Loaded, for example when the box is put back into a visual tree.
            RemoveHandler box.Loaded, AddressOf TextBox_Loaded
            AddHandler box.Loaded, AddressOf TextBox_Loaded
            ' A box that is already loaded raises no new Loaded event, so the icon is drawn at
            ' once.
            If box.IsLoaded Then ShowIcon(box)
        End Sub

        Private Shared Sub TextBox_Loaded(sender As Object, e As RoutedEventArgs)
            ShowIcon(DirectCast(sender, TextBox))
        End Sub

        Private Shared Sub ShowIcon(box As TextBox)
            Dim layer = AdornerLayer.GetAdornerLayer(box)
            ' A box with no adorner layer above it gets no icon. The next Loaded tries again.
            If layer Is Nothing Then Return
            Dim shown = layer.GetAdorners(box)
            If shown IsNot Nothing Then
                ' Only this helper's earlier IconAdorners are removed, so a changed icon or side
                ' replaces the old one instead of stacking on it. Other adorners on the box stay.
                For Each old In shown.OfType(Of IconAdorner)()
                    layer.Remove(old)
                Next
            End If
            ' When Icon is set back to Nothing, the earlier removal leaves the box with no icon.
            If GetIcon(box) IsNot Nothing Then layer.Add(New IconAdorner(box, GetIcon(box), GetIconPlacement(box)))
        End Sub

        Private Class IconAdorner
            Inherits Adorner

            Private ReadOnly _presenter As ContentPresenter

            Public Sub New(box As TextBox, icon As Object, placement As HorizontalAlignment)
                MyBase.New(box)
                ' The adorner ignores hit tests, so clicks on the icon reach the text box
                ' underneath.
                IsHitTestVisible = False
                _presenter = New ContentPresenter With {
                    .Content = icon,
                    .HorizontalAlignment = placement,
                    .VerticalAlignment = VerticalAlignment.Center,
                    .Margin = New Thickness(4, 0, 4, 0)}
                ' This call, together with the two overrides below, makes the presenter the
                ' adorner's only visual child.
                AddVisualChild(_presenter)
            End Sub

            Protected Overrides ReadOnly Property VisualChildrenCount As Integer
                Get
                    Return 1
                End Get
            End Property

            Protected Overrides Function GetVisualChild(index As Integer) As Visual
                Return _presenter
            End Function

            Protected Overrides Function MeasureOverride(constraint As Size) As Size
                ' The presenter is measured and arranged at the box's full rendered size. Its
                ' HorizontalAlignment then places the icon at the left or right edge,
                ' VerticalAlignment centres it, and the 4-unit margin keeps it off the border. The
                ' box's text padding is not changed here.
                _presenter.Measure(AdornedElement.RenderSize)
                Return AdornedElement.RenderSize
            End Function

            Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
                _presenter.Arrange(New Rect(AdornedElement.RenderSize))
                Return finalSize
            End Function
        End Class

    End Class

End Namespace

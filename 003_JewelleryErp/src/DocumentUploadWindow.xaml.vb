' Hosts a borderless window where documents for one purchase bill are attached, viewed and
' cropped. A DocumentUploadViewModel is the DataContext, and this code turns window, keyboard,
' drag-drop and mouse input into calls on it. Custom window chrome comes from a WndProc hook that
' reports resize edges to the OS, together with title-bar drag, double-click and caption-button
' handlers. Images can be panned, zoomed with Ctrl+wheel and cropped on an overlay canvas;
' `_cropRect` stays in canvas units and is scaled to bitmap pixels only when a crop is applied.
' PDFs render in an embedded WebView2, and script plus DevTools bindings injected after each
' navigation turn the viewer's full-screen action into a modal PdfViewerWindow.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging
Imports MahApps.Metro.IconPacks
Imports Microsoft.Web.WebView2.Core
Imports System.Text.Json

Partial Public Class DocumentUploadWindow

    ''' <summary>
    ''' Returns Nothing whenever DataContext is not a DocumentUploadViewModel, which is why the
    ''' handlers below null-check it or call through `?.`.
    ''' </summary>
    Public ReadOnly Property ViewModel As DocumentUploadViewModel
        Get
            Return TryCast(Me.DataContext, DocumentUploadViewModel)
        End Get
    End Property

    '=== OS-LEVEL RESIZE HIT-TESTING (NORMAL WINDOW STATE ONLY) ===
    Private Const WM_NCHITTEST As Integer = &H84
    ''' <summary>
    ''' Win32 hit-test codes. Returning one of these from WM_NCHITTEST tells the OS the cursor is on
    ''' that border, so a window without a native frame still gets native edge and corner resizing.
    ''' </summary>
    Private Const HTLEFT As Integer = 10
    Private Const HTRIGHT As Integer = 11
    Private Const HTTOP As Integer = 12
    Private Const HTTOPLEFT As Integer = 13
    Private Const HTTOPRIGHT As Integer = 14
    Private Const HTBOTTOM As Integer = 15
    Private Const HTBOTTOMLEFT As Integer = 16
    Private Const HTBOTTOMRIGHT As Integer = 17

    ''' <summary>
    ''' The HwndSource only exists once the native window has been created, so the hook is added
    ''' here and not in the constructor. If FromVisual yields no HwndSource, no hook is added and
    ''' edge resizing is not offered.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        Dim source As HwndSource = TryCast(PresentationSource.FromVisual(Me), HwndSource)
        If source IsNot Nothing Then
            source.AddHook(AddressOf WndProc)
        End If
    End Sub

    ''' <summary>
    ''' Only WM_NCHITTEST in the Normal state is answered. Every other message, and every hit test
    ''' while maximized or minimized, returns Zero with `handled` left False, so default processing
    ''' continues.
    ''' </summary>
    Private Function WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        If msg = WM_NCHITTEST AndAlso Me.WindowState = WindowState.Normal Then
            Dim lParamVal As Long = lParam.ToInt64()
            ' lParam packs the screen x in its low 16 bits and y in its high 16 bits as signed
            ' values. Reinterpreting each word through its bytes keeps negative coordinates on
            ' monitors left of or above the primary; for example, low word &HFFF6 becomes -10
            ' rather than 65526.
            Dim x As Short = BitConverter.ToInt16(BitConverter.GetBytes(CUShort(lParamVal And &HFFFF)), 0)
            Dim y As Short = BitConverter.ToInt16(BitConverter.GetBytes(CUShort((lParamVal >> 16) And &HFFFF)), 0)
            ' PointFromScreen gives window-relative device-independent units, which are the same
            ' units as ActualWidth and ActualHeight used in the edge tests.
            Dim pt = Me.PointFromScreen(New Point(x, y))

            ' Any point within 12 units of an edge counts as that border. In an 800-wide window,
            ' pt.X = 795 sets onRight because 795 >= 788.
            Dim borderThickness As Double = 12
            Dim onLeft As Boolean = pt.X <= borderThickness
            Dim onRight As Boolean = pt.X >= Me.ActualWidth - borderThickness
            Dim onTop As Boolean = pt.Y <= borderThickness
            Dim onBottom As Boolean = pt.Y >= Me.ActualHeight - borderThickness

            ' Corners are tested before single edges, so a point in both the top and left bands,
            ' such as (5,5), gets HTTOPLEFT and diagonal resizing rather than HTLEFT. Interior
            ' points match no branch and fall through to Zero.
            If onTop AndAlso onLeft Then
                handled = True
                Return New IntPtr(HTTOPLEFT)
            ElseIf onTop AndAlso onRight Then
                handled = True
                Return New IntPtr(HTTOPRIGHT)
            ElseIf onBottom AndAlso onLeft Then
                handled = True
                Return New IntPtr(HTBOTTOMLEFT)
            ElseIf onBottom AndAlso onRight Then
                handled = True
                Return New IntPtr(HTBOTTOMRIGHT)
            ElseIf onLeft Then
                handled = True
                Return New IntPtr(HTLEFT)
            ElseIf onRight Then
                handled = True
                Return New IntPtr(HTRIGHT)
            ElseIf onTop Then
                handled = True
                Return New IntPtr(HTTOP)
            ElseIf onBottom Then
                handled = True
                Return New IntPtr(HTBOTTOM)
            End If
        End If
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Both handlers are attached before the view-model becomes the DataContext. RequestFitToScreen
    ''' from the view-model refits the image to the scroll viewer, and property changes refresh the
    ''' PDF viewer.
    ''' </summary>
    Public Sub New(purchaseId As Long, billInvoiceNo As String, billDate As Date, supplierName As String)
        InitializeComponent()
        Dim vm = New DocumentUploadViewModel(purchaseId, billInvoiceNo, billDate, supplierName)
        AddHandler vm.RequestFitToScreen, AddressOf FitSelectedImage
        AddHandler vm.PropertyChanged, AddressOf ViewModel_PropertyChanged
        Me.DataContext = vm
    End Sub

    ''' <summary>
    ''' Only these two property names trigger a PDF reload, and they are matched as strings, so
    ''' renaming either view-model property requires changing them here too.
    ''' </summary>
    Private Sub ViewModel_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "SelectedDocument" OrElse e.PropertyName = "IsPdfSelected" Then
            LoadSelectedPdfInViewer()
        End If
    End Sub

    ''' <summary>
    ''' Window initialisation: bound the window to the screen's work area, then show any PDF that is
    ''' already selected.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' Responsive Maximization Constraint for Ultrawide Monitors
        Me.MaxHeight = SystemParameters.WorkArea.Height
        ' WorkArea excludes the taskbar, so capping MaxWidth and MaxHeight keeps a maximized
        ' borderless window from spreading past it or off the screen.
        Me.MaxWidth = SystemParameters.WorkArea.Width
        ' Shows a PDF that was already selected when the window appeared, because no property
        ' change may follow to trigger the load.
        LoadSelectedPdfInViewer()
    End Sub

    Private Sub Window_StateChanged(sender As Object, e As EventArgs)
        ' Modern title-bar: swap maximize icon glyph when state changes
        If maxIcon IsNot Nothing Then
            ' Keeps the caption button's glyph in step however the state changed: the button, a
            ' title-bar double-click or OS actions.
            maxIcon.Kind = If(Me.WindowState = WindowState.Maximized, PackIconMaterialKind.WindowRestore, PackIconMaterialKind.WindowMaximize)
        End If
    End Sub

    ''' <summary>
    ''' A left double-click toggles maximize and a single left press starts a drag. Other buttons
    ''' are ignored; DragMove itself requires the left button to be down.
    ''' </summary>
    Private Sub TitleBar_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            If e.ClickCount = 2 Then
                ToggleMaximize()
            Else
                Me.DragMove()
            End If
        End If
    End Sub

    Private Sub Minimize_Click(sender As Object, e As RoutedEventArgs)
        Me.WindowState = WindowState.Minimized
    End Sub

    Private Sub Maximize_Click(sender As Object, e As RoutedEventArgs)
        ToggleMaximize()
    End Sub

    ''' <summary>
    ''' Shared by the caption button and title-bar double-click. Any state other than Maximized,
    ''' including Minimized, goes to Maximized.
    ''' </summary>
    Private Sub ToggleMaximize()
        If Me.WindowState = WindowState.Maximized Then
            Me.WindowState = WindowState.Normal
        Else
            Me.WindowState = WindowState.Maximized
        End If
    End Sub

    Private Sub ImageScrollViewer_SizeChanged(sender As Object, e As SizeChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Skips the fit until the scroll viewer has been laid out larger than 50×50. This keeps a
    ''' collapsed or not-yet-measured viewport from producing a near-zero zoom. The viewport's
    ''' actual size is then passed to the view-model.
    ''' </summary>
    Private Sub FitSelectedImage()
        If ImageScrollViewer IsNot Nothing AndAlso ImageScrollViewer.ActualWidth > 50 AndAlso ImageScrollViewer.ActualHeight > 50 Then
            ViewModel?.FitToScreen(ImageScrollViewer.ActualWidth, ImageScrollViewer.ActualHeight)
        End If
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' In crop mode, Enter and Escape are consumed first, so Escape cancels the crop instead of
    ''' closing the window. Outside crop mode, Escape closes the window and Ctrl+V pastes.
    ''' </summary>
    Private Sub Window_KeyDown(sender As Object, e As KeyEventArgs)

        If ViewModel IsNot Nothing AndAlso ViewModel.IsCropping Then
            If e.Key = Key.Enter Then
                ExecuteApplyCrop()
                e.Handled = True
                Exit Sub
            ElseIf e.Key = Key.Escape Then
                ViewModel.CancelCrop()
                e.Handled = True
                Exit Sub
            End If
        End If

        If e.Key = Key.Escape Then
            Me.Close()
        ElseIf e.Key = Key.V AndAlso (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
            ViewModel?.PasteFromClipboard()
        End If
    End Sub

    ''' <summary>
    ''' Each dropped path is filtered by its lowercased extension, so ".JPG" passes. Files with
    ''' other extensions are skipped without any message. Accepted files are uploaded one by one in
    ''' drop order.
    ''' </summary>
    Private Sub Window_Drop(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim droppedFiles() As String = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
            If droppedFiles IsNot Nothing Then
                For Each p As String In droppedFiles
                    Dim ext As String = Path.GetExtension(p).ToLower()
                    If ext = ".pdf" OrElse ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".png" OrElse ext = ".bmp" OrElse ext = ".webp" OrElse ext = ".tif" Then
                        ViewModel?.UploadFile(p)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking a list entry opens a PDF in the external viewer, while an image is refitted
    ''' to the viewport instead.
    ''' </summary>
    Private Sub DocList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If ViewModel IsNot Nothing AndAlso ViewModel.SelectedDocument IsNot Nothing Then
            If ViewModel.SelectedDocument.IsPdf Then
                ViewModel.OpenSelectedPdfExternal()
            Else
                FitSelectedImage()
            End If
        End If
    End Sub

#Region "Zoom & Pan (Ctrl + Scroll)"

    ''' <summary>
    ''' Pan state: `_isDragging` is True between a left press and its release. `_lastMousePosition`
    ''' holds the previous pointer position relative to the scroll viewer, so each move scrolls by
    ''' the change since the last event.
    ''' </summary>
    Private _isDragging As Boolean = False
    Private _lastMousePosition As Point

    ''' <summary>
    ''' Marking the wheel event handled stops the scroll viewer from also scrolling. Each event
    ''' changes ZoomLevel by a fixed 0.15, whatever the size of Delta.
    ''' </summary>
    Private Sub ScrollViewer_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        If (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
            e.Handled = True
            If e.Delta > 0 Then
                If ViewModel IsNot Nothing Then ViewModel.ZoomLevel += 0.15
            Else
                If ViewModel IsNot Nothing Then ViewModel.ZoomLevel -= 0.15
            End If
        End If
    End Sub

    Private Sub ScrollViewer_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            _isDragging = True
            _lastMousePosition = e.GetPosition(ImageScrollViewer)
            ' Capturing the mouse keeps move and release events arriving even after the pointer
            ' leaves the viewer, so a drag always ends in ScrollViewer_MouseUp.
            ImageScrollViewer.CaptureMouse()
        End If
    End Sub

    Private Sub ScrollViewer_MouseMove(sender As Object, e As MouseEventArgs)
        If _isDragging Then
            Dim currentPosition = e.GetPosition(ImageScrollViewer)
            Dim deltaX = currentPosition.X - _lastMousePosition.X
            Dim deltaY = currentPosition.Y - _lastMousePosition.Y

            ' Subtracting the delta makes the content follow the cursor: dragging 30 units right
            ' lowers HorizontalOffset by 30, revealing content to the left.
            ImageScrollViewer.ScrollToHorizontalOffset(ImageScrollViewer.HorizontalOffset - deltaX)
            ImageScrollViewer.ScrollToVerticalOffset(ImageScrollViewer.VerticalOffset - deltaY)

            ' Storing the current point makes the next delta incremental. Without it, each move
            ' would reapply the whole distance dragged so far.
            _lastMousePosition = currentPosition
        End If
    End Sub

    Private Sub ScrollViewer_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            _isDragging = False
            ImageScrollViewer.ReleaseMouseCapture()
        End If
    End Sub

#End Region

#Region "Crop & Embedded Edit Surface (Canvas)"

    ''' <summary>
    ''' Crop drag state. The mode records what is being dragged. The start point and
    ''' `_initialCropRect` are a snapshot taken at the press, and every move is computed from them
    ''' rather than accumulated. `_cropRect` is the live selection in CropCanvas units and stays
    ''' Empty until the image is first sized.
    ''' </summary>
    Private _activeCropMode As CropDragMode = CropDragMode.None
    Private _cropStartPoint As Point
    Private _initialCropRect As Rect
    Private _cropRect As Rect = Rect.Empty

    ''' <summary>
    ''' Identifies which part of the selection is being dragged. NewSelection means a fresh
    ''' rectangle drawn from a press on the bare canvas.
    ''' </summary>
    Private Enum CropDragMode
        None
        Move
        ResizeTop
        ResizeBottom
        ResizeLeft
        ResizeRight
        ResizeTopLeft
        ResizeTopRight
        ResizeBottomLeft
        ResizeBottomRight
        NewSelection
    End Enum

    ''' <summary>
    ''' Each time the crop image's size changes (above 10×10), the selection resets to a 5% inset on
    ''' every side, at least 20 units wide and tall. A 400×300 image gives Rect(20, 15, 360, 270).
    ''' Resizing the window therefore replaces any selection the user made.
    ''' </summary>
    Private Sub CropImage_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        If CropImage.ActualWidth > 10 AndAlso CropImage.ActualHeight > 10 Then
            Dim offsetX As Double = CropImage.ActualWidth * 0.05
            Dim offsetY As Double = CropImage.ActualHeight * 0.05
            _cropRect = New Rect(offsetX, offsetY, Math.Max(20, CropImage.ActualWidth - offsetX * 2), Math.Max(20, CropImage.ActualHeight - offsetY * 2))
            UpdateCropVisuals()
        End If
    End Sub

    ''' <summary>
    ''' First clamps `_cropRect` into the canvas and writes it back, then lays out four dimming
    ''' strips, the box border and eight handles around it. The method does nothing until the canvas
    ''' has a size and the rectangle is non-empty.
    ''' </summary>
    Private Sub UpdateCropVisuals()
        If CropCanvas.ActualWidth <= 0 OrElse CropCanvas.ActualHeight <= 0 Then Exit Sub
        If _cropRect.IsEmpty OrElse _cropRect.Width <= 0 OrElse _cropRect.Height <= 0 Then Exit Sub

        ' The rectangle is pulled inside the canvas with a 20-unit minimum side. On a 300-wide
        ' canvas, Left 295 with Width 50 becomes Left = Min(280, 295) = 280 and Width = Max(20,
        ' Min(20, 50)) = 20.
        Dim safeLeft As Double = Math.Max(0, Math.Min(CropCanvas.ActualWidth - 20, _cropRect.Left))
        Dim safeTop As Double = Math.Max(0, Math.Min(CropCanvas.ActualHeight - 20, _cropRect.Top))
        Dim safeWidth As Double = Math.Max(20, Math.Min(CropCanvas.ActualWidth - safeLeft, _cropRect.Width))
        Dim safeHeight As Double = Math.Max(20, Math.Min(CropCanvas.ActualHeight - safeTop, _cropRect.Height))

        _cropRect = New Rect(safeLeft, safeTop, safeWidth, safeHeight)

        ' Overlays
        Canvas.SetLeft(RectTop, 0)
        ' The top and bottom strips span the full canvas width. The left and right strips cover
        ' only the selection's vertical span, so the four strips tile the area outside the
        ' selection without overlapping.
        Canvas.SetTop(RectTop, 0)
        RectTop.Width = Math.Max(0, CropCanvas.ActualWidth)
        RectTop.Height = Math.Max(0, _cropRect.Top)

        Canvas.SetLeft(RectBottom, 0)
        Canvas.SetTop(RectBottom, _cropRect.Bottom)
        RectBottom.Width = Math.Max(0, CropCanvas.ActualWidth)
        RectBottom.Height = Math.Max(0, CropCanvas.ActualHeight - _cropRect.Bottom)

        Canvas.SetLeft(RectLeft, 0)
        Canvas.SetTop(RectLeft, _cropRect.Top)
        RectLeft.Width = Math.Max(0, _cropRect.Left)
        RectLeft.Height = Math.Max(0, _cropRect.Height)

        Canvas.SetLeft(RectRight, _cropRect.Right)
        Canvas.SetTop(RectRight, _cropRect.Top)
        RectRight.Width = Math.Max(0, CropCanvas.ActualWidth - _cropRect.Right)
        RectRight.Height = Math.Max(0, _cropRect.Height)

        ' Box
        Canvas.SetLeft(CropBoxBorder, _cropRect.Left)
        Canvas.SetTop(CropBoxBorder, _cropRect.Top)
        CropBoxBorder.Width = Math.Max(0, _cropRect.Width)
        CropBoxBorder.Height = Math.Max(0, _cropRect.Height)

        ' Handles
        Canvas.SetLeft(HandleTop, _cropRect.Left + (_cropRect.Width - HandleTop.Width) / 2)
        ' Each handle is centred on its edge midpoint or corner by subtracting half of its own
        ' size. For a 10-wide top handle on a rectangle with Left 50 and Width 200, X = 50 + (200
        ' − 10) / 2 = 145.
        Canvas.SetTop(HandleTop, _cropRect.Top - HandleTop.Height / 2)

        Canvas.SetLeft(HandleBottom, _cropRect.Left + (_cropRect.Width - HandleBottom.Width) / 2)
        Canvas.SetTop(HandleBottom, _cropRect.Bottom - HandleBottom.Height / 2)

        Canvas.SetLeft(HandleLeft, _cropRect.Left - HandleLeft.Width / 2)
        Canvas.SetTop(HandleLeft, _cropRect.Top + (_cropRect.Height - HandleLeft.Height) / 2)

        Canvas.SetLeft(HandleRight, _cropRect.Right - HandleRight.Width / 2)
        Canvas.SetTop(HandleRight, _cropRect.Top + (_cropRect.Height - HandleRight.Height) / 2)

        Canvas.SetLeft(HandleTopLeft, _cropRect.Left - HandleTopLeft.Width / 2)
        Canvas.SetTop(HandleTopLeft, _cropRect.Top - HandleTopLeft.Height / 2)

        Canvas.SetLeft(HandleTopRight, _cropRect.Right - HandleTopRight.Width / 2)
        Canvas.SetTop(HandleTopRight, _cropRect.Top - HandleTopRight.Height / 2)

        Canvas.SetLeft(HandleBottomLeft, _cropRect.Left - HandleBottomLeft.Width / 2)
        Canvas.SetTop(HandleBottomLeft, _cropRect.Bottom - HandleBottomLeft.Height / 2)

        Canvas.SetLeft(HandleBottomRight, _cropRect.Right - HandleBottomRight.Width / 2)
        Canvas.SetTop(HandleBottomRight, _cropRect.Bottom - HandleBottomRight.Height / 2)
    End Sub

    Private Sub HandleTop_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Each handle's press maps to the resize mode for that edge or corner; all of them go
        ' through StartCropDrag.
        StartCropDrag(CropDragMode.ResizeTop, e)
    End Sub

    Private Sub HandleBottom_MouseDown(sender As Object, e As MouseButtonEventArgs)
        StartCropDrag(CropDragMode.ResizeBottom, e)
    End Sub

    Private Sub HandleLeft_MouseDown(sender As Object, e As MouseButtonEventArgs)
        StartCropDrag(CropDragMode.ResizeLeft, e)
    End Sub

    Private Sub HandleRight_MouseDown(sender As Object, e As MouseButtonEventArgs)
        StartCropDrag(CropDragMode.ResizeRight, e)
    End Sub

    Private Sub HandleTopLeft_MouseDown(sender As Object, e As MouseButtonEventArgs)
        StartCropDrag(CropDragMode.ResizeTopLeft, e)
    End Sub

    Private Sub HandleTopRight_MouseDown(sender As Object, e As MouseButtonEventArgs)
        StartCropDrag(CropDragMode.ResizeTopRight, e)
    End Sub

    Private Sub HandleBottomLeft_MouseDown(sender As Object, e As MouseButtonEventArgs)
        StartCropDrag(CropDragMode.ResizeBottomLeft, e)
    End Sub

    Private Sub HandleBottomRight_MouseDown(sender As Object, e As MouseButtonEventArgs)
        StartCropDrag(CropDragMode.ResizeBottomRight, e)
    End Sub

    Private Sub CropBoxBorder_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' A press on the box border moves the whole selection without changing its size.
        StartCropDrag(CropDragMode.Move, e)
    End Sub

    ''' <summary>
    ''' A press that reaches the canvas itself starts a fresh rectangle anchored at the press point.
    ''' Its size is zero until the first move, and the anchor serves as both start point and origin.
    ''' </summary>
    Private Sub CropCanvas_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            _cropStartPoint = e.GetPosition(CropCanvas)
            _activeCropMode = CropDragMode.NewSelection
            _initialCropRect = New Rect(_cropStartPoint, New Size(0, 0))
            CropCanvas.CaptureMouse()
        End If
    End Sub

    ''' <summary>
    ''' Snapshots the pointer position and the current rectangle so that MouseMove computes from the
    ''' press state. Capturing on the canvas keeps moves flowing to CropCanvas_MouseMove even when
    ''' the press began on a handle. The press is marked handled.
    ''' </summary>
    Private Sub StartCropDrag(mode As CropDragMode, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            _activeCropMode = mode
            _cropStartPoint = e.GetPosition(CropCanvas)
            _initialCropRect = _cropRect
            CropCanvas.CaptureMouse()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The pointer is clamped to the canvas, and dx/dy are measured from the press point. Each
    ''' resize case keeps the opposite edge of the snapshot fixed and keeps at least 20 units
    ''' between the two edges.
    ''' </summary>
    Private Sub CropCanvas_MouseMove(sender As Object, e As MouseEventArgs)
        If _activeCropMode = CropDragMode.None Then Exit Sub

        Dim currentPoint = e.GetPosition(CropCanvas)
        currentPoint.X = Math.Max(0, Math.Min(CropCanvas.ActualWidth, currentPoint.X))
        currentPoint.Y = Math.Max(0, Math.Min(CropCanvas.ActualHeight, currentPoint.Y))

        Dim dx = currentPoint.X - _cropStartPoint.X
        Dim dy = currentPoint.Y - _cropStartPoint.Y

        Select Case _activeCropMode
            Case CropDragMode.Move
                ' The snapshot size is kept and the origin is clamped so the box stays inside the
                ' canvas. On a 400-wide canvas, a 100-wide box at X 250 dragged by +80 lands at
                ' Min(300, 330) = 300.
                Dim newX = Math.Max(0, Math.Min(CropCanvas.ActualWidth - _initialCropRect.Width, _initialCropRect.X + dx))
                Dim newY = Math.Max(0, Math.Min(CropCanvas.ActualHeight - _initialCropRect.Height, _initialCropRect.Y + dy))
                _cropRect = New Rect(newX, newY, _initialCropRect.Width, _initialCropRect.Height)

            Case CropDragMode.ResizeLeft
                ' The left edge cannot go below 0 or come within 20 of the fixed right edge. With
                ' Right 200, dragging the left edge to 190 yields newX = Min(180, 190) = 180 and
                ' width 20.
                Dim newX = Math.Min(_initialCropRect.Right - 20, Math.Max(0, _initialCropRect.Left + dx))
                Dim newW = _initialCropRect.Right - newX
                _cropRect = New Rect(newX, _initialCropRect.Top, newW, _initialCropRect.Height)

            Case CropDragMode.ResizeRight
                ' The new right edge is clamped between Left + 20 and the canvas width; the width
                ' is that right edge minus the fixed Left.
                Dim newW = Math.Max(_initialCropRect.Left + 20, Math.Min(CropCanvas.ActualWidth, _initialCropRect.Right + dx)) - _initialCropRect.Left
                _cropRect = New Rect(_initialCropRect.Left, _initialCropRect.Top, newW, _initialCropRect.Height)

            Case CropDragMode.ResizeTop
                Dim newY = Math.Min(_initialCropRect.Bottom - 20, Math.Max(0, _initialCropRect.Top + dy))
                Dim newH = _initialCropRect.Bottom - newY
                _cropRect = New Rect(_initialCropRect.Left, newY, _initialCropRect.Width, newH)

            Case CropDragMode.ResizeBottom
                Dim newH = Math.Max(_initialCropRect.Top + 20, Math.Min(CropCanvas.ActualHeight, _initialCropRect.Bottom + dy)) - _initialCropRect.Top
                _cropRect = New Rect(_initialCropRect.Left, _initialCropRect.Top, _initialCropRect.Width, newH)

            Case CropDragMode.ResizeTopLeft
                Dim newX = Math.Min(_initialCropRect.Right - 20, Math.Max(0, _initialCropRect.Left + dx))
                Dim newY = Math.Min(_initialCropRect.Bottom - 20, Math.Max(0, _initialCropRect.Top + dy))
                _cropRect = New Rect(newX, newY, _initialCropRect.Right - newX, _initialCropRect.Bottom - newY)

            Case CropDragMode.ResizeTopRight
                ' In the corner cases, newW and newH hold right and bottom coordinates rather than
                ' sizes; the fixed Left or Top is subtracted when the Rect is built.
                Dim newW = Math.Max(_initialCropRect.Left + 20, Math.Min(CropCanvas.ActualWidth, _initialCropRect.Right + dx))
                Dim newY = Math.Min(_initialCropRect.Bottom - 20, Math.Max(0, _initialCropRect.Top + dy))
                _cropRect = New Rect(_initialCropRect.Left, newY, newW - _initialCropRect.Left, _initialCropRect.Bottom - newY)

            Case CropDragMode.ResizeBottomLeft
                Dim newX = Math.Min(_initialCropRect.Right - 20, Math.Max(0, _initialCropRect.Left + dx))
                Dim newH = Math.Max(_initialCropRect.Top + 20, Math.Min(CropCanvas.ActualHeight, _initialCropRect.Bottom + dy))
                _cropRect = New Rect(newX, _initialCropRect.Top, _initialCropRect.Right - newX, newH - _initialCropRect.Top)

            Case CropDragMode.ResizeBottomRight
                Dim newW = Math.Max(_initialCropRect.Left + 20, Math.Min(CropCanvas.ActualWidth, _initialCropRect.Right + dx))
                Dim newH = Math.Max(_initialCropRect.Top + 20, Math.Min(CropCanvas.ActualHeight, _initialCropRect.Bottom + dy))
                _cropRect = New Rect(_initialCropRect.Left, _initialCropRect.Top, newW - _initialCropRect.Left, newH - _initialCropRect.Top)

            Case CropDragMode.NewSelection
                ' Normalising the corners lets the drag run in any direction. A press at (100,100)
                ' moved to (60,130) gives Rect(60, 100, 40, 30). Sides are at least 10 here, and
                ' UpdateCropVisuals then raises them to 20.
                Dim x1 = Math.Min(_cropStartPoint.X, currentPoint.X)
                Dim y1 = Math.Min(_cropStartPoint.Y, currentPoint.Y)
                Dim x2 = Math.Max(_cropStartPoint.X, currentPoint.X)
                Dim y2 = Math.Max(_cropStartPoint.Y, currentPoint.Y)
                _cropRect = New Rect(x1, y1, Math.Max(10, x2 - x1), Math.Max(10, y2 - y1))
        End Select

        ' Each move goes through the clamp in UpdateCropVisuals, which also writes the adjusted
        ' rectangle back to `_cropRect`.
        UpdateCropVisuals()
    End Sub

    ''' <summary>
    ''' Ends any drag and releases capture. A selection left under 20 units on either side is
    ''' replaced by the default 5% inset of the canvas.
    ''' </summary>
    Private Sub CropCanvas_MouseUp(sender As Object, e As MouseButtonEventArgs)
        If _activeCropMode <> CropDragMode.None Then
            _activeCropMode = CropDragMode.None
            CropCanvas.ReleaseMouseCapture()

            If _cropRect.Width < 20 OrElse _cropRect.Height < 20 Then
                Dim offsetX = CropCanvas.ActualWidth * 0.05
                Dim offsetY = CropCanvas.ActualHeight * 0.05
                _cropRect = New Rect(offsetX, offsetY, Math.Max(20, CropCanvas.ActualWidth - offsetX * 2), Math.Max(20, CropCanvas.ActualHeight - offsetY * 2))
                UpdateCropVisuals()
            End If
        End If
    End Sub

    Private Sub ApplyCrop_Click(sender As Object, e As RoutedEventArgs)
        ExecuteApplyCrop()
    End Sub

    Private Sub CancelCrop_Click(sender As Object, e As RoutedEventArgs)
        ViewModel?.CancelCrop()
    End Sub

    ''' <summary>
    ''' Maps the canvas-space selection to bitmap pixels by scaling with pixel size over canvas
    ''' size, treating the canvas as covering the whole bitmap. A 2000×1500 bitmap on a 400×300
    ''' canvas scales by 5, so Rect(20, 15, 360, 270) becomes Int32Rect(100, 75, 1800, 1350).
    ''' </summary>
    Private Sub ExecuteApplyCrop()
        If ViewModel Is Nothing OrElse Not ViewModel.IsCropping Then Exit Sub
        If CropCanvas.ActualWidth <= 0 OrElse CropCanvas.ActualHeight <= 0 Then Exit Sub

        Dim bmpSrc As BitmapSource = TryCast(ViewModel.SelectedImageSource, BitmapSource)
        If bmpSrc Is Nothing Then Exit Sub

        Dim scaleX As Double = bmpSrc.PixelWidth / CropCanvas.ActualWidth
        Dim scaleY As Double = bmpSrc.PixelHeight / CropCanvas.ActualHeight

        Dim px As Integer = Math.Max(0, CInt(_cropRect.Left * scaleX))
        Dim py As Integer = Math.Max(0, CInt(_cropRect.Top * scaleY))
        ' CInt rounds, so the width and height are capped at the pixels remaining from the origin,
        ' keeping the crop region inside the bitmap.
        Dim pw As Integer = Math.Min(bmpSrc.PixelWidth - px, CInt(_cropRect.Width * scaleX))
        Dim ph As Integer = Math.Min(bmpSrc.PixelHeight - py, CInt(_cropRect.Height * scaleY))

        ' After rounding and capping, a region under one pixel on either axis is rejected with a
        ' warning and nothing is saved.
        If pw < 1 OrElse ph < 1 Then
            MessageBox.Show("Crop area is too small.", "Crop Document", MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        Try
            Dim cropRectInt As New System.Windows.Int32Rect(px, py, pw, ph)
            Dim cropped As New CroppedBitmap(bmpSrc, cropRectInt)
            ' Freezing makes the cropped bitmap immutable and usable across threads before it is
            ' handed to the view-model. Any exception while building or saving is shown in a
            ' message box.
            If cropped.CanFreeze Then cropped.Freeze()
            ViewModel.SaveCroppedDocument(cropped)
        Catch ex As Exception
            MessageBox.Show("Failed to crop image: " & ex.Message, "Crop Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

#Region "PDF Viewer Logic"
    ''' <summary>
    ''' `_currentLoadedPdfPath` is the file shown in the browser; it lets reloads be skipped and
    ''' gives the preview dialog its source. `_pdfFullScreenHooked` makes the CoreWebView2 handlers
    ''' attach once. `_isOpeningDocPdfPreview` prevents overlapping preview dialogs.
    ''' </summary>
    Private _currentLoadedPdfPath As String = ""
    Private _pdfFullScreenHooked As Boolean = False
    Private _isOpeningDocPdfPreview As Boolean = False

    ''' <summary>
    ''' Called from Loaded and from view-model property changes. With no PDF selected, it clears the
    ''' path and hides the host and browser. A missing temp file shows the fallback card. A path
    ''' already displayed is left as is. Otherwise the browser is initialised and navigated to the
    ''' file, and any exception switches to the fallback card.
    ''' </summary>
    Private Async Sub LoadSelectedPdfInViewer()
        If ViewModel Is Nothing OrElse Not ViewModel.IsPdfSelected OrElse ViewModel.SelectedDocument Is Nothing Then
            _currentLoadedPdfPath = ""
            If PdfHostGrid IsNot Nothing Then PdfHostGrid.Visibility = Visibility.Collapsed
            If PdfViewerBrowser IsNot Nothing Then PdfViewerBrowser.Visibility = Visibility.Collapsed
            Exit Sub
        End If

        Try
            Dim targetPdfPath As String = ViewModel.GetSelectedPdfTempPath()
            If String.IsNullOrWhiteSpace(targetPdfPath) OrElse Not File.Exists(targetPdfPath) Then
                If PdfFallbackCard IsNot Nothing Then PdfFallbackCard.Visibility = Visibility.Visible
                If PdfViewerBrowser IsNot Nothing Then PdfViewerBrowser.Visibility = Visibility.Collapsed
                Exit Sub
            End If

            If PdfHostGrid IsNot Nothing Then PdfHostGrid.Visibility = Visibility.Visible

            ' Paths are compared ignoring case. A repeat request for the visible PDF returns
            ' before navigating, so the page and the hooks injected into it are kept.
            If String.Equals(_currentLoadedPdfPath, targetPdfPath, StringComparison.OrdinalIgnoreCase) AndAlso _
               PdfViewerBrowser IsNot Nothing AndAlso PdfViewerBrowser.Visibility = Visibility.Visible Then
                Exit Sub
            End If

            _currentLoadedPdfPath = targetPdfPath

            If PdfViewerBrowser IsNot Nothing Then
                ' CoreWebView2 is Nothing until this await completes. Continuations run on the UI
                ' thread, and the hook flag is tested and set with no await in between, so
                ' overlapping calls still attach the handlers only once.
                Await PdfViewerBrowser.EnsureCoreWebView2Async(Nothing)

                If Not _pdfFullScreenHooked AndAlso PdfViewerBrowser.CoreWebView2 IsNot Nothing Then
                    _pdfFullScreenHooked = True
                    AddHandler PdfViewerBrowser.CoreWebView2.ContainsFullScreenElementChanged, AddressOf OnDocPdfFullScreenChanged
                    AddHandler PdfViewerBrowser.CoreWebView2.NavigationCompleted, AddressOf OnDocPdfNavigationCompleted
                    Try
                        ' Subscribing to Target.receivedMessageFromTarget routes messages from
                        ' attached helper targets, including Runtime.bindingCalled, to
                        ' OnDocCdpTargetMessageReceived. If subscribing throws, the PDF still
                        ' loads without that route.
                        AddHandler PdfViewerBrowser.CoreWebView2.GetDevToolsProtocolEventReceiver("Target.receivedMessageFromTarget").DevToolsProtocolEventReceived, AddressOf OnDocCdpTargetMessageReceived
                    Catch
                    End Try
                End If

                ' Constructing a Uri from an absolute local path yields a file URI, which WebView2
                ' opens in its built-in PDF viewer.
                PdfViewerBrowser.Source = New Uri(targetPdfPath)
                PdfViewerBrowser.Visibility = Visibility.Visible

                If PdfFallbackCard IsNot Nothing Then PdfFallbackCard.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            If PdfViewerBrowser IsNot Nothing Then PdfViewerBrowser.Visibility = Visibility.Collapsed
            If PdfFallbackCard IsNot Nothing Then PdfFallbackCard.Visibility = Visibility.Visible
        End Try
    End Sub

    ' === PDF PREVIEW DIALOG ===
    ' Opens the currently loaded PDF in a separate modal viewer window, once at a time.
    Private Sub OpenDocPdfPreviewDialog()
        ' Uses the path last loaded into the browser, not the current selection, and returns
        ' quietly if that file no longer exists.
        Dim pdfPath As String = _currentLoadedPdfPath
        If String.IsNullOrWhiteSpace(pdfPath) OrElse Not IO.File.Exists(pdfPath) Then Return
        If _isOpeningDocPdfPreview Then Return

        _isOpeningDocPdfPreview = True
        ' BeginInvoke defers ShowDialog so the calling DevTools or full-screen handler can return
        ' first. The flag is cleared in Finally only after the modal dialog closes or fails, so
        ' repeated triggers in the meantime are ignored.
        Me.Dispatcher.BeginInvoke(Sub()
                                      Try
                                          Dim viewer As New PdfViewerWindow(pdfPath)
                                          viewer.Owner = Me
                                          viewer.ShowDialog()
                                      Catch
                                      Finally
                                          _isOpeningDocPdfPreview = False
                                      End Try
                                  End Sub, System.Windows.Threading.DispatcherPriority.Normal)
    End Sub

    ' Caches the DevTools session id of each attached PDF helper target.
    Private ReadOnly _docTargetSessions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ' Light CDP listener — only reacts to the openErpPdfPreview binding being called inside a target.
    Private Sub OnDocCdpTargetMessageReceived(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        ' The event's parameter JSON carries the target's message as an escaped string, so a plain
        ' text search is used instead of parsing the nested JSON. Repeated hits are absorbed by
        ' the dialog's own guard.
        Try
            Dim json As String = e.ParameterObjectAsJson
            If Not String.IsNullOrEmpty(json) AndAlso json.Contains("Runtime.bindingCalled") AndAlso json.Contains("openErpPdfPreview") Then
                OpenDocPdfPreviewDialog()
            End If
        Catch
        End Try
    End Sub

    ' After each navigation, hooks the PDF viewer's full-screen button (polling a few times so a
    ' late-rendered toolbar is caught) so that it calls the openErpPdfPreview binding instead.
    Private Async Sub OnDocPdfNavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' Does nothing if the browser or its core is gone. Each attempt injects into the main page
        ' and then into every PDF helper target.
        Try
            If PdfViewerBrowser Is Nothing OrElse PdfViewerBrowser.CoreWebView2 Is Nothing Then Exit Sub
            Dim wv As CoreWebView2 = PdfViewerBrowser.CoreWebView2

            ' The delays are awaited one after another, so attempts run about 100, 350, 850 and
            ' 1850 ms after navigation. Rerunning is harmless: `window.__erpFsHooked` stops a page
            ' from getting a second click listener, and cached sessions avoid reattaching.
            Dim delaysMs() As Integer = {100, 250, 500, 1000}
            ' Intercepts clicks on the PDF viewer's full-screen button and calls openErpPdfPreview('OPEN') instead.
            Dim openScript As String =
                "(function(){ if(!window.__erpFsHooked){ window.__erpFsHooked=true; window.addEventListener('click', function(e){ var btn = e.target && e.target.closest ? e.target.closest('#full-screen, [title=""Enter PDF full screen""], [aria-label=""Enter PDF full screen""]') : null; if(btn){ e.preventDefault(); e.stopPropagation(); e.stopImmediatePropagation(); if(window.openErpPdfPreview){ window.openErpPdfPreview('OPEN'); } return false; } }, true); } return !!document.getElementById('full-screen'); })()"
            For Each delayMs In delaysMs
                Await System.Threading.Tasks.Task.Delay(delayMs)

                ' First try direct injection (owned PDF path)
                Try
                    ' Runs the hook in the main document. Its click listener calls
                    ' window.openErpPdfPreview only when that function exists.
                    Dim res As String = Await wv.ExecuteScriptAsync(openScript)
                    ' The PDF toolbar may live in a separate helper target,
                    ' so the CDP-based injection below still runs.
                Catch
                End Try

                ' Any exception in this block abandons the remaining targets for this attempt
                ' only; the next delay tries again.
                Try
                    ' Enable target discovery
                    Dim targetsJson As String = Await wv.CallDevToolsProtocolMethodAsync("Target.getTargets", "{}")
                    Using doc As System.Text.Json.JsonDocument = System.Text.Json.JsonDocument.Parse(targetsJson)
                        Dim infosElem As System.Text.Json.JsonElement
                        If doc.RootElement.TryGetProperty("targetInfos", infosElem) Then
                            For Each info As System.Text.Json.JsonElement In infosElem.EnumerateArray()
                                ' TryGetProperty is given Nothing only to test whether the field
                                ' exists. A missing url or targetId becomes an empty string, and
                                ' that target is skipped.
                                Dim url As String = If(info.TryGetProperty("url", Nothing), info.GetProperty("url").GetString(), "")
                                Dim targetId As String = If(info.TryGetProperty("targetId", Nothing), info.GetProperty("targetId").GetString(), "")

                                ' Only operate on Chromium's PDF viewer helper pages
                                If String.IsNullOrEmpty(url) OrElse String.IsNullOrEmpty(targetId) OrElse url.IndexOf("edge_pdf", StringComparison.OrdinalIgnoreCase) < 0 Then
                                    Continue For
                                End If

                                Dim sessionId As String = ""
                                ' Sessions are cached per targetId, so later attempts and
                                ' navigations reuse them. With flatten = False, commands go in
                                ' through Target.sendMessageToTarget, and replies and events come
                                ' back as Target.receivedMessageFromTarget, the event subscribed
                                ' in LoadSelectedPdfInViewer.
                                If _docTargetSessions.TryGetValue(targetId, sessionId) AndAlso Not String.IsNullOrEmpty(sessionId) Then
                                    ' ok
                                Else
                                    Dim attachParams As String = JsonSerializer.Serialize(New With {.targetId = targetId, .flatten = False})
                                    Dim attachJson As String = Await wv.CallDevToolsProtocolMethodAsync("Target.attachToTarget", attachParams)
                                    Using atDoc As System.Text.Json.JsonDocument = System.Text.Json.JsonDocument.Parse(attachJson)
                                        Dim sid As System.Text.Json.JsonElement
                                        If atDoc.RootElement.TryGetProperty("sessionId", sid) Then
                                            sessionId = sid.GetString()
                                            _docTargetSessions(targetId) = sessionId
                                        End If
                                    End Using
                                End If

                                ' An attach that returned no session id leaves the target unhooked
                                ' for this attempt.
                                If String.IsNullOrEmpty(sessionId) Then Continue For

                                ' Enable Runtime in the target so Runtime.bindingCalled fires there
                                Dim enableInner As String = "{""id"":1,""method"":""Runtime.enable"",""params"":{}}"
                                ' Runtime must be enabled in the target for its
                                ' Runtime.bindingCalled events to be reported. The inner ids 1, 2
                                ' and 3 are fixed, and replies arrive as events rather than being
                                ' awaited here.
                                Await wv.CallDevToolsProtocolMethodAsync("Target.sendMessageToTarget",
                                    JsonSerializer.Serialize(New With {.sessionId = sessionId, .message = enableInner}))

                                ' Add the binding
                                Dim addBindingInner As String = "{""id"":2,""method"":""Runtime.addBinding"",""params"":{""name"":""openErpPdfPreview""}}"
                                ' addBinding defines window.openErpPdfPreview inside the target.
                                ' Calling it from the injected click listener emits
                                ' Runtime.bindingCalled, which opens the preview dialog.
                                Await wv.CallDevToolsProtocolMethodAsync("Target.sendMessageToTarget",
                                    JsonSerializer.Serialize(New With {.sessionId = sessionId, .message = addBindingInner}))

                                ' Evaluate the same fullscreen-listener script inside the helper
                                Dim evalInner As String = JsonSerializer.Serialize(New With {.id = 3, .method = "Runtime.evaluate", .params = New With {.expression = openScript}})
                                ' openScript is serialized into the inner evaluate message, which
                                ' is then serialized again as a string inside the outer
                                ' parameters. This escapes its quotes correctly at both levels.
                                Await wv.CallDevToolsProtocolMethodAsync("Target.sendMessageToTarget",
                                    JsonSerializer.Serialize(New With {.sessionId = sessionId, .message = evalInner}))
                            Next
                        End If
                    End Using
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Alternative route for when the page actually enters full screen. It reacts only to entering,
    ''' leaves full screen with script so the embedded view returns to normal, then opens the modal
    ''' preview. All errors are ignored.
    ''' </summary>
    Private Async Sub OnDocPdfFullScreenChanged(sender As Object, e As Object)
        Try
            If PdfViewerBrowser Is Nothing OrElse PdfViewerBrowser.CoreWebView2 Is Nothing Then Exit Sub
            If Not PdfViewerBrowser.CoreWebView2.ContainsFullScreenElement Then Exit Sub

            Try
                Await PdfViewerBrowser.CoreWebView2.ExecuteScriptAsync("if (document.fullscreenElement) { document.exitFullscreen(); }")
            Catch
            End Try

            OpenDocPdfPreviewDialog()
        Catch
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Disposes the WebView2 control after the base close handling so its browser resources are
    ''' released; any failure while disposing is ignored.
    ''' </summary>
    Protected Overrides Sub OnClosed(e As EventArgs)
        MyBase.OnClosed(e)
        Try
            If PdfViewerBrowser IsNot Nothing Then PdfViewerBrowser.Dispose()
        Catch

        End Try
    End Sub
End Class

' Plays a GIF in a WPF Image by decoding every frame into memory up front and swapping Source on a
' timer. A path change, or the Loaded event, calls LoadGif, which stops any running timer,
' resolves the path, and falls back to Assets\loading.gif under the application base directory.
' Unloaded stops the timer, and the next Loaded starts playback again from the first frame. All
' frames share one fixed 40 ms interval.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Public Class AnimatedGifControl
    Inherits Image

    ''' <summary>
    ''' Exists only while more than one frame is playing; Nothing otherwise, and LoadGif and
    ''' Unloaded must stop it before dropping it.
    ''' </summary>
    Private _timer As DispatcherTimer
    Private _framesList As List(Of BitmapSource)
    Private _frameIndex As Integer = 0

    Public Shared ReadOnly GifPathProperty As DependencyProperty = DependencyProperty.Register(
        "GifPath", GetType(String), GetType(AnimatedGifControl), New PropertyMetadata("", AddressOf OnGifPathChanged))

    Public Property GifPath As String
        Get
            Return GetValue(GifPathProperty)
        End Get
        Set(ByVal value As String)
            SetValue(GifPathProperty, value)
        End Set
    End Property

    Private Shared Sub OnGifPathChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim ctrl = TryCast(d, AnimatedGifControl)
        If ctrl IsNot Nothing Then
            ' A Nothing value becomes an empty string, which LoadGif combines with the base
            ' directory and then replaces with the fallback GIF.
            ctrl.LoadGif(If(e.NewValue IsNot Nothing, e.NewValue.ToString(), ""))
        End If
    End Sub

    Public Sub New()
        AddHandler Me.Loaded, AddressOf AnimatedGifControl_Loaded
        AddHandler Me.Unloaded, AddressOf AnimatedGifControl_Unloaded
    End Sub

    Private Sub AnimatedGifControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If String.IsNullOrWhiteSpace(GifPath) Then
            ' Assigning the property starts loading through OnGifPathChanged, so no direct LoadGif
            ' call is needed in this branch.
            GifPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Assets", "loading.gif")
        Else
            ' The path may have been loaded before, but Unloaded stopped the timer, so loading
            ' again restarts the animation.
            LoadGif(GifPath)
        End If
    End Sub

    Private Sub AnimatedGifControl_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If _timer IsNot Nothing Then
            _timer.Stop()
            _timer = Nothing
        End If
    End Sub

    Public Sub LoadGif(pathStr As String)
        If _timer IsNot Nothing Then
            _timer.Stop()
            _timer = Nothing
        End If

        ' 1. Resolve Path (Handle Relative vs Absolute)
        Dim finalPath As String = If(pathStr, "")

        ' If it's not an absolute path (doesn't contain drive root e.g., C:\),
        ' treat it as relative to the application's startup directory
        If Not Path.IsPathRooted(finalPath) Then
            finalPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, finalPath)
        End If

        ' 2. Fallback if file doesn't exist
        ' If the specific GIF can't be found, try the default loading.gif in the Assets folder
        If Not File.Exists(finalPath) Then
            Dim defaultGif = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Assets", "loading.gif")
            ' If neither file exists, the previous Source stays in place with no timer running.
            If File.Exists(defaultGif) Then
                finalPath = defaultGif
            End If
        End If

        If File.Exists(finalPath) Then
            Try
                ' Read bytes and cache immediately to avoid file locking
                Dim bytes As Byte() = File.ReadAllBytes(finalPath)
                Using ms As New MemoryStream(bytes)
                    ' OnLoad decodes everything while the constructor runs, so the stream can be
                    ' disposed at the end of the Using block.
                    Dim gifDecoder As New GifBitmapDecoder(ms, BitmapCreateOptions.None, BitmapCacheOption.OnLoad)

                    If gifDecoder.Frames.Count > 0 Then
                        Dim framesList As New List(Of BitmapSource)
                        For Each frame As BitmapSource In gifDecoder.Frames
                            ' Frozen clones are immutable and no longer depend on the decoder or
                            ' the stream.
                            Dim frameClone = frame.Clone()
                            frameClone.Freeze()
                            framesList.Add(frameClone)
                        Next

                        _framesList = framesList
                        _frameIndex = 0
                        Me.Source = _framesList(0)

                        ' A single-frame GIF is shown as a still image and gets no timer.
                        If _framesList.Count > 1 Then
                            _timer = New DispatcherTimer(DispatcherPriority.Send)
                            _timer.Interval = TimeSpan.FromMilliseconds(40)

                            AddHandler _timer.Tick, Sub(s, ev)
                                If _framesList IsNot Nothing AndAlso _framesList.Count > 0 Then
                                    ' The index wraps around. With 3 frames it runs 0, 1, 2, 0,
                                    ' which shows each frame for 40 ms and repeats the cycle every
                                    ' 120 ms.
                                    _frameIndex = (_frameIndex + 1) Mod _framesList.Count
                                    Me.Source = _framesList(_frameIndex)
                                    Me.InvalidateVisual()
                                End If
                            End Sub
                            _timer.Start()
                        End If
                    End If
                End Using
            Catch ex As Exception
            End Try
        End If
    End Sub
End Class

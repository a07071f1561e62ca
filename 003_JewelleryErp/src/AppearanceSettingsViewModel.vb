' Holds the appearance settings screen's state: a font size, and a theme colour kept in three
' linked forms (hex text, RGB bytes, and HSV with a canvas selector). A change made through any
' one form is converted into the others and raised as property notifications. It is then written
' to the current user's registry and pushed to the running program through Application's setters.
' The constructor reads saved values back and parses the colour, so RGB and HSV start consistent
' with the stored hex. The _isUpdatingInternal flag is set while one form rewrites the others.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Win32

Public Class AppearanceSettingsViewModel
    Inherits ViewModelBase

    Private _fontSize As Double = 12
    Public Property FontSize As Double
        Get
            Return _fontSize
        End Get
        Set(value As Double)
            ' The size is saved and applied only when SetProperty returns True, so setting the
            ' same size again writes nothing.
            If Me.SetProperty(_fontSize, value, NameOf(FontSize)) Then
                ApplyAndSaveFontSize(value)
            End If
        End Set
    End Property

    Private _themeColor As String = "#4377C5"
    Public Property ThemeColor As String
        Get
            Return _themeColor
        End Get
        Set(value As String)
            If Me.SetProperty(_themeColor, value, NameOf(ThemeColor)) Then
                ' While an internal update is running, the hex text is not parsed again, so the
                ' RGB and HSV fields just computed stay as they are.
                If Not _isUpdatingInternal Then ParseHexColor(value)
                ' Only text that parsed to the current RGB channels is saved and applied.
                If If(value, "").Trim().TrimStart("#"c).ToUpperInvariant() = $"{_colorR:X2}{_colorG:X2}{_colorB:X2}" Then
                    ' For example, "#ff8000" trims and upper-cases to "FF8000", which matches the
                    ' bytes 255,128,0 in X2 form, so it is applied. "#abc" fails the six-character
                    ' check in ParseHexColor, leaves RGB unchanged, and stays in the property
                    ' without being saved.
                    ApplyAndSaveThemeColor(_themeColor)
                End If
            End If
        End Set
    End Property

    Private _colorR As Byte = 249
    Public Property ColorR As Byte
        Get
            Return _colorR
        End Get
        Set(value As Byte)
            If Me.SetProperty(_colorR, value, NameOf(ColorR)) Then
                ' Each changed channel rebuilds the hex text and HSV and then saves, so every
                ' distinct slider value is written to the registry.
                If Not _isUpdatingInternal Then UpdateFromRgb()
            End If
        End Set
    End Property

    Private _colorG As Byte = 72
    Public Property ColorG As Byte
        Get
            Return _colorG
        End Get
        Set(value As Byte)
            If Me.SetProperty(_colorG, value, NameOf(ColorG)) Then
                If Not _isUpdatingInternal Then UpdateFromRgb()
            End If
        End Set
    End Property

    Private _colorB As Byte = 72
    Public Property ColorB As Byte
        Get
            Return _colorB
        End Get
        Set(value As Byte)
            If Me.SetProperty(_colorB, value, NameOf(ColorB)) Then
                If Not _isUpdatingInternal Then UpdateFromRgb()
            End If
        End Set
    End Property

    ' HSV properties for picker
    Private _hue As Double = 0
    Public Property Hue As Double
        Get
            Return _hue
        End Get
        Set(value As Double)
            If Me.SetProperty(_hue, value, NameOf(Hue)) Then
                ' PureHueBrush depends only on the hue, so it is refreshed even when the colour
                ' recomputation is suppressed.
                OnPropertyChanged(NameOf(PureHueBrush))
                If Not _isUpdatingInternal Then UpdateFromHsv()
            End If
        End Set
    End Property

    Private _sat As Double = 0.71 ' 0..1
    Public Property Sat As Double
        Get
            Return _sat
        End Get
        Set(value As Double)
            ' Sat and Val setters only store and notify. The colour is recomputed from them by
            ' UpdateFromCanvasPosition, which writes the fields and then calls UpdateFromHsv.
            Me.SetProperty(_sat, value, NameOf(Sat))
        End Set
    End Property

    Private _val As Double = 0.98 ' 0..1
    Public Property Val As Double
        Get
            Return _val
        End Get
        Set(value As Double)
            Me.SetProperty(_val, value, NameOf(Val))
        End Set
    End Property

    Private _selectorX As Double = 220
    Public Property SelectorX As Double
        Get
            Return _selectorX
        End Get
        Set(value As Double)
            ' The selector coordinates are written only by UpdateFromCanvasPosition; a colour
            ' change through RGB or hex leaves them where they were.
            Me.SetProperty(_selectorX, value, NameOf(SelectorX))
        End Set
    End Property

    Private _selectorY As Double = 10
    Public Property SelectorY As Double
        Get
            Return _selectorY
        End Get
        Set(value As Double)
            Me.SetProperty(_selectorY, value, NameOf(SelectorY))
        End Set
    End Property

    ''' <summary>
    ''' True while one colour form is rewriting the others. Setters check it so that values echoed
    ''' back through bindings during the notifications do not start a second conversion and save.
    ''' </summary>
    Private _isUpdatingInternal As Boolean = False

    Public ReadOnly Property PureHueBrush As SolidColorBrush
        Get
            ' Full saturation and value give the brightest colour of the current hue, whatever Sat
            ' and Val are.
            Dim pureColor = ColorFromHsv(_hue, 1, 1)
            Return New SolidColorBrush(pureColor)
        End Get
    End Property

    Public ReadOnly Property ColorPreviewBrush As SolidColorBrush
        Get
            ' A new brush is built on every read, so the preview changes only when
            ' ColorPreviewBrush is notified.
            Return New SolidColorBrush(Color.FromRgb(_colorR, _colorG, _colorB))
        End Get
    End Property

    Public Sub New()
        ' Load saved settings
        Dim savedFont As Double = 12
        Dim savedTheme As String = "#4377C5"

        Try
            ' The key is opened read-only. A missing key, or any exception, leaves the defaults in
            ' place.
            Using key = Registry.CurrentUser.OpenSubKey("SOFTWARE\TalneRa", False)
                If key IsNot Nothing Then
                    Dim valFont = key.GetValue("FontSize")
                    Dim parsedFont As Double
                    ' SetValue stores a Double as text, so it is read back with TryParse; text
                    ' that does not parse keeps 12.
                    If valFont IsNot Nothing AndAlso Double.TryParse(valFont.ToString(), parsedFont) Then savedFont = parsedFont

                    Dim valTheme = key.GetValue("ThemeColor")
                    If valTheme IsNot Nothing Then savedTheme = valTheme.ToString()
                End If
            End Using
        Catch ex As Exception
            ' Ignore errors
        End Try

        ' Backing fields are assigned directly so the setters do not write the loaded values back
        ' to the registry or reapply them.
        _fontSize = savedFont
        _themeColor = savedTheme

        ' Derives RGB and HSV from the stored hex. A stored value that does not parse leaves the
        ' field defaults for RGB and HSV.
        ParseHexColor(_themeColor)
    End Sub

    ' Parse hex string like "#RRGGBB" into R/G/B and update HSV
    Private Sub ParseHexColor(hex As String)
        If String.IsNullOrWhiteSpace(hex) Then Return
        Dim value = hex.Trim().TrimStart("#"c)
        ' After trimming spaces and leading '#' characters, only exactly six characters are
        ' accepted; anything else returns without changing state.
        If value.Length <> 6 Then Return

        Try
            ' Convert.ToByte with base 16 throws on non-hex digits. The Catch below absorbs this
            ' before any field has been changed.
            Dim r = Convert.ToByte(value.Substring(0, 2), 16)
            Dim g = Convert.ToByte(value.Substring(2, 2), 16)
            Dim b = Convert.ToByte(value.Substring(4, 2), 16)

            _isUpdatingInternal = True ' Prevent loop
            _colorR = r
            _colorG = g
            _colorB = b
            OnPropertyChanged(NameOf(ColorR))
            OnPropertyChanged(NameOf(ColorG))
            OnPropertyChanged(NameOf(ColorB))
            OnPropertyChanged(NameOf(ColorPreviewBrush))

            Dim col = Color.FromRgb(r, g, b)
            ' Hue, Sat and Val are written ByRef straight into the backing fields, bypassing their
            ' setters; only Hue and PureHueBrush are notified afterwards.
            ColorToHsv(col, _hue, _sat, _val)
            OnPropertyChanged(NameOf(Hue))
            OnPropertyChanged(NameOf(PureHueBrush))
            _isUpdatingInternal = False
        Catch
            ' ignore
            _isUpdatingInternal = False
        End Try
    End Sub

    Private Sub UpdateFromRgb()
        _isUpdatingInternal = True
        Dim col = Color.FromRgb(_colorR, _colorG, _colorB)
        ' X2 gives upper-case two-digit hex, so 255,128,0 becomes "#FF8000", the same form the
        ' ThemeColor setter compares against.
        _themeColor = $"#{_colorR:X2}{_colorG:X2}{_colorB:X2}"
        OnPropertyChanged(NameOf(ThemeColor))
        OnPropertyChanged(NameOf(ColorPreviewBrush))

        ColorToHsv(col, _hue, _sat, _val)
        OnPropertyChanged(NameOf(Hue))
        OnPropertyChanged(NameOf(PureHueBrush))
        _isUpdatingInternal = False

        ' The save runs after the flag is cleared, once per RGB change.
        ApplyAndSaveThemeColor(_themeColor)
    End Sub

    Public Sub UpdateFromHsv()
        _isUpdatingInternal = True
        ' The hue is kept as set and is not recomputed from the rounded RGB, so dragging does not
        ' make it drift.
        Dim col = ColorFromHsv(_hue, _sat, _val)
        _colorR = col.R
        _colorG = col.G
        _colorB = col.B
        _themeColor = $"#{col.R:X2}{col.G:X2}{col.B:X2}"

        OnPropertyChanged(NameOf(ColorR))
        OnPropertyChanged(NameOf(ColorG))
        OnPropertyChanged(NameOf(ColorB))
        OnPropertyChanged(NameOf(ThemeColor))
        OnPropertyChanged(NameOf(ColorPreviewBrush))

        _isUpdatingInternal = False
        ApplyAndSaveThemeColor(_themeColor)
    End Sub

    ' Called from View when dragging on the 2D canvas
    Public Sub UpdateFromCanvasPosition(x As Double, y As Double, canvasWidth As Double, canvasHeight As Double)
        ' A zero or negative canvas size would divide by zero below, so the update is skipped.
        If canvasWidth <= 0 OrElse canvasHeight <= 0 Then Return

        ' Calculate Sat (X) and Val (Y) from position
        ' X goes 0 to 1 Sat
        ' Y goes 1 to 0 Val (Top is Val=1, Bottom is Val=0)

        ' Clamp
        Dim nSat = Math.Min(1.0, Math.Max(0.0, x / canvasWidth))
        ' For example, on a 220 by 200 canvas a point at 110,50 gives Sat 0.5 and Val 0.75. Points
        ' outside the canvas are clamped into 0..1.
        Dim nVal = Math.Min(1.0, Math.Max(0.0, 1.0 - (y / canvasHeight)))

        _sat = nSat
        _val = nVal

        ' Update selector visual position
        _selectorX = Math.Min(canvasWidth - 6, Math.Max(-6, x - 6))
        ' The selector sits 6 units up and left of the pointer, kept between -6 and the size minus
        ' 6, so for 110,50 it lands at 104,44.
        _selectorY = Math.Min(canvasHeight - 6, Math.Max(-6, y - 6))
        OnPropertyChanged(NameOf(SelectorX))
        OnPropertyChanged(NameOf(SelectorY))

        UpdateFromHsv()
    End Sub

    Private _setThemeColorCommand As ICommand
    Public ReadOnly Property SetThemeColorCommand As ICommand
        Get
            If _setThemeColorCommand Is Nothing Then
                ' The command is created on first read and reused, with no can-execute check.
                _setThemeColorCommand = New RelayCommand(AddressOf ExecuteSetThemeColor, Nothing)
            End If
            Return _setThemeColorCommand
        End Get
    End Property

    Private Sub ExecuteSetThemeColor(param As Object)
        If param IsNot Nothing Then
            ' Any parameter is turned into text and sent through the ThemeColor setter, so it is
            ' applied only if it parses as six-digit hex.
            ThemeColor = param.ToString()
        End If
    End Sub

    ' -- Color Math Utilities --

    Public Function ColorFromHsv(h As Double, s As Double, v As Double) As Color
        Dim r = 0.0
        Dim g = 0.0
        Dim b = 0.0

        ' With zero saturation every channel equals the value, giving a grey.
        If s = 0 Then
            r = v : g = v : b = v
        Else
            Dim i = h / 60.0
            Dim j = Math.Floor(i)
            Dim f = i - j
            Dim m = v * (1 - s)
            Dim n = v * (1 - s * f)
            Dim k = v * (1 - s * (1 - f))

            ' The hue is split into six 60-degree sectors, and f is the position inside the
            ' sector. For example, h=0, s=0.71, v=0.98 gives sector 0 with m=k≈0.284, so r=0.98
            ' and g=b≈0.284, which round to 250,72,72. A hue of 360 gives sector 6, which wraps to
            ' 0.
            Select Case CInt(j) Mod 6
                Case 0 : r = v : g = k : b = m
                Case 1 : r = n : g = v : b = m
                Case 2 : r = m : g = v : b = k
                Case 3 : r = m : g = n : b = v
                Case 4 : r = k : g = m : b = v
                Case 5 : r = v : g = m : b = n
            End Select
        End If

        ' Each channel is clamped to 0..255 before rounding and converting to a byte.
        Return Color.FromRgb(
            CByte(Math.Round(Math.Min(255, Math.Max(0, r * 255)))),
            CByte(Math.Round(Math.Min(255, Math.Max(0, g * 255)))),
            CByte(Math.Round(Math.Min(255, Math.Max(0, b * 255))))
        )
    End Function

    Public Sub ColorToHsv(c As Color, ByRef h As Double, ByRef s As Double, ByRef v As Double)
        Dim r = c.R / 255.0
        Dim g = c.G / 255.0
        Dim b = c.B / 255.0

        Dim max = Math.Max(r, Math.Max(g, b))
        Dim min = Math.Min(r, Math.Min(g, b))
        Dim diff = max - min

        v = max
        ' Black has no defined saturation, so s is set to 0 instead of dividing by zero.
        If max = 0 Then s = 0 Else s = diff / max

        ' Greys, where all channels are equal, get hue 0.
        If diff = 0 Then
            h = 0
        ElseIf max = r Then
            ' VB's Mod keeps the sign of a negative operand, so this branch can give a negative
            ' hue. For example, 255,0,128 gives about -30, which is corrected to about 330 below.
            h = 60 * (((g - b) / diff) Mod 6)
        ElseIf max = g Then
            h = 60 * (((b - r) / diff) + 2)
        Else
            h = 60 * (((r - g) / diff) + 4)
        End If

        If h < 0 Then h += 360
    End Sub

    Private Sub ApplyAndSaveFontSize(newSize As Double)
        Try
            Using key = Registry.CurrentUser.CreateSubKey("SOFTWARE\TalneRa", True)
                If key IsNot Nothing Then
                    ' A failed registry write is ignored, but the size is still applied to the
                    ' running program below.
                    key.SetValue("FontSize", newSize)
                End If
            End Using
        Catch ex As Exception
            ' Ignore errors
        End Try

        ' Apply globally
        Application.SetApplicationFontSize(newSize)
    End Sub

    Private Sub ApplyAndSaveThemeColor(hexColor As String)
        If String.IsNullOrWhiteSpace(hexColor) Then Return
        ' A missing '#' is added so both registry stores and the application receive the "#RRGGBB"
        ' form.
        If Not hexColor.StartsWith("#") Then hexColor = "#" & hexColor

        ' Write to registry via standard helper
        RegistryHelper.WriteValue("General", "ThemeColor", hexColor)

        ' Also save to the standard setting so it loads on startup
        Try
            ' The colour is also written directly to the key the constructor reads at startup. If
            ' this write fails the error is ignored, and the colour is still applied.
            Using key = Registry.CurrentUser.CreateSubKey("SOFTWARE\TalneRa", True)
                If key IsNot Nothing Then
                    key.SetValue("ThemeColor", hexColor)
                End If
            End Using
        Catch ex As Exception
            ' Ignore errors
        End Try

        ' Apply globally
        Application.SetApplicationThemeColor(hexColor)
    End Sub
End Class

' Shows a themed replacement for MsgBox and returns the chosen MsgBoxResult. ShowDialog is the
' entry point: it moves the call onto the UI thread if needed, fills in the title and message,
' picks an icon and accent colour from the style's icon bits, shows the buttons from the style's
' button bits, and chooses an owner window. The button and Escape handlers store the answer in
' _result and close the window. ShowBox reads _result once the modal ShowDialog returns. Loaded
' then focuses whichever visible button ShowBox marked as default.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports MahApps.Metro.IconPacks
Imports GarsaVia

Public Class CustomMessageBox
    ''' <summary>
    ''' Starts as Cancel, so closing the window without any button or Escape (for example from the
    ''' system menu) reports Cancel.
    ''' </summary>
    Private _result As MsgBoxResult = MsgBoxResult.Cancel

    ''' <summary>
    ''' Buttons are checked in the order Ok, Yes, No, Cancel. If no visible button is marked
    ''' default, the first visible one in that order gets focus.
    ''' </summary>
    Private Sub CustomMessageBox_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim defaultBtn = New Button() {BtnOk, BtnYes, BtnNo, BtnCancel}.
            FirstOrDefault(Function(b) b.Visibility = Visibility.Visible AndAlso b.IsDefault)
        If defaultBtn Is Nothing Then
            defaultBtn = New Button() {BtnOk, BtnYes, BtnNo, BtnCancel}.
                FirstOrDefault(Function(b) b.Visibility = Visibility.Visible)
        End If
        If defaultBtn IsNot Nothing Then defaultBtn.Focus()
    End Sub

    ''' <summary>
    ''' Escape goes through Cancel_Click, so it reports the same answer as the button layout's
    ''' cancel meaning.
    ''' </summary>
    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            Cancel_Click(Me, New RoutedEventArgs())
            e.Handled = True
        End If
    End Sub

    Private Sub Window_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            ' DragMove throws when the left button is no longer pressed by the time it runs, so
            ' the exception is swallowed.
            Try
                Me.DragMove()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        _result = MsgBoxResult.Ok
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Maps "cancel" to the layout shown. OK-only gives Ok, Yes/No without Cancel gives No, and
    ''' anything else gives Cancel. DialogResult is False in every case.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        If BtnOk.Visibility = Visibility.Visible AndAlso BtnCancel.Visibility = Visibility.Collapsed Then
            _result = MsgBoxResult.Ok
        ElseIf BtnNo.Visibility = Visibility.Visible AndAlso BtnCancel.Visibility = Visibility.Collapsed Then
            _result = MsgBoxResult.No
        Else
            _result = MsgBoxResult.Cancel
        End If
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub Yes_Click(sender As Object, e As RoutedEventArgs)
        _result = MsgBoxResult.Yes
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub No_Click(sender As Object, e As RoutedEventArgs)
        _result = MsgBoxResult.No
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sources are tried in order: the application's "AccentColor" resource, then the current
    ''' user's registry ThemeColor string, then the built-in hex default. A resource that is not a
    ''' Color, or a missing or unreadable registry key, falls through silently.
    ''' </summary>
    Private Shared Function GetCurrentThemeColor() As Color
        Dim hex As String = "#74A75D"
        Try
            If Application.Current IsNot Nothing AndAlso Application.Current.Resources("AccentColor") IsNot Nothing Then
                Return CType(Application.Current.Resources("AccentColor"), Color)
            End If
        Catch
        End Try

        Try
            Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\TalneRa", False)
                If key IsNot Nothing Then
                    Dim v = key.GetValue("ThemeColor")
                    If v IsNot Nothing Then hex = v.ToString()
                End If
            End Using
        Catch
        End Try

        ' A ThemeColor string that ColorConverter cannot parse ends up at the fixed RGB colour
        ' here.
        Try
            Return CType(ColorConverter.ConvertFromString(hex), Color)
        Catch
            Return Color.FromRgb(&H57, &H9B, &H5C)
        End Try
    End Function

    Public Shared Function ShowBox(prompt As String,
                                   Optional style As MsgBoxStyle = MsgBoxStyle.ApplicationModal,
                                   Optional title As String = "System Message",
                                   Optional owner As Window = Nothing) As MsgBoxResult
        ' When called from a worker thread, the same call is re-run synchronously on the UI
        ' dispatcher. The calling thread blocks until the user answers.
        If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing AndAlso Not Application.Current.Dispatcher.CheckAccess() Then
            Dim r As MsgBoxResult = MsgBoxResult.Cancel
            Application.Current.Dispatcher.Invoke(Sub()
                                                      r = ShowBox(prompt, style, title, owner)
                                                  End Sub)
            Return r
        End If

        Dim win As New CustomMessageBox()
        ' An empty or Nothing title becomes "System Message", and a Nothing prompt becomes an
        ' empty string. Both pass through DBHelper.SanitizeDbErrorMessage before display.
        win.TitleText.Text = DBHelper.SanitizeDbErrorMessage(If(String.IsNullOrEmpty(title), "System Message", title))
        win.MessageText.Text = DBHelper.SanitizeDbErrorMessage(If(prompt, ""))

        Dim themeColor As Color = GetCurrentThemeColor()

        Dim accentColor As Color = themeColor
        Dim iconKind As PackIconMaterialKind = PackIconMaterialKind.Information
        Dim bodyIconKind As PackIconMaterialKind = PackIconMaterialKind.InformationOutline

        ' Masks off everything but the icon bits (16, 32, 48, 64). Exclamation is 48 (16 Or 32),
        ' so it is only matched because the masked value is compared whole. A combination such as
        ' Information Or Critical gives 80 and falls to Case Else.
        Select Case style And (MsgBoxStyle.Information Or MsgBoxStyle.Question Or MsgBoxStyle.Critical Or MsgBoxStyle.Exclamation)
            Case MsgBoxStyle.Critical
                accentColor = Color.FromRgb(&HD9, &H53, &H4F)
                iconKind = PackIconMaterialKind.AlertCircle
                bodyIconKind = PackIconMaterialKind.AlertCircleOutline
            Case MsgBoxStyle.Question
                accentColor = themeColor
                iconKind = PackIconMaterialKind.HelpCircle
                bodyIconKind = PackIconMaterialKind.HelpCircleOutline
            Case MsgBoxStyle.Exclamation
                accentColor = Color.FromRgb(&HF0, &HAD, &H4E)
                iconKind = PackIconMaterialKind.Alert
                bodyIconKind = PackIconMaterialKind.AlertOutline
            Case MsgBoxStyle.Information
                accentColor = themeColor
                iconKind = PackIconMaterialKind.Information
                bodyIconKind = PackIconMaterialKind.InformationOutline
            Case Else
                accentColor = themeColor
                iconKind = PackIconMaterialKind.Information
                bodyIconKind = PackIconMaterialKind.InformationOutline
        End Select

        Dim brush = New SolidColorBrush(accentColor)
        win.OuterBorder.BorderBrush = brush
        win.TitleIcon.Kind = iconKind
        win.TitleIcon.Foreground = brush
        win.BodyIcon.Kind = bodyIconKind
        win.BodyIcon.Foreground = brush

        ' DefaultButton2 is 256 and DefaultButton3 is 512, tested as separate bits. For example,
        ' YesNo Or DefaultButton2 is 260.
        Dim defaultSecond As Boolean = (style And MsgBoxStyle.DefaultButton2) = MsgBoxStyle.DefaultButton2
        Dim defaultThird As Boolean = (style And MsgBoxStyle.DefaultButton3) = MsgBoxStyle.DefaultButton3

        win.BtnOk.IsDefault = False
        win.BtnYes.IsDefault = False
        win.BtnNo.IsDefault = False
        win.BtnCancel.IsDefault = False

        ' Masks the low three bits. Worked example: 260 And 7 = 4 = YesNo, so Yes and No are shown
        ' and No is default. Styles 2 and 5 (AbortRetryIgnore, RetryCancel) fall to Case Else and
        ' show only OK.
        Select Case style And (MsgBoxStyle.YesNoCancel Or MsgBoxStyle.YesNo Or MsgBoxStyle.OkOnly Or MsgBoxStyle.OkCancel)
            Case MsgBoxStyle.YesNoCancel
                win.BtnYes.Visibility = Visibility.Visible
                win.BtnNo.Visibility = Visibility.Visible
                win.BtnCancel.Visibility = Visibility.Visible
                If defaultSecond Then
                    win.BtnNo.IsDefault = True
                ElseIf defaultThird Then
                    win.BtnCancel.IsDefault = True
                Else
                    win.BtnYes.IsDefault = True
                End If
            Case MsgBoxStyle.YesNo
                win.BtnYes.Visibility = Visibility.Visible
                win.BtnNo.Visibility = Visibility.Visible
                If defaultSecond Then
                    win.BtnNo.IsDefault = True
                Else
                    win.BtnYes.IsDefault = True
                End If
            Case MsgBoxStyle.OkCancel
                win.BtnOk.Visibility = Visibility.Visible
                win.BtnCancel.Visibility = Visibility.Visible
                If defaultSecond Then
                    win.BtnCancel.IsDefault = True
                Else
                    win.BtnOk.IsDefault = True
                End If
            Case Else
                win.BtnOk.Visibility = Visibility.Visible
                win.BtnOk.IsDefault = True
        End Select

        Try
            ' An explicit owner is used only if it is visible. Otherwise the active window is
            ' tried, then a visible focused window, then MainWindow. A candidate must be visible
            ' and must not be this box. Any failure leaves the box unowned.
            If owner IsNot Nothing AndAlso owner.IsVisible Then
                win.Owner = owner
            ElseIf Application.Current IsNot Nothing Then
                Dim candidate As Window =
                    Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w) w.IsActive)
                If candidate Is Nothing Then
                    candidate = Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w) w.Visibility = Visibility.Visible AndAlso w.IsFocused)
                End If
                If candidate Is Nothing Then
                    candidate = Application.Current.MainWindow
                End If
                If candidate IsNot Nothing AndAlso candidate IsNot win AndAlso candidate.IsVisible Then
                    win.Owner = candidate
                End If
            End If
        Catch
        End Try

        ' An unowned box is centred on the screen rather than on a window.
        If win.Owner IsNot Nothing Then
            win.WindowStartupLocation = WindowStartupLocation.CenterOwner
        Else
            win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        End If

        win.ShowDialog()

        Return win._result
    End Function
End Class

Imports System.Windows
Imports System.Windows.Controls
Imports System.Security.Cryptography

''' <summary>
''' The dialog result is True only when the typed code matches the shown one.
''' </summary>
Public Class CaptchaWindow

    ' Stores the generated captcha string
    Private _captchaString As String = ""

    ' WINDOW CONSTRUCTOR
    Public Sub New()
        InitializeComponent()
        GenerateCaptcha()
    End Sub

    ' METHOD: Generate a random 5-digit captcha
    Private Sub GenerateCaptcha()
        ' Chars used — only numbers for easy reading
        Dim chars As String = "0123456789"
        Dim captcha As String = ""

        For i As Integer = 1 To 5
            ' GetInt32(10) gives 0 to 9, so the code can start with zero and always has five
            ' digits.
            captcha &= chars(RandomNumberGenerator.GetInt32(chars.Length))
        Next

        ' Save and display captcha
        _captchaString = captcha
        CaptchaText.Text = _captchaString

        ' Clear textbox and focus
        TxtInput.Text = ""
        TxtInput.Focus()
    End Sub

    ' EVENT: Refresh button clicked — generate new captcha
    Private Sub BtnRefresh_Click(sender As Object, e As RoutedEventArgs)
        GenerateCaptcha()
    End Sub

    ' EVENT: Verify button clicked — check entered captcha
    Private Sub BtnVerify_Click(sender As Object, e As RoutedEventArgs)
        ' Case-insensitive comparison
        If String.Equals(TxtInput.Text.Trim(), _captchaString, StringComparison.OrdinalIgnoreCase) Then
            ' Correct captcha — close window with OK result
            Me.DialogResult = True
            Me.Close()
        Else
            ' Wrong captcha — show error and regenerate
            MessageBoxHelper.MsgBox("Invalid Captcha! Please try again.", MsgBoxStyle.Exclamation, "Verification Failed")
            ' A wrong answer replaces the code, so the old code cannot be tried again.
            GenerateCaptcha()
        End If
    End Sub

    ' EVENT: Cancel button clicked
    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        ' DialogResult can only be set on a window opened with ShowDialog; otherwise it throws.
        Me.DialogResult = False
        Me.Close()
    End Sub

End Class

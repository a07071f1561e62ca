' Modal confirmation dialog that asks the user to retype a random four-digit code before a delete
' goes ahead. Callers use ConfirmDelete, which sets the description, shows the window and returns
' True only if the code matched. Every wrong entry or refresh replaces the code and clears the
' input box.
Imports System.Windows
Imports System.Windows.Input

Public Class DeleteCaptchaWindow
    Private _generatedCode As String = ""
    Private _ItemDescription As String = "this record"

    Public Property ItemDescription() As String
        Get
            Return _ItemDescription
        End Get
        Set(ByVal value As String)
            _ItemDescription = value
        End Set
    End Property

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        lblItemInfo.Text = String.Format("Type the code below to permanently delete {0}:", ItemDescription)
        GenerateNewCaptcha()
        txtCaptchaInput.Focus()
        Keyboard.Focus(txtCaptchaInput)
    End Sub

    Private Sub GenerateNewCaptcha()
        Dim rnd As New Random()
        ' The upper bound of Random.Next is exclusive, so codes range from 1000 to 9998.
        _generatedCode = rnd.Next(1000, 9999).ToString()
        lblCaptchaCode.Text = _generatedCode
        txtCaptchaInput.Text = ""
        lblError.Visibility = Visibility.Collapsed
    End Sub

    Private Sub btnRefreshCaptcha_Click(sender As Object, e As RoutedEventArgs)
        GenerateNewCaptcha()
        txtCaptchaInput.Focus()
    End Sub

    Private Sub Header_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then Me.DragMove()
    End Sub

    Private Sub btnConfirm_Click(sender As Object, e As RoutedEventArgs)
        ' The typed text is trimmed first, so surrounding spaces still match. Since the code is
        ' all digits, ignoring case has no effect.
        If txtCaptchaInput.Text.Trim().Equals(_generatedCode, StringComparison.OrdinalIgnoreCase) Then
            Me.DialogResult = True
            Me.Close()
        Else
            lblError.Text = "Invalid Captcha code. Try again."
            lblError.Visibility = Visibility.Visible
            ' A failed attempt discards the old code, so each code can be tried only once.
            GenerateNewCaptcha()
            txtCaptchaInput.Focus()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub txtCaptchaInput_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' The KeyEventArgs is passed on as RoutedEventArgs, which lets Enter and Escape behave
            ' exactly like the two buttons.
            btnConfirm_Click(sender, e)
        ElseIf e.Key = Key.Escape Then
            btnCancel_Click(sender, e)
        End If
    End Sub

    Public Shared Function ConfirmDelete(itemDescription As String) As Boolean
        Try
            Dim dialog As New DeleteCaptchaWindow
            dialog.ItemDescription = itemDescription
            ' Set the parent window if possible
            If Application.Current IsNot Nothing AndAlso Application.Current.MainWindow IsNot Nothing AndAlso Application.Current.MainWindow.IsVisible Then
                dialog.Owner = Application.Current.MainWindow
            End If
            Dim res = dialog.ShowDialog()
            ' Closing the window without a result, or any exception, gives False, so the caller
            ' deletes only on a confirmed match.
            Return res.HasValue AndAlso res.Value
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

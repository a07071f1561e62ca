Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class GeneralSettingsView
    ' Constructor method
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Enter acts like Tab and moves to the next control. It is left alone on buttons so Enter
    ''' still clicks them. Marking it handled keeps the focused control from also getting the Enter.
    ''' </summary>
    Private Sub Form_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim focusedControl = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedControl IsNot Nothing AndAlso Not TypeOf focusedControl Is Button Then
                focusedControl.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub ColorPicker_Click(sender As Object, e As RoutedEventArgs)
        ' Create a new instance of the Windows Forms ColorDialog
        Using dialog As New System.Windows.Forms.ColorDialog()
            ' Set the color picker's initially selected color to the one in the TextBox if valid.
            Dim currentHex = HexColorTextBox.Text
            If Not String.IsNullOrWhiteSpace(currentHex) Then
                ' Convert the WPF color back to a System.Drawing.Color
                Try
                    ' ColorConverter accepts named colours as well as #RGB, #RRGGBB and #AARRGGBB.
                    ' Text it cannot parse leaves the dialog on its default colour.
                    Dim wpfColor = CType(System.Windows.Media.ColorConverter.ConvertFromString(currentHex), System.Windows.Media.Color)
                    dialog.Color = System.Drawing.Color.FromArgb(wpfColor.A, wpfColor.R, wpfColor.G, wpfColor.B)
                Catch ex As Exception
                    ' Ignore if the hex code is invalid.
                End Try
            End If

            ' Show the dialog and check if a color was picked
            If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                ' The result is always #RRGGBB and alpha is dropped, e.g. R=255, G=128, B=0 gives
                ' "#FF8000". A typed #AARRGGBB value loses its alpha. UpdateSource is needed
                ' because TextBox.Text updates its source on LostFocus by default.
                Dim pickedSystemColor As System.Drawing.Color = dialog.Color
                ' Convert the System.Drawing.Color (which has R, G, B properties) to a hex string.
                Dim pickedHex As String = $"#{pickedSystemColor.R:X2}{pickedSystemColor.G:X2}{pickedSystemColor.B:X2}"
                ' Update the TextBox text, which will update the ViewModel via two-way binding.
                HexColorTextBox.Text = pickedHex
                ' Force the binding to update the source (ViewModel) immediately
                HexColorTextBox.GetBindingExpression(System.Windows.Controls.TextBox.TextProperty)?.UpdateSource()
            End If
        End Using
    End Sub

End Class

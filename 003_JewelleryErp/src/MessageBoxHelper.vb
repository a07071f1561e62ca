' Sends both VB-style MsgBox calls and WPF-style MessageBox.Show calls to
' CustomMessageBox.ShowBox. The module function passes its style flags straight through, while the
' class turns WPF button, icon and default-result values into one combined MsgBoxStyle value
' first. Both paths fill in "System Message" when no title is given and turn a missing prompt into
' an empty string. Nothing is shared between calls, and no call order is required.
Imports MahApps.Metro.IconPacks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Effects

Public Module MessageBoxHelper
    ''' <summary>
    ''' A replacement for MsgBox that shows the application's custom message box.
    ''' </summary>
    ''' <param name="prompt">Text to display.</param>
    ''' <param name="buttons">Buttons. Default is microsoft.visualbasic.MsgBoxStyle.ApplicationModal.</param>
    ''' <param name="title">Title text. </param>
    ''' <returns>Return value.</returns>
    Public Function MsgBox(prompt As Object, Optional buttons As MsgBoxStyle = MsgBoxStyle.ApplicationModal, Optional title As Object = Nothing) As MsgBoxResult
        ' A Nothing prompt becomes an empty string; any other object shows the result of its
        ' ToString, so numbers and dates can be passed directly.
        Dim txt = If(prompt Is Nothing, "", prompt.ToString())
        ' Only Nothing falls back to the default title; an empty string stays empty here, unlike
        ' ShowInternal, which also replaces an empty caption.
        Dim ttl = If(title Is Nothing, "System Message", title.ToString())
        ' No owner window is passed, so every call through this function shows an unowned box.
        Return CustomMessageBox.ShowBox(txt, buttons, ttl, Nothing)
    End Function

End Module


''' <summary>
''' Has the same set of Show overloads as WPF's MessageBox, so existing calls need no changes; every
''' overload goes to ShowInternal.
''' </summary>
Public Class MessageBox

    ' Private constructor to prevent instantiation
    Private Sub New()
    End Sub

    ' --- Standard Show Overloads ---

    Public Shared Function Show(messageBoxText As String) As MessageBoxResult
        ' Overloads without an owner pass Nothing, and leave out values as OK, no icon and no
        ' default result.
        Return ShowInternal(Nothing, messageBoxText, "System Message", MessageBoxButton.OK, MessageBoxImage.None, MessageBoxResult.None)
    End Function

    Public Shared Function Show(messageBoxText As String, caption As String) As MessageBoxResult
        Return ShowInternal(Nothing, messageBoxText, caption, MessageBoxButton.OK, MessageBoxImage.None, MessageBoxResult.None)
    End Function

    Public Shared Function Show(messageBoxText As String, caption As String, button As MessageBoxButton) As MessageBoxResult
        Return ShowInternal(Nothing, messageBoxText, caption, button, MessageBoxImage.None, MessageBoxResult.None)
    End Function

    Public Shared Function Show(messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage) As MessageBoxResult
        Return ShowInternal(Nothing, messageBoxText, caption, button, icon, MessageBoxResult.None)
    End Function

    Public Shared Function Show(messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage, defaultResult As MessageBoxResult) As MessageBoxResult
        Return ShowInternal(Nothing, messageBoxText, caption, button, icon, defaultResult)
    End Function

    Public Shared Function Show(messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage, defaultResult As MessageBoxResult, options As MessageBoxOptions) As MessageBoxResult
        ' The 'options' parameter is ignored
        Return ShowInternal(Nothing, messageBoxText, caption, button, icon, defaultResult)
    End Function

    ' --- Window Owner + Standard Overloads ---

    Public Shared Function Show(owner As Window, messageBoxText As String) As MessageBoxResult
        Return ShowInternal(owner, messageBoxText, "System Message", MessageBoxButton.OK, MessageBoxImage.None, MessageBoxResult.None)
    End Function

    Public Shared Function Show(owner As Window, messageBoxText As String, caption As String) As MessageBoxResult
        Return ShowInternal(owner, messageBoxText, caption, MessageBoxButton.OK, MessageBoxImage.None, MessageBoxResult.None)
    End Function

    Public Shared Function Show(owner As Window, messageBoxText As String, caption As String, button As MessageBoxButton) As MessageBoxResult
        Return ShowInternal(owner, messageBoxText, caption, button, MessageBoxImage.None, MessageBoxResult.None)
    End Function

    Public Shared Function Show(owner As Window, messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage) As MessageBoxResult
        Return ShowInternal(owner, messageBoxText, caption, button, icon, MessageBoxResult.None)
    End Function

    Public Shared Function Show(owner As Window, messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage, defaultResult As MessageBoxResult) As MessageBoxResult
        Return ShowInternal(owner, messageBoxText, caption, button, icon, defaultResult)
    End Function

    ''' <summary>
    ''' The options value is dropped here as well; only the owner and the six shared arguments reach
    ''' ShowInternal.
    ''' </summary>
    Public Shared Function Show(owner As Window, messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage, defaultResult As MessageBoxResult, options As MessageBoxOptions) As MessageBoxResult
        Return ShowInternal(owner, messageBoxText, caption, button, icon, defaultResult)
    End Function

    ' --- Core Logic ---

    Private Shared Function ShowInternal(owner As Window, messageBoxText As String, caption As String, button As MessageBoxButton, icon As MessageBoxImage, defaultResult As MessageBoxResult) As MessageBoxResult

        ' ApplicationModal has the value 0, the same as OkOnly, so it means a single OK button
        ' with the first button as default.
        Dim vbButtons As MsgBoxStyle = MsgBoxStyle.ApplicationModal

        ' 1. Map Buttons
        Select Case button
            ' Any button value not listed keeps the OK-only starting value.
            Case MessageBoxButton.OK
                vbButtons = MsgBoxStyle.ApplicationModal
            Case MessageBoxButton.OKCancel
                vbButtons = MsgBoxStyle.OkCancel
            Case MessageBoxButton.YesNo
                vbButtons = MsgBoxStyle.YesNo
            Case MessageBoxButton.YesNoCancel
                vbButtons = MsgBoxStyle.YesNoCancel
        End Select

        ' 2. Map Icons
        Select Case icon
            ' WPF's Hand and Stop share Error's value, so they also map to Critical. Likewise
            ' Exclamation maps like Warning, and Asterisk maps like Information.
            Case MessageBoxImage.Error
                vbButtons = vbButtons Or MsgBoxStyle.Critical
            Case MessageBoxImage.Question
                vbButtons = vbButtons Or MsgBoxStyle.Question
            Case MessageBoxImage.Warning
                vbButtons = vbButtons Or MsgBoxStyle.Exclamation
            Case MessageBoxImage.Information
                vbButtons = vbButtons Or MsgBoxStyle.Information
        End Select

        ' 3. Map Default Result
        Select Case defaultResult
            ' A default that is not offered by the chosen buttons is ignored. For example, Cancel
            ' with YesNo adds no flag, so the first button stays the default.
            Case MessageBoxResult.Cancel
                If button = MessageBoxButton.OKCancel Then
                    ' Cancel is the second button in OK/Cancel and the third in Yes/No/Cancel, so
                    ' the flag depends on the button set.
                    vbButtons = vbButtons Or MsgBoxStyle.DefaultButton2
                ElseIf button = MessageBoxButton.YesNoCancel Then
                    vbButtons = vbButtons Or MsgBoxStyle.DefaultButton3
                End If
            ' Yes, OK and None need no flag, because the first button is already the default.
            ' Example: Show("Delete?", "Confirm", YesNo, Question, No) gives YesNo Or Question Or
            ' DefaultButton2.
            Case MessageBoxResult.No
                If button = MessageBoxButton.YesNo OrElse button = MessageBoxButton.YesNoCancel Then
                    vbButtons = vbButtons Or MsgBoxStyle.DefaultButton2
                End If
        End Select

        ' 4. Handle Title/Caption
        Dim promptStr = If(messageBoxText, "")
        ' Unlike the module's MsgBox, an empty caption also gets the default title, so Show(text,
        ' "") still shows "System Message".
        Dim titleStr = If(String.IsNullOrEmpty(caption), "System Message", caption)

        ' 5. Call the Custom Engine
        Return CustomMessageBox.ShowBox(promptStr, vbButtons, titleStr, owner)

    End Function

End Class

' Displays a PDF file in a WebView2 control and makes the viewer's own full-screen button toggle
' this window between maximized and normal. Once the browser core is ready, handlers are attached
' for full-screen changes, navigation completion and DevTools Protocol target messages, and then
' the file is loaded. After each navigation, a retry loop finds the PDF viewer frames through
' DevTools, attaches a session to each, adds a binding named openErpPdfPreview and injects a click
' hook that calls it. The binding call comes back as a target message, which toggles the window
' state. If the web view cannot be set up, the file is handed to the shell.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

Public Class PdfViewerWindow
    Inherits Window

    Private ReadOnly _filePath As String
    ''' <summary>
    ''' Maps a DevTools target id to its attached session id, compared case-insensitively, so later
    ''' retry passes skip attaching again.
    ''' </summary>
    Private ReadOnly _targetSessions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(pdfPath As String)
        InitializeComponent()
        _filePath = pdfPath
        TxtPdfPath.Text = Path.GetFileName(pdfPath)
        ' InitializeWebView is Async Sub, so the constructor returns before the viewer is ready;
        ' its errors are handled inside it.
        InitializeWebView(pdfPath)
    End Sub


    Private Sub OnCdpTargetMessageReceived(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Try
            Dim json As String = e.ParameterObjectAsJson
            If String.IsNullOrEmpty(json) Then Return

            ' Binding calls arrive wrapped in Target.receivedMessageFromTarget as an escaped
            ' string, so substrings are matched instead of parsing; every such call toggles,
            ' whatever its payload.
            If json.Contains("Runtime.bindingCalled") AndAlso json.Contains("openErpPdfPreview") Then
                ' The toggle is queued on the dispatcher rather than done inside the event
                ' callback.
                Dispatcher.BeginInvoke(Sub()
                                           WindowState = If(WindowState = WindowState.Maximized, WindowState.Normal, WindowState.Maximized)
                                       End Sub)
            End If
        Catch
        End Try
    End Sub

    Private Sub OnPdfFullScreenChanged(sender As Object, e As Object)
        Try
            If PdfBrowser IsNot Nothing AndAlso PdfBrowser.CoreWebView2 IsNot Nothing Then
                ' Covers full screen entered through the browser itself: a full-screen element
                ' maximizes the window, and leaving full screen restores Normal.
                If PdfBrowser.CoreWebView2.ContainsFullScreenElement Then
                    WindowState = WindowState.Maximized
                Else
                    WindowState = WindowState.Normal
                End If
            End If
        Catch
        End Try
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Async Sub InitializeWebView(pdfPath As String)
        Try
            ' CoreWebView2 stays Nothing until this await finishes, so handlers can only be
            ' attached after it.
            Await PdfBrowser.EnsureCoreWebView2Async()

            If PdfBrowser.CoreWebView2 IsNot Nothing Then
                AddHandler PdfBrowser.CoreWebView2.ContainsFullScreenElementChanged, AddressOf OnPdfFullScreenChanged
                AddHandler PdfBrowser.CoreWebView2.NavigationCompleted, AddressOf OnPdfNavigationCompleted

                ' Subscribe CDP messages from the PDF child frame (addBinding is per-session for iframes)
                Try
                    ' If this subscription fails the PDF still loads; only the toggle hook is
                    ' lost.
                    AddHandler PdfBrowser.CoreWebView2.GetDevToolsProtocolEventReceiver("Target.receivedMessageFromTarget").DevToolsProtocolEventReceived, AddressOf OnCdpTargetMessageReceived
                Catch
                End Try
            End If

            ' A relative path makes New Uri throw, which leads to the shell fallback below.
            PdfBrowser.Source = New Uri(pdfPath)
        Catch ex As Exception
            Try
                ' The file opens in its default application and this window closes; if that also
                ' fails, the original load error is shown.
                Process.Start(New ProcessStartInfo() With {
                    .FileName = pdfPath,
                    .UseShellExecute = True
                })
                Close()
            Catch shellEx As Exception
                MessageBoxHelper.MsgBox("Error loading document preview: " & ex.Message, MsgBoxStyle.Critical, "Preview Error")
            End Try
        End Try
    End Sub

    Private Async Sub OnPdfNavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        If PdfBrowser Is Nothing OrElse PdfBrowser.CoreWebView2 Is Nothing Then Return

        Dim wv As CoreWebView2 = PdfBrowser.CoreWebView2

        ' Retry multiple times because the PDF viewer is an async iframe
        Dim delays() As Integer = {100, 250, 500, 1000}

        ' The script installs a capture-phase click listener once per frame, guarded by the
        ' __erpFsHooked flag. It cancels clicks on the full-screen button, matched by id, title or
        ' aria-label, and calls the binding with 'TOGGLE'. Its return value is not read here.
        Dim ensureBindingScript As String =
                "(function(){ if(!window.__erpFsHooked){ window.__erpFsHooked=true; " &
                "window.addEventListener('click', function(e){ " &
                "var btn = e.target && e.target.closest ? e.target.closest('#full-screen, [title=""Enter PDF full screen""], [aria-label=""Enter PDF full screen""]') : null; " &
                "if(btn){ e.preventDefault(); e.stopPropagation(); e.stopImmediatePropagation(); if(window.openErpPdfPreview){ window.openErpPdfPreview('TOGGLE'); } return false; } }, true); } return !!document.getElementById('full-screen'); })()"

        ' Waits total about 100, 350, 850 and 1850 ms after navigation; each pass repeats the full
        ' discovery, so a frame that appears late is still caught.
        For Each delayMs In delays
            Await Task.Delay(delayMs)
            ' An error in one pass is swallowed, and the next delay still runs.
            Try
                Dim raw = Await wv.CallDevToolsProtocolMethodAsync("Target.getTargets", "{}")
                Using doc = JsonDocument.Parse(raw)
                    Dim targetInfos As JsonElement
                    If doc.RootElement.TryGetProperty("targetInfos", targetInfos) Then
                        For Each t In targetInfos.EnumerateArray()
                            Dim uEl As JsonElement
                            Dim tIdEl As JsonElement
                            Dim url = If(t.TryGetProperty("url", uEl), uEl.GetString(), "")
                            Dim targetId = If(t.TryGetProperty("targetId", tIdEl), tIdEl.GetString(), "")

                            If String.IsNullOrEmpty(url) OrElse String.IsNullOrEmpty(targetId) Then Continue For
                            ' Only targets whose URL contains edge_pdf are treated as PDF viewer
                            ' frames.
                            If url.IndexOf("edge_pdf", System.StringComparison.OrdinalIgnoreCase) < 0 Then Continue For

                            Dim sessionId As String = ""
                            ' Targets already attached skip attach, enable and binding but still
                            ' get the script again below, which the script's flag makes a no-op.
                            If _targetSessions.TryGetValue(targetId, sessionId) AndAlso Not String.IsNullOrEmpty(sessionId) Then
                                ' already attached
                            Else
                                Dim attachJson = Await wv.CallDevToolsProtocolMethodAsync(
                                    "Target.attachToTarget",
                                    JsonSerializer.Serialize(New With {.targetId = targetId, .flatten = False}))
                                Using attachDoc = JsonDocument.Parse(attachJson)
                                    Dim sidEl As JsonElement
                                    If attachDoc.RootElement.TryGetProperty("sessionId", sidEl) Then
                                        sessionId = sidEl.GetString()
                                        _targetSessions(targetId) = sessionId
                                    End If
                                End Using

                                If Not String.IsNullOrEmpty(sessionId) Then
                                    ' Runtime is enabled before the binding is added. Message ids
                                    ' 1, 2 and 3 are fixed, and their replies are not read.
                                    Dim enableMessage As String = "{""id"":1,""method"":""Runtime.enable"",""params"":{}}"
                                    Await wv.CallDevToolsProtocolMethodAsync(
                                        "Target.sendMessageToTarget",
                                        JsonSerializer.Serialize(New With {.sessionId = sessionId, .message = enableMessage}))

                                    Dim bindingMessage As String = "{""id"":2,""method"":""Runtime.addBinding"",""params"":{""name"":""openErpPdfPreview""}}"
                                    Await wv.CallDevToolsProtocolMethodAsync(
                                        "Target.sendMessageToTarget",
                                        JsonSerializer.Serialize(New With {.sessionId = sessionId, .message = bindingMessage}))
                                End If
                            End If

                            ' Without a session id nothing is sent, and no map entry is stored, so
                            ' the next pass tries to attach again.
                            If String.IsNullOrEmpty(sessionId) Then Continue For

                            Dim evaluateMessage As String = JsonSerializer.Serialize(New With {.id = 3, .method = "Runtime.evaluate", .params = New With {.expression = ensureBindingScript}})
                            Await wv.CallDevToolsProtocolMethodAsync(
                                "Target.sendMessageToTarget",
                                JsonSerializer.Serialize(New With {.sessionId = sessionId, .message = evaluateMessage}))
                        Next
                    End If
                End Using
            Catch
            End Try
        Next
    End Sub
End Class

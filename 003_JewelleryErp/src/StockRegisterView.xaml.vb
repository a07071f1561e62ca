' Shows a stock register report as a PDF in an embedded WebView2 browser, and opens it in a
' separate modal viewer window when the user asks for full screen. Loading the view, or a change
' to one of the view model's report properties, calls RefreshPdfPreview. That method writes a new
' PDF into a unique temp folder, records its path and points the browser at it. After each
' navigation, DevTools commands attach to viewer targets and inject a click hook that calls a
' named binding. The binding's message, or a real full-screen change, leads to
' OpenVoucherPdfPreviewWindow, where a flag stops a second dialog from opening.
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports Microsoft.Web.WebView2.Core
Imports System.Text.Json
Imports System.ComponentModel

Public Class StockRegisterView

    ''' <summary>
    ''' Path of the last PDF that was generated successfully; it stays empty until then, and the
    ''' preview window refuses to open while it is empty or the file is gone.
    ''' </summary>
    Private _currentPdfPath As String = ""
    ''' <summary>
    ''' Set once the CoreWebView2 handlers are attached, so later refreshes don't subscribe them
    ''' again and run each handler several times per event.
    ''' </summary>
    Private _fullScreenHooked As Boolean = False
    ''' <summary>
    ''' One click can reach both the binding message and the full-screen event; the flag stays set
    ''' until ShowDialog returns, so only one dialog opens.
    ''' </summary>
    Private _isOpeningPreviewDialog As Boolean = False
    ''' <summary>
    ''' Maps DevTools target ids to session ids, ignoring case, so a later hook pass reuses a
    ''' session instead of attaching again.
    ''' </summary>
    Private ReadOnly _targetSessions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
        InitializeComponent()
        AddHandler Me.Loaded, AddressOf OnViewLoaded
        AddHandler Me.DataContextChanged, AddressOf OnDataContextChanged
    End Sub

    ''' <summary>
    ''' Looks up the named browser element at run time; it returns Nothing if the element is absent
    ''' or isn't a WebView2, and every caller then returns early.
    ''' </summary>
    Private ReadOnly Property PdfBrowserControl As Microsoft.Web.WebView2.Wpf.WebView2
        Get
            Return TryCast(FindName("PdfBrowser"), Microsoft.Web.WebView2.Wpf.WebView2)
        End Get
    End Property

    ''' <summary>
    ''' Moves the PropertyChanged subscription from the old model to the new one, so a replaced
    ''' model no longer triggers refreshes; a Nothing new value only unsubscribes.
    ''' </summary>
    Private Sub OnDataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        Dim oldVm As StockRegisterViewModel = TryCast(e.OldValue, StockRegisterViewModel)
        If oldVm IsNot Nothing Then RemoveHandler oldVm.PropertyChanged, AddressOf OnViewModelPropertyChanged

        Dim newVm As StockRegisterViewModel = TryCast(e.NewValue, StockRegisterViewModel)
        If newVm IsNot Nothing Then
            AddHandler newVm.PropertyChanged, AddressOf OnViewModelPropertyChanged
            RefreshPdfPreview()
        End If
    End Sub

    Private Sub OnViewLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim vm As StockRegisterViewModel = TryCast(Me.DataContext, StockRegisterViewModel)
        If vm Is Nothing Then Return
        ' Removing first keeps a single subscription when DataContextChanged has already attached
        ' to the same model, or when Loaded fires again.
        RemoveHandler vm.PropertyChanged, AddressOf OnViewModelPropertyChanged
        AddHandler vm.PropertyChanged, AddressOf OnViewModelPropertyChanged
        RefreshPdfPreview()
    End Sub

    Private Sub OnViewModelPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Only these names regenerate the PDF, and any other property is ignored; each match
        ' rebuilds the whole file, so setting three filters in a row writes three PDFs.
        If e.PropertyName = "RegisterList" OrElse e.PropertyName = "SelectedRegisterName" _
           OrElse e.PropertyName = "SelectedPurity" OrElse e.PropertyName = "SelectedBranchId" _
           OrElse e.PropertyName = "FromDate" OrElse e.PropertyName = "ToDate" _
           OrElse e.PropertyName = "SelectedPartyCode" OrElse e.PropertyName = "StartPageNo" Then
            RefreshPdfPreview()
        End If
    End Sub

    ''' <summary>
    ''' A binding call from the injected script arrives here wrapped in a target message; it is
    ''' matched by substring rather than parsed, and exceptions are swallowed.
    ''' </summary>
    Private Sub OnCdpTargetMessageReceived(ByVal sender As Object, ByVal e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Try
            Dim raw As String = e.ParameterObjectAsJson
            If String.IsNullOrEmpty(raw) Then Return

            If raw.Contains("Runtime.bindingCalled") AndAlso raw.Contains("openErpPdfPreview") Then
                OpenVoucherPdfPreviewWindow()
            End If
        Catch
        End Try
    End Sub

    Private Sub OpenVoucherPdfPreviewWindow()
        ' Captured now, so the dialog shows the file that was current when it was requested, even
        ' if a refresh replaces _currentPdfPath before the queued work runs.
        Dim path As String = _currentPdfPath
        If _isOpeningPreviewDialog Then
            Return
        End If

        If String.IsNullOrWhiteSpace(path) OrElse Not IO.File.Exists(path) Then
            Return
        End If

        ' Set before queuing rather than inside the lambda, so a request that arrives before the
        ' dispatcher runs the work is already rejected.
        _isOpeningPreviewDialog = True
        Me.Dispatcher.BeginInvoke(CType(Sub()
            Try
                Dim pdfWin As New PdfViewerWindow(path)
                ' Owner order: the window hosting this view, else the application's main window,
                ' else no owner.
                Dim ownerWin As Window = Window.GetWindow(Me)
                If ownerWin IsNot Nothing Then
                    pdfWin.Owner = ownerWin
                ElseIf Application.Current IsNot Nothing AndAlso Application.Current.MainWindow IsNot Nothing Then
                    pdfWin.Owner = Application.Current.MainWindow
                End If
                pdfWin.ShowDialog()
            Catch
            Finally
                ' Cleared in Finally, so a failing constructor or ShowDialog still lets later
                ' requests through.
                _isOpeningPreviewDialog = False
            End Try
        End Sub, Action), DispatcherPriority.Normal)
    End Sub

    Public Async Sub RefreshPdfPreview()
        Dim vm As StockRegisterViewModel = TryCast(Me.DataContext, StockRegisterViewModel)
        If vm Is Nothing Then
            Return
        End If

        Try
            ' Example: "Gold / Silver" becomes "Gold _ Silver" after invalid characters are
            ' replaced, then "Gold___Silver", giving StockRegister_Gold___Silver.pdf; a Nothing
            ' name gives StockRegister_StockRegister.pdf.
            Dim safeReg As String = If(vm.SelectedRegisterName, "StockRegister").Trim()
            Dim inv As Char() = Path.GetInvalidFileNameChars()
            Dim i As Integer = 0
            While i < inv.Length
                safeReg = safeReg.Replace(inv(i), "_"c)
                i = i + 1
            End While
            safeReg = safeReg.Replace(" "c, "_"c)
            ' A new GUID folder on each refresh gives every PDF a distinct path, so the new file
            ' doesn't overwrite one that the browser or an open viewer window may still hold.
            Dim tempFolder As String = Path.Combine(Path.GetTempPath(), "SpaceErpPdfPreview", Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(tempFolder)
            Dim tempPath As String = Path.Combine(tempFolder, $"StockRegister_{safeReg}.pdf")

            StockRegisterPdf.GenerateReport(tempPath, vm)


            ' Recorded only after GenerateReport returns, so a failed report leaves the previous
            ' path in place.
            _currentPdfPath = tempPath

            Dim webView As Microsoft.Web.WebView2.Wpf.WebView2 = Me.PdfBrowserControl
            If webView Is Nothing Then
                Return
            End If

            ' The core must exist before events are attached or Navigate is called.
            Await webView.EnsureCoreWebView2Async()

            If Not _fullScreenHooked AndAlso webView.CoreWebView2 IsNot Nothing Then
                _fullScreenHooked = True
                AddHandler webView.CoreWebView2.ContainsFullScreenElementChanged, AddressOf OnPdfFullScreenChanged
                AddHandler webView.CoreWebView2.NavigationCompleted, AddressOf OnPdfNavigationCompleted
                ' The DevTools receiver is optional; without it, the full-screen event is the only
                ' route to the viewer window.
                Try
                    Dim cdpReceiver = webView.CoreWebView2.GetDevToolsProtocolEventReceiver("Target.receivedMessageFromTarget")
                    AddHandler cdpReceiver.DevToolsProtocolEventReceived, AddressOf OnCdpTargetMessageReceived
                Catch
                End Try
            End If
            webView.CoreWebView2.Navigate((New Uri(tempPath)).AbsoluteUri)
        Catch ex As Exception
            ' Any failure in generation or navigation is shown as a warning instead of escaping
            ' the Async Sub.
            MessageBox.Show("Unable to refresh the PDF preview: " & ex.Message, "Stock Register", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after every navigation, including each refresh, so the hook is injected into each newly
    ''' loaded viewer.
    ''' </summary>
    Private Async Sub OnPdfNavigationCompleted(ByVal sender As Object, ByVal e As CoreWebView2NavigationCompletedEventArgs)
        Dim webView As Microsoft.Web.WebView2.Wpf.WebView2 = Me.PdfBrowserControl
        If webView Is Nothing Then Return
        If webView.CoreWebView2 Is Nothing Then Return
        Await HookEdgePdfFullScreenButtonAsync(webView.CoreWebView2)
    End Sub

    Private Async Function HookEdgePdfFullScreenButtonAsync(ByVal coreWv As CoreWebView2) As Task
        ' The viewer target may not exist right after navigation, so four passes run after waits
        ' of 100, 250, 500 and 1000 ms (1850 ms in total); the script's window flag stops repeat
        ' passes from adding a second listener.
        Dim delays As Integer() = New Integer() {100, 250, 500, 1000}
        ' Capture-phase click listener that finds the full-screen button by id, title or
        ' aria-label, also searching composedPath, then cancels the click and calls the
        ' openErpPdfPreview binding; the boolean it returns is not read.
        Dim hookJs As String = "(function(){ if(!window.__erpFsHooked){ window.__erpFsHooked=true; window.addEventListener('click', function(e){ var btn = e.target && e.target.closest ? e.target.closest('#full-screen, [title=""Enter PDF full screen""], [aria-label=""Enter PDF full screen""]') : null; if(!btn && e.composedPath){ var path = e.composedPath(); for(var i=0;i<path.length;i++){ var el=path[i]; if(el && (el.id==='full-screen' || (el.getAttribute && (el.getAttribute('title')==='Enter PDF full screen' || el.getAttribute('aria-label')==='Enter PDF full screen')))){ btn=el; break; } } } if(btn){ e.preventDefault(); e.stopPropagation(); e.stopImmediatePropagation(); if(window.openErpPdfPreview){ window.openErpPdfPreview('OPEN'); } return false; } }, true); } return !!document.getElementById('full-screen'); })()"
        Dim i As Integer = 0
        While i < delays.Length
            Await Task.Delay(delays(i))
            ' Any error in a pass, such as unparsable JSON or a failed call, ends that pass only,
            ' and the next delay is still tried.
            Try
                Dim targetsJson As String = Await coreWv.CallDevToolsProtocolMethodAsync("Target.getTargets", "{}")
                Using doc = System.Text.Json.JsonDocument.Parse(targetsJson)
                    Dim info As JsonElement
                    If doc.RootElement.TryGetProperty("targetInfos", info) Then
                        For Each t As JsonElement In info.EnumerateArray()
                            Dim urlEl As JsonElement
                            Dim idEl As JsonElement
                            Dim url As String = If(t.TryGetProperty("url", urlEl), urlEl.GetString(), "")
                            Dim targetId As String = If(t.TryGetProperty("targetId", idEl), idEl.GetString(), "")
                            If String.IsNullOrEmpty(url) OrElse String.IsNullOrEmpty(targetId) Then Continue For
                            ' Only targets whose url contains edge_pdf are hooked.
                            If url.IndexOf("edge_pdf", StringComparison.OrdinalIgnoreCase) < 0 Then Continue For

                            Dim sessionId As String = ""
                            ' Attaches only when no non-empty session is cached; with flatten
                            ' false, commands go through Target.sendMessageToTarget and replies
                            ' come back as Target.receivedMessageFromTarget events.
                            If Not (_targetSessions.TryGetValue(targetId, sessionId) AndAlso Not String.IsNullOrEmpty(sessionId)) Then
                                Dim attachJson As String = System.Text.Json.JsonSerializer.Serialize(New With {.targetId = targetId, .flatten = False})
                                Dim attachRes As String = Await coreWv.CallDevToolsProtocolMethodAsync("Target.attachToTarget", attachJson)
                                Using attachDoc = System.Text.Json.JsonDocument.Parse(attachRes)
                                    Dim sid As JsonElement
                                    If attachDoc.RootElement.TryGetProperty("sessionId", sid) Then
                                        sessionId = sid.GetString()
                                        _targetSessions(targetId) = sessionId
                                    End If
                                End Using

                                If String.IsNullOrEmpty(sessionId) Then Continue For

                                ' Runtime is enabled and the binding added once per new session,
                                ' so window.openErpPdfPreview exists in the target and calling it
                                ' raises Runtime.bindingCalled.
                                Dim enableCmd As String = "{""id"":1,""method"":""Runtime.enable"",""params"":{}}"
                                Await coreWv.CallDevToolsProtocolMethodAsync("Target.sendMessageToTarget", System.Text.Json.JsonSerializer.Serialize(New With {.sessionId = sessionId, .message = enableCmd}))

                                Dim addBindCmd As String = "{""id"":2,""method"":""Runtime.addBinding"",""params"":{""name"":""openErpPdfPreview""}}"

                                Await coreWv.CallDevToolsProtocolMethodAsync("Target.sendMessageToTarget", System.Text.Json.JsonSerializer.Serialize(New With {.sessionId = sessionId, .message = addBindCmd}))
                            End If

                            ' The hook script is evaluated on every pass for every matching
                            ' target, whether its session is new or cached.
                            If Not String.IsNullOrEmpty(sessionId) Then
                                Dim evalCmd As String = System.Text.Json.JsonSerializer.Serialize(New With {.id = 3, .method = "Runtime.evaluate", .params = New With {.expression = hookJs}})
                                Await coreWv.CallDevToolsProtocolMethodAsync("Target.sendMessageToTarget", System.Text.Json.JsonSerializer.Serialize(New With {.sessionId = sessionId, .message = evalCmd}))
                            End If
                        Next
                    End If
                End Using
            Catch ex As Exception
            End Try
            i = i + 1
        End While
    End Function
    ''' <summary>
    ''' Fallback route: if the viewer does enter full screen, script leaves full screen and the
    ''' modal window opens; script errors are ignored so the window still opens.
    ''' </summary>
    Private Async Sub OnPdfFullScreenChanged(ByVal sender As Object, ByVal e As Object)
        Try
            Dim webView As Microsoft.Web.WebView2.Wpf.WebView2 = Me.PdfBrowserControl
            If webView Is Nothing Then Return
            If webView.CoreWebView2 Is Nothing Then Return

            If webView.CoreWebView2.ContainsFullScreenElement Then
                Try
                    Await webView.CoreWebView2.ExecuteScriptAsync("if (document.fullscreenElement) { document.exitFullscreen(); }")
                Catch
                End Try
                OpenVoucherPdfPreviewWindow()
            End If
        Catch
        End Try
    End Sub
End Class

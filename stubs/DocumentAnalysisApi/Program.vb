' Stand-in for the document-analysis service the invoice import calls (Azure AI Document Intelligence,
' the prebuilt invoice model: AzureDocumentIntelligenceService, reached through the Endpoint / ApiKey /
' ModelId it reads from the AzureAI settings). A console program listening on 127.0.0.1 that really
' reads the uploaded file: the text of a PDF (PdfPig, page by page, words gathered into lines from
' their positions) or of a plain-text file, then the invoice fields found in that text (InvoiceReader).
' Every request needs the header Ocp-Apim-Subscription-Key with the key it was started with (else 401).
'   GET  /documentintelligence/documentModels?api-version=2024-02-29-preview
'   GET  /formrecognizer/documentModels?api-version=2023-07-31
'            -> 200 {"value": [{"modelId", "description"}]}, the models it serves
'   POST /documentintelligence/documentModels/{modelId}:analyze?api-version=...   body: the file bytes
'   POST /formrecognizer/documentModels/{modelId}:analyze?api-version=...
'            -> 202 with Operation-Location: the same base/documentModels/{modelId}/analyzeResults/{id}
'               ?api-version=...; a model it does not serve -> 404; an empty body -> 400; an image or
'               unreadable file is accepted and its result is "failed" with the reason
'   GET  .../documentModels/{modelId}/analyzeResults/{id}
'            -> 200 {"status": "succeeded", "createdDateTime", "lastUpdatedDateTime", "analyzeResult":
'               {"apiVersion", "modelId", "content" (the text, lines separated by \n), "pages" [{pageNumber,
'               lines [{content}]}], "tables" [{rowCount, columnCount, cells [{rowIndex, columnIndex,
'               content}]}], "documents" [{docType "invoice", "fields" {VendorName, VendorTaxId,
'               VendorAddress, CustomerName, CustomerTaxId, CustomerAddress, InvoiceId, InvoiceDate,
'               SubTotal, TotalTax, InvoiceTotal, Items}}] (documents only for prebuilt-invoice)}}, or
'               {"status": "failed", "error": {"code", "message"}}; an unknown id -> 404
' Models served: prebuilt-invoice, prebuilt-read, prebuilt-layout.
' Start: dotnet DocumentAnalysisApi.dll --key KEY [--port PORT] (environment DOC_ANALYSIS_KEY,
'        DOC_ANALYSIS_PORT; port 0 or none takes a free port). Prints "Listening on http://127.0.0.1:PORT/"
'        when ready.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Module Program

    Private ReadOnly Models As String() = {"prebuilt-invoice", "prebuilt-read", "prebuilt-layout"}
    Private ReadOnly Results As New ConcurrentDictionary(Of String, JsonObject)()
    Private ReadOnly AnalyzePath As New Regex("^/(documentintelligence|formrecognizer)/documentModels/([^/:]+):analyze$", RegexOptions.IgnoreCase)
    Private ReadOnly ResultPath As New Regex("^/(documentintelligence|formrecognizer)/documentModels/([^/:]+)/analyzeResults/([0-9a-f\-]+)$", RegexOptions.IgnoreCase)
    Private ReadOnly ModelsPath As New Regex("^/(documentintelligence|formrecognizer)/documentModels/?$", RegexOptions.IgnoreCase)
    Private ApiKey As String = ""

    Function Main(args As String()) As Integer
        Dim options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To args.Length - 1
            If args(i).StartsWith("--") Then options(args(i).Substring(2)) = If(i + 1 < args.Length, args(i + 1), "")
        Next
        ApiKey = OptionValue(options, "key", "DOC_ANALYSIS_KEY", "")
        If ApiKey = "" Then
            Console.Error.WriteLine("DocumentAnalysisApi: the accepted subscription key is required: --key KEY (or DOC_ANALYSIS_KEY).")
            Return 2
        End If
        Dim port As Integer
        If Not Integer.TryParse(OptionValue(options, "port", "DOC_ANALYSIS_PORT", "0"), port) Then
            Console.Error.WriteLine("DocumentAnalysisApi: --port must be a number")
            Return 2
        End If
        If port = 0 Then
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If

        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"Listening on http://127.0.0.1:{port}/")
        Console.Out.Flush()
        While listener.IsListening
            Dim ctx = listener.GetContext()
            Task.Run(Sub()
                         Try
                             Handle(ctx)
                         Catch ex As Exception
                             Try
                                 Reply(ctx, 500, ErrorBody("InternalServerError", ex.Message))
                             Catch
                             End Try
                         End Try
                     End Sub)
        End While
        Return 0
    End Function

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        If req.Headers("Ocp-Apim-Subscription-Key") <> ApiKey Then
            Reply(ctx, 401, ErrorBody("401", "Access denied due to invalid subscription key or wrong API endpoint. Make sure to provide a valid key for an active subscription and use a correct regional API endpoint for your resource."))
            Return
        End If
        Dim path = req.Url.AbsolutePath
        Dim apiVersion = If(req.QueryString("api-version"), "")
        Dim m As Match

        If req.HttpMethod = "GET" AndAlso ModelsPath.IsMatch(path) Then
            Dim list As New JsonArray()
            For Each id In Models
                list.Add(New JsonObject From {{"modelId", id}, {"description", "Stand-in " & id & " model"}})
            Next
            Reply(ctx, 200, New JsonObject From {{"value", list}})
            Return
        End If

        m = AnalyzePath.Match(path)
        If req.HttpMethod = "POST" AndAlso m.Success Then
            Dim modelId = m.Groups(2).Value
            If Not Models.Contains(modelId, StringComparer.OrdinalIgnoreCase) Then
                Reply(ctx, 404, ErrorBody("NotFound", $"Model '{modelId}' was not found."))
                Return
            End If
            Dim bytes As Byte()
            Using ms As New MemoryStream()
                req.InputStream.CopyTo(ms)
                bytes = ms.ToArray()
            End Using
            If bytes.Length = 0 Then
                Reply(ctx, 400, ErrorBody("InvalidRequest", "The request body is empty: send the document's bytes."))
                Return
            End If
            Dim id = Guid.NewGuid().ToString()
            Results(id) = Analyze(bytes, modelId.ToLowerInvariant(), apiVersion)
            Dim location = $"http://{req.Url.Authority}/{m.Groups(1).Value}/documentModels/{modelId}/analyzeResults/{id}?api-version={apiVersion}"
            ctx.Response.Headers("Operation-Location") = location
            ctx.Response.Headers("apim-request-id") = id
            ctx.Response.StatusCode = 202
            ctx.Response.ContentLength64 = 0
            ctx.Response.OutputStream.Close()
            Return
        End If

        m = ResultPath.Match(path)
        If req.HttpMethod = "GET" AndAlso m.Success Then
            Dim result As JsonObject = Nothing
            If Results.TryGetValue(m.Groups(3).Value, result) Then
                Reply(ctx, 200, result.DeepClone())
            Else
                Reply(ctx, 404, ErrorBody("NotFound", "The analyze result was not found."))
            End If
            Return
        End If

        Reply(ctx, 404, ErrorBody("404", "Resource not found"))
    End Sub

    ''' <summary>
    ''' The operation's final state: the document's text read from its bytes and, for the invoice model,
    ''' the invoice fields found in it.
    ''' </summary>
    Private Function Analyze(bytes As Byte(), modelId As String, apiVersion As String) As JsonObject
        Dim now = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")
        Dim pages As List(Of List(Of String))
        Try
            pages = DocumentText.ReadPages(bytes)
        Catch ex As Exception
            Return New JsonObject From {
                {"status", "failed"}, {"createdDateTime", now}, {"lastUpdatedDateTime", now},
                {"error", New JsonObject From {{"code", "InvalidContent"}, {"message", "The file is corrupted or format is unsupported: " & ex.Message}}}}
        End Try

        Dim lines = pages.SelectMany(Function(p) p).ToList()
        Dim pagesJson As New JsonArray()
        For i As Integer = 0 To pages.Count - 1
            Dim lineArray As New JsonArray()
            For Each l In pages(i)
                lineArray.Add(New JsonObject From {{"content", l}})
            Next
            pagesJson.Add(New JsonObject From {{"pageNumber", i + 1}, {"lines", lineArray}})
        Next
        Dim reader As New InvoiceReader(lines)
        Dim analyzeResult As New JsonObject From {
            {"apiVersion", apiVersion}, {"modelId", modelId},
            {"content", String.Join(vbLf, lines)},
            {"pages", pagesJson},
            {"tables", reader.TablesJson()}}
        If modelId = "prebuilt-invoice" Then
            analyzeResult("documents") = New JsonArray(New JsonObject From {
                {"docType", "invoice"}, {"fields", reader.InvoiceFieldsJson()}, {"confidence", 0.9}})
        End If
        Return New JsonObject From {
            {"status", "succeeded"}, {"createdDateTime", now}, {"lastUpdatedDateTime", now},
            {"analyzeResult", analyzeResult}}
    End Function

    Private Function ErrorBody(code As String, message As String) As JsonObject
        Return New JsonObject From {{"error", New JsonObject From {{"code", code}, {"message", message}}}}
    End Function

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, body As JsonNode)
        Dim bytes = Encoding.UTF8.GetBytes(body.ToJsonString())
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.OutputStream.Close()
    End Sub

    Private Function OptionValue(options As Dictionary(Of String, String), name As String, envName As String, fallback As String) As String
        Dim v As String = Nothing
        If options.TryGetValue(name, v) AndAlso v <> "" Then Return v
        v = Environment.GetEnvironmentVariable(envName)
        Return If(String.IsNullOrEmpty(v), fallback, v)
    End Function

End Module

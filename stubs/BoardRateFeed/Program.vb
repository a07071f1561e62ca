' Stand-in for the gold and silver merchants' association's published board-rate feed, which the
' Daily Rate screen's board-rate monitor (AkgsmaRateService) reads from the address in the company's
' BOARD_RATE_FEED_URL system setting (sp_KeralaBoardRate GET_SETTINGS). A console program listening
' on 127.0.0.1 that publishes the rates held in a data file (rates.json beside it, or --rates FILE)
' in the feed's own format:
'   {"publishedDate": "dd/MM/yyyy", "rates": [{"metalType": "GOLD", "purity": "916",
'    "displayName": "Gold 22K (916)", "ratePerGram": 7150.00}, ...]}
'   GET (any path)  -> 200 the file's rates; the file is read again for every request, so a changed
'                      file is published at once. A blank or missing publishedDate is published as
'                      today's date. A file that is not in this format -> 500 {"error"}.
'   other methods   -> 405
' Start: dotnet BoardRateFeed.dll [--port PORT] [--rates rates.json] (environment BOARD_RATE_PORT,
'        BOARD_RATE_FILE; port 0 or none takes a free port). Prints "Listening on http://127.0.0.1:PORT/"
'        when ready.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json.Nodes

Module Program

    Private RatesFile As String

    Function Main(args As String()) As Integer
        Dim options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To args.Length - 1
            If args(i).StartsWith("--") Then options(args(i).Substring(2)) = If(i + 1 < args.Length, args(i + 1), "")
        Next
        RatesFile = OptionValue(options, "rates", "BOARD_RATE_FILE", Path.Combine(AppContext.BaseDirectory, "rates.json"))
        Dim port As Integer
        If Not Integer.TryParse(OptionValue(options, "port", "BOARD_RATE_PORT", "0"), port) Then
            Console.Error.WriteLine("BoardRateFeed: --port must be a number")
            Return 2
        End If
        If Not File.Exists(RatesFile) Then
            Console.Error.WriteLine($"BoardRateFeed: the rates file {RatesFile} does not exist")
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
            Try
                If ctx.Request.HttpMethod <> "GET" Then
                    Reply(ctx, 405, New JsonObject From {{"error", "Only GET is served."}})
                Else
                    Reply(ctx, 200, ReadRates())
                End If
            Catch ex As Exception
                Reply(ctx, 500, New JsonObject From {{"error", ex.Message}})
            End Try
        End While
        Return 0
    End Function

    ''' <summary>
    ''' The file's rates in the feed's format, each checked: a metal type and a rate per gram above 0.
    ''' </summary>
    Private Function ReadRates() As JsonObject
        Dim root = JsonNode.Parse(File.ReadAllText(RatesFile)).AsObject()
        Dim published = If(root("publishedDate")?.GetValue(Of String)(), "").Trim()
        If published = "" Then published = DateTime.Today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        Dim rates As New JsonArray()
        For Each r In root("rates").AsArray()
            Dim metal = If(r("metalType")?.GetValue(Of String)(), "").Trim()
            Dim rate = r("ratePerGram").GetValue(Of Decimal)()
            If metal = "" OrElse rate <= 0 Then Throw New InvalidDataException($"{RatesFile}: every rate needs a metalType and a ratePerGram above 0.")
            rates.Add(New JsonObject From {
                {"metalType", metal.ToUpperInvariant()},
                {"purity", If(r("purity")?.ToString(), "").Trim()},
                {"displayName", If(r("displayName")?.GetValue(Of String)(), "").Trim()},
                {"ratePerGram", rate}})
        Next
        Return New JsonObject From {{"publishedDate", published}, {"rates", rates}}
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

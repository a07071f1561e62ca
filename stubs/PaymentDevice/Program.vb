' Stand-in for the payment terminal (card EDC with UPI QR) and the bank's transfer-verification API
' that the retail point of sale pushes a payment to (Retail_MasterViewModel.ConnectPaymentDevice)
' when the General Settings' gateway endpoint (Registry PaymentDevice\CardDeviceEndpoint) or bank
' settlement endpoint (PaymentDevice\BankApiEndpoint) is an http address. A console program
' listening on 127.0.0.1; the terminal's screen is its standard output.
'   POST /v1/verify  bank transfer {"billNo", "amount"} -> 200 {"status": "PENDING", "referenceId",
'                    "billNo", "amount"}: the credit is awaited for that reference
'   POST (any other path), the terminal:
'                    card sale {"terminalId", "amount", "billNo"} -> 200 {"status": "ACCEPTED",
'                    "requestId", "terminalId", "mode": "CARD", "amount", "billNo"}; the screen asks
'                    for the card
'                    UPI QR {"terminalId", "mode": "UPI_QR", "amount", "upiUri"} -> 200 {"status":
'                    "ACCEPTED", "requestId", "terminalId", "mode": "UPI_QR", "amount", "payee",
'                    "reference"}; the screen shows the QR's payee, amount and reference
'   Refused with {"status": "REJECTED", "message"}: a body that is not a JSON object, an amount
'   missing or not above zero (400); a terminal id other than this terminal's (404); a UPI URI that
'   is not upi://pay with the payee (pa) and an amount (am) equal to the amount pushed (400).
'   Other methods -> 405.
' Start: dotnet PaymentDevice.dll [--port 5086] [--terminal-id TID-001] (environment
'        PAYMENT_DEVICE_PORT, PAYMENT_DEVICE_TID; port 0 takes a free port). Prints
'        "Listening on http://127.0.0.1:PORT/" when ready; set the gateway endpoint to
'        http://127.0.0.1:PORT/ and the bank endpoint to http://127.0.0.1:PORT/v1/verify.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading

Module Program

    Private TerminalId As String
    Private _requestNo As Integer

    Function Main(args As String()) As Integer
        Dim options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To args.Length - 1
            If args(i).StartsWith("--") Then options(args(i).Substring(2)) = If(i + 1 < args.Length, args(i + 1), "")
        Next
        TerminalId = OptionValue(options, "terminal-id", "PAYMENT_DEVICE_TID", "TID-001").Trim().ToUpperInvariant()
        Dim port As Integer
        If Not Integer.TryParse(OptionValue(options, "port", "PAYMENT_DEVICE_PORT", "5086"), port) Then
            Console.Error.WriteLine("PaymentDevice: --port must be a number")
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
                Answer(ctx)
            Catch ex As Exception
                Try
                    Write(ctx, 500, Rejected(ex.Message))
                Catch
                End Try
            End Try
        End While
        Return 0
    End Function

    Private Sub Answer(ctx As HttpListenerContext)
        If ctx.Request.HttpMethod <> "POST" Then
            Write(ctx, 405, Rejected("Only POST."))
            Return
        End If
        Dim body As JsonObject = Nothing
        Try
            Using reader As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                body = TryCast(JsonNode.Parse(reader.ReadToEnd()), JsonObject)
            End Using
        Catch ex As JsonException
        End Try
        If body Is Nothing Then
            Write(ctx, 400, Rejected("The request body must be a JSON object."))
            Return
        End If
        Dim amount As Decimal
        If Not Decimal.TryParse(Text(body, "amount"), NumberStyles.Number, CultureInfo.InvariantCulture, amount) OrElse amount <= 0D Then
            Write(ctx, 400, Rejected("amount must be a number above zero."))
            Return
        End If
        Dim requestId = $"{TerminalId}-{DateTime.Now:yyMMddHHmmss}-{Interlocked.Increment(_requestNo):0000}"
        Dim amountText = amount.ToString("0.00", CultureInfo.InvariantCulture)

        If ctx.Request.Url.AbsolutePath.TrimEnd("/"c).Equals("/v1/verify", StringComparison.OrdinalIgnoreCase) Then
            Dim billNo = Text(body, "billNo")
            Show($"BANK  awaiting credit {amountText} for bill {billNo} (reference {requestId})")
            Write(ctx, 200, New JsonObject From {{"status", "PENDING"}, {"referenceId", requestId}, {"billNo", billNo}, {"amount", amount}})
            Return
        End If

        Dim tid = Text(body, "terminalId").ToUpperInvariant()
        If tid <> TerminalId Then
            Write(ctx, 404, Rejected($"This is terminal {TerminalId}, not '{tid}'."))
            Return
        End If

        If Text(body, "mode").Equals("UPI_QR", StringComparison.OrdinalIgnoreCase) Then
            Dim upi As Uri = Nothing
            Dim query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If Uri.TryCreate(Text(body, "upiUri"), UriKind.Absolute, upi) AndAlso upi.Scheme = "upi" AndAlso upi.Host = "pay" Then
                For Each pair In upi.Query.TrimStart("?"c).Split("&"c, StringSplitOptions.RemoveEmptyEntries)
                    Dim eq = pair.IndexOf("="c)
                    If eq > 0 Then query(pair.Substring(0, eq)) = Uri.UnescapeDataString(pair.Substring(eq + 1))
                Next
            End If
            Dim qrAmount As Decimal
            If Not query.ContainsKey("pa") OrElse query("pa").Trim() = "" Then
                Write(ctx, 400, Rejected("upiUri must be a upi://pay link naming the payee (pa)."))
            ElseIf Not query.ContainsKey("am") OrElse Not Decimal.TryParse(query("am"), NumberStyles.Number, CultureInfo.InvariantCulture, qrAmount) OrElse qrAmount <> amount Then
                Write(ctx, 400, Rejected($"The QR's amount (am) must be the amount pushed, {amountText}."))
            Else
                Dim payee = query("pa") & If(query.ContainsKey("pn"), $" ({query("pn")})", "")
                Dim reference = If(query.ContainsKey("tr"), query("tr"), "")
                Show($"{TerminalId}  UPI QR  pay {amountText} to {payee}, reference {reference}")
                Write(ctx, 200, New JsonObject From {{"status", "ACCEPTED"}, {"requestId", requestId}, {"terminalId", TerminalId},
                                                     {"mode", "UPI_QR"}, {"amount", amount}, {"payee", query("pa")}, {"reference", reference}})
            End If
        Else
            Dim billNo = Text(body, "billNo")
            Show($"{TerminalId}  CARD  {amountText} for bill {billNo}: insert, tap or swipe the card")
            Write(ctx, 200, New JsonObject From {{"status", "ACCEPTED"}, {"requestId", requestId}, {"terminalId", TerminalId},
                                                 {"mode", "CARD"}, {"amount", amount}, {"billNo", billNo}})
        End If
    End Sub

    Private Sub Show(line As String)
        Console.WriteLine(line)
        Console.Out.Flush()
    End Sub

    Private Function Rejected(message As String) As JsonObject
        Return New JsonObject From {{"status", "REJECTED"}, {"message", message}}
    End Function

    ''' <summary>
    ''' A string or number property as trimmed text; "" when absent or null.
    ''' </summary>
    Private Function Text(body As JsonObject, name As String) As String
        Dim node As JsonNode = Nothing
        If Not body.TryGetPropertyValue(name, node) OrElse node Is Nothing Then Return ""
        Dim v = node.AsValue()
        Dim s As String = Nothing
        If v.TryGetValue(Of String)(s) Then Return s.Trim()
        Return node.ToJsonString().Trim()
    End Function

    Private Sub Write(ctx As HttpListenerContext, status As Integer, body As JsonNode)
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

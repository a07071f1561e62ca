' Stand-in for the PIN-code lookup service the address screens call to fill post office, district and
' state from a six-digit PIN (retail customer, account ledger, quick ledger, purchase, old purchase,
' scheme agents and clients): AppUtils.PincodeApiUrl & PIN, the setting Registry General\PincodeApiUrl,
' by default the public service https://api.postalpincode.in/pincode/. A console program listening on
' 127.0.0.1 that answers from the post offices it holds (pincodes.json beside it, a few sample
' records, or --data FILE: a JSON array of post office records in the service's own shape: Name,
' Description, BranchType, DeliveryStatus, Circle, District, Division, Region, Block, State, Country,
' Pincode).
'   GET /pincode/{pin}  -> 200 [{"Message": "Number of pincode(s) found:N", "Status": "Success",
'                          "PostOffice": [the N offices of that PIN]}]; a PIN it does not hold, or one
'                          that is not six digits -> 200 [{"Message": "No records found", "Status":
'                          "Error", "PostOffice": null}]
'   other paths -> 404; other methods -> 405
' Start: dotnet PincodeApi.dll [--port 5085] [--data pincodes.json] (environment PINCODE_API_PORT,
'        PINCODE_API_DATA; port 0 takes a free port). Prints "Listening on http://127.0.0.1:PORT/" when
'        ready; the setting is then http://127.0.0.1:PORT/pincode/.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Module Program

    Private ReadOnly Offices As New Dictionary(Of String, List(Of JsonObject))

    Function Main(args As String()) As Integer
        Dim options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To args.Length - 1
            If args(i).StartsWith("--") Then options(args(i).Substring(2)) = If(i + 1 < args.Length, args(i + 1), "")
        Next
        Dim dataFile = OptionValue(options, "data", "PINCODE_API_DATA", Path.Combine(AppContext.BaseDirectory, "pincodes.json"))
        Dim port As Integer
        If Not Integer.TryParse(OptionValue(options, "port", "PINCODE_API_PORT", "5085"), port) Then
            Console.Error.WriteLine("PincodeApi: --port must be a number")
            Return 2
        End If

        Try
            For Each node In JsonNode.Parse(File.ReadAllText(dataFile)).AsArray()
                Dim office = node.AsObject()
                Dim pin = office("Pincode").ToString().Trim()
                If Not Offices.ContainsKey(pin) Then Offices(pin) = New List(Of JsonObject)
                Offices(pin).Add(office)
            Next
        Catch ex As Exception
            Console.Error.WriteLine($"PincodeApi: cannot read the post offices from {dataFile}: {ex.Message}")
            Return 2
        End Try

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
                    Write(ctx, 500, New JsonObject From {{"Message", ex.Message}, {"Status", "Error"}})
                Catch
                End Try
            End Try
        End While
        Return 0
    End Function

    Private Sub Answer(ctx As HttpListenerContext)
        Dim m = Regex.Match(ctx.Request.Url.AbsolutePath, "^/pincode/([^/]*)/?$", RegexOptions.IgnoreCase)
        If Not m.Success Then
            Write(ctx, 404, New JsonObject From {{"Message", "Not found"}, {"Status", "Error"}})
        ElseIf ctx.Request.HttpMethod <> "GET" Then
            Write(ctx, 405, New JsonObject From {{"Message", "Only GET"}, {"Status", "Error"}})
        Else
            Dim pin = Uri.UnescapeDataString(m.Groups(1).Value).Trim()
            Dim found As List(Of JsonObject) = Nothing
            Dim result As JsonObject
            If Regex.IsMatch(pin, "^[1-9][0-9]{5}$") AndAlso Offices.TryGetValue(pin, found) Then
                Dim list As New JsonArray()
                For Each office In found
                    list.Add(office.DeepClone())
                Next
                result = New JsonObject From {{"Message", $"Number of pincode(s) found:{found.Count}"}, {"Status", "Success"}, {"PostOffice", list}}
            Else
                result = New JsonObject From {{"Message", "No records found"}, {"Status", "Error"}, {"PostOffice", Nothing}}
            End If
            Write(ctx, 200, New JsonArray(result))
        End If
    End Sub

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

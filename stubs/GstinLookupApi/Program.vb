' Stand-in for the GSTIN taxpayer search API that GstinLookupService calls (ApiBaseUrl of the GSTIN
' settings, tbl_Gst_Api_Settings): a console program listening on 127.0.0.1 that answers from the
' taxpayers it holds (taxpayers.json beside it, or --data FILE: a JSON array of taxpayer records in the
' search's own shape: gstin, lgnm, tradeNam, sts, dty, ctb, rgdt, pradr {addr {bno, bnm, flno, st, loc,
' city, dst, stcd, pncd}}, adadr [...]).
'   POST /oauth/access_token             {client_id, client_secret, grant_type "password", username,
'                                        password} -> {access_token, token_type, expires_in}; other
'                                        credentials -> 401
'   GET  /commonapis/searchgstin?gstin=  headers Authorization: Bearer <token or the auth key>, client_id
'                                        -> 200 {"error": false, "data": {taxpayer}}; a GSTIN it does not
'                                        hold -> 200 {"error": true, "message"}; a malformed GSTIN -> 400
'                                        {"error": true, "message"}; a bad token or client id -> 401
' Start: dotnet GstinLookupApi.dll --port 5082 --username U --password P --client-id C --client-secret S
'        [--auth-key K (a bearer key accepted without the token call, the settings' AuthKey)]
'        [--data taxpayers.json] (or --urls http://127.0.0.1:5082; environment GSTIN_API_URLS, GST_API_PORT,
'        GST_API_USERNAME, GST_API_PASSWORD, GST_API_CLIENT_ID, GST_API_CLIENT_SECRET, GST_API_AUTH_KEY,
'        GSTIN_API_DATA). Prints "Listening on http://127.0.0.1:PORT/" when ready.
Imports System.IO
Imports System.Net
Imports System.Text.Json
Imports System.Text.Json.Nodes

Module Program

    Private Host As StandInHost
    Private AuthKey As String = ""
    Private Taxpayers As New Dictionary(Of String, JsonObject)(StringComparer.OrdinalIgnoreCase)

    Function Main(args As String()) As Integer
        Host = New StandInHost(args)
        AuthKey = Host.OptionValue("auth-key", "GST_API_AUTH_KEY")
        Dim dataFile = Host.OptionValue("data", "GSTIN_API_DATA", Path.Combine(AppContext.BaseDirectory, "taxpayers.json"))
        Try
            For Each node In JsonNode.Parse(File.ReadAllText(dataFile)).AsArray()
                Dim taxpayer = node.AsObject()
                Taxpayers(taxpayer("gstin").GetValue(Of String)().Trim().ToUpperInvariant()) = taxpayer
            Next
        Catch ex As Exception
            Console.Error.WriteLine($"GstinLookupApi: cannot read the taxpayers from {dataFile}: {ex.Message}")
            Return 2
        End Try
        Return Host.Run("GstinLookupApi", "GSTIN_API_URLS", 5082, AddressOf HandleAsync)
    End Function

    Private Function HandleAsync(ctx As HttpListenerContext) As Task
        Dim path = ctx.Request.Url.AbsolutePath.TrimEnd("/"c).ToLowerInvariant()
        If path = "/oauth/access_token" AndAlso ctx.Request.HttpMethod = "POST" Then
            Host.IssueToken(ctx)
        ElseIf path = "/commonapis/searchgstin" AndAlso ctx.Request.HttpMethod = "GET" Then
            Search(ctx)
        Else
            StandInHost.WriteJson(ctx, 404, New JsonObject From {{"error", True}, {"message", $"No such route: {ctx.Request.HttpMethod} {ctx.Request.Url.AbsolutePath}"}})
        End If
        Return Task.CompletedTask
    End Function

    Private Sub Search(ctx As HttpListenerContext)
        If Not Host.Authorize(ctx, AuthKey) Then Return
        If If(ctx.Request.Headers("client_id"), "") <> Host.ClientId Then
            StandInHost.WriteJson(ctx, 401, New JsonObject From {{"error", True}, {"message", "The client_id header does not name this API client."}})
            Return
        End If

        Dim gstin = If(ctx.Request.QueryString("gstin"), "").Trim().ToUpperInvariant()
        Dim problem = StandInHost.GstinProblem(gstin)
        If problem <> "" Then
            StandInHost.WriteJson(ctx, 400, New JsonObject From {{"error", True}, {"message", problem}})
            Return
        End If

        Dim taxpayer As JsonObject = Nothing
        If Taxpayers.TryGetValue(gstin, taxpayer) Then
            StandInHost.WriteJson(ctx, 200, New JsonObject From {{"error", False}, {"data", taxpayer.DeepClone()}})
        Else
            StandInHost.WriteJson(ctx, 200, New JsonObject From {{"error", True}, {"message", $"No records found for GSTIN {gstin}."}, {"data", Nothing}})
        End If
    End Sub

End Module

' Shared by the GST API stand-ins in stubs/ (EInvoiceApi, GstinLookupApi); compiled into each of them,
' not a stand-in of its own. It reads the port and the accepted API account from the command line or
' the environment, issues and checks the OAuth password-grant tokens of POST /oauth/access_token,
' checks GSTINs (shape and check character) and runs the HttpListener loop on 127.0.0.1.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

''' <summary>
''' Options are "--name value" or "--name=value"; each falls back to an environment variable.
''' The account (--username, --password, --client-id, --client-secret; GST_API_USERNAME,
''' GST_API_PASSWORD, GST_API_CLIENT_ID, GST_API_CLIENT_SECRET) is required: a request with any
''' other credentials is refused. The port comes from --urls http://127.0.0.1:PORT or --port PORT
''' (port 0 takes a free one); the ready line "Listening on http://127.0.0.1:PORT/" is printed once
''' the listener takes requests.
''' </summary>
Public NotInheritable Class StandInHost

    Public Const TokenLifetimeSeconds As Integer = 21600

    Private ReadOnly _options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _tokens As New ConcurrentDictionary(Of String, DateTime)(StringComparer.Ordinal)

    Public ReadOnly Property Username As String
    Public ReadOnly Property Password As String
    Public ReadOnly Property ClientId As String
    Public ReadOnly Property ClientSecret As String

    Public Sub New(args As String())
        Dim i As Integer = 0
        While i < args.Length
            Dim a = args(i)
            If a.StartsWith("--") Then
                Dim eq = a.IndexOf("="c)
                If eq > 0 Then
                    _options(a.Substring(2, eq - 2)) = a.Substring(eq + 1)
                ElseIf i + 1 < args.Length AndAlso Not args(i + 1).StartsWith("--") Then
                    _options(a.Substring(2)) = args(i + 1)
                    i += 1
                Else
                    _options(a.Substring(2)) = ""
                End If
            End If
            i += 1
        End While
        Username = OptionValue("username", "GST_API_USERNAME")
        Password = OptionValue("password", "GST_API_PASSWORD")
        ClientId = OptionValue("client-id", "GST_API_CLIENT_ID")
        ClientSecret = OptionValue("client-secret", "GST_API_CLIENT_SECRET")
    End Sub

    ''' <summary>
    ''' The command-line value, else the environment variable, else the fallback.
    ''' </summary>
    Public Function OptionValue(name As String, envName As String, Optional fallback As String = "") As String
        Dim v As String = Nothing
        If _options.TryGetValue(name, v) Then Return v
        v = Environment.GetEnvironmentVariable(envName)
        Return If(String.IsNullOrEmpty(v), fallback, v)
    End Function

    ''' <summary>
    ''' Checks the account options, binds 127.0.0.1 and serves until the process ends. Returns the exit
    ''' code when it cannot start.
    ''' </summary>
    Public Function Run(serviceName As String, urlsEnvName As String, defaultPort As Integer,
                        handler As Func(Of HttpListenerContext, Task)) As Integer
        Dim missing As New List(Of String)
        If Username = "" Then missing.Add("username")
        If Password = "" Then missing.Add("password")
        If ClientId = "" Then missing.Add("client-id")
        If ClientSecret = "" Then missing.Add("client-secret")
        If missing.Count > 0 Then
            Console.Error.WriteLine($"{serviceName}: the accepted API account is required: --{String.Join(", --", missing)} (or GST_API_* environment variables).")
            Return 2
        End If

        Dim port As Integer = defaultPort
        Dim urls = OptionValue("urls", urlsEnvName)
        Dim portText = OptionValue("port", "GST_API_PORT")
        If urls <> "" Then
            Dim u As Uri = Nothing
            If Not Uri.TryCreate(urls.Split(";"c)(0).Trim(), UriKind.Absolute, u) OrElse
               Not (u.Host = "127.0.0.1" OrElse u.Host = "localhost") Then
                Console.Error.WriteLine($"{serviceName}: --urls must be http://127.0.0.1:PORT")
                Return 2
            End If
            port = u.Port
        ElseIf portText <> "" AndAlso Not Integer.TryParse(portText, port) Then
            Console.Error.WriteLine($"{serviceName}: --port must be a number")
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
            Task.Run(Async Function()
                         Try
                             Await handler(ctx)
                         Catch ex As Exception
                             Try
                                 WriteJson(ctx, 500, New JsonObject From {{"error", True}, {"message", ex.Message}})
                             Catch
                             End Try
                         End Try
                     End Function)
        End While
        Return 0
    End Function

    ''' <summary>
    ''' POST /oauth/access_token: {client_id, client_secret, grant_type "password", username, password}
    ''' -> {access_token, token_type "Bearer", expires_in}. Wrong client -> 401 invalid_client, wrong
    ''' user -> 401 invalid_grant.
    ''' </summary>
    Public Sub IssueToken(ctx As HttpListenerContext)
        Dim body As JsonElement
        If Not TryReadJson(ctx, body) OrElse body.ValueKind <> JsonValueKind.Object Then
            WriteJson(ctx, 400, OAuthError("invalid_request", "The request body must be a JSON object."))
            Return
        End If
        If Text(body, "grant_type") <> "password" Then
            WriteJson(ctx, 400, OAuthError("unsupported_grant_type", "grant_type must be password."))
        ElseIf Text(body, "client_id") <> ClientId OrElse Text(body, "client_secret") <> ClientSecret Then
            WriteJson(ctx, 401, OAuthError("invalid_client", "Client authentication failed."))
        ElseIf Text(body, "username") <> Username OrElse Text(body, "password") <> Password Then
            WriteJson(ctx, 401, OAuthError("invalid_grant", "The user credentials were incorrect."))
        Else
            Dim token = Convert.ToHexString(RandomNumberGenerator.GetBytes(32)).ToLowerInvariant()
            _tokens(token) = DateTime.UtcNow.AddSeconds(TokenLifetimeSeconds)
            WriteJson(ctx, 200, New JsonObject From {
                {"access_token", token}, {"token_type", "Bearer"}, {"expires_in", TokenLifetimeSeconds}})
        End If
    End Sub

    ''' <summary>
    ''' True when the request carries "Authorization: Bearer" with a live token issued here, or one of
    ''' the extra keys. Otherwise answers 401 and returns False.
    ''' </summary>
    Public Function Authorize(ctx As HttpListenerContext, ParamArray extraKeys As String()) As Boolean
        Dim header = If(ctx.Request.Headers("Authorization"), "")
        Dim token = If(header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase), header.Substring(7).Trim(), "")
        Dim expires As DateTime
        If token <> "" AndAlso _tokens.TryGetValue(token, expires) AndAlso expires > DateTime.UtcNow Then Return True
        If token <> "" AndAlso extraKeys.Any(Function(k) k <> "" AndAlso k = token) Then Return True
        WriteJson(ctx, 401, OAuthError("invalid_token", If(token = "", "A bearer token is required.", "The access token is invalid or has expired.")))
        Return False
    End Function

    Private Shared Function OAuthError(code As String, description As String) As JsonObject
        Return New JsonObject From {{"error", code}, {"error_description", description}}
    End Function

    ' ---------------------------------------------------------------------------------------------
    '  GSTIN: two-digit state code, PAN (5 letters, 4 digits, a letter), entity number, "Z", and a
    '  check character computed over the first 14 (weights 1, 2 alternating, base 36).
    ' ---------------------------------------------------------------------------------------------
    Private Shared ReadOnly GstinShape As New Regex("^[0-9]{2}[A-Z]{5}[0-9]{4}[A-Z][1-9A-Z]Z[0-9A-Z]$")
    Private Const Base36 As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    ''' <summary>
    ''' "" when the GSTIN is valid, else why not.
    ''' </summary>
    Public Shared Function GstinProblem(gstin As String) As String
        If String.IsNullOrWhiteSpace(gstin) Then Return "GSTIN is missing."
        If Not GstinShape.IsMatch(gstin) Then Return $"GSTIN {gstin} is not in the GSTIN format."
        If Not IsStateCode(CInt(gstin.Substring(0, 2))) Then Return $"GSTIN {gstin} has an unknown state code."
        Dim sum As Integer = 0
        For i As Integer = 0 To 13
            Dim p = Base36.IndexOf(gstin(i)) * If(i Mod 2 = 1, 2, 1)
            sum += p \ 36 + p Mod 36
        Next
        If Base36((36 - sum Mod 36) Mod 36) <> gstin(14) Then Return $"GSTIN {gstin} has a wrong check character."
        Return ""
    End Function

    ''' <summary>
    ''' The GST state codes 01..38, 96 (other country) and 97 (other territory).
    ''' </summary>
    Public Shared Function IsStateCode(code As Integer) As Boolean
        Return (code >= 1 AndAlso code <= 38) OrElse code = 96 OrElse code = 97
    End Function

    ' ---------------------------------------------------------------------------------------------
    '  JSON in and out
    ' ---------------------------------------------------------------------------------------------
    Public Shared Function TryReadJson(ctx As HttpListenerContext, ByRef root As JsonElement) As Boolean
        Try
            Using reader As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                Dim raw = reader.ReadToEnd()
                If raw.Trim() = "" Then Return False
                root = JsonDocument.Parse(raw).RootElement.Clone()
                Return True
            End Using
        Catch ex As JsonException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' JSON written as the APIs write it: quotes, +, &lt; and non-ASCII letters left unescaped.
    ''' </summary>
    Public Shared ReadOnly JsonOptions As New JsonSerializerOptions With {.Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping}

    Public Shared Sub WriteJson(ctx As HttpListenerContext, status As Integer, body As JsonNode)
        Dim bytes = Encoding.UTF8.GetBytes(body.ToJsonString(JsonOptions))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.OutputStream.Close()
    End Sub

    ''' <summary>
    ''' A string or number property as trimmed text; "" when absent or null.
    ''' </summary>
    Public Shared Function Text(el As JsonElement, name As String) As String
        Dim v As JsonElement
        If el.ValueKind <> JsonValueKind.Object OrElse Not el.TryGetProperty(name, v) Then Return ""
        Select Case v.ValueKind
            Case JsonValueKind.String : Return v.GetString().Trim()
            Case JsonValueKind.Number : Return v.GetRawText()
            Case Else : Return ""
        End Select
    End Function

End Class

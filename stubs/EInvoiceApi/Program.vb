' Stand-in for the GST e-invoice / e-way bill API that MastersIndiaApiService calls (ApiBaseUrl of the
' GST API settings, tbl_Gst_Api_Settings): a console program listening on 127.0.0.1.
'   POST /oauth/access_token        {client_id, client_secret, grant_type "password", username, password}
'                                   -> {access_token, token_type, expires_in}; other credentials -> 401
'   POST /e-invoice/v1.03/generate  headers Authorization: Bearer <token>, Gstin: <seller GSTIN>; body an
'                                   invoice in the e-invoice schema 1.03 (Version, TranDtls, DocDtls,
'                                   SellerDtls, BuyerDtls, ItemList, ValDtls)
'                                   -> 200 {Status 1, Data {AckNo, AckDt, Irn, SignedInvoice, SignedQRCode,
'                                   Status "ACT"}}, 400 {Status 0, ErrorDetails [{ErrorCode, ErrorMessage}]}
'   POST /ewaybill/v1.03/generate   same headers; body an e-way bill request (supplyType, subSupplyType,
'                                   docType, docNo, docDate, fromGstin ... itemList, totInvValue, transDistance)
'                                   -> 200 {status "1", data {ewayBillNo, ewayBillDate, validUpto, alert}},
'                                   400 {status "0", error {errorCodes, message}}
' The IRN is the SHA-256 (hex) of seller GSTIN + financial year + document type + document number; a
' second request for the same document is refused with the IRN already given (InfoDtls DUPIRN). The
' acknowledgement number is the year, the seller's state code and a running number; the signed invoice
' and signed QR code are RS256 tokens signed with a key made at start. The e-way bill number is the
' dispatch state code and ten digits taken from the hash of the document; its validity is one day per
' 200 km (20 km for over-dimensional cargo).
' Start: dotnet EInvoiceApi.dll --port 5081 --username U --password P --client-id C --client-secret S
'        [--gstin GSTIN (the only seller GSTIN accepted)] (or --urls http://127.0.0.1:5081; environment
'        EINVOICE_API_URLS, GST_API_PORT, GST_API_USERNAME, GST_API_PASSWORD, GST_API_CLIENT_ID,
'        GST_API_CLIENT_SECRET, GST_API_GSTIN). Prints "Listening on http://127.0.0.1:PORT/" when ready.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Net
Imports System.Numerics
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading

Module Program

    Private Host As StandInHost
    Private AllowedGstin As String = ""
    Private ReadOnly SigningKey As RSA = RSA.Create(2048)
    Private SigningKeyId As String = ""
    Private ReadOnly Invoices As New ConcurrentDictionary(Of String, JsonObject)(StringComparer.Ordinal)
    Private ReadOnly Waybills As New ConcurrentDictionary(Of String, JsonObject)(StringComparer.Ordinal)
    Private ReadOnly IssueLock As New Object()
    Private _ackSequence As Long = 0

    Function Main(args As String()) As Integer
        Host = New StandInHost(args)
        AllowedGstin = Host.OptionValue("gstin", "GST_API_GSTIN").Trim().ToUpperInvariant()
        SigningKeyId = Convert.ToHexString(SHA256.HashData(SigningKey.ExportSubjectPublicKeyInfo())).Substring(0, 16)
        Return Host.Run("EInvoiceApi", "EINVOICE_API_URLS", 5081, AddressOf HandleAsync)
    End Function

    Private Function HandleAsync(ctx As HttpListenerContext) As Task
        Dim path = ctx.Request.Url.AbsolutePath.TrimEnd("/"c).ToLowerInvariant()
        If ctx.Request.HttpMethod <> "POST" Then
            StandInHost.WriteJson(ctx, 405, New JsonObject From {{"error", True}, {"message", "Only POST is served."}})
        ElseIf path = "/oauth/access_token" Then
            Host.IssueToken(ctx)
        ElseIf path = "/e-invoice/v1.03/generate" Then
            GenerateIrn(ctx)
        ElseIf path = "/ewaybill/v1.03/generate" Then
            GenerateEwaybill(ctx)
        Else
            StandInHost.WriteJson(ctx, 404, New JsonObject From {{"error", True}, {"message", "No such route: " & ctx.Request.Url.AbsolutePath}})
        End If
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' The Gstin header: a valid GSTIN, and the one given at start when one was. "" when it passes.
    ''' </summary>
    Private Function GstinHeaderProblem(ctx As HttpListenerContext, ByRef status As Integer) As String
        Dim gstin = If(ctx.Request.Headers("Gstin"), "").Trim().ToUpperInvariant()
        status = 400
        Dim problem = StandInHost.GstinProblem(gstin)
        If problem <> "" Then Return "Gstin header: " & problem
        If AllowedGstin <> "" AndAlso gstin <> AllowedGstin Then
            status = 403
            Return $"GSTIN {gstin} is not registered to this API user."
        End If
        Return ""
    End Function

    ' ---------------------------------------------------------------------------------------------
    '  E-invoice
    ' ---------------------------------------------------------------------------------------------
    Private Sub GenerateIrn(ctx As HttpListenerContext)
        If Not Host.Authorize(ctx) Then Return
        Dim status As Integer
        Dim headerProblem = GstinHeaderProblem(ctx, status)
        If headerProblem <> "" Then
            StandInHost.WriteJson(ctx, status, InvoiceErrors({("GSTIN", headerProblem)}))
            Return
        End If
        Dim body As JsonElement
        If Not StandInHost.TryReadJson(ctx, body) OrElse body.ValueKind <> JsonValueKind.Object Then
            StandInHost.WriteJson(ctx, 400, InvoiceErrors({("SCHEMA", "The request body must be an invoice JSON object.")}))
            Return
        End If

        Dim gstin = ctx.Request.Headers("Gstin").Trim().ToUpperInvariant()
        Dim problems = InvoiceRules.CheckInvoice(body, gstin)
        If problems.Count > 0 Then
            StandInHost.WriteJson(ctx, 400, InvoiceErrors(problems))
            Return
        End If

        Dim doc = body.GetProperty("DocDtls")
        Dim seller = body.GetProperty("SellerDtls")
        Dim buyer = body.GetProperty("BuyerDtls")
        Dim docType = StandInHost.Text(doc, "Typ").ToUpperInvariant()
        Dim docNo = StandInHost.Text(doc, "No").ToUpperInvariant()
        Dim docDate = InvoiceRules.ParseDate(StandInHost.Text(doc, "Dt"))
        Dim irn = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(
            gstin & FinancialYear(docDate) & docType & docNo))).ToLowerInvariant()

        Dim result As JsonObject
        SyncLock IssueLock
            Dim earlier As JsonObject = Nothing
            If Invoices.TryGetValue(irn, earlier) Then
                Dim info As New JsonObject From {
                    {"InfCd", "DUPIRN"},
                    {"Desc", New JsonObject From {{"AckNo", earlier("AckNo").DeepClone()}, {"AckDt", earlier("AckDt").DeepClone()}, {"Irn", irn}}}}
                Dim dup = InvoiceErrors({("DUPLICATE_IRN", $"Duplicate IRN: document {docType} {docNo} of {gstin} already has an IRN.")})
                dup("InfoDtls") = New JsonArray(info)
                StandInHost.WriteJson(ctx, 400, dup)
                Return
            End If

            Dim now = DateTime.Now
            Dim ackNo = Long.Parse($"{now:yy}{gstin.Substring(0, 2)}{Interlocked.Increment(_ackSequence):D11}", CultureInfo.InvariantCulture)
            Dim ackDt = now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)

            Dim signedInvoiceData = JsonNode.Parse(body.GetRawText()).AsObject()
            signedInvoiceData("AckNo") = ackNo
            signedInvoiceData("AckDt") = ackDt
            signedInvoiceData("Irn") = irn

            Dim items = body.GetProperty("ItemList").EnumerateArray().ToList()
            Dim mainItem = items.OrderByDescending(Function(i) InvoiceRules.Amount(i, "AssAmt")).First()
            Dim qrData As New JsonObject From {
                {"SellerGstin", gstin},
                {"BuyerGstin", StandInHost.Text(buyer, "Gstin").ToUpperInvariant()},
                {"DocNo", StandInHost.Text(doc, "No")},
                {"DocTyp", docType},
                {"DocDt", StandInHost.Text(doc, "Dt")},
                {"TotInvVal", InvoiceRules.Amount(body.GetProperty("ValDtls"), "TotInvVal")},
                {"ItemCnt", items.Count},
                {"MainHsnCode", StandInHost.Text(mainItem, "HsnCd")},
                {"Irn", irn},
                {"IrnDt", ackDt}}

            result = New JsonObject From {
                {"AckNo", ackNo},
                {"AckDt", ackDt},
                {"Irn", irn},
                {"SignedInvoice", Sign(signedInvoiceData)},
                {"SignedQRCode", Sign(qrData)},
                {"Status", "ACT"},
                {"EwbNo", Nothing},
                {"EwbDt", Nothing},
                {"EwbValidTill", Nothing},
                {"Remarks", Nothing}}
            Invoices(irn) = result
        End SyncLock

        StandInHost.WriteJson(ctx, 200, New JsonObject From {
            {"Status", 1}, {"Data", result.DeepClone()}, {"ErrorDetails", Nothing}, {"InfoDtls", Nothing}})
    End Sub

    Private Function InvoiceErrors(problems As IEnumerable(Of (Code As String, Message As String))) As JsonObject
        Dim list As New JsonArray()
        For Each p In problems
            list.Add(New JsonObject From {{"ErrorCode", p.Code}, {"ErrorMessage", p.Message}})
        Next
        Return New JsonObject From {{"Status", 0}, {"Data", Nothing}, {"ErrorDetails", list}, {"InfoDtls", Nothing}}
    End Function

    ''' <summary>
    ''' The financial year (April to March) of a date, as 2025-26.
    ''' </summary>
    Private Function FinancialYear(d As Date) As String
        Dim startYear = If(d.Month < 4, d.Year - 1, d.Year)
        Return $"{startYear}-{(startYear + 1) Mod 100:D2}"
    End Function

    ''' <summary>
    ''' An RS256 token {"data": "&lt;json&gt;", "iss": "NIC"} signed with the stand-in's key.
    ''' </summary>
    Private Function Sign(data As JsonObject) As String
        Dim header As New JsonObject From {{"alg", "RS256"}, {"kid", SigningKeyId}, {"typ", "JWT"}}
        Dim payload As New JsonObject From {{"data", data.ToJsonString(StandInHost.JsonOptions)}, {"iss", "NIC"}}
        Dim signingInput = Base64Url(Encoding.UTF8.GetBytes(header.ToJsonString(StandInHost.JsonOptions))) & "." &
                           Base64Url(Encoding.UTF8.GetBytes(payload.ToJsonString(StandInHost.JsonOptions)))
        Dim signature = SigningKey.SignData(Encoding.ASCII.GetBytes(signingInput), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        Return signingInput & "." & Base64Url(signature)
    End Function

    Private Function Base64Url(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    ' ---------------------------------------------------------------------------------------------
    '  E-way bill
    ' ---------------------------------------------------------------------------------------------
    Private Sub GenerateEwaybill(ctx As HttpListenerContext)
        If Not Host.Authorize(ctx) Then Return
        Dim status As Integer
        Dim headerProblem = GstinHeaderProblem(ctx, status)
        If headerProblem <> "" Then
            StandInHost.WriteJson(ctx, status, WaybillErrors({("GSTIN", headerProblem)}))
            Return
        End If
        Dim body As JsonElement
        If Not StandInHost.TryReadJson(ctx, body) OrElse body.ValueKind <> JsonValueKind.Object Then
            StandInHost.WriteJson(ctx, 400, WaybillErrors({("SCHEMA", "The request body must be an e-way bill JSON object.")}))
            Return
        End If

        Dim gstin = ctx.Request.Headers("Gstin").Trim().ToUpperInvariant()
        Dim problems = InvoiceRules.CheckWaybill(body, gstin)
        If problems.Count > 0 Then
            StandInHost.WriteJson(ctx, 400, WaybillErrors(problems))
            Return
        End If

        Dim fromGstin = StandInHost.Text(body, "fromGstin").ToUpperInvariant()
        Dim docType = StandInHost.Text(body, "docType").ToUpperInvariant()
        Dim docNo = StandInHost.Text(body, "docNo").ToUpperInvariant()
        Dim docDate = StandInHost.Text(body, "docDate")
        Dim key = $"{fromGstin}|{docType}|{docNo}"

        Dim result As JsonObject
        SyncLock IssueLock
            Dim earlier As JsonObject = Nothing
            If Waybills.TryGetValue(key, earlier) Then
                StandInHost.WriteJson(ctx, 400, WaybillErrors({("DUPLICATE_EWB",
                    $"An e-way bill ({earlier("ewayBillNo")}) is already generated for document {docType} {docNo} of {fromGstin}.")}))
                Return
            End If

            Dim hash = SHA256.HashData(Encoding.UTF8.GetBytes($"{key}|{docDate}"))
            Dim tenDigits = BigInteger.Remainder(New BigInteger(hash.Take(8).Concat({CByte(0)}).ToArray()), BigInteger.Pow(10, 10))
            Dim ewbNo = Long.Parse($"{CInt(StandInHost.Text(body, "fromStateCode")):D2}{tenDigits.ToString("D10")}", CultureInfo.InvariantCulture)

            Dim now = DateTime.Now
            Dim perDay As Integer = If(StandInHost.Text(body, "vehicleType").ToUpperInvariant() = "O", 20, 200)
            Dim days = Math.Max(1, CInt(Math.Ceiling(CInt(StandInHost.Text(body, "transDistance")) / CDbl(perDay))))
            Dim validUpto = now.Date.AddDays(days).AddHours(23).AddMinutes(59).AddSeconds(59)
            Dim partB = StandInHost.Text(body, "vehicleNo") <> ""

            result = New JsonObject From {
                {"ewayBillNo", ewbNo},
                {"ewayBillDate", now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)},
                {"validUpto", If(partB, validUpto.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture), "")},
                {"alert", If(partB, "", "Part-B (vehicle details) is not yet entered; the e-way bill is not valid for movement.")}}
            Waybills(key) = result
        End SyncLock

        StandInHost.WriteJson(ctx, 200, New JsonObject From {{"status", "1"}, {"data", result.DeepClone()}})
    End Sub

    Private Function WaybillErrors(problems As IEnumerable(Of (Code As String, Message As String))) As JsonObject
        Return New JsonObject From {
            {"status", "0"},
            {"error", New JsonObject From {
                {"errorCodes", String.Join(",", problems.Select(Function(p) p.Code))},
                {"message", String.Join(" ", problems.Select(Function(p) p.Message))}}}}
    End Function

End Module

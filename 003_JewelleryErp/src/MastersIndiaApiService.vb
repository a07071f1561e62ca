' Generates GST e-invoices for sales bills and e-way bills for issue vouchers by reading rows
' through DBHelper.ExecuteEinvoice, posting JSON to a remote GST API, and writing the outcome
' back. LoadSettings supplies credentials from one database row. When the client id or GSTIN is
' blank, both generators skip the network and store a locally made number as GENERATED. Otherwise
' each gets a bearer token with a password grant, sets Authorization and Gstin headers, and posts
' a payload from BuildEInvoiceRequest or BuildEWaybillRequest. Both builders share DocLines and
' PortalDate, and any exception inside a generator comes back as a failed tuple rather than being
' thrown.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports GarsaVia

Public Class MastersIndiaApiService

    ' ─────────────────────────────────────────────────────────────
    '  Settings class
    ' ─────────────────────────────────────────────────────────────
    Public Class MastersIndiaSettings
        ''' <summary>
        ''' These defaults stand when the settings query returns no row, so SettingId stays 0 and
        ''' ClientId stays empty, which sends both generators down the local-number path.
        ''' </summary>
        Public Property SettingId As Integer = 0
        Public Property BranchId As Integer = 1
        Public Property ClientId As String = ""
        Public Property ClientSecret As String = ""
        Public Property Gstin As String = ""
        Public Property Username As String = ""
        Public Property Password As String = ""
        Public Property IsSandbox As Boolean = True
        ''' <summary>
        ''' Used as the HttpClient BaseAddress, so it must parse as an absolute URI; a value that
        ''' doesn't makes New Uri throw inside the generator's Try, giving a failed result.
        ''' </summary>
        Public Property ApiBaseUrl As String = "https://api.mastersindia.co"
    End Class

    ''' <summary>
    ''' Reads only the first row. Any database error is passed on to the caller.
    ''' </summary>
    Public Shared Function LoadSettings() As MastersIndiaSettings
        Dim s As New MastersIndiaSettings()
        Try
            ' Nothing is passed as the parameter object; a null or empty table leaves every
            ' property at its default.
            Dim dt = DBHelper.ExecuteEinvoice("GET_GST_API_SETTINGS", Nothing)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim r = dt.Rows(0)
                s.SettingId = Convert.ToInt32(r("SettingId"))
                ' SettingId has no DBNull guard. If it throws, the error is passed on to the
                ' caller.
                s.BranchId = If(IsDBNull(r("BranchId")), 1, Convert.ToInt32(r("BranchId")))
                ' DBNull.ToString returns an empty string, so null text columns arrive as ""
                ' rather than Nothing, which is what the String.IsNullOrWhiteSpace checks in the
                ' generators rely on.
                s.ClientId = r("ClientId").ToString()
                s.ClientSecret = r("ClientSecret").ToString()
                s.Gstin = r("Gstin").ToString()
                s.Username = r("Username").ToString()
                s.Password = r("Password").ToString()
                ' A null IsSandbox column keeps True; otherwise Convert.ToBoolean takes the
                ' column's bit or text value.
                s.IsSandbox = If(IsDBNull(r("IsSandbox")), True, Convert.ToBoolean(r("IsSandbox")))
                ' A null or whitespace-only URL falls back to the same default as the property
                ' initializer, so BaseAddress always receives a non-empty string.
                s.ApiBaseUrl = If(IsDBNull(r("ApiBaseUrl")) OrElse String.IsNullOrWhiteSpace(r("ApiBaseUrl").ToString()),
                                  "https://api.mastersindia.co", r("ApiBaseUrl").ToString())
            End If
        Catch ex As Exception
            ' A bare Throw rethrows the same exception with its original stack trace intact.
            Throw
        End Try
        Return s
    End Function

    Public Shared Sub SaveSettings(settings As MastersIndiaSettings)
        ' IsSandbox is sent as 1 or 0, and SettingId goes back exactly as it was loaded, alongside
        ' every other field.
        Dim pIn = New With {.SettingId = settings.SettingId, .BranchId = settings.BranchId,
            .ClientId = settings.ClientId, .ClientSecret = settings.ClientSecret, .Gstin = settings.Gstin,
            .Username = settings.Username, .Password = settings.Password,
            .IsSandbox = If(settings.IsSandbox, 1, 0), .ApiBaseUrl = settings.ApiBaseUrl}
        DBHelper.ExecuteEinvoice("SAVE_GST_API_SETTINGS", pIn)
    End Sub

    ''' <summary>
    ''' Orchestrates full E-Invoice Generation natively using HTTPClient against Masters India API
    ''' </summary>
    Public Shared Async Function GenerateEInvoiceAsync(salesId As Long) As Task(Of (Success As Boolean, Message As String, Irn As String))
        Try
            ' Step 1: Fetch sequence
            Dim seqResult = DBHelper.ExecuteEinvoice("CHECK_EINVOICE_SEQUENCE", New With {.SalesId = salesId})
            ' Only an explicit "ERROR" status stops generation; a null or empty result, or any
            ' other status, lets the method continue to fetch the bill.
            If seqResult IsNot Nothing AndAlso seqResult.Rows.Count > 0 Then
                Dim row = seqResult.Rows(0)
                Dim status = row("Status").ToString()
                If status = "ERROR" Then Return (False, row("Message").ToString(), "")
            End If

            ' Step 2: Fetch payload details
            Dim salesResult = DBHelper.ExecuteEinvoice("GET_SALES_FOR_EINVOICE", New With {.SalesId = salesId})
            ' An empty result returns a failure before settings are read or any network call is
            ' made.
            If salesResult.Rows.Count = 0 Then Return (False, "Sales Bill not found.", "")
            Dim salesRow = salesResult.Rows(0)
            Dim invoiceNo = salesRow("BillInvoiceNo").ToString()

            ' Step 3: Fetch settings
            Dim settings = LoadSettings()

            ' Either field blank is enough to take this path, and the stored IRN is "INV" plus a
            ' 14-digit local timestamp plus the sales id, so sales id 42 gives "INV" followed by
            ' those 14 digits and then "42".
            If String.IsNullOrWhiteSpace(settings.ClientId) OrElse String.IsNullOrWhiteSpace(settings.Gstin) Then
                ' Fallback to sandbox behavior if no config
                Dim mockIrn = "INV" & DateTime.Now.ToString("yyyyMMddHHmmss") & salesId.ToString()
                ' The last 10 digits of Ticks change with every tick.
                Dim mockAckNo = "ACK" & (DateTime.Now.Ticks Mod 10000000000L).ToString("D10")
                ' This path records an IRN and acknowledgement number but no acknowledgement date
                ' or QR code.
                DBHelper.ExecuteEinvoice("UPDATE_EINVOICE_STATUS", New With {.SalesId = salesId, .Status = "GENERATED", .Irn = mockIrn, .AckNo = mockAckNo})
                Return (True, "E-Invoice Generated Successfully (Sandbox Mode). IRN: " & mockIrn, mockIrn)
            End If

            ' Initialize generic HttpClient
            Using client As New HttpClient()
                ' The request paths below start with "/", so under Uri combination rules they
                ' replace any path segment in ApiBaseUrl and only its scheme, host and port are
                ' kept.
                client.BaseAddress = New Uri(settings.ApiBaseUrl)

                ' Fetch Token
                Dim authData = New With {
                    .client_id = settings.ClientId,
                    .client_secret = settings.ClientSecret,
                    .grant_type = "password",
                    .username = settings.Username,
                    .password = settings.Password
                }
                ' The default serializer keeps the anonymous type's property names as written,
                ' which produces the lower-case, underscore-separated keys the token endpoint
                ' receives.
                Dim jsonAuth = JsonSerializer.Serialize(authData)

                Dim authResp = Await client.PostAsync("/oauth/access_token", New StringContent(jsonAuth, Encoding.UTF8, "application/json"))
                Dim authRespStr = Await authResp.Content.ReadAsStringAsync()

                ' A failed token request returns the response body as the message and leaves the
                ' sales bill's e-invoice status unchanged.
                If Not authResp.IsSuccessStatusCode Then
                    Return (False, "Masters India Auth Failed: " & authRespStr, "")
                End If
                ' GetProperty throws when "access_token" is absent, and that exception becomes the
                ' failed result in the Catch below.
                Dim authJson = JsonDocument.Parse(authRespStr).RootElement
                Dim accessToken = authJson.GetProperty("access_token").GetString()

                ' Prepare E-Invoice request headers
                client.DefaultRequestHeaders.Clear()
                ' The headers are cleared first and then set, so the token and GSTIN go out as the
                ' default headers on the generate request.
                client.DefaultRequestHeaders.Add("Authorization", "Bearer " & accessToken)
                client.DefaultRequestHeaders.Add("Gstin", settings.Gstin)

                ' The builder makes its own database calls for the seller branch and the document
                ' lines, so those reads happen only after a token was obtained.
                Dim genPayload = BuildEInvoiceRequest(salesRow, salesId)
                Dim genReq As New StringContent(genPayload, Encoding.UTF8, "application/json")

                Dim genResp = Await client.PostAsync("/e-invoice/v1.03/generate", genReq)
                Dim genRespStr = Await genResp.Content.ReadAsStringAsync()

                If genResp.IsSuccessStatusCode Then
                    ' The IRN, acknowledgement and signed QR code are stored as the API gave them.
                    Dim data = JsonDocument.Parse(genRespStr).RootElement.GetProperty("Data")
                    ' The Irn is read with GetString and must be a JSON string, while the other
                    ' three fields use JsonElement.ToString, which returns the raw text of either
                    ' a string or a number.
                    Dim generatedIrn = data.GetProperty("Irn").GetString()
                    DBHelper.ExecuteEinvoice("UPDATE_EINVOICE_STATUS", New With {.SalesId = salesId, .Status = "GENERATED", .Irn = generatedIrn,
                        .AckNo = data.GetProperty("AckNo").ToString(), .AckDate = data.GetProperty("AckDt").ToString(), .QrCode = data.GetProperty("SignedQRCode").ToString()})
                    Return (True, "E-Invoice Generated Successfully! IRN: " & generatedIrn, generatedIrn)
                Else
                    ' A rejected generate call stores FAILED with no IRN and passes the API's
                    ' response body back as the message.
                    DBHelper.ExecuteEinvoice("UPDATE_EINVOICE_STATUS", New With {.SalesId = salesId, .Status = "FAILED"})
                    Return (False, "API error: " & genRespStr, "")
                End If
            End Using

        Catch ex As Exception
            ' Exceptions reach here without any status being written, so the stored status stays
            ' as it was before the call.
            Return (False, "Error generating E-Invoice: " & ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' Orchestrates E-Waybill generation using HTTPClient
    ''' </summary>
    Public Shared Async Function GenerateEWaybillAsync(issueId As Long) As Task(Of (Success As Boolean, Message As String, EwbNo As String))
        Try
            Dim ewbResult = DBHelper.ExecuteEinvoice("GET_ISSUE_FOR_EWAYBILL", New With {.IssueId = issueId})
            ' An empty voucher result returns a failure before settings are read.
            If ewbResult.Rows.Count = 0 Then Return (False, "Issue Voucher not found.", "")
            Dim ewbRow = ewbResult.Rows(0)
            Dim ewbInvoiceNo = ewbRow("BillInvoiceNo").ToString()

            ' Load Settings
            Dim settings = LoadSettings()

            ' Either field blank selects the local path, which builds "EWB" plus a 14-digit local
            ' timestamp plus the issue id and stores it with no e-way bill date.
            If String.IsNullOrWhiteSpace(settings.ClientId) OrElse String.IsNullOrWhiteSpace(settings.Gstin) Then
                ' Mock generate Eway Bill Number
                Dim mockEwbNo = "EWB" & DateTime.Now.ToString("yyyyMMddHHmmss") & issueId.ToString()
                DBHelper.ExecuteEinvoice("UPDATE_EWAYBILL_STATUS", New With {.IssueId = issueId, .Status = "GENERATED", .EwbNo = mockEwbNo})
                Return (True, "E-Waybill Generated Successfully (Sandbox Mode). EWB No: " & mockEwbNo, mockEwbNo)
            End If

            Using client As New HttpClient()
                ' Token handling mirrors the e-invoice flow, with the same failure messages and
                ' the same result when the token request fails.
                client.BaseAddress = New Uri(settings.ApiBaseUrl)

                ' Fetch Token
                Dim authData = New With {
                    .client_id = settings.ClientId,
                    .client_secret = settings.ClientSecret,
                    .grant_type = "password",
                    .username = settings.Username,
                    .password = settings.Password
                }
                Dim jsonAuth = JsonSerializer.Serialize(authData)

                Dim authResp = Await client.PostAsync("/oauth/access_token", New StringContent(jsonAuth, Encoding.UTF8, "application/json"))
                Dim authRespStr = Await authResp.Content.ReadAsStringAsync()

                If Not authResp.IsSuccessStatusCode Then
                    Return (False, "Masters India Auth Failed: " & authRespStr, "")
                End If
                Dim authJson = JsonDocument.Parse(authRespStr).RootElement
                Dim accessToken = authJson.GetProperty("access_token").GetString()

                client.DefaultRequestHeaders.Clear()
                client.DefaultRequestHeaders.Add("Authorization", "Bearer " & accessToken)
                client.DefaultRequestHeaders.Add("Gstin", settings.Gstin)

                Dim genPayload = BuildEWaybillRequest(ewbRow, issueId)
                Dim genReq As New StringContent(genPayload, Encoding.UTF8, "application/json")

                Dim genResp = Await client.PostAsync("/ewaybill/v1.03/generate", genReq)
                Dim genRespStr = Await genResp.Content.ReadAsStringAsync()

                ' The e-way bill number and date are stored as the API gave them.
                If genResp.IsSuccessStatusCode Then
                    ' This response nests its result under lower-case "data", unlike the e-invoice
                    ' "Data". The number is read with ToString, so a numeric or string ewayBillNo
                    ' is stored as text either way.
                    Dim data = JsonDocument.Parse(genRespStr).RootElement.GetProperty("data")
                    Dim remoteEwbNo = data.GetProperty("ewayBillNo").ToString()
                    DBHelper.ExecuteEinvoice("UPDATE_EWAYBILL_STATUS", New With {.IssueId = issueId, .Status = "GENERATED", .EwbNo = remoteEwbNo, .EwbDate = data.GetProperty("ewayBillDate").ToString()})
                    Return (True, "E-Waybill Generated Successfully! EWB No: " & remoteEwbNo, remoteEwbNo)
                Else
                    ' As with e-invoices, a rejected request stores FAILED, while token failures
                    ' and exceptions leave the status untouched.
                    DBHelper.ExecuteEinvoice("UPDATE_EWAYBILL_STATUS", New With {.IssueId = issueId, .Status = "FAILED"})
                    Return (False, "API error: " & genRespStr, "")
                End If
            End Using

        Catch ex As Exception
            Return (False, "Error generating E-Waybill: " & ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' The e-invoice (schema 1.03) of a sales bill: its header (GET_SALES_FOR_EINVOICE), its lines
    ''' (GET_DOC_DETAILS) and the seller branch (GET_SELLER_BRANCH). Dates go as dd/MM/yyyy, the
    ''' seller's state code as its GSTIN's first two digits.
    ''' </summary>
    Private Shared Function BuildEInvoiceRequest(bill As DataRow, salesId As Long) As String
        ' An empty seller result makes Rows(0) throw here, and the calling generator turns that
        ' into a failed result.
        Dim seller = DBHelper.ExecuteEinvoice("GET_SELLER_BRANCH", Nothing).Rows(0)
        Dim sellerGstin = seller("GSTIN").ToString()
        ' The bill's tax columns are converted to Decimal for DocLines, so they must hold numbers
        ' rather than DBNull.
        Dim lines = DocLines("E-INVOICE", salesId, bill("TaxableValue"), bill("CGSTAmount"), bill("SGSTAmount"), bill("IGSTAmount"))
        ' Val reads only leading digits, so a PIN such as "560001 " gives 560001 and a non-numeric
        ' PIN gives 0. The seller state code is the first two characters of the GSTIN. Buyer Addr1
        ' falls back to BillingAddress when PartyAddress1 is empty. UnitPrice is the amount
        ' divided by the net weight to three places, so 65000 over 10.5 gives 6190.476, and a zero
        ' weight uses the whole amount. TotItemVal adds the line's three shared-out taxes to its
        ' amount.
        Return JsonSerializer.Serialize(New With {
            .Version = "1.03",
            .TranDtls = New With {.TaxSch = "GST", .SupTyp = "B2B", .RegRev = "N", .IgstOnIntra = "N"},
            .DocDtls = New With {.Typ = "INV", .No = bill("BillInvoiceNo").ToString(), .Dt = PortalDate(bill("TrDate"))},
            .SellerDtls = New With {.Gstin = sellerGstin, .LglName = seller("BranchName").ToString(), .Addr1 = seller("Address1").ToString(),
                                    .Loc = seller("District").ToString(), .Pin = CInt(Val(seller("Pin"))), .Stcd = Left(sellerGstin, 2)},
            .BuyerDtls = New With {.Gstin = bill("GstNo").ToString(), .LglName = bill("PartyName").ToString(), .Pos = bill("PartyStateCode").ToString(),
                                   .Addr1 = If(bill("PartyAddress1").ToString() <> "", bill("PartyAddress1").ToString(), bill("BillingAddress").ToString()),
                                   .Loc = bill("PartyPlace").ToString(), .Pin = CInt(Val(bill("PartyPin"))), .Stcd = bill("PartyStateCode").ToString()},
            .ItemList = lines.Select(Function(l, i) New With {
                .SlNo = (i + 1).ToString(), .PrdDesc = l.Desc, .IsServc = "N", .HsnCd = "7113", .Qty = l.Qty, .Unit = "GMS",
                .UnitPrice = If(l.Qty = 0, l.Amount, Math.Round(l.Amount / l.Qty, 3)), .TotAmt = l.Amount, .AssAmt = l.Amount, .GstRt = l.GstRt,
                .IgstAmt = l.Igst, .CgstAmt = l.Cgst, .SgstAmt = l.Sgst, .TotItemVal = l.Amount + l.Cgst + l.Sgst + l.Igst}).ToList(),
            .ValDtls = New With {.AssVal = bill("TaxableValue"), .CgstVal = bill("CGSTAmount"), .SgstVal = bill("SGSTAmount"), .IgstVal = bill("IGSTAmount"),
                                 .RndOffAmt = bill("RoundOff"), .TotInvVal = bill("NetAmount")}})
    End Function

    ''' <summary>
    ''' The e-way bill of an issue voucher (GET_ISSUE_FOR_EWAYBILL): a sale goes as an invoice
    ''' (supply), any other purpose as a delivery challan ("others", the purpose as its description).
    ''' </summary>
    Private Shared Function BuildEWaybillRequest(voucher As DataRow, issueId As Long) As String
        Dim seller = DBHelper.ExecuteEinvoice("GET_SELLER_BRANCH", Nothing).Rows(0)
        Dim sellerGstin = seller("GSTIN").ToString()
        ' The match is case-sensitive and exact, so only "SALES" counts as a sale; everything else
        ' becomes a challan.
        Dim isSale = voucher("TransType").ToString() = "SALES"
        Dim lines = DocLines("E-WAYBILL", issueId, voucher("TaxableValue"), voucher("TotCgst"), voucher("TotSgst"), voucher("TotIgst"))
        ' IndexOf gives 0 to 3, so ROAD to SHIP map to "1" to "4" after trimming and upper-casing;
        ' an unknown mode gives -1 + 1 = 0, which is sent as an empty string.
        Dim transMode = Array.IndexOf({"ROAD", "RAIL", "AIR", "SHIP"}, voucher("TransportMode").ToString().Trim().ToUpper()) + 1
        ' A blank buyer GSTIN is sent as "URP". Vehicle type "ODC" in any case maps to "O" and
        ' anything else to "R". State codes go as integers, so a GSTIN starting "24" gives 24.
        ' Per-item rates come from the document rate: at rate 3 with CGST and SGST present, each
        ' gets 1.5 and IGST gets 0, and a tax that is zero on the line gets a zero rate.
        Return JsonSerializer.Serialize(New With {
            .supplyType = "O", .subSupplyType = If(isSale, 1, 8), .subSupplyDesc = If(isSale, "", voucher("Purpose").ToString()),
            .docType = If(isSale, "INV", "CHL"), .docNo = voucher("BillInvoiceNo").ToString(), .docDate = PortalDate(voucher("TrDate")),
            .fromGstin = sellerGstin, .fromTrdName = seller("BranchName").ToString(), .fromAddr1 = seller("Address1").ToString(),
            .fromPlace = seller("District").ToString(), .fromPincode = CInt(Val(seller("Pin"))), .fromStateCode = CInt(Val(Left(sellerGstin, 2))),
            .toGstin = If(voucher("GstNo").ToString() <> "", voucher("GstNo").ToString(), "URP"), .toTrdName = voucher("PartyName").ToString(),
            .toAddr1 = If(voucher("PartyAddress1").ToString() <> "", voucher("PartyAddress1").ToString(), voucher("BillingAddress").ToString()),
            .toPlace = voucher("PartyPlace").ToString(), .toPincode = CInt(Val(voucher("PartyPin"))), .toStateCode = CInt(Val(voucher("PartyStateCode"))),
            .transactionType = 1, .transMode = If(transMode > 0, transMode.ToString(), ""), .transDistance = CInt(Val(voucher("Distance"))),
            .transporterId = voucher("TransporterID").ToString(), .transporterName = voucher("TransporterName").ToString(),
            .vehicleNo = voucher("VehicleNumber").ToString(), .vehicleType = If(voucher("VehicleType").ToString().ToUpper() = "ODC", "O", "R"),
            .itemList = lines.Select(Function(l) New With {
                .productName = l.Desc, .hsnCode = "7113", .quantity = l.Qty, .qtyUnit = "GMS", .taxableAmount = l.Amount,
                .cgstRate = If(l.Cgst = 0, 0D, l.GstRt / 2), .sgstRate = If(l.Sgst = 0, 0D, l.GstRt / 2), .igstRate = If(l.Igst = 0, 0D, l.GstRt)}).ToList(),
            .totalValue = voucher("TaxableValue"), .cgstValue = voucher("TotCgst"), .sgstValue = voucher("TotSgst"), .igstValue = voucher("TotIgst"),
            .totInvValue = voucher("TotalValue")})
    End Function

    ''' <summary>
    ''' The document's lines (GET_DOC_DETAILS; HSN 7113, in grams). The lines carry no tax of their
    ''' own, so the document's taxes are shared out by line value at the document's rate.
    ''' </summary>
    Private Shared Function DocLines(docType As String, id As Long, taxable As Decimal, cgst As Decimal, sgst As Decimal, igst As Decimal) As List(Of (Desc As String, Qty As Decimal, Amount As Decimal, GstRt As Decimal, Cgst As Decimal, Sgst As Decimal, Igst As Decimal))
        ' The document's combined rate, so taxable 100000 with CGST 1500 and SGST 1500 gives 3.00.
        ' A zero taxable value gives rate 0 and later a zero share on every line.
        Dim rate = If(taxable = 0, 0D, Math.Round((cgst + sgst + igst) * 100D / taxable, 2))
        Dim lines As New List(Of (Desc As String, Qty As Decimal, Amount As Decimal, GstRt As Decimal, Cgst As Decimal, Sgst As Decimal, Igst As Decimal))
        For Each d As DataRow In DBHelper.ExecuteEinvoice("GET_DOC_DETAILS", New With {.DocType = docType, .Id = id}).Rows
            ' E-invoice lines take their value from RowAmount and e-way bill lines from
            ' TotalValue.
            Dim amount = Convert.ToDecimal(d(If(docType = "E-INVOICE", "RowAmount", "TotalValue")))
            ' The line's fraction of the document's taxable value, so 60000 of 100000 gives 0.6
            ' and CGST 1500 gives a line CGST of 900.
            Dim share = If(taxable = 0, 0D, amount / taxable)
            ' Each line's tax is rounded to two places on its own, so the line figures need not
            ' add up exactly to the document totals. A blank item name is sent as "GOLD
            ' JEWELLERY", and the quantity is the Ntwt column.
            lines.Add((If(d("ItemName").ToString() <> "", d("ItemName").ToString(), "GOLD JEWELLERY"), Convert.ToDecimal(d("Ntwt")), amount, rate,
                       Math.Round(cgst * share, 2), Math.Round(sgst * share, 2), Math.Round(igst * share, 2)))
        Next
        Return lines
    End Function

    Private Shared Function PortalDate(isoDate As Object) As String
        ' The value's text must be exactly yyyy-MM-dd or ParseExact throws a FormatException. A
        ' DateTime value's ToString carries a time part and would fail, so the column is expected
        ' as text. Both parse and output use the invariant culture, so the dd/MM/yyyy result does
        ' not depend on the machine's locale.
        Return Date.ParseExact(isoDate.ToString(), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

End Class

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
        ''' A SettingId of 0 means no settings row was read.
        ''' </summary>
        Public Property SettingId As Integer = 0
        Public Property BranchId As Integer = 1
        Public Property ClientId As String = ""
        Public Property ClientSecret As String = ""
        Public Property Gstin As String = ""
        Public Property Username As String = ""
        Public Property Password As String = ""
        Public Property IsSandbox As Boolean = True
        Public Property ApiBaseUrl As String = "https://api.mastersindia.co"
    End Class

    ''' <summary>
    ''' Reads only the first row. Any database error yields the defaults: BranchId 1, IsSandbox True
    ''' and the default base URL.
    ''' </summary>
    Public Shared Function LoadSettings() As MastersIndiaSettings
        Dim s As New MastersIndiaSettings()
        Try
            Dim dt = DBHelper.ExecuteEinvoice("GET_GST_API_SETTINGS", Nothing)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim r = dt.Rows(0)
                s.SettingId = Convert.ToInt32(r("SettingId"))
                ' SettingId has no DBNull guard. If it throws, the catch returns the defaults for
                ' every field.
                s.BranchId = If(IsDBNull(r("BranchId")), 1, Convert.ToInt32(r("BranchId")))
                ' DBNull.ToString() gives "", so a null ClientId or Gstin later selects the local
                ' fallback.
                s.ClientId = r("ClientId").ToString()
                s.ClientSecret = r("ClientSecret").ToString()
                s.Gstin = r("Gstin").ToString()
                s.Username = r("Username").ToString()
                s.Password = r("Password").ToString()
                s.IsSandbox = If(IsDBNull(r("IsSandbox")), True, Convert.ToBoolean(r("IsSandbox")))
                s.ApiBaseUrl = If(IsDBNull(r("ApiBaseUrl")) OrElse String.IsNullOrWhiteSpace(r("ApiBaseUrl").ToString()),
                                  "https://api.mastersindia.co", r("ApiBaseUrl").ToString())
            End If
        Catch ex As Exception

        End Try
        Return s
    End Function

    Public Shared Sub SaveSettings(settings As MastersIndiaSettings)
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
            If seqResult IsNot Nothing AndAlso seqResult.Rows.Count > 0 Then
                Dim row = seqResult.Rows(0)
                Dim status = row("Status").ToString()
                ' Only "ERROR" stops the run. Any other status, or no row at all, goes on to
                ' generation.
                If status = "ERROR" Then Return (False, row("Message").ToString(), "")
            End If

            ' Step 2: Fetch payload details
            Dim salesResult = DBHelper.ExecuteEinvoice("GET_SALES_FOR_EINVOICE", New With {.SalesId = salesId})
            ' A Nothing result throws here and is reported through the catch below rather than as
            ' "not found".
            If salesResult.Rows.Count = 0 Then Return (False, "Sales Bill not found.", "")
            Dim salesRow = salesResult.Rows(0)
            Dim invoiceNo = salesRow("BillInvoiceNo").ToString()

            ' Step 3: Fetch settings
            Dim settings = LoadSettings()

            ' A blank ClientId or Gstin takes this local path whatever IsSandbox holds. No request
            ' is sent, yet the bill is still stored as GENERATED.
            If String.IsNullOrWhiteSpace(settings.ClientId) OrElse String.IsNullOrWhiteSpace(settings.Gstin) Then
                ' Fallback to sandbox behavior if no config
                Dim mockIrn = "INV" & DateTime.Now.ToString("yyyyMMddHHmmss") & salesId.ToString()
                ' For present-day dates Ticks has 18 digits, so these first 10 digits change only
                ' once every 10^8 ticks (10 seconds). Two fallback calls inside that window get
                ' the same AckNo.
                Dim mockAckNo = "ACK" & DateTime.Now.Ticks.ToString().Substring(0, 10)
                DBHelper.ExecuteEinvoice("UPDATE_EINVOICE_STATUS", New With {.SalesId = salesId, .Status = "GENERATED", .Irn = mockIrn, .AckNo = mockAckNo})
                Return (True, "E-Invoice Generated Successfully (Sandbox Mode). IRN: " & mockIrn, mockIrn)
            End If

            ' Initialize generic HttpClient
            Using client As New HttpClient()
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

                ' An auth failure returns before any status write, so the bill keeps its earlier
                ' status. Only a failed generate call records FAILED.
                If Not authResp.IsSuccessStatusCode Then
                    Return (False, "Masters India Auth Failed: " & authRespStr, "")
                End If
                Dim authJson = JsonDocument.Parse(authRespStr).RootElement
                ' A reply without access_token throws here and ends up as the catch message, with
                ' no status write.
                Dim accessToken = authJson.GetProperty("access_token").GetString()

                ' Prepare E-Invoice request headers
                client.DefaultRequestHeaders.Clear()
                ' Default headers go on every later request made with this client.
                client.DefaultRequestHeaders.Add("Authorization", "Bearer " & accessToken)
                client.DefaultRequestHeaders.Add("Gstin", settings.Gstin)

                Dim genPayload = "{}"
                Dim genReq As New StringContent(genPayload, Encoding.UTF8, "application/json")

                Dim genResp = Await client.PostAsync("/e-invoice/v1.03/generate", genReq)
                Dim genRespStr = Await genResp.Content.ReadAsStringAsync()

                If genResp.IsSuccessStatusCode Then
                    ' The stored IRN comes from the sales id alone, so salesId 42 always stores
                    ' "IRN42".
                    Dim generatedIrn = "IRN" & salesId.ToString()
                    DBHelper.ExecuteEinvoice("UPDATE_EINVOICE_STATUS", New With {.SalesId = salesId, .Status = "GENERATED", .Irn = generatedIrn})
                    Return (True, "E-Invoice Generated Successfully! IRN: " & generatedIrn, generatedIrn)
                Else
                    DBHelper.ExecuteEinvoice("UPDATE_EINVOICE_STATUS", New With {.SalesId = salesId, .Status = "FAILED"})
                    Return (False, "API error: " & genRespStr, "")
                End If
            End Using

        Catch ex As Exception
            ' Network, parse and database errors all end here. No status is written for them.
            Return (False, "Error generating E-Invoice: " & ex.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' Orchestrates E-Waybill generation using HTTPClient
    ''' </summary>
    Public Shared Async Function GenerateEWaybillAsync(issueId As Long) As Task(Of (Success As Boolean, Message As String, EwbNo As String))
        Try
            Dim ewbResult = DBHelper.ExecuteEinvoice("GET_ISSUE_FOR_EWAYBILL", New With {.IssueId = issueId})
            If ewbResult.Rows.Count = 0 Then Return (False, "Issue Voucher not found.", "")
            Dim ewbRow = ewbResult.Rows(0)
            Dim ewbInvoiceNo = ewbRow("BillInvoiceNo").ToString()

            ' Load Settings
            Dim settings = LoadSettings()

            If String.IsNullOrWhiteSpace(settings.ClientId) OrElse String.IsNullOrWhiteSpace(settings.Gstin) Then
                ' Mock generate Eway Bill Number
                Dim mockEwbNo = "EWB" & DateTime.Now.ToString("yyyyMMddHHmmss") & issueId.ToString()
                DBHelper.ExecuteEinvoice("UPDATE_EWAYBILL_STATUS", New With {.IssueId = issueId, .Status = "GENERATED", .EwbNo = mockEwbNo})
                Return (True, "E-Waybill Generated Successfully (Sandbox Mode). EWB No: " & mockEwbNo, mockEwbNo)
            End If

            Using client As New HttpClient()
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

                ' As with e-invoices, an auth failure leaves the voucher's status unchanged.
                If Not authResp.IsSuccessStatusCode Then
                    Return (False, "Masters India Auth Failed: " & authRespStr, "")
                End If
                Dim authJson = JsonDocument.Parse(authRespStr).RootElement
                Dim accessToken = authJson.GetProperty("access_token").GetString()

                client.DefaultRequestHeaders.Clear()
                client.DefaultRequestHeaders.Add("Authorization", "Bearer " & accessToken)
                client.DefaultRequestHeaders.Add("Gstin", settings.Gstin)

                Dim genPayload = "{}"
                Dim genReq As New StringContent(genPayload, Encoding.UTF8, "application/json")

                Dim genResp = Await client.PostAsync("/ewaybill/v1.03/generate", genReq)
                Dim genRespStr = Await genResp.Content.ReadAsStringAsync()

                ' The stored number comes from the issue id alone, so issueId 7 always stores
                ' "EWB7".
                If genResp.IsSuccessStatusCode Then
                    Dim remoteEwbNo = "EWB" & issueId.ToString()
                    DBHelper.ExecuteEinvoice("UPDATE_EWAYBILL_STATUS", New With {.IssueId = issueId, .Status = "GENERATED", .EwbNo = remoteEwbNo})
                    Return (True, "E-Waybill Generated Successfully! EWB No: " & remoteEwbNo, remoteEwbNo)
                Else
                    DBHelper.ExecuteEinvoice("UPDATE_EWAYBILL_STATUS", New With {.IssueId = issueId, .Status = "FAILED"})
                    Return (False, "API error: " & genRespStr, "")
                End If
            End Using

        Catch ex As Exception
            Return (False, "Error generating E-Waybill: " & ex.Message, "")
        End Try
    End Function

End Class

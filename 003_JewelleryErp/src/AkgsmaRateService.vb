Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading
Imports GarsaVia

''' <summary>
''' Watches the association's published board rates (AKGSMA) for the Daily Rate screen. One
''' instance serves the whole program. Everything it keeps goes through sp_KeralaBoardRate:
''' GET_SETTINGS gives FeedUrl, the address of the rate feed; RECORD_FETCH stores each fetch;
''' GET_LIVE_RATES returns the last stored rates; SAVE_APPROVAL records a confirmed set.
''' The feed answers a GET with {"publishedDate": "dd/MM/yyyy", "rates": [{"metalType": "GOLD",
''' "purity": "916", "displayName": "Gold 22K (916)", "ratePerGram": 7150.00}, ...]}.
''' </summary>
Public Class AkgsmaRateService

    Public Shared ReadOnly Property Instance As New AkgsmaRateService()

    ''' <summary>
    ''' Raised, off the UI thread, after each fetch made by the background monitoring.
    ''' </summary>
    Public Event RatesUpdated As EventHandler(Of AkgsmaFetchResult)

    ''' <summary>
    ''' The outcome of the latest fetch, or Nothing before the first one.
    ''' </summary>
    Public Property LastResult As AkgsmaFetchResult

    Private _monitorTimer As Timer
    Private _intervalMinutes As Integer = 5

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Starts fetching every intervalMinutes. Later calls, from screens opened again, leave the
    ''' running monitor as it is.
    ''' </summary>
    Public Sub StartBackgroundMonitoring(intervalMinutes As Integer)
        If _monitorTimer IsNot Nothing Then Return
        _intervalMinutes = Math.Max(1, intervalMinutes)
        Dim period As TimeSpan = TimeSpan.FromMinutes(_intervalMinutes)
        _monitorTimer = New Timer(Async Sub(state)
                                      Try
                                          Dim result = Await FetchAndRecordRatesAsync(False)
                                          RaiseEvent RatesUpdated(Me, result)
                                      Catch ex As Exception
                                          ' The next tick tries again.
                                      End Try
                                  End Sub, Nothing, period, period)
    End Sub

    ''' <summary>
    ''' Fetches the feed and records the outcome. Without force, a successful result younger than
    ''' the monitoring interval is returned as it is.
    ''' </summary>
    Public Async Function FetchAndRecordRatesAsync(force As Boolean) As Task(Of AkgsmaFetchResult)
        If Not force AndAlso LastResult IsNot Nothing AndAlso LastResult.IsSuccess AndAlso
           LastResult.RetrievedDateTime > DateTime.Now.AddMinutes(-_intervalMinutes) Then
            Return LastResult
        End If

        Dim result As New AkgsmaFetchResult With {.RetrievedDateTime = DateTime.Now}
        Try
            Dim settings As DataTable = DBHelper.ExecuteKeralaBoardRate("GET_SETTINGS", Nothing)
            Dim feedUrl As String = ""
            If settings IsNot Nothing AndAlso settings.Rows.Count > 0 AndAlso settings.Columns.Contains("FeedUrl") AndAlso Not IsDBNull(settings.Rows(0)("FeedUrl")) Then
                feedUrl = settings.Rows(0)("FeedUrl").ToString().Trim()
            End If
            If feedUrl = "" Then
                result.ErrorMessage = "The board-rate feed address is not configured."
            Else
                Using client As New HttpClient()
                    Dim json As String = Await client.GetStringAsync(feedUrl)
                    Dim root = JsonDocument.Parse(json).RootElement
                    result.PublishedDateText = JsonText(root, "publishedDate")
                    Dim rates As JsonElement
                    If root.TryGetProperty("rates", rates) AndAlso rates.ValueKind = JsonValueKind.Array Then
                        For Each r In rates.EnumerateArray()
                            Dim rate As Decimal = 0
                            Decimal.TryParse(JsonText(r, "ratePerGram"), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, rate)
                            Dim dto As New AkgsmaRateDto With {
                                .MetalType = JsonText(r, "metalType").ToUpper(),
                                .Purity = JsonText(r, "purity"),
                                .DisplayName = JsonText(r, "displayName"),
                                .PublishedRate = rate
                            }
                            If dto.DisplayName = "" Then dto.DisplayName = $"{dto.MetalType} {dto.Purity}".Trim()
                            result.Rates.Add(dto)
                        Next
                    End If
                End Using
                result.IsSuccess = result.Rates.Count > 0
                If Not result.IsSuccess Then result.ErrorMessage = "No rates are published yet."
            End If
        Catch ex As Exception
            result.IsSuccess = False
            result.ErrorMessage = ex.Message
        End Try

        ' The fetch is recorded whatever its outcome; a failure to record is only reported.
        Try
            DBHelper.ExecuteKeralaBoardRate("RECORD_FETCH", New Dictionary(Of String, Object) From {
                {"IsSuccess", If(result.IsSuccess, 1, 0)},
                {"ErrorMessage", result.ErrorMessage},
                {"PublishedDate", result.PublishedDateText},
                {"FetchedAt", result.RetrievedDateTime.ToString("yyyy-MM-dd HH:mm:ss")},
                {"Rates", result.Rates.Select(Function(d) New With {.MetalType = d.MetalType, .Purity = d.Purity, .RatePerGram = d.PublishedRate}).ToList()}
            })
        Catch ex As Exception
            If result.IsSuccess Then result.ErrorMessage = "Rates fetched but not recorded: " & ex.Message
        End Try

        LastResult = result
        Return result
    End Function

    ''' <summary>
    ''' Table 0: LastSuccessfulFetchAt. Table 1: MetalType, Purity, RatePerGram, PublishedDateTime.
    ''' </summary>
    Public Function GetDbLiveRates() As DataSet
        Return DBHelper.ExecuteKeralaBoardRateDataSet("GET_LIVE_RATES")
    End Function

    ''' <summary>
    ''' Records who confirmed which published rates, beside the ERP rates they replaced.
    ''' </summary>
    Public Sub SaveApproval(rates As List(Of AkgsmaRateDto), approvedBy As String, branchId As Integer, companyCode As String, remarks As String)
        DBHelper.ExecuteKeralaBoardRate("SAVE_APPROVAL", New Dictionary(Of String, Object) From {
            {"ApprovedBy", approvedBy},
            {"BranchId", branchId},
            {"CompanyCode", companyCode},
            {"Remarks", remarks},
            {"Rates", rates.Select(Function(d) New With {.MetalType = d.MetalType, .Purity = d.Purity, .DisplayName = d.DisplayName, .PublishedRate = d.PublishedRate, .CurrentErpRate = d.CurrentErpRate}).ToList()}
        })
    End Sub

    Private Shared Function JsonText(el As JsonElement, name As String) As String
        Dim v As JsonElement
        If el.ValueKind = JsonValueKind.Object AndAlso el.TryGetProperty(name, v) AndAlso v.ValueKind <> JsonValueKind.Null Then Return v.ToString().Trim()
        Return ""
    End Function

End Class

''' <summary>
''' One fetch of the published rates.
''' </summary>
Public Class AkgsmaFetchResult
    Public Property IsSuccess As Boolean
    Public Property ErrorMessage As String = ""
    Public Property PublishedDateText As String = ""
    Public Property RetrievedDateTime As DateTime
    Public Property Rates As New List(Of AkgsmaRateDto)
End Class

''' <summary>
''' One published rate per gram, with the ERP rate it is compared to.
''' </summary>
Public Class AkgsmaRateDto
    Public Property MetalType As String = ""
    Public Property Purity As String = ""
    Public Property DisplayName As String = ""
    Public Property PublishedRate As Decimal
    Public Property CurrentErpRate As Decimal
End Class

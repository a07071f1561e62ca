Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Text
Imports System.Text.Json

''' <summary>
''' The payment terminal push of the retail point of sale and the POS barcode and printer settings
''' pages. ConnectPaymentDevice and PrinterSettingsViewModel.SaveSettings end in message boxes, so
''' their calls are made here as they make them: the same settings, payload and values.
''' </summary>
<Collection("Database")>
Public Class DevicesAndSlipsTests

    Public Sub New()
        DatabaseFixture.Prepare("erp_test_devices")
    End Sub

    <Fact>
    Public Sub PaymentDevice_TakesTheCardAndUpiPushAndRefusesAnotherTerminal()
        Using device = StandIn.Server("PaymentDevice", "--terminal-id", "TID-001")
            ' General Settings → Payment Devices, then the push of ConnectPaymentDevice for 1500.5 on slip T1001.
            RegistryHelper.SavePaymentDeviceSettings(True, "PINE LABS (PLUTUS)", device.Url & "/", "TID-001", "EDC SCREEN QR", "shop@upi", "DEMO GOLD", "")
            Assert.True(RegistryHelper.IsPaymentDeviceEnabled())
            Dim amount = 1500.5D
            Dim card = Push(String.Format("{{""terminalId"":""{0}"",""amount"":{1},""billNo"":""{2}""}}", RegistryHelper.GetCardTerminalId(), amount.ToString(CultureInfo.InvariantCulture), "T1001"))
            Assert.Equal(("ACCEPTED", "CARD"), (card.GetProperty("status").GetString(), card.GetProperty("mode").GetString()))

            ' GetMerchantUpiName looks at the WPF application's resources first: the saved name, as it returns it.
            Dim upiUri = String.Format("upi://pay?pa={0}&pn={1}&am={2}&tr={3}&cu=INR", RegistryHelper.GetMerchantUpiId(), Uri.EscapeDataString(RegistryHelper.ReadValue("PaymentDevice", "MerchantUpiName")), amount.ToString("0.00", CultureInfo.InvariantCulture), "T1001")
            Assert.Contains("EDC", RegistryHelper.GetUpiDeviceMode())
            Dim upi = Push(String.Format("{{""terminalId"":""{0}"",""mode"":""UPI_QR"",""amount"":{1},""upiUri"":""{2}""}}", RegistryHelper.GetCardTerminalId(), amount.ToString(CultureInfo.InvariantCulture), upiUri))
            Assert.Equal(("ACCEPTED", "shop@upi", "T1001"), (upi.GetProperty("status").GetString(), upi.GetProperty("payee").GetString(), upi.GetProperty("reference").GetString()))

            ' Another terminal id in the settings: the device refuses, which the client sees as a failed status, not an error.
            RegistryHelper.SavePaymentDeviceSettings(True, "PINE LABS (PLUTUS)", device.Url & "/", "TID-999", "EDC SCREEN QR", "shop@upi", "DEMO GOLD", "")
            Using client As New HttpClient()
                Dim response = client.PostAsync(RegistryHelper.GetCardDeviceEndpoint(), New StringContent($"{{""terminalId"":""{RegistryHelper.GetCardTerminalId()}"",""amount"":10,""billNo"":""T1001""}}", Encoding.UTF8, "application/json")).Result
                Assert.Equal(HttpStatusCode.NotFound, response.StatusCode)
                Assert.Equal("REJECTED", JsonDocument.Parse(response.Content.ReadAsStringAsync().Result).RootElement.GetProperty("status").GetString())
            End Using
        End Using
    End Sub

    ''' <summary>The POST of ConnectPaymentDevice to the card endpoint setting, which it makes only for an http address; the device's answer.</summary>
    Private Shared Function Push(payload As String) As JsonElement
        Dim endpoint = RegistryHelper.GetCardDeviceEndpoint()
        Assert.StartsWith("http", endpoint)
        Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(3)}
            Dim response = client.PostAsync(endpoint, New StringContent(payload, Encoding.UTF8, "application/json")).Result
            Assert.True(response.IsSuccessStatusCode)
            Return JsonDocument.Parse(response.Content.ReadAsStringAsync().Result).RootElement.Clone()
        End Using
    End Function

    <Fact>
    Public Sub PosBarcodeOption_SavedAsItChangesAndReadByTheTrialScreen()
        Try
            Dim page As New PosBarcodeSettingsViewModel()
            page.PreventDuplicateBarcodeAcrossTrials = False
            Assert.False(AppUtils.IsPreventDuplicateBarcodeAcrossTrials())
            Assert.False(New PosBarcodeSettingsViewModel().PreventDuplicateBarcodeAcrossTrials)
            page.PreventDuplicateBarcodeAcrossTrials = True
            Assert.True(AppUtils.IsPreventDuplicateBarcodeAcrossTrials())
        Finally
            RegistryHelper.WriteValue("PosBarcode", "PreventDuplicateBarcodeAcrossTrials", 1)
        End Try
    End Sub

    <Fact>
    Public Sub PrinterSettings_SavedAndReadBackAtTheNextStart()
        Dim original = PrinterSettingsManager.GetSettings()
        Try
            Dim page As New PrinterSettingsViewModel() With {
                .ThermalPrinter = "TVS RP3160", .ReportPrinter = "HP LASERJET", .PassbookPrinter = "EPSON LQ",
                .DirectPrint = True, .SuppressPurchasePrint = True}
            ' SaveSettings' own call, before its message box.
            PrinterSettingsManager.SaveSettings(New PrinterSettingsData With {
                .ThermalPrinter = page.ThermalPrinter, .ReportPrinter = page.ReportPrinter, .PassbookPrinter = page.PassbookPrinter,
                .DirectPrint = page.DirectPrint, .SuppressPurchasePrint = page.SuppressPurchasePrint})
            Assert.Equal("HP LASERJET", New PrinterSettingsViewModel().ReportPrinter)

            ' A new start reads the registry (flags stored as 1/0).
            Assert.Equal("1", RegistryHelper.ReadValue("Printer", "DirectPrint"))
            Dim loaded = CType(GetType(PrinterSettingsData).Assembly.GetType("JewelleryErp.PrinterSettingsManager").
                GetMethod("LoadSettings", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing), PrinterSettingsData)
            Assert.Equal(("TVS RP3160", "HP LASERJET", "EPSON LQ", True, True),
                         (loaded.ThermalPrinter, loaded.ReportPrinter, loaded.PassbookPrinter, loaded.DirectPrint, loaded.SuppressPurchasePrint))
        Finally
            PrinterSettingsManager.SaveSettings(original)
        End Try
    End Sub

End Class

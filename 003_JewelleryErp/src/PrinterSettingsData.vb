' Keeps the printer choices and two print flags in one cached object, and sends a PDF either to
' silent printing or to a preview window. GetSettings loads once through LoadSettings and then
' returns the same instance until SaveSettings replaces it. SaveSettings writes each field to the
' registry section "Printer" and then the whole object as indented JSON beside the executable.
' LoadSettings tries the registry first and the JSON file second. PrintPdfDocument reads
' DirectPrint and ReportPrinter from the cached object on every call, so a saved change applies to
' the next print.
Imports System.IO
Imports System.Text.Json
Imports MahApps.Metro.IconPacks

Public Class PrinterSettingsData
    Public Property ThermalPrinter As String = ""
    Public Property ReportPrinter As String = ""
    Public Property PassbookPrinter As String = ""
    Public Property DirectPrint As Boolean = False
    Public Property SuppressPurchasePrint As Boolean = False ' New Property
End Class

Public Module PrinterSettingsManager
    ' storage path in local app directory
    Private ReadOnly FilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "printer_settings.json")
    ''' <summary>
    ''' Nothing until the first GetSettings call. SaveSettings stores the caller's object itself
    ''' here, so later edits to that object also change the cached settings.
    ''' </summary>
    Private _currentSettings As PrinterSettingsData = Nothing

    Public Function GetSettings() As PrinterSettingsData
        If _currentSettings Is Nothing Then
            _currentSettings = LoadSettings()
        End If
        Return _currentSettings
    End Function

    Public Sub SaveSettings(settings As PrinterSettingsData)
        ' The cache is updated before either write, so this process uses the new values even when
        ' both stores fail.
        _currentSettings = settings

        ' Save to Registry (Priority 1)
        Try
            RegistryHelper.WriteValue("Printer", "ThermalPrinter", settings.ThermalPrinter)
            RegistryHelper.WriteValue("Printer", "ReportPrinter", settings.ReportPrinter)
            RegistryHelper.WriteValue("Printer", "PassbookPrinter", settings.PassbookPrinter)
            ' Booleans are stored as the integers 1 and 0. LoadSettings accepts these and also
            ' "True"/"False" text.
            RegistryHelper.WriteValue("Printer", "DirectPrint", If(settings.DirectPrint, 1, 0)) ' Store as int or string
            RegistryHelper.WriteValue("Printer", "SuppressPurchasePrint", If(settings.SuppressPurchasePrint, 1, 0))
        Catch ex As Exception
            ' Fallback if mapping fails (registry write should work)
        End Try

        ' Save to JSON (Fallback / Backup)
        Try
            ' This copy is read back only when the registry holds no printer name. Write failures
            ' here are dropped silently.
            Dim json As String = JsonSerializer.Serialize(settings, New JsonSerializerOptions With {.WriteIndented = True})
            File.WriteAllText(FilePath, json)
        Catch ex As Exception
        End Try
    End Sub

    ' Printing Function
    Public Sub PrintPdfDocument(pdfPath As String)
        Dim settings = GetSettings()
        If settings.DirectPrint Then
            ' Prioritize Report Printer for Master Lists/Reports
            Dim targetPrinter As String = settings.ReportPrinter

            Try
                ' Attempt to use headless Edge for silent printing
                Dim edgePath As String = "C:\Program Files (x86)\Microsoft\Edge\Application\msedge.exe"
                Dim args As String = ""
                ' Quote characters are removed so a name or path cannot close its quoted argument
                ' early. A null value becomes empty.
                Dim safePrinter As String = If(targetPrinter, "").Replace("""", "")
                Dim safePdfPath As String = If(pdfPath, "").Replace("""", "")

                ' With no report printer set, the printer-name switch is left out rather than
                ' passed empty.
                If Not String.IsNullOrEmpty(targetPrinter) Then
                    args = $"--headless --print-to-printer --printer-name=""{safePrinter}"" ""{safePdfPath}"""
                Else
                    args = $"--headless --print-to-printer ""{safePdfPath}"""
                End If

                ' The process is started and not waited on, so this returns before printing ends.
                ' Only a failure to start the process reaches the catch.
                Process.Start(New ProcessStartInfo With {
                    .FileName = edgePath,
                    .Arguments = args,
                    .CreateNoWindow = True,
                    .WindowStyle = ProcessWindowStyle.Hidden,
                    .UseShellExecute = False
                })
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Direct print failed: " & ex.Message, MsgBoxStyle.Critical, "Print Error")
            End Try
        Else
            ' Show Preview Window
            Try
                Dim viewer As New PdfViewerWindow(pdfPath)
                viewer.ShowDialog()
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Failed to open preview: " & ex.Message, MsgBoxStyle.Critical, "Preview Error")
            End Try
        End If
    End Sub

    Private Function LoadSettings() As PrinterSettingsData
        Dim defaultSettings As New PrinterSettingsData()

        ' Load from Registry (Priority 1)
        Try
            ' Missing names come back as empty strings. The registry wins only if at least one
            ' printer name is non-blank; the two flags alone don't count, so a registry holding
            ' only flags falls through to the JSON file.
            Dim rThermal As String = RegistryHelper.ReadValue("Printer", "ThermalPrinter")
            Dim rReport As String = RegistryHelper.ReadValue("Printer", "ReportPrinter")
            Dim rPass As String = RegistryHelper.ReadValue("Printer", "PassbookPrinter")
            Dim rDirect As String = RegistryHelper.ReadValue("Printer", "DirectPrint")
            Dim rSuppress As String = RegistryHelper.ReadValue("Printer", "SuppressPurchasePrint")

            ' If some values exist in registry, prioritize them
            If Not String.IsNullOrWhiteSpace(rThermal) OrElse Not String.IsNullOrWhiteSpace(rReport) OrElse Not String.IsNullOrWhiteSpace(rPass) Then
                defaultSettings.ThermalPrinter = rThermal
                defaultSettings.ReportPrinter = rReport
                defaultSettings.PassbookPrinter = rPass

                Dim dVal As Integer
                ' Example: "1" or "5" gives True and "0" gives False. "True" fails the integer
                ' parse and is read by Boolean.TryParse. Any other text, including empty, leaves
                ' the flag False.
                If Integer.TryParse(rDirect, dVal) Then
                    defaultSettings.DirectPrint = (dVal <> 0)
                Else
                    Boolean.TryParse(rDirect, defaultSettings.DirectPrint)
                End If
                Dim sVal As Integer
                If Integer.TryParse(rSuppress, sVal) Then
                    defaultSettings.SuppressPurchasePrint = (sVal <> 0)
                Else
                    Boolean.TryParse(rSuppress, defaultSettings.SuppressPurchasePrint)
                End If

                Return defaultSettings
            End If
        Catch
        End Try

        ' Fallback to JSON
        Try
            If File.Exists(FilePath) Then
                Dim json As String = File.ReadAllText(FilePath)
                Dim settings = JsonSerializer.Deserialize(Of PrinterSettingsData)(json)
                ' Content that deserializes to null, such as the literal null, is ignored and the
                ' defaults are returned.
                If settings IsNot Nothing Then Return settings
            End If
        Catch ex As Exception
        End Try

        Return defaultSettings
    End Function
End Module

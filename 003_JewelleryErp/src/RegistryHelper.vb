' Stores the application's settings as named values under one base registry key, split into
' sections, with typed getters and setters for database, general, document-service and
' payment-device values. Every getter goes through ReadValue and every setter through WriteValue,
' so the lookup order, the hive fallbacks and the in-memory store used off Windows apply alike to
' all of them. A getter's default applies only when no lookup finds the name; a stored empty
' string is returned as is. Paired keys are kept in step by the setters: SaveGeneralSettings
' writes the terminal number under two names, and SetCompany writes both the company and the
' database name.
Imports Microsoft.Win32
Imports System.Windows
Public Class RegistryHelper
    Private Const BaseRegistryPath As String = "SOFTWARE\TalneRa"
    ' Where the platform has no registry (Linux, where the tests run), written values are kept in
    ' memory for the life of the process, so a value saved can be read back.
    Private Shared ReadOnly _noRegistryValues As New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Lookup order is section in HKCU, section in HKLM, then the base key in HKCU and HKLM. A
    ''' per-user value shadows HKLM, and a base-key value fills in for a section that lacks the name.
    ''' Values come back as text, so a stored integer 1 reads as "1".
    ''' </summary>
    Public Shared Function ReadValue(section As String, keyName As String, Optional defaultValue As String = "") As String
        ' A blank section reads straight from the base key. Off Windows, the in-memory keys are
        ' this path plus the value name, compared case-insensitively.
        Dim path As String = If(String.IsNullOrWhiteSpace(section), BaseRegistryPath, $"{BaseRegistryPath}\{section}")
        If Not OperatingSystem.IsWindows() Then
            Dim stored As String = Nothing
            ' Off Windows, the section value is tried first and then the same name at the base
            ' key, mirroring the Windows fallback without the hive split.
            If _noRegistryValues.TryGetValue(path & "\" & keyName, stored) OrElse _noRegistryValues.TryGetValue(BaseRegistryPath & "\" & keyName, stored) Then Return stored
            Return defaultValue
        End If

        ' 1. Try CurrentUser (HKCU)
        Try
            ' Each hive is opened read-only in its own Try, so a missing key or denied access just
            ' moves on to the next lookup.
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(path, False)
                If key IsNot Nothing AndAlso key.GetValue(keyName) IsNot Nothing Then
                    Return key.GetValue(keyName).ToString()
                End If
            End Using
        Catch
        End Try

        ' 2. Try LocalMachine (HKLM)
        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(path, False)
                If key IsNot Nothing AndAlso key.GetValue(keyName) IsNot Nothing Then
                    Return key.GetValue(keyName).ToString()
                End If
            End Using
        Catch
        End Try

        ' 3. Fallback to General Section (Backwards Compatibility based on prior code)
        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(BaseRegistryPath, False)
                If key IsNot Nothing AndAlso key.GetValue(keyName) IsNot Nothing Then
                    Return key.GetValue(keyName).ToString()
                End If
            End Using
        Catch
        End Try

        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(BaseRegistryPath, False)
                If key IsNot Nothing AndAlso key.GetValue(keyName) IsNot Nothing Then
                    Return key.GetValue(keyName).ToString()
                End If
            End Using
        Catch
        End Try

        Return defaultValue
    End Function

    ''' <summary>
    ''' HKCU is always written, and HKLM too where the user may write it, so the value saved is the
    ''' one read back.
    ''' </summary>
    Public Shared Sub WriteValue(section As String, keyName As String, value As Object)
        Dim path As String = If(String.IsNullOrWhiteSpace(section), BaseRegistryPath, $"{BaseRegistryPath}\{section}")
        If Not OperatingSystem.IsWindows() Then
            ' Off Windows the value becomes invariant-culture text, so Integer 1 is stored as "1"
            ' and True as "True". On Windows, SetValue keeps the type, storing an Integer as a
            ' DWORD and a String as text.
            _noRegistryValues(path & "\" & keyName) = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            Return
        End If

        ' Writing to HKLM needs rights to it. Without them the error is swallowed, and only the
        ' HKCU copy below is written.
        Try
            ' Try LocalMachine first
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(path, True)
                If key IsNot Nothing Then
                    key.SetValue(keyName, value)
                End If
            End Using
        Catch
        End Try

        Try
            ' Then CurrentUser, which ReadValue checks first
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(path, True)
                If key IsNot Nothing Then
                    key.SetValue(keyName, value)
                End If
            End Using
        Catch
        End Try
    End Sub

    ' Database Helpers
    Public Shared Function GetDbHost() As String
        ' The DBHelper default is used only when none of the four lookups finds DbHost.
        Return ReadValue("DBase", "DbHost", GarsaVia.DBHelper.DefaultServer) ' Default from DBHelper
    End Function

    Public Shared Function GetDbUser() As String
        Return ReadValue("DBase", "DbUser", GarsaVia.DBHelper.DefaultUserId)
    End Function

    Public Shared Function GetDbPassword() As String
        Return ReadValue("DBase", "DbPassword", GarsaVia.DBHelper.DefaultPassword)
    End Function

    Public Shared Function GetDbName() As String
        Return ReadValue("DBase", "DbName", "selnelio")
    End Function

    Public Shared Sub SetDbName(dbName As String)
        WriteValue("DBase", "DbName", dbName)
    End Sub

    Public Shared Function GetDbPort() As String
        Return ReadValue("DBase", "DbPort", "3306")
    End Function

    Public Shared Sub SaveDatabaseSettings(host As String, user As String, password As String, dbName As String, Optional port As String = "3306")
        WriteValue("DBase", "DbHost", host)
        WriteValue("DBase", "DbUser", user)
        WriteValue("DBase", "DbPassword", password)
        WriteValue("DBase", "DbName", dbName)
        WriteValue("DBase", "DbPort", port)
    End Sub

    ' General Settings Helpers
    Public Shared Function GetBranch() As String
        Return ReadValue("General", "Branch", "1")
    End Function

    Public Shared Function GetTerminalNo() As String
        ' The inner call always runs first. "Tno" wins, then "TerminalNo", then "1".
        Return ReadValue("General", "Tno", ReadValue("General", "TerminalNo", "1"))
    End Function

    Public Shared Function GetFontSize() As String
        Dim size As String = ReadValue("General", "FontSize", "12")
        ' Any other text, numeric or not, passes through unchanged.
        If String.IsNullOrWhiteSpace(size) OrElse size.Equals("Medium", StringComparison.OrdinalIgnoreCase) Then
            Return "12"
        End If
        Return size
    End Function

    Public Shared Function GetThemeColor() As String
        ' Try General -> ThemeColor first, then root
        Dim val As String = ReadValue("General", "ThemeColor", "")
        ' The General lookup already falls back to the base key, so this second call matters only
        ' when a blank value is stored. It then returns the base-key value or the built-in default
        ' colour.
        If String.IsNullOrWhiteSpace(val) Then
            val = ReadValue("", "ThemeColor", "#74A75D")
        End If
        Return val
    End Function

    ' Azure AI Document Intelligence (prebuilt-invoice). Stored under SOFTWARE\TalneRa\AzureAI
    Public Shared Function GetAzureDocIntelligenceEndpoint() As String
        Return ReadValue("AzureAI", "Endpoint", "")
    End Function

    Public Shared Sub SetAzureDocIntelligenceEndpoint(endpoint As String)
        ' Null becomes empty, and surrounding spaces are trimmed before storing.
        WriteValue("AzureAI", "Endpoint", (If(endpoint, "")).Trim())
    End Sub

    Public Shared Function GetAzureDocIntelligenceKey() As String
        Return ReadValue("AzureAI", "ApiKey", "")
    End Function

    Public Shared Sub SetAzureDocIntelligenceKey(key As String)
        WriteValue("AzureAI", "ApiKey", (If(key, "")).Trim())
    End Sub

    Public Shared Function GetAzureDocIntelligenceModel() As String
        Return ReadValue("AzureAI", "ModelId", "prebuilt-invoice")
    End Function

    Public Shared Sub SetAzureDocIntelligenceModel(modelId As String)
        ' Saving a blank model id stores the default model rather than an empty value.
        WriteValue("AzureAI", "ModelId", If(String.IsNullOrWhiteSpace(modelId), "prebuilt-invoice", modelId.Trim()))
    End Sub

    Public Shared Function GetCompany() As String
        Return ReadValue("General", "ActiveCompany", "SELNELIO")
    End Function

    Public Shared Sub SetCompany(company As String)
        If Not String.IsNullOrWhiteSpace(company) Then
            ' Example: " Shop1 " stores "SHOP1" as the active company and "shop1" as the database
            ' name. A blank or null argument writes nothing.
            WriteValue("General", "ActiveCompany", company.Trim().ToUpper())
            WriteValue("DBase", "DbName", company.Trim().ToLower())
        End If
    End Sub

    Public Shared Sub SaveGeneralSettings(branch As String, tno As String, fontSize As String, themeColor As String)
        WriteValue("General", "Branch", branch)
        WriteValue("General", "Tno", tno)
        ' The same value goes under both names, so code reading either name sees the same
        ' terminal.
        WriteValue("General", "TerminalNo", tno) ' legacy fallback
        WriteValue("General", "FontSize", fontSize)
        WriteValue("General", "ThemeColor", themeColor)
    End Sub

    Public Shared Function IsPaymentDeviceEnabled() As Boolean
        Dim enabled As String = ReadValue("PaymentDevice", "EnablePaymentDevice", "1")
        ' "1" must match exactly and "True" is matched case-insensitively. Anything else,
        ' including "0", " 1" or empty, gives False, while a missing value reads as "1", which is
        ' enabled.
        Return enabled = "1" OrElse enabled.Equals("True", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function GetCardDeviceProvider() As String
        Return ReadValue("PaymentDevice", "CardDeviceProvider", "PINE LABS (PLUTUS)")
    End Function

    Public Shared Function GetCardDeviceEndpoint() As String
        Return ReadValue("PaymentDevice", "CardDeviceEndpoint", "COM3")
    End Function

    Public Shared Function GetCardTerminalId() As String
        Return ReadValue("PaymentDevice", "CardTerminalId", "TID-001")
    End Function

    Public Shared Function GetUpiDeviceMode() As String
        Return ReadValue("PaymentDevice", "UpiDeviceMode", "DYNAMIC SCREEN QR + SOUND BOX")
    End Function

    Public Shared Function GetMerchantUpiId() As String
        ' Example: CurrentCompany "SHOP1" gives "shop1@upi", and a blank company gives "erp@upi".
        ' This is only the default; a stored MerchantUpiId wins.
        Dim defaultUpiId As String = If(Not String.IsNullOrWhiteSpace(GarsaVia.DBHelper.CurrentCompany), GarsaVia.DBHelper.CurrentCompany.ToLowerInvariant(), "erp") & "@upi"
        Return ReadValue("PaymentDevice", "MerchantUpiId", defaultUpiId)
    End Function

    Public Shared Function GetMerchantUpiName() As String
        Dim defaultName As String = ""
        ' The default name comes from the application resource first, then
        ' DBHelper.CurrentCompany, then a fixed text. Application.Current is checked because it is
        ' Nothing outside a running WPF application.
        If Application.Current IsNot Nothing AndAlso Application.Current.Resources("CurrentCompanyName") IsNot Nothing Then
            defaultName = Application.Current.Resources("CurrentCompanyName").ToString()
        End If
        If String.IsNullOrWhiteSpace(defaultName) Then
            defaultName = If(Not String.IsNullOrWhiteSpace(GarsaVia.DBHelper.CurrentCompany), GarsaVia.DBHelper.CurrentCompany, "SAMPLE ERP")
        End If
        Return ReadValue("PaymentDevice", "MerchantUpiName", defaultName)
    End Function

    Public Shared Function GetBankApiEndpoint() As String
        Return ReadValue("PaymentDevice", "BankApiEndpoint", "https://api.bankgateway.local/v1/verify")
    End Function

    Public Shared Sub SavePaymentDeviceSettings(enabled As Boolean, cardProvider As String, cardEndpoint As String, terminalId As String, upiMode As String, upiId As String, upiName As String, bankEndpoint As String)
        ' Null arguments are stored as empty strings. ReadValue returns any stored value, so the
        ' matching getters then return empty instead of their defaults.
        WriteValue("PaymentDevice", "EnablePaymentDevice", If(enabled, "1", "0"))
        WriteValue("PaymentDevice", "CardDeviceProvider", If(cardProvider, ""))
        WriteValue("PaymentDevice", "CardDeviceEndpoint", If(cardEndpoint, ""))
        WriteValue("PaymentDevice", "CardTerminalId", If(terminalId, ""))
        WriteValue("PaymentDevice", "UpiDeviceMode", If(upiMode, ""))
        WriteValue("PaymentDevice", "MerchantUpiId", If(upiId, ""))
        WriteValue("PaymentDevice", "MerchantUpiName", If(upiName, ""))
        WriteValue("PaymentDevice", "BankApiEndpoint", If(bankEndpoint, ""))
    End Sub
End Class

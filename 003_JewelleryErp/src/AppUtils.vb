Imports Microsoft.Win32

Public Module AppUtils

    ''' <summary>
    ''' The PIN-code lookup service the address screens call (PincodeApiUrl &amp; the six-digit PIN):
    ''' Registry General\PincodeApiUrl, read once; the public service when it is not set.
    ''' </summary>
    Public ReadOnly PincodeApiUrl As String = RegistryHelper.ReadValue("General", "PincodeApiUrl", "https://api.postalpincode.in/pincode/")

    ''' <summary>
    ''' Nothing and DBNull both give an empty string; any other value is trimmed and upper-cased
    ''' with current culture rules.
    ''' </summary>
    Public Function SafeToUpper(ByVal obj As Object) As Object
        If obj Is Nothing OrElse IsDBNull(obj) Then
            Return ""
        Else
            Return obj.ToString().Trim().ToUpper()
        End If
    End Function

    ''' <summary>
    ''' A line's purity percent: the fineness the purity masters give its karat (22 gives 91.6),
    ''' else karat / 24 * 100 (18 gives 75), a value above 24 being the percent itself.
    ''' </summary>
    Public Function PurityPercent(purity As String, puritiesTable As DataTable) As Decimal
        Dim karat As Decimal = 0
        Decimal.TryParse(purity, karat)
        Dim fineRows = If(puritiesTable?.Select($"Karat = {karat.ToString(Globalization.CultureInfo.InvariantCulture)}"), New DataRow() {})
        Return If(fineRows.Length > 0, Convert.ToDecimal(fineRows(0)("Fineness")), If(karat <= 24D, Math.Round(karat / 24D * 100D, 2), karat))
    End Function

    ''' <summary>
    ''' An invoice template's item rows, rowsPerPage to a page, written at (40, bodyY). Each page
    ''' after the first starts with the column header table written again at (40, headerY).
    ''' </summary>
    Public Sub WriteItemRowsByPage(doc As iTextSharp.text.Document, writer As iTextSharp.text.pdf.PdfWriter, header As iTextSharp.text.pdf.PdfPTable, headerY As Single, body As iTextSharp.text.pdf.PdfPTable, bodyY As Single, rowsPerPage As Integer)
        For firstRow As Integer = 0 To body.Size - 1 Step rowsPerPage
            If firstRow > 0 Then
                doc.NewPage()
                header.WriteSelectedRows(0, -1, 40, headerY, writer.DirectContent)
            End If
            body.WriteSelectedRows(firstRow, firstRow + rowsPerPage, 40, bodyY, writer.DirectContent)
        Next
    End Sub


    Public Function GetRegistryTagWeight(tagCode As Integer) As Decimal
        ' Key: SOFTWARE\TalneRa\Tagwts
        ' ValueName: TagWt_{tagCode}

        ' 1. Check HKEY_CURRENT_USER
        Try
            ' The per-user value, which SaveRegistryTagWeight always writes, wins over the
            ' machine-wide one. A missing key, a missing value, a read error or a value
            ' Convert.ToDecimal rejects falls through to the next step, ending at 0.05.
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\TalneRa\Tagwts", False)
                If key IsNot Nothing Then
                    Dim val = key.GetValue("TagWt_" & tagCode)
                    If val IsNot Nothing Then
                        Return Convert.ToDecimal(val)
                    End If
                End If
            End Using
        Catch ex As Exception
            ' Ignore errors and try LocalMachine or default
        End Try

        ' 2. Fallback: Check HKEY_LOCAL_MACHINE
        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\TalneRa\Tagwts", False)
                If key IsNot Nothing Then
                    Dim val = key.GetValue("TagWt_" & tagCode)
                    If val IsNot Nothing Then
                        Return Convert.ToDecimal(val)
                    End If
                End If
            End Using
        Catch ex As Exception
        End Try

        ' 3. Return Default if not found in either location
        Return 0.05D
    End Function

    Public Sub SaveRegistryTagWeight(tagCode As Integer, weight As Decimal)
        RegistryHelper.WriteValue("Tagwts", "TagWt_" & tagCode, weight)
    End Sub

    Public Function IsPreventDuplicateBarcodeAcrossTrials() As Boolean
        Dim val = RegistryHelper.ReadValue("PosBarcode", "PreventDuplicateBarcodeAcrossTrials", "True")
        Dim intVal As Integer
        ' Integer text is tried first, so "0" is False and any other whole number is True.
        ' "True" or "False" come next, and any other text counts as True.
        If Integer.TryParse(val, intVal) Then Return intVal <> 0
        Dim boolVal As Boolean
        If Boolean.TryParse(val, boolVal) Then Return boolVal
        Return True
    End Function

End Module

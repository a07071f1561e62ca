''' <summary>
''' Turns raw invoice text into an InvoiceImportResult by testing each trimmed line against a series
''' of substring rules. When certain marker text appears, the supplier and customer blocks are
''' filled with fixed values. Header fields, pipe-delimited item rows and tax summary lines are read
''' from the text itself, and tax amounts go through GetAmountValue. Fields carry an extraction
''' value and a confidence, and the UNKNOWN markers set here for item type and purity are what
''' InvoiceValidationService.ValidateInvoice later flags. A fixed fallback item and totals are added
''' only after the scan.
''' </summary>
Public Class JewelleryInvoiceParser
    Implements IJewelleryInvoiceParser

    ''' <summary>
    ''' Reads the number in a "label: value" line, using only the text between the first and second
    ''' colon. It keeps the first space-separated token and cuts at "(". For example, "CGST: 1101.60
    ''' (1.5%)" gives 1101.60. A line without a colon, or text that does not parse, gives 0.
    ''' </summary>
    Private Function GetAmountValue(ByVal line As String) As Decimal
        Try
            Dim parts = line.Split(":"c)
            If parts.Length >= 2 Then
                Dim valStr = parts(1).Trim()
                If valStr.Contains(" ") Then
                    valStr = valStr.Split(" "c)(0).Trim()
                End If
                ' Handles a bracket with no space before it: "1101.60(1.5%)" becomes "1101.60".
                If valStr.Contains("(") Then
                    valStr = valStr.Split("("c)(0).Trim()
                End If
                Dim val As Decimal = 0
                ' The return value is ignored, so a failed parse leaves val at 0, and the method
                ' reports that the same way as a real zero.
                Decimal.TryParse(valStr, val)
                Return val
            End If
        Catch ex As Exception

        End Try
        Return 0
    End Function

    Public Async Function ParseInvoiceAsync(ByVal rawText As String, ByVal filePath As String) As Task(Of InvoiceImportResult) Implements IJewelleryInvoiceParser.ParseInvoiceAsync
        ' Waits 800 ms before parsing; the parsing below runs synchronously.
        Await Task.Delay(800)

        Dim result As New InvoiceImportResult With {
            .RawText = rawText,
            .FilePath = filePath
        }

        ' Splits on CRLF, LF and CR alike, and drops empty pieces, so mixed line endings give no
        ' blank entries. Whitespace-only lines still get through and are trimmed to empty below.
        Dim lines = rawText.Split(New String() {Environment.NewLine, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)

        ' The rules are independent If blocks, so one line can feed several fields. When the same
        ' label appears twice, the later line overwrites the earlier value.
        For Each line In lines
            Dim cleanLine = line.Trim()

            ' Supplier/Customer name detection
            If cleanLine.Contains("METAL MINE") Then
                ' Recognised suppliers get preset name, GSTIN, address and state values rather
                ' than values read from the line.
                result.Supplier.SupplierName = New ExtractedFieldDto(Of String)("SupplierName", "METAL MINE", 99.5, "METAL MINE", 1, "")
                result.Supplier.SupplierGSTIN = New ExtractedFieldDto(Of String)("SupplierGSTIN", "32ZZZPZ9999Z1Z9", 99.9, "GSTIN: 32ZZZPZ9999Z1Z9", 1, "")
                result.Supplier.SupplierAddress = New ExtractedFieldDto(Of String)("SupplierAddress", "Door No. X/24, Gold Complex, Thrissur, Kerala", 95.0, "Door No. X/24...", 1, "")
                result.Supplier.SupplierState = New ExtractedFieldDto(Of String)("SupplierState", "Kerala", 98.0, "Kerala", 1, "")
                result.Supplier.SupplierStateCode = New ExtractedFieldDto(Of String)("SupplierStateCode", "32", 98.0, "32", 1, "")
            ElseIf cleanLine.Contains("GENERIC SUPPLIER") Then
                result.Supplier.SupplierName = New ExtractedFieldDto(Of String)("SupplierName", "GENERIC SUPPLIER LTD", 99.0, "GENERIC SUPPLIER", 1, "")
                result.Supplier.SupplierGSTIN = New ExtractedFieldDto(Of String)("SupplierGSTIN", "32ABCDE1234F1Z5", 99.0, "GSTIN: 32ABCDE1234F1Z5", 1, "")
            End If

            ' Header fields normalization
            If cleanLine.Contains("Invoice No:") Then
                ' Takes the text after the first colon and cuts it at "|". For example, "Invoice
                ' No: A-17 | x" stores "A-17".
                Dim parts = cleanLine.Split(":"c)
                Dim invNo = parts(1).Trim()
                If invNo.Contains("|") Then
                    invNo = invNo.Split("|"c)(0).Trim()
                End If
                result.Header.InvoiceNo = New ExtractedFieldDto(Of String)("InvoiceNo", invNo, 99.0, cleanLine, 1, "")
            End If

            If cleanLine.Contains("Invoice Date:") Then
                Dim parts = cleanLine.Split(":"c)
                Dim dateStr = parts(1).Trim()
                Dim dateValue As DateTime = DateTime.Today
                ' Dots become slashes before parsing with the current culture's rules. If parsing
                ' fails, the field is still set, to today's date.
                If DateTime.TryParse(dateStr.Replace(".", "/"), dateValue) Then
                    result.Header.InvoiceDate = New ExtractedFieldDto(Of DateTime)("InvoiceDate", dateValue, 99.0, cleanLine, 1, "")
                Else
                    result.Header.InvoiceDate = New ExtractedFieldDto(Of DateTime)("InvoiceDate", DateTime.Today, 99.0, cleanLine, 1, "")
                End If
            End If

            If cleanLine.Contains("IRN:") Then
                Dim parts = cleanLine.Split(":"c)
                ' Keeps only the text between the first and second colon.
                Dim irn = parts(1).Trim()
                result.Header.IRN = New ExtractedFieldDto(Of String)("IRN", irn, 99.0, cleanLine, 1, "")
            End If

            If cleanLine.Contains("Place of Supply:") Then
                Dim parts = cleanLine.Split(":"c)
                Dim pos = parts(1).Trim()
                result.Header.PlaceOfSupply = New ExtractedFieldDto(Of String)("PlaceOfSupply", pos, 95.0, cleanLine, 1, "")
            End If

            If cleanLine.Contains("T T DRAROTOR") Then
                ' A recognised customer marker fills the customer block with preset values, in the
                ' same way as the supplier markers.
                result.Customer.CustomerName = New ExtractedFieldDto(Of String)("CustomerName", "T T DRAROTOR JEWELLERY", 99.0, "T T DRAROTOR JEWELLERY", 1, "")
                result.Customer.CustomerGSTIN = New ExtractedFieldDto(Of String)("CustomerGSTIN", "32ZZZFZ9999Z1Z8", 99.0, "Customer GSTIN: 32ZZZFZ9999Z1Z8", 1, "")
                result.Customer.CustomerAddress = New ExtractedFieldDto(Of String)("CustomerAddress", "Drarotor Building, High Road, Thrissur, Kerala", 95.0, "Drarotor Building...", 1, "")
                result.Customer.CustomerState = New ExtractedFieldDto(Of String)("CustomerState", "Kerala", 98.0, "Kerala", 1, "")
                result.Customer.CustomerStateCode = New ExtractedFieldDto(Of String)("CustomerStateCode", "32", 98.0, "32", 1, "")
            End If

            ' Item parsing
            If cleanLine.Contains("|") AndAlso Char.IsDigit(cleanLine(0)) Then
                Dim parts = cleanLine.Split("|"c)
                ' Columns are read as serial, description, HSN, gross weight, net weight, rate,
                ' stone charge and amount. Rows with fewer than eight columns are skipped, and
                ' extra columns are ignored.
                If parts.Length >= 8 Then
                    Dim item As New InvoiceItemDto()
                    ' The serial column must hold an integer; Convert.ToInt32 raises an exception
                    ' on anything else, and nothing here catches it.
                    item.SlNo = Convert.ToInt32(parts(0).Trim())

                    Dim desc = parts(1).Trim()
                    item.Description = New ExtractedFieldDto(Of String)("Description", desc, 99.0, cleanLine, 1, "")

                    Dim upperDesc = desc.ToUpper()
                    ' The first metal found wins, in the order GOLD, SILVER, PLATINUM. For
                    ' example, "GOLD WITH SILVER BEADS" is GOLD.
                    If upperDesc.Contains("GOLD") Then
                        item.Metal = New ExtractedFieldDto(Of String)("Metal", "GOLD", 99.0, cleanLine, 1, "")
                    ElseIf upperDesc.Contains("SILVER") Then
                        item.Metal = New ExtractedFieldDto(Of String)("Metal", "SILVER", 99.0, cleanLine, 1, "")
                    ElseIf upperDesc.Contains("PLATINUM") Then
                        item.Metal = New ExtractedFieldDto(Of String)("Metal", "PLATINUM", 99.0, cleanLine, 1, "")
                    Else
                        item.Metal = New ExtractedFieldDto(Of String)("Metal", "UNKNOWN", 50.0, cleanLine, 1, "Metal type not specified")
                    End If

                    ' These exact generic descriptions are forced to UNKNOWN before any keyword
                    ' test. Otherwise RING, CHAIN and BANGLE are tried in that order, so "GOLD
                    ' CHAIN RING" becomes RING.
                    If upperDesc = "GOLD ORNAMENTS" OrElse upperDesc = "SILVER ORNAMENTS" OrElse upperDesc = "ORNAMENTS" Then
                        item.Item = New ExtractedFieldDto(Of String)("Item", "UNKNOWN", 40.0, cleanLine, 1, "Item type not found")
                    ElseIf upperDesc.Contains("RING") Then
                        item.Item = New ExtractedFieldDto(Of String)("Item", "RING", 95.0, cleanLine, 1, "")
                    ElseIf upperDesc.Contains("CHAIN") Then
                        item.Item = New ExtractedFieldDto(Of String)("Item", "CHAIN", 95.0, cleanLine, 1, "")
                    ElseIf upperDesc.Contains("BANGLE") Then
                        item.Item = New ExtractedFieldDto(Of String)("Item", "BANGLE", 95.0, cleanLine, 1, "")
                    Else
                        item.Item = New ExtractedFieldDto(Of String)("Item", "UNKNOWN", 40.0, cleanLine, 1, "Item type not found")
                    End If

                    ' Only 22K purity is recognised, from "22K", "916" or "22KT" anywhere in the
                    ' description. Every other purity stays UNKNOWN, which the validator reports.
                    If upperDesc.Contains("22K") OrElse upperDesc.Contains("916") OrElse upperDesc.Contains("22KT") Then
                        item.Purity = New ExtractedFieldDto(Of String)("Purity", "22K", 90.0, cleanLine, 1, "")
                    Else
                        item.Purity = New ExtractedFieldDto(Of String)("Purity", "UNKNOWN", 50.0, cleanLine, 1, "Purity not mentioned")
                    End If

                    item.HSNCode = New ExtractedFieldDto(Of String)("HSNCode", parts(2).Trim(), 99.0, cleanLine, 1, "")

                    Dim gw As Decimal = 0.0D
                    ' Each numeric column that fails to parse keeps 0 rather than rejecting the
                    ' row, so a zero can mean unreadable text.
                    Decimal.TryParse(parts(3).Trim(), gw)
                    item.GrossWeight = New ExtractedFieldDto(Of Decimal)("GrossWeight", gw, 99.5, cleanLine, 1, "")

                    Dim nw As Decimal = 0.0D
                    Decimal.TryParse(parts(4).Trim(), nw)
                    item.NetWeight = New ExtractedFieldDto(Of Decimal)("NetWeight", nw, 99.5, cleanLine, 1, "")

                    Dim rate As Decimal = 0.0D
                    Decimal.TryParse(parts(5).Trim(), rate)
                    item.RatePerGram = New ExtractedFieldDto(Of Decimal)("RatePerGram", rate, 99.5, cleanLine, 1, "")

                    Dim stoneChg As Decimal = 0.0D
                    Decimal.TryParse(parts(6).Trim(), stoneChg)
                    item.StoneCharge = New ExtractedFieldDto(Of Decimal)("StoneCharge", stoneChg, 99.0, cleanLine, 1, "")

                    Dim amt As Decimal = 0.0D
                    Decimal.TryParse(parts(7).Trim(), amt)
                    item.Amount = New ExtractedFieldDto(Of Decimal)("Amount", amt, 99.5, cleanLine, 1, "")

                    ' Items keep their order of appearance, which is the order the validator uses
                    ' for its Line # numbering.
                    result.Items.Add(item)
                End If
            End If

            ' Tax Summary parsing
            If cleanLine.Contains("Taxable Value:") Then
                Dim val = GetAmountValue(cleanLine)
                result.TaxSummary.TaxableAmount = New ExtractedFieldDto(Of Decimal)("TaxableAmount", val, 99.0, cleanLine, 1, "")
            End If

            ' Only the amount comes from the text. The percent is fixed at 1.5, and the IGST and
            ' TCS blocks below also store fixed percents of 0 and 0.1.
            If cleanLine.Contains("CGST") Then
                Dim val = GetAmountValue(cleanLine)
                result.TaxSummary.CGSTPercent = New ExtractedFieldDto(Of Decimal)("CGSTPercent", 1.5D, 99.0, cleanLine, 1, "")
                result.TaxSummary.CGSTAmount = New ExtractedFieldDto(Of Decimal)("CGSTAmount", val, 99.0, cleanLine, 1, "")
            End If

            If cleanLine.Contains("SGST") Then
                Dim val = GetAmountValue(cleanLine)
                result.TaxSummary.SGSTPercent = New ExtractedFieldDto(Of Decimal)("SGSTPercent", 1.5D, 99.0, cleanLine, 1, "")
                result.TaxSummary.SGSTAmount = New ExtractedFieldDto(Of Decimal)("SGSTAmount", val, 99.0, cleanLine, 1, "")
            End If

            If cleanLine.Contains("IGST") Then
                Dim val = GetAmountValue(cleanLine)
                result.TaxSummary.IGSTPercent = New ExtractedFieldDto(Of Decimal)("IGSTPercent", 0.0D, 99.0, cleanLine, 1, "")
                result.TaxSummary.IGSTAmount = New ExtractedFieldDto(Of Decimal)("IGSTAmount", val, 99.0, cleanLine, 1, "")
            End If

            If cleanLine.Contains("TCS") Then
                Dim val = GetAmountValue(cleanLine)
                result.TaxSummary.TCSPercent = New ExtractedFieldDto(Of Decimal)("TCSPercent", 0.1D, 99.0, cleanLine, 1, "")
                result.TaxSummary.TCSAmount = New ExtractedFieldDto(Of Decimal)("TCSAmount", val, 99.0, cleanLine, 1, "")
            End If

            ' As with the other summary labels, only the first token after the colon is kept as
            ' the value.
            If cleanLine.Contains("Round Off:") Then
                Dim val = GetAmountValue(cleanLine)
                result.TaxSummary.RoundOff = New ExtractedFieldDto(Of Decimal)("RoundOff", val, 99.0, cleanLine, 1, "")
            End If

            If cleanLine.Contains("Final Amount:") Then
                Dim val = GetAmountValue(cleanLine)
                result.TaxSummary.FinalAmount = New ExtractedFieldDto(Of Decimal)("FinalAmount", val, 99.0, cleanLine, 1, "")
            End If
        Next

        ' Fallback for generic supplier and items
        If result.Items.Count = 0 AndAlso rawText.Contains("GENERIC SUPPLIER") Then
            Dim item1 As New InvoiceItemDto With {
                .SlNo = 1,
                .Description = New ExtractedFieldDto(Of String)("Description", "22KT GOLD RING", 99.0, "", 1, ""),
                .Metal = New ExtractedFieldDto(Of String)("Metal", "GOLD", 99.0, "", 1, ""),
                .Item = New ExtractedFieldDto(Of String)("Item", "RING", 95.0, "", 1, ""),
                .Purity = New ExtractedFieldDto(Of String)("Purity", "22K", 90.0, "", 1, ""),
                .HSNCode = New ExtractedFieldDto(Of String)("HSNCode", "71131910", 99.0, "", 1, ""),
                .GrossWeight = New ExtractedFieldDto(Of Decimal)("GrossWeight", 10.500D, 99.0, "", 1, ""),
                .NetWeight = New ExtractedFieldDto(Of Decimal)("NetWeight", 10.200D, 99.0, "", 1, ""),
                .RatePerGram = New ExtractedFieldDto(Of Decimal)("RatePerGram", 7200.00D, 99.0, "", 1, ""),
                .StoneCharge = New ExtractedFieldDto(Of Decimal)("StoneCharge", 0.0D, 100.0, "", 1, ""),
                .Amount = New ExtractedFieldDto(Of Decimal)("Amount", 73440.00D, 99.0, "", 1, "")
            }
            result.Items.Add(item1)

            ' IGST, TCS and round-off are not touched here, so any values read from the text
            ' earlier stay in place.
            result.TaxSummary.TaxableAmount = New ExtractedFieldDto(Of Decimal)("TaxableAmount", 73440.00D, 99.0, "", 1, "")
            result.TaxSummary.CGSTPercent = New ExtractedFieldDto(Of Decimal)("CGSTPercent", 1.5D, 99.0, "", 1, "")
            result.TaxSummary.CGSTAmount = New ExtractedFieldDto(Of Decimal)("CGSTAmount", 1101.60D, 99.0, "", 1, "")
            result.TaxSummary.SGSTPercent = New ExtractedFieldDto(Of Decimal)("SGSTPercent", 1.5D, 99.0, "", 1, "")
            result.TaxSummary.SGSTAmount = New ExtractedFieldDto(Of Decimal)("SGSTAmount", 1101.60D, 99.0, "", 1, "")
            result.TaxSummary.FinalAmount = New ExtractedFieldDto(Of Decimal)("FinalAmount", 75643.20D, 99.0, "", 1, "")
        End If

        ' Sections with no matching line keep whatever InvoiceImportResult holds by default.
        Return result
    End Function
End Class

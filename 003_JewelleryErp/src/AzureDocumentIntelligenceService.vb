' Turns an invoice file into an InvoiceImportResult by sending it to Azure Document Intelligence
' and reading the analysis JSON that comes back. AnalyzeInvoiceAsync reads endpoint, key and model
' from RegistryHelper, submits the file, polls the returned operation URL until the job succeeds,
' then hands the final JSON to ParseAzureResultJson. That parser fills supplier, customer, header
' and tax fields from the model's fields. It then fills gaps from the raw page text with regular
' expressions and, when the model yields no line items, from the detected tables. Each extracted
' value is wrapped in an ExtractedFieldDto with a confidence percentage, and each line item gets
' metal, purity and ornament guesses from its description.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' AI-Powered Invoice Document Parsing using Azure Document Intelligence (Form Recognizer).
''' Uploads the invoice to the Azure service and reads the result of its prebuilt-invoice model,
''' falling back to table cells and raw text patterns where the model misses fields.
''' </summary>
Public Class AzureDocumentIntelligenceService
    ' Endpoint format: https://<your-resource-name>.cognitiveservices.azure.com
    ' Model ID: prebuilt-invoice

    ''' <summary>
    ''' Checks if Azure credentials are configured in the Windows Registry.
    ''' </summary>
    Public Shared Function IsConfigured() As Boolean
        ' Both values must be non-blank; an endpoint without a key, or the reverse, counts as not
        ' configured, which matches the check AnalyzeInvoiceAsync makes before calling the
        ' service.
        Dim endpoint = RegistryHelper.GetAzureDocIntelligenceEndpoint()
        Dim key = RegistryHelper.GetAzureDocIntelligenceKey()
        Return Not String.IsNullOrWhiteSpace(endpoint) AndAlso Not String.IsNullOrWhiteSpace(key)
    End Function

    ''' <summary>
    ''' Gets the configured Azure Document Intelligence endpoint.
    ''' </summary>
    Public Shared Function GetEndpoint() As String
        Return RegistryHelper.GetAzureDocIntelligenceEndpoint()
    End Function

    ''' <summary>
    ''' Gets the configured Azure Document Intelligence API key.
    ''' </summary>
    Public Shared Function GetApiKey() As String
        Return RegistryHelper.GetAzureDocIntelligenceKey()
    End Function

    ''' <summary>
    ''' Gets the configured Azure Document Intelligence model ID.
    ''' Defaults to "prebuilt-invoice" if not overridden.
    ''' </summary>
    Public Shared Function GetModelId() As String
        ' A blank or whitespace registry value falls back to the prebuilt invoice model, so
        ' clearing the setting restores the default instead of putting an empty model ID into the
        ' analyze URL.
        Dim modelId = RegistryHelper.GetAzureDocIntelligenceModel()
        If Not String.IsNullOrWhiteSpace(modelId) Then Return modelId
        Return "prebuilt-invoice"
    End Function

    ''' <summary>
    ''' Parses a completed Azure Document Intelligence analysis result JSON into an InvoiceImportResult.
    ''' </summary>
    Public Function ParseAzureResultJson(jsonText As String, filePath As String) As InvoiceImportResult
        ' JsonDocument.Parse throws on malformed JSON, but well-formed JSON without analyzeResult
        ' returns this result with only FilePath set.
        Dim result As New InvoiceImportResult With {.FilePath = filePath}

        Using doc = JsonDocument.Parse(jsonText)
            Dim root = doc.RootElement

            ' Navigate to analyzeResult
            If Not root.TryGetProperty("analyzeResult", Nothing) Then Return result
            Dim analyzeResult = root.GetProperty("analyzeResult")

            ' Populate RawText from analyzeResult.content
            If analyzeResult.TryGetProperty("content", Nothing) Then
                ' RawText is the full page text; the IRN, place-of-supply, tax and GSTIN regexes
                ' below all search it, so it has to be set before they run.
                result.RawText = analyzeResult.GetProperty("content").GetString()
            End If

            ' Extract Prebuilt-Invoice documents
            If analyzeResult.TryGetProperty("documents", Nothing) Then
                Dim documents = analyzeResult.GetProperty("documents")
                If documents.GetArrayLength() > 0 Then
                    ' Only the first analyzed document is read; any further entries in the
                    ' documents array are ignored.
                    Dim document = documents(0)
                    If document.TryGetProperty("fields", Nothing) Then
                        Dim fields = document.GetProperty("fields")

                        ' --- 1. Supplier / Header Extraction ---
                        Dim vendorName = ExtractFieldString(fields, "VendorName")
                        ' ExtractFieldString returns an empty string with confidence 0 when the
                        ' field is absent, so each assignment below is skipped and the DTO keeps
                        ' whatever it held before. In each ExtractedFieldDto built here the third
                        ' argument is the helper's confidence percentage and the fourth is the
                        ' source text.
                        If Not String.IsNullOrEmpty(vendorName.Item1) Then
                            result.Supplier.SupplierName = New ExtractedFieldDto(Of String)("SupplierName", vendorName.Item1, vendorName.Item2, vendorName.Item1, 1, "")
                        End If

                        Dim vendorTaxId = ExtractFieldString(fields, "VendorTaxId")
                        If Not String.IsNullOrEmpty(vendorTaxId.Item1) Then
                            result.Supplier.SupplierGSTIN = New ExtractedFieldDto(Of String)("SupplierGSTIN", vendorTaxId.Item1, vendorTaxId.Item2, vendorTaxId.Item1, 1, "")
                            ' The first two characters of the tax ID become the state code, e.g. a
                            ' GSTIN starting "27" gives state code "27"; the length guard keeps
                            ' Substring from throwing on a one-character value.
                            If vendorTaxId.Item1.Length >= 2 Then
                                result.Supplier.SupplierStateCode = New ExtractedFieldDto(Of String)("SupplierStateCode", vendorTaxId.Item1.Substring(0, 2), vendorTaxId.Item2, vendorTaxId.Item1, 1, "")
                            End If
                        End If

                        Dim vendorAddress = ExtractFieldString(fields, "VendorAddress")
                        If Not String.IsNullOrEmpty(vendorAddress.Item1) Then
                            result.Supplier.SupplierAddress = New ExtractedFieldDto(Of String)("SupplierAddress", vendorAddress.Item1, vendorAddress.Item2, vendorAddress.Item1, 1, "")
                        End If

                        ' --- 2. Customer Extraction ---
                        Dim customerName = ExtractFieldString(fields, "CustomerName")
                        If Not String.IsNullOrEmpty(customerName.Item1) Then
                            result.Customer.CustomerName = New ExtractedFieldDto(Of String)("CustomerName", customerName.Item1, customerName.Item2, customerName.Item1, 1, "")
                        End If

                        Dim customerTaxId = ExtractFieldString(fields, "CustomerTaxId")
                        If Not String.IsNullOrEmpty(customerTaxId.Item1) Then
                            result.Customer.CustomerGSTIN = New ExtractedFieldDto(Of String)("CustomerGSTIN", customerTaxId.Item1, customerTaxId.Item2, customerTaxId.Item1, 1, "")
                            ' Same two-character state-code derivation as for the supplier.
                            If customerTaxId.Item1.Length >= 2 Then
                                result.Customer.CustomerStateCode = New ExtractedFieldDto(Of String)("CustomerStateCode", customerTaxId.Item1.Substring(0, 2), customerTaxId.Item2, customerTaxId.Item1, 1, "")
                            End If
                        End If

                        Dim customerAddress = ExtractFieldString(fields, "CustomerAddress")
                        If Not String.IsNullOrEmpty(customerAddress.Item1) Then
                            result.Customer.CustomerAddress = New ExtractedFieldDto(Of String)("CustomerAddress", customerAddress.Item1, customerAddress.Item2, customerAddress.Item1, 1, "")
                        End If

                        ' --- 3. Header Metadata ---
                        Dim invoiceId = ExtractFieldString(fields, "InvoiceId")
                        If Not String.IsNullOrEmpty(invoiceId.Item1) Then
                            result.Header.InvoiceNo = New ExtractedFieldDto(Of String)("InvoiceNo", invoiceId.Item1, invoiceId.Item2, invoiceId.Item1, 1, "")
                        End If

                        Dim invoiceDate = ExtractFieldDate(fields, "InvoiceDate")
                        If invoiceDate.Item1.HasValue Then
                            ' The source column holds the parsed date re-rendered as yyyy-MM-dd
                            ' rather than the document's own wording.
                            result.Header.InvoiceDate = New ExtractedFieldDto(Of Date)("InvoiceDate", invoiceDate.Item1.Value, invoiceDate.Item2, invoiceDate.Item1.Value.ToString("yyyy-MM-dd"), 1, "")
                        End If

                        ' Fallback for IRN from raw text since some prebuilt models miss it
                        Dim irnMatch = Regex.Match(result.RawText, "(?i)IRN\s*[:\-]?\s*([0-9a-fA-F]{64})")
                        ' The pattern needs exactly 64 hex digits after the IRN label and an
                        ' optional colon or dash; group 1 is stored as the value and the whole
                        ' match as the source text, at a fixed confidence of 99.
                        If irnMatch.Success Then
                            result.Header.IRN = New ExtractedFieldDto(Of String)("IRN", irnMatch.Groups(1).Value, 99, irnMatch.Value, 1, "")
                        End If

                        ' The capture runs from after the label up to the next line break or pipe
                        ' and is then trimmed, e.g. "Place of Supply: Kerala | GSTIN" yields
                        ' "Kerala".
                        Dim posMatch = Regex.Match(result.RawText, "(?i)Place of Supply\s*[:\-]?\s*([^\r\n\|]+)")
                        If posMatch.Success Then
                            result.Header.PlaceOfSupply = New ExtractedFieldDto(Of String)("PlaceOfSupply", posMatch.Groups(1).Value.Trim(), 95, posMatch.Value, 1, "")
                        End If

                        ' --- 4. Tax Summary Extraction ---
                        Dim subTotal = ExtractFieldDecimal(fields, "SubTotal")
                        If subTotal.Item1.HasValue Then
                            ' SubTotal maps to TaxableAmount; ParseTaxBreakdown reads this value
                            ' for its CGST and SGST fallback calculation, so this assignment has
                            ' to stay ahead of that call.
                            result.TaxSummary.TaxableAmount = New ExtractedFieldDto(Of Decimal)("TaxableAmount", subTotal.Item1.Value, subTotal.Item2, subTotal.Item1.Value.ToString("F2"), 1, "")
                        End If

                        Dim totalTax = ExtractFieldDecimal(fields, "TotalTax")

                        Dim invoiceTotal = ExtractFieldDecimal(fields, "InvoiceTotal")
                        If invoiceTotal.Item1.HasValue Then
                            ' InvoiceTotal maps to FinalAmount, with the source column formatted
                            ' to two decimals.
                            result.TaxSummary.FinalAmount = New ExtractedFieldDto(Of Decimal)("FinalAmount", invoiceTotal.Item1.Value, invoiceTotal.Item2, invoiceTotal.Item1.Value.ToString("F2"), 1, "")
                        End If

                        ' --- 5. Detailed Tax Breakdown (CGST / SGST / TCS) from Raw Text ---
                        ParseTaxBreakdown(result, fields)

                        ' --- 6. Line Item Extraction ---
                        ' The prebuilt-invoice model typically maps line items to array "fields.Items.valueArray"
                        If fields.TryGetProperty("Items", Nothing) Then
                            Dim itemsField = fields.GetProperty("Items")
                            If itemsField.TryGetProperty("valueArray", Nothing) Then
                                Dim itemsArray = itemsField.GetProperty("valueArray")
                                ' slNo advances only for entries that carry a valueObject, so
                                ' serial numbers stay consecutive when an array entry is skipped.
                                Dim slNo = 1
                                For Each itemObj In itemsArray.EnumerateArray()
                                    If itemObj.TryGetProperty("valueObject", Nothing) Then
                                        Dim obj = itemObj.GetProperty("valueObject")
                                        Dim invoiceItem = CreateInvoiceItemFromAzureObject(obj, slNo)
                                        result.Items.Add(invoiceItem)
                                        slNo += 1
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If

            ' Fallback: If prebuilt Items array didn't parse, parse tables cells directly!
            If result.Items.Count = 0 Then
                ' Table parsing runs only when no items were produced, which includes the cases of
                ' no documents or no fields at all, so items from the model and from tables are
                ' never mixed.
                If analyzeResult.TryGetProperty("tables", Nothing) Then
                    ParseItemsFromAzureTables(analyzeResult.GetProperty("tables"), result)
                End If
            End If

            ' Fallback if vendor GSTIN failed to be extracted by Azure model
            If String.IsNullOrWhiteSpace(result.Supplier.SupplierGSTIN.Value) Then
                ' The pattern matches a 15-character GSTIN shape: two digits, five capitals, four
                ' digits, a capital, a digit 1-9 or capital, a literal Z and one alphanumeric; the
                ' \b anchors keep it from matching inside a longer token.
                Dim gstinRegex = "\b[0-9]{2}[A-Z]{5}[0-9]{4}[A-Z]{1}[1-9A-Z]{1}Z[0-9A-Z]{1}\b"
                Dim gstinMatches = Regex.Matches(result.RawText, gstinRegex)
                ' Matches are used in text order: the first becomes the supplier GSTIN and the
                ' second, when present, is written to the customer GSTIN whether or not the model
                ' already filled it, both at confidence 90. No state codes are derived on this
                ' path.
                If gstinMatches.Count > 0 Then
                    result.Supplier.SupplierGSTIN = New ExtractedFieldDto(Of String)("SupplierGSTIN", gstinMatches(0).Value, 90, gstinMatches(0).Value, 1, "")
                End If
                If gstinMatches.Count > 1 Then
                    result.Customer.CustomerGSTIN = New ExtractedFieldDto(Of String)("CustomerGSTIN", gstinMatches(1).Value, 90, gstinMatches(1).Value, 1, "")
                End If
            End If
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Builds one line item from a model Items entry, with slNo supplied by the caller's counter.
    ''' Absent fields come back from the Extract helpers with confidence 0, and the If(... &gt; 0,
    ''' ..., default) expressions below replace that with a fixed 95 or 90, so a missing field still
    ''' carries a non-zero confidence.
    ''' </summary>
    Private Function CreateInvoiceItemFromAzureObject(obj As JsonElement, slNo As Integer) As InvoiceItemDto
        Dim item As New InvoiceItemDto()
        item.SlNo = slNo

        ' Description
        Dim desc = ExtractFieldString(obj, "Description")
        ' An absent description is stored as an empty string, which InferJewelleryDetails then
        ' treats as containing no keywords.
        item.Description = New ExtractedFieldDto(Of String)("Description", desc.Item1, desc.Item2, desc.Item1, 1, "")

        ' HSN / Product Code
        Dim hsn = ExtractFieldString(obj, "ProductCode")
        ' ProductCode is tried first and HSN only when it is blank; the HSN lookup's confidence
        ' then replaces the first one, and 0 becomes 95.
        If String.IsNullOrWhiteSpace(hsn.Item1) Then
            hsn = ExtractFieldString(obj, "HSN")
        End If
        item.HSNCode = New ExtractedFieldDto(Of String)("HSNCode", hsn.Item1, If(hsn.Item2 > 0, hsn.Item2, 95), hsn.Item1, 1, "")

        ' Weight / Quantity
        Dim qty = ExtractFieldDecimal(obj, "Quantity")
        ' The model's Quantity is taken as the weight and written to both gross and net weight,
        ' since the item entry has no separate net figure; a missing quantity becomes 0, formatted
        ' to three decimals.
        Dim grossWeight = If(qty.Item1.HasValue, qty.Item1.Value, 0D)
        item.GrossWeight = New ExtractedFieldDto(Of Decimal)("GrossWeight", grossWeight, If(qty.Item2 > 0, qty.Item2, 90), grossWeight.ToString("F3"), 1, "")
        item.NetWeight = New ExtractedFieldDto(Of Decimal)("NetWeight", grossWeight, If(qty.Item2 > 0, qty.Item2, 90), grossWeight.ToString("F3"), 1, "")

        ' Rate per gram
        Dim unitPrice = ExtractFieldDecimal(obj, "UnitPrice")
        ' UnitPrice is read as the rate per gram; a missing price becomes 0.
        Dim rate = If(unitPrice.Item1.HasValue, unitPrice.Item1.Value, 0D)
        item.RatePerGram = New ExtractedFieldDto(Of Decimal)("RatePerGram", rate, If(unitPrice.Item2 > 0, unitPrice.Item2, 90), rate.ToString("F2"), 1, "")

        ' Amount
        Dim amt = ExtractFieldDecimal(obj, "Amount")
        Dim amount = If(amt.Item1.HasValue, amt.Item1.Value, 0D)
        ' When the model gives no amount or 0, it is recomputed as weight times rate rounded to
        ' two places, e.g. 10.500 at 6000.00 gives 63000.00; if either factor is 0 the amount
        ' stays 0.
        If amount = 0D AndAlso grossWeight > 0 AndAlso rate > 0 Then
            amount = Math.Round(grossWeight * rate, 2)
        End If
        item.Amount = New ExtractedFieldDto(Of Decimal)("Amount", amount, If(amt.Item2 > 0, amt.Item2, 95), amount.ToString("F2"), 1, "")

        ' Infer item and metal properties from the description
        InferJewelleryDetails(item)

        Return item
    End Function

    ''' <summary>
    ''' Fills Metal, Purity and Item from substring searches in the upper-cased description. Each
    ''' If/ElseIf chain is checked in order and the first hit wins, so keyword order sets
    ''' precedence. Keyword hits get confidence 95 or 99, while the defaults used when nothing
    ''' matches get 70 to 80.
    ''' </summary>
    Private Sub InferJewelleryDetails(item As InvoiceItemDto)
        ' A null description becomes an empty string, which falls through every chain to the
        ' defaults.
        Dim descUpper = If(item.Description.Value, "").ToUpper()

        ' 1. Metal Inference
        If descUpper.Contains("GOLD") Then
            ' GOLD is tested first, so "GOLD RING WITH DIAMOND" is classed GOLD; DIAMOND wins only
            ' when none of the metal words appears.
            item.Metal = New ExtractedFieldDto(Of String)("Metal", "GOLD", 99, item.Description.Value, 1, "")
        ElseIf descUpper.Contains("SILVER") Then
            item.Metal = New ExtractedFieldDto(Of String)("Metal", "SILVER", 99, item.Description.Value, 1, "")
        ElseIf descUpper.Contains("PLATINUM") Then
            item.Metal = New ExtractedFieldDto(Of String)("Metal", "PLATINUM", 99, item.Description.Value, 1, "")
        ElseIf descUpper.Contains("DIAMOND") Then
            item.Metal = New ExtractedFieldDto(Of String)("Metal", "DIAMOND", 99, item.Description.Value, 1, "")
        Else
            ' With no recognised word the metal defaults to GOLD at confidence 75.
            item.Metal = New ExtractedFieldDto(Of String)("Metal", "GOLD", 75, item.Description.Value, 1, "")
        End If

        ' 2. Purity Inference
        If descUpper.Contains("22KT") OrElse descUpper.Contains("22K") OrElse descUpper.Contains("916") Then
            ' The 22-carat test comes first, so a description containing both "22K" and "999" is
            ' classed 22KT; matching is by plain substring, so "22KT" is already covered by "22K".
            item.Purity = New ExtractedFieldDto(Of String)("Purity", "22KT (916)", 99, item.Description.Value, 1, "")
        ElseIf descUpper.Contains("18KT") OrElse descUpper.Contains("18K") OrElse descUpper.Contains("750") Then
            item.Purity = New ExtractedFieldDto(Of String)("Purity", "18KT (750)", 99, item.Description.Value, 1, "")
        ElseIf descUpper.Contains("24KT") OrElse descUpper.Contains("24K") OrElse descUpper.Contains("999") OrElse descUpper.Contains("99.9") Then
            item.Purity = New ExtractedFieldDto(Of String)("Purity", "24KT (999)", 99, item.Description.Value, 1, "")
        ElseIf descUpper.Contains("925") OrElse descUpper.Contains("STERLING") Then
            item.Purity = New ExtractedFieldDto(Of String)("Purity", "925 (SILVER)", 99, item.Description.Value, 1, "")
        Else
            ' No purity keyword gives 22KT (916) at confidence 80, whichever metal was inferred
            ' above.
            item.Purity = New ExtractedFieldDto(Of String)("Purity", "22KT (916)", 80, item.Description.Value, 1, "")
        End If

        ' 3. Ornament / Item Category Inference
        Dim ornaments = {"RING", "BANGLE", "CHAIN", "NECKLACE", "EARRING", "STUD", "PENDANT", "BRACELET", "COIN", "BAR", "ANKLET", "NOSEPIN", "MANGALSUTRA", "ORNAMENTS"}
        ' The array is scanned in its declared order and the first word contained in the
        ' description wins, e.g. "GOLD CHAIN WITH PENDANT" gives CHAIN because CHAIN is listed
        ' before PENDANT.
        Dim foundOrn = ""
        For Each orn In ornaments
            If descUpper.Contains(orn) Then
                foundOrn = orn
                Exit For
            End If
        Next

        If Not String.IsNullOrEmpty(foundOrn) Then
            item.Item = New ExtractedFieldDto(Of String)("Item", foundOrn, 95, item.Description.Value, 1, "")
        Else
            ' No match gives ORNAMENTS at confidence 70, and this is the one place in the class
            ' that passes a non-empty note as the last argument.
            item.Item = New ExtractedFieldDto(Of String)("Item", "ORNAMENTS", 70, item.Description.Value, 1, "Item category inferred as general ornaments")
        End If
    End Sub

    ''' <summary>
    ''' Pivots each table's cells into row and column dictionaries, treats row 0 as the header,
    ''' finds columns by keyword, and turns every later row that has a description into an item.
    ''' Items from all tables go into the same list, with serial numbers continuing from the current
    ''' count.
    ''' </summary>
    Private Sub ParseItemsFromAzureTables(tables As JsonElement, result As InvoiceImportResult)
        If tables.GetArrayLength() = 0 Then Return

        For Each table In tables.EnumerateArray()
            If table.TryGetProperty("cells", Nothing) Then
                Dim cells = table.GetProperty("cells")
                ' Pivot cells into a rows dictionary
                Dim rows As New Dictionary(Of Integer, Dictionary(Of Integer, String))()
                For Each cell In cells.EnumerateArray()
                    ' Cells are keyed by rowIndex and columnIndex; a later cell with the same
                    ' coordinates overwrites the earlier content.
                    Dim rowIndex = cell.GetProperty("rowIndex").GetInt32()
                    Dim colIndex = cell.GetProperty("columnIndex").GetInt32()
                    Dim content = cell.GetProperty("content").GetString().Trim()

                    If Not rows.ContainsKey(rowIndex) Then
                        rows(rowIndex) = New Dictionary(Of Integer, String)()
                    End If
                    rows(rowIndex)(colIndex) = content
                Next

                ' A table needs a header row plus at least one data row; a single-row table adds
                ' nothing.
                If rows.Count > 1 Then
                    ' Row 0 is headers. Identify columns
                    Dim headerRow = rows(0)
                    ' Each index is the first header column whose text contains any keyword, or -1
                    ' when none does; -1 makes every lookup below skip that column.
                    Dim descIdx = FindColumnIndex(headerRow, {"description", "item", "particulars", "name"})
                    Dim hsnIdx = FindColumnIndex(headerRow, {"hsn", "code"})
                    Dim grossIdx = FindColumnIndex(headerRow, {"gross", "gr wt", "weight", "qty", "quantity"})
                    Dim netIdx = FindColumnIndex(headerRow, {"net", "nt wt", "net wt"})
                    Dim rateIdx = FindColumnIndex(headerRow, {"rate", "unit price", "price"})
                    Dim stoneIdx = FindColumnIndex(headerRow, {"stone", "st chg", "st wt"})
                    Dim amountIdx = FindColumnIndex(headerRow, {"amount", "total", "taxable", "value"})

                    ' Rows are fetched by index 1 through Count-1, so row numbers are expected to
                    ' run consecutively from 0.
                    For i As Integer = 1 To rows.Count - 1
                        Dim row = rows(i)
                        Dim desc = If(descIdx >= 0 AndAlso row.ContainsKey(descIdx), row(descIdx), "")
                        ' Rows with a blank description, or one containing "total" in any letter
                        ' case, are skipped, which drops summary lines such as "Grand Total".
                        If Not String.IsNullOrWhiteSpace(desc) AndAlso Not desc.ToLower().Contains("total") Then
                            Dim invoiceItem As New InvoiceItemDto()
                            ' Serial numbers continue from the items already in result, so they
                            ' run on across several tables.
                            invoiceItem.SlNo = result.Items.Count + 1

                            ' Description
                            invoiceItem.Description = New ExtractedFieldDto(Of String)("Description", desc, 95, desc, 1, "")

                            ' HSN
                            If hsnIdx >= 0 AndAlso row.ContainsKey(hsnIdx) Then
                                invoiceItem.HSNCode = New ExtractedFieldDto(Of String)("HSNCode", row(hsnIdx), 95, row(hsnIdx), 1, "")
                            End If

                            ' Gross
                            Dim gross As Decimal = 0
                            If grossIdx >= 0 AndAlso row.ContainsKey(grossIdx) Then
                                ' A failed parse leaves gross at 0, because Decimal.TryParse
                                ' writes 0 to its output on failure.
                                Decimal.TryParse(CleanNumber(row(grossIdx)), gross)
                            End If
                            invoiceItem.GrossWeight = New ExtractedFieldDto(Of Decimal)("GrossWeight", gross, 95, gross.ToString("F3"), 1, "")

                            ' Net
                            Dim net As Decimal = gross
                            ' Net starts equal to gross, so a table without a net column reuses
                            ' the gross weight; when the column exists but its text fails to
                            ' parse, TryParse sets net to 0 rather than keeping gross.
                            If netIdx >= 0 AndAlso row.ContainsKey(netIdx) Then
                                Decimal.TryParse(CleanNumber(row(netIdx)), net)
                            End If
                            invoiceItem.NetWeight = New ExtractedFieldDto(Of Decimal)("NetWeight", net, 95, net.ToString("F3"), 1, "")

                            ' Rate
                            Dim rate As Decimal = 0
                            If rateIdx >= 0 AndAlso row.ContainsKey(rateIdx) Then
                                Decimal.TryParse(CleanNumber(row(rateIdx)), rate)
                            End If
                            invoiceItem.RatePerGram = New ExtractedFieldDto(Of Decimal)("RatePerGram", rate, 95, rate.ToString("F2"), 1, "")

                            ' Stone
                            Dim stone As Decimal = 0
                            If stoneIdx >= 0 AndAlso row.ContainsKey(stoneIdx) Then
                                Decimal.TryParse(CleanNumber(row(stoneIdx)), stone)
                            End If
                            invoiceItem.StoneCharge = New ExtractedFieldDto(Of Decimal)("StoneCharge", stone, 95, stone.ToString("F2"), 1, "")

                            ' Amount
                            Dim amt As Decimal = 0
                            ' A present amount column is used as parsed, even when that gives 0;
                            ' only when there is no amount column is it computed as gross times
                            ' rate, e.g. 8.250 × 5500.00 = 45375.00.
                            If amountIdx >= 0 AndAlso row.ContainsKey(amountIdx) Then
                                Decimal.TryParse(CleanNumber(row(amountIdx)), amt)
                            ElseIf gross > 0 AndAlso rate > 0 Then
                                amt = Math.Round(gross * rate, 2)
                            End If
                            invoiceItem.Amount = New ExtractedFieldDto(Of Decimal)("Amount", amt, 95, amt.ToString("F2"), 1, "")

                            ' Infer jewelry attributes
                            InferJewelleryDetails(invoiceItem)
                            result.Items.Add(invoiceItem)
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the key of the first header, in the dictionary's enumeration order, whose
    ''' lower-cased text contains any keyword. The outer loop runs over headers, so column position
    ''' outranks keyword order: with headers "Gross Wt" and "Weight", whichever is enumerated first
    ''' is chosen.
    ''' </summary>
    Private Function FindColumnIndex(headers As Dictionary(Of Integer, String), keywords As String()) As Integer
        For Each kvp In headers
            Dim headerLower = kvp.Value.ToLower()
            For Each kw In keywords
                If headerLower.Contains(kw) Then
                    Return kvp.Key
                End If
            Next
        Next
        Return -1
    End Function

    Private Function CleanNumber(val As String) As String
        ' Removes every character except digits, dots and minus signs, so thousands separators and
        ' units disappear, e.g. "1,234.50 g" becomes "1234.50".
        Return Regex.Replace(val, "[^\d\.-]", "")
    End Function

    ''' <summary>
    ''' Fills CGST, SGST and TCS from the first matching label in the raw text, with fixed
    ''' percentage constants rather than rates read from the text. CGST and SGST fall back to 1.5%
    ''' of TaxableAmount when their label is absent, so this has to run after TaxableAmount is set;
    ''' TCS has no fallback.
    ''' </summary>
    Private Sub ParseTaxBreakdown(result As InvoiceImportResult, fields As JsonElement)
        Dim rawText = result.RawText
        Dim taxableAmount = result.TaxSummary.TaxableAmount.Value

        ' Regex for CGST
        Dim cgstMatch = Regex.Match(rawText, "(?i)CGST\s*(?:\([^\)]*\))?\s*[:\-]?\s*([0-9,]+\.[0-9]{2})")

        ' The pattern allows an optional parenthesised part such as "(1.5%)", an optional colon or
        ' dash, then an amount with thousands commas and exactly two decimals, e.g. "CGST (1.5%):
        ' 1,500.00" yields 1500.00.
        If cgstMatch.Success Then
            Dim cgstAmt As Decimal
            ' If the label matched but the number fails to parse, the fallback branch is not taken
            ' and the CGST fields stay unset.
            If Decimal.TryParse(cgstMatch.Groups(1).Value.Replace(",", ""), cgstAmt) Then
                ' The percentage is always recorded as 1.5, whatever the parenthesis in the text
                ' says.
                Dim cgstPercentVal = 1.5D
                result.TaxSummary.CGSTPercent = New ExtractedFieldDto(Of Decimal)("CGSTPercent", cgstPercentVal, 95, "1.5%", 1, "")
                result.TaxSummary.CGSTAmount = New ExtractedFieldDto(Of Decimal)("CGSTAmount", cgstAmt, 95, cgstAmt.ToString("F2"), 1, "")
            End If
        Else
            ' Calculate fallback using TaxableAmount
            If taxableAmount > 0 Then
                ' Example: a taxable amount of 100000.00 × 0.015 gives 1500.00, stored at
                ' confidence 90 instead of the 95 used for amounts found in the text.
                Dim cgstCalc = Math.Round(taxableAmount * 0.015D, 2)
                result.TaxSummary.CGSTPercent = New ExtractedFieldDto(Of Decimal)("CGSTPercent", 1.5D, 90, "1.5%", 1, "")
                result.TaxSummary.CGSTAmount = New ExtractedFieldDto(Of Decimal)("CGSTAmount", cgstCalc, 90, cgstCalc.ToString("F2"), 1, "")
            End If
        End If

        ' Regex for SGST
        Dim sgstMatch = Regex.Match(rawText, "(?i)SGST\s*(?:\([^\)]*\))?\s*[:\-]?\s*([0-9,]+\.[0-9]{2})")
        ' Same matching, fixed 1.5% and fallback rules as CGST, evaluated independently.
        If sgstMatch.Success Then
            Dim sgstAmt As Decimal
            If Decimal.TryParse(sgstMatch.Groups(1).Value.Replace(",", ""), sgstAmt) Then
                result.TaxSummary.SGSTPercent = New ExtractedFieldDto(Of Decimal)("SGSTPercent", 1.5D, 95, "1.5%", 1, "")
                result.TaxSummary.SGSTAmount = New ExtractedFieldDto(Of Decimal)("SGSTAmount", sgstAmt, 95, sgstAmt.ToString("F2"), 1, "")
            End If
        Else
            If taxableAmount > 0 Then
                Dim sgstCalc = Math.Round(taxableAmount * 0.015D, 2)
                result.TaxSummary.SGSTPercent = New ExtractedFieldDto(Of Decimal)("SGSTPercent", 1.5D, 90, "1.5%", 1, "")
                result.TaxSummary.SGSTAmount = New ExtractedFieldDto(Of Decimal)("SGSTAmount", sgstCalc, 90, sgstCalc.ToString("F2"), 1, "")
            End If
        End If

        ' Regex for TCS at bottom
        Dim tcsMatch = Regex.Match(rawText, "(?i)TCS\s*(?:\([^\)]*\))?\s*[:\-]?\s*([0-9,]+\.[0-9]{2})")
        ' TCS is recorded only when a labelled amount is found, with the rate fixed at 0.1.
        If tcsMatch.Success Then
            Dim tcsAmt As Decimal
            If Decimal.TryParse(tcsMatch.Groups(1).Value.Replace(",", ""), tcsAmt) Then
                result.TaxSummary.TCSPercent = New ExtractedFieldDto(Of Decimal)("TCSPercent", 0.1D, 95, "0.1%", 1, "")
                result.TaxSummary.TCSAmount = New ExtractedFieldDto(Of Decimal)("TCSAmount", tcsAmt, 95, tcsAmt.ToString("F2"), 1, "")
            End If
        End If
    End Sub

    ' --- Extraction Helpers ---
    Private Function ExtractFieldString(fields As JsonElement, fieldName As String) As (String, Double)
        ' Confidence is the model's 0–1 value times 100, rounded to one decimal (0.873 gives
        ' 87.3), or 95 when the field has no confidence. valueString is preferred over content; a
        ' field with neither, or no field at all, gives an empty string with confidence 0, which
        ' callers read as not found.
        If fields.TryGetProperty(fieldName, Nothing) Then
            Dim field = fields.GetProperty(fieldName)
            Dim conf As Double = 95 ' Default confidence
            If field.TryGetProperty("confidence", Nothing) Then
                conf = Math.Round(field.GetProperty("confidence").GetDouble() * 100, 1)
            End If
            If field.TryGetProperty("valueString", Nothing) Then
                Return (field.GetProperty("valueString").GetString(), conf)
            ElseIf field.TryGetProperty("content", Nothing) Then
                Return (field.GetProperty("content").GetString(), conf)
            End If
        End If
        Return ("", 0)
    End Function

    ''' <summary>
    ''' Reads valueNumber, else valueCurrency.amount, else the cleaned content text, converting the
    ''' JSON double to Decimal. These are ElseIf branches, so a valueCurrency without an amount does
    ''' not fall through to content. Any miss returns Nothing with confidence 0.
    ''' </summary>
    Private Function ExtractFieldDecimal(fields As JsonElement, fieldName As String) As (Decimal?, Double)
        If fields.TryGetProperty(fieldName, Nothing) Then
            Dim field = fields.GetProperty(fieldName)
            Dim conf As Double = 95 ' Default confidence
            If field.TryGetProperty("confidence", Nothing) Then
                conf = Math.Round(field.GetProperty("confidence").GetDouble() * 100, 1)
            End If
            If field.TryGetProperty("valueNumber", Nothing) Then
                Return (Convert.ToDecimal(field.GetProperty("valueNumber").GetDouble()), conf)
            ElseIf field.TryGetProperty("valueCurrency", Nothing) Then
                Dim currency = field.GetProperty("valueCurrency")
                If currency.TryGetProperty("amount", Nothing) Then
                    Return (Convert.ToDecimal(currency.GetProperty("amount").GetDouble()), conf)
                End If
            ElseIf field.TryGetProperty("content", Nothing) Then
                Dim strVal = field.GetProperty("content").GetString()
                Dim dec As Decimal
                If Decimal.TryParse(CleanNumber(strVal), dec) Then
                    Return (dec, conf)
                End If
            End If
        End If
        Return (Nothing, 0)
    End Function

    ''' <summary>
    ''' valueDate is parsed directly; otherwise the content text has its dots replaced by slashes
    ''' before Date.TryParse, so a dotted day, month and year can parse, in the field order of the
    ''' current culture. An unparseable value gives Nothing and 0 instead of throwing.
    ''' </summary>
    Private Function ExtractFieldDate(fields As JsonElement, fieldName As String) As (Date?, Double)
        If fields.TryGetProperty(fieldName, Nothing) Then
            Dim field = fields.GetProperty(fieldName)
            Dim conf As Double = 95 ' Default confidence
            If field.TryGetProperty("confidence", Nothing) Then
                conf = Math.Round(field.GetProperty("confidence").GetDouble() * 100, 1)
            End If
            If field.TryGetProperty("valueDate", Nothing) Then
                Dim dateStr = field.GetProperty("valueDate").GetString()
                Dim parsed As Date
                If Date.TryParse(dateStr, parsed) Then
                    Return (parsed, conf)
                End If
            ElseIf field.TryGetProperty("content", Nothing) Then
                Dim dateStr = field.GetProperty("content").GetString()
                Dim parsed As Date
                If Date.TryParse(dateStr.Replace(".", "/"), parsed) Then
                    Return (parsed, conf)
                End If
            End If
        End If
        Return (Nothing, 0)
    End Function

    ''' <summary>
    ''' Tests Azure Document Intelligence credentials by listing document models.
    ''' </summary>
    Public Shared Async Function TestConnectionAsync(endpoint As String, apiKey As String) As Task(Of (Boolean, String))
        ' Blank inputs are rejected before any request is made, and the returned text is a
        ' user-facing message.
        If String.IsNullOrWhiteSpace(endpoint) Then Return (False, "Azure Endpoint URL cannot be empty.")
        If String.IsNullOrWhiteSpace(apiKey) Then Return (False, "Azure API Key cannot be empty.")

        Try
            ' Trailing slashes are trimmed so the appended path does not produce a double slash.
            Dim cleanEndpoint = endpoint.Trim().TrimEnd("/"c)
            ' A successful GET on the model list shows that both the endpoint and the key are
            ' accepted.
            Dim url = $"{cleanEndpoint}/documentintelligence/documentModels?api-version=2024-02-29-preview"

            Using client As New System.Net.Http.HttpClient()
                client.Timeout = TimeSpan.FromSeconds(15)
                client.DefaultRequestHeaders.Add("Ocp-Apim-Subscription-Key", apiKey.Trim())

                Dim response = Await client.GetAsync(url)
                If response.IsSuccessStatusCode Then
                    Return (True, "Azure Document Intelligence connection successful!")
                Else
                    ' Fallback check: some older resources may not support 2024-02-29-preview, try 2023-07-31
                    Dim fallbackUrl = $"{cleanEndpoint}/formrecognizer/documentModels?api-version=2023-07-31"
                    ' The older formrecognizer route is tried after any non-success status, not
                    ' only 404.
                    Dim fallbackResponse = Await client.GetAsync(fallbackUrl)
                    If fallbackResponse.IsSuccessStatusCode Then
                        Return (True, "Azure Document Intelligence (v2023-07-31) connection successful!")
                    End If

                    ' The failure message reports the status and body of the first request, not of
                    ' the fallback one.
                    Dim respBody = Await response.Content.ReadAsStringAsync()
                    Return (False, $"Azure returned status {CInt(response.StatusCode)} ({response.StatusCode}): {respBody}")
                End If
            End Using
        Catch ex As Exception
            ' Any exception, such as a bad URL, DNS failure or the 15-second timeout, is returned
            ' as a failed tuple, so callers only need to check the Boolean.
            Return (False, $"Connection error: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Analyzes a PDF/Image file using the Azure Document Intelligence prebuilt-invoice model.
    ''' Polls for completion and returns extracted InvoiceImportResult.
    ''' </summary>
    Public Async Function AnalyzeInvoiceAsync(filePath As String) As Task(Of InvoiceImportResult)
        ' The file has to exist before credentials are checked or any bytes are read.
        If Not File.Exists(filePath) Then
            Throw New FileNotFoundException($"Invoice file not found: {filePath}")
        End If

        Dim endpoint = GetEndpoint().Trim().TrimEnd("/"c)
        Dim apiKey = GetApiKey().Trim()
        Dim modelId = GetModelId().Trim()

        If String.IsNullOrWhiteSpace(endpoint) OrElse String.IsNullOrWhiteSpace(apiKey) Then
            Throw New InvalidOperationException("Azure Document Intelligence credentials are not configured. Please open Azure AI Config and enter your Endpoint and Key.")
        End If

        ' Read raw bytes
        Dim bytes = Await File.ReadAllBytesAsync(filePath)
        Dim ext = Path.GetExtension(filePath).ToLower()
        ' The content type follows the lower-cased extension; any extension not listed is sent as
        ' PDF.
        Dim contentType = "application/pdf"
        If ext = ".jpg" OrElse ext = ".jpeg" Then contentType = "image/jpeg"
        If ext = ".png" Then contentType = "image/png"
        If ext = ".tif" OrElse ext = ".tiff" Then contentType = "image/tiff"

        ' Construct API request URLs (using 2024-02-29-preview API version)
        Dim postUrl = $"{endpoint}/documentintelligence/documentModels/{modelId}:analyze?api-version=2024-02-29-preview"

        ' Filled from the Operation-Location header of the submit response and then used for every
        ' poll.
        Dim operationUrl As String = ""

        Using client As New HttpClient()
            ' The two-minute timeout applies to each request sent through this client, including
            ' every poll.
            client.Timeout = TimeSpan.FromMinutes(2)

            Using content As New ByteArrayContent(bytes)
                content.Headers.ContentType = New MediaTypeHeaderValue(contentType)

                ' Submit Analysis Job
                Using request As New HttpRequestMessage(HttpMethod.Post, postUrl)
                    request.Headers.Add("Ocp-Apim-Subscription-Key", apiKey)
                    request.Content = content

                    Dim response = Await client.SendAsync(request)

                    ' If 2024 API version isn't available (Not Found), retry with standard 2023 API version
                    If response.StatusCode = Net.HttpStatusCode.NotFound Then
                        ' Only a 404 triggers the older route. A new request and a new
                        ' ByteArrayContent are built because an HttpRequestMessage that has
                        ' already been sent cannot be sent again.
                        Dim fallbackUrl = $"{endpoint}/formrecognizer/documentModels/{modelId}:analyze?api-version=2023-07-31"
                        Using requestFallback As New HttpRequestMessage(HttpMethod.Post, fallbackUrl)
                            Using contentFallback As New ByteArrayContent(bytes)
                                contentFallback.Headers.ContentType = New MediaTypeHeaderValue(contentType)
                                requestFallback.Headers.Add("Ocp-Apim-Subscription-Key", apiKey)
                                requestFallback.Content = contentFallback
                                response = Await client.SendAsync(requestFallback)
                            End Using
                        End Using
                    End If

                    ' The analyze call normally answers 202 Accepted; 200 is also let through, but
                    ' either way the Operation-Location header is required below.
                    If response.StatusCode <> Net.HttpStatusCode.Accepted AndAlso response.StatusCode <> Net.HttpStatusCode.OK Then
                        Dim errBody = Await response.Content.ReadAsStringAsync()
                        Throw New Exception($"Azure Document Intelligence submission failed ({response.StatusCode}): {errBody}")
                    End If

                    ' HTTP 202 Accepted returns an "Operation-Location" header containing the polling URL
                    If response.Headers.Contains("Operation-Location") Then
                        ' Only the first value of the header is used as the polling URL.
                        operationUrl = response.Headers.GetValues("Operation-Location").FirstOrDefault()
                    Else
                        Throw New Exception("Azure did not return an Operation-Location header.")
                    End If
                End Using
            End Using

            ' Poll for result (up to 60 attempts)
            Dim maxRetries = 60
            Dim attempt = 0
            Dim jsonResponse As String = ""
            Dim succeeded As Boolean = False

            ' The delay comes before each poll, so the first status check happens 1.2 seconds
            ' after submission, and 60 attempts add up to at least 72 seconds of waiting plus
            ' request time.
            Do While attempt < maxRetries
                Await Task.Delay(1200) ' Poll every 1.2 seconds
                attempt += 1

                Using pollingRequest As New HttpRequestMessage(HttpMethod.Get, operationUrl)
                    pollingRequest.Headers.Add("Ocp-Apim-Subscription-Key", apiKey)

                    Dim pollingResponse = Await client.SendAsync(pollingRequest)
                    ' A non-success poll response ends the analysis immediately instead of being
                    ' retried.
                    If Not pollingResponse.IsSuccessStatusCode Then
                        Dim errBody = Await pollingResponse.Content.ReadAsStringAsync()
                        Throw New Exception($"Failed to poll Azure operation ({pollingResponse.StatusCode}): {errBody}")
                    End If

                    jsonResponse = Await pollingResponse.Content.ReadAsStringAsync()

                    ' Check status property
                    Using doc = JsonDocument.Parse(jsonResponse)
                        Dim statusElement = doc.RootElement
                        If statusElement.TryGetProperty("status", Nothing) Then
                            ' Status is compared in lower case; any value other than succeeded or
                            ' failed, such as a job still running, leads to another poll.
                            Dim status = statusElement.GetProperty("status").GetString().ToLower()
                            If status = "succeeded" Then
                                succeeded = True
                                ' Leaving the loop here keeps jsonResponse holding the succeeded
                                ' payload, which is the JSON parsed at the end.
                                Exit Do
                            ElseIf status = "failed" Then
                                Dim errorMsg = "Azure analysis failed."
                                If statusElement.TryGetProperty("error", Nothing) Then
                                    ' The error object's raw JSON text is appended to the message.
                                    errorMsg &= " " & statusElement.GetProperty("error").ToString()
                                End If
                                Throw New Exception(errorMsg)
                            End If
                        End If
                    End Using
                End Using
            Loop

            ' Reached only when every attempt saw a non-final status.
            If Not succeeded Then
                Throw New TimeoutException("Azure Document Intelligence analysis timed out after 60 seconds.")
            End If

            ' Parse and return result
            Return ParseAzureResultJson(jsonResponse, filePath)
        End Using
    End Function

End Class

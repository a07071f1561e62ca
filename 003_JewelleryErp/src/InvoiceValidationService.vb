' Checks a parsed InvoiceImportResult and returns its findings as a list of ValidationMessageDto
' instead of throwing, so an empty list means no check fired. It tests both GSTINs against one
' pattern and uses their first two characters to decide between same-state and interstate tax
' rules. It then walks the items for weight, classification and purity problems while summing
' their amounts, and compares that sum and the tax lines to the summary totals within fixed
' tolerances.
Imports System.Text.RegularExpressions

Public Class InvoiceValidationService
    Public Shared Function ValidateInvoice(ByVal result As InvoiceImportResult) As List(Of ValidationMessageDto)
        Dim messages As New List(Of ValidationMessageDto)
        ' Matches 15 characters: two digits, five letters, four digits, a letter, a 1-9 digit or
        ' letter, a literal Z, then a digit or letter. IgnoreCase also admits lowercase input,
        ' including a lowercase z.
        Dim gstRegex As New Regex("^[0-9]{2}[A-Z]{5}[0-9]{4}[A-Z]{1}[1-9A-Z]{1}Z[0-9A-Z]{1}$", RegexOptions.IgnoreCase)
        
        ' A missing field object becomes an empty string through ?. and If, so null and blank
        ' GSTINs both take the first branch.
        Dim sGSTIN = If(result.Supplier.SupplierGSTIN?.Value, "").Trim()
        If String.IsNullOrEmpty(sGSTIN) OrElse sGSTIN = "Needs Manual Check" Then
            messages.Add(New ValidationMessageDto("SupplierGSTIN", "Supplier GSTIN is missing or invalid.", False))
        ElseIf Not gstRegex.IsMatch(sGSTIN) Then
            messages.Add(New ValidationMessageDto("SupplierGSTIN", "Supplier GSTIN does not match Indian GSTIN format.", False))
        End If

        Dim cGSTIN = If(result.Customer.CustomerGSTIN?.Value, "").Trim()
        If String.IsNullOrEmpty(cGSTIN) OrElse cGSTIN = "Needs Manual Check" Then
            messages.Add(New ValidationMessageDto("CustomerGSTIN", "Customer GSTIN is missing or invalid.", False))
        ElseIf Not gstRegex.IsMatch(cGSTIN) Then
            messages.Add(New ValidationMessageDto("CustomerGSTIN", "Customer GSTIN does not match Indian GSTIN format.", False))
        End If

        ' Stays True unless both GSTINs match the format, so the tax-type checks
        ' below then assume a same-state invoice.
        Dim sameState As Boolean = True
        ' Both GSTINs must pass the pattern before their two-character prefixes are compared as
        ' state codes. For example, prefixes 32 and 29 make the invoice interstate.
        If gstRegex.IsMatch(sGSTIN) AndAlso gstRegex.IsMatch(cGSTIN) Then
            Dim sCode = sGSTIN.Substring(0, 2)
            Dim cCode = cGSTIN.Substring(0, 2)
            If sCode <> cCode Then
                sameState = False
            End If
        End If

        Dim itemsTaxableSum As Decimal = 0
        For i = 0 To result.Items.Count - 1
            Dim item = result.Items(i)
            ' Counts by position in Items starting at 1, not by the item's SlNo.
            Dim lineMarker = $"Line #{i + 1}"

            Dim gw = item.GrossWeight.Value
            Dim nw = item.NetWeight.Value
            If gw < nw Then
                messages.Add(New ValidationMessageDto("GrossWeight", $"{lineMarker}: Gross Weight ({gw:F3}) cannot be less than Net Weight ({nw:F3}).", False))
            End If

            ' UNKNOWN is the parser's marker for an unclassified item or purity, so one line can
            ' add up to four messages across the Item, Purity and Barcode checks.
            If item.Item.Value = "UNKNOWN" Then
                messages.Add(New ValidationMessageDto("Item", $"{lineMarker}: Item type not found (contains '{item.Description.Value}').", True))
                messages.Add(New ValidationMessageDto("Item", $"{lineMarker}: Manual item classification required before barcode split.", True))
            End If

            If item.Purity.Value = "UNKNOWN" Then
                messages.Add(New ValidationMessageDto("Purity", $"{lineMarker}: Purity not mentioned.", True))
            End If

            If item.Item.Value = "UNKNOWN" OrElse item.Purity.Value = "UNKNOWN" Then
                messages.Add(New ValidationMessageDto("Barcode", $"{lineMarker}: Barcode cannot be generated directly from this invoice.", True))
            End If

            itemsTaxableSum += item.Amount.Value
        Next

        Dim taxableAmt = result.TaxSummary.TaxableAmount.Value
        ' Allows 2.00 of drift: 73440.00 against items summing to 73441.50 passes, but against
        ' 73442.50 it is reported.
        If Math.Abs(taxableAmt - itemsTaxableSum) > 2.0D Then
            messages.Add(New ValidationMessageDto("TaxableAmount", $"Taxable amount ({taxableAmt:N2}) does not match sum of item amounts ({itemsTaxableSum:N2}).", False))
        End If

        Dim cgstAmt = result.TaxSummary.CGSTAmount.Value
        Dim sgstAmt = result.TaxSummary.SGSTAmount.Value
        Dim igstAmt = result.TaxSummary.IGSTAmount.Value
        ' Sums all three taxes whatever the state decision, so the final-amount check does not
        ' depend on the tax type.
        Dim totalTaxCheck As Decimal = cgstAmt + sgstAmt + igstAmt

        If sameState Then
            If igstAmt > 0 Then
                messages.Add(New ValidationMessageDto("IGSTAmount", "IGST detected on same-state purchase invoice. CGST + SGST should be used.", True))
            End If
            ' Tolerates a 1.00 gap, so 1101.60 and 1102.40 pass, while 1101.60 and 1103.00 do not.
            If Math.Abs(cgstAmt - sgstAmt) > 1.0D Then
                messages.Add(New ValidationMessageDto("CGSTAmount", "CGST and SGST amounts should be equal.", False))
            End If
        Else
            If cgstAmt > 0 OrElse sgstAmt > 0 Then
                messages.Add(New ValidationMessageDto("IGSTAmount", "CGST/SGST detected on interstate purchase invoice. IGST should be used.", True))
            End If
        End If

        Dim tcsAmt = result.TaxSummary.TCSAmount.Value
        Dim roundOffAmt = result.TaxSummary.RoundOff.Value
        Dim finalAmt = result.TaxSummary.FinalAmount.Value
        ' For example, taxable 73440.00 plus CGST and SGST of 1101.60 each, with no TCS or
        ' round-off, gives 75643.20. A stated final amount within 5.00 of that passes.
        Dim computedFinal As Decimal = taxableAmt + totalTaxCheck + tcsAmt + roundOffAmt

        If Math.Abs(finalAmt - computedFinal) > 5.0D Then
            messages.Add(New ValidationMessageDto("FinalAmount", $"Final Amount check mismatch. Sum of taxable, tax, TCS, & round-off ({computedFinal:N2}) differs from Final Amount ({finalAmt:N2}).", False))
        End If

        Return messages
    End Function
End Class

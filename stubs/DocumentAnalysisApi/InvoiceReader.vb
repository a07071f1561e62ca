' Part of the document-analysis stand-in (see Program.vb): finds, in the lines of an invoice's text, the
' fields the prebuilt invoice model answers and the item table, as labelled text: "Invoice No: X",
' "Invoice Date: dd.MM.yyyy", GSTINs (the one on a customer / buyer line or in the billed-to section is
' the customer's, the first other one the vendor's), "Address: ...", the taxable value, CGST / SGST /
' IGST amounts and the final amount, and a table whose header names a description column and whose
' cells are separated by "|" or by wide gaps. The vendor's name is the first line that is not a label.
Imports System.Globalization
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Public Class InvoiceReader

    Private Shared ReadOnly Gstin As New Regex("\b[0-9]{2}[A-Z]{5}[0-9]{4}[A-Z][1-9A-Z]Z[0-9A-Z]\b")
    Private Shared ReadOnly CustomerWords As New Regex("\b(customer|buyer|billed\s+to|bill\s+to|consignee|recipient)\b", RegexOptions.IgnoreCase)
    Private Shared ReadOnly CustomerHeader As New Regex("^(billed\s+to|bill\s+to|buyer|customer\s+details|details\s+of\s+(the\s+)?(buyer|customer|recipient))\b", RegexOptions.IgnoreCase)
    Private Shared ReadOnly Separator As New Regex("^[-=_*\s]+$")
    Private Const Amount As String = "\s*(?:\([^)]*\))?\s*[:\-]?\s*(?:rs\.?|inr|₹)?\s*(-?[0-9][0-9,]*(?:\.[0-9]+)?)"

    Private ReadOnly _lines As List(Of String)
    Private ReadOnly _tableStart As Integer = -1
    Private ReadOnly _table As New List(Of String())
    Private ReadOnly _customerFrom As Integer

    Public Sub New(lines As List(Of String))
        _lines = lines
        For i As Integer = 0 To lines.Count - 1
            Dim header = Cells(lines(i))
            ' Only the first line with three or more cells, one of them naming a description,
            ' particulars or item column, starts the table, and the rows straight after it with
            ' the same cell count belong to it. The service instead finds tables from the page
            ' layout.
            If header.Length >= 3 AndAlso header.Any(Function(c) Regex.IsMatch(c, "description|particulars|\bitem", RegexOptions.IgnoreCase)) Then
                _tableStart = i
                _table.Add(header)
                For j As Integer = i + 1 To lines.Count - 1
                    Dim row = Cells(lines(j))
                    If row.Length <> header.Length Then Exit For
                    _table.Add(row)
                Next
                Exit For
            End If
        Next
        _customerFrom = lines.FindIndex(Function(l) CustomerHeader.IsMatch(l))
        If _customerFrom < 0 Then _customerFrom = lines.Count
    End Sub

    ''' <summary>
    ''' A line's cells: split at "|" when it has one, else at runs of two or more spaces.
    ''' </summary>
    Private Shared Function Cells(line As String) As String()
        Dim parts = If(line.Contains("|"c), line.Split("|"c), Regex.Split(line, "\s{2,}"))
        Return parts.Select(Function(p) p.Trim()).ToArray()
    End Function

    Private Function IsTableLine(i As Integer) As Boolean
        Return _tableStart >= 0 AndAlso i >= _tableStart AndAlso i < _tableStart + _table.Count
    End Function

    Public Function TablesJson() As JsonArray
        Dim tables As New JsonArray()
        If _table.Count = 0 Then Return tables
        Dim cellsJson As New JsonArray()
        For r As Integer = 0 To _table.Count - 1
            For c As Integer = 0 To _table(r).Length - 1
                Dim cell As New JsonObject From {{"rowIndex", r}, {"columnIndex", c}, {"content", _table(r)(c)}}
                If r = 0 Then cell("kind") = "columnHeader"
                cellsJson.Add(cell)
            Next
        Next
        ' At most one table is returned here, and its cells carry no bounding regions or spans.
        ' The service lists every table it finds, with their positions.
        tables.Add(New JsonObject From {{"rowCount", _table.Count}, {"columnCount", _table(0).Length}, {"cells", cellsJson}})
        Return tables
    End Function

    Public Function InvoiceFieldsJson() As JsonObject
        Dim fields As New JsonObject()

        Dim vendorName = _lines.Take(_customerFrom).Select(Function(l, i) (l, i)).FirstOrDefault(
            Function(x) Not IsTableLine(x.i) AndAlso Not x.l.Contains(":"c) AndAlso Not Separator.IsMatch(x.l) AndAlso
                        Not Regex.IsMatch(x.l, "^(tax\s+)?invoice$|^bill\s+of\s+supply$", RegexOptions.IgnoreCase)).l
        If vendorName IsNot Nothing Then fields("VendorName") = Text(vendorName, vendorName, 0.9)

        For i As Integer = 0 To _lines.Count - 1
            For Each m As Match In Gstin.Matches(_lines(i))
                Dim key = If(i >= _customerFrom OrElse CustomerWords.IsMatch(_lines(i)), "CustomerTaxId", "VendorTaxId")
                If Not fields.ContainsKey(key) Then fields(key) = Text(m.Value, _lines(i), 0.95)
            Next
        Next

        Dim vendorAddress = FindLabel("address", 0, _customerFrom)
        If vendorAddress IsNot Nothing Then fields("VendorAddress") = Text(vendorAddress.Value.Item1, vendorAddress.Value.Item2, 0.9)
        Dim customerName = FindLabel("customer(?:\s+name)?|buyer(?:\s+name)?", 0, _lines.Count)
        If customerName Is Nothing AndAlso _customerFrom < _lines.Count Then
            Dim nameLine = _lines.Skip(_customerFrom + 1).FirstOrDefault(Function(l) Not l.Contains(":"c) AndAlso Not Separator.IsMatch(l))
            If nameLine IsNot Nothing Then customerName = (nameLine, nameLine)
        End If
        If customerName IsNot Nothing Then fields("CustomerName") = Text(customerName.Value.Item1, customerName.Value.Item2, 0.9)
        Dim customerAddress = FindLabel("address", _customerFrom, _lines.Count)
        If customerAddress IsNot Nothing Then fields("CustomerAddress") = Text(customerAddress.Value.Item1, customerAddress.Value.Item2, 0.9)

        Dim invoiceId = FindMatch("\b(?:invoice|bill)\s*(?:no\.?|number|#)\s*[:\-]?\s*([A-Za-z0-9][A-Za-z0-9/\-]*)")
        If invoiceId IsNot Nothing Then fields("InvoiceId") = Text(invoiceId.Value.Item1, invoiceId.Value.Item2, 0.95)
        Dim dateText = If(FindMatch("\b(?:invoice|bill)\s*date\s*[:\-]?\s*([0-9]{1,2}[./\-][0-9]{1,2}[./\-][0-9]{2,4})"),
                          FindMatch("\bdate[d]?\s*[:\-]?\s*([0-9]{1,2}[./\-][0-9]{1,2}[./\-][0-9]{2,4})"))
        Dim invoiceDate As DateTime
        If dateText IsNot Nothing AndAlso DateTime.TryParseExact(dateText.Value.Item1.Replace("."c, "/"c).Replace("-"c, "/"c),
                {"d/M/yyyy", "d/M/yy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, invoiceDate) Then
            fields("InvoiceDate") = New JsonObject From {{"type", "date"}, {"valueDate", invoiceDate.ToString("yyyy-MM-dd")},
                                                         {"content", dateText.Value.Item2}, {"confidence", 0.95}}
        End If

        Dim subTotal = FindAmount("taxable\s+value|taxable\s+amount|taxable|sub\s*-?\s*total")
        If subTotal IsNot Nothing Then fields("SubTotal") = Money(subTotal.Value.Item1, subTotal.Value.Item2)
        Dim taxes = {"cgst", "sgst", "igst"}.Select(Function(t) FindAmount(t)).Where(Function(t) t IsNot Nothing).ToList()
        If taxes.Count > 0 Then fields("TotalTax") = Money(taxes.Sum(Function(t) t.Value.Item1), String.Join(vbLf, taxes.Select(Function(t) t.Value.Item2)))
        Dim total = FindAmount("final\s+amount|grand\s+total|invoice\s+total|total\s+amount|net\s+amount|amount\s+payable")
        If total IsNot Nothing Then fields("InvoiceTotal") = Money(total.Value.Item1, total.Value.Item2)

        If _table.Count > 1 Then
            Dim header = _table(0)
            Dim col = Function(pattern As String) Array.FindIndex(header, Function(h) Regex.IsMatch(h, pattern, RegexOptions.IgnoreCase))
            Dim descCol = col("description|particulars|\bitem")
            Dim hsnCol = col("hsn|sac|code")
            Dim qtyCol = col("gross|gr\.?\s*wt|weight|qty|quantity")
            Dim rateCol = col("rate|price")
            Dim amountCol = col("amount|value")
            Dim items As New JsonArray()
            For Each row In _table.Skip(1)
                If row(descCol) = "" OrElse row(descCol).IndexOf("total", StringComparison.OrdinalIgnoreCase) >= 0 Then Continue For
                Dim item As New JsonObject From {{"Description", Text(row(descCol), row(descCol), 0.95)}}
                If hsnCol >= 0 Then item("ProductCode") = Text(row(hsnCol), row(hsnCol), 0.95)
                If qtyCol >= 0 AndAlso Number(row(qtyCol)).HasValue Then
                    item("Quantity") = New JsonObject From {{"type", "number"}, {"valueNumber", Number(row(qtyCol)).Value}, {"content", row(qtyCol)}, {"confidence", 0.95}}
                End If
                If rateCol >= 0 AndAlso Number(row(rateCol)).HasValue Then item("UnitPrice") = Money(Number(row(rateCol)).Value, row(rateCol))
                If amountCol >= 0 AndAlso Number(row(amountCol)).HasValue Then item("Amount") = Money(Number(row(amountCol)).Value, row(amountCol))
                items.Add(New JsonObject From {{"type", "object"}, {"valueObject", item}, {"content", String.Join(" ", row)}, {"confidence", 0.95}})
            Next
            fields("Items") = New JsonObject From {{"type", "array"}, {"valueArray", items}}
        End If
        Return fields
    End Function

    ''' <summary>
    ''' The text after "label:" on the first line from..to-1 (outside the table) that starts with the label.
    ''' </summary>
    Private Function FindLabel(label As String, fromLine As Integer, toLine As Integer) As (String, String)?
        For i As Integer = fromLine To Math.Min(toLine, _lines.Count) - 1
            If IsTableLine(i) Then Continue For
            Dim m = Regex.Match(_lines(i), "^(?:" & label & ")\s*[:\-]\s*(.+)$", RegexOptions.IgnoreCase)
            If m.Success Then Return (m.Groups(1).Value.Split("|"c)(0).Trim(), _lines(i))
        Next
        Return Nothing
    End Function

    Private Function FindMatch(pattern As String) As (String, String)?
        For i As Integer = 0 To _lines.Count - 1
            If IsTableLine(i) Then Continue For
            Dim m = Regex.Match(_lines(i), pattern, RegexOptions.IgnoreCase)
            If m.Success Then Return (m.Groups(1).Value, _lines(i))
        Next
        Return Nothing
    End Function

    Private Function FindAmount(label As String) As (Decimal, String)?
        Dim found = FindMatch("\b(?:" & label & ")\b" & Amount)
        If found Is Nothing OrElse Not Number(found.Value.Item1).HasValue Then Return Nothing
        Return (Number(found.Value.Item1).Value, found.Value.Item2)
    End Function

    Private Shared Function Number(text As String) As Decimal?
        Dim d As Decimal
        If Decimal.TryParse(Regex.Replace(text, "[^0-9.\-]", ""), NumberStyles.Number, CultureInfo.InvariantCulture, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>
    ''' Confidence is a fixed figure in this stub, where the service scores each field on its own.
    ''' </summary>
    Private Shared Function Text(value As String, content As String, confidence As Double) As JsonObject
        Return New JsonObject From {{"type", "string"}, {"valueString", value}, {"content", content}, {"confidence", confidence}}
    End Function

    Private Shared Function Money(value As Decimal, content As String) As JsonObject
        ' The currency code is always INR in this stub, while the service derives it from the
        ' document.
        Return New JsonObject From {{"type", "currency"},
                                    {"valueCurrency", New JsonObject From {{"amount", value}, {"currencyCode", "INR"}}},
                                    {"content", content}, {"confidence", 0.95}}
    End Function

End Class

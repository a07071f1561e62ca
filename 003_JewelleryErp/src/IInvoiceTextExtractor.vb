' Produces invoice text for the invoice parser through one interface with two implementations.
' PdfTextExtractor never opens the file. After a one-second delay it picks one of two fixed
' invoice texts by the lowercased file name and builds it line by line. OcrImageExtractor forwards
' to a new PdfTextExtractor, so an image and a PDF with the same name yield identical text. No
' state is shared between calls.
Imports System.IO
Imports System.Text

''' <summary>
''' Reads the text of an invoice file (PDF or scanned image) for the invoice parser.
''' </summary>
Public Interface IInvoiceTextExtractor
    Function ExtractTextAsync(filePath As String) As Task(Of String)
End Interface

Public Class PdfTextExtractor
    Implements IInvoiceTextExtractor

    Public Async Function ExtractTextAsync(filePath As String) As Task(Of String) Implements IInvoiceTextExtractor.ExtractTextAsync
        ' Every call waits about one second before producing text, whichever branch is taken.
        Await Task.Delay(1000) ' Simulated fast PDF text scanning

        ' Taking the name without folder or extension and lowercasing it makes the match
        ' case-insensitive and blind to directory names. For example, C:\mine\a.pdf gives "a" and
        ' falls to the generic branch.
        Dim fileName = Path.GetFileNameWithoutExtension(filePath).ToLower()

        Dim sb As New StringBuilder()
        ' 1. Mock output for "metal_mine_invoice.pdf" (Gold/Tax/Kerala invoice)
        ' This invoice includes the target test clauses: place of supply kerala, transportation, reverse charge, TCS.
        If fileName.Contains("metal") OrElse fileName.Contains("mine") OrElse fileName.Contains("sample") Then
            ' This branch is reached when the name contains metal, mine or sample anywhere; for
            ' example, "Sample_01" becomes "sample_01" and matches.
            sb.AppendLine("METAL MINE")
            sb.AppendLine("GSTIN: 32AAAPX0000X1Z1")
            sb.AppendLine("Address: Door No. X/24, Gold Complex, Thrissur, Kerala")
            sb.AppendLine("Contact: +91 9876543210  | Email: billing@supplier.example")
            sb.AppendLine("------------------------------------------------------------")
            sb.AppendLine("TAX INVOICE")
            sb.AppendLine("Invoice No: GS/26/1012")
            sb.AppendLine("Invoice Date: 03.06.2026")
            sb.AppendLine("IRN: 8a7f9b0c2e3f4a5b6c7d8e9f0a1b2c3d4e5f6g7h8i9j0k1l2m3n4o5p6q7r8s9t")
            sb.AppendLine("Place of Supply: Kerala (32)") ' Clause: "place of supply"
            sb.AppendLine("Transportation Mode: ROAD")     ' Clause: "transportation"
            sb.AppendLine("Reverse Charge: NO")            ' Clause: "reverse charge %"
            sb.AppendLine("Payment Mode: CREDIT")
            sb.AppendLine("------------------------------------------------------------")
            sb.AppendLine("BILLED TO / CUSTOMER DETAILS:")
            sb.AppendLine("T T DRAROTOR JEWELLERY")
            sb.AppendLine("Address: Drarotor Building, High Road, Thrissur, Kerala")
            sb.AppendLine("Customer GSTIN: 32AAAFX0000X1Z2")
            sb.AppendLine("Customer State: Kerala  | State Code: 32")
            sb.AppendLine("------------------------------------------------------------")
            ' Item rows below use the same pipe-separated column order as this header row.
            sb.AppendLine("SlNo | Description | HSN Code | Gross Wt | Net Wt | Rate/gm | Stone Charge | Amount")
            sb.AppendLine("1 | GOLD ORNAMENTS | 71131910 | 209.940 | 209.940 | 14647.64 | 0.00 | 3075124.66")
            sb.AppendLine("------------------------------------------------------------")
            sb.AppendLine("TAX SUMMARY:")
            sb.AppendLine("Taxable Value: 3075124.66")
            ' 46126.87 is 1.5% of the taxable 3075124.66, rounded to two decimals, and SGST
            ' repeats the same figure.
            sb.AppendLine("CGST (1.5%): 46126.87")        ' Clause: "C G S T / 2"
            sb.AppendLine("SGST (1.5%): 46126.87")        ' Clause: "S G S T / 2"
            sb.AppendLine("IGST (0%): 0.00")             ' Clause: "I G S T / 2"
            sb.AppendLine("TCS (0.1%): 3075.12")         ' Clause: "TCS"
            sb.AppendLine("Round Off: -0.12")
            sb.AppendLine("Final Amount: 3167378.40")
            sb.AppendLine("------------------------------------------------------------")

        Else
            ' Default generic mock invoice
            sb.AppendLine("GENERIC SUPPLIER LTD")
            sb.AppendLine("GSTIN: 32ABCDE1234F1Z5")
            sb.AppendLine("Invoice No: GEN-88712")
            sb.AppendLine("Invoice Date: 03.07.2026")
            sb.AppendLine("Customer: T T DRAROTOR JEWELLERY")
            sb.AppendLine("Customer GSTIN: 32AAAFX0000X1Z2")
            sb.AppendLine("------------------------------------------------------------")
            ' The amount equals net weight times rate: 10.200 × 7200.00 = 73440.00. Unlike the
            ' other branch, no column header line precedes this row.
            sb.AppendLine("1 | 22KT GOLD RING | 71131910 | 10.500 | 10.200 | 7200.00 | 0.00 | 73440.00")
            sb.AppendLine("------------------------------------------------------------")
            sb.AppendLine("Taxable: 73440.00")
            sb.AppendLine("CGST (1.5%): 1101.60")
            sb.AppendLine("SGST (1.5%): 1101.60")
            ' 75643.20 = 73440.00 + 1101.60 + 1101.60.
            sb.AppendLine("Final Amount: 75643.20")
        End If

        ' Every line, including the last, ends with Environment.NewLine from AppendLine.
        Return sb.ToString()
    End Function

End Class

Public Class OcrImageExtractor
    Implements IInvoiceTextExtractor

    Public Async Function ExtractTextAsync(filePath As String) As Task(Of String) Implements IInvoiceTextExtractor.ExtractTextAsync
        ' Simulate with PDF mock info
        Dim pdfExtractor As New PdfTextExtractor()
        ' Awaiting the PDF path means images take the same one-second delay and get text chosen by
        ' file name, not by image content.
        Return Await pdfExtractor.ExtractTextAsync(filePath)
    End Function

End Class

' Builds a narrow PDF slip for pending scheme collection rows using iTextSharp, saves it in a temp
' folder, and hands the file to ExecutePrint. PrintTrialSlip lays out, top to bottom, a header, a
' date/staff table, a three-column item table with one row per item, a grand total and a footer.
' The page height grows with the item count. ExecutePrint chooses a printer from the saved
' settings and either prints through headless Edge or opens the file in a viewer window, falling
' back to the system's default handler. Both routines swallow exceptions, so the only failure
' signal a caller gets is an empty path.
#Region "Imports"

Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO
Imports System.Diagnostics

#End Region

Public Module SchemeTrialThermalPrintHelper

#Region "Public API"

    ''' <summary>Generate and print a trial (pending) scheme collection slip on thermal printer</summary>
    Public Function PrintTrialSlip(tid As Integer, branch As String, smanCode As String, smanName As String, createdBy As String, items As List(Of SchemeTrialRowModel)) As String
        Try
            ' A non-positive tid or a null or empty list returns "" before any file is created.
            ' Callers can only tell failure from success by this empty string.
            If tid <= 0 OrElse items Is Nothing OrElse items.Count = 0 Then Return String.Empty

            ' Every slip lands in one folder under the user's temp path. Nothing here deletes old
            ' slips, so each call adds a file.
            Dim billsDir = Path.Combine(Path.GetTempPath(), "JewelleryErp_ThermalReceipts")
            If Not Directory.Exists(billsDir) Then Directory.CreateDirectory(billsDir)

            ' The timestamp has one-second resolution. Two slips for the same tid within the same
            ' second get the same name, and FileMode.Create overwrites the first one.
            Dim pdfPath = Path.Combine(billsDir, $"SchemeTrial_{tid}_{DateTime.Now:yyyyMMdd_HHmmss}.pdf")

            Dim baseHeight As Single = 280.0F
            Dim itemHeight As Single = 42.0F
            ' The height is estimated as 280 points plus 42 per row, with a minimum of 320. For
            ' example, 5 items give 280 + 210 = 490 points. If the rows need more room than this,
            ' iText continues on another page of the same size.
            Dim estimatedHeight As Single = baseHeight + (items.Count * itemHeight)
            Dim pageSize As New Rectangle(226.0F, Math.Max(estimatedHeight, 320.0F))
            ' The margins are 8 points left and right and 10 points top and bottom, inside a
            ' 226-point width.
            Dim doc As New Document(pageSize, 8.0F, 8.0F, 10.0F, 10.0F)
            Using stream As New FileStream(pdfPath, FileMode.Create, FileAccess.Write)
                ' The writer must be attached before Open. doc.Close, further down, must run
                ' inside this Using so the PDF is completed before the stream is disposed.
                PdfWriter.GetInstance(doc, stream)
                doc.Open()

                Dim shopFont As New Font(Font.HELVETICA, 11.0F, Font.BOLD, BaseColor.BLACK)
                Dim branchFont As New Font(Font.HELVETICA, 8.0F, Font.NORMAL, BaseColor.DarkGray)
                Dim titleFont As New Font(Font.HELVETICA, 8.5F, Font.BOLD, BaseColor.BLACK)
                Dim trialNoFont As New Font(Font.HELVETICA, 13.0F, Font.BOLD, BaseColor.BLACK)
                Dim smallFont As New Font(Font.HELVETICA, 8.0F, Font.NORMAL, BaseColor.BLACK)
                Dim tinyFont As New Font(Font.HELVETICA, 7.5F, Font.NORMAL, BaseColor.GRAY)

                ' Shop name
                Dim shopPara As New Paragraph("SUNRISE GEMS & JEWELS", shopFont) With {.Alignment = Element.ALIGN_CENTER}
                doc.Add(shopPara)
                ' A blank or null branch falls back to a fixed label; otherwise the branch is
                ' trimmed and upper-cased.
                Dim branchName = If(Not String.IsNullOrWhiteSpace(branch), branch.Trim().ToUpper(), "SHOWROOM POS")
                Dim branchPara As New Paragraph(branchName, branchFont) With {.Alignment = Element.ALIGN_CENTER, .SpacingAfter = 4.0F}
                doc.Add(branchPara)

                doc.Add(New Paragraph("--------------------------------------------------", tinyFont) With {.Alignment = Element.ALIGN_CENTER})

                Dim titlePara As New Paragraph("SCHEME COLLECTION TRIAL SLIP", titleFont) With {.Alignment = Element.ALIGN_CENTER}
                doc.Add(titlePara)

                ' Trial no
                Dim trialNoPara As New Paragraph($"TRIAL NO : #{tid}", trialNoFont) With {.Alignment = Element.ALIGN_CENTER, .SpacingAfter = 4.0F}
                doc.Add(trialNoPara)

                ' Date & time
                Dim infoTable As New PdfPTable(2) With {.WidthPercentage = 100}
                infoTable.SetWidths({50.0F, 50.0F})
                ' DateTime.Now is read separately here, for the time cell and for the file name,
                ' so these values can differ when a minute boundary passes between the reads.
                Dim dateCell As New PdfPCell(New Phrase($"Date: {DateTime.Now:dd-MMM-yyyy}", smallFont)) With {.Border = 0, .HorizontalAlignment = Element.ALIGN_LEFT}
                Dim timeCell As New PdfPCell(New Phrase($"Time: {DateTime.Now:hh:mm tt}", smallFont)) With {.Border = 0, .HorizontalAlignment = Element.ALIGN_RIGHT}
                infoTable.AddCell(dateCell)
                infoTable.AddCell(timeCell)

                ' Staff / By info
                Dim staffDisplayName = If(Not String.IsNullOrEmpty(smanCode), $"{smanCode} {smanName}".Trim(), If(Not String.IsNullOrEmpty(smanName), smanName, "COUNTER"))
                ' If the staff code is non-empty, code and name are joined and trimmed, so a
                ' missing name leaves just the code. If there is no code, the name is used, and
                ' with neither the slip shows "COUNTER".
                Dim staffCell As New PdfPCell(New Phrase($"Staff: {staffDisplayName}", smallFont)) With {.Border = 0, .HorizontalAlignment = Element.ALIGN_LEFT}
                ' createdBy is printed as given; null or empty leaves just "By: ".
                Dim byCell As New PdfPCell(New Phrase($"By: {createdBy}", smallFont)) With {.Border = 0, .HorizontalAlignment = Element.ALIGN_RIGHT}
                infoTable.AddCell(staffCell)
                infoTable.AddCell(byCell)
                doc.Add(infoTable)

                doc.Add(New Paragraph("--------------------------------------------------", tinyFont) With {.Alignment = Element.ALIGN_CENTER})

                ' Items table
                Dim itemsTable As New PdfPTable(3) With {.WidthPercentage = 100}
                ' The widths are relative: 14, 56 and 30 parts of the full page width.
                itemsTable.SetWidths({14.0F, 56.0F, 30.0F})
                Dim headerBorderOptions As Single = 0.5F
                Dim headerCellSl As New PdfPCell(New Phrase("Sl", titleFont)) With {.Border = 0, .BorderWidthBottom = headerBorderOptions, .HorizontalAlignment = Element.ALIGN_LEFT}
                Dim headerCellName As New PdfPCell(New Phrase("Customer / Scheme", titleFont)) With {.Border = 0, .BorderWidthBottom = headerBorderOptions, .HorizontalAlignment = Element.ALIGN_LEFT}
                Dim headerCellAmt As New PdfPCell(New Phrase("Amount", titleFont)) With {.Border = 0, .BorderWidthBottom = headerBorderOptions, .HorizontalAlignment = Element.ALIGN_RIGHT}
                itemsTable.AddCell(headerCellSl)
                itemsTable.AddCell(headerCellName)
                itemsTable.AddCell(headerCellAmt)

                For Each row In items
                    ' A PdfPTable fills cells left to right and wraps every three cells, so
                    ' exactly three AddCell calls per item keep each row aligned.
                    Dim slCell As New PdfPCell(New Phrase(row.Sl.ToString(), smallFont)) With {.Border = 0, .HorizontalAlignment = Element.ALIGN_LEFT, .PaddingTop = 3.0F}

                    ' Wrap customer name, status, and scheme no in a Paragraph for a clean layout
                    Dim p As New Paragraph()
                    ' vbCrLf breaks lines inside the single cell, stacking the bold name above the
                    ' detail lines.
                    p.Add(New Chunk(row.Name & vbCrLf, titleFont))

                    Dim statusStr = If(row.IsNewJoin, "[NEW JOIN]", "[EXISTING]")
                    ' Chitno is shown when it is non-empty; otherwise Schno is used.
                    Dim disNo = If(Not String.IsNullOrEmpty(row.Chitno), row.Chitno, row.Schno)
                    p.Add(New Chunk($"{statusStr} {disNo} (Inst: {row.InstNo})" & vbCrLf, tinyFont))
                    p.Add(New Chunk($"Mode: {row.PaymentMode}", tinyFont))
                    If Not String.IsNullOrEmpty(row.PaymentDetails) Then
                        p.Add(New Chunk($" | Ref: {row.PaymentDetails}", tinyFont))
                    End If

                    Dim nameCell As New PdfPCell(p) With {.Border = 0, .HorizontalAlignment = Element.ALIGN_LEFT, .PaddingTop = 3.0F}
                    ' N2 uses the current culture's grouping and decimal separators, always with
                    ' two decimals.
                    Dim amtCell As New PdfPCell(New Phrase(row.Emi.ToString("N2"), titleFont)) With {.Border = 0, .HorizontalAlignment = Element.ALIGN_RIGHT, .PaddingTop = 3.0F}
                    itemsTable.AddCell(slCell)
                    itemsTable.AddCell(nameCell)
                    itemsTable.AddCell(amtCell)
                Next
                doc.Add(itemsTable)
                doc.Add(New Paragraph("--------------------------------------------------", tinyFont) With {.Alignment = Element.ALIGN_CENTER})

                ' Summary table for grand total
                Dim totalCollectionValue As Decimal = items.Sum(Function(x) x.Emi)
                Dim summaryTable As New PdfPTable(2) With {.WidthPercentage = 100}
                summaryTable.SetWidths({50.0F, 50.0F})
                Dim totalLabelCell As New PdfPCell(New Phrase($"Total Items: {items.Count}", titleFont)) With {.Border = 0, .HorizontalAlignment = Element.ALIGN_LEFT}
                Dim totalAmountCell As New PdfPCell(New Phrase($"₹ {totalCollectionValue:N2}", trialNoFont)) With {.Border = 0, .HorizontalAlignment = Element.ALIGN_RIGHT}
                summaryTable.AddCell(totalLabelCell)
                summaryTable.AddCell(totalAmountCell)
                doc.Add(summaryTable)

                doc.Add(New Paragraph("==================================================", tinyFont) With {.Alignment = Element.ALIGN_CENTER})

                ' Footer message
                Dim msg1 As New Paragraph("** PLEASE PRESENT SLIP AT CASH COUNTER **", titleFont) With {.Alignment = Element.ALIGN_CENTER}
                Dim msg2 As New Paragraph("Confirm this trial to complete billing & get receipt", tinyFont) With {.Alignment = Element.ALIGN_CENTER}
                Dim msg3 As New Paragraph("Thank You!", tinyFont) With {.Alignment = Element.ALIGN_CENTER, .SpacingBefore = 4.0F}

                doc.Add(msg1)
                doc.Add(msg2)
                doc.Add(msg3)

                ' Close writes the finished PDF before the Using releases the stream, which has to
                ' happen before ExecutePrint opens the file below.
                doc.Close()
            End Using

            ' Direct Print
            ExecutePrint(pdfPath)
            ' The path is returned even if printing failed, because ExecutePrint reports nothing
            ' back.
            Return pdfPath

        Catch ex As Exception
            ' Any error during layout or writing is discarded and shows up only as the empty
            ' return.
            Return String.Empty
        End Try
    End Function

#End Region


    Private Sub ExecutePrint(ByVal pdfPath As String)
        ' The outer Catch discards every error, including a failure to load settings or start a
        ' process, so printing problems never reach PrintTrialSlip.
        Try
            Dim settings = PrinterSettingsManager.GetSettings()
            ' The thermal printer is preferred; the report printer is used only when no thermal
            ' printer name is set.
            Dim targetPrinter = If(Not String.IsNullOrWhiteSpace(settings.ThermalPrinter), settings.ThermalPrinter, settings.ReportPrinter)
            ' Direct printing happens only when it is enabled and a printer name was resolved.
            ' Otherwise control drops to the viewer below.
            If settings.DirectPrint AndAlso Not String.IsNullOrWhiteSpace(targetPrinter) Then
                ' The two usual install folders are checked, the x86 one first. If neither exists,
                ' the code falls through to the viewer.
                Dim edgePath = "C:\Program Files (x86)\Microsoft\Edge\Application\msedge.exe"
                If Not File.Exists(edgePath) Then edgePath = "C:\Program Files\Microsoft\Edge\Application\msedge.exe"
                If File.Exists(edgePath) Then
                    Dim cmd As New ProcessStartInfo With {
                        .FileName = edgePath,
                        .CreateNoWindow = True,
                        .WindowStyle = ProcessWindowStyle.Hidden,
                        .UseShellExecute = False
                    }
                    ' ArgumentList passes each item as one argument and quotes it as needed, so
                    ' printer names and paths containing spaces stay intact.
                    cmd.ArgumentList.Add("--headless")
                    cmd.ArgumentList.Add("--print-to-printer")
                    cmd.ArgumentList.Add($"--printer-name={targetPrinter}")
                    cmd.ArgumentList.Add(pdfPath)
                    ' The process is started and not waited on, so the method returns without
                    ' knowing whether the page printed.
                    Process.Start(cmd)
                    Return
                End If
            End If
            Try
                ' ShowDialog blocks the calling code until the user closes the viewer.
                Dim viewerWin = New PdfViewerWindow(pdfPath)
                viewerWin.ShowDialog()
            Catch
                ' If the viewer window cannot be created or shown, the PDF opens in whatever
                ' application the system associates with the file type.
                Process.Start(New ProcessStartInfo(pdfPath) With {.UseShellExecute = True})
            End Try
        Catch ex As Exception
        End Try
    End Sub
End Module

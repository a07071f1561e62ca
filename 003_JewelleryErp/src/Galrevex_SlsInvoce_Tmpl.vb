' Renders a sales invoice as an A4 PDF with iTextSharp and can send it to the printer through a
' temporary file. GenerateInvoice does all the drawing. It reads branch details and picks the logo
' and signature images, then writes each block as a table at a fixed absolute position: header,
' receiver and consignee, item rows, totals, tax summary, amount in words, signature and
' disclaimer, with the divider rules drawn last. GeneratePdf gives GenerateInvoice the
' SalesHeaderData and SalesRowData it needs, building them from the invoice, customer, totals and
' item parts of InvoicePrintData when the original objects are absent or of another type. Print
' calls GeneratePdf on a temp path and hands the file to the printer only when that returns True.
' PhraseCell builds the text cells and DrawLine draws the horizontal rules.
Imports System.Data.SqlTypes
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports QRCoder
Imports System.IO
Imports System.Windows

''' <summary>
''' Invoice template that draws the invoice on an A4 page at fixed positions; item rows past the
''' twelfth go on to further pages, with the totals on the last. GeneratePdf adapts
''' InvoicePrintData to this layout, and Print writes a temporary PDF and sends it to the printer.
''' </summary>
Public Class Galrevex_SlsInvoce_Tmpl
    Implements IInvoiceTemplate

    ''' <summary>
    ''' Writes the whole invoice to outputPath, creating the file or overwriting an existing one.
    ''' Each block is placed with WriteSelectedRows at y = doc.Top minus a fixed offset plus
    ''' logoYOffset, so blocks never push one another down, and a block taller than its slot runs
    ''' into the next one. On A4, doc.Top is 842 - 20 = 822, so an offset of 345 lands at 822 - 345
    ''' + 10 = 487. Only the branch and category lookups catch their own errors; font, image-writer
    ''' and file errors reach the caller.
    ''' </summary>
    Public Shared Sub GenerateInvoice(outputPath As String, header As SalesHeaderData, rows As List(Of SalesRowData))

        ' ── Branch details from branch master via BranchId ────────────────────
        Dim branchName As String = ""
        ' Every branch field starts empty, so a missing branch row or column still prints the
        ' fixed labels (such as "GSTIN : ") with nothing after them.
        Dim branchAddr1 As String = ""
        Dim branchAddr2 As String = ""
        Dim branchAddr3 As String = ""
        Dim branchPhone As String = ""
        Dim branchEmail As String = ""
        Dim branchGSTIN As String = ""
        Dim branchStateCode As String = ""
        Dim branchBankName As String = ""
        Dim branchBankBranch As String = ""
        Dim branchBankIFSC As String = ""
        Dim branchBankAcNo As String = ""
        Dim branchLogoBase64 As String = ""
        Dim branchSignatureBase64 As String = ""
        ' When True, the logo gets the larger box and is pinned to the top of the page, and the
        ' branch name line is left out of the centre details.
        Dim branchPrintLogoOnly As Boolean = False

        Try
            ' A field is copied only when its column exists, is not DBNull and is not empty, so a
            ' branch master without, for example, a BankName column leaves that field as "". An
            ' exception part-way through stops the reads after it, but fields already copied keep
            ' their values. A row of Nothing leaves every field empty.
            Dim bRow As DataRow = JewelleryErp.BranchHelper.GetBranchRow(header.BranchId)
            If bRow IsNot Nothing Then
                If bRow.Table.Columns.Contains("BranchName") AndAlso Not IsDBNull(bRow("BranchName")) AndAlso Not String.IsNullOrEmpty(bRow("BranchName").ToString()) Then branchName = bRow("BranchName").ToString()
                If bRow.Table.Columns.Contains("Address1") AndAlso Not IsDBNull(bRow("Address1")) AndAlso Not String.IsNullOrEmpty(bRow("Address1").ToString()) Then branchAddr1 = bRow("Address1").ToString()
                If bRow.Table.Columns.Contains("Address2") AndAlso Not IsDBNull(bRow("Address2")) AndAlso Not String.IsNullOrEmpty(bRow("Address2").ToString()) Then branchAddr2 = bRow("Address2").ToString()
                If bRow.Table.Columns.Contains("Address3") AndAlso Not IsDBNull(bRow("Address3")) AndAlso Not String.IsNullOrEmpty(bRow("Address3").ToString()) Then branchAddr3 = bRow("Address3").ToString()
                If bRow.Table.Columns.Contains("Phone") AndAlso Not IsDBNull(bRow("Phone")) AndAlso Not String.IsNullOrEmpty(bRow("Phone").ToString()) Then branchPhone = bRow("Phone").ToString()
                If bRow.Table.Columns.Contains("Email") AndAlso Not IsDBNull(bRow("Email")) AndAlso Not String.IsNullOrEmpty(bRow("Email").ToString()) Then branchEmail = bRow("Email").ToString()
                If bRow.Table.Columns.Contains("GSTIN") AndAlso Not IsDBNull(bRow("GSTIN")) AndAlso Not String.IsNullOrEmpty(bRow("GSTIN").ToString()) Then branchGSTIN = bRow("GSTIN").ToString()
                If bRow.Table.Columns.Contains("StateCode") AndAlso Not IsDBNull(bRow("StateCode")) AndAlso Not String.IsNullOrEmpty(bRow("StateCode").ToString()) Then branchStateCode = bRow("StateCode").ToString()
                If bRow.Table.Columns.Contains("LogoBase64") AndAlso Not IsDBNull(bRow("LogoBase64")) AndAlso Not String.IsNullOrEmpty(bRow("LogoBase64").ToString()) Then branchLogoBase64 = bRow("LogoBase64").ToString()
                If bRow.Table.Columns.Contains("SignatureBase64") AndAlso Not IsDBNull(bRow("SignatureBase64")) AndAlso Not String.IsNullOrEmpty(bRow("SignatureBase64").ToString()) Then branchSignatureBase64 = bRow("SignatureBase64").ToString()
                If bRow.Table.Columns.Contains("BankName") AndAlso Not IsDBNull(bRow("BankName")) AndAlso Not String.IsNullOrEmpty(bRow("BankName").ToString()) Then branchBankName = bRow("BankName").ToString()
                If bRow.Table.Columns.Contains("BankBranch") AndAlso Not IsDBNull(bRow("BankBranch")) AndAlso Not String.IsNullOrEmpty(bRow("BankBranch").ToString()) Then branchBankBranch = bRow("BankBranch").ToString()
                If bRow.Table.Columns.Contains("IFSC") AndAlso Not IsDBNull(bRow("IFSC")) AndAlso Not String.IsNullOrEmpty(bRow("IFSC").ToString()) Then branchBankIFSC = bRow("IFSC").ToString()
                If bRow.Table.Columns.Contains("AccountNo") AndAlso Not IsDBNull(bRow("AccountNo")) AndAlso Not String.IsNullOrEmpty(bRow("AccountNo").ToString()) Then branchBankAcNo = bRow("AccountNo").ToString()
                ' Convert.ToBoolean accepts a Boolean or a number (non-zero is True). A value it
                ' cannot convert throws into the Catch, and the flag stays False.
                If bRow.Table.Columns.Contains("PrintLogoOnly") AndAlso Not IsDBNull(bRow("PrintLogoOnly")) Then branchPrintLogoOnly = Convert.ToBoolean(bRow("PrintLogoOnly"))
            End If
        Catch ex As Exception
            ' Branch master unavailable: branch details stay empty
        End Try

        ' ── Logo & Signature from branch master, overridden by the bill category ────
        Dim logoBase64 As String = branchLogoBase64
        ' The branch images are the defaults. The category lookup replaces each one only when the
        ' category row holds a non-blank value for it, so a category can override just the logo
        ' and keep the branch signature.
        Dim signatureBase64 As String = branchSignatureBase64

        Try
            ' Determine category: prefer BillCategory snapshot (set at save time),
            ' then CategoryName from SalesHeaderData
            Dim bilCategory As String = If(Not String.IsNullOrEmpty(header.BillCategory), header.BillCategory, header.CategoryName)
            ' The lookup needs both a non-blank category name and a loaded
            ' DataCache.CategoriesTable; otherwise the branch images stay.
            If Not String.IsNullOrWhiteSpace(bilCategory) AndAlso DataCache.CategoriesTable IsNot Nothing Then
                ' Single quotes are doubled because DataTable.Select parses an expression string:
                ' a category named Men's becomes CategoryName = 'Men''s'. The name is trimmed
                ' first, so it has to equal the stored CategoryName apart from outer spaces.
                Dim catFilter As String = String.Format("CategoryName = '{0}'",
                                                  bilCategory.Trim().Replace("'", "''"))
                Dim catMatches() As DataRow = DataCache.CategoriesTable.Select(catFilter)
                ' When several category rows match, only the first is used.
                If catMatches.Length > 0 Then
                    Dim catRow As DataRow = catMatches(0)
                    If catRow.Table.Columns.Contains("LogoBase64") AndAlso Not IsDBNull(catRow("LogoBase64")) AndAlso Not String.IsNullOrWhiteSpace(catRow("LogoBase64").ToString()) Then
                        logoBase64 = catRow("LogoBase64").ToString()
                    End If
                    If catRow.Table.Columns.Contains("SignatureBase64") AndAlso Not IsDBNull(catRow("SignatureBase64")) AndAlso Not String.IsNullOrWhiteSpace(catRow("SignatureBase64").ToString()) Then
                        signatureBase64 = catRow("SignatureBase64").ToString()
                    End If
                End If
            End If
        Catch ex As Exception
            ' fallback to branch logo/signature if category lookup fails
        End Try

        Dim invoiceLogoImage As Image = Nothing
        Dim invoiceSignatureImage As Image = Nothing

        ' Images are decoded once, before the document opens. An empty string leaves the image
        ' Nothing, which later selects the image file in the application folder and, failing that,
        ' an empty cell.
        If Not String.IsNullOrEmpty(logoBase64) Then
            invoiceLogoImage = JewelleryErp.BranchHelper.GetImageFromBase64(logoBase64)
        End If

        If Not String.IsNullOrEmpty(signatureBase64) Then
            invoiceSignatureImage = JewelleryErp.BranchHelper.GetImageFromBase64(signatureBase64)
        End If

        ' A4 measures 595 x 842 points, and the margins (left 40, right 30, top 20, bottom 20) fix
        ' doc.Top at 822. Every table here is 515pt wide and written at x = 40, so it ends 40pt
        ' from the right edge, matching the divider rules that run from 40 to PageSize.Width - 40.
        Dim doc As New Document(PageSize.A4, 40, 30, 20, 20)

        ' doc.Close writes the end of the PDF into fs, so it has to run inside this Using, before
        ' the stream is disposed. FileMode.Create truncates any existing file of the same name.
        Using fs As New FileStream(outputPath, FileMode.Create)

            Dim writer As PdfWriter = PdfWriter.GetInstance(doc, fs)
            ' The Segoe UI files are read from the Windows Fonts folder and embedded with
            ' IDENTITY_H (Unicode) encoding, which lets the ₹ sign in the final amount render. If
            ' a file is missing, CreateFont throws and no invoice is produced; GeneratePdf then
            ' returns False.
            Dim fontPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "segoeui.ttf")
            Dim boldFontPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "segoeuib.ttf")
            Dim italicFontPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "segoeuii.ttf")
            Dim boldItalicFontPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "seguisb.ttf")
            Dim baseFont As BaseFont = BaseFont.CreateFont(fontPath, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            Dim boldBaseFont As BaseFont = BaseFont.CreateFont(boldFontPath, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            Dim italicBaseFont As BaseFont = BaseFont.CreateFont(italicFontPath, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            Dim boldItalicBaseFont As BaseFont = BaseFont.CreateFont(boldItalicFontPath, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            ' These two are aliases of the fonts just created, not separate loads.
            Dim baseFontItalic As BaseFont = italicBaseFont
            Dim baseFontBoldItalic As BaseFont = boldItalicBaseFont

            ' logoYOffset is added to every y below, so changing it moves the whole layout up or
            ' down together. At 10, each block sits 10pt higher than its offset from doc.Top alone
            ' would put it.
            Dim logoYOffset As Single = 10
            Dim pageHeaderTop As Single

            ' The document must be open before DirectContent is drawn on. Everything below writes
            ' straight to the writer's content, not through doc.Add.
            doc.Open()

            ' ── Logo ─────────────────────────────────────────────────────────────────

            ' Single-row logo table
            Dim logoTable As New PdfPTable(1)
            ' WriteSelectedRows lays a table out from its TotalWidth, so each absolutely placed
            ' table sets TotalWidth with LockedWidth = True.
            logoTable.SetWidths({515})
            logoTable.HorizontalAlignment = Element.ALIGN_CENTER
            logoTable.TotalWidth = 515
            logoTable.SpacingBefore = 0
            logoTable.SpacingAfter = 0
            logoTable.LockedWidth = True

            Dim logoImage As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tortatix.png")
            Dim logoCellBase As PdfPCell

            ' ScaleToFit keeps the aspect ratio and scales the image until it touches one side of
            ' this box. A 400 x 100 image in the 242.88 x 82.8 box scales by 0.6072, to 242.88 x
            ' 60.72.
            Dim maxLogoWidth As Single = If(branchPrintLogoOnly, 309.12F, 242.88F)
            Dim maxLogoHeight As Single = If(branchPrintLogoOnly, 104.88F, 82.8F)

            ' Starts at the full box height and is replaced by the scaled image height. It sizes
            ' the logo cell and, outside logo-only mode, sets how far above headerBottomY the logo
            ' starts.
            Dim logoShiftHeight As Single = maxLogoHeight
            ' Add branch logo to header
            If invoiceLogoImage IsNot Nothing Then
                Try
                    invoiceLogoImage.ScaleToFit(maxLogoWidth, maxLogoHeight)
                    invoiceLogoImage.Alignment = Element.ALIGN_CENTER
                    logoShiftHeight = invoiceLogoImage.ScaledHeight
                    logoCellBase = New PdfPCell(invoiceLogoImage)
                Catch
                    ' A failure while scaling or wrapping the image falls back to an empty cell,
                    ' so a bad image does not stop the invoice.
                    logoCellBase = New PdfPCell(New Phrase("", New Font(baseFontBoldItalic, 9)))
                End Try
            ElseIf File.Exists(logoImage) Then
                Try
                    Dim img As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(logoImage)
                    img.ScaleToFit(maxLogoWidth, maxLogoHeight)
                    img.Alignment = Element.ALIGN_CENTER
                    logoShiftHeight = img.ScaledHeight
                    logoCellBase = New PdfPCell(img)
                Catch
                    logoCellBase = New PdfPCell(New Phrase("", New Font(baseFontBoldItalic, 9)))
                End Try
            Else
                logoCellBase = New PdfPCell(New Phrase("", New Font(baseFontBoldItalic, 9)))
            End If
            logoCellBase.BorderColor = BaseColor.WHITE
            logoCellBase.VerticalAlignment = Element.ALIGN_BOTTOM
            logoCellBase.HorizontalAlignment = Element.ALIGN_CENTER
            ' With zero top and bottom padding and a fixed height equal to the scaled image, the
            ' cell is exactly as tall as the logo.
            logoCellBase.FixedHeight = logoShiftHeight
            logoCellBase.PaddingBottom = 0
            logoCellBase.PaddingTop = 0

            logoTable.AddCell(logoCellBase)
            ' headerBottomY is 822 - 85 + 10 = 747. Normally the logo table's top is 747 plus the
            ' logo height, so its bottom rests on 747 whatever the height; the 60.72pt logo above
            ' starts at 807.72. In logo-only mode the top is fixed at doc.Top + 10 = 832, inside
            ' the top margin, and a logo up to 104.88pt tall reaches down to about 727.
            Dim headerBottomY As Single = doc.Top - 85 + logoYOffset
            pageHeaderTop = If(branchPrintLogoOnly, doc.Top + logoYOffset, headerBottomY + logoShiftHeight)
            ' Rows 0 to -1 mean all rows. The table's top-left corner goes at (40, pageHeaderTop).
            logoTable.WriteSelectedRows(0, -1, 40, pageHeaderTop, writer.DirectContent)
            ' ── Heading + Company Details (side by side, borders stripped) ──────────
            Dim headerBoxTable As New PdfPTable(3)
            headerBoxTable.SetWidths({125, 300, 125})
            headerBoxTable.HorizontalAlignment = Element.ALIGN_LEFT
            headerBoxTable.TotalWidth = 515
            headerBoxTable.SpacingBefore = 0
            headerBoxTable.SpacingAfter = 0
            headerBoxTable.LockedWidth = True

            ' Left cell — Document Title (e.g. TAX INVOICE)
            Dim docTitle As String = If(Not String.IsNullOrEmpty(header.DocumentTitle), header.DocumentTitle, "Sales Invoice")
            Dim headingCell As New PdfPCell()
            headingCell = PhraseCell(New Phrase(docTitle, New Font(baseFont, 14)), Element.ALIGN_LEFT)
            headingCell.FixedHeight = 70
            headingCell.PaddingBottom = 0
            headingCell.VerticalAlignment = Element.ALIGN_BOTTOM
            headingCell.BorderColor = BaseColor.WHITE
            headerBoxTable.AddCell(headingCell)

            ' Middle cell — Branch details (no borders, no padding top)
            Dim branchTable As New PdfPTable(1)
            branchTable.HorizontalAlignment = Element.ALIGN_CENTER
            branchTable.TotalWidth = 300
            branchTable.LockedWidth = True

            ' Each branch line is a fixed 14pt row, so text that wraps to a second line is cut off
            ' instead of growing the row.
            Dim addCompLine = Sub(text As String, size As Single)
                                  Dim c = PhraseCell(New Phrase(text, New Font(baseFontBoldItalic, size)), Element.ALIGN_CENTER)
                                  c.FixedHeight = 14
                                  c.BorderColor = BaseColor.WHITE
                                  c.PaddingTop = 0
                                  branchTable.AddCell(c)
                              End Sub

            ' In logo-only mode the name line is dropped, so the remaining lines move up by one
            ' 14pt row.
            If Not branchPrintLogoOnly Then
                addCompLine(branchName, 9)
            End If
            ' Address parts are joined with fixed separators whatever their values. The state name
            ' is fixed text; only the state code comes from the branch master.
            addCompLine(branchAddr1 & ", " & branchAddr2, 9)
            addCompLine(branchAddr3 & ", " & "STATE : KERALA, STATE CODE " & branchStateCode, 9)
            addCompLine($"Contact: {branchPhone}, E-mail: {branchEmail}", 9)
            addCompLine("GSTIN : " & branchGSTIN, 9)

            ' Spacer row below the branch lines
            Dim vCenterSpacer As PdfPCell = PhraseCell(New Phrase("", New Font(baseFontBoldItalic, 10)), Element.ALIGN_CENTER)
            vCenterSpacer.BorderColor = BaseColor.WHITE
            branchTable.AddCell(vCenterSpacer)

            Dim branchCell As New PdfPCell(branchTable)
            branchCell.BorderColor = BaseColor.WHITE
            branchCell.PaddingTop = 0
            headerBoxTable.AddCell(branchCell)

            ' Right cell — QR code of header.IRN; the 64-character IRN is extracted
            ' when the value holds the full signed QR data.
            Dim barStyleVal As String = ""
            ' irNumber is header.IRN, or "" when that is Nothing or empty. irNumber decides
            ' whether a QR code is drawn, and qrData is the text shown on the IRN line.
            Dim irNumber As String = If(String.IsNullOrEmpty(header.IRN), "", header.IRN)
            Dim qrData As String = irNumber
            ' When the value is longer than 64 characters and contains the "Irn":" key, the 64
            ' characters after the key's opening quote are taken. Text that begins {"Irn":"
            ' followed by a 64-character hash gives exactly that hash. If the key is absent, or
            ' fewer than 64 characters follow it, qrData keeps the whole value.
            If qrData.Length > 64 Then
                Dim marker As String = """Irn"":"""
                Dim markerPos As Integer = qrData.IndexOf(marker)
                If markerPos >= 0 Then
                    Dim irnStart As Integer = markerPos + marker.Length
                    If qrData.Length >= irnStart + 64 Then qrData = qrData.Substring(irnStart, 64)
                End If
            End If
            ' Values shorter than 10 characters count as no IRN, and no IRN line is printed.
            If qrData.Length < 10 Then qrData = ""
            Dim qrCodeCell As New PdfPCell()
            ' A QR image is built only when the raw value is longer than 20 characters, and it
            ' encodes irNumber as given rather than the extracted qrData. ECC level Q at 20 pixels
            ' per module gives a large PNG, which ScaleToFit shrinks to at most 80 x 80 points.
            ' Any error while generating it leaves an empty right-aligned cell.
            If irNumber.Length > 20 Then
                Try
                    Dim qrText As String = irNumber
                    Dim qrGenerator As New QRCodeGenerator()
                    Dim qrCodeData As QRCodeData = qrGenerator.CreateQrCode(qrText, QRCodeGenerator.ECCLevel.Q)

                    Dim qrCode As New PngByteQRCode(qrCodeData)
                    Dim barcodeBytes As Byte() = qrCode.GetGraphic(20, True)

                    Dim barcodeImage As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(barcodeBytes)
                    barcodeImage.ScaleToFit(80, 80)
                    barcodeImage.Alignment = Element.ALIGN_RIGHT

                    qrCodeCell = New PdfPCell(barcodeImage)
                Catch
                    qrCodeCell = PhraseCell(New Phrase("", New Font(baseFontBoldItalic, 10)), Element.ALIGN_RIGHT)
                End Try
            Else
                qrCodeCell = PhraseCell(New Phrase("", New Font(baseFontBoldItalic, 10)), Element.ALIGN_RIGHT)
            End If

            ' The QR cell and the title cell both have a fixed 70pt height and bottom alignment,
            ' so both rest on the bottom edge of the header row.
            qrCodeCell.FixedHeight = 70
            qrCodeCell.PaddingBottom = 0
            qrCodeCell.VerticalAlignment = Element.ALIGN_BOTTOM
            qrCodeCell.BorderColor = BaseColor.WHITE
            headerBoxTable.AddCell(qrCodeCell)

            headerBoxTable.WriteSelectedRows(0, -1, 40, headerBottomY, writer.DirectContent)

            ' Invoice meta - 2 columns: Invoice No, Invoice Date | Place of Supply, Transportation Mode
            Dim invMetaTable As New PdfPTable(2)
            invMetaTable.SetWidths({200, 315})
            invMetaTable.HorizontalAlignment = Element.ALIGN_LEFT
            invMetaTable.TotalWidth = 515
            invMetaTable.LockedWidth = True
            invMetaTable.SpacingBefore = 20

            Dim invMetaCell As New PdfPCell()

            invMetaCell = PhraseCell(New Phrase("Invoice No  :  " & header.BillNo, New Font(baseFont, 10)), Element.ALIGN_LEFT)
            invMetaTable.AddCell(invMetaCell)

            ' Place of supply uses CustomerPost, then CustomerDistrict, each trimmed and
            ' upper-cased, and prints KERALA when both are blank.
            Dim placeOfSupply As String = If(String.IsNullOrWhiteSpace(header.CustomerPost), If(String.IsNullOrWhiteSpace(header.CustomerDistrict), "KERALA", header.CustomerDistrict.Trim().ToUpper()), header.CustomerPost.Trim().ToUpper())
            invMetaCell = PhraseCell(New Phrase("Place of Supply  :  " & placeOfSupply, New Font(baseFont, 9)), Element.ALIGN_RIGHT)
            invMetaCell.MinimumHeight = 15
            invMetaTable.AddCell(invMetaCell)

            ' BillDate is printed as the header holds it. GeneratePdf's fallback header formats it
            ' as dd/MM/yyyy.
            invMetaCell = PhraseCell(New Phrase("Date  :  " & header.BillDate, New Font(baseFont, 10)), Element.ALIGN_LEFT)
            invMetaTable.AddCell(invMetaCell)

            invMetaCell = PhraseCell(New Phrase("Transportation Mode  :  BY HAND", New Font(baseFont, 9)), Element.ALIGN_RIGHT)
            invMetaCell.MinimumHeight = 15
            invMetaTable.AddCell(invMetaCell)

            If barStyleVal.Length > 0 Then
                invMetaCell = PhraseCell(New Phrase(barStyleVal, New Font(baseFont, 8)), Element.ALIGN_LEFT)
            Else
                invMetaCell = PhraseCell(New Phrase("", New Font(baseFont, 8)), Element.ALIGN_LEFT)
            End If
            invMetaTable.AddCell(invMetaCell)

            ' qrData is either "" or at least 10 characters long after the cut above, so any
            ' non-empty value passes this test.
            If qrData.Length > 5 Then
                invMetaCell = PhraseCell(New Phrase("IRN : " & qrData, New Font(baseFont, 8)), Element.ALIGN_RIGHT)
            Else
                invMetaCell = PhraseCell(New Phrase("", New Font(baseFont, 8)), Element.ALIGN_RIGHT)
            End If
            invMetaCell.MinimumHeight = 15
            invMetaTable.AddCell(invMetaCell)

            ' The top is at 822 - 165 + 10 = 667, which is 10pt below the bottom of the 70pt
            ' header row that starts at 747.
            invMetaTable.WriteSelectedRows(0, -1, 40, doc.Top - 165 + logoYOffset, writer.DirectContent)

            ' ── Details of Receiver / Consignee ───────────────────────────────────────
            Dim receiverTableTopOffset As Single = 217
            Dim receiverTableY As Single = doc.Top - receiverTableTopOffset + logoYOffset

            Dim recConsTable As New PdfPTable(2)
            recConsTable.HorizontalAlignment = Element.ALIGN_LEFT
            recConsTable.TotalWidth = 515
            recConsTable.LockedWidth = True

            Dim recConsCell As New PdfPCell()

            recConsCell = PhraseCell(New Phrase("Details of Receiver(Billed to)", New Font(baseFontBoldItalic, 9)), Element.ALIGN_LEFT)
            recConsTable.AddCell(recConsCell)
            recConsCell = PhraseCell(New Phrase("Details of Consignee(Shipped to)", New Font(baseFontBoldItalic, 9)), Element.ALIGN_LEFT)
            recConsTable.AddCell(recConsCell)
            recConsCell.MinimumHeight = 15

            ' Use line-separated address fields, else split the single address field
            Dim custAddrLine1 As String = header.CustomerAddress1
            Dim custAddrLine2 As String = header.CustomerAddress2
            If String.IsNullOrEmpty(custAddrLine1) AndAlso Not String.IsNullOrEmpty(header.CustomerAddress) Then
                If header.CustomerAddress.Contains("  ") Then
                    Dim dspos As Integer = header.CustomerAddress.IndexOf("  ")
                    custAddrLine1 = header.CustomerAddress.Substring(0, dspos).Trim()
                    custAddrLine2 = header.CustomerAddress.Substring(dspos).Trim()
                ElseIf header.CustomerAddress.Contains(",") Then
                    Dim comparts() As String = header.CustomerAddress.Split(","c)
                    If comparts.Length >= 2 Then
                        custAddrLine1 = comparts(0).Trim()
                        custAddrLine2 = String.Join(", ", comparts, 1, comparts.Length - 1).Trim()
                    Else
                        custAddrLine1 = header.CustomerAddress
                    End If
                Else
                    custAddrLine1 = header.CustomerAddress
                End If
            End If
            Dim blSpace As String = "    " ' 4 spaces before text in both cols
            ' Receiver (left) column lines
            Dim custLines As New List(Of String)
            If Not String.IsNullOrWhiteSpace(header.CustomerName) Then custLines.Add(header.CustomerName)
            If Not String.IsNullOrWhiteSpace(custAddrLine1) Then custLines.Add(custAddrLine1)
            If Not String.IsNullOrWhiteSpace(custAddrLine2) Then custLines.Add(custAddrLine2)
            Dim custPinDistrict As String = ""
            If Not String.IsNullOrWhiteSpace(header.CustomerPost) Then custPinDistrict = header.CustomerPost.Trim()
            If Not String.IsNullOrWhiteSpace(header.CustomerPin) Then custPinDistrict &= If(custPinDistrict = "", "", " - ") & header.CustomerPin.Trim()
            If Not String.IsNullOrWhiteSpace(custPinDistrict) Then custLines.Add(custPinDistrict)
            If Not String.IsNullOrWhiteSpace(header.CustomerDistrict) Then custLines.Add(header.CustomerDistrict.Trim())
            If Not String.IsNullOrWhiteSpace(header.CustomerGstin) Then custLines.Add("GSTIN : " & header.CustomerGstin)
            If Not String.IsNullOrWhiteSpace(header.CustomerState) OrElse Not String.IsNullOrWhiteSpace(header.CustomerStateCode) Then custLines.Add($"STATE : {header.CustomerState} STATE CODE : {header.CustomerStateCode}")
            ' The list is padded to six because the table below reads indexes 0 to 5. When all
            ' seven possible lines are present, the seventh (the STATE line) is not drawn.
            Do While custLines.Count < 6 : custLines.Add("") : Loop
            ' Consignee (right) column lines — fall back to receiver
            Dim shipLines As New List(Of String)
            Dim shipName As String = If(String.IsNullOrEmpty(header.ShippingName), header.CustomerName, header.ShippingName)
            Dim shipAddr1 As String = If(String.IsNullOrEmpty(header.ShippingAddress1), custAddrLine1, header.ShippingAddress1)
            Dim shipAddr2 As String = If(String.IsNullOrEmpty(header.ShippingAddress2), custAddrLine2, header.ShippingAddress2)
            Dim shipGstin As String = If(String.IsNullOrEmpty(header.ShippingGstin), header.CustomerGstin, header.ShippingGstin)
            Dim shipState As String = If(String.IsNullOrEmpty(header.ShippingState), header.CustomerState, header.ShippingState)
            Dim shipStateCode As String = If(String.IsNullOrEmpty(header.ShippingStateCode), header.CustomerStateCode, header.ShippingStateCode)
            If Not String.IsNullOrWhiteSpace(shipName) Then shipLines.Add(shipName)
            If Not String.IsNullOrWhiteSpace(shipAddr1) Then shipLines.Add(shipAddr1)
            If Not String.IsNullOrWhiteSpace(shipAddr2) Then shipLines.Add(shipAddr2)
            If Not String.IsNullOrWhiteSpace(custPinDistrict) Then shipLines.Add(custPinDistrict)
            If Not String.IsNullOrWhiteSpace(header.CustomerDistrict) Then shipLines.Add(header.CustomerDistrict.Trim())
            If Not String.IsNullOrWhiteSpace(shipGstin) Then shipLines.Add("GSTIN : " & shipGstin)
            If Not String.IsNullOrWhiteSpace(shipState) OrElse Not String.IsNullOrWhiteSpace(shipStateCode) Then shipLines.Add($"STATE : {shipState},  STATE CODE : {shipStateCode}")
            Do While shipLines.Count < 6 : shipLines.Add("") : Loop
            ' Render 6 paired rows into a single 2-col table
            Dim rcAddrTable As New PdfPTable(2)
            rcAddrTable.HorizontalAlignment = Element.ALIGN_LEFT
            rcAddrTable.TotalWidth = 515
            rcAddrTable.LockedWidth = True
            ' Each row pairs receiver line i with consignee line i. Every row is a fixed 13pt, so
            ' the six rows take 78pt, and an empty entry prints nothing instead of the four-space
            ' indent.
            For lineIdx As Integer = 0 To 5
                Dim lCell As PdfPCell = New PdfPCell()
                lCell = PhraseCell(New Phrase(If(custLines(lineIdx) = "", "", blSpace & custLines(lineIdx)), New Font(baseFont, 8)), Element.ALIGN_LEFT)
                lCell.BorderWidth = 0.5
                lCell.FixedHeight = 13
                rcAddrTable.AddCell(lCell)

                lCell = PhraseCell(New Phrase(If(shipLines(lineIdx) = "", "", blSpace & shipLines(lineIdx)), New Font(baseFont, 8)), Element.ALIGN_LEFT)
                lCell.BorderWidth = 0.5
                lCell.FixedHeight = 13
                rcAddrTable.AddCell(lCell)
            Next
            ' Draw header row at tuned Y, then address table 15pt lower (tunable)
            recConsTable.WriteSelectedRows(0, -1, 40, receiverTableY, writer.DirectContent)
            rcAddrTable.WriteSelectedRows(0, -1, 40, receiverTableY - 15, writer.DirectContent)
            ' A single diamond row switches the whole invoice to the 11-column layout. A row
            ' counts when DiaWt or DiaAmt is above zero, or when "DIAMOND" appears anywhere in its
            ' name in any letter case. The same flag chooses the header, item and total tables, so
            ' all three must keep matching columns and widths.
            Dim hasDiamondForHeader As Boolean = rows.Any(Function(r) r.DiaWt > 0 OrElse r.DiaAmt > 0 OrElse (Not String.IsNullOrEmpty(r.Name) AndAlso r.Name.ToUpper().Contains("DIAMOND")))
            'Table with col headers:
            Dim itemRowHeight As Single = 22
            Dim colHdrTable As PdfPTable
            If hasDiamondForHeader Then
                colHdrTable = New PdfPTable(11)
                colHdrTable.TotalWidth = 515
                colHdrTable.LockedWidth = True
                colHdrTable.HorizontalAlignment = Element.ALIGN_LEFT
                ' SetWidths values are relative shares of the 515pt width, not points. These
                ' shares total 149, so the Sl column's 4 comes to about 13.8pt.
                colHdrTable.SetWidths({4, 28, 14, 11.5F, 11.5F, 11.5F, 11.5F, 13.5F, 15.5F, 12, 16})
                Dim addHdr10 = Sub(ht As String, align As Integer)
                                   Dim c = PhraseCell(New Phrase(ht, New Font(baseFont, 7.5F)), align)
                                   c.BorderColor = BaseColor.WHITE
                                   c.FixedHeight = itemRowHeight
                                   colHdrTable.AddCell(c)
                               End Sub
                addHdr10("Sl", Element.ALIGN_LEFT)
                ' vbLf breaks the heading onto two lines within the 22pt cell.
                addHdr10("Item" & vbLf & "Description", Element.ALIGN_LEFT)
                addHdr10("HSN", Element.ALIGN_CENTER)
                addHdr10("Grwt" & vbLf & "(g)", Element.ALIGN_RIGHT)
                addHdr10("Sct" & vbLf & "(ct)", Element.ALIGN_RIGHT)
                addHdr10("Dct" & vbLf & "(ct)", Element.ALIGN_RIGHT)
                addHdr10("Ntwt" & vbLf & "(g)", Element.ALIGN_RIGHT)
                addHdr10("Stone" & vbLf & "Charge", Element.ALIGN_RIGHT)
                addHdr10("Diamond" & vbLf & "Charge", Element.ALIGN_RIGHT)
                addHdr10("Rate" & vbLf & "Per gram", Element.ALIGN_RIGHT)
                addHdr10("Amount" & vbLf & "(INR)", Element.ALIGN_RIGHT)
            Else
                colHdrTable = New PdfPTable(8)
                colHdrTable.TotalWidth = 515
                colHdrTable.LockedWidth = True
                colHdrTable.HorizontalAlignment = Element.ALIGN_LEFT
                ' These shares total 133, so the description's 40 comes to about 154.9pt.
                colHdrTable.SetWidths({4, 40, 12, 15, 15, 14, 15, 18})
                Dim addHdr = Sub(ht As String, align As Integer)
                                 Dim c = PhraseCell(New Phrase(ht, New Font(baseFont, 8)), align)
                                 c.BorderColor = BaseColor.WHITE
                                 c.FixedHeight = itemRowHeight
                                 colHdrTable.AddCell(c)
                             End Sub
                addHdr("Sl", Element.ALIGN_LEFT)
                addHdr("Item Description" & vbLf & "Purity", Element.ALIGN_LEFT)
                addHdr("HSN" & vbLf & "Code", Element.ALIGN_CENTER)
                addHdr("Grs.wt" & vbLf & "(grams)", Element.ALIGN_RIGHT)
                addHdr("Net.wt" & vbLf & "(grams)", Element.ALIGN_RIGHT)
                addHdr("Rate" & vbLf & "Per Gram", Element.ALIGN_RIGHT)
                addHdr("Stone" & vbLf & "Charge", Element.ALIGN_RIGHT)
                addHdr("Amount" & vbLf & "(INR)", Element.ALIGN_RIGHT)
            End If
            ' colHeaderY = 822 - (217 + 103) + 10 = 512, on the gray rule above the header. With a
            ' 22pt row the header ends at 490, just above the item rule at 487.
            Dim colHeaderY As Single = doc.Top - (receiverTableTopOffset + 103) + logoYOffset
            colHdrTable.WriteSelectedRows(0, -1, 40, colHeaderY, writer.DirectContent)
            ' Item rows — below the col-header table
            Dim itemTableTopOffset As Single = 345
            Dim tableY As Single = doc.Top - itemTableTopOffset + logoYOffset
            Dim itemTable As PdfPTable
            If hasDiamondForHeader Then
                itemTable = New PdfPTable(11)
                itemTable.SetWidths({4, 28, 14, 11.5F, 11.5F, 11.5F, 11.5F, 13.5F, 15.5F, 12, 16}) ' Sl | Item Description | HSN | Grs Wt | Sct Wt | Dct Wt | Net Wt | Stone Chrg | Diamond Chrg | Rate | Amount
            Else
                itemTable = New PdfPTable(8)
                itemTable.SetWidths({4, 40, 12, 15, 15, 14, 15, 18}) ' Sl | Item Description | HSN | Grs Wt | Net Wt | Rate | Stone | Amount
            End If


            itemTable.HorizontalAlignment = Element.ALIGN_LEFT
            itemTable.TotalWidth = 515
            itemTable.SpacingBefore = 5
            itemTable.SpacingAfter = 0
            itemTable.LockedWidth = True
            itemRowHeight = 17

            ' Totals
            Dim tGrossWt As Decimal = 0
            Dim tStoneWt As Decimal = 0
            Dim tDiaWt As Decimal = 0
            Dim tNetWt As Decimal = 0
            Dim tPureWt As Decimal = 0
            Dim tStoneAmt As Decimal = 0
            Dim tDiaAmt As Decimal = 0
            Dim tAmount As Decimal = 0
            Dim tMc As Decimal = 0

            ' Serial numbers count item rows from 1; filler rows have none.
            Dim slNo As Integer = 1
            For Each row In rows
                tGrossWt += row.GrsWt : tStoneWt += row.StnWt : tDiaWt += row.DiaWt
                tNetWt += row.NetWt : tPureWt += row.PureWt
                tStoneAmt += row.StnAmt : tDiaAmt += row.DiaAmt : tAmount += row.Amount
                tMc += row.Mc

                ' A new lambda is made for each row, but each one adds to the same itemTable, so
                ' cells fill columns left to right and start a new table row after 8 or 11 cells.
                ' Every item row must add exactly as many cells as the layout has columns, or all
                ' later rows shift.
                Dim addRowCell = Sub(valText As String, align As Integer)
                                     Dim itemCell As PdfPCell
                                     itemCell = PhraseCell(New Phrase(valText, New Font(baseFont, 8)), align)
                                     itemCell.BorderColor = BaseColor.WHITE
                                     itemCell.FixedHeight = itemRowHeight
                                     itemTable.AddCell(itemCell)
                                 End Sub

                ' Prepare individual row values
                Dim calculatedRate As Decimal = row.RatePerGram
                If row.NetWt > 0 Then calculatedRate += (row.Mc / row.NetWt)

                Dim addRowCellTemp As Action(Of String, Integer) = addRowCell
                If hasDiamondForHeader Then
                    ' 11 columns: Sl | Item Desc | HSN | Grs Wt | Sct Wt | Dct Wt | Ntwt | Stone Chrg | Diamond Chrg | Rate | Amount
                    addRowCellTemp(slNo.ToString(), Element.ALIGN_LEFT)
                    addRowCellTemp(row.Name, Element.ALIGN_LEFT)
                    ' In the diamond layout an empty HSN is replaced by a fixed code; the 8-column
                    ' layout prints Hsn as it is.
                    addRowCellTemp(If(String.IsNullOrEmpty(row.Hsn), "71131910", row.Hsn), Element.ALIGN_CENTER)
                    ' Weights use three decimals and money two. The "F" formats add no group
                    ' separators.
                    addRowCellTemp(row.GrsWt.ToString("F3"), Element.ALIGN_RIGHT)
                    addRowCellTemp(row.StnWt.ToString("F3"), Element.ALIGN_RIGHT)
                    addRowCellTemp(row.DiaWt.ToString("F3"), Element.ALIGN_RIGHT)
                    addRowCellTemp(row.NetWt.ToString("F3"), Element.ALIGN_RIGHT)
                    addRowCellTemp(row.StnAmt.ToString("F2"), Element.ALIGN_RIGHT)
                    addRowCellTemp(row.DiaAmt.ToString("F2"), Element.ALIGN_RIGHT)
                    addRowCellTemp(calculatedRate.ToString("F2"), Element.ALIGN_RIGHT)
                    addRowCellTemp(row.Amount.ToString("F2"), Element.ALIGN_RIGHT)
                Else
                    ' 8 columns: Sl | Item Desc | HSN | Grs Wt | Net Wt | Rate(Calc) | Stone | Amount
                    addRowCellTemp(slNo.ToString(), Element.ALIGN_LEFT)
                    addRowCellTemp(row.Name, Element.ALIGN_LEFT)
                    addRowCellTemp(row.Hsn, Element.ALIGN_CENTER)
                    addRowCellTemp(row.GrsWt.ToString("F3"), Element.ALIGN_RIGHT)
                    addRowCellTemp(row.NetWt.ToString("F3"), Element.ALIGN_RIGHT)
                    addRowCellTemp(calculatedRate.ToString("F2"), Element.ALIGN_RIGHT)
                    addRowCellTemp(row.StnAmt.ToString("F2"), Element.ALIGN_RIGHT)
                    addRowCellTemp(row.Amount.ToString("F2"), Element.ALIGN_RIGHT)
                End If
                slNo += 1
            Next

            ' Filler rows: 3 items give 10 - 3 = 7 blank rows, each a single cell spanning all
            ' columns. At 10 or more items the loop does not run. Ten 17pt rows fill 170pt of the
            ' 206pt band under the header.
            Dim minRowsForItems As Integer = 10
            ' Blank rows to fill the item area up to the minimum row count
            For i As Integer = 1 To minRowsForItems - rows.Count
                Dim bCell As PdfPCell = PhraseCell(New Phrase(" ", New Font(baseFont, 8)), Element.ALIGN_LEFT)
                bCell.BorderColor = BaseColor.WHITE
                bCell.FixedHeight = itemRowHeight
                bCell.Colspan = If(hasDiamondForHeader, 11, 8)
                itemTable.AddCell(bCell)
            Next

            ' The band from doc.Top - 345 down to the total row at doc.Top - 551 holds 12 rows of
            ' 17pt. Further rows go on the next page under the column header again, and the total
            ' row and everything below it are drawn once, on the last page.
            AppUtils.WriteItemRowsByPage(doc, writer, colHdrTable, colHeaderY, itemTable, tableY, 12)

            ' ── Total row ────────────────────────────────────────────────────────────
            Dim totalTable As PdfPTable
            ' The total table merges Sl and description into its first column, so it has one
            ' column fewer than the item table: 4 + 28 = 32 here and 4 + 40 = 44 in the 8-column
            ' case, which keeps the other columns under the items. Only this diamond version uses
            ' a bold font.
            If hasDiamondForHeader Then
                totalTable = New PdfPTable(10)
                totalTable.TotalWidth = 515 : totalTable.LockedWidth = True : totalTable.HorizontalAlignment = Element.ALIGN_LEFT
                totalTable.SetWidths({32, 14, 11.5F, 11.5F, 11.5F, 11.5F, 13.5F, 15.5F, 12, 16})
                Dim addTotal10 = Sub(valText As String, align As Integer)
                                     Dim c = PhraseCell(New Phrase(valText, New Font(baseFont, 8, Font.BOLD)), align)
                                     c.BorderColor = BaseColor.WHITE : c.FixedHeight = itemRowHeight
                                     totalTable.AddCell(c)
                                 End Sub
                ' The empty cells sit under HSN and under Rate, which have no total.
                addTotal10("TOTAL", Element.ALIGN_LEFT) : addTotal10("", Element.ALIGN_LEFT)
                addTotal10(tGrossWt.ToString("F3"), Element.ALIGN_RIGHT) : addTotal10(tStoneWt.ToString("F3"), Element.ALIGN_RIGHT) : addTotal10(tDiaWt.ToString("F3"), Element.ALIGN_RIGHT)
                addTotal10(tNetWt.ToString("F3"), Element.ALIGN_RIGHT) : addTotal10(tStoneAmt.ToString("F2"), Element.ALIGN_RIGHT) : addTotal10(tDiaAmt.ToString("F2"), Element.ALIGN_RIGHT)
                addTotal10("", Element.ALIGN_RIGHT) : addTotal10(tAmount.ToString("F2"), Element.ALIGN_RIGHT)
            Else
                totalTable = New PdfPTable(7)
                totalTable.TotalWidth = 515
                totalTable.LockedWidth = True
                totalTable.HorizontalAlignment = Element.ALIGN_LEFT
                totalTable.SetWidths({44, 12, 15, 15, 14, 15, 18})
                Dim addTotal = Sub(valText As String, align As Integer)
                                   Dim c = PhraseCell(New Phrase(valText, New Font(baseFont, 8)), align)
                                   c.BorderColor = BaseColor.WHITE
                                   c.FixedHeight = itemRowHeight
                                   totalTable.AddCell(c)
                               End Sub
                addTotal("TOTAL", Element.ALIGN_LEFT)       ' Sl
                addTotal("", Element.ALIGN_LEFT)            ' HSN
                addTotal(tGrossWt.ToString("F3"), Element.ALIGN_RIGHT)
                addTotal(tNetWt.ToString("F3"), Element.ALIGN_RIGHT)
                addTotal("", Element.ALIGN_RIGHT)
                addTotal(tStoneAmt.ToString("F2"), Element.ALIGN_RIGHT)
                addTotal(tAmount.ToString("F2"), Element.ALIGN_RIGHT)
            End If

            ' Written at 281, on the gray rule after the items and 21pt above the rule at 260
            ' where the tax block starts.
            Dim totalTableY As Single = doc.Top - 551 + logoYOffset ' tunable
            totalTable.WriteSelectedRows(0, -1, 40, totalTableY, writer.DirectContent)

            ' ── GST breakdown per rate, total row, round-off, final total ──
            Dim gstRatesGrouped As New Dictionary(Of Decimal, (Taxable As Decimal, Cgst As Decimal, Sgst As Decimal, Igst As Decimal))()
            ' The branch state code, or "32" when the branch has none, is compared with the
            ' customer's state code. The customer's code comes from CustomerStateCode or, failing
            ' that, from the first two characters of CustomerGstin.
            Dim defaultIgstState As String = If(Not String.IsNullOrEmpty(branchStateCode), branchStateCode.Trim(), "32")
            Dim customerSc As String = If(Not String.IsNullOrEmpty(header.CustomerStateCode), header.CustomerStateCode.Trim(), "")
            If String.IsNullOrEmpty(customerSc) AndAlso Not String.IsNullOrEmpty(header.CustomerGstin) AndAlso header.CustomerGstin.Trim().Length >= 2 Then
                customerSc = header.CustomerGstin.Trim().Substring(0, 2)
            End If
            ' IGSTinTable True means tax is split into CGST and SGST; False means a single IGST.
            ' It is True when the customer's state cannot be told (no code and no GSTIN), or when
            ' it matches the branch code or "32" by state code or GSTIN prefix. The stored amounts
            ' then override: any CGST or SGST above zero forces True, otherwise any IGST above
            ' zero forces False, so the header's amounts decide whenever they are non-zero.
            Dim IGSTinTable As Boolean = String.IsNullOrEmpty(customerSc) OrElse customerSc = defaultIgstState OrElse customerSc = "32" OrElse
                                         String.IsNullOrEmpty(header.CustomerGstin) OrElse header.CustomerGstin.Trim().StartsWith(defaultIgstState) OrElse
                                         header.CustomerGstin.Trim().StartsWith("32")
            If header.CgstAmount > 0 OrElse header.SgstAmount > 0 Then
                IGSTinTable = True
            ElseIf header.IgstAmount > 0 Then
                IGSTinTable = False
            End If
            For Each row In rows
                Dim rowGst As Decimal = row.GstRate
                Dim rowCgst As Decimal = 0
                Dim rowSgst As Decimal = 0
                Dim rowIgst As Decimal = 0
                ' Each row's tax is rounded to two decimals separately: 10000.00 at 3% gives CGST
                ' 150.00 and SGST 150.00, or IGST 300.00. Decimal Math.Round uses banker's
                ' rounding, so 0.125 becomes 0.12. The per-rate figures are sums of these rounded
                ' row values, while the summary on the right prints the header's amounts.
                If IGSTinTable Then
                    rowCgst = Math.Round(row.Amount * (rowGst / 2) / 100, 2)
                    rowSgst = Math.Round(row.Amount * (rowGst / 2) / 100, 2)
                Else
                    rowIgst = Math.Round(row.Amount * rowGst / 100, 2)
                End If
                ' Rows at the same rate accumulate: rows at 3%, 3% and 0% give two keys, 3 and 0.
                If gstRatesGrouped.ContainsKey(rowGst) Then
                    Dim ex = gstRatesGrouped(rowGst)
                    gstRatesGrouped(rowGst) = (ex.Taxable + row.Amount, ex.Cgst + rowCgst, ex.Sgst + rowSgst, ex.Igst + rowIgst)
                Else
                    gstRatesGrouped(rowGst) = (row.Amount, rowCgst, rowSgst, rowIgst)
                End If
            Next

            ' Derive missing tax percentages from amounts or item rates
            If header IsNot Nothing Then
                If header.TaxableValue > 0 Then
                    If header.CgstPer <= 0 AndAlso header.CgstAmount > 0 Then
                        header.CgstPer = Math.Round(header.CgstAmount / header.TaxableValue * 100, 2)
                    End If
                    If header.SgstPer <= 0 AndAlso header.SgstAmount > 0 Then
                        header.SgstPer = Math.Round(header.SgstAmount / header.TaxableValue * 100, 2)
                    End If
                    If header.IgstPer <= 0 AndAlso header.IgstAmount > 0 Then
                        header.IgstPer = Math.Round(header.IgstAmount / header.TaxableValue * 100, 2)
                    End If
                End If
                ' The chosen mode zeroes the other kind of percentage. If the split percentage is
                ' still missing, half of the first positive row rate goes to each half, so a 3%
                ' row gives 1.5 and 1.5. In IGST mode the full 3 is used.
                If IGSTinTable Then
                    header.IgstPer = 0
                    If header.CgstPer <= 0 AndAlso rows IsNot Nothing Then
                        If rows.Any(Function(r) r.GstRate > 0) Then
                            Dim firstGstRate As Decimal = rows.First(Function(r) r.GstRate > 0).GstRate
                            header.CgstPer = firstGstRate / 2
                            header.SgstPer = firstGstRate / 2
                        End If
                    End If
                Else
                    header.CgstPer = 0
                    header.SgstPer = 0
                    If header.IgstPer <= 0 AndAlso rows IsNot Nothing Then
                        If rows.Any(Function(r) r.GstRate > 0) Then
                            header.IgstPer = rows.First(Function(r) r.GstRate > 0).GstRate
                        End If
                    End If
                End If
            End If

            ' When no row has a positive rate (every row at 0, or no rows at all), the per-rate
            ' table is rebuilt as one entry from the header. Its key is CgstPer + SgstPer +
            ' IgstPer, for example 1.5 + 1.5 + 0 = 3, and it holds the header's taxable and tax
            ' amounts.
            Dim hasActualGst As Boolean = False
            For Each r In gstRatesGrouped.Keys
                If r > 0 Then hasActualGst = True : Exit For
            Next
            If Not hasActualGst Then
                gstRatesGrouped.Clear()
                Dim taxR As Decimal = header.CgstPer + header.SgstPer + header.IgstPer
                gstRatesGrouped(taxR) = (header.TaxableValue, header.CgstAmount, header.SgstAmount, header.IgstAmount)
            End If
            ' gstRateKeys holds the distinct rates. With more than one rate, the per-rate table is
            ' shown in the left block and the summary labels drop the single percentage.
            Dim gstRateKeys As New List(Of Decimal)
            For Each k In gstRatesGrouped.Keys
                If Not gstRateKeys.Contains(k) Then gstRateKeys.Add(k)
            Next
            Dim hasMultipleGstRates As Boolean = gstRateKeys.Count > 1
            ' Three columns in the ratio 310:95:110. A left cell spanning six rows holds payment,
            ' bank and per-rate details, and the two right columns hold a label and an amount.
            ' Each summary row adds exactly two cells.
            Dim gstBlockTable As New PdfPTable(3)
            gstBlockTable.SetWidths({310, 95, 110})
            gstBlockTable.HorizontalAlignment = Element.ALIGN_LEFT
            gstBlockTable.TotalWidth = 515 : gstBlockTable.SpacingBefore = 10 : gstBlockTable.SpacingAfter = 0 : gstBlockTable.LockedWidth = True
            Dim bankTable As New PdfPTable(1)
            bankTable.WidthPercentage = 100
            Dim addBank = Sub(t As String)
                              Dim c = PhraseCell(New Phrase(t, New Font(baseFont, 7.5F)), Element.ALIGN_LEFT)
                              c.PaddingTop = 2.5F : c.PaddingBottom = 2.5F : c.PaddingLeft = 1.2F : c.PaddingRight = 1.2F : c.Border = 0
                              bankTable.AddCell(c)
                          End Sub
            addBank(branchBankName) : addBank(branchBankBranch) : addBank("A/c: " & branchBankAcNo) : addBank("IFSC: " & branchBankIFSC)
            ' These sums over the per-rate groups, not the header amounts, decide which tax
            ' columns appear.
            Dim totalTax As Decimal = 0 : Dim totalCgst As Decimal = 0 : Dim totalSgst As Decimal = 0 : Dim totalIgst As Decimal = 0
            For Each entry In gstRatesGrouped
                Dim v = entry.Value : totalTax += v.Taxable : totalCgst += v.Cgst : totalSgst += v.Sgst : totalIgst += v.Igst
            Next
            ' The Cgst and Sgst columns appear when gstTaxCol is True, and the Igst column when
            ' isCgstSgstOnly is True. isCgstSgstOnly is True when any group has IGST, or in IGST
            ' mode with no CGST or SGST. Whenever it is False, gstTaxCol is True, so at least one
            ' kind of tax column is always shown.
            Dim isCgstSgstOnly As Boolean = (totalIgst > 0) OrElse (Not IGSTinTable AndAlso totalCgst <= 0 AndAlso totalSgst <= 0)
            Dim gstTaxCol As Boolean = (totalCgst > 0) OrElse (totalSgst > 0) OrElse (IGSTinTable AndAlso Not isCgstSgstOnly)

            Dim gstBlockBodyCell As PdfPTable
            ' Four columns (Value, Gst%, Cgst, Sgst) for the split case and three (Value, Gst%,
            ' Igst) for the IGST case. The widths are relative shares of the nested table.
            If gstTaxCol AndAlso Not isCgstSgstOnly Then
                gstBlockBodyCell = New PdfPTable(4)
                gstBlockBodyCell.SetWidths({25, 18, 20, 20})
            ElseIf isCgstSgstOnly AndAlso Not gstTaxCol Then
                gstBlockBodyCell = New PdfPTable(3)
                gstBlockBodyCell.SetWidths({35, 23, 25})
            Else
                gstBlockBodyCell = New PdfPTable(3)
                gstBlockBodyCell.SetWidths({35, 23, 25})
            End If

            gstBlockBodyCell.WidthPercentage = 100
            Dim addGstBlkHdr = Sub(t As String, al As Integer)
                                   Dim c = PhraseCell(New Phrase(t, New Font(baseFontBoldItalic, 7)), al)
                                   c.PaddingTop = 2.5F : c.PaddingBottom = 2.5F : c.PaddingLeft = 1.5F : c.PaddingRight = 1.5F : c.Border = 0
                                   gstBlockBodyCell.AddCell(c)
                               End Sub

            ' The table has a header row, one row per rate and then a bold total row. Each row
            ' must add as many cells as the column count chosen above.
            addGstBlkHdr("Value", Element.ALIGN_RIGHT) : addGstBlkHdr("Gst%", Element.ALIGN_CENTER)
            If gstTaxCol Then addGstBlkHdr("Cgst", Element.ALIGN_RIGHT) : addGstBlkHdr("Sgst", Element.ALIGN_RIGHT)
            If isCgstSgstOnly Then addGstBlkHdr("Igst", Element.ALIGN_RIGHT)

            Dim addGstBlk = Sub(valText As String, align As Integer)
                                Dim c = PhraseCell(New Phrase(valText, New Font(baseFont, 7)), align)
                                c.PaddingTop = 2.5F : c.PaddingBottom = 2.5F : c.PaddingLeft = 1.2F : c.PaddingRight = 1.2F : c.Border = 0
                                gstBlockBodyCell.AddCell(c)
                            End Sub

            For Each entry In gstRatesGrouped
                Dim gr As Decimal = entry.Key : Dim gv = entry.Value
                addGstBlk(gv.Taxable.ToString("F2"), Element.ALIGN_RIGHT)
                ' Rates print with up to two decimals and no trailing zeros, so 3 prints as 3 and
                ' 1.5 as 1.5.
                addGstBlk(gr.ToString("0.##"), Element.ALIGN_CENTER)
                If gstTaxCol Then
                    addGstBlk(gv.Cgst.ToString("F2"), Element.ALIGN_RIGHT)
                    addGstBlk(gv.Sgst.ToString("F2"), Element.ALIGN_RIGHT)
                End If
                If isCgstSgstOnly Then
                    addGstBlk(gv.Igst.ToString("F2"), Element.ALIGN_RIGHT)
                End If
            Next

            Dim addGstBlkTotal = Sub(valText As String, align As Integer)
                                     Dim c = PhraseCell(New Phrase(valText, New Font(baseFontBoldItalic, 7)), align)
                                     c.PaddingTop = 2.5F : c.PaddingBottom = 2.5F : c.PaddingLeft = 2 : c.PaddingRight = 2 : c.Border = 0
                                     gstBlockBodyCell.AddCell(c)
                                 End Sub
            ' Totals use "N2", which adds the current culture's group separators (123456.5 becomes
            ' 123,456.50 under en-US). The group rows use "F2", which has none.
            addGstBlkTotal(totalTax.ToString("N2"), Element.ALIGN_RIGHT)
            addGstBlkTotal("", Element.ALIGN_CENTER)
            If gstTaxCol Then
                addGstBlkTotal(totalCgst.ToString("N2"), Element.ALIGN_RIGHT)
                addGstBlkTotal(totalSgst.ToString("N2"), Element.ALIGN_RIGHT)
            End If
            If isCgstSgstOnly Then
                addGstBlkTotal(totalIgst.ToString("N2"), Element.ALIGN_RIGHT)
            End If

            Dim gstBlockBodyTCell As New PdfPCell(gstBlockBodyCell)
            ' Border 15 sets all four sides (top 1, bottom 2, left 4, right 8).
            gstBlockBodyTCell.Border = 15
            gstBlockBodyTCell.BorderColor = BaseColor.LightGray
            gstBlockBodyTCell.PaddingTop = 4
            gstBlockBodyTCell.PaddingBottom = 4
            gstBlockBodyTCell.PaddingLeft = 4
            gstBlockBodyTCell.PaddingRight = 4

            ' --- Left Block (Bank & Payment Mode) ---
            Dim leftBlockBodyCell As New PdfPTable(2)
            leftBlockBodyCell.WidthPercentage = 100
            Dim hasBankInfo = Not String.IsNullOrWhiteSpace(branchBankAcNo) OrElse Not String.IsNullOrWhiteSpace(branchBankIFSC) OrElse Not String.IsNullOrWhiteSpace(branchBankName)

            ' ── Dynamic split based on actual content length ──────────────────────
            ' Measure each line's width so the table auto-sizes to fit.
            ' Column widths (total 300pt):
            '   Col 0 → left  block: bank details; min 120pt, max 230pt
            '   Col 1 → right block: the remainder
            Dim bankDynamicColW As Single = 0
            If hasBankInfo Then
                ' Use the font of each printed bank line
                If Not String.IsNullOrWhiteSpace(branchBankName) Then bankDynamicColW = Math.Max(bankDynamicColW, baseFontBoldItalic.GetWidthPoint(branchBankName.ToUpper(), 7.5F))
                If Not String.IsNullOrWhiteSpace(branchBankBranch) Then bankDynamicColW = Math.Max(bankDynamicColW, baseFont.GetWidthPoint(branchBankBranch.ToUpper(), 7))
                If Not String.IsNullOrWhiteSpace(branchBankAcNo) Then bankDynamicColW = Math.Max(bankDynamicColW, baseFont.GetWidthPoint("A/c: " & branchBankAcNo, 7.5F))
                If Not String.IsNullOrWhiteSpace(branchBankIFSC) Then bankDynamicColW = Math.Max(bankDynamicColW, baseFont.GetWidthPoint("IFSC: " & branchBankIFSC.ToUpper(), 7.5F))
            End If

            Dim colLeftW As Single = If(hasBankInfo, Math.Max(120, Math.Min(230, bankDynamicColW + 14)), 230)
            Dim colRightW As Single = 300 - colLeftW ' remaining width
            leftBlockBodyCell.SetWidths({colLeftW, colRightW})

            ' The reverse-charge line is fixed text. An empty BillMode prints CASH.
            Dim roundOffCellFont17 As PdfPCell = PhraseCell(New Phrase("Tax is payable on reverse Charges(Yes/No) : No", New Font(baseFont, 8.5F)), Element.ALIGN_LEFT)
            roundOffCellFont17.Colspan = 2
            roundOffCellFont17.PaddingBottom = 2
            leftBlockBodyCell.AddCell(roundOffCellFont17)

            Dim strBillMode As String = If(String.IsNullOrWhiteSpace(header.BillMode), "CASH", header.BillMode.ToUpper())
            Dim roundOffCellFont18 As PdfPCell = PhraseCell(New Phrase("Payment Mode : " & strBillMode, New Font(baseFont, 8.5F)), Element.ALIGN_LEFT)
            roundOffCellFont18.Colspan = 2
            roundOffCellFont18.PaddingBottom = 3
            leftBlockBodyCell.AddCell(roundOffCellFont18)

            Dim leftBlockBodyCell1 As New PdfPCell()
            ' The bank box has a border only when there is bank information. Its lines are
            ' Paragraphs with tight leading (8.5 to 9pt), so four lines fit in a small box.
            leftBlockBodyCell1.Border = If(hasBankInfo, 15, 0)
            leftBlockBodyCell1.BorderWidth = 0.5F
            leftBlockBodyCell1.BorderColor = BaseColor.LightGray
            leftBlockBodyCell1.PaddingTop = 3
            leftBlockBodyCell1.PaddingBottom = 4
            leftBlockBodyCell1.PaddingLeft = 4
            leftBlockBodyCell1.PaddingRight = 4

            ' 2. Bank Details Column (Col 0 of leftBlockBodyCell)
            If hasBankInfo Then
                If Not String.IsNullOrWhiteSpace(branchBankName) Then
                    Dim p0 As New Paragraph(branchBankName.ToUpper(), New Font(baseFontBoldItalic, 7.5F))
                    p0.Leading = 9
                    leftBlockBodyCell1.AddElement(p0)
                End If
                If Not String.IsNullOrWhiteSpace(branchBankBranch) Then
                    Dim p0 As New Paragraph(branchBankBranch.ToUpper(), New Font(baseFont, 7))
                    p0.Leading = 8.5F
                    leftBlockBodyCell1.AddElement(p0)
                End If
                If Not String.IsNullOrWhiteSpace(branchBankAcNo) Then
                    Dim p0 As New Paragraph("A/c: " & branchBankAcNo, New Font(baseFont, 7.5F)) : p0.Leading = 9 : leftBlockBodyCell1.AddElement(p0)
                End If
                If Not String.IsNullOrWhiteSpace(branchBankIFSC) Then
                    Dim p0 As New Paragraph("IFSC: " & branchBankIFSC.ToUpper(), New Font(baseFont, 7.5F)) : p0.Leading = 9 : leftBlockBodyCell1.AddElement(p0)
                End If
                ' Col 0: Left block holds bank info.
                leftBlockBodyCell.AddCell(leftBlockBodyCell1)
            Else
                Dim emptyLeftCell As New PdfPCell() : emptyLeftCell.Border = 0
                leftBlockBodyCell.AddCell(emptyLeftCell)
            End If

            ' Col 1: empty right cell.
            Dim rightCellBase As New PdfPCell() : rightCellBase.Border = 0
            leftBlockBodyCell.AddCell(rightCellBase)

            ' The per-rate table is added only when there are several rates. For a single rate,
            ' the right-hand summary already shows the percentage in its labels.
            If hasMultipleGstRates Then
                gstBlockBodyTCell.Colspan = 2
                gstBlockBodyTCell.PaddingTop = 4
                leftBlockBodyCell.AddCell(gstBlockBodyTCell)
            End If

            ' Left container cell spanning the summary rows
            Dim totalsBlockCell As New PdfPCell()
            totalsBlockCell.Border = 0 ' Borderless
            totalsBlockCell.Rowspan = 6
            totalsBlockCell.PaddingRight = 10
            totalsBlockCell.VerticalAlignment = Element.ALIGN_TOP
            totalsBlockCell.AddElement(leftBlockBodyCell)

            gstBlockTable.AddCell(totalsBlockCell)

            ' Totals — rows: Taxable, IGST or CGST/SGST, Total, Round Off, Final
            Dim greyColor As BaseColor = If(header.CgstAmount <= 0, BaseColor.GRAY, BaseColor.BLACK)
            Dim greyColorSg As BaseColor = If(header.SgstAmount <= 0, BaseColor.GRAY, BaseColor.BLACK)
            Dim greyColorIg As BaseColor = If(header.IgstAmount <= 0, BaseColor.GRAY, BaseColor.BLACK)
            Dim summRowHeight As Single = 14
            Dim cTotalLine As PdfPCell
            cTotalLine = PhraseCell(New Phrase("Taxable Amount", New Font(baseFontBoldItalic, 9)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
            cTotalLine = PhraseCell(New Phrase(header.TaxableValue.ToString("N2"), New Font(baseFontBoldItalic, 9)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
            ' usedSummaryRows counts the blank rows to add at the end. IGST takes one row where
            ' CGST and SGST take two, so one empty row is added after Final Amount to keep six
            ' rows beside the six-row left cell.
            Dim usedSummaryRows As Integer = 0
            ' IGST is shown when the header has an IGST amount, or when it has no CGST or SGST and
            ' the mode is IGST. Otherwise both the CGST and SGST lines print, even when they are
            ' zero. The labels include the percentage only for a single rate, for example "CGST
            ' 1.5%".
            If header.IgstAmount > 0 OrElse (header.CgstAmount <= 0 AndAlso header.SgstAmount <= 0 AndAlso Not IGSTinTable) Then
                Dim lgst As String = If(Not hasMultipleGstRates, $"IGST {header.IgstPer.ToString("0.##")}%", "IGST")
                cTotalLine = PhraseCell(New Phrase(lgst, New Font(baseFontBoldItalic, 9, 0, greyColorIg)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
                cTotalLine = PhraseCell(New Phrase(header.IgstAmount.ToString("N2"), New Font(baseFontBoldItalic, 9, 0, greyColorIg)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
                usedSummaryRows = 1
            Else
                Dim lcgst As String = If(Not hasMultipleGstRates, $"CGST {header.CgstPer.ToString("0.##")}%", "CGST")
                cTotalLine = PhraseCell(New Phrase(lcgst, New Font(baseFontBoldItalic, 9, 0, greyColor)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
                cTotalLine = PhraseCell(New Phrase(header.CgstAmount.ToString("N2"), New Font(baseFontBoldItalic, 9, 0, greyColor)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
                Dim lsgst As String = If(Not hasMultipleGstRates, $"SGST {header.SgstPer.ToString("0.##")}%", "SGST")
                cTotalLine = PhraseCell(New Phrase(lsgst, New Font(baseFontBoldItalic, 9, 0, greyColorSg)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
                cTotalLine = PhraseCell(New Phrase(header.SgstAmount.ToString("N2"), New Font(baseFontBoldItalic, 9, 0, greyColorSg)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
                usedSummaryRows = 0
            End If
            ' Total Value is computed from the header: 10000 + 150 + 150 + 0 = 10,300.00. Round
            ' off and Final Amount come straight from header.RoundOff and header.TotalAmount, not
            ' from this sum.
            Dim completeTotal = header.TaxableValue + header.CgstAmount + header.SgstAmount + header.IgstAmount
            ' ── Total Value ─────────────────────────────────────────────────────────
            cTotalLine = PhraseCell(New Phrase("Total Value", New Font(baseFontBoldItalic, 9)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
            cTotalLine = PhraseCell(New Phrase(completeTotal.ToString("N2"), New Font(baseFontBoldItalic, 9)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
            cTotalLine = PhraseCell(New Phrase("Round off", New Font(baseFontBoldItalic, 9)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
            cTotalLine = PhraseCell(New Phrase(header.RoundOff.ToString("N2"), New Font(baseFontBoldItalic, 9)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
            ' ── Final Total ─────────────────────────────────────────────────────────
            cTotalLine = PhraseCell(New Phrase("Final Amount", New Font(baseFontBoldItalic, 10)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = 15 : cTotalLine.VerticalAlignment = Element.ALIGN_BOTTOM : gstBlockTable.AddCell(cTotalLine)
            ' NoWrap keeps the rupee sign and the amount on one line even when the amount is wide.
            cTotalLine = PhraseCell(New Phrase("₹ " & header.TotalAmount.ToString("N2"), New Font(baseFontBoldItalic, 10)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = 15 : cTotalLine.NoWrap = True : cTotalLine.VerticalAlignment = Element.ALIGN_BOTTOM : gstBlockTable.AddCell(cTotalLine)
            For i As Integer = 1 To usedSummaryRows
                cTotalLine = PhraseCell(New Phrase("", New Font(baseFontBoldItalic, 9)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
                cTotalLine = PhraseCell(New Phrase("", New Font(baseFontBoldItalic, 9)), Element.ALIGN_RIGHT) : cTotalLine.MinimumHeight = summRowHeight : gstBlockTable.AddCell(cTotalLine)
            Next

            ' The top is at 822 - 572 + 10 = 260, on the rule after the total row.
            gstBlockTable.WriteSelectedRows(0, -1, 40, doc.Top - 572 + logoYOffset, writer.DirectContent)

            'AmounttoWords:
            Dim amtWordsTbl As New PdfPTable(1)
            amtWordsTbl.SetWidths({515})
            amtWordsTbl.HorizontalAlignment = Element.ALIGN_LEFT
            amtWordsTbl.TotalWidth = 515
            amtWordsTbl.SpacingBefore = 6
            amtWordsTbl.SpacingAfter = 0
            amtWordsTbl.LockedWidth = True
            Dim amtWcell As PdfPCell
            ' The words come from the same header.TotalAmount as the Final Amount line. The table
            ' is placed at 822 - 682 + 10 = 150.
            amtWcell = PhraseCell(New Phrase(AmountToWords(header.TotalAmount), New Font(baseFont, 9)), Element.ALIGN_LEFT)
            amtWcell.VerticalAlignment = Element.ALIGN_MIDDLE : amtWcell.MinimumHeight = 15
            amtWordsTbl.AddCell(amtWcell)
            amtWordsTbl.WriteSelectedRows(0, -1, 40, doc.Top - 682 + logoYOffset, writer.DirectContent)

            ' ── Signature row ────────────────────────────────────────────────────────
            Dim sigTable As New PdfPTable(2)
            sigTable.SetWidths({400, 115})
            sigTable.HorizontalAlignment = Element.ALIGN_LEFT
            sigTable.TotalWidth = 515
            sigTable.LockedWidth = True
            sigTable.SpacingBefore = 2
            sigTable.SpacingAfter = 3

            Dim sigCustCell As PdfPCell = PhraseCell(New Phrase("", New Font(baseFontItalic, 10)), Element.ALIGN_LEFT)
            sigCustCell.FixedHeight = 20
            sigTable.AddCell(sigCustCell)

            ' The branch name is upper-cased; an empty name prints "For " alone.
            Dim sigCompCell As PdfPCell = PhraseCell(New Phrase($"For {branchName.ToUpper()}", New Font(baseFontBoldItalic, 9)), Element.ALIGN_RIGHT)
            sigCompCell.FixedHeight = 20
            sigTable.AddCell(sigCompCell)

            Dim sigCustLabelCell As PdfPCell = PhraseCell(New Phrase(" ", New Font(baseFontItalic, 10)), Element.ALIGN_LEFT)
            sigCustLabelCell.FixedHeight = 30
            sigTable.AddCell(sigCustLabelCell)

            ' Signature image from branch master / category (falls back to Sign1.png)
            Dim signatureimage As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sign1.png")
            Dim sigImgCell As PdfPCell
            If invoiceSignatureImage IsNot Nothing Then
                Try

                    invoiceSignatureImage.ScaleToFit(100, 40)
                    invoiceSignatureImage.Alignment = Element.ALIGN_RIGHT
                    sigImgCell = New PdfPCell(invoiceSignatureImage)
                    sigImgCell.Border = 0
                    sigImgCell.HorizontalAlignment = Element.ALIGN_RIGHT
                    sigImgCell.VerticalAlignment = Element.ALIGN_BOTTOM
                Catch
                    sigImgCell = PhraseCell(New Phrase(" ", New Font(baseFont, 9)), Element.ALIGN_RIGHT)
                End Try
            ElseIf File.Exists(signatureimage) Then
                Try
                    Dim sigImage As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(signatureimage)
                    sigImage.ScaleToFit(100, 40)
                    sigImage.Alignment = Element.ALIGN_RIGHT
                    sigImgCell = New PdfPCell(sigImage)
                    sigImgCell.Border = 0
                    sigImgCell.HorizontalAlignment = Element.ALIGN_RIGHT
                    sigImgCell.VerticalAlignment = Element.ALIGN_BOTTOM
                Catch
                    sigImgCell = PhraseCell(New Phrase(" ", New Font(baseFont, 9)), Element.ALIGN_RIGHT)
                End Try
            Else
                sigImgCell = PhraseCell(New Phrase(" ", New Font(baseFont, 9)), Element.ALIGN_RIGHT)
            End If
            sigImgCell.FixedHeight = 40
            sigTable.AddCell(sigImgCell)

            Dim custFooterCell As PdfPCell = PhraseCell(New Phrase("Signature of the consignee", New Font(baseFontBoldItalic, 9)), Element.ALIGN_LEFT)
            custFooterCell.FixedHeight = 14
            sigTable.AddCell(custFooterCell)

            Dim compFooterCell As PdfPCell = PhraseCell(New Phrase("Authorised Signatory", New Font(baseFontBoldItalic, 9)), Element.ALIGN_RIGHT)
            compFooterCell.FixedHeight = 14
            sigTable.AddCell(compFooterCell)

            ' The top is at 822 - 700 + 10 = 132, 2pt below the black rule at 134.
            sigTable.WriteSelectedRows(0, -1, 40, doc.Top - 700 + logoYOffset, writer.DirectContent)

            ' ── Disclaimer ───────────────────────────────────────────────────────────
            Dim disclaimerTable As New PdfPTable(1)
            disclaimerTable.SetWidths({515})
            disclaimerTable.HorizontalAlignment = Element.ALIGN_LEFT
            disclaimerTable.TotalWidth = 515
            disclaimerTable.LockedWidth = True
            disclaimerTable.SpacingBefore = 2
            disclaimerTable.SpacingAfter = 3
            Dim disclaimerText As String = "This is a computer generated invoice and does not require original signature"
            Dim discriptionFonts As New Font(baseFont, 8, 0, BaseColor.DarkGray)
            Dim disclaimerCell As PdfPCell = PhraseCell(New Phrase(disclaimerText, discriptionFonts), Element.ALIGN_CENTER)
            disclaimerTable.AddCell(disclaimerCell)
            ' At 822 - 779 + 10 = 53, just under the light gray rule at 57.
            disclaimerTable.WriteSelectedRows(0, -1, 40, doc.Top - 779 + logoYOffset, writer.DirectContent)

            ' ── Divider lines ────────────────────────────────────────────────────────
            DrawLine(writer, 40, doc.Top - 217 + logoYOffset, doc.PageSize.Width - 40, doc.Top - 217 + logoYOffset, BaseColor.BLACK)   ' above receiver block
            DrawLine(writer, 40, doc.Top - 320 + logoYOffset, doc.PageSize.Width - 40, doc.Top - 320 + logoYOffset, BaseColor.GRAY)   ' above col-header
            DrawLine(writer, 40, doc.Top - 345 + logoYOffset, doc.PageSize.Width - 40, doc.Top - 345 + logoYOffset, BaseColor.GRAY)   ' after col-header, before items
            DrawLine(writer, 40, doc.Top - 551 + logoYOffset, doc.PageSize.Width - 40, doc.Top - 551 + logoYOffset, BaseColor.GRAY)   ' after items, before total
            DrawLine(writer, 40, doc.Top - 572 + logoYOffset, doc.PageSize.Width - 40, doc.Top - 572 + logoYOffset, BaseColor.GRAY)   ' after total, before tax summary
            DrawLine(writer, 40, doc.Top - 698 + logoYOffset, doc.PageSize.Width - 40, doc.Top - 698 + logoYOffset, BaseColor.BLACK) ' before sig
            DrawLine(writer, 40, doc.Top - 775 + logoYOffset, doc.PageSize.Width - 40, doc.Top - 775 + logoYOffset, BaseColor.LightGray)
            doc.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Returns a borderless cell with 2pt padding and vertically centred text. Callers then set the
    ''' height, colour and borders on the returned cell.
    ''' </summary>
    Private Shared Function PhraseCell(phrase As Phrase, align As Integer) As PdfPCell
        Return New PdfPCell(phrase) With {
            .Border = 0,
            .HorizontalAlignment = align,
            .VerticalAlignment = Element.ALIGN_MIDDLE,
            .Padding = 2
        }
    End Function


    Private Shared Sub DrawLine(writer As PdfWriter, x1 As Single, y1 As Single,
                                 x2 As Single, y2 As Single, color As BaseColor)
        ' SaveState and RestoreState wrap the stroke so its colour and 0.5pt width do not carry
        ' over to anything drawn later on DirectContent.
        Dim cb As PdfContentByte = writer.DirectContent
        cb.SaveState()
        cb.SetColorStroke(color)
        cb.SetLineWidth(0.5F)
        cb.MoveTo(x1, y1)
        cb.LineTo(x2, y2)
        cb.Stroke()
        cb.RestoreState()
    End Sub

    ' Converts a numeric amount into words
    Public Shared Function AmountToWords(ByVal amount As Decimal) As String
        ' Number-to-words conversion is done entirely by General_fn.AmountToWords.
        Return General_fn.AmountToWords(amount)
    End Function

    ' Interface Methods
    Public Function GeneratePdf(outputPath As String, data As InvoicePrintData) As Boolean Implements IInvoiceTemplate.GeneratePdf
        Try
            If data Is Nothing Then Return False

            Dim header As SalesHeaderData = TryCast(data.OriginalSalesHeader, SalesHeaderData)
            Dim rows As List(Of SalesRowData) = TryCast(data.OriginalSalesRows, List(Of SalesRowData))

            ' Fallback for preview if original lists are not provided
            If header Is Nothing Then
                header = New SalesHeaderData With {
                    .CustomerName = If(data.Customer IsNot Nothing, data.Customer.CustomerName, "DEMO CUSTOMER"),
                    .CustomerAddress1 = If(data.Customer IsNot Nothing, data.Customer.AddressLine1, ""),
                    .CustomerGstin = If(data.Customer IsNot Nothing, data.Customer.Gstin, ""),
                    .BillNo = If(data.Invoice IsNot Nothing, data.Invoice.InvoiceNo, "PREVIEW-001"),
                    .BillDate = If(data.Invoice IsNot Nothing, data.Invoice.InvoiceDate.ToString("dd/MM/yyyy"), Date.Now.ToString("dd/MM/yyyy")),
                    .TaxableValue = If(data.Totals IsNot Nothing, data.Totals.TaxableAmount, 0),
                    .CgstAmount = If(data.Totals IsNot Nothing, data.Totals.TotalCgst, 0),
                    .SgstAmount = If(data.Totals IsNot Nothing, data.Totals.TotalSgst, 0),
                    .IgstAmount = If(data.Totals IsNot Nothing, data.Totals.TotalIgst, 0),
                    .RoundOff = If(data.Totals IsNot Nothing, data.Totals.RoundOff, 0),
                    .TotalAmount = If(data.Totals IsNot Nothing, data.Totals.GrandTotal, 0),
                    .DocumentTitle = If(data.Invoice IsNot Nothing, data.Invoice.DocumentType, "TAX INVOICE")
                }
            End If

            ' Rows are mapped field by field from data.Items. With no items the list stays empty,
            ' which prints only the ten blank filler rows and zero totals.
            If rows Is Nothing Then
                rows = New List(Of SalesRowData)()
                If data.Items IsNot Nothing Then
                    For Each item In data.Items
                        rows.Add(New SalesRowData With {
                            .Name = item.ItemName,
                            .Hsn = item.HsnCode,
                            .GrsWt = item.GrossWeight,
                            .NetWt = item.NetWeight,
                            .Touch = item.Touch,
                            .PureWt = item.PureWeight,
                            .Mc = item.MakingCharge,
                            .StnAmt = item.StoneAmount,
                            .Amount = item.TotalAmount
                        })
                    Next
                End If
            End If

            GenerateInvoice(outputPath, header, rows)
            Return True
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError(ex.ToString())
            Return False
        End Try
    End Function

    Public Sub Print(data As InvoicePrintData) Implements IInvoiceTemplate.Print
        ' The file name is unique only to the second, so a second print within the same second
        ' overwrites the same file. Nothing is printed when generation fails, and the error is written to
        ' the trace log.
        Dim tempPdf As String = Path.Combine(Path.GetTempPath(), $"GalrevexSales_{Date.Now:yyyyMMdd_HHmmss}.pdf")
        If GeneratePdf(tempPdf, data) Then
            PrinterSettingsManager.PrintPdfDocument(tempPdf)
        End If
    End Sub
End Class

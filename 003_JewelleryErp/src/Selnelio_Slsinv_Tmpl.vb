' Builds a sales invoice PDF with iTextSharp by placing each section as a fixed-width table or
' rule at an absolute height, rather than letting the document flow. GenerateInvoice first gathers
' branch details and images. It then writes, in order, the logo, the title with address and QR
' code, the invoice facts, the two address columns, item rows with totals, a GST summary with bank
' details, the amount in words, the signature block and a footer. Only item rows may continue over
' pages. GeneratePdf adapts generic print data into the header and rows that routine needs, and
' Print writes a temporary file before printing it.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO
Imports System.Collections.Generic
Imports System.Linq

''' <summary>
''' Offers the same layout two ways: a Shared routine that takes the sales header and rows directly,
''' and, through IInvoiceTemplate, an instance that works from InvoicePrintData. The instance keeps
''' no state of its own.
''' </summary>
Public Class Selnelio_Slsinv_Tmpl
    Implements IInvoiceTemplate

    ' =========================================================================
    '  PUBLIC ENTRY POINT  —  saves a sales invoice PDF to outputPath
    ' =========================================================================
    Public Shared Sub GenerateInvoice(outputPath As String, header As SalesHeaderData, rows As List(Of SalesRowData))

        ' Every branch field starts as an empty string. When the branch row, a column or the whole
        ' lookup is missing, the string formatting further down prints blanks instead of failing
        ' on Nothing.
        Dim branchName As String = ""
        Dim addr1 As String = ""
        Dim addr2 As String = ""
        Dim addr3 As String = ""
        Dim phone As String = ""
        Dim email As String = ""
        Dim gstin As String = ""
        Dim stateCode As String = ""
        Dim bankName As String = ""
        Dim bankBranch As String = ""
        Dim ifsc As String = ""
        Dim accNo As String = ""
        Dim brLogoBase64 As String = ""
        Dim brSignBase64 As String = ""
        Dim printLogoOnly As Boolean = False
        Try
            ' ── Branch details ──
            Dim brId As Integer = 1
            ' A missing header or a BranchId of zero or below both select branch 1. For example,
            ' BranchId 4 reads branch 4, while BranchId 0 reads branch 1.
            Dim hBranchId As Integer = If(header IsNot Nothing AndAlso header.BranchId > 0, header.BranchId, 1)
            brId = hBranchId

            Dim brRow = BranchHelper.GetBranchRow(brId)
            ' fall back to default branch if requested branch not found
            If brRow Is Nothing Then brRow = BranchHelper.GetBranchRow(1)

            ' Each field is copied only when its column exists in the row's table, is not DBNull
            ' and is non-empty, so a branch table without, say, an IFSC column leaves ifsc blank.
            ' An exception anywhere in this block is swallowed, and the invoice is still drawn
            ' with whatever fields were read before the failure.
            If brRow IsNot Nothing Then
                If brRow.Table.Columns.Contains("BranchName") AndAlso Not IsDBNull(brRow("BranchName")) AndAlso Not String.IsNullOrEmpty(brRow("BranchName").ToString()) Then
                    branchName = brRow("BranchName").ToString()
                End If
                If brRow.Table.Columns.Contains("Address1") AndAlso Not IsDBNull(brRow("Address1")) AndAlso Not String.IsNullOrEmpty(brRow("Address1").ToString()) Then
                    addr1 = brRow("Address1").ToString()
                End If
                If brRow.Table.Columns.Contains("Address2") AndAlso Not IsDBNull(brRow("Address2")) AndAlso Not String.IsNullOrEmpty(brRow("Address2").ToString()) Then
                    addr2 = brRow("Address2").ToString()
                End If
                If brRow.Table.Columns.Contains("Address3") AndAlso Not IsDBNull(brRow("Address3")) AndAlso Not String.IsNullOrEmpty(brRow("Address3").ToString()) Then
                    addr3 = brRow("Address3").ToString()
                End If
                If brRow.Table.Columns.Contains("Phone") AndAlso Not IsDBNull(brRow("Phone")) AndAlso Not String.IsNullOrEmpty(brRow("Phone").ToString()) Then
                    phone = brRow("Phone").ToString()
                End If
                If brRow.Table.Columns.Contains("Email") AndAlso Not IsDBNull(brRow("Email")) AndAlso Not String.IsNullOrEmpty(brRow("Email").ToString()) Then
                    email = brRow("Email").ToString()
                End If
                If brRow.Table.Columns.Contains("GSTIN") AndAlso Not IsDBNull(brRow("GSTIN")) AndAlso Not String.IsNullOrEmpty(brRow("GSTIN").ToString()) Then
                    gstin = brRow("GSTIN").ToString()
                End If
                If brRow.Table.Columns.Contains("StateCode") AndAlso Not IsDBNull(brRow("StateCode")) AndAlso Not String.IsNullOrEmpty(brRow("StateCode").ToString()) Then
                    stateCode = brRow("StateCode").ToString()
                End If
                If brRow.Table.Columns.Contains("LogoBase64") AndAlso Not IsDBNull(brRow("LogoBase64")) AndAlso Not String.IsNullOrEmpty(brRow("LogoBase64").ToString()) Then
                    brLogoBase64 = brRow("LogoBase64").ToString()
                End If
                If brRow.Table.Columns.Contains("SignatureBase64") AndAlso Not IsDBNull(brRow("SignatureBase64")) AndAlso Not String.IsNullOrEmpty(brRow("SignatureBase64").ToString()) Then
                    brSignBase64 = brRow("SignatureBase64").ToString()
                End If
                If brRow.Table.Columns.Contains("BankName") AndAlso Not IsDBNull(brRow("BankName")) AndAlso Not String.IsNullOrEmpty(brRow("BankName").ToString()) Then
                    bankName = brRow("BankName").ToString()
                End If
                If brRow.Table.Columns.Contains("BankBranch") AndAlso Not IsDBNull(brRow("BankBranch")) AndAlso Not String.IsNullOrEmpty(brRow("BankBranch").ToString()) Then
                    bankBranch = brRow("BankBranch").ToString()
                End If
                If brRow.Table.Columns.Contains("IFSC") AndAlso Not IsDBNull(brRow("IFSC")) AndAlso Not String.IsNullOrEmpty(brRow("IFSC").ToString()) Then
                    ifsc = brRow("IFSC").ToString()
                End If
                If brRow.Table.Columns.Contains("AccountNo") AndAlso Not IsDBNull(brRow("AccountNo")) AndAlso Not String.IsNullOrEmpty(brRow("AccountNo").ToString()) Then
                    accNo = brRow("AccountNo").ToString()
                End If
                ' PrintLogoOnly is read last, so a value that Convert.ToBoolean cannot convert
                ' ends the block only after every text field is set. When true, later code
                ' enlarges the logo box, pins the logo near the page top and leaves the branch
                ' name out of the centred address block.
                If brRow.Table.Columns.Contains("PrintLogoOnly") AndAlso Not IsDBNull(brRow("PrintLogoOnly")) Then
                    printLogoOnly = Convert.ToBoolean(brRow("PrintLogoOnly"))
                End If
            End If

        Catch ex As Exception

        End Try

        Try

            ' A category's images take precedence over the branch's. BillCategory is preferred,
            ' with CategoryName used when it is empty. A blank result skips the lookup, so the
            ' branch images stay in force.
            Dim rawCat As String = If(Not String.IsNullOrEmpty(header.BillCategory), header.BillCategory, header.CategoryName)
            If Not String.IsNullOrWhiteSpace(rawCat) Then
                If DataCache.CategoriesTable IsNot Nothing Then
                    ' The name is trimmed and its single quotes are doubled for DataTable.Select
                    ' filter syntax, so Men's becomes CategoryName = 'Men''s'. Only the first
                    ' matching row is used, and each of its images replaces the branch one only
                    ' when the category value is not blank.
                    Dim catRows = DataCache.CategoriesTable.Select(String.Format("CategoryName = '{0}'", rawCat.Trim().Replace("'", "''")))
                    If catRows.Length > 0 Then
                        Dim catRow = catRows(0)
                        If catRow.Table.Columns.Contains("LogoBase64") AndAlso Not IsDBNull(catRow("LogoBase64")) Then
                            If Not String.IsNullOrWhiteSpace(catRow("LogoBase64").ToString()) Then
                                brLogoBase64 = catRow("LogoBase64").ToString()
                            End If
                        End If
                        If catRow.Table.Columns.Contains("SignatureBase64") AndAlso Not IsDBNull(catRow("SignatureBase64")) Then
                            If Not String.IsNullOrWhiteSpace(catRow("SignatureBase64").ToString()) Then
                                brSignBase64 = catRow("SignatureBase64").ToString()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' ignore category logo lookup failures
        End Try

        Dim logoImg As iTextSharp.text.Image = Nothing
        Dim signImg As iTextSharp.text.Image = Nothing
        ' Images are decoded once here from whichever base64 text survived the branch and category
        ' steps. An empty string leaves the image as Nothing, so the file fallbacks further down
        ' are tried instead.
        If Not String.IsNullOrEmpty(brLogoBase64) Then logoImg = BranchHelper.GetImageFromBase64(brLogoBase64)
        If Not String.IsNullOrEmpty(brSignBase64) Then signImg = BranchHelper.GetImageFromBase64(brSignBase64)

        ' On A4 (595 x 842 points) with a top margin of 20, doc.Top is 822. Every section below is
        ' written at an absolute Y measured down from doc.Top; only item rows past the twelfth go on
        ' to further pages. Tables start at x 40 and are 515 wide, ending at 555, which is the page
        ' width minus 40.
        Dim doc As New Document(PageSize.A4, 40, 30, 20, 20)

        ' FileMode.Create replaces any existing file at outputPath. doc.Close finishes the PDF
        ' before the Using block disposes the stream. An exception thrown below, such as one for a
        ' missing font file, leaves this method, and GeneratePdf catches it.
        Using fs As New FileStream(outputPath, FileMode.Create)

            Dim writer As PdfWriter = PdfWriter.GetInstance(doc, fs)
            ' ── Reusable font objects (load once, create many writes) ──
            Dim baseFontPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "segoeui.ttf")
            Dim boldFontPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "segoeuib.ttf")
            Dim baseFontItalicPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "segoeuii.ttf")
            Dim baseFontBoldPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "seguisb.ttf")

            ' The fonts are read from the system fonts folder and embedded with IDENTITY_H
            ' encoding, so any Unicode character the font holds can be drawn, including the rupee
            ' sign in the final amount. These four BaseFont objects are shared by every Font
            ' created below, so each file is loaded once per invoice.
            Dim baseFont As BaseFont = BaseFont.CreateFont(baseFontPath, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            Dim boldFont As BaseFont = BaseFont.CreateFont(boldFontPath, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            Dim baseFontItalic As BaseFont = BaseFont.CreateFont(baseFontItalicPath, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            Dim baseFontBold As BaseFont = BaseFont.CreateFont(baseFontBoldPath, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)

            Dim rowHeight As Single
            ' subTotalCustome is added to every absolute Y position below, so changing it moves
            ' the whole layout together. With 10, each section sits 10 points higher than its bare
            ' offset from doc.Top.
            Dim subTotalCustome As Single = 10.0F

            ' The document must be open before the writer's DirectContent can be drawn on, and
            ' every WriteSelectedRows call below depends on that open page.
            doc.Open()


            ' ── FIRST: Logo + Title Block ──

            Dim logoTable As New PdfPTable(1)
            ' Because LockedWidth is set, TotalWidth 515 is the real width and SetWidths only sets
            ' proportions. The single column therefore runs from x 40 to x 555.
            logoTable.SetWidths(New Single() {515}) ' Total width for the table
            logoTable.HorizontalAlignment = Element.ALIGN_CENTER
            logoTable.TotalWidth = 515
            logoTable.SpacingBefore = 0
            logoTable.SpacingAfter = 0
            logoTable.LockedWidth = True

            'Load Logo
            Dim logoSourcePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Psgimg.png")



            ' imgCell is assigned on every path of the If below, with either the image or an empty
            ' phrase, so the property settings after it always have a cell to work on.
            Dim imgCell As PdfPCell
            ' ── Logo ──
            Dim logoMaxWidth As Single = If(printLogoOnly, 309.12F, 242.88F)
            ' The box is larger in logo-only mode because the branch name line is dropped there.
            ' 104.88 points is 3.7 cm at 72 points per inch.
            Dim logoMaxHeight As Single = If(printLogoOnly, 104.88F, 82.8F) ' 3.7 cm : 2.92 cm
            ' The placeholder and the logo cell both use this height, and YlogoEnd depends on it.
            ' When no image loads, the full box height is kept.
            Dim actualLogoHeight As Single = logoMaxHeight   ' default for placeholder

            ' A decoded branch or category logo wins, then Psgimg.png beside the application, then
            ' an empty cell. ScaleToFit keeps the aspect ratio. A 400 by 100 image in normal mode
            ' is scaled by the smaller of 242.88/400 and 82.8/100, giving 242.88 by 60.72, so
            ' actualLogoHeight becomes 60.72. A failure while loading or scaling leaves an empty
            ' cell instead.
            If logoImg IsNot Nothing Then
                Try
                    logoImg.ScaleToFit(logoMaxWidth, logoMaxHeight)
                    logoImg.Alignment = Element.ALIGN_CENTER
                    actualLogoHeight = logoImg.ScaledHeight
                    imgCell = New PdfPCell(logoImg)
                Catch
                    imgCell = New PdfPCell(New Phrase("", New Font(baseFontBold, 9)))
                End Try
            ElseIf File.Exists(logoSourcePath) Then
                Try
                    logoImg = iTextSharp.text.Image.GetInstance(logoSourcePath)
                    logoImg.ScaleToFit(logoMaxWidth, logoMaxHeight)
                    logoImg.Alignment = Element.ALIGN_CENTER
                    actualLogoHeight = logoImg.ScaledHeight
                    imgCell = New PdfPCell(logoImg)
                Catch
                    imgCell = New PdfPCell(New Phrase("", New Font(baseFontBold, 9)))
                End Try
            Else
                imgCell = New PdfPCell(New Phrase("", New Font(baseFontBold, 9)))
            End If

            ' The cell is fixed at the logo's scaled height with no vertical padding, so the table
            ' is exactly as tall as the logo. That is what lets YlogoEnd put the logo's bottom
            ' edge on YlogoStart.
            imgCell.BorderColor = BaseColor.WHITE
            imgCell.VerticalAlignment = Element.ALIGN_BOTTOM
            imgCell.HorizontalAlignment = Element.ALIGN_CENTER
            imgCell.FixedHeight = actualLogoHeight  ' always use actual logo height
            imgCell.PaddingBottom = 0
            imgCell.PaddingTop = 0

            logoTable.AddCell(imgCell)

            ' Define the top and bottom of the logo and title block
            Dim YlogoStart As Single = doc.Top - 85 + subTotalCustome
            ' WriteSelectedRows takes the table's top edge. Normally the logo's bottom edge is
            ' YlogoStart (747), so a 60-point logo has its top at 807. In logo-only mode the top is
            ' pinned at 832, and a full-height logo reaches down to 727.12.
            Dim YlogoEnd As Single = If(printLogoOnly, doc.Top + subTotalCustome, YlogoStart + actualLogoHeight)

            ' Write the logo table to the document
            logoTable.WriteSelectedRows(0, -1, 40, YlogoEnd, writer.DirectContent)

            ' ── SECOND: Title / Company + QR on one row ──

            Dim titleTable As New PdfPTable(3)
            ' The three relative widths sum to 550 and are scaled to the locked 515. That gives
            ' about 117, 281 and 117 points to the title, the address block and the QR code.
            titleTable.SetWidths(New Single() {125, 300, 125}) ' 3 columns
            titleTable.HorizontalAlignment = Element.ALIGN_LEFT
            titleTable.TotalWidth = 515
            titleTable.SpacingBefore = 0
            titleTable.SpacingAfter = 0
            titleTable.LockedWidth = True

            ' ── Left cell (Document Title) ──
            Dim docTitleStr As String = If(Not String.IsNullOrEmpty(header.DocumentTitle), header.DocumentTitle, "Sales Invoice")
            Dim titleCell As New PdfPCell
            ' The title falls back to Sales Invoice when the header has none. It sits at the
            ' bottom of a 70-point cell so it lines up with the bottom of the QR code cell in the
            ' same row.
            titleCell = PhraseCell(New Phrase(docTitleStr, New Font(baseFont, 14)), 0)
            titleCell.FixedHeight = 70
            titleCell.PaddingBottom = 0
            titleCell.VerticalAlignment = Element.ALIGN_BOTTOM
            titleCell.BorderColor = BaseColor.WHITE
            titleTable.AddCell(titleCell)

            ' Middle cell: Centered address block (nested table for vertical centering)
            Dim centerTable As New PdfPTable(1)
            centerTable.HorizontalAlignment = Element.ALIGN_CENTER
            centerTable.TotalWidth = 300
            centerTable.LockedWidth = True

            ' Each address line becomes a centred, borderless, 14-point-high cell in the nested
            ' one-column table. In normal mode the five lines take 70 points, matching the cells
            ' on either side, before the trailing blank cell is added.
            Dim centerCells As Action(Of String, Single) = Sub(text As String, size As Single)
                                                               Dim c = PhraseCell(New Phrase(text, New Font(baseFontBold, size)), 1)
                                                               c.FixedHeight = 14
                                                               c.BorderColor = BaseColor.WHITE
                                                               c.PaddingTop = 0
                                                               centerTable.AddCell(c)
                                                           End Sub

            ' Get Branch Details:
            If Not printLogoOnly Then
                centerCells(branchName, 9)
            End If
            ' Address parts are joined without checking for blanks, so an empty Address2 still
            ' prints the comma after Address1. The state name in the next line is fixed text; only
            ' the state code comes from the branch.
            centerCells(String.Format("{0}, {1}", addr1, addr2), 9)
            centerCells($"{addr3}, STATE : KERALA, STATE CODE " & stateCode, 9)
            centerCells($"Contact: {phone}, E-mail: {email}", 9)
            centerCells($"GSTIN : {gstin}", 9)

            ' The trailing blank cell adds space below the GSTIN line inside the wrapper cell.
            Dim blankCell As PdfPCell = PhraseCell(New Phrase("", New Font(baseFontBold, 10)), 1)
            blankCell.BorderColor = BaseColor.WHITE
            centerTable.AddCell(blankCell)


            ' Wrap centerTable in a cell to place in titleTable
            Dim centerWrapper As New PdfPCell(centerTable)
            centerWrapper.BorderColor = BaseColor.WHITE
            centerWrapper.PaddingTop = 0
            titleTable.AddCell(centerWrapper)


            ' Get IRN Number:
            Dim stateStr As String = ""
            ' irnValue keeps the full header text for the QR code, while cleanIrn is the shorter
            ' form printed as text among the invoice details.
            Dim irnValue As String = If(String.IsNullOrEmpty(header.IRN), "", header.IRN)
            Dim cleanIrn As String = irnValue
            ' Text longer than 64 characters is searched for the marker "Irn":", and the 64
            ' characters after it are kept if that many remain. For {"AckNo":1,"Irn":"<64
            ' characters>",...} only those 64 characters are printed. Without the marker, the
            ' whole text is kept.
            If cleanIrn.Length > 64 Then
                Dim idx As Integer = cleanIrn.IndexOf("""Irn"":""")
                If idx >= 0 Then
                    Dim startIdx As Integer = idx + """Irn"":""".Length
                    If cleanIrn.Length >= startIdx + 64 Then
                        cleanIrn = cleanIrn.Substring(startIdx, 64)
                    End If
                End If
            End If
            ' Values under 10 characters print nothing. As a result, the later Length > 5 test
            ' passes only for values of 10 or more characters.
            If cleanIrn.Length < 10 Then
                cleanIrn = ""
            End If

            ' Right cell: QR Code
            Dim qrCell As New PdfPCell
            ' The QR code encodes the uncut irnValue, not cleanIrn, and is only attempted above 20
            ' characters. It uses error correction level Q and 20 pixels per module, and the PNG
            ' is then shrunk to fit an 80 by 80 point box. Any failure leaves an empty
            ' right-aligned cell.
            If irnValue.Length > 20 Then
                Try
                    Dim qrText As String = irnValue
                    Dim qrCodeData As QRCoder.QRCodeData = New QRCoder.QRCodeGenerator().CreateQrCode(qrText, QRCoder.QRCodeGenerator.ECCLevel.Q)
                    Dim qrCodeImage As QRCoder.PngByteQRCode = New QRCoder.PngByteQRCode(qrCodeData)
                    Dim qrByteArr As Byte() = qrCodeImage.GetGraphic(20, True)


                    Dim qrImage As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(qrByteArr)
                    qrImage.ScaleToFit(80, 80)
                    qrImage.Alignment = Element.ALIGN_RIGHT
                    qrCell = New PdfPCell(qrImage)

                Catch
                    qrCell = PhraseCell(New Phrase("", New Font(baseFontBold, 10)), 2)
                End Try
            Else
                qrCell = PhraseCell(New Phrase("", New Font(baseFontBold, 10)), 2)
            End If

            ' The 70-point fixed height with bottom alignment matches the title cell, so the title
            ' text and the QR code share the row's bottom edge.
            qrCell.FixedHeight = 70
            qrCell.PaddingBottom = 0
            qrCell.VerticalAlignment = Element.ALIGN_BOTTOM
            qrCell.BorderColor = BaseColor.WHITE
            titleTable.AddCell(qrCell)

            ' Write the top middle right portion table to the document
            titleTable.WriteSelectedRows(0, -1, 40, YlogoStart, writer.DirectContent)


            ' ── THIRD: Invoice Info + Billing Address on one row ──

            Dim midTable As New PdfPTable(2)
            ' The left column is 200 points wide and the right 315. Left cells hold the invoice
            ' number and date; right cells hold supply details aligned right. Each row takes the
            ' height of its tallest cell.
            midTable.SetWidths(New Single() {200, 315}) ' 2 columns
            midTable.HorizontalAlignment = Element.ALIGN_LEFT
            midTable.TotalWidth = 515
            midTable.LockedWidth = True
            midTable.SpacingBefore = 20

            ' ── Left cell (Invoice Information) ──
            Dim midCell As New PdfPCell()
            midCell = PhraseCell(New Phrase("Invoice No  :  " & header.BillNo, New Font(baseFont, 10)), 0)
            midTable.AddCell(midCell)
            ' Place of Supply prefers the customer's post, then the district, both trimmed and
            ' upper-cased, and finally the literal KERALA. For example, a blank post and a
            ' district of " north " give NORTH.
            Dim posText As String = If(String.IsNullOrWhiteSpace(header.CustomerPost), If(String.IsNullOrWhiteSpace(header.CustomerDistrict), "KERALA", header.CustomerDistrict.Trim().ToUpper()), header.CustomerPost.Trim().ToUpper())
            midCell = PhraseCell(New Phrase("Place of Supply  :  " & posText, New Font(baseFont, 9)), 2)
            midCell.MinimumHeight = 15
            midTable.AddCell(midCell)

            midCell = PhraseCell(New Phrase("Date  :  " & header.BillDate, New Font(baseFont, 10)), 0)
            midTable.AddCell(midCell)
            midCell = PhraseCell(New Phrase("Transportation Mode  :  " & "BY HAND", New Font(baseFont, 9)), 2)
            midCell.MinimumHeight = 15
            midTable.AddCell(midCell)

            If stateStr.Length > 0 Then
                midCell = PhraseCell(New Phrase(stateStr, New Font(baseFont, 8)), 0)
            Else
                midCell = PhraseCell(New Phrase("", New Font(baseFont, 8)), 0)
            End If
            midTable.AddCell(midCell)
            ' The IRN line appears only when cleanIrn survived the trimming above. Otherwise an
            ' empty cell is still added, because a PdfPTable renders only complete rows.
            If cleanIrn.Length > 5 Then
                midCell = PhraseCell(New Phrase("IRN : " & cleanIrn, New Font(baseFont, 8)), 2)
            Else
                midCell = PhraseCell(New Phrase("", New Font(baseFont, 8)), 2)
            End If
            midCell.MinimumHeight = 15
            midTable.AddCell(midCell)

            ' Write the mid table to the document
            Dim Ymid As Single = doc.Top - 165 + subTotalCustome
            ' With doc.Top at 822 and the offset of 10, this block's top edge is at 667, below the
            ' title row that began at 747.
            midTable.WriteSelectedRows(0, -1, 40, Ymid, writer.DirectContent)

            ' ── FOURTH: Address Tables ──
            Dim YaddressTable As Single = 217
            ' Yaddress works out to 615, the height of the black rule drawn later at doc.Top -
            ' 217. The headings therefore sit directly under that rule, and the line rows start 15
            ' points lower.
            Dim Yaddress As Single = doc.Top - YaddressTable + subTotalCustome
            Dim addressTable As New PdfPTable(2)
            addressTable.HorizontalAlignment = Element.ALIGN_LEFT
            addressTable.TotalWidth = 515
            addressTable.LockedWidth = True


            Dim addCell As New PdfPCell()
            addCell = PhraseCell(New Phrase("Details of Receiver(Billed to)", New Font(baseFontBold, 9)), 0)
            addressTable.AddCell(addCell)
            addCell = PhraseCell(New Phrase("Details of Consignee(Shipped to)", New Font(baseFontBold, 9)), 0)
            addCell.MinimumHeight = 15
            addressTable.AddCell(addCell)

            ' ── Parse CustomerAddress1 / CustomerAddress2 for fine-grained control ──
            Dim custAddr1 As String = header.CustomerAddress1
            Dim custAddr2 As String = header.CustomerAddress2

            ' Fallback: If Address Line 1 is empty, split the single CustomerAddress
            If String.IsNullOrEmpty(custAddr1) AndAlso Not String.IsNullOrEmpty(header.CustomerAddress) Then
                ' A double space usually marks Street | Locality separation
                If header.CustomerAddress.Contains("  ") Then
                    ' Only the first double space splits the address. "12 Main Road  Town" gives
                    ' "12 Main Road" and "Town", and everything after the first double space goes
                    ' to the second line.
                    Dim split = header.CustomerAddress.IndexOf("  ")
                    custAddr1 = header.CustomerAddress.Substring(0, split).Trim()
                    custAddr2 = header.CustomerAddress.Substring(split).Trim()
                ElseIf header.CustomerAddress.Contains(",") Then
                    ' Without a double space, commas are used: the first part becomes line one,
                    ' and the rest are rejoined with ", ". "Shop 5, Market Road, Town" gives "Shop
                    ' 5" and "Market Road, Town".
                    Dim parts = header.CustomerAddress.Split(","c)
                    If parts.Length >= 2 Then
                        custAddr1 = parts(0).Trim()
                        custAddr2 = String.Join(", ", parts, 1, parts.Length - 1).Trim()
                    Else
                        custAddr1 = header.CustomerAddress
                    End If
                Else
                    custAddr1 = header.CustomerAddress
                End If
            End If

            Dim indent As String = "    " ' 4 spaces for indentation
            ' ── Left column: Receiver / Billed to ──
            Dim receiverLines As New List(Of String)
            ' Receiver lines are added only when non-blank, so missing fields close up instead of
            ' leaving gaps. The order is name, two address lines, city-pin, district, GSTIN and
            ' state.
            If Not String.IsNullOrWhiteSpace(header.CustomerName) Then receiverLines.Add(header.CustomerName)
            If Not String.IsNullOrWhiteSpace(custAddr1) Then receiverLines.Add(custAddr1)
            If Not String.IsNullOrWhiteSpace(custAddr2) Then receiverLines.Add(custAddr2)

            ' Build "City - Pin"
            Dim cityPin As String = ""
            If Not String.IsNullOrWhiteSpace(header.CustomerPost) Then cityPin = header.CustomerPost.Trim()
            If Not String.IsNullOrWhiteSpace(header.CustomerPin) Then
                ' cityPin uses " - " only when both post and PIN exist. Post "Town" and PIN
                ' "123456" give "Town - 123456", while a PIN alone gives "123456".
                cityPin &= If(cityPin = "", "", " - ") & header.CustomerPin.Trim()
            End If
            If Not String.IsNullOrWhiteSpace(cityPin) Then receiverLines.Add(cityPin)
            If Not String.IsNullOrWhiteSpace(header.CustomerDistrict) Then receiverLines.Add(header.CustomerDistrict.Trim())
            If Not String.IsNullOrWhiteSpace(header.CustomerGstin) Then receiverLines.Add("GSTIN : " & header.CustomerGstin)
            If Not String.IsNullOrWhiteSpace(header.CustomerState) OrElse Not String.IsNullOrWhiteSpace(header.CustomerStateCode) Then
                receiverLines.Add($"STATE : {header.CustomerState} STATE CODE : {header.CustomerStateCode}")
            End If
            ' The list is padded to 6, and later to the consignee count, so the loop below can index
            ' every line. For example, name, two address lines, city-pin, district, GSTIN and
            ' state make 7 lines, and all 7 are printed.
            While receiverLines.Count < 6 : receiverLines.Add("") : End While

            ' ── Right column: Consignee / Shipped to ──
            Dim shipName As String = If(String.IsNullOrEmpty(header.ShippingName), header.CustomerName, header.ShippingName)
            ' Each consignee field falls back to the customer's value on its own. A shipping name
            ' with no shipping address therefore prints the customer's address lines beneath it.
            Dim shipAddr1 As String = If(String.IsNullOrEmpty(header.ShippingAddress1), custAddr1, header.ShippingAddress1)
            Dim shipAddr2 As String = If(String.IsNullOrEmpty(header.ShippingAddress2), custAddr2, header.ShippingAddress2)
            Dim shipGstin As String = If(String.IsNullOrEmpty(header.ShippingGstin), header.CustomerGstin, header.ShippingGstin)
            Dim shipState As String = If(String.IsNullOrEmpty(header.ShippingState), header.CustomerState, header.ShippingState)
            Dim shipStateCode As String = If(String.IsNullOrEmpty(header.ShippingStateCode), header.CustomerStateCode, header.ShippingStateCode)

            Dim consigneeLines As New List(Of String)
            If Not String.IsNullOrWhiteSpace(shipName) Then consigneeLines.Add(shipName)
            If Not String.IsNullOrWhiteSpace(shipAddr1) Then consigneeLines.Add(shipAddr1)
            If Not String.IsNullOrWhiteSpace(shipAddr2) Then consigneeLines.Add(shipAddr2)
            ' City-pin and district have no shipping counterpart, so the consignee column repeats
            ' the customer's. This column's state line also has a comma after the state, which the
            ' receiver line lacks.
            If Not String.IsNullOrWhiteSpace(cityPin) Then consigneeLines.Add(cityPin)
            If Not String.IsNullOrWhiteSpace(header.CustomerDistrict) Then consigneeLines.Add(header.CustomerDistrict.Trim())
            If Not String.IsNullOrWhiteSpace(shipGstin) Then consigneeLines.Add("GSTIN : " & shipGstin)
            If Not String.IsNullOrWhiteSpace(shipState) OrElse Not String.IsNullOrWhiteSpace(shipStateCode) Then
                consigneeLines.Add($"STATE : {shipState},  STATE CODE : {shipStateCode}")
            End If
            While consigneeLines.Count < 6 : consigneeLines.Add("") : End While
            ' Both lists end at the same length, so the loop can read index i from each. For
            ' example, with 7 receiver lines and 5 consignee lines, the consignee list is padded
            ' to 6 and then to 7, giving 7 rows of 13 points, 91 points in all.
            Dim addrLineCount As Integer = Math.Max(receiverLines.Count, consigneeLines.Count)
            While receiverLines.Count < addrLineCount : receiverLines.Add("") : End While
            While consigneeLines.Count < addrLineCount : consigneeLines.Add("") : End While

            Dim innerAddrTable As New PdfPTable(2)
            innerAddrTable.HorizontalAlignment = Element.ALIGN_LEFT
            innerAddrTable.TotalWidth = 515
            innerAddrTable.LockedWidth = True

            ' There is one 13-point row per line, at least 6 rows (78 points, from 600 down to 522)
            ' below the address headings.
            For i As Integer = 0 To addrLineCount - 1
                ' Left sub-column
                Dim leftCell As New PdfPCell()
                ' Non-empty lines are indented by four spaces, while padding lines stay empty. The
                ' fixed 13-point height keeps every row the same size, so a line too long for its
                ' half-width column does not enlarge its row.
                leftCell = PhraseCell(New Phrase(If(receiverLines(i) = "", "", indent & receiverLines(i)), New Font(baseFont, 8)), 0)
                leftCell.BorderWidth = 0.5F
                leftCell.FixedHeight = 13
                innerAddrTable.AddCell(leftCell)

                ' Right sub-column
                Dim rightCell As New PdfPCell()
                rightCell = PhraseCell(New Phrase(If(consigneeLines(i) = "", "", indent & consigneeLines(i)), New Font(baseFont, 8)), 0)
                rightCell.BorderWidth = 0.5F
                rightCell.FixedHeight = 13
                innerAddrTable.AddCell(rightCell)
            Next

            ' Write address headings
            addressTable.WriteSelectedRows(0, -1, 40, Yaddress, writer.DirectContent)

            ' ── Write rows ──
            innerAddrTable.WriteSelectedRows(0, -1, 40, Yaddress - 15, writer.DirectContent)

            ' ── FIFTH: Product Table ──

            ' Choose the column layout depending on whether any item carries diamond data (weight or amount)
            Dim hasDiamonds As Boolean = rows.Any(Function(r) r.DiaWt > 0 OrElse r.DiaAmt > 0 OrElse (Not String.IsNullOrEmpty(r.Name) AndAlso r.Name.ToUpper().Contains("DIAMOND")))
            ' A single qualifying row switches the whole invoice to the 11-column layout. A row
            ' qualifies if its DiaWt or DiaAmt is above zero, or if its name contains DIAMOND in
            ' any letter case, such as "Diamond Stud" with zero weights.
            Dim itemBodyAreaTable As PdfPTable
            ' The header band is 22 points high. The cell lambdas read rowHeight only when they
            ' run, so cells added after it is reset to 17 further down get the new height.
            rowHeight = 22 ' Default original body height
            If hasDiamonds Then
                itemBodyAreaTable = New PdfPTable(11) ' 11 Columns with Diamonds
                itemBodyAreaTable.TotalWidth = 515
                itemBodyAreaTable.LockedWidth = True
                itemBodyAreaTable.HorizontalAlignment = Element.ALIGN_LEFT
                ' The 11 relative widths sum to 149, so on 515 points the serial column is about
                ' 13.8 points and the description about 96.8. The body and totals tables repeat
                ' these proportions so their columns line up under the headings.
                itemBodyAreaTable.SetWidths(New Single() {4, 28, 14, 11.5F, 11.5F, 11.5F, 11.5F, 13.5F, 15.5F, 12, 16})
                Dim hoCells As Action(Of String, Integer) = Sub(text As String, align As Integer)
                                                                Dim hoCell = PhraseCell(New Phrase(text, New Font(baseFont, 7.5F)), align)
                                                                hoCell.BorderColor = BaseColor.WHITE
                                                                hoCell.FixedHeight = rowHeight
                                                                itemBodyAreaTable.AddCell(hoCell)
                                                            End Sub
                hoCells("Sl", 0)
                hoCells("Item" & vbLf & "Description", 0)
                hoCells("HSN", 1)
                hoCells("Grwt" & vbLf & "(g)", 2)
                hoCells("Sct" & vbLf & "(ct)", 2)
                hoCells("Dct" & vbLf & "(ct)", 2)
                hoCells("Ntwt" & vbLf & "(g)", 2)
                hoCells("Stone" & vbLf & "Charge", 2)
                hoCells("Diamond" & vbLf & "Charge", 2)
                hoCells("Rate" & vbLf & "Per gram", 2)
                hoCells("Amount" & vbLf & "(INR)", 2)
            Else
                itemBodyAreaTable = New PdfPTable(8) ' 8 columns without Diamonds (Clean Gold Flow)
                itemBodyAreaTable.TotalWidth = 515
                itemBodyAreaTable.LockedWidth = True
                itemBodyAreaTable.HorizontalAlignment = Element.ALIGN_LEFT
                ' The 8 relative widths sum to 133, so the description column, 40 of them, is
                ' about 154.9 points wide.
                itemBodyAreaTable.SetWidths(New Single() {4, 40, 12, 15, 15, 14, 15, 18})
                Dim loCells As Action(Of String, Integer) = Sub(text As String, align As Integer)
                                                                Dim loCell = PhraseCell(New Phrase(text, New Font(baseFont, 8)), align)
                                                                loCell.BorderColor = BaseColor.WHITE
                                                                loCell.FixedHeight = rowHeight
                                                                itemBodyAreaTable.AddCell(loCell)
                                                            End Sub
                loCells("Sl", 0)
                loCells("Item Description" & vbLf & "Purity", 0)
                loCells("HSN" & vbLf & "Code", 1)
                loCells("Grs.wt" & vbLf & "(grams)", 2)
                loCells("Net.wt" & vbLf & "(grams)", 2)
                loCells("Rate" & vbLf & "Per Gram", 2)
                loCells("Stone" & vbLf & "Charge", 2)
                loCells("Amount" & vbLf & "(INR)", 2)
            End If

            ' The heading band's top edge is at 512, where a grey rule is drawn later. The next
            ' rule at 487 marks where item rows begin, leaving 25 points for the 22-point
            ' headings.
            Dim YItemBodyAreaTable As Single = doc.Top - 320 + subTotalCustome
            itemBodyAreaTable.WriteSelectedRows(0, -1, 40, YItemBodyAreaTable, writer.DirectContent)

            ' Loop through rows and add to table
            Dim itemBodyTable As PdfPTable
            ' The body table is built apart from the headings but with the same proportions,
            ' because both tables and their positions are passed separately to
            ' WriteItemRowsByPage.
            If hasDiamonds Then
                itemBodyTable = New PdfPTable(11)
                itemBodyTable.SetWidths(New Single() {4, 28, 14, 11.5F, 11.5F, 11.5F, 11.5F, 13.5F, 15.5F, 12, 16})
            Else
                itemBodyTable = New PdfPTable(8)
                itemBodyTable.SetWidths(New Single() {4, 40, 12, 15, 15, 14, 15, 18})
            End If
            itemBodyTable.HorizontalAlignment = Element.ALIGN_LEFT
            itemBodyTable.TotalWidth = 515
            itemBodyTable.SpacingBefore = 5
            itemBodyTable.SpacingAfter = 0
            itemBodyTable.LockedWidth = True
            ' Every later cell lambda, including the ones for blank rows and totals, reads
            ' rowHeight when called. Items, blank rows and totals are therefore 17 points high,
            ' while the headings written above keep 22.
            rowHeight = 17 ' Item row height

            ' Accumulate Totals
            Dim sumGrsWt As Decimal = 0D
            Dim sumStnWt As Decimal = 0D
            Dim sumDiaWt As Decimal = 0D
            Dim sumNetWt As Decimal = 0D
            Dim sumPureWt As Decimal = 0D
            Dim sumStnAmt As Decimal = 0D
            Dim sumDiaAmt As Decimal = 0D
            Dim sumAmount As Decimal = 0D
            Dim sumMc As Decimal = 0D

            ' Push item rows into body cells
            Dim rowCount As Integer = 1
            ' Totals are summed in the same pass that builds each row's cells. A new billCells
            ' lambda is created per row, but each one adds to the same table at the same
            ' rowHeight.
            For Each r In rows
                sumGrsWt += r.GrsWt
                sumStnWt += r.StnWt
                sumDiaWt += r.DiaWt
                sumNetWt += r.NetWt
                sumPureWt += r.PureWt
                sumStnAmt += r.StnAmt
                sumDiaAmt += r.DiaAmt
                sumAmount += r.Amount
                sumMc += r.Mc

                Dim billCells As Action(Of String, Integer) = Sub(valText As String, align As Integer)
                                                                  Dim valCell = PhraseCell(New Phrase(valText, New Font(baseFont, 8)), align)
                                                                  valCell.BorderColor = BaseColor.WHITE
                                                                  valCell.FixedHeight = rowHeight
                                                                  itemBodyTable.AddCell(valCell)
                                                              End Sub

                ' The printed rate folds the making charge into the per-gram rate. Rate 6000, Mc
                ' 1200 and NetWt 10 give 6000 + 1200 / 10 = 6120.00. A NetWt of zero or less keeps
                ' the plain rate and avoids dividing by zero.
                Dim adjRate As Decimal = r.RatePerGram
                If r.NetWt > 0 Then
                    adjRate += (r.Mc / r.NetWt)
                End If

                If hasDiamonds Then
                    billCells(rowCount.ToString(), 0)
                    billCells(r.Name, 0)
                    ' In the diamond layout an empty HSN prints the fixed default code, while the
                    ' gold layout prints the row's HSN as it stands, even if empty. The serial
                    ' number counts from 1 in row order.
                    billCells(If(String.IsNullOrEmpty(r.Hsn), "71131910", r.Hsn), 1)
                    billCells(r.GrsWt.ToString("F3"), 2)
                    billCells(r.StnWt.ToString("F3"), 2)
                    billCells(r.DiaWt.ToString("F3"), 2)
                    billCells(r.NetWt.ToString("F3"), 2)
                    billCells(r.StnAmt.ToString("F2"), 2)
                    billCells(r.DiaAmt.ToString("F2"), 2)
                    billCells(adjRate.ToString("F2"), 2)
                    billCells(r.Amount.ToString("F2"), 2)
                Else
                    billCells(rowCount.ToString(), 0)
                    billCells(r.Name, 0)
                    billCells(r.Hsn, 1)
                    billCells(r.GrsWt.ToString("F3"), 2)
                    billCells(r.NetWt.ToString("F3"), 2)
                    billCells(adjRate.ToString("F2"), 2)
                    billCells(r.StnAmt.ToString("F2"), 2)
                    billCells(r.Amount.ToString("F2"), 2)
                End If
                rowCount += 1
            Next

            ' Fill remaining body vertical space with blank rows
            Dim maxVisibleRows As Integer = 10
            ' Short invoices are padded to 10 visible rows. For example, 3 items add 7 blank rows
            ' of 17 points, so the body is 170 points tall. With 10 or more items, no blank rows
            ' are added.
            Dim unFilledBlankRows As Integer = maxVisibleRows - rows.Count
            If unFilledBlankRows < 0 Then unFilledBlankRows = 0
            ' targetSpan equals the layout's column count, so each blank cell fills a whole row by
            ' itself.
            Dim targetSpan As Integer = If(hasDiamonds, 11, 8)

            For i = 1 To unFilledBlankRows
                Dim nsCell = PhraseCell(New Phrase(" ", New Font(baseFont, 8)), 0)
                nsCell.BorderColor = BaseColor.WHITE
                nsCell.FixedHeight = rowHeight
                nsCell.Colspan = targetSpan
                itemBodyTable.AddCell(nsCell)
            Next

            ' Write item rows
            Dim Yitem As Single = doc.Top - 345 + subTotalCustome
            ' The band from doc.Top - 345 down to the totals band at doc.Top - 551 holds 12 rows of
            ' 17 points. Further rows go on the next page under the header band again, and the
            ' totals and everything below them are drawn once, on the last page.
            AppUtils.WriteItemRowsByPage(doc, writer, itemBodyAreaTable, YItemBodyAreaTable, itemBodyTable, Yitem, 12)

            ' The totals table merges the serial column's width into the first column: 32 is 4 +
            ' 28 in the diamond layout and 44 is 4 + 40 in the gold layout, so each total sits
            ' under its item column. The empty cells stand under the HSN and rate columns.
            Dim bTotalTable As PdfPTable
            If hasDiamonds Then
                bTotalTable = New PdfPTable(10) ' 10 Columns for diamonds
                bTotalTable.TotalWidth = 515
                bTotalTable.LockedWidth = True
                bTotalTable.HorizontalAlignment = Element.ALIGN_LEFT
                bTotalTable.SetWidths(New Single() {32, 14, 11.5F, 11.5F, 11.5F, 11.5F, 13.5F, 15.5F, 12, 16})
                Dim totCells As Action(Of String, Integer) = Sub(valText As String, align As Integer)
                                                                 Dim cellValue = PhraseCell(New Phrase(valText, New Font(baseFont, 8, Font.BOLD)), align)
                                                                 cellValue.BorderColor = BaseColor.WHITE
                                                                 cellValue.FixedHeight = rowHeight
                                                                 bTotalTable.AddCell(cellValue)
                                                             End Sub
                totCells("TOTAL", 0)
                totCells("", 0)
                totCells(sumGrsWt.ToString("F3"), 2)
                totCells(sumStnWt.ToString("F3"), 2)
                totCells(sumDiaWt.ToString("F3"), 2)
                totCells(sumNetWt.ToString("F3"), 2)
                totCells(sumStnAmt.ToString("F2"), 2)
                totCells(sumDiaAmt.ToString("F2"), 2)
                totCells("", 2)
                totCells(sumAmount.ToString("F2"), 2)
            Else
                bTotalTable = New PdfPTable(7) ' 7 Columns for Gold
                bTotalTable.TotalWidth = 515
                bTotalTable.LockedWidth = True
                bTotalTable.HorizontalAlignment = Element.ALIGN_LEFT
                bTotalTable.SetWidths(New Single() {44, 12, 15, 15, 14, 15, 18})
                Dim totCells As Action(Of String, Integer) = Sub(valText As String, align As Integer)
                                                                 Dim cellValue = PhraseCell(New Phrase(valText, New Font(baseFont, 8)), align)
                                                                 cellValue.BorderColor = BaseColor.WHITE
                                                                 cellValue.FixedHeight = rowHeight
                                                                 bTotalTable.AddCell(cellValue)
                                                             End Sub
                totCells("TOTAL", 0)
                totCells("", 0)
                totCells(sumGrsWt.ToString("F3"), 2)
                totCells(sumNetWt.ToString("F3"), 2)
                totCells("", 2)
                totCells(sumStnAmt.ToString("F2"), 2)
                totCells(sumAmount.ToString("F2"), 2)
            End If

            ' The totals row's top edge is at 281, on the grey rule drawn there, 206 points below
            ' the first item row.
            Dim YItemTotal As Single = doc.Top - 551 + subTotalCustome
            bTotalTable.WriteSelectedRows(0, -1, 40, YItemTotal, writer.DirectContent)

            ' ── GST rate-wise summary ──

            Dim gstRateWiseData As New Dictionary(Of Decimal, (Value As Decimal, Cgst As Decimal, Sgst As Decimal, Igst As Decimal))

            ' Determine home state (branch) and destination state (customer)
            Dim homeState As String = If(Not String.IsNullOrEmpty(stateCode), stateCode.Trim(), "32")
            ' homeState is the branch state code, or "32" when the branch has none. destState is
            ' the customer's state code or, failing that, the first two characters of the customer
            ' GSTIN, so a GSTIN starting with 29 gives destination 29.
            Dim destState As String = If(Not String.IsNullOrEmpty(header.CustomerStateCode), header.CustomerStateCode.Trim(), "")

            ' Walk-in sales often have no destination state
            ' Backup logic: Try to extract state prefix from the GSTIN if provided
            If String.IsNullOrEmpty(destState) AndAlso Not String.IsNullOrEmpty(header.CustomerGstin) AndAlso header.CustomerGstin.Trim().Length >= 2 Then
                destState = header.CustomerGstin.Trim().Substring(0, 2)
            End If

            ' Treat as intra-state when any of these holds:
            ' 1. Destination State matches the Home State (or default 32 Kerala)
            ' 2. Destination State is blank (walk-in retail)
            ' 3. Customer GSTIN is missing or starts with the home state or 32
            Dim isIntraStateState As Boolean = String.IsNullOrEmpty(destState) OrElse
                                               destState = homeState OrElse
                                               destState = "32" OrElse
                                               String.IsNullOrEmpty(header.CustomerGstin) OrElse
                                               header.CustomerGstin.Trim().StartsWith(homeState) OrElse
                                               header.CustomerGstin.Trim().StartsWith("32")

            ' Explicit header taxes decide the treatment
            If header.CgstAmount > 0 OrElse header.SgstAmount > 0 Then
                ' Header tax amounts override the state test. With branch code 29, customer code
                ' 33 and a GSTIN starting with 33, every condition above fails and the invoice
                ' would be inter-state. A positive CgstAmount still makes it intra-state.
                isIntraStateState = True
            ElseIf header.IgstAmount > 0 Then
                isIntraStateState = False
            End If
            ' Each row's tax comes from its own Amount and GstRate and is rounded to 2 places per
            ' row. Amount 10000 at 3 percent gives CGST and SGST of 150.00 each when intra-state,
            ' or IGST of 300.00 when inter-state.
            For Each tRow As SalesRowData In rows
                Dim rate As Decimal = tRow.GstRate
                Dim cGst As Decimal = 0D
                Dim sGst As Decimal = 0D
                Dim iGst As Decimal = 0D

                If isIntraStateState Then
                    cGst = Math.Round((tRow.Amount * (rate / 2D)) / 100D, 2)
                    sGst = Math.Round((tRow.Amount * (rate / 2D)) / 100D, 2)
                Else
                    iGst = Math.Round((tRow.Amount * rate) / 100D, 2)
                End If

                ' Rows are grouped by rate. Two 3 percent rows of 10000 and 5000 become one entry
                ' with a value of 15000, CGST 225.00 and SGST 225.00. Zero-rate rows form their
                ' own entry.
                If gstRateWiseData.ContainsKey(rate) Then
                    Dim existing = gstRateWiseData(rate)
                    gstRateWiseData(rate) = (existing.Value + tRow.Amount, existing.Cgst + cGst, existing.Sgst + sGst, existing.Igst + iGst)
                Else
                    gstRateWiseData(rate) = (tRow.Amount, cGst, sGst, iGst)
                End If
            Next

            ' Derive missing header tax percentages from the amounts
            If header IsNot Nothing AndAlso header.TaxableValue > 0 Then
                ' Missing header percentages are derived from the header amounts: CgstAmount 150
                ' on a TaxableValue of 10000 gives CgstPer 1.50. These writes go into the caller's
                ' header object, so generating the invoice changes it.
                If header.CgstPer <= 0 AndAlso header.CgstAmount > 0 Then header.CgstPer = Math.Round((header.CgstAmount / header.TaxableValue) * 100D, 2)
                If header.SgstPer <= 0 AndAlso header.SgstAmount > 0 Then header.SgstPer = Math.Round((header.SgstAmount / header.TaxableValue) * 100D, 2)
                If header.IgstPer <= 0 AndAlso header.IgstAmount > 0 Then header.IgstPer = Math.Round((header.IgstAmount / header.TaxableValue) * 100D, 2)
            End If

            ' Fall back to the row GST rate when the header has no percentage
            If isIntraStateState Then
                If header IsNot Nothing Then
                    ' For intra-state supply, IGST is cleared. If CgstPer is still unset, the
                    ' first row with a positive GstRate supplies the total rate, split in half, so
                    ' 3 gives CGST 1.5 and SGST 1.5. SgstPer is overwritten in that case even if
                    ' it already held a value.
                    header.IgstPer = 0D ' No IGST on intra-state supply

                    If header.CgstPer <= 0 AndAlso rows IsNot Nothing AndAlso rows.Any(Function(r) r.GstRate > 0) Then
                        Dim impliedGst As Decimal = rows.First(Function(r) r.GstRate > 0).GstRate
                        header.CgstPer = impliedGst / 2D
                        header.SgstPer = impliedGst / 2D
                    End If
                End If
            Else
                ' Inter-State Transaction
                If header IsNot Nothing Then
                    ' For inter-state supply, the CGST and SGST percentages are cleared. If
                    ' IgstPer is still unset, it takes the first positive row rate whole, for
                    ' example 3.
                    header.CgstPer = 0D
                    header.SgstPer = 0D

                    If header.IgstPer <= 0 AndAlso rows IsNot Nothing AndAlso rows.Any(Function(r) r.GstRate > 0) Then
                        header.IgstPer = rows.First(Function(r) r.GstRate > 0).GstRate
                    End If
                End If
            End If


            ' When no row has a positive rate, including when rows is empty, the per-row figures
            ' are discarded. A single entry is then built from the header totals, keyed by the sum
            ' of the header percentages: CgstPer 1.5 plus SgstPer 1.5 gives key 3.
            Dim foundValidRate As Boolean = False
            For Each k In gstRateWiseData.Keys
                If k > 0 Then foundValidRate = True
            Next

            If Not foundValidRate Then
                gstRateWiseData.Clear()
                ' hRate adds all three percentages. The intra- or inter-state step above has
                ' already zeroed the side that does not apply.
                Dim hRate As Decimal = header.CgstPer + header.SgstPer + header.IgstPer
                gstRateWiseData(hRate) = (header.TaxableValue, header.CgstAmount, header.SgstAmount, header.IgstAmount)
            End If

            ' Collect the distinct tax rates
            Dim sortedKeys As New List(Of Decimal)

            For Each k In gstRateWiseData.Keys
                If Not sortedKeys.Contains(k) Then sortedKeys.Add(k)
            Next

            ' Multiple tax rates drop the percentage from the summary labels
            Dim isMultiRate As Boolean = sortedKeys.Count > 1

            ' Summary table: bank/GST details left, totals right
            Dim qispTable As New PdfPTable(3)
            ' The summary table has a 310-point left area for the declarations, the bank details
            ' and, when there are several rates, the rate breakdown. On the right are 95 points of
            ' labels and 110 points of amounts.
            qispTable.SetWidths(New Single() {310, 95, 110})
            qispTable.HorizontalAlignment = Element.ALIGN_LEFT
            qispTable.TotalWidth = 515
            qispTable.SpacingBefore = 10
            qispTable.SpacingAfter = 0
            qispTable.LockedWidth = True

            ' Totals across all tax rates
            Dim tVal As Decimal = 0D, tCgst As Decimal = 0D, tSgst As Decimal = 0D, tIgst As Decimal = 0D

            For Each entry In gstRateWiseData
                tVal += entry.Value.Item1
                tCgst += entry.Value.Item2
                tSgst += entry.Value.Item3
                tIgst += entry.Value.Item4
            Next

            ' isIntraTotalTaxes decides whether an Igst column appears: it is true when any IGST
            ' was summed, or when the invoice is inter-state with no CGST or SGST. showCgstSgst is
            ' true when either split tax was summed, or when the invoice is intra-state without an
            ' Igst column.
            Dim isIntraTotalTaxes As Boolean = (tIgst > 0) OrElse (Not isIntraStateState AndAlso tCgst <= 0 AndAlso tSgst <= 0)
            Dim showCgstSgst As Boolean = (tCgst > 0) OrElse (tSgst > 0) OrElse (isIntraStateState AndAlso Not isIntraTotalTaxes)

            Dim tempGstTable As PdfPTable

            ' The split layout has four columns: Value, Gst%, Cgst and Sgst. The IGST layout has
            ' three: Value, Gst% and Igst. The header, each rate row and the totals row add their
            ' tax cells under the same two flags.
            If showCgstSgst AndAlso Not isIntraTotalTaxes Then
                ' Split Taxes (CGST + SGST columns)
                tempGstTable = New PdfPTable(4)
                tempGstTable.SetWidths(New Single() {25, 18, 20, 20})
            ElseIf isIntraTotalTaxes AndAlso Not showCgstSgst Then
                ' IGST Taxes
                tempGstTable = New PdfPTable(3)
                tempGstTable.SetWidths(New Single() {35, 23, 25})
            Else
                ' Dynamic generic fallback
                tempGstTable = New PdfPTable(3)
                tempGstTable.SetWidths(New Single() {35, 23, 25})
            End If

            tempGstTable.WidthPercentage = 100
            Dim gHs As Action(Of String, Integer) = Sub(text As String, align As Integer)
                                                        Dim cellGst = PhraseCell(New Phrase(text, New Font(baseFontBold, 7)), align)
                                                        cellGst.PaddingTop = 2.5F
                                                        cellGst.PaddingBottom = 2.5F
                                                        cellGst.PaddingLeft = 1.5F
                                                        cellGst.PaddingRight = 1.5F
                                                        cellGst.Border = 0
                                                        tempGstTable.AddCell(cellGst)
                                                    End Sub

            gHs("Value", 2)
            gHs("Gst%", 1)
            If showCgstSgst Then
                gHs("Cgst", 2)
                gHs("Sgst", 2)
            End If
            If isIntraTotalTaxes Then gHs("Igst", 2)

            ' Each rate entry gets one line. Value and tax amounts show 2 decimals, and the rate
            ' shows up to two decimals without trailing zeros, so 3.00 prints as 3 and 1.50 as
            ' 1.5.
            For Each r In gstRateWiseData
                Dim rate As Decimal = r.Key
                Dim vls = r.Value

                Dim rowCells As Action(Of String, Integer) = Sub(valText As String, align As Integer)
                                                                 Dim cellGst = PhraseCell(New Phrase(valText, New Font(baseFont, 7)), align)
                                                                 cellGst.PaddingTop = 2.5F
                                                                 cellGst.PaddingBottom = 2.5F
                                                                 cellGst.PaddingLeft = 1.2F
                                                                 cellGst.PaddingRight = 1.2F
                                                                 cellGst.Border = 0
                                                                 tempGstTable.AddCell(cellGst)
                                                             End Sub

                rowCells(vls.Item1.ToString("F2"), 2) ' Value
                rowCells(rate.ToString("0.##"), 1)     ' Gst%
                If showCgstSgst Then
                    rowCells(vls.Item2.ToString("F2"), 2) ' Cgst
                    rowCells(vls.Item3.ToString("F2"), 2) ' Sgst
                End If
                If isIntraTotalTaxes Then rowCells(vls.Item4.ToString("F2"), 2) ' Igst
            Next

            ' Totals row
            Dim rI As PdfPCell

            Dim totalValCells As Action(Of String, Integer) = Sub(valText As String, align As Integer)
                                                                  Dim cellGst = PhraseCell(New Phrase(valText, New Font(baseFontBold, 7)), align)
                                                                  cellGst.PaddingTop = 2.5F
                                                                  cellGst.PaddingBottom = 2.5F
                                                                  cellGst.PaddingLeft = 2.0F
                                                                  cellGst.PaddingRight = 2.0F
                                                                  cellGst.Border = 0
                                                                  tempGstTable.AddCell(cellGst)
                                                              End Sub
            ' Totals use N2, which adds the current culture's group separators, so 10300 prints as
            ' 10,300.00 under comma grouping. The rate rows above use F2 without separators. The
            ' Gst% cell is left empty on this row.
            totalValCells(tVal.ToString("N2"), 2)
            totalValCells("", 1)
            If showCgstSgst Then
                totalValCells(tCgst.ToString("N2"), 2)
                totalValCells(tSgst.ToString("N2"), 2)
            End If
            If isIntraTotalTaxes Then totalValCells(tIgst.ToString("N2"), 2)

            ' The breakdown is wrapped in a single light-grey boxed cell so it can be placed as
            ' one unit in the left area.
            rI = New PdfPCell(tempGstTable)
            rI.Border = Rectangle.BOX
            rI.BorderColor = BaseColor.LightGray
            rI.PaddingTop = 4
            rI.PaddingBottom = 4
            rI.PaddingLeft = 4
            rI.PaddingRight = 4

            Dim isCompHasAccDet As Boolean = False

            ' Determine if there is actual bank details to show in the left half
            If Not String.IsNullOrWhiteSpace(accNo) OrElse
               Not String.IsNullOrWhiteSpace(ifsc) OrElse
               Not String.IsNullOrWhiteSpace(bankName) Then
                ' Bank details count as present when the account number, IFSC or bank name is
                ' non-blank. A bank branch on its own does not count.
                isCompHasAccDet = True
            End If

            ' ── Unified Left Sub-Table ──
            Dim unifiedLeftTable As New PdfPTable(2)
            unifiedLeftTable.WidthPercentage = 100

            Dim maxLeftWidthNeeded As Single = 0.0F
            If isCompHasAccDet Then
                If Not String.IsNullOrWhiteSpace(bankName) Then
                    ' Each bank line is measured in the font and size it will print with, so the
                    ' widest line sets maxLeftWidthNeeded and the box can be sized to fit it.
                    Dim txtWidth = baseFontBold.GetWidthPoint(bankName.ToUpper(), 7.5F)
                    If txtWidth > maxLeftWidthNeeded Then maxLeftWidthNeeded = txtWidth
                End If
                If Not String.IsNullOrWhiteSpace(bankBranch) Then
                    Dim txtWidth = baseFont.GetWidthPoint(bankBranch.ToUpper(), 7.0F)
                    If txtWidth > maxLeftWidthNeeded Then maxLeftWidthNeeded = txtWidth
                End If
                If Not String.IsNullOrWhiteSpace(accNo) Then
                    Dim txtWidth = baseFont.GetWidthPoint("A/c: " & accNo, 7.5F)
                    If txtWidth > maxLeftWidthNeeded Then maxLeftWidthNeeded = txtWidth
                End If
                If Not String.IsNullOrWhiteSpace(ifsc) Then
                    Dim txtWidth = baseFont.GetWidthPoint("IFSC: " & ifsc.ToUpper(), 7.5F)
                    If txtWidth > maxLeftWidthNeeded Then maxLeftWidthNeeded = txtWidth
                End If
            End If

            ' The bank box is the widest line plus 14 points, kept between 120 and 230. A
            ' 150-point line gives 164, an 80-point line gives 120, and a 250-point line is held
            ' at 230. The right column takes the rest of 300. Without bank details, the split is
            ' 230 and 70.
            Dim dynamicLeftWidth As Single = If(isCompHasAccDet, Math.Max(120.0F, Math.Min(230.0F, maxLeftWidthNeeded + 14.0F)), 230.0F)

            Dim finalDynamicRightWidth As Single = 300.0F - dynamicLeftWidth
            unifiedLeftTable.SetWidths(New Single() {dynamicLeftWidth, finalDynamicRightWidth})

            ' Row 1: Tax is to be paid on reverse charge - No
            Dim revChargeCell = PhraseCell(New Phrase("Tax is payable on reverse Charges(Yes/No) : No", New Font(baseFont, 8.5F)), 0)
            ' Both declaration rows span the two columns, so their text can use the full width of
            ' the left area.
            revChargeCell.Colspan = 2
            revChargeCell.PaddingBottom = 2.0F
            unifiedLeftTable.AddCell(revChargeCell)

            ' Row 2: Payment Mode
            Dim bMode As String = If(String.IsNullOrWhiteSpace(header.BillMode), "CASH", header.BillMode.ToUpper())
            ' An empty bill mode prints as CASH; any other value is upper-cased.
            Dim payModeCell = PhraseCell(New Phrase("Payment Mode : " & bMode, New Font(baseFont, 8.5F)), 0)
            payModeCell.Colspan = 2
            payModeCell.PaddingBottom = 3.0F
            unifiedLeftTable.AddCell(payModeCell)

            ' Row 3: Bank details
            Dim leftMerge = New PdfPCell()
            ' The box border is drawn only when bank details exist. Each present line is its own
            ' paragraph with tight leading, so missing fields leave no blank lines.
            leftMerge.Border = If(isCompHasAccDet, Rectangle.BOX, 0)
            leftMerge.BorderWidth = 0.5F
            leftMerge.BorderColor = BaseColor.LightGray
            leftMerge.PaddingTop = 3.0F
            leftMerge.PaddingBottom = 4.0F
            leftMerge.PaddingLeft = 4.0F
            leftMerge.PaddingRight = 4.0F

            If isCompHasAccDet Then
                If Not String.IsNullOrWhiteSpace(bankName) Then
                    Dim p1 As New Paragraph(bankName.ToUpper(), New Font(baseFontBold, 7.5F))
                    p1.Leading = 9.0F
                    leftMerge.AddElement(p1)
                End If
                If Not String.IsNullOrWhiteSpace(bankBranch) Then
                    Dim p2 As New Paragraph(bankBranch.ToUpper(), New Font(baseFont, 7.0F))
                    p2.Leading = 8.5F
                    leftMerge.AddElement(p2)
                End If
                If Not String.IsNullOrWhiteSpace(accNo) Then
                    Dim p3 As New Paragraph("A/c: " & accNo, New Font(baseFont, 7.5F))
                    p3.Leading = 9.0F
                    leftMerge.AddElement(p3)
                End If
                If Not String.IsNullOrWhiteSpace(ifsc) Then
                    Dim p4 As New Paragraph("IFSC: " & ifsc.ToUpper(), New Font(baseFont, 7.5F))
                    p4.Leading = 9.0F
                    leftMerge.AddElement(p4)
                End If

                unifiedLeftTable.AddCell(leftMerge)
            Else
                Dim spacerCell = New PdfPCell()
                spacerCell.Border = 0
                unifiedLeftTable.AddCell(spacerCell)
            End If

            ' Empty right cell beside the bank details
            Dim rightMerge = New PdfPCell()
            rightMerge.Border = 0
            unifiedLeftTable.AddCell(rightMerge)

            ' The rate breakdown is placed only when there is more than one rate, spanning both
            ' columns under the bank row. With a single rate, the right-hand labels carry the
            ' percentage instead.
            If isMultiRate Then
                rI.Colspan = 2
                rI.PaddingTop = 4
                unifiedLeftTable.AddCell(rI)
            End If

            ' Add the left sub-table to the main qispTable
            Dim leftMainContainer = New PdfPCell()
            leftMainContainer.Border = 0
            ' Rowspan 6 sets the left area beside the six rows the right column always has.
            ' Intra-state gives Taxable Amount, CGST, SGST, Total Value, Round off and Final
            ' Amount. Inter-state replaces the two split rows with IGST and adds one empty row.
            leftMainContainer.Rowspan = 6
            leftMainContainer.PaddingRight = 10
            leftMainContainer.VerticalAlignment = Element.ALIGN_TOP
            leftMainContainer.AddElement(unifiedLeftTable)
            qispTable.AddCell(leftMainContainer)

            ' ── Right Column: Summary table ──
            Dim cgstColor As BaseColor = If(header.CgstAmount <= 0, BaseColor.GRAY, BaseColor.BLACK)
            Dim sgstColor As BaseColor = If(header.SgstAmount <= 0, BaseColor.GRAY, BaseColor.BLACK)
            Dim igstColor As BaseColor = If(header.IgstAmount <= 0, BaseColor.GRAY, BaseColor.BLACK)
            ' Tax labels and amounts print grey when the header amount is zero or negative and
            ' black otherwise. An intra-state invoice with zero tax therefore still shows greyed
            ' CGST and SGST lines.
            Dim rowHeightFixed As Single = 14
            Dim qispCell As PdfPCell

            qispCell = PhraseCell(New Phrase("Taxable Amount", New Font(baseFontBold, 9)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)
            qispCell = PhraseCell(New Phrase(header.TaxableValue.ToString("N2"), New Font(baseFontBold, 9)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)

            ' Only one form of tax is listed. IGST is shown when the header has an IGST amount, or
            ' when it has no CGST or SGST and the invoice is inter-state; otherwise CGST and SGST
            ' are shown. Labels such as "CGST 1.5%" include the percentage only when there is a
            ' single rate.
            Dim showIgstLine As Boolean = header.IgstAmount > 0 OrElse (header.CgstAmount <= 0 AndAlso header.SgstAmount <= 0 AndAlso Not isIntraStateState)
            Dim dynamicEmptyRows As Integer = 0

            If showIgstLine Then
                Dim igstDesc As String = If(Not isMultiRate, String.Format("IGST {0}%", header.IgstPer.ToString("0.##")), "IGST")
                qispCell = PhraseCell(New Phrase(igstDesc, New Font(baseFontBold, 9, 0, igstColor)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)
                qispCell = PhraseCell(New Phrase(header.IgstAmount.ToString("N2"), New Font(baseFontBold, 9, 0, igstColor)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)
                ' IGST takes one row where CGST and SGST take two, so one empty row is added at
                ' the end to keep six rows beside the left area.
                dynamicEmptyRows += 1
            Else
                Dim cgstDesc As String = If(Not isMultiRate, String.Format("CGST {0}%", header.CgstPer.ToString("0.##")), "CGST")
                qispCell = PhraseCell(New Phrase(cgstDesc, New Font(baseFontBold, 9, 0, cgstColor)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)
                qispCell = PhraseCell(New Phrase(header.CgstAmount.ToString("N2"), New Font(baseFontBold, 9, 0, cgstColor)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)
                Dim sgstDesc As String = If(Not isMultiRate, String.Format("SGST {0}%", header.SgstPer.ToString("0.##")), "SGST")
                qispCell = PhraseCell(New Phrase(sgstDesc, New Font(baseFontBold, 9, 0, sgstColor)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)
                qispCell = PhraseCell(New Phrase(header.SgstAmount.ToString("N2"), New Font(baseFontBold, 9, 0, sgstColor)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)
                dynamicEmptyRows = 0
            End If

            ' Total Value is recomputed from the header, not from the item rows: 10000 + 150 + 150
            ' + 0 gives 10,300.00. Round off and Final Amount are printed exactly as stored in the
            ' header.
            Dim finalComputed As Decimal = header.TaxableValue + header.CgstAmount + header.SgstAmount + header.IgstAmount
            qispCell = PhraseCell(New Phrase("Total Value", New Font(baseFontBold, 9)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)
            qispCell = PhraseCell(New Phrase(finalComputed.ToString("N2"), New Font(baseFontBold, 9)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)
            qispCell = PhraseCell(New Phrase("Round off", New Font(baseFontBold, 9)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)
            qispCell = PhraseCell(New Phrase(header.RoundOff.ToString("N2"), New Font(baseFontBold, 9)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)

            ' Final Invoice Total Emphasize Block
            qispCell = PhraseCell(New Phrase("Final Amount", New Font(baseFontBold, 10)), 2) : qispCell.MinimumHeight = 15 : qispCell.VerticalAlignment = Element.ALIGN_BOTTOM : qispTable.AddCell(qispCell)
            ' NoWrap keeps the rupee sign and the amount on one line in the 110-point column. The
            ' sign depends on the Unicode-capable font loaded earlier.
            qispCell = PhraseCell(New Phrase("₹ " & header.TotalAmount.ToString("N2"), New Font(baseFontBold, 10)), 2) : qispCell.MinimumHeight = 15 : qispCell.NoWrap = True : qispCell.VerticalAlignment = Element.ALIGN_BOTTOM : qispTable.AddCell(qispCell)

            For i = 1 To dynamicEmptyRows
                qispCell = PhraseCell(New Phrase("", New Font(baseFontBold, 9)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)
                qispCell = PhraseCell(New Phrase("", New Font(baseFontBold, 9)), 2) : qispCell.MinimumHeight = rowHeightFixed : qispTable.AddCell(qispCell)
            Next

            ' The summary's top edge is at 260, on the grey rule drawn there, and the amount in
            ' words begins 110 points lower at 150.
            Dim totalNos As Single = doc.Top - 572 + subTotalCustome

            qispTable.WriteSelectedRows(0, -1, 40, totalNos, writer.DirectContent)

            ' ─────────────────────────────────────────────────────────────────
            '  AMOUNT IN WORDS
            ' ─────────────────────────────────────────────────────────────────
            Dim totalSectionTable As New PdfPTable(1)
            totalSectionTable.SetWidths(New Single() {515})
            totalSectionTable.HorizontalAlignment = Element.ALIGN_LEFT
            totalSectionTable.TotalWidth = 515
            totalSectionTable.SpacingBefore = 6
            totalSectionTable.SpacingAfter = 0
            totalSectionTable.LockedWidth = True

            ' The words are made from the header's TotalAmount, the same figure printed as Final
            ' Amount.
            Dim totalCell As PdfPCell = PhraseCell(New Phrase(AmountToWords(header.TotalAmount), New Font(baseFont, 9)), 0)
            totalCell.VerticalAlignment = Element.ALIGN_TOP
            totalCell.MinimumHeight = 15
            totalSectionTable.AddCell(totalCell)

            Dim YtotalAmt As Single = doc.Top - 682 + subTotalCustome
            totalSectionTable.WriteSelectedRows(0, -1, 40, YtotalAmt, writer.DirectContent)

            ' ─────────────────────────────────────────────────────────────────
            '  Signature block
            ' ─────────────────────────────────────────────────────────────────
            Dim seriesTable As New PdfPTable(2)
            seriesTable.SetWidths(New Single() {400, 115})
            seriesTable.HorizontalAlignment = Element.ALIGN_LEFT
            seriesTable.TotalWidth = 515
            seriesTable.LockedWidth = True
            seriesTable.SpacingBefore = 2
            seriesTable.SpacingAfter = 3

            Dim seriesCell As PdfPCell
            seriesCell = PhraseCell(New Phrase("", New Font(baseFontItalic, 10)), 0)
            seriesCell.FixedHeight = 20
            seriesTable.AddCell(seriesCell)

            ' The right cell names the branch in upper case after "For". If no branch name was
            ' read, only "For " prints.
            seriesCell = PhraseCell(New Phrase(String.Format("For {0}", branchName.ToUpper()), New Font(baseFontBold, 9)), 2)
            seriesCell.FixedHeight = 20
            seriesTable.AddCell(seriesCell)

            seriesCell = PhraseCell(New Phrase(" ", New Font(baseFontItalic, 10)), 0)
            seriesCell.FixedHeight = 30
            seriesTable.AddCell(seriesCell)
            ' ── Place Signature Image above "Authorised Signatory" ──
            Dim signSourcePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sign1.png")
            Dim signImageCell As PdfPCell

            ' The signature uses the same precedence as the logo: the decoded branch or category
            ' image, then Sign1.png beside the application, then a blank cell. It is scaled to fit
            ' 100 by 40 points and aligned right above Authorised Signatory.
            If signImg IsNot Nothing Then
                Try
                    signImg.ScaleToFit(100, 40)
                    signImg.Alignment = Element.ALIGN_RIGHT
                    signImageCell = New PdfPCell(signImg)
                    signImageCell.Border = 0
                    signImageCell.HorizontalAlignment = Element.ALIGN_RIGHT
                    signImageCell.VerticalAlignment = Element.ALIGN_BOTTOM
                Catch
                    signImageCell = PhraseCell(New Phrase(" ", New Font(baseFont, 9)), 2)
                End Try
            ElseIf File.Exists(signSourcePath) Then
                Try
                    Dim signImgLocal As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(signSourcePath)
                    signImgLocal.ScaleToFit(100, 40)
                    signImgLocal.Alignment = Element.ALIGN_RIGHT
                    signImageCell = New PdfPCell(signImgLocal)
                    signImageCell.Border = 0
                    signImageCell.HorizontalAlignment = Element.ALIGN_RIGHT
                    signImageCell.VerticalAlignment = Element.ALIGN_BOTTOM
                Catch
                    signImageCell = PhraseCell(New Phrase(" ", New Font(baseFont, 9)), 2)
                End Try
            Else
                signImageCell = PhraseCell(New Phrase(" ", New Font(baseFont, 9)), 2)
            End If
            ' The 40-point fixed height applies whichever of the three cells was chosen, so the
            ' labels below keep their place.
            signImageCell.FixedHeight = 40
            seriesTable.AddCell(signImageCell)

            Dim cell4 As PdfPCell
            cell4 = PhraseCell(New Phrase("Signature of the consignee", New Font(baseFontBold, 9)), 0)
            cell4.FixedHeight = 14
            seriesTable.AddCell(cell4)

            Dim cell5 As PdfPCell
            cell5 = PhraseCell(New Phrase("Authorised Signatory", New Font(baseFontBold, 9)), 2)
            cell5.FixedHeight = 14
            seriesTable.AddCell(cell5)

            ' The signature table's top edge is at 132, just under the black rule at 134. The
            ' footer note follows at 53, under its light-grey rule at 57.
            Dim YsignTable As Single = doc.Top - 700 + subTotalCustome
            seriesTable.WriteSelectedRows(0, -1, 40, YsignTable, writer.DirectContent)

            ' ── Footer note ──

            Dim billDateTable As New PdfPTable(1)
            billDateTable.SetWidths(New Single() {515}) ' Total width for the table
            billDateTable.HorizontalAlignment = Element.ALIGN_LEFT
            billDateTable.TotalWidth = 515
            billDateTable.LockedWidth = True
            billDateTable.SpacingBefore = 2
            billDateTable.SpacingAfter = 3


            Dim footFont As New Font(baseFont, 8, Font.NORMAL, BaseColor.DarkGray)

            Dim cellBillDate = PhraseCell(New Phrase("This is a computer generated invoice and does not require original signature", footFont), 1)

            billDateTable.AddCell(cellBillDate)

            Dim YbillDateTable As Single = doc.Top - 779 + subTotalCustome
            billDateTable.WriteSelectedRows(0, -1, 40, YbillDateTable, writer.DirectContent)

            ' ── Draw lines ──
            DrawLine(writer, 40, doc.Top - 217 + subTotalCustome, doc.PageSize.Width - 40, doc.Top - 217 + subTotalCustome, BaseColor.BLACK) ' Line
            ' The rules run from x 40 to x 555 at heights 615, 512, 487, 281, 260, 134 and 57,
            ' each at or just above the top of a section. Moving a section means changing both its
            ' Y and the offset of its rule.
            DrawLine(writer, 40, doc.Top - 320 + subTotalCustome, doc.PageSize.Width - 40, doc.Top - 320 + subTotalCustome, BaseColor.GRAY) ' Line
            DrawLine(writer, 40, doc.Top - 345 + subTotalCustome, doc.PageSize.Width - 40, doc.Top - 345 + subTotalCustome, BaseColor.GRAY) ' Line
            DrawLine(writer, 40, doc.Top - 551 + subTotalCustome, doc.PageSize.Width - 40, doc.Top - 551 + subTotalCustome, BaseColor.GRAY) ' Line
            DrawLine(writer, 40, doc.Top - 572 + subTotalCustome, doc.PageSize.Width - 40, doc.Top - 572 + subTotalCustome, BaseColor.GRAY) ' Line

            DrawLine(writer, 40, doc.Top - 698 + subTotalCustome, doc.PageSize.Width - 40, doc.Top - 698 + subTotalCustome, BaseColor.BLACK) ' Line

            DrawLine(writer, 40, doc.Top - 775 + subTotalCustome, doc.PageSize.Width - 40, doc.Top - 775 + subTotalCustome, BaseColor.LightGray) ' Line

            ' ── Close ──
            doc.Close()

        End Using
    End Sub

    ' =========================================================================
    '  HELPER: table cell with left/center/right alignment, no borders
    ' =========================================================================
    Private Shared Function PhraseCell(phrase As Phrase, align As Integer) As PdfPCell
        ' Every text cell passes through here and gets the shared defaults: no border, 2 points of
        ' padding and middle vertical alignment. align takes iText's constants, 0 left, 1 centre
        ' and 2 right, which is why callers pass bare numbers.
        Dim cell As New PdfPCell(phrase)
        cell.Border = Rectangle.NO_BORDER
        cell.HorizontalAlignment = align
        cell.VerticalAlignment = Element.ALIGN_MIDDLE
        cell.Padding = 2
        Return cell
    End Function

    Private Shared Sub DrawLine(
    writer As PdfWriter,
    x1 As Single,
    y1 As Single,
    x2 As Single,
    y2 As Single,
    color As BaseColor)
        ' SaveState and RestoreState bracket the colour and width changes so they do not carry
        ' over to later drawing on the same content layer. Each rule is a 0.5-point stroke.
        Dim cb As PdfContentByte = writer.DirectContent
        cb.SaveState()
        cb.SetColorStroke(color)
        cb.SetLineWidth(0.5F)
        cb.MoveTo(x1, y1)
        cb.LineTo(x2, y2)
        cb.Stroke()
        cb.RestoreState()
    End Sub

    Public Shared Function AmountToWords(amount As Decimal) As String
        ' Delegates the wording to General_fn.AmountToWords. It is Public and Shared, so the same
        ' wording is available without creating a template.
        Return General_fn.AmountToWords(amount)
    End Function
    ' ── IInvoiceTemplate implementation ──────────────────────────────
    Public Function GeneratePdf(outputPath As String, data As InvoicePrintData) As Boolean Implements IInvoiceTemplate.GeneratePdf
        Try
            ' Returns False for Nothing data, and True once GenerateInvoice returns without
            ' throwing. Any exception becomes False, so the caller never sees it.
            If data IsNot Nothing Then
                Dim hdr As SalesHeaderData = TryCast(data.OriginalSalesHeader, SalesHeaderData)
                Dim rows As List(Of SalesRowData) = TryCast(data.OriginalSalesRows, List(Of SalesRowData))
                ' When no original sales header is supplied, a header is built from the generic
                ' invoice parts, with fixed defaults where a part is absent: DEMO CUSTOMER, bill
                ' number PREVIEW-001, today's date in dd/MM/yyyy, and title TAX INVOICE. The
                ' company id is used as the branch id, with 1 as the fallback.
                If hdr Is Nothing Then
                    hdr = New SalesHeaderData() With {
                        .CustomerName = If(data.Customer IsNot Nothing, data.Customer.CustomerName, "DEMO CUSTOMER"),
                        .CustomerAddress1 = If(data.Customer IsNot Nothing, data.Customer.AddressLine1, ""),
                        .CustomerGstin = If(data.Customer IsNot Nothing, data.Customer.Gstin, ""),
                        .BillNo = If(data.Invoice IsNot Nothing, data.Invoice.InvoiceNo, "PREVIEW-001"),
                        .BillDate = If(data.Invoice IsNot Nothing, data.Invoice.InvoiceDate.ToString("dd/MM/yyyy"), Date.Now.ToString("dd/MM/yyyy")),
                        .TaxableValue = If(data.Totals IsNot Nothing, data.Totals.TaxableAmount, 0D),
                        .CgstAmount = If(data.Totals IsNot Nothing, data.Totals.TotalCgst, 0D),
                        .SgstAmount = If(data.Totals IsNot Nothing, data.Totals.TotalSgst, 0D),
                        .IgstAmount = If(data.Totals IsNot Nothing, data.Totals.TotalIgst, 0D),
                        .RoundOff = If(data.Totals IsNot Nothing, data.Totals.RoundOff, 0D),
                        .TotalAmount = If(data.Totals IsNot Nothing, data.Totals.GrandTotal, 0D),
                        .DocumentTitle = If(data.Invoice IsNot Nothing, data.Invoice.DocumentType, "TAX INVOICE"),
                        .BranchId = If(data.Company IsNot Nothing AndAlso data.Company.CompanyId > 0, data.Company.CompanyId, 1)
                    }
                End If
                ' When no original rows are supplied, each generic item becomes a SalesRowData
                ' with name, HSN, weights, touch, pure weight, making charge, stone amount and
                ' total. GstRate and the diamond fields are not set by this mapping. A Nothing
                ' item list yields an empty row list, which prints ten blank rows.
                If rows Is Nothing Then
                    rows = New List(Of SalesRowData)()
                    If data.Items IsNot Nothing Then
                        For Each itm In data.Items
                            rows.Add(New SalesRowData() With {
                                .Name = itm.ItemName,
                                .Hsn = itm.HsnCode,
                                .GrsWt = itm.GrossWeight,
                                .NetWt = itm.NetWeight,
                                .Touch = itm.Touch,
                                .PureWt = itm.PureWeight,
                                .Mc = itm.MakingCharge,
                                .StnAmt = itm.StoneAmount,
                                .Amount = itm.TotalAmount
                            })
                        Next
                    End If
                End If
                GenerateInvoice(outputPath, hdr, rows)
                Return True
            End If
            Return False
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError(ex.ToString())
            Return False
        End Try
    End Function

    Public Sub Print(data As InvoicePrintData) Implements IInvoiceTemplate.Print
        ' The temporary file name carries the time to the second in the yyyyMMdd_HHmmss pattern.
        Dim tempPath As String = Path.Combine(Path.GetTempPath(), $"SelnelioSales_{Date.Now:yyyyMMdd_HHmmss}.pdf")
        ' The printer is called only after generation succeeds. A failure skips printing, and the
        ' error is written to the trace log.
        If GeneratePdf(tempPath, data) Then PrinterSettingsManager.PrintPdfDocument(tempPath)
    End Sub

End Class

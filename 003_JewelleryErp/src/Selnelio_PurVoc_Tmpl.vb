' Builds an A4 purchase voucher PDF with iTextSharp. The header holds branch details and a logo on
' the left, and a QR code of the transaction and bill numbers on the right. Below come a supplier
' and date block, then an eleven-column item grid with running totals. A tax-and-total ladder sits
' beside an optional services box, followed by remarks, a signature line and a dashed line across
' mid-page. GeneratePdf maps InvoicePrintData onto the voucher types, building a header and rows
' from generic invoice fields when needed, then calls GenerateVoucher. Print writes to a temp file
' and prints it only when generation returns True.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO

Public Class Selnelio_PurVoc_Tmpl
    Implements IInvoiceTemplate

    ''' <summary>
    ''' Trims the text, upper-cases the first character and lower-cases the rest, so "  GOLD RING "
    ''' becomes "Gold ring". Null or whitespace input gives an empty string.
    ''' </summary>
    Private Shared Function ToSentenceCase(str As String) As String
        If String.IsNullOrWhiteSpace(str) Then Return ""
        Dim s = str.Trim()
        If s.Length = 1 Then Return s.ToUpper()
        Return Char.ToUpper(s.Chars(0)) & s.Substring(1).ToLower()
    End Function

    ' ─────────────────────────────  PUBLIC ENTRY  ───────────────────────────────
    Public Shared Sub GenerateVoucher(outputPath As String,
                                      header As VoucherHeaderData,
                                      rows As List(Of VoucherRowData),
                                      Optional services As List(Of VoucherServiceData) = Nothing)

        ' ── Company Info Fetch ─────────────────────────────────────────────────
        Dim companyName As String = ""
        ' Every company field starts empty or False. A failed or partial branch lookup still
        ' leaves printable values, and the voucher is drawn with blank text instead of failing.
        Dim companyAddress As String = ""
        Dim companyAddress2 As String = ""
        Dim companyGSTIN As String = ""
        Dim companyStateCode As String = ""
        Dim companyLogo As String = ""
        Dim companyPrintLogoOnly As Boolean = False

        ' Any exception while reading the branch row is swallowed. Fields assigned before the
        ' failure keep their values, and the rest keep their defaults.
        Try
            Dim branchRow = BranchHelper.GetBranchRow(header.BranchId)
            If branchRow IsNot Nothing Then
                ' BranchName is read without a Columns.Contains check. If reading it throws, the
                ' Catch skips every field below it.
                companyName = If(IsDBNull(branchRow("BranchName")), "", branchRow("BranchName").ToString())

                ' Address Line 1 & 2 (A1 & A2)
                Dim line1 = New List(Of String)
                ' Address Line 3 + District + State (A3, District, State/Country)
                Dim line2 = New List(Of String)
                ' An address part is added only when its column exists and holds a non-null,
                ' non-empty value, so String.Join never produces doubled separators. For example,
                ' Address1 "12 Main St" with an empty Address2 gives just "12 Main St".
                If branchRow.Table.Columns.Contains("Address1") AndAlso Not IsDBNull(branchRow("Address1")) AndAlso Not String.IsNullOrEmpty(branchRow("Address1").ToString()) Then line1.Add(branchRow("Address1").ToString())
                If branchRow.Table.Columns.Contains("Address2") AndAlso Not IsDBNull(branchRow("Address2")) AndAlso Not String.IsNullOrEmpty(branchRow("Address2").ToString()) Then line1.Add(branchRow("Address2").ToString())
                If branchRow.Table.Columns.Contains("Address3") AndAlso Not IsDBNull(branchRow("Address3")) AndAlso Not String.IsNullOrEmpty(branchRow("Address3").ToString()) Then line2.Add(branchRow("Address3").ToString())
                If branchRow.Table.Columns.Contains("District") AndAlso Not IsDBNull(branchRow("District")) AndAlso Not String.IsNullOrEmpty(branchRow("District").ToString()) Then line2.Add(branchRow("District").ToString())
                If branchRow.Table.Columns.Contains("State") AndAlso Not IsDBNull(branchRow("State")) AndAlso Not String.IsNullOrEmpty(branchRow("State").ToString()) Then line2.Add(branchRow("State").ToString())
                If line1.Count > 0 Then companyAddress = String.Join(", ", line1)
                If line2.Count > 0 Then companyAddress2 = String.Join(", ", line2)
                ' GSTIN becomes blank when the column is missing or null. StateCode falls back to
                ' "32" only in those two cases; a stored empty string stays empty.
                companyGSTIN = If(branchRow.Table.Columns.Contains("GSTIN") AndAlso Not IsDBNull(branchRow("GSTIN")), branchRow("GSTIN").ToString(), "")
                companyStateCode = If(branchRow.Table.Columns.Contains("StateCode") AndAlso Not IsDBNull(branchRow("StateCode")), branchRow("StateCode").ToString(), "32")
                companyLogo = If(branchRow.Table.Columns.Contains("LogoBase64") AndAlso Not IsDBNull(branchRow("LogoBase64")), branchRow("LogoBase64").ToString(), "")
                ' Convert.ToBoolean throws on values it cannot convert. That exception lands in
                ' the Catch above, after all other branch fields are already set.
                If branchRow.Table.Columns.Contains("PrintLogoOnly") AndAlso Not IsDBNull(branchRow("PrintLogoOnly")) Then
                    companyPrintLogoOnly = Convert.ToBoolean(branchRow("PrintLogoOnly"))
                End If
            End If
        Catch ex As Exception
        End Try

        ' 🟢 OVERRIDE LOGO BASED ON CATEGORY
        Try
            ' BillCategory is preferred whenever it is non-empty; otherwise CategoryName is used.
            ' The name is trimmed and single quotes are doubled so it survives the
            ' DataTable.Select filter expression. Only the first matching row is used, and only a
            ' non-blank LogoBase64 there replaces the branch logo.
            Dim catName As String = If(Not String.IsNullOrEmpty(header.BillCategory), header.BillCategory, header.CategoryName)
            If Not String.IsNullOrWhiteSpace(catName) AndAlso DataCache.CategoriesTable IsNot Nothing Then
                Dim catRows = DataCache.CategoriesTable.Select(String.Format("CategoryName = '{0}'", catName.Trim().Replace("'", "''")))
                If catRows.Length > 0 AndAlso catRows(0).Table.Columns.Contains("LogoBase64") AndAlso Not IsDBNull(catRows(0)("LogoBase64")) AndAlso Not String.IsNullOrWhiteSpace(catRows(0)("LogoBase64").ToString()) Then
                    companyLogo = catRows(0)("LogoBase64").ToString()
                End If
            End If
        Catch ex As Exception
        End Try

        ' ── Font Paths Resolve ─────────────────────────────────────────────────
        Dim doc = New Document(PageSize.A4, 20, 20, 30, 30)
        ' The stream is opened before the Try. A bad path therefore throws straight to the caller,
        ' and the cleanup below does not run. Once the stream exists, any failure inside the Try
        ' closes it and deletes the file. The A4 document above uses 20 pt side margins and 30 pt
        ' top and bottom margins.
        Dim fs = New FileStream(outputPath, FileMode.Create)
        Try
        Dim writer = PdfWriter.GetInstance(doc, fs)
        doc.Open()

        ' Segoe UI is taken from the system Fonts folder and embedded with Identity-H encoding.
        ' When the file is absent, built-in Helvetica with CP1252 is used, and that encoding
        ' cannot represent characters such as the ₹ printed with the final amount.
        Dim boldFontPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "segoeuib.ttf")
        Dim bfHeader As BaseFont = If(File.Exists(boldFontPath), BaseFont.CreateFont(boldFontPath, BaseFont.IDENTITY_H, BaseFont.EMBEDDED), BaseFont.CreateFont(BaseFont.HELVETICA_BOLD, BaseFont.CP1252, BaseFont.NOT_EMBEDDED))
        Dim regularFontPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "segoeui.ttf")
        Dim bfBody As BaseFont = If(File.Exists(regularFontPath), BaseFont.CreateFont(regularFontPath, BaseFont.IDENTITY_H, BaseFont.EMBEDDED), BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED))

        ' Every font is created with Font.NORMAL. Boldness comes only from using bfHeader, which
        ' is the bold face when segoeuib.ttf exists.
        Dim boldFont = New Font(bfHeader, 8.8F, Font.NORMAL)
        Dim fontSmallMini = New Font(bfBody, 7.0F, Font.NORMAL)
        Dim boldHeaderFont = New Font(bfHeader, 8.5F, Font.NORMAL)
        Dim fontLabel = New Font(bfHeader, 7.0F, Font.NORMAL)
        Dim fontValue = New Font(bfBody, 7.0F, Font.NORMAL)
        Dim fontValueBold = New Font(bfHeader, 7.0F, Font.NORMAL)
        Dim fontItem = New Font(bfBody, 7.0F, Font.NORMAL)
        Dim fontTotalBold = New Font(bfHeader, 7.0F, Font.NORMAL)
        Dim fontTotal = New Font(bfHeader, 8.0F, Font.NORMAL)
        Dim boldItemFont = New Font(bfHeader, 7.5F, Font.NORMAL)
        Dim borderColor = New BaseColor(150, 150, 150)

        ' Shared helper for the borderless, vertically centred text cells with 2 pt padding used
        ' in the header, party, remarks and signature blocks. Callers adjust individual paddings
        ' afterwards.
        Dim lambdaCellPhrase = Function(text As String, font As Font, align As Integer) New PdfPCell(New Phrase(text, font)) With {
            .Border = PdfPCell.NO_BORDER,
            .HorizontalAlignment = align,
            .VerticalAlignment = PdfPCell.ALIGN_MIDDLE,
            .Padding = 2
        }

        ' An invalid base64 string or unreadable image leaves certImage as Nothing. The header
        ' then shows only the text lines.
        Dim certImage As iTextSharp.text.Image = Nothing
        If Not String.IsNullOrEmpty(companyLogo) Then
            Try
                certImage = iTextSharp.text.Image.GetInstance(Convert.FromBase64String(companyLogo))
            Catch
            End Try
        End If

        Dim headerTbl = New PdfPTable(2)
        headerTbl.WidthPercentage = 100
        headerTbl.SetWidths(New Single() {75, 25})

        Dim leftCell = New PdfPCell() With {.Border = PdfPCell.NO_BORDER, .HorizontalAlignment = 0, .VerticalAlignment = PdfPCell.ALIGN_TOP}
        Dim leftTextTbl = New PdfPTable(1)
        leftTextTbl.WidthPercentage = 100

        ' The logo box is larger when only the logo is printed, because the company name line is
        ' then omitted. ScaleToFit keeps the aspect ratio. For example, a 500x100 image in the
        ' 172x58 box scales by min(0.344, 0.58) to 172 x 34.4 points.
        Dim maxLogoWidth As Single = If(companyPrintLogoOnly, 250.0F, 172.0F) ' Approx 2.4 inch
        Dim maxLogoHeight As Single = If(companyPrintLogoOnly, 82.0F, 58.0F)  ' Approx 0.8 inch

        If certImage IsNot Nothing Then
            Try
                certImage.ScaleToFit(maxLogoWidth, maxLogoHeight)
                certImage.Alignment = iTextSharp.text.Image.ALIGN_LEFT
                Dim imgCell = New PdfPCell(certImage) With {
                    .Border = PdfPCell.NO_BORDER,
                    .HorizontalAlignment = 0,
                    .PaddingBottom = 2.0F
                }
                leftTextTbl.AddCell(imgCell)
            Catch
            End Try
        End If

        ' The name line is skipped in logo-only mode. The two address lines and the GSTIN line are
        ' always added, even when their text is empty.
        If Not companyPrintLogoOnly Then
            Dim cN = lambdaCellPhrase(companyName, boldFont, PdfPCell.ALIGN_LEFT)
            cN.PaddingBottom = 1
            leftTextTbl.AddCell(cN)
        End If
        ' ── Address Block (2 lines) ───────────────────────────────────────────
        Dim cA1 = lambdaCellPhrase(companyAddress, fontSmallMini, PdfPCell.ALIGN_LEFT)
        cA1.PaddingBottom = 1
        leftTextTbl.AddCell(cA1)
        Dim cA2 = lambdaCellPhrase(companyAddress2, fontSmallMini, PdfPCell.ALIGN_LEFT)
        cA2.PaddingBottom = 1
        leftTextTbl.AddCell(cA2)

        ' ── GSTIN | State Code ───────────────────────────────────────────────
        Dim cG = lambdaCellPhrase(String.Format("GSTIN : {0} | State Code : {1}", companyGSTIN, companyStateCode), fontSmallMini, PdfPCell.ALIGN_LEFT)
        cG.PaddingBottom = 3
        leftTextTbl.AddCell(cG)

        ' ── Purchase Voucher Label ───────────────────────────────────────────
        Dim cPV = lambdaCellPhrase("Purchase Voucher", boldHeaderFont, PdfPCell.ALIGN_LEFT)
        cPV.PaddingTop = 2
        cPV.PaddingBottom = 2
        leftTextTbl.AddCell(cPV)

        leftCell.AddElement(leftTextTbl)
        headerTbl.AddCell(leftCell)

        ' The right quarter of the header stacks three right-aligned cells: the "Original" label,
        ' the QR image and the bill number text.
        Dim rightCell = New PdfPCell() With {.Border = PdfPCell.NO_BORDER, .HorizontalAlignment = PdfPCell.ALIGN_RIGHT, .VerticalAlignment = PdfPCell.ALIGN_TOP, .PaddingRight = 0.0F}
        Dim rightTextTbl = New PdfPTable(1)
        rightTextTbl.WidthPercentage = 100 : rightTextTbl.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
        ' Rubber Stamp "Original"
        Dim pStamp = New Paragraph("Original", fontLabel) With {.Alignment = Element.ALIGN_RIGHT}
        Dim cStamp = New PdfPCell() With {.Border = PdfPCell.NO_BORDER, .HorizontalAlignment = PdfPCell.ALIGN_RIGHT, .PaddingRight = 0.0F, .PaddingBottom = 4.0F}
        cStamp.AddElement(pStamp)
        rightTextTbl.AddCell(cStamp)

        ' QR Code + Bill No
        Try
            ' The QR payload and the printed number are TranNo and BillNo joined by a hyphen;
            ' TranNo "45" and BillNo "B12" give "45-B12". GetGraphic(20) renders 20 pixels per
            ' module, but the image is then forced to 55 x 55 points whatever its pixel size.
            Dim bNo = header.TranNo & "-" & header.BillNo
            Dim qrCode As New QRCoder.PngByteQRCode(New QRCoder.QRCodeGenerator().CreateQrCode(bNo, QRCoder.QRCodeGenerator.ECCLevel.L))
            Dim qrImage As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(qrCode.GetGraphic(20))
            qrImage.ScaleAbsolute(55.0F, 55.0F) : qrImage.Alignment = Element.ALIGN_RIGHT
            Dim cQRCode = New PdfPCell() With {.Border = PdfPCell.NO_BORDER, .HorizontalAlignment = PdfPCell.ALIGN_RIGHT, .PaddingRight = 0.0F, .PaddingBottom = 2.0F}
            cQRCode.AddElement(qrImage)
            rightTextTbl.AddCell(cQRCode)
            Dim pBillNo = New Paragraph(bNo, fontSmallMini) With {.Alignment = Element.ALIGN_RIGHT}
            Dim cBillNo = New PdfPCell() With {.Border = PdfPCell.NO_BORDER, .HorizontalAlignment = PdfPCell.ALIGN_RIGHT, .PaddingRight = 0.0F, .PaddingTop = 1.0F}
            cBillNo.AddElement(pBillNo)
            rightTextTbl.AddCell(cBillNo)
        Catch ex As Exception
            ' If QR generation or image loading fails, the same bill number text is still printed
            ' without the code.
            Dim pBillNo = New Paragraph(header.TranNo & "-" & header.BillNo, fontSmallMini) With {.Alignment = Element.ALIGN_RIGHT}
            Dim cBillNo = New PdfPCell() With {.Border = PdfPCell.NO_BORDER, .HorizontalAlignment = PdfPCell.ALIGN_RIGHT, .PaddingRight = 0.0F}
            cBillNo.AddElement(pBillNo)
            rightTextTbl.AddCell(cBillNo)
        End Try

        rightCell.AddElement(rightTextTbl)
        headerTbl.AddCell(rightCell)
        headerTbl.SpacingAfter = 4
        doc.Add(headerTbl)

        ' ── Party Box (Left) + Slip Model Box (Right) ─────────────────────────
        Dim partyTbl = New PdfPTable(3) With {.WidthPercentage = 100}
        ' Relative widths give supplier details 68 parts, an empty gutter 6 and the date/rate
        ' block 26.
        partyTbl.SetWidths(New Single() {68, 6, 26})

        Dim partyData = New PdfPTable(3)
        ' Label, colon and value columns. The bill number value uses the label font so it matches
        ' the labels' weight rather than the other values.
        partyData.SetWidths(New Single() {16, 3, 81})
        partyData.WidthPercentage = 100

        partyData.AddCell(lambdaCellPhrase("SUPPLIER", fontLabel, PdfPCell.ALIGN_LEFT))
        partyData.AddCell(lambdaCellPhrase(":", fontValue, PdfPCell.ALIGN_LEFT))
        partyData.AddCell(lambdaCellPhrase(header.SupplierName, fontValue, PdfPCell.ALIGN_LEFT))

        partyData.AddCell(lambdaCellPhrase("ADDRESS", fontLabel, PdfPCell.ALIGN_LEFT))
        partyData.AddCell(lambdaCellPhrase(":", fontValue, PdfPCell.ALIGN_LEFT))
        partyData.AddCell(lambdaCellPhrase(header.SupplierAddress, fontValue, PdfPCell.ALIGN_LEFT))

        partyData.AddCell(lambdaCellPhrase("GSTIN", fontLabel, PdfPCell.ALIGN_LEFT))
        partyData.AddCell(lambdaCellPhrase(":", fontValue, PdfPCell.ALIGN_LEFT))
        partyData.AddCell(lambdaCellPhrase(header.SupplierGstin, fontValue, PdfPCell.ALIGN_LEFT))

        partyData.AddCell(lambdaCellPhrase("BILL NO", fontLabel, PdfPCell.ALIGN_LEFT))
        partyData.AddCell(lambdaCellPhrase(":", fontValue, PdfPCell.ALIGN_LEFT))
        partyData.AddCell(lambdaCellPhrase(header.BillNo, fontLabel, PdfPCell.ALIGN_LEFT))

        ' Slip Model table cell inserted in Col 3 of partyTbl
        Dim slipModelTbl = New PdfPTable(3)
        slipModelTbl.SetWidths(New Single() {30, 6, 40})
        slipModelTbl.WidthPercentage = 100

        ' Adds one label/colon/value row with labels left-aligned, values right-aligned against
        ' the cell edge, and 1.5 pt vertical padding.
        Dim AddSlipRow = Sub(lbl As String, val As String)
                             Dim lblCell = New PdfPCell(New Phrase(lbl, fontLabel)) With {.Border = PdfPCell.NO_BORDER, .HorizontalAlignment = PdfPCell.ALIGN_LEFT, .VerticalAlignment = PdfPCell.ALIGN_MIDDLE, .PaddingLeft = 0.0F, .PaddingTop = 1.5F, .PaddingBottom = 1.5F}
                             slipModelTbl.AddCell(lblCell)
                             Dim semColCell = New PdfPCell(New Phrase(":", fontValue)) With {.Border = PdfPCell.NO_BORDER, .HorizontalAlignment = PdfPCell.ALIGN_CENTER, .VerticalAlignment = PdfPCell.ALIGN_MIDDLE, .PaddingTop = 1.5F, .PaddingBottom = 1.5F}
                             slipModelTbl.AddCell(semColCell)
                             Dim valCell = New PdfPCell(New Phrase(val, fontValue)) With {.Border = PdfPCell.NO_BORDER, .HorizontalAlignment = PdfPCell.ALIGN_RIGHT, .VerticalAlignment = PdfPCell.ALIGN_MIDDLE, .PaddingRight = 0.0F, .PaddingTop = 1.5F, .PaddingBottom = 1.5F}
                             slipModelTbl.AddCell(valCell)
                         End Sub

        AddSlipRow("TR.DATE", header.TranDate)
        AddSlipRow("BILL DATE", header.BillDate)
        ' The rate is shown with two decimals, followed by the bill mode in capitals. For example,
        ' Rate 6250.5 with mode "credit" prints "6250.50 - CREDIT".
        AddSlipRow("RATE", header.Rate.ToString("F2") & " - " & header.BillMode.ToUpper())
        AddSlipRow("TR.ID", header.TranNo)

        ' Fill partyTbl
        Dim lc = New PdfPCell(partyData) With {.Border = PdfPCell.NO_BORDER}
        partyTbl.AddCell(lc)
        Dim mc = New PdfPCell(New Phrase("", fontSmallMini)) With {.Border = PdfPCell.NO_BORDER}
        partyTbl.AddCell(mc)
        Dim rc = New PdfPCell(slipModelTbl) With {.Border = PdfPCell.NO_BORDER, .Padding = 0, .HorizontalAlignment = PdfPCell.ALIGN_RIGHT}
        partyTbl.AddCell(rc)
        partyTbl.SpacingAfter = 4
        doc.Add(partyTbl)

        ' ── Items Table Initialization ───────────────────────────────────────
        Dim itemsTbl = New PdfPTable(11) With {.WidthPercentage = 100} ' Adjusted to 11 columns
        ' SetWidths values are relative, so these eleven numbers only fix proportions. Every row
        ' appended below must fill exactly eleven columns, counting colspans, or iText will not
        ' complete it.
        itemsTbl.SetWidths(New Single() {20, 6, 8, 8, 8.5, 6.5, 7, 7, 7, 7, 15}) ' Width sum 20 + 6 + 8 + 8 + 8.5 + 6.5 + 7 + 7 + 7 + 7 + 15 = 100

        Dim headersNames = New String() {"Description", "HSN", "Grwt", "Ntwt", "Rate", "Touch", "Pure", "Schg", "Dchg", "Mchg", "Amount"}
        ' Parallel to headersNames by index h. Description and HSN are left-aligned; every numeric
        ' column is right-aligned.
        Dim aligns = New Integer() {PdfPCell.ALIGN_LEFT, PdfPCell.ALIGN_LEFT, PdfPCell.ALIGN_RIGHT, PdfPCell.ALIGN_RIGHT, PdfPCell.ALIGN_RIGHT, PdfPCell.ALIGN_RIGHT, PdfPCell.ALIGN_RIGHT, PdfPCell.ALIGN_RIGHT, PdfPCell.ALIGN_RIGHT, PdfPCell.ALIGN_RIGHT, PdfPCell.ALIGN_RIGHT}

        For h = 0 To headersNames.Length - 1
            Dim hc = New PdfPCell(New Phrase(headersNames(h), fontValueBold)) With {.Border = PdfPCell.TOP_BORDER Or PdfPCell.BOTTOM_BORDER, .BorderWidthTop = 0.75F, .BorderWidthBottom = 0.75F, .BorderColor = borderColor, .HorizontalAlignment = aligns(h), .PaddingTop = 4, .PaddingBottom = 4}
            itemsTbl.AddCell(hc)
        Next

        ' Running sums built in the row loop and printed in the Sub Total row: gross, net and pure
        ' weight, then stone, Dchg, making and line amounts. Rate and Touch are not summed.
        Dim tGr, tNt, tNS, tSt, tDc, tMk, tFn As Decimal
        tGr = 0 : tNt = 0 : tNS = 0 : tSt = 0 : tDc = 0 : tMk = 0 : tFn = 0

        ' Each row adds exactly eleven cells and adds its values to the totals first. An empty
        ' list leaves only the headings, the spacer, the subtotal row of zeros and the totals.
        For Each r In rows
            tGr += r.GrsWt : tNt += r.NetWt : tNS += r.PureWt : tSt += r.StnAmt : tDc += r.Dchg : tMk += r.Mc : tFn += r.Amount

            ' The align arguments use iText's numeric constants: 0 for left and 2 for right.
            Dim ilUnified = Sub(txt As String, align As Integer)
                                Dim ic = New PdfPCell(New Phrase(txt, fontItem)) With {.Border = PdfPCell.NO_BORDER, .HorizontalAlignment = align, .PaddingTop = 3, .PaddingBottom = 3}
                                itemsTbl.AddCell(ic)
                            End Sub

            ilUnified(ToSentenceCase(r.Name), 0)
            ilUnified(r.Hsn, 0)
            ilUnified(r.GrsWt.ToString("F3"), 2)
            ilUnified(r.NetWt.ToString("F3"), 2)
            ' Rate is blank unless positive. Weights use F3 (three decimals, no grouping), while
            ' money uses N2 (two decimals with the current culture's thousands separators); 1234.5
            ' prints as "1,234.50" under an English culture.
            ilUnified(If(r.Rate > 0, r.Rate.ToString("N2"), ""), 2)
            ilUnified(r.Touch.ToString("F2"), 2)
            ilUnified(r.PureWt.ToString("F3"), 2)
            ilUnified(r.StnAmt.ToString("N2"), 2)
            ilUnified(r.Dchg.ToString("N2"), 2)
            ilUnified(r.Mc.ToString("N2"), 2)
            ilUnified(r.Amount.ToString("N2"), 2)
        Next

        ' One blank spacer row (11 cells)
        For s = 0 To 10
            ' Eleven empty borderless cells make one spacer row between the items and the Sub
            ' Total row.
            Dim blnk = New PdfPCell(New Phrase(" ", fontItem)) With {.Border = PdfPCell.NO_BORDER}
            itemsTbl.AddCell(blnk)
        Next

        ' ── Totals Block Structure ────────────────────────────────────────────
        Dim svcTotalsCount = If(header.IgstAmount > 0, 7, 8)
        ' Captured by the addTotalRow lambda and cleared on its first call, so the spanning
        ' services cell is emitted exactly once.
        Dim isFirstTotalRow As Boolean = True

        ' Each call fills the right four columns with a three-column label and one value cell. The
        ' first call also prepends the seven-column services cell, so every totals row spans all
        ' eleven columns.
        Dim addTotalRow = Sub(label As String, val As Decimal)
                              Dim isFirst As Boolean = isFirstTotalRow
                              If isFirstTotalRow Then
                                  isFirstTotalRow = False
                                  ' Services box spanning the left columns beside the totals
                                  Dim svcCell = New PdfPCell() With {.Colspan = 7, .Rowspan = svcTotalsCount, .Border = PdfPCell.NO_BORDER, .VerticalAlignment = PdfPCell.ALIGN_TOP, .PaddingTop = 10}
                                  ' The inner services table is built only for a non-empty list.
                                  ' Otherwise an empty phrase fills the spanning cell so the grid
                                  ' stays aligned.
                                  If services IsNot Nothing AndAlso services.Count > 0 Then
                                      Dim svcTbl As PdfPTable
                                      ' The tax columns follow the voucher header's IGST amount,
                                      ' not each service. An IGST voucher shows four columns and
                                      ' any other shows five.
                                      Dim isIgst As Boolean = header.IgstAmount > 0
                                      If isIgst Then
                                          svcTbl = New PdfPTable(4)
                                          svcTbl.WidthPercentage = 100
                                          svcTbl.SetWidths(New Single() {55, 15, 15, 15})
                                      Else
                                          svcTbl = New PdfPTable(5)
                                          svcTbl.WidthPercentage = 100
                                          svcTbl.SetWidths(New Single() {46, 13.5F, 13.5F, 13.5F, 13.5F})
                                      End If

                                      Dim addSvcHeader = Sub(txt As String, align As Integer)
                                                             Dim shc = New PdfPCell(New Phrase(txt, fontValueBold)) With {.Border = PdfPCell.BOTTOM_BORDER, .BorderWidthBottom = 0.5F, .BorderColor = borderColor, .HorizontalAlignment = align, .PaddingBottom = 2}
                                                             svcTbl.AddCell(shc)
                                                         End Sub

                                      addSvcHeader("Service / Charge", 0)
                                      addSvcHeader("Value", 2)
                                      If isIgst Then
                                          addSvcHeader("IGST", 2)
                                      Else
                                          addSvcHeader("CGST", 2)
                                          addSvcHeader("SGST", 2)
                                      End If
                                      addSvcHeader("Net Amt", 2)

                                      For Each svc In services
                                          Dim addSvcCell = Sub(txt As String, align As Integer)
                                                               Dim sc = New PdfPCell(New Phrase(txt, fontItem)) With {.Border = PdfPCell.NO_BORDER, .HorizontalAlignment = align, .PaddingTop = 2, .PaddingBottom = 2}
                                                               svcTbl.AddCell(sc)
                                                           End Sub

                                          addSvcCell(svc.ServiceName, 0)
                                          addSvcCell(svc.Value.ToString("N2"), 2)
                                          If isIgst Then
                                              ' On IGST vouchers the single tax column shows each
                                              ' service's CGST plus SGST; 9.00 and 9.00 print as
                                              ' 18.00.
                                              addSvcCell((svc.CGST + svc.SGST).ToString("N2"), 2)
                                          Else
                                              addSvcCell(svc.CGST.ToString("N2"), 2)
                                              addSvcCell(svc.SGST.ToString("N2"), 2)
                                          End If
                                          addSvcCell(svc.NetAmount.ToString("N2"), 2)
                                      Next

                                      ' At 97% width the box leaves a small gap before the totals
                                      ' columns. MinimumHeight keeps it from collapsing when there
                                      ' are few services.
                                      Dim svcWrap = New PdfPTable(1)
                                      svcWrap.WidthPercentage = 97
                                      svcWrap.HorizontalAlignment = 0
                                      Dim svcBox = New PdfPCell(svcTbl) With {.Border = PdfPCell.BOX, .BorderWidth = 0.5F, .BorderColor = borderColor, .Padding = 2, .MinimumHeight = 58, .VerticalAlignment = PdfPCell.ALIGN_TOP}
                                      svcWrap.AddCell(svcBox)
                                      svcCell.AddElement(svcWrap)
                                  Else
                                      svcCell.AddElement(New Phrase("", fontItem))
                                  End If
                                  itemsTbl.AddCell(svcCell)
                              End If

                              ' Styling depends on exact label text. The three "final" labels get
                              ' the 8 pt font and a ₹ prefix, "Total Value" gets the bold 7 pt
                              ' font, and all others use the plain value font.
                              Dim isFinal As Boolean = (label = "Final Amount") OrElse (label = "Net Amount") OrElse (label = "TOTAL")
                              Dim isBold As Boolean = (label = "Total Value") OrElse isFinal
                              Dim lblFont = If(isFinal, fontTotal, If(isBold, fontTotalBold, fontValueBold))
                              Dim valFont = If(isFinal, fontTotal, If(isBold, fontTotalBold, fontItem))

                              Dim lblCell = New PdfPCell(New Phrase(label, lblFont))
                              lblCell.Colspan = 3
                              lblCell.Border = PdfPCell.NO_BORDER
                              lblCell.HorizontalAlignment = PdfPCell.ALIGN_RIGHT
                              ' The first row gets 10 pt so its text lines up with the services
                              ' box's top padding. The final amount gets slightly more space than
                              ' ordinary rows.
                              Dim padTop As Single = If(isFirst, 10.0F, If(isFinal, 3.5F, 2.5F))
                              lblCell.PaddingRight = 6
                              lblCell.PaddingTop = padTop
                              lblCell.PaddingBottom = 2.5F
                              itemsTbl.AddCell(lblCell)

                              Dim valText As String = If(isFinal, "₹ " & val.ToString("N2"), val.ToString("N2"))
                              Dim valCell = New PdfPCell(New Phrase(valText, valFont)) With {.Border = PdfPCell.NO_BORDER, .HorizontalAlignment = PdfPCell.ALIGN_RIGHT, .PaddingRight = 0, .PaddingTop = padTop, .PaddingBottom = 2.5F}
                              itemsTbl.AddCell(valCell)
                          End Sub

        ' Sub Total cells have top and bottom rules, with the bottom rule heavier (1.0 vs 0.75) to
        ' close the item grid.
        Dim addSubTotalCell = Sub(text As String, align As Integer)
                                  Dim stc = New PdfPCell(New Phrase(text, fontTotalBold)) With {.Border = PdfPCell.TOP_BORDER Or PdfPCell.BOTTOM_BORDER, .BorderWidthTop = 0.75F, .BorderWidthBottom = 1.0F, .BorderColor = borderColor, .HorizontalAlignment = align, .PaddingTop = 4, .PaddingBottom = 4}
                                  itemsTbl.AddCell(stc)
                              End Sub

        ' ── Sub Total Row ─────────────────────────────────────────────────────
        addSubTotalCell("Sub Total", 0)
        ' HSN, Rate and Touch are left blank. The remaining columns show the sums collected in the
        ' row loop, using the same F3/N2 formats as the item lines.
        addSubTotalCell("", 0)
        addSubTotalCell(tGr.ToString("F3"), 2)
        addSubTotalCell(tNt.ToString("F3"), 2)
        addSubTotalCell("", 2)
        addSubTotalCell("", 2)
        addSubTotalCell(tNS.ToString("F3"), 2)
        addSubTotalCell(tSt.ToString("N2"), 2)
        addSubTotalCell(tDc.ToString("N2"), 2)
        addSubTotalCell(tMk.ToString("N2"), 2)
        addSubTotalCell(tFn.ToString("N2"), 2)

        ' ── Tax & Amount Totals ───────────────────────────────────────────────
        Dim totalValue As Decimal = header.TotalValue
        ' When the header has no TotalValue and any of taxable, CGST or IGST is positive, it is
        ' rebuilt as taxable + CGST + SGST + IGST. For example, 10000 + 150 + 150 + 0 gives 10300.
        ' A positive SGST alone does not trigger the rebuild.
        If totalValue = 0 Then
            If header.TaxableValue > 0 OrElse header.CgstAmount > 0 OrElse header.IgstAmount > 0 Then
                totalValue = header.TaxableValue + header.CgstAmount + header.SgstAmount + header.IgstAmount
            End If
        End If

        Dim totalAmount As Decimal = header.TotalAmount
        ' Derived as total value minus TDS only when no total was supplied and the total value is
        ' positive; 10300 - 10 gives 10290.
        If totalAmount = 0 AndAlso totalValue > 0 Then
            totalAmount = totalValue - header.TdsAmount
        End If

        Dim finalAmount As Decimal = header.NetAmount
        ' Without a NetAmount, the final figure is the derived total amount (or the header's own,
        ' if the derived one is not positive) plus RoundOff. For example, 10289.60 + 0.40 gives
        ' 10290.00.
        If finalAmount = 0 Then
            finalAmount = If(totalAmount > 0, totalAmount, header.TotalAmount) + header.RoundOff
        End If

        ' The call order fixes the printed ladder. The first call here also emits the services
        ' box, and the number of calls must match svcTotalsCount.
        addTotalRow("Taxable Value", header.TaxableValue)
        If header.IgstAmount > 0 Then
            ' When the header carries no rate, fixed percentages are printed in the label only.
            ' The amounts shown are always the header's own, never recomputed from these rates.
            Dim igstPer As String = If(header.IgstPer > 0, header.IgstPer.ToString("F2"), "3.00")
            addTotalRow(String.Format("IGST @ {0}%", igstPer), header.IgstAmount)
        Else
            Dim cgstPer As String = If(header.CgstPer > 0, header.CgstPer.ToString("F2"), "1.50")
            Dim sgstPer As String = If(header.SgstPer > 0, header.SgstPer.ToString("F2"), "1.50")
            addTotalRow(String.Format("CGST @ {0}%", cgstPer), header.CgstAmount)
            addTotalRow(String.Format("SGST @ {0}%", sgstPer), header.SgstAmount)
        End If
        addTotalRow("Total Value", totalValue)
        ' The TDS row is always printed with a three-decimal rate, showing "0.000" when the rate
        ' is not positive, even if the amount is zero.
        Dim tdsPer As String = If(header.TdsPer > 0, header.TdsPer.ToString("0.000"), "0.000")
        addTotalRow(String.Format("TDS @ {0}%", tdsPer), header.TdsAmount)
        addTotalRow("Total Amount", totalAmount)
        addTotalRow("Round Off", header.RoundOff)
        addTotalRow("Final Amount", finalAmount)

        ' The item table is added only after the totals rows are appended, so the rowspan cell and
        ' the ladder render as part of one table.
        doc.Add(itemsTbl)

        ' ── Remarks Block ─────────────────────────────────────────────────────
        Dim totalTbl = New PdfPTable(3) With {.WidthPercentage = 100}
        ' Narrow label and colon columns leave 87 parts for free-text remarks, which wrap within
        ' that cell.
        totalTbl.SetWidths(New Single() {10, 3, 87})

        Dim headerR = lambdaCellPhrase("REMARKS", fontLabel, PdfPCell.ALIGN_LEFT) : headerR.PaddingTop = 8 : headerR.PaddingBottom = 2 : totalTbl.AddCell(headerR)
        Dim colonR = lambdaCellPhrase(":", fontValue, PdfPCell.ALIGN_LEFT) : colonR.PaddingTop = 8 : colonR.PaddingBottom = 2 : totalTbl.AddCell(colonR)
        Dim valR = lambdaCellPhrase(header.Remarks, fontValue, PdfPCell.ALIGN_LEFT) : valR.PaddingTop = 8 : valR.PaddingBottom = 2 : totalTbl.AddCell(valR)

        doc.Add(totalTbl)

        ' ── Signature Block ───────────────────────────────────────────────────
        Dim signTbl = New PdfPTable(2) With {.WidthPercentage = 100}
        signTbl.SetWidths(New Single() {50.0F, 50.0F})

        Dim ownerSig = lambdaCellPhrase("SIGNATURE", fontLabel, PdfPCell.ALIGN_LEFT) : ownerSig.PaddingTop = 16 : ownerSig.PaddingBottom = 4 : signTbl.AddCell(ownerSig)
        ' The username line is one right-aligned phrase built from three chunks, so label,
        ' separator and value stay on the same line.
        Dim pU = New Phrase() : pU.Add(New Chunk("USERNAME", fontLabel)) : pU.Add(New Chunk("  :  ", fontLabel)) : pU.Add(New Chunk(header.Username, fontValue))
        Dim cU = New PdfPCell(pU) With {.Border = PdfPCell.NO_BORDER, .HorizontalAlignment = PdfPCell.ALIGN_RIGHT, .PaddingTop = 16, .PaddingBottom = 4}
        signTbl.AddCell(cU)

        doc.Add(signTbl)

        ' ── Divider Dotted Line ──────────────────────────────────────────────
        Try
            ' Draws a dashed 0.5 pt line across the full page width at half the A4 height (421
            ' pt), directly on the current page's canvas. It is independent of the flowing content
            ' and crosses any content that reaches that height. Drawing errors are ignored.
            Dim canvas = writer.DirectContent
            canvas.SaveState() : canvas.SetLineWidth(0.5F) : canvas.SetLineDash(3, 3) : canvas.SetColorStroke(borderColor)
            Dim yP As Single = PageSize.A4.Height / 2.0F : canvas.MoveTo(0, yP) : canvas.LineTo(PageSize.A4.Width, yP) : canvas.Stroke() : canvas.RestoreState()
        Catch ex As Exception : End Try

        ' The document must be closed before the stream so iText can write the PDF trailer into
        ' the still-open stream.
        doc.Close() : fs.Close()
        Catch
            ' On any failure the document is closed if open (ignoring close errors), the stream is
            ' released, and the partial file is deleted. The bare Throw then rethrows the original
            ' exception to the caller.
            Try
                If doc.IsOpen() Then doc.Close()
            Catch
            End Try
            fs.Close()
            File.Delete(outputPath)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for Nothing data and for any exception, including the one GenerateVoucher
    ''' rethrows after deleting its file. The voucher objects come from the Original* properties via
    ''' TryCast, so values of any other type become Nothing and trigger the fallbacks below. A
    ''' Nothing service list simply omits the services box.
    ''' </summary>
    Public Function GeneratePdf(outputPath As String, data As InvoicePrintData) As Boolean Implements IInvoiceTemplate.GeneratePdf
        Try
            If data IsNot Nothing Then
                Dim hdr = TryCast(data.OriginalSalesHeader, VoucherHeaderData)
                Dim prows = TryCast(data.OriginalSalesRows, List(Of VoucherRowData))
                Dim svcs As List(Of VoucherServiceData) = TryCast(data.OriginalReceipts, List(Of VoucherServiceData))
                If hdr Is Nothing Then
                    ' data.Company is read without a null check, so a missing company ends in the
                    ' Catch and a False result. TotalAmount and NetAmount both take GrandTotal, so
                    ' GenerateVoucher uses it directly as the final amount instead of deriving
                    ' one.
                    hdr = New VoucherHeaderData() With {
                        .BranchId = data.Company.CompanyId,
                        .SupplierName = If(data.Customer IsNot Nothing, data.Customer.CustomerName, "SUPPLIER"),
                        .SupplierAddress = If(data.Customer IsNot Nothing, data.Customer.AddressLine1, ""),
                        .SupplierGstin = If(data.Customer IsNot Nothing, data.Customer.Gstin, ""),
                        .BillNo = If(data.Invoice IsNot Nothing, data.Invoice.InvoiceNo, "PUR-001"),
                        .BillDate = If(data.Invoice IsNot Nothing, data.Invoice.InvoiceDate.ToString("dd-MM-yyyy"), Date.Today.ToString("dd-MM-yyyy")),
                        .TranDate = If(data.Invoice IsNot Nothing, data.Invoice.InvoiceDate.ToString("dd-MM-yyyy"), Date.Today.ToString("dd-MM-yyyy")),
                        .TaxableValue = If(data.Totals IsNot Nothing, data.Totals.TaxableAmount, 0D),
                        .CgstAmount = If(data.Totals IsNot Nothing, data.Totals.TotalCgst, 0D),
                        .SgstAmount = If(data.Totals IsNot Nothing, data.Totals.TotalSgst, 0D),
                        .IgstAmount = If(data.Totals IsNot Nothing, data.Totals.TotalIgst, 0D),
                        .RoundOff = If(data.Totals IsNot Nothing, data.Totals.RoundOff, 0D),
                        .TotalAmount = If(data.Totals IsNot Nothing, data.Totals.GrandTotal, 0D),
                        .NetAmount = If(data.Totals IsNot Nothing, data.Totals.GrandTotal, 0D),
                        .BillMode = "CREDIT",
                        .Remarks = "ORIGINAL",
                        .Username = "ADMINISTRATOR"
                    }
                End If
                ' Rows are mapped one-to-one from the generic items. Dchg is not set here, and
                ' missing items give an empty list rather than Nothing, so the row loop always has
                ' something to iterate.
                If prows Is Nothing Then
                    prows = New List(Of VoucherRowData)()
                    If data.Items IsNot Nothing Then
                        For Each itm In data.Items
                            prows.Add(New VoucherRowData() With {
                                .Name = itm.ItemName,
                                .Hsn = itm.HsnCode,
                                .GrsWt = itm.GrossWeight,
                                .NetWt = itm.NetWeight,
                                .Touch = itm.Touch,
                                .PureWt = itm.PureWeight,
                                .Mc = itm.MakingCharge,
                                .StnAmt = itm.StoneAmount,
                                .Rate = itm.Rate,
                                .Amount = itm.TotalAmount
                            })
                        Next
                    End If
                End If
                ' True is returned only after GenerateVoucher has finished and closed the file.
                GenerateVoucher(outputPath, hdr, prows, svcs)
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Print(data As InvoicePrintData) Implements IInvoiceTemplate.Print
        ' The temp name is stamped to the second, so two prints in the same second share one path
        ' and the second overwrites the first.
        Dim tmp = Path.Combine(Path.GetTempPath(), $"PurchaseVoucher_{DateTime.Now:yyyyMMdd_HHmmss}.pdf")
        ' The file is sent to the printer only when generation succeeds. A failed generation ends
        ' silently with nothing printed.
        If GeneratePdf(tmp, data) Then
            PrinterSettingsManager.PrintPdfDocument(tmp)
        End If
    End Sub

End Class

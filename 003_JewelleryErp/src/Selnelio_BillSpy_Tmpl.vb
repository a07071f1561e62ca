' Renders a bill of supply for buying old metal from customers as a PDF with iTextSharp, and sends
' it to the printer. Print picks a temporary path and calls GeneratePdf. GeneratePdf turns the
' generic InvoicePrintData into an OldPurchaseHeaderData and a row list, either by casting the
' originals or by building them from the customer, invoice, totals and items, and then calls
' GenerateInvoice. GenerateInvoice gathers branch details, lets the bill's category replace the
' logo and signature, and writes each table at an absolute y offset measured down from
' document.Top. Item rows go through AppUtils.WriteItemRowsByPage, and everything after them,
' rules included, is drawn on the page that call leaves current.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO

''' <summary>
''' Bill-of-supply template for buying old gold and silver from customers. Every section is written
''' at a fixed absolute position on an A4 page rather than flowed, so each section has a fixed
''' vertical slot; item rows beyond the body slot continue on further pages.
''' </summary>
Public Class Selnelio_BillSpy_Tmpl
    Implements IInvoiceTemplate

    ''' <summary>
    ''' Cleared at the start of each GeneratePdf call and filled with the exception message when
    ''' generation throws; Print appends it to the failure message box, so it stays empty when
    ''' GeneratePdf returned False only because data was Nothing.
    ''' </summary>
    Private lastGenerateError As String = ""

    ''' <summary>
    ''' Works strictly top to bottom: branch fields, image overrides, fonts, then one table per
    ''' section, each written through writer.DirectContent at a fixed y instead of being added to
    ''' the document flow. header and rows must both be non-null, because title, bill number and the
    ''' row loop read them outside any Try block. Exceptions from font loading or file creation are
    ''' not caught here and reach the caller.
    ''' </summary>
    Public Shared Sub GenerateInvoice(outputPath As String, header As OldPurchaseHeaderData, rows As List(Of OldPurchaseRowData))
        ' ── Branch data ──────────────────────────────────────────────────────
        Dim branchName As String = ""
        ' All branch fields start as empty strings, so any column that is missing, DBNull or empty
        ' simply prints as blank text rather than failing.
        Dim branchAddress1 As String = ""
        Dim branchAddress2 As String = ""
        Dim branchAddress3 As String = ""
        Dim branchPhone As String = ""
        Dim branchEmail As String = ""
        Dim branchGst As String = ""
        Dim branchStateCode As String = ""

        Dim branchBank As String = ""
        Dim branchBranch As String = ""
        Dim branchIfsc As String = ""
        Dim branchAccount As String = ""
        Dim branchPrintLogoOnly As Boolean = False
        Dim branchLogoBase64 As String = ""
        Dim branchSignatureBase64 As String = ""

        Try
            ' Uses the header's BranchId only when it is positive and otherwise asks for branch 1;
            ' if the requested branch yields Nothing, branch 1 is tried as a second chance.
            Dim bRow = BranchHelper.GetBranchRow(If(header IsNot Nothing AndAlso header.BranchId > 0, header.BranchId, 1))
            If bRow Is Nothing Then bRow = BranchHelper.GetBranchRow(1)
            If bRow IsNot Nothing Then
                ' Each field is copied only when its column exists and holds a non-empty value. If
                ' an exception is thrown partway through, the fields already copied are kept and
                ' the rest stay empty.
                If bRow.Table.Columns.Contains("BranchName") AndAlso Not IsDBNull(bRow("BranchName")) AndAlso Not String.IsNullOrEmpty(bRow("BranchName").ToString()) Then branchName = bRow("BranchName").ToString()
                If bRow.Table.Columns.Contains("Address1") AndAlso Not IsDBNull(bRow("Address1")) AndAlso Not String.IsNullOrEmpty(bRow("Address1").ToString()) Then branchAddress1 = bRow("Address1").ToString()
                If bRow.Table.Columns.Contains("Address2") AndAlso Not IsDBNull(bRow("Address2")) AndAlso Not String.IsNullOrEmpty(bRow("Address2").ToString()) Then branchAddress2 = bRow("Address2").ToString()
                If bRow.Table.Columns.Contains("Address3") AndAlso Not IsDBNull(bRow("Address3")) AndAlso Not String.IsNullOrEmpty(bRow("Address3").ToString()) Then branchAddress3 = bRow("Address3").ToString()
                If bRow.Table.Columns.Contains("Phone") AndAlso Not IsDBNull(bRow("Phone")) AndAlso Not String.IsNullOrEmpty(bRow("Phone").ToString()) Then branchPhone = bRow("Phone").ToString()
                If bRow.Table.Columns.Contains("Email") AndAlso Not IsDBNull(bRow("Email")) AndAlso Not String.IsNullOrEmpty(bRow("Email").ToString()) Then branchEmail = bRow("Email").ToString()
                If bRow.Table.Columns.Contains("GSTIN") AndAlso Not IsDBNull(bRow("GSTIN")) AndAlso Not String.IsNullOrEmpty(bRow("GSTIN").ToString()) Then branchGst = bRow("GSTIN").ToString()
                If bRow.Table.Columns.Contains("StateCode") AndAlso Not IsDBNull(bRow("StateCode")) AndAlso Not String.IsNullOrEmpty(bRow("StateCode").ToString()) Then branchStateCode = bRow("StateCode").ToString()
                If bRow.Table.Columns.Contains("LogoBase64") AndAlso Not IsDBNull(bRow("LogoBase64")) AndAlso Not String.IsNullOrEmpty(bRow("LogoBase64").ToString()) Then branchLogoBase64 = bRow("LogoBase64").ToString()
                If bRow.Table.Columns.Contains("SignatureBase64") AndAlso Not IsDBNull(bRow("SignatureBase64")) AndAlso Not String.IsNullOrEmpty(bRow("SignatureBase64").ToString()) Then branchSignatureBase64 = bRow("SignatureBase64").ToString()
                If bRow.Table.Columns.Contains("BankName") AndAlso Not IsDBNull(bRow("BankName")) AndAlso Not String.IsNullOrEmpty(bRow("BankName").ToString()) Then branchBank = bRow("BankName").ToString()
                If bRow.Table.Columns.Contains("BankBranch") AndAlso Not IsDBNull(bRow("BankBranch")) AndAlso Not String.IsNullOrEmpty(bRow("BankBranch").ToString()) Then branchBranch = bRow("BankBranch").ToString()
                If bRow.Table.Columns.Contains("IFSC") AndAlso Not IsDBNull(bRow("IFSC")) AndAlso Not String.IsNullOrEmpty(bRow("IFSC").ToString()) Then branchIfsc = bRow("IFSC").ToString()
                If bRow.Table.Columns.Contains("AccountNo") AndAlso Not IsDBNull(bRow("AccountNo")) AndAlso Not String.IsNullOrEmpty(bRow("AccountNo").ToString()) Then branchAccount = bRow("AccountNo").ToString()
                ' PrintLogoOnly switches the header to a larger logo box pinned to the top of the
                ' page and drops the branch-name line from the centred address block.
                If bRow.Table.Columns.Contains("PrintLogoOnly") AndAlso Not IsDBNull(bRow("PrintLogoOnly")) Then branchPrintLogoOnly = Convert.ToBoolean(bRow("PrintLogoOnly"))
            End If
        Catch ex As Exception
            ' ignore, keep defaults empty
        End Try

        ' ── Category Logo/Sign override ──────────────────────────────────────
        Try
            ' BillCategory wins over CategoryName when it is non-empty. The same choice is made
            ' again later to decide whether the declaration is shown.
            Dim selCategory As String = If(Not String.IsNullOrEmpty(header.BillCategory), header.BillCategory, header.CategoryName)
            If Not String.IsNullOrWhiteSpace(selCategory) AndAlso DataCache.CategoriesTable IsNot Nothing Then
                ' Single quotes are doubled so the name is a valid string literal inside the
                ' DataTable.Select filter; for example O'Neil becomes O''Neil. Only the first
                ' matching category row is used.
                Dim escCat As String = selCategory.Trim().Replace("'", "''")
                Dim rows2 = DataCache.CategoriesTable.Select(String.Format("CategoryName = '{0}'", escCat))
                If rows2.Length > 0 Then
                    Dim catRow = rows2(0)
                    ' A category image replaces the branch image only when it is non-blank, so a
                    ' category without its own logo or signature keeps the branch one.
                    If catRow.Table.Columns.Contains("LogoBase64") AndAlso Not IsDBNull(catRow("LogoBase64")) AndAlso Not String.IsNullOrWhiteSpace(catRow("LogoBase64").ToString()) Then
                        branchLogoBase64 = catRow("LogoBase64").ToString()
                    End If
                    If catRow.Table.Columns.Contains("SignatureBase64") AndAlso Not IsDBNull(catRow("SignatureBase64")) AndAlso Not String.IsNullOrWhiteSpace(catRow("SignatureBase64").ToString()) Then
                        branchSignatureBase64 = catRow("SignatureBase64").ToString()
                    End If
                End If
            End If
        Catch ex As Exception
            ' ignore
        End Try

        ' Header/footer images use the same base64 source as branch picture setup.
        Dim templateHeaderImage As Image = Nothing
        Dim templateFooterImage As Image = Nothing
        ' Decoded once here: the header image feeds the logo cell and the footer image feeds the
        ' signature cell further down.
        If Not String.IsNullOrEmpty(branchLogoBase64) Then
            templateHeaderImage = BranchHelper.GetImageFromBase64(branchLogoBase64)
        End If
        If Not String.IsNullOrEmpty(branchSignatureBase64) Then
            templateFooterImage = BranchHelper.GetImageFromBase64(branchSignatureBase64)
        End If

        ' A4 is 595 × 842 pt. Every section is drawn at x = 40 with a locked width of 515, so it
        ' ends at 555, which is the same 40 pt right inset that DrawLine uses for the rules.
        Dim document As New Document(PageSize.A4, 40, 30, 20, 20)

        ' FileMode.Create replaces any file already at outputPath. document.Close must run inside
        ' this block so the PDF is finished before the stream is disposed.
        Using fs As New FileStream(outputPath, FileMode.Create)
            ' ── Font setup ────────────────────────────────────────────────────

            Dim writer As PdfWriter = PdfWriter.GetInstance(document, fs)
            Dim baseFolder = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)

            ' The fonts are loaded from the Windows Fonts folder with Identity-H encoding and
            ' embedding, which lets Unicode text such as the rupee sign render. A missing font
            ' file makes CreateFont throw, and GeneratePdf records that message.
            Dim bf As BaseFont = BaseFont.CreateFont(Path.Combine(baseFolder, "segoeui.ttf"), BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            Dim bfBold As BaseFont = BaseFont.CreateFont(Path.Combine(baseFolder, "segoeuib.ttf"), BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            Dim rupeeFont As BaseFont = BaseFont.CreateFont(Path.Combine(baseFolder, "segoeuii.ttf"), BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            Dim gstBold As BaseFont = BaseFont.CreateFont(Path.Combine(baseFolder, "seguisb.ttf"), BaseFont.IDENTITY_H, BaseFont.EMBEDDED)

            ' The declaration text and its empty spacer cell are set in the same face as
            ' rupeeFont.
            Dim checkboxFont As BaseFont = rupeeFont

            ' Added to every fixed offset below document.Top, so changing it moves all sections
            ' and all rules up or down together without changing the gaps between them.
            Dim deltaT As Single = 10
            ' ── Open document ─────────────────────────────────────────────────

            document.Open()
            ' ─── HEADER SECTION ───
            Dim imageTable As New PdfPTable(1)
            ' Single-column, locked-width table whose only job is to centre the logo across the
            ' 515 pt content width.
            imageTable.SetWidths(New Single() {515})
            imageTable.HorizontalAlignment = Element.ALIGN_CENTER
            imageTable.TotalWidth = 515
            imageTable.SpacingBefore = 0
            imageTable.SpacingAfter = 0
            imageTable.LockedWidth = True

            Dim logoTableTop As Single
            Dim topPos As Single

            Dim directoryPath As String = System.AppDomain.CurrentDomain.BaseDirectory
            Dim imagePath As String = Path.Combine(directoryPath, "Tortatix.png")

            ' The names are swapped relative to use: ScaleToFit takes the width limit first, so
            ' 242.88 (309.12 in logo-only mode) caps the width and 82.8 (104.88) caps the height.
            ' For example, a 600 × 200 image scales by min(242.88/600, 82.8/200) = 0.4048 to
            ' 242.88 × 80.96.
            Dim baseHeaderHeight As Single = If(branchPrintLogoOnly, 309.12F, 242.88F)
            Dim baseHeaderWidth As Single = If(branchPrintLogoOnly, 104.88F, 82.8F)

            ' Starts at the height cap, so when no image loads the blank logo cell still reserves
            ' 82.8 pt (104.88 in logo-only mode).
            Dim actualHeaderHeight As Single = baseHeaderWidth

            Dim logoCell As PdfPCell
            ' Logo source order: category or branch base64 image, then Tortatix.png beside the
            ' executable, then an empty cell. Any failure while scaling falls through to the empty
            ' cell.
            If templateHeaderImage IsNot Nothing Then
                Try
                    templateHeaderImage.ScaleToFit(baseHeaderHeight, baseHeaderWidth)
                    templateHeaderImage.Alignment = Element.ALIGN_CENTER
                    actualHeaderHeight = templateHeaderImage.ScaledHeight
                    logoCell = New PdfPCell(templateHeaderImage)
                Catch
                    logoCell = New PdfPCell(New Phrase("", New Font(gstBold, 9)))
                End Try
            ElseIf File.Exists(imagePath) Then
                Dim logoImage As iTextSharp.text.Image
                Try
                    logoImage = iTextSharp.text.Image.GetInstance(imagePath)
                    logoImage.ScaleToFit(baseHeaderHeight, baseHeaderWidth)
                    logoImage.Alignment = Element.ALIGN_CENTER
                    actualHeaderHeight = logoImage.ScaledHeight
                    logoCell = New PdfPCell(logoImage)
                Catch
                    logoCell = New PdfPCell(New Phrase("", New Font(gstBold, 9)))
                End Try
            Else
                logoCell = New PdfPCell(New Phrase("", New Font(gstBold, 9)))
            End If

            logoCell.BorderColor = BaseColor.WHITE
            logoCell.VerticalAlignment = Element.ALIGN_BOTTOM
            logoCell.HorizontalAlignment = Element.ALIGN_CENTER
            ' Fixing the cell to the scaled image height is what makes the bottom of the logo meet
            ' topPos, as traced in the example below.
            logoCell.FixedHeight = actualHeaderHeight
            logoCell.PaddingBottom = 0
            logoCell.PaddingTop = 0

            imageTable.AddCell(logoCell)
            topPos = document.Top - 85 + deltaT
            ' Worked example: A4 is 842 pt tall and the top margin is 20, so document.Top is 822
            ' and topPos is 822 - 85 + 10 = 747. A logo scaled to 82.8 pt high gives logoTableTop =
            ' 829.8. Because the cell's FixedHeight equals that height, the logo's bottom lands on
            ' 747, which is the top of the title row. In logo-only mode the table top is pinned at
            ' 832 instead.
            logoTableTop = If(branchPrintLogoOnly, document.Top + deltaT, topPos + actualHeaderHeight)
            ' WriteSelectedRows takes the table's top edge as y. Rows 0 to -1 means every row of
            ' the table.
            imageTable.WriteSelectedRows(0, -1, 40, logoTableTop, writer.DirectContent)

            ' ─── PARTY SIGN SECTION ───
            Dim Party_Sign_Table As PdfPTable = New PdfPTable(3)
            ' Relative widths 125:300:125 are spread over 515 pt, giving about 117 / 281 / 117.
            ' The side cells are empty or hold the title, which keeps the address block centred.
            Party_Sign_Table.SetWidths(New Single() {125, 300, 125})
            Party_Sign_Table.HorizontalAlignment = Element.ALIGN_LEFT
            Party_Sign_Table.TotalWidth = 515
            Party_Sign_Table.SpacingBefore = 0
            Party_Sign_Table.SpacingAfter = 0
            Party_Sign_Table.LockedWidth = True

            ' Falls back to the fixed title when the header supplies none.
            Dim invoiceTitle As String = If(Not String.IsNullOrEmpty(header.DocumentTitle), header.DocumentTitle, "Bill of Supply")

            Dim Party_Sign_Cell As PdfPCell = New PdfPCell()

            Party_Sign_Cell = PhraseCell(New Phrase(invoiceTitle, New Font(bf, 14)), Element.ALIGN_LEFT)
            ' A 70 pt bottom-aligned band places the title on the lower edge of the header strip,
            ' level with the end of the address lines.
            Party_Sign_Cell.FixedHeight = 70
            Party_Sign_Cell.PaddingBottom = 0
            Party_Sign_Cell.VerticalAlignment = Element.ALIGN_BOTTOM
            Party_Sign_Cell.BorderColor = BaseColor.WHITE
            Party_Sign_Table.AddCell(Party_Sign_Cell)

            Dim addressTable As PdfPTable = New PdfPTable(1)
            addressTable.HorizontalAlignment = Element.ALIGN_CENTER
            addressTable.TotalWidth = 300
            addressTable.LockedWidth = True

            ' Each address line is a fixed 14 pt row with no top padding, so five lines plus the
            ' gap row form a block of predictable height.
            Dim addCenteredLine As Action(Of String, Single) =
                            Sub(text As String, size As Single)
                                Dim cell = PhraseCell(New Phrase(text, New Font(gstBold, size)), Element.ALIGN_CENTER)
                                cell.FixedHeight = 14
                                cell.BorderColor = BaseColor.WHITE
                                cell.PaddingTop = 0
                                addressTable.AddCell(cell)
                            End Sub

            If Not branchPrintLogoOnly Then
                addCenteredLine(branchName, 9)
            End If
            ' The branch-address lines are composed with fixed separators and a fixed state label,
            ' so empty branch fields still leave their punctuation on the line.
            addCenteredLine($"{branchAddress1}, {branchAddress2}", 9)
            addCenteredLine($"{branchAddress3}, STATE : KERALA, STATE CODE " & branchStateCode, 9)
            addCenteredLine($"Contact: {branchPhone}, E-mail: {branchEmail}", 9)
            addCenteredLine($"GSTIN : {branchGst}", 9)

            ' The empty 10 pt phrase adds a small spacer below the GSTIN line. Its height comes
            ' from the font, not from a fixed height.
            Dim gapCell As PdfPCell = PhraseCell(New Phrase("", New Font(gstBold, 10)), Element.ALIGN_CENTER)
            gapCell.BorderColor = BaseColor.WHITE
            addressTable.AddCell(gapCell)

            Dim addressCell = New PdfPCell(addressTable)
            addressCell.BorderColor = BaseColor.WHITE
            addressCell.PaddingTop = 0
            Party_Sign_Table.AddCell(addressCell)

            Dim Party_Sign_Cell3 As PdfPCell = New PdfPCell()
            Party_Sign_Cell3 = PhraseCell(New Phrase("", New Font(gstBold, 10)), Element.ALIGN_RIGHT)
            Party_Sign_Cell3.FixedHeight = 70
            Party_Sign_Cell3.PaddingBottom = 0
            Party_Sign_Cell3.VerticalAlignment = Element.ALIGN_BOTTOM
            Party_Sign_Cell3.BorderColor = BaseColor.WHITE
            Party_Sign_Table.AddCell(Party_Sign_Cell3)

            ' Written at topPos, which is 747 on A4, the same y the logo's bottom edge was aligned
            ' to.
            Party_Sign_Table.WriteSelectedRows(0, -1, 40, topPos, writer.DirectContent)

            ' ─── INVOICE DETAILS SECTION ───
            Dim InvoiceDetailTable As PdfPTable = New PdfPTable(2)
            InvoiceDetailTable.SetWidths(New Single() {200, 315})
            InvoiceDetailTable.HorizontalAlignment = Element.ALIGN_LEFT
            InvoiceDetailTable.TotalWidth = 515
            InvoiceDetailTable.LockedWidth = True
            InvoiceDetailTable.SpacingBefore = 20

            Dim InvoiceDetail As PdfPCell = New PdfPCell()

            ' Left column carries Bill No and Date. The right cells and the whole third row are
            ' blank placeholders that hold the 15 pt row height.
            InvoiceDetail = PhraseCell(New Phrase("Bill No  :  " & header.BillNo, New Font(bf, 10)), Element.ALIGN_LEFT)
            InvoiceDetailTable.AddCell(InvoiceDetail)
            InvoiceDetail = PhraseCell(New Phrase("", New Font(bf, 9)), Element.ALIGN_RIGHT)
            InvoiceDetail.MinimumHeight = 15
            InvoiceDetailTable.AddCell(InvoiceDetail)

            InvoiceDetail = PhraseCell(New Phrase("Date  :  " & header.BillDate, New Font(bf, 10)), Element.ALIGN_LEFT)
            InvoiceDetailTable.AddCell(InvoiceDetail)
            InvoiceDetail = PhraseCell(New Phrase("", New Font(bf, 9)), Element.ALIGN_RIGHT)
            InvoiceDetail.MinimumHeight = 15
            InvoiceDetailTable.AddCell(InvoiceDetail)

            InvoiceDetail = PhraseCell(New Phrase("", New Font(bf, 8)), Element.ALIGN_LEFT)
            InvoiceDetailTable.AddCell(InvoiceDetail)
            InvoiceDetail = PhraseCell(New Phrase("", New Font(bf, 8)), Element.ALIGN_RIGHT)
            InvoiceDetail.MinimumHeight = 15
            InvoiceDetailTable.AddCell(InvoiceDetail)

            ' On A4 this is 822 - 165 + 10 = 667.
            Dim posInvoiceDetail As Single = document.Top - 165 + deltaT
            InvoiceDetailTable.WriteSelectedRows(0, -1, 40, posInvoiceDetail, writer.DirectContent)

            ' Section: Details of Seller / Customer

            Dim sectiontopPosinvo As Single = 217
            ' 822 - 217 + 10 = 615, the same y as the black rule drawn at the end, so the heading
            ' row sits directly on that rule.
            Dim topPos_Details_Of_Seller As Single = document.Top - sectiontopPosinvo + deltaT
            Dim Details_Of_Seller As PdfPTable = New PdfPTable(2)
            Details_Of_Seller.HorizontalAlignment = Element.ALIGN_LEFT
            Details_Of_Seller.TotalWidth = 515
            Details_Of_Seller.LockedWidth = True

            Dim detailOfSellerCell As PdfPCell = New PdfPCell()

            detailOfSellerCell = PhraseCell(New Phrase("Details of Seller / Customer", New Font(gstBold, 9)), Element.ALIGN_LEFT)
            Details_Of_Seller.AddCell(detailOfSellerCell)
            detailOfSellerCell = PhraseCell(New Phrase("Purchased By (Consignee)", New Font(gstBold, 9)), Element.ALIGN_LEFT)
            Details_Of_Seller.AddCell(detailOfSellerCell)
            detailOfSellerCell.MinimumHeight = 15

            ' Customer lines
            Dim addrprefix As String = "    "
            Dim customerLines As New System.Collections.Generic.List(Of String)()
            ' Blank customer fields are skipped instead of printed as empty lines, and the name is
            ' upper-cased. Post and Pin share one line: Post "X" with Pin "123456" gives "X -
            ' 123456", while Pin alone gives just "123456".
            If Not String.IsNullOrWhiteSpace(header.CustomerName) Then customerLines.Add(header.CustomerName.ToUpper())
            If Not String.IsNullOrWhiteSpace(header.Address1) Then customerLines.Add(header.Address1)
            If Not String.IsNullOrWhiteSpace(header.Address2) Then customerLines.Add(header.Address2)
            Dim postPinLine As String = ""
            If Not String.IsNullOrWhiteSpace(header.Post) Then postPinLine = header.Post.Trim()
            If Not String.IsNullOrWhiteSpace(header.Pin) Then postPinLine &= If(postPinLine = "", "", " - ") & header.Pin.Trim()
            If Not String.IsNullOrWhiteSpace(postPinLine) Then customerLines.Add(postPinLine)
            If Not String.IsNullOrWhiteSpace(header.District) Then customerLines.Add(header.District.Trim())
            If Not String.IsNullOrWhiteSpace(header.Mobile) Then customerLines.Add("Mobile : " & header.Mobile)
            ' The state code printed here is the fixed text 32, whatever state is given.
            If Not String.IsNullOrWhiteSpace(header.State) Then customerLines.Add($"STATE : {header.State.ToUpper()}  STATE CODE : 32")
            ' Padding to six guarantees the indexed loop below can read entries 0 to 5. The list
            ' can hold up to seven lines, and only the first six are printed, so with every field
            ' filled the state line is not shown.
            While customerLines.Count < 6
                customerLines.Add("")
            End While

            Dim detailofSeller As New System.Collections.Generic.List(Of String)()
            If Not String.IsNullOrWhiteSpace(branchName) Then detailofSeller.Add(branchName)
            If Not String.IsNullOrWhiteSpace(branchAddress1) Then detailofSeller.Add(branchAddress1)
            If Not String.IsNullOrWhiteSpace(branchAddress2) Then detailofSeller.Add(branchAddress2)
            If Not String.IsNullOrWhiteSpace(branchAddress3) Then detailofSeller.Add(branchAddress3)
            If Not String.IsNullOrWhiteSpace(branchPhone) Then detailofSeller.Add("Contact : " & branchPhone)
            If Not String.IsNullOrWhiteSpace(branchGst) Then detailofSeller.Add("GSTIN : " & branchGst)
            ' The seller list has at most six candidates, so padding always brings it to exactly
            ' six.
            While detailofSeller.Count < 6
                detailofSeller.Add("")
            End While

            Dim DetailOfSeller1stCol As PdfPTable = New PdfPTable(2)
            DetailOfSeller1stCol.HorizontalAlignment = Element.ALIGN_LEFT
            DetailOfSeller1stCol.TotalWidth = 515
            DetailOfSeller1stCol.LockedWidth = True

            ' Each pass adds the customer line in the left column and then the branch line in the
            ' right column, giving six rows of 13 pt (78 pt). Empty entries skip the indent prefix
            ' so the cell stays truly blank.
            For detailCount As Integer = 0 To 5
                detailOfSellerCell = New PdfPCell()
                detailOfSellerCell = PhraseCell(New Phrase(If(customerLines(detailCount) = "", "", addrprefix & customerLines(detailCount)), New Font(bf, 8)), Element.ALIGN_LEFT)
                detailOfSellerCell.BorderWidth = 0.5F
                detailOfSellerCell.FixedHeight = 13
                DetailOfSeller1stCol.AddCell(detailOfSellerCell)
                detailOfSellerCell = PhraseCell(New Phrase(If(detailofSeller(detailCount) = "", "", addrprefix & detailofSeller(detailCount)), New Font(bf, 8)), Element.ALIGN_LEFT)
                detailOfSellerCell.BorderWidth = 0.5F
                detailOfSellerCell.FixedHeight = 13
                DetailOfSeller1stCol.AddCell(detailOfSellerCell)
            Next

            Details_Of_Seller.WriteSelectedRows(0, -1, 40, topPos_Details_Of_Seller, writer.DirectContent)
            ' The 15 pt offset leaves room for the heading row written just above, so the grid
            ' starts at 600 on A4.
            DetailOfSeller1stCol.WriteSelectedRows(0, -1, 40, topPos_Details_Of_Seller - 15, writer.DirectContent)

            ' Table for item details
            Dim Detail_table As PdfPTable = New PdfPTable(8)
            Dim rowHeightItemDetails As Single = 22
            Detail_table.TotalWidth = 515
            Detail_table.LockedWidth = True
            Detail_table.HorizontalAlignment = Element.ALIGN_LEFT

            Dim addDetailHeaderCell As Action(Of String, Integer) =
                Sub(text As String, align As Integer)
                    Dim cell = PhraseCell(New Phrase(text, New Font(bf, 8)), align)
                    cell.BorderColor = BaseColor.WHITE
                    cell.FixedHeight = rowHeightItemDetails
                    Detail_table.AddCell(cell)
                End Sub

            ' The relative widths sum to 133, so the Sl column gets 515 × 4 / 133 ≈ 15.5 pt.
            ' dettTable must use the same widths for the body columns to line up under these
            ' headings.
            Detail_table.SetWidths(New Single() {4, 40, 12, 15, 15, 14, 15, 18})
            addDetailHeaderCell("Sl", Element.ALIGN_LEFT)
            addDetailHeaderCell("Item Description", Element.ALIGN_LEFT)
            addDetailHeaderCell("HSN" & vbLf & "Code", Element.ALIGN_CENTER)
            addDetailHeaderCell("Grs.wt" & vbLf & "(grams)", Element.ALIGN_RIGHT)
            addDetailHeaderCell("Net.wt" & vbLf & "(grams)", Element.ALIGN_RIGHT)
            addDetailHeaderCell("Rate" & vbLf & "Per Gram", Element.ALIGN_RIGHT)
            addDetailHeaderCell("Stone" & vbLf & "Charge", Element.ALIGN_RIGHT)
            addDetailHeaderCell("Amount" & vbLf & "(INR)", Element.ALIGN_RIGHT)
            ' 822 - 320 + 10 = 512. Header cells are 22 pt high, so the heading row ends at 490,
            ' just above the body top at 487.
            Dim posDetail_table As Single = document.Top - 320 + deltaT
            Detail_table.WriteSelectedRows(0, -1, 40, posDetail_table, writer.DirectContent)

            ' ─── DYNAMIC ITEM DETAIL BODY STARTS ───
            Dim dettTable As PdfPTable = New PdfPTable(8)
            dettTable.SetWidths(New Single() {4, 40, 12, 15, 15, 14, 15, 18})
            dettTable.HorizontalAlignment = Element.ALIGN_LEFT
            dettTable.TotalWidth = 515
            dettTable.SpacingBefore = 5
            dettTable.SpacingAfter = 0
            dettTable.LockedWidth = True

            ' ─── DYNAMIC ROWS ───
            rowHeightItemDetails = 17

            Dim totalGrwt As Decimal = 0
            Dim totalNtwt As Decimal = 0
            Dim totalSchg As Decimal = 0
            Dim totalAmount As Decimal = 0

            Dim slNo As Integer = 1
            ' Totals are summed from the row values as they are listed. The summary box further
            ' down prints header.TotalAmount, RoundOff and NetAmount instead, so those figures
            ' come from the header, not from these sums.
            For Each row In rows
                totalGrwt += row.Grwt
                totalNtwt += row.Ntwt
                totalSchg += row.Schg
                totalAmount += row.Amount

                Dim addBindCell As Action(Of String, Integer) =
                    Sub(valText As String, align As Integer)
                        Dim cell = PhraseCell(New Phrase(valText, New Font(bf, 8)), align)
                        cell.BorderColor = BaseColor.WHITE
                        cell.FixedHeight = rowHeightItemDetails
                        dettTable.AddCell(cell)
                    End Sub

                addBindCell(slNo.ToString(), Element.ALIGN_LEFT)
                addBindCell(row.ItemName, Element.ALIGN_LEFT)
                ' Every row carries the same fixed HSN text.
                addBindCell("7113", Element.ALIGN_CENTER)
                ' Weights use F3 (three decimals, no group separators) while money uses N2 (two
                ' decimals with the current culture's group separators); 1234.5 prints as 1234.500
                ' and, under an en-IN or en-US culture, 1,234.50.
                addBindCell(row.Grwt.ToString("F3"), Element.ALIGN_RIGHT)
                addBindCell(row.Ntwt.ToString("F3"), Element.ALIGN_RIGHT)
                addBindCell(row.Rate.ToString("N2"), Element.ALIGN_RIGHT)
                addBindCell(row.Schg.ToString("N2"), Element.ALIGN_RIGHT)
                addBindCell(row.Amount.ToString("N2"), Element.ALIGN_RIGHT)
                slNo += 1
            Next

            ' Inject empty rows so the grid visually stretches to 10 rows
            Dim maxTableRows As Integer = 10
            ' With 3 rows, 7 filler rows are added; with 14 rows the difference is negative and is
            ' clamped to 0. Each filler row is one cell spanning all 8 columns.
            Dim emptyRowsNeeded As Integer = maxTableRows - rows.Count
            If emptyRowsNeeded < 0 Then emptyRowsNeeded = 0

            For i As Integer = 1 To emptyRowsNeeded
                Dim dummyCell As PdfPCell = PhraseCell(New Phrase(" ", New Font(bf, 8)), Element.ALIGN_LEFT)
                dummyCell.BorderColor = BaseColor.WHITE
                dummyCell.FixedHeight = rowHeightItemDetails
                dummyCell.Colspan = 8
                dettTable.AddCell(dummyCell)
            Next

            ' 822 - 345 + 10 = 487, the gray rule under the column headings.
            Dim posdetaiTab As Single = document.Top - 345 + deltaT
            ' The body slot above the totals row holds 12 rows of 17 pt. Further rows are carried
            ' on a new page under the column headings, and the sections below are drawn once,
            ' after the last rows.
            AppUtils.WriteItemRowsByPage(document, writer, Detail_table, posDetail_table, dettTable, posdetaiTab, 12)

            ' ─── TOTAL ROW ───
            Dim TOTAL_table As PdfPTable = New PdfPTable(7)
            TOTAL_table.TotalWidth = 515
            TOTAL_table.LockedWidth = True
            TOTAL_table.HorizontalAlignment = Element.ALIGN_LEFT

            ' 44 = 4 + 40, merging the Sl and description columns into the TOTAL label, so the
            ' remaining six widths line up with the HSN to Amount columns above.
            TOTAL_table.SetWidths(New Single() {44, 12, 15, 15, 14, 15, 18})

            Dim addTotalCell As Action(Of String, Integer) =
                Sub(valText As String, align As Integer)
                    Dim cell = PhraseCell(New Phrase(valText, New Font(gstBold, 8)), align)
                    cell.BorderColor = BaseColor.WHITE
                    cell.FixedHeight = rowHeightItemDetails
                    TOTAL_table.AddCell(cell)
                End Sub

            addTotalCell("TOTAL", Element.ALIGN_LEFT)
            addTotalCell("", Element.ALIGN_LEFT)
            addTotalCell(totalGrwt.ToString("F3"), Element.ALIGN_RIGHT)
            addTotalCell(totalNtwt.ToString("F3"), Element.ALIGN_RIGHT)
            addTotalCell("", Element.ALIGN_RIGHT)
            addTotalCell(totalSchg.ToString("N2"), Element.ALIGN_RIGHT)
            addTotalCell(totalAmount.ToString("N2"), Element.ALIGN_RIGHT)

            ' 822 - 551 + 10 = 281. The body slot from 487 holds 12 × 17 = 204 pt, ending at 283,
            ' just above this row.
            Dim posTotal_Summary_table As Single = document.Top - 551 + deltaT
            TOTAL_table.WriteSelectedRows(0, -1, 40, posTotal_Summary_table, writer.DirectContent)

            ' ─── PAYMENT MODE BOX ───
            Dim selCategory As String = If(Not String.IsNullOrEmpty(header.BillCategory), header.BillCategory, header.CategoryName)
            Dim isShowDeclaration As Boolean = False
            If Not String.IsNullOrWhiteSpace(selCategory) Then
                ' The declaration is shown when the category mentions OLD or PURCHASE. Otherwise
                ' it is shown when any item name contains OLD, GOLD or SILVER, and failing that
                ' whenever there is at least one row. So it is hidden only when the category does
                ' not match and the row list is empty or Nothing.
                isShowDeclaration = selCategory.ToUpper().Contains("OLD") OrElse selCategory.ToUpper().Contains("PURCHASE")
            End If
            If Not isShowDeclaration AndAlso rows IsNot Nothing Then
                For Each r In rows
                    If r.ItemName IsNot Nothing Then
                        If r.ItemName.ToUpper().Contains("OLD") OrElse r.ItemName.ToUpper().Contains("GOLD") OrElse r.ItemName.ToUpper().Contains("SILVER") Then
                            isShowDeclaration = True : Exit For
                        End If
                    End If
                Next
                If Not isShowDeclaration AndAlso rows.Count > 0 Then isShowDeclaration = True
            End If

            Dim PaymentMode_table As PdfPTable = New PdfPTable(3)
            PaymentMode_table.SetWidths(New Single() {310, 95, 110})
            PaymentMode_table.HorizontalAlignment = Element.ALIGN_LEFT
            PaymentMode_table.TotalWidth = 515
            PaymentMode_table.SpacingBefore = 10
            PaymentMode_table.SpacingAfter = 0
            PaymentMode_table.LockedWidth = True

            ' --- Inner Bank Details Nested Table ---
            Dim bankTable As PdfPTable = New PdfPTable(2)
            ' Keep the bank table width proportional to available payment block width.
            bankTable.WidthPercentage = 100
            Dim hasBank As Boolean = (Not String.IsNullOrWhiteSpace(branchAccount)) OrElse (Not String.IsNullOrWhiteSpace(branchIfsc)) OrElse (Not String.IsNullOrWhiteSpace(branchBank))

            ' Measures the widest bank line at the font and size it will be drawn with, so the
            ' bank column can be sized to its text.
            Dim bankOuterWidth As Single = 0F
            If hasBank Then
                If Not String.IsNullOrWhiteSpace(branchBank) Then
                    bankOuterWidth = Math.Max(bankOuterWidth, gstBold.GetWidthPoint(branchBank.ToUpper(), 7.5F))
                End If
                If Not String.IsNullOrWhiteSpace(branchBranch) Then
                    bankOuterWidth = Math.Max(bankOuterWidth, bf.GetWidthPoint(branchBranch.ToUpper(), 7.0F))
                End If
                If Not String.IsNullOrWhiteSpace(branchAccount) Then
                    bankOuterWidth = Math.Max(bankOuterWidth, bf.GetWidthPoint("A/c: " & branchAccount, 7.5F))
                End If
                If Not String.IsNullOrWhiteSpace(branchIfsc) Then
                    bankOuterWidth = Math.Max(bankOuterWidth, bf.GetWidthPoint("IFSC: " & branchIfsc.ToUpper(), 7.5F))
                End If
            End If

            ' The column is the widest text plus 14 pt, clamped to 120–230, with 230 used when
            ' there are no bank details. For example, a widest line of 150 pt gives 164 : 136.
            ' Because the pair always sums to 300 it works as a ratio.
            Dim bankColumnWidth As Single = If(hasBank, Math.Max(120.0F, Math.Min(230.0F, bankOuterWidth + 14.0F)), 230.0F)
            Dim paymentNameColWidth As Single = 300.0F - bankColumnWidth
            bankTable.SetWidths(New Single() {bankColumnWidth, paymentNameColWidth})

            ' A blank BillMode prints as CASH; any other value is upper-cased.
            Dim PaytMode As String = If(String.IsNullOrWhiteSpace(header.BillMode), "CASH", header.BillMode.ToUpper())

            Dim paymentModeHeaderCell = PhraseCell(New Phrase("Payment Mode : " & PaytMode, New Font(bf, 8.5F)), Element.ALIGN_LEFT)
            paymentModeHeaderCell.Colspan = 2
            paymentModeHeaderCell.PaddingBottom = 4
            bankTable.AddCell(paymentModeHeaderCell)

            Dim bankBorderCell As PdfPCell = New PdfPCell()
            ' The light gray box is drawn only when some bank detail exists, so a branch without
            ' bank data shows no empty frame.
            bankBorderCell.Border = If(hasBank, Rectangle.BOX, Rectangle.NO_BORDER)
            bankBorderCell.BorderWidth = 0.5F
            bankBorderCell.BorderColor = BaseColor.LightGray
            bankBorderCell.PaddingTop = 3
            bankBorderCell.PaddingBottom = 4
            bankBorderCell.PaddingLeft = 4
            bankBorderCell.PaddingRight = 4

            If hasBank Then
                If Not String.IsNullOrWhiteSpace(branchBank) Then
                    Dim bankNameP As New Paragraph(branchBank.ToUpper(), New Font(gstBold, 7.5F)) With {.Leading = 9}
                    bankBorderCell.AddElement(bankNameP)
                End If
                If Not String.IsNullOrWhiteSpace(branchBranch) Then
                    Dim bankBranchP As New Paragraph(branchBranch.ToUpper(), New Font(bf, 7F)) With {.Leading = 8.5F}
                    bankBorderCell.AddElement(bankBranchP)
                End If
                If Not String.IsNullOrWhiteSpace(branchAccount) Then
                    Dim bankAcc As New Paragraph("A/c: " & branchAccount, New Font(bf, 7.5F)) With {.Leading = 9}
                    bankBorderCell.AddElement(bankAcc)
                End If
                If Not String.IsNullOrWhiteSpace(branchIfsc) Then
                    Dim bankIfsc As New Paragraph("IFSC: " & branchIfsc.ToUpper(), New Font(bf, 7.5F)) With {.Leading = 9}
                    bankBorderCell.AddElement(bankIfsc)
                End If
                bankTable.AddCell(bankBorderCell)
            Else
                ' A borderless placeholder keeps the first column filled, and paymentEmptyCell
                ' fills the second. Without both, the row would be incomplete and iTextSharp would
                ' not render it.
                Dim emptyCell As New PdfPCell() With {.Border = Rectangle.NO_BORDER}
                bankTable.AddCell(emptyCell)
            End If

            Dim paymentEmptyCell As New PdfPCell() With {.Border = Rectangle.NO_BORDER}
            bankTable.AddCell(paymentEmptyCell)

            Dim bankCell As PdfPCell = New PdfPCell()
            bankCell.Border = Rectangle.NO_BORDER
            ' Spans the eight rows built on the right: Total Value, Round off, Final Amount and
            ' five empty rows. Changing how many summary rows follow requires changing this span
            ' to match.
            bankCell.Rowspan = 8
            bankCell.PaddingRight = 10
            bankCell.VerticalAlignment = Element.ALIGN_TOP
            bankCell.AddElement(bankTable)
            PaymentMode_table.AddCell(bankCell)

            ' --- Totals Section ---
            Dim summaryRowHeight As Single = 14
            Dim amtwrdCell As PdfPCell = PhraseCell(New Phrase("Total Value", New Font(gstBold, 9)), Element.ALIGN_RIGHT)
            amtwrdCell.MinimumHeight = summaryRowHeight
            PaymentMode_table.AddCell(amtwrdCell)
            amtwrdCell = PhraseCell(New Phrase(header.TotalAmount.ToString("N2"), New Font(gstBold, 9)), Element.ALIGN_RIGHT)
            amtwrdCell.MinimumHeight = summaryRowHeight
            PaymentMode_table.AddCell(amtwrdCell)

            amtwrdCell = PhraseCell(New Phrase("Round off", New Font(gstBold, 9)), Element.ALIGN_RIGHT)
            amtwrdCell.MinimumHeight = summaryRowHeight
            PaymentMode_table.AddCell(amtwrdCell)
            amtwrdCell = PhraseCell(New Phrase(header.RoundOff.ToString("N2"), New Font(gstBold, 9)), Element.ALIGN_RIGHT)
            amtwrdCell.MinimumHeight = summaryRowHeight
            PaymentMode_table.AddCell(amtwrdCell)

            amtwrdCell = PhraseCell(New Phrase("Final Amount", New Font(gstBold, 10)), Element.ALIGN_RIGHT)
            amtwrdCell.MinimumHeight = 16
            amtwrdCell.VerticalAlignment = Element.ALIGN_MIDDLE
            PaymentMode_table.AddCell(amtwrdCell)
            ' U+20B9 is the rupee sign. NoWrap keeps the sign and the amount on one line in the
            ' 110 pt column.
            Dim rupee_symbol As String = ChrW(&H20B9) & " "
            amtwrdCell = PhraseCell(New Phrase(rupee_symbol & header.NetAmount.ToString("N2"), New Font(gstBold, 10)), Element.ALIGN_RIGHT)
            amtwrdCell.MinimumHeight = 16
            amtwrdCell.NoWrap = True
            amtwrdCell.VerticalAlignment = Element.ALIGN_MIDDLE
            PaymentMode_table.AddCell(amtwrdCell)

            ' Add Empty Rows to match layout
            For c As Integer = 1 To 5
                amtwrdCell = PhraseCell(New Phrase("", New Font(gstBold, 9)), Element.ALIGN_RIGHT)
                amtwrdCell.MinimumHeight = summaryRowHeight
                PaymentMode_table.AddCell(amtwrdCell)
                amtwrdCell = PhraseCell(New Phrase("", New Font(gstBold, 9)), Element.ALIGN_RIGHT)
                amtwrdCell.MinimumHeight = summaryRowHeight
                PaymentMode_table.AddCell(amtwrdCell)
            Next

            ' 822 - 572 + 10 = 260, the gray rule under the total row at 281.
            Dim tapos As Single = document.Top - 572 + deltaT
            PaymentMode_table.WriteSelectedRows(0, -1, 40, tapos, writer.DirectContent)

            ' ─── DECLARATION / SIGNATURE TABLE ───
            Dim Declaration_table As PdfPTable = New PdfPTable(2)
            Declaration_table.SetWidths(New Single() {380, 135})
            Declaration_table.HorizontalAlignment = Element.ALIGN_LEFT
            Declaration_table.TotalWidth = 515
            Declaration_table.LockedWidth = True
            Declaration_table.SpacingBefore = 2
            Declaration_table.SpacingAfter = 3

            ' Collects distinct item names, compared ignoring case and keeping the first spelling
            ' seen, to name the goods in the declaration.
            Dim descriptions As New List(Of String)()
            If rows IsNot Nothing Then
                For Each row In rows
                    If Not String.IsNullOrWhiteSpace(row.ItemName) Then
                        Dim cur = row.ItemName.Trim()
                        If Not descriptions.Any(Function(x) String.Equals(x, cur, StringComparison.OrdinalIgnoreCase)) Then
                            descriptions.Add(cur)
                        End If
                    End If
                Next
            End If
            Dim ItemNames As String
            If descriptions.Count > 0 Then
                Dim joinedDesc = String.Join(" / ", descriptions)
                ' Names that already contain "ornament" or "item" get no suffix. "Old Chain /
                ' Ring" becomes "the Old Chain / Ring ornaments", and no names at all give the
                ' fixed old gold/silver wording.
                If joinedDesc.IndexOf("ornament", StringComparison.OrdinalIgnoreCase) >= 0 OrElse joinedDesc.IndexOf("item", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ItemNames = "the " & joinedDesc
                Else
                    ItemNames = "the " & joinedDesc & " ornaments"
                End If
            Else
                ItemNames = "the old gold/silver ornaments"
            End If

            ' 1st row: declaration on the left, branch name on the right
            Dim declareCell As PdfPCell = PhraseCell(New Phrase(If(isShowDeclaration, $"Declaration: I/We hereby declare that {ItemNames} sold by me/us are my/our bonafide personal property and free from any encumbrances.", ""), New Font(checkboxFont, 8)), Element.ALIGN_LEFT)
            declareCell.FixedHeight = 22
            Declaration_table.AddCell(declareCell)
            Dim ForCell As PdfPCell = PhraseCell(New Phrase($"For {branchName.ToUpper()}", New Font(gstBold, 9)), Element.ALIGN_RIGHT)
            ForCell.FixedHeight = 22
            Declaration_table.AddCell(ForCell)

            ' 2nd Row Cell (Empty top left)
            Dim leftEmptyDesignerCell As PdfPCell = PhraseCell(New Phrase(" ", New Font(checkboxFont, 10)), Element.ALIGN_LEFT)
            leftEmptyDesignerCell.FixedHeight = 35
            Declaration_table.AddCell(leftEmptyDesignerCell)

            ' Signature source order matches the logo: category or branch base64 image, then
            ' Sign1.png beside the executable, then a blank cell. ScaleToFit(100, 35) keeps the
            ' image inside the 35 pt fixed row.
            Dim designerSignaturePath As String = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Sign1.png")
            Dim designerCell As PdfPCell
            If templateFooterImage IsNot Nothing Then
                Try
                    templateFooterImage.ScaleToFit(100, 35)
                    templateFooterImage.Alignment = Element.ALIGN_RIGHT
                    designerCell = New PdfPCell(templateFooterImage)
                    designerCell.Border = Rectangle.NO_BORDER
                    designerCell.HorizontalAlignment = Element.ALIGN_RIGHT
                    designerCell.VerticalAlignment = Element.ALIGN_BOTTOM
                Catch
                    designerCell = PhraseCell(New Phrase(" ", New Font(bf, 9)), Element.ALIGN_RIGHT)
                End Try
            ElseIf File.Exists(designerSignaturePath) Then
                Try
                    Dim designerSign As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(designerSignaturePath)
                    designerSign.ScaleToFit(100, 35)
                    designerSign.Alignment = Element.ALIGN_RIGHT
                    designerCell = New PdfPCell(designerSign)
                    designerCell.Border = Rectangle.NO_BORDER
                    designerCell.HorizontalAlignment = Element.ALIGN_RIGHT
                    designerCell.VerticalAlignment = Element.ALIGN_BOTTOM
                Catch
                    designerCell = PhraseCell(New Phrase(" ", New Font(bf, 9)), Element.ALIGN_RIGHT)
                End Try
            Else
                designerCell = PhraseCell(New Phrase(" ", New Font(bf, 9)), Element.ALIGN_RIGHT)
            End If
            designerCell.FixedHeight = 35
            Declaration_table.AddCell(designerCell)

            ' Signing Text Underlines
            Dim customerSignLabel As PdfPCell = PhraseCell(New Phrase("Signature of Customer", New Font(gstBold, 9)), Element.ALIGN_LEFT)
            customerSignLabel.FixedHeight = 14
            Declaration_table.AddCell(customerSignLabel)
            Dim designerSignLabel As PdfPCell = PhraseCell(New Phrase("Authorised Signatory", New Font(gstBold, 9)), Element.ALIGN_RIGHT)
            designerSignLabel.FixedHeight = 14
            Declaration_table.AddCell(designerSignLabel)

            ' 822 - 700 + 10 = 132, just under the black rule at 134.
            Dim posDeclare As Single = document.Top - 700 + deltaT
            Declaration_table.WriteSelectedRows(0, -1, 40, posDeclare, writer.DirectContent)

            ' ─── FOOTER NOTICE ───
            Dim footerNotice_table As PdfPTable = New PdfPTable(1)
            footerNotice_table.SetWidths(New Single() {515})
            footerNotice_table.HorizontalAlignment = Element.ALIGN_LEFT
            footerNotice_table.TotalWidth = 515
            footerNotice_table.LockedWidth = True
            footerNotice_table.SpacingBefore = 2
            footerNotice_table.SpacingAfter = 3

            Dim footerNotice As Font = New Font(bf, 8, Font.NORMAL, BaseColor.DarkGray)
            Dim footerNoticeTxt As PdfPCell = PhraseCell(New Phrase("This is a computer generated invoice and does not require original signature", footerNotice), Element.ALIGN_CENTER)
            footerNotice_table.AddCell(footerNoticeTxt)
            ' 822 - 779 + 10 = 53, below the light gray rule at 57.
            Dim posFootNotice As Single = document.Top - 779 + deltaT
            footerNotice_table.WriteSelectedRows(0, -1, 40, posFootNotice, writer.DirectContent)

            ' Manual Shortlines Logic

            DrawLine(writer, 40, document.Top - 217 + deltaT, document.PageSize.Width - 40, document.Top - 217 + deltaT, BaseColor.BLACK)
            DrawLine(writer, 40, document.Top - 320 + deltaT, document.PageSize.Width - 40, document.Top - 320 + deltaT, BaseColor.GRAY)
            DrawLine(writer, 40, document.Top - 345 + deltaT, document.PageSize.Width - 40, document.Top - 345 + deltaT, BaseColor.GRAY)
            DrawLine(writer, 40, document.Top - 551 + deltaT, document.PageSize.Width - 40, document.Top - 551 + deltaT, BaseColor.GRAY)
            DrawLine(writer, 40, document.Top - 572 + deltaT, document.PageSize.Width - 40, document.Top - 572 + deltaT, BaseColor.GRAY)
            DrawLine(writer, 40, document.Top - 698 + deltaT, document.PageSize.Width - 40, document.Top - 698 + deltaT, BaseColor.BLACK)
            DrawLine(writer, 40, document.Top - 775 + deltaT, document.PageSize.Width - 40, document.Top - 775 + deltaT, BaseColor.LightGray)

            ' Close Document
            document.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Shared cell factory: no border, vertically centred, 2 pt padding. Callers then override
    ''' height, border width or colour as each section needs.
    ''' </summary>
    Private Shared Function PhraseCell(phrase As Phrase, align As Integer) As PdfPCell
        Return New PdfPCell(phrase) With {
                .Border = Rectangle.NO_BORDER,
                .HorizontalAlignment = align,
                .VerticalAlignment = Element.ALIGN_MIDDLE,
                .Padding = 2
                }
    End Function

    ''' <summary>
    ''' SaveState and RestoreState bracket the stroke, so its colour and 0.5 pt width do not leak
    ''' into later drawing on the same DirectContent.
    ''' </summary>
    Private Shared Sub DrawLine(writer As PdfWriter, x1 As Single, y1 As Single, x2 As Single, y2 As Single, color As BaseColor)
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
        Return General_fn.AmountToWords(amount)
    End Function

    ''' <summary>
    ''' Returns True only after GenerateInvoice finishes without throwing. It returns False when
    ''' data is Nothing (with no message) and when anything throws (with the message kept for
    ''' Print).
    ''' </summary>
    Public Function GeneratePdf(outputPath As String, data As InvoicePrintData) As Boolean Implements IInvoiceTemplate.GeneratePdf
        lastGenerateError = ""
        Try
            If data IsNot Nothing Then
                ' TryCast gives Nothing when the original objects are not of the old-purchase
                ' types, and that triggers the fallbacks below.
                Dim headerData As OldPurchaseHeaderData = TryCast(data.OriginalSalesHeader, OldPurchaseHeaderData)
                Dim rowsData As List(Of OldPurchaseRowData) = TryCast(data.OriginalSalesRows, List(Of OldPurchaseRowData))

                If headerData Is Nothing Then
                    ' Fallback header built from the generic print data. The branch comes from
                    ' CompanyId (1 when missing), the date is formatted dd-MM-yyyy, and the totals
                    ' map from TaxableAmount, RoundOff and GrandTotal. The category is fixed to
                    ' "OLD GOLD", so the declaration test sees OLD and shows it.
                    headerData = New OldPurchaseHeaderData() With {
                        .BranchId = If(data.Company IsNot Nothing AndAlso data.Company.CompanyId > 0, data.Company.CompanyId, 1),
                        .CustomerName = If(data.Customer IsNot Nothing, data.Customer.CustomerName, "CUSTOMER"),
                        .Address1 = If(data.Customer IsNot Nothing, data.Customer.AddressLine1, ""),
                        .Address2 = If(data.Customer IsNot Nothing, data.Customer.AddressLine2, ""),
                        .District = If(data.Customer IsNot Nothing, data.Customer.District, ""),
                        .State = If(data.Customer IsNot Nothing, data.Customer.State, "KERALA"),
                        .Pin = If(data.Customer IsNot Nothing, data.Customer.PinCode, ""),
                        .Mobile = If(data.Customer IsNot Nothing, data.Customer.Phone, ""),
                        .BillNo = If(data.Invoice IsNot Nothing, data.Invoice.InvoiceNo, "OLD-001"),
                        .BillDate = If(data.Invoice IsNot Nothing, data.Invoice.InvoiceDate.ToString("dd-MM-yyyy"), DateTime.Today.ToString("dd-MM-yyyy")),
                        .TotalAmount = If(data.Totals IsNot Nothing, data.Totals.TaxableAmount, 0D),
                        .RoundOff = If(data.Totals IsNot Nothing, data.Totals.RoundOff, 0D),
                        .NetAmount = If(data.Totals IsNot Nothing, data.Totals.GrandTotal, 0D),
                        .BillCategory = "OLD GOLD",
                        .CategoryName = "OLD GOLD",
                        .BillMode = "CASH"
                    }
                End If

                ' Rows are rebuilt from the generic items when the originals are absent. An Items
                ' list of Nothing leaves an empty list, which prints as ten filler rows. Purity is
                ' copied but this template does not print it.
                If rowsData Is Nothing Then
                    rowsData = New List(Of OldPurchaseRowData)()
                    If data.Items IsNot Nothing Then
                        For Each itm In data.Items
                            rowsData.Add(New OldPurchaseRowData() With {
                                .ItemName = itm.ItemName,
                                .Purity = itm.Purity,
                                .Grwt = itm.GrossWeight,
                                .Ntwt = itm.NetWeight,
                                .Schg = itm.StoneAmount,
                                .Rate = itm.Rate,
                                .Amount = itm.TotalAmount
                            })
                        Next
                    End If
                End If

                GenerateInvoice(outputPath, headerData, rowsData)
                Return True
            End If
            Return False
        Catch ex As Exception
            lastGenerateError = ex.Message
            Return False
        End Try
    End Function

    Public Sub Print(data As InvoicePrintData) Implements IInvoiceTemplate.Print
        ' The file name has one-second resolution, so two prints within the same second write the
        ' same file. When GeneratePdf returns False, nothing is printed and a message is shown.
        Dim tempPdfPath As String = Path.Combine(Path.GetTempPath(), $"BillOfSupply_{DateTime.Now:yyyyMMdd_HHmmss}.pdf")

        If GeneratePdf(tempPdfPath, data) Then
            ' The PDF is printed from the temporary path that GeneratePdf just wrote.
            PrinterSettingsManager.PrintPdfDocument(tempPdfPath)
        Else
            MsgBox("The bill could not be generated. " & lastGenerateError, MsgBoxStyle.Exclamation)
        End If
    End Sub

End Class

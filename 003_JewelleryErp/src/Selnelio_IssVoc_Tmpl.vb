' Builds a PDF delivery challan for goods issued out by weight (gross, net, stone and diamond
' figures) and can also send that PDF to the printer. Every public entry point ends in
' RenderIssueVoucher. The issue-data overload first copies its header and rows into the sales data
' types. GeneratePdf uses whichever typed data the print payload carries, or builds it from the
' generic invoice fields, and Print writes a temporary file through GeneratePdf before passing it
' to the printer manager. The renderer reads branch details and images from BranchHelper, lets the
' category cache override the logo and signature, looks up attached services through DBHelper, and
' places every block at a fixed height on the page.
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports GarsaVia

''' <summary>
''' Keeps no fields of its own. GeneratePdf and Print are instance members only because the
''' interface requires them, and they touch no instance state, so one instance can serve any number
''' of calls.
''' </summary>
Public Class Selnelio_IssVoc_Tmpl
    Implements IInvoiceTemplate
    ''' <summary>
    ''' Converts issue-shaped data into the sales shapes the renderer accepts, one field at a time.
    ''' A field of IssueHeaderData or IssueRowData that is not assigned here never reaches the page.
    ''' A blank DocumentTitle becomes "ISSUE VOUCHER", which the renderer's case-insensitive title
    ''' check then prints as "Delivery Challan".
    ''' </summary>
    Public Shared Sub GenerateVoucher(outputPath As String, header As IssueHeaderData, rows As List(Of IssueRowData))
        ' The renderer uses only part of this header. TranNo drives the services lookup, BillNo
        ' and BillDate are printed, and BranchId picks the branch details and images.
        Dim sh As New SalesHeaderData With {
            .BranchId = header.BranchId,
            .CustomerName = header.CustomerName, .CustomerAddress = header.CustomerAddress,
            .CustomerAddress1 = header.CustomerAddress1, .CustomerAddress2 = header.CustomerAddress2,
            .CustomerPost = header.CustomerPost, .CustomerPin = header.CustomerPin,
            .CustomerDistrict = header.CustomerDistrict, .CustomerGstin = header.CustomerGstin,
            .CustomerState = header.CustomerState, .CustomerStateCode = header.CustomerStateCode,
            .ShippingName = header.ShippingName, .ShippingAddress1 = header.ShippingAddress1,
            .ShippingAddress2 = header.ShippingAddress2, .ShippingAddress3 = header.ShippingAddress3,
            .ShippingGstin = header.ShippingGstin, .ShippingState = header.ShippingState,
            .ShippingStateCode = header.ShippingStateCode,
            .TranDate = header.TranDate, .TranNo = header.TranNo, .BillNo = header.BillNo,
            .BillDate = header.BillDate, .Rate = header.Rate, .BillMode = header.BillMode,
            .TaxableValue = header.TaxableValue, .RoundOff = header.RoundOff, .TotalAmount = header.TotalAmount,
            .Remarks = header.Remarks, .Username = header.Username,
            .DocumentTitle = If(String.IsNullOrWhiteSpace(header.DocumentTitle), "ISSUE VOUCHER", header.DocumentTitle),
            .BillCategory = header.BillCategory, .CategoryName = header.CategoryName,
            .CgstPer = header.CgstPer, .SgstPer = header.SgstPer, .IgstPer = header.IgstPer
        }
        Dim sr As New List(Of SalesRowData)
        ' Rows keep their input order, and that order becomes the printed serial numbers. GstRate
        ' is copied because the renderer takes the first positive row rate as the printed tax
        ' percentage.
        For Each r In rows
            sr.Add(New SalesRowData With {
                .Name = r.Name, .Hsn = r.Hsn,
                .GrsWt = r.GrsWt, .NetWt = r.NetWt, .Touch = r.Touch, .PureWt = r.PureWt,
                .StnWt = r.StnWt, .DiaWt = r.DiaWt, .StnAmt = r.StnAmt, .DiaAmt = r.DiaAmt,
                .Mc = r.Mc, .OthChg = r.OthChg, .RatePerGram = r.RatePerGram,
                .Amount = r.Amount, .GstRate = r.GstRate
            })
        Next
        RenderIssueVoucher(outputPath, sh, sr)
    End Sub
    ''' <summary>
    ''' Passes sales-shaped data straight through, so this overload and GenerateInvoice produce
    ''' exactly the same page.
    ''' </summary>
    Public Shared Sub GenerateVoucher(outputPath As String,
                                       header As SalesHeaderData,
                                       rows As List(Of SalesRowData))
        RenderIssueVoucher(outputPath, header, rows)
    End Sub

    ''' <summary>
    ''' Uses the same issue-voucher layout, because this class has no separate invoice layout.
    ''' </summary>
    Public Shared Sub GenerateInvoice(outputPath As String,
                                       header As SalesHeaderData,
                                       rows As List(Of SalesRowData))
        RenderIssueVoucher(outputPath, header, rows)
    End Sub

    ''' <summary>
    ''' Draws an A4 page. Every block is placed at a fixed offset below doc.Top, and nothing
    ''' reflows, so moving one block means updating both its start y and the matching DrawLine; item
    ''' rows beyond the item block continue on further pages. The file at outputPath is overwritten.
    ''' </summary>
    Private Shared Sub RenderIssueVoucher(outputPath As String, header As SalesHeaderData, rows As List(Of SalesRowData))
        ' Branch fields start as empty strings. A missing branch row or column still yields
        ' printable text: with both address fields empty, the first contact line prints as ", ".
        Dim cname As String = ""
        Dim addr1 As String = ""
        Dim addr2 As String = ""
        Dim addr3 As String = ""
        Dim conPho As String = ""
        Dim mail As String = ""
        Dim gstin As String = ""
        Dim stateCode As String = ""
        Dim logoBase64 As String = ""
        Dim signatureBase64 As String = ""
        Dim printLogoOnly As Boolean = False
        ' Any failure while reading the branch row is swallowed. Fields read before the failure
        ' keep their values, and the rest keep their defaults.
        Try
            ' A BranchId of zero or less falls back to branch 1.
            Dim branchId As Integer = If(header.BranchId > 0, header.BranchId, 1)
            Dim brRow As DataRow = BranchHelper.GetBranchRow(branchId)
            If brRow IsNot Nothing Then
                ' Each column is read only when the table has it, the value is not DBNull and its
                ' text is non-empty. A table without a given column therefore just leaves that
                ' field at its default.
                If brRow.Table.Columns.Contains("BranchName") AndAlso Not IsDBNull(brRow("BranchName")) AndAlso Not String.IsNullOrEmpty(brRow("BranchName").ToString()) Then
                    cname = brRow("BranchName").ToString()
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
                    conPho = brRow("Phone").ToString()
                End If
                If brRow.Table.Columns.Contains("Email") AndAlso Not IsDBNull(brRow("Email")) AndAlso Not String.IsNullOrEmpty(brRow("Email").ToString()) Then
                    mail = brRow("Email").ToString()
                End If
                If brRow.Table.Columns.Contains("GSTIN") AndAlso Not IsDBNull(brRow("GSTIN")) AndAlso Not String.IsNullOrEmpty(brRow("GSTIN").ToString()) Then
                    gstin = brRow("GSTIN").ToString()
                End If
                If brRow.Table.Columns.Contains("StateCode") AndAlso Not IsDBNull(brRow("StateCode")) AndAlso Not String.IsNullOrEmpty(brRow("StateCode").ToString()) Then
                    stateCode = brRow("StateCode").ToString()
                End If
                If brRow.Table.Columns.Contains("LogoBase64") AndAlso Not IsDBNull(brRow("LogoBase64")) AndAlso Not String.IsNullOrEmpty(brRow("LogoBase64").ToString()) Then
                    logoBase64 = brRow("LogoBase64").ToString()
                End If
                If brRow.Table.Columns.Contains("SignatureBase64") AndAlso Not IsDBNull(brRow("SignatureBase64")) AndAlso Not String.IsNullOrEmpty(brRow("SignatureBase64").ToString()) Then
                    signatureBase64 = brRow("SignatureBase64").ToString()
                End If
                ' Convert.ToBoolean accepts a Boolean, a number (non-zero is True) or the text
                ' "True"/"False". Any other text throws, the Catch swallows it, and printLogoOnly
                ' stays False.
                If brRow.Table.Columns.Contains("PrintLogoOnly") AndAlso Not IsDBNull(brRow("PrintLogoOnly")) Then
                    printLogoOnly = Convert.ToBoolean(brRow("PrintLogoOnly"))
                End If
            End If
        Catch ex As Exception
        End Try
        ' Runs after the branch read so that a category's logo and signature replace the branch
        ' ones. A category with blank or whitespace images keeps the branch images, and any error
        ' here leaves them untouched as well.
        Try
            ' BillCategory is used when it is non-empty, otherwise CategoryName. If both are
            ' blank, or the cache table is Nothing, the override is skipped.
            Dim finalCatName As String = If(Not String.IsNullOrEmpty(header.BillCategory), header.BillCategory, header.CategoryName)
            If Not String.IsNullOrWhiteSpace(finalCatName) AndAlso DataCache.CategoriesTable IsNot Nothing Then
                ' DataTable.Select parses a filter expression, so single quotes in the trimmed
                ' name are doubled to stay inside the quoted literal: A'B becomes 'A''B'. Only the
                ' first matching row is used.
                Dim dr = DataCache.CategoriesTable.Select($"CategoryName = '{finalCatName.Trim().Replace("'", "''")}'")
                If dr.Length > 0 Then
                    Dim catRow = dr(0)
                    If catRow.Table.Columns.Contains("LogoBase64") AndAlso Not IsDBNull(catRow("LogoBase64")) AndAlso Not String.IsNullOrWhiteSpace(catRow("LogoBase64").ToString()) Then
                        logoBase64 = catRow("LogoBase64").ToString()
                    End If
                    If catRow.Table.Columns.Contains("SignatureBase64") AndAlso Not IsDBNull(catRow("SignatureBase64")) AndAlso Not String.IsNullOrWhiteSpace(catRow("SignatureBase64").ToString()) Then
                        signatureBase64 = catRow("SignatureBase64").ToString()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        ' Both images are decoded before the file is opened, so the logo and signature blocks
        ' further down only need a Nothing check.
        Dim brandLogoImage As iTextSharp.text.Image = Nothing
        Dim sigImage As iTextSharp.text.Image = Nothing
        If Not String.IsNullOrEmpty(logoBase64) Then
            brandLogoImage = BranchHelper.GetImageFromBase64(logoBase64)
        End If
        If Not String.IsNullOrEmpty(signatureBase64) Then
            sigImage = BranchHelper.GetImageFromBase64(signatureBase64)
        End If
        ' A4 is 595 × 842 points. The margins are left 40, right 30, top 20 and bottom 20, so
        ' doc.Top is 842 − 20 = 822, and every absolute y below is computed from it.
        Dim doc As New Document(PageSize.A4, 40, 30, 20, 20)
        ' doc.Close() inside this block has to run before fs is disposed, because closing the
        ' document is what writes the remaining PDF structure into the stream.
        Using fs As New FileStream(outputPath, FileMode.Create)

            ' Fonts are taken from the Windows fonts folder by file name. If a file is absent,
            ' CreateFont throws and the exception leaves this method, and GeneratePdf then returns
            ' False.
            Dim fontFolder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "segoeui.ttf")
            Dim fontFolderB = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "segoeuib.ttf")
            Dim fontFolderI = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "segoeuii.ttf")
            Dim fontFoldercb = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "seguisb.ttf")
            Dim writer As PdfWriter = PdfWriter.GetInstance(doc, fs)
            ' Identity-H encoding with embedding lets the rupee sign printed in the final amount
            ' come from the embedded font rather than a standard PDF font.
            Dim bfBase As BaseFont = BaseFont.CreateFont(fontFolder, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            Dim bfBold As BaseFont = BaseFont.CreateFont(fontFolderB, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            Dim bfItali As BaseFont = BaseFont.CreateFont(fontFolderI, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            ' bfBoldCour is loaded from the semibold file and is used for the branch block,
            ' section headings, the summary figures and the signature labels.
            Dim bfBoldCour As BaseFont = BaseFont.CreateFont(fontFoldercb, BaseFont.IDENTITY_H, BaseFont.EMBEDDED)
            Dim conTable As PdfPTable
            Dim table1 As PdfPTable
            Dim table2 As PdfPTable
            Dim table3 As PdfPTable
            Dim table4 As PdfPTable
            Dim rowHeight As Single
            ' fSize is never used as a font size. It is a +10 lift added to every fixed y, so
            ' changing it moves all blocks and rules together, further up the page as it grows.
            Dim fSize As Single = 10
            ' Open has to come before any WriteSelectedRows call, because the first page's direct
            ' content exists only after the document is opened.
            doc.Open()
            ' A single-cell table that only holds the logo. 515 is the 595-point page width less
            ' 40 on each side, the same span the dividing rules use.
            Dim tbl As New PdfPTable(1)
            tbl.SetWidths({515F})
            tbl.HorizontalAlignment = Element.ALIGN_CENTER
            tbl.TotalWidth = 515F
            tbl.SpacingBefore = 0F
            tbl.SpacingAfter = 0F
            tbl.LockedWidth = True
            ' Used only when neither the branch nor the category supplied a decodable logo.
            Dim leftLogoPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Psgimg.png")
            Dim logoCell As PdfPCell
            ' Logo-only mode gets a larger box, 309.12 × 104.88 instead of 242.88 × 82.8.
            ' ScaleToFit keeps the aspect ratio inside whichever box applies.
            Dim logoDisplayWidth As Single = If(printLogoOnly, 309.12F, 242.88F)
            Dim logoDisplayHeight As Single = If(printLogoOnly, 104.88F, 82.8F)

            ' Starts at the full box height so the empty-cell fallbacks still reserve the whole
            ' box. With an image it is replaced by the scaled height, which can be smaller.
            Dim actualLogoHeight As Single = logoDisplayHeight
            If brandLogoImage IsNot Nothing Then
                Try
                    brandLogoImage.ScaleToFit(logoDisplayWidth, logoDisplayHeight)
                    brandLogoImage.Alignment = Element.ALIGN_CENTER
                    actualLogoHeight = brandLogoImage.ScaledHeight
                    logoCell = New PdfPCell(brandLogoImage)

                Catch
                    ' An image that fails to scale or wrap falls back to an empty cell instead of
                    ' aborting the page.
                    logoCell = New PdfPCell(New Phrase("", New iTextSharp.text.Font(bfBoldCour, 9)))

                End Try
            Else

                If IO.File.Exists(leftLogoPath) Then
                    Try
                        Dim l_img As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(leftLogoPath)
                        l_img.ScaleToFit(logoDisplayWidth, logoDisplayHeight)
                        l_img.Alignment = Element.ALIGN_CENTER
                        actualLogoHeight = l_img.ScaledHeight
                        logoCell = New PdfPCell(l_img)

                    Catch
                        logoCell = New PdfPCell(New Phrase("", New iTextSharp.text.Font(bfBoldCour, 9)))
                    End Try
                Else
                    logoCell = New PdfPCell(New Phrase("", New iTextSharp.text.Font(bfBoldCour, 9)))

                End If
            End If
            ' Every branch above assigns logoCell, so it is never Nothing here.
            logoCell.BorderColor = BaseColor.WHITE
            logoCell.VerticalAlignment = Element.ALIGN_BOTTOM
            logoCell.HorizontalAlignment = Element.ALIGN_CENTER
            ' The fixed height equals the scaled image height, so the cell adds no extra depth.
            ' The placement below relies on that to put the logo's bottom edge on the baseline.
            logoCell.FixedHeight = actualLogoHeight
            logoCell.PaddingBottom = 0F
            logoCell.PaddingTop = 0F
            tbl.AddCell(logoCell)
            ' logoBottomY = 822 − 85 + 10 = 747 is the shared baseline. The logo's bottom normally
            ' sits on it, and the title and contact band is written from it downward.
            Dim logoBottomY As Single = (doc.Top - 85 + fSize)
            Dim logoPosY As Single
            ' In logo-only mode the top edge is fixed at doc.Top + fSize = 832. Otherwise the top
            ' is set at 747 plus the scaled height so the bottom lands on the baseline. Example: a
            ' logo scaled to 60 points high gets its top at 807.
            If printLogoOnly Then
                logoPosY = doc.Top + fSize
            Else
                logoPosY = logoBottomY + actualLogoHeight
            End If
            ' WriteSelectedRows takes the table's top-left corner, so x = 40 is the left edge and
            ' logoPosY is the top edge, with y growing upward.
            tbl.WriteSelectedRows(0, -1, 40, logoPosY, writer.DirectContent)
            ' A three-column band holding the title on the left, the branch contact block in the
            ' middle and an empty cell on the right. 125, 300 and 125 are relative widths scaled
            ' to the locked 515.
            Dim ptbl As New PdfPTable(3)
            ptbl.SetWidths({125.0F, 300.0F, 125.0F})
            ptbl.HorizontalAlignment = Element.ALIGN_LEFT
            ptbl.TotalWidth = 515.0F
            ptbl.SpacingBefore = 0F
            ptbl.SpacingAfter = 0F
            ptbl.LockedWidth = True
            ' A blank title falls back to "Delivery Challan". "Issue Voucher" in any letter case
            ' is also replaced by it, so the titles set by GenerateVoucher and GeneratePdf both
            ' print as "Delivery Challan".
            Dim vTitle As String = If(Not String.IsNullOrEmpty(header.DocumentTitle), header.DocumentTitle, "Delivery Challan")
            If String.Equals(vTitle, "Issue Voucher", StringComparison.OrdinalIgnoreCase) Then vTitle = "Delivery Challan"
            Dim cel As New PdfPCell()
            cel = PhraseCell(New Phrase(vTitle, New iTextSharp.text.Font(bfBase, 14)), Element.ALIGN_LEFT)
            ' A 70-point fixed height with bottom alignment puts the title on the band's lower
            ' edge.
            cel.FixedHeight = 70
            cel.PaddingBottom = 0.0!
            cel.VerticalAlignment = Element.ALIGN_BOTTOM
            cel.BorderColor = BaseColor.WHITE
            ptbl.AddCell(cel)
            conTable = New PdfPTable(1)
            conTable.HorizontalAlignment = Element.ALIGN_CENTER
            conTable.TotalWidth = 300
            conTable.LockedWidth = True
            ' Adds one centred contact line with a fixed 14-point height, whatever the length of
            ' the text.
            Dim fPCont As Action(Of String, Single) =
            Sub(text As String, size As Single)
                Dim pcell As PdfPCell = PhraseCell(New Phrase(text, New iTextSharp.text.Font(bfBoldCour, size)), Element.ALIGN_CENTER)
                pcell.FixedHeight = 14
                pcell.BorderColor = BaseColor.WHITE
                pcell.PaddingTop = 0.0!
                conTable.AddCell(pcell)
            End Sub
            ' In logo-only mode the branch name line is left out, and the block starts with the
            ' address line.
            If Not printLogoOnly Then
                fPCont(cname, 9)
            End If
            fPCont($"{addr1}, {addr2}", 9)
            ' "KERALA" here is fixed text. Only the state code comes from the branch row, and it
            ' prints empty when the branch has none.
            fPCont($"{addr3}, STATE : KERALA, STATE CODE " & stateCode, 9)
            fPCont($"Contact: {conPho}, E-mail: {mail}", 9)
            fPCont($"GSTIN : {gstin}", 9)
            ' An empty last cell adds a little space below the GSTIN line inside the middle
            ' column.
            Dim desc1 As PdfPCell = PhraseCell(New Phrase("", New iTextSharp.text.Font(bfBoldCour, 10)), Element.ALIGN_CENTER)
            desc1.BorderColor = BaseColor.WHITE
            conTable.AddCell(desc1)
            Dim conCell As New PdfPCell(conTable)
            conCell.BorderColor = BaseColor.WHITE
            conCell.PaddingTop = 0.0!
            ptbl.AddCell(conCell)
            cel = New PdfPCell()
            cel = PhraseCell(New Phrase("", New iTextSharp.text.Font(bfBoldCour, 10)), Element.ALIGN_RIGHT)
            cel.FixedHeight = 70
            cel.PaddingBottom = 0.0!
            cel.VerticalAlignment = Element.ALIGN_BOTTOM
            cel.BorderColor = BaseColor.WHITE
            ptbl.AddCell(cel)
            ' Written with its top on the 747 baseline, directly under the logo in normal mode.
            ptbl.WriteSelectedRows(0, -1, 40, logoBottomY, writer.DirectContent)
            ' Voucher number and date go on the left, place of supply and transport mode on the
            ' right, and a third row of empty cells follows as spacing.
            Dim ptbl2 As New PdfPTable(2)
            ptbl2.SetWidths({200.0F, 315.0F})
            ptbl2.HorizontalAlignment = Element.ALIGN_LEFT
            ptbl2.TotalWidth = 515.0F
            ptbl2.LockedWidth = True
            ptbl2.SpacingBefore = 20
            Dim cell2 As New PdfPCell()
            cell2 = PhraseCell(New Phrase("Voucher No  :  " & header.BillNo, New iTextSharp.text.Font(bfBase, 10)), Element.ALIGN_LEFT)
            ptbl2.AddCell(cell2)
            ' Place of supply is the customer's post, trimmed and upper-cased. Failing that it is
            ' the district, and failing that the fixed "KERALA". Example: a blank post and a
            ' district of " north " give "NORTH".
            Dim customerState As String = If(String.IsNullOrWhiteSpace(header.CustomerPost), If(String.IsNullOrWhiteSpace(header.CustomerDistrict), "KERALA", header.CustomerDistrict.Trim().ToUpper()), header.CustomerPost.Trim().ToUpper())
            cell2 = PhraseCell(New Phrase("Place of Supply  :  " & customerState, New iTextSharp.text.Font(bfBase, 9)), Element.ALIGN_RIGHT)
            cell2.MinimumHeight = 15
            ptbl2.AddCell(cell2)
            cell2 = PhraseCell(New Phrase("Date  :  " & header.BillDate, New iTextSharp.text.Font(bfBase, 10)), Element.ALIGN_LEFT)
            ptbl2.AddCell(cell2)
            cell2 = PhraseCell(New Phrase("Transportation Mode  :  BY HAND", New iTextSharp.text.Font(bfBase, 9)), Element.ALIGN_RIGHT)
            cell2.MinimumHeight = 15
            ptbl2.AddCell(cell2)
            cell2 = PhraseCell(New Phrase("", New iTextSharp.text.Font(bfBase, 8)), Element.ALIGN_LEFT)
            ptbl2.AddCell(cell2)
            cell2 = PhraseCell(New Phrase("", New iTextSharp.text.Font(bfBase, 8)), Element.ALIGN_RIGHT)
            cell2.MinimumHeight = 15
            ptbl2.AddCell(cell2)
            ' topY = 822 − 165 + 10 = 667.
            Dim topY As Single = doc.Top - 165 + fSize
            ptbl2.WriteSelectedRows(0, -1, 40, topY, writer.DirectContent)
            ' addrY = 822 − 217 + 10 = 615, the same y as the black rule drawn at the end. Moving
            ' this block means changing both values.
            Dim addrTopMargin As Single = 217
            Dim addrY As Single = doc.Top - addrTopMargin + fSize

            ' Holds only the two column headings. The address grid hl is written 15 points lower,
            ' matching the headings' 15-point minimum row height.
            Dim ptbl3 As New PdfPTable(2)
            ptbl3.HorizontalAlignment = Element.ALIGN_LEFT
            ptbl3.TotalWidth = 515.0F
            ptbl3.LockedWidth = True
            Dim cellaa As New PdfPCell()
            cellaa = PhraseCell(New Phrase("Issued To / Artisan Details", New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_LEFT)
            ptbl3.AddCell(cellaa)
            cellaa = PhraseCell(New Phrase("Consignee / Delivery Address", New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_CENTER)
            cellaa.MinimumHeight = 15
            ptbl3.AddCell(cellaa)
            Dim custAddr1 As String = header.CustomerAddress1
            Dim custAddr2 As String = header.CustomerAddress2
            ' CustomerAddress is used only when CustomerAddress1 is empty. The chosen value also
            ' becomes the delivery side's fallback through shAdrs1.
            If String.IsNullOrEmpty(custAddr1) AndAlso Not String.IsNullOrEmpty(header.CustomerAddress) Then custAddr1 = header.CustomerAddress
            ' A four-space indent added before every non-empty address line. Empty slots stay
            ' empty, so the indent never prints on its own.
            Dim clts As String = "    "
            ' Lines are added only when they are non-blank, so later lines move up to fill any
            ' gaps.
            Dim clc As New List(Of String)
            If Not String.IsNullOrWhiteSpace(header.CustomerName) Then clc.Add(header.CustomerName)
            If Not String.IsNullOrWhiteSpace(custAddr1) Then clc.Add(custAddr1)
            If Not String.IsNullOrWhiteSpace(custAddr2) Then clc.Add(custAddr2)

            Dim custPinDist As String = ""
            If Not String.IsNullOrWhiteSpace(header.CustomerPost) Then custPinDist = header.CustomerPost.Trim()
            ' Post and pin are joined with " - " only when both are present. Example: post "MAIN
            ' PO" and pin "123456" give "MAIN PO - 123456", and a pin alone gives "123456".
            If Not String.IsNullOrWhiteSpace(header.CustomerPin) Then custPinDist &= If(custPinDist = "", "", " - ") & header.CustomerPin.Trim()
            If Not String.IsNullOrWhiteSpace(custPinDist) Then clc.Add(custPinDist)
            If Not String.IsNullOrWhiteSpace(header.CustomerDistrict) Then clc.Add(header.CustomerDistrict.Trim())

            If Not String.IsNullOrWhiteSpace(header.CustomerGstin) Then clc.Add("GSTIN : " & header.CustomerGstin)
            ' Added when either the state or the code is present, so a missing one shows as an
            ' empty gap after its label.
            If Not String.IsNullOrWhiteSpace(header.CustomerState) OrElse Not String.IsNullOrWhiteSpace(header.CustomerStateCode) Then
                clc.Add($"STATE : {header.CustomerState} STATE CODE : {header.CustomerStateCode}")
            End If

            ' Both columns are padded to six entries so the grid always has six rows. The grid
            ' reads exactly indices 0 to 5, so a seventh line, which occurs when every customer
            ' field is filled, is not printed.
            Do While clc.Count < 6
                clc.Add("")
            Loop
            Dim dts As New List(Of String)
            ' Each delivery field falls back to the matching customer field when the shipping
            ' value is empty. Post, pin and district on this side always come from the customer.
            Dim shName As String = If(String.IsNullOrEmpty(header.ShippingName), header.CustomerName, header.ShippingName)
            Dim shAdrs1 As String = If(String.IsNullOrEmpty(header.ShippingAddress1), custAddr1, header.ShippingAddress1)
            Dim shAdrs2 As String = If(String.IsNullOrEmpty(header.ShippingAddress2), custAddr2, header.ShippingAddress2)
            Dim shGstin As String = If(String.IsNullOrEmpty(header.ShippingGstin), header.CustomerGstin, header.ShippingGstin)
            Dim shState As String = If(String.IsNullOrEmpty(header.ShippingState), header.CustomerState, header.ShippingState)
            Dim shStCd As String = If(String.IsNullOrEmpty(header.ShippingStateCode), header.CustomerStateCode, header.ShippingStateCode)
            If Not String.IsNullOrWhiteSpace(shName) Then dts.Add(shName)
            If Not String.IsNullOrWhiteSpace(shAdrs1) Then dts.Add(shAdrs1)
            If Not String.IsNullOrWhiteSpace(shAdrs2) Then dts.Add(shAdrs2)
            If Not String.IsNullOrWhiteSpace(custPinDist) Then dts.Add(custPinDist)
            If Not String.IsNullOrWhiteSpace(header.CustomerDistrict) Then dts.Add(header.CustomerDistrict.Trim())
            If Not String.IsNullOrWhiteSpace(shGstin) Then dts.Add("GSTIN : " & shGstin)
            If Not String.IsNullOrWhiteSpace(shState) OrElse Not String.IsNullOrWhiteSpace(shStCd) Then
                dts.Add($"STATE : {shState},  STATE CODE : {shStCd}")
            End If
            Do While dts.Count < 6
                dts.Add("")
            Loop
            Dim hl As New PdfPTable(2)
            hl.HorizontalAlignment = Element.ALIGN_LEFT
            hl.TotalWidth = 515.0F
            hl.LockedWidth = True
            ' Six rows of paired cells, each 13 points high. The 78-point grid written at 600 ends
            ' at 522, ten points above the item headings at 512.
            For i As Integer = 0 To 5
                Dim lh As New PdfPCell()
                lh = PhraseCell(New Phrase(If(clc(i) = "", "", clts & clc(i)), New iTextSharp.text.Font(bfBase, 8)), Element.ALIGN_LEFT)
                lh.BorderWidth = 0.5F
                lh.FixedHeight = 13
                hl.AddCell(lh)

                lh = PhraseCell(New Phrase(If(dts(i) = "", "", clts & dts(i)), New iTextSharp.text.Font(bfBase, 8)), Element.ALIGN_CENTER)
                lh.BorderWidth = 0.5F
                lh.FixedHeight = 13
                hl.AddCell(lh)
            Next
            ptbl3.WriteSelectedRows(0, -1, 40, addrY, writer.DirectContent)
            hl.WriteSelectedRows(0, -1, 40, (addrY - 15), writer.DirectContent)
            Dim jewItems = rows
            ' The eleven-column diamond layout is chosen when any row has a diamond weight or
            ' amount, or a name containing "DIAMOND" in any letter case. An empty row list gives
            ' the eight-column layout.
            Dim showDiamond As Boolean = jewItems.Any(Function(r) r.DiaWt > 0 OrElse r.DiaAmt > 0 OrElse (Not String.IsNullOrEmpty(r.Name) AndAlso r.Name.ToUpper().Contains("DIAMOND")))
            ' The heading row is 22 points high. rowHeight is reset to 17 before the item and
            ' total rows, and the cell lambdas read whatever value it holds when they run.
            rowHeight = 22
            If showDiamond Then
                table1 = New PdfPTable(11)
                table1.TotalWidth = 515.0F
                table1.LockedWidth = True
                table1.HorizontalAlignment = Element.ALIGN_LEFT
                ' Relative widths summing to 149. table2 repeats them exactly, and table4 merges
                ' the first two (4 + 28 = 32), so every column lines up across headings, items and
                ' totals.
                table1.SetWidths({4, 28, 14, 11.5F, 11.5F, 11.5F, 11.5F, 13.5F, 15.5F, 12, 16})
                Dim addH As Action(Of String, Integer) =
                    Sub(text As String, align As Integer)
                        Dim hc As PdfPCell = PhraseCell(New Phrase(text, New iTextSharp.text.Font(bfBase, 7.5F)), align)
                        hc.BorderColor = BaseColor.WHITE
                        hc.FixedHeight = rowHeight
                        table1.AddCell(hc)
                    End Sub
                addH("Sl", Element.ALIGN_LEFT)
                addH("Item" & vbLf & "Description", Element.ALIGN_LEFT)
                addH("HSN", Element.ALIGN_CENTER)
                addH("Grwt" & vbLf & "(g)", Element.ALIGN_RIGHT)
                addH("Sct" & vbLf & "(ct)", Element.ALIGN_RIGHT)
                addH("Dct" & vbLf & "(ct)", Element.ALIGN_RIGHT)
                addH("Ntwt" & vbLf & "(g)", Element.ALIGN_RIGHT)
                addH("Stone" & vbLf & "Charge", Element.ALIGN_RIGHT)
                addH("Diamond" & vbLf & "Charge", Element.ALIGN_RIGHT)
                addH("Rate" & vbLf & "Per gram", Element.ALIGN_RIGHT)
                addH("Amount" & vbLf & "(INR)", Element.ALIGN_RIGHT)
            Else
                table1 = New PdfPTable(8)
                table1.TotalWidth = 515.0F
                table1.LockedWidth = True
                table1.HorizontalAlignment = Element.ALIGN_LEFT
                ' Relative widths summing to 133. The totals table uses 44 = 4 + 40 for its first
                ' column to keep the same alignment.
                table1.SetWidths({4, 40, 12, 15, 15, 14, 15, 18})
                Dim addH As Action(Of String, Integer) =
                    Sub(text As String, align As Integer)
                        Dim hc As PdfPCell = PhraseCell(New Phrase(text, New iTextSharp.text.Font(bfBase, 8)), align)
                        hc.BorderColor = BaseColor.WHITE
                        hc.FixedHeight = rowHeight
                        table1.AddCell(hc)
                    End Sub
                addH("Sl", Element.ALIGN_LEFT)
                addH("Item Description" & vbLf & "Purity", Element.ALIGN_LEFT)
                addH("HSN" & vbLf & "Code", Element.ALIGN_CENTER)
                addH("Grs.wt" & vbLf & "(grams)", Element.ALIGN_RIGHT)
                addH("Net.wt" & vbLf & "(grams)", Element.ALIGN_RIGHT)
                addH("Rate" & vbLf & "Per Gram", Element.ALIGN_RIGHT)
                addH("Stone" & vbLf & "Charge", Element.ALIGN_RIGHT)
                addH("Amount" & vbLf & "(INR)", Element.ALIGN_RIGHT)
            End If
            ' start1 = 822 − 320 + 10 = 512, which matches the grey rule drawn at offset 320.
            Dim start1 As Single = doc.Top - 320 + fSize
            table1.WriteSelectedRows(0, -1, 40, start1, writer.DirectContent)
            ' table2 needs the same column count and widths as table1, because the two are passed
            ' together to WriteItemRowsByPage and read as one grid.
            If showDiamond Then
                table2 = New PdfPTable(11)
                table2.SetWidths({4, 28, 14, 11.5F, 11.5F, 11.5F, 11.5F, 13.5F, 15.5F, 12, 16})
            Else
                table2 = New PdfPTable(8)
                table2.SetWidths({4, 40, 12, 15, 15, 14, 15, 18})
            End If
            table2.HorizontalAlignment = Element.ALIGN_LEFT
            table2.TotalWidth = 515.0F
            table2.SpacingBefore = 5.0F
            table2.SpacingAfter = 0.0F
            table2.LockedWidth = True
            rowHeight = 17
            ' Totals are summed from the real rows only; the blank padding rows added later
            ' contribute nothing.
            Dim totalGrWt As Decimal = 0, totalStnWt As Decimal = 0, totalDiaWt As Decimal = 0, totalNetWt As Decimal = 0, totalPureWt As Decimal = 0
            Dim totalStnAmt As Decimal = 0, totalDiaAmt As Decimal = 0, totalAmt As Decimal = 0, totalMc As Decimal = 0
            Dim slNo As Integer = 1
            For Each r In rows
                totalGrWt += r.GrsWt : totalStnWt += r.StnWt : totalDiaWt += r.DiaWt
                totalNetWt += r.NetWt : totalPureWt += r.PureWt : totalStnAmt += r.StnAmt
                totalDiaAmt += r.DiaAmt : totalAmt += r.Amount : totalMc += r.Mc
                ' Recreated on each pass, but it only captures table2, rowHeight and the base
                ' font, so every row is built the same way.
                Dim eAddC As Action(Of String, Integer) = Sub(valText As String, align As Integer)
                                                              Dim cell As PdfPCell = PhraseCell(New Phrase(valText, New iTextSharp.text.Font(bfBase, 8)), align)
                                                              cell.BorderColor = BaseColor.WHITE
                                                              cell.FixedHeight = rowHeight
                                                              table2.AddCell(cell)
                                                          End Sub
                ' The displayed rate folds the making charge into the per-gram rate: RatePerGram +
                ' Mc / NetWt. Example: a rate of 6000 with Mc of 1500 on 10 g prints 6,150.00.
                ' When NetWt is zero or negative the division is skipped and the plain rate is
                ' shown.
                Dim effectiveRate As Decimal = r.RatePerGram
                If r.NetWt > 0 Then
                    effectiveRate += (r.Mc / r.NetWt)
                End If

                If showDiamond Then
                    eAddC(slNo.ToString(), Element.ALIGN_LEFT)
                    eAddC(r.Name, Element.ALIGN_LEFT)
                    ' Only the diamond layout substitutes a fixed HSN when the row's value is null
                    ' or empty. The eight-column branch prints r.Hsn as it is.
                    eAddC(If(String.IsNullOrEmpty(r.Hsn), "71131910", r.Hsn), Element.ALIGN_CENTER)
                    ' Weights print with three fixed decimals (F3). Money prints with group
                    ' separators and two decimals (N2) in the current culture.
                    eAddC(r.GrsWt.ToString("F3"), Element.ALIGN_RIGHT)
                    eAddC(r.StnWt.ToString("F3"), Element.ALIGN_RIGHT)
                    eAddC(r.DiaWt.ToString("F3"), Element.ALIGN_RIGHT)
                    eAddC(r.NetWt.ToString("F3"), Element.ALIGN_RIGHT)
                    eAddC(r.StnAmt.ToString("N2"), Element.ALIGN_RIGHT)
                    eAddC(r.DiaAmt.ToString("N2"), Element.ALIGN_RIGHT)
                    eAddC(effectiveRate.ToString("N2"), Element.ALIGN_RIGHT)
                    eAddC(r.Amount.ToString("N2"), Element.ALIGN_RIGHT)
                Else
                    eAddC(slNo.ToString(), Element.ALIGN_LEFT)
                    eAddC(r.Name, Element.ALIGN_LEFT)
                    eAddC(r.Hsn, Element.ALIGN_CENTER)
                    eAddC(r.GrsWt.ToString("F3"), Element.ALIGN_RIGHT)
                    eAddC(r.NetWt.ToString("F3"), Element.ALIGN_RIGHT)
                    eAddC(effectiveRate.ToString("N2"), Element.ALIGN_RIGHT)
                    eAddC(r.StnAmt.ToString("N2"), Element.ALIGN_RIGHT)
                    eAddC(r.Amount.ToString("N2"), Element.ALIGN_RIGHT)
                End If
                slNo += 1
            Next
            ' Pads short lists up to ten rows. Three items add seven blank rows, and ten or more
            ' items add none.
            Dim blankRows As Integer = 10 - rows.Count
            If blankRows < 0 Then blankRows = 0
            Dim columnsCount As Integer = If(showDiamond, 11, 8)

            For j As Integer = 1 To blankRows
                Dim cell As PdfPCell = PhraseCell(New Phrase(" ", New iTextSharp.text.Font(bfBase, 8)), Element.ALIGN_LEFT)
                cell.BorderColor = BaseColor.WHITE
                cell.FixedHeight = rowHeight
                ' Each blank cell spans every column, so it fills exactly one row of table2.
                cell.Colspan = columnsCount
                table2.AddCell(cell)
            Next
            ' start2 = 822 − 345 + 10 = 487, the grey rule under the headings. Twelve rows of 17
            ' points end at 283, just above the totals row at 281.
            Dim start2 As Single = doc.Top - 345 + fSize

            ' The item block above the totals row holds 12 rows of 17 pt. Further rows are carried
            ' on a new page under the column headings, and the blocks below are drawn once, after
            ' the last rows.
            AppUtils.WriteItemRowsByPage(doc, writer, table1, start1, table2, start2, 12)
            ' The totals row is bold (style 1) in the diamond layout and regular in the other.
            ' Columns whose sum would mean nothing, HSN and rate, are left blank.
            If showDiamond Then
                table4 = New PdfPTable(10)
                table4.TotalWidth = 515.0F
                table4.LockedWidth = True
                table4.HorizontalAlignment = Element.ALIGN_LEFT
                table4.SetWidths({32, 14, 11.5F, 11.5F, 11.5F, 11.5F, 13.5F, 15.5F, 12, 16})
                Dim fAddH As Action(Of String, Integer) = Sub(valText As String, align As Integer)
                                                              Dim cell As PdfPCell = PhraseCell(New Phrase(valText, New iTextSharp.text.Font(bfBase, 8, 1)), align)
                                                              cell.BorderColor = BaseColor.WHITE
                                                              cell.FixedHeight = rowHeight
                                                              table4.AddCell(cell)
                                                          End Sub
                fAddH("TOTAL", Element.ALIGN_LEFT)
                fAddH("", Element.ALIGN_LEFT)
                fAddH(totalGrWt.ToString("F3"), Element.ALIGN_RIGHT)
                fAddH(totalStnWt.ToString("F3"), Element.ALIGN_RIGHT)
                fAddH(totalDiaWt.ToString("F3"), Element.ALIGN_RIGHT)
                fAddH(totalNetWt.ToString("F3"), Element.ALIGN_RIGHT)
                fAddH(totalStnAmt.ToString("N2"), Element.ALIGN_RIGHT)
                fAddH(totalDiaAmt.ToString("N2"), Element.ALIGN_RIGHT)
                fAddH("", Element.ALIGN_RIGHT)
                fAddH(totalAmt.ToString("N2"), Element.ALIGN_RIGHT)
            Else
                table4 = New PdfPTable(7)
                table4.TotalWidth = 515.0F
                table4.LockedWidth = True
                table4.HorizontalAlignment = Element.ALIGN_LEFT
                table4.SetWidths({44, 12, 15, 15, 14, 15, 18})
                Dim fAddH As Action(Of String, Integer) = Sub(valText As String, align As Integer)
                                                              Dim cell As PdfPCell = PhraseCell(New Phrase(valText, New iTextSharp.text.Font(bfBase, 8)), align)
                                                              cell.BorderColor = BaseColor.WHITE
                                                              cell.FixedHeight = rowHeight
                                                              table4.AddCell(cell)
                                                          End Sub
                fAddH("TOTAL", Element.ALIGN_LEFT)
                fAddH("", Element.ALIGN_LEFT)
                fAddH(totalGrWt.ToString("F3"), Element.ALIGN_RIGHT)
                fAddH(totalNetWt.ToString("F3"), Element.ALIGN_RIGHT)
                fAddH("", Element.ALIGN_RIGHT)
                fAddH(totalStnAmt.ToString("N2"), Element.ALIGN_RIGHT)
                fAddH(totalAmt.ToString("N2"), Element.ALIGN_RIGHT)
            End If
            ' start4 = 822 − 551 + 10 = 281, on the grey rule at offset 551.
            Dim start4 As Single = doc.Top - 551 + fSize
            table4.WriteSelectedRows(0, -1, 40, start4, writer.DirectContent)
            ' The summary block has a left cell spanning the rows, holding the issue mode and any
            ' services, with label and value columns on the right. 310 + 95 + 110 = 515.
            Dim oTbl As New PdfPTable(3)
            oTbl.SetWidths({310.0F, 95.0F, 110.0F})
            oTbl.HorizontalAlignment = Element.ALIGN_LEFT
            oTbl.TotalWidth = 515.0F
            oTbl.SpacingBefore = 10
            oTbl.SpacingAfter = 0.0F
            oTbl.LockedWidth = True
            ' table3 stays Nothing and hasSvc stays False unless a numeric TranNo returns at least
            ' one service row.
            table3 = Nothing
            Dim hasSvc As Boolean = False
            Try
                Dim pnt As String = header.TranNo
                Dim mid As Long = 0
                ' TranNo must parse as a positive Long. Empty or non-numeric text skips the
                ' lookup.
                If Long.TryParse(pnt, mid) AndAlso mid > 0 Then
                    ' Any error in the query or while reading its columns lands in the Catch
                    ' below, which drops the whole services section even if some rows were already
                    ' built.
                    Dim rec As DataTable = DBHelper.ExecuteIssueGeneral("GET_ISSUE_SERVICES", New With {.IssueId = mid})
                    If rec IsNot Nothing AndAlso rec.Rows.Count > 0 Then
                        hasSvc = True

                        ' Four relative widths that fill 100% of the left summary cell they are
                        ' placed in.
                        table3 = New PdfPTable(4)
                        table3.SetWidths({120.0F, 50.0F, 60.0F, 70.0F})
                        table3.WidthPercentage = 100.0F

                        Dim svcH As Action(Of String) = Sub(t As String)
                                                            Dim c As PdfPCell = PhraseCell(New Phrase(t, New iTextSharp.text.Font(bfBoldCour, 8, 0, BaseColor.RED)), Element.ALIGN_LEFT)
                                                            c.Border = 0
                                                            c.PaddingBottom = 4
                                                            table3.AddCell(c)
                                                        End Sub
                        svcH("Service")
                        svcH("HSN")
                        svcH("Value")
                        svcH("Amount")

                        For Each rh As DataRow In rec.Rows
                            Dim svcN As String = If(IsDBNull(rh("ServiceName")), "", rh("ServiceName").ToString())
                            ' A null HSN falls back to a fixed code. A null name becomes empty,
                            ' and a null value or amount becomes 0.
                            Dim svcHsn As String = If(IsDBNull(rh("HSNCode")), "9988", rh("HSNCode").ToString())
                            Dim svcV As Decimal = If(IsDBNull(rh("ServiceValue")), 0D, Convert.ToDecimal(rh("ServiceValue")))
                            Dim svcA As Decimal = If(IsDBNull(rh("NetAmount")), 0D, Convert.ToDecimal(rh("NetAmount")))

                            Dim svcR As Action(Of String, Integer) = Sub(v As String, a As Integer)
                                                                         Dim c As PdfPCell = PhraseCell(New Phrase(v, New iTextSharp.text.Font(bfBase, 8)), a)
                                                                         c.Border = 0
                                                                         c.PaddingTop = 2
                                                                         table3.AddCell(c)
                                                                     End Sub
                            svcR(svcN, Element.ALIGN_LEFT)
                            svcR(svcHsn, Element.ALIGN_LEFT)
                            svcR(svcV.ToString("N2"), Element.ALIGN_LEFT)
                            svcR(svcA.ToString("N2"), Element.ALIGN_LEFT)
                        Next
                    End If
                End If
            Catch exdepds As Exception
                hasSvc = False
            End Try
            Dim rightTbl As New PdfPTable(1)
            rightTbl.WidthPercentage = 100.0F
            ' A blank BillMode prints as CREDIT; any other mode is upper-cased.
            Dim orderTypeCell As PdfPCell = PhraseCell(New Phrase("Issue Mode : " & If(String.IsNullOrWhiteSpace(header.BillMode), "CREDIT", header.BillMode.ToUpper()), New iTextSharp.text.Font(bfBase, 8.5F)), Element.ALIGN_LEFT)
            orderTypeCell.Border = 0
            orderTypeCell.PaddingBottom = 4
            rightTbl.AddCell(orderTypeCell)
            Dim serviceDetailsCell As New PdfPCell()
            serviceDetailsCell.Border = 0
            ' Rowspan 7 must equal the number of label/value rows added on the right. Those are
            ' taxable, one IGST row or a CGST and SGST pair, total value, round off, final amount,
            ' and then two or one padding rows, giving 1+1+1+1+1+2 or 1+2+1+1+1+1 = 7 either way.
            serviceDetailsCell.Rowspan = 7
            serviceDetailsCell.PaddingRight = 10
            serviceDetailsCell.VerticalAlignment = Element.ALIGN_TOP
            serviceDetailsCell.AddElement(rightTbl)

            If hasSvc AndAlso table3 IsNot Nothing Then
                Dim sp As New Paragraph(" ") With {
                    .SpacingBefore = 5.0F
                }
                serviceDetailsCell.AddElement(sp)
                serviceDetailsCell.AddElement(table3)
            End If
            oTbl.AddCell(serviceDetailsCell)
            Dim totalRowHeight As Single = 14.5F

            ' displayTaxable feeds the Total Value row. It is TaxableValue as given, unless that
            ' is zero and TotalAmount is not, in which case it is TotalAmount − RoundOff. Example:
            ' a TotalAmount of 10,000 with RoundOff 0.40 gives 9,999.60.
            Dim displayTaxable As Decimal = header.TaxableValue
            If displayTaxable = 0 AndAlso header.TotalAmount <> 0 Then
                displayTaxable = header.TotalAmount - header.RoundOff
            End If
            Dim hdrrf As PdfPCell = PhraseCell(New Phrase("Taxable Amount", New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_RIGHT)
            hdrrf.MinimumHeight = totalRowHeight
            oTbl.AddCell(hdrrf)

            ' This row prints header.TaxableValue directly, not displayTaxable.
            hdrrf = PhraseCell(New Phrase(header.TaxableValue.ToString("N2"), New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_RIGHT)
            hdrrf.MinimumHeight = totalRowHeight
            oTbl.AddCell(hdrrf)
            ' isOut is True when the customer GSTIN is present and does not start with "32", or
            ' when the state code is non-empty and is not "32". It chooses the single IGST row
            ' over the CGST/SGST pair, decides how a row rate is split, and adds one padding row.
            Dim isOut As Boolean = (Not String.IsNullOrEmpty(header.CustomerGstin) AndAlso Not header.CustomerGstin.StartsWith("32")) OrElse (Not String.IsNullOrEmpty(header.CustomerStateCode) AndAlso header.CustomerStateCode <> "32" AndAlso header.CustomerStateCode <> "")
            ' The category for the rate lookup is BillCategory, else CategoryName, else the first
            ' row's item name.
            Dim catName As String = If(Not String.IsNullOrWhiteSpace(header.BillCategory), header.BillCategory, header.CategoryName)
            If String.IsNullOrWhiteSpace(catName) AndAlso rows IsNot Nothing AndAlso rows.Count > 0 Then
                catName = rows(0).Name
            End If

            Dim catRates = DataCache.GetCategoryGstRates(catName)
            ' A header percentage above zero is used as it is. Otherwise the cached category rate
            ' is used, with Item1, Item2 and Item3 feeding CGST, SGST and IGST respectively.
            Dim dcgs As Decimal = If(header.CgstPer > 0, header.CgstPer, catRates.Item1)
            Dim dsgs As Decimal = If(header.SgstPer > 0, header.SgstPer, catRates.Item2)
            Dim digs As Decimal = If(header.IgstPer > 0, header.IgstPer, catRates.Item3)
            ' A positive row GstRate overrides both sources. The first such row's rate becomes the
            ' IGST rate, or is halved into CGST and SGST. Example: 3 gives CGST 1.5% and SGST
            ' 1.5%, and the "0.##" format prints 3 as "3" and 1.50 as "1.5".
            If rows IsNot Nothing AndAlso rows.Any(Function(r) r.GstRate > 0) Then
                Dim gstRate = rows.First(Function(r) r.GstRate > 0).GstRate
                If isOut Then
                    digs = gstRate
                Else
                    dcgs = gstRate / 2
                    dsgs = gstRate / 2
                End If
            End If
            ' The tax rows use grey text, which sets them apart from the black rows above and
            ' below.
            Dim taxFont As New iTextSharp.text.Font(bfBoldCour, 9, iTextSharp.text.Font.NORMAL, BaseColor.GRAY)
            If isOut Then
                hdrrf = PhraseCell(New Phrase($"IGST {digs.ToString("0.##")}%", taxFont), Element.ALIGN_RIGHT)
                hdrrf.MinimumHeight = totalRowHeight
                oTbl.AddCell(hdrrf)
                Dim igstVal As Decimal = 0
                hdrrf = PhraseCell(New Phrase(igstVal.ToString("N2"), taxFont), Element.ALIGN_RIGHT)
                hdrrf.MinimumHeight = totalRowHeight
                oTbl.AddCell(hdrrf)
            Else
                Dim cTxt As String = $"CGST {dcgs.ToString("0.##")}%"
                Dim sTxt As String = $"SGST {dsgs.ToString("0.##")}%"
                hdrrf = PhraseCell(New Phrase(cTxt, taxFont), Element.ALIGN_RIGHT)
                hdrrf.MinimumHeight = totalRowHeight
                oTbl.AddCell(hdrrf)
                Dim cgstAmt As Decimal = 0
                hdrrf = PhraseCell(New Phrase(cgstAmt.ToString("N2"), taxFont), Element.ALIGN_RIGHT)
                hdrrf.MinimumHeight = totalRowHeight
                oTbl.AddCell(hdrrf)
                hdrrf = PhraseCell(New Phrase(sTxt, taxFont), Element.ALIGN_RIGHT)
                hdrrf.MinimumHeight = totalRowHeight
                oTbl.AddCell(hdrrf)
                Dim sgstAmt As Decimal = 0
                hdrrf = PhraseCell(New Phrase(sgstAmt.ToString("N2"), taxFont), Element.ALIGN_RIGHT)
                hdrrf.MinimumHeight = totalRowHeight
                oTbl.AddCell(hdrrf)
            End If
            hdrrf = PhraseCell(New Phrase("Total Value", New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_RIGHT)
            hdrrf.MinimumHeight = totalRowHeight
            oTbl.AddCell(hdrrf)

            hdrrf = PhraseCell(New Phrase(displayTaxable.ToString("N2"), New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_RIGHT)
            hdrrf.MinimumHeight = totalRowHeight
            oTbl.AddCell(hdrrf)

            hdrrf = PhraseCell(New Phrase("Round off", New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_RIGHT)
            hdrrf.MinimumHeight = totalRowHeight
            oTbl.AddCell(hdrrf)

            hdrrf = PhraseCell(New Phrase(header.RoundOff.ToString("N2"), New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_RIGHT)
            hdrrf.MinimumHeight = totalRowHeight
            oTbl.AddCell(hdrrf)
            hdrrf = PhraseCell(New Phrase("Final Amount", New iTextSharp.text.Font(bfBoldCour, 10)), Element.ALIGN_RIGHT)
            hdrrf.MinimumHeight = 16
            hdrrf.VerticalAlignment = Element.ALIGN_MIDDLE
            oTbl.AddCell(hdrrf)

            ' NoWrap keeps the amount and rupee sign on one line within the 110-point value
            ' column.
            hdrrf = PhraseCell(New Phrase("₹ " & header.TotalAmount.ToString("N2"), New iTextSharp.text.Font(bfBoldCour, 10)), Element.ALIGN_RIGHT)
            hdrrf.MinimumHeight = 16
            hdrrf.NoWrap = True
            hdrrf.VerticalAlignment = Element.ALIGN_MIDDLE
            oTbl.AddCell(hdrrf)

            ' Padding that brings the right side to exactly the seven rows the left cell spans.
            Dim extraRowsCount As Integer = If(isOut, 2, 1)
            For j As Integer = 1 To extraRowsCount
                hdrrf = PhraseCell(New Phrase("", New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_RIGHT)
                hdrrf.MinimumHeight = 13
                oTbl.AddCell(hdrrf)

                hdrrf = PhraseCell(New Phrase("", New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_RIGHT)
                hdrrf.MinimumHeight = 13
                oTbl.AddCell(hdrrf)
            Next

            ' The amount in words comes from AmountToWords for TotalAmount, not for the taxable
            ' value.
            Dim cWrds As PdfPCell = PhraseCell(New Phrase(AmountToWords(header.TotalAmount), New iTextSharp.text.Font(bfBase, 9)), Element.ALIGN_LEFT)
            cWrds.Border = 0
            cWrds.MinimumHeight = 16
            cWrds.VerticalAlignment = Element.ALIGN_BOTTOM
            cWrds.PaddingBottom = 2
            oTbl.AddCell(cWrds)
            ' Two empty borderless cells complete the three-column words row.
            hdrrf = PhraseCell(New Phrase("", New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_RIGHT)
            hdrrf.MinimumHeight = 16
            hdrrf.Border = 0
            oTbl.AddCell(hdrrf)
            hdrrf = PhraseCell(New Phrase("", New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_RIGHT)
            hdrrf.MinimumHeight = 16
            hdrrf.Border = 0
            oTbl.AddCell(hdrrf)
            ' start6 = 822 − 572 + 10 = 260, on the grey rule at offset 572.
            Dim start6 As Single = doc.Top - 572 + fSize

            oTbl.WriteSelectedRows(0, -1, 40, start6, writer.DirectContent)
            ' The receiver's acknowledgement goes on the left and the branch's signing block on
            ' the right, in rows 16, 36 and 14 points high.
            Dim confirmTable As New PdfPTable(2)
            confirmTable.SetWidths({380.0F, 135.0F})
            confirmTable.HorizontalAlignment = Element.ALIGN_LEFT
            confirmTable.TotalWidth = 515.0F
            confirmTable.LockedWidth = True
            confirmTable.SpacingBefore = 2
            confirmTable.SpacingAfter = 3
            Dim cellQQ1 As PdfPCell = PhraseCell(New Phrase("Acknowledgement: Received the above mentioned items in good condition for manufacturing / job work.", New iTextSharp.text.Font(bfItali, 8)), Element.ALIGN_LEFT)
            cellQQ1.FixedHeight = 16
            cellQQ1.PaddingTop = 2
            confirmTable.AddCell(cellQQ1)
            ' cname is empty when no branch name was read, which prints just "For ".
            Dim cellQQ2 As PdfPCell = PhraseCell(New Phrase($"For {cname.ToUpper()}", New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_RIGHT)

            cellQQ2.FixedHeight = 16
            cellQQ2.PaddingTop = 2
            confirmTable.AddCell(cellQQ2)
            Dim cellQQ3 As PdfPCell = PhraseCell(New Phrase(" ", New iTextSharp.text.Font(bfItali, 10)), Element.ALIGN_LEFT)
            cellQQ3.FixedHeight = 36
            confirmTable.AddCell(cellQQ3)
            Dim leftS1Path As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sign1.png")
            Dim signCell As PdfPCell
            ' The signature comes first from the decoded branch or category image, then from
            ' Sign1.png beside the application, and otherwise a blank cell is used. An image that
            ' fails here also yields a blank cell.
            If sigImage IsNot Nothing Then
                Try
                    ' Scaled to fit within 100 × 34 while keeping its proportions, so it fits
                    ' inside the 36-point cell.
                    sigImage.ScaleToFit(100, 34)
                    sigImage.Alignment = Element.ALIGN_RIGHT
                    signCell = New PdfPCell(sigImage)
                    signCell.Border = 0
                    signCell.HorizontalAlignment = Element.ALIGN_RIGHT
                    signCell.VerticalAlignment = Element.ALIGN_MIDDLE
                Catch
                    signCell = PhraseCell(New Phrase(" ", New iTextSharp.text.Font(bfBase, 9)), Element.ALIGN_RIGHT)
                End Try
            ElseIf IO.File.Exists(leftS1Path) Then
                Try
                    Dim e_img As iTextSharp.text.Image = iTextSharp.text.Image.GetInstance(leftS1Path)
                    e_img.ScaleToFit(100, 34)
                    e_img.Alignment = Element.ALIGN_RIGHT
                    signCell = New PdfPCell(e_img)
                    signCell.Border = 0
                    signCell.HorizontalAlignment = Element.ALIGN_RIGHT
                    signCell.VerticalAlignment = Element.ALIGN_MIDDLE
                Catch
                    signCell = PhraseCell(New Phrase(" ", New iTextSharp.text.Font(bfBase, 9)), Element.ALIGN_RIGHT)
                End Try
            Else
                signCell = PhraseCell(New Phrase(" ", New iTextSharp.text.Font(bfBase, 9)), Element.ALIGN_RIGHT)
            End If
            signCell.FixedHeight = 36
            confirmTable.AddCell(signCell)
            Dim msgCell As PdfPCell = PhraseCell(New Phrase("Signature of Receiver", New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_LEFT)
            msgCell.FixedHeight = 14
            confirmTable.AddCell(msgCell)

            Dim cellQQ4 As PdfPCell = PhraseCell(New Phrase("Authorised Signatory", New iTextSharp.text.Font(bfBoldCour, 9)), Element.ALIGN_RIGHT)
            cellQQ4.FixedHeight = 14
            confirmTable.AddCell(cellQQ4)
            ' start7 = 822 − 700 + 10 = 132, two points below the grey rule at offset 698 (y 134).
            Dim start7 As Single = doc.Top - 700 + fSize
            confirmTable.WriteSelectedRows(0, -1, 40, start7, writer.DirectContent)
            Dim footerTable As New PdfPTable(1)
            footerTable.SetWidths({515.0F})
            footerTable.HorizontalAlignment = Element.ALIGN_LEFT
            footerTable.TotalWidth = 515.0F
            footerTable.LockedWidth = True
            footerTable.SpacingBefore = 2
            footerTable.SpacingAfter = 3
            Dim fnttComp As New iTextSharp.text.Font(bfBase, 8, iTextSharp.text.Font.NORMAL, BaseColor.DarkGray)
            Dim cFootr As PdfPCell = PhraseCell(New Phrase("This is a computer generated delivery challan and does not require original signature", fnttComp), Element.ALIGN_CENTER)
            footerTable.AddCell(cFootr)
            ' start8 = 822 − 779 + 10 = 53, just under the light rule at offset 775 (y 57).
            Dim start8 As Single = doc.Top - 779 + fSize
            footerTable.WriteSelectedRows(0, -1, 40, start8, writer.DirectContent)
            ' The rules are drawn after the tables, at the same offsets as the blocks they border:
            ' 217 for the address headings, 320 for the item headings, 345 for the first item row,
            ' 551 for totals, 572 for the summary, 698 for signatures and 775 for the footer.
            DrawLine(writer, 40, doc.Top - 217 + fSize, doc.PageSize.Width - 40, doc.Top - 217 + fSize, BaseColor.BLACK)
            DrawLine(writer, 40, doc.Top - 320 + fSize, doc.PageSize.Width - 40, doc.Top - 320 + fSize, BaseColor.GRAY)
            DrawLine(writer, 40, doc.Top - 345 + fSize, doc.PageSize.Width - 40, doc.Top - 345 + fSize, BaseColor.GRAY)
            DrawLine(writer, 40, doc.Top - 551 + fSize, doc.PageSize.Width - 40, doc.Top - 551 + fSize, BaseColor.GRAY)
            DrawLine(writer, 40, doc.Top - 572 + fSize, doc.PageSize.Width - 40, doc.Top - 572 + fSize, BaseColor.GRAY)
            DrawLine(writer, 40, doc.Top - 698 + fSize, doc.PageSize.Width - 40, doc.Top - 698 + fSize, BaseColor.GRAY)
            DrawLine(writer, 40, doc.Top - 775 + fSize, doc.PageSize.Width - 40, doc.Top - 775 + fSize, BaseColor.LightGray)
            ' Closing finishes the PDF. Nothing may be written to the direct content after this
            ' call.
            doc.Close()
        End Using
    End Sub
    ''' <summary>
    ''' The shared cell factory returns a borderless, vertically centred cell with 2-point padding.
    ''' Callers set only the horizontal alignment here and adjust height or borders afterwards.
    ''' </summary>
    Private Shared Function PhraseCell(phrase As Phrase, align As Integer) As PdfPCell
        Dim c As New PdfPCell(phrase) With {
            .Border = PdfPCell.NO_BORDER,
            .HorizontalAlignment = align,
            .VerticalAlignment = Element.ALIGN_MIDDLE,
                .Padding = 2
        }
        Return c
    End Function
    ''' <summary>
    ''' Saves and restores the graphics state around the stroke, so the colour and the 0.5-point
    ''' width do not carry over to later drawing on the same content.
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

    ''' <summary>
    ''' Delegates entirely to General_fn.AmountToWords. The renderer calls it for the final amount.
    ''' </summary>
    Public Shared Function AmountToWords(amount As Decimal) As String
        Return General_fn.AmountToWords(amount)
    End Function

    ''' <summary>
    ''' Returns True once a file has been written. It returns False for a Nothing payload or for any
    ''' exception, including errors from the renderer, so Print can skip printing.
    ''' </summary>
    Public Function GeneratePdf(outputPath As String, data As InvoicePrintData) As Boolean Implements IInvoiceTemplate.GeneratePdf
        Try
            If data IsNot Nothing Then
                ' Issue-typed data takes priority, and only when both the header and the rows are
                ' issue types. Otherwise control falls through to the sales path.
                Dim issHdr As IssueHeaderData = TryCast(data.OriginalSalesHeader, IssueHeaderData)
                Dim issRws As List(Of IssueRowData) = TryCast(data.OriginalSalesRows, List(Of IssueRowData))
                If issHdr IsNot Nothing AndAlso issRws IsNot Nothing Then
                    GenerateVoucher(outputPath, issHdr, issRws)
                    Return True
                End If
                Dim salHdr As SalesHeaderData = TryCast(data.OriginalSalesHeader, SalesHeaderData)
                Dim salRws As List(Of SalesRowData) = TryCast(data.OriginalSalesRows, List(Of SalesRowData))
                ' A missing header is built from the generic parts. The company id becomes the
                ' branch id, a missing customer gives "CUSTOMER", and a missing invoice gives
                ' "ISS-001" with today's date as dd-MM-yyyy. The title "Issue Voucher" still
                ' prints as "Delivery Challan". data.Company is read without a check, so if it is
                ' Nothing the Catch returns False.
                If salHdr Is Nothing Then
                    salHdr = New SalesHeaderData With {
                        .BranchId = data.Company.CompanyId,
                        .CustomerName = If(data.Customer IsNot Nothing, data.Customer.CustomerName, "CUSTOMER"),
                        .CustomerAddress = If(data.Customer IsNot Nothing, data.Customer.AddressLine1, ""),
                        .CustomerAddress1 = If(data.Customer IsNot Nothing, data.Customer.AddressLine1, ""),
                        .CustomerGstin = If(data.Customer IsNot Nothing, data.Customer.Gstin, ""),
                        .BillNo = If(data.Invoice IsNot Nothing, data.Invoice.InvoiceNo, "ISS-001"),
                        .BillDate = If(data.Invoice IsNot Nothing, data.Invoice.InvoiceDate.ToString("dd-MM-yyyy"), DateTime.Today.ToString("dd-MM-yyyy")),
                        .TranDate = If(data.Invoice IsNot Nothing, data.Invoice.InvoiceDate.ToString("dd-MM-yyyy"), DateTime.Today.ToString("dd-MM-yyyy")),
                        .TaxableValue = If(data.Totals IsNot Nothing, data.Totals.TaxableAmount, 0),
                        .CgstAmount = If(data.Totals IsNot Nothing, data.Totals.TotalCgst, 0),
                        .SgstAmount = If(data.Totals IsNot Nothing, data.Totals.TotalSgst, 0),
                        .IgstAmount = If(data.Totals IsNot Nothing, data.Totals.TotalIgst, 0),
                        .TotalAmount = If(data.Totals IsNot Nothing, data.Totals.GrandTotal, 0),
                        .DocumentTitle = "Issue Voucher",
                        .Remarks = "ORIGINAL FOR RECIPIENT",
                        .BillCategory = If(data.Invoice IsNot Nothing, data.Invoice.CategoryName, ""),
                        .CategoryName = If(data.Invoice IsNot Nothing, data.Invoice.CategoryName, "")
                    }
                End If
                ' Rows built here set no diamond weight, diamond amount or GstRate. The diamond
                ' layout then appears only for names containing DIAMOND, and the tax percentages
                ' come from the header or the category.
                If salRws Is Nothing Then
                    salRws = New List(Of SalesRowData)
                    If data.Items IsNot Nothing Then
                        For Each itm In data.Items
                            salRws.Add(New SalesRowData With {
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
                GenerateVoucher(outputPath, salHdr, salRws)
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes to a file in the temp folder named with the current time to the second. The file is
    ''' sent to the printer only when GeneratePdf returns True.
    ''' </summary>
    Public Sub Print(data As InvoicePrintData) Implements IInvoiceTemplate.Print
        Dim tempPath As String = IO.Path.Combine(IO.Path.GetTempPath(), $"IssueVoucher_{DateTime.Now:yyyyMMdd_HHmmss}.pdf")
        If GeneratePdf(tempPath, data) Then
            PrinterSettingsManager.PrintPdfDocument(tempPath)
        End If
    End Sub
End Class

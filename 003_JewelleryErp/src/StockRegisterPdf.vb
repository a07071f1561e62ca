' Builds a landscape Stock Register PDF with iTextSharp from a view model's register rows, with
' one block of pages per transaction date. GenerateReport first gathers the branch header text and
' a logo and hands them to a page-event helper. It then derives a column-width list from the
' diamond, add-weight and refined-gold flags. Every row builder below repeats that same flag
' logic, so each one emits exactly as many columns as the width list holds. Rows are grouped by
' date, split into pages of sixteen slots, and framed by opening or brought-forward rows above and
' by total or carried-forward rows below.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO

''' <summary>
''' All members are Shared, so the class keeps no state between calls. Fonts, flags and widths are
''' built per call inside GenerateReport and passed down to the private row builders as arguments.
''' </summary>
Public Class StockRegisterPdf

    Public Shared Sub GenerateReport(ByVal outputPath As String, ByVal dsReport As DataSet, ByVal fromDate As Date, ByVal toDate As Date, Optional ByVal showZero As Boolean = True)
    End Sub

    ''' <summary>
    ''' Generates the Stock Register PDF using the grouped RegisterList from the ViewModel.
    ''' </summary>
    Public Shared Sub GenerateReport(ByVal outputPath As String, ByVal vm As StockRegisterViewModel)

        ' 1. Load Branch Header Info
        Dim branchName As String = ""
        ' Each header string starts empty and stays empty if the branch lookup below fails or
        ' lacks the column, so the page header simply omits that part. Only the branch name gets a
        ' fallback.
        Dim branchAddress1 As String = ""
        Dim branchAddress2 As String = ""
        Dim branchGstin As String = ""
        Dim logoBytes As Byte() = Nothing

        Try
            ' When vm is Nothing the lookup is asked for branch 0. Every column read below is
            ' guarded by Columns.Contains and IsDBNull, so a row missing some columns still yields
            ' the others. Any exception in this block is swallowed and leaves the defaults.
            Dim row As DataRow = BranchHelper.GetBranchRow(If(vm IsNot Nothing, vm.SelectedBranchId, 0))
            If row IsNot Nothing Then
                ' The name is trimmed and upper-cased for the header. A DBNull or absent column
                ' leaves it empty, which triggers the company fallback further down.
                branchName = If(row.Table.Columns.Contains("BranchName") AndAlso Not IsDBNull(row("BranchName")), row("BranchName").ToString().Trim().ToUpper(), "")

                ' Address Lines
                Dim addressParts As New List(Of String)
                ' Address1 and Address2 share one header line. Blank or whitespace parts are
                ' skipped so no stray separators appear.
                If row.Table.Columns.Contains("Address1") AndAlso Not IsDBNull(row("Address1")) AndAlso Not String.IsNullOrWhiteSpace(row("Address1").ToString()) Then
                    addressParts.Add(row("Address1").ToString().Trim())
                End If
                If row.Table.Columns.Contains("Address2") AndAlso Not IsDBNull(row("Address2")) AndAlso Not String.IsNullOrWhiteSpace(row("Address2").ToString()) Then
                    addressParts.Add(row("Address2").ToString().Trim())
                End If
                ' With both parts present, "a" and "b" join as "A, B". With only one present the
                ' line holds just that part, and with neither it is an empty string.
                branchAddress1 = String.Join(", ", addressParts).ToUpper()

                Dim address2Parts As New List(Of String)
                ' The second header line collects Address3 and a combined state line, joined the
                ' same way.
                If row.Table.Columns.Contains("Address3") AndAlso Not IsDBNull(row("Address3")) AndAlso Not String.IsNullOrWhiteSpace(row("Address3").ToString()) Then
                    address2Parts.Add(row("Address3").ToString().Trim())
                End If
                Dim stateVal As String = If(row.Table.Columns.Contains("State") AndAlso Not IsDBNull(row("State")), row("State").ToString().Trim().ToUpper(), "")
                Dim stateCodeVal As String = If(row.Table.Columns.Contains("StateCode") AndAlso Not IsDBNull(row("StateCode")), row("StateCode").ToString().Trim(), "")

                ' The state line is added when either the state or the state code exists. State
                ' "x" with code "7" gives "STATE : X, STATE CODE 7". A code with no state still
                ' yields "STATE : , STATE CODE 7", and a state with no code drops the code part.
                If Not String.IsNullOrEmpty(stateVal) OrElse Not String.IsNullOrEmpty(stateCodeVal) Then
                    Dim stateLine As String = "STATE : " & stateVal
                    If Not String.IsNullOrEmpty(stateCodeVal) Then stateLine &= ", STATE CODE " & stateCodeVal
                    address2Parts.Add(stateLine)
                End If
                branchAddress2 = String.Join(", ", address2Parts).ToUpper()

                ' The GSTIN label is built only when a value exists, so an empty GSTIN leaves
                ' branchGstin blank rather than printing a bare label.
                Dim gstinVal As String = If(row.Table.Columns.Contains("GSTIN") AndAlso Not IsDBNull(row("GSTIN")), row("GSTIN").ToString().Trim(), "")
                If Not String.IsNullOrEmpty(gstinVal) Then
                    branchGstin = "GSTIN : " & gstinVal.ToUpper()
                End If

                ' The logo column holds Base64 text. A decode failure is caught here, so the
                ' header fields already read are kept and logoBytes stays Nothing.
                If row.Table.Columns.Contains("LogoBase64") AndAlso Not IsDBNull(row("LogoBase64")) AndAlso Not String.IsNullOrWhiteSpace(row("LogoBase64").ToString()) Then
                    Try
                        logoBytes = Convert.FromBase64String(row("LogoBase64").ToString().Trim())
                    Catch ex As Exception
                        ' ignore
                    End Try
                End If
            End If
        Catch ex As Exception
            ' ignore
        End Try

        ' A missing or failed branch lookup leaves the name blank. The current company name from
        ' the database helper, upper-cased, is used instead.
        If String.IsNullOrWhiteSpace(branchName) Then
            branchName = GarsaVia.DBHelper.CurrentCompany.ToUpper()
        End If

        ' Try to replace company logo with the selected Register logo if available
        Try
            ' When a matching register logo is found, it overrides the branch logo set above. With
            ' no register name selected this block does nothing and the branch logo stands.
            Dim registerNameSel As String = If(vm IsNot Nothing, vm.SelectedRegisterName, "")
            If Not String.IsNullOrWhiteSpace(registerNameSel) Then
                If DataCache.CategoriesTable IsNot Nothing Then
                    ' Single quotes are doubled so the name can sit inside a DataTable filter
                    ' literal; a name such as A'B becomes 'A''B'. The same name is matched against
                    ' both RegisterName and CategoryName, and only the first matching row is used.
                    Dim rows() As DataRow = DataCache.CategoriesTable.Select(String.Format("RegisterName = '{0}' OR CategoryName = '{1}'", registerNameSel.Trim().Replace("'", "''"), registerNameSel.Trim().Replace("'", "''")))
                    ' The cached category table must contain a LogoBase64 column with non-blank
                    ' text; otherwise the branch logo is kept.
                    If rows.Length > 0 AndAlso rows(0).Table.Columns.Contains("LogoBase64") AndAlso Not IsDBNull(rows(0)("LogoBase64")) AndAlso Not String.IsNullOrWhiteSpace(rows(0)("LogoBase64").ToString()) Then
                        Dim b64 As String = rows(0)("LogoBase64").ToString().Trim()
                        If Not String.IsNullOrEmpty(b64) Then
                            ' If this decode throws, the assignment never happens. The outer Catch
                            ' swallows the error and logoBytes keeps whatever the branch lookup
                            ' produced.
                            logoBytes = Convert.FromBase64String(b64)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' ignore
        End Try

        ' 2. Identify Material Type
        Dim isRefinedGold As Boolean = vm.IsRefinedGold

        ' From here on vm is read without a Nothing check, so a view model must be supplied. These
        ' flags decide which optional columns exist in every table on every page.
        Dim hasDiamond As Boolean = vm.HasDiamond
        Dim hasAddWeight As Boolean = vm.HasAddWeight
        ' A register name containing MANUFACTURING in any letter case, such as "Gold Manufacturing
        ' Register", sets this flag. It only changes the label of the first residue column in the
        ' headers.
        Dim isManufacturing As Boolean = (vm IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(vm.SelectedRegisterName) AndAlso vm.SelectedRegisterName.Trim().ToUpper().Contains("MANUFACTURING"))

        ' Setup PDF
        Dim doc As New Document(PageSize.A4.Rotate(), 15, 15, 112, 20) ' Top margin increased for header
        ' FileMode.Create replaces any existing file at outputPath. The stream stays open until
        ' the document and writer are closed at the end of either path below.
        Dim stream As New FileStream(outputPath, FileMode.Create)
        ' GetInstance binds the writer to the document, so content added to doc is written to this
        ' stream.
        Dim writer As PdfWriter = PdfWriter.GetInstance(doc, stream)

        ' Register Title
        Dim titleText As String = If(Not String.IsNullOrEmpty(vm.SelectedRegisterName), vm.SelectedRegisterName, "Stock Register")
        ' The text is lowered before ToTitleCase because ToTitleCase leaves words that are
        ' entirely upper case unchanged. "STOCK REGISTER" therefore becomes "Stock Register", and
        ' an empty register name falls back to that same title.
        Dim registerTitle As String = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(titleText.ToLower())
        ' The helper receives everything the page header needs in one object, and all of it is
        ' gathered before doc.Open. StartPageNo defaults to 1 when there is no view model.
        Dim pageEvent As New StockRegisterPageEventHelper With {
            .RegisterTitle = registerTitle,
            .BranchName = branchName,
            .BranchAddress1 = branchAddress1,
            .BranchAddress2 = branchAddress2,
            .BranchGstin = branchGstin,
            .LogoBytes = logoBytes,
            .StartPageNo = If(vm IsNot Nothing, vm.StartPageNo, 1)
        }
        ' The page event is attached before doc.Open so it is already in place when the first page
        ' starts.
        writer.PageEvent = pageEvent

        ' Content can only be added after Open. The landscape A4 size and the margins given above
        ' apply from the first page onward.
        doc.Open()

        ' Fonts
        Dim baseFontBold As BaseFont = BaseFont.CreateFont(BaseFont.HELVETICA_BOLD, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
        ' Both base fonts are the standard Helvetica faces with CP1252 encoding and are not
        ' embedded, so the viewer supplies the glyphs.
        Dim baseFontRegular As BaseFont = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
        ' Table text is 6 points. The widest layout, with all three flags set, has 22 columns
        ' across the landscape page.
        Dim fontTableHeader As New Font(baseFontBold, 6, Font.NORMAL, BaseColor.BLACK)
        Dim fontTableCell As New Font(baseFontRegular, 6, Font.NORMAL, BaseColor.BLACK)

        ' Additional fonts for Opening Balance Row
        Dim fontOpeningBalance As New Font(baseFontBold, 6, Font.NORMAL, BaseColor.BLACK)
        ' The 8-point fonts are used only for the Branch and Date line above each table.
        Dim fontLabelSmall As New Font(baseFontBold, 8, Font.NORMAL, BaseColor.BLACK)
        Dim fontValueSmall As New Font(baseFontRegular, 8, Font.NORMAL, BaseColor.BLACK)

        ' 3. Use the grouped list from ViewModel
        Dim allData As List(Of StockRegisterRow) = vm.RegisterList.Where(Function(r) r.RowType = "TRANSACTION").ToList()

        ' Determine Branch Name for Display
        Dim displayBranchName As String = "All Branches"
        ' "All Branches" is shown when no branch is selected (id 0 or less) or the branch list is
        ' missing. A selected id that matches no row also keeps that default. The filter is a
        ' plain numeric comparison on BranchId.
        If vm.SelectedBranchId > 0 AndAlso vm.BranchesList IsNot Nothing Then
            Dim bRows() As DataRow = vm.BranchesList.Select("BranchId = " & vm.SelectedBranchId)
            If bRows.Length > 0 Then
                displayBranchName = bRows(0)("BranchName").ToString()
            End If
        End If

        ' Calculate Columns Count based on dynamic headers
        Dim totalCols As Integer
        ' Widths are relative proportions that SetWidths scales to the table's 100 percent width.
        ' Their count fixes totalCols, and every row builder must add exactly that many columns
        ' per row, or later cells shift into the wrong columns.
        Dim widths As New List(Of Single)

        ' Define columns
        widths.Add(3) ' Sl
        ' With diamonds each weight group gains stone and diamond carat columns. Without add
        ' weight or residue this branch yields 1 + 6 + 6 + 4 = 17 columns.
        If hasDiamond Then
            ' RECEIPT: Party(17), VoucherNo(10), GRS(7), S.ct(6), D.ct(6), NetWt(7)
            widths.Add(17) ' Party
            widths.Add(10) ' Voucher
            widths.Add(7)  ' Grs
            widths.Add(6)  ' S.ct
            widths.Add(6)  ' D.ct
            ' Add weight inserts one column before Net Wt in each of the receipt, issue and
            ' balance groups, three columns in total. The row builders place their Add Wt cell at
            ' the same position.
            If hasAddWeight Then
                widths.Add(6)  ' Add Wt
            End If
            widths.Add(7)  ' Net Wt
            ' ISSUE: Party(17), VoucherNo(10), GRS(7), S.ct(6), D.ct(6), NetWt(7)
            widths.Add(17) ' Party
            widths.Add(10) ' Voucher
            widths.Add(7)  ' Grs
            widths.Add(6)  ' S.ct
            widths.Add(6)  ' D.ct
            If hasAddWeight Then
                widths.Add(6)  ' Add Wt
            End If
            widths.Add(7)  ' Net Wt
            ' The two residue columns sit after the issue Net Wt and before the balance group,
            ' which is why AddHeaders counts them inside the ISSUE span.
            If isRefinedGold Then
                ' RESIDUE: LossOnPurification(6), Diffr.(6)
                widths.Add(6)
                widths.Add(6)
            End If
            ' BALANCE: GRS(7), S.ct(6), D.ct(6), NetWt(7)
            widths.Add(7)
            widths.Add(6)
            widths.Add(6)
            If hasAddWeight Then
                widths.Add(6)
            End If
            widths.Add(7)
        Else
            ' RECEIPT: Party(22), VoucherNo(12), GRS(9), NetWt(9)
            widths.Add(22) ' Party
            widths.Add(12) ' Voucher
            widths.Add(9)  ' Grs
            ' Without diamonds, party and voucher get larger proportions (22 and 12, against 17
            ' and 10 in the diamond layout).
            If hasAddWeight Then
                widths.Add(8)  ' Add Wt
            End If
            widths.Add(9)  ' Net Wt
            ' ISSUE: Party(22), VoucherNo(12), GRS(9), NetWt(9)
            widths.Add(22) ' Party
            widths.Add(12) ' Voucher
            widths.Add(9)  ' Grs
            If hasAddWeight Then
                widths.Add(8)  ' Add Wt
            End If
            widths.Add(9)  ' Net Wt
            ' In this layout the residue pair is proportioned 8 and 9.
            If isRefinedGold Then
                ' RESIDUE: LossOnPurification(8), Diffr.(9)
                widths.Add(8)
                widths.Add(9)
            End If
            ' BALANCE: GRS(9), NetWt(9)
            widths.Add(9)
            If hasAddWeight Then
                widths.Add(8)
            End If
            widths.Add(9)
        End If
        ' Example: no diamond, with add weight and refined gold, gives 1 + 5 + 5 + 2 + 3 = 16
        ' columns. With all three flags on the count is 1 + 7 + 7 + 2 + 5 = 22.
        totalCols = widths.Count

        ' No transactions: print the Opening Balance for the From Date
        If allData.Count = 0 Then
            ' This path still prints one full page: a Branch and Date line for the From Date, the
            ' headers, the opening balance, sixteen blank slots and the three total rows. Receipt
            ' and issue totals are zero, and every balance column repeats the opening balance.
            Dim dateTable As New PdfPTable(2)
            dateTable.WidthPercentage = 100
            ' The info line splits 70 to 30, with the branch on the left and the date on the
            ' right, and it has no borders.
            dateTable.SetWidths(New Single() {70, 30})
            dateTable.SpacingAfter = 5

            Dim branchCell As New PdfPCell()
            branchCell.Border = 0
            Dim branchP As New Paragraph()
            branchP.Add(New Chunk("Branch: ", fontLabelSmall))
            branchP.Add(New Chunk(displayBranchName, fontValueSmall))
            branchCell.AddElement(branchP)
            dateTable.AddCell(branchCell)

            Dim dateCell As New PdfPCell()
            dateCell.Border = 0
            Dim dateP As New Paragraph()
            dateP.Alignment = Element.ALIGN_RIGHT
            dateP.Add(New Chunk("Date: ", fontLabelSmall))
            ' With no transactions the only date available is vm.FromDate, formatted as
            ' day/month/year.
            dateP.Add(New Chunk(vm.FromDate.ToString("dd/MM/yyyy"), fontValueSmall))
            dateCell.AddElement(dateP)
            dateTable.AddCell(dateCell)

            doc.Add(dateTable)

            Dim table As New PdfPTable(totalCols)
            table.WidthPercentage = 100
            table.SetWidths(widths.ToArray())
            ' HeaderRows = 2 makes both header rows repeat if iText has to split the table across
            ' pages.
            table.HeaderRows = 2

            AddHeaders(table, fontTableHeader, isRefinedGold, hasDiamond, hasAddWeight, isManufacturing)

            ' Use vm.OpeningBalance... to print the Opening Balance row
            AddOpeningBalanceRow(table, vm.OpeningBalanceGross, vm.OpeningBalanceStwt, vm.OpeningBalanceDct, vm.OpeningBalanceNet, fontOpeningBalance, isRefinedGold, hasDiamond, hasAddWeight)

            ' Add 16 empty rows below Opening Balance
            For i As Integer = 0 To 15
                ' These sixteen blank slots match the sixteen-row page size used for dated pages,
                ' so an empty register prints as a page with no entries.
                AddEmptyRow(table, fontTableCell, isRefinedGold, hasDiamond, hasAddWeight)
            Next

            ' Add Daily Total row
            AddDailyTotalRow(table, 0D, 0D, 0D, 0D, 0D, 0D, 0D, 0D, 0D, 0D, vm.OpeningBalanceGross, vm.OpeningBalanceStwt, vm.OpeningBalanceDct, vm.OpeningBalanceNet, fontOpeningBalance, isRefinedGold, hasDiamond, hasAddWeight)

            ' Add Yearly Total row
            AddYearlyTotalRow(table, 0D, 0D, 0D, 0D, 0D, 0D, 0D, 0D, 0D, 0D, vm.OpeningBalanceGross, vm.OpeningBalanceStwt, vm.OpeningBalanceDct, vm.OpeningBalanceNet, fontOpeningBalance, isRefinedGold, hasDiamond, hasAddWeight)

            ' Add Closing Balance row
            AddClosingBalanceRow(table, 0D, 0D, 0D, 0D, 0D, 0D, 0D, 0D, 0D, 0D, vm.OpeningBalanceGross, vm.OpeningBalanceStwt, vm.OpeningBalanceDct, vm.OpeningBalanceNet, fontOpeningBalance, isRefinedGold, hasDiamond, hasAddWeight)

            ' The table is added once it is complete. Closing the document first lets the writer
            ' finish the file before the stream is closed.
            doc.Add(table)
            doc.Close()
            writer.Close()
            stream.Close()
            ' Returning here skips the date grouping below; all three objects are already closed.
            Return
        End If

        ' Group by Date
        Dim groupedByDate = allData.GroupBy(Function(r) If(r.TrDate.HasValue, r.TrDate.Value.Date, Date.MinValue)).OrderBy(Function(g) g.Key).ToList()

        ' Rows above are grouped by calendar date with the time dropped, and rows without a date
        ' fall into a Date.MinValue group that sorts first. isFirstPage stops an extra page break
        ' before the very first chunk, since the document already starts on a page.
        Dim isFirstPage As Boolean = True

        ' Each date produces one or more pages of its own; rows from different dates never share a
        ' page.
        For Each dateGroup In groupedByDate
            Dim currentDate As Date = dateGroup.Key
            Dim rowsForDate As List(Of StockRegisterRow) = dateGroup.ToList()

            ' Re-number Sl per Date
            Dim dailySl As Integer = 1
            ' Serial numbers restart at 1 for every date, in the order the rows appear for that
            ' date. The printed Sl comes from this assignment, not from any value the row carried
            ' before.
            For Each r In rowsForDate
                r.Sl = dailySl
                dailySl += 1
            Next

            ' Determine Opening Balance for THIS Date
            Dim dayOpeningGross As Decimal = vm.OpeningBalanceGross
            ' These default to the register's opening balance, which applies when the day's first
            ' row is also the first transaction overall.
            Dim dayOpeningStwt As Decimal = vm.OpeningBalanceStwt
            Dim dayOpeningDct As Decimal = vm.OpeningBalanceDct
            Dim dayOpeningNet As Decimal = vm.OpeningBalanceNet

            ' Find previous row in global list
            Dim first As StockRegisterRow = rowsForDate(0)
            ' The position is looked up in the full transaction list, not the day's list, so the
            ' previous day's last balance carries into this day. Example: if the day starts at
            ' index 12, the opening figures are the balance columns of the row at index 11; at
            ' index 0 the defaults stand.
            Dim firstIdx As Integer = allData.IndexOf(first)
            If firstIdx > 0 Then
                dayOpeningGross = allData(firstIdx - 1).BalanceGrossWt
                dayOpeningStwt = allData(firstIdx - 1).BalanceStwt
                dayOpeningDct = allData(firstIdx - 1).BalanceDct
                dayOpeningNet = allData(firstIdx - 1).BalanceNetWt
            End If

            ' Totals for the day
            Dim recGross As Decimal = rowsForDate.Sum(Function(r) r.ReceiptGrossWt)
            Dim recStwt As Decimal = rowsForDate.Sum(Function(r) r.ReceiptStwt)
            Dim recDct As Decimal = rowsForDate.Sum(Function(r) r.ReceiptDct)
            Dim recNet As Decimal = rowsForDate.Sum(Function(r) r.ReceiptNetWt)

            ' Daily totals are plain sums over this date's rows, zeros included. The issue sums
            ' mirror the receipt sums.
            Dim issGross As Decimal = rowsForDate.Sum(Function(r) r.IssueGrossWt)
            Dim issStwt As Decimal = rowsForDate.Sum(Function(r) r.IssueStwt)
            Dim issDct As Decimal = rowsForDate.Sum(Function(r) r.IssueDct)
            Dim issNet As Decimal = rowsForDate.Sum(Function(r) r.IssueNetWt)

            ' Loss and difference are summed even when the residue columns are hidden; they only
            ' print when isRefinedGold is set. Difference can be negative, so the daily sum can
            ' fall below zero.
            Dim sumLoss As Decimal = rowsForDate.Sum(Function(r) r.LossOnPurification)
            Dim sumDiff As Decimal = rowsForDate.Sum(Function(r) r.DifferenceInWeight)

            ' Cumulative totals up to the end of this date
            Dim lastRow As StockRegisterRow = rowsForDate.Last()
            ' Cumulative totals cover every transaction from the start of allData up to and
            ' including the day's last row. Example: if that row sits at index 6, Take(7) sums
            ' indexes 0 to 6, so the yearly figures grow from one date to the next.
            Dim lastIdx As Integer = allData.IndexOf(lastRow)
            Dim yearRecGross As Decimal = allData.Take(lastIdx + 1).Sum(Function(r) r.ReceiptGrossWt)
            Dim yearRecStwt As Decimal = allData.Take(lastIdx + 1).Sum(Function(r) r.ReceiptStwt)
            Dim yearRecDct As Decimal = allData.Take(lastIdx + 1).Sum(Function(r) r.ReceiptDct)
            Dim yearRecNet As Decimal = allData.Take(lastIdx + 1).Sum(Function(r) r.ReceiptNetWt)
            Dim yearIssGross As Decimal = allData.Take(lastIdx + 1).Sum(Function(r) r.IssueGrossWt)
            Dim yearIssStwt As Decimal = allData.Take(lastIdx + 1).Sum(Function(r) r.IssueStwt)
            Dim yearIssDct As Decimal = allData.Take(lastIdx + 1).Sum(Function(r) r.IssueDct)
            Dim yearIssNet As Decimal = allData.Take(lastIdx + 1).Sum(Function(r) r.IssueNetWt)
            Dim yearLoss As Decimal = allData.Take(lastIdx + 1).Sum(Function(r) r.LossOnPurification)
            Dim yearDiff As Decimal = allData.Take(lastIdx + 1).Sum(Function(r) r.DifferenceInWeight)

            ' The balance after the day is read from the day's last row, not recomputed from the
            ' sums. All three total rows print this balance.
            Dim postDayBalanceGross As Decimal = lastRow.BalanceGrossWt
            Dim postDayBalanceStwt As Decimal = lastRow.BalanceStwt
            Dim postDayBalanceDct As Decimal = lastRow.BalanceDct
            Dim postDayBalanceNet As Decimal = lastRow.BalanceNetWt

            ' Chunk these rows into page chunks (max 16 rows)
            Dim rowList As List(Of StockRegisterRow) = rowsForDate
            ' The number of pages for a date is the row count divided by 16, rounded up, and never
            ' fewer than 1. Example: 35 rows give ceil(2.1875) = 3 chunks holding rows 0-15, 16-31
            ' and 32-34, and the last chunk is padded with 13 blank slots.
            Dim totalChunks As Integer = Math.Max(1, CInt(Math.Ceiling(rowList.Count / 16.0)))

            For chunkIdx As Integer = 0 To totalChunks - 1

                ' NewPage is skipped only for the very first chunk of the document. Every later
                ' chunk, including the first chunk of each new date, starts on a fresh page.
                If Not isFirstPage Then
                    doc.NewPage()
                End If
                isFirstPage = False

                ' --- Header: Branch name (left) + Date (right, repeated on every page) ---
                Dim dateTable As New PdfPTable(2)
                ' The Branch and Date line is rebuilt for every chunk, so each page shows its date
                ' even when a day spans several pages.
                dateTable.WidthPercentage = 100
                dateTable.SetWidths(New Single() {70, 30})
                dateTable.SpacingAfter = 5

                Dim branchCell As New PdfPCell()
                branchCell.Border = 0
                Dim branchP As New Paragraph()
                branchP.Add(New Chunk("Branch: ", fontLabelSmall))
                branchP.Add(New Chunk(displayBranchName, fontValueSmall))
                branchCell.AddElement(branchP)
                dateTable.AddCell(branchCell)

                Dim dateCell As New PdfPCell()
                dateCell.Border = 0
                Dim dateP As New Paragraph()
                dateP.Alignment = Element.ALIGN_RIGHT
                dateP.Add(New Chunk("Date: ", fontLabelSmall))
                ' The printed date is the group key, so rows without a date print the
                ' Date.MinValue date.
                dateP.Add(New Chunk(currentDate.ToString("dd/MM/yyyy"), fontValueSmall))
                dateCell.AddElement(dateP)
                dateTable.AddCell(dateCell)

                doc.Add(dateTable)

                ' --- Table ---
                Dim table As New PdfPTable(totalCols)
                table.WidthPercentage = 100
                table.SetWidths(widths.ToArray())
                ' The table gets the same width list and the same two header rows on every page.
                table.HeaderRows = 2

                AddHeaders(table, fontTableHeader, isRefinedGold, hasDiamond, hasAddWeight, isManufacturing)

                ' row a (Opening Balance)
                If chunkIdx = 0 Then
                    ' Only the first page of a date shows the day's opening balance. Later pages
                    ' of that date show the balance carried over from the previous page instead.
                    AddOpeningBalanceRow(table, dayOpeningGross, dayOpeningStwt, dayOpeningDct, dayOpeningNet, fontOpeningBalance, isRefinedGold, hasDiamond, hasAddWeight)
                Else
                    ' row b (Brought Forward)
                    Dim prevRow As StockRegisterRow = rowList(chunkIdx * 16 - 1)
                    ' The brought-forward figures are the balance of the last row on the previous
                    ' page. Example: on chunk 1 the index is 1 × 16 − 1 = 15, the day's sixteenth
                    ' row.
                    AddBroughtForwardRow(table, prevRow.BalanceGrossWt, prevRow.BalanceStwt, prevRow.BalanceDct, prevRow.BalanceNetWt, fontOpeningBalance, isRefinedGold, hasDiamond, hasAddWeight)
                End If

                ' rows 1 to n
                For rowIdx As Integer = 0 To 15
                    ' Each page always has sixteen slots. Slot rowIdx on chunk chunkIdx maps to
                    ' row chunkIdx × 16 + rowIdx of the day, so chunk 2, slot 3 shows row 35.
                    Dim globalIdx As Integer = (chunkIdx * 16) + rowIdx
                    If globalIdx < rowList.Count Then
                        Dim rowData As StockRegisterRow = rowList(globalIdx)
                        AddTransactionRow(table, rowData, fontTableCell, isRefinedGold, hasDiamond, hasAddWeight)
                    Else
                        ' Slots past the last row are filled with blank rows, so every page keeps
                        ' the same number of body rows.
                        AddEmptyRow(table, fontTableCell, isRefinedGold, hasDiamond, hasAddWeight)
                    End If
                Next

                ' rows d, e, f
                If chunkIdx = totalChunks - 1 Then
                    ' row d (Daily Total)
                    AddDailyTotalRow(table, recGross, recStwt, recDct, recNet, issGross, issStwt, issDct, issNet, sumLoss, sumDiff, postDayBalanceGross, postDayBalanceStwt, postDayBalanceDct, postDayBalanceNet, fontOpeningBalance, isRefinedGold, hasDiamond, hasAddWeight)

                    ' row e (Yearly Total)
                    AddYearlyTotalRow(table, yearRecGross, yearRecStwt, yearRecDct, yearRecNet, yearIssGross, yearIssStwt, yearIssDct, yearIssNet, yearLoss, yearDiff, postDayBalanceGross, postDayBalanceStwt, postDayBalanceDct, postDayBalanceNet, fontOpeningBalance, isRefinedGold, hasDiamond, hasAddWeight)

                    ' row f (Closing Balance)
                    AddClosingBalanceRow(table, yearRecGross, yearRecStwt, yearRecDct, yearRecNet, yearIssGross, yearIssStwt, yearIssDct, yearIssNet, yearLoss, yearDiff, postDayBalanceGross, postDayBalanceStwt, postDayBalanceDct, postDayBalanceNet, fontOpeningBalance, isRefinedGold, hasDiamond, hasAddWeight)
                Else
                    ' row c (Carried Forward)
                    Dim lastGlobalRow As StockRegisterRow = rowList((chunkIdx + 1) * 16 - 1)
                    ' On a non-final page the carried-forward balance comes from the last row on
                    ' this page, at index (chunkIdx + 1) × 16 − 1. It equals the brought-forward
                    ' figure on the next page. That index always exists because a non-final chunk
                    ' is full. The final page of a date instead gets the daily, yearly and closing
                    ' rows, and the yearly and closing rows receive the same cumulative figures.
                    AddCarriedForwardRow(table, lastGlobalRow.BalanceGrossWt, lastGlobalRow.BalanceStwt, lastGlobalRow.BalanceDct, lastGlobalRow.BalanceNetWt, fontOpeningBalance, isRefinedGold, hasDiamond, hasAddWeight)

                    ' Add 2 empty rows
                    AddSpacerRow(table, totalCols)
                    ' The carried-forward row plus two spacer rows make three rows, the same as
                    ' the three total rows on a final page. Every page therefore holds 1 + 16 + 3
                    ' = 20 body rows.
                    AddSpacerRow(table, totalCols)
                End If

                ' Each chunk is its own PdfPTable, added to the document whole.
                doc.Add(table)
            Next
        Next

        ' The close order matches the empty path: document, then writer, then file stream.
        doc.Close()
        writer.Close()
        stream.Close()

    End Sub

    ''' <summary>
    ''' Writes the two header rows. Sl spans both rows, RECEIPT, ISSUE and BALANCE span their groups
    ''' on the first row, and the second row holds one label per column. The spans use the same
    ''' flags as the width list, and the ISSUE span includes the two residue columns. Example:
    ''' diamond, add weight and refined gold give spans 7, 9 and 5, plus Sl, for 22 columns.
    ''' </summary>
    Private Shared Sub AddHeaders(ByVal table As PdfPTable, ByVal fontTableHeader As Font, ByVal isRefinedGold As Boolean, ByVal hasDiamond As Boolean, ByVal hasAddWeight As Boolean, Optional ByVal isManufacturing As Boolean = False)
        ' Group Headers with background shade
        ' Receipt: Name, Voucher No, [Weight columns: 2 or 4] + Add Wt
        Dim receiptColSpan As Integer = 2 + (If(hasDiamond, 4, 2) + If(hasAddWeight, 1, 0))
        ' Issue: Name, Voucher No, [Weight columns: 2 or 4] + Add Wt + (2 if refined else 0)
        Dim issueColSpan As Integer = 2 + (If(hasDiamond, 4, 2) + If(hasAddWeight, 1, 0)) + (If(isRefinedGold, 2, 0))
        ' Balance: [Weight columns: 2 or 4] + Add Wt
        Dim balanceColSpan As Integer = If(hasDiamond, 4, 2) + If(hasAddWeight, 1, 0)

        ' Alignment codes follow iText's Element constants: 0 is left, 1 centre and 2 right. Sl
        ' passes 1 and spans two rows, so the second header row has no cell of its own for it.
        AddHeaderCell(table, "Sl", fontTableHeader, 1, 2, 1)
        AddHeaderCell(table, "RECEIPT", fontTableHeader, receiptColSpan, 1)
        AddHeaderCell(table, "ISSUE", fontTableHeader, issueColSpan, 1)
        AddHeaderCell(table, "BALANCE", fontTableHeader, balanceColSpan, 1)

        ' Sub Headers (row 2) for RECEIPT
        AddHeaderCell(table, "Artisians/Dealers/ Sellers Name", fontTableHeader, 1, 1, 0) ' Left aligned
        ' Because Sl fills its column on the second row through its row span, the second row
        ' starts directly with the receipt party label.
        AddHeaderCell(table, "Receipt Sale Voucher No", fontTableHeader, 1, 1, 0) ' Left aligned

        ' Weight sub-headers for RECEIPT
        AddHeaderCell(table, "Grs.wt", fontTableHeader, 1, 1, 2) ' Right aligned
        ' The sub-header order here must match AddTransactionRow and the width list: Grs, then
        ' S.ct and D.ct, then Add Wt, then Net.
        If hasDiamond Then
            AddHeaderCell(table, "S.ct", fontTableHeader, 1, 1, 2) ' Right aligned
            AddHeaderCell(table, "D.ct", fontTableHeader, 1, 1, 2) ' Right aligned
        End If
        If hasAddWeight Then
            AddHeaderCell(table, "Add Wt", fontTableHeader, 1, 1, 2)
        End If
        AddHeaderCell(table, "Net.wt", fontTableHeader, 1, 1, 2) ' Right aligned

        ' Sub Headers (row 2) for ISSUE
        AddHeaderCell(table, "Dealers/Purchasers Details", fontTableHeader, 1, 1, 0) ' Left aligned
        AddHeaderCell(table, "Issue/Sale Voucher No", fontTableHeader, 1, 1, 0) ' Left aligned

        ' Weight sub-headers for ISSUE
        AddHeaderCell(table, "Grs.wt", fontTableHeader, 1, 1, 2) ' Right aligned
        If hasDiamond Then
            AddHeaderCell(table, "S.ct", fontTableHeader, 1, 1, 2) ' Right aligned
            AddHeaderCell(table, "D.ct", fontTableHeader, 1, 1, 2) ' Right aligned
        End If
        If hasAddWeight Then
            AddHeaderCell(table, "Add Wt", fontTableHeader, 1, 1, 2)
        End If
        AddHeaderCell(table, "Net.wt", fontTableHeader, 1, 1, 2) ' Right aligned

        ' Residue sub-headers (row 2)
        If isRefinedGold Then
            ' The first residue label depends on whether the register is a manufacturing register.
            ' The values beneath it come from the same LossOnPurification field either way.
            Dim lbl As String = If(isManufacturing, "Loss of manufacturing", "Loss On Purification")
            AddHeaderCell(table, lbl, fontTableHeader, 1, 1, 2)
            AddHeaderCell(table, "Difference in Weight", fontTableHeader, 1, 1, 2)
        End If

        ' Weight sub-headers for BALANCE
        AddHeaderCell(table, "Grs.wt", fontTableHeader, 1, 1, 2) ' Right aligned
        ' The balance sub-headers follow the same order as the receipt and issue groups.
        If hasDiamond Then
            AddHeaderCell(table, "S.ct", fontTableHeader, 1, 1, 2) ' Right aligned
            AddHeaderCell(table, "D.ct", fontTableHeader, 1, 1, 2) ' Right aligned
        End If
        If hasAddWeight Then
            AddHeaderCell(table, "Add Wt", fontTableHeader, 1, 1, 2)
        End If
        AddHeaderCell(table, "Net.wt", fontTableHeader, 1, 1, 2) ' Right aligned
    End Sub

    ''' <summary>
    ''' Writes a row whose label fills the Sl, receipt and issue columns, residue columns included,
    ''' leaving only the balance group for figures. The opening, brought-forward and carried-forward
    ''' builders differ only in their label text. Numeric figures print with three decimals, zeros
    ''' included.
    ''' </summary>
    Private Shared Sub AddOpeningBalanceRow(ByVal table As PdfPTable, ByVal gross As Decimal, ByVal stwt As Decimal, ByVal dct As Decimal, ByVal net As Decimal, ByVal cellFont As Font, ByVal isRefinedGold As Boolean, ByVal hasDiamond As Boolean, ByVal hasAddWeight As Boolean)
        Dim receiptColSpan As Integer = 2 + (If(hasDiamond, 4, 2) + If(hasAddWeight, 1, 0))
        Dim issueColSpan As Integer = 2 + (If(hasDiamond, 4, 2) + If(hasAddWeight, 1, 0)) + (If(isRefinedGold, 2, 0))
        ' Label spans the Sl column plus the RECEIPT and ISSUE groups
        Dim colsBeforeBalance As Integer = 1 + receiptColSpan + issueColSpan

        ' OPENING BALANCE label spanning all preceding columns
        Dim labelCell As New PdfPCell(New Phrase("OPENING BALANCE", cellFont))
        ' Example: with no diamond, no add weight and no refined gold the label spans 1 + 4 + 4 =
        ' 9 columns, and gross and net then make the 11 the table expects.
        labelCell.Colspan = colsBeforeBalance
        labelCell.HorizontalAlignment = 0 ' Left
        ' The value 5 is iText's Element.ALIGN_MIDDLE, and the 0 above is ALIGN_LEFT.
        labelCell.VerticalAlignment = 5 ' Middle
        labelCell.Padding = 3
        ' An 18-point minimum height matches the transaction and blank rows, so rows of every kind
        ' share one height unless text wraps.
        labelCell.MinimumHeight = 18
        labelCell.BorderColor = BaseColor.LightGray
        table.AddCell(labelCell)

        ' Gross weight cell
        Dim grossCell As New PdfPCell(New Phrase(gross.ToString("F3"), cellFont))
        grossCell.HorizontalAlignment = Element.ALIGN_RIGHT
        grossCell.VerticalAlignment = 5
        grossCell.BorderColor = BaseColor.LightGray
        grossCell.Padding = 3
        grossCell.MinimumHeight = 18
        table.AddCell(grossCell)

        ' Stone and diamond weights; the Add Wt column stays blank
        If hasDiamond Then
            ' Stone and diamond carats print only in diamond layouts, matching the S.ct and D.ct
            ' balance columns.
            Dim stwtCell As New PdfPCell(New Phrase(stwt.ToString("F3"), cellFont))
            stwtCell.HorizontalAlignment = Element.ALIGN_RIGHT
            stwtCell.VerticalAlignment = 5
            stwtCell.BorderColor = BaseColor.LightGray
            stwtCell.Padding = 3
            stwtCell.MinimumHeight = 18
            table.AddCell(stwtCell)


            Dim dctCell As New PdfPCell(New Phrase(dct.ToString("F3"), cellFont))
            dctCell.HorizontalAlignment = Element.ALIGN_RIGHT
            dctCell.VerticalAlignment = 5
            dctCell.BorderColor = BaseColor.LightGray
            dctCell.Padding = 3
            dctCell.MinimumHeight = 18
            table.AddCell(dctCell)
        End If
        If hasAddWeight Then
            ' The Add Wt balance cell is left blank but still added, because skipping it would
            ' leave the row one column short.
            Dim addWtCellOp As New PdfPCell(New Phrase("", cellFont))
            addWtCellOp.BorderColor = BaseColor.LightGray
            addWtCellOp.Padding = 3
            addWtCellOp.MinimumHeight = 18
            table.AddCell(addWtCellOp)
        End If

        ' Net weight cell
        Dim netCell As New PdfPCell(New Phrase(net.ToString("F3"), cellFont))
        netCell.HorizontalAlignment = Element.ALIGN_RIGHT
        netCell.VerticalAlignment = 5
        netCell.BorderColor = BaseColor.LightGray
        netCell.Padding = 3
        netCell.MinimumHeight = 18
        table.AddCell(netCell)
    End Sub

    ''' <summary>
    ''' Uses the same layout as the opening row, labelled BROUGHT FORWARD. The caller passes the
    ''' balance of the last row on the previous page of the same date.
    ''' </summary>
    Private Shared Sub AddBroughtForwardRow(ByVal table As PdfPTable, ByVal gross As Decimal, ByVal stwt As Decimal, ByVal dct As Decimal, ByVal net As Decimal, ByVal cellFont As Font, ByVal isRefinedGold As Boolean, ByVal hasDiamond As Boolean, ByVal hasAddWeight As Boolean)
        Dim receiptColSpan As Integer = 2 + (If(hasDiamond, 4, 2) + If(hasAddWeight, 1, 0))
        Dim issueColSpan As Integer = 2 + (If(hasDiamond, 4, 2) + If(hasAddWeight, 1, 0)) + (If(isRefinedGold, 2, 0))
        Dim colsBeforeBalance As Integer = 1 + receiptColSpan + issueColSpan

        Dim labelCell As New PdfPCell(New Phrase("BROUGHT FORWARD", cellFont))
        labelCell.Colspan = colsBeforeBalance
        labelCell.HorizontalAlignment = 0
        labelCell.VerticalAlignment = 5
        labelCell.Padding = 3
        labelCell.MinimumHeight = 18
        labelCell.BorderColor = BaseColor.LightGray
        table.AddCell(labelCell)

        ' Gross weight cell
        Dim grossCell As New PdfPCell(New Phrase(gross.ToString("F3"), cellFont))
        grossCell.HorizontalAlignment = Element.ALIGN_RIGHT
        grossCell.VerticalAlignment = 5
        grossCell.BorderColor = BaseColor.LightGray
        grossCell.Padding = 3
        grossCell.MinimumHeight = 18
        table.AddCell(grossCell)

        If hasDiamond Then
            ' STWT
            Dim stwtCell As New PdfPCell(New Phrase(stwt.ToString("F3"), cellFont))
            stwtCell.HorizontalAlignment = Element.ALIGN_RIGHT
            stwtCell.VerticalAlignment = 5
            stwtCell.BorderColor = BaseColor.LightGray
            stwtCell.Padding = 3
            stwtCell.MinimumHeight = 18
            table.AddCell(stwtCell)

            ' DCT
            Dim dctCell As New PdfPCell(New Phrase(dct.ToString("F3"), cellFont))
            dctCell.HorizontalAlignment = Element.ALIGN_RIGHT
            dctCell.VerticalAlignment = 5
            dctCell.BorderColor = BaseColor.LightGray
            dctCell.Padding = 3
            dctCell.MinimumHeight = 18
            table.AddCell(dctCell)
        End If

        If hasAddWeight Then
            Dim addWtCellBf As New PdfPCell(New Phrase("", cellFont))
            addWtCellBf.BorderColor = BaseColor.LightGray
            addWtCellBf.Padding = 3
            addWtCellBf.MinimumHeight = 18
            table.AddCell(addWtCellBf)
        End If

        ' Net weight cell
        Dim netCell As New PdfPCell(New Phrase(net.ToString("F3"), cellFont))
        netCell.HorizontalAlignment = Element.ALIGN_RIGHT
        netCell.VerticalAlignment = 5
        netCell.BorderColor = BaseColor.LightGray
        netCell.Padding = 3
        netCell.MinimumHeight = 18
        table.AddCell(netCell)
    End Sub

    ''' <summary>
    ''' Uses the same layout again, labelled CARRIED FORWARD. The caller passes the balance of the
    ''' last row on the current page, which equals the next page's brought-forward figures.
    ''' </summary>
    Private Shared Sub AddCarriedForwardRow(ByVal table As PdfPTable, ByVal gross As Decimal, ByVal stwt As Decimal, ByVal dct As Decimal, ByVal net As Decimal, ByVal cellFont As Font, ByVal isRefinedGold As Boolean, ByVal hasDiamond As Boolean, ByVal hasAddWeight As Boolean)
        Dim receiptColSpan As Integer = 2 + (If(hasDiamond, 4, 2) + If(hasAddWeight, 1, 0))
        Dim issueColSpan As Integer = 2 + (If(hasDiamond, 4, 2) + If(hasAddWeight, 1, 0)) + (If(isRefinedGold, 2, 0))
        Dim colsBeforeBalance As Integer = 1 + receiptColSpan + issueColSpan

        Dim labelCell As New PdfPCell(New Phrase("CARRIED FORWARD", cellFont))
        labelCell.Colspan = colsBeforeBalance
        labelCell.HorizontalAlignment = 0
        labelCell.VerticalAlignment = 5
        labelCell.Padding = 3
        labelCell.MinimumHeight = 18
        labelCell.BorderColor = BaseColor.LightGray
        table.AddCell(labelCell)

        ' Gross weight cell
        Dim grossCell As New PdfPCell(New Phrase(gross.ToString("F3"), cellFont))
        grossCell.HorizontalAlignment = Element.ALIGN_RIGHT
        grossCell.VerticalAlignment = 5
        grossCell.BorderColor = BaseColor.LightGray
        grossCell.Padding = 3
        grossCell.MinimumHeight = 18
        table.AddCell(grossCell)

        If hasDiamond Then
            ' STWT
            Dim stwtCell As New PdfPCell(New Phrase(stwt.ToString("F3"), cellFont))
            stwtCell.HorizontalAlignment = Element.ALIGN_RIGHT
            stwtCell.VerticalAlignment = 5
            stwtCell.BorderColor = BaseColor.LightGray
            stwtCell.Padding = 3
            stwtCell.MinimumHeight = 18
            table.AddCell(stwtCell)

            ' DCT
            Dim dctCell As New PdfPCell(New Phrase(dct.ToString("F3"), cellFont))
            dctCell.HorizontalAlignment = Element.ALIGN_RIGHT
            dctCell.VerticalAlignment = 5
            dctCell.BorderColor = BaseColor.LightGray
            dctCell.Padding = 3
            dctCell.MinimumHeight = 18
            table.AddCell(dctCell)
        End If

        If hasAddWeight Then
            Dim addWtCellCf As New PdfPCell(New Phrase("", cellFont))
            addWtCellCf.BorderColor = BaseColor.LightGray
            addWtCellCf.Padding = 3
            addWtCellCf.MinimumHeight = 18
            table.AddCell(addWtCellCf)
        End If

        ' Net weight cell
        Dim netCell As New PdfPCell(New Phrase(net.ToString("F3"), cellFont))
        netCell.HorizontalAlignment = Element.ALIGN_RIGHT
        netCell.VerticalAlignment = 5
        netCell.BorderColor = BaseColor.LightGray
        netCell.Padding = 3
        netCell.MinimumHeight = 18
        table.AddCell(netCell)
    End Sub

    ''' <summary>
    ''' Adds one empty cell spanning every column, 18 points tall, used as padding under the
    ''' carried-forward row.
    ''' </summary>
    Private Shared Sub AddSpacerRow(ByVal table As PdfPTable, ByVal totalCols As Integer)
        ' The font is created on each call rather than passed in; it only applies to the empty
        ' phrase.
        Dim spacerFont As New Font(BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED), 6)
        Dim emptyCell As New PdfPCell(New Phrase("", spacerFont))
        emptyCell.Colspan = totalCols
        emptyCell.MinimumHeight = 18
        emptyCell.BorderColor = BaseColor.LightGray
        table.AddCell(emptyCell)
    End Sub

    ''' <summary>
    ''' Writes one transaction in the same column order as the headers. Receipt and issue weights
    ''' print only when greater than zero, so a receipt-only row shows a blank issue side. Party and
    ''' voucher values that are Nothing or empty print as blanks. Balance gross, stone, diamond and
    ''' net print with three decimals, including zero and negative values.
    ''' </summary>
    Private Shared Sub AddTransactionRow(ByVal table As PdfPTable, ByVal row As StockRegisterRow, ByVal cellFont As Font, ByVal isRefinedGold As Boolean, ByVal hasDiamond As Boolean, ByVal hasAddWeight As Boolean)
        ' Sl
        AddCell(table, row.Sl.ToString(), cellFont, 1)

        ' Receipt: Party Name, Voucher No, Grs.wt, S.ct, D.ct, Add Wt, Net.wt
        AddCell(table, If(String.IsNullOrEmpty(row.ReceiptParty), "", row.ReceiptParty), cellFont, 0)
        ' The last argument is the alignment code: 0 left for text, 2 right for weights, 1 centre
        ' for Sl.
        AddCell(table, If(String.IsNullOrEmpty(row.ReceiptVoucherNo), "", row.ReceiptVoucherNo), cellFont, 0)
        ' Example: a gross weight of 12.5 prints as "12.500"; 0 or a negative value prints as an
        ' empty cell.
        AddCell(table, If(row.ReceiptGrossWt > 0, row.ReceiptGrossWt.ToString("F3"), ""), cellFont, 2)
        If hasDiamond Then
            AddCell(table, If(row.ReceiptStwt > 0, row.ReceiptStwt.ToString("F3"), ""), cellFont, 2)
            AddCell(table, If(row.ReceiptDct > 0, row.ReceiptDct.ToString("F3"), ""), cellFont, 2)
        End If
        If hasAddWeight Then
            AddCell(table, If(row.ReceiptAddWt > 0, row.ReceiptAddWt.ToString("F3"), ""), cellFont, 2)
        End If
        AddCell(table, If(row.ReceiptNetWt > 0, row.ReceiptNetWt.ToString("F3"), ""), cellFont, 2)

        ' Issue: Party Name, Voucher No, Grs.wt, S.ct, D.ct, Add Wt, Net.wt
        AddCell(table, If(String.IsNullOrEmpty(row.IssueParty), "", row.IssueParty), cellFont, 0)
        AddCell(table, If(String.IsNullOrEmpty(row.IssueVoucherNo), "", row.IssueVoucherNo), cellFont, 0)
        AddCell(table, If(row.IssueGrossWt > 0, row.IssueGrossWt.ToString("F3"), ""), cellFont, 2)
        If hasDiamond Then
            AddCell(table, If(row.IssueStwt > 0, row.IssueStwt.ToString("F3"), ""), cellFont, 2)
            AddCell(table, If(row.IssueDct > 0, row.IssueDct.ToString("F3"), ""), cellFont, 2)
        End If
        If hasAddWeight Then
            AddCell(table, If(row.IssueAddWt > 0, row.IssueAddWt.ToString("F3"), ""), cellFont, 2)
        End If
        AddCell(table, If(row.IssueNetWt > 0, row.IssueNetWt.ToString("F3"), ""), cellFont, 2)

        ' Residue (only if refined gold): Loss and Difference
        If isRefinedGold Then
            AddCell(table, If(row.LossOnPurification > 0, row.LossOnPurification.ToString("F3"), ""), cellFont, 2)
            ' Difference is shown whenever it is non-zero, including negative values
            AddCell(table, If(row.DifferenceInWeight <> 0, row.DifferenceInWeight.ToString("F3"), ""), cellFont, 2)
        End If

        ' Balance: Grs.wt, S.ct, D.ct, Add Wt, Net.wt
        AddCell(table, row.BalanceGrossWt.ToString("F3"), cellFont, 2)
        ' Unlike the receipt and issue sides, these balance columns are never blanked.
        If hasDiamond Then
            AddCell(table, row.BalanceStwt.ToString("F3"), cellFont, 2)
            AddCell(table, row.BalanceDct.ToString("F3"), cellFont, 2)
        End If
        If hasAddWeight Then
            ' The balance Add Wt is the one exception on the balance side: it is blanked when it
            ' is not above zero.
            AddCell(table, If(row.BalanceAddWt > 0, row.BalanceAddWt.ToString("F3"), ""), cellFont, 2)
        End If
        AddCell(table, row.BalanceNetWt.ToString("F3"), cellFont, 2)
    End Sub

    ''' <summary>
    ''' Writes a row of empty cells with the same count and alignments as AddTransactionRow for the
    ''' same flags, so a padded page keeps its grid.
    ''' </summary>
    Private Shared Sub AddEmptyRow(ByVal table As PdfPTable, ByVal cellFont As Font, ByVal isRefinedGold As Boolean, ByVal hasDiamond As Boolean, ByVal hasAddWeight As Boolean)
        ' Sl = 1
        AddCell(table, "", cellFont, 1)

        ' Receipt: Party(0), VoucherNo(0), Grs(2), [S.ct(2), D.ct(2)], [AddWt(2)], Net(2)
        AddCell(table, "", cellFont, 0)
        AddCell(table, "", cellFont, 0)
        AddCell(table, "", cellFont, 2)
        If hasDiamond Then
            AddCell(table, "", cellFont, 2)
            AddCell(table, "", cellFont, 2)
        End If
        If hasAddWeight Then
            AddCell(table, "", cellFont, 2)
        End If
        AddCell(table, "", cellFont, 2)

        ' Issue: Party(0), VoucherNo(0), Grs(2), [S.ct(2), D.ct(2)], [AddWt(2)], Net(2), [Loss(2), Diff(2) if refined]
        AddCell(table, "", cellFont, 0)
        AddCell(table, "", cellFont, 0)
        AddCell(table, "", cellFont, 2)
        If hasDiamond Then
            AddCell(table, "", cellFont, 2)
            AddCell(table, "", cellFont, 2)
        End If
        If hasAddWeight Then
            AddCell(table, "", cellFont, 2)
        End If
        AddCell(table, "", cellFont, 2)

        If isRefinedGold Then
            AddCell(table, "", cellFont, 2)
            AddCell(table, "", cellFont, 2)
        End If

        ' Balance: Grs(2), [S.ct(2), D.ct(2)], [AddWt(2)], Net(2)
        AddCell(table, "", cellFont, 2)
        If hasDiamond Then
            AddCell(table, "", cellFont, 2)
            AddCell(table, "", cellFont, 2)
        End If
        If hasAddWeight Then
            AddCell(table, "", cellFont, 2)
        End If
        AddCell(table, "", cellFont, 2)
    End Sub

    ''' <summary>
    ''' Writes the daily totals. The label spans Sl, party and voucher, followed by the receipt
    ''' weights, a blank two-column cell under the issue party and voucher, the issue weights, the
    ''' residue pair when refined, and the balance. Add Wt cells are blank in every group. Unlike
    ''' transaction rows, zero values print as 0.000.
    ''' </summary>
    Private Shared Sub AddDailyTotalRow(ByVal table As PdfPTable, _
                                 ByVal recGross As Decimal, ByVal recStwt As Decimal, ByVal recDct As Decimal, ByVal recNet As Decimal, _
                                 ByVal issGross As Decimal, ByVal issStwt As Decimal, ByVal issDct As Decimal, ByVal issNet As Decimal, _
                                 ByVal loss As Decimal, ByVal diff As Decimal, _
                                 ByVal gross As Decimal, ByVal stwt As Decimal, ByVal dct As Decimal, ByVal net As Decimal, _
                                 ByVal cellFont As Font, ByVal isRefinedGold As Boolean, ByVal hasDiamond As Boolean, ByVal hasAddWeight As Boolean)
        Dim labelCell As New PdfPCell(New Phrase("DAILY TOTAL", cellFont))
        ' Here the label covers only three columns, not the wide span of the opening row, because
        ' this row carries receipt and issue figures.
        labelCell.Colspan = 3 ' Sl, Party, Voucher
        labelCell.HorizontalAlignment = Element.ALIGN_LEFT
        labelCell.VerticalAlignment = Element.ALIGN_MIDDLE
        labelCell.Padding = 3
        labelCell.MinimumHeight = 18
        labelCell.BorderColor = BaseColor.LightGray
        table.AddCell(labelCell)

        ' Receipt Side
        Dim recGrossCell As New PdfPCell(New Phrase(recGross.ToString("F3"), cellFont))
        recGrossCell.HorizontalAlignment = Element.ALIGN_RIGHT
        recGrossCell.VerticalAlignment = Element.ALIGN_MIDDLE
        recGrossCell.BorderColor = BaseColor.LightGray
        recGrossCell.Padding = 3
        recGrossCell.MinimumHeight = 18
        table.AddCell(recGrossCell)
        If hasDiamond Then
            Dim recStwtCell As New PdfPCell(New Phrase(recStwt.ToString("F3"), cellFont))
            recStwtCell.HorizontalAlignment = Element.ALIGN_RIGHT
            recStwtCell.VerticalAlignment = Element.ALIGN_MIDDLE
            recStwtCell.BorderColor = BaseColor.LightGray
            recStwtCell.Padding = 3
            recStwtCell.MinimumHeight = 18
            table.AddCell(recStwtCell)
            Dim recDctCell As New PdfPCell(New Phrase(recDct.ToString("F3"), cellFont))
            recDctCell.HorizontalAlignment = Element.ALIGN_RIGHT
            recDctCell.VerticalAlignment = Element.ALIGN_MIDDLE
            recDctCell.BorderColor = BaseColor.LightGray
            recDctCell.Padding = 3
            recDctCell.MinimumHeight = 18
            table.AddCell(recDctCell)
        End If
        If hasAddWeight Then
            Dim addWtRecCell As New PdfPCell(New Phrase("", cellFont))
            addWtRecCell.BorderColor = BaseColor.LightGray
            addWtRecCell.Padding = 3
            addWtRecCell.MinimumHeight = 18
            table.AddCell(addWtRecCell)
        End If
        Dim recNetCell As New PdfPCell(New Phrase(recNet.ToString("F3"), cellFont))
        recNetCell.HorizontalAlignment = Element.ALIGN_RIGHT
        recNetCell.VerticalAlignment = Element.ALIGN_MIDDLE
        recNetCell.BorderColor = BaseColor.LightGray
        recNetCell.Padding = 3
        recNetCell.MinimumHeight = 18
        table.AddCell(recNetCell)

        ' Issue Side (Party and Voucher empty)
        Dim emptyPartyCell As New PdfPCell(New Phrase("", cellFont))
        ' This blank cell takes the issue party and voucher columns, keeping the issue weights
        ' under their headers.
        emptyPartyCell.Colspan = 2 ' Party and Voucher
        emptyPartyCell.BorderColor = BaseColor.LightGray
        emptyPartyCell.Padding = 3
        emptyPartyCell.MinimumHeight = 18
        table.AddCell(emptyPartyCell)

        Dim issGrossCell As New PdfPCell(New Phrase(issGross.ToString("F3"), cellFont))
        issGrossCell.HorizontalAlignment = Element.ALIGN_RIGHT
        issGrossCell.VerticalAlignment = Element.ALIGN_MIDDLE
        issGrossCell.BorderColor = BaseColor.LightGray
        issGrossCell.Padding = 3
        issGrossCell.MinimumHeight = 18
        table.AddCell(issGrossCell)
        If hasDiamond Then
            Dim issStwtCell As New PdfPCell(New Phrase(issStwt.ToString("F3"), cellFont))
            issStwtCell.HorizontalAlignment = Element.ALIGN_RIGHT
            issStwtCell.VerticalAlignment = Element.ALIGN_MIDDLE
            issStwtCell.BorderColor = BaseColor.LightGray
            issStwtCell.Padding = 3
            issStwtCell.MinimumHeight = 18
            table.AddCell(issStwtCell)
            Dim issDctCell As New PdfPCell(New Phrase(issDct.ToString("F3"), cellFont))
            issDctCell.HorizontalAlignment = Element.ALIGN_RIGHT
            issDctCell.VerticalAlignment = Element.ALIGN_MIDDLE
            issDctCell.BorderColor = BaseColor.LightGray
            issDctCell.Padding = 3
            issDctCell.MinimumHeight = 18
            table.AddCell(issDctCell)
        End If
        If hasAddWeight Then
            Dim addWtIssCell As New PdfPCell(New Phrase("", cellFont))
            addWtIssCell.BorderColor = BaseColor.LightGray
            addWtIssCell.Padding = 3
            addWtIssCell.MinimumHeight = 18
            table.AddCell(addWtIssCell)
        End If
        Dim issNetCell As New PdfPCell(New Phrase(issNet.ToString("F3"), cellFont))
        issNetCell.HorizontalAlignment = Element.ALIGN_RIGHT
        issNetCell.VerticalAlignment = Element.ALIGN_MIDDLE
        issNetCell.BorderColor = BaseColor.LightGray
        issNetCell.Padding = 3
        issNetCell.MinimumHeight = 18
        table.AddCell(issNetCell)

        ' The residue pair prints the summed loss and difference only in refined layouts;
        ' otherwise the values passed in are not shown.
        If isRefinedGold Then
            Dim lossCell As New PdfPCell(New Phrase(loss.ToString("F3"), cellFont))
            lossCell.HorizontalAlignment = Element.ALIGN_RIGHT
            lossCell.VerticalAlignment = Element.ALIGN_MIDDLE
            lossCell.BorderColor = BaseColor.LightGray
            lossCell.Padding = 3
            lossCell.MinimumHeight = 18
            table.AddCell(lossCell)

            Dim diffCell As New PdfPCell(New Phrase(diff.ToString("F3"), cellFont))
            diffCell.HorizontalAlignment = Element.ALIGN_RIGHT
            diffCell.VerticalAlignment = Element.ALIGN_MIDDLE
            diffCell.BorderColor = BaseColor.LightGray
            diffCell.Padding = 3
            diffCell.MinimumHeight = 18
            table.AddCell(diffCell)
        End If

        ' Balance Side
        Dim balGrossCell As New PdfPCell(New Phrase(gross.ToString("F3"), cellFont))
        ' Balance figures come from the caller: the day's closing balance on dated pages, or the
        ' opening balance when there are no transactions.
        balGrossCell.HorizontalAlignment = Element.ALIGN_RIGHT
        balGrossCell.VerticalAlignment = Element.ALIGN_MIDDLE
        balGrossCell.BorderColor = BaseColor.LightGray
        balGrossCell.Padding = 3
        balGrossCell.MinimumHeight = 18
        table.AddCell(balGrossCell)
        If hasDiamond Then
            Dim balStwtCell As New PdfPCell(New Phrase(stwt.ToString("F3"), cellFont))
            balStwtCell.HorizontalAlignment = Element.ALIGN_RIGHT
            balStwtCell.VerticalAlignment = Element.ALIGN_MIDDLE
            balStwtCell.BorderColor = BaseColor.LightGray
            balStwtCell.Padding = 3
            balStwtCell.MinimumHeight = 18
            table.AddCell(balStwtCell)
            Dim balDctCell As New PdfPCell(New Phrase(dct.ToString("F3"), cellFont))
            balDctCell.HorizontalAlignment = Element.ALIGN_RIGHT
            balDctCell.VerticalAlignment = Element.ALIGN_MIDDLE
            balDctCell.BorderColor = BaseColor.LightGray
            balDctCell.Padding = 3
            balDctCell.MinimumHeight = 18
            table.AddCell(balDctCell)
        End If
        If hasAddWeight Then
            Dim addWtBalCell As New PdfPCell(New Phrase("", cellFont))
            addWtBalCell.BorderColor = BaseColor.LightGray
            addWtBalCell.Padding = 3
            addWtBalCell.MinimumHeight = 18
            table.AddCell(addWtBalCell)
        End If
        Dim balNetCell As New PdfPCell(New Phrase(net.ToString("F3"), cellFont))
        balNetCell.HorizontalAlignment = Element.ALIGN_RIGHT
        balNetCell.VerticalAlignment = Element.ALIGN_MIDDLE
        balNetCell.BorderColor = BaseColor.LightGray
        balNetCell.Padding = 3
        balNetCell.MinimumHeight = 18
        table.AddCell(balNetCell)
    End Sub

    ''' <summary>
    ''' Uses the same layout as the daily total row, labelled YEARLY TOTAL. The caller passes
    ''' receipt, issue and residue sums from the first transaction through the end of the current
    ''' date, with the same post-day balance.
    ''' </summary>
    Private Shared Sub AddYearlyTotalRow(ByVal table As PdfPTable, _
                                  ByVal recGross As Decimal, ByVal recStwt As Decimal, ByVal recDct As Decimal, ByVal recNet As Decimal, _
                                  ByVal issGross As Decimal, ByVal issStwt As Decimal, ByVal issDct As Decimal, ByVal issNet As Decimal, _
                                  ByVal loss As Decimal, ByVal diff As Decimal, _
                                  ByVal gross As Decimal, ByVal stwt As Decimal, ByVal dct As Decimal, ByVal net As Decimal, _
                                  ByVal cellFont As Font, ByVal isRefinedGold As Boolean, ByVal hasDiamond As Boolean, ByVal hasAddWeight As Boolean)
        Dim labelCell As New PdfPCell(New Phrase("YEARLY TOTAL", cellFont))
        labelCell.Colspan = 3 ' Sl, Party, Voucher
        labelCell.HorizontalAlignment = Element.ALIGN_LEFT
        labelCell.VerticalAlignment = Element.ALIGN_MIDDLE
        labelCell.Padding = 3
        labelCell.MinimumHeight = 18
        labelCell.BorderColor = BaseColor.LightGray
        table.AddCell(labelCell)

        ' Receipt Side
        Dim recGrossCell As New PdfPCell(New Phrase(recGross.ToString("F3"), cellFont))
        recGrossCell.HorizontalAlignment = Element.ALIGN_RIGHT
        recGrossCell.VerticalAlignment = Element.ALIGN_MIDDLE
        recGrossCell.BorderColor = BaseColor.LightGray
        recGrossCell.Padding = 3
        recGrossCell.MinimumHeight = 18
        table.AddCell(recGrossCell)
        If hasDiamond Then
            Dim recStwtCell As New PdfPCell(New Phrase(recStwt.ToString("F3"), cellFont))
            recStwtCell.HorizontalAlignment = Element.ALIGN_RIGHT
            recStwtCell.VerticalAlignment = Element.ALIGN_MIDDLE
            recStwtCell.BorderColor = BaseColor.LightGray
            recStwtCell.Padding = 3
            recStwtCell.MinimumHeight = 18
            table.AddCell(recStwtCell)
            Dim recDctCell As New PdfPCell(New Phrase(recDct.ToString("F3"), cellFont))
            recDctCell.HorizontalAlignment = Element.ALIGN_RIGHT
            recDctCell.VerticalAlignment = Element.ALIGN_MIDDLE
            recDctCell.BorderColor = BaseColor.LightGray
            recDctCell.Padding = 3
            recDctCell.MinimumHeight = 18
            table.AddCell(recDctCell)
        End If
        If hasAddWeight Then
            Dim addWtRecCell As New PdfPCell(New Phrase("", cellFont))
            addWtRecCell.BorderColor = BaseColor.LightGray
            addWtRecCell.Padding = 3
            addWtRecCell.MinimumHeight = 18
            table.AddCell(addWtRecCell)
        End If
        Dim recNetCell As New PdfPCell(New Phrase(recNet.ToString("F3"), cellFont))
        recNetCell.HorizontalAlignment = Element.ALIGN_RIGHT
        recNetCell.VerticalAlignment = Element.ALIGN_MIDDLE
        recNetCell.BorderColor = BaseColor.LightGray
        recNetCell.Padding = 3
        recNetCell.MinimumHeight = 18
        table.AddCell(recNetCell)

        ' Issue Side (Party and Voucher empty)
        Dim emptyPartyCell As New PdfPCell(New Phrase("", cellFont))
        emptyPartyCell.Colspan = 2 ' Party and Voucher
        emptyPartyCell.BorderColor = BaseColor.LightGray
        emptyPartyCell.Padding = 3
        emptyPartyCell.MinimumHeight = 18
        table.AddCell(emptyPartyCell)

        Dim issGrossCell As New PdfPCell(New Phrase(issGross.ToString("F3"), cellFont))
        issGrossCell.HorizontalAlignment = Element.ALIGN_RIGHT
        issGrossCell.VerticalAlignment = Element.ALIGN_MIDDLE
        issGrossCell.BorderColor = BaseColor.LightGray
        issGrossCell.Padding = 3
        issGrossCell.MinimumHeight = 18
        table.AddCell(issGrossCell)
        If hasDiamond Then
            Dim issStwtCell As New PdfPCell(New Phrase(issStwt.ToString("F3"), cellFont))
            issStwtCell.HorizontalAlignment = Element.ALIGN_RIGHT
            issStwtCell.VerticalAlignment = Element.ALIGN_MIDDLE
            issStwtCell.BorderColor = BaseColor.LightGray
            issStwtCell.Padding = 3
            issStwtCell.MinimumHeight = 18
            table.AddCell(issStwtCell)
            Dim issDctCell As New PdfPCell(New Phrase(issDct.ToString("F3"), cellFont))
            issDctCell.HorizontalAlignment = Element.ALIGN_RIGHT
            issDctCell.VerticalAlignment = Element.ALIGN_MIDDLE
            issDctCell.BorderColor = BaseColor.LightGray
            issDctCell.Padding = 3
            issDctCell.MinimumHeight = 18
            table.AddCell(issDctCell)
        End If
        If hasAddWeight Then
            Dim addWtIssCell As New PdfPCell(New Phrase("", cellFont))
            addWtIssCell.BorderColor = BaseColor.LightGray
            addWtIssCell.Padding = 3
            addWtIssCell.MinimumHeight = 18
            table.AddCell(addWtIssCell)
        End If
        Dim issNetCell As New PdfPCell(New Phrase(issNet.ToString("F3"), cellFont))
        issNetCell.HorizontalAlignment = Element.ALIGN_RIGHT
        issNetCell.VerticalAlignment = Element.ALIGN_MIDDLE
        issNetCell.BorderColor = BaseColor.LightGray
        issNetCell.Padding = 3
        issNetCell.MinimumHeight = 18
        table.AddCell(issNetCell)

        If isRefinedGold Then
            Dim lossCell As New PdfPCell(New Phrase(loss.ToString("F3"), cellFont))
            lossCell.HorizontalAlignment = Element.ALIGN_RIGHT
            lossCell.VerticalAlignment = Element.ALIGN_MIDDLE
            lossCell.BorderColor = BaseColor.LightGray
            lossCell.Padding = 3
            lossCell.MinimumHeight = 18
            table.AddCell(lossCell)

            Dim diffCell As New PdfPCell(New Phrase(diff.ToString("F3"), cellFont))
            diffCell.HorizontalAlignment = Element.ALIGN_RIGHT
            diffCell.VerticalAlignment = Element.ALIGN_MIDDLE
            diffCell.BorderColor = BaseColor.LightGray
            diffCell.Padding = 3
            diffCell.MinimumHeight = 18
            table.AddCell(diffCell)
        End If

        ' Balance Side
        Dim balGrossCell As New PdfPCell(New Phrase(gross.ToString("F3"), cellFont))
        balGrossCell.HorizontalAlignment = Element.ALIGN_RIGHT
        balGrossCell.VerticalAlignment = Element.ALIGN_MIDDLE
        balGrossCell.BorderColor = BaseColor.LightGray
        balGrossCell.Padding = 3
        balGrossCell.MinimumHeight = 18
        table.AddCell(balGrossCell)
        If hasDiamond Then
            Dim balStwtCell As New PdfPCell(New Phrase(stwt.ToString("F3"), cellFont))
            balStwtCell.HorizontalAlignment = Element.ALIGN_RIGHT
            balStwtCell.VerticalAlignment = Element.ALIGN_MIDDLE
            balStwtCell.BorderColor = BaseColor.LightGray
            balStwtCell.Padding = 3
            balStwtCell.MinimumHeight = 18
            table.AddCell(balStwtCell)
            Dim balDctCell As New PdfPCell(New Phrase(dct.ToString("F3"), cellFont))
            balDctCell.HorizontalAlignment = Element.ALIGN_RIGHT
            balDctCell.VerticalAlignment = Element.ALIGN_MIDDLE
            balDctCell.BorderColor = BaseColor.LightGray
            balDctCell.Padding = 3
            balDctCell.MinimumHeight = 18
            table.AddCell(balDctCell)
        End If
        If hasAddWeight Then
            Dim addWtBalCell As New PdfPCell(New Phrase("", cellFont))
            addWtBalCell.BorderColor = BaseColor.LightGray
            addWtBalCell.Padding = 3
            addWtBalCell.MinimumHeight = 18
            table.AddCell(addWtBalCell)
        End If
        Dim balNetCell As New PdfPCell(New Phrase(net.ToString("F3"), cellFont))
        balNetCell.HorizontalAlignment = Element.ALIGN_RIGHT
        balNetCell.VerticalAlignment = Element.ALIGN_MIDDLE
        balNetCell.BorderColor = BaseColor.LightGray
        balNetCell.Padding = 3
        balNetCell.MinimumHeight = 18
        table.AddCell(balNetCell)
    End Sub

    ''' <summary>
    ''' Uses the same layout again, labelled CLOSING BALANCE. The caller passes it the same
    ''' cumulative sums and balance as the yearly row, so the two rows differ only in their label.
    ''' </summary>
    Private Shared Sub AddClosingBalanceRow(ByVal table As PdfPTable, _
                                     ByVal recGross As Decimal, ByVal recStwt As Decimal, ByVal recDct As Decimal, ByVal recNet As Decimal, _
                                     ByVal issGross As Decimal, ByVal issStwt As Decimal, ByVal issDct As Decimal, ByVal issNet As Decimal, _
                                     ByVal loss As Decimal, ByVal diff As Decimal, _
                                     ByVal gross As Decimal, ByVal stwt As Decimal, ByVal dct As Decimal, ByVal net As Decimal, _
                                     ByVal cellFont As Font, ByVal isRefinedGold As Boolean, ByVal hasDiamond As Boolean, ByVal hasAddWeight As Boolean)
        Dim labelCell As New PdfPCell(New Phrase("CLOSING BALANCE", cellFont))
        labelCell.Colspan = 3 ' Sl, Party, Voucher
        labelCell.HorizontalAlignment = Element.ALIGN_LEFT
        labelCell.VerticalAlignment = Element.ALIGN_MIDDLE
        labelCell.Padding = 3
        labelCell.MinimumHeight = 18
        labelCell.BorderColor = BaseColor.LightGray
        table.AddCell(labelCell)

        ' Receipt Side
        Dim recGrossCell As New PdfPCell(New Phrase(recGross.ToString("F3"), cellFont))
        recGrossCell.HorizontalAlignment = Element.ALIGN_RIGHT
        recGrossCell.VerticalAlignment = Element.ALIGN_MIDDLE
        recGrossCell.BorderColor = BaseColor.LightGray
        recGrossCell.Padding = 3
        recGrossCell.MinimumHeight = 18
        table.AddCell(recGrossCell)
        If hasDiamond Then
            Dim recStwtCell As New PdfPCell(New Phrase(recStwt.ToString("F3"), cellFont))
            recStwtCell.HorizontalAlignment = Element.ALIGN_RIGHT
            recStwtCell.VerticalAlignment = Element.ALIGN_MIDDLE
            recStwtCell.BorderColor = BaseColor.LightGray
            recStwtCell.Padding = 3
            recStwtCell.MinimumHeight = 18
            table.AddCell(recStwtCell)
            Dim recDctCell As New PdfPCell(New Phrase(recDct.ToString("F3"), cellFont))
            recDctCell.HorizontalAlignment = Element.ALIGN_RIGHT
            recDctCell.VerticalAlignment = Element.ALIGN_MIDDLE
            recDctCell.BorderColor = BaseColor.LightGray
            recDctCell.Padding = 3
            recDctCell.MinimumHeight = 18
            table.AddCell(recDctCell)
        End If
        If hasAddWeight Then
            Dim addWtRecCell As New PdfPCell(New Phrase("", cellFont))
            addWtRecCell.BorderColor = BaseColor.LightGray
            addWtRecCell.Padding = 3
            addWtRecCell.MinimumHeight = 18
            table.AddCell(addWtRecCell)
        End If
        Dim recNetCell As New PdfPCell(New Phrase(recNet.ToString("F3"), cellFont))
        recNetCell.HorizontalAlignment = Element.ALIGN_RIGHT
        recNetCell.VerticalAlignment = Element.ALIGN_MIDDLE
        recNetCell.BorderColor = BaseColor.LightGray
        recNetCell.Padding = 3
        recNetCell.MinimumHeight = 18
        table.AddCell(recNetCell)

        ' Issue Side (Party and Voucher empty)
        Dim emptyPartyCell As New PdfPCell(New Phrase("", cellFont))
        emptyPartyCell.Colspan = 2 ' Party and Voucher
        emptyPartyCell.BorderColor = BaseColor.LightGray
        emptyPartyCell.Padding = 3
        emptyPartyCell.MinimumHeight = 18
        table.AddCell(emptyPartyCell)

        Dim issGrossCell As New PdfPCell(New Phrase(issGross.ToString("F3"), cellFont))
        issGrossCell.HorizontalAlignment = Element.ALIGN_RIGHT
        issGrossCell.VerticalAlignment = Element.ALIGN_MIDDLE
        issGrossCell.BorderColor = BaseColor.LightGray
        issGrossCell.Padding = 3
        issGrossCell.MinimumHeight = 18
        table.AddCell(issGrossCell)
        If hasDiamond Then
            Dim issStwtCell As New PdfPCell(New Phrase(issStwt.ToString("F3"), cellFont))
            issStwtCell.HorizontalAlignment = Element.ALIGN_RIGHT
            issStwtCell.VerticalAlignment = Element.ALIGN_MIDDLE
            issStwtCell.BorderColor = BaseColor.LightGray
            issStwtCell.Padding = 3
            issStwtCell.MinimumHeight = 18
            table.AddCell(issStwtCell)
            Dim issDctCell As New PdfPCell(New Phrase(issDct.ToString("F3"), cellFont))
            issDctCell.HorizontalAlignment = Element.ALIGN_RIGHT
            issDctCell.VerticalAlignment = Element.ALIGN_MIDDLE
            issDctCell.BorderColor = BaseColor.LightGray
            issDctCell.Padding = 3
            issDctCell.MinimumHeight = 18
            table.AddCell(issDctCell)
        End If
        If hasAddWeight Then
            Dim addWtIssCell As New PdfPCell(New Phrase("", cellFont))
            addWtIssCell.BorderColor = BaseColor.LightGray
            addWtIssCell.Padding = 3
            addWtIssCell.MinimumHeight = 18
            table.AddCell(addWtIssCell)
        End If
        Dim issNetCell As New PdfPCell(New Phrase(issNet.ToString("F3"), cellFont))
        issNetCell.HorizontalAlignment = Element.ALIGN_RIGHT
        issNetCell.VerticalAlignment = Element.ALIGN_MIDDLE
        issNetCell.BorderColor = BaseColor.LightGray
        issNetCell.Padding = 3
        issNetCell.MinimumHeight = 18
        table.AddCell(issNetCell)

        If isRefinedGold Then
            Dim lossCell As New PdfPCell(New Phrase(loss.ToString("F3"), cellFont))
            lossCell.HorizontalAlignment = Element.ALIGN_RIGHT
            lossCell.VerticalAlignment = Element.ALIGN_MIDDLE
            lossCell.BorderColor = BaseColor.LightGray
            lossCell.Padding = 3
            lossCell.MinimumHeight = 18
            table.AddCell(lossCell)

            Dim diffCell As New PdfPCell(New Phrase(diff.ToString("F3"), cellFont))
            diffCell.HorizontalAlignment = Element.ALIGN_RIGHT
            diffCell.VerticalAlignment = Element.ALIGN_MIDDLE
            diffCell.BorderColor = BaseColor.LightGray
            diffCell.Padding = 3
            diffCell.MinimumHeight = 18
            table.AddCell(diffCell)
        End If

        ' Balance Side
        Dim balGrossCell As New PdfPCell(New Phrase(gross.ToString("F3"), cellFont))
        balGrossCell.HorizontalAlignment = Element.ALIGN_RIGHT
        balGrossCell.VerticalAlignment = Element.ALIGN_MIDDLE
        balGrossCell.BorderColor = BaseColor.LightGray
        balGrossCell.Padding = 3
        balGrossCell.MinimumHeight = 18
        table.AddCell(balGrossCell)
        If hasDiamond Then
            Dim balStwtCell As New PdfPCell(New Phrase(stwt.ToString("F3"), cellFont))
            balStwtCell.HorizontalAlignment = Element.ALIGN_RIGHT
            balStwtCell.VerticalAlignment = Element.ALIGN_MIDDLE
            balStwtCell.BorderColor = BaseColor.LightGray
            balStwtCell.Padding = 3
            balStwtCell.MinimumHeight = 18
            table.AddCell(balStwtCell)
            Dim balDctCell As New PdfPCell(New Phrase(dct.ToString("F3"), cellFont))
            balDctCell.HorizontalAlignment = Element.ALIGN_RIGHT
            balDctCell.VerticalAlignment = Element.ALIGN_MIDDLE
            balDctCell.BorderColor = BaseColor.LightGray
            balDctCell.Padding = 3
            balDctCell.MinimumHeight = 18
            table.AddCell(balDctCell)
        End If
        If hasAddWeight Then
            Dim addWtBalCell As New PdfPCell(New Phrase("", cellFont))
            addWtBalCell.BorderColor = BaseColor.LightGray
            addWtBalCell.Padding = 3
            addWtBalCell.MinimumHeight = 18
            table.AddCell(addWtBalCell)
        End If
        Dim balNetCell As New PdfPCell(New Phrase(net.ToString("F3"), cellFont))
        balNetCell.HorizontalAlignment = Element.ALIGN_RIGHT
        balNetCell.VerticalAlignment = Element.ALIGN_MIDDLE
        balNetCell.BorderColor = BaseColor.LightGray
        balNetCell.Padding = 3
        balNetCell.MinimumHeight = 18
        table.AddCell(balNetCell)
    End Sub

    ''' <summary>
    ''' Builds one shaded header cell. colSpan and rowSpan let the caller make the group titles and
    ''' the two-row Sl cell. Alignment defaults to centre when omitted.
    ''' </summary>
    Private Shared Sub AddHeaderCell(ByVal table As PdfPTable, ByVal text As String, ByVal cellFont As Font, ByVal colSpan As Integer, ByVal rowSpan As Integer, Optional ByVal alignment As Integer = Element.ALIGN_CENTER)
        Dim cell As New PdfPCell(New Phrase(text, cellFont))
        cell.HorizontalAlignment = alignment
        cell.VerticalAlignment = Element.ALIGN_MIDDLE
        cell.Colspan = colSpan
        cell.Rowspan = rowSpan
        cell.Padding = 4
        ' The light grey fill sets header rows apart from body rows, which have no background.
        cell.BackgroundColor = New BaseColor(245, 245, 245)
        cell.BorderColor = BaseColor.LightGray
        table.AddCell(cell)
    End Sub

    ''' <summary>
    ''' Builds one body cell. Only the top and bottom padding are set here, so left and right keep
    ''' iText's default padding.
    ''' </summary>
    Private Shared Sub AddCell(ByVal table As PdfPTable, ByVal text As String, ByVal cellFont As Font, ByVal alignment As Integer)
        Dim cell As New PdfPCell(New Phrase(text, cellFont))
        cell.HorizontalAlignment = alignment
        cell.VerticalAlignment = Element.ALIGN_MIDDLE
        cell.PaddingTop = 2
        cell.PaddingBottom = 2
        ' The 18-point minimum height matches the total and balance rows, so every body row is at
        ' least that tall and grows only when its text wraps.
        cell.MinimumHeight = 18
        cell.BorderColor = BaseColor.LightGray
        table.AddCell(cell)
    End Sub

End Class

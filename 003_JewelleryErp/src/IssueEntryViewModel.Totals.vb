' Recomputes the totals for the issue entry screen from the current rows. It first picks a source.
' When the barcode grid is empty, the summary rows drive the totals; otherwise the item rows do,
' and the summary rows are rebuilt from them by purity and rate. Both paths then fill the per-item
' ledger summary, add up the service rows, apply GST by bill category and supplier location, and
' set the round-off and net amount. Last, it builds the GST labels and tooltips. The
' _isBuildingSummary flag and the detached CollectionChanged handler keep the summary rebuild from
' re-entering this method.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Text
Imports BizObjs
Imports MahApps.Metro.IconPacks
Imports Microsoft.Win32
Imports MySql.Data.MySqlClient

Partial Public Class IssueEntryViewModel
    Inherits ViewModelBase

    ' Set while UpdateTotals builds the summary rows from the item rows: a built row's category
    ' change calls UpdateTotals again, which would build rows again without end.
    Private _isBuildingSummary As Boolean = False

    ''' <summary>
    ''' Each call derives every value again from the current rows, so nothing carries over between
    ''' calls. Calls made while summary rows are being built return at once and change nothing.
    ''' </summary>
    Public Sub UpdateTotals()
        If _isBuildingSummary Then Return
        ' An empty barcode grid means the bill is keyed in directly as summary rows. Those rows
        ' then supply the totals and are left as they are, not rebuilt.
        Dim isSummary = IsBarcodeGridEmpty()

        Dim totalGrwt As Decimal = 0D
        Dim totalNtwt As Decimal = 0D
        Dim totalValue As Decimal = 0D
        Dim totalTagwt As Decimal = 0D
        Dim totalUnit As Integer = 0

        Dim totalStwt As Decimal = 0D
        Dim totalDct As Decimal = 0D
        Dim totalSchg As Decimal = 0D
        Dim totalDchg As Decimal = 0D
        Dim totalMchg As Decimal = 0D

        ' In summary mode Tagwt is never summed, so TotalTagwt ends at 0 and PacketWeight equals
        ' ItemsTotalGrwt.
        If isSummary Then
            For Each s In SummaryRows
                totalGrwt += s.Grwt
                totalNtwt += s.Ntwt
                totalValue += s.TotalValue
                totalUnit += s.Unit
                totalStwt += s.Stwt
                totalDct += s.Dct
                totalSchg += s.Schg
                totalDchg += s.Dchg
                totalMchg += s.Mchg
            Next
        Else
            For Each r In IssueRows
                totalGrwt += r.Grwt
                totalNtwt += r.Ntwt
                totalValue += r.TotalValue
                totalTagwt += r.Tagwt
                totalUnit += r.Unit
                totalStwt += r.Stwt
                totalDct += r.Dct
                totalSchg += r.Schg
                totalDchg += r.Dchg
                totalMchg += r.Mchg
            Next
        End If

        ItemsTotalGrwt = totalGrwt
        ItemsTotalNtwt = totalNtwt
        ItemsTotalValue = totalValue
        TotalTagwt = totalTagwt
        ' PacketWeight adds tag weight to gross weight. For example, Grwt 25.400 and Tagwt 0.600
        ' give 26.000.
        PacketWeight = ItemsTotalGrwt + TotalTagwt
        ItemsTotalUnit = totalUnit
        ItemsTotalStwt = totalStwt
        ItemsTotalDct = totalDct
        ItemsTotalSchg = totalSchg
        ItemsTotalDchg = totalDchg
        ItemsTotalMchg = totalMchg

        ' These two properties are raised here so that bound views read them again after each
        ' recompute.
        OnPropertyChanged(NameOf(IsSummaryGridReadOnly))
        OnPropertyChanged(NameOf(CanEditSummaryGrid))

        If Not isSummary Then

            ' 1. Group detailed rows by Purity and Rate to create summary rows
            Dim groupedSummary As New List(Of IssueSummaryRowViewModel)()
            ' Rows with neither weight nor units are left out of the summary rows, but their other
            ' values still count in the totals summed above.
            Dim detailedRows = IssueRows.Where(Function(r) r.Grwt > 0 OrElse r.Unit > 0).ToList()

            ' Iterate through groups based on Purity AND Rate
            ' Use Anonymous type for composite key
            Dim summaryGrouped = detailedRows.GroupBy(Function(r) New With {Key .Purity = r.Purity, Key .Rate = r.Rate})
            ' Summary rows are numbered 1, 2, 3 in the order their purity and rate groups first
            ' appear in IssueRows, because GroupBy keeps first-occurrence order.
            Dim slCounter = 1

            ' The flag is raised before any property of a new row is set and lowered only after
            ' the loop. Calls made from those setters therefore end at the guard at the top.
            _isBuildingSummary = True
            For Each grp In summaryGrouped
                Dim summaryRow As New IssueSummaryRowViewModel(Me)
                summaryRow.SlNo = slCounter
                ' Every built row takes the bill category. In item mode this does not affect
                ' grouping, but if the grid later switches to summary mode, the ledger summary
                ' groups by this value.
                summaryRow.Category = BillCategory
                summaryRow.Purity = grp.Key.Purity
                summaryRow.Rate = grp.Key.Rate

                ' Summing values
                summaryRow.Unit = grp.Sum(Function(r) r.Unit)
                summaryRow.Grwt = grp.Sum(Function(r) r.Grwt)
                summaryRow.Stwt = grp.Sum(Function(r) r.Stwt)
                summaryRow.Dno = grp.Sum(Function(r) r.Dno)
                summaryRow.Dct = grp.Sum(Function(r) r.Dct)
                summaryRow.Adwt = grp.Sum(Function(r) r.Adwt)
                summaryRow.Ntwt = grp.Sum(Function(r) r.Ntwt)
                summaryRow.Schg = grp.Sum(Function(r) r.Schg)
                summaryRow.Dchg = grp.Sum(Function(r) r.Dchg)
                summaryRow.Mchg = grp.Sum(Function(r) r.Mchg)
                summaryRow.TotalValue = grp.Sum(Function(r) r.TotalValue)

                groupedSummary.Add(summaryRow)
                slCounter += 1
            Next
            _isBuildingSummary = False

            ' 2. Replace SummaryRows (silently)
            RemoveHandler SummaryRows.CollectionChanged, AddressOf OnSummaryRowsChanged
            SummaryRows.Clear()
            For Each item In groupedSummary
                ' SL numbers are already assigned in the loop above
                SummaryRows.Add(item)
            Next
            AddHandler SummaryRows.CollectionChanged, AddressOf OnSummaryRowsChanged

        End If

        ' 3. Populate ItemSummaryRows (Ledger Summary) by grouping by Item Name
        Dim groupedItems As New ObservableCollection(Of ItemSummaryRow)()
        If isSummary Then
            ' Keys are trimmed and upper-cased, so " gold " and "GOLD" fall into one group. A
            ' missing category becomes an empty key and that group is skipped.
            Dim items = SummaryRows.GroupBy(Function(r) (If(r.Category, "").Trim.ToUpper))
            For Each itemGrp In items
                If Not String.IsNullOrWhiteSpace(itemGrp.Key) Then
                    Dim summaryItemRow As New ItemSummaryRow() With {.ItemCode = itemGrp.Key}

                    ' Sum up values
                    summaryItemRow.Unit = itemGrp.Sum(Function(r) r.Unit)
                    summaryItemRow.Grwt = itemGrp.Sum(Function(r) r.Grwt)
                    summaryItemRow.Stwt = itemGrp.Sum(Function(r) r.Stwt)
                    summaryItemRow.Dct = itemGrp.Sum(Function(r) r.Dct)
                    summaryItemRow.Ntwt = itemGrp.Sum(Function(r) r.Ntwt)
                    ' Summary rows carry no tag weight, so it is fixed at 0. PurCost is not filled
                    ' in this mode.
                    summaryItemRow.Tagwt = 0D
                    summaryItemRow.Dno = itemGrp.Sum(Function(r) r.Dno)
                    summaryItemRow.Adwt = itemGrp.Sum(Function(r) r.Adwt)
                    summaryItemRow.Dchg = itemGrp.Sum(Function(r) r.Dchg)
                    summaryItemRow.TotalValue = itemGrp.Sum(Function(r) r.TotalValue)

                    groupedItems.Add(summaryItemRow)
                End If
            Next
        ElseIf IssueRows IsNot Nothing AndAlso IssueRows.Count > 0 Then

            ' Here all issue rows are grouped by item name, including those with no weight or
            ' units that the summary rows leave out.
            Dim items = IssueRows.GroupBy(Function(r) (If(r.ItemName, "").Trim.ToUpper))
            For Each itemGrp In items
                If Not String.IsNullOrWhiteSpace(itemGrp.Key) Then
                    ' The upper-cased name is looked up. When no code comes back, the name itself
                    ' is used as the ItemCode.
                    Dim code = GetItemCodeByName(itemGrp.Key)
                    Dim summaryItemRow As New ItemSummaryRow() With {.ItemCode = If(String.IsNullOrEmpty(code), itemGrp.Key, code)}

                    ' Sum up values
                    summaryItemRow.Unit = itemGrp.Sum(Function(r) r.Unit)
                    summaryItemRow.Grwt = itemGrp.Sum(Function(r) r.Grwt)
                    summaryItemRow.Stwt = itemGrp.Sum(Function(r) r.Stwt)
                    summaryItemRow.Dct = itemGrp.Sum(Function(r) r.Dct)
                    summaryItemRow.Ntwt = itemGrp.Sum(Function(r) r.Ntwt)
                    summaryItemRow.Tagwt = itemGrp.Sum(Function(r) r.Tagwt)
                    summaryItemRow.Dno = itemGrp.Sum(Function(r) r.Dno)
                    summaryItemRow.Adwt = itemGrp.Sum(Function(r) r.Adwt)
                    summaryItemRow.Dchg = itemGrp.Sum(Function(r) r.Dchg)
                    summaryItemRow.PurCost = itemGrp.Sum(Function(r) r.PurCost)
                    summaryItemRow.TotalValue = itemGrp.Sum(Function(r) r.TotalValue)

                    groupedItems.Add(summaryItemRow)
                End If
            Next
        End If

        ' Update ItemSummaryRows Observable Collection
        ItemSummaryRows.Clear()
        For Each item In groupedItems
            ItemSummaryRows.Add(item)
        Next

        ' Clear Service Rows if no DIAMOND category exists
        ' Clear Service Rows if no rows exist

        If Not HasDiamondCategory() OrElse (ItemsTotalGrwt <= 0 AndAlso ItemsTotalUnit <= 0) Then
            If ServiceRows IsNot Nothing AndAlso ServiceRows.Count > 0 Then
                ServiceRows.Clear()
            End If
        End If

        Dim totalSerValue As Decimal = 0D
        Dim totalSerCGST As Decimal = 0D
        Dim totalSerSGST As Decimal = 0D
        Dim totalSerTotal As Decimal = 0D
        Dim totalSerRdof As Decimal = 0D
        Dim totalSerNetAmount As Decimal = 0D
        If ServiceRows IsNot Nothing Then
            For Each s In ServiceRows
                totalSerValue += s.Value
                totalSerCGST += s.CGST
                totalSerSGST += s.SGST
                totalSerTotal += s.Total
                totalSerRdof += s.Rdof
                totalSerNetAmount += s.NetAmount
            Next
        End If

        ServicesTotalValue = totalSerValue
        ServicesTotalCGST = totalSerCGST
        ServicesTotalSGST = totalSerSGST
        ' Both service GST columns are counted here for every supplier. IGSTAmount below
        ' adds both columns.
        ServicesTotalGST = totalSerCGST + totalSerSGST
        ServicesTotalTotal = totalSerTotal
        ServicesTotalRdof = totalSerRdof
        ServicesTotalNetAmount = totalSerNetAmount

        ' Taxable value covers items plus services and is rounded to 2 places. For example, items
        ' 10000.456 and services 500 give 10500.46.
        TaxableValue = Math.Round(ItemsTotalValue + ServicesTotalValue, 2)

        ' --- GST Calculation ---
        Dim isSaleTxn As Boolean = (_editingSalesId > 0 OrElse (SelectedPurpose IsNot Nothing AndAlso SelectedPurpose.TransactionNature = "SALE"))

        ' Items GST follows the rates of the bill category.

        Dim catRates = DataCache.GetCategoryGstRates(BillCategory)
        ' The tuple is read as Item1 CGST rate, Item2 SGST rate and Item3 IGST rate.
        Dim itemsIgstRate As Decimal = catRates.Item3
        Dim itemsGstRate As Decimal = catRates.Item1

        Dim itemsCgstAmt As Decimal = 0D
        Dim itemsSgstAmt As Decimal = 0D
        Dim itemsIgstAmt As Decimal = 0D

        ' Item GST is charged only on sales. For any other purpose the item amounts stay 0, but
        ' the service GST below is still added to the bill.
        If isSaleTxn Then
            ' Calculate Item GST based on Item Rate
            If IsLocalSupplier Then
                ' Rates are percentages. For example, ItemsTotalValue 10000 with a rate of 1.5
                ' gives 150.00.
                itemsCgstAmt = Math.Round(ItemsTotalValue * (itemsGstRate / 100), 2)
                itemsSgstAmt = Math.Round(ItemsTotalValue * (catRates.Item2 / 100), 2)
                itemsIgstAmt = 0D
            Else
                itemsCgstAmt = 0D
                itemsSgstAmt = 0D
                itemsIgstAmt = Math.Round(ItemsTotalValue * (itemsIgstRate / 100), 2)
            End If
        End If

        If IsLocalSupplier Then
            ' Local (CGST+SGST)
            CGSTAmount = Math.Round(itemsCgstAmt + ServicesTotalCGST, 2)
            SGSTAmount = Math.Round(itemsSgstAmt + ServicesTotalSGST, 2)
            IGSTAmount = 0
        Else
            ' Inter-State (IGST)
            CGSTAmount = 0
            SGSTAmount = 0
            ' Inter-state bills move both service GST columns into IGST. For example, service CGST
            ' 45 and SGST 45 add 90 to the item IGST.
            IGSTAmount = Math.Round(itemsIgstAmt + ServicesTotalCGST + ServicesTotalSGST, 2)
        End If

        Dim rawTotalValue = TaxableValue + CGSTAmount + SGSTAmount + IGSTAmount
        TotalValue = rawTotalValue

        ' _roundOff keeps its last value here, so NetAmount follows the new TotalValue while the
        ' round-off stays as set.
        If _isManualRoundOff Then
            ' Keep RoundOff fixed (from user edit or initial save)
            ' Re-adjust NetAmount to be consistent
            NetAmount = Math.Round(rawTotalValue + _roundOff, 2)
        Else
            _isInternalRoundOffUpdate = True
            ' Math.Round on a Decimal rounds to a whole number, with a midpoint going to the even
            ' neighbour. So 1000.37 gives NetAmount 1000 and RoundOff -0.37, and 1000.50 gives
            ' 1000 and -0.50.
            NetAmount = Math.Round(rawTotalValue)
            RoundOff = Math.Round(NetAmount - rawTotalValue, 2)
            _isInternalRoundOffUpdate = False
        End If

        Dim distinctSvcRates As New List(Of Decimal)
        If ServiceRows IsNot Nothing Then
            For Each s In ServiceRows
                ' Only named services with a positive value and a positive GST rate feed the label
                ' rates. Each rate is kept once, and the list is sorted ascending.
                If Not String.IsNullOrWhiteSpace(s.Service) AndAlso s.Value > 0 AndAlso s.GstPer > 0 Then
                    If Not distinctSvcRates.Contains(s.GstPer) Then
                        distinctSvcRates.Add(s.GstPer)
                    End If
                End If
            Next
        End If
        distinctSvcRates.Sort()

        Dim isMixedService As Boolean = False
        For Each r In distinctSvcRates
            ' The service part counts as mixed when any service rate differs from the items' IGST
            ' rate. With items at 3, a service at 18 makes the label mixed, while services at 3
            ' alone do not.
            If r <> itemsIgstRate Then
                isMixedService = True
                Exit For
            End If
        Next
        If isMixedService AndAlso distinctSvcRates.Count > 0 Then
            ' The CGST and SGST labels show half of each service rate, and the IGST label shows
            ' the full rate. For example, 18 gives "Ser.CGST @ 9%" and "Ser.IGST @ 18%". The
            ' format 0.## drops trailing zeros.
            Dim svcRatesDisplay = String.Join(", ", distinctSvcRates.Select(Function(g) (g / 2).ToString("0.##") & "%"))
            Dim svcIgstRatesDisplay = String.Join(", ", distinctSvcRates.Select(Function(g) g.ToString("0.##") & "%"))
            CGSTLabel = String.Format("CGST @ {0:0.00}%  + Ser.CGST @ {1}", itemsGstRate, svcRatesDisplay)
            SGSTLabel = String.Format("SGST @ {0:0.00}%  + Ser.SGST @ {1}", itemsGstRate, svcRatesDisplay)
            IGSTLabel = String.Format("IGST @ {0:0.00}%  + Ser.IGST @ {1}", itemsIgstRate, svcIgstRatesDisplay)
        Else
            CGSTLabel = String.Format("CGST @ {0:0.00}%", itemsGstRate)
            SGSTLabel = String.Format("SGST @ {0:0.00}%", itemsGstRate)
            IGSTLabel = String.Format("IGST @ {0:0.00}%", itemsIgstRate)
        End If

        ' Calculate Valid Services explicitly to match GridFooter display
        Dim validSvcs = If(ServiceRows Is Nothing, New List(Of IssueServiceRowViewModel),
                       ServiceRows.Where(Function(s) Not String.IsNullOrWhiteSpace(s.Service) AndAlso s.Value > 0).ToList)

        ' --- Detailed Tooltips ---

        Dim cgstTooltipBuilder As New StringBuilder()
        ' The tooltips list the services in validSvcs. Unlike the label rates, that list keeps
        ' named services with a positive value even when their GST rate is zero.
        cgstTooltipBuilder.AppendLine("CGST Calculation Details:")
        If isSaleTxn Then
            cgstTooltipBuilder.AppendLine($"- Items Taxable Value: {ItemsTotalValue:N2} @ {itemsGstRate:0.00}% = {itemsCgstAmt:N2}")
        Else
            cgstTooltipBuilder.AppendLine($"- Items Taxable Value: {ItemsTotalValue:N2} (Non-sale / Zero Tax)")
        End If

        If validSvcs.Count > 0 Then
            cgstTooltipBuilder.AppendLine($"- Service Charges Taxable: {ServicesTotalValue:N2}")
            For Each svc In validSvcs
                ' The shown rate is half of the service's GstPer, placed next to the CGST amount
                ' stored on the row rather than one computed here.
                Dim svcRate = svc.GstPer / 2
                cgstTooltipBuilder.AppendLine($"  • {svc.Service} ({svc.Value:N2} @ {svcRate:0.##}%): {svc.CGST:N2}")
            Next
        End If
        cgstTooltipBuilder.AppendLine("--------------------------------------------------")
        cgstTooltipBuilder.Append($"Total CGST: {CGSTAmount:N2}")
        CGSTToolTip = cgstTooltipBuilder.ToString()

        Dim sgstTooltipBuilder As New StringBuilder()
        sgstTooltipBuilder.AppendLine("SGST Calculation Details:")
        If isSaleTxn Then
            sgstTooltipBuilder.AppendLine($"- Items Taxable Value: {ItemsTotalValue:N2} @ {itemsGstRate:0.00}% = {itemsSgstAmt:N2}")
        Else
            sgstTooltipBuilder.AppendLine($"- Items Taxable Value: {ItemsTotalValue:N2} (Non-sale / Zero Tax)")
        End If

        If validSvcs.Count > 0 Then
            sgstTooltipBuilder.AppendLine($"- Service Charges Taxable: {ServicesTotalValue:N2}")
            For Each svc In validSvcs
                Dim svcRate = svc.GstPer / 2
                sgstTooltipBuilder.AppendLine($"  • {svc.Service} ({svc.Value:N2} @ {svcRate:0.##}%): {svc.SGST:N2}")
            Next
        End If
        sgstTooltipBuilder.AppendLine("--------------------------------------------------")
        sgstTooltipBuilder.Append($"Total SGST: {SGSTAmount:N2}")
        SGSTToolTip = sgstTooltipBuilder.ToString()

        Dim igstTooltipBuilder As New StringBuilder()
        igstTooltipBuilder.AppendLine("IGST Calculation Details:")
        If isSaleTxn Then
            igstTooltipBuilder.AppendLine($"- Items Taxable Value: {ItemsTotalValue:N2} @ {itemsIgstRate:0.00}% = {itemsIgstAmt:N2}")
        Else
            igstTooltipBuilder.AppendLine($"- Items Taxable Value: {ItemsTotalValue:N2} (Non-sale / Zero Tax)")
        End If

        If validSvcs.Count > 0 Then
            igstTooltipBuilder.AppendLine($"- Service Charges Taxable: {ServicesTotalValue:N2}")
            For Each svc In validSvcs
                ' For IGST each service shows its full GstPer, with the sum of its two stored GST
                ' columns as the amount.
                Dim rate = svc.CGST + svc.SGST
                igstTooltipBuilder.AppendLine($"  • {svc.Service} ({svc.Value:N2} @ {svc.GstPer:0.##}%): {rate:N2}")
            Next
        End If
        igstTooltipBuilder.AppendLine("--------------------------------------------------")
        igstTooltipBuilder.Append($"Total IGST: {IGSTAmount:N2}")
        IGSTToolTip = igstTooltipBuilder.ToString()

        ' Notify
        OnPropertyChanged(NameOf(CGSTToolTip))
        OnPropertyChanged(NameOf(SGSTToolTip))
        OnPropertyChanged(NameOf(IGSTToolTip))

        OnPropertyChanged(NameOf(ServicesTotalsCollection))

    End Sub

End Class

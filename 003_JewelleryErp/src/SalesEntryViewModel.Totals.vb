Imports System.Collections.ObjectModel
Imports System.Text

Partial Public Class SalesEntryViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Recomputes every total on the screen from the barcode rows, or from the summary rows when
    ''' the barcode grid is empty. It then rebuilds the summary grids, tax amounts, round-off,
    ''' labels and tooltips. Later steps read totals set by earlier ones, so the order matters.
    ''' </summary>
    Public Sub UpdateTotals()
        ' Check if Barcode Grid is empty first (for summary row calculation)
        Dim isBarcodeEmpty As Boolean = IsBarcodeGridEmpty()

        ' 1. Calculate Items Tab Summary Totals (using helper to handle barcode vs summary)
        Dim itemsGrwt As Decimal = 0D
        Dim itemsNtwt As Decimal = 0D
        Dim itemsValue As Decimal = 0D
        Dim tagwt As Decimal = 0D
        Dim itemsUnit As Integer = 0

        ' Get statistics for Stwt and Deduction fields from the appropriate source
        Dim stoneWeight As Decimal = 0D
        Dim diamondCarat As Decimal = 0D
        Dim stoneCharge As Decimal = 0D
        Dim diamondCharge As Decimal = 0D
        Dim meltingCharge As Decimal = 0D

        ' Only one source is summed, never both, so manual summary rows are ignored once barcode
        ' rows exist. Tag weight exists only on barcode rows, so it stays 0 for manual entries.
        If isBarcodeEmpty Then
            ' Sum from SummaryRows (including manual ones)
            For Each row In SummaryRows
                itemsGrwt = itemsGrwt + row.Grwt
                itemsNtwt = itemsNtwt + row.Ntwt
                itemsValue = itemsValue + row.TotalValue
                itemsUnit = itemsUnit + row.Unit

                ' Sum statistics from summary rows
                stoneWeight = stoneWeight + row.Stwt
                diamondCarat = diamondCarat + row.Dct

                ' Sum deduction components
                stoneCharge += row.Schg
                diamondCharge += row.Dchg
                meltingCharge += row.Mchg
            Next
        Else
            ' Sum from IssueRows (Barcode Data)
            For Each row In IssueRows
                itemsGrwt = itemsGrwt + row.Grwt
                itemsNtwt = itemsNtwt + row.Ntwt
                itemsValue = itemsValue + row.TotalValue
                tagwt = tagwt + row.Tagwt
                itemsUnit = itemsUnit + row.Unit

                ' Sum statistics from issue rows
                stoneWeight = stoneWeight + row.Stwt
                diamondCarat = diamondCarat + row.Dct

                ' Sum deduction components
                stoneCharge += row.Schg
                diamondCharge += row.Dchg
                meltingCharge += row.Mchg
            Next
        End If

        ' Set Items Tab Totals
        ItemsTotalGrwt = itemsGrwt
        ItemsTotalNtwt = itemsNtwt
        ItemsTotalValue = itemsValue
        TotalTagwt = tagwt
        ' Packet weight is gross weight plus tag weight, e.g. 10.500 + 0.200 = 10.700.
        PacketWeight = ItemsTotalGrwt + TotalTagwt
        ItemsTotalUnit = itemsUnit

        ItemsTotalStwt = stoneWeight
        ItemsTotalDct = diamondCarat

        ' Set Deduction Totals
        ItemsTotalSchg = stoneCharge
        ItemsTotalDchg = diamondCharge
        ItemsTotalMchg = meltingCharge

        ' Refresh Summary Grid edit state
        OnPropertyChanged("IsSummaryGridReadOnly")
        OnPropertyChanged("CanEditSummaryGrid")

        ' 2. Update Summary Grid (Only if Barcode Grid is NOT empty - auto-synced)
        ' If user entered manual items in Summary Grid (Barcode Empty), we DO NOT overwrite it.
        If Not isBarcodeEmpty Then
            Dim summaryList As New List(Of SalesSummaryRowViewModel)

            ' Rows with zero weight and zero units are left out of the summary. Anonymous-type
            ' keys with Key fields compare by value, so rows with equal purity and rate merge into
            ' one summary row.
            Dim itemGroups = IssueRows.Where(Function(r) r.Grwt > 0 OrElse r.Unit > 0).
                                  ToList().
                                  GroupBy(Function(r) New With {Key .Purity = r.Purity, Key .Rate = r.Rate})

            ' Serial numbers follow group order, which is the order in which each purity and rate
            ' pair first appears in IssueRows.
            Dim slNo As Integer = 1
            For Each pGroup In itemGroups
                ' Built without a parent and attached last: a parented row recalculates the
                ' bill (this method) on every value set here.
                Dim summaryRow As New SalesSummaryRowViewModel() With {
                    .SlNo = slNo,
                    .Category = Me.BillCategory,
                    .Purity = pGroup.Key.Purity,
                    .Rate = pGroup.Key.Rate,
                    .Unit = pGroup.Sum(Function(r) r.Unit),
                    .Grwt = pGroup.Sum(Function(r) r.Grwt),
                    .Stwt = pGroup.Sum(Function(r) r.Stwt),
                    .Dno = pGroup.Sum(Function(r) r.Dno),
                    .Dct = pGroup.Sum(Function(r) r.Dct),
                    .Adwt = pGroup.Sum(Function(r) r.Adwt),
                    .Ntwt = pGroup.Sum(Function(r) r.Ntwt),
                    .Schg = pGroup.Sum(Function(r) r.Schg),
                    .Dchg = pGroup.Sum(Function(r) r.Dchg),
                    .Mchg = pGroup.Sum(Function(r) r.Mchg),
                    .TotalValue = pGroup.Sum(Function(r) r.TotalValue),
                    .Parent = Me
                }
                summaryList.Add(summaryRow)
                slNo += 1
            Next

            ' While the handler is detached, Clear and Add do not call OnSummaryRowsChanged. It is
            ' reattached afterwards, so later edits are handled again.
            RemoveHandler SummaryRows.CollectionChanged, AddressOf OnSummaryRowsChanged
            SummaryRows.Clear()
            For Each srow In summaryList
                SummaryRows.Add(srow)
            Next
            AddHandler SummaryRows.CollectionChanged, AddressOf OnSummaryRowsChanged
        End If

        ' 3. Update ItemSummaryRows (ItemWise Summary)
        Dim itemSummaryList As New ObservableCollection(Of SalesItemSummaryRow)

        ' Group by ItemName for Barcode rows, and Category for Summary rows
        If isBarcodeEmpty Then
            ' Use Category from SummaryRows
            ' Group by Category
            Dim categoryGroups = SummaryRows.GroupBy(Function(r) If(r.Category, "").Trim.ToUpper)
            For Each catGrp In categoryGroups
                If Not String.IsNullOrWhiteSpace(catGrp.Key) Then
                    Dim itemSummaryRow As New SalesItemSummaryRow With {
                        .ItemCode = catGrp.Key,
                        .Unit = catGrp.Sum(Function(r) r.Unit),
                        .Grwt = catGrp.Sum(Function(r) r.Grwt),
                        .Stwt = catGrp.Sum(Function(r) r.Stwt),
                        .Dct = catGrp.Sum(Function(r) r.Dct),
                        .Ntwt = catGrp.Sum(Function(r) r.Ntwt),
                        .Tagwt = 0
                    }
                    itemSummaryList.Add(itemSummaryRow)
                End If
            Next
        Else
            If IssueRows IsNot Nothing AndAlso IssueRows.Count > 0 Then
                ' Item names are normalised the same way before grouping. A blank name is dropped
                ' from the item-wise summary, though its weights still count in the totals above.
                Dim itemGroupsNameWise = IssueRows.GroupBy(Function(r) If(r.ItemName, "").Trim.ToUpper)
                For Each iGrp In itemGroupsNameWise
                    If Not String.IsNullOrWhiteSpace(iGrp.Key) Then
                        ' Resolve ItemName to ItemCode for Summary Display
                        Dim resolvedCode As String = GetItemCodeByName(iGrp.Key)
                        Dim itemSummaryRow As New SalesItemSummaryRow With {
                            .ItemCode = If(String.IsNullOrEmpty(resolvedCode), iGrp.Key, resolvedCode),
                            .Unit = iGrp.Sum(Function(r) r.Unit),
                            .Grwt = iGrp.Sum(Function(r) r.Grwt),
                            .Stwt = iGrp.Sum(Function(r) r.Stwt),
                            .Dct = iGrp.Sum(Function(r) r.Dct),
                            .Ntwt = iGrp.Sum(Function(r) r.Ntwt),
                            .Tagwt = iGrp.Sum(Function(r) r.Tagwt)
                        }
                        itemSummaryList.Add(itemSummaryRow)
                    End If
                Next
            End If
        End If

        SalesItemSummaryRows.Clear()
        For Each itemRow In itemSummaryList
            SalesItemSummaryRows.Add(itemRow)
        Next

        ' If diamond category not involved, service rows are not needed
        If Not HasDiamondCategory() OrElse (ItemsTotalGrwt <= 0 AndAlso ItemsTotalUnit <= 0) Then
            ' Only clear if rows exist and we are "disabling" them so to speak
            If ServiceRows IsNot Nothing AndAlso ServiceRows.Count > 0 Then
                ServiceRows.Clear()
            End If
        End If

        ' 4. Calculate Services Tab Summary Totals
        Dim totalServiceValue As Decimal = 0
        Dim totalServiceCgst As Decimal = 0
        Dim totalServiceSgst As Decimal = 0
        Dim totalTotal As Decimal = 0
        Dim totalRdof As Decimal = 0
        Dim totalNetAmount As Decimal = 0

        If ServiceRows IsNot Nothing Then
            For Each srVm In ServiceRows
                totalServiceValue += srVm.Value
                totalServiceCgst += srVm.CGST
                totalServiceSgst += srVm.SGST
                totalTotal += srVm.Total
                totalRdof += srVm.Rdof
                totalNetAmount += srVm.NetAmount
            Next
        End If

        ServicesTotalValue = totalServiceValue
        ServicesTotalCGST = totalServiceCgst
        ServicesTotalSGST = totalServiceSgst
        ServicesTotalGST = totalServiceCgst + totalServiceSgst
        ServicesTotalTotal = totalTotal
        ServicesTotalRdof = totalRdof
        ServicesTotalNetAmount = totalNetAmount

        ' 5. Update Total Taxable Value (Grid V2)
        TaxableValue = Math.Round(ItemsTotalValue + ServicesTotalValue, 2)

        ' 6. Update Total Value and Round Off (Grid V2)

        ' Determine GST based on Purpose Nature
        ' Logic: Apply GST when editing a sale or if Purpose Nature is "SALE"
        Dim isSaleTransaction As Boolean = _editingSalesId > 0 OrElse
                                          (SelectedPurpose IsNot Nothing AndAlso
                                          (SelectedPurpose.TransactionNature = "SALE" OrElse
                                           (SelectedPurpose.PurposeName IsNot Nothing AndAlso SelectedPurpose.PurposeName.ToUpper().Contains("SALE"))))

        ' Use DataCache for GST rates by BillCategory
        Dim categoryRates = JewelleryErp.DataCache.GetCategoryGstRates(Me.BillCategory)
        Dim gstPercentage As Decimal = categoryRates.igst   ' default IGST
        Dim halfGstPercentage As Decimal = categoryRates.cgst ' CGST/SGST

        ' Calculate GST amounts on ItemsTotalValue ONLY if it's a sale transaction
        Dim itemsCGST As Decimal = 0
        Dim itemsSGST As Decimal = 0
        Dim itemsIGST As Decimal = 0

        ' Items are taxed only for a sale. Service GST below is added whether or not this is a
        ' sale.
        If isSaleTransaction Then
            If IsLocalSupplier Then
                ' Split CGST/SGST on Items
                itemsCGST = Math.Round(ItemsTotalValue * (halfGstPercentage / 100), 2)
                itemsSGST = Math.Round(ItemsTotalValue * (categoryRates.sgst / 100), 2)
                itemsIGST = 0
            Else
                ' Single IGST on Items
                itemsCGST = 0
                itemsSGST = 0
                itemsIGST = Math.Round(ItemsTotalValue * (gstPercentage / 100), 2)
            End If
        End If

        ' Total GST includes Items GST + Services GST
        ' Use ServicesTotalCGST/SGST for splitting
        If IsLocalSupplier Then
            CGSTAmount = Math.Round(itemsCGST + ServicesTotalCGST, 2)
            SGSTAmount = Math.Round(itemsSGST + ServicesTotalSGST, 2)
            IGSTAmount = 0D
        Else
            CGSTAmount = 0D
            SGSTAmount = 0D
            ' For tracking total IGST (Items + Services)
            IGSTAmount = Math.Round(itemsIGST + ServicesTotalCGST + ServicesTotalSGST, 2)
        End If

        ' Total Value = Taxable Value + Total GST
        Dim calculatedTotal As Decimal = TaxableValue + CGSTAmount + SGSTAmount + IGSTAmount
        TotalValue = calculatedTotal

        ' Net Amount and RoundOff
        If _isManualRoundOff Then
            ' If user manually changed RoundOff, compute NetAmount based on that RoundOff
            ' RoundOff is additive (can be negative or positive)
            NetAmount = Math.Round(calculatedTotal + _roundOff, 2)
        Else
            ' Standard auto-rounding logic - use internal update method
            _isInternalRoundOffUpdate = True
            ' Decimal Math.Round rounds a midpoint to the even number: 1234.50 gives 1234 and
            ' 1235.50 gives 1236. For a total of 1234.40, the net amount is 1234 and the round-off
            ' is -0.40.
            NetAmount = Math.Round(calculatedTotal)
            RoundOff = Math.Round(NetAmount - calculatedTotal, 2)
            _isInternalRoundOffUpdate = False
        End If

        ' Update GST Labels dynamically (Grid V2)
        Dim uniqueServiceGstRates As New List(Of Decimal)
        If ServiceRows IsNot Nothing Then
            For Each ser In ServiceRows
                ' Only named services with a positive value and a positive rate add a rate to the
                ' labels. Duplicate rates are kept once, and the list is sorted ascending.
                If Not String.IsNullOrWhiteSpace(ser.Service) AndAlso ser.Value > 0 AndAlso ser.GstPer > 0 Then
                    If Not uniqueServiceGstRates.Contains(ser.GstPer) Then
                        uniqueServiceGstRates.Add(ser.GstPer)
                    End If
                End If
            Next
        End If
        uniqueServiceGstRates.Sort()

        ' Service rates appear in the labels only when at least one of them differs from the item
        ' IGST rate. When they all match, the plain labels are used.
        Dim hasDifferentRates As Boolean = uniqueServiceGstRates.Any(Function(g) g <> categoryRates.igst)

        If hasDifferentRates AndAlso uniqueServiceGstRates.Count > 0 Then
            ' Each service rate is halved for CGST and SGST, e.g. 18 becomes "9%". The "0.##"
            ' format drops trailing zeros.
            Dim cgstRatesStr As String = String.Join(", ", uniqueServiceGstRates.Select(Function(g) (g / 2).ToString("0.##") & "%"))
            Dim igstRatesStr As String = String.Join(", ", uniqueServiceGstRates.Select(Function(g) g.ToString("0.##") & "%"))
            CGSTLabel = $"CGST @ {halfGstPercentage:0.00}%  + Ser.CGST @ {cgstRatesStr}"
            SGSTLabel = $"SGST @ {halfGstPercentage:0.00}%  + Ser.SGST @ {cgstRatesStr}"
            IGSTLabel = $"IGST @ {categoryRates.igst:0.00}%  + Ser.IGST @ {igstRatesStr}"
        Else
            CGSTLabel = $"CGST @ {halfGstPercentage:0.00}%"
            SGSTLabel = $"SGST @ {halfGstPercentage:0.00}%"
            IGSTLabel = $"IGST @ {categoryRates.igst:0.00}%"
        End If

        ' Update Tooltips with detailed calculation using Service VMs
        Dim validServices As List(Of SalesServiceRowViewModel) = If(ServiceRows Is Nothing, New List(Of SalesServiceRowViewModel)(), ServiceRows.Where(Function(s) Not String.IsNullOrWhiteSpace(s.Service) AndAlso s.Value > 0).ToList())

        ' CGST Tooltip
        Dim cgstSb As New StringBuilder()
        cgstSb.AppendLine("CGST Calculation Details:")
        If isSaleTransaction Then
            cgstSb.AppendLine($"- Items Taxable Value: {ItemsTotalValue:N2} @ {halfGstPercentage:0.00}% = {itemsCGST:N2}")
        Else
            cgstSb.AppendLine($"- Items Taxable Value: {ItemsTotalValue:N2} (Non-sale / Zero Tax)")
        End If

        ' Accumulate Service CGST Logic
        If validServices.Count > 0 Then
            cgstSb.AppendLine($"- Service Charges Taxable: {ServicesTotalValue:N2}")
            For Each sr In validServices
                Dim srRate As Decimal = sr.GstPer / 2
                cgstSb.AppendLine($"  • {sr.Service} ({sr.Value:N2} @ {srRate:0.##}%): {sr.CGST:N2}")
            Next
        End If
        cgstSb.AppendLine("--------------------------------------------------")
        cgstSb.Append($"Total CGST: {CGSTAmount:N2}")
        CGSTToolTip = cgstSb.ToString()

        ' SGST Tooltip
        Dim sgstSb As New StringBuilder()
        sgstSb.AppendLine("SGST Calculation Details:")
        If isSaleTransaction Then
            sgstSb.AppendLine($"- Items Taxable Value: {ItemsTotalValue:N2} @ {halfGstPercentage:0.00}% = {itemsSGST:N2}")
        Else
            sgstSb.AppendLine($"- Items Taxable Value: {ItemsTotalValue:N2} (Non-sale / Zero Tax)")
        End If

        ' Accumulate Service SGST Logic
        If validServices.Count > 0 Then
            sgstSb.AppendLine($"- Service Charges Taxable: {ServicesTotalValue:N2}")
            For Each sr In validServices
                Dim srRate As Decimal = sr.GstPer / 2
                sgstSb.AppendLine($"  • {sr.Service} ({sr.Value:N2} @ {srRate:0.##}%): {sr.SGST:N2}")
            Next
        End If
        sgstSb.AppendLine("--------------------------------------------------")
        sgstSb.Append($"Total SGST: {SGSTAmount:N2}")
        SGSTToolTip = sgstSb.ToString()

        ' IGST Tooltip
        Dim igstSb As New StringBuilder()
        igstSb.AppendLine("IGST Calculation Details:")
        If isSaleTransaction Then
            igstSb.AppendLine($"- Items Taxable Value: {ItemsTotalValue:N2} @ {gstPercentage:0.00}% = {itemsIGST:N2}")
        Else
            igstSb.AppendLine($"- Items Taxable Value: {ItemsTotalValue:N2} (Non-sale / Zero Tax)")
        End If

        ' Accumulate Service IGST Logic (sum of CGST + SGST for each service)
        If validServices.Count > 0 Then
            igstSb.AppendLine($"- Service Charges Taxable: {ServicesTotalValue:N2}")
            For Each sr In validServices
                ' A service's IGST line shows the sum of its CGST and SGST halves.
                Dim srTotalIgst As Decimal = sr.CGST + sr.SGST
                igstSb.AppendLine($"  • {sr.Service} ({sr.Value:N2} @ {sr.GstPer:0.##}%): {srTotalIgst:N2}")
            Next
        End If
        igstSb.AppendLine("--------------------------------------------------")
        igstSb.Append($"Total IGST: {IGSTAmount:N2}")
        IGSTToolTip = igstSb.ToString()

        OnPropertyChanged("CGSTToolTip")
        OnPropertyChanged("SGSTToolTip")
        OnPropertyChanged("IGSTToolTip")

        ' Notify services totals collection
        OnPropertyChanged("ServicesTotalsCollection")
    End Sub

End Class

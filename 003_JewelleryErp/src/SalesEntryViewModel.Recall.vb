' Recalls a saved sales invoice or job work issue for editing. It fetches one DataSet by number or
' bill text and copies its header row into the view model's party, tax locality, purpose, shipping
' and transport fields. It then rebuilds either the summary grid or the barcode detail grid from
' the second table, and the service rows from the third. The order matters: IsLocalSupplier is set
' from the header tax totals before the service loop reads it. RoundOff is applied after all rows
' are loaded, and _isRecalling is cleared just before UpdateTotals runs. IsSaving acts as the busy
' indicator for the whole recall and is released in Finally, including when an exception is
' caught.
Imports System.Data
Imports GarsaVia

Partial Public Class SalesEntryViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Recalls a sales invoice or job work issue for modification.
    ''' </summary>
    Public Sub LoadTransactionForEdit(invoiceNo As String)
        ' A blank or whitespace number returns before any flag or busy indicator is set, so
        ' nothing needs resetting.
        If String.IsNullOrWhiteSpace(invoiceNo) Then Return

        ' This flag stays set while party, purpose and grid values are assigned. It is cleared
        ' just before UpdateTotals on success, and again in Finally for the failure and no-match
        ' paths.
        _isRecalling = True ' Set flag to prevent purpose reset logic from firing
        IsSaving = True ' Show a loading indicator via IsSaving
        ' This message is visible only while IsSaving is True, which is cleared in the Finally
        ' block.
        SavingStatusMessage = "Recalling Invoice Details... Please wait..."

        Try
            ' Use GET_TRANSACTION_FOR_EDIT which handles both SalesNo and BillInvoiceNo
            ' Support both numeric (SalesNo) and string (BillInvoiceNo) searches
            Dim searchString As String = invoiceNo.Trim()
            ' searchNumeric stays 0 when the input is not a whole number. "INV-12" sends Id=0 with
            ' InvoiceNo "INV-12", while "1045" sends both "1045" and 1045.
            Dim searchNumeric As Long = 0
            Long.TryParse(invoiceNo, searchNumeric)

            ' Expected layout: table 0 holds one header row, table 1 the item rows and table 2 the
            ' service rows. Tables 1 and 2 are optional and are checked by count below.
            Dim ds As DataSet = DBHelper.ExecuteSalesGeneralDataSet("GET_TRANSACTION_FOR_EDIT",
            New With {.InvoiceNo = searchString, .Id = searchNumeric})

            ' With no matching header row nothing on the form changes and no message is shown;
            ' only the flags and the indicator are reset.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim hRow As DataRow = ds.Tables(0).Rows(0)

                ' 1. Identify Type and Store ID for updating
                Dim transType As String = If(ds.Tables(0).Columns.Contains("TransType") AndAlso Not IsDBNull(hRow("TransType")), hRow("TransType").ToString().ToUpper(), "SALES")
                ' A missing or null TransType defaults to SALES, and because of ToUpper "sales"
                ' also matches. Any other value, such as "ISSUE", takes the job work issue path.
                Dim isSales As Boolean = (transType = "SALES")

                ' Exactly one of the two ids is non-zero afterwards. SalesId and IssueId are read
                ' without a Columns.Contains check, so the header must carry the matching column
                ' or the Catch block reports the error.
                If isSales Then
                    _editingSalesId = Convert.ToInt64(hRow("SalesId"))
                    _editingIssueId = 0
                Else
                    _editingIssueId = Convert.ToInt64(hRow("IssueId"))
                    _editingSalesId = 0
                End If

                ' CRITICAL: Set the BillInvoiceNo in the current SalesEntryViewModel instance
                Dim billInvNoStr As String = If(IsDBNull(hRow("BillInvoiceNo")), "", hRow("BillInvoiceNo").ToString())
                ' The backing field is written directly with a manual notification, which bypasses
                ' any logic in the BillInvoiceNo setter. A null column becomes an empty string.
                _billInvoiceNo = billInvNoStr
                OnPropertyChanged("BillInvoiceNo")

                ' A null BillDate leaves IssueDate at whatever it held before the recall.
                If Not IsDBNull(hRow("BillDate")) Then
                    IssueDate = Convert.ToDateTime(hRow("BillDate"))
                End If

                ' 2. Party Details
                Dim partyIdCol As String = If(isSales, "CustomerId", "SupplierId")
                ' Sales headers store the party in CustomerId and issue headers in SupplierId.
                ' Both are matched against SuppliersList by SupplierId.
                Dim partyIdVal As String = If(ds.Tables(0).Columns.Contains(partyIdCol) AndAlso Not IsDBNull(hRow(partyIdCol)), hRow(partyIdCol).ToString(), "")

                If Not String.IsNullOrEmpty(partyIdVal) AndAlso SuppliersList IsNot Nothing Then
                    ' The match is exact, case-sensitive string equality. With no match,
                    ' SelectedSupplier becomes Nothing rather than keeping the earlier selection.
                    SelectedSupplier = SuppliersList.FirstOrDefault(Function(c) c.SupplierId = partyIdVal)
                End If

                Dim totCgst As Decimal = If(ds.Tables(0).Columns.Contains("TotCgst") AndAlso Not IsDBNull(hRow("TotCgst")), Convert.ToDecimal(hRow("TotCgst")), 0)
                Dim totSgst As Decimal = If(ds.Tables(0).Columns.Contains("TotSgst") AndAlso Not IsDBNull(hRow("TotSgst")), Convert.ToDecimal(hRow("TotSgst")), 0)
                Dim totIgst As Decimal = If(ds.Tables(0).Columns.Contains("TotIgst") AndAlso Not IsDBNull(hRow("TotIgst")), Convert.ToDecimal(hRow("TotIgst")), 0)

                ' Any IGST marks the party as non-local. CGST or SGST without IGST marks it local;
                ' for example TotIgst 0 and TotCgst 150 gives local. When all three are zero,
                ' IsLocalSupplier is left as it was.
                If totIgst > 0 Then
                    IsLocalSupplier = False
                ElseIf totCgst > 0 OrElse totSgst > 0 Then
                    IsLocalSupplier = True
                End If

                ' 3. Bill Category & Purpose
                Dim billCategoryVal As String = If(ds.Tables(0).Columns.Contains("BillCategory") AndAlso Not IsDBNull(hRow("BillCategory")), hRow("BillCategory").ToString(), "")
                ' An empty category keeps the current BillCategory. That value is also the
                ' fallback Category for summary rows without an Item.
                If Not String.IsNullOrEmpty(billCategoryVal) Then
                    BillCategory = billCategoryVal
                End If

                Dim purposeVal As String = If(ds.Tables(0).Columns.Contains("Purpose") AndAlso Not IsDBNull(hRow("Purpose")), hRow("Purpose").ToString().Trim(), "")
                ' The first pass is a trimmed, case-insensitive exact match against the purpose
                ' names.
                Dim pMatchedPurpose = _allPurposes.FirstOrDefault(Function(p) String.Equals(p.Name.Trim(), purposeVal, StringComparison.OrdinalIgnoreCase))
                If pMatchedPurpose Is Nothing Then
                    ' The fallback takes the first purpose whose name appears inside the stored
                    ' text, so a stored "Repair Work" matches a purpose named "Repair". When
                    ' several names fit, the order of _allPurposes decides.
                    pMatchedPurpose = _allPurposes.FirstOrDefault(Function(p) purposeVal.IndexOf(p.Name.Trim(), StringComparison.OrdinalIgnoreCase) >= 0)
                End If

                If pMatchedPurpose IsNot Nothing Then
                    ' The match from _allPurposes is turned, by id, into the objects held in
                    ' IssueTypesList and PurposesList, and the issue type is assigned first.
                    ' SelectedPurpose becomes Nothing if PurposesList lacks that id.
                    Dim targetType = IssueTypesList.FirstOrDefault(Function(t) t.IssueTypeId = pMatchedPurpose.IssueTypeId)

                    If targetType IsNot Nothing Then
                        SelectedIssueType = targetType
                    End If
                    SelectedPurpose = PurposesList.FirstOrDefault(Function(p) p.SalesPurposeId = pMatchedPurpose.SalesPurposeId)
                End If

                ' 4. Shipping & Transit
                Dim isSummaryGrid As Boolean = False
                ' When the header carries this flag set to true, the summary grid is used even if
                ' items have barcodes.
                If ds.Tables(0).Columns.Contains("IsSummaryGrid") AndAlso Not IsDBNull(hRow("IsSummaryGrid")) Then
                    isSummaryGrid = Convert.ToBoolean(hRow("IsSummaryGrid"))
                End If

                ShippingName = If(ds.Tables(0).Columns.Contains("ShippingName") AndAlso Not IsDBNull(hRow("ShippingName")), hRow("ShippingName").ToString(), "")
                ShippingAddress1 = If(ds.Tables(0).Columns.Contains("ShippingAddress") AndAlso Not IsDBNull(hRow("ShippingAddress")), hRow("ShippingAddress").ToString(), "")
                ShippingGstin = If(ds.Tables(0).Columns.Contains("ShippingGSTIN") AndAlso Not IsDBNull(hRow("ShippingGSTIN")), hRow("ShippingGSTIN").ToString(), "")

                ' Sales and issue results name several transport columns differently, so the
                ' column name is chosen by isSales each time.
                Dim tColMode As String = If(isSales, "TransportMode", "ModeOfTransport")
                ' Missing values fall back to "Road" here, to "Regular" for VehicleType and to 0
                ' for Distance; the other text fields fall back to empty.
                ModeOfTransport = If(ds.Tables(0).Columns.Contains(tColMode) AndAlso Not IsDBNull(hRow(tColMode)), hRow(tColMode).ToString(), "Road")
                TransporterName = If(ds.Tables(0).Columns.Contains("TransporterName") AndAlso Not IsDBNull(hRow("TransporterName")), hRow("TransporterName").ToString(), "")

                Dim tColGstin As String = If(isSales, "TransporterGSTIN", "TransporterGstin")
                TransporterGstin = If(ds.Tables(0).Columns.Contains(tColGstin) AndAlso Not IsDBNull(hRow(tColGstin)), hRow(tColGstin).ToString(), "")

                Dim tColId As String = If(isSales, "TransporterID", "TransporterId")
                TransporterId = If(ds.Tables(0).Columns.Contains(tColId) AndAlso Not IsDBNull(hRow(tColId)), hRow(tColId).ToString(), "")

                VehicleNumber = If(ds.Tables(0).Columns.Contains("VehicleNumber") AndAlso Not IsDBNull(hRow("VehicleNumber")), hRow("VehicleNumber").ToString(), "")
                VehicleType = If(ds.Tables(0).Columns.Contains("VehicleType") AndAlso Not IsDBNull(hRow("VehicleType")), hRow("VehicleType").ToString(), "Regular")
                Distance = If(ds.Tables(0).Columns.Contains("Distance") AndAlso Not IsDBNull(hRow("Distance")), Convert.ToDecimal(hRow("Distance")), 0)

                Dim lrColName As String = If(isSales, "LRNo", "LrGrNo")
                LrGrNo = If(ds.Tables(0).Columns.Contains(lrColName) AndAlso Not IsDBNull(hRow(lrColName)), hRow(lrColName).ToString(), "")

                Dim lrDateColName As String = If(isSales, "LRDate", "LrDate")
                ' A missing or null LR date leaves LrDate unchanged.
                If ds.Tables(0).Columns.Contains(lrDateColName) AndAlso Not IsDBNull(hRow(lrDateColName)) Then
                    LrDate = Convert.ToDateTime(hRow(lrDateColName))
                End If

                Remarks = If(ds.Tables(0).Columns.Contains("Remarks") AndAlso Not IsDBNull(hRow("Remarks")), hRow("Remarks").ToString(), "")

                ' 5. Items Population
                Dim sourceDt As DataTable = If(ds.Tables.Count > 1, ds.Tables(1), New DataTable())
                ' Both grids are cleared whichever is filled, so rows from an earlier transaction
                ' never remain in the unused grid.
                SummaryRows.Clear()
                IssueRows.Clear()

                Dim hasItemBarcodes As Boolean = False
                ' The scan stops at the first real barcode; blank values and "0" count as no
                ' barcode.
                For Each row As DataRow In sourceDt.Rows
                    Dim bc As String = If(sourceDt.Columns.Contains("Barcode") AndAlso Not IsDBNull(row("Barcode")), row("Barcode").ToString().Trim(), "")
                    If Not String.IsNullOrWhiteSpace(bc) AndAlso bc <> "0" Then
                        hasItemBarcodes = True
                        Exit For
                    End If
                Next

                ' Summary mode applies when the header asks for it or when no item has a barcode.
                ' If the flag is false and every barcode is "0", this gives summary on tab 0; if
                ' the flag is false and one row has "B123", this gives detail on tab 1.
                Dim finalIsSummaryGrid As Boolean = isSummaryGrid OrElse Not hasItemBarcodes

                If finalIsSummaryGrid Then
                    SelectedTabIndex = 0
                Else
                    SelectedTabIndex = 1
                End If

                ' Serial numbers start at 1 and follow the row order returned by the query.
                Dim sno As Integer = 1
                If finalIsSummaryGrid Then
                    For Each dr As DataRow In sourceDt.Rows
                        Dim newRow As New SalesSummaryRowViewModel(Me)
                        newRow.SlNo = sno
                        ' Rows without an Item take the bill category; Unit defaults to 1 and
                        ' Purity to "22".
                        newRow.Category = If(sourceDt.Columns.Contains("Item") AndAlso Not IsDBNull(dr("Item")), dr("Item").ToString(), BillCategory)
                        newRow.Unit = If(sourceDt.Columns.Contains("Unit") AndAlso Not IsDBNull(dr("Unit")), Convert.ToInt32(dr("Unit")), 1)
                        newRow.Grwt = If(sourceDt.Columns.Contains("Grwt") AndAlso Not IsDBNull(dr("Grwt")), Convert.ToDecimal(dr("Grwt")), 0)
                        newRow.Stwt = If(sourceDt.Columns.Contains("Stwt") AndAlso Not IsDBNull(dr("Stwt")), Convert.ToDecimal(dr("Stwt")), 0)
                        newRow.Dno = If(sourceDt.Columns.Contains("Dno") AndAlso Not IsDBNull(dr("Dno")), Convert.ToDecimal(dr("Dno")), 0)
                        newRow.Dct = If(sourceDt.Columns.Contains("Dct") AndAlso Not IsDBNull(dr("Dct")), Convert.ToDecimal(dr("Dct")), 0)
                        newRow.Adwt = If(sourceDt.Columns.Contains("Adwt") AndAlso Not IsDBNull(dr("Adwt")), Convert.ToDecimal(dr("Adwt")), 0)
                        newRow.Ntwt = If(sourceDt.Columns.Contains("Ntwt") AndAlso Not IsDBNull(dr("Ntwt")), Convert.ToDecimal(dr("Ntwt")), 0)
                        newRow.Purity = If(sourceDt.Columns.Contains("Purity") AndAlso Not IsDBNull(dr("Purity")), dr("Purity").ToString(), "22")
                        ' Rate is preferred and SaleCost is the fallback; with neither present the
                        ' rate is 0.
                        Dim summaryRate As Decimal = 0
                        If sourceDt.Columns.Contains("Rate") AndAlso Not IsDBNull(dr("Rate")) Then
                            summaryRate = Convert.ToDecimal(dr("Rate"))
                        ElseIf sourceDt.Columns.Contains("SaleCost") AndAlso Not IsDBNull(dr("SaleCost")) Then
                            summaryRate = Convert.ToDecimal(dr("SaleCost"))
                        End If
                        newRow.Rate = summaryRate
                        newRow.Schg = If(sourceDt.Columns.Contains("Schg") AndAlso Not IsDBNull(dr("Schg")), Convert.ToDecimal(dr("Schg")), 0)
                        newRow.Dchg = If(sourceDt.Columns.Contains("Dchg") AndAlso Not IsDBNull(dr("Dchg")), Convert.ToDecimal(dr("Dchg")), 0)
                        newRow.Mchg = If(sourceDt.Columns.Contains("Mchg") AndAlso Not IsDBNull(dr("Mchg")), Convert.ToDecimal(dr("Mchg")), 0)
                        newRow.OthChg = If(sourceDt.Columns.Contains("OthChg") AndAlso Not IsDBNull(dr("OthChg")), Convert.ToDecimal(dr("OthChg")), 0)
                        ' RowAmount is preferred and TotalValue is the fallback. The stored amount
                        ' is copied as-is into TotalValue.
                        Dim summaryTotal As Decimal = 0
                        If sourceDt.Columns.Contains("RowAmount") AndAlso Not IsDBNull(dr("RowAmount")) Then
                            summaryTotal = Convert.ToDecimal(dr("RowAmount"))
                        ElseIf sourceDt.Columns.Contains("TotalValue") AndAlso Not IsDBNull(dr("TotalValue")) Then
                            summaryTotal = Convert.ToDecimal(dr("TotalValue"))
                        End If
                        newRow.TotalValue = summaryTotal
                        SummaryRows.Add(newRow)
                        sno += 1
                    Next
                    ' An empty item table still leaves one editable summary row.
                    If SummaryRows.Count = 0 Then AddSummaryRow()
                Else
                    For Each dr As DataRow In sourceDt.Rows
                        Dim newRow As New SalesRowViewModel(Me)
                        newRow.SlNo = sno
                        ' Unlike the scan above, the barcode is kept untrimmed and may be "0".
                        newRow.Barcode = If(sourceDt.Columns.Contains("Barcode") AndAlso Not IsDBNull(dr("Barcode")), dr("Barcode").ToString(), "")
                        newRow.Huid = If(sourceDt.Columns.Contains("Huid") AndAlso Not IsDBNull(dr("Huid")), dr("Huid").ToString(), "")
                        newRow.Metal = If(sourceDt.Columns.Contains("Metal") AndAlso Not IsDBNull(dr("Metal")), dr("Metal").ToString(), "")
                        newRow.ItemName = If(sourceDt.Columns.Contains("Item") AndAlso Not IsDBNull(dr("Item")), dr("Item").ToString(), "")
                        newRow.Make = If(sourceDt.Columns.Contains("Make") AndAlso Not IsDBNull(dr("Make")), dr("Make").ToString(), "")
                        newRow.Unit = If(sourceDt.Columns.Contains("Unit") AndAlso Not IsDBNull(dr("Unit")), Convert.ToInt32(dr("Unit")), 1)
                        newRow.Grwt = If(sourceDt.Columns.Contains("Grwt") AndAlso Not IsDBNull(dr("Grwt")), Convert.ToDecimal(dr("Grwt")), 0)
                        newRow.Stwt = If(sourceDt.Columns.Contains("Stwt") AndAlso Not IsDBNull(dr("Stwt")), Convert.ToDecimal(dr("Stwt")), 0)
                        newRow.Dno = If(sourceDt.Columns.Contains("Dno") AndAlso Not IsDBNull(dr("Dno")), Convert.ToDecimal(dr("Dno")), 0)
                        newRow.Dct = If(sourceDt.Columns.Contains("Dct") AndAlso Not IsDBNull(dr("Dct")), Convert.ToDecimal(dr("Dct")), 0)
                        newRow.Adwt = If(sourceDt.Columns.Contains("Adwt") AndAlso Not IsDBNull(dr("Adwt")), Convert.ToDecimal(dr("Adwt")), 0)
                        newRow.Ntwt = If(sourceDt.Columns.Contains("Ntwt") AndAlso Not IsDBNull(dr("Ntwt")), Convert.ToDecimal(dr("Ntwt")), 0)
                        newRow.Purity = If(sourceDt.Columns.Contains("Purity") AndAlso Not IsDBNull(dr("Purity")), dr("Purity").ToString(), "22")
                        Dim tableRate As Decimal = 0
                        If sourceDt.Columns.Contains("Rate") AndAlso Not IsDBNull(dr("Rate")) Then
                            tableRate = Convert.ToDecimal(dr("Rate"))
                        ElseIf sourceDt.Columns.Contains("SaleCost") AndAlso Not IsDBNull(dr("SaleCost")) Then
                            tableRate = Convert.ToDecimal(dr("SaleCost"))
                        End If
                        newRow.Rate = tableRate
                        ' Tagwt and PurCost exist only on detail rows; summary rows do not read
                        ' them.
                        newRow.Tagwt = If(sourceDt.Columns.Contains("Tagwt") AndAlso Not IsDBNull(dr("Tagwt")), Convert.ToDecimal(dr("Tagwt")), 0)
                        newRow.PurCost = If(sourceDt.Columns.Contains("PurCost") AndAlso Not IsDBNull(dr("PurCost")), Convert.ToDecimal(dr("PurCost")), 0)
                        newRow.Schg = If(sourceDt.Columns.Contains("Schg") AndAlso Not IsDBNull(dr("Schg")), Convert.ToDecimal(dr("Schg")), 0)
                        newRow.Dchg = If(sourceDt.Columns.Contains("Dchg") AndAlso Not IsDBNull(dr("Dchg")), Convert.ToDecimal(dr("Dchg")), 0)
                        newRow.Mchg = If(sourceDt.Columns.Contains("Mchg") AndAlso Not IsDBNull(dr("Mchg")), Convert.ToDecimal(dr("Mchg")), 0)
                        newRow.OthChg = If(sourceDt.Columns.Contains("OthChg") AndAlso Not IsDBNull(dr("OthChg")), Convert.ToDecimal(dr("OthChg")), 0)
                        Dim detailTotal As Decimal = 0
                        If sourceDt.Columns.Contains("RowAmount") AndAlso Not IsDBNull(dr("RowAmount")) Then
                            detailTotal = Convert.ToDecimal(dr("RowAmount"))
                        ElseIf sourceDt.Columns.Contains("TotalValue") AndAlso Not IsDBNull(dr("TotalValue")) Then
                            detailTotal = Convert.ToDecimal(dr("TotalValue"))
                        End If
                        newRow.TotalValue = detailTotal
                        IssueRows.Add(newRow)
                        sno += 1
                    Next
                    ' An empty item table still leaves one editable detail row.
                    If IssueRows.Count = 0 Then AddRow()
                End If

                ' Service rows are cleared even when no third table is returned, so a recall never
                ' keeps services from the previous bill.
                ServiceRows.Clear()
                If ds.Tables.Count > 2 Then
                    Dim svcDt As DataTable = ds.Tables(2)
                    If svcDt IsNot Nothing AndAlso svcDt.Rows.Count > 0 Then
                        For Each r As DataRow In svcDt.Rows
                            Dim cVal As Decimal = If(svcDt.Columns.Contains("CGSTAmount") AndAlso Not IsDBNull(r("CGSTAmount")), Convert.ToDecimal(r("CGSTAmount")), 0)
                            Dim sVal As Decimal = If(svcDt.Columns.Contains("SGSTAmount") AndAlso Not IsDBNull(r("SGSTAmount")), Convert.ToDecimal(r("SGSTAmount")), 0)
                            Dim iVal As Decimal = If(svcDt.Columns.Contains("IGSTAmount") AndAlso Not IsDBNull(r("IGSTAmount")), Convert.ToDecimal(r("IGSTAmount")), 0)
                            Dim cPer As Decimal = If(svcDt.Columns.Contains("CGSTPer") AndAlso Not IsDBNull(r("CGSTPer")), Convert.ToDecimal(r("CGSTPer")), 0)
                            Dim sPer As Decimal = If(svcDt.Columns.Contains("SGSTPer") AndAlso Not IsDBNull(r("SGSTPer")), Convert.ToDecimal(r("SGSTPer")), 0)
                            Dim iPer As Decimal = If(svcDt.Columns.Contains("IGSTPer") AndAlso Not IsDBNull(r("IGSTPer")), Convert.ToDecimal(r("IGSTPer")), 0)

                            ' The row's GST rate is the sum of the three parts; for example, 1.5
                            ' CGST plus 1.5 SGST plus 0 IGST gives 3.
                            Dim totalPer As Decimal = cPer + sPer + iPer
                            Dim totalCGST As Decimal = cVal
                            Dim totalSGST As Decimal = sVal
                            ' For a non-local party, the IGST amount is split into the CGST and
                            ' SGST fields. CGST takes the rounded half and SGST the remainder, so
                            ' 36.25 becomes 18.12 and 18.13, which sums to 36.25. This relies on
                            ' IsLocalSupplier as set from the header totals above.
                            If Not IsLocalSupplier AndAlso iVal > 0 Then
                                totalCGST = Math.Round(iVal / 2, 2)
                                totalSGST = iVal - totalCGST
                            End If

                            Dim sr As New SalesServiceRowViewModel(Me) With {
                                .Service = If(svcDt.Columns.Contains("ServiceName") AndAlso Not IsDBNull(r("ServiceName")), r("ServiceName").ToString(), ""),
                                .BillNo = If(svcDt.Columns.Contains("ServiceBillNo") AndAlso Not IsDBNull(r("ServiceBillNo")), r("ServiceBillNo").ToString(), ""),
                                .Value = If(svcDt.Columns.Contains("ServiceValue") AndAlso Not IsDBNull(r("ServiceValue")), Convert.ToDecimal(r("ServiceValue")), 0),
                                .Rdof = If(svcDt.Columns.Contains("Rdof") AndAlso Not IsDBNull(r("Rdof")), Convert.ToDecimal(r("Rdof")), 0)
                            }
                            ' A zero total rate leaves GstPer at the row's own initial value
                            ' instead of forcing 0.
                            If totalPer > 0 Then sr.GstPer = totalPer
                            sr.CGST = totalCGST
                            sr.SGST = totalSGST
                            ServiceRows.Add(sr)
                        Next
                    End If
                End If

                ' BillInvoiceNo is assigned and announced again after all grids and services are
                ' filled, so the recalled number is the last value the bindings receive.
                _billInvoiceNo = billInvNoStr
                OnPropertyChanged("BillInvoiceNo")

                Dim roundOffVal As Decimal = If(ds.Tables(0).Columns.Contains("RoundOff") AndAlso Not IsDBNull(hRow("RoundOff")), Convert.ToDecimal(hRow("RoundOff")), 0)
                ' The internal flag brackets the assignment so that the RoundOff setter can tell
                ' it comes from here. _isManualRoundOff is set afterwards, before UpdateTotals, so
                ' the stored round-off is treated as manual.
                _isInternalRoundOffUpdate = True
                RoundOff = roundOffVal
                _isInternalRoundOffUpdate = False
                _isManualRoundOff = True
                ' The recall flag is cleared before UpdateTotals, so totals are computed under the
                ' normal rules with the recalled rows.
                _isRecalling = False
                UpdateTotals()
            End If

        Catch ex As Exception
            ' Any failure, such as a missing id column or an unconvertible value, is only
            ' reported. Fields filled before the failure keep their new values.
            MessageBoxHelper.MsgBox("Error recalling transaction for edit: " & ex.Message, MsgBoxStyle.Exclamation, "Edit Recall Error")
        Finally
            _isRecalling = False ' Ensure flag is reset
            ' IsSaving is cleared through the dispatcher at Background priority when a WPF
            ' application is running; otherwise it is cleared directly.
            If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                ' PRIORITY: Background to allow all data-binding and Loaded events to settle first
                System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                              IsSaving = False
                                                                          End Sub, System.Windows.Threading.DispatcherPriority.Background)
            Else
                IsSaving = False
            End If
        End Try
    End Sub

End Class

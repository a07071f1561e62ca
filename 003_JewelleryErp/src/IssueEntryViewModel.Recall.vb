' Recalls a saved sales or issue bill into the entry screen for editing. One stored-procedure call
' returns up to three tables: the bill header, its item lines and its service lines. The header
' decides the transaction type, the party, the GST locality, the purpose and issue type, the
' category and the transport fields. The item lines go into either the summary grid or the barcode
' item grid, and service rows are rebuilt with their saved tax split. Recall and progress flags
' bracket the whole load, and UpdateTotals runs only after every collection is filled and the
' saved round-off is in place.
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports JewelleryErp.OtherSettlementRowViewModel
Imports JewelleryErp.Partial_GoldIssueEntry
Imports JewelleryErp.Partial_SilverIssueEntry
Imports JewelleryErp.Services
Imports JewelleryErp.Services.ThreeDesignService
Imports MySql.Data.MySqlClient
Imports GarsaVia
Imports SalesSystem.My.Resources

Partial Public Class IssueEntryViewModel
    Inherits ViewModelBase

    ' ============================================================
    '  EDIT MODE - RECALL EXISTING ISSUE/SALES BILL
    ' ============================================================

    ' Method to load transaction for edit
    Public Sub LoadTransactionForEdit(invoiceNo As String)
        ' A blank or whitespace-only invoice number returns before any flag is raised, so the
        ' screen state is left exactly as it was.
        If String.IsNullOrWhiteSpace(invoiceNo) Then Return

        ' _isRecalling stays True while properties are assigned one by one below. It is cleared
        ' just before UpdateTotals on success and again in Finally for the error and no-data
        ' paths.
        _isRecalling = True
        IsSaving = True ' Begin progress status
        SavingStatusMessage = "Recalling Invoice Details... Please wait..."

        Try
            ' The invoice number is passed both as trimmed text and as a Long. Long.TryParse
            ' accepts surrounding spaces, so " 42 " gives Id 42, while a non-numeric value such as
            ' "INV-12" leaves Id at 0 and only the text form is usable.
            Dim invNo As Long = 0
            Long.TryParse(invoiceNo, invNo)

            ' Call the dynamic recall DBHelper function
            Dim ds = DBHelper.ExecuteIssueGeneralDataSet("GET_TRANSACTION_FOR_EDIT",
                          New With {.InvoiceNo = invoiceNo.Trim(), .Id = invNo})

            ' When the dataset is missing or its first table has no rows, nothing on the screen
            ' changes and no message is shown. Finally still clears the flags.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                ' Only the first header row is read, even if the procedure returns more than one.
                Dim row = ds.Tables(0).Rows(0)
                ' Determine transaction type to set correct column names
                Dim transType As String = If(ds.Tables(0).Columns.Contains("TransType") AndAlso Not IsDBNull(row("TransType")), row("TransType").ToString().ToUpper(), "SALES")
                ' A missing or null TransType defaults to "SALES". The value is upper-cased first,
                ' so "sales" also counts as a sale, and any other text, such as "ISSUE", takes the
                ' issue branch.
                Dim isSales = (transType = "SALES")

                ' Set Editing IDs
                If isSales Then
                    ' Exactly one of the two editing ids is left non-zero, which tells later code
                    ' whether it is editing a sale or an issue. A missing SalesId or IssueId
                    ' column, or a null value, throws here and ends the recall through the Catch
                    ' block.
                    _editingSalesId = Convert.ToInt64(row("SalesId"))
                    _editingIssueId = 0
                Else
                    _editingIssueId = Convert.ToInt64(row("IssueId"))
                    _editingSalesId = 0
                End If

                ' BillInvoiceNo is read without a Columns.Contains check, so this column must be
                ' present in the header table.
                Dim billInvNo = If(IsDBNull(row("BillInvoiceNo")), "", row("BillInvoiceNo").ToString())
                ' The backing field is written directly and the change is raised by hand, so any
                ' logic in the BillInvoiceNo setter is skipped during recall.
                _billInvoiceNo = billInvNo
                OnPropertyChanged("BillInvoiceNo")

                ' Set IssueDate from database
                If Not IsDBNull(row("BillDate")) Then
                    ' A null BillDate leaves IssueDate at whatever value it already had.
                    IssueDate = Convert.ToDateTime(row("BillDate"))
                End If

                ' Set Selected Supplier / Customer based on TransType
                Dim supplierOrCustomerCol = If(isSales, "CustomerId", "SupplierId")
                ' Sales bills store the party in CustomerId and issue bills store it in
                ' SupplierId. Both are looked up in the same SuppliersList.
                Dim supplierId As String = If(ds.Tables(0).Columns.Contains(supplierOrCustomerCol) AndAlso Not IsDBNull(row(supplierOrCustomerCol)),
                                              row(supplierOrCustomerCol).ToString(), "")

                If Not String.IsNullOrEmpty(supplierId) AndAlso SuppliersList IsNot Nothing Then
                    ' When the id is not in the list, FirstOrDefault clears SelectedSupplier to
                    ' Nothing. An empty id or a Nothing list leaves the previous selection
                    ' untouched.
                    Me.SelectedSupplier = SuppliersList.FirstOrDefault(Function(s) s.Id = supplierId)
                End If

                ' Set IsLocalSupplier flag
                Dim totCgst As Decimal = If(ds.Tables(0).Columns.Contains("TotCgst") AndAlso Not IsDBNull(row("TotCgst")), Convert.ToDecimal(row("TotCgst")), 0D)
                Dim totSgst As Decimal = If(ds.Tables(0).Columns.Contains("TotSgst") AndAlso Not IsDBNull(row("TotSgst")), Convert.ToDecimal(row("TotSgst")), 0D)
                ' IGST takes precedence: any IGST above zero marks the party as non-local. For
                ' example, TotIgst 0 with TotCgst 150 marks it local, and all three at zero leave
                ' IsLocalSupplier unchanged.
                If If(ds.Tables(0).Columns.Contains("TotIgst") AndAlso Not IsDBNull(row("TotIgst")), Convert.ToDecimal(row("TotIgst")), 0D) > 0 Then
                    Me.IsLocalSupplier = False
                ElseIf totCgst > 0 OrElse totSgst > 0 Then
                    Me.IsLocalSupplier = True
                End If

                ' A missing or null Purpose becomes an empty string before matching.
                Dim purposeText = If(ds.Tables(0).Columns.Contains("Purpose") AndAlso Not IsDBNull(row("Purpose")), row("Purpose").ToString().Trim(), "")

                ' First Check against SystemName
                Dim matchedPurpose As PurposeItem = Me._allPurposes.FirstOrDefault(Function(p) p.SystemName IsNot Nothing AndAlso p.SystemName = purposeText)

                ' If not matched to a system name, attempt to match by Type String (Text or Description)
                If matchedPurpose Is Nothing Then
                    ' The fallback search accepts a match on either Text or Description, and the
                    ' first purpose in _allPurposes that matches wins.
                    matchedPurpose = Me._allPurposes.FirstOrDefault(Function(p) p.Text = purposeText OrElse p.Description = purposeText)
                End If

                ' === Populate Issue Types ===
                If matchedPurpose IsNot Nothing Then
                    ' The issue type comes from the matched purpose's Type. If that type is not in
                    ' IssueTypesList, the current SelectedIssueType is kept.
                    Dim matchedIT = IssueTypesList.FirstOrDefault(Function(t) t.Type = matchedPurpose.Type)
                    If matchedIT IsNot Nothing Then
                        SelectedIssueType = matchedIT
                    End If
                    ' SelectedPurpose is looked up after the issue type has been assigned, so the
                    ' search runs against PurposesList as it stands after that assignment. A miss
                    ' sets it to Nothing.
                    SelectedPurpose = PurposesList.FirstOrDefault(Function(p) p.Text = matchedPurpose.Text)
                End If

                ' Set category (restores items list)
                Dim category As String = If(ds.Tables(0).Columns.Contains("BillCategory") AndAlso Not IsDBNull(row("BillCategory")), row("BillCategory").ToString(), "")
                ' An empty category leaves BillCategory as it was.
                If Not String.IsNullOrEmpty(category) Then
                    ' The saved category is added to ItemsList when absent, so BillCategory can be
                    ' set to a value that is actually in the list.
                    If Not ItemsList.Contains(category) Then ItemsList.Add(category)
                    BillCategory = category
                End If

                ' Determine if it's summary grid or item grid
                Dim isSummary As Boolean = False
                If ds.Tables(0).Columns.Contains("IsSummaryGrid") AndAlso Not IsDBNull(row("IsSummaryGrid")) Then
                    ' IsSummaryGrid only forces summary mode. A False or missing value still
                    ' allows summary mode when no barcodes are found below.
                    isSummary = Convert.ToBoolean(row("IsSummaryGrid"))
                End If

                ' ===== LOAD TABLE 0 HEADER FIELDS (from *_bills table) =====
                ShippingName = If(ds.Tables(0).Columns.Contains("ShippingName") AndAlso Not IsDBNull(row("ShippingName")), row("ShippingName").ToString(), "")
                ' Header text fields default to empty strings when the column is missing or null,
                ' except where a default value is given on the line.
                ShippingAddress1 = If(ds.Tables(0).Columns.Contains("ShippingAddress") AndAlso Not IsDBNull(row("ShippingAddress")), row("ShippingAddress").ToString(), "")
                ShippingGstin = If(ds.Tables(0).Columns.Contains("ShippingGSTIN") AndAlso Not IsDBNull(row("ShippingGSTIN")), row("ShippingGSTIN").ToString(), "")
                ' Several transport columns are spelled differently for sales and issue bills:
                ' TransportMode against ModeOfTransport, TransporterGSTIN against
                ' TransporterGstin, TransporterID against TransporterId, LRNo against LrGrNo, and
                ' LRDate against LrDate.
                Dim transportModeCol = If(isSales, "TransportMode", "ModeOfTransport")
                ' A missing transport mode falls back to "Road".
                ModeOfTransport = If(ds.Tables(0).Columns.Contains(transportModeCol) AndAlso Not IsDBNull(row(transportModeCol)), row(transportModeCol).ToString(), "Road")
                TransporterName = If(ds.Tables(0).Columns.Contains("TransporterName") AndAlso Not IsDBNull(row("TransporterName")), row("TransporterName").ToString(), "")
                Dim transportGstinCol = If(isSales, "TransporterGSTIN", "TransporterGstin")
                TransporterGstin = If(ds.Tables(0).Columns.Contains(transportGstinCol) AndAlso Not IsDBNull(row(transportGstinCol)), row(transportGstinCol).ToString(), "")
                Dim transportIdCol = If(isSales, "TransporterID", "TransporterId")
                TransporterId = If(ds.Tables(0).Columns.Contains(transportIdCol) AndAlso Not IsDBNull(row(transportIdCol)), row(transportIdCol).ToString(), "")
                VehicleNumber = If(ds.Tables(0).Columns.Contains("VehicleNumber") AndAlso Not IsDBNull(row("VehicleNumber")), row("VehicleNumber").ToString(), "")
                ' A missing vehicle type falls back to "Regular".
                VehicleType = If(ds.Tables(0).Columns.Contains("VehicleType") AndAlso Not IsDBNull(row("VehicleType")), row("VehicleType").ToString(), "Regular")
                Distance = If(ds.Tables(0).Columns.Contains("Distance") AndAlso Not IsDBNull(row("Distance")), Convert.ToDecimal(row("Distance")), 0D)
                Dim lrNoCol = If(isSales, "LRNo", "LrGrNo")
                LrGrNo = If(ds.Tables(0).Columns.Contains(lrNoCol) AndAlso Not IsDBNull(row(lrNoCol)), row(lrNoCol).ToString(), "")
                Dim lrDateCol = If(isSales, "LRDate", "LrDate")
                ' Like BillDate, a missing or null LR date keeps the current LrDate instead of
                ' clearing it.
                If ds.Tables(0).Columns.Contains(lrDateCol) AndAlso Not IsDBNull(row(lrDateCol)) Then
                    LrDate = Convert.ToDateTime(row(lrDateCol))
                End If
                Remarks = If(ds.Tables(0).Columns.Contains("Remarks") AndAlso Not IsDBNull(row("Remarks")), row("Remarks").ToString(), "")

                ' === Handle Table 1 (Items) - AUTO-DETECT based on Barcode presence ===
                Dim dtItems As System.Data.DataTable = If(ds.Tables.Count > 1, ds.Tables(1), New System.Data.DataTable())

                ' Both grids are cleared before either is filled, so rows from a previously shown
                ' bill never stay in the grid that is not used.
                SummaryRows.Clear()
                IssueRows.Clear()

                ' Determine if we have actual item data with barcodes (inventory items)
                Dim hasBarcodeData As Boolean = False
                For Each chk As System.Data.DataRow In dtItems.Rows
                    Dim barcode = If(dtItems.Columns.Contains("Barcode") AndAlso Not IsDBNull(chk("Barcode")), chk("Barcode").ToString().Trim(), "")
                    ' Blank barcodes and the literal "0" do not count as real barcodes. For
                    ' example, barcodes "", "0", "A1" make hasBarcodeData True at the third row.
                    If Not String.IsNullOrWhiteSpace(barcode) AndAlso barcode <> "0" Then
                        hasBarcodeData = True
                        Exit For
                    End If
                Next

                ' Auto-detect: Summary if IsSummaryGrid=True OR if there are NO barcodes (typed data)
                Dim showAsSummary As Boolean = isSummary OrElse Not hasBarcodeData

                ' Tab index 1 shows the summary grid and 0 shows the item grid. An empty item
                ' table has no barcodes, so it always lands on the summary tab.
                Me.SelectedTabIndex = If(showAsSummary, 1, 0)

                Dim slNo As Integer = 1
                If showAsSummary Then
                    ' Load into summary grid (name/weight mode)
                    For Each r As System.Data.DataRow In dtItems.Rows
                        Dim vm As New IssueSummaryRowViewModel(Me)
                        vm.SlNo = slNo
                        ' A summary row with no Item value falls back to the header BillCategory,
                        ' whereas the item grid falls back to an empty ItemName.
                        vm.Category = If(dtItems.Columns.Contains("Item") AndAlso Not IsDBNull(r("Item")), r("Item").ToString(), BillCategory)
                        ' Unit defaults to 1 and the numeric weight and charge fields default to 0
                        ' when absent or null.
                        vm.Unit = If(dtItems.Columns.Contains("Unit") AndAlso Not IsDBNull(r("Unit")), Convert.ToInt32(r("Unit")), 1)
                        vm.Grwt = If(dtItems.Columns.Contains("Grwt") AndAlso Not IsDBNull(r("Grwt")), Convert.ToDecimal(r("Grwt")), 0D)
                        vm.Stwt = If(dtItems.Columns.Contains("Stwt") AndAlso Not IsDBNull(r("Stwt")), Convert.ToDecimal(r("Stwt")), 0D)
                        vm.Dno = If(dtItems.Columns.Contains("Dno") AndAlso Not IsDBNull(r("Dno")), Convert.ToDecimal(r("Dno")), 0D)
                        vm.Dct = If(dtItems.Columns.Contains("Dct") AndAlso Not IsDBNull(r("Dct")), Convert.ToDecimal(r("Dct")), 0D)
                        vm.Adwt = If(dtItems.Columns.Contains("Adwt") AndAlso Not IsDBNull(r("Adwt")), Convert.ToDecimal(r("Adwt")), 0D)
                        vm.Ntwt = If(dtItems.Columns.Contains("Ntwt") AndAlso Not IsDBNull(r("Ntwt")), Convert.ToDecimal(r("Ntwt")), 0D)
                        ' Purity is kept as text and defaults to "22" when missing.
                        vm.Purity = If(dtItems.Columns.Contains("Purity") AndAlso Not IsDBNull(r("Purity")), r("Purity").ToString(), "22")

                        ' Map rates
                        Dim rate As Decimal = 0D
                        ' Rate takes precedence over SaleCost, and the rate is 0 only when both
                        ' are absent or null.
                        If dtItems.Columns.Contains("Rate") AndAlso Not IsDBNull(r("Rate")) Then
                            rate = Convert.ToDecimal(r("Rate"))
                        ElseIf dtItems.Columns.Contains("SaleCost") AndAlso Not IsDBNull(r("SaleCost")) Then
                            rate = Convert.ToDecimal(r("SaleCost"))
                        End If
                        vm.Rate = rate

                        ' Other charges
                        vm.Schg = If(dtItems.Columns.Contains("Schg") AndAlso Not IsDBNull(r("Schg")), Convert.ToDecimal(r("Schg")), 0D)
                        vm.Dchg = If(dtItems.Columns.Contains("Dchg") AndAlso Not IsDBNull(r("Dchg")), Convert.ToDecimal(r("Dchg")), 0D)
                        vm.Mchg = If(dtItems.Columns.Contains("Mchg") AndAlso Not IsDBNull(r("Mchg")), Convert.ToDecimal(r("Mchg")), 0D)
                        vm.OthChg = If(dtItems.Columns.Contains("OthChg") AndAlso Not IsDBNull(r("OthChg")), Convert.ToDecimal(r("OthChg")), 0D)

                        Dim rowAmt As Decimal = 0D
                        ' The stored RowAmount takes precedence over TotalValue. The saved amount
                        ' is put on the row as it is, not recomputed from the weights and rates
                        ' set above.
                        If dtItems.Columns.Contains("RowAmount") AndAlso Not IsDBNull(r("RowAmount")) Then
                            rowAmt = Convert.ToDecimal(r("RowAmount"))
                        ElseIf dtItems.Columns.Contains("TotalValue") AndAlso Not IsDBNull(r("TotalValue")) Then
                            rowAmt = Convert.ToDecimal(r("TotalValue"))
                        End If
                        vm.TotalValue = rowAmt

                        SummaryRows.Add(vm)

                        slNo += 1
                    Next
                    ' When the table held no rows, one blank summary row is added so the grid is
                    ' never empty in edit mode.
                    If SummaryRows.Count = 0 Then AddSummaryRow()
                Else
                    ' Load into item grid (barcode mode)
                    For Each r As System.Data.DataRow In dtItems.Rows
                        Dim vm As New IssueRowViewModel(Me)
                        vm.SlNo = slNo
                        ' Barcode-mode rows also restore Barcode, Huid, Metal and Make, plus Tagwt
                        ' and PurCost further down. The summary rows do not carry these fields.
                        vm.Barcode = If(dtItems.Columns.Contains("Barcode") AndAlso Not IsDBNull(r("Barcode")), r("Barcode").ToString(), "")
                        vm.Huid = If(dtItems.Columns.Contains("Huid") AndAlso Not IsDBNull(r("Huid")), r("Huid").ToString(), "")
                        vm.Metal = If(dtItems.Columns.Contains("Metal") AndAlso Not IsDBNull(r("Metal")), r("Metal").ToString(), "")
                        vm.ItemName = If(dtItems.Columns.Contains("Item") AndAlso Not IsDBNull(r("Item")), r("Item").ToString(), "")
                        vm.Make = If(dtItems.Columns.Contains("Make") AndAlso Not IsDBNull(r("Make")), r("Make").ToString(), "")
                        vm.Unit = If(dtItems.Columns.Contains("Unit") AndAlso Not IsDBNull(r("Unit")), Convert.ToInt32(r("Unit")), 1)
                        vm.Grwt = If(dtItems.Columns.Contains("Grwt") AndAlso Not IsDBNull(r("Grwt")), Convert.ToDecimal(r("Grwt")), 0D)
                        vm.Stwt = If(dtItems.Columns.Contains("Stwt") AndAlso Not IsDBNull(r("Stwt")), Convert.ToDecimal(r("Stwt")), 0D)
                        vm.Dno = If(dtItems.Columns.Contains("Dno") AndAlso Not IsDBNull(r("Dno")), Convert.ToDecimal(r("Dno")), 0D)
                        vm.Dct = If(dtItems.Columns.Contains("Dct") AndAlso Not IsDBNull(r("Dct")), Convert.ToDecimal(r("Dct")), 0D)
                        vm.Adwt = If(dtItems.Columns.Contains("Adwt") AndAlso Not IsDBNull(r("Adwt")), Convert.ToDecimal(r("Adwt")), 0D)
                        vm.Ntwt = If(dtItems.Columns.Contains("Ntwt") AndAlso Not IsDBNull(r("Ntwt")), Convert.ToDecimal(r("Ntwt")), 0D)
                        vm.Purity = If(dtItems.Columns.Contains("Purity") AndAlso Not IsDBNull(r("Purity")), r("Purity").ToString(), "22")

                        ' Map rates
                        Dim rate As Decimal = 0D
                        ' The rate uses the same Rate-then-SaleCost fallback as the summary grid.
                        If dtItems.Columns.Contains("Rate") AndAlso Not IsDBNull(r("Rate")) Then
                            rate = Convert.ToDecimal(r("Rate"))
                        ElseIf dtItems.Columns.Contains("SaleCost") AndAlso Not IsDBNull(r("SaleCost")) Then
                            rate = Convert.ToDecimal(r("SaleCost"))
                        End If
                        vm.Rate = rate

                        vm.Tagwt = If(dtItems.Columns.Contains("Tagwt") AndAlso Not IsDBNull(r("Tagwt")), Convert.ToDecimal(r("Tagwt")), 0D)
                        vm.PurCost = If(dtItems.Columns.Contains("PurCost") AndAlso Not IsDBNull(r("PurCost")), Convert.ToDecimal(r("PurCost")), 0D)
                        vm.Schg = If(dtItems.Columns.Contains("Schg") AndAlso Not IsDBNull(r("Schg")), Convert.ToDecimal(r("Schg")), 0D)
                        vm.Dchg = If(dtItems.Columns.Contains("Dchg") AndAlso Not IsDBNull(r("Dchg")), Convert.ToDecimal(r("Dchg")), 0D)
                        vm.Mchg = If(dtItems.Columns.Contains("Mchg") AndAlso Not IsDBNull(r("Mchg")), Convert.ToDecimal(r("Mchg")), 0D)
                        vm.OthChg = If(dtItems.Columns.Contains("OthChg") AndAlso Not IsDBNull(r("OthChg")), Convert.ToDecimal(r("OthChg")), 0D)

                        Dim rowAmt As Decimal = 0D
                        ' The row amount uses the same RowAmount-then-TotalValue fallback as the
                        ' summary grid.
                        If dtItems.Columns.Contains("RowAmount") AndAlso Not IsDBNull(r("RowAmount")) Then
                            rowAmt = Convert.ToDecimal(r("RowAmount"))
                        ElseIf dtItems.Columns.Contains("TotalValue") AndAlso Not IsDBNull(r("TotalValue")) Then
                            rowAmt = Convert.ToDecimal(r("TotalValue"))
                        End If
                        vm.TotalValue = rowAmt

                        IssueRows.Add(vm)

                        slNo += 1
                    Next
                    ' This branch runs only when a real barcode was found, so it is normally
                    ' non-empty. AddRow still guarantees at least one row.
                    If IssueRows.Count = 0 Then AddRow()
                End If

                ' ===== LOAD SERVICE ROWS (Table 2) =====
                ' Unconditionally clear existing rows to prevent them staying visible
                ServiceRows.Clear()
                ' Without a third table, the service grid stays empty after the Clear above.
                Dim dtServices As System.Data.DataTable = If(ds.Tables.Count > 2, ds.Tables(2), Nothing)

                If dtServices IsNot Nothing AndAlso dtServices.Rows.Count > 0 Then
                    For Each svcRow As System.Data.DataRow In dtServices.Rows
                        ' Assuming saved values are intra-state splits
                        Dim savedCGST = If(dtServices.Columns.Contains("CGSTAmount") AndAlso Not IsDBNull(svcRow("CGSTAmount")), Convert.ToDecimal(svcRow("CGSTAmount")), 0D)
                        Dim savedSGST = If(dtServices.Columns.Contains("SGSTAmount") AndAlso Not IsDBNull(svcRow("SGSTAmount")), Convert.ToDecimal(svcRow("SGSTAmount")), 0D)
                        Dim savedIGST = If(dtServices.Columns.Contains("IGSTAmount") AndAlso Not IsDBNull(svcRow("IGSTAmount")), Convert.ToDecimal(svcRow("IGSTAmount")), 0D)

                        Dim svcCGSTPer = If(dtServices.Columns.Contains("CGSTPer") AndAlso Not IsDBNull(svcRow("CGSTPer")), Convert.ToDecimal(svcRow("CGSTPer")), 0D)
                        Dim svcSGSTPer = If(dtServices.Columns.Contains("SGSTPer") AndAlso Not IsDBNull(svcRow("SGSTPer")), Convert.ToDecimal(svcRow("SGSTPer")), 0D)
                        Dim svcIGSTPer = If(dtServices.Columns.Contains("IGSTPer") AndAlso Not IsDBNull(svcRow("IGSTPer")), Convert.ToDecimal(svcRow("IGSTPer")), 0D)
                        ' The stored CGST, SGST and IGST percentages are added together into a
                        ' single GST percentage for the row.
                        Dim totalSvcGstPer = svcCGSTPer + svcSGSTPer + svcIGSTPer

                        Dim dispCGST = savedCGST
                        Dim dispSGST = savedSGST

                        ' If an Interstate Billing state it was recorded IGST, mirror exactly back to GUI's UI view fields
                        If Not Me.IsLocalSupplier AndAlso savedIGST > 0 Then
                            dispCGST = Math.Round(savedIGST / 2, 2)
                            dispSGST = Math.Round(savedIGST / 2, 2)
                        End If

                        Dim newSvcRow As New IssueServiceRowViewModel(Me) With {
                            .Service = If(dtServices.Columns.Contains("ServiceName") AndAlso Not IsDBNull(svcRow("ServiceName")), svcRow("ServiceName").ToString(), ""),
                            .BillNo = If(dtServices.Columns.Contains("ServiceBillNo") AndAlso Not IsDBNull(svcRow("ServiceBillNo")), svcRow("ServiceBillNo").ToString(), ""),
                            .Value = If(dtServices.Columns.Contains("ServiceValue") AndAlso Not IsDBNull(svcRow("ServiceValue")), Convert.ToDecimal(svcRow("ServiceValue")), 0D),
                            .Rdof = If(dtServices.Columns.Contains("Rdof") AndAlso Not IsDBNull(svcRow("Rdof")), Convert.ToDecimal(svcRow("Rdof")), 0D)
                        }
                        ' A zero total percentage leaves the row's own GstPer as it was
                        ' constructed.
                        If totalSvcGstPer > 0 Then
                            newSvcRow.GstPer = totalSvcGstPer
                        End If

                        ' CGST and SGST are assigned after GstPer, so the last values written to
                        ' these two properties are the saved amounts or the halved IGST.
                        newSvcRow.CGST = dispCGST
                        newSvcRow.SGST = dispSGST

                        ServiceRows.Add(newSvcRow)
                    Next
                End If

                ' ===== LOAD BILL INVOICE NUMBER =====
                ' The BillInvoiceNo was already set above; ensure structural sync anyway.
                _billInvoiceNo = billInvNo
                ' The bill number is raised again here, after the grids and service rows have been
                ' rebuilt.
                OnPropertyChanged("BillInvoiceNo")

                ' ===== LOAD AND RESTORE ROUNDOFF FROM DATABASE =====
                Dim roundOffValue As Decimal = If(ds.Tables(0).Columns.Contains("RoundOff") AndAlso Not IsDBNull(row("RoundOff")), Convert.ToDecimal(row("RoundOff")), 0D)
                ' Set loading flags to preserve the saved value
                _isInternalRoundOffUpdate = True
                ' _isInternalRoundOffUpdate marks this assignment as internal for the duration of
                ' the RoundOff setter.
                RoundOff = roundOffValue
                _isInternalRoundOffUpdate = False
                ' Marking the round-off as manual before UpdateTotals is meant to keep the saved
                ' value rather than have it recalculated.
                _isManualRoundOff = True

                ' Sync totals after recall
                _isRecalling = False
                ' The recall flag is cleared first, so UpdateTotals runs as a normal recalculation
                ' over the restored rows.
                UpdateTotals()
            End If

        Catch ex As Exception
            ' Values assigned before the failure are not rolled back, so the screen may show a
            ' partly loaded bill alongside this message.
            MessageBoxHelper.MsgBox("Error recalling transaction for edit: " & ex.Message, MsgBoxStyle.Exclamation, "Edit Recall Error")
        Finally
            ' This runs on every path, including no data and exceptions, so the view model never
            ' stays in recall mode.
            _isRecalling = False
            If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                ' IsSaving is cleared through the dispatcher at Background priority, so it happens
                ' only after pending higher-priority dispatcher work queued during the load.
                Application.Current.Dispatcher.BeginInvoke(Sub()
                                                               IsSaving = False
                                                           End Sub, System.Windows.Threading.DispatcherPriority.Background)
            Else
                ' Without an Application or dispatcher, the flag is cleared straight away on the
                ' current thread.
                IsSaving = False
            End If
        End Try
    End Sub

End Class

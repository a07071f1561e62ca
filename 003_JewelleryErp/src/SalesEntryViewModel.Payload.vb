' Turns the entry screen's state into one save payload for a sale or an issue, sends it to the
' database, and acts on the reply. SaveTransaction chooses SAVE_SALES or SAVE_ISSUE from the
' selected purpose's nature and calls SalesPayload to build the header. That header carries the
' item details, the service charges and totals taken from the view model. After
' DBHelper.ExecuteSales returns, the saved id and document number are read, the invoice is
' printed, and the screen either returns to the report or clears. Two small classes hold issue
' types and purposes, with read-only aliases for code that expects other member names.
Imports System.Linq
Imports BizObjs
Imports System.Data
Imports MySql.Data.MySqlClient
Imports GarsaVia
Partial Public Class SalesEntryViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' The sp_Sales SAVE_SALES / SAVE_ISSUE payload of this entry: header, item lines (saleRows)
    ''' and service charges. SaveTransaction sends it; the save the screen runs (SaveEntry) hands
    ''' it to ViewModelSales as the header.
    ''' </summary>
    Public Function SalesPayload(saleRows As List(Of SalesRowViewModel), summaryGridFlag As Boolean) As Object
            ' SelectedSupplier and SelectedPurpose must be set, because nothing here guards them.
            ' An exception thrown in this function is not caught here, so it reaches
            ' SaveTransaction's Catch.
            Dim supplierAcCode = SelectedSupplier.AcCode
            ' A supplier with no BranchId is saved under branch 1.
            Dim supplierBranchId = If(SelectedSupplier.BranchId, 1)
            ' Only a purpose whose nature equals "SALE" counts as retail. Any other nature,
            ' including none, builds an issue and later chooses SAVE_ISSUE and the "ISSUE" print.
            Dim isRetail = (SelectedPurpose.TransactionNature = "SALE")


            ' 2. Resolve Customized Bill Prefix from Sales Category Master Metadata
            Dim resolvedBillPrefix As String = ""
            ' The category metadata is read only when a bill category is chosen. Otherwise the
            ' prefix stays empty and the default below applies.
            If Not String.IsNullOrWhiteSpace(BillCategory) Then
                ' Any failure during the metadata lookup is swallowed and leaves the prefix empty,
                ' so the save goes on with the default prefix.
                Try
                    Dim catMetaDt As DataTable = DBHelper.ExecuteSalesGeneral("GET_CATEGORY_META", New With {.CategoryName = BillCategory})
                    If catMetaDt IsNot Nothing AndAlso catMetaDt.Rows.Count > 0 Then
                        If isRetail Then
                            ' The columns may be absent or null in the result, and each case reads
                            ' as an empty prefix.
                            Dim bPre As String = If(catMetaDt.Columns.Contains("BillPrefix") AndAlso Not IsDBNull(catMetaDt.Rows(0)("BillPrefix")), catMetaDt.Rows(0)("BillPrefix").ToString().Trim(), "")
                            Dim rBPre As String = If(catMetaDt.Columns.Contains("RetailBillPrefix") AndAlso Not IsDBNull(catMetaDt.Rows(0)("RetailBillPrefix")), catMetaDt.Rows(0)("RetailBillPrefix").ToString().Trim(), "")
                            ' A sale uses BillPrefix first and falls back to RetailBillPrefix.
                            ' With BillPrefix blank and RetailBillPrefix "RT", for example, the
                            ' sale gets "RT".
                            resolvedBillPrefix = If(Not String.IsNullOrWhiteSpace(bPre), bPre, rBPre)
                        Else
                            ' An issue reads only IssueVoucherPrefix and ignores both bill prefix
                            ' columns.
                            If catMetaDt.Columns.Contains("IssueVoucherPrefix") AndAlso Not IsDBNull(catMetaDt.Rows(0)("IssueVoucherPrefix")) Then
                                resolvedBillPrefix = catMetaDt.Rows(0)("IssueVoucherPrefix").ToString().Trim()
                            End If
                        End If
                    End If
                Catch
                End Try
            End If
            ' Every path ends with a non-empty prefix. If nothing was resolved, a sale gets "WIS"
            ' and an issue gets "WIC", so an issue with no metadata row is sent as "WIC".
            Dim billPrefixX = If(Not String.IsNullOrWhiteSpace(resolvedBillPrefix), resolvedBillPrefix, (If(isRetail, "WIS", "WIC")))


            ' 1. Prepare Item Rows
            Dim items As New List(Of Object)
            ' Serial numbers start at 1 and follow the order of saleRows, so the first grid row is
            ' SlNo 1.
            Dim sn = 1
            For Each row In saleRows
                ' Purity percent is the row's own (AppUtils.PurityPercent), and pure weight is net
                ' weight at that percent, so 10 g net at 22 gives 9.16 g. Dno must convert to an
                ' integer, or the outer Catch reports a save error. Per-item GST is always zero
                ' here; tax travels in the header totals.
                Dim purityPct As Decimal = AppUtils.PurityPercent(row.Purity, PuritiesTable)
                ' Text fields are upper-cased through SafeToUpper before sending. Weights, rate
                ' and charges are copied from the row unchanged.
                items.Add(New With {
                    .SlNo = sn,
                    .Barcode = AppUtils.SafeToUpper(row.Barcode),
                    .Huid = AppUtils.SafeToUpper(row.Huid),
                    .Metal = AppUtils.SafeToUpper(row.Metal),
                    .ItemName = AppUtils.SafeToUpper(row.ItemName),
                    .Make = AppUtils.SafeToUpper(row.Make),
                    .Unit = row.Unit,
                    .GrossWt = row.Grwt,
                    .StoneWt = row.Stwt,
                    .Dno = Convert.ToInt32(row.Dno),
                    .Dct = row.Dct,
                    .AddWt = row.Adwt,
                    .NetWt = row.Ntwt,
                    .Purity = AppUtils.SafeToUpper(row.Purity),
                    .PurityPct = purityPct,
                    .PureWt = row.Ntwt * purityPct / 100D,
                    .Rate = row.Rate,
                    .TagWt = row.Tagwt,
                    .PurCost = row.PurCost,
                    .TotalValue = row.TotalValue,
                    .Schg = row.Schg,
                    .Dchg = row.Dchg,
                    .Mchg = row.Mchg,
                    .OthChg = row.OthChg,
                    .CGSTPer = 0D,
                    .SGSTPer = 0D,
                    .IGSTPer = 0D,
                    .CGSTAmount = 0D,
                    .SGSTAmount = 0D,
                    .IGSTAmount = 0D
                })
                sn += 1
            Next

            ' 3b. Look up each row's barcode
            Dim billRefsList As New List(Of Object)
            Dim billSn = 1
            For Each row In saleRows
                If Not String.IsNullOrWhiteSpace(row.Barcode) Then
                    Try
                        DBHelper.ExecuteSalesGeneral("GET_BARCODE_INFO", New Dictionary(Of String, Object)() From {
                            {"Barcode", row.Barcode.Trim()}
                        })
                    Catch ex As Exception
                        ' Suppress exception if lookup fails to complete gracefully
                    End Try
                End If
                billSn += 1
            Next

            ' 4. Prepare Other Charges Rows
            Dim charges As New List(Of Object)
            ' A missing ServiceRows collection sends an empty Services list rather than failing.
            If ServiceRows IsNot Nothing Then
                For Each serviceRow In ServiceRows
                    ' Service rows with a blank name or a value of zero or less are left out of
                    ' the payload.
                    If Not String.IsNullOrWhiteSpace(serviceRow.Service) AndAlso serviceRow.Value > 0 Then
                        ' GST Breakdown
                        Dim cgstPer = If(IsLocalSupplier, serviceRow.GstPer / 2D, 0D)
                        Dim sgstPer = If(IsLocalSupplier, serviceRow.GstPer / 2D, 0D)
                        Dim igstPer = If(Not IsLocalSupplier, serviceRow.GstPer, 0D)
                        Dim cgstAmt = If(IsLocalSupplier, serviceRow.CGST, 0D)
                        Dim sgstAmt = If(IsLocalSupplier, serviceRow.SGST, 0D)
                        ' For a non-local supplier the IGST amount is the sum of the row's CGST
                        ' and SGST amounts, and both split amounts are sent as zero.
                        Dim igstAmt = If(Not IsLocalSupplier, serviceRow.CGST + serviceRow.SGST, 0D)

                        charges.Add(New With {
                            .ServiceName = AppUtils.SafeToUpper(serviceRow.Service),
                            .ServiceBillNo = AppUtils.SafeToUpper(serviceRow.BillNo),
                            .ServiceValue = serviceRow.Value,
                            .CGSTAmount = cgstAmt,
                            .SGSTAmount = sgstAmt,
                            .IGSTAmount = igstAmt,
                            .CGSTPer = cgstPer,
                            .SGSTPer = sgstPer,
                            .IGSTPer = igstPer,
                            .TotalAmount = serviceRow.Total,
                            .Rdof = serviceRow.Rdof,
                            .NetAmount = serviceRow.NetAmount
                        })
                    End If
                Next
            End If

            ' Dates go as yyyy-MM-dd text.
            Dim billDateX = IssueDate.ToString("yyyy-MM-dd")
            Dim billcategoryX = AppUtils.SafeToUpper(BillCategory)
            Dim custoSupplier = AppUtils.SafeToUpper(supplierAcCode)
            ' The second address line is added after a single space only when it is non-empty, so
            ' a blank second line leaves no trailing space. ShipAdd below is built the same way.
            Dim city = AppUtils.SafeToUpper(AddressLine1 & If(String.IsNullOrEmpty(AddressLine2), "", " " & AddressLine2))
            Dim gstNo = AppUtils.SafeToUpper(GSTNumber)
            Dim shipName = AppUtils.SafeToUpper(ShippingName)
            Dim shipAdd = AppUtils.SafeToUpper(ShippingAddress1 & If(String.IsNullOrEmpty(ShippingAddress2), "", " " & ShippingAddress2))
            Dim shipGstNo = AppUtils.SafeToUpper(ShippingGstin)
            Dim reason = AppUtils.SafeToUpper(SelectedPurpose.PurposeName)
            Dim transMode = AppUtils.SafeToUpper(ModeOfTransport)
            Dim transNameX = AppUtils.SafeToUpper(TransporterName)
            Dim transGstNo = AppUtils.SafeToUpper(TransporterGstin)
            Dim transIdX = AppUtils.SafeToUpper(TransporterId)
            Dim lorryNo = AppUtils.SafeToUpper(VehicleNumber)
            Dim lorryType = AppUtils.SafeToUpper(VehicleType)
            Dim distanceX = Distance
            Dim lrGrNoX = AppUtils.SafeToUpper(LrGrNo)
            ' A missing LR date is sent as an empty string, not as a null.
            Dim lrDateX = If(LrDate Is Nothing, "", LrDate.Value.ToString("yyyy-MM-dd"))
            ' Weight totals are summed here from the rows passed in. The money totals that follow
            ' are taken as they stand from the view model's own properties.
            Dim totGrwt = saleRows.Sum(Function(r) r.Grwt)
            Dim totStwt = saleRows.Sum(Function(r) r.Stwt)
            Dim totDia = saleRows.Sum(Function(r) r.Adwt)
            Dim totNetWt = saleRows.Sum(Function(r) r.Ntwt)
            Dim taxableValueX = TaxableValue
            Dim cgst = CGSTAmount
            Dim sgst = SGSTAmount
            Dim igst = IGSTAmount
            Dim rndoff = RoundOff
            Dim totval = TotalValue
            Dim netamt = NetAmount
            Dim remarksX = AppUtils.SafeToUpper(Remarks)
            ' The financial year is derived from IssueDate, so it follows the bill date and not
            ' the current date.
            Dim finYearX = GetFinancialYearString(IssueDate)
            Dim branchIdX = supplierBranchId

            ' The anonymous type's property names become the field names of the header handed to
            ' DBHelper. Renaming one changes what the procedure receives.
            Dim salesParams = New With {
                .TrDate = billDateX,
                .Category = billcategoryX,
                .PartyID = custoSupplier,
                .BillingAddress = city,
                .BillingGSTIN = gstNo,
                .ShippingName = shipName,
                .ShippingAddress = shipAdd,
                .ShippingGSTIN = shipGstNo,
                .Purpose = reason,
                .TransportMode = transMode,
                .TransporterName = transNameX,
                .TransporterGSTIN = transGstNo,
                .TransporterID = transIdX,
                .VehicleNumber = lorryNo,
                .VehicleType = lorryType,
                .DistanceKM = distanceX,
                .LRNo = lrGrNoX,
                .LRDate = lrDateX,
                .TotalGrossWt = totGrwt,
                .TotalStWt = totStwt,
                .TotalAdWt = totDia,
                .TotalNetWt = totNetWt,
                .TaxableValue = taxableValueX,
                .CGST = cgst,
                .SGST = sgst,
                .IGST = igst,
                .RoundOff = rndoff,
                .TotalValue = totval,
                .NetAmount = netamt,
                .Remarks = remarksX,
                .SalesPrefix = billPrefixX,
                .FinYear = finYearX,
                .IsSummaryGrid = If(summaryGridFlag, 1, 0),
                .BranchId = branchIdX,
                .SalesId = _editingSalesId,
                .IssueId = _editingIssueId,
                .IsSaleTrans = If(isRetail, 1, 0),
                .Details = items,
                .Stones = billRefsList,
                .Services = charges
            }
            Return salesParams
    End Function

    ''' <summary>
    ''' Runs one save from the screen. The outcome is always reported in a message box, and IsSaving
    ''' is cleared however the save ends.
    ''' </summary>
    Private Sub SaveTransaction(saleRows As List(Of SalesRowViewModel), summaryGridFlag As Boolean)
        Try
            Dim isRetail = (SelectedPurpose.TransactionNature = "SALE")
            Dim salesParams = SalesPayload(saleRows, summaryGridFlag)

            ' The procedure name comes from the same nature test that SalesPayload uses, so the
            ' header's IsSaleTrans matches the procedure called.
            Dim resTable As DataTable = DBHelper.ExecuteSales(If(isRetail, "SAVE_SALES", "SAVE_ISSUE"), salesParams)
            Dim savedIdX As Long = 0
            Dim savedInvoiceNoX As String = ""
            ' Only the first returned row is read. SalesId is preferred over IssueId, and
            ' DocumentNo over BillInvoiceNo, whichever column the procedure returns.
            If resTable IsNot Nothing AndAlso resTable.Rows.Count > 0 Then
                Dim rowData = resTable.Rows(0)
                If resTable.Columns.Contains("SalesId") AndAlso Not IsDBNull(rowData("SalesId")) Then
                    savedIdX = Convert.ToInt64(rowData("SalesId"))
                ElseIf resTable.Columns.Contains("IssueId") AndAlso Not IsDBNull(rowData("IssueId")) Then
                    savedIdX = Convert.ToInt64(rowData("IssueId"))
                End If
                If resTable.Columns.Contains("DocumentNo") AndAlso Not IsDBNull(rowData("DocumentNo")) Then
                    savedInvoiceNoX = Convert.ToString(rowData("DocumentNo"))
                ElseIf resTable.Columns.Contains("BillInvoiceNo") AndAlso Not IsDBNull(rowData("BillInvoiceNo")) Then
                    savedInvoiceNoX = Convert.ToString(rowData("BillInvoiceNo"))
                End If
            End If

            Dim saveResult = savedIdX
            ' Success is judged only by a positive id. An empty result, or a reply without either
            ' id column, leaves the id at 0 and shows the error message instead.
            If saveResult > 0 Then
                ' Store saved bill no so the form screen can display it after save
                BillInvoiceNo = savedInvoiceNoX
                IsSaving = False
                MessageBoxHelper.MsgBox("Sales Invoice saved successfully!", MsgBoxStyle.Information, "Success")
                ' The saved id is passed to the printer with "SALES" or "ISSUE" to match the
                ' procedure that stored it.
                IssueReportViewModel.GenerateAndPrintIssueInvoice(saveResult, If(isRetail, "SALES", "ISSUE"))
                ' When a report screen supplied ReturnToReportAction, control goes back there
                ' after printing. Otherwise the form is cleared for a new entry.
                If ReturnToReportAction IsNot Nothing Then
                    ReturnToReportAction.Invoke()
                Else
                    ClearForm()
                End If
            Else
                IsSaving = False
                MessageBoxHelper.MsgBox("Error saving Sales Invoice: Transaction could not be completed.", MsgBoxStyle.Critical, "Save Error")
            End If
        Catch ex As Exception
            IsSaving = False
            MessageBoxHelper.MsgBox("Error saving Sales Invoice: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        Finally
            ' Runs on every path, so IsSaving ends false even if a message box or the print step
            ' throws.
            IsSaving = False
        End Try
    End Sub


End Class

''' <summary>
''' An issue type as an id and name pair, built through its constructor.
''' </summary>
Public Class SalesTypeItem
    Public Property IssueTypeId As Integer
    Public Property IssueTypeName As String
    Public Sub New(id As Integer, name As String)
        IssueTypeId = id
        IssueTypeName = name
    End Sub
    ' The type's code as purposes refer to it (SalesPurposeItem.BillCategory).
    Public ReadOnly Property Code As Integer
        Get
            Return IssueTypeId
        End Get
    End Property
End Class

''' <summary>
''' A purpose ties a name and a transaction nature to an issue type. Its TransactionNature of "SALE"
''' is what makes SalesPayload and SaveTransaction treat an entry as retail.
''' </summary>
Public Class SalesPurposeItem
    Public Property PurposeId As Integer
    Public Property PurposeName As String
    Public Property TransactionNature As String
    Public Property IssueTypeId As Integer
    Public Sub New(id As Integer, name As String, nature As String, typeId As Integer)
        PurposeId = id
        PurposeName = name
        TransactionNature = nature
        IssueTypeId = typeId
    End Sub
    ' The fields above under the names the voucher recall and defaults use. BillCategory is the
    ' code of the purpose's issue type (SalesTypeItem.Code).
    Public ReadOnly Property SalesPurposeId As Integer
        Get
            Return PurposeId
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return PurposeName
        End Get
    End Property
    Public ReadOnly Property BillCategory As Integer
        Get
            Return IssueTypeId
        End Get
    End Property
End Class

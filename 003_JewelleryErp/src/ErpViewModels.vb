' Saves the issue or sales voucher entered on the form, and defines the purpose and issue-type
' items the form selects from. SaveIssue validates the form, takes a snapshot of the item rows
' and, inside ExecuteSaveSafe, calls PostIssueVoucher. PostIssueVoucher builds one parameter
' object holding the header fields, the item details and the service tax lines, and sends it as
' SAVE_SALES or SAVE_ISSUE. The TransactionNature of SelectedPurpose decides both that action and
' the report type printed after a successful save. IsSaving is raised just before the save, and
' the Finally block clears it whatever the outcome.
Imports GarsaVia

Partial Public Class IssueEntryViewModel
    Inherits ViewModelBase

    ' --- Save / Post External Stock ---
    Public Sub SaveIssue()
        ' Validation runs before IsSaving is set, so a rejected form returns without ever raising
        ' the busy flag.
        If Not ValidateIssueData(False) Then Exit Sub

        ' ToList copies the rows into a new list, so later changes to ItemRows do not alter the
        ' rows that are posted or the header weight totals summed from them.
        Dim rows As List(Of IssueRowViewModel) = ItemRows.ToList()
        ' Always True on this path, so the header's IsSummaryGrid is always sent as 1.
        Dim saveAndPost As Boolean = True

        IsSaving = True

        ExecuteSaveSafe(Sub()
                            Try
                                Dim posted = PostIssueVoucher(rows, saveAndPost)
                                Dim newSavedId As Long = posted.id
                                Dim newSavedDocNum As String = posted.docNo

                                ' An id of 0 means the result had no row, or neither IssueId nor
                                ' SalesId held a value. In that case nothing is printed and the
                                ' form keeps its data.
                                If newSavedId > 0 Then
                                    BillInvoiceNo = newSavedDocNum
                                    IsSaving = False

                                    MessageBoxHelper.MsgBox("Issue Voucher saved successfully!", MsgBoxStyle.Information, "Success")

                                    ' Redirect to Report
                                    IssueReportViewModel.GenerateAndPrintIssueInvoice(newSavedId, If(SelectedPurpose.TransactionNature = "SALE", "SALES", "ISSUE"))

                                    ' When a return action is set, control goes back through it
                                    ' and ClearForm is skipped. Return only leaves the lambda, and
                                    ' the Finally block still runs.
                                    If ReturnToReportAction IsNot Nothing Then
                                        ReturnToReportAction.Invoke()
                                        Return
                                    End If
                                    ClearForm()
                                Else
                                    IsSaving = False
                                    MessageBoxHelper.MsgBox("Error saving Issue Voucher: Transaction could not be completed.", MsgBoxStyle.Critical, "Save Error")
                                End If
                            Catch ex As Exception
                                IsSaving = False
                                ' Any exception raised while building or posting ends up here with
                                ' its message shown. One example is a Dno that Convert.ToInt32
                                ' cannot convert.
                                MessageBoxHelper.MsgBox("Error saving Issue Voucher: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                            Finally
                                ' Runs on every outcome, including the early Return, so the busy
                                ' flag is cleared even when the handlers above did not clear it.
                                IsSaving = False
                            End Try
                        End Sub)
    End Sub


    ''' <summary>
    ''' Posts the voucher through sp_Issue (SAVE_SALES for a purpose of nature SALE, SAVE_ISSUE
    ''' otherwise) and returns the saved id (0 when none came back) and the document number.
    ''' </summary>
    Private Function PostIssueVoucher(rows As List(Of IssueRowViewModel), saveAndPost As Boolean) As (id As Long, docNo As String)
        ' 1. Prepare Master Parameters
        Dim partyId As String = SelectedSupplier.AcCode
        ' A supplier with no BranchId posts to branch 1.
        Dim branchId As Integer
        If Not SelectedSupplier.BranchId.HasValue Then
            branchId = 1
        Else
            branchId = SelectedSupplier.BranchId.Value
        End If

        ' 2. Determine Prefix
        ' For SALE vouchers, honour the separate Bill/Invoice prefix when set.
        Dim isSale As Boolean = SelectedPurpose.TransactionNature = "SALE"
        ' Stays empty unless the category lookup below supplies a non-blank prefix.
        Dim prefix As String = ""
        ' Without a category there is no lookup, and the fixed default prefix below is used.
        If Not String.IsNullOrWhiteSpace(BillCategory) Then
            Try
                ' Only the first row of the category result is read. A missing column or a DBNull
                ' value leaves the prefix empty.
                Dim dtCat = DBHelper.ExecuteIssueGeneral("GET_CATEGORY_META", New With {.CategoryName = BillCategory})
                If dtCat IsNot Nothing AndAlso dtCat.Rows.Count > 0 Then
                    If isSale Then
                        ' BillPrefix is the primary prefix for B2B/Retail sales;
                        ' fall back to RetailBillPrefix when BillPrefix is not set.
                        Dim billPfx As String = If(dtCat.Columns.Contains("BillPrefix") AndAlso Not IsDBNull(dtCat.Rows(0)("BillPrefix")), dtCat.Rows(0)("BillPrefix").ToString().Trim(), "")
                        Dim retailPfx As String = If(dtCat.Columns.Contains("RetailBillPrefix") AndAlso Not IsDBNull(dtCat.Rows(0)("RetailBillPrefix")), dtCat.Rows(0)("RetailBillPrefix").ToString().Trim(), "")
                        prefix = If(Not String.IsNullOrWhiteSpace(billPfx), billPfx, retailPfx)
                    Else
                        If dtCat.Columns.Contains("IssueVoucherPrefix") AndAlso Not IsDBNull(dtCat.Rows(0)("IssueVoucherPrefix")) Then
                            prefix = dtCat.Rows(0)("IssueVoucherPrefix").ToString().Trim()
                        End If
                    End If
                End If
            Catch
                ' Ignore or fall back to standard prefix
            End Try
        End If

        ' A prefix that is still blank falls back to a fixed default chosen by nature. This
        ' includes a lookup that threw, since the Catch above swallows the error. For example, a
        ' sale whose category has both BillPrefix and RetailBillPrefix blank gets the sale
        ' default.
        If String.IsNullOrWhiteSpace(prefix) Then
            prefix = If(isSale, "NGS", "DLNG")
        End If

        ' 3. Prepare Detail Parameters
        Dim dtDet As New List(Of Object)
        Dim sNo As Integer = 1

        For Each row In rows
            ' PurityPct is the row's own purity percent (AppUtils.PurityPercent) and
            ' PureWt is NetWt at that percent, so a NetWt of 10.000 at 22 gives 9.160.
            Dim purityPct As Decimal = AppUtils.PurityPercent(row.Purity, PuritiesTable)
            ' Item GST fields are always zero, so tax reaches the
            ' database only through the header totals and the service
            ' lines.
            dtDet.Add(New With {
                .SlNo = sNo,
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
                .CGSTPer = 0.0D,
                .SGSTPer = 0.0D,
                .IGSTPer = 0.0D,
                .CGSTAmount = 0.0D,
                .SGSTAmount = 0.0D,
                .IGSTAmount = 0.0D
            })
            sNo += 1
        Next

        ' Service Detail Row Prep
        Dim dtStones As New List(Of Object)
        Dim dtServiceTax As New List(Of Object)
        ' Service lines are sent separately from item details and carry the service tax figures.
        For Each srv In ServiceRows
            ' Rows with a blank service name, or a value of zero or less, are skipped entirely.
            If Not String.IsNullOrWhiteSpace(srv.Service) AndAlso srv.Value > 0 Then
                ' Tax Split
                Dim samplecgstper As Decimal = If(IsLocalSupplier, srv.GstPer / 2, 0D)
                Dim samplesgstper As Decimal = If(IsLocalSupplier, srv.GstPer / 2, 0D)
                Dim sampleigstper As Decimal = If(Not IsLocalSupplier, srv.GstPer, 0D)

                ' For a local supplier the row's own CGST and SGST amounts are passed through
                ' unchanged.
                Dim sampleCGSTAmt As Decimal = If(IsLocalSupplier, srv.CGST, 0D)
                Dim sampleSGSTAmt As Decimal = If(IsLocalSupplier, srv.SGST, 0D)
                ' For a non-local supplier the IGST amount is the row's CGST plus SGST. For
                ' example, 90 + 90 is sent as an IGST of 180, with CGST and SGST at 0.
                Dim sampleIGSTAmt As Decimal = If(Not IsLocalSupplier, srv.CGST + srv.SGST, 0D)

                dtServiceTax.Add(New With {
                    .ServiceName = AppUtils.SafeToUpper(srv.Service),
                    .ServiceBillNo = AppUtils.SafeToUpper(srv.BillNo),
                    .ServiceValue = srv.Value,
                    .CGSTAmount = sampleCGSTAmt,
                    .SGSTAmount = sampleSGSTAmt,
                    .IGSTAmount = sampleIGSTAmt,
                    .CGSTPer = samplecgstper,
                    .SGSTPer = samplesgstper,
                    .IGSTPer = sampleigstper,
                    .TotalAmount = srv.Total,
                    .Rdof = srv.Rdof,
                    .NetAmount = srv.NetAmount
                })
            End If
        Next

        ' Weight totals are summed from the snapshot rows, while the money totals are taken as
        ' they stand on the view model. Dates go out as yyyy-MM-dd text, and LRDate is an empty
        ' string when unset. A second address line is appended after a space only when it is
        ' non-empty.
        Dim p = New With {
            .TrDate = IssueDate.ToString("yyyy-MM-dd"),
            .Category = AppUtils.SafeToUpper(BillCategory),
            .PartyID = AppUtils.SafeToUpper(partyId),
            .BillingAddress = AppUtils.SafeToUpper(AddressLine1 & If(String.IsNullOrEmpty(AddressLine2), "", " " & AddressLine2)),
            .BillingGSTIN = AppUtils.SafeToUpper(GSTNumber),
            .ShippingName = AppUtils.SafeToUpper(ShippingName),
            .ShippingAddress = AppUtils.SafeToUpper(ShippingAddress1 & If(String.IsNullOrEmpty(ShippingAddress2), "", " " & ShippingAddress2)),
            .ShippingGSTIN = AppUtils.SafeToUpper(ShippingGstin),
            .Purpose = AppUtils.SafeToUpper(SelectedPurpose.PurposeName),
            .TransportMode = AppUtils.SafeToUpper(ModeOfTransport),
            .TransporterName = AppUtils.SafeToUpper(TransporterName),
            .TransporterGSTIN = AppUtils.SafeToUpper(TransporterGstin),
            .TransporterID = AppUtils.SafeToUpper(TransporterId),
            .VehicleNumber = AppUtils.SafeToUpper(VehicleNumber),
            .VehicleType = AppUtils.SafeToUpper(VehicleType),
            .DistanceKM = Distance,
            .LRNo = AppUtils.SafeToUpper(LrGrNo),
            .LRDate = If(LrDate.HasValue, LrDate.Value.ToString("yyyy-MM-dd"), ""),
            .TotalGrossWt = rows.Sum(Function(r) r.Grwt),
            .TotalStWt = rows.Sum(Function(r) r.Stwt),
            .TotalAdWt = rows.Sum(Function(r) r.Adwt),
            .TotalNetWt = rows.Sum(Function(r) r.Ntwt),
            .TaxableValue = TaxableValue,
            .CGST = CGSTAmount,
            .SGST = SGSTAmount,
            .IGST = IGSTAmount,
            .RoundOff = RoundOff,
            .TotalValue = TotalValue,
            .NetAmount = NetAmount,
            .Remarks = AppUtils.SafeToUpper(Remarks),
            .SalesPrefix = prefix,
            .FinYear = GetFinancialYearString(IssueDate),
            .IsSummaryGrid = If(saveAndPost, 1, 0),
            .BranchId = branchId,
            .SalesId = _editingSalesId,
            .IssueId = _editingIssueId,
            .IsSaleTrans = If(isSale, 1, 0),
            .Details = dtDet,
            .Stones = dtStones,
            .Services = dtServiceTax
        }

        ' The same parameter object serves both actions, and the nature decides which one runs.
        ' Both editing ids are sent whatever the nature.
        Dim res As System.Data.DataTable = DBHelper.ExecuteIssue(If(isSale, "SAVE_SALES", "SAVE_ISSUE"), p)
        Dim newSavedId As Long = 0
        Dim newSavedDocNum As String = ""

        ' Only the first result row is read. With no result or no rows, the function returns (0,
        ' "").
        If res IsNot Nothing AndAlso res.Rows.Count > 0 Then
            Dim r = res.Rows(0)
            ' Handle both Issue (IssueId) and Sales (SalesId)
            If res.Columns.Contains("IssueId") AndAlso Not IsDBNull(r("IssueId")) Then
                newSavedId = Convert.ToInt64(r("IssueId"))
            ElseIf res.Columns.Contains("SalesId") AndAlso Not IsDBNull(r("SalesId")) Then
                newSavedId = Convert.ToInt64(r("SalesId"))
            End If

            ' DocumentNo takes priority over BillInvoiceNo. When neither holds a value the
            ' document number stays "".
            If res.Columns.Contains("DocumentNo") AndAlso Not IsDBNull(r("DocumentNo")) Then
                newSavedDocNum = Convert.ToString(r("DocumentNo"))
            ElseIf res.Columns.Contains("BillInvoiceNo") AndAlso Not IsDBNull(r("BillInvoiceNo")) Then
                newSavedDocNum = Convert.ToString(r("BillInvoiceNo"))
            End If
        End If
        ' SaveIssue treats an id above 0 as success.
        Return (newSavedId, newSavedDocNum)
    End Function

End Class

''' <summary>
''' Pairs an issue type id with its name. ToString returns the name, so a list bound to these items
''' shows the name.
''' </summary>
Public Class IssueTypeItem
    Public Property IssueTypeId As Integer
    Public Property IssueTypeName As String
    Public Sub New(id As Integer, name As String)
        Me.IssueTypeId = id
        Me.IssueTypeName = name
    End Sub
    ' The id under the name the voucher recall matches types by (PurposeItem.Type).
    Public ReadOnly Property Type As Integer
        Get
            Return Me.IssueTypeId
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Me.IssueTypeName
    End Function
End Class

''' <summary>
''' Describes one purpose a voucher can be raised for. A TransactionNature of "SALE" sends the save
''' through SAVE_SALES and prints a SALES report; any other value uses SAVE_ISSUE and ISSUE.
''' </summary>
Public Class PurposeItem
    Public Property PurposeId As Integer
    Public Property PurposeName As String
    Public Property TransactionNature As String
    Public Property IssueTypeId As Integer
    Public Property IssueTypeName As String
    Public Property FromCategory As String
    Public Property ToCategory As String
    ''' <summary>
    ''' The type name and the from and to categories default to "" when omitted.
    ''' </summary>
    Public Sub New(id As Integer, name As String, nature As String, typeId As Integer, Optional typeName As String = "", Optional fromCat As String = "", Optional toCat As String = "")
        Me.PurposeId = id
        Me.PurposeName = name
        Me.TransactionNature = nature
        Me.IssueTypeId = typeId
        Me.IssueTypeName = typeName
        Me.FromCategory = fromCat
        Me.ToCategory = toCat
    End Sub
    ' The fields above under the names the voucher recall matches by. SystemName is the purpose as
    ' a saved voucher stores it (trimmed, upper case); Type and PurposeTypeId are the issue type id.
    Public ReadOnly Property SystemName As String
        Get
            Return AppUtils.SafeToUpper(Me.PurposeName)
        End Get
    End Property
    Public ReadOnly Property Text As String
        Get
            Return Me.PurposeName
        End Get
    End Property
    Public ReadOnly Property Description As String
        Get
            Return Me.PurposeName
        End Get
    End Property
    Public ReadOnly Property Type As Integer
        Get
            Return Me.IssueTypeId
        End Get
    End Property
    Public ReadOnly Property PurposeTypeId As Integer
        Get
            Return Me.IssueTypeId
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Me.PurposeName
    End Function
End Class

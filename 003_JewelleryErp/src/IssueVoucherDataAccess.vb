Imports GarsaVia

Partial Public Class IssueEntryViewModel
    Inherits ViewModelBase

    Private ReadOnly _dataAccess As New IssueVoucherDataAccess()

    ''' <summary>
    ''' The item rows to save, as SaveEntry last validated and defaulted them.
    ''' </summary>
    Private Property ItemRows As New List(Of IssueRowViewModel)

    ''' <summary>
    ''' Checks what a save needs before anything is posted: a party, a purpose and at least one item
    ''' row. The first problem found is shown unless silent is set.
    ''' </summary>
    Private Function ValidateIssueData(silent As Boolean) As Boolean
        Dim problem As String = ""
        If SelectedSupplier Is Nothing Then
            problem = "Issue To (Party) is required."
        ElseIf SelectedPurpose Is Nothing Then
            problem = "Purpose is required."
        ElseIf ItemRows.Count = 0 Then
            problem = "At least one active item row with unit or weight is required."
        End If
        If problem <> "" AndAlso Not silent Then MessageBoxHelper.MsgBox(problem, MsgBoxStyle.Exclamation, "Validation Error")
        Return problem = ""
    End Function

    ''' <summary>
    ''' Runs a save; an exception it lets out clears the saving state and is shown.
    ''' </summary>
    Private Sub ExecuteSaveSafe(saveAction As Action)
        Try
            saveAction()
        Catch ex As Exception
            IsSaving = False
            MessageBoxHelper.MsgBox("Error saving Issue Voucher: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ''' <summary>
    ''' Posts an issue voucher through sp_Issue: SAVE_SALES for a purpose of nature "SALE",
    ''' SAVE_ISSUE otherwise, with the header, ItemRows as Details and the service lines.
    ''' </summary>
    Private Class IssueVoucherDataAccess

        ''' <summary>
        ''' ok is True when the procedure returns a positive IssueId or SalesId; sData is then the
        ''' document number, otherwise the reason. Database errors are thrown to the caller.
        ''' </summary>
        Public Function SaveIssueVoucher(vm As IssueEntryViewModel) As (ok As Boolean, sData As String)
            Dim isSale As Boolean = vm.SelectedPurpose.TransactionNature = "SALE"
            Dim branchId As Integer = If(vm.SelectedSupplier.BranchId.HasValue, vm.SelectedSupplier.BranchId.Value, 1)

            ' Document prefix from the category; a failed lookup falls back to the default.
            Dim prefix As String = ""
            If Not String.IsNullOrWhiteSpace(vm.BillCategory) Then
                Try
                    Dim dtCat = DBHelper.ExecuteIssueGeneral("GET_CATEGORY_META", New With {.CategoryName = vm.BillCategory})
                    If dtCat IsNot Nothing AndAlso dtCat.Rows.Count > 0 Then
                        Dim cat As DataRow = dtCat.Rows(0)
                        If isSale Then
                            Dim billPfx As String = If(dtCat.Columns.Contains("BillPrefix") AndAlso Not IsDBNull(cat("BillPrefix")), cat("BillPrefix").ToString().Trim(), "")
                            Dim retailPfx As String = If(dtCat.Columns.Contains("RetailBillPrefix") AndAlso Not IsDBNull(cat("RetailBillPrefix")), cat("RetailBillPrefix").ToString().Trim(), "")
                            prefix = If(Not String.IsNullOrWhiteSpace(billPfx), billPfx, retailPfx)
                        ElseIf dtCat.Columns.Contains("IssueVoucherPrefix") AndAlso Not IsDBNull(cat("IssueVoucherPrefix")) Then
                            prefix = cat("IssueVoucherPrefix").ToString().Trim()
                        End If
                    End If
                Catch
                End Try
            End If
            If String.IsNullOrWhiteSpace(prefix) Then prefix = If(isSale, "NGS", "DLNG")

            Dim rows As List(Of IssueRowViewModel) = vm.ItemRows.ToList()
            Dim details As New List(Of Object)
            Dim sNo As Integer = 1
            For Each row In rows
                details.Add(New With {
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
                    .PurityPct = 91.6D,
                    .PureWt = row.Ntwt * 0.916D,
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
                sNo += 1
            Next

            ' Service lines with a name and a positive value; out of state, CGST + SGST go as IGST.
            Dim services As New List(Of Object)
            For Each srv In vm.ServiceRows
                If Not String.IsNullOrWhiteSpace(srv.Service) AndAlso srv.Value > 0 Then
                    services.Add(New With {
                        .ServiceName = AppUtils.SafeToUpper(srv.Service),
                        .ServiceBillNo = AppUtils.SafeToUpper(srv.BillNo),
                        .ServiceValue = srv.Value,
                        .CGSTAmount = If(vm.IsLocalSupplier, srv.CGST, 0D),
                        .SGSTAmount = If(vm.IsLocalSupplier, srv.SGST, 0D),
                        .IGSTAmount = If(Not vm.IsLocalSupplier, srv.CGST + srv.SGST, 0D),
                        .CGSTPer = If(vm.IsLocalSupplier, srv.GstPer / 2, 0D),
                        .SGSTPer = If(vm.IsLocalSupplier, srv.GstPer / 2, 0D),
                        .IGSTPer = If(Not vm.IsLocalSupplier, srv.GstPer, 0D),
                        .TotalAmount = srv.Total,
                        .Rdof = srv.Rdof,
                        .NetAmount = srv.NetAmount
                    })
                End If
            Next

            Dim p = New With {
                .TrDate = vm.IssueDate.ToString("yyyy-MM-dd"),
                .Category = AppUtils.SafeToUpper(vm.BillCategory),
                .PartyID = AppUtils.SafeToUpper(vm.SelectedSupplier.AcCode),
                .BillingAddress = AppUtils.SafeToUpper(vm.AddressLine1 & If(String.IsNullOrEmpty(vm.AddressLine2), "", " " & vm.AddressLine2)),
                .BillingGSTIN = AppUtils.SafeToUpper(vm.GSTNumber),
                .ShippingName = AppUtils.SafeToUpper(vm.ShippingName),
                .ShippingAddress = AppUtils.SafeToUpper(vm.ShippingAddress1 & If(String.IsNullOrEmpty(vm.ShippingAddress2), "", " " & vm.ShippingAddress2)),
                .ShippingGSTIN = AppUtils.SafeToUpper(vm.ShippingGstin),
                .Purpose = AppUtils.SafeToUpper(vm.SelectedPurpose.PurposeName),
                .TransportMode = AppUtils.SafeToUpper(vm.ModeOfTransport),
                .TransporterName = AppUtils.SafeToUpper(vm.TransporterName),
                .TransporterGSTIN = AppUtils.SafeToUpper(vm.TransporterGstin),
                .TransporterID = AppUtils.SafeToUpper(vm.TransporterId),
                .VehicleNumber = AppUtils.SafeToUpper(vm.VehicleNumber),
                .VehicleType = AppUtils.SafeToUpper(vm.VehicleType),
                .DistanceKM = vm.Distance,
                .LRNo = AppUtils.SafeToUpper(vm.LrGrNo),
                .LRDate = If(vm.LrDate.HasValue, vm.LrDate.Value.ToString("yyyy-MM-dd"), ""),
                .TotalGrossWt = rows.Sum(Function(r) r.Grwt),
                .TotalStWt = rows.Sum(Function(r) r.Stwt),
                .TotalAdWt = rows.Sum(Function(r) r.Adwt),
                .TotalNetWt = rows.Sum(Function(r) r.Ntwt),
                .TaxableValue = vm.TaxableValue,
                .CGST = vm.CGSTAmount,
                .SGST = vm.SGSTAmount,
                .IGST = vm.IGSTAmount,
                .RoundOff = vm.RoundOff,
                .TotalValue = vm.TotalValue,
                .NetAmount = vm.NetAmount,
                .Remarks = AppUtils.SafeToUpper(vm.Remarks),
                .SalesPrefix = prefix,
                .FinYear = vm.GetFinancialYearString(vm.IssueDate),
                .IsSummaryGrid = 1,
                .BranchId = branchId,
                .SalesId = vm._editingSalesId,
                .IssueId = vm._editingIssueId,
                .IsSaleTrans = If(isSale, 1, 0),
                .Details = details,
                .Stones = New List(Of Object),
                .Services = services
            }

            Dim res As DataTable = DBHelper.ExecuteIssue(If(isSale, "SAVE_SALES", "SAVE_ISSUE"), p)
            Dim savedId As Long = 0
            Dim docNo As String = ""
            If res IsNot Nothing AndAlso res.Rows.Count > 0 Then
                Dim r = res.Rows(0)
                If res.Columns.Contains("IssueId") AndAlso Not IsDBNull(r("IssueId")) Then
                    savedId = Convert.ToInt64(r("IssueId"))
                ElseIf res.Columns.Contains("SalesId") AndAlso Not IsDBNull(r("SalesId")) Then
                    savedId = Convert.ToInt64(r("SalesId"))
                End If
                If res.Columns.Contains("DocumentNo") AndAlso Not IsDBNull(r("DocumentNo")) Then
                    docNo = Convert.ToString(r("DocumentNo"))
                ElseIf res.Columns.Contains("BillInvoiceNo") AndAlso Not IsDBNull(r("BillInvoiceNo")) Then
                    docNo = Convert.ToString(r("BillInvoiceNo"))
                End If
            End If

            If savedId <= 0 Then Return (False, "Transaction could not be completed.")
            vm.BillInvoiceNo = docNo
            Return (True, docNo)
        End Function

    End Class

End Class

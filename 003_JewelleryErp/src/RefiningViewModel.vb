' Drives a refining screen in which a purchase bill of gold passes through a chain of processes,
' and the weight received from each step becomes the weight issued to the next. Choosing a bill
' fills the supplier details and loads that bill's process rows, and RecalculateGrid then works
' every row's issued, received and difference weights from the bill's net weight, the assay purity
' and the refined purity. Each nested RefiningProcessItem holds a reference back to this view
' model and calls RecalculateGrid whenever its loss changes. Saving sends the header and rows to
' the database and, when the result reports a generated sale bill, builds an invoice PDF and opens
' it.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data
Imports System.IO
Imports GarsaVia

Public Class RefiningViewModel
    Inherits ViewModelBase

    ' --- Events ---
    Public Event RequestFocusToAssPty()
    ''' <summary>
    ''' Raised at the end of a successful save, after the form has been cleared and the bill list
    ''' reloaded.
    ''' </summary>
    Public Event SaveCompleted()

    ' --- Properties ---
    Private _processDate As Date = Date.Today

    Private _isEditMode As Boolean = False
    Public Property IsEditMode As Boolean
        Get
            Return _isEditMode
        End Get
        Set(ByVal value As Boolean)
            ' SaveButtonText is worked out from this flag, so its change is announced only when
            ' the flag actually changes.
            If Me.SetProperty(_isEditMode, value, "IsEditMode") Then
                OnPropertyChanged(NameOf(SaveButtonText))
            End If
        End Set
    End Property

    Public ReadOnly Property SaveButtonText As String
        Get
            Return If(IsEditMode, "Update", "Save")
        End Get
    End Property
    Private _purchaseBills As DataView
    Private _selectedPurchase As DataRowView
    Public Property ProcessDate As Date
        Get
            Return _processDate
        End Get
        Set(ByVal value As Date)
            Me.SetProperty(_processDate, value, "ProcessDate")
        End Set
    End Property
    Public Property PurchaseBills As DataView
        Get
            Return _purchaseBills
        End Get
        Set(ByVal value As DataView)
            Me.SetProperty(_purchaseBills, value, "PurchaseBills")
        End Set
    End Property

    Public Property SelectedPurchase As DataRowView
        Get
            Return _selectedPurchase
        End Get
        Set(ByVal value As DataRowView)
            ' Setting TotalNtwt first recalculates the old grid with the new weight.
            ' LoadProcessesForCategory then clears the grid and reloads it, and it finishes with
            ' its own recalculation, so the loaded rows are worked from this bill's weight.
            If Me.SetProperty(_selectedPurchase, value, "SelectedPurchase") Then
                If _selectedPurchase IsNot Nothing Then
                    ' The names of the DataRowView columns must match the columns that
                    ' GET_PURCHASE_BILLS returns. A missing column throws here, inside the
                    ' property setter.
                    SupplierName = _selectedPurchase("SupplierName").ToString()
                    SupplierAddress1 = _selectedPurchase("Address1").ToString()
                    SupplierAddress2 = _selectedPurchase("Address2").ToString()
                    SupplierGstin = _selectedPurchase("GSTIN").ToString()
                    TotalNtwt = Convert.ToDecimal(_selectedPurchase("TotalNtwt"))
                    LoadProcessesForCategory(_selectedPurchase("BillCategory").ToString(), _selectedPurchase("BillInvoiceNo").ToString())
                Else
                    ' When the selection is cleared, the supplier fields, the net weight and the
                    ' grid are emptied, but the assay and refined purities are kept.
                    ClearPurchaseDetails()
                End If
            End If
        End Set
    End Property

    Private _supplierName As String = ""
    Public Property SupplierName As String
        Get
            Return _supplierName
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_supplierName, value, "SupplierName")
        End Set
    End Property

    Private _supplierAddress1 As String = ""
    Private _supplierAddress2 As String = ""
    ''' <summary>
    ''' _refPurity starts at 99.9, the same value that ClearForm and the empty-load branch restore.
    ''' </summary>
    Private _supplierGstin As String = ""
    Private _totalNtwt As Decimal = 0
    Private _assPty As Decimal = 0
    Private _refPurity As Decimal = 99.9D
    Private _processesGrid As New ObservableCollection(Of RefiningProcessItem)

    Public Property SupplierAddress1 As String
        Get
            Return _supplierAddress1
        End Get
        Set(ByVal value As String)
            If Me.SetProperty(_supplierAddress1, value, "SupplierAddress1") Then
                OnPropertyChanged(NameOf(SupplierAddressLine))
            End If
        End Set
    End Property

    Public Property SupplierAddress2 As String
        Get
            Return _supplierAddress2
        End Get
        Set(ByVal value As String)
            If Me.SetProperty(_supplierAddress2, value, "SupplierAddress2") Then
                OnPropertyChanged(NameOf(SupplierAddressLine))
            End If
        End Set
    End Property

    Public ReadOnly Property SupplierAddressLine As String
        Get
            Dim parts As New List(Of String)()
            ' Blank parts are skipped, so "12 Main St" with an empty second line gives "12 Main
            ' St" and no trailing comma.
            If Not String.IsNullOrWhiteSpace(SupplierAddress1) Then parts.Add(SupplierAddress1.Trim())
            If Not String.IsNullOrWhiteSpace(SupplierAddress2) Then parts.Add(SupplierAddress2.Trim())
            Return String.Join(", ", parts)
        End Get
    End Property

    Public Property SupplierGstin As String
        Get
            Return _supplierGstin
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_supplierGstin, value, "SupplierGstin")
        End Set
    End Property

    Public Property TotalNtwt As Decimal
        Get
            Return _totalNtwt
        End Get
        Set(ByVal value As Decimal)
            ' Every row's weights follow from the net weight, so any change here re-runs the whole
            ' chain.
            If Me.SetProperty(_totalNtwt, value, "TotalNtwt") Then
                RecalculateGrid()
            End If
        End Set
    End Property

    Private _assPtyString As String = "0"
    Public Property AssPtyString As String
        Get
            Return _assPtyString
        End Get
        Set(ByVal value As String)
            ' Keeps the text exactly as typed and only updates the numeric value when the text
            ' parses. Input such as "9." or "" leaves _assPty at its last good value. A value of
            ' 100 or more is clamped to 99.99, and the text is rewritten to match.
            If Me.SetProperty(_assPtyString, value, "AssPtyString") Then
                Dim parsed As Decimal
                If Decimal.TryParse(value, parsed) Then
                    If parsed >= 100 Then
                        parsed = 99.99D
                        _assPtyString = "99.99"
                        OnPropertyChanged(NameOf(AssPtyString))
                    End If
                    ' The backing field is written directly, because going through the AssPty
                    ' setter would replace the text being typed with value.ToString().
                    _assPty = parsed
                    RecalculateGrid()
                End If
            End If
        End Set
    End Property

    Public Property AssPty As Decimal
        Get
            Return _assPty
        End Get
        Set(ByVal value As Decimal)
            ' Keeps the text form in step when the purity is set in code, for example from a
            ' loaded row or a reset to 0.
            If Me.SetProperty(_assPty, value, "AssPty") Then
                _assPtyString = value.ToString()
                OnPropertyChanged(NameOf(AssPtyString))
                RecalculateGrid()
            End If
        End Set
    End Property

    Public Property RefPurity As Decimal
        Get
            Return _refPurity
        End Get
        Set(ByVal value As Decimal)
            If Me.SetProperty(_refPurity, value, "RefPurity") Then
                RecalculateGrid()
            End If
        End Set
    End Property

    Public Property ProcessesGrid As ObservableCollection(Of RefiningProcessItem)
        Get
            Return _processesGrid
        End Get
        Set(ByVal value As ObservableCollection(Of RefiningProcessItem))
            Me.SetProperty(_processesGrid, value, "ProcessesGrid")
        End Set
    End Property

    ''' <summary>The refined gold the chain returns: the last process's received weight.</summary>
    Public ReadOnly Property RetTwt As Decimal
        Get
            ' An empty grid yields 0 instead of calling Last() on an empty collection.
            Return If(ProcessesGrid.Count = 0, 0D, ProcessesGrid.Last().Recwt)
        End Get
    End Property

    ''' <summary>
    ''' The fine gold the assay finds in the bill, e.g. 100.00 g at 91.60% is 91.60 g fine; until a
    ''' purity is typed, the request the save would make.
    ''' </summary>
    Public ReadOnly Property AssNote As String
        Get
            If AssPty <= 0 Then Return "Please enter a valid Assay Purity value."
            Return $"{TotalNtwt:F2} g at {AssPty:F2}% = {Math.Round(TotalNtwt * AssPty / 100, 2):F2} g fine"
        End Get
    End Property

    ' --- Commands ---
    Public Property SaveCommand As RelayCommand
    Public Property ClearCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand
    Public Property TriggerFocusCommand As RelayCommand

    ' --- Constructor ---
    Public Sub New()
        ' Save is enabled only while a purchase bill is selected. SaveProcess checks this again on
        ' its own.
        SaveCommand = New RelayCommand(AddressOf SaveProcess, Function() SelectedPurchase IsNot Nothing)
        ClearCommand = New RelayCommand(AddressOf ClearForm, Nothing)
        RefreshCommand = New RelayCommand(AddressOf LoadPurchaseBillsFromDb, Nothing)

        ' Helper command routes activation back to the view's cursor focus engine
        TriggerFocusCommand = New RelayCommand(Sub() RaiseEvent RequestFocusToAssPty(), Nothing)

        ' The bill list is loaded as soon as the view model is built, so a database failure shows
        ' its message box during construction.
        LoadPurchaseBillsFromDb()
    End Sub

    Private Sub LoadPurchaseBillsFromDb()
        Try
            ' Passes no parameters. The returned table's DefaultView becomes the list source. If
            ' the call fails, the previous view stays in place.
            Dim dt As DataTable = DBHelper.ExecuteRefining("GET_PURCHASE_BILLS", Nothing)
            PurchaseBills = dt.DefaultView
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading purchase bills: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub LoadProcessesForCategory(category As String, purBillNo As String)
        Try
            ' The grid is cleared before the query runs, so a failed load leaves an empty grid
            ' instead of the previous bill's rows.
            ProcessesGrid.Clear()

            ' Anonymous object whose property names (Purbillno, Category) are the parameter names
            ' passed to the LOAD_PROCESSES operation.
            Dim pr = New With {.Purbillno = purBillNo, .Category = category}
            Dim dt As DataTable = DBHelper.ExecuteRefining("LOAD_PROCESSES", pr)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Populate headers from the first row
                Dim firstRow As DataRow = dt.Rows(0)
                ' Every returned row repeats the header values, so they are read only from the
                ' first row. Setting AssPty and RefPurity here recalculates the grid, which is
                ' still empty at this point.
                IsEditMode = Convert.ToInt32(firstRow("IsEditMode")) = 1
                AssPty = Convert.ToDecimal(firstRow("AssPty"))
                RefPurity = Convert.ToDecimal(firstRow("RefPurity"))
                ProcessDate = Convert.ToDateTime(firstRow("ProcessDate"))

                ' Load the rows into the grid collection
                For Each row As DataRow In dt.Rows
                    Dim itm As New RefiningProcessItem(Me) With {
                        .PID = Convert.ToInt32(row("PID")),
                        .ProcessName = row("ProcessName").ToString(),
                        .Isswt = Convert.ToDecimal(row("Isswt")),
                        .Recwt = Convert.ToDecimal(row("Recwt")),
                        .Difwt = Convert.ToDecimal(row("Difwt")),
                        .IsPurity = (Convert.ToInt32(row("IsPurity")) = 1)
                    }
                    ' For a bill that was already saved, a manual row's stored difference weight
                    ' is its loss. Setting Loss recalculates the rows added so far, and the final
                    ' RecalculateGrid below covers the full chain. For a new bill, a manual loss
                    ' stays 0, so that row passes its weight through unchanged.
                    If IsEditMode AndAlso Not itm.IsPurity Then
                        itm.Loss = itm.Difwt
                    End If
                    ProcessesGrid.Add(itm)
                Next
            Else
                ' If empty, reset everything to initial defaults
                IsEditMode = False
                AssPty = 0
                RefPurity = 99.9D
                ProcessDate = Date.Today
            End If
            RecalculateGrid()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading processes: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Public Sub RecalculateGrid()
        ' The first row is issued the bill's net weight, and each later row is issued the previous
        ' row's received weight.
        Dim currentIsswt As Decimal = Math.Round(TotalNtwt, 2)

        For Each item As RefiningProcessItem In ProcessesGrid
            item.Isswt = Math.Round(currentIsswt, 2)

            If item.IsPurity Then
                ' Purity rows are matched by substring on the trimmed, upper-cased name, so the
                ' casing and padding of the database name do not matter.
                Dim name = item.ProcessName.Trim().ToUpper()
                If name.Contains("PURIFICATION DIFFERENCE") Then
                    If RefPurity > 0 Then
                        ' Scales the weight from assay purity to refined purity. For example,
                        ' 100.00 g at an assay of 91.6 and a refined purity of 99.9 gives 100 ×
                        ' 91.6 / 99.9 = 91.69 g received and a loss of 8.31 g. A refined purity of
                        ' 0 would divide by zero, so that case passes the weight through instead.
                        item.Recwt = Math.Round(item.Isswt * (AssPty / RefPurity), 2)
                    Else
                        item.Recwt = item.Isswt
                    End If
                    item.Loss = Math.Round(item.Isswt - item.Recwt, 2)
                    item.Difwt = item.Loss
                ElseIf name.Contains("REFINING LOSS") Then
                    ' The impurity that remains at the refined purity is taken as the loss. For
                    ' example, 91.69 g at 99.9% gives 91.69 × 0.001 = 0.09 g loss and 91.60 g
                    ' received. The arithmetic is done in Double and the result is converted back
                    ' when it is assigned to the Decimal.
                    item.Loss = Math.Round(Convert.ToDouble(item.Isswt) * (1 - Convert.ToDouble(RefPurity) / 100), 2)
                    item.Difwt = item.Loss
                    item.Recwt = Math.Round(item.Isswt - item.Loss, 2)
                Else
                    ' A purity row whose name matches neither pattern passes its weight through
                    ' with no loss.
                    item.Recwt = item.Isswt
                    item.Loss = 0
                    item.Difwt = 0
                End If
            Else
                ' A manual loss can never use up the whole issued weight. For example, a loss of 7
                ' on 5.00 g is cut to 4.99, and on 0 g it is floored at 0. Assigning Loss calls
                ' RecalculateGrid again, but that only repeats while the rounded value keeps
                ' changing.
                If item.Loss >= item.Isswt Then
                    item.Loss = Math.Max(0, Math.Round(item.Isswt - 0.01D, 2))
                End If
                item.Loss = Math.Round(item.Loss, 2)
                item.Difwt = item.Loss
                item.Recwt = Math.Round(item.Isswt - item.Loss, 2)
            End If

            ' The weight this row receives is what the next row is issued.
            currentIsswt = item.Recwt
        Next
        ' RetTwt and AssNote are computed from the grid and the header, so bound views are told to
        ' read them again after each pass.
        OnPropertyChanged(NameOf(RetTwt))
        OnPropertyChanged(NameOf(AssNote))
    End Sub

    Private Sub ClearPurchaseDetails()
        SupplierName = ""
        SupplierAddress1 = ""
        SupplierAddress2 = ""
        SupplierGstin = ""
        TotalNtwt = 0
        ProcessesGrid.Clear()
    End Sub

    Private Sub ClearForm()
        ' Clearing the selection runs ClearPurchaseDetails through the setter when something was
        ' selected. The explicit call below covers the case where nothing was.
        SelectedPurchase = Nothing
        ProcessDate = Date.Today
        ' Each of these resets triggers its own grid recalculation.
        AssPty = 0
        RefPurity = 99.9D
        IsEditMode = False
        ClearPurchaseDetails()
    End Sub

    Private Sub SaveProcess()
        If SelectedPurchase Is Nothing Then
            MessageBoxHelper.MsgBox("Please select a Purchase Bill.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        If AssPty <= 0 Then
            MessageBoxHelper.MsgBox("Please enter a valid Assay Purity value.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        Dim purBillNo As String = SelectedPurchase("BillInvoiceNo").ToString()
        Dim supplierId As String = SelectedPurchase("SupplierId").ToString()
        ' The branch falls back to 1 when the bill list has no BranchId column or the value is
        ' DBNull.
        Dim branchId As Integer = If(SelectedPurchase.Row.Table.Columns.Contains("BranchId") AndAlso Not IsDBNull(SelectedPurchase("BranchId")), Convert.ToInt32(SelectedPurchase("BranchId")), 1)

        Try
            Dim processesParam As New List(Of Object)
            For Each item As RefiningProcessItem In ProcessesGrid
                ' Names are sent trimmed and upper-cased, the same form RecalculateGrid matches
                ' on. Loss is not sent, because Difwt carries it.
                processesParam.Add(New With {.PID = item.PID, .ProcessName = item.ProcessName.Trim().ToUpper(), .Isswt = item.Isswt, .Recwt = item.Recwt, .Difwt = item.Difwt})
            Next

            ' The date is sent as yyyy-MM-dd for the database, while the invoice below uses
            ' dd/MM/yyyy.
            Dim pr = New With {.Purbillno = purBillNo, .SupplierId = supplierId, .ProcessDate = ProcessDate.ToString("yyyy-MM-dd"), .AssPty = AssPty, .RefPurity = RefPurity, .BranchId = branchId, .Processes = processesParam}

            Dim resultTable As DataTable = DBHelper.ExecuteRefining("SAVE_PROCESS", pr)

            If resultTable IsNot Nothing AndAlso resultTable.Rows.Count > 0 Then
                Dim resultRow As DataRow = resultTable.Rows(0)
                Dim saleBillGenerated = Convert.ToInt32(resultRow("SaleBillGenerated"))

                ' An invoice is built only when the save's first result row reports a generated
                ' sale bill. A missing or empty result still counts as a successful save.
                If saleBillGenerated = 1 Then
                    Dim saleInvoiceNo = resultRow("SaleInvoiceNo").ToString()
                    MessageBoxHelper.MsgBox($"Refined Gold Sale Bill generated automatically: Invoice No: {saleInvoiceNo}", MsgBoxStyle.Information, "Sale Bill Created")

                    ' PDF problems are caught here and shown as a warning only, so the save still
                    ' reports success and the form is cleared.
                    Try
                        ' Every value below is read from the same first result row. A missing
                        ' column or DBNull throws into the catch below, and no PDF is made.
                        Dim isLocal As Boolean = Convert.ToInt32(resultRow("IsLocalCustomer")) = 1
                        Dim isTwoLineBilling As Boolean = Convert.ToInt32(resultRow("IsTwoLineBilling")) = 1
                        Dim purchaseGstRate As Decimal = Convert.ToDecimal(resultRow("PurchaseGstRate"))
                        Dim purchaseTaxableValue As Decimal = Convert.ToDecimal(resultRow("PurchaseTaxableValue"))
                        Dim refchgAmount As Decimal = Convert.ToDecimal(resultRow("RefchgAmount"))
                        Dim refGst As Decimal = Convert.ToDecimal(resultRow("RefGst"))
                        Dim refRate As Decimal = Convert.ToDecimal(resultRow("Rate"))
                        Dim salewt As Decimal = Convert.ToDecimal(resultRow("Salewt"))
                        Dim saleTaxableValue As Decimal = Convert.ToDecimal(resultRow("SaleTaxableValue"))
                        Dim saleCGSTAmount As Decimal = Convert.ToDecimal(resultRow("SaleCGSTAmount"))
                        Dim saleSGSTAmount As Decimal = Convert.ToDecimal(resultRow("SaleSGSTAmount"))
                        Dim saleIGSTAmount As Decimal = Convert.ToDecimal(resultRow("SaleIGSTAmount"))
                        Dim totalAmountSale As Decimal = Convert.ToDecimal(resultRow("TotalAmount"))
                        Dim billMode As String = resultRow("BillMode").ToString()
                        Dim customerName As String = resultRow("CustomerName").ToString()
                        Dim customerAddress1 As String = resultRow("CustomerAddress1").ToString()
                        Dim customerAddress2 As String = resultRow("CustomerAddress2").ToString()
                        Dim customerGstin As String = resultRow("CustomerGstin").ToString()
                        Dim customerState As String = resultRow("CustomerState").ToString()
                        Dim customerStateCode As String = resultRow("CustomerStateCode").ToString()
                        Dim serviceName As String = resultRow("RefiningServiceName").ToString()
                        Dim refiningHsnCode As String = resultRow("RefiningHsnCode").ToString()
                        Dim refinedGoldHsnCode As String = resultRow("RefinedGoldHsnCode").ToString()

                        ' Shipping details copy the customer details. The bill date and
                        ' transaction date are both the process date, and the transaction number
                        ' is the purchase bill number.
                        Dim headerData As New SalesHeaderData() With {
                            .CustomerName = customerName,
                            .CustomerAddress1 = customerAddress1,
                            .CustomerAddress2 = customerAddress2,
                            .CustomerGstin = customerGstin,
                            .CustomerState = customerState,
                            .CustomerStateCode = customerStateCode,
                            .ShippingName = customerName,
                            .ShippingAddress1 = customerAddress1,
                            .ShippingAddress2 = customerAddress2,
                            .ShippingGstin = customerGstin,
                            .ShippingState = customerState,
                            .ShippingStateCode = customerStateCode,
                            .TranDate = ProcessDate.ToString("dd/MM/yyyy"),
                            .TranNo = purBillNo,
                            .BillNo = saleInvoiceNo,
                            .BillDate = ProcessDate.ToString("dd/MM/yyyy"),
                            .Rate = refRate,
                            .BillMode = billMode,
                            .TaxableValue = saleTaxableValue,
                            .CgstAmount = saleCGSTAmount,
                            .SgstAmount = saleSGSTAmount,
                            .IgstAmount = saleIGSTAmount,
                            .CgstPer = If(isLocal, purchaseGstRate / 2.0D, 0.0D),
                            .SgstPer = If(isLocal, purchaseGstRate / 2.0D, 0.0D),
                            .IgstPer = If(isLocal, 0.0D, purchaseGstRate),
                            .RoundOff = 0D,
                            .TotalAmount = totalAmountSale,
                            .Remarks = $"Refined Gold Sale corresponding to Purchase Bill {purBillNo}",
                            .Username = "ADMINISTRATOR",
                            .BranchId = branchId,
                            .IRN = ""
                        }

                        Dim rows As New List(Of SalesRowData)()

                        ' With two-line billing, the gold line is priced at the purchase taxable
                        ' value, and the refining service gets its own line with its own charge
                        ' and GST rate. The single line instead carries the whole sale taxable
                        ' value, which includes the charges.
                        If isTwoLineBilling Then
                            rows.Add(New SalesRowData With {
                                .Name = "REFINED GOLD" & vbLf & "Purity: " & RefPurity.ToString("F1") & "%",
                                .Hsn = refinedGoldHsnCode,
                                .GrsWt = salewt,
                                .NetWt = salewt,
                                .Touch = 99.9D,
                                .PureWt = salewt,
                                .StnAmt = 0D,
                                .Mc = 0D,
                                .Amount = purchaseTaxableValue,
                                .GstRate = purchaseGstRate
                            })
                            rows.Add(New SalesRowData With {
                                .Name = serviceName,
                                .Hsn = refiningHsnCode,
                                .GrsWt = 0D,
                                .NetWt = 0D,
                                .Touch = 0D,
                                .PureWt = 0D,
                                .StnAmt = 0D,
                                .Mc = 0D,
                                .Amount = refchgAmount,
                                .GstRate = refGst
                            })
                        Else
                            rows.Add(New SalesRowData With {
                                .Name = "REFINED GOLD" & vbLf & "Purity: " & RefPurity.ToString("F1") & "%" & vbLf & "Refining charges included",
                                .Hsn = refinedGoldHsnCode,
                                .GrsWt = salewt,
                                .NetWt = salewt,
                                .Touch = 99.9D,
                                .PureWt = salewt,
                                .StnAmt = 0D,
                                .Mc = 0D,
                                .Amount = saleTaxableValue,
                                .GstRate = purchaseGstRate
                            })
                        End If

                        ' A "/" in the invoice number would act as a path separator, so it is
                        ' replaced to keep the name a single file in the base directory.
                        Dim pdfFileName As String = "SalesInvoice_" & saleInvoiceNo.Replace("/", "_")
                        Dim extension As String = ".pdf"
                        Dim filePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, pdfFileName & extension)
                        Dim counter As Integer = 1
                        ' Each name is probed by creating it with no sharing. An IOException, such
                        ' as the file being open in a viewer, moves on to a _1, _2, … suffix. For
                        ' example, a locked SalesInvoice_R_7.pdf is followed by
                        ' SalesInvoice_R_7_1.pdf. A file that is not locked is truncated and
                        ' reused.
                        While True
                            Try
                                Using fs As New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.None)
                                End Using
                                Exit While
                            Catch ex As IOException
                                filePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, $"{pdfFileName}_{counter}{extension}")
                                counter += 1
                            End Try
                        End While
                        ' The PDF is written to the path the probe loop settled on.
                        Selnelio_Slsinv_Tmpl.GenerateInvoice(filePath, headerData, rows)

                        Try
                            ' Opens the PDF with whatever application the shell associates with
                            ' it. Any failure to open it is ignored, because the file has already
                            ' been written.
                            Process.Start(New ProcessStartInfo() With {
                                .FileName = filePath,
                                .UseShellExecute = True
                            })
                        Catch
                        End Try
                    Catch ex As Exception
                        MessageBoxHelper.MsgBox("Error generating PDF invoice: " & ex.Message, MsgBoxStyle.Exclamation, "PDF Invoice Error")
                    End Try
                End If
            End If

            ' The message reads IsEditMode before ClearForm resets it, so it names the mode that
            ' was saved.
            MessageBoxHelper.MsgBox(If(IsEditMode, "Refining process details updated successfully!", "Refining process details saved successfully!"), MsgBoxStyle.Information, "Success")
            ClearForm()
            ' The bill list is reloaded so that any change to the saved bill made by the save
            ' appears in the list.
            LoadPurchaseBillsFromDb()

            ' Notify listeners that saving is complete
            RaiseEvent SaveCompleted()
        Catch ex As Exception
            ' A database failure leaves the form untouched, so the user can retry without entering
            ' the values again.
            MessageBoxHelper.MsgBox("Error saving refining process: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ''' <summary>
    ''' One step of the chain. The parent's RecalculateGrid sets the issued, received and difference
    ''' weights, and only the loss of a manual row is entered by the user. The parent reference is
    ''' what lets a change to the loss re-run the whole chain.
    ''' </summary>
    Public Class RefiningProcessItem
        Inherits ViewModelBase

        Private _parentVM As RefiningViewModel
        Private _pid As Integer
        Private _processName As String = ""
        Private _isPurity As Boolean = False
        Private _loss As Decimal = 0
        Private _lossString As String = "0"
        Private _isswt As Decimal = 0
        Private _recwt As Decimal = 0
        Private _difwt As Decimal = 0

        Public Sub New(parent As RefiningViewModel)
            _parentVM = parent
        End Sub

        Public Property PID As Integer
            Get
                Return _pid
            End Get
            Set(ByVal value As Integer)
                Me.SetProperty(_pid, value, "PID")
            End Set
        End Property

        Public Property ProcessName As String
            Get
                Return _processName
            End Get
            Set(ByVal value As String)
                Me.SetProperty(_processName, value, "ProcessName")
            End Set
        End Property

        Public Property IsPurity As Boolean
            Get
                Return _isPurity
            End Get
            Set(ByVal value As Boolean)
                Me.SetProperty(_isPurity, value, "IsPurity")
            End Set
        End Property

        Public Property LossString As String
            Get
                Return _lossString
            End Get
            Set(ByVal value As String)
                ' The text is kept as typed, and unparsable text changes nothing. A loss equal to
                ' or above the issued weight is cut to one hundredth below it, and the text is
                ' rewritten to match. Writing _loss directly avoids the Loss setter's F2
                ' reformatting while the user is typing. The resulting Recwt change still
                ' refreshes the dependent figures through OnPropertyChanged.
                If Me.SetProperty(_lossString, value, "LossString") Then
                    Dim parsed As Decimal
                    If Decimal.TryParse(value, parsed) Then
                        If parsed >= Isswt Then
                            parsed = Math.Max(0, Math.Round(Isswt - 0.01D, 2))
                            _lossString = parsed.ToString()
                            OnPropertyChanged(NameOf(LossString))
                        End If
                        _loss = Math.Round(parsed, 2)
                        _parentVM?.RecalculateGrid()
                    End If
                End If
            End Set
        End Property

        Public Property Loss As Decimal
            Get
                Return _loss
            End Get
            Set(ByVal value As Decimal)
                ' The value is rounded before the comparison, so assigning the same two-decimal
                ' value again does not recalculate. This is also what lets the recalculations
                ' triggered from RecalculateGrid settle.
                Dim rounded As Decimal = Math.Round(value, 2)
                If Me.SetProperty(_loss, rounded, "Loss") Then
                    ' Keeps the edit text in step when the loss is set in code, for example from a
                    ' stored difference weight.
                    _lossString = rounded.ToString("F2")
                    OnPropertyChanged(NameOf(LossString))
                    _parentVM?.RecalculateGrid()
                End If
            End Set
        End Property

        Public Property Isswt As Decimal
            Get
                Return _isswt
            End Get
            Set(ByVal value As Decimal)
                Me.SetProperty(_isswt, value, "Isswt")
            End Set
        End Property

        Public Property Recwt As Decimal
            Get
                Return _recwt
            End Get
            Set(ByVal value As Decimal)
                Me.SetProperty(_recwt, value, "Recwt")
            End Set
        End Property

        Public Property Difwt As Decimal
            Get
                Return _difwt
            End Get
            Set(ByVal value As Decimal)
                Me.SetProperty(_difwt, value, "Difwt")
            End Set
        End Property

        ''' <summary>The loss as a share of the issued weight and of the bill's net (assigned) weight.</summary>
        Public ReadOnly Property LossPercent As Decimal
            Get
                ' For example, a loss of 0.09 on 91.69 g is 0.10%, and a row with zero issued
                ' weight shows 0.
                Return If(Isswt = 0, 0D, Math.Round(Loss / Isswt * 100, 2))
            End Get
        End Property

        Public ReadOnly Property AssTotalPercent As Decimal
            Get
                ' The loss is measured against the parent's net weight, so 0.09 on a 100.00 g bill
                ' is 0.09%. It is 0 when there is no parent or no weight.
                Dim total = If(_parentVM Is Nothing, 0D, _parentVM.TotalNtwt)
                Return If(total = 0, 0D, Math.Round(Loss / total * 100, 2))
            End Get
        End Property

        ''' <summary>The weight the process gains (+) or loses (-).</summary>
        Public ReadOnly Property Profit_and_Loss As Decimal
            Get
                Return Recwt - Isswt
            End Get
        End Property

        Public ReadOnly Property Status As String
            Get
                ' Purity rows are worked out by RecalculateGrid, and manual rows take the loss the
                ' user enters.
                Return If(IsPurity, "Purity", "Manual")
            End Get
        End Property

        ' Cell colours: light red for a loss, light green for a gain.
        Public ReadOnly Property LossBrush As String
            Get
                ' The loss is negated, so a positive loss is shaded as a loss.
                Return Shade(-Loss)
            End Get
        End Property

        Public ReadOnly Property LossPercentBrush As String
            Get
                Return Shade(-Loss)
            End Get
        End Property

        Public ReadOnly Property Profit_and_LossBrush As String
            Get
                Return Shade(Profit_and_Loss)
            End Get
        End Property

        Private Shared Function Shade(gain As Decimal) As String
            ' Returns ARGB hex strings, or the name Transparent when there is no change.
            Return If(gain < 0, "#FFFFCDD2", If(gain > 0, "#FFC8E6C9", "Transparent"))
        End Function

        ''' <summary>The figures above follow the weights they are worked from.</summary>
        Protected Overrides Sub OnPropertyChanged(Optional propertyName As String = Nothing)
            MyBase.OnPropertyChanged(propertyName)
            If propertyName = "Isswt" OrElse propertyName = "Recwt" OrElse propertyName = "Loss" Then
                For Each name In {"LossPercent", "AssTotalPercent", "Profit_and_Loss", "LossBrush", "LossPercentBrush", "Profit_and_LossBrush"}
                    MyBase.OnPropertyChanged(name)
                Next
            End If
        End Sub
    End Class
End Class

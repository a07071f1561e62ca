' Backs a customer receipt entry screen that spreads one received amount across the customer's
' unpaid sales bills, oldest first in the order the query returns them, and posts the receipt as a
' voucher. The constructor loads daybooks, cash and bank deposit ledgers and customers with dues,
' then fetches a voucher number. Picking a customer loads the bills into OutstandingBills.
' Changing AmountReceived reruns the FIFO split, which fills AllocatedAmount on each bill and the
' reconcile totals. Save builds a debit and credit pair plus the per-bill allocation rows and
' sends them in one SAVE_VOUCHER call, then clears and reloads everything.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Windows
Imports JewelleryErp.Master.Accounts
Imports GarsaVia

Public Class CustomerReceiptFifoViewModel
    Inherits ViewModelBase

    ' ── Properties ────────────────────────────────────────────────
    Private _customersList As DataView                  ' Customers with outstanding dues
    ''' <summary>
    ''' Holds the AcCode of the chosen customer; both SelectedCustomerId and SelectedCustomer write
    ''' to it, so the two stay in step.
    ''' </summary>
    Private _selectedCustomerId As String = ""          ' Selected Customer AcCode
    Private _selectedCustomerDisplay As String = ""     ' Selected Customer Name/Display
    ''' <summary>
    ''' Holds the DataRowView from CustomersList that matches _selectedCustomerId, or Nothing when
    ''' no customer is chosen.
    ''' </summary>
    Private _selectedCustomer As Object                 ' Typed selected DataRowView object for binding
    ''' <summary>
    ''' Holds the sum of OutstandingAmount over every loaded bill, so it is the base that
    ''' RemainingCustomerDue is measured against.
    ''' </summary>
    Private _totalCustomerDue As Decimal = 0D           ' Total outstanding due for selected customer

    Private _voucherNo As String = ""                   ' Auto-generated receipt voucher No
    Private _receiptDate As Date = Date.Today           ' Date of receipt
    Private _amountReceived As Decimal = 0D             ' Receipt value paid by customer
    Private _depositLedgersList As DataView             ' Cash and Bank accounts for deposit
    Private _selectedDepositAcCode As String = ""       ' Deposit (Cash/Bank) AcCode
    Private _daybooksList As DataView                   ' Lists daybooks
    ''' <summary>
    ''' Starts at 1 until MatchDaybookToDepositLedger finds a daybook linked to the deposit ledger;
    ''' with no match it keeps its last value.
    ''' </summary>
    Private _selectedDaybookId As Integer = 1           ' Daybook ID
    Private _paymentModesList As List(Of String)        ' Payment modes
    ''' <summary>
    ''' The default mode is not "CASH", so the first voucher number uses the "BR" prefix.
    ''' </summary>
    Private _selectedPaymentMode As String = "NEFT / RTGS / IMPS"
    Private _refNo As String = ""                       ' Cheque / NEFT / UPI Reference
    Private _refDate As Date = Date.Today               ' Ref Date
    Private _narration As String = ""                   ' Description

    ' FIFO approach bills listing collection
    Private _outstandingBills As New ObservableCollection(Of BillAllocationItem)

    ' Reconcile properties
    Private _totalAllocatedAmount As Decimal = 0D
    ''' <summary>
    ''' Holds TotalCustomerDue minus TotalAllocatedAmount, floored at zero.
    ''' </summary>
    Private _remainingCustomerDue As Decimal = 0D

    ''' <summary>
    ''' Set while a save is running; it blocks SaveCommand and a second ExecuteSave.
    ''' </summary>
    Private _isSaving As Boolean = False

    ' ── Commands ──────────────────────────────────────────────────
    Public Property SaveCommand As RelayCommand
    Public Property ClearCommand As RelayCommand

    ' ── Constructor ───────────────────────────────────────────────
    Public Sub New()
        ' Initialize Payment Modes
        PaymentModesList = New List(Of String) From {"NEFT / RTGS / IMPS", "UPI / QR", "CHEQUE", "CASH"}

        ' Initialize Commands
        SaveCommand = New RelayCommand(AddressOf ExecuteSave, Function() Not IsSaving AndAlso AmountReceived > 0 AndAlso Not String.IsNullOrWhiteSpace(SelectedCustomerId))
        ' Clear has no CanExecute predicate, so it stays enabled even while a save is running.
        ClearCommand = New RelayCommand(AddressOf ExecuteClear, Nothing)

        ' Load masters and generate Voucher No
        LoadMasterData()
        ' LoadMasterData runs first, so the deposit ledger and daybook defaults are in place
        ' before the voucher number is fetched.
        GenerateVoucherNo()
    End Sub

    ' ── Properties with Change Handlers ──────────────────────────
    Public Property CustomersList As DataView
        Get
            Return _customersList
        End Get
        Set(value As DataView)
            SetProperty(_customersList, value, NameOf(CustomersList))
        End Set
    End Property

    Public Property SelectedCustomerId As String
        Get
            Return _selectedCustomerId
        End Get
        Set(value As String)
            ' OnCustomerChanged runs before SyncSelectedCustomer, so the bills and totals are
            ' reloaded before the combo box row is raised.
            If SetProperty(_selectedCustomerId, value, NameOf(SelectedCustomerId)) Then
                OnCustomerChanged()
                SyncSelectedCustomer()
            End If
        End Set
    End Property

    Public Property SelectedCustomer As Object
        Get
            Return _selectedCustomer
        End Get
        Set(value As Object)
            If SetProperty(_selectedCustomer, value, NameOf(SelectedCustomer)) Then
                If value IsNot Nothing AndAlso TypeOf value Is DataRowView Then
                    Dim dr As DataRowView = CType(value, DataRowView)
                    ' Writes the display field directly and raises the change itself, because
                    ' SelectedCustomerDisplay and SelectedCustomerId are separate bound
                    ' properties.
                    _selectedCustomerDisplay = Convert.ToString(dr("DisplayName"))
                    OnPropertyChanged("SelectedCustomerDisplay")
                    ' Setting the Id runs OnCustomerChanged. SyncSelectedCustomer then writes the
                    ' backing field directly, which keeps the SelectedCustomer setter from being
                    ' re-entered.
                    SelectedCustomerId = Convert.ToString(dr("AcCode"))
                ElseIf value Is Nothing Then
                    _selectedCustomerDisplay = ""
                    OnPropertyChanged("SelectedCustomerDisplay")
                    SelectedCustomerId = ""
                End If
            End If
        End Set
    End Property

    Private Sub SyncSelectedCustomer()
        ' If the Id is not found in CustomersList, or the list is not loaded, _selectedCustomer is
        ' left as it was.
        If CustomersList IsNot Nothing AndAlso Not String.IsNullOrEmpty(_selectedCustomerId) Then
            For Each dr As DataRowView In CustomersList
                If Convert.ToString(dr("AcCode")) = _selectedCustomerId Then
                    _selectedCustomer = dr
                    OnPropertyChanged("SelectedCustomer")
                    Exit For
                End If
            Next
        ElseIf String.IsNullOrEmpty(_selectedCustomerId) Then
            _selectedCustomer = Nothing
            OnPropertyChanged("SelectedCustomer")
        End If
    End Sub

    Public Property SelectedCustomerDisplay As String
        Get
            Return _selectedCustomerDisplay
        End Get
        Set(value As String)
            SetProperty(_selectedCustomerDisplay, value, NameOf(SelectedCustomerDisplay))
        End Set
    End Property

    Public Property TotalCustomerDue As Decimal
        Get
            Return _totalCustomerDue
        End Get
        Set(value As Decimal)
            SetProperty(_totalCustomerDue, value, NameOf(TotalCustomerDue))
        End Set
    End Property

    Public Property VoucherNo As String
        Get
            Return _voucherNo
        End Get
        Set(value As String)
            SetProperty(_voucherNo, value, NameOf(VoucherNo))
        End Set
    End Property

    Public Property ReceiptDate As Date
        Get
            Return _receiptDate
        End Get
        Set(value As Date)
            SetProperty(_receiptDate, value, NameOf(ReceiptDate))
        End Set
    End Property

    Public Property AmountReceived As Decimal
        Get
            Return _amountReceived
        End Get
        Set(value As Decimal)
            ' Negative input is clamped to 0 before storing, so the allocation never runs with a
            ' negative amount.
            If SetProperty(_amountReceived, Math.Max(0D, value), NameOf(AmountReceived)) Then
                CalculateFifoAllocation()
            End If
        End Set
    End Property

    Public Property DepositLedgersList As DataView
        Get
            Return _depositLedgersList
        End Get
        Set(value As DataView)
            SetProperty(_depositLedgersList, value, NameOf(DepositLedgersList))
        End Set
    End Property

    Public Property SelectedDepositAcCode As String
        Get
            Return _selectedDepositAcCode
        End Get
        Set(value As String)
            If SetProperty(_selectedDepositAcCode, value, NameOf(SelectedDepositAcCode)) Then
                ' Choosing a deposit ledger moves the daybook to the one linked to that ledger.
                MatchDaybookToDepositLedger()
            End If
        End Set
    End Property

    Public Property DaybooksList As DataView
        Get
            Return _daybooksList
        End Get
        Set(value As DataView)
            SetProperty(_daybooksList, value, NameOf(DaybooksList))
        End Set
    End Property

    Public Property SelectedDaybookId As Integer
        Get
            Return _selectedDaybookId
        End Get
        Set(value As Integer)
            SetProperty(_selectedDaybookId, value, NameOf(SelectedDaybookId))
        End Set
    End Property

    Public Property PaymentModesList As List(Of String)
        Get
            Return _paymentModesList
        End Get
        Set(value As List(Of String))
            SetProperty(_paymentModesList, value, NameOf(PaymentModesList))
        End Set
    End Property

    Public Property SelectedPaymentMode As String
        Get
            Return _selectedPaymentMode
        End Get
        Set(value As String)
            If SetProperty(_selectedPaymentMode, value, NameOf(SelectedPaymentMode)) Then
                ' The voucher number depends on the payment mode, because "CASH" uses a "CR"
                ' prefix and every other mode uses "BR".
                GenerateVoucherNo()
            End If
        End Set
    End Property

    Public Property RefNo As String
        Get
            Return _refNo
        End Get
        Set(value As String)
            SetProperty(_refNo, value, NameOf(RefNo))
        End Set
    End Property

    Public Property RefDate As Date
        Get
            Return _refDate
        End Get
        Set(value As Date)
            SetProperty(_refDate, value, NameOf(RefDate))
        End Set
    End Property

    Public Property Narration As String
        Get
            Return _narration
        End Get
        Set(value As String)
            ' A Nothing value is stored as "", and all text is uppercased, so the narration is
            ' always kept in capitals.
            SetProperty(_narration, If(value, "").ToUpperInvariant(), NameOf(Narration))
        End Set
    End Property

    Public Property OutstandingBills As ObservableCollection(Of BillAllocationItem)
        Get
            Return _outstandingBills
        End Get
        Set(value As ObservableCollection(Of BillAllocationItem))
            SetProperty(_outstandingBills, value, NameOf(OutstandingBills))
        End Set
    End Property

    Public Property TotalAllocatedAmount As Decimal
        Get
            Return _totalAllocatedAmount
        End Get
        Set(value As Decimal)
            SetProperty(_totalAllocatedAmount, value, NameOf(TotalAllocatedAmount))
        End Set
    End Property

    Public Property RemainingCustomerDue As Decimal
        Get
            Return _remainingCustomerDue
        End Get
        Set(value As Decimal)
            SetProperty(_remainingCustomerDue, value, NameOf(RemainingCustomerDue))
        End Set
    End Property

    Public Property IsSaving As Boolean
        Get
            Return _isSaving
        End Get
        Set(value As Boolean)
            SetProperty(_isSaving, value, NameOf(IsSaving))
        End Set
    End Property

    ' ── Private & Public Logic Methods ───────────────────────────

    Private Sub LoadMasterData()
        Try
            ' Load Daybooks & Cash/Bank Deposit Ledgers
            Dim masterTables As DataSet = DBHelper.ExecuteAccVouchersDataSet("GET_DAYBOOKS_AND_LEDGERS", Nothing)
            ' Expects at least two result tables, daybooks at index 0 and ledgers at index 1; with
            ' fewer, both lists keep their previous values.
            If masterTables IsNot Nothing AndAlso masterTables.Tables.Count >= 2 Then
                ' 1. Daybooks
                Dim dtDaybooks As DataTable = masterTables.Tables(0)
                ' DaybooksList is assigned before the default deposit ledger is chosen, so
                ' MatchDaybookToDepositLedger can already find the linked daybook.
                DaybooksList = dtDaybooks.DefaultView

                ' 2. Ledgers filtered to Cash/Bank deposit accounts
                Dim dtLedgers As DataTable = masterTables.Tables(1)
                Dim filterView As New DataView(dtLedgers)
                filterView.RowFilter = "GroupName LIKE '%BANK%' OR GroupName LIKE '%CASH%' OR AcCode LIKE 'C%' OR AcCode LIKE 'B%'"
                ' If no ledger looks like cash or bank, the filter is dropped so every ledger can
                ' be picked rather than showing an empty list.
                If filterView.Count = 0 Then
                    filterView.RowFilter = ""
                End If
                DepositLedgersList = filterView

                ' Select default deposit ledger account
                If filterView.Count > 0 Then
                    ' Defaults to the first visible ledger; going through the property setter also
                    ' selects its matching daybook.
                    SelectedDepositAcCode = Convert.ToString(filterView(0)("AcCode"))
                End If
            End If

            ' Load customers who have outstanding dues
            Dim dtCustomers As DataTable = DBHelper.ExecuteAccVouchers("GET_CUSTOMERS_WITH_DUE", Nothing)
            ' An empty or missing due list falls back to all ledgers whose type or group marks
            ' them as customers. In that case customers with no outstanding bills can also be
            ' chosen.
            If dtCustomers IsNot Nothing AndAlso dtCustomers.Rows.Count > 0 Then
                CustomersList = dtCustomers.DefaultView
            Else
                ' Fallback: customer ledgers
                Dim dtCustLedgers As DataTable = DBHelper.ExecuteAccLedger("SELECT", Nothing)
                If dtCustLedgers IsNot Nothing Then
                    Dim custView As New DataView(dtCustLedgers)
                    ' Rows pass when any one of these conditions holds.
                    custView.RowFilter = "LedgerType = 'CUSTOMER' OR LedgerType = 'CLIENT' OR GroupName LIKE '%RECEIVABLE%' OR GroupName LIKE '%CLIENT%'"
                    CustomersList = custView
                End If
            End If

        Catch ex As Exception
            ' Any load failure is only shown to the user. The lists already assigned before the
            ' failure stay as they are.
            MessageBox.Show("Error loading master data: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub GenerateVoucherNo()
        Try
            ' For example, mode "CASH" gives prefix "CR", while "UPI / QR" gives "BR"; the year is
            ' the current calendar year, not ReceiptDate's year.
            Dim prefix As String = If(SelectedPaymentMode = "CASH", "CR", "BR")
            Dim year As String = Date.Today.Year.ToString()

            Dim sqlParams As New Dictionary(Of String, Object) From {
                {"Prefix", prefix},
                {"Year", year}
            }
            Dim dt As DataTable = DBHelper.ExecuteAccVouchers("GET_NEXT_VOUCHER_NO", sqlParams)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("NextVoucherNo")) Then
                VoucherNo = dt.Rows(0)("NextVoucherNo").ToString()
            Else
                ' When the query returns no row or a null value, the number falls back to the
                ' first in the series, e.g. "BR-<year>-0001".
                VoucherNo = $"{prefix}-{year}-0001"
            End If
        Catch ex As Exception
            ' Any failure leaves the voucher number blank, and Save fetches it again before posting.
            VoucherNo = ""
            MessageBoxHelper.MsgBox("Error generating voucher number: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Private Sub MatchDaybookToDepositLedger()
        If DaybooksList IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SelectedDepositAcCode) Then
            For Each drv As DataRowView In DaybooksList
                ' The comparison ignores case, and the first daybook whose LinkedAcCode matches
                ' wins.
                If Convert.ToString(drv("LinkedAcCode")).Equals(SelectedDepositAcCode, StringComparison.OrdinalIgnoreCase) Then
                    SelectedDaybookId = Convert.ToInt32(drv("DaybookId"))
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub OnCustomerChanged()
        ' A blank Id empties the grid and zeroes every total without querying, and the narration
        ' is left unchanged.
        If String.IsNullOrWhiteSpace(SelectedCustomerId) Then
            OutstandingBills.Clear()
            TotalCustomerDue = 0D
            TotalAllocatedAmount = 0D
            RemainingCustomerDue = 0D
            Return
        End If

        Try
            ' Load unpaid sales bills for chosen customer
            Dim sqlParams As New Dictionary(Of String, Object) From {
                {"CustomerId", SelectedCustomerId}
            }
            Dim dt As DataTable = DBHelper.ExecuteAccVouchers("GET_CUSTOMER_OUTSTANDING_BILLS", sqlParams)

            OutstandingBills.Clear()
            Dim totalOutst As Decimal = 0D

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Serial numbers start at 1 and follow the row order of the query result, which is
                ' also the order the FIFO pass settles bills in.
                Dim sl As Integer = 1
                For Each r As DataRow In dt.Rows
                    Dim orig As Decimal = Convert.ToDecimal(r("OriginalAmount"))
                    Dim settled As Decimal = Convert.ToDecimal(r("SettledAmount"))
                    Dim outst As Decimal = Convert.ToDecimal(r("OutstandingAmount"))
                    ' The customer due is the sum of OutstandingAmount only; OriginalAmount and
                    ' SettledAmount are just carried for display.
                    totalOutst += outst

                    ' Initially, unallocated balance matches outstanding amount
                    Dim billItem As New BillAllocationItem With {
                        .SlNo = sl,
                        .SalesId = Convert.ToInt64(r("SalesId")),
                        .BillInvoiceNo = Convert.ToString(r("BillInvoiceNo")),
                        .BillDate = Convert.ToString(r("BillDate")),
                        .OriginalAmount = orig,
                        .SettledAmount = settled,
                        .OutstandingAmount = outst,
                        .AllocatedAmount = 0D,
                        .RemainingBalance = outst
                    }
                    ' RecalculateStatus is called once the amounts are set, so each bill starts in
                    ' its unallocated state.
                    billItem.RecalculateStatus()
                    OutstandingBills.Add(billItem)
                    sl += 1
                Next
            End If

            TotalCustomerDue = totalOutst
            RemainingCustomerDue = totalOutst
            ' Overwrites any narration the user typed with a default naming the customer's AcCode.
            Narration = $"CUSTOMER RECEIPT FROM {SelectedCustomerId} AS PER FIFO BILL ALLOCATION".ToUpperInvariant()

            ' Sync allocations automatically on fresh entry/load
            CalculateFifoAllocation()

        Catch ex As Exception
            ' On failure the grid and totals are reset, so a stale customer's bills cannot be
            ' posted.
            OutstandingBills.Clear()
            TotalCustomerDue = 0D
            TotalAllocatedAmount = 0D
            RemainingCustomerDue = 0D
            MessageBox.Show("Error loading customer outstanding bills: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Fills bills in list order, giving each bill the smaller of its outstanding amount and what
    ''' is left. Example: bills of 10000, 8000 and 5000 with 15000 received get 10000, 5000 and 0,
    ''' so TotalAllocatedAmount is 15000 and RemainingCustomerDue is 23000 - 15000 = 8000.
    ''' </summary>
    Public Sub CalculateFifoAllocation()
        If OutstandingBills Is Nothing Then Return

        Dim totalAvailable As Decimal = AmountReceived
        Dim runningTotalAllocated As Decimal = 0D

        For Each bill In OutstandingBills
            ' Bills with zero or negative outstanding get no allocation and do not use up any of
            ' the amount.
            If bill.OutstandingAmount <= 0D Then
                bill.AllocatedAmount = 0D
            Else
                Dim bAllocation As Decimal = Math.Min(bill.OutstandingAmount, totalAvailable)
                bill.AllocatedAmount = bAllocation
                totalAvailable -= bAllocation
                runningTotalAllocated += bAllocation
            End If
            bill.RecalculateStatus()
        Next

        TotalAllocatedAmount = runningTotalAllocated
        ' Receiving more than is due leaves the excess unallocated and floors the remainder at 0.
        ' For example, 30000 against 23000 due allocates 23000 and gives a remainder of 0.
        RemainingCustomerDue = Math.Max(0D, TotalCustomerDue - runningTotalAllocated)
    End Sub

    Private Sub ExecuteSave()
        ' Repeats the checks from SaveCommand's CanExecute, because ExecuteSave is also called
        ' directly.
        If IsSaving Then Return

        If String.IsNullOrWhiteSpace(SelectedCustomerId) Then
            MessageBox.Show("Please select a customer with outstanding bills.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If AmountReceived <= 0D Then
            MessageBox.Show("Please enter a valid Receipt Amount greater than ₹0.00.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If String.IsNullOrWhiteSpace(SelectedDepositAcCode) Then
            MessageBox.Show("Please select a Cash or Bank Account to deposit funds.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Covers a voucher number that GenerateVoucherNo left blank after an error. If the retry
        ' also fails, the save stops silently, since the error was already shown.
        If String.IsNullOrWhiteSpace(VoucherNo) Then
            GenerateVoucherNo()
            If String.IsNullOrWhiteSpace(VoucherNo) Then Return
        End If

        Dim result As MessageBoxResult = MessageBox.Show(
            $"Confirm posting Customer Receipt '{VoucherNo}' for ₹{AmountReceived:N2}?" & vbNewLine &
            $"Deposit Account: {SelectedDepositAcCode}" & vbNewLine &
            $"Total Allocated to Bills: ₹{TotalAllocatedAmount:N2}",
            "Confirm Receipt Posting",
            MessageBoxButton.YesNo,
            MessageBoxImage.Question
        )

        ' Nothing is posted unless the user confirms with Yes.
        If result = MessageBoxResult.Yes Then
            IsSaving = True
            Try
                ' 1. Prepare Ledger Postings
                Dim details As New List(Of Object)
                ' Debit Cash/Bank Account (Increase receipt cash)
                details.Add(New Dictionary(Of String, Object) From {
                    {"AcCode", SelectedDepositAcCode},
                    {"DrAmount", AmountReceived},
                    {"CrAmount", 0D},
                    {"Narration", If(String.IsNullOrWhiteSpace(Narration), "CUSTOMER RECEIPT", Narration.ToUpperInvariant())}
                })
                ' Credit Customer Account (Decrease customer balance due)
                details.Add(New Dictionary(Of String, Object) From {
                    {"AcCode", SelectedCustomerId},
                    {"DrAmount", 0D},
                    {"CrAmount", AmountReceived},
                    {"Narration", If(String.IsNullOrWhiteSpace(Narration), "CUSTOMER RECEIPT", Narration.ToUpperInvariant())}
                })

                ' 2. Prepare Bill Allocations rows
                Dim allocations As New List(Of Object)
                ' Only bills that received part of the amount are sent. Any surplus above the
                ' total due is posted to the ledgers but is not attached to any bill.
                For Each bill In OutstandingBills
                    If bill.AllocatedAmount > 0D Then
                        allocations.Add(New Dictionary(Of String, Object) From {
                            {"SalesId", bill.SalesId},
                            {"BillInvoiceNo", bill.BillInvoiceNo},
                            {"AllocatedAmount", bill.AllocatedAmount}
                        })
                    End If
                Next

                ' 3. Invoke SAVE_VOUCHER
                Dim paramsSaveVoucher As New Dictionary(Of String, Object) From {
                    {"BranchId", 1},
                    {"DaybookId", SelectedDaybookId},
                    {"VoucherNo", VoucherNo},
                    {"VoucherType", "RECEIPT"},
                    {"VoucherDate", ReceiptDate.ToString("yyyy-MM-dd")},
                    {"RefNo", RefNo},
                    {"RefDate", RefDate.ToString("yyyy-MM-dd")},
                    {"Narration", Narration},
                    {"Amount", AmountReceived},
                    {"CreatedBy", "ADMIN"},
                    {"Details", details},
                    {"Allocations", allocations}
                }

                ' The two ledger lines and the bill allocations go out in one call. Success is
                ' judged only by a returned Status of "SUCCESS".
                Dim dtResult As DataTable = DBHelper.ExecuteAccVouchers("SAVE_VOUCHER", paramsSaveVoucher)
                ' The success message shows the VoucherNo returned by the call, not the one shown
                ' on screen.
                If dtResult IsNot Nothing AndAlso dtResult.Rows.Count > 0 AndAlso Convert.ToString(dtResult.Rows(0)("Status")) = "SUCCESS" Then
                    ' Reads the confirmed voucher number from the result row.
                    Dim savedVoucherNo As String = Convert.ToString(dtResult.Rows(0)("VoucherNo"))
                    MessageBox.Show($"Customer Receipt '{savedVoucherNo}' for ₹{AmountReceived:N2} posted successfully with FIFO Bill Allocation!" & vbNewLine &
                                    $"Allocated Bills: {allocations.Count} | Remaining Due: ₹{RemainingCustomerDue:N2}",
                                    "Receipt Posted", MessageBoxButton.OK, MessageBoxImage.Information)
                    ExecuteClear()
                Else
                    ' A missing result or any other status is reported as a failure, and the form
                    ' is kept so the user can retry.
                    MessageBox.Show("Error saving customer receipt: Database transaction could not be verified.", "Save Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If

            Catch ex As Exception
                MessageBox.Show("Error saving customer receipt: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                ' Runs on success, failure and exceptions, so the Save command is always enabled
                ' again.
                IsSaving = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Clearing the Id already resets the bills and totals through OnCustomerChanged; the explicit
    ''' resets below make sure they are zero again.
    ''' </summary>
    Private Sub ExecuteClear()
        SelectedCustomerId = ""
        ' Setting the amount to 0 reruns the allocation, which sets every bill's AllocatedAmount
        ' to 0.
        AmountReceived = 0D
        RefNo = ""
        Narration = ""
        OutstandingBills.Clear()
        TotalCustomerDue = 0D
        TotalAllocatedAmount = 0D
        RemainingCustomerDue = 0D
        ' A new voucher number is fetched so the next receipt does not reuse the one just posted.
        GenerateVoucherNo()
        ' Reloading the masters refreshes the customers-with-dues list after a posting and resets
        ' the deposit ledger to the first one.
        LoadMasterData()
    End Sub

End Class

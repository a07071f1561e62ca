' Backs a daily expense entry screen that posts a two-line payment voucher, debiting an expense
' head and crediting a cash or bank ledger, through DBHelper. The constructor loads the master
' lists and fetches the next voucher number. Property setters chain into each other. Picking an
' expense head rewrites the narration and keeps SelectedExpenseAcCode and SelectedExpenseHead in
' step. Picking a payment mode regenerates the voucher number and picks a default ledger, and
' picking a ledger picks its linked daybook. Saving validates, asks for confirmation, sends
' SAVE_VOUCHER, and on success clears the form and reloads everything, while IsSaving blocks
' reentry.
Imports System.Windows
Imports GarsaVia

Partial Public Class DailyExpenseViewModel
    Inherits ViewModelBase

    ' ==========================================
    ' 1. HEADER & VOUCHER DETAILS
    ' ==========================================
    Private _voucherNo As String = ""
    Public Property VoucherNo() As String
        Get
            Return _voucherNo
        End Get
        Set(ByVal value As String)
            SetProperty(_voucherNo, value, "VoucherNo")
        End Set
    End Property

    Private _expenseDate As Date = Date.Today
    Public Property ExpenseDate() As Date
        Get
            Return _expenseDate
        End Get
        Set(ByVal value As Date)
            SetProperty(_expenseDate, value, "ExpenseDate")
        End Set
    End Property

    ' ==========================================
    ' 2. EXPENSE DETAILS (Expense Head)
    ' ==========================================
    Private _expenseHeadsList As DataView
    Public Property ExpenseHeadsList() As DataView
        Get
            Return _expenseHeadsList
        End Get
        Set(ByVal value As DataView)
            SetProperty(_expenseHeadsList, value, "ExpenseHeadsList")
        End Set
    End Property

    Private _selectedExpenseAcCode As String = ""
    Public Property SelectedExpenseAcCode() As String
        Get
            Return _selectedExpenseAcCode
        End Get
        Set(ByVal value As String)
            ' The follow-up work runs only when SetProperty returns True. UpdateDefaultNarration
            ' runs first, so the narration follows the new head.
            If SetProperty(_selectedExpenseAcCode, value, "SelectedExpenseAcCode") Then
                UpdateDefaultNarration()
                SyncSelectedExpenseHead()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Finds the first row whose AcCode equals the code with a case-sensitive match. It writes the
    ''' backing field directly rather than the SelectedExpenseHead property, which would set
    ''' SelectedExpenseAcCode again. If no row matches, or the list is Nothing while a code is set,
    ''' the previous head stays selected.
    ''' </summary>
    Private Sub SyncSelectedExpenseHead()
        If ExpenseHeadsList IsNot Nothing AndAlso Not String.IsNullOrEmpty(_selectedExpenseAcCode) Then
            For Each rowView As DataRowView In ExpenseHeadsList
                If Convert.ToString(rowView("AcCode")) = _selectedExpenseAcCode Then
                    _selectedExpenseHead = rowView
                    OnPropertyChanged("SelectedExpenseHead")
                    Return
                End If
            Next
        ElseIf String.IsNullOrEmpty(_selectedExpenseAcCode) Then
            ' An empty code always clears the head, even when no list is loaded.
            _selectedExpenseHead = Nothing
            OnPropertyChanged("SelectedExpenseHead")
        End If
    End Sub

    Private _selectedExpenseHead As Object
    Public Property SelectedExpenseHead() As Object
        Get
            Return _selectedExpenseHead
        End Get
        Set(ByVal value As Object)
            If SetProperty(_selectedExpenseHead, value, "SelectedExpenseHead") Then
                ' A row chosen in the UI pushes its AcCode back into SelectedExpenseAcCode. A
                ' non-null value that is not a DataRowView changes the head but leaves the code as
                ' it was.
                If value IsNot Nothing AndAlso TypeOf value Is DataRowView Then
                    Dim rowView As DataRowView = DirectCast(value, DataRowView)
                    SelectedExpenseAcCode = Convert.ToString(rowView("AcCode"))
                ElseIf value Is Nothing Then
                    SelectedExpenseAcCode = ""
                End If
            End If
        End Set
    End Property

    Private _amount As Decimal = 0D
    Public Property Amount() As Decimal
        Get
            Return _amount
        End Get
        Set(ByVal value As Decimal)
            ' Negative input is clamped, so entering -50 stores 0 and the save command stays
            ' disabled.
            SetProperty(_amount, Math.Max(0D, value), "Amount")
        End Set
    End Property

    ' ==========================================
    ' 3. PAYMENT DETAILS (PAID FROM)
    ' ==========================================
    Private _paymentLedgersList As DataView
    Public Property PaymentLedgersList() As DataView
        Get
            Return _paymentLedgersList
        End Get
        Set(ByVal value As DataView)
            SetProperty(_paymentLedgersList, value, "PaymentLedgersList")
        End Set
    End Property

    Private _selectedPaymentAcCode As String = ""
    Public Property SelectedPaymentAcCode() As String
        Get
            Return _selectedPaymentAcCode
        End Get
        Set(ByVal value As String)
            If SetProperty(_selectedPaymentAcCode, value, "SelectedPaymentAcCode") Then
                ' Each ledger change re-selects the daybook linked to that ledger.
                MatchDaybookToPaymentLedger()
            End If
        End Set
    End Property

    Private _daybooksList As DataView
    Public Property DaybooksList() As DataView
        Get
            Return _daybooksList
        End Get
        Set(ByVal value As DataView)
            SetProperty(_daybooksList, value, "DaybooksList")
        End Set
    End Property

    ''' <summary>
    ''' Stays 1 unless MatchDaybookToPaymentLedger finds a daybook linked to the chosen ledger.
    ''' </summary>
    Private _selectedDaybookId As Integer = 1
    Public Property SelectedDaybookId() As Integer
        Get
            Return _selectedDaybookId
        End Get
        Set(ByVal value As Integer)
            SetProperty(_selectedDaybookId, value, "SelectedDaybookId")
        End Set
    End Property

    Private _paymentModesList As List(Of String)
    Public Property PaymentModesList() As List(Of String)
        Get
            Return _paymentModesList
        End Get
        Set(ByVal value As List(Of String))
            SetProperty(_paymentModesList, value, "PaymentModesList")
        End Set
    End Property

    Private _selectedPaymentMode As String = "CASH"
    Public Property SelectedPaymentMode() As String
        Get
            Return _selectedPaymentMode
        End Get
        Set(ByVal value As String)
            If SetProperty(_selectedPaymentMode, value, "SelectedPaymentMode") Then
                ' GenerateVoucherNo runs first so that the prefix reflects the new mode. The
                ' ledger default then also re-triggers the daybook match.
                GenerateVoucherNo()
                SelectDefaultLedgerForMode()
            End If
        End Set
    End Property

    Private _paidTo As String = ""
    Public Property PaidTo() As String
        Get
            Return _paidTo
        End Get
        Set(ByVal value As String)
            ' A null value becomes "" and the text is upper-cased before the comparison. Retyping
            ' "abc" over "ABC" is therefore no change, and the narration is not rewritten.
            If SetProperty(_paidTo, (If(value, "")).ToUpperInvariant(), "PaidTo") Then
                UpdateDefaultNarration()
            End If
        End Set
    End Property

    Private _refNo As String = ""
    Public Property RefNo() As String
        Get
            Return _refNo
        End Get
        Set(ByVal value As String)
            SetProperty(_refNo, (If(value, "")).ToUpperInvariant(), "RefNo")
        End Set
    End Property

    Private _refDate As Date = Date.Today
    Public Property RefDate() As Date
        Get
            Return _refDate
        End Get
        Set(ByVal value As Date)
            SetProperty(_refDate, value, "RefDate")
        End Set
    End Property

    Private _narration As String = ""
    Public Property Narration() As String
        Get
            Return _narration
        End Get
        Set(ByVal value As String)
            ' Text typed by hand here is overwritten whenever the expense head or PaidTo later
            ' changes.
            SetProperty(_narration, (If(value, "")).ToUpperInvariant(), "Narration")
        End Set
    End Property

    ' ==========================================
    ' 4. BRANCHES, STATUS & COMMANDS
    ' ==========================================
    Private _branchesList As DataTable
    Public Property BranchesList() As DataTable
        Get
            Return _branchesList
        End Get
        Set(ByVal value As DataTable)
            SetProperty(_branchesList, value, "BranchesList")
        End Set
    End Property

    ''' <summary>
    ''' Replaced by BranchHelper.GetCurrentBranchId during LoadMasterData.
    ''' </summary>
    Private _selectedBranchId As Integer = 1
    Public Property SelectedBranchId() As Integer
        Get
            Return _selectedBranchId
        End Get
        Set(ByVal value As Integer)
            SetProperty(_selectedBranchId, value, "SelectedBranchId")
        End Set
    End Property

    Private _isSaving As Boolean = False
    Public Property IsSaving() As Boolean
        Get
            Return _isSaving
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_isSaving, value, "IsSaving")
        End Set
    End Property

    Public Property SaveCommand() As RelayCommand
    Public Property ClearCommand() As RelayCommand

    Public Sub New()
        PaymentModesList = New List(Of String) From {"CASH", "UPI / GPAY", "BANK TRANSFER (IMPS/NEFT)", "CHEQUE"}
        ' CanExecute repeats two of ExecuteSave's checks. The payment ledger is checked only
        ' inside ExecuteSave.
        SaveCommand = New RelayCommand(AddressOf ExecuteSave, Function() Not IsSaving AndAlso Amount > 0D AndAlso Not String.IsNullOrWhiteSpace(SelectedExpenseAcCode))
        ClearCommand = New RelayCommand(AddressOf ExecuteClear)

        ' Master data loads first, so its ledger selection has already matched a daybook before
        ' the voucher number is generated.
        LoadMasterData()
        GenerateVoucherNo()
    End Sub

    Private Sub LoadMasterData()
        Try
            ' 1. Load Expense Heads
            Dim expenseHeadsTable As DataTable = DBHelper.ExecuteAccVouchers("GET_EXPENSE_HEADS", Nothing)
            ' An empty or missing table leaves the previous list and selection in place.
            If expenseHeadsTable IsNot Nothing AndAlso expenseHeadsTable.Rows.Count > 0 Then
                ExpenseHeadsList = expenseHeadsTable.DefaultView
                ' Setting the code first builds the narration and syncs the head. The explicit
                ' head assignment that follows points at the same first row.
                SelectedExpenseAcCode = Convert.ToString(expenseHeadsTable.Rows(0)("AcCode"))
                SelectedExpenseHead = expenseHeadsTable.DefaultView(0)
            End If

            ' 2. Load Daybooks and Payment Ledgers
            Dim ds As DataSet = DBHelper.ExecuteAccVouchersDataSet("GET_DAYBOOKS_AND_LEDGERS", Nothing)
            ' The daybooks are expected in table 0 and the ledgers in table 1. With fewer tables,
            ' both lists keep their old values.
            If ds IsNot Nothing AndAlso ds.Tables.Count >= 2 Then
                ' Raw daybooks list
                DaybooksList = ds.Tables(0).DefaultView

                ' Extract Cash & Bank Ledgers
                Dim ledgerTable As DataTable = ds.Tables(1)
                Dim ledgerView As New DataView(ledgerTable)
                ' Keeps rows whose group name contains CASH or BANK, or whose code starts with C
                ' or B. If nothing matches, the filter is dropped so every ledger is offered.
                ledgerView.RowFilter = "GroupName LIKE '%CASH%' OR GroupName LIKE '%BANK%' OR AcCode LIKE 'C%' OR AcCode LIKE 'B%'"
                If ledgerView.Count = 0 Then
                    ledgerView.RowFilter = ""
                End If
                PaymentLedgersList = ledgerView

                If ledgerView.Count > 0 Then
                    ' The first ledger is chosen regardless of the current payment mode.
                    ' SelectDefaultLedgerForMode runs only when the mode changes.
                    SelectedPaymentAcCode = Convert.ToString(ledgerView(0)("AcCode"))
                End If
            End If

            BranchesList = BranchHelper.GetAllBranches(False)
            SelectedBranchId = BranchHelper.GetCurrentBranchId()
        Catch ex As Exception
            ' Lists assigned before the failure stay loaded. Later steps, such as branches, are
            ' skipped.
            MessageBox.Show("Error loading expense master data: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub GenerateVoucherNo()
        Try
            ' Every mode other than CASH gets BP. For example, UPI / GPAY asks GET_NEXT_VOUCHER_NO
            ' for prefix BP and the current year.
            Dim prefix As String = If(SelectedPaymentMode = "CASH", "CP", "BP")
            Dim year As String = Date.Today.Year.ToString()

            Dim parameters As New Dictionary(Of String, Object) From {
                {"Prefix", prefix},
                {"Year", year}
            }
            Dim dt As DataTable = DBHelper.ExecuteAccVouchers("GET_NEXT_VOUCHER_NO", parameters)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("NextVoucherNo")) Then
                VoucherNo = dt.Rows(0)("NextVoucherNo").ToString()
            Else
                ' With no usable result, the number falls back to the first in the series, such as
                ' BP-<year>-0001.
                VoucherNo = $"{prefix}-{year}-0001"
            End If
        Catch
            ' On an exception, the number comes from the clock to the minute, so two failures
            ' within one minute produce the same number.
            VoucherNo = $"EXP-{Date.Now:yyyyMMdd-HHmm}"
        End Try
    End Sub

    ''' <summary>
    ''' Compares LinkedAcCode case-insensitively and takes the first match. With no match, or with
    ''' no list or blank code, the previous daybook id is kept.
    ''' </summary>
    Private Sub MatchDaybookToPaymentLedger()
        If DaybooksList IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SelectedPaymentAcCode) Then
            For Each rowView As DataRowView In DaybooksList
                Dim linkedAcCode As String = Convert.ToString(rowView("LinkedAcCode"))
                If linkedAcCode.Equals(SelectedPaymentAcCode, StringComparison.OrdinalIgnoreCase) Then
                    SelectedDaybookId = Convert.ToInt32(rowView("DaybookId"))
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' CASH takes the first ledger whose code starts with C. Every other mode takes the first
    ''' ledger whose code does not start with C. With no match, the selection is unchanged.
    ''' </summary>
    Private Sub SelectDefaultLedgerForMode()
        If PaymentLedgersList IsNot Nothing Then
            If SelectedPaymentMode = "CASH" Then
                For Each rowView As DataRowView In PaymentLedgersList
                    Dim acCode As String = Convert.ToString(rowView("AcCode"))
                    If acCode.StartsWith("C", StringComparison.OrdinalIgnoreCase) Then
                        SelectedPaymentAcCode = acCode
                        Return
                    End If
                Next
            Else
                For Each rowView As DataRowView In PaymentLedgersList
                    Dim acCode As String = Convert.ToString(rowView("AcCode"))
                    If acCode.StartsWith("C", StringComparison.OrdinalIgnoreCase) = False Then
                        SelectedPaymentAcCode = acCode
                        Return
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up the head's AcName and falls back to the code itself if no row matches. For example,
    ''' a head named TEA with PaidTo STAFF gives "TEA PAID TO STAFF", and with PaidTo blank it gives
    ''' "TEA PAYMENT". A blank code leaves the narration alone.
    ''' </summary>
    Private Sub UpdateDefaultNarration()
        If Not String.IsNullOrWhiteSpace(SelectedExpenseAcCode) Then
            Dim expAcName As String = SelectedExpenseAcCode
            If ExpenseHeadsList IsNot Nothing Then
                For Each rowView As DataRowView In ExpenseHeadsList
                    If Convert.ToString(rowView("AcCode")) = SelectedExpenseAcCode Then
                        expAcName = Convert.ToString(rowView("AcName"))
                        Exit For
                    End If
                Next
            End If
            If Not String.IsNullOrWhiteSpace(PaidTo) Then
                Narration = $"{expAcName} PAID TO {PaidTo}".ToUpperInvariant()
            Else
                Narration = $"{expAcName} PAYMENT".ToUpperInvariant()
            End If
        End If
    End Sub

    Private Sub ExecuteSave()
        ' Guards against a second save while one is in progress, even if the command is invoked
        ' directly.
        If IsSaving Then Return

        If String.IsNullOrWhiteSpace(SelectedExpenseAcCode) Then
            MessageBox.Show("Please select an Expense Head.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If Amount <= 0D Then
            MessageBox.Show("Please enter a valid Expense Amount greater than ₹0.00.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If String.IsNullOrWhiteSpace(SelectedPaymentAcCode) Then
            MessageBox.Show("Please select a Cash or Bank Account to pay from.", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If String.IsNullOrWhiteSpace(Narration) Then
            ' A narration cleared by hand is refilled before posting, so the voucher never carries
            ' a blank narration when a head is selected.
            UpdateDefaultNarration()
        End If

        ' The confirmation shows account codes, not names.
        Dim confirm As MessageBoxResult = MessageBox.Show($"Confirm posting Daily Expense Voucher '{VoucherNo}' for ₹{Amount:N2}?" & vbCrLf & $"Expense Head: {SelectedExpenseAcCode}" & vbCrLf & $"Paid From: {SelectedPaymentAcCode}", "Confirm Expense Voucher", MessageBoxButton.YesNo, MessageBoxImage.Question)
        If confirm = MessageBoxResult.Yes Then
            ' Set before the database call. The Finally block resets it on success, on failure and
            ' on an exception.
            IsSaving = True
            ' The two detail rows carry the same Amount, one as a debit to the expense head and
            ' one as a credit to the payment ledger, so the entry balances.
            Try
                ' Prepare Details List for the 2 Rows (Compound Entry DOUBLE ENTRY)
                Dim details As New List(Of Object) From {
                    New Dictionary(Of String, Object) From {
                        {"AcCode", SelectedExpenseAcCode},
                        {"DrAmount", Amount},
                        {"CrAmount", 0D},
                        {"Narration", Narration}
                    },
                    New Dictionary(Of String, Object) From {
                        {"AcCode", SelectedPaymentAcCode},
                        {"DrAmount", 0D},
                        {"CrAmount", Amount},
                        {"Narration", Narration}
                    }
                }

                ' Dates are sent as yyyy-MM-dd text, and CreatedBy is the fixed value ADMIN.
                Dim parameters As New Dictionary(Of String, Object) From {
                    {"BranchId", SelectedBranchId},
                    {"DaybookId", SelectedDaybookId},
                    {"VoucherNo", VoucherNo},
                    {"VoucherType", "PAYMENT"},
                    {"VoucherDate", ExpenseDate.ToString("yyyy-MM-dd")},
                    {"RefNo", RefNo},
                    {"RefDate", RefDate.ToString("yyyy-MM-dd")},
                    {"Narration", Narration},
                    {"Amount", Amount},
                    {"CreatedBy", "ADMIN"},
                    {"Details", details}
                }

                Dim resultTable As DataTable = DBHelper.ExecuteAccVouchers("SAVE_VOUCHER", parameters)
                ' The save counts as successful only when the first result row's Status is exactly
                ' SUCCESS. The confirmed number is read from that row and may differ from the
                ' VoucherNo shown before saving.
                If resultTable IsNot Nothing AndAlso resultTable.Rows.Count > 0 AndAlso
                    Convert.ToString(resultTable.Rows(0)("Status")) = "SUCCESS" Then

                    Dim savedVoucherNo As String = Convert.ToString(resultTable.Rows(0)("VoucherNo"))
                    MessageBox.Show($"Daily Expense Voucher '{savedVoucherNo}' for ₹{Amount:N2} posted successfully!" & vbCrLf & "Automatically updated Day Book, General Ledger and Profit & Loss.", "Expense Voucher Saved", MessageBoxButton.OK, MessageBoxImage.Information)

                    ' Clearing happens only after a success, so a failed save keeps the user's
                    ' entries for another try.
                    ExecuteClear()
                Else
                    MessageBox.Show("Error saving daily expense voucher: Database transaction failed.", "Save Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            Catch ex As Exception
                MessageBox.Show("Error saving expense voucher: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                IsSaving = False
            End Try
        End If
    End Sub

    Private Sub ExecuteClear()
        ' Clearing does not reset the payment mode, dates or reference date.
        Amount = 0D
        ' Clearing PaidTo can rewrite the narration through its setter, so Narration is cleared
        ' after it.
        PaidTo = ""
        RefNo = ""
        Narration = ""
        GenerateVoucherNo()
        ' Reloading resets the expense head and ledger to the first rows. A head change refills
        ' the narration, and a ledger change re-matches the daybook.
        LoadMasterData()
    End Sub
End Class

' Builds a cash book statement for one cash or bank account, or for all of them, over the chosen
' date range. The account list is loaded once, then DBHelper returns the opening balance and the
' transaction legs. Legs are numbered within each voucher, and receipts and payments are summed
' from the cash/bank legs only. ApplyFilter narrows the cached raw table by the search text and
' recomputes the visible totals, the closing balance split into debit and credit sides, and the
' grand totals. Date changes, account selection, the search command and a saved manual voucher
' reload from the database, while search text changes only refilter. _rawTable is the state shared
' between loading and filtering, so ApplyFilter runs after every load.
Imports System.Data
Imports GarsaVia

Public Class CashBookReportViewModel
    Inherits ReportViewModelBase

    ' =========================================================
    ' AUTO REFRESH LOGIC
    ' =========================================================
    Protected Overrides Sub OnFromDateChanged()
        ' Date hooks from the base class reload the statement, so the grid follows the date
        ' pickers without pressing search.
        LoadCashBookStatement()
    End Sub

    Protected Overrides Sub OnToDateChanged()
        LoadCashBookStatement()
    End Sub

    Protected Overrides Sub OnQuickDateApplied()
        ' A quick date preset reloads the same way as a manual date change.
        LoadCashBookStatement()
    End Sub

    ' =========================================================
    ' PROPERTIES
    ' =========================================================
    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' Refiltering runs only when SetProperty reports a change, and it works on the cached
            ' _rawTable without querying the database.
            If Me.SetProperty(_searchText, value, "SearchText") Then
                ApplyFilter()
            End If
        End Set
    End Property

    Private _cashAccountsList As DataTable
    Public Property CashAccountsList As DataTable
        Get
            Return _cashAccountsList
        End Get
        Set(value As DataTable)
            Me.SetProperty(_cashAccountsList, value, "CashAccountsList")
        End Set
    End Property

    ''' <summary>
    ''' An empty code means all cash and bank accounts, matching the placeholder row that
    ''' LoadCashAccounts inserts at index 0.
    ''' </summary>
    Private _selectedAcCode As String = ""
    Public Property SelectedAcCode As String
        Get
            Return _selectedAcCode
        End Get
        Set(value As String)
            ' Unlike the search text, changing the account goes back to the database, because
            ' opening balance and legs depend on it.
            If Me.SetProperty(_selectedAcCode, value, "SelectedAcCode") Then
                LoadCashBookStatement()
            End If
        End Set
    End Property

    Private _openingBalance As Decimal = 0
    Public Property OpeningBalance As Decimal
        Get
            Return _openingBalance
        End Get
        Set(value As Decimal)
            Me.SetProperty(_openingBalance, value, "OpeningBalance")
        End Set
    End Property

    Private _totalReceipts As Decimal = 0
    Public Property TotalReceipts As Decimal
        Get
            Return _totalReceipts
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalReceipts, value, "TotalReceipts")
        End Set
    End Property

    Private _totalPayments As Decimal = 0
    Public Property TotalPayments As Decimal
        Get
            Return _totalPayments
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalPayments, value, "TotalPayments")
        End Set
    End Property

    Private _closingBalance As Decimal = 0
    Public Property ClosingBalance As Decimal
        Get
            Return _closingBalance
        End Get
        Set(value As Decimal)
            Me.SetProperty(_closingBalance, value, "ClosingBalance")
        End Set
    End Property

    Private _totalDebit As Decimal = 0
    Public Property TotalDebit As Decimal
        Get
            Return _totalDebit
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalDebit, value, "TotalDebit")
        End Set
    End Property

    Private _totalCredit As Decimal = 0
    Public Property TotalCredit As Decimal
        Get
            Return _totalCredit
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalCredit, value, "TotalCredit")
        End Set
    End Property

    ''' <summary>
    ''' Only one of ClosingBalanceDebit and ClosingBalanceCredit is non-zero after ApplyFilter, and
    ''' it is the balancing figure placed on the side opposite the surplus.
    ''' </summary>
    Private _closingBalanceDebit As Decimal = 0
    Public Property ClosingBalanceDebit As Decimal
        Get
            Return _closingBalanceDebit
        End Get
        Set(value As Decimal)
            Me.SetProperty(_closingBalanceDebit, value, "ClosingBalanceDebit")
        End Set
    End Property

    Private _closingBalanceCredit As Decimal = 0
    Public Property ClosingBalanceCredit As Decimal
        Get
            Return _closingBalanceCredit
        End Get
        Set(value As Decimal)
            Me.SetProperty(_closingBalanceCredit, value, "ClosingBalanceCredit")
        End Set
    End Property

    ''' <summary>
    ''' An empty text hides that side in the view, and the credit text starts as "₹ 0.00" to match
    ''' the zero-balance case of ApplyFilter.
    ''' </summary>
    Private _closingBalanceDebitText As String = ""
    Public Property ClosingBalanceDebitText As String
        Get
            Return _closingBalanceDebitText
        End Get
        Set(value As String)
            Me.SetProperty(_closingBalanceDebitText, value, "ClosingBalanceDebitText")
        End Set
    End Property

    Private _closingBalanceCreditText As String = "₹ 0.00"
    Public Property ClosingBalanceCreditText As String
        Get
            Return _closingBalanceCreditText
        End Get
        Set(value As String)
            Me.SetProperty(_closingBalanceCreditText, value, "ClosingBalanceCreditText")
        End Set
    End Property

    ''' <summary>
    ''' Grand totals include the balancing figure, so both columns end up equal in the positive and
    ''' negative cases.
    ''' </summary>
    Private _grandTotalDebit As Decimal = 0
    Public Property GrandTotalDebit As Decimal
        Get
            Return _grandTotalDebit
        End Get
        Set(value As Decimal)
            Me.SetProperty(_grandTotalDebit, value, "GrandTotalDebit")
        End Set
    End Property

    Private _grandTotalCredit As Decimal = 0
    Public Property GrandTotalCredit As Decimal
        Get
            Return _grandTotalCredit
        End Get
        Set(value As Decimal)
            Me.SetProperty(_grandTotalCredit, value, "GrandTotalCredit")
        End Set
    End Property

    Private _totalRowsCount As Integer = 0
    Public Property TotalRowsCount As Integer
        Get
            Return _totalRowsCount
        End Get
        Set(value As Integer)
            Me.SetProperty(_totalRowsCount, value, "TotalRowsCount")
        End Set
    End Property

    ''' <summary>
    ''' Compares only the visible debit and credit totals, to within 0.01.
    ''' </summary>
    Private _isBalanced As Boolean = True
    Public Property IsBalanced As Boolean
        Get
            Return _isBalanced
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isBalanced, value, "IsBalanced")
        End Set
    End Property

    ''' <summary>
    ''' Holds the unfiltered legs from the last load, and each filter builds a fresh DataView over
    ''' it.
    ''' </summary>
    Private _rawTable As DataTable
    Private _transactionsView As DataView
    Public Property TransactionsView As DataView
        Get
            Return _transactionsView
        End Get
        Set(value As DataView)
            Me.SetProperty(_transactionsView, value, "TransactionsView")
        End Set
    End Property

    ' =========================================================
    ' COMMANDS
    ' =========================================================
    Public Property SearchCommand As RelayCommand
    Public Property OpenManualEntryCommand As RelayCommand

    ' =========================================================
    ' CONSTRUCTOR
    ' =========================================================
    Public Sub New()
        ' Search reloads from the database rather than just refiltering.
        SearchCommand = New RelayCommand(AddressOf LoadCashBookStatement)
        OpenManualEntryCommand = New RelayCommand(AddressOf ExecuteOpenManualEntry)

        ' Accounts load first, and LoadCashAccounts sets the selected code without going through
        ' the setter, so the explicit call below is the only initial statement load.
        LoadCashAccounts()
        LoadCashBookStatement()
    End Sub

    Private Sub ExecuteOpenManualEntry()
        Try
            Dim win As New ManualVoucherEntryWindow()
            win.Owner = Application.Current.MainWindow
            ' ShowDialog returns a nullable Boolean, and only True refreshes, so a cancelled or
            ' closed dialog leaves the statement as it was.
            If win.ShowDialog() = True Then
                ' Refresh cashbook after successful entry
                LoadCashBookStatement()
            End If
        Catch ex As Exception
            CustomMessageBox.ShowBox("Error opening manual voucher entry window: " & ex.Message, MsgBoxStyle.Critical, "Error", Nothing)
        End Try
    End Sub

    ' =========================================================
    ' LOAD ACCOUNTS
    ' =========================================================
    Private Sub LoadCashAccounts()
        Try
            ' When the call yields Nothing, a table with the AcCode and DisplayName columns is
            ' built so the placeholder row can still be inserted.
            Dim table As DataTable = DBHelper.ExecuteAccBook("GET_ACCOUNTS", Nothing)
            If table Is Nothing Then
                table = New DataTable()
                table.Columns.Add("AcCode", GetType(String))
                table.Columns.Add("DisplayName", GetType(String))
            End If

            ' The placeholder row with an empty code goes at index 0 to stand for all accounts.
            Dim row As DataRow = table.NewRow()
            row("AcCode") = ""
            row("DisplayName") = "ALL CASH & BANK ACCOUNTS"
            table.Rows.InsertAt(row, 0)

            CashAccountsList = table
            ' Sets the backing field and raises the notification by hand, which skips the setter's
            ' reload.
            _selectedAcCode = ""
            OnPropertyChanged("SelectedAcCode")
        Catch ex As Exception
            CustomMessageBox.ShowBox("Error loading Cash accounts: " & ex.Message, MsgBoxStyle.Critical, "Database Error", Nothing)
        End Try
    End Sub

    ' =========================================================
    ' LOAD CASHBOOK STATEMENT
    ' =========================================================
    Public Sub LoadCashBookStatement()
        Try
            ' Dates are passed as yyyy-MM-dd strings, and a Nothing account code becomes an empty
            ' string.
            Dim param As New Dictionary(Of String, Object) From {
                {"OpMode", "STATEMENT"},
                {"FromDate", Me.FromDate.ToString("yyyy-MM-dd")},
                {"ToDate", Me.ToDate.ToString("yyyy-MM-dd")},
                {"AcCode", If(SelectedAcCode, "")}
            }

            Dim ds As DataSet = DBHelper.ExecuteAccBookDataSet("STATEMENT", param)
            ' Table 0 is expected to hold the opening balance and table 1 the legs, and fewer than
            ' two tables is treated as an empty statement.
            If ds IsNot Nothing AndAlso ds.Tables.Count >= 2 Then
                ' Get Opening Balance
                Dim openingTable As DataTable = ds.Tables(0)
                ' A missing row or a DBNull opening balance gives zero, and otherwise the value is
                ' rounded to 2 places.
                If openingTable.Rows.Count > 0 AndAlso Not Convert.IsDBNull(openingTable.Rows(0)("NetOpeningBalance")) Then
                    OpeningBalance = Math.Round(Convert.ToDecimal(openingTable.Rows(0)("NetOpeningBalance")), 2)
                Else
                    OpeningBalance = 0D
                End If

                ' Process Transactions and assign SNo grouping by VoucherId
                Dim transactionTable As DataTable = ds.Tables(1)

                ' The -1 sentinel makes the first row start a new group. Numbering restarts
                ' whenever the VoucherId differs from the previous row, so VoucherIds 7, 7, 9 get
                ' Sno 1, 2, 1, and legs of one voucher must be adjacent to share a sequence.
                Dim currentVoucherId As Long = -1
                Dim snoCounter As Integer = 0
                Dim sumReceipts As Decimal = 0D
                Dim sumPayments As Decimal = 0D

                For Each drRow As DataRow In transactionTable.Rows
                    Dim rowVoucherId As Long = Convert.ToInt64(drRow("VoucherId"))

                    ' Group multi-leg vouchers under one serial number
                    If rowVoucherId <> currentVoucherId Then
                        currentVoucherId = rowVoucherId
                        snoCounter = 1
                    Else
                        snoCounter += 1
                    End If

                    ' Writes Sno straight into the loaded table, so every view built later shows
                    ' it.
                    drRow("Sno") = snoCounter

                    ' Receipts & Payments (Accumulate only for Cash/Bank Accounts, IsCashBankAc = 1 to avoid duplication)
                    If Convert.ToInt32(drRow("IsCashBankAc")) = 1 Then
                        If Not Convert.IsDBNull(drRow("Debit")) Then
                            sumReceipts += Convert.ToDecimal(drRow("Debit"))
                        End If
                        If Not Convert.IsDBNull(drRow("Credit")) Then
                            sumPayments += Convert.ToDecimal(drRow("Credit"))
                        End If
                    End If
                Next

                TotalReceipts = Math.Round(sumReceipts, 2)
                TotalPayments = Math.Round(sumPayments, 2)
                ' For example, opening 1000, receipts 500 and payments 200 give a closing balance
                ' of 1300. This figure covers all rows, whereas ApplyFilter's closing figures
                ' cover only the visible rows.
                ClosingBalance = Math.Round(OpeningBalance + TotalReceipts - TotalPayments, 2)

                _rawTable = transactionTable
                ApplyFilter()
            Else
                OpeningBalance = 0D
                TotalReceipts = 0D
                TotalPayments = 0D
                ClosingBalance = 0D
                ' An empty table sends ApplyFilter down its empty branch, which still shows the
                ' opening balance.
                _rawTable = New DataTable()
                ApplyFilter()
            End If

        Catch ex As Exception
            CustomMessageBox.ShowBox("Error loading Cash Book statement: " & ex.Message, MsgBoxStyle.Critical, "Database Error", Nothing)
        End Try
    End Sub

    ' =========================================================
    ' FILTERING & RUNNING BALANCE
    ' =========================================================
    Private Sub ApplyFilter()
        ' With no rows the closing balance equals the opening balance. For example, an opening of
        ' 250 puts 250 on the credit side and makes both grand totals 250.
        If _rawTable Is Nothing OrElse _rawTable.Rows.Count = 0 Then
            TransactionsView = Nothing
            TotalDebit = 0D
            TotalCredit = 0D
            TotalRowsCount = 0
            IsBalanced = True

            Dim nob As Decimal = Math.Round(OpeningBalance, 2)
            ' A positive opening balance is shown as the credit-side balancing figure, and a
            ' negative one as the debit-side figure.
            If nob > 0D Then
                ClosingBalanceDebit = 0D
                ClosingBalanceCredit = nob
                ClosingBalanceDebitText = ""
                ClosingBalanceCreditText = $"₹ {ClosingBalanceCredit:N2}"
                GrandTotalDebit = nob
                GrandTotalCredit = nob
            ElseIf nob < 0D Then
                ClosingBalanceDebit = Math.Abs(nob)
                ClosingBalanceCredit = 0D
                ClosingBalanceDebitText = $"₹ {ClosingBalanceDebit:N2}"
                ClosingBalanceCreditText = ""
                GrandTotalDebit = Math.Abs(nob)
                GrandTotalCredit = Math.Abs(nob)
            Else
                ClosingBalanceDebit = 0D
                ClosingBalanceCredit = 0D
                ClosingBalanceDebitText = ""
                ClosingBalanceCreditText = "₹ 0.00"
                GrandTotalDebit = 0D
                GrandTotalCredit = 0D
            End If
            Return
        End If

        Dim view As New DataView(_rawTable)
        ' Single quotes are doubled for the filter string literal, and [ ] * % are wrapped in
        ' brackets so LIKE treats them literally. For example, "50%" becomes "50[%]".
        Dim text As String = If(SearchText IsNot Nothing, System.Text.RegularExpressions.Regex.Replace(SearchText.Trim().Replace("'", "''"), "[\[\]*%]", "[$0]"), "")
        If Not String.IsNullOrWhiteSpace(text) Then
            ' A row stays if the text appears anywhere in any of the six columns.
            view.RowFilter = $"ID LIKE '%{text}%' OR AccHead LIKE '%{text}%' OR Refno LIKE '%{text}%' OR Narration LIKE '%{text}%' OR VoucherNo LIKE '%{text}%' OR TRdate LIKE '%{text}%'"
        End If

        TransactionsView = view
        TotalRowsCount = view.Count

        Dim visDebit As Decimal = 0D
        Dim visCredit As Decimal = 0D

        ' Sums every visible leg, cash/bank or not, unlike TotalReceipts and TotalPayments.
        For Each drv As DataRowView In view
            If Not Convert.IsDBNull(drv("Debit")) Then visDebit += Convert.ToDecimal(drv("Debit"))
            If Not Convert.IsDBNull(drv("Credit")) Then visCredit += Convert.ToDecimal(drv("Credit"))
        Next

        TotalDebit = Math.Round(visDebit, 2)
        TotalCredit = Math.Round(visCredit, 2)
        IsBalanced = Math.Abs(TotalDebit - TotalCredit) < 0.01D

        ' A positive opening balance adds to the debit side and a negative one to the credit side.
        ' For example, opening -300, debit 1000 and credit 400 give grandD 1000, grandC 700 and cb
        ' 300, so 300 goes on the credit side and both grand totals are 1000.
        Dim grandD As Decimal = (If(OpeningBalance >= 0D, OpeningBalance, 0D)) + TotalDebit
        Dim grandC As Decimal = (If(OpeningBalance < 0D, Math.Abs(OpeningBalance), 0D)) + TotalCredit

        Dim cb As Decimal = Math.Round(grandD - grandC, 2)
        If cb > 0D Then
            ClosingBalanceDebit = 0D
            ClosingBalanceCredit = cb
            ClosingBalanceDebitText = ""
            ClosingBalanceCreditText = $"₹ {ClosingBalanceCredit:N2}"
            GrandTotalDebit = grandD
            GrandTotalCredit = grandD
        ElseIf cb < 0D Then
            ClosingBalanceDebit = Math.Abs(cb)
            ClosingBalanceCredit = 0D
            ClosingBalanceDebitText = $"₹ {ClosingBalanceDebit:N2}"
            ClosingBalanceCreditText = ""
            ' For a negative balance both grand totals take the larger, credit-side sum.
            GrandTotalDebit = grandC
            GrandTotalCredit = grandC
        Else
            ClosingBalanceDebit = 0D
            ClosingBalanceCredit = 0D
            ClosingBalanceDebitText = ""
            ClosingBalanceCreditText = "₹ 0.00"
            ' Here grandD and grandC are equal to within rounding, so each side keeps its own sum.
            GrandTotalDebit = grandD
            GrandTotalCredit = grandC
        End If
    End Sub

End Class

' Produces a single-account ledger statement: it fills the account list, picks the first account,
' and loads that account's opening balance and transaction rows for the date range through the
' LEDGER_STATEMENT dataset call. LoadLedgerStatement numbers rows within each voucher, adds a
' running Balance column computed over the whole unfiltered result, stores the table in _rawTable
' and then calls ApplyFilter. ApplyFilter builds the bound view from _rawTable and derives the
' visible totals, closing split and grand totals from OpeningBalance and the filtered rows.
' Account, date and quick-date changes reload from the database; a SearchText change only
' re-filters.
Imports BizObjs

Public Class LedgerReportViewModel
    Inherits ReportViewModelBase


    ''' <summary>
    ''' Every date hook reloads the statement for the current account; LoadLedgerStatement does
    ''' nothing while no account is selected.
    ''' </summary>
    Protected Overrides Sub OnFromDateChanged()
        LoadLedgerStatement()
    End Sub

    Protected Overrides Sub OnToDateChanged()
        LoadLedgerStatement()
    End Sub

    Protected Overrides Sub OnQuickDateApplied()
        LoadLedgerStatement()
    End Sub
    Private _ledgersList As DataTable
    Public Property LedgersList As DataTable
        Get
            Return _ledgersList
        End Get
        Set(value As DataTable)
            SetProperty(_ledgersList, value, "LedgersList")
        End Set
    End Property


    Private _selectedLedgerCode As String = ""
    Public Property SelectedLedgerCode As String
        Get
            Return _selectedLedgerCode
        End Get
        Set(value As String)
            ' A changed account code triggers a full reload, which replaces _rawTable and
            ' OpeningBalance.
            If SetProperty(_selectedLedgerCode, value, "SelectedLedgerCode") Then
                LoadLedgerStatement()
            End If
        End Set
    End Property


    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' Search text only re-filters _rawTable in memory, keeping the Balance values computed
            ' at load time.
            If SetProperty(_searchText, value, "SearchText") Then
                ApplyFilter()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Rounded NetOpeningBalance from the first result table; it feeds every closing figure in
    ''' ApplyFilter.
    ''' </summary>
    Private _openingBalance As Decimal = 0
    Public Property OpeningBalance As Decimal
        Get
            Return _openingBalance
        End Get
        Set(value As Decimal)
            SetProperty(_openingBalance, value, "OpeningBalance")
        End Set
    End Property


    ''' <summary>
    ''' Running balance after the last loaded row of the full statement; unlike ClosingBalanceDebit
    ''' and ClosingBalanceCredit it ignores the search filter, so the two can differ while a search
    ''' is active.
    ''' </summary>
    Private _closingBalance As Decimal = 0
    Public Property ClosingBalance As Decimal
        Get
            Return _closingBalance
        End Get
        Set(value As Decimal)
            SetProperty(_closingBalance, value, "ClosingBalance")
        End Set
    End Property


    Private _totalDebit As Decimal = 0
    Public Property TotalDebit As Decimal
        Get
            Return _totalDebit
        End Get
        Set(value As Decimal)
            SetProperty(_totalDebit, value, "TotalDebit")
        End Set
    End Property


    Private _totalCredit As Decimal = 0
    Public Property TotalCredit As Decimal
        Get
            Return _totalCredit
        End Get
        Set(value As Decimal)
            SetProperty(_totalCredit, value, "TotalCredit")
        End Set
    End Property
    Private _closingBalanceDebit As Decimal = 0
    Public Property ClosingBalanceDebit As Decimal
        Get
            Return _closingBalanceDebit
        End Get
        Set(value As Decimal)
            SetProperty(_closingBalanceDebit, value, "ClosingBalanceDebit")
        End Set
    End Property
    Private _closingBalanceCredit As Decimal = 0
    Public Property ClosingBalanceCredit As Decimal
        Get
            Return _closingBalanceCredit
        End Get
        Set(value As Decimal)
            SetProperty(_closingBalanceCredit, value, "ClosingBalanceCredit")
        End Set
    End Property


    Private _closingBalanceDebitText As String = ""
    Public Property ClosingBalanceDebitText As String
        Get
            Return _closingBalanceDebitText
        End Get
        Set(value As String)
            SetProperty(_closingBalanceDebitText, value, "ClosingBalanceDebitText")
        End Set
    End Property


    Private _closingBalanceCreditText As String = "₹ 0.00"
    Public Property ClosingBalanceCreditText As String
        Get
            Return _closingBalanceCreditText
        End Get
        Set(value As String)
            SetProperty(_closingBalanceCreditText, value, "ClosingBalanceCreditText")
        End Set
    End Property


    Private _grandTotalDebit As Decimal = 0
    Public Property GrandTotalDebit As Decimal
        Get
            Return _grandTotalDebit
        End Get
        Set(value As Decimal)
            SetProperty(_grandTotalDebit, value, "GrandTotalDebit")
        End Set
    End Property


    Private _grandTotalCredit As Decimal = 0
    Public Property GrandTotalCredit As Decimal
        Get
            Return _grandTotalCredit
        End Get
        Set(value As Decimal)
            SetProperty(_grandTotalCredit, value, "GrandTotalCredit")
        End Set
    End Property
    Private _totalRowsCount As Integer = 0
    Public Property TotalRowsCount As Integer
        Get
            Return _totalRowsCount
        End Get
        Set(value As Integer)
            SetProperty(_totalRowsCount, value, "TotalRowsCount")
        End Set
    End Property
    ''' <summary>
    ''' True when the visible debit and credit totals are within 0.01 of each other, and also when
    ''' there are no rows.
    ''' </summary>
    Private _isBalanced As Boolean = True
    Public Property IsBalanced As Boolean
        Get
            Return _isBalanced
        End Get
        Set(value As Boolean)
            SetProperty(_isBalanced, value, "IsBalanced")
        End Set
    End Property
    ''' <summary>
    ''' Statement rows with Sno and Balance filled in by the last completed load; ApplyFilter only
    ''' wraps it in a view.
    ''' </summary>
    Private _rawTable As DataTable
    Private _statementView As DataView
    Public Property StatementView As DataView
        Get
            Return _statementView
        End Get
        Set(value As DataView)
            SetProperty(_statementView, value, "StatementView")
        End Set
    End Property

    Public Property SearchCommand As RelayCommand
    ''' <summary>
    ''' The constructor loads only the account list; the statement load follows from it when at
    ''' least one account exists.
    ''' </summary>
    Public Sub New()
        SearchCommand = New RelayCommand(AddressOf LoadLedgerStatement, Nothing)
        LoadLedgerAccounts()
    End Sub


    Private Sub LoadLedgerAccounts()
        Try
            ' A null or empty result leaves SelectedLedgerCode empty, so no statement is loaded.
            Dim dt = GarsaVia.DBHelper.ExecuteAccReports("LEDGER_ACCOUNTS_LIST", Nothing)
            LedgersList = dt

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Assigning the field rather than the property skips the setter's reload, so the
                ' explicit LoadLedgerStatement call below is the only load, while
                ' OnPropertyChanged still updates bindings.
                _selectedLedgerCode = dt.Rows(0)("AcCode").ToString()
                OnPropertyChanged(NameOf(SelectedLedgerCode))
                LoadLedgerStatement()
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading ledger accounts: " & ex.Message, MsgBoxStyle.Critical, "Database Error")

        End Try
    End Sub

    Public Sub LoadLedgerStatement()
        ' An empty account code returns before any query, leaving the previous statement in place.
        If String.IsNullOrEmpty(SelectedLedgerCode) Then Return
        Try
            Dim para = New With {.AcCode = SelectedLedgerCode, .FromDate = FromDate.ToString("yyyy-MM-dd"), .ToDate = ToDate.ToString("yyyy-MM-dd")}
            Dim ds = GarsaVia.DBHelper.ExecuteAccReportsDataSet("LEDGER_STATEMENT", para)

            ' With fewer than two tables the method returns without touching OpeningBalance,
            ' _rawTable or the totals.
            If ds Is Nothing OrElse ds.Tables.Count < 2 Then Return

            Dim previousBalance As Decimal = 0

            ' Missing rows or a DBNull NetOpeningBalance count as a zero opening balance.
            If ds.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(ds.Tables(0).Rows(0)("NetOpeningBalance")) Then
                previousBalance = Convert.ToDecimal(ds.Tables(0).Rows(0)("NetOpeningBalance"))
            End If
            OpeningBalance = Math.Round(previousBalance, 2)

            Dim mainTable As DataTable = ds.Tables(1)
            ' The second table must also hold VoucherId, Sno, Debit and Credit columns, since the
            ' loop reads or writes each by name.
            mainTable.Columns.Add("Balance", GetType(Decimal))

            Dim currentVoucherId As Long = -1
            Dim sno As Integer = 0
            Dim runningBalance As Decimal = previousBalance

            For Each row As DataRow In mainTable.Rows
                Dim voucherId As Long = Convert.ToInt64(row("VoucherId"))

                ' Sno restarts at 1 whenever VoucherId differs from the previous row, so rows must
                ' arrive grouped by voucher; ids 7, 7, 9, 7 number as 1, 2, 1, 1.
                If voucherId <> currentVoucherId Then
                    currentVoucherId = voucherId
                    sno = 1
                Else
                    sno += 1
                End If

                row("Sno") = sno

                Dim dr = If(row("Debit") Is DBNull.Value, 0D, Convert.ToDecimal(row("Debit")))
                Dim cr = If(row("Credit") Is DBNull.Value, 0D, Convert.ToDecimal(row("Credit")))

                ' Debits add to and credits subtract from the opening balance; opening 1000, a 200
                ' debit and then a 50 credit give Balance 1200 and then 1150.
                runningBalance += dr - cr
                row("Balance") = Math.Round(runningBalance, 2)
            Next
            ClosingBalance = Math.Round(runningBalance, 2)
            ' _rawTable is replaced only after every row is processed, so ApplyFilter sees the new
            ' OpeningBalance and table together.
            _rawTable = mainTable
            ApplyFilter()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading ledger statement: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds StatementView from _rawTable and recomputes the visible totals and closing split;
    ''' without rows, the closing split comes from OpeningBalance alone.
    ''' </summary>
    Private Sub ApplyFilter()
        If _rawTable Is Nothing OrElse _rawTable.Rows.Count = 0 Then
            StatementView = Nothing
            TotalDebit = 0
            TotalCredit = 0
            TotalRowsCount = 0
            IsBalanced = True
            Dim originalNetBalance = Math.Round(OpeningBalance, 2)
            ' No-row example: OpeningBalance 250 shows ₹ 250.00 on the credit side with both grand
            ' totals 250, and -80 shows 80 on the debit side with grand totals 80.
            If originalNetBalance > 0 Then
                ClosingBalanceDebit = 0
                ClosingBalanceCredit = originalNetBalance

                ClosingBalanceDebitText = ""
                ClosingBalanceCreditText = $"₹ {ClosingBalanceCredit:N2}"

                GrandTotalDebit = originalNetBalance
                GrandTotalCredit = originalNetBalance
            ElseIf originalNetBalance < 0 Then
                ClosingBalanceDebit = Math.Abs(originalNetBalance)
                ClosingBalanceCredit = 0

                ClosingBalanceDebitText = $"₹ {ClosingBalanceDebit:N2}"
                ClosingBalanceCreditText = ""

                GrandTotalDebit = Math.Abs(originalNetBalance)
                GrandTotalCredit = Math.Abs(originalNetBalance)
            Else

                ClosingBalanceDebit = 0
                ClosingBalanceCredit = 0

                ClosingBalanceDebitText = ""
                ClosingBalanceCreditText = "₹ 0.00"

                GrandTotalDebit = 0
                GrandTotalCredit = 0
            End If


            Return
        End If

        ' The view filters _rawTable in place, so the Balance in a visible row still counts
        ' amounts from rows the filter hides.
        Dim dv As New DataView(_rawTable)

        ' The text is trimmed, single quotes are doubled for the RowFilter string literal, and LIKE
        ' wildcard characters are bracketed so they match literally.
        Dim searchStr As String = If(SearchText IsNot Nothing, System.Text.RegularExpressions.Regex.Replace(SearchText.Trim().Replace("'", "''"), "[\[\]*%]", "[$0]"), "")
        ' The escape above doubles single quotes and brackets *, %, [ and ], so O'Neil searches as
        ' O''Neil; blank text leaves the filter off.
        If Not String.IsNullOrWhiteSpace(searchStr) Then
            ' The six columns named here must exist in the statement table, because RowFilter
            ' resolves them by name.
            dv.RowFilter = $"ID LIKE '%{searchStr}%' OR AccHead LIKE '%{searchStr}%' OR Refno LIKE '%{searchStr}%' OR Narration LIKE '%{searchStr}%' OR VoucherNo LIKE '%{searchStr}%' OR TRdate LIKE '%{searchStr}%'"
        End If
        StatementView = dv
        TotalRowsCount = dv.Count

        ' 2. Calculate Totals & Balancing Property dynamically based on visible data (Filtered View)
        Dim currentTotalDr As Decimal = 0D
        Dim currentTotalCr As Decimal = 0D
        For Each row As DataRowView In dv
            If Not IsDBNull(row("Debit")) Then currentTotalDr += Convert.ToDecimal(row("Debit"))
            If Not IsDBNull(row("Credit")) Then currentTotalCr += Convert.ToDecimal(row("Credit"))
        Next

        TotalDebit = Math.Round(currentTotalDr, 2)
        TotalCredit = Math.Round(currentTotalCr, 2)

        ' Compute if data entry aligns with double-entry accounting principle
        IsBalanced = Math.Abs(TotalDebit - TotalCredit) < 0.01D


        ' Example: OpeningBalance -300, TotalDebit 500 and TotalCredit 100 give effectiveDr 500
        ' and effectiveCr 400, a net of 100.
        Dim effectiveDr As Decimal = If(OpeningBalance >= 0, OpeningBalance, 0) + TotalDebit
        Dim effectiveCr As Decimal = If(OpeningBalance < 0, Math.Abs(OpeningBalance), 0) + TotalCredit

        Dim closingNetBalance As Decimal = Math.Round(effectiveDr - effectiveCr, 2)

        ' A positive net is placed on the credit side as the balancing figure, so both grand
        ' totals equal effectiveDr; the example shows ₹ 100.00 credit with grand totals of 500.
        If closingNetBalance > 0 Then
            ClosingBalanceDebit = 0
            ClosingBalanceCredit = closingNetBalance

            ClosingBalanceDebitText = ""
            ClosingBalanceCreditText = $"₹ {ClosingBalanceCredit:N2}"
            GrandTotalDebit = effectiveDr
            GrandTotalCredit = effectiveDr

        ElseIf closingNetBalance < 0 Then
            ' A negative net moves to the debit side and both grand totals take effectiveCr, the
            ' larger side.
            ClosingBalanceDebit = Math.Abs(closingNetBalance)
            ClosingBalanceCredit = 0
            ClosingBalanceDebitText = $"₹ {ClosingBalanceDebit:N2}"
            ClosingBalanceCreditText = ""

            GrandTotalDebit = effectiveCr
            GrandTotalCredit = effectiveCr
        Else
            ' With a zero net the sides already agree, so each grand total keeps its own side.
            ClosingBalanceDebit = 0
            ClosingBalanceCredit = 0

            ClosingBalanceDebitText = ""
            ClosingBalanceCreditText = "₹ 0.00"

            GrandTotalDebit = effectiveDr
            GrandTotalCredit = effectiveCr
        End If
    End Sub
End Class

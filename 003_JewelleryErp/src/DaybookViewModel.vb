' Builds a daybook report: a daybook picker, a list of transaction lines for the date range
' inherited from ReportViewModelBase, and debit, credit and closing-balance totals.
' LoadTransactions fetches the opening balance and the rows from the database, numbers each line
' within its voucher and stores the unfiltered table. ApplyFilter then wraps that table in a
' searchable DataView and recomputes every total from the visible rows. Changing the daybook,
' either date or a quick date range, running the search command or saving a manual voucher reloads
' from the database, while editing the search text only re-filters the stored table. Load errors
' are shown in a message box rather than thrown.
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports GarsaVia

''' <summary>
''' Daybook (All Transactions) ViewModel.
''' </summary>
Public Class DaybookViewModel
    Inherits ReportViewModelBase

    ' ── Daybooks Dropdown (DataTable, not ObservableCollection) ──────────────
    Private _daybooksList As DataTable
    ''' <summary>
    ''' Bound to the daybook dropdown; LoadDaybooks fills it with the database list plus a leading
    ''' ALL DAYBOOKS row whose id is 0.
    ''' </summary>
    Public Property DaybooksList As DataTable
        Get
            Return _daybooksList
        End Get
        Set(ByVal value As DataTable)
            SetProperty(_daybooksList, value, NameOf(DaybooksList))
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0, the id LoadDaybooks gives to the ALL DAYBOOKS row, so the first load uses that
    ''' entry. It is passed to the DAYBOOK_REPORT query as DaybookId.
    ''' </summary>
    Private _selectedDaybookId As Integer = 0
    Public Property SelectedDaybookId As Integer
        Get
            Return _selectedDaybookId
        End Get
        Set(ByVal value As Integer)
            ' Reloads from the database only when SetProperty reports that the value changed, so
            ' reselecting the same daybook runs no query.
            If SetProperty(_selectedDaybookId, value, NameOf(SelectedDaybookId)) Then
                LoadTransactions()
            End If
        End Set
    End Property

    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            If SetProperty(_searchText, value, NameOf(SearchText)) Then
                ApplyFilter()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Filtered view the grid shows. It is Nothing when there are no rows; otherwise each
    ''' ApplyFilter call builds a new DataView over _rawDataTable.
    ''' </summary>
    Private _transactionsList As DataView
    Public Property TransactionsList As DataView
        Get
            Return _transactionsList
        End Get
        Set(ByVal value As DataView)
            SetProperty(_transactionsList, value, NameOf(TransactionsList))
        End Set
    End Property

    ''' <summary>
    ''' Unfiltered, numbered result of the last LoadTransactions call; ApplyFilter reads it again on
    ''' every search text change, so no query is needed to re-filter.
    ''' </summary>
    Private _rawDataTable As DataTable

    Private _openingBalance As Decimal = 0D
    Public Property OpeningBalance As Decimal
        Get
            Return _openingBalance
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_openingBalance, value, NameOf(OpeningBalance))
        End Set
    End Property
    Private _closingBalance As Decimal = 0D
    Public Property ClosingBalance As Decimal
        Get
            Return _closingBalance
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_closingBalance, value, NameOf(ClosingBalance))
        End Set
    End Property

    Private _totalDebit As Decimal = 0D
    Public Property TotalDebit As Decimal
        Get
            Return _totalDebit
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_totalDebit, value, NameOf(TotalDebit))
        End Set
    End Property

    Private _totalCredit As Decimal = 0D
    Public Property TotalCredit As Decimal
        Get
            Return _totalCredit
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_totalCredit, value, NameOf(TotalCredit))
        End Set
    End Property

    ''' <summary>
    ''' ClosingBalanceDebit and ClosingBalanceCredit are never both non-zero: ApplyFilter puts the
    ''' absolute closing difference on one side and zero on the other, and the matching text
    ''' properties hold either the formatted amount or an empty string.
    ''' </summary>
    Private _closingBalanceDebit As Decimal = 0D
    Public Property ClosingBalanceDebit As Decimal
        Get
            Return _closingBalanceDebit
        End Get
        Set(value As Decimal)
            SetProperty(_closingBalanceDebit, value, NameOf(ClosingBalanceDebit))
        End Set
    End Property

    Private _closingBalanceCredit As Decimal = 0D
    Public Property ClosingBalanceCredit As Decimal
        Get
            Return _closingBalanceCredit
        End Get
        Set(value As Decimal)
            SetProperty(_closingBalanceCredit, value, NameOf(ClosingBalanceCredit))
        End Set
    End Property

    Private _closingBalanceDebitText As String = ""
    Public Property ClosingBalanceDebitText As String
        Get
            Return _closingBalanceDebitText
        End Get
        Set(ByVal value As String)
            SetProperty(_closingBalanceDebitText, value, NameOf(ClosingBalanceDebitText))
        End Set
    End Property

    Private _closingBalanceCreditText As String = "₹ 0.00"
    Public Property ClosingBalanceCreditText As String
        Get
            Return _closingBalanceCreditText
        End Get
        Set(ByVal value As String)
            SetProperty(_closingBalanceCreditText, value, NameOf(ClosingBalanceCreditText))
        End Set
    End Property

    Private _grandTotalDebit As Decimal = 0D
    Public Property GrandTotalDebit As Decimal
        Get
            Return _grandTotalDebit
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_grandTotalDebit, value, NameOf(GrandTotalDebit))
        End Set
    End Property

    Private _grandTotalCredit As Decimal = 0D
    Public Property GrandTotalCredit As Decimal
        Get
            Return _grandTotalCredit
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_grandTotalCredit, value, NameOf(GrandTotalCredit))
        End Set
    End Property

    Private _totalRowsCount As Integer = 0
    Public Property TotalRowsCount As Integer
        Get
            Return _totalRowsCount
        End Get
        Set(ByVal value As Integer)
            SetProperty(_totalRowsCount, value, NameOf(TotalRowsCount))
        End Set
    End Property

    ''' <summary>
    ''' Compares only the visible debit and credit totals; the opening balance plays no part, and it
    ''' is True when there are no rows.
    ''' </summary>
    Private _isBalanced As Boolean = True
    Public Property IsBalanced As Boolean
        Get
            Return _isBalanced
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_isBalanced, value, NameOf(IsBalanced))
        End Set
    End Property

    Public Property SearchCommand As RelayCommand

    Public Property OpenManualEntryCommand As RelayCommand

    Public Sub New()
        ' Daybooks load before transactions so the dropdown is filled when the first report, for
        ' SelectedDaybookId 0 and the inherited dates, is shown.
        SearchCommand = New RelayCommand(AddressOf LoadTransactions, Nothing)
        OpenManualEntryCommand = New RelayCommand(AddressOf ExecuteOpenManualEntry, Nothing)

        LoadDaybooks()
        LoadTransactions()
    End Sub

    Private Sub ExecuteOpenManualEntry()
        Try
            Dim win As New ManualVoucherEntryWindow()
            win.Owner = Application.Current.MainWindow
            ' ShowDialog returns a nullable Boolean; the comparison is true only when the window
            ' set DialogResult to True, so cancelling or closing it leaves the report unchanged.
            Dim result = win.ShowDialog()
            If result = True Then
                LoadTransactions()
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error opening manual voucher entry window: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the daybook dropdown list.
    ''' </summary>
    Private Sub LoadDaybooks()
        Try
            ' If the query returns Nothing, an empty table with the same two columns is built so
            ' the ALL DAYBOOKS entry can still be added.
            Dim dt As DataTable = DBHelper.ExecuteAccReports("DAYBOOK_LIST", Nothing)
            If dt Is Nothing Then
                dt = New DataTable()
                dt.Columns.Add("DaybookId", GetType(Integer))
                dt.Columns.Add("DaybookName", GetType(String))
            End If

            ' Inserted at index 0 so it appears first; its id 0 matches the default
            ' SelectedDaybookId. A returned table lacking a DaybookId or DaybookName column makes
            ' these assignments throw, which the Catch reports.
            Dim totalRow As DataRow = dt.NewRow()
            totalRow("DaybookId") = 0
            totalRow("DaybookName") = "ALL DAYBOOKS"
            dt.Rows.InsertAt(totalRow, 0)

            DaybooksList = dt
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading daybooks: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Public Sub LoadTransactions()
        Try
            ' Dates go to the query as yyyy-MM-dd strings, together with the selected daybook id,
            ' where 0 is the id listed as ALL DAYBOOKS.
            Dim rptObj = New With {
                .FromDate = FromDate.ToString("yyyy-MM-dd"),
                .ToDate = ToDate.ToString("yyyy-MM-dd"),
                .DaybookId = SelectedDaybookId
            }

            Dim ds = DBHelper.ExecuteAccReportsDataSet("DAYBOOK_REPORT", rptObj)

            Dim openingBal As Decimal = 0
            Dim dt As DataTable = Nothing

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                ' The result set is read by position: the first cell of the first table is the
                ' opening balance, treated as 0 when absent or DBNull, and the second table holds
                ' the transaction lines.
                If ds.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(ds.Tables(0).Rows(0)(0)) Then
                    openingBal = Convert.ToDecimal(ds.Tables(0).Rows(0)(0))
                End If
                If ds.Tables.Count > 1 Then
                    dt = ds.Tables(1)
                End If
            End If

            OpeningBalance = Math.Round(openingBal, 2)

            ' A missing second table becomes an empty DataTable, so the loop is skipped and
            ' ApplyFilter takes its no-rows path, showing only the opening balance.
            If dt Is Nothing Then dt = New DataTable()

            ' Sno numbers lines within each voucher and restarts at 1 whenever VoucherId differs
            ' from the previous row, so it relies on rows of one voucher arriving together.
            ' Example: VoucherIds 7, 7, 9, 7 give Sno 1, 2, 1, 1.
            Dim currentVoucher As Long = -1
            Dim snoCounter As Integer = 0
            Dim hasNarrationCol = dt.Columns.Contains("Narration")
            For Each row As DataRow In dt.Rows
                Dim vId As Long = Convert.ToInt64(row("VoucherId"))

                If vId <> currentVoucher Then
                    currentVoucher = vId
                    snoCounter = 1
                Else
                    snoCounter += 1
                End If
                row("Sno") = snoCounter
                ' Narration is upper-cased in the stored table itself, so the grid and the search
                ' both see the upper-case text.
                If hasNarrationCol AndAlso Not IsDBNull(row("Narration")) Then
                    row("Narration") = Convert.ToString(row("Narration")).ToUpperInvariant()
                End If
            Next

            _rawDataTable = dt
            ApplyFilter()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading daybook transactions: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub ApplyFilter()
        ' With no rows, the totals are zero and the closing balance equals the opening balance,
        ' placed on the same side the main path below would use; both grand totals equal its
        ' absolute value.
        If _rawDataTable Is Nothing OrElse _rawDataTable.Rows.Count = 0 Then
            TransactionsList = Nothing

            TotalDebit = 0
            TotalCredit = 0
            TotalRowsCount = 0
            IsBalanced = True
            Dim openingDifference = Math.Round(OpeningBalance, 2)

            If openingDifference > 0 Then
                ' Positive opening balance is shown on the credit side.
                ClosingBalanceDebit = 0
                ClosingBalanceCredit = openingDifference

                ClosingBalanceDebitText = ""
                ClosingBalanceCreditText = $"₹ {ClosingBalanceCredit:N2}"

                GrandTotalDebit = openingDifference
                GrandTotalCredit = openingDifference
            ElseIf openingDifference < 0 Then
                ' Negative opening balance is shown on the debit side.
                ClosingBalanceDebit = Math.Abs(openingDifference)
                ClosingBalanceCredit = 0

                ClosingBalanceDebitText = $"₹ {ClosingBalanceDebit:N2}"
                ClosingBalanceCreditText = ""

                GrandTotalDebit = Math.Abs(openingDifference)
                GrandTotalCredit = Math.Abs(openingDifference)
            Else
                ClosingBalanceDebit = 0
                ClosingBalanceCredit = 0
                ClosingBalanceDebitText = ""
                ClosingBalanceCreditText = "₹ 0.00"
                GrandTotalDebit = 0
                GrandTotalCredit = 0
            End If

            Exit Sub
        End If

        Dim view As DataView = New DataView(_rawDataTable)

        ' Single quotes are doubled because the text is placed inside a quoted RowFilter literal;
        ' a null search counts as empty.
        Dim filter As String = If(Me.SearchText IsNot Nothing, Me.SearchText.Trim().Replace("'", "''"), "")

        If Not String.IsNullOrWhiteSpace(filter) Then
            ' Wraps [, ], * and % in brackets so LIKE matches them literally instead of as
            ' wildcards. Example: 50%[a] becomes 50[%][[]a[]].
            Dim pattern As String = Regex.Replace(filter, "[\[\]*%]", "[$0]")
            ' Matches the text anywhere in any of these six columns, each of which must exist in
            ' the result table for the filter to evaluate.
            view.RowFilter = $"ID LIKE '%{pattern}%' OR AccHead LIKE '%{pattern}%' OR Refno LIKE '%{pattern}%' OR Narration LIKE '%{pattern}%' OR VoucherNo LIKE '%{pattern}%' OR TRdate LIKE '%{pattern}%'"
        End If

        TransactionsList = view

        ' Calculate Filtered Totals
        Dim sumAllDebit As Decimal = 0
        Dim sumAllCredit As Decimal = 0
        ' Count and sums come from the filtered view, so a search changes TotalRowsCount,
        ' TotalDebit and TotalCredit; DBNull amounts are skipped.
        TotalRowsCount = view.Count

        For Each rowView As DataRowView In view
            If Not IsDBNull(rowView("Debit")) Then
                sumAllDebit += Convert.ToDecimal(rowView("Debit"))
            End If

            If Not IsDBNull(rowView("Credit")) Then
                sumAllCredit += Convert.ToDecimal(rowView("Credit"))
            End If
        Next

        TotalDebit = Math.Round(sumAllDebit, 2)
        TotalCredit = Math.Round(sumAllCredit, 2)

        ' Balanced when total debits and total credits differ by less than 0.01
        IsBalanced = Math.Abs(TotalDebit - TotalCredit) < 0.01D

        ' Calculate running closing balance manually
        Dim totalGrandDebit As Decimal = (If(OpeningBalance >= 0, OpeningBalance, 0D)) + TotalDebit
        ' A zero or positive opening balance joins the debit column and a negative one joins the
        ' credit column before the two columns are compared.
        Dim totalGrandCredit As Decimal = (If(OpeningBalance < 0, Math.Abs(OpeningBalance), 0D)) + TotalCredit

        ' Example: opening 100, debit 500, credit 450 gives 600 against 450, a difference of 150
        ' shown as ClosingBalanceCredit, with both grand totals 600. Opening -200, debit 100,
        ' credit 50 gives 100 against 250, so 150 goes to ClosingBalanceDebit and both grand
        ' totals are 250.
        Dim closingDifference = Math.Round(totalGrandDebit - totalGrandCredit, 2)
        If closingDifference > 0 Then
            ' Debit side is larger: the closing balance is shown on the credit side.
            ClosingBalanceDebit = 0
            ClosingBalanceCredit = closingDifference

            ClosingBalanceDebitText = ""
            ClosingBalanceCreditText = $"₹ {ClosingBalanceCredit:N2}"

            ' Both grand totals take the larger side, so the two columns agree once the closing
            ' amount is added to the smaller one.
            GrandTotalDebit = totalGrandDebit
            GrandTotalCredit = totalGrandDebit
        ElseIf closingDifference < 0 Then
            ' Credit side is larger: the closing balance is shown on the debit side.
            ClosingBalanceDebit = Math.Abs(closingDifference)
            ClosingBalanceCredit = 0

            ClosingBalanceDebitText = $"₹ {ClosingBalanceDebit:N2}"
            ClosingBalanceCreditText = ""

            GrandTotalDebit = totalGrandCredit
            GrandTotalCredit = totalGrandCredit
        Else
            ClosingBalanceDebit = 0
            ClosingBalanceCredit = 0
            ClosingBalanceDebitText = ""
            ClosingBalanceCreditText = "₹ 0.00"
            GrandTotalDebit = totalGrandDebit
            GrandTotalCredit = totalGrandCredit
        End If
    End Sub

    ' ═══════════════════════════════════════════════════════════════════════════
    '  OVERRIDES
    ' ═══════════════════════════════════════════════════════════════════════════

    Protected Overrides Sub OnFromDateChanged()
        ' Each date change, like each quick range applied through the base class, runs a fresh
        ' query for the new range.
        LoadTransactions()
    End Sub

    Protected Overrides Sub OnToDateChanged()
        LoadTransactions()
    End Sub

    Protected Overrides Sub OnQuickDateApplied()
        LoadTransactions()
    End Sub

End Class

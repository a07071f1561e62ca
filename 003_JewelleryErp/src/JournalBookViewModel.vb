''' <summary>
''' Builds the journal book report: it fetches an opening balance and voucher rows for the chosen
''' date range through the JOURNAL_BOOK dataset call, then lets the user narrow the rows by text
''' without another database trip. LoadJournalEntries refills _vouchersTable and hands off to
''' ApplyFilter, which rebuilds the bound view and recomputes every total from the rows still
''' visible. The date hooks, SearchCommand, the constructor and a saved manual voucher dialog all go
''' through LoadJournalEntries, while a SearchText change calls ApplyFilter alone. OpeningBalance
''' must be set before ApplyFilter runs, because the closing and grand totals are derived from it.
''' </summary>
Public Class JournalBookViewModel
    Inherits ReportViewModelBase


    ''' <summary>
    ''' Each of these three date hooks reloads from the database rather than re-filtering, because
    ''' the stored procedure is what receives the range.
    ''' </summary>
    Protected Overrides Sub OnFromDateChanged()
        LoadJournalEntries()
    End Sub

    Protected Overrides Sub OnToDateChanged()
        LoadJournalEntries()
    End Sub

    Protected Overrides Sub OnQuickDateApplied()
        LoadJournalEntries()
    End Sub


    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' ApplyFilter runs only when SetProperty returns True, so typing re-filters the loaded
            ' table in memory and does not query the database.
            If SetProperty(_searchText, value, "SearchText") Then
                ApplyFilter()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Unfiltered voucher rows from the last load; ApplyFilter reads it, and it keeps its earlier
    ''' rows if the database call throws.
    ''' </summary>
    Dim _vouchersTable As DataTable
    Private _vouchersView As DataView
    Public Property VouchersView As DataView
        Get
            Return _vouchersView
        End Get
        Set(value As DataView)
            SetProperty(_vouchersView, value, "VouchersView")
        End Set
    End Property
    ''' <summary>
    ''' Net opening balance: zero or positive is added to the debit side and negative to the credit
    ''' side in ApplyFilter.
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


    Private _totalDr As Decimal = 0
    Public Property TotalDr As Decimal
        Get
            Return _totalDr
        End Get
        Set(value As Decimal)
            SetProperty(_totalDr, value, "TotalDr")
        End Set
    End Property


    Private _totalCr As Decimal = 0
    Public Property TotalCr As Decimal
        Get
            Return _totalCr
        End Get
        Set(value As Decimal)
            SetProperty(_totalCr, value, "TotalCr")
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


    ''' <summary>
    ''' Starts as ₹ 0.00, the same text ApplyFilter shows when the closing balance is zero or there
    ''' are no rows.
    ''' </summary>
    Private _closingBalanceCreditText As String = "₹ 0.00"
    Public Property ClosingBalanceCreditText As String
        Get
            Return _closingBalanceCreditText
        End Get
        Set(value As String)
            SetProperty(_closingBalanceCreditText, value, "ClosingBalanceCreditText")
        End Set
    End Property


    ''' <summary>
    ''' In the non-zero closing cases both grand totals are equal, because the closing balance is
    ''' placed on the smaller side to balance the columns.
    ''' </summary>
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
        Set(ByVal value As Integer)
            SetProperty(_totalRowsCount, value, "TotalRowsCount")
        End Set
    End Property
    ''' <summary>
    ''' True when the filtered debit and credit totals differ by less than 0.01; an empty table also
    ''' counts as balanced.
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
    Public Property SearchCommand As RelayCommand
    Public Property OpenNewJVCommand As RelayCommand
    ''' <summary>
    ''' Loads once at construction with whatever FromDate and ToDate hold then; SearchCommand
    ''' reloads from the database rather than filtering.
    ''' </summary>
    Public Sub New()
        SearchCommand = New RelayCommand(AddressOf LoadJournalEntries, Nothing)
        OpenNewJVCommand = New RelayCommand(AddressOf ExecuteOpenNewJV, Nothing)
        LoadJournalEntries()
    End Sub

    ''' <summary>
    ''' Opens the manual voucher window modally over the main window; GetValueOrDefault treats a
    ''' Nothing result like False, so only a True result triggers a reload.
    ''' </summary>
    Private Sub ExecuteOpenNewJV()
        Try
            Dim newJvWindow As New ManualVoucherEntryWindow()
            newJvWindow.Owner = Application.Current.MainWindow

            ' ✅ wait for result from ManualVoucherEntryWindow
            Dim result = newJvWindow.ShowDialog()

            ' ✅ If dialog returned true & saved, reload journal entries
            If result.GetValueOrDefault() Then
                LoadJournalEntries()
            End If

        Catch ex As Exception
            CustomMessageBox.ShowBox("Error opening Journal Voucher window: " & ex.Message, MsgBoxStyle.Critical, "Error", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Both dates are sent as yyyy-MM-dd strings. An exception shows a Database Error message
    ''' instead of updating the view.
    ''' </summary>
    Public Sub LoadJournalEntries()
        Try
            Dim params As New Dictionary(Of String, Object) From {
        {"FromDate", FromDate.ToString("yyyy-MM-dd")},
        {"ToDate", ToDate.ToString("yyyy-MM-dd")}
        }


            ' 1. Execute Stored Procedure using DBHelper
            Dim ds = GarsaVia.DBHelper.ExecuteAccBookDataSet("JOURNAL_BOOK", params)

            ' 2. Extract Table from DataSet (Index 1 for Multi-table result)
            ' In Journal Book, the first table is Opening Balance, second is Voucher Entries
            OpeningBalance = 0
            ' With two or more tables, cell (0,0) of the first is the opening balance and the
            ' second holds vouchers; with one table it is taken as the vouchers and the opening
            ' balance stays 0; with none, an empty table makes ApplyFilter reset everything.
            If ds IsNot Nothing AndAlso ds.Tables.Count >= 2 Then
                If ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(0).Columns.Count > 0 AndAlso Not IsDBNull(ds.Tables(0).Rows(0)(0)) Then
                    OpeningBalance = Convert.ToDecimal(ds.Tables(0).Rows(0)(0))
                End If
                _vouchersTable = ds.Tables(1)
            ElseIf ds IsNot Nothing AndAlso ds.Tables.Count = 1 Then
                _vouchersTable = ds.Tables(0)
            Else
                _vouchersTable = New DataTable() ' Prevent null reference
            End If
            ApplyFilter()
        Catch ex As Exception
            CustomMessageBox.ShowBox("Error loading journal entries: " & ex.Message, MsgBoxStyle.Critical, "Database Error", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the view from _vouchersTable and recomputes each displayed figure; with no table or
    ''' zero rows it resets them to the values the fields start with.
    ''' </summary>
    Private Sub ApplyFilter()

        If IsNullOrEmpty(_vouchersTable) Then
            VouchersView = Nothing
            TotalDr = 0
            TotalCr = 0
            TotalRowsCount = 0
            IsBalanced = True
            ClosingBalanceDebit = 0
            ClosingBalanceCredit = 0

            ClosingBalanceDebitText = ""
            ClosingBalanceCreditText = "₹ 0.00"
            GrandTotalDebit = 0
            GrandTotalCredit = 0
            Return
        End If

        Dim dv As New DataView(_vouchersTable)

        ' The text is trimmed, single quotes are doubled so they stay inside the RowFilter
        ' string literal, and LIKE wildcard and bracket characters are matched literally.
        Dim searchStr As String = If(SearchText IsNot Nothing, System.Text.RegularExpressions.Regex.Replace(SearchText.Trim().Replace("'", "''"), "[\[\]*%]", "[$0]"), "")

        ' Example: 10% off becomes 10[%] off, so the LIKE pattern matches a literal percent sign;
        ' blank or whitespace text leaves RowFilter unset and shows all rows.
        If Not String.IsNullOrWhiteSpace(searchStr) Then
            ' The six columns named here must exist in the voucher table, since RowFilter resolves
            ' them by name.
            dv.RowFilter = $"ID LIKE '%{searchStr}%' OR AccHead LIKE '%{searchStr}%' OR Refno LIKE '%{searchStr}%' OR Narration LIKE '%{searchStr}%' OR VoucherNo LIKE '%{searchStr}%' OR TRdate LIKE '%{searchStr}%'"
        End If
        VouchersView = dv
        TotalRowsCount = dv.Count
        Dim currentTotalDr As Decimal = 0D
        Dim currentTotalCr As Decimal = 0D
        ' Totals come from the filtered rows, so a search changes TotalDr, TotalCr and the closing
        ' figures; DBNull amounts count as zero.
        For Each row As DataRowView In dv
            If Not IsDBNull(row("Debit")) Then currentTotalDr += Convert.ToDecimal(row("Debit"))
            If Not IsDBNull(row("Credit")) Then currentTotalCr += Convert.ToDecimal(row("Credit"))
        Next

        TotalDr = Math.Round(currentTotalDr, 2)
        TotalCr = Math.Round(currentTotalCr, 2)

        ' Compares the rounded totals, so 100.004 and 100.00 both become 100.00 and count as
        ' balanced.
        IsBalanced = Math.Abs(TotalDr - TotalCr) < 0.01D

        ' Example: OpeningBalance 100, TotalDr 500 and TotalCr 300 give effectiveDr 600 and
        ' effectiveCr 300; an opening of -200 would instead add 200 to effectiveCr.
        Dim effectiveDr As Decimal = If(OpeningBalance >= 0, OpeningBalance, 0) + TotalDr
        Dim effectiveCr As Decimal = If(OpeningBalance < 0, Math.Abs(OpeningBalance), 0) + TotalCr

        Dim closingNetBalance As Decimal = Math.Round(effectiveDr - effectiveCr, 2)
        ' A positive net is shown on the credit side as the balancing figure, so both grand totals
        ' equal effectiveDr; in the example, net 300 gives ClosingBalanceCredit 300 and grand
        ' totals of 600 each.
        If closingNetBalance > 0 Then
            ClosingBalanceDebit = 0
            ClosingBalanceCredit = closingNetBalance

            ClosingBalanceDebitText = ""
            ClosingBalanceCreditText = $"₹ {ClosingBalanceCredit:N2}"

            GrandTotalDebit = effectiveDr
            GrandTotalCredit = effectiveDr

        ElseIf closingNetBalance < 0 Then
            ' A negative net goes to the debit side and both grand totals take effectiveCr;
            ' effectiveDr 200 and effectiveCr 450 give ClosingBalanceDebit 250 and totals of 450.
            ClosingBalanceDebit = Math.Abs(closingNetBalance)
            ClosingBalanceCredit = 0

            ClosingBalanceDebitText = $"₹ {ClosingBalanceDebit:N2}"
            ClosingBalanceCreditText = ""

            GrandTotalDebit = effectiveCr
            GrandTotalCredit = effectiveCr
        Else

            ' A zero net after rounding means the sides already match, so each grand total keeps
            ' its own side's value.
            ClosingBalanceDebit = 0
            ClosingBalanceCredit = 0
            ClosingBalanceDebitText = ""
            ClosingBalanceCreditText = "₹ 0.00"
            GrandTotalDebit = effectiveDr
            GrandTotalCredit = effectiveCr
        End If
    End Sub


    ''' <summary>
    ''' Treats a missing table and a table with no rows alike, so both take ApplyFilter's reset
    ''' path.
    ''' </summary>
    Private Function IsNullOrEmpty(dt As DataTable) As Boolean
        Return dt Is Nothing OrElse dt.Rows.Count = 0
    End Function
End Class

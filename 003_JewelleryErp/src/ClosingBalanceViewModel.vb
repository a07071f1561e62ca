' Loads per-account balances as of a chosen date from one database call into a master list, then
' builds a search-filtered list with totals over the visible rows. Changing AsOnDate reloads from
' the database, while changing SearchText only refilters rows already loaded. Loading runs in the
' constructor and through SearchCommand. Both the success path and the error path end in
' ApplyFilter, so FilteredAccounts and the four totals follow each load.
Imports System.Collections.ObjectModel

Partial Public Class ClosingBalanceViewModel
    Inherits ViewModelBase

    ' ================= PROPERTIES =================

    Private _accountsList As New ObservableCollection(Of ClosingBalanceRowModel)
    ''' <summary>
    ''' Assigning a new collection here does not refilter; LoadBalances instead clears and refills
    ''' the existing instance.
    ''' </summary>
    Public Property AccountsList As ObservableCollection(Of ClosingBalanceRowModel)
        Get
            Return _accountsList
        End Get
        Set(value As ObservableCollection(Of ClosingBalanceRowModel))
            SetProperty(_accountsList, value, NameOf(AccountsList))
        End Set
    End Property

    Private _filteredAccounts As New ObservableCollection(Of ClosingBalanceRowModel)
    Public Property FilteredAccounts As ObservableCollection(Of ClosingBalanceRowModel)
        Get
            Return _filteredAccounts
        End Get
        Set(value As ObservableCollection(Of ClosingBalanceRowModel))
            SetProperty(_filteredAccounts, value, NameOf(FilteredAccounts))
        End Set
    End Property

    Private _asOnDate As Date = Date.Today
    Public Property AsOnDate As Date
        Get
            Return _asOnDate
        End Get
        Set(value As Date)
            ' The reload runs only when SetProperty returns True, so it depends on that method
            ' reporting a real change.
            If SetProperty(_asOnDate, value, NameOf(AsOnDate)) Then LoadBalances()
        End Set
    End Property

    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' Only the in-memory rows are refiltered here; no database call is made.
            If SetProperty(_searchText, value, NameOf(SearchText)) Then ApplyFilter()
        End Set
    End Property

    Private _statusMessage As String = ""
    Public Property StatusMessage As String
        Get
            Return _statusMessage
        End Get
        Set(value As String)
            SetProperty(_statusMessage, value, NameOf(StatusMessage))
        End Set
    End Property

    Private _totalOpening As Decimal = 0
    Public Property TotalOpening As Decimal
        Get
            Return _totalOpening
        End Get
        Set(value As Decimal)
            SetProperty(_totalOpening, value, NameOf(TotalOpening))
        End Set
    End Property

    Private _totalDebit As Decimal = 0
    Public Property TotalDebit As Decimal
        Get
            Return _totalDebit
        End Get
        Set(value As Decimal)
            SetProperty(_totalDebit, value, NameOf(TotalDebit))
        End Set
    End Property

    Private _totalCredit As Decimal = 0
    Public Property TotalCredit As Decimal
        Get
            Return _totalCredit
        End Get
        Set(value As Decimal)
            SetProperty(_totalCredit, value, NameOf(TotalCredit))
        End Set
    End Property

    Private _totalClosing As Decimal = 0
    Public Property TotalClosing As Decimal
        Get
            Return _totalClosing
        End Get
        Set(value As Decimal)
            SetProperty(_totalClosing, value, NameOf(TotalClosing))
        End Set
    End Property

    ' ================= COMMANDS =================

    Public Property SearchCommand As RelayCommand

    ' ================= CONSTRUCTOR =================

    Public Sub New()
        ' The command runs the same reload as a date change, using the current AsOnDate.
        SearchCommand = New RelayCommand(AddressOf LoadBalances, Nothing)
        ' The query runs during construction, with today's date as the default.
        LoadBalances()
    End Sub

    ' ================= METHODS =================

    Public Sub LoadBalances()
        Try
            StatusMessage = ""
            AccountsList.Clear()

            ' The date is passed as a formatted string, not as a Date value.
            Dim params As New Dictionary(Of String, Object) From {
                {"AsOnDate", AsOnDate.ToString("yyyy-MM-dd")}
            }

            ' Each returned row must have all nine columns read below. A missing column, or DBNull
            ' in a decimal column, makes the read throw and sends control to the Catch.
            Dim dt = GarsaVia.DBHelper.ExecuteAccBalanceSheet("CLOSING_BALANCE", params)

            ' A Nothing result leaves the list empty, and the filter then shows no rows and zero
            ' totals.
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    AccountsList.Add(New ClosingBalanceRowModel With {
                        .AcCode = row("AcCode").ToString(),
                        .AcName = row("AcName").ToString(),
                        .GroupName = row("GroupName").ToString(),
                        .OpeningBalance = Convert.ToDecimal(row("OpeningBalance")),
                        .TotalDebit = Convert.ToDecimal(row("TotalDebit")),
                        .TotalCredit = Convert.ToDecimal(row("TotalCredit")),
                        .ClosingBalance = Convert.ToDecimal(row("ClosingBalance")),
                        .ClosingGold = Convert.ToDecimal(row("ClosingGold")),
                        .ClosingSilver = Convert.ToDecimal(row("ClosingSilver"))
                    })
                Next
            End If

            ' If anything above throws, this is skipped, and the Catch clears the visible rows and
            ' totals instead.
            ApplyFilter()

        Catch ex As Exception
            ' This also drops any rows added before the failing one, so a partial load is never
            ' shown.
            AccountsList.Clear()
            ApplyFilter()
            StatusMessage = "Error loading closing balances: " & ex.Message
        End Try
    End Sub

    Private Sub ApplyFilter()
        FilteredAccounts.Clear()

        ' The search text is trimmed and lowercased once, so matching ignores case: "gold" matches
        ' an AcName of "Gold Ledger".
        Dim filter = SearchText.Trim().ToLower()

        Dim opening As Decimal = 0
        Dim debit As Decimal = 0
        Dim credit As Decimal = 0
        Dim balance As Decimal = 0

        For Each item In AccountsList
            ' A blank search text matches every row. Otherwise a substring match on code, name or
            ' group is enough.
            If String.IsNullOrWhiteSpace(filter) OrElse
               item.AcCode.ToLower().Contains(filter) OrElse
               item.AcName.ToLower().Contains(filter) OrElse
               item.GroupName.ToLower().Contains(filter) Then

                ' Each filtered entry is the same row object that is held in AccountsList.
                FilteredAccounts.Add(item)

                opening += item.OpeningBalance
                debit += item.TotalDebit
                credit += item.TotalCredit
                balance += item.ClosingBalance
            End If
        Next

        ' Totals cover only the matching rows, and ClosingGold and ClosingSilver are not summed.
        ' Two matching rows with closing balances of 100 and -40 give a TotalClosing of 60.
        TotalOpening = opening
        TotalDebit = debit
        TotalCredit = credit
        TotalClosing = balance
    End Sub

End Class

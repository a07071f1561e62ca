' Loads account opening balances from the database, lets the user filter and edit them in a grid,
' and saves them back. OpeningBalanceRowModel is one editable account row whose NetBalance label
' follows its debit and credit. OpeningBalanceViewModel keeps the full list in AccountsList and
' the rows matching SearchText in FilteredAccounts. ApplyFilter rebuilds FilteredAccounts and its
' four totals, and OnRowPropertyChanged keeps those totals current as rows are edited.
' LoadAccounts runs on construction and on RefreshCommand; SaveOpeningBalances runs on
' SaveCommand.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Linq
Imports GarsaVia

Partial Public Class OpeningBalanceRowModel
    Inherits ViewModelBase

    Private _acCode As String
    Public Property AcCode As String
        Get
            Return _acCode
        End Get
        Set(value As String)
            SetProperty(_acCode, value, "AcCode")
        End Set
    End Property

    Private _acName As String
    Public Property AcName As String
        Get
            Return _acName
        End Get
        Set(value As String)
            SetProperty(_acName, value, "AcName")
        End Set
    End Property

    Private _groupName As String
    Public Property GroupName As String
        Get
            Return _groupName
        End Get
        Set(value As String)
            SetProperty(_groupName, value, "GroupName")
        End Set
    End Property

    Private _openingDr As Decimal
    Public Property OpeningDr As Decimal
        Get
            Return _openingDr
        End Get
        Set(value As Decimal)
            If SetProperty(_openingDr, value, "OpeningDr") Then
                ' NetBalance has no backing field, so a change to either side must be announced
                ' here for the grid to refresh it.
                OnPropertyChanged("NetBalance")
            End If
        End Set
    End Property

    Private _openingCr As Decimal
    Public Property OpeningCr As Decimal
        Get
            Return _openingCr
        End Get
        Set(value As Decimal)
            If SetProperty(_openingCr, value, "OpeningCr") Then
                OnPropertyChanged("NetBalance")
            End If
        End Set
    End Property

    Private _opGold As Decimal
    Public Property OpGold As Decimal
        Get
            Return _opGold
        End Get
        Set(value As Decimal)
            SetProperty(_opGold, value, "OpGold")
        End Set
    End Property

    Private _opSilver As Decimal
    Public Property OpSilver As Decimal
        Get
            Return _opSilver
        End Get
        Set(value As Decimal)
            SetProperty(_opSilver, value, "OpSilver")
        End Set
    End Property

    Public ReadOnly Property NetBalance As String
        Get
            ' Calculate net balance for display: Positive is Dr, Negative is Cr
            Dim net As Decimal = OpeningDr - OpeningCr
            ' Example: Dr 1500 and Cr 2000 give -500, shown as "500.00 Cr". Equal sides show
            ' "0.00" with no Dr or Cr suffix.
            If net > 0 Then
                Return $"{net:N2} Dr"
            ElseIf net < 0 Then
                Return $"{Math.Abs(net):N2} Cr"
            Else
                Return "0.00"
            End If
        End Get
    End Property
End Class

Partial Public Class OpeningBalanceViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Master list of every loaded account; this is the list that gets saved, whatever the filter
    ''' shows.
    ''' </summary>
    Private _accountsList As New ObservableCollection(Of OpeningBalanceRowModel)()
    Public Property AccountsList As ObservableCollection(Of OpeningBalanceRowModel)
        Get
            Return _accountsList
        End Get
        Set(value As ObservableCollection(Of OpeningBalanceRowModel))
            SetProperty(_accountsList, value, "AccountsList")
        End Set
    End Property

    ''' <summary>
    ''' Subset of AccountsList that matches SearchText. It holds the same row objects, so edits made
    ''' through it change the master rows too.
    ''' </summary>
    Private _filteredAccounts As New ObservableCollection(Of OpeningBalanceRowModel)()
    Public Property FilteredAccounts As ObservableCollection(Of OpeningBalanceRowModel)
        Get
            Return _filteredAccounts
        End Get
        Set(value As ObservableCollection(Of OpeningBalanceRowModel))
            SetProperty(_filteredAccounts, value, "FilteredAccounts")
        End Set
    End Property

    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            If SetProperty(_searchText, value, "SearchText") Then
                ApplyFilter()
            End If
        End Set
    End Property

    Private _statusMessage As String = ""
    Public Property StatusMessage As String
        Get
            Return _statusMessage
        End Get
        Set(value As String)
            SetProperty(_statusMessage, value, "StatusMessage")
        End Set
    End Property

    ' Totals for summary alignment
    Private _totalDr As Decimal = 0
    ''' <summary>
    ''' The four totals cover only the rows in FilteredAccounts, not the whole list.
    ''' </summary>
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

    Private _totalGold As Decimal = 0
    Public Property TotalGold As Decimal
        Get
            Return _totalGold
        End Get
        Set(value As Decimal)
            SetProperty(_totalGold, value, "TotalGold")
        End Set
    End Property

    Private _totalSilver As Decimal = 0
    Public Property TotalSilver As Decimal
        Get
            Return _totalSilver
        End Get
        Set(value As Decimal)
            SetProperty(_totalSilver, value, "TotalSilver")
        End Set
    End Property

    ' Commands
    Public Property RefreshCommand As RelayCommand
    Public Property SaveCommand As RelayCommand

    ''' <summary>
    ''' Commands are created before the first load, and the load runs here, so the grid has data as
    ''' soon as the view-model exists.
    ''' </summary>
    Public Sub New()
        ' Initialize Commands
        RefreshCommand = New RelayCommand(AddressOf LoadAccounts)
        SaveCommand = New RelayCommand(AddressOf SaveOpeningBalances)

        ' Load initial data
        LoadAccounts()
    End Sub

    Public Sub LoadAccounts()
        Try
            ' Rows are rebuilt from scratch on each load, so Refresh discards edits that have not
            ' been saved.
            AccountsList.Clear()

            ' The OPENING_BALANCE result must carry columns AcCode, AcName, GroupName, OpeningDr,
            ' OpeningCr, OpGold and OpSilver. A missing column, or an amount Convert.ToDecimal
            ' cannot convert such as DBNull, throws and lands in the Catch.
            Dim dt = DBHelper.ExecuteAccBalanceSheet("OPENING_BALANCE", Nothing)

            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    AccountsList.Add(New OpeningBalanceRowModel With {
                        .AcCode = row("AcCode").ToString(),
                        .AcName = row("AcName").ToString(),
                        .GroupName = row("GroupName").ToString(),
                        .OpeningDr = Convert.ToDecimal(row("OpeningDr")),
                        .OpeningCr = Convert.ToDecimal(row("OpeningCr")),
                        .OpGold = Convert.ToDecimal(row("OpGold")),
                        .OpSilver = Convert.ToDecimal(row("OpSilver"))
                    })
                    ' The handler is attached after the initializer has set the amounts, so
                    ' loading does not recompute totals for each row. ApplyFilter computes them
                    ' once afterwards.
                    AddHandler AccountsList(AccountsList.Count - 1).PropertyChanged, AddressOf OnRowPropertyChanged
                Next
            End If

            ApplyFilter()
        Catch ex As Exception
            ' Any failure skips ApplyFilter, so the visible rows and totals stay as they were and
            ' only the status text reports the error.
            StatusMessage = "Error loading opening balances: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the totals of the visible rows current when an amount is edited in the grid.
    ''' </summary>
    Private Sub OnRowPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only amount edits count here. Changes to code, name or group neither alter the totals
        ' nor re-run the filter, so an edited row stays visible even if it no longer matches.
        Select Case e.PropertyName
            Case "OpeningDr", "OpeningCr", "OpGold", "OpSilver"
                ' Totals are summed again over the filtered rows. An edit to a row hidden by the
                ' filter still triggers this but leaves the totals unchanged.
                TotalDr = FilteredAccounts.Sum(Function(r) r.OpeningDr)
                TotalCr = FilteredAccounts.Sum(Function(r) r.OpeningCr)
                TotalGold = FilteredAccounts.Sum(Function(r) r.OpGold)
                TotalSilver = FilteredAccounts.Sum(Function(r) r.OpSilver)
        End Select
    End Sub

    Private Sub ApplyFilter()
        FilteredAccounts.Clear()
        ' Lower-casing both sides makes the match case-insensitive. An empty or all-blank search
        ' keeps every row.
        Dim search As String = SearchText.Trim().ToLower()

        ' Filter logic to satisfy searching across AcCode, AcName or GroupName
        Dim dr As Decimal = 0
        Dim cr As Decimal = 0
        Dim g As Decimal = 0
        Dim s As Decimal = 0

        For Each item In AccountsList
            ' A row matches when the search text appears anywhere in its code, name or group; for
            ' example, "cash" matches a name of "Petty Cash".
            If String.IsNullOrWhiteSpace(search) OrElse
               item.AcCode.ToLower().Contains(search) OrElse
               item.AcName.ToLower().Contains(search) OrElse
               item.GroupName.ToLower().Contains(search) Then

                FilteredAccounts.Add(item)
                ' Totals are gathered in locals and assigned once after the loop, so each total
                ' property changes only once per filter pass.
                dr += item.OpeningDr
                cr += item.OpeningCr
                g += item.OpGold
                s += item.OpSilver
            End If
        Next

        TotalDr = dr
        TotalCr = cr
        TotalGold = g
        TotalSilver = s
    End Sub

    Public Sub SaveOpeningBalances()
        Try
            Dim saveList As New List(Of Dictionary(Of String, Object))
            ' Every row in AccountsList is sent, not just the filtered ones. Name and group are
            ' left out, so only the code and the four amounts are passed.
            For Each row In AccountsList
                saveList.Add(New Dictionary(Of String, Object) From {
                    {"AcCode", row.AcCode},
                    {"OpeningDr", row.OpeningDr},
                    {"OpeningCr", row.OpeningCr},
                    {"OpGold", row.OpGold},
                    {"OpSilver", row.OpSilver}
                })
            Next

            Dim parameters As New Dictionary(Of String, Object) From {
                {"Records", saveList}
            }

            ' The return value is not used. Success is assumed whenever this call does not throw,
            ' and only then are the status and confirmation box shown.
            DBHelper.ExecuteAccBalanceSheet("SAVE_OPENING", parameters)

            StatusMessage = "Opening balances updated successfully!"
            CustomMessageBox.ShowBox("Opening balances saved successfully!", MsgBoxStyle.Information, "Success", Nothing)
        Catch ex As Exception
            StatusMessage = "Error saving opening balances: " & ex.Message
            CustomMessageBox.ShowBox("Error saving opening balances: " & ex.Message, MsgBoxStyle.Critical, "Database Error", Nothing)
        End Try
    End Sub
End Class

' Builds a supplier pick list, either from the cached suppliers table or from a GET_SUPPLIERS
' query. It then runs the BALANCE_SHEET report with the report type, date range, supplier code or
' name search, and overdue filter. The rows are exposed as a DataView, with count and amount
' totals split by each row's IsOverdue flag. Changing the report type reloads both the parties and
' the data, and changing the overdue filter or a date hook reloads only the data. The party
' setters only update state, so a party choice or search text takes effect on the next LoadData,
' for example through SearchCommand.
Imports System.Data

Public Class BalanceSheetReportViewModel
    Inherits ReportViewModelBase

    ' ============================================================
    ' BALANCE SHEET REPORT  (Supplier Credit Overdue / On-time)
    ' Shows pending credit amounts for suppliers
    ' Classification: Overdue vs On-time (IsOverdue column of the result)
    ' ============================================================

    ' ── Report Type ──────────────────────────────────────────
    Private _reportType As String = "SALES"

    Public Property ReportType As String
        Get
            Return _reportType
        End Get
        Set(value As String)
            ' Switching type reruns LoadParties, which puts the selection back on the
            ' all-suppliers entry before the data reloads. PartyLabel and ReportSubtitle are
            ' constants but are still re-raised.
            If SetProperty(_reportType, value) Then
                OnPropertyChanged(NameOf(IsPurchaseSelected))
                OnPropertyChanged(NameOf(IsSalesSelected))
                OnPropertyChanged(NameOf(PartyLabel))
                OnPropertyChanged(NameOf(ReportSubtitle))
                LoadParties()
                LoadData()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any value other than PURCHASE or SALES makes both flags false.
    ''' </summary>
    Public ReadOnly Property IsPurchaseSelected As Boolean
        Get
            Return _reportType = "PURCHASE"
        End Get
    End Property

    Public ReadOnly Property IsSalesSelected As Boolean
        Get
            Return _reportType = "SALES"
        End Get
    End Property

    ' ✅ Party label - ALWAYS "Supplier" regardless of Purchase/Sales context
    Public ReadOnly Property PartyLabel As String
        Get
            Return "Supplier"
        End Get
    End Property

    Public ReadOnly Property ReportSubtitle As String
        Get
            Return "Supplier Credit Overdue & Balance Register"
        End Get
    End Property

    ' ── Party ComboBox ───────────────────────────────────────
    Private _partiesList As List(Of SupplierItem)
    Public Property PartiesList As List(Of SupplierItem)
        Get
            Return _partiesList
        End Get
        Set(value As List(Of SupplierItem))
            SetProperty(_partiesList, value)
        End Set
    End Property

    Private _selectedParty As SupplierItem
    Public Property SelectedParty As SupplierItem
        Get
            Return _selectedParty
        End Get
        Set(value As SupplierItem)
            ' Keeps the code field in step with the chosen item; choosing the all-suppliers entry
            ' gives an empty code, which LoadData treats as no party filter.
            If SetProperty(_selectedParty, value) Then
                If value IsNot Nothing Then
                    _selectedPartyCode = value.AcCode
                Else
                    _selectedPartyCode = ""
                End If
                OnPropertyChanged(NameOf(SelectedPartyCode))
            End If
        End Set
    End Property

    Private _partySearchText As String = ""
    Public Property PartySearchText As String
        Get
            Return _partySearchText
        End Get
        Set(value As String)
            ' Blank text clears both the selection and the code through the fields, without
            ' re-entering the SelectedParty setter. Text starting with the all-suppliers
            ' placeholder clears only the code. Any other text leaves the current selection in
            ' place, and in LoadData that selection's code takes priority over the text.
            If SetProperty(_partySearchText, value) Then
                If String.IsNullOrWhiteSpace(value) Then
                    _selectedParty = Nothing
                    _selectedPartyCode = ""
                    OnPropertyChanged(NameOf(SelectedParty))
                    OnPropertyChanged(NameOf(SelectedPartyCode))
                ElseIf value.StartsWith("-- ALL") Then
                    _selectedPartyCode = ""
                    OnPropertyChanged(NameOf(SelectedPartyCode))
                End If
            End If
        End Set
    End Property

    Private _selectedPartyCode As String = ""
    Public Property SelectedPartyCode As String
        Get
            Return _selectedPartyCode
        End Get
        Set(value As String)
            ' Setting the code directly does not change SelectedParty, and LoadData reads this
            ' code only while SelectedParty is Nothing.
            SetProperty(_selectedPartyCode, value)
        End Set
    End Property

    ' ── Overdue Filter ────────────────────────────────────────
    Private _overdueFilter As String = "ALL"
    Public Property OverdueFilter As String
        Get
            Return _overdueFilter
        End Get
        Set(value As String)
            If SetProperty(_overdueFilter, value) Then
                LoadData()
            End If
        End Set
    End Property

    ' ── DataGrid bound DataView ───────────────────────────────
    Private _balanceSheetList As DataView
    Public Property BalanceSheetList As DataView
        Get
            Return _balanceSheetList
        End Get
        Set(value As DataView)
            SetProperty(_balanceSheetList, value)
        End Set
    End Property

    ' ── Footer summary numeric properties ────────────────────
    Private _totalCount As Integer = 0
    Public Property TotalCount As Integer
        Get
            Return _totalCount
        End Get
        Set(value As Integer)
            SetProperty(_totalCount, value)
        End Set
    End Property

    Private _totalAmount As Decimal = 0D
    Public Property TotalAmount As Decimal
        Get
            Return _totalAmount
        End Get
        Set(value As Decimal)
            SetProperty(_totalAmount, value)
        End Set
    End Property

    Private _overdueCount As Integer = 0
    Public Property OverdueCount As Integer
        Get
            Return _overdueCount
        End Get
        Set(value As Integer)
            SetProperty(_overdueCount, value)
        End Set
    End Property

    Private _overdueAmount As Decimal = 0D
    Public Property OverdueAmount As Decimal
        Get
            Return _overdueAmount
        End Get
        Set(value As Decimal)
            SetProperty(_overdueAmount, value)
        End Set
    End Property

    Private _onTimeCount As Integer = 0
    Public Property OnTimeCount As Integer
        Get
            Return _onTimeCount
        End Get
        Set(value As Integer)
            SetProperty(_onTimeCount, value)
        End Set
    End Property

    Private _onTimeAmount As Decimal = 0D
    Public Property OnTimeAmount As Decimal
        Get
            Return _onTimeAmount
        End Get
        Set(value As Decimal)
            SetProperty(_onTimeAmount, value)
        End Set
    End Property

    ' ── Commands ─────────────────────────────────────────────
    Public Property SelectPurchaseCommand As RelayCommand
    Public Property SelectSalesCommand As RelayCommand
    Public Property SearchCommand As RelayCommand
    Public Property ResetCommand As RelayCommand

    Public Sub New()

        SelectPurchaseCommand = New RelayCommand(Sub() ReportType = "PURCHASE")
        SelectSalesCommand = New RelayCommand(Sub() ReportType = "SALES")
        SearchCommand = New RelayCommand(Sub() LoadData())
        ResetCommand = New RelayCommand(Sub() ResetFilters())

        ' Parties must load first, because LoadData reads SelectedParty and PartiesList to resolve
        ' the party filter.
        LoadParties()
        LoadData()
    End Sub

    ' ── Load party list from cached suppliers ────────────────
    Private Sub LoadParties()
        Try
            Dim list As New List(Of SupplierItem)
            ' Placeholder entry with an empty code, so selecting it means no party filter.
            list.Add(New SupplierItem("", Nothing, "-- ALL SUPPLIERS --", "", "", "", "", "", "", "", "", "", "", "", 0D, 0D, ""))

            ' The cached table is preferred, and the database is queried only when the cache is
            ' empty.
            Dim supplierList As DataTable = DataCache.SuppliersTable
            If supplierList Is Nothing Then
                supplierList = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_SUPPLIERS", Nothing)
            End If
            If supplierList IsNot Nothing Then
                ' Filter to show only real suppliers (exclude Cash ledger)
                For Each row As DataRow In supplierList.Rows
                    Dim partyName As String = If(supplierList.Columns.Contains("AcName") AndAlso Not IsDBNull(row("AcName")),
                                             Convert.ToString(row("AcName")), "")

                    ' Skip cash/blank parties
                    If String.IsNullOrWhiteSpace(partyName) OrElse System.Text.RegularExpressions.Regex.IsMatch(partyName, "\bCASH\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                        Continue For
                    End If

                    ' Skip if not a supplier ledger
                    If supplierList.Columns.Contains("LedgerType") AndAlso Not IsDBNull(row("LedgerType")) Then
                        Dim ledgerType = row("LedgerType").ToString().Trim().ToUpper()
                        If ledgerType <> "SUPPLIER" Then
                            Continue For
                        End If
                    End If

                    ' Valid supplier, add to list
                    Dim partyCode As String = If(supplierList.Columns.Contains("AcCode") AndAlso Not IsDBNull(row("AcCode")),
                                                 Convert.ToString(row("AcCode")), "")
                    Dim branchId As Integer? = If(supplierList.Columns.Contains("BranchId") AndAlso Not IsDBNull(row("BranchId")),
                                                  CType(Convert.ToInt32(row("BranchId")), Integer?), Nothing)
                    Dim email As String = If(supplierList.Columns.Contains("Email") AndAlso Not IsDBNull(row("Email")),
                                             Convert.ToString(row("Email")), "")
                    Dim mobile As String = If(supplierList.Columns.Contains("Mobile") AndAlso Not IsDBNull(row("Mobile")),
                                              Convert.ToString(row("Mobile")), "")
                    Dim gstin As String = If(supplierList.Columns.Contains("GSTIN") AndAlso Not IsDBNull(row("GSTIN")),
                                             Convert.ToString(row("GSTIN")), "")

                    list.Add(New SupplierItem(partyCode, branchId, partyName, email, mobile, gstin, "", "", "", "", "", "", "", "", 0D, 0D, ""))
                Next
            End If

            ' Order matters: the first item is the placeholder, so the selection and code both end
            ' up empty. The placeholder search text then hits the all-suppliers branch of the
            ' PartySearchText setter.
            PartiesList = list
            SelectedParty = list.FirstOrDefault()
            SelectedPartyCode = ""
            PartySearchText = "-- ALL SUPPLIERS --"

        Catch ex As Exception
            ' On failure the previous list and selection stay as they were, and the error is shown
            ' rather than rethrown.
            MessageBoxHelper.MsgBox("Error loading party list: " & ex.Message,
                                    MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ' ── Date change hooks ────────────────────────────────────
    Protected Overrides Sub OnFromDateChanged()
        LoadData()
    End Sub

    Protected Overrides Sub OnToDateChanged()
        LoadData()
    End Sub

    Protected Overrides Sub OnQuickDateApplied()
        LoadData()
    End Sub

    ' ── Core data load ────────────────────────────────────────
    Public Sub LoadData()
        Try
            ' The selected item's code wins; SelectedPartyCode is used only when nothing is
            ' selected.
            Dim partyId As String = If(SelectedParty IsNot Nothing, SelectedParty.AcCode, SelectedPartyCode)

            ' ✅ Party Search - Filter by partial text match on AcName (Supplier/Customer name)
            Dim partySearchName As String = If(PartySearchText, "").Trim()
            ' Placeholder text counts as no search.
            If partySearchName.StartsWith("-- ALL") Then
                partySearchName = ""
            End If

            ' If no party code is selected, match the search text against the party list
            If String.IsNullOrEmpty(partyId) AndAlso Not String.IsNullOrEmpty(partySearchName) Then
                Dim matchedParty = PartiesList?.FirstOrDefault(Function(s)
                                                                   Return s.AcCode <> "" AndAlso
                                                                          (s.Name.Equals(partySearchName, StringComparison.OrdinalIgnoreCase) OrElse
                                                                           s.Name.IndexOf(partySearchName, StringComparison.OrdinalIgnoreCase) >= 0)
                                                               End Function)
                If matchedParty IsNot Nothing Then partyId = matchedParty.AcCode
            End If

            ' Use AcName search if no exact party code match
            Dim AcNameSearch As String = If(String.IsNullOrEmpty(partyId), partySearchName, "")

            ' Dates are sent as yyyy-MM-dd text.
            Dim dict As New Dictionary(Of String, Object) From {
                {"OpMode", "BALANCE_SHEET"},
                {"ReportType", ReportType},
                {"FromDate", FromDate.ToString("yyyy-MM-dd")},
                {"ToDate", ToDate.ToString("yyyy-MM-dd")},
                {"PartyId", If(String.IsNullOrEmpty(partyId), "", partyId)},
                {"PartySearch", If(String.IsNullOrEmpty(AcNameSearch), "", AcNameSearch)},
                {"OverdueFilter", If(String.IsNullOrEmpty(OverdueFilter), "ALL", OverdueFilter)}
            }

            Dim dt As DataTable = GarsaVia.DBHelper.ExecutePurchaseReports("BALANCE_SHEET", dict)
            ' A null result becomes an empty table, so the totals reset to zero and the grid
            ' empties.
            If dt Is Nothing Then dt = New DataTable()

            ' ── Footer summary calculation ─────────────────────────
            Dim cnt As Integer = 0, amt As Decimal = 0D
            Dim ocnt As Integer = 0, oamt As Decimal = 0D
            Dim otcnt As Integer = 0, otamt As Decimal = 0D

            For Each r As DataRow In dt.Rows
                ' A missing or null Amount counts as 0. Only an IsOverdue of exactly 1 is overdue,
                ' and 0, null or any other value counts as on-time. For example, rows (500, 1),
                ' (300, 0) and (200, null) give a total of 3 rows and 1000, overdue 1 and 500, and
                ' on-time 2 and 500.
                Dim damount As Decimal = If(dt.Columns.Contains("Amount") AndAlso Not IsDBNull(r("Amount")), Convert.ToDecimal(r("Amount")), 0.00D)
                Dim isOverdue As Integer = If(dt.Columns.Contains("IsOverdue") AndAlso Not IsDBNull(r("IsOverdue")), Convert.ToInt32(r("IsOverdue")), 0)

                cnt += 1
                amt += damount

                If isOverdue = 1 Then
                    ocnt += 1
                    oamt += damount
                Else
                    otcnt += 1
                    otamt += damount
                End If
            Next

            ' Totals are published before the view, so they are already current when the grid
            ' refreshes.
            TotalCount = cnt
            TotalAmount = amt
            OverdueCount = ocnt
            OverdueAmount = oamt
            OnTimeCount = otcnt
            OnTimeAmount = otamt
            BalanceSheetList = dt.DefaultView

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading Balance Sheet data: " & ex.Message,
                                    MsgBoxStyle.Critical, "Report Error")
        End Try
    End Sub

    ' ── Reset filter panel ────────────────────────────────────
    Public Sub ResetFilters()
        ' Backing fields are written directly, bypassing the setters, so the OverdueFilter
        ' setter's reload does not fire. After the notifications a single LoadData runs.
        _fromDate = FinancialYearHelper.GetCurFinYearStartDate(Nothing)
        _toDate = Date.Today
        ' ✅ KEEP ReportType - do NOT reset it
        ' ✅ KEEP PartiesList - do NOT clear it
        _selectedParty = PartiesList?.FirstOrDefault()
        _selectedPartyCode = ""
        _partySearchText = "-- ALL SUPPLIERS --"
        _overdueFilter = "ALL"
        OnPropertyChanged(NameOf(FromDate))
        OnPropertyChanged(NameOf(ToDate))
        OnPropertyChanged(NameOf(SelectedParty))
        OnPropertyChanged(NameOf(SelectedPartyCode))
        OnPropertyChanged(NameOf(PartySearchText))
        OnPropertyChanged(NameOf(OverdueFilter))
        LoadData()
    End Sub

End Class

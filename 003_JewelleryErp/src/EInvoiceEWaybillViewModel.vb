' Backs a screen listing sales bills that await e-invoices and issue records that await
' e-waybills, both loaded by one database call into a master list. That list is filtered and
' sorted into GridItems whenever the tab or the search text changes. Generating an e-invoice first
' checks that no earlier sales bill is still pending, first in memory and then in the database,
' before calling the API service. The result is written back onto the same item object. A settings
' panel reads and writes the API credentials through that service.
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports GarsaVia

Public Class EInvoiceEWaybillViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Master list holding every row from the last LoadData, of both document types. ApplyFilter
    ''' only reads it. GetEarlierPendingBill also reads it, so the sequence check sees status
    ''' changes that GenerateAsync makes on these shared objects.
    ''' </summary>
    Private _allItems As New List(Of EInvoiceEWaybillItem)

    ''' <summary>
    ''' Must equal one of the literal tab strings tested in ApplyFilter and set by the tab commands.
    ''' Any other value falls through to the unfiltered, Id-descending branch.
    ''' </summary>
    Private _selectedTab As String = "Pending E-Invoice (Sales)"
    Public Property SelectedTab As String
        Get
            Return _selectedTab
        End Get
        Set(value As String)
            ' ApplyFilter runs only when SetProperty returns True, so re-selecting the current tab
            ' does not rebuild the grid.
            If Me.SetProperty(_selectedTab, value, "SelectedTab") Then
                ApplyFilter()
            End If
        End Set
    End Property

    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' The filter is always rebuilt from _allItems, so clearing the text brings back every
            ' row of the current tab.
            If Me.SetProperty(_searchText, value, "SearchText") Then
                ApplyFilter()
            End If
        End Set
    End Property

    Private _isLoading As Boolean = False
    Public Property IsLoading As Boolean
        Get
            Return _isLoading
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isLoading, value, "IsLoading")
        End Set
    End Property

    ''' <summary>
    ''' ApplyFilter replaces this collection rather than editing it, so the GridItems setter is what
    ''' tells the view about new rows.
    ''' </summary>
    Private _gridItems As New ObservableCollection(Of EInvoiceEWaybillItem)
    Public Property GridItems As ObservableCollection(Of EInvoiceEWaybillItem)
        Get
            Return _gridItems
        End Get
        Set(value As ObservableCollection(Of EInvoiceEWaybillItem))
            Me.SetProperty(_gridItems, value, "GridItems")
        End Set
    End Property

    ' --- SETTINGS PROPERTIES ---
    Private _isSettingsOpen As Boolean = False
    Public Property IsSettingsOpen As Boolean
        Get
            Return _isSettingsOpen
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isSettingsOpen, value, "IsSettingsOpen")
        End Set
    End Property

    Private _apiClientId As String = ""
    Public Property ApiClientId As String
        Get
            Return _apiClientId
        End Get
        Set(value As String)
            Me.SetProperty(_apiClientId, value, "ApiClientId")
        End Set
    End Property

    Private _apiClientSecret As String = ""
    Public Property ApiClientSecret As String
        Get
            Return _apiClientSecret
        End Get
        Set(value As String)
            Me.SetProperty(_apiClientSecret, value, "ApiClientSecret")
        End Set
    End Property

    Private _apiGstin As String = ""
    Public Property ApiGstin As String
        Get
            Return _apiGstin
        End Get
        Set(value As String)
            Me.SetProperty(_apiGstin, value, "ApiGstin")
        End Set
    End Property

    Private _apiUsername As String = ""
    Public Property ApiUsername As String
        Get
            Return _apiUsername
        End Get
        Set(value As String)
            Me.SetProperty(_apiUsername, value, "ApiUsername")
        End Set
    End Property

    Private _apiPassword As String = ""
    Public Property ApiPassword As String
        Get
            Return _apiPassword
        End Get
        Set(value As String)
            Me.SetProperty(_apiPassword, value, "ApiPassword")
        End Set
    End Property

    ''' <summary>
    ''' Stays True until LoadApiSettings copies a stored value over it.
    ''' </summary>
    Private _apiIsSandbox As Boolean = True
    Public Property ApiIsSandbox As Boolean
        Get
            Return _apiIsSandbox
        End Get
        Set(value As Boolean)
            Me.SetProperty(_apiIsSandbox, value, "ApiIsSandbox")
        End Set
    End Property

    ' --- COMMANDS ---
    Public Property RefreshCommand As RelayCommand
    Public Property GenerateCommand As RelayCommand
    Public Property OpenSettingsCommand As RelayCommand
    Public Property SaveSettingsCommand As RelayCommand
    Public Property CloseSettingsCommand As RelayCommand

    Public Property SelectSalesTabCommand As RelayCommand
    Public Property SelectIssueTabCommand As RelayCommand
    Public Property SelectAllTabCommand As RelayCommand

    Public Sub New()
        RefreshCommand = New RelayCommand(Sub() LoadData(), Nothing)
        ' A parameter that is not an EInvoiceEWaybillItem becomes Nothing, and GenerateAsync then
        ' returns at once. GenerateAsync shows its own errors.
        GenerateCommand = New RelayCommand(Async Sub(param) Await GenerateAsync(TryCast(param, EInvoiceEWaybillItem)), Nothing)

        OpenSettingsCommand = New RelayCommand(Sub() OpenSettings(), Nothing)
        SaveSettingsCommand = New RelayCommand(Sub() SaveSettings(), Nothing)
        CloseSettingsCommand = New RelayCommand(Sub() IsSettingsOpen = False, Nothing)

        SelectSalesTabCommand = New RelayCommand(Sub() SelectedTab = "Pending E-Invoice (Sales)", Nothing)
        SelectIssueTabCommand = New RelayCommand(Sub() SelectedTab = "Pending E-Waybill (Issue)", Nothing)
        SelectAllTabCommand = New RelayCommand(Sub() SelectedTab = "All", Nothing)

        ' LoadData shows a message box if it fails. LoadApiSettings instead keeps the default
        ' empty fields without telling the user.
        LoadData()
        LoadApiSettings()
    End Sub

    Public Sub LoadData()
        IsLoading = True
        ' The list is cleared before the query. A failure part-way through keeps only the rows
        ' added so far, and Finally still shows them.
        _allItems.Clear()

        Try
            ' Table 0 gives sales rows keyed by SalesId, and table 1 gives issue rows keyed by
            ' IssueId. Either table may be absent.
            Dim ds = DBHelper.ExecuteEinvoiceDataSet("LOAD_DATA", Nothing)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                For Each dr As DataRow In ds.Tables(0).Rows
                    ' ToString on a DBNull field yields an empty string, so a missing IrnOrEwbNo
                    ' reads as blank, which GetEarlierPendingBill treats as pending.
                    ' Convert.ToInt64 and Convert.ToDecimal throw on DBNull, and that lands in the
                    ' Catch.
                    _allItems.Add(New EInvoiceEWaybillItem With {
                        .Id = Convert.ToInt64(dr("SalesId")),
                        .DocType = "E-INVOICE",
                        .BillNo = dr("BillInvoiceNo").ToString(),
                        .TrDate = dr("TrDate").ToString(),
                        .PartyName = dr("PartyName").ToString(),
                        .GstNo = dr("GstNo").ToString(),
                        .Grwt = Convert.ToDecimal(dr("Grwt")),
                        .Ntwt = Convert.ToDecimal(dr("Ntwt")),
                        .Amount = Convert.ToDecimal(dr("Amount")),
                        .GstAmount = Convert.ToDecimal(dr("GstAmount")),
                        .TotalValue = Convert.ToDecimal(dr("TotalValue")),
                        .Status = dr("Status").ToString(),
                        .IrnOrEwbNo = dr("IrnOrEwbNo").ToString(),
                        .ButtonText = "Generate E-Invoice"
                    })
                Next
            End If

            If ds IsNot Nothing AndAlso ds.Tables.Count > 1 Then
                For Each dr As DataRow In ds.Tables(1).Rows
                    _allItems.Add(New EInvoiceEWaybillItem With {
                        .Id = Convert.ToInt64(dr("IssueId")),
                        .DocType = "E-WAYBILL",
                        .BillNo = dr("BillInvoiceNo").ToString(),
                        .TrDate = dr("TrDate").ToString(),
                        .PartyName = dr("PartyName").ToString(),
                        .GstNo = dr("GstNo").ToString(),
                        .Grwt = Convert.ToDecimal(dr("Grwt")),
                        .Ntwt = Convert.ToDecimal(dr("Ntwt")),
                        .Amount = Convert.ToDecimal(dr("Amount")),
                        .GstAmount = Convert.ToDecimal(dr("GstAmount")),
                        .TotalValue = Convert.ToDecimal(dr("TotalValue")),
                        .Status = dr("Status").ToString(),
                        .IrnOrEwbNo = dr("IrnOrEwbNo").ToString(),
                        .ButtonText = "Generate E-Waybill"
                    })
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("Failed to load records: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Runs even after an error, so the grid always reflects whatever _allItems holds.
            IsLoading = False
            ApplyFilter()
        End Try
    End Sub

    Private Sub ApplyFilter()
        Dim filtered = _allItems.AsEnumerable()

        ' The pending tabs sort by date ascending, with unparseable dates last through
        ' DateTime.MaxValue. Ties break on the bill's trailing number, then on Id. Example: "S/9"
        ' and "S/10" on the same day give 9 and 10, so S/9 comes first, where a string sort would
        ' put S/10 first.
        If SelectedTab = "Pending E-Invoice (Sales)" Then
            filtered = filtered.Where(Function(x) x.DocType = "E-INVOICE") _
                               .OrderBy(Function(x) If(DateTime.TryParse(x.TrDate, Nothing), DateTime.Parse(x.TrDate), DateTime.MaxValue)) _
                               .ThenBy(Function(x) ExtractTrailingNumber(x.BillNo)) _
                               .ThenBy(Function(x) x.Id)

        ElseIf SelectedTab = "Pending E-Waybill (Issue)" Then
            filtered = filtered.Where(Function(x) x.DocType = "E-WAYBILL") _
                               .OrderBy(Function(x) If(DateTime.TryParse(x.TrDate, Nothing), DateTime.Parse(x.TrDate), DateTime.MaxValue)) _
                               .ThenBy(Function(x) ExtractTrailingNumber(x.BillNo)) _
                               .ThenBy(Function(x) x.Id)
        Else
            ' The "All" tab keeps both document types and lists the highest Id first. Sales and
            ' issue Ids come from different columns, so the two kinds interleave.
            filtered = filtered.OrderByDescending(Function(x) x.Id)
        End If

        ' Applied after sorting; Where keeps that order. Both sides are upper-cased, so "abc"
        ' matches a bill number, party name or GSTIN containing "ABC".
        If Not String.IsNullOrWhiteSpace(SearchText) Then
            Dim s = SearchText.Trim().ToUpper()
            filtered = filtered.Where(Function(x) x.BillNo.ToUpper().Contains(s) OrElse x.PartyName.ToUpper().Contains(s) OrElse x.GstNo.ToUpper().Contains(s))
        End If

        ' ToList materialises the query once, so the grid does not re-run the filter later.
        GridItems = New ObservableCollection(Of EInvoiceEWaybillItem)(filtered.ToList())
    End Sub

    ''' <summary>
    ''' Returns the digits at the end of the trimmed bill number, or 0. Examples: "INV-0042" gives
    ''' 42, "A12B" gives 0, and a digit run too long for Long fails TryParse and gives 0.
    ''' </summary>
    Private Function ExtractTrailingNumber(billNo As String) As Long
        If String.IsNullOrWhiteSpace(billNo) Then Return 0
        Dim m = Regex.Match(billNo.Trim(), "\d+$")
        Dim result As Long
        If m.Success AndAlso Long.TryParse(m.Value, result) Then
            Return result
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Orders two items by calendar date when both dates parse and differ. Otherwise it uses the
    ''' trailing bill numbers when both are positive and differ, and otherwise the Id. Example: both
    ''' dated the same day, "S/15" against "S/12", gives False because 15 &gt; 12. Equal Ids give
    ''' False, so an item is never earlier than itself.
    ''' </summary>
    Private Function IsEarlier(a As EInvoiceEWaybillItem, b As EInvoiceEWaybillItem) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        If a.Id = b.Id Then Return False
        Dim dtA As DateTime
        Dim dtB As DateTime
        Dim hasDA = DateTime.TryParse(a.TrDate, dtA)
        Dim hasDB = DateTime.TryParse(b.TrDate, dtB)
        If hasDA AndAlso hasDB AndAlso dtA.Date <> dtB.Date Then Return dtA.Date < dtB.Date
        Dim na As Long = ExtractTrailingNumber(a.BillNo)
        Dim nb As Long = ExtractTrailingNumber(b.BillNo)
        If na > 0 AndAlso nb > 0 AndAlso na <> nb Then Return na < nb
        Return a.Id < b.Id
    End Function

    ''' <summary>
    ''' Returns the BillNo of the earliest pending (not yet e-invoiced/e-waybilled) sales bill
    ''' that the given item should be processed AFTER. Returns an empty string if no earlier pending bill exists.
    ''' </summary>
    Private Function GetEarlierPendingBill(item As EInvoiceEWaybillItem) As String
        ' Candidates are e-invoice rows that have no IRN and are not GENERATED or CANCELLED, so
        ' FAILED rows still block. They are sorted as in the grid, so the first one is the bill to
        ' do next.
        If item Is Nothing Then Return ""
        Dim candidates = _allItems.Where(Function(x) _
            x.DocType = "E-INVOICE" AndAlso
            x.Id <> item.Id AndAlso
            x.Status <> "GENERATED" AndAlso
            x.Status <> "CANCELLED" AndAlso
            String.IsNullOrWhiteSpace(x.IrnOrEwbNo) AndAlso
            IsEarlier(x, item)) _
            .OrderBy(Function(x) If(DateTime.TryParse(x.TrDate, Nothing), DateTime.Parse(x.TrDate), DateTime.MaxValue)) _
            .ThenBy(Function(x) ExtractTrailingNumber(x.BillNo)) _
            .ThenBy(Function(x) x.Id)

        Dim earlier = candidates.FirstOrDefault()
        If earlier IsNot Nothing Then Return earlier.BillNo

        ' Fallback: check the database for FIFO errors
        Try
            ' Reached only when nothing in memory blocks. The procedure receives the item's Id as
            ' SalesId. Only a first row whose Status is "ERROR" blocks, with its PendingBillNo; no
            ' rows or any other status allows generation.
            Dim dt = DBHelper.ExecuteEinvoice("CHECK_EINVOICE_SEQUENCE", New With {.SalesId = item.Id})
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim dr = dt.Rows(0)
                If dr("Status").ToString() = "ERROR" Then
                    Return dr("PendingBillNo").ToString()
                End If
            End If
        Catch ex As Exception
            ' Database errors propagate to GenerateAsync, which reports them and stops generation.
            Throw
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' If loading throws, the fields keep their current values and no message is shown.
    ''' </summary>
    Private Sub LoadApiSettings()
        Dim s As MastersIndiaApiService.MastersIndiaSettings
        Try
            s = MastersIndiaApiService.LoadSettings()
        Catch ex As Exception
            Return
        End Try
        ApiClientId = s.ClientId
        ApiClientSecret = s.ClientSecret
        ApiGstin = s.Gstin
        ApiUsername = s.Username
        ApiPassword = s.Password
        ApiIsSandbox = s.IsSandbox
    End Sub

    Private Sub OpenSettings()
        ' Reloads on every open, so edits left unsaved when the panel was last closed are
        ' discarded.
        LoadApiSettings()
        IsSettingsOpen = True
    End Sub

    Private Sub SaveSettings()
        ' All values are trimmed, including the password, and the GSTIN is upper-cased before
        ' saving. The row, branch and base URL the panel does not show are kept as stored.
        Dim stored = MastersIndiaApiService.LoadSettings()
        Dim s = New MastersIndiaApiService.MastersIndiaSettings With {
            .SettingId = stored.SettingId, .BranchId = stored.BranchId, .ApiBaseUrl = stored.ApiBaseUrl,
            .ClientId = ApiClientId.Trim(),
            .ClientSecret = ApiClientSecret.Trim(),
            .Gstin = ApiGstin.Trim().ToUpper(),
            .Username = ApiUsername.Trim(),
            .Password = ApiPassword.Trim(),
            .IsSandbox = ApiIsSandbox
        }
        ' The panel closes and the confirmation appears only after SaveSettings returns, so a save
        ' that throws leaves the panel open.
        MastersIndiaApiService.SaveSettings(s)
        IsSettingsOpen = False
        MessageBox.Show("Masters India API settings saved successfully.", "Saved", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Async Function GenerateAsync(item As EInvoiceEWaybillItem) As Task
        If item Is Nothing Then Return
        ' ENFORCE SEQUENTIAL E-INVOICE: Must e-invoice earlier bills before later ones.
        If item.DocType = "E-INVOICE" Then
            ' Only e-invoices take part in the sequence check; e-waybills go straight to
            ' generation.
            Dim blocker As String = ""
            Try
                blocker = GetEarlierPendingBill(item)
            Catch ex As Exception
                MessageBox.Show("Could not verify the e-invoice sequence: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                ' Generation does not go ahead if the sequence cannot be checked.
                Return
            End Try
            If Not String.IsNullOrEmpty(blocker) Then
                MessageBox.Show(
                    "E-Invoice must be done in sequential bill number order. Skipping a bill is prohibited." & vbCrLf & vbCrLf &
                    $"Bill No '{blocker}' has not been e-invoiced yet and must be processed before Bill No '{item.BillNo}'.",
                    "Sequential Order Required",
                    MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
        End If
        ' Set only after the checks pass, so a blocked attempt never flags the item. Finally
        ' clears it again.
        item.IsGenerating = True
        Try
            If item.DocType = "E-INVOICE" Then
                ' Item1 is success, Item2 is the message shown to the user, and Item3 is the IRN
                ' stored on the item.
                Dim res = Await MastersIndiaApiService.GenerateEInvoiceAsync(item.Id)
                If res.Item1 Then
                    ' Changing the shared object makes this bill non-pending for later sequence
                    ' checks without a reload. The grid is not refiltered or re-sorted.
                    item.Status = "GENERATED"
                    item.IrnOrEwbNo = res.Item3
                    MessageBox.Show(res.Item2, "E-Invoice Success", MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    ' The IRN stays blank, so this bill keeps blocking later bills in
                    ' GetEarlierPendingBill.
                    item.Status = "FAILED"
                    MessageBox.Show(res.Item2, "E-Invoice Failed", MessageBoxButton.OK, MessageBoxImage.Warning)
                End If
            Else
                Dim res = Await MastersIndiaApiService.GenerateEWaybillAsync(item.Id)
                If res.Item1 Then
                    item.Status = "GENERATED"
                    item.IrnOrEwbNo = res.Item3
                    MessageBox.Show(res.Item2, "E-Waybill Success", MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    item.Status = "FAILED"
                    MessageBox.Show(res.Item2, "E-Waybill Failed", MessageBoxButton.OK, MessageBoxImage.Warning)
                End If
            End If
        Catch ex As Exception
            ' An exception leaves Status and IrnOrEwbNo unchanged.
            MessageBox.Show("Error generating document: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            item.IsGenerating = False
        End Try
    End Function
End Class

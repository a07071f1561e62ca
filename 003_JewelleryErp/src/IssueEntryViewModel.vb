' Holds the state behind the issue voucher entry screen. That state covers master-data lists, the
' grids for barcode rows, summary rows, item summaries and services, header, shipping and
' transport fields, and running totals. The constructor builds the collections first, then fills
' them from the database, then wires the commands, and last calls ClearForm to set the starting
' values. The category flags (diamond, alloy, old) are worked out on every read. Each one checks
' the category name first, then DataCache, then the GET_CATEGORY_META query. Changing the issue
' date or the supplier regenerates the document number.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports GarsaVia

Partial Public Class IssueEntryViewModel
    Inherits ViewModelBase

    Public Property ReturnToReportAction As Action = Nothing

    ''' <summary>
    ''' Read-only view of _isRecalling with no setter here, so no change notification for it is
    ''' raised by this property.
    ''' </summary>
    Public ReadOnly Property IsRecalling As Boolean
        Get
            Return _isRecalling
        End Get
    End Property

    Private _isRecalling As Boolean = False
    Private _selectedTabIndex As Integer = 0
    Public Property SelectedTabIndex As Integer
        Get
            Return _selectedTabIndex
        End Get
        Set(value As Integer)
            Me.SetProperty(_selectedTabIndex, value, "SelectedTabIndex")
        End Set
    End Property

    Private _isChangingCategory As Boolean = False

    ' --- Master Data Collections ---
    Public Property SuppliersList As List(Of SupplierItem)
    Public Property IssueTypesList As ObservableCollection(Of IssueTypeItem)
    Public Property PurposesList As ObservableCollection(Of PurposeItem)
    Private _allPurposes As New List(Of PurposeItem)
    Private _allCategoriesList As New List(Of String)
    Public Property MetalsList As ObservableCollection(Of String)
    Public Property ItemsList As ObservableCollection(Of String)
    Public Property MakesList As ObservableCollection(Of String)
    Public Property PuritiesList As ObservableCollection(Of String)
    Public Property PuritiesTable As DataTable
    Public Property VehicleTypesList As ObservableCollection(Of String)
    ' View Mode Backing Fields
    Private _isSaving As Boolean = False
    ''' <summary>
    ''' Starting text of the saving banner; a caller can swap it through SavingStatusMessage while
    ''' IsSaving is True.
    ''' </summary>
    Private _savingStatusMessage As String = "Saving Issue Voucher... Please wait..."

    Public Property IsSaving As Boolean
        Get
            Return _isSaving
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isSaving, value, "IsSaving")
        End Set
    End Property

    Public Property SavingStatusMessage As String
        Get
            Return _savingStatusMessage
        End Get
        Set(value As String)
            Me.SetProperty(_savingStatusMessage, value, "SavingStatusMessage")
        End Set
    End Property

    ' --- Grid Rows ---
    Public Property IssueRows As ObservableCollection(Of IssueRowViewModel)
    Public Property SelectedRow As IssueRowViewModel
    Private _summaryRows As New ObservableCollection(Of IssueSummaryRowViewModel)
    ''' <summary>
    ''' The constructor assigns a new collection here and attaches OnSummaryRowsChanged to that
    ''' instance; assigning a different collection later leaves the new one without that handler
    ''' unless it is subscribed again.
    ''' </summary>
    Public Property SummaryRows As ObservableCollection(Of IssueSummaryRowViewModel)
        Get
            Return _summaryRows
        End Get
        Set(value As ObservableCollection(Of IssueSummaryRowViewModel))
            Me.SetProperty(_summaryRows, value, "SummaryRows")
        End Set
    End Property

    Private _SelectedSummaryRow As IssueSummaryRowViewModel

    ' Read-only when barcode grid has items, editable when empty
    Public ReadOnly Property IsSummaryGridReadOnly As Boolean
        Get
            ' This and CanEditSummaryGrid are exact opposites, both computed from
            ' IsBarcodeGridEmpty on each read with no backing field, so a bound control updates
            ' only when a change notification is raised for these names.
            Return Not IsBarcodeGridEmpty()
        End Get
    End Property

    Public ReadOnly Property CanEditSummaryGrid As Boolean
        Get
            Return IsBarcodeGridEmpty()
        End Get
    End Property

    ' Item Summary rows
    Private _itemSummaryRows As New ObservableCollection(Of ItemSummaryRow)
    Public Property ItemSummaryRows As ObservableCollection(Of ItemSummaryRow)
        Get
            Return _itemSummaryRows
        End Get
        Set(value As ObservableCollection(Of ItemSummaryRow))
            Me.SetProperty(_itemSummaryRows, value, "ItemSummaryRows")
        End Set
    End Property

    ' Item Summary Total Tagwt - stored as backing field for reliable UI binding
    Private _totalTagwt As Decimal = 0
    ''' <summary>
    ''' Kept as a stored value rather than computed, so it changes only when something assigns it;
    ''' SetProperty notifies the UI only on a real change.
    ''' </summary>
    Public Property TotalTagwt As Decimal
        Get
            Return _totalTagwt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalTagwt, value, "TotalTagwt")
        End Set
    End Property

    ' Packet Weight - user input field
    Private _packetWeight As Decimal = 0
    ''' <summary>
    ''' Entered by the user; starts at zero and is not derived from any grid.
    ''' </summary>
    Public Property PacketWeight As Decimal
        Get
            Return _packetWeight
        End Get
        Set(value As Decimal)
            Me.SetProperty(_packetWeight, value, "PacketWeight")
        End Set
    End Property

    ' --- Service Grid Collections ---
    Public Property ServiceRows As ObservableCollection(Of IssueServiceRowViewModel)

    Private _selectedServiceRow As IssueServiceRowViewModel
    Public Property SelectedServiceRow As IssueServiceRowViewModel
        Get
            Return _selectedServiceRow
        End Get
        Set(value As IssueServiceRowViewModel)
            Me.SetProperty(_selectedServiceRow, value, "SelectedServiceRow")
        End Set
    End Property

    Public Property ServicesList As ObservableCollection(Of String)
    Public Property ServicesTable As DataTable
    Private _itemsTotalOthChg As Decimal = 0D

    ''' <summary>
    ''' Checks run in order: a blank category gives False, then an upper-cased name containing
    ''' DIAMOND or POLKI gives True (" polki set " becomes "POLKI SET"), then the DataCache lookup
    ''' on the upper-cased name. The setter is empty, so any assignment is ignored.
    ''' </summary>
    Public Property IsDiamondCategory As Boolean
        Get
            If String.IsNullOrWhiteSpace(BillCategory) Then
                Return False
            End If

            Dim categoryUpper As String = BillCategory.Trim().ToUpper()
            If categoryUpper.Contains("DIAMOND") OrElse categoryUpper.Contains("POLKI") Then
                Return True
            End If

            If DataCache.IsDiamondCategory(categoryUpper) Then
                Return True
            End If

            ' The name and cache checks run first. When neither decides, every read of this
            ' property runs GET_CATEGORY_META, so each binding refresh or loop read costs a query.
            ' Any exception is traced and the result becomes False.
            Try
                Dim metaTable As DataTable = DBHelper.ExecuteIssueGeneral("GET_CATEGORY_META", New With {.CategoryName = BillCategory})
                ' All four conditions must hold before the value is read; a stored 1 gives True, 0
                ' gives False, and a missing column or DBNull falls through to False.
                If metaTable IsNot Nothing AndAlso metaTable.Rows.Count > 0 AndAlso metaTable.Columns.Contains("IsDiamond") AndAlso Not IsDBNull(metaTable.Rows(0)("IsDiamond")) Then
                    Return Convert.ToInt32(metaTable.Rows(0)("IsDiamond")) <> 0
                End If
            Catch ex As Exception
                System.Diagnostics.Trace.TraceError("IsDiamondCategory lookup failed for '" & BillCategory & "': " & ex.ToString())
            End Try

            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Checks the bill category first. When the barcode grid is empty, it looks for a summary row
    ''' with positive Grwt whose own IsDiamondCategory is set. Otherwise each issue row with
    ''' positive Grwt or Unit re-reads the bill-level IsDiamondCategory, which can run the category
    ''' query again.
    ''' </summary>
    Public Function HasDiamondCategory() As Boolean
        If IsDiamondCategory Then
            Return True
        End If

        If IsBarcodeGridEmpty() Then
            If SummaryRows IsNot Nothing Then
                For Each summaryRow As IssueSummaryRowViewModel In SummaryRows
                    If summaryRow.Grwt > 0 AndAlso summaryRow.IsDiamondCategory Then
                        Return True
                    End If
                Next
            End If
        ElseIf IssueRows IsNot Nothing Then
            For Each issueRow As IssueRowViewModel In IssueRows
                If issueRow.Grwt > 0 OrElse issueRow.Unit > 0 Then
                    If IsDiamondCategory Then
                        Return True
                    End If
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' A name containing PLATINUM gives True without any lookup. Otherwise the cached categories
    ''' table is tried before the database.
    ''' </summary>
    Public Property IsAlloyVisible As Boolean
        Get
            If String.IsNullOrWhiteSpace(BillCategory) Then
                Return False
            End If

            If BillCategory.Trim().ToUpper().Contains("PLATINUM") Then
                Return True
            End If

            Try
                If DataCache.CategoriesTable IsNot Nothing Then
                    ' Single quotes are doubled for the DataTable.Select filter, so a category
                    ' such as Men's becomes 'Men''s' and does not break the expression.
                    Dim foundRows As DataRow() = DataCache.CategoriesTable.Select(String.Format("CategoryName = '{0}'", BillCategory.Replace("'", "''")))
                    If foundRows.Length > 0 Then
                        Dim categoryRow As DataRow = foundRows(0)
                        If categoryRow.Table.Columns.Contains("AllowAddWeight") AndAlso Not IsDBNull(categoryRow("AllowAddWeight")) Then
                            ' A cached row with a non-null AllowAddWeight decides the answer here,
                            ' even when that answer is False, so the database is queried only when
                            ' no cached row or usable column exists.
                            Return Convert.ToBoolean(categoryRow("AllowAddWeight")) OrElse Convert.ToInt32(categoryRow("AllowAddWeight")) = 1
                        End If
                    End If
                End If

                Dim metaTable As DataTable = DBHelper.ExecuteIssueGeneral("GET_CATEGORY_META", New With {.CategoryName = BillCategory})
                If metaTable IsNot Nothing AndAlso metaTable.Rows.Count > 0 AndAlso metaTable.Columns.Contains("AllowAddWeight") AndAlso Not IsDBNull(metaTable.Rows(0)("AllowAddWeight")) Then
                    Return Convert.ToInt32(metaTable.Rows(0)("AllowAddWeight")) <> 0
                End If
            Catch ex As Exception
                System.Diagnostics.Trace.TraceError("IsAlloyVisible lookup failed for '" & BillCategory & "': " & ex.ToString())
            End Try

            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Reading this header runs the whole IsDiamondCategory chain, including the possible database
    ''' query.
    ''' </summary>
    Public ReadOnly Property StwtHeader As String
        Get
            If Not IsDiamondCategory Then
                Return "Stwt"
            End If
            Return "Sct"
        End Get
    End Property

    ''' <summary>
    ''' Unlike the diamond check, the raw category name is passed to DataCache.IsOldCategory without
    ''' upper-casing.
    ''' </summary>
    Public Property IsOldCategory As Boolean
        Get
            If String.IsNullOrWhiteSpace(BillCategory) Then
                Return False
            End If

            If DataCache.IsOldCategory(BillCategory) Then
                Return True
            End If

            Try
                If DataCache.CategoriesTable IsNot Nothing Then
                    Dim foundRows As DataRow() = DataCache.CategoriesTable.Select(String.Format("CategoryName = '{0}'", BillCategory.Replace("'", "''")))
                    ' A cached row whose type is not OLD does not end the check; control still
                    ' falls through to the database query. A DBNull value turns into an empty
                    ' string through ToString, so it never matches "OLD".
                    If foundRows.Length > 0 AndAlso DataCache.CategoriesTable.Columns.Contains("CategoryType") AndAlso foundRows(0)("CategoryType").ToString().Trim().ToUpper() = "OLD" Then
                        Return True
                    End If
                End If

                Dim metaTable As DataTable = DBHelper.ExecuteIssueGeneral("GET_CATEGORY_META", New With {.CategoryName = BillCategory})
                ' The type is trimmed and upper-cased before comparing, so " old " from the
                ' database counts as OLD.
                If metaTable IsNot Nothing AndAlso metaTable.Rows.Count > 0 AndAlso metaTable.Columns.Contains("CategoryType") AndAlso Not IsDBNull(metaTable.Rows(0)("CategoryType")) AndAlso metaTable.Rows(0)("CategoryType").ToString().Trim().ToUpper() = "OLD" Then
                    Return True
                End If
            Catch ex As Exception
                System.Diagnostics.Trace.TraceError("IsOldCategory lookup failed for '" & BillCategory & "': " & ex.ToString())
            End Try

            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Net weight is editable only for OLD categories; each read repeats the IsOldCategory lookups,
    ''' and IsNtwtReadOnly below is its exact negation.
    ''' </summary>
    Public ReadOnly Property IsNtwtEditable As Boolean
        Get
            Return IsOldCategory
        End Get
    End Property

    Public ReadOnly Property IsNtwtReadOnly As Boolean
        Get
            Return Not IsNtwtEditable
        End Get
    End Property

    Public Property ItemsTotalOthChg As Decimal
        Get
            Return _itemsTotalOthChg
        End Get
        Set(value As Decimal)
            Me.SetProperty(_itemsTotalOthChg, value, "ItemsTotalOthChg")
        End Set
    End Property

    ' --- Backing Fields ---
#Region "Backing Fields"
    Private _billingName As String = ""
    Private _billingPostArea As String = ""
    Private _billingDistrictPin As String = ""
    Private _billingStateInfo As String = ""
    Private _panNumber As String = ""
    Private _post As String = ""
    Private _pin As String = ""
    Private _district As String = ""
    Private _state As String = ""
    Private _shippingStateInfo As String = ""
    Private _shippingPan As String = ""
    Private _remarks As String = ""
    ''' <summary>
    ''' The CGST and SGST defaults of 1.50% each add up to the 3.00% IGST default.
    ''' </summary>
    Private _cgstLabel As String = "CGST @ 1.50%"
    Private _sgstLabel As String = "SGST @ 1.50%"
    Private _igstLabel As String = "IGST @ 3.00%"
    Private _cgstToolTip As String = ""
    Private _sgstToolTip As String = ""
    Private _igstToolTip As String = ""
    Private _itemsTotalGrwt As Decimal = 0D
    Private _itemsTotalNtwt As Decimal = 0D
    Private _itemsTotalValue As Decimal = 0D
    Private _itemsTotalUnit As Integer = 0
    Private _itemsTotalStwt As Decimal = 0D
    Private _itemsTotalDct As Decimal = 0D
    Private _itemsTotalSchg As Decimal = 0D
    Private _itemsTotalDchg As Decimal = 0D
    Private _itemsTotalMchg As Decimal = 0D
    Private _servicesTotalValue As Decimal = 0D
    Private _servicesTotalCGST As Decimal = 0D
    Private _servicesTotalSGST As Decimal = 0D
    Private _servicesTotalGST As Decimal = 0D
    Private _servicesTotalTotal As Decimal = 0D
    Private _servicesTotalRdof As Decimal = 0D
    Private _servicesTotalNetAmount As Decimal = 0D

#End Region

    ''' <summary>
    ''' Set in the constructor to a one-item list whose only entry is this instance.
    ''' </summary>
    Private _servicesTotalsCollection As List(Of IssueEntryViewModel)
    Private _editingSalesId As Long = 0
    Private _editingIssueId As Long = 0

    ''' <summary>
    ''' The row argument is not used. EnsureEmptyServiceRow runs before the window opens. ShowDialog
    ''' returns a nullable Boolean, so totals are recomputed only when it is exactly True.
    ''' Exceptions from any of these steps are caught without handling, so the command returns
    ''' normally.
    ''' </summary>
    Private Sub OpenServiceModal(row As Object)
        ' Use the centralized method that handles anchoring
        Try
            EnsureEmptyServiceRow()
            ' The modal edits this view model's ServiceRows; Apply takes the services into the totals.
            Dim win As New IssueServiceModalWindow() With {.Owner = System.Windows.Application.Current.MainWindow, .DataContext = Me}
            If win.ShowDialog() = True Then UpdateTotals()
        Catch ex As Exception

        End Try
    End Sub
#Region "Commands"
    ''' <summary>
    ''' The dialog's result is ignored and nothing is recomputed after it closes; any changes arrive
    ''' only through bindings on this instance.
    ''' </summary>
    Private Sub OpenShippingDetails()
        ' Instantiate the window manually
        Dim win As New ShippingDetailsWindow()

        ' Ensure it belongs to this window's parent and uses the same data
        win.Owner = System.Windows.Application.Current.MainWindow
        win.DataContext = Me

        ' Open it as a dialog
        win.ShowDialog()
    End Sub
#End Region

    Public Property NewCommand As RelayCommand
    Public Property SaveCommand As RelayCommand
    Public Property AddRowCommand As RelayCommand
    Public Property RemoveRowCommand As RelayCommand
    Public Property RemoveSummaryRowCommand As RelayCommand
    Public Property AddServiceRowCommand As RelayCommand
    Public Property RemoveServiceRowCommand As RelayCommand
    Public Property ClearGridEntriesCommand As RelayCommand
    Public Property CloseCommand As RelayCommand
    Public Property OpenShippingDetailsCommand As RelayCommand
    Public Property FetchRemoteDiamondBarcodeCommand As RelayCommand

    ' --- NEW PROPERTY FOR COMBO BOX ---
    Public ReadOnly Property ShippingLedgerList As Object
        Get
            Return SuppliersList
        End Get
    End Property

    ' --- New SHIPPING LEDGER PROPERTY ---
    Public Property SelectedShippingLedger As Object
        Get
            Return SelectedShippingSupplier
        End Get
        Set(value As Object)
            SelectedShippingSupplier = DirectCast(value, SupplierItem)
            OnPropertyChanged("SelectedShippingLedger")
        End Set
    End Property

    ' --- Service Commands ---
    Public Property OpenServiceModalCommand As RelayCommand

    ''' <summary>
    ''' Step order matters: the loaders fill collections that must already exist, and ClearForm runs
    ''' last so its reset is not overwritten. On failure the error and stack trace are shown, then
    ''' the exception is rethrown, so the view model is never constructed half-built.
    ''' </summary>
    Public Sub New()
        Try
            ' 1. Initialize Collections
            SuppliersList = New List(Of SupplierItem)
            IssueTypesList = New ObservableCollection(Of IssueTypeItem)
            PurposesList = New ObservableCollection(Of PurposeItem)
            MetalsList = New ObservableCollection(Of String)
            ItemsList = New ObservableCollection(Of String)
            MakesList = New ObservableCollection(Of String)
            PuritiesList = New ObservableCollection(Of String)
            ' Fixed choices; the _vehicleType default "Regular" matches the first entry.
            VehicleTypesList = New ObservableCollection(Of String) From {"Regular", "ODC"}
            IssueRows = New ObservableCollection(Of IssueRowViewModel)

            ' Initialize SummaryRows collection
            SummaryRows = New ObservableCollection(Of IssueSummaryRowViewModel)()
            ' Subscribe to collection changes for Etawt calculation
            AddHandler SummaryRows.CollectionChanged, AddressOf OnSummaryRowsChanged

            ' Initialize Service Collection
            ServiceRows = New ObservableCollection(Of IssueServiceRowViewModel)()
            ServicesList = New ObservableCollection(Of String)
            ' Initialize totals collection
            _servicesTotalsCollection = New List(Of IssueEntryViewModel) From {Me}

            ' 2. Load Data from Database
            LoadSuppliers()
            LoadListsFromDatabase()
            LoadIssueTypesAndPurposes()

            ' 3. Initialize Commands
            NewCommand = New RelayCommand(AddressOf ClearForm, Nothing)
            SaveCommand = New RelayCommand(AddressOf SaveEntry, Nothing)
            AddRowCommand = New RelayCommand(AddressOf AddRow, Nothing)
            ' These commands forward the command parameter (the clicked row) to the remove
            ' methods; the others take no argument.
            RemoveRowCommand = New RelayCommand(Sub(param) RemoveRow(param), Nothing)

            RemoveSummaryRowCommand = New RelayCommand(Sub(param) RemoveSummaryRow(param), Nothing)

            ' Init Service Commands
            AddServiceRowCommand = New RelayCommand(AddressOf AddServiceRow, Nothing)
            RemoveServiceRowCommand = New RelayCommand(Sub(param) RemoveServiceRow(param), Nothing)

            ClearGridEntriesCommand = New RelayCommand(AddressOf ClearGridEntries, Nothing)
            CloseCommand = New RelayCommand(AddressOf CloseWindow, Nothing)
            OpenShippingDetailsCommand = New RelayCommand(AddressOf OpenShippingDetails, Nothing)
            FetchRemoteDiamondBarcodeCommand = New RelayCommand(AddressOf FetchRemoteDiamondBarcode, Nothing)
            ' OpenServiceModal takes an Object parameter, so it is wrapped in an explicit
            ' Action(Of Object) delegate.
            OpenServiceModalCommand = New RelayCommand(New Action(Of Object)(AddressOf OpenServiceModal), Nothing)

            ' 4. Set Initial State (Last because ClearForm resets everything)
            ClearForm()

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Exception in VM constructor: " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical, Nothing)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Evaluated when the instance is created; ClearForm may reset it afterwards.
    ''' </summary>
    Private _issueDate As Date = Date.Today
    Private _selectedSupplier As SupplierItem = Nothing
    Private _billCategory As String = ""
    Private _billInvoiceNo As String = ""
    Private _selectedIssueType As IssueTypeItem = Nothing
    Private _selectedPurpose As PurposeItem = Nothing
    Private _addressLine1 As String = ""
    Private _addressLine2 As String = ""
    Private _billingPlacePin As String = ""
    Private _gstNumber As String = ""
    Private _shippingName As String = ""
    Private _shippingAddress1 As String = ""
    Private _shippingAddress2 As String = ""
    Private _shippingAddress3 As String = ""
    Private _shippingGstin As String = ""
    ''' <summary>
    ''' Shipping starts as a copy of billing and is locked from editing until the user opts out.
    ''' </summary>
    Private _isSameAsBillingAddress As Boolean = True
    Private _isShippingAddressEditable As Boolean = False
    Private _selectedShippingSupplier As SupplierItem = Nothing
    Private _isLocalSupplier As Boolean = True

    ' --- New Fields ---
    Private _modeOfTransport As String = "By Hand"
    Private _transporterName As String = ""
    Private _transporterGstin As String = ""
    Private _transporterId As String = ""

    Private _vehicleNumber As String = ""
    Private _vehicleType As String = "Regular"
    Private _distance As Decimal = 0D
    Private _lrGrNo As String = ""
    ''' <summary>
    ''' Nullable, so an LR date can stay unset instead of holding a placeholder date.
    ''' </summary>
    Private _lrDate As Date? = Nothing

    ' --- Summary Totals ---
    Private _taxableValue As Decimal = 0D
    Private _cgstAmount As Decimal = 0D
    Private _sgstAmount As Decimal = 0D
    Private _igstAmount As Decimal = 0D
    Private _totalValue As Decimal = 0D
    Private _roundOff As Decimal = 0D
    Private _netAmount As Decimal = 0D
    Private _isInternalRoundOffUpdate As Boolean = False
    Private _isManualRoundOff As Boolean = False


    '' 8. ISSUE DATE
    Public Property IssueDate As Date
        Get
            Return _issueDate
        End Get
        Set(value As Date)
            ' Regenerates the document number only when SetProperty reports an actual change, so
            ' assigning the same date again does nothing.
            If Me.SetProperty(_issueDate, value, "IssueDate") Then
                AutoGenerateDocumentNo()
            End If
        End Set
    End Property

    '' 9. SUPPLIER
    Public Property SelectedSupplier As SupplierItem
        Get
            Return _selectedSupplier
        End Get
        Set(value As SupplierItem)
            ' Runs only on an actual change. Supplier details are refreshed first, then the
            ' document number is regenerated for the new supplier.
            If Me.SetProperty(_selectedSupplier, value, "SelectedSupplier") Then
                UpdateSupplierDetails()
                AutoGenerateDocumentNo()
            End If
        End Set
    End Property
End Class

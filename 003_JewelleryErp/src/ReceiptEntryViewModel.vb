' Drives the Receipt entry screen, where goods issued on an issue voucher come back from a
' supplier, karigar or internal party and are recorded, totalled and saved through DBHelper. The
' constructor fills the master lists. A typed or selected voucher pulls its party, category,
' purpose and items into SummaryRows, and UpdateTotals folds SummaryRows and ServiceRows into the
' footer and net amounts on every collection change. Setters carry side effects (number preview,
' pending-voucher refresh, grid reset), so loaders write backing fields directly, and the flags
' _isLoadingVoucher, _isRecalling, _isUserEnteredReceiptNo and _isChangingCategory stop those
' effects from cascading.
Imports System.Collections.ObjectModel
Imports GarsaVia

''' <summary>
''' All screen state lives in instance fields, and the same instance is reused for the next entry:
''' ClearForm resets the header and grids instead of a new view model being built.
''' </summary>
Public Class ReceiptEntryViewModel
    Inherits ViewModelBase

#Region "Recall / Save-Busy State"

    ''' <summary>
    ''' True while a Receipt is being loaded / recalled for editing.
    ''' </summary>
    Private _isRecalling As Boolean = False
    Public ReadOnly Property IsRecalling As Boolean
        Get
            Return _isRecalling
        End Get
    End Property

    ''' <summary>
    ''' Optional action invoked after save to return to the Receipt report view.
    ''' </summary>
    Public Property ReturnToReportAction As System.Action = Nothing

    Private _isSaving As Boolean = False
    ''' <summary>
    ''' SaveEntry raises this to True only after every validation has passed, just before the
    ''' database call. Its Finally block sets it back to False whether the save succeeds, reports an
    ''' error status or throws.
    ''' </summary>
    Public Property IsSaving As Boolean
        Get
            Return _isSaving
        End Get
        Set(value As Boolean)
            SetProperty(_isSaving, value, "IsSaving")
        End Set
    End Property

    Private _savingStatusMessage As String = ""
    ''' <summary>
    ''' SaveEntry writes the one message it uses before calling the database. Only IsSaving is reset
    ''' afterwards; this text keeps its last value.
    ''' </summary>
    Public Property SavingStatusMessage As String
        Get
            Return _savingStatusMessage
        End Get
        Set(value As String)
            SetProperty(_savingStatusMessage, value, "SavingStatusMessage")
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Holds the issue-type rule rows that LoadFromIssueVoucher reads IssueLabel, ReceiptLabel,
    ''' RuleCode and TransactionNature from. Once loaded, it is kept for the life of the view model.
    ''' </summary>
    Private _rulesTable As DataTable = Nothing

    ''' <summary>
    ''' Lazy loader used only by LoadFromIssueVoucher. A failed query leaves the field Nothing, so
    ''' the next voucher load tries again. Meanwhile the caller falls back to purpose-based receipt
    ''' labels and categories.
    ''' </summary>
    Private Sub EnsureRulesLoaded()
        If _rulesTable Is Nothing Then
            Try
                _rulesTable = GarsaVia.DBHelper.ExecuteSettingsAdvanced("ISSUE_TYPE", "SELECT", Nothing)
            Catch ex As Exception
                ' Ignore
            End Try
        End If
    End Sub

    Private _suppliersList As List(Of SupplierItem)
    ''' <summary>
    ''' LoadSuppliers replaces this list as a whole rather than editing it in place, so it is a
    ''' plain List and the view learns of new content only through the property change.
    ''' SupplierName, LoadFromIssueVoucher, SaveEntry and LoadTransactionForEdit search it by Name
    ''' or AcCode.
    ''' </summary>
    Public Property SuppliersList As List(Of SupplierItem)
        Get
            Return _suppliersList
        End Get
        Set(value As List(Of SupplierItem))
            If SetProperty(_suppliersList, value, "SuppliersList") Then
                OnPropertyChanged("SuppliersList")
            End If
        End Set
    End Property

    ''' <summary>
    ''' These auto-properties raise no change notification. The constructor creates each collection
    ''' once, and later code clears and refills that same instance, so bindings stay attached as
    ''' long as the instance is not swapped.
    ''' </summary>
    Public Property ReceiptTypesList As ObservableCollection(Of String)
    Public Property BillModesList As ObservableCollection(Of String)
    Public Property PurposesList As ObservableCollection(Of String)
    Public Property CategoriesList As ObservableCollection(Of String)
    Public Property MetalsList As ObservableCollection(Of String)
    Public Property ItemsList As ObservableCollection(Of String)
    Public Property MakesList As ObservableCollection(Of String)
    Public Property PuritiesList As ObservableCollection(Of String)

    ''' <summary>
    ''' LoadPendingIssueVouchers refills this collection in place. LoadFromIssueVoucher and
    ''' LoadTransactionForEdit look the current voucher up in it by DocumentNo to re-link the
    ''' selection.
    ''' </summary>
    Public Property PendingIssueVouchers As ObservableCollection(Of PendingIssueVoucherItem)
    ''' <summary>
    ''' The constructor replaces this initializer instance before attaching the CollectionChanged
    ''' handler, so the handler sits on the constructor's collection. Assigning another collection
    ''' later, directly or through PurchaseRows, does not move the handler to it.
    ''' </summary>
    Public Property SummaryRows As ObservableCollection(Of ReceiptSummaryRowViewModel) = New ObservableCollection(Of ReceiptSummaryRowViewModel)()
    Public Property ReceiptRows As ObservableCollection(Of ReceiptRowViewModel) = New ObservableCollection(Of ReceiptRowViewModel)()

    ''' <summary>
    ''' Schema copy of the category master that holds only active, purchase-allowed, non-OLD rows,
    ''' built in LoadMasterData. UpdateCategorySettingsOnly queries it by CategoryName.
    ''' </summary>
    Public Property CategoriesTable As DataTable
    ''' <summary>
    ''' Purity master, queried with Select on MetalId and sorted by Fineness. Each row's Karat is
    ''' formatted into a PuritiesList entry.
    ''' </summary>
    Public Property PuritiesTable As DataTable

    ' Wrapper property to satisfy View binding to SelectedRow
    ' Delegates to SelectedSummaryRow
    Public Property SelectedRow As ReceiptSummaryRowViewModel
        Get
            Return SelectedSummaryRow
        End Get
        Set(value As ReceiptSummaryRowViewModel)
            ' Writing through SelectedSummaryRow raises that property's change. The extra
            ' notification keeps bindings on the SelectedRow name in step with it.
            SelectedSummaryRow = value
            OnPropertyChanged("SelectedRow")
        End Set
    End Property

    ' Alias property for PurchaseRows to satisfy View binding (transparently
    ' delegates to SummaryRows)
    Public Property PurchaseRows As ObservableCollection(Of ReceiptSummaryRowViewModel)
        Get
            Return SummaryRows
        End Get
        Set(value As ObservableCollection(Of ReceiptSummaryRowViewModel))
            SummaryRows = value
            OnPropertyChanged("PurchaseRows")
        End Set
    End Property

    Private _IsNormalPurchaseVisible As Boolean = True
    Public ReadOnly Property IsNormalPurchaseVisible As Boolean
        Get
            Return _IsNormalPurchaseVisible
        End Get
    End Property

    Private _isDiamondVisible As Boolean = False

    Public Property IsDiamondVisible As Boolean
        Get
            Return _isDiamondVisible
        End Get
        Set(value As Boolean)
            ' UpdateCategorySettingsOnly sets this from the category master flag or the category
            ' name. A real change swaps both grid column headers and announces IsDiamondCategory,
            ' which only mirrors this value. For example, setting True gives the headers Sct and
            ' Dct, and setting False restores Stwt and Dwt.
            If SetProperty(_isDiamondVisible, value, "IsDiamondVisible") Then
                ' Dynamically change column headers
                StwtHeader = If(value, "Sct", "Stwt")
                DwtHeader = If(value, "Dct", "Dwt")
                OnPropertyChanged("IsDiamondCategory")
            End If
        End Set
    End Property

    Private _stwtHeader As String = "Stwt"

    Public Property StwtHeader As String
        Get
            Return _stwtHeader
        End Get
        Set(value As String)
            SetProperty(_stwtHeader, value, "StwtHeader")
        End Set
    End Property
    Private _dwtHeader As String = "Dwt"

    Public Property DwtHeader As String
        Get
            Return _dwtHeader
        End Get
        Set(value As String)
            SetProperty(_dwtHeader, value, "DwtHeader")
        End Set
    End Property

    Private _isAlloyVisible As Boolean = False
    ''' <summary>
    ''' True only when the matched category row has a non-null AllowAddWeight that converts to True.
    ''' Whenever it is False, UpdateCategorySettings zeroes each row's Adwt and Achg.
    ''' </summary>
    Public Property IsAlloyVisible As Boolean
        Get
            Return _isAlloyVisible
        End Get
        Set(value As Boolean)
            SetProperty(_isAlloyVisible, value, "IsAlloyVisible")
        End Set
    End Property

    ''' <summary>
    ''' Read-only mirror of IsDiamondVisible with no backing field of its own. For that reason,
    ''' IsDiamondVisible's setter and UpdateCategorySettings raise its change explicitly.
    ''' </summary>
    Public ReadOnly Property IsDiamondCategory As Boolean
        Get
            Return IsDiamondVisible
        End Get
    End Property
    ''' <summary>
    ''' Substring test on the trimmed, upper-cased BillCategory, so 'Loose Diamond Parcel' and
    ''' 'LOOSE DIAMONDS' both match. An empty or Nothing category never counts as special. The value
    ''' is recomputed on every read, and UpdateCategorySettings announces it.
    ''' </summary>
    Public ReadOnly Property IsLooseDiamondCategory As Boolean
        Get
            If String.IsNullOrEmpty(BillCategory) Then Return False
            Return BillCategory.Trim().ToUpper().Contains("LOOSE DIAMOND")
        End Get
    End Property
    Public ReadOnly Property IsLooseStonesCategory As Boolean
        Get
            If String.IsNullOrEmpty(BillCategory) Then Return False
            Return BillCategory.Trim().ToUpper().Contains("LOOSE STONE")
        End Get
    End Property
    ''' <summary>
    ''' Matches if any of the three substrings appears anywhere in the upper-cased category, so a
    ''' name such as 'COPPER WIRE' qualifies just as 'ALLOY BARS' does.
    ''' </summary>
    Public ReadOnly Property IsCopperOrAlloyCategory As Boolean
        Get
            If String.IsNullOrEmpty(BillCategory) Then Return False
            Dim cat = BillCategory.Trim().ToUpper()
            Return cat.Contains("COPPER") OrElse cat.Contains("ALLOY") OrElse cat.Contains("ALLOW")
        End Get
    End Property
    ''' <summary>
    ''' True when any one of the three name-based tests above is true. UpdateCategorySettings raises
    ''' it together with them.
    ''' </summary>
    Public ReadOnly Property IsSpecialGridCategory As Boolean
        Get
            Return IsLooseDiamondCategory OrElse IsLooseStonesCategory OrElse IsCopperOrAlloyCategory
        End Get
    End Property

    ''' <summary>
    ''' Each command wraps one method and is built with Nothing as its second argument. The two
    ''' remove commands pass their command parameter through as the row to delete.
    ''' </summary>
    Public Property SaveCommand As System.Windows.Input.ICommand
    Public Property NewCommand As System.Windows.Input.ICommand
    Public Property AddRowCommand As System.Windows.Input.ICommand
    Public Property RemoveRowCommand As System.Windows.Input.ICommand
    Public Property AddServiceRowCommand As System.Windows.Input.ICommand
    Public Property RemoveServiceRowCommand As System.Windows.Input.ICommand
    Public Property ClearGridEntriesCommand As System.Windows.Input.ICommand
    Public Property CloseCommand As System.Windows.Input.ICommand
    Public Property OpenServiceModalCommand As System.Windows.Input.ICommand
    Public Property LoadIssueVoucherCommand As System.Windows.Input.ICommand
    Public Property RefreshPendingVouchersCommand As System.Windows.Input.ICommand
    Public Property UseIssueVoucherNoCommand As System.Windows.Input.ICommand
    Public Property PrintCommand As System.Windows.Input.ICommand

    ''' <summary>
    ''' The order matters. Every collection exists before any loader touches it, and the
    ''' CollectionChanged handlers are attached before rows are added. ClearForm runs after
    ''' LoadMasterData so its blank row picks up the category LoadMasterData chose. Any exception
    ''' stops the remaining steps and is shown as a critical message.
    ''' </summary>
    Public Sub New()
        Try
            SuppliersList = New List(Of SupplierItem)()
            ReceiptTypesList = New ObservableCollection(Of String)()
            BillModesList = New ObservableCollection(Of String) From {"Unfixed", "Fixed"}
            PurposesList = New ObservableCollection(Of String) From {"MAKING", "CASTING", "POLISHING", "SETTING", "ENGRAVING", "REPAIR", "HALLMARKING", "OTHER"}
            CategoriesList = New ObservableCollection(Of String)()
            MetalsList = New ObservableCollection(Of String)()
            ItemsList = New ObservableCollection(Of String)()
            MakesList = New ObservableCollection(Of String)()
            PuritiesList = New ObservableCollection(Of String)()
            PendingIssueVouchers = New ObservableCollection(Of PendingIssueVoucherItem)()
            SummaryRows = New ObservableCollection(Of ReceiptSummaryRowViewModel)()
            ' Same as SummaryRows: the field's initializer instance is replaced here, and the
            ' handler below attaches to this new instance.
            ServiceRows = New ObservableCollection(Of ReceiptServiceRowViewModel)()
            ServicesList = New ObservableCollection(Of String)()

            ' From here on every Add, Remove or Clear on either grid reruns UpdateTotals. Code
            ' that bulk-loads rows therefore triggers one recompute per row, in addition to its
            ' own final call.
            AddHandler SummaryRows.CollectionChanged, AddressOf OnSummaryRowsChanged
            AddHandler ServiceRows.CollectionChanged, AddressOf OnServiceRowsChanged

            ' Fills ReceiptTypesList before any command exists. LoadMasterData loads the types a
            ' second time at its end.
            LoadReceiptTypes()

            SaveCommand = New RelayCommand(AddressOf SaveEntry, Nothing)
            NewCommand = New RelayCommand(AddressOf ClearForm, Nothing)
            AddRowCommand = New RelayCommand(AddressOf AddSummaryRow, Nothing)
            RemoveRowCommand = New RelayCommand(Sub(param) RemoveSummaryRow(param), Nothing)
            AddServiceRowCommand = New RelayCommand(AddressOf AddServiceRow, Nothing)
            RemoveServiceRowCommand = New RelayCommand(Sub(param) RemoveServiceRow(param), Nothing)
            ClearGridEntriesCommand = New RelayCommand(AddressOf ClearGridEntries, Nothing)
            CloseCommand = New RelayCommand(AddressOf CloseWindow, Nothing)
            OpenServiceModalCommand = New RelayCommand(AddressOf OpenServiceModal, Nothing)
            LoadIssueVoucherCommand = New RelayCommand(AddressOf LoadSelectedIssueVoucher, Nothing)
            RefreshPendingVouchersCommand = New RelayCommand(AddressOf LoadPendingIssueVouchers, Nothing)
            UseIssueVoucherNoCommand = New RelayCommand(AddressOf SetReceiptNoToIssueVoucher, Nothing)
            PrintCommand = New RelayCommand(AddressOf PrintReceipt, Nothing)

            LoadSuppliers()
            LoadMasterData()
            ' Resets the header, leaves one blank row and produces the first ReceiptNo preview.
            ' The BillCategory chosen by LoadMasterData is kept.
            ClearForm()
            LoadPendingIssueVouchers()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error initializing Receipt screen: " & ex.Message, MsgBoxStyle.Critical, Nothing)
        End Try
    End Sub

#Region "Header Properties"

    ''' <summary>
    ''' Zero for a new receipt, and set by LoadTransactionForEdit. It is sent as ReceiptID both on
    ''' save and to GET_PENDING_ISSUE_VOUCHERS. ClearForm returns it to zero.
    ''' </summary>
    Private _receiptId As Long = 0
    ''' <summary>
    ''' Backing field shared by ReceiptDate and TransactionDate, so the two never disagree.
    ''' </summary>
    Private _receiptDate As Date = Date.Today
    ''' <summary>Alias for ReceiptDate to match View binding TransactionDate.</summary>
    Public Property TransactionDate As Date
        Get
            Return _receiptDate
        End Get
        Set(value As Date)
            ReceiptDate = value ' Triggers auto-generate
            OnPropertyChanged("TransactionDate")
        End Set
    End Property
    Private _dcDate As Date = Date.Today
    Public Property DcDate As Date
        Get
            Return _dcDate
        End Get
        Set(value As Date)
            SetProperty(_dcDate, value, "DcDate")
        End Set
    End Property

    Public Property ReceiptDate As Date
        Get
            Return _receiptDate
        End Get
        Set(value As Date)
            ' A new date can fall in a different financial year, so the number preview is rebuilt
            ' unless the user fixed the number or a voucher is loading. TransactionDate is
            ' announced too, because it reads the same field.
            If SetProperty(_receiptDate, value, "ReceiptDate") Then
                OnPropertyChanged("TransactionDate")
                If Not _isUserEnteredReceiptNo AndAlso Not _isLoadingVoucher Then
                    AutoGenerateDocumentNo()
                End If
            End If
        End Set
    End Property

    ''' <summary>Alias for IssueVoucherNo to match View binding DeliveryCallanNo.</summary>
    Public Property DeliveryCallanNo As String
        Get
            Return _issueVoucherNo
        End Get
        Set(value As String)
            IssueVoucherNo = value ' Triggers LoadFromIssueVoucher
            OnPropertyChanged("DeliveryCallanNo")
        End Set
    End Property

    Private _receiptNo As String = ""
    Private _isUserEnteredReceiptNo As Boolean = False

    Public Property ReceiptNo As String
        Get
            Return _receiptNo
        End Get
        Set(value As String)
            If SetProperty(_receiptNo, value, "ReceiptNo") Then
                ' Once the user explicitly types a Receipt No, stop auto-generating
                If Not String.IsNullOrWhiteSpace(value) Then
                    _isUserEnteredReceiptNo = True
                End If
            End If
        End Set
    End Property

    Private _billMode As String = "Unfixed"
    Public Property BillMode As String
        Get
            Return _billMode
        End Get
        Set(value As String)
            SetProperty(_billMode, value, "BillMode")
        End Set
    End Property

    Private _billCategory As String = ""
    ''' <summary>
    ''' Re-entrancy guard for the BillCategory setter. While it is True, any nested BillCategory
    ''' assignment caused by the setter's own side effects is dropped, not queued.
    ''' </summary>
    Private _isChangingCategory As Boolean = False

    Public Property BillCategory As String
        Get
            Return _billCategory
        End Get
        Set(value As String)
            ' Returns before touching the flag, so only the outermost call's Finally clears it.
            If _isChangingCategory Then Return
            _isChangingCategory = True
            Try
                ' Kept so the setter can tell a switch between two categories (grid reset) from
                ' the first assignment after an empty category (existing rows are retagged).
                Dim oldCategory As String = _billCategory
                If SetProperty(_billCategory, value, "BillCategory") Then
                    UpdateCategorySettings()

                    ' For example, moving from GOLD JEWELLERY to SILVER JEWELLERY clears every row
                    ' and adds one blank row carrying the new category. Moving from empty to GOLD
                    ' JEWELLERY takes the Else branch, where the rows keep their weights.
                    If Not String.IsNullOrEmpty(oldCategory) AndAlso oldCategory <> value Then
                        ' Category actually changed - clear grid and add one row with new category
                        ' Only applies when user manually changes category dropdown, NOT during voucher load
                        If Not _isLoadingVoucher Then
                            SummaryRows.Clear()
                            AddSummaryRow()
                        End If
                    Else
                        ' Same category re-selected - just update Category field on existing rows
                        For Each row In SummaryRows
                            ' Each existing row takes the new category, and its purity is checked
                            ' against the row's own list. A purity missing from that list falls
                            ' back to 22 when offered, otherwise to the first entry.
                            row.Category = value
                            ' Per spec: Purity list MUST also update from the Purity Master
                            If row.RowPuritiesList IsNot Nothing AndAlso row.RowPuritiesList.Count > 0 AndAlso Not row.RowPuritiesList.Contains(row.Purity) Then
                                If row.RowPuritiesList.Contains("22") Then
                                    row.Purity = "22"
                                Else
                                    row.Purity = row.RowPuritiesList(0)
                                End If
                            End If
                            ' Both row methods run after the purity is settled, in this order, so
                            ' the row recalculates with the final purity.
                            row.UpdateTouchAndRateFromPurity()
                            row.Recalculate()
                        Next
                    End If

                    ' The category drives the number prefix, so a new preview is built. The
                    ' pending list is refreshed too, except while a voucher is loading, when both
                    ' would fire in the middle of that load.
                    If Not _isUserEnteredReceiptNo AndAlso Not _isLoadingVoucher Then
                        AutoGenerateDocumentNo()
                    End If
                    If Not _isLoadingVoucher Then
                        LoadPendingIssueVouchers()
                    End If
                End If
            Finally
                ' Cleared in Finally so an exception in any side effect cannot leave later
                ' category changes silently ignored.
                _isChangingCategory = False
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Public entry point used after every category change, including by LoadFromIssueVoucher and
    ''' LoadTransactionForEdit after they write _billCategory directly. It recomputes visibility and
    ''' purities and announces each derived flag whether or not it changed. It then clears diamond
    ''' or alloy values on rows the new category no longer shows, so hidden columns cannot carry
    ''' weights or charges into totals or the save.
    ''' </summary>
    Public Sub UpdateCategorySettings()
        ' Update settings like Purities or Touch based on Category
        UpdateCategorySettingsOnly()
        OnPropertyChanged("IsLooseDiamondCategory")
        OnPropertyChanged("IsLooseStonesCategory")
        OnPropertyChanged("IsCopperOrAlloyCategory")
        OnPropertyChanged("IsSpecialGridCategory")
        OnPropertyChanged("IsDiamondCategory")
        OnPropertyChanged("IsDiamondVisible")
        OnPropertyChanged("IsAlloyVisible")
        OnPropertyChanged("StwtHeader")
        OnPropertyChanged("DwtHeader")

        ' Clear out locked Diamond/Alloy values if category changes away from them
        If SummaryRows IsNot Nothing Then
            For Each row In SummaryRows
                ' Dwt and Dchg are zeroed when the diamond columns are hidden, and Adwt and Achg
                ' when alloy is hidden. Each row is recalculated either way.
                If Not IsDiamondVisible Then
                    row.Dwt = 0.0D
                    row.Dchg = 0.0D
                End If
                If Not IsAlloyVisible Then
                    row.Adwt = 0.0D
                    row.Achg = 0.0D
                End If
                row.Recalculate()
            Next
        End If
    End Sub

    Public Sub UpdateCategorySettingsOnly()
        ' Sets IsDiamondVisible and IsAlloyVisible and refills PuritiesList without touching any
        ' rows. There are three paths: no master table or no category, a category found in
        ' CategoriesTable, and a category missing from it. The first and third paths end with the
        ' fixed karat list when nothing else was found.
        If CategoriesTable Is Nothing OrElse String.IsNullOrEmpty(BillCategory) Then
            IsDiamondVisible = False
            IsAlloyVisible = False
            ' If no category is selected, populate all non-zero purities sorted descending
            PuritiesList.Clear()
            If PuritiesTable IsNot Nothing Then
                ' Only rows with MetalId 1 are listed on this path, with the highest Fineness
                ' first.
                For Each pr In PuritiesTable.Select("MetalId = 1", "Fineness DESC")
                    ' Karat is formatted with at most two decimals in invariant culture, so 22.00
                    ' becomes '22' and 91.60 becomes '91.6'. A zero karat gives '0' and is
                    ' skipped, as are repeats when two fineness rows share one karat.
                    Dim kStr = Convert.ToDecimal(pr("Karat")).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
                    If kStr <> "0" AndAlso Not PuritiesList.Contains(kStr) Then PuritiesList.Add(kStr)
                Next
            End If
            If PuritiesList.Count = 0 Then
                ' Fixed fallback so the form still offers purities when the purity master is
                ' missing or has no usable rows.
                For Each p In {"22", "21", "20", "18", "14", "9"}
                    PuritiesList.Add(p)
                Next
            End If
            Return
        End If

        ' Single quotes are doubled for the DataTable.Select expression, so a category named KID'S
        ' RINGS is searched as 'KID''S RINGS' instead of breaking the filter.
        Dim catRows = CategoriesTable.Select(String.Format("CategoryName = '{0}'", BillCategory.Replace("'", "''")))
        If catRows.Length > 0 Then
            ' If duplicate names were imported into CategoriesTable, the first matching row
            ' decides.
            Dim catRow = catRows(0)
            ' Set diamond visibility based on IsDiamond column or name
            Dim isDiamond As Boolean = (catRow.Table.Columns.Contains("IsDiamond") AndAlso Not IsDBNull(catRow("IsDiamond")) AndAlso Convert.ToBoolean(catRow("IsDiamond"))) OrElse BillCategory.ToUpper().Contains("DIAMOND")
            IsDiamondVisible = isDiamond

            ' Set alloy visibility if category has add weight enabled
            IsAlloyVisible = If(catRow.Table.Columns.Contains("AllowAddWeight") AndAlso Not IsDBNull(catRow("AllowAddWeight")), Convert.ToBoolean(catRow("AllowAddWeight")), False)

            PuritiesList.Clear()
            If PuritiesTable IsNot Nothing Then
                ' Per spec: Purities are listed from the Purity table based on the selected Category's Metal type
                ' Sort DESC (values in percentage, displayed as-is)
                Dim metalId = If(IsDBNull(catRow("MetalId")), 0, Convert.ToInt32(catRow("MetalId")))
                If metalId > 0 Then
                    Dim filtered = PuritiesTable.Select(String.Format("MetalId = {0}", metalId), "Fineness DESC")
                    For Each pr In filtered
                        Dim kStr = Convert.ToDecimal(pr("Karat")).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
                        If kStr <> "0" AndAlso Not PuritiesList.Contains(kStr) Then PuritiesList.Add(kStr)
                    Next
                End If
            End If
            ' Reached when the metal had no non-zero karats, MetalId was missing, or PuritiesTable
            ' was Nothing. For example, 'SILVER ARTICLES' with no MetalName picks SILVER, and any
            ' name without SILVER or PLATINUM in it defaults to GOLD.
            If PuritiesList.Count = 0 Then
                ' Fallback: if no purities linked to this category's metal ID,
                ' try matching by MetalName from the Category
                ' then try matching metal name from category name
                Dim metalName As String = If(catRow.Table.Columns.Contains("MetalName") AndAlso Not IsDBNull(catRow("MetalName")), Convert.ToString(catRow("MetalName")), "")
                If String.IsNullOrEmpty(metalName) Then
                    ' Last resort: extract metal name from category name
                    If BillCategory.ToUpper().Contains("SILVER") Then
                        metalName = "SILVER"
                    ElseIf BillCategory.ToUpper().Contains("PLATINUM") Then
                        metalName = "PLATINUM"
                    Else
                        metalName = "GOLD"
                    End If
                End If
                ' Whatever DataCache returns is appended as it is, skipping duplicates. If it
                ' returns an empty list, PuritiesList stays empty on this path.
                Dim filteredPurities = DataCache.GetPuritiesByMetal(metalName)
                For Each p In filteredPurities
                    If Not PuritiesList.Contains(p) Then PuritiesList.Add(p)
                Next
            End If
        Else
            ' Category not found in the master
            IsDiamondVisible = BillCategory.ToUpper().Contains("DIAMOND")
            ' This is the case of a category absent from CategoriesTable, such as one filtered out
            ' as OLD or inactive, or one supplied by a voucher. Diamond visibility follows the
            ' name only, and alloy is always off.
            IsAlloyVisible = False
            PuritiesList.Clear()
            If PuritiesTable IsNot Nothing Then
                ' Fallback: show all non-zero metal karats sorted DESC
                For Each pr In PuritiesTable.Select("MetalId = 1", "Fineness DESC")
                    Dim kStr = Convert.ToDecimal(pr("Karat")).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
                    If kStr <> "0" AndAlso Not PuritiesList.Contains(kStr) Then PuritiesList.Add(kStr)
                Next
            End If
            If PuritiesList.Count = 0 Then
                For Each p In {"22", "21", "20", "18", "14", "9"}
                    PuritiesList.Add(p)
                Next
            End If
        End If
    End Sub

    Private _receiptType As String = "From Approval"
    Public Property ReceiptType As String
        Get
            Return _receiptType
        End Get
        Set(value As String)
            ' A real change runs OnReceiptTypeChanged, which may rewrite BillCategory and so reset
            ' the grid, and then refreshes totals. Loaders that must avoid this write _receiptType
            ' directly and raise the change themselves.
            If SetProperty(_receiptType, value, "ReceiptType") Then
                OnReceiptTypeChanged(value)
                UpdateTotals()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Adjusts BillCategory to suit the receipt type, but only when the current category is empty
    ''' or a raw-metal one. Job work needs STANDARD, MELTED or OLD, melting needs OLD, and refining
    ''' needs MELTED; a specific jewellery category is never overridden. The type is matched by
    ''' substring after upper-casing, checking job work/process/making first, then melting, then
    ''' refining.
    ''' </summary>
    Private Sub OnReceiptTypeChanged(newType As String)
        If String.IsNullOrWhiteSpace(newType) Then Return
        Dim val As String = newType.Trim().ToUpper()

        If val.Contains("JOB WORK") OrElse val.Contains("PROCESS") OrElse val.Contains("MAKING") Then
            If String.IsNullOrWhiteSpace(BillCategory) OrElse BillCategory.ToUpper().Contains("STANDARD") OrElse BillCategory.ToUpper().Contains("MELTED") OrElse BillCategory.ToUpper().Contains("OLD") Then
                ' Check if there are diamonds explicitly or in nested rows
                If If(SummaryRows IsNot Nothing AndAlso SummaryRows.Any(Function(r) r.Dct > 0 OrElse r.Dno > 0), True, TotalDct > 0) Then
                    ' Assigned through the setter, so a changed category clears the grid (unless a
                    ' voucher is loading) and rebuilds the number preview.
                    BillCategory = "DIAMOND JEWELLERY"
                ElseIf BillCategory.ToUpper().Contains("SILVER") Then
                    BillCategory = "SILVER JEWELLERY"
                Else
                    BillCategory = "GOLD JEWELLERY"
                End If
            End If
        ElseIf val.Contains("MELTING") Then
            If String.IsNullOrWhiteSpace(BillCategory) OrElse BillCategory.ToUpper().Contains("OLD") Then
                BillCategory = "MELTED GOLD"
            End If
        ElseIf val.Contains("REFINING") Then
            If String.IsNullOrWhiteSpace(BillCategory) OrElse BillCategory.ToUpper().Contains("MELTED") Then
                BillCategory = "STANDARD GOLD"
            End If
        End If
    End Sub

    Private _purpose As String = "MAKING"
    Public Property Purpose As String
        Get
            Return _purpose
        End Get
        Set(value As String)
            SetProperty(_purpose, value, "Purpose")
        End Set
    End Property

#End Region

#Region "Supplier Properties"

    Private _selectedSupplier As SupplierItem
    Private _supplierName As String = ""
    Private _addressLine1 As String = ""
    Private _addressLine2 As String = ""
    Private _gstNumber As String = ""
    Public Property SupplierName As String
        Get
            Return _supplierName
        End Get
        Set(value As String)
            ' Typing a name equal to a supplier's Name, ignoring case, selects that supplier and
            ' fills the address fields. A name with no match is kept as free text and leaves
            ' SelectedSupplier unchanged. The IsNot check avoids reselecting the current supplier,
            ' and UpdateSupplierDetails writes _supplierName directly, so the two setters cannot
            ' call each other in a loop.
            If SetProperty(_supplierName, value, "SupplierName") Then
                If Not String.IsNullOrWhiteSpace(value) AndAlso SuppliersList IsNot Nothing Then
                    Dim matched = SuppliersList.FirstOrDefault(Function(s) s.Name.Equals(value, StringComparison.OrdinalIgnoreCase))
                    If matched IsNot Nothing AndAlso matched IsNot SelectedSupplier Then
                        SelectedSupplier = matched
                    End If
                End If
            End If
        End Set
    End Property

    Public Property AddressLine1 As String
        Get
            Return _addressLine1
        End Get
        Set(value As String)
            SetProperty(_addressLine1, value, "AddressLine1")
        End Set
    End Property

    Public Property AddressLine2 As String
        Get
            Return _addressLine2
        End Get
        Set(value As String)
            SetProperty(_addressLine2, value, "AddressLine2")
        End Set
    End Property

    Public Property GSTNumber As String
        Get
            Return _gstNumber
        End Get
        Set(value As String)
            SetProperty(_gstNumber, value, "GSTNumber")
        End Set
    End Property

    Private _post As String = ""
    Public Property Post As String
        Get
            Return _post
        End Get
        Set(value As String)
            SetProperty(_post, value, "Post")
        End Set
    End Property

    Private _pin As String = ""
    Public Property Pin As String
        Get
            Return _pin
        End Get
        Set(value As String)
            SetProperty(_pin, value, "Pin")
        End Set
    End Property

    Private _pan As String = ""
    Public Property PAN As String
        Get
            Return _pan
        End Get
        Set(value As String)
            SetProperty(_pan, value, "PAN")
        End Set
    End Property

    Private _district As String = ""
    Public Property District As String
        Get
            Return _district
        End Get
        Set(value As String)
            SetProperty(_district, value, "District")
        End Set
    End Property

    Private _state As String = ""
    Public Property State As String
        Get
            Return _state
        End Get
        Set(value As String)
            SetProperty(_state, value, "State")
        End Set
    End Property

    Public Property SelectedSupplier As SupplierItem
        Get
            Return _selectedSupplier
        End Get
        Set(value As SupplierItem)
            ' The supplier drives the address block, the branch part of the preview number and the
            ' party filter for pending vouchers, so all three are refreshed on a real change.
            ' LoadFromIssueVoucher writes _selectedSupplier directly and calls
            ' UpdateSupplierDetails itself.
            If SetProperty(_selectedSupplier, value, "SelectedSupplier") Then
                UpdateSupplierDetails()
                ' When supplier changes, auto generate document no
                If Not _isUserEnteredReceiptNo AndAlso Not _isLoadingVoucher Then
                    AutoGenerateDocumentNo()
                End If
                If Not _isLoadingVoucher Then
                    LoadPendingIssueVouchers()
                End If
            End If
        End Set
    End Property

#End Region

#Region "Issue Voucher Properties"

    Private _issueVoucherNo As String = ""
    Public Property IssueVoucherNo As String
        Get
            Return _issueVoucherNo
        End Get
        Set(value As String)
            ' Any non-blank new value is trimmed and loaded immediately. An unknown number changes
            ' nothing, because LoadFromIssueVoucher ignores an empty result. Blank values, and
            ' values set while a voucher is already loading, only store the text.
            If SetProperty(_issueVoucherNo, value, "IssueVoucherNo") Then
                ' Also raise the DeliveryCallanNo alias property
                OnPropertyChanged("DeliveryCallanNo")
                If Not String.IsNullOrWhiteSpace(value) AndAlso Not _isLoadingVoucher Then
                    LoadFromIssueVoucher(value.Trim())
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' LoadPendingIssueVouchers, LoadFromIssueVoucher and LoadTransactionForEdit write this field
    ''' directly. That re-links the selection without running the setter's voucher load.
    ''' </summary>
    Private _selectedIssueVoucher As PendingIssueVoucherItem
    Private _isLoadingVoucher As Boolean = False ' guard to prevent setter/IssueVoucherNo loops
    Public Property SelectedIssueVoucher As PendingIssueVoucherItem
        Get
            Return _selectedIssueVoucher
        End Get
        Set(value As PendingIssueVoucherItem)
            ' If we are already loading via typing in IssueVoucherNo, just update the combobox
            ' selection without triggering another load loop
            If _isLoadingVoucher Then
                SetProperty(_selectedIssueVoucher, value, "SelectedIssueVoucher")
                Return
            End If
            ' Choosing a voucher from the list copies its DocumentNo into _issueVoucherNo and
            ' loads it exactly once. Setting Nothing clears only the selection; IssueVoucherNo and
            ' the grid stay as they are. LoadIssueVoucherCommand covers reloading the item that is
            ' already selected.
            If SetProperty(_selectedIssueVoucher, value, "SelectedIssueVoucher") Then
                If value IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(value.DocumentNo) Then
                    ' Update IssueVoucherNo directly (bypass property setter to avoid loop)
                    _issueVoucherNo = value.DocumentNo
                    OnPropertyChanged("IssueVoucherNo")
                    LoadFromIssueVoucher(value.DocumentNo)
                End If
            End If
        End Set
    End Property

    Private _issuedGrossWt As Decimal = 0.0D
    Public Property IssuedGrossWt As Decimal
        Get
            Return _issuedGrossWt
        End Get
        Set(value As Decimal)
            ' LossWt is kept as IssuedGrossWt minus TotalGrossWt, and both setters recompute it.
            ' For example, issued 10.500 and received 10.200 give 0.300.
            If SetProperty(_issuedGrossWt, value, "IssuedGrossWt") Then
                CalculateLossWeight()
            End If
        End Set
    End Property

    Private _issuedNetWt As Decimal = 0.0D
    ''' <summary>
    ''' Stored and saved with the receipt, but not used in the loss calculation.
    ''' </summary>
    Public Property IssuedNetWt As Decimal
        Get
            Return _issuedNetWt
        End Get
        Set(value As Decimal)
            SetProperty(_issuedNetWt, value, "IssuedNetWt")
        End Set
    End Property

    Private _lossWt As Decimal = 0.0D
    ''' <summary>
    ''' Has a public setter, but UpdateTotals and both gross-weight setters overwrite it from the
    ''' weights, so any value written directly lasts only until the next recompute.
    ''' </summary>
    Public Property LossWt As Decimal
        Get
            Return _lossWt
        End Get
        Set(value As Decimal)
            SetProperty(_lossWt, value, "LossWt")
        End Set
    End Property

    Private _remarks As String = ""
    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            SetProperty(_remarks, value, "Remarks")
        End Set
    End Property

    Private _transportMode As String = "Road"
    Public Property TransportMode As String
        Get
            Return _transportMode
        End Get
        Set(value As String)
            SetProperty(_transportMode, value, "TransportMode")
        End Set
    End Property

    Private _transporterName As String = ""
    Public Property TransporterName As String
        Get
            Return _transporterName
        End Get
        Set(value As String)
            SetProperty(_transporterName, value, "TransporterName")
        End Set
    End Property

    Private _transporterGstin As String = ""
    Public Property TransporterGstin As String
        Get
            Return _transporterGstin
        End Get
        Set(value As String)
            SetProperty(_transporterGstin, value, "TransporterGstin")
        End Set
    End Property

    Private _vehicleNumber As String = ""
    Public Property VehicleNumber As String
        Get
            Return _vehicleNumber
        End Get
        Set(value As String)
            SetProperty(_vehicleNumber, value, "VehicleNumber")
        End Set
    End Property

    Private _lrNo As String = ""
    Public Property LrNo As String
        Get
            Return _lrNo
        End Get
        Set(value As String)
            SetProperty(_lrNo, value, "LrNo")
        End Set
    End Property

    Private _billingAddress As String = ""
    ''' <summary>
    ''' UpdateSupplierDetails fills this from the supplier. Voucher or recalled values overwrite it
    ''' when they are applied afterwards.
    ''' </summary>
    Public Property BillingAddress As String
        Get
            Return _billingAddress
        End Get
        Set(value As String)
            SetProperty(_billingAddress, value, "BillingAddress")
        End Set
    End Property

    Private _billingGstin As String = ""
    Public Property BillingGstin As String
        Get
            Return _billingGstin
        End Get
        Set(value As String)
            SetProperty(_billingGstin, value, "BillingGstin")
        End Set
    End Property

#End Region

#Region "Calculation Properties"

    ''' <summary>
    ''' Footer sums that only UpdateTotals writes. The Total* proxy properties further down read
    ''' these same fields.
    ''' </summary>
    Private _itemsTotalUnit As Integer = 0
    Private _itemsTotalGrwt As Decimal = 0.0D
    Private _itemsTotalStwt As Decimal = 0.0D
    Private _itemsTotalDno As Decimal = 0.0D
    Private _itemsTotalDct As Decimal = 0.0D
    Private _itemsTotalAdwt As Decimal = 0.0D
    Private _itemsTotalNtwt As Decimal = 0.0D
    Private _itemsTotalSchg As Decimal = 0.0D
    Private _itemsTotalDchg As Decimal = 0.0D
    Private _itemsTotalMchg As Decimal = 0.0D
    Private _itemsTotalMtlCost As Decimal = 0.0D
    Private _itemsTotalValue As Decimal = 0.0D
    Private _itemsTotalOthChg As Decimal = 0.0D

    ' --- Line-items grid totals (footer row bindings) - all synced to UpdateTotals ---
    Public Property ItemsTotalUnit As Integer
        Get
            Return _itemsTotalUnit
        End Get
        Set(value As Integer)
            SetProperty(_itemsTotalUnit, value, "ItemsTotalUnit")
        End Set
    End Property

    Public Property ItemsTotalGrwt As Decimal
        Get
            Return _itemsTotalGrwt
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalGrwt, value, "ItemsTotalGrwt")
        End Set
    End Property

    Public Property ItemsTotalStwt As Decimal
        Get
            Return _itemsTotalStwt
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalStwt, value, "ItemsTotalStwt")
        End Set
    End Property

    Public Property ItemsTotalDno As Decimal
        Get
            Return _itemsTotalDno
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalDno, value, "ItemsTotalDno")
        End Set
    End Property

    Public Property ItemsTotalDct As Decimal
        Get
            Return _itemsTotalDct
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalDct, value, "ItemsTotalDct")
        End Set
    End Property

    Public Property ItemsTotalAdwt As Decimal
        Get
            Return _itemsTotalAdwt
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalAdwt, value, "ItemsTotalAdwt")
        End Set
    End Property

    Public Property ItemsTotalNtwt As Decimal
        Get
            Return _itemsTotalNtwt
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalNtwt, value, "ItemsTotalNtwt")
        End Set
    End Property

    Public Property ItemsTotalSchg As Decimal
        Get
            Return _itemsTotalSchg
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalSchg, value, "ItemsTotalSchg")
        End Set
    End Property

    Public Property ItemsTotalDchg As Decimal
        Get
            Return _itemsTotalDchg
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalDchg, value, "ItemsTotalDchg")
        End Set
    End Property

    Public Property ItemsTotalMchg As Decimal
        Get
            Return _itemsTotalMchg
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalMchg, value, "ItemsTotalMchg")
        End Set
    End Property

    Public Property ItemsTotalMtlCost As Decimal
        Get
            Return _itemsTotalMtlCost
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalMtlCost, value, "ItemsTotalMtlCost")
        End Set
    End Property

    Public Property ItemsTotalValue As Decimal
        Get
            Return _itemsTotalValue
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalValue, value, "ItemsTotalValue")
        End Set
    End Property

    Public Property ItemsTotalOthChg As Decimal
        Get
            Return _itemsTotalOthChg
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalOthChg, value, "ItemsTotalOthChg")
        End Set
    End Property

    ''' <summary>
    ''' Header totals. The five weight totals copy the item sums, and the money fields are derived
    ''' in UpdateTotals from item and service values.
    ''' </summary>
    Private _totalGrossWt As Decimal = 0.0D
    Private _totalStWt As Decimal = 0.0D
    Private _totalDct As Decimal = 0.0D
    Private _totalAdWt As Decimal = 0.0D
    Private _totalNetWt As Decimal = 0.0D
    Private _totalPure As Decimal = 0.0D
    Private _totalAchg As Decimal = 0.0D
    Private _approximateValue As Decimal = 0.0D
    Private _taxableValue As Decimal = 0.0D
    Private _cgstAmount As Decimal = 0.0D
    Private _sgstAmount As Decimal = 0.0D
    Private _igstAmount As Decimal = 0.0D
    Private _totalValue As Decimal = 0.0D
    Private _totalAmount As Decimal = 0.0D
    Private _roundOff As Decimal = 0.0D
    Private _netAmount As Decimal = 0.0D

    ' --- Footer/synced bindings used in the View ---
    Public Property TotalPure As Decimal
        Get
            Return _totalPure
        End Get
        Set(value As Decimal)
            SetProperty(_totalPure, value, "TotalPure")
        End Set
    End Property

    Public Property TotalAchg As Decimal
        Get
            Return _totalAchg
        End Get
        Set(value As Decimal)
            SetProperty(_totalAchg, value, "TotalAchg")
        End Set
    End Property

    ' Proxy properties for the special categories grid
    Public Property TotalQty As Integer
        Get
            ' Reads the ItemsTotalUnit field. Writing goes through ItemsTotalUnit and then raises
            ' TotalQty, because ItemsTotalUnit's notification names only itself. UpdateTotals
            ' raises TotalQty by hand for the same reason.
            Return _itemsTotalUnit
        End Get
        Set(value As Integer)
            ItemsTotalUnit = value
            OnPropertyChanged("TotalQty")
        End Set
    End Property

    Public Property TotalGrwt As Decimal
        Get
            Return _itemsTotalGrwt
        End Get
        Set(value As Decimal)
            ItemsTotalGrwt = value
            OnPropertyChanged("TotalGrwt")
        End Set
    End Property

    ' Map TotalDwt to ItemsTotalDct for consistency with current models
    Public Property TotalDwt As Decimal
        Get
            ' Reads the Dct sum, so this binding shows the same figure as ItemsTotalDct.
            Return _itemsTotalDct
        End Get
        Set(value As Decimal)
            ItemsTotalDct = value
            OnPropertyChanged("TotalDwt")
        End Set
    End Property

    Public Property TotalSchg As Decimal
        Get
            Return _itemsTotalSchg
        End Get
        Set(value As Decimal)
            ItemsTotalSchg = value
            OnPropertyChanged("TotalSchg")
        End Set
    End Property

    Public Property TotalDchg As Decimal
        Get
            Return _itemsTotalDchg
        End Get
        Set(value As Decimal)
            ItemsTotalDchg = value
            OnPropertyChanged("TotalDchg")
        End Set
    End Property

    Public Property TotalMchg As Decimal
        Get
            Return _itemsTotalMchg
        End Get
        Set(value As Decimal)
            ItemsTotalMchg = value
            OnPropertyChanged("TotalMchg")
        End Set
    End Property

    Public Property TotalMtlCost As Decimal
        Get
            Return _itemsTotalMtlCost
        End Get
        Set(value As Decimal)
            ItemsTotalMtlCost = value
            OnPropertyChanged("TotalMtlCost")
        End Set
    End Property

    ' TotalValue holds the grand total; the summary grid uses TotalRowAmount (ItemsTotalValue)
    Public Property TotalValue As Decimal
        Get
            Return _totalValue
        End Get
        Set(value As Decimal)
            SetProperty(_totalValue, value, "TotalValue")
        End Set
    End Property

    Public Property TotalRowAmount As Decimal
        Get
            Return _itemsTotalValue
        End Get
        Set(value As Decimal)
            ItemsTotalValue = value
            OnPropertyChanged("TotalRowAmount")
        End Set
    End Property

    Public Property TotalGrossWt As Decimal
        Get
            Return _totalGrossWt
        End Get
        Set(value As Decimal)
            If SetProperty(_totalGrossWt, value, "TotalGrossWt") Then
                CalculateLossWeight()
            End If
        End Set
    End Property

    Public Property TotalStWt As Decimal
        Get
            Return _totalStWt
        End Get
        Set(value As Decimal)
            SetProperty(_totalStWt, value, "TotalStWt")
        End Set
    End Property

    Public Property TotalDct As Decimal
        Get
            Return _totalDct
        End Get
        Set(value As Decimal)
            SetProperty(_totalDct, value, "TotalDct")
        End Set
    End Property

    Public Property TotalAdWt As Decimal
        Get
            Return _totalAdWt
        End Get
        Set(value As Decimal)
            SetProperty(_totalAdWt, value, "TotalAdWt")
        End Set
    End Property

    Public Property TotalNetWt As Decimal
        Get
            Return _totalNetWt
        End Get
        Set(value As Decimal)
            SetProperty(_totalNetWt, value, "TotalNetWt")
        End Set
    End Property

    ''' <summary>Retail / approximate value</summary>
    Public Property ApproximateValue As Decimal
        Get
            ' UpdateTotals sets this to the item TotalValue sum plus the service ServiceValue sum.
            ' TaxableValue, TotalValue and TotalAmount receive the same figure.
            Return _approximateValue
        End Get
        Set(value As Decimal)
            SetProperty(_approximateValue, value, "ApproximateValue")
        End Set
    End Property

    Public Property TaxableValue As Decimal
        Get
            Return _taxableValue
        End Get
        Set(value As Decimal)
            SetProperty(_taxableValue, value, "TaxableValue")
        End Set
    End Property

    Public Property CGSTAmount As Decimal
        Get
            Return _cgstAmount
        End Get
        Set(value As Decimal)
            SetProperty(_cgstAmount, value, "CGSTAmount")
        End Set
    End Property

    Public Property SGSTAmount As Decimal
        Get
            Return _sgstAmount
        End Get
        Set(value As Decimal)
            SetProperty(_sgstAmount, value, "SGSTAmount")
        End Set
    End Property

    Public Property IGSTAmount As Decimal
        Get
            Return _igstAmount
        End Get
        Set(value As Decimal)
            SetProperty(_igstAmount, value, "IGSTAmount")
        End Set
    End Property

    Public Property TotalAmount As Decimal
        Get
            Return _totalAmount
        End Get
        Set(value As Decimal)
            SetProperty(_totalAmount, value, "TotalAmount")
        End Set
    End Property

    Public Property RoundOff As Decimal
        Get
            Return _roundOff
        End Get
        Set(value As Decimal)
            SetProperty(_roundOff, value, "RoundOff")
        End Set
    End Property

    Public Property NetAmount As Decimal
        Get
            Return _netAmount
        End Get
        Set(value As Decimal)
            SetProperty(_netAmount, value, "NetAmount")
        End Set
    End Property

    Public ReadOnly Property CGSTLabel As String
        Get
            ' The three labels are constant captions and are not computed from any amount in this
            ' class.
            Return "CGST @ 1.50%"
        End Get
    End Property

    Public ReadOnly Property SGSTLabel As String
        Get
            Return "SGST @ 1.50%"
        End Get
    End Property

    Public ReadOnly Property IGSTLabel As String
        Get
            Return "IGST @ 3.00%"
        End Get
    End Property

    Private _isLocalSupplier As Boolean = True
    ''' <summary>
    ''' UpdateSupplierDetails sets this to True when the supplier's State is KERALA (trimmed, any
    ''' case), and also when no supplier is selected. A supplier with a blank State counts as not
    ''' local.
    ''' </summary>
    Public Property IsLocalSupplier As Boolean
        Get
            Return _isLocalSupplier
        End Get
        Set(value As Boolean)
            SetProperty(_isLocalSupplier, value, "IsLocalSupplier")
        End Set
    End Property

#End Region

#Region "summary grid"

    Private _selectedSummaryRow As ReceiptSummaryRowViewModel
    ''' <summary>
    ''' AddSummaryRow sets this to the new row, and RemoveSummaryRow resets it. Called without a
    ''' parameter, RemoveSummaryRow deletes this row.
    ''' </summary>
    Public Property SelectedSummaryRow As ReceiptSummaryRowViewModel
        Get
            Return _selectedSummaryRow
        End Get
        Set(value As ReceiptSummaryRowViewModel)
            SetProperty(_selectedSummaryRow, value, "SelectedSummaryRow")
        End Set
    End Property

    ''' <summary>
    ''' The constructor replaces this initializer instance before attaching its CollectionChanged
    ''' handler.
    ''' </summary>
    Private _serviceRows As ObservableCollection(Of ReceiptServiceRowViewModel) = New ObservableCollection(Of ReceiptServiceRowViewModel)()
    Public Property ServiceRows As ObservableCollection(Of ReceiptServiceRowViewModel)
        Get
            Return _serviceRows
        End Get
        Set(value As ObservableCollection(Of ReceiptServiceRowViewModel))
            SetProperty(_serviceRows, value, "ServiceRows")
        End Set
    End Property

    Private _servicesList As ObservableCollection(Of String)
    ''' <summary>
    ''' Holds the names of services whose ServiceType is PURCHASE, BOTH or blank, filled by
    ''' LoadMasterData.
    ''' </summary>
    Public Property ServicesList As ObservableCollection(Of String)
        Get
            Return _servicesList
        End Get
        Set(value As ObservableCollection(Of String))
            SetProperty(_servicesList, value, "ServicesList")
        End Set
    End Property

    ''' <summary>
    ''' Taken from DataCache, else the fourth table of GET_MASTER_DATA, else the SERVICE settings
    ''' query. An empty cached table counts as missing.
    ''' </summary>
    Public Property ServicesTable As DataTable

    Private _servicesTotalValue As Decimal = 0.0D
    ''' <summary>
    ''' Sum of ServiceValue across service rows, before any service GST.
    ''' </summary>
    Public Property ServicesTotalValue As Decimal
        Get
            Return _servicesTotalValue
        End Get
        Set(value As Decimal)
            SetProperty(_servicesTotalValue, value, "ServicesTotalValue")
        End Set
    End Property

#End Region

#Region "Load Methods"

    ''' <summary>
    ''' Builds SupplierItem objects from the first source whose rows have an AcName column. It tries
    ''' DataCache, then GET_SUPPLIERS through the receipt procedure, then the same through the
    ''' purchase procedure. Column names differ between sources, so each field is read defensively,
    ''' with alternatives tried in order. The finished list replaces SuppliersList in one
    ''' assignment; on error a message is shown and the previous list stays.
    ''' </summary>
    Private Sub LoadSuppliers()
        Try
            Dim list As New List(Of SupplierItem)
            Dim dt As DataTable = DataCache.SuppliersTable

            ' Each fallback runs only when the previous result is missing, lacks AcName or has no
            ' rows.
            If dt Is Nothing OrElse Not dt.Columns.Contains("AcName") OrElse dt.Rows.Count = 0 Then
                dt = DBHelper.ExecuteReceiptGeneral("GET_SUPPLIERS", Nothing)
            End If
            If dt Is Nothing OrElse Not dt.Columns.Contains("AcName") OrElse dt.Rows.Count = 0 Then
                dt = DBHelper.ExecutePurchaseGen("GET_SUPPLIERS", Nothing)
            End If

            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    Dim name As String = If(dt.Columns.Contains("AcName") AndAlso Not IsDBNull(row("AcName")), Convert.ToString(row("AcName")), "")
                    ' Blank names are skipped, and so is any name containing CASH in any case,
                    ' such as 'Cash Sales' or 'PETTY CASH A/C'.
                    If String.IsNullOrWhiteSpace(name) OrElse name.ToUpper().Contains("CASH") Then Continue For
                    ' Rows are filtered by LedgerType only when the column exists and holds a
                    ' value, so a null LedgerType lets the row through.
                    If dt.Columns.Contains("LedgerType") AndAlso Not IsDBNull(row("LedgerType")) Then
                        Dim ledType = row("LedgerType").ToString().Trim().ToUpper()
                        ' STRICT: Only include Supplier / Karigar / Internal party types.
                        ' Comparison is case-insensitive and ignores surrounding spaces.
                        If ledType <> "SUPPLIER" AndAlso ledType <> "KARIGAR" AndAlso ledType <> "INTERNAL" Then
                            Continue For
                        End If
                    End If
                    Dim code As String = If(dt.Columns.Contains("AcCode") AndAlso Not IsDBNull(row("AcCode")), Convert.ToString(row("AcCode")), "")
                    Dim branchId As Integer? = If(dt.Columns.Contains("BranchId") AndAlso Not IsDBNull(row("BranchId")), New Integer?(Convert.ToInt32(row("BranchId"))), Nothing)
                    Dim email As String = If(dt.Columns.Contains("Email") AndAlso Not IsDBNull(row("Email")), Convert.ToString(row("Email")), "")
                    Dim mobile As String = ""
                    ' The first present, non-null column wins, in the order Mobile, Phone,
                    ' Mobile1, Phone1. An empty string in an earlier column still beats a filled
                    ' later one, because only DBNull is checked.
                    If dt.Columns.Contains("Mobile") AndAlso Not IsDBNull(row("Mobile")) Then
                        mobile = Convert.ToString(row("Mobile"))
                    ElseIf dt.Columns.Contains("Phone") AndAlso Not IsDBNull(row("Phone")) Then
                        mobile = Convert.ToString(row("Phone"))
                    ElseIf dt.Columns.Contains("Mobile1") AndAlso Not IsDBNull(row("Mobile1")) Then
                        mobile = Convert.ToString(row("Mobile1"))
                    ElseIf dt.Columns.Contains("Phone1") AndAlso Not IsDBNull(row("Phone1")) Then
                        mobile = Convert.ToString(row("Phone1"))
                    End If

                    Dim gst As String = ""
                    If dt.Columns.Contains("GSTIN") AndAlso Not IsDBNull(row("GSTIN")) Then
                        gst = Convert.ToString(row("GSTIN"))
                    ElseIf dt.Columns.Contains("GstNo") AndAlso Not IsDBNull(row("GstNo")) Then
                        gst = Convert.ToString(row("GstNo"))
                    End If
                    Dim a1 As String = If(dt.Columns.Contains("Address1") AndAlso Not IsDBNull(row("Address1")), Convert.ToString(row("Address1")), "")
                    Dim a2 As String = If(dt.Columns.Contains("Address2") AndAlso Not IsDBNull(row("Address2")), Convert.ToString(row("Address2")), "")
                    Dim a3 As String = If(dt.Columns.Contains("Address3") AndAlso Not IsDBNull(row("Address3")), Convert.ToString(row("Address3")), "")
                    Dim postText As String = If(dt.Columns.Contains("Post") AndAlso Not IsDBNull(row("Post")), Convert.ToString(row("Post")), "")
                    Dim pinText As String = If(dt.Columns.Contains("Pin") AndAlso Not IsDBNull(row("Pin")), Convert.ToString(row("Pin")), "")
                    Dim dist As String = If(dt.Columns.Contains("District") AndAlso Not IsDBNull(row("District")), Convert.ToString(row("District")), "")
                    Dim st As String = If(dt.Columns.Contains("State") AndAlso Not IsDBNull(row("State")), Convert.ToString(row("State")), "")
                    Dim scString As String = If(dt.Columns.Contains("StateCode") AndAlso Not IsDBNull(row("StateCode")), Convert.ToString(row("StateCode")), "")
                    Dim panText As String = ""
                    If dt.Columns.Contains("PAN") AndAlso Not IsDBNull(row("PAN")) Then
                        panText = Convert.ToString(row("PAN"))
                    ElseIf dt.Columns.Contains("PanNo") AndAlso Not IsDBNull(row("PanNo")) Then
                        panText = Convert.ToString(row("PanNo"))
                    End If

                    list.Add(New SupplierItem(code, branchId, name, email, mobile, gst, a1, a2, a3, postText, pinText, dist, st, scString, 0D, 0D, panText))
                Next
            End If

            ' Assigned through the property so the view is told the list changed.
            SuppliersList = list
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading suppliers: " & ex.Message, MsgBoxStyle.Exclamation, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Loads purities, categories, metals, items, makes and services. Any failure outside the
    ''' service block stops the rest and shows a message.
    ''' </summary>
    Private Sub LoadMasterData()
        Try
            PuritiesTable = DataCache.PuritiesTable
            ' PuritiesTable must be ready before BillCategory is assigned further down, because
            ' the category setter rebuilds PuritiesList from it.
            If PuritiesTable Is Nothing Then PuritiesTable = DBHelper.ExecuteSettingsAdvanced("PURITY", "SELECT", Nothing)

            Dim catTable As DataTable = DataCache.CategoriesTable
            If catTable Is Nothing Then catTable = DBHelper.ExecuteSettingsAdvanced("CATEGORY", "SELECT", Nothing)

            If catTable IsNot Nothing Then
                ' Clone so CategoriesTable is a proper typed/shaped copy of the master
                CategoriesTable = catTable.Clone()
                CategoriesList.Clear()
                ItemsList.Clear()
                For Each row As DataRow In catTable.Rows
                    ' Missing or null AllowPurchase and IsActive count as True, and a missing
                    ' CategoryType counts as NEW, so a sparse master still lists every category.
                    Dim allowPurchase As Boolean = If(catTable.Columns.Contains("AllowPurchase") AndAlso Not IsDBNull(row("AllowPurchase")), Convert.ToBoolean(row("AllowPurchase")), True)
                    Dim isActive As Boolean = If(catTable.Columns.Contains("IsActive") AndAlso Not IsDBNull(row("IsActive")), Convert.ToBoolean(row("IsActive")), True)
                    If allowPurchase AndAlso isActive Then
                        Dim catType As String = If(catTable.Columns.Contains("CategoryType") AndAlso Not IsDBNull(row("CategoryType")), row("CategoryType").ToString().ToUpper(), "NEW")
                        ' STRICT FILTER: Exclude OLD category types from Receipt Entry.
                        ' Old Jewellery must only appear in the Old Purchase Entry screen.
                        If catType = "OLD" Then
                            Continue For
                        End If
                        Dim name As String = row("CategoryName").ToString()
                        CategoriesTable.ImportRow(row)
                        If Not CategoriesList.Contains(name) Then CategoriesList.Add(name)
                        If Not ItemsList.Contains(name) Then ItemsList.Add(name)
                    End If
                Next
            End If

            ' Picks the first category when none is set or the current one was filtered out; the
            ' setter then updates purities, rows and the number preview. Otherwise
            ' UpdateCategorySettings is called directly, because reassigning an unchanged value
            ' would not run the setter.
            If CategoriesList.Count > 0 AndAlso (String.IsNullOrEmpty(BillCategory) OrElse Not CategoriesList.Contains(BillCategory)) Then
                BillCategory = CategoriesList(0)
            Else
                UpdateCategorySettings()
            End If

            ' GET_MASTER_DATA tables are read by position: metal names from the first, item names
            ' from the second, make names from the third, and services from the fourth when the
            ' cache has none.
            Dim metalDs = DBHelper.ExecuteReceiptGeneralDataSet("GET_MASTER_DATA", Nothing)
            MetalsList.Clear()
            If metalDs IsNot Nothing AndAlso metalDs.Tables.Count > 0 Then
                For Each r As DataRow In metalDs.Tables(0).Rows
                    MetalsList.Add(r("MetalName").ToString().Trim())
                Next
            End If

            ' From here on ItemsList holds only ItemName values from the second table. When that
            ' table is absent, the list is left empty.
            ItemsList.Clear()
            If metalDs IsNot Nothing AndAlso metalDs.Tables.Count > 1 Then
                For Each r As DataRow In metalDs.Tables(1).Rows
                    ItemsList.Add(r("ItemName").ToString().Trim())
                Next
            End If

            MakesList.Clear()
            If metalDs IsNot Nothing AndAlso metalDs.Tables.Count > 2 Then
                For Each r As DataRow In metalDs.Tables(2).Rows
                    MakesList.Add(r("MakeName").ToString().Trim())
                Next
            End If

            ' --- Load Services from DataCache ---
            Try
                ServicesTable = DataCache.ServicesTable
                If ServicesTable Is Nothing OrElse ServicesTable.Rows.Count = 0 Then
                    If metalDs IsNot Nothing AndAlso metalDs.Tables.Count > 3 Then
                        ServicesTable = metalDs.Tables(3)
                    Else
                        ServicesTable = DBHelper.ExecuteSettingsAdvanced("SERVICE", "SELECT", Nothing)
                    End If
                End If
                ServicesList.Clear()
                If ServicesTable IsNot Nothing AndAlso ServicesTable.Columns.Contains("ServiceName") Then
                    For Each r As DataRow In ServicesTable.Rows
                        ' Per spec: Services lookup shows only Purchase services (where ServiceType = 'Purchase' or 'Both')
                        Dim svcType As String = If(ServicesTable.Columns.Contains("ServiceType") AndAlso Not IsDBNull(r("ServiceType")), r("ServiceType").ToString().ToUpper(), "BOTH")
                        ' In Receipt, we show services intended for "Purchase" (which translates to Receipt)
                        If svcType = "PURCHASE" OrElse svcType = "BOTH" OrElse String.IsNullOrWhiteSpace(svcType) Then
                            ' Service names are trimmed and de-duplicated, and blank names are
                            ' skipped.
                            Dim svcName As String = If(ServicesTable.Columns.Contains("ServiceName") AndAlso Not IsDBNull(r("ServiceName")), r("ServiceName").ToString().Trim(), "")
                            If Not String.IsNullOrEmpty(svcName) AndAlso Not ServicesList.Contains(svcName) Then
                                ServicesList.Add(svcName)
                            End If
                        End If
                    Next
                End If
            Catch exSvc As Exception
                ' Ignore service loading errors to keep the page working
            End Try

            ' Reloads the receipt types after the masters. If the current type is not in the new
            ' list, this resets ReceiptType, and through it possibly BillCategory.
            LoadReceiptTypes()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading master data: " & ex.Message, MsgBoxStyle.Exclamation, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Fills ReceiptTypesList from GET_RECEIPT_LABELS, trimmed and without duplicates. It falls
    ''' back to a fixed list when the query fails or yields no usable label. Lookups are exact and
    ''' case-sensitive, so the current ReceiptType is replaced by the first label whenever that
    ''' exact spelling is missing; 'from approval' would be replaced, for example.
    ''' </summary>
    Public Sub LoadReceiptTypes()
        Try
            If ReceiptTypesList Is Nothing Then
                ReceiptTypesList = New ObservableCollection(Of String)()
            Else
                ReceiptTypesList.Clear()
            End If

            ' Use GET_RECEIPT_LABELS to fetch strictly "Receipt in the Name as: ..." entries
            Dim dt As DataTable = DBHelper.ExecuteSettingsAdvanced("ISSUE_TYPE", "GET_RECEIPT_LABELS", Nothing)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    ' The result needs a ReceiptLabel column. A missing column throws and is
                    ' caught, keeping any labels already added; the fallback list is used only if
                    ' none were added.
                    Dim label = row("ReceiptLabel").ToString().Trim()
                    If Not String.IsNullOrWhiteSpace(label) AndAlso Not ReceiptTypesList.Contains(label) Then
                        ReceiptTypesList.Add(label)
                    End If
                Next
            End If
        Catch ex As Exception
            ' Ignore
        End Try

        If ReceiptTypesList.Count = 0 Then
            For Each t In {"From Approval", "From Display Purpose", "From Hallmarking", "From Quality Verification", "From Rebarring/Polishing", "From Repairing", "From Testing", "Stock Transfer"}
                ReceiptTypesList.Add(t)
            Next
        End If

        If Not ReceiptTypesList.Contains(ReceiptType) AndAlso ReceiptTypesList.Count > 0 Then
            ' Goes through the setter, so OnReceiptTypeChanged and UpdateTotals run.
            ReceiptType = ReceiptTypesList(0)
        End If
    End Sub

#End Region

#Region "Issue Voucher & Auto-population"

    ''' <summary>
    ''' Queries pending issue vouchers with the selected supplier's AcCode (empty when none is
    ''' selected), an always-empty Category and the current _receiptId. It rebuilds
    ''' PendingIssueVouchers in place and re-links the previous selection by DocumentNo. Calls made
    ''' while a voucher loads return at once, and any failure is swallowed, which can leave the list
    ''' cleared or partly filled.
    ''' </summary>
    Public Sub LoadPendingIssueVouchers()
        If _isLoadingVoucher Then Return
        Try
            ' Preserve current selection
            Dim currentDocNo As String = If(SelectedIssueVoucher IsNot Nothing, SelectedIssueVoucher.DocumentNo, If(Not String.IsNullOrWhiteSpace(IssueVoucherNo), IssueVoucherNo, ""))

            Dim partyID As String = If(SelectedSupplier IsNot Nothing, SelectedSupplier.AcCode, "")
            Dim category As String = ""
            Dim ourId As Long = _receiptId
            Dim param = New With {.PartyID = partyID, .Category = category, .ReceiptID = ourId}
            Dim dt = DBHelper.ExecuteReceiptGeneral("GET_PENDING_ISSUE_VOUCHERS", param)
            Dim tmpList As New List(Of PendingIssueVoucherItem)()
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    ' IssueID, DocumentNo, TrDate, Category, PartyID, PartyName, TotGrwt and
                    ' TotNtwt must exist in the result, and a missing one throws. Purpose and
                    ' TotDct are optional and default to empty and zero.
                    tmpList.Add(New PendingIssueVoucherItem() With {
                        .IssueID = Convert.ToInt64(row("IssueID")),
                        .DocumentNo = row("DocumentNo").ToString(),
                        .TrDate = Convert.ToDateTime(row("TrDate")),
                        .Category = If(IsDBNull(row("Category")), "", row("Category").ToString()),
                        .PartyID = If(IsDBNull(row("PartyID")), "", row("PartyID").ToString()),
                        .PartyName = If(IsDBNull(row("PartyName")), "", row("PartyName").ToString()),
                        .TotalGrossWt = If(IsDBNull(row("TotGrwt")), 0D, Convert.ToDecimal(row("TotGrwt"))),
                        .TotalNetWt = If(IsDBNull(row("TotNtwt")), 0D, Convert.ToDecimal(row("TotNtwt"))),
                        .Purpose = If(row.Table.Columns.Contains("Purpose") AndAlso Not IsDBNull(row("Purpose")), row("Purpose").ToString(), ""),
                        .TotDct = If(row.Table.Columns.Contains("TotDct") AndAlso Not IsDBNull(row("TotDct")), Convert.ToDecimal(row("TotDct")), 0D)
                    })
                Next
            End If

            ' Refresh the ObservableCollection in-place
            PendingIssueVouchers.Clear()
            For Each item In tmpList
                PendingIssueVouchers.Add(item)
            Next
            ' Re-link selected item by DocumentNo (NOT via property setter to avoid loop)
            If Not String.IsNullOrWhiteSpace(currentDocNo) Then
                ' Matched ignoring case. The field is set directly because the
                ' SelectedIssueVoucher setter would start a full voucher load.
                Dim found = PendingIssueVouchers.FirstOrDefault(Function(p) p.DocumentNo.Equals(currentDocNo, StringComparison.OrdinalIgnoreCase))
                If found IsNot Nothing Then
                    _selectedIssueVoucher = found
                    OnPropertyChanged("SelectedIssueVoucher")
                End If
            End If
            ' Raised even though the collection instance did not change, so bindings on the
            ' property name also refresh.
            OnPropertyChanged("PendingIssueVouchers")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Loads a Issue Voucher by document number and auto-populates all header fields,
    ''' purpose, and items into the entry form.
    ''' NOTE: A guard flag _isLoadingVoucher prevents re-entrant calls when SelectedIssueVoucher
    ''' setter is triggered from within this method.
    ''' </summary>
    Public Sub LoadFromIssueVoucher(voucherNo As String)
        If String.IsNullOrWhiteSpace(voucherNo) Then Return
        If _isLoadingVoucher Then Return
        ' Set before any work, so every setter reached below skips document-number generation,
        ' pending-voucher refresh, grid reset and nested voucher loads. Finally clears it even
        ' when the load fails.
        _isLoadingVoucher = True
        Try
            Dim ds As DataSet = DBHelper.ExecuteReceiptGeneralDataSet("GET_ISSUE_VOUCHER_DETAILS", New With {.DocNo = voucherNo.Trim()})
            ' A missing voucher or an empty header table leaves the form exactly as it was, with
            ' no message.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim dt As DataTable = ds.Tables(0)
                Dim row As DataRow = dt.Rows(0)

                ' --- Purpose ---
                Dim issuePurpose As String = If(dt.Columns.Contains("Purpose") AndAlso Not IsDBNull(row("Purpose")), row("Purpose").ToString().Trim(), "")
                ' Purpose is taken from the voucher header first, then from the selected list
                ' item, then defaults to MAKING.
                If String.IsNullOrWhiteSpace(issuePurpose) AndAlso SelectedIssueVoucher IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SelectedIssueVoucher.Purpose) Then issuePurpose = SelectedIssueVoucher.Purpose
                If String.IsNullOrWhiteSpace(issuePurpose) Then issuePurpose = "MAKING"
                Me.Purpose = issuePurpose

                EnsureRulesLoaded()
                Dim matchedRule As DataRow = Nothing
                If _rulesTable IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(issuePurpose) Then
                    ' The first rule whose IssueLabel equals the purpose, ignoring case and the
                    ' label's surrounding spaces, supplies ReceiptLabel, RuleCode and
                    ' TransactionNature.
                    For Each rr As DataRow In _rulesTable.Rows
                        Dim l = If(IsDBNull(rr("IssueLabel")), "", rr("IssueLabel").ToString().Trim())
                        If l.Equals(issuePurpose, StringComparison.OrdinalIgnoreCase) Then
                            matchedRule = rr
                            Exit For
                        End If
                    Next
                End If

                ' Verify Receipt Type
                Dim rcLabel As String = ""
                If matchedRule IsNot Nothing AndAlso Not IsDBNull(matchedRule("ReceiptLabel")) Then
                    rcLabel = matchedRule("ReceiptLabel").ToString().Trim()
                End If

                ' Fallback if mapping is missing
                If String.IsNullOrWhiteSpace(rcLabel) Then
                    If issuePurpose.ToUpper().Contains("JOB WORK") OrElse issuePurpose.ToUpper().Contains("MAKING") Then
                        rcLabel = "FROM JOB WORK"
                    ElseIf issuePurpose.ToUpper().StartsWith("FOR ") Then
                        rcLabel = "FROM " & issuePurpose.Substring(4).Trim()
                    Else
                        rcLabel = "FROM " & issuePurpose
                    End If
                End If

                If Not String.IsNullOrWhiteSpace(rcLabel) Then
                    ' An unseen label is appended so the list can show it. The field is written
                    ' directly so OnReceiptTypeChanged cannot recategorise the bill in the middle
                    ' of the load.
                    If Not ReceiptTypesList.Contains(rcLabel) Then ReceiptTypesList.Add(rcLabel)
                    _receiptType = rcLabel
                    OnPropertyChanged("ReceiptType")
                End If

                ' --- Category Logic & Fallbacks ---
                Dim ruleCodeUpper As String = If(matchedRule IsNot Nothing AndAlso Not IsDBNull(matchedRule("RuleCode")), matchedRule("RuleCode").ToString().Trim().ToUpper(), "")
                Dim transNatureUpper As String = If(matchedRule IsNot Nothing AndAlso Not IsDBNull(matchedRule("TransactionNature")), matchedRule("TransactionNature").ToString().Trim().ToUpper(), "")
                ' Job work is recognised from the rule (INTERNAL_PROCESS or JOB_WORK_ISSUE), from
                ' the purpose text, or from the receipt label just set. A rule whose ReceiptLabel
                ' contains JOB WORK therefore also counts.
                Dim isJobWork As Boolean = (ruleCodeUpper = "INTERNAL_PROCESS" OrElse transNatureUpper = "JOB_WORK_ISSUE" OrElse issuePurpose.ToUpper().Contains("JOB WORK") OrElse issuePurpose.ToUpper().Contains("MAKING") OrElse ReceiptType.ToUpper().Contains("JOB WORK"))
                ' The category comes from the header's Category column, else its BillCategory
                ' column, else the selected list item below.
                Dim initialCategory As String = If(dt.Columns.Contains("Category") AndAlso Not IsDBNull(row("Category")), row("Category").ToString().Trim(), If(dt.Columns.Contains("BillCategory") AndAlso Not IsDBNull(row("BillCategory")), row("BillCategory").ToString().Trim(), ""))

                If String.IsNullOrWhiteSpace(initialCategory) AndAlso SelectedIssueVoucher IsNot Nothing Then
                    initialCategory = SelectedIssueVoucher.Category
                End If

                ' The bill category is chosen in this order: job work (DIAMOND, SILVER or GOLD
                ' JEWELLERY), then melting (MELTED GOLD), then refining (STANDARD GOLD), then the
                ' voucher's own category. If none applies, the current category stays.
                If isJobWork Then
                    Dim hasDiamond As Boolean = False
                    ' Diamonds are sought in the header TotDct, then in the list item's TotDct,
                    ' then in any item line with Dct or Dno above zero. The first hit stops the
                    ' search.
                    If dt.Columns.Contains("TotDct") AndAlso Not IsDBNull(row("TotDct")) AndAlso Convert.ToDecimal(row("TotDct")) > 0 Then hasDiamond = True
                    If Not hasDiamond AndAlso SelectedIssueVoucher IsNot Nothing AndAlso SelectedIssueVoucher.TotDct > 0 Then hasDiamond = True

                    If Not hasDiamond AndAlso ds.Tables.Count > 1 Then
                        For Each dr As DataRow In ds.Tables(1).Rows
                            If (dr.Table.Columns.Contains("Dct") AndAlso Not IsDBNull(dr("Dct")) AndAlso Convert.ToDecimal(dr("Dct")) > 0) OrElse (dr.Table.Columns.Contains("Dno") AndAlso Not IsDBNull(dr("Dno")) AndAlso Convert.ToDecimal(dr("Dno")) > 0) Then
                                hasDiamond = True
                                Exit For
                            End If
                        Next
                    End If
                    If hasDiamond Then
                        ' Written to the field, bypassing the setter's grid reset and number
                        ' generation. The notification and UpdateCategorySettings after the If
                        ' restore the dependent state.
                        _billCategory = "DIAMOND JEWELLERY"
                    ElseIf initialCategory.ToUpper().Contains("SILVER") Then
                        _billCategory = "SILVER JEWELLERY"
                    Else
                        _billCategory = "GOLD JEWELLERY"
                    End If
                ElseIf ruleCodeUpper = "MELTING" OrElse transNatureUpper = "MELTING" OrElse issuePurpose.ToUpper().Contains("MELTING") Then
                    _billCategory = "MELTED GOLD"
                ElseIf ruleCodeUpper = "REFINING" OrElse transNatureUpper = "REFINING" OrElse issuePurpose.ToUpper().Contains("REFINING") Then
                    _billCategory = "STANDARD GOLD"
                ElseIf Not String.IsNullOrWhiteSpace(initialCategory) Then
                    _billCategory = initialCategory
                End If

                OnPropertyChanged("BillCategory")
                UpdateCategorySettings()

                ' --- Party / Supplier ---
                Dim pCode As String = If(dt.Columns.Contains("PartyID") AndAlso Not IsDBNull(row("PartyID")), row("PartyID").ToString(), If(dt.Columns.Contains("SupplierId") AndAlso Not IsDBNull(row("SupplierId")), row("SupplierId").ToString(), ""))
                Dim pName As String = If(dt.Columns.Contains("PartyName") AndAlso Not IsDBNull(row("PartyName")), row("PartyName").ToString(), If(dt.Columns.Contains("SupplierName") AndAlso Not IsDBNull(row("SupplierName")), row("SupplierName").ToString(), ""))

                ' The list item's party name is used only together with its code, and only when
                ' the header gives no code.
                If String.IsNullOrWhiteSpace(pCode) AndAlso SelectedIssueVoucher IsNot Nothing Then
                    pCode = SelectedIssueVoucher.PartyID
                    pName = SelectedIssueVoucher.PartyName
                End If

                If Not String.IsNullOrWhiteSpace(pCode) Then
                    Dim foundSupplier As SupplierItem = Nothing
                    If SuppliersList IsNot Nothing Then
                        ' Takes the first supplier in list order whose AcCode or Name matches,
                        ' both ignoring case, so a name match earlier in the list wins over a code
                        ' match later in it.
                        foundSupplier = SuppliersList.FirstOrDefault(Function(s) s.AcCode.Equals(pCode, StringComparison.OrdinalIgnoreCase) OrElse s.Name.Equals(pName, StringComparison.OrdinalIgnoreCase))
                    End If
                    If foundSupplier IsNot Nothing Then
                        _selectedSupplier = foundSupplier
                    Else
                        ' An unknown party gets a minimal SupplierItem with branch 1 and the party
                        ' name, or the code when the name is blank, so the save still has a party.
                        _selectedSupplier = New SupplierItem(pCode, 1, If(Not String.IsNullOrWhiteSpace(pName), pName, pCode), "", "", "", "", "", "", "", "", "", "", "", 0D, 0D, "")
                    End If
                    OnPropertyChanged("SelectedSupplier")
                    ' UpdateSupplierDetails runs before the billing fields below, so the voucher's
                    ' BillingAddress and GSTIN, when present, overwrite the ones built from the
                    ' supplier.
                    UpdateSupplierDetails()
                End If

                ' Billing / transport details
                If dt.Columns.Contains("BillingAddress") AndAlso Not IsDBNull(row("BillingAddress")) Then BillingAddress = row("BillingAddress").ToString()
                If dt.Columns.Contains("BillingGSTIN") AndAlso Not IsDBNull(row("BillingGSTIN")) Then
                    BillingGstin = row("BillingGSTIN").ToString()
                ElseIf dt.Columns.Contains("Gstin") AndAlso Not IsDBNull(row("Gstin")) Then
                    BillingGstin = row("Gstin").ToString()
                End If
                If dt.Columns.Contains("TransportMode") AndAlso Not IsDBNull(row("TransportMode")) Then TransportMode = row("TransportMode").ToString()
                If dt.Columns.Contains("TransporterName") AndAlso Not IsDBNull(row("TransporterName")) Then TransporterName = row("TransporterName").ToString()
                If dt.Columns.Contains("VehicleNumber") AndAlso Not IsDBNull(row("VehicleNumber")) Then
                    VehicleNumber = row("VehicleNumber").ToString()
                ElseIf dt.Columns.Contains("VehicleNo") AndAlso Not IsDBNull(row("VehicleNo")) Then
                    VehicleNumber = row("VehicleNo").ToString()
                End If
                If dt.Columns.Contains("LRNo") AndAlso Not IsDBNull(row("LRNo")) Then
                    LrNo = row("LRNo").ToString()
                ElseIf dt.Columns.Contains("LrNo") AndAlso Not IsDBNull(row("LrNo")) Then
                    LrNo = row("LrNo").ToString()
                End If

                ' --- Items ---
                Dim items As DataTable = If(ds.Tables.Count > 1, ds.Tables(1), Nothing)
                ' Clearing triggers UpdateTotals through the collection handler, so the totals
                ' drop to zero before the rows are rebuilt.
                SummaryRows.Clear()

                Dim sumGrwt As Decimal = 0, sumNtwt As Decimal = 0, sumStwt As Decimal = 0, sumDno As Decimal = 0, sumDct As Decimal = 0, sumAdwt As Decimal = 0
                ' These are the issued sums across all item lines. They feed IssuedGrossWt and
                ' IssuedNetWt and, for job work, melting and refining, the single consolidated
                ' row.
                If items IsNot Nothing AndAlso items.Rows.Count > 0 Then
                    For Each ir As DataRow In items.Rows
                        If items.Columns.Contains("Grwt") AndAlso Not IsDBNull(ir("Grwt")) Then sumGrwt += Convert.ToDecimal(ir("Grwt"))
                        If items.Columns.Contains("Ntwt") AndAlso Not IsDBNull(ir("Ntwt")) Then sumNtwt += Convert.ToDecimal(ir("Ntwt"))
                        If items.Columns.Contains("Stwt") AndAlso Not IsDBNull(ir("Stwt")) Then sumStwt += Convert.ToDecimal(ir("Stwt"))
                        If items.Columns.Contains("Dno") AndAlso Not IsDBNull(ir("Dno")) Then sumDno += Convert.ToDecimal(ir("Dno"))
                        If items.Columns.Contains("Dct") AndAlso Not IsDBNull(ir("Dct")) Then sumDct += Convert.ToDecimal(ir("Dct"))
                        If items.Columns.Contains("Adwt") AndAlso Not IsDBNull(ir("Adwt")) Then sumAdwt += Convert.ToDecimal(ir("Adwt"))
                    Next
                End If

                ' TotalGrossWt is zero after the clear, so LossWt briefly equals the whole issued
                ' weight until UpdateTotals runs at the end.
                IssuedGrossWt = sumGrwt
                IssuedNetWt = sumNtwt

                If isJobWork Then
                    ' Job work collapses every issued line into one row under BillCategory. It
                    ' uses the first entry of PuritiesList, which is the highest fineness when
                    ' that list came from the purity table.
                    Dim summaryRow As New ReceiptSummaryRowViewModel(Me) With {
                        .SlNo = 1,
                        .Category = BillCategory,
                        .Purity = If(PuritiesList IsNot Nothing AndAlso PuritiesList.Count > 0, PuritiesList(0), "22"),
                        .Unit = 1,
                        .Grwt = sumGrwt, .Ntwt = sumNtwt,
                        .Stwt = sumStwt, .Dno = sumDno, .Dct = sumDct, .Adwt = sumAdwt
                    }
                    ' The Max caps equal the issued sums, so SaveEntry refuses a receipt whose
                    ' gross weight or unit count exceeds what was issued.
                    summaryRow.MaxUnit = summaryRow.Unit : summaryRow.MaxGrwt = summaryRow.Grwt : summaryRow.MaxStwt = summaryRow.Stwt
                    summaryRow.MaxDno = summaryRow.Dno : summaryRow.MaxDct = summaryRow.Dct : summaryRow.MaxAdwt = summaryRow.Adwt : summaryRow.MaxNtwt = summaryRow.Ntwt
                    summaryRow.IssuedGrwt = sumGrwt : summaryRow.IssuedNtwt = sumNtwt : summaryRow.IssuedStwt = sumStwt : summaryRow.IssuedDno = sumDno : summaryRow.IssuedDct = sumDct
                    summaryRow.UpdateTouchAndRateFromPurity()
                    summaryRow.Recalculate()
                    SummaryRows.Add(summaryRow)
                ElseIf ruleCodeUpper = "MELTING" OrElse transNatureUpper = "MELTING" OrElse issuePurpose.ToUpper().Contains("MELTING") Then
                    ' Melting and refining also collapse to one row, at purity 99.9, carrying only
                    ' gross and net weight.
                    Dim summaryRow As New ReceiptSummaryRowViewModel(Me) With {.SlNo = 1, .Category = "MELTED GOLD", .Purity = "99.9", .Unit = 1, .Grwt = sumGrwt, .Ntwt = sumNtwt}
                    summaryRow.MaxUnit = summaryRow.Unit : summaryRow.MaxGrwt = summaryRow.Grwt : summaryRow.MaxNtwt = summaryRow.Ntwt
                    summaryRow.IssuedGrwt = sumGrwt : summaryRow.IssuedNtwt = sumNtwt
                    summaryRow.UpdateTouchAndRateFromPurity() : summaryRow.Recalculate()
                    SummaryRows.Add(summaryRow)
                ElseIf ruleCodeUpper = "REFINING" OrElse transNatureUpper = "REFINING" OrElse issuePurpose.ToUpper().Contains("REFINING") Then
                    Dim summaryRow As New ReceiptSummaryRowViewModel(Me) With {.SlNo = 1, .Category = "STANDARD GOLD", .Purity = "99.9", .Unit = 1, .Grwt = sumGrwt, .Ntwt = sumNtwt}
                    summaryRow.MaxUnit = summaryRow.Unit : summaryRow.MaxGrwt = summaryRow.Grwt : summaryRow.MaxNtwt = summaryRow.Ntwt
                    summaryRow.IssuedGrwt = sumGrwt : summaryRow.IssuedNtwt = sumNtwt
                    summaryRow.UpdateTouchAndRateFromPurity() : summaryRow.Recalculate()
                    SummaryRows.Add(summaryRow)
                ElseIf items IsNot Nothing AndAlso items.Rows.Count > 0 Then
                    ' Any other purpose copies the item lines one to one, numbering from 1.
                    Dim slNo As Integer = 1
                    For Each ir As DataRow In items.Rows
                        Dim itemRow As New ReceiptSummaryRowViewModel(Me) With {.SlNo = slNo}
                        Dim tempCategory As String = initialCategory
                        ' A row's category prefers the line's Item, then ItemName (blank text is
                        ' skipped), then the voucher category, then BillCategory.
                        If items.Columns.Contains("Item") AndAlso Not IsDBNull(ir("Item")) AndAlso Not String.IsNullOrWhiteSpace(ir("Item").ToString()) Then
                            tempCategory = ir("Item").ToString()
                        ElseIf items.Columns.Contains("ItemName") AndAlso Not IsDBNull(ir("ItemName")) AndAlso Not String.IsNullOrWhiteSpace(ir("ItemName").ToString()) Then
                            tempCategory = ir("ItemName").ToString()
                        End If
                        itemRow.Category = If(Not String.IsNullOrWhiteSpace(tempCategory), tempCategory, BillCategory)

                        itemRow.Purity = If(items.Columns.Contains("Purity") AndAlso Not IsDBNull(ir("Purity")), ir("Purity").ToString(), "22")
                        itemRow.Unit = If(items.Columns.Contains("Unit") AndAlso Not IsDBNull(ir("Unit")), Convert.ToInt32(ir("Unit")), 1)
                        itemRow.Grwt = If(items.Columns.Contains("Grwt") AndAlso Not IsDBNull(ir("Grwt")), Convert.ToDecimal(ir("Grwt")), 0D)
                        itemRow.Stwt = If(items.Columns.Contains("Stwt") AndAlso Not IsDBNull(ir("Stwt")), Convert.ToDecimal(ir("Stwt")), 0D)
                        itemRow.Dno = If(items.Columns.Contains("Dno") AndAlso Not IsDBNull(ir("Dno")), Convert.ToDecimal(ir("Dno")), 0D)
                        itemRow.Dct = If(items.Columns.Contains("Dct") AndAlso Not IsDBNull(ir("Dct")), Convert.ToDecimal(ir("Dct")), 0D)
                        itemRow.Adwt = If(items.Columns.Contains("Adwt") AndAlso Not IsDBNull(ir("Adwt")), Convert.ToDecimal(ir("Adwt")), 0D)
                        itemRow.Ntwt = If(items.Columns.Contains("Ntwt") AndAlso Not IsDBNull(ir("Ntwt")), Convert.ToDecimal(ir("Ntwt")), 0D)

                        ' Prefer SaleCost, then Rate.
                        itemRow.Rate = If(items.Columns.Contains("SaleCost") AndAlso Not IsDBNull(ir("SaleCost")), Convert.ToDecimal(ir("SaleCost")), If(items.Columns.Contains("Rate") AndAlso Not IsDBNull(ir("Rate")), Convert.ToDecimal(ir("Rate")), 0D))

                        itemRow.Schg = If(items.Columns.Contains("Schg") AndAlso Not IsDBNull(ir("Schg")), Convert.ToDecimal(ir("Schg")), 0D)
                        itemRow.Dchg = If(items.Columns.Contains("Dchg") AndAlso Not IsDBNull(ir("Dchg")), Convert.ToDecimal(ir("Dchg")), 0D)
                        itemRow.Mchg = If(items.Columns.Contains("Mchg") AndAlso Not IsDBNull(ir("Mchg")), Convert.ToDecimal(ir("Mchg")), 0D)
                        itemRow.OthChg = If(items.Columns.Contains("OthChg") AndAlso Not IsDBNull(ir("OthChg")), Convert.ToDecimal(ir("OthChg")), 0D)

                        ' Read TotalValue (carried-over Issue amount) from the DB result if available.
                        Dim rowTotalValue As Decimal = 0D
                        If items.Columns.Contains("TotalValue") AndAlso Not IsDBNull(ir("TotalValue")) Then
                            rowTotalValue = Convert.ToDecimal(ir("TotalValue"))
                        ElseIf items.Columns.Contains("RowAmount") AndAlso Not IsDBNull(ir("RowAmount")) Then
                            rowTotalValue = Convert.ToDecimal(ir("RowAmount"))
                        End If
                        ' A carried TotalValue above zero is kept without calling Recalculate. A
                        ' zero or missing value falls back to the row calculation.
                        If rowTotalValue > 0 Then
                            itemRow.TotalValue = rowTotalValue  ' fixed value carried from Issue
                        Else
                            itemRow.Recalculate()  ' derive from Rate x Ntwt
                        End If

                        ' STRICT RULE: Use nested row's own Grwt and Ntwt as Max.
                        itemRow.MaxUnit = itemRow.Unit
                        itemRow.MaxGrwt = itemRow.Grwt
                        itemRow.MaxStwt = itemRow.Stwt
                        itemRow.MaxDno = itemRow.Dno
                        itemRow.MaxDct = itemRow.Dct
                        itemRow.MaxAdwt = itemRow.Adwt
                        itemRow.MaxNtwt = itemRow.Ntwt

                        ' --- Issued values ---
                        itemRow.IssuedSchg = itemRow.Schg
                        itemRow.IssuedDchg = itemRow.Dchg
                        itemRow.IssuedMchg = itemRow.Mchg
                        itemRow.IssuedStwt = itemRow.Stwt
                        itemRow.IssuedDct = itemRow.Dct
                        itemRow.IssuedDno = itemRow.Dno
                        itemRow.IssuedNtwt = itemRow.Ntwt
                        itemRow.IssuedGrwt = itemRow.Grwt

                        ' --- SNAPSHOT RATES (Locked Charge Rates per unit metric) ---
                        If itemRow.IssuedStwt > 0 Then itemRow.SchgRate = Math.Round(itemRow.IssuedSchg / itemRow.IssuedStwt, 4) Else itemRow.SchgRate = 0D
                        If itemRow.IssuedDct > 0 Then itemRow.DchgRate = Math.Round(itemRow.IssuedDchg / itemRow.IssuedDct, 4) Else itemRow.DchgRate = 0D

                        ' The making charge rate is per net weight, or per gross weight when net
                        ' weight is zero. For example, Mchg 1200 over Ntwt 9.6 gives 125.0000.
                        If itemRow.IssuedNtwt > 0 Then
                            itemRow.MchgRate = Math.Round(itemRow.IssuedMchg / itemRow.IssuedNtwt, 4)
                        ElseIf itemRow.IssuedGrwt > 0 Then
                            itemRow.MchgRate = Math.Round(itemRow.IssuedMchg / itemRow.IssuedGrwt, 4)
                        Else
                            itemRow.MchgRate = 0D
                        End If

                        SummaryRows.Add(itemRow)
                        slNo += 1
                    Next
                End If

                ' Finalize totals — only update line items, do NOT overwrite BillCategory
                UpdateTotals()
                CalculateLossWeight()
                ' Re-links the list selection when the voucher was loaded by a typed number. The
                ' <> test is case-sensitive but the search is not, so 'iv-12' typed against a
                ' listed 'IV-12' is re-linked to that item.
                If _selectedIssueVoucher Is Nothing OrElse _selectedIssueVoucher.DocumentNo <> voucherNo Then
                    Dim selectedOption = PendingIssueVouchers.FirstOrDefault(Function(p) p.DocumentNo.Equals(voucherNo, StringComparison.OrdinalIgnoreCase))
                    If selectedOption IsNot Nothing Then
                        _selectedIssueVoucher = selectedOption
                        OnPropertyChanged("SelectedIssueVoucher")
                    End If
                End If
            End If
        Catch ex As Exception
            ' A failure shows a message but keeps whatever was applied before the error.
            MessageBoxHelper.MsgBox("Error loading issue voucher: " & ex.Message, MsgBoxStyle.Exclamation, Nothing)
        Finally
            _isLoadingVoucher = False
        End Try
    End Sub

    ''' <summary>
    ''' Command target that reloads the currently selected voucher. Selecting the same item again
    ''' would not reload it through the setter.
    ''' </summary>
    Private Sub LoadSelectedIssueVoucher()
        If SelectedIssueVoucher IsNot Nothing Then
            LoadFromIssueVoucher(SelectedIssueVoucher.DocumentNo)
        End If
    End Sub

    Public Sub SetReceiptNoToIssueVoucher()
        ' Goes through the ReceiptNo setter, so the copied number counts as user-entered and stops
        ' auto-generation until ClearForm.
        If Not String.IsNullOrWhiteSpace(IssueVoucherNo) Then ReceiptNo = IssueVoucherNo
    End Sub

    ''' <summary>
    ''' Copies the supplier's address, GSTIN and PAN into the header, turning Nothing into empty
    ''' strings, and builds BillingAddress from Address1, Address2, District and Pin. It also sets
    ''' IsLocalSupplier. With no supplier, every field is blanked and the supplier counts as local.
    ''' It finishes with UpdateTotals.
    ''' </summary>
    Private Sub UpdateSupplierDetails()
        If SelectedSupplier IsNot Nothing Then
            ' Written to the field so the SupplierName setter does not look the supplier up again.
            _supplierName = SelectedSupplier.Name
            OnPropertyChanged("SupplierName")
            AddressLine1 = If(SelectedSupplier.Address1, "") : AddressLine2 = If(SelectedSupplier.Address2, "")
            Post = If(SelectedSupplier.Post, "") : Pin = If(SelectedSupplier.Pin, "") : District = If(SelectedSupplier.District, "") : State = If(SelectedSupplier.State, "")
            GSTNumber = If(SelectedSupplier.GSTIN, "") : PAN = If(SelectedSupplier.PAN, "")
            ' The parts are joined with single spaces and only the ends are trimmed, so a blank
            ' Address2 leaves a double space inside, as in 'A1  D P'.
            BillingAddress = String.Format("{0} {1} {2} {3}", SelectedSupplier.Address1, SelectedSupplier.Address2, SelectedSupplier.District, SelectedSupplier.Pin).Trim()
            BillingGstin = SelectedSupplier.GSTIN
            IsLocalSupplier = Not String.IsNullOrWhiteSpace(SelectedSupplier.State) AndAlso SelectedSupplier.State.Trim().Equals("KERALA", StringComparison.OrdinalIgnoreCase)
        Else
            _supplierName = "" : OnPropertyChanged("SupplierName")
            AddressLine1 = "" : AddressLine2 = "" : Post = "" : Pin = "" : District = "" : State = "" : GSTNumber = "" : PAN = ""
            BillingAddress = "" : BillingGstin = "" : IsLocalSupplier = True
        End If
        UpdateTotals()
    End Sub

#End Region

#Region "Document Number Auto-Generation"

    ''' <summary>
    ''' Auto-generates a preview of the next Receipt Number from the category prefix,
    ''' branch code and financial year.
    ''' </summary>
    Public Sub AutoGenerateDocumentNo()
        ' CRITICAL: Never overwrite the document number while recalling / editing an existing voucher
        If _isRecalling OrElse _isLoadingVoucher OrElse _isUserEnteredReceiptNo Then Return
        Try
            ' GSR is kept when there is no category, when the prefix query returns no row, or when
            ' it throws, because the inner Catch swallows the error. When a row exists,
            ' RetailBillPrefix wins, else IssueVoucherPrefix with R appended ('GI' becomes 'GIR'),
            ' else REC.
            Dim prefix As String = "GSR"

            ' Step 1: Fetch Category Prefix and Branch flag.
            Dim allowBranchPrefix As Boolean = True
            If Not String.IsNullOrWhiteSpace(BillCategory) Then
                Try
                    Dim prefixDt = DBHelper.ExecuteReceiptGeneral("GET_CATEGORY_PREFIX", New With {.Category = BillCategory})
                    If prefixDt IsNot Nothing AndAlso prefixDt.Rows.Count > 0 Then
                        ' Read AllowBranchPrefix flag
                        If prefixDt.Columns.Contains("AllowBranchPrefix") AndAlso Not IsDBNull(prefixDt.Rows(0)("AllowBranchPrefix")) Then
                            ' AllowBranchPrefix defaults to True when missing or null. False
                            ' leaves branchCode empty for the peek call.
                            allowBranchPrefix = Convert.ToBoolean(prefixDt.Rows(0)("AllowBranchPrefix"))
                        End If

                        ' Read Retail Bill Prefix from Category Row
                        Dim dbPrefix As String = If(prefixDt.Columns.Contains("RetailBillPrefix") AndAlso Not IsDBNull(prefixDt.Rows(0)("RetailBillPrefix")), prefixDt.Rows(0)("RetailBillPrefix").ToString().Trim(), "")

                        If Not String.IsNullOrWhiteSpace(dbPrefix) Then
                            prefix = dbPrefix
                        Else
                            Dim defaultPrefix As String = If(prefixDt.Columns.Contains("IssueVoucherPrefix") AndAlso Not IsDBNull(prefixDt.Rows(0)("IssueVoucherPrefix")), prefixDt.Rows(0)("IssueVoucherPrefix").ToString().Trim(), "")
                            If Not String.IsNullOrWhiteSpace(defaultPrefix) Then
                                prefix = defaultPrefix & "R"
                            Else
                                prefix = "REC"
                            End If
                        End If
                    End If
                Catch
                End Try
            End If

            ' Step 2: Determine Branch ID from supplier
            Dim branchCode As String = ""
            If allowBranchPrefix Then
                Dim branchId As Integer = 1 ' Default to HQ
                ' The branch is the supplier's BranchId when it is above zero, otherwise the
                ' current branch, so the initial 1 is replaced on both paths.
                If SelectedSupplier IsNot Nothing AndAlso SelectedSupplier.BranchId.HasValue AndAlso SelectedSupplier.BranchId.Value > 0 Then
                    branchId = SelectedSupplier.BranchId.Value
                Else
                    branchId = BranchHelper.GetCurrentBranchId()
                End If
                branchCode = BranchHelper.GetBranchCode(branchId)
            End If

            ' Step 3: Calculate Financial Year
            Dim fy As String = GetFinancialYearString(ReceiptDate)

            ' Step 4: Generate the Preview (Uses PeekNextDocumentNumber to prevent sequence consumption)
            _receiptNo = SequenceManager.PeekNextDocumentNumber("RECEIPT", branchCode, fy, prefix)
            ' The field is written so the preview does not set _isUserEnteredReceiptNo, and the
            ' change is raised by hand.
            OnPropertyChanged("ReceiptNo")
        Catch ex As Exception
            ' On failure ReceiptNo is blanked, so SaveEntry refuses to save until a number is
            ' entered.
            _receiptNo = ""
            OnPropertyChanged("ReceiptNo")
            MessageBoxHelper.MsgBox("Error generating Receipt No: " & ex.Message, MsgBoxStyle.Exclamation, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Financial years start in April, so months 1 to 3 belong to the year that began the previous
    ''' April. Both years are reduced mod 100 and padded to two digits. Year 2000 in month 2 gives
    ''' '99-00', and year 2024 in month 4 gives '24-25'.
    ''' </summary>
    Private Function GetFinancialYearString(dt As Date) As String
        Dim y1 As Integer = dt.Year
        Dim y2 As Integer = dt.Year + 1
        If dt.Month < 4 Then
            y1 = dt.Year - 1
            y2 = dt.Year
        End If
        Return String.Format("{0:D2}-{1:D2}", y1 Mod 100, y2 Mod 100)
    End Function

#End Region

#Region "Calculation Methods"

    Private Sub CalculateLossWeight()
        ' Positive when less came back than was issued and negative when more did. SaveEntry
        ' rejects the negative case whenever IssuedGrossWt is above zero.
        LossWt = IssuedGrossWt - TotalGrossWt
    End Sub

    ''' <summary>
    ''' The single place where footer and header totals are derived. It sums each non-null summary
    ''' row into the ItemsTotal and Total fields, sums the service values, and sets every header
    ''' amount to items plus services. It then rounds to a whole net amount and recomputes LossWt.
    ''' Collection handlers, setters and commands all call it, so it should stay free of side
    ''' effects on the rows.
    ''' </summary>
    Public Sub UpdateTotals()
        If SummaryRows Is Nothing Then Return
        Dim sumUnit As Integer = 0, sumGrwt As Decimal = 0, sumStwt As Decimal = 0, sumDno As Decimal = 0, sumDct As Decimal = 0
        Dim sumAdwt As Decimal = 0, sumNtwt As Decimal = 0, sumPure As Decimal = 0, sumSchg As Decimal = 0
        Dim sumDchg As Decimal = 0, sumAchg As Decimal = 0, sumMchg As Decimal = 0, sumMtlCost As Decimal = 0
        Dim sumRowAmount As Decimal = 0, sumOthChg As Decimal = 0
        For Each row In SummaryRows
            If row Is Nothing Then Continue For
            sumUnit += row.Unit : sumGrwt += row.Grwt : sumStwt += row.Stwt : sumDno += row.Dno
            sumDct += row.Dct : sumAdwt += row.Adwt : sumNtwt += row.Ntwt : sumPure += row.Pure
            sumSchg += row.Schg : sumDchg += row.Dchg : sumAchg += row.Achg : sumMchg += row.Mchg
            sumMtlCost += row.MtlCost : sumRowAmount += row.TotalValue : sumOthChg += row.OthChg
        Next

        ItemsTotalUnit = sumUnit : ItemsTotalGrwt = sumGrwt : ItemsTotalStwt = sumStwt : ItemsTotalDno = sumDno
        ItemsTotalDct = sumDct : ItemsTotalAdwt = sumAdwt : ItemsTotalNtwt = sumNtwt : ItemsTotalSchg = sumSchg
        ItemsTotalDchg = sumDchg : ItemsTotalMchg = sumMchg : ItemsTotalMtlCost = sumMtlCost : ItemsTotalValue = sumRowAmount
        ItemsTotalOthChg = sumOthChg : TotalPure = sumPure : TotalAchg = sumAchg

        TotalGrossWt = sumGrwt : TotalStWt = sumStwt : TotalDct = sumDct : TotalAdWt = sumAdwt : TotalNetWt = sumNtwt

        ' The proxy properties read the ItemsTotal fields without running their own setters, so
        ' their names are raised here by hand.
        OnPropertyChanged("TotalQty") : OnPropertyChanged("TotalGrwt") : OnPropertyChanged("TotalStWt") : OnPropertyChanged("TotalDwt")
        OnPropertyChanged("TotalAdWt") : OnPropertyChanged("TotalNetWt") : OnPropertyChanged("TotalPure") : OnPropertyChanged("TotalSchg")
        OnPropertyChanged("TotalDchg") : OnPropertyChanged("TotalAchg") : OnPropertyChanged("TotalMchg") : OnPropertyChanged("TotalMtlCost") : OnPropertyChanged("TotalRowAmount")

        Dim svcVal As Decimal = 0, svcCgst As Decimal = 0, svcSgst As Decimal = 0, svcIgst As Decimal = 0
        If ServiceRows IsNot Nothing Then
            For Each srv In ServiceRows
                If srv Is Nothing Then Continue For
                svcVal += srv.ServiceValue : svcCgst += srv.CGSTAmount : svcSgst += srv.SGSTAmount : svcIgst += srv.IGSTAmount
            Next
        End If

        ServicesTotalValue = svcVal
        CGSTAmount = 0.0D
        SGSTAmount = 0.0D
        IGSTAmount = 0.0D

        ' Header money fields use item TotalValue plus service ServiceValue. Service GST stays on
        ' the service rows.
        ApproximateValue = sumRowAmount + svcVal
        TaxableValue = ApproximateValue
        TotalValue = ApproximateValue
        TotalAmount = ApproximateValue

        Dim rawNet As Decimal = TotalAmount
        ' Math.Round with no mode rounds halves to even. A total of 51200.40 gives NetAmount 51200
        ' and RoundOff -0.40, while 1234.5 gives 1234 and 1235.5 gives 1236.
        Dim roundedNet As Decimal = Math.Round(rawNet, 0)
        RoundOff = Math.Round(roundedNet - rawNet, 2)
        NetAmount = roundedNet

        CalculateLossWeight()
    End Sub

    Private Sub OnSummaryRowsChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Any Add, Remove, Replace or Clear on SummaryRows lands here, so totals never lag the
        ' grid's membership.
        UpdateTotals()
    End Sub

    Private Sub OnServiceRowsChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        UpdateTotals()
    End Sub

#End Region

#Region "Grid Commands"

    ''' <summary>Add receive row to Receipt entry grid. Copies Category from header if set.</summary>
    Public Sub AddSummaryRow()
        Dim row As New ReceiptSummaryRowViewModel(Me)
        ' SlNo continues from the current count, which relies on the rows being numbered 1..n;
        ' RemoveSummaryRow keeps that numbering.
        row.SlNo = SummaryRows.Count + 1

        ' Use the header Category, else the first category, else a default
        If Not String.IsNullOrWhiteSpace(BillCategory) Then
            row.Category = BillCategory
        ElseIf CategoriesList IsNot Nothing AndAlso CategoriesList.Count > 0 Then
            row.Category = CategoriesList(0)
        Else
            row.Category = "GOLD JEWELLERY"
        End If

        ' Default purity must be one of the values in the filtered PuritiesList
        If row.RowPuritiesList IsNot Nothing AndAlso row.RowPuritiesList.Count > 0 Then
            If row.RowPuritiesList.Contains("22") Then
                row.Purity = "22"
            Else
                row.Purity = row.RowPuritiesList(0)
            End If
        Else
            row.Purity = "22"
        End If
        row.UpdateTouchAndRateFromPurity()

        ' Adding triggers UpdateTotals through the collection handler, and the explicit call after
        ' the selection change repeats it.
        SummaryRows.Add(row)
        SelectedSummaryRow = row
        UpdateTotals()
    End Sub

    ''' <summary>
    ''' Deletes the row passed by the command, else the selected row, else the last row. It then
    ''' renumbers the rows, keeps at least one, and fixes the selection. For example, removing row 2
    ''' of 3 leaves SlNo 1 and 2.
    ''' </summary>
    Public Sub RemoveSummaryRow(ByVal row As Object)
        Dim target As ReceiptSummaryRowViewModel = TryCast(row, ReceiptSummaryRowViewModel)
        If target IsNot Nothing Then
            SummaryRows.Remove(target)
        Else
            If SelectedSummaryRow IsNot Nothing Then
                SummaryRows.Remove(SelectedSummaryRow)
            ElseIf SummaryRows.Count > 0 Then
                SummaryRows.RemoveAt(SummaryRows.Count - 1)
            End If
        End If

        For i = 0 To SummaryRows.Count - 1
            SummaryRows(i).SlNo = i + 1
        Next

        ' Ensure we always have at least one blank row
        If SummaryRows.Count = 0 Then
            AddSummaryRow()
        End If

        ' Update selection
        If SelectedSummaryRow Is target OrElse SelectedSummaryRow Is Nothing Then
            SelectedSummaryRow = SummaryRows(0)
        End If

        UpdateTotals()
    End Sub

    ''' <summary>
    ''' Clears only SummaryRows and adds one blank row. Header fields, service rows and the voucher
    ''' link stay as they are.
    ''' </summary>
    Public Sub ClearGridEntries()
        SummaryRows.Clear()
        AddSummaryRow()
        UpdateTotals()
    End Sub

    Public Sub AddServiceRow()
        ' The collection handler already reruns UpdateTotals on Add. The new row's ServiceValue
        ' counts toward ApproximateValue once it is set.
        ServiceRows.Add(New ReceiptServiceRowViewModel())
        UpdateTotals()
    End Sub

    Public Sub RemoveServiceRow(ByVal row As Object)
        Dim target As ReceiptServiceRowViewModel = TryCast(row, ReceiptServiceRowViewModel)
        ' In a single-line If, every statement after Then is conditional, so UpdateTotals runs
        ' only when a service row was passed.
        If target IsNot Nothing Then ServiceRows.Remove(target) : UpdateTotals()
    End Sub

    Private Sub OpenServiceModal(row As Object)
    End Sub

#End Region

#Region "Form Operations"

    Public Sub ClearForm()
        _receiptId = 0 : _isUserEnteredReceiptNo = False : ReceiptDate = Date.Today : DcDate = Date.Today
        SelectedSupplier = Nothing : SupplierName = "" : AddressLine1 = "" : AddressLine2 = "" : Post = "" : Pin = "" : District = "" : State = ""
        ' ReceiptType goes through its setter, and 'From Approval' matches none of
        ' OnReceiptTypeChanged's branches, so the category is left alone.
        GSTNumber = "" : PAN = "" : IssueVoucherNo = "" : DeliveryCallanNo = "" : ReceiptType = "From Approval" : BillMode = "Unfixed"
        SelectedIssueVoucher = Nothing : IssuedGrossWt = 0.0D : IssuedNetWt = 0.0D : LossWt = 0.0D : Remarks = ""
        TransportMode = "Road" : TransporterName = "" : TransporterGstin = "" : VehicleNumber = "" : LrNo = "" : BillingAddress = "" : BillingGstin = ""

        SummaryRows.Clear() : ServiceRows.Clear()
        AddSummaryRow()
        AutoGenerateDocumentNo()
        UpdateTotals()
        LoadPendingIssueVouchers()
    End Sub

#End Region

#Region "Save & Load"

    ''' <summary>
    ''' Validates, serialises and saves the receipt through SAVE_RECEIPT. Validation stops at the
    ''' first failure with a message, and nothing is saved. The database call is wrapped so IsSaving
    ''' always returns to False.
    ''' </summary>
    Public Sub SaveEntry()
        ' Try to bind supplier object if not selected but IssueVoucher is loaded
        If (SelectedSupplier Is Nothing OrElse String.IsNullOrWhiteSpace(SelectedSupplier.AcCode)) AndAlso SelectedIssueVoucher IsNot Nothing Then
            Dim matchSupplier = If(SuppliersList IsNot Nothing, SuppliersList.FirstOrDefault(Function(s) s.AcCode.Equals(SelectedIssueVoucher.PartyID, StringComparison.OrdinalIgnoreCase)), Nothing)
            If matchSupplier IsNot Nothing Then
                SelectedSupplier = matchSupplier
            Else
                SelectedSupplier = New SupplierItem(SelectedIssueVoucher.PartyID, 1, If(Not String.IsNullOrWhiteSpace(SelectedIssueVoucher.PartyName), SelectedIssueVoucher.PartyName, SelectedIssueVoucher.PartyID), "", "", "", "", "", "", "", "", "", "", "", 0D, 0D, "")
            End If
        End If

        ' A missing category is taken from the voucher, then from the first row. Because the old
        ' value is blank, the setter keeps the rows and only retags them.
        If String.IsNullOrWhiteSpace(BillCategory) Then
            If SelectedIssueVoucher IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SelectedIssueVoucher.Category) Then
                BillCategory = SelectedIssueVoucher.Category
            ElseIf SummaryRows.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(SummaryRows(0).Category) Then
                BillCategory = SummaryRows(0).Category
            End If
        End If

        ' The party falls back to the voucher's party only when there is no supplier object at
        ' all.
        Dim partyCode As String = If(SelectedSupplier IsNot Nothing, SelectedSupplier.AcCode, If(SelectedIssueVoucher IsNot Nothing, SelectedIssueVoucher.PartyID, ""))
        Dim partyName As String = If(SelectedSupplier IsNot Nothing, SelectedSupplier.Name, If(SelectedIssueVoucher IsNot Nothing, SelectedIssueVoucher.PartyName, ""))

        If String.IsNullOrWhiteSpace(partyCode) Then
            MessageBoxHelper.MsgBox("Please select a Supplier / Karigar or load an Issue Voucher.", MsgBoxStyle.Exclamation, "Validation") : Return
        End If
        If String.IsNullOrWhiteSpace(BillCategory) Then
            MessageBoxHelper.MsgBox("Please select a Category.", MsgBoxStyle.Exclamation, "Validation") : Return
        End If
        If String.IsNullOrWhiteSpace(ReceiptNo) Then
            MessageBoxHelper.MsgBox("Please enter a Receipt / Voucher No.", MsgBoxStyle.Exclamation, "Validation") : Return
        End If

        ' Ensure at least one regular item is manually added
        If SummaryRows.Where(Function(sr) sr.Grwt > 0 OrElse sr.Unit > 0).Count() = 0 Then
            MessageBoxHelper.MsgBox("Please enter at least one item or weight.", MsgBoxStyle.Exclamation, "Validation") : Return
        End If

        ' --- Issued limit check ---
        ' Received quantities may not exceed what was issued.
        For Each row In SummaryRows.Where(Function(s) s.Grwt > 0 OrElse s.Unit > 0)
            ' Caps apply only where the Max value is above zero. Voucher-loaded and recalled rows
            ' carry caps, so MaxGrwt 10.000 with Grwt 10.250 stops the save at that row.
            If row.MaxGrwt > 0 AndAlso row.Grwt > row.MaxGrwt Then
                MessageBoxHelper.MsgBox($"Row {row.SlNo} ({row.Category}): Received Gross Wt ({row.Grwt:F3}g) exceeds Issued Gross Wt ({row.MaxGrwt:F3}g).", MsgBoxStyle.Exclamation, "Validation")
                Return
            End If
            If row.MaxUnit > 0 AndAlso row.Unit > row.MaxUnit Then
                MessageBoxHelper.MsgBox($"Row {row.SlNo} ({row.Category}): Received Units ({row.Unit}) exceeds Issued Units ({row.MaxUnit}).", MsgBoxStyle.Exclamation, "Validation")
                Return
            End If
        Next

        ' Header-level checks (strict as before)
        If IssuedGrossWt > 0 AndAlso TotalGrossWt > IssuedGrossWt Then
            ' Compares the grid total with the voucher's issued total, even when every row is
            ' within its own cap.
            MessageBoxHelper.MsgBox($"Total Received Gross Weight ({TotalGrossWt:F3}g) cannot exceed Issued Gross Weight ({IssuedGrossWt:F3}g).", MsgBoxStyle.Exclamation, "Validation")
            Return
        End If

        Try
            ' Resolve Branch ID (using supplier's branch)
            Dim branchId As Integer = 1
            If SelectedSupplier IsNot Nothing AndAlso SelectedSupplier.BranchId.HasValue AndAlso SelectedSupplier.BranchId.Value > 0 Then
                branchId = SelectedSupplier.BranchId.Value
            Else
                branchId = BranchHelper.GetCurrentBranchId()
            End If

            ' Serialize summary rows
            Dim itemsData As New List(Of Object)
            Dim itemSeq As Integer = 1
            ' Rows with neither Grwt nor Unit above zero are ignored here, as in the checks above,
            ' so blank grid rows never reach the database and SlNo is renumbered over the kept
            ' rows.
            For Each row In SummaryRows.Where(Function(sr) sr.Grwt > 0 OrElse sr.Unit > 0)
                ' Metal is set for the whole receipt from the header category, SILVER or else
                ' GOLD, not per row. Touch, Pure and Achg are taken from the row, and Tagwt
                ' repeats Grwt.
                itemsData.Add(New With {
                    .SlNo = itemSeq, .Barcode = "", .Huid = "", .Metal = If(BillCategory.ToUpper().Contains("SILVER"), "SILVER", "GOLD"),
                    .Category = row.Category, .Item = row.Category, .Make = "", .HSN = "",
                    .Unit = row.Unit, .Grwt = row.Grwt, .Stwt = row.Stwt,
                    .Dct = row.Dct, .Dno = row.Dno, .Adwt = row.Adwt, .Ntwt = row.Ntwt,
                    .Purity = If(row.Purity, "22"),
                    .Touch = row.Touch, .Pure = row.Pure,
                    .Rate = row.Rate, .TotalValue = row.TotalValue,
                    .Schg = row.Schg, .Dchg = row.Dchg, .Achg = row.Achg, .Mchg = row.Mchg, .OthChg = row.OthChg, .Tagwt = row.Grwt
                })
                itemSeq += 1
            Next

            ' Serialize services (reuse existing ServiceRows, if any exist in the receive side)
            Dim servicesData As New List(Of Object)
            ' Service rows with neither NetAmount nor ServiceValue above zero are dropped from the
            ' save.
            For Each srv In ServiceRows.Where(Function(s) s.NetAmount > 0 OrElse s.ServiceValue > 0)
                servicesData.Add(New With {
                    .ServiceName = If(Not String.IsNullOrWhiteSpace(srv.ServiceName), srv.ServiceName, "Service"),
                    .HSN = "", .ServiceBillNo = If(srv.ServiceBillNo, ""), .ServiceValue = srv.ServiceValue, .CGSTPer = srv.CGSTPer, .CGSTAmount = srv.CGSTAmount,
                    .SGSTPer = srv.SGSTPer, .SGSTAmount = srv.SGSTAmount, .IGSTPer = srv.IGSTPer, .IGSTAmount = srv.IGSTAmount,
                    .TotalAmount = srv.TotalAmount, .Rdof = srv.Rdof, .NetAmount = srv.NetAmount
                })
            Next

            ' This anonymous object is passed whole to ExecuteReceiptSave. IssueID is 0 when no
            ' voucher item is selected, and ReceiptID is 0 for a new receipt.
            Dim p = New With {
                .ReceiptID = _receiptId, .BranchId = branchId, .ReceiptDate = ReceiptDate.ToString("yyyy-MM-dd HH:mm:ss"), .Category = BillCategory,
                .PartyID = partyCode, .PartyName = partyName,
                .BillingAddress = BillingAddress, .BillingGSTIN = BillingGstin, .IssueVoucherNo = IssueVoucherNo, .IssueID = If(SelectedIssueVoucher IsNot Nothing, SelectedIssueVoucher.IssueID, 0L),
                .ReceiptType = ReceiptType, .Purpose = Purpose, .DocumentNo = ReceiptNo, .TransportMode = TransportMode, .TransporterName = TransporterName, .TransporterGSTIN = TransporterGstin, .TransporterID = "", .VehicleNumber = VehicleNumber, .VehicleType = "Regular", .LRNo = LrNo,
                .IssuedGrossWt = IssuedGrossWt, .IssuedNetWt = IssuedNetWt, .TotalGrossWt = TotalGrossWt, .TotalStWt = TotalStWt, .TotalDct = TotalDct, .TotalAdWt = TotalAdWt, .TotalNetWt = TotalNetWt, .LossWt = LossWt,
                .TaxableValue = TaxableValue, .CGSTAmount = CGSTAmount, .SGSTAmount = SGSTAmount, .IGSTAmount = IGSTAmount, .RoundOff = RoundOff, .NetAmount = NetAmount, .Remarks = Remarks,
                .SummaryRows = itemsData, .Services = servicesData
            }

            ' Set only after validation, immediately before the database call.
            IsSaving = True
            SavingStatusMessage = "Saving Receipt Voucher... Please wait..."

            Dim dtRes As DataTable = DBHelper.ExecuteReceiptSave("SAVE_RECEIPT", p)
            If dtRes IsNot Nothing AndAlso dtRes.Rows.Count > 0 Then
                ' A result without a Status column is treated as success, and so is an empty or
                ' missing result in the Else branch below.
                Dim status = If(dtRes.Columns.Contains("Status"), dtRes.Rows(0)("Status").ToString(), "SUCCESS")
                If status = "SUCCESS" Then
                    MessageBoxHelper.MsgBox($"Receipt Voucher {ReceiptNo} saved successfully!", MsgBoxStyle.Information, "Success")
                    ' Return to the report view if opened from there, otherwise reset for a new entry
                    If ReturnToReportAction IsNot Nothing Then
                        ' After success, control either returns through ReturnToReportAction or
                        ' the form is reset by ClearForm for the next entry, which also makes a
                        ' fresh number preview.
                        ReturnToReportAction.Invoke()
                    Else
                        ClearForm()
                    End If
                Else
                    Dim errMsg = If(dtRes.Columns.Contains("Message"), dtRes.Rows(0)("Message").ToString(), "Error saving Receipt.")
                    MessageBoxHelper.MsgBox("Error saving Receipt Voucher: " & errMsg, MsgBoxStyle.Critical, "Error")
                End If
            Else
                MessageBoxHelper.MsgBox($"Receipt Voucher {ReceiptNo} saved successfully!", MsgBoxStyle.Information, "Success")
                If ReturnToReportAction IsNot Nothing Then
                    ReturnToReportAction.Invoke()
                Else
                    ClearForm()
                End If
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error saving Receipt Voucher: " & ex.Message, MsgBoxStyle.Critical, "Error")
        Finally
            IsSaving = False
        End Try
    End Sub

    Public Sub LoadTransactionForEdit(receiptId As Long)
        If receiptId <= 0 Then Return
        _isRecalling = True
        Try
            ' ClearForm runs under _isRecalling, so ReceiptNo stays empty instead of getting a
            ' preview.
            ClearForm()
            Dim ds As DataSet = DBHelper.ExecuteReceiptGeneralDataSet("GET_RECEIPT_FOR_EDIT", New With {.ReceiptID = receiptId})

            ' When the receipt is not found, the message is shown and the cleared form stays;
            ' Finally still clears _isRecalling.
            If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
                MessageBoxHelper.MsgBox("Receipt Voucher not found.", MsgBoxStyle.Exclamation, "Edit Error")
                Return
            End If

            Dim h As DataRow = ds.Tables(0).Rows(0)
            _receiptId = receiptId

            ReceiptNo = If(Not IsDBNull(h("DocumentNo")), h("DocumentNo").ToString(), "")
            ' Also covers a blank DocumentNo, which the ReceiptNo setter would not flag.
            _isUserEnteredReceiptNo = True  ' Prevent auto-generation overwrite
            ' ReceiptDate must be non-null: Convert.ToDateTime throws on DBNull, and the whole
            ' recall then ends in the Catch.
            ReceiptDate = Convert.ToDateTime(h("ReceiptDate"))
            ' Goes through the setter, so a category different from the current one clears the
            ' grid and refreshes the pending vouchers.
            BillCategory = If(Not IsDBNull(h("Category")), h("Category").ToString(), "")

            Dim rt As String = If(Not IsDBNull(h("ReceiptType")), h("ReceiptType").ToString(), "From Approval")
            If Not String.IsNullOrWhiteSpace(rt) AndAlso Not ReceiptTypesList.Contains(rt) Then ReceiptTypesList.Add(rt)
            ReceiptType = rt

            Purpose = If(Not IsDBNull(h("Purpose")), h("Purpose").ToString(), "MAKING")
            ' Captures the recalled header values before the voucher load below can overwrite
            ' them.
            Dim keepCategory As String = _billCategory, keepType As String = _receiptType, keepPurpose As String = _purpose
            ' A non-blank number triggers LoadFromIssueVoucher, which rewrites category, type,
            ' purpose, supplier, billing and transport fields, issued weights and rows.
            IssueVoucherNo = If(Not IsDBNull(h("IssueVoucherNo")), h("IssueVoucherNo").ToString(), "")
            ' Restored through the fields so the category setter's grid reset and
            ' OnReceiptTypeChanged do not fire. UpdateCategorySettings reapplies purities and
            ' visibility.
            _billCategory = keepCategory : OnPropertyChanged("BillCategory") : UpdateCategorySettings()
            _receiptType = keepType : OnPropertyChanged("ReceiptType")
            ' Purpose has no side effects, so its setter is used.
            Purpose = keepPurpose
            ' The saved issued weights replace the voucher sums computed during the load.
            IssuedGrossWt = If(Not IsDBNull(h("IssuedGrossWt")), Convert.ToDecimal(h("IssuedGrossWt")), 0D)
            IssuedNetWt = If(Not IsDBNull(h("IssuedNetWt")), Convert.ToDecimal(h("IssuedNetWt")), 0D)
            ' UpdateTotals at the end recomputes LossWt from IssuedGrossWt and the recalled rows,
            ' replacing this value.
            LossWt = If(Not IsDBNull(h("LossWt")), Convert.ToDecimal(h("LossWt")), 0D)

            ' Saved transport and billing values replace any the voucher load filled in.
            TransportMode = If(Not IsDBNull(h("TransportMode")), h("TransportMode").ToString(), "Road")
            TransporterName = If(Not IsDBNull(h("TransporterName")), h("TransporterName").ToString(), "")
            TransporterGstin = If(Not IsDBNull(h("TransporterGSTIN")), h("TransporterGSTIN").ToString(), "")
            VehicleNumber = If(Not IsDBNull(h("VehicleNumber")), h("VehicleNumber").ToString(), "")
            LrNo = If(Not IsDBNull(h("LRNo")), h("LRNo").ToString(), "")
            Remarks = If(Not IsDBNull(h("Remarks")), h("Remarks").ToString(), "")
            BillingAddress = If(Not IsDBNull(h("BillingAddress")), h("BillingAddress").ToString(), "")
            BillingGstin = If(Not IsDBNull(h("BillingGSTIN")), h("BillingGSTIN").ToString(), "")

            Dim partyCode As String = If(Not IsDBNull(h("PartyID")), h("PartyID").ToString(), "")
            Dim partyName As String = If(Not IsDBNull(h("PartyName")), h("PartyName").ToString(), "")
            If Not String.IsNullOrEmpty(partyCode) Then
                Dim s = If(SuppliersList IsNot Nothing, SuppliersList.FirstOrDefault(Function(ss) ss.AcCode.Equals(partyCode, StringComparison.OrdinalIgnoreCase)), Nothing)
                ' Matched by AcCode only. An unknown code gets a minimal SupplierItem with branch
                ' 1 and the saved name.
                If s IsNot Nothing Then SelectedSupplier = s Else SelectedSupplier = New SupplierItem(partyCode, 1, partyName, "", "", "", "", "", "", "", "", "", "", "", 0D, 0D, "")
            End If

            If Not String.IsNullOrEmpty(IssueVoucherNo) Then
                ' The selection is re-linked through the field so the voucher is not loaded a
                ' second time.
                Dim iv = PendingIssueVouchers.FirstOrDefault(Function(p) p.DocumentNo.Equals(IssueVoucherNo, StringComparison.OrdinalIgnoreCase))
                If iv IsNot Nothing Then
                    _selectedIssueVoucher = iv
                    OnPropertyChanged("SelectedIssueVoucher")
                End If
            End If

            ' Replaces the rows built by the voucher load with the saved rows.
            SummaryRows.Clear()
            If ds.Tables.Count > 1 AndAlso ds.Tables(1).Rows.Count > 0 Then
                Dim itemsDt = ds.Tables(1)
                Dim slNo As Integer = 1
                For Each ir As DataRow In itemsDt.Rows
                    Dim row As New ReceiptSummaryRowViewModel(Me) With {.SlNo = slNo}
                    row.Category = If(itemsDt.Columns.Contains("Item") AndAlso Not IsDBNull(ir("Item")), ir("Item").ToString(), BillCategory)
                    row.Purity = If(itemsDt.Columns.Contains("Purity") AndAlso Not IsDBNull(ir("Purity")), ir("Purity").ToString(), "22")
                    row.Unit = If(itemsDt.Columns.Contains("Unit") AndAlso Not IsDBNull(ir("Unit")), Convert.ToInt32(ir("Unit")), 1)
                    row.Grwt = If(itemsDt.Columns.Contains("Grwt") AndAlso Not IsDBNull(ir("Grwt")), Convert.ToDecimal(ir("Grwt")), 0D)
                    row.Stwt = If(itemsDt.Columns.Contains("Stwt") AndAlso Not IsDBNull(ir("Stwt")), Convert.ToDecimal(ir("Stwt")), 0D)
                    row.Dno = If(itemsDt.Columns.Contains("Dno") AndAlso Not IsDBNull(ir("Dno")), Convert.ToDecimal(ir("Dno")), 0D)
                    row.Dct = If(itemsDt.Columns.Contains("Dct") AndAlso Not IsDBNull(ir("Dct")), Convert.ToDecimal(ir("Dct")), 0D)
                    row.Adwt = If(itemsDt.Columns.Contains("Adwt") AndAlso Not IsDBNull(ir("Adwt")), Convert.ToDecimal(ir("Adwt")), 0D)
                    row.Ntwt = If(itemsDt.Columns.Contains("Ntwt") AndAlso Not IsDBNull(ir("Ntwt")), Convert.ToDecimal(ir("Ntwt")), 0D)
                    row.Rate = If(itemsDt.Columns.Contains("Rate") AndAlso Not IsDBNull(ir("Rate")), Convert.ToDecimal(ir("Rate")), 0D)
                    ' TotalValue is taken as saved, and Recalculate is not called, so recalled
                    ' amounts are not re-derived from the rate.
                    row.TotalValue = If(itemsDt.Columns.Contains("TotalValue") AndAlso Not IsDBNull(ir("TotalValue")), Convert.ToDecimal(ir("TotalValue")), 0D)
                    row.Schg = If(itemsDt.Columns.Contains("Schg") AndAlso Not IsDBNull(ir("Schg")), Convert.ToDecimal(ir("Schg")), 0D)
                    row.Dchg = If(itemsDt.Columns.Contains("Dchg") AndAlso Not IsDBNull(ir("Dchg")), Convert.ToDecimal(ir("Dchg")), 0D)
                    row.Mchg = If(itemsDt.Columns.Contains("Mchg") AndAlso Not IsDBNull(ir("Mchg")), Convert.ToDecimal(ir("Mchg")), 0D)
                    row.OthChg = If(itemsDt.Columns.Contains("OthChg") AndAlso Not IsDBNull(ir("OthChg")), Convert.ToDecimal(ir("OthChg")), 0D)

                    ' Cap each recalled row at the values already received.
                    row.MaxUnit = row.Unit
                    row.MaxGrwt = row.Grwt
                    row.MaxStwt = row.Stwt
                    row.MaxDno = row.Dno
                    row.MaxDct = row.Dct
                    row.MaxAdwt = row.Adwt
                    row.MaxNtwt = row.Ntwt

                    SummaryRows.Add(row)
                    slNo += 1
                Next
            End If

            ServiceRows.Clear()
            ' The service table must contain every column read below; only null values are
            ' defaulted.
            If ds.Tables.Count > 2 AndAlso ds.Tables(2).Rows.Count > 0 Then
                Dim svcDt = ds.Tables(2)
                For Each sr As DataRow In svcDt.Rows
                    Dim svc As New ReceiptServiceRowViewModel()
                    svc.ServiceName = If(Not IsDBNull(sr("ServiceName")), sr("ServiceName").ToString(), "")
                    svc.ServiceBillNo = If(Not IsDBNull(sr("ServiceBillNo")), sr("ServiceBillNo").ToString(), "")
                    svc.ServiceValue = If(Not IsDBNull(sr("ServiceValue")), Convert.ToDecimal(sr("ServiceValue")), 0D)
                    svc.CGSTPer = If(Not IsDBNull(sr("CGSTPer")), Convert.ToDecimal(sr("CGSTPer")), 0D)
                    svc.CGSTAmount = If(Not IsDBNull(sr("CGSTAmount")), Convert.ToDecimal(sr("CGSTAmount")), 0D)
                    svc.SGSTPer = If(Not IsDBNull(sr("SGSTPer")), Convert.ToDecimal(sr("SGSTPer")), 0D)
                    svc.SGSTAmount = If(Not IsDBNull(sr("SGSTAmount")), Convert.ToDecimal(sr("SGSTAmount")), 0D)
                    svc.IGSTPer = If(Not IsDBNull(sr("IGSTPer")), Convert.ToDecimal(sr("IGSTPer")), 0D)
                    svc.IGSTAmount = If(Not IsDBNull(sr("IGSTAmount")), Convert.ToDecimal(sr("IGSTAmount")), 0D)
                    svc.TotalAmount = If(Not IsDBNull(sr("TotalAmount")), Convert.ToDecimal(sr("TotalAmount")), 0D)
                    svc.Rdof = If(Not IsDBNull(sr("Rdof")), Convert.ToDecimal(sr("Rdof")), 0D)
                    svc.NetAmount = If(Not IsDBNull(sr("NetAmount")), Convert.ToDecimal(sr("NetAmount")), 0D)
                    ServiceRows.Add(svc)
                Next
            End If

            ' Final recompute once both grids are filled; the collection handlers already ran once
            ' per added row.
            UpdateTotals()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error recalling Receipt Voucher for edit: " & ex.Message, MsgBoxStyle.Critical, "Edit Error")
        Finally
            _isRecalling = False
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a document number to its ReceiptID and hands off to the numeric overload, which
    ''' runs its own ClearForm and query. The inner call clears _isRecalling in its own Finally
    ''' before this method's Finally does.
    ''' </summary>
    Public Sub LoadTransactionForEdit(documentNo As String)
        If String.IsNullOrWhiteSpace(documentNo) Then Return
        _isRecalling = True
        Try
            Dim ds As DataSet = DBHelper.ExecuteReceiptGeneralDataSet("GET_RECEIPT_FOR_EDIT", New With {.DocumentNo = documentNo.Trim()})

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                ' ReceiptID must be present in the first table of the lookup result.
                Dim receiptId As Long = Convert.ToInt64(ds.Tables(0).Rows(0)("ReceiptID"))
                LoadTransactionForEdit(receiptId)
            Else
                MessageBoxHelper.MsgBox($"Receipt Voucher '{documentNo}' not found.", MsgBoxStyle.Exclamation, "Edit Error")
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading Receipt Voucher: " & ex.Message, MsgBoxStyle.Critical, "Edit Error")
        Finally
            _isRecalling = False
        End Try
    End Sub

    Private Sub PrintReceipt()
        MessageBoxHelper.MsgBox($"Receipt Voucher {ReceiptNo} printed successfully.", MsgBoxStyle.Information, "Print")
    End Sub

#End Region

#Region "Close Command"

    ''' <summary>
    ''' Leaves the screen in order of preference: ReturnToReportAction, then the main view model's
    ''' GoBack, or its home command when it cannot go back, then closing the active window if it is
    ''' not the main window. Errors are swallowed, so a failed close does nothing visible.
    ''' </summary>
    Private Sub CloseWindow()
        Try
            ' NO prompt — just close directly
            If ReturnToReportAction IsNot Nothing Then
                ReturnToReportAction.Invoke()
                Return
            End If
            ' MainViewModel is found through the main window's DataContext. When it is found, the
            ' method always returns after navigating and never reaches the window-closing step.
            Dim mainWin = TryCast(System.Windows.Application.Current.MainWindow, System.Windows.Window)
            If mainWin IsNot Nothing Then
                Dim mainVm = TryCast(mainWin.DataContext, MainViewModel)
                If mainVm IsNot Nothing Then
                    If mainVm.CanGoBack Then
                        mainVm.GoBack()
                    Else
                        If mainVm.OpenHomeCommand IsNot Nothing Then mainVm.OpenHomeCommand.Execute(Nothing)
                    End If
                    Return
                End If
            End If
            Dim win = System.Windows.Application.Current.Windows.OfType(Of System.Windows.Window)().FirstOrDefault(Function(w) w.IsActive)
            If win IsNot Nothing AndAlso win IsNot System.Windows.Application.Current.MainWindow Then win.Close()
        Catch
        End Try
    End Sub

#End Region

End Class

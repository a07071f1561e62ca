' Drives a WPF purchase entry screen that records either supplier purchases or, when constructed
' in old purchase mode, purchases of old items from customers, and then renders a PDF voucher or
' invoice. Header properties feed two grids of PurchaseRowViewModel and ServiceRowViewModel rows,
' each built with a reference back to this view model. UpdateTotals folds those rows into weight
' sums, GST, TDS, round-off and net amount. Supplier, category, purity, make and service lists
' come from DataCache or GarsaVia.DBHelper calls made in the constructor, which then calls
' ResetForm to start a blank bill. While an entry is loaded for edit, the _isRecalling flag stops
' setters from pushing header values into rows or raising duplicate warnings, and
' _isManualRoundOff decides whether the net amount is re-rounded or keeps a typed round-off.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows
Imports Microsoft.Win32
Imports GarsaVia
Imports BizObjs

''' <summary>
''' Most setters below call SetProperty and act only when it returns True, so assigning an unchanged
''' value skips their cascades. Several computed values are written straight to their backing
''' fields, followed by a manual OnPropertyChanged, wherever the setter's own side effects must not
''' run.
''' </summary>
Public Class PurchaseEntryViewModel
    Inherits ViewModelBase

    ' --- Header Properties ---
    Private _irNumber As String = ""
    Public Property IRNumber As String
        Get
            Return _irNumber
        End Get
        Set(value As String)
            Me.SetProperty(_irNumber, value, "IRNumber")
        End Set
    End Property
    Private _transactionDate As DateTime = DateTime.Today
    Public Property TransactionDate As DateTime
        Get
            Return _transactionDate
        End Get
        Set(value As DateTime)
            Me.SetProperty(_transactionDate, value, "TransactionDate")
        End Set
    End Property
    Private _billDate As DateTime = DateTime.Today

    ''' <summary>
    ''' BillDate is the as-on date sent to GET_CUMULATIVE_PURCHASES, so a date change reruns
    ''' RecalculateDependentTotals to refresh TDS, total amount and net amount for the new cut-off.
    ''' </summary>
    Public Property BillDate As DateTime
        Get
            Return _billDate
        End Get
        Set(value As DateTime)
            If Me.SetProperty(_billDate, value, "BillDate") Then
                RecalculateDependentTotals()
            End If
        End Set
    End Property
    Private _selectedSupplier As SupplierItem = Nothing
    ''' <summary>
    ''' Selecting a supplier copies its details through UpdateSupplierDetails, which also sets
    ''' GSTNumber and so decides local versus interstate GST; the bill number is then checked
    ''' against that supplier. CheckExistingMobileAndLoadDetails assigns the backing field instead,
    ''' so none of this runs when a supplier is picked by mobile number.
    ''' </summary>
    Public Property SelectedSupplier As SupplierItem
        Get
            Return _selectedSupplier
        End Get
        Set(value As SupplierItem)
            If Me.SetProperty(_selectedSupplier, value, "SelectedSupplier") Then
                UpdateSupplierDetails()
                CheckDuplicateBillAndSupplierWarning()
            End If
        End Set
    End Property
    Private _receiptType As String = ""
    ''' <summary>
    ''' Outside old purchase mode, "Bill of Supply" in any letter case and with surrounding spaces
    ''' is stored as "Tax Invoice", so a normal purchase never gets that type through this setter.
    ''' LoadPurchaseForEdit writes _receiptType directly and is not subject to this coercion.
    ''' </summary>
    Public Property ReceiptType As String
        Get
            Return _receiptType
        End Get
        Set(value As String)
            If Not IsOldPurchaseOnly AndAlso value IsNot Nothing AndAlso value.Trim().Equals("Bill of Supply", StringComparison.OrdinalIgnoreCase) Then
                value = "Tax Invoice"
            End If
            Me.SetProperty(_receiptType, value, "ReceiptType")
        End Set
    End Property
    Private _billMode As String = ""
    ''' <summary>
    ''' IsFixedBillMode and IsBillRateVisible are derived from _billMode, so their change
    ''' notifications are raised here. Outside a recall, every row recalculates its rate and cost
    ''' and refreshes its rate read-only state. During a recall, the rows hold the figures loaded
    ''' from the database and are left alone. Totals are not re-summed here.
    ''' </summary>
    Public Property BillMode As String
        Get
            Return _billMode
        End Get
        Set(value As String)
            If Me.SetProperty(_billMode, value, "BillMode") Then
                OnPropertyChanged("IsFixedBillMode")
                OnPropertyChanged("IsBillRateVisible")
                If Not _isRecalling Then
                    For Each row In PurchaseRows
                        row.RecalculateRate()
                        row.RecalculateCost()
                        row.NotifyRateReadOnlyChanged()
                    Next
                End If
            End If
        End Set
    End Property

    Private _billRate As Decimal = 0
    ''' <summary>
    ''' Outside a recall, rows with no purity or a zero rate adopt the new bill rate, and every row
    ''' recalculates rate and cost before totals are summed. For example, with row A at purity 22
    ''' and rate 0 and row B at purity 22 and rate 6000, setting 6200 gives A 6200 while B keeps
    ''' 6000.
    ''' </summary>
    Public Property BillRate As Decimal
        Get
            Return _billRate
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_billRate, value, "BillRate") Then
                If Not _isRecalling Then
                    For Each row In PurchaseRows
                        If String.IsNullOrEmpty(row.Purity) OrElse row.Rate = 0 Then
                            row.Rate = value
                        End If
                        row.RecalculateRate()
                        row.RecalculateCost()
                    Next
                    UpdateTotals()
                End If
            End If
        End Set
    End Property

    Private _billPurity As String = ""
    ''' <summary>
    ''' BillPurity holds a bill-level fineness string such as those in BillPuritiesList. It is
    ''' translated to a karat value by GetKaratFromFineness and copied only into rows whose Purity
    ''' is still empty; every row then recalculates and totals are summed. Rows that already carry a
    ''' purity keep it.
    ''' </summary>
    Public Property BillPurity As String
        Get
            Return _billPurity
        End Get
        Set(value As String)
            If Me.SetProperty(_billPurity, value, "BillPurity") Then
                If Not _isRecalling Then
                    Dim karatVal As String = GetKaratFromFineness(value)
                    For Each row In PurchaseRows
                        If String.IsNullOrEmpty(row.Purity) Then
                            row.Purity = karatVal
                        End If
                        row.RecalculateRate()
                        row.RecalculateCost()
                    Next
                    UpdateTotals()
                End If
            End If
        End Set
    End Property

    Private _billCategory As String = ""
    ''' <summary>
    ''' Outside a recall, a category change overwrites every row's Description. In old purchase mode
    ''' an unsaved entry (CurrentPurchaseId zero or less) gets a fresh number, because
    ''' GenerateOldGoldBillNo sends the category. UpdateCategorySettings and the supplier filter run
    ''' even during a recall, so visibility flags, purity lists, bill modes, receipt types and the
    ''' supplier list follow the loaded category.
    ''' </summary>
    Public Property BillCategory As String
        Get
            Return _billCategory
        End Get
        Set(value As String)
            If Me.SetProperty(_billCategory, value, "BillCategory") Then
                If Not _isRecalling Then
                    For Each row In PurchaseRows
                        row.Description = value
                        row.RecalculateRate()
                    Next

                    If IsOldPurchaseOnly AndAlso Me.CurrentPurchaseId <= 0 Then
                        Me.BillInvoiceNo = GenerateOldGoldBillNo(Me.BillDate, BranchHelper.GetCurrentBranchId())
                    End If
                End If
                Call UpdateCategorySettings()
                FilterSuppliersListByCategory()
            End If
        End Set
    End Property

    Private _billInvoiceNo As String = ""
    ''' <summary>
    ''' Bill numbers are held in upper case, with Nothing stored as an empty string, so the
    ''' duplicate check and the saved value do not depend on how the user typed them.
    ''' </summary>
    Public Property BillInvoiceNo As String
        Get
            Return _billInvoiceNo
        End Get
        Set(value As String)
            Dim upperValue As String = If(value IsNot Nothing, value.ToUpper(), "")
            If Me.SetProperty(_billInvoiceNo, upperValue, "BillInvoiceNo") Then
                CheckDuplicateBillAndSupplierWarning()
            End If
        End Set
    End Property
    Private _gstNumber As String = ""
    ''' <summary>
    ''' The first two characters of the GSTIN are compared with the state code of the supplier's
    ''' branch, or branch 1 when it has none. If that branch code does not parse, the literal 32 is
    ''' compared instead. An empty GSTIN, one shorter than two characters, or one whose prefix is
    ''' not a number leaves the supplier local. For example, a GSTIN starting 29 against branch code
    ''' 29 is local, while 27 against 29 makes the supplier interstate.
    ''' </summary>
    Public Property GSTNumber As String
        Get
            Return _gstNumber
        End Get
        Set(value As String)
            If Me.SetProperty(_gstNumber, value, "GSTNumber") Then
                Dim isLocal As Boolean = True

                If Not String.IsNullOrEmpty(value) AndAlso value.Length >= 2 Then
                    Dim sGstCode As Integer
                    If Integer.TryParse(value.Substring(0, 2), sGstCode) Then
                        Dim bGstCode As Integer
                        If Integer.TryParse(BranchHelper.GetBranchStateCode(If(SelectedSupplier IsNot Nothing AndAlso SelectedSupplier.BranchId.HasValue, SelectedSupplier.BranchId.Value, 1)), bGstCode) Then
                            isLocal = (sGstCode = bGstCode)
                        Else
                            isLocal = (sGstCode = 32)
                        End If
                    End If
                End If

                IsLocalSupplier = isLocal
                UpdateTotals()
            End If
        End Set
    End Property
    Private _isLocalSupplier As Boolean = True
    ''' <summary>
    ''' Switching between local and interstate renames the service tax columns, and UpdateTotals
    ''' moves goods and service tax between CGST/SGST and IGST.
    ''' </summary>
    Public Property IsLocalSupplier As Boolean
        Get
            Return _isLocalSupplier
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_isLocalSupplier, value, "IsLocalSupplier") Then
                OnPropertyChanged("IsInterstateSupplier")
                OnPropertyChanged("ServiceCGSTHeader")
                OnPropertyChanged("ServiceSGSTHeader")

                If Me.ServiceRows IsNot Nothing Then
                    ' Assigning each service row's GstPer to itself runs that property's setter
                    ' again, now under the new local or interstate state, before totals are
                    ' summed.
                    For Each sRow In Me.ServiceRows
                        sRow.GstPer = sRow.GstPer
                    Next
                End If

                UpdateTotals()
            End If
        End Set
    End Property
    Public ReadOnly Property IsInterstateSupplier As Boolean
        Get
            Return Not _isLocalSupplier
        End Get
    End Property

    ''' <summary>
    ''' For an interstate supplier the first service tax column is labelled IGST and the second
    ''' header is blank; UpdateTotals then adds both service CGST and SGST amounts into IGST.
    ''' </summary>
    Public ReadOnly Property ServiceCGSTHeader As String
        Get
            Return If(IsLocalSupplier, "CGST", "IGST")
        End Get
    End Property

    Public ReadOnly Property ServiceSGSTHeader As String
        Get
            Return If(IsLocalSupplier, "SGST", "")
        End Get
    End Property

    ''' <summary>
    ''' AddressLine1 and AddressLine2 mirror Address1 and Address2 whenever a supplier is selected.
    ''' The old purchase save and the old purchase PDF header read Address1 and Address2 instead.
    ''' </summary>
    Private _addressLine1 As String = ""
    Public Property AddressLine1 As String
        Get
            Return _addressLine1
        End Get
        Set(value As String)
            Me.SetProperty(_addressLine1, value, "AddressLine1")
        End Set
    End Property
    Private _addressLine2 As String = ""
    Public Property AddressLine2 As String
        Get
            Return _addressLine2
        End Get
        Set(value As String)
            Me.SetProperty(_addressLine2, value, "AddressLine2")
        End Set
    End Property
    Private _address1 As String = ""
    Public Property Address1 As String
        Get
            Return _address1
        End Get
        Set(value As String)
            Me.SetProperty(_address1, value, "Address1")
        End Set
    End Property
    Private _address2 As String = ""
    Public Property Address2 As String
        Get
            Return _address2
        End Get
        Set(value As String)
            Me.SetProperty(_address2, value, "Address2")
        End Set
    End Property
    Private _pin As String = ""
    ''' <summary>
    ''' FetchPincodeDetails refills PostOfficesList with every post office name returned for the
    ''' current pin, upper-cased, and the first entry becomes Post.
    ''' </summary>
    Private _postOfficesList As New ObservableCollection(Of String)()
    Public Property PostOfficesList As ObservableCollection(Of String)
        Get
            Return _postOfficesList
        End Get
        Set(value As ObservableCollection(Of String))
            Me.SetProperty(_postOfficesList, value, "PostOfficesList")
        End Set
    End Property
    ''' <summary>
    ''' Only a change to a value whose trimmed length is 6 starts a lookup. The returned task is not
    ''' awaited, so the setter returns at once. Post, District and State arrive later on the UI
    ''' thread, and only if the pin is still the same by then.
    ''' </summary>
    Public Property Pin As String
        Get
            Return _pin
        End Get
        Set(value As String)
            If Me.SetProperty(_pin, value, "Pin") Then
                If value IsNot Nothing AndAlso value.Trim().Length = 6 Then
                    FetchPincodeDetails(value.Trim())
                End If
            End If
        End Set
    End Property
    Private _post As String = ""
    Public Property Post As String
        Get
            Return _post
        End Get
        Set(value As String)
            Me.SetProperty(_post, value, "Post")
        End Set
    End Property

    Private _district As String = ""
    Public Property District As String
        Get
            Return _district
        End Get
        Set(value As String)
            Me.SetProperty(_district, value, "District")
        End Set
    End Property

    Private _state As String = ""
    Public Property State As String
        Get
            Return _state
        End Get
        Set(value As String)
            Me.SetProperty(_state, value, "State")
        End Set
    End Property
    Private _supplierName As String = ""
    Public Property SupplierName As String
        Get
            Return _supplierName
        End Get
        Set(value As String)
            Me.SetProperty(_supplierName, value, "SupplierName")
        End Set
    End Property
    Private _mobile As String = ""
    ''' <summary>
    ''' Changing Mobile tries to match an existing supplier by number, so that name and address fill
    ''' themselves in.
    ''' </summary>
    Public Property Mobile As String
        Get
            Return _mobile
        End Get
        Set(value As String)
            If Me.SetProperty(_mobile, value, "Mobile") Then
                ' Mobile entering auto-populate
                CheckExistingMobileAndLoadDetails(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Matching needs at least four characters after trimming. It compares the trimmed number for
    ''' equality with each supplier's trimmed Mobile across the full _allSuppliers list, not the
    ''' category-filtered SuppliersList. When numbers repeat, the first match in list order wins.
    ''' Nothing is cleared when no supplier matches, so a typed name and address stay.
    ''' </summary>
    Private Sub CheckExistingMobileAndLoadDetails(mobileNo As String)
        If String.IsNullOrWhiteSpace(mobileNo) Then Return

        Dim cleanMobile As String = mobileNo.Trim()
        If cleanMobile.Length < 4 Then Return

        If _allSuppliers Is Nothing Then Return

        Dim matchedSupplier = _allSuppliers.FirstOrDefault(Function(s) s.Mobile IsNot Nothing AndAlso s.Mobile.Trim() = cleanMobile)

        If matchedSupplier IsNot Nothing Then
            ' The backing field is written and SelectedSupplier is raised by hand, so the setter's
            ' UpdateSupplierDetails, GST locality, TDS and duplicate checks do not run. Only name
            ' and address are copied, and assigning Pin can start a pincode lookup.
            _selectedSupplier = matchedSupplier
            OnPropertyChanged("SelectedSupplier")
            SupplierName = matchedSupplier.Name
            Address1 = matchedSupplier.Address1
            Address2 = matchedSupplier.Address2
            Pin = matchedSupplier.Pin
            Post = matchedSupplier.Post
            District = matchedSupplier.District
            State = matchedSupplier.State
        End If
    End Sub
    Private _bankPassbookPath As String = ""
    Public Property BankPassbookPath As String
        Get
            Return _bankPassbookPath
        End Get
        Set(value As String)
            Me.SetProperty(_bankPassbookPath, value, "BankPassbookPath")
        End Set
    End Property
    Public Property BrowseBankPassbookCommand As RelayCommand
    Private _remarks As String = ""
    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            Me.SetProperty(_remarks, value, "Remarks")
        End Set
    End Property
    Private _isOldPurchaseOnly As Boolean = False
    ''' <summary>
    ''' Every visibility, header and title property that depends on the mode is re-announced here.
    ''' The constructor assigns _isOldPurchaseOnly directly, before any list exists, so this cascade
    ''' matters only for later changes.
    ''' </summary>
    Public Property IsOldPurchaseOnly As Boolean
        Get
            Return _isOldPurchaseOnly
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_isOldPurchaseOnly, value, "IsOldPurchaseOnly") Then
                ' Re-evaluate conditional visibility properties
                OnPropertyChanged("IsNormalPurchaseVisible")
                OnPropertyChanged("ScreenTitle")
                OnPropertyChanged("ItemNameHeader")
                OnPropertyChanged("IsGstVisible")
                OnPropertyChanged("IsBillNoVisible")
                OnPropertyChanged("IsBillDateVisible")
                OnPropertyChanged("IsQuickLedgerVisible")
                OnPropertyChanged("IsSupplierBalanceVisible")
                OnPropertyChanged("IsReceiptTypeVisible")
                OnPropertyChanged("IsBillModeVisible")
                OnPropertyChanged("IsBillRateVisible")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When a caller supplies this action, both a successful save and the close command invoke it
    ''' instead of resetting the form or closing a window.
    ''' </summary>
    Public Property ReturnToReportAction As Action = Nothing

    Private _selectedRow As PurchaseRowViewModel
    Public Property SelectedRow As PurchaseRowViewModel
        Get
            Return _selectedRow
        End Get
        Set(value As PurchaseRowViewModel)
            Me.SetProperty(_selectedRow, value, "SelectedRow")
        End Set
    End Property

    Private _selectedServiceRow As ServiceRowViewModel
    Public Property SelectedServiceRow As ServiceRowViewModel
        Get
            Return _selectedServiceRow
        End Get
        Set(value As ServiceRowViewModel)
            Me.SetProperty(_selectedServiceRow, value, "SelectedServiceRow")
        End Set
    End Property

    ''' <summary>
    ''' SelectedPurchaseRow is another name for SelectedRow; setting it through this name raises its
    ''' own notification in addition to the one raised by SelectedRow.
    ''' </summary>
    Public Property SelectedPurchaseRow As PurchaseRowViewModel
        Get
            Return Me.SelectedRow
        End Get
        Set(value As PurchaseRowViewModel)
            Me.SelectedRow = value
            OnPropertyChanged("SelectedPurchaseRow")
        End Set
    End Property

    Public ReadOnly Property ItemNameHeader As String
        Get
            Return If(IsOldPurchaseOnly, "Item Name", "Category")
        End Get
    End Property

    ''' <summary>
    ''' These setters discard the value, so two-way bindings can write without error while the value
    ''' stays derived from IsOldPurchaseOnly.
    ''' </summary>
    Public Property IsNormalPurchaseVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property ScreenTitle As String
        Get
            Return If(IsOldPurchaseOnly, "Old Purchase", "Purchase")
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property IsGstVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property IsBillNoVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public ReadOnly Property IsBillDateVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly
        End Get
    End Property

    Public ReadOnly Property IsQuickLedgerVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly
        End Get
    End Property

    Public ReadOnly Property IsSupplierBalanceVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly
        End Get
    End Property

    Public ReadOnly Property IsReceiptTypeVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly
        End Get
    End Property

    Public ReadOnly Property IsBillModeVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly
        End Get
    End Property

    ''' <summary>
    ''' The comparison ignores case, so "FIXED" loaded from a saved record also counts. An empty
    ''' BillMode counts as not fixed; UpdateBillModesAndReceiptTypes sets it empty for categories
    ''' that allow both modes.
    ''' </summary>
    Public ReadOnly Property IsFixedBillMode As Boolean
        Get
            Return String.Equals(_billMode, "Fixed", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' The bill rate field shows only for normal purchases whose mode is not Fixed. This matches
    ''' SaveEntry, which requires a positive BillRate only in that case, and not for old categories.
    ''' </summary>
    Public ReadOnly Property IsBillRateVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly AndAlso Not IsFixedBillMode
        End Get
    End Property

    Public ReadOnly Property IsTdsVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly
        End Get
    End Property

    ''' <summary>
    ''' The balance figures and their texts are reset to zero and empty whenever the supplier
    ''' changes or the form resets.
    ''' </summary>
    Private _metalBalance As Double = 0.0
    Public Property MetalBalance As Double
        Get
            Return _metalBalance
        End Get
        Set(value As Double)
            Me.SetProperty(_metalBalance, value, "MetalBalance")
        End Set
    End Property

    Private _fineBalance As Double = 0.0
    Public Property FineBalance As Double
        Get
            Return _fineBalance
        End Get
        Set(value As Double)
            Me.SetProperty(_fineBalance, value, "FineBalance")
        End Set
    End Property
    Private _metalBalanceText As String = ""
    Public Property MetalBalanceText As String
        Get
            Return _metalBalanceText
        End Get
        Set(value As String)
            Me.SetProperty(_metalBalanceText, value, "MetalBalanceText")
        End Set
    End Property
    Private _fineBalanceText As String = ""
    Public Property FineBalanceText As String
        Get
            Return _fineBalanceText
        End Get
        Set(value As String)
            Me.SetProperty(_fineBalanceText, value, "FineBalanceText")
        End Set
    End Property
    ' --- Combo Box Lists ---
    Private _allSuppliers As List(Of SupplierItem)
    ''' <summary>
    ''' _allSuppliers holds every loaded supplier and is what mobile matching searches.
    ''' SuppliersList is what the combo shows; FilterSuppliersListByCategory narrows it for MELTED
    ''' GOLD, and LoadPurchaseForEdit searches it.
    ''' </summary>
    Private _suppliersList As List(Of SupplierItem)
    Public Property SuppliersList As List(Of SupplierItem)
        Get
            Return _suppliersList
        End Get
        Set(value As List(Of SupplierItem))
            Me.SetProperty(_suppliersList, value, "SuppliersList")
        End Set
    End Property
    ''' <summary>
    ''' These lists start with fixed defaults in the constructor and are rebuilt by
    ''' UpdateBillModesAndReceiptTypes whenever category settings are applied.
    ''' </summary>
    Public Property ReceiptTypesList As ObservableCollection(Of String)
    Public Property BillModesList As ObservableCollection(Of String)

    ''' <summary>
    ''' PuritiesList holds karat strings for the row purity column, limited to the category's metal
    ''' and ordered by descending fineness. BillPuritiesList holds bill-level purities from
    ''' GET_BILL_PURITIES followed by the fixed values 99.5, 99.9 and 99.99.
    ''' </summary>
    Public Property PuritiesList As ObservableCollection(Of String)
    Public Property BillPuritiesList As ObservableCollection(Of String)
    Public Property ItemsList As ObservableCollection(Of String)
    Public Property MakesList As ObservableCollection(Of String)
    Public Property ServicesList As ObservableCollection(Of String)
    ''' <summary>
    ''' CategoriesTable is a copy of the category table holding only the active categories allowed
    ''' in the current mode, as built by LoadListsFromDatabase. GST percentages, HSN code,
    ''' visibility and the old-category check are all looked up here. A category missing from it
    ''' yields zero GST and the default visibility settings.
    ''' </summary>
    Public Property CategoriesTable As DataTable
    Private _isDiamondVisible As Boolean = True
    Private _stwtHeader As String = "Sct"
    Private _dwtHeader As String = "Dct"
    ''' <summary>
    ''' With diamonds visible, the stone and diamond weight columns are headed Sct and Dct;
    ''' otherwise they are headed Stwt and Dwt. While this is False, UpdateCategorySettings zeroes
    ''' every row's Dwt and Dchg.
    ''' </summary>
    Public Property IsDiamondVisible As Boolean
        Get
            Return _isDiamondVisible
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_isDiamondVisible, value, "IsDiamondVisible") Then
                StwtHeader = If(value, "Sct", "Stwt")
                DwtHeader = If(value, "Dct", "Dwt")
            End If
        End Set
    End Property

    Public Property StwtHeader As String
        Get
            Return _stwtHeader
        End Get
        Set(value As String)
            Me.SetProperty(_stwtHeader, value, "StwtHeader")
        End Set
    End Property

    Public Property DwtHeader As String
        Get
            Return _dwtHeader
        End Get
        Set(value As String)
            Me.SetProperty(_dwtHeader, value, "DwtHeader")
        End Set
    End Property
    Private _isAlloyVisible As Boolean = True
    Public Property IsAlloyVisible As Boolean
        Get
            Return _isAlloyVisible
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isAlloyVisible, value, "IsAlloyVisible")
        End Set
    End Property
    Private _isServicesVisible As Boolean = True
    ''' <summary>
    ''' In old purchase mode services are always hidden, both on read and on write. Hiding the grid
    ''' clears its rows and leaves one blank row, so the grid keeps a row to edit and UpdateTotals
    ''' drops any service value and tax from the bill.
    ''' </summary>
    Public Property IsServicesVisible As Boolean
        Get
            If IsOldPurchaseOnly Then Return False
            Return _isServicesVisible
        End Get
        Set(value As Boolean)
            If IsOldPurchaseOnly Then value = False

            If Me.SetProperty(_isServicesVisible, value, "IsServicesVisible") Then
                If Not value AndAlso Me.ServiceRows IsNot Nothing Then
                    Me.ServiceRows.Clear()
                    Dim sRow As New ServiceRowViewModel(Me)
                    Me.ServiceRows.Add(sRow)
                    UpdateTotals()
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Category checks match a substring of the trimmed, upper-cased name, so any category whose
    ''' name contains LOOSE DIAMOND qualifies whatever surrounds it and whatever its case.
    ''' </summary>
    Public ReadOnly Property IsLooseDiamondCategory As Boolean
        Get
            If String.IsNullOrEmpty(BillCategory) Then
                Return False
            End If
            Return BillCategory.Trim().ToUpper().Contains("LOOSE DIAMOND")
        End Get
    End Property

    Public ReadOnly Property IsLooseStonesCategory As Boolean
        Get
            If String.IsNullOrEmpty(BillCategory) Then
                Return False
            End If
            Return BillCategory.Trim().ToUpper().Contains("LOOSE STONE")
        End Get
    End Property

    ''' <summary>
    ''' ALLOW is matched alongside ALLOY, so a category spelt with either word is treated as copper
    ''' or alloy.
    ''' </summary>
    Public ReadOnly Property IsCopperOrAlloyCategory As Boolean
        Get
            If String.IsNullOrEmpty(BillCategory) Then
                Return False
            End If
            Dim catName As String = BillCategory.Trim().ToUpper()
            Return catName.Contains("COPPER") OrElse catName.Contains("ALLOY") OrElse catName.Contains("ALLOW")
        End Get
    End Property

    ''' <summary>
    ''' A special grid category changes which weight marks a row as active in SaveEntry: Dwt for
    ''' loose diamond, Stwt for loose stone, Grwt otherwise. It also limits the per-row checks to
    ''' weight and rate.
    ''' </summary>
    Public ReadOnly Property IsSpecialGridCategory As Boolean
        Get
            Return IsLooseDiamondCategory OrElse IsLooseStonesCategory OrElse IsCopperOrAlloyCategory
        End Get
    End Property

    ''' <summary>
    ''' A name containing OLD is enough; otherwise the category's row in CategoriesTable is
    ''' consulted, and a CategoryType of OLD also counts. Any failure in the lookup is swallowed and
    ''' reads as not old. Old categories skip the unit, stone charge, diamond charge, bill purity
    ''' and bill rate checks in SaveEntry, and they hide the services grid.
    ''' </summary>
    Public ReadOnly Property IsOldCategory As Boolean
        Get
            If String.IsNullOrEmpty(BillCategory) Then Return False

            Dim cat = BillCategory.Trim().ToUpper()

            If cat.Contains("OLD") OrElse cat.Contains("PURCHASEOLD") Then Return True

            If CategoriesTable IsNot Nothing Then
                Try
                    ' Apostrophes are doubled to keep the DataTable filter expression valid; a
                    ' name such as MEN'S RING becomes 'MEN''S RING' in the filter.
                    Dim rows = CategoriesTable.Select($"CategoryName = '{cat.Replace("'", "''")}'")

                    If rows.Length > 0 AndAlso CategoriesTable.Columns.Contains("CategoryType") Then
                        Dim catType As String = rows(0)("CategoryType").ToString().ToUpper()
                        If catType = "OLD" Then Return True
                    End If
                Catch ex As Exception
                End Try
            End If

            Return False
        End Get
    End Property
    Public Property PurchaseRows As ObservableCollection(Of PurchaseRowViewModel)
    Public Property ServiceRows As ObservableCollection(Of ServiceRowViewModel)
    Public Property PuritiesTable As DataTable
    Public Property ServicesTable As DataTable

    ''' <summary>
    ''' Returns the karat for a fineness value. The input comes back unchanged when the table is
    ''' missing, the input is empty or unparsable, or no row matches. The text is parsed with
    ''' invariant culture and matched numerically, and the first row's Karat is formatted with up to
    ''' two decimals. For example, if the table has a row with Fineness 91.6 and Karat 22, "91.6"
    ''' returns "22"; a Karat of 22.50 would come back as "22.5".
    ''' </summary>
    Public Function GetKaratFromFineness(finenessVal As String) As String
        If PuritiesTable Is Nothing OrElse String.IsNullOrEmpty(finenessVal) Then Return finenessVal
        Dim fVal As Decimal
        If Decimal.TryParse(finenessVal, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, fVal) Then
            Dim rows = PuritiesTable.Select($"Fineness = {fVal.ToString(System.Globalization.CultureInfo.InvariantCulture)}")
            If rows.Length > 0 Then
                Return Convert.ToDecimal(rows(0)("Karat")).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
            End If
        End If
        Return finenessVal
    End Function

    ' --- Constructors ---
    Public Sub New()
        ' The parameterless constructor opens the normal purchase screen.
        Me.New(False)
    End Sub

    ''' <summary>
    ''' Construction order matters. The mode field is set first so everything below sees it; then
    ''' suppliers and lists are loaded and commands are wired. LoadListsFromDatabase must run before
    ''' ResetForm, because ResetForm picks the first item of ItemsList in old mode and the category
    ''' cascade it starts reads CategoriesTable and PuritiesTable.
    ''' </summary>
    Public Sub New(oldPurchaseMode As Boolean)
        _isOldPurchaseOnly = oldPurchaseMode
        ' Each totals collection holds only this instance, giving a one-item sequence whose single
        ' item exposes the totals properties.
        _purchaseTotalsCollection = New List(Of PurchaseEntryViewModel) From {Me}
        _servicesTotalsCollection = New List(Of PurchaseEntryViewModel) From {Me}

        Dim loadedSuppliers As New List(Of SupplierItem)()
        Try
            Dim supTable As DataTable = DataCache.SuppliersTable
            ' The cached supplier table is used unless it is missing, lacks an AcName column or is
            ' empty; in those cases GET_SUPPLIERS is queried directly.
            If supTable Is Nothing OrElse Not supTable.Columns.Contains("AcName") OrElse supTable.Rows.Count = 0 Then
                supTable = GarsaVia.DBHelper.ExecutePurchaseGen("GET_SUPPLIERS", Nothing)
            End If
            If supTable IsNot Nothing Then
                For Each row As DataRow In supTable.Rows
                    Dim acName As String = If(supTable.Columns.Contains("AcName") AndAlso Not IsDBNull(row("AcName")), Convert.ToString(row("AcName")), "")
                    ' A row is skipped when its name is blank or contains CASH in any case. It is
                    ' kept when there is no LedgerType column, its LedgerType is null, or its
                    ' LedgerType reads SUPPLIER after trimming and upper-casing.
                    If Not String.IsNullOrWhiteSpace(acName) AndAlso Not acName.ToUpper().Contains("CASH") Then
                        If Not supTable.Columns.Contains("LedgerType") OrElse IsDBNull(row("LedgerType")) OrElse row("LedgerType").ToString().Trim().ToUpper() = "SUPPLIER" Then
                            Dim acCode As String = If(supTable.Columns.Contains("AcCode") AndAlso Not IsDBNull(row("AcCode")), Convert.ToString(row("AcCode")), "")
                            Dim supBranchId As Integer? = Nothing
                            If supTable.Columns.Contains("BranchId") AndAlso Not IsDBNull(row("BranchId")) Then
                                supBranchId = Convert.ToInt32(row("BranchId"))
                            End If
                            Dim email As String = If(supTable.Columns.Contains("Email") AndAlso Not IsDBNull(row("Email")), Convert.ToString(row("Email")), "")
                            ' The contact number comes from the first present, non-null column
                            ' among Mobile, Phone, Mobile1 and Phone1, in that order.
                            Dim mobileNo As String = ""
                            If supTable.Columns.Contains("Mobile") AndAlso Not IsDBNull(row("Mobile")) Then
                                mobileNo = Convert.ToString(row("Mobile"))
                            ElseIf supTable.Columns.Contains("Phone") AndAlso Not IsDBNull(row("Phone")) Then
                                mobileNo = Convert.ToString(row("Phone"))
                            ElseIf supTable.Columns.Contains("Mobile1") AndAlso Not IsDBNull(row("Mobile1")) Then
                                mobileNo = Convert.ToString(row("Mobile1"))
                            ElseIf supTable.Columns.Contains("Phone1") AndAlso Not IsDBNull(row("Phone1")) Then
                                mobileNo = Convert.ToString(row("Phone1"))
                            End If
                            Dim gstin As String = If(supTable.Columns.Contains("GSTIN") AndAlso Not IsDBNull(row("GSTIN")), Convert.ToString(row("GSTIN")), "")
                            Dim addr1 As String = If(supTable.Columns.Contains("Address1") AndAlso Not IsDBNull(row("Address1")), Convert.ToString(row("Address1")), "")
                            Dim addr2 As String = If(supTable.Columns.Contains("Address2") AndAlso Not IsDBNull(row("Address2")), Convert.ToString(row("Address2")), "")
                            Dim addr3 As String = If(supTable.Columns.Contains("Address3") AndAlso Not IsDBNull(row("Address3")), Convert.ToString(row("Address3")), "")
                            Dim supPost As String = If(supTable.Columns.Contains("Post") AndAlso Not IsDBNull(row("Post")), Convert.ToString(row("Post")), "")
                            Dim supPin As String = If(supTable.Columns.Contains("Pin") AndAlso Not IsDBNull(row("Pin")), Convert.ToString(row("Pin")), "")
                            Dim supDistrict As String = If(supTable.Columns.Contains("District") AndAlso Not IsDBNull(row("District")), Convert.ToString(row("District")), "")
                            Dim supState As String = If(supTable.Columns.Contains("State") AndAlso Not IsDBNull(row("State")), Convert.ToString(row("State")), "")
                            Dim stateCode As String = If(supTable.Columns.Contains("StateCode") AndAlso Not IsDBNull(row("StateCode")), Convert.ToString(row("StateCode")), "")
                            ' Missing TDS settings default to a threshold of 5000000 and a percent
                            ' of 0.1. The percent is later divided by 100, so 0.1 multiplies the
                            ' taxable portion by 0.001.
                            Dim tdsThreshold As Decimal = If(supTable.Columns.Contains("TdsThreshold") AndAlso Not IsDBNull(row("TdsThreshold")), Convert.ToDecimal(row("TdsThreshold")), 5000000D)
                            Dim tdsPercent As Decimal = If(supTable.Columns.Contains("TdsPercent") AndAlso Not IsDBNull(row("TdsPercent")), Convert.ToDecimal(row("TdsPercent")), 0.1D)
                            loadedSuppliers.Add(New SupplierItem(acCode, supBranchId, acName, email, mobileNo, gstin, addr1, addr2, addr3, supPost, supPin, supDistrict, supState, stateCode, tdsThreshold, tdsPercent, ""))
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        ' The list is declared outside the Try and exceptions are swallowed, so a failure partway
        ' leaves whatever suppliers were parsed before it, possibly none, as the supplier list.
        _allSuppliers = loadedSuppliers
        SuppliersList = loadedSuppliers

        ' These list defaults are replaced once ResetForm sets a category and
        ' UpdateBillModesAndReceiptTypes runs.
        ReceiptTypesList = New ObservableCollection(Of String) From {"Tax Invoice", "Labour Bill", "Labour Invoice", "None"}
        BillModesList = New ObservableCollection(Of String) From {"Fixed", "Unfixed"}
        ServicesList = New ObservableCollection(Of String)()
        PuritiesList = New ObservableCollection(Of String)()
        BillPuritiesList = New ObservableCollection(Of String)()
        ItemsList = New ObservableCollection(Of String)()
        MakesList = New ObservableCollection(Of String)()
        PurchaseRows = New ObservableCollection(Of PurchaseRowViewModel)()
        ServiceRows = New ObservableCollection(Of ServiceRowViewModel)()

        ' The remove commands use lambdas so that the command parameter, a specific row from the
        ' grid, reaches the remove method; the other commands ignore their parameter.
        NewCommand = New RelayCommand(AddressOf ResetForm, Nothing)
        SaveCommand = New RelayCommand(AddressOf SaveEntry, Nothing)
        CloseCommand = New RelayCommand(AddressOf CloseWindow, Nothing)
        AddRowCommand = New RelayCommand(AddressOf AddPurchaseRow, Nothing)
        RemoveRowCommand = New RelayCommand(Sub(param As Object) RemovePurchaseRow(param), Nothing)
        AddServiceRowCommand = New RelayCommand(AddressOf AddServiceRow, Nothing)
        RemoveServiceRowCommand = New RelayCommand(Sub(param As Object) RemoveServiceRow(param), Nothing)
        ClearGridEntriesCommand = New RelayCommand(AddressOf ClearGridEntries, Nothing)
        OpenQuickLedgerCommand = New RelayCommand(AddressOf OpenQuickLedger, Nothing)
        BrowseBankPassbookCommand = New RelayCommand(AddressOf BrowseBankPassbook, Nothing)

        LoadListsFromDatabase()
        ResetForm()
    End Sub

    ''' <summary>
    ''' Refreshes the cache, then rebuilds the supplier list with the same rules as the constructor.
    ''' _allSuppliers is replaced only after the whole table has parsed, and the category filter is
    ''' reapplied instead of assigning SuppliersList directly. A failure while reading the table
    ''' leaves both lists as they were.
    ''' </summary>
    Public Sub ReloadSuppliers()
        Try
            DataCache.RefreshSuppliers()
            Dim supTable As DataTable = DataCache.SuppliersTable
            If supTable Is Nothing OrElse Not supTable.Columns.Contains("AcName") OrElse supTable.Rows.Count = 0 Then
                supTable = GarsaVia.DBHelper.ExecutePurchaseGen("GET_SUPPLIERS", Nothing)
            End If
            Dim loadedSuppliers As New List(Of SupplierItem)()
            If supTable IsNot Nothing Then
                For Each row As DataRow In supTable.Rows
                    Dim acName As String = If(supTable.Columns.Contains("AcName") AndAlso Not IsDBNull(row("AcName")), Convert.ToString(row("AcName")), "")
                    If Not String.IsNullOrWhiteSpace(acName) AndAlso Not acName.ToUpper().Contains("CASH") Then
                        If Not supTable.Columns.Contains("LedgerType") OrElse IsDBNull(row("LedgerType")) OrElse row("LedgerType").ToString().Trim().ToUpper() = "SUPPLIER" Then
                            Dim acCode As String = If(supTable.Columns.Contains("AcCode") AndAlso Not IsDBNull(row("AcCode")), Convert.ToString(row("AcCode")), "")
                            Dim supBranchId As Integer? = Nothing
                            If supTable.Columns.Contains("BranchId") AndAlso Not IsDBNull(row("BranchId")) Then
                                supBranchId = Convert.ToInt32(row("BranchId"))
                            End If
                            Dim email As String = If(supTable.Columns.Contains("Email") AndAlso Not IsDBNull(row("Email")), Convert.ToString(row("Email")), "")
                            Dim mobileNo As String = ""
                            If supTable.Columns.Contains("Mobile") AndAlso Not IsDBNull(row("Mobile")) Then
                                mobileNo = Convert.ToString(row("Mobile"))
                            ElseIf supTable.Columns.Contains("Phone") AndAlso Not IsDBNull(row("Phone")) Then
                                mobileNo = Convert.ToString(row("Phone"))
                            ElseIf supTable.Columns.Contains("Mobile1") AndAlso Not IsDBNull(row("Mobile1")) Then
                                mobileNo = Convert.ToString(row("Mobile1"))
                            ElseIf supTable.Columns.Contains("Phone1") AndAlso Not IsDBNull(row("Phone1")) Then
                                mobileNo = Convert.ToString(row("Phone1"))
                            End If
                            Dim gstin As String = If(supTable.Columns.Contains("GSTIN") AndAlso Not IsDBNull(row("GSTIN")), Convert.ToString(row("GSTIN")), "")
                            Dim addr1 As String = If(supTable.Columns.Contains("Address1") AndAlso Not IsDBNull(row("Address1")), Convert.ToString(row("Address1")), "")
                            Dim addr2 As String = If(supTable.Columns.Contains("Address2") AndAlso Not IsDBNull(row("Address2")), Convert.ToString(row("Address2")), "")
                            Dim addr3 As String = If(supTable.Columns.Contains("Address3") AndAlso Not IsDBNull(row("Address3")), Convert.ToString(row("Address3")), "")
                            Dim supPost As String = If(supTable.Columns.Contains("Post") AndAlso Not IsDBNull(row("Post")), Convert.ToString(row("Post")), "")
                            Dim supPin As String = If(supTable.Columns.Contains("Pin") AndAlso Not IsDBNull(row("Pin")), Convert.ToString(row("Pin")), "")
                            Dim supDistrict As String = If(supTable.Columns.Contains("District") AndAlso Not IsDBNull(row("District")), Convert.ToString(row("District")), "")
                            Dim supState As String = If(supTable.Columns.Contains("State") AndAlso Not IsDBNull(row("State")), Convert.ToString(row("State")), "")
                            Dim stateCode As String = If(supTable.Columns.Contains("StateCode") AndAlso Not IsDBNull(row("StateCode")), Convert.ToString(row("StateCode")), "")
                            Dim tdsThreshold As Decimal = If(supTable.Columns.Contains("TdsThreshold") AndAlso Not IsDBNull(row("TdsThreshold")), Convert.ToDecimal(row("TdsThreshold")), 5000000D)
                            Dim tdsPercent As Decimal = If(supTable.Columns.Contains("TdsPercent") AndAlso Not IsDBNull(row("TdsPercent")), Convert.ToDecimal(row("TdsPercent")), 0.1D)
                            loadedSuppliers.Add(New SupplierItem(acCode, supBranchId, acName, email, mobileNo, gstin, addr1, addr2, addr3, supPost, supPin, supDistrict, supState, stateCode, tdsThreshold, tdsPercent, ""))
                        End If
                    End If
                Next
            End If
            _allSuppliers = loadedSuppliers
            FilterSuppliersListByCategory()
        Catch ex As Exception
        End Try
    End Sub

    ' --- Grid Totals ---
    Private _totalQty As Integer = 0
    Public Property TotalQty As Integer
        Get
            Return _totalQty
        End Get
        Set(value As Integer)
            Me.SetProperty(_totalQty, value, "TotalQty")
        End Set
    End Property
    Private _totalGrwt As Decimal = 0
    Public Property TotalGrwt As Decimal
        Get
            Return _totalGrwt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalGrwt, value, "TotalGrwt")
        End Set
    End Property
    Private _totalStwt As Decimal = 0
    Public Property TotalStwt As Decimal
        Get
            Return _totalStwt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalStwt, value, "TotalStwt")
        End Set
    End Property
    Private _totalDwt As Decimal = 0
    Public Property TotalDwt As Decimal
        Get
            Return _totalDwt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalDwt, value, "TotalDwt")
        End Set
    End Property
    Private _totalAdwt As Decimal = 0
    Public Property TotalAdwt As Decimal
        Get
            Return _totalAdwt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalAdwt, value, "TotalAdwt")
        End Set
    End Property
    Private _totalNetWt As Decimal = 0
    Public Property TotalNetWt As Decimal
        Get
            Return _totalNetWt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalNetWt, value, "TotalNetWt")
        End Set
    End Property
    Private _totalPure As Decimal = 0
    Public Property TotalPure As Decimal
        Get
            Return _totalPure
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalPure, value, "TotalPure")
        End Set
    End Property
    Private _totalSchg As Decimal = 0
    Public Property TotalSchg As Decimal
        Get
            Return _totalSchg
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalSchg, value, "TotalSchg")
        End Set
    End Property
    Private _totalDchg As Decimal = 0
    Public Property TotalDchg As Decimal
        Get
            Return _totalDchg
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalDchg, value, "TotalDchg")
        End Set
    End Property
    Private _totalAchg As Decimal = 0
    Public Property TotalAchg As Decimal
        Get
            Return _totalAchg
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalAchg, value, "TotalAchg")
        End Set
    End Property
    Private _totalMchg As Decimal = 0
    Public Property TotalMchg As Decimal
        Get
            Return _totalMchg
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalMchg, value, "TotalMchg")
        End Set
    End Property
    Private _totalMtlCost As Decimal = 0
    Public Property TotalMtlCost As Decimal
        Get
            Return _totalMtlCost
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalMtlCost, value, "TotalMtlCost")
        End Set
    End Property
    Private _totalRowAmount As Decimal = 0
    Public Property TotalRowAmount As Decimal
        Get
            Return _totalRowAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalRowAmount, value, "TotalRowAmount")
        End Set
    End Property

    ' --- Services Grid Totals ---
    Private _servicesTotalValue As Decimal = 0
    Public Property ServicesTotalValue As Decimal
        Get
            Return _servicesTotalValue
        End Get
        Set(value As Decimal)
            Me.SetProperty(_servicesTotalValue, value, "ServicesTotalValue")
        End Set
    End Property
    Private _servicesTotalCGST As Decimal = 0
    Public Property ServicesTotalCGST As Decimal
        Get
            Return _servicesTotalCGST
        End Get
        Set(value As Decimal)
            Me.SetProperty(_servicesTotalCGST, value, "ServicesTotalCGST")
        End Set
    End Property
    Private _servicesTotalSGST As Decimal = 0
    Public Property ServicesTotalSGST As Decimal
        Get
            Return _servicesTotalSGST
        End Get
        Set(value As Decimal)
            Me.SetProperty(_servicesTotalSGST, value, "ServicesTotalSGST")
        End Set
    End Property
    Private _servicesTotalTotal As Decimal = 0
    Public Property ServicesTotalTotal As Decimal
        Get
            Return _servicesTotalTotal
        End Get
        Set(value As Decimal)
            Me.SetProperty(_servicesTotalTotal, value, "ServicesTotalTotal")
        End Set
    End Property
    Private _servicesTotalRdof As Decimal = 0
    Public Property ServicesTotalRdof As Decimal
        Get
            Return _servicesTotalRdof
        End Get
        Set(value As Decimal)
            Me.SetProperty(_servicesTotalRdof, value, "ServicesTotalRdof")
        End Set
    End Property
    Private _servicesTotalNetAmount As Decimal = 0
    Public Property ServicesTotalNetAmount As Decimal
        Get
            Return _servicesTotalNetAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_servicesTotalNetAmount, value, "ServicesTotalNetAmount")
        End Set
    End Property

    ' --- Footer Tax and Summaries ---
    Private _taxableValue As Decimal = 0
    ''' <summary>
    ''' A value typed by the user recomputes GST, TDS, totals and an automatic round-off through
    ''' OnTaxableValueManualChange. UpdateTotals and the edit loader write _taxableValue directly to
    ''' avoid that path.
    ''' </summary>
    Public Property TaxableValue As Decimal
        Get
            Return _taxableValue
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_taxableValue, value, "TaxableValue") Then
                OnTaxableValueManualChange()
            End If
        End Set
    End Property
    Private _cgstAmount As Decimal = 0
    ''' <summary>
    ''' Hand edits to a tax amount keep the current TDS and round-off rule and only re-add the
    ''' summary through UpdateTotalsOnManualSummaryChange.
    ''' </summary>
    Public Property CGSTAmount As Decimal
        Get
            Return _cgstAmount
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_cgstAmount, value, "CGSTAmount") Then
                UpdateTotalsOnManualSummaryChange()
            End If
        End Set
    End Property
    Private _sgstAmount As Decimal = 0
    Public Property SGSTAmount As Decimal
        Get
            Return _sgstAmount
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_sgstAmount, value, "SGSTAmount") Then
                UpdateTotalsOnManualSummaryChange()
            End If
        End Set
    End Property
    Private _igstAmount As Decimal = 0
    Public Property IGSTAmount As Decimal
        Get
            Return _igstAmount
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_igstAmount, value, "IGSTAmount") Then
                UpdateTotalsOnManualSummaryChange()
            End If
        End Set
    End Property

    Private _cgstPer As Decimal = 0D
    ''' <summary>
    ''' The percentage only feeds the label text and the per-row amounts sent on save; changing it
    ''' does not recompute CGSTAmount.
    ''' </summary>
    Public Property CGSTPer As Decimal
        Get
            Return _cgstPer
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_cgstPer, value, "CGSTPer") Then
                OnPropertyChanged("CGSTLabel")
            End If
        End Set
    End Property

    Private _sgstPer As Decimal = 0D
    Public Property SGSTPer As Decimal
        Get
            Return _sgstPer
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_sgstPer, value, "SGSTPer") Then
                OnPropertyChanged("SGSTLabel")
            End If
        End Set
    End Property

    Private _igstPer As Decimal = 0D
    Public Property IGSTPer As Decimal
        Get
            Return _igstPer
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_igstPer, value, "IGSTPer") Then
                OnPropertyChanged("IGSTLabel")
            End If
        End Set
    End Property

    Public ReadOnly Property CGSTLabel As String
        Get
            Return $"CGST @ {CGSTPer:0.00}%"
        End Get
    End Property

    Public ReadOnly Property SGSTLabel As String
        Get
            Return $"SGST @ {SGSTPer:0.00}%"
        End Get
    End Property

    Public ReadOnly Property IGSTLabel As String
        Get
            Return $"IGST @ {IGSTPer:0.00}%"
        End Get
    End Property

    ''' <summary>
    ''' The percent is shown with three decimals, so a supplier percent of 0.1 reads TDS @ 0.100%;
    ''' with no supplier the label reads 0.000%.
    ''' </summary>
    Public ReadOnly Property TDSLabel As String
        Get
            Dim tdsPer As Decimal = 0D
            If SelectedSupplier IsNot Nothing Then
                tdsPer = SelectedSupplier.TdsPercent
            End If
            Return $"TDS @ {tdsPer:0.000}%"
        End Get
    End Property

    ''' <summary>
    ''' Each read of the tooltip calls GetCumulativePurchases, so the database is queried whenever
    ''' bindings refresh it. It repeats the slab rule of RecalculateDependentTotals and shows the
    ''' unrounded figure next to the stored TDSAmount.
    ''' </summary>
    Public ReadOnly Property TDSToolTip As String
        Get
            If SelectedSupplier IsNot Nothing Then
                Dim priorTotal As Decimal = GetCumulativePurchases(SelectedSupplier.AcCode, BillDate, BillInvoiceNo)
                Dim threshold As Decimal = SelectedSupplier.TdsThreshold
                Dim tdsPer As Decimal = SelectedSupplier.TdsPercent

                Dim taxableToTds As Decimal = 0D
                ' Once prior purchases have reached the threshold, the whole taxable value is
                ' subject to TDS; if this bill crosses the threshold, only the excess is. For
                ' example, prior purchases of 4,900,000, a threshold of 5,000,000 and taxable
                ' value of 300,000 make 200,000 subject to TDS.
                If priorTotal >= threshold Then
                    taxableToTds = Me.TaxableValue
                ElseIf (priorTotal + Me.TaxableValue) > threshold Then
                    taxableToTds = (priorTotal + Me.TaxableValue) - threshold
                End If

                Dim toolTipText As String = $"TDS Calculation Details:{vbCrLf}" &
                                            $"- Supplier TDS Threshold: {threshold:N2}{vbCrLf}" &
                                            $"- Prior Cumulative Purchases (FY): {priorTotal:N2}{vbCrLf}" &
                                            $"- Current Taxable Value: {Me.TaxableValue:N2}{vbCrLf}" &
                                            $"- TDS Rate: {tdsPer:0.000}%"

                If taxableToTds > 0D Then
                    Dim calcTDS As Decimal = taxableToTds * (tdsPer / 100D)
                    toolTipText &= $"{vbCrLf}- Amount Subject to TDS: {taxableToTds:N2}{vbCrLf}" &
                                   $"- Calculated TDS: {calcTDS:N2} -> Rounded: {Me.TDSAmount:N0}"
                Else
                    toolTipText &= $"{vbCrLf}- Threshold not exceeded (No TDS)"
                End If
                Return toolTipText
            Else
                Return "No supplier selected"
            End If
        End Get
    End Property

    ' Running bill amount fields
    Private _totalValue As Decimal = 0
    ''' <summary>
    ''' An edited total value keeps TDS as it is and derives TotalAmount as value minus TDS. It then
    ''' either keeps a manual round-off or rounds to a whole number. For example, value 10,250.60
    ''' and TDS 10 give 10,240.60, which rounds to 10,241 with round-off 0.40.
    ''' </summary>
    Public Property TotalValue As Decimal
        Get
            Return _totalValue
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_totalValue, value, "TotalValue") Then
                _isUserManualTotals = True
                _totalAmount = _totalValue - TDSAmount
                OnPropertyChanged("TotalAmount")

                If _isManualRoundOff Then
                    _netAmount = _totalAmount + RoundOff
                Else
                    ' Math.Round on a Decimal rounds halves to the even neighbour by default, so
                    ' 1,234.5 becomes 1,234 and 1,235.5 becomes 1,236.
                    _netAmount = Math.Round(_totalAmount, 0)
                    _roundOff = _netAmount - _totalAmount
                    OnPropertyChanged("RoundOff")
                End If
                OnPropertyChanged("NetAmount")
            End If
        End Set
    End Property
    Private _tdsAmount As Decimal = 0
    Public Property TDSAmount As Decimal
        Get
            Return _tdsAmount
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_tdsAmount, value, "TDSAmount") Then
                UpdateTotalsOnManualSummaryChange()
            End If
        End Set
    End Property
    ''' <summary>
    ''' TDS is read-only while it is zero or negative, and editable once a positive amount has been
    ''' computed or loaded.
    ''' </summary>
    Public ReadOnly Property IsTdsReadOnly As Boolean
        Get
            Return _tdsAmount <= 0
        End Get
    End Property
    Private _totalAmount As Decimal = 0
    ''' <summary>
    ''' An edited total amount is taken as is; only the net amount and, in automatic mode, the
    ''' round-off follow from it. TDS and total value are not back-calculated.
    ''' </summary>
    Public Property TotalAmount As Decimal
        Get
            Return _totalAmount
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_totalAmount, value, "TotalAmount") Then
                _isUserManualTotals = True
                If _isManualRoundOff Then
                    _netAmount = _totalAmount + RoundOff
                Else
                    _netAmount = Math.Round(_totalAmount, 0)
                    _roundOff = _netAmount - _totalAmount
                    OnPropertyChanged("RoundOff")
                End If
                OnPropertyChanged("NetAmount")
            End If
        End Set
    End Property
    Private _roundOff As Decimal = 0
    ''' <summary>
    ''' Typing a round-off switches to manual mode, after which recalculations keep this round-off
    ''' and add it to the total amount. For example, total 1,000.40 with round-off -0.40 gives net
    ''' 1,000.
    ''' </summary>
    Public Property RoundOff As Decimal
        Get
            Return _roundOff
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_roundOff, value, "RoundOff") Then
                _isManualRoundOff = True
                _netAmount = TotalAmount + _roundOff
                OnPropertyChanged("NetAmount")
            End If
        End Set
    End Property
    Private _netAmount As Decimal = 0
    ''' <summary>
    ''' Typing a net amount also switches to manual mode and derives the round-off as net minus
    ''' total, so net 1,000 against total 1,000.40 stores -0.40.
    ''' </summary>
    Public Property NetAmount As Decimal
        Get
            Return _netAmount
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_netAmount, value, "NetAmount") Then
                _isManualRoundOff = True
                _roundOff = _netAmount - TotalAmount
                OnPropertyChanged("RoundOff")
            End If
        End Set
    End Property

    ''' <summary>
    ''' TotalItems counts every row in the grid, blank ones included, while TotalQty counts units
    ''' only on rows that have a weight or amount.
    ''' </summary>
    Private _totalItems As Integer = 0
    Public Property TotalItems As Integer
        Get
            Return _totalItems
        End Get
        Set(value As Integer)
            Me.SetProperty(_totalItems, value, "TotalItems")
        End Set
    End Property
    Private _totalDno As Integer = 0
    Public Property TotalDno As Integer
        Get
            Return _totalDno
        End Get
        Set(value As Integer)
            Me.SetProperty(_totalDno, value, "TotalDno")
        End Set
    End Property

    Private _totalDipwt As Decimal = 0
    Public Property TotalDipwt As Decimal
        Get
            Return _totalDipwt
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalDipwt, value, "TotalDipwt")
        End Set
    End Property
    ''' <summary>
    ''' Sums both grids into the footer totals, derives GST from the category's percentages, sets
    ''' the taxable value, and hands over to RecalculateDependentTotals for TDS, total and net.
    ''' Outside a recall the manual-totals flag is cleared, since the figures are being recomputed
    ''' from the rows.
    ''' </summary>
    Public Sub UpdateTotals()
        If Not _isRecalling Then
            _isUserManualTotals = False
        End If

        Dim qty As Integer = 0
        Dim grwt As Decimal = 0, stwt As Decimal = 0, dwt As Decimal = 0, adwt As Decimal = 0
        Dim dno As Integer = 0, dipwt As Decimal = 0
        Dim ntwt As Decimal = 0, pure As Decimal = 0
        Dim schg As Decimal = 0, dchg As Decimal = 0
        Dim achg As Decimal = 0, mchg As Decimal = 0
        Dim mtlCost As Decimal = 0, rowAmount As Decimal = 0

        For Each row In PurchaseRows
            ' A row adds its Unit to the quantity only if it has some weight or a positive amount,
            ' so a blank row with the default unit does not count. Every row's weights and charges
            ' are summed regardless.
            If row.Grwt > 0 OrElse row.Ntwt > 0 OrElse row.Dwt > 0 OrElse row.Stwt > 0 OrElse row.TotalAmount > 0 Then
                qty += row.Unit
            End If
            grwt += row.Grwt
            stwt += row.Stwt
            dwt += row.Dwt
            adwt += row.Adwt
            dno += row.Dno
            dipwt += row.Dipwt
            ntwt += row.Ntwt
            pure += row.Pure
            schg += row.Schg
            dchg += row.Dchg
            achg += row.Achg
            mchg += row.Mchg
            mtlCost += row.MtlCost
            rowAmount += row.TotalAmount
        Next

        TotalQty = qty
        TotalGrwt = grwt
        TotalStwt = stwt
        TotalDwt = dwt
        TotalAdwt = adwt
        TotalDno = dno
        TotalDipwt = dipwt
        TotalNetWt = ntwt
        TotalPure = pure
        TotalSchg = schg
        TotalDchg = dchg
        TotalAchg = achg
        TotalMchg = mchg
        TotalMtlCost = mtlCost
        TotalRowAmount = rowAmount

        Dim sValue As Decimal = 0
        Dim sCgst As Decimal = 0
        Dim sSgst As Decimal = 0
        Dim sTotal As Decimal = 0
        Dim sRdof As Decimal = 0
        Dim sNetAmount As Decimal = 0

        For Each sRow In ServiceRows
            sValue += sRow.Value
            sCgst += sRow.CGST
            sSgst += sRow.SGST
            sTotal += sRow.Total
            sRdof += sRow.Rdof
            sNetAmount += sRow.NetAmount
        Next

        ServicesTotalValue = sValue
        ServicesTotalCGST = sCgst
        ServicesTotalSGST = sSgst
        ServicesTotalTotal = sTotal
        ServicesTotalRdof = sRdof
        ServicesTotalNetAmount = sNetAmount

        Dim catCgstPer As Decimal = 0
        Dim catSgstPer As Decimal = 0
        Dim catIgstPer As Decimal = 0

        ' GST percentages come from the bill category's row. A missing table, an empty category or
        ' an unknown name leaves all three at zero, and a null column reads as zero.
        If CategoriesTable IsNot Nothing AndAlso Not String.IsNullOrEmpty(BillCategory) Then
            Dim rows = CategoriesTable.Select($"CategoryName = '{BillCategory.Replace("'", "''")}'")
            If rows.Length > 0 Then
                Dim bRow = rows(0)
                catCgstPer = If(IsDBNull(bRow("CGST")), 0D, Convert.ToDecimal(bRow("CGST")))
                catSgstPer = If(IsDBNull(bRow("SGST")), 0D, Convert.ToDecimal(bRow("SGST")))
                catIgstPer = If(IsDBNull(bRow("IGST")), 0D, Convert.ToDecimal(bRow("IGST")))
            End If
        End If

        Dim taxExcludedFromTaxable As Decimal = 0
        Dim newCgst As Decimal = 0
        Dim newSgst As Decimal = 0
        Dim newIgst As Decimal = 0

        ' Old purchases carry no GST: amounts and percentages are zeroed whatever the category.
        If IsOldPurchaseOnly Then
            _cgstAmount = 0
            _sgstAmount = 0
            _igstAmount = 0
            CGSTPer = 0
            SGSTPer = 0
            IGSTPer = 0
        Else
            If IsLocalSupplier Then
                ' For a local supplier, CGST and SGST are each the row amount total times the
                ' category percentage, rounded to two places, plus the service grid's CGST or
                ' SGST. For example, 100,000 of goods at 1.5 percent gives 1,500.00 CGST, and 90
                ' of service CGST makes 1,590.00.
                taxExcludedFromTaxable = Math.Round(TotalRowAmount * (catCgstPer / 100D), 2)
                Dim taxSgstExcluded As Decimal = Math.Round(TotalRowAmount * (catSgstPer / 100D), 2)
                newCgst = taxExcludedFromTaxable + ServicesTotalCGST
                newSgst = taxSgstExcluded + ServicesTotalSGST
                newIgst = 0
                CGSTPer = catCgstPer
                SGSTPer = catSgstPer
                IGSTPer = 0
            Else
                ' For an interstate supplier, the goods IGST is added to both service tax columns,
                ' because service rows keep their tax in CGST and SGST halves. For example,
                ' 100,000 at 3 percent IGST plus services of 90 and 90 gives IGST 3,180.00.
                Dim taxIgstExcluded As Decimal = Math.Round(TotalRowAmount * (catIgstPer / 100D), 2)
                newCgst = 0
                newSgst = 0
                newIgst = taxIgstExcluded + ServicesTotalCGST + ServicesTotalSGST
                CGSTPer = 0
                SGSTPer = 0
                IGSTPer = catIgstPer
            End If
            _cgstAmount = newCgst
            _sgstAmount = newSgst
            _igstAmount = newIgst
        End If
        ' Taxable value is goods plus service value before tax. It is written to the field so that
        ' OnTaxableValueManualChange does not fire and recompute GST from the whole taxable
        ' amount.
        _taxableValue = TotalRowAmount + ServicesTotalValue
        OnPropertyChanged("TaxableValue")
        OnPropertyChanged("CGSTAmount")
        OnPropertyChanged("SGSTAmount")
        OnPropertyChanged("IGSTAmount")
        ' RecalculateDependentTotals reads the tax amounts and taxable value just set, so it must
        ' come after them.
        RecalculateDependentTotals()
        TotalItems = PurchaseRows.Count
        OnPropertyChanged("PurchaseTotalsCollection")
        OnPropertyChanged("ServicesTotalsCollection")
    End Sub

    ''' <summary>
    ''' Asks GET_CUMULATIVE_PURCHASES for the supplier's prior purchase total as on the date,
    ''' passing the current bill number as well. Null, DBNull or any exception gives zero, so a
    ''' failed query computes TDS as if nothing had been bought before.
    ''' </summary>
    Private Function GetCumulativePurchases(supplierId As String, asOnDate As DateTime, currentInvoiceNo As String) As Decimal
        Dim cumulative As Decimal = 0D
        Try
            Dim res = GarsaVia.DBHelper.ExecutePurchaseGenScalar("GET_CUMULATIVE_PURCHASES", New With {
                .SupplierId = supplierId,
                .BillDate = asOnDate.ToString("yyyy-MM-dd"),
                .CurrentInvoiceNo = If(String.IsNullOrEmpty(currentInvoiceNo), "", currentInvoiceNo)
            })
            If res IsNot Nothing AndAlso Not IsDBNull(res) Then
                cumulative = Convert.ToDecimal(res)
            End If
        Catch ex As Exception
        End Try
        Return cumulative
    End Function

    ''' <summary>
    ''' Rebuilds GST, TDS, total value, total amount and net amount from a hand-entered taxable
    ''' value, and always returns round-off to automatic. The percentages applied are the current
    ''' ones, or the category's when CGST and IGST percent are both zero. They apply to the whole
    ''' taxable value, services included.
    ''' </summary>
    Private Sub OnTaxableValueManualChange()
        ' Recalculate Taxable-based summary fields (GST, Total, TDS) from current Taxable Value
        Dim curCgstPer As Decimal = Me.CGSTPer
        Dim curSgstPer As Decimal = Me.SGSTPer
        Dim curIgstPer As Decimal = Me.IGSTPer

        ' If percentages are zero, fetch them from the category
        If curCgstPer = 0D AndAlso curIgstPer = 0D AndAlso Not String.IsNullOrEmpty(Me.BillCategory) AndAlso Me.CategoriesTable IsNot Nothing Then
            Dim rows = Me.CategoriesTable.Select($"CategoryName = '{Me.BillCategory.Replace("'", "''")}'")
            If rows.Length > 0 Then
                Dim bRow = rows(0)
                If Me.IsLocalSupplier Then
                    curCgstPer = If(IsDBNull(bRow("CGST")), 0D, Convert.ToDecimal(bRow("CGST")))
                    curSgstPer = If(IsDBNull(bRow("SGST")), 0D, Convert.ToDecimal(bRow("SGST")))
                Else
                    curIgstPer = If(IsDBNull(bRow("IGST")), 0D, Convert.ToDecimal(bRow("IGST")))
                End If
            End If
        End If

        If Me.IsOldPurchaseOnly Then
            _cgstAmount = 0
            _sgstAmount = 0
            _igstAmount = 0
        Else
            If Me.IsLocalSupplier Then
                _cgstAmount = Math.Round(_taxableValue * (curCgstPer / 100D), 2)
                _sgstAmount = Math.Round(_taxableValue * (curSgstPer / 100D), 2)
                _igstAmount = 0
            Else
                _cgstAmount = 0
                _sgstAmount = 0
                _igstAmount = Math.Round(_taxableValue * (curIgstPer / 100D), 2)
            End If
        End If

        OnPropertyChanged("CGSTAmount")
        OnPropertyChanged("SGSTAmount")
        OnPropertyChanged("IGSTAmount")

        ' Calculate dynamic TDS for manual taxable change
        Dim newTdsAmount As Decimal = 0D
        If Not Me.IsOldPurchaseOnly AndAlso Me.SelectedSupplier IsNot Nothing Then
            Dim priorTotal As Decimal = GetCumulativePurchases(Me.SelectedSupplier.AcCode, Me.BillDate, Me.BillInvoiceNo)
            Dim threshold As Decimal = Me.SelectedSupplier.TdsThreshold
            Dim tdsPer As Decimal = Me.SelectedSupplier.TdsPercent

            Dim taxableToTds As Decimal = 0D
            If priorTotal >= threshold Then
                taxableToTds = _taxableValue
            ElseIf (priorTotal + _taxableValue) > threshold Then
                taxableToTds = (priorTotal + _taxableValue) - threshold
            End If

            If taxableToTds > 0D AndAlso tdsPer > 0D Then
                ' TDS is rounded up to a whole number through Math.Ceiling, so 200.01 becomes 201;
                ' no TDS is charged when the percent is zero.
                newTdsAmount = CInt(Math.Ceiling(taxableToTds * (tdsPer / 100D)))
            End If
        End If

        _tdsAmount = newTdsAmount
        OnPropertyChanged("TDSAmount")
        OnPropertyChanged("IsTdsReadOnly")
        OnPropertyChanged("TDSToolTip")

        ' Total Value = Taxable + CGST + SGST + IGST
        _totalValue = _taxableValue + _cgstAmount + _sgstAmount + _igstAmount
        OnPropertyChanged("TotalValue")

        ' Total Amount = Total Value - TDS
        _totalAmount = _totalValue - _tdsAmount
        OnPropertyChanged("TotalAmount")

        ' Reset RoundOff to automatic because the TDS-based total has changed
        _netAmount = Math.Round(_totalAmount, 0)
        _roundOff = _netAmount - _totalAmount
        _isManualRoundOff = False

        OnPropertyChanged("RoundOff")
        OnPropertyChanged("NetAmount")
    End Sub

    ''' <summary>
    ''' Re-adds the summary after a tax amount or TDS is edited by hand, without recomputing TDS, so
    ''' an edited TDS stays. A manual round-off is kept and added to the new total; otherwise the
    ''' total is re-rounded. For example, taxable 10,000, CGST 150, SGST 150 and TDS 10 give total
    ''' value 10,300 and total amount 10,290.
    ''' </summary>
    Private Sub UpdateTotalsOnManualSummaryChange()
        ' Total Value = Taxable + CGST + SGST + IGST
        _totalValue = _taxableValue + _cgstAmount + _sgstAmount + _igstAmount
        OnPropertyChanged("TotalValue")

        ' Total Amount = Total Value - TDS
        _totalAmount = _totalValue - _tdsAmount
        OnPropertyChanged("TotalAmount")

        If _isManualRoundOff Then
            _netAmount = _totalAmount + _roundOff
        Else
            _netAmount = Math.Round(_totalAmount, 0)
            _roundOff = _netAmount - _totalAmount
            OnPropertyChanged("RoundOff")
        End If
        OnPropertyChanged("NetAmount")
        OnPropertyChanged("IsTdsReadOnly")
    End Sub

    ''' <summary>
    ''' Recomputes TDS from the current taxable value, then total amount and net amount, honouring a
    ''' manual round-off. It runs after every row-driven recalculation, on supplier changes and on
    ''' bill date changes. When a supplier is selected, each run queries the database through
    ''' GetCumulativePurchases.
    ''' </summary>
    Private Sub RecalculateDependentTotals()
        ' Total Value = Taxable + CGST + SGST + IGST
        _totalValue = TaxableValue + CGSTAmount + SGSTAmount + IGSTAmount
        OnPropertyChanged("TotalValue")

        ' Calculate dynamic TDS
        Dim newTdsAmount As Decimal = 0D
        If Not IsOldPurchaseOnly AndAlso SelectedSupplier IsNot Nothing Then
            Dim priorTotal As Decimal = GetCumulativePurchases(SelectedSupplier.AcCode, BillDate, BillInvoiceNo)
            Dim threshold As Decimal = SelectedSupplier.TdsThreshold
            Dim tdsPer As Decimal = SelectedSupplier.TdsPercent

            Dim taxableToTds As Decimal = 0D
            If priorTotal >= threshold Then
                taxableToTds = TaxableValue
            ElseIf (priorTotal + TaxableValue) > threshold Then
                taxableToTds = (priorTotal + TaxableValue) - threshold
            End If

            ' TDS needs both a positive portion over the threshold and a positive percent, so a
            ' supplier built with zero threshold and zero percent gets no TDS.
            If taxableToTds > 0D AndAlso tdsPer > 0D Then
                newTdsAmount = CInt(Math.Ceiling(taxableToTds * (tdsPer / 100D)))
            End If
        End If

        _tdsAmount = newTdsAmount
        OnPropertyChanged("TDSAmount")
        OnPropertyChanged("IsTdsReadOnly")

        ' Total Amount = Total Value - TDS
        _totalAmount = TotalValue - TDSAmount
        OnPropertyChanged("TotalAmount")

        If _isManualRoundOff Then
            _netAmount = TotalAmount + RoundOff
        Else
            _netAmount = Math.Round(TotalAmount, 0)
            _roundOff = _netAmount - TotalAmount
            OnPropertyChanged("RoundOff")
        End If
        OnPropertyChanged("NetAmount")
        OnPropertyChanged("TDSToolTip")
    End Sub

    ' --- Loading Data ---
    Private Sub LoadListsFromDatabase()
        ' Fills the purity, category, make and service lists. Purities, categories and makes come
        ' from DataCache and fall back to ExecuteSettingsAdvanced when the cache holds Nothing;
        ' services query GET_SERVICES first and fall back to the cache. Any exception stops
        ' loading at that point and leaves the later lists empty.
        Try
            PuritiesTable = If(DataCache.PuritiesTable, GarsaVia.DBHelper.ExecuteSettingsAdvanced("PURITY", "SELECT", Nothing))
            PuritiesList.Clear()
            If PuritiesTable IsNot Nothing Then
                For Each row As DataRow In PuritiesTable.Rows
                    ' Karat values are formatted with up to two decimals and added once each, so
                    ' 22.00 and 22 both appear as a single 22.
                    Dim karatVal = Convert.ToDecimal(row("Karat")).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
                    If Not PuritiesList.Contains(karatVal) Then PuritiesList.Add(karatVal)
                Next
            End If

            ' Bill purities start with metal 1 until a category supplies its own metal.
            LoadBillPurities(1) ' default fallback load

            Dim catTable As DataTable = If(DataCache.CategoriesTable, GarsaVia.DBHelper.ExecuteSettingsAdvanced("CATEGORY", "SELECT", Nothing))
            If catTable IsNot Nothing Then
                ' Clone copies only the schema; rows are imported one by one below, so
                ' CategoriesTable ends up with just the categories listed in ItemsList.
                Me.CategoriesTable = catTable.Clone()
                ItemsList.Clear()
                For Each row As DataRow In catTable.Rows
                    Dim allowPurchase As Boolean = True
                    If catTable.Columns.Contains("AllowPurchase") AndAlso Not IsDBNull(row("AllowPurchase")) Then
                        allowPurchase = Convert.ToBoolean(row("AllowPurchase"))
                    End If

                    ' Retrieve CategoryType
                    Dim catType As String = If(catTable.Columns.Contains("CategoryType") AndAlso Not IsDBNull(row("CategoryType")), row("CategoryType").ToString().ToUpper(), "NEW")
                    ' A category of type OLD counts as allowed for customer purchase unless an
                    ' AllowCustomerPurchase value says otherwise. For example, type OLD with
                    ' AllowCustomerPurchase False is left out in old mode.
                    Dim allowCustomerPurchase As Boolean = (catType = "OLD")

                    ' The customer purchase flag, when present, overrides the category type
                    If catTable.Columns.Contains("AllowCustomerPurchase") AndAlso Not IsDBNull(row("AllowCustomerPurchase")) Then
                        allowCustomerPurchase = Convert.ToBoolean(row("AllowCustomerPurchase"))
                    End If

                    Dim isActive As Boolean = True
                    If catTable.Columns.Contains("IsActive") AndAlso Not IsDBNull(row("IsActive")) Then
                        isActive = Convert.ToBoolean(row("IsActive"))
                    End If

                    ' Inactive categories are skipped in both modes. Old mode keeps those allowed
                    ' for customer purchase; normal mode keeps those with AllowPurchase, which
                    ' defaults to True when the column is missing or null.
                    If isActive Then
                        If IsOldPurchaseOnly Then
                            ' In old purchase, only list categories allowed for customer purchase
                            If allowCustomerPurchase Then
                                Dim catName = row("CategoryName").ToString()
                                CategoriesTable.ImportRow(row)
                                If Not ItemsList.Contains(catName) Then ItemsList.Add(catName)
                            End If
                        Else
                            If allowPurchase Then
                                Dim catName = row("CategoryName").ToString()
                                CategoriesTable.ImportRow(row)
                                If Not ItemsList.Contains(catName) Then ItemsList.Add(catName)
                            End If
                        End If
                    End If
                Next
            End If

            Dim mTable As DataTable = If(DataCache.MakesTable, GarsaVia.DBHelper.ExecuteSettingsAdvanced("MAKE", "SELECT", Nothing))
            MakesList.Clear()
            If mTable IsNot Nothing Then
                For Each row As DataRow In mTable.Rows
                    Dim mName As String = row("MakeName").ToString()
                    If Not MakesList.Contains(mName) Then MakesList.Add(mName)
                Next
            End If
            ' Services are read from the database first, and the cache is used only when the query
            ' returns nothing.
            ServicesTable = GarsaVia.DBHelper.ExecutePurchaseGen("GET_SERVICES", Nothing)
            If ServicesTable Is Nothing OrElse ServicesTable.Rows.Count = 0 Then
                ServicesTable = DataCache.ServicesTable
            End If

            ServicesList.Clear()
            If ServicesTable IsNot Nothing Then
                For Each row As DataRow In ServicesTable.Rows
                    Dim sType As String = If(ServicesTable.Columns.Contains("ServiceType") AndAlso Not IsDBNull(row("ServiceType")), row("ServiceType").ToString().ToUpper(), "BOTH")
                    ' A ServiceType of PURCHASE or BOTH, or a missing or null type (read as BOTH),
                    ' makes the service available; any other value excludes it. Blank names and
                    ' repeats are skipped.
                    If sType = "PURCHASE" OrElse sType = "BOTH" OrElse String.IsNullOrEmpty(sType) Then
                        Dim sName As String = If(ServicesTable.Columns.Contains("ServiceName") AndAlso Not IsDBNull(row("ServiceName")), row("ServiceName").ToString().Trim(), "")
                        If Not String.IsNullOrEmpty(sName) AndAlso Not ServicesList.Contains(sName) Then ServicesList.Add(sName)
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick an image or PDF and stores its full path; any exception while showing the
    ''' dialog is reported in a message box.
    ''' </summary>
    Private Sub BrowseBankPassbook()
        Try
            Dim fileDialog As New OpenFileDialog()
            fileDialog.Filter = "Passbook Documents (*.jpg;*.jpeg;*.png;*.pdf)|*.jpg;*.jpeg;*.png;*.pdf|All Files (*.*)|*.*"
            fileDialog.Title = "Select Bank Passbook Document"

            If fileDialog.ShowDialog() = True Then
                BankPassbookPath = fileDialog.FileName
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error selecting file: " & ex.Message, MsgBoxStyle.Exclamation, "File Selection Error")
        End Try
    End Sub
    ''' <summary>
    ''' Copies the selected supplier into the header, or clears the header when the selection is
    ''' Nothing. In both cases it resets the balances and recomputes TDS and totals. GSTNumber is
    ''' set first, so local versus interstate GST is decided before the totals run.
    ''' </summary>
    Private Sub UpdateSupplierDetails()
        If SelectedSupplier IsNot Nothing Then
            GSTNumber = SelectedSupplier.GSTIN
            SupplierName = SelectedSupplier.Name
            Address1 = SelectedSupplier.Address1
            Address2 = SelectedSupplier.Address2
            Pin = If(SelectedSupplier.Pin, "")
            Post = If(SelectedSupplier.Post, "")
            District = If(SelectedSupplier.District, "")
            State = If(SelectedSupplier.State, "")

            ' The AddressLine pair mirrors Address1 and Address2. When no PAN is stored, the PAN
            ' below is taken as characters 3 to 12 of the trimmed GSTIN if it has at least 12
            ' characters; otherwise PAN is empty.
            AddressLine1 = If(SelectedSupplier.Address1, "")
            AddressLine2 = If(SelectedSupplier.Address2, "")

            ' PAN Selection logic: Prioritize from DB values, otherwise derive from GSTIN
            PAN = If(Not String.IsNullOrEmpty(SelectedSupplier.PAN), SelectedSupplier.PAN, If(Not String.IsNullOrEmpty(SelectedSupplier.GSTIN) AndAlso SelectedSupplier.GSTIN.Trim().Length >= 12, SelectedSupplier.GSTIN.Trim().Substring(2, 10), ""))

            If Not String.IsNullOrEmpty(SelectedSupplier.Mobile) Then
                ' Mobile is written to its field so that CheckExistingMobileAndLoadDetails does
                ' not run and re-select a supplier. An empty supplier mobile leaves the typed
                ' number in place.
                _mobile = SelectedSupplier.Mobile
                OnPropertyChanged("Mobile")
            End If

            CheckDuplicateBillAndSupplierWarning()

            Me.MetalBalance = 0
            Me.FineBalance = 0
            Me.MetalBalanceText = ""
            Me.FineBalanceText = ""

            RecalculateDependentTotals()
            OnPropertyChanged("TDSLabel")
            OnPropertyChanged("TDSToolTip")
        Else
            ' Clearing Mobile through its property is harmless here, because the mobile lookup
            ' returns at once for an empty value.
            GSTNumber = ""
            AddressLine1 = ""
            AddressLine2 = ""
            Address1 = ""
            Address2 = ""
            Pin = ""
            Post = ""
            District = ""
            State = ""
            PAN = ""
            Mobile = ""

            Me.MetalBalance = 0
            Me.FineBalance = 0
            Me.MetalBalanceText = ""
            Me.FineBalanceText = ""

            RecalculateDependentTotals()
            OnPropertyChanged("TDSLabel")
            OnPropertyChanged("TDSToolTip")
        End If
    End Sub

    ' --- Commands & Row Grids ---
    Public Property NewCommand As RelayCommand
    Public Property SaveCommand As RelayCommand
    Public Property ClearGridEntriesCommand As RelayCommand
    Public Property OpenQuickLedgerCommand As RelayCommand
    ''' <summary>
    ''' Starts a blank bill. It sets the header fields, then a mode-dependent receipt type and
    ''' category: the first listed item in old mode, OLD GOLD if that list is empty, GOLD JEWELLERY
    ''' otherwise. It then sets Fixed mode, a zero rate and fresh flags, adds one empty purchase row
    ''' and one empty service row, and sums totals. Clearing SelectedSupplier first runs the
    ''' supplier-cleared branch of UpdateSupplierDetails.
    ''' </summary>
    Private Sub ResetForm()
        IRNumber = ""
        TransactionDate = DateTime.Today
        BillDate = DateTime.Today

        SelectedSupplier = Nothing
        SupplierName = ""
        Mobile = ""
        Address1 = ""
        Address2 = ""
        Pin = ""
        Post = ""
        District = ""
        State = ""
        GSTNumber = ""

        BankPassbookPath = ""
        ' BillPurity is emptied before the category is set. If the category then changes,
        ' LoadBillPurities, reached through the category cascade, sees an empty value and picks
        ' the first bill purity.
        BillPurity = ""
        TDSAmount = 0

        If IsOldPurchaseOnly Then
            ReceiptType = "None"
            If ItemsList IsNot Nothing AndAlso ItemsList.Count > 0 Then
                BillCategory = ItemsList(0)
            Else
                BillCategory = "OLD GOLD"
            End If
        Else
            ReceiptType = "Tax Invoice"
            BillCategory = "GOLD JEWELLERY"
        End If

        BillMode = "Fixed"
        BillRate = 0
        ' The old mode number is generated here as well. CurrentPurchaseId is zeroed only below,
        ' so the BillCategory setter skips numbering while an edited entry's id is still set, and
        ' it also skips it when the category did not change.
        BillInvoiceNo = If(IsOldPurchaseOnly, GenerateOldGoldBillNo(BillDate, BranchHelper.GetCurrentBranchId()), "")
        Remarks = ""
        MetalBalance = 0
        FineBalance = 0
        MetalBalanceText = ""
        FineBalanceText = ""

        CurrentPurchaseId = 0
        _lastWarnedBillNo = ""
        _lastWarnedSupplierId = ""
        _isUserManualTotals = False
        _isManualRoundOff = False
        ' Rows are cleared before the fresh ones are added, so each new row's SlNo starts at 1.
        PurchaseRows.Clear()
        ServiceRows.Clear()
        AddPurchaseRow()
        AddServiceRow()
        UpdateTotals()
    End Sub
    Public Property AddRowCommand As RelayCommand
    ''' <summary>
    ''' A new row takes the first purity in PuritiesList, which is the highest fineness for the
    ''' category's metal, or else the karat for BillPurity. Its description is the bill category,
    ''' and it receives BillRate only in Unfixed mode with a positive rate. SlNo is the row's
    ''' position after adding, and the new row becomes the selected row.
    ''' </summary>
    Private Sub AddPurchaseRow()
        Dim newRow As New PurchaseRowViewModel(Me)
        newRow.SlNo = PurchaseRows.Count + 1
        If PuritiesList.Count > 0 Then
            newRow.Purity = PuritiesList(0)
        ElseIf Not String.IsNullOrEmpty(BillPurity) Then
            newRow.Purity = GetKaratFromFineness(BillPurity)
        End If
        If Not String.IsNullOrEmpty(BillCategory) Then
            newRow.Description = BillCategory
        End If
        ' Only load BillRate if BillMode is Unfixed. In Fixed mode, leave Rate at 0 for manual entry.
        If Not Me.IsFixedBillMode AndAlso BillRate > 0 Then newRow.Rate = BillRate
        newRow.RecalculateRate()
        newRow.RecalculateRow()
        PurchaseRows.Add(newRow)
        SelectedRow = newRow
    End Sub
    Public Property RemoveRowCommand As RelayCommand
    ''' <summary>
    ''' Removes the row given as the command parameter, or else the selected row. The last remaining
    ''' row is cleared instead of removed, so the grid always keeps one row. After a removal, rows
    ''' are renumbered from 1, and the first row is selected if the removed row was selected or
    ''' nothing was. Totals are summed either way.
    ''' </summary>
    Public Sub RemovePurchaseRow(Optional param As Object = Nothing)
        Dim rowToRemove = TryCast(param, PurchaseRowViewModel)
        If rowToRemove Is Nothing Then
            rowToRemove = If(Me.SelectedRow IsNot Nothing, Me.SelectedRow, Me.SelectedPurchaseRow)
        End If
        If rowToRemove IsNot Nothing Then
            If PurchaseRows.Count > 1 Then
                PurchaseRows.Remove(rowToRemove)
                For i As Integer = 0 To PurchaseRows.Count - 1
                    PurchaseRows(i).SlNo = i + 1
                Next
                If Me.SelectedRow Is rowToRemove OrElse Me.SelectedRow Is Nothing Then
                    Me.SelectedRow = PurchaseRows(0)
                End If
            Else
                rowToRemove.ClearRow()
            End If
            UpdateTotals()
        End If
    End Sub

    ''' <summary>
    ''' Replaces all purchase rows with one fresh row and re-sums totals; service rows and header
    ''' fields are untouched.
    ''' </summary>
    Public Sub ClearGridEntries()
        PurchaseRows.Clear()
        AddPurchaseRow()
        UpdateTotals()
    End Sub

    Public Property AddServiceRowCommand As RelayCommand
    ''' <summary>
    ''' A new service row is not added while the last one has no service name and a zero value, so
    ''' repeated adds do not stack blank rows.
    ''' </summary>
    Private Sub AddServiceRow()
        If ServiceRows IsNot Nothing AndAlso ServiceRows.Count > 0 Then
            Dim lastRow = ServiceRows.Last()
            If String.IsNullOrWhiteSpace(lastRow.Service) AndAlso lastRow.Value = 0 Then
                Return
            End If
        End If

        Dim newRow As New ServiceRowViewModel(Me)
        ServiceRows.Add(newRow)
        SelectedServiceRow = newRow
    End Sub

    Public Property RemoveServiceRowCommand As RelayCommand
    ''' <summary>
    ''' Removes the given or selected service row and re-sums totals; nothing happens when neither
    ''' is available.
    ''' </summary>
    Public Sub RemoveServiceRow(Optional param As Object = Nothing)
        Dim rowToRemove = TryCast(param, ServiceRowViewModel)
        If rowToRemove Is Nothing Then
            rowToRemove = SelectedServiceRow
        End If

        If rowToRemove IsNot Nothing Then
            ServiceRows.Remove(rowToRemove)
            UpdateTotals()
        End If
    End Sub
    ''' <summary>
    ''' Warns once per bill number and supplier pair when CHECK_DUPLICATE_BILL reports an existing
    ''' entry; it sends CurrentPurchaseId along with the branch, upper-cased bill number and
    ''' supplier code. The check is skipped during a recall or save, in old mode, and without a bill
    ''' number or supplier code. The remembered pair is cleared when no duplicate is found, so the
    ''' same pair can warn again later; query errors are ignored.
    ''' </summary>
    Private Sub CheckDuplicateBillAndSupplierWarning()
        If _isRecalling OrElse _isSaving Then Return
        If String.IsNullOrWhiteSpace(BillInvoiceNo) OrElse IsOldPurchaseOnly Then Return
        If SelectedSupplier Is Nothing OrElse String.IsNullOrWhiteSpace(SelectedSupplier.AcCode) Then Return

        Dim currentInvoiceNo = BillInvoiceNo.Trim().ToUpper()
        Dim supplierId = SelectedSupplier.AcCode.Trim().ToUpper()

        If _lastWarnedBillNo = currentInvoiceNo AndAlso _lastWarnedSupplierId = supplierId Then Return

        Try
            Dim branchId As Integer = If(SelectedSupplier.BranchId.HasValue, SelectedSupplier.BranchId.Value, 1)
            Dim scalarRes = GarsaVia.DBHelper.ExecutePurchaseGenScalar("CHECK_DUPLICATE_BILL", New With {
                .BranchId = branchId,
                .BillInvoiceNo = currentInvoiceNo,
                .SupplierId = supplierId,
                .PurchaseId = Me.CurrentPurchaseId
            })

            If scalarRes IsNot Nothing AndAlso Convert.ToInt32(scalarRes) > 0 Then
                _lastWarnedBillNo = currentInvoiceNo
                _lastWarnedSupplierId = supplierId
                Dim msg = $"A purchase entry with Bill / Invoice No '{BillInvoiceNo.Trim()}' already exists for supplier '{SelectedSupplier.Name}'. Bill No and Supplier must be unique."
                MessageBoxHelper.MsgBox(msg, MsgBoxStyle.Exclamation, "Duplicate Bill Number Warning")
            Else
                _lastWarnedBillNo = ""
                _lastWarnedSupplierId = ""
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Loads a saved normal purchase by id with _isRecalling set, so header setters do not push
    ''' values into rows and no duplicate warning appears; the Finally block clears the flag even on
    ''' error. Header fields are applied first, then purchase rows from the second table and service
    ''' rows from the third. Totals are then recomputed and replaced by the saved bill figures.
    ''' </summary>
    Public Sub LoadPurchaseForEdit(purchaseId As Long)
        If purchaseId <= 0 Then Return
        _isRecalling = True
        CurrentPurchaseId = purchaseId

        Try
            Dim purchaseSet As DataSet = GarsaVia.DBHelper.ExecutePurchaseGenDataSet("GET_PURCHASE_BY_ID", New With {.PurchaseId = purchaseId})

            If purchaseSet IsNot Nothing AndAlso purchaseSet.Tables.Count > 0 AndAlso purchaseSet.Tables(0).Rows.Count > 0 Then
                Dim row As DataRow = purchaseSet.Tables(0).Rows(0)

                Dim sId As String = If(IsDBNull(row("SupplierId")), "", row("SupplierId").ToString())
                Dim sBranchId As Integer? = If(row.Table.Columns.Contains("SupBranchId") AndAlso Not IsDBNull(row("SupBranchId")), CType(Convert.ToInt32(row("SupBranchId")), Integer?), Nothing)
                Dim sName As String = If(row.Table.Columns.Contains("AcName") AndAlso Not IsDBNull(row("AcName")), row("AcName").ToString(), "")
                Dim sEmail As String = If(row.Table.Columns.Contains("Email") AndAlso Not IsDBNull(row("Email")), row("Email").ToString(), "")
                Dim sGstin As String = If(row.Table.Columns.Contains("GSTIN") AndAlso Not IsDBNull(row("GSTIN")), row("GSTIN").ToString(), "")
                Dim sAddr1 As String = If(row.Table.Columns.Contains("Address1") AndAlso Not IsDBNull(row("Address1")), row("Address1").ToString(), "")
                Dim sAddr2 As String = If(row.Table.Columns.Contains("Address2") AndAlso Not IsDBNull(row("Address2")), row("Address2").ToString(), "")
                Dim sAddr3 As String = If(row.Table.Columns.Contains("Address3") AndAlso Not IsDBNull(row("Address3")), row("Address3").ToString(), "")
                Dim sPost As String = If(row.Table.Columns.Contains("Post") AndAlso Not IsDBNull(row("Post")), row("Post").ToString(), "")
                Dim sPin As String = If(row.Table.Columns.Contains("Pin") AndAlso Not IsDBNull(row("Pin")), row("Pin").ToString(), "")
                Dim sDistrict As String = If(row.Table.Columns.Contains("District") AndAlso Not IsDBNull(row("District")), row("District").ToString(), "")
                Dim sState As String = If(row.Table.Columns.Contains("State") AndAlso Not IsDBNull(row("State")), row("State").ToString(), "")
                Dim sStateCode As String = If(row.Table.Columns.Contains("StateCode") AndAlso Not IsDBNull(row("StateCode")), row("StateCode").ToString(), "")

                ' The supplier is looked up in SuppliersList as filtered for the category shown
                ' before the recalled category is applied. When it is not found, a SupplierItem is
                ' built from the purchase row with zero TDS threshold and percent, which makes the
                ' recomputed TDS zero.
                Dim matchedSupplier = If(SuppliersList?.FirstOrDefault(Function(s) s.AcCode = sId), Nothing)
                If matchedSupplier Is Nothing Then
                    matchedSupplier = New SupplierItem(sId, sBranchId, sName, sEmail, "", sGstin, sAddr1, sAddr2, sAddr3, sPost, sPin, sDistrict, sState, sStateCode, 0D, 0D, "")
                End If

                ' The supplier setter still fills the address and decides local or interstate GST;
                ' its duplicate check returns early because of the recall flag.
                Me.SelectedSupplier = matchedSupplier

                Me.BillInvoiceNo = If(IsDBNull(row("BillInvoiceNo")), "", row("BillInvoiceNo").ToString())
                If Not IsDBNull(row("BillDate")) Then
                    Me.BillDate = Convert.ToDateTime(row("BillDate"))
                    Me.TransactionDate = Me.BillDate
                End If
                Dim billCat As String = If(IsDBNull(row("BillCategory")), "GOLD JEWELLERY", row("BillCategory").ToString())
                Dim savedBillMode As String = If(IsDBNull(row("BillMode")), "Fixed", row("BillMode").ToString())
                Dim savedReceiptType As String = If(IsDBNull(row("ReceiptType")), "Tax Invoice", row("ReceiptType").ToString())
                Dim savedBillRate As Decimal = If(IsDBNull(row("BillRate")), 0D, Convert.ToDecimal(row("BillRate")))
                Dim savedBillPurity As String = If(IsDBNull(row("BillPurity")), "", row("BillPurity").ToString())

                Me.BillCategory = billCat

                Dim matchedBillMode = Me.BillModesList.FirstOrDefault(Function(m) String.Equals(m, savedBillMode, StringComparison.OrdinalIgnoreCase))
                ' Bill mode is written to its field so that rows are not recalculated. A saved
                ' value matching the list takes the list's spelling; otherwise Unfixed in any
                ' letter case becomes Unfixed and everything else becomes Fixed.
                Me._billMode = If(matchedBillMode, If(String.Equals(savedBillMode, "Unfixed", StringComparison.OrdinalIgnoreCase), "Unfixed", "Fixed"))
                OnPropertyChanged("BillMode")
                OnPropertyChanged("IsFixedBillMode")
                OnPropertyChanged("IsBillRateVisible")

                Dim matchedReceiptType = Me.ReceiptTypesList.FirstOrDefault(Function(r) String.Equals(r, savedReceiptType, StringComparison.OrdinalIgnoreCase))
                ' Receipt type is written to its field, bypassing the setter's Bill of Supply
                ' rule. A saved value missing from the list is kept as stored unless it is blank,
                ' in which case it becomes Tax Invoice.
                Me._receiptType = If(matchedReceiptType, If(String.IsNullOrWhiteSpace(savedReceiptType), "Tax Invoice", savedReceiptType))
                OnPropertyChanged("ReceiptType")

                ' BillRate and BillPurity go through their setters for notifications, but the
                ' recall flag keeps them from changing the rows. This BillPurity replaces any
                ' value LoadBillPurities picked during the category cascade.
                Me.BillRate = savedBillRate
                Me.BillPurity = savedBillPurity
                Me.Remarks = If(row.Table.Columns.Contains("Remarks") AndAlso Not IsDBNull(row("Remarks")), row("Remarks").ToString(), "")

                PurchaseRows.Clear()
                If purchaseSet.Tables.Count > 1 Then
                    For Each detRow As DataRow In purchaseSet.Tables(1).Rows
                        Dim newRow As New PurchaseRowViewModel(Me)
                        ' A null SlNo falls back to the row's position; a null Unit defaults to 1,
                        ' and other nulls default to zero or empty.
                        Dim srNo As Integer = If(IsDBNull(detRow("SlNo")), PurchaseRows.Count + 1, Convert.ToInt32(detRow("SlNo")))
                        Dim descText As String = If(IsDBNull(detRow("Description")), "", detRow("Description").ToString())
                        Dim unitVal As Integer = If(IsDBNull(detRow("Unit")), 1, Convert.ToInt32(detRow("Unit")))
                        Dim gWt As Decimal = If(IsDBNull(detRow("Grwt")), 0D, Convert.ToDecimal(detRow("Grwt")))
                        Dim sWt As Decimal = If(IsDBNull(detRow("Stwt")), 0D, Convert.ToDecimal(detRow("Stwt")))
                        Dim dWt As Decimal = If(IsDBNull(detRow("Dwt")), 0D, Convert.ToDecimal(detRow("Dwt")))
                        Dim adWt As Decimal = If(IsDBNull(detRow("Adwt")), 0D, Convert.ToDecimal(detRow("Adwt")))
                        Dim nWt As Decimal = If(IsDBNull(detRow("Ntwt")), 0D, Convert.ToDecimal(detRow("Ntwt")))
                        Dim rateVal As Decimal = If(IsDBNull(detRow("Rate")), 0D, Convert.ToDecimal(detRow("Rate")))
                        Dim purityVal As String = If(IsDBNull(detRow("Purity")), "", detRow("Purity").ToString())
                        Dim touchVal As Decimal = If(IsDBNull(detRow("Touch")), 0D, Convert.ToDecimal(detRow("Touch")))
                        Dim pureVal As Decimal = If(IsDBNull(detRow("Pure")), 0D, Convert.ToDecimal(detRow("Pure")))
                        Dim sChg As Decimal = If(IsDBNull(detRow("Schg")), 0D, Convert.ToDecimal(detRow("Schg")))
                        Dim dChg As Decimal = If(IsDBNull(detRow("Dchg")), 0D, Convert.ToDecimal(detRow("Dchg")))
                        Dim aChg As Decimal = If(IsDBNull(detRow("Achg")), 0D, Convert.ToDecimal(detRow("Achg")))
                        Dim mChg As Decimal = If(IsDBNull(detRow("Mchg")), 0D, Convert.ToDecimal(detRow("Mchg")))
                        Dim lcc As Decimal = If(IsDBNull(detRow("MtlCost")), 0D, Convert.ToDecimal(detRow("MtlCost")))
                        Dim amount As Decimal = If(IsDBNull(detRow("RowAmount")), 0D, Convert.ToDecimal(detRow("RowAmount")))

                        newRow.LoadFromDatabase(srNo, descText, unitVal, gWt, sWt, dWt, adWt, nWt, rateVal, purityVal, touchVal, pureVal, sChg, dChg, aChg, mChg, lcc, amount)
                        PurchaseRows.Add(newRow)
                    Next
                End If
                If PurchaseRows.Count = 0 Then AddPurchaseRow()

                ServiceRows.Clear()
                If purchaseSet.Tables.Count > 2 Then
                    For Each srvRow As DataRow In purchaseSet.Tables(2).Rows
                        Dim newSRow As New ServiceRowViewModel(Me)
                        Dim srvName As String = If(IsDBNull(srvRow("ServiceName")), "", srvRow("ServiceName").ToString())
                        Dim srvBill As String = If(IsDBNull(srvRow("ServiceBillNo")), "", srvRow("ServiceBillNo").ToString())
                        Dim srvVal As Decimal = If(IsDBNull(srvRow("ServiceValue")), 0D, Convert.ToDecimal(srvRow("ServiceValue")))

                        Dim srvCgstPer As Decimal = If(IsDBNull(srvRow("CGSTPer")), 0D, Convert.ToDecimal(srvRow("CGSTPer")))
                        Dim srvSgstPer As Decimal = If(IsDBNull(srvRow("SGSTPer")), 0D, Convert.ToDecimal(srvRow("SGSTPer")))
                        Dim srvIgstPer As Decimal = If(IsDBNull(srvRow("IGSTPer")), 0D, Convert.ToDecimal(srvRow("IGSTPer")))

                        ' A service row's single GST percent is the saved IGST percent when
                        ' positive, else CGST plus SGST percent; for example, 9 and 9 give 18.
                        Dim gstPer As Decimal = If(srvIgstPer > 0D, srvIgstPer, srvCgstPer + srvSgstPer)

                        Dim cgstAmt As Decimal = If(IsDBNull(srvRow("CGSTAmount")), 0D, Convert.ToDecimal(srvRow("CGSTAmount")))
                        Dim sgstAmt As Decimal = If(IsDBNull(srvRow("SGSTAmount")), 0D, Convert.ToDecimal(srvRow("SGSTAmount")))
                        Dim igstAmt As Decimal = If(IsDBNull(srvRow("IGSTAmount")), 0D, Convert.ToDecimal(srvRow("IGSTAmount")))

                        ' A saved IGST amount is split into two halves rounded to two places,
                        ' because service rows keep their tax in CGST and SGST. For example, IGST
                        ' 180 becomes 90 and 90, and the save path adds them back together for an
                        ' interstate supplier.
                        Dim cgst As Decimal = If(igstAmt > 0D, Math.Round(igstAmt / 2D, 2), cgstAmt)
                        Dim sgst As Decimal = If(igstAmt > 0D, Math.Round(igstAmt / 2D, 2), sgstAmt)

                        Dim rdof As Decimal = If(IsDBNull(srvRow("Rdof")), 0D, Convert.ToDecimal(srvRow("Rdof")))
                        Dim srvHsn As String = If(srvRow.Table.Columns.Contains("HSN") AndAlso Not IsDBNull(srvRow("HSN")), srvRow("HSN").ToString().Trim(), "")
                        newSRow.LoadFromDatabase(srvName, srvBill, srvVal, gstPer, cgst, sgst, rdof, srvHsn)
                        ServiceRows.Add(newSRow)
                    Next
                End If
                ' Both grids always end with at least one row; a blank one is added when nothing
                ' was saved.
                If ServiceRows.Count = 0 Then AddServiceRow()

                ' Totals are first recomputed from the loaded rows, which fills the weight and
                ' service totals; the saved header figures below then override the money totals.
                UpdateTotals()

                ' Override with saved bill totals from database
                ' Extract saved bill totals from header tables
                Dim savedRoundOff As Decimal = If(row.Table.Columns.Contains("RoundOff") AndAlso Not IsDBNull(row("RoundOff")), Convert.ToDecimal(row("RoundOff")), 0D)
                Dim savedNetAmount As Decimal = If(row.Table.Columns.Contains("NetAmount") AndAlso Not IsDBNull(row("NetAmount")), Convert.ToDecimal(row("NetAmount")), 0D)
                Dim savedTdsAmount As Decimal = If(row.Table.Columns.Contains("TdsAmount") AndAlso Not IsDBNull(row("TdsAmount")), Convert.ToDecimal(row("TdsAmount")), 0D)

                Dim savedTaxableValue As Decimal = If(row.Table.Columns.Contains("TaxableValue") AndAlso Not IsDBNull(row("TaxableValue")), Convert.ToDecimal(row("TaxableValue")), 0D)
                Dim savedTotalAmount As Decimal = If(row.Table.Columns.Contains("TotalAmount") AndAlso Not IsDBNull(row("TotalAmount")), Convert.ToDecimal(row("TotalAmount")), 0D)
                Dim savedTotCgst As Decimal = If(row.Table.Columns.Contains("TotCgst") AndAlso Not IsDBNull(row("TotCgst")), Convert.ToDecimal(row("TotCgst")), 0D)
                Dim savedTotSgst As Decimal = If(row.Table.Columns.Contains("TotSgst") AndAlso Not IsDBNull(row("TotSgst")), Convert.ToDecimal(row("TotSgst")), 0D)
                Dim savedTotIgst As Decimal = If(row.Table.Columns.Contains("TotIgst") AndAlso Not IsDBNull(row("TotIgst")), Convert.ToDecimal(row("TotIgst")), 0D)
                Dim savedTotalValue As Decimal = If(row.Table.Columns.Contains("TotalValue") AndAlso Not IsDBNull(row("TotalValue")), Convert.ToDecimal(row("TotalValue")), 0D)

                ' Directly load bill totals to avoid UpdateTotals overriding saved data
                If savedTaxableValue > 0D Then
                    ' Strict primitive loading: directly load the saved tax and summary split values
                    _taxableValue = savedTaxableValue
                    ' When the header has a positive taxable value, the saved tax split and TDS
                    ' replace the computed ones, written to fields so no setter recomputes them.
                    ' Total value, total amount and net amount use their saved values when
                    ' positive and are derived otherwise.
                    _cgstAmount = savedTotCgst
                    _sgstAmount = savedTotSgst
                    _igstAmount = savedTotIgst
                    _tdsAmount = savedTdsAmount

                    ' Calculate derived/sum fields
                    If savedTotalValue > 0D Then
                        _totalValue = savedTotalValue
                    Else
                        _totalValue = _taxableValue + _cgstAmount + _sgstAmount + _igstAmount
                    End If

                    If savedTotalAmount > 0D Then
                        _totalAmount = savedTotalAmount
                    Else
                        _totalAmount = _totalValue - _tdsAmount
                    End If

                    _roundOff = savedRoundOff
                    ' A nonzero saved round-off is treated as manual, so later recalculations keep
                    ' it instead of re-rounding.
                    _isManualRoundOff = (savedRoundOff <> 0D)

                    If savedNetAmount > 0D Then
                        _netAmount = savedNetAmount
                    Else
                        _netAmount = _totalAmount + _roundOff
                    End If

                    _isUserManualTotals = True

                    ' Notify UI bindings
                    OnPropertyChanged("TaxableValue")
                    OnPropertyChanged("CGSTAmount")
                    OnPropertyChanged("SGSTAmount")
                    OnPropertyChanged("IGSTAmount")
                    OnPropertyChanged("TotalValue")
                    OnPropertyChanged("TDSAmount")
                    OnPropertyChanged("IsTdsReadOnly")
                    OnPropertyChanged("TotalAmount")
                    OnPropertyChanged("RoundOff")
                    OnPropertyChanged("NetAmount")
                Else
                    ' Fallback for legacy/old records that have not been updated with summary fields yet
                    If savedRoundOff <> 0D Then Me.RoundOff = savedRoundOff
                    ' Records without a saved taxable value go through the setters, so each
                    ' applies its own side effects. RoundOff switches to manual mode, NetAmount
                    ' re-derives round-off as net minus total, TDSAmount re-adds the summary
                    ' keeping that round-off, and TotalAmount, applied last, recomputes net from
                    ' the saved total. Zero saved values leave the recomputed figures in place.
                    If savedNetAmount > 0D Then Me.NetAmount = savedNetAmount
                    If savedTdsAmount > 0D Then Me.TDSAmount = savedTdsAmount
                    If savedTotalAmount > 0D Then Me.TotalAmount = savedTotalAmount
                End If
            End If
        Catch ex As Exception
            ' Load errors are shown in a message box, and fields already set stay as loaded.
            MessageBoxHelper.MsgBox("Error loading purchase details for edit: " & ex.Message, MsgBoxStyle.Critical, "Edit Error")
        Finally
            _isRecalling = False
        End Try
    End Sub

    ''' <summary>
    ''' Recalls a purchase from a typed number. It first tries the text as a bill or transaction
    ''' number through GET_PURCHASE_BY_ID with id 0, then, if the text is a positive whole number,
    ''' as a purchase id. Finally it tries the text as an old purchase through
    ''' RecallOldPurchaseData.
    ''' </summary>
    Public Sub LoadPurchaseForEdit(invoiceNo As String)
        If String.IsNullOrWhiteSpace(invoiceNo) Then Return
        _isRecalling = True
        Try
            Dim purchaseSet As DataSet = GarsaVia.DBHelper.ExecutePurchaseGenDataSet("GET_PURCHASE_BY_ID", New With {.PurchaseId = 0L, .BillInvoiceNo = invoiceNo.Trim(), .Tid = invoiceNo.Trim()})

            Dim purchaseId As Long = 0L
            If purchaseSet IsNot Nothing AndAlso purchaseSet.Tables.Count > 0 AndAlso purchaseSet.Tables(0).Rows.Count > 0 Then
                purchaseId = Convert.ToInt64(purchaseSet.Tables(0).Rows(0)("PurchaseId"))
                ' The recall flag is cleared before delegating, because the called loader sets and
                ' clears it itself.
                _isRecalling = False
                LoadPurchaseForEdit(purchaseId)
                Return
            End If

            If Long.TryParse(invoiceNo.Trim(), purchaseId) AndAlso purchaseId > 0L Then
                Dim checkSet As DataSet = GarsaVia.DBHelper.ExecutePurchaseGenDataSet("GET_PURCHASE_BY_ID", New With {.PurchaseId = purchaseId})
                If checkSet IsNot Nothing AndAlso checkSet.Tables.Count > 0 AndAlso checkSet.Tables(0).Rows.Count > 0 Then
                    _isRecalling = False
                    LoadPurchaseForEdit(purchaseId)
                    Return
                End If
            End If

            ' If not found in Normal Purchase, check Old Purchase instead
            _isRecalling = False
            RecallOldPurchaseData(invoiceNo)

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading purchase: " & ex.Message, MsgBoxStyle.Critical, "Recall Error")
        Finally
            _isRecalling = False
        End Try
    End Sub

    Public Sub LoadOldPurchaseForEdit(invoiceNo As String)
        ' Delegate to RecallOldPurchaseData which populates UI from GET_OLD_PURCHASE
        RecallOldPurchaseData(invoiceNo)
    End Sub

    ''' <summary>
    ''' Loads an old purchase by its transaction number from GET_OLD_PURCHASE into the customer
    ''' fields and rows, under the recall flag. No supplier is selected; the customer's name, mobile
    ''' and address come from the first table.
    ''' </summary>
    Public Sub RecallOldPurchaseData(invoiceNo As String)
        If String.IsNullOrWhiteSpace(invoiceNo) Then Return

        _isRecalling = True
        Try
            Dim purchaseSet As DataSet = GarsaVia.DBHelper.ExecutePurchaseGenDataSet("GET_OLD_PURCHASE", New With {.Tid = invoiceNo})

            If purchaseSet IsNot Nothing AndAlso purchaseSet.Tables.Count > 0 AndAlso purchaseSet.Tables(0).Rows.Count > 0 Then
                Dim row As DataRow = purchaseSet.Tables(0).Rows(0)

                Me.SupplierName = If(row.Table.Columns.Contains("CustomerName") AndAlso Not IsDBNull(row("CustomerName")), row("CustomerName").ToString(), "")
                ' Mobile is assigned after the name, so a mobile that matches a known supplier
                ' replaces the name and address through CheckExistingMobileAndLoadDetails. The
                ' address fields assigned next then take the row's values again.
                Me.Mobile = If(row.Table.Columns.Contains("Mobile") AndAlso Not IsDBNull(row("Mobile")), row("Mobile").ToString(), "")
                Me.Address1 = If(row.Table.Columns.Contains("Address1") AndAlso Not IsDBNull(row("Address1")), row("Address1").ToString(), "")
                Me.Address2 = If(row.Table.Columns.Contains("Address2") AndAlso Not IsDBNull(row("Address2")), row("Address2").ToString(), "")
                Me.Pin = If(row.Table.Columns.Contains("Pin") AndAlso Not IsDBNull(row("Pin")), row("Pin").ToString(), "")
                Me.Post = If(row.Table.Columns.Contains("Post") AndAlso Not IsDBNull(row("Post")), row("Post").ToString(), "")
                Me.District = If(row.Table.Columns.Contains("District") AndAlso Not IsDBNull(row("District")), row("District").ToString(), "")
                Me.State = If(row.Table.Columns.Contains("State") AndAlso Not IsDBNull(row("State")), row("State").ToString(), "")
                ' The typed number is kept as the bill number and upper-cased by the setter.
                Me.BillInvoiceNo = invoiceNo
                If Not IsDBNull(row("BillDate")) Then
                    Me.BillDate = Convert.ToDateTime(row("BillDate"))
                    Me.TransactionDate = Me.BillDate
                End If
                Dim totalAmountDec As Decimal = 0D
                Dim netAmountDec As Decimal = 0D
                If row.Table.Columns.Contains("TotalAmount") AndAlso Not IsDBNull(row("TotalAmount")) Then
                    totalAmountDec = Convert.ToDecimal(row("TotalAmount"))
                End If
                If row.Table.Columns.Contains("NetAmount") AndAlso Not IsDBNull(row("NetAmount")) Then
                    netAmountDec = Convert.ToDecimal(row("NetAmount"))
                End If

                Me.Remarks = If(row.Table.Columns.Contains("Remarks") AndAlso Not IsDBNull(row("Remarks")), row("Remarks").ToString(), "")
                Me.PurchaseRows.Clear()
                If purchaseSet.Tables.Count > 1 Then
                    Dim slNo As Integer = 1
                    For Each detRow As DataRow In purchaseSet.Tables(1).Rows
                        Dim newRow As New PurchaseRowViewModel(Me)

                        Dim id As Integer = slNo
                        ' Null item names default to OLD GOLD, and rows are numbered by position
                        ' rather than by a stored number.
                        Dim desc As String = If(IsDBNull(detRow("ItemName")), "OLD GOLD", detRow("ItemName").ToString())
                        Dim gwt As Decimal = If(IsDBNull(detRow("Grwt")), 0D, Convert.ToDecimal(detRow("Grwt")))
                        Dim stwt As Decimal = If(IsDBNull(detRow("Stwt")), 0D, Convert.ToDecimal(detRow("Stwt")))
                        Dim dipwt As Decimal = If(IsDBNull(detRow("Dipwt")), 0D, Convert.ToDecimal(detRow("Dipwt")))
                        Dim ntwt As Decimal = If(IsDBNull(detRow("Ntwt")), 0D, Convert.ToDecimal(detRow("Ntwt")))
                        Dim pure As String = If(IsDBNull(detRow("Purity")), "", detRow("Purity").ToString())
                        Dim xrf As Decimal = If(IsDBNull(detRow("XrfValue")), 0D, Convert.ToDecimal(detRow("XrfValue")))
                        Dim rate As Decimal = If(IsDBNull(detRow("Rate")), 0D, Convert.ToDecimal(detRow("Rate")))
                        Dim schg As Decimal = If(IsDBNull(detRow("Schg")), 0D, Convert.ToDecimal(detRow("Schg")))
                        Dim dchg As Decimal = If(IsDBNull(detRow("Dchg")), 0D, Convert.ToDecimal(detRow("Dchg")))

                        Dim amount As Decimal = If(IsDBNull(detRow("Amount")), 0D, Convert.ToDecimal(detRow("Amount")))

                        ' The part of the amount left after stone and diamond charges, never below
                        ' zero, is taken as the remainder; for example, amount 50,000 with charges
                        ' 500 and 0 gives 49,500. Unit is fixed at 1, XrfValue is passed in the
                        ' position the normal loader uses for Touch, and Dipwt is set afterwards.
                        Dim mchg As Decimal = Math.Max(0D, amount - schg - dchg)
                        newRow.LoadFromDatabase(id, desc, 1, gwt, stwt, 0D, 0D, ntwt, rate, pure, xrf, 0D, schg, dchg, 0D, 0D, mchg, amount)
                        newRow.Dipwt = dipwt
                        Me.PurchaseRows.Add(newRow)
                        slNo += 1
                    Next
                End If
                If Me.PurchaseRows.Count = 0 Then
                    Dim defRow As New PurchaseRowViewModel(Me)
                    Me.PurchaseRows.Add(defRow)
                End If

                ' After totals are recomputed, the manual flags are set so that the saved total
                ' and net win. TotalAmount keeps the computed round-off and derives net from it,
                ' and NetAmount then re-derives round-off as net minus total. For example, a saved
                ' total of 10,000.40 and net of 10,000 leave round-off at -0.40.
                UpdateTotals()
                _isUserManualTotals = True
                _isManualRoundOff = True
                If totalAmountDec > 0 Then
                    Me.TotalAmount = totalAmountDec
                End If
                If netAmountDec > 0 Then
                    Me.NetAmount = netAmountDec
                End If
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading Old Purchase for edit: " & ex.Message, MsgBoxStyle.Critical, "Recall Error")
        Finally
            _isRecalling = False
        End Try
    End Sub
    ''' <summary>
    ''' Validates the bill, saves it as a normal or old purchase, renders and prints its PDF, and
    ''' then resets or returns to the caller. Each validation failure shows a message and stops
    ''' before anything is written. IsSaving is set from the first write until the Finally block. A
    ''' PDF failure is reported separately, after the save has already succeeded.
    ''' </summary>
    Private Sub SaveEntry()
        ' --- 1. MANDATORY FIELDS VALIDATION ---
        If SelectedSupplier Is Nothing AndAlso String.IsNullOrWhiteSpace(SupplierName) Then
            MessageBoxHelper.MsgBox("Customer / Supplier Name is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If
        If Not IsOldPurchaseOnly AndAlso String.IsNullOrWhiteSpace(BillInvoiceNo) Then
            MessageBoxHelper.MsgBox("Bill / Invoice No is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If
        ' Check for duplicate Bill No for the same supplier
        If Not IsOldPurchaseOnly AndAlso SelectedSupplier IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(BillInvoiceNo) Then
            ' This check runs on every save and blocks it, unlike the one-time warning from
            ' CheckDuplicateBillAndSupplierWarning; the current purchase id is sent along with the
            ' query.
            Dim branchId As Integer = If(SelectedSupplier.BranchId.HasValue, SelectedSupplier.BranchId.Value, 1)
            Dim scalarRes = GarsaVia.DBHelper.ExecutePurchaseGenScalar("CHECK_DUPLICATE_BILL", New With {
                .BranchId = branchId,
                .BillInvoiceNo = BillInvoiceNo.Trim().ToUpper(),
                .SupplierId = SelectedSupplier.AcCode.Trim().ToUpper(),
                .PurchaseId = Me.CurrentPurchaseId
            })
            If scalarRes IsNot Nothing AndAlso Convert.ToInt32(scalarRes) > 0 Then
                Dim msg = $"A purchase entry with Bill / Invoice No '{BillInvoiceNo.Trim()}' already exists for supplier '{SelectedSupplier.Name}'. Bill No and Supplier must be unique."
                CustomMessageBox.ShowBox(msg, MsgBoxStyle.Exclamation, "Duplicate Bill Number Warning", Nothing)
                Return
            End If
        End If
        ' Validate BillPurity and BillRate when BillMode is NOT Fixed
        Dim isFixed As Boolean = String.Equals(BillMode, "Fixed", StringComparison.OrdinalIgnoreCase)
        ' Bill purity and a positive bill rate are required only for a normal purchase in a mode
        ' other than Fixed whose category is not old.
        If Not IsOldPurchaseOnly AndAlso Not IsOldCategory AndAlso Not isFixed AndAlso String.IsNullOrWhiteSpace(BillPurity) Then
            MessageBoxHelper.MsgBox("Bill Purity is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If
        If Not IsOldPurchaseOnly AndAlso Not IsOldCategory AndAlso Not isFixed AndAlso BillRate <= 0 Then
            MessageBoxHelper.MsgBox("Bill Rate is required and must be greater than 0.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        Dim targetBillCategory = Me.BillCategory
        ' MELTED GOLD needs refine settings for the supplier, checked through
        ' CHECK_REFINE_SETTINGS. Without a selected supplier the result stays Nothing and the save
        ' is blocked.
        If String.Equals(targetBillCategory, "MELTED GOLD", StringComparison.OrdinalIgnoreCase) Then
            Dim checkResult As Object = Nothing
            If Me.SelectedSupplier IsNot Nothing Then
                checkResult = GarsaVia.DBHelper.ExecutePurchaseGenScalar("CHECK_REFINE_SETTINGS", New With {
                    .SupplierId = Me.SelectedSupplier.AcCode
                })
            End If
            If checkResult Is Nothing OrElse Convert.ToInt32(checkResult) = 0 Then
                MessageBoxHelper.MsgBox("Failed to save entry: Selected supplier does not have refine charge settings configured for Melted Gold.", MsgBoxStyle.Critical, "Save Error")
                Return
            End If
        End If

        ' --- 2. ROW ITEMS VALIDATION ---
        Dim activeRows As List(Of PurchaseRowViewModel)
        ' Only rows with weight in the column that matters for the category are saved and printed:
        ' Dwt for loose diamonds, Stwt for loose stones, Grwt for everything else. Rows without
        ' that weight are dropped without a message.
        If IsSpecialGridCategory Then
            If IsLooseDiamondCategory Then
                activeRows = PurchaseRows.Where(Function(r) r.Dwt > 0).ToList()
            ElseIf IsLooseStonesCategory Then
                activeRows = PurchaseRows.Where(Function(r) r.Stwt > 0).ToList()
            Else
                activeRows = PurchaseRows.Where(Function(r) r.Grwt > 0).ToList()
            End If
        Else
            activeRows = PurchaseRows.Where(Function(r) r.Grwt > 0).ToList()
        End If

        If activeRows.Count = 0 Then
            MessageBoxHelper.MsgBox("At least one active purchase row is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        ' Validate each active row
        Dim isZeroChargesAllowed As Boolean = False
        Dim isOldCat As Boolean = Me.IsOldCategory

        If Not String.IsNullOrEmpty(BillCategory) Then
            Dim catUpper = BillCategory.Trim().ToUpper()
            ' MELTED GOLD, REFINED GOLD and REFIND GOLD, matched exactly after trimming and
            ' upper-casing, skip only the unit check below.
            If catUpper = "MELTED GOLD" OrElse catUpper = "REFINED GOLD" OrElse catUpper = "REFIND GOLD" Then
                isZeroChargesAllowed = True
            End If
        End If

        For Each row In activeRows
            ' Specialized weight validation for Loose Diamond categories
            If Me.IsSpecialGridCategory Then
                ' The weight checked mirrors the one used to pick active rows, so it is always
                ' positive here; only the rate check can fail in this branch.
                Dim weightValue As Decimal = 0.0D
                If Me.IsLooseDiamondCategory Then
                    weightValue = row.Dwt
                ElseIf Me.IsLooseStonesCategory Then
                    weightValue = row.Stwt
                Else
                    weightValue = row.Grwt
                End If

                If weightValue <= 0 Then
                    MessageBoxHelper.MsgBox("Weight must be greater than 0.", MsgBoxStyle.Exclamation, "Validation Error")
                    Return
                End If

                If row.Rate <= 0 Then
                    MessageBoxHelper.MsgBox("Rate must be greater than 0.", MsgBoxStyle.Exclamation, "Validation Error")
                    Return
                End If
                Continue For ' Skip mandatory validation of quantity, charges & touch fields for diamond grid
            End If

            If row.Rate <= 0 Then
                MessageBoxHelper.MsgBox("Rate must be greater than 0 for all entered items.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            ' Unit must be greater than 0 (not checked for Old, melted and refined categories)
            If Not isOldCat AndAlso Not isZeroChargesAllowed AndAlso row.Unit <= 0 Then
                MessageBoxHelper.MsgBox("Unit must be greater than 0 for all entered items.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            ' Charge validations (must not be empty/null if weight is present, BUT NOT for Old categories)
            If Not isOldCat AndAlso row.Stwt > 0 AndAlso row.Schg <= 0 Then
                MessageBoxHelper.MsgBox("Please enter Stone Charge (Schg) for the entered Stone Weight.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            If Not isOldCat AndAlso row.Dwt > 0 AndAlso row.Dchg <= 0 Then
                MessageBoxHelper.MsgBox("Please enter Diamond Charge (Dchg) for the entered Diamond Weight.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            ' Making charge may be zero for any category but never negative.
            If row.Mchg < 0 Then
                MessageBoxHelper.MsgBox("Making Charge (Mchg) cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
        Next

        ' --- 2.5 SERVICE ROW VALIDATION ---
        For Each serviceRow In ServiceRows
            ' A service with a name must have a positive value. A row with a value but no name
            ' passes here and is left out of the save.
            If Not String.IsNullOrWhiteSpace(serviceRow.Service) AndAlso serviceRow.Value <= 0 Then
                MessageBoxHelper.MsgBox($"Please enter Value for the selected service: {serviceRow.Service}", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
        Next

        ' Set custom conditional saving message
        Me.SavingStatusMessage = If(IsOldPurchaseOnly, "Saving Old Purchase... Please wait...", "Saving Purchase Entry... Please wait...")
        ' While IsSaving is True, CheckDuplicateBillAndSupplierWarning returns early, so writing
        ' back the saved bill number below raises no warning.
        IsSaving = True

        Try
            ' Resolve fallback supplier ID and Branch ID
            Dim resolvedSupplierId As String = If(Me.SelectedSupplier IsNot Nothing, Me.SelectedSupplier.AcCode, "CUST001")
            ' Without a selected supplier, the save uses supplier code CUST001 and branch 1; a
            ' supplier without a BranchId also uses branch 1.
            Dim resolvedBranchId As Integer = If(Me.SelectedSupplier IsNot Nothing AndAlso Me.SelectedSupplier.BranchId.HasValue, Me.SelectedSupplier.BranchId.Value, 1)
            Dim resolvedPurchaseId As Long = Me.CurrentPurchaseId

            ' Resolve the configured HSN/Tax code from the active category
            Dim activeHsnCode As String = ""
            ' Every goods row gets the category's HSN when it is not blank, else its TaxName; an
            ' unknown category leaves it empty.
            If Me.CategoriesTable IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.BillCategory) Then
                Dim catRows As DataRow() = Me.CategoriesTable.Select($"CategoryName = '{Me.BillCategory.Replace("'", "''")}'")
                If catRows.Length > 0 Then
                    Dim catRow As DataRow = catRows(0)
                    ' Try to resolve HSN column directly first
                    If catRow.Table.Columns.Contains("HSN") AndAlso Not IsDBNull(catRow("HSN")) AndAlso Not String.IsNullOrWhiteSpace(catRow("HSN").ToString()) Then
                        activeHsnCode = catRow("HSN").ToString().Trim()
                    ElseIf catRow.Table.Columns.Contains("TaxName") AndAlso Not IsDBNull(catRow("TaxName")) Then
                        ' Fallback to TaxName (which often contains the HSN code in this database schema)
                        activeHsnCode = catRow("TaxName").ToString().Trim()
                    End If
                End If
            End If

            ' --- NORMAL PURCHASE SAVING PATH ---
            If Not IsOldPurchaseOnly Then
                ' Each active row is sent with its weights, charges and amount, plus GST amounts
                ' computed from the header percentages and rounded to two places separately per
                ' row. Rows are renumbered 1, 2, 3 in active order, so skipped blank rows leave no
                ' gaps.
                Dim purchaseItems As New List(Of Object)()
                Dim srlNo As Integer = 1
                For Each row In activeRows
                    purchaseItems.Add(New With {
                        .SlNo = srlNo,
                        .Description = AppUtils.SafeToUpper(row.Description),
                        .Unit = row.Unit,
                        .Grwt = row.Grwt,
                        .Stwt = row.Stwt,
                        .Dwt = row.Dwt,
                        .Adwt = row.Adwt,
                        .Ntwt = row.Ntwt,
                        .Rate = row.Rate,
                        .Purity = AppUtils.SafeToUpper(row.Purity),
                        .Touch = row.Touch,
                        .Pure = row.Pure,
                        .Schg = row.Schg,
                        .Dchg = row.Dchg,
                        .Achg = row.Achg,
                        .Mchg = row.Mchg,
                        .MtlCost = row.MtlCost,
                        .RowAmount = row.TotalAmount,
                        .CGSTPer = Me.CGSTPer,
                        .SGSTPer = Me.SGSTPer,
                        .IGSTPer = Me.IGSTPer,
                        .CGSTAmount = Math.Round(row.TotalAmount * (Me.CGSTPer / 100D), 2),
                        .SGSTAmount = Math.Round(row.TotalAmount * (Me.SGSTPer / 100D), 2),
                        .IGSTAmount = Math.Round(row.TotalAmount * (Me.IGSTPer / 100D), 2),
                        .HSN = If(String.IsNullOrWhiteSpace(activeHsnCode), "", activeHsnCode.Trim()),
                        .HSNCode = If(String.IsNullOrWhiteSpace(activeHsnCode), "", activeHsnCode.Trim())
                    })
                    srlNo += 1
                Next
                Dim serviceItems As New List(Of Object)()
                For Each sRow In ServiceRows
                    If Not String.IsNullOrWhiteSpace(sRow.Service) AndAlso sRow.Value > 0 Then
                        ' Named services with a positive value are sent with their tax split by
                        ' supplier type. Local rows send half of GstPer to each of CGST and SGST
                        ' with their own amounts; interstate rows send the full percent and the
                        ' sum of both amounts as IGST. For example, GstPer 18 gives 9 and 9
                        ' locally, or 18 as IGST.
                        Dim sCgstPerHalf As Decimal = If(IsLocalSupplier, sRow.GstPer / 2D, 0D)
                        Dim sSgstPerHalf As Decimal = If(IsLocalSupplier, sRow.GstPer / 2D, 0D)
                        Dim sIgstPer As Decimal = If(Not IsLocalSupplier, sRow.GstPer, 0D)
                        Dim sCgstAmt As Decimal = If(IsLocalSupplier, sRow.CGST, 0D)
                        Dim sSgstAmt As Decimal = If(IsLocalSupplier, sRow.SGST, 0D)
                        Dim sIgstAmt As Decimal = If(Not IsLocalSupplier, sRow.CGST + sRow.SGST, 0D)

                        serviceItems.Add(New With {
                            .ServiceName = AppUtils.SafeToUpper(sRow.Service),
                            .HSN = (If(sRow.HSN, "")).Trim(),
                            .HSNCode = (If(sRow.HSN, "")).Trim(),
                            .ServiceBillNo = AppUtils.SafeToUpper(sRow.BillNo),
                            .ServiceValue = sRow.Value,
                            .CGSTAmount = sCgstAmt,
                            .SGSTAmount = sSgstAmt,
                            .IGSTAmount = sIgstAmt,
                            .CGSTPer = sCgstPerHalf,
                            .SGSTPer = sSgstPerHalf,
                            .IGSTPer = sIgstPer,
                            .TotalAmount = sRow.Total,
                            .Rdof = sRow.Rdof,
                            .NetAmount = sRow.NetAmount
                        })
                    End If
                Next
                ' The header carries the displayed money figures as they stand, including any
                ' hand-edited tax, TDS or round-off. Text fields are upper-cased and the date is
                ' formatted as yyyy-MM-dd. A PurchaseId of zero is sent for a new entry.
                Dim purchaseData = New With {
                    .PurchaseId = resolvedPurchaseId,
                    .BranchId = resolvedBranchId,
                    .BillInvoiceNo = AppUtils.SafeToUpper(Me.BillInvoiceNo),
                    .BillDate = Me.BillDate.ToString("yyyy-MM-dd"),
                    .SupplierId = resolvedSupplierId,
                    .ReceiptType = AppUtils.SafeToUpper(Me.ReceiptType),
                    .BillMode = AppUtils.SafeToUpper(Me.BillMode),
                    .BillRate = Me.BillRate,
                    .BillPurity = AppUtils.SafeToUpper(Me.BillPurity),
                    .BillCategory = AppUtils.SafeToUpper(Me.BillCategory),
                    .TaxableValue = Me.TaxableValue,
                    .TotCgst = Me.CGSTAmount,
                    .TotSgst = Me.SGSTAmount,
                    .TotIgst = Me.IGSTAmount,
                    .RoundOff = Me.RoundOff,
                    .TdsAmount = Me.TDSAmount,
                    .NetAmount = Me.NetAmount,
                    .TotalAmount = Me.TotalAmount,
                    .Remarks = (If(Me.Remarks, "")).Trim(),
                    .Details = purchaseItems,
                    .Services = serviceItems
                }
                Dim resultTable As DataTable = GarsaVia.DBHelper.ExecutePurchase("SAVE_PURCHASE", purchaseData)
                ' The procedure may return the stored id and bill number; when it does, they
                ' replace the local ones, so the PDF shows the stored values.
                If resultTable IsNot Nothing AndAlso resultTable.Rows.Count > 0 Then
                    If resultTable.Columns.Contains("PurchaseId") AndAlso Not IsDBNull(resultTable.Rows(0)("PurchaseId")) Then
                        resolvedPurchaseId = Convert.ToInt64(resultTable.Rows(0)("PurchaseId"))
                    End If
                    If resultTable.Columns.Contains("BillInvoiceNo") AndAlso Not IsDBNull(resultTable.Rows(0)("BillInvoiceNo")) Then
                        Me.BillInvoiceNo = resultTable.Rows(0)("BillInvoiceNo").ToString()
                    End If
                End If
            Else
                ' --- OLD PURCHASE SAVING PATH ---
                Dim oldItemsList As New List(Of Object)()
                ' Old purchase rows carry ItemName, XrfValue and TaxOldType instead of GST fields,
                ' and no per-row tax.
                Dim srlNo As Integer = 1
                For Each row In activeRows
                    oldItemsList.Add(New With {
                        .Slno = srlNo,
                        .ItemName = AppUtils.SafeToUpper(row.ItemName),
                        .Grwt = row.Grwt,
                        .Stwt = row.Stwt,
                        .Dipwt = row.Dipwt,
                        .Ntwt = row.Ntwt,
                        .Purity = AppUtils.SafeToUpper(row.Purity),
                        .XrfValue = row.XrfValue,
                        .Rate = row.Rate,
                        .Schg = row.Schg,
                        .Dchg = row.Dchg,
                        .Amount = row.TotalAmount,
                        .TaxOldType = AppUtils.SafeToUpper(row.TaxOldType)
                    })
                    srlNo += 1
                Next
                ' --- GET SUPPLIER DETAILS ---
                Dim partyName As String = If(Me.SelectedSupplier IsNot Nothing, Me.SelectedSupplier.Name, Me.SupplierName)

                ' The customer name is the selected supplier's name when one is set, else the
                ' typed SupplierName. The old purchase payload has no supplier code or GST fields.
                Dim oldPurchaseData = New With {
                    .BranchId = resolvedBranchId,
                    .BillInvoiceNo = AppUtils.SafeToUpper(Me.BillInvoiceNo),
                    .BillDate = Me.BillDate.ToString("yyyy-MM-dd"),
                    .BillCategory = AppUtils.SafeToUpper(Me.BillCategory),
                    .CustomerName = AppUtils.SafeToUpper(partyName),
                    .Mobile = AppUtils.SafeToUpper(Me.Mobile),
                    .Address1 = AppUtils.SafeToUpper(Me.Address1),
                    .Address2 = AppUtils.SafeToUpper(Me.Address2),
                    .Pin = AppUtils.SafeToUpper(Me.Pin),
                    .Post = AppUtils.SafeToUpper(Me.Post),
                    .District = AppUtils.SafeToUpper(Me.District),
                    .State = AppUtils.SafeToUpper(Me.State),
                    .TotalAmount = Me.TotalAmount,
                    .NetAmount = Me.NetAmount,
                    .Remarks = (If(Me.Remarks, "")).Trim(),
                    .Details = oldItemsList
                }
                Dim oldResultTable As DataTable = GarsaVia.DBHelper.ExecutePurchase("SAVE_OLD_PURCHASE", oldPurchaseData)
                ' When it is returned, the stored bill number replaces the local one for the PDF.
                If oldResultTable IsNot Nothing AndAlso oldResultTable.Rows.Count > 0 AndAlso oldResultTable.Columns.Contains("BillInvoiceNo") AndAlso Not IsDBNull(oldResultTable.Rows(0)("BillInvoiceNo")) Then
                    Me.BillInvoiceNo = oldResultTable.Rows(0)("BillInvoiceNo").ToString()
                End If
            End If
            ' Success is announced before the PDF step, so the user sees the save confirmed even
            ' if rendering fails.
            MessageBoxHelper.MsgBox("Purchase Entry saved successfully!", MsgBoxStyle.Information, "Success")

            ' --- GENERATE VOUCHER PDF ---
            Try
                ' Get supplier address
                Dim supplierAddress As String = ""
                If Me.SelectedSupplier IsNot Nothing Then
                    ' Address parts that are null or empty are dropped before joining with a comma
                    ' and space, so a supplier with only Address1 and Pin gets two parts.
                    supplierAddress = String.Join(", ",
                        New String() {Me.SelectedSupplier.Address1, Me.SelectedSupplier.Address2, Me.SelectedSupplier.Address3, Me.SelectedSupplier.Post, Me.SelectedSupplier.Pin}.Where(Function(x) Not String.IsNullOrEmpty(x)))
                End If

                ' Populate VoucherHeaderData structure
                Dim headerData As New VoucherHeaderData With {
                    .SupplierName = If(Me.SelectedSupplier IsNot Nothing, Me.SelectedSupplier.Name, Me.SupplierName),
                    .SupplierAddress = supplierAddress,
                    .SupplierGstin = If(Me.SelectedSupplier IsNot Nothing, Me.SelectedSupplier.GSTIN, ""),
                    .TranDate = Me.BillDate.ToString("dd-MM-yyyy"),
                    .TranNo = resolvedPurchaseId.ToString(),
                    .BillNo = Me.BillInvoiceNo,
                    .BillDate = Me.BillDate.ToString("dd-MM-yyyy"),
                    .Rate = Me.BillRate,
                    .BillMode = Me.BillMode,
                    .TaxableValue = Me.TaxableValue,
                    .CgstAmount = Me.CGSTAmount,
                    .SgstAmount = Me.SGSTAmount,
                    .IgstAmount = Me.IGSTAmount,
                    .CgstPer = Me.CGSTPer,
                    .SgstPer = Me.SGSTPer,
                    .IgstPer = Me.IGSTPer,
                    .TotalValue = Me.TotalValue,
                    .TdsPer = If(Me.SelectedSupplier IsNot Nothing, Me.SelectedSupplier.TdsPercent, 0D),
                    .TdsAmount = Me.TDSAmount,
                    .TotalAmount = Me.TotalAmount,
                    .RoundOff = Me.RoundOff,
                    .NetAmount = Me.NetAmount,
                    .Remarks = Me.Remarks,
                    .Username = "ADMINISTRATOR",
                    .BranchId = resolvedBranchId
                }

                ' Populate rows details (converting ViewModel to VoucherRowData)
                Dim rowDetails As New List(Of VoucherRowData)
                For Each row In activeRows
                    ' Rows without an item name print the bill category, or OLD GOLD if that is
                    ' also empty.
                    Dim itemNameToPrint As String = row.ItemName

                    ' Retain Old columns directly from the grid inputs (works for both new and recalled entries)
                    If String.IsNullOrEmpty(itemNameToPrint) Then itemNameToPrint = Me.BillCategory
                    If String.IsNullOrEmpty(itemNameToPrint) Then itemNameToPrint = "OLD GOLD"

                    Dim r As New VoucherRowData With {
                        .Name = itemNameToPrint,
                        .Hsn = activeHsnCode,
                        .GrsWt = row.Grwt,
                        .NetWt = row.Ntwt,
                        .Rate = row.Rate,
                        .Touch = row.XrfValue,
                        .PureWt = row.Pure,
                        .StnAmt = row.Schg,
                        .Dchg = row.Dchg,
                        .Mc = row.Mchg,
                        .Amount = row.TotalAmount
                    }
                    rowDetails.Add(r)
                Next

                ' Populate services details
                Dim servicesDetails As New List(Of VoucherServiceData)
                For Each sRow In ServiceRows
                    If Not String.IsNullOrWhiteSpace(sRow.Service) AndAlso sRow.Value > 0 Then
                        servicesDetails.Add(New VoucherServiceData With {
                            .ServiceName = sRow.Service,
                            .Value = sRow.Value,
                            .CGST = sRow.CGST,
                            .SGST = sRow.SGST,
                            .NetAmount = sRow.NetAmount
                        })
                    End If
                Next

                ' --- GENERATE PDF VOUCHER FOR NORMAL PURCHASE ---
                If Not IsOldPurchaseOnly Then
                    ' Vouchers go to a Vouchers folder under the application directory, created on
                    ' first use. Slashes in the bill number become underscores because a slash
                    ' cannot appear in a file name, so PB/12 becomes PurchaseVoucher_PB_12.pdf. An
                    ' empty bill number falls back to the purchase id.
                    Dim vouchersDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Vouchers")
                    If Not Directory.Exists(vouchersDir) Then
                        Directory.CreateDirectory(vouchersDir)
                    End If
                    Dim pdfFilePath As String = Path.Combine(vouchersDir, $"PurchaseVoucher_{If(String.IsNullOrWhiteSpace(Me.BillInvoiceNo), resolvedPurchaseId.ToString(), Me.BillInvoiceNo.Replace("/", "_"))}.pdf")
                    ' Generate PDF
                    Dim voucherPrintData = PrintDataService.MapFromPurchaseVoucherData(headerData, rowDetails, servicesDetails, "PURCHASE_VOUCHER")
                    ' The voucher layout is chosen by branch and document type, and the file at
                    ' the path is written before printing.
                    TemplateResolver.ResolveTemplate(headerData.BranchId, "PURCHASE_VOUCHER").GeneratePdf(pdfFilePath, voucherPrintData)
                    ' Print unless suppressed in printer settings
                    If Not PrinterSettingsManager.GetSettings().SuppressPurchasePrint Then
                        ' Printing happens only when SuppressPurchasePrint is off in the printer
                        ' settings.
                        PrinterSettingsManager.PrintPdfDocument(pdfFilePath)
                    End If
                Else
                    ' --- GENERATE PDF INVOICE FOR OLD PURCHASE ---
                    Try
                        ' 1. Get the customer / owner name
                        Dim customerNameStr As String = If(Me.SelectedSupplier IsNot Nothing, Me.SelectedSupplier.Name, Me.SupplierName)
                        ' A blank name prints as CUSTOMER. Errors in this old purchase block are
                        ' swallowed by its own Try, so they never reach the PDF error message
                        ' below.
                        If String.IsNullOrWhiteSpace(customerNameStr) Then customerNameStr = "CUSTOMER"

                        ' 2. Assemble Old Purchase Header data model
                        Dim oldHeaderData As New OldPurchaseHeaderData With {
                            .CustomerName = customerNameStr.ToUpper(),
                            .Address1 = Me.Address1,
                            .Address2 = Me.Address2,
                            .Pin = Me.Pin,
                            .Post = Me.Post,
                            .District = Me.District,
                            .State = Me.State,
                            .Mobile = Me.Mobile,
                            .BillNo = If(String.IsNullOrWhiteSpace(Me.BillInvoiceNo), resolvedPurchaseId.ToString(), Me.BillInvoiceNo),
                            .BillDate = Me.BillDate.ToString("dd-MM-yyyy"),
                            .TotalAmount = Me.TotalAmount,
                            .RoundOff = Me.RoundOff,
                            .NetAmount = Me.NetAmount,
                            .Remarks = Me.Remarks,
                            .BranchId = resolvedBranchId,
                            .BillCategory = Me.BillCategory,
                            .CategoryName = Me.BillCategory,
                            .BillMode = If(String.IsNullOrWhiteSpace(Me.BillMode), "CASH", Me.BillMode)
                        }

                        ' 3. Populate row details
                        Dim oldRows As New List(Of OldPurchaseRowData)
                        ' Old invoice rows are numbered in active order.
                        Dim slNo As Integer = 1
                        For Each row In activeRows
                            oldRows.Add(New OldPurchaseRowData With {
                                .SlNo = slNo,
                                .ItemName = row.ItemName,
                                .Grwt = row.Grwt,
                                .Stwt = row.Stwt,
                                .Dipwt = row.Dwt,
                                .Ntwt = row.Ntwt,
                                .Purity = row.Purity,
                                .XrfValue = row.XrfValue,
                                .Rate = row.Rate,
                                .Schg = row.Schg,
                                .Dchg = row.Dchg,
                                .Amount = row.TotalAmount
                            })
                            slNo += 1
                        Next

                        ' 4. Setup PDF file path
                        Dim invoicesDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Invoices")
                        If Not Directory.Exists(invoicesDir) Then
                            Directory.CreateDirectory(invoicesDir)
                        End If
                        ' Old purchase invoices go to an Invoices folder, with the same slash
                        ' replacement and id fallback as vouchers.
                        Dim oldPurchasePdfPath As String = Path.Combine(invoicesDir, $"OldPurchaseInvoice_{If(String.IsNullOrWhiteSpace(Me.BillInvoiceNo), resolvedPurchaseId.ToString(), Me.BillInvoiceNo.Replace("/", "_"))}.pdf")

                        ' 5. Generate the Old Purchase Invoice PDF
                        Selnelio_BillSpy_Tmpl.GenerateInvoice(oldPurchasePdfPath, oldHeaderData, oldRows)
                        ' Print unless suppressed in printer settings
                        If Not PrinterSettingsManager.GetSettings().SuppressPurchasePrint Then
                            PrinterSettingsManager.PrintPdfDocument(oldPurchasePdfPath)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Catch pdfEx As Exception
                MessageBoxHelper.MsgBox("Voucher saved, but PDF generation failed: " & pdfEx.Message, MsgBoxStyle.Exclamation, "PDF Error")
            End Try

            ' --- EXPLICIT RETURN / SAVE-AND-NEW DISPATCH ---
            If Me.ReturnToReportAction IsNot Nothing Then
                ' After a successful save, the caller's return action runs if one is set;
                ' otherwise the form resets for the next bill. ResetForm also clears
                ' CurrentPurchaseId, so the next save starts a new entry.
                Me.ReturnToReportAction.Invoke()
            Else
                ResetForm()
            End If

        Catch ex As Exception
            ' Database errors are shown, and the entered data stays on screen for another attempt.
            MessageBoxHelper.MsgBox("Error saving Purchase Entry: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        Finally
            IsSaving = False
        End Try
    End Sub

    ''' <summary>
    ''' Asks GENERATE_OLD_GOLD_BILL_NO for the next number for the date, branch and current
    ''' category; Nothing gives an empty string. Exceptions are not caught here and reach the
    ''' caller.
    ''' </summary>
    Private Function GenerateOldGoldBillNo(trDate As DateTime, branchId As Integer) As String
        Dim res = GarsaVia.DBHelper.ExecutePurchaseGenScalar("GENERATE_OLD_GOLD_BILL_NO", New With {
            .BillDate = trDate.ToString("yyyy-MM-dd"),
            .BranchId = branchId,
            .BillCategory = AppUtils.SafeToUpper(Me.BillCategory)
        })
        If res Is Nothing Then Return ""
        Return res.ToString()
    End Function
    Public Property CloseCommand As RelayCommand
    ''' <summary>
    ''' Closes by invoking the return action when one is set. Otherwise it closes the window whose
    ''' DataContext is this view model, or, if there is none, asks the main window's MainViewModel
    ''' to go back, which covers the screen being hosted inside the main window.
    ''' </summary>
    Private Sub CloseWindow()
        If Me.ReturnToReportAction IsNot Nothing Then
            Me.ReturnToReportAction.Invoke()
        Else
            Dim win = Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w) w.DataContext Is Me)
            If win IsNot Nothing Then
                win.Close()
                Return
            Else
                Dim mainVM = CType(Application.Current.MainWindow.DataContext, MainViewModel)
                If mainVM IsNot Nothing Then mainVM.GoBack()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Each totals collection exposes a one-item list holding this instance; UpdateTotals raises
    ''' their notifications so bound footers re-read the totals.
    ''' </summary>
    Public ReadOnly Property PurchaseTotalsCollection As IEnumerable(Of PurchaseEntryViewModel)
        Get
            Return _purchaseTotalsCollection
        End Get
    End Property

    Public ReadOnly Property ServicesTotalsCollection As IEnumerable(Of PurchaseEntryViewModel)
        Get
            Return _servicesTotalsCollection
        End Get
    End Property
    Private _purchaseTotalsCollection As List(Of PurchaseEntryViewModel)
    Private _servicesTotalsCollection As List(Of PurchaseEntryViewModel)

    Private _isSaving As Boolean = False
    Public Property IsSaving As Boolean
        Get
            Return _isSaving
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isSaving, value, "IsSaving")
        End Set
    End Property

    ''' <summary>
    ''' _isRecalling is True while a saved entry is being loaded. Setters check it to leave loaded
    ''' rows alone, UpdateTotals keeps the manual-totals flag, UpdateBillModesAndReceiptTypes keeps
    ''' the bill mode, and the duplicate warning stays quiet.
    ''' </summary>
    Private _isRecalling As Boolean = False
    Private _currentPurchaseId As Long = 0L
    ''' <summary>
    ''' Zero means a new entry. SAVE_PURCHASE receives this value as PurchaseId, the duplicate check
    ''' sends it, and old mode numbering in the BillCategory setter runs only while it is zero or
    ''' less.
    ''' </summary>
    Public Property CurrentPurchaseId As Long
        Get
            Return _currentPurchaseId
        End Get
        Set(value As Long)
            Me.SetProperty(_currentPurchaseId, value, "CurrentPurchaseId")
        End Set
    End Property
    Private _savingStatusMessage As String = "Saving Purchase Entry... Please wait..."
    Public Property SavingStatusMessage As String
        Get
            Return _savingStatusMessage
        End Get
        Set(value As String)
            Me.SetProperty(_savingStatusMessage, value, "SavingStatusMessage")
        End Set
    End Property
    Private _pan As String = ""
    Public Property PAN As String
        Get
            Return _pan
        End Get
        Set(value As String)
            Me.SetProperty(_pan, value, "PAN")
        End Set
    End Property

    Private _isUserManualTotals As Boolean = False
    ''' <summary>
    ''' When _isManualRoundOff is True, recalculations add the stored round-off to the total amount
    ''' instead of re-rounding. Typing RoundOff or NetAmount sets it, and ResetForm and
    ''' OnTaxableValueManualChange clear it.
    ''' </summary>
    Private _isManualRoundOff As Boolean = False
    ''' <summary>
    ''' These hold the last bill number and supplier code that triggered a warning, upper-cased, so
    ''' the same pair does not warn twice in a row.
    ''' </summary>
    Private _lastWarnedBillNo As String = ""
    Private _lastWarnedSupplierId As String = ""

    ''' <summary>
    ''' Services are hidden in old mode and for melted or refined gold, loose diamonds or stones,
    ''' copper or alloy, and old categories; an empty name shows them. The name checks use the
    ''' passed name, while the old-category test reads BillCategory.
    ''' </summary>
    Private Function CheckIsServicesVisible(catName As String) As Boolean
        If IsOldPurchaseOnly Then Return False
        If String.IsNullOrEmpty(catName) Then Return True
        Dim cat = catName.Trim().ToUpper()
        ' Hide services grid for Gold categories, diamonds, alloy and old items
        If cat.Contains("MELTED GOLD") OrElse cat.Contains("REFINED GOLD") OrElse cat.Contains("REFIND GOLD") OrElse cat.Contains("LOOSE DIAMOND") OrElse cat.Contains("LOOSE STONE") OrElse cat.Contains("COPPER") OrElse cat.Contains("ALLOY") OrElse cat.Contains("ALLOW") OrElse IsOldCategory Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Applies the category's settings and announces the category-type flags. On every row it
    ''' clears diamond weight and charge, or added weight, when the category hides them, and
    ''' recalculates each row.
    ''' </summary>
    Private Sub UpdateCategorySettings()
        UpdateCategorySettingsOnly()
        OnPropertyChanged("IsLooseDiamondCategory")
        OnPropertyChanged("IsLooseStonesCategory")
        OnPropertyChanged("IsCopperOrAlloyCategory")
        OnPropertyChanged("IsSpecialGridCategory")
        OnPropertyChanged("IsOldCategory")
        For Each row In PurchaseRows
            If Not IsDiamondVisible Then
                row.Dwt = 0
                row.Dchg = 0
            End If
            If Not IsAlloyVisible Then row.Adwt = 0
            row.RecalculateRow()
        Next
    End Sub
    ''' <summary>
    ''' Sets visibility, bill modes, receipt types and purity lists from the bill category's row.
    ''' Without a table or category, or for a name not in the table, gold defaults apply with metal
    ''' id 1; otherwise the row's metal, bill mode and receipt type settings are used. Purities are
    ''' listed by descending fineness, so the first entry, which new rows take, is the finest.
    ''' </summary>
    Private Sub UpdateCategorySettingsOnly()
        If CategoriesTable Is Nothing OrElse String.IsNullOrEmpty(BillCategory) Then
            IsDiamondVisible = Not IsOldPurchaseOnly
            IsAlloyVisible = Not IsOldPurchaseOnly
            IsServicesVisible = Not IsOldPurchaseOnly
            UpdateBillModesAndReceiptTypes("GOLD", "BOTH", "ALL")
            PuritiesList.Clear()
            If PuritiesTable IsNot Nothing Then
                Dim rows = PuritiesTable.Select("MetalId = 1", "Fineness DESC")
                For Each row In rows
                    Dim finenessStr As String = Convert.ToDecimal(row("Karat")).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
                    If Not PuritiesList.Contains(finenessStr) Then PuritiesList.Add(finenessStr)
                Next
            End If
            LoadBillPurities(1)
            Return
        End If

        Dim catRows = CategoriesTable.Select($"CategoryName = '{BillCategory.Replace("'", "''")}'")

        If catRows.Length > 0 Then
            Dim row = catRows(0)

            ' A category counts as diamond when its IsDiamond flag is set or its name contains
            ' DIAMOND.
            Dim isDiamond As Boolean = (row.Table.Columns.Contains("IsDiamond") AndAlso Not IsDBNull(row("IsDiamond")) AndAlso Convert.ToBoolean(row("IsDiamond"))) OrElse BillCategory.ToUpper().Contains("DIAMOND")
            IsDiamondVisible = isDiamond
            ' Added weight is shown only when AllowAddWeight is present and true.
            IsAlloyVisible = If(row.Table.Columns.Contains("AllowAddWeight") AndAlso Not IsDBNull(row("AllowAddWeight")), Convert.ToBoolean(row("AllowAddWeight")), False)
            IsServicesVisible = CheckIsServicesVisible(BillCategory)
            Dim metalName As String = If(row.Table.Columns.Contains("MetalName") AndAlso Not IsDBNull(row("MetalName")), Convert.ToString(row("MetalName")), "")
            ' A null BillMode means both modes, and a null ReceiptType means all receipt types.
            Dim catBillMode As String = If(IsDBNull(row("BillMode")), "BOTH", Convert.ToString(row("BillMode")))
            Dim catReceiptType As String = If(IsDBNull(row("ReceiptType")), "ALL", Convert.ToString(row("ReceiptType")))
            UpdateBillModesAndReceiptTypes(metalName, catBillMode, catReceiptType)
            PuritiesList.Clear()
            If PuritiesTable IsNot Nothing Then
                ' A null MetalId becomes 0, which selects purities and bill purities for metal 0.
                Dim mId As Integer = If(IsDBNull(row("MetalId")), 0, Convert.ToInt32(row("MetalId")))

                Dim rows = PuritiesTable.Select($"MetalId = {mId}", "Fineness DESC")
                For Each r In rows
                    Dim finenessStr As String = Convert.ToDecimal(r("Karat")).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
                    If Not PuritiesList.Contains(finenessStr) Then PuritiesList.Add(finenessStr)
                Next

                LoadBillPurities(mId)

            End If
        Else
            ' For a category not in the table, normal mode shows diamonds, alloy and services. Old
            ' mode shows diamonds only when the name contains DIAMOND, and hides alloy and
            ' services.
            IsDiamondVisible = If(IsOldPurchaseOnly, BillCategory.ToUpper().Contains("DIAMOND"), True)
            IsAlloyVisible = Not IsOldPurchaseOnly
            IsServicesVisible = Not IsOldPurchaseOnly
            UpdateBillModesAndReceiptTypes("GOLD", "BOTH", "ALL")
            PuritiesList.Clear()
            If PuritiesTable IsNot Nothing Then
                Dim rows = PuritiesTable.Select("MetalId = 1", "Fineness DESC")
                For Each row In rows
                    Dim finenessStr As String = Convert.ToDecimal(row("Karat")).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
                    If Not PuritiesList.Contains(finenessStr) Then PuritiesList.Add(finenessStr)
                Next
            End If
            LoadBillPurities(1)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the bill mode and receipt type lists for a category and keeps the current choices
    ''' where they are still listed. FIXED or UNFIXED allows one mode and BOTH allows both; any
    ''' other value allows Fixed, plus Unfixed only for gold.
    ''' </summary>
    Private Sub UpdateBillModesAndReceiptTypes(metalName As String, catBillMode As String, catReceiptType As String)
        Dim isGold As Boolean = (metalName.ToUpper() = "GOLD")
        BillModesList.Clear()
        If catBillMode.ToUpper() = "FIXED" Then
            BillModesList.Add("Fixed")
        ElseIf catBillMode.ToUpper() = "UNFIXED" Then
            BillModesList.Add("Unfixed")
        ElseIf catBillMode.ToUpper() = "BOTH" Then
            BillModesList.Add("Fixed")
            BillModesList.Add("Unfixed")
        Else
            BillModesList.Add("Fixed")
            If isGold Then BillModesList.Add("Unfixed")
        End If

        If Not _isRecalling Then
            ' Outside a recall, the current mode is kept when listed, using the list's spelling.
            ' Otherwise a single-mode category forces that mode, BOTH clears the mode so the user
            ' must choose, and anything else falls back to Fixed. Writing BillMode through the
            ' property recalculates every row.
            Dim matchedMode = BillModesList.FirstOrDefault(Function(m) String.Equals(m, _billMode, StringComparison.OrdinalIgnoreCase))
            If matchedMode IsNot Nothing Then
                _billMode = matchedMode
                OnPropertyChanged("BillMode")
                OnPropertyChanged("IsFixedBillMode")
                OnPropertyChanged("IsBillRateVisible")
            ElseIf catBillMode.ToUpper() = "FIXED" Then
                Me.BillMode = "Fixed"
            ElseIf catBillMode.ToUpper() = "UNFIXED" Then
                Me.BillMode = "Unfixed"
            ElseIf catBillMode.ToUpper() = "BOTH" Then
                Me.BillMode = ""
            Else
                Me.BillMode = "Fixed"
            End If
        End If

        ReceiptTypesList.Clear()
        ' Old mode, and categories whose names contain OLD GOLD or OLD PURCHASE, offer only Bill
        ' of Supply and None.
        Dim isOldPurchaseOrGoldOld As Boolean = IsOldPurchaseOnly OrElse (BillCategory IsNot Nothing AndAlso (BillCategory.Trim().ToUpper().Contains("OLD GOLD") OrElse BillCategory.Trim().ToUpper().Contains("OLD PURCHASE")))

        If isOldPurchaseOrGoldOld Then
            ' Force "Bill of Supply" and "None" exclusively for Old Purchase and Gold Old items
            ReceiptTypesList.Add("Bill of Supply")
            ReceiptTypesList.Add("None")
        Else
            ' Provide normal standard receipt types only
            Dim catReceipt As String = catReceiptType.ToUpper()
            ' Other categories list receipt types by substring. For example, a ReceiptType of
            ' TAX_INVOICE,NONE gives Tax Invoice and None, while ALL gives only Tax Invoice.
            If catReceipt.Contains("TAX_INVOICE") OrElse catReceipt.Contains("ALL") Then ReceiptTypesList.Add("Tax Invoice")
            If catReceipt.Contains("LABOUR_BILL") Then ReceiptTypesList.Add("Labour Bill")
            If catReceipt.Contains("LABOUR_INVOICE") Then ReceiptTypesList.Add("Labour Invoice")
            If catReceipt.Contains("NONE") Then ReceiptTypesList.Add("None")

            ' Remove old-only entries if they exist
            If ReceiptTypesList.Contains("Bill of Supply") Then
                ReceiptTypesList.Remove("Bill of Supply")
            End If
        End If

        ' An empty result falls back to a single default, so the combo always has an entry.
        If ReceiptTypesList.Count = 0 Then
            If isOldPurchaseOrGoldOld Then
                ReceiptTypesList.Add("Bill of Supply")
            Else
                ReceiptTypesList.Add("Tax Invoice")
            End If
        End If

        ' If the current receipt type is no longer listed, the first listed entry is chosen
        ' through the ReceiptType setter.
        If Not ReceiptTypesList.Contains(ReceiptType) Then
            If ReceiptTypesList.Count > 0 Then
                Me.ReceiptType = ReceiptTypesList(0)
            Else
                Me.ReceiptType = ""
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills BillPuritiesList for a metal from GET_BILL_PURITIES, appends 99.5, 99.9 and 99.99 when
    ''' missing, and picks the first entry when BillPurity is empty. For example, database values
    ''' 91.6 and 75 give 91.6, 75, 99.5, 99.9, 99.99, and an empty BillPurity becomes 91.6. A failed
    ''' query leaves just the fixed values. The pick goes through the BillPurity setter, so outside
    ''' a recall it also fills empty row purities.
    ''' </summary>
    Private Sub LoadBillPurities(metalId As Integer)
        BillPuritiesList.Clear()
        Try
            Dim bpTable As DataTable = GarsaVia.DBHelper.ExecutePurchaseGen("GET_BILL_PURITIES", New With {.MetalId = metalId})
            If bpTable IsNot Nothing Then
                For Each row As DataRow In bpTable.Rows
                    Dim bp As Decimal = Convert.ToDecimal(row("BPurity"))
                    Dim bpStr As String = bp.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
                    If Not BillPuritiesList.Contains(bpStr) Then BillPuritiesList.Add(bpStr)
                Next
            End If
        Catch ex As Exception
        End Try

        ' Add default universal entries
        Dim fixedVals As String() = {"99.5", "99.9", "99.99"}
        For Each fixedVal In fixedVals
            If Not BillPuritiesList.Contains(fixedVal) Then BillPuritiesList.Add(fixedVal)
        Next

        If String.IsNullOrEmpty(BillPurity) AndAlso BillPuritiesList.Count > 0 Then
            BillPurity = BillPuritiesList(0)
        End If
    End Sub
    ''' <summary>
    ''' For MELTED GOLD, limits SuppliersList to suppliers returned by GET_ALLOWED_MELT_SUPPLIERS;
    ''' for any other category the full list is restored. A selected supplier not in the allowed
    ''' list is cleared, which clears the header through UpdateSupplierDetails. If the query fails,
    ''' the allowed list is empty and no supplier is offered.
    ''' </summary>
    Private Sub FilterSuppliersListByCategory()
        If _allSuppliers Is Nothing Then Return

        ' If selected Bill Category is "MELTED GOLD", filter to only show suppliers with refine settings
        If String.Equals(BillCategory, "MELTED GOLD", StringComparison.OrdinalIgnoreCase) Then
            Dim allowedSupIds As New List(Of String)()
            Try
                Dim supRefineTable As DataTable = GarsaVia.DBHelper.ExecutePurchaseGen("GET_ALLOWED_MELT_SUPPLIERS", Nothing)
                If supRefineTable IsNot Nothing Then
                    For Each row As DataRow In supRefineTable.Rows
                        allowedSupIds.Add(row("SupplierId").ToString())
                    Next
                End If
            Catch ex As Exception
            End Try

            SuppliersList = _allSuppliers.Where(Function(s) allowedSupIds.Contains(s.AcCode)).ToList()

            ' Clear fields if the currently selected supplier is not in allowed refine list
            If SelectedSupplier IsNot Nothing AndAlso Not allowedSupIds.Contains(SelectedSupplier.AcCode) Then
                SelectedSupplier = Nothing
            End If
        Else
            SuppliersList = _allSuppliers
        End If
        ' The notification is raised explicitly, so bindings refresh even when the same list
        ' instance is assigned again.
        OnPropertyChanged("SuppliersList")
    End Sub

    ''' <summary>
    ''' Opens the quick ledger dialog over the main window. When a supplier was created, it reloads
    ''' suppliers and selects the new one by case-insensitive code. If the reload does not contain
    ''' it, for instance because the MELTED GOLD filter excludes it or the reload failed, the
    ''' created supplier is added to both lists and selected.
    ''' </summary>
    Private Sub OpenQuickLedger()
        Dim modal As New JewelleryErp.QuickLedgerModal()
        If Application.Current IsNot Nothing AndAlso Application.Current.MainWindow IsNot Nothing Then
            modal.Owner = Application.Current.MainWindow
        End If
        Dim result = modal.ShowDialog()
        If result = True Then
            If modal.CreatedSupplier IsNot Nothing Then
                ' Preselect the newly created supplier automatically
                ReloadSuppliers()

                Dim targetAcCode As String = modal.CreatedSupplier.AcCode
                Dim matchNew = SuppliersList.FirstOrDefault(Function(s) String.Equals(s.AcCode, targetAcCode, StringComparison.OrdinalIgnoreCase))
                If matchNew IsNot Nothing Then
                    ' Supplier reloaded successfully from DB
                    Me.SelectedSupplier = matchNew
                Else
                    ' If the reload did not contain it, add the created object to the supplier lists
                    If _allSuppliers IsNot Nothing AndAlso Not _allSuppliers.Any(Function(s) s.AcCode = targetAcCode) Then
                        _allSuppliers.Add(modal.CreatedSupplier)
                    End If
                    ' A new list with the supplier appended replaces SuppliersList, so the combo
                    ' sees a different instance rather than an in-place change.
                    SuppliersList = New List(Of SupplierItem)(SuppliersList) From {modal.CreatedSupplier}
                    OnPropertyChanged("SuppliersList")

                    Me.SelectedSupplier = modal.CreatedSupplier
                End If

                OnPropertyChanged("SelectedSupplier")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up a six-digit numeric pin through the service at AppUtils.PincodeApiUrl and fills
    ''' post office, district and state from the first result. The response must be a non-empty JSON
    ''' array whose first element has Status Success and a non-empty PostOffice array. Any failure,
    ''' from the network or from a missing JSON property, is swallowed and leaves the fields as they
    ''' were.
    ''' </summary>
    Private Async Function FetchPincodeDetails(pincode As String) As Task
        If Not String.IsNullOrWhiteSpace(pincode) AndAlso pincode.Length = 6 AndAlso IsNumeric(pincode) Then
            Try
                Dim url As String = AppUtils.PincodeApiUrl & pincode
                Using client As New HttpClient()
                    Dim response As String = Await client.GetStringAsync(url)
                    If String.IsNullOrEmpty(response) Then Return

                    Using doc As JsonDocument = JsonDocument.Parse(response)
                    Dim root As JsonElement = doc.RootElement
                    If root.ValueKind = JsonValueKind.Array AndAlso root.GetArrayLength() > 0 Then
                        Dim first As JsonElement = root(0)
                        If first.GetProperty("Status").GetString() = "Success" Then
                            Dim postOffices As JsonElement = first.GetProperty("PostOffice")
                            If postOffices.ValueKind = JsonValueKind.Array AndAlso postOffices.GetArrayLength() > 0 Then
                                Dim office As JsonElement = postOffices(0)
                                Dim districtName As String = office.GetProperty("District").GetString()
                                Dim stateName As String = office.GetProperty("State").GetString()
                                Dim officeName As String = office.GetProperty("Name").GetString()

                                ' Updates run on the WPF dispatcher because they change bound
                                ' properties and an ObservableCollection. They are dropped when
                                ' Pin has changed since the request, so a slow reply cannot
                                ' overwrite a newer pin's address.
                                Await Application.Current.Dispatcher.InvokeAsync(
                                    Sub()
                                        ' Results for a pin that is no longer shown are ignored.
                                        If If(_pin, "").Trim() <> pincode Then Return
                                        PostOfficesList.Clear()
                                        For Each po As JsonElement In postOffices.EnumerateArray()
                                            Dim poName As String = po.GetProperty("Name").GetString()
                                            If Not String.IsNullOrEmpty(poName) Then
                                                PostOfficesList.Add(poName.ToUpper())
                                            End If
                                        Next
                                        If PostOfficesList.Count > 0 Then
                                            ' The first post office name becomes Post; the office
                                            ' name is used only as a fallback when no usable name
                                            ' was found.
                                            Post = PostOfficesList(0)
                                        Else
                                            Post = officeName.ToUpper()
                                        End If
                                        District = districtName.ToUpper()
                                        State = stateName.ToUpper()
                                    End Sub)
                            End If
                        End If
                    End If
                    End Using
                End Using
            Catch ex As Exception
            End Try
        End If
    End Function

End Class

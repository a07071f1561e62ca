' Drives one purchase entry screen in two modes: old purchase (customer weighed-in goods, no GST
' or TDS) and normal purchase (supplier bill with GST, services and TDS). The constructor fixes
' the mode, loads suppliers, categories, purities, makes and services from DataCache or DBHelper,
' then resets the form. Row and service view models get this instance as their parent.
' UpdateTotals feeds a chain: TaxableValue, GST, TotalValue, TDS, TotalAmount, RoundOff,
' NetAmount. _isRecalling mutes setter side effects while a saved record loads. SaveEntry
' validates, saves through DBHelper, writes a PDF, and then returns to the report or resets.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports GarsaVia

Public Class OldPurchaseEntryViewModel
    Inherits ViewModelBase

#Region "Properties"

    ''' <summary>
    ''' When set, SaveEntry (after a save) and CloseWindow call this instead of resetting the form
    ''' or closing the host window. That lets a caller that opened the screen from a report get
    ''' control back.
    ''' </summary>
    Public Property ReturnToReportAction As Action = Nothing

    ' Customer Details
    Private _irNumber As String = ""
    ''' <summary>
    ''' In old-purchase mode the TransactionDate setter copies its value into this field, so the two
    ''' dates move together there. In normal mode they are independent.
    ''' </summary>
    Private _transactionDate As DateTime = DateTime.Today
    Private _billDate As DateTime = DateTime.Today
    Private _selectedSupplier As SupplierItem = Nothing
    Private _receiptType As String = ""
    Private _billMode As String = ""
    Private _billRate As Decimal = 0
    Private _billPurity As String = ""
    Private _billCategory As String = ""
    Private _billInvoiceNo As String = ""
    Private _gstNumber As String = ""
    ''' <summary>
    ''' Starts True and is recomputed by the GSTNumber setter from the first two GSTIN digits.
    ''' UpdateTotals reads it to choose CGST plus SGST or IGST. SaveEntry reads it to split each
    ''' service row's tax.
    ''' </summary>
    Private _isLocalSupplier As Boolean = True
    Private _addressLine1 As String = ""
    Private _addressLine2 As String = ""
    ''' <summary>
    ''' The uppercased Address1/Address2 pair is separate from the raw AddressLine1/AddressLine2
    ''' pair. UpdateSupplierDetails fills both from the same supplier fields. The old-purchase save
    ''' payload and invoice read the uppercased pair.
    ''' </summary>
    Private _address1 As String = ""
    Private _address2 As String = ""
    Private _pin As String = ""
    Private _post As String = ""
    Private _district As String = ""
    Private _state As String = ""
    Private _mobile As String = ""
    Private _bankPassbookPath As String = ""
    Private _remarks As String = ""
    ''' <summary>
    ''' Defaults to True, but the constructor always overwrites it. Every Is...Visible, header and
    ''' title property below is computed from this flag instead of being stored.
    ''' </summary>
    Private _isOldPurchaseOnly As Boolean = True
    Private _postOfficesList As New ObservableCollection(Of String)()

    ''' <summary>
    ''' Like most text setters here, this one uppercases the value and turns Nothing into "". Bound
    ''' text boxes therefore always show uppercase, and later string calls never see Nothing.
    ''' </summary>
    Public Property Address1 As String
        Get
            Return _address1
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_address1, If(value IsNot Nothing, value.ToUpper(), ""), "Address1")
        End Set
    End Property

    Public Property Address2 As String
        Get
            Return _address2
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_address2, If(value IsNot Nothing, value.ToUpper(), ""), "Address2")
        End Set
    End Property

    ''' <summary>
    ''' FetchPincodeDetails refills this list with the post office names returned for a PIN and then
    ''' selects its first entry into Post. The setter replaces the whole collection.
    ''' </summary>
    Public Property PostOfficesList As ObservableCollection(Of String)
        Get
            Return _postOfficesList
        End Get
        Set(value As ObservableCollection(Of String))
            Me.SetProperty(_postOfficesList, value, "PostOfficesList")
        End Set
    End Property

    Private _supplierName As String = ""
    ''' <summary>
    ''' The balance fields are only ever cleared to zero or empty here, by supplier changes and by
    ''' ResetForm. Nothing in this class computes them.
    ''' </summary>
    Private _metalBalance As Double = 0
    Private _fineBalance As Double = 0
    Private _metalBalanceText As String = ""
    Private _fineBalanceText As String = ""

    ''' <summary>
    ''' Setting Pin can start a network lookup that later overwrites Post, District and State.
    ''' </summary>
    Public Property Pin As String
        Get
            Return _pin
        End Get
        Set(ByVal value As String)
            ' Nothing becomes "" before uppercasing, so the Trim and Length calls below are safe.
            Dim newVal As String = If(value IsNot Nothing, value.ToUpper(), "")
            If Me.SetProperty(_pin, newVal, "Pin") Then
                ' Only a trimmed value of exactly six characters starts a lookup. Typing "6800"
                ' does nothing; the sixth character triggers it. Reassigning the same PIN does not
                ' run it again, because SetProperty reports no change.
                If newVal.Trim().Length = 6 Then
                    ' The returned Task is not awaited, so the setter returns at once. The results
                    ' arrive later on the UI thread and are dropped if Pin has changed by then.
                    FetchPincodeDetails(newVal.Trim())
                End If
            End If
        End Set
    End Property

    Public Property Post As String
        Get
            Return _post
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_post, If(value IsNot Nothing, value.ToUpper(), ""), "Post")
        End Set
    End Property

    Public Property District As String
        Get
            Return _district
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_district, If(value IsNot Nothing, value.ToUpper(), ""), "District")
        End Set
    End Property

    Public Property State As String
        Get
            Return _state
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_state, If(value IsNot Nothing, value.ToUpper(), ""), "State")
        End Set
    End Property

    Public Property SupplierName As String
        Get
            Return _supplierName
        End Get
        Set(value As String)
            Me.SetProperty(_supplierName, If(value IsNot Nothing, value.ToUpper(), ""), "SupplierName")
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other contact fields, Mobile is stored without uppercasing. Each change runs a
    ''' supplier lookup by number. UpdateSupplierDetails writes _mobile directly so that filling the
    ''' number from a supplier does not start that lookup again.
    ''' </summary>
    Public Property Mobile As String
        Get
            Return _mobile
        End Get
        Set(value As String)
            If Me.SetProperty(_mobile, value, "Mobile") Then
                CheckExistingMobileAndLoadDetails(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Matches the typed number against every loaded supplier (_allSuppliers, not the
    ''' category-filtered SuppliersList). On a match it copies that supplier's name and address into
    ''' the form. With no match, or input that is blank or shorter than four characters after
    ''' trimming, nothing changes.
    ''' </summary>
    Private Sub CheckExistingMobileAndLoadDetails(mobileNo As String)
        If String.IsNullOrWhiteSpace(mobileNo) Then Return
        Dim cleanNo = mobileNo.Trim()
        ' The guard rejects short partial input. Even at four or more characters, only an exact
        ' trimmed match counts: "9876" will not match a stored "98765".
        If cleanNo.Length < 4 Then Return
        If _allSuppliers Is Nothing Then Return
        ' Both sides are trimmed and compared with case-sensitive equality. A stored " 98765 "
        ' matches a typed "98765". Suppliers with no stored mobile are skipped.
        Dim matchedSupplier = _allSuppliers.FirstOrDefault(Function(s) s.Mobile IsNot Nothing AndAlso s.Mobile.Trim() = cleanNo)
        If matchedSupplier IsNot Nothing Then
            ' The backing field is written directly, so the SelectedSupplier setter is bypassed.
            ' UpdateSupplierDetails, the GSTIN-based local/interstate check and the duplicate-bill
            ' check do not run from here. Only the fields below are copied.
            _selectedSupplier = matchedSupplier
            OnPropertyChanged("SelectedSupplier")
            ' These go through their setters, so they are uppercased. Assigning Pin may also start
            ' a PIN lookup that later replaces the copied Post, District and State.
            SupplierName = matchedSupplier.Name
            Address1 = matchedSupplier.Address1
            Address2 = matchedSupplier.Address2
            Pin = matchedSupplier.Pin
            Post = matchedSupplier.Post
            District = matchedSupplier.District
            State = matchedSupplier.State
        End If
    End Sub

    ''' <summary>
    ''' Filled only by BrowseBankPassbook with the full path of the chosen file. ResetForm clears
    ''' it.
    ''' </summary>
    Public Property BankPassbookPath As String
        Get
            Return _bankPassbookPath
        End Get
        Set(value As String)
            Me.SetProperty(_bankPassbookPath, value, "BankPassbookPath")
        End Set
    End Property

    Public Property BrowseBankPassbookCommand As RelayCommand

    ''' <summary>
    ''' The visibility, header and title properties have no fields of their own. Each change must
    ''' raise them all so that bound controls re-read the new mode.
    ''' </summary>
    Public Property IsOldPurchaseOnly As Boolean
        Get
            Return _isOldPurchaseOnly
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_isOldPurchaseOnly, value, "IsOldPurchaseOnly") Then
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
    ''' An alias for SelectedRow. Reading returns SelectedRow. Writing goes through SelectedRow's
    ''' setter (which raises SelectedRow) and then raises SelectedPurchaseRow, so bindings on either
    ''' name stay in step.
    ''' </summary>
    Public Property SelectedPurchaseRow As PurchaseRowViewModel
        Get
            Return SelectedRow
        End Get
        Set(value As PurchaseRowViewModel)
            SelectedRow = value
            OnPropertyChanged("SelectedPurchaseRow")
        End Set
    End Property

    ''' <summary>
    ''' The first grid column is labelled "Item Name" for old purchases and "Category" for normal
    ''' purchases.
    ''' </summary>
    Public ReadOnly Property ItemNameHeader As String
        Get
            Return If(IsOldPurchaseOnly, "Item Name", "Category")
        End Get
    End Property

    ''' <summary>
    ''' The setters of these computed flags discard the value. The getters always reflect
    ''' IsOldPurchaseOnly, and they refresh when the IsOldPurchaseOnly setter raises their names.
    ''' </summary>
    Public Property IsNormalPurchaseVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly
        End Get
        Set(value As Boolean)
            ' No set needed for this property
        End Set
    End Property

    Public Property ScreenTitle As String
        Get
            Return If(Not IsOldPurchaseOnly, "Purchase", "Old Purchase")
        End Get
        Set(value As String)
            ' No set needed for this property
        End Set
    End Property

    Public Property IsGstVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly
        End Get
        Set(value As Boolean)
            ' No set needed for this property
        End Set
    End Property

    Public Property IsBillNoVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly
        End Get
        Set(value As Boolean)
            ' No set needed for this property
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
    ''' A case-insensitive match on "Fixed". "fixed" gives True, while "Unfixed" or an empty mode
    ''' (which a BOTH category leaves in place) gives False.
    ''' </summary>
    Public ReadOnly Property IsFixedBillMode As Boolean
        Get
            Return String.Equals(_billMode, "Fixed", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Both conditions are required. A normal purchase in "Unfixed" shows the bill rate, "Fixed"
    ''' hides it, and an old purchase hides it in either mode. The BillMode setter raises this
    ''' property when the mode changes.
    ''' </summary>
    Public ReadOnly Property IsBillRateVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly AndAlso Not IsFixedBillMode
        End Get
    End Property

    ''' <summary>
    ''' Its value follows IsOldPurchaseOnly.
    ''' </summary>
    Public ReadOnly Property IsTdsVisible As Boolean
        Get
            Return Not IsOldPurchaseOnly
        End Get
    End Property

    ''' <summary>
    ''' Balance values are plain stored properties. Nothing here derives them from ledger data.
    ''' </summary>
    Public Property MetalBalance As Double
        Get
            Return _metalBalance
        End Get
        Set(value As Double)
            Me.SetProperty(_metalBalance, value, "MetalBalance")
        End Set
    End Property

    Public Property FineBalance As Double
        Get
            Return _fineBalance
        End Get
        Set(value As Double)
            Me.SetProperty(_fineBalance, value, "FineBalance")
        End Set
    End Property

    Public Property MetalBalanceText As String
        Get
            Return _metalBalanceText
        End Get
        Set(value As String)
            Me.SetProperty(_metalBalanceText, value, "MetalBalanceText")
        End Set
    End Property

    Public Property FineBalanceText As String
        Get
            Return _fineBalanceText
        End Get
        Set(value As String)
            Me.SetProperty(_fineBalanceText, value, "FineBalanceText")
        End Set
    End Property

    ''' <summary>
    ''' _allSuppliers is the full master list parsed at load or reload. SuppliersList is what the
    ''' supplier picker shows, and FilterSuppliersListByCategory narrows it. Right after
    ''' construction both fields point to the same List instance.
    ''' </summary>
    Private _allSuppliers As List(Of SupplierItem)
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
    ''' The constructor fills these dropdown sources, and UpdateBillModesAndReceiptTypes clears and
    ''' refills them to suit the category. They are replaced only in the constructor, so bindings
    ''' keep the same collection.
    ''' </summary>
    Public Property ReceiptTypesList As ObservableCollection(Of String)
    Public Property BillModesList As ObservableCollection(Of String)
    Public Property PuritiesList As ObservableCollection(Of String)
    Public Property BillPuritiesList As ObservableCollection(Of String)
    ' Grid Dropdown Lists
    Public Property ItemsList As ObservableCollection(Of String)
    ''' <summary>
    ''' LoadListsFromDatabase fills MakesList and ServicesList once. ItemsList holds the category
    ''' names allowed for the current mode.
    ''' </summary>
    Public Property MakesList As ObservableCollection(Of String)
    Public Property ServicesList As ObservableCollection(Of String)
    ''' <summary>
    ''' A copy of the category master that holds only the rows allowed for the current mode. GST
    ''' rates, visibility flags, bill modes, receipt types and MetalId for the chosen BillCategory
    ''' are all looked up here by CategoryName.
    ''' </summary>
    Public Property CategoriesTable As DataTable

    ' Visibility Toggles
    Private _isDiamondVisible As Boolean = True
    ''' <summary>
    ''' For diamond categories the weight column headers become carat-style ("Sct", "Dct");
    ''' otherwise they read "Stwt" and "Dwt". The defaults below match the True state.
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

    ''' <summary>
    ''' This header and the Dwt header are set from the IsDiamondVisible setter. They start at the
    ''' diamond labels because _isDiamondVisible starts True.
    ''' </summary>
    Private _stwtHeader As String = "Sct"
    Public Property StwtHeader As String
        Get
            Return _stwtHeader
        End Get
        Set(value As String)
            Me.SetProperty(_stwtHeader, value, "StwtHeader")
        End Set
    End Property

    Private _dwtHeader As String = "Dct"
    Public Property DwtHeader As String
        Get
            Return _dwtHeader
        End Get
        Set(value As String)
            Me.SetProperty(_dwtHeader, value, "DwtHeader")
        End Set
    End Property

    ''' <summary>
    ''' UpdateCategorySettings zeroes Adwt on every row when this turns False. Switching to a
    ''' category without added weight therefore drops any alloy weight already entered.
    ''' </summary>
    Private _isAlloyVisible As Boolean = True
    Public Property IsAlloyVisible As Boolean
        Get
            Return _isAlloyVisible
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isAlloyVisible, value, "IsAlloyVisible")
        End Set
    End Property

    ''' <summary>
    ''' Services never apply to old purchases, so both the getter and the setter force False in that
    ''' mode, whatever the stored field holds.
    ''' </summary>
    Private _isServicesVisible As Boolean = True
    Public Property IsServicesVisible As Boolean
        Get
            If IsOldPurchaseOnly Then Return False
            Return _isServicesVisible
        End Get
        Set(value As Boolean)
            If IsOldPurchaseOnly Then value = False
            If Me.SetProperty(_isServicesVisible, value, "IsServicesVisible") Then
                ' Hiding services drops every service row and leaves one blank row. UpdateTotals
                ' then removes their value and GST from TaxableValue and the GST amounts. The
                ' Nothing guard covers calls made before the constructor creates ServiceRows.
                If Not value AndAlso ServiceRows IsNot Nothing Then
                    ServiceRows.Clear()
                    Dim nr As New ServiceRowViewModel(Me)
                    ServiceRows.Add(nr)
                    UpdateTotals()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The category flags below are substring tests on the trimmed, uppercased BillCategory. An
    ''' empty category makes each of them False. For example, "Loose Diamonds" contains "LOOSE
    ''' DIAMOND" and counts.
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

    Public ReadOnly Property IsCopperOrAlloyCategory As Boolean
        Get
            If String.IsNullOrEmpty(BillCategory) Then Return False
            Dim cat = BillCategory.Trim().ToUpper()
            ' "ALLOW" is matched as well as "ALLOY", so a category name spelled either way gets
            ' the copper/alloy treatment.
            Return cat.Contains("COPPER") OrElse cat.Contains("ALLOY") OrElse cat.Contains("ALLOW")
        End Get
    End Property

    ''' <summary>
    ''' SaveEntry uses this to choose which weight column marks a row as active and which column
    ''' must be greater than zero: Dwt for loose diamonds, Stwt for loose stones, Grwt otherwise.
    ''' </summary>
    Public ReadOnly Property IsSpecialGridCategory As Boolean
        Get
            Return IsLooseDiamondCategory OrElse IsLooseStonesCategory OrElse IsCopperOrAlloyCategory
        End Get
    End Property

    ''' <summary>
    ''' True when the category name itself contains "OLD". Otherwise the category's CategoryType
    ''' column in CategoriesTable must read "OLD". An old category relaxes several SaveEntry checks
    ''' (purity, rate, unit, stone and diamond charges) and hides services.
    ''' </summary>
    Public ReadOnly Property IsOldCategory As Boolean
        Get
            If String.IsNullOrEmpty(BillCategory) Then Return False
            Dim cat = BillCategory.Trim().ToUpper()
            If cat.Contains("OLD") OrElse cat.Contains("PURCHASEOLD") Then Return True
            If CategoriesTable IsNot Nothing Then
                Try
                    ' Single quotes are doubled because the name is placed inside a
                    ' DataTable.Select filter literal. "KID'S" becomes 'KID''S'. The lookup uses
                    ' the uppercased name.
                    Dim rows = CategoriesTable.Select($"CategoryName = '{cat.Replace("'", "''")}'")
                    If rows.Length > 0 Then
                        If CategoriesTable.Columns.Contains("CategoryType") Then
                            If rows(0)("CategoryType").ToString().ToUpper() = "OLD" Then Return True
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
            ' No name match, no table row, no CategoryType column, or any error while filtering
            ' all end here, so the category is treated as not old.
            Return False
        End Get
    End Property

    ' Rows

    Public Property PurchaseRows As ObservableCollection(Of PurchaseRowViewModel)
    ' The clarity column's list. No master holds clarities, so it starts empty (the box takes typing).
    Public Property Clarities As New ObservableCollection(Of String)
    Public Property ServiceRows As ObservableCollection(Of ServiceRowViewModel)

    ''' <summary>
    ''' PuritiesTable is the purity master, with at least MetalId, Fineness and Karat columns.
    ''' ServicesTable holds the service master loaded by LoadListsFromDatabase.
    ''' </summary>
    Public Property PuritiesTable As DataTable
    Public Property ServicesTable As DataTable

    ''' <summary>
    ''' Converts a bill purity given as fineness into the karat text that rows use. If the master
    ''' has no matching row, or the input is empty or not a number, the input comes back unchanged.
    ''' </summary>
    Public Function GetKaratFromFineness(ByVal finenessVal As String) As String
        If PuritiesTable Is Nothing OrElse String.IsNullOrEmpty(finenessVal) Then Return finenessVal
        Dim val As Decimal
        ' Parsed with the invariant culture, so "91.6" reads the same on any machine locale. The
        ' number is formatted back the same way for the Select filter.
        If Decimal.TryParse(finenessVal, NumberStyles.Any, CultureInfo.InvariantCulture, val) Then
            Dim rows As DataRow() = PuritiesTable.Select("Fineness = " & val.ToString(CultureInfo.InvariantCulture))
            If rows.Length > 0 Then
                ' The karat is formatted with at most two decimals and no trailing zeros. A Karat
                ' of 22.50 becomes "22.5" and 22.00 becomes "22". When several rows share the
                ' fineness, the first one wins.
                Return Convert.ToDecimal(rows(0)("Karat")).ToString("0.##", CultureInfo.InvariantCulture)
            End If
        End If
        Return finenessVal
    End Function

    ' Grid selection
    Private _selectedRow As PurchaseRowViewModel
    ''' <summary>
    ''' The current grid row. AddPurchaseRow sets it to each new row, and RemovePurchaseRow falls
    ''' back to it when the command has no parameter.
    ''' </summary>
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

    ' Footer Totals
    Private _totalQty As Integer = 0
    ''' <summary>
    ''' The footer totals below are written only by UpdateTotals. They are plain sums of the grid
    ''' columns and are not meant to be edited.
    ''' </summary>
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

    ' Services Totals Group
    Private _servicesTotalValue As Decimal = 0
    ''' <summary>
    ''' The service totals are sums over every ServiceRows entry, blank rows included (those add
    ''' zero). UpdateTotals adds them into the bill's GST and taxable value.
    ''' </summary>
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

    ' Summary Footer Totals
    Private _taxableValue As Decimal = 0
    ''' <summary>
    ''' A user edit here recalculates everything downstream. UpdateTotals writes _taxableValue
    ''' directly, because it calls RecalculateDependentTotals itself once at the end and a setter
    ''' call would run that chain twice.
    ''' </summary>
    Public Property TaxableValue As Decimal
        Get
            Return _taxableValue
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_taxableValue, value, "TaxableValue") Then
                RecalculateDependentTotals()
            End If
        End Set
    End Property

    Private _cgstAmount As Decimal = 0
    ''' <summary>
    ''' The CGST, SGST and IGST setters behave the same way. A manual edit re-runs the TotalValue,
    ''' TDS and NetAmount chain, while UpdateTotals bypasses them through the fields.
    ''' </summary>
    Public Property CGSTAmount As Decimal
        Get
            Return _cgstAmount
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_cgstAmount, value, "CGSTAmount") Then
                RecalculateDependentTotals()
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
                RecalculateDependentTotals()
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
                RecalculateDependentTotals()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The percentage setters raise only their matching label, for example "CGST @ 1.50%". They do
    ''' not change any amounts.
    ''' </summary>
    Private _cgstPer As Decimal = 0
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

    Private _sgstPer As Decimal = 0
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

    Private _igstPer As Decimal = 0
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

    ''' <summary>
    ''' Always two decimals: 1.5 shows as "CGST @ 1.50%" and 0 as "CGST @ 0.00%".
    ''' </summary>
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
    ''' The rate comes from the selected supplier and is shown with three decimals. A rate of 0.1
    ''' reads "TDS @ 0.100%", and with no supplier it reads "TDS @ 0.000%".
    ''' </summary>
    Public ReadOnly Property TDSLabel As String
        Get
            ' tds_per with 3 decimal points
            Dim tdsPer As Decimal = 0
            If SelectedSupplier IsNot Nothing Then
                tdsPer = SelectedSupplier.TdsPercent
            End If
            Return $"TDS @ {tdsPer:0.000}%"
        End Get
    End Property

    Public ReadOnly Property TDSToolTip As String
        Get
            If SelectedSupplier IsNot Nothing Then
                ' Each read of the tooltip calls GetCumulativePurchases again, which is a database
                ' call. The total is not cached between reads.
                Dim cumulative As Decimal = Me.GetCumulativePurchases(SelectedSupplier.AcCode, BillDate, BillInvoiceNo)
                Dim threshold As Decimal = SelectedSupplier.TdsThreshold
                Dim perc As Decimal = SelectedSupplier.TdsPercent
                
                Dim amountToSubjectToTDS As Decimal = 0
                ' This is the same threshold rule as RecalculateDependentTotals. Threshold
                ' 5,000,000 and prior purchases of 4,950,000 with a taxable value of 80,000 put
                ' 30,000 under TDS. Prior purchases of 6,000,000 put the whole 80,000 under it.
                If cumulative >= threshold Then
                    amountToSubjectToTDS = Me.TaxableValue
                ElseIf (cumulative + Me.TaxableValue) > threshold Then
                    amountToSubjectToTDS = (cumulative + Me.TaxableValue) - threshold
                End If
                
                ' The lines are joined with CRLF so the tooltip shows one fact per line. N2 gives
                ' two decimals with group separators in the current culture.
                Dim tooltip As String = $"TDS Calculation Details:{vbCrLf}" & _
                                        $"- Supplier TDS Threshold: {threshold:N2}{vbCrLf}" & _
                                        $"- Prior Cumulative Purchases (FY): {cumulative:N2}{vbCrLf}" & _
                                        $"- Current Taxable Value: {Me.TaxableValue:N2}{vbCrLf}" & _
                                        $"- TDS Rate: {perc:0.000}%"
                                        
                ' The first figure is the unrounded product. "Rounded" shows the stored TDSAmount,
                ' which normally holds that figure rounded up to a whole number. For example,
                ' 12,345 at 0.1% shows 12.35 here and 13 as the rounded value.
                If amountToSubjectToTDS > 0 Then
                    Dim tdsVal As Decimal = amountToSubjectToTDS * (perc / 100)
                    tooltip &= $"{vbCrLf}- Amount Subject to TDS: {amountToSubjectToTDS:N2}{vbCrLf}" & _
                               $"- Calculated TDS: {tdsVal:N2} -> Rounded: {Me.TDSAmount:N0}"
                Else
                    tooltip &= $"{vbCrLf}- Threshold not exceeded (No TDS)"
                End If
                
                Return tooltip
            End If
            Return "No supplier selected"
        End Get
    End Property

    Private _totalValue As Decimal = 0
    ''' <summary>
    ''' Unlike the computed totals, TotalValue, TotalAmount, RoundOff and NetAmount can be typed
    ''' over. Each setter recomputes only the values after it in the chain.
    ''' </summary>
    Public Property TotalValue As Decimal
        Get
            Return _totalValue
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_totalValue, value, "TotalValue") Then
                ' A typed TotalValue locks the totals. While _isUserManualTotals is True,
                ' RecalculateDependentTotals keeps TotalAmount and NetAmount as they are. The next
                ' UpdateTotals outside a recall clears the lock.
                _isUserManualTotals = True
                ' Cascade calculations in sequence
                _totalAmount = _totalValue - TDSAmount
                ' Downstream values are written to their fields and then raised, so their own
                ' setters do not run. A recalculated TotalAmount therefore does not set the lock
                ' again.
                OnPropertyChanged("TotalAmount")
                ' A manual round-off is kept and added to the new amount. Otherwise NetAmount is
                ' rounded to a whole number and RoundOff takes up the difference.
                If _isManualRoundOff Then
                    _netAmount = _totalAmount + RoundOff
                Else
                    ' Math.Round with a Decimal and zero digits rounds halves to even. 1234.50
                    ' becomes 1234 (RoundOff -0.50), while 1235.50 becomes 1236 (RoundOff +0.50).
                    _netAmount = Math.Round(_totalAmount, 0)
                    _roundOff = _netAmount - _totalAmount
                    OnPropertyChanged("RoundOff")
                End If
                OnPropertyChanged("NetAmount")
            End If
        End Set
    End Property

    Private _tdsAmount As Decimal = 0
    ''' <summary>
    ''' Editing TDS feeds the same cascade into TotalAmount and NetAmount but does not set the
    ''' totals lock. RecalculateDependentTotals writes _tdsAmount again each time it runs, so a
    ''' typed TDS lasts only until the next recalculation. ResetForm sets this to 0.
    ''' </summary>
    Public Property TDSAmount As Decimal
        Get
            Return _tdsAmount
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_tdsAmount, value, "TDSAmount") Then
                ' Cascade calculations in sequence
                _totalAmount = TotalValue - _tdsAmount
                OnPropertyChanged("TotalAmount")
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

    Private _totalAmount As Decimal = 0
    ''' <summary>
    ''' A typed TotalAmount locks the totals. Only NetAmount and RoundOff are derived from it here.
    ''' TotalValue and TDS are left as they are.
    ''' </summary>
    Public Property TotalAmount As Decimal
        Get
            Return _totalAmount
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_totalAmount, value, "TotalAmount") Then
                _isUserManualTotals = True
                ' Cascade calculations in sequence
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
    ''' Setting RoundOff turns on manual round-off, so later recalculations keep this amount instead
    ''' of re-rounding. For example, TotalAmount 1000.40 with RoundOff -0.40 gives NetAmount
    ''' 1000.00. Only ResetForm, or a recall that loads a zero saved round-off, clears the flag.
    ''' </summary>
    Public Property RoundOff As Decimal
        Get
            Return _roundOff
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_roundOff, value, "RoundOff") Then
                _isManualRoundOff = True
                ' Cascade calculations in sequence (only NetAmount cascades from RoundOff)
                _netAmount = TotalAmount + _roundOff
                OnPropertyChanged("NetAmount")
            End If
        End Set
    End Property

    Private _netAmount As Decimal = 0
    ''' <summary>
    ''' Typing a net amount makes RoundOff take up the difference and also turns on manual
    ''' round-off. With TotalAmount 1000.40, a NetAmount of 1001 gives RoundOff 0.60.
    ''' </summary>
    Public Property NetAmount As Decimal
        Get
            Return _netAmount
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_netAmount, value, "NetAmount") Then
                _isManualRoundOff = True
                ' Cascade calculations in sequence (update RoundOff to absorb difference)
                _roundOff = _netAmount - TotalAmount
                OnPropertyChanged("RoundOff")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Counts every grid row, including a blank trailing row. TotalQty, by contrast, counts only
    ''' rows that hold some weight or amount.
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

#End Region

#Region "Calculation Logic"

    ''' <summary>
    ''' Rebuilds every footer figure from the current rows. It sums the purchase and service grids,
    ''' looks up the bill category's GST rates, and fills TaxableValue and the GST amounts for the
    ''' mode and supplier location. It then runs RecalculateDependentTotals once for TotalValue, TDS
    ''' and NetAmount. Row edits, row adds and removals, and the bill-level setters all call it.
    ''' </summary>
    Public Sub UpdateTotals()
        ' Any recalculation outside a recall drops a totals lock left by typing into TotalValue or
        ' TotalAmount. A recall keeps the lock so that saved totals can be applied after this
        ' call.
        If Not _isRecalling Then
            _isUserManualTotals = False
        End If
        ' Main row totals
        Dim qty As Integer = 0
        Dim gross As Decimal = 0, stone As Decimal = 0, dia As Decimal = 0, allu As Decimal = 0, netQty As Integer = 0
        Dim netWeight As Decimal = 0, pure As Decimal = 0, stCharge As Decimal = 0, dchg As Decimal = 0, alcg As Decimal = 0, mchg As Decimal = 0, mc As Decimal = 0, amount As Decimal = 0
        Dim dipwt As Decimal = 0

        ' Every row is summed, blank ones included. Blank rows add zero to the weights and
        ' charges, so only the quantity needs the filter below.
        For Each row In PurchaseRows
            ' Unit is counted only for rows that hold a positive gross, net, diamond or stone
            ' weight, or a positive amount. A blank row with a default Unit of 1 adds nothing to
            ' TotalQty.
            If row.Grwt > 0 OrElse row.Ntwt > 0 OrElse row.Dwt > 0 OrElse row.Stwt > 0 OrElse row.TotalAmount > 0 Then
                qty += row.Unit
            End If
            gross += row.Grwt
            stone += row.Stwt
            dia += row.Dwt
            allu += row.Adwt
            netQty += row.Dno
            dipwt += row.Dipwt
            netWeight += row.Ntwt
            pure += row.Pure
            stCharge += row.Schg
            dchg += row.Dchg
            alcg += row.Achg
            mchg += row.Mchg
            mc += row.MtlCost
            amount += row.TotalAmount
        Next

        ' These assignments go through the setters, so each footer binding refreshes. None of
        ' these setters starts further recalculation.
        TotalQty = qty
        TotalGrwt = gross
        TotalStwt = stone
        TotalDwt = dia
        TotalAdwt = allu
        TotalDno = netQty
        TotalDipwt = dipwt
        TotalNetWt = netWeight
        TotalPure = pure
        TotalSchg = stCharge
        TotalDchg = dchg
        TotalAchg = alcg
        TotalMchg = mchg
        TotalMtlCost = mc
        TotalRowAmount = amount

        ' Services footer totals
        Dim sValue As Decimal = 0, sCgst As Decimal = 0, sSgst As Decimal = 0, sTotal As Decimal = 0, sRdof As Decimal = 0, sNet As Decimal = 0
        ' The service grid is summed separately. Its CGST and SGST sums join the category-based
        ' GST below, and its value is added into TaxableValue.
        For Each srow In ServiceRows
            sValue += srow.Value
            sCgst += srow.CGST
            sSgst += srow.SGST
            sTotal += srow.Total
            sRdof += srow.Rdof
            sNet += srow.NetAmount
        Next

        ServicesTotalValue = sValue
        ServicesTotalCGST = sCgst
        ServicesTotalSGST = sSgst
        ServicesTotalTotal = sTotal
        ServicesTotalRdof = sRdof
        ServicesTotalNetAmount = sNet


        ' Calculate Master Category GST To Apply
        Dim catCGST As Decimal = 0
        Dim catSGST As Decimal = 0
        Dim catIGST As Decimal = 0

        ' The bill category's GST rates come from CategoriesTable by exact CategoryName, with
        ' quotes escaped. A missing table, an empty category or no matching row leaves all three
        ' rates at 0, so the rows get no GST.
        If CategoriesTable IsNot Nothing AndAlso Not String.IsNullOrEmpty(BillCategory) Then
            Dim catRows As DataRow() = CategoriesTable.Select($"CategoryName = '{BillCategory.Replace("'", "''")}'")
            If catRows.Length > 0 Then
                Dim catRow As DataRow = catRows(0)
                ' A DBNull rate counts as 0. The CGST, SGST and IGST columns must exist in
                ' CategoriesTable, because they are read without a column check.
                catCGST = If(IsDBNull(catRow("CGST")), 0D, Convert.ToDecimal(catRow("CGST")))
                catSGST = If(IsDBNull(catRow("SGST")), 0D, Convert.ToDecimal(catRow("SGST")))
                catIGST = If(IsDBNull(catRow("IGST")), 0D, Convert.ToDecimal(catRow("IGST")))
            End If
        End If

        Dim calcCGST As Decimal = 0
        Dim calcSGST As Decimal = 0
        Dim calcIGST As Decimal = 0

        ' Old purchases carry no GST. The amounts are cleared through their fields (no
        ' recalculation), and the percentages through their setters so the labels show 0.00%.
        If IsOldPurchaseOnly Then
            ' Old Purchase: no GST
            _cgstAmount = 0D
            _sgstAmount = 0D
            _igstAmount = 0D
            ' The percentage setters raise only label changes, so using them here cannot start a
            ' recursive recalculation.
            CGSTPer = 0D
            SGSTPer = 0D
            IGSTPer = 0D
        ElseIf IsLocalSupplier Then
            ' Local Supplier: Calculate CGST and SGST
            calcCGST = Math.Round((TotalRowAmount * CDec(catCGST / 100D)), 2)
            calcSGST = Math.Round((TotalRowAmount * CDec(catSGST / 100D)), 2)
            ' The service grid's own CGST and SGST are added on top of the category-based amounts,
            ' so the bill's GST covers both goods and services.
            _cgstAmount = calcCGST + ServicesTotalCGST
            _sgstAmount = calcSGST + ServicesTotalSGST
            _igstAmount = 0D
            CGSTPer = catCGST
            SGSTPer = catSGST
            IGSTPer = 0D
        Else
            ' Interstate Supplier: Calculate IGST
            calcIGST = Math.Round((TotalRowAmount * CDec(catIGST / 100D)), 2)
            _cgstAmount = 0D
            _sgstAmount = 0D
            ' SaveEntry likewise sends a service row's CGST plus SGST as its IGST when the
            ' supplier is interstate.
            _igstAmount = calcIGST + ServicesTotalCGST + ServicesTotalSGST
            CGSTPer = 0D
            SGSTPer = 0D
            IGSTPer = catIGST
        End If

        ' Taxable Value = sum of total amount of all categories + services total value
        _taxableValue = TotalRowAmount + ServicesTotalValue
        ' The notifications are raised only after all three amounts and the taxable value are
        ' final, so bindings never show a half-updated set.
        OnPropertyChanged("TaxableValue")
        OnPropertyChanged("CGSTAmount")
        OnPropertyChanged("SGSTAmount")
        OnPropertyChanged("IGSTAmount")

        ' Must come after the GST fields are set, because TotalValue adds them up and the TDS rule
        ' reads TaxableValue.
        RecalculateDependentTotals()

        ' Footer numbers
        TotalItems = PurchaseRows.Count
        ' ─── SUMMARY STATISTICS & GSTS ────────────────────────────────────────
        OnPropertyChanged("PurchaseTotalsCollection")
        ' The two totals collections each hold only this instance. Raising their names makes the
        ' footer grids bound to them re-read every total.
        OnPropertyChanged("ServicesTotalsCollection")
    End Sub

    ''' <summary>
    ''' Returns the supplier's purchase total for the April-to-March year that contains billDate, as
    ''' reported by the GET_CUMULATIVE_PURCHASES call. Any error, a Nothing result or DBNull gives
    ''' 0. With 0 prior purchases, TDS starts only once the current bill alone crosses the
    ''' threshold.
    ''' </summary>
    Private Function GetCumulativePurchases(supplierId As String, billDate As DateTime, currentInvoiceNo As String) As Decimal
        Dim total As Decimal = 0
        Try
            Dim fromDate As DateTime, toDate As DateTime
            ' April starts the year. A bill dated in February of year Y falls in April 1 of Y-1 to
            ' March 31 of Y, while one dated in May of Y falls in April 1 of Y to March 31 of Y+1.
            If billDate.Month >= 4 Then
                fromDate = New DateTime(billDate.Year, 4, 1)
                toDate = New DateTime(billDate.Year + 1, 3, 31)
            Else
                fromDate = New DateTime(billDate.Year - 1, 4, 1)
                toDate = New DateTime(billDate.Year, 3, 31)
            End If

            ' Dates are sent as yyyy-MM-dd text. The current invoice number goes as "" when empty,
            ' so the parameter is never Nothing.
            Dim p = New With {.SupplierId = supplierId, .StartDate = fromDate.ToString("yyyy-MM-dd"), .EndDate = toDate.ToString("yyyy-MM-dd"), .CurrentInvoiceNo = If(String.IsNullOrEmpty(currentInvoiceNo), "", currentInvoiceNo)}
            Dim resultObj = DBHelper.ExecuteOldPurGeneralScalar("GET_CUMULATIVE_PURCHASES", p)

            ' A query with no rows can return Nothing, and a SUM over no rows returns DBNull. Both
            ' leave the total at 0.
            If resultObj IsNot Nothing AndAlso Not IsDBNull(resultObj) Then
                total = Convert.ToDecimal(resultObj)
            End If
        Catch ex As Exception
        End Try

        Return total
    End Function

    ''' <summary>
    ''' Derives everything after the GST amounts: TotalValue, then TDS for normal purchases, then
    ''' TotalAmount and NetAmount. A totals lock keeps TotalAmount and NetAmount, and manual
    ''' round-off keeps RoundOff. UpdateTotals, BillDate changes, supplier changes and edits to
    ''' TaxableValue or GST call it.
    ''' </summary>
    Private Sub RecalculateDependentTotals()
        ' 3. TOTAL VALUE = NO ROUND OFF = TAXABLE VALUE + CGSTAMOUNT + SGSTAMOUNT + IGSTAMOUNT
        _totalValue = TaxableValue + CGSTAmount + SGSTAmount + IGSTAmount
        ' TotalValue is written to its field rather than the setter. The setter would mark the
        ' totals as user-locked and cascade on its own.
        OnPropertyChanged("TotalValue")

        ' 4. TCS / TDS CALCULATE (Purchase only, not Old Purchase)
        Dim calcTdsAmount As Decimal = 0D
        ' Only normal purchases with a selected supplier get TDS. Old purchases, or a form with no
        ' supplier, end with TDSAmount 0.
        If Not IsOldPurchaseOnly AndAlso SelectedSupplier IsNot Nothing Then
            ' Get cumulative purchases for the financial year
            Dim cumulativePurchases As Decimal = GetCumulativePurchases(SelectedSupplier.AcCode, BillDate, BillInvoiceNo)
            
            ' Use TDS threshold and percent from selected supplier
            Dim tdsThreshold As Decimal = SelectedSupplier.TdsThreshold
            ' These come from the supplier record. When the master has no values they default to a
            ' threshold of 5,000,000 and 0.1 percent, and a supplier built during a recall has 0
            ' for both.
            Dim tdsPer As Decimal = SelectedSupplier.TdsPercent
            
            ' Rule: if previous cumulative >= threshold, deduct on entire value
            ' else deduct on only the amount that crosses threshold
            Dim amountToSubjectToTDS As Decimal = 0
            ' Example with a 5,000,000 threshold and a 200,000 bill. Prior purchases of 5,200,000
            ' put the full 200,000 under TDS. Prior purchases of 4,900,000 put only the 100,000
            ' over the threshold under it. Prior purchases of 4,000,000 stay under the threshold,
            ' so there is no TDS.
            If cumulativePurchases >= tdsThreshold Then
                amountToSubjectToTDS = TaxableValue
            ElseIf (cumulativePurchases + TaxableValue) > tdsThreshold Then
                amountToSubjectToTDS = (cumulativePurchases + TaxableValue) - tdsThreshold
            End If
            
            ' calculate TDS and round up
            If amountToSubjectToTDS > 0 AndAlso tdsPer > 0 Then
                ' Ceiling rounds any fraction up to the next whole unit. 30,000 at 0.1% is exactly
                ' 30, while 12,345 at 0.1% is 12.345 and becomes 13.
                calcTdsAmount = CInt(Math.Ceiling(amountToSubjectToTDS * (tdsPer / 100)))
            End If
        End If
        ' TDS is recomputed and overwritten on every run, even when the totals are locked. A
        ' hand-typed TDSAmount does not survive a recalculation.
        _tdsAmount = calcTdsAmount
        OnPropertyChanged("TDSAmount")

        ' 5. TOTAL AMOUNT = TOTAL VALUE - TCS/TDS AMOUNT
        If Not _isUserManualTotals Then
            ' Without a lock, TotalAmount is TotalValue minus TDS. For example, TotalValue 103,000
            ' with TDS 100 gives 102,900.
            _totalAmount = TotalValue - _tdsAmount
            OnPropertyChanged("TotalAmount")

            ' 6. ROUND OFF, NET AMOUNT
            If _isManualRoundOff Then
                ' With manual round-off, the user's RoundOff is kept and NetAmount moves with
                ' TotalAmount.
                _netAmount = TotalAmount + RoundOff
                OnPropertyChanged("NetAmount")
            Else
                ' Automatic round-off rounds to a whole number, with halves going to the even
                ' value (Decimal Math.Round). TotalAmount 102,899.60 gives NetAmount 102,900 and
                ' RoundOff 0.40.
                _netAmount = Math.Round(TotalAmount, 0)
                _roundOff = _netAmount - TotalAmount
                OnPropertyChanged("RoundOff")
                OnPropertyChanged("NetAmount")
            End If
        Else
            ' If locked by user edits, keep the totals and refresh their bindings
            If Not _isManualRoundOff Then
                ' With a lock, TotalAmount and NetAmount stay fixed. Unless round-off is manual,
                ' RoundOff is re-derived from them so that the three still add up.
                _roundOff = _netAmount - TotalAmount
                OnPropertyChanged("RoundOff")
            End If
            ' The locked values are raised again so bindings show them after the TDS and
            ' TotalValue changes above.
            OnPropertyChanged("TotalAmount")
            OnPropertyChanged("NetAmount")
        End If

        ' Toolbox Tooltips Update
        OnPropertyChanged("TDSToolTip")
    End Sub

#End Region

#Region "Commands"

    ''' <summary>
    ''' The constructor creates every command and ties it to a private or public handler. Each one
    ''' is a plain RelayCommand, and no can-execute logic is shown here.
    ''' </summary>
    Public Property NewCommand As RelayCommand
    Public Property SaveCommand As RelayCommand
    Public Property CloseCommand As RelayCommand
    Public Property ViewOldPurchaseReportCommand As RelayCommand
    Public Property AddRowCommand As RelayCommand
    Public Property RemoveRowCommand As RelayCommand
    Public Property AddServiceRowCommand As RelayCommand
    Public Property RemoveServiceRowCommand As RelayCommand
    Public Property ClearGridEntriesCommand As RelayCommand
    Public Property OpenQuickLedgerCommand As RelayCommand

#End Region

    ''' <summary>
    ''' The parameterless constructor opens the screen in old-purchase mode.
    ''' </summary>
    Public Sub New()
        Me.New(True)
    End Sub

    ''' <summary>
    ''' The setup order matters. The mode is set first, because LoadListsFromDatabase filters
    ''' categories by it. Lists and rows must exist before ResetForm, which reads ItemsList and
    ''' PuritiesList and adds the first blank rows.
    ''' </summary>
    Public Sub New(isOldPurchaseOnly As Boolean)
        ' The field is set directly, so none of the IsOldPurchaseOnly notifications fire before
        ' the bindings exist.
        _isOldPurchaseOnly = isOldPurchaseOnly

        ' Each collection holds just this view model, so a footer DataGrid can bind one row whose
        ' cells show this instance's totals.
        _purchaseTotalsCollection = New List(Of OldPurchaseEntryViewModel) From {Me}
        _servicesTotalsCollection = New List(Of OldPurchaseEntryViewModel) From {Me}

        ' 1. Fetch Suppliers
        Dim suppliers As New List(Of SupplierItem)()
        ' Any failure while reading suppliers is ignored and leaves an empty list. The form still
        ' opens, but the supplier picker has nothing to show.
        Try
            ' The cached supplier table is used when present, and the database is queried only
            ' when the cache is Nothing.
            Dim suppliersTable As DataTable = If(DataCache.SuppliersTable, DBHelper.ExecuteOldPurGeneral("GET_SUPPLIERS", Nothing))
            If suppliersTable IsNot Nothing Then
                For Each sRow As DataRow In suppliersTable.Rows
                    Dim disp As String = If(suppliersTable.Columns.Contains("AcName") AndAlso Not IsDBNull(sRow("AcName")), Convert.ToString(sRow("AcName")), "")
                    ' Rows with a blank name, or whose uppercased name contains "CASH", are
                    ' skipped. "Cash Sales" and "PETTY CASH A/C" never appear as suppliers.
                    If String.IsNullOrWhiteSpace(disp) OrElse disp.ToUpper().Contains("CASH") Then
                        Continue For
                    End If
                    ' When the LedgerType column exists and holds a value, only "SUPPLIER"
                    ' (trimmed, any case) is kept. A missing column or a DBNull value keeps the
                    ' row.
                    If suppliersTable.Columns.Contains("LedgerType") AndAlso Not IsDBNull(sRow("LedgerType")) AndAlso Not sRow("LedgerType").ToString().Trim().ToUpper() = "SUPPLIER" Then
                        Continue For
                    End If
                    Dim sID As String = If(suppliersTable.Columns.Contains("AcCode") AndAlso Not IsDBNull(sRow("AcCode")), Convert.ToString(sRow("AcCode")), "")
                    ' A missing or DBNull BranchId stays Nothing. Later code then falls back to
                    ' branch 1 for GST state and duplicate checks.
                    Dim sBr As Integer? = If(suppliersTable.Columns.Contains("BranchId") AndAlso Not IsDBNull(sRow("BranchId")), Convert.ToInt32(sRow("BranchId")), CType(Nothing, Integer?))
                    Dim sEmail As String = If(suppliersTable.Columns.Contains("Email") AndAlso Not IsDBNull(sRow("Email")), Convert.ToString(sRow("Email")), "")
                    Dim sMobile As String = ""
                    ' The first of Mobile, Phone, Mobile1 and Phone1 that exists and is not DBNull
                    ' wins, even if it holds an empty string. Later columns are not tried after
                    ' that.
                    If suppliersTable.Columns.Contains("Mobile") AndAlso Not IsDBNull(sRow("Mobile")) Then
                        sMobile = Convert.ToString(sRow("Mobile"))
                    ElseIf suppliersTable.Columns.Contains("Phone") AndAlso Not IsDBNull(sRow("Phone")) Then
                        sMobile = Convert.ToString(sRow("Phone"))
                    ElseIf suppliersTable.Columns.Contains("Mobile1") AndAlso Not IsDBNull(sRow("Mobile1")) Then
                        sMobile = Convert.ToString(sRow("Mobile1"))
                    ElseIf suppliersTable.Columns.Contains("Phone1") AndAlso Not IsDBNull(sRow("Phone1")) Then
                        sMobile = Convert.ToString(sRow("Phone1"))
                    End If
                    Dim sGst As String = If(suppliersTable.Columns.Contains("GSTIN") AndAlso Not IsDBNull(sRow("GSTIN")), Convert.ToString(sRow("GSTIN")), "")
                    Dim sA1 As String = If(suppliersTable.Columns.Contains("Address1") AndAlso Not IsDBNull(sRow("Address1")), Convert.ToString(sRow("Address1")), "")
                    Dim sA2 As String = If(suppliersTable.Columns.Contains("Address2") AndAlso Not IsDBNull(sRow("Address2")), Convert.ToString(sRow("Address2")), "")
                    Dim sA3 As String = If(suppliersTable.Columns.Contains("Address3") AndAlso Not IsDBNull(sRow("Address3")), Convert.ToString(sRow("Address3")), "")
                    Dim sPost As String = If(suppliersTable.Columns.Contains("Post") AndAlso Not IsDBNull(sRow("Post")), Convert.ToString(sRow("Post")), "")
                    Dim sPin As String = If(suppliersTable.Columns.Contains("Pin") AndAlso Not IsDBNull(sRow("Pin")), Convert.ToString(sRow("Pin")), "")
                    Dim sDistrict As String = If(suppliersTable.Columns.Contains("District") AndAlso Not IsDBNull(sRow("District")), Convert.ToString(sRow("District")), "")
                    Dim sState As String = If(suppliersTable.Columns.Contains("State") AndAlso Not IsDBNull(sRow("State")), Convert.ToString(sRow("State")), "")
                    Dim sStateCode As String = If(suppliersTable.Columns.Contains("StateCode") AndAlso Not IsDBNull(sRow("StateCode")), Convert.ToString(sRow("StateCode")), "")
                    ' The defaults when the master lacks TDS settings are a 5,000,000 threshold
                    ' and 0.1 percent. These drive the TDS rule in RecalculateDependentTotals.
                    Dim sTdsThreshold As Decimal = If(suppliersTable.Columns.Contains("TdsThreshold") AndAlso Not IsDBNull(sRow("TdsThreshold")), Convert.ToDecimal(sRow("TdsThreshold")), 5000000D)
                    Dim sTdsPercent As Decimal = If(suppliersTable.Columns.Contains("TdsPercent") AndAlso Not IsDBNull(sRow("TdsPercent")), Convert.ToDecimal(sRow("TdsPercent")), 0.1D)
                    suppliers.Add(New SupplierItem(sID, sBr, disp, sEmail, sMobile, sGst, sA1, sA2, sA3, sPost, sPin, sDistrict, sState, sStateCode, sTdsThreshold, sTdsPercent, ""))
                Next
            End If
        Catch ex As Exception
        End Try
        ' Both fields start out as the same List instance. FilterSuppliersListByCategory later
        ' either points SuppliersList back at _allSuppliers or gives it a filtered copy.
        _allSuppliers = suppliers
        Me.SuppliersList = suppliers

        ' 2. Fill the Transaction Type dropdown
        ReceiptTypesList = New ObservableCollection(Of String)(New String() {"Tax Invoice", "Labour Bill", "Labour Invoice", "None"})

        ' 4. Fill the Bill Mode dropdown (Fixed = fixed rate, Unfixed = on billing)
        BillModesList = New ObservableCollection(Of String)(New String() {"Fixed", "Unfixed"})

        ' Service names are loaded in LoadListsFromDatabase()
        ServicesList = New ObservableCollection(Of String)()

        ' PuritiesList populated later (data loading)
        PuritiesList = New ObservableCollection(Of String)()

        ' BillPuritiesList populated dynamically per metal
        BillPuritiesList = New ObservableCollection(Of String)()

        ' Grid dropdowns populated from masters via LoadListsFromDatabase()
        ItemsList = New ObservableCollection(Of String)()
        ' These lists start empty. LoadListsFromDatabase fills them next in the constructor, and
        ' later category changes refill PuritiesList and BillPuritiesList.
        MakesList = New ObservableCollection(Of String)()

        ' Both row collections must exist before any setter that loops over rows, such as
        ' BillCategory, BillRate or IsServicesVisible, runs during ResetForm.
        PurchaseRows = New ObservableCollection(Of PurchaseRowViewModel)()
        ServiceRows = New ObservableCollection(Of ServiceRowViewModel)()

        ' New, Save and Close all pass through ResetForm, SaveEntry or CloseWindow. Once created,
        ' the commands are not replaced.
        NewCommand = New RelayCommand(AddressOf ResetForm)
        SaveCommand = New RelayCommand(AddressOf SaveEntry)
        CloseCommand = New RelayCommand(AddressOf CloseWindow)
        ViewOldPurchaseReportCommand = New RelayCommand(AddressOf ViewOldPurchaseReport)
        AddRowCommand = New RelayCommand(AddressOf AddPurchaseRow)
        RemoveRowCommand = New RelayCommand(AddressOf RemovePurchaseRow)
        AddServiceRowCommand = New RelayCommand(AddressOf AddServiceRow)
        RemoveServiceRowCommand = New RelayCommand(AddressOf RemoveServiceRow)
        ClearGridEntriesCommand = New RelayCommand(AddressOf ClearGridEntries)
        OpenQuickLedgerCommand = New RelayCommand(AddressOf OpenQuickLedger)
        BrowseBankPassbookCommand = New RelayCommand(AddressOf BrowseBankPassbook)

        ' Masters must load first. ResetForm picks ItemsList(0) as the default old-purchase
        ' category and gives the first row the first purity in PuritiesList.
        LoadListsFromDatabase()
        ' ResetForm drives the setters that build category settings, bill modes and receipt types,
        ' the bill number, and the first purchase and service rows.
        ResetForm()
    End Sub

    ''' <summary>
    ''' Re-reads suppliers after the ledger master changes, for example after OpenQuickLedger
    ''' creates one. It filters rows the same way the constructor does and then applies the category
    ''' filter again. Any error is ignored, and the previous lists stay in place.
    ''' </summary>
    Public Sub ReloadSuppliers()
        Try
            ' The cache is refreshed first, but the table below is fetched straight from the
            ' database rather than from the cache.
            DataCache.RefreshSuppliers()
            Dim suppliersTable As DataTable = DBHelper.ExecuteOldPurGeneral("GET_SUPPLIERS", Nothing)
            Dim newSuppliers As New List(Of SupplierItem)()
            If suppliersTable IsNot Nothing Then
                For Each sRow As DataRow In suppliersTable.Rows
                    Dim disp As String = If(suppliersTable.Columns.Contains("AcName") AndAlso Not IsDBNull(sRow("AcName")), Convert.ToString(sRow("AcName")), "")
                    If String.IsNullOrWhiteSpace(disp) OrElse disp.ToUpper().Contains("CASH") Then
                        Continue For
                    End If
                    If suppliersTable.Columns.Contains("LedgerType") AndAlso Not IsDBNull(sRow("LedgerType")) AndAlso Not sRow("LedgerType").ToString().Trim().ToUpper() = "SUPPLIER" Then
                        Continue For
                    End If
                    Dim sID As String = If(suppliersTable.Columns.Contains("AcCode") AndAlso Not IsDBNull(sRow("AcCode")), Convert.ToString(sRow("AcCode")), "")
                    Dim sBr As Integer? = If(suppliersTable.Columns.Contains("BranchId") AndAlso Not IsDBNull(sRow("BranchId")), Convert.ToInt32(sRow("BranchId")), CType(Nothing, Integer?))
                    Dim sEmail As String = If(suppliersTable.Columns.Contains("Email") AndAlso Not IsDBNull(sRow("Email")), Convert.ToString(sRow("Email")), "")
                    Dim sMobile As String = ""
                    If suppliersTable.Columns.Contains("Mobile") AndAlso Not IsDBNull(sRow("Mobile")) Then
                        sMobile = Convert.ToString(sRow("Mobile"))
                    ElseIf suppliersTable.Columns.Contains("Phone") AndAlso Not IsDBNull(sRow("Phone")) Then
                        sMobile = Convert.ToString(sRow("Phone"))
                    ElseIf suppliersTable.Columns.Contains("Mobile1") AndAlso Not IsDBNull(sRow("Mobile1")) Then
                        sMobile = Convert.ToString(sRow("Mobile1"))
                    ElseIf suppliersTable.Columns.Contains("Phone1") AndAlso Not IsDBNull(sRow("Phone1")) Then
                        sMobile = Convert.ToString(sRow("Phone1"))
                    End If
                    Dim sGst As String = If(suppliersTable.Columns.Contains("GSTIN") AndAlso Not IsDBNull(sRow("GSTIN")), Convert.ToString(sRow("GSTIN")), "")
                    Dim sA1 As String = If(suppliersTable.Columns.Contains("Address1") AndAlso Not IsDBNull(sRow("Address1")), Convert.ToString(sRow("Address1")), "")
                    Dim sA2 As String = If(suppliersTable.Columns.Contains("Address2") AndAlso Not IsDBNull(sRow("Address2")), Convert.ToString(sRow("Address2")), "")
                    Dim sA3 As String = If(suppliersTable.Columns.Contains("Address3") AndAlso Not IsDBNull(sRow("Address3")), Convert.ToString(sRow("Address3")), "")
                    Dim sPost As String = If(suppliersTable.Columns.Contains("Post") AndAlso Not IsDBNull(sRow("Post")), Convert.ToString(sRow("Post")), "")
                    Dim sPin As String = If(suppliersTable.Columns.Contains("Pin") AndAlso Not IsDBNull(sRow("Pin")), Convert.ToString(sRow("Pin")), "")
                    Dim sDistrict As String = If(suppliersTable.Columns.Contains("District") AndAlso Not IsDBNull(sRow("District")), Convert.ToString(sRow("District")), "")
                    Dim sState As String = If(suppliersTable.Columns.Contains("State") AndAlso Not IsDBNull(sRow("State")), Convert.ToString(sRow("State")), "")
                    Dim sStateCode As String = If(suppliersTable.Columns.Contains("StateCode") AndAlso Not IsDBNull(sRow("StateCode")), Convert.ToString(sRow("StateCode")), "")
                    Dim sTdsThreshold As Decimal = If(suppliersTable.Columns.Contains("TdsThreshold") AndAlso Not IsDBNull(sRow("TdsThreshold")), Convert.ToDecimal(sRow("TdsThreshold")), 5000000D)
                    Dim sTdsPercent As Decimal = If(suppliersTable.Columns.Contains("TdsPercent") AndAlso Not IsDBNull(sRow("TdsPercent")), Convert.ToDecimal(sRow("TdsPercent")), 0.1D)
                    newSuppliers.Add(New SupplierItem(sID, sBr, disp, sEmail, sMobile, sGst, sA1, sA2, sA3, sPost, sPin, sDistrict, sState, sStateCode, sTdsThreshold, sTdsPercent, ""))
                Next
            End If
            ' The new master list replaces the old one. The displayed list changes only through
            ' FilterSuppliersListByCategory, which reapplies the MELTED GOLD restriction.
            _allSuppliers = newSuppliers
            FilterSuppliersListByCategory()
        Catch ex As Exception
        End Try
    End Sub

#Region "Methods"


    ''' <summary>
    ''' Opens the quick ledger dialog as a modal owned by the main window when there is one. After
    ''' an accepted dialog that created a supplier, it reloads suppliers and selects the new one,
    ''' adding it by hand when the reload did not bring it into the shown list.
    ''' </summary>
    Private Sub OpenQuickLedger()
        Dim modal As New QuickLedgerModal()
        If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.MainWindow IsNot Nothing Then
            modal.Owner = System.Windows.Application.Current.MainWindow
        End If
        ' ShowDialog returns a nullable Boolean. True means the dialog was accepted, and False or
        ' Nothing means it was closed otherwise.
        Dim res = modal.ShowDialog()

        ' The outer test also lets Nothing through, but the inner test requires True. Only an
        ' accepted dialog with a created supplier changes anything.
        If res = True OrElse res Is Nothing Then
            If modal.CreatedSupplier IsNot Nothing AndAlso res = True Then
                ReloadSuppliers()
                Dim newAcCode = modal.CreatedSupplier.AcCode

                ' Auto-select the newly created supplier
                Dim match = SuppliersList.FirstOrDefault(Function(s) String.Equals(s.AcCode, newAcCode, StringComparison.OrdinalIgnoreCase))
                ' Matching is by AcCode, ignoring case. Selecting through the setter fills the
                ' address, GST location and TDS fields.
                If match IsNot Nothing Then
                    Me.SelectedSupplier = match
                Else
                    ' When the reload did not produce the supplier (for example, the MELTED GOLD
                    ' filter excludes it), it is added to the master list if that AcCode is not
                    ' already there.
                    If _allSuppliers IsNot Nothing AndAlso Not _allSuppliers.Any(Function(s) s.AcCode = newAcCode) Then
                        _allSuppliers.Add(modal.CreatedSupplier)
                    End If
                    ' A fresh copy of the shown list with the new supplier appended replaces
                    ' SuppliersList, so the picker gets a new list reference and the item can be
                    ' selected.
                    Me.SuppliersList = New List(Of SupplierItem)(Me.SuppliersList) From {modal.CreatedSupplier}
                    OnPropertyChanged("SuppliersList")
                    Me.SelectedSupplier = modal.CreatedSupplier
                End If
                OnPropertyChanged("SelectedSupplier")
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' A stored text field. The form clears it on reset but never derives it.
    ''' </summary>
    Public Property IRNumber As String
        Get
            Return _irNumber
        End Get
        Set(value As String)
            Me.SetProperty(_irNumber, value, "IRNumber")
        End Set
    End Property

    ''' <summary>
    ''' In old-purchase mode the bill date follows the transaction date. It is written to the field
    ''' so that BillDate's TDS recalculation does not run, since old purchases have no TDS.
    ''' </summary>
    Public Property TransactionDate As DateTime
        Get
            Return _transactionDate
        End Get
        Set(value As DateTime)
            If Me.SetProperty(_transactionDate, value, "TransactionDate") Then
                If IsOldPurchaseOnly Then
                    _billDate = value
                    OnPropertyChanged("BillDate")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The bill date picks the April-to-March window for cumulative purchases. Changing it
    ''' therefore recomputes TDS and the totals after it.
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

    ''' <summary>
    ''' A real change of supplier runs UpdateSupplierDetails, which fills the details, sets GST
    ''' location, recomputes TDS and checks for a duplicate bill. It then runs the duplicate check
    ''' again here.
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

    ''' <summary>
    ''' In normal mode "Bill of Supply" (trimmed, any case) is turned into "Tax Invoice" before
    ''' storing. Old purchases keep whatever is set, and Nothing is stored as it is.
    ''' </summary>
    Public Property ReceiptType As String
        Get
            Return _receiptType
        End Get
        Set(value As String)
            ' Force 'Tax Invoice' if 'Bill of Supply' was set but we are in Normal Purchase
            If Not IsOldPurchaseOnly Then
                If value IsNot Nothing AndAlso value.Trim().Equals("Bill of Supply", StringComparison.OrdinalIgnoreCase) Then
                    value = "Tax Invoice"
                End If
            End If
            Me.SetProperty(_receiptType, value, "ReceiptType")
        End Set
    End Property

    ''' <summary>
    ''' Changing the mode raises the rate visibility properties. Outside a recall, it also asks each
    ''' row to re-derive its rate, cost and rate read-only state. During a recall the saved row
    ''' values are kept.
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
                    ' Refresh every row's rate and cost for the new mode
                    For Each row As PurchaseRowViewModel In PurchaseRows
                        row.RecalculateRate()
                        row.RecalculateCost()
                        row.NotifyRateReadOnlyChanged()
                    Next
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Outside a recall, a new bill rate is copied into rows that have no purity or a zero rate.
    ''' Rows that already hold both keep their rate. Every row then recalculates, and so do the
    ''' totals. For example, a row with rate 0 takes the new bill rate, while a row with purity set
    ''' and rate 6,000 keeps 6,000.
    ''' </summary>
    Public Property BillRate As Decimal
        Get
            Return _billRate
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_billRate, value, "BillRate") Then
                If Not _isRecalling Then
                    For Each row As PurchaseRowViewModel In PurchaseRows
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

    ''' <summary>
    ''' The bill purity is a fineness value. Rows store karat, so it is converted through the purity
    ''' master before being copied into rows that have no purity yet. Each row then recalculates,
    ''' and so do the totals.
    ''' </summary>
    Public Property BillPurity As String
        Get
            Return _billPurity
        End Get
        Set(value As String)
            If Me.SetProperty(_billPurity, value, "BillPurity") Then
                If Not _isRecalling Then
                    Dim kVal = GetKaratFromFineness(value)
                    For Each row As PurchaseRowViewModel In PurchaseRows
                        If String.IsNullOrEmpty(row.Purity) Then
                            row.Purity = kVal
                        End If
                        row.RecalculateRate()
                        row.RecalculateCost()
                    Next
                    UpdateTotals()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Outside a recall, the category becomes every row's Description and each row re-derives its
    ''' rate. A new old purchase (CurrentPurchaseId 0 or less) also gets a fresh bill number.
    ''' Category settings and the supplier filter run even during a recall, so loaded records get
    ''' the matching lists.
    ''' </summary>
    Public Property BillCategory As String
        Get
            Return _billCategory
        End Get
        Set(value As String)
            If Me.SetProperty(_billCategory, value, "BillCategory") Then
                If Not _isRecalling Then
                    For Each row As PurchaseRowViewModel In PurchaseRows
                        row.Description = value
                        row.RecalculateRate()
                    Next
                    ' Auto generate bill number for Old Purchase on category change
                    If IsOldPurchaseOnly AndAlso CurrentPurchaseId <= 0 Then
                        ' The generated number depends on the category, the bill date and the
                        ' current branch, so it is regenerated whenever the category changes on a
                        ' new record.
                        BillInvoiceNo = GenerateOldGoldBillNo(BillDate, BranchHelper.GetCurrentBranchId())
                    End If
                End If
                ' Must run before the supplier filter. It rebuilds the purity, bill-mode and
                ' receipt-type lists and the column visibility flags that rows and validation
                ' depend on.
                UpdateCategorySettings()
                FilterSuppliersListByCategory()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Bill numbers are stored uppercase, so "abc/12" and "ABC/12" count as the same bill in the
    ''' duplicate check. Each change runs that check.
    ''' </summary>
    Public Property BillInvoiceNo As String
        Get
            Return _billInvoiceNo
        End Get
        Set(value As String)
            Dim nv As String = If(value IsNot Nothing, value.ToUpper(), "")
            If Me.SetProperty(_billInvoiceNo, nv, "BillInvoiceNo") Then
                CheckDuplicateBillAndSupplierWarning()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The GSTIN decides whether the supplier is local or interstate, which in turn picks CGST plus
    ''' SGST or IGST.
    ''' </summary>
    Public Property GSTNumber As String
        Get
            Return _gstNumber
        End Get
        Set(value As String)
            If Me.SetProperty(_gstNumber, value, "GSTNumber") Then
                ' Dynamically evaluate state logic by extracting first 2 digits of GST
                Dim isLocal As Boolean = True ' Defaults to Local if there's an issue parsing
                ' A GSTIN shorter than two characters, or one whose first two characters are not
                ' digits, leaves the supplier local.
                If Not String.IsNullOrEmpty(value) AndAlso value.Length >= 2 Then
                    Dim stateCodeStr = value.Substring(0, 2)
                    Dim stateCodeInt As Integer
                    If Integer.TryParse(stateCodeStr, stateCodeInt) Then
                        ' The supplier's BranchId, or branch 1 when there is none, picks which
                        ' branch state code to compare with.
                        Dim branchId As Integer = If(SelectedSupplier IsNot Nothing AndAlso SelectedSupplier.BranchId.HasValue, SelectedSupplier.BranchId.Value, 1)
                        Dim branchStateStr As String = BranchHelper.GetBranchStateCode(branchId)
                        Dim branchStateInt As Integer
                        ' With a numeric branch state code, the supplier is local only when the
                        ' codes are equal. A GSTIN starting "29" against branch code "29" is
                        ' local, and against "33" it is interstate.
                        If Integer.TryParse(branchStateStr, branchStateInt) Then
                            isLocal = (stateCodeInt = branchStateInt)
                        Else
                            ' When the branch state code is missing or not numeric, the GSTIN
                            ' state number is compared with 32.
                            isLocal = (stateCodeInt = 32) ' Local if state code is 32
                        End If
                    End If
                End If
                ' UpdateTotals runs after this, even when IsLocalSupplier did not actually change,
                ' so the GST split always reflects the new GSTIN.
                IsLocalSupplier = isLocal
                ' Apply same logic to services for consistent GST rates/amounts
                UpdateTotals()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Switching between local and interstate renames the service tax column headers and makes each
    ''' service row recompute its tax. It then rebuilds the totals, which move the row GST between
    ''' CGST/SGST and IGST.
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

                ' Trigger GST recalculation for all service rows
                If ServiceRows IsNot Nothing Then
                    ' Assigning GstPer to itself goes through the row's setter, so the row
                    ' re-derives its CGST and SGST fields for the new supplier location before
                    ' UpdateTotals sums them.
                    For Each serviceRow In ServiceRows
                        serviceRow.GstPer = serviceRow.GstPer ' Trigger GST calculation
                    Next
                End If

                ' Recalculate totals
                UpdateTotals()
            End If
        End Set
    End Property

    ''' <summary>
    ''' For an interstate supplier the service grid's first tax column is labelled IGST and the
    ''' second has no header. The row still fills both fields, and SaveEntry adds them together as
    ''' IGST.
    ''' </summary>
    Public ReadOnly Property IsInterstateSupplier As Boolean
        Get
            Return Not _isLocalSupplier
        End Get
    End Property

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
    ''' AddressLine1 and AddressLine2 keep the supplier address as stored, without uppercasing.
    ''' UpdateSupplierDetails sets them alongside Address1 and Address2.
    ''' </summary>
    Public Property AddressLine1 As String
        Get
            Return _addressLine1
        End Get
        Set(value As String)
            Me.SetProperty(_addressLine1, value, "AddressLine1")
        End Set
    End Property

    Public Property AddressLine2 As String
        Get
            Return _addressLine2
        End Get
        Set(value As String)
            Me.SetProperty(_addressLine2, value, "AddressLine2")
        End Set
    End Property

    Private _pan As String = ""
    ''' <summary>
    ''' _isUserManualTotals is set by typing into TotalValue or TotalAmount, and by recalls, and is
    ''' cleared by UpdateTotals outside a recall and by ResetForm. _isManualRoundOff is set by
    ''' editing RoundOff or NetAmount, and by recalls, and is cleared only by ResetForm or by a
    ''' recall with a zero saved round-off.
    ''' </summary>
    Private _isUserManualTotals As Boolean = False
    Private _isManualRoundOff As Boolean = False

    ''' <summary>
    ''' Filled by UpdateSupplierDetails, from the supplier's own PAN or taken out of the GSTIN. It
    ''' is not part of either save payload shown here.
    ''' </summary>
    Public Property PAN As String
        Get
            Return _pan
        End Get
        Set(value As String)
            Me.SetProperty(_pan, value, "PAN")
        End Set
    End Property

    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            Me.SetProperty(_remarks, value, "Remarks")
        End Set
    End Property

    ' ── SUMMARY STATISTICS & GSTS ────────────────────────────────────────────
    Public ReadOnly Property PurchaseTotalsCollection As IEnumerable(Of OldPurchaseEntryViewModel)
        Get
            Return _purchaseTotalsCollection
        End Get
    End Property
    Private _purchaseTotalsCollection As List(Of OldPurchaseEntryViewModel)

    Public ReadOnly Property ServicesTotalsCollection As IEnumerable(Of OldPurchaseEntryViewModel)
        Get
            Return _servicesTotalsCollection
        End Get
    End Property
    Private _servicesTotalsCollection As List(Of OldPurchaseEntryViewModel)


    ''' <summary>
    ''' Services stay visible for normal categories. They are hidden for old purchases, for
    ''' raw-material names (melted or refined gold, loose diamonds and stones, copper and alloy),
    ''' and for old categories. An empty category leaves them visible.
    ''' </summary>
    Private Function CheckIsServicesVisible(catName As String) As Boolean
        ' For Old Purchase, services are not applicable
        If IsOldPurchaseOnly Then Return False

        If String.IsNullOrEmpty(catName) Then Return True
        ' The name tests are substring matches on the uppercased name. "REFINED GOLD BAR" and "24K
        ' MELTED GOLD" both hide services.
        Dim cat = catName.Trim().ToUpper()
        ' Hide Services for Raw Materials / Old Gold
        If cat.Contains("MELTED GOLD") OrElse cat.Contains("REFINED GOLD") OrElse cat.Contains("REFIND GOLD") OrElse
           cat.Contains("LOOSE DIAMOND") OrElse cat.Contains("LOOSE STONE") OrElse
           cat.Contains("COPPER") OrElse cat.Contains("ALLOY") OrElse cat.Contains("ALLOW") OrElse IsOldCategory Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Applies the category's settings and then raises the category flag properties. Existing rows
    ''' lose any diamond or alloy weight the new category does not allow, and each row recalculates.
    ''' Switching categories can therefore clear values already entered.
    ''' </summary>
    Private Sub UpdateCategorySettings()
        UpdateCategorySettingsOnly()
        OnPropertyChanged("IsLooseDiamondCategory")
        OnPropertyChanged("IsLooseStonesCategory")
        OnPropertyChanged("IsCopperOrAlloyCategory")
        OnPropertyChanged("IsSpecialGridCategory")
        OnPropertyChanged("IsOldCategory")
        
        ' Toggle visibility of extra columns in existing rows based on category settings
        For Each row In PurchaseRows
            ' Dwt and Dchg are zeroed together so no diamond charge remains without diamond weight
            ' once the diamond columns are hidden.
            If Not IsDiamondVisible Then
                row.Dwt = 0D
                row.Dchg = 0D
            End If
            If Not IsAlloyVisible Then
                row.Adwt = 0D
            End If
            ' Each row recalculates after the reset so its net weight and amount no longer include
            ' the removed weights.
            row.RecalculateRow()
        Next
    End Sub

    ''' <summary>
    ''' Sets column visibility, bill modes, receipt types, row purities and bill purities from the
    ''' CategoriesTable row for BillCategory. There are three paths: no table or no category, a
    ''' category found in the table, and a category not found. The first and last fall back to the
    ''' metal id 1 purities.
    ''' </summary>
    Private Sub UpdateCategorySettingsOnly()
        ' The no-data path also runs during construction, before the first category is chosen.
        ' Everything except services follows the mode here, so old purchases hide diamond and
        ' alloy.
        If CategoriesTable Is Nothing OrElse String.IsNullOrEmpty(BillCategory) Then
            IsDiamondVisible = Not IsOldPurchaseOnly
            IsAlloyVisible = Not IsOldPurchaseOnly
            IsServicesVisible = Not IsOldPurchaseOnly
            ' Show default GOLD modes on Load or null category
            UpdateBillModesAndReceiptTypes("GOLD", "BOTH", "ALL")
            PuritiesList.Clear()
            If PuritiesTable IsNot Nothing Then
                ' Karat strings for metal id 1 are listed from the highest fineness down, and
                ' duplicate karat texts are added only once. AddPurchaseRow gives new rows the
                ' first entry.
                Dim rows As DataRow() = PuritiesTable.Select("MetalId = 1", "Fineness DESC")
                For Each r As DataRow In rows
                    Dim karatStr = Convert.ToDecimal(r("Karat")).ToString("0.##", CultureInfo.InvariantCulture)
                    If Not PuritiesList.Contains(karatStr) Then PuritiesList.Add(karatStr)
                Next
            End If
            ' LoadBillPurities refills the bill purity list for this metal and may pick a default
            ' BillPurity.
            LoadBillPurities(1)
            Return
        End If

        ' Lookup is by exact CategoryName with quotes escaped. CategoriesTable holds only the
        ' categories allowed for the current mode.
        Dim categoryRows = CategoriesTable.Select($"CategoryName = '{BillCategory.Replace("'", "''")}'")
        If categoryRows.Length > 0 Then
            Dim row = categoryRows(0)
            ' Diamond columns show when the IsDiamond flag is true or the name contains "DIAMOND".
            ' "DIAMOND STUDDED" turns them on even if the flag is false.
            Dim isDia As Boolean = (row.Table.Columns.Contains("IsDiamond") AndAlso Not IsDBNull(row("IsDiamond")) AndAlso Convert.ToBoolean(row("IsDiamond"))) OrElse BillCategory.ToUpper().Contains("DIAMOND")
            IsDiamondVisible = isDia
            ' Read AllowAddWeight column for Alloy visibility
            IsAlloyVisible = If(row.Table.Columns.Contains("AllowAddWeight") AndAlso Not IsDBNull(row("AllowAddWeight")),
                                Convert.ToBoolean(row("AllowAddWeight")), False)
            ' Service visibility comes from the name rules and old-category detection, not from a
            ' column in the category row.
            IsServicesVisible = CheckIsServicesVisible(BillCategory)

            ' Extract Metal characteristics for Bill Modes matching
            Dim metalName As String = If(row.Table.Columns.Contains("MetalName") AndAlso Not IsDBNull(row("MetalName")), Convert.ToString(row("MetalName")), "")
            ' The BillMode, ReceiptType and MetalId columns must exist, since they are read
            ' without a column check. DBNull maps to "BOTH", "ALL" and metal 0.
            Dim catBillMode As String = If(IsDBNull(row("BillMode")), "BOTH", Convert.ToString(row("BillMode")))
            ' ReceiptType holds tokens that UpdateBillModesAndReceiptTypes matches as substrings,
            ' such as TAX_INVOICE or LABOUR_BILL.
            Dim catReceiptType As String = If(IsDBNull(row("ReceiptType")), "ALL", Convert.ToString(row("ReceiptType")))

            ' Refills the bill mode and receipt type lists, then moves BillMode and ReceiptType to
            ' valid entries for this category.
            UpdateBillModesAndReceiptTypes(metalName, catBillMode, catReceiptType)

            ' Dynamically Filter BillPurities based on the MetalId of the selected category
            PuritiesList.Clear()
            If PuritiesTable IsNot Nothing Then
                ' A DBNull MetalId becomes 0, so the filter below then keeps only purity rows
                ' whose MetalId is 0.
                Dim mId As Integer = If(IsDBNull(row("MetalId")), 0, Convert.ToInt32(row("MetalId")))

                ' Row purities are limited to the category's metal, highest fineness first, and
                ' stored as karat text.
                Dim puritiesMRows As DataRow() = PuritiesTable.Select($"MetalId = {mId}", "Fineness DESC")
                For Each r As DataRow In puritiesMRows
                    Dim karatStr = Convert.ToDecimal(r("Karat")).ToString("0.##", CultureInfo.InvariantCulture)
                    If Not PuritiesList.Contains(karatStr) Then PuritiesList.Add(karatStr)
                Next
                ' Bill purities are loaded only when the purity master exists. Without it,
                ' BillPuritiesList keeps its previous contents.
                LoadBillPurities(mId)
            End If
        Else
            ' Fallbacks. Old gold default to Diamond visible for weight tracking.
            IsDiamondVisible = If(IsOldPurchaseOnly, BillCategory.ToUpper().Contains("DIAMOND"), True)
            ' The unknown-category fallback shows alloy and services for normal purchases and
            ' hides them for old purchases.
            IsAlloyVisible = Not IsOldPurchaseOnly
            IsServicesVisible = Not IsOldPurchaseOnly
            ' Defaults to the gold-style lists: both bill modes and every receipt type token.
            UpdateBillModesAndReceiptTypes("GOLD", "BOTH", "ALL") ' Fallback default
            PuritiesList.Clear()
            If PuritiesTable IsNot Nothing Then
                Dim rows As DataRow() = PuritiesTable.Select("MetalId = 1", "Fineness DESC")
                For Each r As DataRow In rows
                    Dim karatStr = Convert.ToDecimal(r("Karat")).ToString("0.##", CultureInfo.InvariantCulture)
                    If Not PuritiesList.Contains(karatStr) Then PuritiesList.Add(karatStr)
                Next
            End If
            LoadBillPurities(1)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the bill mode choices from the category's mode, then picks the matching receipt
    ''' types: old purchases get "Bill of Supply" and "None", and normal ones get the types named by
    ''' the category. The current BillMode and ReceiptType are moved to valid entries.
    ''' </summary>
    Private Sub UpdateBillModesAndReceiptTypes(metalName As String, catBillMode As String, catReceiptType As String)
        ' Bill Modes Logic
        Dim isGold As Boolean = (metalName.ToUpper() = "GOLD")
        ' The list is cleared in place, so a bound combo box keeps the same ItemsSource and just
        ' sees the new items.
        BillModesList.Clear()
        ' "FIXED" or "UNFIXED" offers only that mode, and "BOTH" offers both. Any other value
        ' offers Fixed, plus Unfixed when the metal name is exactly "GOLD".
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

        ' Ensure selected BillMode is the EXACT string from BillModesList.
        ' This prevents the ComboBox.SelectedItem from mismatch when loading pre-existing category data from DB.
        If Not _isRecalling Then
            ' The current mode is matched ignoring case, and the list's own spelling is stored. A
            ' stored "FIXED" becomes "Fixed" and equals the item the combo box shows.
            Dim matchedMode = BillModesList.FirstOrDefault(Function(m) String.Equals(m, _billMode, StringComparison.OrdinalIgnoreCase))
            If matchedMode IsNot Nothing Then
                ' Written to the field so that keeping the same mode does not make every row
                ' recalculate its rate and cost.
                _billMode = matchedMode
                OnPropertyChanged("BillMode")
                OnPropertyChanged("IsFixedBillMode")
                OnPropertyChanged("IsBillRateVisible")
            Else
                ' When the current mode is not offered, it moves through the setter, which
                ' reprices the rows. A BOTH category gets "" so the user has to pick one. Other
                ' categories get their only offered mode, or Fixed.
                If catBillMode.ToUpper() = "FIXED" Then
                    BillMode = "Fixed"
                ElseIf catBillMode.ToUpper() = "UNFIXED" Then
                    BillMode = "Unfixed"
                ElseIf catBillMode.ToUpper() = "BOTH" Then
                    BillMode = ""
                Else
                    BillMode = "Fixed"
                End If
            End If
        End If

        ' Receipt Types Logic
        ReceiptTypesList.Clear()
        ' Old purchases, and categories whose name contains "OLD GOLD" or "OLD PURCHASE", get the
        ' old-gold receipt types.
        Dim isOldGold As Boolean = IsOldPurchaseOnly OrElse (BillCategory IsNot Nothing AndAlso (BillCategory.Trim().ToUpper().Contains("OLD GOLD") OrElse BillCategory.Trim().ToUpper().Contains("OLD PURCHASE")))

        ' Old gold offers "Bill of Supply" and "None" only, whatever the category's ReceiptType
        ' column says.
        If isOldGold Then
            ReceiptTypesList.Add("Bill of Supply")
            ReceiptTypesList.Add("None")
        Else
            ' Tokens are matched as substrings of the uppercased value. "TAX_INVOICE,NONE" offers
            ' Tax Invoice and None. "ALL" adds only Tax Invoice, since no other type tests for it.
            Dim catType = catReceiptType.ToUpper()
            If catType.Contains("TAX_INVOICE") OrElse catType.Contains("ALL") Then ReceiptTypesList.Add("Tax Invoice")
            If catType.Contains("LABOUR_BILL") Then ReceiptTypesList.Add("Labour Bill")
            If catType.Contains("LABOUR_INVOICE") Then ReceiptTypesList.Add("Labour Invoice")
            If catType.Contains("NONE") Then ReceiptTypesList.Add("None")

            ' Ensure 'Bill of Supply' does not show in Normal Purchase
            If ReceiptTypesList.Contains("Bill of Supply") Then ReceiptTypesList.Remove("Bill of Supply")
        End If

        ' An empty list after the token checks gets one default so the receipt type combo is never
        ' empty.
        If ReceiptTypesList.Count = 0 Then
            If isOldGold Then
                ReceiptTypesList.Add("Bill of Supply")
            Else
                ReceiptTypesList.Add("Tax Invoice")
            End If
        End If

        ' The current receipt type is kept if it is still offered, and otherwise becomes the first
        ' offered type. Because the setter is used, "Bill of Supply" cannot stick in normal mode.
        If Not ReceiptTypesList.Contains(ReceiptType) Then
            If ReceiptTypesList.Count > 0 Then
                ReceiptType = ReceiptTypesList(0)
            Else
                ReceiptType = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the bill purity dropdown from GET_BILL_PURITIES for the metal, formatted like "99.5".
    ''' It then always appends 99.5, 99.9 and 99.99 when missing. An empty BillPurity takes the
    ''' first entry. A database error leaves only those three defaults.
    ''' </summary>
    Private Sub LoadBillPurities(metalId As Integer)
        BillPuritiesList.Clear()
        Try
            ' The metal id is passed as a MetalId parameter. The result must have a BPurity
            ' column.
            Dim dt As DataTable = DBHelper.ExecuteOldPurGeneral("GET_BILL_PURITIES", New With {.MetalId = metalId})
            If dt IsNot Nothing Then
                For Each r As DataRow In dt.Rows
                    ' Values are formatted with at most two decimals, so 99.50 from the database
                    ' becomes "99.5" and does not duplicate the default below.
                    Dim val As Decimal = Convert.ToDecimal(r("BPurity"))
                    Dim purStr As String = val.ToString("0.##", CultureInfo.InvariantCulture)
                    If Not BillPuritiesList.Contains(purStr) Then BillPuritiesList.Add(purStr)
                Next
            End If
        Catch ex As Exception
        End Try

        ' Always ensure 99.5, 99.9, 99.99 are available among bill purities for all categories
        Dim defaultPurities As String() = {"99.5", "99.9", "99.99"}
        ' The defaults go after the database values, so database order comes first and a default
        ' appears once at most.
        For Each def In defaultPurities
            If Not BillPuritiesList.Contains(def) Then
                BillPuritiesList.Add(def)
            End If
        Next

        ' Only an empty BillPurity takes the first entry. Through the setter, that also puts the
        ' matching karat into rows that have no purity.
        If String.IsNullOrEmpty(BillPurity) AndAlso BillPuritiesList.Count > 0 Then
            BillPurity = BillPuritiesList(0)
        End If
    End Sub

    ''' <summary>
    ''' Limits the supplier picker for the MELTED GOLD category to suppliers allowed by
    ''' GET_ALLOWED_MELT_SUPPLIERS, and drops a selected supplier that is not allowed. Every other
    ''' category shows the full master list.
    ''' </summary>
    Private Sub FilterSuppliersListByCategory()
        ' Before suppliers load there is nothing to filter, and SuppliersList is left as it is.
        If _allSuppliers Is Nothing Then Return
        ' Filter for Melting category
        If String.Equals(BillCategory, "MELTED GOLD", StringComparison.OrdinalIgnoreCase) Then
            ' Fetch the allowed suppliers for refine charge
            Dim allowedRefineSuppliers As New List(Of String)
            ' A database error while fetching the allowed list leaves it empty. The picker then
            ' shows no suppliers for MELTED GOLD, and any selection is cleared.
            Try
                Dim rs As DataTable = DBHelper.ExecuteOldPurGeneral("GET_ALLOWED_MELT_SUPPLIERS", Nothing)
                If rs IsNot Nothing Then
                    For Each r As DataRow In rs.Rows
                        allowedRefineSuppliers.Add(r("SupplierId").ToString())
                    Next
                End If
            Catch ex As Exception
            End Try

            ' AcCode is compared with the returned SupplierId text by exact, case-sensitive string
            ' equality.
            SuppliersList = _allSuppliers.Where(Function(s) allowedRefineSuppliers.Contains(s.AcCode)).ToList()
            ' Reset selected supplier if it's no longer in the allowed suppliers list
            If SelectedSupplier IsNot Nothing AndAlso Not allowedRefineSuppliers.Contains(SelectedSupplier.AcCode) Then
                ' Clearing through the setter empties the supplier-derived address, GST and mobile
                ' fields and recomputes TDS.
                SelectedSupplier = Nothing
            End If
        Else
            ' Any other category, including a name that merely contains "MELTED GOLD", gets the
            ' unfiltered master list.
            SuppliersList = _allSuppliers
        End If
        ' SuppliersList is raised again here even though the setter already raises it when the
        ' reference changes. The picker refreshes either way.
        OnPropertyChanged("SuppliersList")
    End Sub

#Region "Row Commands"

    ''' <summary>
    ''' Appends one row set up from the bill-level values: next serial number, first offered purity,
    ''' category as description, and the bill rate in non-fixed modes. The new row becomes the
    ''' selection. Totals are not recomputed here, so callers run UpdateTotals after adding.
    ''' </summary>
    Private Sub AddPurchaseRow()
        Dim newRow As New PurchaseRowViewModel(Me)
        ' The serial number is count plus one. It stays unique only because RemovePurchaseRow
        ' renumbers the rows after a removal.
        newRow.SlNo = PurchaseRows.Count + 1
        ' PuritiesList is sorted from the highest fineness down, so new rows start at the top
        ' karat for the category's metal. BillPurity is converted to karat only when that list is
        ' empty.
        If PuritiesList.Count > 0 Then
            newRow.Purity = PuritiesList(0)
        ElseIf Not String.IsNullOrEmpty(BillPurity) Then
            ' Fallback to main purity if list isn't loaded
            newRow.Purity = GetKaratFromFineness(BillPurity)
        End If

        If Not String.IsNullOrEmpty(BillCategory) Then
            newRow.Description = BillCategory
        End If

        ' Apply BillRate as the row's rate when not in Fixed mode
        If Not IsFixedBillMode AndAlso BillRate > 0 Then
            ' In Fixed mode the row keeps its own rate, and a zero bill rate is never copied.
            newRow.Rate = BillRate
        End If

        ' The row's rate and figures are computed before it enters the collection, so it is
        ' already complete when the grid first shows it.
        newRow.RecalculateRate()
        newRow.RecalculateRow()
        PurchaseRows.Add(newRow)
        ' Selecting the new row lets RemovePurchaseRow without a parameter act on it.
        SelectedRow = newRow
    End Sub

    ''' <summary>
    ''' Removes the row passed as the command parameter, or else the selected row. The grid always
    ''' keeps at least one row: removing the only row clears it instead. Remaining rows are
    ''' renumbered from 1, and the totals are rebuilt.
    ''' </summary>
    Public Sub RemovePurchaseRow(Optional param As Object = Nothing)
        ' A parameter that is not a purchase row, including Nothing, falls back to the current
        ' selection.
        Dim r As PurchaseRowViewModel = TryCast(param, PurchaseRowViewModel)
        If r Is Nothing Then
            r = If(SelectedRow IsNot Nothing, SelectedRow, SelectedPurchaseRow)
        End If
        If r IsNot Nothing Then
            ' With two or more rows the row is removed. With one row it is cleared in place, so
            ' the grid never ends up empty.
            If PurchaseRows.Count > 1 Then
                PurchaseRows.Remove(r)
                ' Reindex
                For i = 0 To PurchaseRows.Count - 1
                    ' Rows are renumbered 1..n after a removal. Removing row 2 of 3 turns the old
                    ' row 3 into row 2.
                    PurchaseRows(i).SlNo = i + 1
                Next
                ' If the removed row was selected, or nothing was selected, the selection moves to
                ' the first row.
                If SelectedRow Is r OrElse SelectedRow Is Nothing Then
                    SelectedRow = PurchaseRows(0)
                End If

            Else
                ' Just clear if only one row remains
                r.ClearRow()
            End If
            ' Runs in both branches, so the totals drop the removed or cleared row.
            UpdateTotals()
        End If
    End Sub

    Public Sub ClearGridEntries()
        ' Resets purchase rows back to a single blank row
        PurchaseRows.Clear()
        ' AddPurchaseRow sets up the single row from the current bill category, purity and rate.
        AddPurchaseRow()
        UpdateTotals()
    End Sub

    ''' <summary>
    ''' Appends a blank service row and selects it, unless the last row is already blank. Clicking
    ''' add repeatedly therefore leaves at most one blank row at the end.
    ''' </summary>
    Private Sub AddServiceRow()
        ' Prevent adding multiple empty service rows in a row
        If ServiceRows IsNot Nothing AndAlso ServiceRows.Count > 0 Then
            Dim lastRow = ServiceRows.Last()
            ' A row counts as blank when its service name is blank and its value is 0. A named row
            ' with value 0 still allows another row to be added.
            If String.IsNullOrWhiteSpace(lastRow.Service) AndAlso lastRow.Value = 0 Then
                Return
            End If
        End If

        ' Nothing is recalculated, because a blank service row adds zero to every total.
        Dim newRow As New ServiceRowViewModel(Me)
        ServiceRows.Add(newRow)
        SelectedServiceRow = newRow
    End Sub

    Public Sub RemoveServiceRow(Optional param As Object = Nothing)
        Dim r As ServiceRowViewModel = TryCast(param, ServiceRowViewModel)
        If r Is Nothing Then
            r = SelectedServiceRow
        End If
        If r IsNot Nothing Then
            ' Unlike purchase rows, no minimum is kept here, so removing the last service row
            ' leaves the grid empty. The totals are rebuilt after each removal.
            ServiceRows.Remove(r)
            UpdateTotals()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' These remember the last bill number and supplier that produced a warning, so the same
    ''' warning does not pop up again each time either value is re-set. A check that finds no
    ''' duplicate, or ResetForm, clears them.
    ''' </summary>
    Private _lastWarnedBillNo As String = ""
    Private _lastWarnedSupplierId As String = ""

    ' Called when BillInvoiceNo or SelectedSupplier changes.
    ' Shows a warning when Bill No + Supplier already exists.
    Private Sub CheckDuplicateBillAndSupplierWarning()
        ' Skipped while a record is loading or a save is running, so recalls and saves do not show
        ' the popup.
        If _isRecalling OrElse _isSaving Then Return
        ' Runs only for normal purchases that have a bill number and a supplier with an AcCode.
        If String.IsNullOrWhiteSpace(BillInvoiceNo) OrElse IsOldPurchaseOnly OrElse
           SelectedSupplier Is Nothing OrElse String.IsNullOrWhiteSpace(SelectedSupplier.AcCode) Then
            Return
        End If
        ' Both values are trimmed and uppercased to match the form sent to CHECK_DUPLICATE_BILL
        ' and the stored uppercase bill numbers.
        Dim cleanBill = BillInvoiceNo.Trim().ToUpper()
        Dim cleanSupplier = SelectedSupplier.AcCode.Trim().ToUpper()
        ' Avoid repeating the same warning
        If _lastWarnedBillNo = cleanBill AndAlso _lastWarnedSupplierId = cleanSupplier Then Return
        Try
            ' The branch comes from the supplier, or is 1 when there is none, the same fallback
            ' SaveEntry uses for its own check.
            Dim branchId As Integer = If(SelectedSupplier.BranchId.HasValue, SelectedSupplier.BranchId.Value, 1)
            ' CurrentPurchaseId goes with the query. It is 0 for a new record and the record's own
            ' id when editing.
            Dim param = New With {.BranchId = branchId, .BillInvoiceNo = cleanBill, .SupplierId = cleanSupplier, .CurrentPurchaseId = CurrentPurchaseId}
            Dim result = DBHelper.ExecuteOldPurGeneralScalar("CHECK_DUPLICATE_BILL", param)
            ' Any count above zero shows the warning and remembers the pair. The value is not
            ' blocked here; SaveEntry runs the same check again and refuses to save.
            If result IsNot Nothing AndAlso Convert.ToInt32(result) > 0 Then
                _lastWarnedBillNo = cleanBill
                _lastWarnedSupplierId = cleanSupplier
                MessageBoxHelper.MsgBox(
                    $"A purchase entry with Bill / Invoice No '{BillInvoiceNo.Trim()}' already exists for supplier '{SelectedSupplier.Name}'. Bill No and Supplier must be unique.",
                    MsgBoxStyle.Exclamation,
                    "Duplicate Bill Number Warning"
                )
            Else
                ' A clean result clears the memory, so the same pair warns again if it later turns
                ' into a duplicate.
                _lastWarnedBillNo = ""
                _lastWarnedSupplierId = ""
            End If
        Catch ex As Exception
            ' Silently ignore validation check errors
        End Try
    End Sub

    ' Flag to suppress property-change side effects (like resetting ReceiptType)
    ' while recalling/loading saved data from the database
    Private _isRecalling As Boolean = False

    ' Flag to prevent multiple submissions
    Private _isSaving As Boolean = False

    ' Tracks the record ID when in edit/recall mode (0 = new record)
    Private _currentPurchaseId As Long = 0

    ''' <summary>
    ''' Stays 0 until LoadPurchaseForEdit sets the saved id. SaveEntry sends it as PurchaseId and
    ''' the duplicate check sends it as CurrentPurchaseId. A positive value also stops BillCategory
    ''' from regenerating the bill number.
    ''' </summary>
    Public Property CurrentPurchaseId As Long
        Get
            Return _currentPurchaseId
        End Get
        Set(value As Long)
            Me.SetProperty(_currentPurchaseId, value, "CurrentPurchaseId")
        End Set
    End Property

    ''' <summary>
    ''' SaveEntry sets it to True before its Try block and the Finally resets it. A bound busy
    ''' overlay shows SavingStatusMessage while it is True.
    ''' </summary>
    Public Property IsSaving As Boolean
        Get
            Return _isSaving
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isSaving, value, "IsSaving")
        End Set
    End Property

    ''' <summary>
    ''' SaveEntry switches this text between the old-purchase and normal wording before setting
    ''' IsSaving.
    ''' </summary>
    Private _savingStatusMessage As String = "Saving Purchase Entry... Please wait..."
    Public Property SavingStatusMessage As String
        Get
            Return _savingStatusMessage
        End Get
        Set(value As String)
            Me.SetProperty(_savingStatusMessage, value, "SavingStatusMessage")
        End Set
    End Property

#Region "Database & Persistence Methods"

    ''' <summary>
    ''' Loads the masters once, at construction: purities, bill purities for metal 1, the categories
    ''' allowed for this mode, makes, and purchase services. Cached tables are used when present.
    ''' Any exception stops the remaining steps, so a failure at categories also leaves makes and
    ''' services empty.
    ''' </summary>
    Private Sub LoadListsFromDatabase()
        Try
            ' 1. Purities - Load all purities into master list
            PuritiesTable = If(DataCache.PuritiesTable, DBHelper.ExecuteSettingsAdvanced("PURITY", "SELECT", Nothing))

            ' Every purity in the master is listed here, across all metals.
            ' UpdateCategorySettingsOnly narrows the list to the category's metal later.
            PuritiesList.Clear()
            If PuritiesTable IsNot Nothing Then
                For Each row As DataRow In PuritiesTable.Rows
                    Dim karatStr = Convert.ToDecimal(row("Karat")).ToString("0.##", CultureInfo.InvariantCulture)
                    If Not PuritiesList.Contains(karatStr) Then PuritiesList.Add(karatStr)
                Next
            End If

            ' Default to GOLD purity sorting for the master Add row initialization at instantiation
            LoadBillPurities(1)

            ' 2. Categories - Populate Items filtered by AllowPurchase flag
            Dim catTable As DataTable = If(DataCache.CategoriesTable, DBHelper.ExecuteSettingsAdvanced("CATEGORY", "SELECT", Nothing))
            ' With no category table, CategoriesTable stays Nothing. GST rates, category settings
            ' and the old-category lookup then fall back to their defaults.
            If catTable IsNot Nothing Then
                ' Clone copies only the schema, so CategoriesTable ends up holding just the rows
                ' imported below.
                CategoriesTable = catTable.Clone()
                ItemsList.Clear()
                For Each row As DataRow In catTable.Rows
                    ' Skip categories where AllowPurchase is 0
                    Dim allowPurchase As Boolean = True
                    ' AllowPurchase defaults to True when the column is missing or DBNull. It
                    ' filters categories only in normal mode.
                    If catTable.Columns.Contains("AllowPurchase") AndAlso Not IsDBNull(row("AllowPurchase")) Then
                        allowPurchase = Convert.ToBoolean(row("AllowPurchase"))
                    End If

                    ' Allow customer purchase flag
                    Dim canSell As Boolean = (If(catTable.Columns.Contains("CategoryType") AndAlso Not IsDBNull(row("CategoryType")), row("CategoryType").ToString().ToUpper(), "NEW") = "OLD")
                    ' AllowCustomerPurchase, when present, overrides the default taken from
                    ' CategoryType. A category with CategoryType "OLD" but AllowCustomerPurchase
                    ' false stays out of the old-purchase list.
                    If catTable.Columns.Contains("AllowCustomerPurchase") AndAlso Not IsDBNull(row("AllowCustomerPurchase")) Then
                        canSell = Convert.ToBoolean(row("AllowCustomerPurchase"))
                    End If

                    ' Filter deleted categories
                    Dim isActive As Boolean = True
                    If catTable.Columns.Contains("IsActive") AndAlso Not IsDBNull(row("IsActive")) Then
                        isActive = Convert.ToBoolean(row("IsActive"))
                    End If
                    ' Inactive categories are dropped in both modes, before the mode filter.
                    If Not isActive Then
                        Continue For
                    End If

                    ' Old-purchase mode lists only categories that can be bought from customers,
                    ' and normal mode lists only those that allow purchase. A category never
                    ' appears in a mode that does not allow it.
                    If IsOldPurchaseOnly Then
                        If canSell Then
                            Dim categoryName As String = row("CategoryName").ToString()
                            CategoriesTable.ImportRow(row)
                            If Not ItemsList.Contains(categoryName) Then
                                ItemsList.Add(categoryName)
                            End If
                        End If
                    Else
                        ' The table import and the name list are built together, so every name in
                        ' ItemsList can be looked up in CategoriesTable.
                        If allowPurchase Then
                            Dim categoryName As String = row("CategoryName").ToString()
                            CategoriesTable.ImportRow(row)
                            If Not ItemsList.Contains(categoryName) Then
                                ItemsList.Add(categoryName)
                            End If
                        End If
                    End If
                Next
            End If

            ' 3. Makes (KeyName='MAKE')
            Dim makesData As DataTable = If(DataCache.MakesTable, DBHelper.ExecuteSettingsAdvanced("MAKE", "SELECT", Nothing))
            ' Make names are added in master order with duplicates dropped. The MakeName column
            ' must exist.
            MakesList.Clear()
            If makesData IsNot Nothing Then
                For Each row As DataRow In makesData.Rows
                    Dim makeName As String = row("MakeName").ToString()
                    If Not MakesList.Contains(makeName) Then MakesList.Add(makeName)
                Next
            End If


            ' 6. Services
            ServicesTable = DBHelper.ExecuteOldPurGeneral("GET_SERVICES", Nothing)
            ' The database is tried first here, and the cache is used only when the query returns
            ' nothing. This is the reverse of the other masters.
            If ServicesTable Is Nothing OrElse ServicesTable.Rows.Count = 0 Then
                ServicesTable = DataCache.ServicesTable
            End If

            ServicesList.Clear()
            If ServicesTable IsNot Nothing Then
                For Each row As DataRow In ServicesTable.Rows
                    ' A missing or DBNull ServiceType counts as "BOTH", so such services are
                    ' offered.
                    Dim sType As String = If(ServicesTable.Columns.Contains("ServiceType") AndAlso Not IsDBNull(row("ServiceType")), row("ServiceType").ToString().ToUpper(), "BOTH")
                    ' Only PURCHASE, BOTH or empty types are offered. A service typed only for
                    ' sales does not appear.
                    If sType = "PURCHASE" OrElse sType = "BOTH" OrElse String.IsNullOrEmpty(sType) Then
                        Dim sName As String = If(ServicesTable.Columns.Contains("ServiceName") AndAlso Not IsDBNull(row("ServiceName")), row("ServiceName").ToString().Trim(), "")
                        If Not String.IsNullOrEmpty(sName) AndAlso Not ServicesList.Contains(sName) Then ServicesList.Add(sName)
                    End If
                Next
            End If

        Catch ex As Exception
            ' Handle error silently at load
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick an image or PDF of a bank passbook and stores its full path in
    ''' BankPassbookPath. A cancelled dialog changes nothing, and a dialog error shows a message.
    ''' </summary>
    Private Sub BrowseBankPassbook()
        Try
            ' The dialog's ShowDialog returns a nullable Boolean, and only True means a file was
            ' chosen.
            Dim dlg As New Microsoft.Win32.OpenFileDialog()
            dlg.Filter = "Passbook Documents (*.jpg;*.jpeg;*.png;*.pdf)|*.jpg;*.jpeg;*.png;*.pdf|All Files (*.*)|*.*"
            dlg.Title = "Select Bank Passbook Document"

            If dlg.ShowDialog() = True Then
                ' Store the full file path in the view model
                BankPassbookPath = dlg.FileName
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error selecting file: " & ex.Message, MsgBoxStyle.Exclamation, "File Selection Error")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected supplier into the form: GSTIN, name, addresses, PIN, post, district,
    ''' state, PAN and mobile. It runs the duplicate-bill check, clears the balances and recomputes
    ''' TDS. With no supplier, all those fields are cleared and TDS drops to zero.
    ''' </summary>
    Private Sub UpdateSupplierDetails()
        ' The GSTIN is assigned first, because its setter sets IsLocalSupplier and rebuilds GST
        ' before the TDS recalculation below.
        If SelectedSupplier IsNot Nothing Then
            ' Set GST number and trigger IsLocalSupplier detection
            GSTNumber = SelectedSupplier.GSTIN
            ' Each assignment goes through its setter, so the values are uppercased. The Pin
            ' setter may start a PIN lookup that later replaces Post, District and State.
            SupplierName = SelectedSupplier.Name
            Address1 = SelectedSupplier.Address1
            Address2 = SelectedSupplier.Address2
            ' Nothing PIN, post, district and state values become "" before the setters run.
            Pin = If(SelectedSupplier.Pin, "")
            Post = If(SelectedSupplier.Post, "")
            District = If(SelectedSupplier.District, "")
            State = If(SelectedSupplier.State, "")
            AddressLine1 = If(SelectedSupplier.Address1, "")
            AddressLine2 = If(SelectedSupplier.Address2, "")
            ' The supplier's own PAN is used when present. Otherwise it is the ten characters
            ' after the two-digit state prefix of a GSTIN at least 12 characters long, so
            ' "29ABCDE1234F1Z5" gives "ABCDE1234F". A shorter GSTIN gives "".
            PAN = If(Not String.IsNullOrEmpty(SelectedSupplier.PAN), SelectedSupplier.PAN, If(
                    Not String.IsNullOrEmpty(SelectedSupplier.GSTIN) AndAlso SelectedSupplier.GSTIN.Trim().Length >= 12, SelectedSupplier.GSTIN.Trim().Substring(2, 10), ""))
            ' An empty supplier mobile leaves whatever number is already on the form.
            If Not String.IsNullOrEmpty(SelectedSupplier.Mobile) Then
                ' Written to the field rather than the setter. The setter would search suppliers
                ' by this number and could overwrite the fields just copied.
                _mobile = SelectedSupplier.Mobile
                OnPropertyChanged("Mobile")
            End If
            ' The bill number may already be filled in when the supplier is picked, so the
            ' duplicate check runs here too.
            CheckDuplicateBillAndSupplierWarning()
            MetalBalance = 0
            FineBalance = 0
            MetalBalanceText = ""
            FineBalanceText = ""

            ' Trigger footer and label updates for LocalSupplier status change
            RecalculateDependentTotals()
            ' The TDS label and tooltip depend on the supplier's rate and threshold, which
            ' RecalculateDependentTotals does not raise itself.
            OnPropertyChanged("TDSLabel")
            OnPropertyChanged("TDSToolTip")
        Else
            ' Clearing GSTNumber makes the supplier local again and rebuilds the GST.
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
            ' Mobile is cleared through its setter here. A blank value returns before any supplier
            ' lookup.
            Mobile = ""
            MetalBalance = 0
            FineBalance = 0
            MetalBalanceText = ""
            FineBalanceText = ""

            ' Trigger footer and label updates for LocalSupplier status change
            RecalculateDependentTotals()
            OnPropertyChanged("TDSLabel")
            OnPropertyChanged("TDSToolTip")
        End If
    End Sub

    ''' <summary>
    ''' Returns the form to a blank entry for the current mode. It clears the header fields, picks
    ''' the default category, sets Fixed mode and a zero rate, sets a generated or empty bill
    ''' number, clears the lock flags and the duplicate-warning memory, and leaves exactly one blank
    ''' purchase row and one blank service row.
    ''' </summary>
    Private Sub ResetForm()
        IRNumber = ""
        TransactionDate = DateTime.Today
        BillDate = DateTime.Today
        ' Clearing the supplier first also clears its address, GST and mobile fields. The explicit
        ' clears below then cover details typed in by hand.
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
        ' Cleared before the category is set, so LoadBillPurities, run from the category settings,
        ' picks the first bill purity for the new category.
        BillPurity = ""
        ' Goes through the TDS setter, which writes TotalAmount and NetAmount again. UpdateTotals
        ' at the end recomputes everything anyway.
        TDSAmount = 0 ' Reset TDS/TCS Amount

        ' Reset Transaction Type and Category based on purchase mode
        If IsOldPurchaseOnly Then
            ' Old purchases default to receipt type "None" and to the first allowed category. When
            ' no category loaded, "OLD GOLD" is used.
            ReceiptType = "None"
            If ItemsList IsNot Nothing AndAlso ItemsList.Count > 0 Then
                BillCategory = ItemsList(0)
            Else
                ' Fallback when the items list is not loaded
                BillCategory = "OLD GOLD"
            End If
        Else
            ' Normal purchases start as "Tax Invoice" in the "GOLD JEWELLERY" category.
            ' UpdateBillModesAndReceiptTypes may still swap the receipt type if the category does
            ' not offer it.
            ReceiptType = "Tax Invoice"
            ' The category must be set before BillMode. The category settings rebuild
            ' BillModesList, and the Fixed default below is then applied to that list.
            BillCategory = "GOLD JEWELLERY"
        End If

        ' Reset Fixed mode as default on clear/new entry
        BillMode = "Fixed"
        ' Reset Rate
        BillRate = 0
        ' Old purchases get a generated number right away (the category setter may already have
        ' set one). Normal purchases start empty because the supplier's bill number is typed in.
        BillInvoiceNo = If(IsOldPurchaseOnly, GenerateOldGoldBillNo(BillDate, BranchHelper.GetCurrentBranchId()), "")
        Remarks = ""

        MetalBalance = 0
        FineBalance = 0
        MetalBalanceText = ""
        FineBalanceText = ""

        ' A zero id marks the next save as a new record and lets category changes generate bill
        ' numbers again.
        CurrentPurchaseId = 0
        _lastWarnedBillNo = ""
        _lastWarnedSupplierId = ""

        ' Both totals flags are cleared so the next UpdateTotals computes TotalAmount, RoundOff
        ' and NetAmount itself.
        _isUserManualTotals = False
        _isManualRoundOff = False

        ' The rows are cleared only after the category and bill settings are final, so the new
        ' blank row picks up the current purity, description and rate.
        PurchaseRows.Clear()
        ServiceRows.Clear()

        ' AddServiceRow always adds here because the collection was just emptied.
        AddPurchaseRow()
        AddServiceRow()

        ' UpdateTotals brings every total back to the figures for a blank form, which are normally
        ' all zero.
        UpdateTotals()
    End Sub

#End Region

    ''' <summary>
    ''' Loads a saved normal purchase by id: header, supplier, bill settings, rows and services. The
    ''' totals saved with it then override the recalculated ones. _isRecalling is held True for the
    ''' whole load, and setters skip row repricing, mode reconciliation and duplicate warnings while
    ''' it is. Ids of zero or less are ignored.
    ''' </summary>
    Public Sub LoadPurchaseForEdit(purchaseId As Long)
        If purchaseId <= 0 Then Return

        ' The flag is set before the id, and the Finally always clears it, even when the load
        ' fails.
        _isRecalling = True
        CurrentPurchaseId = purchaseId
        Try
            ' 1. Execute SP
            Dim p = New With {.PurchaseId = purchaseId}
            ' The result is expected to hold the header in table 0, rows in table 1 and services
            ' in table 2.
            Dim ds As DataSet = DBHelper.ExecuteOldPurGeneralDataSet("GET_PURCHASE_BY_ID", p)

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                ' Only the first header row is read. A missing header leaves the form as it was,
                ' apart from CurrentPurchaseId.
                Dim hdr As DataRow = ds.Tables(0).Rows(0)

                ' Header
                Dim supId As String = If(hdr.Table.Columns.Contains("SupplierId") AndAlso Not IsDBNull(hdr("SupplierId")), hdr("SupplierId").ToString(), "")
                ' Every header column is optional. A missing column or a DBNull value gives "" or
                ' Nothing, so older result shapes still load.
                Dim supBranchId As Integer? = If(hdr.Table.Columns.Contains("SupBranchId") AndAlso Not IsDBNull(hdr("SupBranchId")), Convert.ToInt32(hdr("SupBranchId")), CType(Nothing, Integer?))
                Dim supName As String = If(hdr.Table.Columns.Contains("AcName") AndAlso Not IsDBNull(hdr("AcName")), hdr("AcName").ToString(), "")
                Dim supEmail As String = If(hdr.Table.Columns.Contains("Email") AndAlso Not IsDBNull(hdr("Email")), hdr("Email").ToString(), "")
                Dim gstin As String = If(hdr.Table.Columns.Contains("GSTIN") AndAlso Not IsDBNull(hdr("GSTIN")), hdr("GSTIN").ToString(), "")
                Dim supAddress1 As String = If(hdr.Table.Columns.Contains("Address1") AndAlso Not IsDBNull(hdr("Address1")), hdr("Address1").ToString(), "")
                Dim supAddress2 As String = If(hdr.Table.Columns.Contains("Address2") AndAlso Not IsDBNull(hdr("Address2")), hdr("Address2").ToString(), "")
                Dim address3 As String = If(hdr.Table.Columns.Contains("Address3") AndAlso Not IsDBNull(hdr("Address3")), hdr("Address3").ToString(), "")
                Dim supPost As String = If(hdr.Table.Columns.Contains("Post") AndAlso Not IsDBNull(hdr("Post")), hdr("Post").ToString(), "")
                Dim supPin As String = If(hdr.Table.Columns.Contains("Pin") AndAlso Not IsDBNull(hdr("Pin")), hdr("Pin").ToString(), "")
                Dim supDistrict As String = If(hdr.Table.Columns.Contains("District") AndAlso Not IsDBNull(hdr("District")), hdr("District").ToString(), "")
                Dim supState As String = If(hdr.Table.Columns.Contains("State") AndAlso Not IsDBNull(hdr("State")), hdr("State").ToString(), "")
                Dim stateCode As String = If(hdr.Table.Columns.Contains("StateCode") AndAlso Not IsDBNull(hdr("StateCode")), hdr("StateCode").ToString(), "")

                ' The saved supplier is looked up in the displayed list by exact AcCode. A
                ' supplier not shown there is rebuilt from the header, with TDS threshold and
                ' percent both 0.
                Dim matchedSupplier = SuppliersList?.FirstOrDefault(Function(s) s.AcCode = supId)
                If matchedSupplier Is Nothing Then
                    matchedSupplier = New SupplierItem(supId, supBranchId, supName, supEmail, "", gstin,
                                                        supAddress1, supAddress2, address3, supPost, supPin,
                                                        supDistrict, supState, stateCode, 0D, 0D, "")
                End If
                ' Selecting through the setter fills the address, GSTIN, local/interstate state
                ' and TDS from this supplier.
                SelectedSupplier = matchedSupplier

                ' Set through the setter, so it is uppercased. The duplicate check is skipped
                ' because _isRecalling is True.
                BillInvoiceNo = If(hdr.Table.Columns.Contains("BillInvoiceNo") AndAlso Not IsDBNull(hdr("BillInvoiceNo")), hdr("BillInvoiceNo").ToString(), "")

                If hdr.Table.Columns.Contains("BillDate") AndAlso Not IsDBNull(hdr("BillDate")) Then
                    ' TransactionDate is copied from the bill date. In normal mode the two are
                    ' otherwise independent.
                    BillDate = Convert.ToDateTime(hdr("BillDate"))
                    TransactionDate = BillDate
                End If

                ' Missing header values default to "GOLD JEWELLERY", "Fixed", "Tax Invoice", a
                ' zero rate and an empty purity, the same as a new normal purchase.
                Dim hdrBillCategory As String = If(hdr.Table.Columns.Contains("BillCategory") AndAlso Not IsDBNull(hdr("BillCategory")), hdr("BillCategory").ToString(), "GOLD JEWELLERY")
                Dim hdrBillMode As String = If(hdr.Table.Columns.Contains("BillMode") AndAlso Not IsDBNull(hdr("BillMode")), hdr("BillMode").ToString(), "Fixed")
                Dim hdrReceiptType As String = If(hdr.Table.Columns.Contains("ReceiptType") AndAlso Not IsDBNull(hdr("ReceiptType")), hdr("ReceiptType").ToString(), "Tax Invoice")
                Dim hdrBillRate As Decimal = If(hdr.Table.Columns.Contains("BillRate") AndAlso Not IsDBNull(hdr("BillRate")), Convert.ToDecimal(hdr("BillRate")), 0D)
                Dim hdrBillPurity As String = If(hdr.Table.Columns.Contains("BillPurity") AndAlso Not IsDBNull(hdr("BillPurity")), hdr("BillPurity").ToString(), "")

                ' The category setter runs the category settings even during a recall. That
                ' rebuilds BillModesList and ReceiptTypesList, which the saved mode and type are
                ' matched against next.
                BillCategory = hdrBillCategory

                ' Matched ignoring case, so a stored "FIXED" becomes the list's "Fixed" and the
                ' combo box can select it.
                Dim matchedMode = BillModesList.FirstOrDefault(Function(m) String.Equals(m, hdrBillMode, StringComparison.OrdinalIgnoreCase))
                ' When the list does not offer the stored mode, "Unfixed" (any case) is kept as
                ' "Unfixed" and anything else becomes "Fixed". The field is written directly, so
                ' the rows are not repriced.
                _billMode = If(matchedMode IsNot Nothing, matchedMode, If(String.Equals(hdrBillMode, "Unfixed", StringComparison.OrdinalIgnoreCase), "Unfixed", "Fixed"))
                OnPropertyChanged("BillMode")
                OnPropertyChanged("IsFixedBillMode")
                OnPropertyChanged("IsBillRateVisible")

                Dim matchedReceipt = ReceiptTypesList.FirstOrDefault(Function(r) String.Equals(r, hdrReceiptType, StringComparison.OrdinalIgnoreCase))
                ' A saved receipt type the list does not offer is still kept as stored. Only a
                ' blank value becomes "Tax Invoice". The field is written directly, so the
                ' normal-mode "Bill of Supply" rewrite is skipped.
                _receiptType = If(matchedReceipt IsNot Nothing, matchedReceipt, If(String.IsNullOrWhiteSpace(hdrReceiptType), "Tax Invoice", hdrReceiptType))
                OnPropertyChanged("ReceiptType")

                ' During a recall these setters only store the values. The loops that push rate
                ' and purity into rows are skipped, so the rows keep their saved figures.
                BillRate = hdrBillRate
                BillPurity = hdrBillPurity

                Dim hdrRemarks As String = ""
                If hdr.Table.Columns.Contains("Remarks") AndAlso Not IsDBNull(hdr("Remarks")) Then
                    hdrRemarks = hdr("Remarks").ToString()
                End If
                Me.Remarks = hdrRemarks

                ' 3. Rows
                PurchaseRows.Clear()
                ' The rows table is optional. Without it, the grid is left with a single blank
                ' row.
                If ds.Tables.Count > 1 Then
                    For Each rowData As DataRow In ds.Tables(1).Rows
                        Dim pRow As New PurchaseRowViewModel(Me)
                        ' A missing SlNo is numbered by position, so serial numbers still run from
                        ' 1.
                        Dim sNo As Integer = If(rowData.Table.Columns.Contains("SlNo") AndAlso Not IsDBNull(rowData("SlNo")), Convert.ToInt32(rowData("SlNo")), PurchaseRows.Count + 1)
                        Dim desc As String = If(rowData.Table.Columns.Contains("Description") AndAlso Not IsDBNull(rowData("Description")), rowData("Description").ToString(), "")
                        Dim unit As Integer = If(rowData.Table.Columns.Contains("Unit") AndAlso Not IsDBNull(rowData("Unit")), Convert.ToInt32(rowData("Unit")), 1)
                        Dim grwt As Decimal = If(rowData.Table.Columns.Contains("Grwt") AndAlso Not IsDBNull(rowData("Grwt")), Convert.ToDecimal(rowData("Grwt")), 0D)
                        Dim stwt As Decimal = If(rowData.Table.Columns.Contains("Stwt") AndAlso Not IsDBNull(rowData("Stwt")), Convert.ToDecimal(rowData("Stwt")), 0D)
                        Dim dwt As Decimal = If(rowData.Table.Columns.Contains("Dwt") AndAlso Not IsDBNull(rowData("Dwt")), Convert.ToDecimal(rowData("Dwt")), 0D)
                        Dim adwt As Decimal = If(rowData.Table.Columns.Contains("Adwt") AndAlso Not IsDBNull(rowData("Adwt")), Convert.ToDecimal(rowData("Adwt")), 0D)
                        Dim ntwt As Decimal = If(rowData.Table.Columns.Contains("Ntwt") AndAlso Not IsDBNull(rowData("Ntwt")), Convert.ToDecimal(rowData("Ntwt")), 0D)
                        Dim rate As Decimal = If(rowData.Table.Columns.Contains("Rate") AndAlso Not IsDBNull(rowData("Rate")), Convert.ToDecimal(rowData("Rate")), 0D)
                        Dim purity As String = If(rowData.Table.Columns.Contains("Purity") AndAlso Not IsDBNull(rowData("Purity")), rowData("Purity").ToString(), "")
                        Dim touch As Decimal = If(rowData.Table.Columns.Contains("Touch") AndAlso Not IsDBNull(rowData("Touch")), Convert.ToDecimal(rowData("Touch")), 0D)
                        Dim pure As Decimal = If(rowData.Table.Columns.Contains("Pure") AndAlso Not IsDBNull(rowData("Pure")), Convert.ToDecimal(rowData("Pure")), 0D)
                        Dim schg As Decimal = If(rowData.Table.Columns.Contains("Schg") AndAlso Not IsDBNull(rowData("Schg")), Convert.ToDecimal(rowData("Schg")), 0D)
                        Dim dchg As Decimal = If(rowData.Table.Columns.Contains("Dchg") AndAlso Not IsDBNull(rowData("Dchg")), Convert.ToDecimal(rowData("Dchg")), 0D)
                        Dim achg As Decimal = If(rowData.Table.Columns.Contains("Achg") AndAlso Not IsDBNull(rowData("Achg")), Convert.ToDecimal(rowData("Achg")), 0D)
                        Dim mchg As Decimal = If(rowData.Table.Columns.Contains("Mchg") AndAlso Not IsDBNull(rowData("Mchg")), Convert.ToDecimal(rowData("Mchg")), 0D)
                        Dim mtlCost As Decimal = If(rowData.Table.Columns.Contains("MtlCost") AndAlso Not IsDBNull(rowData("MtlCost")), Convert.ToDecimal(rowData("MtlCost")), 0D)
                        Dim rowAmount As Decimal = If(rowData.Table.Columns.Contains("RowAmount") AndAlso Not IsDBNull(rowData("RowAmount")), Convert.ToDecimal(rowData("RowAmount")), 0D)

                        ' LoadFromDatabase takes the saved weights, rate, purity and charges in
                        ' this fixed order, so the column mapping here must match the row's
                        ' parameter list.
                        pRow.LoadFromDatabase(sNo, desc, unit, grwt, stwt, dwt, adwt, ntwt, rate, purity, touch,
                                            pure, schg, dchg, achg, mchg, mtlCost, rowAmount)
                        PurchaseRows.Add(pRow)
                    Next
                End If
                ' An empty saved row list still leaves one row to edit.
                If PurchaseRows.Count = 0 Then
                    AddPurchaseRow()
                End If

                ' 4. Services
                ServiceRows.Clear()
                ' Services are rebuilt from table 2. When none were saved, one blank row is added.
                If ds.Tables.Count > 2 Then
                    For Each sData As DataRow In ds.Tables(2).Rows
                        Dim sRow As New ServiceRowViewModel(Me)
                        Dim serviceName As String = If(sData.Table.Columns.Contains("ServiceName") AndAlso Not IsDBNull(sData("ServiceName")), sData("ServiceName").ToString(), "")
                        Dim billNo As String = If(sData.Table.Columns.Contains("ServiceBillNo") AndAlso Not IsDBNull(sData("ServiceBillNo")), sData("ServiceBillNo").ToString(), "")
                        Dim value As Decimal = If(sData.Table.Columns.Contains("ServiceValue") AndAlso Not IsDBNull(sData("ServiceValue")), Convert.ToDecimal(sData("ServiceValue")), 0D)

                        ' Read individual GST percentages saved in DB
                        Dim svcCgstPer As Decimal = If(sData.Table.Columns.Contains("CGSTPer") AndAlso Not IsDBNull(sData("CGSTPer")), Convert.ToDecimal(sData("CGSTPer")), 0D)
                        Dim svcSgstPer As Decimal = If(sData.Table.Columns.Contains("SGSTPer") AndAlso Not IsDBNull(sData("SGSTPer")), Convert.ToDecimal(sData("SGSTPer")), 0D)
                        Dim svcIgstPer As Decimal = If(sData.Table.Columns.Contains("IGSTPer") AndAlso Not IsDBNull(sData("IGSTPer")), Convert.ToDecimal(sData("IGSTPer")), 0D)
                        ' A saved IGST rate means an interstate bill and is used as the row's full
                        ' rate. Otherwise CGST% plus SGST% gives the full rate, so 9 plus 9 gives
                        ' 18.
                        Dim gstPer As Decimal = If(svcIgstPer > 0D, svcIgstPer, svcCgstPer + svcSgstPer)

                        ' Read historical total GST amounts saved in DB
                        Dim cgstAmt As Decimal = If(sData.Table.Columns.Contains("CGSTAmount") AndAlso Not IsDBNull(sData("CGSTAmount")), Convert.ToDecimal(sData("CGSTAmount")), 0D)
                        Dim sgstAmt As Decimal = If(sData.Table.Columns.Contains("SGSTAmount") AndAlso Not IsDBNull(sData("SGSTAmount")), Convert.ToDecimal(sData("SGSTAmount")), 0D)
                        Dim igstAmt As Decimal = If(sData.Table.Columns.Contains("IGSTAmount") AndAlso Not IsDBNull(sData("IGSTAmount")), Convert.ToDecimal(sData("IGSTAmount")), 0D)

                        ' If historical IGST was saved in database, split it equally between local/interstate VM fields, 
                        ' otherwise use separate CGST/SGST amounts
                        Dim vmCgstAmt As Decimal = If(igstAmt > 0D, Math.Round(igstAmt / 2D, 2), cgstAmt)
                        Dim vmSgstAmt As Decimal = If(igstAmt > 0D, Math.Round(igstAmt / 2D, 2), sgstAmt)

                        Dim rdof As Decimal = If(sData.Table.Columns.Contains("Rdof") AndAlso Not IsDBNull(sData("Rdof")), Convert.ToDecimal(sData("Rdof")), 0D)
                        ' Read service HSN code from database
                        Dim hsnCode As String = If(sData.Table.Columns.Contains("HSN") AndAlso Not IsDBNull(sData("HSN")), sData("HSN").ToString().Trim(), "")
                        ' The saved service amounts are passed in as they are, rather than
                        ' recomputed from the rate.
                        sRow.LoadFromDatabase(serviceName, billNo, value, gstPer, vmCgstAmt, vmSgstAmt, rdof, hsnCode)
                        ServiceRows.Add(sRow)
                    Next
                End If

                If ServiceRows.Count = 0 Then
                    AddServiceRow()
                End If

                ' Runs with _isRecalling True, so a totals lock is kept. The totals computed here
                ' are then replaced by the saved figures below when the record has them.
                UpdateTotals()

                ' Extract saved total values from the header table
                Dim savedRoundOff As Decimal = If(hdr.Table.Columns.Contains("RoundOff") AndAlso Not IsDBNull(hdr("RoundOff")), Convert.ToDecimal(hdr("RoundOff")), 0D)
                ' Saved totals that are missing or DBNull read as 0. Zero is treated as "not
                ' saved" in the checks below.
                Dim savedNetAmount As Decimal = If(hdr.Table.Columns.Contains("NetAmount") AndAlso Not IsDBNull(hdr("NetAmount")), Convert.ToDecimal(hdr("NetAmount")), 0D)
                Dim savedTdsAmount As Decimal = If(hdr.Table.Columns.Contains("TdsAmount") AndAlso Not IsDBNull(hdr("TdsAmount")), Convert.ToDecimal(hdr("TdsAmount")), 0D)
                Dim savedTaxableValue As Decimal = If(hdr.Table.Columns.Contains("TaxableValue") AndAlso Not IsDBNull(hdr("TaxableValue")), Convert.ToDecimal(hdr("TaxableValue")), 0D)
                Dim savedTotalAmount As Decimal = If(hdr.Table.Columns.Contains("TotalAmount") AndAlso Not IsDBNull(hdr("TotalAmount")), Convert.ToDecimal(hdr("TotalAmount")), 0D)
                Dim savedTotCgst As Decimal = If(hdr.Table.Columns.Contains("TotCgst") AndAlso Not IsDBNull(hdr("TotCgst")), Convert.ToDecimal(hdr("TotCgst")), 0D)
                Dim savedTotSgst As Decimal = If(hdr.Table.Columns.Contains("TotSgst") AndAlso Not IsDBNull(hdr("TotSgst")), Convert.ToDecimal(hdr("TotSgst")), 0D)
                Dim savedTotIgst As Decimal = If(hdr.Table.Columns.Contains("TotIgst") AndAlso Not IsDBNull(hdr("TotIgst")), Convert.ToDecimal(hdr("TotIgst")), 0D)
                Dim savedTotalValue As Decimal = If(hdr.Table.Columns.Contains("TotalValue") AndAlso Not IsDBNull(hdr("TotalValue")), Convert.ToDecimal(hdr("TotalValue")), 0D)

                ' Assign historical values to backing fields and suppress GST recalculation
                If savedTaxableValue > 0D Then
                    ' A positive saved taxable value means the record has its full summary. The
                    ' backing fields are set directly so no setter cascade can change them.
                    _taxableValue = savedTaxableValue
                    _cgstAmount = savedTotCgst
                    _sgstAmount = savedTotSgst
                    _igstAmount = savedTotIgst
                    _tdsAmount = savedTdsAmount
                    ' A missing saved total value is rebuilt as taxable value plus the three GST
                    ' amounts, for example 100,000 + 1,500 + 1,500 = 103,000.
                    If savedTotalValue > 0D Then
                        _totalValue = savedTotalValue
                    Else
                        _totalValue = _taxableValue + _cgstAmount + _sgstAmount + _igstAmount
                    End If
                    ' A missing saved total amount is rebuilt as total value minus TDS.
                    If savedTotalAmount > 0D Then
                        _totalAmount = savedTotalAmount
                    Else
                        _totalAmount = _totalValue - _tdsAmount
                    End If
                    _roundOff = savedRoundOff
                    ' A non-zero saved round-off turns on manual round-off. A zero one leaves
                    ' automatic rounding on for later edits.
                    _isManualRoundOff = (savedRoundOff <> 0D)
                    ' A missing net amount is rebuilt as total amount plus round-off, so
                    ' 102,899.60 with 0.40 gives 102,900.
                    If savedNetAmount > 0D Then
                        _netAmount = savedNetAmount
                    Else
                        _netAmount = _totalAmount + _roundOff
                    End If
                    ' The loaded totals are locked so RecalculateDependentTotals keeps TotalAmount
                    ' and NetAmount. The next row edit outside a recall clears the lock and
                    ' recomputes them.
                    _isUserManualTotals = True

                    ' Fire property-changed notifications so the grid total binding updates on screen
                    OnPropertyChanged("TaxableValue")
                    OnPropertyChanged("CGSTAmount")
                    OnPropertyChanged("SGSTAmount")
                    OnPropertyChanged("IGSTAmount")
                    OnPropertyChanged("TotalValue")
                    OnPropertyChanged("TDSAmount")
                    OnPropertyChanged("TotalAmount")
                    OnPropertyChanged("RoundOff")
                    OnPropertyChanged("NetAmount")
                Else
                    ' Older records may not have saved the bill summary totals
                    If savedRoundOff <> 0D Then RoundOff = savedRoundOff
                    ' For records without a saved taxable value, each saved total goes through its
                    ' setter and cascades. Once RoundOff or NetAmount has set manual round-off,
                    ' the later TDS and TotalAmount assignments keep RoundOff and recompute
                    ' NetAmount from it.
                    If savedNetAmount > 0D Then NetAmount = savedNetAmount
                    If savedTdsAmount > 0D Then TDSAmount = savedTdsAmount
                    If savedTotalAmount > 0D Then TotalAmount = savedTotalAmount
                End If

            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading purchase details for edit: " & ex.Message, MsgBoxStyle.Critical, "Edit Error")
        Finally
            ' Clearing the flag in Finally makes later edits behave normally again even after a
            ' failed load.
            _isRecalling = False
        End Try
    End Sub


    ''' <summary>
    ''' Opens a record from a typed reference. It first looks the text up as a purchase bill or
    ''' invoice number, then tries it as a numeric purchase id. If neither finds a normal purchase,
    ''' it loads the text as an old-purchase bill number.
    ''' </summary>
    Public Sub LoadPurchaseForEdit(invoiceNo As String)
        ' Blank or whitespace input is ignored.
        If String.IsNullOrWhiteSpace(invoiceNo) Then Return

        _isRecalling = True
        Try
            ' 1. Execute SP via string overload - lookup by BillInvoiceNo
            Dim ds As DataSet = DBHelper.ExecuteOldPurGeneralDataSet("GET_PURCHASE_BY_ID", New With {.PurchaseId = 0L, .BillInvoiceNo = invoiceNo.Trim(), .Tid = invoiceNo.Trim()})
            
            ' A header row here means the reference matched a normal purchase. Its PurchaseId
            ' column must be present.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim hdr As DataRow = ds.Tables(0).Rows(0)
                Dim purchaseId As Long = Convert.ToInt64(hdr("PurchaseId"))
                ' The flag is cleared before handing over. The id overload sets and clears it
                ' itself, and its Finally must not be followed by a stale True.
                _isRecalling = False
                LoadPurchaseForEdit(purchaseId)
                Return
            End If
            
            ' If ID lookup fallback didn't find it, try parsing as numeric ID explicitly
            Dim tryId As Long = 0
            ' Text such as "1542" may be a purchase id rather than a bill number. It is checked by
            ' id before falling back to old purchases.
            If Long.TryParse(invoiceNo.Trim(), tryId) Then
                If tryId > 0 Then
                    ' This lookup only confirms that the id exists. The id overload then runs the
                    ' same query again and loads the record.
                    Dim ds2 As DataSet = DBHelper.ExecuteOldPurGeneralDataSet("GET_PURCHASE_BY_ID", New With {.PurchaseId = tryId})
                    If ds2 IsNot Nothing AndAlso ds2.Tables.Count > 0 AndAlso ds2.Tables(0).Rows.Count > 0 Then
                        _isRecalling = False
                        LoadPurchaseForEdit(tryId)
                        Return
                    End If
                End If
            End If
            
            ' If the record was not found as a purchase, fall back to loading it as an Old Purchase
            _isRecalling = False
            ' RecallOldPurchaseData shows its own error message and handles its own flag. This
            ' method's Finally then clears the flag once more.
            RecallOldPurchaseData(invoiceNo)
            
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading purchase: " & ex.Message, MsgBoxStyle.Critical, "Recall Error")
        Finally
            _isRecalling = False
        End Try
    End Sub

    ''' <summary>
    ''' Loads an existing Old Purchase for editing
    ''' by its BillInvoiceNo and populates the purchase entry form fields.
    ''' </summary>
    Public Sub LoadOldPurchaseForEdit(invoiceNo As String)
        ' Delegates directly, so edit-opening and plain recall of an old purchase behave the same.
        RecallOldPurchaseData(invoiceNo)
    End Sub

    ''' <summary>
    ''' Loads an existing Old Purchase by invoice number and populates form fields.
    ''' </summary>
    Public Sub RecallOldPurchaseData(invoiceNo As String)
        ' Loads an old purchase by bill number into the form. It reads customer contact fields,
        ' bill date, remarks and rows, rebuilds the totals, and then applies the saved TotalAmount
        ' and NetAmount. CurrentPurchaseId and BillCategory are not changed. Blank input is
        ' ignored.
        If String.IsNullOrWhiteSpace(invoiceNo) Then Return

        ' Recall mode keeps setters from repricing rows or showing warnings while the fields load.
        _isRecalling = True
        Try
            Dim p = New With {.Tid = invoiceNo}
            ' The bill number is sent as the Tid parameter. The result is read as the header in
            ' table 0 and rows in table 1.
            Dim ds As DataSet = DBHelper.ExecuteOldPurGeneralDataSet("GET_OLD_PURCHASE", p)

            Dim opTotalAmount As Decimal = 0
            Dim opNetAmount As Decimal = 0

            ' With no header row, nothing on the form changes.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim hdr As DataRow = ds.Tables(0).Rows(0)

                ' Header totals
                SupplierName = If(hdr.Table.Columns.Contains("CustomerName") AndAlso Not IsDBNull(hdr("CustomerName")), hdr("CustomerName").ToString(), "")
                ' Mobile goes through its setter, so a number that matches a loaded supplier can
                ' replace the name and address fields with that supplier's details.
                Mobile = If(hdr.Table.Columns.Contains("Mobile") AndAlso Not IsDBNull(hdr("Mobile")), hdr("Mobile").ToString(), "")
                Address1 = If(hdr.Table.Columns.Contains("Address1") AndAlso Not IsDBNull(hdr("Address1")), hdr("Address1").ToString(), "")
                Address2 = If(hdr.Table.Columns.Contains("Address2") AndAlso Not IsDBNull(hdr("Address2")), hdr("Address2").ToString(), "")
                ' A six-digit PIN set here starts a lookup. When it finishes, it can overwrite the
                ' Post, District and State loaded on the next lines.
                Pin = If(hdr.Table.Columns.Contains("Pin") AndAlso Not IsDBNull(hdr("Pin")), hdr("Pin").ToString(), "")
                Post = If(hdr.Table.Columns.Contains("Post") AndAlso Not IsDBNull(hdr("Post")), hdr("Post").ToString(), "")
                District = If(hdr.Table.Columns.Contains("District") AndAlso Not IsDBNull(hdr("District")), hdr("District").ToString(), "")
                State = If(hdr.Table.Columns.Contains("State") AndAlso Not IsDBNull(hdr("State")), hdr("State").ToString(), "")

                ' The bill number is the lookup text, uppercased by the setter, rather than a
                ' value read from the header.
                BillInvoiceNo = invoiceNo

                If hdr.Table.Columns.Contains("BillDate") AndAlso Not IsDBNull(hdr("BillDate")) Then
                    BillDate = Convert.ToDateTime(hdr("BillDate"))
                    TransactionDate = BillDate
                End If

                ' These saved totals are kept aside and applied only after UpdateTotals, which
                ' would otherwise overwrite them.
                If hdr.Table.Columns.Contains("TotalAmount") AndAlso Not IsDBNull(hdr("TotalAmount")) Then
                    opTotalAmount = Convert.ToDecimal(hdr("TotalAmount"))
                End If
                If hdr.Table.Columns.Contains("NetAmount") AndAlso Not IsDBNull(hdr("NetAmount")) Then
                    opNetAmount = Convert.ToDecimal(hdr("NetAmount"))
                End If
                If hdr.Table.Columns.Contains("Remarks") AndAlso Not IsDBNull(hdr("Remarks")) Then
                    Remarks = hdr("Remarks").ToString()
                End If

                ' Rows
                PurchaseRows.Clear()
                ' Old purchase rows have no serial number column, so they are numbered 1, 2, 3 in
                ' result order.
                If ds.Tables.Count > 1 Then
                    Dim slNo As Integer = 1
                    For Each rowData As DataRow In ds.Tables(1).Rows
                        Dim pRow As New PurchaseRowViewModel(Me)
                        ' An item with a missing or DBNull name becomes "OLD GOLD".
                        Dim itemName As String = If(rowData.Table.Columns.Contains("ItemName") AndAlso Not IsDBNull(rowData("ItemName")), rowData("ItemName").ToString(), "OLD GOLD")
                        Dim grwt As Decimal = If(rowData.Table.Columns.Contains("Grwt") AndAlso Not IsDBNull(rowData("Grwt")), Convert.ToDecimal(rowData("Grwt")), 0D)
                        Dim stwt As Decimal = If(rowData.Table.Columns.Contains("Stwt") AndAlso Not IsDBNull(rowData("Stwt")), Convert.ToDecimal(rowData("Stwt")), 0D)
                        Dim dipwt As Decimal = If(rowData.Table.Columns.Contains("Dipwt") AndAlso Not IsDBNull(rowData("Dipwt")), Convert.ToDecimal(rowData("Dipwt")), 0D)
                        Dim ntwt As Decimal = If(rowData.Table.Columns.Contains("Ntwt") AndAlso Not IsDBNull(rowData("Ntwt")), Convert.ToDecimal(rowData("Ntwt")), 0D)
                        Dim purity As String = If(rowData.Table.Columns.Contains("Purity") AndAlso Not IsDBNull(rowData("Purity")), rowData("Purity").ToString(), "")
                        ' XrfValue is passed in the slot the normal-purchase load uses for Touch.
                        Dim xrfValue As Decimal = If(rowData.Table.Columns.Contains("XrfValue") AndAlso Not IsDBNull(rowData("XrfValue")), Convert.ToDecimal(rowData("XrfValue")), 0D)
                        Dim rate As Decimal = If(rowData.Table.Columns.Contains("Rate") AndAlso Not IsDBNull(rowData("Rate")), Convert.ToDecimal(rowData("Rate")), 0D)
                        Dim schg As Decimal = If(rowData.Table.Columns.Contains("Schg") AndAlso Not IsDBNull(rowData("Schg")), Convert.ToDecimal(rowData("Schg")), 0D)
                        Dim dchg As Decimal = If(rowData.Table.Columns.Contains("Dchg") AndAlso Not IsDBNull(rowData("Dchg")), Convert.ToDecimal(rowData("Dchg")), 0D)
                        Dim rowAmount As Decimal = If(rowData.Table.Columns.Contains("Amount") AndAlso Not IsDBNull(rowData("Amount")), Convert.ToDecimal(rowData("Amount")), 0D)

                        Dim mtlCost As Decimal = 0D
                        
                        Dim achg As Decimal = 0D
                        Dim mchg As Decimal = 0D

                        ' Metal cost is the row amount minus the two charges, floored at zero. An
                        ' amount of 50,000 with charges of 1,000 and 2,000 gives 47,000. An amount
                        ' of 500 with a charge of 800 gives 0.
                        mtlCost = Math.Max(0D, rowAmount - schg - dchg)

                        ' Unit is always 1. Dwt, Adwt and Pure are loaded as 0 because old
                        ' purchase rows do not store them.
                        pRow.LoadFromDatabase(slNo, itemName, 1, grwt, stwt, 0D, 0D, ntwt, rate, purity, xrfValue, 0D, schg, dchg, achg, mchg, mtlCost, rowAmount)
                        ' Dipwt is set after loading because LoadFromDatabase has no parameter for
                        ' it.
                        pRow.Dipwt = dipwt
                        PurchaseRows.Add(pRow)
                        slNo += 1
                    Next
                End If
                If PurchaseRows.Count = 0 Then
                    ' A plain new row is added here, without the purity, category and rate
                    ' defaults AddPurchaseRow would apply.
                    Dim emptyRow As New PurchaseRowViewModel(Me)
                    PurchaseRows.Add(emptyRow)
                End If

                ' Runs in recall mode, so the totals lock is not cleared.
                UpdateTotals()

                ' Restore user-entered and locally calculated values to the form controls after UpdateTotals runs
                _isUserManualTotals = True
                ' Both flags are set before assigning, so the saved values survive. TotalAmount
                ' then derives NetAmount from the current RoundOff, and a saved NetAmount
                ' re-derives RoundOff. A total of 10,000.40 with net 10,000 gives RoundOff -0.40.
                _isManualRoundOff = True
                If opTotalAmount > 0 Then TotalAmount = opTotalAmount
                If opNetAmount > 0 Then NetAmount = opNetAmount
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading Old Purchase for edit: " & ex.Message, MsgBoxStyle.Critical, "Recall Error")
        Finally
            ' Always cleared, so later user edits run their usual side effects again.
            _isRecalling = False
        End Try
    End Sub

    ''' <summary>
    ''' Validates the form and saves it through SAVE_PURCHASE (normal) or SAVE_OLD_PURCHASE (old).
    ''' It then writes and may print a voucher or invoice PDF, and finally returns to the report or
    ''' resets the form. A failed check shows a message and returns before IsSaving is set. A PDF
    ''' failure after the save still leaves the record saved.
    ''' </summary>
    Private Sub SaveEntry()
        ' 1. Supplier Field Validation
        If SelectedSupplier Is Nothing AndAlso String.IsNullOrWhiteSpace(SupplierName) Then
            ' Either a picked supplier or a typed name passes, so an old purchase from a walk-in
            ' customer only needs the name.
            MessageBoxHelper.MsgBox("Customer / Supplier Name is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        ' Normal purchases require the supplier's bill number. Old purchases generate their own.
        If Not IsOldPurchaseOnly AndAlso String.IsNullOrWhiteSpace(BillInvoiceNo) Then
            MessageBoxHelper.MsgBox("Bill / Invoice No is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        ' Early duplicate check: (BranchId + BillNo) must be unique per SupplierId across all transactions
        If Not IsOldPurchaseOnly AndAlso SelectedSupplier IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(BillInvoiceNo) Then
            ' This runs even when the live check already warned, because the live warning does not
            ' block saving and is shown once per pair.
            Dim chkBranch As Integer = If(SelectedSupplier.BranchId.HasValue, SelectedSupplier.BranchId.Value, 1)
            ' Bill number and supplier code are trimmed and uppercased, the same way as in the
            ' live check, so both checks agree.
            Dim dupCheckParam = New With {.BranchId = chkBranch, .BillInvoiceNo = BillInvoiceNo.Trim().ToUpper(), .SupplierId = SelectedSupplier.AcCode.Trim().ToUpper(), .CurrentPurchaseId = CurrentPurchaseId}
            Dim dupExists = DBHelper.ExecuteOldPurGeneralScalar("CHECK_DUPLICATE_BILL", dupCheckParam)
            ' A duplicate stops the save and shows a CustomMessageBox instead of the
            ' MessageBoxHelper used elsewhere.
            If dupExists IsNot Nothing AndAlso Convert.ToInt32(dupExists) > 0 Then
                CustomMessageBox.ShowBox(
                    $"A purchase entry with Bill / Invoice No '{BillInvoiceNo.Trim()}' already exists for supplier '{SelectedSupplier.Name}'. Bill No and Supplier must be unique.",
                    MsgBoxStyle.Exclamation,
                    "Duplicate Bill Number Warning",
                    Nothing
                )
                Return
            End If
        End If

        ' 2. Bill Details Validation
        Dim isFixed As Boolean = String.Equals(BillMode, "Fixed", StringComparison.OrdinalIgnoreCase)

        ' Bill purity and rate are required only for normal purchases in a non-fixed mode whose
        ' category is not old. A Fixed bill can be saved with both empty.
        If Not IsOldPurchaseOnly AndAlso Not IsOldCategory AndAlso Not isFixed AndAlso String.IsNullOrWhiteSpace(BillPurity) Then
            MessageBoxHelper.MsgBox("Bill Purity is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        If Not IsOldPurchaseOnly AndAlso Not IsOldCategory AndAlso Not isFixed AndAlso BillRate <= 0 Then
            MessageBoxHelper.MsgBox("Bill Rate is required and must be greater than 0.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        ' Melted Gold internal suppliers check
        If String.Equals(BillCategory, "MELTED GOLD", StringComparison.OrdinalIgnoreCase) Then
            ' MELTED GOLD needs CHECK_REFINE_SETTINGS to confirm the selected supplier. A Nothing
            ' or zero result blocks the save.
            Dim q = New With {.SupplierId = SelectedSupplier.AcCode}
            Dim result = DBHelper.ExecuteOldPurGeneralScalar("CHECK_REFINE_SETTINGS", q)
            If result Is Nothing OrElse Convert.ToInt32(result) = 0 Then
                MessageBoxHelper.MsgBox("Failed to save entry: Selected supplier does not have refine charge settings configured for Melted Gold.", MsgBoxStyle.Critical, "Save Error")
                Return
            End If
        End If

        ' Only rows with a positive primary weight are validated and saved. Rows without one are
        ' dropped silently, blank trailing rows included.
        Dim activeRows As List(Of PurchaseRowViewModel)

        ' The primary weight depends on the category. Loose diamonds use Dwt, loose stones use
        ' Stwt, and everything else, copper and alloy included, uses Grwt. A gold row with Grwt 0
        ' but Dwt 0.5 is not saved.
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

        ' A bill with no row that has a primary weight cannot be saved.
        If activeRows.Count = 0 Then
            MessageBoxHelper.MsgBox("At least one active purchase row is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        Dim isMeltingCategory As Boolean = False
        Dim isOldGoldCategory As Boolean = IsOldCategory
        If Not String.IsNullOrEmpty(BillCategory) Then
            Dim catUpper = BillCategory.Trim().ToUpper()
            ' Only these exact names count as melting categories. "MELTED GOLD BAR" does not,
            ' unlike the substring tests used for service visibility.
            If catUpper = "MELTED GOLD" OrElse catUpper = "REFINED GOLD" OrElse catUpper = "REFIND GOLD" Then
                isMeltingCategory = True
            End If
        End If

        ' The first failing row stops the save with a message. Rows are checked in grid order.
        For Each r In activeRows
            ' Special categories need only a positive primary weight and rate. The unit, charge
            ' and making-charge checks below do not apply to them.
            If IsSpecialGridCategory Then
                ' For special grids, only the primary weight column is compulsory
                Dim primaryWt As Decimal = 0D
                If IsLooseDiamondCategory Then
                    primaryWt = r.Dwt
                ElseIf IsLooseStonesCategory Then
                    primaryWt = r.Stwt
                Else
                    primaryWt = r.Grwt
                End If

                If primaryWt <= 0 Then
                    MessageBoxHelper.MsgBox("Weight must be greater than 0.", MsgBoxStyle.Exclamation, "Validation Error")
                    Return
                End If

                If r.Rate <= 0 Then
                    MessageBoxHelper.MsgBox("Rate must be greater than 0.", MsgBoxStyle.Exclamation, "Validation Error")
                    Return
                End If
                Continue For
            End If

            ' Standard gold category validation
            If r.Rate <= 0 Then
                MessageBoxHelper.MsgBox("Rate must be greater than 0 for all entered items.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            ' Unit must be positive except for old and melting categories, where goods are weighed
            ' rather than counted.
            If Not isOldGoldCategory AndAlso Not isMeltingCategory AndAlso r.Unit <= 0 Then
                MessageBoxHelper.MsgBox("Unit must be greater than 0 for all entered items.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            ' Validate Schg if stwt provided
            If Not isOldGoldCategory AndAlso r.Stwt > 0 AndAlso r.Schg <= 0 Then
                MessageBoxHelper.MsgBox("Please enter Stone Charge (Schg) for the entered Stone Weight.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            ' Validate Dchg if dwt provided
            If Not isOldGoldCategory AndAlso r.Dwt > 0 AndAlso r.Dchg <= 0 Then
                MessageBoxHelper.MsgBox("Please enter Diamond Charge (Dchg) for the entered Diamond Weight.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            ' Validate Mchg must not be negative
            If r.Mchg < 0 Then
                MessageBoxHelper.MsgBox("Making Charge (Mchg) cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
        Next

        ' --- SERVICES ROW VALIDATION ---
        For Each sRow In ServiceRows
            ' A named service needs a positive value. Unnamed rows are ignored here and are left
            ' out of the save.
            If Not String.IsNullOrWhiteSpace(sRow.Service) AndAlso sRow.Value <= 0 Then
                MessageBoxHelper.MsgBox($"Please enter Value for the selected service: {sRow.Service}", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
        Next
        ' ---------------------------------

        ' Show saving status
        SavingStatusMessage = If(IsOldPurchaseOnly, "Saving Old Purchase... Please wait...", "Saving Purchase Entry... Please wait...")
        ' Set before the Try so that the Finally always resets it, including when the database
        ' call throws.
        IsSaving = True

        Try
            ' --- Save Header ---
            Dim supplierId As String = If(SelectedSupplier IsNot Nothing, SelectedSupplier.AcCode, "CUST001")
            ' The branch is the supplier's, or 1 when there is no supplier or it has no branch. It
            ' is sent with the save and used for the PDF template.
            Dim branchId As Integer = If(SelectedSupplier IsNot Nothing AndAlso SelectedSupplier.BranchId.HasValue, SelectedSupplier.BranchId.Value, 1)
            ' Starts as the loaded id, or 0 for a new record. SAVE_PURCHASE can return the id to
            ' use for the voucher.
            Dim purchaseId As Long = CurrentPurchaseId

            If Not IsOldPurchaseOnly Then
                ' Build detail rows
                Dim itemXmlList As New List(Of Object)()
                ' Saved rows are renumbered 1..n over the active rows only, so gaps left by
                ' dropped blank rows disappear.
                Dim sno As Integer = 1
                For Each item In activeRows
                    ' Each row's GST is recomputed from the bill's current rates and rounded to
                    ' two decimals. A 100,000 row at CGST 1.5 sends 1,500.00. Every row is sent
                    ' with HSN "7113".
                    itemXmlList.Add(New With {
                        .SlNo = sno,
                        .Description = AppUtils.SafeToUpper(item.Description),
                        .Unit = item.Unit,
                        .Grwt = item.Grwt,
                        .Stwt = item.Stwt,
                        .Dwt = item.Dwt,
                        .Adwt = item.Adwt,
                        .Ntwt = item.Ntwt,
                        .Rate = item.Rate,
                        .Purity = AppUtils.SafeToUpper(item.Purity),
                        .Touch = item.Touch,
                        .Pure = item.Pure,
                        .Schg = item.Schg,
                        .Dchg = item.Dchg,
                        .Achg = item.Achg,
                        .Mchg = item.Mchg,
                        .MtlCost = item.MtlCost,
                        .RowAmount = item.TotalAmount,
                        .CGSTPer = CGSTPer,
                        .SGSTPer = SGSTPer,
                        .IGSTPer = IGSTPer,
                        .CGSTAmount = Math.Round(item.TotalAmount * (CGSTPer / 100D), 2),
                        .SGSTAmount = Math.Round(item.TotalAmount * (SGSTPer / 100D), 2),
                        .IGSTAmount = Math.Round(item.TotalAmount * (IGSTPer / 100D), 2),
                        .HSN = "7113"})
                    sno += 1
                Next

                ' Build services rows
                Dim servXmlList As New List(Of Object)()
                For Each sRow In ServiceRows
                    ' Only services with a name and a positive value are saved, the same rule the
                    ' validation enforces.
                    If Not String.IsNullOrWhiteSpace(sRow.Service) AndAlso sRow.Value > 0 Then
                        ' A local supplier splits the service rate in half, so 18 becomes 9 and 9.
                        ' An interstate supplier sends the full rate as IGST.
                        Dim localCGSTPer As Decimal = If(IsLocalSupplier, sRow.GstPer / 2D, 0D)
                        Dim localSGSTPer As Decimal = If(IsLocalSupplier, sRow.GstPer / 2D, 0D)
                        Dim interIGSTPer As Decimal = If(Not IsLocalSupplier, sRow.GstPer, 0D)
                        Dim localCGSTAmount As Decimal = If(IsLocalSupplier, sRow.CGST, 0D)
                        Dim localSGSTAmount As Decimal = If(IsLocalSupplier, sRow.SGST, 0D)
                        ' For interstate suppliers both tax fields of the row are added together
                        ' and sent as IGST, matching how UpdateTotals builds the bill IGST.
                        Dim interIGSTAmount As Decimal = If(Not IsLocalSupplier, sRow.CGST + sRow.SGST, 0D)
                        ' Pass service header data, compiled GST components, and grid HSN
                        servXmlList.Add(New With {
                            .ServiceName = AppUtils.SafeToUpper(sRow.Service),
                            .HSN = If(sRow.HSN, "").Trim(),
                            .ServiceBillNo = AppUtils.SafeToUpper(sRow.BillNo),
                            .ServiceValue = sRow.Value,
                            .CGSTAmount = localCGSTAmount,
                            .SGSTAmount = localSGSTAmount,
                            .IGSTAmount = interIGSTAmount,
                            .CGSTPer = localCGSTPer,
                            .SGSTPer = localSGSTPer,
                            .IGSTPer = interIGSTPer,
                            .TotalAmount = sRow.Total,
                            .Rdof = sRow.Rdof,
                            .NetAmount = sRow.NetAmount})
                    End If
                Next

                ' Save the purchase
                Dim p = New With {
                    .PurchaseId = purchaseId,
                    .BranchId = branchId,
                    .SupplierId = supplierId,
                    .BillInvoiceNo = AppUtils.SafeToUpper(BillInvoiceNo),
                    .BillDate = BillDate.ToString("yyyy-MM-dd"),
                    .ReceiptType = AppUtils.SafeToUpper(ReceiptType),
                    .BillMode = AppUtils.SafeToUpper(BillMode),
                    .BillRate = BillRate,
                    .BillPurity = AppUtils.SafeToUpper(BillPurity),
                    .BillCategory = AppUtils.SafeToUpper(BillCategory),
                    .TaxableValue = TaxableValue,
                    .TotCgst = CGSTAmount,
                    .TotSgst = SGSTAmount,
                    .TotIgst = IGSTAmount,
                    .RoundOff = RoundOff,
                    .TdsAmount = TDSAmount,
                    .NetAmount = NetAmount,
                    .TotalAmount = TotalAmount,
                    .Remarks = If(Remarks, "").Trim(),
                    .Details = itemXmlList,
                    .Services = servXmlList}
                ' Header, rows and services go in one call. The returned PurchaseId and
                ' BillInvoiceNo, when present, replace the local values used for the voucher
                ' below.
                Dim dt = DBHelper.ExecuteOldPurchase("SAVE_PURCHASE", p)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    If dt.Columns.Contains("PurchaseId") AndAlso Not IsDBNull(dt.Rows(0)("PurchaseId")) Then
                        purchaseId = Convert.ToInt64(dt.Rows(0)("PurchaseId"))
                    End If
                    If dt.Columns.Contains("BillInvoiceNo") AndAlso Not IsDBNull(dt.Rows(0)("BillInvoiceNo")) Then
                        BillInvoiceNo = dt.Rows(0)("BillInvoiceNo").ToString()
                    End If
                End If
            Else
                ' Build detail rows for old purchase
                Dim itemXmlList As New List(Of Object)()
                ' Old purchase rows carry item name, Dipwt, XrfValue and TaxOldType instead of the
                ' normal-purchase charge and GST columns.
                Dim sno As Integer = 1
                For Each item In activeRows
                    itemXmlList.Add(New With {
                        .Slno = sno,
                        .ItemName = AppUtils.SafeToUpper(item.ItemName),
                        .Grwt = item.Grwt,
                        .Stwt = item.Stwt,
                        .Dipwt = item.Dipwt,
                        .Ntwt = item.Ntwt,
                        .Purity = AppUtils.SafeToUpper(item.Purity),
                        .XrfValue = item.XrfValue,
                        .Rate = item.Rate,
                        .Schg = item.Schg,
                        .Dchg = item.Dchg,
                        .Amount = item.TotalAmount,
                        .TaxOldType = AppUtils.SafeToUpper(item.TaxOldType)})
                    sno += 1
                Next

                ' Get customer name properly
                Dim activeCustomer As String = If(SelectedSupplier IsNot Nothing, SelectedSupplier.Name, SupplierName)
                ' Save the old purchase
                Dim p = New With {
                    .BranchId = branchId,
                    .BillInvoiceNo = AppUtils.SafeToUpper(BillInvoiceNo),
                    .BillDate = BillDate.ToString("yyyy-MM-dd"),
                    .BillCategory = AppUtils.SafeToUpper(BillCategory),
                    .CustomerName = AppUtils.SafeToUpper(activeCustomer),
                    .Mobile = AppUtils.SafeToUpper(Mobile),
                    .Address1 = AppUtils.SafeToUpper(Address1),
                    .Address2 = AppUtils.SafeToUpper(Address2),
                    .Pin = AppUtils.SafeToUpper(Pin),
                    .Post = AppUtils.SafeToUpper(Post),
                    .District = AppUtils.SafeToUpper(District),
                    .State = AppUtils.SafeToUpper(State),
                    .TotalAmount = TotalAmount,
                    .NetAmount = NetAmount,
                    .Remarks = If(Remarks, "").Trim(),
                    .Details = itemXmlList}
                ' No PurchaseId is sent for old purchases. The bill number returned by the call
                ' replaces the form's bill number when present.
                Dim dt = DBHelper.ExecuteOldPurchase("SAVE_OLD_PURCHASE", p)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    If dt.Columns.Contains("BillInvoiceNo") AndAlso Not IsDBNull(dt.Rows(0)("BillInvoiceNo")) Then
                        BillInvoiceNo = dt.Rows(0)("BillInvoiceNo").ToString()
                    End If

                End If
            End If

            ' The success message appears after the database save and before any PDF work, so a
            ' later PDF error does not undo the save.
            MessageBoxHelper.MsgBox("Purchase Entry saved successfully!", MsgBoxStyle.Information, "Success")

            ' PDF creation has its own error handling. A failure here shows a PDF error but still
            ' continues to the return-or-reset step.
            Try

                Dim addr As String = ""
                If SelectedSupplier IsNot Nothing Then
                    ' Empty parts of the supplier address are skipped before joining, so missing
                    ' lines do not leave ", ," gaps.
                    addr = String.Join(", ", {SelectedSupplier.Address1, SelectedSupplier.Address2, SelectedSupplier.Address3, SelectedSupplier.Post, SelectedSupplier.Pin}.Where(Function(x) Not String.IsNullOrEmpty(x)))
                End If

                ' The voucher header is built from the form's final totals and GST rates after the
                ' save. TranNo is the purchase id as text.
                Dim header As New VoucherHeaderData() With {
                .SupplierName = If(SelectedSupplier IsNot Nothing, SelectedSupplier.Name, SupplierName),
                .SupplierAddress = addr,
                .SupplierGstin = If(SelectedSupplier IsNot Nothing, SelectedSupplier.GSTIN, ""),
                .TranDate = BillDate.ToString("dd-MM-yyyy"),
                .TranNo = purchaseId.ToString(),
                .BillNo = BillInvoiceNo,
                .BillDate = BillDate.ToString("dd-MM-yyyy"),
                .Rate = BillRate,
                .BillMode = BillMode,
                .TaxableValue = TaxableValue,
                .CgstAmount = CGSTAmount,
                .SgstAmount = SGSTAmount,
                .IgstAmount = IGSTAmount,
                .CgstPer = CGSTPer,
                .SgstPer = SGSTPer,
                .IgstPer = IGSTPer,
                .TotalValue = TotalValue,
                .TdsPer = If(SelectedSupplier IsNot Nothing, SelectedSupplier.TdsPercent, 0D),
                .TdsAmount = TDSAmount,
                .TotalAmount = TotalAmount,
                .RoundOff = RoundOff,
                .NetAmount = NetAmount,
                .Remarks = Remarks,
                .Username = "ADMINISTRATOR",
                .BranchId = branchId
            }

                Dim rowsData As New List(Of VoucherRowData)()

                ' Rows are named by item name, then by bill category, then "OLD GOLD", so each
                ' voucher line always has a name.
                For Each row In activeRows

                    Dim cat As String = row.ItemName

                    If String.IsNullOrEmpty(cat) Then
                        cat = BillCategory
                    End If

                    If String.IsNullOrEmpty(cat) Then
                        cat = "OLD GOLD"
                    End If

                    rowsData.Add(New VoucherRowData() With {
                    .Name = cat,
                    .Hsn = "7113",
                    .GrsWt = row.Grwt,
                    .NetWt = row.Ntwt,
                    .Rate = row.Rate,
                    .Touch = row.XrfValue,
                    .PureWt = row.Pure,
                    .StnAmt = row.Schg,
                    .Dchg = row.Dchg,
                    .Mc = row.Mchg,
                    .Amount = row.TotalAmount
                })
                Next

                Dim servData As New List(Of VoucherServiceData)()

                For Each sRow In ServiceRows
                    ' The voucher lists only named services with a positive value, the same set
                    ' that was saved.
                    If Not String.IsNullOrWhiteSpace(sRow.Service) AndAlso sRow.Value > 0 Then
                        servData.Add(New VoucherServiceData() With {
                        .ServiceName = sRow.Service,
                        .Value = sRow.Value,
                        .CGST = sRow.CGST,
                        .SGST = sRow.SGST,
                        .NetAmount = sRow.NetAmount
                    })
                    End If
                Next

                If Not IsOldPurchaseOnly Then
                    ' Normal purchase vouchers are written under the application's base folder, in
                    ' a Vouchers subfolder created on first use.
                    Dim vDir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Vouchers")
                    If Not IO.Directory.Exists(vDir) Then IO.Directory.CreateDirectory(vDir)

                    ' The file is named after the bill number with "/" replaced by "_", so
                    ' "BR/PUR/12" gives "PurchaseVoucher_BR_PUR_12.pdf". A blank bill number uses
                    ' the purchase id instead.
                    Dim vPath As String = IO.Path.Combine(vDir, $"PurchaseVoucher_{If(String.IsNullOrWhiteSpace(BillInvoiceNo), purchaseId.ToString(), BillInvoiceNo.Replace("/", "_"))}.pdf")
                    Dim printData = PrintDataService.MapFromPurchaseVoucherData(header, rowsData, servData, "PURCHASE_VOUCHER")
                    ' The template is chosen from the branch and the "PURCHASE_VOUCHER" key, so
                    ' branches can print different layouts.
                    Dim tmpl = TemplateResolver.ResolveTemplate(header.BranchId, "PURCHASE_VOUCHER")
                    tmpl.GeneratePdf(vPath, printData)

                    ' Printing follows the saved printer setting, and the PDF is still written
                    ' when printing is suppressed.
                    If Not PrinterSettingsManager.GetSettings().SuppressPurchasePrint Then
                        PrinterSettingsManager.PrintPdfDocument(vPath)
                    End If
                Else

                    ' Old purchase invoice errors are caught and ignored here. The user sees the
                    ' success message with no PDF error.
                    Try

                        Dim custName As String = If(SelectedSupplier IsNot Nothing, SelectedSupplier.Name, SupplierName)

                        ' A blank customer name prints as "CUSTOMER".
                        If String.IsNullOrWhiteSpace(custName) Then
                            custName = "CUSTOMER"
                        End If

                        ' The invoice takes the form's contact fields as entered. A blank bill
                        ' mode prints as "CASH".
                        Dim oldHdr As New OldPurchaseHeaderData() With {
                        .CustomerName = custName.ToUpper(),
                        .Address1 = Address1,
                        .Address2 = Address2,
                        .Pin = Pin,
                        .Post = Post,
                        .District = District,
                        .State = State,
                        .Mobile = Mobile,
                        .BillNo = If(String.IsNullOrWhiteSpace(BillInvoiceNo), purchaseId.ToString(), BillInvoiceNo),
                        .BillDate = BillDate.ToString("dd-MM-yyyy"),
                        .TotalAmount = TotalAmount,
                        .RoundOff = RoundOff,
                        .NetAmount = NetAmount,
                        .Remarks = Remarks,
                        .BranchId = branchId,
                        .BillCategory = BillCategory,
                        .CategoryName = BillCategory,
                        .BillMode = If(String.IsNullOrWhiteSpace(BillMode), "CASH", BillMode)
                    }

                        Dim opRows As New List(Of OldPurchaseRowData)()
                        Dim sno As Integer = 1

                        For Each row In activeRows
                            opRows.Add(New OldPurchaseRowData() With {
                            .SlNo = sno,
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

                            sno += 1
                        Next

                        ' Old purchase invoices go to an Invoices folder under the application's
                        ' base folder, created on first use.
                        Dim invDir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Invoices")

                        If Not IO.Directory.Exists(invDir) Then
                            IO.Directory.CreateDirectory(invDir)
                        End If

                        ' Named like the voucher: "/" in the bill number becomes "_", and a blank
                        ' bill number uses the purchase id.
                        Dim invPath As String = IO.Path.Combine(invDir, $"OldPurchaseInvoice_{If(String.IsNullOrWhiteSpace(BillInvoiceNo), purchaseId.ToString(), BillInvoiceNo.Replace("/", "_"))}.pdf")

                        Selnelio_BillSpy_Tmpl.GenerateInvoice(invPath, oldHdr, opRows)

                        If Not PrinterSettingsManager.GetSettings().SuppressPurchasePrint Then
                            PrinterSettingsManager.PrintPdfDocument(invPath)
                        End If

                    Catch ex As Exception
                        ' Silent fail on old purchase print
                    End Try
                End If

            Catch ex As Exception
                MessageBoxHelper.MsgBox("Voucher saved, but PDF generation failed: " & ex.Message, MsgBoxStyle.Exclamation, "PDF Error")
            End Try

            ' Return to previous report if available, otherwise reset form
            If ReturnToReportAction IsNot Nothing Then
                ' After a successful save the screen goes back to the calling report when one is
                ' set, and otherwise starts a fresh entry.
                ReturnToReportAction.Invoke()
            Else
                ResetForm()
            End If

        Catch ex As Exception
            ' Database or payload errors land here. The form keeps its values, so the user can
            ' correct them and save again.
            MessageBoxHelper.MsgBox("Error saving Purchase Entry: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        Finally
            ' Always cleared, so the busy overlay goes away and the duplicate checks run again
            ' after any outcome.
            IsSaving = False
        End Try
    End Sub

    ''' <summary>
    ''' Makes an old purchase bill number, preferably from GENERATE_OLD_GOLD_BILL_NO for the date,
    ''' branch and category. If that fails or returns Nothing or DBNull, it builds one locally from
    ''' the branch code and the two-digit start year of the April-to-March year.
    ''' </summary>
    Private Function GenerateOldGoldBillNo(trDate As DateTime, branchId As Integer) As String
        ' Try DB-side generation first
        Try
            ' The date is sent as yyyy-MM-dd text and the category uppercased, so the number can
            ' depend on all three values.
            Dim p = New With {.BillDate = trDate.ToString("yyyy-MM-dd"), .BranchId = branchId, .BillCategory = AppUtils.SafeToUpper(BillCategory)}
            Dim result As Object = DBHelper.ExecuteOldPurGeneralScalar("GENERATE_OLD_GOLD_BILL_NO", p)
            ' Any non-null value is used as text. An error in the call falls through to the local
            ' format.
            If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                Return result.ToString()
            End If
        Catch
        End Try

        ' Fallback: generate locally
        Dim fyStart As Integer = If(trDate.Month >= 4, trDate.Year, trDate.Year - 1)
        ' BranchHelper supplies the branch code text that starts the number.
        Dim branchIdStr As String = BranchHelper.GetBranchCode(branchId)
        ' A bill dated in March counts toward the year that began the previous April. Start years
        ' are padded to two digits, so a branch code "BR" with a start year ending in 05 gives
        ' "BR/OGP/05/1".
        Return $"{branchIdStr}/OGP/{(fyStart Mod 100):D2}/1"
    End Function

#Region "Open Old Purchase Report"
    ''' <summary>
    ''' Opens the old purchase report in the main window's navigation host. It does nothing when the
    ''' main window has no MainViewModel context.
    ''' </summary>
    Private Sub ViewOldPurchaseReport()
        ' DirectCast throws if the main window's DataContext is some other type. A Nothing
        ' DataContext gives Nothing and the navigation is skipped.
        Dim main = DirectCast(System.Windows.Application.Current.MainWindow.DataContext, MainViewModel)
        If main IsNot Nothing Then
            main.NavigateTo(New OldPurchaseReportViewModel(), Nothing)
        End If
    End Sub
#End Region

#Region "Window Close Method"

    ''' <summary>
    ''' Closes in order of preference: the caller's return action, then the window whose DataContext
    ''' is this view model, then navigation to the old purchase report in the main window.
    ''' </summary>
    Private Sub CloseWindow()
        If ReturnToReportAction IsNot Nothing Then
            ReturnToReportAction.Invoke()
            Return
        End If
        ' Close the hosting window if this view model is its DataContext
        For Each win As System.Windows.Window In System.Windows.Application.Current.Windows
            ' Only a window bound directly to this instance is closed. Views shown inside the main
            ' window fall through to the navigation below.
            If win.DataContext Is Me Then
                win.Close()
                Return
            End If
        Next

        ' Backup direct navigation logic
        Dim main = DirectCast(System.Windows.Application.Current.MainWindow.DataContext, MainViewModel)
        ' The same navigation as ViewOldPurchaseReport, used when no dedicated window hosts this
        ' form.
        If main IsNot Nothing Then
            main.NavigateTo(New OldPurchaseReportViewModel(), Nothing)
        End If
    End Sub

#End Region

#Region " Async HTTP for Pincode "
    ''' <summary>
    ''' Looks up a six-digit numeric PIN through AppUtils.PincodeApiUrl. On success it fills
    ''' PostOfficesList and sets Post, District and State in uppercase on the UI thread. Any network
    ''' or parsing error, or a non-Success status, leaves the fields as they were.
    ''' </summary>
    Private Async Function FetchPincodeDetails(pincode As String) As Task
        ' The check is repeated here so a direct call with a short or non-numeric value makes no
        ' request.
        If String.IsNullOrWhiteSpace(pincode) OrElse pincode.Length <> 6 OrElse Not IsNumeric(pincode) Then Return

        Try
            ' The PIN is appended to the configured base URL.
            Dim url As String = AppUtils.PincodeApiUrl & pincode

            ' A new HttpClient is created and disposed for each lookup.
            Using client As New HttpClient()
                ' Awaiting the download lets the UI keep responding while the request runs. An
                ' HTTP error status throws and ends up in the Catch.
                Dim response = Await client.GetStringAsync(url)

                If Not String.IsNullOrEmpty(response) Then
                    ' The parsed document is disposed at End Using. The dispatcher call below is
                    ' awaited inside this block, so the JSON elements it reads are still valid
                    ' when it runs.
                    Using doc = JsonDocument.Parse(response)
                    Dim root = doc.RootElement

                    ' The expected reply is a non-empty JSON array whose first element has a
                    ' Status string and a PostOffice array.
                    If root.ValueKind = JsonValueKind.Array AndAlso root.GetArrayLength() > 0 Then
                        Dim firstRecord = root(0)
                        ' GetProperty throws when the property is missing, and the Catch below
                        ' handles that the same as a failed request.
                        Dim status = firstRecord.GetProperty("Status")

                        ' Only the exact string "Success" is accepted. Any other status leaves the
                        ' form unchanged.
                        If status.GetString() = "Success" Then
                            Dim postOffices = firstRecord.GetProperty("PostOffice")

                            ' District and State come from the first post office, and the name of
                            ' the first post office is kept for the fallback below.
                            If postOffices.ValueKind = JsonValueKind.Array AndAlso postOffices.GetArrayLength() > 0 Then
                                Dim firstPost = postOffices(0)
                                Dim dName = firstPost.GetProperty("District").GetString()
                                Dim sName = firstPost.GetProperty("State").GetString()
                                Dim pName = firstPost.GetProperty("Name").GetString()

                                ' The bound collection and properties are changed on the UI
                                ' thread, because this code may resume off it after the await.
                                Await System.Windows.Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                                                    ' Results for a PIN that is no longer shown are ignored.
                                                                                                    If _pin.Trim() <> pincode Then Return
                                                                                                    ' The list is refilled from every post office name
                                                                                                    ' in the reply, uppercased, with empty names
                                                                                                    ' skipped.
                                                                                                    Me.PostOfficesList.Clear()
                                                                                                    For Each po In postOffices.EnumerateArray()
                                                                                                        Dim poName = po.GetProperty("Name").GetString()
                                                                                                        If Not String.IsNullOrEmpty(poName) Then
                                                                                                            Me.PostOfficesList.Add(poName.ToUpper())
                                                                                                        End If
                                                                                                    Next

                                                                                                    ' Post becomes the first listed office. When every
                                                                                                    ' name was empty, the first record's name is used
                                                                                                    ' instead.
                                                                                                    If Me.PostOfficesList.Count > 0 Then
                                                                                                        Me.Post = Me.PostOfficesList(0)
                                                                                                    Else
                                                                                                        Me.Post = pName.ToUpper()
                                                                                                    End If

                                                                                                    ' District and State are replaced on every
                                                                                                    ' successful lookup, including values just loaded
                                                                                                    ' from a saved record.
                                                                                                    Me.District = dName.ToUpper()
                                                                                                    Me.State = sName.ToUpper()
                                                                                                End Sub)
                            End If
                        End If
                    End If
                    End Using
                End If
            End Using
        Catch ex As Exception
        End Try
    End Function
#End Region

End Class

' Drives the company administration panel: an edit form that creates, updates and deletes registry
' companies, a per-company catalog of section view permissions with category and text filtering,
' and a device registry with per-company licence limits and login history. Each operation is a
' database or service call whose result rows are copied into observable collections the view binds
' to. Outcomes are reported through StatusMessage and IsErrorMessage. Companies load before
' devices because the device form's company checkboxes are built from CompaniesList. A new
' company's database can first be cloned asynchronously from an existing company's, guarded by
' IsProvisioningBusy.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports GarsaVia

''' <summary>
''' View Model for the dedicated Manage Companies slide-in panel.
''' Handles company creation, updates, deletion, status toggling, and section view permissions.
''' </summary>
Public Class CompanyManagementViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Shared helper for every sp_Ctrl_ManageCompanies call in the company tab: LoadCompanies,
    ''' ExecuteSaveCompany and ExecuteDeleteCompany each pass it a JSON parameter set and read the
    ''' first table of the returned DataSet.
    ''' </summary>
    Private ReadOnly _dbHelper As New GarsaVia.DBHelper()

    ' Data Collections
    Private _companiesList As New ObservableCollection(Of CompanyItemModel)()
    ''' <summary>
    ''' Registry rows shown in the companies table. LoadCompanies clears and refills this same
    ''' instance rather than replacing it. It is also the lookup source for the provisioning
    ''' template, the section-tab company and the node company checkboxes.
    ''' </summary>
    Public Property CompaniesList As ObservableCollection(Of CompanyItemModel)
        Get
            Return _companiesList
        End Get
        Set(value As ObservableCollection(Of CompanyItemModel))
            SetProperty(_companiesList, value, NameOf(CompaniesList))
        End Set
    End Property

    Private _companyDropdownList As New ObservableCollection(Of CompanyItemModel)()
    ''' <summary>
    ''' Holds the same CompanyItemModel instances as CompaniesList, added in the same order by
    ''' LoadCompanies; the default section-company pick and the LoadCompanySections status message
    ''' read from it.
    ''' </summary>
    Public Property CompanyDropdownList As ObservableCollection(Of CompanyItemModel)
        Get
            Return _companyDropdownList
        End Get
        Set(value As ObservableCollection(Of CompanyItemModel))
            SetProperty(_companyDropdownList, value, NameOf(CompanyDropdownList))
        End Set
    End Property

    ' Selected Company in Manage tab
    Private _selectedCompany As CompanyItemModel
    ''' <summary>
    ''' Choosing a row copies it into the edit form. EditCompanyId is assigned before
    ''' EditCompanyCode on purpose: with a non-zero id IsNewCompany is already false, so the code
    ''' setter does not replace the stored database name with a derived one. A session name that is
    ''' blank or the "-" placeholder written by LoadCompanies falls back to the default session
    ''' name. Setting Nothing only stores the null and leaves the form untouched, which is why
    ''' ExecuteClearCompany resets each field itself.
    ''' </summary>
    Public Property SelectedCompany As CompanyItemModel
        Get
            Return _selectedCompany
        End Get
        Set(value As CompanyItemModel)
            If SetProperty(_selectedCompany, value, NameOf(SelectedCompany)) AndAlso value IsNot Nothing Then
                ' Populate form fields from the selected company
                EditCompanyId = value.CompanyId
                EditCompanyCode = value.CompanyCode
                EditCompanyName = value.CompanyName
                EditDatabaseName = value.DatabaseName
                EditInitialSessionName = If(Not String.IsNullOrWhiteSpace(value.CurrentSessionName) AndAlso value.CurrentSessionName <> "-", value.CurrentSessionName, "2026-2027")
                EditIsCompanyActive = value.IsActive

                ' When editing an existing company, we don't auto-provision
                AutoProvisionDatabase = False

                StatusMessage = $"Selected company: {value.CompanyName} ({value.CompanyCode})"
                IsErrorMessage = False
            End If
        End Set
    End Property

    ' Form Fields for Creation / Editing
    Private _editCompanyId As Integer = 0
    ''' <summary>
    ''' Zero means the form describes a new company. The setter also raises notifications for
    ''' CompanyFormTitle and IsNewCompany, which are computed from this value and have no setters of
    ''' their own.
    ''' </summary>
    Public Property EditCompanyId As Integer
        Get
            Return _editCompanyId
        End Get
        Set(value As Integer)
            SetProperty(_editCompanyId, value, NameOf(EditCompanyId))
            OnPropertyChanged(NameOf(CompanyFormTitle))
            OnPropertyChanged(NameOf(IsNewCompany))
        End Set
    End Property

    Public ReadOnly Property IsNewCompany As Boolean
        Get
            Return EditCompanyId = 0
        End Get
    End Property

    Private _editCompanyCode As String = ""
    ''' <summary>
    ''' For a new company with auto-provisioning on, typing a code also fills in EditDatabaseName.
    ''' Editing an existing company, or turning auto-provisioning off, leaves the database name for
    ''' manual entry.
    ''' </summary>
    Public Property EditCompanyCode As String
        Get
            Return _editCompanyCode
        End Get
        Set(value As String)
            SetProperty(_editCompanyCode, value, NameOf(EditCompanyCode))
            ' Auto-derive database name if it's a new company
            If IsNewCompany AndAlso AutoProvisionDatabase AndAlso Not String.IsNullOrWhiteSpace(value) Then
                ' Example: " Gold-Shop 1 " is trimmed and lower-cased to "gold-shop 1", every
                ' character outside a-z, 0-9 and underscore is removed to give "goldshop1", and
                ' the database name becomes "erp_goldshop1". A code such as "!!!" cleans to
                ' nothing, so the previous database name is kept.
                Dim cleanCode = System.Text.RegularExpressions.Regex.Replace(value.Trim().ToLowerInvariant(), "[^a-z0-9_]", "")
                If Not String.IsNullOrWhiteSpace(cleanCode) Then
                    EditDatabaseName = "erp_" & cleanCode
                End If
            End If
        End Set
    End Property

    Private _editCompanyName As String = ""
    Public Property EditCompanyName As String
        Get
            Return _editCompanyName
        End Get
        Set(value As String)
            SetProperty(_editCompanyName, value, NameOf(EditCompanyName))
        End Set
    End Property

    Private _editDatabaseName As String = ""
    Public Property EditDatabaseName As String
        Get
            Return _editDatabaseName
        End Get
        Set(value As String)
            SetProperty(_editDatabaseName, value, NameOf(EditDatabaseName))
        End Set
    End Property

    ''' <summary>
    ''' Sent as the session name with SAVE_COMPANY. ExecuteSaveCompany substitutes the same default
    ''' when this is blank, and ExecuteClearCompany restores it.
    ''' </summary>
    Private _editInitialSessionName As String = "2026-2027"
    Public Property EditInitialSessionName As String
        Get
            Return _editInitialSessionName
        End Get
        Set(value As String)
            SetProperty(_editInitialSessionName, value, NameOf(EditInitialSessionName))
        End Set
    End Property

    Private _editIsCompanyActive As Boolean = True
    Public Property EditIsCompanyActive As Boolean
        Get
            Return _editIsCompanyActive
        End Get
        Set(value As Boolean)
            SetProperty(_editIsCompanyActive, value, NameOf(EditIsCompanyActive))
        End Set
    End Property

    ''' <summary>
    ''' Heading for the company form. It depends only on EditCompanyId, whose setter raises the
    ''' notification for this property.
    ''' </summary>
    Public ReadOnly Property CompanyFormTitle As String
        Get
            Return If(EditCompanyId > 0, "Edit Company Details", "Create New Company")
        End Get
    End Property

    ' New Auto-Provisioning Settings Properties
    Private _autoProvisionDatabase As Boolean = True
    ''' <summary>
    ''' When true and the form is for a new company, saving first clones the source company's
    ''' database into the target database name, then registers the company. Selecting an existing
    ''' company turns it off; ExecuteClearCompany turns it back on.
    ''' </summary>
    Public Property AutoProvisionDatabase As Boolean
        Get
            Return _autoProvisionDatabase
        End Get
        Set(value As Boolean)
            SetProperty(_autoProvisionDatabase, value, NameOf(AutoProvisionDatabase))
        End Set
    End Property

    Private _selectedSourceCompanyId As Integer = 0
    ''' <summary>
    ''' Company whose database is the template for auto-provisioning; 0 means none chosen, which
    ''' blocks provisioning. LoadCompanies and ExecuteClearCompany default it to the first company
    ''' in CompaniesList only while it is still 0.
    ''' </summary>
    Public Property SelectedSourceCompanyId As Integer
        Get
            Return _selectedSourceCompanyId
        End Get
        Set(value As Integer)
            SetProperty(_selectedSourceCompanyId, value, NameOf(SelectedSourceCompanyId))
        End Set
    End Property

    Private _copyModeWithData As Boolean = False
    ''' <summary>
    ''' One stored flag backs this pair of mutually exclusive options. Setting StructureOnly to true
    ''' clears CopyModeWithData. Setting it to false does nothing, because the other option is
    ''' chosen through CopyModeWithData. Its change notification is raised from the CopyModeWithData
    ''' setter.
    ''' </summary>
    Public Property CopyModeStructureOnly As Boolean
        Get
            Return Not _copyModeWithData
        End Get
        Set(value As Boolean)
            If value Then CopyModeWithData = False
        End Set
    End Property

    ''' <summary>
    ''' Passed to ProvisionCompanyDatabaseAsync and spelled out in the confirmation text.
    ''' ExecuteClearCompany resets it to false, which means structure only.
    ''' </summary>
    Public Property CopyModeWithData As Boolean
        Get
            Return _copyModeWithData
        End Get
        Set(value As Boolean)
            If SetProperty(_copyModeWithData, value, NameOf(CopyModeWithData)) Then
                OnPropertyChanged(NameOf(CopyModeStructureOnly))
            End If
        End Set
    End Property

    ' Spinner and Busy indicator properties
    Private _isProvisioningBusy As Boolean = False
    ''' <summary>
    ''' Set for the duration of an auto-provisioned save. ExecuteSaveCompany returns at once while
    ''' it is true, so a second click cannot start a parallel provisioning run. It also raises
    ''' IsNotBusy so controls can bind to the inverse.
    ''' </summary>
    Public Property IsProvisioningBusy As Boolean
        Get
            Return _isProvisioningBusy
        End Get
        Set(value As Boolean)
            If SetProperty(_isProvisioningBusy, value, NameOf(IsProvisioningBusy)) Then
                OnPropertyChanged(NameOf(IsNotBusy))
            End If
        End Set
    End Property

    Public ReadOnly Property IsNotBusy As Boolean
        Get
            Return Not _isProvisioningBusy
        End Get
    End Property

    Private _provisioningProgressText As String = ""
    ''' <summary>
    ''' Latest step reported by the provisioner's progress callback. It is cleared in
    ''' ExecuteSaveCompany's Finally block.
    ''' </summary>
    Public Property ProvisioningProgressText As String
        Get
            Return _provisioningProgressText
        End Get
        Set(value As String)
            SetProperty(_provisioningProgressText, value, NameOf(ProvisioningProgressText))
        End Set
    End Property

    ' ==========================================
    ' Section Access Permissions Configuration
    ' ==========================================

    Private _isSyncingCompany As Boolean = False

    Private _selectedSectionCompanyId As Integer = 0
    ''' <summary>
    ''' The section tab's company is held twice, as this id and as SelectedSectionCompany, and each
    ''' setter updates the other. The _isSyncingCompany flag breaks the loop: setting the id to 7
    ''' raises the flag, looks up company 7 and assigns it, and that setter sees the flag and does
    ''' not write the id back. The positive-id reload sits outside the guard, so a choice made
    ''' through either binding reloads the sections. An id with no matching company leaves
    ''' SelectedSectionCompany as Nothing.
    ''' </summary>
    Public Property SelectedSectionCompanyId As Integer
        Get
            Return _selectedSectionCompanyId
        End Get
        Set(value As Integer)
            If SetProperty(_selectedSectionCompanyId, value, NameOf(SelectedSectionCompanyId)) Then
                ' Synchronize SelectedSectionCompany
                If Not _isSyncingCompany Then
                    _isSyncingCompany = True
                    Dim comp = CompaniesList.FirstOrDefault(Function(c) c.CompanyId = value)
                    SelectedSectionCompany = comp
                    _isSyncingCompany = False
                End If

                OnPropertyChanged(NameOf(SelectedCompanyNameText))
                If value > 0 Then
                    LoadCompanySections(value)
                End If
            End If
        End Set
    End Property

    Private _selectedSectionCompany As CompanyItemModel
    ''' <summary>
    ''' Setting Nothing clears the displayed name but leaves SelectedSectionCompanyId unchanged, so
    ''' the sections already loaded stay on screen.
    ''' </summary>
    Public Property SelectedSectionCompany As CompanyItemModel
        Get
            Return _selectedSectionCompany
        End Get
        Set(value As CompanyItemModel)
            If SetProperty(_selectedSectionCompany, value, NameOf(SelectedSectionCompany)) Then
                OnPropertyChanged(NameOf(SelectedCompanyNameText))
                ' Synchronize SelectedSectionCompanyId
                If value IsNot Nothing AndAlso Not _isSyncingCompany Then
                    _isSyncingCompany = True
                    SelectedSectionCompanyId = value.CompanyId
                    _isSyncingCompany = False
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Example: a company named "Main Store" with code "MS" is shown as "Main Store (MS)".
    ''' </summary>
    Public ReadOnly Property SelectedCompanyNameText As String
        Get
            If SelectedSectionCompany IsNot Nothing Then
                Return $"{SelectedSectionCompany.CompanyName} ({SelectedSectionCompany.CompanyCode})"
            End If
            Return "No Company Selected"
        End Get
    End Property

    ' Sections catalog for simple view permissions
    Public Property FilterCategoryCommand As ICommand
    Public Property ClearSearchCommand As ICommand
    Private _sectionsList As ObservableCollection(Of CompanySectionItem)
    ''' <summary>
    ''' Replacing the collection rebuilds the filtered view over the new instance and subscribes to
    ''' its items. The constructor instead assigns the field and calls SetupSectionsView directly.
    ''' </summary>
    Public Property SectionsList As ObservableCollection(Of CompanySectionItem)
        Get
            Return _sectionsList
        End Get
        Set(value As ObservableCollection(Of CompanySectionItem))
            If SetProperty(_sectionsList, value, NameOf(SectionsList)) Then
                SetupSectionsView()
            End If
        End Set
    End Property

    Private _filteredSectionsView As ICollectionView

    ''' <summary>
    ''' Attaches FilterSectionItem to the collection's default view, which every binding to the same
    ''' collection shares, and listens for IsEnabled changes on each item. Removing the handler
    ''' before adding it keeps a repeated call on the same items from subscribing twice, which would
    ''' run the flag sync twice per toggle.
    ''' </summary>
    Private Sub SetupSectionsView()
        If _sectionsList IsNot Nothing Then
            _filteredSectionsView = CollectionViewSource.GetDefaultView(_sectionsList)
            _filteredSectionsView.Filter = AddressOf FilterSectionItem

            ' Subscribe to property changes
            For Each sec In _sectionsList
                RemoveHandler sec.PropertyChanged, AddressOf OnSectionItemPropertyChanged
                AddHandler sec.PropertyChanged, AddressOf OnSectionItemPropertyChanged
            Next
        End If
        OnPropertyChanged(NameOf(FilteredSectionsView))
        OnPropertyChanged(NameOf(ActiveSectionsSummary))
    End Sub

    ''' <summary>
    ''' A checkbox toggle on any catalog item re-derives the menu access flags and the active count
    ''' at once, before anything is saved.
    ''' </summary>
    Private Sub OnSectionItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = NameOf(CompanySectionItem.IsEnabled) Then
            SyncFlagsFromDynamicSections()
            OnPropertyChanged(NameOf(ActiveSectionsSummary))
        End If
    End Sub
    ''' <summary>
    ''' Stays Nothing until SetupSectionsView runs with a non-null list. The constructor runs it, so
    ''' bindings normally receive a view.
    ''' </summary>
    Public ReadOnly Property FilteredSectionsView As ICollectionView
        Get
            Return _filteredSectionsView
        End Get
    End Property

    Private _sectionSearchText As String = ""
    ''' <summary>
    ''' Each change re-runs the filter; ClearSearchCommand empties the text so every item in the
    ''' chosen category shows again.
    ''' </summary>
    Public Property SectionSearchText As String
        Get
            Return _sectionSearchText
        End Get
        Set(value As String)
            If SetProperty(_sectionSearchText, value, NameOf(SectionSearchText)) Then
                RefreshSectionsFilter()
            End If
        End Set
    End Property

    Private _selectedCategoryFilter As String = "All"
    ''' <summary>
    ''' Set by FilterCategoryCommand from the button's parameter text. A change refreshes the filter
    ''' and raises every IsCategory property, because each compares against this one value and at
    ''' most one of them can be true.
    ''' </summary>
    Public Property SelectedCategoryFilter As String
        Get
            Return _selectedCategoryFilter
        End Get
        Set(value As String)
            If SetProperty(_selectedCategoryFilter, value, NameOf(SelectedCategoryFilter)) Then
                RefreshSectionsFilter()
                OnPropertyChanged(NameOf(IsCategoryAll))
                OnPropertyChanged(NameOf(IsCategoryRetail))
                OnPropertyChanged(NameOf(IsCategoryWholesale))
                OnPropertyChanged(NameOf(IsCategoryManufacturing))
                OnPropertyChanged(NameOf(IsCategoryAccounts))
                OnPropertyChanged(NameOf(IsCategoryReports))
                OnPropertyChanged(NameOf(IsCategoryConfig))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Null, empty or whitespace also count as All, so the All button stays highlighted when no
    ''' category has been chosen.
    ''' </summary>
    Public ReadOnly Property IsCategoryAll As Boolean
        Get
            Return String.IsNullOrWhiteSpace(_selectedCategoryFilter) OrElse String.Equals(_selectedCategoryFilter, "All", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsCategoryRetail As Boolean
        Get
            Return String.Equals(_selectedCategoryFilter, "Retail & Sales", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsCategoryWholesale As Boolean
        Get
            Return String.Equals(_selectedCategoryFilter, "Inward & Wholesale", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsCategoryManufacturing As Boolean
        Get
            Return String.Equals(_selectedCategoryFilter, "Manufacturing", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsCategoryAccounts As Boolean
        Get
            Return String.Equals(_selectedCategoryFilter, "Financial Accounts", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsCategoryReports As Boolean
        Get
            Return String.Equals(_selectedCategoryFilter, "Reports & Audit", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsCategoryConfig As Boolean
        Get
            Return String.Equals(_selectedCategoryFilter, "Configuration", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Counts over the whole catalog, not only the filtered rows. Example: 12 enabled items out of
    ''' 40 gives "12 / 40 Views Active".
    ''' </summary>
    Public ReadOnly Property ActiveSectionsSummary As String
        Get
            If _sectionsList Is Nothing Then Return "0 / 0 Views Active"
            Dim enabledCount = _sectionsList.Where(Function(s) s.IsEnabled).Count()
            Return $"{enabledCount} / {_sectionsList.Count} Views Active"
        End Get
    End Property

    ''' <summary>
    ''' Refresh re-evaluates FilterSectionItem for every item. The summary notification is raised as
    ''' well, although its count does not depend on the filter.
    ''' </summary>
    Private Sub RefreshSectionsFilter()
        If _filteredSectionsView IsNot Nothing Then
            _filteredSectionsView.Refresh()
        End If
        OnPropertyChanged(NameOf(ActiveSectionsSummary))
    End Sub

    ''' <summary>
    ''' An item must pass both tests. The category test is skipped for "All" or an empty value;
    ''' otherwise Category must match exactly, ignoring case. The search term is trimmed and must
    ''' appear, ignoring case, in DisplayName, Description or Category. Example: " sale " becomes
    ''' "sale" and keeps an item whose category is "Retail &amp; Sales" even if its name lacks the
    ''' word. Objects that are not section items are rejected.
    ''' </summary>
    Private Function FilterSectionItem(obj As Object) As Boolean
        Dim item = TryCast(obj, CompanySectionItem)
        If item Is Nothing Then Return False

        ' Filter by Category
        If Not String.IsNullOrEmpty(_selectedCategoryFilter) AndAlso Not String.Equals(_selectedCategoryFilter, "All", StringComparison.OrdinalIgnoreCase) Then
            If Not String.Equals(item.Category, _selectedCategoryFilter, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        End If

        ' Filter by Search Text
        If Not String.IsNullOrWhiteSpace(_sectionSearchText) Then
            Dim term = _sectionSearchText.Trim()
            Dim matchName = item.DisplayName IsNot Nothing AndAlso item.DisplayName.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0
            Dim matchDesc = item.Description IsNot Nothing AndAlso item.Description.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0
            Dim matchCategory = item.Category IsNot Nothing AndAlso item.Category.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0
            If Not matchName AndAlso Not matchDesc AndAlso Not matchCategory Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Helper method to synchronize the simple boolean flags for menu permissions 
    ''' from the dynamic sections list items.
    ''' </summary>
    Private Sub SyncFlagsFromDynamicSections()
        ' Each flag becomes true when at least one item with that ParentSectionKey is enabled.
        ' Example: three Reports items with only one enabled still gives CanAccessReports true. A
        ' key with no items in the catalog yields false, because Any on an empty sequence is
        ' false. The backing fields are written directly and each notification is raised
        ' unconditionally. When the list is Nothing the flags keep their previous values, which
        ' start as true.
        If _sectionsList IsNot Nothing Then
            _canAccessRetail = _sectionsList.Where(Function(i) i.ParentSectionKey = "RetailRate").Any(Function(i) i.IsEnabled)
            OnPropertyChanged(NameOf(CanAccessRetail))

            _canAccessPurchase = _sectionsList.Where(Function(i) i.ParentSectionKey = "Purchase").Any(Function(i) i.IsEnabled)
            OnPropertyChanged(NameOf(CanAccessPurchase))

            _canAccessIssueSales = _sectionsList.Where(Function(i) i.ParentSectionKey = "IssueSales").Any(Function(i) i.IsEnabled)
            OnPropertyChanged(NameOf(CanAccessIssueSales))

            _canAccessBarcoding = _sectionsList.Where(Function(i) i.ParentSectionKey = "Barcoding").Any(Function(i) i.IsEnabled)
            OnPropertyChanged(NameOf(CanAccessBarcoding))

            _canAccessCreditDebitNote = _sectionsList.Where(Function(i) i.ParentSectionKey = "CreditDebitNote").Any(Function(i) i.IsEnabled)
            OnPropertyChanged(NameOf(CanAccessCreditDebitNote))

            _canAccessEInvoiceEWaybill = _sectionsList.Where(Function(i) i.ParentSectionKey = "EInvoiceEWaybill").Any(Function(i) i.IsEnabled)
            OnPropertyChanged(NameOf(CanAccessEInvoiceEWaybill))

            _canAccessReports = _sectionsList.Where(Function(i) i.ParentSectionKey = "Reports").Any(Function(i) i.IsEnabled)
            OnPropertyChanged(NameOf(CanAccessReports))

            _canAccessAccounts = _sectionsList.Where(Function(i) i.ParentSectionKey = "Accounts").Any(Function(i) i.IsEnabled)
            OnPropertyChanged(NameOf(CanAccessAccounts))

            _canAccessRefining = _sectionsList.Where(Function(i) i.ParentSectionKey = "Refining").Any(Function(i) i.IsEnabled)
            OnPropertyChanged(NameOf(CanAccessRefining))

            _canAccessSettings = _sectionsList.Where(Function(i) i.ParentSectionKey = "Settings").Any(Function(i) i.IsEnabled)
            OnPropertyChanged(NameOf(CanAccessSettings))

            _canAccessGeneralSettings = _sectionsList.Where(Function(i) i.ParentSectionKey = "GeneralSettings").Any(Function(i) i.IsEnabled)
            OnPropertyChanged(NameOf(CanAccessGeneralSettings))
        End If
    End Sub

    Private _canAccessRetail As Boolean = True
    ''' <summary>
    ''' One of the menu access flags. It starts true and is recomputed from the section catalog by
    ''' SyncFlagsFromDynamicSections whenever sections load or toggle, so a value set directly is
    ''' overwritten on the next sync.
    ''' </summary>
    Public Property CanAccessRetail As Boolean
        Get
            Return _canAccessRetail
        End Get
        Set(value As Boolean)
            SetProperty(_canAccessRetail, value, NameOf(CanAccessRetail))
        End Set
    End Property

    Private _canAccessPurchase As Boolean = True
    Public Property CanAccessPurchase As Boolean
        Get
            Return _canAccessPurchase
        End Get
        Set(value As Boolean)
            SetProperty(_canAccessPurchase, value, NameOf(CanAccessPurchase))
        End Set
    End Property

    Private _canAccessIssueSales As Boolean = True
    Public Property CanAccessIssueSales As Boolean
        Get
            Return _canAccessIssueSales
        End Get
        Set(value As Boolean)
            SetProperty(_canAccessIssueSales, value, NameOf(CanAccessIssueSales))
        End Set
    End Property

    Private _canAccessBarcoding As Boolean = True
    Public Property CanAccessBarcoding As Boolean
        Get
            Return _canAccessBarcoding
        End Get
        Set(value As Boolean)
            SetProperty(_canAccessBarcoding, value, NameOf(CanAccessBarcoding))
        End Set
    End Property

    Private _canAccessCreditDebitNote As Boolean = True
    Public Property CanAccessCreditDebitNote As Boolean
        Get
            Return _canAccessCreditDebitNote
        End Get
        Set(value As Boolean)
            SetProperty(_canAccessCreditDebitNote, value, NameOf(CanAccessCreditDebitNote))
        End Set
    End Property

    Private _canAccessEInvoiceEWaybill As Boolean = True
    Public Property CanAccessEInvoiceEWaybill As Boolean
        Get
            Return _canAccessEInvoiceEWaybill
        End Get
        Set(value As Boolean)
            SetProperty(_canAccessEInvoiceEWaybill, value, NameOf(CanAccessEInvoiceEWaybill))
        End Set
    End Property

    Private _canAccessReports As Boolean = True
    Public Property CanAccessReports As Boolean
        Get
            Return _canAccessReports
        End Get
        Set(value As Boolean)
            SetProperty(_canAccessReports, value, NameOf(CanAccessReports))
        End Set
    End Property

    Private _canAccessAccounts As Boolean = True
    Public Property CanAccessAccounts As Boolean
        Get
            Return _canAccessAccounts
        End Get
        Set(value As Boolean)
            SetProperty(_canAccessAccounts, value, NameOf(CanAccessAccounts))
        End Set
    End Property

    Private _canAccessRefining As Boolean = True
    Public Property CanAccessRefining As Boolean
        Get
            Return _canAccessRefining
        End Get
        Set(value As Boolean)
            SetProperty(_canAccessRefining, value, NameOf(CanAccessRefining))
        End Set
    End Property

    Private _canAccessSettings As Boolean = True
    Public Property CanAccessSettings As Boolean
        Get
            Return _canAccessSettings
        End Get
        Set(value As Boolean)
            SetProperty(_canAccessSettings, value, NameOf(CanAccessSettings))
        End Set
    End Property

    ''' <summary>
    ''' Has no field of its own: it reads and writes _canAccessSettings, so toggling it also changes
    ''' CanAccessSettings. The setter raises that property's notification to keep both bindings in
    ''' step.
    ''' </summary>
    Public Property CanAccessAdvanceSettings As Boolean
        Get
            Return _canAccessSettings ' Mapping to parent settings toggle
        End Get
        Set(value As Boolean)
            SetProperty(_canAccessSettings, value, NameOf(CanAccessAdvanceSettings))
            OnPropertyChanged(NameOf(CanAccessSettings))
        End Set
    End Property

    Private _canAccessUserManagement As Boolean = True
    Public Property CanAccessUserManagement As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Private _canAccessGeneralSettings As Boolean = True
    Public Property CanAccessGeneralSettings As Boolean
        Get
            Return _canAccessGeneralSettings
        End Get
        Set(value As Boolean)
            SetProperty(_canAccessGeneralSettings, value, NameOf(CanAccessGeneralSettings))
        End Set
    End Property

    ' Status Notifications
    Private _statusMessage As String = ""
    ''' <summary>
    ''' Single status line shared by every operation in the panel. Most writers also set
    ''' IsErrorMessage so the view can style the text.
    ''' </summary>
    Public Property StatusMessage As String
        Get
            Return _statusMessage
        End Get
        Set(value As String)
            SetProperty(_statusMessage, value, NameOf(StatusMessage))
        End Set
    End Property

    Private _isErrorMessage As Boolean = False
    Public Property IsErrorMessage As Boolean
        Get
            Return _isErrorMessage
        End Get
        Set(value As Boolean)
            SetProperty(_isErrorMessage, value, NameOf(IsErrorMessage))
        End Set
    End Property

    ' Selected Active Tab in Manage Companies
    Private _selectedTabIndex As Integer = 0
    ''' <summary>
    ''' Index of the visible tab; SwitchToSectionsForCompany sets it to 1 to open the section tab.
    ''' </summary>
    Public Property SelectedTabIndex As Integer
        Get
            Return _selectedTabIndex
        End Get
        Set(value As Integer)
            SetProperty(_selectedTabIndex, value, NameOf(SelectedTabIndex))
        End Set
    End Property

    ' Commands
    Public Property SaveCompanyCommand As ICommand
    Public Property ClearCompanyCommand As ICommand
    Public Property DeleteCompanyCommand As ICommand
    Public Property SaveSectionPermissionsCommand As ICommand
    Public Property SelectAllSectionsCommand As ICommand
    Public Property ClearAllSectionsCommand As ICommand
    Public Property ResetSectionPermissionsCommand As ICommand
    Public Property RefreshCommand As ICommand

    ''' <summary>
    ''' All commands are created before any data is loaded. The sections catalog and its view are
    ''' set up before LoadCompanies, because LoadCompanies may pick a default section company, and
    ''' that setter loads flags into _sectionsList. LoadCompanies also runs before
    ''' LoadNodesAndLicences because the node company checkboxes are built from CompaniesList. Every
    ''' load here is a synchronous call made while the view model is being constructed.
    ''' </summary>
    Public Sub New()
        ' Initialize actions
        SaveCompanyCommand = New RelayCommand(AddressOf ExecuteSaveCompany)
        ClearCompanyCommand = New RelayCommand(AddressOf ExecuteClearCompany)
        DeleteCompanyCommand = New RelayCommand(AddressOf ExecuteDeleteCompany)
        SaveSectionPermissionsCommand = New RelayCommand(AddressOf ExecuteSaveSectionPermissions)
        SelectAllSectionsCommand = New RelayCommand(AddressOf ExecuteSelectAllSections)
        ClearAllSectionsCommand = New RelayCommand(AddressOf ExecuteClearAllSections)
        ResetSectionPermissionsCommand = New RelayCommand(AddressOf ExecuteResetSectionPermissions)
        ' The command parameter goes through Convert.ToString, so a null parameter becomes an
        ' empty string, which FilterSectionItem treats as no category filter.
        FilterCategoryCommand = New RelayCommand(Sub(cat)
                                                     SelectedCategoryFilter = Convert.ToString(cat)
                                                 End Sub)
        ClearSearchCommand = New RelayCommand(Sub()
                                                  SectionSearchText = ""
                                              End Sub)

        SaveNodeCommand = New RelayCommand(AddressOf ExecuteSaveNode)
        ClearNodeCommand = New RelayCommand(AddressOf ExecuteClearNode)
        RegisterCurrentPcCommand = New RelayCommand(AddressOf ExecuteRegisterCurrentPc)
        DeleteNodeCommand = New RelayCommand(AddressOf ExecuteDeleteNode)
        SaveLicenceLimitCommand = New RelayCommand(AddressOf ExecuteSaveLicenceLimit)
        ViewNodeHistoryCommand = New RelayCommand(AddressOf ExecuteViewNodeHistory)
        CloseNodeHistoryCommand = New RelayCommand(Sub()
                                                       IsHistoryPanelVisible = False
                                                   End Sub)
        ' The parameter names a node filter. Any other text matches none of the IsNodeFilter
        ' properties, so FilterNodeItem applies no status test.
        FilterNodesCommand = New RelayCommand(Sub(f)
                                                  SelectedNodeFilter = Convert.ToString(f)
                                              End Sub)
        ClearNodeSearchCommand = New RelayCommand(Sub()
                                                      NodeSearchText = ""
                                                  End Sub)

        ' Sections catalog: a new ObservableCollection over a fresh copy of the default catalog.
        _sectionsList = New ObservableCollection(Of CompanySectionItem)(CompanySectionPermissions.GetDefaultSectionCatalog())
        SetupSectionsView()

        SetupNodesView()

        ' Reloads companies, the selected company's sections and the device data, in the same
        ' order the constructor uses.
        RefreshCommand = New RelayCommand(Sub()
                                              LoadCompanies()
                                              If SelectedSectionCompanyId > 0 Then
                                                  LoadCompanySections(SelectedSectionCompanyId)
                                              End If
                                              LoadNodesAndLicences()
                                          End Sub)

        ' Ensure current device is registered if needed, then initialize data lists
        DeviceIdentityService.EnsureDeviceRegistered(True)

        LoadCompanies()
        LoadNodesAndLicences()
    End Sub

    ''' <summary>
    ''' Load all companies from registry.
    ''' </summary>
    Public Sub LoadCompanies()
        ' Sends GET_COMPANIES with the other parameters blank or zero, then rebuilds both company
        ' lists from the first result table. Section permissions for all companies are fetched
        ' once as a dictionary keyed by company id, so each row is matched without another query.
        ' Both lists are cleared only after both fetches succeed. An exception during the row loop
        ' leaves them partly filled and is reported through StatusMessage.
        Try
            Dim jsonParams = GarsaVia.Utilities.SerializeJson(New Dictionary(Of String, Object) From {
                {"p_OpMode", "GET_COMPANIES"},
                {"p_CompanyId", 0},
                {"p_CompanyCode", ""},
                {"p_CompanyName", ""},
                {"p_DatabaseName", ""},
                {"p_IsActive", 1},
                {"p_SessionId", 0},
                {"p_SessionName", ""},
                {"p_StartDate", ""},
                {"p_EndDate", ""},
                {"p_IsCurrentSession", 0}
            })

            Dim ds = _dbHelper.MySelectSP_mysql("COMMON", "sp_Ctrl_ManageCompanies", jsonParams)

            ' Fetch all company section permissions efficiently in one query
            Dim sectionsDict = CompanySectionService.GetAllCompanySections()

            CompaniesList.Clear()
            CompanyDropdownList.Clear()

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim compId = Convert.ToInt32(row("CompanyId"))

                    ' Retrieve section permission model from the dictionary (no extra DB query per item)
                    Dim model As CompanySectionPermissions = Nothing
                    ' A company with no stored permissions gets a new model carrying only its id,
                    ' so SectionsModel is never Nothing.
                    If Not sectionsDict.TryGetValue(compId, model) Then
                        ' Fallback
                        model = New CompanySectionPermissions With {.CompanyId = compId}
                    End If

                    ' Text columns are trimmed. A null CreatedAt becomes an empty string and
                    ' otherwise is formatted as yyyy-MM-dd; null session columns become "-" and a
                    ' null user count becomes 0. CompanyId and IsActive are converted without null
                    ' checks, so a DBNull in either throws into the Catch below.
                    Dim c As New CompanyItemModel With {
                        .CompanyId = compId,
                        .CompanyCode = row("CompanyCode").ToString().Trim(),
                        .CompanyName = row("CompanyName").ToString().Trim(),
                        .DatabaseName = row("DatabaseName").ToString().Trim(),
                        .IsActive = Convert.ToBoolean(row("IsActive")),
                        .CreatedAt = If(row("CreatedAt") IsNot DBNull.Value, Convert.ToDateTime(row("CreatedAt")).ToString("yyyy-MM-dd"), ""),
                        .SessionsList = If(row("SessionsList") IsNot DBNull.Value, row("SessionsList").ToString(), "-"),
                        .CurrentSessionName = If(row("CurrentSessionName") IsNot DBNull.Value, row("CurrentSessionName").ToString(), "-"),
                        .AssignedUsersCount = If(row("AssignedUsersCount") IsNot DBNull.Value, Convert.ToInt32(row("AssignedUsersCount")), 0),
                        .SectionsSummary = model.SummaryText,
                        .SectionsModel = model
                    }
                    ' The same instance goes into both lists, so a change made through one is seen
                    ' through the other.
                    CompaniesList.Add(c)
                    CompanyDropdownList.Add(c)
                Next
            End If

            ' Pick defaults to prevent selection errors
            If SelectedSectionCompanyId = 0 AndAlso CompanyDropdownList.Count > 0 Then
                ' Moving the id off 0 runs its setter, which loads that company's sections. When
                ' an id is already chosen, the next branch reloads it explicitly, because
                ' assigning the same id again would not trigger the setter.
                SelectedSectionCompanyId = CompanyDropdownList(0).CompanyId
            ElseIf SelectedSectionCompanyId > 0 Then
                LoadCompanySections(SelectedSectionCompanyId)
            End If

            ' This fills only an unset source. A source chosen earlier is kept even if that
            ' company is no longer listed, in which case ExecuteSaveCompany rejects it as an
            ' invalid source.
            If SelectedSourceCompanyId = 0 AndAlso CompaniesList.Count > 0 Then
                SelectedSourceCompanyId = CompaniesList(0).CompanyId
            End If

        Catch ex As Exception
            StatusMessage = "Error loading companies: " & ex.Message
            IsErrorMessage = True
        End Try
    End Sub

    ''' <summary>
    ''' Load section access permissions for a selected company and sync observables.
    ''' </summary>
    Public Sub LoadCompanySections(companyId As Integer)
        ' Zero or negative ids are ignored without touching the catalog or the status line.
        If companyId <= 0 Then Return

        Try
            ' The model is handed the shared catalog list rather than a new one, and _sectionsList
            ' keeps its reference. As a result, FilteredSectionsView and the item subscriptions
            ' made in SetupSectionsView remain attached.
            Dim model = CompanySectionService.GetCompanySections(companyId)
            model.SyncToSectionsList(_sectionsList)

            ' Synchronize simple menu view flags from dynamic SectionsList items
            SyncFlagsFromDynamicSections()

            ' Notify summary tags update
            OnPropertyChanged(NameOf(ActiveSectionsSummary))

            ' The success message needs the company's name, so it is written only when the id is
            ' found in CompanyDropdownList; otherwise the previous status stays.
            Dim comp = CompanyDropdownList.FirstOrDefault(Function(c) c.CompanyId = companyId)
            If comp IsNot Nothing Then
                StatusMessage = $"Loaded section permissions for '{comp.CompanyName}' ({model.SummaryText})."
                IsErrorMessage = False
            End If

        Catch ex As Exception
            StatusMessage = "Error loading company sections: " & ex.Message
            IsErrorMessage = True
        End Try
    End Sub

    ''' <summary>
    ''' Save section permissions for the selected company in SectionSelection tab.
    ''' </summary>
    Private Sub ExecuteSaveSectionPermissions()
        ' Saving needs a chosen company; the check warns and returns before any database work.
        If SelectedSectionCompanyId <= 0 Then
            CustomMessageBox.ShowBox("Please select a company to update its section permissions.", MsgBoxStyle.Exclamation, "Selection Required")
            Return
        End If

        Try
            ' The model is built fresh from the catalog's current checkbox states, so what gets
            ' stored is exactly what the checkboxes show now, including toggles not yet saved.
            Dim model As New CompanySectionPermissions With {
                .CompanyId = SelectedSectionCompanyId
            }
            model.SyncFromSectionsList(_sectionsList)

            ' Update DB
            If CompanySectionService.SaveCompanySections(model) Then
                ' 1. Update in-memory company model summary
                Dim comp = CompaniesList.FirstOrDefault(Function(c) c.CompanyId = SelectedSectionCompanyId)
                ' The edited company first receives the new summary and a clone of the saved
                ' model. The refetch below then replaces the summary and model of every company
                ' that has stored permissions, this one included.
                If comp IsNot Nothing Then
                    comp.SectionsSummary = model.SummaryText
                    comp.SectionsModel = model.Clone()
                End If

                ' 1b. Update summaries for ALL items from a fresh single database fetch
                Dim sectionsDict = CompanySectionService.GetAllCompanySections()
                For Each c In CompaniesList
                    Dim sm As CompanySectionPermissions = Nothing
                    If sectionsDict.TryGetValue(c.CompanyId, sm) Then
                        c.SectionsSummary = sm.SummaryText
                        c.SectionsModel = sm
                    End If
                Next


                ' 2. Update current logged-in session sections if the company being edited matches the logged-in company
                Dim companyName As String = If(comp IsNot Nothing, comp.CompanyName, "Company")
                ' Any exception in the live-session update is swallowed. If the database write
                ' succeeded but the running session could not be refreshed, the save is still
                ' reported as successful.
                Try
                    If Application.Current IsNot Nothing AndAlso Application.Current.Resources IsNot Nothing Then
                        Dim currentCompanyId As Integer = 0
                        ' The logged-in company id is read from application resources as text and
                        ' parsed. A missing or unparsable value leaves 0, which turns off the id
                        ' comparison below.
                        If Application.Current.Resources.Contains("CurrentCompanyId") AndAlso Application.Current.Resources("CurrentCompanyId") IsNot Nothing Then
                            Integer.TryParse(Application.Current.Resources("CurrentCompanyId").ToString(), currentCompanyId)
                        End If
                        Dim currentCompanyName As String = If(Application.Current.Resources.Contains("CurrentCompany"), Convert.ToString(Application.Current.Resources("CurrentCompany")), "")

                        ' The saved company counts as the logged-in one when the ids match or,
                        ' failing that, when the resource company name equals its name, ignoring
                        ' case and surrounding spaces. Only then are the live session's
                        ' permissions and menu updated; saving another company's sections changes
                        ' only the database and this panel.
                        If (currentCompanyId > 0 AndAlso currentCompanyId = SelectedSectionCompanyId) OrElse
                           (Not String.IsNullOrWhiteSpace(currentCompanyName) AndAlso comp IsNot Nothing AndAlso String.Equals(currentCompanyName.Trim(), comp.CompanyName.Trim(), StringComparison.OrdinalIgnoreCase)) Then

                            ' Update App resources synchronously
                            Application.Current.Resources("CurrentCompanySections") = model.Clone()

                            ' Get current logged-in user active row and role
                            Dim userRowData = If(Application.Current.Resources.Contains("CurrentUserRow"), TryCast(Application.Current.Resources("CurrentUserRow"), DataRow), Nothing)
                            Dim roleFromDb As String = If(Application.Current.Resources.Contains("CurrentUserRole"), Convert.ToString(Application.Current.Resources("CurrentUserRole")), "")
                            ' SUPER implies admin: role "super" sets both flags, "admin" sets only
                            ' isAdminFlag, and any other or missing role leaves both false. Both
                            ' comparisons ignore case.
                            Dim isSuperFlag As Boolean = String.Equals(roleFromDb, "SUPER", StringComparison.OrdinalIgnoreCase)
                            Dim isAdminFlag As Boolean = isSuperFlag OrElse String.Equals(roleFromDb, "ADMIN", StringComparison.OrdinalIgnoreCase)

                            ' Apply standard session view permissions (syncs userRowData to show view grants or deny revoked ones)
                            CompanySectionService.ApplySessionViewPermissions(userRowData, model, isSuperFlag, isAdminFlag, Nothing)

                            ' Refresh the visible menu access live
                            Dim mainWin = Application.Current.MainWindow
                            ' The menu is refreshed only when the main window's DataContext is a
                            ' MainViewModel; with any other DataContext the refresh is skipped.
                            If mainWin IsNot Nothing AndAlso TypeOf mainWin.DataContext Is MainViewModel Then
                                Dim mainVm = DirectCast(mainWin.DataContext, MainViewModel)
                                mainVm.RefreshMenuAccess()
                            End If
                        End If
                    End If
                Catch
                    ' Ignore runtime UI application errors
                End Try

                ' The message and summary come from the saved model; companyName falls back to
                ' "Company" when the id is not in CompaniesList.
                Dim msg = $"Section access permissions updated successfully for '{companyName}' ({model.SummaryText})!"
                CustomMessageBox.ShowBox(msg, MsgBoxStyle.Information, "Permissions Saved")
                StatusMessage = msg
                IsErrorMessage = False
            Else
                ' A false return from SaveCompanySections is reported here. An exception instead
                ' lands in the Catch below, which shows the exception text.
                CustomMessageBox.ShowBox("Failed to save section permissions to database.", MsgBoxStyle.Critical, "Save Failed")
                StatusMessage = "Failed to save section permissions."
                IsErrorMessage = True
            End If

        Catch ex As Exception
            CustomMessageBox.ShowBox("Error saving section permissions: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            StatusMessage = ex.Message
            IsErrorMessage = True
        End Try
    End Sub

    ''' <summary>
    ''' Enumerating the collection view yields only items that pass the current category and search
    ''' filter, so only the visible rows are switched on; the full list is used only when no view
    ''' exists. The flags and summary are recalculated again at the end. Nothing is saved until
    ''' SaveSectionPermissionsCommand runs.
    ''' </summary>
    Private Sub ExecuteSelectAllSections()
        If _filteredSectionsView IsNot Nothing Then
            For Each item In _filteredSectionsView.Cast(Of CompanySectionItem)()
                item.IsEnabled = True
            Next
        ElseIf _sectionsList IsNot Nothing Then
            For Each item In _sectionsList
                item.IsEnabled = True
            Next
        End If
        SyncFlagsFromDynamicSections()
        OnPropertyChanged(NameOf(ActiveSectionsSummary))
        StatusMessage = "All visible sections enabled."
    End Sub

    ''' <summary>
    ''' Mirror of ExecuteSelectAllSections: only filtered, visible items are switched off, and the
    ''' change stays unsaved until SaveSectionPermissionsCommand runs.
    ''' </summary>
    Private Sub ExecuteClearAllSections()
        If _filteredSectionsView IsNot Nothing Then
            For Each item In _filteredSectionsView.Cast(Of CompanySectionItem)()
                item.IsEnabled = False
            Next
        ElseIf _sectionsList IsNot Nothing Then
            For Each item In _sectionsList
                item.IsEnabled = False
            Next
        End If
        SyncFlagsFromDynamicSections()
        OnPropertyChanged(NameOf(ActiveSectionsSummary))
        StatusMessage = "All visible sections disabled."
    End Sub

    ''' <summary>
    ''' Discards unsaved toggles by reloading the selected company's stored permissions. With no
    ''' company chosen, nothing happens.
    ''' </summary>
    Private Sub ExecuteResetSectionPermissions()
        If SelectedSectionCompanyId > 0 Then
            LoadCompanySections(SelectedSectionCompanyId)
        End If
    End Sub

    ''' <summary>
    ''' Creates or updates a company, provisioning a new database from a source company when requested.
    ''' </summary>
    Private Async Sub ExecuteSaveCompany()
        ' As an Async Sub it keeps the window responsive while provisioning is awaited, and no
        ' caller can observe its exceptions, so every stage catches its own. The busy check stops
        ' a second save from starting while one is provisioning.
        If IsProvisioningBusy Then Return

        ' Validation runs in a fixed order: code, then name, then database name. It stops at the
        ' first blank field with a warning.
        If String.IsNullOrWhiteSpace(EditCompanyCode) Then
            CustomMessageBox.ShowBox("Please enter a Company Code (e.g. JEWELLERY, SELNELIO).", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If
        If String.IsNullOrWhiteSpace(EditCompanyName) Then
            CustomMessageBox.ShowBox("Please enter the Company Display Name.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If
        If String.IsNullOrWhiteSpace(EditDatabaseName) Then
            CustomMessageBox.ShowBox("Please enter the Database Name for this company.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        ' The database name is normalised once to trimmed lower case and used for both
        ' provisioning and the SAVE_COMPANY call. Example: " ERP_Store " becomes "erp_store".
        Dim targetDbName = EditDatabaseName.Trim().ToLowerInvariant()

        ' Provisioning happens only for a new company with auto-provisioning on. It checks that a
        ' source is chosen, that the source has a database name and that the target differs from
        ' it, then asks for confirmation. Every failed check, or a No answer, returns before
        ' IsProvisioningBusy is set.
        If EditCompanyId = 0 AndAlso AutoProvisionDatabase Then
            If SelectedSourceCompanyId = 0 Then
                CustomMessageBox.ShowBox("Please select an existing source company to copy the database structure from.", MsgBoxStyle.Exclamation, "Source Company Required")
                Return
            End If

            Dim sourceComp = CompaniesList.FirstOrDefault(Function(c) c.CompanyId = SelectedSourceCompanyId)
            If sourceComp Is Nothing OrElse String.IsNullOrWhiteSpace(sourceComp.DatabaseName) Then
                CustomMessageBox.ShowBox("The selected source company does not have a valid database configured.", MsgBoxStyle.Exclamation, "Invalid Source")
                Return
            End If

            Dim sourceDbName = sourceComp.DatabaseName.Trim().ToLowerInvariant()
            ' Example: a source of "erp_main" and a target typed as "ERP_Main" both normalise to
            ' "erp_main" and are rejected, so a database is never cloned onto its own template's
            ' name.
            If sourceDbName.Equals(targetDbName, StringComparison.OrdinalIgnoreCase) Then
                CustomMessageBox.ShowBox($"The new database name '{targetDbName}' cannot be the same as the source template database '{sourceDbName}'.", MsgBoxStyle.Exclamation, "Duplicate Database Name")
                Return
            End If

            Dim copyModeText = If(CopyModeWithData, "STRUCTURE WITH DATA (FULL CLONE)", "STRUCTURE ONLY (WITHOUT DATA - CLEAN)")
            Dim confirmMsg = "Confirm Automated Database Creation & Provisioning:" & vbCrLf & vbCrLf &
                             $"• Source Company: {sourceComp.CompanyName} ({sourceDbName})" & vbCrLf &
                             $"• Target Database: {targetDbName}" & vbCrLf &
                             $"• Copy Mode: {copyModeText}" & vbCrLf & vbCrLf &
                             "This will automatically create the database, tables, views, and stored procedures on the server." & vbCrLf &
                             "Do you want to proceed?"
            If CustomMessageBox.ShowBox(confirmMsg, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Database Creation") <> MsgBoxResult.Yes Then
                Return
            End If

            ' From here the busy flag is set. Each early return below clears it itself, and the
            ' outer Finally clears it on the registration path.
            IsProvisioningBusy = True
            ProvisioningProgressText = $"Initializing database `{targetDbName}`..."
            StatusMessage = ProvisioningProgressText

            Try
                ' The progress callback writes both the progress text and the status line, so the
                ' panel shows each step the provisioner reports.
                Dim result = Await CompanyDatabaseProvisioner.ProvisionCompanyDatabaseAsync(sourceDbName, targetDbName, CopyModeWithData,
                                                                                           Sub(status)
                                                                                               ProvisioningProgressText = status
                                                                                               StatusMessage = status
                                                                                           End Sub)
                ' When provisioning reports failure, the method stops before registration, so no
                ' registry row is written for that target database.
                If Not result.Success Then
                    IsProvisioningBusy = False
                    CustomMessageBox.ShowBox("Automated database creation failed:" & vbCrLf & vbCrLf & result.Message, MsgBoxStyle.Critical, "Provisioning Error")
                    StatusMessage = result.Message
                    IsErrorMessage = True
                    Return
                End If

                ProvisioningProgressText = "Registering company in ERP registry..."
                StatusMessage = ProvisioningProgressText
            Catch ex As Exception
                IsProvisioningBusy = False
                CustomMessageBox.ShowBox("Database provisioning encountered an unexpected error:" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Error")
                StatusMessage = ex.Message
                IsErrorMessage = True
                Return
            End Try
        End If

        ' The outer Try exists for its Finally, which clears the busy flag and progress text on
        ' every registration path. The inner Try turns exceptions into a message box and an error
        ' status.
        Try
            Try
                ' The same SAVE_COMPANY operation is sent for new and existing companies,
                ' distinguished by p_CompanyId, which is 0 for a new one. The code is sent trimmed
                ' and upper-cased and the active flag as 1 or 0. A blank session name is replaced
                ' by the default, and the session is always flagged as current.
                Dim jsonParams = GarsaVia.Utilities.SerializeJson(New Dictionary(Of String, Object) From {
                    {"p_OpMode", "SAVE_COMPANY"},
                    {"p_CompanyId", EditCompanyId},
                    {"p_CompanyCode", EditCompanyCode.Trim().ToUpper()},
                    {"p_CompanyName", EditCompanyName.Trim()},
                    {"p_DatabaseName", targetDbName},
                    {"p_IsActive", If(EditIsCompanyActive, 1, 0)},
                    {"p_SessionId", 0},
                    {"p_SessionName", If(Not String.IsNullOrWhiteSpace(EditInitialSessionName), EditInitialSessionName.Trim(), "2026-2027")},
                    {"p_StartDate", "2026-04-01"},
                    {"p_EndDate", "2027-03-31"},
                    {"p_IsCurrentSession", 1}
                })

                Dim ds = _dbHelper.MySelectSP_mysql("COMMON", "sp_Ctrl_ManageCompanies", jsonParams)
                ' The procedure answers with a Status and Message row. An empty result shows
                ' nothing, and only the Finally block runs.
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    Dim row = ds.Tables(0).Rows(0)
                    Dim resStatus = row("Status").ToString()
                    Dim resMessage = row("Message").ToString()

                    If String.Equals(resStatus, "SUCCESS", StringComparison.OrdinalIgnoreCase) Then
                        Dim successMsg = resMessage
                        If EditCompanyId = 0 AndAlso AutoProvisionDatabase Then
                            successMsg = successMsg & vbCrLf & vbCrLf & $"Database '{targetDbName}' was created with all tables and stored procedures successfully!"
                        End If
                        CustomMessageBox.ShowBox(successMsg, MsgBoxStyle.Information, "Company Created")
                        StatusMessage = successMsg
                        IsErrorMessage = False
                        ' Reloading refreshes both company lists and, through the selected section
                        ' company, the catalog, before the new company's defaults are written.
                        LoadCompanies()

                        ' Give the new company the default section permissions
                        Dim newCompanyId = If(row.Table.Columns.Contains("CompanyId") AndAlso Not IsDBNull(row("CompanyId")), Convert.ToInt32(row("CompanyId")), 0)
                        ' newCompanyId comes from the result row's CompanyId column when that
                        ' column exists and is not null, else 0. Example: a returned 14 saves a
                        ' default permissions model for company 14; 0 skips this step.
                        If newCompanyId > 0 Then
                            CompanySectionService.SaveCompanySections(New CompanySectionPermissions With {.CompanyId = newCompanyId})
                        End If

                        ' Clearing runs after LoadCompanies, so any source-company default it
                        ' picks comes from the reloaded list.
                        ExecuteClearCompany()
                    Else
                        CustomMessageBox.ShowBox(resMessage, MsgBoxStyle.Exclamation, "Error")
                        StatusMessage = resMessage
                        IsErrorMessage = True
                    End If
                End If
            Catch ex As Exception
                CustomMessageBox.ShowBox("Failed to register company: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                StatusMessage = ex.Message
                IsErrorMessage = True
            End Try
        Finally
            IsProvisioningBusy = False
            ProvisioningProgressText = ""
        End Try
    End Sub

    ''' <summary>
    ''' Resets the form for a new company. SelectedCompany is cleared first; its setter ignores
    ''' Nothing, so every field is reset explicitly afterwards. A source company already chosen is
    ''' kept; otherwise the first company becomes the default.
    ''' </summary>
    Private Sub ExecuteClearCompany()
        SelectedCompany = Nothing
        EditCompanyId = 0
        EditCompanyCode = ""
        EditCompanyName = ""
        EditDatabaseName = ""
        EditInitialSessionName = "2026-2027"
        EditIsCompanyActive = True
        AutoProvisionDatabase = True
        CopyModeWithData = False
        If SelectedSourceCompanyId = 0 AndAlso CompaniesList.Count > 0 Then
            SelectedSourceCompanyId = CompaniesList(0).CompanyId
        End If
        StatusMessage = "New company form ready."
        IsErrorMessage = False
    End Sub

    Private Sub ExecuteDeleteCompany()
        ' Only an existing company can be deleted. A new-company form has id 0 and is refused
        ' before the confirmation prompt.
        If EditCompanyId <= 0 Then
            CustomMessageBox.ShowBox("Please select an existing company to delete.", MsgBoxStyle.Exclamation, "Selection Required")
            Return
        End If

        Dim answer = CustomMessageBox.ShowBox($"Are you sure you want to delete company '{EditCompanyName}' ({EditCompanyCode})? This action cannot be undone.", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Company Deletion")
        If answer = MsgBoxResult.Yes Then
            Try
                ' DELETE_COMPANY needs only the id; the other parameters are sent blank or zero,
                ' as in GET_COMPANIES.
                Dim jsonParams = GarsaVia.Utilities.SerializeJson(New Dictionary(Of String, Object) From {
                    {"p_OpMode", "DELETE_COMPANY"},
                    {"p_CompanyId", EditCompanyId},
                    {"p_CompanyCode", ""},
                    {"p_CompanyName", ""},
                    {"p_DatabaseName", ""},
                    {"p_IsActive", 0},
                    {"p_SessionId", 0},
                    {"p_SessionName", ""},
                    {"p_StartDate", ""},
                    {"p_EndDate", ""},
                    {"p_IsCurrentSession", 0}
                })

                Dim ds = _dbHelper.MySelectSP_mysql("COMMON", "sp_Ctrl_ManageCompanies", jsonParams)
                ' On success the lists are reloaded and the form is cleared. A failed status shows
                ' the procedure's message and keeps the form filled for another attempt.
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    Dim row = ds.Tables(0).Rows(0)
                    Dim resStatus = row("Status").ToString()
                    Dim resMessage = row("Message").ToString()

                    If resStatus.Equals("SUCCESS", StringComparison.OrdinalIgnoreCase) Then
                        CustomMessageBox.ShowBox(resMessage, MsgBoxStyle.Information, "Company Deleted")
                        LoadCompanies()
                        ExecuteClearCompany()
                    Else
                        CustomMessageBox.ShowBox(resMessage, MsgBoxStyle.Exclamation, "Delete Failed")
                    End If
                End If
            Catch ex As Exception
                CustomMessageBox.ShowBox("Error deleting company: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Pre-selects a company for section permission configuration when user navigates from the companies table.
    ''' </summary>
    Public Sub SwitchToSectionsForCompany(comp As CompanyItemModel)
        ' Setting the id reloads that company's sections through the id setter before the tab
        ' switches. Choosing the company already set leaves the catalog as it is.
        If comp Is Nothing Then Return
        SelectedSectionCompanyId = comp.CompanyId
        SelectedTabIndex = 1 ' Switch tab to Section Selection
    End Sub

#Region "Registered Nodes & Per-Company Licence Limits"

    ''' <summary>
    ''' Command to save/update a registered PC in the device registry.
    ''' </summary>
    Public Property SaveNodeCommand As ICommand

    ''' <summary>
    ''' Command to clear the registered PC form fields.
    ''' </summary>
    Public Property ClearNodeCommand As ICommand

    ''' <summary>
    ''' Command to load the current computer into the registration form.
    ''' </summary>
    Public Property RegisterCurrentPcCommand As ICommand

    ''' <summary>
    ''' Command to delete the currently selected registered PC.
    ''' </summary>
    Public Property DeleteNodeCommand As ICommand

    ''' <summary>
    ''' Command to save/update the maximum allowed nodes for a specific company's licence.
    ''' </summary>
    Public Property SaveLicenceLimitCommand As ICommand

    ''' <summary>
    ''' Command to view the login history for the currently selected/registered PC.
    ''' </summary>
    Public Property ViewNodeHistoryCommand As ICommand

    ''' <summary>
    ''' Command to close the login history panel.
    ''' </summary>
    Public Property CloseNodeHistoryCommand As ICommand

    ''' <summary>
    ''' Command to filter registered devices list by status (All, Active, Pending, Inactive30).
    ''' </summary>
    Public Property FilterNodesCommand As ICommand

    ''' <summary>
    ''' Command to clear the registered devices search text field.
    ''' </summary>
    Public Property ClearNodeSearchCommand As ICommand

    ''' <summary>
    ''' Collection of all registered PC / Workstation devices.
    ''' </summary>
    Private _registeredNodesList As New ObservableCollection(Of RegisteredNodeItemModel)()
    ''' <summary>
    ''' Rows shown in the devices table. LoadNodesAndLicences clears and refills this instance,
    ''' which FilteredNodesView was built over in SetupNodesView, so the existing view keeps
    ''' working.
    ''' </summary>
    Public Property RegisteredNodesList As ObservableCollection(Of RegisteredNodeItemModel)
        Get
            Return _registeredNodesList
        End Get
        Set(value As ObservableCollection(Of RegisteredNodeItemModel))
            SetProperty(_registeredNodesList, value, NameOf(RegisteredNodesList))
        End Set
    End Property

    ''' <summary>
    ''' Filtered view of the registered devices collection.
    ''' </summary>
    Private _filteredNodesView As ICollectionView
    ''' <summary>
    ''' Filtered by FilterNodeItem; search and filter changes call Refresh on it.
    ''' </summary>
    Public Property FilteredNodesView As ICollectionView
        Get
            Return _filteredNodesView
        End Get
        Set(value As ICollectionView)
            SetProperty(_filteredNodesView, value, NameOf(FilteredNodesView))
        End Set
    End Property

    ''' <summary>
    ''' Collection of per-company node licence statistics (MaxNodes vs ActiveNodes vs Available slots).
    ''' </summary>
    Private _companyLicenceCounters As New ObservableCollection(Of CompanyLicenceCounterModel)()
    ''' <summary>
    ''' One entry per company returned by GET_COMPANY_LICENCES. ExecuteSaveLicenceLimit expects one
    ''' of these entries as its command parameter.
    ''' </summary>
    Public Property CompanyLicenceCounters As ObservableCollection(Of CompanyLicenceCounterModel)
        Get
            Return _companyLicenceCounters
        End Get
        Set(value As ObservableCollection(Of CompanyLicenceCounterModel))
            SetProperty(_companyLicenceCounters, value, NameOf(CompanyLicenceCounters))
        End Set
    End Property

    ''' <summary>
    ''' Collection of company options displayed as checkboxes to assign companies to a node registration.
    ''' </summary>
    Private _nodeCompanyCheckboxes As New ObservableCollection(Of NodeCompanyOptionModel)()
    ''' <summary>
    ''' Checkbox list of active companies used to assign companies to the device in the form.
    ''' ExecuteSaveNode sends the ticked ids.
    ''' </summary>
    Public Property NodeCompanyCheckboxes As ObservableCollection(Of NodeCompanyOptionModel)
        Get
            Return _nodeCompanyCheckboxes
        End Get
        Set(value As ObservableCollection(Of NodeCompanyOptionModel))
            SetProperty(_nodeCompanyCheckboxes, value, NameOf(NodeCompanyCheckboxes))
        End Set
    End Property

    ''' <summary>
    ''' Collection of login history (updated when viewing history).
    ''' </summary>
    Private _nodeLoginHistoryList As New ObservableCollection(Of NodeLoginHistoryItemModel)()
    ''' <summary>
    ''' Filled by ExecuteViewNodeHistory and shown in the overlay that IsHistoryPanelVisible
    ''' controls.
    ''' </summary>
    Public Property NodeLoginHistoryList As ObservableCollection(Of NodeLoginHistoryItemModel)
        Get
            Return _nodeLoginHistoryList
        End Get
        Set(value As ObservableCollection(Of NodeLoginHistoryItemModel))
            SetProperty(_nodeLoginHistoryList, value, NameOf(NodeLoginHistoryList))
        End Set
    End Property

    Private _isHistoryPanelVisible As Boolean = False
    Public Property IsHistoryPanelVisible As Boolean
        Get
            Return _isHistoryPanelVisible
        End Get
        Set(value As Boolean)
            SetProperty(_isHistoryPanelVisible, value, NameOf(IsHistoryPanelVisible))
        End Set
    End Property

    Private _selectedNode As RegisteredNodeItemModel
    ''' <summary>
    ''' Choosing a device copies it into the form and ticks the checkboxes for its assigned
    ''' companies. Setting Nothing changes no field, so ExecuteClearNode and
    ''' ExecuteRegisterCurrentPc reset the fields themselves.
    ''' </summary>
    Public Property SelectedNode As RegisteredNodeItemModel
        Get
            Return _selectedNode
        End Get
        Set(value As RegisteredNodeItemModel)
            If SetProperty(_selectedNode, value, NameOf(SelectedNode)) AndAlso value IsNot Nothing Then
                ' Populate form fields from the selected registered node
                EditNodeId = value.NodeID
                EditDeviceId = value.DeviceID
                EditDeviceName = value.DeviceName
                EditIsNodeActive = value.IsActive

                ' Sync assigned companies selections checkboxes
                SyncNodeCompanyCheckboxes(value.AssignedCompanyIds)

                StatusMessage = $"Selected PC: {value.DeviceName} ({value.DeviceID})"
                IsErrorMessage = False
            End If
        End Set
    End Property

    ' Form fields for editing registered nodes
    Private _editNodeId As Integer = 0
    ''' <summary>
    ''' 0 means a new registration. The setter raises NodeFormTitle, which is computed from this id.
    ''' </summary>
    Public Property EditNodeId As Integer
        Get
            Return _editNodeId
        End Get
        Set(value As Integer)
            SetProperty(_editNodeId, value, NameOf(EditNodeId))
            OnPropertyChanged(NameOf(NodeFormTitle))
        End Set
    End Property

    ''' <summary>
    ''' Example: EditNodeId 12 gives "Edit Device #12"; 0 gives the register/approve heading.
    ''' </summary>
    Public ReadOnly Property NodeFormTitle As String
        Get
            Return If(EditNodeId > 0, $"Edit Device #{EditNodeId}", "Register / Approve PC")
        End Get
    End Property

    Private _editDeviceId As String = ""
    Public Property EditDeviceId As String
        Get
            Return _editDeviceId
        End Get
        Set(value As String)
            SetProperty(_editDeviceId, value, NameOf(EditDeviceId))
        End Set
    End Property

    Private _editDeviceName As String = ""
    Public Property EditDeviceName As String
        Get
            Return _editDeviceName
        End Get
        Set(value As String)
            SetProperty(_editDeviceName, value, NameOf(EditDeviceName))
        End Set
    End Property

    Private _editIsNodeActive As Boolean = True
    Public Property EditIsNodeActive As Boolean
        Get
            Return _editIsNodeActive
        End Get
        Set(value As Boolean)
            SetProperty(_editIsNodeActive, value, NameOf(EditIsNodeActive))
        End Set
    End Property

    ''' <summary>
    ''' Retrieves current device's identification info.
    ''' </summary>
    Public ReadOnly Property CurrentPcInfoText As String
        Get
            ' Read from DeviceIdentityService on every get. No change notification is raised for
            ' it, so a binding keeps the value it read when it was first evaluated.
            Return $"This PC: {DeviceIdentityService.GetDeviceName()} ({DeviceIdentityService.GetDeviceId()})"
        End Get
    End Property

    '--- Registered Devices Search & Filter ---
    Private _nodeSearchText As String = ""
    ''' <summary>
    ''' The ?. call skips the refresh while no view exists.
    ''' </summary>
    Public Property NodeSearchText As String
        Get
            Return _nodeSearchText
        End Get
        Set(value As String)
            If SetProperty(_nodeSearchText, value, NameOf(NodeSearchText)) Then
                _filteredNodesView?.Refresh()
            End If
        End Set
    End Property

    Private _selectedNodeFilter As String = "All"
    ''' <summary>
    ''' A change raises all four IsNodeFilter properties, which each compare against this value, and
    ''' then re-runs FilterNodeItem.
    ''' </summary>
    Public Property SelectedNodeFilter As String
        Get
            Return _selectedNodeFilter
        End Get
        Set(value As String)
            If SetProperty(_selectedNodeFilter, value, NameOf(SelectedNodeFilter)) Then
                OnPropertyChanged(NameOf(IsNodeFilterAll))
                OnPropertyChanged(NameOf(IsNodeFilterActive))
                OnPropertyChanged(NameOf(IsNodeFilterPending))
                OnPropertyChanged(NameOf(IsNodeFilterInactive30))
                _filteredNodesView?.Refresh()
            End If
        End Set
    End Property

    Public ReadOnly Property IsNodeFilterAll As Boolean
        Get
            Return String.Equals(_selectedNodeFilter, "All", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsNodeFilterActive As Boolean
        Get
            Return String.Equals(_selectedNodeFilter, "Active", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsNodeFilterPending As Boolean
        Get
            Return String.Equals(_selectedNodeFilter, "Pending", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsNodeFilterInactive30 As Boolean
        Get
            Return String.Equals(_selectedNodeFilter, "Inactive30", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private Sub SetupNodesView()
        ' Hooks FilterNodeItem onto the default view of the device collection. The constructor
        ' calls it once, before any rows are loaded.
        _filteredNodesView = CollectionViewSource.GetDefaultView(_registeredNodesList)
        _filteredNodesView.Filter = AddressOf FilterNodeItem
    End Sub

    ''' <summary>
    ''' Status filters come first: Active keeps active devices, Pending keeps inactive ones,
    ''' Inactive30 keeps devices with DaysSinceLastLogin of 30 or more, and All applies none.
    ''' Devices loaded without a DaysSinceLastLogin value hold 0 and so never pass Inactive30. The
    ''' trimmed search term must then appear, ignoring case, in the device id, name or
    ''' assigned-companies text. Example: a device with no companies shows "Unassigned", so
    ''' searching "unassig" finds it.
    ''' </summary>
    Private Function FilterNodeItem(obj As Object) As Boolean
        Dim item = TryCast(obj, RegisteredNodeItemModel)
        If item Is Nothing Then Return False

        ' Filter by Status / Category Filter
        If IsNodeFilterActive AndAlso Not item.IsActive Then Return False
        If IsNodeFilterPending AndAlso item.IsActive Then Return False
        If IsNodeFilterInactive30 AndAlso item.DaysSinceLastLogin < 30 Then Return False

        ' Filter by Search Text
        If Not String.IsNullOrWhiteSpace(_nodeSearchText) Then
            Dim term = _nodeSearchText.Trim()
            Dim matchDevId = item.DeviceID IsNot Nothing AndAlso item.DeviceID.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0
            Dim matchDevName = item.DeviceName IsNot Nothing AndAlso item.DeviceName.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0
            Dim matchCompanies = item.AssignedCompaniesList IsNot Nothing AndAlso item.AssignedCompaniesList.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0

            If Not (matchDevId OrElse matchDevName OrElse matchCompanies) Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the company checkboxes collection based on active companies in the registry.
    ''' </summary>
    Private Sub RebuildNodeCompanyCheckboxes()
        ' Rebuilds the checkbox list from the current CompaniesList while keeping ticks by company
        ' id. Example: with companies 3 and 7 ticked, a reload that adds company 9 and deactivates
        ' 7 leaves 3 ticked and 9 unticked, and drops 7 because only active companies are listed.
        Dim selectedIds As New HashSet(Of Integer)
        For Each c In NodeCompanyCheckboxes
            If c.IsSelected Then selectedIds.Add(c.CompanyId)
        Next

        NodeCompanyCheckboxes.Clear()
        For Each comp In CompaniesList
            If comp.IsActive Then
                NodeCompanyCheckboxes.Add(New NodeCompanyOptionModel With {
                    .CompanyId = comp.CompanyId,
                    .CompanyCode = comp.CompanyCode,
                    .CompanyName = comp.CompanyName,
                    .IsSelected = selectedIds.Contains(comp.CompanyId)
                })
            End If
        Next
    End Sub

    ''' <summary>
    ''' Synchronizes the company options checkboxes collection based on actively selected company IDs.
    ''' </summary>
    Private Sub SyncNodeCompanyCheckboxes(csvCompanyIds As String)
        ' Parses the device's comma-separated company ids, skipping entries that are not integers
        ' or not positive. Example: "3, 7,x,0" yields {3, 7}. Every checkbox is then set, so
        ' companies outside the set are unticked. Ids with no active-company checkbox are ignored.
        Dim assignedIds As New HashSet(Of Integer)
        If Not String.IsNullOrWhiteSpace(csvCompanyIds) Then
            For Each s In csvCompanyIds.Split(","c)
                Dim id As Integer
                If Integer.TryParse(s.Trim(), id) AndAlso id > 0 Then
                    assignedIds.Add(id)
                End If
            Next
        End If

        For Each c In NodeCompanyCheckboxes
            c.IsSelected = assignedIds.Contains(c.CompanyId)
        Next
    End Sub

    ''' <summary>
    ''' Loads the registered nodes and per-company licence capacity summaries.
    ''' </summary>
    Public Sub LoadNodesAndLicences()
        ' Runs three steps in order: rebuild the company checkboxes from CompaniesList, which must
        ' already be loaded, then fetch the per-company licence counters, then fetch the device
        ' list. Each collection is cleared just before its own rows are added. An exception part
        ' way through leaves the earlier steps completed and the later collections unchanged.
        Try
            ' 1. Rebuild node checkboxes list of available companies
            RebuildNodeCompanyCheckboxes()

            ' 2. Fetch the per-company node counters summary
            Dim countersDs = DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {
                {"OpMode", "GET_COMPANY_LICENCES"}
            })

            CompanyLicenceCounters.Clear()
            If countersDs IsNot Nothing AndAlso countersDs.Tables.Count > 0 Then
                For Each row As DataRow In countersDs.Tables(0).Rows
                    ' Missing counts fall back to defaults: a null MaxNodes or AvailableNodesCount
                    ' shows as 5, and a null ActiveNodesCount as 0. CompanyId is converted without
                    ' a null check.
                    CompanyLicenceCounters.Add(New CompanyLicenceCounterModel With {
                        .CompanyId = Convert.ToInt32(row("CompanyId")),
                        .CompanyCode = Convert.ToString(row("CompanyCode")).Trim(),
                        .CompanyName = Convert.ToString(row("CompanyName")).Trim(),
                        .MaxNodes = If(IsDBNull(row("MaxNodes")), 5, Convert.ToInt32(row("MaxNodes"))),
                        .ActiveNodesCount = If(IsDBNull(row("ActiveNodesCount")), 0, Convert.ToInt32(row("ActiveNodesCount"))),
                        .AvailableNodesCount = If(IsDBNull(row("AvailableNodesCount")), 5, Convert.ToInt32(row("AvailableNodesCount")))
                    })
                Next
            End If

            ' 3. Fetch the list of registered nodes
            Dim nodesDs = DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {
                {"OpMode", "GET_NODES"}
            })

            RegisteredNodesList.Clear()
            If nodesDs IsNot Nothing AndAlso nodesDs.Tables.Count > 0 Then
                For Each row As DataRow In nodesDs.Tables(0).Rows
                    ' Null device names become empty and a null IsActive counts as inactive. Null
                    ' dates show as "-" or "Never", and null company text shows as "Unassigned".
                    ' DaysSinceLastLogin and AssignedCompanyNames are optional columns, checked
                    ' with Columns.Contains before they are read.
                    RegisteredNodesList.Add(New RegisteredNodeItemModel With {
                        .NodeID = Convert.ToInt32(row("NodeID")),
                        .DeviceID = Convert.ToString(row("DeviceID")).Trim(),
                        .DeviceName = If(IsDBNull(row("DeviceName")), "", Convert.ToString(row("DeviceName")).Trim()),
                        .IsActive = Not IsDBNull(row("IsActive")) AndAlso Convert.ToBoolean(row("IsActive")),
                        .RegisteredDate = If(IsDBNull(row("RegisteredDate")), "-", Convert.ToDateTime(row("RegisteredDate")).ToString("yyyy-MM-dd HH:mm")),
                        .LastLogin = If(IsDBNull(row("LastLogin")), "Never", Convert.ToDateTime(row("LastLogin")).ToString("yyyy-MM-dd HH:mm")),
                        .DaysSinceLastLogin = If(row.Table.Columns.Contains("DaysSinceLastLogin") AndAlso Not IsDBNull(row("DaysSinceLastLogin")), Convert.ToInt32(row("DaysSinceLastLogin")), 0),
                        .AssignedCompaniesList = If(IsDBNull(row("AssignedCompaniesList")), "Unassigned", Convert.ToString(row("AssignedCompaniesList"))),
                        .AssignedCompanyNames = If(row.Table.Columns.Contains("AssignedCompanyNames") AndAlso Not IsDBNull(row("AssignedCompanyNames")), Convert.ToString(row("AssignedCompanyNames")), "Unassigned"),
                        .AssignedCompanyIds = If(IsDBNull(row("AssignedCompanyIds")), "", Convert.ToString(row("AssignedCompanyIds")))
                    })
                Next
            End If

            ' Re-applies the current status filter and search text to the reloaded rows.
            _filteredNodesView?.Refresh()

        Catch ex As Exception
            StatusMessage = "Error loading registered devices: " & ex.Message
            IsErrorMessage = True
        End Try
    End Sub

    ''' <summary>
    ''' Saves or updates a registered node/PC.
    ''' </summary>
    Private Sub ExecuteSaveNode()
        ' A device id is required; it comes from the selected row, from typing, or from
        ' RegisterCurrentPcCommand.
        If String.IsNullOrWhiteSpace(EditDeviceId) Then
            CustomMessageBox.ShowBox("Please enter or select a DeviceID (e.g., DEV-7F3A9C21).", MsgBoxStyle.Exclamation, "DeviceID Required")
            Return
        End If

        ' Gather selected company IDs
        Dim selectedIds = (From c In NodeCompanyCheckboxes Where c.IsSelected Select CompanyIdText = c.CompanyId.ToString()).ToList()

        ' Business constraint/check: Active nodes must have at least 1 company assigned
        If EditIsNodeActive AndAlso selectedIds.Count = 0 Then
            CustomMessageBox.ShowBox("Please assign at least one Company before activating this PC.", MsgBoxStyle.Exclamation, "Company Assignment Required")
            Return
        End If

        Try
            ' One SAVE_NODE call carries both the device and its companies. The device id is
            ' trimmed and upper-cased, a null name becomes empty, and ticked ids are joined with
            ' commas, for example "3,7". A NodeId of 0 marks a new registration.
            Dim ds = DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {
                {"OpMode", "SAVE_NODE"},
                {"NodeId", EditNodeId},
                {"DeviceId", EditDeviceId.Trim().ToUpperInvariant()},
                {"DeviceName", If(EditDeviceName, "").Trim()},
                {"IsActive", If(EditIsNodeActive, 1, 0)},
                {"CompanyIds", String.Join(",", selectedIds)}
            })

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim row = ds.Tables(0).Rows(0)
                Dim resStatus = Convert.ToString(row("Status"))
                Dim resMessage = Convert.ToString(row("Message"))

                ' Only success reloads the list and clears the form. Any other status leaves the
                ' form filled so the companies or the active flag can be adjusted and saved again.
                If String.Equals(resStatus, "SUCCESS", StringComparison.OrdinalIgnoreCase) Then
                    CustomMessageBox.ShowBox(resMessage, MsgBoxStyle.Information, "Device Saved")
                    StatusMessage = resMessage
                    IsErrorMessage = False
                    ' Reload list to reflect changes immediately
                    LoadNodesAndLicences()
                    ' Clear form
                    ExecuteClearNode()
                Else
                    ' FAILED (e.g., Max limit exceeded)
                    CustomMessageBox.ShowBox(resMessage, MsgBoxStyle.Exclamation, "Licence / Validation Limit")
                    StatusMessage = resMessage
                    IsErrorMessage = True
                End If
            End If
        Catch ex As Exception
            CustomMessageBox.ShowBox("Failed to save device registration: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            StatusMessage = ex.Message
            IsErrorMessage = True
        End Try
    End Sub

    ''' <summary>
    ''' Clears the device form fields for new registration.
    ''' </summary>
    Private Sub ExecuteClearNode()
        ' Clears SelectedNode first; its setter ignores Nothing, so each field and every checkbox
        ' is reset explicitly afterwards.
        SelectedNode = Nothing
        EditNodeId = 0
        EditDeviceId = ""
        EditDeviceName = ""
        EditIsNodeActive = True

        ' Deselect all companies
        For Each c In NodeCompanyCheckboxes
            c.IsSelected = False
        Next

        StatusMessage = "Ready to register or select a PC."
        IsErrorMessage = False
    End Sub

    ''' <summary>
    ''' Loads current computer device into the registration form.
    ''' </summary>
    Private Sub ExecuteRegisterCurrentPc()
        ' Looks this computer up by device id, ignoring case. A registered device is loaded
        ' through SelectedNode and forced active in the form. An unknown one gets a
        ' new-registration form with this machine's id and name and every active company ticked.
        ' Nothing is saved until SaveNodeCommand runs.
        Dim currentDeviceId = DeviceIdentityService.GetDeviceId()
        Dim existing = RegisteredNodesList.FirstOrDefault(Function(n) String.Equals(n.DeviceID, currentDeviceId, StringComparison.OrdinalIgnoreCase))

        If existing IsNot Nothing Then
            ' Device is already registered, select it for editing
            SelectedNode = existing
            ' Ensure it's marked as active
            EditIsNodeActive = True
        Else
            ' Not registered yet, fill the form for a new registration
            SelectedNode = Nothing ' Clear selection to set EditNodeId to 0
            ' Needed because setting SelectedNode to Nothing leaves EditNodeId unchanged; without
            ' this line the form would still carry the previously selected device's id.
            EditNodeId = 0
            EditDeviceId = currentDeviceId
            EditDeviceName = DeviceIdentityService.GetDeviceName()
            EditIsNodeActive = True

            ' Select ALL available (active) companies by default to maximize access
            For Each c In NodeCompanyCheckboxes
                c.IsSelected = True
            Next
        End If

        StatusMessage = $"Loaded current PC ({currentDeviceId}) into form."
        IsErrorMessage = False
    End Sub

    ''' <summary>
    ''' Deletes a selected registered PC.
    ''' </summary>
    Private Sub ExecuteDeleteNode()
        ' Deletion needs a device chosen from the list. A new-registration form has id 0 and is
        ' refused.
        If EditNodeId <= 0 Then
            CustomMessageBox.ShowBox("Please select a registered device from the list to delete.", MsgBoxStyle.Exclamation, "Selection Required")
            Return
        End If

        Dim answer = CustomMessageBox.ShowBox($"Are you sure you want to remove device '{EditDeviceName}' ({EditDeviceId})?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Device Removal")

        If answer = MsgBoxResult.Yes Then
            Try
                Dim ds = DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {
                    {"OpMode", "DELETE_NODE"},
                    {"NodeId", EditNodeId}
                })

                ' Whatever Message the procedure returns is shown as information without reading a
                ' Status column, after which the list is reloaded and the form cleared.
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    Dim resMessage = Convert.ToString(ds.Tables(0).Rows(0)("Message"))
                    CustomMessageBox.ShowBox(resMessage, MsgBoxStyle.Information, "Device Removed")
                    StatusMessage = resMessage
                    IsErrorMessage = False

                    ' Reload list and clear form
                    LoadNodesAndLicences()
                    ExecuteClearNode()
                End If
            Catch ex As Exception
                CustomMessageBox.ShowBox("Error deleting device: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Saves/Updates max active nodes for a company's licence.
    ''' </summary>
    Private Sub ExecuteSaveLicenceLimit(param As Object)
        ' Expects a counter entry as the command parameter; anything else, or an id of 0 or less,
        ' is ignored. The limit sent is at least 1, so a MaxNodes of 0 or -3 is sent as 1.
        Dim counter = TryCast(param, CompanyLicenceCounterModel)
        If counter Is Nothing OrElse counter.CompanyId <= 0 Then Return

        Try
            Dim ds = DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {
                {"OpMode", "UPDATE_COMPANY_MAX_NODES"},
                {"CompanyId", counter.CompanyId},
                {"MaxNodes", Math.Max(1, counter.MaxNodes)}
            })

            ' When a row is returned, the counters and devices are reloaded, so the edited counter
            ' object is replaced by a fresh one from the database.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim resMessage = Convert.ToString(ds.Tables(0).Rows(0)("Message"))
                StatusMessage = $"{counter.CompanyName}: {resMessage} (Max Nodes = {counter.MaxNodes})"
                IsErrorMessage = False
                ' Reload stats
                LoadNodesAndLicences()
            End If
        Catch ex As Exception
            CustomMessageBox.ShowBox("Failed to update node licence limit: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ''' <summary>
    ''' Retrieves and shows the login history for a device.
    ''' </summary>
    Private Sub ExecuteViewNodeHistory(param As Object)
        Try
            ' The parameter "ALL", in any case, requests node 0; otherwise the form's EditNodeId
            ' is used, which is also 0 when no device is selected. Example: with device 12
            ' selected, a call without a parameter requests node 12's history, while "all"
            ' requests node 0 and the status describes history across all devices.
            Dim targetNodeId As Integer = EditNodeId
            If TypeOf param Is String AndAlso String.Equals(Convert.ToString(param), "ALL", StringComparison.OrdinalIgnoreCase) Then
                targetNodeId = 0
            End If

            Dim ds = DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {
                {"OpMode", "GET_NODE_HISTORY"},
                {"NodeId", targetNodeId}
            })

            ' The list is cleared before refilling, so only the latest request's rows show.
            ' HistoryID is read as a 64-bit value, and other null columns become empty text or 0.
            NodeLoginHistoryList.Clear()
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    NodeLoginHistoryList.Add(New NodeLoginHistoryItemModel With {
                        .HistoryID = Convert.ToInt64(row("HistoryID")),
                        .NodeID = If(IsDBNull(row("NodeID")), 0, Convert.ToInt32(row("NodeID"))),
                        .DeviceID = If(IsDBNull(row("DeviceID")), "", Convert.ToString(row("DeviceID"))),
                        .DeviceName = If(IsDBNull(row("DeviceName")), "", Convert.ToString(row("DeviceName"))),
                        .UserName = If(IsDBNull(row("UserName")), "", Convert.ToString(row("UserName"))),
                        .CompanyName = If(IsDBNull(row("CompanyName")), "", Convert.ToString(row("CompanyName"))),
                        .AuthStatus = If(IsDBNull(row("AuthStatus")), "", Convert.ToString(row("AuthStatus"))),
                        .LoginTime = If(IsDBNull(row("LoginTime")), "", Convert.ToDateTime(row("LoginTime")).ToString("yyyy-MM-dd HH:mm:ss"))
                    })
                Next
            End If

            ' Show history overlay
            IsHistoryPanelVisible = True
            ' The status text depends only on targetNodeId: a positive id names the device, and 0
            ' reports history across all devices.
            StatusMessage = If(targetNodeId > 0, $"Showing login history for Device #{targetNodeId}.", "Showing recent login history across all devices.")
        Catch ex As Exception
            CustomMessageBox.ShowBox("Error loading device login history: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

#End Region

End Class

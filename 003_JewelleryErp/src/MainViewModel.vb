' Acts as the shell view model for the main window. It holds the view shown in the content area, a
' back stack of earlier views, the sidebar accordion state and the header text. It also exposes
' permission flags read from Application.Current.Resources, with role-based fallbacks. Menu
' commands follow one path: CheckUserAccess gates the section, LoadSectionWithWaitOverlay shows a
' wait overlay for about 100 ms and then runs the action, and that action either calls NavigateTo
' or opens a separate Settings, General Settings or Manufacturing window. Setting CurrentViewModel
' runs UpdateActiveMenuName, which picks the highlighted menu name from the view model's type name
' and opens the matching sidebar section. The permission properties hold no state and are
' recomputed on each read, so RefreshMenuAccess must be called after the resources change for
' bindings to re-read them.
Imports System.Windows
Imports System.Windows.Threading

Imports MahApps.Metro.IconPacks
Imports GarsaVia

''' <summary>
''' Inherits ViewModelBase. The setters here that follow SetProperty with extra logic use its
''' Boolean result, so that logic runs only when the stored value actually changed. This is what
''' keeps the accordion setters and UpdateActiveMenuName from re-running on repeated assignments of
''' the same value.
''' </summary>
Public Class MainViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' One back-stack entry. It records the view model that filled the content area and, only when
    ''' that view model was a SettingsViewModel, the sub-view it was showing, so GoBack can restore
    ''' both levels. Both are held by reference, so a restored view comes back with whatever state
    ''' it had when it was left.
    ''' </summary>
    Public Class NavigationState
        Public Property MainVM As Object
        Public Property SubVM As Object
    End Class

    ' ========================================================

    Private _currentViewModel As Object
    ''' <summary>
    ''' The content area's view model. This setter never touches the back stack; only NavigateTo and
    ''' GoBack manage history, so assigning this property directly (as the constructor does) leaves
    ''' no way back to the previous view.
    ''' </summary>
    Public Property CurrentViewModel As Object
        Get
            Return _currentViewModel
        End Get
        Set(value As Object)
            ' The menu highlight and section expansion are recomputed only when SetProperty
            ' reports a real change. Assigning the instance already shown therefore leaves
            ' ActiveMenuName exactly as it was, including any value a command set by hand.
            If SetProperty(_currentViewModel, value, NameOf(CurrentViewModel)) Then
                UpdateActiveMenuName(value)
            End If
        End Set
    End Property

    ' New property to highlight the Top Tab based on current VM
    Private _activeMenuName As String = "Dashboard"
    ''' <summary>
    ''' Name of the highlighted menu entry. It is written both by commands directly and by
    ''' UpdateActiveMenuName whenever CurrentViewModel changes. Because a command's NavigateTo runs
    ''' after its own assignment, the type-based name decides for every view model type listed in
    ''' UpdateActiveMenuName.
    ''' </summary>
    Public Property ActiveMenuName As String
        Get
            Return _activeMenuName
        End Get
        Set(value As String)
            ' Plain notifying setter with no side effects, so writing a name here does not open or
            ' close any sidebar section; only the Is…Expanded properties do that.
            SetProperty(_activeMenuName, value, NameOf(ActiveMenuName))
        End Set
    End Property

    Private _isKeyboardNavActive As Boolean = False
    Public Property IsKeyboardNavActive As Boolean
        Get
            Return _isKeyboardNavActive
        End Get
        Set(value As Boolean)
            SetProperty(_isKeyboardNavActive, value, NameOf(IsKeyboardNavActive))
        End Set
    End Property

    Private _headerTitle As String = ""
    Public Property HeaderTitle As String
        Get
            ' An empty title triggers RefreshHeaderTitle on read, which assigns through the setter
            ' and raises the change. If the computed title is still empty (no branch and a blank
            ' company), every later read recomputes it again.
            If String.IsNullOrEmpty(_headerTitle) Then
                RefreshHeaderTitle()
            End If
            Return _headerTitle
        End Get
        Set(value As String)
            SetProperty(_headerTitle, value, NameOf(HeaderTitle))
        End Set
    End Property

    ''' <summary>
    ''' Builds the header from BranchHelper.GetCurrentBranchAndDistrict, whose Item1 is used as the
    ''' branch name and Item2 as the district, and from DBHelper.CurrentCompany. A non-blank branch
    ''' name wins outright and is used as returned; the company name is only the fallback and is
    ''' passed through BranchHelper.ToSentenceCase.
    ''' </summary>
    Public Sub RefreshHeaderTitle()
        Dim bd = BranchHelper.GetCurrentBranchAndDistrict()
        Dim branchName = bd.Item1
        Dim districtName = bd.Item2

        ' A null or whitespace company becomes "", so ToSentenceCase never receives Nothing here,
        ' and with a blank branch the header may end up empty.
        Dim companyRaw As String = If(Not String.IsNullOrWhiteSpace(DBHelper.CurrentCompany), DBHelper.CurrentCompany, "")
        Dim companyName = If(Not String.IsNullOrWhiteSpace(branchName), branchName, BranchHelper.ToSentenceCase(companyRaw))

        ' Example: branch blank, company set, district "North" gives "<company, sentence-cased> |
        ' North". With a blank district the " | " separator and district are dropped and only the
        ' branch or company name remains.
        If Not String.IsNullOrWhiteSpace(districtName) Then
            HeaderTitle = $"{companyName} | {districtName}"
        Else
            HeaderTitle = companyName
        End If
    End Sub

    ''' <summary>
    ''' Name shown for the logged-in user. The value stored in Application resources is read first,
    ''' then Application.Current.Properties("UserName").
    ''' </summary>
    Public ReadOnly Property CurrentUserName As String
        Get
            ' Check Application Resources (set at login)
            Dim userName = TryCast(Application.Current.Resources("CurrentUserName"), String)
            ' TryCast yields Nothing for a missing or non-String value, so a resource holding
            ' another type is treated the same as an absent one and the Properties fallback is
            ' tried.
            If String.IsNullOrWhiteSpace(userName) Then
                ' Fallback if resource not updated
                userName = TryCast(Application.Current.Properties("UserName"), String)
            End If
            ' When both places are blank the literal "User" is returned, so bindings never receive
            ' Nothing or an empty name.
            Return If(String.IsNullOrWhiteSpace(userName), "User", userName)
        End Get
    End Property

    ''' <summary>
    ''' Display form of the role, not used for permission decisions. A non-blank CurrentUserRoleName
    ''' resource is returned unchanged, without any case conversion.
    ''' </summary>
    Public ReadOnly Property CurrentUserRole As String
        Get
            Dim roleName = TryCast(Application.Current.Resources("CurrentUserRoleName"), String)
            If Not String.IsNullOrWhiteSpace(roleName) Then
                Return roleName
            End If

            ' Otherwise the role code is looked up in resources first and then in
            ' Application.Current.Properties("UserRole"), the same order IsSuperUser and
            ' IsCompanyAdmin use.
            Dim role = TryCast(Application.Current.Resources("CurrentUserRole"), String)
            If String.IsNullOrWhiteSpace(role) Then
                role = TryCast(Application.Current.Properties("UserRole"), String)
            End If

            Dim safeRole = If(String.IsNullOrWhiteSpace(role), "User", role)
            ' Example: a code of "COMPANY_ADMIN" becomes "COMPANY ADMIN" and is then passed to
            ' ToSentenceCase. With no code anywhere, "User" goes through the same conversion.
            Return BranchHelper.ToSentenceCase(safeRole.Replace("_", " "))
        End Get
    End Property

    ''' <summary>
    ''' Role test behind most permission fallbacks in this class, so changing it widens or narrows
    ''' many menus and commands at once. The role code and user name are each read from resources
    ''' first and from Application.Current.Properties second.
    ''' </summary>
    Public ReadOnly Property IsSuperUser As Boolean
        Get
            ' Check role from resources (preferred) or properties (fallback)
            Dim role = TryCast(Application.Current.Resources("CurrentUserRole"), String)
            If String.IsNullOrWhiteSpace(role) Then role = TryCast(Application.Current.Properties("UserRole"), String)

            Dim userName = TryCast(Application.Current.Resources("CurrentUserName"), String)
            If String.IsNullOrWhiteSpace(userName) Then userName = TryCast(Application.Current.Properties("UserName"), String)

            ' Matches the role SUPER, SUPER_ADMIN or SUPER ADMIN, or the user name Super or Super
            ' Admin, all ordinal and case-insensitive. A missing role or name is Nothing, for
            ' which String.Equals simply returns False, so a session with neither value is never
            ' super.
            Return String.Equals(role, "SUPER", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(role, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(role, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(userName, "Super", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(userName, "Super Admin", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Same lookup order as IsSuperUser, but a separate test. A super user is not automatically a
    ''' company admin here; callers that want both OR the two together, as CanManageUsers and
    ''' CanAccessBackup do.
    ''' </summary>
    Public ReadOnly Property IsCompanyAdmin As Boolean
        Get
            Dim role = TryCast(Application.Current.Resources("CurrentUserRole"), String)
            If String.IsNullOrWhiteSpace(role) Then role = TryCast(Application.Current.Properties("UserRole"), String)

            Dim userName = TryCast(Application.Current.Resources("CurrentUserName"), String)
            If String.IsNullOrWhiteSpace(userName) Then userName = TryCast(Application.Current.Properties("UserName"), String)

            ' Matches COMPANY_ADMIN, COMPANY ADMIN or ADMIN as the role, or a user named admin,
            ' ignoring case. For example, a user named "ADMIN" with any role counts as company
            ' admin.
            Return String.Equals(role, "COMPANY_ADMIN", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(role, "COMPANY ADMIN", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(role, "ADMIN", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(userName, "admin", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Any one of three grants opens user management: super user, company admin, or a
    ''' CanAccessUserManagement resource that converts to True.
    ''' </summary>
    Public ReadOnly Property CanManageUsers As Boolean
        Get
            Dim grantedByLicense As Boolean = False
            If Application.Current.Resources.Contains("CanAccessUserManagement") Then
                ' Convert.ToBoolean accepts a Boolean, or the strings "True"/"False" in any case,
                ' and turns Nothing into False. Any other string throws FormatException out of
                ' this getter. The same holds for every resource conversion in this class.
                grantedByLicense = Convert.ToBoolean(Application.Current.Resources("CanAccessUserManagement"))
            End If

            ' Here the resource can only add access: a False value does not block a super user or
            ' company admin. This is the opposite of the module flags below, where a present key
            ' overrides the role.
            Return IsSuperUser OrElse IsCompanyAdmin OrElse grantedByLicense
        End Get
    End Property

    ''' <summary>
    ''' Module flag rule shared by the properties from here to CanAccessGeneralSettings. When a
    ''' resource with the same name is present it decides outright, even False for a super user;
    ''' only when the key is absent does IsSuperUser decide.
    ''' </summary>
    Public ReadOnly Property CanAccessPurchase As Boolean
        Get
            If Application.Current.Resources.Contains("CanAccessPurchase") Then
                Return Convert.ToBoolean(Application.Current.Resources("CanAccessPurchase"))
            Else
                ' Example: key absent and role SUPER gives True; key absent and role ADMIN gives
                ' False; key present as "False" gives False for every role. The CanAccessPurchase
                ' key is also the parent key for the Purchase, OldPurchase, RateFixing,
                ' RegisterTransfer and PurchaseImport screens.
                Return IsSuperUser
            End If
        End Get
    End Property

    ''' <summary>
    ''' The CanAccessIssueSales key is also the parent key for the Receipt, Sales and Issue screens,
    ''' so turning it off hides all three unless each has its own CanAccessView_ key.
    ''' </summary>
    Public ReadOnly Property CanAccessIssueSales As Boolean
        Get
            If Application.Current.Resources.Contains("CanAccessIssueSales") Then
                Return Convert.ToBoolean(Application.Current.Resources("CanAccessIssueSales"))
            Else
                Return IsSuperUser
            End If
        End Get
    End Property

    ''' <summary>
    ''' The CanAccessBarcoding key is the parent key for the Barcoding screen check, which both
    ''' barcoding commands share.
    ''' </summary>
    Public ReadOnly Property CanAccessBarcoding As Boolean
        Get
            If Application.Current.Resources.Contains("CanAccessBarcoding") Then
                Return Convert.ToBoolean(Application.Current.Resources("CanAccessBarcoding"))
            Else
                Return IsSuperUser
            End If
        End Get
    End Property

    ''' <summary>
    ''' The CanAccessCreditDebitNote key is the parent key for the NoteEntry screen.
    ''' </summary>
    Public ReadOnly Property CanAccessCreditDebitNote As Boolean
        Get
            If Application.Current.Resources.Contains("CanAccessCreditDebitNote") Then
                Return Convert.ToBoolean(Application.Current.Resources("CanAccessCreditDebitNote"))
            Else
                Return IsSuperUser
            End If
        End Get
    End Property

    ''' <summary>
    ''' The CanAccessEInvoiceEWaybill key is the parent key for both the AutoEInvoice and
    ''' ManualEInvoice screens.
    ''' </summary>
    Public ReadOnly Property CanAccessEInvoiceEWaybill As Boolean
        Get
            If Application.Current.Resources.Contains("CanAccessEInvoiceEWaybill") Then
                Return Convert.ToBoolean(Application.Current.Resources("CanAccessEInvoiceEWaybill"))
            Else
                Return IsSuperUser
            End If
        End Get
    End Property

    ''' <summary>
    ''' The CanAccessReports key is the parent key for every report screen below, and
    ''' CheckUserAccess also tests it directly for the reports entry.
    ''' </summary>
    Public ReadOnly Property CanAccessReports As Boolean
        Get
            If Application.Current.Resources.Contains("CanAccessReports") Then
                Return Convert.ToBoolean(Application.Current.Resources("CanAccessReports"))
            Else
                Return IsSuperUser
            End If
        End Get
    End Property

    ''' <summary>
    ''' The CanAccessAccounts key is the parent key for all the accounts screens, from AccountGroups
    ''' through DailyExpense.
    ''' </summary>
    Public ReadOnly Property CanAccessAccounts As Boolean
        Get
            If Application.Current.Resources.Contains("CanAccessAccounts") Then
                Return Convert.ToBoolean(Application.Current.Resources("CanAccessAccounts"))
            Else
                Return IsSuperUser
            End If
        End Get
    End Property

    ''' <summary>
    ''' The CanAccessRefining key is the parent key for the Refining screen, and it also counts
    ''' toward CanAccessInwardWholesale.
    ''' </summary>
    Public ReadOnly Property CanAccessRefining As Boolean
        Get
            If Application.Current.Resources.Contains("CanAccessRefining") Then
                Return Convert.ToBoolean(Application.Current.Resources("CanAccessRefining"))
            Else
                Return IsSuperUser
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other module flags, an absent key gives False for every user, super users
    ''' included, so manufacturing stays hidden until a resource grants it.
    ''' </summary>
    Public ReadOnly Property CanAccessManufacturing As Boolean
        Get
            If Application.Current.Resources.Contains("CanAccessManufacturing") Then
                Return Convert.ToBoolean(Application.Current.Resources("CanAccessManufacturing"))
            Else
                ' CanAccessManufacturingView does not share this default; it falls back to
                ' IsSuperUser. With no keys at all, a super user therefore gets False here but
                ' True there.
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Also drives CanAccessAdvanceSettings, which has no key of its own, so the advanced settings
    ''' gate and this flag can never differ.
    ''' </summary>
    Public ReadOnly Property CanAccessSettings As Boolean
        Get
            If Application.Current.Resources.Contains("CanAccessSettings") Then
                Return Convert.ToBoolean(Application.Current.Resources("CanAccessSettings"))
            Else
                Return IsSuperUser
            End If
        End Get
    End Property
    ' ---------------------------------------------------

    Public ReadOnly Property CanAccessAdvanceSettings As Boolean
        Get
            Return CanAccessSettings
        End Get
    End Property

    ''' <summary>
    ''' Independent of CanAccessSettings. A company can therefore enable general settings while
    ''' advanced settings stay hidden, or the reverse.
    ''' </summary>
    Public ReadOnly Property CanAccessGeneralSettings As Boolean
        Get
            If Application.Current.Resources.Contains("CanAccessGeneralSettings") Then
                Return Convert.ToBoolean(Application.Current.Resources("CanAccessGeneralSettings"))
            Else
                Return IsSuperUser
            End If
        End Get
    End Property

    ' --- FEATURE VISIBILITY PROPERTIES ---

    Public ReadOnly Property CanAccessInwardWholesale As Boolean
        Get
            ' Shows the inward/wholesale group when any one of these six module flags is on.
            ' Reports, Accounts, Retail and Manufacturing are not part of it, so a user granted
            ' only Reports sees this group hidden. OrElse stops at the first True, so later
            ' resource lookups are skipped.
            Return CanAccessPurchase OrElse CanAccessIssueSales OrElse CanAccessBarcoding _
                OrElse CanAccessCreditDebitNote OrElse CanAccessEInvoiceEWaybill OrElse CanAccessRefining
        End Get
    End Property

    Public ReadOnly Property CanAccessConfiguration As Boolean
        Get
            ' True when either settings flag is on, so the configuration group stays visible as
            ' long as at least one of its two windows can be opened.
            Return CanAccessSettings OrElse CanAccessGeneralSettings
        End Get
    End Property
    ''' <summary>
    ''' Three-level lookup for a single screen. A resource named CanAccessView_&lt;viewKey&gt;
    ''' decides outright when present; otherwise the parent module key decides if it is given and
    ''' present; otherwise IsSuperUser decides.
    ''' </summary>
    Private Function CanAccessView(viewKey As String, Optional fallbackParentKey As String = "") As Boolean
        Dim specificKey = "CanAccessView_" & viewKey

        ' 1. If a specific key exists, ONLY trust it
        If Application.Current.Resources.Contains(specificKey) Then
            ' Example for Rate: CanAccessView_Rate = "True" grants access even when
            ' CanAccessRetail is False, because the specific key is read first and the parent is
            ' never consulted.
            Return Convert.ToBoolean(Application.Current.Resources(specificKey))
        End If

        ' 2. If no specific key exists, fall back to the parent index
        If Not String.IsNullOrEmpty(fallbackParentKey) AndAlso Application.Current.Resources.Contains(fallbackParentKey) Then
            ' The parent is read as a raw resource key, not through the module property. For every
            ' parent used below this gives the same answer as the property, except
            ' CanAccessManufacturing, whose property returns False when its key is absent.
            Return Convert.ToBoolean(Application.Current.Resources(fallbackParentKey))
        End If

        ' Reached only when neither key exists. Example: no CanAccessView_Rate and no
        ' CanAccessRetail gives True for a super user and False for anyone else.
        Return IsSuperUser
    End Function

    Public ReadOnly Property CanAccessManufacturingView As Boolean
        Get
            ' Falls back to the CanAccessManufacturing key and then to IsSuperUser, so with no
            ' keys it differs from CanAccessManufacturing, which returns False.
            Return CanAccessView("Manufacturing", "CanAccessManufacturing")
        End Get
    End Property

    Public ReadOnly Property CanAccessRateView As Boolean
        Get
            ' Rate, RetailSales, Agents and Clients all hang off the CanAccessRetail key, so one
            ' retail switch governs all four unless a screen has its own CanAccessView_ key.
            Return CanAccessView("Rate", "CanAccessRetail")
        End Get
    End Property

    Public ReadOnly Property CanAccessRetailSalesView As Boolean
        Get
            Return CanAccessView("RetailSales", "CanAccessRetail")
        End Get
    End Property

    Public ReadOnly Property CanAccessAgentsView As Boolean
        Get
            Return CanAccessView("Agents", "CanAccessRetail")
        End Get
    End Property

    Public ReadOnly Property CanAccessClientsView As Boolean
        Get
            Return CanAccessView("Clients", "CanAccessRetail")
        End Get
    End Property

    Public ReadOnly Property CanAccessPurchaseView As Boolean
        Get
            ' Purchase-side screens fall back to CanAccessPurchase. Receipt, Sales and Issue below
            ' fall back to CanAccessIssueSales instead, so the two groups can be switched
            ' separately.
            Return CanAccessView("Purchase", "CanAccessPurchase")
        End Get
    End Property

    Public ReadOnly Property CanAccessReceiptView As Boolean
        Get
            Return CanAccessView("Receipt", "CanAccessIssueSales")
        End Get
    End Property

    Public ReadOnly Property CanAccessSalesView As Boolean
        Get
            Return CanAccessView("Sales", "CanAccessIssueSales")
        End Get
    End Property

    Public ReadOnly Property CanAccessIssueView As Boolean
        Get
            Return CanAccessView("Issue", "CanAccessIssueSales")
        End Get
    End Property

    Public ReadOnly Property CanAccessOldPurchaseView As Boolean
        Get
            Return CanAccessView("OldPurchase", "CanAccessPurchase")
        End Get
    End Property

    Public ReadOnly Property CanAccessBarcodingView As Boolean
        Get
            Return CanAccessView("Barcoding", "CanAccessBarcoding")
        End Get
    End Property

    Public ReadOnly Property CanAccessNoteEntryView As Boolean
        Get
            Return CanAccessView("NoteEntry", "CanAccessCreditDebitNote")
        End Get
    End Property

    Public ReadOnly Property CanAccessAutoEInvoiceView As Boolean
        Get
            Return CanAccessView("AutoEInvoice", "CanAccessEInvoiceEWaybill")
        End Get
    End Property

    Public ReadOnly Property CanAccessManualEInvoiceView As Boolean
        Get
            Return CanAccessView("ManualEInvoice", "CanAccessEInvoiceEWaybill")
        End Get
    End Property

    Public ReadOnly Property CanAccessRefiningView As Boolean
        Get
            Return CanAccessView("Refining", "CanAccessRefining")
        End Get
    End Property

    ''' <summary>
    ''' Rate fixing is governed by the purchase module key rather than a module key of its own,
    ''' unless a CanAccessView_RateFixing resource is present.
    ''' </summary>
    Public ReadOnly Property CanAccessRateFixingView As Boolean
        Get
            Return CanAccessView("RateFixing", "CanAccessPurchase")
        End Get
    End Property

    Public ReadOnly Property CanAccessRegisterTransferView As Boolean
        Get
            Return CanAccessView("RegisterTransfer", "CanAccessPurchase")
        End Get
    End Property

    Public ReadOnly Property CanAccessPurchaseImportView As Boolean
        Get
            Return CanAccessView("PurchaseImport", "CanAccessPurchase")
        End Get
    End Property

    ''' <summary>
    ''' All the accounts screens from here to DailyExpense fall back to CanAccessAccounts. Their
    ''' property names drop the View suffix, but they use the same three-level lookup.
    ''' </summary>
    Public ReadOnly Property CanAccessAccountGroups As Boolean
        Get
            Return CanAccessView("AccountGroups", "CanAccessAccounts")
        End Get
    End Property

    Public ReadOnly Property CanAccessAccountLedger As Boolean
        Get
            Return CanAccessView("AccountLedger", "CanAccessAccounts")
        End Get
    End Property

    Public ReadOnly Property CanAccessOpeningBalance As Boolean
        Get
            Return CanAccessView("OpeningBalance", "CanAccessAccounts")
        End Get
    End Property

    Public ReadOnly Property CanAccessClosingBalance As Boolean
        Get
            Return CanAccessView("ClosingBalance", "CanAccessAccounts")
        End Get
    End Property

    Public ReadOnly Property CanAccessDaybook As Boolean
        Get
            Return CanAccessView("Daybook", "CanAccessAccounts")
        End Get
    End Property

    Public ReadOnly Property CanAccessJournalBook As Boolean
        Get
            Return CanAccessView("JournalBook", "CanAccessAccounts")
        End Get
    End Property

    Public ReadOnly Property CanAccessCashBook As Boolean
        Get
            Return CanAccessView("CashBook", "CanAccessAccounts")
        End Get
    End Property

    Public ReadOnly Property CanAccessCustomerReceiptFifo As Boolean
        Get
            Return CanAccessView("CustomerReceiptFifo", "CanAccessAccounts")
        End Get
    End Property

    Public ReadOnly Property CanAccessDailyExpense As Boolean
        Get
            Return CanAccessView("DailyExpense", "CanAccessAccounts")
        End Get
    End Property

    ''' <summary>
    ''' Report screens fall back to CanAccessReports, including BarcodingStatus and StockRegister.
    ''' The reports switch therefore also hides these, even though their commands open a dialog or
    ''' the register view.
    ''' </summary>
    Public ReadOnly Property CanAccessPurchaseReportView As Boolean
        Get
            Return CanAccessView("PurchaseReport", "CanAccessReports")
        End Get
    End Property

    Public ReadOnly Property CanAccessBalanceSheetView As Boolean
        Get
            Return CanAccessView("BalanceSheet", "CanAccessReports")
        End Get
    End Property

    Public ReadOnly Property CanAccessReceiptReportView As Boolean
        Get
            Return CanAccessView("ReceiptReport", "CanAccessReports")
        End Get
    End Property

    Public ReadOnly Property CanAccessSalesReportView As Boolean
        Get
            Return CanAccessView("SalesReport", "CanAccessReports")
        End Get
    End Property

    Public ReadOnly Property CanAccessIssueReportView As Boolean
        Get
            Return CanAccessView("IssueReport", "CanAccessReports")
        End Get
    End Property

    Public ReadOnly Property CanAccessOldPurchasesReportView As Boolean
        Get
            Return CanAccessView("OldPurchasesReport", "CanAccessReports")
        End Get
    End Property

    Public ReadOnly Property CanAccessBarcodingStatusView As Boolean
        Get
            Return CanAccessView("BarcodingStatus", "CanAccessReports")
        End Get
    End Property

    Public ReadOnly Property CanAccessStockReportView As Boolean
        Get
            Return CanAccessView("StockReport", "CanAccessReports")
        End Get
    End Property

    Public ReadOnly Property CanAccessStockRegisterView As Boolean
        Get
            Return CanAccessView("StockRegister", "CanAccessReports")
        End Get
    End Property

    ' Helper to refresh bindings immediately (like after user updates or License activation/deactivation)
    Public Sub RefreshMenuAccess()
        ' The permission properties have no backing fields and are recomputed on every read, so
        ' after login, user edits or resource changes this raises PropertyChanged for each one by
        ' name and WPF bindings re-read them. A permission property added later must also be added
        ' here, or a control bound to it keeps its old value until it rebinds.
        OnPropertyChanged(NameOf(CanAccessRetail))
        OnPropertyChanged(NameOf(CanAccessPurchase))
        OnPropertyChanged(NameOf(CanAccessIssueSales))
        OnPropertyChanged(NameOf(CanAccessBarcoding))
        OnPropertyChanged(NameOf(CanAccessCreditDebitNote))
        OnPropertyChanged(NameOf(CanAccessEInvoiceEWaybill))
        OnPropertyChanged(NameOf(CanAccessReports))
        OnPropertyChanged(NameOf(CanAccessAccounts))
        OnPropertyChanged(NameOf(CanAccessRefining))
        OnPropertyChanged(NameOf(CanAccessManufacturing))
        OnPropertyChanged(NameOf(CanAccessManufacturingView))
        OnPropertyChanged(NameOf(CanAccessSettings))
        OnPropertyChanged(NameOf(CanAccessAdvanceSettings))
        OnPropertyChanged(NameOf(CanAccessGeneralSettings))

        ' The composite flags are recomputed from the module flags on read, so raising their names
        ' is all they need; they have no state of their own to refresh.
        OnPropertyChanged(NameOf(CanAccessInwardWholesale))
        OnPropertyChanged(NameOf(CanAccessConfiguration))
        OnPropertyChanged(NameOf(CanManageUsers))
        OnPropertyChanged(NameOf(CanAccessBackup))

        ' Notify Views
        OnPropertyChanged(NameOf(CanAccessRateView))
        ' The view-level notifications let single menu items appear or disappear when a
        ' CanAccessView_ key changes without any module key changing.
        OnPropertyChanged(NameOf(CanAccessRetailSalesView))
        OnPropertyChanged(NameOf(CanAccessAgentsView))
        OnPropertyChanged(NameOf(CanAccessClientsView))
        OnPropertyChanged(NameOf(CanAccessPurchaseView))
        OnPropertyChanged(NameOf(CanAccessReceiptView))
        OnPropertyChanged(NameOf(CanAccessSalesView))
        OnPropertyChanged(NameOf(CanAccessIssueView))
        OnPropertyChanged(NameOf(CanAccessOldPurchaseView))
        OnPropertyChanged(NameOf(CanAccessBarcodingView))
        OnPropertyChanged(NameOf(CanAccessNoteEntryView))
        OnPropertyChanged(NameOf(CanAccessAutoEInvoiceView))
        OnPropertyChanged(NameOf(CanAccessManualEInvoiceView))
        OnPropertyChanged(NameOf(CanAccessRefiningView))
        OnPropertyChanged(NameOf(CanAccessRateFixingView))
        OnPropertyChanged(NameOf(CanAccessRegisterTransferView))
        OnPropertyChanged(NameOf(CanAccessPurchaseImportView))
        OnPropertyChanged(NameOf(CanAccessAccountGroups))
        OnPropertyChanged(NameOf(CanAccessAccountLedger))
        OnPropertyChanged(NameOf(CanAccessOpeningBalance))
        OnPropertyChanged(NameOf(CanAccessClosingBalance))
        OnPropertyChanged(NameOf(CanAccessDaybook))
        OnPropertyChanged(NameOf(CanAccessJournalBook))
        OnPropertyChanged(NameOf(CanAccessCashBook))
        OnPropertyChanged(NameOf(CanAccessCustomerReceiptFifo))
        OnPropertyChanged(NameOf(CanAccessDailyExpense))
        OnPropertyChanged(NameOf(CanAccessPurchaseReportView))
        OnPropertyChanged(NameOf(CanAccessBalanceSheetView))
        OnPropertyChanged(NameOf(CanAccessReceiptReportView))
        OnPropertyChanged(NameOf(CanAccessSalesReportView))
        OnPropertyChanged(NameOf(CanAccessIssueReportView))
        OnPropertyChanged(NameOf(CanAccessOldPurchasesReportView))
        OnPropertyChanged(NameOf(CanAccessBarcodingStatusView))
        OnPropertyChanged(NameOf(CanAccessStockReportView))
        OnPropertyChanged(NameOf(CanAccessStockRegisterView))

        ' Force Dashboard Menu refresh if dashboard is visible
        Dim dash = TryCast(CurrentViewModel, DashboardViewModel)
        ' Only a DashboardViewModel that is currently in the content area is asked to rebuild its
        ' menus. For any other view, TryCast yields Nothing and nothing more happens.
        If dash IsNot Nothing Then dash.RefreshMenus()
    End Sub
    ' ----------------------------------------------------

    ' --- Retail Section Visibility Logic ---
    Public ReadOnly Property CanAccessRetail As Boolean
        Get
            ' Retail section (Rate, Sales, Stocks, Clients, Agent, Schemes) is strictly bound to the CanAccessRetail attribute.
            If Application.Current.Resources.Contains("CanAccessRetail") Then
                ' Serves both as a visible flag and, through the raw "CanAccessRetail" key, as the
                ' parent for the Rate, RetailSales, Agents and Clients screens. An absent key
                ' falls back to IsSuperUser, like the other module flags.
                Return Convert.ToBoolean(Application.Current.Resources("CanAccessRetail"))
            Else
                Return IsSuperUser
            End If
        End Get
    End Property
    ' ----------------------------------------------------------------

    Public ReadOnly Property CanAccessBackup As Boolean
        Get
            ' Decided by role only. No resource key is consulted, so no resource setting can grant
            ' or withdraw backup access.
            Return IsSuperUser OrElse IsCompanyAdmin
        End Get
    End Property

    ''' <summary>
    ''' Long-lived settings model created once in the constructor. Every settings window opened from
    ''' here binds to it, and the Show…Command handlers select one of its sub-view models.
    ''' </summary>
    Private _SettingsVM As SettingsViewModel
    Public Property SettingsVM As SettingsViewModel
        Get
            Return _SettingsVM
        End Get
        Set(value As SettingsViewModel)
            ' The setter raises no PropertyChanged. Replacing the instance therefore updates
            ' neither existing bindings nor an already open SettingsWindow, whose DataContext was
            ' fixed when it was created.
            _SettingsVM = value
        End Set
    End Property

    ''' <summary>
    ''' A single instance created in the constructor and reused on every visit to the barcoding
    ''' screen, so whatever the user entered persists between visits. Its setter raises no change
    ''' notification.
    ''' </summary>
    Private _BarcodingVM As BarcodingViewModel
    Public Property BarcodingVM As BarcodingViewModel
        Get
            Return _BarcodingVM
        End Get
        Set(value As BarcodingViewModel)
            _BarcodingVM = value
        End Set
    End Property

    ' New Barcoding VM
    Private _Barcoding_newVM As Barcoding_newViewModel
    ''' <summary>
    ''' A second barcoding model, likewise created once and reused. It is gated by the same
    ''' CanAccessView_Barcoding permission as the classic screen.
    ''' </summary>
    Public Property Barcoding_newVM As Barcoding_newViewModel
        Get
            Return _Barcoding_newVM
        End Get
        Set(value As Barcoding_newViewModel)
            _Barcoding_newVM = value
        End Set
    End Property

    Private _isSidebarCollapsed As Boolean = False
    ''' <summary>
    ''' Flipped by ToggleSidebarCommand through this notifying setter.
    ''' </summary>
    Public Property IsSidebarCollapsed As Boolean
        Get
            Return _isSidebarCollapsed
        End Get
        Set(value As Boolean)
            SetProperty(_isSidebarCollapsed, value, NameOf(IsSidebarCollapsed))
        End Set
    End Property

    Private _menuSearchText As String = ""
    ''' <summary>
    ''' Storing the search text also opens sidebar sections that hold a match. The trimmed,
    ''' lower-cased text must appear inside one of the hard-coded item names, so "cash" matches
    ''' "cash book" but "cash book entries" matches nothing. Clearing the text, or typing text that
    ''' matches nothing, leaves the sections exactly as they were.
    ''' </summary>
    Public Property MenuSearchText As String
        Get
            Return _menuSearchText
        End Get
        Set(value As String)
            ' Only expand sections that have matching items when text exists
            If SetProperty(_menuSearchText, value, NameOf(MenuSearchText)) AndAlso Not String.IsNullOrEmpty(value) Then
                ' Each group is tested in turn and its Is…Expanded property set to True on the
                ' first hit, but those setters close the other sections, so when several groups
                ' match only the last stays open. A text of only spaces trims to "", which every
                ' item contains, so all four fire and Investment Schemes is left open.
                Dim searchLower = value.Trim().ToLower()


                ' Expand Purchase section if any Purchase item matches
                Dim purchaseItems = New String() {"purchase", "receipt", "sales", "issue", "old purchase", "barcoding", "note entry", "e-invoice", "auto", "manual", "refining", "rate fixing", "transfer stock", "purchase import", "reports", "purchase report", "receipt report", "sales report", "issue report", "old purchases", "barcoding status"}
                ' The purchase list also holds report names. For example, "sales" hits Purchase
                ' ("sales") and then Reports ("sales report"), so Reports ends up open and
                ' Purchase closed.
                For Each item In purchaseItems
                    If item.Contains(searchLower) Then
                        IsPurchaseExpanded = True
                        Exit For
                    End If
                Next

                ' Expand Accounts section if any Accounts item matches
                Dim accountItems = New String() {"account groups", "account ledger", "daybook", "cash book"}
                ' Only these four names are searched for Accounts. Text such as "journal" or
                ' "opening" therefore expands no section.
                For Each item In accountItems
                    If item.Contains(searchLower) Then
                        IsAccountsExpanded = True
                        Exit For
                    End If
                Next

                ' Expand Reports section if any Reports item matches
                Dim reportItems = New String() {"reports", "purchase report", "balance sheet", "receipt report", "sales report", "issue report", "old purchases", "barcoding status", "stock register summary", "stock register report", "stock register"}
                For Each item In reportItems
                    If item.Contains(searchLower) Then
                        IsReportsExpanded = True
                        Exit For
                    End If
                Next

                ' Expand Investment section if any Scheme item matches
                Dim investmentItems = New String() {"schemes", "investment schemes", "agents", "clients", "gold investment", "investment plans"}
                ' Agents and clients are matched here, so searching "clients" opens Investment
                ' Schemes, and that setter closes Purchase, Manufacturing, Accounts and Reports.
                For Each item In investmentItems
                    If item.Contains(searchLower) Then
                        IsInvestmentSchemesExpanded = True
                        Exit For
                    End If
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not part of the accordion: opening other sections never closes it, and it closes none of
    ''' them. OpenSettingsCommand flips it each time the settings window is requested.
    ''' </summary>
    Private _isSettingsExpanded As Boolean = True 'Initialize True
    Public Property IsSettingsExpanded As Boolean
        Get
            Return _isSettingsExpanded
        End Get
        Set(value As Boolean)
            SetProperty(_isSettingsExpanded, value, NameOf(IsSettingsExpanded))
        End Set
    End Property

    ' Replaces Purchase Expansion
    Private _isPurchaseExpanded As Boolean = True
    ''' <summary>
    ''' First of five mutually exclusive sidebar sections: Purchase, Manufacturing, Accounts,
    ''' Reports and Investment Schemes. It starts open, and the other four start closed.
    ''' </summary>
    Public Property IsPurchaseExpanded As Boolean
        Get
            Return _isPurchaseExpanded
        End Get
        Set(value As Boolean)
            ' Revised logic for accordion behavior: Auto-collapse others
            If SetProperty(_isPurchaseExpanded, value, NameOf(IsPurchaseExpanded)) Then
                ' Opening a section closes the other four. Closing one (value False) opens
                ' nothing, so all five can be closed at once. The nested setters receive False,
                ' which never enters their own closing branch, so the chain stops after one level.
                If value Then
                    IsManufacturingExpanded = False
                    IsAccountsExpanded = False
                    IsReportsExpanded = False
                    IsInvestmentSchemesExpanded = False
                End If
            End If
        End Set
    End Property

    ' Replaces Manufacturing Expansion
    Private _isManufacturingExpanded As Boolean = False
    Public Property IsManufacturingExpanded As Boolean
        Get
            Return _isManufacturingExpanded
        End Get
        Set(value As Boolean)
            If SetProperty(_isManufacturingExpanded, value, NameOf(IsManufacturingExpanded)) Then
                ' Same accordion rule as Purchase. UpdateActiveMenuName opens this section for the
                ' Mfg view model types.
                If value Then
                    ' Manufacturing opens a separate window now, but remains in accordion
                    IsPurchaseExpanded = False
                    IsAccountsExpanded = False
                    IsReportsExpanded = False
                    IsInvestmentSchemesExpanded = False
                End If
            End If
        End Set
    End Property

    ' Replaces Reports Expansion
    Private _isPurchaseReportsExpanded As Boolean = False
    ''' <summary>
    ''' Paired only with IsEInvoiceExpanded: opening either one closes the other. This pair is
    ''' independent of the five-section accordion, so both can stay open or closed inside an open
    ''' Purchase section.
    ''' </summary>
    Public Property IsPurchaseReportsExpanded As Boolean
        Get
            Return _isPurchaseReportsExpanded
        End Get
        Set(value As Boolean)
            If SetProperty(_isPurchaseReportsExpanded, value, NameOf(IsPurchaseReportsExpanded)) Then
                If value Then IsEInvoiceExpanded = False
            End If
        End Set
    End Property

    ' New Accounts Expansion
    Private _isAccountsExpanded As Boolean = False
    ''' <summary>
    ''' Same accordion rule. ToggleAccountsExpandedCommand and UpdateActiveMenuName for the accounts
    ''' screens are the writers in this class.
    ''' </summary>
    Public Property IsAccountsExpanded As Boolean
        Get
            Return _isAccountsExpanded
        End Get
        Set(value As Boolean)
            If SetProperty(_isAccountsExpanded, value, NameOf(IsAccountsExpanded)) Then
                If value Then
                    IsPurchaseExpanded = False
                    IsManufacturingExpanded = False
                    IsReportsExpanded = False
                    IsInvestmentSchemesExpanded = False
                End If
            End If
        End Set
    End Property

    ' New Report Section Expansion
    Private _isReportsExpanded As Boolean = False
    ''' <summary>
    ''' Same accordion rule. It is opened by UpdateActiveMenuName for report view models and by
    ''' MenuSearchText when a report name matches.
    ''' </summary>
    Public Property IsReportsExpanded As Boolean
        Get
            Return _isReportsExpanded
        End Get
        Set(value As Boolean)
            If SetProperty(_isReportsExpanded, value, NameOf(IsReportsExpanded)) Then
                If value Then
                    IsPurchaseExpanded = False
                    IsManufacturingExpanded = False
                    IsAccountsExpanded = False
                    IsInvestmentSchemesExpanded = False
                End If
            End If
        End Set
    End Property

    ' Retail Schemes Expansion
    Private _isInvestmentSchemesExpanded As Boolean = False
    ''' <summary>
    ''' Same accordion rule. The Agents, Clients and scheme settings commands open it before
    ''' navigating, and UpdateActiveMenuName opens it again for the agent and client views.
    ''' </summary>
    Public Property IsInvestmentSchemesExpanded As Boolean
        Get
            Return _isInvestmentSchemesExpanded
        End Get
        Set(value As Boolean)
            If SetProperty(_isInvestmentSchemesExpanded, value, NameOf(IsInvestmentSchemesExpanded)) Then
                If value Then
                    IsPurchaseExpanded = False
                    IsManufacturingExpanded = False
                    IsAccountsExpanded = False
                    IsReportsExpanded = False
                End If
            End If
        End Set
    End Property

    ' New E-Invoice & E-waybill Expansion
    Private _isEInvoiceExpanded As Boolean = False
    ''' <summary>
    ''' UpdateActiveMenuName opens this together with Purchase for both e-invoice screens, and that
    ''' closes IsPurchaseReportsExpanded.
    ''' </summary>
    Public Property IsEInvoiceExpanded As Boolean
        Get
            Return _isEInvoiceExpanded
        End Get
        Set(value As Boolean)
            If SetProperty(_isEInvoiceExpanded, value, NameOf(IsEInvoiceExpanded)) Then
                If value Then IsPurchaseReportsExpanded = False
            End If
        End Set
    End Property

    Private _isNavigatingLoading As Boolean = False
    ''' <summary>
    ''' Shows or hides the wait overlay. In this class only LoadSectionWithWaitOverlay raises and
    ''' clears it.
    ''' </summary>
    Public Property IsNavigatingLoading As Boolean
        Get
            Return _isNavigatingLoading
        End Get
        Set(value As Boolean)
            SetProperty(_isNavigatingLoading, value, NameOf(IsNavigatingLoading))
        End Set
    End Property

    Private _navigationLoadingTitle As String = "Loading Section..."
    ''' <summary>
    ''' Default text that is overwritten at the start of every LoadSectionWithWaitOverlay call. It
    ''' is never restored afterwards, so the last section's title remains in place until the next
    ''' call.
    ''' </summary>
    Public Property NavigationLoadingTitle As String
        Get
            Return _navigationLoadingTitle
        End Get
        Set(value As String)
            SetProperty(_navigationLoadingTitle, value, NameOf(NavigationLoadingTitle))
        End Set
    End Property

    Private _navigationLoadingSubtitle As String = "Please wait while section data initializes..."
    Public Property NavigationLoadingSubtitle As String
        Get
            Return _navigationLoadingSubtitle
        End Get
        Set(value As String)
            SetProperty(_navigationLoadingSubtitle, value, NameOf(NavigationLoadingSubtitle))
        End Set
    End Property

    ''' <summary>
    ''' Back stack of NavigationState snapshots, with the view to return to on top. It keeps every
    ''' snapshotted view model alive for as long as its entry stays on the stack.
    ''' </summary>
    Private _navigationHistory As New Stack(Of NavigationState)()
    ''' <summary>
    ''' True only while GoBack restores a snapshot. During that time NavigateTo returns at once
    ''' without pushing or switching views.
    ''' </summary>
    Private _isNavigatingBack As Boolean = False

    Public ReadOnly Property CanGoBack As Boolean
        Get
            ' Computed from the stack count. NavigateTo and GoBack raise its PropertyChanged by
            ' hand, because the stack itself raises no notification.
            Return _navigationHistory.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Pushes a snapshot of what is currently shown, then shows mainVM. Example: from the
    ''' dashboard, opening the shared BarcodingVM three times pushes Dashboard, then BarcodingVM
    ''' once. The third call finds BarcodingVM already on top and skips it, and CurrentViewModel
    ''' stays unchanged.
    ''' </summary>
    Public Sub NavigateTo(mainVM As Object, Optional subVM As Object = Nothing)
        ' Keeps a restore from adding to the stack or switching to a different view while GoBack
        ' is running.
        If _isNavigatingBack Then Return

        ' Save current state before navigating
        If CurrentViewModel IsNot Nothing Then
            ' Nothing is saved when no view is shown, so the first navigation from an empty
            ' content area leaves no back entry.
            Dim state As New NavigationState With {
                .MainVM = CurrentViewModel
            }
            ' Only Settings views carry a sub-view. For any other type, SubVM stays Nothing.
            If TypeOf CurrentViewModel Is SettingsViewModel Then
                state.SubVM = CType(CurrentViewModel, SettingsViewModel).CurrentViewModel
            End If

            ' Prevent duplicate states in the stack
            Dim isDuplicate As Boolean = False
            If _navigationHistory.Count > 0 Then
                Dim lastState = _navigationHistory.Peek()
                ' Identity comparison with the top entry only. Two different instances of the same
                ' view type are never treated as duplicates, so each command that builds a New
                ' view model adds a fresh entry.
                If lastState.MainVM Is state.MainVM AndAlso lastState.SubVM Is state.SubVM Then
                    isDuplicate = True
                End If
            End If

            If Not isDuplicate Then
                _navigationHistory.Push(state)
                ' Raised only when something was pushed, so a duplicate skip leaves bindings to
                ' CanGoBack untouched.
                OnPropertyChanged(NameOf(CanGoBack))
            End If
        End If

        ' Assigning here runs UpdateActiveMenuName when the instance differs from the current one.
        ' The push above happens even when mainVM is the view already shown, in which case this
        ' property does not change.
        CurrentViewModel = mainVM
        ' If sub-parameter is provided and main VM is Settings, set it
        If subVM IsNot Nothing AndAlso TypeOf mainVM Is SettingsViewModel Then
            ' CType throws InvalidCastException if subVM is not a ViewModelBase. The sub-view is
            ' applied after the main view, the same order GoBack uses.
            CType(mainVM, SettingsViewModel).CurrentViewModel = CType(subVM, ViewModelBase)
        End If
    End Sub

    ''' <summary>
    ''' Pops the newest snapshot and shows it again, restoring the Settings sub-view when one was
    ''' recorded. Nothing is pushed for the view being left, so there is no forward history. On an
    ''' empty stack the call does nothing.
    ''' </summary>
    Public Sub GoBack()
        If _navigationHistory.Count > 0 Then
            ' The flag brackets the assignments below, so any NavigateTo that they trigger returns
            ' early.
            _isNavigatingBack = True
            Dim state = _navigationHistory.Pop()
            ' Goes through the CurrentViewModel setter, so the restored view's menu highlight and
            ' section expansion are recomputed from its type.
            CurrentViewModel = state.MainVM
            If state.SubVM IsNot Nothing AndAlso TypeOf state.MainVM Is SettingsViewModel Then
                CType(state.MainVM, SettingsViewModel).CurrentViewModel = CType(state.SubVM, ViewModelBase)
            End If
            _isNavigatingBack = False
            ' Raised after every pop, so a Back control bound to CanGoBack disables itself once
            ' the last entry has been used.
            OnPropertyChanged(NameOf(CanGoBack))
        End If
    End Sub

    ''' <summary>
    ''' Created in the constructor and bound as the DataContext of the general settings window when
    ''' that window is first made.
    ''' </summary>
    Public Property GeneralSettingsPortalVM As GeneralSettingsPortalViewModel
    Private _ManufacturingPortalVM As ManufacturingPortalViewModel
    ''' <summary>
    ''' The constructor leaves this Nothing. It is created on first need by OpenManufacturingWindow
    ''' or the Mfg commands and then reused, so the manufacturing window keeps its state across
    ''' opens.
    ''' </summary>
    Public Property ManufacturingPortalVM As ManufacturingPortalViewModel
        Get
            Return _ManufacturingPortalVM
        End Get
        Set(value As ManufacturingPortalViewModel)
            _ManufacturingPortalVM = value
        End Set
    End Property

    ''' <summary>
    ''' Ensures the shared portal model exists, points it at subVM if one is given, then either
    ''' brings an existing ManufacturingWindow to the front or shows a new modeless one bound to
    ''' that model. CurrentViewModel and the back stack are left untouched.
    ''' </summary>
    Private Sub OpenManufacturingWindow(Optional subVM As Object = Nothing)
        If ManufacturingPortalVM Is Nothing Then
            ManufacturingPortalVM = New ManufacturingPortalViewModel()
        End If

        ' The sub-view is set on the shared model before the window is looked up. A new window
        ' therefore starts on that sub-view, and an open window bound to the same model switches
        ' to it as well.
        If subVM IsNot Nothing Then
            ManufacturingPortalVM.CurrentViewModel = subVM
        End If

        ' Check if a Manufacturing window is already open
        Dim existingWindow = Application.Current.Windows.OfType(Of ManufacturingWindow)().FirstOrDefault()
        If existingWindow IsNot Nothing Then
            ' Only the first ManufacturingWindow found in Application.Current.Windows is
            ' activated. This keeps a single window as long as manufacturing windows are only
            ' opened through this method.
            existingWindow.Activate()
        Else
            Dim newWindow As New ManufacturingWindow With {
                .DataContext = ManufacturingPortalVM
            }
            newWindow.Show()
        End If
    End Sub

    ''' <summary>
    ''' The same single-window pattern for SettingsWindow, bound to the long-lived SettingsVM, which
    ''' the constructor guarantees exists. Unlike the manufacturing version, the sub-view is applied
    ''' after the window is shown or activated.
    ''' </summary>
    Private Sub OpenSettingsWindow(Optional subVM As Object = Nothing)
        ' Check if a Settings window is already open
        Dim existingWindow = Application.Current.Windows.OfType(Of SettingsWindow)().FirstOrDefault()
        If existingWindow IsNot Nothing Then
            existingWindow.Activate()
        Else
            ' Open Window Logic
            Dim newWindow As New SettingsWindow With {
                .DataContext = SettingsVM
            }
            ' Show is modeless, so the command returns at once and the main window stays usable
            ' beside the settings window.
            newWindow.Show()
        End If

        ' Handle Sub-Navigation (e.g., go to User Management directly)
        If subVM IsNot Nothing Then
            ' CType to ViewModelBase throws for a sub-view of any other type. The callers in this
            ' class pass SettingsVM's own members.
            SettingsVM.CurrentViewModel = CType(subVM, ViewModelBase)
        End If
    End Sub

    ''' <summary>
    ''' The same single-window pattern for general settings. The portal model is created here only
    ''' when a new window is needed and none exists yet; the constructor normally creates it first.
    ''' </summary>
    Private Sub OpenGeneralSettingsWindow(Optional subVM As Object = Nothing)
        Dim existingWindow = Application.Current.Windows.OfType(Of GeneralSettingsWindow)().FirstOrDefault()
        If existingWindow IsNot Nothing Then
            existingWindow.Activate()
        Else
            If GeneralSettingsPortalVM Is Nothing Then GeneralSettingsPortalVM = New GeneralSettingsPortalViewModel()
            Dim newWindow As New GeneralSettingsWindow With {.DataContext = GeneralSettingsPortalVM}
            newWindow.Show()
        End If
        ' The sub-view is applied after the window step and only while the portal model exists, so
        ' it takes effect in both the new-window and already-open cases.
        If subVM IsNot Nothing AndAlso GeneralSettingsPortalVM IsNot Nothing Then
            GeneralSettingsPortalVM.CurrentViewModel = subVM
        End If
    End Sub

    ' Commands
    Public Property GoBackCommand As RelayCommand
    Public Property ToggleSidebarCommand As RelayCommand
    Public Property TogglePurchaseExpandedCommand As RelayCommand
    Public Property ToggleAccountsExpandedCommand As RelayCommand
    Public Property OpenSettingsCommand As RelayCommand
    Public Property OpenGeneralSettingsCommand As RelayCommand
    ' Barcoding Commands
    Public Property OpenBarcodingCommand As RelayCommand
    Public Property OpenBarcoding_newCommand As RelayCommand
    ' Purchase Features Commands
    Public Property OpenPurchaseCommand As RelayCommand
    Public Property OpenOldPurchaseCommand As RelayCommand
    Public Property OpenRateFixingCommand As RelayCommand
    Public Property OpenPurchaseFixingCommand As RelayCommand ' Legacy Alias for RateFixing
    ' -----------------------------

    Public Property OpenHomeCommand As RelayCommand
    Public Property OpenDailyRateCommand As RelayCommand
    Public Property ExitCommand As RelayCommand
    Public Property OpenSalesCommand As RelayCommand
    Public Property OpenRetailSalesCommand As RelayCommand
    Public Property OpenBillingCommand As RelayCommand
    Public Property OpenAgentsCommand As RelayCommand
    Public Property OpenClientsCommand As RelayCommand
    Public Property OpenSchemeSettingsCommand As RelayCommand


    Public Property OpenMfgDesignCreationCommand As RelayCommand
    Public Property OpenMfgProductionCommand As RelayCommand
    Public Property OpenMfgLossRecoveryCommand As RelayCommand
    Public Property OpenMfgSettingsCommand As RelayCommand
    Public Property OpenMfgReportsCommand As RelayCommand
    Public Property OpenManufacturingCommand As RelayCommand
    Public Property ToggleManufacturingExpandedCommand As RelayCommand
    Public Property OpenIssueCommand As RelayCommand
    Public Property OpenReceiveCommand As RelayCommand
    Public Property OpenNoteEntryCommand As RelayCommand
    Public Property OpenReportsCommand As RelayCommand ' Legacy
    Public Property OpenPurchaseReportCommand As RelayCommand
    Public Property OpenBalanceSheetReportCommand As RelayCommand
    Public Property OpenOldPurchaseReportCommand As RelayCommand
    Public Property OpenPurchaseImportCommand As RelayCommand

    ' E-Invoice & E-waybill Commands
    Public Property OpenEInvoiceEWaybillCommand As RelayCommand
    Public Property OpenManualEInvoiceCommand As RelayCommand

    Public Property OpenSalesReportCommand As RelayCommand
    Public Property OpenIssueReportCommand As RelayCommand
    Public Property OpenReceiptReportCommand As RelayCommand
    Public Property OpenPurchaseBarcodingReportsCommand As RelayCommand
    Public Property OpenRefiningCommand As RelayCommand
    Public Property OpenJobworkCommand As RelayCommand
    Public Property OpenStockReportCommand As RelayCommand
    Public Property OpenRegisterTransferCommand As RelayCommand
    Public Property OpenRefinedGoldRegisterCommand As RelayCommand
    Public Property OpenAccountGroupsCommand As RelayCommand
    Public Property OpenAccountLedgerCommand As RelayCommand
    Public Property OpenOpeningBalanceCommand As RelayCommand
    Public Property OpenClosingBalanceCommand As RelayCommand
    Public Property OpenDaybookCommand As RelayCommand
    Public Property OpenJournalBookCommand As RelayCommand
    Public Property OpenCashBookCommand As RelayCommand
    Public Property OpenLedgerReportCommand As RelayCommand
    Public Property OpenCustomerReceiptFifoCommand As RelayCommand
    Public Property OpenDailyExpenseCommand As RelayCommand
    '----------------------------

    'New Master'------
    Public Property ShowMetalsCommand As RelayCommand
    Public Property ShowCategoriesCommand As RelayCommand
    Public Property ShowItemsCommand As RelayCommand
    Public Property ShowMakesCommand As RelayCommand
    Public Property ShowTagsCommand As RelayCommand
    Public Property ShowMasterItemsCommand As RelayCommand ' New Master Items
    Public Property ShowStonesCommand As RelayCommand ' New Stones
    Public Property ShowAdvancesCommand As RelayCommand ' New Advances
    Public Property ShowOldGoldRulesCommand As RelayCommand ' New Old Gold Rules
    Public Property ShowTaxesCommand As RelayCommand ' New Taxes
    Public Property ShowBranchesCommand As RelayCommand ' New Branches


    '----------

    ' New User Management Command
    Public Property OpenUserManagementCommand As RelayCommand

    ' ========================================================

    Public Sub New()
        ' Initialize ViewModels
        SettingsVM = New SettingsViewModel()
        ' The sub view models are created before the initial view and before any command. The
        ' command lambdas capture the instance and read SettingsVM and the others when they run,
        ' not when they are built.
        GeneralSettingsPortalVM = New GeneralSettingsPortalViewModel()
        BarcodingVM = New BarcodingViewModel()
        ' New Barcoding VM
        Barcoding_newVM = New Barcoding_newViewModel()

        ' Set initial content (Dashboard)
        CurrentViewModel = New DashboardViewModel()

        ' Initialize Commands
        ToggleSidebarCommand = New RelayCommand(Sub() IsSidebarCollapsed = Not IsSidebarCollapsed)
        ' The dashboard assigned above goes straight into CurrentViewModel rather than through
        ' NavigateTo, so the back stack starts empty and CanGoBack is False. Toggling Purchase or
        ' Accounts goes through the accordion setters, so opening one closes the other sections.
        TogglePurchaseExpandedCommand = New RelayCommand(Sub() IsPurchaseExpanded = Not IsPurchaseExpanded)
        ToggleAccountsExpandedCommand = New RelayCommand(Sub() IsAccountsExpanded = Not IsAccountsExpanded)

        ' User Management Command with Logic
        OpenUserManagementCommand = New RelayCommand(Sub()
                                                         ' User management is gated by CanManageUsers rather
                                                         ' than CheckUserAccess. It therefore has its own
                                                         ' denial text and follows that property's
                                                         ' role-plus-resource rule, where a False resource
                                                         ' cannot deny a super user or admin.
                                                         If Not CanManageUsers Then
                                                             CustomMessageBox.ShowBox("Access Denied: You do not have permission to access User Management.", MsgBoxStyle.Exclamation, "Permission Error", Nothing)
                                                             Return
                                                         End If

                                                         ' Opens the settings window directly on its user
                                                         ' management sub-view. OpenSettingsWindow applies
                                                         ' the sub-view even when the window was already
                                                         ' open, so the open window jumps to that page.
                                                         LoadSectionWithWaitOverlay("Loading User Management...", "Please wait while user management initializes...", Sub()
                                                                                                                                                                                     ' Open new window for User Management specifically
                                                                                                                                                                                     OpenSettingsWindow(SettingsVM.UserManagementSettingsVM)
                                                                                                                                                                                 End Sub)
                                                     End Sub)

        OpenSettingsCommand = New RelayCommand(Sub()
                                                   ' When the CanAccessView_AdvancedSettings key is
                                                   ' absent, CheckUserAccess falls back to
                                                   ' CanAccessAdvanceSettings, meaning the
                                                   ' CanAccessSettings key or else the super-user role.
                                                   If CheckUserAccess("CanAccessView_AdvancedSettings", "Advance Settings") Then
                                                       LoadSectionWithWaitOverlay("Loading Settings...", "Please wait while settings data initializes...", Sub()
                                                                                                                                                                  OpenSettingsWindow()
                                                                                                                                                                  ' Flipped after every request, whether the window
                                                                                                                                                                  ' was newly shown or only activated, so the sidebar
                                                                                                                                                                  ' settings section alternates between open and
                                                                                                                                                                  ' closed on repeated clicks.
                                                                                                                                                                  IsSettingsExpanded = Not IsSettingsExpanded
                                                                                                                                                              End Sub)
                                                   End If
                                               End Sub)
        OpenGeneralSettingsCommand = New RelayCommand(Sub()
                                                          If CheckUserAccess("CanAccessView_GeneralSettings", "General Settings") Then
                                                              LoadSectionWithWaitOverlay("Loading Settings...", "Please wait while settings data initializes...", Sub()
                                                                                                                                                                         ' Opens or activates the general settings window on
                                                                                                                                                                         ' whatever sub-view it already shows, because no
                                                                                                                                                                         ' sub-view is passed.
                                                                                                                                                                         OpenGeneralSettingsWindow()
                                                                                                                                                                     End Sub)
                                                          End If
                                                      End Sub)

        OpenBarcodingCommand = New RelayCommand(Sub()
                                                    If CheckUserAccess("CanAccessView_Barcoding", "Barcoding") Then
                                                        LoadSectionWithWaitOverlay("Loading Barcoding...", "Please wait while barcode data initializes...", Sub()
                                                                                                                                                                   ' Navigates to the shared BarcodingVM rather than a
                                                                                                                                                                   ' new instance, so returning to barcoding shows the
                                                                                                                                                                   ' previous work. It also means repeated clicks are
                                                                                                                                                                   ' subject to NavigateTo's top-of-stack duplicate
                                                                                                                                                                   ' check.
                                                                                                                                                                   NavigateTo(BarcodingVM)
                                                                                                                                                               End Sub)
                                                    End If
                                                End Sub)

        ' New Barcoding Command
        OpenBarcoding_newCommand = New RelayCommand(Sub()
                                                        ' Shares the CanAccessView_Barcoding permission with
                                                        ' the classic barcoding screen, so both are granted
                                                        ' or denied together.
                                                        If CheckUserAccess("CanAccessView_Barcoding", "Barcoding") Then
                                                            LoadSectionWithWaitOverlay("Loading Barcoding (New)...", "Please wait while barcode studio data initializes...", Sub()
                                                                                                                                                                                   NavigateTo(Barcoding_newVM)
                                                                                                                                                                               End Sub)
                                                        End If
                                                    End Sub)

        ' Initialize New Purchase Commands
        OpenPurchaseCommand = New RelayCommand(Sub()
                                                   If CheckUserAccess("CanAccessView_Purchase", "Purchase") Then
                                                       LoadSectionWithWaitOverlay("Loading Purchase...", "Please wait while purchase data initializes...", Sub()
                                                                                                                                                                  ' Set here and then again by UpdateActiveMenuName
                                                                                                                                                                  ' when the new view is shown. For view model types
                                                                                                                                                                  ' listed there the second assignment decides, and it
                                                                                                                                                                  ' also opens the Purchase section.
                                                                                                                                                                  ActiveMenuName = "Purchase"
                                                                                                                                                                  ' A new PurchaseEntryViewModel is created on every
                                                                                                                                                                  ' visit, so an earlier entry form can only be
                                                                                                                                                                  ' reached through GoBack, which restores that
                                                                                                                                                                  ' earlier instance with its state.
                                                                                                                                                                  NavigateTo(New PurchaseEntryViewModel())
                                                                                                                                                              End Sub)
                                                   End If
                                               End Sub)
        OpenOldPurchaseCommand = New RelayCommand(Sub()
                                                      If CheckUserAccess("CanAccessView_OldPurchase", "Old Purchase") Then
                                                          LoadSectionWithWaitOverlay("Loading Old Purchase...", "Please wait while old purchase data initializes...", Sub()
                                                                                                                                                                         ActiveMenuName = "Old Purchase"
                                                                                                                                                                         NavigateTo(New OldPurchaseEntryViewModel())
                                                                                                                                                                     End Sub)
                                                      End If
                                                  End Sub)
        OpenRateFixingCommand = New RelayCommand(Sub()
                                                     If CheckUserAccess("CanAccessView_RateFixing", "Rate Fixing") Then
                                                         LoadSectionWithWaitOverlay("Loading Rate Fixing...", "Please wait while rate fixing data initializes...", Sub()
                                                                                                                                                                          ActiveMenuName = "RateFixing"
                                                                                                                                                                          NavigateTo(New RateFixingViewModel())
                                                                                                                                                                      End Sub)
                                                     End If
                                                 End Sub)
        ' Both properties hold the same RelayCommand instance, so bindings to either one run
        ' identical code.
        OpenPurchaseFixingCommand = OpenRateFixingCommand ' Legacy Alias

        OpenSalesCommand = New RelayCommand(Sub()
                                                If CheckUserAccess("CanAccessView_Sales", "Sales") Then
                                                    LoadSectionWithWaitOverlay("Loading Sales...", "Please wait while transaction data initializes...", Sub()
                                                                                                                                                               ActiveMenuName = "Sales"
                                                                                                                                                               NavigateTo(New SalesEntryViewModel())
                                                                                                                                                           End Sub)
                                                End If
                                            End Sub)
        OpenRetailSalesCommand = New RelayCommand(Sub()
                                                      If CheckUserAccess("CanAccessView_RetailSales", "Point of Sale") Then
                                                          LoadSectionWithWaitOverlay("Loading Point of Sale...", "Please wait while retail master data initializes...", Sub()
                                                                                                                                                                          ActiveMenuName = "RetailSales"
                                                                                                                                                                          ' The point-of-sale screen is checked with the
                                                                                                                                                                          ' RetailSales key, whose parent is CanAccessRetail,
                                                                                                                                                                          ' and UpdateActiveMenuName maps
                                                                                                                                                                          ' Retail_MasterViewModel to RetailSales.
                                                                                                                                                                          NavigateTo(New Retail_MasterViewModel())
                                                                                                                                                                      End Sub)
                                                      End If
                                                  End Sub)
        OpenBillingCommand = New RelayCommand(Sub()
                                                  ' Opened modally with the main window as owner.
                                                  ' ShowDialog blocks this command until the billing
                                                  ' window closes, and nothing is pushed on the back
                                                  ' stack or highlighted.
                                                  Dim billingWin As New BillingWindow() With {.Owner = Application.Current.MainWindow}
                                                  billingWin.ShowDialog()
                                              End Sub)
        OpenAgentsCommand = New RelayCommand(Sub()
                                                 If CheckUserAccess("CanAccessView_Agents", "Agents") Then
                                                     LoadSectionWithWaitOverlay("Loading Scheme Agents...", "Please wait while scheme agents data initializes...", Sub()
                                                                                                                                                                         ActiveMenuName = "Agents"
                                                                                                                                                                         ' Opening the investment section here also closes
                                                                                                                                                                         ' the other accordion sections. UpdateActiveMenuName
                                                                                                                                                                         ' repeats this for AgentsViewModel once the view is
                                                                                                                                                                         ' shown.
                                                                                                                                                                         IsInvestmentSchemesExpanded = True
                                                                                                                                                                         NavigateTo(New AgentsViewModel())
                                                                                                                                                                     End Sub)
                                                 End If
                                             End Sub)
        OpenSchemeSettingsCommand = New RelayCommand(Sub()
                                                         LoadSectionWithWaitOverlay("Loading Scheme Settings...", "Please wait while scheme settings data initializes...", Sub()
                                                                                                                                                                         ActiveMenuName = "SchemeSettings"
                                                                                                                                                                         IsInvestmentSchemesExpanded = True
                                                                                                                                                                         ' Default to GoldEnabled = 2 (Gold)
                                                                                                                                                                         NavigateTo(New SchemeSettingsViewModel(2))
                                                                                                                                                                     End Sub)
                                                     End Sub)
        OpenClientsCommand = New RelayCommand(Sub()
                                                  If CheckUserAccess("CanAccessView_Clients", "Clients") Then
                                                      LoadSectionWithWaitOverlay("Loading Scheme Clients...", "Please wait while scheme clients data initializes...", Sub()
                                                                                                                                                                          ActiveMenuName = "Clients"
                                                                                                                                                                          IsInvestmentSchemesExpanded = True
                                                                                                                                                                          NavigateTo(New ClientsViewModel())
                                                                                                                                                                      End Sub)
                                                  End If
                                              End Sub)
        OpenHomeCommand = New RelayCommand(Sub()
                                                ' A fresh dashboard is created on each visit and
                                                ' pushed like any other view. UpdateActiveMenuName
                                                ' then highlights Dashboard and leaves the accordion
                                                ' alone.
                                                NavigateTo(New DashboardViewModel())
                                            End Sub)
        OpenDailyRateCommand = New RelayCommand(Sub()
                                                    If CheckUserAccess("CanAccessView_Rate", "Daily Rate") Then
                                                        LoadSectionWithWaitOverlay("Loading Board Rates...", "Please wait while today's board rates initialize...", Sub()
                                                                                                                                                                         ActiveMenuName = "Rate"
                                                                                                                                                                         ' UpdateActiveMenuName maps DailyRateViewModel to
                                                                                                                                                                         ' Rate without opening any section, so the accordion
                                                                                                                                                                         ' keeps its current state.
                                                                                                                                                                         NavigateTo(New DailyRateViewModel())
                                                                                                                                                                     End Sub)
                                                    End If
                                                End Sub)

        ' The null-conditional call does nothing when no main window is set.
        ExitCommand = New RelayCommand(Sub() Application.Current.MainWindow?.Close())

        ' Manufacturing Commands
        ToggleManufacturingExpandedCommand = New RelayCommand(Sub()
                                                                  ' Despite its name, this command does not change
                                                                  ' IsManufacturingExpanded. It performs the same
                                                                  ' access check and window opening as
                                                                  ' OpenManufacturingCommand.
                                                                  If CheckUserAccess("CanAccessView_Manufacturing", "Manufacturing") Then
                                                                      LoadSectionWithWaitOverlay("Loading Manufacturing...", "Please wait while manufacturing portal initializes...", Sub()
                                                                                                                                                                                            ' The manufacturing portal lives in its own window
                                                                                                                                                                                            ' and CurrentViewModel stays unchanged, so
                                                                                                                                                                                            ' UpdateActiveMenuName does not run and this direct
                                                                                                                                                                                            ' assignment is what keeps "Manufacturing"
                                                                                                                                                                                            ' highlighted.
                                                                                                                                                                                            ActiveMenuName = "Manufacturing"
                                                                                                                                                                                            OpenManufacturingWindow()
                                                                                                                                                                                        End Sub)
                                                                  End If
                                                              End Sub)
        OpenManufacturingCommand = New RelayCommand(Sub()
                                                        If CheckUserAccess("CanAccessView_Manufacturing", "Manufacturing") Then
                                                            LoadSectionWithWaitOverlay("Loading Manufacturing...", "Please wait while manufacturing portal initializes...", Sub()
                                                                                                                                                                               ActiveMenuName = "Manufacturing"
                                                                                                                                                                               OpenManufacturingWindow()
                                                                                                                                                                           End Sub)
                                                        End If
                                                    End Sub)

        OpenMfgDesignCreationCommand = New RelayCommand(Sub()
                                                            LoadSectionWithWaitOverlay("Loading Design Creation...", "Please wait while design creation initializes...", Sub()
                                                                                                                                                                               ActiveMenuName = "Manufacturing"
                                                                                                                                                                               ' The portal model must exist before its
                                                                                                                                                                               ' DesignCreationVM is read as the argument, because
                                                                                                                                                                               ' that property read happens before
                                                                                                                                                                               ' OpenManufacturingWindow's own Nothing check. The
                                                                                                                                                                               ' same step repeats in the Mfg commands below.
                                                                                                                                                                               If ManufacturingPortalVM Is Nothing Then ManufacturingPortalVM = New ManufacturingPortalViewModel()
                                                                                                                                                                               OpenManufacturingWindow(ManufacturingPortalVM.DesignCreationVM)
                                                                                                                                                                           End Sub)
                                                        End Sub)
        OpenMfgProductionCommand = New RelayCommand(Sub()
                                                        LoadSectionWithWaitOverlay("Loading Job Card & Production...", "Please wait while manufacturing production initializes...", Sub()
                                                                                                                                                                                 ActiveMenuName = "Manufacturing"
                                                                                                                                                                                 If ManufacturingPortalVM Is Nothing Then ManufacturingPortalVM = New ManufacturingPortalViewModel()
                                                                                                                                                                                 ' Each Mfg entry reopens the same window and model
                                                                                                                                                                                 ' and switches it to a different sub-view, so moving
                                                                                                                                                                                 ' between these entries keeps one manufacturing
                                                                                                                                                                                 ' window.
                                                                                                                                                                                 OpenManufacturingWindow(ManufacturingPortalVM.ProductionVM)
                                                                                                                                                                             End Sub)
                                                    End Sub)
        OpenMfgLossRecoveryCommand = New RelayCommand(Sub()
                                                          LoadSectionWithWaitOverlay("Loading Loss Recovery Entry...", "Please wait while recoverable loss records initialize...", Sub()
                                                                                                                                                                                      ActiveMenuName = "Manufacturing"
                                                                                                                                                                                      If ManufacturingPortalVM Is Nothing Then ManufacturingPortalVM = New ManufacturingPortalViewModel()
                                                                                                                                                                                      OpenManufacturingWindow(ManufacturingPortalVM.LossRecoveryVM)
                                                                                                                                                                                  End Sub)
                                                      End Sub)
        OpenMfgSettingsCommand = New RelayCommand(Sub()
                                                      LoadSectionWithWaitOverlay("Loading Manufacturing Settings...", "Please wait while process and worker masters initialize...", Sub()
                                                                                                                                                                                   ActiveMenuName = "Manufacturing"
                                                                                                                                                                                   If ManufacturingPortalVM Is Nothing Then ManufacturingPortalVM = New ManufacturingPortalViewModel()
                                                                                                                                                                                   OpenManufacturingWindow(ManufacturingPortalVM.SettingsVM)
                                                                                                                                                                               End Sub)
                                                  End Sub)
        OpenMfgReportsCommand = New RelayCommand(Sub()
                                                     LoadSectionWithWaitOverlay("Loading Manufacturing Reports...", "Please wait while manufacturing reports initialize...", Sub()
                                                                                                                                                                                  ActiveMenuName = "Manufacturing"
                                                                                                                                                                                  If ManufacturingPortalVM Is Nothing Then ManufacturingPortalVM = New ManufacturingPortalViewModel()
                                                                                                                                                                                  OpenManufacturingWindow(ManufacturingPortalVM.ReportsVM)
                                                                                                                                                                              End Sub)
                                                 End Sub)

        OpenIssueCommand = New RelayCommand(Sub()
                                                If CheckUserAccess("CanAccessView_Issue", "Issue") Then
                                                    LoadSectionWithWaitOverlay("Loading Issue...", "Please wait while issue data initializes...", Sub()
                                                                                                                                                              ActiveMenuName = "Issue"
                                                                                                                                                              NavigateTo(New IssueEntryViewModel())
                                                                                                                                                          End Sub)
                                                End If
                                            End Sub)
        OpenNoteEntryCommand = New RelayCommand(Sub()
                                                    If CheckUserAccess("CanAccessView_NoteEntry", "Credit / Debit Note") Then
                                                        LoadSectionWithWaitOverlay("Loading Note Entry...", "Please wait while note data initializes...", Sub()
                                                                                                                                                                   ActiveMenuName = "NoteEntry"
                                                                                                                                                                   NavigateTo(New NoteEntryViewModel())
                                                                                                                                                               End Sub)
                                                    End If
                                                End Sub)
        OpenReceiveCommand = New RelayCommand(Sub()
                                                  If CheckUserAccess("CanAccessView_Receipt", "Receipt") Then
                                                      LoadSectionWithWaitOverlay("Loading Receipt...", "Please wait while receipt data initializes...", Sub()
                                                                                                                                                                     ActiveMenuName = "Receipt"
                                                                                                                                                                     NavigateTo(New ReceiptEntryViewModel())
                                                                                                                                                                 End Sub)
                                                  End If
                                              End Sub)
        OpenRefiningCommand = New RelayCommand(Sub()
                                                   If CheckUserAccess("CanAccessView_Refining", "Refining") Then
                                                       ' Shown modally over the main window without the
                                                       ' wait overlay. CurrentViewModel and the back stack
                                                       ' are untouched.
                                                       Dim win As New RefiningWindow() With {.Owner = Application.Current.MainWindow}
                                                       win.ShowDialog()
                                                   End If
                                               End Sub)

        OpenJobworkCommand = New RelayCommand(Sub()
                                                  ActiveMenuName = "Jobwork"
                                                  MessageBox.Show("Jobwork module is under development.", "Info", MessageBoxButton.OK, MessageBoxImage.Information)
                                              End Sub)

        OpenReportsCommand = New RelayCommand(Sub()
                                                  If CheckUserAccess("CanAccessReports", "Reports") Then
                                                      ActiveMenuName = "Reports"
                                                      MessageBox.Show("Reports module is under development.", "Info", MessageBoxButton.OK, MessageBoxImage.Information)
                                                  End If
                                              End Sub)

        OpenPurchaseReportCommand = New RelayCommand(Sub()
                                                         If CheckUserAccess("CanAccessView_PurchaseReport", "Purchase Report") Then
                                                             LoadSectionWithWaitOverlay("Loading Purchase Report...", "Please wait while purchase report initializes...", Sub()
                                                                                                                                                                                ' No ActiveMenuName assignment is needed here:
                                                                                                                                                                                ' UpdateActiveMenuName maps PurchaseReportViewModel
                                                                                                                                                                                ' to PurchaseReport and opens the Reports section.
                                                                                                                                                                                NavigateTo(New PurchaseReportViewModel())
                                                                                                                                                                            End Sub)
                                                         End If
                                                     End Sub)
        ' New Command for Balance Sheet
        OpenBalanceSheetReportCommand = New RelayCommand(Sub()
                                                             If CheckUserAccess("CanAccessView_BalanceSheet", "Balance Sheet") Then
                                                                 LoadSectionWithWaitOverlay("Loading Balance Sheet...", "Please wait while balance sheet initializes...", Sub()
                                                                                                                                                                                ' BalanceSheetReportViewModel is mapped to
                                                                                                                                                                                ' BalanceSheetReport in UpdateActiveMenuName, which
                                                                                                                                                                                ' opens the Reports section.
                                                                                                                                                                                NavigateTo(New BalanceSheetReportViewModel())
                                                                                                                                                                            End Sub)
                                                             End If
                                                         End Sub)
        OpenOldPurchaseReportCommand = New RelayCommand(Sub()
                                                            If CheckUserAccess("CanAccessView_OldPurchasesReport", "Old Purchase Report") Then
                                                                LoadSectionWithWaitOverlay("Loading Old Purchase Report...", "Please wait while report initializes...", Sub()
                                                                                                                                                                               NavigateTo(New OldPurchaseReportViewModel())
                                                                                                                                                                           End Sub)
                                                            End If
                                                        End Sub)
        OpenPurchaseImportCommand = New RelayCommand(Sub()
                                                         If CheckUserAccess("CanAccessView_PurchaseImport", "Purchase Import") Then
                                                             LoadSectionWithWaitOverlay("Loading Invoice Import...", "Please wait while import data initializes...", Sub()
                                                                                                                                                                            ' InvoiceImportViewModel is mapped to PurchaseImport
                                                                                                                                                                            ' in UpdateActiveMenuName, which keeps the Purchase
                                                                                                                                                                            ' section open.
                                                                                                                                                                            NavigateTo(New InvoiceImportViewModel())
                                                                                                                                                                        End Sub)
                                                         End If
                                                     End Sub)

        ' E-Invoice & E-waybill Initialization
        OpenEInvoiceEWaybillCommand = New RelayCommand(Sub()
                                                           ' The Auto key gates this e-invoice screen, and the
                                                           ' manual screen below has its own key. Both fall
                                                           ' back to CanAccessEInvoiceEWaybill when their own
                                                           ' key is absent.
                                                           If CheckUserAccess("CanAccessView_AutoEInvoice", "Auto E-Invoice & E-Waybill") Then
                                                               LoadSectionWithWaitOverlay("Loading E-Invoice & E-Waybill...", "Please wait while portal data initializes...", Sub()
                                                                                                                                                                                    ActiveMenuName = "EInvoiceEWaybill"
                                                                                                                                                                                    NavigateTo(New EInvoiceEWaybillViewModel())
                                                                                                                                                                                End Sub)
                                                           End If
                                                       End Sub)
        OpenManualEInvoiceCommand = New RelayCommand(Sub()
                                                         If CheckUserAccess("CanAccessView_ManualEInvoice", "Manual E-Invoice & E-Waybill") Then
                                                             LoadSectionWithWaitOverlay("Loading Manual E-Invoice & E-Waybill...", "Please wait while manual portal data initializes...", Sub()
                                                                                                                                                                                      ActiveMenuName = "ManualEInvoice"
                                                                                                                                                                                      NavigateTo(New ManualEInvoiceViewModel())
                                                                                                                                                                                  End Sub)
                                                         End If
                                                     End Sub)

        OpenSalesReportCommand = New RelayCommand(Sub()
                                                      If CheckUserAccess("CanAccessView_SalesReport", "Sales Report") Then
                                                          LoadSectionWithWaitOverlay("Loading Sales Report...", "Please wait while sales report initializes...", Sub()
                                                                                                                                                                         NavigateTo(New SalesReportViewModel())
                                                                                                                                                                     End Sub)
                                                      End If
                                                  End Sub)
        OpenIssueReportCommand = New RelayCommand(Sub()
                                                      If CheckUserAccess("CanAccessView_IssueReport", "Issue Report") Then
                                                          LoadSectionWithWaitOverlay("Loading Issue Report...", "Please wait while issue report initializes...", Sub()
                                                                                                                                                                         NavigateTo(New IssueReportViewModel())
                                                                                                                                                                     End Sub)
                                                      End If
                                                  End Sub)
        OpenReceiptReportCommand = New RelayCommand(Sub()
                                                        If CheckUserAccess("CanAccessView_ReceiptReport", "Receipt Report") Then
                                                            LoadSectionWithWaitOverlay("Loading Receipt Report...", "Please wait while receipt report initializes...", Sub()
                                                                                                                                                                              NavigateTo(New ReceiptReportViewModel())
                                                                                                                                                                          End Sub)
                                                        End If
                                                    End Sub)
        OpenStockReportCommand = New RelayCommand(Sub()
                                                      If CheckUserAccess("CanAccessView_StockReport", "Stock Report") Then
                                                          LoadSectionWithWaitOverlay("Loading Stock Report...", "Please wait while live stock report initializes...", Sub()
                                                                                                                                                                         NavigateTo(New StockReportViewModel())
                                                                                                                                                                     End Sub)
                                                      End If
                                                  End Sub)

        OpenRegisterTransferCommand = New RelayCommand(Sub()
                                                           ' The Transfer Stock entry is checked with the
                                                           ' RegisterTransfer key, whose parent is
                                                           ' CanAccessPurchase, although UpdateActiveMenuName
                                                           ' keeps the Purchase section open for it.
                                                           If CheckUserAccess("CanAccessView_RegisterTransfer", "Transfer Stock") Then
                                                               LoadSectionWithWaitOverlay("Loading Register Transfer...", "Please wait while transfer data initializes...", Sub()
                                                                                                                                                                              NavigateTo(New RegisterTransferViewModel())
                                                                                                                                                                          End Sub)
                                                           End If
                                                       End Sub)
        OpenRefinedGoldRegisterCommand = New RelayCommand(Sub()
                                                              ' The stock register screen is checked with the
                                                              ' StockRegister key, and UpdateActiveMenuName
                                                              ' highlights it as RefinedGoldRegister.
                                                              If CheckUserAccess("CanAccessView_StockRegister", "Stock Register") Then
                                                                  LoadSectionWithWaitOverlay("Loading Refined Gold Register...", "Please wait while register initializes...", Sub()
                                                                                                                                                                                 NavigateTo(New StockRegisterViewModel())
                                                                                                                                                                             End Sub)
                                                              End If
                                                          End Sub)
        OpenPurchaseBarcodingReportsCommand = New RelayCommand(Sub()
                                                                   If CheckUserAccess("CanAccessView_BarcodingStatus", "Barcoding Status") Then
                                                                       ' The dialog is created before the owner lookup. Its
                                                                       ' owner is whichever window is active at that
                                                                       ' moment, so it stays above that window rather than
                                                                       ' always above the main one.
                                                                       Dim win As New PurchaseBarcodingReportsWindow()
                                                                       Try
                                                                           If Application.Current IsNot Nothing Then
                                                                               Dim owner = Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w) w.IsActive)
                                                                               If owner IsNot Nothing Then
                                                                                   win.Owner = owner
                                                                               End If
                                                                           End If
                                                                       Catch
                                                                       End Try
                                                                       ' Any exception while choosing the owner is
                                                                       ' swallowed by the empty Catch, so the dialog still
                                                                       ' opens, without an owner in that case.
                                                                       win.ShowDialog()
                                                                   End If
                                                               End Sub)

        ' Account Groups Commands
        OpenAccountGroupsCommand = New RelayCommand(Sub()
                                                        If CheckUserAccess("CanAccessView_AccountGroups", "Account Groups") Then
                                                            LoadSectionWithWaitOverlay("Loading Account Groups...", "Please wait while accounts data initializes...", Sub()
                                                                                                                                                                             ActiveMenuName = "AccountGroups"
                                                                                                                                                                             ' All the accounts commands follow the same
                                                                                                                                                                             ' gate–overlay–navigate path. Each new view model is
                                                                                                                                                                             ' mapped back to its own menu name, with the
                                                                                                                                                                             ' Accounts section opened by UpdateActiveMenuName.
                                                                                                                                                                             NavigateTo(New AccountGroupsViewModel())
                                                                                                                                                                         End Sub)
                                                        End If
                                                    End Sub)
        OpenAccountLedgerCommand = New RelayCommand(Sub()
                                                        If CheckUserAccess("CanAccessView_AccountLedger", "Account Ledger") Then
                                                            LoadSectionWithWaitOverlay("Loading Account Ledger...", "Please wait while ledger data initializes...", Sub()
                                                                                                                                                                             ActiveMenuName = "AccountLedger"
                                                                                                                                                                             NavigateTo(New AccountLedgerViewModel())
                                                                                                                                                                         End Sub)
                                                        End If
                                                    End Sub)
        OpenOpeningBalanceCommand = New RelayCommand(Sub()
                                                         If CheckUserAccess("CanAccessView_OpeningBalance", "Opening Balance") Then
                                                             LoadSectionWithWaitOverlay("Loading Opening Balance...", "Please wait while opening balance data initializes...", Sub()
                                                                                                                                                                                ActiveMenuName = "OpeningBalance"
                                                                                                                                                                                NavigateTo(New OpeningBalanceViewModel())
                                                                                                                                                                            End Sub)
                                                         End If
                                                     End Sub)

        ' New Commands Initialization
        OpenClosingBalanceCommand = New RelayCommand(Sub()
                                                         If CheckUserAccess("CanAccessView_ClosingBalance", "Closing Balance") Then
                                                             LoadSectionWithWaitOverlay("Loading Closing Balance...", "Please wait while closing balance data initializes...", Sub()
                                                                                                                                                                                ActiveMenuName = "ClosingBalance"
                                                                                                                                                                                NavigateTo(New ClosingBalanceViewModel())
                                                                                                                                                                            End Sub)
                                                         End If
                                                     End Sub)
        OpenDaybookCommand = New RelayCommand(Sub()
                                                  If CheckUserAccess("CanAccessView_Daybook", "Daybook") Then
                                                      LoadSectionWithWaitOverlay("Loading Daybook...", "Please wait while daybook data initializes...", Sub()
                                                                                                                                                                     ActiveMenuName = "Daybook"
                                                                                                                                                                     NavigateTo(New DaybookViewModel())
                                                                                                                                                                 End Sub)
                                                  End If
                                              End Sub)
        OpenJournalBookCommand = New RelayCommand(Sub()
                                                      If CheckUserAccess("CanAccessView_JournalBook", "Journal Book") Then
                                                          LoadSectionWithWaitOverlay("Loading Journal Book...", "Please wait while journal data initializes...", Sub()
                                                                                                                                                                         ActiveMenuName = "JournalBook"
                                                                                                                                                                         NavigateTo(New JournalBookViewModel())
                                                                                                                                                                     End Sub)
                                                      End If
                                                  End Sub)

        ' Add New Commands
        OpenCashBookCommand = New RelayCommand(Sub()
                                                   If CheckUserAccess("CanAccessView_CashBook", "Cash Book") Then
                                                       LoadSectionWithWaitOverlay("Loading Cash Book...", "Please wait while cash book data initializes...", Sub()
                                                                                                                                                                    ActiveMenuName = "CashBook"
                                                                                                                                                                    NavigateTo(New CashBookReportViewModel())
                                                                                                                                                                End Sub)
                                                   End If
                                               End Sub)
        ' The ledger statement is reached beside the cash book, under the same permission.
        OpenLedgerReportCommand = New RelayCommand(Sub()
                                                       ' Opened without the wait overlay, unlike the cash
                                                       ' book itself, so the view model is built and shown
                                                       ' synchronously inside the command.
                                                       If CheckUserAccess("CanAccessView_CashBook", "Cash Book") Then
                                                           ActiveMenuName = "CashBook"
                                                           ' UpdateActiveMenuName also maps
                                                           ' LedgerReportViewModel to the CashBook entry,
                                                           ' matching the assignment above.
                                                           NavigateTo(New LedgerReportViewModel())
                                                       End If
                                                   End Sub)
        OpenCustomerReceiptFifoCommand = New RelayCommand(Sub()
                                                              If CheckUserAccess("CanAccessView_CustomerReceiptFifo", "Customer Receipt (FIFO)") Then
                                                                  LoadSectionWithWaitOverlay("Loading Customer Receipt...", "Please wait while customer receipt data initializes...", Sub()
                                                                                                                                                                                         ActiveMenuName = "CustomerReceiptFifo"
                                                                                                                                                                                         NavigateTo(New CustomerReceiptFifoViewModel())
                                                                                                                                                                                     End Sub)
                                                              End If
                                                          End Sub)


        OpenDailyExpenseCommand = New RelayCommand(Sub()
                                                       If CheckUserAccess("CanAccessView_DailyExpense", "Daily Expense Entry") Then
                                                           LoadSectionWithWaitOverlay("Loading Daily Expense...", "Please wait while expense data initializes...", Sub()
                                                                                                                                                                          ActiveMenuName = "DailyExpense"
                                                                                                                                                                          NavigateTo(New DailyExpenseViewModel())
                                                                                                                                                                      End Sub)
                                                       End If
                                                   End Sub)


        ' Back command
        GoBackCommand = New RelayCommand(Sub() GoBack())

        ' New Master Init
        ShowMasterItemsCommand = New RelayCommand(Sub() OpenSettingsWindow(SettingsVM.MasterItemsVM))
        ' Each master command opens or activates the settings window on one member of SettingsVM,
        ' without the wait overlay and without touching CurrentViewModel or the back stack.
        ShowMetalsCommand = New RelayCommand(Sub() OpenSettingsWindow(SettingsVM.MetalsVM))
        ShowCategoriesCommand = New RelayCommand(Sub() OpenSettingsWindow(SettingsVM.CategoriesVM))
        ShowItemsCommand = New RelayCommand(Sub() OpenSettingsWindow(SettingsVM.ItemsVM))
        ' New Makes Init
        ShowMakesCommand = New RelayCommand(Sub() OpenSettingsWindow(SettingsVM.MakesVM))
        ShowTagsCommand = New RelayCommand(Sub() OpenSettingsWindow(SettingsVM.TagsVM))
        ' New Stones
        ShowStonesCommand = New RelayCommand(Sub() OpenSettingsWindow(SettingsVM.StonesVM))
        ' New Advances
        ShowAdvancesCommand = New RelayCommand(Sub() OpenSettingsWindow(SettingsVM.AdvancesVM))
        ' New Old Gold Rules
        ShowOldGoldRulesCommand = New RelayCommand(Sub() OpenSettingsWindow(SettingsVM.OldGoldRulesVM))

        ' New Taxes
        ShowTaxesCommand = New RelayCommand(Sub() OpenSettingsWindow(SettingsVM.HsnVM))


        ' New Branches
        ShowBranchesCommand = New RelayCommand(Sub() OpenSettingsWindow(SettingsVM.BranchesVM))
    End Sub

    ''' <summary>
    ''' Maps the shown view model to a menu name by its runtime short type name (GetType().Name), so
    ''' the namespace is ignored. A subclass or renamed class falls into Case Else and clears the
    ''' highlight. Most cases also set one section's Is…Expanded to True, which closes the others
    ''' through the accordion setters. Nothing gives an empty name.
    ''' </summary>
    Private Sub UpdateActiveMenuName(vm As Object)
        If vm Is Nothing Then
            ActiveMenuName = ""
            Return
        End If

        ' Example: showing an EInvoiceEWaybillViewModel sets EInvoiceEWaybill and opens Purchase,
        ' closing Manufacturing, Accounts, Reports and Investment Schemes. It then opens the
        ' e-invoice sub-group, which closes the purchase-reports sub-group.
        Select Case vm.GetType().Name
            Case "DashboardViewModel" : ActiveMenuName = "Dashboard"
            Case "DailyRateViewModel" : ActiveMenuName = "Rate"
            Case "Retail_MasterViewModel" : ActiveMenuName = "RetailSales"
            Case "AgentsViewModel" : ActiveMenuName = "Agents" : IsInvestmentSchemesExpanded = True
            Case "ClientsViewModel" : ActiveMenuName = "Clients" : IsInvestmentSchemesExpanded = True
            Case "PurchaseEntryViewModel" : ActiveMenuName = "Purchase" : IsPurchaseExpanded = True
            Case "OldPurchaseEntryViewModel" : ActiveMenuName = "Old Purchase" : IsPurchaseExpanded = True
            ' Two type names share one entry, so either class highlights RateFixing and opens
            ' Purchase.
            Case "RateFixingViewModel", "PurchaseFixingViewModel" : ActiveMenuName = "RateFixing" : IsPurchaseExpanded = True
            Case "InvoiceImportViewModel" : ActiveMenuName = "PurchaseImport" : IsPurchaseExpanded = True
            Case "BarcodingViewModel" : ActiveMenuName = "Barcoding" : IsPurchaseExpanded = True
            Case "Barcoding_newViewModel" : ActiveMenuName = "Barcoding_new" : IsPurchaseExpanded = True
            Case "SalesEntryViewModel" : ActiveMenuName = "Sales" : IsPurchaseExpanded = True
            ' These cases apply only when a Mfg view model is placed in CurrentViewModel. The
            ' manufacturing commands in this class open a separate window instead.
            Case "MfgDesignCreationViewModel" : ActiveMenuName = "MfgDesignCreation" : IsManufacturingExpanded = True
            Case "MfgProductionViewModel" : ActiveMenuName = "MfgProduction" : IsManufacturingExpanded = True
            Case "MfgLossRecoveryViewModel" : ActiveMenuName = "MfgLossRecovery" : IsManufacturingExpanded = True
            Case "MfgSettingsViewModel" : ActiveMenuName = "MfgSettings" : IsManufacturingExpanded = True
            Case "MfgReportsViewModel" : ActiveMenuName = "MfgReports" : IsManufacturingExpanded = True
            Case "IssueEntryViewModel" : ActiveMenuName = "Issue" : IsPurchaseExpanded = True
            Case "ReceiptEntryViewModel" : ActiveMenuName = "Receipt" : IsPurchaseExpanded = True
            Case "NoteEntryViewModel" : ActiveMenuName = "NoteEntry" : IsPurchaseExpanded = True

            ' E-Invoice & E-waybill
            Case "EInvoiceEWaybillViewModel" : ActiveMenuName = "EInvoiceEWaybill" : IsPurchaseExpanded = True : IsEInvoiceExpanded = True
            Case "ManualEInvoiceViewModel" : ActiveMenuName = "ManualEInvoice" : IsPurchaseExpanded = True : IsEInvoiceExpanded = True

            Case "RefiningViewModel" : ActiveMenuName = "Refining" : IsPurchaseExpanded = True
            Case "RegisterTransferViewModel" : ActiveMenuName = "RegisterTransfer" : IsPurchaseExpanded = True

            ' Accounts
            Case "AccountGroupsViewModel" : ActiveMenuName = "AccountGroups" : IsAccountsExpanded = True
            Case "AccountLedgerViewModel" : ActiveMenuName = "AccountLedger" : IsAccountsExpanded = True
            Case "OpeningBalanceViewModel" : ActiveMenuName = "OpeningBalance" : IsAccountsExpanded = True
            Case "ClosingBalanceViewModel" : ActiveMenuName = "ClosingBalance" : IsAccountsExpanded = True
            Case "DaybookViewModel" : ActiveMenuName = "Daybook" : IsAccountsExpanded = True
            Case "JournalBookViewModel" : ActiveMenuName = "JournalBook" : IsAccountsExpanded = True
            ' The ledger and cash book views share the CashBook highlight, so the same menu item
            ' stays lit while moving between them.
            Case "LedgerReportViewModel", "CashBookReportViewModel" : ActiveMenuName = "CashBook" : IsAccountsExpanded = True

            Case "CustomerReceiptFifoViewModel" : ActiveMenuName = "CustomerReceiptFifo" : IsAccountsExpanded = True
            Case "DailyExpenseViewModel" : ActiveMenuName = "DailyExpense" : IsAccountsExpanded = True

            Case "PurchaseReportViewModel" : ActiveMenuName = "PurchaseReport" : IsReportsExpanded = True
            Case "BalanceSheetReportViewModel" : ActiveMenuName = "BalanceSheetReport" : IsReportsExpanded = True
            Case "SalesReportViewModel" : ActiveMenuName = "SalesReport" : IsReportsExpanded = True
            Case "IssueReportViewModel" : ActiveMenuName = "IssueReport" : IsReportsExpanded = True
            Case "StockReportViewModel" : ActiveMenuName = "StockReport" : IsReportsExpanded = True
            ' StockRegisterViewModel highlights the RefinedGoldRegister entry, the name used by
            ' OpenRefinedGoldRegisterCommand.
            Case "StockRegisterViewModel" : ActiveMenuName = "RefinedGoldRegister" : IsReportsExpanded = True
            Case "ReceiptReportViewModel" : ActiveMenuName = "ReceiptReport" : IsReportsExpanded = True
            Case "OldPurchaseReportViewModel" : ActiveMenuName = "OldPurchaseReport" : IsReportsExpanded = True
            Case "PurchaseBarcodingReportsViewModel" : ActiveMenuName = "PurchaseBarcodingReports" : IsReportsExpanded = True

            ' Settings types set a name but open no accordion section. These cases take effect
            ' only when such a model is put into CurrentViewModel, because the settings commands
            ' here open separate windows.
            Case "SettingsViewModel" : ActiveMenuName = "AdvancedSettings"
            Case "GeneralSettingsPortalViewModel" : ActiveMenuName = "GeneralSettings"
            ' Any type not listed clears the highlight rather than keeping the previous one.
            Case Else : ActiveMenuName = ""
        End Select
    End Sub

    ''' <summary>
    ''' Gatekeeper for menu commands. It returns True to let the command proceed, or shows an Access
    ''' Denied box naming sectionTitle and returns False. A key present in resources decides by its
    ''' own value; an absent key is resolved through the matching visibility property, so the
    ''' command and its menu item agree.
    ''' </summary>
    Private Function CheckUserAccess(permissionKey As String, sectionTitle As String) As Boolean
        ' Read only what parameters were injected by the active license
        If Application.Current.Resources.Contains(permissionKey) Then
            ' Convert.ToBoolean here runs before LoadSectionWithWaitOverlay's Try, so an
            ' unparsable string value throws out of the command instead of showing the error box.
            Dim isAllowed As Boolean = Convert.ToBoolean(Application.Current.Resources(permissionKey))

            If Not isAllowed Then
                CustomMessageBox.ShowBox($"Access Denied: The '{sectionTitle}' section is not enabled for this company or user.", MsgBoxStyle.Exclamation, "Permission Error", Nothing)
                Return False
            End If
            Return True
        End If

        ' If the parameter is missing from the license, the same rules as the menu visibility apply.
        Dim isPermitted As Boolean
        ' Example: CanAccessView_Purchase absent and CanAccessPurchase set to "False" goes through
        ' CanAccessPurchaseView to the parent key and denies access. With neither key, IsSuperUser
        ' decides. The property re-checks the same CanAccessView_ key, which is already known to
        ' be absent here.
        Select Case permissionKey
            Case "CanAccessView_AdvancedSettings" : isPermitted = CanAccessAdvanceSettings
            Case "CanAccessView_GeneralSettings" : isPermitted = CanAccessGeneralSettings
            Case "CanAccessView_Barcoding" : isPermitted = CanAccessBarcodingView
            Case "CanAccessView_Purchase" : isPermitted = CanAccessPurchaseView
            Case "CanAccessView_OldPurchase" : isPermitted = CanAccessOldPurchaseView
            Case "CanAccessView_RateFixing" : isPermitted = CanAccessRateFixingView
            Case "CanAccessView_Sales" : isPermitted = CanAccessSalesView
            Case "CanAccessView_RetailSales" : isPermitted = CanAccessRetailSalesView
            Case "CanAccessView_Agents" : isPermitted = CanAccessAgentsView
            Case "CanAccessView_Clients" : isPermitted = CanAccessClientsView
            Case "CanAccessView_Rate" : isPermitted = CanAccessRateView
            Case "CanAccessView_Manufacturing" : isPermitted = CanAccessManufacturingView
            Case "CanAccessView_Issue" : isPermitted = CanAccessIssueView
            Case "CanAccessView_NoteEntry" : isPermitted = CanAccessNoteEntryView
            Case "CanAccessView_Receipt" : isPermitted = CanAccessReceiptView
            Case "CanAccessView_Refining" : isPermitted = CanAccessRefiningView
            ' CanAccessReports is the one module-level key in this list. It maps to the module
            ' property, which follows the key-or-IsSuperUser rule.
            Case "CanAccessReports" : isPermitted = CanAccessReports
            Case "CanAccessView_PurchaseReport" : isPermitted = CanAccessPurchaseReportView
            Case "CanAccessView_BalanceSheet" : isPermitted = CanAccessBalanceSheetView
            Case "CanAccessView_OldPurchasesReport" : isPermitted = CanAccessOldPurchasesReportView
            Case "CanAccessView_PurchaseImport" : isPermitted = CanAccessPurchaseImportView
            Case "CanAccessView_AutoEInvoice" : isPermitted = CanAccessAutoEInvoiceView
            Case "CanAccessView_ManualEInvoice" : isPermitted = CanAccessManualEInvoiceView
            Case "CanAccessView_SalesReport" : isPermitted = CanAccessSalesReportView
            Case "CanAccessView_IssueReport" : isPermitted = CanAccessIssueReportView
            Case "CanAccessView_ReceiptReport" : isPermitted = CanAccessReceiptReportView
            Case "CanAccessView_StockReport" : isPermitted = CanAccessStockReportView
            Case "CanAccessView_RegisterTransfer" : isPermitted = CanAccessRegisterTransferView
            Case "CanAccessView_StockRegister" : isPermitted = CanAccessStockRegisterView
            Case "CanAccessView_BarcodingStatus" : isPermitted = CanAccessBarcodingStatusView
            Case "CanAccessView_AccountGroups" : isPermitted = CanAccessAccountGroups
            Case "CanAccessView_AccountLedger" : isPermitted = CanAccessAccountLedger
            Case "CanAccessView_OpeningBalance" : isPermitted = CanAccessOpeningBalance
            Case "CanAccessView_ClosingBalance" : isPermitted = CanAccessClosingBalance
            Case "CanAccessView_Daybook" : isPermitted = CanAccessDaybook
            Case "CanAccessView_JournalBook" : isPermitted = CanAccessJournalBook
            Case "CanAccessView_CashBook" : isPermitted = CanAccessCashBook
            Case "CanAccessView_CustomerReceiptFifo" : isPermitted = CanAccessCustomerReceiptFifo
            Case "CanAccessView_DailyExpense" : isPermitted = CanAccessDailyExpense
            ' A key with no case here is permitted only for super users, since the resource lookup
            ' above already found it absent.
            Case Else : isPermitted = IsSuperUser
        End Select

        If Not isPermitted Then
            CustomMessageBox.ShowBox($"Access Denied: The '{sectionTitle}' section is not enabled for this company or user.", MsgBoxStyle.Exclamation, "Permission Error", Nothing)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Loads a section-specific wait overlay and executes the data load action.
    ''' The overlay stays visible until the specified loadAction completes.
    ''' </summary>
    Public Async Sub LoadSectionWithWaitOverlay(title As String, subtitle As String, loadAction As Action)
        ' Async Sub: the caller regains control at the first Await, so the command returns while
        ' the overlay is still up, and exceptions are handled here rather than by the caller.
        ' Title and subtitle are set before the flag, so the overlay appears with the right text.
        NavigationLoadingTitle = title
        NavigationLoadingSubtitle = subtitle
        ' Two calls started within 100 ms share this one flag. The first call's Finally clears it
        ' while the second is still waiting, and the second call's texts replace the first's.
        IsNavigatingLoading = True

        ' Small delay to ensure UI thread processes the loading start
        Await Task.Delay(100)

        ' The 100 ms Task.Delay yields to the dispatcher so the overlay can render. Awaiting on
        ' the UI context resumes on the UI thread, so loadAction runs there and may touch bound
        ' objects. While it runs, the UI cannot repaint, so the overlay drawn during the delay is
        ' what stays visible.
        Try
            ' Execute the provided load action
            loadAction.Invoke()
        Catch ex As Exception
            ' Any exception from the action, such as a failing view model constructor, is shown
            ' with the section title. The overlay is still hidden in Finally, so the window never
            ' stays blocked behind it.
            MsgBox($"Unable to open '{title}': {ex.Message}", MsgBoxStyle.Critical, "Error")
        Finally
            ' Hide the overlay when the load action completes
            IsNavigatingLoading = False
        End Try
    End Sub

End Class

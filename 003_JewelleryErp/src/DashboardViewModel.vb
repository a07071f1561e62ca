' Builds a fixed catalogue of navigation menu entries and exposes the subset that the current user
' may see and that matches the search text. Each entry carries permission keys, which are looked
' up in Application.Current.Resources with a role or user-name fallback, and a command name. The
' constructor fills the catalogue, creates NavigateCommand and runs the first filter. The filter
' runs again whenever SearchText changes or RefreshMenus is called. Navigation finds the main
' window's MainViewModel and uses reflection to invoke the ICommand property whose name the chosen
' entry carries.
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input

Partial Public Class DashboardViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Backing value for SearchText; it starts empty so the first filter shows every permitted
    ''' entry, and FilterMenus also treats Nothing as empty.
    ''' </summary>
    Private _searchText As String = ""
    ''' <summary>
    ''' Full catalogue, built once in the constructor and only read afterwards; its order is the
    ''' order in which permitted matches appear.
    ''' </summary>
    Private _allMenuItems As List(Of MenuItemData)
    ''' <summary>
    ''' Bound result list, cleared and refilled in place rather than replaced, so the collection's
    ''' own change events keep bound views current and FilteredMenuItems needs no property-change
    ''' notice.
    ''' </summary>
    Private _filteredMenuItems As New ObservableCollection(Of MenuItemData)

    ''' <summary>
    ''' Builds the catalogue first, then the command, then runs the initial filter; FilterMenus
    ''' iterates _allMenuItems, so calling it before the list exists would throw a
    ''' NullReferenceException.
    ''' </summary>
    Public Sub New()
        ' ── Populate static menu items list ──────────────────────────────────
        Dim metalPermKey As String = "CanAccessView_Rate"
        ' Every PermissionKey except Billing's follows the CanAccessView_ pattern. The CanAccess
        ' module keys serve as SecondaryPermissionKey for several entries at once, and Billing
        ' uses CanAccessRetail for both keys.
        Dim posPermKey As String = "CanAccessView_RetailSales"
        Dim retailKey As String = "CanAccessRetail"
        Dim purchasePermKey As String = "CanAccessView_Purchase"
        Dim receiptPermKey As String = "CanAccessView_Receipt"
        Dim salesPermKey As String = "CanAccessView_Sales"
        Dim issuePermKey As String = "CanAccessView_Issue"
        Dim oldPurchasePermKey As String = "CanAccessView_OldPurchase"
        Dim barcodingPermKey As String = "CanAccessView_Barcoding"
        Dim purchaseKey As String = "CanAccessPurchase"
        Dim issueSalesKey As String = "CanAccessIssueSales"
        Dim barcodingKey As String = "CanAccessBarcoding"
        Dim reportsKey As String = "CanAccessReports"
        Dim settingsPermKey As String = "CanAccessView_Settings"
        Dim generalSettingsPermKey As String = "CanAccessView_GeneralSettings"
        Dim settingsKey As String = "CanAccessSettings"
        Dim generalSettingsKey As String = "CanAccessGeneralSettings"

        ' Each CommandName must exactly match a public property name on MainViewModel, because
        ' ExecuteNavigation looks it up by string. Barcoding and Barcoding (New) carry the same
        ' two keys, so the permission rules show or hide them together, though search text can
        ' still separate them.
        _allMenuItems = New List(Of MenuItemData) From {
            New MenuItemData With {.Name = "Rate", .Category = "Board Rate", .Description = "Today's official market board rates for Gold, Silver & Platinum", .CommandName = "OpenDailyRateCommand", .PermissionKey = metalPermKey, .SecondaryPermissionKey = retailKey},
            New MenuItemData With {.Name = "Point of Sale", .Category = "POS", .Description = "Counter sales, estimates, advances & settlements", .CommandName = "OpenRetailSalesCommand", .PermissionKey = posPermKey, .SecondaryPermissionKey = retailKey},
            New MenuItemData With {.Name = "Billing", .Category = "POS", .Description = "Retail counter invoice billing, discount authorization & printouts", .CommandName = "OpenBillingCommand", .PermissionKey = retailKey, .SecondaryPermissionKey = retailKey},
            New MenuItemData With {.Name = "Purchase", .Category = "Purchase", .Description = "Inward jewellery & metal purchase entries", .CommandName = "OpenPurchaseCommand", .PermissionKey = purchasePermKey, .SecondaryPermissionKey = purchaseKey},
            New MenuItemData With {.Name = "Receipt", .Category = "Purchase", .Description = "Receive items back from jobwork or karigar", .CommandName = "OpenReceiveCommand", .PermissionKey = receiptPermKey, .SecondaryPermissionKey = purchaseKey},
            New MenuItemData With {.Name = "Sales", .Category = "Purchase", .Description = "Wholesale sales invoice and consignment issues", .CommandName = "OpenSalesCommand", .PermissionKey = salesPermKey, .SecondaryPermissionKey = issueSalesKey},
            New MenuItemData With {.Name = "Issue", .Category = "Purchase", .Description = "Jobwork / artisan issue entries and deliveries", .CommandName = "OpenIssueCommand", .PermissionKey = issuePermKey, .SecondaryPermissionKey = issueSalesKey},
            New MenuItemData With {.Name = "Old Purchase", .Category = "Purchase", .Description = "Old gold & scrap jewellery purchase entry", .CommandName = "OpenOldPurchaseCommand", .PermissionKey = oldPurchasePermKey, .SecondaryPermissionKey = purchaseKey},
            New MenuItemData With {.Name = "Barcoding", .Category = "Purchase", .Description = "Print, search, and manage jewellery item tags", .CommandName = "OpenBarcodingCommand", .PermissionKey = barcodingPermKey, .SecondaryPermissionKey = barcodingKey},
            New MenuItemData With {.Name = "Barcoding (New)", .Category = "Purchase", .Description = "Enhanced live barcoding studio, tag generation & weight reconciliation", .CommandName = "OpenBarcoding_newCommand", .PermissionKey = barcodingPermKey, .SecondaryPermissionKey = barcodingKey},
            New MenuItemData With {.Name = "Note Entry", .Category = "Purchase", .Description = "Credit note and debit note accounting entries", .CommandName = "OpenNoteEntryCommand", .PermissionKey = "CanAccessView_NoteEntry", .SecondaryPermissionKey = "CanAccessCreditDebitNote"},
            New MenuItemData With {.Name = "Auto E-Invoice", .Category = "Purchase", .Description = "Automated portal E-Invoice and E-Waybill generation", .CommandName = "OpenEInvoiceEWaybillCommand", .PermissionKey = "CanAccessView_AutoEInvoice", .SecondaryPermissionKey = "CanAccessEInvoiceEWaybill"},
            New MenuItemData With {.Name = "Manual E-Invoice", .Category = "Purchase", .Description = "Manual E-Invoice & E-Waybill entry and verification", .CommandName = "OpenManualEInvoiceCommand", .PermissionKey = "CanAccessView_ManualEInvoice", .SecondaryPermissionKey = "CanAccessEInvoiceEWaybill"},
            New MenuItemData With {.Name = "Refining", .Category = "Purchase", .Description = "Manage bullion melting and refining conversion entries", .CommandName = "OpenRefiningCommand", .PermissionKey = "CanAccessView_Refining", .SecondaryPermissionKey = "CanAccessRefining"},
            New MenuItemData With {.Name = "Rate Fixing", .Category = "Purchase", .Description = "Daily gold rate fixing and unfixing contracts", .CommandName = "OpenPurchaseFixingCommand", .PermissionKey = "CanAccessView_RateFixing", .SecondaryPermissionKey = "CanAccessPurchase"},
            New MenuItemData With {.Name = "Transfer Stock", .Category = "Purchase", .Description = "Internal register and stock transfer vouchers", .CommandName = "OpenRegisterTransferCommand", .PermissionKey = "CanAccessView_RegisterTransfer", .SecondaryPermissionKey = "CanAccessPurchase"},
            New MenuItemData With {.Name = "Purchase Import", .Category = "Purchase", .Description = "Import vendor purchase invoices with OCR / Excel", .CommandName = "OpenPurchaseImportCommand", .PermissionKey = "CanAccessView_PurchaseImport", .SecondaryPermissionKey = "CanAccessPurchase"},
            New MenuItemData With {.Name = "Manufacturing", .Category = "Manufacturing", .Description = "CAD design creation, job cards, 10-stage production, loss recovery & QC", .CommandName = "OpenManufacturingCommand", .PermissionKey = "CanAccessView_Manufacturing", .SecondaryPermissionKey = "CanAccessManufacturing"},
            New MenuItemData With {.Name = "Purchase Report", .Category = "Reports", .Description = "Detailed summary and tax reports for purchases", .CommandName = "OpenPurchaseReportCommand", .PermissionKey = "CanAccessView_PurchaseReport", .SecondaryPermissionKey = reportsKey},
            New MenuItemData With {.Name = "Balance Sheet", .Category = "Reports", .Description = "Credit overdue and supplier/customer balance register", .CommandName = "OpenBalanceSheetReportCommand", .PermissionKey = "CanAccessView_BalanceSheet", .SecondaryPermissionKey = reportsKey},
            New MenuItemData With {.Name = "Receipt Report", .Category = "Reports", .Description = "Reports for received artisan / jobwork vouchers", .CommandName = "OpenReceiptReportCommand", .PermissionKey = "CanAccessView_ReceiptReport", .SecondaryPermissionKey = reportsKey},
            New MenuItemData With {.Name = "Sales Report", .Category = "Reports", .Description = "Detailed summary and GST reports for sales invoices", .CommandName = "OpenSalesReportCommand", .PermissionKey = "CanAccessView_SalesReport", .SecondaryPermissionKey = reportsKey},
            New MenuItemData With {.Name = "Issue Report", .Category = "Reports", .Description = "Reports for artisan and customer issue vouchers", .CommandName = "OpenIssueReportCommand", .PermissionKey = "CanAccessView_IssueReport", .SecondaryPermissionKey = reportsKey},
            New MenuItemData With {.Name = "Old Purchase Report", .Category = "Reports", .Description = "Detailed register of old gold purchases", .CommandName = "OpenOldPurchaseReportCommand", .PermissionKey = "CanAccessView_OldPurchasesReport", .SecondaryPermissionKey = reportsKey},
            New MenuItemData With {.Name = "Barcoding Status", .Category = "Reports", .Description = "Tag generation and tag status report", .CommandName = "OpenPurchaseBarcodingReportsCommand", .PermissionKey = "CanAccessView_BarcodingStatus", .SecondaryPermissionKey = reportsKey},
            New MenuItemData With {.Name = "Stock Report", .Category = "Reports", .Description = "Live category-wise metal & purity stock, loose stones (carats) and alloys summary", .CommandName = "OpenStockReportCommand", .PermissionKey = "CanAccessView_StockReport", .SecondaryPermissionKey = reportsKey},
            New MenuItemData With {.Name = "Stock Register", .Category = "Reports", .Description = "Refined gold and pure metal register statement", .CommandName = "OpenRefinedGoldRegisterCommand", .PermissionKey = "CanAccessView_StockRegister", .SecondaryPermissionKey = reportsKey},
            New MenuItemData With {.Name = "Account Groups", .Category = "Accounts", .Description = "Setup accounting hierarchy and ledger groups", .CommandName = "OpenAccountGroupsCommand", .PermissionKey = "CanAccessView_AccountGroups", .SecondaryPermissionKey = "CanAccessAccounts"},
            New MenuItemData With {.Name = "Account Ledger", .Category = "Accounts", .Description = "Manage supplier, customer, and general ledger accounts", .CommandName = "OpenAccountLedgerCommand", .PermissionKey = "CanAccessView_AccountLedger", .SecondaryPermissionKey = "CanAccessAccounts"},
            New MenuItemData With {.Name = "Opening Balance", .Category = "Accounts", .Description = "Configure account financial and metal opening balances", .CommandName = "OpenOpeningBalanceCommand", .PermissionKey = "CanAccessView_OpeningBalance", .SecondaryPermissionKey = "CanAccessAccounts"},
            New MenuItemData With {.Name = "Closing Balance", .Category = "Accounts", .Description = "View and verify financial year closing balances", .CommandName = "OpenClosingBalanceCommand", .PermissionKey = "CanAccessView_ClosingBalance", .SecondaryPermissionKey = "CanAccessAccounts"},
            New MenuItemData With {.Name = "Daybook", .Category = "Accounts", .Description = "Daily cash and bank transaction journal", .CommandName = "OpenDaybookCommand", .PermissionKey = "CanAccessView_Daybook", .SecondaryPermissionKey = "CanAccessAccounts"},
            New MenuItemData With {.Name = "Journal Book", .Category = "Accounts", .Description = "Debit and credit journal adjustments voucher book", .CommandName = "OpenJournalBookCommand", .PermissionKey = "CanAccessView_JournalBook", .SecondaryPermissionKey = "CanAccessAccounts"},
            New MenuItemData With {.Name = "Cash Book", .Category = "Accounts", .Description = "Cash in hand ledger statement and register", .CommandName = "OpenCashBookCommand", .PermissionKey = "CanAccessView_CashBook", .SecondaryPermissionKey = "CanAccessAccounts"},
            New MenuItemData With {.Name = "Customer Receipt (FIFO)", .Category = "Accounts", .Description = "Customer payment receipt with automatic bill-wise FIFO allocation", .CommandName = "OpenCustomerReceiptFifoCommand", .PermissionKey = "CanAccessView_CustomerReceiptFifo", .SecondaryPermissionKey = "CanAccessAccounts"},
            New MenuItemData With {.Name = "Daily Expense", .Category = "Accounts", .Description = "Daily showroom, office, and petty cash expense entries", .CommandName = "OpenDailyExpenseCommand", .PermissionKey = "CanAccessView_DailyExpense", .SecondaryPermissionKey = "CanAccessAccounts"},
            New MenuItemData With {.Name = "Advanced Settings", .Category = "Settings", .Description = "Configure metals, categories, items, makes, tags, stones, and HSN", .CommandName = "OpenSettingsCommand", .PermissionKey = settingsPermKey, .SecondaryPermissionKey = settingsKey},
            New MenuItemData With {.Name = "General Settings", .Category = "Settings", .Description = "General company configuration, branches, and system preferences", .CommandName = "OpenGeneralSettingsCommand", .PermissionKey = generalSettingsPermKey, .SecondaryPermissionKey = generalSettingsKey}
        }

        ' ── Initialize RelayCommand with a shared parameter lambda ────────────
        NavigateCommand = New RelayCommand(Sub(param) ExecuteNavigation(param), Nothing)

        ' ── Perform initial filtering ─────────────────────────────────────────
        FilterMenus()
    End Sub

    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' The list is refiltered only when SetProperty returns True, so assigning the same
            ' text again leaves the list untouched.
            If SetProperty(Of String)(_searchText, value, "SearchText") Then
                FilterMenus()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the one instance that FilterMenus rewrites, so a binding made once stays valid.
    ''' </summary>
    Public ReadOnly Property FilteredMenuItems As ObservableCollection(Of MenuItemData)
        Get
            Return _filteredMenuItems
        End Get
    End Property

    ''' <summary>
    ''' Created in the constructor; ExecuteNavigation expects its parameter to be a MenuItemData and
    ''' ignores anything else.
    ''' </summary>
    Public Property NavigateCommand As RelayCommand


    ' ── Core Permission Check ──────────────────────────────────────────────────
    Private Function IsMenuAllowed(item As MenuItemData) As Boolean
        ' Only check PERMKEY for permissions access
        If Not String.IsNullOrWhiteSpace(item.PermissionKey) Then
            ' Precedence: when the PermissionKey resource exists, it alone decides in either
            ' direction. For example, with CanAccessView_Rate set to False the Rate entry is
            ' hidden even if CanAccessRetail is True. Convert.ToBoolean accepts a stored Boolean
            ' or a "True"/"False" string, and throws for values it cannot convert.
            If Application.Current.Resources.Contains(item.PermissionKey) Then
                Return Convert.ToBoolean(Application.Current.Resources(item.PermissionKey))
            End If
        End If

        ' Optional dual permission check: Allow if PERMKEY2 is present and allowed
        If Not String.IsNullOrWhiteSpace(item.SecondaryPermissionKey) AndAlso Application.Current.Resources.Contains(item.SecondaryPermissionKey) Then
            ' Reached only when the primary key is blank or absent from the resources, so the
            ' secondary value then decides. For example, Rate with no CanAccessView_Rate resource
            ' but CanAccessRetail set to True is shown.
            If Not Convert.ToBoolean(Application.Current.Resources(item.SecondaryPermissionKey)) Then
                Return False
            End If
            Return True
        End If

        ' ── Catch Missing or "SUPER" Groups Loophole ──────────────────────────
        Dim role = TryCast(Application.Current.Resources("CurrentUserRole"), String)
        ' Reached when neither key resolves. The role is read from Resources first and, if that is
        ' blank or not a string, from Application.Current.Properties; the user name is resolved
        ' the same way.
        If String.IsNullOrWhiteSpace(role) Then role = TryCast(Application.Current.Properties("UserRole"), String)
        Dim userName = TryCast(Application.Current.Resources("CurrentUserName"), String)
        If String.IsNullOrWhiteSpace(userName) Then userName = TryCast(Application.Current.Properties("UserName"), String)

        ' Role matching ignores case and accepts three spellings, and a user name of Super
        ' qualifies on its own. When no role or name is found, both are Nothing, every comparison
        ' is False and the entry is hidden.
        Dim isSuper = String.Equals(role, "SUPER", StringComparison.OrdinalIgnoreCase) OrElse
                      String.Equals(role, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                      String.Equals(role, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase) OrElse
                      String.Equals(userName, "Super", StringComparison.OrdinalIgnoreCase)

        Return isSuper
    End Function

    ''' <summary>
    ''' Public hook to re-run the filter. Permission and role values are read only while filtering,
    ''' so later changes to them show up only after this call or a SearchText change.
    ''' </summary>
    Public Sub RefreshMenus()
        FilterMenus()
    End Sub

    Private Sub FilterMenus()
        ' Clearing first means an entry that is no longer permitted disappears and no entry is
        ' added twice.
        _filteredMenuItems.Clear()

        ' Trims and lower-cases the query and turns Nothing into empty; for example "  Rep "
        ' becomes "rep", which matches the Reports category and names such as Purchase Report.
        Dim query = If(SearchText, "").Trim().ToLower()
        For Each item In _allMenuItems
            ' Permission is tested before text, so a search cannot surface an entry that
            ' IsMenuAllowed rejects.
            If IsMenuAllowed(item) Then
                ' An empty query admits every permitted entry; otherwise a substring hit in the
                ' name, category or description is enough. ToLower on both sides makes the match
                ' case-insensitive under the current culture.
                If query = "" OrElse
                   item.Name.ToLower().Contains(query) OrElse
                   item.Category.ToLower().Contains(query) OrElse
                   item.Description.ToLower().Contains(query) Then
                    ' Adding in catalogue order keeps the displayed order the same as the order in
                    ' the constructor.
                    _filteredMenuItems.Add(item)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The call ends silently at any failed step: a parameter that is not a MenuItemData, no main
    ''' window, a DataContext that is not a MainViewModel, no property with that name, or a value
    ''' that is not an ICommand.
    ''' </summary>
    Private Sub ExecuteNavigation(param As Object)
        Dim item = TryCast(param, MenuItemData)
        If item IsNot Nothing Then
            Dim win = Application.Current.MainWindow
            If win IsNot Nothing AndAlso TypeOf win.DataContext Is MainViewModel Then
                Dim mainVM = CType(win.DataContext, MainViewModel)
                ' Type.GetProperty(String) searches only public properties and matches the name
                ' case-sensitively against the view model's runtime type.
                Dim cmdProp = mainVM.GetType().GetProperty(item.CommandName)
                If cmdProp IsNot Nothing Then
                    Dim cmd = TryCast(cmdProp.GetValue(mainVM), ICommand)
                    ' Both CanExecute and Execute receive Nothing rather than the menu entry, so
                    ' the target command runs without a parameter; a command that reports it
                    ' cannot execute is skipped.
                    If cmd IsNot Nothing AndAlso cmd.CanExecute(Nothing) Then
                        cmd.Execute(Nothing)
                    End If
                End If
            End If
        End If
    End Sub

End Class

''' <summary>
''' One menu entry. Every string defaults to empty, so an entry that leaves a field unset still
''' works with the ToLower calls in FilterMenus and the blank-key checks in IsMenuAllowed.
''' </summary>
Public Class MenuItemData
    Public Property Name As String = ""
    Public Property Description As String = ""
    Public Property Category As String = ""
    Public Property CommandName As String = ""
    Public Property PermissionKey As String = ""
    Public Property SecondaryPermissionKey As String = ""
End Class

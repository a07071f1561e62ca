Imports System.Collections.ObjectModel
Imports System.Text.Json

''' <summary>
''' Which sections and views one company may use (common.sp_Ctrl_ManageCompanySections). The twelve
''' section flags gate whole parent sections; MenuPermissionsJson ({"viewKey": true|false, ...})
''' switches single views off inside an allowed section. A new instance allows everything.
''' The same JSON shape holds a user's own menu permissions.
''' </summary>
Public Class CompanySectionPermissions

    Public Property CompanyId As Integer
    ''' <summary>
    ''' Each flag is read only through IsSectionEnabled, under its parent key. CanAccessRetail
    ''' answers for the key "RetailRate", which covers the Rate, RetailSales, Agents and Clients
    ''' entries of the catalog.
    ''' </summary>
    Public Property CanAccessRetail As Boolean = True
    Public Property CanAccessPurchase As Boolean = True
    Public Property CanAccessIssueSales As Boolean = True
    Public Property CanAccessBarcoding As Boolean = True
    Public Property CanAccessCreditDebitNote As Boolean = True
    Public Property CanAccessEInvoiceEWaybill As Boolean = True
    Public Property CanAccessReports As Boolean = True
    Public Property CanAccessAccounts As Boolean = True
    Public Property CanAccessRefining As Boolean = True
    Public Property CanAccessSettings As Boolean = True
    Public Property CanAccessUserManagement As Boolean = True
    Public Property CanAccessGeneralSettings As Boolean = True
    ''' <summary>
    ''' The text is parsed again on every IsViewEnabled call and is rewritten whole by
    ''' SyncFromSectionsList. Empty text parses to an empty dictionary, so every view then follows
    ''' its section flag.
    ''' </summary>
    Public Property MenuPermissionsJson As String = ""

    ''' <summary>
    ''' A view is enabled when its parent section's flag allows it and the company JSON does not
    ''' switch it off. A view missing from the JSON follows its section flag; a parent key with no
    ''' flag of its own (Manufacturing) is allowed.
    ''' </summary>
    Public Function IsViewEnabled(viewKey As String, parentSectionKey As String) As Boolean
        ' The section check runs first, so the JSON cannot switch a view back on inside a blocked
        ' section. For example, with CanAccessReports False and MenuPermissionsJson
        ' {"SalesReport":true}, IsViewEnabled("SalesReport", "Reports") returns False.
        If Not IsSectionEnabled(parentSectionKey) Then Return False
        ' The JSON is parsed on each call, so SummaryText parses it once per catalog entry.
        Dim viewPerms = ParseMenuPermissions(MenuPermissionsJson)
        Dim allowed As Boolean = True
        ' TryGetValue fills allowed only when the key is found. The dictionary ignores case, so
        ' "sales" and "Sales" hit the same entry.
        If viewPerms.TryGetValue(viewKey, allowed) Then Return allowed
        ' The section flag has already passed at this point, so a view the JSON does not name is
        ' allowed.
        Return True
    End Function

    ''' <summary>
    ''' The case labels are the parent keys used in the catalog. Any other value falls through to
    ''' the final Return True, including "Manufacturing", an unknown key or Nothing.
    ''' </summary>
    Private Function IsSectionEnabled(parentSectionKey As String) As Boolean
        Select Case parentSectionKey
            Case "RetailRate" : Return CanAccessRetail
            Case "Purchase" : Return CanAccessPurchase
            Case "IssueSales" : Return CanAccessIssueSales
            Case "Barcoding" : Return CanAccessBarcoding
            Case "CreditDebitNote" : Return CanAccessCreditDebitNote
            Case "EInvoiceEWaybill" : Return CanAccessEInvoiceEWaybill
            Case "Reports" : Return CanAccessReports
            Case "Accounts" : Return CanAccessAccounts
            Case "Refining" : Return CanAccessRefining
            Case "Settings" : Return CanAccessSettings
            Case "UserManagement" : Return CanAccessUserManagement
            Case "GeneralSettings" : Return CanAccessGeneralSettings
        End Select
        ' A parent key with no flag of its own lands here, so only the JSON can switch its views
        ' off.
        Return True
    End Function

    ''' <summary>
    ''' Ticks each catalog item in the list from this company's settings.
    ''' </summary>
    Public Sub SyncToSectionsList(sections As ObservableCollection(Of CompanySectionItem))
        ' Every item's IsEnabled is overwritten from the current flags and JSON; any ticks already
        ' set on the list are lost.
        For Each item In sections
            item.IsEnabled = IsViewEnabled(item.Key, item.ParentSectionKey)
        Next
    End Sub

    ''' <summary>
    ''' Takes the ticks of the list: every view's tick goes into MenuPermissionsJson, and a section
    ''' flag is True when at least one of its views is ticked. A flag whose section has no item in
    ''' the list keeps its value.
    ''' </summary>
    Public Sub SyncFromSectionsList(sections As ObservableCollection(Of CompanySectionItem))
        ' If two items share a key, the later item's tick wins, because the indexer assigns rather
        ' than adds.
        Dim viewPerms As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        For Each item In sections
            viewPerms(item.Key) = item.IsEnabled
        Next
        ' Every listed view is stored, ticked or not, so each one later answers from the JSON
        ' rather than from its flag. The old JSON is replaced, and views absent from the list drop
        ' out of it.
        MenuPermissionsJson = SerializeMenuPermissions(viewPerms)

        ' ParentSectionKey is matched with =. For example, if the Reports items are all unticked,
        ' sectionFlag("Reports", True) gives False; with one ticked it gives True.
        Dim sectionFlag = Function(parentKey As String, current As Boolean) As Boolean
                              Dim children = sections.Where(Function(i) i.ParentSectionKey = parentKey).ToList()
                              If children.Count = 0 Then Return current
                              Return children.Any(Function(i) i.IsEnabled)
                          End Function
        ' Each flag is paired with the same parent key that IsSectionEnabled reads for it. A flag
        ' added there needs a matching line here, or the list cannot change it.
        CanAccessRetail = sectionFlag("RetailRate", CanAccessRetail)
        CanAccessPurchase = sectionFlag("Purchase", CanAccessPurchase)
        CanAccessIssueSales = sectionFlag("IssueSales", CanAccessIssueSales)
        CanAccessBarcoding = sectionFlag("Barcoding", CanAccessBarcoding)
        CanAccessCreditDebitNote = sectionFlag("CreditDebitNote", CanAccessCreditDebitNote)
        CanAccessEInvoiceEWaybill = sectionFlag("EInvoiceEWaybill", CanAccessEInvoiceEWaybill)
        CanAccessReports = sectionFlag("Reports", CanAccessReports)
        CanAccessAccounts = sectionFlag("Accounts", CanAccessAccounts)
        CanAccessRefining = sectionFlag("Refining", CanAccessRefining)
        CanAccessSettings = sectionFlag("Settings", CanAccessSettings)
        CanAccessUserManagement = sectionFlag("UserManagement", CanAccessUserManagement)
        CanAccessGeneralSettings = sectionFlag("GeneralSettings", CanAccessGeneralSettings)
    End Sub

    ''' <summary>
    ''' "12 / 40 Views Active": the catalog views this company has enabled, out of all of them.
    ''' </summary>
    Public ReadOnly Property SummaryText As String
        Get
            ' GetDefaultSectionCatalog builds a fresh list on every read. On a new instance every
            ' one of the 39 entries passes, giving "39 / 39 Views Active".
            Dim catalog = GetDefaultSectionCatalog()
            Dim enabledCount = catalog.Where(Function(i) IsViewEnabled(i.Key, i.ParentSectionKey)).Count()
            Return $"{enabledCount} / {catalog.Count} Views Active"
        End Get
    End Property

    ''' <summary>
    ''' MemberwiseClone copies the Integer, Boolean and String values. Setting a property on the
    ''' copy replaces its own value and leaves the original unchanged.
    ''' </summary>
    Public Function Clone() As CompanySectionPermissions
        Return DirectCast(MemberwiseClone(), CompanySectionPermissions)
    End Function

    ''' <summary>
    ''' Reads a {"viewKey": true|false} JSON object. Keys ignore case. Blank or unreadable text,
    ''' or a value that is not true/false, is left out, so such views follow their section flag.
    ''' </summary>
    Public Shared Function ParseMenuPermissions(json As String) As Dictionary(Of String, Boolean)
        Dim result As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        ' Nothing, empty or whitespace-only text returns an empty dictionary without parsing.
        If String.IsNullOrWhiteSpace(json) Then Return result
        Try
            ' Using disposes the JsonDocument once the values have been copied out as plain
            ' Booleans.
            Using doc = JsonDocument.Parse(json)
                ' A root that is not an object, such as an array or a bare true, yields an empty
                ' result.
                If doc.RootElement.ValueKind = JsonValueKind.Object Then
                    For Each prop In doc.RootElement.EnumerateObject()
                        ' Only JSON true and false are kept. {"Sales":1} or {"Sales":"true"} leave
                        ' Sales out, so it follows its section flag. A repeated name keeps its
                        ' last boolean value.
                        If prop.Value.ValueKind = JsonValueKind.True OrElse prop.Value.ValueKind = JsonValueKind.False Then
                            result(prop.Name) = prop.Value.GetBoolean()
                        End If
                    Next
                End If
            End Using
        Catch ex As JsonException
        End Try
        Return result
    End Function

    Public Shared Function SerializeMenuPermissions(viewPerms As Dictionary(Of String, Boolean)) As String
        ' The dictionary is written as a JSON object of name/boolean pairs, the shape
        ' ParseMenuPermissions reads back. The case-ignoring comparer is not stored; the parser
        ' sets it up again.
        Return JsonSerializer.Serialize(viewPerms)
    End Function

    ''' <summary>
    ''' Every view the menu can gate (the "CanAccessView_&lt;Key&gt;" resources), with the section
    ''' it belongs to. Each call returns new items, so callers may tick them freely.
    ''' </summary>
    Public Shared Function GetDefaultSectionCatalog() As List(Of CompanySectionItem)
        ' The category strings only group entries for display; access is decided by the parentKey
        ' argument.
        Const retail As String = "Retail & Sales"
        Const wholesale As String = "Inward & Wholesale"
        Const mfg As String = "Manufacturing"
        Const accounts As String = "Financial Accounts"
        Const reports As String = "Reports & Audit"
        Const config As String = "Configuration"
        ' The lambda only fills an item's properties. Its argument order is key, display name,
        ' category, parent key, icon, description.
        Dim entry = Function(key As String, displayName As String, category As String, parentKey As String, iconKind As String, description As String) _
                        New CompanySectionItem() With {.Key = key, .DisplayName = displayName, .Category = category,
                                                       .ParentSectionKey = parentKey, .IconKind = iconKind, .Description = description}
        ' View keys and parent keys are checked separately, so "Purchase" can name both a view in
        ' the JSON and a section flag. The Manufacturing entry's parent has no flag, so only the
        ' JSON can switch it off.
        Return New List(Of CompanySectionItem) From {
            entry("Rate", "Daily Rate", retail, "RetailRate", "CurrencyInr", "Today's board rates for gold, silver and platinum"),
            entry("RetailSales", "Point of Sale", retail, "RetailRate", "CashRegister", "Counter sales, estimates, advances and settlements"),
            entry("Agents", "Agents", retail, "RetailRate", "AccountTie", "Sales agents and their branches"),
            entry("Clients", "Clients", retail, "RetailRate", "AccountGroup", "Retail customers"),
            entry("Purchase", "Purchase", wholesale, "Purchase", "CartArrowDown", "Inward jewellery and metal purchase entries"),
            entry("OldPurchase", "Old Purchase", wholesale, "Purchase", "Gold", "Old gold and scrap jewellery purchase entry"),
            entry("RateFixing", "Rate Fixing", wholesale, "Purchase", "ScaleBalance", "Gold rate fixing and unfixing contracts"),
            entry("RegisterTransfer", "Transfer Stock", wholesale, "Purchase", "SwapHorizontal", "Internal register and stock transfer vouchers"),
            entry("PurchaseImport", "Purchase Import", wholesale, "Purchase", "FileImport", "Import supplier purchase invoices"),
            entry("Sales", "Sales", wholesale, "IssueSales", "ReceiptTextOutline", "Wholesale sales invoices and consignment issues"),
            entry("Issue", "Issue", wholesale, "IssueSales", "TruckDeliveryOutline", "Jobwork / artisan issue entries and deliveries"),
            entry("Receipt", "Receipt", wholesale, "IssueSales", "InboxArrowDownOutline", "Receive items back from jobwork or karigar"),
            entry("Barcoding", "Barcoding", wholesale, "Barcoding", "Barcode", "Print, search and manage item tags"),
            entry("NoteEntry", "Credit / Debit Note", wholesale, "CreditDebitNote", "NoteTextOutline", "Credit note and debit note entries"),
            entry("AutoEInvoice", "Auto E-Invoice", wholesale, "EInvoiceEWaybill", "FileSend", "Portal e-invoice and e-way bill generation"),
            entry("ManualEInvoice", "Manual E-Invoice", wholesale, "EInvoiceEWaybill", "FileEdit", "Manual e-invoice and e-way bill entry"),
            entry("Refining", "Refining", wholesale, "Refining", "Fire", "Bullion melting and refining entries"),
            entry("Manufacturing", "Manufacturing", mfg, "Manufacturing", "Factory", "Design creation, job cards, production, loss recovery and QC"),
            entry("AccountGroups", "Account Groups", accounts, "Accounts", "FileTree", "Accounting hierarchy and ledger groups"),
            entry("AccountLedger", "Account Ledger", accounts, "Accounts", "BookAccount", "Supplier, customer and general ledger accounts"),
            entry("OpeningBalance", "Opening Balance", accounts, "Accounts", "ScaleBalance", "Financial and metal opening balances"),
            entry("ClosingBalance", "Closing Balance", accounts, "Accounts", "CalendarCheck", "Financial year closing balances"),
            entry("Daybook", "Daybook", accounts, "Accounts", "BookOpenVariant", "Daily cash and bank transaction journal"),
            entry("JournalBook", "Journal Book", accounts, "Accounts", "Notebook", "Debit and credit journal vouchers"),
            entry("CashBook", "Cash Book", accounts, "Accounts", "Cash", "Cash in hand ledger statement"),
            entry("CustomerReceiptFifo", "Customer Receipt (FIFO)", accounts, "Accounts", "CashCheck", "Customer receipts with bill-wise FIFO allocation"),
            entry("DailyExpense", "Daily Expense", accounts, "Accounts", "CashMinus", "Daily showroom, office and petty cash expenses"),
            entry("PurchaseReport", "Purchase Report", reports, "Reports", "ChartBar", "Summary and tax reports for purchases"),
            entry("BalanceSheet", "Balance Sheet", reports, "Reports", "ScaleBalance", "Supplier and customer balance register"),
            entry("ReceiptReport", "Receipt Report", reports, "Reports", "ChartBar", "Received jobwork vouchers"),
            entry("SalesReport", "Sales Report", reports, "Reports", "ChartLine", "Summary and GST reports for sales invoices"),
            entry("IssueReport", "Issue Report", reports, "Reports", "ChartBar", "Artisan and customer issue vouchers"),
            entry("OldPurchasesReport", "Old Purchase Report", reports, "Reports", "ChartBar", "Register of old gold purchases"),
            entry("BarcodingStatus", "Barcoding Status", reports, "Reports", "BarcodeScan", "Tag generation and tag status"),
            entry("StockReport", "Stock Report", reports, "Reports", "Warehouse", "Category-wise metal, purity and stone stock"),
            entry("StockRegister", "Stock Register", reports, "Reports", "BookOpenPageVariant", "Refined gold and pure metal register"),
            entry("AdvancedSettings", "Advance Settings", config, "Settings", "Cog", "Masters and advanced configuration"),
            entry("GeneralSettings", "General Settings", config, "GeneralSettings", "Tune", "Company, printer and device settings"),
            entry("UserManagement", "User Management", config, "UserManagement", "AccountKey", "Users, roles and permissions")
        }
    End Function
End Class

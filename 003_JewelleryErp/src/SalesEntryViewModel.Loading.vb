' Loads the lookup lists the sales entry screen binds to: suppliers, metals, categories, makes,
' purities, services, issue types and purposes. Each loader reads through DBHelper procedure
' wrappers or DataCache tables. Missing or null columns fall back to defaults, and failures are
' reported in a message box instead of being rethrown. UpdatePuritiesList uses BillCategory and
' the category table to pick a metal, so its result depends on the current category.
' LoadIssueTypesAndPurposes fills the private _allPurposes store, which UpdatePurposesList later
' filters by SelectedIssueType, so the loader must run first. Both make sure a "FOR SALE" purpose
' can be selected.
Imports System.Collections.ObjectModel
Imports System.Linq
Imports MySql.Data.MySqlClient
Imports GarsaVia
Imports System.Globalization
Imports System.Windows.Threading
Imports BizObjs

Partial Public Class SalesEntryViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Builds the suppliers in a local list and assigns SuppliersList only at the end, so an
    ''' exception leaves the previously loaded list untouched. The sales query is tried first, and
    ''' the purchase query replaces it when the result is null, has no AcName column or has no rows.
    ''' </summary>
    Private Sub LoadSuppliers()
        Dim list As New List(Of SupplierItem)()
        Try
            Dim dt As DataTable = DBHelper.ExecuteSalesGeneral("GET_SUPPLIERS", Nothing)
            ' Fallback to purchase SP if sales list is not available
            If dt Is Nothing OrElse Not dt.Columns.Contains("AcName") OrElse dt.Rows.Count = 0 Then
                dt = DBHelper.ExecutePurchaseGen("GET_SUPPLIERS", Nothing)
            End If
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    Dim name As String = If(dt.Columns.Contains("AcName") AndAlso Not IsDBNull(row("AcName")), Convert.ToString(row("AcName")), "")
                    ' A row is kept when its name is not blank and does not contain CASH in any
                    ' letter case, and LedgerType is absent, null or equal to SUPPLIER after
                    ' trimming and upper-casing. For example, "Cash Account" is dropped,
                    ' LedgerType " supplier " is kept and "CUSTOMER" is dropped.
                    If Not String.IsNullOrWhiteSpace(name) AndAlso Not name.ToUpper().Contains("CASH") AndAlso (Not dt.Columns.Contains("LedgerType") OrElse IsDBNull(row("LedgerType")) OrElse row("LedgerType").ToString().Trim().ToUpper() = "SUPPLIER") Then
                        Dim code As String = If(dt.Columns.Contains("AcCode") AndAlso Not IsDBNull(row("AcCode")), Convert.ToString(row("AcCode")), "")
                        ' The CType(Nothing, Integer?) on the true branch makes If return
                        ' Integer?, so a missing BranchId stays Nothing instead of becoming 0.
                        Dim branchId As Integer? = If(Not dt.Columns.Contains("BranchId") OrElse IsDBNull(row("BranchId")), CType(Nothing, Integer?), CType(Convert.ToInt32(row("BranchId")), Integer?))
                        Dim cEmail As String = If(dt.Columns.Contains("Email") AndAlso Not IsDBNull(row("Email")), Convert.ToString(row("Email")), "")
                        Dim cMobile As String = If(dt.Columns.Contains("Mobile") AndAlso Not IsDBNull(row("Mobile")), Convert.ToString(row("Mobile")), "")
                        Dim cGSTIN As String = If(dt.Columns.Contains("GSTIN") AndAlso Not IsDBNull(row("GSTIN")), Convert.ToString(row("GSTIN")), "")
                        Dim cAdd1 As String = If(dt.Columns.Contains("Address1") AndAlso Not IsDBNull(row("Address1")), Convert.ToString(row("Address1")), "")
                        Dim cAdd2 As String = If(dt.Columns.Contains("Address2") AndAlso Not IsDBNull(row("Address2")), Convert.ToString(row("Address2")), "")
                        Dim cAdd3 As String = If(dt.Columns.Contains("Address3") AndAlso Not IsDBNull(row("Address3")), Convert.ToString(row("Address3")), "")
                        Dim cPost As String = If(dt.Columns.Contains("Post") AndAlso Not IsDBNull(row("Post")), Convert.ToString(row("Post")), "")
                        Dim cPin As String = If(dt.Columns.Contains("Pin") AndAlso Not IsDBNull(row("Pin")), Convert.ToString(row("Pin")), "")
                        Dim cDist As String = If(dt.Columns.Contains("District") AndAlso Not IsDBNull(row("District")), Convert.ToString(row("District")), "")
                        Dim cState As String = If(dt.Columns.Contains("State") AndAlso Not IsDBNull(row("State")), Convert.ToString(row("State")), "")
                        Dim cStateCode As String = If(dt.Columns.Contains("StateCode") AndAlso Not IsDBNull(row("StateCode")), Convert.ToString(row("StateCode")), "")
                        ' When the TDS columns are absent or null, these fixed values are used;
                        ' rows that carry their own values keep them.
                        Dim cTdsThreshold As Decimal = If(dt.Columns.Contains("TdsThreshold") AndAlso Not IsDBNull(row("TdsThreshold")), Convert.ToDecimal(row("TdsThreshold")), 5000000D)
                        Dim cTdsPercent As Decimal = If(dt.Columns.Contains("TdsPercent") AndAlso Not IsDBNull(row("TdsPercent")), Convert.ToDecimal(row("TdsPercent")), 0.1D)
                        list.Add(New SupplierItem(code, branchId, name, cEmail, cMobile, cGSTIN, cAdd1, cAdd2, cAdd3, cPost, cPin, cDist, cState, cStateCode, cTdsThreshold, cTdsPercent, ""))
                    End If
                Next
            End If
        Catch ex As Exception
            ' Returning here skips the assignment below, so a partly built list is never
            ' published.
            MsgBox("Unable to load suppliers: " & ex.Message, MsgBoxStyle.Exclamation, "Sales Entry")
            Return
        End Try
        ' This is assigned only when loading completes without an exception.
        SuppliersList = list
    End Sub

    ''' <summary>
    ''' Loads metals, categories and makes, then refreshes purities and services. Any exception in
    ''' the first three steps jumps to the outer catch and skips every later step, including
    ''' UpdatePuritiesList. Services have their own try, so a services failure shows only its own
    ''' message. Each collection is cleared just before its loop, so a failure inside a loop leaves
    ''' that list partly filled.
    ''' </summary>
    Private Sub LoadListsFromDatabase()
        Try
            Dim metalTable As DataTable = DBHelper.ExecuteSettingsAdvanced("METAL", "SELECT", Nothing)
            MetalsList.Clear()
            For Each row As DataRow In metalTable.Rows
                ' Names are upper-cased but not de-duplicated, unlike services below.
                MetalsList.Add(row("MetalName").ToString().ToUpper())
            Next
            ' Item (Category) - only show categories that can be sold or issued (Bill Prefix and/or Voucher Prefix set)
            Dim categoryTable As DataTable = DBHelper.ExecuteSettingsAdvanced("CATEGORY", "SELECT", Nothing)

            ItemsList.Clear()
            For Each row As DataRow In categoryTable.Rows
                ' Check if category is active (only show active categories)
                Dim isActive As Boolean = If(categoryTable.Columns.Contains("IsActive") AndAlso Not IsDBNull(row("IsActive")), Convert.ToBoolean(row("IsActive")), True)
                Dim salesAllowed As Boolean = If(categoryTable.Columns.Contains("AllowSales") AndAlso Not IsDBNull(row("AllowSales")), Convert.ToBoolean(row("AllowSales")), False)
                Dim issueAllowed As Boolean = If(categoryTable.Columns.Contains("AllowIssue") AndAlso Not IsDBNull(row("AllowIssue")), Convert.ToBoolean(row("AllowIssue")), True)
                Dim retailAllowed As Boolean = If(categoryTable.Columns.Contains("AllowRetailSales") AndAlso Not IsDBNull(row("AllowRetailSales")), Convert.ToBoolean(row("AllowRetailSales")), True)

                Dim billPrefix As String = If(categoryTable.Columns.Contains("BillPrefix") AndAlso Not IsDBNull(row("BillPrefix")), row("BillPrefix").ToString().Trim(), "")
                Dim retailBillPrefix As String = If(categoryTable.Columns.Contains("RetailBillPrefix") AndAlso Not IsDBNull(row("RetailBillPrefix")), row("RetailBillPrefix").ToString().Trim(), "")
                Dim issuePrefix As String = If(categoryTable.Columns.Contains("IssueVoucherPrefix") AndAlso Not IsDBNull(row("IssueVoucherPrefix")), row("IssueVoucherPrefix").ToString().Trim(), "")

                Dim hasBillPrefix As Boolean = Not String.IsNullOrWhiteSpace(billPrefix) OrElse Not String.IsNullOrWhiteSpace(retailBillPrefix)
                Dim hasIssuePrefix As Boolean = Not String.IsNullOrWhiteSpace(issuePrefix)

                ' If a weighted/retail channel is disabled for the category, hide prefixes that would enable that channel.
                Dim salesEnabled As Boolean = If(Not salesAllowed AndAlso Not retailAllowed, False, hasBillPrefix)
                Dim issueEnabled As Boolean = If(Not issueAllowed, False, hasIssuePrefix)

                ' A category is listed when it is active and at least one channel, sales or issue,
                ' is enabled. Otherwise it is skipped without a message.
                If isActive AndAlso (salesEnabled OrElse issueEnabled) Then
                    ItemsList.Add(row("CategoryName").ToString().ToUpper())
                End If
            Next

            ' Make (from settings)
            Dim makeTable As DataTable = DBHelper.ExecuteSettingsAdvanced("MAKE", "SELECT", Nothing)
            MakesList.Clear()
            For Each row As DataRow In makeTable.Rows
                MakesList.Add(row("MakeName").ToString().ToUpper())
            Next

            ' Purity (Initialize based on metal logic)
            UpdatePuritiesList()

            ' Services (from Settings table)
                Try
                    ' PERFORMANCE: Use cached Services if available.
                    ServicesTable = DataCache.ServicesTable
                    ' Services come from the first usable source: the cache, then the sales
                    ' GET_SERVICES call, then the settings SERVICE call. A table is usable only if
                    ' it is non-null, has rows and has a ServiceName column. ServicesTable keeps
                    ' whichever table won, so other code reading that property sees the same
                    ' source.
                    If ServicesTable Is Nothing OrElse ServicesTable.Rows.Count = 0 OrElse Not ServicesTable.Columns.Contains("ServiceName") Then
                        ServicesTable = DBHelper.ExecuteSalesGeneral("GET_SERVICES", Nothing)
                    End If
                    If ServicesTable Is Nothing OrElse ServicesTable.Rows.Count = 0 OrElse Not ServicesTable.Columns.Contains("ServiceName") Then
                        ServicesTable = DBHelper.ExecuteSettingsAdvanced("SERVICE", "SELECT", Nothing)
                    End If
                    ServicesList.Clear()
                    If ServicesTable IsNot Nothing AndAlso ServicesTable.Columns.Contains("ServiceName") Then
                    For Each serviceRow As DataRow In ServicesTable.Rows
                        ' Filter by ServiceType (SALE, SALES or BOTH)
                        Dim serviceType As String = If(ServicesTable.Columns.Contains("ServiceType") AndAlso Not IsDBNull(serviceRow("ServiceType")), serviceRow("ServiceType").ToString().ToUpper(), "BOTH")
                        ' The type is compared after upper-casing only, without trimming. SALE,
                        ' SALES, BOTH or blank pass, and a missing or null ServiceType is treated
                        ' as BOTH, so a type such as PURCHASE is excluded.
                        If serviceType = "SALE" OrElse serviceType = "SALES" OrElse serviceType = "BOTH" OrElse String.IsNullOrWhiteSpace(serviceType) Then
                            ' Add service name only once
                            Dim serviceName As String = If(ServicesTable.Columns.Contains("ServiceName") AndAlso Not IsDBNull(serviceRow("ServiceName")), serviceRow("ServiceName").ToString().Trim(), "")
                            ' Duplicate detection compares the trimmed name exactly, so names
                            ' differing only in letter case are both kept.
                            If Not String.IsNullOrEmpty(serviceName) AndAlso Not ServicesList.Contains(serviceName) Then
                                ServicesList.Add(serviceName)
                            End If
                        End If
                    Next
                    End If
                Catch ex As Exception
                    ' Report the services load error
                    MsgBox("Unable to load services: " & ex.Message, MsgBoxStyle.Exclamation, "Sales Entry")
                End Try
        Catch ex As Exception
            ' Reached for metal, category or make failures. Purities and services are then not
            ' refreshed in this call.
            MsgBox("Unable to load metals, categories and makes: " & ex.Message, MsgBoxStyle.Exclamation, "Sales Entry")
        End Try
    End Sub

    ''' <summary>
    ''' The purity source is PuritiesTable, then DataCache.PuritiesTable, then the database, and a
    ''' database error is swallowed, leaving Nothing. Only Nothing moves the chain on, so an empty
    ''' non-null table is used as is. The chosen table is written back to PuritiesTable, so later
    ''' calls reuse it without querying.
    ''' </summary>
    Public Sub UpdatePuritiesList()
        If PuritiesList Is Nothing Then PuritiesList = New ObservableCollection(Of String)()
        PuritiesList.Clear()

        ' Use PuritiesTable if bound to DataGrid (which would have the data). 
        ' Fallback to cache or DB if PuritiesTable is empty/not used for this purpose.
        Dim summaryTable As DataTable = PuritiesTable
        If summaryTable Is Nothing Then summaryTable = DataCache.PuritiesTable
        
        If summaryTable Is Nothing Then
            Try
                summaryTable = DBHelper.ExecuteSettingsAdvanced("PURITY", "SELECT", Nothing)
            Catch
            End Try
        End If
        
        PuritiesTable = summaryTable

        ' Determine target metal
        Dim metalId As Integer = 0
        Dim metalName As String = ""
        
        ' 1. Try to find metal from Category
        If Not String.IsNullOrWhiteSpace(BillCategory) Then
            Dim catTable As DataTable = DataCache.CategoriesTable
            If catTable Is Nothing Then
                Try
                    catTable = DBHelper.ExecuteSettingsAdvanced("CATEGORY", "SELECT", Nothing)
                Catch
                End Try
            End If
            
            If catTable IsNot Nothing Then
                ' Apostrophes are doubled for the DataTable.Select filter syntax; for example,
                ' KID'S becomes 'KID''S'.
                Dim rows() As DataRow = catTable.Select($"CategoryName = '{BillCategory.Replace("'", "''")}'")
                If rows.Length > 0 Then
                    Dim r = rows(0)
                    If r.Table.Columns.Contains("MetalId") AndAlso Not IsDBNull(r("MetalId")) Then metalId = Convert.ToInt32(r("MetalId"))
                    If r.Table.Columns.Contains("MetalName") AndAlso Not IsDBNull(r("MetalName")) Then metalName = Convert.ToString(r("MetalName"))
                End If
            End If
            
            ' If the category row was not found or had no MetalName, the name comes from
            ' ResolveMetalNameForCategory. A MetalId already read from the row is kept either way.
            If String.IsNullOrWhiteSpace(metalName) Then
                metalName = ResolveMetalNameForCategory(BillCategory)
            End If
        End If

        ' 2. Fallback: If no Category Metal found, check manual keywords but don't force default 1
        If metalId = 0 AndAlso Not String.IsNullOrWhiteSpace(metalName) Then
            If metalName.ToUpper().Contains("GOLD") Then
                metalId = 1
            ElseIf metalName.ToUpper().Contains("SILVER") Then
                metalId = 2
            ElseIf metalName.ToUpper().Contains("PLATINUM") Then
                metalId = 3
            End If
        End If

        ' 3. Filter Purities based on Metal
        If summaryTable IsNot Nothing Then
            Dim condition As String
            ' When no metal id was resolved, the filter still uses MetalId = 1, the same id the
            ' GOLD keyword maps to.
            If metalId > 0 Then
                condition = $"MetalId = {metalId}"
            Else
                condition = "MetalId = 1"
            End If
            
            ' Rows are ordered by highest Fineness first, and Karat is formatted with "0.##" in
            ' invariant culture. For example, 22.00 becomes "22", 18.5 becomes "18.5", and 0
            ' becomes "0", which is skipped.
            Dim rows As DataRow() = summaryTable.Select(condition, "Fineness DESC")
            For Each row As DataRow In rows
                Dim karat As String = Convert.ToDecimal(row("Karat")).ToString("0.##", CultureInfo.InvariantCulture)
                If karat <> "0" AndAlso Not PuritiesList.Contains(karat) Then PuritiesList.Add(karat)
            Next
        End If

        ' If no purities found, derive from DataCache
        If PuritiesList.Count = 0 Then
            ' Used only when the table gave nothing. The cache is asked by metal name, or by
            ' "GOLD" when no name was found.
            Dim karats = DataCache.GetPuritiesByMetal(If(String.IsNullOrWhiteSpace(metalName), "GOLD", metalName))
            If karats IsNot Nothing Then
                For Each k In karats
                    If Not PuritiesList.Contains(k) Then PuritiesList.Add(k)
                Next
            End If
        End If

        ' If still no purities, try to populate with standard purities as fallback
        If PuritiesList.Count = 0 Then
            ' Last fallback: a fixed list, already in descending order like the table-driven list.
            Dim defaultPurities = New String() {"22", "21", "20", "18", "14", "9"}
            For Each purity In defaultPurities
                PuritiesList.Add(purity)
            Next
        End If
        ' Raised explicitly because the collection may have been replaced above. Adds and clears
        ' on an existing collection notify by themselves.
        OnPropertyChanged("PuritiesList")
    End Sub

    ''' <summary>
    ''' Clears both collections first, then fills them from two ISSUE_TYPE queries. The conversions
    ''' below throw on null ids, and the catch then leaves the lists partly filled.
    ''' </summary>
    Private Sub LoadIssueTypesAndPurposes()
        Try
            IssueTypesList.Clear()
            _allPurposes.Clear()
            ' Issue Types
            Dim issueTypeTable As DataTable = DBHelper.ExecuteSettingsAdvanced("ISSUE_TYPE", "GET_ISSUE_TYPES", Nothing)
            If issueTypeTable IsNot Nothing Then
                For Each row As DataRow In issueTypeTable.Rows
                    Dim issueTypeId As Integer = Convert.ToInt32(row("IssueTypeId"))
                    Dim issueTypeName As String = Convert.ToString(row("IssueTypeName"))
                    IssueTypesList.Add(New SalesTypeItem(issueTypeId, issueTypeName))
                Next
            End If

            ' Ensure OUTWARD exists in Issue Types list
            If Not IssueTypesList.Any(Function(t) t.IssueTypeName IsNot Nothing AndAlso t.IssueTypeName.Trim().ToUpper() = "OUTWARD") Then
                ' An OUTWARD type is matched ignoring case and surrounding spaces. If none exists,
                ' a synthetic entry with id 1 is put at the top.
                IssueTypesList.Insert(0, New SalesTypeItem(1, "OUTWARD"))
            End If
            ' Purposes
            Dim purposeTable As DataTable = DBHelper.ExecuteSettingsAdvanced("ISSUE_TYPE", "GET_PURPOSES", Nothing)
            If purposeTable IsNot Nothing Then
                For Each row As DataRow In purposeTable.Rows
                    Dim purposeId As Integer = Convert.ToInt32(row("PurposeId"))
                    Dim issueTypeId As Integer = Convert.ToInt32(row("IssueTypeId"))
                    Dim purposeName As String = Convert.ToString(row("PurposeName"))
                    Dim transactionNature As String = Convert.ToString(row("TransactionNature"))
                    _allPurposes.Add(New SalesPurposeItem(purposeId, purposeName, transactionNature, issueTypeId))
                Next
            End If

            ' Set default Issue Type to OUTWARD
            Dim outwardType = IssueTypesList.FirstOrDefault(Function(t) t.IssueTypeName IsNot Nothing AndAlso t.IssueTypeName.Trim().ToUpper() = "OUTWARD")
            ' The OUTWARD entry always exists by this point, so its id, which may come from the
            ' database rather than 1, becomes the default.
            Dim defaultIssueTypeId As Integer = If(outwardType IsNot Nothing, outwardType.IssueTypeId, 1)

            ' Ensure 'For Sale' Purpose exists for the OUTWARD/Sale transaction context
            ' This is critical for Sales Entry
            Dim forSalePurpose = _allPurposes.FirstOrDefault(Function(p) p.PurposeName IsNot Nothing AndAlso 
                                                                         (p.PurposeName.Trim().ToUpper() = "FOR SALE" OrElse p.PurposeName.Trim().ToUpper() = "SALE"))
            ' The match accepts "FOR SALE" or "SALE", trimmed and ignoring case. A missing purpose
            ' is added with PurposeId 1 under the OUTWARD type. An existing one has its
            ' TransactionNature set to SALE in place, so UpdatePurposesList later sees the same
            ' changed item.
            If forSalePurpose Is Nothing Then
                 ' We attach it to the default (OUTWARD) Issue Type
                _allPurposes.Add(New SalesPurposeItem(1, "FOR SALE", "SALE", defaultIssueTypeId))
            Else
                 ' Ensure it is properly identified or flagged as SALE
                forSalePurpose.TransactionNature = "SALE"
            End If

        Catch ex As Exception
            MsgBox("Unable to load issue types and purposes: " & ex.Message, MsgBoxStyle.Exclamation, "Sales Entry")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the purposes of SelectedIssueType and then always selects a sale purpose. It first
    ''' looks for an exact "FOR SALE"/"SALE" in the filtered list, then in _allPurposes, inserting
    ''' it at the top even if it belongs to another issue type. Next it tries any name containing
    ''' SALE, then TransactionNature SALE, and last a new synthetic item. Example: with the RETURN
    ''' type showing "Resale" and "Repair", and _allPurposes holding "FOR SALE" under OUTWARD, that
    ''' item is inserted first and selected.
    ''' </summary>
    Private Sub UpdatePurposesList()
        PurposesList.Clear()
        If SelectedIssueType IsNot Nothing Then
            Dim filtered = _allPurposes.Where(Function(p) p.IssueTypeId = SelectedIssueType.IssueTypeId)
            
            ' Add filtered purposes to the list
            For Each purposeItem In filtered
                PurposesList.Add(purposeItem)
            Next
        End If
        
        ' One final check to ensure 'For Sale' is always available if it's meant to be
        Dim forSale = PurposesList.FirstOrDefault(Function(p) p.PurposeName IsNot Nothing AndAlso 
                                                              (p.PurposeName.Trim().ToUpper() = "FOR SALE" OrElse p.PurposeName.Trim().ToUpper() = "SALE"))
        If forSale Is Nothing Then
            ' Try one more time from the global list if it was missing
            forSale = _allPurposes.FirstOrDefault(Function(p) p.PurposeName IsNot Nothing AndAlso 
                                                              (p.PurposeName.Trim().ToUpper() = "FOR SALE" OrElse p.PurposeName.Trim().ToUpper() = "SALE"))
            If forSale IsNot Nothing Then
                PurposesList.Insert(0, forSale)
            End If
        End If

        ' Fallback: If still not found, search for any purpose containing 'sale' to avoid defaulting
        If forSale Is Nothing Then
            ' This and the next step run only when neither list had an exact match. Names such as
            ' "RESALE" or "SALE RETURN" match here.
            forSale = PurposesList.FirstOrDefault(Function(p) p.PurposeName IsNot Nothing AndAlso p.PurposeName.Trim().ToUpper().Contains("SALE"))
        End If

        ' Final fallback: if still missing, try transaction nature based detection
        If forSale Is Nothing Then
            forSale = PurposesList.FirstOrDefault(Function(p) p.TransactionNature IsNot Nothing AndAlso p.TransactionNature.Trim().ToUpper() = "SALE")
        End If

        ' If we still don't have a purpose, create a default SalesPurposeItem so UI can default appropriately
        If forSale Is Nothing Then
            Dim dTypeId = If(SelectedIssueType IsNot Nothing, SelectedIssueType.IssueTypeId, 1)
            ' The synthetic item is not added to _allPurposes, so each call that reaches this
            ' point creates a new instance.
            forSale = New SalesPurposeItem(1, "FOR SALE", "SALE", dTypeId)
            ' Ensure it is present in the visible list
            PurposesList.Insert(0, forSale)
        End If

        ' Every branch above leaves the selected item inside PurposesList, so the selection is
        ' always one of the visible entries.
        Me.SelectedPurpose = forSale
    End Sub

End Class

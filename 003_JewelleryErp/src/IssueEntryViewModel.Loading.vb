Imports GarsaVia
Imports System.Collections.ObjectModel

Partial Public Class IssueEntryViewModel
    Inherits ViewModelBase

    ' Store all purposes for filtering

    ''' <summary>
    ''' The outer catch swallows everything, so an exception at any step skips all later steps.
    ''' _allCategoriesList must already exist, or Clear throws and categories, makes, purities and
    ''' services are all skipped.
    ''' </summary>
    Private Sub LoadListsFromDatabase()
        Try
            ' 1. Metals
            Dim dtMetals As DataTable = DBHelper.ExecuteSettingsAdvanced("METAL", "SELECT", Nothing)
            MetalsList.Clear()
            For Each r As DataRow In dtMetals.Rows
                MetalsList.Add(r("MetalName").ToString.ToUpper)
            Next

            ' 2. Categories - Try ExecuteIssueGeneral first (includes IsActive filter), fallback to ExecuteSettingsAdvanced (no filter)
            Dim dtCats As DataTable = DBHelper.ExecuteIssueGeneral("GET_CATEGORIES", Nothing)
            ' Falls back when the first call returns nothing or no rows.
            If dtCats Is Nothing OrElse dtCats.Rows.Count = 0 Then
                ' Fallback: Load from settings table (no IsActive filter)
                dtCats = DBHelper.ExecuteSettingsAdvanced("CATEGORY", "SELECT", Nothing)
            End If
            _allCategoriesList.Clear()
            ItemsList.Clear()

            ' Filter out inactive categories (only if column exists)
            If dtCats IsNot Nothing Then
                For Each r As DataRow In dtCats.Rows
                    ' Check if IsActive column exists, if not assume active
                    Dim isActive As Boolean = If(dtCats.Columns.Contains("IsActive") AndAlso Not IsDBNull(r("IsActive")), Convert.ToBoolean(r("IsActive")), True)
                    Dim cat As String = If(dtCats.Columns.Contains("CategoryName") AndAlso Not IsDBNull(r("CategoryName")),
                                r("CategoryName").ToString.Trim.ToUpper, "")

                    If isActive AndAlso Not String.IsNullOrEmpty(cat) Then
                        If Not _allCategoriesList.Contains(cat) Then
                            _allCategoriesList.Add(cat)
                        End If
                        If Not ItemsList.Contains(cat) Then
                            ItemsList.Add(cat)
                        End If
                    End If
                Next
            End If

            ' 3. Makes
            Dim dtMakes As DataTable = DBHelper.ExecuteSettingsAdvanced("MAKE", "SELECT", Nothing)
            MakesList.Clear()
            For Each r As DataRow In dtMakes.Rows
                MakesList.Add(r("MakeName").ToString.ToUpper)
            Next

            ' Purities are loaded for the selected category's metal
            UpdatePuritiesList()


            ' 4. Extra Services.
            ' Prefer DataCache services (single cached source used across billing).
            ' If cache is empty, fallback to issue-specific service fetch.
            Try
                ServicesTable = DataCache.ServicesTable

                ' A cached table without a ServiceName column is treated as empty.
                If ServicesTable Is Nothing OrElse ServicesTable.Rows.Count = 0 OrElse
                   Not ServicesTable.Columns.Contains("ServiceName") Then
                    ServicesTable = DBHelper.ExecuteIssueGeneral("GET_SERVICES", Nothing)
                End If

                If ServicesTable Is Nothing OrElse ServicesTable.Rows.Count = 0 OrElse
                   Not ServicesTable.Columns.Contains("ServiceName") Then
                    ' Last fallback to settings fetch.
                    ServicesTable = DBHelper.ExecuteSettingsAdvanced("SERVICE", "SELECT", Nothing)
                End If

                ServicesList.Clear()

                If ServicesTable IsNot Nothing AndAlso ServicesTable.Columns.Contains("ServiceName") Then
                    For Each r As DataRow In ServicesTable.Rows
                        ' A missing ServiceType column or null value counts as BOTH, so such
                        ' services are always listed.
                        Dim svcType As String = If(ServicesTable.Columns.Contains("ServiceType") AndAlso Not IsDBNull(r("ServiceType")), r("ServiceType").ToString().ToUpper(), "BOTH")
                        If svcType = "SALE" OrElse svcType = "SALES" OrElse svcType = "BOTH" OrElse String.IsNullOrWhiteSpace(svcType) Then
                            Dim svcName As String = If(ServicesTable.Columns.Contains("ServiceName") AndAlso Not IsDBNull(r("ServiceName")),
                                                       r("ServiceName").ToString.Trim, "")
                            If Not String.IsNullOrEmpty(svcName) AndAlso Not ServicesList.Contains(svcName) Then
                                ServicesList.Add(svcName)
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                ' Fail safely; issue entry can continue even if Services settings could not be loaded.
                MsgBox("Unable to load services: " & ex.Message, MsgBoxStyle.Exclamation, "Issue Entry")
            End Try

        Catch ex As Exception
            MsgBox("Unable to load metals, categories and makes: " & ex.Message, MsgBoxStyle.Exclamation, "Issue Entry")
        End Try
    End Sub

    ''' <summary>
    ''' Reads BillCategory at call time; when called from LoadListsFromDatabase it uses whatever
    ''' category is set then.
    ''' </summary>
    Public Sub UpdatePuritiesList()
        ' Load purities filtered by the selected category's metal (with Fineness for sorting).
        ' Call this when BillCategory changes so PuritiesList only shows that metal's values.
        If PuritiesList Is Nothing Then
            PuritiesList = New ObservableCollection(Of String)()
        End If
        PuritiesList.Clear()

        ' 1. Get Cached Table if available, or load into this object
        Dim dt As DataTable = Me.PuritiesTable

        ' Use global cache directly (already has Fineness column from cache prewarm)
        If dt Is Nothing Then
            dt = DataCache.PuritiesTable ' Use global cache which has Fineness
        End If

        ' Local Fallback: Only if Global Cache is also empty
        If dt Is Nothing Then
            Try
                dt = DBHelper.ExecuteSettingsAdvanced("PURITY", "SELECT", Nothing)
            Catch
                ' Ignore DB error, no purities available
            End Try
        End If

        ' Store in local instance for consistency
        Me.PuritiesTable = dt

        ' 2. Resolve Metal ID - Try to get from SELECTED CATEGORY first
        Dim currentMetalId As Integer = 0
        Dim currentMetalName As String = ""

        ' Try to get metal from selected category's product group
        If Not String.IsNullOrWhiteSpace(Me.BillCategory) Then
            Dim dtCats As DataTable = DataCache.CategoriesTable
            If dtCats Is Nothing Then
                Try
                    dtCats = DBHelper.ExecuteSettingsAdvanced("CATEGORY", "SELECT", Nothing)
                Catch
                End Try
            End If

            If dtCats IsNot Nothing Then
                ' Single quotes are doubled for DataTable filter syntax, so names containing an
                ' apostrophe still match.
                Dim foundRows() As DataRow = dtCats.Select($"CategoryName = '{Me.BillCategory.Replace("'", "''")}'")
                If foundRows.Length > 0 Then
                    Dim r As DataRow = foundRows(0)
                    ' Try to get MetalId from categories table
                    If r.Table.Columns.Contains("MetalId") AndAlso Not IsDBNull(r("MetalId")) Then
                        currentMetalId = Convert.ToInt32(r("MetalId"))
                    End If
                    ' Try to get MetalName
                    If r.Table.Columns.Contains("MetalName") AndAlso Not IsDBNull(r("MetalName")) Then
                        currentMetalName = Convert.ToString(r("MetalName"))
                    End If
                End If
            End If

            ' Fallback: use ResolveMetalNameForCategory helper
            If String.IsNullOrWhiteSpace(currentMetalName) Then
                ' Only runs when the category row gave no metal name; a MetalId found above is
                ' still kept.
                currentMetalName = Me.ResolveMetalNameForCategory(Me.BillCategory)
            End If
        End If

        ' If still no metal ID, derive from metal name
        If currentMetalId = 0 AndAlso Not String.IsNullOrWhiteSpace(currentMetalName) Then
            ' Checks run in this order, so a name containing both GOLD and SILVER resolves to 1.
            If currentMetalName.ToUpper().Contains("GOLD") Then
                currentMetalId = 1
            ElseIf currentMetalName.ToUpper().Contains("SILVER") Then
                currentMetalId = 2
            ElseIf currentMetalName.ToUpper().Contains("PLATINUM") Then
                currentMetalId = 3
            End If
        End If

        ' 3. Filter and Add Karats to List (sorted by Fineness DESC - highest first)
        If dt IsNot Nothing Then
            ' With no metal resolved, the filter falls back to MetalId 1, the same id a metal name
            ' containing GOLD maps to.
            Dim filter As String = If(currentMetalId > 0, $"MetalId = {currentMetalId}", "MetalId = 1")
            ' Sort by Fineness DESC
            Dim sortOrder As String = "Fineness DESC"

            ' Get filtered rows
            Dim rows() As DataRow = dt.Select(filter, sortOrder)
            For i As Integer = 0 To rows.Length - 1
                ' Karat is normalised through decimal with the invariant culture, so 22.00 becomes
                ' "22" and 18.50 becomes "18.5"; a zero karat gives "0" and is skipped.
                Dim karatVal As String = Convert.ToDecimal(rows(i).Item("Karat")).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
                If karatVal <> "0" AndAlso Not PuritiesList.Contains(karatVal) Then PuritiesList.Add(karatVal)
            Next
        End If

        ' 4. Fallback if no purities found for this metal
        If PuritiesList.Count = 0 Then
            ' Try to get purities directly from cache by metal name
            Dim cachedPurities = DataCache.GetPuritiesByMetal(If(String.IsNullOrWhiteSpace(currentMetalName), "GOLD", currentMetalName))
            If cachedPurities IsNot Nothing Then
                For Each p In cachedPurities
                    If Not PuritiesList.Contains(p) Then PuritiesList.Add(p)
                Next
            End If
        End If

        ' Final Backup Fallback only if still empty (no data available)
        If PuritiesList.Count = 0 Then
            ' Used only when neither the table nor the cache yields any purity.
            Dim fallbackPurities() As String = {"22", "21", "20", "18", "14", "9"}
            For Each p In fallbackPurities
                PuritiesList.Add(p)
            Next
        End If

        ' Notify UI that the purities list has been updated
        Me.OnPropertyChanged("PuritiesList")
    End Sub


    Private Sub LoadIssueTypesAndPurposes()
        Try
            ' Load issue types and purposes from the RULE table

            ' Clear existing data
            IssueTypesList.Clear()
            _allPurposes.Clear()

            ' Try to get data from RULE table via GET_ISSREC_RULES action
            Dim dtRec As DataTable = DBHelper.ExecuteIssueGeneral("GET_ISSREC_RULES", Nothing)

            If dtRec IsNot Nothing AndAlso dtRec.Rows.Count > 0 Then
                ' Build unique business types (RuleType column)
                Dim bizTypes = dtRec.AsEnumerable().
                    Select(Function(r) If(dtRec.Columns.Contains("RuleType") AndAlso Not IsDBNull(r("RuleType")), r("RuleType").ToString().Trim().ToUpper(), "")).
                    Where(Function(s) Not String.IsNullOrEmpty(s)).
                    Distinct().
                    ToList()

                ' Issue type ids are positions, 1, 2, 3… in order of first appearance of each
                ' RuleType, not database ids, so reordering the rule rows changes them.
                Dim bizIdx As Integer = 1
                For Each bt In bizTypes
                    IssueTypesList.Add(New IssueTypeItem(bizIdx, bt))
                    bizIdx += 1
                Next

                ' Build Issue Purposes from RULE mapping (includes source and target categories)
                For Each row As DataRow In dtRec.Rows
                    Dim purposeId As Integer = If(dtRec.Columns.Contains("PurposeId") AndAlso Not IsDBNull(row("PurposeId")), Convert.ToInt32(row("PurposeId")), 0)
                    Dim bizTypeName As String = If(dtRec.Columns.Contains("IssueTypeName") AndAlso Not IsDBNull(row("IssueTypeName")), row("IssueTypeName").ToString().Trim().ToUpper(), "")
                    Dim matchedBizType = IssueTypesList.FirstOrDefault(Function(t) t.IssueTypeName = bizTypeName)
                    ' A row whose IssueTypeName matches a RuleType built above takes that
                    ' positional id; otherwise its own IssueTypeId is used, or 1 if that is
                    ' missing too.
                    Dim bizTypeId As Integer = If(matchedBizType IsNot Nothing, matchedBizType.IssueTypeId, If(dtRec.Columns.Contains("IssueTypeId") AndAlso Not IsDBNull(row("IssueTypeId")), Convert.ToInt32(row("IssueTypeId")), 1))
                    Dim purposeName As String = If(dtRec.Columns.Contains("IssueLabel") AndAlso Not IsDBNull(row("IssueLabel")), row("IssueLabel").ToString().Trim(), "")
                    If String.IsNullOrEmpty(purposeName) AndAlso dtRec.Columns.Contains("PurposeName") AndAlso Not IsDBNull(row("PurposeName")) Then
                        purposeName = row("PurposeName").ToString().Trim()
                    End If
                    Dim transNature As String = If(dtRec.Columns.Contains("TransactionNature") AndAlso Not IsDBNull(row("TransactionNature")), row("TransactionNature").ToString().Trim(), "")

                    ' Extract FromCategory and ToCategory if available
                    Dim fromCat As String = If(dtRec.Columns.Contains("FromCategory") AndAlso Not IsDBNull(row("FromCategory")), row("FromCategory").ToString().Trim(), "")
                    Dim toCat As String = If(dtRec.Columns.Contains("ToCategory") AndAlso Not IsDBNull(row("ToCategory")), row("ToCategory").ToString().Trim(), "")

                    If Not String.IsNullOrEmpty(purposeName) Then
                        _allPurposes.Add(New PurposeItem(purposeId, purposeName, transNature, bizTypeId, bizTypeName, fromCat, toCat))
                    End If
                Next
                ' Once the rule table returns any rows, the settings fallback is never used, even
                ' if no purpose had a label.
                Return
            End If

            ' Fallback: Use Settings tables if RULE table is not accessible
            ' Initialize types from Settings
            Dim dtTypes As DataTable = DBHelper.ExecuteSettingsAdvanced("ISSUE_TYPE", "GET_ISSUE_TYPES", Nothing)
            If dtTypes IsNot Nothing Then
                For Each row As DataRow In dtTypes.Rows
                    ' Settings rows are converted without null checks; a null here throws into the
                    ' outer catch, leaving the lists filled only up to that row.
                    Dim id As Integer = Convert.ToInt32(row("IssueTypeId"))
                    Dim name As String = Convert.ToString(row("IssueTypeName"))
                    IssueTypesList.Add(New IssueTypeItem(id, name))
                Next
            End If

            ' Load purposes with TransactionNature
            Dim dtPurposes As DataTable = DBHelper.ExecuteSettingsAdvanced("ISSUE_TYPE", "GET_PURPOSES", Nothing)
            If dtPurposes IsNot Nothing Then
                For Each row As DataRow In dtPurposes.Rows
                    Dim purposeId As Integer = Convert.ToInt32(row("PurposeId"))
                    Dim issueTypeId As Integer = Convert.ToInt32(row("IssueTypeId"))
                    Dim purposeName As String = Convert.ToString(row("PurposeName"))
                    Dim transNature As String = Convert.ToString(row("TransactionNature"))

                    ' Purposes from settings carry an empty FromCategory, so UpdatePurposesList
                    ' only shows them under an issue type whose trimmed name is empty.
                    _allPurposes.Add(New PurposeItem(purposeId, purposeName, transNature, issueTypeId, "", "", ""))
                Next
            End If

        Catch ex As Exception
            MsgBox("Unable to load issue types and purposes: " & ex.Message, MsgBoxStyle.Exclamation, "Issue Entry")
        End Try
    End Sub

    Private Sub UpdatePurposesList()
        ' Filter purposes by current Business Type (stored in FromCategory column of RULE table)
        PurposesList.Clear()

        If SelectedIssueType IsNot Nothing Then
            Dim currentBizType As String = SelectedIssueType.IssueTypeName.Trim().ToUpper()

            ' Filter purposes by FromCategory = currentBizType (BUSINESS_TYPE stored as FromCategory)
            ' This ensures Purpose dropdown only shows purposes relevant to the selected business type
            Dim filteredPurposes = _allPurposes.Where(Function(p) p.FromCategory.Trim().ToUpper() = currentBizType)

            For Each purpose In filteredPurposes
                PurposesList.Add(purpose)
            Next
        End If

        ' Auto-select first purpose if available (prefer non-SALE purposes, otherwise just first)
        If PurposesList.Count > 0 Then
            ' Select first valid purpose (NOT SALE type)
            Dim validPurpose = PurposesList.FirstOrDefault(Function(p) p.TransactionNature <> "SALE")
            If validPurpose IsNot Nothing Then
                SelectedPurpose = validPurpose
            Else
                SelectedPurpose = PurposesList(0)
            End If
        Else
            SelectedPurpose = Nothing
        End If

        ' Refresh the category list for the selected purpose
        UpdateCategoriesForSelectedPurpose()
    End Sub

    Private Sub UpdateCategoriesForSelectedPurpose()
        ' Filters ItemsList based on the selected Purpose's FromCategory
        If _allCategoriesList Is Nothing OrElse _allCategoriesList.Count = 0 Then Return

        Dim filtered As New List(Of String)

        If SelectedPurpose IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SelectedPurpose.FromCategory) Then
            ' FromCategory contains comma-separated category names
            Dim fromCategories() As String = SelectedPurpose.FromCategory.Split(","c, StringSplitOptions.RemoveEmptyEntries)

            For Each catName As String In fromCategories
                Dim trimmedCatName As String = catName.Trim().ToUpper()

                ' Find matching category in _allCategoriesList (already uppercase from database load)
                ' Try exact match first
                Dim matchedCat = _allCategoriesList.FirstOrDefault(Function(c) c = trimmedCatName)
                If Not String.IsNullOrEmpty(matchedCat) Then
                    If Not filtered.Contains(matchedCat) Then
                        filtered.Add(matchedCat)
                    End If
                Else
                    ' Fallback: partial match
                    Dim partialCat = _allCategoriesList.FirstOrDefault(Function(c) c.Contains(trimmedCatName))
                    If Not String.IsNullOrEmpty(partialCat) AndAlso Not filtered.Contains(partialCat) Then
                        filtered.Add(partialCat)
                    End If
                End If
            Next
        End If


        ' If no FromCategory or no matches found, show all categories
        If filtered.Count = 0 Then
            filtered.AddRange(_allCategoriesList)
        End If

        ' Compare filtered list with current ItemsList to avoid unnecessary updates
        ' This prevents SelectedCategory from being reset when the list is already correct
        Dim listsMatch As Boolean = (ItemsList.Count = filtered.Count)
        If listsMatch Then
            For i As Integer = 0 To ItemsList.Count - 1
                If ItemsList(i) <> filtered(i) Then
                    listsMatch = False
                    Exit For
                End If
            Next
        End If

        If Not listsMatch Then
            ' Store the current selected category
            Dim currentCategory = Me.BillCategory

            ' Update categories list manually since ObservableCollection
            ItemsList.Clear()
            For Each cat In filtered
                ItemsList.Add(cat)
            Next

            ' Only update selection if the current category is not in the new filtered list
            ' This prevents resetting to first item when category is still valid
            If Not String.IsNullOrEmpty(currentCategory) AndAlso ItemsList.Contains(currentCategory) Then
                ' Current category is still valid, restore it
                Me.BillCategory = currentCategory
            ElseIf ItemsList.Count > 0 Then
                ' Current category is invalid, set first item
                Me.BillCategory = ItemsList(0)
            Else
                ' No categories available
                Me.BillCategory = ""
            End If
        ElseIf String.IsNullOrEmpty(Me.BillCategory) AndAlso ItemsList.Count > 0 Then
            ' Only set first item if category is empty and lists match
            Me.BillCategory = ItemsList(0)
        End If
    End Sub

    Private Sub UpdateSupplierDetails()
        ' Logic to auto-fill address/gst etc based on SelectedSupplier
        ' This ensures ComboBox and Address update automatically when supplier selected
        If SelectedSupplier IsNot Nothing Then
            ' Billing Address
            Me.BillingName = SelectedSupplier.Name
            Me.GSTNumber = SelectedSupplier.GSTIN

            ' Address Fields
            Me.AddressLine1 = If(SelectedSupplier.Address1, "")
            Me.AddressLine2 = If(SelectedSupplier.Address2, "")
            ' BillingPostArea and Post both come from the supplier's Post field.
            Me.BillingPostArea = If(SelectedSupplier.Post, "")
            Me.Post = If(SelectedSupplier.Post, "")
            Me.Pin = If(SelectedSupplier.Pin, "")
            Me.District = If(SelectedSupplier.District, "")
            Me.State = If(SelectedSupplier.State, "")
            ' PAN: Use explicit PAN field if available, otherwise extract from GSTIN (chars 3-12)
            Me.PAN = If(Not String.IsNullOrEmpty(SelectedSupplier.PAN), SelectedSupplier.PAN,
                        If(Not String.IsNullOrEmpty(SelectedSupplier.GSTIN) AndAlso SelectedSupplier.GSTIN.Trim().Length >= 12,
                           SelectedSupplier.GSTIN.Trim().Substring(2, 10), ""))

            ' Build Billing Column 2 Info (Place-PIN) - District and Pin
            Dim locParts As New List(Of String)
            If Not String.IsNullOrEmpty(SelectedSupplier.District) Then locParts.Add(SelectedSupplier.District)
            If Not String.IsNullOrEmpty(SelectedSupplier.Pin) Then locParts.Add(SelectedSupplier.Pin)
            ' Empty parts are skipped, so only a district or only a pin gives no stray separator.
            Me.BillingDistrictPin = String.Join(" - ", locParts)

            ' Build Billing Column 2 Info - State info only
            If Not String.IsNullOrEmpty(SelectedSupplier.State) Then
                ' For example a state with code 33 shows as "State (33)"; the code is omitted when
                ' blank.
                Me.BillingStateInfo = SelectedSupplier.State & If(Not String.IsNullOrEmpty(SelectedSupplier.StateCode), String.Format(" ({0})", SelectedSupplier.StateCode), "")
            Else
                Me.BillingStateInfo = ""
            End If

            ' For Billing Column 2 Info (PAN)
            If Not String.IsNullOrEmpty(SelectedSupplier.GSTIN) AndAlso SelectedSupplier.GSTIN.Trim().Length >= 12 Then
                ' Unlike PAN above, PANNumber ignores the supplier's PAN field and is only ever
                ' taken from the GSTIN.
                Me.PANNumber = SelectedSupplier.GSTIN.Trim().Substring(2, 10)
            Else
                Me.PANNumber = ""
            End If

            ' Set BillingPlacePin (keep for backward compatibility)
            Me.BillingPlacePin = Me.BillingDistrictPin

            ' Set Shipping fields if IsSameAsBillingAddress
            If Me.IsSameAsBillingAddress Then
                Me.ShippingName = SelectedSupplier.Name
                Me.ShippingAddress1 = AddressLine1
                Me.ShippingAddress2 = AddressLine2
                Me.ShippingAddress3 = Me.BillingPlacePin
                Me.ShippingGstin = Me.GSTNumber
            End If

            ' Calculate IsLocalSupplier (IGST vs CGST/SGST logic)
            ' Compare Supplier State Code vs Branch State Code
            Dim branchState As String = BranchHelper.GetBranchStateCode(0)

            ' If Supplier has no State Code, assume Local (CGST/SGST)
            If String.IsNullOrEmpty(SelectedSupplier.StateCode) Then
                Me.IsLocalSupplier = True
            Else
                Me.IsLocalSupplier = (SelectedSupplier.StateCode.Trim() = branchState)
            End If
        Else
            ' Clear fields if no supplier selected
            BillingName = ""
            GSTNumber = ""
            AddressLine1 = ""
            AddressLine2 = ""
            BillingPostArea = ""
            BillingDistrictPin = ""
            BillingStateInfo = ""
            PANNumber = ""
            Post = ""
            Pin = ""
            District = ""
            State = ""
            PAN = ""
            BillingPlacePin = ""
            ' Shipping is cleared only when it mirrors billing, matching the fill rule above.
            If Me.IsSameAsBillingAddress Then
                ShippingName = ""
                ShippingAddress1 = ""
                ShippingAddress2 = ""
                ShippingAddress3 = ""
                ShippingGstin = ""
            End If
            Me.IsLocalSupplier = True ' Default
        End If
    End Sub

    ' Helper function to get ItemCode from ItemName using DataCache
    Private Function GetItemCodeByName(ByVal itemName As String) As String
        If String.IsNullOrWhiteSpace(itemName) Then Return ""
        Try
            ' Use DataCache.ItemsTable for lookup
            If DataCache.ItemsTable IsNot Nothing Then
                ' Only the first matching row is used; quotes are doubled for filter syntax.
                Dim foundRows() As DataRow = DataCache.ItemsTable.Select($"ItemName = '{itemName.Trim().Replace("'", "''")}'")
                If foundRows.Length > 0 AndAlso foundRows(0).Table.Columns.Contains("ItemCode") Then
                    Return Convert.ToString(foundRows(0)("ItemCode"))
                End If
            End If
        Catch ex As Exception
            ' Ignore lookup errors
        End Try
        ' Returns the name itself when no row matches, the ItemCode column is absent or the lookup
        ' throws; blank input returns "".
        Return itemName ' Fallback: return ItemName if not found
    End Function

End Class

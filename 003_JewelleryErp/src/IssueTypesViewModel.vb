' Drives a screen for issue/receipt rule records: it reads the rule rows, the workflow rules and
' the category names through DBHelper settings calls, and exposes a searchable DataView together
' with bound form fields. Picking a grid row copies its values into the form, matches a workflow
' rule by code, then by transaction nature, then by issue type id, and ticks the source and target
' category checkboxes from the stored config strings. While PurposeId is 0 the record counts as
' new, and choosing a rule or typing a label seeds defaults from that rule. Saving turns the ticks
' and labels back into config strings, sends them, reloads the rows and resets the form. Workflow
' rules must load before the rows, because both the row matching and the derived grid columns read
' the rule list.
Imports System.Collections.ObjectModel
Imports GarsaVia

Public Class IssueTypesViewModel
    Inherits ViewModelBase

#Region "Properties"

    ' ── List ──────────────────────────────────────────────────────────────────────
    Private _typesList As DataView
    Private _selectedType As DataRowView
    ''' <summary>
    ''' Full table from the last successful LoadData, including the derived columns. Filtering never
    ''' removes rows from it; it only narrows the view.
    ''' </summary>
    Private _allTypesTable As DataTable

    Private _searchText As String = ""

    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' The filter is reapplied only when SetProperty reports a change, so the grid and the
            ' count text follow every edit to the search box.
            If Me.SetProperty(_searchText, value) Then
                ApplyFilter()
            End If
        End Set
    End Property

    Private _recordCountText As String = "0 Types"
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            Me.SetProperty(_recordCountText, value)
        End Set
    End Property

    Public Property ClearSearchCommand As RelayCommand

    ''' <summary>
    ''' Read-only so that bindings keep one collection instance. LoadWorkflowRules clears and
    ''' refills it in place.
    ''' </summary>
    Public ReadOnly Property WorkflowRulesList As ObservableCollection(Of WorkflowRuleItem)
        Get
            Return _workflowRulesList
        End Get
    End Property

    Public ReadOnly Property IsReceiptApplicable As Boolean
        Get
            ' True while no rule is chosen, so the target category controls stay usable until a
            ' rule says receipts do not apply. The SelectedWorkflowRule setter raises the change
            ' notice for this property.
            Return SelectedWorkflowRule Is Nothing OrElse SelectedWorkflowRule.IsReceiptApplicable
        End Get
    End Property

    ''' <summary>
    ''' One checkbox row per category name. CategoriesList and TargetCategoriesList each hold their
    ''' own instances, so ticking a source category does not touch the matching target entry.
    ''' </summary>
    Public Class CategorySelectionItem
        Inherits ViewModelBase

        Private _categoryName As String = ""
        Public Property CategoryName As String
            Get
                Return _categoryName
            End Get
            Set(value As String)
                Me.SetProperty(_categoryName, value)
            End Set
        End Property

        Private _isSelected As Boolean = False
        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                Me.SetProperty(_isSelected, value)
            End Set
        End Property

        Public Sub New(name As String, selected As Boolean)
            _categoryName = name
            _isSelected = selected
        End Sub
    End Class

    Private _categoriesList As New ObservableCollection(Of CategorySelectionItem)()
    Public Property CategoriesList As ObservableCollection(Of CategorySelectionItem)
        Get
            Return _categoriesList
        End Get
        Set(value As ObservableCollection(Of CategorySelectionItem))
            Me.SetProperty(_categoriesList, value)
        End Set
    End Property

    Private _targetCategoriesList As New ObservableCollection(Of CategorySelectionItem)()
    Public Property TargetCategoriesList As ObservableCollection(Of CategorySelectionItem)
        Get
            Return _targetCategoriesList
        End Get
        Set(value As ObservableCollection(Of CategorySelectionItem))
            Me.SetProperty(_targetCategoriesList, value)
        End Set
    End Property

    Public Property TypesList As DataView
        Get
            Return _typesList
        End Get
        Set(value As DataView)
            Me.SetProperty(_typesList, value)
        End Set
    End Property

    ''' <summary>
    ''' Copies the chosen row into the form fields. PurposeId is set first so that a stored row with
    ''' a non-zero id does not trigger the new-record defaulting in the IssueLabel and
    ''' SelectedWorkflowRule setters.
    ''' </summary>
    Public Property SelectedType As DataRowView
        Get
            Return _selectedType
        End Get
        Set(value As DataRowView)
            If Me.SetProperty(_selectedType, value) Then
                If _selectedType IsNot Nothing Then
                    ' PurposeId must be present in the row. The other columns below fall back to
                    ' defaults when they are null or missing.
                    PurposeId = Convert.ToInt32(_selectedType("PurposeId"))
                    ' These fallbacks of 1 and "OUTWARD" are the same values the fields start with
                    ' and that ClearForm restores.
                    _issueTypeId = If(IsDBNull(_selectedType("IssueTypeId")), 1, Convert.ToInt32(_selectedType("IssueTypeId")))
                    _issueTypeName = If(IsDBNull(_selectedType("IssueTypeName")), "OUTWARD", _selectedType("IssueTypeName").ToString())

                    ' GRACEFULLY HANDLE NULL IssueLabel (maps to PurposeName in legacy tables)
                    Dim issueLabelVal As String = ""
                    ' IssueLabel is preferred, and the older PurposeName column is used when
                    ' IssueLabel is absent or null. The IssueLabel setter then stores the text in
                    ' upper case.
                    If _selectedType.Row.Table.Columns.Contains("IssueLabel") AndAlso Not IsDBNull(_selectedType("IssueLabel")) Then
                        issueLabelVal = _selectedType("IssueLabel").ToString()
                    ElseIf _selectedType.Row.Table.Columns.Contains("PurposeName") AndAlso Not IsDBNull(_selectedType("PurposeName")) Then
                        issueLabelVal = _selectedType("PurposeName").ToString()
                    End If
                    IssueLabel = issueLabelVal

                    Dim nature As String = If(IsDBNull(_selectedType("TransactionNature")), "", _selectedType("TransactionNature").ToString())
                    ' A missing RuleCode column yields "", so MatchWorkflowRule skips the code
                    ' step and tries the nature next.
                    Dim ruleCode As String = If(_selectedType.Row.Table.Columns.Contains("RuleCode") AndAlso Not IsDBNull(_selectedType("RuleCode")), _selectedType("RuleCode").ToString(), "")

                    ' -- Select the exact matching rule based on Code First --
                    SelectedWorkflowRule = MatchWorkflowRule(ruleCode, nature, _issueTypeId)

                    ' -- Set Receipt Label --
                    If _selectedType.Row.Table.Columns.Contains("ReceiptLabel") AndAlso Not IsDBNull(_selectedType("ReceiptLabel")) AndAlso Not String.IsNullOrWhiteSpace(_selectedType("ReceiptLabel").ToString()) Then
                        ' A non-blank stored receipt label wins. Otherwise one is built from the
                        ' issue label and the matched rule.
                        ReceiptLabel = _selectedType("ReceiptLabel").ToString()
                    Else
                        ReceiptLabel = GenerateDefaultReceiptLabel(IssueLabel, SelectedWorkflowRule)
                    End If

                    ' -- Set Category Defaults --
                    Dim fromCat As String = ""
                    ' FromCategory is preferred, and the older Categories column is the fallback.
                    ' A blank result ticks every source category in ApplyCategorySelection.
                    If _selectedType.Row.Table.Columns.Contains("FromCategory") AndAlso Not IsDBNull(_selectedType("FromCategory")) Then
                        fromCat = _selectedType("FromCategory").ToString()
                    ElseIf _selectedType.Row.Table.Columns.Contains("Categories") AndAlso Not IsDBNull(_selectedType("Categories")) Then
                        fromCat = _selectedType("Categories").ToString()
                    End If
                    ApplyCategorySelection(CategoriesList, fromCat)

                    Dim toCat As String = ""
                    If _selectedType.Row.Table.Columns.Contains("ToCategory") AndAlso Not IsDBNull(_selectedType("ToCategory")) Then
                        toCat = _selectedType("ToCategory").ToString()
                    End If
                    ' Handle target category application for IsReceiptApplicable rules
                    If SelectedWorkflowRule IsNot Nothing AndAlso Not SelectedWorkflowRule.IsReceiptApplicable Then
                        ' When the rule says no receipt applies, every target tick is cleared and
                        ' any stored ToCategory is ignored.
                        For Each item As CategorySelectionItem In TargetCategoriesList
                            item.IsSelected = False
                        Next
                    Else
                        ' This branch also runs when no rule matched, because the condition above
                        ' needs a non-null rule to clear the targets.
                        ApplyCategorySelection(TargetCategoriesList, toCat)
                    End If
                Else
                    ' Deselecting the row resets the form to a new, unsaved record.
                    ClearForm()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 marks a new record. It enables default seeding in the IssueLabel and
    ''' SelectedWorkflowRule setters and is sent as-is by SaveType.
    ''' </summary>
    Public Property PurposeId As Integer
        Get
            Return _purposeId
        End Get
        Set(value As Integer)
            Me.SetProperty(_purposeId, value)
        End Set
    End Property

    Public Property IssueLabel As String
        Get
            Return _issueLabel
        End Get
        Set(value As String)
            ' Nothing becomes "", and the text is stored upper-cased, so "for polish" is kept as
            ' "FOR POLISH".
            If Me.SetProperty(_issueLabel, If(value?.ToUpper(), "")) Then
                ' PurposeName only wraps IssueLabel, so its change notice is raised here by hand.
                OnPropertyChanged("PurposeName") ' Keep the legacy PurposeName property in sync

                ' For a new type, regenerate the default receipt label
                If PurposeId = 0 AndAlso Not String.IsNullOrWhiteSpace(_issueLabel) Then
                    ' For a new record, each label edit rebuilds the receipt label and overwrites
                    ' anything typed there. For example, with a rule that has no default receipt
                    ' label and is not SAME_STOCK_RETURN, "FOR POLISH" gives "FROM POLISH".
                    ReceiptLabel = GenerateDefaultReceiptLabel(_issueLabel, SelectedWorkflowRule)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Alias kept for bindings that still use PurposeName. Reads and writes both go through
    ''' IssueLabel and its upper-casing.
    ''' </summary>
    Public Property PurposeName As String
        Get
            Return IssueLabel
        End Get
        Set(value As String)
            IssueLabel = value
        End Set
    End Property

    Public Property ReceiptLabel As String
        Get
            Return _receiptLabel
        End Get
        Set(value As String)
            Me.SetProperty(_receiptLabel, value)
        End Set
    End Property

    Private _selectedWorkflowRule As WorkflowRuleItem
    Public Property SelectedWorkflowRule As WorkflowRuleItem
        Get
            Return _selectedWorkflowRule
        End Get
        Set(value As WorkflowRuleItem)
            If Me.SetProperty(_selectedWorkflowRule, value) Then
                ' IsReceiptApplicable is derived from the rule, so it needs its own notice
                ' whenever the rule changes.
                OnPropertyChanged(NameOf(IsReceiptApplicable))
                If _selectedWorkflowRule IsNot Nothing Then
                    WorkflowDescription = _selectedWorkflowRule.Description

                    ' If adding a new type, auto-apply default labels and categories of the rule
                    If PurposeId = 0 Then
                        ' Only an empty label is filled from the rule, so a label the user already
                        ' typed survives a rule change.
                        If String.IsNullOrWhiteSpace(IssueLabel) Then
                            IssueLabel = _selectedWorkflowRule.DefaultIssueLabel
                        End If
                        ' On a new record the receipt label always takes the rule default, even
                        ' when that default is empty. Note that the IssueLabel assignment above
                        ' may already have generated one.
                        ReceiptLabel = _selectedWorkflowRule.DefaultReceiptLabel
                        ApplyDefaultCategoriesForRule(_selectedWorkflowRule)
                    End If
                Else
                    WorkflowDescription = ""
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets every item's tick from a config string. Blank text or an "all"/"same category" marker
    ''' ticks everything, "NONE" or "[NOT APPLICABLE]" clears everything, and anything else is a
    ''' comma list of names. In that list, a trailing % matches a prefix and a leading % matches a
    ''' suffix. For example, "GOLD%, %SILVER, RING" against GOLD 22K, PURE SILVER, RING and CHAIN
    ''' ticks the first three and clears CHAIN.
    ''' </summary>
    Private Sub ApplyCategorySelection(list As ObservableCollection(Of CategorySelectionItem), configStr As String)
        ' An empty list is left alone. This happens during construction, when the first rule is
        ' chosen before LoadCategories runs.
        If list Is Nothing OrElse list.Count = 0 Then Return
        Dim cfg As String = If(configStr, "").Trim()

        ' "[SAME CATEGORY]" has no per-item meaning in a checkbox list, so it is treated like
        ' "all".
        If String.IsNullOrWhiteSpace(cfg) OrElse
           cfg.Equals("[ALL CATEGORIES]", StringComparison.OrdinalIgnoreCase) OrElse
           cfg.Equals("[SAME CATEGORY]", StringComparison.OrdinalIgnoreCase) OrElse
           cfg.Equals("ALL", StringComparison.OrdinalIgnoreCase) OrElse
           cfg.Equals("[ALL]", StringComparison.OrdinalIgnoreCase) Then
            For Each item In list
                item.IsSelected = True
            Next
        ElseIf cfg.Equals("[NOT APPLICABLE]", StringComparison.OrdinalIgnoreCase) OrElse cfg.Equals("NONE", StringComparison.OrdinalIgnoreCase) Then
            For Each item In list
                item.IsSelected = False
            Next
        Else
            ' Empty pieces are dropped, so "GOLD,,RING" gives two tokens. Both tokens and category
            ' names are trimmed and upper-cased, which makes the matching case-insensitive.
            Dim tokens() As String = cfg.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim config As List(Of String) = tokens.Select(Function(s) s.Trim().ToUpper()).ToList()

            For Each item In list
                Dim name As String = item.CategoryName.Trim().ToUpper()
                Dim matchFound As Boolean = False

                For Each target In config
                    If target.EndsWith("%") Then
                        Dim prefix As String = target.TrimEnd("%"c)
                        If name.StartsWith(prefix) Then
                            matchFound = True
                            Exit For
                        End If
                    ElseIf target.StartsWith("%") Then
                        Dim suffix As String = target.TrimStart("%"c)
                        If name.EndsWith(suffix) Then
                            matchFound = True
                            Exit For
                        End If
                    Else
                        If name.Equals(target, StringComparison.OrdinalIgnoreCase) Then
                            matchFound = True
                            Exit For
                        End If
                    End If
                Next

                ' Every item is written on each pass, so an item ticked earlier but absent from
                ' the config ends up cleared.
                item.IsSelected = matchFound
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies the rule's default categories, following the same receipt-applicability branching as
    ''' the SelectedType setter. Used for new records and by ClearForm.
    ''' </summary>
    Private Sub ApplyDefaultCategoriesForRule(rule As WorkflowRuleItem)
        If rule Is Nothing Then Return
        ApplyCategorySelection(CategoriesList, rule.DefaultFromCategory)
        If Not rule.IsReceiptApplicable Then
            For Each item In TargetCategoriesList
                item.IsSelected = False
            Next
        Else
            ApplyCategorySelection(TargetCategoriesList, rule.DefaultToCategory)
        End If
    End Sub

    Public Property WorkflowDescription As String
        Get
            Return _workflowDescription
        End Get
        Set(value As String)
            Me.SetProperty(_workflowDescription, value)
        End Set
    End Property

    ''' <summary>
    ''' Precedence: a rule without receipts returns its own default, even an empty one. A blank name
    ''' gives the rule default or "". A non-blank rule default wins, except for SAME_STOCK_RETURN.
    ''' Otherwise the name is rewritten with a FROM prefix.
    ''' </summary>
    Private Function GenerateDefaultReceiptLabel(name As String, rule As WorkflowRuleItem) As String
        If rule IsNot Nothing AndAlso Not rule.IsReceiptApplicable Then
            Return rule.DefaultReceiptLabel
        End If

        If String.IsNullOrWhiteSpace(name) Then Return If(rule IsNot Nothing, rule.DefaultReceiptLabel, "")

        ' Prefer the rule's default receipt label, except for same-stock returns
        If rule IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(rule.DefaultReceiptLabel) AndAlso rule.Code <> "SAME_STOCK_RETURN" Then
            Return rule.DefaultReceiptLabel
        End If

        Dim cleanName As String = name.Trim()
        If cleanName.StartsWith("FOR ", StringComparison.OrdinalIgnoreCase) Then
            ' Substring(4) drops "FOR ", so "FOR  REPAIR" becomes "FROM REPAIR" after the trim. A
            ' name already starting with FROM is kept, and anything else gets "FROM " in front.
            Return "FROM " & cleanName.Substring(4).Trim()
        ElseIf cleanName.StartsWith("FROM ", StringComparison.OrdinalIgnoreCase) Then
            Return cleanName
        Else
            Return "FROM " & cleanName
        End If
    End Function

    ''' <summary>
    ''' Tries three keys in turn: rule code, then transaction nature, then issue type id. Code and
    ''' nature are compared without regard to case against trimmed input. The result is Nothing only
    ''' when the rule list is empty.
    ''' </summary>
    Private Function MatchWorkflowRule(ruleCode As String, nature As String, typeId As Integer) As WorkflowRuleItem
        ' 1. Exact Code match (most accurate if present)
        If Not String.IsNullOrWhiteSpace(ruleCode) Then
            Dim matchByCode = WorkflowRulesList.FirstOrDefault(Function(r) r.Code.Equals(ruleCode.Trim(), StringComparison.OrdinalIgnoreCase))
            If matchByCode IsNot Nothing Then Return matchByCode
        End If

        ' 2. Transaction nature
        If Not String.IsNullOrWhiteSpace(nature) Then
            Dim matchByNature = WorkflowRulesList.FirstOrDefault(Function(r) r.TransactionNature.Equals(nature.Trim(), StringComparison.OrdinalIgnoreCase))
            If matchByNature IsNot Nothing Then Return matchByNature
        End If

        ' 3. Just fallback to find the first one having the same typeId, default to First if record is odd
        Dim match As WorkflowRuleItem = WorkflowRulesList.FirstOrDefault(Function(r) r.IssueTypeId = typeId)
        ' When no key matches, the first rule is returned, so a row with an unknown code still
        ' shows a workflow.
        Return If(match IsNot Nothing, match, If(WorkflowRulesList.Count > 0, WorkflowRulesList(0), Nothing))
    End Function

    Public Property SaveCommand As RelayCommand
    Public Property DeleteCommand As RelayCommand
    Public Property ClearCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand

    Public Property SelectAllCategoriesCommand As RelayCommand
    Public Property ClearAllCategoriesCommand As RelayCommand
    Public Property SelectAllTargetCategoriesCommand As RelayCommand
    Public Property ClearAllTargetCategoriesCommand As RelayCommand

    ''' <summary>
    ''' These start values are the same defaults that ClearForm restores for a new record.
    ''' </summary>
    Private _purposeId As Integer = 0
    ''' <summary>
    ''' Written by the SelectedType setter and by ClearForm. SaveType sends the chosen rule's type
    ''' id and name instead.
    ''' </summary>
    Private _issueTypeId As Integer = 1
    Private _issueTypeName As String = "OUTWARD"
    Private _issueLabel As String = ""
    Private _receiptLabel As String = ""
    Private _workflowDescription As String = ""

    ' -- Workflow Rules --
    Private _workflowRulesList As New ObservableCollection(Of WorkflowRuleItem)()

#End Region

    ''' <summary>
    ''' Call order matters. Rules load first so that matching and defaults have data. Categories
    ''' load next, all ticked. LoadData then fills the grid using the rules.
    ''' </summary>
    Public Sub New()
        SaveCommand = New RelayCommand(AddressOf SaveType, Nothing)
        ' Delete is enabled only while a grid row is selected.
        DeleteCommand = New RelayCommand(AddressOf DeleteType, Function() SelectedType IsNot Nothing)
        ClearCommand = New RelayCommand(AddressOf ClearForm, Nothing)
        RefreshCommand = New RelayCommand(AddressOf LoadData, Nothing)

        SelectAllCategoriesCommand = New RelayCommand(AddressOf SelectAllCategories, Nothing)
        ClearAllCategoriesCommand = New RelayCommand(AddressOf ClearAllCategories, Nothing)
        SelectAllTargetCategoriesCommand = New RelayCommand(AddressOf SelectAllTargetCategories, Nothing)
        ClearAllTargetCategoriesCommand = New RelayCommand(AddressOf ClearAllTargetCategories, Nothing)

        ClearSearchCommand = New RelayCommand(Sub()
                                                  ' Going through the property reapplies the filter
                                                  ' and resets the count text.
                                                  SearchText = ""
                                              End Sub, Nothing)

        LoadWorkflowRules()

        ' Set first rule as default
        If WorkflowRulesList.Count > 0 Then
            ' PurposeId is still 0 here, so the labels are seeded from this rule. Its category
            ' defaults have no effect yet, because the lists are still empty.
            SelectedWorkflowRule = WorkflowRulesList(0)
        End If

        LoadCategories()

        LoadData()
    End Sub

    ''' <summary>
    ''' RuleCode, DisplayName, Description and both default label columns are read without a column
    ''' check. Other columns fall back to defaults when absent or null. A failure shows a message
    ''' and ends the loop.
    ''' </summary>
    Private Sub LoadWorkflowRules()
        _workflowRulesList.Clear()
        Try
            ' Query the workflow rules through the settings helper
            Dim dt As DataTable = DBHelper.ExecuteSettingsAdvanced("ISSUE_TYPE", "GET_WORKFLOW_RULES", Nothing)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    Dim ruleCode As String = row("RuleCode").ToString().Trim()
                    Dim dispName As String = row("DisplayName").ToString().Trim()
                    Dim desc As String = If(IsDBNull(row("Description")), "", row("Description").ToString().Trim())
                    Dim defaultIssueLabel As String = If(IsDBNull(row("DefaultIssueLabel")), "", row("DefaultIssueLabel").ToString().Trim())
                    Dim defaultReceiptLabel As String = If(IsDBNull(row("DefaultReceiptLabel")), "", row("DefaultReceiptLabel").ToString().Trim())

                    Dim typeId As Integer = If(row.Table.Columns.Contains("IssueTypeId") AndAlso Not IsDBNull(row("IssueTypeId")), Convert.ToInt32(row("IssueTypeId")), 1)
                    Dim typeName As String = If(row.Table.Columns.Contains("IssueTypeName") AndAlso Not IsDBNull(row("IssueTypeName")), row("IssueTypeName").ToString().Trim(), "OUTWARD")
                    ' When there is no TransactionNature, the rule code is used as the nature, so
                    ' nature matching can still hit on the code text.
                    Dim nature As String = If(row.Table.Columns.Contains("TransactionNature") AndAlso Not IsDBNull(row("TransactionNature")), row("TransactionNature").ToString().Trim(), ruleCode)

                    ' The fallbacks "[ALL CATEGORIES]" and "[SAME CATEGORY]" both tick every item
                    ' when applied by ApplyCategorySelection.
                    Dim defFromCat As String = If(row.Table.Columns.Contains("DefaultFromCategory") AndAlso Not IsDBNull(row("DefaultFromCategory")), row("DefaultFromCategory").ToString().Trim(), "[ALL CATEGORIES]")
                    Dim defToCat As String = If(row.Table.Columns.Contains("DefaultToCategory") AndAlso Not IsDBNull(row("DefaultToCategory")), row("DefaultToCategory").ToString().Trim(), "[SAME CATEGORY]")
                    ' Receipts are treated as applicable unless the row says otherwise.
                    Dim isReceiptApp As Boolean = If(row.Table.Columns.Contains("IsReceiptApplicable") AndAlso Not IsDBNull(row("IsReceiptApplicable")), Convert.ToBoolean(row("IsReceiptApplicable")), True)
                    Dim sortOrder As Integer = If(row.Table.Columns.Contains("SortOrder") AndAlso Not IsDBNull(row("SortOrder")), Convert.ToInt32(row("SortOrder")), 1)

                    _workflowRulesList.Add(New WorkflowRuleItem(ruleCode, dispName, desc, defaultIssueLabel, defaultReceiptLabel, typeId, typeName, nature, defFromCat, defToCat, isReceiptApp, sortOrder))
                Next
            End If
        Catch ex As Exception
            ' The rule list stays empty on failure
            MessageBoxHelper.MsgBox($"Error loading workflow rules: {ex.Message}", MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Public Sub SelectAllCategories()
        For Each item In CategoriesList
            item.IsSelected = True
        Next
    End Sub

    Public Sub ClearAllCategories()
        For Each item In CategoriesList
            item.IsSelected = False
        Next
    End Sub

    Public Sub SelectAllTargetCategories()
        For Each item In TargetCategoriesList
            item.IsSelected = True
        Next
    End Sub

    Public Sub ClearAllTargetCategories()
        For Each item In TargetCategoriesList
            item.IsSelected = False
        Next
    End Sub

    ''' <summary>
    ''' Builds the two checkbox lists from the same names, all ticked. Null or blank names are
    ''' skipped, so both lists keep the same length and order.
    ''' </summary>
    Private Sub LoadCategories()
        CategoriesList.Clear()
        TargetCategoriesList.Clear()
        Try
            Dim table As DataTable = DBHelper.ExecuteSettingsAdvanced("CATEGORY", "SELECT", Nothing)
            If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                For Each row As DataRow In table.Rows
                    Dim catName As String = If(IsDBNull(row("CategoryName")), "", row("CategoryName").ToString().Trim())
                    If Not String.IsNullOrEmpty(catName) Then
                        ' Separate instances go into each list so that the source and target ticks
                        ' stay independent.
                        CategoriesList.Add(New CategorySelectionItem(catName, True)) ' True by default
                        TargetCategoriesList.Add(New CategorySelectionItem(catName, True)) ' True by default
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox($"Error loading categories: {ex.Message}", MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

#Region "Methods"
    ''' <summary>
    ''' Loads the rows, adds any display columns the query lacks, and fills in serial numbers,
    ''' workflow names and missing labels and categories before the grid sees them. Because these
    ''' defaults are written into the rows themselves, the SelectedType setter later reads them as
    ''' stored values.
    ''' </summary>
    Public Sub LoadData()
        Try
            ' A Nothing result fails at the first column check below and is reported through the
            ' catch block.
            Dim table As DataTable = DBHelper.ExecuteSettingsAdvanced("ISSUE_TYPE", "SELECT", Nothing)

            ' Column mapping for view robustness
            If Not table.Columns.Contains("SlNo") Then
                table.Columns.Add("SlNo", GetType(Integer))
            End If

            If Not table.Columns.Contains("WorkflowDisplay") Then
                table.Columns.Add("WorkflowDisplay", GetType(String))
            End If

            If Not table.Columns.Contains("ReceiptLabel") Then
                table.Columns.Add("ReceiptLabel", GetType(String))
            End If

            If Not table.Columns.Contains("FromCategory") Then
                table.Columns.Add("FromCategory", GetType(String))
            End If
            If Not table.Columns.Contains("ToCategory") Then
                table.Columns.Add("ToCategory", GetType(String))
            End If

            Dim counter As Integer = 1
            For Each row As DataRow In table.Rows
                ' Serial numbers follow query order and are not renumbered by filtering, so a
                ' search may show rows numbered 2 and 5.
                row("SlNo") = counter
                counter += 1

                ' TransactionNature and IssueTypeId are read without a column check and must exist
                ' in the result.
                Dim nature As String = If(IsDBNull(row("TransactionNature")), "", row("TransactionNature").ToString())
                Dim ruleCode As String = If(row.Table.Columns.Contains("RuleCode") AndAlso Not IsDBNull(row("RuleCode")), row("RuleCode").ToString(), "")
                Dim typeId As Integer = If(IsDBNull(row("IssueTypeId")), 1, Convert.ToInt32(row("IssueTypeId")))
                Dim issueLabelVal As String = If(row.Table.Columns.Contains("IssueLabel") AndAlso Not IsDBNull(row("IssueLabel")), row("IssueLabel").ToString(), If(row.Table.Columns.Contains("PurposeName") AndAlso Not IsDBNull(row("PurposeName")), row("PurposeName").ToString(), ""))

                ' ── Step: parse Rule ──
                Dim rule As WorkflowRuleItem = MatchWorkflowRule(ruleCode, nature, typeId)

                ' ── Step: Set WorkflowDisplay ──
                row("WorkflowDisplay") = If(rule IsNot Nothing, rule.DisplayName, "Same Stock Return")

                ' -- Populate ReceiptLabel if missing, using rule prefix or default generation --
                If IsDBNull(row("ReceiptLabel")) OrElse String.IsNullOrWhiteSpace(row("ReceiptLabel").ToString()) Then
                    ' Uses the same generator as the form, so the grid and an opened record show
                    ' the same default.
                    row("ReceiptLabel") = GenerateDefaultReceiptLabel(issueLabelVal, rule)
                End If

                ' -- Populate fallback From and To Categories if completely missing --
                If IsDBNull(row("FromCategory")) OrElse String.IsNullOrWhiteSpace(row("FromCategory").ToString()) Then
                    row("FromCategory") = "[ALL CATEGORIES]"
                End If
                If IsDBNull(row("ToCategory")) OrElse String.IsNullOrWhiteSpace(row("ToCategory").ToString()) Then
                    ' Follows the same convention as SaveType: "[NOT APPLICABLE]" when the matched
                    ' rule has no receipt, and "[SAME CATEGORY]" otherwise.
                    row("ToCategory") = If(rule IsNot Nothing AndAlso Not rule.IsReceiptApplicable, "[NOT APPLICABLE]", "[SAME CATEGORY]")
                End If
            Next

            ' The table is published only after every row is complete, then the current search is
            ' reapplied to it.
            _allTypesTable = table
            ApplyFilter()
        Catch ex As Exception
            MessageBoxHelper.MsgBox($"Error loading issue/receipt rules: {ex.Message}", MsgBoxStyle.Critical, "Database Error")
        End Try
        ' Runs after success and after failure alike, so the form never keeps a row from the
        ' previous load.
        SelectedType = Nothing
    End Sub

    ''' <summary>
    ''' Builds a fresh view over the full table. A non-blank search becomes a LIKE filter across the
    ''' label, receipt label, workflow and source category columns.
    ''' </summary>
    Private Sub ApplyFilter()
        If _allTypesTable Is Nothing Then
            TypesList = Nothing
            RecordCountText = "0 Types"
            Return
        End If

        Dim dv As New DataView(_allTypesTable)

        If Not String.IsNullOrWhiteSpace(_searchText) Then
            ' Quotes are doubled, and [, ], * and % are wrapped in brackets so they match
            ' literally. For example, "50%" becomes "50[%]" inside '%...%'.
            Dim safe = System.Text.RegularExpressions.Regex.Replace(_searchText.Trim().Replace("'", "''"), "[\[\]*%]", "[$0]")
            ' Uses IssueLabel when present, otherwise the older PurposeName column.
            Dim labelCol As String = If(_allTypesTable.Columns.Contains("IssueLabel"), "IssueLabel", "PurposeName")
            dv.RowFilter = $"{labelCol} LIKE '%{safe}%' OR ReceiptLabel LIKE '%{safe}%' OR WorkflowDisplay LIKE '%{safe}%' OR FromCategory LIKE '%{safe}%'"
        End If

        TypesList = dv

        Dim totalCount As Integer = _allTypesTable.Rows.Count
        Dim filteredCount As Integer = dv.Count

        If String.IsNullOrWhiteSpace(_searchText) Then
            RecordCountText = $"{totalCount} Types"
        Else
            ' Example: 3 rows match out of 12, giving "3 of 12 Types".
            RecordCountText = $"{filteredCount} of {totalCount} Types"
        End If
    End Sub

    ''' <summary>
    ''' Resets the form to a new record. PurposeId becomes 0 before the label and rule are set, so
    ''' their setters apply new-record defaults. Categories are applied directly because the rule
    ''' setter does nothing when the first rule is already selected.
    ''' </summary>
    Public Sub ClearForm()
        SelectedType = Nothing
        PurposeId = 0
        _issueTypeId = 1
        _issueTypeName = "OUTWARD"
        IssueLabel = ""
        ReceiptLabel = ""

        If WorkflowRulesList.Count > 0 Then
            SelectedWorkflowRule = WorkflowRulesList(0)
            ApplyDefaultCategoriesForRule(SelectedWorkflowRule)
        End If
    End Sub

    Private Sub SaveType()
        If String.IsNullOrWhiteSpace(IssueLabel) Then
            MessageBoxHelper.MsgBox("Please enter a valid Issue Label.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        ' Falls back to the first rule when none is selected. Only an empty rule list blocks the
        ' save.
        Dim selRule As WorkflowRuleItem = If(SelectedWorkflowRule, If(WorkflowRulesList.Count > 0, WorkflowRulesList(0), Nothing))
        If selRule Is Nothing Then
            MessageBoxHelper.MsgBox("Please select a Workflow Rule.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        ' ── Parse Workflow Rule selection ──
        Dim selTypeId As Integer = selRule.IssueTypeId
        Dim selTypeName As String = selRule.IssueTypeName
        ' For SAME_STOCK_RETURN the nature is built from the label, so "FOR POLISH" is stored as
        ' "FOR_POLISH". Other rules use the rule's own nature.
        Dim selNature As String = If(selRule.Code = "SAME_STOCK_RETURN", IssueLabel.Trim().ToUpper().Replace(" ", "_"), selRule.TransactionNature)

        ' ── Format source category selections correctly ──
        Dim selFromCats As List(Of String) = CategoriesList.Where(Function(c) c.IsSelected).Select(Function(c) c.CategoryName).ToList()
        ' Both "none ticked" and "all ticked" are saved as "[ALL CATEGORIES]". Three of five
        ' ticked gives a list such as "GOLD, SILVER, RING".
        Dim catCfgSource As String = If(selFromCats.Count = 0 OrElse selFromCats.Count = CategoriesList.Count, "[ALL CATEGORIES]", String.Join(", ", selFromCats))

        ' ── Format target category selections correctly ──
        Dim catCfgTarget As String = ""
        If Not selRule.IsReceiptApplicable Then
            catCfgTarget = "[NOT APPLICABLE]"
        Else
            Dim selToCats As List(Of String) = TargetCategoriesList.Where(Function(c) c.IsSelected).Select(Function(c) c.CategoryName).ToList()
            ' Mirrors the source rule: none or all ticked becomes "[SAME CATEGORY]", which
            ' ApplyCategorySelection reads back as all ticked.
            If selToCats.Count = 0 OrElse selToCats.Count = TargetCategoriesList.Count Then
                catCfgTarget = "[SAME CATEGORY]"
            Else
                catCfgTarget = String.Join(", ", selToCats)
            End If
        End If

        ' ── Determine receipt descriptive label ──
        Dim finalReceiptLabel As String
        If Not selRule.IsReceiptApplicable Then
            ' Use the rule's default label when no receipt applies
            finalReceiptLabel = selRule.DefaultReceiptLabel
        Else
            ' When applicable, save what the user typed or the generated default
            finalReceiptLabel = If(Not String.IsNullOrWhiteSpace(ReceiptLabel), ReceiptLabel.Trim(), GenerateDefaultReceiptLabel(IssueLabel, selRule))
        End If

        ' A PurposeId of 0 is sent for a new record, and the messages below use <= 0 to report
        ' creation rather than update.
        Try
            ' -- Save through the settings helper --
            DBHelper.ExecuteSettingsAdvancedNonQuery("ISSUE_TYPE", "SAVE", New With {
                .PurposeId = PurposeId,
                .IssueTypeId = selTypeId,
                .IssueTypeName = selTypeName,
                .TransactionNature = selNature,
                .RuleCode = selRule.Code,
                .IssueLabel = IssueLabel.Trim().ToUpper(),
                .ReceiptLabel = finalReceiptLabel,
                .FromCategory = catCfgSource,
                .ToCategory = catCfgTarget})

            If PurposeId <= 0 Then
                MessageBoxHelper.MsgBox("Issue / Receipt Rule created successfully!", MsgBoxStyle.Information, "Success")
            Else
                MessageBoxHelper.MsgBox("Issue / Receipt Rule updated successfully!", MsgBoxStyle.Information, "Success")
            End If

            ' Reloads so the grid shows the saved values, then resets the form for the next entry.
            LoadData()
            ClearForm()
        Catch ex As Exception
            MessageBoxHelper.MsgBox($"Error saving rule: {ex.Message}", MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub DeleteType()
        If SelectedType Is Nothing Then Return

        ' Uses IssueLabel when present and otherwise the older PurposeName column, purely for the
        ' confirmation text.
        Dim label As String = If(SelectedType.Row.Table.Columns.Contains("IssueLabel") AndAlso Not IsDBNull(SelectedType("IssueLabel")), SelectedType("IssueLabel").ToString(),
                                 If(SelectedType.Row.Table.Columns.Contains("PurposeName") AndAlso Not IsDBNull(SelectedType("PurposeName")), SelectedType("PurposeName").ToString(), ""))
        Dim result As MsgBoxResult = MessageBoxHelper.MsgBox($"Are you sure you want to delete Issue / Receipt Rule '{label}'?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete")
        If result = MsgBoxResult.Yes Then
            Try
                ' The delete is keyed only on PurposeId, so that column must be present and
                ' non-null.
                Dim id = Convert.ToInt32(SelectedType("PurposeId"))
                DBHelper.ExecuteSettingsAdvancedNonQuery("ISSUE_TYPE", "DELETE", New With {.PurposeId = id})
                ' Reloads first so the deleted row disappears, then resets the form before the
                ' success message appears.
                LoadData()
                ClearForm()
                MessageBoxHelper.MsgBox("Issue / Receipt Rule deleted successfully.", MsgBoxStyle.Information, "Deleted")
            Catch ex As Exception
                MessageBoxHelper.MsgBox($"Error deleting rule: {ex.Message}", MsgBoxStyle.Critical, "Database Error")
            End Try
        End If
    End Sub
#End Region
End Class

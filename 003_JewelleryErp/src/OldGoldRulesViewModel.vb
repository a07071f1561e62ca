' Edits old gold rules with a searchable list and a form bound to one rule. LoadData caches the
' full rule table in _allRulesTable and loads a category list filtered to OLD categories.
' ApplyFilter builds RulesList from that cache using SearchText and updates the count label.
' Selecting a rule copies its columns into the form properties, and ClearForm resets them for a
' new entry. Save and delete send the form data through DBHelper's OLD_GOLD_RULE calls, then
' reload the data and clear the form.
Imports System.Windows
Imports GarsaVia

''' <summary>
''' ViewModel class for managing Old Gold Rules settings.
''' </summary>
Partial Public Class OldGoldRulesViewModel
    Inherits ViewModelBase

#Region "Properties"
    Private _rulesList As DataView
    Public Property RulesList As DataView
        Get
            Return _rulesList
        End Get
        Set(value As DataView)
            SetProperty(_rulesList, value)
        End Set
    End Property

    Private _categoriesList As DataView
    ''' <summary>
    ''' Default view of the category table, with its RowFilter limited to OLD categories.
    ''' </summary>
    Public Property CategoriesList As DataView
        Get
            Return _categoriesList
        End Get
        Set(value As DataView)
            SetProperty(_categoriesList, value)
        End Set
    End Property

    Private _selectedRule As DataRowView
    Public Property SelectedRule As DataRowView
        Get
            Return _selectedRule
        End Get
        Set(value As DataRowView)
            ' Runs only when the selection actually changes, which also stops ClearForm from
            ' recursing without end.
            If SetProperty(_selectedRule, value) Then
                If _selectedRule IsNot Nothing Then
                    ' Populate form fields when a row is selected
                    RuleId = Convert.ToInt32(_selectedRule("RuleId"))
                    OldItem = _selectedRule("OldItem").ToString()
                    OldType = _selectedRule("OldType").ToString()
                    RateMinus = Convert.ToDecimal(_selectedRule("RateMinus"))
                    RatePlus = Convert.ToDecimal(_selectedRule("RatePlus"))
                    DepWtMinus = Convert.ToDecimal(_selectedRule("DepWtMinus"))
                    DepWtPlus = Convert.ToDecimal(_selectedRule("DepWtPlus"))
                    ' All of these columns must be non-null, since the Convert calls throw on
                    ' DBNull.
                    IsActive = Convert.ToBoolean(_selectedRule("IsActive"))
                Else
                    ClearForm()
                End If
            End If
        End Set
    End Property

    Private _ruleId As Integer
    Public Property RuleId As Integer
        Get
            Return _ruleId
        End Get
        Set(value As Integer)
            SetProperty(_ruleId, value)
        End Set
    End Property

    Private _oldItem As String = ""
    Public Property OldItem As String
        Get
            Return _oldItem
        End Get
        Set(value As String)
            SetProperty(_oldItem, value)
        End Set
    End Property

    Private _oldType As String = ""
    Public Property OldType As String
        Get
            Return _oldType
        End Get
        Set(value As String)
            ' Stored upper-cased, matching the upper-casing applied again on save.
            SetProperty(_oldType, If(value IsNot Nothing, value.ToUpper(), ""))
        End Set
    End Property

    Private _rateMinus As Decimal = 0
    Public Property RateMinus As Decimal
        Get
            Return _rateMinus
        End Get
        Set(value As Decimal)
            SetProperty(_rateMinus, value)
        End Set
    End Property

    Private _ratePlus As Decimal = 0
    Public Property RatePlus As Decimal
        Get
            Return _ratePlus
        End Get
        Set(value As Decimal)
            SetProperty(_ratePlus, value)
        End Set
    End Property

    Private _depWtMinus As Decimal = 0
    Public Property DepWtMinus As Decimal
        Get
            Return _depWtMinus
        End Get
        Set(value As Decimal)
            SetProperty(_depWtMinus, value)
        End Set
    End Property

    Private _depWtPlus As Decimal = 0
    Public Property DepWtPlus As Decimal
        Get
            Return _depWtPlus
        End Get
        Set(value As Decimal)
            SetProperty(_depWtPlus, value)
        End Set
    End Property

    ''' <summary>
    ''' New and cleared forms default to an active rule.
    ''' </summary>
    Private _isActive As Boolean = True
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            SetProperty(_isActive, value)
        End Set
    End Property
#End Region

#Region "Search Properties"
    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' Each change in the text refilters at once; unchanged assignments do not.
            If SetProperty(_searchText, value) Then
                ApplyFilter()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shows "N Rules" without a search and "M of N Rules" with one.
    ''' </summary>
    Private _recordCountText As String = "0 Rules"
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            SetProperty(_recordCountText, value)
        End Set
    End Property
#End Region

#Region "Commands"
    Public Property SaveRuleCommand As RelayCommand
    Public Property DeleteRuleCommand As RelayCommand
    Public Property AddNewCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand
    Public Property ClearSearchCommand As RelayCommand
#End Region

#Region "Fields"
    ''' <summary>
    ''' Unfiltered copy of the rules, set only by LoadData; ApplyFilter always builds its view from
    ''' this table.
    ''' </summary>
    Private _allRulesTable As DataTable
#End Region

#Region "Constructor"
    Public Sub New()
        ' Initialize Commands
        SaveRuleCommand = New RelayCommand(Sub() ExecuteOldGoldRuleOperation("SAVE"))
        DeleteRuleCommand = New RelayCommand(Sub() ExecuteOldGoldRuleOperation("DELETE"), Function() SelectedRule IsNot Nothing)
        AddNewCommand = New RelayCommand(AddressOf ClearForm)
        RefreshCommand = New RelayCommand(Sub() LoadData())
        ' Goes through the setter, so the filter is reapplied and the full list returns.
        ClearSearchCommand = New RelayCommand(Sub() SearchText = "")

        LoadData()
    End Sub
#End Region

#Region "Data Operations"

    ''' <summary>
    ''' The rules must be loaded before ApplyFilter reads the cache; clearing the selection
    ''' afterwards leaves an empty form after every reload.
    ''' </summary>
    Private Sub LoadData()
        Try
            ' Load all rules
            _allRulesTable = DBHelper.ExecuteSettingsAdvanced("OLD_GOLD_RULE", "SELECT", Nothing)
            ApplyFilter()
            ' One Try covers both queries, so a failed category load still leaves the rules
            ' already loaded.
            SelectedRule = Nothing

            ' Load old categories for the combo box
            Dim dtCategories As DataTable = DBHelper.ExecuteSettingsAdvanced("CATEGORY", "SELECT", Nothing)
            ' Filter down to only "OLD" categories
            dtCategories.DefaultView.RowFilter = "CategoryType = 'OLD'"
            CategoriesList = dtCategories.DefaultView

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading rules: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

#End Region

#Region "Filtering"

    ''' <summary>
    ''' Applies the current SearchText to filter the rules list.
    ''' </summary>
    Private Sub ApplyFilter()
        ' Covers the state before any successful load.
        If _allRulesTable Is Nothing Then
            RulesList = Nothing
            RecordCountText = "0 Rules"
            Return
        End If

        ' A fresh view each call leaves the cached table's own DefaultView unfiltered.
        Dim dv As New DataView(_allRulesTable)

        If Not String.IsNullOrWhiteSpace(_searchText) Then
            ' Single quotes are doubled for the filter expression, so "o'x" becomes "o''x".
            Dim filterText As String = _searchText.Trim().Replace("'", "''")
            ' Wildcards and brackets are wrapped in brackets so they match literally.
            filterText = System.Text.RegularExpressions.Regex.Replace(filterText, "[\[\]*%]", "[$0]")
            ' Matches the text anywhere in either column; for example "22%" is turned into "22[%]"
            ' and matches a literal percent sign.
            dv.RowFilter = $"OldItem LIKE '%{filterText}%' OR OldType LIKE '%{filterText}%'"
        End If

        RulesList = dv

        ' With 12 rules and 3 matches, the label reads "3 of 12 Rules".
        Dim totalCount As Integer = _allRulesTable.Rows.Count
        Dim filteredCount As Integer = dv.Count

        If String.IsNullOrWhiteSpace(_searchText) Then
            RecordCountText = $"{totalCount} Rules"
        Else
            RecordCountText = $"{filteredCount} of {totalCount} Rules"
        End If
    End Sub

#End Region

#Region "Form Helpers"

    ''' <summary>
    ''' When a rule is selected, setting SelectedRule to Nothing re-enters ClearForm once through
    ''' the setter; the inner call sees no change and stops there, and both passes reset the same
    ''' fields.
    ''' </summary>
    Private Sub ClearForm()
        SelectedRule = Nothing
        RuleId = 0
        OldItem = ""
        OldType = ""
        RateMinus = 0
        RatePlus = 0
        DepWtMinus = 0
        DepWtPlus = 0
        IsActive = True
    End Sub

#End Region

#Region "Database Operations"

    ''' <summary>
    ''' Manages the saving or deleting of Old Gold Rules.
    ''' </summary>
    ''' <param name="opMode">SAVE or DELETE</param>
    Private Sub ExecuteOldGoldRuleOperation(opMode As String)
        If opMode = "SAVE" Then
            ' OldItem carries the chosen category, so an empty value means none was picked.
            If String.IsNullOrWhiteSpace(OldItem) Then
                MessageBoxHelper.MsgBox("Please select an Old Category.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            If String.IsNullOrWhiteSpace(OldType) Then
                MessageBoxHelper.MsgBox("Please enter an Old Type description.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            Try
                ' An anonymous object is used here rather than a dictionary; RuleId is 0 after
                ' ClearForm, and IsActive is sent as 1 or 0.
                DBHelper.ExecuteSettingsAdvancedNonQuery("OLD_GOLD_RULE", "SAVE", New With {
                    .RuleId = RuleId,
                    .OldItem = OldItem.Trim().ToUpper(),
                    .OldType = OldType.Trim().ToUpper(),
                    .RateMinus = RateMinus,
                    .RatePlus = RatePlus,
                    .DepWtMinus = DepWtMinus,
                    .DepWtPlus = DepWtPlus,
                    .IsActive = If(IsActive, 1, 0)
                })

                ' LoadData resets the fields only if a rule was selected, so ClearForm follows to
                ' empty the form in every case.
                LoadData()
                ClearForm()
                MessageBoxHelper.MsgBox("Old gold rule saved successfully!", MsgBoxStyle.Information, "Success")
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error saving old gold rule: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try

        ElseIf opMode = "DELETE" Then
            If SelectedRule Is Nothing Then Return

            ' Builds a label such as "item - type" from the selected row for the confirmation
            ' prompt.
            Dim ruleName As String = SelectedRule("OldItem").ToString() & " - " & SelectedRule("OldType").ToString()
            If MessageBoxHelper.MsgBox($"Are you sure you want to delete valuation rule '{ruleName}'?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete") = MsgBoxResult.Yes Then
                Try
                    DBHelper.ExecuteSettingsAdvancedNonQuery("OLD_GOLD_RULE", "DELETE", New With {
                        .RuleId = Convert.ToInt32(SelectedRule("RuleId"))
                    })

                    ' Reloading and clearing mirror the save path, so the deleted rule leaves both
                    ' the list and the form.
                    LoadData()
                    ClearForm()
                    MessageBoxHelper.MsgBox("Old gold rule deleted successfully.", MsgBoxStyle.Information, "Deleted")
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error deleting old gold rule: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                End Try
            End If
        End If
    End Sub

#End Region

End Class

' Lists makes from the settings store in a filterable DataView and edits one make's code, name,
' group tags and category links, then saves or deletes it. DBHelper "MAKE" queries fill
' CategoriesList and MakesList. Selecting a row copies its fields into the edit properties, ticks
' the matching group boxes, and reads that make's categories back from the store. Typing in
' SearchText filters the view in place and refreshes the count label. Save and delete both reload
' the list and reset the form, and LoadData must build the categories before it resets the
' selection.
Imports System.Collections.ObjectModel
Imports System.Data
Imports GarsaVia

Public Class MakesViewModel
    Inherits ViewModelBase

    ' --- SEARCH & COUNT PROPERTIES ---
    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' Re-filters only when SetProperty reports a real change; the clear-search command
            ' sets an empty string, which removes the filter.
            If Me.SetProperty(_searchText, value, "SearchText") Then
                ApplyFilter()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Replaced by UpdateRecordCount once the first load filters the view.
    ''' </summary>
    Private _recordCountText As String = "Loading..."
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            Me.SetProperty(_recordCountText, value, "RecordCountText")
        End Set
    End Property

    ''' <summary>
    ''' The DefaultView of the latest loaded table; each reload replaces it, and its RowFilter
    ''' carries the search.
    ''' </summary>
    Private _makesList As DataView
    Public Property MakesList As DataView
        Get
            Return _makesList
        End Get
        Set(value As DataView)
            Me.SetProperty(_makesList, value, "MakesList")
        End Set
    End Property

    ' Holds the categories for the multi-select UI.
    Private _categoriesList As ObservableCollection(Of SelectableCategoryForMake)
    Public Property CategoriesList As ObservableCollection(Of SelectableCategoryForMake)
        Get
            Return _categoriesList
        End Get
        Set(value As ObservableCollection(Of SelectableCategoryForMake))
            Me.SetProperty(_categoriesList, value, "CategoriesList")
        End Set
    End Property

    Private _selectedMake As DataRowView
    Public Property SelectedMake As DataRowView
        Get
            Return _selectedMake
        End Get
        Set(value As DataRowView)
            ' Hydration runs only on a real change of selection, so picking the same row again
            ' does not query the categories again.
            If Me.SetProperty(_selectedMake, value, "SelectedMake") Then

                If _selectedMake IsNot Nothing Then
                    MakeCode = Convert.ToInt32(_selectedMake("MakeCode"))
                    MakeName = _selectedMake("MakeName").ToString()

                    ' 1. CHECKBOX HYDRATION (Groups)
                    Dim grp = If(IsDBNull(_selectedMake("GroupName")), "GENERAL", _selectedMake("GroupName").ToString())
                    ' GroupName holds comma-separated tags, and a null column counts as GENERAL.
                    ' Example: "SPECIAL, DIAMOND" splits and trims to SPECIAL and DIAMOND, which
                    ' ticks those two boxes and clears the other six.
                    Dim splitGroups = grp.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim()).ToList()
                    For Each grItem In GroupNamesList
                        grItem.IsSelected = splitGroups.Contains(grItem.Name)
                    Next

                    ' 2. FETCH AND HYDRATE CATEGORY CHECKBOXES
                    Try
                        ' Category ticks come from the store by make code, not from the selected
                        ' row, because that row carries a single CategoryId while a make can link
                        ' to several.
                        Dim dtMappings As DataTable = DBHelper.ExecuteSettingsAdvanced("MAKE", "GET_CATEGORY_MAPPINGS", New With {.MakeCode = MakeCode})
                        Dim checkedCats = dtMappings.AsEnumerable().Select(Function(r) Convert.ToInt32(r("CategoryId"))).ToList()

                        For Each catItem In CategoriesList
                            catItem.IsSelected = checkedCats.Contains(catItem.CategoryId)
                        Next
                    Catch ex As Exception
                        ' When the lookup fails, every category box is cleared so that no ticks
                        ' from the previous make stay behind.
                        For Each catItem In CategoriesList
                            catItem.IsSelected = False
                        Next
                        MessageBoxHelper.MsgBox("Error loading make categories: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                    End Try
                Else
                    ' Clearing the selection resets the form to a new make: code 0, a blank name,
                    ' only GENERAL ticked and no categories.
                    MakeCode = 0
                    MakeName = ""
                    For Each grItem In GroupNamesList
                        grItem.IsSelected = (grItem.Name = "GENERAL")
                    Next
                    For Each catItem In CategoriesList
                        catItem.IsSelected = False
                    Next
                End If
                OnPropertyChanged("IsCategorySelected")
            End If
        End Set
    End Property

    Public ReadOnly Property IsCategorySelected As Boolean
        Get
            Return True
        End Get
    End Property

    Private _makeCode As Integer
    Public Property MakeCode As Integer
        Get
            Return _makeCode
        End Get
        Set(value As Integer)
            Me.SetProperty(_makeCode, value, "MakeCode")
        End Set
    End Property

    Private _makeName As String = ""
    Public Property MakeName As String
        Get
            Return _makeName
        End Get
        Set(value As String)
            ' Names are kept uppercase and Nothing becomes empty, so typing "polki" stores
            ' "POLKI".
            Me.SetProperty(_makeName, If(value IsNot Nothing, value.ToUpper(), ""), "MakeName")
        End Set
    End Property

    Private _groupNamesList As ObservableCollection(Of SelectableGroupName)
    Public Property GroupNamesList As ObservableCollection(Of SelectableGroupName)
        Get
            Return _groupNamesList
        End Get
        Set(value As ObservableCollection(Of SelectableGroupName))
            Me.SetProperty(_groupNamesList, value, "GroupNamesList")
        End Set
    End Property

    Public Property SaveMakeCommand As RelayCommand
    Public Property DeleteMakeCommand As RelayCommand
    Public Property ClearMakeCommand As RelayCommand
    Public Property ClearSearchCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand

    Public Sub New()
        ' These are the eight fixed group tags. Only GENERAL starts ticked, which matches the
        ' default used when a row has no group.
        GroupNamesList = New ObservableCollection(Of SelectableGroupName) From {
            New SelectableGroupName With {.Name = "GENERAL", .IsSelected = True},
            New SelectableGroupName With {.Name = "SPECIAL", .IsSelected = False},
            New SelectableGroupName With {.Name = "PRECIOUS", .IsSelected = False},
            New SelectableGroupName With {.Name = "UNCUT", .IsSelected = False},
            New SelectableGroupName With {.Name = "DIAMOND", .IsSelected = False},
            New SelectableGroupName With {.Name = "POLKI", .IsSelected = False},
            New SelectableGroupName With {.Name = "STD GOLD", .IsSelected = False},
            New SelectableGroupName With {.Name = "STD SILVER", .IsSelected = False}
        }
        CategoriesList = New ObservableCollection(Of SelectableCategoryForMake)()
        SaveMakeCommand = New RelayCommand(Sub() ExecuteMakeOperation("SAVE"), Nothing)
        ' Delete is enabled only while a row is selected. Save is always enabled and does its
        ' checks inside ExecuteMakeOperation.
        DeleteMakeCommand = New RelayCommand(Sub() ExecuteMakeOperation("DELETE"), Function() SelectedMake IsNot Nothing)
        ClearMakeCommand = New RelayCommand(AddressOf ClearMake, Nothing)
        ClearSearchCommand = New RelayCommand(Sub() SearchText = "", Nothing)
        RefreshCommand = New RelayCommand(Sub() LoadData(), Nothing)
        ' Runs last, so the lists and commands it uses already exist.
        LoadData()
    End Sub

    Private Sub LoadData()
        Try
            Dim dtCats As DataTable = DBHelper.ExecuteSettingsAdvanced("MAKE", "GET_CATEGORIES", Nothing)
            ' The collection is cleared in place rather than replaced, so bindings keep the same
            ' instance.
            CategoriesList.Clear()
            For Each row As DataRow In dtCats.Rows
                CategoriesList.Add(New SelectableCategoryForMake() With {
                    .CategoryId = Convert.ToInt32(row("CategoryId")),
                    .CategoryName = row("CategoryName").ToString(),
                    .IsSelected = False
                })
            Next

            LoadMakesForCategory()
            ' Reset after the reload, so the checkbox reset works on the freshly built category
            ' list.
            SelectedMake = Nothing
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading categories: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub LoadMakesForCategory()
        Try
            Dim dt As DataTable = DBHelper.ExecuteSettingsAdvanced("MAKE", "SELECT", Nothing)
            ' A fresh view starts with no RowFilter, so ApplyFilter applies the current search to
            ' it again.
            MakesList = dt.DefaultView
            ApplyFilter()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading makes: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub ApplyFilter()
        If MakesList Is Nothing Then Return
        Try
            If String.IsNullOrWhiteSpace(SearchText) Then
                MakesList.RowFilter = ""
            Else
                ' Single quotes are doubled, and [, ], * and % are wrapped in brackets so they
                ' match literally in LIKE. Example: O'NEIL becomes O''NEIL and 50% becomes 50[%].
                Dim filterText As String = System.Text.RegularExpressions.Regex.Replace(SearchText.Trim().Replace("'", "''"), "[\[\]*%]", "[$0]")
                Dim searchCode As Integer
                ' A number also matches the code exactly, so searching 105 shows make 105 plus
                ' every make whose name or groups contain 105.
                If Integer.TryParse(filterText, searchCode) Then
                    MakesList.RowFilter = $"MakeCode = {searchCode} OR MakeName LIKE '%{filterText}%' OR GroupName LIKE '%{filterText}%'"
                Else
                    MakesList.RowFilter = $"MakeName LIKE '%{filterText}%' OR GroupName LIKE '%{filterText}%'"
                End If
            End If
            UpdateRecordCount()
        Catch ex As Exception
            ' If the expression is rejected, the view falls back to showing all rows.
            MakesList.RowFilter = ""
            UpdateRecordCount()
        End Try
    End Sub

    Private Sub UpdateRecordCount()
        ' DataView.Count counts only the rows that pass the filter, giving labels such as 0 Makes,
        ' 1 Make or 12 Makes.
        Dim count As Integer = If(MakesList IsNot Nothing, MakesList.Count, 0)
        RecordCountText = If(count = 1, "1 Make", $"{count} Makes")
    End Sub

    Private Sub ClearMake()
        ' The explicit resets below also cover the case where nothing was selected, when the
        ' setter skips its own reset.
        SelectedMake = Nothing
        MakeCode = 0
        MakeName = ""
        For Each grItem In GroupNamesList
            grItem.IsSelected = (grItem.Name = "GENERAL")
        Next
        For Each catItem In CategoriesList
            catItem.IsSelected = False
        Next
    End Sub

    Private Sub ExecuteMakeOperation(opMode As String)
        If opMode = "SAVE" Then
            ' Code 0 is what a cleared form holds, so a make must be given a positive code before
            ' it can be saved.
            If MakeCode <= 0 OrElse String.IsNullOrWhiteSpace(MakeName) Then
                MessageBoxHelper.MsgBox("Please enter a valid Make Code and Make Name.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            Dim selectedCategoryIds As New List(Of Integer)()
            For Each catItem In CategoriesList
                If catItem.IsSelected Then selectedCategoryIds.Add(catItem.CategoryId)
            Next

            If selectedCategoryIds.Count = 0 Then
                MessageBoxHelper.MsgBox("Please select at least one Category.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            Dim selectedGroups As New List(Of String)()
            For Each grItem In GroupNamesList
                If grItem.IsSelected Then selectedGroups.Add(grItem.Name)
            Next

            ' Tags are joined with a bare comma, e.g. GENERAL,DIAMOND, the format the SelectedMake
            ' setter splits and trims. With nothing ticked, GENERAL is stored.
            Dim finalGroupNames As String = String.Join(",", selectedGroups)
            If String.IsNullOrEmpty(finalGroupNames) Then finalGroupNames = "GENERAL"

            Try
                ' Saving replaces the whole make. The rows of the unticked categories are deleted,
                ' then one row is written (or updated) per ticked category with the same name and
                ' group string, so a refused write loses none of the make's ticked rows.
                ' Example: 3 categories give 3 rows.
                For Each catItem In CategoriesList.Where(Function(c) Not c.IsSelected)
                    DBHelper.ExecuteSettingsAdvancedNonQuery("MAKE", "DELETE", New With {.MakeCode = MakeCode, .CategoryId = catItem.CategoryId})
                Next
                For Each cId In selectedCategoryIds
                    DBHelper.ExecuteSettingsAdvancedNonQuery("MAKE", "SAVE", New With {.MakeCode = MakeCode, .CategoryId = cId, .MakeName = MakeName.Trim().ToUpper(), .GroupName = finalGroupNames})
                Next
                ' The reload comes before ClearMake, so the list shows the written rows before the
                ' form empties.
                LoadMakesForCategory()
                ClearMake()
                MessageBoxHelper.MsgBox("Make details saved successfully!", MsgBoxStyle.Information, "Success")
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error saving make details: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try

        ElseIf opMode = "DELETE" AndAlso SelectedMake IsNot Nothing Then
            ' The selected row is one make-category link. Only that category's row is removed, and
            ' the make stays under its other categories.
            Dim delName As String = SelectedMake("MakeName").ToString()
            Dim delCat As String = SelectedMake("CategoryName").ToString()
            Dim delCatId As Integer = Convert.ToInt32(SelectedMake("CategoryId"))

            ' Nothing is deleted unless the user answers Yes.
            If MessageBoxHelper.MsgBox($"Are you sure you want to delete make code {delName} for category {delCat}?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete") = MsgBoxResult.Yes Then
                Try
                    DBHelper.ExecuteSettingsAdvancedNonQuery("MAKE", "DELETE", New With {.MakeCode = SelectedMake("MakeCode"), .CategoryId = delCatId})
                    LoadMakesForCategory()
                    ClearMake()
                    MessageBoxHelper.MsgBox("Make deleted successfully.", MsgBoxStyle.Information, "Deleted")
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error deleting make: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                End Try
            End If
        End If
    End Sub
End Class

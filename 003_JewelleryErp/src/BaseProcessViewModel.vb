' Backs the base process editing screen. It loads the category master list and all process rows
' through DBHelper, shows a text-filtered DataView of the rows, and copies the selected row into
' editable fields. Choosing a row fills PID, Process, Purity, MinLPer and MaxLPer and ticks the
' matching category checkboxes; clearing the selection resets them. Save and delete send the
' edited fields to the BASE_PROCESS settings calls, then reload everything and clear the form.
' Categories are stored as one comma-separated string: it is built from the ticked items on save
' and split back into ticks when a row is selected.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Text.RegularExpressions
Imports GarsaVia

Public Class BaseProcessViewModel
    Inherits ViewModelBase

    Private _processesList As DataView
    Private _selectedProcess As DataRowView
    ''' <summary>
    ''' Holds every row from the last SELECT. ApplyFilter builds each new view over this table, so
    ''' changing the search text never queries the database, and the total in the count text also
    ''' comes from here.
    ''' </summary>
    Private _allProcessesTable As DataTable

    ' ---------------- SEARCH ----------------------
    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            If SetProperty(_searchText, value, "SearchText") Then
                ApplyFilter()
            End If
        End Set
    End Property

    Private _recordCountText As String = "0 Processes"
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            SetProperty(_recordCountText, value, "RecordCountText")
        End Set
    End Property

    Public Property ClearSearchCommand As RelayCommand


    Public Property ProcessesList As DataView
        Get
            Return _processesList
        End Get
        Set(value As DataView)
            SetProperty(_processesList, value, "ProcessesList")
        End Set
    End Property


    Private _categoriesList As ObservableCollection(Of CategorySelectionItem)
    Public Property CategoriesList As ObservableCollection(Of CategorySelectionItem)
        Get
            Return _categoriesList
        End Get
        Set(value As ObservableCollection(Of CategorySelectionItem))
            SetProperty(_categoriesList, value, "CategoriesList")
        End Set
    End Property

    Public Property SelectedProcess As DataRowView
        Get
            Return _selectedProcess
        End Get
        Set(value As DataRowView)
            ' The row must carry PID, Process, PURITY, MinLPer, MaxLPer and Categories columns,
            ' and the Convert calls need non-null values in them.
            If SetProperty(_selectedProcess, value, "SelectedProcess") Then
                If _selectedProcess IsNot Nothing Then
                    PID = Convert.ToInt32(_selectedProcess("PID"))
                    Process = _selectedProcess("Process").ToString()
                    Purity = _selectedProcess("PURITY").ToString()
                    MinLPer = Convert.ToDecimal(_selectedProcess("MinLPer"))
                    MaxLPer = Convert.ToDecimal(_selectedProcess("MaxLPer"))

                    ' Populate Categories Checkboxes
                    Dim savedCategories As String() = _selectedProcess("Categories").ToString().Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim savedCatList As New List(Of String)
                    For Each c In savedCategories
                        savedCatList.Add(c.Trim().ToUpper())
                    Next

                    ' CategoriesList must already be filled by LoadData. A saved category that is
                    ' not in the master list gets no checkbox, so it is silently dropped on the
                    ' next save.
                    For Each masterCat In CategoriesList
                        masterCat.IsSelected = savedCatList.Contains(masterCat.CategoryName.Trim().ToUpper())
                    Next
                Else
                    ClearForm()
                End If
            End If
        End Set
    End Property


    Private _pid As Integer
    Public Property PID As Integer
        Get
            Return _pid
        End Get
        Set(value As Integer)
            SetProperty(_pid, value, "PID")
        End Set
    End Property

    Private _process As String = ""
    Public Property Process As String
        Get
            Return _process
        End Get
        Set(value As String)
            SetProperty(_process, value, "Process")
        End Set
    End Property

    ''' <summary>
    ''' Holds "NO" or "YES", the same strings offered by PurityOptions and restored by ClearForm,
    ''' and it is sent to SAVE unchanged.
    ''' </summary>
    Private _purity As String = "NO" ' Use string instead of boolean for ComboBox
    Public Property Purity As String
        Get
            Return _purity
        End Get
        Set(value As String)
            SetProperty(_purity, value, "Purity")
        End Set
    End Property

    Private _minLPer As Decimal = 0
    Public Property MinLPer As Decimal
        Get
            Return _minLPer
        End Get
        Set(value As Decimal)
            SetProperty(_minLPer, value, "MinLPer")
        End Set
    End Property

    Private _maxLPer As Decimal = 0
    Public Property MaxLPer As Decimal
        Get
            Return _maxLPer
        End Get
        Set(value As Decimal)
            SetProperty(_maxLPer, value, "MaxLPer")
        End Set
    End Property

    ' --- ComboBox ItemSource for View ---
    Public ReadOnly Property PurityOptions As String()
        Get
            Return New String() {"NO", "YES"}
        End Get
    End Property

    Public Property SaveProcessCommand As RelayCommand
    Public Property DeleteProcessCommand As RelayCommand
    Public Property AddNewCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand

    Public Sub New()
        ' Created once here. LoadData only clears and refills this same instance, so anything
        ' bound to it keeps receiving change notifications.
        CategoriesList = New ObservableCollection(Of CategorySelectionItem)()

        SaveProcessCommand = New RelayCommand(AddressOf SaveProcess, Nothing)
        ' Delete is enabled only while a grid row is selected, because DeleteProcess needs the
        ' row's name and PID.
        DeleteProcessCommand = New RelayCommand(AddressOf DeleteProcess, Function() Me.SelectedProcess IsNot Nothing)
        AddNewCommand = New RelayCommand(AddressOf ClearForm, Nothing)
        RefreshCommand = New RelayCommand(AddressOf LoadData, Nothing)

        ClearSearchCommand = New RelayCommand(Sub() SearchText = "", Nothing)

        ' Loading in the constructor fills the lists, or shows an error box, as soon as the view
        ' model is created.
        LoadData()
    End Sub

    Private Sub LoadData()
        Try
            ' Categories load before processes so the checkbox list exists before any selection is
            ' mapped onto it.
            Dim categoriesTable = DBHelper.ExecuteSettingsAdvanced("BASE_PROCESS", "GET_CATEGORIES", Nothing)
            CategoriesList.Clear()
            For Each row As DataRow In categoriesTable.Rows
                CategoriesList.Add(New CategorySelectionItem(row("CategoryName").ToString(), False))
            Next

            _allProcessesTable = DBHelper.ExecuteSettingsAdvanced("BASE_PROCESS", "SELECT", Nothing)
            ApplyFilter()

            ' Drops a selection that points into the previous table. If a row was selected, the
            ' setter routes to ClearForm.
            SelectedProcess = Nothing
        Catch ex As Exception
            ' A failure is only reported. Collections that were changed before the failing call
            ' keep their new contents.
            MessageBoxHelper.MsgBox("Error loading base process setup: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub


    Private Sub ApplyFilter()
        If _allProcessesTable Is Nothing Then
            ProcessesList = Nothing
            RecordCountText = "0 Processes"
            Return
        End If

        ' Simple DataView filter
        Dim dv As New DataView(_allProcessesTable)
        If Not String.IsNullOrWhiteSpace(_searchText) Then
            ' Single quotes are doubled for the filter's string literal, and [, ], * and % are
            ' wrapped in brackets so LIKE treats them literally. For example, O'Neil becomes
            ' O''Neil and 50% becomes 50[%].
            Dim search = _searchText.Trim().Replace("'", "''")
            search = Regex.Replace(search, "[\[\]*%]", "[$0]")
            ' Matches the text anywhere in the name or in the stored category string, so RING
            ' finds a row whose Categories is "RING, CHAIN".
            dv.RowFilter = $"Process LIKE '%{search}%' OR Categories LIKE '%{search}%'"
        End If
        ProcessesList = dv

        Dim totalCount As Integer = _allProcessesTable.Rows.Count
        Dim displayedCount As Integer = dv.Count
        ' With 12 loaded rows and a search matching 3, the text reads "3 of 12 Processes"; with no
        ' search it reads "12 Processes".
        If String.IsNullOrWhiteSpace(_searchText) Then
            RecordCountText = $"{totalCount} Processes"
        Else
            RecordCountText = $"{displayedCount} of {totalCount} Processes"
        End If
    End Sub

    Private Sub ClearForm()
        ' The setter resets fields only when SetProperty returns True. The explicit resets below
        ' also cover the case where nothing was selected but the fields had been edited.
        SelectedProcess = Nothing
        PID = 0
        Process = ""
        Purity = "NO"
        MinLPer = 0
        MaxLPer = 0
        For Each catItem In CategoriesList
            catItem.IsSelected = False
        Next
    End Sub

    Private Sub SaveProcess()
        ' Both checks stop before any database call: a blank name, or no ticked category, is never
        ' sent.
        If String.IsNullOrWhiteSpace(Process) Then
            MessageBoxHelper.MsgBox("Please enter a Process Name.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        Dim selectedCategories As New List(Of String)
        For Each catItem In CategoriesList
            If catItem.IsSelected Then
                selectedCategories.Add(catItem.CategoryName.Trim())
            End If
        Next

        If selectedCategories.Count = 0 Then
            MessageBoxHelper.MsgBox("Please select at least one Category.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If


        ' Ticked items are joined in master-list order, for example "Ring, Chain", which is the
        ' form the selection code splits back.
        Dim categoriesString As String = String.Join(", ", selectedCategories)

        Try
            ' PID 0 is sent for a new record. The name is stored trimmed and upper-cased, while
            ' the category names keep their master-list casing.
            DBHelper.ExecuteSettingsAdvancedNonQuery("BASE_PROCESS", "SAVE", New With {
                .PID = Me.PID,
                .Categories = categoriesString,
                .Process = Me.Process.Trim().ToUpper(),
                .Purity = Me.Purity,
                .MinLPer = Me.MinLPer,
                .MaxLPer = Me.MaxLPer
            })

            ' PID still holds the value just sent, so it tells a create from an update.
            If PID = 0 Then
                MessageBoxHelper.MsgBox("Base process created successfully!", MsgBoxStyle.Information, "Success")
            Else
                MessageBoxHelper.MsgBox("Base process updated successfully!", MsgBoxStyle.Information, "Success")
            End If

            ' LoadData already resets the selection. ClearForm then also clears the fields and
            ' ticks when nothing was selected before saving.
            LoadData()
            ClearForm()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error saving base process: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub DeleteProcess()
        If SelectedProcess IsNot Nothing Then
            Dim pName = SelectedProcess("Process").ToString()
            Dim result = MessageBoxHelper.MsgBox($"Are you sure you want to delete base process '{pName}'?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete")
            If result = MsgBoxResult.Yes Then
                Try
                    ' Me.PID was copied from the selected row when it was chosen, so it identifies
                    ' the same record named in the prompt.
                    DBHelper.ExecuteSettingsAdvancedNonQuery("BASE_PROCESS", "DELETE", New With {.PID = Me.PID})
                    LoadData()
                    ClearForm()
                    MessageBoxHelper.MsgBox("Base process deleted successfully.", MsgBoxStyle.Information, "Deleted")
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error deleting base process: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' One category checkbox. CategoryName comes from the master list, and IsSelected is set from a
    ''' process's saved categories or by the user, then read back by SaveProcess.
    ''' </summary>
    Public Class CategorySelectionItem
        Inherits ViewModelBase

        Private _categoryName As String = ""
        Public Property CategoryName As String
            Get
                Return _categoryName
            End Get
            Set(value As String)
                SetProperty(_categoryName, value, "CategoryName")
            End Set
        End Property

        Private _isSelected As Boolean = False
        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                SetProperty(_isSelected, value, "IsSelected")
            End Set
        End Property

        Public Sub New(name As String, selected As Boolean)
            ' Assigns the fields directly, bypassing SetProperty during construction.
            _categoryName = name
            _isSelected = selected
        End Sub
    End Class
End Class

' Backs a register master screen. It loads every register into a DataTable, shows the rows through
' that table's DefaultView, and narrows the view with a RowFilter built from the search text and
' the group filter. Picking a grid row copies its columns into the editable properties, while
' ClearForm resets those properties to defaults and suggests the next sort order. Save and delete
' pass the form values or the selected row to DBHelper.ExecuteSettingsAdvanced under
' REGISTER_MASTER and read a Status/Message row from the result. Each successful save or delete
' calls LoadData, which reapplies the current filter and then clears the form.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports GarsaVia

Partial Public Class RegisterMasterViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' The DefaultView of _allRegistersTable; filtering only changes its RowFilter, so the full row
    ''' set stays in the table underneath.
    ''' </summary>
    Private _registersList As DataView
    Private _selectedRegister As DataRowView
    ''' <summary>
    ''' Unfiltered result of the last successful load; ClearForm uses its row count, not the
    ''' filtered view count, to suggest SortOrder.
    ''' </summary>
    Private _allRegistersTable As DataTable

    ' ===== SEARCH =====
    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' Re-filters only when SetProperty returns True, so assigning the same text does not
            ' rebuild the RowFilter.
            If SetProperty(_searchText, value) Then
                ApplyFilter()
            End If
        End Set
    End Property

    ' ===== RECORD COUNT =====
    Private _recordCountText As String = "0 Registers"
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            SetProperty(_recordCountText, value)
        End Set
    End Property

    ' ===== COMMANDS =====
    Public Property ClearSearchCommand As RelayCommand

    ' ===== COMBO BOX LISTS =====
    Public Property RegisterTypesList As ObservableCollection(Of String)
    Public Property CategoriesList As ObservableCollection(Of String)
    Public Property DmodeList As ObservableCollection(Of String)
    Public Property GroupNamesList As ObservableCollection(Of String)
    Public Property GroupFilterList As ObservableCollection(Of String)


    ' ===== GRID BINDING =====
    Public Property RegistersList As DataView
        Get
            Return _registersList
        End Get
        Set(value As DataView)
            SetProperty(_registersList, value)
        End Set
    End Property

    Public Property SelectedRegister As DataRowView
        Get
            Return _selectedRegister
        End Get
        Set(value As DataRowView)
            ' A non-Nothing row copies its values into every form property; assigning Nothing
            ' stores the selection but leaves the form fields as they were.
            If SetProperty(_selectedRegister, value) AndAlso _selectedRegister IsNot Nothing Then
                Try
                    ' Returns defVal when the column is absent, holds DBNull, or reading it
                    ' throws, so a partial or differently shaped row still fills the form.
                    Dim GetValue = Function(colName As String, defVal As Object) As Object
                                       Try
                                           If _selectedRegister.Row.Table.Columns.Contains(colName) Then
                                               If Not IsDBNull(_selectedRegister(colName)) Then
                                                   Return _selectedRegister(colName)
                                               End If
                                           End If
                                       Catch
                                       End Try
                                       Return defVal
                                   End Function

                    ' The inner call runs first and becomes the fallback: a "RegisterID" column
                    ' wins, otherwise "RegisterId", otherwise 0.
                    Dim regId = GetValue("RegisterID", GetValue("RegisterId", 0))
                    ' A failed conversion here or below jumps to the outer Catch, so the
                    ' properties after that point keep their earlier values.
                    RegisterId = If(regId IsNot Nothing, Convert.ToInt32(regId), 0)
                    ' The RegisterCode setter upper-cases the value as well, so a stored "gd01 "
                    ' is shown as "GD01".
                    RegisterCode = GetValue("RegisterCode", "").ToString().Trim()
                    RegisterName = GetValue("RegisterName", "").ToString().Trim()
                    ' These fallbacks match the defaults ClearForm sets, so a missing column looks
                    ' the same as a new record.
                    GroupName = GetValue("GroupName", "JEWELLERY").ToString().Trim()
                    RegisterType = GetValue("RegisterType", "STOCK").ToString().Trim()
                    Category = GetValue("Category", "GOLD").ToString().Trim()
                    Dim sortVal = GetValue("SortOrder", 0)
                    SortOrder = If(sortVal IsNot Nothing, Convert.ToInt32(sortVal), 0)
                    Dim ansVal = GetValue("AllowNegativeStock", False)
                    AllowNegativeStock = If(ansVal IsNot Nothing, Convert.ToBoolean(ansVal), False)
                    Dim isSysVal = GetValue("IsSystemRegister", False)
                    IsSystemRegister = If(isSysVal IsNot Nothing, Convert.ToBoolean(isSysVal), False)
                    Dim isActVal = GetValue("IsActive", True)
                    IsActive = If(isActVal IsNot Nothing, Convert.ToBoolean(isActVal), True)
                    Dmode = GetValue("Dmode", "NO").ToString().Trim()
                    Remarks = GetValue("Remarks", "").ToString().Trim()
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property

    ' ===== PROPERTIES =====
    Private _registerId As Integer = 0
    Public Property RegisterId As Integer
        Get
            Return _registerId
        End Get
        Set(value As Integer)
            SetProperty(_registerId, value)
        End Set
    End Property

    Private _registerCode As String = ""
    Public Property RegisterCode As String
        Get
            Return _registerCode
        End Get
        Set(value As String)
            ' Code is upper-cased and trimmed on every assignment, so whitespace-only input
            ' becomes "" and fails the check in SaveRegister.
            SetProperty(_registerCode, If(value IsNot Nothing, value.ToUpper().Trim(), ""))
        End Set
    End Property

    Private _registerName As String = ""
    Public Property RegisterName As String
        Get
            Return _registerName
        End Get
        Set(value As String)
            ' Name is upper-cased but not trimmed here, so typed spaces stay until SaveRegister
            ' trims them.
            SetProperty(_registerName, If(value IsNot Nothing, value.ToUpper(), ""))
        End Set
    End Property

    Private _groupName As String = "JEWELLERY"
    Public Property GroupName As String
        Get
            Return _groupName
        End Get
        Set(value As String)
            ' Nothing falls back to "JEWELLERY", the same default ClearForm uses.
            SetProperty(_groupName, If(value IsNot Nothing, value.ToUpper().Trim(), "JEWELLERY"))
        End Set
    End Property

    ''' <summary>
    ''' "-- ALL GROUPS --" must match the first entry of GroupFilterList and the text ApplyFilter
    ''' checks; ApplyFilter reads it as no group restriction.
    ''' </summary>
    Private _selectedGroupFilter As String = "-- ALL GROUPS --"
    Public Property SelectedGroupFilter As String
        Get
            Return _selectedGroupFilter
        End Get
        Set(value As String)
            If SetProperty(_selectedGroupFilter, value) Then
                ApplyFilter()
            End If
        End Set
    End Property

    Private _registerType As String = "STOCK"
    Public Property RegisterType As String
        Get
            Return _registerType
        End Get
        Set(value As String)
            SetProperty(_registerType, value)
        End Set
    End Property

    Private _category As String = "GOLD"
    Public Property Category As String
        Get
            Return _category
        End Get
        Set(value As String)
            SetProperty(_category, value)
        End Set
    End Property

    ''' <summary>
    ''' ClearForm runs during construction and replaces this 10 with a value based on the loaded row
    ''' count.
    ''' </summary>
    Private _sortOrder As Integer = 10
    Public Property SortOrder As Integer
        Get
            Return _sortOrder
        End Get
        Set(value As Integer)
            SetProperty(_sortOrder, value)
        End Set
    End Property

    Private _allowNegativeStock As Boolean = False
    Public Property AllowNegativeStock As Boolean
        Get
            Return _allowNegativeStock
        End Get
        Set(value As Boolean)
            SetProperty(_allowNegativeStock, value)
        End Set
    End Property

    Private _isSystemRegister As Boolean = False
    Public Property IsSystemRegister As Boolean
        Get
            Return _isSystemRegister
        End Get
        Set(value As Boolean)
            SetProperty(_isSystemRegister, value)
        End Set
    End Property

    Private _isActive As Boolean = True
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            SetProperty(_isActive, value)
        End Set
    End Property

    Private _dmode As String = "NO"
    Public Property Dmode As String
        Get
            Return _dmode
        End Get
        Set(value As String)
            SetProperty(_dmode, value)
        End Set
    End Property

    Private _remarks As String = ""
    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            SetProperty(_remarks, value)
        End Set
    End Property

    ' ===== COMMANDS =====
    Public Property SaveCommand As RelayCommand
    Public Property DeleteCommand As RelayCommand
    Public Property ClearCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand

    ' ===== CONSTRUCTOR =====
    Public Sub New()
        ' ===== INITIALIZE COMBO BOX LISTS =====
        GroupNamesList = New ObservableCollection(Of String) From {
            "MAIN",
            "JEWELLERY",
            "BULLION",
            "RAW STOCK",
            "OLD SCRAP",
            "INTERNAL PROCESS",
            "STONES & GEMS",
            "ADVANCE & OTHERS"
        }

        ' The group names list with the all-groups entry on top; the two lists need to stay in
        ' step.
        GroupFilterList = New ObservableCollection(Of String) From {
            "-- ALL GROUPS --",
            "MAIN",
            "JEWELLERY",
            "BULLION",
            "RAW STOCK",
            "OLD SCRAP",
            "INTERNAL PROCESS",
            "STONES & GEMS",
            "ADVANCE & OTHERS"
        }
        RegisterTypesList = New ObservableCollection(Of String) From {
            "STOCK",
            "ACCOUNT",
            "OTHER"
        }

        CategoriesList = New ObservableCollection(Of String) From {
            "GOLD",
            "DIAMOND",
            "SILVER",
            "PLATINUM",
            "STANDARD GOLD",
            "STANDARD SILVER",
            "MELTED GOLD",
            "OLD GOLD",
            "OLD DIAMOND",
            "OLD SILVER",
            "OLD PLATINUM",
            "ADVANCE",
            "COPPER",
            "COLOUR STONE",
            "STONES",
            "ALL"
        }

        DmodeList = New ObservableCollection(Of String) From {
            "NO",
            "YES"
        }

        SaveCommand = New RelayCommand(AddressOf SaveRegister)
        ' Delete is only enabled while a grid row is selected, because DeleteRegister reads the id
        ' from that row.
        DeleteCommand = New RelayCommand(AddressOf DeleteRegister, Function() SelectedRegister IsNot Nothing)
        ClearCommand = New RelayCommand(AddressOf ClearForm)
        RefreshCommand = New RelayCommand(AddressOf LoadData)
        ClearSearchCommand = New RelayCommand(Sub() Me.SearchText = "")
        ' The constructor queries the database at once; a load error is shown as a message box
        ' rather than thrown.
        LoadData()
    End Sub

    ' ===== LOAD DATA =====
    Public Sub LoadData()
        Try
            ' If the call returns Nothing, the previous view and filter stay as they were, but the
            ' form is still cleared.
            _allRegistersTable = DBHelper.ExecuteSettingsAdvanced("REGISTER_MASTER", "SELECT", Nothing)
            If _allRegistersTable IsNot Nothing Then
                RegistersList = _allRegistersTable.DefaultView
                ' Reapplies the current search and group filter to the new view, so a refresh
                ' keeps what the user had narrowed to.
                ApplyFilter()
            End If
            ClearForm()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading registers: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ' ===== APPLY FILTER =====
    Private Sub ApplyFilter()
        ' Guards calls from the SearchText or SelectedGroupFilter setters that arrive before the
        ' first load.
        If RegistersList Is Nothing Then Return

        Try
            Dim filterParts As New List(Of String)()

            ' Add group filter if selected
            If Not String.IsNullOrWhiteSpace(SelectedGroupFilter) AndAlso SelectedGroupFilter <> "-- ALL GROUPS --" Then
                ' Single quotes are doubled for the DataView expression syntax, e.g. O'NEIL
                ' becomes O''NEIL.
                Dim groupNameValue As String = SelectedGroupFilter.Trim().Replace("'", "''")
                filterParts.Add(String.Format("GroupName = '{0}'", groupNameValue))
            End If

            ' Add search filter if provided
            If Not String.IsNullOrWhiteSpace(SearchText) Then
                ' Besides doubling quotes, LIKE wildcards are bracketed so they match literally:
                ' "AB%1" becomes "AB[%]1" and "*" becomes "[*]".
                Dim searchValue As String = SearchText.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
                ' One term is matched against five columns with OR; with group BULLION and search
                ' "ring" the filter is "GroupName = 'BULLION' AND (RegisterCode LIKE '%ring%' OR
                ' ...)".
                filterParts.Add(String.Format("(RegisterCode LIKE '%{0}%' OR RegisterName LIKE '%{0}%' OR GroupName LIKE '%{0}%' OR Category LIKE '%{0}%' OR RegisterType LIKE '%{0}%')", searchValue))
            End If

            ' Apply combined filter
            RegistersList.RowFilter = If(filterParts.Count > 0, String.Join(" AND ", filterParts), "")
            UpdateRecordCount()
        Catch ex As Exception
            ' If the expression is rejected, for example because a named column is absent from the
            ' table, the filter is dropped and all rows are shown.
            RegistersList.RowFilter = ""
            UpdateRecordCount()
        End Try
    End Sub

    ' ===== UPDATE RECORD COUNT =====
    Private Sub UpdateRecordCount()
        ' Count reflects the filtered view: 1 gives "1 Register", 0 or 5 give "0 Registers" or "5
        ' Registers".
        Dim count = If(RegistersList IsNot Nothing, RegistersList.Count, 0)
        RecordCountText = If(count = 1, "1 Register", $"{count} Registers")
    End Sub


    ' ===== CLEAR FORM =====
    Public Sub ClearForm()
        ' Clears the grid selection through the backing field and raises the change manually, so
        ' the SelectedRegister setter is not run.
        _selectedRegister = Nothing
        OnPropertyChanged(NameOf(SelectedRegister))

        RegisterId = 0
        RegisterCode = ""
        RegisterName = ""
        GroupName = "JEWELLERY"
        RegisterType = "STOCK"
        Category = "GOLD"
        ' Suggests the next slot in steps of ten: 7 loaded rows give (7 + 1) * 10 = 80, and no
        ' table or no rows gives 10.
        SortOrder = If(_allRegistersTable IsNot Nothing AndAlso _allRegistersTable.Rows.Count > 0, (_allRegistersTable.Rows.Count + 1) * 10, 10)
        AllowNegativeStock = False
        IsSystemRegister = False
        IsActive = True
        Dmode = "NO"
        Remarks = ""
    End Sub

    ' ===== SAVE (INSERT/UPDATE) =====
    Private Sub SaveRegister()
        ' The setters already trim code, so blank input arrives here as "" and stops before any
        ' database call.
        If String.IsNullOrWhiteSpace(RegisterCode) Then
            MessageBoxHelper.MsgBox("Please enter Register Code.", MsgBoxStyle.Exclamation, "Validation")
            Return
        End If

        If String.IsNullOrWhiteSpace(RegisterName) Then
            MessageBoxHelper.MsgBox("Please enter Register Name.", MsgBoxStyle.Exclamation, "Validation")
            Return
        End If

        ' RegisterId is 0 after ClearForm and the row's id after a selection, and the same SAVE
        ' action receives both; booleans go as 1 or 0.
        Try
            ' Build update values (exactly 12 fields as expected by the SP call)
            Dim UpdateTuple = New With {
                .RegisterID = RegisterId,
                .RegisterCode = RegisterCode.Trim().ToUpper(),
                .RegisterName = RegisterName.Trim().ToUpper(),
                .GroupName = GroupName.Trim().ToUpper(),
                .RegisterType = RegisterType,
                .Category = Category,
                .SortOrder = SortOrder,
                .AllowNegativeStock = If(AllowNegativeStock, 1, 0),
                .IsSystemRegister = If(IsSystemRegister, 1, 0),
                .IsActive = If(IsActive, 1, 0),
                .Dmode = Dmode,
                .Remarks = Remarks
            }

            ' Pass ONLY the update values as the third argument
            Dim dt = DBHelper.ExecuteSettingsAdvanced("REGISTER_MASTER", "SAVE", UpdateTuple)

            ' An empty or Nothing result counts as success; otherwise the first row's Status must
            ' equal SUCCESS, ignoring case.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                If dt.Rows(0)("Status").ToString().Equals("SUCCESS", StringComparison.OrdinalIgnoreCase) Then
                    MessageBoxHelper.MsgBox("Register saved successfully.", MsgBoxStyle.Information, "Success")
                    LoadData()
                Else
                    ' The Message column is optional; without it a fixed failure text is shown.
                    Dim msg = If(dt.Columns.Contains("Message"), dt.Rows(0)("Message").ToString(), "Failed to save register.")
                    MessageBoxHelper.MsgBox(msg, MsgBoxStyle.Critical, "Error")
                End If
            Else
                MessageBoxHelper.MsgBox("Register saved successfully.", MsgBoxStyle.Information, "Success")
                LoadData()
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error saving register: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ' ===== DELETE =====
    Private Sub DeleteRegister()
        If SelectedRegister IsNot Nothing Then
            ' Name and id come from the selected grid row, not the form fields, so unsaved edits
            ' do not change which register is deleted.
            Dim regName As String = If(IsDBNull(SelectedRegister("RegisterName")), "", SelectedRegister("RegisterName").ToString().Trim())
            Dim regId As Integer = Convert.ToInt32(SelectedRegister("RegisterID"))

            ' Only a Yes answer reaches the database; any other answer leaves everything
            ' unchanged.
            If MessageBoxHelper.MsgBox($"Are you sure you want to delete Register '{regName}'?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete") = MsgBoxResult.Yes Then

                Try

                    Dim DeleteTuple = New With {.RegisterID = regId, .RegisterName = regName}
                    Dim dt = DBHelper.ExecuteSettingsAdvanced("REGISTER_MASTER", "DELETE", DeleteTuple)

                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        ' Same Status/Message result handling as SaveRegister, but a refusal is
                        ' shown as a warning with the Cannot Delete title.
                        If dt.Rows(0)("Status").ToString().Equals("SUCCESS", StringComparison.OrdinalIgnoreCase) Then
                            MessageBoxHelper.MsgBox("Register deleted successfully.", MsgBoxStyle.Information, "Deleted")
                            LoadData()
                        Else
                            Dim msg = If(dt.Columns.Contains("Message"), dt.Rows(0)("Message").ToString(), "Failed to delete register.")
                            MessageBoxHelper.MsgBox(msg, MsgBoxStyle.Exclamation, "Cannot Delete")
                        End If
                    Else
                        MessageBoxHelper.MsgBox("Register deleted successfully.", MsgBoxStyle.Information, "Deleted")
                        LoadData()
                    End If
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error deleting register: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                End Try
            End If
        End If
    End Sub


End Class

' Manages barcode number ranges per branch and terminal. LoadData fetches the branch list and all
' series rows through DBHelper's "BAR_SERIES" operations, and ApplyFilter narrows the cached table
' into the bound DataView by the search text. Choosing a row copies its columns into the editable
' form fields. SaveSeries validates the fields, asks whether the branch and terminal pair is
' already used, saves and reloads; DeleteSeries confirms and removes by SeriesId. Each successful
' save or delete calls LoadData, which also clears the form.
Imports System.Data
Imports System.Text.RegularExpressions
Imports GarsaVia

Public Class BarcodeSeriesViewModel
    Inherits ViewModelBase

    ' Private field to store all data from database
    Private _allSeriesTable As DataTable

    ' Search functionality
    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            If Me.SetProperty(_searchText, value, NameOf(SearchText)) Then
                ' Every change to the search text re-filters the cached table in memory; the
                ' database is not queried again.
                ApplyFilter()
            End If
        End Set
    End Property

    ''' <summary>
    ''' ApplyFilter sets this to "N Series", or to "N of M Series" while a search is active.
    ''' </summary>
    Private _recordCountText As String = "0 Series"
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            Me.SetProperty(_recordCountText, value, NameOf(RecordCountText))
        End Set
    End Property

    ' ClearSearchCommand
    Private _clearSearchCommand As RelayCommand
    Public Property ClearSearchCommand As RelayCommand
        Get
            Return _clearSearchCommand
        End Get
        Set(value As RelayCommand)
            _clearSearchCommand = value
        End Set
    End Property

    Private _seriesList As DataView
    Public Property SeriesList As DataView
        Get
            Return _seriesList
        End Get
        Set(value As DataView)
            Me.SetProperty(_seriesList, value, NameOf(SeriesList))
        End Set
    End Property

    Private _branchesList As DataView
    Public Property BranchesList As DataView
        Get
            Return _branchesList
        End Get
        Set(value As DataView)
            Me.SetProperty(_branchesList, value, NameOf(BranchesList))
        End Set
    End Property

    Private _selectedBranchId As Integer
    Public Property SelectedBranchId As Integer
        Get
            Return _selectedBranchId
        End Get
        Set(value As Integer)
            Me.SetProperty(_selectedBranchId, value, NameOf(SelectedBranchId))
        End Set
    End Property

    Private _selectedSeries As DataRowView
    Public Property SelectedSeries As DataRowView
        Get
            Return _selectedSeries
        End Get
        Set(value As DataRowView)
            If Me.SetProperty(_selectedSeries, value, NameOf(SelectedSeries)) Then
                ' Copies the chosen row into the form fields. Clearing the selection resets them
                ' to new-entry defaults.
                If _selectedSeries IsNot Nothing Then
                    SeriesId = Convert.ToInt32(_selectedSeries("SeriesId"))
                    SelectedBranchId = Convert.ToInt32(_selectedSeries("BranchId"))
                    TerNo = Convert.ToInt32(_selectedSeries("TerNo"))
                    StNo = Convert.ToInt64(_selectedSeries("StNo"))
                    EdNo = Convert.ToInt64(_selectedSeries("EdNo"))
                    IsActive = Convert.ToBoolean(_selectedSeries("IsActive"))
                Else
                    ClearFormFields()
                End If
            End If
        End Set
    End Property

    ' Form fields
    Private _seriesId As Integer
    Public Property SeriesId As Integer
        Get
            Return _seriesId
        End Get
        Set(value As Integer)
            Me.SetProperty(_seriesId, value, NameOf(SeriesId))
        End Set
    End Property

    ''' <summary>
    ''' The default of 1 matches what ClearFormFields restores and passes the TerNo &gt; 0 check in
    ''' SaveSeries.
    ''' </summary>
    Private _terNo As Integer = 1
    Public Property TerNo As Integer
        Get
            Return _terNo
        End Get
        Set(value As Integer)
            Me.SetProperty(_terNo, value, NameOf(TerNo))
        End Set
    End Property

    Private _stNo As Long = 0
    Public Property StNo As Long
        Get
            Return _stNo
        End Get
        Set(value As Long)
            Me.SetProperty(_stNo, value, NameOf(StNo))
        End Set
    End Property

    Private _edNo As Long = 0
    Public Property EdNo As Long
        Get
            Return _edNo
        End Get
        Set(value As Long)
            Me.SetProperty(_edNo, value, NameOf(EdNo))
        End Set
    End Property

    Private _isActive As Boolean = True
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isActive, value, NameOf(IsActive))
        End Set
    End Property

    Private _saveCommand As RelayCommand
    Public Property SaveCommand As RelayCommand
        Get
            Return _saveCommand
        End Get
        Set(value As RelayCommand)
            _saveCommand = value
        End Set
    End Property

    Private _deleteCommand As RelayCommand
    Public Property DeleteCommand As RelayCommand
        Get
            Return _deleteCommand
        End Get
        Set(value As RelayCommand)
            _deleteCommand = value
        End Set
    End Property

    Private _clearCommand As RelayCommand
    Public Property ClearCommand As RelayCommand
        Get
            Return _clearCommand
        End Get
        Set(value As RelayCommand)
            _clearCommand = value
        End Set
    End Property

    Private _refreshCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand
        Get
            Return _refreshCommand
        End Get
        Set(value As RelayCommand)
            _refreshCommand = value
        End Set
    End Property

    Public Sub New()
        SaveCommand = New RelayCommand(AddressOf SaveSeries, Nothing)
        ' Delete is enabled only while a row is selected; DeleteSeries still checks again before
        ' using it.
        DeleteCommand = New RelayCommand(AddressOf DeleteSeries, Function() SelectedSeries IsNot Nothing)
        ClearCommand = New RelayCommand(AddressOf ClearForm, Nothing)
        ' Refresh reloads both branches and series and resets the form.
        RefreshCommand = New RelayCommand(AddressOf LoadData, Nothing)

        ClearSearchCommand = New RelayCommand(
            Sub()
                SearchText = ""
            End Sub, Nothing)

        ' Data loads during construction, so a database error shows as a message box when the view
        ' model is created.
        LoadData()
    End Sub

    Private Sub LoadData()
        Try
            ' Load branches
            Dim dtBranches = DBHelper.ExecuteSettingsAdvanced("BAR_SERIES", "GET_BRANCHES", Nothing)
            ' If loading branches throws, the series table and the form are left as they were and
            ' only the error message is shown.
            BranchesList = dtBranches.DefaultView

            ' Load barcode series
            _allSeriesTable = DBHelper.ExecuteSettingsAdvanced("BAR_SERIES", "SELECT", Nothing)
            ApplyFilter()

            ClearForm()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading barcode series configuration: " & ex.Message, vbCritical, "Database Error")
        End Try
    End Sub

    Private Sub ApplyFilter()
        ' Before any successful load there is no table, so the grid is emptied and the count shows
        ' zero.
        If _allSeriesTable Is Nothing Then
            SeriesList = Nothing
            RecordCountText = "0 Series"
            Return
        End If

        ' A fresh view is built each time, so no earlier filter carries over.
        Dim dv As New DataView(_allSeriesTable)

        If Not String.IsNullOrWhiteSpace(_searchText) Then
            ' Quotes are doubled for the filter literal, and [, ], % and * are wrapped in brackets
            ' so LIKE matches them literally; for example, 50% becomes 50[%].
            Dim filterText As String = Regex.Replace(_searchText.Trim().Replace("'", "''"), "[\[\]%*]", "[$0]")
            ' Numeric columns are converted to text so that LIKE can match part of a number, such
            ' as 100 inside a start number of 10050.
            dv.RowFilter =
                $"BranchName LIKE '%{filterText}%' OR " &
                $"Convert(TerNo, 'System.String') LIKE '%{filterText}%' OR " &
                $"Convert(StNo, 'System.String') LIKE '%{filterText}%' OR " &
                $"Convert(EdNo, 'System.String') LIKE '%{filterText}%'"
        End If

        SeriesList = dv

        Dim total = _allSeriesTable.Rows.Count
        Dim visible = dv.Count
        If String.IsNullOrWhiteSpace(_searchText) Then
            RecordCountText = $"{total} Series"
        Else
            ' For example, 3 matching rows out of 12 shows "3 of 12 Series".
            RecordCountText = $"{visible} of {total} Series"
        End If
    End Sub

    Private Sub ClearForm()
        ' The setter clears the fields only when the selection actually changes, so
        ' ClearFormFields is called again to cover the case where nothing was selected.
        SelectedSeries = Nothing
        ClearFormFields()
    End Sub

    Private Sub ClearFormFields()
        ' SeriesId 0 marks a new record; SaveSeries sends it as is and uses it to choose between
        ' the saved and updated messages.
        SeriesId = 0
        SelectedBranchId = 0
        TerNo = 1
        StNo = 0
        EdNo = 0
        IsActive = True
    End Sub

    Private Sub SaveSeries()
        ' Validation
        If SelectedBranchId <= 0 Then
            MessageBoxHelper.MsgBox("Please select a branch.", vbExclamation, "Validation Error")
            Return
        End If

        If TerNo <= 0 Then
            MessageBoxHelper.MsgBox("Please enter a valid terminal number.", vbExclamation, "Validation Error")
            Return
        End If

        ' A range may be a single number: 1000 to 1000 passes, while 1000 to 999 is rejected.
        If StNo < 0 OrElse EdNo < 0 OrElse StNo > EdNo Then
            MessageBoxHelper.MsgBox("Please enter valid start and end numbers (Start number must be less than or equal to End number).", vbExclamation, "Validation Error")
            Return
        End If

        Try
            ' Check for duplicates (same branch + terminal combination)
            Dim exists = DBHelper.ExecuteSettingsAdvanced("BAR_SERIES", "CHECK_EXISTS", New With {
                .BranchId = SelectedBranchId,
                .TerNo = TerNo,
                .SeriesId = SeriesId
            })

            ' SeriesId is sent with the branch and terminal. An empty result counts as zero, and
            ' any positive CountVal stops the save.
            Dim cnt = 0
            If exists.Rows.Count > 0 Then
                cnt = Convert.ToInt32(exists.Rows(0)("CountVal"))
            End If

            If cnt > 0 Then
                MessageBoxHelper.MsgBox("A series configuration already exists for this Branch and Terminal combination.", vbExclamation, "Duplicate Configuration")
                Return
            End If

            ' Execute save
            DBHelper.ExecuteSettingsAdvancedNonQuery("BAR_SERIES", "SAVE", New With {
                .SeriesId = SeriesId,
                .BranchId = SelectedBranchId,
                .TerNo = TerNo,
                .StNo = StNo,
                .EdNo = EdNo,
                .IsActive = If(IsActive, 1, 0)
            })

            ' A positive SeriesId means an existing row was edited, so the message says updated
            ' rather than saved.
            If SeriesId > 0 Then
                MessageBoxHelper.MsgBox("Barcode series updated successfully!", vbInformation, "Success")
            Else
                MessageBoxHelper.MsgBox("Barcode series saved successfully!", vbInformation, "Success")
            End If

            ' Reloading refreshes the grid from the database and clears the selection and the
            ' form.
            LoadData()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error saving barcode series: " & ex.Message, vbCritical, "Database Error")
        End Try
    End Sub

    Private Sub DeleteSeries()
        If SelectedSeries Is Nothing Then Return

        ' Branch name and terminal are read from the row only for the confirmation text; the
        ' delete itself uses the SeriesId field copied when the row was selected.
        Dim branchName = SelectedSeries("BranchName").ToString()
        Dim terminalNo = SelectedSeries("TerNo").ToString()

        If MessageBoxHelper.MsgBox($"Are you sure you want to delete the barcode series for Branch '{branchName}' (Terminal {terminalNo})?", vbYesNo Or vbQuestion, "Confirm Delete") = vbYes Then
            Try
                DBHelper.ExecuteSettingsAdvancedNonQuery("BAR_SERIES", "DELETE", New With {
                    .SeriesId = SeriesId
                })
                MessageBoxHelper.MsgBox("Barcode series deleted successfully.", vbInformation, "Deleted")
                ' After deletion the list is reloaded, which also clears the selection and form;
                ' answering No changes nothing.
                LoadData()
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error deleting barcode series: " & ex.Message, vbCritical, "Database Error")
            End Try
        End If
    End Sub

End Class

' Backs the bill purity screen. It loads metals for a picker and all purity rows through the
' BILL_PURITY settings calls, shows a searchable DataView of the rows, and edits one purity at a
' time. Selecting a row copies BPurityId, BPurity and MetalId into the form fields; clearing the
' selection zeroes them. Save and delete send those fields to the database and then reload, and
' LoadData always ends by clearing the form.
Imports System.Data
Imports System.Text.RegularExpressions
Imports GarsaVia

Public Class BillPuritiesViewModel
    Inherits ViewModelBase

    Private _puritiesList As DataView
    Private _selectedPurity As DataRowView
    ''' <summary>
    ''' Every row from the last SELECT. Filtering builds views over it, and the total in the count
    ''' text comes from it.
    ''' </summary>
    Private _allPuritiesTable As DataTable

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

    Private _recordCountText As String = "0 Purities"
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            SetProperty(_recordCountText, value, "RecordCountText")
        End Set
    End Property

    Public Property ClearSearchCommand As RelayCommand

    Private _metalsList As DataView
    Public Property PuritiesList As DataView
        Get
            Return _puritiesList
        End Get
        Set(value As DataView)
            SetProperty(_puritiesList, value, "PuritiesList")
        End Set
    End Property

    Public Property MetalsList As DataView
        Get
            Return _metalsList
        End Get
        Set(value As DataView)
            SetProperty(_metalsList, value, "MetalsList")
        End Set
    End Property

    ''' <summary>
    ''' Zero means no metal is chosen. ClearForm sets it, and SavePurity rejects it.
    ''' </summary>
    Private _selectedMetalId As Integer
    Public Property SelectedMetalId As Integer
        Get
            Return _selectedMetalId
        End Get
        Set(value As Integer)
            SetProperty(_selectedMetalId, value, "SelectedMetalId")
        End Set
    End Property

    Public Property SelectedPurity As DataRowView
        Get
            Return _selectedPurity
        End Get
        Set(value As DataRowView)
            ' When a row is chosen, its BPurityId, BPurity and MetalId columns must be non-null
            ' for the Convert calls. When the selection becomes Nothing, the fields are zeroed
            ' here directly rather than through ClearForm.
            If SetProperty(_selectedPurity, value, "SelectedPurity") Then
                If _selectedPurity IsNot Nothing Then
                    BPurityId = Convert.ToInt32(_selectedPurity("BPurityId"))
                    BPurity = Convert.ToDecimal(_selectedPurity("BPurity"))
                    SelectedMetalId = Convert.ToInt32(_selectedPurity("MetalId"))
                Else
                    BPurityId = 0
                    BPurity = 0
                    SelectedMetalId = 0
                End If
            End If
        End Set
    End Property

    Private _bPurityId As Integer
    Public Property BPurityId As Integer
        Get
            Return _bPurityId
        End Get
        Set(value As Integer)
            SetProperty(_bPurityId, value, "BPurityId")
        End Set
    End Property

    Private _bPurity As Decimal = 0
    Public Property BPurity As Decimal
        Get
            Return _bPurity
        End Get
        Set(value As Decimal)
            SetProperty(_bPurity, value, "BPurity")
        End Set
    End Property

    Public Property SaveCommand As RelayCommand
    Public Property DeleteCommand As RelayCommand
    Public Property ClearCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand

    Public Sub New()
        SaveCommand = New RelayCommand(AddressOf SavePurity, Nothing)
        ' Delete is enabled only while a row is selected, since the prompt reads the row's
        ' BPurity.
        DeleteCommand = New RelayCommand(AddressOf DeletePurity, Function() Me.SelectedPurity IsNot Nothing)
        ClearCommand = New RelayCommand(AddressOf ClearForm, Nothing)
        RefreshCommand = New RelayCommand(AddressOf LoadData, Nothing)

        ClearSearchCommand = New RelayCommand(Sub() SearchText = "", Nothing)

        LoadData()
    End Sub

    Private Sub LoadData()
        Try
            ' Load Metals for ComboBox
            Dim metalsTable = DBHelper.ExecuteSettingsAdvanced("BILL_PURITY", "GET_METALS", Nothing)
            ' Uses the default view of a freshly loaded table, replaced on every load.
            MetalsList = metalsTable.DefaultView

            _allPuritiesTable = DBHelper.ExecuteSettingsAdvanced("BILL_PURITY", "SELECT", Nothing)
            ApplyFilter()

            ' Clearing after the reload drops any selection into the old table and empties the
            ' form, which is what Save and Delete rely on after they call LoadData.
            ClearForm()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading bill purities: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub ApplyFilter()
        If _allPuritiesTable Is Nothing Then
            PuritiesList = Nothing
            RecordCountText = "0 Purities"
            Return
        End If

        Dim dv As New DataView(_allPuritiesTable)
        If Not String.IsNullOrWhiteSpace(_searchText) Then
            ' Quotes are doubled and [, ], * and % are bracketed so the typed text is matched
            ' literally inside the LIKE pattern.
            Dim search = Regex.Replace(_searchText.Trim().Replace("'", "''"), "[\[\]*%]", "[$0]")
            ' BPurity is numeric, so it is converted to text before LIKE. For example, typing 91
            ' matches any row whose purity text contains 91, as well as metal names containing it.
            dv.RowFilter = $"MetalName LIKE '%{search}%' OR Convert(BPurity, 'System.String') LIKE '%{search}%'"
        End If
        PuritiesList = dv

        Dim totalCount As Integer = _allPuritiesTable.Rows.Count
        Dim displayedCount As Integer = dv.Count
        ' With 20 rows and a search matching 4, this shows "4 of 20 Purities".
        If String.IsNullOrWhiteSpace(_searchText) Then
            RecordCountText = $"{totalCount} Purities"
        Else
            RecordCountText = $"{displayedCount} of {totalCount} Purities"
        End If
    End Sub

    Private Sub ClearForm()
        ' The setter zeroes fields only when SetProperty returns True. The explicit resets also
        ' cover edits made while nothing was selected.
        SelectedPurity = Nothing
        BPurityId = 0
        BPurity = 0
        SelectedMetalId = 0
    End Sub

    Private Sub SavePurity()
        ' A zero metal id or a non-positive purity is rejected before any database call.
        If SelectedMetalId <= 0 Then
            MessageBoxHelper.MsgBox("Please select a metal.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If
        If BPurity <= 0 Then
            MessageBoxHelper.MsgBox("Please enter a valid bill purity value.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        Try
            ' BPurityId 0 is sent for a new record, and a positive id is sent for an existing one,
            ' matching the message choice below.
            DBHelper.ExecuteSettingsAdvancedNonQuery("BILL_PURITY", "SAVE", New With {
                .BPurityId = Me.BPurityId,
                .MetalId = Me.SelectedMetalId,
                .BPurity = Me.BPurity
            })

            If BPurityId > 0 Then
                MessageBoxHelper.MsgBox("Bill purity updated successfully!", MsgBoxStyle.Information, "Success")
            Else
                MessageBoxHelper.MsgBox("Bill purity saved successfully!", MsgBoxStyle.Information, "Success")
            End If

            LoadData()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error saving bill purity: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub DeletePurity()
        If SelectedPurity IsNot Nothing Then
            ' The prompt shows the selected row's raw BPurity value, while the DELETE call uses
            ' BPurityId copied from that row.
            If MessageBoxHelper.MsgBox($"Are you sure you want to delete bill purity {SelectedPurity("BPurity")}?",
                               MsgBoxStyle.YesNo Or MsgBoxStyle.Question,
                               "Confirm Delete") = MsgBoxResult.Yes Then

                Try
                    DBHelper.ExecuteSettingsAdvancedNonQuery("BILL_PURITY", "DELETE", New With {.BPurityId = Me.BPurityId})
                    ' The success message is shown before the reload. LoadData then clears the
                    ' form, which removes the selection and so disables Delete.
                    MessageBoxHelper.MsgBox("Bill purity deleted successfully.", MsgBoxStyle.Information, "Deleted")
                    LoadData()
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error deleting bill purity: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                End Try
            End If
        End If
    End Sub
End Class

' Backs the advances settings screen: it loads the advance rows through the stored procedure
' sp_settings_advanced, shows them as a searchable DataView and copies the selected row into
' editable form properties. Saving and deleting send JSON carrying an OpMode value to the same
' procedure, and after a successful write the whole table is reloaded. The loaded table is kept in
' _allAdvancesTable, and each search builds a new filtered view over it instead of querying again.
' The constructor wires the commands and performs the first load straight away.
Imports System.Collections.Generic
Imports System.Data
Imports System.Text.Json
Imports System.Text.RegularExpressions

Partial Public Class AdvancesViewModel
    Inherits ViewModelBase

#Region "Properties - List View"
    Private _advancesList As DataView
    Private _selectedAdvance As DataRowView
    ''' <summary>
    ''' Unfiltered result of the last successful load; ApplyFilter builds each new view from this
    ''' table, and it stays Nothing until a load succeeds.
    ''' </summary>
    Private _allAdvancesTable As DataTable

    Private _searchText As String = ""
    Private _recordCountText As String = "0 Advances"

    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' Filtering runs only when SetProperty reports a change, so each keystroke re-filters
            ' the in-memory table without a database call.
            If SetProperty(_searchText, value) Then
                ApplyFilter()
            End If
        End Set
    End Property

    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            SetProperty(_recordCountText, value)
        End Set
    End Property

    Public Property ClearSearchCommand As RelayCommand

    Public Property AdvancesList As DataView
        Get
            Return _advancesList
        End Get
        Set(value As DataView)
            SetProperty(_advancesList, value)
        End Set
    End Property

    Public Property SelectedAdvance As DataRowView
        Get
            Return _selectedAdvance
        End Get
        Set(value As DataRowView)
            ' Copies the chosen row into the form fields, and the Return keeps ClearForm from
            ' running, so only a cleared selection resets the form. The listed columns must hold
            ' non-null values for these conversions to succeed.
            If SetProperty(_selectedAdvance, value) Then
                If _selectedAdvance IsNot Nothing Then
                    AdvId = Convert.ToInt32(_selectedAdvance("AdvId"))
                    AdvName = _selectedAdvance("AdvName").ToString()
                    AdvType = _selectedAdvance("AdvType").ToString()
                    MinAmount = Convert.ToDecimal(_selectedAdvance("MinAmount"))
                    MinPercent = Convert.ToDecimal(_selectedAdvance("MinPercent"))
                    MaxPercent = Convert.ToDecimal(_selectedAdvance("MaxPercent"))
                    ValidDays = Convert.ToInt32(_selectedAdvance("ValidDays"))
                    IsActive = Convert.ToBoolean(_selectedAdvance("IsActive"))
                    Return
                End If
                ClearForm()
            End If
        End Set
    End Property
#End Region

    Public Sub New()
        SaveAdvanceCommand = New RelayCommand(Sub() ExecuteAdvanceOperation("SAVE"))
        ' Delete is enabled only while a row is selected; Save has no such guard and relies on the
        ' checks in ExecuteAdvanceOperation.
        DeleteAdvanceCommand = New RelayCommand(Sub() ExecuteAdvanceOperation("DELETE"), Function() SelectedAdvance IsNot Nothing)
        AddNewCommand = New RelayCommand(AddressOf ClearForm)
        RefreshCommand = New RelayCommand(Sub() LoadData())
        ClearSearchCommand = New RelayCommand(Sub() SearchText = "")

        ' The first database load happens during construction, so creating the view model already
        ' queries the procedure.
        LoadData()
    End Sub

    ' ============================================================
    ' DATA LOADING & FILTERING
    ' ============================================================
    Private Sub LoadData()
        Try
            ' A read sends only OpMode SELECT, serialised to JSON and passed as the single p_data
            ' parameter.
            Dim jsonData As String = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
            {"OpMode", "SELECT"}
        })
            Dim dicParam As New Dictionary(Of String, Object) From {
            {"p_data", jsonData}
        }
            Dim dsTemp As DataSet = Utilities.Getdata("sp_settings_advanced", dicParam, "S")

            ' A result with no tables becomes an empty table, so ApplyFilter and the count still
            ' work and show 0 Advances.
            If dsTemp.Tables.Count > 0 Then
                _allAdvancesTable = dsTemp.Tables(0)
            Else
                _allAdvancesTable = New DataTable()
            End If

            ApplyFilter()

            ' Selects the first row of the current, possibly filtered, view, but only when nothing
            ' is selected yet; after a reload that follows a save or delete, the current
            ' SelectedAdvance is left as it was.
            If _allAdvancesTable.Rows.Count > 0 AndAlso SelectedAdvance Is Nothing Then
                SelectedAdvance = AdvancesList(0)
            End If

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading advances: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub ApplyFilter()
        ' Covers the case where no load has succeeded yet, for example a search typed after a
        ' failed initial load.
        If _allAdvancesTable Is Nothing Then
            AdvancesList = Nothing
            RecordCountText = "0 Advances"
            Return
        End If

        Dim dv As New DataView(_allAdvancesTable)


        If Not String.IsNullOrWhiteSpace(_searchText) Then
            ' Quotes are doubled for the filter's string literal, and [, ], % and * are wrapped in
            ' brackets so LIKE treats them as plain characters; for example 50% becomes 50[%] and
            ' O'Neil becomes O''Neil.
            Dim cleanPhone As String = Regex.Replace(_searchText.Trim().Replace("'", "''"), "[\[\]%*]", "[$0]")
            dv.RowFilter = $"AdvName LIKE '%{cleanPhone}%' OR AdvType LIKE '%{cleanPhone}%'"
        End If

        AdvancesList = dv

        Dim totalCount As Integer = _allAdvancesTable.Rows.Count
        Dim filteredCount As Integer = dv.Count

        ' Example: with 12 loaded rows and a search matching 3, the text reads 3 of 12 Advances;
        ' with an empty or blank search it reads 12 Advances.
        If String.IsNullOrWhiteSpace(_searchText) Then
            RecordCountText = $"{totalCount} Advances"
        Else
            RecordCountText = $"{filteredCount} of {totalCount} Advances"
        End If
    End Sub

#Region "Properties - Form Entry"
    Private _advId As Integer
    Public Property AdvId As Integer
        Get
            Return _advId
        End Get
        Set(value As Integer)
            SetProperty(_advId, value)
        End Set
    End Property

    Private _advName As String = ""
    Public Property AdvName As String
        Get
            Return _advName
        End Get
        Set(value As String)
            ' Names are stored upper-case and a null becomes an empty string, so this setter never
            ' stores Nothing.
            SetProperty(_advName, If(value IsNot Nothing, value.ToUpper(), ""))
        End Set
    End Property

    Private _advType As String = "FIXED"
    Public Property AdvType As String
        Get
            Return _advType
        End Get
        Set(value As String)
            SetProperty(_advType, value)
        End Set
    End Property

    Private _minAmount As Decimal = 0D
    Public Property MinAmount As Decimal
        Get
            Return _minAmount
        End Get
        Set(value As Decimal)
            SetProperty(_minAmount, value)
        End Set
    End Property

    Private _minPercent As Decimal = 0D
    Public Property MinPercent As Decimal
        Get
            Return _minPercent
        End Get
        Set(value As Decimal)
            SetProperty(_minPercent, value)
        End Set
    End Property

    Private _maxPercent As Decimal = 100D
    Public Property MaxPercent As Decimal
        Get
            Return _maxPercent
        End Get
        Set(value As Decimal)
            SetProperty(_maxPercent, value)
        End Set
    End Property

    Private _validDays As Integer = 0
    Public Property ValidDays As Integer
        Get
            Return _validDays
        End Get
        Set(value As Integer)
            SetProperty(_validDays, value)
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

    ''' <summary>
    ''' Choices offered for AdvType; the AdvType setter itself accepts any string.
    ''' </summary>
    Public ReadOnly Property AdvanceTypesList As New List(Of String) From {"FIXED", "UNFIXED"}
#End Region

#Region "Commands"
    Public Property SaveAdvanceCommand As RelayCommand
    Public Property DeleteAdvanceCommand As RelayCommand
    Public Property AddNewCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand
#End Region

#Region "Command Methods"
    ''' <summary>
    ''' Resets the form to a new-record state, where AdvId 0 makes Save reject the record until a
    ''' positive ID is entered. The list selection is not cleared, so Delete still acts on the
    ''' previously selected row.
    ''' </summary>
    Private Sub ClearForm()
        AdvId = 0
        AdvName = ""
        AdvType = "UNFIXED"
        MinAmount = 0D
        MinPercent = 0D
        MaxPercent = 100D
        ValidDays = 0
        IsActive = True
    End Sub

    Private Sub ExecuteAdvanceOperation(opMode As String)
        Select Case opMode

            Case "SAVE"
                ' Checks run in the order ID, name, percentage range, then Min against Max, and
                ' the first failure shows a message and stops; the ID comes from the form, not
                ' from the database.
                If AdvId <= 0 Then
                    MessageBoxHelper.MsgBox("Please enter a valid positive Advance ID (numeric PK).", MsgBoxStyle.Exclamation, "Validation Error")
                    Exit Sub
                End If

                If String.IsNullOrWhiteSpace(AdvName) Then
                    MessageBoxHelper.MsgBox("Please enter a valid Advance Name.", MsgBoxStyle.Exclamation, "Validation Error")
                    Exit Sub
                End If

                If MinPercent < 0 OrElse MinPercent > 100 OrElse MaxPercent < 0 OrElse MaxPercent > 100 Then
                    MessageBoxHelper.MsgBox("Percentages must be between 0 and 100.", MsgBoxStyle.Exclamation, "Validation Error")
                    Exit Sub
                End If

                ' Example: MinPercent 20 with MaxPercent 10 passes the range check but is rejected
                ' here, while equal values are allowed.
                If MaxPercent < MinPercent Then
                    MessageBoxHelper.MsgBox("Max Percent cannot be less than Min Percent.", MsgBoxStyle.Exclamation, "Validation Error")
                    Exit Sub
                End If

                ' The name is trimmed and upper-cased again before sending, and IsActive goes as 1
                ' or 0 rather than as a JSON boolean.
                Dim jsonData As String = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
                {"OpMode", "SAVE"},
                {"AdvId", AdvId},
                {"AdvName", AdvName.Trim().ToUpper()},
                {"AdvType", AdvType},
                {"MinAmount", MinAmount},
                {"MinPercent", MinPercent},
                {"MaxPercent", MaxPercent},
                {"ValidDays", ValidDays},
                {"IsActive", If(IsActive, 1, 0)}
            })

                Dim dicParam As New Dictionary(Of String, Object) From {
                {"p_data", jsonData}
            }

                Try
                    Call Utilities.Getdata("sp_settings_advanced", dicParam, "I")
                    LoadData()
                    MessageBoxHelper.MsgBox("Advance details saved successfully!", MsgBoxStyle.Information, "Success")
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error saving advance: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                End Try

            Case "DELETE"
                If SelectedAdvance Is Nothing Then Exit Sub

                ' The ID to delete comes from the selected row, not from the form, so editing
                ' AdvId in the form does not change which record is removed.
                Dim advNameToDeleate As String = SelectedAdvance("AdvName").ToString()
                Dim advIdToDelete As Integer = Convert.ToInt32(SelectedAdvance("AdvId"))

                ' Nothing is sent unless the user answers Yes.
                If MessageBoxHelper.MsgBox($"Are you sure you want to delete advance booking '{advNameToDeleate}'?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete") = MsgBoxResult.Yes Then

                    Dim jsonData As String = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
                    {"OpMode", "DELETE"},
                    {"AdvId", advIdToDelete}
                })
                    Dim dicParam As New Dictionary(Of String, Object) From {
                    {"p_data", jsonData}
                }

                    Try
                        Call Utilities.Getdata("sp_settings_advanced", dicParam, "I")
                        LoadData()
                        MessageBoxHelper.MsgBox("Advance booking deleted successfully.", MsgBoxStyle.Information, "Deleted")
                    Catch ex As Exception
                        MessageBoxHelper.MsgBox("Error deleting advance booking: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                    End Try
                End If

        End Select
    End Sub
#End Region
End Class

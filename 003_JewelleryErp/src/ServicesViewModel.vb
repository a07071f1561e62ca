' Manages a service master screen. LoadData fetches the HSN dropdown rows and the full services
' table through DBHelper, and ApplyFilter then wraps that table in a searchable DataView for the
' grid. Selecting a grid row copies its columns into the form properties. Clearing the selection
' resets them through ClearForm. Save and Delete send the form or the selected row's id back
' through DBHelper, then reload and clear, so the grid and form always reflect the database after
' a successful change.
Imports System.ComponentModel
Imports System.Data
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports GarsaVia

Public Class ServicesViewModel
    Inherits ViewModelBase

    ' ==========================================================
    ' === MASTER GRID STATE ===
    ' ==========================================================
    Private _servicesList As DataView
    ''' <summary>
    ''' Assigning through the SelectedService property fills the form. ClearForm writes this field
    ''' directly instead.
    ''' </summary>
    Private _selectedService As DataRowView
    ''' <summary>
    ''' Holds the unfiltered result of the last load. Every filter pass builds a new view over it,
    ''' and it supplies the total count.
    ''' </summary>
    Private _allServicesTable As DataTable

    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' Re-filters only when SetProperty reports an actual change, so repeated identical
            ' text causes no rebuild.
            If SetProperty(_searchText, value) Then ApplyFilter()
        End Set
    End Property

    Private _recordCountText As String = "0 Services"
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            SetProperty(_recordCountText, value)
        End Set
    End Property

    Public Property ClearSearchCommand As RelayCommand

    Public Property ServicesList As DataView
        Get
            Return _servicesList
        End Get
        Set(value As DataView)
            SetProperty(_servicesList, value)
        End Set
    End Property

    Public Property SelectedService As DataRowView
        Get
            Return _selectedService
        End Get
        Set(value As DataRowView)
            If SetProperty(_selectedService, value) Then
                If _selectedService IsNot Nothing Then
                    ServiceId = Convert.ToInt32(_selectedService("ServiceId"))
                    ServiceName = _selectedService("ServiceName").ToString()
                    GstPer = Convert.ToDecimal(_selectedService("GstPer"))
                    IsActive = Convert.ToBoolean(_selectedService("IsActive"))
                    ' A null ServiceType falls back to "BOTH", the same default that ClearForm
                    ' uses.
                    ServiceType = If(IsDBNull(_selectedService("ServiceType")), "BOTH", _selectedService("ServiceType").ToString())
                    ' A null HSNID stays DBNull rather than Nothing, so it matches the placeholder
                    ' row's HSNID in the HSN dropdown.
                    HsnId = If(IsDBNull(_selectedService("HSNID")), DBNull.Value, _selectedService("HSNID"))
                Else
                    ' Deselecting the grid row empties the form, ready for a new entry.
                    ClearForm()
                End If
            End If
        End Set
    End Property

    ' ==========================================================
    ' === TOP INPUT FORM STATE (SERVICE MASTER FIELDS) ===
    ' ==========================================================
    Private _serviceId As Integer
    Public Property ServiceId As Integer
        Get
            Return _serviceId
        End Get
        Set(value As Integer)
            SetProperty(_serviceId, value)
        End Set
    End Property

    Private _serviceName As String = ""
    Public Property ServiceName As String
        Get
            Return _serviceName
        End Get
        Set(value As String)
            ' Input is upper-cased on every set and null becomes empty, e.g. "polish" is stored as
            ' "POLISH".
            SetProperty(_serviceName, If(value IsNot Nothing, value.ToUpper(), ""))
        End Set
    End Property

    Private _gstPer As Decimal
    Public Property GstPer As Decimal
        Get
            Return _gstPer
        End Get
        Set(value As Decimal)
            SetProperty(_gstPer, value)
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

    Private _serviceType As String = "BOTH"
    Public Property ServiceType As String
        Get
            Return _serviceType
        End Get
        Set(value As String)
            SetProperty(_serviceType, value)
        End Set
    End Property

    ''' <summary>
    ''' DBNull.Value, not Nothing, means "no HSN" here. This matches the placeholder dropdown row,
    ''' and Save turns it into 0.
    ''' </summary>
    Private _hsnId As Object = DBNull.Value
    Public Property HsnId As Object
        Get
            Return _hsnId
        End Get
        Set(value As Object)
            SetProperty(_hsnId, value)
        End Set
    End Property

    ' For the HSN dropdown
    Private _hsnTable As DataTable
    Public Property HsnTable As DataTable
        Get
            Return _hsnTable
        End Get
        Set(value As DataTable)
            SetProperty(_hsnTable, value)
        End Set
    End Property

    ''' <summary>
    ''' Supplies the choices for ServiceType. "BOTH" is also the reset and null fallback value.
    ''' </summary>
    Private _serviceTypesList As List(Of String) = New List(Of String) From {"BOTH", "SALE", "PURCHASE"}
    Public Property ServiceTypesList As List(Of String)
        Get
            Return _serviceTypesList
        End Get
        Set(value As List(Of String))
            SetProperty(_serviceTypesList, value)
        End Set
    End Property

    Public Property SaveServiceCommand As RelayCommand
    Public Property DeleteServiceCommand As RelayCommand
    Public Property ClearServiceCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand

    Public Sub New()
        SaveServiceCommand = New RelayCommand(Sub() ExecuteServiceOperation("SAVE"))
        ' The can-execute check keeps Delete available only while a grid row is selected.
        DeleteServiceCommand = New RelayCommand(Sub() ExecuteServiceOperation("DELETE"), Function() SelectedService IsNot Nothing)
        ClearServiceCommand = New RelayCommand(AddressOf ClearForm)
        RefreshCommand = New RelayCommand(Sub() LoadData())
        ClearSearchCommand = New RelayCommand(Sub() SearchText = "")
        ' Loading in the constructor means the dropdown and grid are populated as soon as the view
        ' model exists.
        LoadData()
    End Sub

    Private Sub LoadData()
        Try
            ' 1. Fetch the HSN Dropdown First
            Dim clsGstHsn = DBHelper.ExecuteSettingsAdvanced("CATEGORY", "GET_ACTIVE_HSN", Nothing)
            ' Adds a computed column for the dropdown text, filled per row below.
            clsGstHsn.Columns.Add("HSNDisplay", GetType(String))

            For Each row As DataRow In clsGstHsn.Rows
                Dim desc = If(IsDBNull(row("HSNDescription")), "", row("HSNDescription").ToString())
                ' The code is taken from the "HSN" column if present, else from "HSNCode", else it
                ' is empty. For example, code "7113" with description "Gold" gives "7113 - Gold",
                ' and an empty description gives just "7113".
                Dim code = If(row.Table.Columns.Contains("HSN") AndAlso Not IsDBNull(row("HSN")), row("HSN").ToString(),
                          If(row.Table.Columns.Contains("HSNCode") AndAlso Not IsDBNull(row("HSNCode")), row("HSNCode").ToString(), ""))
                row("HSNDisplay") = code & If(String.IsNullOrEmpty(desc), "", " - " & desc)
            Next

            ' Create the empty row for the dropdown ONE level above the DB record
            Dim emptyHsnRow As DataRow = clsGstHsn.NewRow()
            ' The placeholder row is inserted at index 0 with a DBNull HSNID, so picking it sets
            ' HsnId to DBNull.
            emptyHsnRow("HSNID") = DBNull.Value
            If clsGstHsn.Columns.Contains("HSN") Then emptyHsnRow("HSN") = "-- NO HSN --"
            If clsGstHsn.Columns.Contains("HSNCode") Then emptyHsnRow("HSNCode") = "-- NO HSN --"
            emptyHsnRow("HSNDisplay") = "-- NO HSN --"
            clsGstHsn.Rows.InsertAt(emptyHsnRow, 0)

            ' Assigned only after the placeholder is in place, so the bound dropdown never sees
            ' the table without it.
            HsnTable = clsGstHsn

            ' 2. Fetch the Services Grid Data
            _allServicesTable = DBHelper.ExecuteSettingsAdvanced("SERVICE", "SELECT", Nothing)

            ' Re-filtering keeps the current search text across reloads. Clearing the selection
            ' afterwards drops any row view from the replaced table and resets the form through
            ' the setter.
            ApplyFilter()
            SelectedService = Nothing
        Catch ex As Exception
            ' On failure the previous grid and dropdown data stay bound.
            MessageBoxHelper.MsgBox("Error loading services: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub ApplyFilter()
        ' Covers the case before any successful load, when there is no table to filter.
        If _allServicesTable Is Nothing Then
            ServicesList = Nothing
            RecordCountText = "0 Services"
            Return
        End If

        Dim dv As New DataView(_allServicesTable)

        If Not String.IsNullOrWhiteSpace(_searchText) Then
            ' Single quotes are doubled for the RowFilter string literal. Then '[', ']', '*' and
            ' '%' are each wrapped in brackets so LIKE matches them literally, e.g. "50%" becomes
            ' "50[%]".
            Dim safeSearchText = _searchText.Trim().Replace("'", "''")
            safeSearchText = Regex.Replace(safeSearchText, "[\[\]\*%]", "[$0]")
            ' A row matches if the text appears anywhere in the name, the type, or the HSN value
            ' converted to a string.
            dv.RowFilter = $"ServiceName LIKE '%{safeSearchText}%' OR ServiceType LIKE '%{safeSearchText}%' OR Convert(HSN, 'System.String') LIKE '%{safeSearchText}%'"
        End If

        ServicesList = dv

        ' With 12 rows and 3 matches for a search, the count reads "3 of 12 Services". With no
        ' search it reads "12 Services".
        Dim totalCount As Integer = _allServicesTable.Rows.Count
        Dim filteredCount As Integer = dv.Count

        If String.IsNullOrWhiteSpace(_searchText) Then
            RecordCountText = $"{totalCount} Services"
        Else
            RecordCountText = $"{filteredCount} of {totalCount} Services"
        End If
    End Sub

    Private Sub ClearForm()
        ServiceId = 0
        ServiceName = ""
        GstPer = 0
        IsActive = True
        ServiceType = "BOTH"
        HsnId = DBNull.Value
        ' The field is set directly because the property setter would call ClearForm again. The
        ' manual notification still lets the grid drop its selection.
        _selectedService = Nothing
        OnPropertyChanged("SelectedService")
    End Sub

    Private Sub ExecuteServiceOperation(opMode As String)
        If opMode = "SAVE" Then
            ' Only the name is validated. GST and HSN values are sent as they stand.
            If String.IsNullOrWhiteSpace(ServiceName) Then
                MessageBoxHelper.MsgBox("Please enter a valid Service Name.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            Try
                ' IsActive is sent as 1 or 0, and an absent HSN is sent as 0 instead of DBNull.
                DBHelper.ExecuteSettingsAdvancedNonQuery("SERVICE", "SAVE", New With {
                    .ServiceId = ServiceId,
                    .ServiceName = ServiceName.Trim().ToUpper(),
                    .GstPer = GstPer,
                    .IsActive = If(IsActive = True, 1, 0),
                    .ServiceType = ServiceType,
                    .HSNID = If(HsnId Is Nothing OrElse IsDBNull(HsnId), 0, Convert.ToInt32(HsnId))
                })

                ' Reloading first refreshes the grid with the saved row. ClearForm then resets the
                ' form even when no row was selected, as with a new entry.
                LoadData()
                ClearForm()
                MessageBoxHelper.MsgBox("Service saved successfully!", MsgBoxStyle.Information, "Success")
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error saving service: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try
        ElseIf opMode = "DELETE" Then
            If SelectedService Is Nothing Then Return
            ' The prompt shows the name from the grid row, not from the edited form field.
            Dim confirm = MessageBoxHelper.MsgBox($"Are you sure you want to delete service '{SelectedService("ServiceName")}'?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete")
            If confirm = MsgBoxResult.Yes Then
                Try
                    ' The id comes from the selected row rather than the ServiceId property, so
                    ' the row shown in the grid is the one deleted.
                    DBHelper.ExecuteSettingsAdvancedNonQuery("SERVICE", "DELETE", New With {.ServiceId = Convert.ToInt32(SelectedService("ServiceId"))})
                    LoadData()
                    ClearForm()
                    MessageBoxHelper.MsgBox("Service deleted successfully.", MsgBoxStyle.Information, "Deleted")
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error deleting service: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                End Try
            End If
        End If
    End Sub

End Class

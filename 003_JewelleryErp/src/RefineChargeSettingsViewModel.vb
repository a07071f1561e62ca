' Backs an editor for per-supplier refine charge and GST rate settings. LoadData fills the
' supplier combo list and the full settings table from DBHelper. ApplyFilter then wraps that table
' in a DataView filtered by SearchText and sets the record count text. Picking a row in
' SelectedSetting copies its supplier, charge and rate into the editable properties, and clearing
' it resets them to the defaults of 6 and 18. Save and delete send the supplier id to DBHelper,
' save with the values, then reload everything, which also clears the selection.
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports GarsaVia

Partial Public Class RefineChargeSettingsViewModel
    Inherits ViewModelBase

#Region "Search & Filter"
    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' Each change that SetProperty reports re-filters at once, and ApplyFilter reads the
            ' backing field, which already holds the new text here.
            If SetProperty(_searchText, value, NameOf(SearchText)) Then
                ApplyFilter()
            End If
        End Set
    End Property

    Private _recordCountText As String = "0 Settings"
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            SetProperty(_recordCountText, value, NameOf(RecordCountText))
        End Set
    End Property



    Property ClearSearchCommand As RelayCommand


#End Region

#Region "Data Binding"
    ''' <summary>
    ''' Display and value pair for the supplier combo; AcCode is the value held in
    ''' SelectedSupplierId and sent as SupplierId on save.
    ''' </summary>
    Public Class SupplierComboItem
        Public Property AcCode As String
        Public Property Name As String
        Public Sub New(code As String, name As String)
            Me.AcCode = code
            Me.Name = name
        End Sub
    End Class

    Private _settingsList As DataView
    Public Property SettingsList As DataView
        Get
            Return _settingsList
        End Get
        Set(value As DataView)
            SetProperty(_settingsList, value, NameOf(SettingsList))
        End Set
    End Property

    Private _suppliersList As List(Of SupplierComboItem) = New List(Of SupplierComboItem)
    Public Property SuppliersList As List(Of SupplierComboItem)
        Get
            Return _suppliersList
        End Get
        Set(value As List(Of SupplierComboItem))
            SetProperty(_suppliersList, value, NameOf(SuppliersList))
        End Set
    End Property

    Private _selectedSupplierId As String
    Public Property SelectedSupplierId As String
        Get
            Return _selectedSupplierId
        End Get
        Set(value As String)
            SetProperty(_selectedSupplierId, value, NameOf(SelectedSupplierId))
        End Set
    End Property

    Private _selectedSetting As DataRowView
    Public Property SelectedSetting As DataRowView
        Get
            Return _selectedSetting
        End Get
        Set(value As DataRowView)
            ' Editor fields are rewritten only when the selection really changes: a row copies
            ' SupplierId, RefChg and GstRate, and a Nothing selection resets them through
            ' ClearForm.
            If SetProperty(_selectedSetting, value, NameOf(SelectedSetting)) Then
                If _selectedSetting IsNot Nothing Then
                    SelectedSupplierId = _selectedSetting("SupplierId").ToString()
                    RefChg = Convert.ToDecimal(_selectedSetting("RefChg"))
                    GstRate = Convert.ToDecimal(_selectedSetting("GstRate"))
                Else
                    ClearForm()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Initial value matches the default that ClearForm restores, as does the GST rate below.
    ''' </summary>
    Private _refChg As Decimal = 6D
    Public Property RefChg As Decimal
        Get
            Return _refChg
        End Get
        Set(value As Decimal)
            SetProperty(_refChg, value, NameOf(RefChg))
        End Set
    End Property

    Private _gstRate As Decimal = 18D
    Public Property GstRate As Decimal
        Get
            Return _gstRate
        End Get
        Set(value As Decimal)
            SetProperty(_gstRate, value, NameOf(GstRate))
        End Set
    End Property
#End Region

#Region "Commands"
    Property SaveCommand As RelayCommand
    Property DeleteCommand As RelayCommand
    Property AddNewCommand As RelayCommand
    Property RefreshCommand As RelayCommand
#End Region

#Region "Constructor and Core Methods"

    ''' <summary>
    ''' Unfiltered result of the last load, and every view ApplyFilter builds comes from it; it
    ''' stays Nothing if no load has succeeded.
    ''' </summary>
    Private _allSettingsTable As DataTable

    Public Sub New()
        SaveCommand = New RelayCommand(AddressOf SaveSetting)
        ' Delete can run only while a grid row is selected.
        DeleteCommand = New RelayCommand(AddressOf DeleteSetting, Function() SelectedSetting IsNot Nothing)
        AddNewCommand = New RelayCommand(AddressOf ClearForm)
        RefreshCommand = New RelayCommand(AddressOf LoadData)
        ' Clearing goes through the property, so the filter and count are rebuilt too.
        ClearSearchCommand = New RelayCommand(Sub() SearchText = "")

        ' Data loads once here; Refresh, save and delete call LoadData again.
        LoadData()
    End Sub

    Private Sub LoadData()
        Try
            ' Load Suppliers for ComboBox
            Dim suppliersTable = DBHelper.ExecuteSuppliers("LOOKUP", Nothing)
            Dim suppliers As New List(Of SupplierComboItem)
            For Each row As DataRow In suppliersTable.Rows
                suppliers.Add(New SupplierComboItem(row("AcCode").ToString(), row("AcName").ToString()))
            Next
            ' The list is replaced as a whole rather than edited, so the property setter raises
            ' the change for bindings.
            SuppliersList = suppliers

            ' Load existing settings
            _allSettingsTable = DBHelper.ExecuteSettingsAdvanced("REFINE", "SELECT", Nothing)
            ' Re-filtering with the current search text keeps the user's search across reloads;
            ' clearing the selection afterwards resets the editor.
            ApplyFilter()
            SelectedSetting = Nothing
        Catch ex As Exception
            ' If the settings query fails after the supplier lookup succeeded, the new supplier
            ' list stays while _allSettingsTable keeps its previous contents.
            MessageBoxHelper.MsgBox("Error loading Refine Charge Settings: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub ApplyFilter()
        ' No table yet, as after a failed first load, gives an empty grid and a zero count.
        If _allSettingsTable Is Nothing Then
            SettingsList = Nothing
            RecordCountText = "0 Settings"
            Return
        End If

        Dim dv As New DataView(_allSettingsTable)

        ' Only non-blank text filters; the match is a contains test on SupplierName or on RefChg
        ' turned to text, so typing 6 also matches a charge of 16.
        If Not String.IsNullOrWhiteSpace(_searchText) Then
            ' Doubling single quotes keeps the search text from closing the string literal in the
            ' RowFilter expression.
            Dim safeSearch = _searchText.Trim().Replace("'", "''")
            ' Brackets make LIKE treat [, ], * and % literally, so 50% becomes 50[%] and matches
            ' only that text.
            safeSearch = Regex.Replace(safeSearch, "[\[\]*%]", "[$0]")
            ' Search by supplier name or setting values
            dv.RowFilter = $"SupplierName LIKE '%{safeSearch}%' OR Convert(RefChg, 'System.String') LIKE '%{safeSearch}%'"
        End If

        ' Each call builds a new view over the same table rather than changing the old view's
        ' filter.
        SettingsList = dv

        Dim totalCount As Integer = _allSettingsTable.Rows.Count
        Dim filteredCount As Integer = dv.Count
        ' Count text reads like 12 Settings with no search, or 3 of 12 Settings while filtering.
        If String.IsNullOrWhiteSpace(_searchText) Then
            RecordCountText = $"{totalCount} Settings"
        Else
            RecordCountText = $"{filteredCount} of {totalCount} Settings"
        End If
    End Sub

    Private Sub ClearForm()
        ' When a row was selected, this assignment already runs ClearForm again through the
        ' SelectedSetting setter, and the lines below then set the same values once more.
        SelectedSetting = Nothing
        SelectedSupplierId = Nothing
        RefChg = 6D
        GstRate = 18D
    End Sub

    Private Sub SaveSetting()
        ' Supplier is the only field checked; RefChg and GstRate are sent as they stand, zero
        ' included.
        If String.IsNullOrEmpty(SelectedSupplierId) Then
            MessageBoxHelper.MsgBox("Please select a Supplier.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        Try
            Dim params = New With {
                .SupplierId = SelectedSupplierId,
                .RefChg = RefChg,
                .GstRate = GstRate
            }

            ' The anonymous object carries SupplierId, RefChg and GstRate under those names for
            ' the REFINE SAVE operation.
            DBHelper.ExecuteSettingsAdvancedNonQuery("REFINE", "SAVE", params)

            MessageBoxHelper.MsgBox("Refine Charge Setting saved successfully!", MsgBoxStyle.Information, "Success")
            ' Reloading after success refreshes the grid and clears the selection and the form.
            LoadData()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error saving Refine Charge Settings: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub DeleteSetting()
        ' Same guard as DeleteCommand's can-execute check, for calls that bypass it.
        If SelectedSetting Is Nothing Then Return

        Dim result As MsgBoxResult = MessageBoxHelper.MsgBox("Are you sure you want to delete this setting?",
                                            MsgBoxStyle.YesNo Or MsgBoxStyle.Question,
                                            "Confirm Delete")

        If result = MsgBoxResult.Yes Then
            Try
                ' The row to delete is identified by the selected row's SupplierId, not by
                ' SelectedSupplierId, which the user may have changed in the editor.
                DBHelper.ExecuteSettingsAdvancedNonQuery("REFINE", "DELETE", New With {.SupplierId = SelectedSetting("SupplierId").ToString()})
                MessageBoxHelper.MsgBox("Refine Charge Setting deleted successfully!", MsgBoxStyle.Information, "Success")
                LoadData()
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error deleting Refine Charge Settings: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try
        End If
    End Sub

#End Region
End Class

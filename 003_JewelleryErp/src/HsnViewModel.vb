' Maintains the HSN code list. LoadData fetches categories and HSN rows from the settings store,
' the rows are shown through a DataView that SearchText filters, and selecting a row copies its
' columns into editable properties. SaveHsn and DeleteHsn send those properties back and then call
' LoadData, which reapplies the search and clears the form. Setting GSTPercent fills the CGST,
' SGST and IGST fields, and ClearForm writes their backing fields directly to avoid that. HSN
' mirrors HsnCode so bindings under either name stay in step.
Imports System.Windows
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Data
Imports GarsaVia

Public Class HsnViewModel
    Inherits ViewModelBase
    ''' <summary>
    ''' Default view of the most recently loaded HSN table. The search filter lives on this view, so
    ''' each reload has to reapply it.
    ''' </summary>
    Private _hsnList As DataView
    Private _selectedHsn As DataRowView


    ' --- SEARCH ---
    Private _searchText As String = ""

    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(ByVal value As String)
            ' Refilters only when SetProperty reports a change, so each edit that alters the text
            ' updates the list.
            If Me.SetProperty(_searchText, value, NameOf(SearchText)) Then
                ApplyFilter()
            End If
        End Set
    End Property



    ''' <summary>
    ''' Shown until the first UpdateRecordCount replaces it.
    ''' </summary>
    Private _recordCountText As String = "Loading..."

    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            Me.SetProperty(_recordCountText, value, NameOf(RecordCountText))
        End Set
    End Property


    Public Property ClearSearchCommand As RelayCommand


    ' --- PROPERTIES ---
    Public Property HsnList As DataView
        Get
            Return _hsnList
        End Get
        Set(value As DataView)
            Me.SetProperty(_hsnList, value, NameOf(HsnList))
        End Set
    End Property

    Public Property SelectedHsn As DataRowView
        Get
            Return _selectedHsn
        End Get
        Set(value As DataRowView)
            ' Runs only on an actual change: a row fills the form, and Nothing clears it.
            If Me.SetProperty(_selectedHsn, value, NameOf(SelectedHsn)) Then
                If _selectedHsn IsNot Nothing Then
                    HsnId = Convert.ToInt64(_selectedHsn("HSNID"))
                    ' Handle both column versions just in case
                    HsnCode = If(_selectedHsn.Row.Table.Columns.Contains("HSN") AndAlso Not IsDBNull(_selectedHsn("HSN")),
                                 Convert.ToString(_selectedHsn("HSN")), Convert.ToString(_selectedHsn("HSNCode")))
                    HsnDescription = Convert.ToString(_selectedHsn("HSNDescription"))
                    ' A null category becomes Nothing, which matches the "-- NO CATEGORY --" entry
                    ' that LoadData adds with a DBNull id.
                    CategoryId = If(IsDBNull(_selectedHsn("CategoryId")), CType(Nothing, Integer?), Convert.ToInt32(_selectedHsn("CategoryId")))
                    ' GSTPercent must be assigned before the three split fields. Its setter
                    ' overwrites them with computed halves, and the lines after it put the stored
                    ' values back, so a row stored with GST 18, CGST 6 and SGST 12 keeps 6 and 12.
                    GSTPercent = Convert.ToDecimal(_selectedHsn("GSTPercent"))
                    CGSTPercent = Convert.ToDecimal(_selectedHsn("CGSTPercent"))
                    SGSTPercent = Convert.ToDecimal(_selectedHsn("SGSTPercent"))
                    IGSTPercent = Convert.ToDecimal(_selectedHsn("IGSTPercent"))
                    CessPercent = Convert.ToDecimal(_selectedHsn("CessPercent"))
                    UnitCode = Convert.ToString(_selectedHsn("UnitCode"))
                    IsActive = Convert.ToBoolean(_selectedHsn("IsActive"))
                Else
                    ClearForm()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Zero marks a new record. SaveHsn picks its success message from this value, and DeleteHsn
    ''' deletes by it.
    ''' </summary>
    Public Property HsnId As Long
        Get
            Return _hsnId
        End Get
        Set(value As Long)
            Me.SetProperty(_hsnId, value, NameOf(HsnId))
        End Set
    End Property
    Private _hsnId As Long

    Private _hsnCode As String
    Public Property HsnCode As String
        Get
            Return _hsnCode
        End Get
        Set(value As String)
            If Me.SetProperty(_hsnCode, value, NameOf(HsnCode)) Then
                ' HSN has no field of its own, so its change is raised here to keep bindings under
                ' either name current.
                OnPropertyChanged(NameOf(HSN)) ' Notify legacy binding if needed
            End If
        End Set
    End Property

    ' Legacy support for XAML bindings to HSN
    Public Property HSN As String
        Get
            Return HsnCode
        End Get
        Set(value As String)
            HsnCode = value
        End Set
    End Property

    Private _hsnDescription As String

    Public Property HsnDescription As String
        Get
            Return _hsnDescription
        End Get
        Set(value As String)
            ' Null is stored as an empty string, and anything else is uppercased as typed, e.g.
            ' "gold rings" becomes "GOLD RINGS".
            Me.SetProperty(_hsnDescription, If(value Is Nothing, "", value.ToUpper()), NameOf(HsnDescription))
        End Set
    End Property

    ''' <summary>
    ''' Nothing means no category; SaveHsn sends it as 0.
    ''' </summary>
    Private _categoryId As Integer?
    Public Property CategoryId As Integer?
        Get
            Return _categoryId
        End Get
        Set(value As Integer?)
            Me.SetProperty(_categoryId, value, NameOf(CategoryId))
        End Set
    End Property
    Private _categoriesTable As DataTable
    Public Property CategoriesTable As DataTable
        Get
            Return _categoriesTable
        End Get
        Set(value As DataTable)
            Me.SetProperty(_categoriesTable, value, NameOf(CategoriesTable))
        End Set
    End Property

    Private _gstPercent As Decimal

    Public Property GSTPercent As Decimal
        Get
            Return _gstPercent
        End Get
        Set(value As Decimal)
            ' The split runs only when the value changes: 18 gives CGST 9, SGST 9 and IGST 18.
            ' Decimal.Round rounds halves to even by default, so 0.0003 gives 0.0002 for each
            ' half. Re-entering the same GST leaves hand-edited splits alone.
            If Me.SetProperty(_gstPercent, value, NameOf(GSTPercent)) Then
                ' Default to intra-state split logic (CGST + SGST)
                CGSTPercent = Decimal.Round(value / 2, 4)
                SGSTPercent = Decimal.Round(value / 2, 4)
                IGSTPercent = value
            End If
        End Set
    End Property

    Private _cgstPercent As Decimal
    Public Property CGSTPercent As Decimal
        Get
            Return _cgstPercent
        End Get
        Set(value As Decimal)
            Me.SetProperty(_cgstPercent, value, NameOf(CGSTPercent))
        End Set
    End Property

    Private _sgstPercent As Decimal
    Public Property SGSTPercent As Decimal
        Get
            Return _sgstPercent
        End Get
        Set(value As Decimal)
            Me.SetProperty(_sgstPercent, value, NameOf(SGSTPercent))
        End Set
    End Property

    Private _igstPercent As Decimal
    Public Property IGSTPercent As Decimal
        Get
            Return _igstPercent
        End Get
        Set(value As Decimal)
            Me.SetProperty(_igstPercent, value, NameOf(IGSTPercent))
        End Set
    End Property

    Private _cessPercent As Decimal
    Public Property CessPercent As Decimal
        Get
            Return _cessPercent
        End Get
        Set(value As Decimal)
            Me.SetProperty(_cessPercent, value, NameOf(CessPercent))
        End Set
    End Property

    ''' <summary>
    ''' "NOS" is the unit at start, after ClearForm, and on save when the field is blank.
    ''' </summary>
    Private _unitCode As String = "NOS"
    Public Property UnitCode As String
        Get
            Return _unitCode
        End Get
        Set(value As String)
            Me.SetProperty(_unitCode, value, NameOf(UnitCode))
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

    ' --- COMMANDS ---
    Public Property SaveCommand As RelayCommand
    Public Property DeleteCommand As RelayCommand
    Public Property ClearCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand

    Public Sub New()

        SaveCommand = New RelayCommand(AddressOf SaveHsn)
        ' Delete is available only while a row is selected.
        DeleteCommand = New RelayCommand(AddressOf DeleteHsn, Function() SelectedHsn IsNot Nothing)
        ClearCommand = New RelayCommand(AddressOf ClearForm)
        ' Going through the SearchText setter refilters the list as well as emptying the box.
        ClearSearchCommand = New RelayCommand(Sub() SearchText = "")
        RefreshCommand = New RelayCommand(AddressOf LoadData)

        ' Initial Data Load
        LoadData()
    End Sub

    ''' <summary>
    ''' Categories load first, then HSN rows. Any exception stops the load at that step and shows a
    ''' dialog.
    ''' </summary>
    Private Sub LoadData()
        Try
            Dim dtCats As DataTable = GarsaVia.DBHelper.ExecuteSettingsAdvanced("HSN", "GET_CATEGORIES", Nothing)

            ' Add a "No Category" option at the start
            Dim noCatRow As DataRow = dtCats.NewRow()
            ' The placeholder is inserted at index 0 so it is listed first, and its DBNull id
            ' matches a CategoryId of Nothing.
            noCatRow("CategoryId") = DBNull.Value
            noCatRow("CategoryName") = "-- NO CATEGORY --"
            dtCats.Rows.InsertAt(noCatRow, 0)

            CategoriesTable = dtCats

            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteSettingsAdvanced("HSN", "SELECT", Nothing)

            ' Adds a computed HSN column whose expression is the HSNCode column, so rows carry
            ' both names and the SelectedHsn setter can read either.
            If dt IsNot Nothing AndAlso dt.Columns.Contains("HSNCode") AndAlso Not dt.Columns.Contains("HSN") Then
                dt.Columns.Add("HSN", GetType(String), "HSNCode")
            End If

            ' A fresh view has no RowFilter, which is why ApplyFilter runs right after.
            HsnList = dt.DefaultView

            ApplyFilter() ' Keep the current search on refresh
            ' Clearing also drops the selection, whose row view belonged to the replaced table.
            ClearForm()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading HSN codes: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub ApplyFilter()
        ' Does nothing before the first successful load.
        If HsnList IsNot Nothing Then
            Try
                If String.IsNullOrWhiteSpace(SearchText) Then
                    HsnList.RowFilter = ""
                Else
                    ' Single quotes are doubled to keep the RowFilter literal intact, and [, % and *
                    ' are bracketed so they match literally. A filter the expression parser still
                    ' rejects falls back to showing all rows.
                    Dim f As String = SearchText.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
                    ' Substring match on code, description and category name; searching "18", for
                    ' example, keeps rows with 18 anywhere in those three columns. If CategoryName
                    ' is not a column of the HSN result, the assignment throws and the Catch shows
                    ' all rows.
                    HsnList.RowFilter = $"HSNCode LIKE '%{f}%' OR HSNDescription LIKE '%{f}%' OR CategoryName LIKE '%{f}%'"
                End If

                ' Update the record count text after filtering
                UpdateRecordCount()

            Catch
                ' A rejected filter clears to all rows rather than leaving the previous filter in
                ' place.
                HsnList.RowFilter = ""
                UpdateRecordCount()
            End Try
        End If
    End Sub

    Private Sub UpdateRecordCount()
        Dim count As Integer = If(HsnList IsNot Nothing, HsnList.Count, 0)
        ' Singular only for exactly one row: 1 gives "1 HSN", 0 gives "0 HSN Codes" and 5 gives "5
        ' HSN Codes".
        RecordCountText = If(count = 1, "1 HSN", $"{count} HSN Codes")
    End Sub

    Private Sub ClearForm()
        ' Writes the backing field and raises the change by hand, because setting SelectedHsn to
        ' Nothing would call ClearForm again.
        _selectedHsn = Nothing
        OnPropertyChanged(NameOf(SelectedHsn))
        HsnId = 0
        HsnCode = ""
        HsnDescription = ""
        CategoryId = Nothing
        ' The backing fields are zeroed directly so the GSTPercent setter's split logic does not
        ' run; the four notifications below then refresh the bindings.
        _gstPercent = 0D
        _cgstPercent = 0D
        _sgstPercent = 0D
        _igstPercent = 0D
        OnPropertyChanged(NameOf(GSTPercent))
        OnPropertyChanged(NameOf(CGSTPercent))
        OnPropertyChanged(NameOf(SGSTPercent))
        OnPropertyChanged(NameOf(IGSTPercent))
        CessPercent = 0D
        UnitCode = "NOS"
        IsActive = True
    End Sub

    Private Sub SaveHsn()
        ' Both checks run before any database call; a failed check shows a message and returns.
        If String.IsNullOrWhiteSpace(HsnCode) Then
            MessageBoxHelper.MsgBox("Please enter a valid HSN.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If
        If String.IsNullOrWhiteSpace(HsnDescription) Then
            MessageBoxHelper.MsgBox("Please enter a description for the HSN.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        Try
            ' The same trimmed code goes under both HSN and HsnCode. A Nothing category is sent as
            ' 0, a blank unit as "NOS" (" kg " becomes "KG"), and IsActive as 1 or 0.
            GarsaVia.DBHelper.ExecuteSettingsAdvancedNonQuery("HSN", "SAVE", New With {
            .HsnId = HsnId,
            .HSN = HsnCode.Trim(),
            .HsnCode = HsnCode.Trim(),
            .HsnDescription = HsnDescription.Trim().ToUpper(),
            .CategoryId = If(CategoryId, 0),
            .GstPercent = GSTPercent,
            .CgstPercent = CGSTPercent,
            .SgstPercent = SGSTPercent,
            .IgstPercent = IGSTPercent,
            .CessPercent = CessPercent,
            .UnitCode = If(String.IsNullOrWhiteSpace(UnitCode), "NOS", UnitCode.Trim().ToUpper()),
            .IsActive = If(IsActive, 1, 0)
        })

            ' HsnId above zero means an existing record was edited. This only picks the message,
            ' since the SAVE call is the same either way.
            If HsnId > 0 Then
                MessageBoxHelper.MsgBox("HSN details updated successfully!", MsgBoxStyle.Information, "Success")
            Else
                MessageBoxHelper.MsgBox("HSN details saved successfully!", MsgBoxStyle.Information, "Success")
            End If

            ' Reloading refreshes the list, keeps the search and clears the form.
            LoadData()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error saving HSN: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub DeleteHsn()
        If SelectedHsn IsNot Nothing Then
            ' The prompt shows the row's HSNCode, but the delete uses HsnId, the id copied from
            ' that row when it was selected.
            If MessageBoxHelper.MsgBox($"Are you sure you want to delete HSN Code {SelectedHsn("HSNCode")}?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Confirm Delete") = MsgBoxResult.Yes Then
                Try
                    GarsaVia.DBHelper.ExecuteSettingsAdvancedNonQuery("HSN", "DELETE", New With {.HsnId = HsnId})
                    MessageBoxHelper.MsgBox("HSN Code deleted successfully.", MsgBoxStyle.Information, "Deleted")
                    ' Reloading drops the deleted row and clears the form.
                    LoadData()
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error deleting HSN: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                End Try
            End If
        End If
    End Sub

End Class

' Backs the tag maintenance screen by loading all tags into a DataView through DBHelper, filtering
' that view in place from the search text, and copying the selected row into editable form fields.
' Saves and deletes go through ExecuteTagOperation, which calls DBHelper and then reloads the view
' and clears the form, so the grid, record count and form stay in step after each change.
' LoadData, ApplyFilter and the SelectedTag setter all share the view, search text and selection,
' and the constructor runs the first load.
Imports System.Data
Imports GarsaVia

Partial Public Class TagsViewModel
    Inherits ViewModelBase

#Region "Properties"
    ' Data Collection
    Private _tagsList As DataView
    
    Private _searchText As String = ""

    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' Each change to the search text refilters the view already in memory; nothing is
            ' reloaded from the database.
            If SetProperty(_searchText, value, "SearchText") Then
                ApplyFilter()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shown only until the first ApplyFilter call, which the constructor's initial load makes.
    ''' </summary>
    Private _recordCountText As String = "Loading..."
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            SetProperty(_recordCountText, value, "RecordCountText")
        End Set
    End Property

    Public Property ClearSearchCommand As RelayCommand

    Public Property TagsList As DataView
        Get
            Return _tagsList
        End Get
        Set(value As DataView)
            SetProperty(_tagsList, value, "TagsList")
        End Set
    End Property

    ' Currently Selected Tag
    Private _selectedTag As DataRowView
    Public Property SelectedTag As DataRowView
        Get
            Return _selectedTag
        End Get
        Set(value As DataRowView)
            If SetProperty(_selectedTag, value, "SelectedTag") Then
                ' Populate the form when a user clicks a row
                If _selectedTag IsNot Nothing Then
                    ' The form fields are copies of the row, so editing them does not change the
                    ' grid row until a save reloads the data.
                    Me.TagCode = Convert.ToInt32(_selectedTag("TagCode"))
                    Me.TagName = _selectedTag("TagName").ToString()
                    Me.TagWt = Convert.ToDecimal(_selectedTag("TagWt"))
                    ' CorrFactor is optional in the loaded table, so a missing column or a DBNull
                    ' value becomes 0 instead of failing conversion.
                    If  _selectedTag.Row.Table.Columns.Contains("CorrFactor") AndAlso Not IsDBNull(_selectedTag("CorrFactor")) Then
                        Me.CorrFactor = Convert.ToDecimal(_selectedTag("CorrFactor"))
                    Else
                        Me.CorrFactor = 0D
                    End If
                Else
                    ' Clear form if selection is cleared
                    Me.TagCode = 0
                    Me.TagName = ""
                    Me.TagWt = 0D
                    Me.CorrFactor = 0D
                End If
            End If
        End Set
    End Property

    ' Form Binding Properties
    Private _tagCode As Integer
    Public Property TagCode As Integer
        Get
            Return _tagCode
        End Get
        Set(value As Integer)
            SetProperty(_tagCode, value, "TagCode")
        End Set
    End Property

    Private _tagName As String = ""
    Public Property TagName As String
        Get
            Return _tagName
        End Get
        Set(value As String)
            ' Names are held in uppercase and Nothing becomes an empty string, e.g. typing "gold
            ' ring" stores "GOLD RING".
            SetProperty(_tagName, If(value IsNot Nothing, value.ToUpper, ""), "TagName")
        End Set
    End Property

    Private _tagWt As Decimal = 0D
    Public Property TagWt As Decimal
        Get
            Return _tagWt
        End Get
        Set(value As Decimal)
            SetProperty(_tagWt, value, "TagWt")
        End Set
    End Property

Private _corrFactor As Decimal = 0D
    Public Property CorrFactor As Decimal
        Get
            Return _corrFactor
        End Get
        Set(value As Decimal)
            SetProperty(_corrFactor, value, "CorrFactor")
        End Set
    End Property
#End Region

#Region "Commands"
    Public Property SaveTagCommand As RelayCommand
    Public Property DeleteTagCommand As RelayCommand
    Public Property ClearCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand
#End Region

    Public Sub New()
        ' Initialize Commands
        SaveTagCommand = New RelayCommand(Sub() ExecuteTagOperation("SAVE"))
        ' Delete can execute only while a row is selected; save has no CanExecute check and
        ' validates inside ExecuteTagOperation instead.
        DeleteTagCommand = New RelayCommand(Sub() ExecuteTagOperation("DELETE"), Function() SelectedTag IsNot Nothing)
        ClearCommand = New RelayCommand(AddressOf ClearForm)
        ' Assigning through the SearchText setter removes the filter and refreshes the count.
        ClearSearchCommand = New RelayCommand(Sub() SearchText = "")
        RefreshCommand = New RelayCommand(Sub() LoadData())

        ' Initial Data Load
        LoadData()
    End Sub

    Private Sub LoadData()
        Dim dt = GarsaVia.DBHelper.ExecuteSettingsAdvanced("TAG", "SELECT", Nothing)
        ' Set TagsList to DefaultView to enable dynamic filtering
        TagsList = dt.DefaultView
        ' Reapplying the filter keeps the current search active on the freshly loaded view and
        ' updates the count before the first visible row is selected.
        ApplyFilter()
        
        ' Auto-select the first item
        If TagsList.Count > 0 Then SelectedTag = TagsList(0) Else SelectedTag = Nothing
    End Sub

    Private Sub ApplyFilter()
        ' Guards against the SearchText setter running before the first load has assigned a view.
        If TagsList Is Nothing Then Return
        
        Try
            If String.IsNullOrWhiteSpace(SearchText) Then
                TagsList.RowFilter = ""
            Else
                ' Quotes are doubled and the LIKE wildcards and brackets are wrapped in brackets
                ' so they match literally, e.g. "50% o'ring" becomes "50[%] o''ring".
                Dim filterText = System.Text.RegularExpressions.Regex.Replace(SearchText.Trim.Replace("'", "''"), "[\[\]*%]", "[$0]")
                Dim tagId As Integer
                
                ' Check if search text is numeric (for TagCode)
                If Integer.TryParse(filterText, tagId) Then
                    ' A numeric search matches the exact code or any name containing those digits,
                    ' e.g. "12" gives TagCode = 12 OR TagName LIKE '%12%'.
                    TagsList.RowFilter = $"TagCode = {tagId} OR TagName LIKE '%{filterText}%'"
                Else
                    ' Filter by Tag Name
                    TagsList.RowFilter = $"TagName LIKE '%{filterText}%'"
                End If
            End If
            
            UpdateRecordCount()
        Catch ex As Exception
            ' Fallback in case of a syntax error in the filter string
            TagsList.RowFilter = ""
            UpdateRecordCount()
        End Try
    End Sub

    Private Sub UpdateRecordCount()
        Dim count As Integer = If(TagsList IsNot Nothing, TagsList.Count, 0)
        ' Only rows that pass the filter are counted: 1 gives "1 Tag", while 0 or 3 give "0 Tags"
        ' or "3 Tags".
        RecordCountText = If(count = 1, "1 Tag", $"{count} Tags")
    End Sub

    Private Sub ExecuteTagOperation(opMode As String)
        If opMode = "SAVE" Then
            ' Basic Validation
            If TagCode <= 0 OrElse String.IsNullOrWhiteSpace(TagName) Then
                ' Codes of 0 or below and blank names are rejected before any database call is
                ' made.
                MessageBoxHelper.MsgBox("Please enter a valid Tag Code and Tag Name.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            Try
                ' Saving Tag with String parameter for TagName
                Dim param = New With {.TagCode = TagCode, .TagName = TagName.Trim.ToUpper, .TagWt = TagWt, .CorrFactor = CorrFactor}
                GarsaVia.DBHelper.ExecuteSettingsAdvancedNonQuery("TAG", "SAVE", param)
                
                ' Reloading selects the first row, and ClearForm right after clears that
                ' selection, so the form is left empty for the next entry.
                LoadData()
                ClearForm()
                MessageBoxHelper.MsgBox("Tag details saved successfully!", MsgBoxStyle.Information, "Success")
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error saving tag details: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try
            
        ElseIf opMode = "DELETE" Then
            If SelectedTag Is Nothing Then Return
            
            Dim result = MessageBoxHelper.MsgBox($"Are you sure you want to delete tag {SelectedTag("TagName")}?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete")
            If result = MsgBoxResult.Yes Then
                Try
                    ' The code comes from the selected row rather than the form field, so editing
                    ' TagCode in the form does not change which tag is deleted.
                    Dim param = New With {.TagCode = Convert.ToInt32(SelectedTag("TagCode"))}
                    GarsaVia.DBHelper.ExecuteSettingsAdvancedNonQuery("TAG", "DELETE", param)
                    
                    LoadData()
                    ClearForm()
                    MessageBoxHelper.MsgBox("Tag deleted successfully.", MsgBoxStyle.Information, "Deleted")
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error deleting tag: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                End Try
            End If
        End If
    End Sub

    Private Sub ClearForm()
        ' Clearing the selection zeroes the form through the SelectedTag setter; the explicit
        ' resets below also cover an already empty selection while the form holds typed values.
        SelectedTag = Nothing
        TagCode = 0
        TagName = ""
        TagWt = 0D
        CorrFactor = 0D
    End Sub

End Class

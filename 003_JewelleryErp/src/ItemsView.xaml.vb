' Provides the item master screen. The view turns Enter into a move to the next control.
' ItemsViewModel loads categories and items through DBHelper, filters the item list by search
' text, and edits one item's name and category links. Choosing a row copies its code and name into
' the edit fields and ticks its mapped categories. Save and delete write through DBHelper, then
' reload both lists and clear the form.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarsaVia

Partial Public Class ItemsView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Enter moves focus to the next control in tab order. Buttons are left out so Enter still
    ''' presses them. Marking the event handled stops the Enter key from reaching the focused
    ''' control.
    ''' </summary>
    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing AndAlso Not TypeOf focusedElement Is Button Then
                Dim request = New TraversalRequest(FocusNavigationDirection.Next)
                focusedElement.MoveFocus(request)
                e.Handled = True
            End If
        End If
    End Sub
End Class

''' <summary>
''' One tickable category row in the item form's category list; LoadData builds a fresh set of
''' these, and LoadItemMappings ticks those mapped to the chosen item.
''' </summary>
Public Class SelectableCategory
    Inherits ViewModelBase

    Private _categoryId As Integer
    Public Property CategoryId As Integer
        Get
            Return _categoryId
        End Get
        Set(value As Integer)
            SetProperty(_categoryId, value, NameOf(CategoryId))
        End Set
    End Property

    Private _categoryName As String = ""
    Public Property CategoryName As String
        Get
            Return _categoryName
        End Get
        Set(value As String)
            SetProperty(_categoryName, value, NameOf(CategoryName))
        End Set
    End Property

    Private _isSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            SetProperty(_isSelected, value, NameOf(IsSelected))
        End Set
    End Property
End Class

Public Class ItemsViewModel
    Inherits ViewModelBase

#Region "Properties"

    ''' <summary>
    ''' The item grid's source; LoadData replaces it with a new DataView on every load, so any
    ''' filter must be applied again afterwards.
    ''' </summary>
    Private _itemsList As DataView
    Private _selectedItem As DataRowView
    Private _categoriesList As ObservableCollection(Of SelectableCategory)

    Private _itemCode As Integer
    Private _itemName As String = ""

    ' --- SEARCH & RECORD COUNT ---
    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            If SetProperty(_searchText, value, NameOf(SearchText)) Then
                ApplyFilter()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shown until the first ApplyFilter call replaces it with a count.
    ''' </summary>
    Private _recordCountText As String = "Loading..."
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            SetProperty(_recordCountText, value, NameOf(RecordCountText))
        End Set
    End Property

    Public Property ClearSearchCommand As RelayCommand

#End Region

#Region "Collections"
    Public Property ItemsList As DataView
        Get
            Return _itemsList
        End Get
        Set(value As DataView)
            SetProperty(_itemsList, value, NameOf(ItemsList))
        End Set
    End Property

    Public Property CategoriesList As ObservableCollection(Of SelectableCategory)
        Get
            Return _categoriesList
        End Get
        Set(value As ObservableCollection(Of SelectableCategory))
            SetProperty(_categoriesList, value, NameOf(CategoriesList))
        End Set
    End Property

    ''' <summary>
    ''' The grid's chosen row drives the edit fields: a row fills ItemCode and ItemName from its
    ''' columns and ticks its categories, and Nothing resets the form.
    ''' </summary>
    Public Property SelectedItem As DataRowView
        Get
            Return _selectedItem
        End Get
        Set(value As DataRowView)
            ' The branches run only when SetProperty returns True, so assigning the row that is
            ' already selected reloads nothing.
            If SetProperty(_selectedItem, value, NameOf(SelectedItem)) Then
                If _selectedItem IsNot Nothing Then
                    Me.ItemCode = Convert.ToInt32(_selectedItem("ItemCode"))
                    Me.ItemName = _selectedItem("ItemName").ToString()
                    LoadItemMappings(Me.ItemCode)
                Else
                    Me.ItemCode = 0
                    Me.ItemName = ""
                    ClearCategoriesSelection()
                End If
            End If
        End Set
    End Property
#End Region

#Region "Properties"
    Public Property ItemCode As Integer
        Get
            Return _itemCode
        End Get
        Set(value As Integer)
            SetProperty(_itemCode, value, NameOf(ItemCode))
        End Set
    End Property

    Public Property ItemName As String
        Get
            Return _itemName
        End Get
        Set(value As String)
            ' Names are kept in upper case, and Nothing becomes an empty string, so the Save check
            ' and the .Trim() calls never see Nothing.
            SetProperty(_itemName, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(ItemName))
        End Set
    End Property
#End Region

#Region "Commands"
    Public Property SaveItemCommand As RelayCommand
    Public Property DeleteItemCommand As RelayCommand
    Public Property ClearItemCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand
#End Region

    ''' <summary>
    ''' The commands are created before the first load. Delete can run only while a row is selected;
    ''' the other commands have no condition.
    ''' </summary>
    Public Sub New()
        SaveItemCommand = New RelayCommand(Sub() ExecuteItemOperation("SAVE"), Nothing)
        DeleteItemCommand = New RelayCommand(Sub() ExecuteItemOperation("DELETE"), Function() SelectedItem IsNot Nothing)
        ClearItemCommand = New RelayCommand(AddressOf ClearItem, Nothing)
        ClearSearchCommand = New RelayCommand(Sub() Me.SearchText = "", Nothing)
        RefreshCommand = New RelayCommand(Sub() LoadData(), Nothing)

        LoadData()
    End Sub

    ''' <summary>
    ''' Categories load before items, and the selection is cleared last so every category starts
    ''' unticked. Any database error is shown in a message box instead of being thrown.
    ''' </summary>
    Private Sub LoadData()
        Try
            Dim dtCategories As DataTable = DBHelper.ExecuteSettingsAdvanced("ITEM", "GET_CATEGORIES", Nothing)
            Dim tempCats As New ObservableCollection(Of SelectableCategory)()

            For Each row As DataRow In dtCategories.Rows
                tempCats.Add(New SelectableCategory() With {
                    .CategoryId = Convert.ToInt32(row("CategoryId")),
                    .CategoryName = row("CategoryName").ToString(),
                    .IsSelected = False
                })
            Next
            ' A new collection is assigned as a whole, so every tick from an earlier load is
            ' dropped.
            Me.CategoriesList = tempCats

            Dim dt As DataTable = DBHelper.ExecuteSettingsAdvanced("ITEM", "SELECT", Nothing)
            Me.ItemsList = dt.DefaultView

            ' --- APPLY SEARCH & COUNT ROWS ---
            ApplyFilter()

            Me.SelectedItem = Nothing
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading items data: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ' === SEARCH & RECORD COUNT LOGIC ===
    Private Sub ApplyFilter()
        ' This can run before the first load, or after a failed one, when there is no view to
        ' filter.
        If ItemsList Is Nothing Then Return

        Try
            If String.IsNullOrWhiteSpace(SearchText) Then
                ItemsList.RowFilter = ""
            Else
                ' Escapes quotes and brackets [, % and * so the text cannot break the filter expression
                Dim safeText As String = SearchText.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")

                ' Detect if the user searched by Item Code (number) or Item Name (text)
                Dim codeSearch As Integer
                ' TryParse runs on the trimmed, escaped text. For "12" the filter is "ItemCode =
                ' 12 OR ItemName LIKE '%12%'". For "ring's" parsing fails and the filter is
                ' "ItemName LIKE '%ring''s%'".
                If Integer.TryParse(safeText, codeSearch) Then
                    ItemsList.RowFilter = $"ItemCode = {codeSearch} OR ItemName LIKE '%{safeText}%'"
                Else
                    ItemsList.RowFilter = $"ItemName LIKE '%{safeText}%'"
                End If
            End If
            UpdateRecordCount()
        Catch ex As Exception
            ' If a weird character breaks the filter, reset it to show all items instead of crashing
            ItemsList.RowFilter = ""
            UpdateRecordCount()
        End Try
    End Sub

    ''' <summary>
    ''' DataView.Count counts only the rows that pass the current RowFilter, so the text follows the
    ''' search. A count of 1 shows "1 Item", and 0 shows "0 Items".
    ''' </summary>
    Private Sub UpdateRecordCount()
        Dim count As Integer = If(ItemsList IsNot Nothing, ItemsList.Count, 0)
        Me.RecordCountText = If(count = 1, "1 Item", $"{count} Items")
    End Sub

    ''' <summary>
    ''' Every tick is cleared first, so categories from the previously selected item never stay
    ''' ticked. Nothing happens if the categories have not loaded.
    ''' </summary>
    Private Sub LoadItemMappings(code As Integer)
        If CategoriesList IsNot Nothing Then
            For Each cat In CategoriesList
                cat.IsSelected = False
            Next

            Try
                Dim dt As DataTable = DBHelper.ExecuteSettingsAdvanced("ITEM", "GET_CATEGORY_MAPPINGS", New With {.ItemCode = code})
                For Each row As DataRow In dt.Rows
                    Dim catId As Integer = Convert.ToInt32(row("CategoryId"))
                    ' A mapping whose category is not in the loaded list is skipped without
                    ' notice.
                    Dim matchingCat = CategoriesList.FirstOrDefault(Function(c) c.CategoryId = catId)
                    If matchingCat IsNot Nothing Then matchingCat.IsSelected = True
                Next
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error loading item category mappings: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try
        End If
    End Sub

    Private Sub ClearCategoriesSelection()
        If CategoriesList IsNot Nothing Then
            For Each cat In CategoriesList
                cat.IsSelected = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Setting SelectedItem to Nothing resets the fields only when the selection actually changes.
    ''' The explicit resets below also cover the case where nothing was selected.
    ''' </summary>
    Private Sub ClearItem()
        Me.SelectedItem = Nothing
        Me.ItemCode = 0
        Me.ItemName = ""
        ClearCategoriesSelection()
    End Sub

    ''' <summary>
    ''' SAVE checks the input, writes the name, then syncs the category mappings. DELETE asks for
    ''' confirmation first. Both reload the data and clear the form on success.
    ''' </summary>
    Private Sub ExecuteItemOperation(opMode As String)
        If opMode = "SAVE" Then
            ' ItemCode is 0 after Clear until a code is typed in, so a new item needs its code entered.
            If ItemCode <= 0 OrElse String.IsNullOrWhiteSpace(ItemName) Then
                MessageBoxHelper.MsgBox("Please enter a valid Item Code and Item Name.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            ' CategoriesList is read without a null check; it is set by a successful LoadData.
            Dim selectedCats = CategoriesList.Where(Function(c) c.IsSelected).ToList()
            If selectedCats.Count = 0 Then
                MessageBoxHelper.MsgBox("Please select at least one Category in the list box.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            Try
                ' The name already arrives in upper case from the ItemName setter; trimming here
                ' drops outer spaces before it is stored.
                DBHelper.ExecuteSettingsAdvancedNonQuery("ITEM", "UPDATE_NAME", New With {.ItemCode = ItemCode, .ItemName = ItemName.Trim().ToUpper()})

                Dim existingMappings As DataTable = DBHelper.ExecuteSettingsAdvanced("ITEM", "GET_CATEGORY_MAPPINGS", New With {.ItemCode = ItemCode})
                Dim selectedIds = selectedCats.Select(Function(c) c.CategoryId).ToList()

                ' Only links that are no longer ticked are removed. For existing categories {1,2}
                ' and ticked {2,3}, category 1 is deleted here, and 2 and 3 are then sent to
                ' SAVE_MAPPING.
                For Each row As DataRow In existingMappings.Rows
                    Dim existingId As Integer = Convert.ToInt32(row("CategoryId"))
                    If Not selectedIds.Contains(existingId) Then
                        DBHelper.ExecuteSettingsAdvancedNonQuery("ITEM", "DELETE_MAPPING", New With {.ItemCode = ItemCode, .CategoryId = existingId})
                    End If
                Next

                ' Every ticked category is sent, including ones already linked, so the item name
                ' travels with each mapping.
                For Each cat In selectedCats
                    DBHelper.ExecuteSettingsAdvancedNonQuery("ITEM", "SAVE_MAPPING", New With {.ItemCode = ItemCode, .CategoryId = cat.CategoryId, .ItemName = ItemName.Trim().ToUpper()})
                Next

                ' The reload comes before ClearItem, and ClearItem unticks the freshly built
                ' categories. A failure in any earlier call skips the reload and the clearing.
                LoadData()
                ClearItem()
                MessageBoxHelper.MsgBox("Item details saved successfully!", MsgBoxStyle.Information, "Success")
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error saving item: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try

        ElseIf opMode = "DELETE" Then
            If Me.SelectedItem IsNot Nothing Then
                ' Only a Yes answer deletes; the prompt shows the row's ItemName value.
                If MsgBoxResult.Yes = MessageBoxHelper.MsgBox($"Are you sure you want to delete item code {Me.SelectedItem("ItemName")}?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Confirm Delete") Then
                    Try
                        ' The code is read from the grid row, not from the ItemCode field, so
                        ' edits typed into the form do not change which item is deleted.
                        DBHelper.ExecuteSettingsAdvancedNonQuery("ITEM", "DELETE", New With {.ItemCode = Convert.ToInt32(Me.SelectedItem("ItemCode"))})
                        LoadData()
                        ClearItem()
                        MessageBoxHelper.MsgBox("Item deleted successfully.", MsgBoxStyle.Information, "Deleted")
                    Catch ex As Exception
                        MessageBoxHelper.MsgBox("Error deleting item: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                    End Try
                End If
            End If
        End If
    End Sub

End Class

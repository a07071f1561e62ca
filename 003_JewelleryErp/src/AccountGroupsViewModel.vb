' Keeps an editable form for account groups over a DataView that DBHelper.ExecuteAccGroups fills
' with the "GET_ALL" action, and sends the form back with "SAVE_GROUP" or "DELETE_GROUP". Picking
' a row copies its columns into the form properties and turns on edit mode. ClearForm restores the
' defaults and turns edit mode off. The parent lookup is rebuilt from the loaded table each time
' the selection or the list changes, leaving out the current group. Save and delete reload the
' list after a reported success, and every outcome is shown through MessageBoxHelper rather than
' thrown.
Imports System.ComponentModel
Imports System.Data
Imports BizObjs
Imports GarsaVia
Imports System.Windows

''' <summary>
''' One choice in the parent-group list; ToString returns DisplayName so a control showing the item
''' without a template shows the "GID - Name" text.
''' </summary>
Public Class ParentGroupItem
    Public Property Gid As String = ""
    Public Property DisplayName As String = ""
    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class

Public Class AccountGroupsViewModel
    Inherits ViewModelBase

    Private _groupsList As DataView
    Private _selectedGroup As DataRowView
    Private _gid As String = ""
    Private _gname As String = ""
    Private _parentId As String = ""
    ''' <summary>
    ''' These defaults match the first entries of CategoriesList and NaturesList and the values
    ''' ClearForm restores.
    ''' </summary>
    Private _category As String = "ASSET"
    Private _nature As String = "DEBIT"
    Private _affectProfit As Boolean = False
    Private _allowSubGroups As Boolean = True
    Private _isSystemGroup As Boolean = False
    Private _description As String = ""
    Private _sortOrder As Integer = 0
    Private _isActive As Boolean = True
    Private _isEditMode As Boolean = False
    Private _parentGroupsLookup As List(Of ParentGroupItem)

    Public Property IsEditMode() As Boolean
        Get
            Return _isEditMode
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_isEditMode, value, "IsEditMode")
        End Set
    End Property

    Public Property GroupsList() As DataView
        Get
            Return _groupsList
        End Get
        Set(ByVal value As DataView)
            Me.SetProperty(_groupsList, value, "GroupsList")
        End Set
    End Property

    Public Property SelectedGroup() As DataRowView
        Get
            Return _selectedGroup
        End Get
        Set(ByVal value As DataRowView)
            ' The form is refilled only when SetProperty returns True, so assigning the row that
            ' is already selected does nothing.
            If Me.SetProperty(_selectedGroup, value, "SelectedGroup") Then
                If _selectedGroup IsNot Nothing Then
                    Gid = _selectedGroup("Gid").ToString()
                    ' Gid is set first because the lookup leaves it out, and the new list, which
                    ' still holds every other group, is in place before ParentId is assigned.
                    ParentGroupsLookup = ParentLookupExcluding(Gid)
                    Gname = _selectedGroup("Gname").ToString()
                    ' A DBNull parent becomes "", which matches the blank first entry of the
                    ' lookup and means no parent.
                    ParentId = If(_selectedGroup("ParentId") Is DBNull.Value, "", _selectedGroup("ParentId").ToString())
                    Category = _selectedGroup("Category").ToString()
                    Nature = _selectedGroup("Nature").ToString()
                    ' These columns are expected to be non-null; Convert.ToBoolean accepts bit or
                    ' numeric 0/1 values as well as "True"/"False" text.
                    AffectProfit = Convert.ToBoolean(_selectedGroup("AffectProfit"))
                    AllowSubGroups = Convert.ToBoolean(_selectedGroup("AllowSubGroups"))
                    IsSystemGroup = Convert.ToBoolean(_selectedGroup("IsSystemGroup"))
                    Description = If(_selectedGroup("Description") Is DBNull.Value, "", _selectedGroup("Description").ToString())
                    SortOrder = Convert.ToInt32(_selectedGroup("SortOrder"))
                    IsActive = Convert.ToBoolean(_selectedGroup("IsActive"))
                    IsEditMode = True
                Else
                    ' When ClearForm itself clears the selection, ClearForm runs a second time
                    ' from here, and its own SelectedGroup = Nothing then makes no change, so the
                    ' recursion stops.
                    ClearForm()
                End If
            End If
        End Set
    End Property

    Public Property Gid() As String
        Get
            Return _gid
        End Get
        Set(ByVal value As String)
            ' Nothing becomes "" and any other text is upper-cased, e.g. "cash" is stored as
            ' "CASH"; Gname below follows the same rule.
            Me.SetProperty(_gid, If(value IsNot Nothing, value.ToUpper(), ""), "Gid")
        End Set
    End Property

    Public Property Gname() As String
        Get
            Return _gname
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_gname, If(value IsNot Nothing, value.ToUpper(), ""), "Gname")
        End Set
    End Property

    Public Property ParentId() As String
        Get
            Return _parentId
        End Get
        Set(ByVal value As String)
            ' Stored exactly as given; SaveGroup trims and upper-cases it before sending.
            Me.SetProperty(_parentId, value, "ParentId")
        End Set
    End Property

    Public Property Category() As String
        Get
            Return _category
        End Get
        Set(ByVal value As String)
            ' Upper-casing lets a row value such as "asset" match the CategoriesList entry, and
            ' Nothing falls back to the default "ASSET"; Nature works the same way with "DEBIT".
            Me.SetProperty(_category, If(value IsNot Nothing, value.ToUpper(), "ASSET"), "Category")
        End Set
    End Property

    Public Property Nature() As String
        Get
            Return _nature
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_nature, If(value IsNot Nothing, value.ToUpper(), "DEBIT"), "Nature")
        End Set
    End Property

    Public Property AffectProfit() As Boolean
        Get
            Return _affectProfit
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_affectProfit, value, "AffectProfit")
        End Set
    End Property

    Public Property AllowSubGroups() As Boolean
        Get
            Return _allowSubGroups
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_allowSubGroups, value, "AllowSubGroups")
        End Set
    End Property

    Public Property IsSystemGroup() As Boolean
        Get
            Return _isSystemGroup
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_isSystemGroup, value, "IsSystemGroup")
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_description, value, "Description")
        End Set
    End Property

    Public Property SortOrder() As Integer
        Get
            Return _sortOrder
        End Get
        Set(ByVal value As Integer)
            Me.SetProperty(_sortOrder, value, "SortOrder")
        End Set
    End Property

    Public Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_isActive, value, "IsActive")
        End Set
    End Property

    Public Property ParentGroupsLookup() As List(Of ParentGroupItem)
        Get
            Return _parentGroupsLookup
        End Get
        Set(ByVal value As List(Of ParentGroupItem))
            Me.SetProperty(_parentGroupsLookup, value, "ParentGroupsLookup")
        End Set
    End Property

    ''' <summary>
    ''' Fixed choices for the form. The Category and Nature setters upper-case their input, so
    ''' stored values compare equal to these entries.
    ''' </summary>
    Public ReadOnly Property CategoriesList As New List(Of String)() From {"ASSET", "LIABILITY", "INCOME", "EXPENSE"}
    Public ReadOnly Property NaturesList As New List(Of String)() From {"DEBIT", "CREDIT"}

    Public Property SaveCommand() As RelayCommand
    Public Property DeleteCommand() As RelayCommand
    Public Property AddNewCommand() As RelayCommand
    Public Property RefreshCommand() As RelayCommand

    Public Sub New()
        ' Initialize Commands
        SaveCommand = New RelayCommand(AddressOf SaveGroup)
        ' Delete can run only while a row is selected, because DeleteGroup reads the group from
        ' that row and not from the form fields.
        DeleteCommand = New RelayCommand(AddressOf DeleteGroup, Function() SelectedGroup IsNot Nothing)
        AddNewCommand = New RelayCommand(AddressOf ClearForm)
        RefreshCommand = New RelayCommand(AddressOf LoadData)

        ' Initial Data Retrieval
        LoadData()
    End Sub

    ''' <summary>
    ''' Reloads all groups. A Nothing result is replaced by an empty table so GroupsList is never
    ''' Nothing after a successful call.
    ''' </summary>
    Private Sub LoadData()
        Try
            Dim dt As DataTable = DBHelper.ExecuteAccGroups("GET_ALL", Nothing)
            If dt Is Nothing Then dt = New DataTable()

            ' Must be assigned before the lookup is built, because ParentLookupExcluding reads
            ' _groupsList.Table.
            GroupsList = dt.DefaultView

            ' Populate parent group selection source list. In edit mode, only the group itself is
            ' left out so it cannot be picked as its own parent; its descendants stay in the list.
            ' The list is rebuilt whenever a group is selected.
            ParentGroupsLookup = ParentLookupExcluding(If(IsEditMode, Gid, Nothing))

            ' Reposition selector if empty
            If dt.Rows.Count > 0 AndAlso SelectedGroup Is Nothing Then
                ' Only when nothing is selected, as at startup or after ClearForm, the first row
                ' is selected, which fills the form and turns on edit mode.
                SelectedGroup = GroupsList(0)
            End If
        Catch ex As Exception
            ' Errors are shown, not thrown; GroupsList and the form keep their previous values.
            MessageBoxHelper.MsgBox("Error loading account groups: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the parent lookup from the loaded table, leaving out the given group.
    ''' </summary>
    Private Function ParentLookupExcluding(ByVal excludeGid As String) As List(Of ParentGroupItem)
        ' The leading blank entry with Gid "" stands for no parent and matches the "" that
        ' ParentId holds for a DBNull or cleared parent.
        Dim lookupList As New List(Of ParentGroupItem)() From {New ParentGroupItem() With {.Gid = "", .DisplayName = ""}}
        If _groupsList Is Nothing OrElse _groupsList.Table Is Nothing Then Return lookupList
        ' Reads the underlying table rows, so any sort or RowFilter on the view does not change
        ' the lookup.
        For Each row As DataRow In _groupsList.Table.Rows
            Dim rowGid As String = row("Gid").ToString()
            ' VB treats Nothing as "" in string comparison, so passing Nothing or "" excludes only
            ' a row whose Gid is empty. Example: rows G01 and G02 with excludeGid "G01" give the
            ' blank entry plus "G02 - <name>".
            If rowGid <> excludeGid Then
                lookupList.Add(New ParentGroupItem() With {.Gid = rowGid, .DisplayName = $"{rowGid} - {row("Gname")}"})
            End If
        Next
        Return lookupList
    End Function

    ''' <summary>
    ''' Gid is cleared before the lookup is rebuilt so that no group is left out of the list for a
    ''' new entry.
    ''' </summary>
    Private Sub ClearForm()
        Gid = ""
        ParentGroupsLookup = ParentLookupExcluding(Gid)
        Gname = ""
        ParentId = ""
        Category = "ASSET"
        Nature = "DEBIT"
        AffectProfit = False
        AllowSubGroups = True
        IsSystemGroup = False
        Description = ""
        SortOrder = 0
        IsActive = True
        IsEditMode = False
        ' Set last so the deselect reaches the setter after every field already holds its default.
        SelectedGroup = Nothing
    End Sub

    Private Sub SaveGroup()
        ' Whitespace-only IDs and names are rejected here, before any database call.
        If String.IsNullOrWhiteSpace(Gid) Then
            MessageBoxHelper.MsgBox("Please enter a valid Group ID.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        If String.IsNullOrWhiteSpace(Gname) Then
            MessageBoxHelper.MsgBox("Please enter a Group Name.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        Try
            ' Strings are trimmed and the booleans sent as 1 or 0. A blank ParentId is sent as ""
            ' and " g01 " becomes "G01"; Gname needs no upper-casing here because its setter
            ' already did it.
            Dim bizobj = New With {
                .Gid = Gid.Trim().ToUpper(),
                .Gname = Gname.Trim(),
                .ParentId = If(String.IsNullOrWhiteSpace(ParentId), "", ParentId.Trim().ToUpper()),
                .Category = Category,
                .Nature = Nature,
                .AffectProfit = If(AffectProfit <> False, 1, 0),
                .AllowSubGroups = If(AllowSubGroups <> False, 1, 0),
                .IsSystemGroup = If(IsSystemGroup <> False, 1, 0),
                .Description = If(String.IsNullOrWhiteSpace(Description), "", Description.Trim()),
                .SortOrder = SortOrder,
                .IsActive = If(IsActive <> False, 1, 0)
            }

            Dim resultDt As DataTable = DBHelper.ExecuteAccGroups("SAVE_GROUP", bizobj)

            If resultDt IsNot Nothing AndAlso resultDt.Rows.Count > 0 Then
                ' A result table without Status or Message columns counts as success with a
                ' default message; any Status text other than "SUCCESS" is shown as a save error.
                Dim status As String = If(resultDt.Columns.Contains("Status"), resultDt.Rows(0)("Status").ToString(), "SUCCESS")
                Dim msg As String = If(resultDt.Columns.Contains("Message"), resultDt.Rows(0)("Message").ToString(), "Account Group details saved successfully!")

                If status = "SUCCESS" Then
                    ' The reload happens before the message so the list already reflects the save
                    ' while the message is showing.
                    LoadData()
                    MessageBoxHelper.MsgBox(msg, MsgBoxStyle.Information, "Success")
                Else
                    ' On a reported failure the form is left as it is so the entries can be
                    ' corrected and saved again.
                    MessageBoxHelper.MsgBox(msg, MsgBoxStyle.Critical, "Save Error")
                End If
            Else
                ' A Nothing or empty result is treated as a success.
                LoadData()
                MessageBoxHelper.MsgBox("Account Group details saved successfully!", MsgBoxStyle.Information, "Success")
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error saving account group: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub DeleteGroup()
        If SelectedGroup IsNot Nothing Then
            ' Gid and name come from the selected row, so unsaved edits to the Gid field do not
            ' change which group is deleted.
            Dim selectedGid As String = SelectedGroup("Gid").ToString()
            Dim selectedGname As String = SelectedGroup("Gname").ToString()

            Dim result As MsgBoxResult = MessageBoxHelper.MsgBox($"Are you sure you want to delete account group '{selectedGname}' ({selectedGid})?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Confirm Delete")

            ' Any answer other than Yes leaves everything unchanged.
            If result = MsgBoxResult.Yes Then
                Try
                    Dim bizobj = New With {.Gid = selectedGid}
                    Dim resultDt As DataTable = DBHelper.ExecuteAccGroups("DELETE_GROUP", bizobj)

                    If resultDt IsNot Nothing AndAlso resultDt.Rows.Count > 0 Then
                        Dim status As String = If(resultDt.Columns.Contains("Status"), resultDt.Rows(0)("Status").ToString(), "SUCCESS")
                        Dim msg As String = If(resultDt.Columns.Contains("Message"), resultDt.Rows(0)("Message").ToString(), "Account Group deleted successfully.")

                        If status = "SUCCESS" Then
                            ' The form is cleared before the reload so SelectedGroup is Nothing,
                            ' which lets LoadData select the first remaining row instead of
                            ' keeping the deleted one.
                            ClearForm()
                            LoadData()
                            MessageBoxHelper.MsgBox(msg, MsgBoxStyle.Information, "Deleted")
                        Else
                            ' On a reported failure the selection and form stay as they were.
                            MessageBoxHelper.MsgBox(msg, MsgBoxStyle.Critical, "Delete Error")
                        End If
                    Else
                        ' A Nothing or empty result is handled like a success, clearing and
                        ' reloading in the same order.
                        ClearForm()
                        LoadData()
                        MessageBoxHelper.MsgBox("Account Group deleted successfully.", MsgBoxStyle.Information, "Deleted")
                    End If
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error deleting account group: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                End Try
            End If
        End If
    End Sub

End Class

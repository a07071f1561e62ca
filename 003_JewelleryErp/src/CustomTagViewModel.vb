' Loads the list of tag types from the database when the view model is constructed and selects the
' first one. Selecting a tag fills the editable weight from a weight stored in this PC's registry,
' or from the database weight when none is stored. Save checks the edited weight against the tag's
' tolerance band and writes it only to the local registry, so the database row stays unchanged.
Imports GarsaVia

Public Class CustomTagViewModel
    Inherits ViewModelBase

    Private _window As CustomTagWindow

    Public Sub New(window As CustomTagWindow)
        _window = window
        LoadAvailableTags()
    End Sub

    Private _availableTags As List(Of TagLookupItem)
    Public Property AvailableTags As List(Of TagLookupItem)
        Get
            Return _availableTags
        End Get
        Set(value As List(Of TagLookupItem))
            SetProperty(_availableTags, value, "AvailableTags")
        End Set
    End Property

    Private _selectedTag As TagLookupItem
    Public Property SelectedTag As TagLookupItem
        Get
            Return _selectedTag
        End Get
        Set(value As TagLookupItem)
            ' The dependent weights are refreshed only when SetProperty reports a change, so
            ' picking the same tag again keeps any weight the user has already typed.
            If SetProperty(_selectedTag, value, "SelectedTag") Then
                If _selectedTag IsNot Nothing Then
                    ' Load local registry weight if set on this PC
                    Dim rWt = AppUtils.GetRegistryTagWeight(_selectedTag.TagCode)
                    ' Use the registry value if > 0, else fall back to the DB value
                    ExistingTagWt = If(rWt > 0, rWt, _selectedTag.TagWt)

                    ' Editing starts from the effective current weight. For example, a registry
                    ' value of 0 and a database TagWt of 2.5 give ExistingTagWt = NewTagWt = 2.5.
                    NewTagWt = ExistingTagWt
                    CorrFactorDisplay = _selectedTag.CorrFactor
                Else
                    ' Clearing the selection zeroes all three displayed values.
                    ExistingTagWt = 0
                    NewTagWt = 0
                    CorrFactorDisplay = 0
                End If
            End If
        End Set
    End Property

    Private _existingTagWt As Decimal = 0
    Public Property ExistingTagWt As Decimal
        Get
            Return _existingTagWt
        End Get
        Set(value As Decimal)
            SetProperty(_existingTagWt, value, "ExistingTagWt")
        End Set
    End Property

    Private _newTagWt As Decimal = 0
    Public Property NewTagWt As Decimal
        Get
            Return _newTagWt
        End Get
        Set(value As Decimal)
            SetProperty(_newTagWt, value, "NewTagWt")
        End Set
    End Property

    Private _corrFactorDisplay As Decimal = 0
    Public Property CorrFactorDisplay As Decimal
        Get
            Return _corrFactorDisplay
        End Get
        Set(value As Decimal)
            SetProperty(_corrFactorDisplay, value, "CorrFactorDisplay")
        End Set
    End Property

    Private Sub LoadAvailableTags()
        Try
            ' Every field except CorrFactor is read without a DBNull check, so a null TagCode,
            ' TagName or TagWt makes Convert throw, and the Catch block below handles it.
            Dim dt = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_TAGS", Nothing)
            Dim list = New List(Of TagLookupItem)
            For Each row As DataRow In dt.Rows
                ' CorrFactor is optional. A missing column or a DBNull gives 0, which shrinks the
                ' allowed range in Save to exactly TagWt.
                list.Add(New TagLookupItem With {
                    .TagCode = Convert.ToInt32(row("TagCode")),
                    .TagName = row("TagName").ToString(),
                    .TagWt = Convert.ToDecimal(row("TagWt")),
                    .CorrFactor = If(row.Table.Columns.Contains("CorrFactor") AndAlso Not IsDBNull(row("CorrFactor")), Convert.ToDecimal(row("CorrFactor")), 0)
                })
            Next

            ' The list is assigned before the selection, so the first item is in the bound list
            ' when the SelectedTag setter runs and loads its weights.
            AvailableTags = list
            If list.Count > 0 Then
                SelectedTag = list(0)
            End If
        Catch ex As Exception
            ' On failure the list is empty and SelectedTag stays Nothing, so Save rejects with the
            ' select-a-tag message.
            AvailableTags = New List(Of TagLookupItem)
            MessageBoxHelper.MsgBox("Error loading tag types: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Public Function Save() As Boolean
        If SelectedTag Is Nothing Then
            MessageBoxHelper.MsgBox("Please select a tag type.", MsgBoxStyle.Exclamation, "Validation Error")
            Return False
        End If

        ' The band is built from the database TagWt, not from the registry value. For example,
        ' TagWt 5.000 with CorrFactor 0.200 allows 4.800 to 5.200, so 5.250 is rejected and 5.200
        ' is accepted.
        Dim min = SelectedTag.TagWt - SelectedTag.CorrFactor
        Dim max = SelectedTag.TagWt + SelectedTag.CorrFactor

        If NewTagWt < min OrElse NewTagWt > max Then
            MessageBoxHelper.MsgBox($"Tag weight ({NewTagWt:F3}g) must be within +/- {SelectedTag.CorrFactor:F3}g of the default weight {SelectedTag.TagWt:F3}g." & vbCrLf &
                                    $"Allowed range: {min:F3}g to {max:F3}g.", MsgBoxStyle.Exclamation, "Validation Error")
            Return False
        End If

        Try
            ' This persists per machine only. The next selection of this tag on this PC picks the
            ' value up through GetRegistryTagWeight.
            AppUtils.SaveRegistryTagWeight(SelectedTag.TagCode, NewTagWt)
            MessageBoxHelper.MsgBox($"Local weight for '{SelectedTag.TagName}' saved successfully on this PC!", MsgBoxStyle.Information, "Settings Saved")
            Return True
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error saving local settings: " & ex.Message, MsgBoxStyle.Critical, "Error")
            Return False
        End Try
    End Function

End Class

''' <summary>
''' Represents a tag item used for custom tag operations, containing identifying information, name, weight, and
''' correction factor.
''' </summary>
''' <remarks>This class is typically used to encapsulate data related to a tag, such as its unique code,
''' display name, weight value, and correction factor.</remarks>
Public Class TagLookupItem
    Public Property TagCode As Integer
    Public Property TagName As String
    Public Property TagWt As Decimal
    Public Property CorrFactor As Decimal
End Class

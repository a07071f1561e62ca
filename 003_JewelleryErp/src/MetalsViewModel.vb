' Backs a two-level metals screen: a list of metals and, for the selected metal, its purities,
' each mirrored in editable form fields. Picking a metal copies its columns into MetalName and
' BaseRate and reloads PuritiesList by that metal's id. Picking a purity fills the purity fields
' the same way. Save and delete commands send the form fields through DBHelper's settings calls,
' keyed by METAL or PURITY plus an operation name, then reload the affected list. LoadData runs
' from the constructor and selects the first metal, which in turn triggers the first purity load.
Imports System.Windows
Imports GarsaVia

''' <summary>
''' ViewModel class for managing Metal and Purity details settings.
''' </summary>
Partial Public Class MetalsViewModel
    Inherits ViewModelBase

#Region "Properties"
    Private _metalsList As DataView
    ''' <summary>
    ''' View over the table returned by the METAL select; LoadData replaces it wholesale on every
    ''' reload.
    ''' </summary>
    Public Property MetalsList As DataView
        Get
            Return _metalsList
        End Get
        Set(value As DataView)
            SetProperty(_metalsList, value)
        End Set
    End Property

    Private _puritiesList As DataView
    ''' <summary>
    ''' Holds only the purities of the currently selected metal, and is Nothing while no metal is
    ''' selected.
    ''' </summary>
    Public Property PuritiesList As DataView
        Get
            Return _puritiesList
        End Get
        Set(value As DataView)
            SetProperty(_puritiesList, value)
        End Set
    End Property

    Private _selectedMetal As DataRowView
    Public Property SelectedMetal As DataRowView
        Get
            Return _selectedMetal
        End Get
        Set(value As DataRowView)
            ' The body runs only when SetProperty reports a change, so re-assigning the same row
            ' does not reload purities.
            If SetProperty(_selectedMetal, value) Then
                If _selectedMetal IsNot Nothing Then
                    ' The row's values are copied into the form fields; editing the fields does
                    ' not touch the row until a SAVE reloads the list.
                    MetalName = _selectedMetal("MetalName").ToString()
                    ' Convert.ToDecimal throws on DBNull, so BaseRate must be non-null in every
                    ' row.
                    BaseRate = Convert.ToDecimal(_selectedMetal("BaseRate"))

                    ' Load corresponding purities when metal changes
                    Dim metalId As Integer = Convert.ToInt32(_selectedMetal("MetalId"))
                    ' Purities are re-queried on every metal change, so PuritiesList always
                    ' matches the selected MetalId.
                    LoadPuritiesForMetal(metalId)
                Else
                    MetalName = ""
                    BaseRate = 0
                    ' Clearing the selection also empties the purity list, so no purities from a
                    ' previous metal stay visible.
                    PuritiesList = Nothing
                End If
            End If
        End Set
    End Property

    Private _selectedPurity As DataRowView
    Public Property SelectedPurity As DataRowView
        Get
            Return _selectedPurity
        End Get
        Set(value As DataRowView)
            If SetProperty(_selectedPurity, value) Then
                If _selectedPurity IsNot Nothing Then
                    PurityName = _selectedPurity("PurityName").ToString()
                    ' Karat, Fineness and Rate must all be non-null in the row, since
                    ' Convert.ToDecimal throws on DBNull.
                    Karat = Convert.ToDecimal(_selectedPurity("Karat"))
                    Fineness = Convert.ToDecimal(_selectedPurity("Fineness"))
                    PurityRate = Convert.ToDecimal(_selectedPurity("Rate"))
                Else
                    PurityName = ""
                    Karat = 0
                    Fineness = 0
                    PurityRate = 0
                End If
            End If
        End Set
    End Property

#Region "Metal Properties"
    Private _metalName As String = ""
    Public Property MetalName As String
        Get
            Return _metalName
        End Get
        Set(value As String)
            ' Names are stored upper-cased and null becomes an empty string, so typing "gold"
            ' shows and saves as "GOLD".
            SetProperty(_metalName, If(value IsNot Nothing, value.ToUpper(), ""))
        End Set
    End Property

    Private _baseRate As Decimal = 0
    Public Property BaseRate As Decimal
        Get
            Return _baseRate
        End Get
        Set(value As Decimal)
            SetProperty(_baseRate, value)
        End Set
    End Property
#End Region

#Region "Purity Properties"
    Private _purityName As String = ""
    Public Property PurityName As String
        Get
            Return _purityName
        End Get
        Set(value As String)
            SetProperty(_purityName, value)
        End Set
    End Property

    Private _karat As Decimal = 0
    Public Property Karat As Decimal
        Get
            Return _karat
        End Get
        Set(value As Decimal)
            SetProperty(_karat, value)
        End Set
    End Property

    Private _fineness As Decimal = 0
    Public Property Fineness As Decimal
        Get
            Return _fineness
        End Get
        Set(value As Decimal)
            SetProperty(_fineness, value)
        End Set
    End Property

    Private _purityRate As Decimal = 0
    Public Property PurityRate As Decimal
        Get
            Return _purityRate
        End Get
        Set(value As Decimal)
            SetProperty(_purityRate, value)
        End Set
    End Property
#End Region

#End Region

#Region "Commands"
    Public Property SaveMetalCommand As RelayCommand
    Public Property DeleteMetalCommand As RelayCommand
    Public Property SavePurityCommand As RelayCommand
    Public Property DeletePurityCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand
    Public Property AddNewMetalCommand As RelayCommand
    Public Property AddNewPurityCommand As RelayCommand
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Commands are built before LoadData so the selection cascade it starts finds them in place;
    ''' the database is queried as soon as the view model is created.
    ''' </summary>
    Public Sub New()
        ' Initialize Metal Commands
        SaveMetalCommand = New RelayCommand(Sub() ExecuteMetalOperation("SAVE"))
        ' The CanExecute delegate keeps delete disabled while no metal is selected.
        DeleteMetalCommand = New RelayCommand(Sub() ExecuteMetalOperation("DELETE"), Function() SelectedMetal IsNot Nothing)

        ' Initialize Purity Commands
        SavePurityCommand = New RelayCommand(Sub() ExecutePurityOperation("SAVE"))
        DeletePurityCommand = New RelayCommand(Sub() ExecutePurityOperation("DELETE"), Function() SelectedPurity IsNot Nothing)

        ' Form Commands
        AddNewMetalCommand = New RelayCommand(AddressOf AddNewMetal)
        AddNewPurityCommand = New RelayCommand(AddressOf AddNewPurity)
        RefreshCommand = New RelayCommand(Sub() LoadData())

        ' Loads metals and, through SelectedMetal, the first metal's purities.
        LoadData()
    End Sub
#End Region


#Region "Data Operations"
    ''' <summary>
    ''' Reloading always moves the selection to the first row, so after a save or delete the edited
    ''' metal is not kept selected.
    ''' </summary>
    Private Sub LoadData()
        Dim dtMetals As DataTable = DBHelper.ExecuteSettingsAdvanced("METAL", "SELECT", Nothing)
        MetalsList = dtMetals.DefaultView

        If dtMetals.Rows.Count > 0 Then
            ' Assigning the first row runs the SelectedMetal setter, which fills MetalName and
            ' BaseRate and loads its purities.
            SelectedMetal = MetalsList(0)
        Else
            ' An empty table clears the metal fields and the purity list through the setter.
            SelectedMetal = Nothing
        End If
    End Sub

    ''' <summary>
    ''' With no selection, the next SAVE sends MetalId 0; the fields are reset explicitly because
    ''' the setter does nothing when SelectedMetal was already Nothing.
    ''' </summary>
    Private Sub AddNewMetal()
        SelectedMetal = Nothing
        MetalName = ""
        BaseRate = 0
    End Sub

    ''' <summary>
    ''' Same pattern as AddNewMetal: PurityId becomes 0 on the next save, and the fields are cleared
    ''' even if nothing was selected before.
    ''' </summary>
    Private Sub AddNewPurity()
        SelectedPurity = Nothing
        PurityName = ""
        Karat = 0
        Fineness = 0
        PurityRate = 0
    End Sub

    ''' <summary>
    ''' Loads purity details corresponding to the selected metal id.
    ''' </summary>
    ''' <param name="metalId"></param>
    Private Sub LoadPuritiesForMetal(metalId As Integer)
        ' The key name matches the column name used elsewhere in these settings calls.
        Dim params As New Dictionary(Of String, Object)
        params("MetalId") = metalId
        Dim dtPurities As DataTable = DBHelper.ExecuteSettingsAdvanced("PURITY", "SELECT", params)
        PuritiesList = dtPurities.DefaultView
    End Sub
#End Region

#Region "Metal Database Operations"
    ''' <summary>
    ''' Manages saving or deleting Metal details.
    ''' </summary>
    ''' <param name="opMode">SAVE or DELETE</param>
    Private Sub ExecuteMetalOperation(opMode As String)
        If opMode = "SAVE" Then
            ' Only SAVE validates the name; whitespace-only input is rejected the same as empty.
            If String.IsNullOrWhiteSpace(MetalName) Then
                MessageBoxHelper.MsgBox("Please enter a valid Metal Name.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            ' Stays 0 when no metal is selected, the state AddNewMetal puts the form in; otherwise
            ' the selected row's id is sent.
            Dim metalId As Integer = 0
            If SelectedMetal IsNot Nothing Then
                metalId = Convert.ToInt32(SelectedMetal("MetalId"))
            End If

            Dim params As New Dictionary(Of String, Object)
            params("MetalId") = metalId
            ' Trimmed and upper-cased again before sending, so "  silver " is saved as "SILVER".
            params("MetalName") = MetalName.Trim().ToUpper()
            params("BaseRate") = BaseRate

            Try
                DBHelper.ExecuteSettingsAdvancedNonQuery("METAL", "SAVE", params)
                ' The reload happens before the success message and re-selects the first metal; on
                ' failure the form keeps the typed values.
                LoadData()
                MessageBoxHelper.MsgBox("Metal details saved successfully!", MsgBoxStyle.Information, "Success")
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error saving metal details: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try

        ElseIf opMode = "DELETE" Then
            ' Guards the case where the command runs even though its CanExecute check would have
            ' blocked it.
            If SelectedMetal Is Nothing Then Return
            If MessageBoxHelper.MsgBox($"Are you sure you want to delete metal {SelectedMetal("MetalName")}?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete") = MsgBoxResult.Yes Then
                Dim params As New Dictionary(Of String, Object)
                ' The raw column value is passed unconverted, unlike SAVE, which sends an Integer.
                params("MetalId") = SelectedMetal("MetalId")

                Try
                    DBHelper.ExecuteSettingsAdvancedNonQuery("METAL", "DELETE", params)
                    LoadData()
                    MessageBoxHelper.MsgBox("Metal deleted successfully.", MsgBoxStyle.Information, "Deleted")
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error deleting metal: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                End Try
            End If
        End If
    End Sub
#End Region

#Region "Purity Database Operations"
    ''' <summary>
    ''' Manages saving or deleting Purity details.
    ''' </summary>
    ''' <param name="opMode">SAVE or DELETE</param>
    Private Sub ExecutePurityOperation(opMode As String)
        If opMode = "SAVE" Then
            ' A purity is always saved under the selected metal's MetalId, so saving without a
            ' metal is refused.
            If SelectedMetal Is Nothing Then
                MessageBoxHelper.MsgBox("Please select a Metal first.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            ' Karat and Fineness must be positive, while PurityRate may be zero.
            If String.IsNullOrWhiteSpace(PurityName) OrElse Karat <= 0 OrElse Fineness <= 0 Then
                MessageBoxHelper.MsgBox("Please enter a valid Purity Name, Karat, and Fineness.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            ' 0 when no purity is selected, which AddNewPurity arranges.
            Dim purityId As Integer = 0
            If SelectedPurity IsNot Nothing Then
                purityId = Convert.ToInt32(SelectedPurity("PurityId"))
            End If

            Dim params As New Dictionary(Of String, Object)
            params("PurityId") = purityId
            params("MetalId") = SelectedMetal("MetalId")
            params("PurityName") = PurityName.Trim()
            params("Karat") = Karat
            params("Fineness") = Fineness
            params("Rate") = PurityRate

            Try
                DBHelper.ExecuteSettingsAdvancedNonQuery("PURITY", "SAVE", params)
                ' Only the purity list is reloaded, so the metal selection and its fields stay as
                ' they were.
                LoadPuritiesForMetal(Convert.ToInt32(SelectedMetal("MetalId")))
                MessageBoxHelper.MsgBox("Purity details saved successfully!", MsgBoxStyle.Information, "Success")
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error saving purity: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try

        ElseIf opMode = "DELETE" Then
            ' The metal is needed as well because the reload after deletion is keyed by its
            ' MetalId.
            If SelectedPurity Is Nothing OrElse SelectedMetal Is Nothing Then Return
            If MessageBoxHelper.MsgBox($"Are you sure you want to delete purity {SelectedPurity("PurityName")}?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete") = MsgBoxResult.Yes Then
                Dim params As New Dictionary(Of String, Object)
                params("PurityId") = SelectedPurity("PurityId")

                Try
                    DBHelper.ExecuteSettingsAdvancedNonQuery("PURITY", "DELETE", params)
                    ' Refreshes the purities of the same metal so the deleted row disappears from
                    ' the list.
                    LoadPuritiesForMetal(Convert.ToInt32(SelectedMetal("MetalId")))
                    MessageBoxHelper.MsgBox("Purity deleted successfully.", MsgBoxStyle.Information, "Deleted")
                Catch ex As Exception
                    MessageBoxHelper.MsgBox("Error deleting purity: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                End Try
            End If
        End If
    End Sub
#End Region

End Class

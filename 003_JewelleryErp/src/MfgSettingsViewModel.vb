' Backs a manufacturing settings screen that edits process, worker (artisan) and alloy recipe
' masters, plus the mapping of workers to processes, all through one MfgService instance.
' LoadSettingsData fills the list collections from the service and then picks default selections.
' Every save, delete, reorder or mapping command calls the service and then reloads everything.
' Picking a list item copies it into a separate Current* object that the form edits, so the list
' entry is untouched until a save and reload. The mapping checklist is derived from ProcessesList
' and WorkerProcessMapsList for the chosen mapping worker, so it is rebuilt whenever that worker
' or the loaded data changes.
Imports System.Collections.ObjectModel
Imports System.Windows

Partial Public Class MfgSettingsViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Single service instance created in the constructor and used by every load and command in
    ''' this class.
    ''' </summary>
    Private ReadOnly _service As MfgService

    ' --- Master Sub-tab Collections ---
    Public Property ProcessesList As ObservableCollection(Of MfgProcessMasterModel)
    ''' <summary>
    ''' Filled from GetArtisans in LoadSettingsData and also the source both for the worker form
    ''' selection and for the mapping-worker selection.
    ''' </summary>
    Public Property WorkersList As ObservableCollection(Of MfgArtisanModel)
    ''' <summary>
    ''' Flat list of stored mappings for all workers, read from table 2 of the settings dataset;
    ''' BuildWorkerMappingChecklist filters it per worker rather than binding it directly.
    ''' </summary>
    Public Property WorkerProcessMapsList As ObservableCollection(Of MfgWorkerProcessMapModel)
    ''' <summary>
    ''' Read from table 3 of the settings dataset; stays empty if the dataset has four tables or
    ''' fewer.
    ''' </summary>
    Public Property AlloyRecipesList As ObservableCollection(Of MfgAlloyRecipeModel)

    ' --- Quick Options / Registry Presets ---
    Public Property ProcessCategoriesList As ObservableCollection(Of String)
    ''' <summary>
    ''' Both preset lists are fixed in the constructor and are not touched by LoadSettingsData.
    ''' </summary>
    Public Property ColourList As ObservableCollection(Of String)

    ' --- Selected and Current Items ---
    Private _selectedProcess As MfgProcessMasterModel
    ''' <summary>
    ''' When SetProperty returns True for a non-null value, a field-by-field copy goes into
    ''' CurrentProcess, so form edits do not change the list item before it is saved. Setting
    ''' Nothing leaves CurrentProcess as it was.
    ''' </summary>
    Public Property SelectedProcess As MfgProcessMasterModel
        Get
            Return _selectedProcess
        End Get
        Set(value As MfgProcessMasterModel)
            ' The copy runs only when SetProperty returns True, so assigning the same item again
            ' does not discard unsaved edits in CurrentProcess.
            If SetProperty(_selectedProcess, value, "SelectedProcess") Then
                If value IsNot Nothing Then
                    CurrentProcess = New MfgProcessMasterModel With {
                        .ProcessId = value.ProcessId,
                        .ProcessCode = value.ProcessCode,
                        .ProcessName = value.ProcessName,
                        .ProcessCategory = value.ProcessCategory,
                        .SequenceNo = value.SequenceNo,
                        .DisplayOrder = value.DisplayOrder,
                        .RecoveryDays = value.RecoveryDays,
                        .StandardLossPct = value.StandardLossPct,
                        .IsOutsource = value.IsOutsource,
                        .IsActive = value.IsActive
                    }
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty model so form bindings have an object before any process is selected.
    ''' </summary>
    Private _currentProcess As New MfgProcessMasterModel
    Public Property CurrentProcess As MfgProcessMasterModel
        Get
            Return _currentProcess
        End Get
        Set(value As MfgProcessMasterModel)
            Call SetProperty(_currentProcess, value, "CurrentProcess")
        End Set
    End Property

    ''' <summary>
    ''' Behaves like SelectedProcess: a non-null selection is copied into CurrentWorker, which the
    ''' worker form edits.
    ''' </summary>
    Private _selectedWorker As MfgArtisanModel
    Public Property SelectedWorker As MfgArtisanModel
        Get
            Return _selectedWorker
        End Get
        Set(value As MfgArtisanModel)
            If SetProperty(_selectedWorker, value, "SelectedWorker") Then
                If value IsNot Nothing Then
                    CurrentWorker = New MfgArtisanModel With {
                        .ArtisanId = value.ArtisanId,
                        .ArtisanCode = value.ArtisanCode,
                        .ArtisanName = value.ArtisanName,
                        .SkillCategory = value.SkillCategory,
                        .Mobile = value.Mobile,
                        .IsActive = value.IsActive
                    }
                End If
            End If
        End Set
    End Property

    Private _currentWorker As New MfgArtisanModel
    Public Property CurrentWorker As MfgArtisanModel
        Get
            Return _currentWorker
        End Get
        Set(value As MfgArtisanModel)
            Call SetProperty(_currentWorker, value, "CurrentWorker")
        End Set
    End Property

    ' --- Worker-Process Mapping Selection ---
    Private _selectedMappingWorker As MfgArtisanModel
    ''' <summary>
    ''' Kept apart from SelectedWorker so the mapping tab and the worker form can show different
    ''' workers. A change rebuilds the checklist for the newly chosen worker.
    ''' </summary>
    Public Property SelectedMappingWorker As MfgArtisanModel
        Get
            Return _selectedMappingWorker
        End Get
        Set(value As MfgArtisanModel)
            If SetProperty(_selectedMappingWorker, value, "SelectedMappingWorker") Then
                BuildWorkerMappingChecklist()
            End If
        End Set
    End Property

    ''' <summary>
    ''' One row per process for SelectedMappingWorker, built by BuildWorkerMappingChecklist; its
    ''' rows are passed as the parameter of ToggleWorkerProcessMapCommand.
    ''' </summary>
    Public Property WorkerProcessChecklist As ObservableCollection(Of MfgWorkerProcessMapModel)

    ' --- Alloy Recipe Selection ---
    Private _selectedAlloyRecipe As MfgAlloyRecipeModel
    ''' <summary>
    ''' Copies the chosen recipe into CurrentAlloyRecipe like the other selections. RegisterName is
    ''' not copied, so the edit copy leaves it at the model's default.
    ''' </summary>
    Public Property SelectedAlloyRecipe As MfgAlloyRecipeModel
        Get
            Return _selectedAlloyRecipe
        End Get
        Set(value As MfgAlloyRecipeModel)
            If SetProperty(_selectedAlloyRecipe, value, "SelectedAlloyRecipe") Then
                If value IsNot Nothing Then
                    CurrentAlloyRecipe = New MfgAlloyRecipeModel With {
                        .RecipeId = value.RecipeId,
                        .TargetColour = value.TargetColour,
                        .TargetCarat = value.TargetCarat,
                        .ComponentName = value.ComponentName,
                        .ComponentRatioPct = value.ComponentRatioPct,
                        .ComponentPurity = value.ComponentPurity,
                        .RegisterId = value.RegisterId,
                        .IsActive = value.IsActive
                    }
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty model so the recipe form has an object to bind to before any selection.
    ''' </summary>
    Private _currentAlloyRecipe As New MfgAlloyRecipeModel
    Public Property CurrentAlloyRecipe As MfgAlloyRecipeModel
        Get
            Return _currentAlloyRecipe
        End Get
        Set(value As MfgAlloyRecipeModel)
            Call SetProperty(_currentAlloyRecipe, value, "CurrentAlloyRecipe")
        End Set
    End Property

    ' --- Commands ---
    Public Property RefreshCommand As RelayCommand

    ' Process Master Commands
    Public Property NewProcessCommand As RelayCommand
    Public Property SaveProcessCommand As RelayCommand
    Public Property MoveProcessUpCommand As RelayCommand
    Public Property MoveProcessDownCommand As RelayCommand
    Public Property DeleteProcessCommand As RelayCommand

    ' Worker Master Commands
    Public Property NewWorkerCommand As RelayCommand
    Public Property SaveWorkerCommand As RelayCommand
    Public Property ToggleWorkerProcessMapCommand As RelayCommand
    Public Property MapAllProcessesForWorkerCommand As RelayCommand

    ' Alloy Recipe Commands
    Public Property NewAlloyRecipeCommand As RelayCommand
    Public Property SaveAlloyRecipeCommand As RelayCommand

    ' Constructor
    Public Sub New()
        _service = New MfgService()
        ProcessesList = New ObservableCollection(Of MfgProcessMasterModel)
        WorkersList = New ObservableCollection(Of MfgArtisanModel)
        WorkerProcessMapsList = New ObservableCollection(Of MfgWorkerProcessMapModel)
        AlloyRecipesList = New ObservableCollection(Of MfgAlloyRecipeModel)

        ' Registry Presets
        ProcessCategoriesList = New ObservableCollection(Of String)({
            "Melting", "Casting", "Pre-Finishing", "Stone Setting", "Final Finishing", "Quality Checking"
        })
        ColourList = New ObservableCollection(Of String)({
            "Yellow Gold", "Rose Gold", "White Gold", "Two-Tone"
        })

        WorkerProcessChecklist = New ObservableCollection(Of MfgWorkerProcessMapModel)

        ' Command Binding
        RefreshCommand = New RelayCommand(Sub() LoadSettingsData(), Nothing)

        ' Processes
        NewProcessCommand = New RelayCommand(Sub() PrepareNewProcess(), Nothing)
        SaveProcessCommand = New RelayCommand(Sub() ExecuteSaveProcess(), Nothing)
        ' The direction strings "UP" and "DOWN" are passed unchanged to MfgService.ReorderProcess.
        MoveProcessUpCommand = New RelayCommand(Sub() ExecuteReorderProcess("UP"), Nothing)
        MoveProcessDownCommand = New RelayCommand(Sub() ExecuteReorderProcess("DOWN"), Nothing)
        DeleteProcessCommand = New RelayCommand(Sub() ExecuteDeleteProcess(), Nothing)

        ' Workers
        NewWorkerCommand = New RelayCommand(Sub() PrepareNewWorker(), Nothing)
        SaveWorkerCommand = New RelayCommand(Sub() ExecuteSaveWorker(), Nothing)
        ' Bound with AddressOf so the command parameter, a checklist row, reaches the handler; the
        ' other commands ignore their parameter.
        ToggleWorkerProcessMapCommand = New RelayCommand(AddressOf ExecuteToggleWorkerProcessMap, Nothing)
        MapAllProcessesForWorkerCommand = New RelayCommand(Sub() ExecuteMapAllProcessesForWorker(), Nothing)

        ' Alloy Recipes
        NewAlloyRecipeCommand = New RelayCommand(Sub() PrepareNewAlloyRecipe(), Nothing)
        SaveAlloyRecipeCommand = New RelayCommand(Sub() ExecuteSaveAlloyRecipe(), Nothing)

        ' Load data
        Call LoadSettingsData()
    End Sub

    ''' <summary>
    ''' Clears and refills each list in order: processes, workers, then maps and recipes from one
    ''' dataset. Defaults are selected only after all lists are filled, because the mapping
    ''' checklist reads both ProcessesList and WorkerProcessMapsList. Any exception, such as
    ''' Convert.ToInt32 on a DBNull cell, ends up in the Catch, and lists already cleared stay
    ''' partly filled.
    ''' </summary>
    Public Sub LoadSettingsData()
        Try
            ' 1. Load Processes Master List
            ProcessesList.Clear()
            For Each prc In _service.GetProcesses(True)
                ProcessesList.Add(prc)
            Next

            ' 2. Load Workers Master List
            WorkersList.Clear()
            For Each worker In _service.GetArtisans(True)
                WorkersList.Add(worker)
            Next

            ' 3. Load the unified Settings dataset (Worker-Process Maps, Alloy Recipes)
            Dim ds = _service.GetSettingsData()
            If ds IsNot Nothing Then
                ' Table 2: Worker-Process Maps
                WorkerProcessMapsList.Clear()
                ' Checks the table count so that a dataset with fewer tables leaves the map list
                ' empty instead of throwing.
                If ds.Tables.Count > 2 Then
                    For Each row As DataRow In ds.Tables(2).Rows
                        ' Mobile becomes "" when the column is missing or DBNull. is_active maps
                        ' to True only for the value 1; 0 or any other number gives False.
                        WorkerProcessMapsList.Add(New MfgWorkerProcessMapModel With {
                            .MapId = Convert.ToInt32(row("map_id")),
                            .WorkerId = Convert.ToInt32(row("worker_id")),
                            .WorkerCode = row("worker_code").ToString(),
                            .WorkerName = row("worker_name").ToString(),
                            .Mobile = If(row.Table.Columns.Contains("mobile") AndAlso Not IsDBNull(row("mobile")), row("mobile").ToString(), ""),
                            .ProcessId = Convert.ToInt32(row("process_id")),
                            .ProcessCode = row("process_code").ToString(),
                            .ProcessName = row("process_name").ToString(),
                            .ProcessCategory = row("process_category").ToString(),
                            .SequenceNo = Convert.ToInt32(row("sequence_no")),
                            .IsActive = Convert.ToInt32(row("is_active")) = 1
                        })
                    Next
                End If

                ' Table 3: Alloy Recipes
                AlloyRecipesList.Clear()
                If ds.Tables.Count > 3 Then
                    For Each row As DataRow In ds.Tables(3).Rows
                        ' RegisterName falls back to "COPPER REGISTER" when the column is missing
                        ' or null; all other columns must be present and non-null or the
                        ' conversion throws.
                        AlloyRecipesList.Add(New MfgAlloyRecipeModel With {
                            .RecipeId = Convert.ToInt32(row("recipe_id")),
                            .TargetColour = row("target_colour").ToString(),
                            .TargetCarat = row("target_carat").ToString(),
                            .ComponentName = row("component_name").ToString(),
                            .ComponentRatioPct = Convert.ToDecimal(row("component_ratio_pct")),
                            .ComponentPurity = Convert.ToDecimal(row("component_purity")),
                            .RegisterId = Convert.ToInt32(row("register_id")),
                            .RegisterName = If(row.Table.Columns.Contains("register_name") AndAlso Not IsDBNull(row("register_name")), row("register_name").ToString(), "COPPER REGISTER"),
                            .IsActive = Convert.ToInt32(row("is_active")) = 1
                        })
                    Next
                End If
            End If

            ' Select first items if nothing is selected
            If SelectedProcess Is Nothing AndAlso ProcessesList.Count > 0 Then
                SelectedProcess = ProcessesList(0)
            End If
            If SelectedWorker Is Nothing AndAlso WorkersList.Count > 0 Then
                SelectedWorker = WorkersList(0)
            End If
            ' The first assignment rebuilds the checklist through the setter. When a mapping
            ' worker is already selected the setter will not fire, so the ElseIf rebuilds it
            ' directly so newly loaded maps appear.
            If SelectedMappingWorker Is Nothing AndAlso WorkersList.Count > 0 Then
                SelectedMappingWorker = WorkersList(0)
            ElseIf SelectedMappingWorker IsNot Nothing Then
                Call BuildWorkerMappingChecklist()
            End If
            If SelectedAlloyRecipe Is Nothing AndAlso AlloyRecipesList.Count > 0 Then
                SelectedAlloyRecipe = AlloyRecipesList(0)
            End If

        Catch ex As Exception
            MessageBox.Show("Error loading Manufacturing Settings: " & ex.Message, "Settings Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' For each process in SequenceNo order, finds the stored map for the selected worker and
    ''' merges the two into a fresh row. With no map the row gets MapId 0 and IsActive False.
    ''' Example: processes with SequenceNo 1, 2, 3 and an active map only for the second give rows
    ''' unchecked, checked, unchecked.
    ''' </summary>
    Private Sub BuildWorkerMappingChecklist()
        WorkerProcessChecklist.Clear()
        If SelectedMappingWorker IsNot Nothing Then
            For Each prc In ProcessesList.OrderBy(Function(x) x.SequenceNo)
                ' Matches by worker id and process id together; if duplicates exist,
                ' FirstOrDefault takes the first one in load order.
                Dim map = WorkerProcessMapsList.FirstOrDefault(Function(m) m.WorkerId = SelectedMappingWorker.ArtisanId AndAlso m.ProcessId = prc.ProcessId)
                WorkerProcessChecklist.Add(New MfgWorkerProcessMapModel With {
                    .MapId = If(map IsNot Nothing, map.MapId, 0),
                    .WorkerId = SelectedMappingWorker.ArtisanId,
                    .WorkerCode = SelectedMappingWorker.ArtisanCode,
                    .WorkerName = SelectedMappingWorker.ArtisanName,
                    .ProcessId = prc.ProcessId,
                    .ProcessCode = prc.ProcessCode,
                    .ProcessName = prc.ProcessName,
                    .ProcessCategory = prc.ProcessCategory,
                    .SequenceNo = prc.SequenceNo,
                    .IsActive = (map IsNot Nothing AndAlso map.IsActive)
                })
            Next
        End If
    End Sub

    ' --- Process Master Actions ---
    Private Sub PrepareNewProcess()
        ' Clears the selection through the backing field and raises the change event by hand, so
        ' the setter logic is skipped. CurrentProcess is then replaced with a blank record.
        _selectedProcess = Nothing
        OnPropertyChanged("SelectedProcess")

        ' The next sequence is one past the highest existing SequenceNo, not the count. Example:
        ' sequences 1, 2 and 6 give 7 and the code "PRC-07"; an empty list gives 1 and "PRC-01".
        Dim nextSeq As Integer = If(ProcessesList.Count > 0, ProcessesList.Max(Function(p) p.SequenceNo) + 1, 1)
        ' ProcessId 0 marks the record as new. ExecuteSaveProcess relies on that to regenerate
        ' ProcessCode from the name, so the PRC code shown here is only a placeholder.
        CurrentProcess = New MfgProcessMasterModel With {
            .ProcessId = 0,
            .ProcessCode = $"PRC-{nextSeq:00}",
            .ProcessName = "",
            .ProcessCategory = "Pre-Finishing",
            .SequenceNo = nextSeq,
            .DisplayOrder = nextSeq,
            .RecoveryDays = 7,
            .StandardLossPct = 0.5D,
            .IsActive = True
        }
    End Sub

    ''' <summary>
    ''' Requires a non-blank name, then normalises it before saving and reloads. After saving a new
    ''' process, SelectedProcess is still Nothing, so LoadSettingsData selects the first process in
    ''' the list.
    ''' </summary>
    Private Sub ExecuteSaveProcess()
        Try
            If CurrentProcess Is Nothing OrElse String.IsNullOrWhiteSpace(CurrentProcess.ProcessName) Then
                MessageBox.Show("Please enter a Process Name.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' Example: " stone setting " becomes "STONE SETTING".
            CurrentProcess.ProcessName = CurrentProcess.ProcessName.Trim().ToUpperInvariant()
            ' New records (ProcessId 0), or records with a blank code, get a code from the name
            ' with spaces replaced by underscores, for example "STONE_SETTING". An existing code
            ' is kept for saved records.
            If String.IsNullOrWhiteSpace(CurrentProcess.ProcessCode) OrElse CurrentProcess.ProcessId = 0 Then
                CurrentProcess.ProcessCode = CurrentProcess.ProcessName.Replace(" ", "_")
                ' Codes are cut to their first 25 characters; longer names yield codes that match
                ' in those first 25.
                If CurrentProcess.ProcessCode.Length > 25 Then
                    CurrentProcess.ProcessCode = CurrentProcess.ProcessCode.Substring(0, 25)
                End If
            End If

            Dim resultMsg As String = _service.SaveProcess(CurrentProcess)
            ' Reloads before the message box, so the lists already show the saved state while the
            ' service's result text is displayed.
            LoadSettingsData()
            MessageBox.Show(resultMsg, "Process Master", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Error saving Process: " & ex.Message, "Process Master Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Works only on a selected, saved process (id above zero). The id is captured before the
    ''' reload because the reload replaces every list object.
    ''' </summary>
    Private Sub ExecuteReorderProcess(direction As String)
        Try
            If SelectedProcess Is Nothing OrElse SelectedProcess.ProcessId <= 0 Then Return
            Dim selId As Integer = SelectedProcess.ProcessId
            _service.ReorderProcess(selId, direction)
            LoadSettingsData()
            ' Selects the reloaded instance of the same process, so the copy in CurrentProcess
            ' reflects the new order; if the id is gone the selection becomes Nothing.
            SelectedProcess = ProcessesList.FirstOrDefault(Function(p) p.ProcessId = selId)
        Catch ex As Exception
            MessageBox.Show("Error reordering Process: " & ex.Message, "Reorder Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ExecuteDeleteProcess()
        Try
            If SelectedProcess Is Nothing OrElse SelectedProcess.ProcessId <= 0 Then Return

            ' Any answer other than Yes, including closing the dialog, cancels the delete.
            If MessageBox.Show($"Are you sure you want to delete process '{SelectedProcess.ProcessName}'?{Environment.NewLine}(Processes already used in Job Cards or transactions cannot be deleted.)",
                               "Confirm Delete", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return

            ' The service's result text is shown as information, while an exception is shown as a
            ' "Delete Blocked" warning.
            Dim resultMsg As String = _service.DeleteProcess(SelectedProcess.ProcessId)
            LoadSettingsData()
            MessageBox.Show(resultMsg, "Delete Process", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Cannot delete Process: " & ex.Message, "Delete Blocked", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    ' --- Worker Master Actions ---
    Private Sub PrepareNewWorker()
        ' Clears the selection the same way PrepareNewProcess does before putting a blank worker
        ' into the form.
        _selectedWorker = Nothing
        OnPropertyChanged("SelectedWorker")

        ' The suggested code uses the list count, not the highest existing code. Example: 12
        ' loaded workers give "WRK-013".
        Dim nextCodeNum As Integer = WorkersList.Count + 1
        CurrentWorker = New MfgArtisanModel With {
            .ArtisanId = 0,
            .ArtisanCode = $"WRK-{nextCodeNum:000}",
            .ArtisanName = "",
            .SkillCategory = "ALL PROCESSES",
            .Mobile = "",
            .IsActive = True
        }
    End Sub

    ''' <summary>
    ''' Requires only a non-blank name. The id is read after SaveWorker returns and is used to
    ''' select the matching reloaded worker; if nothing matches, SelectedWorker becomes Nothing.
    ''' </summary>
    Private Sub ExecuteSaveWorker()
        Try
            If CurrentWorker Is Nothing OrElse String.IsNullOrWhiteSpace(CurrentWorker.ArtisanName) Then
                MessageBox.Show("Please enter a Worker Name.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            Dim resultMsg As String = _service.SaveWorker(CurrentWorker)
            Dim selId As Integer = CurrentWorker.ArtisanId
            ' During this reload a cleared SelectedWorker gets the first worker by default, which
            ' the lookup on the next line then replaces.
            LoadSettingsData()
            SelectedWorker = WorkersList.FirstOrDefault(Function(w) w.ArtisanId = selId)
            MessageBox.Show(resultMsg, "Worker Master", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Error saving Worker: " & ex.Message, "Worker Master Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Flips the stored state of one checklist row: an unchecked row is saved as mapped and a
    ''' checked row as unmapped. Rows without a valid worker or process id are ignored.
    ''' </summary>
    Private Sub ExecuteToggleWorkerProcessMap(param As Object)
        Try
            Dim mapItem As MfgWorkerProcessMapModel = TryCast(param, MfgWorkerProcessMapModel)
            If mapItem Is Nothing OrElse mapItem.WorkerId <= 0 OrElse mapItem.ProcessId <= 0 Then Return

            ' The new state is taken from the row as built before the click, so the service
            ' receives the inverse of what was loaded.
            Dim nextState As Boolean = Not mapItem.IsActive
            _service.SaveWorkerProcessMap(mapItem.WorkerId, mapItem.ProcessId, nextState)

            ' Captured before the reload because mapItem belongs to the checklist that
            ' LoadSettingsData rebuilds.
            Dim selMapWorkerId As Integer = mapItem.WorkerId
            LoadSettingsData()
            ' Points the mapping selection at the reloaded instance of the same worker, so later
            ' checklist rebuilds use current worker data.
            SelectedMappingWorker = WorkersList.FirstOrDefault(Function(w) w.ArtisanId = selMapWorkerId)
        Catch ex As Exception
            MessageBox.Show("Error updating Worker-Process Mapping: " & ex.Message, "Mapping Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Calls SaveWorkerProcessMap with True once for every loaded process, whatever its current
    ''' state, then reloads once at the end. A failure partway stops the loop, and earlier calls are
    ''' not undone here.
    ''' </summary>
    Private Sub ExecuteMapAllProcessesForWorker()
        Try
            If SelectedMappingWorker Is Nothing Then Return
            Dim selWorkerId As Integer = SelectedMappingWorker.ArtisanId
            For Each prc In ProcessesList
                _service.SaveWorkerProcessMap(selWorkerId, prc.ProcessId, True)
            Next
            LoadSettingsData()
            SelectedMappingWorker = WorkersList.FirstOrDefault(Function(w) w.ArtisanId = selWorkerId)
            ' Uses ?. because the worker lookup after the reload may return Nothing; the name part
            ' of the message is then empty.
            MessageBox.Show($"All processes mapped for worker '{SelectedMappingWorker?.ArtisanName}'.", "Mapping Updated", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Error mapping processes: " & ex.Message, "Mapping Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ' --- Alloy Recipe Actions ---
    Private Sub PrepareNewAlloyRecipe()
        ' Clears the recipe selection and fills the form with default values, marked as new by
        ' RecipeId 0.
        _selectedAlloyRecipe = Nothing
        OnPropertyChanged("SelectedAlloyRecipe")

        CurrentAlloyRecipe = New MfgAlloyRecipeModel With {
            .RecipeId = 0,
            .TargetColour = "Yellow Gold",
            .TargetCarat = "ALL",
            .ComponentName = "Copper",
            .ComponentRatioPct = 50.0D,
            .ComponentPurity = 0.0D,
            .RegisterId = 4, ' Copper default
            .IsActive = True
        }
    End Sub

    ''' <summary>
    ''' Checks only that a component name is present before saving. After saving a new recipe,
    ''' SelectedAlloyRecipe is Nothing, so the reload selects the first recipe and replaces the form
    ''' contents with its copy.
    ''' </summary>
    Private Sub ExecuteSaveAlloyRecipe()
        Try
            If CurrentAlloyRecipe Is Nothing OrElse String.IsNullOrWhiteSpace(CurrentAlloyRecipe.ComponentName) Then
                MessageBox.Show("Please enter an Alloy Component Name (e.g., Copper, Silver, Zinc).", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' The service's returned text is shown after the reload, the same way as in the
            ' process and worker saves.
            Dim resultMsg As String = _service.SaveAlloyRecipe(CurrentAlloyRecipe)
            LoadSettingsData()
            MessageBox.Show(resultMsg, "Alloy Recipe Saved", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Error saving Alloy Recipe: " & ex.Message, "Alloy Recipe Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class

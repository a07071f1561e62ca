' Backs the agent management screen by keeping every agent loaded from SchemeDataService in a
' master list and copying the ones that match the search text and status filter into the bound
' AgentsList. Selecting an agent copies its values into the Edit* form fields and starts loading
' that agent's clients and their paid totals. Clearing the selection, or choosing New, resets the
' form with an agent code built from the branch code. Saving validates the form, inserts or
' updates depending on IsEditMode, reloads every agent and reselects the saved one by code. A
' six-digit pincode starts a web lookup that fills the post office list, district and state on the
' UI thread, while photos come from a file, the clipboard or the camera and are kept as Base64
' plus path. The constructor ensures the scheme tables exist, loads branches, then starts loading
' agents.
Imports System
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32

Partial Public Class AgentsViewModel
    Inherits ViewModelBase

#Region "Private Fields"
    ''' <summary>
    ''' Master copy of every agent from the last GetAgents call. ApplyFilter reads it and
    ''' GenerateNextAgentCode scans it, and it is only ever replaced as a whole, never edited item
    ''' by item.
    ''' </summary>
    Private _allAgents As New List(Of SchemeAgentModel)()

    ''' <summary>
    ''' Filtered view shown by the UI. ApplyFilter clears and refills this same instance from
    ''' _allAgents, so anything added here directly is lost on the next filter.
    ''' </summary>
    Private _agentsList As New ObservableCollection(Of SchemeAgentModel)()
    ''' <summary>
    ''' Written through SelectedAgent, whose setter fills the form and loads clients. Nothing here
    ''' means the form is in new-agent mode.
    ''' </summary>
    Private _selectedAgent As SchemeAgentModel

    ''' <summary>
    ''' Clients of the selected agent. LoadAssignedClientsAsync fills it and ResetFormForNew empties
    ''' it, and both also reset the two totals.
    ''' </summary>
    Private _assignedClientsList As New ObservableCollection(Of SchemeClientCartModel)()

    ''' <summary>
    ''' Filled once by LoadBranches from BranchHelper. PopulateFormFromSelected searches it to match
    ''' an agent's stored branch text.
    ''' </summary>
    Private _branchesList As New ObservableCollection(Of BranchItem)()
    Private _selectedBranchItem As BranchItem

    ''' <summary>
    ''' Trimmed and lower-cased by ApplyFilter before matching. An empty or whitespace value means
    ''' no search filter.
    ''' </summary>
    Private _searchText As String = ""
    ''' <summary>
    ''' "ALL", in any case, or a blank value means no status filter. Any other value must equal an
    ''' agent's Status, ignoring case.
    ''' </summary>
    Private _selectedStatusFilter As String = "ALL"

    Private _isBusy As Boolean = False
    Private _statusMessage As String = ""
    ''' <summary>
    ''' Tells the view whether StatusMessage reports success or an error, so each error path sets
    ''' this to False next to its message.
    ''' </summary>
    Private _isSuccessStatus As Boolean = True

    ' Form fields
    Private _isEditMode As Boolean = False
    ''' <summary>
    ''' Same text that ResetFormForNew restores. PopulateFormFromSelected replaces it with the agent
    ''' code.
    ''' </summary>
    Private _formTitle As String = "New Agent Registration"
    ''' <summary>
    ''' 0 for a new entry. SaveAgentAsync copies it into the model, but chooses insert or update
    ''' from IsEditMode, not from this id.
    ''' </summary>
    Private _editAgentId As Integer = 0
    Private _editAgCode As String = ""
    Private _editAgentName As String = ""
    Private _editBranch As String = ""
    Private _editAddress1 As String = ""
    Private _editAddress2 As String = ""
    Private _editAddress3 As String = ""
    Private _editPincode As String = ""
    Private _editPost As String = ""
    Private _editDistrict As String = ""
    Private _editState As String = ""
    Private _editMobileNumber As String = ""
    Private _editAlternateMobile As String = ""
    Private _editEmail As String = ""
    Private _editDob As Date? = Nothing
    ''' <summary>
    ''' The joining date starts at today while the birth date starts empty, and ResetFormForNew
    ''' restores the same pair.
    ''' </summary>
    Private _editDoj As Date? = Date.Today
    ''' <summary>
    ''' The photo is held as Base64 content, with the source file path alongside it.
    ''' UpdateEditPhotoImage prefers the Base64 when building the preview.
    ''' </summary>
    Private _editPhotoBase64 As String = ""
    Private _editPhotoPath As String = ""
    Private _editPhotoImage As ImageSource = Nothing
    ''' <summary>
    ''' Commission percentage, copied to and from the model unchanged. The form starts it at 0.
    ''' </summary>
    Private _editCommissionPct As Decimal = 0
    Private _editStatus As String = "Active"

    ' Statistical properties
    Private _totalAgentsCount As Integer = 0
    ''' <summary>
    ''' Counts agents whose Status equals "Active", ignoring case, across all agents rather than
    ''' only the filtered list.
    ''' </summary>
    Private _activeAgentsCount As Integer = 0
    Private _totalClientsUnderSelectedAgent As Integer = 0
    ''' <summary>
    ''' Sum of TotalPaidAmount over the selected agent's clients, computed in
    ''' LoadAssignedClientsAsync.
    ''' </summary>
    Private _totalCollectionsUnderSelectedAgent As Decimal = 0
#End Region

#Region "Properties"
    Public Property AgentsList As ObservableCollection(Of SchemeAgentModel)
        Get
            Return _agentsList
        End Get
        Set(value As ObservableCollection(Of SchemeAgentModel))
            SetProperty(_agentsList, value, "AgentsList")
        End Set
    End Property

    Public Property BranchesList As ObservableCollection(Of BranchItem)
        Get
            Return _branchesList
        End Get
        Set(value As ObservableCollection(Of BranchItem))
            SetProperty(_branchesList, value, "BranchesList")
        End Set
    End Property

    ''' <summary>
    ''' Choices for EditPost. The pincode lookup refills it, and editing an agent seeds it with the
    ''' saved post so that value can show before the lookup returns.
    ''' </summary>
    Private _postOfficesList As New ObservableCollection(Of String)()
    Public Property PostOfficesList As ObservableCollection(Of String)
        Get
            Return _postOfficesList
        End Get
        Set(value As ObservableCollection(Of String))
            SetProperty(_postOfficesList, value, "PostOfficesList")
        End Set
    End Property

    Public Property SelectedBranchItem As BranchItem
        Get
            Return _selectedBranchItem
        End Get
        Set(value As BranchItem)
            ' Branch-dependent updates run only when SetProperty returns True and the new branch
            ' isn't Nothing. PopulateFormFromSelected writes the backing field directly, so this
            ' logic doesn't run while a stored agent is loaded.
            If SetProperty(_selectedBranchItem, value, "SelectedBranchItem") AndAlso value IsNot Nothing Then
                ' Update the internal EditBranch name
                EditBranch = value.BranchName

                ' Only generate a new AGCODE and populate location if creating a brand new agent
                If Not IsEditMode Then
                    ' Example: with branch code "KCH" and existing codes KCH1003 and KCH1007, the
                    ' form gets KCH1008.
                    EditAgCode = GenerateNextAgentCode(value.BranchCode)

                    ' Auto-populate District and State only if they are currently logically empty
                    If String.IsNullOrWhiteSpace(EditDistrict) Then
                        ' Filling only blanks keeps a district or state that the user typed or
                        ' that the pincode lookup set. ResetFormForNew, by contrast, overwrites
                        ' both from the selected branch.
                        EditDistrict = value.District
                    End If
                    If String.IsNullOrWhiteSpace(EditState) Then
                        EditState = value.State
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Agents list of clients assigned to the currently selected agent
    ''' </summary>
    Public Property AssignedClientsList As ObservableCollection(Of SchemeClientCartModel)
        Get
            Return _assignedClientsList
        End Get
        Set(value As ObservableCollection(Of SchemeClientCartModel))
            SetProperty(_assignedClientsList, value, "AssignedClientsList")
        End Set
    End Property

    Public Property SelectedAgent As SchemeAgentModel
        Get
            Return _selectedAgent
        End Get
        Set(value As SchemeAgentModel)
            ' Runs only on a real change. Re-selecting the same agent object therefore neither
            ' reloads the form nor refetches clients.
            If SetProperty(_selectedAgent, value, "SelectedAgent") Then
                If value IsNot Nothing Then
                    PopulateFormFromSelected(value)
                    ' LoadAssignedClientsAsync is an Async Sub, so this starts the client load and
                    ' returns at once while the form is already filled.
                    LoadAssignedClientsAsync(value.AgCode)
                Else
                    ' A cleared selection turns the form back into a blank new-agent entry with a
                    ' freshly generated code.
                    ResetFormForNew()
                End If
            End If
        End Set
    End Property

    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            If SetProperty(_searchText, value, "SearchText") Then
                ' Each change of the search text re-filters the full list immediately, with no
                ' separate search step needed.
                ApplyFilter()
            End If
        End Set
    End Property

    Public Property SelectedStatusFilter As String
        Get
            Return _selectedStatusFilter
        End Get
        Set(value As String)
            If SetProperty(_selectedStatusFilter, value, "SelectedStatusFilter") Then
                ' The status filter combines with the current search text, because ApplyFilter
                ' applies both together.
                ApplyFilter()
            End If
        End Set
    End Property

    Public Property IsBusy As Boolean
        Get
            Return _isBusy
        End Get
        Set(value As Boolean)
            SetProperty(_isBusy, value, "IsBusy")
        End Set
    End Property

    Public Property StatusMessage As String
        Get
            Return _statusMessage
        End Get
        Set(value As String)
            SetProperty(_statusMessage, value, "StatusMessage")
        End Set
    End Property

    Public Property IsSuccessStatus As Boolean
        Get
            Return _isSuccessStatus
        End Get
        Set(value As Boolean)
            SetProperty(_isSuccessStatus, value, "IsSuccessStatus")
        End Set
    End Property

    ' -- Edit / Create Form Properties --
    Public Property IsEditMode As Boolean
        Get
            Return _isEditMode
        End Get
        Set(value As Boolean)
            SetProperty(_isEditMode, value, "IsEditMode")
        End Set
    End Property

    Public Property FormTitle As String
        Get
            Return _formTitle
        End Get
        Set(value As String)
            SetProperty(_formTitle, value, "FormTitle")
        End Set
    End Property

    Public Property EditAgentId As Integer
        Get
            Return _editAgentId
        End Get
        Set(value As Integer)
            SetProperty(_editAgentId, value, "EditAgentId")
        End Set
    End Property

    Public Property EditAgCode As String
        Get
            Return _editAgCode
        End Get
        Set(value As String)
            SetProperty(_editAgCode, value, "EditAgCode")
        End Set
    End Property

    Public Property EditAgentName As String
        Get
            Return _editAgentName
        End Get
        Set(value As String)
            SetProperty(_editAgentName, value, "EditAgentName")
        End Set
    End Property

    Public Property EditBranch As String
        Get
            Return _editBranch
        End Get
        Set(value As String)
            SetProperty(_editBranch, value, "EditBranch")
        End Set
    End Property

    Public Property EditAddress1 As String
        Get
            Return _editAddress1
        End Get
        Set(value As String)
            SetProperty(_editAddress1, value, "EditAddress1")
        End Set
    End Property

    Public Property EditAddress2 As String
        Get
            Return _editAddress2
        End Get
        Set(value As String)
            SetProperty(_editAddress2, value, "EditAddress2")
        End Set
    End Property

    Public Property EditAddress3 As String
        Get
            Return _editAddress3
        End Get
        Set(value As String)
            SetProperty(_editAddress3, value, "EditAddress3")
        End Set
    End Property

    Public Property EditPincode As String
        Get
            Return _editPincode
        End Get
        Set(value As String)
            ' Nothing becomes "", and the value is upper-cased before it is stored.
            Dim val = If(value IsNot Nothing, value.ToUpper(), "")
            If SetProperty(_editPincode, val, "EditPincode") Then
                ' Trigger pincode fetching when a full pincode is set
                If val.Trim().Length = 6 AndAlso IsNumeric(val.Trim()) Then
                    FetchPincodeDetails(val.Trim(), False)
                End If
            End If
        End Set
    End Property

    Public Property EditPost As String
        Get
            Return _editPost
        End Get
        Set(value As String)
            SetProperty(_editPost, value, "EditPost")
        End Set
    End Property

    Public Property EditDistrict As String
        Get
            Return _editDistrict
        End Get
        Set(value As String)
            SetProperty(_editDistrict, value, "EditDistrict")
        End Set
    End Property

    Public Property EditState As String
        Get
            Return _editState
        End Get
        Set(value As String)
            SetProperty(_editState, value, "EditState")
        End Set
    End Property

    Public Property EditMobileNumber As String
        Get
            Return _editMobileNumber
        End Get
        Set(value As String)
            SetProperty(_editMobileNumber, value, "EditMobileNumber")
        End Set
    End Property

    Public Property EditAlternateMobile As String
        Get
            Return _editAlternateMobile
        End Get
        Set(value As String)
            SetProperty(_editAlternateMobile, value, "EditAlternateMobile")
        End Set
    End Property

    Public Property EditEmail As String
        Get
            Return _editEmail
        End Get
        Set(value As String)
            SetProperty(_editEmail, value, "EditEmail")
        End Set
    End Property

    Public Property EditDob As Date?
        Get
            Return _editDob
        End Get
        Set(value As Date?)
            SetProperty(_editDob, value, "EditDob")
        End Set
    End Property

    Public Property EditDoj As Date?
        Get
            Return _editDoj
        End Get
        Set(value As Date?)
            SetProperty(_editDoj, value, "EditDoj")
        End Set
    End Property

    Public Property EditPhotoBase64 As String
        Get
            Return _editPhotoBase64
        End Get
        Set(value As String)
            ' The preview and HasEditPhoto depend on both photo fields, so a change to either
            ' rebuilds the image and raises HasEditPhoto.
            If SetProperty(_editPhotoBase64, value, "EditPhotoBase64") Then
                UpdateEditPhotoImage()
                OnPropertyChanged("HasEditPhoto")
            End If
        End Set
    End Property

    Public Property EditPhotoPath As String
        Get
            Return _editPhotoPath
        End Get
        Set(value As String)
            If SetProperty(_editPhotoPath, value, "EditPhotoPath") Then
                UpdateEditPhotoImage()
                OnPropertyChanged("HasEditPhoto")
            End If
        End Set
    End Property

    Public Property EditPhotoImage As ImageSource
        Get
            Return _editPhotoImage
        End Get
        Set(value As ImageSource)
            SetProperty(_editPhotoImage, value, "EditPhotoImage")
        End Set
    End Property

    ''' <summary>
    ''' Computed and without a backing field, so the change notification comes from the
    ''' EditPhotoBase64 and EditPhotoPath setters.
    ''' </summary>
    Public ReadOnly Property HasEditPhoto As Boolean
        Get
            Return Not String.IsNullOrEmpty(EditPhotoBase64) OrElse Not String.IsNullOrEmpty(EditPhotoPath)
        End Get
    End Property

    Public Property EditCommissionPct As Decimal
        Get
            Return _editCommissionPct
        End Get
        Set(value As Decimal)
            SetProperty(_editCommissionPct, value, "EditCommissionPct")
        End Set
    End Property

    Public Property EditStatus As String
        Get
            Return _editStatus
        End Get
        Set(value As String)
            SetProperty(_editStatus, value, "EditStatus")
        End Set
    End Property

    ' Statistical properties
    Public Property TotalAgentsCount As Integer
        Get
            Return _totalAgentsCount
        End Get
        Set(value As Integer)
            SetProperty(_totalAgentsCount, value, "TotalAgentsCount")
        End Set
    End Property

    Public Property ActiveAgentsCount As Integer
        Get
            Return _activeAgentsCount
        End Get
        Set(value As Integer)
            SetProperty(_activeAgentsCount, value, "ActiveAgentsCount")
        End Set
    End Property

    Public Property TotalClientsUnderSelectedAgent As Integer
        Get
            Return _totalClientsUnderSelectedAgent
        End Get
        Set(value As Integer)
            SetProperty(_totalClientsUnderSelectedAgent, value, "TotalClientsUnderSelectedAgent")
        End Set
    End Property

    Public Property TotalCollectionsUnderSelectedAgent As Decimal
        Get
            Return _totalCollectionsUnderSelectedAgent
        End Get
        Set(value As Decimal)
            SetProperty(_totalCollectionsUnderSelectedAgent, value, "TotalCollectionsUnderSelectedAgent")
        End Set
    End Property
#End Region

#Region "Commands"
    ''' <summary>
    ''' Each command wraps one of the methods below and is created in the constructor with Nothing
    ''' as its second argument.
    ''' </summary>
    Public Property RefreshCommand As RelayCommand
    Public Property NewAgentCommand As RelayCommand
    Public Property SaveAgentCommand As RelayCommand
    Public Property CancelCommand As RelayCommand
    Public Property CloseCommand As RelayCommand
    Public Property SearchCommand As RelayCommand
    Public Property UploadPhotoCommand As RelayCommand
    Public Property TakePhotoCommand As RelayCommand
    Public Property PastePhotoCommand As RelayCommand
    Public Property RemovePhotoCommand As RelayCommand
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Order matters here. The tables are ensured before any query, and branches load before agents
    ''' so that SelectedBranchItem exists when ResetFormForNew runs. Loading branches also fires the
    ''' branch setter while _allAgents is still empty, so the first generated code is always prefix
    ''' plus 1001. The code is generated again once the agents arrive.
    ''' </summary>
    Public Sub New()
        ' Initialize Commands
        RefreshCommand = New RelayCommand(AddressOf LoadAgentsAsync, Nothing)
        NewAgentCommand = New RelayCommand(AddressOf ResetFormForNew, Nothing)
        SaveAgentCommand = New RelayCommand(AddressOf SaveAgentAsync, Nothing)
        CancelCommand = New RelayCommand(AddressOf CancelEdit, Nothing)
        CloseCommand = New RelayCommand(AddressOf ClosePage, Nothing)
        SearchCommand = New RelayCommand(AddressOf ApplyFilter, Nothing)
        UploadPhotoCommand = New RelayCommand(AddressOf UploadPhoto, Nothing)
        TakePhotoCommand = New RelayCommand(AddressOf TakePhoto, Nothing)
        PastePhotoCommand = New RelayCommand(AddressOf PastePhotoFromClipboard, Nothing)
        RemovePhotoCommand = New RelayCommand(AddressOf RemovePhoto, Nothing)

        ' Initialization Sequence
        SchemeDataService.EnsureSchemeTablesAndProcedures()
        LoadBranches()
        ' LoadAgentsAsync is an Async Sub, so the constructor returns before the agents are
        ' loaded.
        LoadAgentsAsync()
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Rebuilds BranchesList from the branch table, then selects a default branch. Any exception is
    ''' swallowed, leaving whatever rows were already added.
    ''' </summary>
    Private Sub LoadBranches()
        BranchesList.Clear()
        Try
            Dim branchesTable As DataTable = BranchHelper.GetAllBranches(False)
            If branchesTable IsNot Nothing AndAlso branchesTable.Rows.Count > 0 Then
                For Each row As DataRow In branchesTable.Rows
                    ' Each column is read only if the table has it and the cell isn't DBNull.
                    ' Otherwise the id defaults to 0 and the text fields to "".
                    Dim bId = If(branchesTable.Columns.Contains("BranchId") AndAlso Not IsDBNull(row("BranchId")), Convert.ToInt32(row("BranchId")), 0)
                    Dim bCode = If(branchesTable.Columns.Contains("BranchCode") AndAlso Not IsDBNull(row("BranchCode")), row("BranchCode").ToString().Trim(), "")
                    Dim bName = If(branchesTable.Columns.Contains("BranchName") AndAlso Not IsDBNull(row("BranchName")), row("BranchName").ToString().Trim(), "")
                    Dim bDistrict = If(branchesTable.Columns.Contains("District") AndAlso Not IsDBNull(row("District")), row("District").ToString().Trim(), "")
                    Dim bState = If(branchesTable.Columns.Contains("State") AndAlso Not IsDBNull(row("State")), row("State").ToString().Trim(), "")

                    Dim branch As New BranchItem() With {
                        .BranchId = bId,
                        .BranchCode = bCode,
                        .BranchName = bName,
                        .District = bDistrict,
                        .State = bState
                    }
                    BranchesList.Add(branch)
                Next
            End If

            ' Select default branch
            Dim currentId As Integer = BranchHelper.GetCurrentBranchId()
            Dim defaultBranch = BranchesList.FirstOrDefault(Function(b) b.BranchId = currentId)
            If defaultBranch IsNot Nothing Then
                SelectedBranchItem = defaultBranch
            ElseIf BranchesList.Count > 0 Then
                SelectedBranchItem = BranchesList.First()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the next code as the upper-cased branch code followed by one more than the largest
    ''' numeric suffix found among existing codes with that prefix. A blank branch code falls back
    ''' to "BR". The scan starts at 1000, so the first code for a branch is prefix1001.
    ''' </summary>
    Public Function GenerateNextAgentCode(branchCode As String) As String
        If String.IsNullOrWhiteSpace(branchCode) Then branchCode = "BR"
        Dim code = branchCode.Trim().ToUpper()

        Dim maxNum As Integer = 1000
        If _allAgents IsNot Nothing Then
            For Each agent In _allAgents
                If agent IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(agent.AgCode) Then
                    Dim ac = agent.AgCode.Trim().ToUpper()
                    ' The text after the prefix must parse fully as an Integer. For "KCH", the
                    ' codes KCHX2 and KCH12A are skipped, and suffixes at or below 1000 leave
                    ' maxNum unchanged.
                    If ac.StartsWith(code) Then
                        Dim numStr = ac.Substring(code.Length)
                        Dim numVal As Integer
                        If Integer.TryParse(numStr, numVal) Then
                            If numVal > maxNum Then maxNum = numVal
                        End If
                    End If
                End If
            Next
        End If
        ' For prefix "BR" with BR1001 as the highest existing code, this returns "BR1002".
        Return code & (maxNum + 1)
    End Function

    ''' <summary>
    ''' Builds the preview from Base64 first and uses the file path only if there is no Base64 or it
    ''' fails to decode. The image becomes Nothing when neither source works.
    ''' </summary>
    Private Sub UpdateEditPhotoImage()
        If Not String.IsNullOrEmpty(EditPhotoBase64) Then
            Try
                Dim bytes As Byte() = Convert.FromBase64String(EditPhotoBase64)
                Using ms As New MemoryStream(bytes)
                    Dim bitmap As New BitmapImage()
                    bitmap.BeginInit()
                    ' OnLoad reads the whole image during EndInit, so the Using block can dispose
                    ' the stream afterwards. Freeze makes the bitmap usable from other threads.
                    bitmap.CacheOption = BitmapCacheOption.OnLoad
                    bitmap.StreamSource = ms
                    bitmap.EndInit()
                    bitmap.Freeze()
                    EditPhotoImage = bitmap
                End Using
                ' A successful decode returns here, so the file path isn't read when Base64
                ' content exists.
                Return
            Catch
            End Try
        End If

        ' The path must name an existing file. A path that no longer exists clears the preview
        ' rather than keeping the old one.
        If Not String.IsNullOrEmpty(EditPhotoPath) AndAlso File.Exists(EditPhotoPath) Then
            Try
                Dim bitmap As New BitmapImage()
                bitmap.BeginInit()
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                bitmap.UriSource = New Uri(EditPhotoPath, UriKind.Absolute)
                bitmap.EndInit()
                bitmap.Freeze()
                EditPhotoImage = bitmap
            Catch
                EditPhotoImage = Nothing
            End Try
        Else
            EditPhotoImage = Nothing
        End If
    End Sub

    Private Sub UploadPhoto()
        Try
            Dim dialog As New OpenFileDialog()
            dialog.Title = "Select Agent Profile Photo"
            dialog.Filter = "Image Files (*.jpg;*.jpeg;*.png;*.bmp)|*.jpg;*.jpeg;*.png;*.bmp|All Files (*.*)|*.*"
            dialog.Multiselect = False

            ' ShowDialog returns a nullable Boolean, so a cancelled dialog does nothing here.
            If dialog.ShowDialog() = True Then
                SetPhotoFromFile(dialog.FileName)
            End If
        Catch ex As Exception
            StatusMessage = "Error selecting photo: " & ex.Message
            IsSuccessStatus = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole file into Base64 and then records its path. Because Base64 is set first, the
    ''' preview comes from the bytes. A path with no existing file does nothing and shows no
    ''' message.
    ''' </summary>
    Private Sub SetPhotoFromFile(filePath As String)
        If File.Exists(filePath) Then
            Try
                Dim bytes As Byte() = File.ReadAllBytes(filePath)
                EditPhotoBase64 = Convert.ToBase64String(bytes)
                EditPhotoPath = filePath
                StatusMessage = "Photo attached successfully."
                IsSuccessStatus = True
            Catch ex As Exception
                StatusMessage = "Error loading image file: " & ex.Message
                IsSuccessStatus = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Offers an image already on the clipboard first. Otherwise it opens the camera through a
    ''' shell URI and tells the user to paste or upload the picture afterwards.
    ''' </summary>
    Private Sub TakePhoto()
        Try
            If Clipboard.ContainsImage() Then
                Dim result = MessageBox.Show("An image was detected in your clipboard. Would you like to use this image as the Agent Photo?", "Paste Photo from Clipboard", MessageBoxButton.YesNo, MessageBoxImage.Question)
                If result = MessageBoxResult.Yes Then
                    PastePhotoFromClipboard()
                    Return
                End If
            End If

            Try
                Process.Start(New ProcessStartInfo("microsoft.windows.camera:") With {
                    .UseShellExecute = True
                })
                StatusMessage = "Camera launched. Take photo, copy to clipboard (or save file), then click 'PASTE PHOTO' or 'UPLOAD PHOTO'."
                IsSuccessStatus = True
            Catch ex As Exception
                ' If the camera can't be launched, the file picker opens instead.
                UploadPhoto()
            End Try
        Catch ex As Exception
            StatusMessage = "Error opening camera: " & ex.Message
            IsSuccessStatus = False
        End Try
    End Sub

    ''' <summary>
    ''' Re-encodes the clipboard image as JPEG and stores only the Base64. The path is cleared
    ''' because no file backs the pasted image.
    ''' </summary>
    Private Sub PastePhotoFromClipboard()
        Try
            If Clipboard.ContainsImage() Then
                Dim bitmapSource As BitmapSource = Clipboard.GetImage()
                If bitmapSource IsNot Nothing Then
                    Using ms As New MemoryStream()
                        Dim encoder As New JpegBitmapEncoder()
                        encoder.Frames.Add(BitmapFrame.Create(bitmapSource))
                        encoder.Save(ms)
                        Dim bytes As Byte() = ms.ToArray()
                        ' Base64 is set before the path is cleared, so the preview is already
                        ' built from the new bytes when the path changes.
                        EditPhotoBase64 = Convert.ToBase64String(bytes)
                        EditPhotoPath = ""
                        StatusMessage = "Photo pasted from clipboard!"
                        IsSuccessStatus = True
                    End Using
                    Return
                End If
            End If
            StatusMessage = "No image found in clipboard. Please copy an image first or click 'UPLOAD PHOTO'."
            IsSuccessStatus = False
        Catch ex As Exception
            StatusMessage = "Error pasting image from clipboard: " & ex.Message
            IsSuccessStatus = False
        End Try
    End Sub

    ''' <summary>
    ''' Clears both photo sources and the preview. The stored record keeps its photo until the form
    ''' is saved.
    ''' </summary>
    Private Sub RemovePhoto()
        EditPhotoBase64 = ""
        EditPhotoPath = ""
        EditPhotoImage = Nothing
        StatusMessage = "Photo removed."
        IsSuccessStatus = True
    End Sub

    ''' <summary>
    ''' Rebuilds AgentsList from _allAgents. The search text matches as a substring in name, code,
    ''' mobile, district, branch or email, and the result is then narrowed by status. Example: the
    ''' search "kch" with status "Active" keeps active agents whose code or other text contains
    ''' "kch".
    ''' </summary>
    Private Sub ApplyFilter()
        Dim filtered = _allAgents.AsEnumerable()

        ' Apply Search filter
        If Not String.IsNullOrWhiteSpace(SearchText) Then
            Dim search = SearchText.Trim().ToLower()
            filtered = filtered.Where(Function(a) _
                (a.AgentName IsNot Nothing AndAlso a.AgentName.ToLower().Contains(search)) OrElse
                (a.AgCode IsNot Nothing AndAlso a.AgCode.ToLower().Contains(search)) OrElse
                (a.MobileNumber IsNot Nothing AndAlso a.MobileNumber.Contains(search)) OrElse
                (a.District IsNot Nothing AndAlso a.District.ToLower().Contains(search)) OrElse
                (a.Branch IsNot Nothing AndAlso a.Branch.ToLower().Contains(search)) OrElse
                (a.Email IsNot Nothing AndAlso a.Email.ToLower().Contains(search))
            )
        End If

        ' Apply Status filter
        If Not String.IsNullOrWhiteSpace(SelectedStatusFilter) AndAlso Not SelectedStatusFilter.Equals("ALL", StringComparison.OrdinalIgnoreCase) Then
            filtered = filtered.Where(Function(a) String.Equals(a.Status, SelectedStatusFilter, StringComparison.OrdinalIgnoreCase))
        End If

        ' Clearing and refilling keeps the same collection instance, so existing bindings to
        ' AgentsList stay attached.
        AgentsList.Clear()
        For Each agent In filtered
            AgentsList.Add(agent)
        Next
    End Sub

    ''' <summary>
    ''' Copies a stored agent into the form in edit mode. IsEditMode is set first, so no later step
    ''' generates a new agent code.
    ''' </summary>
    Private Sub PopulateFormFromSelected(agent As SchemeAgentModel)
        IsEditMode = True
        FormTitle = $"Edit Agent - {agent.AgCode.ToUpper()}"
        EditAgentId = agent.AgentId
        EditAgCode = agent.AgCode
        EditAgentName = agent.AgentName
        EditBranch = agent.Branch

        ' Update the selected branch object by matching the name or code. With no match, no
        ' branch stays selected, so a save keeps the stored Branch text (EditBranch).
        _selectedBranchItem = Nothing
        ' The old selection is cleared first, so an agent whose branch text matches no branch
        ' shows no branch.
        OnPropertyChanged("SelectedBranchItem")
        If Not String.IsNullOrEmpty(agent.Branch) Then
            ' The stored Branch text is compared with both name and code, ignoring case.
            Dim matchedBranch = BranchesList.FirstOrDefault(Function(b) b.BranchName.Equals(agent.Branch, StringComparison.OrdinalIgnoreCase) OrElse b.BranchCode.Equals(agent.Branch, StringComparison.OrdinalIgnoreCase))
            If matchedBranch IsNot Nothing Then
                ' Set field directly to avoid triggering the SelectedBranchItem setter logic,
                ' then raise PropertyChanged manually for display.
                _selectedBranchItem = matchedBranch
                OnPropertyChanged("SelectedBranchItem")
            End If
        End If

        EditAddress1 = agent.Address1
        EditAddress2 = agent.Address2
        EditAddress3 = agent.Address3
        ' Stored directly so that only the lookup below, which keeps the saved post office, runs.
        SetProperty(_editPincode, If(agent.Pincode, "").ToUpper(), "EditPincode")
        EditPost = agent.Post
        EditDistrict = agent.District
        EditState = agent.State

        ' Pre-populate PostOfficesList to ensure the saved value displays in edit mode
        PostOfficesList.Clear()
        If Not String.IsNullOrWhiteSpace(agent.Post) Then
            PostOfficesList.Add(agent.Post)
        End If

        ' If we have an existing pincode, fetch additional details to repopulate PostOfficesList, 
        ' ensuring the existing post selection (EditPost) is preserved smoothly.
        If Not String.IsNullOrWhiteSpace(agent.Pincode) AndAlso agent.Pincode.Trim().Length = 6 AndAlso IsNumeric(agent.Pincode.Trim()) Then
            FetchPincodeDetails(agent.Pincode.Trim(), True)
        End If

        EditMobileNumber = agent.MobileNumber
        EditAlternateMobile = agent.AlternateMobile
        EditEmail = agent.Email
        EditDob = agent.Dob
        EditDoj = agent.Doj
        EditPhotoBase64 = agent.PhotoBase64
        EditPhotoPath = agent.PhotoPath
        EditCommissionPct = agent.CommissionPct
        ' A blank stored status is shown as Active, the same default that SaveAgentAsync applies.
        EditStatus = If(String.IsNullOrWhiteSpace(agent.Status), "Active", agent.Status)
        ' Clears any earlier message but leaves IsSuccessStatus unchanged.
        StatusMessage = ""
    End Sub

    ''' <summary>
    ''' Turns the form into a blank new-agent entry. The agent code is generated before the other
    ''' fields are cleared, and SelectedAgent is left as it is, which lets CancelEdit return to that
    ''' agent.
    ''' </summary>
    Private Sub ResetFormForNew()
        IsEditMode = False
        FormTitle = "New Agent Registration"
        EditAgentId = 0

        ' Defaults to the selected branch item if available
        Dim branchCode As String = "BR"
        ' With a usable branch selected, its code, name, district and state seed the form.
        ' Otherwise the code and name come from BranchHelper's current branch.
        If SelectedBranchItem IsNot Nothing AndAlso Not String.IsNullOrEmpty(SelectedBranchItem.BranchCode) Then
            branchCode = SelectedBranchItem.BranchCode
            EditBranch = SelectedBranchItem.BranchName
            ' Pre-populate location states
            EditDistrict = SelectedBranchItem.District
            EditState = SelectedBranchItem.State
        Else
            branchCode = BranchHelper.GetBranchCode(BranchHelper.GetCurrentBranchId())
            EditBranch = BranchHelper.GetCurrentBranchName()
        End If

        EditAgCode = GenerateNextAgentCode(branchCode)

        EditAgentName = ""
        EditAddress1 = ""
        EditAddress2 = ""
        EditAddress3 = ""
        ' Going through the setter with "" starts no lookup, because the six-character check
        ' fails.
        EditPincode = ""
        EditPost = ""
        PostOfficesList.Clear()
        EditMobileNumber = ""
        EditAlternateMobile = ""
        EditEmail = ""
        EditDob = Nothing
        EditDoj = Date.Today
        EditPhotoBase64 = ""
        EditPhotoPath = ""
        EditPhotoImage = Nothing
        EditCommissionPct = 0
        EditStatus = "Active"

        ' New agents have no clients yet, so the panel and both totals are reset.
        AssignedClientsList.Clear()
        TotalClientsUnderSelectedAgent = 0
        TotalCollectionsUnderSelectedAgent = 0
        StatusMessage = "Ready for new agent entry."
        IsSuccessStatus = True
    End Sub

    ''' <summary>
    ''' Discards unsaved edits by copying the still-selected agent back into the form, or by
    ''' resetting to a blank entry if none is selected.
    ''' </summary>
    Private Sub CancelEdit()
        If SelectedAgent IsNot Nothing Then
            PopulateFormFromSelected(SelectedAgent)
        Else
            ResetFormForNew()
        End If
    End Sub

    ''' <summary>
    ''' Asks the main window's MainViewModel to run OpenHomeCommand. Nothing happens if the window,
    ''' its view model or the command is missing.
    ''' </summary>
    Private Sub ClosePage()
        ' Trigger main tab container to close/switch back home
        Dim parentWindow As Window = Application.Current.MainWindow
        If parentWindow IsNot Nothing Then
            Dim mainViewModel As MainViewModel = TryCast(parentWindow.DataContext, MainViewModel)
            If mainViewModel IsNot Nothing Then
                mainViewModel.OpenHomeCommand?.Execute(Nothing)
            End If
        End If
    End Sub
#End Region

#Region "Async Data Operations"
    ''' <summary>
    ''' Fetches every agent on a worker thread and stores the result, turning a Nothing result into
    ''' an empty list. It then recomputes the counts, re-applies the filter and selects the first
    ''' visible agent. An Async Sub, so callers such as the constructor and RefreshCommand don't
    ''' wait for it.
    ''' </summary>
    Public Async Sub LoadAgentsAsync()
        IsBusy = True
        StatusMessage = "Loading Agents..."
        IsSuccessStatus = True

        Try
            Dim agents = Await Task.Run(Function() SchemeDataService.GetAgents(""))
            _allAgents = If(agents, New List(Of SchemeAgentModel)())

            TotalAgentsCount = _allAgents.Count
            ActiveAgentsCount = _allAgents.Where(Function(a) String.Equals(a.Status, "Active", StringComparison.OrdinalIgnoreCase)).Count()

            ApplyFilter()

            ' Select first available agent if exists
            If AgentsList.Count > 0 Then
                ' Selecting through the property fills the form and starts the client load. The
                ' reload creates new agent objects, so the setter sees a change.
                SelectedAgent = AgentsList.First()
            Else
                ResetFormForNew()
            End If

            ' Reports the total count, which can be higher than the number of agents the filter
            ' shows.
            StatusMessage = $"Loaded {TotalAgentsCount} agent(s) successfully."
        Catch ex As Exception
            StatusMessage = "Error loading agents: " & ex.Message
            IsSuccessStatus = False
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Clears the list and totals before fetching, so the previous agent's clients disappear
    ''' immediately. A blank code stops there, and any error leaves the list empty or partly filled.
    ''' </summary>
    Public Async Sub LoadAssignedClientsAsync(agcode As String)
        AssignedClientsList.Clear()
        TotalClientsUnderSelectedAgent = 0
        TotalCollectionsUnderSelectedAgent = 0

        If String.IsNullOrWhiteSpace(agcode) Then Return

        Try
            Dim clients = Await Task.Run(Function() SchemeDataService.GetAgentCustomers(agcode))
            If clients IsNot Nothing Then
                For Each c In clients
                    AssignedClientsList.Add(c)
                Next
                TotalClientsUnderSelectedAgent = AssignedClientsList.Count
                ' Example: clients with TotalPaidAmount 500, 1200 and 0 give a count of 3 and a
                ' total of 1700.
                TotalCollectionsUnderSelectedAgent = AssignedClientsList.Sum(Function(x) x.TotalPaidAmount)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Validates the form, builds a model from the trimmed fields and saves it on a worker thread.
    ''' On success it reloads the agents and reselects the saved one. A failed save or an exception
    ''' only sets the status message and leaves the form as typed.
    ''' </summary>
    Public Async Sub SaveAgentAsync()
        ' Validation
        If String.IsNullOrWhiteSpace(EditAgentName) Then
            StatusMessage = "Agent Name is required."
            IsSuccessStatus = False
            Return
        End If

        If String.IsNullOrWhiteSpace(EditMobileNumber) Then
            StatusMessage = "Primary Mobile Number (Mobile1) is required."
            IsSuccessStatus = False
            Return
        End If

        Dim mobile = EditMobileNumber.Trim()
        ' Only the length is checked: the trimmed value needs at least 10 characters.
        If mobile.Length < 10 Then
            StatusMessage = "Please enter a valid 10-digit mobile number."
            IsSuccessStatus = False
            Return
        End If

        ' Construct object model
        IsBusy = True
        StatusMessage = "Saving Agent..."
        IsSuccessStatus = True

        ' Text fields that are Nothing become "", and the rest are trimmed. The code is
        ' upper-cased, so reselecting by code after the reload works. The branch name comes from
        ' the selected branch, with the stored text as the fallback.
        Dim agentModel As New SchemeAgentModel() With {
            .AgentId = EditAgentId,
            .AgCode = EditAgCode.Trim().ToUpper(),
            .AgentName = EditAgentName.Trim(),
            .Branch = If(SelectedBranchItem IsNot Nothing, SelectedBranchItem.BranchName, EditBranch),
            .Address1 = If(EditAddress1 IsNot Nothing, EditAddress1.Trim(), ""),
            .Address2 = If(EditAddress2 IsNot Nothing, EditAddress2.Trim(), ""),
            .Address3 = If(EditAddress3 IsNot Nothing, EditAddress3.Trim(), ""),
            .Pincode = If(EditPincode IsNot Nothing, EditPincode.Trim(), ""),
            .Post = If(EditPost IsNot Nothing, EditPost.Trim(), ""),
            .District = If(EditDistrict IsNot Nothing, EditDistrict.Trim(), ""),
            .State = If(EditState IsNot Nothing, EditState.Trim(), ""),
            .MobileNumber = mobile,
            .AlternateMobile = If(EditAlternateMobile IsNot Nothing, EditAlternateMobile.Trim(), ""),
            .Email = If(EditEmail IsNot Nothing, EditEmail.Trim(), ""),
            .Dob = EditDob,
            .Doj = EditDoj,
            .PhotoBase64 = If(EditPhotoBase64 IsNot Nothing, EditPhotoBase64, ""),
            .PhotoPath = If(EditPhotoPath IsNot Nothing, EditPhotoPath, ""),
            .CommissionPct = EditCommissionPct,
            .Status = If(String.IsNullOrWhiteSpace(EditStatus), "Active", EditStatus)
        }

        Try
            ' Save in DB (insert when not in edit mode, update otherwise)
            Dim result = Await Task.Run(Function() SchemeDataService.SaveAgent(agentModel, Not IsEditMode))

            ' The result is a pair: Item1 is the success flag, and Item2 is the message shown when
            ' the save fails.
            If result.Item1 Then
                StatusMessage = "Agent saved successfully!"
                IsSuccessStatus = True

                ' Reload and set focus back to the saved agent
                Dim savedAgCode = agentModel.AgCode

                ' Reload full agent details
                Dim agents = Await Task.Run(Function() SchemeDataService.GetAgents(""))
                ' Reloads every agent in the same way as LoadAgentsAsync, but here the selection
                ' targets the saved agent instead of the first one.
                _allAgents = If(agents, New List(Of SchemeAgentModel)())

                TotalAgentsCount = _allAgents.Count
                ActiveAgentsCount = _allAgents.Where(Function(a) String.Equals(a.Status, "Active", StringComparison.OrdinalIgnoreCase)).Count()

                ApplyFilter()

                ' Try to select the saved agent based on unique AGCODE
                Dim savedAgent = AgentsList.FirstOrDefault(Function(a) a.AgCode.Equals(savedAgCode, StringComparison.OrdinalIgnoreCase))
                If savedAgent IsNot Nothing Then
                    ' Selecting the reloaded agent refills the form from the stored values, with
                    ' IsEditMode set, so a second save updates rather than inserts.
                    SelectedAgent = savedAgent
                ElseIf AgentsList.Count > 0 Then
                    SelectedAgent = AgentsList.First()
                End If
            Else
                StatusMessage = "Save failed: " & result.Item2
                IsSuccessStatus = False
            End If
        Catch ex As Exception
            StatusMessage = "Error saving agent: " & ex.Message
            IsSuccessStatus = False
        Finally
            IsBusy = False
        End Try

    End Sub
#End Region

#Region "Pincode Lookup"
    ''' <summary>
    ''' Looks up a six-digit pincode at AppUtils.PincodeApiUrl with a fresh HttpClient and a
    ''' 5-second timeout. It expects a JSON array whose first item has Status "Success" and a
    ''' non-empty PostOffice array. Any failure, including a timeout or a missing property, is
    ''' swallowed and leaves the form unchanged.
    ''' </summary>
    Private Async Function FetchPincodeDetails(pincode As String, Optional preserveExistingPost As Boolean = False) As Task
        If String.IsNullOrWhiteSpace(pincode) OrElse pincode.Length <> 6 OrElse Not IsNumeric(pincode) Then
            Return
        End If

        Dim url As String = AppUtils.PincodeApiUrl & pincode
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(5)
                Dim response As String = Await client.GetStringAsync(url)
                If Not String.IsNullOrEmpty(response) Then
                    ' postOfficeList, a JsonElement taken from the document, is read inside the
                    ' dispatcher callback, so the callback is awaited before the document is
                    ' disposed; reading an element after that throws ObjectDisposedException.
                    Using jsonDoc As JsonDocument = JsonDocument.Parse(response)
                    Dim doc As JsonElement = jsonDoc.RootElement
                    If doc.ValueKind = JsonValueKind.Array AndAlso doc.GetArrayLength() > 0 Then
                        Dim firstItem = doc(0)
                        If firstItem.GetProperty("Status").GetString() = "Success" Then
                            Dim postOfficeList = firstItem.GetProperty("PostOffice")
                            If postOfficeList.ValueKind = JsonValueKind.Array AndAlso postOfficeList.GetArrayLength() > 0 Then
                                Dim firstPo = postOfficeList(0)
                                ' District, state and the fallback name come from the first post
                                ' office. All office names are read later, inside the UI callback.
                                Dim district As String = firstPo.GetProperty("District").GetString()
                                Dim state As String = firstPo.GetProperty("State").GetString()
                                Dim postOfficeName As String = firstPo.GetProperty("Name").GetString()

                                ' Select + Upcase assignments on main thread
                                Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                               ' Results for a pincode that is no longer shown are ignored.
                                                                               If _editPincode.Trim() <> pincode Then Return
                                                                               ' The current post is captured before the list is
                                                                               ' cleared, so preserve mode can restore it
                                                                               ' afterwards.
                                                                               Dim currentPost As String = EditPost
                                                                               PostOfficesList.Clear()

                                                                               ' Add all post offices from the pincode API to the list
                                                                               For Each po In postOfficeList.EnumerateArray()
                                                                                   Dim poName As String = po.GetProperty("Name").GetString()
                                                                                   If Not String.IsNullOrEmpty(poName) Then
                                                                                       PostOfficesList.Add(poName.ToUpper())
                                                                                   End If
                                                                               Next

                                                                               ' Keep the existing post or pick the first one
                                                                               If preserveExistingPost AndAlso Not String.IsNullOrWhiteSpace(currentPost) Then
                                                                                   EditPost = currentPost
                                                                               ElseIf PostOfficesList.Count > 0 Then
                                                                                   EditPost = PostOfficesList(0)
                                                                               Else
                                                                                   EditPost = If(postOfficeName, "").ToUpper()
                                                                               End If

                                                                               ' District and state are always overwritten from the
                                                                               ' lookup, unlike the branch setter, which fills them
                                                                               ' only when blank.
                                                                               EditDistrict = If(district, "").ToUpper()
                                                                               EditState = If(state, "").ToUpper()
                                                                           End Sub)
                            End If
                        End If
                    End If
                    End Using
                End If
            End Using
        Catch
        End Try
    End Function
#End Region

End Class

' Drives a client-profile screen: clients are loaded from SchemeDataService into a private list,
' filtered by SearchText into the bound ClientsList, and selecting a client copies its values into
' the Edit* form fields and loads that client's schemes with summary totals. Clearing the
' selection, or the new-client command, blanks the form and proposes the next EG code. The save
' command checks the form, sends it to SchemeDataService.UpdateCustomerProfile, then reloads the
' list and reselects the saved client. Entering a six-digit pincode starts a web lookup that fills
' the post office choices and district, city and state through the UI dispatcher. IsBusy,
' StatusMessage and IsSuccessStatus are shared by every operation to report progress and outcome.
Imports System.Collections.ObjectModel

Partial Public Class ClientsViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Unfiltered result of the last customer load. ApplyFilter and the EG code generator read it,
    ''' and only LoadClientsAsync and SaveClientAsync replace it.
    ''' </summary>
    Private _allClients As New List(Of SchemeClientBasicModel)()
    ''' <summary>
    ''' The list the view shows. ApplyFilter clears and refills this same instance rather than
    ''' assigning a new one, so bindings keep the collection they already hold.
    ''' </summary>
    Private _clientsList As New ObservableCollection(Of SchemeClientBasicModel)()
    Private _selectedClient As SchemeClientBasicModel
    ''' <summary>
    ''' Schemes of the selected client. LoadClientSchemesAsync refills it, and the four
    ''' SelectedClient* totals are computed from it.
    ''' </summary>
    Private _clientSchemesList As New ObservableCollection(Of SchemeClientCartModel)()
    Private _selectedScheme As SchemeClientCartModel
    ''' <summary>
    ''' Counter raised by each scheme load. A load whose captured value no longer matches when its
    ''' data arrives belongs to an earlier selection, and its results are dropped.
    ''' </summary>
    Private _schemesLoadVersion As Integer = 0
    Private _searchText As String = ""
    Private _isBusy As Boolean = False
    Private _statusMessage As String = ""
    ''' <summary>
    ''' Paired with StatusMessage: False marks the message as an error, True marks it as progress or
    ''' success.
    ''' </summary>
    Private _isSuccessStatus As Boolean = True

    ''' <summary>
    ''' True while the form shows an existing client picked from the list, False for a blank
    ''' new-client form.
    ''' </summary>
    Private _isEditMode As Boolean = False
    Private _formTitle As String = "Client Details"

    ' Edit client properties
    Private _editClientId As Integer = 0
    ''' <summary>
    ''' Setters that uppercase also turn Nothing into an empty string. Mobile, alternate mobile,
    ''' email, PAN and Aadhaar are stored as given and may be Nothing, which is why SaveClientAsync
    ''' guards them.
    ''' </summary>
    Private _editEgCode As String = ""
    Private _editCustomerName As String = ""
    Private _editMobileNumber As String = ""
    Private _editAlternateMobile As String = ""
    Private _editEmail As String = ""
    Private _editPanNumber As String = ""
    Private _editAadhaarNumber As String = ""
    Private _editAddress1 As String = ""
    Private _editAddress2 As String = ""
    Private _editAddress3 As String = ""
    Private _editPost As String = ""
    Private _editDistrict As String = ""
    Private _editCity As String = ""
    Private _editState As String = ""
    Private _editPincode As String = ""
    ''' <summary>
    ''' Choices for the post office field. Selecting a client seeds it with the saved post, and a
    ''' successful pincode lookup replaces it.
    ''' </summary>
    Private _postOfficesList As New ObservableCollection(Of String)()
    Private _editDob As Date? = Nothing

    Private _totalClientsCount As Integer = 0

    ' Stats properties
    Private _selectedClientTotalSchemes As Integer = 0
    Private _selectedClientActiveSchemes As Integer = 0
    Private _selectedClientTotalPaid As Decimal = 0
    Private _selectedClientTotalWeight As Decimal = 0

    Public Property ClientsList As ObservableCollection(Of SchemeClientBasicModel)
        Get
            Return _clientsList
        End Get
        Set(value As ObservableCollection(Of SchemeClientBasicModel))
            SetProperty(_clientsList, value, "ClientsList")
        End Set
    End Property

    Public Property ClientSchemesList As ObservableCollection(Of SchemeClientCartModel)
        Get
            Return _clientSchemesList
        End Get
        Set(value As ObservableCollection(Of SchemeClientCartModel))
            SetProperty(_clientSchemesList, value, "ClientSchemesList")
        End Set
    End Property

    Public Property SelectedScheme As SchemeClientCartModel
        Get
            Return _selectedScheme
        End Get
        Set(value As SchemeClientCartModel)
            SetProperty(_selectedScheme, value, "SelectedScheme")
        End Set
    End Property

    Public Property SelectedClient As SchemeClientBasicModel
        Get
            Return _selectedClient
        End Get
        Set(value As SchemeClientBasicModel)
            ' The form update and the scheme reload run only when SetProperty returns True.
            ' Selecting Nothing switches to new-client entry, which also clears the scheme list
            ' and totals.
            If SetProperty(_selectedClient, value, "SelectedClient") Then
                If value IsNot Nothing Then
                    PopulateFormFromSelected(value)
                    ' Not awaited, so the setter returns while schemes load. If the selection
                    ' changes again before they arrive, the version counter in
                    ' LoadClientSchemesAsync discards the older results.
                    LoadClientSchemesAsync(value.EgCode, value.MobileNumber)
                Else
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
            ' Filtering runs on every accepted change of the text, in addition to the explicit
            ' SearchCommand.
            If SetProperty(_searchText, value, "SearchText") Then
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

    Public Property EditClientId As Integer
        Get
            Return _editClientId
        End Get
        Set(value As Integer)
            SetProperty(_editClientId, value, "EditClientId")
        End Set
    End Property

    Public Property EditEgCode As String
        Get
            Return _editEgCode
        End Get
        Set(value As String)
            ' Uppercased on the way in, so codes typed in any case are held and saved the same
            ' way.
            SetProperty(_editEgCode, If(value, "").ToUpper(), "EditEgCode")
        End Set
    End Property

    Public Property EditCustomerName As String
        Get
            Return _editCustomerName
        End Get
        Set(value As String)
            SetProperty(_editCustomerName, If(value, "").ToUpper(), "EditCustomerName")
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

    Public Property EditPanNumber As String
        Get
            Return _editPanNumber
        End Get
        Set(value As String)
            SetProperty(_editPanNumber, value, "EditPanNumber")
        End Set
    End Property

    Public Property EditAadhaarNumber As String
        Get
            Return _editAadhaarNumber
        End Get
        Set(value As String)
            SetProperty(_editAadhaarNumber, value, "EditAadhaarNumber")
        End Set
    End Property

    Public Property EditAddress1 As String
        Get
            Return _editAddress1
        End Get
        Set(value As String)
            SetProperty(_editAddress1, If(value, "").ToUpper(), "EditAddress1")
        End Set
    End Property
    ''' <summary>
    ''' Second name for the first address line. Both names read and write _editAddress1, and writes
    ''' go through EditAddress1 so uppercasing still applies.
    ''' </summary>
    Public Property EditAddressLine1 As String
        Get
            Return _editAddress1
        End Get
        Set(value As String)
            EditAddress1 = value
        End Set
    End Property

    Public Property EditAddress2 As String
        Get
            Return _editAddress2
        End Get
        Set(value As String)
            SetProperty(_editAddress2, If(value, "").ToUpper(), "EditAddress2")
        End Set
    End Property

    ''' <summary>
    ''' Second name for the second address line, with writes routed through EditAddress2.
    ''' </summary>
    Public Property EditAddressLine2 As String
        Get
            Return _editAddress2
        End Get
        Set(value As String)
            EditAddress2 = value
        End Set
    End Property

    Public Property EditAddress3 As String
        Get
            Return _editAddress3
        End Get
        Set(value As String)
            SetProperty(_editAddress3, If(value, "").ToUpper(), "EditAddress3")
        End Set
    End Property

    Public Property EditPost As String
        Get
            Return _editPost
        End Get
        Set(value As String)
            SetProperty(_editPost, If(value, "").ToUpper(), "EditPost")
        End Set
    End Property

    Public Property EditDistrict As String
        Get
            Return _editDistrict
        End Get
        Set(value As String)
            SetProperty(_editDistrict, If(value, "").ToUpper(), "EditDistrict")
        End Set
    End Property

    Public Property EditCity As String
        Get
            Return _editCity
        End Get
        Set(value As String)
            SetProperty(_editCity, If(value, "").ToUpper(), "EditCity")
        End Set
    End Property

    Public Property EditState As String
        Get
            Return _editState
        End Get
        Set(value As String)
            SetProperty(_editState, If(value, "").ToUpper(), "EditState")
        End Set
    End Property

    Public Property EditPincode As String
        Get
            Return _editPincode
        End Get
        Set(value As String)
            Dim val As String = If(value IsNot Nothing, value.ToUpper(), "")
            ' A lookup starts only when the stored value changes and the trimmed text is six
            ' numeric characters. For example, " 123456" looks up 123456, while 12345 does
            ' nothing. The call is not awaited, and a successful lookup overwrites post, district,
            ' city and state.
            If SetProperty(_editPincode, val, "EditPincode") Then
                Dim trimmed As String = val.Trim()
                If trimmed.Length = 6 AndAlso IsNumeric(trimmed) Then
                    FetchPincodeDetails(trimmed)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Alias of EditPincode. Writes go through its setter, so they can start the same lookup.
    ''' </summary>
    Public Property EditPin As String
        Get
            Return _editPincode
        End Get
        Set(value As String)
            EditPincode = value
        End Set
    End Property

    Public Property PostOfficesList As ObservableCollection(Of String)
        Get
            Return _postOfficesList
        End Get
        Set(value As ObservableCollection(Of String))
            SetProperty(_postOfficesList, value, "PostOfficesList")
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

    Public Property TotalClientsCount As Integer
        Get
            Return _totalClientsCount
        End Get
        Set(value As Integer)
            SetProperty(_totalClientsCount, value, "TotalClientsCount")
        End Set
    End Property

    Public Property SelectedClientTotalSchemes As Integer
        Get
            Return _selectedClientTotalSchemes
        End Get
        Set(value As Integer)
            SetProperty(_selectedClientTotalSchemes, value, "SelectedClientTotalSchemes")
        End Set
    End Property

    Public Property SelectedClientActiveSchemes As Integer
        Get
            Return _selectedClientActiveSchemes
        End Get
        Set(value As Integer)
            SetProperty(_selectedClientActiveSchemes, value, "SelectedClientActiveSchemes")
        End Set
    End Property

    Public Property SelectedClientTotalPaid As Decimal
        Get
            Return _selectedClientTotalPaid
        End Get
        Set(value As Decimal)
            SetProperty(_selectedClientTotalPaid, value, "SelectedClientTotalPaid")
        End Set
    End Property

    Public Property SelectedClientTotalWeight As Decimal
        Get
            Return _selectedClientTotalWeight
        End Get
        Set(value As Decimal)
            SetProperty(_selectedClientTotalWeight, value, "SelectedClientTotalWeight")
        End Set
    End Property

    ''' <summary>
    ''' Commands bound by the view; each one wraps one of the methods below.
    ''' </summary>
    Public Property RefreshCommand As RelayCommand
    Public Property NewClientCommand As RelayCommand
    Public Property SaveClientCommand As RelayCommand
    Public Property CancelCommand As RelayCommand
    Public Property SearchCommand As RelayCommand
    Public Property PrintPassbookCommand As RelayCommand

    Public Sub New()
        RefreshCommand = New RelayCommand(AddressOf LoadClientsAsync, Nothing)
        NewClientCommand = New RelayCommand(AddressOf ResetFormForNew, Nothing)
        SaveClientCommand = New RelayCommand(AddressOf SaveClientAsync, Nothing)
        CancelCommand = New RelayCommand(AddressOf CancelEdit, Nothing)
        SearchCommand = New RelayCommand(AddressOf ApplyFilter, Nothing)
        PrintPassbookCommand = New RelayCommand(AddressOf PrintPassbookAsync, Nothing)

        ' Starts the first load without waiting, so the view model exists with empty lists until
        ' the load completes.
        LoadClientsAsync()
    End Sub

    ''' <summary>
    ''' Rebuilds ClientsList from _allClients. The search text is trimmed and lowercased, then
    ''' matched as a substring of the lowercased name, EG code, city, district, post and PAN, and of
    ''' the mobile, pincode and Aadhaar as stored. For example, " Eg01 " becomes "eg01" and matches
    ''' EgCode EG0012. Blank text shows every client, and a field that is Nothing never matches.
    ''' </summary>
    Private Sub ApplyFilter()
        Dim filtered As IEnumerable(Of SchemeClientBasicModel) = _allClients

        If Not String.IsNullOrWhiteSpace(SearchText) Then
            Dim searchLower As String = SearchText.Trim().ToLower()
            filtered = filtered.Where(Function(c) (c.CustomerName IsNot Nothing AndAlso c.CustomerName.ToLower().Contains(searchLower)) OrElse
                                                   (c.EgCode IsNot Nothing AndAlso c.EgCode.ToLower().Contains(searchLower)) OrElse
                                                   (c.MobileNumber IsNot Nothing AndAlso c.MobileNumber.Contains(searchLower)) OrElse
                                                   (c.City IsNot Nothing AndAlso c.City.ToLower().Contains(searchLower)) OrElse
                                                   (c.District IsNot Nothing AndAlso c.District.ToLower().Contains(searchLower)) OrElse
                                                   (c.Post IsNot Nothing AndAlso c.Post.ToLower().Contains(searchLower)) OrElse
                                                   (c.Pincode IsNot Nothing AndAlso c.Pincode.Contains(searchLower)) OrElse
                                                   (c.PanNumber IsNot Nothing AndAlso c.PanNumber.ToLower().Contains(searchLower)) OrElse
                                                   (c.AadhaarNumber IsNot Nothing AndAlso c.AadhaarNumber.Contains(searchLower)))
        End If

        ClientsList.Clear()
        For Each c In filtered
            ClientsList.Add(c)
        Next
    End Sub

    ''' <summary>
    ''' Copies one client into the form and marks edit mode. Address lines prefer Address1 and
    ''' Address2 and fall back to AddressLine1 and AddressLine2 when the first is empty. The status
    ''' message is cleared last.
    ''' </summary>
    Private Sub PopulateFormFromSelected(c As SchemeClientBasicModel)
        IsEditMode = True
        FormTitle = "Client Details"
        EditClientId = c.ClientId
        EditEgCode = c.EgCode
        EditCustomerName = c.CustomerName
        EditMobileNumber = c.MobileNumber
        EditAlternateMobile = c.AlternateMobile
        EditEmail = c.Email
        EditPanNumber = c.PanNumber
        EditAadhaarNumber = c.AadhaarNumber

        EditAddress1 = If(Not String.IsNullOrEmpty(c.Address1), c.Address1, c.AddressLine1)
        EditAddress2 = If(Not String.IsNullOrEmpty(c.Address2), c.Address2, c.AddressLine2)
        EditAddress3 = c.Address3
        EditPost = c.Post
        EditDistrict = c.District
        EditCity = c.City
        EditState = c.State
        ' Stored directly so that only the lookup below, which keeps saved values, runs.
        SetProperty(_editPincode, If(c.Pincode, "").ToUpper(), "EditPincode")

        ' Seeding the list with the saved post lets the form show it before a lookup returns, or
        ' when no lookup succeeds.
        PostOfficesList.Clear()
        If Not String.IsNullOrWhiteSpace(c.Post) Then
            PostOfficesList.Add(c.Post)
        End If

        ' Look up the post offices for the postal code, keeping the saved post office
        If Not String.IsNullOrWhiteSpace(c.Pincode) AndAlso c.Pincode.Trim().Length = 6 AndAlso IsNumeric(c.Pincode.Trim()) Then
            ' With preserveExistingPost set to True, the lookup fills only fields that are still
            ' blank, so the saved post, district, city and state survive. The task is not awaited.
            FetchPincodeDetails(c.Pincode.Trim(), True)
        End If

        EditDob = c.Dob
        StatusMessage = ""
    End Sub

    ''' <summary>
    ''' Blanks the form for a new client, proposes the next EG code and sets the state to KERALA. It
    ''' also clears the scheme list and totals left from any earlier selection.
    ''' </summary>
    Private Sub ResetFormForNew()
        IsEditMode = False
        FormTitle = "Client Details"
        EditClientId = 0

        ' Generate next EgCode automatically
        Dim maxEgCodeNum As Integer = 1
        If _allClients.Count > 0 Then
            maxEgCodeNum = _allClients.Select(Function(c)
                                                  Dim numPart As String = New String(If(c.EgCode, "").Where(Function(ch) Char.IsDigit(ch)).ToArray())
                                                  Dim numParsed As Integer
                                                  If Integer.TryParse(numPart, numParsed) Then
                                                      Return numParsed
                                                  End If
                                                  Return 0
                                              End Function).DefaultIfEmpty(0).Max() + 1
        End If
        EditEgCode = $"EG{maxEgCodeNum:D4}"

        EditCustomerName = ""
        EditMobileNumber = ""
        EditAlternateMobile = ""
        EditEmail = ""
        EditPanNumber = ""
        EditAadhaarNumber = ""
        EditAddress1 = ""
        EditAddress2 = ""
        EditAddress3 = ""
        EditPost = ""
        EditDistrict = ""
        EditCity = ""
        EditState = "KERALA"
        ' Clearing the pincode starts no lookup, because the setter needs six characters.
        EditPincode = ""
        PostOfficesList.Clear()
        EditDob = Nothing

        ClientSchemesList.Clear()
        SelectedScheme = Nothing

        ' Reset stats
        SelectedClientTotalSchemes = 0
        SelectedClientActiveSchemes = 0
        SelectedClientTotalPaid = 0
        SelectedClientTotalWeight = 0

        StatusMessage = "Ready for new client entry."
        IsSuccessStatus = True
    End Sub

    ''' <summary>
    ''' Discards unsaved form edits by re-reading the selected client model, or blanks the form when
    ''' nothing is selected.
    ''' </summary>
    Private Sub CancelEdit()
        If SelectedClient IsNot Nothing Then
            PopulateFormFromSelected(SelectedClient)
        Else
            ResetFormForNew()
        End If
    End Sub

    ''' <summary>
    ''' Fetches clients on a worker thread by calling SearchCustomers with an empty search, treats a
    ''' Nothing result as an empty list, reapplies the current filter and selects the first visible
    ''' client. It is an Async Sub, so callers cannot await it, and errors appear only through
    ''' StatusMessage.
    ''' </summary>
    Public Async Sub LoadClientsAsync()
        IsBusy = True
        StatusMessage = "Loading Clients..."
        IsSuccessStatus = True

        Try
            Dim clients = Await Task.Run(Function() SchemeDataService.SearchCustomers(""))

            _allClients = If(clients, New List(Of SchemeClientBasicModel)())
            TotalClientsCount = _allClients.Count
            ApplyFilter()

            If ClientsList.Count > 0 Then
                ' Setting SelectedClient fills the form and starts the scheme load. Filling the
                ' form clears StatusMessage, so the loaded-count message has to be written after
                ' this step.
                SelectedClient = ClientsList.First()
            Else
                ' With no visible clients, the form opens in new-client mode.
                ResetFormForNew()
            End If

            StatusMessage = $"Loaded {TotalClientsCount} client profile(s)."
        Catch ex As Exception
            StatusMessage = "Error loading clients: " & ex.Message
            IsSuccessStatus = False
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Clears the scheme list and totals at once, then looks up schemes by EG code, or by mobile
    ''' when the code is empty. When both are blank it stops after clearing.
    ''' </summary>
    Public Async Sub LoadClientSchemesAsync(egcode As String, mobile As String)
        _schemesLoadVersion += 1
        ' Captured before the await. For example, selecting client A sets the counter to 1 and
        ' selecting B sets it to 2; when A's results arrive, their captured 1 differs from 2 and
        ' they are dropped.
        Dim loadVersion As Integer = _schemesLoadVersion
        ClientSchemesList.Clear()
        SelectedScheme = Nothing

        ' Clear stats
        SelectedClientTotalSchemes = 0
        SelectedClientActiveSchemes = 0
        SelectedClientTotalPaid = 0
        SelectedClientTotalWeight = 0

        If String.IsNullOrWhiteSpace(egcode) AndAlso String.IsNullOrWhiteSpace(mobile) Then Return

        Try
            Dim searchKey As String = If(Not String.IsNullOrEmpty(egcode), egcode, mobile)
            Dim results = Await Task.Run(Function() SchemeDataService.SearchSchemes(searchKey, "", "", ""))
            If loadVersion <> _schemesLoadVersion Then Return
            If results IsNot Nothing Then
                For Each s In results
                    ClientSchemesList.Add(s)
                Next
                SelectedScheme = ClientSchemesList.FirstOrDefault()

                ' Update stats
                SelectedClientTotalSchemes = ClientSchemesList.Count
                ' The active count compares Status with "Active" ignoring case, so Active and
                ' ACTIVE both count. Paid amount and accumulated weight are plain sums over every
                ' listed scheme, whatever its status.
                SelectedClientActiveSchemes = ClientSchemesList.Where(Function(s) String.Equals(s.Status, "Active", StringComparison.OrdinalIgnoreCase)).Count()
                SelectedClientTotalPaid = ClientSchemesList.Sum(Function(s) s.TotalPaidAmount)
                SelectedClientTotalWeight = ClientSchemesList.Sum(Function(s) s.GoldWeightAccumulated)
            End If
        Catch ex As Exception
            ' Errors from a superseded load stay silent, so they cannot overwrite the status shown
            ' for the current client.
            If loadVersion = _schemesLoadVersion Then
                StatusMessage = "Error loading schemes: " & ex.Message
                IsSuccessStatus = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Prints a passbook for the scheme passed as the command parameter, else the selected scheme,
    ''' else the first listed one. If none of these has a SchNo, it reports an error and returns
    ''' before setting IsBusy.
    ''' </summary>
    Public Async Sub PrintPassbookAsync(Optional param As Object = Nothing)
        Dim targetScheme As SchemeClientCartModel = TryCast(param, SchemeClientCartModel)
        If targetScheme Is Nothing Then
            targetScheme = SelectedScheme
        End If
        If targetScheme Is Nothing AndAlso ClientSchemesList IsNot Nothing AndAlso ClientSchemesList.Count > 0 Then
            targetScheme = ClientSchemesList.FirstOrDefault()
        End If

        If targetScheme Is Nothing OrElse String.IsNullOrWhiteSpace(targetScheme.SchNo) Then
            StatusMessage = "No enrolled scheme selected to print passbook."
            IsSuccessStatus = False
            Return
        End If

        IsBusy = True
        StatusMessage = $"Generating Passbook for Scheme A/c {targetScheme.SchNo}..."
        IsSuccessStatus = True

        Try
            Dim schno As String = targetScheme.SchNo.Trim()
            ' SchNo is trimmed before the lookup. Item1 of the result is used as the scheme, Item2
            ' supplies address fields and Item3 the payments, and the code tolerates any of them
            ' being Nothing.
            Dim details = Await Task.Run(Function() SchemeDataService.GetSchemeDetails(schno))

            ' When the details carry no scheme, the list row itself is printed.
            Dim scheme = If(details?.Item1, targetScheme)

            ' Fall back to the selected scheme row where the loaded details are missing values
            If scheme.GoldWeightAccumulated = 0 AndAlso targetScheme.GoldWeightAccumulated > 0 Then
                scheme.GoldWeightAccumulated = targetScheme.GoldWeightAccumulated
            End If
            If String.IsNullOrWhiteSpace(scheme.ChitNo) AndAlso Not String.IsNullOrWhiteSpace(targetScheme.ChitNo) Then
                scheme.ChitNo = targetScheme.ChitNo
            End If
            ' Name and mobile prefer the form values over the row's values.
            If String.IsNullOrWhiteSpace(scheme.CustomerName) Then
                scheme.CustomerName = If(Not String.IsNullOrWhiteSpace(EditCustomerName), EditCustomerName, targetScheme.CustomerName)
            End If
            If String.IsNullOrWhiteSpace(scheme.MobileNumber) Then
                scheme.MobileNumber = If(Not String.IsNullOrWhiteSpace(EditMobileNumber), EditMobileNumber, targetScheme.MobileNumber)
            End If

            ' Build the passbook client details from the form fields
            Dim clientDetails As New SchemeClientBasicModel()
            ' Each field takes the form value when it is not blank, else the selected client's
            ' value when that is not Nothing, else the loaded detail or scheme value. An empty
            ' string on the selected client is used as it is, because If() only falls through on
            ' Nothing.
            clientDetails.EgCode = If(String.IsNullOrWhiteSpace(EditEgCode), If(SelectedClient?.EgCode, scheme.EgCode), EditEgCode)
            clientDetails.CustomerName = If(String.IsNullOrWhiteSpace(EditCustomerName), If(SelectedClient?.CustomerName, scheme.CustomerName), EditCustomerName)
            clientDetails.MobileNumber = If(String.IsNullOrWhiteSpace(EditMobileNumber), If(SelectedClient?.MobileNumber, scheme.MobileNumber), EditMobileNumber)
            clientDetails.Address1 = If(String.IsNullOrWhiteSpace(EditAddress1), If(SelectedClient?.Address1, If(details?.Item2?.AddressLine1, "")), EditAddress1)
            clientDetails.Address2 = If(String.IsNullOrWhiteSpace(EditAddress2), If(SelectedClient?.Address2, If(details?.Item2?.AddressLine2, "")), EditAddress2)
            clientDetails.Address3 = If(String.IsNullOrWhiteSpace(EditAddress3), If(SelectedClient?.Address3, If(details?.Item2?.Address3, "")), EditAddress3)
            clientDetails.District = If(String.IsNullOrWhiteSpace(EditDistrict), If(SelectedClient?.District, If(details?.Item2?.District, "")), EditDistrict)
            clientDetails.City = If(String.IsNullOrWhiteSpace(EditCity), If(SelectedClient?.City, If(details?.Item2?.City, "")), EditCity)
            clientDetails.Post = If(String.IsNullOrWhiteSpace(EditPost), If(SelectedClient?.Post, If(details?.Item2?.Post, "")), EditPost)
            clientDetails.Pincode = If(String.IsNullOrWhiteSpace(EditPincode), If(SelectedClient?.Pincode, If(details?.Item2?.Pincode, "")), EditPincode)

            Dim passbookClient As SchemeClientBasicModel = clientDetails
            ' Missing payments become an empty list, so the template always receives a collection.
            Dim payments As List(Of SchemePaymentModel) = If(details?.Item3, New List(Of SchemePaymentModel)())

            ' The template is called after the details load, back on the calling context.
            Scheme_Passbook_Tmpl.PrintPassbook(scheme, passbookClient, payments, True)

            StatusMessage = $"Passbook generated for Scheme A/c {schno}."
            IsSuccessStatus = True
        Catch ex As Exception
            StatusMessage = "Error printing passbook: " & ex.Message
            IsSuccessStatus = False
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Checks that name and mobile are present, then sends a trimmed, partly uppercased copy of the
    ''' form to UpdateCustomerProfile on a worker thread. When a check fails, nothing is sent and
    ''' IsBusy stays False.
    ''' </summary>
    Public Async Sub SaveClientAsync()
        If String.IsNullOrWhiteSpace(EditCustomerName) Then
            StatusMessage = "Customer Name is required."
            IsSuccessStatus = False
            Return
        End If

        If String.IsNullOrWhiteSpace(EditMobileNumber) Then
            StatusMessage = "Mobile Number is required."
            IsSuccessStatus = False
            Return
        End If

        Dim mobileTrimmed = EditMobileNumber.Trim()
        ' The rule here is a trimmed length of at least 10 characters.
        If mobileTrimmed.Length < 10 Then
            StatusMessage = "Please enter a valid 10-digit mobile number."
            IsSuccessStatus = False
            Return
        End If

        IsBusy = True
        StatusMessage = "Saving Client Profile..."
        IsSuccessStatus = True

        Try
            ' EG code and name are trimmed without a Nothing guard because their setters never
            ' store Nothing; the other fields are guarded with If(..., ""). ClientId comes from
            ' EditClientId, which is 0 on a new-client form.
            Dim clientProfile As New SchemeClientBasicModel() With {
                    .ClientId = EditClientId,
                    .EgCode = EditEgCode.Trim().ToUpper(),
                    .CustomerName = EditCustomerName.Trim().ToUpper(),
                    .MobileNumber = mobileTrimmed,
                    .AlternateMobile = If(EditAlternateMobile, "").Trim(),
                    .Email = If(EditEmail, "").Trim(),
                    .PanNumber = If(EditPanNumber, "").Trim().ToUpper(),
                    .AadhaarNumber = If(EditAadhaarNumber, "").Trim(),
                    .Address1 = If(EditAddress1, "").Trim(),
                    .Address2 = If(EditAddress2, "").Trim(),
                    .Address3 = If(EditAddress3, "").Trim(),
                    .Post = If(EditPost, "").Trim(),
                    .District = If(EditDistrict, "").Trim(),
                    .City = If(EditCity, "").Trim(),
                    .State = If(EditState, "").Trim(),
                    .Pincode = If(EditPincode, "").Trim(),
                    .Dob = EditDob
                }

            Dim success = Await Task.Run(Function() SchemeDataService.UpdateCustomerProfile(clientProfile))

            ' A False result leaves the form and list untouched, so the same values can be saved
            ' again.
            If success Then
                StatusMessage = "Client profile updated successfully!"
                IsSuccessStatus = True

                ' Reload and select the updated client
                Dim updateEgCode = clientProfile.EgCode
                ' The full list is reloaded so the saved client appears with its stored values. It
                ' is then found again by EG code, ignoring case.
                Dim clients = Await Task.Run(Function() SchemeDataService.SearchCustomers(""))
                _allClients = If(clients, New List(Of SchemeClientBasicModel)())
                TotalClientsCount = _allClients.Count
                ApplyFilter()

                ' The search runs over ClientsList. If the search filter hides the saved client,
                ' the first visible client is selected instead; with an empty list, the selection
                ' is left unchanged.
                Dim matchedClient = ClientsList.FirstOrDefault(Function(c) String.Equals(c.EgCode, updateEgCode, StringComparison.OrdinalIgnoreCase))
                If matchedClient IsNot Nothing Then
                    SelectedClient = matchedClient
                ElseIf ClientsList.Count > 0 Then
                    SelectedClient = ClientsList.First()
                End If
            Else
                StatusMessage = "Failed to save client profile."
                IsSuccessStatus = False
            End If
        Catch ex As Exception
            StatusMessage = "Error saving client: " & ex.Message
            IsSuccessStatus = False
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Requests AppUtils.PincodeApiUrl followed by the pincode and reads a JSON array whose first
    ''' element must have Status "Success" and a non-empty PostOffice array. District and state come
    ''' from the first office, and names come from all offices. A timeout, network error or
    ''' unexpected shape leaves the form as it was.
    ''' </summary>
    Private Async Function FetchPincodeDetails(pincode As String, Optional preserveExistingPost As Boolean = False) As Task
        ' Rechecks the shape, so short or non-numeric text sends no request.
        If String.IsNullOrWhiteSpace(pincode) OrElse pincode.Length <> 6 OrElse Not IsNumeric(pincode) Then Return

        Try
            Dim url = AppUtils.PincodeApiUrl & pincode
            Using client As New System.Net.Http.HttpClient()
                ' Each lookup uses a new client with a five-second limit on the request.
                client.Timeout = TimeSpan.FromSeconds(5)
                Dim response = Await client.GetStringAsync(url)
                If Not String.IsNullOrEmpty(response) Then
                    Dim json = System.Text.Json.JsonDocument.Parse(response).RootElement
                    If json.ValueKind = System.Text.Json.JsonValueKind.Array AndAlso json.GetArrayLength() > 0 Then
                        Dim firstEntry = json(0)
                        If firstEntry.GetProperty("Status").GetString() = "Success" Then
                            Dim postOfficeArr = firstEntry.GetProperty("PostOffice")
                            If postOfficeArr.ValueKind = System.Text.Json.JsonValueKind.Array AndAlso postOfficeArr.GetArrayLength() > 0 Then
                                Dim offices As New List(Of String)
                                Dim firstOffice = postOfficeArr(0)
                                Dim district As String = firstOffice.GetProperty("District").GetString()
                                Dim state As String = firstOffice.GetProperty("State").GetString()

                                ' Collect all post offices for this pincode
                                For i = 0 To postOfficeArr.GetArrayLength() - 1
                                    Dim oName As String = postOfficeArr(i).GetProperty("Name").GetString()
                                    If Not String.IsNullOrEmpty(oName) AndAlso Not offices.Contains(oName) Then
                                        offices.Add(oName.ToUpper())
                                    End If
                                Next

                                ' Form changes are queued to the UI dispatcher, so the bound
                                ' collection and properties change on the UI thread; this Function
                                ' does not wait for them.
                                System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                                              PostOfficesList.Clear()
                                                                                              For Each po In offices
                                                                                                  PostOfficesList.Add(po)
                                                                                              Next

                                                                                              ' Auto-select the first post office only if we are not preserving or if Post is empty
                                                                                              If Not preserveExistingPost OrElse String.IsNullOrWhiteSpace(EditPost) Then
                                                                                                  If offices.Count > 0 Then
                                                                                                      EditPost = offices(0)
                                                                                                  End If
                                                                                              End If

                                                                                              If String.IsNullOrWhiteSpace(EditDistrict) OrElse Not preserveExistingPost Then
                                                                                                  EditDistrict = If(district, "").ToUpper()
                                                                                              End If
                                                                                              If String.IsNullOrWhiteSpace(EditCity) OrElse Not preserveExistingPost Then
                                                                                                  EditCity = If(district, "").ToUpper()
                                                                                              End If
                                                                                              If String.IsNullOrWhiteSpace(EditState) OrElse Not preserveExistingPost Then
                                                                                                  EditState = If(state, "").ToUpper()
                                                                                              End If
                                                                                          End Sub)
                            End If
                        End If
                    End If
                End If
            End Using
        Catch
        End Try
    End Function

End Class

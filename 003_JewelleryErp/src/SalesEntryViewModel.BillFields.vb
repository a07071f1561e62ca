' Holds the bill header, party, shipping, transport, tax-label and total fields of the sales entry
' screen as change-notifying properties, and builds the view model's lists, commands and starting
' state in its constructor. Several setters go further than storing: changing the date, supplier,
' issue type, purpose or category regenerates the document number, and category, purpose and
' supplier-type changes also recalculate rows and call UpdateTotals. Category changes are steered
' by two flags: _isRecalling takes a plain path that leaves the grids alone, and
' _isChangingCategory blocks a nested change while one is running. Shipping fields either mirror
' the billing fields or are filled from a chosen shipping supplier, depending on
' IsSameAsBillingAddress. Net amount and round-off have a manual path, through the RoundOff setter
' or SetManualRoundOff, that recomputes NetAmount as TotalValue plus RoundOff.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Partial Public Class SalesEntryViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' While True, the BillCategory setter stores the value and raises the dependent flags only. It
    ''' does not commit edits, clear service rows, or rebuild or recalculate any row.
    ''' </summary>
    Private _isRecalling As Boolean = False
    Private _selectedTabIndex As Integer = 0

    ''' <summary>
    ''' Re-entrancy guard for the BillCategory setter. It is set for the whole of a category change
    ''' and cleared in Finally. A BillCategory assignment made while it is True is dropped
    ''' completely, not even stored.
    ''' </summary>
    Private _isChangingCategory As Boolean = False
    ''' <summary>
    ''' Defaults to today. Any later change goes through IssueDate, which regenerates the document
    ''' number.
    ''' </summary>
    Private _issueDate As Date = Date.Today
    Private _billCategory As String = ""
    Private _billInvoiceNo As String = ""

    Private _addressLine1 As String = ""
    Private _addressLine2 As String = ""

    Private _billingPlacePin As String = ""
    Private _gstNumber As String = ""

    Private _shippingName As String = ""
    Private _shippingAddress1 As String = ""
    Private _shippingAddress2 As String = ""
    Private _shippingAddress3 As String = ""
    Private _shippingGstin As String = ""
    ''' <summary>
    ''' The defaults pair up: shipping starts by mirroring billing, so the shipping fields start
    ''' read-only (_isShippingAddressEditable False).
    ''' </summary>
    Private _isSameAsBillingAddress As Boolean = True
    Private _isShippingAddressEditable As Boolean = False

    ''' <summary>
    ''' True by default, so service columns start with CGST/SGST headers instead of IGST.
    ''' </summary>
    Private _isLocalSupplier As Boolean = True

    ''' <summary>
    ''' These defaults are "By Hand" and "Regular". "Regular" is also the first entry of
    ''' VehicleTypesList, built in the constructor.
    ''' </summary>
    Private _modeOfTransport As String = "By Hand"
    Private _transporterName As String = ""
    Private _transporterGstin As String = ""
    Private _transporterId As String = ""
    Private _vehicleNumber As String = ""
    Private _vehicleType As String = "Regular"
    Private _distance As Decimal = 0
    Private _lrGrNo As String = ""

    ''' <summary>
    ''' The tax and total fields are plain stored values. Their setters compute nothing, so they
    ''' hold whatever was last assigned.
    ''' </summary>
    Private _taxableValue As Decimal = 0
    Private _cgstAmount As Decimal = 0
    Private _sgstAmount As Decimal = 0
    Private _igstAmount As Decimal = 0
    Private _totalValue As Decimal = 0

    ''' <summary>
    ''' On the manual path, _netAmount is kept equal to Math.Round(_totalValue + _roundOff, 2).
    ''' </summary>
    Private _roundOff As Decimal = 0
    Private _netAmount As Decimal = 0

    ''' <summary>
    ''' _isManualRoundOff records that round-off came from outside. While _isInternalRoundOffUpdate
    ''' is True, the RoundOff setter stores the value without marking it manual or touching
    ''' NetAmount.
    ''' </summary>
    Private _isInternalRoundOffUpdate As Boolean = False
    Private _isManualRoundOff As Boolean = False

    ' A flag to prevent saving while save is already in progress
    Private _isSaving As Boolean = False
    ''' <summary>
    ''' The default text shown while a save is in progress.
    ''' </summary>
    Private _savingStatusMessage As String = "Saving Sales Invoice... Please wait..."
    Private _allPurposes As List(Of SalesPurposeItem) = New List(Of SalesPurposeItem)()
    Private _summaryRows As ObservableCollection(Of SalesSummaryRowViewModel) = New ObservableCollection(Of SalesSummaryRowViewModel)()

    Private _SalesItemSummaryRows As ObservableCollection(Of SalesItemSummaryRow) = New ObservableCollection(Of SalesItemSummaryRow)()
    Private _totalTagwt As Decimal = 0
    Private _packetWeight As Decimal = 0
    Private _itemsTotalOthChg As Decimal = 0
    Private _billingName As String = ""
    Private _billingPostArea As String = ""
    Private _billingDistrictPin As String = ""
    Private _billingStateInfo As String = ""
    Private _panNumber As String = ""

    Private _post As String = ""
    Private _pin As String = ""
    Private _district As String = ""
    Private _state As String = ""
    Private _shippingStateInfo As String = ""
    Private _shippingPan As String = ""
    Private _remarks As String = ""
    ''' <summary>
    ''' Default label texts only; nothing in these properties uses the percentages for arithmetic.
    ''' The two 1.50% halves add up to the 3.00% IGST label.
    ''' </summary>
    Private _cgstLabel As String = "CGST @ 1.50%"
    Private _sgstLabel As String = "SGST @ 1.50%"
    Private _igstLabel As String = "IGST @ 3.00%"

    Private _cgstToolTip As String = ""
    Private _sgstToolTip As String = ""
    Private _igstToolTip As String = ""

    Private _itemsTotalGrwt As Decimal = 0
    Private _itemsTotalNtwt As Decimal = 0
    Private _itemsTotalValue As Decimal = 0
    Private _itemsTotalUnit As Integer = 0
    Private _itemsTotalStwt As Decimal = 0
    Private _itemsTotalDct As Decimal = 0
    Private _itemsTotalSchg As Decimal = 0
    Private _itemsTotalDchg As Decimal = 0
    Private _itemsTotalMchg As Decimal = 0

    ' Service totals fields
    Private _servicesTotalValue As Decimal = 0
    Private _servicesTotalCGST As Decimal = 0
    Private _servicesTotalSGST As Decimal = 0
    Private _servicesTotalGST As Decimal = 0
    Private _servicesTotalTotal As Decimal = 0
    Private _servicesTotalRdof As Decimal = 0
    Private _servicesTotalNetAmount As Decimal = 0
    Private _editingSalesId As Long = 0   ' Non-zero when editing an existing sales invoice
    Private _editingIssueId As Long = 0   ' Non-zero when editing an existing sales issue

    ''' <summary>
    ''' The sales issue being edited, the parent of the item lines saved through ViewModelSales;
    ''' 0 for a new entry.
    ''' </summary>
    Public ReadOnly Property IssueId As Long
        Get
            Return _editingIssueId
        End Get
    End Property

    ''' <summary>
    ''' Order matters here. Every collection is created before the loaders run so they have lists to
    ''' fill. The commands are created next. ClearForm runs last, once lists and commands exist. Any
    ''' exception is shown with its stack trace and then rethrown, so the view model is never
    ''' returned half-built.
    ''' </summary>
    Public Sub New()
        Try
            SuppliersList = New List(Of SupplierItem)()
            IssueTypesList = New ObservableCollection(Of SalesTypeItem)()
            PurposesList = New ObservableCollection(Of SalesPurposeItem)()
            MetalsList = New ObservableCollection(Of String)()
            ItemsList = New ObservableCollection(Of String)()
            MakesList = New ObservableCollection(Of String)()
            PuritiesList = New ObservableCollection(Of String)()
            ' A fixed two-item list; it is not loaded from the database like the other lists.
            VehicleTypesList = New ObservableCollection(Of String) From {"Regular", "ODC"}
            IssueRows = New ObservableCollection(Of SalesRowViewModel)()
            SummaryRows = New ObservableCollection(Of SalesSummaryRowViewModel)()
            ' The CollectionChanged handler is attached to the collection instance created on this
            ' line only.
            AddHandler SummaryRows.CollectionChanged, AddressOf OnSummaryRowsChanged
            ServiceRows = New ObservableCollection(Of SalesServiceRowViewModel)()
            ServicesList = New ObservableCollection(Of String)()
            ' A one-item list holding this view model itself, exposed through
            ' ServicesTotalsCollection. It lets a control that needs a sequence show the service
            ' totals of this single instance.
            _servicesTotalsCollection = New List(Of SalesEntryViewModel) From {Me}

            LoadSuppliers()
            LoadListsFromDatabase()
            LoadIssueTypesAndPurposes()

            NewCommand = New RelayCommand(AddressOf ClearForm, Nothing)
            SaveCommand = New RelayCommand(AddressOf SaveEntry, Nothing)
            AddRowCommand = New RelayCommand(AddressOf AddRow, Nothing)
            ' Commands that act on a row forward the command parameter through a lambda. The
            ' others bind directly to a parameterless method.
            RemoveRowCommand = New RelayCommand(Sub(param) RemoveRow(param), Nothing)
            RemoveSummaryRowCommand = New RelayCommand(Sub(param) RemoveSummaryRow(param), Nothing)
            AddServiceRowCommand = New RelayCommand(AddressOf AddServiceRow, Nothing)
            RemoveServiceRowCommand = New RelayCommand(Sub(param) RemoveServiceRow(param), Nothing)
            ClearGridEntriesCommand = New RelayCommand(AddressOf ClearGridEntries, Nothing)
            CloseCommand = New RelayCommand(AddressOf CloseWindow, Nothing)
            OpenShippingDetailsCommand = New RelayCommand(AddressOf OpenShippingDetails, Nothing)
            FetchRemoteDiamondBarcodeCommand = New RelayCommand(AddressOf FetchRemoteDiamondBarcode, Nothing)
            OpenServiceModalCommand = New RelayCommand(AddressOf OpenServiceModal, Nothing)

            ' Resets the form to its blank starting state once all lists and commands are in
            ' place.
            ClearForm()
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Exception in VM constructor: " & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical, Nothing)
            ' A bare Throw rethrows the same exception with its stack intact, so construction
            ' still fails after the message box.
            Throw
        End Try
    End Sub

    Public Property IssueDate As Date
        Get
            Return _issueDate
        End Get
        Set(value As Date)
            ' The document number is regenerated only when SetProperty reports a change, so
            ' assigning the same date does nothing more.
            If SetProperty(_issueDate, value, "IssueDate") Then
                AutoGenerateDocumentNo()
            End If
        End Set
    End Property

    Public Property SelectedSupplier As SupplierItem
        Get
            Return _selectedSupplier
        End Get
        Set(value As SupplierItem)
            ' The supplier details are refreshed first, then the document number is regenerated,
            ' so the number sees the new supplier.
            If SetProperty(_selectedSupplier, value, "SelectedSupplier") Then
                UpdateSupplierDetails()
                AutoGenerateDocumentNo()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns True as soon as any issue row has a non-blank barcode, Grwt above 0 or Unit above 0,
    ''' or any summary row has Grwt or Unit above 0. Null collections are skipped and empty ones
    ''' give False. For example, a row with barcode "  ", Grwt 0 and Unit 0 counts as empty.
    ''' </summary>
    Private Function HasUserEnteredData() As Boolean
        If IssueRows IsNot Nothing Then
            For Each row In IssueRows
                If Not String.IsNullOrWhiteSpace(row.Barcode) OrElse row.Grwt > 0D OrElse row.Unit > 0 Then
                    Return True
                End If
            Next
        End If

        If SummaryRows IsNot Nothing Then
            For Each summaryRow In SummaryRows
                If summaryRow.Grwt > 0D OrElse summaryRow.Unit > 0 Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    Public Property BillCategory As String
        Get
            Return _billCategory
        End Get
        Set(value As String)
            If _isRecalling Then
                ' The SetProperty result is ignored here, so the purity list and dependent flags
                ' are refreshed even when the value did not change.
                SetProperty(_billCategory, value, "BillCategory")
                UpdatePuritiesList()
                OnPropertyChanged("IsDiamondCategory")
                OnPropertyChanged("IsAlloyVisible")
                OnPropertyChanged("StwtHeader")
                OnPropertyChanged("IsOldCategory")
                OnPropertyChanged("IsNtwtEditable")
                OnPropertyChanged("IsNtwtReadOnly")
                Return
            End If

            ' Pending grid edits are committed before the category changes, so no half-typed cell
            ' is lost or applied to rows that are about to be cleared or recalculated.
            ForceCommitEdits()

            If Not _isChangingCategory Then
                _isChangingCategory = True
                Try
                    ' The previous category is captured before SetProperty overwrites the field,
                    ' because the branch below depends on it.
                    Dim oldCategory As String = _billCategory
                    If SetProperty(_billCategory, value, "BillCategory") Then
                        UpdatePuritiesList()
                        OnPropertyChanged("IsDiamondCategory")
                        OnPropertyChanged("IsAlloyVisible")
                        OnPropertyChanged("StwtHeader")
                        OnPropertyChanged("IsOldCategory")
                        OnPropertyChanged("IsNtwtEditable")
                        OnPropertyChanged("IsNtwtReadOnly")

                        ' Service rows are cleared on every real category change, in both branches
                        ' below.
                        If ServiceRows IsNot Nothing Then
                            ServiceRows.Clear()
                        End If

                        ' Changing from one non-empty category to a different one throws away both
                        ' grids and starts each with one fresh row. When the previous category was
                        ' empty, for example "" to X, the Else branch keeps the rows the user
                        ' already typed and re-prices them under the new category.
                        If Not String.IsNullOrEmpty(oldCategory) AndAlso oldCategory <> value Then
                            IssueRows.Clear()
                            AddRow()
                            SummaryRows.Clear()
                            AddSummaryRow()
                        Else
                            For Each row In IssueRows
                                ' Other charges are zeroed before the row lists are refreshed and
                                ' the row is recalculated, so no charge from the earlier state is
                                ' carried into the new totals.
                                row.OthChg = 0D
                                row.UpdateRowLists()
                                row.Recalculate(False)
                            Next

                            For Each summaryRow In SummaryRows
                                ' Summary rows get the category pushed explicitly, while issue
                                ' rows only refresh their lists.
                                summaryRow.Category = value
                                summaryRow.OthChg = 0D
                                summaryRow.UpdateRowPuritiesList()
                                summaryRow.Recalculate(False)
                            Next
                        End If

                        ' The document number and totals are refreshed only after every row has
                        ' been rebuilt or recalculated.
                        AutoGenerateDocumentNo()
                        UpdateTotals()
                    End If
                Finally
                    ' Clearing the flag in Finally means a failure during the change cannot leave
                    ' later category changes blocked.
                    _isChangingCategory = False
                End Try
            End If
        End Set
    End Property

    Public Property BillInvoiceNo As String
        Get
            Return _billInvoiceNo
        End Get
        Set(value As String)
            SetProperty(_billInvoiceNo, value, "BillInvoiceNo")
        End Set
    End Property

    Public Property SelectedIssueType As SalesTypeItem
        Get
            Return _selectedIssueType
        End Get
        Set(value As SalesTypeItem)
            ' The purposes list is refreshed first, because purposes depend on the issue type,
            ' then the document number is regenerated.
            If SetProperty(_selectedIssueType, value, "SelectedIssueType") Then
                UpdatePurposesList()
                AutoGenerateDocumentNo()
            End If
        End Set
    End Property

    Public Property SelectedPurpose As SalesPurposeItem
        Get
            Return _selectedPurpose
        End Get
        Set(value As SalesPurposeItem)
            ' A purpose change regenerates the number and recalculates every issue row, then
            ' refreshes totals. Summary rows are not recalculated on this path.
            If SetProperty(_selectedPurpose, value, "SelectedPurpose") Then
                AutoGenerateDocumentNo()
                For Each row In IssueRows
                    row.Recalculate(False)
                Next
                UpdateTotals()
            End If
        End Set
    End Property

    Public Property AddressLine1 As String
        Get
            Return _addressLine1
        End Get
        Set(value As String)
            SetProperty(_addressLine1, value, "AddressLine1")
        End Set
    End Property

    Public Property AddressLine2 As String
        Get
            Return _addressLine2
        End Get
        Set(value As String)
            SetProperty(_addressLine2, value, "AddressLine2")
        End Set
    End Property

    Public Property BillingPlacePin As String
        Get
            Return _billingPlacePin
        End Get
        Set(value As String)
            SetProperty(_billingPlacePin, value, "BillingPlacePin")
        End Set
    End Property

    Public Property BillingName As String
        Get
            Return _billingName
        End Get
        Set(value As String)
            SetProperty(_billingName, value, "BillingName")
        End Set
    End Property

    Public Property BillingPostArea As String
        Get
            Return _billingPostArea
        End Get
        Set(value As String)
            SetProperty(_billingPostArea, value, "BillingPostArea")
        End Set
    End Property

    Public Property BillingDistrictPin As String
        Get
            Return _billingDistrictPin
        End Get
        Set(value As String)
            SetProperty(_billingDistrictPin, value, "BillingDistrictPin")
        End Set
    End Property

    Public Property BillingStateInfo As String
        Get
            Return _billingStateInfo
        End Get
        Set(value As String)
            SetProperty(_billingStateInfo, value, "BillingStateInfo")
        End Set
    End Property

    Public Property PANNumber As String
        Get
            Return _panNumber
        End Get
        Set(value As String)
            SetProperty(_panNumber, value, "PANNumber")
        End Set
    End Property

    Public Property Post As String
        Get
            Return _post
        End Get
        Set(value As String)
            SetProperty(_post, value, "Post")
        End Set
    End Property

    Public Property Pin As String
        Get
            Return _pin
        End Get
        Set(value As String)
            SetProperty(_pin, value, "Pin")
        End Set
    End Property

    Public Property District As String
        Get
            Return _district
        End Get
        Set(value As String)
            SetProperty(_district, value, "District")
        End Set
    End Property

    Public Property State As String
        Get
            Return _state
        End Get
        Set(value As String)
            SetProperty(_state, value, "State")
        End Set
    End Property

    ''' <summary>
    ''' This is an alias over the same _panNumber field as PANNumber. It raises both names so
    ''' bindings to either one refresh. PANNumber is raised even when SetProperty found no change.
    ''' </summary>
    Public Property PAN As String
        Get
            Return _panNumber
        End Get
        Set(value As String)
            SetProperty(_panNumber, value, "PAN")
            OnPropertyChanged("PANNumber")
        End Set
    End Property

    Public Property GSTNumber As String
        Get
            Return _gstNumber
        End Get
        Set(value As String)
            SetProperty(_gstNumber, value, "GSTNumber")
        End Set
    End Property

    Public Property ShippingName As String
        Get
            Return _shippingName
        End Get
        Set(value As String)
            SetProperty(_shippingName, value, "ShippingName")
        End Set
    End Property

    Public Property ShippingAddress1 As String
        Get
            Return _shippingAddress1
        End Get
        Set(value As String)
            SetProperty(_shippingAddress1, value, "ShippingAddress1")
        End Set
    End Property

    Public Property ShippingAddress2 As String
        Get
            Return _shippingAddress2
        End Get
        Set(value As String)
            SetProperty(_shippingAddress2, value, "ShippingAddress2")
        End Set
    End Property

    Public Property ShippingAddress3 As String
        Get
            Return _shippingAddress3
        End Get
        Set(value As String)
            SetProperty(_shippingAddress3, value, "ShippingAddress3")
        End Set
    End Property

    Public Property ShippingGstin As String
        Get
            Return _shippingGstin
        End Get
        Set(value As String)
            SetProperty(_shippingGstin, value, "ShippingGstin")
        End Set
    End Property

    Public Property ShippingStateInfo As String
        Get
            Return _shippingStateInfo
        End Get
        Set(value As String)
            SetProperty(_shippingStateInfo, value, "ShippingStateInfo")
        End Set
    End Property

    Public Property ShippingPan As String
        Get
            Return _shippingPan
        End Get
        Set(value As String)
            SetProperty(_shippingPan, value, "ShippingPan")
        End Set
    End Property

    Public Property IsSameAsBillingAddress As Boolean
        Get
            Return _isSameAsBillingAddress
        End Get
        Set(value As Boolean)
            If SetProperty(_isSameAsBillingAddress, value, "IsSameAsBillingAddress") Then
                If value Then
                    If SelectedSupplier IsNot Nothing Then
                        ShippingName = SelectedSupplier.Name
                        ShippingAddress1 = AddressLine1
                        ShippingAddress2 = AddressLine2
                        ShippingAddress3 = BillingDistrictPin
                        ShippingStateInfo = BillingStateInfo
                        ShippingGstin = GSTNumber
                        ShippingPan = PANNumber
                    Else
                        ShippingName = ""
                        ShippingAddress1 = ""
                        ShippingAddress2 = ""
                        ShippingAddress3 = ""
                        ShippingStateInfo = ""
                        ShippingGstin = ""
                        ShippingPan = ""
                    End If
                    IsShippingAddressEditable = False
                Else
                    IsShippingAddressEditable = True
                End If
            End If
        End Set
    End Property

    Public Property IsShippingAddressEditable As Boolean
        Get
            Return _isShippingAddressEditable
        End Get
        Set(value As Boolean)
            SetProperty(_isShippingAddressEditable, value, "IsShippingAddressEditable")
        End Set
    End Property

    Public Property SelectedShippingSupplier As SupplierItem
        Get
            Return _selectedShippingSupplier
        End Get
        Set(value As SupplierItem)
            ' The supplier is always stored. Its details are copied into the shipping fields only
            ' when the selection changed, is not Nothing, and shipping is not mirroring billing.
            If SetProperty(_selectedShippingSupplier, value, "SelectedShippingSupplier") AndAlso value IsNot Nothing AndAlso Not IsSameAsBillingAddress Then
                ShippingName = value.Name
                ShippingAddress1 = If(value.Address1, "")
                ShippingAddress2 = If(value.Address2, "")

                Dim parts As New List(Of String)()
                If Not String.IsNullOrEmpty(value.District) Then
                    parts.Add(value.District)
                End If
                If Not String.IsNullOrEmpty(value.Pin) Then
                    parts.Add(value.Pin)
                End If
                ShippingAddress3 = String.Join(" - ", parts)

                If Not String.IsNullOrEmpty(value.State) Then
                    ' The state code is appended in brackets only when present. State S with code
                    ' 33 gives "S (33)", and state S with no code gives "S".
                    ShippingStateInfo = value.State & If(Not String.IsNullOrEmpty(value.StateCode), String.Format(" ({0})", value.StateCode), "")
                Else
                    ShippingStateInfo = ""
                End If

                ' The GSTIN is stored exactly as the supplier has it, untrimmed and possibly
                ' Nothing.
                ShippingGstin = value.GSTIN
                ' The PAN is the ten characters after the two-character state prefix of the
                ' trimmed GSTIN, following the GSTIN layout. A 15-character GSTIN yields
                ' characters 3 to 12. Anything shorter than 12 characters gives an empty PAN
                ' rather than an out-of-range Substring.
                If Not String.IsNullOrEmpty(value.GSTIN) AndAlso value.GSTIN.Trim().Length >= 12 Then
                    ShippingPan = value.GSTIN.Trim().Substring(2, 10)
                Else
                    ShippingPan = ""
                End If
            End If
        End Set
    End Property

    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            SetProperty(_remarks, value, "Remarks")
        End Set
    End Property

    Public Property IsLocalSupplier As Boolean
        Get
            Return _isLocalSupplier
        End Get
        Set(value As Boolean)
            ' Flipping between local and interstate refreshes the computed headers. It then
            ' reassigns each service row's GstPer to its current value, which runs that row's
            ' GstPer setter again after the switch, and finally refreshes the totals.
            If SetProperty(_isLocalSupplier, value, "IsLocalSupplier") Then
                OnPropertyChanged("IsInterstateSupplier")
                OnPropertyChanged("ServiceCGSTHeader")
                OnPropertyChanged("ServiceSGSTHeader")

                If ServiceRows IsNot Nothing Then
                    For Each serviceRow In ServiceRows
                        serviceRow.GstPer = serviceRow.GstPer
                    Next
                End If

                UpdateTotals()
            End If
        End Set
    End Property

    Public ReadOnly Property IsInterstateSupplier As Boolean
        Get
            Return Not _isLocalSupplier
        End Get
    End Property

    Public ReadOnly Property ServiceCGSTHeader As String
        Get
            ' For an interstate supplier, the CGST column is relabelled IGST and the SGST header
            ' is blanked.
            If Not IsLocalSupplier Then
                Return "IGST"
            End If
            Return "CGST"
        End Get
    End Property

    Public ReadOnly Property ServiceSGSTHeader As String
        Get
            If Not IsLocalSupplier Then
                Return ""
            End If
            Return "SGST"
        End Get
    End Property

    Public Property ModeOfTransport As String
        Get
            Return _modeOfTransport
        End Get
        Set(value As String)
            SetProperty(_modeOfTransport, value, "ModeOfTransport")
        End Set
    End Property

    Public Property TransporterName As String
        Get
            Return _transporterName
        End Get
        Set(value As String)
            SetProperty(_transporterName, value, "TransporterName")
        End Set
    End Property

    Public Property TransporterGstin As String
        Get
            Return _transporterGstin
        End Get
        Set(value As String)
            SetProperty(_transporterGstin, value, "TransporterGstin")
        End Set
    End Property

    Public Property TransporterId As String
        Get
            Return _transporterId
        End Get
        Set(value As String)
            SetProperty(_transporterId, value, "TransporterId")
        End Set
    End Property

    Public Property VehicleNumber As String
        Get
            Return _vehicleNumber
        End Get
        Set(value As String)
            SetProperty(_vehicleNumber, value, "VehicleNumber")
        End Set
    End Property

    Public Property VehicleType As String
        Get
            Return _vehicleType
        End Get
        Set(value As String)
            SetProperty(_vehicleType, value, "VehicleType")
        End Set
    End Property

    Public Property Distance As Decimal
        Get
            Return _distance
        End Get
        Set(value As Decimal)
            SetProperty(_distance, value, "Distance")
        End Set
    End Property

    Public Property LrGrNo As String
        Get
            Return _lrGrNo
        End Get
        Set(value As String)
            SetProperty(_lrGrNo, value, "LrGrNo")
        End Set
    End Property

    Public Property LrDate As Date?
        Get
            Return _lrDate
        End Get
        Set(value As Date?)
            SetProperty(_lrDate, value, "LrDate")
        End Set
    End Property

    Public Property TaxableValue As Decimal
        Get
            Return _taxableValue
        End Get
        Set(value As Decimal)
            SetProperty(_taxableValue, value, "TaxableValue")
        End Set
    End Property

    Public Property CGSTAmount As Decimal
        Get
            Return _cgstAmount
        End Get
        Set(value As Decimal)
            SetProperty(_cgstAmount, value, "CGSTAmount")
        End Set
    End Property

    Public Property SGSTAmount As Decimal
        Get
            Return _sgstAmount
        End Get
        Set(value As Decimal)
            SetProperty(_sgstAmount, value, "SGSTAmount")
        End Set
    End Property

    Public Property IGSTAmount As Decimal
        Get
            Return _igstAmount
        End Get
        Set(value As Decimal)
            SetProperty(_igstAmount, value, "IGSTAmount")
        End Set
    End Property

    Public Property CGSTLabel As String
        Get
            Return _cgstLabel
        End Get
        Set(value As String)
            SetProperty(_cgstLabel, value, "CGSTLabel")
        End Set
    End Property

    Public Property SGSTLabel As String
        Get
            Return _sgstLabel
        End Get
        Set(value As String)
            SetProperty(_sgstLabel, value, "SGSTLabel")
        End Set
    End Property

    Public Property IGSTLabel As String
        Get
            Return _igstLabel
        End Get
        Set(value As String)
            SetProperty(_igstLabel, value, "IGSTLabel")
        End Set
    End Property

    Public Property CGSTToolTip As String
        Get
            Return _cgstToolTip
        End Get
        Set(value As String)
            SetProperty(_cgstToolTip, value, "CGSTToolTip")
        End Set
    End Property

    Public Property SGSTToolTip As String
        Get
            Return _sgstToolTip
        End Get
        Set(value As String)
            SetProperty(_sgstToolTip, value, "SGSTToolTip")
        End Set
    End Property

    Public Property IGSTToolTip As String
        Get
            Return _igstToolTip
        End Get
        Set(value As String)
            SetProperty(_igstToolTip, value, "IGSTToolTip")
        End Set
    End Property

    Public Property TotalValue As Decimal
        Get
            Return _totalValue
        End Get
        Set(value As Decimal)
            SetProperty(_totalValue, value, "TotalValue")
        End Set
    End Property

    Public Property RoundOff As Decimal
        Get
            Return _roundOff
        End Get
        Set(value As Decimal)
            ' The value is stored first. When the change comes from outside, not from an internal
            ' update, the bill is marked as having a manual round-off and NetAmount is recomputed
            ' at once. For example, TotalValue 10249.60 with RoundOff 0.40 gives NetAmount
            ' 10250.00. This recomputation runs even when the value is unchanged.
            SetProperty(_roundOff, value, "RoundOff")
            If Not _isInternalRoundOffUpdate Then
                _isManualRoundOff = True
                _netAmount = Math.Round(_totalValue + _roundOff, 2)
                OnPropertyChanged("NetAmount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes the field directly and raises only NetAmount, not RoundOff. A caller whose RoundOff
    ''' binding must refresh has to call NotifyRoundOffChanged afterwards. The net amount uses the
    ''' same rule as the RoundOff setter.
    ''' </summary>
    Public Sub SetManualRoundOff(ByVal newRoundOff As Decimal)
        _roundOff = newRoundOff
        _isManualRoundOff = True
        _netAmount = Math.Round(_totalValue + _roundOff, 2)
        OnPropertyChanged("NetAmount")
    End Sub

    ''' <summary>
    ''' Raises RoundOff without changing it, for use after the field was written directly, for
    ''' example by SetManualRoundOff.
    ''' </summary>
    Public Sub NotifyRoundOffChanged()
        OnPropertyChanged("RoundOff")
    End Sub

    Public Property NetAmount As Decimal
        Get
            Return _netAmount
        End Get
        Set(value As Decimal)
            ' A plain store; it does not touch RoundOff or the manual flag, so NetAmount can drift
            ' from TotalValue plus RoundOff if it is set here directly.
            SetProperty(_netAmount, value, "NetAmount")
        End Set
    End Property

    Public Property ItemsTotalGrwt As Decimal
        Get
            Return _itemsTotalGrwt
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalGrwt, value, "ItemsTotalGrwt")
        End Set
    End Property

    Public Property ItemsTotalNtwt As Decimal
        Get
            Return _itemsTotalNtwt
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalNtwt, value, "ItemsTotalNtwt")
        End Set
    End Property

    Public Property ItemsTotalValue As Decimal
        Get
            Return _itemsTotalValue
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalValue, value, "ItemsTotalValue")
        End Set
    End Property

    Public Property ItemsTotalUnit As Integer
        Get
            Return _itemsTotalUnit
        End Get
        Set(value As Integer)
            SetProperty(_itemsTotalUnit, value, "ItemsTotalUnit")
        End Set
    End Property

    Public Property ItemsTotalStwt As Decimal
        Get
            Return _itemsTotalStwt
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalStwt, value, "ItemsTotalStwt")
        End Set
    End Property

    Public Property ItemsTotalDct As Decimal
        Get
            Return _itemsTotalDct
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalDct, value, "ItemsTotalDct")
        End Set
    End Property

    Public Property ItemsTotalSchg As Decimal
        Get
            Return _itemsTotalSchg
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalSchg, value, "ItemsTotalSchg")
        End Set
    End Property

    Public Property ItemsTotalDchg As Decimal
        Get
            Return _itemsTotalDchg
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalDchg, value, "ItemsTotalDchg")
        End Set
    End Property

    Public Property ItemsTotalMchg As Decimal
        Get
            Return _itemsTotalMchg
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalMchg, value, "ItemsTotalMchg")
        End Set
    End Property

    ''' <summary>
    ''' The service totals are plain stored values with no arithmetic in their setters.
    ''' </summary>
    Public Property ServicesTotalValue As Decimal
        Get
            Return _servicesTotalValue
        End Get
        Set(value As Decimal)
            SetProperty(_servicesTotalValue, value, "ServicesTotalValue")
        End Set
    End Property

    Public Property ServicesTotalCGST As Decimal
        Get
            Return _servicesTotalCGST
        End Get
        Set(value As Decimal)
            SetProperty(_servicesTotalCGST, value, "ServicesTotalCGST")
        End Set
    End Property

    Public Property ServicesTotalSGST As Decimal
        Get
            Return _servicesTotalSGST
        End Get
        Set(value As Decimal)
            SetProperty(_servicesTotalSGST, value, "ServicesTotalSGST")
        End Set
    End Property

    Public Property ServicesTotalGST As Decimal
        Get
            Return _servicesTotalGST
        End Get
        Set(value As Decimal)
            SetProperty(_servicesTotalGST, value, "ServicesTotalGST")
        End Set
    End Property

    Public Property ServicesTotalTotal As Decimal
        Get
            Return _servicesTotalTotal
        End Get
        Set(value As Decimal)
            SetProperty(_servicesTotalTotal, value, "ServicesTotalTotal")
        End Set
    End Property

    Public Property ServicesTotalRdof As Decimal
        Get
            Return _servicesTotalRdof
        End Get
        Set(value As Decimal)
            SetProperty(_servicesTotalRdof, value, "ServicesTotalRdof")
        End Set
    End Property

    Public Property ServicesTotalNetAmount As Decimal
        Get
            Return _servicesTotalNetAmount
        End Get
        Set(value As Decimal)
            SetProperty(_servicesTotalNetAmount, value, "ServicesTotalNetAmount")
        End Set
    End Property

    Public ReadOnly Property ServicesTotalsCollection As IEnumerable(Of SalesEntryViewModel)
        Get
            ' Always returns the one-item list holding this instance, built in the constructor.
            Return _servicesTotalsCollection
        End Get
    End Property

End Class

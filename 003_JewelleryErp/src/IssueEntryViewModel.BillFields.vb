' Holds the bill-level fields of an issue entry as bindable properties, and reads the supplier
' list into SuppliersList. Most setters store a value through SetProperty and raise change
' notification. Several setters start a cascade when SetProperty returns True. BillCategory resets
' or recalculates the issue, summary and service rows; SelectedPurpose and SelectedIssueType
' refresh lookup lists and the document number; the shipping-address properties copy billing or
' supplier data. Shared flags decide how setters behave: _isRecalling skips the category cascade
' while a bill is loaded, _isChangingCategory blocks re-entry, and _isInternalRoundOffUpdate
' separates computed round-off values from typed ones.
Imports System.ComponentModel

Imports System.Windows
Imports System.Windows.Data
Imports GarsaVia


Partial Public Class IssueEntryViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Returns True as soon as one row shows input and stops scanning there. An issue row counts if
    ''' its Barcode has any non-whitespace character, or its Grwt or Unit is above zero. A summary
    ''' row counts only on Grwt or Unit, because its barcode is not checked. A Nothing collection is
    ''' skipped, so empty or missing collections give False. Negative or zero weights and units do
    ''' not count as entered data.
    ''' </summary>
    Private Function HasUserEnteredData() As Boolean

        ' Check if any rows have data
        If IssueRows IsNot Nothing Then
            For Each row As IssueRowViewModel In IssueRows
                If Not String.IsNullOrWhiteSpace(row.Barcode) OrElse
               row.Grwt > 0 OrElse
               row.Unit > 0 Then
                    Return True
                End If
            Next
        End If

        ' The summary rows are checked only after no issue row has matched.
        If SummaryRows IsNot Nothing Then
            For Each row As IssueSummaryRowViewModel In SummaryRows
                If row.Grwt > 0 OrElse
               row.Unit > 0 Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ' ── Header/Top fields ───────────────────────────────────────────────

    ' ── Party/Address fields ────────────────────────────────────────────

    ' ── Bottom summary fields ───────────────────────────────────────────

    ' ── Billing address ─────────────────────────────────────────────────

    ' ── Remarks ────────────────────────────────────────────────────────

    ' ── Tax labels/tooltips ──────────────────────────────────────────

    ' ── Footer totals ────────────────────────────────────────────────

    Public Property ItemsTotalGrwt As Decimal
        Get
            ' The items-total properties below only store and notify. Other code must assign them,
            ' and assigning one does not change NetAmount or any other total.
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

    Public Property ServicesTotalValue As Decimal
        Get
            Return _servicesTotalValue
        End Get
        Set(value As Decimal)
            ' The services totals are plain stored values like the item totals. Nothing here
            ' derives one from another, so ServicesTotalNetAmount is not rebuilt when
            ' ServicesTotalRdof changes.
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

    ''' <summary>
    ''' Read-only view of _servicesTotalsCollection with no setter here, so this partial never
    ''' raises a change notification for it.
    ''' </summary>
    Public ReadOnly Property ServicesTotalsCollection As IEnumerable(Of IssueEntryViewModel)
        Get
            Return _servicesTotalsCollection
        End Get
    End Property

    ' ── Bill Category ───────────────────────────────────────────────────

    Public Property BillCategory As String
        Get
            Return _billCategory
        End Get
        Set(value As String)
            ' ═══ RECALL MODE: Set properties directly without triggering events ═══
            If _isRecalling Then
                ' Loading a saved bill stores the category and refreshes purities and the
                ' dependent flags. It skips ForceCommitEdits, the re-entry guard, the clearing of
                ' service, issue and summary rows, document numbering and totals, so the recalled
                ' rows stay as loaded.
                SetProperty(_billCategory, value, "BillCategory")
                UpdatePuritiesList()
                ' These six dependent names are notified again in the normal branch below. A new
                ' property that depends on the category must be added to both lists or it will go
                ' stale in one mode.
                OnPropertyChanged("IsDiamondCategory")
                OnPropertyChanged("IsAlloyVisible")
                OnPropertyChanged("StwtHeader")
                OnPropertyChanged("IsOldCategory")
                OnPropertyChanged("IsNtwtEditable")
                OnPropertyChanged("IsNtwtReadOnly")
                Return
            End If

            ' ═══ NORMAL MODE: Triggers full recalculation cascade ═══

            ' Force commit any pending edits before changing category
            ForceCommitEdits()

            ' ForceCommitEdits runs before this guard, so even a nested call commits pending edits
            ' before it returns. Only the outermost change runs the cascade. A reassignment of
            ' BillCategory triggered inside it, for example by AddRow or row recalculation,
            ' returns here without doing anything.
            If _isChangingCategory Then Return
            _isChangingCategory = True

            ' The Finally clears _isChangingCategory even when an exception escapes, so one failed
            ' change does not lock out every later category change.
            Try
                ' The old value must be read before SetProperty overwrites the field. It is what
                ' tells the first assignment apart from a switch between two categories.
                Dim oldValue = _billCategory
                If SetProperty(_billCategory, value, "BillCategory") Then
                    UpdatePuritiesList()
                    OnPropertyChanged("IsDiamondCategory")
                    OnPropertyChanged("IsAlloyVisible")
                    OnPropertyChanged("StwtHeader")
                    OnPropertyChanged("IsOldCategory")
                    OnPropertyChanged("IsNtwtEditable")
                    OnPropertyChanged("IsNtwtReadOnly")

                    ' ═══ CRITICAL: Clear services when Bill Category changes ═══
                    ' Services are category-specific and must be reset
                    If ServiceRows IsNot Nothing Then
                        ' Services are cleared on every accepted change, including the first
                        ' assignment from an empty category. The row handling below depends on the
                        ' old value.
                        ServiceRows.Clear()
                    End If

                    ' For example, Nothing or "" to "A" takes the Else branch and keeps the
                    ' existing rows, recalculating them. "A" to "B" discards every issue and
                    ' summary row and starts again with one blank row of each.
                    If Not String.IsNullOrEmpty(oldValue) AndAlso oldValue <> value Then
                        ' Category changed - clear and add fresh first row for new category
                        IssueRows.Clear()
                        ' Each grid is cleared and then given exactly one new row, so neither is
                        ' left empty after a switch.
                        AddRow()

                        ' Clear and add fresh summary row for new category
                        SummaryRows.Clear()
                        AddSummaryRow() ' Add a fresh summary row
                    Else
                        ' Recalculate all existing rows with new category
                        For Each row In IssueRows
                            ' OthChg is zeroed before the row lists are rebuilt and the row is
                            ' recalculated, so the recalculation does not carry over an
                            ' other-charge from the previous category.
                            row.OthChg = 0 ' Reset to blank
                            row.UpdateRowLists()
                            row.Recalculate(False)
                        Next

                        ' Recalculate all existing summary rows with new category
                        For Each row In SummaryRows
                            ' Summary rows get the new category set directly before their purities
                            ' list is rebuilt, so the list and the recalculation use the new
                            ' value.
                            row.Category = value
                            row.OthChg = 0 ' Reset to blank
                            row.UpdateRowPuritiesList()
                            row.Recalculate(False)
                        Next
                    End If

                    ' The document number is regenerated, and totals are recomputed only after
                    ' every row has been recalculated. The totals therefore reflect the new row
                    ' values.
                    AutoGenerateDocumentNo()
                    UpdateTotals()
                End If
            Finally
                _isChangingCategory = False
            End Try
        End Set
    End Property

    ' ── Bill Invoice No ────────────────────────────────
    Public Property BillInvoiceNo As String
        Get
            Return _billInvoiceNo
        End Get
        Set(value As String)
            SetProperty(_billInvoiceNo, value, "BillInvoiceNo")
        End Set
    End Property

    ' ── Issue Type ──────────────────────────────────────────────────────

    Public Property SelectedIssueType As IssueTypeItem
        Get
            Return _selectedIssueType
        End Get
        Set(value As IssueTypeItem)
            ' A changed issue type refreshes the purposes list and regenerates the document
            ' number. Rows and totals are left as they are.
            If SetProperty(_selectedIssueType, value, "SelectedIssueType") Then
                UpdatePurposesList()
                AutoGenerateDocumentNo()
            End If
        End Set
    End Property

    ' ── Purpose ─────────────────────────────────────────────────────────

    Public Property SelectedPurpose As PurposeItem
        Get
            Return _selectedPurpose
        End Get
        Set(value As PurposeItem)
            If SetProperty(_selectedPurpose, value, "SelectedPurpose") Then
                ' The order matters: the category list is refreshed first, then the document
                ' number, then the supplier default, and last the row recalculation and totals.
                UpdateCategoriesForSelectedPurpose()

                AutoGenerateDocumentNo()

                ' Auto-select MANUFACTURING for "FOR JOB WORK" purpose
                If value IsNot Nothing AndAlso value.PurposeName.Equals("FOR JOB WORK", StringComparison.OrdinalIgnoreCase) Then
                    ' Check if supplier is not already selected
                    If SelectedSupplier Is Nothing AndAlso SuppliersList IsNot Nothing Then
                        ' Find MANUFACTURING supplier
                        Dim manufacturingSupplier = SuppliersList.FirstOrDefault(Function(s) s.Name.Equals("MANUFACTURING", StringComparison.OrdinalIgnoreCase))
                        ' The MANUFACTURING supplier is picked only when the purpose is FOR JOB
                        ' WORK, no supplier is selected yet and a supplier with that name exists,
                        ' compared without case. Otherwise the current selection stays.
                        If manufacturingSupplier IsNot Nothing Then
                            SelectedSupplier = manufacturingSupplier
                        End If
                    End If
                End If

                ' Recalculate all rows with new purpose
                For Each row In IssueRows
                    ' Only issue rows are recalculated on a purpose change. Summary and service
                    ' rows keep their values until something else recalculates them.
                    row.Recalculate(False)
                Next
                UpdateTotals()
            End If
        End Set
    End Property

    ' ── Billing Party & Address ────────────────────────

    Public Property AddressLine1 As String
        Get
            ' AddressLine1, AddressLine2, BillingDistrictPin, BillingStateInfo, GSTNumber and
            ' PANNumber are the billing fields that IsSameAsBillingAddress copies. BillingName,
            ' BillingPlacePin and BillingPostArea are not copied.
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

    ''' <summary>
    ''' Post, Pin, District and State are stored separately from the billing fields above. Nothing
    ''' here keeps the two sets in step.
    ''' </summary>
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
    ''' PAN and PANNumber share _panNumber. Setting PAN raises both names so bindings to either
    ''' refresh. Setting PANNumber raises only its own name.
    ''' </summary>
    Public Property PAN As String
        Get
            Return _panNumber
        End Get
        Set(value As String)
            SetProperty(_panNumber, value, "PAN")
            OnPropertyChanged("PANNumber") ' Also notify PANNumber binding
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

    ' ── Shipping Party & Address ───────────────────────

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
            ' When the flag is turned on, the billing values are copied into the shipping fields
            ' once. Later edits to the billing fields do not follow. The shipping name comes from
            ' SelectedSupplier.Name, not BillingName. With no supplier selected, every shipping
            ' field is blanked. Turning the flag off only makes the fields editable again and
            ' keeps the copied values.
            If SetProperty(_isSameAsBillingAddress, value, "IsSameAsBillingAddress") Then
                If value Then
                    ' Copy billing address to shipping address
                    If SelectedSupplier IsNot Nothing Then
                        ShippingName = SelectedSupplier.Name
                        ShippingAddress1 = AddressLine1
                        ShippingAddress2 = AddressLine2
                        ' The billing district and pin line fills the third shipping line, the
                        ' same slot where SelectedShippingSupplier writes its "District - Pin"
                        ' text.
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
            If SetProperty(_selectedShippingSupplier, value, "SelectedShippingSupplier") Then
                ' The supplier's data is applied only while shipping is independent of billing. If
                ' IsSameAsBillingAddress is on, or the selection becomes Nothing, the selection is
                ' stored and the shipping fields keep their previous values.
                If value IsNot Nothing AndAlso Not IsSameAsBillingAddress Then
                    ShippingName = value.Name
                    ShippingAddress1 = If(value.Address1, "")
                    ShippingAddress2 = If(value.Address2, "")
                    ' Format Address3: District - Pin
                    Dim addr3Parts As New List(Of String)
                    If Not String.IsNullOrEmpty(value.District) Then addr3Parts.Add(value.District)
                    If Not String.IsNullOrEmpty(value.Pin) Then addr3Parts.Add(value.Pin)
                    ' Empty parts are left out before joining. District "X" and Pin "123456" give
                    ' "X - 123456", a Pin alone gives "123456", and neither gives "".
                    ShippingAddress3 = String.Join(" - ", addr3Parts)

                    ' Populate ShippingStateInfo
                    If Not String.IsNullOrEmpty(value.State) Then
                        ' The state code is added in brackets only when present. State "S" with
                        ' code "07" gives "S (07)", and without a code gives "S".
                        ShippingStateInfo = value.State & If(Not String.IsNullOrEmpty(value.StateCode), $" ({value.StateCode})", "")
                    Else
                        ShippingStateInfo = ""
                    End If

                    ' The GSTIN is stored as given, untrimmed and possibly Nothing. Only the PAN
                    ' below is derived from the trimmed form.
                    ShippingGstin = value.GSTIN

                    ' PAN extraction from GSTIN (characters 3-12)
                    If Not String.IsNullOrEmpty(value.GSTIN) AndAlso value.GSTIN.Trim().Length >= 12 Then
                        ' The length check of at least 12 keeps Substring(2, 10) in range on the
                        ' trimmed text. For example, "22ABCDE1234F1Z5" gives "ABCDE1234F", while
                        ' an 11-character value gives "".
                        ShippingPan = value.GSTIN.Trim().Substring(2, 10)
                    Else
                        ShippingPan = ""
                    End If
                End If
            End If
        End Set
    End Property

    ' ── Remarks (Free-text) ──────────────────────

    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            SetProperty(_remarks, value, "Remarks")
        End Set
    End Property

    ' ── Tax Labels ──────────────────────────────────────
    Public Property IsLocalSupplier As Boolean
        Get
            Return _isLocalSupplier
        End Get
        Set(value As Boolean)
            ' The two header names and IsInterstateSupplier are derived from this flag, so they
            ' are notified here. The service rows are touched before UpdateTotals, so the totals
            ' are built from their refreshed values.
            If SetProperty(_isLocalSupplier, value, "IsLocalSupplier") Then
                OnPropertyChanged("IsInterstateSupplier")
                OnPropertyChanged("ServiceCGSTHeader")
                OnPropertyChanged("ServiceSGSTHeader")

                ' Force recalculation of all service rows
                If ServiceRows IsNot Nothing Then
                    For Each sRow In ServiceRows
                        sRow.GstPer = sRow.GstPer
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
            ' A local supplier gives the headers "CGST" and "SGST". Any other supplier gives
            ' "IGST" and an empty second header.
            Return If(IsLocalSupplier, "CGST", "IGST")
        End Get
    End Property

    Public ReadOnly Property ServiceSGSTHeader As String
        Get
            Return If(IsLocalSupplier, "SGST", "")
        End Get
    End Property

    ''' <summary>
    ''' Unlike the computed headers, these labels and tooltips are stored values that other code
    ''' must set. Changing IsLocalSupplier does not update them.
    ''' </summary>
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

    ' ── Bottom Summary ──────────────────────────────────────────────────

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

    ''' <summary>
    ''' Distance is a Decimal and defaults to zero, so an unset distance cannot be told apart from
    ''' zero.
    ''' </summary>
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

    ''' <summary>
    ''' The nullable type lets the lorry-receipt date stay blank instead of defaulting to a real
    ''' date.
    ''' </summary>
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

    Public Property TotalValue As Decimal
        Get
            Return _totalValue
        End Get
        Set(value As Decimal)
            ' Setting TotalValue does not recompute NetAmount. NetAmount changes only through a
            ' manual RoundOff edit or a direct assignment.
            SetProperty(_totalValue, value, "TotalValue")
        End Set
    End Property

    Public Property RoundOff As Decimal
        Get
            Return _roundOff
        End Get
        Set(value As Decimal)
            ' Detect genuine user edits only (internal recalculation suppressed via flag)
            SetProperty(_roundOff, value, "RoundOff")

            ' Any assignment made while _isInternalRoundOffUpdate is False counts as manual, so
            ' computing code must raise that flag around its own writes. Even re-entering the same
            ' value marks a manual round-off, because this check does not look at SetProperty's
            ' result. For example, TotalValue 1000.40 with RoundOff -0.40 gives NetAmount 1000.00.
            If Not _isInternalRoundOffUpdate Then
                ' This is a manual edit - mark it and update NetAmount
                _isManualRoundOff = True
                _netAmount = Math.Round(_totalValue + _roundOff, 2)
                ' _netAmount is written directly, bypassing SetProperty, so the change is raised
                ' here by hand, even when the amount is unchanged.
                OnPropertyChanged("NetAmount")
            End If
        End Set
    End Property

    Public Property NetAmount As Decimal
        Get
            Return _netAmount
        End Get
        Set(value As Decimal)
            ' Assigning NetAmount directly leaves RoundOff and _isManualRoundOff unchanged.
            SetProperty(_netAmount, value, "NetAmount")
        End Set
    End Property

    ' ── Suppliers ───────────────────────────────────────────────────────

    Private Sub LoadSuppliers()
        ' The list is filled locally and published at the end, so a failure partway through still
        ' publishes whatever rows were read before it.
        Dim list As New List(Of SupplierItem)

        Try
            Dim dt = DBHelper.ExecuteIssueGeneral("GET_SUPPLIERS", Nothing)

            ' If issue supplier query returns no rows or missing columns, fallback to purchase suppliers
            If dt Is Nothing OrElse Not dt.Columns.Contains("AcName") OrElse dt.Rows.Count = 0 Then
                ' The fallback query runs when the first result is Nothing, has no AcName column
                ' or has no rows. Its columns may differ, which is why every read below checks
                ' that the column exists.
                dt = DBHelper.ExecutePurchaseGen("GET_SUPPLIERS", Nothing)
            End If

            ' If the fallback also returns Nothing, SuppliersList becomes an empty list.
            If dt IsNot Nothing Then

                For Each row As DataRow In dt.Rows

                    ' Every column is read the same way: a missing column or a DBNull becomes "",
                    ' so a different table shape never throws here.
                    Dim acName = If(dt.Columns.Contains("AcName") AndAlso Not IsDBNull(row("AcName")),
                                    Convert.ToString(row("AcName")), "")

                    ' Filter out CASH and other ledger types if we are in the issue context
                    If String.IsNullOrWhiteSpace(acName) OrElse acName.ToUpper().Contains("CASH") Then Continue For

                    ' Note: If fallback to GetPurchaseGen happens, LedgerType might be missing, 
                    ' which we should treat as a supplier to avoid the "suppliers missing" issue.
                    If dt.Columns.Contains("LedgerType") AndAlso Not IsDBNull(row("LedgerType")) Then
                        ' The ledger-type filter applies only when the column exists and is not
                        ' null. Trimmed and upper-cased, only SUPPLIER, KARIGAR and INTERNAL pass,
                        ' so " karigar " is kept and "CUSTOMER" is skipped. Tables without the
                        ' column let every non-CASH row through.
                        Dim ledgerType = row("LedgerType").ToString().Trim().ToUpper()
                        If ledgerType <> "SUPPLIER" AndAlso ledgerType <> "KARIGAR" AndAlso ledgerType <> "INTERNAL" Then
                            Continue For
                        End If
                    End If


                    Dim acCode = If(dt.Columns.Contains("AcCode") AndAlso Not IsDBNull(row("AcCode")),
                                    Convert.ToString(row("AcCode")), "")
                    ' BranchId becomes Nothing when the column is missing or null. Otherwise it is
                    ' converted with Convert.ToInt32.
                    Dim brId As Integer? = If(Not dt.Columns.Contains("BranchId") OrElse IsDBNull(row("BranchId")),
                                              Nothing, New Integer?(Convert.ToInt32(row("BranchId"))))
                    Dim email = If(dt.Columns.Contains("Email") AndAlso Not IsDBNull(row("Email")),
                                   Convert.ToString(row("Email")), "")
                    Dim mobile = If(dt.Columns.Contains("Mobile") AndAlso Not IsDBNull(row("Mobile")),
                                    Convert.ToString(row("Mobile")), "")
                    Dim gstin = If(dt.Columns.Contains("GSTIN") AndAlso Not IsDBNull(row("GSTIN")),
                                   Convert.ToString(row("GSTIN")), "")
                    Dim addr1 = If(dt.Columns.Contains("Address1") AndAlso Not IsDBNull(row("Address1")),
                                   Convert.ToString(row("Address1")), "")
                    Dim addr2 = If(dt.Columns.Contains("Address2") AndAlso Not IsDBNull(row("Address2")),
                                   Convert.ToString(row("Address2")), "")
                    Dim addr3 = If(dt.Columns.Contains("Address3") AndAlso Not IsDBNull(row("Address3")),
                                   Convert.ToString(row("Address3")), "")
                    Dim post = If(dt.Columns.Contains("Post") AndAlso Not IsDBNull(row("Post")),
                                  Convert.ToString(row("Post")), "")
                    Dim pin = If(dt.Columns.Contains("Pin") AndAlso Not IsDBNull(row("Pin")),
                                 Convert.ToString(row("Pin")), "")
                    Dim district = If(dt.Columns.Contains("District") AndAlso Not IsDBNull(row("District")),
                                      Convert.ToString(row("District")), "")
                    Dim state = If(dt.Columns.Contains("State") AndAlso Not IsDBNull(row("State")),
                                   Convert.ToString(row("State")), "")
                    Dim stateCode = If(dt.Columns.Contains("StateCode") AndAlso Not IsDBNull(row("StateCode")),
                                       Convert.ToString(row("StateCode")), "")
                    ' Missing or null threshold and percent columns fall back to 5000000D and 0.1D
                    ' for each supplier.
                    Dim tdsThresh = If(dt.Columns.Contains("TdsThreshold") AndAlso Not IsDBNull(row("TdsThreshold")),
                                       Convert.ToDecimal(row("TdsThreshold")), 5000000D)
                    Dim tdsPct = If(dt.Columns.Contains("TdsPercent") AndAlso Not IsDBNull(row("TdsPercent")),
                                    Convert.ToDecimal(row("TdsPercent")), 0.1D)

                    ' The last constructor argument is always "" for every supplier read here.
                    list.Add(New SupplierItem(acCode, brId, acName, email, mobile, gstin,
                                              addr1, addr2, addr3, post, pin, district, state, stateCode,
                                              tdsThresh, tdsPct, ""))
                Next
            End If
        Catch ex As Exception
            ' Tell the user the supplier list could not be loaded; autocomplete keeps what was read
            MessageBoxHelper.MsgBox("Could not load suppliers: " & ex.Message, MsgBoxStyle.Exclamation, "Suppliers")
        End Try

        ' This assignment sits outside the Try, so it runs after success and failure alike and
        ' replaces the whole list each time.
        SuppliersList = list
    End Sub

End Class

' Runs the account ledger master screen. LoadData reads ledgers and groups through DBHelper into
' an in-memory table, ApplyFilter narrows that table's DefaultView, and SelectedLedger copies the
' chosen row into the bound form properties. SaveLedger and DeleteLedger pass form or row values
' to DBHelper as a name/value dictionary and then call LoadData again. Setting GSTIN details or a
' six-character Pin can start a lookup that fills name, address and state fields. The lock flag
' read from each row decides what CanEditCurrentAccount, CanDeleteCurrentAccount, SaveLedger and
' DeleteLedger allow.
Imports System.Windows
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports System.Threading.Tasks
Imports Microsoft.Win32
Imports System.Net.Http
Imports System.Text.Json
Imports GarsaVia

Partial Public Class AccountLedgerViewModel
	Inherits ViewModelBase

#Region "Private Fields"
	''' <summary>
	''' The view shown in the ledger list. ApplyFilter sets it to _rawLedgersTable.DefaultView, so
	''' it is the same view whose RowFilter changes, not a copy.
	''' </summary>
	Private _ledgersList As DataView
	Private _selectedLedger As DataRowView
	Private _groupsLookup As DataView
	Private _acCode As String = ""
	Private _acName As String = ""
	Private _gid As String = ""
	Private _tradeName As String = ""
	Private _openingDr As Decimal = 0D
	Private _openingCr As Decimal = 0D
	Private _mobile As String = ""
	Private _gstin As String = ""
	Private _pan As String = ""
	Private _address1 As String = ""
	Private _address2 As String = ""
	Private _address3 As String = ""
	Private _post As String = ""
	Private _pin As String = ""
	Private _district As String = ""
	Private _state As String = ""
	Private _stateCode As String = ""
	''' <summary>
	''' Starts as "GENERAL", the same value ClearForm and a null LedgerType assignment fall back to.
	''' </summary>
	Private _ledgerType As String = "GENERAL"
	Private _isActive As Boolean = True
	Private _tdsThreshold As Decimal = 0D
	Private _tdsPercent As Decimal = 0D
	Private _passbookImage As String = ""
	Private _idProofImage As String = ""
	Private _creditDays As Integer = 0
	Private _creditLimit As Decimal = 0D
	Private _legalName As String = ""
	Private _registrationStatus As String = ""
	Private _taxpayerType As String = ""
	Private _constitutionOfBusiness As String = ""
	''' <summary>
	''' Busy flag for the GST lookup. ExecuteFetchGstDetails sets it and clears it in its Finally
	''' block.
	''' </summary>
	Private _isFetchingGstin As Boolean = False
	Private _fetchGstStatusMessage As String = ""
	Private _email As String = ""
	''' <summary>
	''' Loaded from the row's optional IsLocked column. CanEditCurrentAccount,
	''' CanDeleteCurrentAccount, SaveLedger and DeleteLedger all read it.
	''' </summary>
	Private _isLocked As Boolean = False
#End Region

#Region "Form Modification Properties"
	''' <summary>
	''' True after a stored row has been copied into the form. ClearForm sets it back to False for a
	''' new entry.
	''' </summary>
	Private _isEditMode As Boolean = False
	Public Property IsEditMode As Boolean
		Get
			Return _isEditMode
		End Get
		Set(ByVal value As Boolean)
			SetProperty(_isEditMode, value, "IsEditMode")
		End Set
	End Property
	''' <summary>
	''' The three read-only permission properties are computed from _isLocked and have no change
	''' events of their own. They are raised here, but only when the value actually changed.
	''' </summary>
	Public Property IsLocked As Boolean
		Get
			Return _isLocked
		End Get
		Set(value As Boolean)
			If SetProperty(_isLocked, value, "IsLocked") Then
				OnPropertyChanged("IsProtectedAccount")
				OnPropertyChanged("CanEditCurrentAccount")
				OnPropertyChanged("CanDeleteCurrentAccount")
			End If
		End Set
	End Property

	''' <summary>
	''' Role and user name are each read from Application resources first, with
	''' Application.Properties as the fallback when the resource is blank. Comparisons ignore case,
	''' and a match on either role or user name is enough. For example, a blank role with user name
	''' "admin" returns True.
	''' </summary>
	Public ReadOnly Property IsSuperUserOrAdmin As Boolean
		Get
			' Read the globally stored role and name from the application resources or properties
			Dim roleStr = TryCast(Application.Current.Resources("CurrentUserRole"), String)
			If String.IsNullOrWhiteSpace(roleStr) Then roleStr = TryCast(Application.Current.Properties("UserRole"), String)

			Dim userNameStr = TryCast(Application.Current.Resources("CurrentUserName"), String)
			If String.IsNullOrWhiteSpace(userNameStr) Then userNameStr = TryCast(Application.Current.Properties("UserName"), String)

			Dim isSuper As Boolean = String.Equals(roleStr, "SUPER", StringComparison.OrdinalIgnoreCase) OrElse 
									  String.Equals(roleStr, "SUPER_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse 
									  String.Equals(roleStr, "SUPER ADMIN", StringComparison.OrdinalIgnoreCase) OrElse 
									  String.Equals(userNameStr, "Super", StringComparison.OrdinalIgnoreCase) OrElse 
									  String.Equals(userNameStr, "Super Admin", StringComparison.OrdinalIgnoreCase)

			Dim isRegularAdmin As Boolean = String.Equals(roleStr, "ADMIN", StringComparison.OrdinalIgnoreCase) OrElse 
											 String.Equals(roleStr, "COMPANY_ADMIN", StringComparison.OrdinalIgnoreCase) OrElse 
											 String.Equals(roleStr, "COMPANY ADMIN", StringComparison.OrdinalIgnoreCase) OrElse 
											 String.Equals(userNameStr, "Admin", StringComparison.OrdinalIgnoreCase)

			Return (isSuper OrElse isRegularAdmin)
		End Get
	End Property

	''' <summary>
	''' Exposes the lock flag unchanged under a second name for binding.
	''' </summary>
	Public ReadOnly Property IsProtectedAccount As Boolean
		Get
			Return _isLocked
		End Get
	End Property

	''' <summary>
	''' An unlocked account is always editable. A locked one is editable only by a super user or
	''' admin.
	''' </summary>
	Public ReadOnly Property CanEditCurrentAccount As Boolean
		Get
			If Not _isLocked Then Return True
			Return IsSuperUserOrAdmin
		End Get
	End Property

	''' <summary>
	''' Deletion needs a selected row and an unlocked account. Unlike editing, admin rights do not
	''' lift the lock here.
	''' </summary>
	Public ReadOnly Property CanDeleteCurrentAccount As Boolean
		Get
			If SelectedLedger Is Nothing Then Return False
			If _isLocked Then Return False
			Return True
		End Get
	End Property
	''' <summary>
	''' Like most text setters in this class, it stores null as "" and otherwise upper-cases the
	''' value before comparing and storing it.
	''' </summary>
	Public Property LegalName As String
		Get
			Return _legalName
		End Get
		Set(value As String)
			SetProperty(_legalName, If(value IsNot Nothing, value.ToUpper(), ""), "LegalName")
		End Set
	End Property

	Public Property RegistrationStatus As String
		Get
			Return _registrationStatus
		End Get
		Set(value As String)
			SetProperty(_registrationStatus, If(value IsNot Nothing, value.ToUpper(), ""), "RegistrationStatus")
		End Set
	End Property

	Public Property TaxpayerType As String
		Get
			Return _taxpayerType
		End Get
		Set(value As String)
			SetProperty(_taxpayerType, If(value IsNot Nothing, value.ToUpper(), ""), "TaxpayerType")
		End Set
	End Property

	Public Property ConstitutionOfBusiness As String
		Get
			Return _constitutionOfBusiness
		End Get
		Set(value As String)
			SetProperty(_constitutionOfBusiness, If(value IsNot Nothing, value.ToUpper(), ""), "ConstitutionOfBusiness")
		End Set
	End Property

	Public Property IsFetchingGstin As Boolean
		Get
			Return _isFetchingGstin
		End Get
		Set(value As Boolean)
			SetProperty(_isFetchingGstin, value, "IsFetchingGstin")
		End Set
	End Property

	Public Property FetchGstStatusMessage As String
		Get
			Return _fetchGstStatusMessage
		End Get
		Set(value As String)
			SetProperty(_fetchGstStatusMessage, value, "FetchGstStatusMessage")
		End Set
	End Property

	''' <summary>
	''' Holds a file path chosen in BrowsePassbookImage. It is not upper-cased, so the path is kept
	''' exactly as the dialog returned it.
	''' </summary>
	Public Property PassbookImage As String
		Get
			Return _passbookImage
		End Get
		Set(value As String)
			SetProperty(_passbookImage, If(value IsNot Nothing, value, ""), "PassbookImage")
		End Set
	End Property

	Public Property IdProofImage As String
		Get
			Return _idProofImage
		End Get
		Set(value As String)
			SetProperty(_idProofImage, If(value IsNot Nothing, value, ""), "IdProofImage")
		End Set
	End Property
#End Region


	''' <summary>
	''' Case-insensitive map from a state name to the two-digit code stored in StateCode. Only
	''' FetchPincodeDetails reads it. A state name missing from the map leaves StateCode unchanged.
	''' </summary>
	Private Shared ReadOnly StateCodeMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
		{"JAMMU AND KASHMIR", "01"},
		{"HIMACHAL PRADESH", "02"},
		{"PUNJAB", "03"},
		{"CHANDIGARH", "04"},
		{"UTTARAKHAND", "05"},
		{"HARYANA", "06"},
		{"DELHI", "07"},
		{"RAJASTHAN", "08"},
		{"UTTAR PRADESH", "09"},
		{"BIHAR", "10"},
		{"SIKKIM", "11"},
		{"ARUNACHAL PRADESH", "12"},
		{"ASSAM", "18"},
		{"MEGHALAYA", "17"},
		{"MANIPUR", "14"},
		{"MIZORAM", "15"},
		{"NAGALAND", "13"},
		{"TRIPURA", "16"},
		{"WEST BENGAL", "19"},
		{"JHARKHAND", "20"},
		{"ODISHA", "21"},
		{"CHHATTISGARH", "22"},
		{"MADHYA PRADESH", "23"},
		{"GUJARAT", "24"},
		{"DAMAN AND DIU", "25"},
		{"DADRA AND NAGAR HAVELI", "26"},
		{"MAHARASHTRA", "27"},
		{"ANDHRA PRADESH (BEFORE DIVISION)", "28"},
		{"KARNATAKA", "29"},
		{"GOA", "30"},
		{"LAKSHADWEEP", "31"},
		{"KERALA", "32"},
		{"TAMIL NADU", "33"},
		{"PUDUCHERRY", "34"},
		{"ANDAMAN AND NICOBAR ISLANDS", "35"},
		{"TELANGANA", "36"},
		{"ANDHRA PRADESH", "37"},
		{"LADAKH", "38"}
	}

#Region "Constructor & Ledger Properties"
	''' <summary>
	''' Wires each command to its handler and then loads data immediately, so the list and the first
	''' selected ledger are ready as soon as the view binds.
	''' </summary>
	Public Sub New()
		SaveCommand = New RelayCommand(AddressOf SaveLedger)
		' The only command with a CanExecute test, and it checks selection only. The lock check
		' happens inside DeleteLedger.
		DeleteCommand = New RelayCommand(AddressOf DeleteLedger, Function() SelectedLedger IsNot Nothing)
		AddNewCommand = New RelayCommand(AddressOf ClearForm)
		RefreshCommand = New RelayCommand(AddressOf LoadData)
		ClearSearchCommand = New RelayCommand(AddressOf ResetSearch)
		BrowsePassbookImageCommand = New RelayCommand(AddressOf BrowsePassbookImage)
		ClearPassbookImageCommand = New RelayCommand(AddressOf ClearPassbookImage)
		BrowseIdProofImageCommand = New RelayCommand(AddressOf BrowseIdProofImage)
		ClearIdProofImageCommand = New RelayCommand(AddressOf ClearIdProofImage)
		FetchGstDetailsCommand = New RelayCommand(AddressOf ExecuteFetchGstDetails)

		LoadData()
	End Sub

	Public Property LedgersList As DataView
		Get
			Return _ledgersList
		End Get
		Set(ByVal value As DataView)
			SetProperty(_ledgersList, value, "LedgersList")
		End Set
	End Property

	Public Property GroupsLookup As DataView
		Get
			Return _groupsLookup
		End Get
		Set(ByVal value As DataView)
			SetProperty(_groupsLookup, value, "GroupsLookup")
		End Set
	End Property

	Public Property TdsThreshold As Decimal
		Get
			Return _tdsThreshold
		End Get
		Set(value As Decimal)
			SetProperty(_tdsThreshold, value, "TdsThreshold")
		End Set
	End Property

	Public Property TdsPercent As Decimal
		Get
			Return _tdsPercent
		End Get
		Set(value As Decimal)
			SetProperty(_tdsPercent, value, "TdsPercent")
		End Set
	End Property

	''' <summary>
	''' Copies one row into the form. AcCode, AcName, Gid, OpeningDr, OpeningCr, Mobile, GSTIN, PAN,
	''' the address fields, Pin, District, State, StateCode and LedgerType are read without a
	''' Columns.Contains check, so the result set must include them. The other columns are optional
	''' and get defaults when absent or DBNull.
	''' </summary>
	Public Property SelectedLedger As DataRowView
		Get
			Return _selectedLedger
		End Get
		Set(ByVal value As DataRowView)
			If SetProperty(_selectedLedger, value, "SelectedLedger") Then
				If _selectedLedger IsNot Nothing Then
					AcCode = _selectedLedger("AcCode").ToString()
					AcName = _selectedLedger("AcName").ToString()
					Gid = _selectedLedger("Gid").ToString()
					TradeName = If(_selectedLedger("TradeName") Is DBNull.Value, "", _selectedLedger("TradeName").ToString())
					OpeningDr = Convert.ToDecimal(_selectedLedger("OpeningDr"))
					OpeningCr = Convert.ToDecimal(_selectedLedger("OpeningCr"))

					' Optional-column pattern: the value is used only when the column exists and
					' is not DBNull, otherwise a fixed default applies.
					If _selectedLedger.DataView.Table.Columns.Contains("CreditDays") AndAlso _selectedLedger("CreditDays") IsNot DBNull.Value Then
						CreditDays = Convert.ToInt32(_selectedLedger("CreditDays"))
					Else
						CreditDays = 0
					End If
					If _selectedLedger.DataView.Table.Columns.Contains("CreditLimit") AndAlso _selectedLedger("CreditLimit") IsNot DBNull.Value Then
						CreditLimit = Convert.ToDecimal(_selectedLedger("CreditLimit"))
					Else
						CreditLimit = 0D
					End If

					Mobile = If(_selectedLedger("Mobile") Is DBNull.Value, "", _selectedLedger("Mobile").ToString())
					GSTIN = If(_selectedLedger("GSTIN") Is DBNull.Value, "", _selectedLedger("GSTIN").ToString())
					PAN = If(_selectedLedger("PAN") Is DBNull.Value, "", _selectedLedger("PAN").ToString())

					Address1 = If(_selectedLedger("Address1") Is DBNull.Value, "", _selectedLedger("Address1").ToString())
					Address2 = If(_selectedLedger("Address2") Is DBNull.Value, "", _selectedLedger("Address2").ToString())
					Address3 = If(_selectedLedger("Address3") Is DBNull.Value, "", _selectedLedger("Address3").ToString())
					Post = If(_selectedLedger("Post") Is DBNull.Value, "", _selectedLedger("Post").ToString())
					' Populate post offices for combo box list
					PostOfficesList.Clear()
					If Not String.IsNullOrEmpty(Post) Then
						PostOfficesList.Add(Post)
					End If

					' Going through the Pin setter means a stored six-character pin starts a
					' pincode lookup. When that lookup finishes, it may replace Post, District,
					' State and StateCode with postal data.
					Pin = If(_selectedLedger("Pin") Is DBNull.Value, "", _selectedLedger("Pin").ToString())
					District = If(_selectedLedger("District") Is DBNull.Value, "", _selectedLedger("District").ToString())
					State = If(_selectedLedger("State") Is DBNull.Value, "", _selectedLedger("State").ToString())
					StateCode = If(_selectedLedger("StateCode") Is DBNull.Value, "", _selectedLedger("StateCode").ToString())
					' The LedgerType setter runs its side effects here: supplier TDS defaults,
					' expander flags, and zeroing credit for non-credit types. TdsThreshold and
					' TdsPercent are loaded after it, so stored values win over those defaults.
					LedgerType = _selectedLedger("LedgerType").ToString()

					If _selectedLedger.DataView.Table.Columns.Contains("TdsThreshold") AndAlso _selectedLedger("TdsThreshold") IsNot DBNull.Value Then
						TdsThreshold = Convert.ToDecimal(_selectedLedger("TdsThreshold"))
					Else
						' Same defaults the LedgerType setter applies to a SUPPLIER whose TDS
						' fields are zero.
						TdsThreshold = 5000000.00D
					End If

					If _selectedLedger.DataView.Table.Columns.Contains("TdsPercent") AndAlso _selectedLedger("TdsPercent") IsNot DBNull.Value Then
						TdsPercent = Convert.ToDecimal(_selectedLedger("TdsPercent"))
					Else
						TdsPercent = 0.1D
					End If

					If _selectedLedger.DataView.Table.Columns.Contains("PassbookImage") AndAlso _selectedLedger("PassbookImage") IsNot DBNull.Value Then
						PassbookImage = _selectedLedger("PassbookImage").ToString()
					Else
						PassbookImage = ""
					End If
					If _selectedLedger.DataView.Table.Columns.Contains("IdProofImage") AndAlso _selectedLedger("IdProofImage") IsNot DBNull.Value Then
						IdProofImage = _selectedLedger("IdProofImage").ToString()
					Else
						IdProofImage = ""
					End If

					If _selectedLedger.DataView.Table.Columns.Contains("Email") AndAlso _selectedLedger("Email") IsNot DBNull.Value Then
						Email = _selectedLedger("Email").ToString()
					Else
						Email = ""
					End If

					If _selectedLedger.DataView.Table.Columns.Contains("LegalName") AndAlso _selectedLedger("LegalName") IsNot DBNull.Value Then
						LegalName = _selectedLedger("LegalName").ToString()
					Else
						LegalName = ""
					End If
					If _selectedLedger.DataView.Table.Columns.Contains("RegistrationStatus") AndAlso _selectedLedger("RegistrationStatus") IsNot DBNull.Value Then
						RegistrationStatus = _selectedLedger("RegistrationStatus").ToString()
					Else
						RegistrationStatus = ""
					End If
					If _selectedLedger.DataView.Table.Columns.Contains("TaxpayerType") AndAlso _selectedLedger("TaxpayerType") IsNot DBNull.Value Then
						TaxpayerType = _selectedLedger("TaxpayerType").ToString()
					Else
						TaxpayerType = ""
					End If
					If _selectedLedger.DataView.Table.Columns.Contains("Constitution") AndAlso _selectedLedger("Constitution") IsNot DBNull.Value Then
						ConstitutionOfBusiness = _selectedLedger("Constitution").ToString()
					Else
						ConstitutionOfBusiness = ""
					End If

					If _selectedLedger.DataView.Table.Columns.Contains("IsActive") AndAlso _selectedLedger("IsActive") IsNot DBNull.Value Then
						IsActive = Convert.ToBoolean(_selectedLedger("IsActive"))
					Else
						IsActive = True
					End If
					If _selectedLedger.DataView.Table.Columns.Contains("IsLocked") AndAlso _selectedLedger("IsLocked") IsNot DBNull.Value Then
						IsLocked = Convert.ToBoolean(_selectedLedger("IsLocked"))
					Else
						IsLocked = False
					End If

					' Expanders are recomputed after all fields are loaded and overwrite what the
					' LedgerType setter set. Address opens for the four party types or when any
					' address or contact field is filled, GST opens for GST data or
					' CUSTOMER/SUPPLIER, and KYC opens when either image path exists.
					IsEditMode = True
					Dim isAddressType As Boolean = (LedgerType = "CUSTOMER" OrElse LedgerType = "SUPPLIER" OrElse LedgerType = "KARIGAR" OrElse LedgerType = "BRANCH")
					Dim hasAddressData As Boolean = Not String.IsNullOrWhiteSpace(Address1) OrElse Not String.IsNullOrWhiteSpace(Address2) OrElse Not String.IsNullOrWhiteSpace(Mobile) OrElse Not String.IsNullOrWhiteSpace(Email) OrElse Not String.IsNullOrWhiteSpace(Pin)
					IsAddressExpanded = If(isAddressType, True, hasAddressData)
					Dim hasGstData As Boolean = Not String.IsNullOrWhiteSpace(GSTIN) OrElse Not String.IsNullOrWhiteSpace(PAN) OrElse Not String.IsNullOrWhiteSpace(LegalName)
					IsGstExpanded = hasGstData OrElse (LedgerType = "SUPPLIER" OrElse LedgerType = "CUSTOMER")
					Dim hasKycData As Boolean = Not String.IsNullOrWhiteSpace(PassbookImage) OrElse Not String.IsNullOrWhiteSpace(IdProofImage)
					IsKycExpanded = hasKycData
				Else
					' A Nothing selection resets the form.
					ClearForm()
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Upper-cased like the other text fields, so codes are always stored and compared in capitals.
	''' </summary>
	Public Property AcCode As String
		Get
			Return _acCode
		End Get
		Set(ByVal value As String)
			SetProperty(_acCode, If(value IsNot Nothing, value.ToUpper(), ""), "AcCode")
		End Set
	End Property

	Public Property AcName As String
		Get
			Return _acName
		End Get
		Set(ByVal value As String)
			SetProperty(_acName, If(value IsNot Nothing, value.ToUpper(), ""), "AcName")
		End Set
	End Property

	''' <summary>
	''' Stored exactly as given, without upper-casing, because it must match the Gid values in
	''' GroupsLookup.
	''' </summary>
	Public Property Gid As String
		Get
			Return _gid
		End Get
		Set(ByVal value As String)
			SetProperty(_gid, value, "Gid")
		End Set
	End Property

	Public Property TradeName As String
		Get
			Return _tradeName
		End Get
		Set(ByVal value As String)
			SetProperty(_tradeName, If(value IsNot Nothing, value.ToUpper(), ""), "TradeName")
		End Set
	End Property

	Public Property OpeningDr As Decimal
		Get
			Return _openingDr
		End Get
		Set(ByVal value As Decimal)
			SetProperty(_openingDr, value, "OpeningDr")
		End Set
	End Property

	Public Property OpeningCr As Decimal
		Get
			Return _openingCr
		End Get
		Set(ByVal value As Decimal)
			SetProperty(_openingCr, value, "OpeningCr")
		End Set
	End Property

	''' <summary>
	''' CreditDays and CreditPeriod share _creditDays, and each raises the other's change event. For
	''' example, setting CreditPeriod to 30 makes CreditDays read 30 and refreshes both bindings.
	''' </summary>
	Public Property CreditDays As Integer
		Get
			Return _creditDays
		End Get
		Set(value As Integer)
			If SetProperty(_creditDays, value, "CreditDays") Then
				OnPropertyChanged("CreditPeriod")
			End If
		End Set
	End Property

	Public Property CreditPeriod As Integer
		Get
			Return _creditDays
		End Get
		Set(value As Integer)
			If SetProperty(_creditDays, value, "CreditPeriod") Then
				OnPropertyChanged("CreditDays")
			End If
		End Set
	End Property

	Public Property CreditLimit As Decimal
		Get
			Return _creditLimit
		End Get
		Set(value As Decimal)
			SetProperty(_creditLimit, value, "CreditLimit")
		End Set
	End Property

	Public Property Mobile As String
		Get
			Return _mobile
		End Get
		Set(ByVal value As String)
			SetProperty(_mobile, If(value IsNot Nothing, value.ToUpper(), ""), "Mobile")
		End Set
	End Property

	Public Property GSTIN As String
		Get
			Return _gstin
		End Get
		Set(ByVal value As String)
			SetProperty(_gstin, If(value IsNot Nothing, value.ToUpper(), ""), "GSTIN")
		End Set
	End Property

	Public Property PAN As String
		Get
			Return _pan
		End Get
		Set(ByVal value As String)
			SetProperty(_pan, If(value IsNot Nothing, value.ToUpper(), ""), "PAN")
		End Set
	End Property

	Public Property Address1 As String
		Get
			Return _address1
		End Get
		Set(ByVal value As String)
			SetProperty(_address1, If(value IsNot Nothing, value.ToUpper(), ""), "Address1")
		End Set
	End Property

	Public Property Address2 As String
		Get
			Return _address2
		End Get
		Set(ByVal value As String)
			SetProperty(_address2, If(value IsNot Nothing, value.ToUpper(), ""), "Address2")
		End Set
	End Property

	Public Property Address3 As String
		Get
			Return _address3
		End Get
		Set(ByVal value As String)
			SetProperty(_address3, If(value IsNot Nothing, value.ToUpper(), ""), "Address3")
		End Set
	End Property

	Public Property Post As String
		Get
			Return _post
		End Get
		Set(ByVal value As String)
			SetProperty(_post, If(value IsNot Nothing, value.ToUpper(), ""), "Post")
		End Set
	End Property

	''' <summary>
	''' The lookup starts only when the stored value changed and trims to six characters, for
	''' example "600001". FetchPincodeDetails is called without Await, so the setter returns before
	''' the lookup finishes. Clearing the pin or typing a partial pin starts no lookup.
	''' </summary>
	Public Property Pin As String
		Get
			Return _pin
		End Get
		Set(value As String)
			Dim sVal = If(value IsNot Nothing, value.ToUpper(), "")
			If SetProperty(_pin, sVal, "Pin") Then
				If sVal.Trim().Length = 6 Then
					FetchPincodeDetails(sVal.Trim())
				End If
			End If
		End Set
	End Property

	Public Property District As String
		Get
			Return _district
		End Get
		Set(ByVal value As String)
			SetProperty(_district, If(value IsNot Nothing, value.ToUpper(), ""), "District")
		End Set
	End Property

	Public Property State As String
		Get
			Return _state
		End Get
		Set(ByVal value As String)
			SetProperty(_state, If(value IsNot Nothing, value.ToUpper(), ""), "State")
		End Set
	End Property

	Public Property StateCode As String
		Get
			Return _stateCode
		End Get
		Set(ByVal value As String)
			SetProperty(_stateCode, If(value IsNot Nothing, value.ToUpper(), ""), "StateCode")
		End Set
	End Property

	''' <summary>
	''' Null becomes "GENERAL". For SUPPLIER, TDS fields that are still zero get defaults, while
	''' non-zero values are kept. Moving to a type that CanSetCreditPeriod rejects, such as SUPPLIER
	''' to CASH, zeroes CreditDays and CreditLimit.
	''' </summary>
	Public Property LedgerType As String
		Get
			Return _ledgerType
		End Get
		Set(value As String)
			Dim sVal = If(value IsNot Nothing, value.ToUpper(), "GENERAL")
			If SetProperty(_ledgerType, sVal, "LedgerType") Then
				If sVal = "SUPPLIER" Then
					If TdsThreshold = 0 Then TdsThreshold = 5000000.00D
					If TdsPercent = 0 Then TdsPercent = 0.1D
				End If

				If sVal = "CUSTOMER" OrElse sVal = "SUPPLIER" OrElse sVal = "KARIGAR" OrElse sVal = "BRANCH" Then
					IsAddressExpanded = True
					If sVal = "CUSTOMER" OrElse sVal = "SUPPLIER" Then
						IsGstExpanded = True
					End If
				End If

				' CanSetCreditPeriod is computed from LedgerType, so its change event is raised by
				' hand before it is read.
				OnPropertyChanged("CanSetCreditPeriod")
				If Not CanSetCreditPeriod Then
					CreditDays = 0
					CreditLimit = 0D
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Trims and upper-cases before comparing, and accepts both singular and plural forms of the
	''' three credit-bearing types.
	''' </summary>
	Public ReadOnly Property CanSetCreditPeriod As Boolean
		Get
			If String.IsNullOrWhiteSpace(LedgerType) Then Return False
			Dim lt = LedgerType.Trim().ToUpper()
			Return lt = "CUSTOMER" OrElse lt = "CUSTOMERS" OrElse
				   lt = "SUPPLIER" OrElse lt = "SUPPLIERS" OrElse
				   lt = "KARIGAR" OrElse lt = "KARIGARS"
		End Get
	End Property

	''' <summary>
	''' Only trimmed, not upper-cased, unlike the other text fields.
	''' </summary>
	Public Property Email As String
		Get
			Return _email
		End Get
		Set(ByVal value As String)
			SetProperty(_email, If(value IsNot Nothing, value.Trim(), ""), "Email")
		End Set
	End Property

	Public Property IsActive As Boolean
		Get
			Return _isActive
		End Get
		Set(ByVal value As Boolean)
			SetProperty(_isActive, value, "IsActive")
		End Set
	End Property
#End Region

#Region "Master Control / Filter Properties & Fields"
	''' <summary>
	''' The full table from the last LoadData. Filtering only changes its DefaultView.RowFilter, so
	''' the rows stay in memory and are never reloaded by a search.
	''' </summary>
	Private _rawLedgersTable As DataTable
	Private _searchText As String = ""
	''' <summary>
	''' Each change re-filters immediately. The same happens for the type and group filters below.
	''' </summary>
	Public Property SearchText As String
		Get
			Return _searchText
		End Get
		Set(value As String)
			If SetProperty(_searchText, value, "SearchText") Then
				ApplyFilter()
			End If
		End Set
	End Property

	''' <summary>
	''' "ALL" is a sentinel that ApplyFilter skips, matching the first entry of FilterTypesList.
	''' </summary>
	Private _selectedFilterType As String = "ALL"
	Public Property SelectedFilterType As String
		Get
			Return _selectedFilterType
		End Get
		Set(value As String)
			If SetProperty(_selectedFilterType, value, "SelectedFilterType") Then
				ApplyFilter()
			End If
		End Set
	End Property

	''' <summary>
	''' "ALL" matches the synthetic group row LoadData inserts at the top of FilterGroupsLookup.
	''' </summary>
	Private _selectedFilterGid As String = "ALL"
	Public Property SelectedFilterGid As String
		Get
			Return _selectedFilterGid
		End Get
		Set(value As String)
			If SetProperty(_selectedFilterGid, value, "SelectedFilterGid") Then
				ApplyFilter()
			End If
		End Set
	End Property

	Private _filterGroupsLookup As DataView
	Public Property FilterGroupsLookup As DataView
		Get
			Return _filterGroupsLookup
		End Get
		Set(value As DataView)
			SetProperty(_filterGroupsLookup, value, "FilterGroupsLookup")
		End Set
	End Property

	''' <summary>
	''' Placeholder shown until the first ApplyFilter sets the count text.
	''' </summary>
	Private _recordCountText As String = "Loading ledgers..."
	Public Property RecordCountText As String
		Get
			Return _recordCountText
		End Get
		Set(value As String)
			SetProperty(_recordCountText, value, "RecordCountText")
		End Set
	End Property

	''' <summary>
	''' The ledger types list with the "ALL" sentinel in front, for the filter combo.
	''' </summary>
	Private ReadOnly _FilterTypesList As List(Of String) = New List(Of String) From {"ALL", "GENERAL", "CUSTOMER", "SUPPLIER", "KARIGAR", "BRANCH", "CASH", "BANK", "PERSONAL"}
	Public ReadOnly Property FilterTypesList As List(Of String)
		Get
			Return _FilterTypesList
		End Get
	End Property

	Private _isAddressExpanded As Boolean = False
	Public Property IsAddressExpanded As Boolean
		Get
			Return _isAddressExpanded
		End Get
		Set(value As Boolean)
			SetProperty(_isAddressExpanded, value, "IsAddressExpanded")
		End Set
	End Property

	Private _isGstExpanded As Boolean = False
	Public Property IsGstExpanded As Boolean
		Get
			Return _isGstExpanded
		End Get
		Set(value As Boolean)
			SetProperty(_isGstExpanded, value, "IsGstExpanded")
		End Set
	End Property

	Private _isKycExpanded As Boolean = False
	Public Property IsKycExpanded As Boolean
		Get
			Return _isKycExpanded
		End Get
		Set(value As Boolean)
			SetProperty(_isKycExpanded, value, "IsKycExpanded")
		End Set
	End Property
#End Region

	Private ReadOnly _LedgerTypesList As List(Of String) = New List(Of String) From {"GENERAL", "CUSTOMER", "SUPPLIER", "KARIGAR", "BRANCH", "CASH", "BANK", "PERSONAL"}

	Public ReadOnly Property LedgerTypesList As List(Of String)
		Get
			Return _LedgerTypesList
		End Get
	End Property

	''' <summary>
	''' Choices for the Post combo. Only the stored Post is loaded from a row, and the full list
	''' comes from a pincode lookup on the UI thread.
	''' </summary>
	Public Property PostOfficesList As New ObservableCollection(Of String)

#Region "Commands"
	Public Property SaveCommand As RelayCommand
	Public Property DeleteCommand As RelayCommand
	Public Property AddNewCommand As RelayCommand
	Public Property RefreshCommand As RelayCommand
	Public Property ClearSearchCommand As RelayCommand
	Public Property BrowsePassbookImageCommand As RelayCommand
	Public Property ClearPassbookImageCommand As RelayCommand
	Public Property BrowseIdProofImageCommand As RelayCommand
	Public Property ClearIdProofImageCommand As RelayCommand
	Public Property FetchGstDetailsCommand As RelayCommand
#End Region

#Region "Document Image Browse/Clear Methods"
	''' <summary>
	''' Opens a file dialog that offers images, PDFs and all files, and stores the chosen full path.
	''' Cancelling leaves the current path as it was.
	''' </summary>
	Private Sub BrowsePassbookImage()
		Dim ofd As New Microsoft.Win32.OpenFileDialog
		ofd.Filter = "Image Files (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|PDF Files (*.pdf)|*.pdf|All Files (*.*)|*.*"
		If ofd.ShowDialog() = True Then
			PassbookImage = ofd.FileName
		End If
	End Sub
	Private Sub ClearPassbookImage()
		PassbookImage = ""
	End Sub
	Private Sub BrowseIdProofImage()
		Dim ofd As New Microsoft.Win32.OpenFileDialog
		ofd.Filter = "Image Files (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|PDF Files (*.pdf)|*.pdf|All Files (*.*)|*.*"
		If ofd.ShowDialog() = True Then
			IdProofImage = ofd.FileName
		End If
	End Sub
	Private Sub ClearIdProofImage()
		IdProofImage = ""
	End Sub
#End Region

#Region "Database Methods"
	''' <summary>
	''' Table 0 of the result set is the ledger list and table 1 the groups. A missing table becomes
	''' an empty DataTable. The list is filtered again, and the first visible row is selected only
	''' when nothing is selected yet.
	''' </summary>
	Private Sub LoadData()
		Try
			Dim ds = DBHelper.ExecuteAccLedgerDataSet("SELECT", Nothing)
			Dim dt = If(ds IsNot Nothing AndAlso ds.Tables.Count > 0, ds.Tables(0), New DataTable())
			_rawLedgersTable = dt

			Dim dtgrp = If(ds IsNot Nothing AndAlso ds.Tables.Count > 1, ds.Tables(1), New DataTable())
			GroupsLookup = dtgrp.DefaultView

			If dtgrp IsNot Nothing Then
				' The ALL row goes into a copy, so GroupsLookup (the form's group choices) never
				' contains it while FilterGroupsLookup starts with it.
				Dim dtGroupsWithAll = dtgrp.Copy()
				Dim allGroup = dtGroupsWithAll.NewRow()
				allGroup("Gid") = "ALL"
				allGroup("Gname") = "-- ALL GROUPS --"
				dtGroupsWithAll.Rows.InsertAt(allGroup, 0)
				FilterGroupsLookup = dtGroupsWithAll.DefaultView
			End If

			ApplyFilter()

			' Also lets DeleteLedger, which clears the selection first, land on the first
			' remaining row after reload.
			If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso SelectedLedger Is Nothing AndAlso LedgersList IsNot Nothing AndAlso LedgersList.Count > 0 Then
				SelectedLedger = LedgersList.Item(0)
			End If
		Catch ex As Exception
			' Load errors are reported and leave the previous table and view in place.
			MessageBoxHelper.MsgBox("Error loading account ledgers: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
		End Try
	End Sub

	''' <summary>
	''' Builds one DataView RowFilter by joining the active conditions with AND. For example, search
	''' "ab", type SUPPLIER and group ALL give "(AcCode LIKE '%ab%' OR ...) AND LedgerType =
	''' 'SUPPLIER'". If the filter throws, the count text falls back to the total row count.
	''' </summary>
	Private Sub ApplyFilter()
		If _rawLedgersTable Is Nothing Then Return
		Try
			Dim filters As New List(Of String)()
			If Not String.IsNullOrWhiteSpace(SearchText) Then
				' Quotes are doubled, and [, % and * are bracketed so they match literally in a
				' DataView LIKE. For example, O'NEIL becomes O''NEIL and 50% becomes 50[%].
				Dim escaped = SearchText.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
				' The same escaped text is matched against six columns, so a hit in any one of
				' them keeps the row.
				filters.Add(String.Format("(AcCode LIKE '%{0}%' OR AcName LIKE '%{1}%' OR Gname LIKE '%{2}%' OR GSTIN LIKE '%{3}%' OR Mobile LIKE '%{4}%' OR LedgerType LIKE '%{5}%')", escaped, escaped, escaped, escaped, escaped, escaped))
			End If
			If Not String.IsNullOrWhiteSpace(SelectedFilterType) AndAlso SelectedFilterType <> "ALL" Then
				' Quotes are doubled so a value containing an apostrophe stays inside the string
				' literal.
				filters.Add(String.Format("LedgerType = '{0}'", SelectedFilterType.Replace("'", "''")))
			End If
			If Not String.IsNullOrWhiteSpace(SelectedFilterGid) AndAlso SelectedFilterGid <> "ALL" Then
				filters.Add(String.Format("Gid = '{0}'", SelectedFilterGid.Replace("'", "''")))
			End If
			' An empty filter shows every row of the table.
			Dim rowFilter As String = If(filters.Count > 0, String.Join(" AND ", filters), "")
			_rawLedgersTable.DefaultView.RowFilter = rowFilter
			LedgersList = _rawLedgersTable.DefaultView
			' Shows visible rows against total rows, for example "Showing 12 of 240 Ledgers".
			RecordCountText = String.Format("Showing {0:N0} of {1:N0} Ledgers", _rawLedgersTable.DefaultView.Count, _rawLedgersTable.Rows.Count)
		Catch ex As Exception
			RecordCountText = String.Format("Showing {0:N0} Ledgers", _rawLedgersTable.Rows.Count)
		End Try
	End Sub

	''' <summary>
	''' Each of the three setters re-filters on its own, so a reset can run ApplyFilter up to three
	''' times.
	''' </summary>
	Private Sub ResetSearch()
		SearchText = ""
		SelectedFilterType = "ALL"
		SelectedFilterGid = "ALL"
	End Sub

	''' <summary>
	''' Resets every form field to a blank new-record state. Blanking Pin starts no lookup because
	''' the Pin setter needs six characters. Setting SelectedLedger to Nothing last makes its setter
	''' call ClearForm again once, and that second pass ends because the selection is already
	''' Nothing.
	''' </summary>
	Private Sub ClearForm()
		AcCode = ""
		AcName = ""
		Gid = ""
		TradeName = ""
		LegalName = ""
		RegistrationStatus = ""
		TaxpayerType = ""
		ConstitutionOfBusiness = ""
		FetchGstStatusMessage = ""
		OpeningDr = 0D
		OpeningCr = 0D
		Mobile = ""
		Email = ""
		GSTIN = ""
		PAN = ""
		Address1 = ""
		Address2 = ""
		Address3 = ""
		Post = ""
		PostOfficesList.Clear()
		Pin = ""
		District = ""
		State = ""
		StateCode = ""
		' TDS fields are zeroed after the type is set, so a new record starts at zero. Choosing
		' SUPPLIER later still fills the defaults, because that setter replaces only zero values.
		LedgerType = "GENERAL"
		IsActive = True
		TdsThreshold = 0D
		TdsPercent = 0D
		PassbookImage = ""
		IdProofImage = ""
		CreditDays = 0
		CreditLimit = 0D
		IsAddressExpanded = False
		IsGstExpanded = False
		IsKycExpanded = False
		IsLocked = False
		IsEditMode = False
		SelectedLedger = Nothing
	End Sub

	''' <summary>
	''' Checks run in order: lock and role, code, name, group, then confirmation of a duplicate
	''' GSTIN. After that, credit is zeroed for non-credit types and the SAVE call is made. Any
	''' failed check returns before the database is touched.
	''' </summary>
	Private Sub SaveLedger()
		If IsLocked AndAlso Not IsSuperUserOrAdmin Then
			CustomMessageBox.ShowBox("This account is a protected system head (Purchase/Sales/Tax). Only a Super User or Administrator can modify it.", MsgBoxStyle.Exclamation, "Access Restricted", Nothing)
			Return
		End If
		If String.IsNullOrWhiteSpace(AcCode) Then
			MessageBoxHelper.MsgBox("Please enter a valid Account Code.", MsgBoxStyle.Exclamation, "Validation Error")
			Return
		End If
		If String.IsNullOrWhiteSpace(AcName) Then
			MessageBoxHelper.MsgBox("Please enter an Account Name.", MsgBoxStyle.Exclamation, "Validation Error")
			Return
		End If
		If String.IsNullOrEmpty(Gid) Then
			MessageBoxHelper.MsgBox("Please select an Account Group.", MsgBoxStyle.Exclamation, "Validation Error")
			Return
		End If

		If Not String.IsNullOrWhiteSpace(GSTIN) Then
			' The tuple holds a found flag (Item1), the other ledger's code (Item2) and its name
			' (Item3), as used in the message below.
			Dim existingInfo = GstinLookupService.CheckExistingGstin(GSTIN, AcCode)
			If existingInfo.Item1 Then
				Dim dupMsg As String = String.Format("Warning: GSTIN '{0}' is already registered under Ledger '{1}' (Code: {2}).", GSTIN.Trim().ToUpper(), existingInfo.Item3, existingInfo.Item2) & vbCrLf & vbCrLf & "Do you still want to proceed saving this duplicate GSTIN?"
				Dim res As MsgBoxResult = CustomMessageBox.ShowBox(dupMsg, MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Duplicate GSTIN Warning", Nothing)
				If res <> MsgBoxResult.Yes Then
					Return
				End If
			End If
		End If

		' Credit values are zeroed again here, even if they were set before the type changed.
		If Not CanSetCreditPeriod Then
			CreditDays = 0
			CreditLimit = 0D
		End If

		Try
			' CreditDays and CreditPeriod carry the same value because they share one field.
			' IsActive is sent as 1 or 0.
			Dim paramDict = New Dictionary(Of String, Object) From {
				{"AcCode", AcCode},
				{"AcName", AcName},
				{"Gid", Gid},
				{"TradeName", TradeName},
				{"LegalName", LegalName},
				{"RegistrationStatus", RegistrationStatus},
				{"TaxpayerType", TaxpayerType},
				{"Constitution", ConstitutionOfBusiness},
				{"OpeningDr", OpeningDr},
				{"OpeningCr", OpeningCr},
				{"CreditDays", CreditDays},
				{"CreditPeriod", CreditPeriod},
				{"CreditLimit", CreditLimit},
				{"Mobile", Mobile},
				{"Email", Email},
				{"GSTIN", GSTIN},
				{"PAN", PAN},
				{"Address1", Address1},
				{"Address2", Address2},
				{"Address3", Address3},
				{"Post", Post},
				{"Pin", Pin},
				{"District", District},
				{"State", State},
				{"StateCode", StateCode},
				{"LedgerType", LedgerType},
				{"IsActive", If(IsActive, 1, 0)},
				{"TdsThreshold", TdsThreshold},
				{"TdsPercent", TdsPercent},
				{"PassbookImage", PassbookImage},
				{"IdProofImage", IdProofImage}
			}
			DBHelper.ExecuteAccLedger("SAVE", paramDict)
			' Reloads so the list shows the saved row. LoadData catches its own errors, so the
			' success box still follows a failed reload.
			LoadData()
			CustomMessageBox.ShowBox("Account Ledger details saved successfully!", MsgBoxStyle.Information, "Success", Nothing)
		Catch ex As Exception
			CustomMessageBox.ShowBox("Error saving account ledger: " & ex.Message, MsgBoxStyle.Critical, "Database Error", Nothing)
		End Try
	End Sub

	''' <summary>
	''' Takes the code and name from the selected row rather than the form fields, so edits to
	''' AcCode in the form do not change which record is deleted. A locked account is refused
	''' whatever the user's role.
	''' </summary>
	Private Sub DeleteLedger()
		If SelectedLedger Is Nothing Then Return
		If IsLocked Then
			CustomMessageBox.ShowBox("This account is a protected system head (Purchase/Sales/Tax) and cannot be deleted.", MsgBoxStyle.Critical, "Action Restricted", Nothing)
			Return
		End If
		Dim sCode As String = SelectedLedger("AcCode").ToString()
		Dim sName As String = SelectedLedger("AcName").ToString()
		Dim result As MsgBoxResult = MessageBoxHelper.MsgBox(String.Format("Are you sure you want to delete account ledger '{0}' ({1})?", sName, sCode), MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Confirm Delete")
		If result = MsgBoxResult.Yes Then
			Try
				Dim param = New Dictionary(Of String, Object) From {
					{"AcCode", sCode}
				}
				DBHelper.ExecuteAccLedger("DELETE", param)
				' The form is cleared before reloading, so LoadData's auto-select sees no
				' selection and picks the first remaining row.
				ClearForm()
				LoadData()
				MessageBoxHelper.MsgBox("Account Ledger deleted successfully.", MsgBoxStyle.Information, "Deleted")
			Catch ex As Exception
				MessageBoxHelper.MsgBox("Error deleting account ledger: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
			End Try
		End If
	End Sub

	''' <summary>
	''' Async Sub so it can serve as a command handler. The GSTIN is normalised and its format
	''' validated, and a duplicate only produces a notice. The service result is then written into
	''' the form, from a chosen branch when branches exist or from the top-level fields otherwise.
	''' Most fields are replaced only by non-blank values.
	''' </summary>
	Public Async Sub ExecuteFetchGstDetails()
		Dim gstinInput As String = GSTIN
		If String.IsNullOrWhiteSpace(gstinInput) Then
			CustomMessageBox.ShowBox("Please enter a 15-character GSTIN.", MsgBoxStyle.Information, "GSTIN Required", Nothing)
			Return
		End If

		Dim cleanGstin = gstinInput.Trim().ToUpper()
		' Writes the trimmed, upper-cased GSTIN back, so the form holds exactly the value that was
		' looked up.
		GSTIN = cleanGstin

		' Validate GSTIN Format via service
		If Not GstinLookupService.IsValidGstin(cleanGstin) Then
			CustomMessageBox.ShowBox("Invalid GSTIN format! GSTIN must be 15 characters (e.g. 33AAAAA0000A1Z5).", MsgBoxStyle.Exclamation, "Validation Error", Nothing)
			Return
		End If

		' Perform duplicate check via service
		Dim existing = GstinLookupService.CheckExistingGstin(cleanGstin, AcCode)
		' Unlike SaveLedger, a duplicate here only informs the user and the lookup continues.
		If existing.Item1 Then
			Dim dupMsg = String.Format("Notice: GSTIN '{0}' already exists under Ledger '{1}' (Code: {2}).", cleanGstin, existing.Item3, existing.Item2)
			CustomMessageBox.ShowBox(dupMsg, MsgBoxStyle.Exclamation, "Duplicate GSTIN Found", Nothing)
		End If

		Try
			IsFetchingGstin = True
			FetchGstStatusMessage = "Fetching GSTIN Details..."

			Dim result As GstinDetailsResult = Await GstinLookupService.FetchGstinDetailsAsync(cleanGstin)
			' Ledgers already stored with this GSTIN are added to result.Branches before the
			' success check, so they count toward the branch choice below.
			GstinLookupService.AppendExistingDatabaseLedgerBranches(cleanGstin, AcCode, result.Branches)

			If result.IsSuccess Then
				LegalName = result.LegalName
				RegistrationStatus = result.Status
				TaxpayerType = result.TaxpayerType
				ConstitutionOfBusiness = result.Constitution

				If Not String.IsNullOrWhiteSpace(result.Pan) Then
					PAN = result.Pan
				End If

				' Check if branches exist (used for selection flow)
				Dim selectedBranch As GstBranchOption = Nothing
				' With several branches the user picks one in a modal owned by the main window.
				' The branch is used only when ShowDialog returns True and a branch is selected.
				' False or no result takes the cancel path.
				If result.Branches.Count > 1 Then
					Dim selDialog As New GstBranchSelectionModal(cleanGstin, result.Branches)
					If Application.Current.MainWindow IsNot Nothing Then
						selDialog.Owner = Application.Current.MainWindow
					End If
					Dim dialogRes = selDialog.ShowDialog()
					If (Not dialogRes.HasValue OrElse dialogRes.Value) AndAlso selDialog.SelectedBranch IsNot Nothing AndAlso dialogRes.HasValue Then
						selectedBranch = selDialog.SelectedBranch
					Else
						FetchGstStatusMessage = "Branch selection cancelled."
						IsFetchingGstin = False
						Return
					End If
				ElseIf result.Branches.Count = 1 Then
					' A single branch is used directly, without asking.
					selectedBranch = result.Branches(0)
				End If

				If selectedBranch IsNot Nothing Then
					' Populate from selection
					TradeName = selectedBranch.TradeName
					If Not String.IsNullOrWhiteSpace(selectedBranch.LegalName) Then LegalName = selectedBranch.LegalName
					If Not String.IsNullOrWhiteSpace(selectedBranch.AddressLine1) Then Address1 = selectedBranch.AddressLine1
					If Not String.IsNullOrWhiteSpace(selectedBranch.AddressLine2) Then Address2 = selectedBranch.AddressLine2
					' The branch's city fills the Post field.
					If Not String.IsNullOrWhiteSpace(selectedBranch.City) Then Post = selectedBranch.City
					If Not String.IsNullOrWhiteSpace(selectedBranch.District) Then District = selectedBranch.District
					If Not String.IsNullOrWhiteSpace(selectedBranch.State) Then State = selectedBranch.State
					If Not String.IsNullOrWhiteSpace(selectedBranch.StateCode) Then StateCode = selectedBranch.StateCode
					' A six-character pin here can start a pincode lookup, which may later replace
					' Post, District, State and StateCode with postal data.
					If Not String.IsNullOrWhiteSpace(selectedBranch.PinCode) Then Pin = selectedBranch.PinCode
					If Not String.IsNullOrWhiteSpace(selectedBranch.Pan) Then PAN = selectedBranch.Pan
					' AcName prefers the trade name and falls back to the legal name. If both are
					' blank, the current AcName stays.
					If Not String.IsNullOrWhiteSpace(selectedBranch.TradeName) Then
						AcName = selectedBranch.TradeName
					ElseIf Not String.IsNullOrWhiteSpace(selectedBranch.LegalName) Then
						AcName = selectedBranch.LegalName
					End If
					FetchGstStatusMessage = String.Format("Selected location details loaded for {0}!", selectedBranch.DisplayTitle)
				Else
					' No branches fallback
					TradeName = result.TradeName
					If Not String.IsNullOrWhiteSpace(result.AddressLine1) Then Address1 = result.AddressLine1
					If Not String.IsNullOrWhiteSpace(result.AddressLine2) Then Address2 = result.AddressLine2
					If Not String.IsNullOrWhiteSpace(result.City) Then Post = result.City
					If Not String.IsNullOrWhiteSpace(result.District) Then District = result.District
					If Not String.IsNullOrWhiteSpace(result.State) Then State = result.State
					If Not String.IsNullOrWhiteSpace(result.StateCode) Then StateCode = result.StateCode
					If Not String.IsNullOrWhiteSpace(result.PinCode) Then Pin = result.PinCode

					If Not String.IsNullOrWhiteSpace(result.TradeName) Then
						AcName = result.TradeName
					ElseIf Not String.IsNullOrWhiteSpace(result.LegalName) Then
						AcName = result.LegalName
					End If
					FetchGstStatusMessage = String.Format("GSTIN details auto-populated for {0}!", result.PreferredLedgerName)
				End If
			Else
				' A lookup that returns without success is reported with the service's message.
				' Exceptions are handled separately below.
				CustomMessageBox.ShowBox("Unable to fetch GSTIN details: " & result.ErrorMessage, MsgBoxStyle.Exclamation, "GST Lookup Warning", Nothing)
				FetchGstStatusMessage = "GST Lookup Failed: " & result.ErrorMessage
			End If
		Catch ex As Exception
			CustomMessageBox.ShowBox("Error during GST lookup: " & ex.Message, MsgBoxStyle.Critical, "Error", Nothing)
			FetchGstStatusMessage = "Error fetching GSTIN."
		Finally
			' Runs on every exit from the Try, including the branch-cancel return, so the busy
			' flag is always cleared.
			IsFetchingGstin = False
		End Try
	End Sub

	''' <summary>
	''' Accepts only a six-character numeric pin. The JSON response must be an array whose first
	''' element has Status "Success" and a non-empty PostOffice array of objects with Name, District
	''' and State. Any failure along the way, including a missing property, is caught and ignored,
	''' leaving the fields unchanged.
	''' </summary>
	Private Async Function FetchPincodeDetails(pincode As String) As Task
		If String.IsNullOrWhiteSpace(pincode) OrElse pincode.Length <> 6 OrElse Not IsNumeric(pincode) Then Return

		Try
			' The pin is appended straight to the configured base address.
			Dim apiUrl = AppUtils.PincodeApiUrl & pincode
			Using client As New HttpClient()
				Dim responseJson = Await client.GetStringAsync(apiUrl)
				If String.IsNullOrEmpty(responseJson) Then Return

				Using jsonDoc = JsonDocument.Parse(responseJson)
				Dim rootArr = jsonDoc.RootElement
				If rootArr.ValueKind = JsonValueKind.Array AndAlso rootArr.GetArrayLength() > 0 Then
					Dim firstRes = rootArr(0)
					' Only the first element of the response array is examined.
					Dim status = firstRes.GetProperty("Status").GetString()
					If status = "Success" Then
						Dim postOffices = firstRes.GetProperty("PostOffice")
						If postOffices.ValueKind = JsonValueKind.Array AndAlso postOffices.GetArrayLength() > 0 Then
							Dim firstPo = postOffices(0)
							' District and State come from the first post office. Every non-empty
							' name is collected upper-cased, for example two offices named A and B
							' give the list A, B.
							Dim postDistrict = firstPo.GetProperty("District").GetString()
							Dim postState = firstPo.GetProperty("State").GetString()
							Dim postName = firstPo.GetProperty("Name").GetString()
							Dim poNames As New List(Of String)()
							For Each poItem In postOffices.EnumerateArray()
								Dim name As String = poItem.GetProperty("Name").GetString()
								If Not String.IsNullOrEmpty(name) Then
									poNames.Add(name.ToUpper())
								End If
							Next

							' Switch to UI Thread dispatcher to update Observable Collection
							Application.Current.Dispatcher.BeginInvoke(New Action(Sub()
																					  ' Results for a pin that is no longer shown are ignored.
																					  If _pin.Trim() <> pincode Then Return
																					  ' Runs on the dispatcher so the ObservableCollection
																					  ' bound to the combo is changed on the thread that
																					  ' owns it.
																					  PostOfficesList.Clear()
																					  For Each poName In poNames
																						  PostOfficesList.Add(poName)
																					  Next

																					  ' Post becomes the first collected name, which for
																					  ' the example above is A.
																					  If PostOfficesList.Count > 0 Then
																						  Post = PostOfficesList.Item(0)
																					  Else
																						  Post = postName.ToUpper()
																					  End If

																					  District = postDistrict.ToUpper()
																					  State = postState.ToUpper()

																					  ' StateCode is updated only when the state name is
																					  ' found in StateCodeMap, case-insensitively. For
																					  ' example, "Tamil Nadu" matches "TAMIL NADU" and
																					  ' gives "33", while an unknown name keeps the
																					  ' previous code.
																					  If Not String.IsNullOrEmpty(postState) Then
																						  Dim stateCodeVal As String = ""
																						  If StateCodeMap.TryGetValue(postState, stateCodeVal) Then
																							  StateCode = stateCodeVal
																						  End If
																					  End If
																				  End Sub))
						End If
					End If
				End If
				End Using
			End Using
		Catch ex As Exception

		End Try
	End Function
#End Region
End Class

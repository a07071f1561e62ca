' Holds one row of barcoding data: item identity, weights, charges, rates, HUID codes, purchase
' reference and a list of stone rows. Each value is a property over a private field, and its
' setter goes through the inherited SetProperty. No property here computes another stored value,
' so Ntwt, MtlCost and TotalAmount keep whatever a caller writes until the caller updates them.
' The only derived value is HUIDCombined, which the two HUID setters keep current by raising its
' change notification themselves. The Original* properties keep a second set of weights and
' charges beside the edited ones, and nothing here syncs the two sets.
Imports System.Collections.ObjectModel

Partial Public Class BarcodingRowViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Serial number of the row, stored as given. Nothing here checks it for uniqueness or order
    ''' among rows.
    ''' </summary>
    Private _slNo As Integer
    Public Property SlNo As Integer
        Get
            Return _slNo
        End Get
        Set(value As Integer)
            ' The property name is passed as a string literal, so renaming the property means
            ' changing this text as well, or listeners keyed to the new name will not hear of
            ' changes.
            SetProperty(_slNo, value, "SlNo")
        End Set
    End Property

    ''' <summary>
    ''' String fields start as "" rather than Nothing, so a fresh row reads as empty text. Outside
    ''' the two HUID setters, an assigned Nothing is stored as it is.
    ''' </summary>
    Private _description As String = ""
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            SetProperty(_description, value, "Description")
        End Set
    End Property

    Private _unit As String = ""
    Public Property Unit As String
        Get
            Return _unit
        End Get
        Set(value As String)
            SetProperty(_unit, value, "Unit")
        End Set
    End Property

    ''' <summary>
    ''' Weights and money are Decimal, so sums such as 10.1 + 0.2 come out as exactly 10.3, without
    ''' the binary rounding of Double.
    ''' </summary>
    Private _grwt As Decimal = 0D
    Public Property Grwt As Decimal
        Get
            Return _grwt
        End Get
        Set(value As Decimal)
            SetProperty(_grwt, value, "Grwt")
        End Set
    End Property

    ' ── Original Values ──
    Private _originalGrwt As Decimal = 0D
    ''' <summary>
    ''' These Original* backing fields are declared apart from their properties further down. No
    ''' setter copies a current value, such as Stwt, into its Original counterpart, so the two stay
    ''' independent unless a caller copies one to the other.
    ''' </summary>
    Private _originalStwt As Decimal = 0D
    Private _originalDwt As Decimal = 0D
    Private _originalAdwt As Decimal = 0D
    Private _originalMchg As Decimal = 0D
    Private _originalSchg As Decimal = 0D
    Private _originalDchg As Decimal = 0D
    ' ── SERVICE COST FIELDS ──

    Private _serviceCost As Decimal = 0D
    ''' <summary>
    ''' Service cost is stored on its own. It is not added into TotalAmount or MtlCost by anything
    ''' in this class.
    ''' </summary>
    Public Property ServiceCost As Decimal
        Get
            Return _serviceCost
        End Get
        Set(value As Decimal)
            SetProperty(_serviceCost, value, "ServiceCost")
        End Set
    End Property

    Private _originalServiceCost As Decimal = 0D
    ''' <summary>
    ''' The second copy of ServiceCost. Like the other Original* values, it changes only when a
    ''' caller assigns it directly.
    ''' </summary>
    Public Property OriginalServiceCost As Decimal
        Get
            Return _originalServiceCost
        End Get
        Set(value As Decimal)
            SetProperty(_originalServiceCost, value, "OriginalServiceCost")
        End Set
    End Property

    ''' <summary>
    ''' Changing OriginalGrwt leaves Grwt untouched, and the reverse also holds.
    ''' </summary>
    Public Property OriginalGrwt As Decimal
        Get
            Return _originalGrwt
        End Get
        Set(value As Decimal)
            SetProperty(_originalGrwt, value, "OriginalGrwt")
        End Set
    End Property
    Public Property OriginalStwt As Decimal
        Get
            Return _originalStwt
        End Get
        Set(value As Decimal)
            SetProperty(_originalStwt, value, "OriginalStwt")
        End Set
    End Property
    Public Property OriginalDwt As Decimal
        Get
            Return _originalDwt
        End Get
        Set(value As Decimal)
            SetProperty(_originalDwt, value, "OriginalDwt")
        End Set
    End Property
    Public Property OriginalAdwt As Decimal
        Get
            Return _originalAdwt
        End Get
        Set(value As Decimal)
            SetProperty(_originalAdwt, value, "OriginalAdwt")
        End Set
    End Property
    Public Property OriginalMchg As Decimal
        Get
            Return _originalMchg
        End Get
        Set(value As Decimal)
            SetProperty(_originalMchg, value, "OriginalMchg")
        End Set
    End Property
    Public Property OriginalSchg As Decimal
        Get
            Return _originalSchg
        End Get
        Set(value As Decimal)
            SetProperty(_originalSchg, value, "OriginalSchg")
        End Set
    End Property
    Public Property OriginalDchg As Decimal
        Get
            Return _originalDchg
        End Get
        Set(value As Decimal)
            SetProperty(_originalDchg, value, "OriginalDchg")
        End Set
    End Property

    Private _stwt As Decimal = 0D
    Public Property Stwt As Decimal
        Get
            Return _stwt
        End Get
        Set(value As Decimal)
            SetProperty(_stwt, value, "Stwt")
        End Set
    End Property

    Private _dwt As Decimal = 0D
    Public Property Dwt As Decimal
        Get
            Return _dwt
        End Get
        Set(value As Decimal)
            SetProperty(_dwt, value, "Dwt")
        End Set
    End Property

    Private _adwt As Decimal = 0D
    Public Property Adwt As Decimal
        Get
            Return _adwt
        End Get
        Set(value As Decimal)
            SetProperty(_adwt, value, "Adwt")
        End Set
    End Property

    ''' <summary>
    ''' Net weight is not derived here from Grwt, Stwt, Dwt or Adwt. If those change, the caller
    ''' must recompute and assign Ntwt itself.
    ''' </summary>
    Private _ntwt As Decimal = 0D
    Public Property Ntwt As Decimal
        Get
            Return _ntwt
        End Get
        Set(value As Decimal)
            SetProperty(_ntwt, value, "Ntwt")
        End Set
    End Property

    ''' <summary>
    ''' Rate is independent of P_Rate. Setting one never updates the other.
    ''' </summary>
    Private _rate As Decimal = 0D
    Public Property Rate As Decimal
        Get
            Return _rate
        End Get
        Set(value As Decimal)
            SetProperty(_rate, value, "Rate")
        End Set
    End Property

    ''' <summary>
    ''' Purity is free text, with no format check or normalisation.
    ''' </summary>
    Private _purity As String = ""
    Public Property Purity As String
        Get
            Return _purity
        End Get
        Set(value As String)
            SetProperty(_purity, value, "Purity")
        End Set
    End Property

    Private _schg As Decimal = 0D
    Public Property Schg As Decimal
        Get
            Return _schg
        End Get
        Set(value As Decimal)
            SetProperty(_schg, value, "Schg")
        End Set
    End Property

    Private _dchg As Decimal = 0D
    Public Property Dchg As Decimal
        Get
            Return _dchg
        End Get
        Set(value As Decimal)
            SetProperty(_dchg, value, "Dchg")
        End Set
    End Property

    Private _mchg As Decimal = 0D
    Public Property Mchg As Decimal
        Get
            Return _mchg
        End Get
        Set(value As Decimal)
            SetProperty(_mchg, value, "Mchg")
        End Set
    End Property

    ''' <summary>
    ''' Metal cost is a stored figure only. Changing Rate or a weight does not recalculate it.
    ''' </summary>
    Private _mtlCost As Decimal = 0D
    Public Property MtlCost As Decimal
        Get
            Return _mtlCost
        End Get
        Set(value As Decimal)
            SetProperty(_mtlCost, value, "MtlCost")
        End Set
    End Property

    ''' <summary>
    ''' The total is never recomputed here. It stays at its last assigned value even after charges
    ''' or weights change.
    ''' </summary>
    Private _totalAmount As Decimal = 0D
    Public Property TotalAmount As Decimal
        Get
            Return _totalAmount
        End Get
        Set(value As Decimal)
            SetProperty(_totalAmount, value, "TotalAmount")
        End Set
    End Property

    ''' <summary>
    ''' Each row keeps its own flag. Setting it True on one row does not clear it on other rows.
    ''' </summary>
    Private _isActiveRow As Boolean = False
    Public Property IsActiveRow As Boolean
        Get
            Return _isActiveRow
        End Get
        Set(value As Boolean)
            SetProperty(_isActiveRow, value, "IsActiveRow")
        End Set
    End Property

    ' ── NEW FIELDS ──

    Private _barcode As String = ""
    ''' <summary>
    ''' Unlike Huid, the barcode is stored exactly as given, with no upper-casing and no conversion
    ''' of Nothing to "".
    ''' </summary>
    Public Property Barcode As String
        Get
            Return _barcode
        End Get
        Set(value As String)
            SetProperty(_barcode, value, "Barcode")
        End Set
    End Property

    Private _huid As String = ""
    Public Property Huid As String
        Get
            Return _huid
        End Get
        Set(value As String)
            ' If(value, "") turns Nothing into "" before ToUpper is called, so clearing the field
            ' cannot throw. For example, "ab12cd" is stored as "AB12CD". The extra notification is
            ' raised only when SetProperty returns True.
            If SetProperty(_huid, If(value, "").ToUpper(), "Huid") Then
                ' HUIDCombined has no field and no setter of its own, so without this call,
                ' anything bound to it would keep showing the old joined text.
                OnPropertyChanged(NameOf(HUIDCombined))
            End If
        End Set
    End Property
    Private _huid2 As String = ""
    Public Property Huid2 As String
        Get
            Return _huid2
        End Get
        Set(value As String)
            ' Same rules as Huid: Nothing becomes "", the text is upper-cased, and HUIDCombined is
            ' notified only when SetProperty returns True.
            If SetProperty(_huid2, If(value, "").ToUpper(), "Huid2") Then
                OnPropertyChanged(NameOf(HUIDCombined))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Computed on every read from the two stored codes. It returns both codes joined by a comma,
    ''' only the one that has content, or "" when neither has.
    ''' </summary>
    Public ReadOnly Property HUIDCombined As String

        Get

            ' Whitespace-only codes count as empty here, even though the setters store them. For
            ' example, Huid "AB12CD" with Huid2 "   " gives "AB12CD", while both set gives
            ' "AB12CD,EF34GH".
            If Not String.IsNullOrWhiteSpace(Huid) AndAlso Not String.IsNullOrWhiteSpace(Huid2) Then
                Return Huid & "," & Huid2

            ElseIf Not String.IsNullOrWhiteSpace(Huid) Then
                Return Huid

            ElseIf Not String.IsNullOrWhiteSpace(Huid2) Then
                Return Huid2

            Else
                Return ""
            End If

        End Get

    End Property

    Private _metal As String = ""
    Public Property Metal As String
        Get
            Return _metal
        End Get
        Set(value As String)
            SetProperty(_metal, value, "Metal")
        End Set
    End Property

    Private _item As String = ""
    Public Property Item As String
        Get
            Return _item
        End Get
        Set(value As String)
            SetProperty(_item, value, "Item")
        End Set
    End Property

    Private _make As String = ""
    Public Property Make As String
        Get
            Return _make
        End Get
        Set(value As String)
            SetProperty(_make, value, "Make")
        End Set
    End Property

    ''' <summary>
    ''' Stored as Decimal, with a default of 0D, and never validated here.
    ''' </summary>
    Private _dno As Decimal = 0D
    Public Property Dno As Decimal
        Get
            Return _dno
        End Get
        Set(value As Decimal)
            SetProperty(_dno, value, "Dno")
        End Set
    End Property

    Private _tagwt As Decimal = 0D
    Public Property Tagwt As Decimal
        Get
            Return _tagwt
        End Get
        Set(value As Decimal)
            SetProperty(_tagwt, value, "Tagwt")
        End Set
    End Property

    ''' <summary>
    ''' The S_ charge fields sit beside Schg, Dchg and Mchg with no link between them. No setter
    ''' copies or compares their values.
    ''' </summary>
    Private _sSchg As Decimal = 0D
    Public Property S_Schg As Decimal
        Get
            Return _sSchg
        End Get
        Set(value As Decimal)
            SetProperty(_sSchg, value, "S_Schg")
        End Set
    End Property

    Private _sDchg As Decimal = 0D
    Public Property S_Dchg As Decimal
        Get
            Return _sDchg
        End Get
        Set(value As Decimal)
            SetProperty(_sDchg, value, "S_Dchg")
        End Set
    End Property

    Private _sMchg As Decimal = 0D
    Public Property S_Mchg As Decimal
        Get
            Return _sMchg
        End Get
        Set(value As Decimal)
            SetProperty(_sMchg, value, "S_Mchg")
        End Set
    End Property

    ''' <summary>
    ''' The P_ rate and charge fields are likewise plain stored values. They are independent of Rate
    ''' and of the S_ fields.
    ''' </summary>
    Private _pRate As Decimal = 0D
    Public Property P_Rate As Decimal
        Get
            Return _pRate
        End Get
        Set(value As Decimal)
            SetProperty(_pRate, value, "P_Rate")
        End Set
    End Property

    Private _pSchg As Decimal = 0D
    Public Property P_Schg As Decimal
        Get
            Return _pSchg
        End Get
        Set(value As Decimal)
            SetProperty(_pSchg, value, "P_Schg")
        End Set
    End Property

    Private _pDchg As Decimal = 0D
    Public Property P_Dchg As Decimal
        Get
            Return _pDchg
        End Get
        Set(value As Decimal)
            SetProperty(_pDchg, value, "P_Dchg")
        End Set
    End Property

    Private _pMchg As Decimal = 0D
    Public Property P_Mchg As Decimal
        Get
            Return _pMchg
        End Get
        Set(value As Decimal)
            SetProperty(_pMchg, value, "P_Mchg")
        End Set
    End Property

    ' ── PURCHASE REFERENCE FIELDS ──

    Private _purchaseDetailSlNo As Integer = 0
    ''' <summary>
    ''' Defaults to 0 until a caller assigns a purchase detail serial number.
    ''' </summary>
    Public Property PurchaseDetailSlNo As Integer
        Get
            Return _purchaseDetailSlNo
        End Get
        Set(value As Integer)
            SetProperty(_purchaseDetailSlNo, value, "PurchaseDetailSlNo")
        End Set
    End Property

    Private _purchaseId As Integer = 0
    ''' <summary>
    ''' Defaults to 0 and is never checked against PurchaseDetailSlNo or DocType here.
    ''' </summary>
    Public Property PurchaseId As Integer
        Get
            Return _purchaseId
        End Get
        Set(value As Integer)
            SetProperty(_purchaseId, value, "PurchaseId")
        End Set
    End Property

    ''' <summary>
    ''' Every new row starts with DocType "PURCHASE", and keeps it unless a caller assigns another
    ''' value.
    ''' </summary>
    Private _docType As String = "PURCHASE"
    Public Property DocType As String
        Get
            Return _docType
        End Get
        Set(value As String)
            SetProperty(_docType, value, "DocType")
        End Set
    End Property

    Private _supplier As String = ""
    Public Property Supplier As String
        Get
            Return _supplier
        End Get
        Set(value As String)
            SetProperty(_supplier, value, "Supplier")
        End Set
    End Property

    ' ──  FIELDS ──

    Private _mcPer As Decimal = 0D
    ''' <summary>
    ''' Stored only. Nothing in this class applies McPer to Mchg, or LessPer to any weight or
    ''' amount.
    ''' </summary>
    Public Property McPer As Decimal
        Get
            Return _mcPer
        End Get
        Set(value As Decimal)
            SetProperty(_mcPer, value, "McPer")
        End Set
    End Property

    Private _lessPer As Decimal = 0D
    Public Property LessPer As Decimal
        Get
            Return _lessPer
        End Get
        Set(value As Decimal)
            SetProperty(_lessPer, value, "LessPer")
        End Set
    End Property

    Private _unitPrice As Decimal = 0D
    ''' <summary>
    ''' Unit price and GramRs are kept apart from Rate and TotalAmount. No setter ties them
    ''' together.
    ''' </summary>
    Public Property UnitPrice As Decimal
        Get
            Return _unitPrice
        End Get
        Set(value As Decimal)
            SetProperty(_unitPrice, value, "UnitPrice")
        End Set
    End Property


    Private _gramRs As Decimal = 0D
    Public Property GramRs As Decimal
        Get
            Return _gramRs
        End Get
        Set(value As Decimal)
            SetProperty(_gramRs, value, "GramRs")
        End Set
    End Property

    ''' <summary>
    ''' Although the type is nullable, the field starts at 0 rather than Nothing. On a fresh row,
    ''' HasValue is therefore True with value 0, and it becomes Nothing only when a caller assigns
    ''' Nothing.
    ''' </summary>
    Private _designId As Integer? = 0
    Public Property DesignId As Integer?
        Get
            Return _designId
        End Get
        Set(value As Integer?)
            SetProperty(_designId, value, "DesignId")
        End Set
    End Property
    ''' <summary>
    ''' The formula is kept as text and is not parsed or evaluated anywhere in this class.
    ''' </summary>
    Private _slSchgFormula As String = ""
    Public Property SlSchgFormula As String
        Get
            Return _slSchgFormula
        End Get
        Set(value As String)
            SetProperty(_slSchgFormula, value, "SlSchgFormula")
        End Set
    End Property
    ''' <summary>
    ''' Each row gets its own empty collection when it is constructed. Adding or removing stone rows
    ''' raises only the collection's own CollectionChanged, not PropertyChanged for StoneDetails.
    ''' </summary>
    Private _StoneDetails As New ObservableCollection(Of BarcodeStoneRowViewModel)()
    Public Property StoneDetails As ObservableCollection(Of BarcodeStoneRowViewModel)
        Get
            Return _StoneDetails
        End Get
        Set(value As ObservableCollection(Of BarcodeStoneRowViewModel))
            ' Like the other properties, assigning a new collection raises PropertyChanged,
            ' and Nothing is accepted as given.
            SetProperty(_StoneDetails, value, "StoneDetails")
        End Set
    End Property

End Class

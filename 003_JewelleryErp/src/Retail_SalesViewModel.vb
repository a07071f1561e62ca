Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data
Imports System.Globalization
Imports System.Windows
Imports GarsaVia.DBHelper

Partial Public Class Retail_SalesViewModel
    Inherits ViewModelBase
    Implements IDataErrorInfo

#Region "Private Fields"
    Private _slNo As Integer
    Private _description As String = ""
    Private _unit As Integer = 0
    Private _grwt As Decimal = 0D
    Private _stwt As Decimal = 0D
    Private _dwt As Decimal = 0D
    Private _adwt As Decimal = 0D
    Private _ntwt As Decimal = 0D
    Private _rate As Decimal = 0D
    Private _purity As String = ""
    Private _touch As Decimal = 0D
    Private _isTouchUserEntered As Boolean = False
    Private _pure As Decimal = 0D
    Private _schg As Decimal = 0D
    Private _dchg As Decimal = 0D
    Private _achg As Decimal = 0D
    Private _mchg As Decimal = 0D
    Private _mtlCost As Decimal = 0D
    Private _totalAmount As Decimal = 0D
    Private _barcode As String = ""
    Private _huid As String = ""
    Private _metal As String = ""
    Private _itemName As String = ""
    Private _make As String = ""
    Private _dno As Decimal = 0D
    Private _tagwt As Decimal = 0D
    Private _designId As Integer = 0
    Private _pSchg As Decimal = 0D
    Private _pDchg As Decimal = 0D
    Private _pMchg As Decimal = 0D
    Private _pRate As Decimal = 0D
    Private _mcPer As Decimal = 0D
    Private _lessPer As Decimal = 0D
    Private _unitPrice As Decimal = 0D
    Private _gramRs As Decimal = 0D
    Private _schgText As String = ""
    Private _isBarcodeEdited As Boolean = False
    Private _isBatchUpdating As Boolean = False
    Private _lastBarcodeLookupFailed As Boolean = False

    Public ReadOnly Property IsBatchUpdating As Boolean
        Get
            Return _isBatchUpdating
        End Get
    End Property

    Public Property LastBarcodeLookupFailed As Boolean
        Get
            Return _lastBarcodeLookupFailed
        End Get
        Set(value As Boolean)
            _lastBarcodeLookupFailed = value
        End Set
    End Property
    Private _isManual As Boolean = True
    Private _parent As Retail_MasterViewModel
    ' Instance-level per-row lists
    Private ReadOnly _rowMetalsList As New System.Collections.ObjectModel.ObservableCollection(Of String)()
    Public ReadOnly Property RowMetalsList As System.Collections.ObjectModel.ObservableCollection(Of String)
        Get
            Return _rowMetalsList
        End Get
    End Property

    Private ReadOnly _rowItemsList As New System.Collections.ObjectModel.ObservableCollection(Of String)()
    Public ReadOnly Property RowItemsList As System.Collections.ObjectModel.ObservableCollection(Of String)
        Get
            Return _rowItemsList
        End Get
    End Property

    Private ReadOnly _rowMakesList As New System.Collections.ObjectModel.ObservableCollection(Of String)()
    Public ReadOnly Property RowMakesList As System.Collections.ObjectModel.ObservableCollection(Of String)
        Get
            Return _rowMakesList
        End Get
    End Property

    Private ReadOnly _rowPuritiesList As New System.Collections.ObjectModel.ObservableCollection(Of String)()
    Public ReadOnly Property RowPuritiesList As System.Collections.ObjectModel.ObservableCollection(Of String)
        Get
            Return _rowPuritiesList
        End Get
    End Property
    Private _supplier As String = ""
#End Region

#Region "Original Barcode Data (for Sales - same as Sales Return)"
    ''' <summary>
    ''' Original Category from barcode database.
    ''' </summary>
    Public Property OrigCategory As String = ""

    ''' <summary>
    ''' Original Metal from barcode database.
    ''' </summary>
    Public Property OrigMetal As String = ""

    ''' <summary>
    ''' Original Item Name from barcode database.
    ''' </summary>
    Public Property OrigItemName As String = ""

    ''' <summary>
    ''' Original Make from barcode database.
    ''' </summary>
    Public Property OrigMake As String = ""

    ''' <summary>
    ''' Original Gross Weight from barcode database.
    ''' </summary>
    Public Property OrigGrwt As Decimal = 0D

    ''' <summary>
    ''' Original Stone Weight from barcode database.
    ''' </summary>
    Public Property OrigStwt As Decimal = 0D

    ''' <summary>
    ''' Original Stone Charges from barcode database.
    ''' </summary>
    Public Property OrigSchg As Decimal = 0D

    ''' <summary>
    ''' Original Making Charges from barcode database.
    ''' </summary>
    Public Property OrigMchg As Decimal = 0D


#End Region

#Region "Constructor"
    Public Sub New(parentViewModel As Retail_MasterViewModel)
        _parent = parentViewModel
        ' The metals list picks a default metal and cascades to items and makes. Purities are
        ' loaded separately because the Metal setter did not run.
        UpdateRowMetalsList()
        UpdateRowPuritiesList()
    End Sub
#End Region

#Region "Edit Permission"

    ''' <summary>
    ''' Checks if the current item can be edited based on DisableEdit flag.
    ''' </summary>
    Public Function CheckCanEdit() As Boolean
        ' Any exception makes the row read-only.
        Try
            ' If no barcode is scanned (manual entry), allow editing
            If String.IsNullOrEmpty(Me.Barcode) OrElse Me.Barcode = "0" Then
                Return True
            End If

            ' Check if item can be edited based on DisableEdit flag
            Dim curBranchId As Integer = BranchHelper.GetCurrentBranchId()
            Return DataCache.CanEditSetItem(Me.Metal, Me.ItemName, Me.Make, curBranchId)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True if row fields should be read-only.
    ''' </summary>
    Public ReadOnly Property IsRowReadOnly As Boolean
        Get
            ' If no barcode is scanned (manual entry), allow editing
            If String.IsNullOrEmpty(Me.Barcode) OrElse Me.Barcode = "0" Then
                ' The Setitem check runs again on every read of this property.
                Return False
            End If
            ' Check if item can be edited based on DisableEdit flag
            Return Not CheckCanEdit()
        End Get
    End Property

    ''' <summary>
    ''' Returns True if a barcode has been scanned/entered.
    ''' </summary>
    Public ReadOnly Property IsBarcodeScanned As Boolean
        Get
            Return Not String.IsNullOrEmpty(Me.Barcode) AndAlso Me.Barcode <> "0"
        End Get
    End Property

    ''' <summary>
    ''' Stores the raw Schg text input (supports formulas like "10*").
    ''' </summary>
    Public Property SchgText As String
        Get
            Return _schgText
        End Get
        Set(value As String)
            ' Nothing becomes "", so RecalculateSchg never sees a null text.
            If SetProperty(_schgText, If(value, ""), NameOf(SchgText)) Then
                ' Recalculate Schg when SchgText changes
                RecalculateSchg()
            End If
        End Set
    End Property
#End Region

#Region "Manual Entry Mode"
    Public Property IsManual As Boolean
        Get
            Return _isManual
        End Get
        Set(value As Boolean)
            If SetProperty(_isManual, value, NameOf(IsManual)) Then
                ' PopulateFromRow and ClearRow set _isManual directly, so this Unit reset runs
                ' only when IsManual is set from outside.
                If _isManual Then
                    ' Clear Unit when switching to Manual
                    _unit = 0
                    OnPropertyChanged(NameOf(Unit))
                End If
                OnPropertyChanged(NameOf(IsBarcodeScanned))
            End If
        End Set
    End Property
#End Region

#Region "Properties"
    Public Property SlNo As Integer
        Get
            Return _slNo
        End Get
        Set(value As Integer)
            SetProperty(_slNo, value, NameOf(SlNo))
        End Set
    End Property

    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            SetProperty(_description, value, NameOf(Description))
        End Set
    End Property

    Public Property Unit As Integer
        Get
            Return _unit
        End Get
        Set(value As Integer)
            ' Manual rows always hold Unit 0, and negative values become 0. Scanned rows start at
            ' 1 from PopulateFromRow.
            If IsManual Then
                value = 0
            ElseIf value < 0 Then
                value = 0
            End If
            If SetProperty(_unit, value, NameOf(Unit)) Then
                RecalculateRow()
            End If
        End Set
    End Property

    Public Property Grwt As Decimal
        Get
            Return _grwt
        End Get
        Set(value As Decimal)
            If SetProperty(_grwt, value, NameOf(Grwt)) Then
                RecalculateRow()
            End If
        End Set
    End Property

    Public Property Stwt As Decimal
        Get
            Return _stwt
        End Get
        Set(value As Decimal)
            If SetProperty(_stwt, value, NameOf(Stwt)) Then
                RecalculateRow()
                ' RecalculateRow may have cleared SchgText when Stwt dropped to zero, and
                ' IsSchgReadOnly depends on Stwt, so both are re-announced.
                OnPropertyChanged(NameOf(IsSchgReadOnly))
                OnPropertyChanged(NameOf(SchgText))
            End If
        End Set
    End Property

    Public Property Dwt As Decimal
        Get
            Return _dwt
        End Get
        Set(value As Decimal)
            If SetProperty(_dwt, value, NameOf(Dwt)) Then
                RecalculateRow()
            End If
        End Set
    End Property

    Public Property Adwt As Decimal
        Get
            Return _adwt
        End Get
        Set(value As Decimal)
            If SetProperty(_adwt, value, NameOf(Adwt)) Then
                RecalculateRow()
            End If
        End Set
    End Property

    Public Property Ntwt As Decimal
        Get
            Return _ntwt
        End Get
        Private Set(value As Decimal)
            ' Always update the value and trigger dependent calculations if the property changed.
            If SetProperty(_ntwt, value, NameOf(Ntwt)) Then
                RecalculatePure()
                RecalculateMchg()
            End If
        End Set
    End Property

    Public Property Rate As Decimal
        Get
            Return _rate
        End Get
        Set(value As Decimal)
            ' Cost, making charge and total all depend on Rate. RecalculateTotal also covers the
            ' case where neither of the first two changed its value.
            If SetProperty(_rate, value, NameOf(Rate)) Then
                RecalculateCost()
                RecalculateMchg()
                RecalculateTotal()
            End If
        End Set
    End Property

    Public Property IsBarcodeEdited As Boolean
        Get
            Return _isBarcodeEdited
        End Get
        Set(value As Boolean)
            SetProperty(_isBarcodeEdited, value, NameOf(IsBarcodeEdited))
        End Set
    End Property

    Public Property Supplier As String
        Get
            Return _supplier
        End Get
        Set(value As String)
            SetProperty(_supplier, value, NameOf(Supplier))
        End Set
    End Property

    ' The sales-return grid's BillNo and ActualUnits cells and its Units tooltip; neither the
    ' trial's save nor the amount reads them.
    Public Property BillNo As String = ""
    Public Property ActualPcs As Integer
    Public Property TagPcsTooltip As String
#End Region

#Region "Barcode Integration Properties"
    ''' <summary>
    ''' Design ID for the item.
    ''' </summary>
    Public Property DesignId As Integer
        Get
            Return _designId
        End Get
        Set(value As Integer)
            SetProperty(_designId, value, NameOf(DesignId))
        End Set
    End Property

    ''' <summary>
    ''' Previous Stone Charges (P_Schg) for pricing.
    ''' </summary>
    Public Property PSchg As Decimal
        Get
            Return _pSchg
        End Get
        Set(value As Decimal)
            SetProperty(_pSchg, value, NameOf(PSchg))
        End Set
    End Property

    ''' <summary>
    ''' Previous Diamond Charges (P_Dchg) for pricing.
    ''' </summary>
    Public Property PDchg As Decimal
        Get
            Return _pDchg
        End Get
        Set(value As Decimal)
            SetProperty(_pDchg, value, NameOf(PDchg))
        End Set
    End Property

    ''' <summary>
    ''' Previous Making Charges (P_Mchg) for pricing.
    ''' </summary>
    Public Property PMchg As Decimal
        Get
            Return _pMchg
        End Get
        Set(value As Decimal)
            SetProperty(_pMchg, value, NameOf(PMchg))
        End Set
    End Property

    ''' <summary>
    ''' Previous Rate Make Per Gram (P_Rate) for pricing.
    ''' </summary>
    Public Property PRate As Decimal
        Get
            Return _pRate
        End Get
        Set(value As Decimal)
            SetProperty(_pRate, value, NameOf(PRate))
        End Set
    End Property

    ''' <summary>
    ''' Current MC percentage (as percentage, e.g., 10.5 for 10.5%).
    ''' </summary>
    Public Property McPer As Decimal
        Get
            Return _mcPer
        End Get
        Set(value As Decimal)
            If SetProperty(_mcPer, value, NameOf(McPer)) Then
                RecalculateMchg()
                RecalculateTotal()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unit Price from Setitem.
    ''' </summary>
    Public ReadOnly Property UnitPrice As Decimal
        Get
            Return _unitPrice
        End Get
    End Property

    ''' <summary>
    ''' Gram Rs from Setitem (per-gram making charge).
    ''' </summary>
    Public ReadOnly Property GramRs As Decimal
        Get
            Return _gramRs
        End Get
    End Property
#End Region

#Region "Metal Purity & Cost Properties"
    Public Property Purity As String
        Get
            Return _purity
        End Get
        Set(value As String)
            Dim formattedPurity As String = DataCache.FormatPurityNumber(value)
            If SetProperty(_purity, formattedPurity, NameOf(Purity)) Then
                ' When purity changes, fetch and set pure touch and rate (if not manually overridden)
                UpdateTouchAndRateFromPurity()
            End If
        End Set
    End Property

    Public Property Touch As Decimal
        Get
            Return _touch
        End Get
        Set(value As Decimal)
            If SetProperty(_touch, value, NameOf(Touch)) Then
                ' Once set, this flag stays True until ClearRow, so later purity changes no longer
                ' replace Touch.
                _isTouchUserEntered = True
                RecalculateRate()
                RecalculatePure()
            End If
        End Set
    End Property

    Public Property Pure As Decimal
        Get
            Return _pure
        End Get
        Private Set(value As Decimal)
            If SetProperty(_pure, value, NameOf(Pure)) Then
                RecalculateCost()
            End If
        End Set
    End Property

    Public Property Schg As Decimal
        Get
            Return _schg
        End Get
        Set(value As Decimal)
            ' Any Schg assigned through this setter replaces SchgText with its F2 form, e.g. 4.5
            ' becomes "4.50", so a formula typed earlier is lost.
            If SetProperty(_schg, value, NameOf(Schg)) Then
                ' Auto-show evaluated value in text box so user doesn't need to click out to see result
                _schgText = value.ToString("F2")
                OnPropertyChanged(NameOf(SchgText))
                RecalculateTotal()
            End If
        End Set
    End Property

    Public Property Dchg As Decimal
        Get
            Return _dchg
        End Get
        Set(value As Decimal)
            If SetProperty(_dchg, value, NameOf(Dchg)) Then
                RecalculateTotal()
            End If
        End Set
    End Property

    Public Property Achg As Decimal
        Get
            Return _achg
        End Get
        Set(value As Decimal)
            If SetProperty(_achg, value, NameOf(Achg)) Then
                RecalculateTotal()
            End If
        End Set
    End Property

    Public Property Mchg As Decimal
        Get
            Return _mchg
        End Get
        Set(value As Decimal)
            If SetProperty(_mchg, value, NameOf(Mchg)) Then
                RecalculateTotal()
            End If
        End Set
    End Property

    Public Property MtlCost As Decimal
        Get
            Return _mtlCost
        End Get
        Private Set(value As Decimal)
            If SetProperty(_mtlCost, value, NameOf(MtlCost)) Then
                RecalculateTotal()
            End If
        End Set
    End Property
#End Region

#Region "Totals"
    Public Property TotalAmount As Decimal
        Get
            Return _totalAmount
        End Get
        Private Set(value As Decimal)
            If SetProperty(_totalAmount, value, NameOf(TotalAmount)) Then
                ' During PopulateFromRow and ClearRow the parent total is refreshed once at the
                ' end instead of on every change.
                If _parent IsNot Nothing AndAlso Not _isBatchUpdating Then
                    _parent.UpdateTotals()
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property IsSchgReadOnly As Boolean
        Get
            ' Stone charge is locked for scanned rows and for rows without stone weight, where
            ' RecalculateRow forces it to zero anyway.
            Return IsBarcodeScanned OrElse Stwt <= 0D
        End Get
    End Property
#End Region

#Region "Barcode Integration"
    Public Property Barcode As String
        Get
            Return _barcode
        End Get
        Set(value As String)
            If SetProperty(_barcode, If(value, ""), NameOf(Barcode)) Then
                ' Whitespace-only input clears the row, and ClearRow empties _barcode, so the box
                ' does not keep the spaces. Failed lookups also go through ClearRow, so a rejected
                ' barcode is removed from the row.
                If Not String.IsNullOrWhiteSpace(_barcode) Then
                    LookupBarcode(_barcode.Trim())
                Else
                    ClearRow()
                End If
                ' Notify that barcode scan status may have changed (affects Schg ReadOnly) and row editability
                OnPropertyChanged(NameOf(IsRowReadOnly))
                OnPropertyChanged(NameOf(IsBarcodeScanned))
            End If
        End Set
    End Property

    Public Property Huid As String
        Get
            Return _huid
        End Get
        Set(value As String)
            SetProperty(_huid, value, NameOf(Huid))
        End Set
    End Property

    Public Property Metal As String
        Get
            Return _metal
        End Get
        Set(value As String)
            ' A numeric entry is read as a metal code and replaced by its name. Unknown codes and
            ' plain names pass through, upper-cased.
            Dim resolved As String = ResolveMetalCode((If(value, "")).Trim())
            If SetProperty(_metal, resolved.ToUpper(), NameOf(Metal)) Then
                ' Cascade order is items (which rebuild makes), then purities, then Setitem
                ' settings, so RecalculateRow uses the settings for the new combination. A purity
                ' already set is kept even when the new metal does not list it; validation then
                ' reports it.
                UpdateRowItemsList()
                UpdateRowPuritiesList()
                LoadSetItemSettingsForManual()
                RecalculateRow()
                OnPropertyChanged(NameOf(IsRowReadOnly))
            End If
        End Set
    End Property

    Public Property ItemName As String
        Get
            Return _itemName
        End Get
        Set(value As String)
            ' Numeric codes are resolved against the current Metal, so Metal must be set first.
            Dim resolved As String = ResolveItemCode((If(value, "")).Trim())
            If SetProperty(_itemName, resolved.ToUpper(), NameOf(ItemName)) Then
                UpdateRowMakesList()
                LoadSetItemSettingsForManual()
                RecalculateRow()
                OnPropertyChanged(NameOf(IsRowReadOnly))
            End If
        End Set
    End Property

    Public Property Make As String
        Get
            Return _make
        End Get
        Set(value As String)
            Dim resolved As String = ResolveMakeCode((If(value, "")).Trim())
            If SetProperty(_make, resolved.ToUpper(), NameOf(Make)) Then
                LoadSetItemSettingsForManual()
                RecalculateRow()
                OnPropertyChanged(NameOf(IsRowReadOnly))
            End If
        End Set
    End Property

    Public Property Dno As Decimal
        Get
            Return _dno
        End Get
        Set(value As Decimal)
            SetProperty(_dno, value, NameOf(Dno))
        End Set
    End Property

    Public Property Tagwt As Decimal
        Get
            Return _tagwt
        End Get
        Set(value As Decimal)
            SetProperty(_tagwt, value, NameOf(Tagwt))
        End Set
    End Property

    Private Sub LookupBarcode(bc As String)
        If String.IsNullOrWhiteSpace(bc) Then Return

        ' Reset on each lookup and set True on every failure path, so callers can tell a cleared
        ' row from a successful scan.
        _lastBarcodeLookupFailed = False

        ' Prevent adding same barcode twice in the same trial (in-memory check)
        If _parent IsNot Nothing Then
            ' Me is skipped so the row being filled never matches itself. The match ignores case.
            For Each existingRow In _parent.SalesRows
                If existingRow IsNot Me AndAlso
                    Not String.IsNullOrEmpty(existingRow.Barcode) AndAlso
                    existingRow.Barcode.Trim().Equals(bc.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    MessageBox.Show($"Barcode '{bc}' is already added in this trial (Row {existingRow.SlNo})!",
                                    "Duplicate Barcode", MessageBoxButton.OK, MessageBoxImage.Warning)
                    ClearRow()
                    _lastBarcodeLookupFailed = True
                    Return
                End If
            Next
        End If

        Try
            Dim dt As System.Data.DataTable = ExecuteQuery(
            "sp_Sales_LookupBarcode",
            New Dictionary(Of String, Object) From {
                {"p_Barcode", bc}
            },
            True
        )

            If dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)

                ' When the setting is enabled, prevent the same barcode from being used in another trial.
                ' If the SP provides an ExistingTid column (recommended), use it and block duplicates even when
                ' a sales tempTran row is not found (e.g., after re-login / cleaned temp rows).
                If AppUtils.IsPreventDuplicateBarcodeAcrossTrials() Then
                    Dim currentTid As Long = If(_parent IsNot Nothing, _parent.TransactionId, 0)
                    Dim existingTid As Long = 0

                    ' The tid of a trial already holding the barcode comes from ExistingTid, then
                    ' Tid, and only when the result set has neither from a separate temp-sales
                    ' query.
                    If dt.Columns.Contains("ExistingTid") AndAlso Not IsDBNull(row("ExistingTid")) Then
                        existingTid = Convert.ToInt64(row("ExistingTid"))
                    ElseIf dt.Columns.Contains("Tid") AndAlso Not IsDBNull(row("Tid")) Then
                        existingTid = Convert.ToInt64(row("Tid"))
                    Else
                        ' Fallback: SP returns only stock definition (no TempTran duplicate lookup).
                        existingTid = BranchHelper.GetTidForBarcodeInTempSales(bc, currentTid)
                    End If

                    If existingTid > 0 Then
                        ' A barcode held by the current trial is allowed. Any holder is blocked
                        ' while this trial has no TransactionId yet, since a positive tid never
                        ' equals 0.
                        If currentTid <= 0 OrElse existingTid <> currentTid Then
                            MessageBox.Show($"Barcode '{bc}' is already used in Trial (TID: {existingTid})!",
                                            "Duplicate Barcode Across Trials", MessageBoxButton.OK, MessageBoxImage.Warning)
                            ClearRow()
                            _lastBarcodeLookupFailed = True
                            Return
                        End If
                    End If
                End If

                PopulateFromRow(row)
            Else
                MessageBox.Show($"Barcode '{bc}' not found in stock.", "Invalid Barcode", MessageBoxButton.OK, MessageBoxImage.Warning)
                ClearRow()
                _lastBarcodeLookupFailed = True
            End If

        Catch ex As Exception
            MessageBox.Show("Error looking up barcode: " & ex.Message, "Error",
                        MessageBoxButton.OK, MessageBoxImage.Error)
            ClearRow()
            _lastBarcodeLookupFailed = True
        End Try
    End Sub

    Private Sub PopulateFromRow(row As DataRow)
        ' Fields are written directly while _isBatchUpdating is set, so no setter runs its cascade
        ' and TotalAmount does not call the parent's UpdateTotals once per field. The Finally
        ' clears the flag even when a conversion throws.
        _isBatchUpdating = True
        Try
            ' IsManual must be False before the lists are rebuilt below. Otherwise the scanned
            ' Item and Make would be dropped from the row lists, and RecalculateRow would zero
            ' Dwt, Adwt, Dno and Dchg.
            _isManual = False

            ' Fetch row data from the result set
            ' Do NOT mark IsBarcodeEdited here — populating from DB is not a manual edit
            _isBarcodeEdited = False

            ' Metal, then Item, then Make must be resolved in this order. ResolveItemCode reads
            ' _metal, and ResolveMakeCode reads both _metal and _itemName to interpret a numeric
            ' code.
            _metal = ResolveMetalCode(If(Convert.ToString(row("Metal")), "").Trim()).ToUpper()
            _itemName = ResolveItemCode(If(Convert.ToString(row("Item")), "").Trim()).ToUpper()
            _make = ResolveMakeCode(If(Convert.ToString(row("Make")), "").Trim()).ToUpper()
            _unit = 1
            ' Convert.ToDecimal throws on a DBNull in these required columns. LookupBarcode
            ' catches it, shows the error and clears the row.
            _grwt = Convert.ToDecimal(row("Grwt"))
            _stwt = Convert.ToDecimal(row("Stwt"))
            _dwt = Convert.ToDecimal(row("Dwt"))
            _adwt = Convert.ToDecimal(row("Adwt"))
            _ntwt = Convert.ToDecimal(row("Ntwt"))
            _tagwt = Convert.ToDecimal(row("Tagwt"))
            _dno = Convert.ToDecimal(row("Dno"))
            _huid = Convert.ToString(row("Huid"))

            ' New fields from expanded SP
            _designId = If(row.Table.Columns.Contains("DesignId") AndAlso Not IsDBNull(row("DesignId")), Convert.ToInt32(row("DesignId")), 0)
            _pSchg = If(row.Table.Columns.Contains("P_Schg") AndAlso Not IsDBNull(row("P_Schg")), Convert.ToDecimal(row("P_Schg")), 0D)
            _pDchg = If(row.Table.Columns.Contains("P_Dchg") AndAlso Not IsDBNull(row("P_Dchg")), Convert.ToDecimal(row("P_Dchg")), 0D)
            _pMchg = If(row.Table.Columns.Contains("P_Mchg") AndAlso Not IsDBNull(row("P_Mchg")), Convert.ToDecimal(row("P_Mchg")), 0D)
            _pRate = If(row.Table.Columns.Contains("P_Rate") AndAlso Not IsDBNull(row("P_Rate")), Convert.ToDecimal(row("P_Rate")), 0D)

            ' The SP returns purity without type info
            Dim spPurity As String = Convert.ToString(row("Purity"))
            _purity = DataCache.FormatPurityNumber(spPurity)
            ' A missing P_Rate falls back to the purity rate. If that lookup throws, P_Rate stays
            ' 0.
            If _pRate = 0D Then
                Try
                    _pRate = DataCache.GetPurityRate(_metal, _purity)
                Catch ex As Exception

                End Try
            End If

            _mcPer = If(row.Table.Columns.Contains("McPer") AndAlso Not IsDBNull(row("McPer")), Convert.ToDecimal(row("McPer")), 0D)
            _lessPer = If(row.Table.Columns.Contains("LessPer") AndAlso Not IsDBNull(row("LessPer")), Convert.ToDecimal(row("LessPer")), 0D)
            _unitPrice = If(row.Table.Columns.Contains("UnitPrice") AndAlso Not IsDBNull(row("UnitPrice")), Convert.ToDecimal(row("UnitPrice")), 0D)
            _gramRs = If(row.Table.Columns.Contains("GramRs") AndAlso Not IsDBNull(row("GramRs")), Convert.ToDecimal(row("GramRs")), 0D)
            _schg = Convert.ToDecimal(row("S_Schg"))
            _dchg = Convert.ToDecimal(row("S_Dchg"))
            _mchg = Convert.ToDecimal(row("S_Mchg"))

            ' If the query already provides HasStones and updated Schg/Dchg, avoid double counting.
            If row.Table.Columns.Contains("HasStones") AndAlso Not IsDBNull(row("HasStones")) Then
                Dim hasStones As Integer = Convert.ToInt32(row("HasStones"))
                If hasStones > 0 Then
                    ' SP already returns calculated Schg/Dchg based on actual stones
                    If row.Table.Columns.Contains("CalcSchg") AndAlso Not IsDBNull(row("CalcSchg")) Then
                        _schg = Convert.ToDecimal(row("CalcSchg"))
                    End If
                    If row.Table.Columns.Contains("CalcDchg") AndAlso Not IsDBNull(row("CalcDchg")) Then
                        _dchg = Convert.ToDecimal(row("CalcDchg"))
                    End If
                End If
            Else
                ' Fallback: If the SP didn't compute stones, do a local lookup
                If _stwt > 0 OrElse _dwt > 0 OrElse _dno > 0 Then
                    RecalculateStonesFromBarcode(Barcode)
                End If
            End If

            _supplier = If(row.Table.Columns.Contains("Supplier") AndAlso Not IsDBNull(row("Supplier")), Convert.ToString(row("Supplier")), "")

            ' Store original barcode data for Sales (same as Sales Return - OrigCategory/OrigMetal etc.)
            OrigMetal = _metal
            OrigItemName = _itemName
            OrigMake = _make
            OrigGrwt = _grwt
            OrigStwt = _stwt
            OrigSchg = _schg
            OrigMchg = _mchg
            If _parent IsNot Nothing Then
                ' Category falls back to the bill category when the item has none.
                OrigCategory = _parent.GetCategoryNameForItem(OrigItemName)
                If String.IsNullOrEmpty(OrigCategory) Then
                    OrigCategory = _parent.BillCategory
                End If
            End If

            _schgText = _schg.ToString("F2")

            ' The Item and Make lists are rebuilt with the scanned values kept. _purity is already
            ' set, so UpdateRowPuritiesList only reformats it instead of choosing the first entry.
            UpdateRowItemsList()
            UpdateRowPuritiesList()

            ' Touch is taken from purity only when the user has not typed one. RecalculateRow then
            ' uses it for Pure, Rate and cost.
            UpdateTouchAndRateFromPurity()
            RecalculateRow()
        Finally
            _isBatchUpdating = False
        End Try

        ' String.Empty tells WPF that every property changed, which refreshes all bindings after
        ' the silent field writes. The parent totals are then updated once.
        OnPropertyChanged(String.Empty)
        If _parent IsNot Nothing Then
            _parent.UpdateTotals()
        End If
    End Sub

    Public Sub ClearRow()
        _isBatchUpdating = True
        Try
            ' Clearing returns the row to manual entry, and resetting _isTouchUserEntered lets
            ' purity drive Touch again.
            _isManual = True
            _barcode = ""
            _huid = ""
            _metal = ""
            _itemName = ""
            _make = ""
            _unit = 0
            _grwt = 0D
            _stwt = 0D
            _dwt = 0D
            _adwt = 0D
            _ntwt = 0D
            _tagwt = 0D
            _dno = 0D
            _purity = ""
            ' The purity list is emptied here while the metal, item and make lists are kept. It
            ' refills when UpdateRowPuritiesList runs.
            _rowPuritiesList.Clear()
            _touch = 0D
            _pure = 0D
            _schg = 0D
            _schgText = ""
            _dchg = 0D
            _achg = 0D
            _mchg = 0D
            _rate = 0D
            _mtlCost = 0D
            _totalAmount = 0D
            _isTouchUserEntered = False
            ' Clear new fields
            _mcPer = 0D
            _lessPer = 0D
            _unitPrice = 0D
            _gramRs = 0D
            _isBarcodeEdited = False
            _supplier = ""
            _designId = 0
            _pSchg = 0D
            _pDchg = 0D
            _pMchg = 0D
            _pRate = 0D
            ' Clear original barcode data
            OrigCategory = ""
            OrigMetal = ""
            OrigItemName = ""
            OrigMake = ""
            OrigGrwt = 0D
            OrigStwt = 0D
            OrigSchg = 0D
            OrigMchg = 0D
        Finally
            _isBatchUpdating = False
        End Try

        OnPropertyChanged(String.Empty)
        If _parent IsNot Nothing Then
            _parent.UpdateTotals()
        End If
    End Sub

    Public Sub RecalculateRow()
        ' If stone weight is zero, clear stone charges
        If Stwt <= 0D Then
            _schg = 0D
            _schgText = ""
            OnPropertyChanged(NameOf(Schg))
            OnPropertyChanged(NameOf(SchgText))
        End If

        ' Clear Dno, Dwt, Adwt and Dchg since they're only available in barcode mode, not manual mode
        If IsManual Then
            _dno = 0D
            _dwt = 0D
            _adwt = 0D
            _dchg = 0D
            OnPropertyChanged(NameOf(Dno))
            OnPropertyChanged(NameOf(Dwt))
            OnPropertyChanged(NameOf(Adwt))
            OnPropertyChanged(NameOf(Dchg))
            ' The Ntwt setter recalculates Pure and Mchg only when the value changes. The explicit
            ' calls below cover the case where Ntwt is unchanged but Touch, Rate or the bill mode
            ' has changed.
            Ntwt = Grwt - Stwt
        Else
            ' In barcode mode, Dwt reduces weight (Dwt / 5 for diamond conversion)
            Dim dwtCalc As Decimal = Dwt / 5D
            ' Example: Grwt 10, Stwt 0.5, Dwt 1.0, Adwt 0.2 gives Ntwt 10 - 0.5 - 0.2 - 0.2 = 9.1.
            Ntwt = Grwt - Stwt - dwtCalc - Adwt
        End If
        RecalculatePure()
        ' RecalculateRate runs before RecalculateCost and RecalculateMchg because both read Rate.
        ' In Unfixed mode a new Rate also triggers them through the Rate setter.
        RecalculateRate()
        RecalculateCost()
        RecalculateMchg()
        RecalculateTotal()
    End Sub

    ''' <summary>
    ''' Loads Setitem settings for manual (non-barcode) items.
    ''' Fetches McPer, UnitPrice, GramRs from Setitem based on Metal, ItemName, Make.
    ''' </summary>
    Private Sub LoadSetItemSettingsForManual()
        ' Scanned rows keep McPer, UnitPrice and GramRs from the barcode result. Without all of
        ' Metal, Item and Make, the settings are zeroed.
        If Not IsManual Then Return
        If String.IsNullOrEmpty(Metal) OrElse String.IsNullOrEmpty(ItemName) OrElse String.IsNullOrEmpty(Make) Then
            _mcPer = 0D
            _lessPer = 0D
            _unitPrice = 0D
            _gramRs = 0D
            OnPropertyChanged(NameOf(McPer))
            Return
        End If
        Try
            ' Get current branch ID for proper Setitem lookup
            Dim curBranchId As Integer = BranchHelper.GetCurrentBranchId()

            ' First try to get item-specific settings
            Dim itemRow As DataRow = DataCache.GetSetItemRow(Metal, ItemName, Make, curBranchId)
            If itemRow IsNot Nothing Then
                _mcPer = If(itemRow.Table.Columns.Contains("MCPer") AndAlso Not IsDBNull(itemRow("MCPer")), Convert.ToDecimal(itemRow("MCPer")), 0D)
                _lessPer = If(itemRow.Table.Columns.Contains("LessPer") AndAlso Not IsDBNull(itemRow("LessPer")), Convert.ToDecimal(itemRow("LessPer")), 0D)
                ' UnitPrice falls back to a UnitRate column when the row has no UnitPrice.
                _unitPrice = If(itemRow.Table.Columns.Contains("UnitPrice") AndAlso Not IsDBNull(itemRow("UnitPrice")), Convert.ToDecimal(itemRow("UnitPrice")), If(itemRow.Table.Columns.Contains("UnitRate") AndAlso Not IsDBNull(itemRow("UnitRate")), Convert.ToDecimal(itemRow("UnitRate")), 0D))
                _gramRs = If(itemRow.Table.Columns.Contains("GramRs") AndAlso Not IsDBNull(itemRow("GramRs")), Convert.ToDecimal(itemRow("GramRs")), 0D)
            Else
                ' No item-specific settings found - reset fields to 0
                _mcPer = 0D
                _lessPer = 0D
                _unitPrice = 0D
                _gramRs = 0D
            End If

            ' Only McPer is announced. Callers recalculate Mchg themselves.
            OnPropertyChanged(NameOf(McPer))
        Catch ex As Exception
            ' Use defaults on error
            _mcPer = 0D
            _lessPer = 0D
            _unitPrice = 0D
            _gramRs = 0D
            OnPropertyChanged(NameOf(McPer))
        End Try
    End Sub

    Private Sub RecalculateStonesFromBarcode(bc As String)
        If String.IsNullOrEmpty(bc) Then Return
        Try
            Dim dt As System.Data.DataTable = ExecuteQuery(
            "sp_Sales_GetStonesFromBarcode",
            New Dictionary(Of String, Object) From {
                {"p_Barcode", bc}
            },
            True
        )

            Dim totStoneSchg As Decimal = 0D
            Dim totDiaSchg As Decimal = 0D
            Dim hasStones As Boolean = False

            ' Stones of type "D" go to Dchg and all others to Schg, e.g. 500 on a stone and 1200
            ' on a diamond give Schg 500 and Dchg 1200. With no stone rows, or on any error, the
            ' values from the barcode result stay.
            For Each r As DataRow In dt.Rows
                hasStones = True
                Dim stoneChg As Decimal = If(IsDBNull(r("SChg")), 0D, Convert.ToDecimal(r("SChg")))
                If Convert.ToString(r("StoneType")).Trim().ToUpper() = "D" Then
                    totDiaSchg += stoneChg
                Else
                    totStoneSchg += stoneChg
                End If
            Next

            If hasStones Then
                ' Override existing Schg/Dchg with the totals from the stone details.
                _schg = totStoneSchg
                _dchg = totDiaSchg
                _schgText = _schg.ToString("F2")
                OnPropertyChanged(NameOf(Schg))
                OnPropertyChanged(NameOf(SchgText))
                OnPropertyChanged(NameOf(Dchg))
            End If
        Catch ex As Exception
            ' Ignore errors
        End Try
    End Sub
    ''' <summary>
    ''' Derives Mchg as the largest of the unit, percentage and per-gram charges. It runs after
    ''' every change to Grwt, Ntwt, Rate or McPer, so a making charge typed into Mchg is replaced on
    ''' the next such change.
    ''' </summary>
    Public Sub RecalculateMchg()
        ' If GrWt is 0, clear MChg
        If Grwt <= 0D Then
            ' Goes through the setter so the total follows. A row without gross weight never keeps
            ' a making charge.
            Mchg = 0D
            Return
        End If

        ' Auto-load Setitem settings for manual items when they haven't been loaded yet.
        If IsManual AndAlso _mcPer = 0D AndAlso _unitPrice = 0D AndAlso _gramRs = 0D Then
            ' Settings that are all zero are looked up again on every recalculation, since zeros
            ' cannot be told apart from not loaded.
            LoadSetItemSettingsForManual()
        End If

        ' Schedule B: totCost based on Ntwt (net weight) x Rate — no touch/purity needed
        Dim totCost As Decimal = Ntwt * Rate

        ' Example: Ntwt 10 at Rate 6000 gives totCost 60000. McPer 12 gives perMc 7200, GramRs 500
        ' gives gramMc 5000 and UnitPrice 3000 stays 3000, so Mchg is 7200. totCost always uses
        ' Ntwt, not Pure, in both bill modes.
        Dim unitMc As Decimal = _unitPrice
        Dim per As Decimal = _mcPer
        Dim perMc As Decimal = (totCost * per) / 100D
        Dim gramMc As Decimal = Ntwt * _gramRs

        ' Use the highest of unit, percentage and per-gram making charges
        Mchg = Math.Round(Math.Max(unitMc, Math.Max(perMc, gramMc)), 2)
    End Sub

    ''' <summary>
    ''' Writes _schg directly, not through the Schg setter, because that setter replaces _schgText
    ''' with the F2 value and would overwrite a formula such as "10*" in the text box.
    ''' </summary>
    Private Sub RecalculateSchg()
        Dim raw As String = _schgText
        ' Empty text is checked before stone weight, so clearing the box always zeroes Schg.
        If String.IsNullOrEmpty(raw) Then
            _schg = 0D
            OnPropertyChanged(NameOf(Schg))
            RecalculateTotal()
            Return
        End If

        ' If stone weight is zero, always set Schg to 0 (no stones, no charges)
        If Stwt <= 0D Then
            _schg = 0D
            _schgText = ""
            OnPropertyChanged(NameOf(SchgText))
            OnPropertyChanged(NameOf(Schg))
            RecalculateTotal()
            Return
        End If

        Try
            If raw.EndsWith("*") Then
                Dim perGramRate As Decimal
                ' A trailing "*" means a per-gram rate, so "10*" with Stwt 0.45 gives 4.50. Text
                ' that does not parse gives 0. Decimal.TryParse uses the current culture.
                If Decimal.TryParse(raw.Substring(0, raw.Length - 1), perGramRate) Then
                    ' X* means rate per gram - multiply by stone weight
                    _schg = Math.Round(perGramRate * Stwt, 2)
                Else
                    _schg = 0D
                End If
            Else
                Dim value As Decimal
                If Decimal.TryParse(raw, value) Then
                    _schg = Math.Round(value, 2)
                Else
                    _schg = 0D
                End If
            End If
        Catch
            _schg = 0D
        End Try

        OnPropertyChanged(NameOf(Schg))
        RecalculateTotal()
    End Sub

    Private Sub RecalculatePure()
        ' Rounded to three decimals, e.g. Ntwt 9.1 at Touch 91.67 gives 8.34197, stored as 8.342.
        Pure = Math.Round((Ntwt * Touch) / 100D, 3)
    End Sub

    Public Sub RecalculateCost()
        ' For Fixed bills (default) the charged metal cost is simply Ntwt x Rate.
        ' Pure x Rate was wrong for Fixed bills where Rate is a flat per-gram charge (e.g. 9000/gm)
        ' not the raw gold price. Unfixed bills also use Ntwt x Rate, because RecalculateRate
        ' already scales their rate by Touch.
        If _parent IsNot Nothing AndAlso String.Equals(_parent.BillMode, "Fixed", StringComparison.OrdinalIgnoreCase) Then
            ' Example: Ntwt 9.1 at Rate 6000 gives 54600 whatever the Touch.
            MtlCost = Ntwt * Rate
            Return
        End If

        ' In other modes a zero Touch falls back to net weight, so a row without purity still
        ' gets a cost. Example: Ntwt 9.1 at Touch 91.67 gives Pure 8.342 and, at Rate 6000,
        ' MtlCost 50052.
        If Touch = 0D OrElse (_parent IsNot Nothing AndAlso String.Equals(_parent.BillMode, "Unfixed", StringComparison.OrdinalIgnoreCase)) Then
            ' If Touch is 0, or the rate already carries the Touch, use Ntwt * Rate
            MtlCost = Ntwt * Rate
        Else
            ' Otherwise use Pure * Rate
            MtlCost = Pure * Rate
        End If
    End Sub

    Private Sub RecalculateTotal()
        ' Schedule B: Total = mtlCost + Schg + Dchg + Achg + MChg
        TotalAmount = MtlCost + Schg + Dchg + Achg + Mchg
    End Sub

    Public Sub RecalculateRate()
        ' Unfixed bills: derive the rate from the bill rate without tax, the bill purity and the touch.
        Dim billPurity As Decimal
        ' Outside Unfixed mode, or when the bill category is blank or BillPurity is not a positive
        ' number, Rate is left as it stands.
        If _parent IsNot Nothing AndAlso String.Equals(_parent.BillMode, "Unfixed", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.IsNullOrWhiteSpace(_parent.BillCategory) AndAlso Decimal.TryParse(_parent.BillPurity, billPurity) AndAlso billPurity > 0D Then
            ' Calculate Total Tax Percent
            Dim scgstRate As Decimal = 0D
            Dim igstRate As Decimal = 0D
            ' When the tax rates are not found, scgstRate is taken from the third value of the
            ' category GST rates.
            If Not DataCache.GetCategoryTaxRates(_parent.BillCategory, scgstRate, igstRate) Then
                scgstRate = DataCache.GetCategoryGstRates(_parent.BillCategory).Item3
            End If

            Dim totalTax As Decimal = 100D + scgstRate + igstRate
            ' Base Rate = BillRate without tax
            Dim baseRate As Decimal = If(totalTax > 0D, (_parent.BillRate * 100D) / totalTax, _parent.BillRate)
            ' Example: BillRate 10300 with scgstRate 3 and igstRate 0 gives totalTax 103 and
            ' baseRate 10000. With BillPurity 100 and Touch 75, Rate is 10000 / 100 x 75 =
            ' 7500.00.
            Rate = Math.Round(((baseRate / billPurity) * Touch), 2)
        End If
    End Sub

    Private Sub UpdateTouchAndRateFromPurity()
        ' When purity changes, always update Touch (Pure%)
        Dim parsed As Decimal
        If Not String.IsNullOrEmpty(Purity) AndAlso Decimal.TryParse(Purity, parsed) Then
            Dim pureTouch As Decimal = 0D

            ' Get Fineness (Pure%) from Purity table based on Karat
            Dim puritiesTable = If(_parent IsNot Nothing AndAlso _parent.PuritiesTable IsNot Nothing, _parent.PuritiesTable, DataCache.PuritiesTable)
            If puritiesTable IsNot Nothing Then
                ' First try to find by Karat (working purity like 18, 22, 24)
                Dim rows As DataRow() = puritiesTable.Select(String.Format("Karat = {0}", parsed.ToString(CultureInfo.InvariantCulture)))
                ' Karat is tried first, then Fineness. The Fineness of the first matching row is
                ' used.
                If rows.Length = 0 Then
                    ' Fallback: if no rows found by Karat, try by Fineness (for backward compatibility)
                    rows = puritiesTable.Select(String.Format("Fineness = {0}", parsed.ToString(CultureInfo.InvariantCulture)))
                End If
                If rows.Length > 0 Then
                    pureTouch = Convert.ToDecimal(rows(0)("Fineness"))
                End If
            End If

            ' If purity table lookup failed, calculate from Karat
            If pureTouch = 0D Then
                ' Purity is expected to be in Karat. Calculate Pure Touch%
                If parsed <= 24D Then
                    ' For 18k or 22k, calculate (18/24)*100 = 75, (22/24)*100 = 91.67
                    pureTouch = Math.Round((parsed / 24D) * 100D, 2)
                Else
                    ' Above 24, Pure = Purity
                    pureTouch = parsed
                End If
            End If

            ' Update Touch if we got a valid value and user hasn't manually edited it
            If Not _isTouchUserEntered AndAlso pureTouch > 0D Then
                ' Written to the field, not through Touch, because the Touch setter marks the
                ' value as user-entered and would stop later purity changes from updating it.
                _touch = pureTouch
                OnPropertyChanged(NameOf(Touch))
                RecalculateRate()
                RecalculatePure()
            End If
        End If
    End Sub
#End Region

#Region "Validation"
    ''' <summary>
    ''' Barcode rows always count as edited. A manual row counts only with gross or stone weight or
    ''' a positive total, so blank rows pass validation.
    ''' </summary>
    Public Function IsRowEdited() As Boolean
        ' A row with a barcode is always considered edited
        If String.IsNullOrWhiteSpace(Me.Barcode) OrElse Me.Barcode = "0" Then
            ' Without a barcode, the row is edited if it has weights or an amount
            If Me.Grwt <= 0D AndAlso Me.Stwt <= 0D Then
                Return Me.TotalAmount > 0D
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the first failing rule as a message, or "" when the row passes. Checks run in the
    ''' order Metal, Item, Make, Purity, weights, charges.
    ''' </summary>
    Public Function ValidateRow() As String
        ' Fully empty row is valid
        If Not IsRowEdited() Then Return ""

        ' If any field is filled, all validations apply
        If String.IsNullOrEmpty(Me.Metal) Then Return "Metal is required."
        Dim resolvedMetal As String = ResolveMetalCode(Me.Metal).ToUpper()
        If Not RowMetalsList.Contains(resolvedMetal) Then Return "Selected Metal is not applicable for this category."

        If String.IsNullOrEmpty(Me.ItemName) Then Return "Item Name is required."
        Dim resolvedItem As String = ResolveItemCode(Me.ItemName).ToUpper()
        If Not RowItemsList.Contains(resolvedItem) Then Return "Selected Item is not applicable."

        If String.IsNullOrEmpty(Me.Make) Then Return "Make is required."
        Dim resolvedMake As String = ResolveMakeCode(Me.Make).ToUpper()
        If Not RowMakesList.Contains(resolvedMake) Then Return "Selected Make is not applicable."

        ' Purity is mandatory for every item
        If String.IsNullOrEmpty(Me.Purity) Then Return "Purity is required."
        ' Compared as exact strings; both sides come from FormatPurityNumber.
        If Not RowPuritiesList.Contains(Me.Purity) Then Return "Selected Purity is not applicable."

        If Me.Grwt <= 0D Then Return "Gross Weight must be greater than zero."
        If Me.Stwt < 0D Then Return "Stone Weight cannot be negative."
        If Me.Ntwt <= 0D Then Return "Net Weight must be greater than zero."

        ' If stone weight is greater than zero, stone charges must be greater than zero
        If Me.Stwt > 0D AndAlso Me.Schg <= 0D Then Return "If stone weight is greater than zero, stone charges must be greater than zero."
        ' If stone weight is zero, stone charges should also be zero
        If Me.Stwt = 0D AndAlso Me.Schg <> 0D Then Return "If stone weight is zero, stone charges must be zero."

        If Me.Dwt > 0D AndAlso Me.Dchg <= 0D Then Return "If diamond carat is greater than zero, diamond charges must be greater than zero."

        If Me.Mchg <= 0D Then Return "Making charges (M.Chg) must be greater than zero."

        Return ""
    End Function

    ''' <summary>
    ''' Mirrors ValidateRow per column. Ntwt has no column entry and is reported under Grwt.
    ''' </summary>
    Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Untouched rows show no validation errors
            If Not IsRowEdited() Then
                Return ""
            End If

            Dim result As String = ""
            Select Case columnName
                Case NameOf(Grwt)
                    If Grwt <= 0D Then
                        result = "Gross Weight must be greater than zero."
                    ElseIf Ntwt <= 0D Then
                        result = "Net Weight must be greater than zero."
                    End If
                Case NameOf(Stwt)
                    If Stwt < 0D Then
                        result = "Stone Weight cannot be negative."
                    End If
                Case NameOf(Metal)
                    If String.IsNullOrEmpty(Me.Metal) Then
                        result = "Metal is required."
                    Else
                        Dim resolvedMetal As String = ResolveMetalCode(Me.Metal).ToUpper()
                        If Not RowMetalsList.Contains(resolvedMetal) Then
                            result = "Selected Metal is not applicable for this category."
                        End If
                    End If
                Case NameOf(ItemName)
                    If String.IsNullOrEmpty(Me.ItemName) Then
                        result = "Item Name is required."
                    Else
                        Dim resolvedItem As String = ResolveItemCode(Me.ItemName).ToUpper()
                        If Not RowItemsList.Contains(resolvedItem) Then
                            result = "Selected Item is not applicable."
                        End If
                    End If
                Case NameOf(Make)
                    If String.IsNullOrEmpty(Me.Make) Then
                        result = "Make is required."
                    Else
                        Dim resolvedMake As String = ResolveMakeCode(Me.Make).ToUpper()
                        If Not RowMakesList.Contains(resolvedMake) Then
                            result = "Selected Make is not applicable."
                        End If
                    End If
                Case NameOf(Purity)
                    ' Purity is mandatory for every item
                    If String.IsNullOrEmpty(Me.Purity) Then
                        result = "Purity is required."
                    ElseIf Not RowPuritiesList.Contains(Me.Purity) Then
                        result = "Selected Purity is not applicable."
                    End If
                Case NameOf(SchgText), NameOf(Schg)
                    ' If stone weight is greater than zero, stone charges must be greater than zero
                    If Stwt > 0D AndAlso Schg <= 0D Then
                        result = "If stone weight is greater than zero, stone charges must be greater than zero."
                        ' If stone weight is zero, stone charges should also be zero
                    ElseIf Stwt = 0D AndAlso Schg <> 0D Then
                        result = "If stone weight is zero, stone charges must be zero."
                    End If
                Case NameOf(Dchg)
                    If Dwt > 0D AndAlso Dchg <= 0D Then
                        result = "If diamond carat is greater than zero, diamond charges must be greater than zero."
                    End If
                Case NameOf(Mchg)
                    If Mchg <= 0D Then
                        result = "Making charges (Mchg) must be greater than zero."
                    End If
            End Select
            Return result
        End Get
    End Property
#End Region

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.[Error]
        Get
            ' No row-level error is exposed through IDataErrorInfo; ValidateRow gives it.
            Return Nothing
        End Get
    End Property

#Region "Per-Row Sync Helpers (mirror of parent list-sync)"
    ''' <summary>
    ''' Lists that already match, compared case-insensitively and in order, are left untouched so
    ''' bound controls see no change. Otherwise the whole list is replaced, which raises a Reset.
    ''' </summary>
    Private Sub SyncObservableList(targetList As System.Collections.ObjectModel.ObservableCollection(Of String), newItems As System.Collections.Generic.IEnumerable(Of String))
        Dim newList As List(Of String) = newItems.ToList()

        If targetList.Count = newList.Count Then
            Dim isMatch As Boolean = True
            For i As Integer = 0 To targetList.Count - 1
                If Not String.Equals(targetList(i), newList(i), StringComparison.OrdinalIgnoreCase) Then
                    isMatch = False
                    Exit For
                End If
            Next

            If isMatch Then
                Exit Sub ' Exit without modifying the ObservableCollection
            End If
        End If

        targetList.Clear()
        For Each entry In newList
            targetList.Add(entry)
        Next
    End Sub

    Public Sub UpdateRowMetalsList()
        ' Errors are swallowed, so a failing cache call leaves the lists as they were.
        Try
            Dim newMetals As New List(Of String)
            Dim metalsFromDb = DataCache.GetMetalsByCategory("")

            For Each dbMetal In metalsFromDb
                Dim trimmedMetal = dbMetal.Trim().ToUpper()
                If Not newMetals.Contains(trimmedMetal) Then
                    newMetals.Add(trimmedMetal)
                End If
            Next

            ' Preserve the current Metal if it exists and sync the list
            If Not String.IsNullOrWhiteSpace(_metal) Then
                If Not newMetals.Contains(_metal.Trim.ToUpper) Then
                    newMetals.Add(_metal.Trim.ToUpper)
                End If
            End If
            SyncObservableList(_rowMetalsList, newMetals)

            ' New rows get the first metal. _metal is written directly, so the Metal setter's
            ' cascade does not run and UpdateRowItemsList is called instead.
            If String.IsNullOrWhiteSpace(_metal) AndAlso _rowMetalsList.Count > 0 Then
                _metal = _rowMetalsList(0)
                OnPropertyChanged(NameOf(Metal))
            End If

            UpdateRowItemsList()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub UpdateRowItemsList()
        Try
            Dim currentMetal = If(_metal, "").Trim().ToUpper()
            Dim newItems As New List(Of String)
            Dim itemsFromDb = DataCache.GetItemsByMetal(currentMetal)

            For Each dbItem In itemsFromDb
                Dim trimmedItem = dbItem.Trim().ToUpper()
                If Not newItems.Contains(trimmedItem) Then
                    newItems.Add(trimmedItem)
                End If
            Next

            ' Preserve the current ItemName only in barcode (non-manual) mode.
            If Not IsManual AndAlso Not String.IsNullOrWhiteSpace(_itemName) Then
                If Not newItems.Contains(_itemName.Trim.ToUpper) Then
                    newItems.Add(_itemName.Trim.ToUpper)
                End If
            End If
            SyncObservableList(_rowItemsList, newItems)

            ' If the current ItemName is empty, or in manual mode not valid for this metal,
            ' default to first item in the new list.
            If String.IsNullOrWhiteSpace(_itemName) OrElse
               (IsManual AndAlso Not _rowItemsList.Contains(_itemName.Trim.ToUpper())) Then
                If _rowItemsList.Count > 0 Then
                    _itemName = _rowItemsList(0)
                    OnPropertyChanged(NameOf(ItemName))
                End If
            End If

            UpdateRowMakesList()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub UpdateRowMakesList()
        Try
            Dim currentMetal = If(_metal, "").Trim().ToUpper()
            Dim currentItemName = If(_itemName, "").Trim().ToUpper()
            Dim newMakes As New List(Of String)
            Dim makesFromDb = DataCache.GetMakesByMetalAndItem(currentMetal, currentItemName)

            For Each maker In makesFromDb
                Dim trimmedMaker = maker.Trim().ToUpper()
                If Not newMakes.Contains(trimmedMaker) Then
                    newMakes.Add(trimmedMaker)
                End If
            Next

            ' Preserve the current Make only in barcode (non-manual) mode.
            If Not IsManual AndAlso Not String.IsNullOrWhiteSpace(_make) Then
                If Not newMakes.Contains(_make.Trim.ToUpper) Then
                    newMakes.Add(_make.Trim.ToUpper)
                End If
            End If
            SyncObservableList(_rowMakesList, newMakes)

            ' If the current Make is empty, or in manual mode not valid,
            ' default to first make in the new list.
            If String.IsNullOrWhiteSpace(_make) OrElse
               (IsManual AndAlso Not _rowMakesList.Contains(_make.Trim.ToUpper())) Then
                If _rowMakesList.Count > 0 Then
                    _make = _rowMakesList(0)
                    OnPropertyChanged(NameOf(Make))
                End If
            End If

            ' Refresh Item Rates and Auto Mc when item changes
            If IsManual Then
                ' Manual rows reload McPer, UnitPrice and GramRs for the new item and make, so the
                ' making charge follows the selection. Scanned rows keep the values from the
                ' barcode.
                LoadSetItemSettingsForManual()
                RecalculateMchg()
                RecalculateTotal()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a metal code number into its name from the cache.
    ''' </summary>
    Public Function ResolveMetalCode(codeStr As String) As String
        ' IsNumeric accepts values such as "1.5" that Convert.ToInt32 rejects. The exception is
        ' caught and the text is returned unchanged.
        If Not IsNumeric(codeStr) Then Return codeStr
        Try
            Dim metalName = DataCache.ResolveMetalCode(Convert.ToInt32(codeStr))
            If Not String.IsNullOrEmpty(metalName) Then Return metalName.ToUpper()
        Catch ex As Exception
            ' Ignore formatting errors
        End Try
        Return codeStr
    End Function

    ''' <summary>
    ''' Resolves an item code number into its name from the cache using the current Metal context.
    ''' </summary>
    Public Function ResolveItemCode(codeStr As String) As String
        If Not IsNumeric(codeStr) Then Return codeStr
        Try
            Dim resolvedName = DataCache.ResolveItemCode(Convert.ToInt32(codeStr), _metal)
            If Not String.IsNullOrEmpty(resolvedName) Then Return resolvedName.ToUpper()
        Catch ex As Exception
            ' Ignore errors
        End Try
        Return codeStr
    End Function

    ''' <summary>
    ''' Resolves a make code number into its name from the cache using the current Metal and ItemName context.
    ''' </summary>
    Public Function ResolveMakeCode(codeStr As String) As String
        If Not IsNumeric(codeStr) Then Return codeStr
        Try
            Dim makeName = DataCache.ResolveMakeCode(Convert.ToInt32(codeStr), _metal, _itemName)
            If Not String.IsNullOrEmpty(makeName) Then Return makeName.ToUpper()
        Catch ex As Exception
            ' Ignore errors
        End Try
        Return codeStr
    End Function



    Public Sub UpdateRowPuritiesList()
        Try
            Dim currentMetal As String = (If(_metal, "GOLD")).Trim().ToUpper()
            Dim newList As New List(Of String)
            Dim purities = DataCache.GetPuritiesByMetal(currentMetal)

            For Each p In purities
                Dim f As String = DataCache.FormatPurityNumber(p)
                If Not String.IsNullOrWhiteSpace(f) AndAlso Not newList.Contains(f) Then
                    newList.Add(f)
                End If
            Next
            SyncObservableList(_rowPuritiesList, newList)
            ' A blank purity takes the first listed one and drives Touch. An existing one is only
            ' reformatted.
            If String.IsNullOrWhiteSpace(_purity) AndAlso _rowPuritiesList.Count > 0 Then
                _purity = _rowPuritiesList(0)
                OnPropertyChanged(NameOf(Purity))
                UpdateTouchAndRateFromPurity()
            ElseIf Not String.IsNullOrWhiteSpace(_purity) Then
                Dim fVal = DataCache.FormatPurityNumber(_purity)
                If fVal <> _purity Then
                    _purity = fVal
                    OnPropertyChanged(NameOf(Purity))
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Checks if the current item can be edited for barcode mode.
    ''' Returns True if Metal, ItemName, and Make are specified and DisableEdit is 0.
    ''' </summary>
    Public Function CheckCanEditForBarcode() As Boolean

        ' Returns False until Metal, Item and Make are all set, and on any error.
        If String.IsNullOrEmpty(Me.Metal) OrElse String.IsNullOrEmpty(Me.ItemName) OrElse String.IsNullOrEmpty(Me.Make) Then
            Return False
        End If
        Try
            Dim curBranchId As Integer = BranchHelper.GetCurrentBranchId()
            Return DataCache.CanEditSetItem(Me.Metal, Me.ItemName, Me.Make, curBranchId)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates barcode-sourced fields after editing GrWt, StWt, SChg, NtWt and MChg.
    ''' Recalculates Pure, Rate, MtlCost and the total.
    ''' </summary>
    Public Sub UpdateEditedBarcodeValues(newGrwt As Decimal, newStwt As Decimal, newSchg As Decimal, newNtwt As Decimal, newMchg As Decimal)
        ' No setter runs, so RecalculateRow does not derive Ntwt from the weights. The supplied
        ' Ntwt feeds Pure and the cost below.
        _grwt = newGrwt
        _stwt = newStwt
        _schg = newSchg
        _schgText = newSchg.ToString("F2")
        _ntwt = newNtwt
        _mchg = newMchg
        ' PopulateFromRow and ClearRow reset this flag to False.
        _isBarcodeEdited = True
        OnPropertyChanged(NameOf(Grwt))
        OnPropertyChanged(NameOf(IsBarcodeEdited))
        OnPropertyChanged(NameOf(Stwt))
        OnPropertyChanged(NameOf(Schg))
        OnPropertyChanged(NameOf(SchgText))
        OnPropertyChanged(NameOf(Ntwt))
        OnPropertyChanged(NameOf(Mchg))
        ' Recalculate dependent values (per schedule B)
        RecalculatePure()
        RecalculateRate()
        RecalculateCost()
        RecalculateTotal()
    End Sub
#End Region

End Class

' Holds one editable line of a jewellery sales bill and keeps its weights, rate and total
' consistent as the user types or scans. Setting a barcode pulls stock details through DBHelper.
' Picking a metal refreshes this row's item, make and purity lists and looks up a new rate. Weight
' and charge setters feed Recalculate, which derives Ntwt and then TotalValue and asks the parent
' SalesEntryViewModel to refresh bill totals. The parent also supplies the bill category, the
' diamond, old-category and recall flags, and a fallback purity list; every use of it allows it to
' be Nothing.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports GarsaVia

Partial Public Class SalesRowViewModel
    Inherits ViewModelBase
    Implements IDataErrorInfo

#Region "Private Fields"
    Private _slNo As Integer
    Private _barcode As String = ""
    Private _huid As String = ""
    Private _metal As String = ""
    Private _itemName As String = ""
    Private _make As String = ""
    Private _unit As Integer = 0
    ''' <summary>
    ''' Assigning Nothing to a Decimal gives 0D, so every numeric field starts at zero.
    ''' </summary>
    Private _grwt As Decimal = Nothing
    Private _stwt As Decimal = Nothing
    Private _dct As Decimal = Nothing
    Private _dno As Decimal = Nothing
    Private _ntwt As Decimal = Nothing
    ''' <summary>
    ''' Stays "22" until the purity list refresh, a barcode load or the user replaces it, so a new
    ''' row has a purity before any metal is chosen.
    ''' </summary>
    Private _purity As String = "22"
    Private _tagwt As Decimal = Nothing
    Private _purCost As Decimal = Nothing
    Private _adwt As Decimal = Nothing
    Private _rate As Decimal = Nothing
    Private _totalValue As Decimal = Nothing
    ''' <summary>
    ''' May be Nothing; each member that reads it falls back to an empty category, False or no
    ''' parent notification.
    ''' </summary>
    Private _parent As SalesEntryViewModel
    ''' <summary>
    ''' Set only by the Ntwt setter and only in old-category mode; Recalculate honours it only in
    ''' that mode, and Grwt, Stwt and barcode loads reset it.
    ''' </summary>
    Private _isNtwtManuallyEdited As Boolean = False ' Flag for manual NTWT edits (OLD category)
    ''' <summary>
    ''' Each row owns its own lists, so filtering one row's choices by its metal or item never
    ''' changes another row's dropdowns.
    ''' </summary>
    Private _rowMetalsList As New ObservableCollection(Of String)
    Private _rowItemsList As New ObservableCollection(Of String)
    Private _rowMakesList As New ObservableCollection(Of String)
    Private _rowPuritiesList As New ObservableCollection(Of String)
    Private _schg As Decimal = Nothing
    Private _dchg As Decimal = Nothing
    Private _mchg As Decimal = Nothing
    Private _othChg As Decimal = Nothing
#End Region

#Region "Constructor"
    ' Barcode-based entry readiness flags
    Public ReadOnly Property HasBarcode As Boolean
        Get
            ' A barcode of "0", with or without surrounding spaces, counts as no barcode, the same
            ' as a blank one.
            Return Not String.IsNullOrWhiteSpace(_barcode) AndAlso _barcode.Trim() <> "0"
        End Get
    End Property

    Public ReadOnly Property IsManualEntry As Boolean
        Get
            Return Not HasBarcode
        End Get
    End Property

    ' A row of silver metal (the view's silver row style shades it).
    Public ReadOnly Property IsSilverRow As Boolean
        Get
            ' Upper-cases before testing, so any metal name containing "silver" in any case
            ' matches.
            Return If(_metal, "").ToUpper().Contains("SILVER")
        End Get
    End Property

    ' Category/NTWT mode helpers (NO rate/purity locking anymore)
    Public ReadOnly Property IsOldCategory As Boolean
        Get
            ' Without a parent the row is treated as new category, so Ntwt is always recomputed.
            Return If(_parent IsNot Nothing, _parent.IsOldCategory, False)
        End Get
    End Property

    ''' <summary>
    ''' Net weight can be typed only in old-category bills; otherwise it is derived in Recalculate.
    ''' </summary>
    Public ReadOnly Property IsNtwtEditable As Boolean
        Get
            Return IsOldCategory
        End Get
    End Property

    Public ReadOnly Property IsNtwtReadOnly As Boolean
        Get
            Return Not IsNtwtEditable
        End Get
    End Property
    ' Per-row temp collections for independent binding
    Public Property RowMetalsList As ObservableCollection(Of String)
        Get
            Return _rowMetalsList
        End Get
        Set(value As ObservableCollection(Of String))
            ' The Update*List methods clear and refill these collections in place rather than
            ' replacing them, so the setters are only needed when outside code swaps in a whole
            ' collection.
            SetProperty(_rowMetalsList, value, "RowMetalsList")
        End Set
    End Property
    Public Property RowItemsList As ObservableCollection(Of String)
        Get
            Return _rowItemsList
        End Get
        Set(value As ObservableCollection(Of String))
            SetProperty(_rowItemsList, value, "RowItemsList")
        End Set
    End Property
    Public Property RowMakesList As ObservableCollection(Of String)
        Get
            Return _rowMakesList
        End Get
        Set(value As ObservableCollection(Of String))
            SetProperty(_rowMakesList, value, "RowMakesList")
        End Set
    End Property
    Public Property RowPuritiesList As ObservableCollection(Of String)
        Get
            Return _rowPuritiesList
        End Get
        Set(value As ObservableCollection(Of String))
            SetProperty(_rowPuritiesList, value, "RowPuritiesList")
        End Set
    End Property

    ''' <summary>
    ''' _parent must be set before UpdateRowLists runs, because the metal list is filtered by the
    ''' parent's BillCategory; an empty category leaves Metal blank.
    ''' </summary>
    Public Sub New(parentViewModel As SalesEntryViewModel)
        _parent = parentViewModel
        ' Prime per-row lists for stable bindings
        UpdateRowLists()
    End Sub
#End Region

#Region "Public Properties"
    Public Property SlNo As Integer
        Get
            Return _slNo
        End Get
        Set(value As Integer)
            SetProperty(_slNo, value, "SlNo")
        End Set
    End Property

    Public Property Barcode As String
        Get
            Return _barcode
        End Get
        Set(value As String)
            ' The follow-up work runs only when the value actually changed, so re-entering the
            ' same barcode does not reload or clear the row.
            If SetProperty(_barcode, value, "Barcode") Then
                OnPropertyChanged("HasBarcode")
                OnPropertyChanged("IsManualEntry")
                ' A real barcode pulls stock details; blanking it or entering "0" wipes the
                ' weights, rate and totals but keeps metal, item, make and purity.
                If HasBarcode Then
                    LoadDetailsFromBarcode()
                Else
                    ClearBarcodeDetails()
                End If
            End If
        End Set
    End Property

    Public Property Huid As String
        Get
            Return _huid
        End Get
        Set(value As String)
            SetProperty(_huid, value, "Huid")
        End Set
    End Property

    Public Property Metal As String
        Get
            Return _metal
        End Get
        Set(value As String)
            ' Convert numeric code to actual metal name if needed
            Dim resolvedMetal = ResolveMetalCode(value)
            ' The order matters: items (and through them makes) are filtered by the new metal,
            ' then purities, then the rate. The purity refresh can itself reset Purity, whose
            ' setter also re-resolves the rate.
            If SetProperty(_metal, resolvedMetal, "Metal") Then
                OnPropertyChanged("IsSilverRow")
                UpdateRowItemsList()
                UpdateRowPuritiesList()
                UpdateRateFromPurity()
            End If
        End Set
    End Property

    Public Property ItemName As String
        Get
            Return _itemName
        End Get
        Set(value As String)
            ' Convert numeric code to actual item name if needed
            Dim resolvedItemName = ResolveItemCode(value)
            ' A changed item can change which makes are valid, so the make list is rebuilt before
            ' the parent refreshes bill totals.
            If SetProperty(_itemName, resolvedItemName, "ItemName") Then
                ' Auto refresh dependent lists when item changes
                UpdateRowMakesList()

                ' Update net bill totals in real time when item changes
                If _parent IsNot Nothing Then
                    _parent.UpdateTotals()
                End If
            End If
        End Set
    End Property

    Public Property Make As String
        Get
            Return _make
        End Get
        Set(value As String)
            ' Convert numeric code to actual make name if needed
            Dim resolvedMake = ResolveMakeCode(value)
            ' Make feeds no calculation, so only the code-to-name resolution runs.
            SetProperty(_make, resolvedMake, "Make")
        End Set
    End Property

    ' Helper methods for code-to-name conversion
    Private Function ResolveMetalCode(codeStr As String) As String
        ' Only numeric input is looked up. For example "3" is sent as METAL code 3 and the
        ' returned name comes back upper-cased. A blank or missing result, or any exception,
        ' leaves the typed text unchanged.
        If Not IsNumeric(codeStr) Then Return codeStr
        Try
            ' Input such as "12.5" passes IsNumeric but fails Int32 conversion; the exception is
            ' caught and "12.5" is kept as typed.
            Dim codeValue As Integer = Convert.ToInt32(codeStr)
            Dim result = DBHelper.ExecuteSalesGeneralScalar("RESOLVE_CODE_NAME", New With {.CodeType = "METAL", .Code = codeValue})
            If result IsNot Nothing AndAlso Not IsDBNull(result) AndAlso Not String.IsNullOrWhiteSpace(result.ToString()) Then
                Return result.ToString().ToUpper()
            End If
        Catch ex As Exception
            ' Fall back to original value if lookup fails
        End Try
        Return codeStr
    End Function

    Private Function ResolveItemCode(codeStr As String) As String
        If Not IsNumeric(codeStr) Then Return codeStr
        Try
            Dim codeValue As Integer = Convert.ToInt32(codeStr)
            ' Item and make codes are resolved within the bill's category, while metal codes are
            ' resolved without one.
            Dim category As String = If(_parent IsNot Nothing, _parent.BillCategory, "")
            Dim result = DBHelper.ExecuteSalesGeneralScalar("RESOLVE_CODE_NAME", New With {.CodeType = "ITEM", .Code = codeValue, .CategoryName = category})
            If result IsNot Nothing AndAlso Not IsDBNull(result) AndAlso Not String.IsNullOrWhiteSpace(result.ToString()) Then
                Return result.ToString().ToUpper()
            End If
        Catch ex As Exception
            ' Fall back to original value if lookup fails
        End Try
        Return codeStr
    End Function

    Private Function ResolveMakeCode(codeStr As String) As String
        If Not IsNumeric(codeStr) Then Return codeStr
        Try
            Dim codeValue As Integer = Convert.ToInt32(codeStr)
            Dim category As String = If(_parent IsNot Nothing, _parent.BillCategory, "")
            Dim result = DBHelper.ExecuteSalesGeneralScalar("RESOLVE_CODE_NAME", New With {.CodeType = "MAKE", .Code = codeValue, .CategoryName = category})
            If result IsNot Nothing AndAlso Not IsDBNull(result) AndAlso Not String.IsNullOrWhiteSpace(result.ToString()) Then
                Return result.ToString().ToUpper()
            End If
        Catch ex As Exception
            ' Fall back to original value if lookup fails
        End Try
        Return codeStr
    End Function

    Public Property Unit As Integer
        Get
            Return _unit
        End Get
        Set(value As Integer)
            ' Any change re-runs the full Ntwt and total calculation.
            If SetProperty(_unit, value, "Unit") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Grwt As Decimal
        Get
            Return _grwt
        End Get
        Set(value As Decimal)
            If SetProperty(_grwt, value, "Grwt") Then
                ' Reset NTWT manual-edit flag so calculated value resumes after Grwt change
                _isNtwtManuallyEdited = False
                Recalculate()
            End If
        End Set
    End Property

    Public Property Stwt As Decimal
        Get
            Return _stwt
        End Get
        Set(value As Decimal)
            If SetProperty(_stwt, value, "Stwt") Then
                ' Reset NTWT manual-edit flag so calculated value resumes after Stwt change
                _isNtwtManuallyEdited = False
                Recalculate()
            End If
        End Set
    End Property

    Public Property Dct As Decimal
        Get
            Return _dct
        End Get
        Set(value As Decimal)
            ' Diamond weight enters Ntwt divided by 5 in both diamond and other categories.
            If SetProperty(_dct, value, "Dct") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Dno As Decimal
        Get
            Return _dno
        End Get
        Set(value As Decimal)
            ' Stored and notified only; it feeds no calculation.
            SetProperty(_dno, value, "Dno")
        End Set
    End Property

    Public Property Ntwt As Decimal
        Get
            Return _ntwt
        End Get
        Set(value As Decimal)
            ' Calls RecalculateTotalValue rather than Recalculate, so a typed Ntwt is priced as
            ' entered instead of being immediately recomputed from the weights.
            If SetProperty(_ntwt, value, "Ntwt") Then
                ' Mark as manually edited only in OLD category mode so totals can recalc without overwriting user input
                If IsOldCategory Then
                    _isNtwtManuallyEdited = True
                End If
                ' Trigger recalculation of total when Ntwt changes (manual or calculated)
                RecalculateTotalValue()
            End If
        End Set
    End Property

    Public Property Purity As String
        Get
            Return _purity
        End Get
        Set(value As String)
            ' Convert numeric code to actual purity name if needed
            Dim resolvedPurity = ResolvePurityCode(value)
            ' A changed purity always triggers a rate lookup against the current metal.
            If SetProperty(_purity, resolvedPurity, "Purity") Then
                ' Re-resolve rate when purity changes (independent of old/new category)
                UpdateRateFromPurity()
            End If
        End Set
    End Property

    Public Property Tagwt As Decimal
        Get
            Return _tagwt
        End Get
        Set(value As Decimal)
            ' Carried with the row but used in no calculation here.
            SetProperty(_tagwt, value, "Tagwt")
        End Set
    End Property

    Public Property PurCost As Decimal
        Get
            Return _purCost
        End Get
        Set(value As Decimal)
            ' PurCost is added to the total directly, not multiplied by weight.
            If SetProperty(_purCost, value, "PurCost") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Adwt As Decimal
        Get
            Return _adwt
        End Get
        Set(value As Decimal)
            If SetProperty(_adwt, value, "Adwt") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Rate As Decimal
        Get
            Return _rate
        End Get
        Set(value As Decimal)
            If SetProperty(_rate, value, "Rate") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Schg As Decimal
        Get
            Return _schg
        End Get
        Set(value As Decimal)
            If SetProperty(_schg, value, "Schg") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Dchg As Decimal
        Get
            Return _dchg
        End Get
        Set(value As Decimal)
            If SetProperty(_dchg, value, "Dchg") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Mchg As Decimal
        Get
            Return _mchg
        End Get
        Set(value As Decimal)
            If SetProperty(_mchg, value, "Mchg") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property OthChg As Decimal
        Get
            Return _othChg
        End Get
        Set(value As Decimal)
            If SetProperty(_othChg, value, "OthChg") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property TotalValue As Decimal
        Get
            Return _totalValue
        End Get
        Set(value As Decimal)
            ' Normally written only by RecalculateTotalValue; the setter raises the change so the
            ' grid updates.
            SetProperty(_totalValue, value, "TotalValue")
        End Set
    End Property

    ' Carried into the saved item line (SalesItems); not shown in the grid.
    Public Property Rdate As Date?
    Public Property TransNo As String = ""
    Public Property Stones As String = ""
    Public Property Diamond As String = ""
    Public Property Category As String = ""

#End Region

#Region "Public Methods"
    Private Sub LoadDetailsFromBarcode()
        ' Guards direct calls; the Barcode setter already calls this only when HasBarcode is true.
        If String.IsNullOrWhiteSpace(Barcode) Then Return

        ' Skip database operations during recall
        If _parent IsNot Nothing AndAlso _parent.IsRecalling Then
            Return
        End If

        Try
            ' Only the first returned row is used. With no rows the row keeps its current values,
            ' and any exception is swallowed with the same effect.
            Dim dt As DataTable = DBHelper.ExecuteSalesGeneral("GET_BARCODE_INFO",
                                    New Dictionary(Of String, Object) From {
                                        {"Barcode", Barcode.Trim()}
                                    })
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                Huid = If(IsDBNull(row("Huid")), "", Convert.ToString(row("Huid")))
                ' Names go through their setters so numeric codes are resolved and the per-row
                ' lists refresh. The numeric fields below are written directly so their setters do
                ' not each fire Recalculate; one Recalculate runs at the end.
                Metal = If(IsDBNull(row("Metal")), "", Convert.ToString(row("Metal")))
                ItemName = If(IsDBNull(row("Item")), "", Convert.ToString(row("Item")))
                Make = If(IsDBNull(row("Make")), "", Convert.ToString(row("Make")))
                ' Cleared before Recalculate so Ntwt is derived from the freshly loaded weights
                ' even in old-category mode.
                _isNtwtManuallyEdited = False
                _grwt = If(IsDBNull(row("Grwt")), 0D, Convert.ToDecimal(row("Grwt")))
                _stwt = If(IsDBNull(row("Stwt")), 0D, Convert.ToDecimal(row("Stwt")))
                _dno = If(IsDBNull(row("Dno")), 0D, Convert.ToDecimal(row("Dno")))
                ' The stock table's Dwt column becomes this row's Dct.
                _dct = If(IsDBNull(row("Dwt")), 0D, Convert.ToDecimal(row("Dwt")))
                _adwt = If(IsDBNull(row("Adwt")), 0D, Convert.ToDecimal(row("Adwt")))
                _tagwt = If(IsDBNull(row("Tagwt")), 0D, Convert.ToDecimal(row("Tagwt")))
                ' Written after the Metal setter's cascade, so the stored purity wins over
                ' whatever that cascade picked; it is not reformatted here.
                _purity = If(IsDBNull(row("Purity")), "", Convert.ToString(row("Purity")))
                ' For old category: Use database P_Rate. For new category: Resolve from Items table
                _rate = If(IsDBNull(row("P_Rate")), 0D, Convert.ToDecimal(row("P_Rate")))
                ' If rate is empty (new category), resolve from Items table
                If _rate = 0 Then
                    Try
                        Dim purityVal As Decimal = 0
                        ' If the purity text is not numeric, purityVal stays 0 and the raw text is
                        ' still passed as Purity.
                        Decimal.TryParse(_purity, purityVal)
                        Dim resolvedRate = DBHelper.ExecuteSalesGeneralScalar("RESOLVE_RATE", New Dictionary(Of String, Object) From {
                            {"MetalName", Metal},
                            {"PurityVal", purityVal},
                            {"Purity", _purity}
                        })
                        If resolvedRate IsNot Nothing AndAlso Not IsDBNull(resolvedRate) Then
                            _rate = Convert.ToDecimal(resolvedRate)
                        End If
                    Catch ex As Exception
                    End Try
                End If
                Dim pSchg As Decimal = If(IsDBNull(row("P_Schg")), 0D, Convert.ToDecimal(row("P_Schg")))
                Dim pDchg As Decimal = If(IsDBNull(row("P_Dchg")), 0D, Convert.ToDecimal(row("P_Dchg")))
                Dim pMchg As Decimal = If(IsDBNull(row("P_Mchg")), 0D, Convert.ToDecimal(row("P_Mchg")))
                ' The three stored charges become one purchase cost. For example 100 + 50 + 200
                ' gives a PurCost of 350.
                _purCost = pSchg + pDchg + pMchg

                ' A scanned tag is always one piece.
                _unit = 1

                ' Raised by hand because the fields above bypassed their setters. Ntwt is
                ' announced here and again inside Recalculate once it is computed.
                OnPropertyChanged("Huid")
                OnPropertyChanged("Metal")
                OnPropertyChanged("ItemName")
                OnPropertyChanged("Make")
                OnPropertyChanged("Grwt")
                OnPropertyChanged("Stwt")
                OnPropertyChanged("Dno")
                OnPropertyChanged("Dct")
                OnPropertyChanged("Adwt")
                OnPropertyChanged("Ntwt")
                OnPropertyChanged("Tagwt")
                OnPropertyChanged("Purity")
                OnPropertyChanged("PurCost")
                OnPropertyChanged("Rate")
                OnPropertyChanged("Unit")
                Recalculate()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Keeps metal, item, make and purity so the dropdown lists stay valid. Schg, Dchg and Mchg are
    ''' not reset, so the Recalculate at the end still adds them to the total.
    ''' </summary>
    Private Sub ClearBarcodeDetails()
        _huid = ""
        _unit = 0
        _grwt = 0D
        _stwt = 0D
        _dno = 0D
        _dct = 0D
        _adwt = 0D
        _tagwt = 0D
        _purCost = 0D
        _rate = 0D
        _ntwt = 0D
        _totalValue = 0D
        OnPropertyChanged("Huid")
        OnPropertyChanged("Grwt")
        OnPropertyChanged("Stwt")
        OnPropertyChanged("Dno")
        OnPropertyChanged("Dct")
        OnPropertyChanged("Adwt")
        OnPropertyChanged("Ntwt")
        OnPropertyChanged("Tagwt")
        OnPropertyChanged("PurCost")
        OnPropertyChanged("Rate")
        OnPropertyChanged("Unit")
        OnPropertyChanged("TotalValue")
        Recalculate()
    End Sub

    ''' <summary>
    ''' Clears the barcode and item details but leaves Metal, Purity and the Schg/Dchg/Mchg/OthChg
    ''' charges in place. Fields are written directly, so no lookup or list refresh runs before the
    ''' single Recalculate.
    ''' </summary>
    Public Sub ClearRow()
        _barcode = ""
        _huid = ""
        _itemName = ""
        _make = ""
        _unit = 0
        _grwt = 0D
        _stwt = 0D
        _dno = 0D
        _dct = 0D
        _adwt = 0D
        _tagwt = 0D
        _purCost = 0D
        _rate = 0D
        _ntwt = 0D
        _totalValue = 0D
        OnPropertyChanged("Barcode")
        OnPropertyChanged("Huid")
        OnPropertyChanged("ItemName")
        OnPropertyChanged("Make")
        OnPropertyChanged("Grwt")
        OnPropertyChanged("Stwt")
        OnPropertyChanged("Dno")
        OnPropertyChanged("Dct")
        OnPropertyChanged("Adwt")
        OnPropertyChanged("Ntwt")
        OnPropertyChanged("Tagwt")
        OnPropertyChanged("PurCost")
        OnPropertyChanged("Rate")
        OnPropertyChanged("Unit")
        OnPropertyChanged("TotalValue")
        OnPropertyChanged("HasBarcode")
        OnPropertyChanged("IsManualEntry")
        Recalculate()
    End Sub

    ' === Separate total recalculation from NTWT recalculation ===
    ' This prevents calculation loops when both Ntwt and TotalValue need to be recalculated
    ' RecalculateTotalValue() only updates total without touching NTWT
    Public Sub RecalculateTotalValue()
        ' Total = PurCost + Ntwt * Rate + Schg + Dchg + Mchg + Othchg
        TotalValue = Math.Round(PurCost + (Ntwt * Rate) + Schg + Dchg + Mchg + OthChg, 2)
        ' Only call UpdateTotals() - DO NOT touch NTWT during total recalculation
        If _parent IsNot Nothing Then
            ' The parent re-sums all rows, so each row change is reflected in the bill totals.
            _parent.UpdateTotals()
        End If
    End Sub

    ' Recalculate NTWT and call RecalculateTotalValue()
    Public Sub Recalculate(Optional forceRecalcNtwt As Boolean = False)
        ' Diamond treatment follows the parent's category flag, not this row's Metal.
        Dim isDiamond As Boolean = _parent IsNot Nothing AndAlso _parent.IsDiamondCategory

        ' Recalculate NTWT always when not manually edited (applies to both Old and New categories)
        If Not IsOldCategory OrElse Not _isNtwtManuallyEdited OrElse forceRecalcNtwt Then
            ' For New category Diamond: Stwt stored as carats, convert to grams (÷5) for calculations
            If isDiamond Then
                ' Example with Grwt 10, Stwt 2.5 ct, Dct 0.5 and Adwt 0.2: 10 - 0.5 - 0.1 - 0.2 =
                ' 9.2. The result is floored at 0, so oversized deductions never give a negative
                ' weight.
                _ntwt = System.Math.Max(0D, Grwt - (Stwt / 5D) - (Dct / 5D) - Adwt)
            Else
                ' Same inputs in a non-diamond category, with Stwt already in grams: 10 - 2.5 -
                ' 0.1 - 0.2 = 7.2.
                _ntwt = System.Math.Max(0D, Grwt - Stwt - (Dct / 5D) - Adwt)
            End If
            OnPropertyChanged("Ntwt")
        End If

        ' Othchg: Clear othchg when not applicable
        ' Othchg should only exist for Diamond metal with Grwt > 0
        If Not isDiamond OrElse Grwt <= 0 Then
            If _othChg <> 0 Then
                _othChg = 0
                OnPropertyChanged("OthChg")
            End If
        End If

        ' Runs last so the total uses the Ntwt and OthChg just settled above.
        RecalculateTotalValue()
    End Sub
#End Region

#Region "Validation"
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            ' No row-level message is ever reported; all feedback is per column through Item.
            Return Nothing
        End Get
    End Property

    Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Validate important fields for real-time error feedback
            ' Skip validation for rows that are empty (user may still be editing)
            If Grwt <= 0 AndAlso Unit <= 0 AndAlso
               String.IsNullOrWhiteSpace(Barcode) AndAlso
               String.IsNullOrWhiteSpace(Metal) AndAlso
               String.IsNullOrWhiteSpace(ItemName) Then
                Return Nothing ' Skip validation for empty rows
            End If

            Select Case columnName
                Case "Metal"
                    If String.IsNullOrWhiteSpace(Metal) Then Return "Metal is required."
                Case "ItemName"
                    If String.IsNullOrWhiteSpace(ItemName) Then Return "Item is required."
                Case "Make"
                    If String.IsNullOrWhiteSpace(Make) Then Return "Make is required."
                Case "Purity"
                    If String.IsNullOrWhiteSpace(Purity) Then Return "Purity is required."
                Case "Grwt"
                    ' A scanned row is not flagged for zero gross weight here; IsValidRow still
                    ' rejects it.
                    If Grwt <= 0 AndAlso String.IsNullOrWhiteSpace(Barcode) Then Return "Gross Weight is required."
                Case "Stwt"
                    Dim isDiamond As Boolean = _parent IsNot Nothing AndAlso _parent.IsDiamondCategory
                    ' For New category Diamond, Stwt is carats (input), convert to grams (÷5) for validation against Grwt
                    Dim stwtInGrams As Decimal = If(isDiamond, Stwt / 5D, Stwt)
                    If Stwt < 0 Then Return If(isDiamond, "Stone Carats cannot be negative.", "Stone Weight cannot be negative.")
                    ' Diamond example: 50 carats is 10 g, so with Grwt 10 the 10 >= 10 test fails
                    ' the column. With Grwt 0 only the negativity check applies.
                    If Grwt > 0 AndAlso stwtInGrams >= Grwt Then Return If(isDiamond, "Stone Carats must be less than Gross Weight.", "Stone Weight must be less than Gross Weight.")
                Case "Adwt"
                    If Adwt < 0 Then Return "Additional Weight cannot be negative."
                    ' Skipped when Grwt is 0, so an additional weight on a weightless row is not
                    ' compared.
                    If Grwt > 0 AndAlso Adwt >= Grwt Then Return "Additional Weight must be less than Gross Weight."
            End Select
            Return Nothing
        End Get
    End Property

    ' Validate a single product row - returns true if valid, false if has errors with message
    Public Function IsValidRow(ByRef errorMessage As String) As Boolean
        ' Must have Metal
        If String.IsNullOrWhiteSpace(Metal) Then
            errorMessage = "Metal is required."
            Return False
        End If
        ' Must have Item
        If String.IsNullOrWhiteSpace(ItemName) Then
            errorMessage = "Item is required."
            Return False
        End If
        ' Must have Make
        If String.IsNullOrWhiteSpace(Make) Then
            errorMessage = "Make is required."
            Return False
        End If
        ' Grwt must be > 0
        If Grwt <= 0 Then
            errorMessage = "Gross weight (Grwt) must be greater than 0."
            Return False
        End If
        ' Ntwt must be > 0
        If Ntwt <= 0 Then
            errorMessage = "Net weight (Ntwt) must be greater than 0."
            Return False
        End If
        ' Ntwt must be <= Grwt
        If Ntwt > Grwt Then
            errorMessage = "Net weight (Ntwt) cannot be greater than Gross weight (Grwt)."
            Return False
        End If

        ' Purity must not be zero
        Dim purityNum As Decimal = 0
        ' Blank, non-numeric ("22K") and zero purities all give the same message.
        If String.IsNullOrWhiteSpace(Purity) OrElse Not Decimal.TryParse(Purity, purityNum) OrElse purityNum = 0 Then
            errorMessage = "Purity must be non-zero."
            Return False
        End If

        ' Rate must not be zero
        If Rate = 0 Then
            errorMessage = "Rate must be non-zero."
            Return False
        End If

        ' TotalValue must not be zero
        If TotalValue = 0 Then
            errorMessage = "Total Value must be non-zero."
            Return False
        End If

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Every outcome except the recall skip writes Rate through its setter, so Ntwt and TotalValue
    ''' are recomputed whenever the rate actually changes.
    ''' </summary>
    Public Sub UpdateRateFromPurity()
        ' Skip database operations during recall
        If _parent IsNot Nothing AndAlso _parent.IsRecalling Then
            Return
        End If

        Try
            Dim category As String = If(_parent IsNot Nothing, _parent.BillCategory, "")
            Dim metalName As String = _metal
            Dim purityStr As String = _purity
            ' Missing metal or purity sets Rate to 0. Rate goes through its setter, so Ntwt and
            ' TotalValue are recomputed. If the lookup throws, Rate is also set to 0.
            If Not String.IsNullOrWhiteSpace(metalName) AndAlso Not String.IsNullOrWhiteSpace(purityStr) Then
                Dim purityVal As Decimal = 0
                ' A purity that does not parse is sent as PurityVal 0 alongside the raw text.
                Decimal.TryParse(purityStr, purityVal)
                Dim rateValue = DBHelper.ExecuteSalesGeneralScalar("RESOLVE_RATE", New Dictionary(Of String, Object) From {
                    {"MetalName", metalName},
                    {"PurityVal", purityVal},
                    {"Purity", purityStr}
                })
                If rateValue IsNot Nothing AndAlso Not IsDBNull(rateValue) Then
                    Me.Rate = Convert.ToDecimal(rateValue)
                Else
                    Me.Rate = 0
                End If
            Else
                Me.Rate = 0
            End If
        Catch ex As Exception
            Me.Rate = 0
        End Try
    End Sub

    ' Per-row filtered lists: populate independently, not bound to global
    Public Sub UpdateRowLists()
        Try
            Dim category As String = If(_parent IsNot Nothing, _parent.BillCategory, "")
            ' --- Metals ---
            RowMetalsList.Clear()
            ' With no bill category the metal list stays empty, and the branch below then blanks
            ' Metal.
            If Not String.IsNullOrWhiteSpace(category) Then
                Dim dt As DataTable = DBHelper.ExecuteSalesGeneral("GET_METALS_BY_CATEGORY", New With {.CategoryName = category})
                If dt IsNot Nothing Then
                    For Each r As DataRow In dt.Rows
                        ' Upper-cased to match names produced by ResolveMetalCode and
                        ' LoadDetailsFromBarcode.
                        RowMetalsList.Add(r("MetalName").ToString().ToUpper())
                    Next
                End If
            End If
            ' Autofill if only one
            If RowMetalsList.Count = 1 Then
                ' Going through the setter means a single-metal category also triggers the item,
                ' purity and rate cascade. With two or more metals the current Metal is left
                ' alone.
                Metal = RowMetalsList(0)
            ElseIf RowMetalsList.Count = 0 Then
                Metal = ""
            End If
            ' Update dependent lists
            UpdateRowItemsList()
            UpdateRowPuritiesList()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other resolvers, numeric input is read as a decimal and the lookup result is
    ''' formatted with "0.##". For example a result of 22.00 becomes "22" and 91.666 becomes
    ''' "91.67". A null result or exception keeps the input.
    ''' </summary>
    Private Function ResolvePurityCode(codeStr As String) As String
        If String.IsNullOrWhiteSpace(codeStr) OrElse Not IsNumeric(codeStr) Then Return codeStr
        Try
            Dim codeValue As Decimal = Convert.ToDecimal(codeStr)
            Dim result = DBHelper.ExecuteSalesGeneralScalar("RESOLVE_CODE_NAME", New With {.CodeType = "PURITY", .PurityVal = codeValue})
            If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                Return Convert.ToDecimal(result).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
            End If
        Catch ex As Exception
            ' Fall back to original value if lookup fails
        End Try
        Return codeStr
    End Function

    Public Sub UpdateRowPuritiesList()
        Try
            Dim metalName As String = _metal
            RowPuritiesList.Clear()
            If Not String.IsNullOrWhiteSpace(metalName) Then
                Dim dt As DataTable = DBHelper.ExecuteSalesGeneral("GET_PURITIES_BY_METAL", New Dictionary(Of String, Object) From {
                    {"MetalName", metalName}
                })
                If dt IsNot Nothing Then
                    For Each r As DataRow In dt.Rows
                        Dim karat As Decimal = Convert.ToDecimal(r("Karat"))
                        ' Formatting with the invariant culture gives the same text as
                        ' ResolvePurityCode and the normalisation below, so Contains comparisons
                        ' match.
                        Dim karatStr = karat.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
                        RowPuritiesList.Add(karatStr)
                    Next
                End If
            End If
            ' When the metal has no purities, or no metal is chosen, the parent's general list is
            ' used, normalised the same way where it parses.
            If RowPuritiesList.Count = 0 AndAlso _parent IsNot Nothing AndAlso _parent.PuritiesList IsNot Nothing Then
                For Each pu In _parent.PuritiesList
                    Dim puDec As Decimal
                    If Decimal.TryParse(pu, puDec) Then
                        RowPuritiesList.Add(puDec.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture))
                    Else
                        RowPuritiesList.Add(pu)
                    End If
                Next
            End If
            If Not String.IsNullOrWhiteSpace(_purity) Then
                Dim displayValue As Decimal
                Dim displayStr = _purity
                ' Normalises the field without the setter. For example "22.0" becomes "22" with no
                ' code lookup or rate re-resolution.
                If Decimal.TryParse(_purity, displayValue) Then
                    displayStr = displayValue.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
                End If
                If displayStr <> _purity Then
                    _purity = displayStr
                    OnPropertyChanged("Purity")
                End If

                ' The current purity stays selectable even when the metal's list does not offer
                ' it.
                If Not RowPuritiesList.Contains(displayStr) Then
                    RowPuritiesList.Add(displayStr)
                End If
            End If
            If RowPuritiesList.Count > 0 Then
                ' If the purity is still blank, the first list entry is chosen through the setter,
                ' which also re-resolves the rate.
                If String.IsNullOrWhiteSpace(_purity) OrElse Not RowPuritiesList.Contains(_purity) Then
                    Purity = RowPuritiesList(0)
                End If
            End If
        Catch ex As Exception
            ' Silently handle per-row purities list exceptions
        End Try
    End Sub

    Public Sub UpdateRowItemsList()
        Try
            Dim metalName As String = _metal
            RowItemsList.Clear()
            If Not String.IsNullOrWhiteSpace(metalName) Then
                Dim dt As DataTable = DBHelper.ExecuteSalesGeneral("GET_ITEMS_BY_METAL", New Dictionary(Of String, Object) From {
                    {"MetalName", metalName}
                })
                If dt IsNot Nothing Then
                    For Each r As DataRow In dt.Rows
                        ' Names are upper-cased because Contains is case-sensitive; "ring" and
                        ' "RING" would otherwise count as different entries.
                        RowItemsList.Add(r("ItemName").ToString().ToUpper())
                    Next
                End If
            End If
            ' Always add current ItemName to ensure it's available in the ComboBox
            ' even if no row is selected from the dropdown
            If Not String.IsNullOrWhiteSpace(_itemName) AndAlso Not RowItemsList.Contains(_itemName.ToUpper()) Then
                ' Keeps the current item selectable, for example one set from a barcode that the
                ' metal's list does not include.
                RowItemsList.Add(_itemName.ToUpper())
            End If
            ' If current value is no longer valid in per-row list, clear it (validation handles error display)
            If Not RowItemsList.Contains(If(_itemName, "").ToUpper()) Then
                ItemName = ""
            End If
            ' Makes depend on the item, so they are rebuilt after every item list refresh.
            UpdateRowMakesList()
        Catch ex As Exception
            ' Silently handle per-row items list exceptions
        End Try
    End Sub

    Public Sub UpdateRowMakesList()
        Try
            Dim metalName As String = _metal
            Dim itemValue As String = _itemName
            RowMakesList.Clear()

            ' Both a metal and an item are needed to query makes; otherwise the list holds at most
            ' the current Make.
            If Not String.IsNullOrWhiteSpace(metalName) AndAlso Not String.IsNullOrWhiteSpace(itemValue) Then
                Dim dt As DataTable = DBHelper.ExecuteSalesGeneral("GET_MAKES_BY_ITEM", New Dictionary(Of String, Object) From {
                    {"MetalName", metalName},
                    {"ItemName", itemValue}
                })
                If dt IsNot Nothing Then
                    For Each r As DataRow In dt.Rows
                        RowMakesList.Add(r("MakeName").ToString().ToUpper())
                    Next
                End If
            End If
            ' Always add current Make to ensure it's available in the ComboBox
            ' even if no row is selected from the dropdown
            If Not String.IsNullOrWhiteSpace(_make) AndAlso Not RowMakesList.Contains(_make.ToUpper()) Then
                ' As with items, the current make stays in the list even when the query does not
                ' return it.
                RowMakesList.Add(_make.ToUpper())
            End If
            ' If current value is no longer valid in per-row list, clear it (validation handles error display)
            If Not RowMakesList.Contains(If(_make, "").ToUpper()) Then
                Make = ""
            End If
        Catch ex As Exception
            ' Silently handle per-row makes list exceptions
        End Try
    End Sub

End Class

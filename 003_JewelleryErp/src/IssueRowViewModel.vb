' Models one line of an issue entry grid: it holds the line's barcode, metal, item, make, purity,
' weights and charges, and computes its net weight and total value. A barcode entry pulls the
' line's details from the database. A manual entry narrows the choice lists through a cascade: the
' bill category gives the metals, the metal gives the items and purities, and the item gives the
' makes. Numeric codes typed into the metal, item, make or purity cells are turned into names.
' Changes to weights, rate or charges go through Recalculate, which sets the net weight and then
' the total and asks the parent IssueEntryViewModel to refresh the bill totals. The parent also
' supplies the bill category, the OLD and diamond flags, the recall flag and the master purity
' list; it may be Nothing, and every use checks for that.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports GarsaVia

Partial Public Class IssueRowViewModel
    Inherits ViewModelBase
    Implements IDataErrorInfo
    Private _slNo As Integer
    Private _barcode As String = ""
    Private _huid As String = ""
    Private _metal As String = ""
    Private _itemName As String = ""
    Private _make As String = ""
    Private _unit As Integer = 0
    Private _grwt As Decimal = 0D
    Private _stwt As Decimal = 0D
    Private _dct As Decimal = 0D
    Private _dno As Decimal = 0D
    Private _ntwt As Decimal = 0D
    Private _purity As String = "22"
    Private _tagwt As Decimal = 0D
    Private _purCost As Decimal = 0D
    Private _adwt As Decimal = 0D
    Private _rate As Decimal = 0D
    Private _totalValue As Decimal = 0D
    ''' <summary>
    ''' Owning bill view model. It is the only source of category, recall state and fallback
    ''' purities, and it receives UpdateTotals calls after any change that touches a value.
    ''' </summary>
    Private _parent As IssueEntryViewModel
    ''' <summary>
    ''' Set only by the Ntwt setter when the bill is in OLD category, and cleared by the Grwt and
    ''' Stwt setters. While it is set, Recalculate keeps the typed net weight unless forced.
    ''' </summary>
    Private _isNtwtManuallyEdited As Boolean = False
    ''' <summary>
    ''' Per-row choice lists for the grid's combo cells. They are cleared and refilled in place by
    ''' the Update*List methods, so bound controls see the changes without the properties being
    ''' replaced.
    ''' </summary>
    Private _rowMetalsList As New ObservableCollection(Of String)()
    Private _rowItemsList As New ObservableCollection(Of String)()
    Private _rowMakesList As New ObservableCollection(Of String)()
    Private _rowPuritiesList As New ObservableCollection(Of String)()
    Private _schg As Decimal = 0D
    Private _dchg As Decimal = 0D
    Private _mchg As Decimal = 0D
    Private _othChg As Decimal = 0D
    ''' <summary>
    ''' A barcode of blanks or a lone "0" (for example " 0 ") counts as no barcode, so the row is
    ''' treated as a manual entry.
    ''' </summary>
    Public ReadOnly Property HasBarcode As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(_barcode) AndAlso _barcode.Trim() <> "0"
        End Get
    End Property
    Public ReadOnly Property IsManualEntry As Boolean
        Get
            Return Not HasBarcode
        End Get
    End Property

    ''' <summary>
    ''' A row with no parent is never OLD, so its net weight is never editable and is always
    ''' computed.
    ''' </summary>
    Public ReadOnly Property IsOldCategory As Boolean
        Get
            Return If(_parent IsNot Nothing, _parent.IsOldCategory, False)
        End Get
    End Property

    ''' <summary>
    ''' Net weight can be typed only in OLD category; in every other category Recalculate overwrites
    ''' it.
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

    Public Property RowMetalsList As ObservableCollection(Of String)
        Get
            Return _rowMetalsList
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            SetProperty(_rowMetalsList, value, NameOf(RowMetalsList))
        End Set
    End Property
    Public Property RowItemsList As ObservableCollection(Of String)
        Get
            Return _rowItemsList
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            SetProperty(_rowItemsList, value, NameOf(RowItemsList))
        End Set
    End Property
    Public Property RowMakesList As ObservableCollection(Of String)
        Get
            Return _rowMakesList
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            SetProperty(_rowMakesList, value, NameOf(RowMakesList))
        End Set
    End Property
    Public Property RowPuritiesList As ObservableCollection(Of String)
        Get
            Return _rowPuritiesList
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            SetProperty(_rowPuritiesList, value, NameOf(RowPuritiesList))
        End Set
    End Property
    ''' <summary>
    ''' The parent is stored before UpdateRowLists runs, so the first metal list is already filtered
    ''' by the bill category.
    ''' </summary>
    Public Sub New(parentViewModel As IssueEntryViewModel)
        _parent = parentViewModel

        ' Initialize Row Filtering Lists
        UpdateRowLists()
    End Sub
    Public Property SlNo As Integer
        Get
            Return _slNo
        End Get
        Set(value As Integer)
            SetProperty(_slNo, value, NameOf(SlNo))
        End Set
    End Property
    Public Property Barcode As String
        Get
            Return _barcode
        End Get
        Set(value As String)
            ' The derived flags are raised only on a real change. A non-empty barcode triggers the
            ' database lookup; clearing it zeroes the looked-up weights and values but keeps
            ' metal, item, make and purity.
            If SetProperty(_barcode, value, NameOf(Barcode)) Then
                OnPropertyChanged(NameOf(HasBarcode))
                OnPropertyChanged(NameOf(IsManualEntry))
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
            SetProperty(_huid, value, NameOf(Huid))
        End Set
    End Property
    Public Property Metal As String
        Get
            Return _metal
        End Get
        Set(value As String)
            ' A numeric entry is swapped for the metal name first, so the change test and the
            ' cascade work on the name. A real change rebuilds the items and purities, then looks
            ' up a fresh rate.
            Dim resolved = ResolveMetalCode(value)
            If SetProperty(_metal, resolved, NameOf(Metal)) Then
                UpdateRowItemsList()
                UpdateRowPuritiesList() ' Purity defaults from selected metal
                UpdateRateFromPurity()
            End If
        End Set
    End Property
    Public Property ItemName As String
        Get
            Return _itemName
        End Get
        Set(value As String)
            Dim resolved = ResolveItemCode(value)
            ' A change of item rebuilds the makes and refreshes the bill totals; it does not
            ' recalculate the row's own value.
            If SetProperty(_itemName, resolved, NameOf(ItemName)) Then
                UpdateRowMakesList()
                If _parent IsNot Nothing Then _parent.UpdateTotals()
            End If
        End Set
    End Property
    Public Property Make As String
        Get
            Return _make
        End Get
        Set(value As String)
            ' Make allows free entry, try to resolve existing code
            Dim resolved = ResolveMakeCode(value)
            ' Any text is accepted, so a make that is absent from RowMakesList is still stored.
            SetProperty(_make, resolved, NameOf(Make))
        End Set
    End Property

    ' --- Code-to-Name Resolution ---
    Private Function ResolveMetalCode(codeStr As String) As String
        ' Non-numeric text is returned unchanged. A numeric code that has no name, a null result,
        ' or any exception also leaves the text as typed.
        If Not IsNumeric(codeStr) Then Return codeStr
        Try
            ' Text such as "1.5" passes IsNumeric but makes Convert.ToInt32 throw; the catch then
            ' returns the original text.
            Dim code As Integer = Convert.ToInt32(codeStr)
            Dim result = GarsaVia.DBHelper.ExecuteIssueGeneralScalar("RESOLVE_CODE_NAME", New With {.CodeType = "METAL", .Code = code})
            If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                Return Convert.ToString(result).ToUpper()
            End If
        Catch ex As Exception
        End Try
        Return codeStr
    End Function
    Private Function ResolveItemCode(codeStr As String) As String
        If Not IsNumeric(codeStr) Then Return codeStr
        Try
            Dim code As Integer = Convert.ToInt32(codeStr)
            ' Item codes are resolved within the bill category; a row without a parent sends an
            ' empty category.
            Dim category As String = If(_parent IsNot Nothing, _parent.BillCategory, "")
            Dim result = GarsaVia.DBHelper.ExecuteIssueGeneralScalar("RESOLVE_CODE_NAME", New With {.CodeType = "ITEM", .Code = code, .CategoryName = category})
            If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                Return Convert.ToString(result).ToUpper()
            End If
        Catch ex As Exception
        End Try
        Return codeStr
    End Function
    Private Function ResolveMakeCode(codeStr As String) As String
        If Not IsNumeric(codeStr) Then Return codeStr
        Try
            Dim code As Integer = Convert.ToInt32(codeStr)
            Dim category As String = If(_parent IsNot Nothing, _parent.BillCategory, "")
            Dim result = GarsaVia.DBHelper.ExecuteIssueGeneralScalar("RESOLVE_CODE_NAME", New With {.CodeType = "MAKE", .Code = code, .CategoryName = category})
            If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                Return Convert.ToString(result).ToUpper()
            End If
        Catch ex As Exception
        End Try
        Return codeStr
    End Function
    Public Property Unit As Integer
        Get
            Return _unit
        End Get
        Set(value As Integer)
            ' Only Unit, the weights, the rate and the charge setters call Recalculate. Dno and
            ' Tagwt are stored without changing any total.
            If SetProperty(_unit, value, NameOf(Unit)) Then Recalculate()
        End Set
    End Property
    Public Property Grwt As Decimal
        Get
            Return _grwt
        End Get
        Set(value As Decimal)
            If SetProperty(_grwt, value, NameOf(Grwt)) Then
                ' Changing gross or stone weight drops a hand-typed OLD net weight, so the
                ' computed value takes over again. Changes to Dct and Adwt leave that manual value
                ' in place.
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
            If SetProperty(_stwt, value, NameOf(Stwt)) Then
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
            If SetProperty(_dct, value, NameOf(Dct)) Then Recalculate()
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
    Public Property Ntwt As Decimal
        Get
            Return _ntwt
        End Get
        Set(value As Decimal)
            ' Manual entry allowed only for OLD category
            ' For other categories, computed values will override when Recalculate() is called
            If SetProperty(_ntwt, value, NameOf(Ntwt)) Then
                ' The manual flag is set only in OLD category. In other categories the typed value
                ' lasts until the next Recalculate, which overwrites it.
                If IsOldCategory Then
                    ' Mark as manually edited for OLD category to prevent auto-recalculation
                    _isNtwtManuallyEdited = True
                End If
                ' Always recalculate total value when Ntwt changes
                RecalculateTotalValue()
            End If
        End Set
    End Property
    Public Property Purity As String
        Get
            Return _purity
        End Get
        Set(value As String)
            Dim resolved = ResolvePurityCode(value)
            ' A numeric purity entry is resolved and reformatted before it is stored, and a
            ' changed purity fetches a new rate.
            If SetProperty(_purity, resolved, NameOf(Purity)) Then
                UpdateRateFromPurity()
            End If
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
    Public Property PurCost As Decimal
        Get
            Return _purCost
        End Get
        Set(value As Decimal)
            If SetProperty(_purCost, value, NameOf(PurCost)) Then Recalculate()
        End Set
    End Property
    Public Property Adwt As Decimal
        Get
            Return _adwt
        End Get
        Set(value As Decimal)
            If SetProperty(_adwt, value, NameOf(Adwt)) Then Recalculate()
        End Set
    End Property
    Public Property Rate As Decimal
        Get
            Return _rate
        End Get
        Set(value As Decimal)
            If SetProperty(_rate, value, NameOf(Rate)) Then
                ' If rate is set manually or resolved, trigger calculation
                Recalculate()
            End If
        End Set
    End Property
    Public Property Schg As Decimal
        Get
            Return _schg
        End Get
        Set(value As Decimal)
            If SetProperty(_schg, value, NameOf(Schg)) Then
                Recalculate()
            End If
        End Set
    End Property
    Public Property Dchg As Decimal
        Get
            Return _dchg
        End Get
        Set(value As Decimal)
            If SetProperty(_dchg, value, NameOf(Dchg)) Then
                ' Dflg is derived from Dchg, so the Dchg setter raises its change notice here.
                OnPropertyChanged(NameOf(Dflg))
                Recalculate()
            End If
        End Set
    End Property
    ''' <summary>The tick in the grid's Dchg column: the line carries a diamond charge.</summary>
    Public ReadOnly Property Dflg As Boolean
        Get
            Return Dchg <> 0D
        End Get
    End Property
    ''' <summary>
    ''' The grid's Design and Repair columns. No barcode, recall or save of an issue line carries
    ''' either, so they stay blank and unticked unless set.
    ''' </summary>
    Public Property Design As String = ""
    Public Property Rprid As Boolean
    Public Property Mchg As Decimal
        Get
            Return _mchg
        End Get
        Set(value As Decimal)
            If SetProperty(_mchg, value, NameOf(Mchg)) Then
                Recalculate()
            End If
        End Set
    End Property
    Public Property OthChg As Decimal
        Get
            Return _othChg
        End Get
        Set(value As Decimal)
            If SetProperty(_othChg, value, NameOf(OthChg)) Then
                Recalculate()
            End If
        End Set
    End Property
    Public Property TotalValue As Decimal
        Get
            Return _totalValue
        End Get
        Set(value As Decimal)
            SetProperty(_totalValue, value, NameOf(TotalValue))
        End Set
    End Property
    ''' <summary>
    ''' Fills the row from the barcode record. Huid, Metal, ItemName and Make go through their
    ''' setters, so the choice lists and a rate lookup run as they do for typed values. The weights,
    ''' purity and rate are then written straight to their fields, so there is one Recalculate at
    ''' the end instead of one per field. If no record is found, the row is left as it was; any
    ''' exception leaves the row partly filled.
    ''' </summary>
    Private Sub LoadDetailsFromBarcode()
        If String.IsNullOrWhiteSpace(Barcode) Then Return
        ' Don't load barcode details if we're recalling a bill
        If _parent IsNot Nothing AndAlso _parent.IsRecalling Then
            Return
        End If
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"Barcode", Barcode.Trim()}
            }
            ' Only the first returned row is used.
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteIssueGeneral("GET_BARCODE_INFO", parameters)
            If dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                Huid = If(IsDBNull(row("Huid")), "", Convert.ToString(row("Huid")))
                Metal = If(IsDBNull(row("Metal")), "", Convert.ToString(row("Metal")))
                ItemName = If(IsDBNull(row("Item")), "", Convert.ToString(row("Item")))
                Make = If(IsDBNull(row("Make")), "", Convert.ToString(row("Make")))
                ' Direct field writes overwrite anything the Metal setter's cascade just set, such
                ' as the default purity and the looked-up rate.
                _grwt = If(IsDBNull(row("Grwt")), 0D, Convert.ToDecimal(row("Grwt")))
                _stwt = If(IsDBNull(row("Stwt")), 0D, Convert.ToDecimal(row("Stwt")))
                _dno = If(IsDBNull(row("Dno")), 0D, Convert.ToDecimal(row("Dno")))
                _dct = If(IsDBNull(row("Dwt")), 0D, Convert.ToDecimal(row("Dwt")))
                _adwt = If(IsDBNull(row("Adwt")), 0D, Convert.ToDecimal(row("Adwt")))
                _tagwt = If(IsDBNull(row("Tagwt")), 0D, Convert.ToDecimal(row("Tagwt")))
                _purity = If(IsDBNull(row("Purity")), "", Convert.ToString(row("Purity")))
                _rate = If(IsDBNull(row("P_Rate")), 0D, Convert.ToDecimal(row("P_Rate")))

                ' If no rate from barcode, resolve it from metal and purity
                If _rate = 0 Then
                    Try
                        Dim purityVal As Decimal = 0
                        ' Purity text that does not parse is sent with PurityVal 0, alongside the
                        ' raw text, and the lookup decides from those. A failed lookup leaves the
                        ' rate at 0.
                        Decimal.TryParse(_purity, purityVal)
                        Dim rateResult = DBHelper.ExecuteIssueGeneralScalar("RESOLVE_RATE", New Dictionary(Of String, Object) From {
                            {"MetalName", Metal},
                            {"PurityVal", purityVal},
                            {"Purity", _purity}
                        })
                        If rateResult IsNot Nothing AndAlso Not IsDBNull(rateResult) Then
                            _rate = Convert.ToDecimal(rateResult)

                        End If
                    Catch
                        ' Continue with rate = 0
                    End Try
                End If
                Dim Pschg As Decimal
                Pschg = If(IsDBNull(row("P_Schg")), 0D, Convert.ToDecimal(row("P_Schg")))
                Dim Pdchg As Decimal
                Pdchg = If(IsDBNull(row("P_Dchg")), 0D, Convert.ToDecimal(row("P_Dchg")))
                Dim Pmchg As Decimal
                Pmchg = If(IsDBNull(row("P_Mchg")), 0D, Convert.ToDecimal(row("P_Mchg")))
                ' Purchase cost is the sum of the three stored charges; for example, 150 + 0 + 350
                ' gives 500.
                _purCost = Pschg + Pdchg + Pmchg
                ' Assume Qty = 1
                _unit = 1
                ' The fields above were written without SetProperty, so each bound cell is
                ' notified here. Recalculate then raises Ntwt and TotalValue again with the final
                ' values.
                OnPropertyChanged(NameOf(Huid))
                OnPropertyChanged(NameOf(Metal))
                OnPropertyChanged(NameOf(ItemName))
                OnPropertyChanged(NameOf(Make))
                OnPropertyChanged(NameOf(Grwt))
                OnPropertyChanged(NameOf(Stwt))
                OnPropertyChanged(NameOf(Dno))
                OnPropertyChanged(NameOf(Dct))
                OnPropertyChanged(NameOf(Adwt))
                OnPropertyChanged(NameOf(Ntwt))
                OnPropertyChanged(NameOf(Tagwt))
                OnPropertyChanged(NameOf(Purity))
                OnPropertyChanged(NameOf(PurCost))
                OnPropertyChanged(NameOf(Rate))
                OnPropertyChanged(NameOf(Unit))
                Recalculate()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Called when the barcode is blanked. It zeroes the barcode-derived values but keeps metal,
    ''' item, make, purity and the charges, then recalculates so the total reflects only those
    ''' remaining charges.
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

        OnPropertyChanged(NameOf(Huid))
        OnPropertyChanged(NameOf(Grwt))
        OnPropertyChanged(NameOf(Stwt))
        OnPropertyChanged(NameOf(Dno))
        OnPropertyChanged(NameOf(Dct))
        OnPropertyChanged(NameOf(Adwt))
        OnPropertyChanged(NameOf(Ntwt))
        OnPropertyChanged(NameOf(Tagwt))
        OnPropertyChanged(NameOf(PurCost))
        OnPropertyChanged(NameOf(Rate))
        OnPropertyChanged(NameOf(Unit))
        OnPropertyChanged(NameOf(TotalValue))

        Recalculate()
    End Sub

    ''' <summary>
    ''' Empties the row for the next entry. It writes fields directly, so no lookups or cascades
    ''' run. Metal, Purity and the row lists are kept, so the next manual line starts with the same
    ''' metal and purity and its choice lists still match them.
    ''' </summary>
    Public Sub ClearRow()
        _barcode = ""
        ' Manual entries: preserve Metal and Purity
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
        _schg = 0D
        _dchg = 0D
        _mchg = 0D
        _othChg = 0D

        OnPropertyChanged(NameOf(Barcode))
        OnPropertyChanged(NameOf(Huid))
        ' Manual entries: preserve metal and Purity from previous row - don't notify them
        OnPropertyChanged(NameOf(ItemName))
        OnPropertyChanged(NameOf(Make))
        OnPropertyChanged(NameOf(Grwt))
        OnPropertyChanged(NameOf(Stwt))
        OnPropertyChanged(NameOf(Dno))
        OnPropertyChanged(NameOf(Dct))
        OnPropertyChanged(NameOf(Adwt))
        OnPropertyChanged(NameOf(Ntwt))
        OnPropertyChanged(NameOf(Tagwt))
        OnPropertyChanged(NameOf(PurCost))
        OnPropertyChanged(NameOf(Rate))
        OnPropertyChanged(NameOf(Unit))
        OnPropertyChanged(NameOf(TotalValue))
        OnPropertyChanged(NameOf(Schg))
        OnPropertyChanged(NameOf(Dchg))
        OnPropertyChanged(NameOf(Mchg))
        OnPropertyChanged(NameOf(OthChg))
        OnPropertyChanged(NameOf(HasBarcode))
        OnPropertyChanged(NameOf(IsManualEntry))

        ' Recalculate to ensure consistency
        Recalculate()
    End Sub
    Public Sub RecalculateTotalValue()
        ' totalValue = purCost + (ntwt * rate) + schg + dchg + mchg + othChg
        TotalValue = Math.Round(PurCost + (Ntwt * Rate) + Schg + Dchg + Mchg + OthChg, 2)
        ' Each row change pushes its total up to the bill immediately; the bill is not recomputed
        ' in batches.
        If _parent IsNot Nothing Then _parent.UpdateTotals()
    End Sub

    ''' <summary>
    ''' Order matters: net weight is set first, then other charges are cleared where they do not
    ''' apply, and then the total is taken from both. forceRecalcNtwt overrides a manual OLD net
    ''' weight but does not clear the manual flag.
    ''' </summary>
    Public Sub Recalculate(Optional forceRecalcNtwt As Boolean = False)
        ' Recalculate and override Ntwt based on category and Grwt/Stwt/Dct/Adwt
        ' EXCEPT if manually edited in OLD category
        Dim isDia = _parent IsNot Nothing AndAlso _parent.IsDiamondCategory

        ' Net weight is computed unless the row is OLD and hand-edited. Example, gold: Grwt 10,
        ' Stwt 1, Dct 2.5, Adwt 0.2 gives 10 - 1 - 0.5 - 0.2 = 8.3. Diamond with the same inputs:
        ' 10 - 0.2 - 0.5 - 0.2 = 9.1. A negative result is clamped to 0.
        If Not IsOldCategory OrElse Not _isNtwtManuallyEdited OrElse forceRecalcNtwt Then
            If isDia Then
                ' DIAMOND: Ntwt = Grwt - (Stwt/5) - (Dct/5) - Adwt
                _ntwt = Math.Max(0D, Grwt - (Stwt / 5D) - (Dct / 5D) - Adwt)
            Else
                ' GOLD / Others: Ntwt = Grwt - Stwt - (Dct/5) - Adwt
                _ntwt = Math.Max(0D, Grwt - Stwt - (Dct / 5D) - Adwt)
            End If
            OnPropertyChanged(NameOf(Ntwt))
        End If

        ' Other charges apply only to diamond items with a gross weight
        If Not isDia OrElse Grwt <= 0D Then
            ' OthChg is zeroed for non-diamond bills or a row with no gross weight, with a notice
            ' raised only when the value actually changes.
            If _othChg <> 0D Then
                _othChg = 0D
                OnPropertyChanged(NameOf(OthChg))
            End If
        End If

        RecalculateTotalValue()
    End Sub

#Region "IDataErrorInfo"
    ''' <summary>
    ''' No row-level error is reported; all messages come from the per-column indexer.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return Nothing
        End Get
    End Property
    Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' A row with no gross weight, no units and a blank barcode, metal and item reports no
            ' error in any column, so fresh blank rows are not flagged.
            If Grwt <= 0D AndAlso Unit <= 0 AndAlso String.IsNullOrWhiteSpace(Barcode) AndAlso
               String.IsNullOrWhiteSpace(Metal) AndAlso String.IsNullOrWhiteSpace(ItemName) Then Return Nothing
            Select Case columnName
                Case NameOf(Metal) : If String.IsNullOrWhiteSpace(Metal) Then Return "Metal is required."
                Case NameOf(ItemName) : If String.IsNullOrWhiteSpace(ItemName) Then Return "Item is required."
                Case NameOf(Make) : If String.IsNullOrWhiteSpace(Make) Then Return "Make is required."
                Case NameOf(Purity) : If String.IsNullOrWhiteSpace(Purity) Then Return "Purity is required."
                Case NameOf(Grwt) : If Grwt <= 0D AndAlso String.IsNullOrWhiteSpace(Barcode) Then Return "Gross Weight is required."
                Case NameOf(Stwt)
                    Dim isDia = _parent IsNot Nothing AndAlso _parent.IsDiamondCategory
                    ' Diamond stone entries are compared at a fifth of their value, as in the net
                    ' weight formula. Example: Stwt 60 with Grwt 10 gives 12, which is at least
                    ' 10, so the cell is flagged. Gold Stwt 10 with Grwt 10 is flagged too.
                    Dim effStwt = If(isDia, Stwt / 5D, Stwt)
                    If Stwt < 0D Then Return If(isDia, "Stone Carats cannot be negative.", "Stone Weight cannot be negative.")
                    If Grwt > 0D AndAlso effStwt >= Grwt Then Return If(isDia, "Stone Carats must be less than Gross Weight.", "Stone Weight must be less than Gross Weight.")
                Case NameOf(Adwt)
                    If Adwt < 0D Then Return "Additional Weight cannot be negative."
                    If Grwt > 0D AndAlso Adwt >= Grwt Then Return "Additional Weight must be less than Gross Weight."
            End Select
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Checks run in a fixed order and the first failure sets errorMessage and returns False;
    ''' errorMessage is left untouched on success. Unlike the indexer, this check requires gross
    ''' weight even on barcode rows.
    ''' </summary>
    Public Function IsValidRow(ByRef errorMessage As String) As Boolean

        ' Metal must not be empty
        If String.IsNullOrWhiteSpace(Metal) Then
            errorMessage = "Metal is required."
            Return False
        End If

        ' Item must not be empty
        If String.IsNullOrWhiteSpace(ItemName) Then
            errorMessage = "Item is required."
            Return False
        End If

        ' Make must not be empty
        If String.IsNullOrWhiteSpace(Make) Then
            errorMessage = "Make is required."
            Return False
        End If

        ' Grwt must be greater than 0
        If Grwt <= 0 Then
            errorMessage = "Gross weight (Grwt) must be greater than 0."
            Return False
        End If

        ' Ntwt must be greater than 0
        If Ntwt <= 0 Then
            errorMessage = "Net weight (Ntwt) must be greater than 0."
            Return False
        End If

        ' Ntwt must not be greater than Grwt
        If Ntwt > Grwt Then
            errorMessage = "Net weight (Ntwt) cannot be greater than Gross weight (Grwt)."
            Return False
        End If

        ' Purity must be non-zero
        Dim purityVal As Decimal = 0
        ' Purity must parse as a decimal under the current culture; text that does not parse fails
        ' here, just as 0 does.
        If String.IsNullOrWhiteSpace(Purity) OrElse Not Decimal.TryParse(Purity, purityVal) OrElse purityVal = 0 Then
            errorMessage = "Purity must be non-zero."
            Return False
        End If

        ' Rate must be non-zero
        If Rate = 0 Then
            errorMessage = "Rate must be non-zero."
            Return False
        End If

        ' TotalValue must be non-zero
        If TotalValue = 0 Then
            errorMessage = "Total Value must be non-zero."
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Rate always goes through its setter, so any change recalculates the line. A blank metal or
    ''' purity, a null result or any exception sets the rate to 0.
    ''' </summary>
    Public Sub UpdateRateFromPurity()
        ' During a recall the rate is left alone, so a recalled bill keeps the rates it was saved
        ' with.
        If _parent IsNot Nothing AndAlso _parent.IsRecalling Then Return
        Try
            Dim currentMetal = _metal
            Dim currentPurity = _purity
            If Not String.IsNullOrWhiteSpace(currentMetal) AndAlso Not String.IsNullOrWhiteSpace(currentPurity) Then
                Dim purityVal As Decimal = 0
                Decimal.TryParse(currentPurity, purityVal)
                ' Text such as "22.5" is sent both as typed and parsed. Text that does not parse
                ' sends PurityVal 0 with the raw text.
                Dim result = GarsaVia.DBHelper.ExecuteIssueGeneralScalar("RESOLVE_RATE", New With {.MetalName = currentMetal, .Purity = currentPurity, .PurityVal = purityVal})
                If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                    ' Going through the setter recalculates the line. An exception sets the rate
                    ' to 0.
                    Rate = Convert.ToDecimal(result)
                Else
                    Rate = 0D
                End If
            Else
                Rate = 0D
            End If
        Catch ex As Exception
            Rate = 0D
        End Try
    End Sub
#End Region
#Region "Filtering Logic"
    ''' <summary>
    ''' Rebuilds the metal list from the bill category, then refreshes items and purities, which in
    ''' turn refresh makes. A blank category gives an empty list. Any exception stops the cascade at
    ''' that point.
    ''' </summary>
    Public Sub UpdateRowLists()
        Try
            ' Filter metals based on bill Category
            Dim category As String = If(_parent IsNot Nothing, _parent.BillCategory, "")
            RowMetalsList.Clear()
            If Not String.IsNullOrWhiteSpace(category) Then
                Dim dtm As DataTable = GarsaVia.DBHelper.ExecuteIssueGeneral("GET_METALS_BY_CATEGORY", New With {.CategoryName = category})
                If dtm IsNot Nothing Then
                    For Each row As DataRow In dtm.Rows
                        RowMetalsList.Add(row("MetalName").ToString.ToUpper)
                    Next
                End If
            End If
            ' With exactly one metal it is chosen automatically. With none the metal is cleared.
            ' With several the current metal is kept, even if it is not in the list.
            If RowMetalsList.Count = 1 Then
                Metal = RowMetalsList(0)
            ElseIf RowMetalsList.Count = 0 Then
                Metal = ""
            End If
            ' Update Items based on Metal (Master Data)
            UpdateRowItemsList()
            ' Purity defaults from filtered list
            UpdateRowPuritiesList()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A blank or non-numeric entry is returned unchanged, as is a code with no match or a failed
    ''' lookup. The code is sent both as text and as a decimal.
    ''' </summary>
    Private Function ResolvePurityCode(codeStr As String) As String
        If String.IsNullOrWhiteSpace(codeStr) OrElse Not IsNumeric(codeStr) Then Return codeStr
        Try
            Dim code As Decimal = Convert.ToDecimal(codeStr)
            Dim result = GarsaVia.DBHelper.ExecuteIssueGeneralScalar("RESOLVE_CODE_NAME", New With {.CodeType = "PURITY", .Code = codeStr, .PurityVal = code})
            If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                ' The resolved purity is stored in invariant "0.##" form, so 22.50 becomes "22.5"
                ' and 22.00 becomes "22", matching the list entries.
                Return Convert.ToDecimal(result).ToString("0.##", CultureInfo.InvariantCulture)
            End If
        Catch
        End Try
        Return codeStr
    End Function

    ''' <summary>
    ''' Builds the purities for the current metal in invariant "0.##" form. If none are found, it
    ''' falls back to the parent's master list. The current purity is kept, and is added to the list
    ''' if missing.
    ''' </summary>
    Public Sub UpdateRowPuritiesList()
        Try
            Dim currentMetal = _metal
            RowPuritiesList.Clear()
            If Not String.IsNullOrWhiteSpace(currentMetal) Then
                Dim dtp As DataTable = GarsaVia.DBHelper.ExecuteIssueGeneral("GET_PURITIES_BY_METAL", New With {.MetalName = currentMetal})
                If dtp IsNot Nothing Then
                    For Each row As DataRow In dtp.Rows
                        Dim dec As Decimal = Convert.ToDecimal(row("Karat"))
                        Dim formatted As String = dec.ToString("0.##", CultureInfo.InvariantCulture)
                        RowPuritiesList.Add(formatted)
                    Next
                End If
            End If
            ' Fallback: when no purities are found for this metal, use master data purities as row default
            If RowPuritiesList.Count = 0 AndAlso _parent IsNot Nothing AndAlso _parent.PuritiesList IsNot Nothing Then
                ' Master entries that parse are reformatted to the same "0.##" form; others are
                ' added as they are.
                For Each pur In _parent.PuritiesList
                    Dim dec As Decimal
                    If Decimal.TryParse(pur, dec) Then
                        RowPuritiesList.Add(dec.ToString("0.##", CultureInfo.InvariantCulture))
                    Else
                        RowPuritiesList.Add(pur)
                    End If
                Next
            End If
            ' Preserve current purity value even if not in the filtered list
            Dim purityStr As String = _purity
            ' The current purity is matched in normalized form, so "22.50" keeps its place as
            ' "22.5" while _purity itself is not rewritten.
            If Not String.IsNullOrWhiteSpace(_purity) Then
                Dim purityDec As Decimal
                If Decimal.TryParse(_purity, purityDec) Then
                    purityStr = purityDec.ToString("0.##", CultureInfo.InvariantCulture)
                End If
                If Not RowPuritiesList.Contains(purityStr) Then
                    RowPuritiesList.Add(purityStr)
                End If
            End If
            ' Because a non-blank purity was just added to the list, the first entry is picked
            ' only when the purity is blank. Setting Purity through its setter then looks up the
            ' rate.
            If RowPuritiesList.Count > 0 Then
                If String.IsNullOrWhiteSpace(_purity) OrElse Not RowPuritiesList.Contains(purityStr) Then
                    Purity = RowPuritiesList(0)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the item list for the current metal in upper case and then rebuilds the makes, since
    ''' makes depend on both metal and item.
    ''' </summary>
    Public Sub UpdateRowItemsList()
        Try
            Dim currentMetal = _metal
            RowItemsList.Clear()
            If Not String.IsNullOrWhiteSpace(currentMetal) Then
                Dim dti As DataTable = GarsaVia.DBHelper.ExecuteIssueGeneral("GET_ITEMS_BY_METAL", New With {.MetalName = currentMetal})
                If dti IsNot Nothing Then
                    For Each row As DataRow In dti.Rows
                        RowItemsList.Add(row("ItemName").ToString.ToUpper)
                    Next
                End If
            End If
            ' Preserve current item value even if not in the filtered list
            If Not String.IsNullOrWhiteSpace(_itemName) AndAlso Not RowItemsList.Contains(_itemName.ToUpper()) Then
                ' A current item that is not in the filtered list, for example one set from a
                ' barcode, is added in upper case so the combo can still show it.
                RowItemsList.Add(_itemName.ToUpper())
            End If
            ' ItemName is cleared when the list lacks it in upper case. Clearing goes through
            ' the setter, which also rebuilds the makes.
            If Not RowItemsList.Contains(If(_itemName, "").ToUpper()) Then
                ItemName = ""
            End If
            ' Update Makes based on Item (Master Data)
            UpdateRowMakesList()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Makes are fetched only when both metal and item are set; otherwise the list holds at most
    ''' the current make.
    ''' </summary>
    Public Sub UpdateRowMakesList()
        Try
            Dim currentMetal = _metal
            Dim currentItem = _itemName
            RowMakesList.Clear()
            If Not String.IsNullOrWhiteSpace(currentMetal) AndAlso Not String.IsNullOrWhiteSpace(currentItem) Then
                Dim dtma As DataTable = GarsaVia.DBHelper.ExecuteIssueGeneral("GET_MAKES_BY_ITEM", New With {.MetalName = currentMetal, .ItemName = currentItem})
                If dtma IsNot Nothing Then
                    For Each row As DataRow In dtma.Rows
                        RowMakesList.Add(row("MakeName").ToString.ToUpper)
                    Next
                End If
            End If
            ' The current make is compared and added in upper case, so a free-typed make stays
            ' selectable after the rebuild.
            If Not String.IsNullOrWhiteSpace(_make) AndAlso Not RowMakesList.Contains(_make.ToUpper()) Then
                RowMakesList.Add(_make.ToUpper())
            End If
            If Not RowMakesList.Contains(If(_make, "").ToUpper()) Then
                Make = ""
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
End Class

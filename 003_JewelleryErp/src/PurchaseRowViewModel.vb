Imports System.ComponentModel

Partial Public Class PurchaseRowViewModel
    Inherits ViewModelBase
    Implements IDataErrorInfo
    Private _slNo As Integer
    Public ReadOnly Property ParentViewModel As Object
        Get
            Return _parent
        End Get
    End Property
    Private _description As String = ""
    Private _unit As Integer = 0
    Private _grwt As Decimal = 0D
    Private _stwt As Decimal = 0D
    Private _dwt As Decimal = 0D
    Private _adwt As Decimal = 0D
    Private _dno As Integer = 0
    Private _dipwt As Decimal = 0D

    Public Property ItemName As String
        Get
            Return Description
        End Get
        Set(value As String)
            Description = value
            OnPropertyChanged(NameOf(ItemName))
        End Set
    End Property

    ' The old purchase grid's clarity column. No detail column or save payload key holds it, so
    ' it is not saved with the bill.
    Public Property Clarity As String

    Public Property Dno As Integer
        Get
            Return _dno
        End Get
        Set(value As Integer)
            SetProperty(_dno, value, NameOf(Dno))
        End Set
    End Property

    Public Property Dct As Decimal
        Get
            Return Dwt
        End Get
        Set(value As Decimal)
            ' Dct is just another name for Dwt in the view model
            Dwt = value
            OnPropertyChanged(NameOf(Dct))
        End Set
    End Property

    Public Property Sct As Decimal
        Get
            Return Stwt
        End Get
        Set(value As Decimal)
            ' Sct is just another name for Stwt in the view model
            Stwt = value
            OnPropertyChanged(NameOf(Sct))
        End Set
    End Property

    ' DIPWT (Diamond Wastage Weight) Property - Calculated from input text
    Private _dipwtInputText As String = "0"

    Public Property Dipwt As Decimal
        Get
            Return _dipwt
        End Get
        Set(value As Decimal)
            If SetProperty(_dipwt, value, NameOf(Dipwt)) Then
                RecalculateRow()
            End If
        End Set
    End Property

    Public Property DipwtInputText As String
        Get
            Return _dipwtInputText
        End Get
        Set(value As String)
            If SetProperty(_dipwtInputText, value, NameOf(DipwtInputText)) Then
                CalculateDipwtFromInput(value)
            End If
        End Set
    End Property

    Private Sub CalculateDipwtFromInput(inputText As String)
        If String.IsNullOrWhiteSpace(inputText) Then
            _dipwt = 0D
            RecalculateRow()
            Return
        End If

        Dim txt As String = inputText.Trim()

        ' Check for percent: "1.000%" or "1.000*"
        If txt.EndsWith("%") OrElse txt.EndsWith("*") Then
            Dim numericPart As String = txt.Substring(0, txt.Length - 1).Trim()
            Dim percentValue As Decimal
            ' Invariant culture is tried first, so "." is read as a decimal point before the
            ' current culture gets a chance. Unparseable text gives 0.
            If Decimal.TryParse(numericPart, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, percentValue) OrElse
               Decimal.TryParse(numericPart, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, percentValue) Then
                ' Calculate DIPWT as percentage of NTWT
                Dim netWt As Decimal = Math.Max(0D, _grwt - _stwt - _dwt - _adwt)
                ' The base is gross minus stone, diamond and added weights. It always uses the
                ' whole-weight formula and never includes DIPWT itself. For example, 10 - 1 - 0.5
                ' - 0 = 8.5, and "2%" gives 0.17. The result is fixed when the text is entered, so
                ' later weight edits do not rescale it.
                _dipwt = Math.Round(netWt * (percentValue / 100D), 3)
            Else
                _dipwt = 0D
            End If
        Else
            ' Direct numeric - fixed weight
            Dim numericValue As Decimal
            If Decimal.TryParse(txt, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, numericValue) OrElse
               Decimal.TryParse(txt, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, numericValue) Then
                _dipwt = numericValue
            Else
                _dipwt = 0D
            End If
        End If

        ' Ensure NTWT updates immediately
        RecalculateRow()
    End Sub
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
    Private _isTotalAmountUserEntered As Boolean = False
    ''' <summary>
    ''' The parent is untyped and its members are bound late. A parent lacking a member used here,
    ''' such as UpdateTotals, BillMode or IsDiamondVisible, fails only at runtime.
    ''' </summary>
    Private _parent As Object
    Public Property XrfValue As Decimal
        Get
            Return _xrfValue
        End Get
        Set(value As Decimal)
            If SetProperty(_xrfValue, value, NameOf(XrfValue)) Then
                ' XrfValue changed → notify Xaml to update the display
                OnPropertyChanged(NameOf(XrfInputText))
            End If
        End Set
    End Property
    Private _xrfValue As Decimal = 0D          ' default empty

    ''' <summary>
    ''' Zero and negative values display as empty; other values show two decimals in the current
    ''' culture.
    ''' </summary>
    Public Property XrfInputText As String
        Get
            ' Display: empty if 0
            If _xrfValue <= 0 Then Return ""
            Return _xrfValue.ToString("F2")
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                XrfValue = 0D
                Return
            End If
            ' Parse the input
            Dim numVal As Decimal
            If Decimal.TryParse(value, Globalization.NumberStyles.Any,
                            Globalization.CultureInfo.InvariantCulture, numVal) OrElse
           Decimal.TryParse(value, Globalization.NumberStyles.Any,
                            Globalization.CultureInfo.CurrentCulture, numVal) Then
                XrfValue = numVal
            Else
                XrfValue = 0D
            End If
            ' This is raised even when the value is unchanged, so rejected or differently
            ' formatted text is replaced by the standard display.
            OnPropertyChanged(NameOf(XrfInputText))
        End Set
    End Property

    Public Property Amount As Decimal
        Get
            Return TotalAmount
        End Get
        Set(value As Decimal)
            ' Setting Amount goes through TotalAmount, so it marks the total as typed.
            TotalAmount = value
            OnPropertyChanged(NameOf(Amount))
        End Set
    End Property

    ' ============================================
    ' PROPERTIES FOR PARENT VIEWMODEL ACCESS
    ' ============================================
    Public ReadOnly Property RowItemsList As System.Collections.ObjectModel.ObservableCollection(Of String)
        Get
            Return CType(_parent?.ItemsList, System.Collections.ObjectModel.ObservableCollection(Of String))
        End Get
    End Property

    Public ReadOnly Property RowPuritiesList As System.Collections.ObjectModel.ObservableCollection(Of String)
        Get
            Return CType(_parent?.PuritiesList, System.Collections.ObjectModel.ObservableCollection(Of String))
        End Get
    End Property
    ' ============================================
    ' TAX OLD - VISUAL INDICATOR ONLY
    ' ============================================
    Private _taxOldType As String = ""

    Public Property TaxOldType As String
        Get
            Return _taxOldType
        End Get
        Set(value As String)
            SetProperty(_taxOldType, value, NameOf(TaxOldType))
        End Set
    End Property
    ''' <summary>
    ''' Always returns False so STWT textbox remains editable.
    ''' </summary>
    Public ReadOnly Property IsStwtReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Always returns False so SCHG textbox remains editable.
    ''' </summary>
    Public ReadOnly Property IsSchgReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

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
            ' If set to -1 or empty, default to 1
            If value <= 0 Then
                ' The coercion applies only through this setter. LoadFromDatabase and ClearRow
                ' write the field directly and can leave 0.
                value = 1
            End If

            If SetProperty(_unit, value, NameOf(Unit)) Then
                ' Update totals when unit changes
                _parent?.UpdateTotals()
            End If
        End Set
    End Property

    Public Property Grwt As Decimal
        Get
            Return _grwt
        End Get
        Set(value As Decimal)
            If SetProperty(_grwt, value, NameOf(Grwt)) Then
                ' Raising Unit, Schg, Dchg and Mchg makes WPF query the IDataErrorInfo indexer for
                ' them again, so their error markers follow the new gross weight.
                RecalculateRow()
                OnPropertyChanged(NameOf(Unit))
                OnPropertyChanged(NameOf(Schg))
                OnPropertyChanged(NameOf(Dchg))
                OnPropertyChanged(NameOf(Mchg))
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
                OnPropertyChanged(NameOf(Sct))
                ' This re-queries the Schg validation, whose rule depends on stone weight.
                OnPropertyChanged(NameOf(Schg))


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
                OnPropertyChanged(NameOf(Dct))
                ' This re-queries the Dchg validation, whose rule depends on diamond weight.
                OnPropertyChanged(NameOf(Dchg))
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
            If SetProperty(_ntwt, value, NameOf(Ntwt)) Then
                RecalculatePure() ' NTWT affects PURE
            End If
        End Set
    End Property

    Public Property Rate As Decimal
        Get
            Return _rate
        End Get
        Set(value As Decimal)
            ' There is no equality check, so setting the same rate still recalculates cost and
            ' drops a typed total.
            _rate = value
            OnPropertyChanged(NameOf(Rate))
            RecalculateCost()
        End Set
    End Property

    Public Property Purity As String
        Get
            Return _purity
        End Get
        Set(value As String)
            If SetProperty(_purity, value, NameOf(Purity)) Then
                ' If changing purity, reset touch entered flag
                _isTouchUserEntered = False

                ' Always update touch from purity when it changes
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
                ' A non-zero touch counts as entered by the user
                If value = 0 Then
                    ' Clearing the flag on zero lets the next purity change refill Touch from the
                    ' lookup.
                    _isTouchUserEntered = False
                Else
                    _isTouchUserEntered = True
                End If

                ' Rate is recalculated before PURE so the cost computed from the new PURE already
                ' uses the new rate.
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
            ' PURE = NTWT * Touch / 100, computed in Double and converted back. For example, net
            ' 8.5 and touch 91.6 give 7.786.
            If SetProperty(_pure, value, NameOf(Pure)) Then
                RecalculateCost() ' PURE affects MtlCost
            End If
        End Set
    End Property

    Public Property Schg As Decimal
        Get
            Return _schg
        End Get
        Set(value As Decimal)
            If SetProperty(_schg, value, NameOf(Schg)) Then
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
        Set(value As Decimal)
            If SetProperty(_mtlCost, value, NameOf(MtlCost)) Then
                ' MtlCost changed directly, recalculate Total
                RecalculateTotal()

            End If
        End Set
    End Property

    ''' <summary>
    ''' Re-entering the same value still takes effect while the flag is false, so typing the already
    ''' computed total marks it as typed. Metal cost is then derived backwards: a total of 50000
    ''' with charges 2000, 0, 0 and 500 gives a metal cost of 47500. It is written to the field so
    ''' the MtlCost setter does not run RecalculateTotal and overwrite the typed total.
    ''' </summary>
    Public Property TotalAmount As Decimal
        Get
            Return _totalAmount
        End Get
        Set(value As Decimal)
            ' SEPARATE RULE: TOTAL can be entered directly
            ' When TOTAL is entered directly: MTL COST = TOTAL - (SCHG + DCHG + ACHG + MCHG)
            ' When MTL COST changes: TOTAL should NOT change (it's entered by user)
            If _totalAmount <> value OrElse Not _isTotalAmountUserEntered Then
                _totalAmount = value
                _isTotalAmountUserEntered = True

                ' Recalculate MTL COST from TOTAL WITHOUT triggering Total recalculation
                ' (Because TOTAL was entered directly, it should stay as entered)
                _mtlCost = _totalAmount - (_schg + _dchg + _achg + _mchg)
                OnPropertyChanged(NameOf(MtlCost))

                OnPropertyChanged(NameOf(TotalAmount))
                OnPropertyChanged(NameOf(Amount))
                _parent?.UpdateTotals()
            End If
        End Set
    End Property

    Public Sub New(parentViewModel As Object)
        _parent = parentViewModel
    End Sub

    Public Sub RecalculateRow()
        ' AD27 DIAMOND SUPPORT: Calculate NTWT
        ' When IsDiamondVisible (Category: DIAMOND):
        ' NTWT = GRWT - ADWT - DIPWT - (STWT / 5) - (DWT / 5)
        ' Otherwise (Category: GOLD, etc.):
        ' NTWT = GRWT - STWT - DWT - ADWT - DIPWT (original formula)
        If _parent IsNot Nothing AndAlso _parent.IsDiamondVisible Then
            ' Stone and diamond weights are divided by 5 here; the other weights are subtracted
            ' whole. For example, gross 10, stone 2.5, diamond 1 and the rest 0 gives 10 - 0.5 -
            ' 0.2 = 9.3. The arithmetic runs in Double and is converted back, and a negative
            ' result is clamped to 0.
            Ntwt = CDec(Math.Max(0.0, Grwt - Adwt - Dipwt - (Stwt / 5.0) - (Dwt / 5.0)))
        Else
            Ntwt = Math.Max(0D, Grwt - Stwt - Dwt - Adwt - Dipwt)
        End If

        ' If Ntwt changed above, its setter has already run RecalculatePure and RecalculateCost,
        ' which clear the typed-total flag. So the else branch only runs when the net weight came
        ' out unchanged.
        If Not _isTotalAmountUserEntered Then
            ' Calculate MTL COST from NTWT and RATE
            RecalculateCost()
            ' Calculate TOTAL from MTL COST + SCHG + DCHG + ACHG + MCHG
            RecalculateTotal()
        Else
            ' TOTAL was entered directly, so RATE was calculated FROM TOTAL
            ' DO NOT recalculate RATE from MTL COST - it would overwrite the correct value
            ' Just recalculate MTL COST from TOTAL (since RATE changed, MTL COST might change proportionally)
            _mtlCost = _totalAmount - (_schg + _dchg + _achg + _mchg)
            OnPropertyChanged(NameOf(MtlCost))
            _parent?.UpdateTotals()

        End If
    End Sub

    ' NTWT changes affect PURE
    Private Sub RecalculatePure()
        ' Calculate PURE from NTWT and TOUCH
        Pure = CDec(Ntwt * (Touch / 100.0))

        ' PURE affects MtlCost
        RecalculateCost()
        RecalculateTotal()
    End Sub

    ''' <summary>
    ''' Every cost recalculation clears the typed-total flag, so a Rate change or a net-weight
    ''' change makes Total follow metal cost again. The flag is cleared before MtlCost is assigned
    ''' because the MtlCost setter's RecalculateTotal reads it.
    ''' </summary>
    Public Sub RecalculateCost()
        ' When MtlCost is calculated, TOTAL should follow (unless user entered TOTAL directly)
        _isTotalAmountUserEntered = False

        ' Category-specific calculation:
        ' Loose Diamonds: DWT (diamond weight) * Rate
        ' Loose Stones: STWT * Rate  
        ' Copper/Alloy: GRWT * Rate
        ' Gold and others: NTWT * Rate
        If _parent IsNot Nothing Then
            If _parent.IsLooseDiamondCategory Then
                ' Loose Diamonds: Use DWT (diamond weight) for MTL COST
                MtlCost = CDec(Dwt) * CDec(Rate)
            ElseIf _parent.IsLooseStonesCategory Then
                ' Loose Stones: Use STWT for MTL COST
                MtlCost = CDec(Stwt) * CDec(Rate)
            ElseIf _parent.IsCopperOrAlloyCategory Then
                ' Copper/Alloy: Use GRWT for MTL COST
                MtlCost = CDec(Grwt) * CDec(Rate)
            Else
                ' Gold and all other categories: Use NTWT for MTL COST
                MtlCost = CDec(Ntwt) * CDec(Rate)
            End If
        Else
            ' Fallback: Use NTWT
            MtlCost = CDec(Ntwt) * CDec(Rate)
        End If
    End Sub

    ''' <summary>
    ''' With a typed total, metal cost is derived from it. Otherwise the total is rebuilt from cost
    ''' and charges. Both paths refresh the parent totals.
    ''' </summary>
    Private Sub RecalculateTotal()
        If _isTotalAmountUserEntered Then
            ' TOTAL was entered directly: MTL COST = TOTAL - (SCHG + DCHG + ACHG + MCHG)
            ' DO NOT recalculate TOTAL - it was entered by user
            _mtlCost = _totalAmount - (_schg + _dchg + _achg + _mchg)
            OnPropertyChanged(NameOf(MtlCost))
            _parent?.UpdateTotals()
        Else
            ' TOTAL is calculated: TOTAL = MTL COST + SCHG + DCHG + ACHG + MCHG
            _totalAmount = CDec(MtlCost) + CDec(Schg) + CDec(Dchg) + CDec(Achg) + CDec(Mchg)
            OnPropertyChanged(NameOf(TotalAmount))
            OnPropertyChanged(NameOf(Amount)) ' Also update Amount since it's bound to TotalAmount
            _parent?.UpdateTotals()
        End If
    End Sub

    ' Recalculate rate from purity and touch
    Public Sub RecalculateRate()
        ' Only recalculate if we're in Unfixed mode
        If _parent IsNot Nothing AndAlso String.Equals(CStr(_parent.BillMode), "Unfixed", StringComparison.OrdinalIgnoreCase) Then
            Dim parentCategoryFinePercent As Decimal
            ' BillPurity is parsed with the current culture, unlike the row inputs.
            If Decimal.TryParse(_parent.BillPurity, parentCategoryFinePercent) AndAlso
           parentCategoryFinePercent > 0 AndAlso
           _parent.BillRate > 0 Then
                ' For example, BillRate 6180 gives 6000. With BillPurity "91.6" and Touch 75, Rate
                ' = 6000 / 91.6 * 75 = 4912.66. If BillPurity does not parse as a positive number,
                ' or BillRate is not positive, Rate is left as it was.
                Dim billRatePer24K As Decimal = (_parent.BillRate * 100D) / 103D

                If Touch > 0 Then
                    Rate = Math.Round(((billRatePer24K / parentCategoryFinePercent) * Touch), 2)
                Else
                    Rate = Math.Round(billRatePer24K, 2)
                End If
            End If
        ElseIf _parent IsNot Nothing AndAlso String.Equals(CStr(_parent.BillMode), "Fixed", StringComparison.OrdinalIgnoreCase) Then
            ' For Fixed mode, recalculate Rate from Touch and Purchase Rate
            ' This ensures Rate updates when Purchase Rate changes
            If Rate = 0 Then
                ' In Fixed mode a non-zero rate is kept as entered, and only a zero rate is filled
                ' from the purity lookup. That lookup does not call RecalculateRate in Fixed mode,
                ' so the two methods cannot recurse into each other.
                UpdateTouchAndRateFromPurity()
            End If
        End If
    End Sub

    ' Helper method to check if current category is silver
    Public Function IsSilverCategory() As Boolean
        If _parent IsNot Nothing AndAlso _parent.BillCategory IsNot Nothing Then
            ' This is a case-insensitive substring match, so any category name containing SILVER
            ' counts.
            Return _parent.BillCategory.Trim().ToUpper().Contains("SILVER")
        End If
        Return False
    End Function

    ''' <summary>
    ''' Outside Fixed mode this method ends by calling RecalculateRate. RecalculateRate only calls
    ''' back here in Fixed mode, so the mutual calls always terminate.
    ''' </summary>
    Private Sub UpdateTouchAndRateFromPurity()
        ' Update Touch % and RATE from Purity value (if Parent has purity data)
        ' Touch = Fineness percentage
        ' Rate = Base rate per gram (for Fixed mode only)
        ' If user manually changed touch, don't override it

        ' Parse the purity value (e.g., "24", "22", "916")
        Dim purityValue As Decimal
        If Not String.IsNullOrEmpty(Purity) AndAlso Decimal.TryParse(Purity, purityValue) Then
            Dim finenessPercentage As Decimal = 0D
            Dim baseRate As Decimal = 0D
            Dim metalId As Integer = 0

            ' 1. Get MetalId from selected Category (if available)
            If _parent IsNot Nothing AndAlso Not String.IsNullOrEmpty(_parent.BillCategory) Then
                ' Single quotes in the category name are doubled because DataTable.Select uses
                ' them as string delimiters.
                If _parent.CategoriesTable IsNot Nothing Then
                    ' Escape single quotes in category name
                    Dim categoryRows = _parent.CategoriesTable.Select($"CategoryName = '{_parent.BillCategory.Replace("'", "''")}'")

                    If categoryRows.Length > 0 AndAlso categoryRows(0).Table.Columns.Contains("MetalId") AndAlso Not IsDBNull(categoryRows(0)("MetalId")) Then
                        metalId = Convert.ToInt32(categoryRows(0)("MetalId"))
                    End If
                End If
            End If

            ' 2. Look up in PuritiesTable to get Fineness (Touch %) and Rate for the selected Category Metal (if available)
            If _parent IsNot Nothing AndAlso _parent.PuritiesTable IsNot Nothing Then
                ' Convert purity value to string for searching
                Dim purityValueString As String = purityValue.ToString(Globalization.CultureInfo.InvariantCulture)

                ' Try to find matching purity entry with MetalId filter first if we have one
                Dim puritiesRows As DataRow() = New DataRow() {}

                ' The purity is formatted with invariant culture so the Select expression keeps
                ' "." as the decimal point. Lookup order is metal-specific Karat, then
                ' metal-specific Fineness, then Karat and Fineness across all metals; the first
                ' row found wins.
                If metalId > 0 Then
                    ' Strict Match: MetalId AND Karat/Fineness match
                    puritiesRows = _parent.PuritiesTable.Select($"MetalId = {metalId} AND Karat = {purityValueString}")
                    If puritiesRows.Length = 0 Then
                        puritiesRows = _parent.PuritiesTable.Select($"MetalId = {metalId} AND Fineness = {purityValueString}")
                    End If
                End If

                If puritiesRows.Length = 0 Then
                    ' Fallback: Check for matching purity entry without MetalId filter (if no metal selected)
                    puritiesRows = _parent.PuritiesTable.Select($"Karat = {purityValueString}")
                    If puritiesRows.Length = 0 Then
                        puritiesRows = _parent.PuritiesTable.Select($"Fineness = {purityValueString}")
                    End If
                End If

                If puritiesRows.Length > 0 Then
                    ' Get Fineness (Touch %) from Purities - this is the touch value
                    finenessPercentage = Convert.ToDecimal(puritiesRows(0)("Fineness"))

                    ' Get Rate from Purities if available
                    If puritiesRows(0).Table.Columns.Contains("Rate") AndAlso Not IsDBNull(puritiesRows(0)("Rate")) Then
                        baseRate = Convert.ToDecimal(puritiesRows(0)("Rate"))
                    End If
                End If
            End If

            ' 3. If no match found, use fallback based on common karat values
            If finenessPercentage = 0 Then
                ' Round purity value to handle decimal cases (e.g., 22.0 vs 22.5)
                Dim roundedPurity As Decimal = Math.Round(purityValue, 0)

                ' Common purity to Fineness conversions
                If roundedPurity = 24 Then
                    ' The karat was rounded half-to-even above, so 22.5 lands on 22 and 23.5 lands
                    ' on 24.
                    finenessPercentage = 99.9D ' Actually 999/1000 = 99.9%
                ElseIf roundedPurity = 22 Then
                    finenessPercentage = 91.6D ' Actually 916/1000 = 91.6%
                ElseIf roundedPurity = 21 Then
                    finenessPercentage = 87.5D ' Actually 875/1000 = 87.5%
                ElseIf roundedPurity = 20 Then
                    finenessPercentage = 83.33D ' Actually 833.3/1000 = 83.33%
                ElseIf roundedPurity = 18 Then
                    finenessPercentage = 75D ' Actually 750/1000 = 75%
                ElseIf roundedPurity = 14 Then
                    finenessPercentage = 58.5D ' Actually 585/1000 = 58.5%
                ElseIf roundedPurity = 9 Then
                    finenessPercentage = 37.5D ' Actually 375/1000 = 37.5%
                Else
                    ' For other values, try to use purity value directly
                    ' If purity value is <= 24, assume it's a karat value and estimate fineness
                    If purityValue <= 24 Then
                        ' For example, 19 gives 79.17. Values above 24 are used unchanged as the
                        ' touch.
                        finenessPercentage = Math.Round((purityValue / 24D) * 100D, 2)
                    Else
                        ' If purity value > 24, assume it's already a fineness percentage
                        finenessPercentage = purityValue
                    End If
                End If
            End If

            ' Only update Touch if the user hasn't manually entered touch
            If Not _isTouchUserEntered AndAlso finenessPercentage > 0 Then
                ' Update Touch % from Fineness
                ' This happens whenever purity changes on UI
                _touch = finenessPercentage
                ' Touch was written to its field, not through the setter, so the lookup does not
                ' mark it as user-entered. A later purity change can then overwrite it again.
                OnPropertyChanged(NameOf(Touch))

                ' Recalculate PURE with new touch
                RecalculatePure()
            End If

            ' Update Rate from base rate if in Fixed mode
            If _parent IsNot Nothing AndAlso String.Equals(CStr(_parent.BillMode), "Fixed", StringComparison.OrdinalIgnoreCase) Then
                If baseRate > 0 Then
                    Rate = baseRate
                Else
                    ' Fallback: Get standard karat rate from MetalsTable (BaseRate) in Appmast
                    Dim metalRate As Decimal = 0D
                    Try
                        Dim metalsTable As DataTable = Global.JewelleryErp.DataCache.MetalsTable
                        If metalsTable IsNot Nothing Then
                            Dim metalRows As DataRow()
                            If metalId > 0 Then
                                metalRows = metalsTable.Select($"MetalId = {metalId}")
                            Else
                                ' With no MetalId from the category, the GOLD row's BaseRate is
                                ' used.
                                metalRows = metalsTable.Select("MetalName = 'GOLD'")
                            End If

                            If metalRows.Length > 0 Then
                                Dim row = metalRows(0)
                                If row.Table.Columns.Contains("BaseRate") AndAlso Not IsDBNull(row("BaseRate")) Then
                                    metalRate = Convert.ToDecimal(row("BaseRate"))
                                End If
                            End If
                        End If
                    Catch

                    End Try

                    ' Any exception in the lookup above is swallowed and leaves metalRate at 0,
                    ' and then Rate is not changed.
                    If metalRate > 0 Then
                        ' Apply purity ratio for standard karat rates based on the selected item's MetalId
                        If metalId = 1 OrElse metalId = 0 Then
                            ' Fixed mode: Rate = base gold rate * (selected touch / 916)
                            ' Use the computed finenessPercentage as the selected touch
                            If finenessPercentage > 0 Then
                                ' For example, BaseRate 6000 and fineness 75 give 6000 * 75 / 91.6
                                ' = 4912.66. Other MetalIds take BaseRate unscaled.
                                Rate = Math.Round(((metalRate * finenessPercentage) / 91.6D), 2)
                            Else
                                Rate = metalRate
                            End If
                        Else
                            Rate = metalRate
                        End If
                    End If
                End If
            Else
                ' For Unfixed mode, recalculate rate from touch and bill rate
                ' This ensures Rate = (billRatePer24K / parentFinePercent) * touch
                ' Recalculate rate to match the per-row touch
                RecalculateRate()
            End If
        End If
    End Sub

    ' Public property to check if rate should be read-only
    ' This is called when binding is set up to ensure proper initialization
    Public ReadOnly Property IsRateReadOnly As Boolean
        Get
            ' Rate is derived from touch in Unfixed mode. Nothing raises this property when
            ' BillMode changes, so the parent has to call NotifyRateReadOnlyChanged.
            Return _parent IsNot Nothing AndAlso String.Equals(CStr(_parent.BillMode), "Unfixed", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ' Method to notify that IsRateReadOnly may have changed
    Public Sub NotifyRateReadOnlyChanged()

        OnPropertyChanged(NameOf(IsRateReadOnly))
    End Sub

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return Nothing
        End Get
    End Property

    Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Skip validation for special categories
            If _parent IsNot Nothing AndAlso _parent.IsSpecialGridCategory Then
                ' Special grid categories bypass every check, including gross weight and rate.
                Return Nothing
            End If

            ' Check if category type is OLD (no stone/diamond charges) or has zero NTWT (melted gold/refined gold)
            Dim isOldCategory As Boolean = False
            Dim hasZeroNtwt As Boolean = False

            ' Check for zero NTWT categories (melted gold, refined gold)
            If _parent IsNot Nothing AndAlso _parent.BillCategory IsNot Nothing Then
                Dim categoryName = _parent.BillCategory.Trim().ToUpper()
                If categoryName = "MELTED GOLD" OrElse categoryName = "REFINED GOLD" OrElse categoryName = "REFIND GOLD" Then
                    hasZeroNtwt = True
                    isOldCategory = True ' These categories don't have stone/diamond charges
                ElseIf _parent.CategoriesTable IsNot Nothing Then
                    ' Look up CategoryType from CategoriesTable
                    Dim categoryRows = _parent.CategoriesTable.Select($"CategoryName = '{categoryName.Replace("'", "''")}'")
                    ' The name was upper-cased above. DataTable.Select still matches it while the
                    ' table's CaseSensitive is false, which is the default.
                    If categoryRows.Length > 0 AndAlso
                       _parent.CategoriesTable.Columns.Contains("CategoryType") AndAlso
                       categoryRows(0)("CategoryType").ToString().ToUpper() = "OLD" Then
                        isOldCategory = True
                    End If
                End If

                ' Also check if category name contains "OLD" (as fallback)
                If Not isOldCategory AndAlso (categoryName.Contains("OLD") OrElse categoryName.Contains("PURCHASEOLD")) Then
                    isOldCategory = True
                End If
            End If

            Select Case columnName
                Case NameOf(Grwt)
                    If Grwt <= 0 Then Return "Gross Weight is required."
                Case NameOf(Rate)
                    If Rate <= 0 Then Return "Rate is required."
                ' Unit can only be 0 through direct field writes, because the setter coerces
                ' non-positive values to 1.
                Case NameOf(Unit)
                    ' Unit check not needed for melted gold/refined gold (they have zero NTWT)
                    If Not isOldCategory AndAlso Not hasZeroNtwt AndAlso Unit <= 0 Then Return "Unit must be greater than 0."
                Case NameOf(Schg)
                    ' Stone charge check not needed for OLD categories or zero NTWT categories
                    If Not isOldCategory AndAlso Stwt > 0 AndAlso Schg <= 0 Then Return "Stone Charge is required when Stone Weight is entered."
                Case NameOf(Dchg)
                    ' Diamond charge check not needed for OLD categories or zero NTWT categories
                    If Not isOldCategory AndAlso Dwt > 0 AndAlso Dchg <= 0 Then Return "Diamond Charge is required when Diamond Weight is entered."
                Case NameOf(Mchg)
                    If Mchg < 0 Then Return "Making Charge cannot be negative."
            End Select

            ' No errors
            Return Nothing
        End Get
    End Property
    Public Sub LoadFromDatabase(slNo As Integer, desc As String, unit As Integer,
                           grwt As Decimal, stwt As Decimal, dwt As Decimal, adwt As Decimal,
                           ntwt As Decimal, rate As Decimal, purity As String,
                           touch As Decimal, pure As Decimal, schg As Decimal,
                           dchg As Decimal, achg As Decimal, mchg As Decimal,
                           mtlCost As Decimal, totalAmount As Decimal)

        ' Set all values
        _slNo = slNo
        ' Fields are written directly so that no setter recalculation runs and the stored derived
        ' values are kept.
        _description = desc
        _unit = unit
        _grwt = grwt
        _stwt = stwt
        _dwt = dwt
        _adwt = adwt
        _ntwt = ntwt
        _rate = rate
        _purity = purity

        ' Handle missing touch
        Dim purityValue As Decimal
        If touch = 0 AndAlso ntwt > 0 AndAlso pure > 0 Then
            ' Touch is recovered from the stored weights; for example, pure 7.786 over net 8.5
            ' gives 91.6.
            touch = Math.Round((pure / ntwt) * 100D, 2)
        ElseIf touch = 0 AndAlso Not String.IsNullOrEmpty(purity) AndAlso Decimal.TryParse(purity, purityValue) Then
            ' Try to calculate touch from purity
            If purityValue <= 24 Then
                touch = Math.Round((purityValue / 24D) * 100D, 2)
            Else
                touch = purityValue
            End If
        End If

        _touch = touch
        _pure = pure
        _schg = schg
        _dchg = dchg
        _achg = achg
        _mchg = mchg
        _mtlCost = mtlCost
        _totalAmount = totalAmount
        ' A loaded non-zero touch is protected from purity lookups. The stored total is treated as
        ' typed, so loaded amounts stay as saved until a cost recalculation clears the flag.
        _isTouchUserEntered = (touch <> 0) ' True if touch was loaded from database
        _isTotalAmountUserEntered = True ' Don't allow recalculation

        ' Notify properties
        OnPropertyChanged("")
    End Sub
    ''' <summary>
    ''' Defaults are applied in order: purity, touch, rate, then the Unfixed rate from touch, then
    ''' the row. RecalculateRow comes last so cost and total use the final rate and touch. A failure
    ''' keeps whatever defaults were applied so far, and the notifications still run.
    ''' </summary>
    Public Sub ClearRow()
        ' Keep SlNo
        ' Clear other fields
        _unit = 0
        ' SlNo, Touch and Rate are not reset here. Touch is refilled only when the purity lookup
        ' finds a fineness, and Rate only by the mode-specific steps below.
        _grwt = 0D
        _stwt = 0D
        _dwt = 0D
        _adwt = 0D
        _dipwt = 0D
        _ntwt = 0D
        _pure = 0D
        _schg = 0D
        _dchg = 0D
        _achg = 0D
        _mchg = 0D
        _mtlCost = 0D
        _totalAmount = 0D
        _isTouchUserEntered = False
        _isTotalAmountUserEntered = False

        ' Try to get category for default values - use BillCategory from parent
        Try
            ' Get category description from parent's current category selection
            If _parent IsNot Nothing AndAlso Not String.IsNullOrEmpty(_parent.BillCategory) Then
                _description = _parent.BillCategory
            End If

            ' Get purity value from parent's purities dropdown
            If _parent IsNot Nothing AndAlso _parent.PuritiesList IsNot Nothing AndAlso _parent.PuritiesList.Count > 0 Then
                ' The parent's purity list wins. BillPurity is used only when that list is missing
                ' or empty, and "22" only when neither applies and the row had no purity.
                _purity = _parent.PuritiesList(0) ' Use first purity in the list
            Else
                ' Try to get purity from parent's purity selection
                If _parent IsNot Nothing AndAlso Not String.IsNullOrEmpty(_parent.BillPurity) Then
                    _purity = _parent.GetKaratFromFineness(_parent.BillPurity)
                ElseIf String.IsNullOrEmpty(_purity) Then
                    ' If purity is still empty, set a default
                    _purity = "22" ' Default purity
                End If
            End If

            ' Update touch from purity
            UpdateTouchAndRateFromPurity()

            ' Get default rate from parent's rate per gram (purchase rate)
            ' Skip if mode is Fixed - rate should be empty in Fixed mode (user needs to enter it)
            If _parent IsNot Nothing AndAlso Not _parent.IsFixedBillMode AndAlso _parent.BillRate > 0 Then
                ' In Fixed mode the existing rate is kept. In Unfixed mode it is then rescaled by
                ' RecalculateRate.
                _rate = _parent.BillRate
            End If

            ' In Unfixed mode, recalculate rate from touch percentage to ensure proper calculation
            RecalculateRate()

            ' Calculate derived fields
            RecalculateRow()
        Catch ex As Exception
            ' Ignore errors when getting defaults for new rows
        End Try

        ' Notify all properties to refresh UI
        OnPropertyChanged(NameOf(Description))
        ' Each field was written directly, so every bound property is raised here to refresh the
        ' view and its validation.
        OnPropertyChanged(NameOf(Unit))
        OnPropertyChanged(NameOf(Grwt))
        OnPropertyChanged(NameOf(Stwt))
        OnPropertyChanged(NameOf(Dwt))
        OnPropertyChanged(NameOf(Adwt))
        OnPropertyChanged(NameOf(Ntwt))
        OnPropertyChanged(NameOf(Rate))
        OnPropertyChanged(NameOf(Touch))
        OnPropertyChanged(NameOf(Pure))
        OnPropertyChanged(NameOf(Schg))
        OnPropertyChanged(NameOf(Dchg))
        OnPropertyChanged(NameOf(Achg))
        OnPropertyChanged(NameOf(Mchg))
        OnPropertyChanged(NameOf(MtlCost))
        OnPropertyChanged(NameOf(TotalAmount))

        ' IMPORTANT: Update totals after clearing row
        If _parent IsNot Nothing Then
            _parent.UpdateTotals()
        End If
    End Sub

End Class

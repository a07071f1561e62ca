''' <summary>
''' Models one editable line whose amounts are derived from its inputs in two modes. In goods-return
''' mode, RecalculateRow computes a net weight from the gross, stone, Dct and Adwt weights. It then
''' takes net weight (or Unit) times Rate, plus the three charges, as the taxable value. In the
''' other mode, the taxable value is net weight times the absolute gap between NewRate and OldRate.
''' RecalculateGst then splits GST by GstRate into CGST and SGST, or into IGST, and adds it to give
''' TotalAmount. Input setters start these steps only when SetProperty returns True.
''' </summary>
Public Class NoteItemRowViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Derived values (_netwt, _unit, _returnQty, _rateDiff, _taxableValue and the GST fields) are
    ''' also written directly by other members, bypassing their setters so that no second
    ''' recalculation starts.
    ''' </summary>
    Private _slNo As Integer = 1
    Private _itemDescription As String = ""
    Private _category As String = "Gold"
    Private _purity As String = "22K"
    Private _unit As Decimal = 1
    Private _grwt As Decimal = 0
    Private _stwt As Decimal = 0
    Private _dno As Integer = 0
    Private _dct As Decimal = 0
    Private _adwt As Decimal = 0
    Private _netwt As Decimal = 0
    Private _originalQty As Decimal = 1
    Private _previouslyReturned As Decimal = 0
    Private _returnQty As Decimal = 1
    Private _rate As Decimal = 0
    Private _oldRate As Decimal = 0
    Private _newRate As Decimal = 0
    Private _rateDiff As Decimal = 0
    Private _mchg As Decimal = 0
    Private _schg As Decimal = 0
    Private _dchg As Decimal = 0
    Private _oldTaxableValue As Decimal = 0
    Private _taxableValue As Decimal = 0
    ''' <summary>
    ''' The default GST rate is 3 percent, which RecalculateGst halves to 1.5 percent each for CGST
    ''' and SGST when the row is not interstate.
    ''' </summary>
    Private _gstRate As Decimal = 3.0D
    Private _cgstAmount As Decimal = 0
    Private _sgstAmount As Decimal = 0
    Private _igstAmount As Decimal = 0
    Private _gstAmount As Decimal = 0
    Private _totalAmount As Decimal = 0
    Private _metalId As Integer = 1
    Private _itemId As Integer = 0
    ''' <summary>
    ''' Rows start in goods-return mode, so RecalculateRow prices them from weights and Rate until
    ''' this is switched off.
    ''' </summary>
    Private _isGoodsReturnMode As Boolean = True
    Private _isInterstate As Boolean = False

    Public Property SlNo As Integer
        Get
            Return _slNo
        End Get
        Set(value As Integer)
            Me.SetProperty(_slNo, value, NameOf(SlNo))
        End Set
    End Property

    Public Property ItemDescription As String
        Get
            Return _itemDescription
        End Get
        Set(value As String)
            Me.SetProperty(_itemDescription, value, NameOf(ItemDescription))
        End Set
    End Property

    Public Property Category As String
        Get
            Return _category
        End Get
        Set(value As String)
            Me.SetProperty(_category, value, NameOf(Category))
        End Set
    End Property

    Public Property Purity As String
        Get
            Return _purity
        End Get
        Set(value As String)
            Me.SetProperty(_purity, value, NameOf(Purity))
        End Set
    End Property

    Public Property Unit As Decimal
        Get
            Return _unit
        End Get
        Set(value As Decimal)
            ' Unit and ReturnQty mirror each other. The other field is written directly and
            ' notified, because going through the ReturnQty setter would write _unit back and run
            ' RecalculateRow a second time.
            If Me.SetProperty(_unit, value, NameOf(Unit)) Then
                _returnQty = value
                OnPropertyChanged(NameOf(ReturnQty))
                RecalculateRow()
            End If
        End Set
    End Property

    Public Property Grwt As Decimal
        Get
            Return _grwt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_grwt, value, NameOf(Grwt)) Then RecalculateRow()
        End Set
    End Property

    Public Property Stwt As Decimal
        Get
            Return _stwt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_stwt, value, NameOf(Stwt)) Then RecalculateRow()
        End Set
    End Property
    Public Property Dno As Integer
        Get
            Return _dno
        End Get
        Set(value As Integer)
            Me.SetProperty(_dno, value, NameOf(Dno))
        End Set
    End Property

    Public Property Dct As Decimal
        Get
            Return _dct
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_dct, value, NameOf(Dct)) Then RecalculateRow()
        End Set
    End Property

    Public Property Adwt As Decimal
        Get
            Return _adwt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_adwt, value, NameOf(Adwt)) Then RecalculateRow()
        End Set
    End Property

    Public Property Netwt As Decimal
        Get
            Return _netwt
        End Get
        Set(value As Decimal)
            ' In goods-return mode with Grwt above 0, RecalculateRow replaces a typed Netwt with
            ' the value derived from the weights. Otherwise the typed value feeds the taxable
            ' value.
            If Me.SetProperty(_netwt, value, NameOf(Netwt)) Then RecalculateRow()
        End Set
    End Property
    Public Property OriginalQty As Decimal
        Get
            Return _originalQty
        End Get
        Set(value As Decimal)
            Me.SetProperty(_originalQty, value, NameOf(OriginalQty))
        End Set
    End Property

    Public Property PreviouslyReturned As Decimal
        Get
            Return _previouslyReturned
        End Get
        Set(value As Decimal)
            Me.SetProperty(_previouslyReturned, value, NameOf(PreviouslyReturned))
        End Set
    End Property

    Public Property ReturnQty As Decimal
        Get
            Return _returnQty
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_returnQty, value, NameOf(ReturnQty)) Then
                _unit = value                                     '  keep Unit in sync
                OnPropertyChanged(NameOf(Unit))
                RecalculateRow()
            End If
        End Set
    End Property

    Public Property Rate As Decimal
        Get
            Return _rate
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_rate, value, NameOf(Rate)) Then RecalculateRow()
        End Set
    End Property

    Public Property OldRate As Decimal
        Get
            Return _oldRate
        End Get
        Set(value As Decimal)
            ' RateDiff is derived here only once NewRate is positive, so entering OldRate first
            ' leaves RateDiff alone. Going through the RateDiff setter updates TaxableValue when
            ' in rate-difference mode.
            If Me.SetProperty(_oldRate, value, NameOf(OldRate)) AndAlso _newRate > 0 Then
                RateDiff = _newRate - _oldRate
            End If
        End Set
    End Property

    Public Property NewRate As Decimal
        Get
            Return _newRate
        End Get
        Set(value As Decimal)
            ' Unlike OldRate, NewRate updates RateDiff even while OldRate is still 0, and then
            ' reruns the whole row.
            If Me.SetProperty(_newRate, value, NameOf(NewRate)) Then
                RateDiff = _newRate - _oldRate
                RecalculateRow()
            End If
        End Set
    End Property

    Public Property RateDiff As Decimal
        Get
            Return _rateDiff
        End Get
        Set(value As Decimal)
            ' Math.Abs makes a rate fall give the same positive taxable value as a rise: NewRate
            ' 5800, OldRate 6000 and Netwt 9.750 give RateDiff -200 and TaxableValue 1950.00.
            ' Setting TaxableValue through its property runs RecalculateGst.
            If Me.SetProperty(_rateDiff, value, NameOf(RateDiff)) Then
                If Not IsGoodsReturnMode AndAlso Netwt > 0 Then
                    TaxableValue = Math.Round(Netwt * Math.Abs(value), 2)
                End If
            End If
        End Set
    End Property

    Public Property Mchg As Decimal
        Get
            Return _mchg
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_mchg, value, NameOf(Mchg)) Then RecalculateRow()
        End Set
    End Property

    Public Property Schg As Decimal
        Get
            Return _schg
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_schg, value, NameOf(Schg)) Then RecalculateRow()
        End Set
    End Property

    Public Property Dchg As Decimal
        Get
            Return _dchg
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_dchg, value, NameOf(Dchg)) Then RecalculateRow()
        End Set
    End Property

    Public Property OldTaxableValue As Decimal
        Get
            Return _oldTaxableValue
        End Get
        Set(value As Decimal)
            Me.SetProperty(_oldTaxableValue, value, NameOf(OldTaxableValue))
        End Set
    End Property

    Public Property TaxableValue As Decimal
        Get
            Return _taxableValue
        End Get
        Set(value As Decimal)
            ' Changing TaxableValue or GstRate reruns only the GST split, not RecalculateRow. A
            ' typed taxable value therefore stays until an input that triggers RecalculateRow
            ' overwrites it.
            If Me.SetProperty(_taxableValue, value, NameOf(TaxableValue)) Then RecalculateGst()
        End Set
    End Property

    Public Property GstRate As Decimal
        Get
            Return _gstRate
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_gstRate, value, NameOf(GstRate)) Then RecalculateGst()
        End Set
    End Property

    Public Property CgstAmount As Decimal
        Get
            Return _cgstAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_cgstAmount, value, NameOf(CgstAmount))
        End Set
    End Property

    Public Property SgstAmount As Decimal
        Get
            Return _sgstAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_sgstAmount, value, NameOf(SgstAmount))
        End Set
    End Property

    Public Property IgstAmount As Decimal
        Get
            Return _igstAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_igstAmount, value, NameOf(IgstAmount))
        End Set
    End Property

    Public Property GstAmount As Decimal
        Get
            Return _gstAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_gstAmount, value, NameOf(GstAmount))
        End Set
    End Property

    Public Property TotalAmount As Decimal
        Get
            Return _totalAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalAmount, value, NameOf(TotalAmount))
        End Set
    End Property

    Public Property MetalId As Integer
        Get
            Return _metalId
        End Get
        Set(value As Integer)
            Me.SetProperty(_metalId, value, NameOf(MetalId))
        End Set
    End Property

    Public Property ItemId As Integer
        Get
            Return _itemId
        End Get
        Set(value As Integer)
            Me.SetProperty(_itemId, value, NameOf(ItemId))
        End Set
    End Property

    Public Property IsGoodsReturnMode As Boolean
        Get
            Return _isGoodsReturnMode
        End Get
        Set(value As Boolean)
            ' Switching mode reruns RecalculateRow. In rate-difference mode, the taxable value
            ' changes only if both rates and Netwt are positive; otherwise the goods-return value
            ' remains.
            If Me.SetProperty(_isGoodsReturnMode, value, NameOf(IsGoodsReturnMode)) Then RecalculateRow()
        End Set
    End Property

    Public Property IsInterstate As Boolean
        Get
            Return _isInterstate
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_isInterstate, value, NameOf(IsInterstate)) Then RecalculateGst()
        End Set
    End Property

    ''' <summary>
    ''' Derives net weight and taxable value for the current mode, then always ends in
    ''' RecalculateGst so that GST and the total follow the new taxable value.
    ''' </summary>
    Public Sub RecalculateRow()
        If IsGoodsReturnMode Then
            If Grwt > 0 Then
                ' The result is rounded to 3 decimals and floored at 0. For example, Grwt
                ' 10.500, Stwt 0.400, Dct 1.5 and Adwt 0.050 give 10.500 - 0.400 - 0.300 -
                ' 0.050 = 9.750. In a diamond category Stwt is carats (/ 5), as the sale takes it.
                Dim stoneGrams As Decimal = If(DataCache.IsDiamondCategory(Category), Stwt / 5D, Stwt)
                _netwt = Math.Max(0D, Math.Round(Grwt - stoneGrams - (Dct * 0.2D) - Adwt, 3))
                OnPropertyChanged(NameOf(Netwt))
            End If
            ' Without a net weight the row is priced per unit: Unit 2 and Rate 1500 give 3000.00.
            ' With Netwt 9.750, Rate 6000 and Mchg 1200, the taxable value is 58500.00 + 1200 =
            ' 59700.00.
            Dim base As Decimal = If(Netwt > 0, Math.Round(Netwt * Rate, 2), Math.Round(Unit * Rate, 2))
            _taxableValue = Math.Round(base + Mchg + Schg + Dchg, 2)
            OnPropertyChanged(NameOf(TaxableValue))
        Else
            ' Rate-difference mode changes nothing unless both rates are positive, and it keeps
            ' the previous taxable value when Netwt is 0.
            If NewRate > 0 AndAlso OldRate > 0 Then
                _rateDiff = NewRate - OldRate
                OnPropertyChanged(NameOf(RateDiff))
                If Netwt > 0 Then
                    _taxableValue = Math.Round(Netwt * Math.Abs(_rateDiff), 2)
                    OnPropertyChanged(NameOf(TaxableValue))
                End If
            End If
        End If
        RecalculateGst()
    End Sub

    ''' <summary>
    ''' Works from backing fields only and raises all five notifications after every amount is set,
    ''' so each notified view reads the new amounts.
    ''' </summary>
    Public Sub RecalculateGst()
        If IsInterstate Then
            _cgstAmount = 0 : _sgstAmount = 0
            ' Interstate rows put the full rate into IGST: 59700.00 at 3 percent gives 1791.00,
            ' with CGST and SGST at 0.
            _igstAmount = Math.Round(_taxableValue * (_gstRate / 100.0D), 2)
            _gstAmount = _igstAmount
        Else
            ' Each half is rounded on its own, so GST is the sum of two rounded amounts. For
            ' 59700.00 that is 895.50 each and 1791.00 in all; for 100.33 it is 1.50 each and 3.00
            ' in all.
            Dim half As Decimal = _gstRate / 2.0D
            _cgstAmount = Math.Round(_taxableValue * (half / 100.0D), 2)
            _sgstAmount = Math.Round(_taxableValue * (half / 100.0D), 2)
            _igstAmount = 0
            _gstAmount = _cgstAmount + _sgstAmount
        End If
        ' Both parts are already at 2 decimals, so the sum needs no further rounding: 59700.00 +
        ' 1791.00 = 61491.00.
        _totalAmount = _taxableValue + _gstAmount
        OnPropertyChanged(NameOf(CgstAmount))
        OnPropertyChanged(NameOf(SgstAmount))
        OnPropertyChanged(NameOf(IgstAmount))
        OnPropertyChanged(NameOf(GstAmount))
        OnPropertyChanged(NameOf(TotalAmount))
    End Sub

End Class

' Defines a plain item summary row and the view model for one row of an issue entry grid, which
' keeps a row's weights, charges, purity and rate in step. Weight and charge setters call
' Recalculate, which derives Ntwt, clears OthChg where the row cannot carry it, and then calls
' RecalculateTotalValue. That method prices the row and asks the parent IssueEntryViewModel to
' refresh its totals. Setting Purity looks up a rate, and writing Rate recalculates again.
' Category flags come from the row's Category or, when that is blank, from the parent's
' BillCategory, and the parent also supplies the shared purities list.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports GarsaVia

''' <summary>
''' Plain data row with auto-properties and no change notification, so setting these properties
''' raises no PropertyChanged event.
''' </summary>
Public Class ItemSummaryRow
    Public Property ItemCode As String
    Public Property Unit As Integer
    Public Property Grwt As Decimal
    Public Property Stwt As Decimal
    Public Property Dct As Decimal
    Public Property Ntwt As Decimal
    Public Property Tagwt As Decimal
    Public Property Dno As Decimal
    Public Property Adwt As Decimal
    Public Property Dchg As Decimal
    Public Property PurCost As Decimal
    Public Property TotalValue As Decimal
End Class

''' <summary>
''' Most setters only act when SetProperty reports that the value changed, so assigning the same
''' value triggers no recalculation.
''' </summary>
Public Class IssueSummaryRowViewModel
    Inherits ViewModelBase

    Private _slNo As Integer
    Private _category As String = ""
    Private _unit As Integer = 0
    Private _grwt As Decimal = 0
    Private _stwt As Decimal = 0
    Private _dno As Decimal = 0
    Private _dct As Decimal = 0
    Private _adwt As Decimal = 0
    Private _ntwt As Decimal = 0
    Private _purity As String = "" ' Now stores actual Purity label like "22"
    Private _rate As Decimal = 0
    Private _totalValue As Decimal = 0
    Private _rowPuritiesList As New ObservableCollection(Of String)
    ''' <summary>
    ''' Can stay Nothing when the parameterless constructor is used; every use below checks it first
    ''' or goes through ?.
    ''' </summary>
    Private _parent As IssueEntryViewModel
    Private _isNtwtManuallyEdited As Boolean = False ' Track if Ntwt was manually edited for old category
    Private _schg As Decimal = 0
    Private _dchg As Decimal = 0
    Private _mchg As Decimal = 0
    Private _othChg As Decimal = 0
    ''' <summary>
    ''' Read from the parent, not from this row's Category; a row without a parent is never old
    ''' category.
    ''' </summary>
    Public ReadOnly Property IsOldCategory As Boolean
        Get
            Return If(_parent?.IsOldCategory, False)
        End Get
    End Property

    ''' <summary>For old category rows only: Ntwt is manually editable.</summary>
    Public ReadOnly Property IsNtwtEditable As Boolean
        Get
            Return IsOldCategory
        End Get
    End Property

    ''' <summary>For rows that are not old category: Ntwt is read-only (auto-calculated).</summary>
    Public ReadOnly Property IsNtwtReadOnly As Boolean
        Get
            Return Not IsNtwtEditable
        End Get
    End Property
    Public Sub New()
        ' Parameterless constructor for design-time or non-parent usage
    End Sub

    ''' <summary>
    ''' Calling UpdateRowPuritiesList here means a new row can get a default Purity and a looked-up
    ''' Rate as soon as it is built.
    ''' </summary>
    Public Sub New(parentViewModel As IssueEntryViewModel)
        _parent = parentViewModel
        UpdateRowPuritiesList()
    End Sub

    Public Property Parent As IssueEntryViewModel
        Get
            Return _parent
        End Get
        Set(value As IssueEntryViewModel)
            _parent = value
        End Set
    End Property

    ''' <summary>
    ''' When there is no parent or the parent's list is Nothing, the empty local list is returned,
    ''' so callers can still use Count and Contains safely.
    ''' </summary>
    Public ReadOnly Property RowPuritiesList As ObservableCollection(Of String)
        Get
            If _parent IsNot Nothing AndAlso _parent.PuritiesList IsNot Nothing Then
                Return _parent.PuritiesList ' Share the parent's observable collection
            End If
            Return _rowPuritiesList ' Fallback to local empty list for design-time or if parent is not set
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

    ''' <summary>
    ''' A blank row Category falls back to the parent's BillCategory before DataCache is asked.
    ''' </summary>
    Public ReadOnly Property IsDiamondCategory As Boolean
        Get
            Dim cat = Category
            If String.IsNullOrWhiteSpace(cat) AndAlso _parent IsNot Nothing Then
                cat = _parent.BillCategory
            End If
            Return DataCache.IsDiamondCategory(cat)
        End Get
    End Property

    Public ReadOnly Property IsAddWtAllowed As Boolean
        Get
            Dim cat = Category
            If String.IsNullOrWhiteSpace(cat) AndAlso _parent IsNot Nothing Then
                cat = _parent.BillCategory
            End If
            Return DataCache.IsAddWtAllowedForCategory(cat)
        End Get
    End Property

    Public Property Category As String
        Get
            Return _category
        End Get
        Set(value As String)
            If SetProperty(_category, value, NameOf(Category)) Then
                ' Notify computed properties that depend on Category
                NotifyCategoryCapabilities()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raises change events for all the category-derived flags. For a non-diamond row it also
    ''' zeroes OthChg through the field, which skips the setter's recalculation, and clears the
    ''' parent's service rows if the parent reports no diamond category at all. The final
    ''' Recalculate is not forced, so a manually entered Ntwt on an old-category row survives a
    ''' category change.
    ''' </summary>
    Public Sub NotifyCategoryCapabilities()
        OnPropertyChanged(NameOf(IsDiamondCategory))
        OnPropertyChanged(NameOf(IsAddWtAllowed))
        OnPropertyChanged(NameOf(IsOldCategory))
        OnPropertyChanged(NameOf(IsNtwtEditable))
        OnPropertyChanged(NameOf(IsNtwtReadOnly))
        If Not IsDiamondCategory Then
            _othChg = 0
            OnPropertyChanged(NameOf(OthChg))
            If _parent IsNot Nothing AndAlso Not _parent.HasDiamondCategory() Then
                _parent.ServiceRows?.Clear()
                _parent.UpdateTotals()
            End If
        End If
        Recalculate() ' Recalculate Ntwt and TotalValue based on category capabilities
    End Sub

    ''' <summary>
    ''' Unit is stored only; changing it does not recalculate weights or value.
    ''' </summary>
    Public Property Unit As Integer
        Get
            Return _unit
        End Get
        Set(value As Integer)
            SetProperty(_unit, value, NameOf(Unit))
        End Set
    End Property

    Public Property Grwt As Decimal
        Get
            Return _grwt
        End Get
        Set(value As Decimal)
            ' Clearing the manual flag means a new gross weight overwrites a hand-entered Ntwt,
            ' even on an old-category row.
            If SetProperty(_grwt, value, NameOf(Grwt)) Then
                _isNtwtManuallyEdited = False ' Reset manual edit flag when Grwt changes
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
                _isNtwtManuallyEdited = False ' Reset manual edit flag when Stwt changes
                Recalculate()
            End If
        End Set
    End Property

    Public Property Dno As Decimal
        Get
            Return _dno
        End Get
        Set(value As Decimal)
            If SetProperty(_dno, value, NameOf(Dno)) Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Dct As Decimal
        Get
            Return _dct
        End Get
        Set(value As Decimal)
            If SetProperty(_dct, value, NameOf(Dct)) Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Adwt As Decimal
        Get
            Return _adwt
        End Get
        Set(value As Decimal)
            If SetProperty(_adwt, value, NameOf(Adwt)) Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Ntwt As Decimal
        Get
            Return _ntwt
        End Get
        Set(value As Decimal)
            ' Only TotalValue is recomputed here. On a row that is not old category, the next
            ' Recalculate replaces this value with the formula result.
            If SetProperty(_ntwt, value, NameOf(Ntwt)) Then
                ' When Ntwt is manually edited for old category, mark it as manually edited
                If IsOldCategory Then
                    _isNtwtManuallyEdited = True
                End If
                RecalculateTotalValue()
            End If
        End Set
    End Property

    Public Property Purity As String
        Get
            Return _purity
        End Get
        Set(value As String)
            If SetProperty(_purity, value, NameOf(Purity)) Then
                UpdateRateFromPurity()
            End If
        End Set
    End Property

    Public Property Rate As Decimal
        Get
            Return _rate
        End Get
        Set(value As Decimal)
            ' Recalculate also re-derives Ntwt unless an old-category manual value is being kept.
            If SetProperty(_rate, value, NameOf(Rate)) Then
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
                Recalculate()
            End If
        End Set
    End Property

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

    ''' <summary>
    ''' Normally written by RecalculateTotalValue; a direct assignment lasts only until the next
    ''' recalculation.
    ''' </summary>
    Public Property TotalValue As Decimal
        Get
            Return _totalValue
        End Get
        Set(value As Decimal)
            SetProperty(_totalValue, value, NameOf(TotalValue))
        End Set
    End Property

    Public Sub RecalculateTotalValue()
        ' Example: Ntwt 10, Rate 6000, Schg 100, Dchg 0, Mchg 500 and OthChg 0 give 60600.00.
        ' Math.Round on Decimal rounds halves to even.
        TotalValue = Math.Round((CDec(Ntwt * Rate)) + Schg + Dchg + Mchg + OthChg, 2)
        _parent?.UpdateTotals() ' Update main totals
    End Sub
    ''' <summary>
    ''' Pass forceRecalcNtwt True to overwrite a manually edited Ntwt on an old-category row;
    ''' otherwise that value is kept and only the total is refreshed.
    ''' </summary>
    Public Sub Recalculate(Optional forceRecalcNtwt As Boolean = False)
        Dim diamondRow As Boolean = IsDiamondCategory
        Dim recalcRequired As Boolean = True
        If IsOldCategory AndAlso _isNtwtManuallyEdited AndAlso Not forceRecalcNtwt Then
            recalcRequired = False
        End If
        If recalcRequired Then
            If diamondRow Then
                ' Diamond rows subtract only a fifth of Stwt: Grwt 10, Stwt 5, Dct 2.5 and Adwt
                ' 0.5 give 10 - 1 - 0.5 - 0.5 = 8, while the non-diamond formula gives 10 - 5 -
                ' 0.5 - 0.5 = 4. Results below zero are clamped to 0.
                _ntwt = Math.Max(0D, CDec(Grwt - (Stwt / 5) - (Dct / 5) - Adwt))
            Else
                _ntwt = Math.Max(0D, CDec(Grwt - Stwt - (Dct / 5) - Adwt))
            End If
            ' Writing the field and raising the event by hand avoids the Ntwt setter, which would
            ' set the manual flag on old-category rows and price the row a second time.
            OnPropertyChanged(NameOf(Ntwt))
        End If
        ' OthChg is kept only on diamond rows with a positive gross weight; it is cleared
        ' otherwise so the total below never includes it.
        If Not diamondRow OrElse Grwt <= 0 Then
            If _othChg <> 0 Then
                _othChg = 0
                OnPropertyChanged(NameOf(OthChg))
            End If
        End If
        RecalculateTotalValue()
    End Sub

    ''' <summary>
    ''' Does nothing without a parent, while the parent is recalling, or when Purity or the bill
    ''' category is blank; Rate then keeps its current value.
    ''' </summary>
    Public Sub UpdateRateFromPurity()

        If _parent IsNot Nothing AndAlso Not _parent.IsRecalling AndAlso
           Not String.IsNullOrWhiteSpace(Purity) AndAlso
           Not String.IsNullOrWhiteSpace(_parent.BillCategory) Then

            Try
                ' The metal is resolved from the parent's BillCategory, not from this row's
                ' Category.
                Dim metalName As String = _parent.ResolveMetalNameForCategory(_parent.BillCategory)
                Dim purityText As String = Purity

                If String.IsNullOrWhiteSpace(metalName) Then
                    Return
                End If

                Dim purityVal As Decimal = 0
                ' Non-numeric purity text leaves purityVal at 0, but the raw text is passed to the
                ' query as well.
                Decimal.TryParse(purityText, purityVal)

                Dim rateObj = DBHelper.ExecuteIssueGeneralScalar("RESOLVE_RATE",
                    New Dictionary(Of String, Object) From {
                    {"MetalName", metalName},
                    {"PurityVal", purityVal},
                    {"Purity", purityText}
                })

                Dim queryRate As Decimal = 0
                ' A Nothing or DBNull result leaves Rate unchanged; a real value goes through the
                ' Rate setter and so reprices the row.
                If rateObj IsNot Nothing AndAlso Not IsDBNull(rateObj) Then
                    queryRate = Convert.ToDecimal(rateObj)
                    Rate = queryRate
                End If

                ' The cache is consulted whenever the query gives no rate for this purity.
                If queryRate = 0 AndAlso Not String.IsNullOrWhiteSpace(metalName) Then
                    Dim cacheRate As Decimal = DataCache.GetPurityRate(metalName, Purity)

                    ' A cache miss or a zero cache rate leaves Rate at whatever it held before,
                    ' including a zero from the query.
                    If cacheRate > 0 Then
                        Rate = cacheRate
                    End If
                End If

            Catch ex As Exception
                ' A failed lookup leaves Rate as it was, so it is reported.
                MessageBoxHelper.MsgBox("Error fetching the rate for purity " & Purity & ": " & ex.Message, MsgBoxStyle.Critical, "Rate Error")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the parent's list, then replaces Purity when it is blank or no longer in the list,
    ''' preferring "22" and otherwise taking the first entry. When Purity changes, its setter
    ''' already looks up the rate, so the explicit call at the end repeats that lookup. When Purity
    ''' is kept, that call is the only refresh.
    ''' </summary>
    Public Sub UpdateRowPuritiesList()
        If _parent IsNot Nothing Then
            _parent.UpdatePuritiesList()
        End If
        OnPropertyChanged(NameOf(RowPuritiesList))

        ' An empty list leaves Purity untouched, even if it is blank.
        If RowPuritiesList IsNot Nothing AndAlso RowPuritiesList.Count > 0 AndAlso (String.IsNullOrWhiteSpace(_purity) OrElse Not RowPuritiesList.Contains(_purity)) Then
            If RowPuritiesList.Contains("22") Then
                Purity = "22"
            Else
                Purity = RowPuritiesList(0)
            End If
        End If
        UpdateRateFromPurity()
    End Sub


    ' Row validation method
    Public Function IsValidRow(ByRef errMsg As String) As Boolean
        ' Checks run in this order and stop at the first failure; errMsg is only assigned when a
        ' check fails. The purity check compares text, so only the exact string "0" is rejected as
        ' zero.
        If String.IsNullOrWhiteSpace(Category) Then
            errMsg = "Category is required."
            Return False
        End If
        If Grwt <= 0 Then
            errMsg = "Gross Weight (Grwt) must be greater than zero."
            Return False
        End If
        If Ntwt <= 0 Then
            errMsg = "Net Weight (Ntwt) must be greater than zero."
            Return False
        End If
        If Ntwt > Grwt Then
            errMsg = "Net Weight (Ntwt) cannot be greater than Gross Weight (Grwt)."
            Return False
        End If
        If String.IsNullOrWhiteSpace(Purity) OrElse Purity = "0" Then
            errMsg = "Purity is required and cannot be zero."
            Return False
        End If
        If Rate <= 0 Then
            errMsg = "Rate must be greater than zero."
            Return False
        End If
        Return True
    End Function
End Class

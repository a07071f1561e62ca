Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports GarsaVia
Public Class SalesItemSummaryRow
    Public Property ItemCode As String
    Public Property Unit As Integer
    Public Property Grwt As Decimal
    Public Property Stwt As Decimal
    Public Property Dct As Decimal
    Public Property Ntwt As Decimal
    Public Property Tagwt As Decimal
End Class

Public Class SalesSummaryRowViewModel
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
    Private _purity As String = ""
    Private _rate As Decimal = 0
    Private _totalValue As Decimal = 0
    ' Purities list for this specific row
    Private _rowPuritiesList As New ObservableCollection(Of String)()
    Private _parent As SalesEntryViewModel
    Private _isNtwtManuallyEdited As Boolean = False
    Private _schg As Decimal = 0
    Private _dchg As Decimal = 0
    Private _mchg As Decimal = 0
    Private _othChg As Decimal = 0

    ' True when parent bill category is "Old"
    Public ReadOnly Property IsOldCategory As Boolean
        Get
            ' A row without a parent is never treated as Old.
            Return If(_parent IsNot Nothing, _parent.IsOldCategory, False)
        End Get
    End Property

    ' Ntwt is editable only when parent bill category is "Old"
    Public ReadOnly Property IsNtwtEditable As Boolean
        Get
            Return IsOldCategory
        End Get
    End Property
    Public ReadOnly Property IsNtwtReadOnly As Boolean
        Get
            ' Inverse of IsNtwtEditable, for bindings that need the read-only form.
            Return Not IsNtwtEditable
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(parentViewModel As SalesEntryViewModel)
        ' The parameterless constructor leaves the row without a parent, so bill-level lookups
        ' and totals are skipped until Parent is set.
        _parent = parentViewModel
        ' Initialize purities list for this row
        UpdateRowPuritiesList()
    End Sub

    Public Property Parent As SalesEntryViewModel
        Get
            Return _parent
        End Get
        Set(value As SalesEntryViewModel)
            _parent = value
        End Set
    End Property

    ' Property to access purities list for binding
    Public ReadOnly Property RowPuritiesList As ObservableCollection(Of String)
        Get
            ' Return shared list from parent if available, otherwise use local list
            If _parent IsNot Nothing AndAlso _parent.PuritiesList IsNot Nothing Then
                ' Rows with a parent all bind to the parent's one shared list. The local list
                ' is used only when there is no parent.
                Return _parent.PuritiesList
            End If
            Return _rowPuritiesList
        End Get
    End Property

    Public Property SlNo As Integer
        Get
            Return _slNo
        End Get
        Set(value As Integer)
            Me.SetProperty(_slNo, value, NameOf(SlNo))
        End Set
    End Property

    ' The vendor column of the summary grids; not part of the saved line.
    Public Property Vendor As String

    ' True when this row's category is a diamond category.
    ' Non-diamond categories (e.g. gold, silver) have no diamond charge support.
    Public ReadOnly Property IsDiamondCategory As Boolean
        Get
            ' An empty row category falls back to the bill's category.
            Dim cat = Category
            ' Fallback: if row category is empty, use the bill-level BillCategory
            If String.IsNullOrWhiteSpace(cat) AndAlso _parent IsNot Nothing Then
                cat = _parent.BillCategory
            End If
            Return DataCache.IsDiamondCategory(cat)
        End Get
    End Property

    Public ReadOnly Property IsAddWtAllowed As Boolean
        Get
            ' An empty row category falls back to the bill's category here too.
            Dim cat = Category
            ' Fallback: if row category is empty, use the bill-level BillCategory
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
            If Me.SetProperty(_category, value, NameOf(Category)) Then
                NotifyCategoryCapabilities()
            End If
        End Set
    End Property

    ' Update all category-dependent UI and clear incompatible field values.
    Public Sub NotifyCategoryCapabilities()
        OnPropertyChanged(NameOf(IsDiamondCategory))
        OnPropertyChanged(NameOf(IsAddWtAllowed))
        OnPropertyChanged(NameOf(IsOldCategory))
        OnPropertyChanged(NameOf(IsNtwtEditable))
        OnPropertyChanged(NameOf(IsNtwtReadOnly))
        If Not IsDiamondCategory Then
            ' Clear diamond charge — invisible for non-diamond categories
            _othChg = 0
            OnPropertyChanged(NameOf(OthChg))
            ' Clear diamond service rows from the shared collection
            If _parent IsNot Nothing AndAlso Not _parent.HasDiamondCategory() Then
                If _parent.ServiceRows IsNot Nothing Then _parent.ServiceRows.Clear()
                _parent.UpdateTotals()
            End If
        End If
        ' Ntwt formula changes between old and non-old — always recalculate
        Recalculate(False)
    End Sub

    Public Property Unit As Integer
        Get
            Return _unit
        End Get
        Set(value As Integer)
            Me.SetProperty(_unit, value, NameOf(Unit))
        End Set
    End Property

    Public Property Grwt As Decimal
        Get
            Return _grwt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_grwt, value, NameOf(Grwt)) Then
                ' A new gross weight drops any manual Ntwt, so the formula applies again even
                ' for Old bills.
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
            If Me.SetProperty(_stwt, value, NameOf(Stwt)) Then
                ' A new stone weight drops any manual Ntwt in the same way. Dct and Adwt
                ' changes keep it.
                _isNtwtManuallyEdited = False
                Recalculate()
            End If
        End Set
    End Property

    Public Property Dno As Decimal
        Get
            Return _dno
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_dno, value, NameOf(Dno)) Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Dct As Decimal
        Get
            Return _dct
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_dct, value, NameOf(Dct)) Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Adwt As Decimal
        Get
            Return _adwt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_adwt, value, NameOf(Adwt)) Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Ntwt As Decimal
        Get
            Return _ntwt
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_ntwt, value, NameOf(Ntwt)) Then
                ' Outside the Old category no flag is set, so the next Recalculate overwrites
                ' a typed Ntwt.
                If IsOldCategory Then
                    _isNtwtManuallyEdited = True
                End If
                ' Only the total is refreshed here, not Recalculate, so the typed net weight
                ' is not replaced by the formula.
                RecalculateTotalValue()
            End If
        End Set
    End Property

    Public Property Purity As String
        Get
            Return _purity
        End Get
        Set(value As String)
            If Me.SetProperty(_purity, value, NameOf(Purity)) Then
                UpdateRateFromPurity()
            End If
        End Set
    End Property

    Public Property Rate As Decimal
        Get
            Return _rate
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_rate, value, NameOf(Rate)) Then
                Recalculate()
            End If
        End Set
    End Property

    ' Additional money fields
    Public Property Schg As Decimal
        Get
            Return _schg
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_schg, value, NameOf(Schg)) Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Dchg As Decimal
        Get
            Return _dchg
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_dchg, value, NameOf(Dchg)) Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Mchg As Decimal
        Get
            Return _mchg
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_mchg, value, NameOf(Mchg)) Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property OthChg As Decimal
        Get
            Return _othChg
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_othChg, value, NameOf(OthChg)) Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property TotalValue As Decimal
        Get
            Return _totalValue
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalValue, value, NameOf(TotalValue))
        End Set
    End Property

    Public Sub RecalculateTotalValue()
        ' Example: Ntwt 8 × Rate 6000 = 48000, plus charges 500 + 0 + 1200 + 0, gives
        ' 49700.00. Decimal Math.Round rounds midpoints to even.
        TotalValue = Math.Round(Ntwt * Rate + Schg + Dchg + Mchg + OthChg, 2)
        If _parent IsNot Nothing Then
            _parent.UpdateTotals()
        End If
    End Sub

    ''' <summary>
    ''' Ntwt is auto-calculated unless the bill is Old and Ntwt was typed by hand;
    ''' forceRecalcNtwt overrides that. Example: Grwt 10, Stwt 5, Dct 2.5, Adwt 0.5 gives 8 for
    ''' a diamond category and 4 otherwise. Results below zero become 0.
    ''' </summary>
    Public Sub Recalculate(Optional forceRecalcNtwt As Boolean = False)
        ' Ntwt formula varies by category:
        '   Non-old diamond (e.g. diamond):  Ntwt = Grwt - (Stwt/5) - (Dct/5) - Adwt
        '   Non-old other  (gold, silver…):  Ntwt = Grwt - Stwt - (Dct/5) - Adwt
        '   Old:  skip auto-calc if manually edited (forceRecalcNtwt overrides)
        Dim isDiamond As Boolean = Me.IsDiamondCategory
        If Not Me.IsOldCategory OrElse Not _isNtwtManuallyEdited OrElse forceRecalcNtwt Then
            If isDiamond Then
                ' Writes the field directly so the Ntwt setter does not run, the manual-edit
                ' flag stays unchanged, and the total is computed once at the end.
                _ntwt = Math.Max(0D, Grwt - (Stwt / 5D) - (Dct / 5D) - Adwt)
            Else
                _ntwt = Math.Max(0D, Grwt - Stwt - (Dct / 5D) - Adwt)
            End If
            OnPropertyChanged(NameOf(Ntwt))
        End If

        ' OthChg (diamond charge) is stone-specific — clear it when:
        '   a) not a diamond category at all, OR
        '   b) diamond category but no gross weight on this row (Grwt <= 0)
        If Not isDiamond OrElse Grwt <= 0 Then
            If _othChg <> 0 Then
                _othChg = 0
                OnPropertyChanged(NameOf(OthChg))
            End If
        End If

        RecalculateTotalValue()
    End Sub

    Public Sub UpdateRateFromPurity()
        ' No lookup runs while the parent IsRecalling, so Rate keeps whatever value was set on
        ' the row.
        If _parent IsNot Nothing AndAlso Not _parent.IsRecalling Then
            If Not String.IsNullOrWhiteSpace(Purity) AndAlso Not String.IsNullOrWhiteSpace(_parent.BillCategory) Then
                Try
                    Dim metalName = _parent.ResolveMetalNameForCategory(_parent.BillCategory)
                    Dim purityStr = Purity
                    ' Without a metal name the current Rate is left as it is.
                    If String.IsNullOrWhiteSpace(metalName) Then Return

                    Dim purityVal As Decimal = 0
                    ' A purity that does not parse leaves purityVal at 0. The raw string is
                    ' passed as well.
                    Decimal.TryParse(purityStr, purityVal)

                    ' Prefer the RESOLVE_RATE command.
                    ' Falls back to DataCache when no rate is found.
                    Dim scalarRes = DBHelper.ExecuteSalesGeneralScalar("RESOLVE_RATE", New Dictionary(Of String, Object) From {
                        {"MetalName", metalName},
                        {"PurityVal", purityVal},
                        {"Purity", purityStr}
                    })

                    ' If RESOLVE_RATE found a rate, use it
                    If scalarRes IsNot Nothing AndAlso Not IsDBNull(scalarRes) Then
                        ' Goes through the setter, so the line total is recalculated.
                        Rate = Convert.ToDecimal(scalarRes)
                    Else
                        Rate = 0D
                    End If

                    ' If still no rate found, fall back to DataCache
                    If Decimal.Compare(Rate, 0D) = 0 Then
                        If Not String.IsNullOrWhiteSpace(metalName) Then
                            ' Only a positive cached rate replaces the zero.
                            Dim directRate As Decimal = DataCache.GetPurityRate(metalName, Purity)
                            If directRate > 0 Then
                                Rate = directRate
                            End If
                        End If
                    End If

                Catch ex As Exception
                    Rate = 0D
                End Try
            End If
        End If
    End Sub

    ' Update purities list for this row based on category
    Public Sub UpdateRowPuritiesList()
        ' Update parent's shared purities list first
        If _parent IsNot Nothing Then
            _parent.UpdatePuritiesList()
        End If

        ' Notify UI that the list changed
        OnPropertyChanged(NameOf(RowPuritiesList))

        ' Set default purity if list is not empty
        If RowPuritiesList IsNot Nothing AndAlso RowPuritiesList.Count > 0 Then
            ' A default is picked only when the current purity is blank or not in the list.
            ' Setting Purity also triggers a rate lookup, and another follows at the end of
            ' this method.
            If String.IsNullOrWhiteSpace(_purity) OrElse Not RowPuritiesList.Contains(_purity) Then
                ' Default to 22 if available, else first
                If RowPuritiesList.Contains("22") Then
                    Purity = "22"
                Else
                    Purity = RowPuritiesList(0)
                End If
            End If
        End If

        ' Update rate for current purity
        UpdateRateFromPurity()
    End Sub
    ' Validates that this row has all mandatory data before saving.
    ' Returns False with an error message if validation fails.
    Public Function IsValidRow(ByRef errMsg As String) As Boolean
        ' Check Category/Cno
        If String.IsNullOrWhiteSpace(Category) Then
            errMsg = "Category is required."
            Return False
        End If

        ' Check Volume/N_Grwt
        If Grwt <= 0 Then
            errMsg = "Gross Weight (Grwt) must be greater than zero."
            Return False
        End If

        ' Check N_Ntwt
        If Ntwt <= 0 Then
            errMsg = "Net Weight (Ntwt) must be greater than zero."
            Return False
        End If

        ' Ntwt cannot exceed Grwt
        If Ntwt > Grwt Then
            errMsg = "Net Weight (Ntwt) cannot be greater than Gross Weight (Grwt)."
            Return False
        End If

        ' Check N_Touch
        If String.IsNullOrWhiteSpace(Purity) OrElse Purity = "0" Then
            errMsg = "Purity is required and cannot be zero."
            Return False
        End If

        ' Check Rate
        If Rate <= 0 Then
            errMsg = "Rate must be greater than zero."
            Return False
        End If

        Return True
    End Function
End Class

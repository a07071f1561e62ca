Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Linq
Imports System.Collections.Generic
Imports System.Windows

''' <summary>
''' Professional ViewModel for a single row in the Retail Old Purchase (OP) Grid.
''' Fully decoupled, clean architecture, with ValueConverter-compatible string formatting.
''' </summary>
Public Class Retail_PurchaseViewModel
    Inherits ViewModelBase
    Implements IDataErrorInfo

    Private _parent As Retail_MasterViewModel

    ' ## ComboBox & Selection Lists ##
    Private _rowItemsList As New ObservableCollection(Of String)()
    Private _rowPuritiesList As New ObservableCollection(Of String)()
    Private _diamondCategories As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(parentViewModel As Retail_MasterViewModel)
        _parent = parentViewModel
        UpdateRowItemsList()
        UpdateRowPuritiesList() ' Populate purity suggestions on initialization
    End Sub

    Public ReadOnly Property RowItemsList As ObservableCollection(Of String)
        Get
            Return _rowItemsList
        End Get
    End Property

    Public ReadOnly Property RowPuritiesList As ObservableCollection(Of String)
        Get
            Return _rowPuritiesList
        End Get
    End Property

    Public ReadOnly Property IsDiamondCategory As Boolean
        Get
            ' The set ignores case, and the name is trimmed here because the ItemName setter
            ' does not trim it.
            Return _diamondCategories.Contains(If(ItemName, "").Trim())
        End Get
    End Property

    Public ReadOnly Property IsStwtReadOnly As Boolean
        Get
            Return IsDiamondCategory
        End Get
    End Property

    Public ReadOnly Property IsSchgReadOnly As Boolean
        Get
            Return IsDiamondCategory
        End Get
    End Property

    ' Collection of individual stones fetched for this purchase row via the Stone Dialog
    Private _stonesCollection As New ObservableCollection(Of Retail_PurStoneRow)()
    Public Property StonesCollection As ObservableCollection(Of Retail_PurStoneRow)
        Get
            Return _stonesCollection
        End Get
        Set(value As ObservableCollection(Of Retail_PurStoneRow))
            SetProperty(_stonesCollection, value, NameOf(StonesCollection))
        End Set
    End Property

    ''' <summary>
    ''' Stable in-place sync: only mutates targetList when content or order actually changed.
    ''' Avoids WPF ComboBox SelectedItem being cleared by unnecessary Clear()+Add() cycles.
    ''' </summary>
    Private Sub SyncObservableList(targetList As ObservableCollection(Of String), newItems As IEnumerable(Of String))
        Dim newList = newItems.ToList()
        ' Fast path: if content and order are already identical, do nothing
        If targetList.Count = newList.Count Then
            Dim identical = True
            For i = 0 To targetList.Count - 1
                ' The comparison ignores case, so a change only in letter case leaves the
                ' existing entries and the ComboBox selection untouched.
                If Not String.Equals(targetList(i), newList(i), StringComparison.OrdinalIgnoreCase) Then
                    identical = False
                    Exit For
                End If
            Next
            If identical Then Return
        End If
        ' Rebuild only when something actually changed
        targetList.Clear()
        For Each newItem In newList
            targetList.Add(newItem)
        Next
    End Sub

    Public Sub UpdateRowItemsList()
        Try
            Dim newItems As New List(Of String)
            ' The set is emptied before the call, so IsDiamondCategory reflects only what this
            ' refresh leaves in it.
            _diamondCategories.Clear()
            Dim oldItems = DataCache.GetOldPurchaseItems(_diamondCategories)
            For Each itName In oldItems
                ' Names are trimmed, upper-cased and de-duplicated so they match the
                ' upper-cased ItemName. ValidateRow relies on this for its Contains check.
                Dim cleanItemName = itName.Trim().ToUpper()
                If Not newItems.Contains(cleanItemName) Then
                    newItems.Add(cleanItemName)
                End If
            Next

            ' For old orders where ItemName is no longer in the pur_type list,
            ' ensure the saved value stays visible so binding remains stable.
            If Not String.IsNullOrWhiteSpace(_itemName) AndAlso Not newItems.Contains(_itemName.ToUpper()) Then
                newItems.Add(_itemName.ToUpper())
            End If

            ' Stable sync: only touches the collection if content actually changed
            SyncObservableList(_rowItemsList, newItems)

        Catch ex As Exception
        End Try
    End Sub

    Public Sub UpdateRowPuritiesList()
        Try
            Dim newPurities As New List(Of String)()
            Dim rawPurities = DataCache.GetOldPurchasePurities(ItemName)

            For Each rp In rawPurities
                Dim formattedPurity = DataCache.FormatPurityNumber(rp)
                If Not String.IsNullOrWhiteSpace(formattedPurity) AndAlso Not newPurities.Contains(formattedPurity) Then
                    newPurities.Add(formattedPurity)
                End If
            Next

            If Not String.IsNullOrWhiteSpace(_purity) Then
                Dim formattedCurrent = DataCache.FormatPurityNumber(_purity)
                ' The current purity is added if missing so a saved value stays selectable in
                ' the ComboBox.
                If Not String.IsNullOrWhiteSpace(formattedCurrent) AndAlso Not newPurities.Contains(formattedCurrent) Then
                    newPurities.Add(formattedCurrent)
                End If
            End If

            ' Stable sync: only touches the collection if content actually changed
            SyncObservableList(_rowPuritiesList, newPurities)

            ' Auto-select happens only when no purity is set yet, so an existing choice is
            ' never replaced.
            If String.IsNullOrWhiteSpace(Purity) AndAlso _rowPuritiesList.Count > 0 Then
                Purity = _rowPuritiesList.Item(0)
            ElseIf Not String.IsNullOrWhiteSpace(_purity) Then
                Dim cleanP = DataCache.FormatPurityNumber(_purity)
                ' The setter is called only when formatting changes the stored text, which
                ' avoids a redundant change notification.
                If cleanP <> _purity Then Purity = cleanP
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' ## Basic Properties [Matches Faithful MasterScreen OP Grid columns] ##
    Private _slNo As Integer : Public Property SlNo As Integer
        Get
            Return _slNo
        End Get
        Set(value As Integer)
            SetProperty(_slNo, value, NameOf(SlNo))
        End Set
    End Property

    Private _itemName As String = "" : Public Property ItemName As String
        Get
            Return _itemName
        End Get
        Set(value As String)
            ' Nothing becomes "" and the value is upper-cased but not trimmed. Comparisons
            ' against the lists trim it instead.
            If SetProperty(_itemName, If(value, "").ToUpper(), NameOf(ItemName)) Then
                OnPropertyChanged(NameOf(IsDiamondCategory))
                OnPropertyChanged(NameOf(IsStwtReadOnly))
                OnPropertyChanged(NameOf(IsSchgReadOnly))
                ' Changing the item rebuilds the purity list, and an empty purity then takes
                ' the first suggestion.
                UpdateRowPuritiesList() ' Refresh purity suggestions for the selected category
            End If
        End Set
    End Property

    Private _grwt As Decimal = 0 : Public Property Grwt As Decimal
        Get
            Return _grwt
        End Get
        Set(value As Decimal)
            If SetProperty(_grwt, value, NameOf(Grwt)) Then
                ' Re-evaluate dip percentage if gross weight changes
                If Not String.IsNullOrWhiteSpace(_dipwtInputText) AndAlso _dipwtInputText <> "0.000" Then
                    ValidateAndUpdateDipwt(_dipwtInputText)
                Else
                    Recalculate()
                End If
            End If
        End Set
    End Property

    Private _stwt As Decimal = 0 : Public Property Stwt As Decimal
        Get
            Return _stwt
        End Get
        Set(value As Decimal)
            If SetProperty(_stwt, value, NameOf(Stwt)) Then
                ' Re-evaluate dip percentage if stone weight changes
                If Not String.IsNullOrWhiteSpace(_dipwtInputText) AndAlso _dipwtInputText <> "0.000" Then
                    ValidateAndUpdateDipwt(_dipwtInputText)
                Else
                    Recalculate()
                End If
            End If
        End Set
    End Property

    ' Raw string for dip weight/percentage input, to handle formatting and validation as user types
    Private _dipwtInputText As String = "0.000"
    Public Property DipwtInputText As String
        Get
            Return _dipwtInputText
        End Get
        Set(value As String)
            If SetProperty(_dipwtInputText, If(value, ""), NameOf(DipwtInputText)) Then
                ValidateAndUpdateDipwt(_dipwtInputText)
            End If
        End Set
    End Property

    Public Sub ValidateAndUpdateDipwt(inputStr As String)
        If String.IsNullOrWhiteSpace(inputStr) Then
            ' Backing fields are written directly because the DipwtInputText setter would call
            ' back into this method, and the Dipwt setter would overwrite the text with an F3
            ' value and lose the '*'.
            _dipwt = 0
            _dipwtInputText = "0.000"
            OnPropertyChanged(NameOf(DipwtInputText))
            OnPropertyChanged(NameOf(Dipwt))
            Recalculate()
            Return
        End If

        Dim s = inputStr.Trim()
        ' Any '*' in the text switches to percentage mode, and every '*' is stripped before
        ' parsing.
        If s.EndsWith("*") OrElse s.Contains("*") Then
            ' Handle percentage input (e.g., 12.5*)
            Dim pctVal As Decimal
            If Decimal.TryParse(s.Replace("*", "").Trim(), pctVal) AndAlso pctVal >= 0 Then

                ' A percentage dip is taken on Grwt - Stwt - Dct/5, clamped at zero, then
                ' rounded to 3 decimals. For example, Grwt 10, Stwt 1, Dct 2.5 and input "12*"
                ' give a base of 8.5 and a dip of 1.02.
                Dim calculatedDipwt As Decimal = Math.Round((Math.Max(0D, Grwt - Stwt - Dct / 5) * pctVal) / 100D, 3)

                ' If the calculated dip weight equals or exceeds gross weight, it's invalid
                If Grwt > 0 AndAlso calculatedDipwt >= Grwt Then
                    MessageBox.Show("Calculated Dip weight must be less than gross weight.", "Validation Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                    _dipwt = 0
                    _dipwtInputText = "0.000"
                Else
                    _dipwt = calculatedDipwt
                    ' Keep original input text with '*' so user doesn't lose characters immediately
                    _dipwtInputText = s
                End If
            Else
                _dipwt = 0
                _dipwtInputText = "0.000"
            End If
        Else
            Dim exactVal As Decimal
            ' Decimal.TryParse uses the current culture, so which decimal separator is
            ' accepted depends on it. Unparseable text resets the dip to zero without a
            ' message.
            If Decimal.TryParse(s, exactVal) Then
                If exactVal < 0 Then
                    MessageBox.Show("Dip weight cannot be negative.", "Validation Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                    _dipwt = 0
                    _dipwtInputText = "0.000"
                ElseIf Grwt > 0 AndAlso exactVal >= Grwt Then
                    MessageBox.Show("Dip weight must be less than gross weight.", "Validation Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
                    _dipwt = 0
                    _dipwtInputText = "0.000"
                Else
                    _dipwt = Math.Round(exactVal, 3)
                    ' A valid exact value keeps the user's text as typed, not an F3 reformat,
                    ' so the text and Dipwt may differ in digits shown.
                    _dipwtInputText = s
                End If
            Else
                _dipwt = 0
                _dipwtInputText = "0.000"
            End If
        End If

        OnPropertyChanged(NameOf(DipwtInputText))
        OnPropertyChanged(NameOf(Dipwt))
        Recalculate()
    End Sub

    Private _dipwt As Decimal = 0
    Public Property Dipwt As Decimal
        Get
            Return _dipwt
        End Get
        Set(value As Decimal)
            If SetProperty(_dipwt, value, NameOf(Dipwt)) Then
                ' Setting Dipwt directly replaces the text with its F3 form, which drops
                ' percentage mode. After that the dip stays a fixed weight when Grwt or Stwt
                ' change.
                _dipwtInputText = _dipwt.ToString("F3")
                OnPropertyChanged(NameOf(DipwtInputText))
                Recalculate()
            End If
        End Set
    End Property

    Private _schg As Decimal = 0 : Public Property Schg As Decimal
        Get
            Return _schg
        End Get
        Set(value As Decimal)
            If SetProperty(_schg, value, NameOf(Schg)) Then Recalculate()
        End Set
    End Property

    Private _rate As Decimal = 0 : Public Property Rate As Decimal
        Get
            Return _rate
        End Get
        Set(value As Decimal)
            If SetProperty(_rate, value, NameOf(Rate)) Then Recalculate()
        End Set
    End Property

    ' ## Calculated Properties (Read-only) ##
    Private _ntwt As Decimal = 0 : Public Property Ntwt As Decimal
        Get
            Return _ntwt
        End Get
        Private Set(value As Decimal)
            SetProperty(_ntwt, value, NameOf(Ntwt))
        End Set
    End Property

    Private _amount As Decimal = 0 : Public Property Amount As Decimal
        Get
            Return _amount
        End Get
        Private Set(value As Decimal)
            ' Parent totals are refreshed only when the rounded amount actually changes, and
            ' only if a parent was supplied.
            If SetProperty(_amount, value, NameOf(Amount)) AndAlso _parent IsNot Nothing Then
                _parent.UpdateTotals()
            End If
        End Set
    End Property

    ' ## Additional options ##
    Private _taxOldType As String = "OLD GOLD" : Public Property TaxOldType As String
        Get
            Return _taxOldType
        End Get
        Set(value As String)
            SetProperty(_taxOldType, value, NameOf(TaxOldType))
        End Set
    End Property

    Private _dno As String = "0" : Public Property Dno As String
        Get
            Return _dno
        End Get
        Set(value As String)
            SetProperty(_dno, value, NameOf(Dno))
        End Set
    End Property

    Private _dct As Decimal = 0 : Public Property Dct As Decimal
        Get
            Return _dct
        End Get
        Set(value As Decimal)
            If SetProperty(_dct, value, NameOf(Dct)) Then Recalculate()
        End Set
    End Property

    Private _purity As String = "" : Public Property Purity As String
        Get
            Return _purity
        End Get
        Set(value As String)
            ' Every assigned purity passes through FormatPurityNumber, so the list entries and
            ' the stored value share one format.
            Dim formattedValue = DataCache.FormatPurityNumber(value)
            SetProperty(_purity, formattedValue, NameOf(Purity))
        End Set
    End Property

    Private _dchg As Decimal = 0 : Public Property Dchg As Decimal
        Get
            Return _dchg
        End Get
        Set(value As Decimal)
            If SetProperty(_dchg, value, NameOf(Dchg)) Then Recalculate()
        End Set
    End Property

    ' The grid's Qty, Category (metal id) and Vers cells; neither the trial's save nor the
    ' amount reads them.
    Public Property Qty As Integer
    Public Property MetalID As Integer
    Public Property Vers As Decimal

    ''' <summary>
    ''' Recalculate formulas faithfully mirroring faithful MasterScreen.vb logic:
    ''' Formula: NTWT = GRWT - STWT - (DCT / 5) - DIPWT
    ''' Formula: AMOUNT = (NTWT * RATE) + SCHG + DCHG
    ''' </summary>
    Public Sub Recalculate()
        ' Dct is in carats and is divided by 5 to get grams (1 ct = 0.2 g). Ntwt is not
        ' rounded and may go negative; the validation below flags that case. For example, Grwt
        ' 10, Stwt 1, Dct 2.5 and Dipwt 0.5 give Ntwt 8.
        Ntwt = Grwt - Stwt - (Dct / 5D) - Dipwt
        ' Continuing the example, Rate 6000, Schg 200 and Dchg 0 give 48200.00. Only the
        ' amount is rounded, to 2 decimals.
        Amount = Math.Round((Ntwt * Rate) + Schg + Dchg, 2)
    End Sub

    ''' <summary>
    ''' Updates combined stones details into this purchase row totals: writes the
    ''' summed stone count, carats and charges into the DNO/DCT/DCHG column values.
    ''' </summary>
    Public Sub UpdateStones(newStones As ObservableCollection(Of Retail_PurStoneRow))
        _stonesCollection.Clear()
        Dim totalNos = 0
        Dim totalCts As Decimal = 0
        Dim totalCharge As Decimal = 0

        ' A Nothing argument leaves the stone list empty and sets Dno, Dct and Dchg to zero.
        If newStones IsNot Nothing Then
            For Each stone In newStones
                _stonesCollection.Add(stone)
                totalNos += stone.Nos
                totalCts += stone.Cts
                totalCharge += stone.Charge
            Next
        End If

        ' Match exact faithful MasterScreen aggregations for single formatted columns
        _dno = totalNos.ToString()
        ' Fields are set directly so the Dct and Dchg setters do not each trigger a
        ' recalculation. One Recalculate runs after all three change events.
        _dct = totalCts
        _dchg = totalCharge

        OnPropertyChanged(NameOf(Dno))
        OnPropertyChanged(NameOf(Dct))
        OnPropertyChanged(NameOf(Dchg))

        Recalculate()
    End Sub


    ' ## IDataErrorInfo validation ##
    ''' <summary>
    ''' Verifies if the row contains any user input.
    ''' </summary>
    Public Function IsRowEdited() As Boolean
        ' Rate, Schg, Dchg and the dip alone do not mark a row as edited. A row with only
        ' those values produces no validation errors.
        Return Grwt > 0 OrElse Stwt > 0 OrElse Amount > 0 OrElse Dct > 0
    End Function

    ''' <summary>
    ''' Validates the entire row faithfully, returning an empty string if valid.
    ''' </summary>
    Public Function ValidateRow() As String
        If Not IsRowEdited() Then Return ""

        ' Faithful Item Name validation
        If String.IsNullOrEmpty(ItemName) Then Return "Item Name is required."
        Dim cleanItemName = ItemName.Trim().ToUpper()
        ' RowItemsList holds upper-cased names, so a saved item kept by UpdateRowItemsList
        ' also passes this check.
        If Not RowItemsList.Contains(cleanItemName) Then Return "Selected Item is not applicable."

        ' Faithful numeric constraints validation
        If Grwt <= 0 Then Return "Gross Weight must be greater than zero."
        If Stwt < 0 Then Return "Stone Weight cannot be negative."
        If Dct < 0 Then Return "Diamond Carat (Dct) cannot be negative."
        ' This check catches stones, diamond carats and dip together exceeding the gross
        ' weight.
        If Ntwt <= 0 Then Return "Net weight must be greater than zero."

        ' Stone charges must be 0 if no stone weight
        If Stwt = 0 AndAlso Schg <> 0 Then Return "If stone weight is zero, stone charges must be zero."
        If Rate <= 0 Then Return "Rate must be greater than zero."

        Return ""
    End Function

    ''' <summary>
    ''' Implements IDataErrorInfo.Error; row-level errors are not reported here, so it always returns Nothing.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            ' Row-level messages come only from ValidateRow. Cell errors come from the indexer
            ' below.
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Default indexer property: Returns a column specific error message if invalid.
    ''' Perfect bindings for WPF automatic grid cell validation.
    ''' </summary>
    Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Untouched rows show no cell errors, so empty grid rows stay unmarked.
            If Not IsRowEdited() Then Return ""

            Dim result As String = ""
            Select Case columnName
                ' Net weight problems are reported on both the Grwt and the Dct cells, because
                ' either one can make Ntwt non-positive.
                Case NameOf(Grwt)
                    If Grwt <= 0 Then
                        result = "Gross Weight must be greater than zero."
                    ElseIf Ntwt <= 0 Then
                        result = "Net Weight must be greater than zero."
                    End If

                Case NameOf(Stwt)
                    If Stwt < 0 Then
                        result = "Stone Weight cannot be negative."
                    End If

                Case NameOf(Dct)
                    If Dct < 0 Then
                        result = "Diamond Carat (Dct) cannot be negative."
                    ElseIf Ntwt <= 0 Then
                        result = "Net Weight must be greater than zero."
                    End If

                Case NameOf(ItemName)
                    If String.IsNullOrEmpty(ItemName) Then
                        result = "Item Name is required."
                    Else
                        Dim cleanItemName = ItemName.Trim().ToUpper()
                        If Not RowItemsList.Contains(cleanItemName) Then
                            result = "Selected Item is not applicable."
                        End If
                    End If

                Case NameOf(Schg)
                    ' The cell check is stricter than ValidateRow: a positive Stwt with zero
                    ' Schg is flagged on the cell but does not fail ValidateRow.
                    If Stwt > 0 AndAlso Schg <= 0 Then
                        result = "If stone weight is greater than zero, stone charges must be greater than zero."
                    ElseIf Stwt = 0 AndAlso Schg <> 0 Then
                        result = "If stone weight is zero, stone charges must be zero."
                    End If

                Case NameOf(Rate)
                    If Rate <= 0 Then
                        result = "Rate must be greater than zero."
                    End If
            End Select

            Return result
        End Get
    End Property
End Class

Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' One line of a receipt entry. It derives net weight, pure weight, charges and the line total from
''' the weights entered, and it reads category flags, purity tables and running totals from the
''' parent receipt.
''' </summary>
Public Class ReceiptSummaryRowViewModel
    Inherits ViewModelBase

#Region "Fields"
    Private _parent As ReceiptEntryViewModel
    Private _slNo As Integer = 0
    Private _category As String = ""
    Private _unit As Integer = 0
    Private _grwt As Decimal = 0D
    Private _stwt As Decimal = 0D
    Private _dno As Decimal = 0D
    Private _dct As Decimal = 0D
    Private _adwt As Decimal = 0D
    Private _ntwt As Decimal = 0D
    Private _purity As String = "22"
    Private _touch As Decimal = 91.6D
    Private _pure As Decimal = 0D
    Private _schg As Decimal = 0D
    Private _dchg As Decimal = 0D
    Private _achg As Decimal = 0D
    Private _mchg As Decimal = 0D
    Private _rate As Decimal = 0D
    Private _totalValue As Decimal = 0D
    Private _othChg As Decimal = 0D
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The row starts on purity "22" if the parent's list has it, otherwise on the first listed
    ''' purity. It falls back to "22" when there is no parent or the list is empty or missing.
    ''' </summary>
    Public Sub New(parent As ReceiptEntryViewModel)
        _parent = parent
        If _parent IsNot Nothing AndAlso _parent.PuritiesList IsNot Nothing Then
            ' The default purity is chosen before the first lookup below, so Touch and Rate begin
            ' from that purity.
            If _parent.PuritiesList.Contains("22") Then
                _purity = "22"
            ElseIf _parent.PuritiesList.Count > 0 Then
                _purity = _parent.PuritiesList(0)
            Else
                _purity = "22"
            End If
        Else
            _purity = "22"
        End If
        ' Initialize Touch and Rate from Purity
        UpdateTouchAndRateFromPurity()
    End Sub
#End Region

#Region "Properties"

    '=== MAX LIMITS & READ-ONLY FLAGS (From Admin Issue - Read Only) ===
    Public Property MaxUnit As Integer = 0
    ''' <summary>
    ''' In every Max limit, 0 means no limit. Values above a positive Max are cut down to it, and
    ''' negative input becomes 0.
    ''' </summary>
    Public Property MaxGrwt As Decimal = 0D
    Public Property MaxStwt As Decimal = 0D
    Public Property MaxDno As Decimal = 0D
    Public Property MaxDct As Decimal = 0D
    Public Property MaxAdwt As Decimal = 0D
    Public Property MaxNtwt As Decimal = 0D

    Public Property IsStwtReadOnly As Boolean = False
    Public Property IsDwtReadOnly As Boolean = False
    Public Property IsRateReadOnly As Boolean = False

    '=== ISSUED CHARGES CONTEXT (For Auto-Calculation) ===
    Public Property IssuedSchg As Decimal = 0D
    Public Property IssuedDchg As Decimal = 0D
    Public Property IssuedMchg As Decimal = 0D

    Public Property IssuedStwt As Decimal = 0D
    Public Property IssuedDct As Decimal = 0D
    Public Property IssuedDno As Decimal = 0D
    Public Property IssuedNtwt As Decimal = 0D
    Public Property IssuedGrwt As Decimal = 0D

    '=== CHARGE RATES (From Admin - Auto Populate & Calculate) ===
    Public Property SchgRate As Decimal = 0D
    Public Property DchgRate As Decimal = 0D
    Public Property MchgRate As Decimal = 0D
    Public Property SlNo As Integer
        Get
            Return _slNo
        End Get
        Set(value As Integer)
            Me.SetProperty(_slNo, value, "SlNo")
        End Set
    End Property

    Public ReadOnly Property RowPuritiesList As ObservableCollection(Of String)
        Get
            Return _parent?.PuritiesList
        End Get
    End Property

    Public Property Category As String
        Get
            Return _category
        End Get
        Set(value As String)
            If Me.SetProperty(_category, value, "Category") Then
                ' Update Description property when Category changes
                OnPropertyChanged("Description")
                ' Recalculate all values when category changes (especially for Diamond)
                Recalculate()
            End If
        End Set
    End Property

    Public Property Description As String
        Get
            Return _category
        End Get
        Set(value As String)
            Category = value
            OnPropertyChanged("Description")
        End Set
    End Property

    Public Property Unit As Integer
        Get
            Return _unit
        End Get
        Set(value As Integer)
            ' Enforce max limit if set
            If MaxUnit > 0 AndAlso value > MaxUnit Then value = MaxUnit
            ' The cap is applied before the zero floor, so a value is never left above its Max or
            ' below 0.
            If value < 0 Then value = 0

            If Me.SetProperty(_unit, value, "Unit") Then Recalculate()
        End Set
    End Property

    Public Property Grwt As Decimal
        Get
            Return _grwt
        End Get
        Set(value As Decimal)
            ' Enforce max limit
            If MaxGrwt > 0 AndAlso value > MaxGrwt Then value = MaxGrwt
            If value < 0 Then value = 0

            ' Recalculate values when Grwt changes
            If Me.SetProperty(_grwt, value, "Grwt") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Stwt As Decimal
        Get
            Return _stwt
        End Get
        Set(value As Decimal)
            ' Enforce max limit
            If MaxStwt > 0 AndAlso value > MaxStwt Then value = MaxStwt
            If value < 0 Then value = 0

            If Me.SetProperty(_stwt, value, "Stwt") Then Recalculate()
        End Set
    End Property

    Public Property Dno As Decimal
        Get
            Return _dno
        End Get
        Set(value As Decimal)
            ' Enforce max limit
            If MaxDno > 0 AndAlso value > MaxDno Then value = MaxDno
            If value < 0 Then value = 0

            If Me.SetProperty(_dno, value, "Dno") Then Recalculate()
        End Set
    End Property

    Public Property Dct As Decimal
        Get
            Return _dct
        End Get
        Set(value As Decimal)
            ' Enforce max limit
            If MaxDct > 0 AndAlso value > MaxDct Then value = MaxDct
            If value < 0 Then value = 0

            ' Sync Dct with Dwt (DWT should always equal DCT)
            ' Setting Dct will automatically update Dwt because Dwt getter returns _dct
            If Me.SetProperty(_dct, value, "Dct") Then
                ' Notify that Dwt property also changed (since it returns Dct value)
                OnPropertyChanged("Dwt")
                Recalculate()
            End If
        End Set
    End Property

    '' Dwt should always returns to equal to dct
    Public Property Dwt As Decimal
        Get
            ' Dwt and Dct share _dct, so each setter raises the other's change notification. Both
            ' use MaxDct as their cap.
            Return _dct
        End Get
        Set(value As Decimal)
            ' Enforce max limit
            If MaxDct > 0 AndAlso value > MaxDct Then value = MaxDct
            If value < 0 Then value = 0

            ' DWT always equals DCT
            If Me.SetProperty(_dct, value, "Dwt") Then
                ' Notify that Dct property also changed (since it returns Dwt value)
                OnPropertyChanged("Dct")
                Recalculate()
            End If
        End Set
    End Property

    Public Property Adwt As Decimal
        Get
            Return _adwt
        End Get
        Set(value As Decimal)
            ' Enforce max limit
            If MaxAdwt > 0 AndAlso value > MaxAdwt Then value = MaxAdwt
            If value < 0 Then value = 0

            If Me.SetProperty(_adwt, value, "Adwt") Then Recalculate()
        End Set
    End Property

    Public Property Ntwt As Decimal
        Get
            Return _ntwt
        End Get
        Set(value As Decimal)
            ' Ntwt has no cap. Setting it directly refreshes Pure only and leaves the charges and
            ' totals as they were until the next Recalculate.
            If Me.SetProperty(_ntwt, value, "Ntwt") Then
                ' Pure = NTWT * TOUCH
                Pure = Math.Round(_ntwt * (Touch / 100D), 3)
            End If
        End Set
    End Property

    Public Property Purity As String
        Get
            Return _purity
        End Get
        Set(value As String)
            If Me.SetProperty(_purity, value, "Purity") Then
                ' Update Touch and Rate from DataCache when Purity changes
                UpdateTouchAndRateFromPurity()
                Recalculate()
            End If
        End Set
    End Property

    Public Property Touch As Decimal
        Get
            Return _touch
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_touch, value, "Touch") Then
                ' Recalculate Pure when Touch changes: PURE = NTWT * TOUCH / 100
                Pure = Math.Round(Ntwt * (_touch / 100D), 3)
                Recalculate()
            End If
        End Set
    End Property

    Public Property Pure As Decimal
        Get
            Return _pure
        End Get
        Set(value As Decimal)
            Me.SetProperty(_pure, value, "Pure")
        End Set
    End Property

    Public Property Schg As Decimal
        Get
            Return _schg
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_schg, value, "Schg") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Dchg As Decimal
        Get
            Return _dchg
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_dchg, value, "Dchg") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Achg As Decimal
        Get
            Return _achg
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_achg, value, "Achg") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Mchg As Decimal
        Get
            Return _mchg
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_mchg, value, "Mchg") Then
                Recalculate()
            End If
        End Set
    End Property

    Public Property Rate As Decimal
        Get
            Return _rate
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_rate, value, "Rate") Then
                ' Recalculate MtlCost and related totals when Rate changes
                Recalculate()
            End If
        End Set
    End Property

    Public Property TotalValue As Decimal
        Get
            Return _totalValue
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalValue, value, "TotalValue")
            ' Also notify TotalAmount property changed since they are the same
            OnPropertyChanged("TotalAmount")
        End Set
    End Property

    Public Property TotalAmount As Decimal
        Get
            Return _totalValue
        End Get
        Set(value As Decimal)
            ' Unlike TotalValue, this setter always raises both notifications, even when the value
            ' is unchanged. It also pushes the parent totals.
            _totalValue = value
            OnPropertyChanged("TotalAmount")
            OnPropertyChanged("TotalValue")
            If _parent IsNot Nothing Then _parent.UpdateTotals()
        End Set
    End Property

    Public Property OthChg As Decimal
        Get
            Return _othChg
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_othChg, value, "OthChg") Then
                Recalculate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The weight used depends on the parent's category. Loose diamonds use Dct, loose stones use
    ''' Stwt, copper or alloy uses Grwt, and everything else uses Ntwt. Each result is rounded to 2
    ''' places.
    ''' </summary>
    Public ReadOnly Property MtlCost As Decimal
        Get
            Dim result As Decimal

            If _parent IsNot Nothing Then
                If _parent.IsLooseDiamondCategory Then
                    ' MtlCost for LooseDiamonds = DCT * RATE
                    result = Math.Round(Dct * Rate, 2)
                ElseIf _parent.IsLooseStonesCategory Then
                    ' MtlCost for LooseStones = STWT * RATE (no division by 5)
                    result = Math.Round(Stwt * Rate, 2)
                ElseIf _parent.IsCopperOrAlloyCategory Then
                    ' MtlCost for Copper/Alloy/CopperScrap = GRWT * RATE
                    result = Math.Round(Grwt * Rate, 2)
                Else
                    ' Standard MtlCost = NTWT * Rate
                    result = Math.Round(Ntwt * Rate, 2)
                End If
            Else
                ' Standard MtlCost = NTWT * Rate
                result = Math.Round(Ntwt * Rate, 2)
            End If

            Return result
        End Get
    End Property

#End Region

#Region "Calculations"

    ''' <summary>
    ''' Net weight is floored at 0. Example without diamond: Grwt 10, Stwt 1, Dct 2.5, Adwt 0.2
    ''' gives 10 - 1 - 0.5 - 0.2 = 8.3, and Touch 91.6 gives Pure 7.603. With diamond visible, Stwt
    ''' is also divided by 5: 10 - 0.2 - 0.5 - 0.2 = 9.1.
    ''' </summary>
    Public Sub Recalculate()
        ' NTWT = GRWT - STWT (or STWT/5 for Diamond) - DCT/5 - ADWT

        If _parent IsNot Nothing AndAlso _parent.IsDiamondVisible Then
            ' Diamond: NTWT = GRWT - STWT/5 - DCT/5 - ADWT
            Me.Ntwt = Math.Max(0D, Me.Grwt - (Me.Stwt / 5D) - (Me.Dct / 5D) - Me.Adwt)
        Else
            ' Non-Diamond: NTWT = GRWT - STWT - DCT/5 - ADWT
            Me.Ntwt = Math.Max(0D, Me.Grwt - Me.Stwt - (Me.Dct / 5D) - Me.Adwt)
        End If

        ' Pure uses the added Touch% based on Purity selection
        ' FORMULA: PURE = NTWT * TOUCH / 100
        Me.Pure = Math.Round(Me.Ntwt * (Me.Touch / 100D), 3)

        ' Schg logic: If Rate set -> STWT * Rate. If Rate 0 -> Ratio from issue.
        If SchgRate > 0 Then
            ' Assigning a charge here re-enters Recalculate through its setter. The nested pass
            ' produces the same figures, so SetProperty reports no change and the nesting stops.
            ' When neither a rate nor an issued ratio applies, the charge entered by hand is kept.
            Me.Schg = Math.Round(Me.Stwt * SchgRate, 2)
        ElseIf IssuedStwt > 0 AndAlso IssuedSchg > 0 Then
            ' Stone charge is pro-rated on the issued stone weight. Example: Stwt 0.5 out of
            ' IssuedStwt 2 with IssuedSchg 800 gives 200.00.
            Me.Schg = Math.Round((Me.Stwt / IssuedStwt) * IssuedSchg, 2)
        End If

        ' Dchg logic: If Rate set -> DCT * Rate. If Rate 0 -> Ratio from issue.
        If DchgRate > 0 Then
            Me.Dchg = Math.Round(Me.Dct * DchgRate, 2)
        ElseIf IssuedDct > 0 AndAlso IssuedDchg > 0 Then
            Me.Dchg = Math.Round((Me.Dct / IssuedDct) * IssuedDchg, 2)
        End If

        ' Mchg logic: If Rate set -> NTWT * Rate. If Rate 0 -> NTWT or GRWT ratio from issue.
        If MchgRate > 0 Then
            ' A rate takes precedence, then the ratio on issued net weight, then the ratio on
            ' issued gross weight. The issued net weight is chosen whenever it and the issued
            ' charge are both above 0.
            Me.Mchg = Math.Round(Me.Ntwt * MchgRate, 2)
        ElseIf IssuedNtwt > 0 AndAlso IssuedMchg > 0 Then
            Me.Mchg = Math.Round((Me.Ntwt / IssuedNtwt) * IssuedMchg, 2)
        ElseIf IssuedGrwt > 0 AndAlso IssuedMchg > 0 Then
            Me.Mchg = Math.Round((Me.Grwt / IssuedGrwt) * IssuedMchg, 2)
        End If

        ' Use MtlCost property (handles LooseDiamonds special case)
        ' CRITICAL: Use MtlCost property (computed), NOT NTWT*Rate
        Dim mCost = MtlCost

        ' Step 1: Base Material Cost (use MtlCost which may = DCT*Rate for LooseDiamonds)
        ' Step 2: Add all existing charges from same row
        Me.TotalValue = Math.Round(mCost + Me.Schg + Me.Dchg + Me.Achg + Me.Mchg + Me.OthChg, 2)

        ' Notify UI
        OnPropertyChanged("Pure")
        ' Pure is raised again here because a Pure value that did not change may still need a
        ' redraw after Ntwt changes.
        OnPropertyChanged("MtlCost")
        OnPropertyChanged("TotalValue")
        OnPropertyChanged("TotalAmount")

        ' Update parent totals for all charges and totals
        If _parent IsNot Nothing Then _parent.UpdateTotals()
    End Sub

#End Region

#Region "Cascade Calculation Methods"

    ''' <summary>
    ''' Update both Touch and Rate from purity
    ''' Uses Fineness from puritiesTable for Touch, and its Rate column (or DataCache) for Rate
    ''' </summary>
    Public Sub UpdateTouchAndRateFromPurity()
        Dim karatValue As Decimal
        ' A purity that does not parse as a number leaves Touch and Rate unchanged.
        If Not String.IsNullOrEmpty(Purity) AndAlso Decimal.TryParse(Purity, karatValue) Then
            Dim finenessValue As Decimal = 0D
            Dim rateValue As Decimal = 0D

            ' Get metal ID from BillCategory using categoriesTable
            Dim metalId As Integer = 0
            If _parent IsNot Nothing AndAlso Not String.IsNullOrEmpty(_parent.BillCategory) AndAlso _parent.CategoriesTable IsNot Nothing Then
                ' Single quotes are doubled so a category name containing one still forms a valid
                ' DataTable filter.
                Dim catRows = _parent.CategoriesTable.Select(String.Format("CategoryName = '{0}'", _parent.BillCategory.Replace("'", "''")))
                If catRows.Length > 0 AndAlso catRows(0).Table.Columns.Contains("MetalId") Then
                    If Not IsDBNull(catRows(0)("MetalId")) Then
                        metalId = Convert.ToInt32(catRows(0)("MetalId"))
                    End If
                End If
            End If

            ' Lookup purity using ViewModel's puritiesTable by Karat value
            If _parent IsNot Nothing AndAlso _parent.PuritiesTable IsNot Nothing Then
                ' Invariant formatting keeps the decimal point as "." so the filter expression
                ' parses the same under any culture.
                Dim karatStr = karatValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Dim rows As DataRow() = New DataRow() {}

                ' First, try with MetalId and Karat (no Category column in table)
                If metalId > 0 Then
                    ' Lookup order is MetalId with Karat, then MetalId with Fineness, then Karat
                    ' alone, then Fineness alone. The first step that returns rows wins.
                    rows = _parent.PuritiesTable.Select(String.Format("MetalId = {0} AND Karat = {1}", metalId, karatStr))
                    If rows.Length = 0 Then
                        ' Try with MetalId and Fineness (handles old data stored as karat*10)
                        rows = _parent.PuritiesTable.Select(String.Format("MetalId = {0} AND Fineness = {1}", metalId, karatStr))
                    End If
                End If

                ' If not found, try without MetalId filter (Karat directly) using culture-invariant formatting
                If rows.Length = 0 Then
                    ' This runs when MetalId is 0 or the metal-specific lookups found nothing, so
                    ' a purity with the same karat under another metal can match here.
                    rows = _parent.PuritiesTable.Select(String.Format("Karat = {0}", karatStr))
                    If rows.Length = 0 Then
                        rows = _parent.PuritiesTable.Select(String.Format("Fineness = {0}", karatStr))
                    End If
                End If

                ' Only the first matching row is used. Its Fineness becomes Touch, and its Rate
                ' column is used when present, not null and above 0.
                If rows.Length > 0 Then
                    ' Get Fineness as Touch
                    finenessValue = Convert.ToDecimal(rows(0)("Fineness"))

                    ' Get Rate from purities table (the Rate column in purities table stores price per gram for that purity)
                    If rows(0).Table.Columns.Contains("Rate") AndAlso Not IsDBNull(rows(0)("Rate")) Then
                        rateValue = Convert.ToDecimal(rows(0)("Rate"))
                    End If
                End If
            End If
            Dim karat As Decimal

            karat = Math.Round(karatValue, 0)


            ' The fixed table applies only when no row gave a fineness. The karat is rounded to a
            ' whole number before matching.
            If finenessValue = 0D Then
                Select Case karat
                    Case 24
                        finenessValue = 99.9D
                    Case 22
                        finenessValue = 91.6D
                    Case 21
                        finenessValue = 87.5D
                    Case 20
                        finenessValue = 83.33D
                    Case 18
                        finenessValue = 75D
                    Case 14
                        finenessValue = 58.5D
                    Case 9
                        finenessValue = 37.5D
                    Case Else
                        If karatValue > 100 Then
                            ' Values above 100 are treated as fineness times 10, so 916 becomes
                            ' 91.6. Other unlisted values are used directly as the percentage.
                            finenessValue = Math.Round(karatValue / 10D, 2)
                        Else
                            finenessValue = karatValue
                        End If
                End Select
            End If
            ' Apply Touch
            Me.Touch = finenessValue

            ' Apply Rate if found from purities table
            If rateValue > 0D Then
                ' A table rate ends the method, so the DataCache rate is read only when the purity
                ' row has no positive rate.
                Me.Rate = rateValue
                Return
            End If

            ' Fallback: Get category for Rate lookup
            Dim categoryName As String = If(Not String.IsNullOrWhiteSpace(Me.Category), Me.Category, If(_parent IsNot Nothing, _parent.BillCategory, ""))
            ' The row's own category is preferred over the bill category. A name containing
            ' neither SILVER nor PLATINUM is priced as GOLD.
            Dim metalType = "GOLD"
            If categoryName.ToUpper().Contains("SILVER") Then
                metalType = "SILVER"
            ElseIf categoryName.ToUpper().Contains("PLATINUM") Then
                metalType = "PLATINUM"
            End If
            ' Use Purity for the rate lookup
            Dim dcRate = DataCache.GetPurityRate(metalType, Me.Purity)
            ' A cache rate of 0 or less leaves the current Rate in place.
            If dcRate > 0D Then
                Me.Rate = dcRate
            End If
        End If
    End Sub

    ''' <summary>
    ''' Update Touch from Purity - triggers Pure recalculation
    ''' FORMULA: PURE = NTWT * TOUCH / 100
    ''' </summary>
    Public Sub UpdateTouchFromPurity()
        ' This method and UpdateRateFromPurity both run the combined update, so calling either one
        ' refreshes both Touch and Rate.
        UpdateTouchAndRateFromPurity()
    End Sub

    ''' <summary>
    ''' Update Rate from Purity
    ''' </summary>
    Public Sub UpdateRateFromPurity()
        UpdateTouchAndRateFromPurity()
    End Sub

#End Region

End Class

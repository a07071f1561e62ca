' Holds one stone line of a barcoding entry and keeps its charges in step with what the user
' types, with StoneInfo rows as the shared rate table. Changing StoneName, Nos or Cts runs
' RecalculateCharges, which first derives PChg from PChgText and then looks up a carat range in
' AllStones to derive SChg. A PChgText ending in "*" is a per-carat rate multiplied by Cts, and
' any other text is a fixed amount. The shared SelectedPendingItem supplies a default rate when a
' stone is chosen. Validation through IDataErrorInfo stays silent until IsValidationActive is
' switched on.
Imports System.ComponentModel

Public Class StoneInfo
    Public Property StoneName As String
    Public Property StoneType As String
    Public Property CtFrom As Decimal
    Public Property CtTo As Decimal
    Public Property StoneRate As Decimal
End Class

Public Class BarcodeStoneRowViewModel
    Inherits ViewModelBase
    Implements IDataErrorInfo

    ''' <summary>
    ''' Shared by every row; AllStones is the rate table searched by name and carat range, and
    ''' SelectedPendingItem is the item whose totals seed the purchase rate.
    ''' </summary>
    Public Shared Property AllStones As New List(Of StoneInfo)
    Public Shared Property SelectedPendingItem As BarcodingRowViewModel = Nothing

    Public Property IsValidationActive As Boolean
        Get
            Return _isValidationActive
        End Get
        Set(value As Boolean)
            ' Raising change events for the validated properties makes bindings query Item again,
            ' so errors appear or clear as soon as validation is switched.
            If SetProperty(_isValidationActive, value, NameOf(IsValidationActive)) Then
                OnPropertyChanged(NameOf(StoneName))
                OnPropertyChanged(NameOf(Nos))
                OnPropertyChanged(NameOf(Cts))
                OnPropertyChanged(NameOf(PChgText))
                OnPropertyChanged(NameOf(SChg))
            End If
        End Set
    End Property
    Private _isValidationActive As Boolean = False

    Public Property StoneName As String
        Get
            Return _stoneName
        End Get
        Set(value As String)
            If SetProperty(_stoneName, value, NameOf(StoneName)) Then
                ' The name match ignores case; a name missing from AllStones gives an empty stone
                ' type, and such a stone is never treated as a diamond.
                Dim stoneData = AllStones.FirstOrDefault(Function(s) s.StoneName.Equals(_stoneName, StringComparison.OrdinalIgnoreCase))
                Dim isDiamond = stoneData IsNot Nothing AndAlso stoneData.StoneType.Equals("D", StringComparison.OrdinalIgnoreCase)
                ' Nos is cleared when the catalog says this stone needs no count, so a count left
                ' over from an earlier stone cannot skew the per-piece carat lookup.
                If Not StoneNameCatalogService.IsStoneNoRequiredForStone(_stoneName, If(stoneData IsNot Nothing, stoneData.StoneType, "")) Then Nos = 0

                If SelectedPendingItem IsNot Nothing Then
                    If isDiamond Then
                        ' Diamond charge uses DWt and DChg
                        If SelectedPendingItem.Dwt > 0 AndAlso SelectedPendingItem.Dchg > 0 Then
                            ' The default rate is the item's charge divided by its weight, e.g.
                            ' Dchg 500 over Dwt 2 gives "250.00*". The field is written directly,
                            ' and RecalculateCharges below turns it into PChg.
                            Dim pcgrate = SelectedPendingItem.Dchg / SelectedPendingItem.Dwt
                            _pChgText = pcgrate.ToString("F2") & "*"
                            OnPropertyChanged(NameOf(PChgText))
                        End If
                    Else
                        ' Other stone types use Stwt and Schg
                        If SelectedPendingItem.Stwt > 0 AndAlso SelectedPendingItem.Schg > 0 Then
                            Dim pcgrate = SelectedPendingItem.Schg / SelectedPendingItem.Stwt
                            _pChgText = pcgrate.ToString("F2") & "*"
                            OnPropertyChanged(NameOf(PChgText))
                        End If
                    End If
                End If

                RecalculateCharges()
            End If
        End Set
    End Property
    Private _stoneName As String = ""

    Public Property Nos As Integer
        Get
            Return _nos
        End Get
        Set(value As Integer)
            If SetProperty(_nos, value, NameOf(Nos)) Then
                RecalculateCharges()
            End If
        End Set
    End Property
    Private _nos As Integer = 0

    Public Property Cts As Decimal
        Get
            Return _cts
        End Get
        Set(value As Decimal)
            If SetProperty(_cts, value, NameOf(Cts)) Then
                RecalculateCharges()
            End If
        End Set
    End Property
    Private _cts As Decimal = 0

    Public Property PChgText As String
        Get
            Return _pChgText
        End Get
        Set(value As String)
            ' Parseable input is normalised to two decimals with any "*" kept, e.g. "12.5*"
            ' becomes "12.50*". Text that does not parse is stored as typed, and PChg then becomes
            ' 0.
            Dim valueToSave = value

            If Not String.IsNullOrEmpty(value) Then
                Dim pchgrate As Decimal = 0
                If value.EndsWith("*") Then
                    If Decimal.TryParse(value.Substring(0, value.Length - 1), pchgrate) Then
                        valueToSave = pchgrate.ToString("F2") & "*"
                    End If
                Else
                    If Decimal.TryParse(value, pchgrate) Then
                        valueToSave = pchgrate.ToString("F2")
                    End If
                End If
            End If

            If SetProperty(_pChgText, valueToSave, NameOf(PChgText)) Then
                RecalculatePChg()
            End If
        End Set
    End Property
    Private _pChgText As String = ""

    Public Property PChg As Decimal
        Get
            Return _pChg
        End Get
        Set(value As Decimal)
            ' PChgText and SChg are re-raised because their validation messages depend on PChg.
            If SetProperty(_pChg, value, NameOf(PChg)) Then
                OnPropertyChanged(NameOf(PChgText))
                OnPropertyChanged(NameOf(SChg))
            End If
        End Set
    End Property
    Private _pChg As Decimal = 0

    Public Property SChg As Decimal
        Get
            Return _sChg
        End Get
        Set(value As Decimal)
            SetProperty(_sChg, value, NameOf(SChg))
        End Set
    End Property
    Private _sChg As Decimal = 0

    ''' <summary>
    ''' With a trailing "*" the charge is rate times Cts, e.g. "12.50*" with Cts 2 gives 25.00.
    ''' Otherwise the text itself is the charge. Text that fails to parse counts as 0.
    ''' </summary>
    Private Sub RecalculatePChg()
        Dim text = If(_pChgText, "").Trim()
        If text.EndsWith("*") Then
            Dim rateText = text.Substring(0, text.Length - 1)
            Dim rate As Decimal = 0
            Decimal.TryParse(rateText, rate)
            PChg = Math.Round(rate * Cts, 2)
        Else
            Dim directValue As Decimal = 0
            Decimal.TryParse(text, directValue)
            PChg = Math.Round(directValue, 2)
        End If
    End Sub

    ''' <summary>
    ''' PChg is refreshed first so that both charges reflect the same inputs. SChg falls to 0 when
    ''' Cts is 0 or no AllStones row covers the computed value.
    ''' </summary>
    Private Sub RecalculateCharges()
        RecalculatePChg()

        Dim calculatedSChg As Decimal = 0
        Dim perNoCts As Decimal = 0

        ' 1. Logic for Calculating Per No. Cts
        If Cts > 0 AndAlso Nos > 0 Then
            ' With a count, the lookup key is carats per piece times 100, e.g. Cts 0.5 and Nos 10
            ' give 5. The matching range's rate is then applied to Cts times 100, so a rate of 3
            ' gives 150.00.
            perNoCts = (Cts / Nos) * 100
            Dim range = AllStones.FirstOrDefault(Function(s) s.StoneName.Equals(StoneName, StringComparison.OrdinalIgnoreCase) AndAlso s.CtFrom <= perNoCts AndAlso s.CtTo > perNoCts)
            If range IsNot Nothing Then
                calculatedSChg = range.StoneRate * Cts * 100
            End If
        ElseIf Cts > 0 AndAlso Nos = 0 Then
            ' Without a count the raw Cts is both the lookup key and the multiplier, e.g. Cts 0.5
            ' at a rate of 3 gives 1.50. CtFrom is inclusive and CtTo exclusive.
            perNoCts = Cts
            Dim range = AllStones.FirstOrDefault(Function(s) s.StoneName.Equals(StoneName, StringComparison.OrdinalIgnoreCase) AndAlso s.CtFrom <= perNoCts AndAlso s.CtTo > perNoCts)
            If range IsNot Nothing Then
                calculatedSChg = range.StoneRate * perNoCts
            End If
        End If

        SChg = Math.Round(calculatedSChg, 2)
    End Sub

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property [Item](columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' While validation is inactive every column reports no error, so a new empty row shows
            ' no red borders.
            If Not IsValidationActive Then Return Nothing

            Dim result As String = Nothing
            Select Case columnName
                Case NameOf(StoneName)
                    If String.IsNullOrWhiteSpace(StoneName) Then result = "Stone Name is required."
                Case NameOf(Nos)
                    Dim stoneData = AllStones.FirstOrDefault(Function(s) s.StoneName.Equals(_stoneName, StringComparison.OrdinalIgnoreCase))
                    If StoneNameCatalogService.IsStoneNoRequiredForStone(_stoneName, If(stoneData IsNot Nothing, stoneData.StoneType, "")) AndAlso Nos <= 0 Then
                        result = "Stone Nos is required for this stone."
                    End If
                Case NameOf(Cts)
                    If Cts <= 0 Then result = "Cts must be greater than zero."
                Case NameOf(PChgText), NameOf(PChg)
                    If PChg <= 0 Then result = "Purchase Charge must be greater than zero."
                Case NameOf(SChg)
                    If SChg <= 0 Then
                        result = "Sales Charge must be greater than zero."
                    ElseIf SChg < PChg Then
                        result = "Sales Charge cannot be less than Purchase Charge."
                    End If
            End Select
            Return result
        End Get
    End Property
End Class

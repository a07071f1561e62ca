' Represents one stone row in a design's stone grid and keeps its diamond-or-colour classification
' and weight consistent across several bindable views. The real state is a single carat weight
' plus a colour flag. DiamondStnWgt and ColourStnWgt, their Text editing forms and the Display
' forms all project that pair, so an effective write to any of them may switch the mode and then
' resynchronises the others through SyncTextDisplays. Setting StoneName classifies the stone from
' the shared StoneTypeMap or from keywords in the name. Effective edits raise ValueChanged, and
' column errors are reported through IDataErrorInfo only after IsValidationActive is turned on.
Imports System.ComponentModel

Public Class MfgDesignStoneModel
    Inherits ViewModelBase
    Implements IDataErrorInfo

#Region "Static StoneType lookup"
    ''' <summary>
    ''' Shared by every stone row, this maps a stone name to a type code, matched case-insensitively
    ''' by the comparer given here. A name is classified only when it is set, so later changes to
    ''' the map do not reclassify existing rows.
    ''' </summary>
    Public Shared Property StoneTypeMap As New Dictionary(Of String, String) _
        (StringComparer.OrdinalIgnoreCase)
#End Region

#Region "Validation enable/disable"
    Private _isValidationActive As Boolean = False
    Public Property IsValidationActive As Boolean
        Get
            Return _isValidationActive
        End Get
        Set(value As Boolean)
            ' Re-announcing the validated columns makes bound grids query the IDataErrorInfo
            ' indexer again, so errors appear or clear as soon as validation is switched.
            If SetProperty(_isValidationActive, value, "IsValidationActive") Then
                OnPropertyChanged("StoneName")
                OnPropertyChanged("StoneSizeMm")
                OnPropertyChanged("StoneNos")
                OnPropertyChanged("DiamondStnWgt")
                OnPropertyChanged("ColourStnWgt")
            End If
        End Set
    End Property
#End Region

#Region "PoStones DB properties"
    Private _serialNo As Integer
    Private _id As Integer
    Private _designId As Integer
    Private _designCode As String = ""
    Private _stoneName As String = ""

    Private _stoneType As String = "DIAMOND"
    Private _stoneSizeMm As Decimal = 0D
    Private _stoneNos As Integer = 0
    Private _stoneWeight As Decimal = 0D
    Private _isColorStone As Boolean = False

#End Region

#Region "Grid Related Properties"
    Public Property SerialNo As Integer
        Get
            Return _serialNo
        End Get
        Set(value As Integer)
            SetProperty(_serialNo, value, "SerialNo")
        End Set
    End Property

    Public Property Id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            SetProperty(_id, value, "Id")
        End Set
    End Property

    Public Property DesignId As Integer
        Get
            Return _designId
        End Get
        Set(value As Integer)
            SetProperty(_designId, value, "DesignId")
        End Set
    End Property
    Public Property DesignCode As String
        Get
            Return _designCode
        End Get
        Set(value As String)
            SetProperty(_designCode, value, "DesignCode")
        End Set
    End Property
    ''' <summary>
    ''' When StoneName is a color stone, IsColorStone will be set to true.
    ''' </summary>
    Public Property StoneName As String
        Get
            Return _stoneName
        End Get
        Set(value As String)
            ' On a real change, a non-blank trimmed name reclassifies the row through the
            ' IsColorStone property, so that setter's notifications and ValueChanged fire before
            ' the ones below. A blank name leaves the current type untouched. Example: names
            ' missing from the map, "Lab CVD Round" becomes a diamond while "Emerald" becomes a
            ' colour stone.
            If SetProperty(_stoneName, value, "StoneName") Then
                ' Color-stone detection logic:
                ' 1. Explicit StoneType map lookup (case-insensitive) takes precedence
                ' 2. If name contains CVD/HPHT/DIAMOND/SOLITAIRE -> diamond (not color)
                ' 3. Everything else with a name -> assume color stone
                If Not String.IsNullOrWhiteSpace(value) Then
                    Dim key = value.Trim()
                    Dim mappedType As String = ""
                    ' An entry whose type is blank falls through to the name heuristic as if it
                    ' were absent; the Nothing check covers the shared map being replaced with
                    ' Nothing.
                    If StoneTypeMap IsNot Nothing AndAlso StoneTypeMap.TryGetValue(key, mappedType) AndAlso Not String.IsNullOrWhiteSpace(mappedType) Then
                        ' "D" or a type containing "DIA" = diamond, anything else = color stone
                        IsColorStone = Not mappedType.Equals("D", StringComparison.OrdinalIgnoreCase) AndAlso mappedType.IndexOf("DIA", StringComparison.OrdinalIgnoreCase) < 0
                    Else
                        ' Not in map — use heuristic
                        Dim up = key.ToUpperInvariant()
                        If up.Contains("DIAMOND") OrElse up.Contains("CVD") OrElse up.Contains("HPHT") OrElse up.Contains("SOLITAIRE") Then
                            IsColorStone = False
                        Else
                            IsColorStone = True
                        End If
                    End If
                End If
                SyncTextDisplays()
                RaiseEvent ValueChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter ignores _stoneType and derives the text from the colour flag, so assigning
    ''' StoneType stores a value but changes neither what is read back nor IsColorStone; to change
    ''' type, go through IsColorStone or the weight columns.
    ''' </summary>
    Public Property StoneType As String
        Get
            If Not _isColorStone Then Return "DIAMOND"
            Return "COLOUR STONE"
        End Get
        Set(value As String)
            SetProperty(_stoneType, value, "StoneType")
        End Set
    End Property
    Public Property StoneSizeMm As Decimal
        Get
            Return _stoneSizeMm
        End Get
        Set(value As Decimal)
            If SetProperty(_stoneSizeMm, value, "StoneSizeMm") Then
                ' A size of zero or below shows as blank text, and a positive size shows to two
                ' decimals, so 2.5 becomes "2.50".
                _stoneSizeMmText = If(value > 0D, value.ToString("F2"), "")
                OnPropertyChanged("StoneSizeMmText")
                RaiseEvent ValueChanged()
            End If
        End Set
    End Property
    Private _stoneSizeMmText As String = ""
    Public Property StoneSizeMmText As String
        Get
            ' Blank text with a positive size is filled in lazily as two-decimal text.
            If String.IsNullOrEmpty(_stoneSizeMmText) AndAlso _stoneSizeMm > 0D Then
                _stoneSizeMmText = _stoneSizeMm.ToString("F2")
            End If
            Return _stoneSizeMmText
        End Get
        Set(value As String)
            ' Typed text is kept as entered and the parsed number goes straight to the field,
            ' bypassing the StoneSizeMm setter so the text is not reformatted. Parsing follows the
            ' current culture, so unparseable text such as "abc" stays visible while the size
            ' becomes 0.
            If SetProperty(_stoneSizeMmText, value, "StoneSizeMmText") Then
                Dim parsed As Decimal = 0D
                If Decimal.TryParse(value, parsed) Then
                    _stoneSizeMm = parsed
                Else
                    _stoneSizeMm = 0D
                End If
                OnPropertyChanged("StoneSizeMm")
                RaiseEvent ValueChanged()
            End If
        End Set
    End Property
    Public Property StoneNos As Integer
        Get
            Return _stoneNos
        End Get
        Set(value As Integer)
            If SetProperty(_stoneNos, value, "StoneNos") Then
                ' Same pairing as the size fields: a count of zero or less shows as blank text.
                _stoneNosText = If(value > 0, value.ToString(), "")
                OnPropertyChanged("StoneNosText")
                RaiseEvent ValueChanged()
            End If
        End Set
    End Property
    Private _stoneNosText As String = ""
    Public Property StoneNosText As String
        Get
            If String.IsNullOrEmpty(_stoneNosText) AndAlso _stoneNos > 0 Then
                _stoneNosText = _stoneNos.ToString()
            End If
            Return _stoneNosText
        End Get
        Set(value As String)
            ' As with StoneSizeMmText, the typed text is kept and the count goes straight to the
            ' field; unparseable text makes the count 0.
            If SetProperty(_stoneNosText, value, "StoneNosText") Then
                Dim parsed As Integer = 0
                If Integer.TryParse(value, parsed) Then
                    _stoneNos = parsed
                Else
                    _stoneNos = 0
                End If
                OnPropertyChanged("StoneNos")
                RaiseEvent ValueChanged()
            End If
        End Set
    End Property
    Public Property StoneWeight As Decimal
        Get
            Return _stoneWeight
        End Get
        Set(value As Decimal)
            ' Sets the weight without touching the diamond/colour mode, so the number appears in
            ' whichever column the flag selects.
            If SetProperty(_stoneWeight, value, "StoneWeight") Then
                SyncTextDisplays()
                OnPropertyChanged("DiamondStnWgt")
                OnPropertyChanged("ColourStnWgt")
                OnPropertyChanged("StoneWeightInGrams")
                RaiseEvent ValueChanged()
            End If
        End Set
    End Property
    Public Property IsColorStone As Boolean
        Get
            Return _isColorStone
        End Get
        Set(value As Boolean)
            ' Flipping the flag keeps the weight and moves it between columns; for example, a
            ' 0.450 ct diamond switched to colour reads DiamondStnWgt 0 and ColourStnWgt 0.450.
            ' _stoneType is kept in step for any reader of the field.
            If SetProperty(_isColorStone, value, "IsColorStone") Then
                _stoneType = If(value, "COLOUR STONE", "DIAMOND")
                OnPropertyChanged("StoneType")
                OnPropertyChanged("DiamondStnWgt")
                OnPropertyChanged("ColourStnWgt")
                SyncTextDisplays()
                RaiseEvent ValueChanged()
            End If
        End Set
    End Property

    Public Property DiamondStnWgt As Decimal
        Get
            Return If(_isColorStone, 0D, _stoneWeight)
        End Get
        Set(value As Decimal)
            Dim oldValue As Decimal = If(_isColorStone, 0D, _stoneWeight)
            ' Positive input always switches the row to diamond with that weight, while zero or
            ' negative input clears the weight only in diamond mode. Example: a 0.300 ct colour
            ' stone given 0.500 becomes a 0.500 ct diamond with ColourStnWgt 0, but given 0
            ' nothing changes because its shown diamond value is already 0. Fields are written
            ' directly, so each dependent property is announced by hand below.
            If oldValue <> value OrElse (_isColorStone AndAlso value > 0D) Then
                If value > 0D Then
                    ' Diamond mode: set DIAMOND mode with this weight
                    _isColorStone = False
                    _stoneType = "DIAMOND"
                    _stoneWeight = value
                ElseIf Not _isColorStone Then
                    ' Value switched to 0 (or blank) while in Diamond mode → clear stone
                    _stoneWeight = 0D
                End If
                SyncTextDisplays()
                OnPropertyChanged("DiamondStnWgt")
                OnPropertyChanged("ColourStnWgt")
                OnPropertyChanged("StoneWeight")
                OnPropertyChanged("IsColorStone")
                OnPropertyChanged("StoneType")
                OnPropertyChanged("StoneWeightInGrams")
                RaiseEvent ValueChanged()
            End If
        End Set
    End Property
    Public Property ColourStnWgt As Decimal
        Get
            Return If(_isColorStone, _stoneWeight, 0D)
        End Get
        Set(value As Decimal)
            Dim oldValue As Decimal = If(_isColorStone, _stoneWeight, 0D)
            ' Mirror of DiamondStnWgt: positive input switches to colour with that weight, and
            ' zero or negative clears the weight only while already in colour mode.
            If oldValue <> value OrElse (Not _isColorStone AndAlso value > 0D) Then
                If value > 0D Then
                    ' Color mode
                    _isColorStone = True
                    _stoneType = "COLOUR STONE"
                    _stoneWeight = value
                ElseIf _isColorStone Then
                    ' Value switched to 0 while in Color mode → clear stone
                    _stoneWeight = 0D
                End If
                SyncTextDisplays()
                OnPropertyChanged("ColourStnWgt")
                OnPropertyChanged("DiamondStnWgt")
                OnPropertyChanged("StoneWeight")
                OnPropertyChanged("IsColorStone")
                OnPropertyChanged("StoneType")
                OnPropertyChanged("StoneWeightInGrams")
                RaiseEvent ValueChanged()
            End If
        End Set
    End Property

    ' What the grid's colour, quality, shape and remark cells hold for the row, picked from the
    ' stone masters or typed. No design table column keeps them, so they are not saved.
    Public Property ColorName As String = ""
    Public Property Quality As String = ""
    Public Property Shape As String = ""
    Public Property Remarks As String = ""
#End Region

#Region "Combined Stone Weight Text Properties (DataGrid editing)"
    Private _diamondStnWgtText As String = ""
    Private _colourStnWgtText As String = ""

    ''' <summary>
    ''' Setter: typing a positive value → Diamond mode with that weight.
    '''         typing "-" or blank → clears the stone weight while in Diamond mode.
    '''         While _isColorStone, the Diamond column shows "-".
    ''' </summary>
    Public Property DiamondStnWgtText As String
        Get
            ' The inactive column always reads "-". The active one shows a positive weight to
            ' three decimals, otherwise the stored text, which SyncTextDisplays leaves blank for a
            ' zero weight.
            If _isColorStone Then Return "-"
            If _stoneWeight > 0D Then Return _stoneWeight.ToString("F3")
            Return _diamondStnWgtText
        End Get
        Set(value As String)
            If SetProperty(_diamondStnWgtText, value, "DiamondStnWgtText") Then
                Dim parsedValue As Decimal = 0D
                ' Text that parses to a positive number switches to diamond mode, and "-" or blank
                ' clears the weight in diamond mode. Anything else, including "0" or "abc", leaves
                ' weight and mode as they were. SyncTextDisplays then overwrites the typed text
                ' with the formatted weight, so typing "abc" over 0.250 shows "0.250" again.
                If Decimal.TryParse(value, parsedValue) AndAlso parsedValue > 0D Then
                    ' Clear any colour-stone mode when user types a Diamond weight
                    _isColorStone = False
                    _stoneType = "DIAMOND"
                    _stoneWeight = parsedValue
                    _colourStnWgtText = "-"
                ElseIf value = "-" OrElse String.IsNullOrWhiteSpace(value) Then
                    ' Blank or "-" → clear the stone (only touch weight when not in colour mode)
                    If Not _isColorStone Then _stoneWeight = 0D
                End If
                ' NOTE: do NOT clear _isColorStone for unrecognised text — preserves color state
                SyncTextDisplays()
                OnPropertyChanged("DiamondStnWgt")
                OnPropertyChanged("ColourStnWgt")
                OnPropertyChanged("StoneWeight")
                OnPropertyChanged("IsColorStone")
                OnPropertyChanged("StoneType")
                OnPropertyChanged("StoneWeightInGrams")
                RaiseEvent ValueChanged()
            End If
        End Set
    End Property
    Public Property ColourStnWgtText As String
        Get
            If Not _isColorStone Then Return "-"
            If _stoneWeight > 0D Then Return _stoneWeight.ToString("F3")
            Return _colourStnWgtText
        End Get
        Set(value As String)
            If SetProperty(_colourStnWgtText, value, "ColourStnWgtText") Then
                Dim parsedValue As Decimal = 0D
                ' Mirror of DiamondStnWgtText for the colour column, with the same handling of
                ' blank, "-" and unrecognised text.
                If Decimal.TryParse(value, parsedValue) AndAlso parsedValue > 0D Then
                    ' Set colour stone mode
                    _isColorStone = True
                    _stoneType = "COLOUR STONE"
                    _stoneWeight = parsedValue
                    _diamondStnWgtText = "-"
                ElseIf value = "-" OrElse String.IsNullOrWhiteSpace(value) Then
                    ' Blank or "-" → clear the stone (only touch weight when in colour mode)
                    If _isColorStone Then _stoneWeight = 0D
                End If
                ' NOTE: do NOT clear _isColorStone for unrecognised text — preserves color state
                SyncTextDisplays()
                OnPropertyChanged("DiamondStnWgt")
                OnPropertyChanged("ColourStnWgt")
                OnPropertyChanged("StoneWeight")
                OnPropertyChanged("IsColorStone")
                OnPropertyChanged("StoneType")
                OnPropertyChanged("StoneWeightInGrams")
                RaiseEvent ValueChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds both column texts from the one weight and the colour flag, so one column carries
    ''' the weight (blank when zero) and the other shows "-". Every weight or mode setter above
    ''' calls this before raising its own notifications.
    ''' </summary>
    Private Sub SyncTextDisplays()
        If _isColorStone Then
            ' Colour mode: Colour column shows the weight, Diamond column shows "-"
            _colourStnWgtText = If(_stoneWeight > 0D, _stoneWeight.ToString("F3"), "")
            _diamondStnWgtText = "-"
        Else
            ' Diamond mode: Diamond column shows the weight, Colour column shows "-"
            _diamondStnWgtText = If(_stoneWeight > 0D, _stoneWeight.ToString("F3"), "")
            _colourStnWgtText = "-"
        End If
        OnPropertyChanged("DiamondStnWgtDisplay")
        OnPropertyChanged("ColourStnWgtDisplay")
        OnPropertyChanged("DiamondStnWgtText")
        OnPropertyChanged("ColourStnWgtText")
    End Sub
#End Region

#Region "Computed Convenience Properties"

    ''' <summary>
    ''' These read-only forms show "-" in both columns when the weight is zero, unlike the Text
    ''' properties, which leave the active column blank in that case.
    ''' </summary>
    Public ReadOnly Property DiamondStnWgtDisplay As String
        Get
            If _isColorStone OrElse _stoneWeight = 0D Then Return "-"
            Return _stoneWeight.ToString("F3")
        End Get
    End Property

    Public ReadOnly Property ColourStnWgtDisplay As String
        Get
            If Not _isColorStone OrElse _stoneWeight = 0D Then Return "-"
            Return _stoneWeight.ToString("F3")
        End Get
    End Property

    ''' <summary>
    ''' Converts carats to grams at 0.2 g per carat, rounded to three decimals; 0.455 ct gives 0.091
    ''' g.
    ''' </summary>
    Public ReadOnly Property StoneWeightInGrams As Decimal
        Get
            Return Math.Round(_stoneWeight * 0.2D, 3)
        End Get
    End Property

#End Region

#Region "Event"
    ''' <summary>
    ''' Raised with no arguments after each effective change to name, size, count, weight or type,
    ''' so a listener can re-total the rows; a name change that flips the type raises it twice.
    ''' </summary>
    Public Event ValueChanged()
#End Region

#Region "IDataErrorInfo Implementation"
    ''' <summary>
    ''' No row-level error is reported; problems are given per column through the indexer below.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return Nothing
        End Get
    End Property

    Default Public ReadOnly Property Item(columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Show validation errors only while validation is active
            If Not IsValidationActive Then Return Nothing

            ' Column names not listed here report no error.
            Select Case columnName
                Case "StoneName"
                    If String.IsNullOrWhiteSpace(StoneName) Then Return "Stone Name is required."

                ' Both weight columns test the shared StoneWeight, so a row with no weight flags
                ' both cells at once, whatever its mode.
                Case "DiamondStnWgt", "ColourStnWgt"
                    ' Global rule: one of Diamond/Colour weight is > 0
                    If StoneWeight <= 0D Then Return "Stone weight (cts) must be greater than zero."
            End Select
            Return Nothing
        End Get
    End Property
#End Region

End Class

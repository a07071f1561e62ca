' Defines bindable records for the stone master: a stone name entry with its shape,
' classification, colour and gemmological figures, a palette colour choice and a classification
' choice. Each class inherits ViewModelBase and raises change notifications through SetProperty.
' When a stored value changes, the setter also announces the read-only display properties computed
' from it. Brushes are built on each read by StoneNameCatalogService.HexToBrush, and each call
' passes a second hex equal to that field's default. Display-only members of the stone entry carry
' JsonIgnore, so System.Text.Json serialises only the stored values.
Imports System.Text.Json.Serialization
Imports System.Windows.Media

Partial Public Class StoneNameMasterItem
    Inherits ViewModelBase

    ''' <summary>
    ''' Field defaults give a new entry a full set of values (ROUND, Precious, type P, 3.52, 2.42
    ''' and 10) before anything is assigned.
    ''' </summary>
    Private _id As Integer
    Private _stoneName As String = ""
    Private _stoneShape As String = "ROUND"
    Private _classification As String = "Precious"
    Private _stoneTypeCode As String = "P"
    Private _isStoneNoRequired As Boolean = False
    Private _colorHex As String = "#E0F2FE"
    Private _colorName As String = "Diamond Ice"
    Private _specificGravity As Decimal = 3.52D
    Private _refractiveIndex As Decimal = 2.42D
    Private _mohsHardness As Decimal = 10D

    Public Property Id As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            SetProperty(_id, value, NameOf(Id))
        End Set
    End Property

    Public Property StoneName As String
        Get
            Return _stoneName
        End Get
        Set(value As String)
            ' Null becomes an empty string and the name is trimmed, so " Ruby " is stored as
            ' "Ruby".
            SetProperty(_stoneName, If(value, "").Trim(), NameOf(StoneName))
        End Set
    End Property

    Public Property StoneShape As String
        Get
            Return _stoneShape
        End Get
        Set(value As String)
            ' Blank or whitespace input falls back to ROUND, and anything else is trimmed and
            ' upper-cased, so " oval " becomes "OVAL".
            SetProperty(_stoneShape, If(String.IsNullOrWhiteSpace(value), "ROUND", value.Trim().ToUpperInvariant()), NameOf(StoneShape))
        End Set
    End Property

    Public Property Classification As String
        Get
            Return _classification
        End Get
        Set(value As String)
            ' Only null falls back to Precious, so an empty or padded string is stored as given.
            ' The badge hex and brush are derived from this value, so they are re-announced only
            ' when SetProperty reports a change.
            If SetProperty(_classification, If(value, "Precious"), NameOf(Classification)) Then
                OnPropertyChanged(NameOf(ClassificationBadgeHex))
                OnPropertyChanged(NameOf(ClassificationBadgeBrush))
            End If
        End Set
    End Property

    Public Property StoneTypeCode As String
        Get
            Return _stoneTypeCode
        End Get
        Set(value As String)
            ' Null falls back to P, and the code is neither trimmed nor checked against
            ' Classification.
            SetProperty(_stoneTypeCode, If(value, "P"), NameOf(StoneTypeCode))
        End Set
    End Property

    Public Property IsStoneNoRequired As Boolean
        Get
            Return _isStoneNoRequired
        End Get
        Set(value As Boolean)
            ' Both the badge text and the badge brush read this flag, so both are re-announced
            ' when it changes.
            If SetProperty(_isStoneNoRequired, value, NameOf(IsStoneNoRequired)) Then
                OnPropertyChanged(NameOf(StoneNoRequiredText))
                OnPropertyChanged(NameOf(StoneNoRequiredBadgeBrush))
            End If
        End Set
    End Property

    <JsonIgnore>
    Public ReadOnly Property StoneNoRequiredText As String
        Get
            Return If(_isStoneNoRequired, "Required", "Not Req.")
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property StoneNoRequiredBadgeBrush As Brush
        Get
            ' The badge is green when the flag is set and slate when it is not, and the second
            ' argument repeats the slate hex.
            Return StoneNameCatalogService.HexToBrush(If(_isStoneNoRequired, "#10B981", "#64748B"), "#64748B")
        End Get
    End Property

    Public Property ColorHex As String
        Get
            Return _colorHex
        End Get
        Set(value As String)
            ' Blank input restores the default hex instead of storing an empty string, and other
            ' input is trimmed. StudioColorBrush reads this field, so it is re-announced on a
            ' change.
            If SetProperty(_colorHex, If(String.IsNullOrWhiteSpace(value), "#E0F2FE", value.Trim()), NameOf(ColorHex)) Then
                OnPropertyChanged(NameOf(StudioColorBrush))
            End If
        End Set
    End Property

    Public Property ColorName As String
        Get
            Return _colorName
        End Get
        Set(value As String)
            ' Null becomes an empty string, but the name is not trimmed and is not tied to
            ' ColorHex.
            SetProperty(_colorName, If(value, ""), NameOf(ColorName))
        End Set
    End Property

    ''' <summary>
    ''' None of the three numeric figures has a range check, so any Decimal value, including zero or
    ''' a negative, is passed to SetProperty.
    ''' </summary>
    Public Property SpecificGravity As Decimal
        Get
            Return _specificGravity
        End Get
        Set(value As Decimal)
            SetProperty(_specificGravity, value, NameOf(SpecificGravity))
        End Set
    End Property

    Public Property RefractiveIndex As Decimal
        Get
            Return _refractiveIndex
        End Get
        Set(value As Decimal)
            SetProperty(_refractiveIndex, value, NameOf(RefractiveIndex))
        End Set
    End Property

    Public Property MohsHardness As Decimal
        Get
            Return _mohsHardness
        End Get
        Set(value As Decimal)
            SetProperty(_mohsHardness, value, NameOf(MohsHardness))
        End Set
    End Property

    <JsonIgnore>
    Public ReadOnly Property ClassificationBadgeHex As String
        Get
            ' The hex is looked up from the catalogue service on every read, so it follows the
            ' current classification without being stored.
            Return StoneNameCatalogService.GetClassificationBadgeHex(_classification)
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property ClassificationBadgeBrush As Brush
        Get
            Return StoneNameCatalogService.HexToBrush(ClassificationBadgeHex, "#19B56B")
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property StudioColorBrush As Brush
        Get
            Return StoneNameCatalogService.HexToBrush(_colorHex, "#E0F2FE")
        End Get
    End Property
End Class

Partial Public Class StoneColorPaletteItem
    Inherits ViewModelBase

    ''' <summary>
    ''' This is a palette swatch whose setters apply no trimming or defaults of their own, unlike
    ''' the stone entry's setters.
    ''' </summary>
    Private _colorHex As String = "#FFFFFF"
    Private _colorName As String = "White"
    Private _isSelected As Boolean = False

    Public Property ColorHex As String
        Get
            Return _colorHex
        End Get
        Set(value As String)
            ' ColorBrush is derived from the hex, so it is re-announced when the hex changes.
            If SetProperty(_colorHex, value, NameOf(ColorHex)) Then OnPropertyChanged(NameOf(ColorBrush))
        End Set
    End Property

    Public Property ColorName As String
        Get
            Return _colorName
        End Get
        Set(value As String)
            SetProperty(_colorName, value, NameOf(ColorName))
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            SetProperty(_isSelected, value, NameOf(IsSelected))
        End Set
    End Property

    Public ReadOnly Property ColorBrush As Brush
        Get
            Return StoneNameCatalogService.HexToBrush(_colorHex, "#FFFFFF")
        End Get
    End Property
End Class

Partial Public Class StoneClassificationOption
    Inherits ViewModelBase

    ''' <summary>
    ''' This is a selectable classification choice that stores its own badge hex, whereas the stone
    ''' entry asks the catalogue service for its badge.
    ''' </summary>
    Private _classificationName As String = "Precious"
    Private _shortLabel As String = "Precious"
    Private _defaultStoneType As String = "P"
    Private _badgeHex As String = "#19B56B"
    Private _isSelected As Boolean = False

    Public Property ClassificationName As String
        Get
            Return _classificationName
        End Get
        Set(value As String)
            SetProperty(_classificationName, value, NameOf(ClassificationName))
        End Set
    End Property

    Public Property ShortLabel As String
        Get
            Return _shortLabel
        End Get
        Set(value As String)
            SetProperty(_shortLabel, value, NameOf(ShortLabel))
        End Set
    End Property

    Public Property DefaultStoneType As String
        Get
            Return _defaultStoneType
        End Get
        Set(value As String)
            SetProperty(_defaultStoneType, value, NameOf(DefaultStoneType))
        End Set
    End Property

    Public Property BadgeHex As String
        Get
            Return _badgeHex
        End Get
        Set(value As String)
            ' BadgeBrush is computed from this hex, so a change also re-announces the brush.
            If SetProperty(_badgeHex, value, NameOf(BadgeHex)) Then OnPropertyChanged(NameOf(BadgeBrush))
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            SetProperty(_isSelected, value, NameOf(IsSelected))
        End Set
    End Property

    Public ReadOnly Property BadgeBrush As Brush
        Get
            Return StoneNameCatalogService.HexToBrush(_badgeHex, "#19B56B")
        End Get
    End Property
End Class

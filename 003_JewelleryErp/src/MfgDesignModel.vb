' Holds one manufacturing design for a WPF editor: its identity, item and metal details, gross,
' stone and net weights, base64-encoded media attachments and its stone rows. Setters go through
' the inherited SetProperty and, when it reports a change, push the dependent updates. Gross or
' stone carat changes recompute NetWt through RecalculateNetWt, image changes reset the cached
' thumbnail, and job-card count changes re-announce the edit-lock flags. The thumbnail is decoded
' from base64 on first read and kept until either image string changes.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Media.Imaging

Public Class MfgDesignModel
    Inherits ViewModelBase

    ' ── Cached decoded thumbnail ──────────────────────────────────
    Private _thumbnailImageSource As BitmapSource
    ''' <summary>
    ''' Set before decoding is attempted, so a string that fails to decode is remembered as Nothing
    ''' and is not retried until ImageBase64 or ThumbnailBase64 changes and clears this flag.
    ''' </summary>
    Private _thumbnailDecoded As Boolean = False

    ''' <summary>
    ''' Decodes on first read, preferring ThumbnailBase64 and falling back to ImageBase64 when the
    ''' thumbnail string is blank; later reads return the cached bitmap, or Nothing if the chosen
    ''' string did not decode.
    ''' </summary>
    Public ReadOnly Property ThumbnailImageSource As BitmapSource
        Get
            If Not _thumbnailDecoded Then
                _thumbnailDecoded = True
                Dim b64 = If(Not String.IsNullOrWhiteSpace(_thumbnailBase64), _thumbnailBase64, _imageBase64)
                _thumbnailImageSource = DecodeBase64Image(b64)
            End If
            Return _thumbnailImageSource
        End Get
    End Property

    ''' <summary>
    ''' Reading this forces the one-time decode above, so binding it costs the same as binding the
    ''' image itself.
    ''' </summary>
    Public ReadOnly Property HasThumbnailImage As Boolean
        Get
            Return ThumbnailImageSource IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Turns a base64 string into a frozen bitmap, returning Nothing for blank input, malformed
    ''' base64 or bytes WPF cannot decode as an image.
    ''' </summary>
    Private Shared Function DecodeBase64Image(base64Str As String) As BitmapSource
        If String.IsNullOrWhiteSpace(base64Str) Then Return Nothing
        Try
            Dim s = base64Str.Trim()
            Dim ci = s.IndexOf(","c)
            ' A comma within the first 64 characters is taken as the end of a data URI header
            ' ending in ";base64," and everything up to it is dropped; base64 text itself never
            ' contains a comma.
            If ci >= 0 AndAlso ci < 64 Then s = s.Substring(ci + 1)
            Dim bytes = Convert.FromBase64String(s)
            Using ms As New IO.MemoryStream(bytes)
                Dim bmp As New BitmapImage()
                bmp.BeginInit()
                ' OnLoad reads the whole stream during EndInit, which lets the MemoryStream be
                ' disposed when the Using block ends without breaking the bitmap.
                bmp.CacheOption = BitmapCacheOption.OnLoad
                bmp.StreamSource = ms
                bmp.EndInit()
                ' Freezing makes the bitmap read-only so it can be shared across threads and bound
                ' without change tracking.
                bmp.Freeze()
                Return bmp
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ' ── Primary Key ──────────────────────────────────────────────
    Dim _designId As Integer = 0

    ' ── Design Identity ──────────────────────────────────────────
    Dim _designCode As String = ""
    Dim _qrId As String = ""

    Public Property DesignId() As Integer
        Get
            Return _designId
        End Get
        Set(ByVal value As Integer)
            SetProperty(_designId, value, "DesignId")
        End Set
    End Property
    Public Property DesignCode() As String
        Get
            Return _designCode
        End Get
        Set(ByVal value As String)
            SetProperty(_designCode, value, "DesignCode")
        End Set
    End Property
    Public Property QrId() As String
        Get
            Return _qrId
        End Get
        Set(ByVal value As String)
            SetProperty(_qrId, value, "QrId")
        End Set
    End Property


    ' ── Item ─────────────────────────────────────────────────────
    Dim _itemName As String = "Earrings"
    ''' <summary>
    ''' Together with the item name above, these defaults describe a new design until values are
    ''' loaded or typed.
    ''' </summary>
    Dim _categoryName As String = "Diamond"
    Dim _metalName As String = "GOLD"
    Dim _caratPurity As String = "18K"
    Dim _grossWt As Decimal = 0D
    Dim _netWt As Decimal = 0D

    Public Property ItemName() As String
        Get
            Return _itemName
        End Get
        Set(ByVal value As String)
            SetProperty(_itemName, value, "ItemName")
        End Set
    End Property
    Public Property CategoryName() As String
        Get
            Return _categoryName
        End Get
        Set(ByVal value As String)
            SetProperty(_categoryName, value, "CategoryName")
        End Set
    End Property
    Public Property MetalName() As String
        Get
            Return _metalName
        End Get
        Set(ByVal value As String)
            SetProperty(_metalName, value, "MetalName")
        End Set
    End Property
    Public Property CaratPurity() As String
        Get
            Return _caratPurity
        End Get
        Set(ByVal value As String)
            SetProperty(_caratPurity, value, "CaratPurity")
        End Set
    End Property
    Public Property GrossWt() As Decimal
        Get
            Return _grossWt
        End Get
        Set(ByVal value As Decimal)
            ' Only a real change recomputes NetWt; assigning the same gross weight again does
            ' nothing.
            If SetProperty(_grossWt, value, "GrossWt") Then
                RecalculateNetWt()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Also written by RecalculateNetWt, so a value assigned directly stands only until GrossWt,
    ''' DiamondCts or ColorCts next changes; when loading a stored record, assign NetWt after those
    ''' three or it will be replaced.
    ''' </summary>
    Public Property NetWt() As Decimal
        Get
            Return _netWt
        End Get
        Set(ByVal value As Decimal)
            SetProperty(_netWt, value, "NetWt")
        End Set
    End Property

    ' ── Weight Summary ───────────────────────────────────────────
    Dim _diamondCts As Decimal = 0D
    Dim _colorCts As Decimal = 0D
    Dim _totalStonePcs As Integer = 0

    Public Property DiamondCts() As Decimal
        Get
            Return _diamondCts
        End Get
        Set(ByVal value As Decimal)
            ' Both carat totals feed the stone deduction in RecalculateNetWt, so a change to
            ' either re-derives NetWt.
            If SetProperty(_diamondCts, value, "DiamondCts") Then RecalculateNetWt()
        End Set
    End Property
    Public Property ColorCts() As Decimal
        Get
            Return _colorCts
        End Get
        Set(ByVal value As Decimal)
            If SetProperty(_colorCts, value, "ColorCts") Then RecalculateNetWt()
        End Set
    End Property
    Public Property TotalStonePcs() As Integer
        Get
            Return _totalStonePcs
        End Get
        Set(ByVal value As Integer)
            SetProperty(_totalStonePcs, value, "TotalStonePcs")
        End Set
    End Property

    ' ── Media & Attachments ──────────────────────────────────────
    Dim _imageBase64 As String = ""
    ''' <summary>
    ''' The STL file and technical chart are carried only as name, size or type plus base64 content;
    ''' nothing in this class decodes them.
    ''' </summary>
    Dim _stlFileName As String = ""
    Dim _stlFileSize As Long = 0
    Dim _stlFileBase64 As String = ""
    Dim _techChartName As String = ""
    Dim _techChartType As String = ""
    Dim _techChartBase64 As String = ""
    Dim _thumbnailBase64 As String = ""

    Public Property ImageBase64() As String
        Get
            Return _imageBase64
        End Get
        Set(ByVal value As String)
            If SetProperty(_imageBase64, value, "ImageBase64") Then
                ' Clearing the flag makes the next thumbnail read decode again, and the two
                ' notifications make bindings perform that read.
                _thumbnailDecoded = False
                OnPropertyChanged("ThumbnailImageSource")
                OnPropertyChanged("HasThumbnailImage")
            End If
        End Set
    End Property
    Public Property StlFileName() As String
        Get
            Return _stlFileName
        End Get
        Set(ByVal value As String)
            SetProperty(_stlFileName, value, "StlFileName")
        End Set
    End Property
    Public Property StlFileSize() As Long
        Get
            Return _stlFileSize
        End Get
        Set(ByVal value As Long)
            SetProperty(_stlFileSize, value, "StlFileSize")
        End Set
    End Property
    Public Property StlFileBase64() As String
        Get
            Return _stlFileBase64
        End Get
        Set(ByVal value As String)
            SetProperty(_stlFileBase64, value, "StlFileBase64")
        End Set
    End Property
    Public Property TechChartName() As String
        Get
            Return _techChartName
        End Get
        Set(ByVal value As String)
            SetProperty(_techChartName, value, "TechChartName")
        End Set
    End Property
    Public Property TechChartType() As String
        Get
            Return _techChartType
        End Get
        Set(ByVal value As String)
            SetProperty(_techChartType, value, "TechChartType")
        End Set
    End Property
    Public Property TechChartBase64() As String
        Get
            Return _techChartBase64
        End Get
        Set(ByVal value As String)
            SetProperty(_techChartBase64, value, "TechChartBase64")
        End Set
    End Property
    Public Property ThumbnailBase64() As String
        Get
            Return _thumbnailBase64
        End Get
        Set(ByVal value As String)
            If SetProperty(_thumbnailBase64, value, "ThumbnailBase64") Then
                ' Same reset as for ImageBase64, since a non-blank thumbnail string takes priority
                ' over the main image.
                _thumbnailDecoded = False
                OnPropertyChanged("ThumbnailImageSource")
                OnPropertyChanged("HasThumbnailImage")
            End If
        End Set
    End Property

    ' ── Notes ────────────────────────────────────────────────────
    Dim _description As String = ""
    ''' <summary>
    ''' Defaults to the moment the object is constructed unless CreatedAt is assigned.
    ''' </summary>
    Dim _createdAt As Date = Date.Now

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            SetProperty(_description, value, "Description")
        End Set
    End Property
    Public Property CreatedAt() As Date
        Get
            Return _createdAt
        End Get
        Set(ByVal value As Date)
            SetProperty(_createdAt, value, "CreatedAt")
        End Set
    End Property

    ' ── Job Card reference count (locks design for editing) ──────
    Dim _jobCardCount As Integer = 0
    Public Property JobCardCount() As Integer
        Get
            Return _jobCardCount
        End Get
        Set(ByVal value As Integer)
            If SetProperty(_jobCardCount, value, "JobCardCount") Then
                OnPropertyChanged("CanEdit")
                OnPropertyChanged("IsLockedByJobCard")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Any count of zero or below leaves the design editable; IsLockedByJobCard is always the exact
    ''' opposite of this.
    ''' </summary>
    Public ReadOnly Property CanEdit As Boolean
        Get
            Return _jobCardCount <= 0
        End Get
    End Property
    Public ReadOnly Property IsLockedByJobCard As Boolean
        Get
            Return _jobCardCount > 0
        End Get
    End Property

    ' ── Stones (child collection) ────────────────────────────────
    Public Property Stones As New ObservableCollection(Of MfgDesignStoneModel)

    ' ── Helpers ──────────────────────────────────────────────────
    Public ReadOnly Property SearchBoxPrimaryText As String
        Get
            Return $"{_designCode} — {_itemName}"
        End Get
    End Property
    Public ReadOnly Property SearchBoxSecondaryText As String
        Get
            ' Example: category Diamond, 5.5 g gross, 12 stones and 1.25 + 0.5 cts give "Cat:
            ' Diamond  |  Grs: 5.500 g  |  Stones: 12 Pcs (1.750 cts)"; the N3 formatting follows
            ' the current culture.
            Return $"Cat: {_categoryName}  |  Grs: {_grossWt:N3} g  |  Stones: {_totalStonePcs} Pcs ({_diamondCts + _colorCts:N3} cts)"
        End Get
    End Property

    ''' <summary>
    ''' Rounds the deduction and then the result to three decimals, and floors it at zero. Example:
    ''' gross 5.000 g with 1.25 diamond and 0.50 colour cts deducts 0.350 g and gives 4.650; a gross
    ''' of 0.300 g with the same stones would go negative and becomes 0.
    ''' </summary>
    Public Sub RecalculateNetWt()
        ' NetWt = GrossWt minus (total stone carat * 0.2 gram equivalent)
        Dim stoneWgt As Decimal = Math.Round((_diamondCts + _colorCts) * 0.2D, 3)
        Dim newNet As Decimal = _grossWt - stoneWgt
        If newNet < 0D Then newNet = 0D
        ' Assigning through the property rather than the field raises the NetWt change for bound
        ' views.
        NetWt = Math.Round(newNet, 3)
    End Sub
End Class

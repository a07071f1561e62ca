' Backs the manufacturing design-creation screen. It collects an item, a category, a gross weight
' and a stone grid, attaches an image, an STL model, a technical chart and thumbnails, and saves
' them as one design through MfgService. The constructor loads the lookups and the next design
' code through LoadLookupsAndNextCodes. Each change of item or category rebuilds the code with
' BuildCategoryItemDesignCode and refilters the history list. Every stone row's ValueChanged event
' drives RecalculateTotalsAndNetWt, which converts carats to grams and subtracts them from the
' gross weight. STL bytes go to MfgStlProcessor, whose results fill the render, the thumbnail
' slots, the blueprint and the virtual try-on composite. Edit mode is the pair _editingDesignId
' and _editingDesignSeq, which ExecuteEditHistoryDesign sets and which a reset or a successful
' save clears.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Windows

Public Class MfgDesignCreationViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' One service instance serves every database call on this screen: items, categories, the next
    ''' code, the history, design details and saving.
    ''' </summary>
    Private ReadOnly _service As New MfgService()

    ' ==========================================
    ' 3D STL PREVIEW PROPERTIES
    ' ==========================================
    Private _active3dModel As System.Windows.Media.Media3D.Model3D
    ''' <summary>
    ''' Holds the live 3D geometry shown in the viewport. Only ExecuteBrowseStl gives it a non-null
    ''' value. The setter re-raises HasStlFile because that flag counts a loaded model as an
    ''' attached STL on its own.
    ''' </summary>
    Public Property Active3dModel As System.Windows.Media.Media3D.Model3D
        Get
            Return _active3dModel
        End Get
        Set(value As System.Windows.Media.Media3D.Model3D)
            If SetProperty(_active3dModel, value, NameOf(Active3dModel)) Then
                OnPropertyChanged(NameOf(HasStlFile))
            End If
        End Set
    End Property

    ' ==========================================
    ' 1. LOOKUP DROPDOWNS & HISTORY
    ' ==========================================
    Public Property ItemsList As New ObservableCollection(Of String)
    Public Property CategoriesList As New ObservableCollection(Of String)

    ''' <summary>
    ''' Stone names offered by the grid. LoadLookupsAndNextCodes refills it from DataCache, then the
    ''' stone catalog, then a direct query when both are empty. Once that load reaches its last
    ''' stone step, the default ROUND BRILLIANT DIAMOND is present.
    ''' </summary>
    Public Property AvailableStones As New ObservableCollection(Of String)
    ' The stone grid's pickers: the colours, qualities (classifications) and shapes of the stone
    ' names master.
    Public Property Colors As New ObservableCollection(Of String)
    Public Property Qualities As New ObservableCollection(Of String)
    Public Property Shapes As New ObservableCollection(Of String)
    ''' <summary>
    ''' Full history as returned by GetDesigns. FilteredDesignHistory is always rebuilt from this
    ''' list by FilterDesignHistory and is never edited on its own. If the service returns Nothing,
    ''' the filtered list simply stays empty.
    ''' </summary>
    Private _allDesignsHistory As New List(Of MfgDesignModel)
    Public Property FilteredDesignHistory As New ObservableCollection(Of MfgDesignModel)

    Private _historySearchText As String = ""
    ''' <summary>
    ''' Free-text history search. Each real change refilters at once. Assigning the same text again
    ''' does nothing, because SetProperty then returns False.
    ''' </summary>
    Public Property HistorySearchText As String
        Get
            Return _historySearchText
        End Get
        Set(value As String)
            If SetProperty(_historySearchText, value, NameOf(HistorySearchText)) Then
                FilterDesignHistory()
            End If
        End Set
    End Property

    Private _selectedHistoryDesign As MfgDesignModel
    ''' <summary>
    ''' Row picked in the history grid. ExecuteEditHistoryDesign falls back to it when its command
    ''' parameter is not a design.
    ''' </summary>
    Public Property SelectedHistoryDesign As MfgDesignModel
        Get
            Return _selectedHistoryDesign
        End Get
        Set(value As MfgDesignModel)
            SetProperty(_selectedHistoryDesign, value, NameOf(SelectedHistoryDesign))
        End Set
    End Property

    ' ==========================================
    ' 2. GENERAL FIELDS
    ' ==========================================
    Private _nextDesignSeq As Integer = 1

    ' New properties for Edit mode
    Private _editingDesignId As Integer = 0
    ''' <summary>
    ''' Sequence of the design being edited, taken from its stored code so that rebuilding the code
    ''' during an edit keeps that design's number. It is 0 outside edit mode. _nextDesignSeq, above,
    ''' is the number a new design gets and starts at 1.
    ''' </summary>
    Private _editingDesignSeq As Integer = 0

    ''' <summary>
    ''' IsEditMode and SaveButtonCaption have no setters. Every path that changes _editingDesignId
    ''' must therefore raise both notifications itself, as edit load, reset and save do.
    ''' </summary>
    Public ReadOnly Property IsEditMode As Boolean
        Get
            Return _editingDesignId > 0
        End Get
    End Property

    Public ReadOnly Property SaveButtonCaption As String
        Get
            Return If(_editingDesignId > 0, "Update Design", "Save Design")
        End Get
    End Property

    Public Property EditHistoryDesignCommand As RelayCommand

    Private _item As String = ""
    ''' <summary>
    ''' Writing _item directly, as edit load does, skips both the code rebuild and the history
    ''' refilter that this setter runs.
    ''' </summary>
    Public Property Item As String
        Get
            Return _item
        End Get
        Set(value As String)
            If SetProperty(_item, value, NameOf(Item)) Then
                ' Item changed, update design code and filter history list
                UpdateDesignCodeFromItemAndCategory()
                FilterDesignHistory()
            End If
        End Set
    End Property

    Private _category As String = ""
    Public Property Category As String
        Get
            Return _category
        End Get
        Set(value As String)
            ' IsDiamondMode is read from _category, so it must be re-raised here or the diamond
            ' weight column would keep its old visibility.
            If SetProperty(_category, value, NameOf(Category)) Then
                OnPropertyChanged(NameOf(IsDiamondMode))
                ' Category changed, update design code and filter history list
                UpdateDesignCodeFromItemAndCategory()
                FilterDesignHistory()
            End If
        End Set
    End Property

    ' The stone grid's diamond weight column is shown for a diamond category.
    Public ReadOnly Property IsDiamondMode As Boolean
        Get
            Return DataCache.IsDiamondCategory(_category)
        End Get
    End Property

    Private _grossWt As Decimal = 0D
    ''' <summary>
    ''' Numeric half of a pair with GrossWtText. When code sets this value, the text is rewritten in
    ''' invariant "0.###" form: 5.2500 gives "5.25", and zero or less gives an empty box. Every
    ''' change recalculates net weight.
    ''' </summary>
    Public Property GrossWt As Decimal
        Get
            Return _grossWt
        End Get
        Set(value As Decimal)
            If SetProperty(_grossWt, value, NameOf(GrossWt)) Then
                If Not _updatingGrossWt Then
                    _grossWtText = If(value > 0D, value.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture), "")
                    OnPropertyChanged(NameOf(GrossWtText))
                End If
                RecalculateTotalsAndNetWt()
            End If
        End Set
    End Property

    Private _grossWtText As String = ""
    Private _updatingGrossWt As Boolean = False
    ''' <summary>
    ''' Text half of the pair. _updatingGrossWt tells GrossWt not to rewrite the text while the
    ''' user's own typing drives it, so "5.250" is not turned into "5.25" mid-edit. The Finally
    ''' clears the flag even if the recalculation throws.
    ''' </summary>
    Public Property GrossWtText As String
        Get
            Return _grossWtText
        End Get
        Set(value As String)
            If SetProperty(_grossWtText, value, NameOf(GrossWtText)) Then
                ' Synchronize double update
                _updatingGrossWt = True
                Try
                    Dim parsedGrossWt As Decimal = 0D
                    ' Parsing uses invariant culture with NumberStyles.Any, so "1,250.5" reads as
                    ' 1250.5. A negative number is clamped to 0. Unparseable or blank text also
                    ' sets 0, but the box keeps what was typed.
                    If Not String.IsNullOrWhiteSpace(value) AndAlso Decimal.TryParse(value.Trim(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, parsedGrossWt) Then
                        GrossWt = Math.Max(0D, parsedGrossWt)
                    Else
                        GrossWt = 0D
                    End If
                Finally
                    _updatingGrossWt = False
                End Try
            End If
        End Set
    End Property

    Private _netWt As Decimal = 0D
    ''' <summary>
    ''' Set by RecalculateTotalsAndNetWt and zeroed by reset; nothing else writes it.
    ''' </summary>
    Public Property NetWt As Decimal
        Get
            Return _netWt
        End Get
        Set(value As Decimal)
            SetProperty(_netWt, value, NameOf(NetWt))
        End Set
    End Property

    ' ==========================================
    ' 3. FAST STONE ENTRY FIELDS
    ' ==========================================
    Private _fastStoneName As String = "ROUND BRILLIANT DIAMOND"
    ''' <summary>
    ''' Classifies the fast-entry stone by its name. Any name containing DIAMOND, CVD or HPHT, in
    ''' any case, is a diamond, and every other non-blank name is a colour stone. For example, "cvd
    ''' round" counts as a diamond and "Ruby Oval" as a colour stone. A blank name leaves the flag
    ''' as it was.
    ''' </summary>
    Public Property FastStoneName As String
        Get
            Return _fastStoneName
        End Get
        Set(value As String)
            If SetProperty(_fastStoneName, value, NameOf(FastStoneName)) AndAlso Not String.IsNullOrWhiteSpace(value) Then
                Dim nameUpper As String = value.Trim().ToUpper()
                If nameUpper.Contains("DIAMOND") OrElse nameUpper.Contains("CVD") OrElse nameUpper.Contains("HPHT") Then
                    FastIsColorStone = False
                Else
                    FastIsColorStone = True
                End If
            End If
        End Set
    End Property

    Private _fastStoneSizeMm As Decimal = 1.1D
    Public Property FastStoneSizeMm As Decimal
        Get
            Return _fastStoneSizeMm
        End Get
        Set(value As Decimal)
            SetProperty(_fastStoneSizeMm, value, NameOf(FastStoneSizeMm))
        End Set
    End Property

    Private _fastStoneNos As Integer = 25
    Public Property FastStoneNos As Integer
        Get
            Return _fastStoneNos
        End Get
        Set(value As Integer)
            SetProperty(_fastStoneNos, value, NameOf(FastStoneNos))
        End Set
    End Property

    Private _fastTotalStoneWgt As Decimal = 1.23D
    Public Property FastTotalStoneWgt As Decimal
        Get
            Return _fastTotalStoneWgt
        End Get
        Set(value As Decimal)
            SetProperty(_fastTotalStoneWgt, value, NameOf(FastTotalStoneWgt))
        End Set
    End Property

    Private _fastIsColorStone As Boolean = False
    Public Property FastIsColorStone As Boolean
        Get
            Return _fastIsColorStone
        End Get
        Set(value As Boolean)
            SetProperty(_fastIsColorStone, value, NameOf(FastIsColorStone))
        End Set
    End Property

    ' ==========================================
    ' 4. STONE / LALTION GRID
    ' ==========================================
    Public Property Stones As New ObservableCollection(Of MfgDesignStoneModel)

    Public Sub EnsureInitialRow()
        If Stones.Count = 0 Then
            AddNewStoneRow()
        End If
    End Sub

    Private _totalStoneNos As Integer = 0
    ''' <summary>
    ''' Set only by RecalculateTotalsAndNetWt, as are the weight totals below.
    ''' </summary>
    Public Property TotalStoneNos As Integer
        Get
            Return _totalStoneNos
        End Get
        Set(value As Integer)
            SetProperty(_totalStoneNos, value, NameOf(TotalStoneNos))
        End Set
    End Property

    Private _totalDiamondStnWgt As Decimal = 0D
    Public Property TotalDiamondStnWgt As Decimal
        Get
            Return _totalDiamondStnWgt
        End Get
        Set(value As Decimal)
            SetProperty(_totalDiamondStnWgt, value, NameOf(TotalDiamondStnWgt))
        End Set
    End Property

    Private _totalColourStnWgt As Decimal = 0D
    Public Property TotalColourStnWgt As Decimal
        Get
            Return _totalColourStnWgt
        End Get
        Set(value As Decimal)
            SetProperty(_totalColourStnWgt, value, NameOf(TotalColourStnWgt))
        End Set
    End Property

    ''' <summary>
    ''' Sum of diamond and colour-stone carats, rounded to three places; the grams total below is
    ''' this value times 0.2.
    ''' </summary>
    Private _totalStoneWgtCts As Decimal = 0D
    Public Property TotalStoneWgtCts As Decimal
        Get
            Return _totalStoneWgtCts
        End Get
        Set(value As Decimal)
            SetProperty(_totalStoneWgtCts, value, NameOf(TotalStoneWgtCts))
        End Set
    End Property

    Private _totalStoneWgtGrams As Decimal = 0D
    Public Property TotalStoneWgtGrams As Decimal
        Get
            Return _totalStoneWgtGrams
        End Get
        Set(value As Decimal)
            SetProperty(_totalStoneWgtGrams, value, NameOf(TotalStoneWgtGrams))
        End Set
    End Property

    Private _gridTotalSummary As String = "Total: 0.000 [0]"
    ''' <summary>
    ''' Rewritten by each recalculation as total carats to three places plus the grid's row count,
    ''' empty rows included.
    ''' </summary>
    Public Property GridTotalSummary As String
        Get
            Return _gridTotalSummary
        End Get
        Set(value As String)
            SetProperty(_gridTotalSummary, value, NameOf(GridTotalSummary))
        End Set
    End Property

    ' ==========================================
    ' 5. IMAGE & LARGE ASSET UPLOAD STATES
    ' ==========================================
    Private _originalImageSource As System.Windows.Media.Imaging.BitmapImage
    ''' <summary>
    ''' Setting the design image also raises HasOriginalImage and DesignImages, which both read this
    ''' field.
    ''' </summary>
    Public Property OriginalImageSource As System.Windows.Media.Imaging.BitmapImage
        Get
            Return _originalImageSource
        End Get
        Set(value As System.Windows.Media.Imaging.BitmapImage)
            If SetProperty(_originalImageSource, value, NameOf(OriginalImageSource)) Then
                OnPropertyChanged(NameOf(HasOriginalImage))
                OnPropertyChanged(NameOf(DesignImages))
            End If
        End Set
    End Property

    Private _originalImageBase64 As String = ""
    ''' <summary>
    ''' Bytes that are saved as the design's ImageBase64. They are held apart from the preview
    ''' source because edit load fills this from the stored record while the preview comes from the
    ''' stored thumbnail.
    ''' </summary>
    Public Property OriginalImageBase64 As String
        Get
            Return _originalImageBase64
        End Get
        Set(value As String)
            SetProperty(_originalImageBase64, value, NameOf(OriginalImageBase64))
        End Set
    End Property

    Private _originalImageFileName As String = ""
    Public Property OriginalImageFileName As String
        Get
            Return _originalImageFileName
        End Get
        Set(value As String)
            SetProperty(_originalImageFileName, value, NameOf(OriginalImageFileName))
        End Set
    End Property

    Public ReadOnly Property HasOriginalImage As Boolean
        Get
            Return _originalImageSource IsNot Nothing
        End Get
    End Property

    ' The sketch previews: the design's own image, and its rendered thumbnail.
    Public ReadOnly Property DesignImages As List(Of System.Windows.Media.Imaging.BitmapImage)
        Get
            ' Builds a new list on every read, holding either the one design image or nothing.
            ' Bindings see a change only when the OriginalImageSource setter raises DesignImages.
            Return If(HasOriginalImage, New List(Of System.Windows.Media.Imaging.BitmapImage) From {_originalImageSource}, New List(Of System.Windows.Media.Imaging.BitmapImage))
        End Get
    End Property

    Public ReadOnly Property RenderedDesignImages As List(Of System.Windows.Media.Imaging.BitmapImage)
        Get
            ' Same pattern for the thumbnail, re-raised by the ThumbnailSource setter.
            Return If(HasThumbnail, New List(Of System.Windows.Media.Imaging.BitmapImage) From {_thumbnailSource}, New List(Of System.Windows.Media.Imaging.BitmapImage))
        End Get
    End Property

    ' 3D STL State
    Private _stlFileName As String = ""
    ''' <summary>
    ''' Name and content together decide HasStlFile, so each of their setters re-raises it.
    ''' </summary>
    Public Property StlFileName As String
        Get
            Return _stlFileName
        End Get
        Set(value As String)
            If SetProperty(_stlFileName, value, NameOf(StlFileName)) Then
                OnPropertyChanged(NameOf(HasStlFile))
            End If
        End Set
    End Property

    Private _stlFileSize As Long = 0
    ''' <summary>
    ''' Re-raises the formatted size that the asset list and the save summary show.
    ''' </summary>
    Public Property StlFileSize As Long
        Get
            Return _stlFileSize
        End Get
        Set(value As Long)
            If SetProperty(_stlFileSize, value, NameOf(StlFileSize)) Then
                OnPropertyChanged(NameOf(StlFileSizeFormatted))
            End If
        End Set
    End Property

    Public ReadOnly Property StlFileSizeFormatted As String
        Get
            Return FormatFileSize(_stlFileSize)
        End Get
    End Property

    Private _stlFileBase64 As String = ""
    ''' <summary>
    ''' STL content kept for saving, export, thumbnail regeneration, angle capture, GIF export and
    ''' try-on. Each of those decodes it again from base64 when it runs.
    ''' </summary>
    Public Property StlFileBase64 As String
        Get
            Return _stlFileBase64
        End Get
        Set(value As String)
            If SetProperty(_stlFileBase64, value, NameOf(StlFileBase64)) Then
                OnPropertyChanged(NameOf(HasStlFile))
            End If
        End Set
    End Property

    ' File statistics display
    Private _stlStatsText As String = ""
    Public Property StlStatsText As String
        Get
            Return _stlStatsText
        End Get
        Set(value As String)
            SetProperty(_stlStatsText, value, NameOf(StlStatsText))
        End Set
    End Property

    Public ReadOnly Property HasStlFile As Boolean
        Get
            ' True with a live model, or with both a file name and content. For example, after
            ' edit load the model is Nothing but name and content are set, so the second clause
            ' makes it True.
            Return _active3dModel IsNot Nothing OrElse (Not String.IsNullOrWhiteSpace(_stlFileName) AndAlso Not String.IsNullOrWhiteSpace(_stlFileBase64))
        End Get
    End Property

    ' Technical Chart file (PDF or image)
    Private _techChartFileName As String = ""
    Public Property TechChartFileName As String
        Get
            Return _techChartFileName
        End Get
        Set(value As String)
            If SetProperty(_techChartFileName, value, NameOf(TechChartFileName)) Then
                OnPropertyChanged(NameOf(HasTechChart))
            End If
        End Set
    End Property

    Private _techChartFileType As String = ""
    Public Property TechChartFileType As String
        Get
            Return _techChartFileType
        End Get
        Set(value As String)
            If SetProperty(_techChartFileType, value, NameOf(TechChartFileType)) Then
                OnPropertyChanged(NameOf(IsTechChartPdf))
            End If
        End Set
    End Property

    Private _techChartFileSize As Long = 0
    Public Property TechChartFileSize As Long
        Get
            Return _techChartFileSize
        End Get
        Set(value As Long)
            If SetProperty(_techChartFileSize, value, NameOf(TechChartFileSize)) Then
                OnPropertyChanged(NameOf(TechChartFileSizeFormatted))
            End If
        End Set
    End Property

    Public ReadOnly Property TechChartFileSizeFormatted As String
        Get
            Return FormatFileSize(_techChartFileSize)
        End Get
    End Property

    Private _techChartBase64 As String = ""
    Public Property TechChartBase64 As String
        Get
            Return _techChartBase64
        End Get
        Set(value As String)
            If SetProperty(_techChartBase64, value, NameOf(TechChartBase64)) Then
                OnPropertyChanged(NameOf(HasTechChart))
            End If
        End Set
    End Property
    Private _techChartImageSource As System.Windows.Media.Imaging.BitmapImage
    ''' <summary>
    ''' Preview of an image chart or an STL blueprint. It is Nothing for a PDF and after edit load,
    ''' and it is never saved.
    ''' </summary>
    Public Property TechChartImageSource As System.Windows.Media.Imaging.BitmapImage
        Get
            Return _techChartImageSource
        End Get
        Set(value As System.Windows.Media.Imaging.BitmapImage)
            SetProperty(_techChartImageSource, value, NameOf(TechChartImageSource))
        End Set
    End Property

    Public ReadOnly Property HasTechChart As Boolean
        Get
            ' A chart counts only when both its name and its content are present.
            Return Not String.IsNullOrWhiteSpace(_techChartFileName) AndAlso Not String.IsNullOrWhiteSpace(_techChartBase64)
        End Get
    End Property

    Public ReadOnly Property IsTechChartPdf As Boolean
        Get
            ' Compares the type case-insensitively with "PDF"; an empty type gives False.
            Return _techChartFileType.ToUpper() = "PDF"
        End Get
    End Property

    ' ==========================================
    ' 6. ERP THUMBNAIL
    ' ==========================================
    Private _thumbnailSource As System.Windows.Media.Imaging.BitmapImage
    ''' <summary>
    ''' Primary thumbnail saved with the design through ThumbnailBase64. Setting it raises
    ''' HasThumbnail and RenderedDesignImages.
    ''' </summary>
    Public Property ThumbnailSource As System.Windows.Media.Imaging.BitmapImage
        Get
            Return _thumbnailSource
        End Get
        Set(value As System.Windows.Media.Imaging.BitmapImage)
            If SetProperty(_thumbnailSource, value, NameOf(ThumbnailSource)) Then
                OnPropertyChanged(NameOf(HasThumbnail))
                OnPropertyChanged(NameOf(RenderedDesignImages))
            End If
        End Set
    End Property

    Private _thumbnailBase64 As String = ""
    ''' <summary>
    ''' Value that is actually saved. Each path that sets ThumbnailSource also sets this, so the two
    ''' stay paired.
    ''' </summary>
    Public Property ThumbnailBase64 As String
        Get
            Return _thumbnailBase64
        End Get
        Set(value As String)
            SetProperty(_thumbnailBase64, value, NameOf(ThumbnailBase64))
        End Set
    End Property

    Private _thumbnailAngle1Source As System.Windows.Media.Imaging.BitmapImage
    ''' <summary>
    ''' The four angle slots each hold a source, a base64 string and a title. The base64 companions
    ''' are plain auto-properties and raise no change notification.
    ''' </summary>
    Public Property ThumbnailAngle1Source As System.Windows.Media.Imaging.BitmapImage
        Get
            Return _thumbnailAngle1Source
        End Get
        Set(value As System.Windows.Media.Imaging.BitmapImage)
            SetProperty(_thumbnailAngle1Source, value, NameOf(ThumbnailAngle1Source))
        End Set
    End Property
    Public Property ThumbnailAngle1Base64 As String = ""

    Private _thumbnailAngle2Source As System.Windows.Media.Imaging.BitmapImage
    Public Property ThumbnailAngle2Source As System.Windows.Media.Imaging.BitmapImage
        Get
            Return _thumbnailAngle2Source
        End Get
        Set(value As System.Windows.Media.Imaging.BitmapImage)
            SetProperty(_thumbnailAngle2Source, value, NameOf(ThumbnailAngle2Source))
        End Set
    End Property
    Public Property ThumbnailAngle2Base64 As String = ""

    Private _thumbnailAngle3Source As System.Windows.Media.Imaging.BitmapImage
    Public Property ThumbnailAngle3Source As System.Windows.Media.Imaging.BitmapImage
        Get
            Return _thumbnailAngle3Source
        End Get
        Set(value As System.Windows.Media.Imaging.BitmapImage)
            SetProperty(_thumbnailAngle3Source, value, NameOf(ThumbnailAngle3Source))
        End Set
    End Property
    Public Property ThumbnailAngle3Base64 As String = ""

    Private _thumbnailAngle4Source As System.Windows.Media.Imaging.BitmapImage
    Public Property ThumbnailAngle4Source As System.Windows.Media.Imaging.BitmapImage
        Get
            Return _thumbnailAngle4Source
        End Get
        Set(value As System.Windows.Media.Imaging.BitmapImage)
            SetProperty(_thumbnailAngle4Source, value, NameOf(ThumbnailAngle4Source))
        End Set
    End Property
    Public Property ThumbnailAngle4Base64 As String = ""

    ''' <summary>
    ''' Default slot titles. ExecuteBrowseStl and ExecuteRegenerateThumbnail restore them, and
    ''' CaptureAngleToThumbnail replaces the title of the slot it fills.
    ''' </summary>
    Private _thumbnailAngle1Title As String = "1. 3/4 Isometric Hero View"
    Public Property ThumbnailAngle1Title As String
        Get
            Return _thumbnailAngle1Title
        End Get
        Set(value As String)
            SetProperty(_thumbnailAngle1Title, value, NameOf(ThumbnailAngle1Title))
        End Set
    End Property

    Private _thumbnailAngle2Title As String = "2. Front Profile (0°)"
    Public Property ThumbnailAngle2Title As String
        Get
            Return _thumbnailAngle2Title
        End Get
        Set(value As String)
            SetProperty(_thumbnailAngle2Title, value, NameOf(ThumbnailAngle2Title))
        End Set
    End Property

    Private _thumbnailAngle3Title As String = "3. Side Shank Profile (90°)"
    Public Property ThumbnailAngle3Title As String
        Get
            Return _thumbnailAngle3Title
        End Get
        Set(value As String)
            SetProperty(_thumbnailAngle3Title, value, NameOf(ThumbnailAngle3Title))
        End Set
    End Property

    Private _thumbnailAngle4Title As String = "4. Top Crown Setting (90°)"
    Public Property ThumbnailAngle4Title As String
        Get
            Return _thumbnailAngle4Title
        End Get
        Set(value As String)
            SetProperty(_thumbnailAngle4Title, value, NameOf(ThumbnailAngle4Title))
        End Set
    End Property

    Private _nextCaptureThumbnailSlot As Integer = 1
    ''' <summary>
    ''' Slot the next capture goes to. CaptureAngleToThumbnail cycles it from 1 to 4, and an STL
    ''' load or regeneration resets it to 1. Each change re-raises the button text, so a value of 3
    ''' shows "Add to Thumbnail (#3)".
    ''' </summary>
    Public Property NextCaptureThumbnailSlot As Integer
        Get
            Return _nextCaptureThumbnailSlot
        End Get
        Set(value As Integer)
            If SetProperty(_nextCaptureThumbnailSlot, value, NameOf(NextCaptureThumbnailSlot)) Then
                OnPropertyChanged(NameOf(AddToThumbnailButtonText))
            End If
        End Set
    End Property

    Public ReadOnly Property AddToThumbnailButtonText As String
        Get
            Return $"Add to Thumbnail (#{_nextCaptureThumbnailSlot})"
        End Get
    End Property

    Private _selectedThumbnailAngleIndex As Integer = 1
    ''' <summary>
    ''' Slot shown as selected. Selection, capture and STL processing set it, but only selection and
    ''' capture also copy that slot into the primary thumbnail.
    ''' </summary>
    Public Property SelectedThumbnailAngleIndex As Integer
        Get
            Return _selectedThumbnailAngleIndex
        End Get
        Set(value As Integer)
            SetProperty(_selectedThumbnailAngleIndex, value, NameOf(SelectedThumbnailAngleIndex))
        End Set
    End Property

    Public ReadOnly Property HasThumbnail As Boolean
        Get
            Return _thumbnailSource IsNot Nothing
        End Get
    End Property

    ' ==========================================
    ' 6.1 VIRTUAL TRY-ON: WEARING POSITIONS & MODELS
    ' ==========================================
    Public Property WearingPositionsList As New ObservableCollection(Of String)

    Private _selectedWearingPosition As String = "Ring → Finger"
    ''' <summary>
    ''' Each change applies that position's preset fit and background, then renders once. The field
    ''' starts on the ring entry, but its preset is applied only when the selection changes or the
    ''' fit is reset.
    ''' </summary>
    Public Property SelectedWearingPosition As String
        Get
            Return _selectedWearingPosition
        End Get
        Set(value As String)
            If SetProperty(_selectedWearingPosition, value, NameOf(SelectedWearingPosition)) Then
                ApplyWearingPositionDefaults(value, True)
            End If
        End Set
    End Property

    Private _useGeneratedTryOnModel As Boolean = True
    ''' <summary>
    ''' IsCustomTryOnModel is its negation and is raised alongside it.
    ''' </summary>
    Public Property UseGeneratedTryOnModel As Boolean
        Get
            Return _useGeneratedTryOnModel
        End Get
        Set(value As Boolean)
            If SetProperty(_useGeneratedTryOnModel, value, NameOf(UseGeneratedTryOnModel)) Then
                OnPropertyChanged(NameOf(IsCustomTryOnModel))
            End If
        End Set
    End Property

    Public ReadOnly Property IsCustomTryOnModel As Boolean
        Get
            Return Not _useGeneratedTryOnModel
        End Get
    End Property

    Private _tryOnModelPhotoSource As System.Windows.Media.Imaging.BitmapImage
    ''' <summary>
    ''' Background that is actually composited. CustomTryOnModelSource keeps the user's own photo
    ''' separately, so switching back to the generated model does not lose it.
    ''' </summary>
    Public Property TryOnModelPhotoSource As System.Windows.Media.Imaging.BitmapImage
        Get
            Return _tryOnModelPhotoSource
        End Get
        Set(value As System.Windows.Media.Imaging.BitmapImage)
            SetProperty(_tryOnModelPhotoSource, value, NameOf(TryOnModelPhotoSource))
        End Set
    End Property

    Private _customTryOnModelSource As System.Windows.Media.Imaging.BitmapImage
    Public Property CustomTryOnModelSource As System.Windows.Media.Imaging.BitmapImage
        Get
            Return _customTryOnModelSource
        End Get
        Set(value As System.Windows.Media.Imaging.BitmapImage)
            SetProperty(_customTryOnModelSource, value, NameOf(CustomTryOnModelSource))
        End Set
    End Property

    Private _tryOnDimensionsText As String = "No 3D STL Loaded (Upload STL for exact mm calibration)"
    ''' <summary>
    ''' Set from the STL's measured size and estimated weights by ExecuteBrowseStl, and restored to
    ''' this text by reset.
    ''' </summary>
    Public Property TryOnDimensionsText As String
        Get
            Return _tryOnDimensionsText
        End Get
        Set(value As String)
            SetProperty(_tryOnDimensionsText, value, NameOf(TryOnDimensionsText))
        End Set
    End Property

    ' ==========================================
    ' 6.2 VIRTUAL TRY-ON DRAG & SCALE SLIDERS (Do NOT affect main jewellery image)
    ' ==========================================
    Private _suppressTryOnAutoRender As Boolean = False

    Private _tryOnPosX As Double = 48.5D
    ''' <summary>
    ''' _suppressTryOnAutoRender, above, is raised by ApplyWearingPositionDefaults so that its seven
    ''' writes do not each render. Position is rounded to one decimal, so a slider move from 48.5 to
    ''' 48.53 rounds back to 48.5, counts as no change and triggers no render.
    ''' </summary>
    Public Property TryOnPosX As Double
        Get
            Return _tryOnPosX
        End Get
        Set(value As Double)
            If SetProperty(_tryOnPosX, Math.Round(value, 1), NameOf(TryOnPosX)) Then
                If Not _suppressTryOnAutoRender Then ExecuteRenderTryOn(Nothing)
            End If
        End Set
    End Property

    Private _tryOnPosY As Double = 54.5D
    Public Property TryOnPosY As Double
        Get
            Return _tryOnPosY
        End Get
        Set(value As Double)
            If SetProperty(_tryOnPosY, Math.Round(value, 1), NameOf(TryOnPosY)) Then
                If Not _suppressTryOnAutoRender Then ExecuteRenderTryOn(Nothing)
            End If
        End Set
    End Property

    Private _tryOnScale As Double = 24.0D
    ''' <summary>
    ''' Scale is rounded and then clamped to the range 8 to 120: 150 becomes 120 and 7.96 becomes
    ''' 8.0.
    ''' </summary>
    Public Property TryOnScale As Double
        Get
            Return _tryOnScale
        End Get
        Set(value As Double)
            Dim newScale = Math.Max(8.0D, Math.Min(120.0D, Math.Round(value, 1)))
            If SetProperty(_tryOnScale, newScale, NameOf(TryOnScale)) Then
                If Not _suppressTryOnAutoRender Then ExecuteRenderTryOn(Nothing)
            End If
        End Set
    End Property

    Private _tryOnRotX As Double = 28.0D
    ''' <summary>
    ''' The X and Y tilts are baked into the cached 3D render, so a change clears the cache before
    ''' re-rendering. While suppressed, this setter leaves the cache alone because
    ''' ApplyWearingPositionDefaults clears it itself.
    ''' </summary>
    Public Property TryOnRotX As Double
        Get
            Return _tryOnRotX
        End Get
        Set(value As Double)
            If SetProperty(_tryOnRotX, Math.Round(value, 0), NameOf(TryOnRotX)) AndAlso Not _suppressTryOnAutoRender Then
                ' Invalidate 3D jewellery render cache since angle changed
                _cachedTryOnJewelleryRender = Nothing
                ExecuteRenderTryOn(Nothing)
            End If
        End Set
    End Property

    Private _tryOnRotY As Double = 18.0D
    Public Property TryOnRotY As Double
        Get
            Return _tryOnRotY
        End Get
        Set(value As Double)
            If SetProperty(_tryOnRotY, Math.Round(value, 0), NameOf(TryOnRotY)) AndAlso Not _suppressTryOnAutoRender Then
                ' Invalidate 3D jewellery render cache since angle changed
                _cachedTryOnJewelleryRender = Nothing
                ExecuteRenderTryOn(Nothing)
            End If
        End Set
    End Property

    Private _tryOnRotZ As Double = -38.0D
    ''' <summary>
    ''' Z does not clear the cache. The cached render is taken at zero Z, and this angle is handed
    ''' to the composite as a flat rotation, so only the cheap compositing runs again.
    ''' </summary>
    Public Property TryOnRotZ As Double
        Get
            Return _tryOnRotZ
        End Get
        Set(value As Double)
            If SetProperty(_tryOnRotZ, Math.Round(value, 0), NameOf(TryOnRotZ)) Then
                If Not _suppressTryOnAutoRender Then ExecuteRenderTryOn(Nothing)
            End If
        End Set
    End Property

    Private _tryOnContactDepth As Double = 78.0D
    ''' <summary>
    ''' Rounded to whole numbers and passed straight to the composite.
    ''' </summary>
    Public Property TryOnContactDepth As Double
        Get
            Return _tryOnContactDepth
        End Get
        Set(value As Double)
            If SetProperty(_tryOnContactDepth, Math.Round(value, 0), NameOf(TryOnContactDepth)) Then
                If Not _suppressTryOnAutoRender Then ExecuteRenderTryOn(Nothing)
            End If
        End Set
    End Property

    ' Silent updates from drag loop (No UI debounce/rerenders)
    Public Sub SetTryOnPositionSilent(posX As Double, posY As Double)
        ' Writes the fields directly so the setters' render calls are skipped during a drag, while
        ' bound controls still get notified. No composite is made here, so the try-on image stays
        ' as last rendered until ExecuteRenderTryOn runs.
        _tryOnPosX = Math.Round(posX, 1)
        _tryOnPosY = Math.Round(posY, 1)
        OnPropertyChanged(NameOf(TryOnPosX))
        OnPropertyChanged(NameOf(TryOnPosY))
    End Sub

    ''' <summary>
    ''' Applies the same rounding and 8 to 120 clamp as the TryOnScale setter, without rendering.
    ''' </summary>
    Public Sub SetTryOnScaleSilent(scaleVal As Double)
        _tryOnScale = Math.Max(8.0D, Math.Min(120.0D, Math.Round(scaleVal, 1)))
        OnPropertyChanged(NameOf(TryOnScale))
    End Sub

    ''' <summary>
    ''' Rounds each angle to whole degrees. The cache is cleared only when X or Y actually differ,
    ''' since Z is applied as a flat rotation. Nothing is rendered here.
    ''' </summary>
    Public Sub SyncTryOnAnglesFromViewport(rotX As Double, rotY As Double, rotZ As Double)
        Dim rx As Double = Math.Round(rotX, 0)
        Dim ry As Double = Math.Round(rotY, 0)
        Dim rz As Double = Math.Round(rotZ, 0)
        If Me._tryOnRotX <> rx OrElse Me._tryOnRotY <> ry Then
            Me._cachedTryOnJewelleryRender = Nothing
        End If
        Me._tryOnRotX = rx
        Me._tryOnRotY = ry
        Me._tryOnRotZ = rz
        OnPropertyChanged(NameOf(TryOnRotX))
        OnPropertyChanged(NameOf(TryOnRotY))
        OnPropertyChanged(NameOf(TryOnRotZ))
    End Sub

    ' Post-color-grading photorealistic instagram/magazine image (0% wastage)
    Private _tryOnFinalImageSource As System.Windows.Media.Imaging.BitmapImage
    ''' <summary>
    ''' Final composite; setting it raises HasTryOnImage.
    ''' </summary>
    Public Property TryOnFinalImageSource As System.Windows.Media.Imaging.BitmapImage
        Get
            Return _tryOnFinalImageSource
        End Get
        Set(value As System.Windows.Media.Imaging.BitmapImage)
            If SetProperty(_tryOnFinalImageSource, value, NameOf(TryOnFinalImageSource)) Then
                OnPropertyChanged(NameOf(HasTryOnImage))
            End If
        End Set
    End Property

    Private _tryOnFinalImageBase64 As String = ""
    Public Property TryOnFinalImageBase64 As String
        Get
            Return _tryOnFinalImageBase64
        End Get
        Set(value As String)
            SetProperty(_tryOnFinalImageBase64, value, NameOf(TryOnFinalImageBase64))
        End Set
    End Property

    Public ReadOnly Property HasTryOnImage As Boolean
        Get
            Return _tryOnFinalImageSource IsNot Nothing
        End Get
    End Property

    Private _selectedAssetTabIndex As Integer = 0
    ''' <summary>
    ''' Index 0 is the original-image tab; uploads and the try-on apply switch back to it.
    ''' </summary>
    Public Property SelectedAssetTabIndex As Integer
        Get
            Return _selectedAssetTabIndex
        End Get
        Set(value As Integer)
            SetProperty(_selectedAssetTabIndex, value, NameOf(SelectedAssetTabIndex))
        End Set
    End Property

    Private _designCode As String = ""
    ''' <summary>
    ''' Normally rebuilt by UpdateDesignCodeFromItemAndCategory. Edit load overwrites it with the
    ''' stored code, and a save overwrites it with the code the service returns.
    ''' </summary>
    Public Property DesignCode As String
        Get
            Return _designCode
        End Get
        Set(value As String)
            SetProperty(_designCode, value, NameOf(DesignCode))
        End Set
    End Property

    Private _qrId As String = ""
    ''' <summary>
    ''' Comes from GetNextDesignCode for a new design, from the stored record in edit mode, and from
    ''' the save result after saving.
    ''' </summary>
    Public Property QrId As String
        Get
            Return _qrId
        End Get
        Set(value As String)
            SetProperty(_qrId, value, NameOf(QrId))
        End Set
    End Property

    ' ==========================================
    ' 7. APPROVED DESIGN SPECIFICATIONS
    ' ==========================================
    ' Shown for a saved design (IsEditMode). Metal and karat are the design's own metal and carat
    ' purity; the karats offered are the purity master's for that metal.
    Private _metal As String = "GOLD"
    ''' <summary>
    ''' KaratsList reads _metal, so it is re-raised here; CaratPurity is not checked against the new
    ''' list.
    ''' </summary>
    Public Property Metal As String
        Get
            Return _metal
        End Get
        Set(value As String)
            If SetProperty(_metal, value, NameOf(Metal)) Then OnPropertyChanged(NameOf(KaratsList))
        End Set
    End Property

    Private _caratPurity As String = "18K"
    Public Property CaratPurity As String
        Get
            Return _caratPurity
        End Get
        Set(value As String)
            SetProperty(_caratPurity, value, NameOf(CaratPurity))
        End Set
    End Property

    Public ReadOnly Property KaratsList As List(Of String)
        Get
            ' Returns a fresh list from DataCache on every read.
            Return DataCache.GetPuritiesByMetal(_metal)
        End Get
    End Property

    ' Pieces of the design's diamond and colour-stone rows.
    Public ReadOnly Property DiamondPcs As Integer
        Get
            ' Computed from the grid on every read. RecalculateTotalsAndNetWt raises both piece
            ' counts after each change.
            Return Stones.Where(Function(s) Not s.IsColorStone).Sum(Function(s) s.StoneNos)
        End Get
    End Property

    Public ReadOnly Property ColorstonePcs As Integer
        Get
            Return Stones.Where(Function(s) s.IsColorStone).Sum(Function(s) s.StoneNos)
        End Get
    End Property

    ' The program knows no branch city, so the karat row takes its Kolkata-or-unknown form (colour
    ' box), never the Surat one (purity box).
    Public ReadOnly Property IsKolkataOrUnknown As Boolean = True
    Public ReadOnly Property IsSurat As Boolean = False

    ' Figures nothing in the program keeps or computes: each holds what is typed, and is not saved.
    Public Property JobImpression As String = ""
    Public Property JobCode As String = ""
    Public Property KtColor As String = ""
    Public Property KtPurity As String = ""
    Public Property MetalMCT As String = ""
    Public Property MetalWstg As String = ""
    Public Property MetalIGST As String = ""
    Public Property MetalCGST As String = ""
    Public Property MetalSGST As String = ""
    Public Property DiamondQuality As String = ""
    Public Property DiamondWt As String = ""
    Public Property DiamondF6 As String = ""
    Public Property DiamondF5 As String = ""
    Public Property DiamondRate As String = ""
    Public Property DiamondGst As String = ""
    Public Property ColorstoneQuality As String = ""
    Public Property ColorstoneWt As String = ""
    Public Property ColorstoneF6 As String = ""
    Public Property ColorstoneF5 As String = ""
    Public Property ColorstoneRate As String = ""
    Public Property ColorstoneGst As String = ""
    Public Property OthersName As String = ""
    Public Property OthersPcs As String = ""
    Public Property OthersWt As String = ""
    Public Property OthersF6 As String = ""
    Public Property OthersF5 As String = ""
    Public Property OthersRate As String = ""
    Public Property Gst As String = ""

    ' ==========================================
    ' 8. MESSAGES & STATUSES
    ' ==========================================
    Private _statusMessage As String = ""
    Public Property StatusMessage As String
        Get
            Return _statusMessage
        End Get
        Set(value As String)
            SetProperty(_statusMessage, value, NameOf(StatusMessage))
        End Set
    End Property

    Private _isSuccessMessage As Boolean = False
    ''' <summary>
    ''' Set next to most status messages: True after success, False after an error.
    ''' </summary>
    Public Property IsSuccessMessage As Boolean
        Get
            Return _isSuccessMessage
        End Get
        Set(value As Boolean)
            SetProperty(_isSuccessMessage, value, NameOf(IsSuccessMessage))
        End Set
    End Property

    Private _isBusy As Boolean = False
    ''' <summary>
    ''' Long operations set it True and clear it in a Finally, so a failure never leaves the screen
    ''' busy.
    ''' </summary>
    Public Property IsBusy As Boolean
        Get
            Return _isBusy
        End Get
        Set(value As Boolean)
            SetProperty(_isBusy, value, NameOf(IsBusy))
        End Set
    End Property

    ' ==========================================
    ' 9. COMMANDS
    ' ==========================================
    Public Property AddStoneCommand As RelayCommand
    Public Property RemoveStoneCommand As RelayCommand
    Public Property SaveDesignCommand As RelayCommand
    Public Property ResetFormCommand As RelayCommand
    Public Property BrowseOriginalImageCommand As RelayCommand
    Public Property ClearOriginalImageCommand As RelayCommand
    Public Property BrowseStlCommand As RelayCommand
    Public Property ExportStlCommand As RelayCommand
    Public Property ClearStlCommand As RelayCommand
    Public Property BrowseTechChartCommand As RelayCommand
    Public Property OpenTechChartCommand As RelayCommand
    Public Property ClearTechChartCommand As RelayCommand
    Public Property BrowseCustomThumbnailCommand As RelayCommand
    Public Property RegenerateThumbnailCommand As RelayCommand
    Public Property ClearThumbnailCommand As RelayCommand
    Public Property SelectThumbnailAngleCommand As RelayCommand
    Public Property ExportRotatingGifCommand As RelayCommand

    ' Virtual Try-On Commands
    Public Property SelectWearingPositionCommand As RelayCommand
    Public Property UseGeneratedModelCommand As RelayCommand
    Public Property BrowseTryOnModelPhotoCommand As RelayCommand
    Public Property ResetTryOnFitCommand As RelayCommand
    Public Property RenderTryOnCommand As RelayCommand
    Public Property ApplyTryOnAsMainImageCommand As RelayCommand
    Public Property ExportTryOnImageCommand As RelayCommand
    Public Property OpenEnquirySidebarCommand As RelayCommand

    ''' <summary>
    ''' Binds each command to its handler. The constructor runs this before any data loads.
    ''' </summary>
    Private Sub InitializeCommands()
        AddStoneCommand = New RelayCommand(AddressOf ExecuteAddStone)
        RemoveStoneCommand = New RelayCommand(AddressOf ExecuteRemoveStone)
        SaveDesignCommand = New RelayCommand(AddressOf ExecuteSaveDesign)
        ResetFormCommand = New RelayCommand(AddressOf ExecuteResetForm)
        BrowseOriginalImageCommand = New RelayCommand(AddressOf ExecuteBrowseOriginalImage)
        ClearOriginalImageCommand = New RelayCommand(AddressOf ExecuteClearOriginalImage)
        BrowseStlCommand = New RelayCommand(AddressOf ExecuteBrowseStl)
        ExportStlCommand = New RelayCommand(AddressOf ExecuteExportStl)
        ClearStlCommand = New RelayCommand(AddressOf ExecuteClearStl)
        BrowseTechChartCommand = New RelayCommand(AddressOf ExecuteBrowseTechChart)
        OpenTechChartCommand = New RelayCommand(AddressOf ExecuteOpenTechChart)
        ClearTechChartCommand = New RelayCommand(AddressOf ExecuteClearTechChart)
        BrowseCustomThumbnailCommand = New RelayCommand(AddressOf ExecuteBrowseCustomThumbnail)
        RegenerateThumbnailCommand = New RelayCommand(AddressOf ExecuteRegenerateThumbnail)
        ClearThumbnailCommand = New RelayCommand(AddressOf ExecuteClearThumbnail)
        SelectThumbnailAngleCommand = New RelayCommand(AddressOf ExecuteSelectThumbnailAngle)
        ExportRotatingGifCommand = New RelayCommand(AddressOf ExecuteExportRotatingGif)

        ' Virtual Try-On
        SelectWearingPositionCommand = New RelayCommand(AddressOf ExecuteSelectWearingPosition)
        UseGeneratedModelCommand = New RelayCommand(AddressOf ExecuteUseGeneratedModel)
        BrowseTryOnModelPhotoCommand = New RelayCommand(AddressOf ExecuteBrowseTryOnModelPhoto)
        ResetTryOnFitCommand = New RelayCommand(AddressOf ExecuteResetTryOnFit)
        RenderTryOnCommand = New RelayCommand(AddressOf ExecuteRenderTryOn)
        ApplyTryOnAsMainImageCommand = New RelayCommand(AddressOf ExecuteApplyTryOnAsMainImage)
        ExportTryOnImageCommand = New RelayCommand(AddressOf ExecuteExportTryOnImage)

        ' The handler takes the clicked design as its parameter or falls back to the selected
        ' history row.
        EditHistoryDesignCommand = New RelayCommand(AddressOf ExecuteEditHistoryDesign)
        ' Nothing in the program keeps enquiries, so the Enquires button can only say so.
        OpenEnquirySidebarCommand = New RelayCommand(Sub() StatusMessage = "No enquiries: the program keeps none.")
    End Sub

    ' ==========================================
    ' CONSTRUCTOR
    ' ==========================================
    Public Sub New()
        ' Initialize Wearing Positions collection
        WearingPositionsList.Add("Ring → Finger")
        ' These texts are matched by keyword in ApplyWearingPositionDefaults (NECK; BANGLE or
        ' WRIST; EAR; anything else is the ring) and by exact text in SyncWearingPositionFromItem.
        ' Renaming an entry therefore changes which preset it gets.
        WearingPositionsList.Add("Necklace → Neck")
        WearingPositionsList.Add("Bangle → Wrist")
        WearingPositionsList.Add("Earrings → Ear")

        ' Order matters. Commands exist before the lookups load, and LoadLookupsAndNextCodes sets
        ' DesignCode and the totals before EnsureInitialRow adds the first grid row.
        InitializeCommands()
        LoadLookupsAndNextCodes()
        EnsureInitialRow()
    End Sub

    ''' <summary>
    ''' Refills every lookup, fetches the next code and history, then recalculates totals. An
    ''' exception at any step skips the remaining steps and shows the error in the status.
    ''' </summary>
    Public Sub LoadLookupsAndNextCodes()
        Try
            IsBusy = True

            ' Load Items from cache (fresh from DB or central DataCache)
            ItemsList.Clear()
            ' Takes trimmed ItemName values and skips blanks and duplicates. If the column is
            ' missing, every row is skipped and the service fallback below runs.
            If (DataCache.ItemsTable IsNot Nothing) Then
                If DataCache.ItemsTable.Rows.Count > 0 Then
                    For Each row As DataRow In DataCache.ItemsTable.Rows
                        If (DataCache.ItemsTable.Columns.Contains("ItemName")) AndAlso (Not IsDBNull(row("ItemName"))) Then
                            Dim iName = row("ItemName").ToString().Trim()
                            If Not String.IsNullOrWhiteSpace(iName) AndAlso Not ItemsList.Contains(iName) Then
                                ItemsList.Add(iName)
                            End If
                        End If
                    Next
                End If
            End If

            ' Fallback to service dictionary if local cache is empty
            If ItemsList.Count = 0 Then
                ' Runs only when the cache gave nothing. Names are trimmed before the duplicate
                ' check.
                For Each iName In _service.GetMfgItems()
                    If Not String.IsNullOrWhiteSpace(iName) AndAlso Not ItemsList.Contains(iName.Trim()) Then
                        ItemsList.Add(iName.Trim())
                    End If
                Next
            End If

            ' Load Categories from cache
            CategoriesList.Clear()
            If (DataCache.CategoriesTable IsNot Nothing) Then
                If DataCache.CategoriesTable.Rows.Count > 0 Then
                    For Each row As DataRow In DataCache.CategoriesTable.Rows
                        If (DataCache.CategoriesTable.Columns.Contains("CategoryName")) AndAlso (Not IsDBNull(row("CategoryName"))) Then
                            Dim cName = row("CategoryName").ToString().Trim()
                            If Not String.IsNullOrWhiteSpace(cName) AndAlso Not CategoriesList.Contains(cName) Then
                                CategoriesList.Add(cName)
                            End If
                        End If
                    Next
                End If
            End If

            ' Fallback to service categories dictionary
            If CategoriesList.Count = 0 Then
                For Each cName In _service.GetMfgCategories()
                    If Not String.IsNullOrWhiteSpace(cName) AndAlso Not CategoriesList.Contains(cName.Trim()) Then
                        CategoriesList.Add(cName.Trim())
                    End If
                Next
            End If

            ' Load Stones from cache (fresh from DB or central DataCache)
            AvailableStones.Clear()

            ' Clear previous map entries to prevent duplicate copies and ensure all items are mapped exactly once
            MfgDesignStoneModel.StoneTypeMap.Clear()
            ' StoneTypeMap is shared by every stone model, so it and the three pickers are cleared
            ' before refilling. Otherwise a reload, as reset does, would keep entries from the
            ' previous load.
            Colors.Clear() : Qualities.Clear() : Shapes.Clear()

            ' DataCache names come first, trimmed and without duplicates.
            For Each sName In DataCache.GetStoneNames()
                If Not String.IsNullOrWhiteSpace(sName) AndAlso Not AvailableStones.Contains(sName.Trim()) Then
                    AvailableStones.Add(sName.Trim())
                End If
            Next

            ' 1. Populate the stone dropdown list AND map db display-names to their single-letter type codes
            Try
                ' Each catalog entry adds its name if missing and records its type code. The first
                ' code seen for a name wins. Any exception silently abandons the rest of the
                ' catalog and keeps what was already added.
                Dim catalog = StoneNameCatalogService.GetCachedCatalog()
                For Each catalogItem In catalog
                    If Not String.IsNullOrWhiteSpace(catalogItem.StoneName) Then
                        If Not AvailableStones.Contains(catalogItem.StoneName) Then
                            AvailableStones.Add(catalogItem.StoneName)
                        End If
                        If Not MfgDesignStoneModel.StoneTypeMap.ContainsKey(catalogItem.StoneName) Then
                            MfgDesignStoneModel.StoneTypeMap(catalogItem.StoneName) = catalogItem.StoneTypeCode
                        End If
                    End If
                    ' Pairs each picker collection (Item1) with this entry's value for it (Item2).
                    ' Blank values and values already present are skipped.
                    For Each pick In {(Colors, catalogItem.ColorName), (Qualities, catalogItem.Classification), (Shapes, catalogItem.StoneShape)}
                        If Not String.IsNullOrWhiteSpace(pick.Item2) AndAlso Not pick.Item1.Contains(pick.Item2) Then pick.Item1.Add(pick.Item2)
                    Next
                Next
            Catch
                ' Silent fallback handling
            End Try

            ' 2. Fallback completely to standard GarsaVia GET_STONES query if cache is empty
            If AvailableStones.Count = 0 Then
                ' This query runs only when neither source produced a name. A missing or null type
                ' column defaults to code D, and entries here overwrite the map.
                Try
                    Dim dt As DataTable = GarsaVia.DBHelper.ExecuteGeneralQueries("GET_STONES", Nothing)
                    If dt IsNot Nothing Then
                        For Each r As DataRow In dt.Rows
                            Dim sName As String = If(dt.Columns.Contains("StoneName") AndAlso Not IsDBNull(r("StoneName")), Convert.ToString(r("StoneName")).Trim(), "")
                            Dim sType As String = If(dt.Columns.Contains("StoneType") AndAlso Not IsDBNull(r("StoneType")), Convert.ToString(r("StoneType")).Trim(), "D")
                            If Not String.IsNullOrWhiteSpace(sName) Then
                                If Not AvailableStones.Contains(sName) Then
                                    AvailableStones.Add(sName)
                                End If
                                MfgDesignStoneModel.StoneTypeMap(sName) = sType
                            End If
                        Next
                    End If
                Catch
                    ' Ignore, keeping default active entries clean
                End Try
            End If
            ' Ensures the fast-entry default stone exists, placed at the top. It is then mapped to
            ' D unconditionally, overriding any code a source gave it.
            If Not AvailableStones.Contains("ROUND BRILLIANT DIAMOND") Then
                AvailableStones.Insert(0, "ROUND BRILLIANT DIAMOND")
            End If
            ' Applied after every source so that the default stone's code does not depend on which
            ' source listed it.
            MfgDesignStoneModel.StoneTypeMap("ROUND BRILLIANT DIAMOND") = "D"

            ' Get Next Code & sequence
            Dim codes = _service.GetNextDesignCode()
            ' GetNextDesignCode returns the design code and the QR id. The QR id is shown as is,
            ' and the sequence is derived from both. For example, a QR id ending in 1014 gives
            ' sequence 14, and the rebuilt code then shows 1014 again.
            QrId = codes.Item2
            _nextDesignSeq = ExtractSeqFromCode(codes.Item1, codes.Item2)
            UpdateDesignCodeFromItemAndCategory()

            ' Load Design History list
            LoadDesignHistoryList()

            ' Recalculate totals after populate
            RecalculateTotalsAndNetWt()

        Catch ex As Exception
            ' Whatever step failed, the rest of the load is skipped and the message replaces the
            ' status.
            StatusMessage = "Error initializing: " & ex.Message
            IsSuccessMessage = False
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Derives the short sequence from the QR id's last segment after splitting on "-" or "/". For
    ''' example, "Q-1014" gives 1014 and then 14, while "Q/7" gives 7. A non-positive or non-numeric
    ''' segment falls through to the first four digits in the design code, so "GRG1014/yy" gives 14.
    ''' With neither, or on any exception, it returns the history count plus one, and at least 1.
    ''' </summary>
    Private Function ExtractSeqFromCode(dCode As String, qCode As String) As Integer
        Try
            If Not String.IsNullOrWhiteSpace(qCode) Then
                Dim parts = qCode.Split("-"c, "/"c)
                Dim last = parts(parts.Length - 1)
                Dim numVal As Integer = 0
                If Integer.TryParse(last, numVal) AndAlso numVal > 0 Then
                    ' If number is above 1000, subtract 1000 for UI filing
                    Return If(numVal > 1000, numVal - 1000, numVal)
                End If
            End If
            If Not String.IsNullOrWhiteSpace(dCode) Then
                Dim match = Regex.Match(dCode, "(\d{4})")
                If match.Success Then
                    Dim numVal = Integer.Parse(match.Groups(1).Value)
                    Return If(numVal > 1000, numVal - 1000, numVal)
                End If
            End If
        Catch
        End Try
        Return Math.Max(1, _allDesignsHistory.Count + 1)
    End Function

    ''' <summary>
    ''' Generates category-first design codes like GRG1001/26 or DER1014/26.
    ''' First character comes from category name, item uses short ERP-style prefixes.
    ''' </summary>
    Public Shared Function BuildCategoryItemDesignCode(categoryName As String, itemName As String, seqNumber As Integer) As String
        ' The category prefix is the first letter of the upper-cased category, so digits are
        ' skipped: "18K Gold" gives "K". A blank category, or one with no letters, keeps "D".
        Dim categoryPrefix As String = "D"
        If Not String.IsNullOrWhiteSpace(categoryName) Then
            Dim cat As String = categoryName.Trim().ToUpperInvariant()
            For Each ch In cat
                If Char.IsLetter(ch) Then
                    categoryPrefix = ch.ToString()
                    Exit For
                End If
            Next
        End If

        ' Known item names map by prefix, so "RING SET" gives "RG". Anything unmatched falls to
        ' the initials rules below, and a blank item keeps "SN".
        Dim itemPrefix As String = "SN"
        If Not String.IsNullOrWhiteSpace(itemName) Then
            Dim item As String = itemName.Trim().ToUpperInvariant()

            If item.StartsWith("EARRING") Then
                itemPrefix = "ER"
            ElseIf item.StartsWith("RING") Then
                itemPrefix = "RG"
            ElseIf item.StartsWith("NECKLACE") Then
                itemPrefix = "NK"
            ElseIf item.StartsWith("CHAIN") Then
                itemPrefix = "CH"
            ElseIf item.StartsWith("BANGLE") Then
                itemPrefix = "BG"
            ElseIf item.StartsWith("BRACELET") Then
                itemPrefix = "BR"
            ElseIf item.StartsWith("PENDANT") Then
                itemPrefix = "PD"
            ElseIf item.StartsWith("NOSE") Then
                itemPrefix = "NP"
            ElseIf item.StartsWith("STUD") Then
                itemPrefix = "ST"
            ElseIf item.StartsWith("ANKLET") Then
                itemPrefix = "AK"
            ElseIf item.StartsWith("ARANJAL") Then
                itemPrefix = "AR"
            ElseIf item.StartsWith("LOCKET") Then
                itemPrefix = "LK"
            ElseIf item.StartsWith("MANGALSUTRA") Then
                itemPrefix = "MS"
            ElseIf item.StartsWith("HARAM") Then
                itemPrefix = "HR"
            Else
                ' With two or more words split on space, slash or hyphen, the first letters of the
                ' first two words are used, so "TOE RING" gives "TR".
                Dim tokens As String() = item.Split(New Char() {" "c, "/"c, "-"c}, StringSplitOptions.RemoveEmptyEntries)
                If tokens.Length >= 2 AndAlso tokens(0).Length > 0 AndAlso tokens(1).Length > 0 _
                   AndAlso Char.IsLetter(tokens(0)(0)) AndAlso Char.IsLetter(tokens(1)(0)) Then
                    itemPrefix = tokens(0)(0).ToString() & tokens(1)(0).ToString()
                Else
                    ' For one word, its first two letters are used ("KADA" gives "KA"). One letter
                    ' is padded with X ("X" gives "XX"), and no letters leaves "SN".
                    Dim initials As New System.Text.StringBuilder()
                    For Each ch In item
                        If Char.IsLetter(ch) Then
                            initials.Append(ch)
                            If initials.Length = 2 Then Exit For
                        End If
                    Next
                    If initials.Length = 1 Then initials.Append("X"c)
                    If initials.Length >= 2 Then
                        itemPrefix = initials.ToString()
                    End If
                End If
            End If
        End If

        ' A sequence above 1000 is used as is, and anything else gets 1000 added with a floor of
        ' 1. So 14 becomes 1014, 0 or negative becomes 1001, and 1500 stays 1500. The full example
        ' is category Gold and item Ring at sequence 14, giving "GRG1014/" followed by the current
        ' two-digit year.
        Dim numericSeq As Integer = If(seqNumber > 1000, seqNumber, 1000 + Math.Max(1, seqNumber))
        Dim yearShort As String = DateTime.Today.ToString("yy")
        Return $"{categoryPrefix}{itemPrefix}{numericSeq}/{yearShort}"
    End Function

    Public Sub UpdateDesignCodeFromItemAndCategory()
        ' The edited design's sequence is used only when both the edit id and that sequence are
        ' positive; otherwise the next new sequence is used.
        Dim seqToUse As Integer = If(_editingDesignId > 0 AndAlso _editingDesignSeq > 0, _editingDesignSeq, _nextDesignSeq)
        DesignCode = BuildCategoryItemDesignCode(_category, _item, seqToUse)

    End Sub

    ''' <summary>
    ''' Loads a history design into the form for editing. Designs with job cards are refused.
    ''' Otherwise the head fields, stone rows, stored assets and code are filled in, and the id and
    ''' sequence are remembered so that a later save updates that design.
    ''' </summary>
    Public Sub ExecuteEditHistoryDesign(param As Object)
        Dim design = TryCast(param, MfgDesignModel)
        If design Is Nothing Then
            design = SelectedHistoryDesign
        End If
        If design Is Nothing Then Return

        ' A design that already has job cards cannot be edited; the form is left untouched.
        If design.JobCardCount > 0 Then
            MessageBox.Show($"Design '{design.DesignCode}' cannot be edited because it has already undergone a Job Card.",
                            "Design Locked by Job Card", MessageBoxButton.OK, MessageBoxImage.Stop)
            Return
        End If

        Try
            IsBusy = True
            ' Set first so that IsEditMode and the caption switch, and so that any code rebuild
            ' during the edit uses this design's sequence.
            _editingDesignId = design.DesignId
            _editingDesignSeq = ExtractSeqFromCode(design.DesignCode, design.QrId)
            OnPropertyChanged(NameOf(IsEditMode))
            OnPropertyChanged(NameOf(SaveButtonCaption))

            ' Populate basic fields directly from the selected historical design model
            _item = If(design.ItemName, "").Trim()
            _category = If(design.CategoryName, "").Trim()
            OnPropertyChanged(NameOf(Item))
            OnPropertyChanged(NameOf(Category))
            DesignCode = design.DesignCode
            QrId = design.QrId
            Metal = design.MetalName
            CaratPurity = design.CaratPurity

            ' After GrossWt has formatted the text, the second write usually matches it and is a
            ' no-op; it only matters if the text differs.
            GrossWt = design.GrossWt
            GrossWtText = If(design.GrossWt > 0D, design.GrossWt.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture), "")

            ' 1. Fetch the construction stones for this design
            Dim dsD = _service.GetDesignDetails(design.DesignId, design.DesignCode)
            ' Table 1 of the details set holds the stone rows, and table 0 is the design head read
            ' later for STL and chart content. A missing or empty table 1 leaves the grid empty
            ' until the blank row below is added.
            Stones.Clear()
            If dsD IsNot Nothing AndAlso dsD.Tables.Count > 1 AndAlso dsD.Tables(1).Rows.Count > 0 Then
                Dim dtStns = dsD.Tables(1)
                Dim srIdx As Integer = 1
                For Each row As DataRow In dtStns.Rows
                    ' Each column is read only when present and non-null, and otherwise gives a
                    ' blank name or zero; is_color_stone equal to 1 marks a colour stone.
                    Dim sName As String = If(dtStns.Columns.Contains("stone_name") AndAlso Not IsDBNull(row("stone_name")), row("stone_name").ToString().Trim(), "")
                    Dim sSize As Decimal = If(dtStns.Columns.Contains("stone_size_mm") AndAlso Not IsDBNull(row("stone_size_mm")), Convert.ToDecimal(row("stone_size_mm")), 0D)
                    Dim sNos As Integer = If(dtStns.Columns.Contains("pcs") AndAlso Not IsDBNull(row("pcs")), Convert.ToInt32(row("pcs")), 0)
                    Dim sWt As Decimal = If(dtStns.Columns.Contains("carat_weight") AndAlso Not IsDBNull(row("carat_weight")), Convert.ToDecimal(row("carat_weight")), 0D)
                    Dim isColored As Boolean = If(dtStns.Columns.Contains("is_color_stone") AndAlso Not IsDBNull(row("is_color_stone")), Convert.ToInt32(row("is_color_stone")) = 1, False)

                    Dim stoneModel As New MfgDesignStoneModel With {
                        .SerialNo = srIdx,
                        .StoneName = sName,
                        .StoneSizeMm = sSize,
                        .StoneNos = sNos,
                        .StoneWeight = sWt,
                        .IsColorStone = isColored
                    }
                    ' Subscribing makes later edits in this row recalculate the totals, just as
                    ' rows added through AddNewStoneRow do.
                    AddHandler stoneModel.ValueChanged, AddressOf RecalculateTotalsAndNetWt
                    Stones.Add(stoneModel)
                    srIdx += 1
                Next
            End If

            ' Guarantee one empty construction row exists so users can add further stones
            If Stones.Count = 0 Then
                AddNewStoneRow()
            End If

            ' 2. Perform bulk STL / gross weight recalculations
            RecalculateTotalsAndNetWt()

            ' Keep the existing design assets/image/thumbnail (so edit flows preserve the asset images)
            ' These files must be re-uploaded individually in the UI if the user chooses to change them.
            OriginalImageBase64 = If(design.ImageBase64, "")
            ThumbnailBase64 = If(design.ThumbnailBase64, "")
            ' Both previews are given the design's stored thumbnail image, while the two base64
            ' fields keep the stored full image and thumbnail apart.
            OriginalImageSource = DirectCast(design.ThumbnailImageSource, System.Windows.Media.Imaging.BitmapImage)
            ThumbnailSource = DirectCast(design.ThumbnailImageSource, System.Windows.Media.Imaging.BitmapImage)
            StlFileName = If(design.StlFileName, "")
            StlFileSize = design.StlFileSize
            Dim dHead As DataTable = If(dsD IsNot Nothing AndAlso dsD.Tables.Count > 0 AndAlso dsD.Tables(0).Rows.Count > 0, dsD.Tables(0), Nothing)
            ' The head row's column is preferred, then the history model's value, then an empty
            ' string; the chart content below follows the same order.
            StlFileBase64 = If(dHead IsNot Nothing AndAlso dHead.Columns.Contains("stl_file_base64") AndAlso Not IsDBNull(dHead.Rows(0)("stl_file_base64")), dHead.Rows(0)("stl_file_base64").ToString(), If(design.StlFileBase64, ""))
            StlStatsText = ""
            Active3dModel = Nothing
            _cachedTryOnJewelleryRender = Nothing
            TechChartFileName = If(design.TechChartName, "")
            TechChartFileType = If(design.TechChartType, "")
            TechChartBase64 = If(dHead IsNot Nothing AndAlso dHead.Columns.Contains("tech_chart_base64") AndAlso Not IsDBNull(dHead.Rows(0)("tech_chart_base64")), dHead.Rows(0)("tech_chart_base64").ToString(), If(design.TechChartBase64, ""))
            ' Size is the decoded byte count. A malformed string throws here, and the catch
            ' reports it as an edit-load error.
            TechChartFileSize = If(String.IsNullOrEmpty(TechChartBase64), 0, Convert.FromBase64String(TechChartBase64).Length)
            TechChartImageSource = Nothing
            ' Raised again because SetProperty stays silent when the new image equals the old one,
            ' and the previews must still refresh.
            OnPropertyChanged(NameOf(OriginalImageSource))
            OnPropertyChanged(NameOf(HasOriginalImage))
            OnPropertyChanged(NameOf(ThumbnailSource))
            OnPropertyChanged(NameOf(HasThumbnail))

            ' Refilters with the loaded item and category, so the history narrows to similar
            ' designs.
            FilterDesignHistory()
            StatusMessage = $"Editing Design {design.DesignCode} ({design.ItemName} - {design.CategoryName}). Make changes and click 'Update Design', or 'Clear / New' to cancel."
            IsSuccessMessage = True

        Catch ex As Exception
            StatusMessage = "Error loading design for edit: " & ex.Message
            IsSuccessMessage = False
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the history and then refilters it. Errors go to the status line and leave the
    ''' previous list in place.
    ''' </summary>
    Public Sub LoadDesignHistoryList()
        Try
            _allDesignsHistory = _service.GetDesigns()

            ' NEVER decrease our _nextDesignSeq below DB highest sequence
            If _allDesignsHistory IsNot Nothing AndAlso _allDesignsHistory.Count >= _nextDesignSeq Then
                ' Keeps the next sequence at least one above the history count. For example,
                ' sequence 5 with 7 stored designs becomes 8, and the displayed code is rebuilt.
                _nextDesignSeq = _allDesignsHistory.Count + 1
                UpdateDesignCodeFromItemAndCategory()
            End If

            FilterDesignHistory()
        Catch ex As Exception
            StatusMessage = "Error loading design history: " & ex.Message
            IsSuccessMessage = False
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the visible history. A design must match the current item, the current category and
    ''' the search text; a blank criterion matches everything.
    ''' </summary>
    Public Sub FilterDesignHistory()
        FilteredDesignHistory.Clear()
        If _allDesignsHistory Is Nothing Then Return

        Dim searchCategory As String = (If(_category, "")).Trim()
        Dim searchItem As String = (If(_item, "")).Trim()
        Dim fullSearch As String = (If(_historySearchText, "")).Trim()

        For Each d In _allDesignsHistory
            ' Case-insensitive substring tests, so item "RING" also matches any item name that
            ' contains it.
            Dim matchesItem As Boolean = String.IsNullOrWhiteSpace(searchItem) OrElse
                                        (Not String.IsNullOrWhiteSpace(d.ItemName) AndAlso d.ItemName.IndexOf(searchItem, StringComparison.OrdinalIgnoreCase) >= 0)

            Dim matchesCategory As Boolean = String.IsNullOrWhiteSpace(searchCategory) OrElse
                                        (Not String.IsNullOrWhiteSpace(d.CategoryName) AndAlso d.CategoryName.IndexOf(searchCategory, StringComparison.OrdinalIgnoreCase) >= 0)

            ' Search text may hit the code, item, category or the gross weight in "0.###" form.
            ' For example, "5.2" matches a design of 5.25 g.
            Dim matchesFullSearch As Boolean = String.IsNullOrWhiteSpace(fullSearch) OrElse
                   (Not String.IsNullOrWhiteSpace(d.DesignCode) AndAlso d.DesignCode.IndexOf(fullSearch, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                   (Not String.IsNullOrWhiteSpace(d.ItemName) AndAlso d.ItemName.IndexOf(fullSearch, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                   (Not String.IsNullOrWhiteSpace(d.CategoryName) AndAlso d.CategoryName.IndexOf(fullSearch, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                   d.GrossWt.ToString("0.###").IndexOf(fullSearch, StringComparison.OrdinalIgnoreCase) >= 0

            If matchesItem AndAlso matchesCategory AndAlso matchesFullSearch Then
                FilteredDesignHistory.Add(d)
            End If
        Next
    End Sub

    ' ==========================================
    ' STONE GRID LOGIC
    ' ==========================================
    Public Function AddNewStoneRow() As MfgDesignStoneModel
        ' New rows are numbered after the last row, start empty, subscribe to ValueChanged like
        ' loaded rows, and trigger a recalculation at once.
        Dim r = New MfgDesignStoneModel With {
            .SerialNo = Stones.Count + 1,
            .StoneName = "",
            .StoneSizeMm = 0D,
            .StoneNos = 0,
            .StoneWeight = 0D,
            .IsColorStone = False
        }
        AddHandler r.ValueChanged, AddressOf RecalculateTotalsAndNetWt
        Stones.Add(r)
        RecalculateTotalsAndNetWt()
        Return r
    End Function

    Private Sub ExecuteAddStone(param As Object)
        AddNewStoneRow()
    End Sub

    ''' <summary>
    ''' Removes the row passed in; any other parameter does nothing. Remaining rows are renumbered
    ''' from 1, and an emptied grid gets a fresh blank row.
    ''' </summary>
    Public Sub ExecuteRemoveStone(param As Object)
        Try
            If TypeOf param Is MfgDesignStoneModel Then
                Dim r As MfgDesignStoneModel = CType(param, MfgDesignStoneModel)
                ' Unsubscribing stops the removed row from triggering recalculations if something
                ' still changes it.
                RemoveHandler r.ValueChanged, AddressOf RecalculateTotalsAndNetWt
                Stones.Remove(r)

                For i As Integer = 0 To Stones.Count - 1
                    Stones(i).SerialNo = i + 1
                Next

                ' AddNewStoneRow already recalculates, so the explicit call is needed only when
                ' rows remain.
                If Stones.Count = 0 Then
                    AddNewStoneRow()
                Else
                    RecalculateTotalsAndNetWt()
                End If

                StatusMessage = "Stone row removed."
                IsSuccessMessage = True
            End If
        Catch ex As Exception
            StatusMessage = "Error removing stone: " & ex.Message
            IsSuccessMessage = False
        End Try
    End Sub

    ''' <summary>
    ''' Sums pieces across all rows and splits weights into diamond and colour stone by each row's
    ''' flag. Carats then become grams at 0.2 g each and are taken off gross weight. For example,
    ''' 1.5 ct diamond and 0.75 ct colour give 2.25 ct, which is 0.45 g, so a gross of 5.2 g leaves
    ''' 4.75 g.
    ''' </summary>
    Public Sub RecalculateTotalsAndNetWt()
        Dim totalNos As Integer = 0
        Dim diamWgt As Decimal = 0D
        Dim coloredWgt As Decimal = 0D

        For Each s In Stones
            totalNos += s.StoneNos
            If s.IsColorStone Then
                coloredWgt += s.StoneWeight
            Else
                diamWgt += s.StoneWeight
            End If
        Next

        TotalStoneNos = totalNos
        TotalDiamondStnWgt = Math.Round(diamWgt, 3)
        TotalColourStnWgt = Math.Round(coloredWgt, 3)
        TotalStoneWgtCts = Math.Round(diamWgt + coloredWgt, 3)
        TotalStoneWgtGrams = Math.Round(TotalStoneWgtCts * 0.200D, 3)

        ' Stones heavier than the gross weight clamp net weight to zero instead of going negative.
        Dim calculatedNetWt As Decimal = GrossWt - TotalStoneWgtGrams
        If calculatedNetWt < 0D Then calculatedNetWt = 0D
        NetWt = Math.Round(calculatedNetWt, 3)

        ' For example, 2.25 ct over three rows reads "Total  2.250 [3]".
        GridTotalSummary = $"Total  {TotalStoneWgtCts:F3} [{Stones.Count}]"
        OnPropertyChanged(NameOf(DiamondPcs))
        OnPropertyChanged(NameOf(ColorstonePcs))
    End Sub

    ' ==========================================
    ' IMAGE / STL / TECHNICAL CHART UPLOAD LOGIC
    ' ==========================================
    Public Sub ExecuteBrowseOriginalImage(param As Object)
        ' One picker accepts images or an STL. An STL is rendered to a 2D design image and a
        ' thumbnail, while an image is stored as is with an auto-made thumbnail. Neither path
        ' builds the 3D viewport model, the other angle slots or a blueprint.
        Try
            Dim openFileDialog As New Microsoft.Win32.OpenFileDialog With {
                .Title = "Select Design Image or STL File",
                .Filter = "All Supported Design Files (*.jpg;*.jpeg;*.jfif;*.png;*.bmp;*.webp;*.gif;*.tif;*.tiff;*.ico;*.stl)|*.jpg;*.jpeg;*.jfif;*.png;*.bmp;*.webp;*.gif;*.tif;*.tiff;*.ico;*.stl|" &
                           "Image Files (*.jpg;*.jpeg;*.jfif;*.png;*.bmp;*.webp;*.gif;*.tif;*.tiff;*.ico)|*.jpg;*.jpeg;*.jfif;*.png;*.bmp;*.webp;*.gif;*.tif;*.tiff;*.ico|" &
                           "3D STL File (*.stl)|*.stl|All Files (*.*)|*.*"
            }
            If openFileDialog.ShowDialog() = True Then
                Dim ext As String = System.IO.Path.GetExtension(openFileDialog.FileName).ToLowerInvariant()

                ' The STL path stores the raw STL as well, so saving and re-rendering keep the
                ' source model.
                If ext = ".stl" Then
                    ' Highly robust STL processor logic inside original image loader
                    IsBusy = True
                    StatusMessage = "Rendering STL file into Golden colour 2D design image..."

                    Dim stlBytes As Byte() = IO.File.ReadAllBytes(openFileDialog.FileName)
                    StlFileSize = stlBytes.Length
                    StlFileBase64 = Convert.ToBase64String(stlBytes)
                    StlFileName = IO.Path.GetFileName(openFileDialog.FileName)

                    ' Use total stone count for realistic ERP estimation/rendering density
                    Dim stoneCount As Integer = If(TotalStoneNos > 0, TotalStoneNos, 25)
                    ' Without any stone pieces in the grid, the render assumes 25 stones.
                    Dim result = MfgStlProcessor.ProcessStlBytes(stlBytes, StlFileName, DesignCode, QrId, Item, stoneCount)

                    ' Set generated rendered image in high-resolution golden colour
                    OriginalImageSource = result.RenderImageSource
                    OriginalImageBase64 = result.RenderImageBase64
                    OriginalImageFileName = IO.Path.ChangeExtension(StlFileName, ".png")

                    ' Sync ERP thumbnail images
                    ThumbnailSource = result.ThumbnailSource
                    ThumbnailBase64 = result.ThumbnailBase64
                    ThumbnailAngle1Source = result.ThumbnailAngle1Source
                    ThumbnailAngle1Base64 = result.ThumbnailAngle1Base64
                    SelectedThumbnailAngleIndex = 1

                    StlStatsText = result.StatsText
                    ' Auto-fill Gross Weight from calculated STL estimated 18K weight if Gross Weight is empty or low
                    If GrossWt <= 0D OrElse GrossWt = 10.0D Then
                        ' Gross weight is filled in only when it is zero or less, or exactly 10.0,
                        ' and the 18K estimate is positive. For example, 10.0 with an estimate of
                        ' 6.42 becomes 6.42.
                        If result.EstWeight18k > 0D Then
                            GrossWt = result.EstWeight18k
                        End If
                    End If

                    ' Switch to Tab 1 (Original Image) to display the BMP/JPG/PNG design in 2D
                    SelectedAssetTabIndex = 0

                    OnPropertyChanged(NameOf(OriginalImageSource))
                    OnPropertyChanged(NameOf(HasOriginalImage))
                    StatusMessage = $"STL file ({StlFileName}) rendered in 22K Golden colour and loaded as 2D Design Image."
                    IsSuccessMessage = True
                Else
                    ' The image bytes are saved exactly as read; only the thumbnail is re-encoded.
                    Dim imageBytes As Byte() = IO.File.ReadAllBytes(openFileDialog.FileName)
                    OriginalImageFileName = IO.Path.GetFileName(openFileDialog.FileName)
                    OriginalImageBase64 = Convert.ToBase64String(imageBytes)

                    Dim bi As System.Windows.Media.Imaging.BitmapImage = MfgStlProcessor.ByteArrayToBitmapImage(imageBytes)
                    OriginalImageSource = bi

                    ' Auto-generate thumbnail for standard image
                    Try
                        ' Scaled to at most 180 px and copied into slot 1. A failure here is
                        ' swallowed, so the previous thumbnail stays.
                        Dim thumbTuple = CreateWpfThumbnail(bi, 180)
                        ThumbnailBase64 = thumbTuple.Item1
                        ThumbnailSource = thumbTuple.Item2
                        ThumbnailAngle1Source = thumbTuple.Item2
                        ThumbnailAngle1Base64 = thumbTuple.Item1
                        SelectedThumbnailAngleIndex = 1
                    Catch
                    End Try

                    ' Display Original Image tab
                    SelectedAssetTabIndex = 0

                    OnPropertyChanged(NameOf(OriginalImageSource))
                    OnPropertyChanged(NameOf(HasOriginalImage))
                    StatusMessage = $"Design Image loaded ({OriginalImageFileName})."
                    IsSuccessMessage = True
                End If
            End If
        Catch ex As Exception
            StatusMessage = "Error loading design file: " & ex.Message
            IsSuccessMessage = False
            ' Load errors go to both the status line and a dialog.
            MessageBox.Show("Error loading design file: " & ex.Message, "Design Upload Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Clears the image together with the STL, because an STL-loaded image was rendered from it.
    ''' Thumbnails and the technical chart are kept.
    ''' </summary>
    Private Sub ExecuteClearOriginalImage(param As Object)
        OriginalImageSource = Nothing
        OriginalImageBase64 = ""
        OriginalImageFileName = ""
        StlFileName = ""
        StlFileSize = 0
        StlFileBase64 = ""
        StlStatsText = ""
        Active3dModel = Nothing
        _cachedTryOnJewelleryRender = Nothing
        SelectedAssetTabIndex = 0
        StatusMessage = "Design image cleared."
        IsSuccessMessage = True
    End Sub

    ''' <summary>
    ''' Loads an STL and builds every derived asset from it: the render, four angle thumbnails, the
    ''' primary thumbnail, the blueprint as technical chart, the live 3D model, statistics, try-on
    ''' dimensions, an estimated gross weight and a fresh try-on composite.
    ''' </summary>
    Private Sub ExecuteBrowseStl(param As Object)
        Try
            ' Default to sample_STL directory
            Dim defaultDir = "g:\LIVE\05-REDSYS\ProjectERP\Assets\SampleSTL"
            ' The picker opens in a fixed sample folder if it exists, otherwise in the
            ' application's Assets\SampleSTL folder, and otherwise wherever the dialog defaults.
            If Not IO.Directory.Exists(defaultDir) Then
                defaultDir = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Assets", "SampleSTL")
                If Not IO.Directory.Exists(defaultDir) Then
                    defaultDir = ""
                End If
            End If

            Dim openFileDialog As New Microsoft.Win32.OpenFileDialog With {
                .Title = "Select 3D CAD Stereolithography File (STL / 3DM / OBJ)",
                .Filter = "STL 3D Files (*.stl)|*.stl|All 3D CAD Files (*.stl;*.obj;*.step;*.stp;*.3dm)|*.stl;*.obj;*.step;*.stp;*.3dm|All Files (*.*)|*.*",
                .InitialDirectory = If(IO.Directory.Exists(defaultDir), defaultDir, "")
            }
            If openFileDialog.ShowDialog() = True Then
                IsBusy = True
                StatusMessage = "Processing 3D STL file: Generating Realistic Product Render, 360° Model, Blueprint, 4-Angle Thumbnails & Try-On..."

                Dim stlBytes As Byte() = IO.File.ReadAllBytes(openFileDialog.FileName)
                StlFileSize = stlBytes.Length
                StlFileBase64 = Convert.ToBase64String(stlBytes)
                StlFileName = IO.Path.GetFileName(openFileDialog.FileName)

                ' 1. Process the STL file to extract ALL ERP assets (Render, Geometry, Blueprint, Thumbnail)
                ' Use total stone count to deterministically populate stones in the realistic product image render
                Dim stoneCount As Integer = If(TotalStoneNos > 0, TotalStoneNos, 25)

                ' One processing call produces the images, statistics, sizes and weight estimates
                ' used below.
                Dim result = MfgStlProcessor.ProcessStlBytes(stlBytes, StlFileName, DesignCode, QrId, Item, stoneCount)

                OriginalImageSource = result.RenderImageSource
                OriginalImageBase64 = result.RenderImageBase64
                OriginalImageFileName = IO.Path.ChangeExtension(StlFileName, ".png")

                ' 1.1 Populate Multi-Angle ERP Thumbnails
                ThumbnailAngle1Source = result.ThumbnailAngle1Source
                ThumbnailAngle1Base64 = result.ThumbnailAngle1Base64
                ThumbnailAngle1Title = "1. 3/4 Isometric Hero View"

                ThumbnailAngle2Source = result.ThumbnailAngle2Source
                ThumbnailAngle2Base64 = result.ThumbnailAngle2Base64
                ThumbnailAngle2Title = "2. Front Profile (0°)"

                ThumbnailAngle3Source = result.ThumbnailAngle3Source
                ThumbnailAngle3Base64 = result.ThumbnailAngle3Base64
                ThumbnailAngle3Title = "3. Side Shank Profile (90°)"

                ThumbnailAngle4Source = result.ThumbnailAngle4Source
                ThumbnailAngle4Base64 = result.ThumbnailAngle4Base64
                ThumbnailAngle4Title = "4. Top Crown Setting (90°)"

                SelectedThumbnailAngleIndex = 1
                NextCaptureThumbnailSlot = 1

                ' 1.5 Sync primary ERP Thumbnail holder to Angle 1
                ThumbnailSource = result.ThumbnailSource
                ThumbnailBase64 = result.ThumbnailBase64

                ' 2. Extract and populate the BluePrint (Orthographic Engineering Drawing) in Tab 3
                TechChartImageSource = result.BlueprintImageSource
                ' The blueprint replaces any chart attached earlier and is saved as a PNG
                ' technical chart.
                TechChartBase64 = result.BlueprintBase64
                TechChartFileName = IO.Path.GetFileNameWithoutExtension(StlFileName) & "_Blueprint.png"
                TechChartFileType = "PNG"
                If Not String.IsNullOrEmpty(result.BlueprintBase64) Then
                    TechChartFileSize = Convert.FromBase64String(result.BlueprintBase64).Length
                End If

                ' 3. Build the live interactive 3D Viewport Model in Tab 2 (Interactive 3D STL Viewer)
                Active3dModel = MfgStlProcessor.BuildJewelryGeometryModel(stlBytes, stoneCount)
                ' Raised again so the viewport tab's flag refreshes even if the file name and
                ' content matched the previous load.
                OnPropertyChanged(NameOf(HasStlFile))

                ' 4. Display physical statistics in Tab 2
                StlStatsText = result.StatsText

                ' 4.5 Set physical dimensions of the loaded model for Tab 4 (Try-On mm rulers)
                TryOnDimensionsText = $"{result.SizeX:F1}×{result.SizeY:F1}×{result.SizeZ:F1} mm • 18K: {result.EstWeight18k:F2}g / 22K: {result.EstWeight22k:F2}g"

                ' 5. Auto-fill Gross Weight from STL estimated 18K weight if Gross Weight is empty or low
                If GrossWt <= 0D OrElse GrossWt = 10.0D Then
                    ' Same auto-fill rule as the image picker: only zero-or-less or exactly 10.0
                    ' is replaced.
                    If result.EstWeight18k > 0D Then
                        GrossWt = result.EstWeight18k
                    End If
                End If

                ' 6. Initialize / update live Virtual Try-On composition
                _cachedTryOnJewelleryRender = Nothing
                ' The cache is cleared before rendering so the try-on shows the new model instead
                ' of the old cached render.
                ExecuteRenderTryOn(Nothing)

                StatusMessage = "STL Processed! Generated Realistic Product Render, 360° View, Blueprint, 4-Angle Thumbnails & Virtual Try-On."
                IsSuccessMessage = True
            End If
        Catch ex As Exception
            StatusMessage = "Error processing STL file: " & ex.Message
            IsSuccessMessage = False
        Finally
            IsBusy = False
        End Try
    End Sub

    Private Sub ExecuteExportStl(param As Object)
        Try
            If String.IsNullOrWhiteSpace(StlFileBase64) Then
                MessageBox.Show("No STL file attached to export.", "Export STL", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            ' Uses the stored file name when there is one; otherwise the design code with "/"
            ' turned into "_", so "GRG1014/yy" becomes "GRG1014_yy.stl".
            Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog With {
                .Title = "Save 3D CAD STL Model",
                .FileName = If(String.IsNullOrWhiteSpace(StlFileName), $"{DesignCode.Replace("/", "_")}.stl", StlFileName),
                .Filter = "STL 3D Model (*.stl)|*.stl|All Files (*.*)|*.*"
            }
            If saveFileDialog.ShowDialog() = True Then
                ' The STL is written back byte for byte from its base64 copy.
                Dim stlBytes As Byte() = Convert.FromBase64String(StlFileBase64)
                IO.File.WriteAllBytes(saveFileDialog.FileName, stlBytes)
                MessageBox.Show($"STL file successfully exported to:{Environment.NewLine}{saveFileDialog.FileName}", "Export Completed", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("Error exporting STL: " & ex.Message, "Export Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Clears only the STL and its live model. The image, thumbnails and blueprint made from it
    ''' stay.
    ''' </summary>
    Private Sub ExecuteClearStl(param As Object)
        StlFileName = ""
        StlFileSize = 0
        StlFileBase64 = ""
        StlStatsText = ""
        Active3dModel = Nothing
        _cachedTryOnJewelleryRender = Nothing
        StatusMessage = "STL 3D file cleared."
        IsSuccessMessage = True
    End Sub

    ''' <summary>
    ''' Attaches a chart. A PDF is stored for opening later, and any other file is also decoded as a
    ''' preview image.
    ''' </summary>
    Private Sub ExecuteBrowseTechChart(param As Object)
        Try
            Dim openFileDialog As New Microsoft.Win32.OpenFileDialog With {
                .Title = "Select Technical Specification Chart / Blueprint",
                .Filter = "Technical Chart Files (*.pdf;*.png;*.jpg;*.jpeg)|*.pdf;*.png;*.jpg;*.jpeg|" &
                           "PDF Documents (*.pdf)|*.pdf|" &
                           "Image Files (*.png;*.jpg;*.jpeg)|*.png;*.jpg;*.jpeg|" &
                           "All Files (*.*)|*.*"
            }
            If openFileDialog.ShowDialog() = True Then
                Dim fileBytes As Byte() = IO.File.ReadAllBytes(openFileDialog.FileName)
                TechChartFileName = IO.Path.GetFileName(openFileDialog.FileName)
                TechChartFileSize = fileBytes.Length
                TechChartBase64 = Convert.ToBase64String(fileBytes)

                ' Detect file type
                Dim ext = IO.Path.GetExtension(openFileDialog.FileName).ToLower()
                ' The type comes from the extension only; anything other than .pdf is treated as
                ' an image.
                If ext = ".pdf" Then
                    TechChartFileType = "PDF"
                    TechChartImageSource = Nothing
                Else
                    TechChartFileType = "IMAGE"
                    ' OnLoad reads the file fully at EndInit so the file is not kept open, and
                    ' Freeze makes the image read-only so it can be shared across threads.
                    Dim bi As New System.Windows.Media.Imaging.BitmapImage()
                    bi.BeginInit()
                    bi.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                    bi.UriSource = New Uri(openFileDialog.FileName)
                    bi.EndInit()
                    bi.Freeze()
                    TechChartImageSource = bi
                End If

                StatusMessage = $"Technical Chart attached: {TechChartFileName} ({TechChartFileSizeFormatted})."
                IsSuccessMessage = True
            End If
        Catch ex As Exception
            StatusMessage = "Error loading Technical Chart: " & ex.Message
            IsSuccessMessage = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens the attached Technical Chart (PDF or Image) in the default OS viewer.
    ''' </summary>
    Private Sub ExecuteOpenTechChart(param As Object)
        ' Writes the chart to the temp folder and opens it with the system's default viewer.
        Try
            If String.IsNullOrWhiteSpace(TechChartBase64) Then
                MessageBox.Show("No Technical Chart attached.", "Technical Chart", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            ' Decode the Base64 data to a temp file with correct extension
            Dim ext As String = If(TechChartFileType.ToUpper() = "PDF", ".pdf", ".png")
            ' The stored file name is used when present, and an existing temp file with that name
            ' is overwritten. The extension built above applies only to the fallback name.
            Dim tempPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
                                        If(String.IsNullOrWhiteSpace(TechChartFileName),
                                           $"TechChart_{DesignCode.Replace("/", "_")}{ext}",
                                           TechChartFileName))
            Dim fileBytes As Byte() = Convert.FromBase64String(TechChartBase64)
            System.IO.File.WriteAllBytes(tempPath, fileBytes)
            ' UseShellExecute is needed for a document path to open in its associated application
            ' instead of being run as a program.
            System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(tempPath) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show("Error opening Technical Chart: " & ex.Message, "Viewer Error",
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Clearing the name and content also makes HasTechChart False through their setters.
    ''' </summary>
    Private Sub ExecuteClearTechChart(param As Object)
        TechChartFileName = ""
        TechChartFileType = ""
        TechChartFileSize = 0
        TechChartBase64 = ""
        TechChartImageSource = Nothing
        StatusMessage = "Technical Chart cleared."
        IsSuccessMessage = True
    End Sub

    ' ==========================================
    ' LARGE ERP THUMBNAIL UPLOAD
    ' ==========================================
    Private Sub ExecuteBrowseCustomThumbnail(param As Object)
        Try
            Dim openFileDialog As New Microsoft.Win32.OpenFileDialog With {
                .Title = "Select Custom ERP Thumbnail (Square 120x120 recommended)",
                .Filter = "Image Files (*.jpg;*.jpeg;*.png;*.webp)|*.jpg;*.jpeg;*.png;*.webp|All Files (*.*)|*.*"
            }
            ' The chosen image is scaled to at most 128 px and replaces only the primary
            ' thumbnail; the four angle slots stay as they were.
            If openFileDialog.ShowDialog() = True Then
                Dim bytes As Byte() = IO.File.ReadAllBytes(openFileDialog.FileName)

                ' Create decoder frame to determine dimensions
                Dim bi As New System.Windows.Media.Imaging.BitmapImage()
                bi.BeginInit()
                bi.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                bi.UriSource = New Uri(openFileDialog.FileName)
                bi.EndInit()
                bi.Freeze()

                ' Resize automatically if it is too large
                Dim thumbTuple = CreateWpfThumbnail(bi, 128)
                ThumbnailBase64 = thumbTuple.Item1
                ThumbnailSource = thumbTuple.Item2

                StatusMessage = "Custom ERP Thumbnail attached."
                IsSuccessMessage = True
            End If
        Catch ex As Exception
            StatusMessage = "Error loading thumbnail: " & ex.Message
            IsSuccessMessage = False
        End Try
    End Sub

    ' Debounced cache to prevent heavy 3D re-rendering at mouse-down
    Private _cachedTryOnJewelleryRender As System.Windows.Media.Imaging.BitmapImage = Nothing

    ''' <summary>
    ''' Captures the current 360° Isometric rotation angle of the 3D jewellery viewport
    ''' and saves it directly as a rotated Thumbnail image to slot 1-4 (or next sequential slot).
    ''' </summary>
    Public Sub CaptureAngleToThumbnail(rotX As Double, rotY As Double, Optional targetSlot As Integer = 0)
        ' Renders the stored STL at the viewport's tilt and turn and stores it in the requested
        ' slot, or in the next slot in the cycle. It also makes the capture the primary thumbnail
        ' and advances the cycle.
        Try
            If String.IsNullOrWhiteSpace(StlFileBase64) Then
                StatusMessage = "Upload a 3D STL model first to capture a 360° angle to Thumbnail."
                IsSuccessMessage = False
                Return
            End If

            ' Determine target slot
            Dim slotToCapture As Integer
            ' Only 1 to 4 are honoured; 0, the default, or any other value uses
            ' NextCaptureThumbnailSlot.
            If targetSlot >= 1 AndAlso targetSlot <= 4 Then
                slotToCapture = targetSlot
            Else
                slotToCapture = NextCaptureThumbnailSlot
            End If

            ' Parse the 3D triangles to render the custom rotated 3D product jewellery image
            Dim stlBytes As Byte() = Convert.FromBase64String(StlFileBase64)

            Dim triangles As System.Collections.Generic.List(Of System.Windows.Media.Media3D.Point3D) = Nothing
            Dim centerX As Double = 0, centerY As Double = 0, centerZ As Double = 0
            Dim sizeX As Double = 0, sizeY As Double = 0, sizeZ As Double = 0
            Dim tCount As Integer = 0
            Dim maxD As Double = 0

            ' Parse STL triangles directly for high-frequency 3D real-time rendering
            MfgStlProcessor.ParseStlGeometry(stlBytes, triangles, centerX, centerY, centerZ, sizeX, sizeY, sizeZ, tCount, maxD)


            ' Render the image at high resolution (260x260) to form a crisp thumbnail
            Dim stoneCount As Integer = If(TotalStoneNos > 0, TotalStoneNos, 25)
            ' The render is 260 by 260 with zero Z rotation. The grid's stone pieces set the stone
            ' count, with 25 when none are entered.
            Dim renderedBitmap = MfgStlProcessor.RenderRealisticProductImage(triangles, centerX, centerY, centerZ, sizeX, sizeY, sizeZ, rotX, rotY, 0.0, 260, 260, False, True, stoneCount)

            ' Convert to Base64 Image for ERP Tag Thumbnail
            Dim angleBytes As Byte() = MfgStlProcessor.BitmapSourceToPngByteArray(renderedBitmap)
            Dim thumbBase64 As String = Convert.ToBase64String(angleBytes)

            Dim thumbImg As System.Windows.Media.Imaging.BitmapImage = MfgStlProcessor.ByteArrayToBitmapImage(angleBytes)

            ' Assign thumbnail source to slot
            Dim thumbTitle As String = $"{slotToCapture}. 360° Angle ({Math.Round(rotX):F0}°, {Math.Round(rotY):F0}°)"

            ' Each slot gets the image, its base64 and a title such as "2. 360° Angle (28°, 15°)",
            ' where angles are rounded to whole degrees. The next slot then becomes this slot plus
            ' one, with 4 wrapping to 1.
            Select Case slotToCapture
                Case 1
                    ThumbnailAngle1Source = thumbImg
                    ThumbnailAngle1Base64 = thumbBase64
                    ThumbnailAngle1Title = thumbTitle
                Case 2
                    ThumbnailAngle2Source = thumbImg
                    ThumbnailAngle2Base64 = thumbBase64
                    ThumbnailAngle2Title = thumbTitle
                Case 3
                    ThumbnailAngle3Source = thumbImg
                    ThumbnailAngle3Base64 = thumbBase64
                    ThumbnailAngle3Title = thumbTitle
                Case 4
                    ThumbnailAngle4Source = thumbImg
                    ThumbnailAngle4Base64 = thumbBase64
                    ThumbnailAngle4Title = thumbTitle
            End Select

            ' Set dynamic focus to newly generated thumbnail
            SelectedThumbnailAngleIndex = slotToCapture

            ' Sync to primary ERP Thumbnail database holder
            ThumbnailSource = thumbImg
            ' The capture also becomes the thumbnail that is saved with the design.
            ThumbnailBase64 = thumbBase64

            ' Auto-increment the next capture slot cycle (1 -> 2 -> 3 -> 4 -> 1)
            NextCaptureThumbnailSlot = If(slotToCapture >= 4, 1, slotToCapture + 1)

            StatusMessage = $"Captured current 360° angle (Tilt {Math.Round(rotX):F0}°, Turn {Math.Round(rotY):F0}°) to Thumbnail Slot #{slotToCapture}!"
            IsSuccessMessage = True
        Catch ex As Exception
            StatusMessage = "Error capturing 360° angle to thumbnail: " & ex.Message
            IsSuccessMessage = False
        End Try
    End Sub

    ' Exports a rotating 360° GIF product presentation
    Private Sub ExecuteExportRotatingGif(param As Object)
        ' Writes a 16-frame rotation of the stored STL to a GIF file. The geometry is parsed once,
        ' and each frame is rendered from it.
        Try
            If String.IsNullOrWhiteSpace(StlFileBase64) Then
                MessageBox.Show("Please upload a 3D STL file first to export a 360° rotating presentation video (.GIF).",
                                "360° Presentation", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If

            Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog With {
                .Title = "Save 360° Rotating Product Presentation (Animated GIF)",
                .FileName = $"360_Presentation_{DesignCode.Replace("/", "_")}.gif",
                .Filter = "Animated GIF Presentation (*.gif)|*.gif"
            }

            If saveFileDialog.ShowDialog() = True Then
                IsBusy = True
                StatusMessage = "Rendering 360° rotating product presentation frames..."

                ' Fetch stone count
                Dim stoneCount As Integer = If(TotalStoneNos > 0, TotalStoneNos, 25)

                ' Render a 16-frame isometric rotation loop at tilt 18°, rotating 0° to 360°
                Dim stlBytes As Byte() = Convert.FromBase64String(StlFileBase64)

                ' Parse STL once for high-speed animation frames
                Dim triangles As System.Collections.Generic.List(Of System.Windows.Media.Media3D.Point3D) = Nothing
                Dim centerX As Double = 0, centerY As Double = 0, centerZ As Double = 0
                Dim sizeX As Double = 0, sizeY As Double = 0, sizeZ As Double = 0
                Dim tCount As Integer = 0
                Dim maxD As Double = 0
                MfgStlProcessor.ParseStlGeometry(stlBytes, triangles, centerX, centerY, centerZ, sizeX, sizeY, sizeZ, tCount, maxD)

                Dim gifEncoder As New System.Windows.Media.Imaging.GifBitmapEncoder()

                ' Generate 16 frames rotating 360°
                For i = 0 To 15
                    ' Frames turn in 22.5° steps from 0° to 337.5°, so the frame after the last
                    ' would repeat the first. The tilt is fixed at 18°, and frames are 240 px
                    ' square.
                    Dim rotAngleY As Double = i * 22.5 ' 360° / 16 frames = 22.5° per frame
                    Dim bi As System.Windows.Media.Imaging.RenderTargetBitmap = MfgStlProcessor.RenderRealisticProductImage(triangles, centerX, centerY, centerZ, sizeX, sizeY, sizeZ, 18.0, rotAngleY, 0.0, 240, 240, False, True, stoneCount)
                    gifEncoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bi))
                Next

                ' Write the animated GIF to disk
                Using writer As New System.IO.FileStream(saveFileDialog.FileName, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                    ' The file is created or replaced, and the stream is closed by the Using
                    ' block.
                    gifEncoder.Save(writer)
                End Using

                StatusMessage = $"360° Rotating Presentation saved to {System.IO.Path.GetFileName(saveFileDialog.FileName)}."
                IsSuccessMessage = True
            End If
        Catch ex As Exception
            MessageBox.Show("Error exporting 360° presentation: " & ex.Message, "Export Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Used by View Thumbnail Tab buttons to select a specific angle as the primary ERP Tag Thumbnail
    ''' </summary>
    Private Sub ExecuteSelectThumbnailAngle(param As Object)
        ' The command parameter is the slot number as text. A non-numeric or missing parameter
        ' does nothing.
        Dim angleIdx As Integer = 1
        If param IsNot Nothing AndAlso Integer.TryParse(param.ToString(), angleIdx) Then
            SelectedThumbnailAngleIndex = angleIdx

            ' The primary thumbnail changes only when the chosen slot holds an image. A number
            ' outside 1 to 4 matches no case and changes only the selected index.
            Select Case angleIdx
                Case 1
                    If ThumbnailAngle1Source IsNot Nothing Then
                        ThumbnailSource = ThumbnailAngle1Source
                        ThumbnailBase64 = ThumbnailAngle1Base64
                        StatusMessage = "Selected Angle 1 (3/4 Isometric View) as primary ERP Tag Thumbnail."
                    End If
                Case 2
                    If ThumbnailAngle2Source IsNot Nothing Then
                        ThumbnailSource = ThumbnailAngle2Source
                        ThumbnailBase64 = ThumbnailAngle2Base64
                        StatusMessage = "Selected Angle 2 (Front Profile View) as primary ERP Tag Thumbnail."
                    End If
                Case 3
                    If ThumbnailAngle3Source IsNot Nothing Then
                        ThumbnailSource = ThumbnailAngle3Source
                        ThumbnailBase64 = ThumbnailAngle3Base64
                        StatusMessage = "Selected Angle 3 (Side Profile View) as primary ERP Tag Thumbnail."
                    End If
                Case 4
                    If ThumbnailAngle4Source IsNot Nothing Then
                        ThumbnailSource = ThumbnailAngle4Source
                        ThumbnailBase64 = ThumbnailAngle4Base64
                        StatusMessage = "Selected Angle 4 (Top Crown View) as primary ERP Tag Thumbnail."
                    End If
            End Select

            IsSuccessMessage = True
        End If
    End Sub

    ''' <summary>
    ''' Prefers the STL: all four slots are rebuilt and their titles restored, and slot 1 becomes
    ''' primary. Without an STL, the design image is shrunk once and copied into the primary
    ''' thumbnail and all four slots, whose titles stay unchanged.
    ''' </summary>
    Private Sub ExecuteRegenerateThumbnail(param As Object)
        Try
            If Not String.IsNullOrWhiteSpace(StlFileBase64) Then
                Dim stlBytes As Byte() = Convert.FromBase64String(StlFileBase64)

                ' Use total stone count for realistic ERP estimation/rendering density
                Dim stoneCount As Integer = If(TotalStoneNos > 0, TotalStoneNos, 25)

                Dim result = MfgStlProcessor.ProcessStlBytes(stlBytes, StlFileName, DesignCode, QrId, Item, stoneCount)

                ' Re-populate the 4 multi-angle ERP thumbnails
                ThumbnailAngle1Source = result.ThumbnailAngle1Source
                ThumbnailAngle1Base64 = result.ThumbnailAngle1Base64
                ThumbnailAngle1Title = "1. 3/4 Isometric Hero View"

                ThumbnailAngle2Source = result.ThumbnailAngle2Source
                ThumbnailAngle2Base64 = result.ThumbnailAngle2Base64
                ThumbnailAngle2Title = "2. Front Profile (0°)"

                ThumbnailAngle3Source = result.ThumbnailAngle3Source
                ThumbnailAngle3Base64 = result.ThumbnailAngle3Base64
                ThumbnailAngle3Title = "3. Side Shank Profile (90°)"

                ThumbnailAngle4Source = result.ThumbnailAngle4Source
                ThumbnailAngle4Base64 = result.ThumbnailAngle4Base64
                ThumbnailAngle4Title = "4. Top Crown Setting (90°)"

                ' Reset SelectedThumbnailAngleIndex to 1 and primary holder
                ThumbnailSource = result.ThumbnailAngle1Source
                ThumbnailBase64 = result.ThumbnailAngle1Base64
                SelectedThumbnailAngleIndex = 1
                NextCaptureThumbnailSlot = 1

                StatusMessage = "All 4 Multi-Angle ERP Thumbnails re-generated from 3D STL model."
                IsSuccessMessage = True
            ElseIf OriginalImageSource IsNot Nothing Then
                ' The design image is scaled to at most 180 px, like the thumbnail made at image
                ' upload.
                Dim thumbTuple = CreateWpfThumbnail(OriginalImageSource, 180)
                ThumbnailBase64 = thumbTuple.Item1
                ThumbnailSource = thumbTuple.Item2
                ThumbnailAngle1Source = thumbTuple.Item2
                ThumbnailAngle1Base64 = thumbTuple.Item1
                ThumbnailAngle2Source = thumbTuple.Item2
                ThumbnailAngle2Base64 = thumbTuple.Item1
                ThumbnailAngle3Source = thumbTuple.Item2
                ThumbnailAngle3Base64 = thumbTuple.Item1
                ThumbnailAngle4Source = thumbTuple.Item2
                ThumbnailAngle4Base64 = thumbTuple.Item1

                StatusMessage = "ERP Thumbnails re-generated from Original Image."
                IsSuccessMessage = True
            Else
                StatusMessage = "Cannot regenerate: Load an STL model or Original Image first."
                IsSuccessMessage = False
            End If
        Catch ex As Exception
            StatusMessage = "Error regenerating thumbnail: " & ex.Message
            IsSuccessMessage = False
        End Try
    End Sub

    ''' <summary>
    ''' Empties the primary thumbnail and all slots. Titles and the capture counter are not reset.
    ''' </summary>
    Private Sub ExecuteClearThumbnail(param As Object)
        ThumbnailSource = Nothing
        ThumbnailBase64 = ""

        ThumbnailAngle1Source = Nothing
        ThumbnailAngle1Base64 = ""
        ThumbnailAngle2Source = Nothing
        ThumbnailAngle2Base64 = ""
        ThumbnailAngle3Source = Nothing
        ThumbnailAngle3Base64 = ""
        ThumbnailAngle4Source = Nothing
        ThumbnailAngle4Base64 = ""

        StatusMessage = "ERP Thumbnails cleared."
        IsSuccessMessage = True
    End Sub

    ' ==========================================
    ' VIRTUAL TRY-ON LOGIC IMPLEMENTATION
    ' ==========================================
    ''' <summary>
    ''' Synchronizes the active WearingPosition selection based on the design's ItemName.
    ''' </summary>
    Private Sub SyncWearingPositionFromItem(itemName As String)
        ' The first matching keyword group wins, and a name matching none leaves the selection
        ' unchanged. Setting the selection applies its preset fit and renders.
        If String.IsNullOrWhiteSpace(itemName) Then Return
        Dim lower = itemName.Trim().ToUpperInvariant()

        If lower.Contains("RING") Then
            SelectedWearingPosition = "Ring → Finger"
        ElseIf lower.Contains("NECK") OrElse lower.Contains("CHAIN") OrElse lower.Contains("PENDANT") OrElse lower.Contains("HARAM") OrElse lower.Contains("MANGALSUTRA") Then
            SelectedWearingPosition = "Necklace → Neck"
        ElseIf lower.Contains("BANGLE") OrElse lower.Contains("BRACELET") OrElse lower.Contains("KADA") OrElse lower.Contains("WRIST") Then
            SelectedWearingPosition = "Bangle → Wrist"
        ElseIf lower.Contains("EAR") OrElse lower.Contains("STUD") OrElse lower.Contains("JHUMKA") OrElse lower.Contains("DROP") Then
            SelectedWearingPosition = "Earrings → Ear"
        End If
    End Sub

    ''' <summary>
    ''' Positions defined per Wearing Location. (White studio-light default, 0% wastage, highly hyperreal)
    ''' </summary>
    Private Sub ApplyWearingPositionDefaults(positionName As String, autoRender As Boolean)
        ' Suppression makes the seven property writes below skip their own renders, and the
        ' Finally lifts it even on error. The single render happens afterwards, and only when
        ' autoRender is True.
        _suppressTryOnAutoRender = True
        Try
            Dim lower = (If(positionName, "")).ToUpperInvariant()

            ' Checked in this order: NECK, then BANGLE or WRIST, then EAR, and anything else gets
            ' the ring preset.
            If lower.Contains("NECK") Then
                ' Midway situated on chest/neck décollage with slight top-down tilt and low scale
                TryOnPosX = 50.0D
                TryOnPosY = 56.5D
                TryOnScale = 42.0D
                TryOnRotX = 14.0D
                TryOnRotY = 0.0D
                TryOnRotZ = 0.0D
                TryOnContactDepth = 72.0D
            ElseIf lower.Contains("BANGLE") OrElse lower.Contains("WRIST") Then
                ' Ideally situated at inner wrist / forearm with angled placement
                TryOnPosX = 55.5D
                TryOnPosY = 43.5D
                TryOnScale = 30.0D
                TryOnRotX = 24.0D
                TryOnRotY = 18.0D
                TryOnRotZ = -42.0D
                TryOnContactDepth = 80.0D
            ElseIf lower.Contains("EAR") Then
                ' Perfectly positioned flush over lobe
                TryOnPosX = 61.5D
                TryOnPosY = 45.5D
                TryOnScale = 20.0D
                TryOnRotX = 12.0D
                TryOnRotY = -14.0D
                TryOnRotZ = 4.0D
                TryOnContactDepth = 75.0D
            Else
                ' Default Ring → Finger
                TryOnPosX = 48.5D
                TryOnPosY = 54.5D
                TryOnScale = 23.5D
                TryOnRotX = 28.0D
                TryOnRotY = 18.0D
                TryOnRotZ = -38.0D
                TryOnContactDepth = 82.0D
            End If

            ' Sync target background photograph if currently using the generated model studio backdrop
            If UseGeneratedTryOnModel OrElse CustomTryOnModelSource Is Nothing Then
                ' The generated backdrop for the position replaces the background unless a custom
                ' photo is in use.
                TryOnModelPhotoSource = MfgStlProcessor.LoadGeneratedTryOnModelPhoto(positionName)
            End If
            _cachedTryOnJewelleryRender = Nothing
        Finally
            _suppressTryOnAutoRender = False
        End Try

        ' Runs after the flag is cleared so the render is not suppressed.
        If autoRender Then
            ExecuteRenderTryOn(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Selects a new Wearing Location and applies pre-calibrated highly-detailed custom coordinates & model images.
    ''' </summary>
    Private Sub ExecuteSelectWearingPosition(param As Object)
        ' A blank or missing parameter is ignored; otherwise the selection setter applies the
        ' preset and renders.
        If param IsNot Nothing Then
            Dim pos As String = param.ToString()
            If Not String.IsNullOrWhiteSpace(pos) Then
                SelectedWearingPosition = pos
                StatusMessage = $"Wearing position set to: {pos}. Model & fit calibrated."
                IsSuccessMessage = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Command to revert and utilize the built-in studio model preset.
    ''' </summary>
    Private Sub ExecuteUseGeneratedModel(param As Object)
        ' Switches the background to the generated photo for the current position. The custom
        ' photo stays in CustomTryOnModelSource.
        UseGeneratedTryOnModel = True
        TryOnModelPhotoSource = MfgStlProcessor.LoadGeneratedTryOnModelPhoto(SelectedWearingPosition)
        ExecuteRenderTryOn(Nothing)
        StatusMessage = $"Switched to Generated Studio Model for {SelectedWearingPosition}."
        IsSuccessMessage = True
    End Sub

    ''' <summary>
    ''' Action allowing users to attach their custom supplied model photographic image (hand, neck, ear).
    ''' </summary>
    Private Sub ExecuteBrowseTryOnModelPhoto(param As Object)
        Try
            Dim openFileDialog As New Microsoft.Win32.OpenFileDialog With {
                .Title = "Select Supplied Model Photograph (Hand / Neck / Wrist / Ear)",
                .Filter = "Image Files (*.jpg;*.jpeg;*.png;*.webp;*.bmp)|*.jpg;*.jpeg;*.png;*.webp;*.bmp|All Files (*.*)|*.*"
            }
            If openFileDialog.ShowDialog() = True Then
                ' The photo becomes both the stored custom photo and the active background, and
                ' generated mode is turned off.
                Dim modelImg As System.Windows.Media.Imaging.BitmapImage = MfgStlProcessor.ByteArrayToBitmapImage(IO.File.ReadAllBytes(openFileDialog.FileName))
                CustomTryOnModelSource = modelImg
                TryOnModelPhotoSource = modelImg
                UseGeneratedTryOnModel = False

                ' Auto-trigger initial model preview update
                ExecuteRenderTryOn(Nothing)

                StatusMessage = $"Supplied model photograph loaded ({IO.Path.GetFileName(openFileDialog.FileName)})."
                IsSuccessMessage = True
            End If
        Catch ex As Exception
            StatusMessage = "Error loading model photograph: " & ex.Message
            IsSuccessMessage = False
        End Try
    End Sub

    ''' <summary>
    ''' Resets current configuration parameters to the default built-in studio presets.
    ''' </summary>
    Private Sub ExecuteResetTryOnFit(param As Object)
        ' Reapplies the current position's preset position, scale, angles and background, then
        ' renders.
        ApplyWearingPositionDefaults(SelectedWearingPosition, True)
        StatusMessage = $"Reset jewellery position, scale, and 3D rotation for {SelectedWearingPosition}."
        IsSuccessMessage = True
    End Sub

    ''' <summary>
    ''' Re-renders the high-precision Virtual Try-On preview.
    ''' Uses caching to avoid re-rendering the heavy 3D model on every drag event.
    ''' </summary>
    Public Sub ExecuteRenderTryOn(param As Object)
        ' Builds the try-on composite: a background photo, a jewellery image, and the position,
        ' scale, Z angle and contact depth. Errors only update the status.
        Try
            ' Ensure background model photo is synchronized
            If TryOnModelPhotoSource Is Nothing Then
                TryOnModelPhotoSource = MfgStlProcessor.LoadGeneratedTryOnModelPhoto(SelectedWearingPosition)
            End If

            ' Reuse cached 3D jewellery render if available — only recalculate if it is nothing
            Dim jewelImg As System.Windows.Media.Imaging.BitmapSource = Me._cachedTryOnJewelleryRender
            ' The cached render is reused whenever present, so drags and slider moves that do not
            ' change the X or Y tilt only recomposite.
            If jewelImg Is Nothing Then
                If Not String.IsNullOrWhiteSpace(StlFileBase64) Then
                    ' Only an STL render is cached, at 520 px and the current X and Y tilt with
                    ' zero Z, using the grid's stone pieces or 25.
                    Dim stlBytes As Byte() = Convert.FromBase64String(StlFileBase64)
                    Dim stoneCount As Integer = If(TotalStoneNos > 0, TotalStoneNos, 25)
                    ' Render and cache at fixed angle — actual drag uses flat 2D scaling/rotation (no 3D re-render)
                    Me._cachedTryOnJewelleryRender = MfgStlProcessor.RenderJewelleryForTryOn(stlBytes, Me.TryOnRotX, Me.TryOnRotY, 0.0, 520, 520, stoneCount)
                    jewelImg = Me._cachedTryOnJewelleryRender
                ElseIf OriginalImageSource IsNot Nothing Then
                    ' Without an STL, the design image stands in. It is not cached, so the next
                    ' call checks the STL again.
                    jewelImg = OriginalImageSource
                End If
            End If

            ' Composite the final highly photorealistic simulation image
            Dim resultTuple = MfgStlProcessor.RenderVirtualTryOnComposite(TryOnModelPhotoSource, jewelImg, SelectedWearingPosition, Me.TryOnPosX, Me.TryOnPosY, Me.TryOnScale, Me.TryOnRotZ, Me.TryOnContactDepth, DesignCode, StlStatsText)
            ' Both the image and its base64 are kept so the composite can be exported or set as
            ' the main image.
            TryOnFinalImageSource = resultTuple.Item1
            TryOnFinalImageBase64 = resultTuple.Item2

            ' Provide positive status feedback if called explicitly
            If param IsNot Nothing AndAlso param.ToString() = "ExplicitButton" Then
                ' A status message appears only when the parameter is the text "ExplicitButton";
                ' property-driven renders pass Nothing and stay quiet.
                StatusMessage = $"Final realistic Try-On photograph rendered for {SelectedWearingPosition} with gold reflections, diamond sparkle & skin shadows."
                IsSuccessMessage = True
            End If
        Catch ex As Exception
            StatusMessage = "Error rendering Virtual Try-On: " & ex.Message
            IsSuccessMessage = False
        End Try
    End Sub

    ''' <summary>
    ''' Applies the generated try-on composite as the primary Design Image (switching to Tab 1 preview).
    ''' </summary>
    Private Sub ExecuteApplyTryOnAsMainImage(param As Object)
        ' Needs both the composite and its base64. The composite then becomes the saved design
        ' image under a name built from the design code.
        If TryOnFinalImageSource IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(TryOnFinalImageBase64) Then
            OriginalImageSource = TryOnFinalImageSource
            OriginalImageBase64 = TryOnFinalImageBase64
            OriginalImageFileName = $"TryOn_{DesignCode.Replace("/", "_")}.png"

            ' Transition to Tab 1 (Original Image) to display it!
            SelectedAssetTabIndex = 0

            StatusMessage = "Position-adjusted Virtual Try-On photograph set as Tab 1 Realistic Product Image."
            IsSuccessMessage = True
        End If
    End Sub

    ''' <summary>
    ''' Exports the final simulated photographic image to disk.
    ''' </summary>
    Private Sub ExecuteExportTryOnImage(param As Object)
        ' Renders first if no composite exists yet. If rendering still gives nothing, it returns
        ' without a dialog.
        Try
            If String.IsNullOrWhiteSpace(TryOnFinalImageBase64) Then
                ExecuteRenderTryOn(Nothing)
            End If
            If String.IsNullOrWhiteSpace(TryOnFinalImageBase64) Then Return

            Dim saveFileDialog As New Microsoft.Win32.SaveFileDialog With {
                .Title = "Save Realistic Virtual Try-On Photograph",
                .FileName = $"TryOn_{DesignCode.Replace("/", "_")}.png",
                .Filter = "PNG High-Res Image (*.png)|*.png|JPEG Image (*.jpg)|*.jpg"
            }

            If saveFileDialog.ShowDialog() = True Then
                Dim imgBytes As Byte() = Convert.FromBase64String(TryOnFinalImageBase64)
                IO.File.WriteAllBytes(saveFileDialog.FileName, imgBytes)
                StatusMessage = $"Virtual Try-On photograph saved to {IO.Path.GetFileName(saveFileDialog.FileName)}."
                IsSuccessMessage = True
            End If
        Catch ex As Exception
            MessageBox.Show("Error saving Try-On image: " & ex.Message, "Export Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ' ==========================================
    ' IMAGE RESIZING / THUMBNAIL GENERATING HELPER
    ' ==========================================
    Private Function CreateWpfThumbnail(sourceBmp As System.Windows.Media.Imaging.BitmapSource, maxDimension As Integer) As (String, System.Windows.Media.Imaging.BitmapImage)
        ' Shrinks only, keeping the aspect ratio. For example, 720 by 480 with a limit of 180 uses
        ' min(0.25, 0.375) = 0.25, giving 180 by 120. Smaller images keep scale 1.0 but are still
        ' re-encoded as PNG.
        Dim scaleFactor As Double = 1.0
        If sourceBmp.PixelWidth > maxDimension OrElse sourceBmp.PixelHeight > maxDimension Then
            scaleFactor = Math.Min(CDbl(maxDimension) / sourceBmp.PixelWidth, CDbl(maxDimension) / sourceBmp.PixelHeight)
        End If

        Dim transformed As New System.Windows.Media.Imaging.TransformedBitmap(sourceBmp, New System.Windows.Media.ScaleTransform(scaleFactor, scaleFactor))
        Dim encoder As New System.Windows.Media.Imaging.PngBitmapEncoder()
        encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(transformed))

        Using memStream As New IO.MemoryStream()
            encoder.Save(memStream)
            Dim bytes As Byte() = memStream.ToArray()
            Dim b64 As String = Convert.ToBase64String(bytes)

            ' Decodes from its own stream over the PNG bytes. OnLoad reads it at EndInit, so
            ' disposing the encoding stream afterwards does not affect the result.
            Dim bmpOut As New System.Windows.Media.Imaging.BitmapImage()
            bmpOut.BeginInit()
            bmpOut.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
            bmpOut.StreamSource = New IO.MemoryStream(bytes)
            bmpOut.EndInit()
            bmpOut.Freeze()

            Return (b64, bmpOut)
        End Using
    End Function

    Private Function FormatFileSize(bytes As Long) As String
        ' Uses 1024-based steps: 0 gives "0 B", 512 gives "512 B", 1536 gives "1.5 KB", and
        ' 3,145,728 gives "3.00 MB".
        If bytes <= 0 Then Return "0 B"
        If bytes < 1024 Then Return CStr(bytes) & " B"
        If bytes < 1024 * 1024 Then Return (bytes / 1024.0).ToString("F1") & " KB"
        Return (bytes / (1024.0 * 1024.0)).ToString("F2") & " MB"
    End Function

    ' ==========================================
    ' RESET / CLEAR LARGE PAGE
    ' ==========================================
    Private Sub ExecuteResetForm(param As Object)
        ' Clearing Item and Category through their setters rebuilds the code and refilters the
        ' history; the code is rebuilt again once edit mode is off and the lookups reload.
        Item = ""
        Category = ""
        Metal = "GOLD"
        CaratPurity = "18K"
        GrossWt = 0D
        GrossWtText = ""
        NetWt = 0D

        ' The grid is left empty here; LoadLookupsAndNextCodes recalculates with no rows, and
        ' EnsureInitialRow then adds the blank row.
        Stones.Clear()
        FastStoneNos = 0
        FastTotalStoneWgt = 0D

        OriginalImageSource = Nothing
        OriginalImageBase64 = ""
        OriginalImageFileName = ""
        StlFileName = ""
        StlFileSize = 0
        StlFileBase64 = ""
        StlStatsText = ""
        TechChartFileName = ""
        TechChartFileType = ""
        TechChartFileSize = 0
        TechChartBase64 = ""
        TechChartImageSource = Nothing
        ThumbnailSource = Nothing
        ThumbnailBase64 = ""
        ThumbnailAngle1Source = Nothing
        ThumbnailAngle1Base64 = ""
        ThumbnailAngle2Source = Nothing
        ThumbnailAngle2Base64 = ""
        ThumbnailAngle3Source = Nothing
        ThumbnailAngle3Base64 = ""
        ThumbnailAngle4Source = Nothing
        ThumbnailAngle4Base64 = ""
        Active3dModel = Nothing

        ' Reset Try-On state
        _cachedTryOnJewelleryRender = Nothing
        TryOnDimensionsText = "No 3D STL Loaded (Upload STL for exact mm calibration)"

        ' Edit mode must end before the reload so that the rebuilt code uses the next new
        ' sequence, not the edited design's.
        Me._editingDesignId = 0
        Me._editingDesignSeq = 0
        OnPropertyChanged(NameOf(IsEditMode))
        OnPropertyChanged(NameOf(SaveButtonCaption))

        StatusMessage = ""
        ' Reloading also fetches a fresh QR id and history. Try-on fit, thumbnail titles and the
        ' capture slot are not reset.
        LoadLookupsAndNextCodes()
        EnsureInitialRow()
    End Sub

    ' ==========================================
    ' 10. SAVING COMMAND
    ' ==========================================
    Private Sub ExecuteSaveDesign(param As Object)
        ' Validates, builds the design model and saves it through the service. It then shows the
        ' returned code and QR id, leaves edit mode, fetches the next code and reloads history;
        ' the form fields themselves are kept.
        Try
            ' Validation
            If String.IsNullOrWhiteSpace(Item) Then
                MessageBox.Show("Please select or enter an Item.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            If String.IsNullOrWhiteSpace(Category) Then
                MessageBox.Show("Please select or enter a Category.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            If GrossWt <= 0D Then
                MessageBox.Show("Gross Weight must be greater than zero.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            ' Validate Construction Stone Rows
            For idx As Integer = 0 To Stones.Count - 1
                ' Rows are checked in order, and the first bad row stops the save with its
                ' one-based number.
                Dim s As MfgDesignStoneModel = Stones(idx)
                ' Any "+" is removed from the name, so "Ruby+" is saved as "Ruby"; the row itself
                ' is updated too.
                Dim cleanedName As String = (If(s.StoneName, "")).Replace("+", "").Trim()
                If s.StoneName <> cleanedName Then
                    s.StoneName = cleanedName
                End If

                Dim hasName As Boolean = Not String.IsNullOrWhiteSpace(cleanedName)
                Dim hasWeight As Boolean = s.StoneWeight > 0D
                Dim hasQty As Boolean = s.StoneNos > 0 OrElse s.StoneSizeMm > 0D

                ' A named row needs a weight above zero. An unnamed row may not carry weight,
                ' pieces or size. A row that is entirely empty passes here and is skipped below.
                If hasName AndAlso Not hasWeight Then
                    MessageBox.Show($"Stone row #{idx + 1} ('{cleanedName}') has no Stone Weight. Please enter a Stone Weight > 0 or remove the row.",
                                    "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                ElseIf Not hasName AndAlso (hasWeight OrElse hasQty) Then
                    MessageBox.Show($"Stone row #{idx + 1} has weight/quantity entered without a Stone Name. Please select a Stone Name or clear the row.",
                                    "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
            Next

            ' From here on the Finally block clears the busy flag, whether or not the save
            ' succeeds.
            IsBusy = True
            Dim isEdit = (_editingDesignId > 0)

            ' Recalculate totals before saving
            RecalculateTotalsAndNetWt()
            ' The code is rebuilt from the current item and category. In edit mode it keeps the
            ' design's own sequence, and for a new design it uses the next sequence.
            UpdateDesignCodeFromItemAndCategory()

            ' Populate MfgDesignModel
            Dim u As New MfgDesignModel With {
                .DesignId = _editingDesignId,
                .DesignCode = DesignCode,
                .QrId = QrId,
                .ItemName = Item.Trim(),
                .CategoryName = Category.Trim(),
                .MetalName = Metal,
                .CaratPurity = CaratPurity,
                .GrossWt = GrossWt,
                .NetWt = NetWt,
                .DiamondCts = TotalDiamondStnWgt,
                .ColorCts = TotalColourStnWgt,
                .TotalStonePcs = TotalStoneNos,
                .ImageBase64 = OriginalImageBase64,
                .StlFileName = StlFileName,
                .StlFileSize = StlFileSize,
                .StlFileBase64 = StlFileBase64,
                .TechChartName = TechChartFileName,
                .TechChartType = TechChartFileType,
                .TechChartBase64 = TechChartBase64,
                .ThumbnailBase64 = ThumbnailBase64,
                .Description = $"{Item} - {Category}"
            }

            ' Populate Stones details
            For Each s In Stones
                ' Only rows with a name and a positive weight are sent; the row objects themselves
                ' are added, not copies.
                Dim cleanName = (If(s.StoneName, "")).Replace("+", "").Trim()
                ' Skip rows without a stone name or stone weight
                If String.IsNullOrWhiteSpace(cleanName) OrElse s.StoneWeight <= 0D Then Continue For

                s.StoneName = cleanName

                ' The design's Stones collection receives the grid rows directly.
                u.Stones.Add(s)
            Next

            ' Call the database BizObject service
            Dim res = _service.SaveDesign(u)
            ' The result's third and fourth values replace the displayed code and QR id, and its
            ' second value is shown in the status.
            DesignCode = res.Item3
            QrId = res.Item4

            StatusMessage = $"Success! {res.Item2} Design Code: {res.Item3} | QrID: {res.Item4}"
            IsSuccessMessage = True

            ' Verification messages
            Dim uploadedAssets As String = ""
            ' The summary lists each asset present at save time, using the same flags the screen
            ' shows.
            If HasOriginalImage Then uploadedAssets &= "• Original Image Attached" & Environment.NewLine
            If HasStlFile Then uploadedAssets &= $"• 3D STL Attached: {StlFileName} ({StlFileSizeFormatted})" & Environment.NewLine
            If HasTechChart Then uploadedAssets &= $"• Technical Chart Attached: {TechChartFileName}" & Environment.NewLine
            If HasThumbnail Then uploadedAssets &= "• ERP Tag Thumbnail Generated" & Environment.NewLine

            MessageBox.Show($"Design successfully saved and QR ID registered!{Environment.NewLine}{Environment.NewLine}" &
                            $"Design Code: {res.Item3}{Environment.NewLine}" &
                            $"QR ID: {res.Item4}{Environment.NewLine}" &
                            $"Net Wt: {NetWt:F3} g (Gross Wt: {GrossWt:F3} g - Stones: {TotalStoneWgtGrams:F3} g){Environment.NewLine}{Environment.NewLine}" &
                            $"CAD/CAM Assets Registered:{Environment.NewLine}{uploadedAssets}",
                            "Design Creation Completed", MessageBoxButton.OK, MessageBoxImage.Information)

            ' Clear edit mode
            _editingDesignId = 0
            ' After a save the form stays filled but edit mode ends, so a further save sends
            ' DesignId 0 again.
            _editingDesignSeq = 0
            OnPropertyChanged(NameOf(IsEditMode))
            OnPropertyChanged(NameOf(SaveButtonCaption))

            ' Get the next sequence from the database
            Dim codes = _service.GetNextDesignCode()
            ' The QR id and sequence for the next design come straight from the service again,
            ' rather than from counting.
            QrId = codes.Item2
            _nextDesignSeq = ExtractSeqFromCode(codes.Item1, codes.Item2)

            ' Reload history lists
            LoadDesignHistoryList()
            ' Rebuilt after the history reload, which may have raised the sequence to at least the
            ' history count plus one.
            UpdateDesignCodeFromItemAndCategory()

        Catch ex As Exception
            StatusMessage = "Save Failed: " & ex.Message
            IsSuccessMessage = False
            MessageBox.Show("Failed to save design: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            IsBusy = False
        End Try
    End Sub

End Class

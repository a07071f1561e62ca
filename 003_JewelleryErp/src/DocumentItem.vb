' Holds one stored document attached to a purchase: its bill details, audit text and file content
' kept as a base64 string. The file kind is worked out from the MIME type or the file name, and
' the size is shown as a readable string. Image previews are built lazily from the base64 content
' by shared helpers on DocumentUploadViewModel. Setters raise change notices for dependent
' read-only properties, so bindings to IsPdf, IsImage, FileSizeFormatted and the previews re-read
' them when their inputs change. Changing FileBase64 drops both cached previews.
Imports System.Windows.Media

Imports JewelleryErp.DocumentUploadViewModel

Public Class DocumentItem
    Inherits ViewModelBase

    Private _docId As Long
    Private _purchaseId As Long
    Private _billInvoiceNo As String = ""
    Private _docName As String = ""
    ''' <summary>
    ''' Defaults make a new item count as a JPEG image until a MIME type or a name ending in .pdf
    ''' says otherwise.
    ''' </summary>
    Private _docType As String = "PURCHASE"
    Private _mimeType As String = "image/jpeg"
    Private _fileSize As Long
    Private _remarks As String = ""
    Private _createdAtFormatted As String = ""
    Private _createdBy As String = ""

    ' Stored as base64 string
    Private _fileBase64 As String = ""

    ' Thumbnail / full image for preview (not persisted; computed from FileBase64)
    Private _thumbnail As ImageSource
    ''' <summary>
    ''' Both previews are caches. Nothing means not built yet, or cleared because FileBase64
    ''' changed.
    ''' </summary>
    Private _fullImage As ImageSource

    Public Property DocId As Long
        Get
            Return _docId
        End Get
        Set(value As Long)
            SetProperty(_docId, value, "DocId")
        End Set
    End Property

    Public Property PurchaseId As Long
        Get
            Return _purchaseId
        End Get
        Set(value As Long)
            SetProperty(_purchaseId, value, "PurchaseId")
        End Set
    End Property

    Public Property BillInvoiceNo As String
        Get
            Return _billInvoiceNo
        End Get
        Set(value As String)
            SetProperty(_billInvoiceNo, value, "BillInvoiceNo")
        End Set
    End Property

    Private _billDateFormatted As String = ""
    Public Property BillDateFormatted As String
        Get
            Return _billDateFormatted
        End Get
        Set(value As String)
            SetProperty(_billDateFormatted, value, "BillDateFormatted")
        End Set
    End Property

    Private _trDateFormatted As String = ""
    Public Property TrDateFormatted As String
        Get
            Return _trDateFormatted
        End Get
        Set(value As String)
            SetProperty(_trDateFormatted, value, "TrDateFormatted")
        End Set
    End Property

    Public Property DocName As String
        Get
            Return _docName
        End Get
        Set(value As String)
            ' IsPdf also reads the file name, so renaming can switch the item between the PDF and
            ' image views.
            If SetProperty(_docName, value, "DocName") Then
                OnPropertyChanged("IsPdf")
                OnPropertyChanged("IsImage")
            End If
        End Set
    End Property

    Public Property DocType As String
        Get
            Return _docType
        End Get
        Set(value As String)
            SetProperty(_docType, value, "DocType")
        End Set
    End Property

    Public Property MimeType As String
        Get
            Return _mimeType
        End Get
        Set(value As String)
            If SetProperty(_mimeType, value, "MimeType") Then
                OnPropertyChanged("IsPdf")
                OnPropertyChanged("IsImage")
            End If
        End Set
    End Property

    Public ReadOnly Property IsPdf As Boolean
        Get
            ' The MIME type is checked first by case-insensitive substring, so "application/pdf"
            ' matches. A blank MIME type falls through to the extension check on DocName.
            If Not String.IsNullOrWhiteSpace(_mimeType) Then
                If _mimeType.IndexOf("pdf", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            End If
            If Not String.IsNullOrWhiteSpace(_docName) Then
                If _docName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property IsImage As Boolean
        Get
            ' Any document that is not a PDF counts as an image, including types such as plain
            ' text.
            Return Not IsPdf
        End Get
    End Property

    Public Property FileSize As Long
        Get
            Return _fileSize
        End Get
        Set(value As Long)
            If SetProperty(_fileSize, value, "FileSize") Then
                OnPropertyChanged("FileSizeFormatted")
            End If
        End Set
    End Property

    Public ReadOnly Property FileSizeFormatted As String
        Get
            ' Zero or negative sizes show "0 KB". For example, 500 shows "500 B", 1536 shows "1.5
            ' KB" and 3145728 shows "3 MB".
            If _fileSize <= 0 Then Return "0 KB"
            If _fileSize < 1024 Then Return $"{_fileSize} B"
            If _fileSize < 1024 * 1024 Then Return $"{Math.Round(_fileSize / 1024.0, 1)} KB"
            Return $"{Math.Round(_fileSize / (1024.0 * 1024.0), 2)} MB"
        End Get
    End Property

    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            SetProperty(_remarks, value, "Remarks")
        End Set
    End Property

    Public Property CreatedAtFormatted As String
        Get
            Return _createdAtFormatted
        End Get
        Set(value As String)
            SetProperty(_createdAtFormatted, value, "CreatedAtFormatted")
        End Set
    End Property

    Public Property CreatedBy As String
        Get
            Return _createdBy
        End Get
        Set(value As String)
            SetProperty(_createdBy, value, "CreatedBy")
        End Set
    End Property

    Public Property FileBase64 As String
        Get
            Return _fileBase64
        End Get
        Set(value As String)
            ' The previews must be cleared here, or the getters would keep returning images
            ' decoded from the old content.
            If SetProperty(_fileBase64, value, "FileBase64") Then
                ' Clear cached previews when source data changes
                _thumbnail = Nothing
                _fullImage = Nothing

                ' These notices make bindings call the getters again, which rebuild the previews
                ' from the new data on demand.
                OnPropertyChanged("Thumbnail")
                OnPropertyChanged("FullImage")
                OnPropertyChanged("IsPdf")
                OnPropertyChanged("IsImage")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Thumbnail image (lazy), only for images.
    ''' </summary>
    Public Property Thumbnail As ImageSource
        Get
            ' A PDF never yields a thumbnail, even one assigned through the setter.
            If IsPdf Then Return Nothing
            If _thumbnail Is Nothing AndAlso Not String.IsNullOrWhiteSpace(_fileBase64) Then
                ' The thumbnail is decoded once on first read and then reused. With empty content
                ' nothing is cached, and each read returns Nothing.
                _thumbnail = DocumentUploadViewModel.CreateThumbnailFromBase64(_fileBase64, 120)
            End If
            Return _thumbnail
        End Get
        Set(value As ImageSource)
            ' An image assigned here is kept only until FileBase64 next changes, because that
            ' change resets the cache.
            SetProperty(_thumbnail, value, "Thumbnail")
        End Set
    End Property

    ''' <summary>
    ''' Full image (lazy), only for images.
    ''' </summary>
    Public Property FullImage As ImageSource
        Get
            If IsPdf Then Return Nothing
            If _fullImage Is Nothing AndAlso Not String.IsNullOrWhiteSpace(_fileBase64) Then
                ' The full image is decoded separately from the thumbnail, so showing a list of
                ' thumbnails does not decode full images until one is read.
                _fullImage = DocumentUploadViewModel.LoadImageFromBase64(_fileBase64)
            End If
            Return _fullImage
        End Get
        Set(value As ImageSource)
            SetProperty(_fullImage, value, "FullImage")
        End Set
    End Property
End Class

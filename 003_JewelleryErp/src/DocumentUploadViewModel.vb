' Backs a WPF window that lists, previews, uploads, crops, exports and deletes the scanned
' documents attached to one purchase bill, identified by the purchase id and invoice number given
' to the constructor. Every database round trip goes through the helper's ExecuteDocSave with an
' op_mode of GET_DOCS, SAVE_DOC or DELETE_DOC. Each successful upload or delete ends in
' LoadDocuments, which rebuilds DocumentsList and selects its last row. Selecting a document sets
' SelectedImageSource, which raises the visibility flags the view binds to; zoom and rotation are
' reset whenever the selection changes. Uploaded, pasted and cropped images are re-encoded as JPEG
' no larger than 1920 pixels on a side, while PDFs are stored as their raw bytes, and both travel
' as Base64 text.
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Collections.ObjectModel
Imports System.Windows.Input

Partial Public Class DocumentUploadViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Key of the purchase whose documents are listed; sent as purchase_id with every GET_DOCS and
    ''' SAVE_DOC call.
    ''' </summary>
    Private _purchaseId As Long
    Public Property PurchaseId As Long
        Get
            Return _purchaseId
        End Get
        Set(value As Long)
            SetProperty(_purchaseId, value)
        End Set
    End Property

    ''' <summary>
    ''' Sent as bill_invoice_no with loads and saves. SaveSelectedImageAs prefers it over the
    ''' document's own invoice number when it builds a file name. The constructor turns a null
    ''' argument into an empty string.
    ''' </summary>
    Private _billInvoiceNo As String = ""
    Public Property BillInvoiceNo As String
        Get
            Return _billInvoiceNo
        End Get
        Set(value As String)
            SetProperty(_billInvoiceNo, value)
        End Set
    End Property

    ''' <summary>
    ''' Raw bill date with no public property. It stays unformatted so saves can send it as
    ''' yyyy-MM-dd while the view shows the dd-MM-yyyy text in BillDateFormatted.
    ''' </summary>
    Private _billDate As Date = Date.Today

    Private _billDateFormatted As String = ""
    Public Property BillDateFormatted As String
        Get
            Return _billDateFormatted
        End Get
        Set(value As String)
            SetProperty(_billDateFormatted, value)
        End Set
    End Property

    ''' <summary>
    ''' Display-only; nothing in this class sends it to the database.
    ''' </summary>
    Private _supplierName As String = ""
    Public Property SupplierName As String
        Get
            Return _supplierName
        End Get
        Set(value As String)
            SetProperty(_supplierName, value)
        End Set
    End Property

    ''' <summary>
    ''' LoadDocuments replaces this collection as a whole instead of editing it in place, so
    ''' HasNoDocuments has to be raised separately after each replacement.
    ''' </summary>
    Private _documentsList As ObservableCollection(Of DocumentItem) = New ObservableCollection(Of DocumentItem)
    Public Property DocumentsList As ObservableCollection(Of DocumentItem)
        Get
            Return _documentsList
        End Get
        Set(value As ObservableCollection(Of DocumentItem))
            SetProperty(_documentsList, value)
        End Set
    End Property

    Private _selectedDocument As DocumentItem
    Public Property SelectedDocument As DocumentItem
        Get
            Return _selectedDocument
        End Get
        Set(value As DocumentItem)
            ' The dependent flags and the zoom reset run only when SetProperty reports a change.
            ' LoadDocuments clears the backing field first so that re-selecting still reaches this
            ' branch.
            If SetProperty(_selectedDocument, value) Then
                ' Update the SelectedImageSource for preview
                If value IsNot Nothing AndAlso value.IsImage Then
                    ' Only image documents get a preview source. For a PDF, or for an image whose
                    ' FullImage is Nothing, the source becomes Nothing and HasSelectedDocument
                    ' then depends on IsPdf alone.
                    SelectedImageSource = value.FullImage
                Else
                    SelectedImageSource = Nothing
                End If
                ' Each new selection starts at 75% zoom and no rotation, so a rotation applied to
                ' the previous document does not carry over.
                ResetZoomAndRotation()
                OnPropertyChanged(NameOf(HasSelectedDocument))
                OnPropertyChanged(NameOf(HasNoSelectedDocument))
                OnPropertyChanged(NameOf(IsNormalPreviewVisible))
                OnPropertyChanged(NameOf(IsPdfSelected))
                OnPropertyChanged(NameOf(IsImageSelected))
                OnPropertyChanged(NameOf(HasNoDocuments))
            End If
        End Set
    End Property

    ''' <summary>
    ''' True for a selected PDF, or for a selected image that has produced a preview source. An
    ''' image document whose bytes gave no ImageSource counts as no selection, which is why
    ''' SelectedImageSource's setter re-raises this flag.
    ''' </summary>
    Public ReadOnly Property HasSelectedDocument As Boolean
        Get
            Return _selectedDocument IsNot Nothing AndAlso (_selectedImageSource IsNot Nothing OrElse _selectedDocument.IsPdf)
        End Get
    End Property

    Public ReadOnly Property HasNoSelectedDocument As Boolean
        Get
            Return Not HasSelectedDocument
        End Get
    End Property

    ''' <summary>
    ''' Treats a Nothing list the same as an empty one.
    ''' </summary>
    Public ReadOnly Property HasNoDocuments As Boolean
        Get
            Return _documentsList Is Nothing OrElse _documentsList.Count = 0
        End Get
    End Property

    Private _selectedImageSource As ImageSource
    Public Property SelectedImageSource As ImageSource
        Get
            Return _selectedImageSource
        End Get
        Set(value As ImageSource)
            ' The dependent flags are raised whether or not SetProperty sees a change, so
            ' reassigning the same source still refreshes them.
            SetProperty(_selectedImageSource, value)
            OnPropertyChanged(NameOf(HasSelectedDocument))
            OnPropertyChanged(NameOf(HasNoSelectedDocument))
            OnPropertyChanged(NameOf(IsNormalPreviewVisible))
            OnPropertyChanged(NameOf(IsPdfSelected))
            OnPropertyChanged(NameOf(IsImageSelected))
        End Set
    End Property

    ''' <summary>
    ''' Each long-running operation sets this at its start and clears it in a Finally block, so an
    ''' exception does not leave it set.
    ''' </summary>
    Private _isBusy As Boolean = False
    Public Property IsBusy As Boolean
        Get
            Return _isBusy
        End Get
        Set(value As Boolean)
            SetProperty(_isBusy, value)
        End Set
    End Property

    Private _statusMessage As String = ""
    Public Property StatusMessage As String
        Get
            Return _statusMessage
        End Get
        Set(value As String)
            SetProperty(_statusMessage, value)
        End Set
    End Property

    ''' <summary>
    ''' While true, IsNormalPreviewVisible is False. StartCrop sets it, and CancelCrop or a
    ''' successful SaveCroppedDocument clears it.
    ''' </summary>
    Private _isCropping As Boolean = False
    Public Property IsCropping As Boolean
        Get
            Return _isCropping
        End Get
        Set(value As Boolean)
            If SetProperty(_isCropping, value) Then
                OnPropertyChanged(NameOf(IsNormalPreviewVisible))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The plain preview shows only for an image that has a preview source and is not being
    ''' cropped; PDFs go through the separate open-PDF commands.
    ''' </summary>
    Public ReadOnly Property IsNormalPreviewVisible As Boolean
        Get
            Return HasSelectedDocument AndAlso Not _isCropping AndAlso Not IsPdfSelected
        End Get
    End Property

    Public ReadOnly Property IsPdfSelected As Boolean
        Get
            Return _selectedDocument IsNot Nothing AndAlso _selectedDocument.IsPdf
        End Get
    End Property

    Public ReadOnly Property IsImageSelected As Boolean
        Get
            Return _selectedDocument IsNot Nothing AndAlso _selectedDocument.IsImage
        End Get
    End Property

    ' Zoom and Rotate member values
    Private _zoomLevel As Double = 0.75
    ''' <summary>
    ''' Clamped to the range 10% to 500%. A ZoomIn from 4.9 yields 5.1, which is stored as 5.0, and
    ''' a ZoomOut from 0.2 yields about 0.0, which is stored as 0.1. FitToScreen applies its own
    ''' tighter 300% ceiling before assigning.
    ''' </summary>
    Public Property ZoomLevel As Double
        Get
            Return _zoomLevel
        End Get
        Set(value As Double)
            Dim newZoom As Double = Math.Max(0.1, Math.Min(5.0, value))
            SetProperty(_zoomLevel, newZoom)
            ' Raised here because ZoomPercentFormatted is computed from the field and has no
            ' setter of its own.
            OnPropertyChanged(NameOf(ZoomPercentFormatted))
        End Set
    End Property

    Public ReadOnly Property ZoomPercentFormatted As String
        Get
            ' Rounds the factor to a whole percent, e.g. 0.75 becomes "75%" and 1.234 becomes
            ' "123%".
            Return $"{Math.Round(_zoomLevel * 100)}%"
        End Get
    End Property

    Private _rotationAngle As Double = 0
    Public Property RotationAngle As Double
        Get
            Return _rotationAngle
        End Get
        Set(value As Double)
            ' Mod makes repeated clockwise turns cycle 0, 90, 180, 270, 0, so 270 + 90 = 360 is
            ' stored as 0. A negative input keeps its sign, e.g. -90 stays -90.
            SetProperty(_rotationAngle, value Mod 360)
        End Set
    End Property

    Public Event RequestFitToScreen As Action

    ''' <summary>
    ''' Always turns by 90 degrees, so through this path the angle only takes the four values that
    ''' FitToScreen's swap check and StartCrop's bake step handle.
    ''' </summary>
    Public Sub RotateClockwise()
        RotationAngle += 90
    End Sub

    Public Sub StartCrop()
        ' Cropping needs a bitmap preview. A PDF or an image that produced no preview stops here
        ' with a message, and crop mode is not entered.
        If SelectedDocument Is Nothing OrElse SelectedImageSource Is Nothing Then
            MessageBox.Show("Please select a document image to crop.", "Crop Document", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' We can only crop un-rotated images seamlessly for this immediate version
        ' If there's an active rotation, bake the rotation into the bitmap first.
        If RotationAngle Mod 360 <> 0 Then
            ' Wrapping the preview in a TransformedBitmap rotates the pixels themselves, so the
            ' crop area the user draws matches what they see. If the source is not a BitmapSource,
            ' the rotation is simply dropped.
            Dim bitmap = TryCast(SelectedImageSource, BitmapSource)
            If bitmap IsNot Nothing Then
                Dim rotate As New RotateTransform(RotationAngle)
                ' We need to render the rotation before allowing the user to draw on the crop regions
                Dim transformedBitmap As New TransformedBitmap(bitmap, rotate)
                SelectedImageSource = transformedBitmap
            End If
            ' Zeroed after baking so the view does not rotate the already-rotated bitmap a second
            ' time. Because the source is replaced directly rather than through SelectedDocument,
            ' zoom is left as it was.
            RotationAngle = 0
        End If

        IsCropping = True
        StatusMessage = "Drag edges or corners to crop document sides. Click Apply to save."
    End Sub

    ''' <summary>
    ''' Only leaves crop mode. A rotation baked in by StartCrop stays in the preview source until
    ''' the selection changes.
    ''' </summary>
    Public Sub CancelCrop()
        IsCropping = False
        StatusMessage = "Crop cancelled."
    End Sub

    ''' <summary>
    ''' Goes through the property setters so clamping, Mod and change notifications all apply; 0.75
    ''' matches the field's initial zoom.
    ''' </summary>
    Public Sub ResetZoomAndRotation()
        ZoomLevel = 0.75
        RotationAngle = 0
    End Sub

    ''' <summary>
    ''' Picks the largest zoom at which the whole image fits the viewport minus 36 units of padding,
    ''' capped at 300%. Example: a 2000x1000 image in an 836x536 viewport gives padded 800x500 and
    ''' scales 0.4 and 0.5, so zoom is 0.4. Rotated 90 degrees, the image counts as 1000x2000,
    ''' giving min(0.8, 0.25) = 0.25.
    ''' </summary>
    Public Sub FitToScreen(viewportWidth As Double, viewportHeight As Double)
        Dim bitmap = TryCast(SelectedImageSource, BitmapSource)
        If bitmap Is Nothing OrElse viewportWidth <= 0 OrElse viewportHeight <= 0 Then
            ' With no bitmap, as for a PDF selection, or with a viewport that has no positive
            ' size, zoom falls back to 100%.
            ZoomLevel = 1.0
            Return
        End If

        Dim imgWidth As Double = bitmap.PixelWidth
        Dim imgHeight As Double = bitmap.PixelHeight

        ' Account for 90/270 degrees rotation
        If CInt(RotationAngle) Mod 180 <> 0 Then
            Dim temp As Double = imgWidth
            imgWidth = imgHeight
            imgHeight = temp
        End If

        ' Each padded side is floored at 100 so a tiny or collapsed viewport never yields a zero
        ' or negative scale.
        Dim paddedWidth As Double = Math.Max(100, viewportWidth - 36)
        Dim paddedHeight As Double = Math.Max(100, viewportHeight - 36)

        Dim scaleX As Double = paddedWidth / imgWidth
        Dim scaleY As Double = paddedHeight / imgHeight

        Dim newZoom As Double = Math.Min(scaleX, scaleY)
        ZoomLevel = Math.Max(0.1, Math.Min(3.0, newZoom))
    End Sub

    ''' <summary>
    ''' An Async Sub, so the view can call it directly. It captures the selected document first, so
    ''' changing the selection during the awaits still updates the document that was cropped.
    ''' Documents with DocId 0 or less have no stored record and are ignored.
    ''' </summary>
    Public Async Sub SaveCroppedDocument(croppedBitmap As BitmapSource)
        If SelectedDocument Is Nothing OrElse SelectedDocument.DocId <= 0 Then Return
        Dim doc As DocumentItem = SelectedDocument

        Try
            IsBusy = True
            StatusMessage = "Applying crop & saving document..."

            Dim imageBytes As Byte()
            Using ms As New MemoryStream()
                ' Encodes the cropped bitmap to JPEG bytes first, so it can go through
                ' CompressImageStream like any uploaded file.
                Dim encoder As New System.Windows.Media.Imaging.JpegBitmapEncoder()
                encoder.QualityLevel = 85
                encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(croppedBitmap))
                encoder.Save(ms)
                imageBytes = ms.ToArray()
            End Using

            ' Yields back to the dispatcher briefly, letting the busy state and status text render
            ' before compression starts.
            Await Task.Delay(100)

            Dim b64Str As String = ""
            Dim compressedBytes As Byte() = Nothing

            ' Update existing record
            Dim docId As Long = doc.DocId
            Dim docName As String = doc.DocName
            Dim remarks As String = doc.Remarks

            ' Compress bytes using existing logic in a thread
            Await Task.Run(Sub()
                               ' Runs on a pool thread. compressedBytes and b64Str are captured
                               ' locals written here and read only after the Await completes.
                               ' Images over 1920 pixels on a side are scaled down again.
                               Using mss As New MemoryStream(imageBytes)
                                   compressedBytes = CompressImageStream(mss, 1920, 85)
                               End Using
                               b64Str = Convert.ToBase64String(compressedBytes)
                           End Sub)

            ' Carries over the document's own name and remarks with its existing doc_id. mime_type
            ' is always image/jpeg because the crop output is re-encoded as JPEG, and created_by
            ' is a fixed value.
            Dim saveArgs = New With {
                .op_mode = "SAVE_DOC",
                .doc_type = "PURCHASE",
                .doc_id = docId,
                .purchase_id = _purchaseId,
                .bill_invoice_no = _billInvoiceNo,
                .bill_date = _billDate.ToString("yyyy-MM-dd"),
                .trdate = DateTime.Today.ToString("yyyy-MM-dd"),
                .doc_name = docName,
                .mime_type = "image/jpeg",
                .file_base64 = b64Str,
                .file_size = compressedBytes.Length,
                .remarks = remarks,
                .created_by = "ADMIN"
            }

            Dim saveRes As DataTable = Await Task.Run(Function() GarsaVia.DBHelper.ExecuteDocSave("SAVE_DOC", saveArgs))

            If saveRes IsNot Nothing AndAlso saveRes.Rows.Count > 0 Then
                ' Compares the status text case-sensitively with SUCCESS. If the response has no
                ' rows, crop mode stays on and no message is shown.
                If saveRes.Rows(0)("Status").ToString() = "SUCCESS" Then
                    ' Brings the in-memory item in line with what was saved: its Thumbnail and
                    ' FullImage are set to Nothing after the Base64 is replaced, and the preview
                    ' is then reassigned from FullImage.
                    doc.FileBase64 = b64Str
                    doc.FileSize = compressedBytes.Length
                    doc.Thumbnail = Nothing
                    doc.FullImage = Nothing

                    ' Reassigns the preview only if the user has not moved to another document
                    ' during the save.
                    If doc Is SelectedDocument Then
                        SelectedImageSource = doc.FullImage
                    End If
                    IsCropping = False
                    ResetZoomAndRotation()
                    StatusMessage = "Document cropped and saved successfully."
                Else
                    Dim msg As String = saveRes.Rows(0)("Message").ToString()
                    MessageBox.Show($"Failed to save cropped document: {msg}", "Crop Error", MessageBoxButton.OK, MessageBoxImage.Warning)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show($"Error saving cropped document: {ex.Message}", "Crop Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            IsBusy = False
        End Try
    End Sub

    Public Property UploadCommand As ICommand
    Public Property PasteClipboardCommand As ICommand
    Public Property DeleteDocumentCommand As ICommand
    Public Property ZoomInCommand As ICommand
    Public Property ZoomOutCommand As ICommand
    Public Property ResetZoomCommand As ICommand
    Public Property RotateCommand As ICommand
    Public Property SaveAsCommand As ICommand
    Public Property StartCropCommand As ICommand
    Public Property CancelCropCommand As ICommand
    Public Property OpenPdfCommand As ICommand
    Public Property OpenExternalPdfCommand As ICommand

    ''' <summary>
    ''' Stores the bill context, wires the commands and then loads the bill's documents at once.
    ''' Constructing the view model therefore runs a synchronous database query on the calling
    ''' thread.
    ''' </summary>
    Public Sub New(purchaseId As Long, billInvoiceNo As String, billDate As Date, supplierName As String)
        _purchaseId = purchaseId
        ' Null invoice number and supplier name become empty strings, so later string building and
        ' IsNullOrWhiteSpace checks treat them the same.
        _billInvoiceNo = If(billInvoiceNo, "")
        _billDate = billDate
        _billDateFormatted = billDate.ToString("dd-MM-yyyy")
        _supplierName = If(supplierName, "")

        UploadCommand = New RelayCommand(Sub() BrowseAndUploadDocument())

        PasteClipboardCommand = New RelayCommand(Sub() PasteFromClipboard())

        ' Passes the command parameter through, so a button can delete its own item.
        ' DeleteDocument falls back to the selection when the parameter is not a DocumentItem.
        DeleteDocumentCommand = New RelayCommand(Sub(param) DeleteDocument(param))

        ' Steps of 0.2 pass through ZoomLevel's setter, so repeated presses stop at 0.1 and 5.0.
        ZoomInCommand = New RelayCommand(Sub() ZoomLevel += 0.2)
        ZoomOutCommand = New RelayCommand(Sub() ZoomLevel -= 0.2)
        ResetZoomCommand = New RelayCommand(Sub() ResetZoomAndRotation())
        RotateCommand = New RelayCommand(Sub() RotateClockwise())
        SaveAsCommand = New RelayCommand(Sub() SaveSelectedImageAs())
        StartCropCommand = New RelayCommand(Sub() StartCrop())
        CancelCropCommand = New RelayCommand(Sub() CancelCrop())
        OpenPdfCommand = New RelayCommand(Sub() OpenSelectedPdf())
        OpenExternalPdfCommand = New RelayCommand(Sub() OpenSelectedPdfExternal())

        LoadDocuments()
    End Sub

    ''' <summary>
    ''' Looks up a value under any of several candidate column names, ignoring case and underscores,
    ''' so "FileBase64", "file_base64" and "FILE_BASE64" all match the same column. Candidates are
    ''' tried in the order given, and the first non-null value wins; a matching column that holds
    ''' DBNull is skipped. Returns "" when nothing matches or either table argument is Nothing.
    ''' </summary>
    Public Shared Function GetColumnString(dt As DataTable, row As DataRow, ParamArray colNames() As String) As String
        If dt Is Nothing OrElse row Is Nothing Then Return ""
        For Each name In colNames
            For Each col As DataColumn In dt.Columns
                If String.Equals(col.ColumnName.Replace("_", ""), name.Replace("_", ""), StringComparison.OrdinalIgnoreCase) Then
                    If Not IsDBNull(row(col)) Then
                        Return row(col).ToString()
                    End If
                End If
            Next
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Same lookup as GetColumnString, but a match must also parse as a whole Long. A value of
    ''' "12.5" or "abc" is passed over and the next candidate is tried. A result of 0 can therefore
    ''' mean missing, null, unparsable or a real zero.
    ''' </summary>
    Public Shared Function GetColumnLong(dt As DataTable, row As DataRow, ParamArray colNames() As String) As Long
        If dt Is Nothing OrElse row Is Nothing Then Return 0L
        For Each name In colNames
            For Each col As DataColumn In dt.Columns
                If String.Equals(col.ColumnName.Replace("_", ""), name.Replace("_", ""), StringComparison.OrdinalIgnoreCase) Then
                    If Not IsDBNull(row(col)) Then
                        Dim val As Long
                        If Long.TryParse(row(col).ToString(), val) Then
                            Return val
                        End If
                    End If
                End If
            Next
        Next
        Return 0L
    End Function

#Region "Load Documents"

    ''' <summary>
    ''' Runs the GET_DOCS query synchronously on the calling thread, builds a fresh DocumentItem for
    ''' each row, swaps the whole collection in and selects the last item. The constructor, uploads
    ''' and deletes all end up here, so after any of them the selection moves to the last row
    ''' returned.
    ''' </summary>
    Public Sub LoadDocuments()
        Try
            IsBusy = True
            StatusMessage = "Loading documents..."

            Dim args = New With {
                .op_mode = "GET_DOCS",
                .doc_type = "PURCHASE",
                .purchase_id = _purchaseId,
                .bill_invoice_no = _billInvoiceNo
            }
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteDocSave("GET_DOCS", args)

            Dim newDocuments As New ObservableCollection(Of DocumentItem)()
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    ' Accepts the file content under any of six column names. It is empty when
                    ' none is present, in which case SaveDocumentToDatabaseAsync may fill it in
                    ' after an upload.
                    Dim sourceBase64 As String = GetColumnString(dt, row, "FileBase64", "file_base64", "doc_data", "filedata", "data", "doc_base64")

                    Dim itm As New DocumentItem() With {
                        .DocId = GetColumnLong(dt, row, "DocId", "doc_id", "id"),
                        .PurchaseId = GetColumnLong(dt, row, "PurchaseId", "purchase_id"),
                        .BillInvoiceNo = GetColumnString(dt, row, "BillInvoiceNo", "bill_invoice_no", "invoiceno", "invoice_no"),
                        .BillDateFormatted = GetColumnString(dt, row, "BillDateFormatted", "bill_date", "billdate"),
                        .TrDateFormatted = GetColumnString(dt, row, "TrDateFormatted", "trdate", "tr_date"),
                        .DocName = GetColumnString(dt, row, "DocName", "doc_name", "filename", "file_name"),
                        .DocType = GetColumnString(dt, row, "DocType", "doc_type", "type"),
                        .MimeType = GetColumnString(dt, row, "MimeType", "mime_type", "mimetype"),
                        .FileSize = GetColumnLong(dt, row, "FileSize", "file_size", "size"),
                        .Remarks = GetColumnString(dt, row, "Remarks", "remarks", "remark"),
                        .CreatedAtFormatted = GetColumnString(dt, row, "CreatedAtFormatted", "created_at", "createdat", "created_date"),
                        .CreatedBy = GetColumnString(dt, row, "CreatedBy", "created_by", "createdby"),
                        .FileBase64 = sourceBase64
                    }

                    ' Auto-fill empty fallback values to ensure proper rendering in UI if endpoint returns NULLs
                    If String.IsNullOrWhiteSpace(itm.DocType) Then itm.DocType = "PURCHASE"
                    ' A missing MIME type is inferred from the name: "bill.PDF" becomes
                    ' application/pdf, and anything else, including a blank name, becomes
                    ' image/jpeg.
                    If String.IsNullOrWhiteSpace(itm.MimeType) Then
                        If Not String.IsNullOrWhiteSpace(itm.DocName) AndAlso itm.DocName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then
                            itm.MimeType = "application/pdf"
                        Else
                            itm.MimeType = "image/jpeg" ' Safe fallback for UI classification
                        End If
                    End If

                    newDocuments.Add(itm)
                Next
            End If

            ' Assigned only after all rows are built, so an exception part-way through leaves the
            ' previous list in place.
            DocumentsList = newDocuments
            OnPropertyChanged(NameOf(HasNoDocuments))

            If DocumentsList.Count > 0 Then
                Dim latest As DocumentItem = DocumentsList.Last()
                ' Clearing the field first makes the assignment below register as a change, so the
                ' preview, zoom reset and flag notifications always run after a load.
                _selectedDocument = Nothing
                SelectedDocument = latest
                StatusMessage = $"{DocumentsList.Count} document(s) loaded."
            Else
                ' With no rows the selection is cleared, which also empties the preview through
                ' the setter.
                SelectedDocument = Nothing
                StatusMessage = "No documents uploaded for this bill."
            End If

        Catch ex As Exception
            StatusMessage = "Error loading documents: " & ex.Message
            MessageBox.Show("Failed to load documents: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            IsBusy = False
        End Try
    End Sub

#End Region

#Region "Upload Document"

    ''' <summary>
    ''' Lets the user pick several images or PDFs and starts one UploadFile per file without
    ''' awaiting it. The uploads interleave, and each one reloads the list when it finishes.
    ''' </summary>
    Public Sub BrowseAndUploadDocument()
        Try
            ' Default file upload chosen option from PC is to accept Images and PDFs.
            Dim ofd As New OpenFileDialog() With {
                .Title = "Select Scanned Document / Bill (Images or PDF)",
                .Filter = "All Supported Files (*.jpg;*.jpeg;*.png;*.pdf;*.bmp;*.webp;*.tif)|*.jpg;*.jpeg;*.png;*.pdf;*.bmp;*.webp;*.tif|PDF Documents (*.pdf)|*.pdf|Image Files (*.jpg;*.jpeg;*.png;*.bmp;*.webp;*.tif)|*.jpg;*.jpeg;*.png;*.bmp;*.webp;*.tif|All Files (*.*)|*.*",
                .Multiselect = True
            }

            ' ShowDialog returns a Nullable(Of Boolean); comparing with True treats both cancel
            ' and Nothing as no selection.
            If ofd.ShowDialog() = True Then
                For Each filePath In ofd.FileNames
                    ' Call the seamless upload & preview function asynchronously
                    UploadFile(filePath)
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("Error opening file dialog: " & ex.Message, "Upload Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

#Region "Delete Document"

    ''' <summary>
    ''' Deletes the item passed as the command parameter, or the current selection when that is not
    ''' a DocumentItem, after a Yes/No confirmation.
    ''' </summary>
    Public Sub DeleteDocument(parameter As Object)
        Dim docItem As DocumentItem = TryCast(parameter, DocumentItem)

        ' Fallback to selected doc if direct parameter cast fails AND selected doc exists
        If docItem Is Nothing Then docItem = Me.SelectedDocument

        ' An item with DocId 0 or less has no stored record to delete, so nothing happens and no
        ' prompt is shown.
        If docItem Is Nothing OrElse docItem.DocId <= 0 Then Return

        If MessageBox.Show($"Are you sure you want to delete document '{docItem.DocName}'?",
                           "Confirm Delete", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then
            Return
        End If

        Try
            IsBusy = True
            StatusMessage = $"Deleting {docItem.DocName}..."

            ' Only doc_type and doc_id identify the record; the purchase context is not sent with
            ' a delete.
            Dim delArgs = New With {
                .op_mode = "DELETE_DOC",
                .doc_type = "PURCHASE",
                .doc_id = docItem.DocId
            }
            Dim delRes As DataTable = GarsaVia.DBHelper.ExecuteDocSave("DELETE_DOC", delArgs)

            Dim deleteSuccess As Boolean = False

            If delRes IsNot Nothing AndAlso delRes.Rows.Count > 0 Then
                ' Support checking for both lowercase 'status' and typical 'Status'
                Dim statusStr As String = GetColumnString(delRes, delRes.Rows(0), "status", "Status")
                If String.Equals(statusStr, "SUCCESS", StringComparison.OrdinalIgnoreCase) Then
                    deleteSuccess = True
                End If
            Else
                ' An empty response is treated as success
                deleteSuccess = True
            End If

            If deleteSuccess Then
                StatusMessage = "Document deleted successfully."
                ' Reloading rebuilds the list without the deleted row and moves the selection to
                ' the last remaining document, or clears it when none are left.
                LoadDocuments()
            Else
                ' Uses the server's message column, matched in either case, when a response row
                ' exists.
                Dim errMsg As String = If(delRes IsNot Nothing AndAlso delRes.Rows.Count > 0, GetColumnString(delRes, delRes.Rows(0), "message", "Message"), "Delete failed")
                MessageBox.Show($"Failed to delete document: {errMsg}", "Delete Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            End If

        Catch ex As Exception
            MessageBox.Show($"Error deleting document: {ex.Message}", "Delete Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            IsBusy = False
        End Try
    End Sub

#End Region

#Region "Save As & Preview"

    ''' <summary>
    ''' Writes the selected document's stored bytes to a file the user chooses, suggesting a name
    ''' built from the invoice number, purchase id and list position. The Base64 is decoded and
    ''' written as it is, so picking the PNG filter does not convert a JPEG.
    ''' </summary>
    Public Sub SaveSelectedImageAs()
        If SelectedDocument Is Nothing OrElse String.IsNullOrWhiteSpace(SelectedDocument.FileBase64) Then Return

        Try
            ' 1. Resolve Base Title Name. Prioritize bound BillInvoiceNo, then the document's own
            Dim baseTitle As String = ""
            Dim billInvStr As String = If(Not String.IsNullOrWhiteSpace(_billInvoiceNo), _billInvoiceNo,
                                         If(SelectedDocument IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SelectedDocument.BillInvoiceNo), SelectedDocument.BillInvoiceNo, ""))

            If Not String.IsNullOrWhiteSpace(billInvStr) Then
                Dim invalidChars = Path.GetInvalidFileNameChars()
                ' Replaces every character that is illegal in file names, plus both kinds of
                ' slash, with an underscore: "INV/23-24/007" becomes "INV_23-24_007".
                baseTitle = New String(billInvStr.Select(Function(c) If(invalidChars.Contains(c) OrElse c = "/"c OrElse c = "\"c, "_"c, c)).ToArray()).Trim()
            End If

            ' Fallback to a generic purchase ID identifier
            If String.IsNullOrWhiteSpace(baseTitle) Then
                ' Used when neither invoice number is available. Purchase 512 gives
                ' "Purchase_512", and a missing purchase id gives "Purchase_Document".
                baseTitle = If(SelectedDocument IsNot Nothing AndAlso SelectedDocument.PurchaseId > 0, $"Purchase_{SelectedDocument.PurchaseId}", "Purchase_Document")
            End If

            ' 2. Append index if multiple documents exist
            Dim suggestedName As String = baseTitle
            ' The 1-based list position is appended only when several documents exist, so the
            ' third of four gets "_3" while a lone document keeps the bare title.
            If DocumentsList IsNot Nothing AndAlso DocumentsList.Count > 1 AndAlso SelectedDocument IsNot Nothing Then
                Dim docIndex = DocumentsList.IndexOf(SelectedDocument)
                If docIndex >= 0 Then
                    suggestedName = $"{baseTitle}_{docIndex + 1}"
                End If
            End If

            ' Dynamically parse the extension
            Dim isPdf As Boolean = SelectedDocument.IsPdf
            Dim defExt As String = If(isPdf, ".pdf", ".jpg")
            Dim filterStr As String = If(isPdf, "PDF Document (*.pdf)|*.pdf|All Files (*.*)|*.*", "JPEG Image (*.jpg)|*.jpg|PNG Image (*.png)|*.png|All Files (*.*)|*.*")

            ' For images the default extension follows the stored name when it is one of five
            ' known image types; anything else, including .tif, keeps .jpg.
            If Not isPdf AndAlso SelectedDocument IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SelectedDocument.DocName) Then
                Dim ext = Path.GetExtension(SelectedDocument.DocName).ToLower()
                If Not String.IsNullOrWhiteSpace(ext) Then
                    If ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".png" OrElse ext = ".bmp" OrElse ext = ".webp" Then
                        defExt = ext
                    End If
                End If
            End If

            Dim dialog As New SaveFileDialog() With {
                .Title = If(isPdf, "Save PDF Document", "Save Document Image"),
                .FileName = $"{suggestedName}{defExt}",
                .Filter = filterStr,
                .DefaultExt = defExt
            }
            If dialog.ShowDialog() = True Then
                ' Strips surrounding quotes and any prefix up to the first comma, such as a data
                ' URI header, then trims before decoding. GetSelectedPdfTempPath,
                ' LoadImageFromBase64 and CreateThumbnailFromBase64 repeat the same clean-up, so a
                ' change here should be made there too.
                Dim base64Str As String = SelectedDocument.FileBase64.Trim()
                If base64Str.StartsWith("""") AndAlso base64Str.EndsWith("""") Then
                    base64Str = base64Str.Substring(1, base64Str.Length - 2)
                End If
                If base64Str.Contains(",") Then
                    base64Str = base64Str.Substring(base64Str.IndexOf(","c) + 1)
                End If
                base64Str = base64Str.Trim()

                Dim bytes As Byte() = Convert.FromBase64String(base64Str)
                File.WriteAllBytes(dialog.FileName, bytes)
                MessageBox.Show($"{If(isPdf, "PDF document", "Image")} saved successfully.", "Saved", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("Failed to save document: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Decodes the selected PDF to a file in a fixed folder under the user's temp directory and
    ''' returns its path. Returns Nothing when no PDF is selected or when decoding or writing fails.
    ''' The file name is the DocId followed by the document name, e.g. DocId 42 named "bill" gives
    ''' "42_bill.pdf", and an existing file of that name is overwritten.
    ''' </summary>
    Public Function GetSelectedPdfTempPath() As String
        If SelectedDocument Is Nothing OrElse Not SelectedDocument.IsPdf Then Return Nothing
        Try
            Dim base64Str As String = SelectedDocument.FileBase64.Trim()
            If base64Str.StartsWith("""") AndAlso base64Str.EndsWith("""") Then
                base64Str = base64Str.Substring(1, base64Str.Length - 2)
            End If
            If base64Str.Contains(",") Then
                base64Str = base64Str.Substring(base64Str.IndexOf(","c) + 1)
            End If
            base64Str = base64Str.Trim()

            Dim bytes As Byte() = Convert.FromBase64String(base64Str)
            Dim tempDir As String = Path.Combine(Path.GetTempPath(), "JewelleryErp_Docs")
            ' CreateDirectory does nothing if the folder already exists, so it can run on every
            ' call.
            Directory.CreateDirectory(tempDir)

            Dim fileName As String = If(String.IsNullOrWhiteSpace(SelectedDocument.DocName), $"Document_{SelectedDocument.DocId}.pdf", SelectedDocument.DocName)
            If Not fileName.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then
                fileName &= ".pdf"
            End If

            Dim tmpPath As String = Path.Combine(tempDir, $"{SelectedDocument.DocId}_{fileName}")
            File.WriteAllBytes(tmpPath, bytes)
            Return tmpPath
        Catch ex As Exception
            MessageBox.Show("Failed to extract PDF: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shows the PDF in the in-app viewer window, owned by the first open upload window if there is
    ''' one. If creating or showing the viewer throws, the external viewer is tried, which extracts
    ''' the file again.
    ''' </summary>
    Public Sub OpenSelectedPdf()
        Dim tmpPath = GetSelectedPdfTempPath()
        If Not String.IsNullOrWhiteSpace(tmpPath) Then
            Try
                Dim win As New PdfViewerWindow(tmpPath)
                win.Owner = Application.Current.Windows.OfType(Of DocumentUploadWindow)().FirstOrDefault()
                win.Show()
            Catch ex As Exception
                ' Fallback to external if in-app viewer fails
                OpenSelectedPdfExternal()
            End Try
        End If
    End Sub

    Public Sub OpenSelectedPdfExternal()
        Dim tmpPath = GetSelectedPdfTempPath()
        If Not String.IsNullOrWhiteSpace(tmpPath) Then
            Try
                ' UseShellExecute lets the operating system open the PDF with the application
                ' associated with its extension instead of trying to run the file as an
                ' executable.
                Dim psi As New ProcessStartInfo() With {
                    .FileName = tmpPath,
                    .UseShellExecute = True
                }
                System.Diagnostics.Process.Start(psi)
            Catch ex As Exception
                MessageBox.Show("Failed to open PDF with default viewer: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

#End Region

#Region "Image Compression Logic"

    ''' <summary>
    ''' Decodes only the first frame of the stream, so a multi-page TIFF yields its first page, and
    ''' always produces JPEG bytes. The stream is rewound first, so it may be passed in at any
    ''' position. Images larger than maxDimension on either side are scaled to fit with their aspect
    ''' ratio kept; smaller ones are re-encoded at their own size.
    ''' </summary>
    Public Shared Function CompressImageStream(sourceStream As Stream, Optional maxDimension As Integer = 1920, Optional quality As Integer = 80) As Byte()
        sourceStream.Position = 0

        ' Decode bitmap
        Dim decoder = BitmapDecoder.Create(sourceStream, BitmapCreateOptions.None, BitmapCacheOption.OnLoad)
        ' The OnLoad option above reads all pixel data during Create, so the caller may close the
        ' stream once this method returns.
        Dim originalFrame = decoder.Frames(0)
        Dim originalWidth As Double = originalFrame.PixelWidth
        Dim originalHeight As Double = originalFrame.PixelHeight

        Dim encoderFrame As BitmapSource = originalFrame

        ' Resize if necessary
        If originalWidth > maxDimension OrElse originalHeight > maxDimension Then
            ' Example: a 4000x3000 image with a 1920 limit gives min(0.48, 0.64) = 0.48, so the
            ' output is 1920x1440.
            Dim scaleFactor As Double = Math.Min(maxDimension / originalWidth, maxDimension / originalHeight)
            Dim scaleTransform As New System.Windows.Media.ScaleTransform(scaleFactor, scaleFactor)

            ' For WPF bitmaps, we create a TransformedBitmap
            encoderFrame = New TransformedBitmap(originalFrame, scaleTransform)
        End If

        ' Encode as JPEG with target quality
        Dim jpgEncoder As New JpegBitmapEncoder()
        jpgEncoder.QualityLevel = quality
        jpgEncoder.Frames.Add(BitmapFrame.Create(encoderFrame))

        Using ms As New MemoryStream()
            jpgEncoder.Save(ms)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Returns a full-size frozen bitmap from Base64 text, or Nothing for blank or undecodable
    ''' input. Exceptions are swallowed, so a bad record yields Nothing rather than an error.
    ''' </summary>
    Public Shared Function LoadImageFromBase64(base64 As String) As System.Windows.Media.Imaging.BitmapImage
        If String.IsNullOrWhiteSpace(base64) Then Return Nothing
        Try
            Dim str As String = base64.Trim()
            If str.StartsWith("""") AndAlso str.EndsWith("""") Then
                str = str.Substring(1, str.Length - 2)
            End If
            If str.Contains(",") Then
                str = str.Substring(str.IndexOf(","c) + 1)
            End If
            str = str.Trim()

            Dim bytes As Byte() = Convert.FromBase64String(str)
            Dim bmp As New System.Windows.Media.Imaging.BitmapImage()
            Using ms As New MemoryStream(bytes)
                bmp.BeginInit()
                ' OnLoad makes the decoder read the whole stream during EndInit, which is required
                ' because the MemoryStream is disposed right after.
                bmp.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                bmp.StreamSource = ms
                bmp.EndInit()
            End Using
            ' Freezing makes the bitmap read-only and usable from threads other than the one that
            ' created it.
            bmp.Freeze()
            Return bmp
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Like LoadImageFromBase64, but decodes at a reduced size. Only the width is set, so the
    ''' height follows the aspect ratio; a 2400x1800 image becomes 120x90.
    ''' </summary>
    Public Shared Function CreateThumbnailFromBase64(base64 As String, Optional maxPixel As Integer = 120) As System.Windows.Media.Imaging.BitmapImage
        If String.IsNullOrWhiteSpace(base64) Then Return Nothing
        Try
            Dim str As String = base64.Trim()
            If str.StartsWith("""") AndAlso str.EndsWith("""") Then
                str = str.Substring(1, str.Length - 2)
            End If
            If str.Contains(",") Then
                str = str.Substring(str.IndexOf(","c) + 1)
            End If
            str = str.Trim()

            Dim bytes As Byte() = Convert.FromBase64String(str)
            Dim bmp As New System.Windows.Media.Imaging.BitmapImage()
            Using ms As New MemoryStream(bytes)
                bmp.BeginInit()
                bmp.DecodePixelWidth = maxPixel
                bmp.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                bmp.StreamSource = ms
                bmp.EndInit()
            End Using
            bmp.Freeze()
            Return bmp
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "Clipboard Paste"

    ''' <summary>
    ''' Handles two clipboard shapes. A bitmap is compressed and saved as a new JPEG document; a
    ''' list of copied files has each file handed to UploadFile if its extension is one of seven
    ''' supported types.
    ''' </summary>
    Public Async Sub PasteFromClipboard()
        Try
            If System.Windows.Clipboard.ContainsImage() Then
                IsBusy = True
                StatusMessage = "Reading image from clipboard..."

                ' A short yield lets the busy state render before the clipboard is read.
                Await Task.Delay(80)

                Dim bitmapSource As BitmapSource = System.Windows.Clipboard.GetImage()
                If bitmapSource Is Nothing Then
                    MessageBox.Show("No image found in clipboard.", "Clipboard Empty", MessageBoxButton.OK, MessageBoxImage.Information)
                    ' Returning inside the Try still runs Finally, so IsBusy is cleared.
                    Return
                End If

                ' Convert clipboard image to byte array (PNG)
                Dim bytes As Byte() = Nothing
                ' The clipboard bitmap is first encoded losslessly as PNG, so CompressImageStream
                ' can decode it like a file before producing JPEG.
                Using ms As New MemoryStream()
                    Dim encoder As New PngBitmapEncoder()
                    encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bitmapSource))
                    encoder.Save(ms)
                    bytes = ms.ToArray()
                End Using

                ' Compress in background
                Dim compressed As Byte() = Nothing
                Await Task.Run(Sub()
                                   Using mss As New MemoryStream(bytes)
                                       compressed = CompressImageStream(mss, 1920, 80)
                                   End Using
                               End Sub)

                ' Prepare base64 and filename
                Dim base64Data As String = Convert.ToBase64String(compressed)
                ' Named from the current local time to the second, so two pastes within the same
                ' second get the same name.
                Dim fileName As String = $"Scanned_Doc_{DateTime.Now:yyyyMMdd_HHmmss}.jpg"

                Await SaveDocumentToDatabaseAsync(fileName, base64Data, compressed.Length)

            ElseIf System.Windows.Clipboard.ContainsFileDropList() Then
                ' Uploads started here are not awaited. The Finally below clears IsBusy at once,
                ' while each UploadFile sets and clears it for its own work. Only .tif is
                ' accepted, not .tiff.
                For Each filePath As String In System.Windows.Clipboard.GetFileDropList()
                    Dim ext As String = IO.Path.GetExtension(filePath).ToLower()
                    If ext = ".pdf" OrElse ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".png" OrElse ext = ".bmp" OrElse ext = ".webp" OrElse ext = ".tif" Then
                        ' Kick off seamless file uploading asynchronously
                        UploadFile(filePath)
                    End If
                Next
            Else
                MessageBox.Show("No image or document file found in clipboard. Please copy a file or image first.", "Clipboard", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("Failed to paste from clipboard: " & ex.Message, "Paste Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            IsBusy = False
        End Try
    End Sub

#End Region

#Region "Database Save Helper"

    ''' <summary>
    ''' Reads, compresses (images only) and uploads a file, then refreshes the document list
    ''' </summary>
    Public Async Sub UploadFile(filePath As String)
        ' A path that no longer exists is skipped without any message.
        If Not File.Exists(filePath) Then Return

        Try
            IsBusy = True
            Dim fileName = Path.GetFileName(filePath)

            ' Check if the file is PDF
            If Path.GetExtension(filePath).ToLowerInvariant() = ".pdf" Then
                ' PDFs are read and stored byte for byte, with no compression, under
                ' application/pdf.
                StatusMessage = $"Uploading PDF {fileName}..."
                Await Task.Delay(50)

                ' Safely convert PDF to Base64
                Dim pdfBytes As Byte() = Nothing
                ' The file read runs on a pool thread; pdfBytes is written there and used only
                ' after the Await.
                Await Task.Run(Sub() pdfBytes = File.ReadAllBytes(filePath))

                ' Save and refresh
                Await SaveDocumentToDatabaseAsync(fileName, Convert.ToBase64String(pdfBytes), pdfBytes.Length, "application/pdf")
                ' Return inside Try still reaches Finally, which clears IsBusy.
                Return
            End If

            StatusMessage = $"Compressing and uploading {fileName}..."

            Await Task.Delay(80)

            Dim compressedBytes As Byte() = Nothing
            Await Task.Run(Sub()
                               ' FileShare.Read lets other programs keep the file open for reading
                               ' while it is being compressed.
                               Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                                   compressedBytes = CompressImageStream(stream, 1920, 80)
                               End Using
                           End Sub)
            ' Images are always stored as JPEG bytes, but the saved name keeps the original file's
            ' name and extension.
            Dim b64Image As String = Convert.ToBase64String(compressedBytes)

            ' Save and refresh
            Await SaveDocumentToDatabaseAsync(fileName, b64Image, compressedBytes.Length)

        Catch ex As Exception
            MessageBox.Show($"Failed to upload {Path.GetFileName(filePath)}: {ex.Message}", "Upload Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            IsBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Helper to save and reload the document list dynamically calling GET_DOCS
    ''' </summary>
    Private Async Function SaveDocumentToDatabaseAsync(docName As String, base64Str As String, fileSize As Long, Optional mimeType As String = "image/jpeg") As Task
        ' No doc_id is sent, unlike the crop save. Remarks are empty and created_by is a fixed
        ' value.
        Dim saveArgs = New With {
            .op_mode = "SAVE_DOC",
            .doc_type = "PURCHASE",
            .purchase_id = _purchaseId,
            .bill_invoice_no = _billInvoiceNo,
            .bill_date = _billDate.ToString("yyyy-MM-dd"),
            .trdate = DateTime.Today.ToString("yyyy-MM-dd"),
            .doc_name = docName,
            .mime_type = mimeType,
            .file_base64 = base64Str,
            .file_size = fileSize,
            .remarks = "",
            .created_by = "ADMIN"
        }

        ' The database call runs on a pool thread; everything after the Await runs back on the
        ' calling context.
        Dim saveRes As DataTable = Await Task.Run(Function() GarsaVia.DBHelper.ExecuteDocSave("SAVE_DOC", saveArgs))

        ' Validate what the database responded with
        Dim isSuccess As Boolean = False

        If saveRes IsNot Nothing AndAlso saveRes.Rows.Count > 0 Then
            Dim resultStatus As String = GetColumnString(saveRes, saveRes.Rows(0), "status", "Status", "STATUS")
            If String.Equals(resultStatus, "SUCCESS", StringComparison.OrdinalIgnoreCase) OrElse String.IsNullOrWhiteSpace(resultStatus) Then
                ' If the status is SUCCESS OR if the server omitted explicitly returning a failure code,
                ' treat the operation as successful.
                isSuccess = True
            End If
        Else
            ' If server returned no rows, treat it as success.
            isSuccess = True
        End If

        If isSuccess Then
            StatusMessage = $"{docName} uploaded and saved successfully."

            ' Refresh the list and fetch the recently added file Base64 directly
            LoadDocuments()

            ' Force the newly added thumbnail / preview to load by setting its Base64 inside the preview if the loaded version has none
            If Me.SelectedDocument IsNot Nothing AndAlso String.IsNullOrWhiteSpace(Me.SelectedDocument.FileBase64) Then
                ' Force set the property explicitly
                Me.SelectedDocument.FileBase64 = base64Str
                ' The data copied in belongs to the upload just made, while the target is
                ' whichever row LoadDocuments selected, which is the last row returned.
                Me.SelectedDocument.FileSize = fileSize

                ' Reassigns the preview from the item's FullImage now that its Base64 is present;
                ' the setter also re-raises the selection flags.
                If Me.SelectedDocument.IsImage Then
                    Me.SelectedImageSource = Me.SelectedDocument.FullImage
                End If
            End If
        Else
            ' Looks for the message under three column names, falling back to a generic text when
            ' the response has no rows.
            Dim errMsg As String = If(saveRes IsNot Nothing AndAlso saveRes.Rows.Count > 0, GetColumnString(saveRes, saveRes.Rows(0), "message", "Message", "msg"), "Unknown error")
            MessageBox.Show($"Failed to save document: {errMsg}", "Save Error", MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
    End Function

#End Region

End Class

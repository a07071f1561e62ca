' Runs the jewellery supplier invoice import screen: the user picks a file, ExecuteParser pulls
' structured fields from it either through Azure Document Intelligence or through local text
' extraction plus the heuristic parser, and the results fill ImportResult, the editable ItemsList
' grid and the ValidationMessages list. ImportResult is the shared state behind most bindings, and
' ItemsList is written back into it each time validation runs. SaveInvoice revalidates, requires a
' supplier resolved from the cached supplier table, records the user's edits as learned
' corrections and then stores the purchase transaction. CanSave and FilePath drive which commands
' are enabled, so their setters force WPF to requery command state.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Partial Public Class InvoiceImportViewModel
    Inherits ViewModelBase

    ' Extraction and parsing services
    Private _extractor As IInvoiceTextExtractor = New PdfTextExtractor()
    Private _parser As IJewelleryInvoiceParser = New JewelleryInvoiceParser()
    ''' <summary>
    ''' Used only when AzureDocumentIntelligenceService.IsConfigured() is true at parse time;
    ''' otherwise _extractor and _parser handle the file.
    ''' </summary>
    Private _azureService As New AzureDocumentIntelligenceService()

    ' ViewModel State Variables
    Private _isLoading As Boolean = False
    Private _filePath As String = ""
    ''' <summary>
    ''' Placeholder text; the FilePath setter puts it back whenever the path becomes empty.
    ''' </summary>
    Private _fileName As String = "No file selected"
    Private _ocrText As String = ""
    Private _zoomScale As Double = 1.0
    Private _rotationAngle As Double = 0.0
    Private _canSave As Boolean = False

    ' Central Metadata payload matching the parser output
    Private _importResult As New InvoiceImportResult()

    ''' <summary>
    ''' Bound to the editable grid. After a parse it holds the same DTO objects as the parsed
    ''' result's Items, and RunValidation copies it back into ImportResult.Items so grid edits reach
    ''' validation and saving.
    ''' </summary>
    Public Property ItemsList As New ObservableCollection(Of InvoiceItemDto)()
    Public Property ValidationMessages As New ObservableCollection(Of ValidationMessageDto)()

    Public ReadOnly Property InvoiceNoBorderBrush As String
        Get
            ' Any confidence below 90 gets the orange highlight and anything else gets grey, e.g.
            ' 85 gives "#FF8C00" and 90 gives "#CCCCCC". These brushes are re-announced only when
            ' ImportResult is replaced, not when a confidence inside it changes.
            Return If(ImportResult.Header.InvoiceNo.Confidence < 90, "#FF8C00", "#CCCCCC")
        End Get
    End Property

    Public ReadOnly Property InvoiceDateBorderBrush As String
        Get
            Return If(ImportResult.Header.InvoiceDate.Confidence < 90, "#FF8C00", "#CCCCCC")
        End Get
    End Property

    Public ReadOnly Property SupplierGstinBorderBrush As String
        Get
            Return If(ImportResult.Supplier.SupplierGSTIN.Confidence < 90, "#FF8C00", "#CCCCCC")
        End Get
    End Property

    Public ReadOnly Property CustomerGstinBorderBrush As String
        Get
            Return If(ImportResult.Customer.CustomerGSTIN.Confidence < 90, "#FF8C00", "#CCCCCC")
        End Get
    End Property

    ' Commands
    Public Property UploadFileCommand As RelayCommand
    Public Property RunParserCommand As RelayCommand
    Public Property SaveCommand As RelayCommand
    Public Property CancelCommand As RelayCommand
    Public Property ZoomInCommand As RelayCommand
    Public Property ZoomOutCommand As RelayCommand
    Public Property RotateCommand As RelayCommand
    Public Property AzureSettingsCommand As RelayCommand

    Public Sub New()
        ' Bind Commands
        UploadFileCommand = New RelayCommand(AddressOf UploadFile, Nothing)
        ' The parse button is enabled only once a file is chosen; the FilePath setter calls
        ' InvalidateRequerySuggested so this check reruns.
        RunParserCommand = New RelayCommand(AddressOf ExecuteParser,
            Function() Not String.IsNullOrEmpty(FilePath))
        ' Tied to CanSave, which only RunValidation and ClearAll set.
        SaveCommand = New RelayCommand(AddressOf SaveInvoice,
            Function() CanSave)
        CancelCommand = New RelayCommand(AddressOf ClearAll, Nothing)
        ZoomInCommand = New RelayCommand(Sub() ZoomScale += 0.2, Nothing)
        ' The guard stops zooming out once the scale is at or below 0.4, so repeated clicks cannot
        ' take it to zero or below.
        ZoomOutCommand = New RelayCommand(Sub() If ZoomScale > 0.4 Then ZoomScale -= 0.2, Nothing)
        ' Mod 360 keeps the angle cycling 0, 90, 180, 270, 0.
        RotateCommand = New RelayCommand(Sub() RotationAngle = (RotationAngle + 90) Mod 360, Nothing)
        AzureSettingsCommand = New RelayCommand(AddressOf OpenAzureSettings, Nothing)

        ' Sets every piece of screen state through its property, so the constructor and Cancel
        ' start from the same defaults and raise the same change notifications.
        ClearAll()
    End Sub

    Public Sub OpenAzureSettings()
        Dim dlg As New AzureSettingsDialog()
        ' The dialog gets an owner only when a main window exists; otherwise ShowDialog runs
        ' without one.
        If Application.Current IsNot Nothing AndAlso Application.Current.MainWindow IsNot Nothing Then
            dlg.Owner = Application.Current.MainWindow
        End If
        ' Blocks until the dialog closes, so ExecuteParser can check the Azure configuration again
        ' right after this returns.
        dlg.ShowDialog()
    End Sub

#Region "UI Bound Properties"

    Public Property IsLoading As Boolean
        Get
            Return _isLoading
        End Get
        Set(value As Boolean)
            SetProperty(_isLoading, value, NameOf(IsLoading))
        End Set
    End Property

    Public Property FilePath As String
        Get
            Return _filePath
        End Get
        Set(value As String)
            ' SetProperty returns True only on a real change, so FileName and the command requery
            ' update only then; an empty path shows the placeholder and any other path shows its
            ' file name part.
            If SetProperty(_filePath, value, NameOf(FilePath)) Then
                FileName = If(String.IsNullOrEmpty(value), "No file selected", IO.Path.GetFileName(value))
                CommandManager.InvalidateRequerySuggested()
            End If
        End Set
    End Property

    Public Property FileName As String
        Get
            Return _fileName
        End Get
        Set(value As String)
            SetProperty(_fileName, value, NameOf(FileName))
        End Set
    End Property

    Public Property OcrText As String
        Get
            Return _ocrText
        End Get
        Set(value As String)
            SetProperty(_ocrText, value, NameOf(OcrText))
        End Set
    End Property

    Public Property ZoomScale As Double
        Get
            Return _zoomScale
        End Get
        Set(value As Double)
            SetProperty(_zoomScale, value, NameOf(ZoomScale))
        End Set
    End Property

    Public Property RotationAngle As Double
        Get
            Return _rotationAngle
        End Get
        Set(value As Double)
            SetProperty(_rotationAngle, value, NameOf(RotationAngle))
        End Set
    End Property

    Public Property CanSave As Boolean
        Get
            Return _canSave
        End Get
        Set(value As Boolean)
            ' Re-evaluates SaveCommand, whose CanExecute reads CanSave.
            If SetProperty(_canSave, value, NameOf(CanSave)) Then
                CommandManager.InvalidateRequerySuggested()
            End If
        End Set
    End Property

    ' Proxy properties mapping _importResult values to View section bindings
    Public Property ImportResult As InvoiceImportResult
        Get
            Return _importResult
        End Get
        Set(value As InvoiceImportResult)
            ' Header, Supplier, Customer, TaxSummary and the four brush properties are all
            ' computed from ImportResult, so each is announced when the whole result is replaced.
            If SetProperty(_importResult, value, NameOf(ImportResult)) Then
                OnPropertyChanged(NameOf(Header))
                OnPropertyChanged(NameOf(Supplier))
                OnPropertyChanged(NameOf(Customer))
                OnPropertyChanged(NameOf(TaxSummary))
                OnPropertyChanged(NameOf(InvoiceNoBorderBrush))
                OnPropertyChanged(NameOf(InvoiceDateBorderBrush))
                OnPropertyChanged(NameOf(SupplierGstinBorderBrush))
                OnPropertyChanged(NameOf(CustomerGstinBorderBrush))
            End If
        End Set
    End Property

    Public ReadOnly Property Header As InvoiceHeaderDto
        Get
            Return ImportResult.Header
        End Get
    End Property

    Public ReadOnly Property Supplier As SupplierDto
        Get
            Return ImportResult.Supplier
        End Get
    End Property

    Public ReadOnly Property Customer As CustomerDto
        Get
            Return ImportResult.Customer
        End Get
    End Property

    Public ReadOnly Property TaxSummary As TaxSummaryDto
        Get
            Return ImportResult.TaxSummary
        End Get
    End Property
#End Region

#Region "Methods"

    Private Sub UploadFile()
        Dim dialog As New Microsoft.Win32.OpenFileDialog With {
            .Filter = "Invoice Documents|*.jpg;*.jpeg;*.png;*.pdf",
            .Title = "Select Jewellery Supplier Invoice"
        }
        ' ShowDialog returns a nullable Boolean; comparing with True is true only when the user
        ' confirmed a file, and cancel leaves FilePath unchanged.
        If dialog.ShowDialog = True Then
            FilePath = dialog.FileName
        End If
    End Sub

    ''' <summary>
    ''' Public hook for the view to call after edits. It does nothing while IsLoading is set,
    ''' because ExecuteParser clears and refills ItemsList during that time and runs its own
    ''' validation once it finishes.
    ''' </summary>
    Public Sub TriggerValidation()
        If Not IsLoading Then
            RunValidation()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds ValidationMessages from scratch. Saving is allowed only if at least one item exists
    ''' and every message is a warning; e.g. two items with one warning enables Save, while zero
    ''' items disables it whatever the messages say.
    ''' </summary>
    Private Sub RunValidation()
        ValidationMessages.Clear()
        ' Synchronize current editable items in grid to metadata
        ImportResult.Items = ItemsList.ToList()

        ' Perform validations on updated items
        Dim validationResults = InvoiceValidationService.ValidateInvoice(ImportResult)
        For Each msg In validationResults
            ValidationMessages.Add(msg)
        Next

        ' Enabled only if there are items and no blocking (non-warning) errors
        CanSave = If(ItemsList.Count > 0, Not ValidationMessages.Any(Function(m) Not m.IsWarning), False)
    End Sub

    ''' <summary>
    ''' Looks up the supplier account code. A trimmed, case-insensitive GSTIN match returns that
    ''' row's AcCode at once; otherwise the AcCode of the last row whose AcName matches is returned,
    ''' or "" when nothing matches. An empty GSTIN or name skips that kind of match, and a missing
    ''' GSTIN or AcName column skips it too.
    ''' </summary>
    Private Function ResolveSupplierId(gstin As String, name As String) As String
        Dim nameMatch As String = ""
        Try
            Dim cleanGstin = If(gstin, "").Trim()
            Dim cleanName = If(name, "").Trim()
            Dim suppliers = DataCache.SuppliersTable
            ' An empty or missing cache triggers one refresh before searching; if it is still
            ' missing, no row is checked and "" is returned.
            If suppliers Is Nothing OrElse suppliers.Rows.Count = 0 Then
                DataCache.RefreshSuppliers()
                suppliers = DataCache.SuppliersTable
            End If
            If suppliers IsNot Nothing Then
                For Each r As DataRow In suppliers.Rows
                    ' 1. Match GSTIN first (highest priority ID match)
                    If Not String.IsNullOrEmpty(cleanGstin) AndAlso r.Table.Columns.Contains("GSTIN") Then
                        ' DBNull in the GSTIN column is compared as "", which can never equal the
                        ' non-empty cleanGstin.
                        If String.Compare(If(IsDBNull(r("GSTIN")), "", r("GSTIN").ToString().Trim()), cleanGstin, StringComparison.OrdinalIgnoreCase) = 0 Then
                            Return r("AcCode").ToString()
                        End If
                    End If
                    ' 2. Record a name match in case GSTIN is not present
                    If Not String.IsNullOrEmpty(cleanName) AndAlso r.Table.Columns.Contains("AcName") Then
                        If String.Compare(If(IsDBNull(r("AcName")), "", r("AcName").ToString().Trim()), cleanName, StringComparison.OrdinalIgnoreCase) = 0 Then
                            ' Later rows overwrite this, so the last name match wins. A GSTIN
                            ' match in any row, even after a name match, still returns first.
                            nameMatch = r("AcCode").ToString()
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        ' Any exception is swallowed, so the caller gets whatever name match was found before the
        ' failure, or "".
        Return nameMatch
    End Function

    Private Sub ClearAll()
        ' Setting FilePath to "" also resets FileName to the placeholder and disables the parse
        ' command through the requery in its setter.
        FilePath = ""
        OcrText = ""
        ImportResult = New InvoiceImportResult()
        ItemsList.Clear()
        ValidationMessages.Clear()
        ZoomScale = 1.0
        RotationAngle = 0.0
        CanSave = False
    End Sub

    ''' <summary>
    ''' Async Sub started by the command, so nothing awaits it; all pipeline errors are caught below
    ''' and shown to the user.
    ''' </summary>
    Private Async Sub ExecuteParser()
        If String.IsNullOrEmpty(FilePath) Then Return

        ' Enforce Azure AI Document Intelligence credentials setup
        If Not AzureDocumentIntelligenceService.IsConfigured() Then
            ' Yes opens the settings dialog, No falls through to the local extractor and heuristic
            ' parser, and Cancel aborts.
            Dim setupReply = MessageBox.Show("Azure AI Document Intelligence credentials are not configured." & vbCrLf & vbCrLf &
                                             "Would you like to configure your Azure Endpoint and API Key now?" & vbCrLf & vbCrLf &
                                             "(Click 'Yes' to configure Azure, or 'No' to use built-in heuristic parser)",
                                             "Azure Document Intelligence Required",
                                             MessageBoxButton.YesNoCancel,
                                             MessageBoxImage.Question)
            If setupReply = MessageBoxResult.Yes Then
                OpenAzureSettings()
                ' Parsing stops if the dialog closed without usable credentials.
                If Not AzureDocumentIntelligenceService.IsConfigured() Then
                    ' If the user still did not supply credentials, we stop the parsing
                    Return
                End If
            ElseIf setupReply = MessageBoxResult.Cancel Then
                Return
            End If
        End If

        ' Set before clearing the collections so TriggerValidation calls from the grid do nothing
        ' while data is half-loaded.
        IsLoading = True
        ValidationMessages.Clear()
        ItemsList.Clear()
        OcrText = ""

        Dim processStart As DateTime = DateTime.Now
        Dim ocrDuration As Integer = 0
        Dim parserDuration As Integer = 0
        Dim validationDuration As Integer = 0

        Try
            ' 1. Extract via Azure Document Intelligence, or via local text extraction and the heuristic parser
            Dim extractedResult As InvoiceImportResult = Nothing
            ' IsConfigured is checked again here, so a user who answered No, or configured Azure
            ' just now, gets the matching path.
            If AzureDocumentIntelligenceService.IsConfigured() Then
                extractedResult = Await _azureService.AnalyzeInvoiceAsync(FilePath)
                OcrText = extractedResult.RawText
                Dim parserEnd As DateTime = DateTime.Now
                ' On the Azure path the whole call counts as parser time and ocrDuration stays 0.
                parserDuration = Convert.ToInt32((parserEnd - processStart).TotalMilliseconds)
            Else
                OcrText = Await _extractor.ExtractTextAsync(FilePath)
                Dim ocrEnd As DateTime = DateTime.Now
                ocrDuration = Convert.ToInt32((ocrEnd - processStart).TotalMilliseconds)
                extractedResult = Await _parser.ParseInvoiceAsync(OcrText, FilePath)
                Dim parserEnd As DateTime = DateTime.Now
                ' On the local path the time is split: extraction from the start up to ocrEnd,
                ' parsing from ocrEnd to parserEnd.
                parserDuration = Convert.ToInt32((parserEnd - ocrEnd).TotalMilliseconds)
            End If

            ' --- 4. Apply Learned Correction Hints ---
            Dim resolvedId As String = ResolveSupplierId(extractedResult.Supplier.SupplierGSTIN.Value, extractedResult.Supplier.SupplierName.Value)
            ' Learned corrections are applied only when a supplier account is found, because they
            ' are stored per supplier id.
            If Not String.IsNullOrEmpty(resolvedId) Then
                ' Check and apply historical corrections automatically
                Await InvoiceCorrectionLearningService.ApplyLearnedCorrectionsAsync(resolvedId, extractedResult)
            End If

            ' Assigned through the property before the grid is filled, so the header, supplier,
            ' tax and brush bindings refresh first.
            ImportResult = extractedResult

            ' --- 5. Sync extracted items to grid collection ---
            For Each itemDto In extractedResult.Items
                ItemsList.Add(itemDto)
            Next

            ' --- 6. Trigger Validations on parse finalization ---
            Dim validationStart As DateTime = DateTime.Now
            ' RunValidation also copies ItemsList back into ImportResult.Items and sets CanSave,
            ' so the metrics and fields logged next reflect the validated state.
            RunValidation()
            validationDuration = Convert.ToInt32((DateTime.Now - validationStart).TotalMilliseconds)

            ' --- 7. Persist Import Telemetry Metrics, field extractions, and items ---
            Dim historyId As Long = Await InvoiceImportRepository.LogImportMetricsAsync(ImportResult, ocrDuration, parserDuration, validationDuration, "SUCCESS", "")
            ' The id returned by the metrics log links the saved field extractions to that import
            ' record.
            Await InvoiceImportRepository.SaveExtractedFieldsAsync(historyId, ImportResult)

        Catch ex As Exception
            ' Any failure in extraction, parsing, correction, validation or logging ends here.
            MessageBox.Show($"Azure Document Intelligence failed: {ex.Message}", "Processing Error", MessageBoxButton.OK, MessageBoxImage.Error)
            ' The FAILED record uses whatever ImportResult held when the error occurred, which is
            ' still the earlier result if the failure came before the assignment, and records
            ' validation time as 0.
            InvoiceImportRepository.LogImportMetricsAsync(ImportResult, ocrDuration, parserDuration, 0, "FAILED", ex.Message).GetAwaiter().GetResult()
        Finally
            ' Runs on success and failure alike, so TriggerValidation works again.
            IsLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub started by SaveCommand. Steps run in order: revalidate the current grid, require a
    ''' resolved supplier, store corrections, then the purchase transaction.
    ''' </summary>
    Private Async Sub SaveInvoice()
        ' Validate the updated fields against edited grid fields
        RunValidation()

        ' CanSave was just recomputed by RunValidation, so edits made since the last validation
        ' are taken into account.
        If Not CanSave Then
            MessageBox.Show("Please correct blocking validation errors (marked in red) before saving.", "Save Blocked", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim resolvedId As String = ResolveSupplierId(ImportResult.Supplier.SupplierGSTIN.Value, ImportResult.Supplier.SupplierName.Value)
        ' No matching GSTIN or name in the supplier table blocks saving, because corrections and
        ' the transaction both need the account code.
        If String.IsNullOrEmpty(resolvedId) Then
            MessageBox.Show("Supplier does not exist in master ledger. Please create supplier master ledger first.", "Validation Blocked", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Try
            ' 1. Save Manual Corrections, Alias learning paths, and learned fuzzy presets first
            Await SaveManualCorrectionsAsync(resolvedId)

            ' 2. Save Purchase Transaction (Header, matching category-wise Purchase Voucher, details, synchronized Ledger Entries, and audit logs)
            Dim success As Boolean = Await InvoiceImportRepository.SavePurchaseTransactionAsync(ImportResult, resolvedId)
            ' On a False result no message appears and the data stays on screen for another try.
            If success Then
                MessageBox.Show("Jewellery purchase invoice successfully imported, and corrections recorded to supplier layout model!", "Import Complete", MessageBoxButton.OK, MessageBoxImage.Information)
                ClearAll()
            End If
        Catch ex As Exception
            MessageBox.Show($"Error saving purchase: {ex.Message}", "Database Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Records a correction for each field whose current Value differs from what extraction
    ''' produced; String.Compare here is case-sensitive, so a change only in letter case also counts
    ''' as a correction.
    ''' </summary>
    Private Async Function SaveManualCorrectionsAsync(supplierId As String) As Task
        ' Compare extracted header fields and save corrections if edited
        If String.Compare(Header.InvoiceNo.Value, Header.InvoiceNo.ExtractedValue) <> 0 Then
            ' Passes the extracted value, the corrected value and the source text, so the learning
            ' service can map that pattern for this supplier.
            Await InvoiceCorrectionLearningService.SaveCorrectionAsync(supplierId, "InvoiceNo", Header.InvoiceNo.ExtractedValue, Header.InvoiceNo.Value, Header.InvoiceNo.SourceText)
        End If

        If String.Compare(Supplier.SupplierGSTIN.Value, Supplier.SupplierGSTIN.ExtractedValue) <> 0 Then
            Await InvoiceCorrectionLearningService.SaveCorrectionAsync(supplierId, "SupplierGSTIN", Supplier.SupplierGSTIN.ExtractedValue, Supplier.SupplierGSTIN.Value, Supplier.SupplierGSTIN.SourceText)
        End If

        ' Compare extracted item category fields
        For Each itemDto In ItemsList
            If String.Compare(itemDto.Metal.Value, itemDto.Metal.ExtractedValue) <> 0 Then
                ' The item field keys include the description text, so a correction is stored per
                ' distinct item description rather than per row position.
                Await InvoiceCorrectionLearningService.SaveCorrectionAsync(supplierId, "MetalType_" & itemDto.Description.Value, itemDto.Metal.ExtractedValue, itemDto.Metal.Value, itemDto.Description.SourceText)
            End If
            If String.Compare(itemDto.Item.Value, itemDto.Item.ExtractedValue) <> 0 Then
                Await InvoiceCorrectionLearningService.SaveCorrectionAsync(supplierId, "ItemType_" & itemDto.Description.Value, itemDto.Item.ExtractedValue, itemDto.Item.Value, itemDto.Description.SourceText)
            End If
            If String.Compare(itemDto.Purity.Value, itemDto.Purity.ExtractedValue) <> 0 Then
                Await InvoiceCorrectionLearningService.SaveCorrectionAsync(supplierId, "PurityValue_" & itemDto.Description.Value, itemDto.Purity.ExtractedValue, itemDto.Purity.Value, itemDto.Description.SourceText)
            End If
        Next
    End Function

#End Region
End Class

' Backs a branch-maintenance screen. It loads branch rows and ledger accounts through DBHelper,
' filters the branch grid by free text, and mirrors the selected row into separately bound,
' case-normalised properties. Selecting a row copies its columns into the form. Selecting no row,
' or running ClearBranchCommand, resets every field to the blank defaults used for a new branch.
' Save sends the form values to DBHelper, and delete sends the selected row's id; after either
' succeeds, the code calls BranchHelper.GetAllBranches(True), reloads the grid and clears the
' form. Logo and signature pictures are picked from disk, have their near-white pixels made
' transparent, and are kept as Base64 text that LogoImage and SignatureImage decode for display.
Imports System.ComponentModel
Imports System.Data
Imports System.IO
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports System.Windows.Media
Imports GarsaVia

''' <summary>
''' Several setters below run extra work only when SetProperty from ViewModelBase returns True, and
''' computed image properties are announced by hand through OnPropertyChanged.
''' </summary>
Public Class BranchesViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Holds the DefaultView of the last loaded table; ApplyFilter changes its RowFilter, so the
    ''' grid and the record count both see only the filtered rows.
    ''' </summary>
    Private _branchesList As DataView
    Private _selectedBranch As DataRowView
    ''' <summary>
    ''' The first row is a '-- NONE --' entry that LoadLedgers inserts ahead of the queried ledgers.
    ''' </summary>
    Private _ledgerAccountsList As DataTable

    ''' <summary>
    ''' Is 0 after ClearForm and otherwise holds the selected row's BranchId; the SAVE operation
    ''' receives it unchanged.
    ''' </summary>
    Private _branchId As Integer
    Private _branchCode As String = ""
    Private _shortName As String = ""
    Private _branchName As String = ""
    Private _address1 As String = ""
    Private _address2 As String = ""
    Private _address3 As String = ""
    Private _district As String = ""
    Private _state As String = ""
    Private _stateCode As String = ""
    Private _pin As String = ""
    Private _phone As String = ""
    Private _rmMobile1 As String = ""
    Private _rmMobile2 As String = ""
    Private _rmMobile3 As String = ""
    Private _rmMobile4 As String = ""
    Private _email As String = ""
    Private _website As String = ""
    Private _fax As String = ""
    Private _gstin As String = ""
    Private _pan As String = ""
    Private _bankName As String = ""
    Private _bankBranch As String = ""
    Private _ifsc As String = ""
    Private _accountNo As String = ""
    Private _payQRCode As String = ""
    Private _logoBase64 As String = ""
    Private _signatureBase64 As String = ""
    ''' <summary>
    ''' Starts as an empty string, but ClearForm and a DBNull column set it to Nothing; at save time
    ''' both blank and Nothing are sent as Nothing.
    ''' </summary>
    Private _branchLedgerCode As String = ""
    Private _isHeadOffice As Boolean
    Private _isDefaultBranch As Boolean
    Private _printLogoOnly As Boolean
    ''' <summary>
    ''' Defaults to True, the same value ClearForm restores, so a new branch starts active.
    ''' </summary>
    Private _isActive As Boolean = True
    Private _searchText As String = ""
    ''' <summary>
    ''' Shown until the first ApplyFilter call replaces it with a count.
    ''' </summary>
    Private _recordCountText As String = "Loading..."

    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' The filter is reapplied only when SetProperty returns True, so assigning the same
            ' text again does no work.
            If Me.SetProperty(_searchText, value, NameOf(SearchText)) Then ApplyFilter()
        End Set
    End Property

    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(value As String)
            Me.SetProperty(_recordCountText, value, NameOf(RecordCountText))
        End Set
    End Property

    Public Property BranchesList As DataView
        Get
            Return _branchesList
        End Get
        Set(value As DataView)
            Me.SetProperty(_branchesList, value, NameOf(BranchesList))
        End Set
    End Property

    Public Property LedgerAccountsList As DataTable
        Get
            Return _ledgerAccountsList
        End Get
        Set(value As DataTable)
            Me.SetProperty(_ledgerAccountsList, value, NameOf(LedgerAccountsList))
        End Set
    End Property

    Public Property SelectedBranch As DataRowView
        Get
            Return _selectedBranch
        End Get
        Set(value As DataRowView)
            ' Each column goes through the public setters rather than the fields, so the case
            ' rules apply and every change is announced. For example, a stored code 'main' appears
            ' as 'MAIN'.
            If Me.SetProperty(_selectedBranch, value, NameOf(SelectedBranch)) Then
                If _selectedBranch IsNot Nothing Then
                    ' BranchId, IsHeadOffice, IsDefaultBranch and IsActive are converted without a
                    ' DBNull check, so these columns must hold values; Convert.ToInt32 and
                    ' Convert.ToBoolean throw on DBNull.
                    BranchId = Convert.ToInt32(_selectedBranch("BranchId"))
                    BranchCode = _selectedBranch("BranchCode").ToString()
                    ShortName = _selectedBranch("ShortName").ToString()
                    BranchName = _selectedBranch("BranchName").ToString()
                    Address1 = _selectedBranch("Address1").ToString()
                    Address2 = _selectedBranch("Address2").ToString()
                    Address3 = _selectedBranch("Address3").ToString()
                    District = _selectedBranch("District").ToString()
                    State = _selectedBranch("State").ToString()
                    StateCode = _selectedBranch("StateCode").ToString()
                    Pin = _selectedBranch("Pin").ToString()
                    Phone = _selectedBranch("Phone").ToString()
                    ' The four RM mobile columns and PrintLogoOnly are read only if the result set
                    ' contains them. A table without these columns still loads, and the fields
                    ' fall back to blank or False.
                    RMMobile1 = If(_selectedBranch.Row.Table.Columns.Contains("RMMobile1") AndAlso Not IsDBNull(_selectedBranch("RMMobile1")), _selectedBranch("RMMobile1").ToString(), "")
                    RMMobile2 = If(_selectedBranch.Row.Table.Columns.Contains("RMMobile2") AndAlso Not IsDBNull(_selectedBranch("RMMobile2")), _selectedBranch("RMMobile2").ToString(), "")
                    RMMobile3 = If(_selectedBranch.Row.Table.Columns.Contains("RMMobile3") AndAlso Not IsDBNull(_selectedBranch("RMMobile3")), _selectedBranch("RMMobile3").ToString(), "")
                    RMMobile4 = If(_selectedBranch.Row.Table.Columns.Contains("RMMobile4") AndAlso Not IsDBNull(_selectedBranch("RMMobile4")), _selectedBranch("RMMobile4").ToString(), "")
                    ' ToString on DBNull gives an empty string, so these columns need no separate
                    ' null check.
                    Email = _selectedBranch("Email").ToString()
                    Website = _selectedBranch("Website").ToString()
                    Fax = _selectedBranch("Fax").ToString()
                    GSTIN = _selectedBranch("GSTIN").ToString()
                    PAN = _selectedBranch("PAN").ToString()
                    BankName = _selectedBranch("BankName").ToString()
                    BankBranch = If(IsDBNull(_selectedBranch("BankBranch")), "", _selectedBranch("BankBranch").ToString())
                    IFSC = _selectedBranch("IFSC").ToString()
                    AccountNo = _selectedBranch("AccountNo").ToString()
                    PayQRCode = _selectedBranch("PayQRCode").ToString()
                    LogoBase64 = _selectedBranch("LogoBase64").ToString()
                    SignatureBase64 = If(IsDBNull(_selectedBranch("SignatureBase64")), "", _selectedBranch("SignatureBase64").ToString())
                    ' A null ledger code is kept as Nothing, the same value ClearForm uses, rather
                    ' than becoming an empty string.
                    BranchLedgerCode = If(IsDBNull(_selectedBranch("BranchLedgerCode")), Nothing, _selectedBranch("BranchLedgerCode").ToString())
                    IsHeadOffice = Convert.ToBoolean(_selectedBranch("IsHeadOffice"))
                    IsDefaultBranch = Convert.ToBoolean(_selectedBranch("IsDefaultBranch"))
                    PrintLogoOnly = If(_selectedBranch.Row.Table.Columns.Contains("PrintLogoOnly") AndAlso Not IsDBNull(_selectedBranch("PrintLogoOnly")), Convert.ToBoolean(_selectedBranch("PrintLogoOnly")), False)
                    IsActive = Convert.ToBoolean(_selectedBranch("IsActive"))
                Else
                    ' Deselecting resets the form to the defaults used for a new branch.
                    ClearForm()
                End If
            End If
        End Set
    End Property

    Public Property BranchId As Integer
        Get
            Return _branchId
        End Get
        Set(value As Integer)
            Me.SetProperty(_branchId, value, NameOf(BranchId))
        End Set
    End Property

    Public Property BranchCode As String
        Get
            Return _branchCode
        End Get
        Set(value As String)
            ' Every text setter turns Nothing into an empty string, so the Trim and ToUpper calls
            ' in the save path never meet a null. This group also upper-cases, so 'Mg road' is
            ' stored as 'MG ROAD'.
            Me.SetProperty(_branchCode, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(BranchCode))
        End Set
    End Property

    Public Property ShortName As String
        Get
            Return _shortName
        End Get
        Set(value As String)
            Me.SetProperty(_shortName, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(ShortName))
        End Set
    End Property

    Public Property BranchName As String
        Get
            Return _branchName
        End Get
        Set(value As String)
            Me.SetProperty(_branchName, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(BranchName))
        End Set
    End Property

    Public Property Address1 As String
        Get
            Return _address1
        End Get
        Set(value As String)
            Me.SetProperty(_address1, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(Address1))
        End Set
    End Property

    Public Property Address2 As String
        Get
            Return _address2
        End Get
        Set(value As String)
            Me.SetProperty(_address2, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(Address2))
        End Set
    End Property

    Public Property Address3 As String
        Get
            Return _address3
        End Get
        Set(value As String)
            Me.SetProperty(_address3, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(Address3))
        End Set
    End Property

    Public Property District As String
        Get
            Return _district
        End Get
        Set(value As String)
            Me.SetProperty(_district, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(District))
        End Set
    End Property

    Public Property State As String
        Get
            Return _state
        End Get
        Set(value As String)
            Me.SetProperty(_state, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(State))
        End Set
    End Property

    Public Property StateCode As String
        Get
            Return _stateCode
        End Get
        Set(value As String)
            Me.SetProperty(_stateCode, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(StateCode))
        End Set
    End Property

    Public Property Pin As String
        Get
            Return _pin
        End Get
        Set(value As String)
            ' Pin and Phone are upper-cased here too, although the save path only trims them.
            Me.SetProperty(_pin, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(Pin))
        End Set
    End Property

    Public Property Phone As String
        Get
            Return _phone
        End Get
        Set(value As String)
            Me.SetProperty(_phone, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(Phone))
        End Set
    End Property

    Public Property RMMobile1 As String
        Get
            Return _rmMobile1
        End Get
        Set(value As String)
            ' Mobile numbers are trimmed instead of upper-cased, so ' 98 ' is stored as '98'.
            Me.SetProperty(_rmMobile1, If(value IsNot Nothing, value.Trim(), ""), NameOf(RMMobile1))
        End Set
    End Property

    Public Property RMMobile2 As String
        Get
            Return _rmMobile2
        End Get
        Set(value As String)
            Me.SetProperty(_rmMobile2, If(value IsNot Nothing, value.Trim(), ""), NameOf(RMMobile2))
        End Set
    End Property

    Public Property RMMobile3 As String
        Get
            Return _rmMobile3
        End Get
        Set(value As String)
            Me.SetProperty(_rmMobile3, If(value IsNot Nothing, value.Trim(), ""), NameOf(RMMobile3))
        End Set
    End Property

    Public Property RMMobile4 As String
        Get
            Return _rmMobile4
        End Get
        Set(value As String)
            Me.SetProperty(_rmMobile4, If(value IsNot Nothing, value.Trim(), ""), NameOf(RMMobile4))
        End Set
    End Property

    Public Property Email As String
        Get
            Return _email
        End Get
        Set(value As String)
            ' Email and Website are lower-cased, which makes them the exception to the upper-case
            ' rule for the text fields.
            Me.SetProperty(_email, If(value IsNot Nothing, value.ToLower(), ""), NameOf(Email))
        End Set
    End Property

    Public Property Website As String
        Get
            Return _website
        End Get
        Set(value As String)
            Me.SetProperty(_website, If(value IsNot Nothing, value.ToLower(), ""), NameOf(Website))
        End Set
    End Property

    Public Property Fax As String
        Get
            Return _fax
        End Get
        Set(value As String)
            Me.SetProperty(_fax, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(Fax))
        End Set
    End Property

    Public Property GSTIN As String
        Get
            Return _gstin
        End Get
        Set(value As String)
            Me.SetProperty(_gstin, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(GSTIN))
        End Set
    End Property

    Public Property PAN As String
        Get
            Return _pan
        End Get
        Set(value As String)
            Me.SetProperty(_pan, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(PAN))
        End Set
    End Property

    Public Property BankName As String
        Get
            Return _bankName
        End Get
        Set(value As String)
            Me.SetProperty(_bankName, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(BankName))
        End Set
    End Property

    Public Property BankBranch As String
        Get
            Return _bankBranch
        End Get
        Set(value As String)
            Me.SetProperty(_bankBranch, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(BankBranch))
        End Set
    End Property

    Public Property IFSC As String
        Get
            Return _ifsc
        End Get
        Set(value As String)
            Me.SetProperty(_ifsc, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(IFSC))
        End Set
    End Property

    Public Property AccountNo As String
        Get
            Return _accountNo
        End Get
        Set(value As String)
            Me.SetProperty(_accountNo, If(value IsNot Nothing, value.ToUpper(), ""), NameOf(AccountNo))
        End Set
    End Property

    Public Property PayQRCode As String
        Get
            Return _payQRCode
        End Get
        Set(value As String)
            ' Keeps the text's case; the only change is that Nothing becomes an empty string.
            Me.SetProperty(_payQRCode, If(value IsNot Nothing, value, ""), NameOf(PayQRCode))
        End Set
    End Property

    Public Property LogoBase64 As String
        Get
            Return _logoBase64
        End Get
        Set(value As String)
            ' Also raises LogoImage, because that property is computed from this string and has no
            ' field of its own; without this call a new or removed logo would not redraw. Unlike
            ' the text fields, Nothing is stored as given, and LogoImage treats it like an empty
            ' string.
            If Me.SetProperty(_logoBase64, value, NameOf(LogoBase64)) Then
                OnPropertyChanged(NameOf(LogoImage))
            End If
        End Set
    End Property

    Public Property SignatureBase64 As String
        Get
            Return _signatureBase64
        End Get
        Set(value As String)
            ' Raises SignatureImage as well, for the same reason LogoBase64 raises LogoImage.
            If Me.SetProperty(_signatureBase64, value, NameOf(SignatureBase64)) Then
                OnPropertyChanged(NameOf(SignatureImage))
            End If
        End Set
    End Property

    Public ReadOnly Property SignatureImage As ImageSource
        Get
            ' An empty or missing string yields no image instead of an exception.
            If String.IsNullOrEmpty(SignatureBase64) Then Return Nothing
            Try
                ' Each read decodes a new bitmap from the Base64 text; nothing is cached between
                ' reads.
                Dim b = Convert.FromBase64String(SignatureBase64)
                Using ms As New IO.MemoryStream(b)
                    Dim img As New BitmapImage()
                    img.BeginInit()
                    ' OnLoad makes EndInit read the whole stream at once. This is needed because
                    ' the Using block disposes the MemoryStream as soon as the image is returned.
                    img.CacheOption = BitmapCacheOption.OnLoad
                    img.StreamSource = ms
                    img.EndInit()
                    Return img
                End Using
            Catch
                ' Text that is not valid Base64, or bytes that do not decode as an image, give no
                ' picture rather than an error in the binding.
                Return Nothing
            End Try
        End Get
    End Property

    Public Property BranchLedgerCode As String
        Get
            Return _branchLedgerCode
        End Get
        Set(value As String)
            ' Stored without trimming or a case change; the save path trims it and sends Nothing
            ' when it is blank.
            Me.SetProperty(_branchLedgerCode, value, NameOf(BranchLedgerCode))
        End Set
    End Property

    Public Property IsHeadOffice As Boolean
        Get
            Return _isHeadOffice
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isHeadOffice, value, NameOf(IsHeadOffice))
        End Set
    End Property

    Public Property IsDefaultBranch As Boolean
        Get
            Return _isDefaultBranch
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isDefaultBranch, value, NameOf(IsDefaultBranch))
        End Set
    End Property

    Public Property PrintLogoOnly As Boolean
        Get
            Return _printLogoOnly
        End Get
        Set(value As Boolean)
            Me.SetProperty(_printLogoOnly, value, NameOf(PrintLogoOnly))
        End Set
    End Property

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isActive, value, NameOf(IsActive))
        End Set
    End Property

    Public ReadOnly Property LogoImage As ImageSource
        Get
            ' Decodes the same way as SignatureImage: empty text gives Nothing, and OnLoad lets
            ' the stream close before the bitmap is used.
            If String.IsNullOrEmpty(LogoBase64) Then Return Nothing
            Try
                Dim imgBytes = Convert.FromBase64String(LogoBase64)
                Using ms As New IO.MemoryStream(imgBytes)
                    Dim bmp As New BitmapImage()
                    bmp.BeginInit()
                    bmp.CacheOption = BitmapCacheOption.OnLoad
                    bmp.StreamSource = ms
                    bmp.EndInit()
                    Return bmp
                End Using
            Catch
                ' An undecodable logo shows as no image; LogoBase64 keeps its text.
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' All commands are set once in the constructor, and DeleteBranchCommand is the only one with a
    ''' can-execute check.
    ''' </summary>
    Public Property SaveBranchCommand As RelayCommand
    Public Property DeleteBranchCommand As RelayCommand
    Public Property ClearBranchCommand As RelayCommand
    Public Property ClearSearchCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand
    Public Property ChooseLogoCommand As RelayCommand
    Public Property RemoveLogoCommand As RelayCommand
    Public Property ChooseSignatureCommand As RelayCommand
    Public Property RemoveSignatureCommand As RelayCommand

    Public Sub New()
        ' Save and delete share ExecuteBranchOperation, which picks its branch from the mode
        ' string.
        SaveBranchCommand = New RelayCommand(Sub() ExecuteBranchOperation("SAVE"), Nothing)
        ' Delete is offered only while a grid row is selected.
        DeleteBranchCommand = New RelayCommand(Sub() ExecuteBranchOperation("DELETE"), Function() SelectedBranch IsNot Nothing)
        ClearBranchCommand = New RelayCommand(AddressOf ClearForm, Nothing)
        ' Setting SearchText to empty runs ApplyFilter through the setter, which clears the
        ' RowFilter.
        ClearSearchCommand = New RelayCommand(Sub() SearchText = "", Nothing)
        RefreshCommand = New RelayCommand(Sub() LoadData(), Nothing)
        ChooseLogoCommand = New RelayCommand(AddressOf ChooseLogo, Nothing)
        ' Removing a picture only empties the Base64 text, and the image property then returns
        ' Nothing; the database sees the change only on the next save.
        RemoveLogoCommand = New RelayCommand(Sub() LogoBase64 = "", Nothing)
        ChooseSignatureCommand = New RelayCommand(AddressOf ChooseSignature, Nothing)
        RemoveSignatureCommand = New RelayCommand(Sub() SignatureBase64 = "", Nothing)

        ' Ledgers load before branches. Each load catches and reports its own errors, so a failure
        ' in one does not stop the other.
        LoadLedgers()
        LoadData()
    End Sub

    Private Sub ChooseLogo()
        Try
            Dim dlg As New Microsoft.Win32.OpenFileDialog()
            dlg.Title = "Select Branch Logo Image"
            dlg.Filter = "Image Files|*.png;*.jpg;*.jpeg;*.bmp;*.gif"
            ' ShowDialog returns a nullable Boolean, and comparing it with True treats cancelling
            ' and closing the dialog the same way.
            If dlg.ShowDialog() = True Then
                Dim imageBytes = File.ReadAllBytes(dlg.FileName)
                ' If the image cannot be decoded, RemoveBackground returns the file's bytes
                ' unchanged, so the stored value is then in the file's own format rather than PNG.
                Dim cleaned = RemoveBackground(imageBytes)
                LogoBase64 = Convert.ToBase64String(cleaned)
            End If
        Catch ex As Exception
            ' Read errors, such as a missing file or denied access, are shown to the user and
            ' leave the current logo as it was.
            MessageBoxHelper.MsgBox("Error loading image file: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Private Sub ChooseSignature()
        Try
            Dim dlg As New Microsoft.Win32.OpenFileDialog()
            dlg.Title = "Select Branch Signature Image"
            dlg.Filter = "Image Files|*.png;*.jpg;*.jpeg;*.bmp;*.gif"
            If dlg.ShowDialog() = True Then
                Dim imageBytes = File.ReadAllBytes(dlg.FileName)
                ' Follows the same pipeline as ChooseLogo but stores into SignatureBase64, so
                ' SignatureImage refreshes.
                Dim cleaned = RemoveBackground(imageBytes)
                SignatureBase64 = Convert.ToBase64String(cleaned)
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading image file: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the first frame of the image, makes near-white background pixels
    ''' transparent (Alpha = 0), and returns the result as PNG bytes.
    ''' </summary>
    Private Function RemoveBackground(imageBytes As Byte()) As Byte()
        ' Any decode or encode error returns the input untouched, so callers never get an
        ' exception from here.
        Try
            Using ms As New MemoryStream(imageBytes)
                Dim decoder = BitmapDecoder.Create(ms, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad)
                ' Only the first frame is used, so an animated GIF becomes a still image.
                Dim frame = decoder.Frames(0)
                ' Converting to Bgra32 gives four bytes per pixel in blue, green, red, alpha order
                ' whatever the source format was, and the loop below depends on that order.
                Dim converted As New FormatConvertedBitmap(frame, PixelFormats.Bgra32, Nothing, 0)
                ' Rows are tightly packed. A 100-pixel-wide image has a stride of 400 bytes, and a
                ' 100 by 50 image has 5000 pixels and needs a 20000-byte buffer.
                Dim stride = converted.PixelWidth * 4
                Dim pixelCount = converted.PixelHeight * converted.PixelWidth
                Dim pixels(pixelCount * 4 - 1) As Byte
                converted.CopyPixels(pixels, stride, 0)
                For i = 0 To pixelCount - 1
                    Dim idx = i * 4
                    Dim b = pixels(idx)
                    Dim g = pixels(idx + 1)
                    ' A pixel becomes fully transparent only when all three colour bytes exceed
                    ' 220. Blue 230, green 240, red 250 is cleared, while blue 200 with the other
                    ' two at 255 is kept. Only the alpha byte changes; the colour bytes stay as
                    ' they are.
                    If pixels(idx + 2) > 220 AndAlso g > 220 AndAlso b > 220 Then
                        pixels(idx + 3) = 0
                    End If
                Next
                Dim dpiX = converted.DpiX
                Dim dpiY = converted.DpiY
                Dim width = converted.PixelWidth
                Dim height = converted.PixelHeight
                ' The bitmap is rebuilt with the same size, DPI and stride, so the output keeps
                ' the source's dimensions.
                Dim result = BitmapSource.Create(width, height, dpiX, dpiY, PixelFormats.Bgra32, Nothing, pixels, stride)
                Using ms2 As New MemoryStream()
                    ' PNG is used because it keeps the alpha channel that was just written.
                    Dim enc As New PngBitmapEncoder()
                    enc.Frames.Add(BitmapFrame.Create(result))
                    enc.Save(ms2)
                    Return ms2.ToArray()
                End Using
            End Using
        Catch ex As Exception
            Return imageBytes
        End Try
    End Function

    Private Sub LoadLedgers()
        Try
            Dim dt = DBHelper.ExecuteSettingsAdvanced("BRANCH", "SELECT_LEDGERS", Nothing)
            ' A Nothing result is replaced with an empty table so the placeholder row can still be
            ' added.
            If dt Is Nothing Then dt = New DataTable()

            ' A '-- NONE --' row with a DBNull code is placed first so that no ledger can be
            ' chosen. Each column is set only if the table has it, so a table without these
            ' columns still gets a blank first row.
            Dim newRow = dt.NewRow()
            If dt.Columns.Contains("AcCode") Then newRow("AcCode") = DBNull.Value
            If dt.Columns.Contains("DisplayName") Then newRow("DisplayName") = "-- NONE --"
            dt.Rows.InsertAt(newRow, 0)

            LedgerAccountsList = dt
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading ledger accounts: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub LoadData()
        Try
            Dim data = DBHelper.ExecuteSettingsAdvanced("BRANCH", "SELECT", Nothing)
            ' The new view replaces the old one, so the RowFilter has to be set again; ApplyFilter
            ' does this with the current SearchText. If the query returns Nothing, reading
            ' DefaultView throws and the error is reported.
            BranchesList = data.DefaultView
            ApplyFilter()
            ' Clearing the selection runs the setter's ClearForm branch only if a row was selected
            ' before; otherwise SetProperty reports no change and the form is left as it is.
            SelectedBranch = Nothing
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading branches: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    Private Sub ApplyFilter()
        ' There is nothing to filter before the first successful load.
        If BranchesList Is Nothing Then Return
        Try
            If String.IsNullOrWhiteSpace(SearchText) Then
                BranchesList.RowFilter = ""
            Else
                ' Quotes are doubled, and the LIKE wildcards and square brackets are wrapped in
                ' brackets so they match literally. For example, 50% becomes 50[%] and A'1 becomes
                ' A''1.
                Dim t = System.Text.RegularExpressions.Regex.Replace(SearchText.Trim().Replace("'", "''"), "[\[\]*%]", "[$0]")
                ' The text is matched as a substring of code, name, district and phone joined by
                ' OR, so a row shows if any one of them contains it. For example, 50% produces
                ' BranchCode LIKE '%50[%]%'.
                BranchesList.RowFilter = String.Format("BranchCode LIKE '%{0}%' OR BranchName LIKE '%{0}%' OR District LIKE '%{0}%' OR Phone LIKE '%{0}%'", t)
            End If
            UpdateRecordCount()
        Catch ex As Exception
            ' If the expression is rejected, every row is shown instead.
            BranchesList.RowFilter = ""
            UpdateRecordCount()
        End Try
    End Sub

    Private Sub UpdateRecordCount()
        Dim cnt = If(BranchesList IsNot Nothing, BranchesList.Count, 0)
        ' BranchesList.Count counts only the rows that pass the RowFilter: 1 gives '1 Branch', and
        ' 0 or 3 give '0 Branches' or '3 Branches'.
        RecordCountText = If(cnt = 1, "1 Branch", $"{cnt} Branches")
    End Sub

    Private Sub ClearForm()
        ' Each field goes back through its setter, so bound controls update and LogoImage and
        ' SignatureImage are raised again.
        BranchId = 0
        BranchCode = ""
        ShortName = ""
        BranchName = ""
        Address1 = ""
        Address2 = ""
        Address3 = ""
        District = ""
        State = ""
        StateCode = ""
        Pin = ""
        Phone = ""
        RMMobile1 = ""
        RMMobile2 = ""
        RMMobile3 = ""
        RMMobile4 = ""
        Email = ""
        Website = ""
        Fax = ""
        GSTIN = ""
        PAN = ""
        BankName = ""
        BankBranch = ""
        IFSC = ""
        AccountNo = ""
        PayQRCode = ""
        LogoBase64 = ""
        SignatureBase64 = ""
        ' The ledger code is reset to Nothing, not to an empty string.
        BranchLedgerCode = Nothing
        IsHeadOffice = False
        IsDefaultBranch = False
        PrintLogoOnly = False
        IsActive = True
        ' The field is written directly and the change is raised by hand, so the SelectedBranch
        ' setter, which would call ClearForm again, does not run.
        _selectedBranch = Nothing
        OnPropertyChanged(NameOf(SelectedBranch))
    End Sub

    Private Sub ExecuteBranchOperation(opMode As String)
        If opMode = "SAVE" Then
            ' Code and name are the only checks. The first failure shows a message and nothing is
            ' sent.
            If String.IsNullOrWhiteSpace(BranchCode) Then
                MessageBoxHelper.MsgBox("Please enter a valid Branch Code.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If String.IsNullOrWhiteSpace(BranchName) Then
                MessageBoxHelper.MsgBox("Please enter a valid Branch Name.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            Try
                ' Every text value is trimmed and case-normalised again before sending. BranchId
                ' is 0 when it comes from a cleared form and the selected row's id otherwise, and
                ' the flags go as 1 or 0.
                DBHelper.ExecuteSettingsAdvancedNonQuery("BRANCH", "SAVE", New With {
                    .BranchId = BranchId,
                    .BranchCode = BranchCode.Trim().ToUpper(),
                    .ShortName = ShortName.Trim().ToUpper(),
                    .BranchName = BranchName.Trim().ToUpper(),
                    .Address1 = Address1.Trim().ToUpper(),
                    .Address2 = Address2.Trim().ToUpper(),
                    .Address3 = Address3.Trim().ToUpper(),
                    .District = District.Trim().ToUpper(),
                    .State = State.Trim().ToUpper(),
                    .StateCode = StateCode.Trim().ToUpper(),
                    .Pin = Pin.Trim(),
                    .Phone = Phone.Trim(),
                    .RMMobile1 = RMMobile1.Trim(),
                    .RMMobile2 = RMMobile2.Trim(),
                    .RMMobile3 = RMMobile3.Trim(),
                    .RMMobile4 = RMMobile4.Trim(),
                    .Email = Email.Trim().ToLower(),
                    .Website = Website.Trim().ToLower(),
                    .Fax = Fax.Trim(),
                    .GSTIN = GSTIN.Trim().ToUpper(),
                    .PAN = PAN.Trim().ToUpper(),
                    .BankName = BankName.Trim().ToUpper(),
                    .BankBranch = BankBranch.Trim().ToUpper(),
                    .IFSC = IFSC.Trim().ToUpper(),
                    .AccountNo = AccountNo.Trim().ToUpper(),
                    .PayQRCode = PayQRCode.Trim(),
                    .LogoBase64 = LogoBase64,
                    .SignatureBase64 = SignatureBase64,
                    .BranchLedgerCode = If(String.IsNullOrWhiteSpace(BranchLedgerCode), Nothing, BranchLedgerCode.Trim()),
                    .IsHeadOffice = If(IsHeadOffice, 1, 0),
                    .IsDefaultBranch = If(IsDefaultBranch, 1, 0),
                    .IsActive = If(IsActive, 1, 0),
                    .PrintLogoOnly = If(PrintLogoOnly, 1, 0)
                })
                ' This is called only after a successful save or delete.
                BranchHelper.GetAllBranches(True)
                ' Reloading and then clearing leaves the grid current and the form blank, even
                ' when no row was selected before the save.
                LoadData()
                ClearForm()
                MessageBoxHelper.MsgBox("Branch details saved successfully!", MsgBoxStyle.Information, "Success")
            Catch ex As Exception
                ' On any failure the form keeps the entered values, so they can be corrected and
                ' saved again.
                MessageBoxHelper.MsgBox("Error saving branch details: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
            End Try

        ElseIf opMode = "DELETE" Then
            ' Checked again here because this method can be reached without the command's
            ' can-execute test.
            If SelectedBranch IsNot Nothing Then
                ' The confirmation shows the selected row's stored BranchName, not the value being
                ' edited in the form.
                If MessageBoxHelper.MsgBox(String.Format("Are you sure you want to delete branch '{0}'?", SelectedBranch("BranchName")), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm Delete") = MsgBoxResult.Yes Then
                    Try
                        ' The id is read from the selected row rather than from the BranchId
                        ' property, so edits in the form cannot change which branch is deleted.
                        DBHelper.ExecuteSettingsAdvancedNonQuery("BRANCH", "DELETE", New With {.BranchId = Convert.ToInt32(SelectedBranch("BranchId"))})
                        BranchHelper.GetAllBranches(True)
                        LoadData()
                        ClearForm()
                        MessageBoxHelper.MsgBox("Branch deleted successfully.", MsgBoxStyle.Information, "Deleted")
                    Catch ex As Exception
                        ' A failed delete leaves the selection and the form as they were.
                        MessageBoxHelper.MsgBox("Error deleting branch: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
                    End Try
                End If
            End If
        End If
    End Sub

End Class

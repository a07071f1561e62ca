' Backs the category master screen. It loads categories, metals, HSN codes, ledger accounts and
' registers through DBHelper, filters the category grid by search text, and copies the selected
' row into editable properties that are saved or deleted through the CATEGORY settings procedure.
' Selecting a row fills every field from its columns, while ClearCategory and the empty-selection
' branch put back the same new-category defaults. Four document series (wholesale, BOS, issue and
' retail) each keep a prefix and a start number: SelectedDocTab picks which pair CurrentDocPrefix
' and CurrentDocStartNo read and write, and BuildDocSample turns any pair into a preview number.
' AutoAssignLedgers derives ten account codes from the category ID, ensures each ledger head
' exists, reloads the account list and writes the codes into the purchase and sales mapping
' fields, which are stored only on the next save.
Imports Microsoft.Win32
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Imaging
Imports GarsaVia

''' <summary>
''' Setters here run their extra work, such as follow-up notifications, filtering or copying values,
''' only when SetProperty reports a change. Derived read-only properties (samples, previews,
''' summary, tab flags) are never stored, so whichever setter feeds them must raise their names by
''' hand.
''' </summary>
Public Class CategoriesViewModel
    Inherits ViewModelBase

#Region "Fields & Properties"
    ' --- Master Register Lookup Model ---
    Public Class RegisterLookupItem
        ''' <summary>
        ''' One entry of the register dropdown built by LoadRegisters. The first entry there is
        ''' always a placeholder with ID 0, an empty code and the name "-- NONE --". The properties
        ''' are plain fields without change notification, so an edit after the list is bound is not
        ''' pushed to the view.
        ''' </summary>
        Private _RegisterID As Integer
        Public Property RegisterID As Integer
            Get
                Return _RegisterID
            End Get
            Set(value As Integer)
                _RegisterID = value
            End Set
        End Property

        Private _RegisterCode As String
        Public Property RegisterCode As String
            Get
                Return _RegisterCode
            End Get
            Set(value As String)
                _RegisterCode = value
            End Set
        End Property

        Private _RegisterName As String
        Public Property RegisterName As String
            Get
                Return _RegisterName
            End Get
            Set(value As String)
                _RegisterName = value
            End Set
        End Property

        Private _Category As String
        Public Property Category As String
            Get
                Return _Category
            End Get
            Set(value As String)
                _Category = value
            End Set
        End Property

        Private _SortOrder As Integer
        Public Property SortOrder As Integer
            Get
                Return _SortOrder
            End Get
            Set(value As Integer)
                _SortOrder = value
            End Set
        End Property

        ''' <summary>
        ''' Shows the name alone when the code is blank or whitespace; otherwise the code follows
        ''' the name in parentheses. For example, name "SALES" with code "S1" gives "SALES (S1)",
        ''' and name "SALES" with code "  " gives "SALES".
        ''' </summary>
        Public ReadOnly Property DisplayText As String
            Get
                If String.IsNullOrWhiteSpace(RegisterCode) Then
                    Return RegisterName
                End If
                Return $"{RegisterName} ({RegisterCode})"
            End Get
        End Property

        ''' <summary>
        ''' Positional constructor used by LoadRegisters. It stores the values as passed, so the
        ''' trimming and DBNull-to-default handling happen in the caller before this runs.
        ''' </summary>
        Public Sub New(id As Integer, code As String, name As String, cat As String, sort As Integer)
            Me.RegisterID = id
            Me.RegisterCode = code
            Me.RegisterName = name
            Me.Category = cat
            Me.SortOrder = sort
        End Sub
    End Class

    ''' <summary>
    ''' Each change re-runs ApplyFilter, so the grid narrows as the user types. Assigning the same
    ''' text again does not filter again. ClearSearchCommand sets it to empty, which removes the row
    ''' filter.
    ''' </summary>
    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(ByVal value As String)
            If Me.SetProperty(_searchText, value, "SearchText") Then
                ApplyFilter()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as "Loading..." and is replaced by ApplyFilter with the visible row count, such as
    ''' "12 Categories", once a categories table has been stored.
    ''' </summary>
    Private _recordCountText As String = "Loading..."
    Public Property RecordCountText As String
        Get
            Return _recordCountText
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_recordCountText, value, "RecordCountText")
        End Set
    End Property

    Public Property ClearSearchCommand As RelayCommand

    ''' <summary>
    ''' Index of the main editor tab. ClearCategory resets it to 0 so a new entry starts on the
    ''' first tab.
    ''' </summary>
    Private _selectedMainTabIndex As Integer = 0
    Public Property SelectedMainTabIndex As Integer
        Get
            Return _selectedMainTabIndex
        End Get
        Set(ByVal value As Integer)
            Me.SetProperty(_selectedMainTabIndex, value, "SelectedMainTabIndex")
        End Set
    End Property


    ''' <summary>
    ''' Stored trimmed and upper-cased, and Nothing becomes empty. The BosPrefix setter also writes
    ''' this backing field directly, so a BOS prefix change shows up here without passing through
    ''' this setter.
    ''' </summary>
    Private _receiptPrefix As String = ""
    Public Property ReceiptPrefix As String
        Get
            Return _receiptPrefix
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_receiptPrefix, If(value IsNot Nothing, value.Trim().ToUpper(), ""), "ReceiptPrefix")
        End Set
    End Property

    ''' <summary>
    ''' The ten ledger codes for the category's purchase and sales postings (intra, inter and three
    ''' tax heads each). They come from the selected row, are reset to empty for a new category, or
    ''' are filled by AutoAssignLedgers. They are passed to the save call unchanged, and an empty
    ''' value matches the "-- NONE --" account entry.
    ''' </summary>
    Private _purIntraAcCode As String = ""
    Public Property PurIntraAcCode As String
        Get
            Return _purIntraAcCode
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_purIntraAcCode, value, "PurIntraAcCode")
        End Set
    End Property

    Private _purInterAcCode As String = ""
    Public Property PurInterAcCode As String
        Get
            Return _purInterAcCode
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_purInterAcCode, value, "PurInterAcCode")
        End Set
    End Property

    Private _purCgstAcCode As String = ""
    Public Property PurCgstAcCode As String
        Get
            Return _purCgstAcCode
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_purCgstAcCode, value, "PurCgstAcCode")
        End Set
    End Property

    Private _purSgstAcCode As String = ""
    Public Property PurSgstAcCode As String
        Get
            Return _purSgstAcCode
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_purSgstAcCode, value, "PurSgstAcCode")
        End Set
    End Property

    Private _purIgstAcCode As String = ""
    Public Property PurIgstAcCode As String
        Get
            Return _purIgstAcCode
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_purIgstAcCode, value, "PurIgstAcCode")
        End Set
    End Property

    Private _saleIntraAcCode As String = ""
    Public Property SaleIntraAcCode As String
        Get
            Return _saleIntraAcCode
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_saleIntraAcCode, value, "SaleIntraAcCode")
        End Set
    End Property

    Private _saleInterAcCode As String = ""
    Public Property SaleInterAcCode As String
        Get
            Return _saleInterAcCode
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_saleInterAcCode, value, "SaleInterAcCode")
        End Set
    End Property

    Private _saleCgstAcCode As String = ""
    Public Property SaleCgstAcCode As String
        Get
            Return _saleCgstAcCode
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_saleCgstAcCode, value, "SaleCgstAcCode")
        End Set
    End Property

    Private _saleSgstAcCode As String = ""
    Public Property SaleSgstAcCode As String
        Get
            Return _saleSgstAcCode
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_saleSgstAcCode, value, "SaleSgstAcCode")
        End Set
    End Property

    Private _saleIgstAcCode As String = ""
    Public Property SaleIgstAcCode As String
        Get
            Return _saleIgstAcCode
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_saleIgstAcCode, value, "SaleIgstAcCode")
        End Set
    End Property

    ''' <summary>
    ''' Account dropdown source, replaced with a new list by both LoadData and AutoAssignLedgers.
    ''' Its first item always has an empty AcCode and the text "-- NONE --", so an unmapped field
    ''' has a matching entry.
    ''' </summary>
    Private _accountsList As List(Of AccountLookupItem)
    Public Property AccountsList As List(Of AccountLookupItem)
        Get
            Return _accountsList
        End Get
        Set(ByVal value As List(Of AccountLookupItem))
            Me.SetProperty(_accountsList, value, "AccountsList")
        End Set
    End Property

    ''' <summary>
    ''' Image bytes kept as Base64 text. ChooseLogo sets it, RemoveLogoCommand clears it, and the
    ''' save sends it as is. A change also raises LogoPreviewImage, because that property is
    ''' recomputed from this string on every read.
    ''' </summary>
    Private _logoBase64 As String = ""
    Public Property LogoBase64 As String
        Get
            Return _logoBase64
        End Get
        Set(value As String)
            If Me.SetProperty(_logoBase64, value, "LogoBase64") Then
                OnPropertyChanged(NameOf(LogoPreviewImage))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same handling as LogoBase64, for the signature image and its preview.
    ''' </summary>
    Private _signatureBase64 As String = ""
    Public Property SignatureBase64 As String
        Get
            Return _signatureBase64
        End Get
        Set(value As String)
            If Me.SetProperty(_signatureBase64, value, "SignatureBase64") Then
                OnPropertyChanged(NameOf(SignaturePreviewImage))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decodes LogoBase64 into a new bitmap on each read. OnLoad caching makes EndInit read the
    ''' whole stream, so the MemoryStream can be disposed when the Using block ends. Freeze makes
    ''' the bitmap immutable, so it can be used from other threads. Invalid Base64 or bytes that are
    ''' not a decodable image make the property return Nothing rather than throw, which leaves the
    ''' preview blank.
    ''' </summary>
    Public ReadOnly Property LogoPreviewImage As BitmapImage
        Get
            If String.IsNullOrEmpty(LogoBase64) Then Return Nothing
            Try
                Dim bytes() As Byte = Convert.FromBase64String(LogoBase64)
                Using s As New System.IO.MemoryStream(bytes)
                    Dim bmp As New BitmapImage()
                    bmp.BeginInit()
                    bmp.CacheOption = BitmapCacheOption.OnLoad
                    bmp.StreamSource = s
                    bmp.EndInit()
                    bmp.Freeze()
                    Return bmp
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same decoding steps as LogoPreviewImage, applied to SignatureBase64; an empty or undecodable
    ''' value gives Nothing.
    ''' </summary>
    Public ReadOnly Property SignaturePreviewImage As BitmapImage
        Get
            If String.IsNullOrEmpty(SignatureBase64) Then Return Nothing
            Try
                Dim bytes() As Byte = Convert.FromBase64String(SignatureBase64)
                Using s As New System.IO.MemoryStream(bytes)
                    Dim bmp As New BitmapImage()
                    bmp.BeginInit()
                    bmp.CacheOption = BitmapCacheOption.OnLoad
                    bmp.StreamSource = s
                    bmp.EndInit()
                    bmp.Freeze()
                    Return bmp
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Holds the DefaultView of the raw categories table. ApplyFilter changes that view's
    ''' RowFilter, so the grid bound here shows only the rows that match the search text.
    ''' </summary>
    Private _categoriesList As DataView
    Public Property CategoriesList As DataView
        Get
            Return _categoriesList
        End Get
        Set(ByVal value As DataView)
            Me.SetProperty(_categoriesList, value, "CategoriesList")
        End Set
    End Property

    ''' <summary>
    ''' The row that feeds the form. A non-null row copies its columns into the edit properties;
    ''' Nothing resets them to the new-category defaults. Both branches then refresh the
    ''' tab-dependent and sample properties. Nothing runs when the same row is assigned again.
    ''' </summary>
    Private _selectedCategory As DataRowView
    Public Property SelectedCategory As DataRowView
        Get
            Return _selectedCategory
        End Get
        Set(ByVal value As DataRowView)
            If Me.SetProperty(_selectedCategory, value, "SelectedCategory") Then
                ' The columns CategoryId, CategoryName, CategoryType, MetalId, BillMode,
                ' ReceiptType, IsActive and HSNID are read without a Columns.Contains check, so
                ' the SELECT result must include them. Every other column is optional and falls
                ' back to a default when it is absent or DBNull.
                If _selectedCategory IsNot Nothing Then
                    ' Populate variables from selected Datarow
                    CategoryId = Convert.ToInt32(_selectedCategory("CategoryId"))
                    CategoryName = _selectedCategory("CategoryName").ToString()
                    CategoryType = _selectedCategory("CategoryType").ToString()
                    ' MetalId is assigned before AllowAddWeight because the MetalId setter turns
                    ' AllowAddWeight off whenever the metal is not 3. The row's own AllowAddWeight
                    ' value is applied afterwards and therefore is the one that stays.
                    MetalId = If(IsDBNull(_selectedCategory("MetalId")), 0, Convert.ToInt32(_selectedCategory("MetalId")))
                    IsDiamond = If(_selectedCategory.Row.Table.Columns.Contains("IsDiamond") AndAlso Not IsDBNull(_selectedCategory("IsDiamond")), Convert.ToBoolean(_selectedCategory("IsDiamond")), False)
                    AllowAddWeight = If(_selectedCategory.Row.Table.Columns.Contains("AllowAddWeight") AndAlso Not IsDBNull(_selectedCategory("AllowAddWeight")), Convert.ToBoolean(_selectedCategory("AllowAddWeight")), False)
                    AllowStoneDetailing = If(_selectedCategory.Row.Table.Columns.Contains("AllowStoneDetailing") AndAlso Not IsDBNull(_selectedCategory("AllowStoneDetailing")), Convert.ToBoolean(_selectedCategory("AllowStoneDetailing")), False)
                    DetailedBarcoding = If(_selectedCategory.Row.Table.Columns.Contains("DetailedBarcoding") AndAlso Not IsDBNull(_selectedCategory("DetailedBarcoding")), Convert.ToBoolean(_selectedCategory("DetailedBarcoding")), False)
                    ' Defaults for a missing or DBNull flag differ: purchase, retail sales, issue
                    ' and branch prefix default to True, while sales, diamond, add-weight, stone
                    ' detailing and detailed barcoding default to False.
                    AllowPurchase = If(_selectedCategory.Row.Table.Columns.Contains("AllowPurchase") AndAlso Not IsDBNull(_selectedCategory("AllowPurchase")), Convert.ToBoolean(_selectedCategory("AllowPurchase")), True)
                    AllowSales = If(_selectedCategory.Row.Table.Columns.Contains("AllowSales") AndAlso Not IsDBNull(_selectedCategory("AllowSales")), Convert.ToBoolean(_selectedCategory("AllowSales")), False)
                    AllowRetailSales = If(_selectedCategory.Row.Table.Columns.Contains("AllowRetailSales") AndAlso Not IsDBNull(_selectedCategory("AllowRetailSales")), Convert.ToBoolean(_selectedCategory("AllowRetailSales")), True)
                    ' CategoryType is already set above, so a missing AllowCustomerPurchase value
                    ' defaults to True only for type "OLD" in any letter case. For example, "old"
                    ' gives True and "NEW" gives False.
                    AllowCustomerPurchase = If(_selectedCategory.Row.Table.Columns.Contains("AllowCustomerPurchase") AndAlso Not IsDBNull(_selectedCategory("AllowCustomerPurchase")), Convert.ToBoolean(_selectedCategory("AllowCustomerPurchase")), String.Equals(CategoryType, "OLD", StringComparison.OrdinalIgnoreCase))
                    AllowIssue = If(_selectedCategory.Row.Table.Columns.Contains("AllowIssue") AndAlso Not IsDBNull(_selectedCategory("AllowIssue")), Convert.ToBoolean(_selectedCategory("AllowIssue")), True)
                    AllowBranchPrefix = If(_selectedCategory.Row.Table.Columns.Contains("AllowBranchPrefix") AndAlso Not IsDBNull(_selectedCategory("AllowBranchPrefix")), Convert.ToBoolean(_selectedCategory("AllowBranchPrefix")), True)
                    BillPrefix = If(_selectedCategory.Row.Table.Columns.Contains("BillPrefix") AndAlso Not IsDBNull(_selectedCategory("BillPrefix")), _selectedCategory("BillPrefix").ToString(), "")
                    RetailBillPrefix = If(_selectedCategory.Row.Table.Columns.Contains("RetailBillPrefix") AndAlso Not IsDBNull(_selectedCategory("RetailBillPrefix")), _selectedCategory("RetailBillPrefix").ToString(), "")
                    IssueVoucherPrefix = If(_selectedCategory.Row.Table.Columns.Contains("IssueVoucherPrefix") AndAlso Not IsDBNull(_selectedCategory("IssueVoucherPrefix")), _selectedCategory("IssueVoucherPrefix").ToString(), "")
                    ' The BOS prefix takes the BosPrefix column and falls back to the
                    ' ReceiptPrefix column when BosPrefix is blank. For example, an empty
                    ' BosPrefix with ReceiptPrefix "rc" gives BosPrefix "RC" after the setter's
                    ' upper-casing.
                    Dim _colBosPrefix As String = If(_selectedCategory.Row.Table.Columns.Contains("BosPrefix") AndAlso Not IsDBNull(_selectedCategory("BosPrefix")), _selectedCategory("BosPrefix").ToString(), "")
                    Dim _colReceiptPrefix As String = If(_selectedCategory.Row.Table.Columns.Contains("ReceiptPrefix") AndAlso Not IsDBNull(_selectedCategory("ReceiptPrefix")), _selectedCategory("ReceiptPrefix").ToString(), "")
                    BosPrefix = If(Not String.IsNullOrWhiteSpace(_colBosPrefix), _colBosPrefix, _colReceiptPrefix)
                    ' The wholesale start number is read from BillStartNo, then from StartBillNo
                    ' when BillStartNo is absent, DBNull or blank, and otherwise defaults to "1".
                    Dim _colBillStartNo As String = "1"
                    If _selectedCategory.Row.Table.Columns.Contains("BillStartNo") AndAlso Not IsDBNull(_selectedCategory("BillStartNo")) AndAlso Not String.IsNullOrWhiteSpace(_selectedCategory("BillStartNo").ToString()) Then
                        _colBillStartNo = _selectedCategory("BillStartNo").ToString()
                    ElseIf _selectedCategory.Row.Table.Columns.Contains("StartBillNo") AndAlso Not IsDBNull(_selectedCategory("StartBillNo")) AndAlso Not String.IsNullOrWhiteSpace(_selectedCategory("StartBillNo").ToString()) Then
                        _colBillStartNo = _selectedCategory("StartBillNo").ToString()
                    End If
                    BillStartNo = _colBillStartNo
                    ' The retail, issue and BOS start numbers each read a single column and fall
                    ' back to "1" under the same absent, DBNull or blank rules.
                    RetailStartNo = If(_selectedCategory.Row.Table.Columns.Contains("RetailStartNo") AndAlso Not IsDBNull(_selectedCategory("RetailStartNo")) AndAlso Not String.IsNullOrWhiteSpace(_selectedCategory("RetailStartNo").ToString()), _selectedCategory("RetailStartNo").ToString(), "1")
                    IssueStartNo = If(_selectedCategory.Row.Table.Columns.Contains("IssueStartNo") AndAlso Not IsDBNull(_selectedCategory("IssueStartNo")) AndAlso Not String.IsNullOrWhiteSpace(_selectedCategory("IssueStartNo").ToString()), _selectedCategory("IssueStartNo").ToString(), "1")
                    BosStartNo = If(_selectedCategory.Row.Table.Columns.Contains("BosStartNo") AndAlso Not IsDBNull(_selectedCategory("BosStartNo")) AndAlso Not String.IsNullOrWhiteSpace(_selectedCategory("BosStartNo").ToString()), _selectedCategory("BosStartNo").ToString(), "1")
                    RegisterName = If(_selectedCategory.Row.Table.Columns.Contains("RegisterName") AndAlso Not IsDBNull(_selectedCategory("RegisterName")), _selectedCategory("RegisterName").ToString(), "")

                    Dim currentCategoryId As Integer = Convert.ToInt32(_selectedCategory("CategoryId"))
                    Dim currentCategoryName As String = _selectedCategory("CategoryName").ToString()
                    ' Both image strings are read before either is assigned. Each assignment
                    ' refreshes its own preview image when the value differs from the previous
                    ' row's.
                    Dim myLogoBase64 As String = If(_selectedCategory.Row.Table.Columns.Contains("LogoBase64") AndAlso Not IsDBNull(_selectedCategory("LogoBase64")), _selectedCategory("LogoBase64").ToString(), "")
                    Dim mySignatureBase64 As String = If(_selectedCategory.Row.Table.Columns.Contains("SignatureBase64") AndAlso Not IsDBNull(_selectedCategory("SignatureBase64")), _selectedCategory("SignatureBase64").ToString(), "")

                    LogoBase64 = myLogoBase64
                    SignatureBase64 = mySignatureBase64

                    ' A DBNull BillMode becomes "BOTH" and a DBNull ReceiptType becomes
                    ' "TAX_INVOICE", the same values an empty form uses.
                    BillMode = If(IsDBNull(_selectedCategory("BillMode")), "BOTH", _selectedCategory("BillMode").ToString())
                    ReceiptType = If(IsDBNull(_selectedCategory("ReceiptType")), "TAX_INVOICE", _selectedCategory("ReceiptType").ToString())
                    ' ReceiptType holds the comma-joined list built at save time. Each flag is set
                    ' by a case-insensitive substring test, so "TAX_INVOICE,LABOUR_BILL" sets the
                    ' first two flags and leaves LABOUR_INVOICE and NONE False.
                    Dim rtUpper As String = ReceiptType.ToUpper()
                    ReceiptTaxInvoice = rtUpper.Contains("TAX_INVOICE")
                    ReceiptLabourBill = rtUpper.Contains("LABOUR_BILL")
                    ReceiptLabourInvoice = rtUpper.Contains("LABOUR_INVOICE")
                    ReceiptNone = rtUpper.Contains("NONE")
                    ' Raised explicitly because each flag setter notifies the summary only when
                    ' its flag changes, and the summary must reflect the newly loaded row in every
                    ' case.
                    OnPropertyChanged(NameOf(ReceiptSummaryText))
                    IsActive = If(IsDBNull(_selectedCategory("IsActive")), True, Convert.ToBoolean(_selectedCategory("IsActive")))
                    ' A DBNull HSNID maps to 0, the value the save treats as having no HSN.
                    HsnId = If(IsDBNull(_selectedCategory("HSNID")), 0L, Convert.ToInt64(_selectedCategory("HSNID")))
                    ' ReceiptPrefix is assigned after BosPrefix, so it ends up holding the row's
                    ' own ReceiptPrefix column, trimmed and upper-cased, rather than the copy the
                    ' BosPrefix setter wrote into its backing field.
                    ReceiptPrefix = If(_selectedCategory.Row.Table.Columns.Contains("ReceiptPrefix") AndAlso Not IsDBNull(_selectedCategory("ReceiptPrefix")), _selectedCategory("ReceiptPrefix").ToString(), "")
                    PurIntraAcCode = If(_selectedCategory.Row.Table.Columns.Contains("PurIntraAcCode") AndAlso Not IsDBNull(_selectedCategory("PurIntraAcCode")), _selectedCategory("PurIntraAcCode").ToString(), "")
                    PurInterAcCode = If(_selectedCategory.Row.Table.Columns.Contains("PurInterAcCode") AndAlso Not IsDBNull(_selectedCategory("PurInterAcCode")), _selectedCategory("PurInterAcCode").ToString(), "")
                    PurCgstAcCode = If(_selectedCategory.Row.Table.Columns.Contains("PurCgstAcCode") AndAlso Not IsDBNull(_selectedCategory("PurCgstAcCode")), _selectedCategory("PurCgstAcCode").ToString(), "")
                    PurSgstAcCode = If(_selectedCategory.Row.Table.Columns.Contains("PurSgstAcCode") AndAlso Not IsDBNull(_selectedCategory("PurSgstAcCode")), _selectedCategory("PurSgstAcCode").ToString(), "")
                    PurIgstAcCode = If(_selectedCategory.Row.Table.Columns.Contains("PurIgstAcCode") AndAlso Not IsDBNull(_selectedCategory("PurIgstAcCode")), _selectedCategory("PurIgstAcCode").ToString(), "")
                    SaleIntraAcCode = If(_selectedCategory.Row.Table.Columns.Contains("SaleIntraAcCode") AndAlso Not IsDBNull(_selectedCategory("SaleIntraAcCode")), _selectedCategory("SaleIntraAcCode").ToString(), "")
                    SaleInterAcCode = If(_selectedCategory.Row.Table.Columns.Contains("SaleInterAcCode") AndAlso Not IsDBNull(_selectedCategory("SaleInterAcCode")), _selectedCategory("SaleInterAcCode").ToString(), "")
                    SaleCgstAcCode = If(_selectedCategory.Row.Table.Columns.Contains("SaleCgstAcCode") AndAlso Not IsDBNull(_selectedCategory("SaleCgstAcCode")), _selectedCategory("SaleCgstAcCode").ToString(), "")
                    SaleSgstAcCode = If(_selectedCategory.Row.Table.Columns.Contains("SaleSgstAcCode") AndAlso Not IsDBNull(_selectedCategory("SaleSgstAcCode")), _selectedCategory("SaleSgstAcCode").ToString(), "")
                    SaleIgstAcCode = If(_selectedCategory.Row.Table.Columns.Contains("SaleIgstAcCode") AndAlso Not IsDBNull(_selectedCategory("SaleIgstAcCode")), _selectedCategory("SaleIgstAcCode").ToString(), "")
                Else
                    ' These reset values match ClearCategory. A new category starts as type NEW
                    ' with purchase, retail sales, issue and branch prefix enabled, a single tax
                    ' invoice receipt, bill mode BOTH and all start numbers at "1".
                    CategoryId = 0
                    CategoryName = ""
                    CategoryType = "NEW"
                    MetalId = 0
                    IsDiamond = False
                    AllowAddWeight = False
                    AllowStoneDetailing = False
                    DetailedBarcoding = False
                    AllowPurchase = True
                    AllowSales = False
                    AllowRetailSales = True
                    AllowCustomerPurchase = False
                    AllowIssue = True
                    AllowBranchPrefix = True
                    BillPrefix = ""
                    RetailBillPrefix = ""
                    IssueVoucherPrefix = ""
                    BosPrefix = ""
                    ReceiptPrefix = ""
                    PurIntraAcCode = ""
                    PurInterAcCode = ""
                    PurCgstAcCode = ""
                    PurSgstAcCode = ""
                    PurIgstAcCode = ""
                    SaleIntraAcCode = ""
                    SaleInterAcCode = ""
                    SaleCgstAcCode = ""
                    SaleSgstAcCode = ""
                    SaleIgstAcCode = ""
                    BillStartNo = "1"
                    RetailStartNo = "1"
                    IssueStartNo = "1"
                    BosStartNo = "1"
                    RegisterName = ""
                    LogoBase64 = ""
                    SignatureBase64 = ""
                    BillMode = "BOTH"
                    ReceiptType = "TAX_INVOICE"
                    ReceiptTaxInvoice = True
                    ReceiptLabourBill = False
                    ReceiptLabourInvoice = False
                    ReceiptNone = False
                    IsActive = True
                    HsnId = 0
                End If
                ' Raised after both branches because the prefix and start-number setters notify
                ' CurrentDocPrefix and CurrentDocStartNo only for the active tab and only on
                ' change. Without these calls, swapping in a whole row would not be sure to
                ' refresh the previews and the platinum flag.
                OnPropertyChanged(NameOf(CurrentDocPrefix))
                OnPropertyChanged(NameOf(CurrentDocStartNo))
                OnPropertyChanged(NameOf(LivePreviewSample))
                OnPropertyChanged(NameOf(WsSampleBillNo))
                OnPropertyChanged(NameOf(BosSampleBillNo))
                OnPropertyChanged(NameOf(IssueSampleBillNo))
                OnPropertyChanged(NameOf(RetailSampleBillNo))
                OnPropertyChanged(NameOf(IsPlatinum))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any change re-evaluates IsPlatinum. Moving to a metal other than 3 also turns AllowAddWeight
    ''' off, so add-weight stays on only for metal 3 unless a later assignment sets it again.
    ''' </summary>
    Private _metalId As Integer = 0
    Public Property MetalId As Integer
        Get
            Return _metalId
        End Get
        Set(value As Integer)
            If Me.SetProperty(_metalId, value, "MetalId") Then
                OnPropertyChanged(NameOf(IsPlatinum))
                If _metalId <> 3 Then
                    AllowAddWeight = False
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when MetalId is 3; MetalId raises it whenever the metal changes.
    ''' </summary>
    Public ReadOnly Property IsPlatinum As Boolean
        Get
            Return _metalId = 3
        End Get
    End Property

    ''' <summary>
    ''' Metal lookup filled by LoadData; it keeps its previous value if the metals query fails.
    ''' </summary>
    Private _metalsTable As DataTable
    Public Property MetalsTable As DataTable
        Get
            Return _metalsTable
        End Get
        Set(ByVal value As DataTable)
            Me.SetProperty(_metalsTable, value, "MetalsTable")
        End Set
    End Property

    Private _categoryId As Integer
    Public Property CategoryId As Integer
        Get
            Return _categoryId
        End Get
        Set(ByVal value As Integer)
            Me.SetProperty(_categoryId, value, "CategoryId")
        End Set
    End Property

    ''' <summary>
    ''' Upper-cased as typed but not trimmed, and Nothing becomes empty. ExecuteCategoryOperation
    ''' trims the name when building the save parameters, and AutoAssignLedgers trims it when
    ''' building ledger names.
    ''' </summary>
    Private _categoryName As String = ""
    Public Property CategoryName As String
        Get
            Return _categoryName
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_categoryName, If(value IsNot Nothing, value.ToUpper(), ""), "CategoryName")
        End Set
    End Property

    ''' <summary>
    ''' Stored as given. Besides being saved, it sets the AllowCustomerPurchase default when a
    ''' loaded row lacks that value.
    ''' </summary>
    Private _categoryType As String = "NEW"
    Public Property CategoryType As String
        Get
            Return _categoryType
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_categoryType, value, "CategoryType")
        End Set
    End Property

    Private _isDiamond As Boolean = False
    Public Property IsDiamond As Boolean
        Get
            Return _isDiamond
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_isDiamond, value, "IsDiamond")
        End Set
    End Property

    Private _allowAddWeight As Boolean = False
    Public Property AllowAddWeight As Boolean
        Get
            Return _allowAddWeight
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_allowAddWeight, value, "AllowAddWeight")
        End Set
    End Property

    Private _allowStoneDetailing As Boolean = False
    Public Property AllowStoneDetailing As Boolean
        Get
            Return _allowStoneDetailing
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_allowStoneDetailing, value, "AllowStoneDetailing")
        End Set
    End Property

    Private _detailedBarcoding As Boolean = False
    Public Property DetailedBarcoding As Boolean
        Get
            Return _detailedBarcoding
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_detailedBarcoding, value, "DetailedBarcoding")
        End Set
    End Property

    Private _allowPurchase As Boolean = True
    Public Property AllowPurchase As Boolean
        Get
            Return _allowPurchase
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_allowPurchase, value, "AllowPurchase")
        End Set
    End Property

    Private _billMode As String = "BOTH"
    Public Property BillMode As String
        Get
            Return _billMode
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_billMode, value, "BillMode")
        End Set
    End Property

    ''' <summary>
    ''' Raw receipt string from the loaded row. The save does not send this property; it rebuilds
    ''' the string from the four Receipt flags.
    ''' </summary>
    Private _receiptType As String = "TAX_INVOICE"
    Public Property ReceiptType As String
        Get
            Return _receiptType
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_receiptType, value, "ReceiptType")
        End Set
    End Property

    ''' <summary>
    ''' Builds the dropdown caption from the four flags in a fixed order. For example, tax invoice
    ''' and labour invoice checked give "TAX INVOICE, LABOUR INVOICE"; with none checked it shows a
    ''' prompt instead.
    ''' </summary>
    Public ReadOnly Property ReceiptSummaryText As String
        Get
            Dim activeItems As New List(Of String)
            If ReceiptTaxInvoice Then activeItems.Add("TAX INVOICE")
            If ReceiptLabourBill Then activeItems.Add("LABOUR BILL")
            If ReceiptLabourInvoice Then activeItems.Add("LABOUR INVOICE")
            If ReceiptNone Then activeItems.Add("NONE")
            If activeItems.Count = 0 Then Return "-- Select Receipt Types --"
            Return String.Join(", ", activeItems)
        End Get
    End Property

    ''' <summary>
    ''' Each receipt flag setter refreshes ReceiptSummaryText on change. The flags are independent,
    ''' so NONE can be checked together with the others.
    ''' </summary>
    Private _receiptTaxInvoice As Boolean = True
    Public Property ReceiptTaxInvoice As Boolean
        Get
            Return _receiptTaxInvoice
        End Get
        Set(ByVal value As Boolean)
            If Me.SetProperty(_receiptTaxInvoice, value, "ReceiptTaxInvoice") Then
                OnPropertyChanged(NameOf(ReceiptSummaryText))
            End If
        End Set
    End Property

    Private _receiptLabourBill As Boolean = False
    Public Property ReceiptLabourBill As Boolean
        Get
            Return _receiptLabourBill
        End Get
        Set(ByVal value As Boolean)
            If Me.SetProperty(_receiptLabourBill, value, "ReceiptLabourBill") Then
                OnPropertyChanged(NameOf(ReceiptSummaryText))
            End If
        End Set
    End Property

    Private _receiptLabourInvoice As Boolean = False
    Public Property ReceiptLabourInvoice As Boolean
        Get
            Return _receiptLabourInvoice
        End Get
        Set(ByVal value As Boolean)
            If Me.SetProperty(_receiptLabourInvoice, value, "ReceiptLabourInvoice") Then
                OnPropertyChanged(NameOf(ReceiptSummaryText))
            End If
        End Set
    End Property

    Private _receiptNone As Boolean = False
    Public Property ReceiptNone As Boolean
        Get
            Return _receiptNone
        End Get
        Set(ByVal value As Boolean)
            If Me.SetProperty(_receiptNone, value, "ReceiptNone") Then
                OnPropertyChanged(NameOf(ReceiptSummaryText))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The sales, retail sales, customer purchase and issue flags each make the save require the
    ''' matching series prefix: BillPrefix, RetailBillPrefix, BosPrefix and IssueVoucherPrefix.
    ''' </summary>
    Private _allowSales As Boolean = False
    Public Property AllowSales As Boolean
        Get
            Return _allowSales
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_allowSales, value, "AllowSales")
        End Set
    End Property

    Private _allowRetailSales As Boolean = True
    Public Property AllowRetailSales As Boolean
        Get
            Return _allowRetailSales
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_allowRetailSales, value, "AllowRetailSales")
        End Set
    End Property

    Private _allowCustomerPurchase As Boolean = False
    Public Property AllowCustomerPurchase As Boolean
        Get
            Return _allowCustomerPurchase
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_allowCustomerPurchase, value, "AllowCustomerPurchase")
        End Set
    End Property

    Private _allowIssue As Boolean = True
    Public Property AllowIssue As Boolean
        Get
            Return _allowIssue
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_allowIssue, value, "AllowIssue")
        End Set
    End Property

    ''' <summary>
    ''' Controls whether BuildDocSample puts the branch code in front of the prefix, so a change
    ''' refreshes all five sample numbers.
    ''' </summary>
    Private _allowBranchPrefix As Boolean = True
    Public Property AllowBranchPrefix As Boolean
        Get
            Return _allowBranchPrefix
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_allowBranchPrefix, value, "AllowBranchPrefix") Then
                NotifyRulePropertiesChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Wholesale series prefix, stored trimmed and upper-cased. CurrentDocPrefix is raised only
    ''' while the WS tab is shown because only then does it read this field. The retail, issue and
    ''' BOS prefix setters follow the same pattern for their own tabs.
    ''' </summary>
    Private _billPrefix As String = ""
    Public Property BillPrefix As String
        Get
            Return _billPrefix
        End Get
        Set(ByVal value As String)
            Dim v As String = If(value IsNot Nothing, value.Trim().ToUpper(), "")
            If Me.SetProperty(_billPrefix, v, "BillPrefix") Then
                If SelectedDocTab = "WS" Then OnPropertyChanged(NameOf(CurrentDocPrefix))
                NotifyRulePropertiesChanged()
            End If
        End Set
    End Property

    Private _retailBillPrefix As String = ""
    Public Property RetailBillPrefix As String
        Get
            Return _retailBillPrefix
        End Get
        Set(value As String)
            Dim v As String = If(value IsNot Nothing, value.Trim().ToUpper(), "")
            If Me.SetProperty(_retailBillPrefix, v, "RetailBillPrefix") Then
                If SelectedDocTab = "RETAIL" Then OnPropertyChanged(NameOf(CurrentDocPrefix))
                NotifyRulePropertiesChanged()
            End If
        End Set
    End Property

    Private _issueVoucherPrefix As String = ""
    Public Property IssueVoucherPrefix As String
        Get
            Return _issueVoucherPrefix
        End Get
        Set(value As String)
            Dim v As String = If(value IsNot Nothing, value.Trim().ToUpper(), "")
            If Me.SetProperty(_issueVoucherPrefix, v, "IssueVoucherPrefix") Then
                If SelectedDocTab = "ISSUE" Then OnPropertyChanged(NameOf(CurrentDocPrefix))
                NotifyRulePropertiesChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' A change also copies the normalized value into the ReceiptPrefix backing field and raises
    ''' ReceiptPrefix, so the two prefixes agree after any BOS edit. No copy happens when the value
    ''' is unchanged.
    ''' </summary>
    Private _bosPrefix As String = ""
    Public Property BosPrefix As String
        Get
            Return _bosPrefix
        End Get
        Set(ByVal value As String)
            Dim v As String = If(value IsNot Nothing, value.Trim().ToUpper(), "")
            If Me.SetProperty(_bosPrefix, v, "BosPrefix") Then
                _receiptPrefix = v
                OnPropertyChanged(NameOf(ReceiptPrefix))
                If SelectedDocTab = "BOS" Then OnPropertyChanged(NameOf(CurrentDocPrefix))
                NotifyRulePropertiesChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Held as text, so leading zeros are kept: " 0001 " is stored as "0001". Blank or Nothing
    ''' becomes "1". The retail, issue and BOS start numbers use the same rule.
    ''' </summary>
    Private _billStartNo As String = "1"
    Public Property BillStartNo As String
        Get
            Return _billStartNo
        End Get
        Set(ByVal value As String)
            Dim v As String = If(String.IsNullOrWhiteSpace(value), "1", value.Trim())
            If Me.SetProperty(_billStartNo, v, "BillStartNo") Then
                If SelectedDocTab = "WS" Then OnPropertyChanged(NameOf(CurrentDocStartNo))
                NotifyRulePropertiesChanged()
            End If
        End Set
    End Property

    Private _retailStartNo As String = "1"
    Public Property RetailStartNo As String
        Get
            Return _retailStartNo
        End Get
        Set(value As String)
            Dim v As String = If(String.IsNullOrWhiteSpace(value), "1", value.Trim())
            If Me.SetProperty(_retailStartNo, v, "RetailStartNo") Then
                If SelectedDocTab = "RETAIL" Then OnPropertyChanged(NameOf(CurrentDocStartNo))
                NotifyRulePropertiesChanged()
            End If
        End Set
    End Property

    Private _issueStartNo As String = "1"
    Public Property IssueStartNo As String
        Get
            Return _issueStartNo
        End Get
        Set(value As String)
            Dim v As String = If(String.IsNullOrWhiteSpace(value), "1", value.Trim())
            If Me.SetProperty(_issueStartNo, v, "IssueStartNo") Then
                If SelectedDocTab = "ISSUE" Then OnPropertyChanged(NameOf(CurrentDocStartNo))
                NotifyRulePropertiesChanged()
            End If
        End Set
    End Property

    Private _bosStartNo As String = "1"
    Public Property BosStartNo As String
        Get
            Return _bosStartNo
        End Get
        Set(value As String)
            Dim v As String = If(String.IsNullOrWhiteSpace(value), "1", value.Trim())
            If Me.SetProperty(_bosStartNo, v, "BosStartNo") Then
                If SelectedDocTab = "BOS" Then OnPropertyChanged(NameOf(CurrentDocStartNo))
                NotifyRulePropertiesChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Second name for the wholesale start number. It reads the same backing field and writes
    ''' through BillStartNo, so the trimming, the "1" default and the notifications still apply.
    ''' </summary>
    Public Property StartBillNo As String
        Get
            Return _billStartNo
        End Get
        Set(value As String)
            BillStartNo = value
        End Set
    End Property

    ''' <summary>
    ''' Choices offered for FinYearSuffix. The empty entry drops the year segment from the preview,
    ''' because BuildDocSample skips a blank suffix.
    ''' </summary>
    Private _finYearOptions As List(Of String) = New List(Of String) From {"26", "26-27", "2026-27", ""}
    Public Property FinYearOptions As List(Of String)
        Get
            Return _finYearOptions
        End Get
        Set(value As List(Of String))
            Me.SetProperty(_finYearOptions, value, "FinYearOptions")
        End Set
    End Property

    ''' <summary>
    ''' Stored without normalization; BuildDocSample trims spaces and surrounding slashes when it
    ''' uses the value. Any change refreshes every sample number.
    ''' </summary>
    Private _finYearSuffix As String = "26"
    Public Property FinYearSuffix As String
        Get
            Return _finYearSuffix
        End Get
        Set(value As String)
            If Me.SetProperty(_finYearSuffix, value, "FinYearSuffix") Then
                NotifyRulePropertiesChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Upper-cased, with a blank value meaning "WS". A change raises every property that depends on
    ''' the tab. A value other than the four known codes makes CurrentDocPrefix and
    ''' CurrentDocStartNo fall through to the wholesale fields, while all four IsTab flags read
    ''' False.
    ''' </summary>
    Private _selectedDocTab As String = "WS"
    Public Property SelectedDocTab As String
        Get
            Return _selectedDocTab
        End Get
        Set(value As String)
            Dim v As String = If(String.IsNullOrWhiteSpace(value), "WS", value.ToUpper())
            If Me.SetProperty(_selectedDocTab, v, "SelectedDocTab") Then
                OnPropertyChanged(NameOf(CurrentDocPrefix))
                OnPropertyChanged(NameOf(CurrentDocStartNo))
                OnPropertyChanged(NameOf(CurrentDocTitle))
                OnPropertyChanged(NameOf(CurrentDocTypeDescription))
                OnPropertyChanged(NameOf(IsTabWS))
                OnPropertyChanged(NameOf(IsTabBOS))
                OnPropertyChanged(NameOf(IsTabIssue))
                OnPropertyChanged(NameOf(IsTabRetail))
                OnPropertyChanged(NameOf(LivePreviewSample))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pairs with SelectedDocTab for radio-style binding. Setting True selects the tab, while
    ''' setting False is ignored, so unchecking one option never clears the selection. The BOS,
    ''' issue and retail flags below work the same way.
    ''' </summary>
    Public Property IsTabWS As Boolean
        Get
            Return SelectedDocTab = "WS"
        End Get
        Set(value As Boolean)
            If value Then SelectedDocTab = "WS"
        End Set
    End Property

    Public Property IsTabBOS As Boolean
        Get
            Return SelectedDocTab = "BOS"
        End Get
        Set(value As Boolean)
            If value Then SelectedDocTab = "BOS"
        End Set
    End Property

    Public Property IsTabIssue As Boolean
        Get
            Return SelectedDocTab = "ISSUE"
        End Get
        Set(value As Boolean)
            If value Then SelectedDocTab = "ISSUE"
        End Set
    End Property

    Public Property IsTabRetail As Boolean
        Get
            Return SelectedDocTab = "RETAIL"
        End Get
        Set(value As Boolean)
            If value Then SelectedDocTab = "RETAIL"
        End Set
    End Property

    ''' <summary>
    ''' Routes reads and writes to the prefix of the active tab. A write is normalized here and
    ''' again by the target setter. The explicit notifications afterwards cover writes where the
    ''' target setter raised nothing, such as an unchanged value.
    ''' </summary>
    Public Property CurrentDocPrefix As String
        Get
            Select Case SelectedDocTab
                Case "BOS" : Return BosPrefix
                Case "ISSUE" : Return IssueVoucherPrefix
                Case "RETAIL" : Return RetailBillPrefix
                Case Else : Return BillPrefix
            End Select
        End Get
        Set(value As String)
            Dim v As String = If(value IsNot Nothing, value.Trim().ToUpper(), "")
            Select Case SelectedDocTab
                Case "BOS" : BosPrefix = v
                Case "ISSUE" : IssueVoucherPrefix = v
                Case "RETAIL" : RetailBillPrefix = v
                Case Else : BillPrefix = v
            End Select
            OnPropertyChanged(NameOf(CurrentDocPrefix))
            NotifyRulePropertiesChanged()
        End Set
    End Property

    ''' <summary>
    ''' Same routing for start numbers. A blank write becomes "0001" here before it reaches the
    ''' target setter, so blanking through this property stores "0001", whereas blanking a
    ''' start-number property directly stores "1".
    ''' </summary>
    Public Property CurrentDocStartNo As String
        Get
            Select Case SelectedDocTab
                Case "BOS" : Return BosStartNo
                Case "ISSUE" : Return IssueStartNo
                Case "RETAIL" : Return RetailStartNo
                Case Else : Return BillStartNo
            End Select
        End Get
        Set(value As String)
            Dim v As String = If(String.IsNullOrWhiteSpace(value), "0001", value.Trim())
            Select Case SelectedDocTab
                Case "BOS" : BosStartNo = v
                Case "ISSUE" : IssueStartNo = v
                Case "RETAIL" : RetailStartNo = v
                Case Else : BillStartNo = v
            End Select
            OnPropertyChanged(NameOf(CurrentDocStartNo))
            NotifyRulePropertiesChanged()
        End Set
    End Property

    ''' <summary>
    ''' Heading for the active series. Any tab value other than BOS, ISSUE or RETAIL shows the
    ''' wholesale heading, and the description below follows the same rule.
    ''' </summary>
    Public ReadOnly Property CurrentDocTitle As String
        Get
            Select Case SelectedDocTab
                Case "BOS" : Return "Bill of Supply"
                Case "ISSUE" : Return "Delivery Challan (DC / Issue)"
                Case "RETAIL" : Return "Retail Sales Invoice"
                Case Else : Return "Tax Invoice (Wholesale / B2B)"
            End Select
        End Get
    End Property

    Public ReadOnly Property CurrentDocTypeDescription As String
        Get
            Select Case SelectedDocTab
                Case "BOS" : Return "Rule for Composition & Exempted items"
                Case "ISSUE" : Return "Rule for Karigar, Approval & Transfers"
                Case "RETAIL" : Return "Rule for Retail Counter & POS Sales"
                Case Else : Return "Rule for Standard Wholesale / GST Invoices"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Sample for whichever series is active. The four properties below each give a sample for one
    ''' fixed series, whatever tab is shown.
    ''' </summary>
    Public ReadOnly Property LivePreviewSample As String
        Get
            Return BuildDocSample(CurrentDocPrefix, CurrentDocStartNo)
        End Get
    End Property

    Public ReadOnly Property WsSampleBillNo As String
        Get
            Return BuildDocSample(BillPrefix, BillStartNo)
        End Get
    End Property

    Public ReadOnly Property BosSampleBillNo As String
        Get
            Return BuildDocSample(BosPrefix, BosStartNo)
        End Get
    End Property

    Public ReadOnly Property IssueSampleBillNo As String
        Get
            Return BuildDocSample(IssueVoucherPrefix, IssueStartNo)
        End Get
    End Property

    Public ReadOnly Property RetailSampleBillNo As String
        Get
            Return BuildDocSample(RetailBillPrefix, RetailStartNo)
        End Get
    End Property

    ''' <summary>
    ''' Builds a preview number from an optional branch code, the prefix, an optional year suffix
    ''' and the start number, joined by "/"; a blank prefix yields "--". For example, branch "BR1"
    ''' with AllowBranchPrefix True, prefix "ws", suffix "/26-27/" and start "0001" give
    ''' "BR1/WS/26-27/0001". With AllowBranchPrefix False and a blank suffix, the same values give
    ''' "WS/0001".
    ''' </summary>
    Private Function BuildDocSample(pfx As String, startNo As String) As String
        If String.IsNullOrWhiteSpace(pfx) Then Return "--"
        ' The branch code comes from the current branch. A blank code or "GEN" is replaced by the
        ' current company name, trimmed and upper-cased, or by "SK" when no company is set.
        Dim branchCode As String = BranchHelper.GetBranchCode(BranchHelper.GetCurrentBranchId())
        If String.IsNullOrWhiteSpace(branchCode) OrElse branchCode = "GEN" Then
            branchCode = If(Not String.IsNullOrWhiteSpace(DBHelper.CurrentCompany), DBHelper.CurrentCompany.Trim().ToUpper(), "SK")
        End If
        Dim parts As New List(Of String)
        If AllowBranchPrefix AndAlso Not String.IsNullOrWhiteSpace(branchCode) Then
            parts.Add(branchCode.Trim().ToUpper())
        End If
        parts.Add(pfx.Trim().ToUpper())
        ' The If guards against a Nothing suffix. Trim("/"c) strips only leading and trailing
        ' slashes, so an inner slash, as in "26/27", stays and adds an extra separator.
        Dim fy As String = If(FinYearSuffix, "").Trim().Trim("/"c)
        If Not String.IsNullOrWhiteSpace(fy) Then parts.Add(fy)
        ' A blank start number shows as "1", matching the start-number setters.
        Dim sno As String = If(String.IsNullOrWhiteSpace(startNo), "1", startNo.Trim())
        parts.Add(sno)
        Return String.Join("/", parts)
    End Function

    ''' <summary>
    ''' Called after any input that feeds BuildDocSample changes. All five samples are refreshed
    ''' because the branch flag and year suffix affect every series, not only the active one.
    ''' </summary>
    Private Sub NotifyRulePropertiesChanged()
        OnPropertyChanged(NameOf(LivePreviewSample))
        OnPropertyChanged(NameOf(WsSampleBillNo))
        OnPropertyChanged(NameOf(BosSampleBillNo))
        OnPropertyChanged(NameOf(IssueSampleBillNo))
        OnPropertyChanged(NameOf(RetailSampleBillNo))
    End Sub

    ''' <summary>
    ''' Stored upper-cased but not trimmed, and Nothing becomes empty. The save passes it through
    ''' AppUtils.SafeToUpper.
    ''' </summary>
    Private _registerName As String = ""
    Public Property RegisterName As String
        Get
            Return _registerName
        End Get
        Set(ByVal value As String)
            Me.SetProperty(_registerName, If(value IsNot Nothing, value.ToUpper(), ""), "RegisterName")
        End Set
    End Property

    ''' <summary>
    ''' Register dropdown source, replaced as a whole by LoadRegisters.
    ''' </summary>
    Private _registersList As ObservableCollection(Of RegisterLookupItem)
    Public Property RegistersList As ObservableCollection(Of RegisterLookupItem)
        Get
            Return _registersList
        End Get
        Set(ByVal value As ObservableCollection(Of RegisterLookupItem))
            Me.SetProperty(_registersList, value, "RegistersList")
        End Set
    End Property

    Private _isActive As Boolean = True
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            Me.SetProperty(_isActive, value, "IsActive")
        End Set
    End Property

    ''' <summary>
    ''' 0 means no HSN. The save sends it under the key TaxId, with any value of 0 or less sent as
    ''' 0.
    ''' </summary>
    Private _hsnId As Long = 0
    Public Property HsnId As Long
        Get
            Return _hsnId
        End Get
        Set(ByVal value As Long)
            Me.SetProperty(_hsnId, value, "HsnId")
        End Set
    End Property

    ''' <summary>
    ''' HSN dropdown source built by LoadData. It has a computed HSNDisplay column, and its first
    ''' row is the "-- NO HSN --" entry.
    ''' </summary>
    Private _hsnTable As DataTable
    Public Property HsnTable As DataTable
        Get
            Return _hsnTable
        End Get
        Set(ByVal value As DataTable)
            Me.SetProperty(_hsnTable, value, "HsnTable")
        End Set
    End Property

    ''' <summary>
    ''' Fixed choices for CategoryType and BillMode; the defaults "NEW" and "BOTH" used elsewhere
    ''' come from these lists.
    ''' </summary>
    Public ReadOnly Property CategoryTypesList As New List(Of String) From {"NEW", "OLD"}
    Public ReadOnly Property BillModesList As New List(Of String) From {"FIXED", "UNFIXED", "BOTH"}

    Public Property SaveCategoryCommand As RelayCommand
    Public Property DeleteCategoryCommand As RelayCommand
    Public Property ClearCategoryCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand
    Public Property ChooseLogoCommand As RelayCommand
    Public Property RemoveLogoCommand As RelayCommand
    Public Property ChooseSignatureCommand As RelayCommand
    Public Property RemoveSignatureCommand As RelayCommand
    Public Property SelectDocTabCommand As RelayCommand
    Public Property AutoAssignLedgersCommand As RelayCommand
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Wires every command to its handler, then loads all lookups and categories, so the form has
    ''' data as soon as it is built. DeleteCategoryCommand is enabled only while a row is selected.
    ''' An exception from the category query in LoadData is not caught there and would surface from
    ''' this constructor.
    ''' </summary>
    Public Sub New()
        SaveCategoryCommand = New RelayCommand(Sub() ExecuteCategoryOperation("SAVE"), Nothing)
        DeleteCategoryCommand = New RelayCommand(Sub() ExecuteCategoryOperation("DELETE"), Function() SelectedCategory IsNot Nothing)
        ClearCategoryCommand = New RelayCommand(AddressOf ClearCategory, Nothing)
        RefreshCommand = New RelayCommand(AddressOf LoadData, Nothing)
        ChooseLogoCommand = New RelayCommand(AddressOf ChooseLogo, Nothing)
        RemoveLogoCommand = New RelayCommand(Sub() LogoBase64 = "", Nothing)
        ChooseSignatureCommand = New RelayCommand(AddressOf ChooseSignature, Nothing)
        RemoveSignatureCommand = New RelayCommand(Sub() SignatureBase64 = "", Nothing)
        ' The command parameter carries the tab code, such as "BOS"; a missing parameter selects
        ' "WS", and SelectedDocTab upper-cases whatever arrives.
        SelectDocTabCommand = New RelayCommand(Sub(param) SelectedDocTab = If(param IsNot Nothing, param.ToString(), "WS"), Nothing)
        AutoAssignLedgersCommand = New RelayCommand(AddressOf AutoAssignLedgers, Nothing)
        ClearSearchCommand = New RelayCommand(Sub() SearchText = "", Nothing)
        LoadData()
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Reads the chosen file's bytes into LogoBase64 as they are. Whether they decode is only seen
    ''' through LogoPreviewImage returning Nothing. Cancelling the dialog leaves the logo unchanged,
    ''' and read errors are shown in a message box.
    ''' </summary>
    Private Sub ChooseLogo()
        Try
            Dim dialog As New Microsoft.Win32.OpenFileDialog()
            dialog.Title = "Select Category Bill Logo Image"
            dialog.Filter = "Image Files|*.png;*.jpg;*.jpeg;*.bmp;*.gif"
            ' ShowDialog returns a nullable Boolean, and only an explicit True (a confirmed
            ' choice) passes this test.
            If dialog.ShowDialog() = True Then
                Dim bytes() As Byte = IO.File.ReadAllBytes(dialog.FileName)
                LogoBase64 = Convert.ToBase64String(bytes)
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading logo image: " & ex.Message, vbCritical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as ChooseLogo, filling SignatureBase64 instead.
    ''' </summary>
    Private Sub ChooseSignature()
        Try
            Dim dialog As New Microsoft.Win32.OpenFileDialog()
            dialog.Title = "Select Category Signature Image"
            dialog.Filter = "Image Files|*.png;*.jpg;*.jpeg;*.bmp;*.gif"
            If dialog.ShowDialog() = True Then
                Dim bytes() As Byte = IO.File.ReadAllBytes(dialog.FileName)
                SignatureBase64 = Convert.ToBase64String(bytes)
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading signature image: " & ex.Message, vbCritical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' The unfiltered category table from the last LoadData. ApplyFilter works on its DefaultView,
    ''' and ApplyFilter does nothing while this is Nothing.
    ''' </summary>
    Private _rawCategoriesTable As DataTable
    ''' <summary>
    ''' Each lookup load sits in its own Try with an empty Catch. A failed metals, HSN or accounts
    ''' query leaves that property as it was, and the remaining loads still run. The category query
    ''' itself is outside any Try, so its failure reaches the caller.
    ''' </summary>
    Private Sub LoadData()
        Try
            ' Load Metals
            Me.MetalsTable = DBHelper.ExecuteSettingsAdvanced("METAL", "SELECT", Nothing)
        Catch ex As Exception
        End Try

        Try
            ' Load HSN details for dropdown
            Dim hsnTbl As DataTable = DBHelper.ExecuteSettingsAdvanced("CATEGORY", "GET_ACTIVE_HSN", Nothing)
            ' Adds a computed HSNDisplay column to the fetched table. The code comes from HSN,
            ' else HSNCode, else empty, and the description is appended after " - " when present.
            ' For example, code "1234" with description "RINGS" gives "1234 - RINGS", and without
            ' a description just "1234". The HSNDescription column must exist.
            hsnTbl.Columns.Add("HSNDisplay", GetType(String))
            For Each row As DataRow In hsnTbl.Rows
                Dim descStr = If(IsDBNull(row("HSNDescription")), "", row("HSNDescription").ToString())
                Dim hsnStr = If(row.Table.Columns.Contains("HSN") AndAlso Not IsDBNull(row("HSN")), row("HSN").ToString(), If(row.Table.Columns.Contains("HSNCode") AndAlso Not IsDBNull(row("HSNCode")), row("HSNCode").ToString(), ""))
                row("HSNDisplay") = hsnStr & If(String.IsNullOrEmpty(descStr), "", " - " & descStr)
            Next
            ' Prepend NO HSN row to list
            Dim noHsnRow = hsnTbl.NewRow()
            ' The NO HSN row is built after the loop, so it skips the display formatting and sets
            ' HSNDisplay itself. Its HSNID is DBNull, and inserting it at index 0 puts it at the
            ' head of the dropdown.
            noHsnRow("HSNID") = DBNull.Value
            If hsnTbl.Columns.Contains("HSN") Then noHsnRow("HSN") = "-- NO HSN --"
            If hsnTbl.Columns.Contains("HSNCode") Then noHsnRow("HSNCode") = "-- NO HSN --"
            noHsnRow("HSNDisplay") = "-- NO HSN --"
            hsnTbl.Rows.InsertAt(noHsnRow, 0)
            Me.HsnTable = hsnTbl
        Catch ex As Exception
        End Try

        Try
            ' Load GL Accounts
            Dim accTable As DataTable = DBHelper.ExecuteSettingsAdvanced("CATEGORY", "GET_ACCOUNTS", Nothing)
            ' Starts with the "-- NONE --" entry, then adds one entry per account shown as "code -
            ' name". A DBNull code or name becomes empty; for example, code "A1" with a DBNull
            ' name shows "A1 - ".
            Dim accList As New List(Of AccountLookupItem)
            accList.Add(New AccountLookupItem With {.AcCode = "", .AcName = "-- NONE --", .DisplayName = "-- NONE --"})
            If accTable IsNot Nothing Then
                For Each row As DataRow In accTable.Rows
                    Dim sCode As String = If(IsDBNull(row("AcCode")), "", row("AcCode").ToString())
                    Dim sName As String = If(IsDBNull(row("AcName")), "", row("AcName").ToString())
                    accList.Add(New AccountLookupItem With {
                        .AcCode = sCode,
                        .AcName = sName,
                        .DisplayName = sCode & " - " & sName
                    })
                Next
            End If
            Me.AccountsList = accList
        Catch ex As Exception

        End Try

        ' Registers load before categories and handle their own errors, so a register failure does
        ' not stop the category load.
        LoadRegisters()

        ' Load categories
        Dim table As DataTable = DBHelper.ExecuteSettingsAdvanced("CATEGORY", "SELECT", Nothing)
        _rawCategoriesTable = table
        ApplyFilter()

        ' The first row is picked only when nothing is selected yet, so a refresh does not replace
        ' an existing selection.
        If CategoriesList IsNot Nothing AndAlso CategoriesList.Count > 0 AndAlso SelectedCategory Is Nothing Then
            SelectedCategory = CategoriesList(0)
        End If
    End Sub

    ''' <summary>
    ''' Builds the register dropdown: a "-- NONE --" entry with ID 0 first, then one trimmed entry
    ''' per row. DBNull IDs and sort orders become 0, and DBNull texts become empty. Any failure
    ''' leaves RegistersList unchanged.
    ''' </summary>
    Private Sub LoadRegisters()
        Try
            Dim table As DataTable = DBHelper.ExecuteSettingsAdvanced("REGISTER_MASTER", "SELECT", Nothing)
            Dim list As New ObservableCollection(Of RegisterLookupItem)
            list.Add(New RegisterLookupItem(0, "", "-- NONE --", "", 0))
            If table IsNot Nothing Then
                For Each row As DataRow In table.Rows
                    Dim rid As Integer = If(IsDBNull(row("RegisterID")), 0, Convert.ToInt32(row("RegisterID")))
                    Dim rCode As String = If(IsDBNull(row("RegisterCode")), "", row("RegisterCode").ToString().Trim())
                    Dim rName As String = If(IsDBNull(row("RegisterName")), "", row("RegisterName").ToString().Trim())
                    Dim rCat As String = If(IsDBNull(row("Category")), "", row("Category").ToString().Trim())
                    Dim rSort As Integer = If(IsDBNull(row("SortOrder")), 0, Convert.ToInt32(row("SortOrder")))
                    list.Add(New RegisterLookupItem(rid, rCode, rName, rCat, rSort))
                Next
            End If
            Me.RegistersList = list
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A blank search clears the filter. Otherwise a row matches when the text appears anywhere in
    ''' the category name, metal name, register name or the ID converted to text, so "12" also
    ''' matches ID 112. If the filter expression fails, for instance because one of those columns is
    ''' absent, the count falls back to all rows in the table.
    ''' </summary>
    Private Sub ApplyFilter()
        If _rawCategoriesTable IsNot Nothing Then
            Try
                If String.IsNullOrWhiteSpace(SearchText) Then
                    _rawCategoriesTable.DefaultView.RowFilter = ""
                Else
                    ' Escapes the text for a DataView RowFilter LIKE: quotes are doubled, and [, ],
                    ' * and % are bracketed in a single pass, so O'NE becomes O''NE and 5% becomes
                    ' 5[%].
                    Dim safeSearch As String = System.Text.RegularExpressions.Regex.Replace(SearchText.Trim().Replace("'", "''"), "[\[\]*%]", "[$0]")
                    _rawCategoriesTable.DefaultView.RowFilter = $"(CategoryName LIKE '%{safeSearch}%' OR MetalName LIKE '%{safeSearch}%' OR RegisterName LIKE '%{safeSearch}%' OR CONVERT(CategoryId, 'System.String') LIKE '%{safeSearch}%')"
                End If
                ' The same DefaultView object is assigned on every call; the new filter acts on
                ' that view itself. The count reflects the rows left after filtering.
                CategoriesList = _rawCategoriesTable.DefaultView
                RecordCountText = $"{_rawCategoriesTable.DefaultView.Count} Categories"
            Catch ex As Exception
                RecordCountText = $"{_rawCategoriesTable.Rows.Count} Categories"
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Puts the form into new-category mode. It clears the selection, returns to the first main
    ''' tab, then sets every field explicitly, so the defaults do not depend on the selection setter
    ''' having run its reset branch.
    ''' </summary>
    Private Sub ClearCategory()
        SelectedCategory = Nothing
        SelectedMainTabIndex = 0
        ' Reset specific properties directly instead of attempting to select a non-existent 0-row
        CategoryId = 0
        CategoryName = ""
        CategoryType = "NEW"
        MetalId = 0
        HsnId = 0
        IsDiamond = False
        AllowAddWeight = False
        AllowStoneDetailing = False
        DetailedBarcoding = False
        AllowPurchase = True
        AllowSales = False
        AllowRetailSales = True
        AllowCustomerPurchase = False
        AllowIssue = True
        AllowBranchPrefix = True
        BillPrefix = ""
        RetailBillPrefix = ""
        IssueVoucherPrefix = ""
        ' ReceiptPrefix is cleared before BosPrefix. When BosPrefix does change, its setter writes
        ' the same empty value into the receipt prefix.
        ReceiptPrefix = ""
        PurIntraAcCode = ""
        PurInterAcCode = ""
        PurCgstAcCode = ""
        PurSgstAcCode = ""
        PurIgstAcCode = ""
        SaleIntraAcCode = ""
        SaleInterAcCode = ""
        SaleCgstAcCode = ""
        SaleSgstAcCode = ""
        SaleIgstAcCode = ""
        BillStartNo = "1"
        RetailStartNo = "1"
        IssueStartNo = "1"
        BosStartNo = "1"
        BosPrefix = ""
        RegisterName = ""
        LogoBase64 = ""
        SignatureBase64 = ""
        BillMode = "BOTH"
        ReceiptType = "TAX_INVOICE"
        ReceiptTaxInvoice = True
        ReceiptLabourBill = False
        ReceiptLabourInvoice = False
        ReceiptNone = False
        ' Raised explicitly for the same reason as when a row is selected: each flag setter
        ' notifies the summary only when its flag changes.
        OnPropertyChanged(NameOf(ReceiptSummaryText))
        IsActive = True
    End Sub

    ''' <summary>
    ''' Handles the SAVE and DELETE modes; any other mode does nothing.
    ''' </summary>
    Private Sub ExecuteCategoryOperation(ByVal opMode As String)
        If opMode = "SAVE" Then
            ' Validation
            If CategoryId <= 0 OrElse String.IsNullOrWhiteSpace(CategoryName) Then
                MessageBoxHelper.MsgBox("Please enter a valid Category ID and Category Name.", vbExclamation, "Validation Error")
                Return
            End If
            If AllowSales AndAlso String.IsNullOrWhiteSpace(BillPrefix) Then
                MessageBoxHelper.MsgBox("Wholesale / B2B Series Prefix is required when 'Allow Sales (B2B)' is enabled.", vbExclamation, "Validation Error")
                Return
            End If
            If AllowRetailSales AndAlso String.IsNullOrWhiteSpace(RetailBillPrefix) Then
                MessageBoxHelper.MsgBox("Retail Sales Series Prefix is required when 'Allow Sales (B2C)' is enabled.", vbExclamation, "Validation Error")
                Return
            End If
            If AllowCustomerPurchase AndAlso String.IsNullOrWhiteSpace(BosPrefix) Then
                MessageBoxHelper.MsgBox("Purchase from Customers (BOS) Series Prefix is required when 'Allow Purchase from Customers' is enabled.", vbExclamation, "Validation Error")
                Return
            End If
            If AllowIssue AndAlso String.IsNullOrWhiteSpace(IssueVoucherPrefix) Then
                MessageBoxHelper.MsgBox("Issue / Delivery Series Prefix is required when 'Allow Issue/Delivery' is enabled.", vbExclamation, "Validation Error")
                Return
            End If

            ' Build comma-joined ReceiptType string from checkboxes
            Dim rtItems As New List(Of String)
            ' The flags become a comma-joined string in a fixed order, which the selection code
            ' parses back with Contains. For example, labour bill and none checked give
            ' "LABOUR_BILL,NONE". With no flag set, TAX_INVOICE is saved.
            If ReceiptTaxInvoice Then rtItems.Add("TAX_INVOICE")
            If ReceiptLabourBill Then rtItems.Add("LABOUR_BILL")
            If ReceiptLabourInvoice Then rtItems.Add("LABOUR_INVOICE")
            If ReceiptNone Then rtItems.Add("NONE")
            If rtItems.Count = 0 Then rtItems.Add("TAX_INVOICE") ' fallback
            Dim receiptTypeStr As String = String.Join(",", rtItems)

            ' Set all Start Numbers (Common start numbers, default to "1" if blank)
            Dim cBillStartNo As String = If(String.IsNullOrWhiteSpace(BillStartNo), "1", BillStartNo.Trim())
            Dim cRetailStartNo As String = If(String.IsNullOrWhiteSpace(RetailStartNo), "1", RetailStartNo.Trim())
            Dim cIssueStartNo As String = If(String.IsNullOrWhiteSpace(IssueStartNo), "1", IssueStartNo.Trim())
            Dim cBosStartNo As String = If(String.IsNullOrWhiteSpace(BosStartNo), "1", BosStartNo.Trim())

            ' The saved receipt prefix follows the BOS prefix when one is set; otherwise it uses
            ' ReceiptPrefix upper-cased. For example, an empty BosPrefix with ReceiptPrefix "RC"
            ' saves "RC".
            Dim cReceiptPrefix As String = If(Not String.IsNullOrWhiteSpace(BosPrefix), BosPrefix, AppUtils.SafeToUpper(ReceiptPrefix))

            ' Booleans are sent as 1 or 0, and a MetalId or HsnId of 0 or less is sent as 0. HsnId
            ' travels under the key TaxId. Names, prefixes and start numbers go in their
            ' normalized forms.
            Dim params As New Dictionary(Of String, Object) From {
                {"CategoryId", CategoryId},
                {"CategoryName", CategoryName.Trim().ToUpper()},
                {"CategoryType", CategoryType},
                {"MetalId", If(MetalId > 0, MetalId, 0)},
                {"IsDiamond", If(IsDiamond, 1, 0)},
                {"AllowAddWeight", If(AllowAddWeight, 1, 0)},
                {"AllowStoneDetailing", If(AllowStoneDetailing, 1, 0)},
                {"DetailedBarcoding", If(DetailedBarcoding, 1, 0)},
                {"AllowPurchase", If(AllowPurchase, 1, 0)},
                {"AllowSales", If(AllowSales, 1, 0)},
                {"AllowIssue", If(AllowIssue, 1, 0)},
                {"AllowBranchPrefix", If(AllowBranchPrefix, 1, 0)},
                {"BillPrefix", BillPrefix},
                {"RetailBillPrefix", RetailBillPrefix},
                {"IssueVoucherPrefix", IssueVoucherPrefix},
                {"BosPrefix", BosPrefix},
                {"ReceiptPrefix", cReceiptPrefix},
                {"RegisterName", AppUtils.SafeToUpper(RegisterName)},
                {"AllowRetailSales", If(AllowRetailSales, 1, 0)},
                {"AllowCustomerPurchase", If(AllowCustomerPurchase, 1, 0)},
                {"BillStartNo", cBillStartNo},
                {"RetailStartNo", cRetailStartNo},
                {"IssueStartNo", cIssueStartNo},
                {"BosStartNo", cBosStartNo},
                {"PurIntraAcCode", PurIntraAcCode},
                {"PurInterAcCode", PurInterAcCode},
                {"PurCgstAcCode", PurCgstAcCode},
                {"PurSgstAcCode", PurSgstAcCode},
                {"PurIgstAcCode", PurIgstAcCode},
                {"SaleIntraAcCode", SaleIntraAcCode},
                {"SaleInterAcCode", SaleInterAcCode},
                {"SaleCgstAcCode", SaleCgstAcCode},
                {"SaleSgstAcCode", SaleSgstAcCode},
                {"SaleIgstAcCode", SaleIgstAcCode},
                {"BillMode", BillMode},
                {"ReceiptType", receiptTypeStr},
                {"IsActive", If(IsActive, 1, 0)},
                {"TaxId", If(HsnId > 0, HsnId, 0)},
                {"LogoBase64", LogoBase64},
                {"SignatureBase64", SignatureBase64}
            }

            ' After the save, LoadData reloads the lists so the grid shows the stored row, then
            ' ClearCategory empties the form for the next entry. The success message appears only
            ' when the save, the reload and the clear all finish without an exception.
            Try
                DBHelper.ExecuteSettingsAdvancedNonQuery("CATEGORY", "SAVE", params)
                LoadData()
                ClearCategory()
                MessageBoxHelper.MsgBox("Category saved successfully!", vbInformation, "Success")
            Catch ex As Exception
                MessageBoxHelper.MsgBox("Error saving category: " & ex.Message, vbCritical, "Database Error")
            End Try

        ElseIf opMode = "DELETE" Then
            ' Asks for confirmation using the selected row's name, then deletes by that row's
            ' CategoryId column, not by the edited CategoryId field, so an unsaved change to the
            ' ID does not change which row is removed.
            If SelectedCategory IsNot Nothing Then
                Dim result = MessageBoxHelper.MsgBox($"Are you sure you want to delete category {SelectedCategory("CategoryName")}?", vbQuestion + vbYesNo, "Confirm Delete")
                If result = vbYes Then
                    Try
                        Dim paramsDelete As New Dictionary(Of String, Object) From {
                            {"CategoryId", SelectedCategory("CategoryId")}
                        }
                        DBHelper.ExecuteSettingsAdvancedNonQuery("CATEGORY", "DELETE", paramsDelete)
                        LoadData()
                        ClearCategory()
                        MessageBoxHelper.MsgBox("Category deleted successfully.", vbInformation, "Deleted")
                    Catch ex As Exception
                        MessageBoxHelper.MsgBox("Error deleting category: " & ex.Message, vbCritical, "Database Error")
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Requires a category name because every ledger name is built from it. The ten codes follow
    ''' one pattern keyed on the category ID, and they fill the fields without saving the category;
    ''' SaveCategoryCommand stores them.
    ''' </summary>
    Private Sub AutoAssignLedgers()
        If String.IsNullOrWhiteSpace(CategoryName) Then
            CustomMessageBox.ShowBox("Please specify or select a Category first.", vbExclamation, "Category Required", Nothing)
            Return
        End If

        ' An ID of 0 or less, as with an unsaved new category, is treated as 1 for code
        ' generation.
        Dim cId As Integer = If(CategoryId > 0, CategoryId, 1)
        Dim cName As String = CategoryName.Trim().ToUpper()

        Dim pIntra As String = ""
        Dim pInter As String = ""
        Dim pCgst As String = ""
        Dim pSgst As String = ""
        Dim pIgst As String = ""

        Dim sIntra As String = ""
        Dim sInter As String = ""
        Dim sCgst As String = ""
        Dim sSgst As String = ""
        Dim sIgst As String = ""

        ' The general branch reproduces each listed case 1 to 8, e.g. ID 3 gives P3001 and S2201.
        ' For ID 9 it gives purchase P9001 and P9002, input tax T9101 to T9103, sales S2801 and
        ' S2802 (2000 + 8 × 100 + 1, then + 2) and output tax T9201 to T9203. For ID 10 the digits
        ' run on, e.g. P10001 and S2901.
        Select Case cId
            Case 1
                pIntra = "P1001" : pInter = "P1002" : pCgst = "T1101" : pSgst = "T1102" : pIgst = "T1103"
                sIntra = "S2001" : sInter = "S2002" : sCgst = "T1201" : sSgst = "T1202" : sIgst = "T1203"
            Case 2
                pIntra = "P2001" : pInter = "P2002" : pCgst = "T2101" : pSgst = "T2102" : pIgst = "T2103"
                sIntra = "S2101" : sInter = "S2102" : sCgst = "T2201" : sSgst = "T2202" : sIgst = "T2203"
            Case 3
                pIntra = "P3001" : pInter = "P3002" : pCgst = "T3101" : pSgst = "T3102" : pIgst = "T3103"
                sIntra = "S2201" : sInter = "S2202" : sCgst = "T3201" : sSgst = "T3202" : sIgst = "T3203"
            Case 4
                pIntra = "P4001" : pInter = "P4002" : pCgst = "T4101" : pSgst = "T4102" : pIgst = "T4103"
                sIntra = "S2301" : sInter = "S2302" : sCgst = "T4201" : sSgst = "T4202" : sIgst = "T4203"
            Case 5
                pIntra = "P5001" : pInter = "P5002" : pCgst = "T5101" : pSgst = "T5102" : pIgst = "T5103"
                sIntra = "S2401" : sInter = "S2402" : sCgst = "T5201" : sSgst = "T5202" : sIgst = "T5203"
            Case 6
                pIntra = "P6001" : pInter = "P6002" : pCgst = "T6101" : pSgst = "T6102" : pIgst = "T6103"
                sIntra = "S2501" : sInter = "S2502" : sCgst = "T6201" : sSgst = "T6202" : sIgst = "T6203"
            Case 7
                pIntra = "P7001" : pInter = "P7002" : pCgst = "T7101" : pSgst = "T7102" : pIgst = "T7103"
                sIntra = "S2601" : sInter = "S2602" : sCgst = "T7201" : sSgst = "T7202" : sIgst = "T7203"
            Case 8
                pIntra = "P8001" : pInter = "P8002" : pCgst = "T8101" : pSgst = "T8102" : pIgst = "T8103"
                sIntra = "S2701" : sInter = "S2702" : sCgst = "T8201" : sSgst = "T8202" : sIgst = "T8203"
            Case Else
                pIntra = $"P{cId}001" : pInter = $"P{cId}002"
                pCgst = $"T{cId}101" : pSgst = $"T{cId}102" : pIgst = $"T{cId}103"
                sIntra = $"S{2000 + (cId - 1) * 100 + 1}" : sInter = $"S{2000 + (cId - 1) * 100 + 2}"
                sCgst = $"T{cId}201" : sSgst = $"T{cId}202" : sIgst = $"T{cId}203"
        End Select

        ' Each head is ensured before the codes go into the mapping fields, and the account list
        ' is reloaded in between so the new codes appear as dropdown entries.
        ' EnsureCategoryLedgerHead discards its own errors, so this Catch reports only failures
        ' raised outside those calls, such as from the account reload.
        Try
            ' Purchase heads share one group ID, sales heads another, and all six tax heads a
            ' third. Each name combines the trimmed, upper-cased category name with its role, e.g.
            ' "RINGS PURCHASE A/C (INTRA)".
            EnsureCategoryLedgerHead(pIntra, $"{cName} PURCHASE A/C (INTRA)", "E5110", "GENERAL")
            EnsureCategoryLedgerHead(pInter, $"{cName} PURCHASE A/C (INTER)", "E5110", "GENERAL")
            EnsureCategoryLedgerHead(pCgst, $"INPUT CGST - {cName}", "L2120", "GENERAL")
            EnsureCategoryLedgerHead(pSgst, $"INPUT SGST - {cName}", "L2120", "GENERAL")
            EnsureCategoryLedgerHead(pIgst, $"INPUT IGST - {cName}", "L2120", "GENERAL")

            EnsureCategoryLedgerHead(sIntra, $"{cName} SALES A/C (INTRA)", "I4110", "GENERAL")
            EnsureCategoryLedgerHead(sInter, $"{cName} SALES A/C (INTER)", "I4110", "GENERAL")
            EnsureCategoryLedgerHead(sCgst, $"OUTPUT CGST - {cName}", "L2120", "GENERAL")
            EnsureCategoryLedgerHead(sSgst, $"OUTPUT SGST - {cName}", "L2120", "GENERAL")
            EnsureCategoryLedgerHead(sIgst, $"OUTPUT IGST - {cName}", "L2120", "GENERAL")

            ' Rebuilds the account list the same way LoadData does, with "-- NONE --" first and
            ' "code - name" entries after it.
            Dim accTable As DataTable = DBHelper.ExecuteSettingsAdvanced("CATEGORY", "GET_ACCOUNTS", Nothing)
            Dim accList As New List(Of AccountLookupItem)
            accList.Add(New AccountLookupItem With {.AcCode = "", .AcName = "-- NONE --", .DisplayName = "-- NONE --"})
            If accTable IsNot Nothing Then
                For Each row As DataRow In accTable.Rows
                    Dim sCode As String = If(IsDBNull(row("AcCode")), "", row("AcCode").ToString())
                    Dim sName As String = If(IsDBNull(row("AcName")), "", row("AcName").ToString())
                    accList.Add(New AccountLookupItem With {
                        .AcCode = sCode,
                        .AcName = sName,
                        .DisplayName = sCode & " - " & sName
                    })
                Next
            End If
            Me.AccountsList = accList

            ' Assigning the codes after the reload means each mapping field finds its code among
            ' the account entries.
            PurIntraAcCode = pIntra
            PurInterAcCode = pInter
            PurCgstAcCode = pCgst
            PurSgstAcCode = pSgst
            PurIgstAcCode = pIgst

            SaleIntraAcCode = sIntra
            SaleInterAcCode = sInter
            SaleCgstAcCode = sCgst
            SaleSgstAcCode = sSgst
            SaleIgstAcCode = sIgst

            CustomMessageBox.ShowBox($"All 10 dedicated GL heads (Purchase, Sales, Input GST & Output GST) have been auto-assigned for category '{CategoryName}'!", vbInformation, "GL Mapping Configured", Nothing)
        Catch ex As Exception
            CustomMessageBox.ShowBox("Error auto-assigning category ledgers: " & ex.Message, vbCritical, "Error", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Skips blank codes, then asks the ledger procedure to ensure a locked head with the given
    ''' code, name, group ID and ledger type. Exceptions are discarded here, so one failing head
    ''' does not stop the remaining calls in AutoAssignLedgers.
    ''' </summary>
    Private Sub EnsureCategoryLedgerHead(code As String, name As String, gid As String, lType As String)
        If String.IsNullOrWhiteSpace(code) Then Return
        Try
            DBHelper.ExecuteAccLedger("ENSURE_HEAD", New With {.AcCode = code, .AcName = name, .Gid = gid, .LedgerType = lType, .IsLocked = 1})
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class

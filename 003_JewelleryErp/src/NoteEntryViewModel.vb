' Drives a screen for raising purchase and sales credit or debit notes against an existing
' invoice. The chosen category steers the invoice search. Picking an invoice loads its party,
' balances and line rows, and each row's change events call RecalculateTotals so the footer
' follows grid edits. Adjustment type and the interstate flag are pushed from here into every row
' before the totals are rebuilt. Saving validates, sends header, totals and filtered rows to
' DBHelper in one call, then clears the form and searches again so balances include the new note.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarsaVia

Public Class NoteEntryViewModel
    Inherits ViewModelBase

#Region "Commands"
    ''' <summary>
    ''' Each command is created once in the constructor with no can-execute check passed, and the
    ''' view binds to it.
    ''' </summary>
    Public Property SelectCategoryCommand As RelayCommand
    Public Property SearchInvoicesCommand As RelayCommand
    Public Property SelectInvoiceCommand As RelayCommand
    Public Property SetAdjustmentTypeCommand As RelayCommand
    Public Property AddItemCommand As RelayCommand
    Public Property RemoveItemCommand As RelayCommand
    Public Property SaveNoteCommand As RelayCommand
    Public Property ClearFormCommand As RelayCommand
    Public Property NewCommand As RelayCommand
    Public Property CloseCommand As RelayCommand
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The order matters: commands first, then the category flags and default reason, then a note
    ''' number that depends on the category, and last an initial search over the current
    ''' financial-year range.
    ''' </summary>
    Public Sub New()
        _fromDate = FinancialYearHelper.GetCurFinYearStartDate(Nothing)
        _toDate = FinancialYearHelper.GetCurFinYearEndDate(Nothing)

        ' Initialize Commands
        SelectCategoryCommand = New RelayCommand(AddressOf ExecuteSelectCategory, Nothing)
        SearchInvoicesCommand = New RelayCommand(AddressOf ExecuteSearchInvoices, Nothing)
        SelectInvoiceCommand = New RelayCommand(AddressOf ExecuteSelectInvoice, Nothing)
        SetAdjustmentTypeCommand = New RelayCommand(AddressOf ExecuteSetAdjustmentType, Nothing)
        AddItemCommand = New RelayCommand(AddressOf ExecuteAddItem, Nothing)
        RemoveItemCommand = New RelayCommand(AddressOf ExecuteRemoveItem, Nothing)
        SaveNoteCommand = New RelayCommand(AddressOf ExecuteSaveNote, Nothing)
        ClearFormCommand = New RelayCommand(Sub() ExecuteClearForm(), Nothing)
        ' New and Clear run the same reset; neither changes the category, adjustment type, reason,
        ' search text or dates.
        NewCommand = New RelayCommand(Sub() ExecuteClearForm(), Nothing)
        CloseCommand = New RelayCommand(AddressOf ExecuteClose, Nothing)

        EnsureDatabaseSchema()

        ' Sync category flags with default category
        UpdateCategoryFlags()

        ' Generate initial note number
        GenerateNoteNo()

        ' Perform an initial invoice historical search on start
        ExecuteSearchInvoices()
    End Sub

    Private Sub EnsureDatabaseSchema()
    End Sub
#End Region

#Region "Category Controls"
    ''' <summary>
    ''' Categories are compared as exact upper-case strings against four codes: PURCHASE_DEBIT,
    ''' PURCHASE_CREDIT, SALES_CREDIT and SALES_DEBIT. The default agrees with the initial
    ''' IsSalesCredit flag and the default reason.
    ''' </summary>
    Private _noteCategory As String = "SALES_CREDIT"
    Public Property NoteCategory As String
        Get
            Return _noteCategory
        End Get
        Set(value As String)
            ' Only a real change runs this chain. Flags and reason come first, then a note number
            ' for the new category, then a form reset, then a search so the list holds invoices
            ' for the new category.
            If Me.SetProperty(_noteCategory, value) Then
                UpdateCategoryFlags()
                GenerateNoteNo()
                ExecuteClearForm(True)
                ExecuteSearchInvoices()
            End If
        End Set
    End Property

    Private _isPurchaseDebit As Boolean = False
    Public Property IsPurchaseDebit As Boolean
        Get
            Return _isPurchaseDebit
        End Get
        Set(value As Boolean)
            ' Radio-style binding: only a True value switches the category, and the NoteCategory
            ' setter then rewrites all four flags. Setting False alone just stores False and
            ' leaves the category unchanged, so the view must set the newly chosen flag to True.
            If Me.SetProperty(_isPurchaseDebit, value) AndAlso value Then
                NoteCategory = "PURCHASE_DEBIT"
            End If
        End Set
    End Property

    Private _isPurchaseCredit As Boolean = False
    Public Property IsPurchaseCredit As Boolean
        Get
            Return _isPurchaseCredit
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_isPurchaseCredit, value) AndAlso value Then
                NoteCategory = "PURCHASE_CREDIT"
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts True to match the default SALES_CREDIT category before the constructor resyncs the
    ''' flags.
    ''' </summary>
    Private _isSalesCredit As Boolean = True
    Public Property IsSalesCredit As Boolean
        Get
            Return _isSalesCredit
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_isSalesCredit, value) AndAlso value Then
                NoteCategory = "SALES_CREDIT"
            End If
        End Set
    End Property

    Private _isSalesDebit As Boolean = False
    Public Property IsSalesDebit As Boolean
        Get
            Return _isSalesDebit
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_isSalesDebit, value) AndAlso value Then
                NoteCategory = "SALES_DEBIT"
            End If
        End Set
    End Property

    Public ReadOnly Property NoteCategoryTitle As String
        Get
            ' Any value outside the four codes, such as an unrecognised command parameter, gets
            ' the generic title and also leaves all four flags False.
            Select Case NoteCategory
                Case "PURCHASE_DEBIT"
                    Return "Purchase Debit Note (Return to Supplier / Rate Diff)"
                Case "PURCHASE_CREDIT"
                    Return "Purchase Credit Note (Rate Increase / Supplementary)"
                Case "SALES_CREDIT"
                    Return "Sales Credit Note (Customer Return / Discount)"
                Case "SALES_DEBIT"
                    Return "Sales Debit Note (Supplementary / Additional Charge)"
                Case Else
                    Return "Credit / Debit Note Entry"
            End Select
        End Get
    End Property

    Private Sub UpdateCategoryFlags()
        ' Backing fields are written directly rather than through the flag setters, because those
        ' setters assign NoteCategory and would re-enter this chain. The notifications below keep
        ' the view in step.
        _isPurchaseDebit = (_noteCategory = "PURCHASE_DEBIT")
        _isPurchaseCredit = (_noteCategory = "PURCHASE_CREDIT")
        _isSalesCredit = (_noteCategory = "SALES_CREDIT")
        _isSalesDebit = (_noteCategory = "SALES_DEBIT")

        OnPropertyChanged(NameOf(IsPurchaseDebit))
        OnPropertyChanged(NameOf(IsPurchaseCredit))
        OnPropertyChanged(NameOf(IsSalesCredit))
        OnPropertyChanged(NameOf(IsSalesDebit))

        ' A category beginning with PURCHASE gets the supplier-return reason and anything else the
        ' customer one. Both are entries of ReasonsList. Any reason the user had picked is
        ' overwritten on every category change.
        If _noteCategory.StartsWith("PURCHASE") Then
            SelectedReason = "Goods Returned to Supplier"
        Else
            SelectedReason = "Customer Return"
        End If

        OnPropertyChanged(NameOf(NoteCategoryTitle))
    End Sub

    Private Sub ExecuteSelectCategory(param As Object)
        If param IsNot Nothing Then
            ' Upper-casing and trimming let a parameter such as " sales_debit" match the codes; a
            ' Nothing parameter is ignored.
            NoteCategory = param.ToString().ToUpper().Trim()
        End If
    End Sub
#End Region

#Region "Invoice Search (Step 1)"
    ''' <summary>
    ''' Trimmed before sending, so leading or trailing spaces do not change the search.
    ''' </summary>
    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            Me.SetProperty(_searchText, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the current financial year's start; the constructor assigns the same helper
    ''' result again before the first search.
    ''' </summary>
    Private _fromDate As DateTime = FinancialYearHelper.GetCurFinYearStartDate(Nothing)
    Public Property FromDate As DateTime
        Get
            Return _fromDate
        End Get
        Set(value As DateTime)
            Me.SetProperty(_fromDate, value)
        End Set
    End Property

    Private _toDate As DateTime = FinancialYearHelper.GetCurFinYearEndDate(Nothing)
    Public Property ToDate As DateTime
        Get
            Return _toDate
        End Get
        Set(value As DateTime)
            Me.SetProperty(_toDate, value)
        End Set
    End Property

    ''' <summary>
    ''' Refilled in place by ExecuteSearchInvoices, so bindings to this collection instance stay
    ''' valid across searches.
    ''' </summary>
    Private _invoicesList As New ObservableCollection(Of InvoiceSearchItem)
    Public Property InvoicesList As ObservableCollection(Of InvoiceSearchItem)
        Get
            Return _invoicesList
        End Get
        Set(value As ObservableCollection(Of InvoiceSearchItem))
            Me.SetProperty(_invoicesList, value)
        End Set
    End Property

    Private _selectedInvoice As InvoiceSearchItem
    Public Property SelectedInvoice As InvoiceSearchItem
        Get
            Return _selectedInvoice
        End Get
        Set(value As InvoiceSearchItem)
            ' Details load only when SetProperty reports a change and the value is not Nothing.
            ' Clearing the selection, as ExecuteClearForm does, loads nothing, and a value
            ' SetProperty treats as unchanged does not reload.
            If Me.SetProperty(_selectedInvoice, value) AndAlso value IsNot Nothing Then
                For Each item In InvoicesList
                    ' The highlight is matched by InvoiceId, not by reference, so any list entry
                    ' with the same id is marked.
                    item.IsSelected = (item.InvoiceId = value.InvoiceId)
                Next
                LoadInvoiceDetails(value)
            End If
        End Set
    End Property

    Public Sub ExecuteSearchInvoices()
        ' Clearing first means a failed query leaves the list empty, or holding only the rows read
        ' before the error.
        InvoicesList.Clear()
        Try
            ' Dates go as yyyy-MM-dd text, the branch is fixed at 1, and the category limits which
            ' invoices come back.
            Dim st = New With {
                .NoteCategory = NoteCategory,
                .FromDate = FromDate.ToString("yyyy-MM-dd"),
                .ToDate = ToDate.ToString("yyyy-MM-dd"),
                .SearchText = SearchText.Trim(),
                .BranchId = 1
            }

            Dim dt As DataTable = DBHelper.ExecuteCDNotes("SEARCH_INVOICES", st)
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    ' A DBNull in any converted column makes Convert throw. That ends the loop in
                    ' the Catch, with the rows added so far kept.
                    Dim totalAmount As Decimal = Convert.ToDecimal(row("TotalAmount"))
                    Dim adjustedAmount As Decimal = Convert.ToDecimal(row("AdjustedAmount"))
                    Dim balanceAvailable As Decimal = Convert.ToDecimal(row("BalanceAvailable"))

                    ' Map status dynamically based on balances
                    Dim status As String = "Open"
                    ' Status comes from the balances. With a total of 1000, adjusted 1000 gives
                    ' Posted, adjusted 400 gives Partially Adjusted and adjusted 0 stays Open. A
                    ' zero-total invoice with nothing adjusted stays Open rather than counting as
                    ' fully adjusted.
                    If adjustedAmount >= totalAmount AndAlso totalAmount > 0 Then
                        status = "Posted"
                    ElseIf adjustedAmount > 0 Then
                        status = "Partially Adjusted"
                    End If

                    InvoicesList.Add(New InvoiceSearchItem() With {
                        .InvoiceId = Convert.ToInt64(row("InvoiceId")),
                        .InvoiceNo = Convert.ToString(row("InvoiceNo")),
                        .InvoiceDate = Convert.ToDateTime(row("InvoiceDate")),
                        .PartyName = Convert.ToString(row("PartyName")),
                        .PartyAcCode = Convert.ToString(row("PartyAcCode")),
                        .InvoiceType = Convert.ToString(row("InvoiceType")),
                        .TotalAmount = totalAmount,
                        .AdjustedAmount = adjustedAmount,
                        .BalanceAvailable = balanceAvailable,
                        .Status = status
                    })
                Next
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error searching invoices: " & ex.Message, MsgBoxStyle.Critical, "Search Error")
        End Try
    End Sub

    Private Sub ExecuteSelectInvoice(param As Object)
        ' Entry point for a row click; parameters that are not invoice items are ignored. The
        ' SelectedInvoice setter repeats the highlight and triggers the load.
        Dim selected = TryCast(param, InvoiceSearchItem)
        If selected IsNot Nothing Then
            For Each item In InvoicesList
                item.IsSelected = (item.InvoiceId = selected.InvoiceId)
            Next
            SelectedInvoice = selected
        End If
    End Sub

    Private Sub LoadInvoiceDetails(item As InvoiceSearchItem)
        ' Set original invoice properties
        OriginalInvoiceNo = item.InvoiceNo
        OriginalInvoiceDate = item.InvoiceDate
        ' Header balances are copied from the search row, not re-queried, so they reflect the
        ' state at the last search.
        InvoiceTotalAmount = item.TotalAmount
        AlreadyAdjustedAmount = item.AdjustedAmount
        MaxAdjustableAmount = item.BalanceAvailable

        ' Populate Party details
        SelectedPartyName = item.PartyName
        SelectedPartyAcCode = item.PartyAcCode
        ' Only the exact text "Purchase" makes the party a supplier; any other invoice type,
        ' including empty, maps to CUSTOMER.
        SelectedPartyType = If(item.InvoiceType = "Purchase", "SUPPLIER", "CUSTOMER")

        ' Populate invoice items list
        InvoiceItems.Clear()
        Try
            Dim st = New With {
                .InvoiceId = item.InvoiceId,
                .InvoiceType = item.InvoiceType
            }

            Dim dt As DataTable = DBHelper.ExecuteCDNotes("LOAD_INVOICE_ITEMS", st)
            ' The note is split as the invoice is: IGST when any of its lines carries IGST.
            IsInterstate = dt IsNot Nothing AndAlso dt.Select("IGSTAmount > 0").Length > 0
            ' IsInterstate is already set at this point and InvoiceItems is empty, so its setter's
            ' row loop touched nothing. Each new row gets the flag through its initializer
            ' instead.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Serial numbers follow the order in which the query returns rows, starting at 1.
                Dim slNo As Integer = 1
                For Each row As DataRow In dt.Rows
                    ' Unit is both the original quantity and the starting return quantity, so a
                    ' goods return defaults to every unit with no earlier returns counted.
                    Dim origQty As Decimal = Convert.ToDecimal(row("Unit"))
                    Dim rate As Decimal = Convert.ToDecimal(row("Rate"))
                    Dim taxableVal As Decimal = Convert.ToDecimal(row("TaxableValue"))

                    Dim rowItem As New NoteItemRowViewModel() With {
                        .SlNo = slNo,
                        .ItemDescription = Convert.ToString(row("ItemDescription")),
                        .Category = Convert.ToString(row("Category")),
                        .Purity = Convert.ToString(row("Purity")),
                        .Unit = origQty,
                        .Grwt = Convert.ToDecimal(row("Grwt")),
                        .Stwt = Convert.ToDecimal(row("Stwt")),
                        .Dno = 0,
                        .Dct = If(row.Table.Columns.Contains("Dwt"), Convert.ToDecimal(row("Dwt")), 0D),
                        .Adwt = If(row.Table.Columns.Contains("Adwt"), Convert.ToDecimal(row("Adwt")), 0D),
                        .Netwt = Convert.ToDecimal(row("Ntwt")),
                        .OriginalQty = origQty,
                        .PreviouslyReturned = 0D,
                        .ReturnQty = origQty,
                        .Rate = rate,
                        .OldRate = rate,
                        .NewRate = rate,
                        .RateDiff = 0D,
                        .Mchg = Convert.ToDecimal(row("Mchg")),
                        .Schg = Convert.ToDecimal(row("Schg")),
                        .Dchg = Convert.ToDecimal(row("Dchg")),
                        .TaxableValue = taxableVal,
                        .OldTaxableValue = taxableVal,
                        .GstRate = Convert.ToDecimal(row("GstRate")),
                        .CgstAmount = Convert.ToDecimal(row("CGSTAmount")),
                        .SgstAmount = Convert.ToDecimal(row("SGSTAmount")),
                        .IgstAmount = Convert.ToDecimal(row("IGSTAmount")),
                        .TotalAmount = Convert.ToDecimal(row("TotalAmount")),
                        .IsGoodsReturnMode = Me.IsGoodsReturn,
                        .IsInterstate = Me.IsInterstate,
                        .MetalId = Convert.ToInt32(row("MetalId")),
                        .ItemId = Convert.ToInt32(row("ItemId"))
                    }
                    ' Every row's change event triggers a full footer recalculation; this is how
                    ' grid edits reach TaxableValue through GrandTotal.
                    AddHandler rowItem.PropertyChanged, Sub() RecalculateTotals()
                    InvoiceItems.Add(rowItem)
                    slNo += 1
                Next
            Else
                ' Add a summary item if no line items are present
                Dim dummy As New NoteItemRowViewModel() With {
                    .SlNo = 1,
                    .ItemDescription = "General Jewellery",
                    .Category = "Gold",
                    .Purity = "22K",
                    .Unit = 1D,
                    .Grwt = 0D,
                    .Netwt = 0D,
                    .OriginalQty = 1D,
                    .PreviouslyReturned = 0D,
                    .ReturnQty = 1D,
                    .Rate = 0D,
                    .OldRate = 0D,
                    .NewRate = 0D,
                    .RateDiff = 0D,
                    .TaxableValue = Math.Round(item.TotalAmount / 1.03D, 2),
                    .OldTaxableValue = Math.Round(item.TotalAmount / 1.03D, 2),
                    .GstRate = 3.0D,
                    .CgstAmount = Math.Round((item.TotalAmount - (item.TotalAmount / 1.03D)) / 2.0D, 2),
                    .SgstAmount = Math.Round((item.TotalAmount - (item.TotalAmount / 1.03D)) / 2.0D, 2),
                    .IgstAmount = 0D,
                    .TotalAmount = item.TotalAmount,
                    .IsGoodsReturnMode = Me.IsGoodsReturn,
                    .IsInterstate = Me.IsInterstate
                }
                ' The fallback row works a 3% GST split back from the invoice total. For 1030.00,
                ' taxable is 1030/1.03 = 1000.00 and CGST and SGST are 15.00 each. It gets the
                ' same recalculation handler as loaded rows.
                AddHandler dummy.PropertyChanged, Sub() RecalculateTotals()
                InvoiceItems.Add(dummy)
            End If
            ' The count and totals are refreshed once after all rows are in, because handlers are
            ' attached after each initializer and fire only on later edits.
            TotalItemsCount = InvoiceItems.Count
            RecalculateTotals()
        Catch ex As Exception
            ' After a failure, the header and party fields of the selected invoice stay set, along
            ' with any rows added before the error.
            MessageBoxHelper.MsgBox("Error loading invoice items: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub
#End Region

#Region "Adjustment Setup (Step 2)"
    ''' <summary>
    ''' GOODS_RETURN and VALUE_DIFFERENCE are the recognised types; any other value sets both flags
    ''' False.
    ''' </summary>
    Private _adjustmentType As String = "GOODS_RETURN"
    Public Property AdjustmentType As String
        Get
            Return _adjustmentType
        End Get
        Set(value As String)
            If Me.SetProperty(_adjustmentType, value) Then
                ' Backing fields are written directly for the same re-entry reason as in
                ' UpdateCategoryFlags.
                _isGoodsReturn = (_adjustmentType = "GOODS_RETURN")
                _isValueDifference = (_adjustmentType = "VALUE_DIFFERENCE")

                OnPropertyChanged(NameOf(IsGoodsReturn))
                OnPropertyChanged(NameOf(IsValueDifference))

                ' Update rows settings in grid
                For Each item In InvoiceItems
                    ' Each row gets the new mode and is recomputed before the footer is summed, so
                    ' the totals use values worked out under that mode.
                    item.IsGoodsReturnMode = _isGoodsReturn
                    item.RecalculateRow()
                Next
                RecalculateTotals()
            End If
        End Set
    End Property

    Private _isGoodsReturn As Boolean = True
    Public Property IsGoodsReturn As Boolean
        Get
            Return _isGoodsReturn
        End Get
        Set(value As Boolean)
            ' The same True-only pattern as the category flags: False alone does not change
            ' AdjustmentType.
            If Me.SetProperty(_isGoodsReturn, value) AndAlso value Then
                AdjustmentType = "GOODS_RETURN"
            End If
        End Set
    End Property

    Private _isValueDifference As Boolean = False
    Public Property IsValueDifference As Boolean
        Get
            Return _isValueDifference
        End Get
        Set(value As Boolean)
            If Me.SetProperty(_isValueDifference, value) AndAlso value Then
                AdjustmentType = "VALUE_DIFFERENCE"
            End If
        End Set
    End Property

    Private Sub ExecuteSetAdjustmentType(param As Object)
        If param IsNot Nothing Then
            ' Normalised like the category parameter, so " goods_return" matches; Nothing is
            ' ignored.
            AdjustmentType = param.ToString().ToUpper().Trim()
        End If
    End Sub
#End Region

#Region "Item Entry Rows (Step 3)"
    ''' <summary>
    ''' Each row added to this collection gets a PropertyChanged handler that calls
    ''' RecalculateTotals.
    ''' </summary>
    Private _invoiceItems As New ObservableCollection(Of NoteItemRowViewModel)
    Public Property InvoiceItems As ObservableCollection(Of NoteItemRowViewModel)
        Get
            Return _invoiceItems
        End Get
        Set(value As ObservableCollection(Of NoteItemRowViewModel))
            Me.SetProperty(_invoiceItems, value)
        End Set
    End Property

    Private _totalItemsCount As Integer = 0
    Public Property TotalItemsCount As Integer
        Get
            Return _totalItemsCount
        End Get
        Set(value As Integer)
            Me.SetProperty(_totalItemsCount, value)
        End Set
    End Property

    Private Sub ExecuteAddItem()
        ' The next serial number follows the current count, which stays gap-free because
        ' ExecuteRemoveItem renumbers.
        Dim slNo As Integer = InvoiceItems.Count + 1
        ' Manual rows start with zero taxable value at 3% GST, with the current mode and
        ' interstate flag, so they add nothing to the totals until edited.
        Dim newItem As New NoteItemRowViewModel() With {
            .SlNo = slNo,
            .ItemDescription = "Adjustment Item",
            .Category = "Gold",
            .Purity = "22K",
            .Unit = 1D,
            .Grwt = 0D,
            .Stwt = 0D,
            .Dno = 0,
            .Dct = 0D,
            .Netwt = 0D,
            .OriginalQty = 1D,
            .ReturnQty = 1D,
            .Rate = 0D,
            .OldRate = 0D,
            .NewRate = 0D,
            .RateDiff = 0D,
            .Mchg = 0D,
            .Schg = 0D,
            .Dchg = 0D,
            .TaxableValue = 0D,
            .GstRate = 3.0D,
            .IsGoodsReturnMode = Me.IsGoodsReturn,
            .IsInterstate = Me.IsInterstate
        }
        AddHandler newItem.PropertyChanged, Sub() RecalculateTotals()
        InvoiceItems.Add(newItem)
        TotalItemsCount = InvoiceItems.Count
        RecalculateTotals()
    End Sub

    Private Sub ExecuteRemoveItem(param As Object)
        Dim item = TryCast(param, NoteItemRowViewModel)
        ' The grid keeps at least one row: removal is refused when only one remains or when the
        ' parameter is not a row.
        If item IsNot Nothing AndAlso InvoiceItems.Count > 1 Then
            InvoiceItems.Remove(item)
            ' Reseq row index number
            Dim idx As Integer = 1
            ' Renumbering from 1 keeps SlNo gap-free; removing row 2 of 1, 2, 3 leaves 1, 2.
            For Each r In InvoiceItems
                r.SlNo = idx
                idx += 1
            Next
            TotalItemsCount = InvoiceItems.Count
            RecalculateTotals()
        End If
    End Sub

    ''' <summary>
    ''' Reads row values as they stand and does not ask rows to recompute, so each row must have
    ''' updated its own amounts first.
    ''' </summary>
    Public Sub RecalculateTotals()
        Dim sumTaxable As Decimal = 0D
        Dim sumCgst As Decimal = 0D
        Dim sumSgst As Decimal = 0D
        Dim sumIgst As Decimal = 0D

        For Each item In InvoiceItems
            sumTaxable += item.TaxableValue
            sumCgst += item.CgstAmount
            sumSgst += item.SgstAmount
            sumIgst += item.IgstAmount
        Next

        ' Each sum is rounded to 2 places with Math.Round's default banker's rounding, so 0.125
        ' becomes 0.12. GrandTotal adds the rounded parts so it matches the displayed components,
        ' e.g. 1000.00 + 15.00 + 15.00 + 0.00 = 1030.00.
        TaxableValue = Math.Round(sumTaxable, 2)
        CgstAmount = Math.Round(sumCgst, 2)
        SgstAmount = Math.Round(sumSgst, 2)
        IgstAmount = Math.Round(sumIgst, 2)
        GrandTotal = Math.Round(TaxableValue + CgstAmount + SgstAmount + IgstAmount, 2)
    End Sub
#End Region

#Region "Reason, Remarks & Party Footer"
    ''' <summary>
    ''' Includes both strings UpdateCategoryFlags assigns, so a list bound here always holds the
    ''' default reason.
    ''' </summary>
    Private _reasonsList As New ObservableCollection(Of String) From {
        "Customer Return",
        "Goods Returned to Supplier",
        "Rate Difference / Price Adjustment",
        "Discount / Rebate",
        "Defective Goods / Quality Issue",
        "Correction in Invoice",
        "Other Charges / Adjustments"
    }
    Public Property ReasonsList As ObservableCollection(Of String)
        Get
            Return _reasonsList
        End Get
        Set(value As ObservableCollection(Of String))
            Me.SetProperty(_reasonsList, value)
        End Set
    End Property

    ''' <summary>
    ''' The default matches the reason UpdateCategoryFlags picks for sales categories.
    ''' </summary>
    Private _selectedReason As String = "Customer Return"
    Public Property SelectedReason As String
        Get
            Return _selectedReason
        End Get
        Set(value As String)
            Me.SetProperty(_selectedReason, value)
        End Set
    End Property

    Private _remarks As String = ""
    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            If Me.SetProperty(_remarks, value) Then
                ' A Nothing remark counts as 0 characters; 500 is only shown in the counter and is
                ' not checked here.
                Dim charCount As Integer = If(value IsNot Nothing, value.Length, 0)
                RemarksLength = $"{charCount}/500"
            End If
        End Set
    End Property

    Private _remarksLength As String = "0/500"
    Public Property RemarksLength As String
        Get
            Return _remarksLength
        End Get
        Set(value As String)
            Me.SetProperty(_remarksLength, value)
        End Set
    End Property

    ' Original invoice selected metadata fields
    Private _originalInvoiceNo As String = ""
    ''' <summary>
    ''' Filled from the selected invoice and blanked by ExecuteClearForm; ExecuteSaveNote treats
    ''' blank as "no invoice chosen".
    ''' </summary>
    Public Property OriginalInvoiceNo As String
        Get
            Return _originalInvoiceNo
        End Get
        Set(value As String)
            Me.SetProperty(_originalInvoiceNo, value)
        End Set
    End Property

    Private _originalInvoiceDate As DateTime? = Nothing
    Public Property OriginalInvoiceDate As DateTime?
        Get
            Return _originalInvoiceDate
        End Get
        Set(value As DateTime?)
            Me.SetProperty(_originalInvoiceDate, value)
        End Set
    End Property

    Private _invoiceTotalAmount As Decimal = 0D
    Public Property InvoiceTotalAmount As Decimal
        Get
            Return _invoiceTotalAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_invoiceTotalAmount, value)
        End Set
    End Property

    Private _alreadyAdjustedAmount As Decimal = 0D
    Public Property AlreadyAdjustedAmount As Decimal
        Get
            Return _alreadyAdjustedAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_alreadyAdjustedAmount, value)
        End Set
    End Property

    ''' <summary>
    ''' Filled from BalanceAvailable for display; ExecuteSaveNote does not read it.
    ''' </summary>
    Private _maxAdjustableAmount As Decimal = 0D
    Public Property MaxAdjustableAmount As Decimal
        Get
            Return _maxAdjustableAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_maxAdjustableAmount, value)
        End Set
    End Property

    Private _selectedPartyName As String = ""
    Public Property SelectedPartyName As String
        Get
            Return _selectedPartyName
        End Get
        Set(value As String)
            Me.SetProperty(_selectedPartyName, value)
        End Set
    End Property

    Private _selectedPartyAcCode As String = ""
    Public Property SelectedPartyAcCode As String
        Get
            Return _selectedPartyAcCode
        End Get
        Set(value As String)
            Me.SetProperty(_selectedPartyAcCode, value)
        End Set
    End Property

    Private _selectedPartyType As String = "CUSTOMER"
    Public Property SelectedPartyType As String
        Get
            Return _selectedPartyType
        End Get
        Set(value As String)
            Me.SetProperty(_selectedPartyType, value)
        End Set
    End Property
#End Region

#Region "Summary Footer"
    Private _noteNo As String = ""
    Public Property NoteNo As String
        Get
            Return _noteNo
        End Get
        Set(value As String)
            Me.SetProperty(_noteNo, value)
        End Set
    End Property

    ''' <summary>
    ''' Feeds both the note-number query and the saved note; changing it does not regenerate NoteNo
    ''' on its own.
    ''' </summary>
    Private _noteDate As DateTime = DateTime.Today
    Public Property NoteDate As DateTime
        Get
            Return _noteDate
        End Get
        Set(value As DateTime)
            Me.SetProperty(_noteDate, value)
        End Set
    End Property

    Private _taxableValue As Decimal = 0D
    Public Property TaxableValue As Decimal
        Get
            Return _taxableValue
        End Get
        Set(value As Decimal)
            Me.SetProperty(_taxableValue, value)
        End Set
    End Property

    Private _cgstAmount As Decimal = 0D
    Public Property CgstAmount As Decimal
        Get
            Return _cgstAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_cgstAmount, value)
        End Set
    End Property

    Private _sgstAmount As Decimal = 0D
    Public Property SgstAmount As Decimal
        Get
            Return _sgstAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_sgstAmount, value)
        End Set
    End Property

    Private _igstAmount As Decimal = 0D
    Public Property IgstAmount As Decimal
        Get
            Return _igstAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_igstAmount, value)
        End Set
    End Property

    Private _grandTotal As Decimal = 0D
    Public Property GrandTotal As Decimal
        Get
            Return _grandTotal
        End Get
        Set(value As Decimal)
            Me.SetProperty(_grandTotal, value)
        End Set
    End Property

    Private _isInterstate As Boolean = False
    Public Property IsInterstate As Boolean
        Get
            Return _isInterstate
        End Get
        Set(value As Boolean)
            ' Toggling pushes the flag to every row and has each redo its GST before the footer is
            ' summed again.
            If Me.SetProperty(_isInterstate, value) Then
                For Each item In InvoiceItems
                    item.IsInterstate = value
                    item.RecalculateGst()
                Next
                RecalculateTotals()
            End If
        End Set
    End Property

    Private Sub GenerateNoteNo()
        Try
            Dim st = New With {
                .OpMode = "GENERATE_NOTE_NO",
                .NoteCategory = NoteCategory,
                .NoteDate = NoteDate.ToString("yyyy-MM-dd")
            }
            ' The mode goes both as the first argument and inside the parameter object.
            Dim scalar As Object = DBHelper.ExecuteCDNotesScalar("GENERATE_NOTE_NO", st)
            ' A Nothing or blank result, or any exception below, falls back to NOTE/ plus the
            ' local time formatted yyMMddHHmmss.
            If scalar IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(scalar.ToString()) Then
                NoteNo = scalar.ToString()
            Else
                NoteNo = $"NOTE/{DateTime.Now:yyMMddHHmmss}"
            End If
        Catch
            NoteNo = $"NOTE/{DateTime.Now:yyMMddHHmmss}"
        End Try
    End Sub

    Private Sub ExecuteSaveNote()
        ' Validation rules check
        If String.IsNullOrWhiteSpace(OriginalInvoiceNo) Then
            MessageBoxHelper.MsgBox("Please select an original invoice from the table first.", MsgBoxStyle.Exclamation, "Validation Warning")
            Return
        End If

        If InvoiceItems.Count = 0 OrElse GrandTotal <= 0 Then
            MessageBoxHelper.MsgBox("Please enter at least one item with a valid return amount.", MsgBoxStyle.Exclamation, "Validation Warning")
            Return
        End If

        If String.IsNullOrWhiteSpace(SelectedReason) Then
            MessageBoxHelper.MsgBox("Please select a Reason for Adjustment.", MsgBoxStyle.Exclamation, "Validation Warning")
            Return
        End If

        Try
            ' Weight totals sum every grid row, including rows the filter below leaves out of the
            ' item list.
            Dim originalGrWt As Decimal = InvoiceItems.Sum(Function(i) i.Grwt)
            Dim originalNetWt As Decimal = InvoiceItems.Sum(Function(i) i.Netwt)

            ' Map items dataset for sp stored procedure insertion
            Dim itemsList As New List(Of Object)
            For Each row In InvoiceItems
                ' Only record row if taxable value, return qty or unit > 0
                If row.TaxableValue > 0D OrElse row.ReturnQty > 0D OrElse row.Unit > 0D Then
                    itemsList.Add(New With {
                        .ReturnQty = row.ReturnQty,
                        .ItemDescription = If(String.IsNullOrWhiteSpace(row.ItemDescription), "Adjustment Item", row.ItemDescription),
                        .Category = row.Category,
                        .Purity = row.Purity,
                        .Unit = row.Unit,
                        .Grwt = row.Grwt,
                        .Stwt = row.Stwt,
                        .Dno = row.Dno,
                        .Dct = row.Dct,
                        .Netwt = row.Netwt,
                        .Rate = row.Rate,
                        .Mchg = row.Mchg,
                        .Schg = row.Schg,
                        .Dchg = row.Dchg,
                        .OldRate = row.OldRate,
                        .NewRate = row.NewRate,
                        .RateDiff = row.RateDiff,
                        .TaxableValue = row.TaxableValue,
                        .GstRate = row.GstRate,
                        .CgstAmount = row.CgstAmount,
                        .SgstAmount = row.SgstAmount,
                        .IgstAmount = row.IgstAmount,
                        .TotalAmount = row.TotalAmount,
                        .MetalId = row.MetalId
                    })
                End If
            Next

            Dim st = New With {
                .OpMode = "SAVE_NOTE",
                .BranchId = 1,
                .NoteNo = NoteNo,
                .NoteDate = NoteDate.ToString("yyyy-MM-dd"),
                .NoteCategory = NoteCategory,
                .AdjustmentType = AdjustmentType,
                .PartyType = SelectedPartyType,
                .PartyName = SelectedPartyName,
                .PartyAcCode = SelectedPartyAcCode,
                .OriginalInvoiceNo = OriginalInvoiceNo,
                .OriginalInvoiceDate = If(OriginalInvoiceDate.HasValue, OriginalInvoiceDate.Value.ToString("yyyy-MM-dd"), Nothing),
                .Reason = SelectedReason,
                .TotGrwt = originalGrWt,
                .TotNetwt = originalNetWt,
                .TaxableAmount = TaxableValue,
                .CgstAmount = CgstAmount,
                .SgstAmount = SgstAmount,
                .IgstAmount = IgstAmount,
                .TotalAmount = GrandTotal,
                .Remarks = Remarks,
                .IsGoodsReturn = If(IsGoodsReturn, 1, 0),
                .Items = itemsList
            }

            ' The first result row carries NoteNo and VoucherId; a DBNull in either falls back to
            ' the local note number or "0".
            Dim dt As DataTable = DBHelper.ExecuteCDNotes("SAVE_NOTE", st)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim resRow As DataRow = dt.Rows(0)
                Dim notNoResp As String = If(resRow("NoteNo") IsNot DBNull.Value, resRow("NoteNo").ToString(), NoteNo)
                Dim voucherId As String = If(resRow("VoucherId") IsNot DBNull.Value, resRow("VoucherId").ToString(), "0")

                Dim stockMsg As String = If(IsGoodsReturn, vbCrLf & "• Stock updated in Inventory.", vbCrLf & "• Stock remained unchanged (Value only).")

                ' GrandTotal is read for this message before ExecuteClearForm resets it to zero,
                ' so the message must stay ahead of the reset.
                MessageBoxHelper.MsgBox($"Note '{notNoResp}' for ₹{GrandTotal:N2} saved and posted successfully!{stockMsg}{vbCrLf}• Double-entry voucher #{voucherId} posted to Accounts.", MsgBoxStyle.Information, "Note Posted Successfully")

                ' Clear layout and refresh invoice grids
                ExecuteClearForm()
                ' Searching again refreshes the adjusted amount and status of the invoice just
                ' used.
                ExecuteSearchInvoices()
            Else
                ' An empty result becomes an exception so it is reported through the same Catch as
                ' a failed call, and the form is not cleared.
                Throw New Exception("No response received from stored procedure sp_CDNotes.")
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error saving and posting note: " & ex.Message, MsgBoxStyle.Critical, "Save Error")
        End Try
    End Sub
#End Region

#Region "Utility Actions"
    ''' <summary>
    ''' Resets invoice, party, remarks and rows, then draws a new number; category, adjustment type,
    ''' reason, dates and search text are kept.
    ''' </summary>
    Public Sub ExecuteClearForm(Optional preserveTab As Boolean = False)
        ' Reset form fields
        OriginalInvoiceNo = ""
        OriginalInvoiceDate = Nothing
        InvoiceTotalAmount = 0D
        AlreadyAdjustedAmount = 0D
        MaxAdjustableAmount = 0D
        SelectedPartyName = ""
        SelectedPartyAcCode = ""
        Remarks = ""
        ' Assigning Nothing triggers no load, because the SelectedInvoice setter loads only
        ' non-null values.
        SelectedInvoice = Nothing

        For Each item In InvoicesList
            item.IsSelected = False
        Next

        InvoiceItems.Clear()
        TotalItemsCount = 0
        ' With no rows, this sets every footer total to 0.
        RecalculateTotals()
        GenerateNoteNo()
    End Sub

    Private Sub ExecuteClose()
        ' Closes the first open window whose DataContext is this instance; if none is bound to it,
        ' nothing happens.
        For Each win As Window In Application.Current.Windows
            If win.DataContext Is Me Then
                win.Close()
                Exit For
            End If
        Next
    End Sub
#End Region

End Class

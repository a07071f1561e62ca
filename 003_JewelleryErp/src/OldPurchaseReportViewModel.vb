' Backs the old purchase report screen. It queries the database for bills between FromDate and
' ToDate, filtered by a search text, and exposes the rows as a DataView. It also sums gross
' weight, net weight and net amount into bindable totals. The list reloads on construction, on the
' search and reset commands, and whenever the base class signals a date or quick-filter change.
' The print, edit and delete commands take a bill number as their parameter: printing renders a
' PDF and sends it to the printer, editing swaps the main window's view model, and deleting asks
' for confirmation first. Errors while loading, printing, editing or deleting are caught and shown
' in a message box instead of propagating.
Imports System.Data

Public Class OldPurchaseReportViewModel
    Inherits ReportViewModelBase

    ''' <summary>
    ''' Changing this value does not reload by itself; a new search text only takes effect on
    ''' SearchCommand or on the next reload from another trigger.
    ''' </summary>
    Private _searchQuery As String = ""
    Public Property SearchQuery As String
        Get
            Return _searchQuery
        End Get
        Set(value As String)
            SetProperty(_searchQuery, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the DefaultView of the last loaded table, or Nothing when the query returned no table.
    ''' </summary>
    Private _oldPurchasesList As DataView
    Public Property OldPurchasesList As DataView
        Get
            Return _oldPurchasesList
        End Get
        Set(value As DataView)
            SetProperty(_oldPurchasesList, value)
        End Set
    End Property

    ''' <summary>
    ''' Equals the number of rows in the loaded table and is reset to 0 when no table comes back.
    ''' </summary>
    Private _totalCount As Integer = 0
    Public Property TotalCount As Integer
        Get
            Return _totalCount
        End Get
        Set(value As Integer)
            SetProperty(_totalCount, value)
        End Set
    End Property

    Private _totalGrwt As Decimal = 0
    Public Property TotalGrwt As Decimal
        Get
            Return _totalGrwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalGrwt, value)
        End Set
    End Property

    Private _totalNtwt As Decimal = 0
    Public Property TotalNtwt As Decimal
        Get
            Return _totalNtwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalNtwt, value)
        End Set
    End Property

    Private _totalNetAmount As Decimal = 0
    Public Property TotalNetAmount As Decimal
        Get
            Return _totalNetAmount
        End Get
        Set(value As Decimal)
            SetProperty(_totalNetAmount, value)
        End Set
    End Property

    Private _isSaving As Boolean = False
    Public Property IsSaving As Boolean
        Get
            Return _isSaving
        End Get
        Set(value As Boolean)
            SetProperty(_isSaving, value)
        End Set
    End Property

    Private _savingStatusMessage As String = "Processing Old Purchase... Please wait..."
    Public Property SavingStatusMessage As String
        Get
            Return _savingStatusMessage
        End Get
        Set(value As String)
            SetProperty(_savingStatusMessage, value)
        End Set
    End Property

    ''' <summary>
    ''' Print, edit and delete expect the bill number as the command parameter, converted to a
    ''' string inside each action.
    ''' </summary>
    Public Property SearchCommand As RelayCommand
    Public Property ResetCommand As RelayCommand
    Public Property PrintBillCommand As RelayCommand
    Public Property EditOldPurchaseCommand As RelayCommand
    Public Property DeleteOldPurchaseCommand As RelayCommand

    ''' <summary>
    ''' The initial load runs with the dates the base class starts with and an empty search text.
    ''' </summary>
    Public Sub New()
        SearchCommand = New RelayCommand(AddressOf LoadOldPurchases, Nothing)
        ResetCommand = New RelayCommand(AddressOf ResetFilters, Nothing)
        PrintBillCommand = New RelayCommand(AddressOf PrintBillAction, Nothing)
        EditOldPurchaseCommand = New RelayCommand(AddressOf EditOldPurchaseAction, Nothing)
        DeleteOldPurchaseCommand = New RelayCommand(AddressOf DeleteOldPurchaseAction, Nothing)
        LoadOldPurchases()
    End Sub

    Public Sub LoadOldPurchases()
        Try
            ' Dates are sent as yyyy-MM-dd strings, and the search text is null-coalesced and
            ' trimmed, so "  ring " is sent as "ring".
            Dim param = New With {
                .FromDate = FromDate.ToString("yyyy-MM-dd"),
                .ToDate = ToDate.ToString("yyyy-MM-dd"),
                .SearchQuery = (If(SearchQuery, "")).Trim()
            }
            Dim dt As DataTable = GarsaVia.DBHelper.ExecutePurchaseReports("OLD_PURCHASE_REPORT", param)

            Dim tGrwt As Decimal = 0
            Dim tNtwt As Decimal = 0
            Dim tNetAmount As Decimal = 0

            ' Each total column is checked for existence and DBNull on every row, and a missing
            ' column or null value adds 0. For example, TotalGrwt values of 10.5, NULL and 4.25
            ' sum to 14.75.
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    tGrwt += If(dt.Columns.Contains("TotalGrwt") AndAlso Not IsDBNull(row("TotalGrwt")), Convert.ToDecimal(row("TotalGrwt")), 0)
                    tNtwt += If(dt.Columns.Contains("TotalNtwt") AndAlso Not IsDBNull(row("TotalNtwt")), Convert.ToDecimal(row("TotalNtwt")), 0)
                    tNetAmount += If(dt.Columns.Contains("NetAmount") AndAlso Not IsDBNull(row("NetAmount")), Convert.ToDecimal(row("NetAmount")), 0)
                Next
                TotalCount = dt.Rows.Count
                OldPurchasesList = dt.DefaultView
            Else
                TotalCount = 0
                OldPurchasesList = Nothing
            End If

            ' These are assigned after the branch so that a Nothing result still sets all three
            ' totals to zero from their initial values.
            TotalGrwt = tGrwt
            TotalNtwt = tNtwt
            TotalNetAmount = tNetAmount
        Catch ex As Exception
            MessageBoxHelper.MsgBox($"Error loading old purchase report: {ex.Message}", MsgBoxStyle.Critical, "Report Error")
        End Try
    End Sub

    ''' <summary>
    ''' Restores the default filters: the current financial year start through today, no search text
    ''' and the FIN_YEAR quick filter. It then reloads explicitly once all filters are set.
    ''' </summary>
    Private Sub ResetFilters()
        FromDate = FinancialYearHelper.GetCurFinYearStartDate(Nothing)
        ToDate = Date.Today
        SearchQuery = ""
        QuickDateFilter = "FIN_YEAR"
        LoadOldPurchases()
    End Sub

    ''' <summary>
    ''' Each of these base-class hooks reloads the report so the grid follows date edits and quick
    ''' filters.
    ''' </summary>
    Protected Overrides Sub OnFromDateChanged()
        LoadOldPurchases()
    End Sub

    Protected Overrides Sub OnToDateChanged()
        LoadOldPurchases()
    End Sub

    Protected Overrides Sub OnQuickDateApplied()
        LoadOldPurchases()
    End Sub

    ''' <summary>
    ''' A null or whitespace bill number is ignored without any message.
    ''' </summary>
    Private Sub PrintBillAction(ByVal parameter As Object)
        If parameter Is Nothing Then Return
        Dim billNo As String = Convert.ToString(parameter)
        If String.IsNullOrWhiteSpace(billNo) Then Return

        Try
            Dim p = New With {.BillInvoiceNo = billNo}
            ' Table 0 is read as the bill header and its first row is used; table 1, when present,
            ' supplies the line items.
            Dim ds As DataSet = GarsaVia.DBHelper.ExecutePurchaseReportsDataSet("OLD_PURCHASE_PRINT", p)

            If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
                MessageBoxHelper.MsgBox("Invoice not found.", MsgBoxStyle.Exclamation, "Print Error")
                Return
            End If

            Dim headerData As New OldPurchaseHeaderData()
            Dim rowDataList As New List(Of OldPurchaseRowData)()
            Dim headerRow As DataRow = ds.Tables(0).Rows(0)

            ' A missing, null or blank customer name falls back to "CUSTOMER", and State falls
            ' back the same way to "KERALA".
            headerData.CustomerName = If(ds.Tables(0).Columns.Contains("CustomerName") AndAlso Not IsDBNull(headerRow("CustomerName")), Convert.ToString(headerRow("CustomerName")), "CUSTOMER")
            If String.IsNullOrWhiteSpace(headerData.CustomerName) Then headerData.CustomerName = "CUSTOMER"

            headerData.Address1 = If(ds.Tables(0).Columns.Contains("Address1") AndAlso Not IsDBNull(headerRow("Address1")), Convert.ToString(headerRow("Address1")), "")
            headerData.Address2 = If(ds.Tables(0).Columns.Contains("Address2") AndAlso Not IsDBNull(headerRow("Address2")), Convert.ToString(headerRow("Address2")), "")
            headerData.Pin = If(ds.Tables(0).Columns.Contains("Pin") AndAlso Not IsDBNull(headerRow("Pin")), Convert.ToString(headerRow("Pin")), "")
            headerData.Post = If(ds.Tables(0).Columns.Contains("Post") AndAlso Not IsDBNull(headerRow("Post")), Convert.ToString(headerRow("Post")), "")
            headerData.District = If(ds.Tables(0).Columns.Contains("District") AndAlso Not IsDBNull(headerRow("District")), Convert.ToString(headerRow("District")), "")
            headerData.State = If(ds.Tables(0).Columns.Contains("State") AndAlso Not IsDBNull(headerRow("State")), Convert.ToString(headerRow("State")), "KERALA")
            If String.IsNullOrWhiteSpace(headerData.State) Then headerData.State = "KERALA"
            headerData.Mobile = If(ds.Tables(0).Columns.Contains("Mobile") AndAlso Not IsDBNull(headerRow("Mobile")), Convert.ToString(headerRow("Mobile")), "")
            headerData.BillNo = billNo
            ' Unlike the other fields, BillDate is read without a column check. A null value falls
            ' back to today, and the date is formatted as dd-MM-yyyy.
            headerData.BillDate = If(IsDBNull(headerRow("BillDate")), Date.Today.ToString("dd-MM-yyyy"), Convert.ToDateTime(headerRow("BillDate")).ToString("dd-MM-yyyy"))
            headerData.TotalAmount = If(ds.Tables(0).Columns.Contains("TotalAmount") AndAlso Not IsDBNull(headerRow("TotalAmount")), Convert.ToDecimal(headerRow("TotalAmount")), 0D)
            headerData.RoundOff = If(ds.Tables(0).Columns.Contains("RoundOff") AndAlso Not IsDBNull(headerRow("RoundOff")), Convert.ToDecimal(headerRow("RoundOff")), 0D)
            ' When NetAmount is missing or null, it falls back to TotalAmount rather than 0.
            headerData.NetAmount = If(ds.Tables(0).Columns.Contains("NetAmount") AndAlso Not IsDBNull(headerRow("NetAmount")), Convert.ToDecimal(headerRow("NetAmount")), headerData.TotalAmount)
            headerData.BranchId = 1

            ' Without a second table, the invoice is generated with no line items. Serial numbers
            ' start at 1 and follow the table's row order.
            If ds.Tables.Count > 1 Then
                Dim slNo As Integer = 1
                For Each row As DataRow In ds.Tables(1).Rows
                    ' A missing or null ItemName becomes "OLD GOLD", Purity becomes an empty
                    ' string, and every numeric field defaults to 0.
                    rowDataList.Add(New OldPurchaseRowData With {
                        .SlNo = slNo,
                        .ItemName = If(ds.Tables(1).Columns.Contains("ItemName") AndAlso Not IsDBNull(row("ItemName")), Convert.ToString(row("ItemName")), "OLD GOLD"),
                        .Grwt = If(ds.Tables(1).Columns.Contains("Grwt") AndAlso Not IsDBNull(row("Grwt")), Convert.ToDecimal(row("Grwt")), 0D),
                        .Stwt = If(ds.Tables(1).Columns.Contains("Stwt") AndAlso Not IsDBNull(row("Stwt")), Convert.ToDecimal(row("Stwt")), 0D),
                        .Dipwt = If(ds.Tables(1).Columns.Contains("Dipwt") AndAlso Not IsDBNull(row("Dipwt")), Convert.ToDecimal(row("Dipwt")), 0D),
                        .Ntwt = If(ds.Tables(1).Columns.Contains("Ntwt") AndAlso Not IsDBNull(row("Ntwt")), Convert.ToDecimal(row("Ntwt")), 0D),
                        .Purity = If(ds.Tables(1).Columns.Contains("Purity") AndAlso Not IsDBNull(row("Purity")), Convert.ToString(row("Purity")), ""),
                        .XrfValue = If(ds.Tables(1).Columns.Contains("XrfValue") AndAlso Not IsDBNull(row("XrfValue")), Convert.ToDecimal(row("XrfValue")), 0D),
                        .Rate = If(ds.Tables(1).Columns.Contains("Rate") AndAlso Not IsDBNull(row("Rate")), Convert.ToDecimal(row("Rate")), 0D),
                        .Schg = If(ds.Tables(1).Columns.Contains("Schg") AndAlso Not IsDBNull(row("Schg")), Convert.ToDecimal(row("Schg")), 0D),
                        .Dchg = If(ds.Tables(1).Columns.Contains("Dchg") AndAlso Not IsDBNull(row("Dchg")), Convert.ToDecimal(row("Dchg")), 0D),
                        .Amount = If(ds.Tables(1).Columns.Contains("Amount") AndAlso Not IsDBNull(row("Amount")), Convert.ToDecimal(row("Amount")), 0D)
                    })
                    slNo += 1
                Next
            End If

            ' The Invoices folder sits beside the application's base directory and is created on
            ' first use.
            Dim invoicesDir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Invoices")
            If Not IO.Directory.Exists(invoicesDir) Then
                IO.Directory.CreateDirectory(invoicesDir)
            End If
            ' Slashes are replaced so the bill number cannot form a subfolder; "OP/12" becomes
            ' OldPurchaseInvoice_OP_12.pdf. Reprinting the same bill therefore targets the same
            ' path.
            Dim pdfPath As String = IO.Path.Combine(invoicesDir, $"OldPurchaseInvoice_{headerData.BillNo.Replace("/", "_")}.pdf")

            ' The PDF must be written before printing, because the printer call works from the
            ' file path.
            Selnelio_BillSpy_Tmpl.GenerateInvoice(pdfPath, headerData, rowDataList)
            PrinterSettingsManager.PrintPdfDocument(pdfPath)
        Catch ex As Exception
            MessageBoxHelper.MsgBox($"Error printing Old Purchase Bill of Supply: {ex.Message}", MsgBoxStyle.Critical, "Print Error")
        End Try
    End Sub

    Private Sub EditOldPurchaseAction(ByVal parameter As Object)
        If parameter Is Nothing Then Return
        Dim billNo As String = Convert.ToString(parameter)
        If String.IsNullOrWhiteSpace(billNo) Then Return

        Try
            ' This assumes the main window's DataContext is a MainViewModel; otherwise CType
            ' throws, and the catch below reports it.
            Dim mainVm = CType(Application.Current.MainWindow.DataContext, MainViewModel)
            Dim entryVm As New OldPurchaseEntryViewModel()
            ' The callback captures this report instance, so returning restores the same filters
            ' and reloads them so the edits show up.
            entryVm.ReturnToReportAction = Sub()
                                               mainVm.CurrentViewModel = Me
                                               Me.LoadOldPurchases()
                                           End Sub
            ' The bill is loaded before navigating, so a load failure leaves the user on the
            ' report instead of on an empty entry screen.
            entryVm.LoadOldPurchaseForEdit(billNo)
            mainVm.CurrentViewModel = entryVm
        Catch ex As Exception
            MessageBoxHelper.MsgBox($"Error navigating to edit old purchase: {ex.Message}", MsgBoxStyle.Critical, "Edit Error")
        End Try
    End Sub

    Private Sub DeleteOldPurchaseAction(ByVal parameter As Object)
        If parameter Is Nothing Then Return
        ' The delete path trims the bill number before checking it, unlike the print and edit
        ' paths.
        Dim billNo As String = parameter.ToString().Trim()
        If String.IsNullOrEmpty(billNo) Then Return

        Try
            ' If the user declines the confirmation, nothing is sent and no message is shown.
            If DeleteCaptchaWindow.ConfirmDelete($"Old Purchase bill '{billNo}'") Then
                Dim p = New With {.BillInvoiceNo = billNo}
                Dim dt As DataTable = GarsaVia.DBHelper.ExecutePurchaseReports("OLD_PURCHASE_DELETE", p)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ' The first result row must contain Status and Message columns. Only an exact,
                    ' case-sensitive "SUCCESS" counts as deleted, and the list reloads only in
                    ' that case.
                    Dim status As String = Convert.ToString(dt.Rows(0)("Status"))
                    Dim message As String = Convert.ToString(dt.Rows(0)("Message"))
                    If status = "SUCCESS" Then
                        MessageBoxHelper.MsgBox(message, MsgBoxStyle.Information, "Deleted")
                        LoadOldPurchases()
                    Else
                        MessageBoxHelper.MsgBox(message, MsgBoxStyle.Exclamation, "Delete Restricted")
                    End If
                Else
                    ' A Nothing result or an empty table is treated as no response, and the list
                    ' is left unchanged.
                    MessageBoxHelper.MsgBox("No response from server.", MsgBoxStyle.Exclamation, "Delete Error")
                End If
            End If
        Catch ex As Exception
            MessageBoxHelper.MsgBox($"Error deleting Old Purchase bill: {ex.Message}", MsgBoxStyle.Critical, "Delete Error")
        End Try
    End Sub
End Class

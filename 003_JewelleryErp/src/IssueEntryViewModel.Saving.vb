' Validates and saves an issue voucher from one of two grids, then closes whichever view is
' hosting this view model. SaveEntry checks the header fields first. It then builds the rows to
' save, either from the summary grid or from the item grid. Each row is checked and any blank
' descriptive field is filled with a default before the rows are handed over through ItemRows. The
' database save is queued on the dispatcher so that the progress state is shown first, and
' CloseWindow runs only after a successful save. ForceCommitEdits separately clears pending edits
' on the three row collections' default views.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Threading

Partial Public Class IssueEntryViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Runs every check in a fixed order and stops at the first failure, showing one message box
    ''' and saving nothing. Header fields come first, then the row set, then per-row checks, then
    ''' duplicate barcodes.
    ''' </summary>
    Private Sub SaveEntry()
        If SelectedSupplier Is Nothing Then
            MessageBoxHelper.MsgBox("Issue To (Party) is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If
        ' IsNullOrWhiteSpace also rejects a whitespace-only category, which would otherwise take
        ' the "GOLD" fallbacks in the row defaulting below.
        If String.IsNullOrWhiteSpace(BillCategory) Then
            MessageBoxHelper.MsgBox("Category is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If
        If SelectedIssueType Is Nothing Then
            MessageBoxHelper.MsgBox("Issue Type is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If
        If SelectedPurpose Is Nothing Then
            MessageBoxHelper.MsgBox("Purpose is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If
        If String.IsNullOrWhiteSpace(BillInvoiceNo) Then
            ' SelectedPurpose was already checked for Nothing above, so its TransactionNature can
            ' be read here. Only the message text depends on it: "SALE" asks for an invoice number
            ' and any other value asks for a challan number.
            If SelectedPurpose.TransactionNature = "SALE" Then
                MessageBoxHelper.MsgBox("GST Invoice Number is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Else
                MessageBoxHelper.MsgBox("Challan Number is required.", MsgBoxStyle.Exclamation, "Validation Error")
            End If
            Return
        End If
        If String.IsNullOrWhiteSpace(ShippingAddress1) Then
            MessageBoxHelper.MsgBox("Shipping Address is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        Dim finalIssues As List(Of IssueRowViewModel)
        ' When IsBarcodeGridEmpty returns True, the rows to save are built from SummaryRows;
        ' otherwise they come from the item grid.
        Dim isBarcodeTagMode As Boolean = IsBarcodeGridEmpty()

        If isBarcodeTagMode Then
            ' BARCODE TAG MODE: Transfer data from Summary Grid to Barcode Grid for saving
            finalIssues = New List(Of IssueRowViewModel)()
            ' Only summary rows with Grwt above zero are turned into rows to save. For example, a
            ' summary row with Unit 2 and Grwt 0 is dropped here, while an item-grid row with the
            ' same values passes the product-mode filter because either Unit or Grwt may be
            ' positive.
            For Each sum In SummaryRows
                If sum.Grwt > 0 Then
                    ' Resolve category (use bill-level category if summary category is empty)
                    Dim itemCategory As String = If(Not String.IsNullOrWhiteSpace(sum.Category), sum.Category, BillCategory)

                    ' Resolve metal name from DataCache based on category
                    Dim metalName As String = ResolveMetalNameForCategory(itemCategory)

                    ' Resolve default item for the selected category
                    Dim defaultItem As String = GetDefaultItemForCategory(itemCategory)

                    ' Resolve default make for the selected category
                    Dim defaultMake As String = GetDefaultMakeForCategory(itemCategory, metalName, defaultItem)

                    ' Resolve purity - use value from Summary Grid if present, otherwise fetch validated purity
                    Dim purityValue As String = If(Not String.IsNullOrWhiteSpace(sum.Purity), sum.Purity, "")

                    ' If purity is still empty, fetch validated purities from DataCache
                    If String.IsNullOrWhiteSpace(purityValue) Then
                        ' The first purity returned for the category is used. If the list is
                        ' Nothing or empty, the literal default is used instead.
                        Dim purities = DataCache.GetOldPurchasePurities(itemCategory)
                        If purities IsNot Nothing AndAlso purities.Count > 0 Then
                            purityValue = purities(0)  ' Use the first purity
                        Else
                            ' Fallback to hardcoded default
                            purityValue = "91.6"
                        End If
                    End If

                    ' Weights, charges and values are copied straight from the summary row. Metal,
                    ' item, make and purity come from the category lookups above, because the
                    ' summary grid does not supply them.
                    Dim itemRow As New IssueRowViewModel(Me) With {
                        .SlNo = sum.SlNo, .Unit = sum.Unit, .Metal = metalName, .ItemName = defaultItem, .Make = defaultMake,
                        .Purity = purityValue,
                        .Grwt = sum.Grwt, .Stwt = sum.Stwt, .Dno = sum.Dno, .Dct = sum.Dct, .Adwt = sum.Adwt, .Ntwt = sum.Ntwt, .Rate = sum.Rate,
                        .Schg = sum.Schg, .Dchg = sum.Dchg, .Mchg = sum.Mchg, .OthChg = sum.OthChg, .TotalValue = sum.TotalValue
                    }
                    finalIssues.Add(itemRow)
                End If
            Next
        Else
            ' BARCODE PRODUCT MODE: Normal flow - use items grid
            finalIssues = IssueRows.Where(Function(r) r.Grwt > 0 OrElse r.Unit > 0).ToList()
        End If

        ' This also covers a tag-mode summary where every row has Grwt of zero or less.
        If finalIssues.Count = 0 Then
            MessageBoxHelper.MsgBox("At least one active item row with unit or weight is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        ' The sign checks run before the defaulting, and a row's fields are defaulted only after
        ' that row passes its weight checks.
        For Each ir In finalIssues
            If ir.Unit < 0 Then
                MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Unit cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If ir.Grwt < 0 Then
                MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Gross Weight (Grwt) cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If ir.Stwt < 0 Then
                MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Stone Weight (Stwt) cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            ' The "less than Grwt" checks apply only when Grwt is positive. For example, Grwt 10
            ' with Stwt 10 is rejected, while a row with Grwt 0 and Unit 3 skips this check
            ' entirely.
            If ir.Grwt > 0 AndAlso ir.Stwt >= ir.Grwt Then
                MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Stone Weight (Stwt) must be less than Gross Weight (Grwt).", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If ir.Dct < 0 Then
                MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Diamond Carat (Dct) cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If ir.Grwt > 0 AndAlso ir.Dct >= ir.Grwt Then
                MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Diamond Carat (Dct) must be less than Gross Weight (Grwt).", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If ir.Dno < 0 Then
                MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Diamond Number (Dno) cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If ir.Adwt < 0 Then
                MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Additional Weight (Addwt) cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If ir.Grwt > 0 AndAlso ir.Adwt >= ir.Grwt Then
                MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Additional Weight (Addwt) must be less than Gross Weight (Grwt).", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            ' Business Rule: Net Weight (Ntwt) must be greater than "Zero (0)" if Stone/Diamond/Addwt are present
            If ir.Stwt > 0 OrElse ir.Dct > 0 OrElse ir.Adwt > 0 Then
                ' For example, Grwt 10, Stwt 2 and Ntwt 0 is rejected, while Grwt 10 with no
                ' stone, diamond or additional weight passes even with Ntwt 0.
                If ir.Ntwt <= 0 Then
                    MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Net Weight (Ntwt) must be greater than 0 when Stone/Diamond/Additional weight is present.", MsgBoxStyle.Exclamation, "Validation Error")
                    Return
                End If
            End If

            ' Defaulting for incomplete rows in barcode grid
            If String.IsNullOrWhiteSpace(ir.Metal) Then
                ' Blank fields are looked up using BillCategory, or "GOLD" when it is blank. A
                ' literal is used when the lookup also returns blank. Make is resolved after Metal
                ' and ItemName because its lookup takes both as inputs.
                ir.Metal = ResolveMetalNameForCategory(If(Not String.IsNullOrWhiteSpace(BillCategory), BillCategory, "GOLD"))
                If String.IsNullOrWhiteSpace(ir.Metal) Then ir.Metal = "GOLD" ' Last fallback
            End If

            If String.IsNullOrWhiteSpace(ir.ItemName) Then
                ir.ItemName = GetDefaultItemForCategory(If(Not String.IsNullOrWhiteSpace(BillCategory), BillCategory, "GOLD"))
                If String.IsNullOrWhiteSpace(ir.ItemName) Then ir.ItemName = "GENERAL" ' Last fallback
            End If

            If String.IsNullOrWhiteSpace(ir.Make) Then
                ir.Make = GetDefaultMakeForCategory(If(Not String.IsNullOrWhiteSpace(BillCategory), BillCategory, "GOLD"), ir.Metal, ir.ItemName)
                If String.IsNullOrWhiteSpace(ir.Make) Then ir.Make = "STANDARD" ' Last fallback
            End If

            ' This uses the same rule as tag mode: the first cached purity if there is one,
            ' otherwise "91.6". A blank first entry in the cache would still fail the Purity check
            ' below.
            If String.IsNullOrWhiteSpace(ir.Purity) Then
                Dim purities = DataCache.GetOldPurchasePurities(If(Not String.IsNullOrWhiteSpace(BillCategory), BillCategory, "GOLD"))
                If purities IsNot Nothing AndAlso purities.Count > 0 Then
                    ir.Purity = purities(0)
                Else
                    ir.Purity = "91.6"
                End If
            End If

            ' These required-field checks run after the defaulting, so a row fails only if a
            ' default itself came back blank.
            If String.IsNullOrWhiteSpace(ir.Metal) Then
                MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Metal is required.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If String.IsNullOrWhiteSpace(ir.ItemName) Then
                MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Item is required.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If String.IsNullOrWhiteSpace(ir.Make) Then
                MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Make is required.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If String.IsNullOrWhiteSpace(ir.Purity) Then
                MessageBoxHelper.MsgBox($"Row {ir.SlNo}: Purity is required.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
        Next

        ' Barcodes are compared after trimming and upper-casing, so " ab12" and "AB12" count as
        ' duplicates. Rows with a blank barcode are not compared.
        Dim seenBarcodes As New List(Of String)()
        For Each ir In finalIssues
            If Not String.IsNullOrWhiteSpace(ir.Barcode) Then
                Dim bc = ir.Barcode.Trim().ToUpper()
                If seenBarcodes.Contains(bc) Then
                    MessageBoxHelper.MsgBox($"Duplicate Barcode found in grid: {ir.Barcode}", MsgBoxStyle.Exclamation, "Validation Error")
                    Return
                End If
                seenBarcodes.Add(bc)
            End If
        Next

        ' SaveIssueVoucher reads the rows to save from ItemRows.
        ItemRows = finalIssues

        ' SHOW PROGRESS BAR - Show saving status to user before DB operations
        IsSaving = True
        ' These two properties are set before the save is queued, so the progress state is visible
        ' while the save runs.
        SavingStatusMessage = "Saving Issue Voucher... Please wait..."

        ' Defer DB operations to allow UI to update and show progress bar
        Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Background, New Action(Sub()
                                                       ' BeginInvoke returns at once, so SaveEntry finishes
                                                       ' before this block runs. Background priority lets
                                                       ' pending rendering happen first, and the save
                                                       ' itself then runs on the UI thread.
                                                       Try
                                                           ' SaveIssueVoucher receives the whole view model.
                                                           ' Its sData carries the voucher identifier on
                                                           ' success and the error text on failure, as the two
                                                           ' messages below show.
                                                           Dim dbRes = _dataAccess.SaveIssueVoucher(Me)

                                                           ' Every path, including the exception handler,
                                                           ' clears IsSaving and the status message before
                                                           ' showing its message box. This keeps the progress
                                                           ' state from staying on after a failure. Only the
                                                           ' success path closes the view.
                                                           If dbRes.ok Then
                                                               IsSaving = False
                                                               SavingStatusMessage = ""
                                                               MessageBoxHelper.MsgBox($"Issue Voucher {dbRes.sData} saved successfully.", MsgBoxStyle.Information, "Success")
                                                               CloseWindow()
                                                           Else
                                                               IsSaving = False
                                                               SavingStatusMessage = ""
                                                               MessageBoxHelper.MsgBox($"Failed to save Issue Voucher: {dbRes.sData}", MsgBoxStyle.Critical, "Save Error")
                                                           End If
                                                       Catch ex As Exception
                                                           ' Any exception from the save is reported with its
                                                           ' message, and the view stays open so the user can
                                                           ' retry.
                                                           IsSaving = False
                                                           SavingStatusMessage = ""
                                                           MessageBoxHelper.MsgBox($"Save Error:{vbNewLine}{ex.Message}", MsgBoxStyle.Critical, "Error")
                                                       End Try
                                                   End Sub))
    End Sub

    ''' <summary>
    ''' Tries three ways to leave the screen, in order, and stops at the first that applies: the
    ''' ReturnToReportAction callback, then a window bound to this view model, then
    ''' MainViewModel.GoBack.
    ''' </summary>
    Private Sub CloseWindow()
        If ReturnToReportAction IsNot Nothing Then
            ReturnToReportAction.Invoke()
            Return
        End If
        ' A window whose DataContext is this instance is closed. If none is found, the view model
        ' is taken to be hosted inside the main window.
        For Each win As Window In Application.Current.Windows
            If win.DataContext Is Me Then
                win.Close()
                Return
            End If
        Next
        ' If the main window's DataContext is not a MainViewModel, nothing further happens.
        Dim mvm = TryCast(Application.Current.MainWindow.DataContext, MainViewModel)
        If mvm IsNot Nothing Then
            mvm.GoBack()
        End If
    End Sub

    ''' <summary>
    ''' For each of SummaryRows, IssueRows and ServiceRows, cancels any in-progress item edit and
    ''' any pending new item on the collection's default view. Views that do not implement
    ''' IEditableCollectionView are skipped, and any exception raised along the way is caught here.
    ''' </summary>
    Private Sub ForceCommitEdits()
        Try
            Dim viewSummary = CollectionViewSource.GetDefaultView(SummaryRows)
            If TypeOf viewSummary Is IEditableCollectionView Then
                Dim editable = DirectCast(viewSummary, IEditableCollectionView)
                If editable.IsEditingItem Then editable.CancelEdit()
                If editable.IsAddingNew Then editable.CancelNew()
            End If

            Dim viewIssue = CollectionViewSource.GetDefaultView(IssueRows)
            If TypeOf viewIssue Is IEditableCollectionView Then
                Dim editable = DirectCast(viewIssue, IEditableCollectionView)
                If editable.IsEditingItem Then editable.CancelEdit()
                If editable.IsAddingNew Then editable.CancelNew()
            End If

            Dim viewService = CollectionViewSource.GetDefaultView(ServiceRows)
            If TypeOf viewService Is IEditableCollectionView Then
                Dim editable = DirectCast(viewService, IEditableCollectionView)
                If editable.IsEditingItem Then editable.CancelEdit()
                If editable.IsAddingNew Then editable.CancelNew()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class

' Validates a sales entry, turns either the summary grid or the barcode grid into one list of
' checked item rows, and writes the invoice and its items to MySQL. SaveEntry runs every check on
' the UI thread and stops at the first failure with a message. It then sets IsSaving and queues
' the database work through the dispatcher. That queued closure captures activeRows and
' saveFromSummary, builds a ViewModelSales header plus SalesItems list, calls Save, and on success
' leaves the screen through CloseWindow. ForceCommitEdits works separately on the default
' collection views of SummaryRows, IssueRows and ServiceRows.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Threading
Imports MySql.Data.MySqlClient

Partial Public Class SalesEntryViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Header fields are checked first, in this order: customer, category, sales type, purpose,
    ''' bill number, shipping address. Row checks follow, then barcode uniqueness, and only then the
    ''' save is queued. A failed check only shows a message, but defaults already written onto
    ''' barcode-grid rows by the loop below stay on those rows.
    ''' </summary>
    Private Sub SaveEntry()
        If SelectedSupplier Is Nothing Then
            MessageBoxHelper.MsgBox("Customer / Bill To is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        ' IsNullOrEmpty lets a whitespace-only category through here, and the row defaults below
        ' then fall back to "GOLD" for lookups.
        If String.IsNullOrEmpty(BillCategory) Then
            MessageBoxHelper.MsgBox("Category is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        If SelectedIssueType Is Nothing Then
            MessageBoxHelper.MsgBox("Sales Type is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        If SelectedPurpose Is Nothing Then
            MessageBoxHelper.MsgBox("Purpose is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        ' Bill / Invoice No Validation
        If String.IsNullOrWhiteSpace(BillInvoiceNo) Then
            ' The purpose picks the wording of the message. TransactionNature "SALE", or a purpose
            ' name containing "SALE" in any letter case (for example "Credit Sale"), asks for a
            ' GST invoice number. Any other purpose asks for a challan number.
            If SelectedPurpose.TransactionNature = "SALE" OrElse (SelectedPurpose.PurposeName IsNot Nothing AndAlso SelectedPurpose.PurposeName.ToUpper().Contains("SALE")) Then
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

        ' Save strategy: use the summary grid when the barcode grid is empty.
        Dim saveFromSummary As Boolean = IsBarcodeGridEmpty()
        ' Filled by one of the two branches below and shared with the queued save closure, so it
        ' must not change after the checks pass.
        Dim activeRows As List(Of SalesRowViewModel)

        ' In summary mode, only summary rows with Grwt above zero become rows. A summary row with
        ' units but zero weight is dropped, unlike the barcode grid, which keeps unit-only rows.
        If saveFromSummary Then
            activeRows = New List(Of SalesRowViewModel)()
            For Each s In SummaryRows
                If s.Grwt > 0 Then
                    ' A summary row with a blank category takes the bill category. Metal, item and
                    ' make defaults are then resolved from that effective category, and make also
                    ' depends on the resolved metal and item.
                    Dim cat = If(Not String.IsNullOrWhiteSpace(s.Category), s.Category, BillCategory)
                    Dim defaultMetal = ResolveMetalNameForCategory(cat)
                    Dim defItem = GetDefaultItemForCategory(cat)
                    Dim defMake = GetDefaultMakeForCategory(cat, defaultMetal, defItem)
                    ' Purity may be blank for Old Pure Gold — get first configured purity
                    Dim purity = If(Not String.IsNullOrWhiteSpace(s.Purity), s.Purity, "")
                    ' A blank purity takes the first purity configured for the category's old
                    ' purchases. With no configured purity, or a Nothing list, it becomes "91.6".
                    If String.IsNullOrWhiteSpace(purity) Then
                        Dim purities = DataCache.GetOldPurchasePurities(cat)
                        If purities IsNot Nothing AndAlso purities.Count > 0 Then purity = purities(0) Else purity = "91.6"
                    End If

                    ' The built row keeps the summary SlNo, so row messages below quote the
                    ' summary numbering. No Barcode is set, so these rows never take part in the
                    ' duplicate-barcode check.
                    Dim nr As New SalesRowViewModel(Me) With {
                        .SlNo = s.SlNo,
                        .Unit = s.Unit,
                        .Metal = defaultMetal,
                        .ItemName = defItem,
                        .Make = defMake,
                        .Purity = purity,
                        .Grwt = s.Grwt,
                        .Stwt = s.Stwt,
                        .Dno = s.Dno,
                        .Dct = s.Dct,
                        .Adwt = s.Adwt,
                        .Ntwt = s.Ntwt,
                        .Rate = s.Rate,
                        .Schg = s.Schg,
                        .Dchg = s.Dchg,
                        .Mchg = s.Mchg,
                        .OthChg = s.OthChg,
                        .TotalValue = s.TotalValue
                    }
                    activeRows.Add(nr)
                End If
            Next
        Else
            ' A barcode-grid row is active when it has weight or units. A row with Unit 2 and Grwt
            ' 0 is kept, and every check that compares against Grwt skips it because those checks
            ' need Grwt > 0.
            activeRows = IssueRows.Where(Function(r) r.Grwt > 0 OrElse r.Unit > 0).ToList()
        End If

        ' Reached when every row has zero weight and units, or when the summary grid has no row
        ' with weight.
        If activeRows.Count = 0 Then
            MessageBoxHelper.MsgBox("At least one active item row with unit or weight is required.", MsgBoxStyle.Exclamation, "Validation Error")
            Return
        End If

        ' Checks run row by row and field by field, and the first failure ends the whole save with
        ' that row's SlNo in the message.
        For Each r In activeRows

            If r.Unit < 0 Then
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Unit cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If r.Grwt < 0 Then
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Gross Weight (Grwt) cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If r.Stwt < 0 Then
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Stone Weight (Stwt) cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            ' Stone weight must be strictly below gross weight. Grwt 5.000 with Stwt 5.000 is
            ' rejected, while Stwt 4.999 passes. The diamond and additional weight checks below
            ' use the same strict rule.
            If r.Grwt > 0 AndAlso r.Stwt >= r.Grwt Then
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Stone Weight (Stwt) must be less than Gross Weight (Grwt).", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If r.Dct < 0 Then
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Diamond Carat (Dct) cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If r.Grwt > 0 AndAlso r.Dct >= r.Grwt Then
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Diamond Carat (Dct) must be less than Gross Weight (Grwt).", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If r.Dno < 0 Then
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Diamond Number (Dno) cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If r.Adwt < 0 Then
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Additional Weight (Addwt) cannot be negative.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If r.Grwt > 0 AndAlso r.Adwt >= r.Grwt Then
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Additional Weight (Addwt) must be less than Gross Weight (Grwt).", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            ' Ntwt is not recomputed here, only checked. Any stone, diamond or additional weight
            ' requires a positive net weight, while a row with none of them may carry Ntwt 0.
            If (r.Stwt > 0 OrElse r.Dct > 0 OrElse r.Adwt > 0) AndAlso r.Ntwt <= 0 Then
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Net Weight (Ntwt) must be greater than 0 when Stone/Diamond/Additional weight is present.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If

            ' Auto-fill defaults for Metal, Item, Make, Purity in grid rows missing them
            If String.IsNullOrWhiteSpace(r.Metal) Then
                ' Defaults are written straight onto the row object, which for the barcode path is
                ' the live IssueRows item, so the grid shows the filled values afterwards.
                r.Metal = ResolveMetalNameForCategory(If(Not String.IsNullOrWhiteSpace(BillCategory), BillCategory, "GOLD"))
                ' Each default has a literal fallback ("GOLD", "GENERAL", "STANDARD") for when the
                ' category lookup returns nothing.
                If String.IsNullOrWhiteSpace(r.Metal) Then r.Metal = "GOLD"
            End If
            If String.IsNullOrWhiteSpace(r.ItemName) Then
                r.ItemName = GetDefaultItemForCategory(If(Not String.IsNullOrWhiteSpace(BillCategory), BillCategory, "GOLD"))
                If String.IsNullOrWhiteSpace(r.ItemName) Then r.ItemName = "GENERAL"
            End If
            If String.IsNullOrWhiteSpace(r.Make) Then
                ' The make lookup receives the metal and item already settled on this row, so
                ' those two must be filled first.
                r.Make = GetDefaultMakeForCategory(If(Not String.IsNullOrWhiteSpace(BillCategory), BillCategory, "GOLD"), r.Metal, r.ItemName)
                If String.IsNullOrWhiteSpace(r.Make) Then r.Make = "STANDARD"
            End If
            ' Same purity rule as the summary path: the first configured old-purchase purity for
            ' the category, else "91.6".
            If String.IsNullOrWhiteSpace(r.Purity) Then
                Dim purities = DataCache.GetOldPurchasePurities(If(Not String.IsNullOrWhiteSpace(BillCategory), BillCategory, "GOLD"))
                If purities IsNot Nothing AndAlso purities.Count > 0 Then
                    r.Purity = purities(0)
                Else
                    r.Purity = "91.6"
                End If
            End If

            ' STRICT VALIDATION: If weight > 0 then these master fields MUST be selected
            If String.IsNullOrWhiteSpace(r.Metal) Then
                ' These checks run on the values left after defaulting, so they fail only when a
                ' field is still blank after its lookup and fallback.
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Metal is required.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If String.IsNullOrWhiteSpace(r.ItemName) Then
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Item is required.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If String.IsNullOrWhiteSpace(r.Make) Then
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Make is required.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
            If String.IsNullOrWhiteSpace(r.Purity) Then
                MessageBoxHelper.MsgBox($"Row {r.SlNo}: Purity is required.", MsgBoxStyle.Exclamation, "Validation Error")
                Return
            End If
        Next

        ' Check for duplicate barcodes in grid
        Dim gridBarcodes As New List(Of String)
        ' Barcodes are compared after trimming and upper-casing, so " ab12" and "AB12" count as
        ' duplicates. Blank barcodes are skipped, so any number of rows may leave the barcode
        ' empty.
        For Each row In activeRows
            If Not String.IsNullOrWhiteSpace(row.Barcode) Then
                Dim b As String = row.Barcode.Trim().ToUpper()
                If gridBarcodes.Contains(b) Then
                    MessageBoxHelper.MsgBox($"Duplicate Barcode found in grid: {row.Barcode}", MsgBoxStyle.Exclamation, "Validation Error")
                    Return
                End If
                gridBarcodes.Add(b)
            End If
        Next

        ' Each exit path of the queued closure sets IsSaving back to False, whether it fails the
        ' check, fails the save, succeeds or throws.
        IsSaving = True
        SavingStatusMessage = "Saving Sales Invoice... Please wait..."

        ' The work is posted to the UI dispatcher at Background priority, which sits below Render.
        ' The saving flag and status message can therefore draw before the blocking database calls
        ' run on that same thread.
        Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Background, New Action(Sub()
                                                       Dim conn As MySqlConnection = Nothing
                                                       Try
                                                           ' A fresh connection is opened for each save and
                                                           ' closed on every path below.
                                                           conn = New MySqlConnection(DataCache.ConnectionString)
                                                           conn.Open()

                                                           ' Re-verify Bill/Invoice No at save time
                                                           If String.IsNullOrWhiteSpace(BillInvoiceNo) Then
                                                               ' This repeats the bill-number rule at the moment
                                                               ' the queued work runs, and also guards against
                                                               ' SelectedPurpose being Nothing by then.
                                                               If SelectedPurpose IsNot Nothing AndAlso
                                                                  (SelectedPurpose.TransactionNature = "SALE" OrElse
                                                                   (SelectedPurpose.PurposeName IsNot Nothing AndAlso SelectedPurpose.PurposeName.ToUpper().Contains("SALE"))) Then
                                                                   Application.Current.Dispatcher.Invoke(
                                                                       Sub() MessageBoxHelper.MsgBox("GST Invoice Number is required.", MsgBoxStyle.Exclamation, "Validation Error"))
                                                               Else
                                                                   Application.Current.Dispatcher.Invoke(
                                                                       Sub() MessageBoxHelper.MsgBox("Challan Number is required.", MsgBoxStyle.Exclamation, "Validation Error"))
                                                               End If
                                                               ' Closed before returning because this early exit
                                                               ' skips the close further down.
                                                               conn.Close()
                                                               Application.Current.Dispatcher.Invoke(Sub() IsSaving = False)
                                                               Return
                                                           End If

                                                           ' The sales object works on the already opened
                                                           ' connection. Its header comes from SalesPayload
                                                           ' using the same active rows and save mode that
                                                           ' passed validation.
                                                           Dim saveView As New ViewModelSales(conn)
                                                           saveView.ShippingAddress1 = ShippingAddress1
                                                           saveView.Header = SalesPayload(activeRows, saveFromSummary)

                                                           ' Any items left from an earlier fill are removed so
                                                           ' the list holds only the rows built below.
                                                           saveView.SalesItemsList?.Clear()
                                                           ' This loop reads SummaryRows again with the same
                                                           ' Grwt > 0 filter used to build activeRows, so each
                                                           ' kept summary row pairs with its validated row.
                                                           If saveFromSummary Then
                                                               ' sIdx walks activeRows in step with the filtered
                                                               ' summary rows. With summary Grwt values 2.0, 0 and
                                                               ' 3.5, activeRows holds two rows: index 0 pairs with
                                                               ' the first summary row and index 1 with the third.
                                                               Dim sIdx As Integer = 0
                                                               For Each sRow In SummaryRows
                                                                   If sRow.Grwt > 0 Then
                                                                       ' Summary items take the category from the summary
                                                                       ' row and all other values from the validated row.
                                                                       Dim src = activeRows(sIdx)
                                                                       sIdx += 1
                                                                       Dim item As New SalesItems(saveView)
                                                                       ' The category is worked out again with the same
                                                                       ' rule used when the row was built, because the
                                                                       ' built row holds no category.
                                                                       Dim cat = If(Not String.IsNullOrWhiteSpace(sRow.Category), sRow.Category, BillCategory)
                                                                       Dim defaultMetal = ResolveMetalNameForCategory(cat)
                                                                       item.Category = cat
                                                                       item.Unit = src.Unit
                                                                       item.Grwt = src.Grwt
                                                                       item.Rate = src.Rate
                                                                       item.Value = src.TotalValue
                                                                       item.Schg = src.Schg
                                                                       item.Dchg = src.Dchg
                                                                       item.Mchg = src.Mchg
                                                                       item.OthChg = src.OthChg
                                                                       item.Stwt = src.Stwt
                                                                       item.Dno = src.Dno
                                                                       item.Dct = src.Dct
                                                                       item.Adwt = src.Adwt
                                                                       item.Ntwt = src.Ntwt
                                                                       item.MetalName = src.Metal
                                                                       item.ItemName = src.ItemName
                                                                       item.MakeName = src.Make
                                                                       item.PurityName = src.Purity
                                                                       ' Every item is tied to this screen's IssueId as
                                                                       ' parent and targets ISSUE_ITEMS, with no bill
                                                                       ' number and serial 0.
                                                                       item.BillHeadOldGoldId = Me.IssueId
                                                                       item.BillNo = Nothing
                                                                       item.BillSno = 0
                                                                       item.TableName = "ISSUE_ITEMS"
                                                                       saveView.SalesItemsList.Add(item)
                                                                   End If
                                                               Next
                                                           Else
                                                               ' Barcode-grid items also carry barcode, HUID, tag
                                                               ' weight, purchase cost, receipt date, transaction
                                                               ' number, stone and diamond names and the row's own
                                                               ' category. Summary items have none of these.
                                                               For Each row In activeRows
                                                                   Dim item As New SalesItems(saveView)

                                                                   ' Map properties
                                                                   item.Barcode = row.Barcode
                                                                   item.Huid = row.Huid
                                                                   item.Tagwt = row.Tagwt
                                                                   item.PurCost = row.PurCost
                                                                   item.Unit = row.Unit
                                                                   item.Grwt = row.Grwt
                                                                   item.Rate = row.Rate
                                                                   item.Value = row.TotalValue
                                                                   item.Schg = row.Schg
                                                                   item.Dchg = row.Dchg
                                                                   item.Mchg = row.Mchg
                                                                   item.OthChg = row.OthChg
                                                                   ' Map Stone/Add/Net weight + Diamond/Add fields
                                                                   item.Stwt = row.Stwt
                                                                   item.Dno = row.Dno
                                                                   item.Dct = row.Dct
                                                                   item.Adwt = row.Adwt
                                                                   item.Ntwt = row.Ntwt
                                                                   item.Rdate = row.Rdate
                                                                   item.TransNo = row.TransNo
                                                                   item.MetalName = row.Metal
                                                                   item.ItemName = row.ItemName
                                                                   item.MakeName = row.Make
                                                                   item.PurityName = row.Purity
                                                                   item.StonesName = row.Stones
                                                                   item.DiamondName = row.Diamond
                                                                   item.Category = row.Category

                                                                   item.BillHeadOldGoldId = Me.IssueId ' Pass Parent ID
                                                                   item.BillNo = Nothing
                                                                   item.BillSno = 0
                                                                   item.TableName = "ISSUE_ITEMS"

                                                                   saveView.SalesItemsList.Add(item)
                                                               Next
                                                           End If

                                                           ' Save gets the built item list, the parent IssueId
                                                           ' and the "MANUAL" mode string. Its Boolean result
                                                           ' decides whether the screen closes.
                                                           Dim success = saveView.Save(saveView.SalesItemsList, Me.IssueId, "MANUAL")

                                                           ' Closed before the result is acted on, so the
                                                           ' connection is released whether Save succeeded or
                                                           ' not.
                                                           conn.Close()

                                                           ' On success the flag is cleared and the screen is
                                                           ' left. On failure only the flag is cleared, so the
                                                           ' entered rows stay on screen for correction.
                                                           If success Then
                                                               Application.Current.Dispatcher.Invoke(Sub()
                                                                                                         IsSaving = False
                                                                                                         CloseWindow()
                                                                                                     End Sub)
                                                           Else
                                                               ' Handle failure
                                                               Application.Current.Dispatcher.Invoke(Sub() IsSaving = False)
                                                           End If

                                                       Catch ex As Exception
                                                           ' Any exception, from opening the connection through
                                                           ' Save, lands here. The message shows the exception
                                                           ' text, then the connection is closed if one was
                                                           ' created and the saving flag is cleared.
                                                           MessageBoxHelper.MsgBox("Error saving: " & ex.Message)
                                                           If conn IsNot Nothing Then conn.Close()
                                                           Application.Current.Dispatcher.Invoke(Sub() IsSaving = False)
                                                       End Try
                                                   End Sub))
    End Sub

    ''' <summary>
    ''' Leaves the screen by the first route that applies. A supplied return-to-report callback
    ''' wins. Otherwise the open window bound to this view model is closed. Failing both, the main
    ''' window's view model is asked to go back.
    ''' </summary>
    Private Sub CloseWindow()
        If ReturnToReportAction IsNot Nothing Then
            ReturnToReportAction.Invoke()
            Return
        End If

        ' Finds the window by reference equality on DataContext, so only a window bound to this
        ' exact instance is closed.
        For Each win As Window In Application.Current.Windows
            If win.DataContext Is Me Then
                win.Close()
                Return
            End If
        Next

        ' TryCast yields Nothing when the main window is bound to something else, and in that case
        ' nothing happens.
        Dim mainVm = TryCast(Application.Current.MainWindow.DataContext, MainViewModel)
        If mainVm IsNot Nothing Then mainVm.GoBack()
    End Sub

    ''' <summary>
    ''' Despite its name, this cancels pending edits rather than committing them. A cell edit in
    ''' progress and a half-added new row are discarded on all three grids' default views. Any
    ''' exception is swallowed, so callers continue either way.
    ''' </summary>
    Private Sub ForceCommitEdits()
        Try
            ' Cancel any pending edits in DataGrids
            Dim summaryView = CollectionViewSource.GetDefaultView(SummaryRows)
            ' The default view may not support editing, so the cancel calls are made only when it
            ' implements IEditableCollectionView.
            If TypeOf summaryView Is IEditableCollectionView Then
                Dim ev = DirectCast(summaryView, IEditableCollectionView)
                ' The edit in progress is cancelled first, then any pending new item. The same
                ' pair of steps repeats for the issue and service views.
                If ev.IsEditingItem Then ev.CancelEdit()
                If ev.IsAddingNew Then ev.CancelNew()
            End If

            Dim issueView = CollectionViewSource.GetDefaultView(IssueRows)
            If TypeOf issueView Is IEditableCollectionView Then
                Dim ev = DirectCast(issueView, IEditableCollectionView)
                If ev.IsEditingItem Then ev.CancelEdit()
                If ev.IsAddingNew Then ev.CancelNew()
            End If

            Dim serviceView = CollectionViewSource.GetDefaultView(ServiceRows)
            If TypeOf serviceView Is IEditableCollectionView Then
                Dim ev = DirectCast(serviceView, IEditableCollectionView)
                If ev.IsEditingItem Then ev.CancelEdit()
                If ev.IsAddingNew Then ev.CancelNew()
            End If
        Catch ex As Exception
            ' Ignore errors while cancelling edits
        End Try
    End Sub

End Class

' Backs a settings screen that maps each of ten fixed document types to a print template style for
' one company at a time. It reads and writes each mapping through a stored procedure. Construction
' builds the document rows first and then loads companies; choosing a company sets its id, and the
' id setter re-reads the mapped style for every row. Saving sends one mapping call per row for the
' selected id, and each row's preview button renders fixed sample invoice data through the chosen
' style into a temporary PDF. StatusMessage reports the result of loads and saves, while save and
' preview errors appear in message boxes.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarsaVia

Partial Public Class PrintTemplateSettingsViewModel
    Inherits ViewModelBase

    Private _companiesList As New ObservableCollection(Of BranchCompanyItem)()
    Public Property CompaniesList As ObservableCollection(Of BranchCompanyItem)
        Get
            Return _companiesList
        End Get
        Set(value As ObservableCollection(Of BranchCompanyItem))
            SetProperty(_companiesList, value)
        End Set
    End Property

    ''' <summary>
    ''' _selectedCompany and _selectedCompanyId are kept in step by this setter; the id is what
    ''' saving, mapping lookups and preview use.
    ''' </summary>
    Private _selectedCompany As BranchCompanyItem
    Public Property SelectedCompany As BranchCompanyItem
        Get
            Return _selectedCompany
        End Get
        Set(value As BranchCompanyItem)
            ' The backing field is stored before the id is set because the id setter loads
            ' mappings, and GetMappedCode reads SelectedCompany.BranchCode; reversing the order
            ' would resolve styles with the previous company's code. A Nothing selection leaves
            ' the old id in place.
            SetProperty(_selectedCompany, value)
            If value IsNot Nothing Then
                SelectedCompanyId = value.BranchId
            End If
        End Set
    End Property

    Private _selectedCompanyId As Integer = 0
    Public Property SelectedCompanyId As Integer
        Get
            Return _selectedCompanyId
        End Get
        Set(value As Integer)
            SetProperty(_selectedCompanyId, value)
            ' Mappings reload on every assignment above zero, whether or not SetProperty saw a
            ' change, so reassigning the same id re-reads the stored styles. Zero, the starting
            ' value, never triggers a load.
            If value > 0 Then
                LoadMappingsForCompany(value)
            End If
        End Set
    End Property

    Private _documentList As New ObservableCollection(Of DocumentTemplateItem)()
    Public Property DocumentList As ObservableCollection(Of DocumentTemplateItem)
        Get
            Return _documentList
        End Get
        Set(value As ObservableCollection(Of DocumentTemplateItem))
            SetProperty(_documentList, value)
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

    Public Property SaveSettingsCommand As RelayCommand

    Public Sub New()
        SaveSettingsCommand = New RelayCommand(AddressOf ExecuteSaveSettings)
        ' Document rows must exist before LoadCompanies runs: selecting the initial company
        ' triggers LoadMappingsForCompany, which only walks DocumentList, so with an empty list no
        ' stored style would be applied.
        InitDocumentList()
        LoadCompanies()
    End Sub

    Private Sub InitDocumentList()
        DocumentList.Clear()
        Dim discoveredTemplates = TemplateResolver.GetDiscoveredTemplates(True)
        ' Each tuple holds the type key sent to the stored procedure, the title shown, its
        ' description and an icon name; list order is display order.
        Dim docsLayout As New List(Of (DocType As String, Title As String, Desc As String, Icon As String)) From {
            ("TAX_INVOICE", "1. Tax Invoice", "Applied to Sales Tax Invoices with GST & hallmark purity breakdown.", "ReceiptTextOutline"),
            ("PURCHASE_VOUCHER", "2. Purchase Voucher", "Applied to Supplier Purchases and Inward Goods Vouchers with GST/TDS.", "CartArrowDown"),
            ("BILL_OF_SUPPLY", "3. Bill of Supply (Old Gold / Silver)", "Applied to Old Gold and Silver purchases with seller declaration & ID proof.", "Gold"),
            ("DELIVERY_CHALLAN", "4. Delivery Challan / Issue Voucher", "Applied to Workshop Issue Vouchers, Jobwork orders & transfer challans.", "TruckDeliveryOutline"),
            ("CREDIT_NOTE", "5. Credit Note", "Issued to customers for sales returns, rate differences, or trade discounts.", "CreditCardOutline"),
            ("DEBIT_NOTE", "6. Debit Note", "Issued to suppliers for purchase returns or supplier rate revisions.", "Receipt"),
            ("SALES_RETURN", "7. Sales Return Invoice", "Applied to customer merchandise returns, exchange bills, and credit slips.", "KeyboardReturn"),
            ("ADVANCE_RECEIPT", "8. Advance Receipt", "Order advance receipt voucher with GST receipt breakdown and order reference.", "CashRegister"),
            ("PURCHASE_ORDER", "9. Purchase Order", "Formal purchase order issued to bullion dealers and ornament manufacturers.", "ClipboardListOutline"),
            ("PURCHASE_RETURN", "10. Purchase Return", "Outward goods return challan for supplier items returned or rejected.", "UndoVariant")
        }

        For Each d In docsLayout
            Dim itm As New DocumentTemplateItem() With {
                .DocType = d.DocType,
                .DocTitle = d.Title,
                .Description = d.Desc,
                .IconKind = d.Icon,
                .DefaultCode = TemplateResolver.GetDefaultTemplateCode(d.DocType)
            }

            ' Populate available styles from the discovered templates
            For Each td In discoveredTemplates
                ' Each document gets its own TemplateOptionItem instances built from the same
                ' discovered set, so every document offers the same styles.
                itm.AvailableStyles.Add(New TemplateOptionItem() With {
                    .Code = td.Code,
                    .Name = td.Name,
                    .Description = td.Description
                })
            Next

            ' Rows start on the resolver's default for their type; a stored mapping replaces it
            ' once a company is selected.
            itm.SelectedCode = itm.DefaultCode
            ' The lambda captures itm and reads SelectedCode at click time, so the preview uses
            ' the style chosen at that moment, not the value set here.
            itm.PreviewCommand = New RelayCommand(Sub() ExecutePreview(itm.DocType, itm.SelectedCode))
            DocumentList.Add(itm)
        Next
    End Sub

    ''' <summary>
    ''' Fills CompaniesList from up to three sources in turn, each used only if the earlier ones
    ''' left the list empty, then selects a company, which in turn loads its mappings.
    ''' </summary>
    Public Sub LoadCompanies()
        Try
            CompaniesList.Clear()

            ' Live call to standard company procedure
            Try
                Dim reqData As Dictionary(Of String, Object) = New Dictionary(Of String, Object) From {
                    {"p_OpMode", "GET_COMPANIES"},
                    {"p_CompanyId", 0},
                    {"p_CompanyCode", ""},
                    {"p_CompanyName", ""},
                    {"p_DatabaseName", ""},
                    {"p_IsActive", 1},
                    {"p_SessionId", 0},
                    {"p_SessionName", ""},
                    {"p_StartDate", ""},
                    {"p_EndDate", ""},
                    {"p_IsCurrentSession", 0}
                }
                Dim jsonReq As String = GarsaVia.Utilities.SerializeJson(reqData)
                ' Any failure in this block, such as a missing CompanyId column or a non-numeric
                ' id, is swallowed by the inner Catch so the fallbacks below still run.
                Dim ds = DBHelper.SelectSP("COMMON", "sp_Ctrl_ManageCompanies", jsonReq)

                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In ds.Tables(0).Rows
                        Dim bId As Integer = Convert.ToInt32(row("CompanyId"))
                        ' Code and name fall back to an empty string when the column is absent or
                        ' DBNull, so BranchCode is never Nothing in the matching step below.
                        Dim bCode As String = If(row.Table.Columns.Contains("CompanyCode") AndAlso Not IsDBNull(row("CompanyCode")), row("CompanyCode").ToString(), "")
                        Dim bName As String = If(row.Table.Columns.Contains("CompanyName") AndAlso Not IsDBNull(row("CompanyName")), row("CompanyName").ToString(), "")

                        CompaniesList.Add(New BranchCompanyItem With {
                            .BranchId = bId,
                            .BranchCode = bCode,
                            .BranchName = bName
                        })
                    Next
                End If
            Catch ex As Exception
                ' Clean fall back into common branch fallback when DB is not populated or running manually in design time
            End Try

            ' Fallback to the shared BranchHelper so the Settings ComboBox
            ' always mirrors the branch filter that the rest of the system uses.
            If CompaniesList.Count = 0 Then
                ' Branch rows use BranchId, BranchCode and BranchName columns but are mapped into
                ' the same item shape as company rows.
                Dim branchTable = BranchHelper.GetAllBranches(True)
                If branchTable IsNot Nothing Then
                    For Each row As DataRow In branchTable.Rows
                        Dim bId As Integer = Convert.ToInt32(row("BranchId"))
                        Dim bCode As String = If(row.Table.Columns.Contains("BranchCode") AndAlso Not IsDBNull(row("BranchCode")), row("BranchCode").ToString(), "")
                        Dim bName As String = If(row.Table.Columns.Contains("BranchName") AndAlso Not IsDBNull(row("BranchName")), row("BranchName").ToString(), "")

                        CompaniesList.Add(New BranchCompanyItem With {
                            .BranchId = bId,
                            .BranchCode = bCode,
                            .BranchName = bName
                        })
                    Next
                End If
            End If

            ' Seed a default company entry if the list is still empty
            If CompaniesList.Count = 0 Then
                ' Last resort: a single entry with id 1, named from DBHelper.CurrentCompany in
                ' upper case, or "ERP" when that is blank; id 1 is above zero, so selecting it
                ' still triggers a mapping load.
                Dim liveName = If(Not String.IsNullOrWhiteSpace(DBHelper.CurrentCompany), DBHelper.CurrentCompany, "ERP")
                CompaniesList.Add(New BranchCompanyItem With {.BranchId = 1, .BranchCode = liveName.ToUpperInvariant(), .BranchName = liveName.ToUpperInvariant()})
            End If

            If CompaniesList.Count > 0 Then
                ' Prefers the entry whose code equals the current company ignoring case, else the
                ' first; with CurrentCompany "abc" and codes "XYZ" and "ABC", the second is
                ' chosen. The assignment loads mappings before the status line below is written,
                ' so that line replaces the "Loaded settings" message.
                Dim matchedBranch = CompaniesList.FirstOrDefault(Function(c) c.BranchCode.Equals(DBHelper.CurrentCompany, StringComparison.OrdinalIgnoreCase))
                SelectedCompany = If(matchedBranch, CompaniesList(0))
                StatusMessage = $"Ready. Loaded {CompaniesList.Count} company profile(s)."
            End If
        Catch ex As Exception
            ' Reached for errors outside the inner Try, such as a failing branch lookup or a bad
            ' BranchId value.
            StatusMessage = "Error loading companies: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Each row is resolved on its own; GetMappedCode swallows its own errors and returns the
    ''' default, so one failed lookup does not stop the others.
    ''' </summary>
    Public Sub LoadMappingsForCompany(companyId As Integer)
        If companyId <= 0 Then Return
        Try
            For Each docItem In DocumentList
                docItem.SelectedCode = GetMappedCode(companyId, docItem.DocType, docItem.DefaultCode)
            Next
            StatusMessage = $"Loaded settings for '{If(SelectedCompany IsNot Nothing, SelectedCompany.DisplayName, companyId.ToString())}'"
        Catch ex As Exception
            StatusMessage = "Error reading template mapping: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Asks the stored procedure for the company's saved style for one type and returns, in order
    ''' of preference, the matching available style's own Code, a normalized form of an unmatched
    ''' saved code, or defaultCode when there is no row, the value is blank, or any exception
    ''' occurs.
    ''' </summary>
    Private Function GetMappedCode(companyId As Integer, docType As String, defaultCode As String) As String
        Try
            Dim req As String = GarsaVia.Utilities.SerializeJson(New Dictionary(Of String, Object) From {
                {"p_OpMode", "RESOLVE_STYLE"},
                {"p_CompanyId", companyId},
                {"p_CompanyCode", If(SelectedCompany IsNot Nothing, SelectedCompany.BranchCode, DBHelper.CurrentCompany)},
                {"p_DocumentType", docType},
                {"p_TemplateCode", ""},
                {"p_data", ""}
            })

            Dim ds = DBHelper.SelectSP("COMMON", "sp_PdfMapping", req)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                ' Only the first row of the first table is read; any further rows are ignored.
                Dim row = ds.Tables(0).Rows(0)
                If row.Table.Columns.Contains("TemplateCode") AndAlso Not IsDBNull(row("TemplateCode")) Then
                    Dim rawCode As String = row("TemplateCode").ToString().Trim()
                    If Not String.IsNullOrWhiteSpace(rawCode) Then
                        ' Verify the template exists
                        Dim docItem = DocumentList.FirstOrDefault(Function(d) d.DocType = docType)
                        If docItem IsNot Nothing Then
                            ' Matching ignores case but returns the option's own spelling, so a
                            ' stored "abc" against an option "ABC" yields "ABC".
                            Dim [option] = docItem.AvailableStyles.FirstOrDefault(Function(s) s.Code.Equals(rawCode, StringComparison.OrdinalIgnoreCase))
                            If [option] IsNot Nothing Then Return [option].Code
                        End If
                        ' A code not among the discovered styles is passed to the resolver
                        ' together with the document type instead of being dropped.
                        Return TemplateResolver.NormalizeLegacyCode(rawCode, docType)
                    End If
                End If
            End If
        Catch
        End Try
        Return defaultCode
    End Function

    Public Sub ExecuteSaveSettings()
        ' Guards against the starting id of zero, which means no company has been applied.
        If SelectedCompanyId <= 0 Then
            CustomMessageBox.ShowBox("Please select a Company/Branch to configure.", MsgBoxStyle.Exclamation, "Validation", Nothing)
            Return
        End If

        Try
            ' One stored-procedure call per document row. An exception stops the loop partway,
            ' after the calls for earlier rows have already been sent, and skips the success
            ' message.
            For Each docItem In DocumentList
                SaveSingleDocMapping(SelectedCompanyId, docItem.DocType, docItem.SelectedCode, docItem.AvailableStyles)
            Next

            Dim companyName = If(SelectedCompany IsNot Nothing, SelectedCompany.DisplayName, $"Company #{SelectedCompanyId}")
            CustomMessageBox.ShowBox($"Print templates for {companyName} saved successfully!", MsgBoxStyle.Information, "Templates Saved", Nothing)
            StatusMessage = $"Settings successfully saved at {Date.Now:HH:mm:ss}."

        Catch ex As Exception
            CustomMessageBox.ShowBox("Error saving template settings: " & ex.Message, MsgBoxStyle.Critical, "Save Error", Nothing)
        End Try
    End Sub

    Private Sub SaveSingleDocMapping(companyId As Integer, docType As String, styleCode As String, options As ObservableCollection(Of TemplateOptionItem))
        ' Same request shape as GetMappedCode but with SAVE_MAPPING and the chosen code; the
        ' company code comes from the selected item, or from the current company when none is
        ' selected.
        Dim req As String = GarsaVia.Utilities.SerializeJson(New Dictionary(Of String, Object) From {
            {"p_OpMode", "SAVE_MAPPING"},
            {"p_CompanyId", companyId},
            {"p_CompanyCode", If(SelectedCompany IsNot Nothing, SelectedCompany.BranchCode, DBHelper.CurrentCompany)},
            {"p_DocumentType", docType},
            {"p_TemplateCode", styleCode},
            {"p_data", ""}
        })
        DBHelper.insertSP("COMMON", "sp_PdfMapping", req)
    End Sub

    Public Sub ExecutePreview(docType As String, styleCode As String)
        Try
            ' Builds a fixed sample document so any style can be previewed without real data; only
            ' the company name, company id and document type vary with the screen.
            Dim companyName = If(SelectedCompany IsNot Nothing, SelectedCompany.BranchName, "DEMO JEWELLERY & BULLIONS")
            Dim companyGstin = "32AAAAA0000A1Z5"
            Dim companyAddress = "Main Road, Thrissur, Kerala"

            Dim info As New InvoicePrintData()
            info.Company.CompanyId = SelectedCompanyId
            info.Company.LegalName = companyName
            info.Company.Gstin = companyGstin
            info.Company.AddressLine1 = companyAddress
            info.Company.Phone = "+91 9876543210"

            ' These four types are addressed to a supplier, so the counter-party block gets
            ' supplier details instead of a retail customer.
            Dim isPurchase = (docType = "PURCHASE_VOUCHER" OrElse docType = "PURCHASE_ORDER" OrElse docType = "PURCHASE_RETURN" OrElse docType = "DEBIT_NOTE")
            info.Customer.CustomerName = If(isPurchase, "PREMIUM BULLION SUPPLIERS LTD", "MR. RAJESH KUMAR")
            info.Customer.Gstin = If(isPurchase, "32AABCB1234M1Z2", "32ABCDE1234F1Z5")
            info.Customer.AddressLine1 = "Kaloor, Ernakulam, Kerala"
            info.Customer.Phone = "+91 9447123456"

            ' Takes the first three characters of the type, so TAX_INVOICE gives TAX-PREVIEW-001;
            ' Math.Min keeps types shorter than three characters from throwing.
            info.Invoice.InvoiceNo = $"{docType.Substring(0, Math.Min(3, docType.Length))}-PREVIEW-001"
            info.Invoice.InvoiceDate = Date.Now
            info.Invoice.DocumentType = docType

            info.Items.Add(New InvoiceItemPrintInfo With {.SlNo = 1, .ItemName = "GOLD CHAIN 22K (916 BIS HALLMARK)", .HsnCode = "7113", .Purity = "916", .GrossWeight = 16.45D, .NetWeight = 16.2D, .Touch = 92.0D, .PureWeight = 14.904D, .MakingCharge = 2400.0D, .Rate = 6850.0D, .TotalAmount = 113370.0D})
            info.Items.Add(New InvoiceItemPrintInfo With {.SlNo = 2, .ItemName = "DIAMOND STUDDED BANGLE 18K", .HsnCode = "7113", .Purity = "750", .GrossWeight = 12.8D, .NetWeight = 12.1D, .Touch = 75.5D, .PureWeight = 9.135D, .MakingCharge = 3500.0D, .Rate = 5400.0D, .StoneAmount = 12500.0D, .TotalAmount = 106340.0D})

            ' The totals agree with the items: 113370 + 106340 = 219710. CGST and SGST are each
            ' 1.5% of that, 3295.65, and 219710 + 6591.30 = 226301.30, which the -0.30 round-off
            ' brings to 226301.
            info.Totals.TaxableAmount = 219710.0D
            info.Totals.TotalCgst = 3295.65D
            info.Totals.TotalSgst = 3295.65D
            info.Totals.RoundOff = -0.3D
            info.Totals.GrandTotal = 226301.0D

            Dim tmpl = TemplateResolver.GetTemplateByStyleCode(styleCode)
            ' The HHmmss stamp puts previews of the same type and style taken in different seconds
            ' into separate temp files.
            Dim pdfPath As String = IO.Path.Combine(IO.Path.GetTempPath(), $"Preview_{docType}_{styleCode}_{Date.Now:HHmmss}.pdf")
            If tmpl.GeneratePdf(pdfPath, info) Then
                ' UseShellExecute opens the PDF in whatever application the system associates with
                ' .pdf files.
                System.Diagnostics.Process.Start(New ProcessStartInfo With {
                    .FileName = pdfPath,
                    .UseShellExecute = True
                })
            Else
                CustomMessageBox.ShowBox($"Could not generate preview for {styleCode}.", MsgBoxStyle.Exclamation, "Preview Error", Nothing)
            End If
        Catch ex As Exception
            CustomMessageBox.ShowBox("Error previewing template: " & ex.Message, MsgBoxStyle.Critical, "Preview Error", Nothing)
        End Try
    End Sub
End Class

' Drives the bill reprint dialog: its bound properties hold the branch, the financial year, the
' bill number range, the suffix and the copy-type flags, and its two commands act on them.
' ExecutePrint turns the flags into one copy label and walks the number range. For each bill it
' calls GenerateBillPdf to write an A4 invoice PDF, then shows that PDF modally before moving on.
' GenerateBillPdf gets the trial number back from the invoice number, loads that trial's sales
' lines from the database and lays them out in a six-column table. Any exception stops the run and
' shows a message box, and only a run that finishes raises RequestClose.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Diagnostics
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Windows

''' <summary>
''' Backs the bill reprint dialog. Print writes a PDF of each bill in the range to the temp folder,
''' shows it, then raises RequestClose; Cancel raises RequestClose at once.
''' </summary>
Public Class BillPrintoutsViewModel
    Inherits ViewModelBase

#Region "Properties"

    ''' <summary>
    ''' These are the branch and year lists with their selections. The constructor fills both lists
    ''' and selects the first entry of each, and SelectedBranch is the branch printed on every
    ''' invoice in a run.
    ''' </summary>
    Private _branchList As ObservableCollection(Of String)
    Private _selectedBranch As String = ""
    Private _financialYearList As ObservableCollection(Of String)
    Private _selectedFinancialYear As String = ""

    ''' <summary>
    ''' Both ends of the range start equal, so an untouched dialog prints exactly one bill. The
    ''' suffix is appended to each bill number to form its invoice number.
    ''' </summary>
    Private _startingNo As String = "CLT-S12569"
    Private _endingNo As String = "CLT-S12569"
    Private _financialYearSuffix As String = "/24-25"

    ''' <summary>
    ''' ExecutePrint reads Duplicate, then Triplicate, then All, and the first flag that is set
    ''' decides the label printed in the invoice sub-header.
    ''' </summary>
    Private _isOriginal As Boolean = True
    Private _isDuplicate As Boolean = False
    Private _isTriplicate As Boolean = False
    Private _isAll As Boolean = False

    ' Event raised to request the window to close
    Public Event RequestClose As EventHandler

    ''' <summary>
    ''' Each property setter stores the value and then raises PropertyChanged with its own name,
    ''' even when the value has not changed.
    ''' </summary>
    Public Property BranchList As ObservableCollection(Of String)
        Get
            Return _branchList
        End Get
        Set(value As ObservableCollection(Of String))
            _branchList = value
            OnPropertyChanged("BranchList")
        End Set
    End Property

    Public Property SelectedBranch As String
        Get
            Return _selectedBranch
        End Get
        Set(value As String)
            _selectedBranch = value
            OnPropertyChanged("SelectedBranch")
        End Set
    End Property
    Public Property FinancialYearList As ObservableCollection(Of String)
        Get
            Return _financialYearList
        End Get
        Set(value As ObservableCollection(Of String))
            _financialYearList = value
            OnPropertyChanged("FinancialYearList")
        End Set
    End Property

    Public Property SelectedFinancialYear As String
        Get
            Return _selectedFinancialYear
        End Get
        Set(value As String)
            _selectedFinancialYear = value
            OnPropertyChanged("SelectedFinancialYear")
        End Set
    End Property

    Public Property StartingNo As String
        Get
            Return _startingNo
        End Get
        Set(value As String)
            _startingNo = value
            OnPropertyChanged("StartingNo")
        End Set
    End Property

    Public Property EndingNo As String
        Get
            Return _endingNo
        End Get
        Set(value As String)
            _endingNo = value
            OnPropertyChanged("EndingNo")
        End Set
    End Property

    Public Property FinancialYearSuffix As String
        Get
            Return _financialYearSuffix
        End Get
        Set(value As String)
            _financialYearSuffix = value
            OnPropertyChanged("FinancialYearSuffix")
        End Set
    End Property

    Public Property IsOriginal As Boolean
        Get
            Return _isOriginal
        End Get
        Set(value As Boolean)
            _isOriginal = value
            OnPropertyChanged("IsOriginal")
        End Set
    End Property

    Public Property IsDuplicate As Boolean
        Get
            Return _isDuplicate
        End Get
        Set(value As Boolean)
            _isDuplicate = value
            OnPropertyChanged("IsDuplicate")
        End Set
    End Property

    Public Property IsTriplicate As Boolean
        Get
            Return _isTriplicate
        End Get
        Set(value As Boolean)
            _isTriplicate = value
            OnPropertyChanged("IsTriplicate")
        End Set
    End Property

    Public Property IsAll As Boolean
        Get
            Return _isAll
        End Get
        Set(value As Boolean)
            _isAll = value
            OnPropertyChanged("IsAll")
        End Set
    End Property

    Public Property PrintCommand As RelayCommand
    Public Property CancelCommand As RelayCommand

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Passes the same bill number and suffix as the field defaults, so both constructors start in
    ''' the same state.
    ''' </summary>
    Public Sub New()
        Me.New("CLT-S12569", "/24-25")
    End Sub

    ''' <summary>
    ''' A null or empty argument leaves the matching field default in place, and a given bill number
    ''' sets both ends of the range, so the dialog opens on that single bill. The fields are written
    ''' directly, so no change notifications are raised here.
    ''' </summary>
    Public Sub New(billNo As String, finSuffix As String)

        ' Set provided values
        If Not String.IsNullOrEmpty(billNo) Then
            Me._startingNo = billNo
            Me._endingNo = billNo
        End If
        If Not String.IsNullOrEmpty(finSuffix) Then
            Me._financialYearSuffix = finSuffix
        End If

        ' Initialize branch list
        Me._branchList = New ObservableCollection(Of String) From {
            "2017", "CALICUT", "ERNAKULAM", "TRIVANDRUM", "THRISSUR", "BANGALORE", "COIMBATORE"
        }
        ' Selects the first entry of the list just built, and the year list below is handled the
        ' same way.
        Me._selectedBranch = "2017"

        ' Initialize financial year list
        Me._financialYearList = New ObservableCollection(Of String) From {
            "2017", "2023-2024", "2024-2025", "2025-2026"
        }
        Me._selectedFinancialYear = "2017"

        ' Initialize commands
        PrintCommand = New RelayCommand(AddressOf ExecutePrint, Nothing)
        CancelCommand = New RelayCommand(AddressOf ExecuteCancel, Nothing)
    End Sub

#End Region

#Region "Print Execution"

    Private Sub ExecutePrint(param As Object)

        ' Example: with IsDuplicate and IsAll both true the label is DUPLICATE, and with none of
        ' the three set it stays ORIGINAL. IsAll still yields one PDF per bill, whose header names
        ' all three copies.
        Dim copyType = "ORIGINAL"
        If IsDuplicate Then
            copyType = "DUPLICATE"
        ElseIf IsTriplicate Then
            copyType = "TRIPLICATE"
        ElseIf IsAll Then
            copyType = "ALL COPIES (ORIGINAL, DUPLICATE, TRIPLICATE)"
        End If

        ' This one Catch also covers PDF generation and the database read inside GenerateBillPdf,
        ' so a failure on any bill stops the remaining ones and leaves the dialog open.
        Try
            Dim billFullNo = $"BILL PRINTOUT - {StartingNo}{FinancialYearSuffix}"
            ' The branch is read once, so every bill in the run carries the same branch. The
            ' company name below falls back to a fixed name when the resource is missing or
            ' Nothing.
            Dim branch = SelectedBranch

            ' Get company name from app resources if available
            Dim compName = If(Application.Current.Resources("CurrentCompanyName")?.ToString(), "SPACE ERP JEWELLERY")

            ' Each bill from the starting number to the ending one is printed in turn, numbered
            ' "CLT-S" and five digits as the Billing window numbers them. An ending number that is
            ' not above the starting one, or a starting number not of that form, prints the
            ' starting bill alone.
            Dim firstNo, lastNo As Integer
            ' If the starting number fails to parse, both numbers stay 0 and the ending number is
            ' never parsed. An unparsable ending number leaves lastNo at 0, which Math.Max below
            ' turns into a one-bill run.
            If Integer.TryParse(StartingNo.Replace("CLT-S", ""), firstNo) Then Integer.TryParse(EndingNo.Replace("CLT-S", ""), lastNo)
            ' Example: CLT-S12569 to CLT-S12571 gives firstNo 12569 and lastNo 12571, so the loop
            ' makes three passes, for 12569, 12570 and 12571.
            For billNo = firstNo To Math.Max(firstNo, lastNo)
                ' The first pass reuses StartingNo exactly as typed, and later passes rebuild the
                ' number with five zero-padded digits, so 12570 becomes CLT-S12570. The temp file
                ' name swaps dashes for underscores and adds a timestamp to the second.
                Dim bill = If(billNo = firstNo, StartingNo, $"CLT-S{billNo:D5}")

                ' Generate temp PDF file path
                Dim tempFilePath = Path.Combine(Path.GetTempPath(), $"BILL_{bill.Replace("-", "_")}_{DateTime.Now:yyyyMMddHHmmss}.pdf")

                ' The invoice number is the bill number plus the suffix: "CLT-S12569" & "/24-25"
                ' gives "CLT-S12569/24-25".
                GenerateBillPdf(tempFilePath, compName, branch, bill & FinancialYearSuffix, copyType)

                ' Open with embedded PDF viewer window instead of system viewer
                If File.Exists(tempFilePath) Then
                    ' If the built-in viewer cannot be created or shown, the file is handed to the
                    ' shell, which opens it in the default PDF application without waiting, so the
                    ' loop goes straight on to the next bill.
                    Try
                        Dim viewer As New PdfViewerWindow(tempFilePath)
                        viewer.Owner = Application.Current.MainWindow
                        ' ShowDialog blocks, so the next bill, and the closing of this dialog, wait
                        ' until the viewer is closed.
                        viewer.ShowDialog()
                    Catch
                        Process.Start(New ProcessStartInfo(tempFilePath) With {.UseShellExecute = True})
                    End Try
                End If
            Next

            ' This line is reached only when every bill in the range has been generated and shown
            ' without an exception.
            RaiseEvent RequestClose(Me, EventArgs.Empty)
        Catch ex As Exception
            ' The dialog stays open after an error, and any PDFs already written remain in the
            ' temp folder.
            MessageBox.Show($"Printing error: {ex.Message}", "Bill Printout", MessageBoxButton.OK, MessageBoxImage.Information)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one complete invoice to filePath. billFullNo must end with the current
    ''' FinancialYearSuffix for the trial number to be recovered below, and any I/O, database or
    ''' conversion error propagates to ExecutePrint.
    ''' </summary>
    Private Sub GenerateBillPdf(filePath As String, compName As String, branch As String, billFullNo As String, copyType As String)
        ' FileMode.Create replaces any file already at this path, and FileShare.None keeps others
        ' from opening it until the Using block disposes the stream.
        Using fs As New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.None)
            ' An A4 page with 36-point margins, which is half an inch on every side.
            Dim doc As New iTextSharp.text.Document(PageSize.A4, 36, 36, 36, 36)
            ' The writer must be attached before Open so that content added to the document is
            ' written to the stream.
            PdfWriter.GetInstance(doc, fs)

            doc.Open()

            ' Elegant font definitions
            Dim titleFont As New Font(Font.HELVETICA, 16, Font.BOLD, BaseColor.DarkGray)
            Dim sectionFont As New Font(Font.HELVETICA, 11, Font.BOLD, BaseColor.BLACK)
            Dim normalFont As New Font(Font.HELVETICA, 10, Font.NORMAL, BaseColor.BLACK)
            Dim italicFont As New Font(Font.HELVETICA, 9, Font.ITALIC, BaseColor.GRAY)

            ' Header
            Dim header As New Paragraph(compName.ToUpper(), titleFont) With {
                .Alignment = Element.ALIGN_CENTER
            }
            doc.Add(header)

            ' Sub-header Copy type badge
            Dim copyHeader As New Paragraph($"RETAIL TAX INVOICE - [{copyType}]", sectionFont) With {
                .Alignment = Element.ALIGN_CENTER,
                .SpacingAfter = 8
            }
            doc.Add(copyHeader)

            ' Header table for meta data
            Dim metaTable As New PdfPTable(2) With {
                .WidthPercentage = 100
            }
            ' These are relative widths: the invoice number and branch take 60 percent of the row,
            ' and the date and time take 40.
            metaTable.SetWidths({60.0F, 40.0F})

            Dim docCell As New PdfPCell(New Phrase($"Invoice No: {billFullNo}" & vbCrLf & $"Branch: {branch}", normalFont)) With {
                .Border = iTextSharp.text.Rectangle.NO_BORDER
            }
            ' The date and time are taken when the PDF is generated, not when the bill was raised.
            Dim dateCell As New PdfPCell(New Phrase($"Date: {DateTime.Now:dd-MMM-yyyy}" & vbCrLf & $"Time: {DateTime.Now:hh:mm tt}", normalFont)) With {
                .Border = iTextSharp.text.Rectangle.NO_BORDER,
                .HorizontalAlignment = Element.ALIGN_RIGHT
            }
            metaTable.AddCell(docCell)
            metaTable.AddCell(dateCell)
            doc.Add(metaTable)

            ' Horizontal line separator
            Dim sLine As New Paragraph("----------------------------------------------------------------------------------------------------", italicFont) With {
                .Alignment = Element.ALIGN_CENTER,
                .SpacingAfter = 10
            }
            doc.Add(sLine)

            ' Item table
            Dim itemTable As New PdfPTable(6) With {
                .WidthPercentage = 100
            }
            ' These relative widths sum to 100 and give Description the widest column. Every row
            ' must add exactly six cells.
            itemTable.SetWidths({8.0F, 38.0F, 14.0F, 12.0F, 14.0F, 14.0F})

            ' The header row uses the bold section font on a grey background.
            For Each headerText In {"Sl", "Description", "Purity", "Weight", "Rate", "Amount"}
                Dim hCell As New PdfPCell(New Phrase(headerText, sectionFont)) With {
                    .BackgroundColor = BaseColor.LightGray,
                    .Padding = 4
                }
                itemTable.AddCell(hCell)
            Next

            ' The bill's lines: its trial's sales lines as the Billing window loads them (LOAD_SALES);
            ' the Billing window numbers the bill "CLT-S" and the trial number.
            Dim tid As Integer
            ' Strips the suffix and then the prefix to get the trial number: CLT-S12569/24-25
            ' splits on /24-25 into CLT-S12569, which becomes 12569. If what remains is not an
            ' integer, tid stays 0 and 0 is still passed to the query.
            Integer.TryParse(Split(billFullNo, FinancialYearSuffix)(0).Replace("CLT-S", ""), tid)
            ' Serial numbers count the returned rows from 1, whatever numbering the data itself
            ' holds.
            Dim slNo = 1
            ' Each row adds six plain cells in header order. If the query returns no rows, the
            ' table has only its header.
            For Each line As DataRow In GarsaVia.DBHelper.ExecuteRetail("LOAD_SALES", New With {.Tid = tid}).Rows
                itemTable.AddCell(New Phrase(slNo.ToString(), normalFont))
                itemTable.AddCell(New Phrase(line("Item").ToString(), normalFont))
                itemTable.AddCell(New Phrase(line("Purity").ToString(), normalFont))
                ' N3 and N2 use the current culture's digit grouping, so under a culture that
                ' groups with commas a weight of 1234.5 prints as 1,234.500 g. A null column value
                ' makes Convert.ToDecimal throw, which ends the run.
                itemTable.AddCell(New Phrase($"{Convert.ToDecimal(line("Ntwt")):N3} g", normalFont))
                itemTable.AddCell(New Phrase($"{Convert.ToDecimal(line("Rate")):N2}", normalFont))
                itemTable.AddCell(New Phrase($"{Convert.ToDecimal(line("Amount")):N2}", normalFont))
                slNo += 1
            Next

            doc.Add(itemTable)

            ' The leading line break leaves a blank line between the table and the note.
            Dim footerNote As New Paragraph(vbCrLf & "Computer generated tax invoice copy.", italicFont) With {
                .Alignment = Element.ALIGN_CENTER
            }
            doc.Add(footerNote)

            ' Closing the document finishes the PDF before the stream is disposed, so the file is
            ' complete when ExecutePrint checks for it and opens it.
            doc.Close()
        End Using
    End Sub

#End Region

#Region "Cancel Execution"

    ''' <summary>
    ''' Raises the same event as a finished print, so the window closes with the same result for
    ''' both.
    ''' </summary>
    Private Sub ExecuteCancel(param As Object)
        RaiseEvent RequestClose(Me, EventArgs.Empty)
    End Sub

#End Region

End Class

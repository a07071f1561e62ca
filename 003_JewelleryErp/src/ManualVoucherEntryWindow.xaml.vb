' A WPF dialog for posting one manual accounting voucher as a balanced two-line debit/credit
' entry. The constructor sets both dates to today, loads daybooks and ledgers into the combo
' boxes, and requests a voucher number. Changing the voucher type requests a new number and
' re-picks a matching daybook. Saving validates the fields and turns the voucher type into debit
' and credit accounts. The daybook DataView held in cmbDaybook.ItemsSource is shared state:
' SelectDefaultDaybook and GetDaybookLinkedAcCode both scan it, so LoadDaybooksAndLedgers must run
' before either.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ManualVoucherEntryWindow
    Inherits Window

    Public Sub New()
        InitializeComponent()
        ' Set default dates
        dpVoucherDate.SelectedDate = DateTime.Today
        dpRefDate.SelectedDate = DateTime.Today
        
        ' Load Daybooks and Primary Ledger from database
        LoadDaybooksAndLedgers()
        ' Generate next voucher no
        GenerateVoucherNo()
    End Sub

    Private Sub Window_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
            ' DragMove requires the left button to be down, so the check keeps other buttons from
            ' starting a drag.
            Me.DragMove()
        End If
    End Sub

    Private Sub Close_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' A False result tells a caller using ShowDialog that nothing was posted.
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub txtAmount_PreviewTextInput(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        ' Restrict input to digits and decimal points only
        Dim regex As New System.Text.RegularExpressions.Regex("^[0-9.]+$")
        ' Each typed chunk is tested on its own, so several dots can still be entered, for example
        ' "1.2.3". Save_Click catches this with Decimal.TryParse.
        e.Handled = Not regex.IsMatch(e.Text)
    End Sub

    ''' <summary>
    ''' Fetches the accounting daybooks and the primary parties/ledgers from the database.
    ''' </summary>
    Private Sub LoadDaybooksAndLedgers()
        Try
            ' The result must hold at least two tables: daybooks first, then ledgers. With fewer
            ' tables both combos stay empty, and Save_Click then stops at the daybook check.
            Dim ds As DataSet = GarsaVia.DBHelper.ExecuteAccVouchersDataSet("GET_DAYBOOKS_AND_LEDGERS", Nothing)
            If ds IsNot Nothing AndAlso ds.Tables.Count >= 2 Then
                ' Populate Daybooks dropdown
                Dim daybookTable As DataTable = ds.Tables(0)
                ' The DefaultView itself is bound here because the later lookups cast ItemsSource
                ' back to a DataView and read its DaybookId, DaybookType and LinkedAcCode columns.
                Me.cmbDaybook.ItemsSource = daybookTable.DefaultView
                If daybookTable.Rows.Count > 0 Then
                    Me.cmbDaybook.SelectedIndex = 0
                End If

                ' Populate Primary Party / Ledger dropdown
                Dim ledgerTable As DataTable = ds.Tables(1)
                Me.cmbPrimaryLedger.ItemsSource = ledgerTable.DefaultView
                If ledgerTable.Rows.Count > 0 Then
                    Me.cmbPrimaryLedger.SelectedIndex = 0
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Error loading accounting master data: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Regenerates the voucher number and selects the default daybook
    ''' when the user switches the voucher type.
    ''' </summary>
    Private Sub cmbVoucherType_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' IsInitialized stays False while InitializeComponent is still building the window. A
        ' selection raised from markup then returns before the other controls or the daybook list
        ' are used.
        If Not Me.IsInitialized Then Return
        GenerateVoucherNo()
        SelectDefaultDaybook()
    End Sub

    ''' <summary>
    ''' Pre-selects the bank/cash linked daybook corresponding to the selected voucher mode.
    ''' </summary>
    Private Sub SelectDefaultDaybook()
        If Me.cmbDaybook.ItemsSource Is Nothing Then Return
        
        Dim selType As ComboBoxItem = TryCast(cmbVoucherType.SelectedItem, ComboBoxItem)
        If selType IsNot Nothing Then
            Dim typeStr As String = selType.Content.ToString()
            Dim daybookType As String = "BANK"
            ' The type's text sets the target, for example "CASH RECEIPT" gives CASH and "JOURNAL
            ' ENTRY" gives ADJUSTMENT. Anything else gives BANK.
            If typeStr.Contains("CASH") Then daybookType = "CASH"
            If typeStr.Contains("JOURNAL") Then daybookType = "ADJUSTMENT"
            
            Dim view As DataView = TryCast(Me.cmbDaybook.ItemsSource, DataView)
            If view IsNot Nothing Then
                ' The first matching row in view order wins. For journals, this is either an
                ' ADJUSTMENT row (case-insensitive) or a row typed exactly "MAIN", whichever comes
                ' first. If no row matches, the current selection stays as it is.
                For Each drv As DataRowView In view
                    Dim dbType As String = Convert.ToString(drv("DaybookType"))
                    ' Match exactly CASH or BANK if present
                    If dbType.Equals(daybookType, StringComparison.OrdinalIgnoreCase) Then
                        Me.cmbDaybook.SelectedValue = drv("DaybookId")
                        Return
                    ElseIf daybookType = "ADJUSTMENT" AndAlso dbType = "MAIN" Then
                        ' Default main daybook for standard Journal Adjustment postings
                        Me.cmbDaybook.SelectedValue = drv("DaybookId")
                        Return
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Generates the next voucher number for the selected voucher type and the current year.
    ''' </summary>
    Private Sub GenerateVoucherNo()
        Try
            Dim selected As ComboBoxItem = TryCast(cmbVoucherType.SelectedItem, ComboBoxItem)
            If selected Is Nothing Then Return

            Dim selVoucher As String = selected.Content.ToString()
            Dim prefix As String = "BP"
            ' Only these exact captions are matched. Any other caption keeps the "BP" default.
            Select Case selVoucher
                Case "BANK PAYMENT" : prefix = "BP"
                Case "BANK RECEIPT" : prefix = "BR"
                Case "CASH PAYMENT" : prefix = "CP"
                Case "CASH RECEIPT" : prefix = "CR"
                Case "JOURNAL ENTRY" : prefix = "JV"
            End Select

            Dim currentYear As String = DateTime.Today.Year.ToString()
            Dim paramDict As New System.Collections.Generic.Dictionary(Of String, Object) From {
                {"Prefix", prefix},
                {"Year", currentYear}
            }
            ' The next number comes from the database, keyed by prefix and the current calendar
            ' year. The voucher date chosen on screen is not used here.
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteAccVouchers("GET_NEXT_VOUCHER_NO", paramDict)
            
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("NextVoucherNo")) Then
                txtVoucherNo.Text = dt.Rows(0)("NextVoucherNo").ToString()
            Else
                ' Basic fallback calculation
                txtVoucherNo.Text = String.Format("{0}-{1}-0001", prefix, currentYear)
            End If
        Catch ex As Exception
            ' If the lookup throws, a number built from the current timestamp still fills the box,
            ' so saving is not blocked.
            txtVoucherNo.Text = String.Format("VOUCH-{0:yyyyMMddHHmmss}", DateTime.Now)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the input and saves the manual voucher as a double-entry Dr/Cr posting.
    ''' </summary>
    Private Sub Save_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Field validations
        Dim voucherNo As String = txtVoucherNo.Text.Trim()
        If String.IsNullOrWhiteSpace(voucherNo) Then
            MessageBox.Show("Please enter a valid Voucher Number.", "Validation Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If Me.cmbDaybook.SelectedValue Is Nothing Then
            MessageBox.Show("Please select a target Daybook.", "Validation Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If Me.cmbPrimaryLedger.SelectedValue Is Nothing Then
            MessageBox.Show("Please select a Party / Ledger Account.", "Validation Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim amt As Decimal = 0D
        ' Zero, negative and unparsable amounts are rejected, so every posted line carries a
        ' positive amount.
        If Not Decimal.TryParse(txtAmount.Text.Trim(), amt) OrElse amt <= 0D Then
            MessageBox.Show("Please enter a valid Voucher Amount greater than 0.", "Validation Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim selType As ComboBoxItem = TryCast(Me.cmbVoucherType.SelectedItem, ComboBoxItem)
        ' With no selected item, the voucher is treated as a bank payment, and both the mapping
        ' and the Dr/Cr choice below follow that.
        Dim voucherTypeStr As String = If(selType IsNot Nothing, selType.Content.ToString(), "BANK PAYMENT")
        
        ' DB compatibility mapping
        Dim voucherTypeDb As String = "PAYMENT"
        ' The stored type keeps only the direction. For example, CASH RECEIPT and BANK RECEIPT are
        ' both stored as RECEIPT, and JOURNAL ENTRY as JOURNAL.
        If voucherTypeStr.Contains("RECEIPT") Then voucherTypeDb = "RECEIPT"
        If voucherTypeStr.Contains("JOURNAL") Then voucherTypeDb = "JOURNAL"
        
        Dim daybookId As Integer = Convert.ToInt32(Me.cmbDaybook.SelectedValue)
        Dim primaryLedgerCode As String = Convert.ToString(Me.cmbPrimaryLedger.SelectedValue)
        Dim voucherDate As DateTime = Me.dpVoucherDate.SelectedDate.GetValueOrDefault(DateTime.Today)
        Dim refDate As DateTime = Me.dpRefDate.SelectedDate.GetValueOrDefault(DateTime.Today)
        Dim refNo As String = txtRefNo.Text.Trim().ToUpperInvariant()
        Dim narration As String = txtNarration.Text.Trim().ToUpperInvariant()
        
        If String.IsNullOrWhiteSpace(narration) Then
            ' With no narration and no reference, this gives "CASH RECEIPT - REF: " for a cash
            ' receipt.
            narration = String.Format("{0} - REF: {1}", voucherTypeStr, refNo).ToUpperInvariant()
        End If

        ' Locate the Daybook's Linked Accounting Code (e.g. contra cash or bank code) for automatic contra balancing
        Dim daybookLinkedAcCode As String = GetDaybookLinkedAcCode(daybookId)
        
        Dim drAc As String = ""
        Dim crAc As String = ""
        
        ' Determine double-entry mapping configurations based on flow direction
        If voucherTypeStr = "BANK PAYMENT" OrElse voucherTypeStr = "CASH PAYMENT" Then
            ' Money going OUT: Debit the Party's Ledger, Credit the Daybook's Account (Bank/Cash)
            drAc = primaryLedgerCode
            crAc = daybookLinkedAcCode
        ElseIf voucherTypeStr = "BANK RECEIPT" OrElse voucherTypeStr = "CASH RECEIPT" Then
            ' Money coming IN: Debit the Daybook's Account (Bank/Cash), Credit the Party's Ledger
            drAc = daybookLinkedAcCode
            crAc = primaryLedgerCode
        Else
            ' Journals: Primary ledger is debited, daybook account credited (default standard base)
            drAc = primaryLedgerCode
            crAc = daybookLinkedAcCode
        End If

        Try
            ' The two detail lines carry the same amount on opposite sides, so debits equal
            ' credits. For example, a CASH PAYMENT of 500 gives the party Dr 500 and the daybook's
            ' account Cr 500. Dates are sent as yyyy-MM-dd text.
            Dim paramDict As New System.Collections.Generic.Dictionary(Of String, Object) From {
                {"DaybookId", daybookId},
                {"VoucherNo", voucherNo},
                {"VoucherType", voucherTypeDb},
                {"VoucherDate", voucherDate.ToString("yyyy-MM-dd")},
                {"RefNo", refNo},
                {"RefDate", refDate.ToString("yyyy-MM-dd")},
                {"Narration", narration},
                {"Amount", amt},
                {"Details", New Object() {
                    New System.Collections.Generic.Dictionary(Of String, Object) From {
                        {"AcCode", drAc},
                        {"DrAmount", amt},
                        {"CrAmount", 0D},
                        {"Narration", narration}
                    },
                    New System.Collections.Generic.Dictionary(Of String, Object) From {
                        {"AcCode", crAc},
                        {"DrAmount", 0D},
                        {"CrAmount", amt},
                        {"Narration", narration}
                    }
                }}
            }
            ' The returned table is not inspected. Only an exception counts as failure, and in
            ' that case the window stays open so the user can retry.
            GarsaVia.DBHelper.ExecuteAccVouchers("SAVE_VOUCHER", paramDict)
            MessageBox.Show(String.Format("Manual Voucher '{0}' for ₹{1:N2} posted successfully!", voucherNo, amt), "Voucher Posted", MessageBoxButton.OK, MessageBoxImage.Information)
            ' A True result lets the caller know a voucher was actually posted.
            Me.DialogResult = True
            Me.Close()
        Catch exc As Exception
            MessageBox.Show("Error saving manual voucher entry: " & exc.Message, "Database Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Retrieves the accounting code linked to the daybook for the contra side of the entry
    ''' </summary>
    Private Function GetDaybookLinkedAcCode(ByVal daybookId As Integer) As String
        Try
            Dim view As DataView = TryCast(Me.cmbDaybook.ItemsSource, DataView)
            If view IsNot Nothing Then
                For Each drv As DataRowView In view
                    ' Convert.ToInt32 throws on a DBNull id. The Catch below then turns that into
                    ' the fixed fallback code.
                    If Convert.ToInt32(drv("DaybookId")) = daybookId Then
                        Dim linkedAc As String = Convert.ToString(drv("LinkedAcCode"))
                        If Not String.IsNullOrWhiteSpace(linkedAc) Then
                            Return linkedAc
                        End If
                    End If
                Next
            End If
            ' The fixed code is returned when the id is not in the view or its LinkedAcCode is
            ' blank, so the contra line never gets an empty account.
            Return "C1001"
        Catch
            Return "C1001"
        End Try
    End Function
End Class

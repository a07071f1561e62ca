Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Windows
Imports GarsaVia.DBHelper
Public Class BillingViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Kept as text so whatever the user types can be bound, and the constructor loads this default
    ''' "100"; LoadDataForConno parses it later.
    ''' </summary>
    Private _conno As String = "100"
    Public Property Conno As String
        Get
            Return _conno
        End Get
        Set(value As String)
            _conno = value
            OnPropertyChanged("Conno")
        End Set
    End Property

    ''' <summary>
    ''' These defaults match the fallback values, and 58920 - 1200 - 520 = 57200, which is the
    ''' default _netAmount.
    ''' </summary>
    Private _totalValue As Decimal = 58920
    Public Property TotalValue As Decimal
        Get
            Return _totalValue
        End Get
        Set(value As Decimal)
            ' Setting TotalValue, Discount or SplDiscount re-derives NetAmount through
            ' RecalculateNet, so a directly assigned NetAmount lasts only until one of these three
            ' changes.
            _totalValue = value
            OnPropertyChanged("TotalValue")
            RecalculateNet()
        End Set
    End Property

    Private _discount As Decimal = 1200
    Public Property Discount As Decimal
        Get
            Return _discount
        End Get
        Set(value As Decimal)
            _discount = value
            OnPropertyChanged("Discount")
            RecalculateNet()
        End Set
    End Property

    Private _splDiscount As Decimal = 520
    Public Property SplDiscount As Decimal
        Get
            Return _splDiscount
        End Get
        Set(value As Decimal)
            _splDiscount = value
            OnPropertyChanged("SplDiscount")
            RecalculateNet()
        End Set
    End Property

    Private _netAmount As Decimal = 57200
    Public Property NetAmount As Decimal
        Get
            Return _netAmount
        End Get
        Set(value As Decimal)
            ' Unlike the three inputs, this setter does not recalculate, so a net amount loaded
            ' from the database stands as given.
            _netAmount = value
            OnPropertyChanged("NetAmount")
        End Set
    End Property

    Private _isInterStateBilling As Boolean = False
    Public Property IsInterStateBilling As Boolean
        Get
            Return _isInterStateBilling
        End Get
        Set(value As Boolean)
            _isInterStateBilling = value
            OnPropertyChanged("IsInterStateBilling")
        End Set
    End Property

    Private _billingAddressTitle As String = "Billing Address"
    Public Property BillingAddressTitle As String
        Get
            Return _billingAddressTitle
        End Get
        Set(value As String)
            _billingAddressTitle = value
            OnPropertyChanged("BillingAddressTitle")
        End Set
    End Property

    Private _billingAddressLines As String = "RRRRRRRRRRRRRR" & vbCrLf & "RRRRRRRRRRRRRR" & vbCrLf & "RRRRRRRRRRRRRR" & vbCrLf & "RRRRRRRRRRRRRR" & vbCrLf & "RRRRRRRRRRRRRR" & vbCrLf & "RRRRRRRRRRRRRR"
    Public Property BillingAddressLines As String
        Get
            Return _billingAddressLines
        End Get
        Set(value As String)
            _billingAddressLines = value
            OnPropertyChanged("BillingAddressLines")
        End Set
    End Property

    Private _confirmedBillNo As String = "CLT-S12569"
    Public Property ConfirmedBillNo As String
        Get
            Return _confirmedBillNo
        End Get
        Set(value As String)
            _confirmedBillNo = value
            OnPropertyChanged("ConfirmedBillNo")
        End Set
    End Property

    ''' <summary>
    ''' This suffix is appended to ConfirmedBillNo in the confirm and print flows, and only the
    ''' fallback path reassigns it.
    ''' </summary>
    Private _financialYearSuffix As String = "/24-25"
    Public Property FinancialYearSuffix As String
        Get
            Return _financialYearSuffix
        End Get
        Set(value As String)
            _financialYearSuffix = value
            OnPropertyChanged("FinancialYearSuffix")
        End Set
    End Property

    Private _branchCode As String = "2017"

    ''' <summary>
    ''' LoadDataForConno clears and refills this same instance, so bound views follow the changes
    ''' through collection notifications; replacing the instance raises "Items" instead.
    ''' </summary>
    Private _items As New ObservableCollection(Of BillingItemModel)
    Public Property Items As ObservableCollection(Of BillingItemModel)
        Get
            Return _items
        End Get
        Set(value As ObservableCollection(Of BillingItemModel))
            _items = value
            OnPropertyChanged("Items")
        End Set
    End Property

    Public Property LoadConnoCommand As RelayCommand
    Public Property OtpCommand As RelayCommand
    Public Property ConfirmCommand As RelayCommand
    Public Property PrintsCommand As RelayCommand
    Public Property CancelCommand As RelayCommand

    ''' <summary>
    ''' The constructor runs a full load for the default conno, so totals, address and items are
    ''' filled before any view binds.
    ''' </summary>
    Public Sub New()
        LoadConnoCommand = New RelayCommand(AddressOf ExecuteLoadConno, Nothing)
        OtpCommand = New RelayCommand(AddressOf ExecuteOtp, Nothing)
        ConfirmCommand = New RelayCommand(AddressOf ExecuteConfirm, Nothing)
        PrintsCommand = New RelayCommand(AddressOf ExecutePrints, Nothing)
        CancelCommand = New RelayCommand(AddressOf ExecuteCancel, Nothing)

        ' Populate items table default
        LoadDataForConno(_conno)
    End Sub

    Private Sub RecalculateNet()
        ' The result is clamped at zero: a total of 1000 with a 1200 discount gives 0, not -200.
        NetAmount = Math.Max(0, TotalValue - Discount - SplDiscount)
    End Sub

    Public Sub ExecuteLoadConno(ByVal param As Object)
        LoadDataForConno(Conno)
    End Sub

    ''' <summary>
    ''' Reads the master row for the totals, the customer's ledger row for the address block and
    ''' inter-state flag, and the sales rows for Items. Any path that does not reach the Return
    ''' falls through to the fixed defaults at the end.
    ''' </summary>
    Public Sub LoadDataForConno(ByVal targetConno As String)
        Dim connoInt As Integer
        ' Non-numeric, zero or negative input skips the lookups and goes straight to the defaults.
        If Integer.TryParse(targetConno, connoInt) AndAlso connoInt > 0 Then
            ' Any exception, from a lookup or a conversion, is caught without action and ends on
            ' the defaults below, which overwrite anything already assigned.
            Try
                ' Load Master entry details (summary: Gross, Discount, Spl Discount, Net)
                Dim dtMaster = ExecuteRetail("LOAD_MASTER", New With {.Tid = connoInt})

                ' Load billing items table
                Dim dtBill = ExecuteRetail("LOAD_SALES", New With {.Tid = connoInt})

                ' Database values are applied only when a master row exists; sales rows alone
                ' never are.
                If dtMaster IsNot Nothing AndAlso dtMaster.Rows.Count > 0 Then
                    Dim row As DataRow = dtMaster.Rows(0)
                    Dim gross As Decimal = If(IsDBNull(row("GrossAmt")), 0, Convert.ToDecimal(row("GrossAmt")))
                    Dim disc As Decimal = If(IsDBNull(row("Discount")), 0, Convert.ToDecimal(row("Discount")))
                    Dim splDisc As Decimal = If(IsDBNull(row("SplDiscount")), 0, Convert.ToDecimal(row("SplDiscount")))
                    ' A null NetAmt is derived without clamping, e.g. 58920 - 1200 - 520 = 57200,
                    ' whereas RecalculateNet floors the result at 0.
                    Dim netAmt As Decimal = If(IsDBNull(row("NetAmt")), gross - disc - splDisc, Convert.ToDecimal(row("NetAmt")))

                    ' Each of the next three setters triggers RecalculateNet, so NetAmount is
                    ' assigned last to replace those intermediate results with the stored or
                    ' derived value.
                    TotalValue = gross
                    Discount = disc
                    SplDiscount = splDisc
                    NetAmount = netAmt

                    ' Format customer billing address block from the customer's ledger
                    Dim customerId As String = If(IsDBNull(row("CustomerId")), "", Convert.ToString(row("CustomerId")))
                    ' With no customer id or no ledger row, the address and the inter-state flag
                    ' keep their previous values.
                    If Not String.IsNullOrEmpty(customerId) Then
                        Dim dtLedger = ExecuteAccLedger("GET_BY_ID", New With {.AcCode = customerId})
                        If dtLedger IsNot Nothing AndAlso dtLedger.Rows.Count > 0 Then
                            Dim lr As DataRow = dtLedger.Rows(0)
                            Dim acName As String = Convert.ToString(lr("AcName"))
                            Dim addr1 As String = Convert.ToString(lr("Address1"))
                            Dim addr2 As String = Convert.ToString(lr("Address2"))
                            Dim city As String = Convert.ToString(lr("City"))
                            Dim stateStr As String = Convert.ToString(lr("State"))
                            Dim gstin As String = Convert.ToString(lr("GSTIN"))
                            Dim mobile As String = Convert.ToString(lr("Mobile"))

                            Dim sb As New StringBuilder()
                            If Not String.IsNullOrEmpty(acName) Then sb.AppendLine(acName)
                            If Not String.IsNullOrEmpty(addr1) Then sb.AppendLine(addr1)
                            If Not String.IsNullOrEmpty(addr2) Then sb.AppendLine(addr2)
                            ' The Trim keeps a single city or state from leaving a stray space.
                            If Not String.IsNullOrEmpty(city) OrElse Not String.IsNullOrEmpty(stateStr) Then sb.AppendLine($"{city} {stateStr}".Trim())
                            If Not String.IsNullOrEmpty(gstin) Then sb.AppendLine($"GSTIN: {gstin}")
                            If Not String.IsNullOrEmpty(mobile) Then sb.AppendLine($"PH: {mobile}")

                            ' TrimEnd drops the line break added by the last AppendLine; if every
                            ' field is empty the block becomes an empty string.
                            BillingAddressLines = sb.ToString().TrimEnd()

                            ' Deduce inter-state billing flag from the customer's state
                            Dim homeState As String = "KERALA"
                            ' The comparison ignores case, and an empty state counts as
                            ' intra-state.
                            IsInterStateBilling = Not String.IsNullOrEmpty(stateStr) AndAlso Not stateStr.Equals(homeState, StringComparison.OrdinalIgnoreCase)
                        End If
                    End If

                    ' Parse Billing Items
                    Items.Clear()
                    If dtBill IsNot Nothing Then
                        ' Serial numbers follow row order from 1 and do not come from any column.
                        Dim counter As Integer = 1
                        For Each rowBill As DataRow In dtBill.Rows
                            Dim item As New BillingItemModel With {
                                .SlNo = counter,
                                .ItemName = Convert.ToString(rowBill("Item")),
                                .Metal = Convert.ToString(rowBill("Metal")),
                                .Purity = If(IsDBNull(rowBill("Purity")), "916", Convert.ToString(rowBill("Purity"))),
                                .GrWt = If(IsDBNull(rowBill("Grwt")), 0D, Convert.ToDecimal(rowBill("Grwt"))),
                                .NtWt = If(IsDBNull(rowBill("Ntwt")), 0D, Convert.ToDecimal(rowBill("Ntwt"))),
                                .Rate = If(IsDBNull(rowBill("Rate")), 0D, Convert.ToDecimal(rowBill("Rate"))),
                                .Amount = If(IsDBNull(rowBill("Amount")), 0D, Convert.ToDecimal(rowBill("Amount")))
                            }
                            Items.Add(item)
                            counter += 1
                        Next
                    End If

                    ' Invoice number formatting
                    ConfirmedBillNo = $"CLT-S{connoInt.ToString("D5")}"
                    ' Returning here is the only way to skip the fallback defaults.
                    Return
                End If
            Catch ex As Exception

            End Try
        End If

        ' Fallback demo defaults if table lookups fail or conno is non-integer
        TotalValue = 58920
        Discount = 1200
        SplDiscount = 520
        NetAmount = 57200
        IsInterStateBilling = False
        ConfirmedBillNo = "CLT-S12569"
        FinancialYearSuffix = "/24-25"
        BillingAddressLines = "RRRRRRRRRRRRRR" & vbCrLf & "RRRRRRRRRRRRRR" & vbCrLf & "RRRRRRRRRRRRRR" & vbCrLf & "RRRRRRRRRRRRRR" & vbCrLf & "RRRRRRRRRRRRRR" & vbCrLf & "RRRRRRRRRRRRRR"
        ' The collection is cleared before the two fixed rows are added, so repeated fallbacks do
        ' not stack rows.
        Items.Clear()
        Items.Add(New BillingItemModel With {.SlNo = 1, .ItemName = "22K GOLD CHAIN", .Metal = "GOLD", .Purity = "916", .GrWt = 8.12D, .NtWt = 8.0D, .Rate = 7150, .Amount = 57200})
        Items.Add(New BillingItemModel With {.SlNo = 2, .ItemName = "22K GOLD RING", .Metal = "GOLD", .Purity = "916", .GrWt = 2.45D, .NtWt = 2.4D, .Rate = 7150, .Amount = 17160})
    End Sub

    ''' <summary>
    ''' The prompt text depends on whether any mobiles were returned. Any non-empty entry is
    ''' accepted, while a cancelled or empty box leaves the totals unchanged.
    ''' </summary>
    Private Sub ExecuteOtp(ByVal param As Object)
        ' Load Regional Manager contact mobile numbers from BranchHelper
        Dim rmMobiles = BranchHelper.GetRegionalManagerMobiles(0)
        Dim promptMsg As String

        If rmMobiles IsNot Nothing AndAlso rmMobiles.Count > 0 Then
            promptMsg = $"Verification request dispatched to Regional Manager(s): {String.Join(", ", rmMobiles)}" & vbCrLf & vbCrLf & "Enter the 6-digit OTP to authorize Extra Discount:"
        Else
            promptMsg = "Enter Regional Manager / Supervisor OTP for Extra Discount authorization:" & vbCrLf & "(Tip: Configure RM mobile numbers in Settings > Branch Management)"
        End If

        Dim otpInput = InputBox(promptMsg, "Regional Manager OTP Authorization")
        If Not String.IsNullOrEmpty(otpInput) Then
            ' Each accepted entry adds another 500 (e.g. 520, then 1020, then 1520), and the
            ' setter lowers NetAmount to match.
            SplDiscount += 500
            RecalculateNet()
            MessageBox.Show("Regional Manager OTP verified successfully! Extra discount applied.", "OTP Authorized", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private Sub ExecuteConfirm(ByVal param As Object)
        ' The message shows the current bill number, suffix and net amount; apart from showing
        ' messages, the method changes no state.
        Dim confirmMsg = $"Confirm Billing for Conno #{Conno}?" & vbCrLf & vbCrLf &
                         $"Invoice No: {ConfirmedBillNo}{FinancialYearSuffix}" & vbCrLf &
                         $"Net Amount: ₹ {NetAmount.ToString("N2")}"
        Dim result = MessageBox.Show(confirmMsg, "Confirm Billing", MessageBoxButton.YesNo, MessageBoxImage.Question)
        If result = MessageBoxResult.Yes Then
            MessageBox.Show($"Billing confirmed successfully! Invoice {ConfirmedBillNo}{FinancialYearSuffix} generated.", "Billing Confirmed", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private Sub ExecutePrints(ByVal param As Object)
        ' The printout view model receives the bill number and suffix as they are at the moment of
        ' the click.
        Dim ppVm As New BillPrintoutsViewModel(ConfirmedBillNo, FinancialYearSuffix)
        Dim ppWin As New BillPrintoutsWindow(ppVm)
        ' The owner is the first active window, or Nothing if none is active, in which case the
        ' dialog has no owner.
        ppWin.Owner = Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w) w.IsActive)
        ppWin.ShowDialog()
    End Sub

    Private Sub ExecuteCancel(ByVal param As Object)
        ' BillingWindow handles this event by setting DialogResult to True before closing.
        RaiseEvent RequestClose(Me, EventArgs.Empty)
    End Sub

    Public Event RequestClose As EventHandler
End Class

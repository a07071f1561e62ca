' Code-behind for a WPF screen that takes scheme payments for new joins and for existing schemes,
' driven almost entirely from the keyboard. Focus moves one way via view-model events that the
' control subscribes to whenever its DataContext changes, each queued on the Dispatcher. It moves
' the other way through PreviewKeyDown handlers that chain Enter forward and Escape back through
' the new-join fields and the existing-scheme fields. Before the view model validates or executes,
' each handler pushes its TextBox binding first, so it always reads what was typed. Every handler
' finds the view model by casting DataContext and does nothing with it when the cast fails.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Hosts the scheme payment form; its only link to the view model is DataContext plus the events
''' hooked in Retail_Scheme_DataContextChanged.
''' </summary>
Public Class Retail_Scheme
    Inherits UserControl

    ''' <summary>
    ''' Parameterless constructor used by XAML; it leaves DataContext empty, so UserControl_Loaded
    ''' creates a default Retail_SchemeViewModel later.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Assigning DataContext here raises DataContextChanged, which is what hooks the view model's
    ''' focus and close events; no separate subscription call is needed.
    ''' </summary>
    Public Sub New(viewModel As Retail_SchemeViewModel)
        MyBase.New()
        InitializeComponent()
        Me.DataContext = viewModel
    End Sub

    Private Sub Retail_Scheme_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Unsubscribe from old ViewModel
        Dim oldVm = TryCast(e.OldValue, Retail_SchemeViewModel)
        ' Detaching from the replaced view model keeps its focus requests from moving the cursor
        ' on this control after a new one is assigned.
        If oldVm IsNot Nothing Then
            RemoveHandler oldVm.RequestClose, AddressOf OnRequestClose
            RemoveHandler oldVm.FocusName, AddressOf OnFocusName
            RemoveHandler oldVm.FocusMobile, AddressOf OnFocusMobile
            RemoveHandler oldVm.FocusAmount, AddressOf OnFocusAmount
            RemoveHandler oldVm.FocusScan, AddressOf OnFocusScan
            RemoveHandler oldVm.FocusExistingEmi, AddressOf OnFocusExistingEmi
            RemoveHandler oldVm.FocusNewPaymentDetails, AddressOf OnFocusNewPaymentDetails
            RemoveHandler oldVm.FocusExistingPaymentDetails, AddressOf OnFocusExistingPaymentDetails
            RemoveHandler oldVm.FocusEditTrialId, AddressOf OnFocusEditTrialId
        End If

        ' Subscribe to new ViewModel
        Dim newVm = TryCast(e.NewValue, Retail_SchemeViewModel)
        ' Only a Retail_SchemeViewModel gets handlers; a Nothing or other DataContext leaves the
        ' control with no focus or close events at all.
        If newVm IsNot Nothing Then
            AddHandler newVm.RequestClose, AddressOf OnRequestClose
            AddHandler newVm.FocusName, AddressOf OnFocusName
            AddHandler newVm.FocusMobile, AddressOf OnFocusMobile
            AddHandler newVm.FocusAmount, AddressOf OnFocusAmount
            AddHandler newVm.FocusScan, AddressOf OnFocusScan
            AddHandler newVm.FocusExistingEmi, AddressOf OnFocusExistingEmi
            AddHandler newVm.FocusNewPaymentDetails, AddressOf OnFocusNewPaymentDetails
            AddHandler newVm.FocusExistingPaymentDetails, AddressOf OnFocusExistingPaymentDetails
            AddHandler newVm.FocusEditTrialId, AddressOf OnFocusEditTrialId
        End If
    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Fallback view model for the parameterless path; assigning it fires DataContextChanged,
        ' so its events are hooked before the scan box is focused below.
        If Me.DataContext Is Nothing Then
            Me.DataContext = New Retail_SchemeViewModel()
        End If

        ' Focus the scan input when screen loads
        If Me.IsVisible Then
            ' Loaded can run while the control is hidden, so the scan box is focused only when it
            ' is actually shown.
            FocusScanInput()
        End If
    End Sub

    ''' <summary>
    ''' Runs on every visibility flip: showing refocuses the scan box, hiding closes the customer
    ''' suggestion popup so it doesn't stay floating over another screen.
    ''' </summary>
    Private Sub UserControl_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' Focus scan input when screen becomes visible (user switches back to it)
        If Me.IsVisible Then
            FocusScanInput()
        Else
            ' Close customer popup when hidden
            Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
            If vm IsNot Nothing Then
                vm.IsCustomerPopupOpen = False
            End If
        End If
    End Sub

    Private Sub FocusScanInput()
        ' Use Dispatcher to ensure focus happens after UI is fully rendered
        Me.Dispatcher.BeginInvoke(New Action(Sub()
            If Me.IsVisible AndAlso txtScanHere IsNot Nothing Then
                txtScanHere.Focus()
                txtScanHere.SelectAll()
            End If
        End Sub), System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    Private Sub OnRequestClose(sender As Object, e As EventArgs)
        ' GetWindow gives Nothing when the control isn't in a window, and TypeOf on Nothing is
        ' False, so the close request is ignored unless the host is a SchemePaymentWindow.
        Dim parentWindow As Window = Window.GetWindow(Me)

        If TypeOf parentWindow Is SchemePaymentWindow Then
            ' DialogResult True is what a ShowDialog caller receives; WPF only allows setting it
            ' on a window opened with ShowDialog.
            parentWindow.DialogResult = True
            parentWindow.Close()
        End If
    End Sub

    ''' <summary>
    ''' The Close button defers to the view model's cancel logic; only when there is no view model
    ''' does it close the host window directly.
    ''' </summary>
    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
        If vm IsNot Nothing Then
            vm.ExecuteCancel(Nothing)
        Else
            OnRequestClose(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Raised by the view model; the focus change is queued at Input priority so it lands after
    ''' whatever binding update triggered the request.
    ''' </summary>
    Private Sub OnFocusName(sender As Object, e As EventArgs)
        Me.Dispatcher.BeginInvoke(New Action(Sub()
            txtNewName.Focus()
            txtNewName.SelectAll()
        End Sub), System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    Private Sub OnFocusMobile(sender As Object, e As EventArgs)
        Me.Dispatcher.BeginInvoke(New Action(Sub()
            txtNewMobile.Focus()
            txtNewMobile.SelectAll()
        End Sub), System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    Private Sub OnFocusAmount(sender As Object, e As EventArgs)
        Me.Dispatcher.BeginInvoke(New Action(Sub()
            txtNewAmount.Focus()
            txtNewAmount.SelectAll()
        End Sub), System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    Private Sub OnFocusScan(sender As Object, e As EventArgs)
        Me.Dispatcher.BeginInvoke(New Action(Sub()
            txtScanHere.Focus()
            txtScanHere.SelectAll()
        End Sub), System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' Enter triggers a scan and Escape cancels, mirroring Close_Click; marking both handled stops
    ''' the TextBox from treating the keys itself.
    ''' </summary>
    Private Sub txtScanHere_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
            If vm IsNot Nothing Then
                vm.ExecuteScan(Nothing)
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
            If vm IsNot Nothing Then
                vm.ExecuteCancel(Nothing)
            Else
                OnRequestClose(Me, EventArgs.Empty)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the key was consumed by the customer suggestion popup. It acts only when
    ''' the popup is open with at least one match, so callers fall through to their own Enter/Escape
    ''' handling otherwise.
    ''' </summary>
    Private Function HandleCustomerPopupNavigation(vm As Retail_SchemeViewModel, e As KeyEventArgs) As Boolean
        If vm Is Nothing OrElse Not vm.IsCustomerPopupOpen OrElse vm.MatchingCustomers Is Nothing OrElse vm.MatchingCustomers.Count = 0 Then
            Return False
        End If
        ' Down wraps around: with 3 matches and the third selected, idx 2 is not below 2, so
        ' selection returns to index 0. An unselected or missing item gives IndexOf -1, so Down
        ' picks index 0.
        If e.Key = Key.Down Then
            e.Handled = True
            Dim idx = vm.MatchingCustomers.IndexOf(vm.SelectedMatchingCustomer)
            If idx < vm.MatchingCustomers.Count - 1 Then
                vm.SelectedMatchingCustomer = vm.MatchingCustomers(idx + 1)
            Else
                vm.SelectedMatchingCustomer = vm.MatchingCustomers(0)
            End If

            ' Keeps the highlighted customer in view when the list is longer than the popup.
            If vm.SelectedMatchingCustomer IsNot Nothing Then lstMatchingCustomers.ScrollIntoView(vm.SelectedMatchingCustomer)
            Return True
        ElseIf e.Key = Key.Up Then
            e.Handled = True
            Dim idx = vm.MatchingCustomers.IndexOf(vm.SelectedMatchingCustomer)
            If idx > 0 Then
                vm.SelectedMatchingCustomer = vm.MatchingCustomers(idx - 1)
            Else
                vm.SelectedMatchingCustomer = vm.MatchingCustomers(vm.MatchingCustomers.Count - 1)
            End If

            If vm.SelectedMatchingCustomer IsNot Nothing Then lstMatchingCustomers.ScrollIntoView(vm.SelectedMatchingCustomer)
            Return True
        ElseIf e.Key = Key.Enter Then
            e.Handled = True
            ' Enter confirms whatever is highlighted, passing it as-is to the view model's select
            ' command.
            vm.ExecuteSelectCustomer(vm.SelectedMatchingCustomer)
            Return True
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            ' Escape drops the suggestions so the typed name or mobile can be kept as a fresh
            ' customer entry.
            vm.DismissCustomerPopupForFreshEntry()
            Return True
        End If
        ' Keys other than the four arrows and confirm/cancel keys are not consumed, so normal
        ' typing reaches the text box.
        Return False
    End Function

    Private Sub txtNewName_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
        ' Popup navigation takes priority; the field's own Enter/Escape below only applies when
        ' the popup didn't consume the key.
        If HandleCustomerPopupNavigation(vm, e) Then Return

        If e.Key = Key.Enter Then
            e.Handled = True
            txtNewMobile.Focus()
            txtNewMobile.SelectAll()
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            If vm IsNot Nothing Then vm.IsCustomerPopupOpen = False
            ' Escape from the name field closes the popup and returns the operator to the scan
            ' box, the start of the chain.
            txtScanHere.Focus() : txtScanHere.SelectAll()
        End If
    End Sub

    Private Sub txtNewMobile_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
        If HandleCustomerPopupNavigation(vm, e) Then Return

        If e.Key = Key.Enter Then
            e.Handled = True
            ' The scheme combo is the next stop after mobile; if it isn't present, focus skips
            ' straight to the amount.
            If cmbNewScheme IsNot Nothing Then
                cmbNewScheme.Focus()
            Else
                txtNewAmount.Focus()
                txtNewAmount.SelectAll()
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            ' Escape steps back one field, closing the popup first so it doesn't reopen over the
            ' name box.
            If vm IsNot Nothing Then vm.IsCustomerPopupOpen = False
            txtNewName.Focus() : txtNewName.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Mouse selection happens on button up, after the ListBox has already updated SelectedItem
    ''' from the click.
    ''' </summary>
    Private Sub lstMatchingCustomers_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
        If vm IsNot Nothing AndAlso lstMatchingCustomers.SelectedItem IsNot Nothing Then
            vm.ExecuteSelectCustomer(lstMatchingCustomers.SelectedItem)
        End If
    End Sub

    ''' <summary>
    ''' Handles keys when the list itself has focus; Escape dismisses the suggestions and puts the
    ''' operator back on the mobile field.
    ''' </summary>
    Private Sub lstMatchingCustomers_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
        If vm IsNot Nothing Then
            If e.Key = Key.Enter Then
                e.Handled = True
                vm.ExecuteSelectCustomer(lstMatchingCustomers.SelectedItem)
            ElseIf e.Key = Key.Escape Then
                e.Handled = True
                vm.DismissCustomerPopupForFreshEntry()
                txtNewMobile.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The scheme combo is a pass-through step: Enter goes on to amount, Escape back to mobile.
    ''' </summary>
    Private Sub cmbNewScheme_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            If txtNewAmount IsNot Nothing Then
                txtNewAmount.Focus()
                txtNewAmount.SelectAll()
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            If txtNewMobile IsNot Nothing Then
                txtNewMobile.Focus()
                txtNewMobile.SelectAll()
            End If
        End If
    End Sub

    Private Sub txtNewAmount_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            ' TextBox Text bindings update on lost focus by default, and Enter doesn't leave the
            ' box, so the value is pushed now or ValidateNewAmount would see the previous text.
            Dim bindingExpr = txtNewAmount.GetBindingExpression(TextBox.TextProperty)
            If bindingExpr IsNot Nothing Then bindingExpr.UpdateSource()

            Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
            If vm IsNot Nothing Then
                ' Validation returns a pair: Item1 is the pass flag, Item2 the message. A failure
                ' shows the message, reselects the amount and stops the chain here.
                Dim validation = vm.ValidateNewAmount()
                If Not validation.Item1 Then
                    MessageBox.Show(validation.Item2, "Invalid EMI Amount", MessageBoxButton.OK, MessageBoxImage.Warning)
                    txtNewAmount.Focus()
                    txtNewAmount.SelectAll()
                    Return
                End If
            End If

            ' Installments is the next field, with pay mode as the fallback when that combo isn't
            ' present.
            If cmbNewInstallments IsNot Nothing Then
                cmbNewInstallments.Focus()
            ElseIf cmbNewPayMode IsNot Nothing Then
                cmbNewPayMode.Focus()
            End If
        ElseIf e.Key = Key.Escape Then
            ' Escape steps back to the scheme combo.
            e.Handled = True
            If cmbNewScheme IsNot Nothing Then
                cmbNewScheme.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pushes the amount whenever focus leaves by mouse or Tab, so the view model stays current
    ''' even when Enter was never pressed.
    ''' </summary>
    Private Sub txtNewAmount_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim bindingExpr = txtNewAmount.GetBindingExpression(TextBox.TextProperty)
        If bindingExpr IsNot Nothing Then bindingExpr.UpdateSource()
    End Sub

    Private Sub cmbNewInstallments_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
            If vm IsNot Nothing Then
                ' Installments are checked on Enter before moving on; an invalid choice keeps
                ' focus on the combo.
                Dim validation = vm.ValidateNewInstallments()
                If Not validation.Item1 Then
                    MessageBox.Show(validation.Item2, "Invalid Installments", MessageBoxButton.OK, MessageBoxImage.Warning)
                    cmbNewInstallments.Focus()
                    Return
                End If
            End If
            ' Pay mode comes next, or payment details if pay mode isn't present.
            If cmbNewPayMode IsNot Nothing Then
                cmbNewPayMode.Focus()
            ElseIf txtNewPaymentDetails IsNot Nothing Then
                txtNewPaymentDetails.Focus()
                txtNewPaymentDetails.SelectAll()
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            If txtNewAmount IsNot Nothing Then
                txtNewAmount.Focus()
                txtNewAmount.SelectAll()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pay mode is a pass-through step: Enter to payment details, Escape back to installments.
    ''' </summary>
    Private Sub cmbNewPayMode_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            If txtNewPaymentDetails IsNot Nothing Then
                txtNewPaymentDetails.Focus()
                txtNewPaymentDetails.SelectAll()
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            If cmbNewInstallments IsNot Nothing Then
                cmbNewInstallments.Focus()
            End If
        End If
    End Sub

    Private Sub txtNewPaymentDetails_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            ' Last field of the new-join chain: its text is pushed first so ExecuteAddNewJoin
            ' works with the typed details rather than the last committed value.
            Dim bindingExpr = txtNewPaymentDetails.GetBindingExpression(TextBox.TextProperty)
            If bindingExpr IsNot Nothing Then bindingExpr.UpdateSource()
            Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
            If vm IsNot Nothing Then
                vm.ExecuteAddNewJoin(Nothing)
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            If cmbNewPayMode IsNot Nothing Then
                cmbNewPayMode.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' These focus handlers check the target box for Nothing before focusing, since the view model
    ''' can request a field the layout may not contain.
    ''' </summary>
    Private Sub OnFocusNewPaymentDetails(sender As Object, e As EventArgs)
        Me.Dispatcher.BeginInvoke(New Action(Sub()
            If txtNewPaymentDetails IsNot Nothing Then
                txtNewPaymentDetails.Focus()
                txtNewPaymentDetails.SelectAll()
            End If
        End Sub), System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    Private Sub OnFocusExistingPaymentDetails(sender As Object, e As EventArgs)
        Me.Dispatcher.BeginInvoke(New Action(Sub()
            If txtExistingPaymentDetails IsNot Nothing Then
                txtExistingPaymentDetails.Focus()
                txtExistingPaymentDetails.SelectAll()
            End If
        End Sub), System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    Private Sub OnFocusExistingEmi(sender As Object, e As EventArgs)
        Me.Dispatcher.BeginInvoke(New Action(Sub()
            If txtExistingEmi IsNot Nothing Then
                txtExistingEmi.Focus()
                txtExistingEmi.SelectAll()
            End If
        End Sub), System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' The existing-scheme chain mirrors the new-join one: EMI, installments, pay mode, payment
    ''' details, with validation on EMI and installments.
    ''' </summary>
    Private Sub txtExistingEmi_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            ' Pushed before ValidateExistingEmi for the same reason as the new amount: Enter
            ' doesn't trigger the lost-focus update.
            Dim bindingExpr = txtExistingEmi.GetBindingExpression(TextBox.TextProperty)
            If bindingExpr IsNot Nothing Then bindingExpr.UpdateSource()

            Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
            If vm IsNot Nothing Then
                ' On failure the message is shown and focus stays on the EMI box, so the chain
                ' cannot advance past an invalid amount.
                Dim validation = vm.ValidateExistingEmi()
                If Not validation.Item1 Then
                    MessageBox.Show(validation.Item2, "Invalid EMI Amount", MessageBoxButton.OK, MessageBoxImage.Warning)
                    txtExistingEmi.Focus()
                    txtExistingEmi.SelectAll()
                    Return
                End If
            End If

            If cmbExistingInstallments IsNot Nothing Then
                cmbExistingInstallments.Focus()
            ElseIf cmbExistingPayMode IsNot Nothing Then
                cmbExistingPayMode.Focus()
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            ' Escape from the first existing-scheme field returns to the scan box rather than to a
            ' previous field.
            txtScanHere.Focus()
            txtScanHere.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the view model's EMI in step when the operator leaves the box without pressing Enter.
    ''' </summary>
    Private Sub txtExistingEmi_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim bindingExpr = txtExistingEmi.GetBindingExpression(TextBox.TextProperty)
        If bindingExpr IsNot Nothing Then bindingExpr.UpdateSource()
    End Sub

    Private Sub cmbExistingInstallments_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
            If vm IsNot Nothing Then
                ' A failed installments check keeps focus on this combo; otherwise Enter moves on
                ' to pay mode, or to payment details as the fallback.
                Dim validation = vm.ValidateExistingInstallments()
                If Not validation.Item1 Then
                    MessageBox.Show(validation.Item2, "Invalid Installments", MessageBoxButton.OK, MessageBoxImage.Warning)
                    cmbExistingInstallments.Focus()
                    Return
                End If
            End If
            If cmbExistingPayMode IsNot Nothing Then
                cmbExistingPayMode.Focus()
            ElseIf txtExistingPaymentDetails IsNot Nothing Then
                txtExistingPaymentDetails.Focus()
                txtExistingPaymentDetails.SelectAll()
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            txtExistingEmi.Focus()
            txtExistingEmi.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Pass-through step in the existing chain: Enter to payment details, Escape back to
    ''' installments.
    ''' </summary>
    Private Sub cmbExistingPayMode_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            If txtExistingPaymentDetails IsNot Nothing Then
                txtExistingPaymentDetails.Focus()
                txtExistingPaymentDetails.SelectAll()
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            If cmbExistingInstallments IsNot Nothing Then
                cmbExistingInstallments.Focus()
            End If
        End If
    End Sub

    Private Sub txtExistingPaymentDetails_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            ' Final step for an existing scheme: the details are pushed, then
            ' ExecuteAddExistingToTrial runs with the values entered across the chain.
            Dim bindingExpr = txtExistingPaymentDetails.GetBindingExpression(TextBox.TextProperty)
            If bindingExpr IsNot Nothing Then bindingExpr.UpdateSource()
            Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
            If vm IsNot Nothing Then
                vm.ExecuteAddExistingToTrial(Nothing)
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            If cmbExistingPayMode IsNot Nothing Then
                cmbExistingPayMode.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Queued like the other focus requests so the inline trial-number box is focused only after it
    ''' has been laid out.
    ''' </summary>
    Private Sub OnFocusEditTrialId(sender As Object, e As EventArgs)
        Me.Dispatcher.BeginInvoke(New Action(Sub()
            If txtEditTrialId IsNot Nothing Then
                txtEditTrialId.Focus()
                txtEditTrialId.SelectAll()
            End If
        End Sub), System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    Private Sub txtEditTrialId_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            ' The typed trial number is pushed first so CanExecute and the load command both see
            ' it.
            Dim bindingExpr = txtEditTrialId.GetBindingExpression(TextBox.TextProperty)
            If bindingExpr IsNot Nothing Then bindingExpr.UpdateSource()
            Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
            ' The load runs only when the command allows it; otherwise Enter is swallowed and
            ' nothing happens.
            If vm IsNot Nothing AndAlso vm.LoadTrialByNumberCommand.CanExecute(Nothing) Then
                vm.LoadTrialByNumberCommand.Execute(Nothing)
            End If
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
            ' Escape always cancels the inline edit, without checking IsEditingTrialNo.
            If vm IsNot Nothing Then vm.CancelEditTrialNoCommand.Execute(Nothing)
        End If
    End Sub

    ' Cancels the inline trial edit when the textbox loses focus
    Private Sub txtEditTrialId_LostFocus(sender As Object, e As RoutedEventArgs)
        ' The IsEditingTrialNo check stops a second cancel when editing has already ended, such as
        ' after Escape has run the cancel command.
        Dim vm As Retail_SchemeViewModel = TryCast(Me.DataContext, Retail_SchemeViewModel)
        If vm IsNot Nothing AndAlso vm.IsEditingTrialNo Then
            vm.CancelEditTrialNoCommand.Execute(Nothing)
        End If
    End Sub

End Class

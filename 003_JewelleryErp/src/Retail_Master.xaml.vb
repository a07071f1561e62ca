' Turns keyboard and mouse input on a point-of-sale retail screen into calls on the
' Retail_MasterViewModel held in DataContext. It subscribes to the view model's PropertyChanged
' and FocusSmanHeader events and moves focus between the salesman header text box and the first
' menu button as visibility flags change. A single control-level preview key handler routes
' hotkeys in a fixed order: focused salesman box, save key, C on the edit prompt, Escape per
' state, Enter on a command button, then digit and row keys per screen. Focus changes are queued
' through the Dispatcher, so they run after the current handler returns rather than in the middle
' of a state change.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Retail_Master

    ''' <summary>
    ''' Hooks the current view model when the control loads, then applies the focus rule for the
    ''' state it starts in; with no view model in DataContext nothing is hooked and focus is left
    ''' alone.
    ''' </summary>
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
        If vm IsNot Nothing Then
            AddHandler vm.PropertyChanged, AddressOf OnViewModelPropertyChanged
            AddHandler vm.FocusSmanHeader, AddressOf OnFocusSmanHeader
            FocusContext()
        End If
    End Sub

    ''' <summary>
    ''' Moves both event subscriptions from the old view model to the new one, so a replaced view
    ''' model no longer drives this control's focus.
    ''' </summary>
    Private Sub Retail_Master_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim oldVm = TryCast(e.OldValue, Retail_MasterViewModel)
        If oldVm IsNot Nothing Then
            RemoveHandler oldVm.PropertyChanged, AddressOf OnViewModelPropertyChanged
            RemoveHandler oldVm.FocusSmanHeader, AddressOf OnFocusSmanHeader
        End If

        Dim newVm = TryCast(e.NewValue, Retail_MasterViewModel)
        If newVm IsNot Nothing Then
            AddHandler newVm.PropertyChanged, AddressOf OnViewModelPropertyChanged
            AddHandler newVm.FocusSmanHeader, AddressOf OnFocusSmanHeader
        End If
    End Sub

    ''' <summary>
    ''' Only the three flags that FocusContext reads trigger a refocus; every other property change
    ''' is ignored here.
    ''' </summary>
    Private Sub OnViewModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "IsSmanTextBoxVisible" OrElse e.PropertyName = "IsEditPromptVisible" OrElse e.PropertyName = "IsMainMenuVisible" Then
            FocusContext()
        End If
    End Sub

    ''' <summary>
    ''' Picks a single focus target: the salesman box wins whenever it is visible, with its text
    ''' selected so typing replaces it. Otherwise focus goes to the first menu button, but only when
    ''' the main menu shows and no edit prompt is open. In any other state focus stays where it is.
    ''' </summary>
    Private Sub FocusContext()
        Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
        If vm Is Nothing Then Return
        If vm.IsSmanTextBoxVisible Then
            Dispatcher.BeginInvoke(Sub()
                                       txtSmanHeader.Focus()
                                       txtSmanHeader.SelectAll()
                                   End Sub)
        ElseIf Not vm.IsEditPromptVisible AndAlso vm.IsMainMenuVisible Then
            Dispatcher.BeginInvoke(Sub() btnMenu1.Focus())
        End If
    End Sub

    ''' <summary>
    ''' Raised by the view model to request the salesman box; it does the same deferred focus and
    ''' select as FocusContext, but without checking any visibility flag.
    ''' </summary>
    Private Sub OnFocusSmanHeader(sender As Object, e As EventArgs)
        Dispatcher.BeginInvoke(Sub()
                                   txtSmanHeader.Focus()
                                   txtSmanHeader.SelectAll()
                               End Sub)
    End Sub

    ''' <summary>
    ''' Enter asks the view model to validate the typed salesman. Escape clears the id, display text
    ''' and name, hides both salesman displays, returns to the main menu and focuses its first
    ''' button. Both keys are marked handled so the text box does no further processing of them.
    ''' </summary>
    Private Sub txtSmanHeader_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
            If vm IsNot Nothing Then vm.ValidateAndFormatSman()
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
            If vm IsNot Nothing Then
                vm.SmanId = ""          ' reset the trialmas field
                vm.SmanInputText = ""   ' reset the display text
                vm.SmanName = ""
                vm.IsSmanTextBoxVisible = False
                vm.IsSmanTextVisible = False
                vm.SetState(Retail_MasterViewModel.POSState.MainMenu)
                btnMenu1.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Leaving the box also validates, so a salesman who was left by Tab or a mouse click is
    ''' checked the same way as one confirmed with Enter.
    ''' </summary>
    Private Sub txtSmanHeader_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
        If vm IsNot Nothing Then
            vm.ValidateAndFormatSman()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the caret at the end after every text change, so further typing appends to the text.
    ''' </summary>
    Private Sub txtSmanHeader_TextChanged(sender As Object, e As TextChangedEventArgs)
        txtSmanHeader.CaretIndex = txtSmanHeader.Text.Length
    End Sub

    '' Back-to-Main-Menu click handler
    Private Sub BackToMainMenu_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
        If vm IsNot Nothing Then
            vm.SetState(Retail_MasterViewModel.POSState.MainMenu)
        End If
    End Sub

    ''' <summary>
    ''' Preview handler for the whole control, so it sees keys before the focused child does. Each
    ''' branch that acts sets Handled and returns, which means earlier branches take precedence over
    ''' later ones.
    ''' </summary>
    Private Sub UserControl_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
        If vm Is Nothing Then Return

        ' Block global hotkeys when the salesman search is active
        If txtSmanHeader.IsFocused Then
            Return
        End If
        ' Numpad + or main + key: Save Trial Data
        If e.Key = Key.Add OrElse (CInt(e.Key) = 141 AndAlso Keyboard.Modifiers = ModifierKeys.None) Then
            ' On the scheme screen the save goes to the scheme view model, and only when it holds
            ' at least one trial item; the key is consumed either way.
            If vm.IsSchemeVisible Then
                e.Handled = True
                If vm.SchemeVM IsNot Nothing AndAlso vm.SchemeVM.TrialItems.Count > 0 Then
                    vm.SchemeVM.ExecuteSaveTrial(Nothing)
                End If
                Return
            End If
            e.Handled = True
            ' Commit any in-progress cell/row edit before saving
            CommitActiveGridEdit()
            ' When an existing trial is being edited, it saves, reloads the summary for the same
            ' TransactionId and shows the edit prompt again. A new trial returns to the menu only
            ' when SaveTrialData reports success; otherwise the user stays on the current screen.
            If vm.IsEditingFromEditTrialScreen Then
                vm.SaveTrialData()
                vm.LoadTrialSummary(vm.TransactionId)
                vm.SetState(Retail_MasterViewModel.POSState.EditPrompt)
                Return
            End If
            If vm.SaveTrialData() Then
                vm.SetState(Retail_MasterViewModel.POSState.MainMenu)
                ' Focus is queued at Input priority rather than set directly, so it is applied
                ' after this key event and the state change have been processed.
                Dispatcher.BeginInvoke(Sub() btnMenu1.Focus(), System.Windows.Threading.DispatcherPriority.Input)
            End If
            Return
        End If

        ' C on the edit prompt opens the confirm card for the transaction number typed there. The
        ' summary is loaded only for a positive number that differs from the current
        ' TransactionId, or when all four row lists are empty. For example, typing 57 while
        ' transaction 57 already has sales rows keeps the rows already loaded. Input that does not
        ' parse, or zero, loads nothing but still opens confirm mode.
        If e.Key = Key.C AndAlso Keyboard.Modifiers = ModifierKeys.None AndAlso vm.IsEditPromptVisible Then
            e.Handled = True
            vm.IsEditingFromEditTrialScreen = True
            Dim editTid As Integer = 0
            If Integer.TryParse(vm.EditTidPromptText, editTid) AndAlso editTid > 0 Then
                If vm.TransactionId <> editTid OrElse (vm.SalesRows.Count = 0 AndAlso vm.PurchaseRows.Count = 0 AndAlso vm.SReturnRows.Count = 0 AndAlso vm.AdvanceRows.Count = 0) Then
                    vm.LoadTrialSummary(editTid)
                End If
            End If
            vm.OpenConfirmMode()
            Return
        End If

        ' Escape backs out one level, using the first state that applies. The scheme screen leaves
        ' the key unhandled. The confirm card returns to the edit prompt or the menu, and the edit
        ' prompt returns to the menu. Any other screen asks the view model to close it. On the
        ' menu itself, a chosen salesman is cleared.
        If e.Key = Key.Escape Then
            If vm.IsSchemeVisible Then
                Return
            ElseIf vm.IsConfirmVisible Then
                e.Handled = True
                If vm.IsEditingFromEditTrialScreen Then
                    ' Close confirm card but stay on transaction screen for editing
                    vm.SetState(Retail_MasterViewModel.POSState.EditPrompt)
                Else
                    vm.SetState(Retail_MasterViewModel.POSState.MainMenu)
                    Dispatcher.BeginInvoke(Sub() btnMenu1.Focus(), System.Windows.Threading.DispatcherPriority.Input)
                End If
                Return
            ElseIf vm.IsEditPromptVisible Then
                e.Handled = True
                vm.SetState(Retail_MasterViewModel.POSState.MainMenu)
                Dispatcher.BeginInvoke(Sub() btnMenu1.Focus(), System.Windows.Threading.DispatcherPriority.Input)
                Return
            ElseIf Not vm.IsMainMenuVisible Then
                e.Handled = True
                ' Focus moves only when closing succeeded and the menu is actually showing
                ' afterwards.
                If vm.CloseCurrentTransactionScreen() AndAlso vm.IsMainMenuVisible Then
                    Dispatcher.BeginInvoke(Sub() btnMenu1.Focus(), System.Windows.Threading.DispatcherPriority.Input)
                End If
                Return
            ElseIf Not String.IsNullOrEmpty(vm.SmanId) Then
                e.Handled = True
                vm.SmanId = ""
                vm.SmanInputText = ""
                vm.SmanName = ""
                vm.IsSmanTextBoxVisible = False
                vm.IsSmanTextVisible = False
                vm.IsStaffPopupOpen = False
                btnMenu1.Focus()
                Return
            End If
        End If

        '----------------- Enter key on a focused command button ----------------------
        If e.Key = Key.Enter Then
            Dim focusedElement = System.Windows.Input.Keyboard.FocusedElement
            ' If the currently focused element is a Button (e.g., the Save button in the confirm card)
            If TypeOf focusedElement Is Button Then
                Dim btn As Button = DirectCast(focusedElement, Button)
                ' Runs the button's command directly, so Enter acts like a click, but only when
                ' CanExecute agrees; otherwise the key falls through to the screen handling below.
                If btn.Command IsNot Nothing AndAlso btn.Command.CanExecute(btn.CommandParameter) Then
                    e.Handled = True
                    btn.Command.Execute(btn.CommandParameter)
                    Return
                End If
            End If
        End If


        ' Digit keys only move focus to the matching menu button, with 0 mapped to btnMenu0;
        ' activation is left to Enter or a click.
        If vm.IsMainMenuVisible Then
            ' Main menu keyboard navigation
            Select Case e.Key
                Case Key.D1, Key.NumPad1 : e.Handled = True : btnMenu1.Focus()
                Case Key.D2, Key.NumPad2 : e.Handled = True : btnMenu2.Focus()
                Case Key.D3, Key.NumPad3 : e.Handled = True : btnMenu3.Focus()
                Case Key.D4, Key.NumPad4 : e.Handled = True : btnMenu4.Focus()
                Case Key.D5, Key.NumPad5 : e.Handled = True : btnMenu5.Focus()
                Case Key.D6, Key.NumPad6 : e.Handled = True : btnMenu6.Focus()
                Case Key.D7, Key.NumPad7 : e.Handled = True : btnMenu7.Focus()
                Case Key.D8, Key.NumPad8 : e.Handled = True : btnMenu8.Focus()
                Case Key.D9, Key.NumPad9 : e.Handled = True : btnMenu9.Focus()
                Case Key.D0, Key.NumPad0 : e.Handled = True : btnMenu0.Focus()
            End Select
        ElseIf vm.IsSalesVisible Then
            If e.Key = Key.Insert Then
                e.Handled = True
                vm.AddSalesRowCommand.Execute(Nothing)
            ElseIf e.Key = Key.F8 OrElse (e.Key = Key.Delete AndAlso Keyboard.Modifiers = ModifierKeys.Control) Then
                e.Handled = True
                vm.DeleteSalesRowCommand.Execute(Nothing)
            End If
        ElseIf vm.IsPurchaseVisible Then
            If e.Key = Key.Insert Then
                e.Handled = True
                vm.AddPurRowCommand.Execute(Nothing)
            ElseIf e.Key = Key.F8 OrElse (e.Key = Key.Delete AndAlso Keyboard.Modifiers = ModifierKeys.Control) Then
                e.Handled = True
                vm.DeletePurRowCommand.Execute(Nothing)
            End If
        ElseIf vm.IsSReturnVisible Then
            If e.Key = Key.Insert Then
                e.Handled = True
                vm.AddRtnRowCommand.Execute(Nothing)
            ElseIf e.Key = Key.F8 OrElse (e.Key = Key.Delete AndAlso Keyboard.Modifiers = ModifierKeys.Control) Then
                e.Handled = True
                vm.DeleteRtnRowCommand.Execute(Nothing)
            End If
        ElseIf vm.IsAdvanceVisible Then
            If e.Key = Key.Insert Then
                e.Handled = True
                vm.AddAdvRowCommand.Execute(Nothing)
            ElseIf e.Key = Key.F8 OrElse (e.Key = Key.Delete AndAlso Keyboard.Modifiers = ModifierKeys.Control) Then
                e.Handled = True
                vm.DeleteAdvRowCommand.Execute(Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hovering gives a menu button keyboard focus, except while the salesman box is shown or any
    ''' text or password box holds focus, so typing is not interrupted.
    ''' </summary>
    Private Sub MenuButton_MouseEnter(sender As Object, e As MouseEventArgs)
        ' If the salesman header box is shown or focused...
        Dim vm = TryCast(Me.DataContext, Retail_MasterViewModel)
        If vm IsNot Nothing AndAlso (vm.IsSmanTextBoxVisible OrElse (txtSmanHeader IsNot Nothing AndAlso (txtSmanHeader.IsFocused OrElse txtSmanHeader.IsVisible))) Then
            Return                 '  (A) let the user type; do NOT grab focus
        End If

        '-> (B)  Any other TextBox / PasswordBox on this screen
        If TypeOf System.Windows.Input.Keyboard.FocusedElement Is TextBox OrElse TypeOf System.Windows.Input.Keyboard.FocusedElement Is PasswordBox Then
            Return                 '  user is typing elsewhere
        End If

        '  Put keyboard focus on the hovered button
        Dim btn = TryCast(sender, Button)
        If btn IsNot Nothing Then btn.Focus()
    End Sub

    ''' <summary>
    ''' Pushes a pending DataGrid cell edit and then its row edit into the bound items before
    ''' saving, so a value still being typed is included. Any error is swallowed so the save goes
    ''' ahead.
    ''' </summary>
    Private Sub CommitActiveGridEdit()
        Try
            Dim focusedElement = System.Windows.Input.Keyboard.FocusedElement
            If focusedElement IsNot Nothing Then
                ' If the focused element is not a DependencyObject the cast throws, and the catch
                ' below absorbs it.
                Dim dg = FindVisualParent(Of DataGrid)(DirectCast(focusedElement, DependencyObject))
                If dg IsNot Nothing Then
                    dg.CommitEdit(DataGridEditingUnit.Cell, True)
                    dg.CommitEdit(DataGridEditingUnit.Row, True)
                End If
            End If
        Catch ex As Exception
            ' Ignore errors if no active edit exists
        End Try
    End Sub

    ''' <summary>
    ''' Walks up the visual tree starting at obj's parent, so obj itself is never returned even when
    ''' it is a T; returns Nothing once the root is passed.
    ''' </summary>
    Private Function FindVisualParent(Of T As DependencyObject)(obj As DependencyObject) As T
        Dim parent = VisualTreeHelper.GetParent(obj)
        While parent IsNot Nothing
            If TypeOf parent Is T Then
                Return DirectCast(parent, T)
            End If
            parent = VisualTreeHelper.GetParent(parent)
        End While
        Return Nothing
    End Function

End Class

' Code-behind for a modal window that enters a new job card against the MfgProductionViewModel
' passed to its constructor, which becomes the DataContext. The VM property reads that DataContext
' back each time it is used. Save hands the work to ExecuteSaveJobCardModal and closes with
' DialogResult True only when that call succeeds, while Cancel and Esc close with False. Enter
' moves focus along a fixed chain of fields ending at the Save button, and every move goes through
' FocusControl, which defers the focus change through the dispatcher. Text boxes select their
' whole content on focus or on the first click.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class NewJobCardWindow

    ''' <summary>
    ''' The view model must be supplied here, because all handlers reach it only through
    ''' DataContext. Focusing JobNo waits for Loaded so that the named controls exist and can take
    ''' keyboard focus.
    ''' </summary>
    Public Sub New(vm As MfgProductionViewModel)
        InitializeComponent()
        Me.DataContext = vm

        ' Set focus to JobNo textbox
        AddHandler Me.Loaded, Sub()
            If JobNoTextBox IsNot Nothing Then
                JobNoTextBox.Focus()
                JobNoTextBox.SelectAll()
            End If
        End Sub
    End Sub

    ''' <summary>
    ''' Select all text when TextBox gets keyboard focus
    ''' </summary>
    Private Sub TextBox_GotKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        ' Works with the mouse handler below: any keyboard focus arrival, whether by Tab, Enter or
        ' first click, selects the whole text so typing replaces it.
        Dim textBox As TextBox = TryCast(sender, TextBox)
        If textBox IsNot Nothing Then
            textBox.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Handle mouse click on TextBox - select all text on first click
    ''' </summary>
    Private Sub TextBox_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim textBox As TextBox = TryCast(sender, TextBox)
        ' Only the click that brings focus is swallowed, so that mouse-down cannot place the caret
        ' and undo the selection made in GotKeyboardFocus. Later clicks in a focused box act
        ' normally.
        If textBox IsNot Nothing AndAlso Not textBox.IsKeyboardFocusWithin Then
            ' First click - select all and focus
            e.Handled = True
            textBox.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing if the DataContext is not an MfgProductionViewModel, which is why every
    ''' handler checks it before use.
    ''' </summary>
    Private ReadOnly Property VM As MfgProductionViewModel
        Get
            Return TryCast(Me.DataContext, MfgProductionViewModel)
        End Get
    End Property

    Private Sub Header_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
            ' DragMove is called only for the left button, the button it requires to be pressed.
            Me.DragMove()
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        ' False tells the code that opened the dialog that no job card was saved.
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub ClearDesign_Click(sender As Object, e As RoutedEventArgs)
        If VM IsNot Nothing Then
            ' Clears the selection and the job's DesignId and DesignCode together, so the job
            ' keeps no stale design once the picker is empty.
            VM.SelectedFormDesign = Nothing
            If VM.CurrentJob IsNot Nothing Then
                VM.CurrentJob.DesignId = 0
                VM.CurrentJob.DesignCode = ""
            End If
        End If
    End Sub

    Private Sub CaratCombo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Auto-set target purity based on carat
        If VM IsNot Nothing AndAlso VM.CurrentJob IsNot Nothing Then
            ' Reads the value from CurrentJob rather than from the combo. For example "18K" sets
            ' TargetPurity to 75 and "22K" sets it to 91.6, while any other carat value leaves
            ' TargetPurity as it was.
            Select Case VM.CurrentJob.CaratPurity
                Case "24K"
                    VM.CurrentJob.TargetPurity = 99.9D
                Case "22K"
                    VM.CurrentJob.TargetPurity = 91.6D
                Case "18K"
                    VM.CurrentJob.TargetPurity = 75D
                Case "14K"
                    VM.CurrentJob.TargetPurity = 58.5D
            End Select
        End If
    End Sub

    Private Sub SaveJobCard_Click(sender As Object, e As RoutedEventArgs)
        ' If the save returns False the window stays open with its entries intact, so the user can
        ' correct them and try again.
        If VM IsNot Nothing AndAlso VM.ExecuteSaveJobCardModal() Then
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Handle Esc and Enter keys for form navigation
    ''' </summary>
    Private Sub Window_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' Handle Esc key - Cancel screen
        If e.Key = System.Windows.Input.Key.Escape Then
            ' Marking Esc handled stops the focused control from also acting on it before the
            ' window closes.
            e.Handled = True
            Me.DialogResult = False
            Me.Close()
            Return
        End If

        ' Handle Enter key for custom focus order:
        ' Job No → Job Date → Design → Item Name → Category → Carat → Purity → Colour → Gold Wt. → Order No → Remarks → Save
        If e.Key = System.Windows.Input.Key.Enter OrElse e.Key = System.Windows.Input.Key.Return Then
            ' The design search box handles its own keys
            If DesignSearchBox Is Nothing OrElse Not DesignSearchBox.IsKeyboardFocusWithin Then
                If BtnSaveJobCard IsNot Nothing AndAlso BtnSaveJobCard.IsKeyboardFocusWithin Then
                    ' Enter on Save runs the same path as a click, so a save that fails leaves
                    ' focus where it was.
                    e.Handled = True
                    ' Enter on the Save button saves the job card
                    SaveJobCard_Click(BtnSaveJobCard, New RoutedEventArgs())
                    Return
                Else
                    ' Move focus based on current element
                    e.Handled = True
                    If JobNoTextBox IsNot Nothing AndAlso JobNoTextBox.IsKeyboardFocusWithin Then
                        FocusControl(JobDatePicker)
                    ElseIf JobDatePicker IsNot Nothing AndAlso JobDatePicker.IsKeyboardFocusWithin Then
                        ' The calendar popup is closed before leaving so it does not stay open
                        ' over the next field.
                        JobDatePicker.IsDropDownOpen = False
                        ' Move to Design Search (SearchTextBox)
                        If DesignSearchBox IsNot Nothing AndAlso DesignSearchBox.SearchTextBox IsNot Nothing Then
                            ' Focus goes to the inner SearchTextBox, because the outer search
                            ' control would not accept typing. If that box is absent the chain
                            ' skips to Item Name.
                            FocusControl(DesignSearchBox.SearchTextBox)
                        Else
                            FocusControl(ItemNameTextBox)
                        End If
                    ElseIf ItemNameTextBox IsNot Nothing AndAlso ItemNameTextBox.IsKeyboardFocusWithin Then
                        FocusControl(CategoryComboBox)
                    ElseIf CategoryComboBox IsNot Nothing AndAlso CategoryComboBox.IsKeyboardFocusWithin Then
                        CategoryComboBox.IsDropDownOpen = False
                        ' Push the typed text of the editable combo to its binding
                        Dim expr = CategoryComboBox.GetBindingExpression(ComboBox.TextProperty)
                        expr?.UpdateSource()
                        FocusControl(CaratComboBox)
                    ElseIf CaratComboBox IsNot Nothing AndAlso CaratComboBox.IsKeyboardFocusWithin Then
                        CaratComboBox.IsDropDownOpen = False
                        FocusControl(TouchTextBox)
                    ElseIf TouchTextBox IsNot Nothing AndAlso TouchTextBox.IsKeyboardFocusWithin Then
                        ' The same explicit commit is done for Purity, Gold Wt. and Remarks, so
                        ' their values reach the job before focus moves on and before Save can be
                        ' pressed.
                        Dim expr = TouchTextBox.GetBindingExpression(TextBox.TextProperty)
                        expr?.UpdateSource()
                        FocusControl(ColourComboBox)
                    ElseIf ColourComboBox IsNot Nothing AndAlso ColourComboBox.IsKeyboardFocusWithin Then
                        ColourComboBox.IsDropDownOpen = False
                        FocusControl(GoldWtTextBox)
                    ElseIf GoldWtTextBox IsNot Nothing AndAlso GoldWtTextBox.IsKeyboardFocusWithin Then
                        Dim expr = GoldWtTextBox.GetBindingExpression(TextBox.TextProperty)
                        expr?.UpdateSource()
                        FocusControl(OrderNoTextBox)
                    ElseIf OrderNoTextBox IsNot Nothing AndAlso OrderNoTextBox.IsKeyboardFocusWithin Then
                        FocusControl(RemarksTextBox)
                    ElseIf RemarksTextBox IsNot Nothing AndAlso RemarksTextBox.IsKeyboardFocusWithin Then
                        Dim expr = RemarksTextBox.GetBindingExpression(TextBox.TextProperty)
                        expr?.UpdateSource()
                        FocusControl(BtnSaveJobCard)
                    Else
                        ' Fallback: move to the next element
                        Dim req = New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.Next)
                        Dim ele = TryCast(System.Windows.Input.Keyboard.FocusedElement, UIElement)
                        If ele IsNot Nothing Then ele.MoveFocus(req)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Focusing is queued at Input priority, so it runs after the current key event and any
    ''' dropdown closing have finished. Both Focus calls are made, and a TextBox target also gets
    ''' its text selected. A Nothing control is ignored.
    ''' </summary>
    Private Sub FocusControl(ctrl As UIElement)
        If ctrl IsNot Nothing Then
            Me.Dispatcher.BeginInvoke(Sub()
                                          ctrl.Focus()
                                          Keyboard.Focus(ctrl)
                                          Dim tb = TryCast(ctrl, TextBox)
                                          If tb IsNot Nothing Then tb.SelectAll()
                                      End Sub, DispatcherPriority.Input)
        End If
    End Sub

End Class

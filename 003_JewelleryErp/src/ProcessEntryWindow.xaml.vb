' Runs a modal WPF dialog that records one manufacturing stage entry against the
' MfgProductionViewModel passed to its constructor. Weight text boxes feed a live calculation that
' fills in alloy weight in the melting stage and stone weight in the stone setting stage, then
' pushes a gross weight back to the view model. The save and QC buttons, and their keyboard
' shortcuts, first push every visible text box value into its binding and then call the view
' model's save method. The window closes with DialogResult True only when that method returns
' True, and Enter moves focus through a chain of controls chosen for the current stage.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class ProcessEntryWindow
    ' ─────────────────────────────────────────────────────────────────────────
    '  CONSTRUCTOR
    ' ─────────────────────────────────────────────────────────────────────────
    Public Sub New(vm As MfgProductionViewModel)
        InitializeComponent()
        ' The view model is set before Loaded fires, so the ViewModel property and the XAML
        ' bindings can resolve against it by the time focus and calculations run.
        DataContext = vm
        AddHandler Me.Loaded, AddressOf Window_Loaded
    End Sub

    ''' <summary>
    ''' Returns Nothing if the DataContext is anything other than an MfgProductionViewModel, which
    ''' is why every handler checks it first.
    ''' </summary>
    Private ReadOnly Property ViewModel As MfgProductionViewModel
        Get
            Return TryCast(DataContext, MfgProductionViewModel)
        End Get
    End Property

    '─────────────────────────────────────────────────────────────────────────
    '  FOCUS LOGIC ON STARTUP: Starts exactly at Worker Dropdown or QC Worker
    '─────────────────────────────────────────────────────────────────────────
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' The QC stage starts on the QC worker combo and every other stage starts on the worker
        ' combo, both through the deferred FocusControl.
        If ViewModel IsNot Nothing AndAlso ViewModel.IsQualityCheckingStage Then
            If QcWorkerComboBox IsNot Nothing Then FocusControl(QcWorkerComboBox)
        Else
            If WorkerComboBox IsNot Nothing Then FocusControl(WorkerComboBox)
        End If
    End Sub

    '─────────────────────────────────────────────────────────────────────────
    '  INPUT FOCUS & MOUSE CLICK LOGIC: Highlight Text on Focus & First Click
    '─────────────────────────────────────────────────────────────────────────
    Private Sub TextBox_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        Dim tb = TryCast(sender, TextBox)
        ' Selecting all text on focus means the first keystroke replaces the old value instead of
        ' appending to it.
        If tb IsNot Nothing Then tb.SelectAll()
    End Sub

    Private Sub TextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim tb = TryCast(sender, TextBox)
        ' The first click on an unfocused box is swallowed so that it does not place the caret and
        ' undo the select-all. Focus() then raises GotKeyboardFocus, which selects the text, and
        ' later clicks behave normally.
        If tb IsNot Nothing AndAlso Not tb.IsKeyboardFocusWithin Then
            e.Handled = True : tb.Focus()
        End If
    End Sub

    '─────────────────────────────────────────────────────────────────────────
    '  MANUFACTURING LIVE CALCULATIONS INTERCEPT FOR RAPID DATA ENTRY
    '─────────────────────────────────────────────────────────────────────────
    Private Sub LiveCalcTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' The IsLoaded check ignores TextChanged events raised while bindings first fill the boxes
        ' during window construction.
        If ViewModel Is Nothing OrElse Not IsLoaded Then Return

        ' A hidden box falls back to the view model's current value, while a visible box with
        ' empty or non-numeric text counts as 0.
        Dim gr As Decimal = ParseDec(GoldWtTextBox, ViewModel.EntryInputWt)
        Dim purity As Decimal = ParseDec(InputPurityTextBox, ViewModel.EntryInputPurity)
        Dim tar As Decimal = ParseDec(TarTouchTextBox, ViewModel.EntryTarTouch)
        Dim alwt As Decimal = ParseDec(AlloyWtTextBox, ViewModel.EntryAlloyWt)
        Dim accwt As Decimal = ParseDec(AccessoriesWtTextBox, ViewModel.EntryAccessoriesWt)
        Dim stwt As Decimal = ParseDec(StoneWtTextBox, ViewModel.EntryStoneWtAdded)

        ' Melting Stage Auto Alloy Weight Formula Pass
        If ViewModel.IsMeltingStage AndAlso Not ReferenceEquals(sender, AlloyWtTextBox) Then
            If gr > 0 AndAlso tar > 0 AndAlso purity >= tar Then
                ' This is the alloy needed to bring gold down from input purity to the target
                ' touch. For example, gr 10, purity 99.5 and tar 91.6 give 10 × 7.9 / 91.6 =
                ' 0.862. If purity is below tar, alwt keeps its parsed value.
                alwt = Math.Round((gr * (purity - tar)) / tar, 3)
                ' The box is not overwritten while it has focus, so a value the user is typing is
                ' not replaced under the caret.
                If AlloyWtTextBox IsNot Nothing AndAlso Not AlloyWtTextBox.IsKeyboardFocusWithin Then
                    AlloyWtTextBox.Text = alwt.ToString("0.000")
                End If
            End If

        ' Stone Setting Stage Integer Units Calculation Pass
        ElseIf ViewModel.IsStoneSettingStage AndAlso ReferenceEquals(sender, UnitsIssuedTextBox) Then
            Dim units As Integer = 0
            If UnitsIssuedTextBox IsNot Nothing AndAlso Integer.TryParse(UnitsIssuedTextBox.Text, units) AndAlso units > 0 Then
                Dim ptpW As Decimal = ViewModel.SelectedJobStoneWtPerUnitGrams
                If ptpW > 0 Then
                    ' For example, 12 units at 0.045 g per unit give a stone weight of 0.540. A
                    ' zero per-unit weight leaves the stone box untouched.
                    stwt = Math.Round(CDec(units) * ptpW, 3)
                    If StoneWtTextBox IsNot Nothing AndAlso Not StoneWtTextBox.IsKeyboardFocusWithin Then
                        StoneWtTextBox.Text = stwt.ToString("0.000")
                    End If
                End If
                ' Units returned defaults to the units issued unless the user is currently editing
                ' that box.
                If UnitsReturnedTextBox IsNot Nothing AndAlso Not UnitsReturnedTextBox.IsKeyboardFocusWithin Then
                    UnitsReturnedTextBox.Text = units.ToString()
                End If
            End If
        End If

        ' Live Re-evaluate Gross Total parameter
        ViewModel.EntryGrossWt = Math.Round(gr + alwt + accwt + stwt, 3)
    End Sub

    ''' <summary>
    ''' Parsing follows the current culture, and the fallback applies only to a missing or hidden
    ''' box, never to bad text.
    ''' </summary>
    Private Shared Function ParseDec(tb As TextBox, fallback As Decimal) As Decimal
        If tb Is Nothing OrElse Not tb.IsVisible Then Return fallback
        Dim v As Decimal = 0
        If Decimal.TryParse(tb.Text, v) Then Return v
        Return 0
    End Function

    '─────────────────────────────────────────────────────────────────────────
    '  WINDOW COMPONENT MANAGEMENT EVENTS
    '─────────────────────────────────────────────────────────────────────────
    Private Sub Header_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Lets the borderless window be dragged by its header; DragMove requires the left button
        ' to be down, hence the check.
        If e.ChangedButton = MouseButton.Left Then DragMove()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub SaveStage_Click(sender As Object, e As RoutedEventArgs)
        ' Values are flushed first because bindings may still hold stale values until focus leaves
        ' a box, and EntryOutputWt is read right after.
        CommitFocusedTextBox()
        If ViewModel IsNot Nothing Then
            ' A positive output weight makes this save close the stage; zero keeps it open.
            Dim isClosing As Boolean = ViewModel.EntryOutputWt > 0
            ' On False the window stays open so the user can correct the entry.
            If ViewModel.ExecuteSaveProcessTransactionModal(isClosing) Then
                DialogResult = True
                Close()
            End If
        End If
    End Sub

    Private Sub CompleteQc_Click(sender As Object, e As RoutedEventArgs)
        CommitFocusedTextBox()
        If ViewModel IsNot Nothing Then
            If ViewModel.ExecuteSaveQcAndTransferModal() Then
                DialogResult = True
                Close()
            End If
        End If
    End Sub

    Private Sub CommitFocusedTextBox()
        ' Only text boxes are listed, so combo box selections are not flushed here. Missing or
        ' hidden boxes are skipped below.
        Dim allBoxes() As TextBox = {
            InputPurityTextBox,
            TarTouchTextBox,
            AlloyWtTextBox,
            AccessoriesWtTextBox,
            UnitsIssuedTextBox,
            StoneWtTextBox,
            UnitsReturnedTextBox,
            GoldWtTextBox,
            ReturnWtTextBox,
            LossWtTextBox,
            InsteadLossWtTextBox,
            ScrapWtTextBox,
            RemarksTextBox,
            QcUnitsRecTextBox,
            QcWtRecTextBox,
            QcUnitsAppTextBox,
            QcWtAppTextBox,
            QcHuidTextBox,
            QcRemarksTextBox
        }

        For Each tb As TextBox In allBoxes
            If tb IsNot Nothing AndAlso tb.IsVisible Then
                Dim be = tb.GetBindingExpression(TextBox.TextProperty)
                If be IsNot Nothing Then be.UpdateSource()
            End If
        Next

        ' The focused box is flushed again so that a box absent from the list, or hidden, still
        ' commits what the user typed.
        Dim focused = TryCast(Keyboard.FocusedElement, TextBox)
        If focused IsNot Nothing Then
            Dim be = focused.GetBindingExpression(TextBox.TextProperty)
            If be IsNot Nothing Then be.UpdateSource()
        End If
    End Sub

    '─────────────────────────────────────────────────────────────────────────
    '  KEYBOARD NAVIGATION PROTOCOLS
    '  - Esc: Triggers Cancel_Click sequence cleanly
    '  - Ctrl + Enter / Ctrl + S: Route commands instantly
    '  - Standard Enter loops through UI input slots
    '─────────────────────────────────────────────────────────────────────────
    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Handling Escape in the preview stage cancels from any control before that control can
        ' react to the key.
        If e.Key = Key.Escape Then
            e.Handled = True
            DialogResult = False
            Close()
            Return
        End If

        ' Ctrl+S or Ctrl+Enter runs the stage's commit action directly, passing the matching
        ' button as sender.
        If (e.Key = Key.S OrElse e.Key = Key.Enter OrElse e.Key = Key.Return) _
            AndAlso (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
            e.Handled = True
            If ViewModel IsNot Nothing AndAlso ViewModel.IsQualityCheckingStage Then
                CompleteQc_Click(BtnCompleteQc, New RoutedEventArgs())
            Else
                SaveStage_Click(BtnSaveStage, New RoutedEventArgs())
            End If
            Return
        End If

        If (e.Key = Key.Enter OrElse e.Key = Key.Return) Then
            ' Only a bare Enter navigates; Enter with Shift, Alt or Windows keys falls through
            ' unhandled to the focused control.
            If Keyboard.Modifiers = ModifierKeys.None Then
                ' Enter on a focused action button triggers that button directly
                If BtnSaveStage IsNot Nothing AndAlso BtnSaveStage.IsKeyboardFocusWithin Then
                    e.Handled = True
                    SaveStage_Click(BtnSaveStage, New RoutedEventArgs())
                    Return
                ElseIf BtnCompleteQc IsNot Nothing AndAlso BtnCompleteQc.IsKeyboardFocusWithin Then
                    e.Handled = True
                    CompleteQc_Click(BtnCompleteQc, New RoutedEventArgs())
                    Return
                End If

                ' Enter is consumed so the focused control does not also act on it, and the
                ' current value is flushed before focus moves away.
                e.Handled = True
                CommitFocusedTextBox()

                ' The chain follows the form's order: QC fields for the QC stage, otherwise the
                ' worker, then stage-specific fields, then the common weight fields and the save
                ' button.
                Dim navChain As New List(Of UIElement)()
                If ViewModel IsNot Nothing AndAlso ViewModel.IsQualityCheckingStage Then
                    navChain.AddRange(New UIElement() {QcWorkerComboBox, QcUnitsRecTextBox, QcWtRecTextBox, QcUnitsAppTextBox, QcWtAppTextBox, QcHuidTextBox, QcRemarksTextBox, BtnCompleteQc})
                Else
                    navChain.Add(WorkerComboBox)
                    If ViewModel IsNot Nothing AndAlso ViewModel.IsMeltingStage Then
                        navChain.AddRange(New UIElement() {StdGoldRegComboBox, InputPurityTextBox, TarTouchTextBox, AlloyWtTextBox})
                    ElseIf ViewModel IsNot Nothing AndAlso ViewModel.IsCastingStage Then
                        navChain.Add(AccessoriesWtTextBox)
                    ElseIf ViewModel IsNot Nothing AndAlso ViewModel.HasUnitsInSelectedStage Then
                        navChain.Add(UnitsIssuedTextBox)
                        If ViewModel.IsStoneSettingStage Then navChain.Add(StoneWtTextBox)
                        navChain.Add(UnitsReturnedTextBox)
                    End If
                    navChain.AddRange(New UIElement() {GoldWtTextBox, ReturnWtTextBox, LossWtTextBox, InsteadLossWtTextBox, ScrapWtTextBox, RemarksTextBox, BtnSaveStage})
                End If

                ' The list is filtered at key time, so fields hidden or disabled for the current
                ' stage are skipped.
                Dim vis = navChain.Where(Function(c) c IsNot Nothing AndAlso c.IsVisible AndAlso c.IsEnabled).ToList()
                Dim idx As Integer = -1

                For i As Integer = 0 To vis.Count - 1
                    ' IsKeyboardFocusWithin also matches a combo whose inner part holds focus, and
                    ' an open dropdown is closed before leaving it.
                    If vis(i).IsKeyboardFocusWithin Then
                        idx = i
                        Dim cmb = TryCast(vis(i), ComboBox)
                        If cmb IsNot Nothing Then cmb.IsDropDownOpen = False
                        Exit For
                    End If
                Next

                ' Focus moves to the next control; from the last control, or from one outside the
                ' chain, it wraps to the first visible one.
                If idx >= 0 AndAlso (idx + 1) < vis.Count Then
                    FocusControl(vis(idx + 1))
                ElseIf vis.Count > 0 Then
                    FocusControl(vis(0))
                End If
            End If
        End If
    End Sub

    Private Sub FocusControl(ctrl As UIElement)
        If ctrl IsNot Nothing Then
            ' Queuing at Input priority runs the focus change after the current load or key event
            ' finishes, so that event's own handling does not override it.
            Dispatcher.BeginInvoke(CType(Sub()
                                             ctrl.Focus()
                                             ' Both logical and keyboard focus are set, and text
                                             ' boxes get their content selected just as with a
                                             ' click or tab.
                                             Keyboard.Focus(ctrl)
                                             Dim tb = TryCast(ctrl, TextBox)
                                             If tb IsNot Nothing Then tb.SelectAll()
                                         End Sub, Action), DispatcherPriority.Input)
        End If
    End Sub
End Class

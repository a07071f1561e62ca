' Runs the tag entry window for a barcoding view model: it moves keyboard focus field by field
' (item, make, gross weight, stone weight, HUID, save), reformats HUID input as it is typed, and
' shows readings from a weighing scale service. Handlers for view model events and for the HUID
' inner text box are attached in Window_Loaded and detached in Window_Unloaded. The scale service
' is created in the constructor, started on load, and stopped and disposed on unload. Validation
' failures from the view model are turned into focus plus a validation error on the matching
' FormTextBox, and ClearAllValidationErrors resets these before each new save or focus request.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Partial Public Class TagCreationWindow
    Inherits Window
    ''' <summary>
    ''' Shared with XAML bindings through DataContext; every key handler reads its Grwt, Stwt and
    ''' selected lookups to choose the next focus target.
    ''' </summary>
    Private _viewModel As BarcodingViewModel
    ''' <summary>
    ''' Inner TextBox found inside the HUID FormTextBox at load time; it stays Nothing if that
    ''' template part is not found, so formatting is simply skipped.
    ''' </summary>
    Private WithEvents HuidInnerTextBox As TextBox
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive WeightChanged,
    ''' ConnectionStatusChanged and ErrorOccurred without AddHandler calls.
    ''' </summary>
    Private WithEvents _scaleService As WeighingScaleService

    ''' <summary>
    ''' The service is only constructed here; it reads settings and starts in Window_Loaded, so
    ''' nothing is read from the scale before the window is shown.
    ''' </summary>
    Public Sub New(viewModel As BarcodingViewModel)
        InitializeComponent()
        _viewModel = viewModel
        Me.DataContext = _viewModel
        _scaleService = New WeighingScaleService()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' Each AddHandler here has a matching RemoveHandler in Window_Unloaded, so the view model
        ' does not keep calling into a closed window.
        AddHandler _viewModel.ValidationFailed, AddressOf OnValidationFailed
        ' Subscribe to focus request
        AddHandler _viewModel.RequestFocusToGrwt, AddressOf OnRequestFocusToGrwt

        ' Start weighing scale
        _scaleService.LoadSettings()
        ' LoadSettings must come before Start so the service opens the configured port.
        _scaleService.Start()

        ' Attach HUID input formatting
        If HuidTextBox IsNot Nothing Then
            ' FindName looks up the name inside the HUID control, so formatting runs on the raw
            ' text box that the user types into rather than on the bound wrapper.
            HuidInnerTextBox = TryCast(HuidTextBox.FindName("InnerTextBox"), TextBox)
            If HuidInnerTextBox IsNot Nothing Then
                AddHandler HuidInnerTextBox.TextChanged, AddressOf HuidInnerTextBox_TextChanged
            End If
        End If

        ' Focus item as the first actionable control
        ItemComboBox.Focus()
        ' Select all text in TextBox part of ComboBox
        Dispatcher.BeginInvoke(Sub()
                                   ' Queued at Background priority so it runs after layout, when
                                   ' the ComboBox template has been applied and
                                   ' PART_EditableTextBox exists; the whole item text is then
                                   ' selected so typing replaces it.
                                   Dim itemTextBox = TryCast(ItemComboBox.Template.FindName("PART_EditableTextBox", ItemComboBox), TextBox)
                                   If itemTextBox IsNot Nothing Then
                                       itemTextBox.Focus()
                                       itemTextBox.SelectAll()
                                   End If
                               End Sub, DispatcherPriority.Background)
    End Sub
    ''' <summary>
    ''' Mirrors Window_Loaded in reverse: event handlers are removed first, then the scale is
    ''' released.
    ''' </summary>
    Private Sub Window_Unloaded(sender As Object, e As RoutedEventArgs)
        RemoveHandler _viewModel.ValidationFailed, AddressOf OnValidationFailed
        RemoveHandler _viewModel.RequestFocusToGrwt, AddressOf OnRequestFocusToGrwt
        ' Detach HUID input formatting
        If HuidInnerTextBox IsNot Nothing Then
            RemoveHandler HuidInnerTextBox.TextChanged, AddressOf HuidInnerTextBox_TextChanged
        End If
        ' Stop and dispose weighing scale service
        If _scaleService IsNot Nothing Then
            ' Stop before Dispose, then clear the field so later event code sees no service.
            _scaleService.Stop()
            _scaleService.Dispose()
            _scaleService = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Clearing the view model before closing leaves no half-entered tag behind for the next time
    ''' the window opens.
    ''' </summary>
    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        _viewModel.ClearCommand.Execute(Nothing)
        Me.Close()
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' DragMove is only valid while the left button is pressed, hence the ChangedButton check.
        If e.ChangedButton = MouseButton.Left Then Me.DragMove()
    End Sub

    ''' <summary>
    ''' PreviewMouseDown fires before the button's Click and command, so errors are cleared and
    ''' typed values pushed to the view model before the save logic reads them.
    ''' </summary>
    Private Sub SaveTagButton_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        ClearAllValidationErrors()

        ' Force TextBox to update binding before Save button triggers validation
        ' This is critical because the binding needs to update with the new value
        ' before the Save command reads the SelectedTag value
        GrwtTextBox.UpdateBinding()
        ' The other boxes are null-checked, but GrwtTextBox is not, so it is assumed always
        ' present in the XAML.
        If StwtTextBox IsNot Nothing Then StwtTextBox.UpdateBinding()
        If SlSchgTextBox IsNot Nothing Then SlSchgTextBox.UpdateBinding()
        If HuidTextBox IsNot Nothing Then HuidTextBox.UpdateBinding()

    End Sub

    ''' <summary>
    ''' Delete and Clear both close the window once the view model command has run.
    ''' </summary>
    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        _viewModel.DeleteCommand.Execute(Nothing)
        Me.Close()
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
        _viewModel.ClearCommand.Execute(Nothing)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Raised by the view model; True closes the window, False resets errors and returns the user
    ''' to gross weight for the next entry.
    ''' </summary>
    Private Sub OnRequestFocusToGrwt(shouldClose As Boolean)
        If shouldClose Then
            Me.Close()
        Else
            ClearAllValidationErrors()
            GrwtTextBox.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Maps the view model's field name to a control; an unknown name focuses nothing but still
    ''' leaves all previous errors cleared.
    ''' </summary>
    Private Sub OnValidationFailed(fieldName As String, message As String)
        ' Clear all previous errors first
        ClearAllValidationErrors()

        ' Determine which control to focus based on the field name
        Dim targetControl As FrameworkElement = Nothing

        Select Case fieldName
            Case "Item"
                targetControl = ItemComboBox
            Case "Make"
                targetControl = MakeComboBox
            Case "Grwt"
                targetControl = GrwtTextBox
            Case "Stwt"
                targetControl = StwtTextBox
            Case "SlSchg"
                targetControl = SlSchgTextBox
            Case "Dwt"
                targetControl = DwtTextBox
            Case "Adwt"
                targetControl = AdwtTextBox
            ' Both spellings are accepted, so the view model may report either case for this
            ' field.
            Case "Huid", "HUID"
                targetControl = HuidTextBox
        End Select

        ' Focus the control
        If targetControl IsNot Nothing Then
            targetControl.Focus()

            ' For FormTextBox, manually set validation error.
            If TypeOf targetControl Is FormTextBox Then
                Dim tb = DirectCast(targetControl, FormTextBox)
                Dim bindingExpr = tb.GetBindingExpression(FormTextBox.TextProperty)
                If bindingExpr IsNot Nothing Then
                    ' MarkInvalid needs a ValidationError bound to the expression; the message
                    ' becomes the error content shown by the box's validation template, and
                    ' ClearControlValidation removes it through ClearInvalid.
                    Dim validationErr = New ValidationError(New ExceptionValidationRule(), bindingExpr, message, Nothing)
                    Validation.MarkInvalid(bindingExpr, validationErr)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets both kinds of error state: errors marked by hand on text boxes and the Item and Make
    ''' flags held in the view model.
    ''' </summary>
    Private Sub ClearAllValidationErrors()
        ClearControlValidation(GrwtTextBox)
        ClearControlValidation(StwtTextBox)
        ClearControlValidation(SlSchgTextBox)
        If DwtTextBox IsNot Nothing Then ClearControlValidation(DwtTextBox)
        If AdwtTextBox IsNot Nothing Then ClearControlValidation(AdwtTextBox)
        If HuidTextBox IsNot Nothing Then ClearControlValidation(HuidTextBox)
        _viewModel.HasItemError = False
        _viewModel.HasMakeError = False
    End Sub

    Private Sub ClearControlValidation(targetBox As FormTextBox)
        If targetBox IsNot Nothing Then
            Dim bindingExpr = targetBox.GetBindingExpression(FormTextBox.TextProperty)
            If bindingExpr IsNot Nothing Then Validation.ClearInvalid(bindingExpr)
        End If
    End Sub

    ''' <summary>
    ''' Enter on the item box resolves the typed text, then moves to Make only when the result has a
    ''' positive Code; otherwise it raises the item error and keeps focus here.
    ''' </summary>
    Private Sub ItemComboBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim itemBox = TryCast(sender, ComboBox)
            If itemBox IsNot Nothing Then
                ' Resolve item by text — works for both exact and partial match
                _viewModel.ResolveItemByText(itemBox.Text)

                ' Validate and focus next control
                If _viewModel.SelectedSetItem IsNot Nothing AndAlso _viewModel.SelectedSetItem.Code > 0 Then
                    _viewModel.HasItemError = False
                    MakeComboBox.Focus()
                Else
                    _viewModel.HasItemError = True
                End If
                ' Marking the key handled stops the ComboBox's own Enter handling from acting
                ' after focus has moved.
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub MakeComboBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' Validate selection
            If _viewModel.SelectedMakeLookup IsNot Nothing AndAlso _viewModel.SelectedMakeLookup.Code > 0 Then
                _viewModel.HasMakeError = False
                GrwtTextBox.Focus()
            Else
                _viewModel.HasMakeError = True
            End If
            e.Handled = True
        End If
    End Sub

    Private Sub GrwtTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Handle Enter key
        If e.Key = Key.Enter Then
            Dim senderBox = TryCast(sender, FormTextBox)
            If senderBox IsNot Nothing Then
                ' Pushes the typed text to the view model first; without it _viewModel.Grwt would
                ' still hold the previous value when tested below.
                senderBox.UpdateBinding()
            End If


            ' With no purchase selected the category is an empty string, which is passed to
            ' HasStonesForCategory as is.
            Dim category = If(_viewModel.SelectedPurchase IsNot Nothing, _viewModel.SelectedPurchase.BillCategory, "")
            If _viewModel.Grwt > 0 AndAlso _viewModel.HasStonesForCategory(category) Then
                ' Opens stone details only for a positive gross weight in a category that has
                ' stones, before focus moves on.
                _viewModel.StonesDetailsCommand.Execute(Nothing)
            End If


            ' Focus next control
            If _viewModel.IsStwtEnabled Then
                StwtTextBox.Focus()
            Else
                HuidTextBox.Focus()
            End If
            e.Handled = True
            ' Return keeps Enter from also reaching the scale-capture check below.
            Return
        End If

        ' Handle plus key for scale weight capture
        If e.Key = Key.Add OrElse CInt(e.Key) = 141 Then
            CaptureScaleWeight()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Stone weight above zero leads to the sale charge field; zero or less skips it and goes
    ''' straight to HUID.
    ''' </summary>
    Private Sub StwtTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim senderBox = TryCast(sender, FormTextBox)
            If senderBox IsNot Nothing Then
                senderBox.UpdateBinding()
            End If
            If _viewModel.Stwt > 0 Then
                SlSchgTextBox.Focus()
            Else
                HuidTextBox.Focus()
            End If
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Sale charge is the last optional field, so Enter always moves on to HUID.
    ''' </summary>
    Private Sub SlSchgTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim senderBox = TryCast(sender, FormTextBox)
            If senderBox IsNot Nothing Then
                senderBox.UpdateBinding()
            End If

            HuidTextBox.Focus()
            e.Handled = True
        End If
    End Sub

    Private Sub HuidTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' User finished entering a multi-chunk HUID value; take focus away so final formatting is applied.
            Dim senderBox = TryCast(sender, FormTextBox)
            If senderBox IsNot Nothing Then
                ' Force TextBox to update binding before Save button validation
                ' This prevents stale data where old HUID value gets saved
                senderBox.UpdateBinding()
            End If

            ' Moving focus to the save button lets Enter be used again to save without the mouse.
            SaveTagButton.Focus()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Re-formats on every change: uppercase, drop anything not a letter or digit, keep at most 12
    ''' characters, group by six with commas, then restore the caret. For example "abc123xyz789"
    ''' becomes "ABC123,XYZ789".
    ''' </summary>
    Private Sub HuidInnerTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim innerTextBox = TryCast(sender, TextBox)
        If innerTextBox Is Nothing OrElse innerTextBox.Text Is Nothing Then Return

        ' Normalize to uppercase and cap to 12 alphanumeric characters (no commas)
        Dim text = innerTextBox.Text.ToUpper()
        Dim alnum As New List(Of Char)()
        For Each ch As Char In text
            If Char.IsLetterOrDigit(ch) Then
                alnum.Add(ch)
            End If
        Next

        ' Characters past 12 are dropped, so pasting a longer value keeps only its first 12
        ' letters and digits.
        If alnum.Count > 12 Then
            alnum = alnum.Take(12).ToList()
        End If

        ' Build groups of 6:
        ' - If a group of 6 contains the same character, remove one and treat as complete
        ' - If a group has fewer than 6 characters, keep it as-is in the group list
        ' - When all groups are handled, join with ',' without adding a trailing comma
        Dim groups As New List(Of Char)()
        ' Collects characters until six are held; each full group is copied into the flat groups
        ' list and the buffer is emptied.
        Dim currentGroup As New List(Of Char)()

        For Each ch As Char In alnum
            currentGroup.Add(ch)
            If currentGroup.Count = 6 Then
                Dim allSame = True
                For j As Integer = 1 To 5
                    If currentGroup(j) <> currentGroup(0) Then
                        allSame = False
                        Exit For
                    End If
                Next
                ' Six identical characters lose one, so "AAAAAABCDEFG" puts 11 characters in
                ' groups (AAAAA then BCDEFG).
                If allSame Then
                    ' Remove one duplicated character
                    currentGroup.RemoveAt(5)
                End If
                ' Move this complete group into the main group list
                groups.AddRange(currentGroup)
                currentGroup.Clear()
            End If
        Next

        ' Flush any trailing partial group
        If currentGroup.Count > 0 Then
            groups.AddRange(currentGroup)
        End If

        ' Join all groups with single commas, only inserting a comma when we move to the next group boundary
        Dim result As New System.Text.StringBuilder()
        ' Commas are placed by position in the flat list, every six characters, not by original
        ' group; the 11 characters above join as "AAAAAB,CDEFG".
        For i As Integer = 0 To groups.Count - 1
            If i > 0 AndAlso (i Mod 6 = 0) Then
                result.Append(","c)
            End If
            result.Append(groups(i))
        Next

        ' If user has exactly 6 characters and explicitly types a comma, allow the comma to be preserved
        If groups.Count = 6 AndAlso text.EndsWith(",") Then
            result.Append(","c)
        End If

        Dim newText As String = result.ToString()
        ' Setting Text raises TextChanged again; the second pass sees formatted text, and this
        ' equality check ends the cycle once nothing changes.
        If newText <> innerTextBox.Text Then
            Dim selectionStart = innerTextBox.SelectionStart
            Dim selectionLength = innerTextBox.SelectionLength

            ' Count non-comma characters before the current selection start to help
            ' keep the caret at a reasonable logical position after formatting.
            Dim logicalCaret As Integer = 0
            ' Counts letters and digits before the old caret, ignoring commas, so the position is
            ' measured in the characters that survive formatting.
            For i As Integer = 0 To Math.Min(selectionStart, innerTextBox.Text.Length) - 1
                If Char.IsLetterOrDigit(innerTextBox.Text(i)) Then logicalCaret += 1
            Next

            innerTextBox.Text = newText

            ' Attempt to set the caret at the same logical position (accounting for inserted commas)
            Dim newCaret As Integer = newText.Length
            Dim countNonComma As Integer = 0
            ' Finds the first index at which that many letters and digits have passed; if none,
            ' the caret stays at the end. Typing "ABC123X" with the caret at 7 gives "ABC123,X"
            ' with the caret at 8.
            For i As Integer = 0 To newText.Length - 1
                If countNonComma = logicalCaret Then
                    newCaret = i
                    Exit For
                End If
                If Char.IsLetterOrDigit(newText(i)) Then countNonComma += 1
            Next

            innerTextBox.SelectionStart = newCaret
            innerTextBox.SelectionLength = selectionLength

        End If
    End Sub

    ''' <summary>
    ''' Dispatcher.Invoke runs the update on the UI thread whatever thread raised the event; the
    ''' weight is shown with three decimals, and CaptureScaleWeight later parses that same text.
    ''' </summary>
    Private Sub _scaleService_WeightChanged(weight As Decimal, isStable As Boolean) Handles _scaleService.WeightChanged
        Dispatcher.Invoke(Sub()
                              ScaleWeightText.Text = weight.ToString("F3")
                              ' Stable and unstable readings get their own label text and their
                              ' own background and foreground brushes.
                              If isStable Then
                                  ScaleStableText.Text = "Stable"
                                  ScaleStableBorder.Background = New SolidColorBrush(Color.FromRgb(&HE8, &HF5, &HE9))
                                  ScaleStableText.Foreground = New SolidColorBrush(Color.FromRgb(&H2E, &H7D, &H32))
                              Else
                                  ScaleStableText.Text = "Unstable"
                                  ScaleStableBorder.Background = New SolidColorBrush(Color.FromRgb(&HFF, &HF3, &HE0))
                                  ScaleStableText.Foreground = New SolidColorBrush(Color.FromRgb(&HE6, &H51, &H0))
                              End If
                          End Sub)
    End Sub
    Private Sub _scaleService_ConnectionStatusChanged(isConnected As Boolean) Handles _scaleService.ConnectionStatusChanged
        Dispatcher.Invoke(Sub()
                              If isConnected Then
                                  ' The connected label shows the service's ComPort so the user
                                  ' can see which port is in use.
                                  ScaleConnectionText.Text = $"Connected ({_scaleService.ComPort})"
                                  ScaleConnectionText.Foreground = New SolidColorBrush(Color.FromRgb(&H2E, &H7D, &H32))
                                  ScaleConnectionLight.Fill = New SolidColorBrush(Color.FromRgb(&H2E, &H7D, &H32))
                              Else
                                  ScaleConnectionText.Text = "Disconnected (Retrying...)"
                                  ScaleConnectionText.Foreground = New SolidColorBrush(Colors.Red)
                                  ScaleConnectionLight.Fill = New SolidColorBrush(Colors.Red)
                                  ' Resetting the weight to "0.000" makes CaptureScaleWeight
                                  ' ignore the plus key while the scale is disconnected.
                                  ScaleWeightText.Text = "0.000"
                                  ScaleStableText.Text = "Offline"
                                  ScaleStableBorder.Background = New SolidColorBrush(Color.FromRgb(&HF3, &HF2, &HF1))
                                  ScaleStableText.Foreground = New SolidColorBrush(Color.FromRgb(&HA1, &H9F, &H9F))
                              End If
                          End Sub)
    End Sub

    Private Sub _scaleService_ErrorOccurred(message As String) Handles _scaleService.ErrorOccurred
        Dispatcher.Invoke(Sub()
                              ScaleConnectionText.Text = "Scale Error"
                              ScaleConnectionText.Foreground = New SolidColorBrush(Colors.Red)
                              ScaleConnectionLight.Fill = New SolidColorBrush(Colors.Red)
                              ' "Error" does not parse as a decimal, so capture does nothing until
                              ' a new reading arrives.
                              ScaleWeightText.Text = "Error"
                          End Sub)
    End Sub

    ''' <summary>
    ''' Reads the weight from the displayed label rather than from the service, and acts only on a
    ''' positive parsed value; it then follows the same stones and focus steps as Enter in the gross
    ''' weight box.
    ''' </summary>
    Private Sub CaptureScaleWeight()
        Dim weight As Decimal = 0
        If Decimal.TryParse(ScaleWeightText.Text, weight) AndAlso weight > 0 Then
            ' The weight is set on the view model directly before the box's UpdateBinding call,
            ' and the stones check below uses this new value.
            _viewModel.Grwt = weight
            GrwtTextBox.UpdateBinding()

            Dim category = If(_viewModel.SelectedPurchase IsNot Nothing, _viewModel.SelectedPurchase.BillCategory, "")
            If _viewModel.Grwt > 0 AndAlso _viewModel.HasStonesForCategory(category) Then
                _viewModel.StonesDetailsCommand.Execute(Nothing)
            End If

            ' Focus next control
            If _viewModel.IsStwtEnabled Then
                StwtTextBox.Focus()
            Else
                HuidTextBox.Focus()
            End If
        End If
    End Sub
End Class

' A WPF control where the user types a trial number, loads its summary into a grid and moves on to
' a confirm view, with all data work done by the Retail_MasterViewModel taken from DataContext.
' Each time it loads or becomes visible, focus goes to the grid if it has rows, otherwise to the
' trial-number box. Enter in the box asks the view model to load that summary and, on success,
' moves focus to the grid. In the grid, Enter or a double-click runs the view model's open-row
' command. An unmodified C key goes to NavigateToConfirm.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class Retail_EditTrial
    Inherits UserControl

#Region "Constructor"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "Focus Management"

    Private Sub Retail_EditTrial_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        FocusInitialElement()
    End Sub

    ''' <summary>
    ''' Focus is set again each time the control is shown, not only on first load.
    ''' </summary>
    Private Sub Retail_EditTrial_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If CBool(e.NewValue) Then
            FocusInitialElement()
        End If
    End Sub

    Private Sub FocusInitialElement()
        If dgSummary.Items.Count > 0 Then
            FocusGridRow()
        Else
            FocusTrialNo()
        End If
    End Sub

    Public Sub FocusTrialNo()
        ' Queued at Input priority instead of run at once, so focus and selection happen after the
        ' current event finishes; SelectAll lets new typing replace the old number.
        Dispatcher.BeginInvoke(
            DispatcherPriority.Input,
            New Action(Sub()
                           txtTrialNo.Focus()
                           txtTrialNo.SelectAll()
                       End Sub))
    End Sub

    Public Sub FocusGridRow()
        Dispatcher.BeginInvoke(
            DispatcherPriority.Input,
            New Action(Sub()
                           dgSummary.Focus()
                           If dgSummary.Items.Count > 0 Then
                               ' Selects the first row when nothing is selected, so Enter has a
                               ' row to act on.
                               If dgSummary.SelectedIndex < 0 Then dgSummary.SelectedIndex = 0
                               Dim item = dgSummary.SelectedItem
                               If item IsNot Nothing Then
                                   dgSummary.ScrollIntoView(item)
                                   ' ContainerFromItem gives Nothing when no row container exists
                                   ' yet, hence the null-conditional; the grid itself already has
                                   ' focus.
                                   Dim row = DirectCast(dgSummary.ItemContainerGenerator.ContainerFromItem(item), DataGridRow)
                                   row?.Focus()
                               End If
                           End If
                       End Sub))
    End Sub

#End Region

#Region "TextBox Key Handling"

    Private Sub Retail_EditTrial_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' This preview handler on the control runs before those of its children, so an unmodified
        ' C opens confirm instead of being typed.
        If e.Key = Key.C AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            e.Handled = True
            NavigateToConfirm()
        End If
    End Sub

    Private Sub txtTrialNo_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.C AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            e.Handled = True
            NavigateToConfirm()

        ElseIf e.Key = Key.Enter Then
            e.Handled = True
            Dim vm = TryCast(DataContext, Retail_MasterViewModel)
            If vm IsNot Nothing Then
                Dim tid As Integer = 0
                ' " 42 " trims to 42 and is loaded; "0", "-3" or "abc" clear the prompt text and
                ' reselect the box.
                If Integer.TryParse(txtTrialNo.Text.Trim(), tid) AndAlso tid > 0 Then
                    Dim found = vm.LoadTrialSummary(tid)
                    ' A trial that is not found keeps focus in the box and never moves it to the
                    ' grid.
                    If Not found Then
                        vm.EditTidPromptText = ""
                        FocusTrialNo()
                        Return
                    End If
                Else
                    vm.EditTidPromptText = ""
                    FocusTrialNo()
                    Return
                End If
            End If

            FocusGridRow()

        ElseIf e.Key = Key.Down Then
            ' Down leaves the box only when the grid has rows; otherwise the key goes on
            ' unhandled.
            If dgSummary.Items.Count > 0 Then
                e.Handled = True
                FocusGridRow()
            End If
        End If
    End Sub

#End Region

#Region "Grid Key Handling / Mouse"

    Private Sub dgSummary_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.C AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            e.Handled = True
            NavigateToConfirm()

        ElseIf e.Key = Key.Enter Then
            e.Handled = True
            ExecuteSelectedRow()

        ElseIf e.Key = Key.Down Then
            ' With 3 rows at index 2, 2 < 2 is false, so the key is left unhandled at the last
            ' row.
            If dgSummary.SelectedIndex < dgSummary.Items.Count - 1 Then
                e.Handled = True
                dgSummary.SelectedIndex += 1
                dgSummary.ScrollIntoView(dgSummary.SelectedItem)
            End If

        ElseIf e.Key = Key.Up Then
            If dgSummary.SelectedIndex > 0 Then
                e.Handled = True
                dgSummary.SelectedIndex -= 1
                dgSummary.ScrollIntoView(dgSummary.SelectedItem)
            End If
        End If

    End Sub

    Private Sub dgSummary_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        ExecuteSelectedRow()
    End Sub

    Private Sub ExecuteSelectedRow()
        Dim vm = TryCast(DataContext, Retail_MasterViewModel)
        If vm IsNot Nothing Then
            vm.OpenSelectedEditRowCommand?.Execute(Nothing)
        End If
    End Sub

#End Region

#Region "Navigation"

    Public Sub NavigateToConfirm()
        Dim vm = TryCast(DataContext, Retail_MasterViewModel)
        If vm IsNot Nothing Then
            ' Set on every path that reaches OpenConfirmMode, even when the typed number is
            ' invalid.
            vm.IsEditingFromEditTrialScreen = True

            Dim tid As Integer = 0
            ' With id 5 loaded and rows present, typing 5 skips the reload and typing 7 reloads.
            ' Id 5 with all four row lists empty also reloads. An invalid number skips the reload.
            If Integer.TryParse(txtTrialNo.Text.Trim(), tid) AndAlso tid > 0 Then
                ' Only reload if the selected TXN or the loaded data is stale
                If vm.TransactionId <> tid OrElse
                   (vm.SalesRows.Count = 0 AndAlso vm.PurchaseRows.Count = 0 AndAlso
                    vm.SReturnRows.Count = 0 AndAlso vm.AdvanceRows.Count = 0) Then
                    vm.EditTidPromptText = tid.ToString()
                    vm.LoadTrialSummary(tid)
                End If
            End If

            vm.OpenConfirmMode()
        End If
    End Sub

#End Region

End Class

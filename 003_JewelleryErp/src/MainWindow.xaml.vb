Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class MainWindow
    ''' <summary>
    ''' Flag to indicate that sign-out is in progress, allowing child windows to force-close silently.
    ''' </summary>
    Public Shared Property IsSigningOut As Boolean = False

    Public Sub New()
        InitializeComponent()
        DataContext = New MainViewModel()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Subscribe to ViewModel property changes
        Dim vm = TryCast(DataContext, MainViewModel)
        If vm IsNot Nothing Then
            AddHandler vm.PropertyChanged, AddressOf MainViewModel_PropertyChanged
        End If
        ' Background priority runs this after the first layout pass, when the active view's
        ' controls exist and can take focus.
        Dispatcher.BeginInvoke(
            System.Windows.Threading.DispatcherPriority.Background,
            Sub() FocusFirstControlInActiveView())
    End Sub

    Private Sub MainViewModel_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' These literals must match the view model's property names exactly, or the auto-focus
        ' silently stops.
        If e.PropertyName = "CurrentViewModel" OrElse e.PropertyName = "ActiveMenuName" Then
            ' View changed, automatically focus first control and scroll active menu into view
            Dispatcher.BeginInvoke(
                System.Windows.Threading.DispatcherPriority.Input,
                Sub()
                    FocusFirstControlInActiveView()
                    ScrollActiveMenuIntoView()
                End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Finds the TreeViewItem based on the active menu name and scrolls it into view.
    ''' </summary>
    Private Sub ScrollActiveMenuIntoView()
        Try
            Dim vm = TryCast(DataContext, MainViewModel)
            ' Nothing to scroll to until a menu name is set.
            If vm Is Nothing OrElse String.IsNullOrEmpty(vm.ActiveMenuName) Then Return

            Dim activeItem = FindTreeViewItemByTag(sidebarTreeView, vm.ActiveMenuName)
            If activeItem IsNot Nothing Then
                activeItem.BringIntoView()
            End If
        Catch ex As Exception
            ' Ignore navigation exceptions
        End Try
    End Sub

    ''' <summary>
    ''' Recursively searches the tree view for the item with the specified Tag value.
    ''' </summary>
    Private Function FindTreeViewItemByTag(parent As ItemsControl, tagValue As String) As TreeViewItem
        If parent Is Nothing Then Return Nothing

        ' Children whose containers are not generated (for example, under collapsed groups) yield
        ' Nothing and are not searched. Tags match case-insensitively, and the first depth-first
        ' match wins.
        For Each item In parent.Items
            Dim treeItem = TryCast(item, TreeViewItem)
            If treeItem Is Nothing Then
                ' Data items are mapped to their generated container. Items declared as
                ' TreeViewItem are used directly.
                treeItem = TryCast(parent.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
            End If

            If treeItem IsNot Nothing Then
                ' Check local tag
                If String.Equals(TryCast(treeItem.Tag, String), tagValue, StringComparison.OrdinalIgnoreCase) Then
                    Return treeItem
                End If

                ' Search children
                Dim foundChild = FindTreeViewItemByTag(treeItem, tagValue)
                If foundChild IsNot Nothing Then
                    Return foundChild
                End If
            End If
        Next

        Return Nothing
    End Function

    Private Sub HelpButton_Click(sender As Object, e As RoutedEventArgs)
        KeyboardShortcutsHelpWindow.ShowHelp(Me)
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, MainViewModel)
        If vm IsNot Nothing Then
            ' Back falls through three levels: history, then Dashboard, then closing the window,
            ' which still goes through the exit confirmation in OnClosing.
            If vm.CanGoBack Then
                vm.GoBackCommand.Execute(Nothing)
            ElseIf Not TypeOf vm.CurrentViewModel Is DashboardViewModel Then
                ' If history is empty but current view is not Dashboard, return to Dashboard
                vm.CurrentViewModel = New DashboardViewModel()
            Else
                ' On Dashboard with no history, close the window
                Me.Close()
            End If
        Else
            Me.Close()
        End If
    End Sub

    ' === User Dropdown Menu Handlers ===
    Private Sub UserAccountButton_Click(sender As Object, e As RoutedEventArgs)
        ' The same button both opens and closes the menu.
        popupUserMenu.IsOpen = Not popupUserMenu.IsOpen
    End Sub

    Private Sub MenuUserProfile_Click(sender As Object, e As RoutedEventArgs)
        popupUserMenu.IsOpen = False
        UserProfileWindow.ShowProfile(Me)
    End Sub

    Private Sub MenuUserManagement_Click(sender As Object, e As RoutedEventArgs)
        popupUserMenu.IsOpen = False
        UserManagementWindow.ShowModal(Me)
    End Sub

    Private Sub MenuCompanyManagement_Click(sender As Object, e As RoutedEventArgs)
        popupUserMenu.IsOpen = False
        CompanyManagementWindow.ShowModal(Me)
    End Sub

    Private Sub MenuPrintTemplates_Click(sender As Object, e As RoutedEventArgs)
        popupUserMenu.IsOpen = False
        PrintTemplateSettingsWindow.ShowModal(Me)
    End Sub

    Private Sub MenuDatabaseBackup_Click(sender As Object, e As RoutedEventArgs)
        popupUserMenu.IsOpen = False
        ' Authorization is checked before the window opens. Denied users get only the message.
        If Not DatabaseBackupEngine.IsUserAuthorizedForBackup() Then
            CustomMessageBox.ShowBox("Access Denied: The Database Backup Utility is restricted to Company Admins and Super Admins only.", MsgBoxStyle.Exclamation, "Security Restriction", Nothing)
            Return
        End If
        DatabaseBackupWindow.ShowModal(Me)
    End Sub

    Private Sub MenuSignOut_Click(sender As Object, e As RoutedEventArgs)
        popupUserMenu.IsOpen = False
        ' Check the backup window state, then get user confirmation before signing out
        If DatabaseBackupWindow.CheckAndEnforceCloseForAction("signing out") AndAlso CustomMessageBox.ShowBox("Are you sure you want to sign out and return to the login screen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Sign Out Confirmation", Nothing) = MsgBoxResult.Yes Then
            PerformSignOut(Me)
        End If
    End Sub

    ''' <summary>
    ''' Shared so other windows can start a sign-out. With a Nothing parentWindow, the first open
    ''' MainWindow is closed instead.
    ''' </summary>
    Public Shared Sub PerformSignOut(parentWindow As Window)
        Try
            ' IsSigningOut stays True while parentWindow.Close() runs below, and Close runs
            ' OnClosing on the same thread, so the exit prompt and backup check are skipped for
            ' this close. The Finally resets it even when sign-out fails, so later closes ask
            ' again.
            IsSigningOut = True

            ' Force close any active Database Backup Window silently
            DatabaseBackupWindow.ForceClose()

            ' Clear session state
            Application.Current.Resources("CurrentUserName") = Nothing
            Application.Current.Resources("CurrentUserRole") = Nothing

            ' Reset permissions
            Application.Current.Resources("CanAccessRetail") = False
            ' Flags are set to False, not Nothing, so each one keeps a Boolean value until the
            ' next sign-in sets it.
            Application.Current.Resources("CanAccessPurchase") = False
            Application.Current.Resources("CanAccessIssueSales") = False
            Application.Current.Resources("CanAccessBarcoding") = False
            Application.Current.Resources("CanAccessCreditDebitNote") = False
            Application.Current.Resources("CanAccessEInvoiceEWaybill") = False
            Application.Current.Resources("CanAccessReports") = False
            Application.Current.Resources("CanAccessAccounts") = False
            Application.Current.Resources("CanAccessRefining") = False
            Application.Current.Resources("CanAccessRateFixing") = False
            Application.Current.Resources("CanAccessAdvanceSettings") = False
            Application.Current.Resources("CanAccessSettings") = False
            Application.Current.Resources("CanAccessUserManagement") = False
            Application.Current.Resources("CanAccessGeneralSettings") = False

            DataCache.Clear()

            ' Re-open Login Window
            Dim loginWindow As New LoginWindow()
            ' The login window becomes the main window and is shown before this one closes, so at
            ' least one window stays open and Application.MainWindow never points at a closed
            ' window.
            Application.Current.MainWindow = loginWindow
            loginWindow.Show()

            ' Close this window
            If parentWindow IsNot Nothing Then
                parentWindow.Close()
            Else
                ' Fallback: Close any other MainWindow instances
                For Each openWindow As Window In Application.Current.Windows.OfType(Of Window)().ToList()
                    If TypeOf openWindow Is MainWindow Then
                        openWindow.Close()
                        ' Only the first MainWindow found is closed.
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("Error signing out: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            IsSigningOut = False
        End Try
    End Sub

    ''' <summary>
    ''' Toggles expansion of a clicked parent node manually.
    ''' </summary>
    Private Sub TreeView_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim clickedElement = DirectCast(e.OriginalSource, DependencyObject)
        ' Walks up from the clicked element to the nearest TreeViewItem, so a click on a nested
        ' child resolves to that child and not to its top-level group.
        While clickedElement IsNot Nothing AndAlso Not TypeOf clickedElement Is TreeViewItem
            clickedElement = VisualTreeHelper.GetParent(clickedElement)
        End While

        If clickedElement IsNot Nothing Then
            Dim treeItem = DirectCast(clickedElement, TreeViewItem)
            If treeItem.HasItems Then
                treeItem.IsExpanded = Not treeItem.IsExpanded
                ' Because the preview event is marked handled, nothing inside a parent item
                ' receives the press. Parent nodes only expand and collapse on click. Items
                ' without children pass through untouched.
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles smooth mouse wheel scrolling within TreeView.
    ''' </summary>
    Private Sub SidebarScrollViewer_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim sv = TryCast(sender, ScrollViewer)
        If sv IsNot Nothing Then
            ' Adjust pixel shift for smooth scroll: delta/3 gives a fluid, standard scroll wheel response
            sv.ScrollToVerticalOffset(sv.VerticalOffset - (e.Delta / 3.0))
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Ensures only one item expands at a time on each level.
    ''' </summary>
    Private Sub SidebarTreeView_Expanded(sender As Object, e As RoutedEventArgs)
        Dim expandedItem = TryCast(e.OriginalSource, TreeViewItem)
        If expandedItem IsNot Nothing Then
            ' Setting IsExpanded to False raises Collapsed, not Expanded, so the loops below do
            ' not re-enter this handler.
            If expandedItem.Parent Is sidebarTreeView OrElse (sidebarTreeView IsNot Nothing AndAlso sidebarTreeView.Items.Contains(expandedItem)) Then
                ' It's a top-level item. Collapse all other top-level items.
                For Each node In sidebarTreeView.Items
                    Dim otherNode = TryCast(node, TreeViewItem)
                    If otherNode IsNot Nothing AndAlso otherNode IsNot expandedItem AndAlso otherNode.IsExpanded Then
                        otherNode.IsExpanded = False
                    End If
                Next
            Else
                ' It's a child item — collapse siblings within its parent
                Dim parentItem = TryCast(expandedItem.Parent, TreeViewItem)
                If parentItem Is Nothing Then
                    ' Generated containers may have no logical Parent, so the owning ItemsControl
                    ' is looked up from the container instead.
                    parentItem = TryCast(ItemsControl.ItemsControlFromItemContainer(expandedItem), TreeViewItem)
                End If

                If parentItem IsNot Nothing Then
                    For Each child In parentItem.Items
                        Dim otherChild = TryCast(child, TreeViewItem)
                        If otherChild IsNot Nothing AndAlso otherChild IsNot expandedItem AndAlso otherChild.IsExpanded Then
                            otherChild.IsExpanded = False
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ' === Global Shortcut Key Support and Sidebar Keyboard Navigation ===
    Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
        ' The base handler runs first, before any shortcut is matched.
        MyBase.OnPreviewKeyDown(e)

        Dim vm = TryCast(DataContext, MainViewModel)
        If vm Is Nothing Then Return

        ' Check if focus is inside a text input
        Dim focusedElement = Keyboard.FocusedElement
        ' Tested against the directly focused element. Text-like inputs block the plain-key
        ' sidebar shortcuts below.
        Dim isInsideTextBox = TypeOf focusedElement Is TextBox OrElse TypeOf focusedElement Is PasswordBox OrElse TypeOf focusedElement Is ComboBox

        ' Normalize system keys and modifiers
        Dim actualKey = If(e.Key = Key.System, e.SystemKey, e.Key)
        Dim isAlt = (Keyboard.Modifiers And ModifierKeys.Alt) = ModifierKeys.Alt
        Dim isCtrl = (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control

        ' 0. F1: Open Keyboard & Mouse Shortcuts Dialog
        If actualKey = Key.F1 Then
            KeyboardShortcutsHelpWindow.ShowHelp(Me)
            e.Handled = True
            Return
        End If

        ' 1. Handle Alt shortcuts (ignored while Ctrl is also held)
        If isAlt AndAlso Not isCtrl Then
            Select Case actualKey
                Case Key.D, Key.F, Key.G, Key.H, Key.Q
                Case Key.P
                    ' Alt + P (Purchase)
                    If vm.OpenPurchaseCommand IsNot Nothing Then vm.OpenPurchaseCommand.Execute(Nothing)
                    ' The view may not be built yet at this point. The CurrentViewModel change
                    ' also queues a second focus pass at Input priority, which runs after the new
                    ' view exists.
                    FocusFirstControlInActiveView()
                    e.Handled = True
                    Return
                Case Key.O
                    ' Alt + O (Old Purchase)
                    If vm.OpenOldPurchaseCommand IsNot Nothing Then vm.OpenOldPurchaseCommand.Execute(Nothing)
                    FocusFirstControlInActiveView()
                    e.Handled = True
                    Return
                Case Key.B
                    ' Alt + B (Barcoding)
                    If vm.OpenBarcodingCommand IsNot Nothing Then vm.OpenBarcodingCommand.Execute(Nothing)
                    FocusFirstControlInActiveView()
                    e.Handled = True
                    Return
                Case Key.I
                    ' Alt + I (Issue)
                    If vm.OpenIssueCommand IsNot Nothing Then vm.OpenIssueCommand.Execute(Nothing)
                    FocusFirstControlInActiveView()
                    e.Handled = True
                    Return
                Case Key.S
                    ' Alt + S (Sales)
                    If vm.OpenSalesCommand IsNot Nothing Then vm.OpenSalesCommand.Execute(Nothing)
                    FocusFirstControlInActiveView()
                    e.Handled = True
                    Return
                Case Key.C
                    ' Alt + C (Credit/Debit Note)
                    If vm.OpenNoteEntryCommand IsNot Nothing Then vm.OpenNoteEntryCommand.Execute(Nothing)
                    FocusFirstControlInActiveView()
                    e.Handled = True
                    Return
                Case Key.E
                    ' Alt + E (e-Invoice & e-Waybill)
                    If vm.OpenEInvoiceEWaybillCommand IsNot Nothing Then vm.OpenEInvoiceEWaybillCommand.Execute(Nothing)
                    FocusFirstControlInActiveView()
                    e.Handled = True
                    Return
                Case Key.R
                    ' Alt + R (Reports)
                    If vm.OpenPurchaseReportCommand IsNot Nothing Then vm.OpenPurchaseReportCommand.Execute(Nothing)
                    FocusFirstControlInActiveView()
                    e.Handled = True
                    Return
                Case Key.A
                    ' Alt + A (Accounts - Account Ledger)
                    If vm.OpenAccountLedgerCommand IsNot Nothing Then vm.OpenAccountLedgerCommand.Execute(Nothing)
                    FocusFirstControlInActiveView()
                    e.Handled = True
                    Return
            End Select
        End If

        ' 2. Check for activation of sidebar keyboard navigation
        If actualKey = Key.F2 OrElse (Not isInsideTextBox AndAlso actualKey = 145) Then
            ' F2, or the / key (Oem2) outside text inputs, activates the sidebar search
            vm.IsKeyboardNavActive = True
            ' SelectAll makes the next keystroke replace the previous search text.
            txtSidebarSearch.Focus()
            txtSidebarSearch.SelectAll()
            e.Handled = True
            Return
        End If

        ' 3. Alt keys or F10 arriving as system keys focus the sidebar menu
        If e.Key = Key.System Then
            If e.SystemKey = Key.LeftAlt OrElse e.SystemKey = Key.RightAlt OrElse e.SystemKey = Key.F10 Then
                vm.IsKeyboardNavActive = True
                FocusSidebarMenu()
                e.Handled = True
                Return
            End If
        End If

        ' 4. Sub-menu Index Navigation (digits 1 to 9)
        Dim isSidebarFocused = sidebarTreeView.IsKeyboardFocusWithin OrElse
                               txtSidebarSearch.IsKeyboardFocusWithin OrElse
                               TypeOf focusedElement Is TreeViewItem

        If isSidebarFocused OrElse vm.IsKeyboardNavActive Then
            ' Allow sidebar numeric shortcuts even if focus is inside the sidebar's txtSidebarSearch
            If Not isInsideTextBox OrElse txtSidebarSearch.IsKeyboardFocusWithin Then
                Dim digitIndex As Integer = GetDigitIndex(actualKey)
                If digitIndex >= 1 AndAlso digitIndex <= 9 Then
                    ' Retrieve active expanded parent group dynamically based on selected item
                    Dim activeParentItem = FindActiveExpandedParentTreeViewItem()
                    If activeParentItem IsNot Nothing Then
                        Dim visibleChildren = GetVisibleChildrenOfParent(activeParentItem)
                        ' A digit larger than the visible child count is not handled and falls
                        ' through. For example, with 3 visible children, the 5 key does nothing
                        ' here.
                        If digitIndex <= visibleChildren.Count Then
                            ' Digits are 1-based. Key 1 picks visibleChildren(0).
                            Dim targetTreeItem = visibleChildren(digitIndex - 1)
                            ' Select and execute target child
                            SelectTreeViewItem(targetTreeItem)
                            ExecuteTreeViewItemCommand(targetTreeItem)
                            FocusFirstControlInActiveView()
                            e.Handled = True
                            Return
                        End If
                    End If
                End If
            End If
        End If

        ' 5. Handle internal search textbox keys (Up, Down, Enter, Esc)
        If txtSidebarSearch.IsKeyboardFocusWithin Then
            If actualKey = Key.Up OrElse actualKey = Key.Down Then
                ' Focus sidebar tree items list to allow active Up/Down navigation between search results
                vm.IsKeyboardNavActive = True
                Dim visibleItems = GetVisibleTreeViewItems()
                If visibleItems.Count > 0 Then
                    ' Down enters the list at the first result, Up at the last.
                    Dim firstOrLast = If(actualKey = Key.Down, visibleItems.First(), visibleItems.Last())
                    SelectTreeViewItem(firstOrLast)
                    e.Handled = True
                    Return
                End If
            ElseIf actualKey = Key.Enter Then
                ' Execute action and trigger focus entry into main data entry form
                Dim visibleItems = GetVisibleTreeViewItems()
                If visibleItems.Count > 0 Then
                    ' Enter runs the first visible item, which is the top match of the current
                    ' filter.
                    ExecuteTreeViewItemCommand(visibleItems.First())
                    FocusFirstControlInActiveView()
                    e.Handled = True
                    Return
                End If
            ElseIf actualKey = Key.Escape Then
                ' Clear sidebar search text
                vm.MenuSearchText = ""
                FocusFirstControlInActiveView()
                e.Handled = True
                Return
            End If
        End If

        ' 6. Manage arrow navigation within expanded Sidebar treeview (Left, Right, Home and End
        ' in the search box move its caret)
        If isSidebarFocused AndAlso Not (txtSidebarSearch.IsKeyboardFocusWithin AndAlso
                (actualKey = Key.Left OrElse actualKey = Key.Right OrElse actualKey = Key.Home OrElse actualKey = Key.End)) Then
            vm.IsKeyboardNavActive = True
            Dim visibleItems = GetVisibleTreeViewItems()
            ' With nothing visible the key is not handled and keeps its default behaviour.
            If visibleItems.Count = 0 Then Return

            Dim selectedItem = TryCast(sidebarTreeView.SelectedItem, TreeViewItem)
            If selectedItem Is Nothing Then
                selectedItem = visibleItems.FirstOrDefault(Function(i) i.IsFocused OrElse i.IsSelected)
            End If
            If selectedItem Is Nothing AndAlso visibleItems.Count > 0 Then
                selectedItem = visibleItems(0)
            End If

            Dim index = visibleItems.IndexOf(selectedItem)
            Select Case actualKey
                Case Key.Down
                    ' Down wraps from the last item to the first. An index of -1 (the selection is
                    ' not in the visible list) also starts at the first item.
                    Dim nextIndex = If(index < 0 OrElse index >= visibleItems.Count - 1, 0, index + 1)
                    SelectTreeViewItem(visibleItems(nextIndex))
                    e.Handled = True
                Case Key.Up
                    ' Up from the first item, or with no match (-1), wraps to the last item.
                    Dim prevIndex = If(index <= 0, visibleItems.Count - 1, index - 1)
                    SelectTreeViewItem(visibleItems(prevIndex))
                    e.Handled = True
                Case Key.Right
                    If selectedItem IsNot Nothing Then
                        If selectedItem.HasItems AndAlso Not selectedItem.IsExpanded Then
                            selectedItem.IsExpanded = True
                        ElseIf selectedItem.HasItems AndAlso selectedItem.IsExpanded Then
                            ' On an already expanded group, Right moves to the next visible item,
                            ' which in depth-first order is the group's first child.
                            visibleItems = GetVisibleTreeViewItems()
                            index = visibleItems.IndexOf(selectedItem)
                            If index >= 0 AndAlso index < visibleItems.Count - 1 Then
                                SelectTreeViewItem(visibleItems(index + 1))
                            End If
                        End If
                        e.Handled = True
                    End If
                Case Key.Left
                    If selectedItem IsNot Nothing Then
                        If selectedItem.HasItems AndAlso selectedItem.IsExpanded Then
                            selectedItem.IsExpanded = False
                        Else
                            ' Left on a leaf or a collapsed group moves to its parent. Top-level
                            ' items have no TreeViewItem parent and stay selected.
                            Dim parentItem = GetParentTreeViewItem(selectedItem)
                            If parentItem IsNot Nothing Then
                                SelectTreeViewItem(parentItem)
                            End If
                        End If
                        e.Handled = True
                    End If
                Case Key.Home
                    If visibleItems.Count > 0 Then
                        SelectTreeViewItem(visibleItems.First())
                        e.Handled = True
                    End If
                Case Key.End
                    If visibleItems.Count > 0 Then
                        SelectTreeViewItem(visibleItems.Last())
                        e.Handled = True
                    End If
                Case Key.Enter
                    If selectedItem IsNot Nothing Then
                        ExecuteTreeViewItemCommand(selectedItem)
                        FocusFirstControlInActiveView()
                        e.Handled = True
                    End If
                Case Key.Escape
                    ' Leave the sidebar and return focus to the active view
                    FocusFirstControlInActiveView()
                    e.Handled = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Maps digit keys (1-9) to integer indexes.
    ''' </summary>
    Private Function GetDigitIndex(inputKey As Key) As Integer
        Select Case inputKey
            Case Key.D1, Key.NumPad1 : Return 1
            Case Key.D2, Key.NumPad2 : Return 2
            Case Key.D3, Key.NumPad3 : Return 3
            Case Key.D4, Key.NumPad4 : Return 4
            Case Key.D5, Key.NumPad5 : Return 5
            Case Key.D6, Key.NumPad6 : Return 6
            Case Key.D7, Key.NumPad7 : Return 7
            Case Key.D8, Key.NumPad8 : Return 8
            Case Key.D9, Key.NumPad9 : Return 9
        End Select
        ' 0 means "not a digit key". The 0 key is not mapped.
        Return 0
    End Function

    ''' <summary>
    ''' Retrieves the highlighted or currently expanded parent TreeViewItem to support child shortcuts.
    ''' </summary>
    Private Function FindActiveExpandedParentTreeViewItem() As TreeViewItem
        ' Order of preference: the selected item if it is an expanded group, then the selected
        ' item's expanded parent, then the first expanded, visible top-level group.
        Dim selectedItem = TryCast(sidebarTreeView.SelectedItem, TreeViewItem)
        If selectedItem IsNot Nothing Then
            If selectedItem.HasItems AndAlso selectedItem.IsExpanded Then
                Return selectedItem
            End If
            Dim parentItem = GetParentTreeViewItem(selectedItem)
            If parentItem IsNot Nothing AndAlso parentItem.IsExpanded Then
                Return parentItem
            End If
        End If

        ' If nothing selected, check all top-level screens to find the active expanded one
        For Each topNode In sidebarTreeView.Items
            ' Falls back to the item itself when it is already a TreeViewItem and no container is
            ' reported.
            Dim treeItem = TryCast(sidebarTreeView.ItemContainerGenerator.ContainerFromItem(topNode), TreeViewItem)
            If treeItem Is Nothing AndAlso TypeOf topNode Is TreeViewItem Then
                treeItem = DirectCast(topNode, TreeViewItem)
            End If
            If treeItem IsNot Nothing AndAlso treeItem.HasItems AndAlso treeItem.IsExpanded AndAlso treeItem.Visibility = Visibility.Visible Then
                Return treeItem
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Collects direct children TreeViewItems currently visible on screen and enabled.
    ''' </summary>
    Private Function GetVisibleChildrenOfParent(parentItem As TreeViewItem) As List(Of TreeViewItem)
        Dim children As New List(Of TreeViewItem)()
        If parentItem Is Nothing OrElse Not parentItem.HasItems Then Return children

        For Each item In parentItem.Items
            Dim treeItem = TryCast(parentItem.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
            If treeItem Is Nothing AndAlso TypeOf item Is TreeViewItem Then
                treeItem = DirectCast(item, TreeViewItem)
            End If
            ' Hidden or disabled children are skipped, so the numbering counts only shown, enabled
            ' entries. With children A, hidden B and C, the 2 key selects C.
            If treeItem IsNot Nothing AndAlso treeItem.Visibility = Visibility.Visible AndAlso treeItem.IsEnabled Then
                children.Add(treeItem)
            End If
        Next
        Return children
    End Function

    ''' <summary>
    ''' Sets focus to the selected (or first) visible TreeViewItem inside the sidebar treeview.
    ''' </summary>
    Private Sub FocusSidebarMenu()
        Dim items = GetVisibleTreeViewItems()
        If items.Count > 0 Then
            Dim target = items.FirstOrDefault(Function(i) i.IsSelected)
            If target Is Nothing Then target = items(0)
            SelectTreeViewItem(target)
        Else
            sidebarTreeView.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Focuses, selects, and brings item into view.
    ''' </summary>
    Private Sub SelectTreeViewItem(item As TreeViewItem)
        If item IsNot Nothing Then
            item.IsSelected = True
            item.Focus()
            Keyboard.Focus(item)
            item.BringIntoView()
        End If
    End Sub

    ''' <summary>
    ''' Retrieves a linear list of all visible and focusable TreeViewItems in the sidebar.
    ''' </summary>
    Private Function GetVisibleTreeViewItems() As List(Of TreeViewItem)
        Dim list As New List(Of TreeViewItem)()
        For Each item In sidebarTreeView.Items
            Dim treeItem = TryCast(sidebarTreeView.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
            If treeItem Is Nothing AndAlso TypeOf item Is TreeViewItem Then
                treeItem = DirectCast(item, TreeViewItem)
            End If
            If treeItem IsNot Nothing Then
                CollectVisibleItems(treeItem, list)
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' Recursively scans child items to collect visible elements.
    ''' </summary>
    Private Sub CollectVisibleItems(item As TreeViewItem, list As List(Of TreeViewItem))
        ' A hidden, disabled or non-focusable item is left out together with its whole subtree. A
        ' collapsed group is listed without its children. The result is in depth-first order,
        ' matching the on-screen order.
        If item IsNot Nothing AndAlso item.Visibility = Visibility.Visible AndAlso item.IsEnabled AndAlso item.Focusable Then
            list.Add(item)
            If item.HasItems AndAlso item.IsExpanded Then
                For Each child In item.Items
                    Dim subItem = TryCast(item.ItemContainerGenerator.ContainerFromItem(child), TreeViewItem)
                    If subItem Is Nothing AndAlso TypeOf child Is TreeViewItem Then
                        subItem = DirectCast(child, TreeViewItem)
                    End If
                    If subItem IsNot Nothing Then
                        CollectVisibleItems(subItem, list)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Retrieves parent TreeViewItem from visual tree structure.
    ''' </summary>
    Private Function GetParentTreeViewItem(item As TreeViewItem) As TreeViewItem
        ' Walks the visual tree. For top-level items it reaches the TreeView and beyond without
        ' finding a TreeViewItem and returns Nothing.
        Dim parent = VisualTreeHelper.GetParent(item)
        While parent IsNot Nothing AndAlso Not TypeOf parent Is TreeViewItem
            parent = VisualTreeHelper.GetParent(parent)
        End While
        Return TryCast(parent, TreeViewItem)
    End Function

    ''' <summary>
    ''' Executes the command linked to a selected sidebar TreeViewItem.
    ''' </summary>
    Private Sub ExecuteTreeViewItemCommand(item As TreeViewItem)
        If item IsNot Nothing Then
            ' Look for the first Button inside and invoke its bound command
            Dim button = FindVisualChild(Of Button)(item)
            If button IsNot Nothing AndAlso button.Command IsNot Nothing Then
                ' When the command exists but cannot execute, nothing happens. The expand toggle
                ' applies only when no command is found.
                If button.Command.CanExecute(button.CommandParameter) Then
                    button.Command.Execute(button.CommandParameter)
                End If
            ElseIf item.HasItems Then
                ' If the command is missing, expand/collapse its node
                item.IsExpanded = Not item.IsExpanded
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the first focusable input control (TextBox, ComboBox, etc.) inside the active view.
    ''' </summary>
    Public Sub FocusFirstControlInActiveView()
        Try
            Dim vm = TryCast(DataContext, MainViewModel)
            ' Keyboard-nav mode is cleared even when no control is found to focus.
            If vm IsNot Nothing Then vm.IsKeyboardNavActive = False
            If mainContentControl Is Nothing Then Return

            Dim firstControl = FindFirstInputControl(mainContentControl)
            If firstControl IsNot Nothing Then
                firstControl.Focus()
                Keyboard.Focus(firstControl)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Recursively searches for the first visible, enabled, and focusable Control.
    ''' </summary>
    Private Function FindFirstInputControl(parent As DependencyObject) As Control
        If parent Is Nothing Then Return Nothing
        Dim childrenCount = VisualTreeHelper.GetChildrenCount(parent)

        ' First priority: focus form inputs (TextBox, PasswordBox, ComboBox, DatePicker)
        For i As Integer = 0 To childrenCount - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim control = TryCast(child, Control)
            If control IsNot Nothing AndAlso control.IsEnabled AndAlso control.IsVisible AndAlso control.Focusable Then
                ' Only these input types count in the first pass. DatePicker is included so
                ' date-first forms get focus.
                If TypeOf control Is TextBox OrElse TypeOf control Is PasswordBox OrElse TypeOf control Is ComboBox OrElse TypeOf control Is DatePicker Then
                    Return control
                End If
            End If
            Dim subSearch = FindFirstInputControl(child)
            If subSearch IsNot Nothing Then
                Return subSearch
            End If
        Next

        ' Second priority: focus buttons or checkboxes if no inputs are found
        For i As Integer = 0 To childrenCount - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim control = TryCast(child, Control)
            If control IsNot Nothing AndAlso control.IsEnabled AndAlso control.IsVisible AndAlso control.Focusable Then
                If Not TypeOf control Is UserControl AndAlso Not TypeOf control Is ContentControl Then
                    Return control
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Recursively searches for first child of type T.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            ' TypeOf also matches subclasses of T.
            If TypeOf child Is T Then
                Return DirectCast(child, T)
            End If
            Dim result = FindVisualChild(Of T)(child)
            If result IsNot Nothing Then
                Return result
            End If
        Next
        Return Nothing
    End Function

    Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        ' During sign-out this close must never be cancelled or prompted: the backup window is
        ' closed and the method returns before any confirmation.
        If IsSigningOut Then
            ' Silently force close the backup window without prompts
            DatabaseBackupWindow.ForceClose()
            Return
        End If

        ' Check pending live backup state before proceeding with final close
        If Not DatabaseBackupWindow.CheckAndEnforceCloseForAction("exiting the application") Then
            e.Cancel = True
            Return
        End If

        ' Ask user for confirmation before closing the main application
        If CustomMessageBox.ShowBox("Are you sure you want to exit from the Application?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Confirm Application Exit", Nothing) <> MsgBoxResult.Yes Then
            e.Cancel = True
        Else
            ' Close the backup window before full exit
            DatabaseBackupWindow.ForceClose()
        End If
    End Sub
End Class

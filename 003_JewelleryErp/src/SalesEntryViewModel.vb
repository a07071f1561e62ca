' Backs a sales entry screen with lookup lists, the barcode (issue) rows, summary and service
' grids, the button commands, and flags derived from BillCategory that switch diamond, old-metal
' and add-weight behaviour. Each category flag first tries cheap checks on the name text and
' DataCache, then falls back to a GET_CATEGORY_META query through ExecuteSalesGeneral, and any
' error there reads as False. Whether the summary grid can be edited depends on
' IsBarcodeGridEmpty. OpenServiceModal picks a row and shows SalesServiceModalWindow bound to this
' view model. On OK it writes ServicesTotalValue into that row's OthChg and calls UpdateTotals,
' and on cancel it trims blank service rows.
Imports JewelleryErp.BizObjs
Imports JewelleryErp.ProductsBiz
Imports JewelleryErp.SalesBiz
Imports JewelleryErp.LocationsBiz
Imports JewelleryErp.CustomersBiz
Imports JewelleryErp.SuppliersBiz
Imports JewelleryErp.SettingsBiz
Imports JewelleryErp.AccountsBiz
Imports GarsaVia
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports iTextsharp, iTextsharp.text
Imports System.Drawing.Printing
Imports System.Data
Imports MySql.Data.MySqlClient
Imports GarsaVia.DBHelper
Imports System.Text.Json

Imports JewelleryErp.ReportsBiz

Imports System.Security.Cryptography
Imports System.Windows.Threading

Partial Public Class SalesEntryViewModel
    Inherits ViewModelBase

#Region "Return to Report Support"

    ' Returns action to return to report
    Public Property ReturnToReportAction As System.Action

    ''' <summary>
    ''' Exposes _isRecalling with no setter and raises no change notification of its own.
    ''' </summary>
    Public ReadOnly Property IsRecalling As Boolean
        Get
            Return _isRecalling
        End Get
    End Property

#End Region

#Region "UI State Properties"

    ' ========== TAB CONTROL ==========
    Public Property SelectedTabIndex As Integer
        Get
            Return _selectedTabIndex
        End Get
        Set(value As Integer)
            ' Goes through SetProperty with the property's name, unlike the lookup-list setters
            ' below, which assign their fields directly.
            SetProperty(_selectedTabIndex, value, "SelectedTabIndex")
        End Set
    End Property

#End Region

#Region "Core Properties"

    Private _selectedSupplier As SupplierItem

    Private _selectedIssueType As SalesTypeItem
    Private _selectedPurpose As SalesPurposeItem

    ' Saving Status
    Public Property IsSaving As Boolean
    Get
        Return _isSaving
    End Get
    Set(value As Boolean)
        SetProperty(_isSaving, value, "IsSaving")
    End Set
End Property

Public Property SavingStatusMessage As String
    Get
        Return _savingStatusMessage
    End Get
    Set(value As String)
        SetProperty(_savingStatusMessage, value, "SavingStatusMessage")
    End Set
End Property

' Address Properties (Top Section)

        ' Shipping/Delivery Address
        Private _selectedShippingSupplier As SupplierItem

        ' Transport Details
        Private _lrDate As Date?

        ' Totals Properties

        ' RoundOff Properties

        ' Saving Status Properties

    'COLLECTIONS FOR ITEMS GRID
    Private _SuppliersList As List(Of SupplierItem)
    Private _IssueTypesList As ObservableCollection(Of SalesTypeItem)
    Private _PurposesList As ObservableCollection(Of SalesPurposeItem)
    Private _MetalsList As ObservableCollection(Of String)
    Private _ItemsList As ObservableCollection(Of String)
    Private _MakesList As ObservableCollection(Of String)
    Private _PuritiesList As ObservableCollection(Of String)
    Private _PuritiesTable As DataTable
    Private _VehicleTypesList As ObservableCollection(Of String)

    Private _IssueRows As ObservableCollection(Of SalesRowViewModel)
    Private _SelectedRow As SalesRowViewModel

    ''' <summary>
    ''' These list setters store the new reference without SetProperty, so replacing a whole list
    ''' raises no property-changed event from these setters.
    ''' </summary>
    Public Property SuppliersList As List(Of SupplierItem)
        Get
            Return _SuppliersList
        End Get
        Set(value As List(Of SupplierItem))
            _SuppliersList = value
        End Set
    End Property

    Public Property IssueTypesList As ObservableCollection(Of SalesTypeItem)
        Get
            Return _IssueTypesList
        End Get
        Set(value As ObservableCollection(Of SalesTypeItem))
            _IssueTypesList = value
        End Set
    End Property

    Public Property PurposesList As ObservableCollection(Of SalesPurposeItem)
        Get
            Return _PurposesList
        End Get
        Set(value As ObservableCollection(Of SalesPurposeItem))
            _PurposesList = value
        End Set
    End Property

    Public Property MetalsList As ObservableCollection(Of String)
        Get
            Return _MetalsList
        End Get
        Set(value As ObservableCollection(Of String))
            _MetalsList = value
        End Set
    End Property

    Public Property ItemsList As ObservableCollection(Of String)
        Get
            Return _ItemsList
        End Get
        Set(value As ObservableCollection(Of String))
            _ItemsList = value
        End Set
    End Property

    Public Property MakesList As ObservableCollection(Of String)
        Get
            Return _MakesList
        End Get
        Set(value As ObservableCollection(Of String))
            _MakesList = value
        End Set
    End Property

    Public Property PuritiesList As ObservableCollection(Of String)
        Get
            Return _PuritiesList
        End Get
        Set(value As ObservableCollection(Of String))
            _PuritiesList = value
        End Set
    End Property

    Public Property PuritiesTable As DataTable
        Get
            Return _PuritiesTable
        End Get
        Set(value As DataTable)
            _PuritiesTable = value
        End Set
    End Property

    Public Property VehicleTypesList As ObservableCollection(Of String)
        Get
            Return _VehicleTypesList
        End Get
        Set(value As ObservableCollection(Of String))
            _VehicleTypesList = value
        End Set
    End Property

    ''' <summary>
    ''' IssueRows holds the barcode grid's rows; its setter, like the lookup lists, assigns the
    ''' field directly without notification.
    ''' </summary>
    Public Property IssueRows As ObservableCollection(Of SalesRowViewModel)
        Get
            Return _IssueRows
        End Get
        Set(value As ObservableCollection(Of SalesRowViewModel))
            _IssueRows = value
        End Set
    End Property

    Public Property SelectedRow As SalesRowViewModel
        Get
            Return _SelectedRow
        End Get
        Set(value As SalesRowViewModel)
            _SelectedRow = value
        End Set
    End Property

    ' == Requested Summary Properties ==
    Public Property SummaryRows As ObservableCollection(Of SalesSummaryRowViewModel)
        Get
            Return _summaryRows
        End Get
        Set(value As ObservableCollection(Of SalesSummaryRowViewModel))
            ' Unlike IssueRows, replacing the summary collection goes through SetProperty.
            SetProperty(_summaryRows, value, "SummaryRows")
        End Set
    End Property

    ' ReadOnly if barcode grid has rows
    Public ReadOnly Property IsSummaryGridReadOnly As Boolean
        Get
            ' IsSummaryGridReadOnly and CanEditSummaryGrid are exact opposites and are recomputed
            ' from IsBarcodeGridEmpty on every read, so bindings see a new value only when
            ' something raises these names.
            Return Not IsBarcodeGridEmpty()
        End Get
    End Property

    ' Editable if barcode grid is empty
    Public ReadOnly Property CanEditSummaryGrid As Boolean
        Get
            Return IsBarcodeGridEmpty()
        End Get
    End Property
    ' =========================================================

    Public Property SalesItemSummaryRows As ObservableCollection(Of SalesItemSummaryRow)
        Get
            Return _SalesItemSummaryRows
        End Get
        Set(value As ObservableCollection(Of SalesItemSummaryRow))
            SetProperty(_SalesItemSummaryRows, value, "SalesItemSummaryRows")
        End Set
    End Property

    ''' <summary>
    ''' Same collection instance as SalesItemSummaryRows; it has no setter and is not named by that
    ''' property's SetProperty call.
    ''' </summary>
    Public ReadOnly Property ItemSummaryRows As ObservableCollection(Of SalesItemSummaryRow)
        Get
            Return _SalesItemSummaryRows
        End Get
    End Property

    ' Total Tagwt
    Public Property TotalTagwt As Decimal
        Get
            Return _totalTagwt
        End Get
        Set(value As Decimal)
            SetProperty(_totalTagwt, value, "TotalTagwt")
        End Set
    End Property

    ' Packet Weight
    Public Property PacketWeight As Decimal
        Get
            Return _packetWeight
        End Get
        Set(value As Decimal)
            SetProperty(_packetWeight, value, "PacketWeight")
        End Set
    End Property

    'COLLECTION FOR SERVICE GRID
    Private _ServiceRows As ObservableCollection(Of SalesServiceRowViewModel)
    Private _selectedServiceRow As SalesServiceRowViewModel
    Private _ServicesList As ObservableCollection(Of String)
    Private _ServicesTable As DataTable

    Public Property ServiceRows As ObservableCollection(Of SalesServiceRowViewModel)
        Get
            Return _ServiceRows
        End Get
        Set(value As ObservableCollection(Of SalesServiceRowViewModel))
            _ServiceRows = value
        End Set
    End Property

    Public Property SelectedServiceRow As SalesServiceRowViewModel
        Get
            Return _selectedServiceRow
        End Get
        Set(value As SalesServiceRowViewModel)
            ' Selection goes through SetProperty, while replacing ServiceRows itself does not.
            SetProperty(_selectedServiceRow, value, "SelectedServiceRow")
        End Set
    End Property

    Public Property ServicesList As ObservableCollection(Of String)
        Get
            Return _ServicesList
        End Get
        Set(value As ObservableCollection(Of String))
            _ServicesList = value
        End Set
    End Property

    Public Property ServicesTable As DataTable
        Get
            Return _ServicesTable
        End Get
        Set(value As DataTable)
            _ServicesTable = value
        End Set
    End Property

    ''' <summary>
    ''' The service window's grid columns over SalesServiceRowViewModel. Its code-behind finds them
    ''' by header or position (0 service, 2 GST %, 3 value, 4 CGST, 5 SGST, 7 Rdof) and reads the
    ''' ComboBox or TextBox of the cell being edited. Built anew on each read: a column belongs to one
    ''' grid, and each opening of the window is a new grid.
    ''' </summary>
    Public ReadOnly Property SalesServiceColumns As ObservableCollection(Of DataGridColumn)
        Get
            ' Nothing as format leaves the service name unformatted instead of the default "N2".
            Dim service = ServiceColumn("Services", "Service", False, Nothing)
            Dim combo As New FrameworkElementFactory(GetType(ComboBox))
            combo.SetValue(ComboBox.IsEditableProperty, True)
            ' The editable combo offers ServicesList but still accepts typed names, and the
            ' PropertyChanged trigger pushes each keystroke into the row's Service.
            combo.SetValue(ComboBox.ItemsSourceProperty, ServicesList)
            combo.SetBinding(ComboBox.TextProperty, New Binding("Service") With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
            service.CellEditingTemplate = New DataTemplate With {.VisualTree = combo}
            ' The delete button is the window's own DeleteButtonTemplate, found from the cell.
            Dim delete As New FrameworkElementFactory(GetType(ContentControl))
            ' A Binding with no path hands the whole row to the delete template, so its button
            ' works on that row.
            delete.SetBinding(ContentControl.ContentProperty, New Binding())
            ' Resolved by key through the cell's resource lookup at run time, which is how the
            ' window's own DeleteButtonTemplate is found.
            delete.SetResourceReference(ContentControl.ContentTemplateProperty, "DeleteButtonTemplate")
            ' Column order is part of the contract with the window's code-behind, which finds
            ' columns by index: 0 service, 1 bill no, 2 GST %, 3 value, 4 CGST, 5 SGST, 6 total, 7
            ' Rdof, 8 net amount, 9 delete. Inserting a column before 7 shifts those indexes.
            Return New ObservableCollection(Of DataGridColumn) From {
                service, ServiceColumn("Bill No", "BillNo", False, Nothing), ServiceColumn("GST %", "GstPer", False),
                ServiceColumn("Value", "Value", False), ServiceColumn(ServiceCGSTHeader, "CGST", False),
                ServiceColumn(ServiceSGSTHeader, "SGST", False), ServiceColumn("Total", "Total", True),
                ServiceColumn("Rdof", "Rdof", False), ServiceColumn("Net Amount", "NetAmount", True),
                New DataGridTemplateColumn With {.IsReadOnly = True, .Width = DataGridLength.Auto, .CellTemplate = New DataTemplate With {.VisualTree = delete}}}
        End Get
    End Property

    ''' <summary>A service grid column: the value shown as text and, unless read-only, edited in a TextBox.</summary>
    Private Function ServiceColumn(header As String, path As String, isReadOnly As Boolean, Optional format As String = "N2") As DataGridTemplateColumn
        ' Read mode shows a formatted TextBlock. With "N2", a value of 1234.5 displays as 1,234.50
        ' under an en-US culture.
        Dim text As New FrameworkElementFactory(GetType(TextBlock))
        text.SetBinding(TextBlock.TextProperty, New Binding(path) With {.StringFormat = format})
        ' Star width 1 gives every such column an equal share of the leftover width.
        ' SortMemberPath lets header clicks sort by the bound property.
        Dim column As New DataGridTemplateColumn With {.Header = header, .SortMemberPath = path, .IsReadOnly = isReadOnly,
            .Width = New DataGridLength(1, DataGridLengthUnitType.Star), .CellTemplate = New DataTemplate With {.VisualTree = text}}
        ' Read-only columns (Total, Net Amount) get no editing template, so they only display
        ' values.
        If Not isReadOnly Then
            ' The edit box uses the same format and writes through on every keystroke, so values
            ' recompute while the user types.
            Dim edit As New FrameworkElementFactory(GetType(TextBox))
            edit.SetBinding(TextBox.TextProperty, New Binding(path) With {.StringFormat = format, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
            column.CellEditingTemplate = New DataTemplate With {.VisualTree = edit}
        End If
        Return column
    End Function

    '------------------------------------------------------------------------

    ' =========================================================
    ' ADDRESS SECTION (Billing Address)
    ' =========================================================

    ' =========================================================
    ' SHIPPING & TRANSPORT SECTION (Logistics)
    ' =========================================================


    ' =========================================================
    ' ITEMS SECTION - Calculated totals
    ' =========================================================

    ' =========================================================
    ' SERVICES SECTION - Accumulated sums for GST and Taxable value
    ' =========================================================
    Private _servicesTotalsCollection As List(Of SalesEntryViewModel)

    ' =========================================================
    ' RELAY COMMANDS - Assigned to UI Buttons
    ' =========================================================
    Property NewCommand As RelayCommand
    Property SaveCommand As RelayCommand
    Property AddRowCommand As RelayCommand
    Property RemoveRowCommand As RelayCommand
    Property RemoveSummaryRowCommand As RelayCommand
    Property AddServiceRowCommand As RelayCommand
    Property RemoveServiceRowCommand As RelayCommand
    Property ClearGridEntriesCommand As RelayCommand
    Property CloseCommand As RelayCommand
    Property OpenShippingDetailsCommand As RelayCommand
    Property FetchRemoteDiamondBarcodeCommand As RelayCommand

    ''' <summary>
    ''' ShippingLedgerList and SelectedShippingLedger are Object-typed aliases over the supplier
    ''' list and SelectedShippingSupplier.
    ''' </summary>
    Public ReadOnly Property ShippingLedgerList As Object
        Get
            Return SuppliersList
        End Get
    End Property

    Public Property SelectedShippingLedger As Object
        Get
            Return SelectedShippingSupplier
        End Get
        Set(value As Object)
            ' CType throws InvalidCastException for anything that is not a SupplierItem; Nothing
            ' passes through and clears the selection.
            SelectedShippingSupplier = CType(value, SupplierItem)
            OnPropertyChanged("SelectedShippingLedger")
        End Set
    End Property
    Property OpenServiceModalCommand As RelayCommand


    ''' <summary>
    ''' The setter does nothing, so only the getter's checks decide this flag.
    ''' </summary>
    Public Property IsDiamondCategory As Boolean
        Get
            ' A blank or Nothing category is never diamond and skips every lookup.
            If String.IsNullOrWhiteSpace(BillCategory) Then Return False
            Dim catUpper As String = BillCategory.Trim().ToUpper()
            ' Matching is on the upper-cased trimmed name, so "Polki Set" becomes "POLKI SET" and
            ' is true without touching the cache or database.
            If catUpper.Contains("DIAMOND") OrElse catUpper.Contains("POLKI") Then Return True
            ' DataCache receives the upper-cased name, while the query below sends BillCategory as
            ' typed.
            If DataCache.IsDiamondCategory(catUpper) Then Return True
            Try
                ' Reached on every read whose earlier checks fail, so each read of this property,
                ' including from StwtHeader and HasDiamondCategory, may cost a database round
                ' trip.
                Dim meta As DataTable = ExecuteSalesGeneral("GET_CATEGORY_META", New With {.CategoryName = BillCategory})
                ' Only a non-null IsDiamond in the first returned row decides the result; any
                ' nonzero integer means diamond.
                If meta IsNot Nothing AndAlso meta.Rows.Count > 0 AndAlso meta.Columns.Contains("IsDiamond") AndAlso Not IsDBNull(meta.Rows(0)("IsDiamond")) Then
                    Return Convert.ToInt32(meta.Rows(0)("IsDiamond")) <> 0
                End If
            Catch
            End Try
            ' No match, an empty result, or a swallowed exception all land here as False.
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the bill category or a newly added weighed row points to diamond;
    ''' OpenServiceModal makes its own check.
    ''' </summary>
    Public Function HasDiamondCategory() As Boolean

        ' 1. Primary Category
        If IsDiamondCategory Then Return True

        ' 2. Check Newly Added Items based on Grid State
        If IsBarcodeGridEmpty() Then
            ' If Barcode Grid is empty, check Summary Rows
            If SummaryRows IsNot Nothing Then
                For Each r In SummaryRows
                    ' Only rows carrying gross weight count. A summary row flagged diamond with
                    ' Grwt 0 is skipped.
                    If r.Grwt > 0 Then
                        If r.IsDiamondCategory Then
                            Return True
                        End If
                    End If
                Next
            End If
        Else
            ' If Barcode Grid is not empty, check Issue Rows
            If IssueRows IsNot Nothing Then
                ' Issue rows qualify by gross weight or by a unit count, so a piece-counted row
                ' with Grwt 0 still counts.
                For Each r In IssueRows
                    If r.Grwt > 0 OrElse r.Unit > 0 Then
                        If IsDiamondCategory Then
                            Return True
                        End If
                    End If
                Next
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' The setter ignores assignments, and the getter checks the platinum name rule, then the
    ''' cached categories table, then the database.
    ''' </summary>
    Property IsAlloyVisible As Boolean
        Get
            If String.IsNullOrWhiteSpace(BillCategory) Then Return False
            Dim cUpper As String = BillCategory.Trim().ToUpper()
            ' PLATINUM is a metal category in this context - always allow weight edits
            If cUpper.Contains("PLATINUM") Then Return True
            Try
                If DataCache.CategoriesTable IsNot Nothing Then
                    ' Single quotes are doubled for DataTable.Select filter syntax, so "Men's
                    ' Ring" becomes CategoryName = 'Men''s Ring'.
                    Dim pattern As String = String.Format("CategoryName = '{0}'", BillCategory.Replace("'", "''"))
                    Dim matchRows As System.Data.DataRow() = DataCache.CategoriesTable.Select(pattern)
                    ' Select matches the whole name exactly, unlike the substring test for
                    ' PLATINUM above.
                    If matchRows.Length > 0 Then
                        Dim rowCat As System.Data.DataRow = matchRows(0)
                        If rowCat.Table.Columns.Contains("AllowAddWeight") AndAlso Not IsDBNull(rowCat("AllowAddWeight")) Then
                            ' A cached non-null AllowAddWeight ends the check either way, so a
                            ' cached 0 returns False without querying the database.
                            Return (Convert.ToBoolean(rowCat("AllowAddWeight")) OrElse Convert.ToInt32(rowCat("AllowAddWeight")) = 1)
                        End If
                    End If
                End If
                ' Runs only when the category is missing from the cache or its AllowAddWeight is
                ' absent or null.
                Dim meta As DataTable = ExecuteSalesGeneral("GET_CATEGORY_META", New With {.CategoryName = BillCategory})
                If meta IsNot Nothing AndAlso meta.Rows.Count > 0 AndAlso meta.Columns.Contains("AllowAddWeight") AndAlso Not IsDBNull(meta.Rows(0)("AllowAddWeight")) Then
                    Return Convert.ToInt32(meta.Rows(0)("AllowAddWeight")) <> 0
                End If
            Catch
            End Try
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property


    ''' <summary>
    ''' Header text follows IsDiamondCategory on every read, so it can trigger the same database
    ''' fallback.
    ''' </summary>
    Public ReadOnly Property StwtHeader As String
        Get
            Return If(IsDiamondCategory, "Sct", "Stwt")
        End Get
    End Property

    ''' <summary>
    ''' The setter ignores assignments. "OLD" from DataCache, the cached CategoryType, or the query
    ''' makes this True.
    ''' </summary>
    Public Property IsOldCategory As Boolean
        Get
            If String.IsNullOrWhiteSpace(BillCategory) Then Return False
            ' DataCache gets the name as typed, not upper-cased as in IsDiamondCategory.
            If DataCache.IsOldCategory(BillCategory) Then Return True
            Try
                If DataCache.CategoriesTable IsNot Nothing Then
                    Dim pattern As String = String.Format("CategoryName = '{0}'", BillCategory.Replace("'", "''"))
                    Dim rows() As DataRow = DataCache.CategoriesTable.Select(pattern)
                    If rows.Length > 0 AndAlso DataCache.CategoriesTable.Columns.Contains("CategoryType") Then
                        ' Comparison trims and upper-cases, so " old " matches. A cached type
                        ' other than OLD does not end the check, and the query below still runs.
                        If rows(0)("CategoryType").ToString().Trim().ToUpper() = "OLD" Then Return True
                    End If
                End If
                ' Reached for every category not found to be OLD, so a read for a non-old bill
                ' always queries the database when the earlier checks pass without error.
                Dim meta As DataTable = ExecuteSalesGeneral("GET_CATEGORY_META", New With {.CategoryName = BillCategory})
                If meta IsNot Nothing AndAlso meta.Rows.Count > 0 AndAlso meta.Columns.Contains("CategoryType") Then
                    If Not IsDBNull(meta.Rows(0)("CategoryType")) Then
                        If meta.Rows(0)("CategoryType").ToString().Trim().ToUpper() = "OLD" Then Return True
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Net weight is editable only for old-metal categories; IsNtwtReadOnly below is the plain
    ''' inverse for bindings that need a read-only flag.
    ''' </summary>
    Public ReadOnly Property IsNtwtEditable As Boolean
        Get
            Return IsOldCategory
        End Get
    End Property

    Public ReadOnly Property IsNtwtReadOnly As Boolean
        Get
            Return Not IsNtwtEditable
        End Get
    End Property


    Public Property ItemsTotalOthChg As Decimal
        Get
            Return _itemsTotalOthChg
        End Get
        Set(value As Decimal)
            SetProperty(_itemsTotalOthChg, value, "ItemsTotalOthChg")
        End Set
    End Property

    ''' <summary>
    ''' Takes the row from the command parameter, or falls back to the current selection, preferring
    ''' a selected summary row over a selected barcode row.
    ''' </summary>
    Private Sub OpenServiceModal(row As Object)

        ' Any exception, from the window or from the row updates, is swallowed, and the call
        ' simply ends.
        Try

            If row Is Nothing Then
                If SelectedSummaryRow IsNot Nothing Then
                    row = SelectedSummaryRow
                ElseIf SelectedRow IsNot Nothing Then
                    row = SelectedRow
                End If
            End If

            ' Defaults mean an argument that is neither row type leaves rowGrwt at 0, so the guard
            ' below returns without opening anything.
            Dim isDia As Boolean = False
            Dim rowGrwt As Decimal = 0D

            ' Summary rows carry their own diamond flag; barcode rows fall back to the bill-level
            ' IsDiamondCategory.
            Dim summaryRowObj As SalesSummaryRowViewModel = TryCast(row, SalesSummaryRowViewModel)
            If summaryRowObj IsNot Nothing Then
                isDia = summaryRowObj.IsDiamondCategory
                rowGrwt = summaryRowObj.Grwt
            Else
                Dim issueRowObj As SalesRowViewModel = TryCast(row, SalesRowViewModel)
                If issueRowObj IsNot Nothing Then
                    isDia = IsDiamondCategory
                    rowGrwt = issueRowObj.Grwt
                Else
                    isDia = IsDiamondCategory
                End If
            End If

            ' The modal opens only for a diamond row with positive gross weight. A diamond summary
            ' row with Grwt 0, or a non-diamond row of any weight, returns here.
            If Not isDia OrElse rowGrwt <= 0 Then Return

            ' Leaves a blank service row in the grid before the window opens.
            EnsureEmptyServiceRow()
            ' The window shares this view model, so its edits go straight into ServiceRows and
            ' stay even when the dialog is cancelled.
            Dim win As New SalesServiceModalWindow() With {.Owner = System.Windows.Application.Current.MainWindow, .DataContext = Me}
            Dim res = win.ShowDialog()
            ' ShowDialog returns a nullable Boolean. Only an explicit True is treated as OK; False
            ' or Nothing takes the cancel branch.
            If res = True Then


                If row IsNot Nothing Then
                    Dim rowSummaryObj As SalesSummaryRowViewModel = TryCast(row, SalesSummaryRowViewModel)
                    If rowSummaryObj IsNot Nothing Then
                        ' Assignment, not addition, so confirming the modal again replaces the
                        ' row's earlier other charge with the current ServicesTotalValue.
                        rowSummaryObj.OthChg = ServicesTotalValue
                    Else
                        Dim rowIssueObj As SalesRowViewModel = TryCast(row, SalesRowViewModel)
                        If rowIssueObj IsNot Nothing Then
                            rowIssueObj.OthChg = ServicesTotalValue
                        End If
                    End If
                End If

                ' Re-run after OthChg changes so bill totals include the new charge.
                UpdateTotals()
            Else

                ' Cancel keeps entered services and removes only blank rows.
                If ServiceRows IsNot Nothing Then
                    ' Walking backwards keeps RemoveAt from shifting rows not yet visited. With
                    ' [filled, blank, blank], indexes 2 and 1 are removed and the filled row
                    ' stays.
                    For i = ServiceRows.Count - 1 To 0 Step -1
                        Dim r = ServiceRows(i)
                        ' A row counts as blank only with no service text and a Value of exactly
                        ' 0. Count > 1 keeps one row, so [blank, blank] ends with a single blank
                        ' row.
                        If String.IsNullOrWhiteSpace(r.Service) AndAlso r.Value = 0 Then
                            If ServiceRows.Count > 1 Then ServiceRows.RemoveAt(i)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Opens the shipping window modally over the main window and bound to this view model, so its
    ''' edits land directly in these properties.
    ''' </summary>
    Private Sub OpenShippingDetails()
        Dim win As New ShippingDetailsWindow() With {
        .Owner = System.Windows.Application.Current.MainWindow,
        .DataContext = Me
        }
        ' The dialog result is ignored; whatever the window changed before closing stays.
        win.ShowDialog()
    End Sub

    ' =====================================================
    ' ID TRACKERS - Stores DB IDs for update vs insert logic
    ' =====================================================

#End Region

End Class

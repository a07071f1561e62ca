' Drives the rate fixing screen through a chain of property setters: choosing a supplier loads
' that supplier's unfixed purchases, choosing a purchase row fills the quantity and rates, and any
' change to quantity or either rate recomputes the values and the rate difference. Every database
' call goes through DBHelper.ExecuteRatefixing or ExecuteRatefixingScalar, with an operation name
' as the first argument. The constructor runs the schema check, then loads suppliers, then fetches
' a document number. A save validates the entry, sends every header and entry field in one
' SAVE_FIXING call, and then prepares a new document number and reloads the purchases.
Imports System.Windows

Imports GarsaVia

''' <summary>
''' ViewModel for managing Purchase Fixing operations.
''' Uses <c>DBHelper</c> for all data access / mutations.
''' </summary>
Partial Public Class RateFixingViewModel
    Inherits ViewModelBase


#Region "Header Properties"

    ''' <summary>
    ''' Filled by GenerateFixingDocNo, both at construction and after each successful save or clear.
    ''' </summary>
    Private _fixingDocNo As String = ""
    Public Property FixingDocNo As String
        Get
            Return _fixingDocNo
        End Get
        Set(value As String)
            SetProperty(_fixingDocNo, value, "FixingDocNo")
        End Set
    End Property

    ''' <summary>
    ''' Starts as today's date; on save it is sent as yyyy-MM-dd text.
    ''' </summary>
    Private _fixingDate As Date = Date.Today
    Public Property FixingDate As Date
        Get
            Return _fixingDate
        End Get
        Set(value As Date)
            SetProperty(_fixingDate, value, "FixingDate")
        End Set
    End Property

#End Region

#Region "Supplier Properties"

    Private _suppliersList As List(Of SupplierItem)
    Public Property SuppliersList As List(Of SupplierItem)
        Get
            Return _suppliersList
        End Get
        Set(value As List(Of SupplierItem))
            SetProperty(_suppliersList, value, "SuppliersList")
        End Set
    End Property

    Private _selectedSupplier As SupplierItem
    Public Property SelectedSupplier As SupplierItem
        Get
            Return _selectedSupplier
        End Get
        Set(value As SupplierItem)
            ' The unfixed purchases are reloaded only when SetProperty reports True, so assigning
            ' the same supplier again does not hit the database.
            If SetProperty(_selectedSupplier, value, "SelectedSupplier") Then
                LoadUnfixedPurchases()
            End If
        End Set
    End Property

    Private _supplierRef As String = ""
    Public Property SupplierRef As String
        Get
            Return _supplierRef
        End Get
        Set(value As String)
            SetProperty(_supplierRef, value, "SupplierRef")
        End Set
    End Property

    Private _remarks As String = ""
    Public Property Remarks As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            SetProperty(_remarks, value, "Remarks")
        End Set
    End Property

#End Region

#Region "Unfixed Purchases"

    Private _unfixedPurchases As DataTable
    Public Property UnfixedPurchases As DataTable
        Get
            Return _unfixedPurchases
        End Get
        Set(value As DataTable)
            SetProperty(_unfixedPurchases, value, "UnfixedPurchases")
        End Set
    End Property

    Private _selectedPurchaseRow As DataRowView
    Public Property SelectedPurchaseRow As DataRowView
        Get
            Return _selectedPurchaseRow
        End Get
        Set(value As DataRowView)
            ' Selecting a row copies its quantity and rate into the entry fields; clearing the
            ' selection empties them.
            If SetProperty(_selectedPurchaseRow, value, "SelectedPurchaseRow") Then
                OnPurchaseRowSelected()
            End If
        End Set
    End Property

#End Region

#Region "Entry Properties"

    Private _fixedQty As Decimal = 0D
    Public Property FixedQty As Decimal
        Get
            Return _fixedQty
        End Get
        Set(value As Decimal)
            ' FixedQty, ProvisionalRate and FinalRate each recalculate when set, so one assignment
            ' updates the values and the difference shown.
            If SetProperty(_fixedQty, value, "FixedQty") Then
                RecalculateValues()
            End If
        End Set
    End Property

    Private _provisionalRate As Decimal = 0D
    Public Property ProvisionalRate As Decimal
        Get
            Return _provisionalRate
        End Get
        Set(value As Decimal)
            If SetProperty(_provisionalRate, value, "ProvisionalRate") Then
                RecalculateValues()
            End If
        End Set
    End Property

    Private _finalRate As Decimal = 0D
    Public Property FinalRate As Decimal
        Get
            Return _finalRate
        End Get
        Set(value As Decimal)
            If SetProperty(_finalRate, value, "FinalRate") Then
                RecalculateValues()
            End If
        End Set
    End Property

    ' Derived properties
    Private _provisionalValue As Decimal = 0D
    ''' <summary>
    ''' ProvisionalValue, FinalValue and RateDiffAmount are written by RecalculateValues and are
    ''' sent to the save call exactly as displayed.
    ''' </summary>
    Public Property ProvisionalValue As Decimal
        Get
            Return _provisionalValue
        End Get
        Set(value As Decimal)
            SetProperty(_provisionalValue, value, "ProvisionalValue")
        End Set
    End Property

    Private _finalValue As Decimal = 0D
    Public Property FinalValue As Decimal
        Get
            Return _finalValue
        End Get
        Set(value As Decimal)
            SetProperty(_finalValue, value, "FinalValue")
        End Set
    End Property

    Private _rateDiffAmount As Decimal = 0D
    Public Property RateDiffAmount As Decimal
        Get
            Return _rateDiffAmount
        End Get
        Set(value As Decimal)
            SetProperty(_rateDiffAmount, value, "RateDiffAmount")
        End Set
    End Property

    ''' <summary>
    ''' Holds either INCREASE or DECREASE, chosen by the sign of the value difference in
    ''' RecalculateValues.
    ''' </summary>
    Private _diffType As String = "INCREASE"
    Public Property DiffType As String
        Get
            Return _diffType
        End Get
        Set(value As String)
            SetProperty(_diffType, value, "DiffType")
        End Set
    End Property

    ''' <summary>
    ''' This shorter text appears only at start-up and after ClearEntryFields; RecalculateValues
    ''' always sets one of the longer "Payable" texts.
    ''' </summary>
    Private _diffTypeText As String = "Rate Difference (Increase)"
    Public Property DiffTypeText As String
        Get
            Return _diffTypeText
        End Get
        Set(value As String)
            SetProperty(_diffTypeText, value, "DiffTypeText")
        End Set
    End Property

#End Region

#Region "Commands"

    Public Property SaveFixingCommand As RelayCommand
    Public Property ClearCommand As RelayCommand
    Public Property RefreshCommand As RelayCommand

#End Region

#Region "Constructor"

    Public Sub New()

        SaveFixingCommand = New RelayCommand(AddressOf ExecuteSaveFixing)
        ClearCommand = New RelayCommand(AddressOf ClearForm)
        RefreshCommand = New RelayCommand(Sub() LoadUnfixedPurchases())

        ' The schema check runs before the supplier query, so the tables the later calls read are
        ' prepared first. A failure here shows a warning, and construction carries on.
        EnsurePurchaseMasterColumns()
        LoadSuppliers()
        GenerateFixingDocNo()
    End Sub

#End Region

#Region "Data Loading"

    Private Sub LoadSuppliers()
        Try
            ' GET_SUPPLIERS takes no parameters; each returned row must have AcName and AcCode
            ' columns.
            Dim table = DBHelper.ExecuteRatefixing("GET_SUPPLIERS", Nothing)

            Dim list = New List(Of SupplierItem)

            For Each row As DataRow In table.Rows
                Dim acName = Convert.ToString(row("AcName"))
                ' Rows with a blank name, and rows whose name contains CASH in any letter case,
                ' are left out of the supplier list.
                If Not String.IsNullOrWhiteSpace(acName) AndAlso
                   Not acName.ToUpper().Contains("CASH") Then
                    list.Add(New SupplierItem(
                        Convert.ToString(row("AcCode")),
                        1, acName,
                        "", "", "", "", "", "", "", "", "", "",
                        "", 0, 0, ""))
                End If
            Next

            ' The list is assigned only after the loop ends, so if loading fails the previous list
            ' is kept. At construction that previous value is Nothing.
            SuppliersList = list

        Catch ex As Exception
            MessageBox.Show("Error loading suppliers: " & ex.Message,
                            "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub GenerateFixingDocNo()
        Try
            Dim result = DBHelper.ExecuteRatefixingScalar("GENERATE_DOC_NO", Nothing)

            ' A Nothing or blank result falls back to the default number, so FixingDocNo is never
            ' left empty.
            If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.ToString()) Then
                FixingDocNo = result.ToString()
            Else
                ' The fallback is "PF-", then the current four-digit year, then "-0001".
                Dim prefix = "PF-" & Date.Today.Year & "-"
                FixingDocNo = prefix & "0001"
            End If

        Catch ex As Exception
            ' A failed call gives the same fallback with no message, so the form stays usable.
            Dim prefix = "PF-" & Date.Today.Year & "-"
            FixingDocNo = prefix & "0001"
        End Try
    End Sub

    Private Sub EnsurePurchaseMasterColumns()
        Try
            DBHelper.ExecuteRatefixing("ENSURE_SCHEMA", Nothing)
        Catch ex As Exception
            MessageBox.Show("Initialization warning: " & ex.Message,
                            "Table Warning", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    Private Sub LoadUnfixedPurchases()
        ' Clearing the supplier, for example through ClearForm, empties the grid without a
        ' database call.
        If SelectedSupplier Is Nothing Then
            UnfixedPurchases = Nothing
            Return
        End If

        Try
            ' The schema check runs again before each purchase query, not only at construction.
            EnsurePurchaseMasterColumns()

            Dim p = New With {.AcCode = SelectedSupplier.AcCode}
            Dim table = DBHelper.ExecuteRatefixing("GET_UNFIXED_PURCHASES", p)

            ' The new table is assigned before the selection is cleared. Clearing
            ' SelectedPurchaseRow runs OnPurchaseRowSelected, which empties the entry fields, so
            ' no row from the old table stays selected.
            UnfixedPurchases = table
            SelectedPurchaseRow = Nothing
            ClearEntryFields()

        Catch ex As Exception
            MessageBox.Show("Error loading unfixed purchases: " & ex.Message,
                            "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

#Region "Calculation Logic"

    ''' <summary>
    ''' When a row is selected, the fixed quantity defaults to the full remaining quantity, and both
    ''' rates start from the row's provisional rate. The difference therefore starts at zero until
    ''' FinalRate is edited.
    ''' </summary>
    Private Sub OnPurchaseRowSelected()
        If SelectedPurchaseRow Is Nothing Then
            ClearEntryFields()
            Return
        End If

        Try
            ' A row with missing or non-numeric RemainingQty or ProvisionalRate fails here, and
            ' the catch resets the entry fields.
            Dim remQty As Decimal = Convert.ToDecimal(SelectedPurchaseRow("RemainingQty"))
            Dim provRate As Decimal = Convert.ToDecimal(SelectedPurchaseRow("ProvisionalRate"))

            ' Default fixed qty to remaining, prepopulate provisional
            ' and final rates from the purchase record.
            FixedQty = remQty
            ProvisionalRate = provRate
            FinalRate = provRate

        Catch ex As Exception
            ClearEntryFields()
        End Try
    End Sub

    ''' <summary>
    ''' For example, with FixedQty 10, ProvisionalRate 5000 and FinalRate 5100, the values are 50000
    ''' and 51000, the difference is +1000, and the result is RateDiffAmount 1000 with INCREASE.
    ''' With a FinalRate of 4900 instead, the difference is -1000, giving RateDiffAmount 1000 with
    ''' DECREASE. Both values are rounded to 2 decimals before they are subtracted.
    ''' </summary>
    Private Sub RecalculateValues()
        ' Provisional Value = FixedQty × ProvisionalRate
        ProvisionalValue = Math.Round(FixedQty * ProvisionalRate, 2)

        ' Final Value = FixedQty × FinalRate
        FinalValue = Math.Round(FixedQty * FinalRate, 2)

        ' Rate Diff Amount and Diff Type
        Dim diff As Decimal = FinalValue - ProvisionalValue
        ' The amount is always stored as positive, and its direction is carried separately in
        ' DiffType.
        RateDiffAmount = Math.Abs(diff)

        ' A difference of exactly zero counts as INCREASE.
        If diff >= 0 Then
            DiffType = "INCREASE"
            DiffTypeText = "Rate Difference (Increase - Payable +)"
        Else
            DiffType = "DECREASE"
            DiffTypeText = "Rate Difference (Decrease - Payable -)"
        End If
    End Sub

    ''' <summary>
    ''' Each zero assigned to the three inputs runs RecalculateValues, which leaves DiffTypeText as
    ''' the longer "Payable +" text.
    ''' </summary>
    Private Sub ClearEntryFields()
        FixedQty = 0D
        ProvisionalRate = 0D
        FinalRate = 0D
        ProvisionalValue = 0D
        FinalValue = 0D
        RateDiffAmount = 0D
        ' These last two assignments run after those recalculations, so the plain start-up text is
        ' restored.
        DiffType = "INCREASE"
        DiffTypeText = "Rate Difference (Increase)"
    End Sub

    Private Sub ClearForm()
        ' Setting the supplier to Nothing runs LoadUnfixedPurchases, which empties the grid.
        SelectedSupplier = Nothing
        SupplierRef = ""
        Remarks = ""
        ClearEntryFields()
        GenerateFixingDocNo()
    End Sub

#End Region

#Region "Save Logic"

    ''' <summary>
    ''' The checks run in order and stop at the first failure, showing a warning: supplier, purchase
    ''' row, quantity above zero, quantity within the remaining amount, then final rate above zero.
    ''' </summary>
    Private Sub ExecuteSaveFixing()
        If SelectedSupplier Is Nothing Then
            MessageBox.Show("Please select a supplier.", "Validation Error",
                            MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If SelectedPurchaseRow Is Nothing Then
            MessageBox.Show("Please select an unfixed purchase row from the grid.",
                            "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If FixedQty <= 0 Then
            MessageBox.Show("Fixed Quantity must be greater than 0.",
                            "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' The remaining quantity is read again from the selected row, not taken from the entry
        ' field. For example, FixedQty 12.5 against a remaining 10 is rejected, and the message
        ' shows 12.500g and 10.000g.
        Dim remainingQty As Decimal = Convert.ToDecimal(SelectedPurchaseRow("RemainingQty"))
        If FixedQty > remainingQty Then
            MessageBox.Show($"Fixed Quantity ({FixedQty:F3}g) cannot exceed remaining unfixed quantity ({remainingQty:F3}g).",
                            "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If FinalRate <= 0 Then
            MessageBox.Show("Final Rate must be greater than 0.",
                            "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Try
            Dim purchaseId As Long = Convert.ToInt64(SelectedPurchaseRow("PurchaseId"))
            Dim supAc As String = SelectedSupplier.AcCode
            Dim supName As String = SelectedSupplier.Name

            ' BranchId is always sent as 1, and OpMode repeats the operation name passed to
            ' ExecuteRatefixing.
            Dim p = New With {
                .OpMode = "SAVE_FIXING",
                .BranchId = 1,
                .FixingDocNo = FixingDocNo,
                .FixingDate = FixingDate.ToString("yyyy-MM-dd"),
                .PurchaseId = purchaseId,
                .SupplierAcCode = supAc,
                .SupplierName = supName,
                .FixedQty = FixedQty,
                .ProvisionalRate = ProvisionalRate,
                .FinalRate = FinalRate,
                .ProvisionalValue = ProvisionalValue,
                .FinalValue = FinalValue,
                .RateDiffAmount = RateDiffAmount,
                .DiffType = DiffType,
                .SupplierRef = SupplierRef,
                .Remarks = Remarks}

            Dim result = DBHelper.ExecuteRatefixing("SAVE_FIXING", p)

            ' Only a result with at least one row counts as success. In that case the first row is
            ' read for the document number actually saved.
            If result IsNot Nothing AndAlso result.Rows.Count > 0 Then
                Dim row = result.Rows(0)

                ' If the returned FixingDocNo is DBNull, the number shown on screen is reported
                ' instead.
                Dim savedDoc As String = If(row("FixingDocNo") IsNot DBNull.Value,
                                              row("FixingDocNo").ToString(), FixingDocNo)

                MessageBox.Show($"Purchase Fixing document '{savedDoc}' saved successfully!" & vbCrLf & vbCrLf &
                    $"Rate Difference: ₹{RateDiffAmount:N2} ({DiffType})",
                    "Success", MessageBoxButton.OK, MessageBoxImage.Information)

                ' A new document number is fetched first, and then the purchases are reloaded. The
                ' reload clears the selected row and the entry fields, ready for the next fixing.
                ' The supplier, reference and remarks stay as they were.
                GenerateFixingDocNo()
                LoadUnfixedPurchases()
            Else
                ' The throw is caught just below, so an empty result is reported as a database
                ' error and the form is not reset.
                Throw New Exception("No response received from stored procedure sp_Ratefixing.")
            End If

        Catch ex As Exception
            MessageBox.Show("Error saving purchase fixing: " & ex.Message,
                            "Database Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

End Class

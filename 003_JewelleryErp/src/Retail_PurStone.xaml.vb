' A WPF dialog for editing the stones on a retail purchase, one DataGrid row per stone with name,
' pieces, carats and charge, together with the row model that validates them. The constructor
' copies the incoming rows, so the grid edits copies rather than the caller's objects. Enter walks
' across the four columns and then moves to the next row, validating the row first and appending a
' blank row at the end. Save, by button or the plus key, validates every non-blank row, drops rows
' without a name, replaces StonesCollection with the kept rows and closes with DialogResult True.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.ComponentModel

Public Class Retail_PurStone
    Inherits Window

    ' Collection of stone rows
    Public Property StonesCollection As ObservableCollection(Of Retail_PurStoneRow)
    ''' <summary>
    ''' Filled in the constructor before DataContext is set, so bindings see the list when they
    ''' first evaluate.
    ''' </summary>
    Public Property AvailableStones As List(Of String)

    ''' <summary>
    ''' Each incoming row is copied field by field into a new Retail_PurStoneRow, so Cancel leaves
    ''' the caller's rows unchanged; passing Nothing starts with an empty collection.
    ''' </summary>
    Public Sub New(existingStones As ObservableCollection(Of Retail_PurStoneRow))
        InitializeComponent()
        LoadStonesList()

        ' Initialize collection
        StonesCollection = New ObservableCollection(Of Retail_PurStoneRow)()

        ' Load existing stones
        If existingStones IsNot Nothing Then
            For Each stone In existingStones
                StonesCollection.Add(New Retail_PurStoneRow() With {
                    .StoneName = stone.StoneName,
                    .Nos = stone.Nos,
                    .Cts = stone.Cts,
                    .Charge = stone.Charge
                })
            Next
        End If

        ' Set DataContext for two-way binding
        DataContext = Me
    End Sub

    ''' <summary>
    ''' Runs after the constructor, so a dialog opened with no stones still gets one blank row to
    ''' type into.
    ''' </summary>
    Private Sub Retail_PurStone_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Add one empty row if collection is empty
        If StonesCollection.Count = 0 Then
            StonesCollection.Add(New Retail_PurStoneRow())
        End If

        ' Focus on the grid after UI is ready
        Dispatcher.BeginInvoke(Sub()
                                    ' The focus and edit steps are queued at Background priority
                                    ' so they run after the grid has generated rows for the
                                    ' collection.
                                    If StonesGrid.Items.Count > 0 Then
                                        StonesGrid.Focus()
                                        StonesGrid.SelectedIndex = 0

                                        ' Start editing the first cell
                                        StonesGrid.CurrentCell = New DataGridCellInfo(
                                            StonesGrid.Items(0),
                                            StonesGrid.Columns(0))
                                        StonesGrid.BeginEdit()
                                    End If
                                End Sub, System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    Private Sub LoadStonesList()
        AvailableStones = DataCache.GetStoneNames()
    End Sub

    ''' <summary>
    ''' PreviewKeyDown tunnels before the DataGrid's own key handling, so Enter can be taken over
    ''' here instead of the grid's default move-down and new-row behaviour.
    ''' </summary>
    Private Sub StonesGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles StonesGrid.PreviewKeyDown
        ' Handle the save keys (+) directly in PREVIEW phase
        If e.Key = Key.Add OrElse CInt(e.Key) = 141 Then
            ' Commit edit FIRST
            StonesGrid.CommitEdit(DataGridEditingUnit.Cell, True)
            ' Marking the key handled keeps the plus character out of the cell.
            e.Handled = True
            ' Save_Click ignores its arguments, so Nothing is passed for both.
            Save_Click(Nothing, Nothing)
            Return
        End If

        If e.Key = Key.Enter Then
            Dim currentCellInfo = StonesGrid.CurrentCell
            If currentCellInfo.IsValid Then
                ' Get current column index
                Dim currentColumnIndex = StonesGrid.Columns.IndexOf(currentCellInfo.Column)

                ' COMMIT the current cell edit FIRST
                StonesGrid.CommitEdit(DataGridEditingUnit.Cell, True)

                ' Calculate next column
                Dim nextColumnIndex = currentColumnIndex + 1

                ' Check if we need to move to next row
                If currentColumnIndex < 3 Then ' 0-based, Charge is index 3
                    e.Handled = True

                    ' Stay on same row, move to next column
                    Dispatcher.BeginInvoke(Sub()
                                               Dim currentRowIndex = StonesGrid.SelectedIndex
                                               If currentRowIndex >= 0 Then
                                                   StonesGrid.CurrentCell = New DataGridCellInfo(
                                                                                                    StonesGrid.Items(currentRowIndex),
                                                                                                    StonesGrid.Columns(nextColumnIndex))
                                                   StonesGrid.BeginEdit()
                                               End If
                                           End Sub, System.Windows.Threading.DispatcherPriority.Background)
                Else
                    ' Move to next row
                    Dim currentRow = TryCast(StonesGrid.SelectedItem, Retail_PurStoneRow)
                    If currentRow IsNot Nothing Then
                        ' A row with a blank name or a negative number cannot be left with Enter;
                        ' the message shows and focus stays on the row. If SelectedItem is not a
                        ' Retail_PurStoneRow, validation is skipped.
                        Dim validationError = currentRow.Validate()
                        If Not String.IsNullOrEmpty(validationError) Then
                            System.Windows.MessageBox.Show(validationError, "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
                            e.Handled = True
                            Return
                        End If
                    End If

                    e.Handled = True ' This prevents DataGrid from auto-adding

                    Dim currentRowIndex = StonesGrid.SelectedIndex
                    Dim nextRowIndex = currentRowIndex + 1

                    ' With 3 rows and row 1 selected, nextRowIndex is 2 and the existing row is
                    ' used; on row 2, nextRowIndex 3 equals the count, so a new row is appended
                    ' instead.
                    If nextRowIndex < StonesGrid.Items.Count Then
                        ' Move to existing next row
                        StonesGrid.SelectedIndex = nextRowIndex

                        Dispatcher.BeginInvoke(Sub()
                                                   StonesGrid.CurrentCell = New DataGridCellInfo(
                                                       StonesGrid.Items(nextRowIndex),
                                                       StonesGrid.Columns(0))
                                                   StonesGrid.BeginEdit()
                                               End Sub, System.Windows.Threading.DispatcherPriority.Background)
                    Else
                        ' Add new row manually
                        StonesCollection.Add(New Retail_PurStoneRow())
                        ' The appended row is always the last item, so its index is Count - 1.
                        Dim newRowIndex = StonesCollection.Count - 1
                        StonesGrid.SelectedIndex = newRowIndex

                        Dispatcher.BeginInvoke(Sub()
                                                   StonesGrid.CurrentCell = New DataGridCellInfo(
                                                       StonesGrid.Items(newRowIndex),
                                                       StonesGrid.Columns(0))
                                                   StonesGrid.BeginEdit()
                                               End Sub, System.Windows.Threading.DispatcherPriority.Background)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks for the first TextBox inside the ComboBox's visual tree, which only exists in an
    ''' editable template, and selects its text so typing replaces the current name.
    ''' </summary>
    Private Sub ComboBox_Loaded(sender As Object, e As RoutedEventArgs)
        Dim comboBox = TryCast(sender, ComboBox)
        If comboBox IsNot Nothing Then
            Dim textBox = FindVisualChild(Of TextBox)(comboBox)
            If textBox IsNot Nothing Then
                textBox.Focus()
                textBox.SelectAll()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opening the drop-down shows the stone list at once, and selecting all text in a TextBox lets
    ''' a new number overwrite the old one.
    ''' </summary>
    Private Sub StonesGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
        If TypeOf e.EditingElement Is ComboBox Then
            Dim comboBox = TryCast(e.EditingElement, ComboBox)
            comboBox.IsDropDownOpen = True
        ElseIf TypeOf e.EditingElement Is TextBox Then
            Dim textBox = TryCast(e.EditingElement, TextBox)
            textBox.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Validation stops at the first failing row, and the dialog stays open so it can be corrected.
    ''' </summary>
    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        ' Validate all rows
        For i As Integer = 0 To StonesCollection.Count - 1
            Dim row = StonesCollection(i)

            ' A row with no name and all three numbers zero counts as untouched and is skipped,
            ' such as the blank row added by Loaded or by Enter.
            If String.IsNullOrWhiteSpace(row.StoneName) AndAlso row.Nos = 0 AndAlso row.Cts = 0 AndAlso row.Charge = 0 Then
                Continue For
            End If

            Dim validationError = row.Validate()
            If Not String.IsNullOrEmpty(validationError) Then
                ' Row numbers shown are 1-based: a blank name with Nos 2 in the first row reports
                ' "Row 1: Stone Name is required."
                System.Windows.MessageBox.Show($"Row {i + 1}: {validationError}", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
        Next

        ' Remove empty rows
        Dim validStones As ObservableCollection(Of Retail_PurStoneRow) = New ObservableCollection(Of Retail_PurStoneRow)
        ' After validation passed, a row without a name can only be a fully blank one, so this
        ' filter drops just the untouched rows.
        For Each row In StonesCollection
            If Not String.IsNullOrWhiteSpace(row.StoneName) Then
                validStones.Add(row)
            End If
        Next

        ' The property now holds a new collection of the kept row objects; the result is read from
        ' here after the dialog closes.
        Me.StonesCollection = validStones

        ' Setting DialogResult is only allowed on a window shown with ShowDialog, which then
        ' returns True.
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The edited copies are discarded with the window, and ShowDialog returns False.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Depth-first search that returns the first descendant of type T in child order, or Nothing if
    ''' there is none; obj itself is not tested.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(obj As DependencyObject) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child = VisualTreeHelper.GetChild(obj, i)
            If child IsNot Nothing AndAlso TypeOf child Is T Then
                Return DirectCast(child, T)
            Else
                Dim childOfChild = FindVisualChild(Of T)(child)
                If childOfChild IsNot Nothing Then
                    Return childOfChild
                End If
            End If
        Next
        Return Nothing
    End Function
End Class

Partial Public Class Retail_PurStoneRow
    Inherits ViewModelBase
    Implements IDataErrorInfo

    ''' <summary>
    ''' Defaults of "" and zero make a new row match the blank-row test in Save_Click.
    ''' </summary>
    Private _stoneName As String = ""
    Private _nos As Integer = 0
    Private _cts As Decimal = 0D
    Private _charge As Decimal = 0D

    Public Property StoneName As String
        Get
            Return _stoneName
        End Get
        Set(value As String)
            ' Nothing becomes "" before upper-casing, so "ruby" is stored as "RUBY" and the name
            ' is never Nothing.
            SetProperty(_stoneName, (If(value, "")).ToUpper, NameOf(StoneName))
        End Set
    End Property

    Public Property Nos As Integer
        Get
            Return _nos
        End Get
        Set(value As Integer)
            SetProperty(_nos, value, NameOf(Nos))
        End Set
    End Property

    Public Property Cts As Decimal
        Get
            Return _cts
        End Get
        Set(value As Decimal)
            SetProperty(_cts, value, NameOf(Cts))
        End Set
    End Property

    Public Property Charge As Decimal
        Get
            Return _charge
        End Get
        Set(value As Decimal)
            SetProperty(_charge, value, NameOf(Charge))
        End Set
    End Property

    ' Implement IDataErrorInfo
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            ' Always Nothing, so errors are reported only per property through Item.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same checks as Validate, but for one property, with "" meaning no error; any other column
    ''' name also returns "".
    ''' </summary>
    Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Dim validationError As String = ""

            Select Case columnName
                Case NameOf(Retail_PurStoneRow.StoneName)
                    If String.IsNullOrWhiteSpace(StoneName) Then
                        validationError = "Stone Name is required."
                    End If

                Case NameOf(Retail_PurStoneRow.Nos)
                    If Nos < 0 Then
                        validationError = "Pieces (Nos) cannot be negative."
                    End If

                Case NameOf(Retail_PurStoneRow.Cts)
                    If Cts < 0 Then
                        validationError = "Weight (Cts) cannot be negative."
                    End If

                Case NameOf(Retail_PurStoneRow.Charge)
                    If Charge < 0 Then
                        validationError = "Charge cannot be negative."
                    End If
            End Select

            Return validationError
        End Get
    End Property

    ''' <summary>
    ''' Checks run in a fixed order and only the first failure is returned; zero is accepted for
    ''' Nos, Cts and Charge, and "" means the row is valid.
    ''' </summary>
    Public Function Validate() As String
        If String.IsNullOrWhiteSpace(StoneName) Then
            Return "Stone Name is required."
        End If

        If Nos < 0 Then
            Return "Pieces (Nos) cannot be negative."
        End If

        If Cts < 0 Then
            Return "Weight (Cts) cannot be negative."
        End If

        If Charge < 0 Then
            Return "Charge cannot be negative."
        End If

        Return ""
    End Function
End Class

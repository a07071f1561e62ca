' A modal window for quickly creating a ledger account: it can fill itself from an existing record
' and saves the form through a database call. Typing ten or more digits into the name or mobile
' box looks up a ledger by mobile number and fills the form from it. A six-digit pin fetches post
' office, district and state from a web service. The shared _isAutoFilling flag stops the
' TextChanged handlers from starting new lookups while code is writing the fields. On save the
' form is checked, the state is mapped to a code, the save call runs and CreatedSupplier is set
' before the dialog closes with DialogResult True.
Imports Microsoft.Win32
Imports System.Text.Json
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Partial Class QuickLedgerModal
    Inherits Window

    ''' <summary>
    ''' Set only after a successful save, so it stays Nothing when the dialog is cancelled or
    ''' closed.
    ''' </summary>
    Public Property CreatedSupplier As SupplierItem
    ''' <summary>
    ''' True while code is writing fields, so the name, mobile and pin handlers return early instead
    ''' of starting more lookups.
    ''' </summary>
    Private _isAutoFilling As Boolean = False

    ''' <summary>
    ''' State names are matched without regard to case, so "karnataka" finds "29". Only
    ''' btnSave_Click reads this map, and a name that is not in it falls back to the default code
    ''' there.
    ''' </summary>
    Private Shared ReadOnly StateCodeMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"JAMMU AND KASHMIR", "01"}, {"HIMACHAL PRADESH", "02"}, {"PUNJAB", "03"}, {"CHANDIGARH", "04"},
        {"UTTARAKHAND", "05"}, {"HARYANA", "06"}, {"DELHI", "07"}, {"RAJASTHAN", "08"},
        {"UTTAR PRADESH", "09"}, {"BIHAR", "10"}, {"SIKKIM", "11"}, {"ARUNACHAL PRADESH", "12"},
        {"ASSAM", "18"}, {"MEGHALAYA", "17"}, {"MANIPUR", "14"}, {"MIZORAM", "15"},
        {"NAGALAND", "13"}, {"TRIPURA", "16"}, {"WEST BENGAL", "19"}, {"JHARKHAND", "20"},
        {"ODISHA", "21"}, {"CHHATTISGARH", "22"}, {"MADHYA PRADESH", "23"}, {"GUJARAT", "24"},
        {"DAMAN AND DIU", "25"}, {"DADRA AND NAGAR HAVELI", "26"}, {"MAHARASHTRA", "27"},
        {"ANDHRA PRADESH (BEFORE DIVISION)", "28"}, {"KARNATAKA", "29"}, {"GOA", "30"},
        {"LAKSHADWEEP", "31"}, {"KERALA", "32"}, {"TAMIL NADU", "33"}, {"PUDUCHERRY", "34"},
        {"ANDAMAN AND NICOBAR ISLANDS", "35"}, {"TELANGANA", "36"}, {"ANDHRA PRADESH", "37"}, {"LADAKH", "38"}
    }

    Public Sub New()
        InitializeComponent()
        txtName.Focus()
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' DragMove must run while the left button is down, otherwise it throws, so other buttons
        ' are ignored.
        If e.ChangedButton = MouseButton.Left Then DragMove()
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Enter moves focus to the next control like Tab does, and Handled keeps the key from
        ' reaching the focused control. Buttons are skipped, so Enter still presses them.
        If e.Key = Key.Enter Then
            Dim fe = TryCast(Keyboard.FocusedElement, UIElement)
            If TypeOf fe IsNot Button Then
                e.Handled = True
                Dim tRequest As New TraversalRequest(FocusNavigationDirection.Next)
                ' If the focused element is not a UIElement, fe is Nothing: the key is still
                ' swallowed but focus does not move.
                If fe IsNot Nothing Then fe.MoveFocus(tRequest)
            End If
        End If
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub txtName_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _isAutoFilling Then Return
        Dim txt As String = txtName.Text.Trim()
        ' A mobile number can be typed into the name box. The lookup fires at the tenth digit and
        ' again on each later digit, because every TextChanged event re-runs this check.
        If txt.Length >= 10 AndAlso IsNumeric(txt) Then
            LookupAndFillLedgerByMobile(txt, True)
        End If
    End Sub

    Private Sub txtMobile_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _isAutoFilling Then Return
        Dim mob As String = txtMobile.Text.Trim()
        If mob.Length >= 10 AndAlso IsNumeric(mob) Then
            LookupAndFillLedgerByMobile(mob, False)
        End If
    End Sub

    ''' <summary>
    ''' Async Sub, so callers do not wait for it, and any error ends in the Catch below. The
    ''' database call returns its table directly and runs on the calling thread. Only the pincode
    ''' fetch is awaited.
    ''' </summary>
    Private Async Sub LookupAndFillLedgerByMobile(mobileNum As String, Optional fromNameField As Boolean = False)
        Try
            Dim dt As DataTable = GarsaVia.DBHelper.ExecuteAccReports("QUICK_LEDGER_LOOKUP", New With {.Mobile = mobileNum})

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row = dt.Rows(0)

                ' Set before any field is written, because each of these writes raises TextChanged
                ' on the name, mobile or pin box.
                _isAutoFilling = True

                txtName.Text = If(IsDBNull(row("AcName")), "", row("AcName").ToString().ToUpper())
                txtAddress1.Text = If(IsDBNull(row("Address1")), "", row("Address1").ToString().ToUpper())
                txtAddress2.Text = If(IsDBNull(row("Address2")), "", row("Address2").ToString().ToUpper())

                Dim postStr As String = If(IsDBNull(row("Post")), "", row("Post").ToString().ToUpper())
                Dim pinStr As String = If(IsDBNull(row("Pin")), "", row("Pin").ToString().ToUpper())

                ' The pin is written while the flag is set, so txtPin_TextChanged does not fetch.
                ' The explicit fetch below passes the stored post instead, so the saved post
                ' office takes priority over the first one the service returns.
                txtPin.Text = pinStr
                txtDistrict.Text = If(IsDBNull(row("District")), "", row("District").ToString().ToUpper())
                txtState.Text = If(IsDBNull(row("State")), "", row("State").ToString().ToUpper())
                txtMobile.Text = If(IsDBNull(row("Mobile")), "", row("Mobile").ToString().ToUpper())

                ' The PassbookImage column is optional in the lookup result. When it is missing,
                ' the current path is left as it is.
                If dt.Columns.Contains("PassbookImage") AndAlso Not IsDBNull(row("PassbookImage")) Then
                    txtPassbookPath.Text = row("PassbookImage").ToString()
                End If

                If pinStr.Length = 6 AndAlso IsNumeric(pinStr) Then
                    ' The flag stays True during this await, so edits to the name, mobile or pin
                    ' boxes made in the meantime start no lookup.
                    Await FetchPincodeDetails(pinStr, postStr)
                Else
                    cmbPost.Text = postStr
                End If

                _isAutoFilling = False

            Else
                ' When nothing is found, a number typed into the name box is moved to the mobile
                ' box and the name box is cleared. A miss from the mobile box changes nothing.
                If fromNameField Then
                    _isAutoFilling = True
                    txtMobile.Text = mobileNum
                    txtName.Text = ""
                    _isAutoFilling = False
                    txtName.Focus()
                End If
            End If
        Catch ex As Exception
            ' Resetting the flag keeps the handlers working after a failure. The error itself is
            ' not shown.
            _isAutoFilling = False
        End Try
    End Sub

    Private Async Sub txtPin_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _isAutoFilling Then Return

        Dim pin As String = txtPin.Text.Trim()

        ' Only exactly six numeric characters trigger a fetch, so "68001" and "6800123" are both
        ' ignored.
        If pin.Length <> 6 OrElse Not IsNumeric(pin) Then
            Return
        End If

        Await FetchPincodeDetails(pin)
    End Sub

    ''' <summary>
    ''' Expects a JSON array whose first element has a Status of "Success" and a PostOffice array. A
    ''' missing property throws, and the empty Catch at the end leaves every field unchanged.
    ''' </summary>
    Private Async Function FetchPincodeDetails(pincode As String, Optional preservePost As String = "") As Task
        Try
            Dim url As String = AppUtils.PincodeApiUrl & pincode

            Using client As New HttpClient()
                Dim response As String = Await client.GetStringAsync(url)

                If Not String.IsNullOrEmpty(response) Then
                    Using doc As JsonDocument = JsonDocument.Parse(response)
                    Dim root = doc.RootElement

                    If root.ValueKind = JsonValueKind.Array AndAlso root.GetArrayLength() > 0 Then
                        Dim firstItem = root(0)

                        If firstItem.GetProperty("Status").GetString() = "Success" Then
                            Dim postOfficeArray = firstItem.GetProperty("PostOffice")

                            If postOfficeArray.ValueKind = JsonValueKind.Array AndAlso postOfficeArray.GetArrayLength() > 0 Then

                                Dim firstPO = postOfficeArray(0)
                                Dim district As String = firstPO.GetProperty("District").GetString()
                                Dim state As String = firstPO.GetProperty("State").GetString()

                                Me.Dispatcher.Invoke(Sub()
                                                         ' Results for a pin that is no longer shown are ignored.
                                                         If txtPin.Text.Trim() <> pincode Then Return
                                                         cmbPost.Items.Clear()

                                                         For Each poNode In postOfficeArray.EnumerateArray()
                                                             Dim poNameStr As String = poNode.GetProperty("Name").GetString()
                                                             If Not String.IsNullOrEmpty(poNameStr) Then
                                                                 cmbPost.Items.Add(poNameStr.ToUpper())
                                                             End If
                                                         Next

                                                         ' With a stored post, that value is kept: it is
                                                         ' selected if the service lists it, otherwise it is
                                                         ' typed in. District and state from the database are
                                                         ' not overwritten.
                                                         If Not String.IsNullOrWhiteSpace(preservePost) Then
                                                             Dim targetItem = preservePost.ToUpper()

                                                             If cmbPost.Items.Contains(targetItem) Then
                                                                 cmbPost.SelectedItem = targetItem
                                                             Else
                                                                 cmbPost.Text = targetItem
                                                             End If

                                                             cmbPost.IsDropDownOpen = False
                                                         Else
                                                             ' With no stored post, the first office is selected
                                                             ' and district and state are taken from it. The list
                                                             ' opens only when there is a choice, for example
                                                             ' three offices for one pin.
                                                             If cmbPost.Items.Count > 0 Then
                                                                 cmbPost.SelectedIndex = 0
                                                                 If cmbPost.Items.Count > 1 Then
                                                                     cmbPost.IsDropDownOpen = True
                                                                 End If
                                                             End If

                                                             txtDistrict.Text = district.ToUpper()
                                                             txtState.Text = state.ToUpper()
                                                         End If
                                                     End Sub)

                            End If
                        End If
                    End If
                    End Using
                End If
            End Using
        Catch
        End Try
    End Function

    Private Sub btnUploadPassbook_Click(sender As Object, e As RoutedEventArgs)
        ' The second filter entry lets the user pick any file, so the path does not have to be an
        ' image or a PDF.
        Dim dialog As New OpenFileDialog() With {
            .Filter = "Image & PDF Files (*.jpg;*.jpeg;*.png;*.bmp;*.pdf)|*.jpg;*.jpeg;*.png;*.bmp;*.pdf|All Files (*.*)|*.*"
        }

        ' ShowDialog returns a nullable Boolean, and here Nothing counts as False, so the path
        ' changes only when a file was chosen.
        If dialog.ShowDialog() Then
            txtPassbookPath.Text = dialog.FileName
        End If
    End Sub

    Private Sub btnClearPassbook_Click(sender As Object, e As RoutedEventArgs)
        txtPassbookPath.Text = ""
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)
        ' All values are upper-cased except the passbook path, which keeps its case as a file
        ' path.
        Dim lName As String = txtName.Text.Trim().ToUpper()
        Dim lMob As String = txtMobile.Text.Trim().ToUpper()
        Dim lAd1 As String = txtAddress1.Text.Trim().ToUpper()
        Dim lAd2 As String = txtAddress2.Text.Trim().ToUpper()
        Dim lPost As String = cmbPost.Text.Trim().ToUpper()
        Dim lPin As String = txtPin.Text.Trim().ToUpper()
        Dim lDist As String = txtDistrict.Text.Trim().ToUpper()
        Dim lState As String = txtState.Text.Trim().ToUpper()
        Dim lPassbookImage As String = txtPassbookPath.Text.Trim()

        If String.IsNullOrWhiteSpace(lName) Then
            CustomMessageBox.ShowBox("Please enter Ledger Name.", MsgBoxStyle.Exclamation, "Validation Error", Nothing)
            txtName.Focus()
            Return
        End If

        ' "32" is used when the state is empty or not in the map: "Karnataka" gives "29", and an
        ' unknown name gives "32".
        Dim stCode As String = "32"
        If Not String.IsNullOrEmpty(lState) Then
            Dim found As String = ""
            If StateCodeMap.TryGetValue(lState, found) Then stCode = found
        End If

        Try
            Dim branchId = BranchHelper.GetCurrentBranchId()

            Dim param = New With {
                .AcName = lName,
                .Mobile = lMob,
                .Address1 = lAd1,
                .Address2 = lAd2,
                .Post = lPost,
                .Pin = lPin,
                .District = lDist,
                .State = lState,
                .StateCode = stCode,
                .PassbookImage = If(String.IsNullOrWhiteSpace(lPassbookImage), "", lPassbookImage),
                .BranchId = branchId
            }

            Dim result As DataTable = GarsaVia.DBHelper.ExecuteAccReports("QUICK_LEDGER_SAVE", param)

            ' "S2001" is kept when the save result has no rows or no AcCode column.
            Dim newId = "S2001"

            If result IsNot Nothing AndAlso result.Rows.Count > 0 AndAlso result.Columns.Contains("AcCode") Then
                newId = result.Rows(0)("AcCode").ToString()
            End If

            ' The cache is refreshed before CreatedSupplier is built, so callers that read the
            ' cache after the dialog closes can see the new ledger.
            DataCache.RefreshSuppliers()
            Dim brId As Integer = BranchHelper.GetCurrentBranchId()
            ' Built from the form values rather than read back from the save result; only the code
            ' comes from the database.
            CreatedSupplier = New SupplierItem(newId, brId, lName, "", "", "", lAd1, lAd2, "", lPost, lPin, lDist, lState, stCode, 5_000_000.00D, 0.1D, "")

            Me.DialogResult = True
            Me.Close()

        Catch ex As Exception
            ' The dialog stays open after an error, so the user can correct the entries and save
            ' again.
            CustomMessageBox.ShowBox("Error saving ledger: " & ex.Message, MsgBoxStyle.Critical, "Error", Nothing)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub
End Class

Imports System.Data

Partial Public Class SalesEntryViewModel
    Inherits ViewModelBase

#Region "Private Methods - Update Supplier Details"

    Private Sub UpdateSupplierDetails()
        If SelectedSupplier IsNot Nothing Then
            ' Update billing address fields
            BillingName = SelectedSupplier.Name

            ' Update GST NUmber
            GSTNumber = SelectedSupplier.GSTIN

            AddressLine1 = If(SelectedSupplier.Address1, "")
            AddressLine2 = If(SelectedSupplier.Address2, "")
            BillingPostArea = If(SelectedSupplier.Post, "") ' Post Area
            Post = If(SelectedSupplier.Post, "")
            Pin = If(SelectedSupplier.Pin, "")
            District = If(SelectedSupplier.District, "")
            State = If(SelectedSupplier.State, "")
            ' PAN: Use SelectedSupplier.PAN if available, otherwise extract from GSTIN
            ' GSTIN format: State Code (2) + PAN (10) + ... (remaining characters)
            ' So PAN is at positions 2-11 (index 2 to 11)
            PAN = If(Not String.IsNullOrEmpty(SelectedSupplier.PAN),
             SelectedSupplier.PAN,
             If(Not String.IsNullOrEmpty(SelectedSupplier.GSTIN) AndAlso SelectedSupplier.GSTIN.Trim().Length >= 12,
                SelectedSupplier.GSTIN.Trim().Substring(2, 10),
                ""))


            ' Build District - PIN display (using District and Pin)
            Dim districtPinList As New List(Of String)
            If Not String.IsNullOrEmpty(SelectedSupplier.District) Then
                districtPinList.Add(SelectedSupplier.District)
            End If
            If Not String.IsNullOrEmpty(SelectedSupplier.Pin) Then
                districtPinList.Add(SelectedSupplier.Pin)
            End If
            ' Empty parts are skipped, so there is no dangling " - ". If both are empty the result
            ' is "".
            BillingDistrictPin = String.Join(" - ", districtPinList)

            ' Build State with code
            If Not String.IsNullOrEmpty(SelectedSupplier.State) Then
                ' The code is shown only alongside a state. A code without a state gives "".
                BillingStateInfo = SelectedSupplier.State & If(Not String.IsNullOrEmpty(SelectedSupplier.StateCode), $" ({SelectedSupplier.StateCode})", "")
            Else
                BillingStateInfo = ""
            End If


            ' Extract PAN from GSTIN if available (format: State Code + PAN + ...)
            ' PAN is typically at positions 2-11 (after 2-digit state code) in GSTIN
            If Not String.IsNullOrEmpty(SelectedSupplier.GSTIN) AndAlso SelectedSupplier.GSTIN.Trim().Length >= 12 Then
                ' Unlike PAN, this always comes from the GSTIN and ignores SelectedSupplier.PAN,
                ' so the two can differ. A trimmed GSTIN of 15 characters yields characters 3 to
                ' 12.
                PANNumber = SelectedSupplier.GSTIN.Trim().Substring(2, 10)
            Else
                PANNumber = ""
            End If

            ' Build Billing Place-Pin for auto-copy (using District and Pin)
            BillingPlacePin = BillingDistrictPin

            ' Auto-copy to Shipping if checkbox is checked
            If IsSameAsBillingAddress Then
                ShippingName = SelectedSupplier.Name
                ShippingAddress1 = AddressLine1
                ShippingAddress2 = AddressLine2
                ShippingAddress3 = BillingPlacePin
                ShippingGstin = GSTNumber
            End If

            ' Determine if local supplier (compare state codes)
            ' Local transaction: Supplier StateCode == Current Branch StateCode
            ' Inter-state transaction: Supplier StateCode != Current Branch StateCode
            Dim branchStateCode As String = BranchHelper.GetBranchStateCode(0)
            ' Only the supplier code is trimmed, and the match is exact and case-sensitive.
            If String.IsNullOrEmpty(SelectedSupplier.StateCode) Then
                ' If supplier StateCode is missing, assume local (safer default for GST)
                IsLocalSupplier = True
            Else
                ' Compare state codes - must be exact match for local
                IsLocalSupplier = (SelectedSupplier.StateCode.Trim() = branchStateCode)
            End If
        Else
            ' Clear fields when supplier is deselected
            BillingName = ""
            GSTNumber = ""
            AddressLine1 = ""
            AddressLine2 = ""
            BillingPostArea = ""
            BillingDistrictPin = ""
            BillingStateInfo = ""
            PANNumber = ""
            Post = ""
            Pin = ""
            District = ""
            State = ""
            PAN = ""
            BillingPlacePin = ""

            ' Clear shipping if same billing is checked
            If IsSameAsBillingAddress Then
                ' With the checkbox off, hand-entered shipping details are kept.
                ShippingName = ""
                ShippingAddress1 = ""
                ShippingAddress2 = ""
                ShippingAddress3 = ""
                ShippingGstin = ""
            End If

            ' Deselecting matches the missing-state-code rule and treats the sale as local.
            IsLocalSupplier = True
        End If
    End Sub

    Private Function GetItemCodeByName(itemName As String) As String
        ' Look up item code from ItemsTable by ItemName
        If String.IsNullOrWhiteSpace(itemName) Then Return ""
        Try
            If DataCache.ItemsTable IsNot Nothing Then
                ' The name is trimmed and single quotes are doubled so that a name with an
                ' apostrophe stays a valid DataTable.Select filter string. Only the first matching
                ' row is used.
                Dim rows = DataCache.ItemsTable.Select($"ItemName = '{itemName.Trim().Replace("'", "''")}'")
                If rows.Length > 0 AndAlso rows(0).Table.Columns.Contains("ItemCode") Then
                    Return Convert.ToString(rows(0)("ItemCode"))
                End If
            End If
        Catch ex As Exception
            ' Ignore lookup errors
        End Try
        ' Reached when nothing matches, the code column is missing, the lookup throws, or the
        ' table is Nothing, so the caller gets the item name back instead of a code. Only blank
        ' input returns "".
        Return itemName ' Fallback to name if lookup fails
    End Function

#End Region
End Class

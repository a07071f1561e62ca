''' <summary>
''' Checks a looked-up barcode row against the transfer document in a fixed order and stops at the
''' first failure, setting errorMessage and returning False; on success errorMessage becomes an
''' empty string. The order is: row present, same branch, same source register, and StockStatus
''' equal to AVAILABLE ignoring case. Then metal must match lockedMetal ignoring case when one is
''' set, and purity must match lockedPurity after rounding both to three decimals when one is set.
''' Finally the barcode must not already be in existingBarcodes. For example, purities 91.6 and
''' 91.6004 both round to 91.600 and pass.
''' </summary>
Public Class RegisterTransferValidator

    Public Shared Function ValidateBarcode(ByVal barcodeRow As DataRow, ByVal branchId As Integer, ByVal fromRegisterId As Integer, ByVal lockedMetal As String, ByVal lockedPurity As Decimal?, ByVal existingBarcodes As IEnumerable(Of String), ByRef errorMessage As String) As Boolean
        If barcodeRow Is Nothing Then
            errorMessage = "Barcode not found."
            Return False
        End If

        If Convert.ToInt32(barcodeRow("BranchId")) <> branchId Then
            errorMessage = "Barcode belongs to another branch."
            Return False
        End If

        If Convert.ToInt32(barcodeRow("RegisterId")) <> fromRegisterId Then
            errorMessage = "Barcode does not belong to the selected source register."
            Return False
        End If

        Dim status As String = barcodeRow("StockStatus").ToString()
        If status.ToUpper() <> "AVAILABLE" Then
            errorMessage = $"Barcode stock status is '{status}', expected 'AVAILABLE'."
            Return False
        End If

        Dim metal As String = barcodeRow("Metal").ToString()
        Dim purity As Decimal = Convert.ToDecimal(barcodeRow("Purity"))

        If Not String.IsNullOrEmpty(lockedMetal) AndAlso metal.ToUpper() <> lockedMetal.ToUpper() Then
            errorMessage = $"Barcode metal '{metal}' does not match the document locked metal '{lockedMetal}'."
            Return False
        End If

        If lockedPurity.HasValue AndAlso Decimal.Round(purity, 3) <> Decimal.Round(lockedPurity.Value, 3) Then
            errorMessage = $"Barcode purity {purity} does not match the document locked purity {lockedPurity.Value}."
            Return False
        End If

        Dim barcode As String = barcodeRow("Barcode").ToString()
        If existingBarcodes.Contains(barcode) Then
            errorMessage = "Barcode is already scanned in this document."
            Return False
        End If

        errorMessage = ""
        Return True
    End Function

End Class

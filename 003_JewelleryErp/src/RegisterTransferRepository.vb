''' <summary>
''' Reads register-transfer data through GarsaVia.DBHelper by passing an operation name and an
''' anonymous parameter object, and keeps no state of its own. GetActiveRegisters maps each returned
''' row into a StockRegisterModel and returns an empty list when no table comes back. It turns a
''' DBNull Remarks into an empty string, while the other columns are converted directly. The history
''' and barcode lookups hand back the raw DataTable untouched. GetNextTransferNo returns an empty
''' string when the scalar call yields Nothing, so callers must handle both kinds of empty result.
''' </summary>
Public Class RegisterTransferRepository

    Public Sub New()

    End Sub

    Public Function GetActiveRegisters() As List(Of StockRegisterModel)
        Dim listRegisters As New List(Of StockRegisterModel)
        Dim dt = GarsaVia.DBHelper.ExecuteRegTransfer("GET_REGISTERS", Nothing)
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                Dim reg As New StockRegisterModel() With {
                    .RegisterId = Convert.ToInt32(row("RegisterId")),
                    .RegisterCode = row("RegisterCode").ToString(),
                    .RegisterName = row("RegisterName").ToString(),
                    .Metal = row("Metal").ToString(),
                    .IsBarcodeRegister = Convert.ToBoolean(row("IsBarcodeRegister")),
                    .IsActive = Convert.ToBoolean(row("IsActive")),
                    .Remarks = If(IsDBNull(row("Remarks")), "", row("Remarks").ToString())
                }
                listRegisters.Add(reg)
            Next
        End If
        Return listRegisters
    End Function

    Public Function GetTransferHistory(ByVal branchId As Integer) As DataTable
        Return GarsaVia.DBHelper.ExecuteRegTransfer("GET_HISTORY", New With {.BranchId = branchId})
    End Function

    Public Function CheckBarcode(ByVal barcodeOrCode As String, ByVal branchId As Integer) As DataTable
        Return GarsaVia.DBHelper.ExecuteRegTransfer("CHECK_BARCODE", New With {.Barcode = barcodeOrCode, .BranchId = branchId})
    End Function

    Public Function GetNextTransferNo(ByVal branchId As Integer) As String
        Dim res = GarsaVia.DBHelper.ExecuteRegTransferScalar("GET_NEXT_TRANSFER_NO", New With {.BranchId = branchId})
        If res Is Nothing Then Return ""
        Return res.ToString()
    End Function

End Class

' Writes and cancels register transfers through GarsaVia.DBHelper.ExecuteRegTransfer, and turns
' the first row of its reply into either an exception or updated header values. SaveTransfer
' flattens the header and its lines into one anonymous object with a nested Items list, while
' CancelTransfer sends only the id. A missing or empty reply counts as failure.
Imports System.ComponentModel
Public Class RegisterTransferService

    Private ReadOnly _repo As RegisterTransferRepository

    Public Sub New()
        _repo = New RegisterTransferRepository()
    End Sub

    Public Sub SaveTransfer(ByVal header As RegisterTransferHeaderModel, ByVal details As List(Of RegisterTransferDetailModel))
        ' Refuses an empty or missing line list before any database call is made.
        If details Is Nothing OrElse details.Count = 0 Then
            Throw New ArgumentException("Cannot save transfer with no items.")
        End If

        ' Each line is reduced to these thirteen fields, so its price, charge, supplier and Huid
        ' values are not sent.
        Dim Items As New List(Of Object)
        For Each d In details
            Items.Add(New With {
                .BarcodeId = d.BarcodeId,
                .Barcode = d.Barcode,
                .Metal = d.Metal,
                .Item = d.Item,
                .Make = d.Make,
                .Purity = d.Purity,
                .Grwt = d.Grwt,
                .Stwt = d.Stwt,
                .Dno = d.Dno,
                .Dwt = d.Dwt,
                .Adwt = d.Adwt,
                .Ntwt = d.Ntwt,
                .Tagwt = d.Tagwt
            })
        Next

        ' Header totals are sent as stored rather than recomputed from the lines, and the date
        ' goes as yyyy-MM-dd text.
        Dim parameters = New With {
            .OpMode = "SAVE_TRANSFER",
            .BranchId = header.BranchId,
            .TransferNo = header.TransferNo,
            .TransferDate = header.TransferDate.ToString("yyyy-MM-dd"),
            .FromRegisterId = header.FromRegisterId,
            .ToRegisterId = header.ToRegisterId,
            .Metal = header.Metal,
            .Purity = header.Purity,
            .TotalQty = header.TotalQty,
            .TotalGrwt = header.TotalGrwt,
            .TotalStwt = header.TotalStwt,
            .TotalDno = header.TotalDno,
            .TotalDwt = header.TotalDwt,
            .TotalAdwt = header.TotalAdwt,
            .TotalNtwt = header.TotalNtwt,
            .Remarks = header.Remarks,
            .CreatedBy = header.CreatedBy,
            .Items = Items
        }

        Dim dt = GarsaVia.DBHelper.ExecuteRegTransfer("SAVE_TRANSFER", parameters)

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim row = dt.Rows(0)
            Dim res = row("Status").ToString()
            ' Any Status other than exactly ERROR, case included, is treated as success.
            If res = "ERROR" Then
                Throw New Exception(row("Message").ToString())
            Else
                ' Copies the id and number from the reply into the caller's header. A missing
                ' column, or a TransferId that cannot be converted to Long, throws here.
                header.TransferId = Convert.ToInt64(row("TransferId"))
                header.TransferNo = row("TransferNo").ToString()
            End If
        Else
            Throw New Exception("No response received from stored procedure sp_RegTransfer.")
        End If
    End Sub

    Public Sub CancelTransfer(ByVal transferId As Long)
        Dim prms = New With {
            .OpMode = "CANCEL_TRANSFER",
            .TransferId = transferId
        }
        Dim dt = GarsaVia.DBHelper.ExecuteRegTransfer("CANCEL_TRANSFER", prms)

        ' Uses the same reply check as SaveTransfer, but nothing is written back on success.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim row = dt.Rows(0)
            Dim res = row("Status").ToString()
            If res = "ERROR" Then
                Throw New Exception(row("Message").ToString())
            End If
        Else
            Throw New Exception("No response received from stored procedure sp_RegTransfer.")
        End If
    End Sub

End Class

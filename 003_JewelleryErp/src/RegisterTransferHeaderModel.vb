''' <summary>
''' Holds the header of a register transfer: branch, source and target register, document metal and
''' purity, and item totals. New instances default to today's date, the current time, "ADMIN", an
''' empty remark and "COMPLETED". SaveTransfer does not send CreatedAt or Status, and it fills
''' TransferId and TransferNo from the database reply.
''' </summary>
Public Class RegisterTransferHeaderModel

    Public Property TransferId As Long
    Public Property TransferNo As String
    Public Property TransferDate As Date = Date.Today
    
    Public Property BranchId As Integer
    Public Property FromRegisterId As Integer
    Public Property ToRegisterId As Integer
    Public Property Metal As String
    Public Property Purity As Decimal
    
    ' Totals
    Public Property TotalQty As Integer
    Public Property TotalGrwt As Decimal
    Public Property TotalStwt As Decimal
    Public Property TotalDno As Decimal
    Public Property TotalDwt As Decimal
    Public Property TotalAdwt As Decimal
    Public Property TotalNtwt As Decimal
    
    Public Property CreatedBy As String = "ADMIN"
    Public Property CreatedAt As Date = Date.Now
    Public Property Remarks As String = ""
    Public Property Status As String = "COMPLETED"
    
End Class

''' <summary>
''' Groups trial rows under one tid with a header and an Emi total; LoadFromTempFile fills Tid,
''' TotalAmount and Items.
''' </summary>
Public Class SchemeTrialFileData
    Public Property Tid As Integer
    Public Property CreatedAt As Date = DateTime.Now
    Public Property SmanCode As String = ""
    Public Property SmanName As String = ""
    Public Property Branch As String = ""
    Public Property TotalAmount As Decimal = 0
    Public Property Items As List(Of SchemeTrialRowModel) = New List(Of SchemeTrialRowModel)()
End Class

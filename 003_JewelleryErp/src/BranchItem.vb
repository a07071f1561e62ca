''' <summary>
''' One branch in the agents screen's branch picker.
''' </summary>
Public Class BranchItem
    Public Property BranchId As Integer
    Public Property BranchCode As String
    Public Property BranchName As String
    Public Property District As String
    Public Property State As String
End Class

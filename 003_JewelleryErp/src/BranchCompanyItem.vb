''' <summary>
''' One company (or, as a fallback, branch) in the print template settings picker.
''' </summary>
Public Class BranchCompanyItem
    Public Property BranchId As Integer
    Public Property BranchCode As String
    Public Property BranchName As String

    Public ReadOnly Property DisplayName As String
        Get
            Return $"{BranchCode} - {BranchName}"
        End Get
    End Property
End Class

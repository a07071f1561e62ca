''' <summary>
''' Holds one company entry with its database name, role code and role name, plus an optional user
''' id (0 by default) and DataRow; DisplayName returns CompanyName, or CompanyCode when the name is
''' blank.
''' </summary>
Public Class AuthorizedCompanyItem
    Public Property CompanyId As Integer
    Public Property CompanyCode As String
    Public Property CompanyName As String
    Public Property DatabaseName As String
    Public Property RoleCode As String
    Public Property RoleName As String
    Public Property UserId As Integer = 0
    Public Property UserRow As DataRow = Nothing

    Public ReadOnly Property DisplayName As String
        Get
            If Not String.IsNullOrWhiteSpace(CompanyName) Then
                Return CompanyName
            Else
                Return CompanyCode
            End If
        End Get
    End Property
End Class

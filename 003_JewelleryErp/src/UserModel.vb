''' <summary>
''' Holds one user account: login details, role, active flag, assigned companies as text, and one
''' access flag per module. Every flag starts as True, so a newly constructed user can reach every
''' module until a flag is cleared.
''' </summary>
Public Class UserModel
    Public Property UserId As Integer
    Public Property UserName As String
    Public Property Password As String
    Public Property UserRole As String
    Public Property IsActive As Boolean
    Public Property CreatedAt As String
    ''' <summary>
    ''' The company strings start as empty text rather than Nothing, so callers can read or split
    ''' them without a null check.
    ''' </summary>
    Public Property AssignedCompaniesList As String = ""
    Public Property AssignedCompanyIds As String = ""
    Public Property CanAccessRetail As Boolean = True
    Public Property CanAccessPurchase As Boolean = True
    Public Property CanAccessIssueSales As Boolean = True
    Public Property CanAccessBarcoding As Boolean = True
    Public Property CanAccessCreditDebitNote As Boolean = True
    Public Property CanAccessEInvoiceEWaybill As Boolean = True
    Public Property CanAccessReports As Boolean = True
    Public Property CanAccessAccounts As Boolean = True
    Public Property CanAccessRefining As Boolean = True
    Public Property CanAccessSettings As Boolean = True
    Public Property CanAccessUserManagement As Boolean = True
    ''' <summary>
    ''' This flag's name matches the resource key that the settings portal passes to
    ''' CheckUserAccess.
    ''' </summary>
    Public Property CanAccessGeneralSettings As Boolean = True
    Public Property MenuPermissionsJson As String = ""
End Class

Public Class UserCompanyAssignmentModel
    Inherits ViewModelBase
    Public Property CompanyId As Integer
    Public Property CompanyCode As String
    Public Property CompanyName As String
    Public Property DatabaseName As String

    Private _isSelected As Boolean
    ''' <summary>
    ''' Only this property goes through SetProperty. The others are plain auto-properties, so this
    ''' class announces no change to them.
    ''' </summary>
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isSelected, value)
        End Set
    End Property

    ''' <summary>
    ''' This is computed on every read. For example, CompanyName "Main" with CompanyCode "M1" gives
    ''' "Main (M1)".
    ''' </summary>
    Public ReadOnly Property DisplayText As String
        Get
            Return $"{CompanyName} ({CompanyCode})"
        End Get
    End Property
End Class

Partial Public Class NodeCompanyOptionModel
    Inherits ViewModelBase
    ''' <summary>
    ''' Carries only the id, code, name and a selection flag, a subset of the fields
    ''' CompanyItemModel keeps, with matching names.
    ''' </summary>
    Private _companyId As Integer
    Private _companyCode As String
    Private _companyName As String
    Private _isSelected As Boolean

    Public Property CompanyId As Integer
        Get
            Return _companyId
        End Get
        Set(value As Integer)
            SetProperty(_companyId, value, "CompanyId")
        End Set
    End Property

    Public Property CompanyCode As String
        Get
            Return _companyCode
        End Get
        Set(value As String)
            SetProperty(_companyCode, value, "CompanyCode")
        End Set
    End Property

    Public Property CompanyName As String
        Get
            Return _companyName
        End Get
        Set(value As String)
            SetProperty(_companyName, value, "CompanyName")
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            ' Only IsSelected is raised; nothing in this class limits how many options are
            ' selected at once.
            SetProperty(_isSelected, value, "IsSelected")
        End Set
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            ' No setter in this class raises a DisplayText change, so CompanyCode and CompanyName
            ' should be set before the item is bound.
            If Not String.IsNullOrWhiteSpace(CompanyName) Then Return $"{CompanyName} ({CompanyCode})"
            ' Same fallback as CompanyItemModel: a blank name gives the code alone, which is
            ' Nothing if no code was set, and a name without a code gives "Name ()".
            Return CompanyCode
        End Get
    End Property
End Class

' Holds one company's licensed-PC counts for binding and raises change notifications so that both
' summary strings refresh whenever any count actually changes. The starting values are five
' allowed, none active and five available.
Partial Public Class CompanyLicenceCounterModel
    Inherits ViewModelBase
    Private _companyId As Integer
    Private _companyCode As String
    Private _companyName As String
    Private _maxNodes As Integer = 5
    Private _activeNodesCount As Integer = 0
    Private _availableNodesCount As Integer = 5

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

    Public Property MaxNodes As Integer
        Get
            Return _maxNodes
        End Get
        Set(value As Integer)
            ' Each count setter re-raises both summary texts only when SetProperty reports a
            ' change, since those texts have no backing fields of their own.
            If SetProperty(_maxNodes, value, "MaxNodes") Then
                OnPropertyChanged("CounterSummaryText")
                OnPropertyChanged("AvailableText")
            End If
        End Set
    End Property

    Public Property ActiveNodesCount As Integer
        Get
            Return _activeNodesCount
        End Get
        Set(value As Integer)
            If SetProperty(_activeNodesCount, value, "ActiveNodesCount") Then
                OnPropertyChanged("CounterSummaryText")
                OnPropertyChanged("AvailableText")
            End If
        End Set
    End Property

    Public Property AvailableNodesCount As Integer
        Get
            Return _availableNodesCount
        End Get
        Set(value As Integer)
            ' AvailableNodesCount is stored independently: neither summary text reads it, yet its
            ' setter still raises both.
            If SetProperty(_availableNodesCount, value, "AvailableNodesCount") Then
                OnPropertyChanged("CounterSummaryText")
                OnPropertyChanged("AvailableText")
            End If
        End Set
    End Property

    Public ReadOnly Property CounterSummaryText As String
        Get
            Return $"{ActiveNodesCount} / {MaxNodes} PCs Active"
        End Get
    End Property

    Public ReadOnly Property AvailableText As String
        Get
            ' Derived from MaxNodes minus ActiveNodesCount and clamped at zero: 5 allowed with 2
            ' active shows "3 Available", while 5 allowed with 7 active shows "0 Available" rather
            ' than a negative.
            Dim available As Integer = Math.Max(0, MaxNodes - ActiveNodesCount)
            Return $"{available} Available"
        End Get
    End Property

End Class

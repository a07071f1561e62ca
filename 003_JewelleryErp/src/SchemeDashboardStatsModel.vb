''' <summary>
''' Carries summary figures for a scheme dashboard: counts of active schemes, customers, agents,
''' pending EMIs and matured schemes, plus collection totals for today, the month and overall. Every
''' property is a plain stored value whose setter raises a notification for its own name, even when
''' the value is unchanged. Nothing is derived or cross-checked here, so the caller that computes
''' the figures must keep them consistent.
''' </summary>
Public Class SchemeDashboardStatsModel
    Inherits ViewModelBase

    ''' <summary>
    ''' These fields have no initializers, so every count and amount starts at zero. A bound view
    ''' shows zero until a caller assigns the figures.
    ''' </summary>
    Private _totalActiveSchemes As Integer
    Private _totalCustomers As Integer
    Private _totalAgents As Integer
    ''' <summary>
    ''' The three collection totals are independent. This class does not require TodayCollection to
    ''' stay within MonthCollection, or MonthCollection within TotalCollection.
    ''' </summary>
    Private _todayCollection As Decimal
    Private _monthCollection As Decimal
    Private _totalCollection As Decimal
    Private _todayPendingEmis As Integer
    Private _maturedSchemesCount As Integer

    Public Property TotalActiveSchemes As Integer
        Get
            Return _totalActiveSchemes
        End Get
        Set(value As Integer)
            _totalActiveSchemes = value
            OnPropertyChanged("TotalActiveSchemes")
        End Set
    End Property

    Public Property TotalCustomers As Integer
        Get
            Return _totalCustomers
        End Get
        Set(value As Integer)
            _totalCustomers = value
            OnPropertyChanged("TotalCustomers")
        End Set
    End Property

    Public Property TotalAgents As Integer
        Get
            Return _totalAgents
        End Get
        Set(value As Integer)
            _totalAgents = value
            OnPropertyChanged("TotalAgents")
        End Set
    End Property

    Public Property TodayCollection As Decimal
        Get
            Return _todayCollection
        End Get
        Set(value As Decimal)
            _todayCollection = value
            OnPropertyChanged("TodayCollection")
        End Set
    End Property

    Public Property MonthCollection As Decimal
        Get
            Return _monthCollection
        End Get
        Set(value As Decimal)
            _monthCollection = value
            OnPropertyChanged("MonthCollection")
        End Set
    End Property

    Public Property TotalCollection As Decimal
        Get
            Return _totalCollection
        End Get
        Set(value As Decimal)
            _totalCollection = value
            OnPropertyChanged("TotalCollection")
        End Set
    End Property

    Public Property TodayPendingEmis As Integer
        Get
            Return _todayPendingEmis
        End Get
        Set(value As Integer)
            _todayPendingEmis = value
            OnPropertyChanged("TodayPendingEmis")
        End Set
    End Property

    Public Property MaturedSchemesCount As Integer
        Get
            Return _maturedSchemesCount
        End Get
        Set(value As Integer)
            _maturedSchemesCount = value
            OnPropertyChanged("MaturedSchemesCount")
        End Set
    End Property

End Class

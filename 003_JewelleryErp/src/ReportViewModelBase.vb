' Holds a report's From/To date range along with a quick-filter code that says which preset, if
' any, the range matches. Editing a date through its property works out the code again in
' CheckQuickDateMatch and then calls that date's hook. The three commands instead write the fields
' directly, raise every notification themselves and call OnQuickDateApplied once. Derived view
' models override the hooks to reload their data.
Imports System.ComponentModel
Imports System.Windows.Input

''' <summary>
''' Base class for report ViewModels that have From/To date filtering.
''' Provides quick date selection: Today / This Month / This Financial Year
''' </summary>
Public MustInherit Class ReportViewModelBase : Inherits ViewModelBase

    ' ══════════════════════════════════════════════════════════════════════
    ' DATE FILTER PROPERTIES (with auto-detection for quick date)
    ' ══════════════════════════════════════════════════════════════════════
    Protected _fromDate As Date = FinancialYearHelper.GetCurFinYearStartDate()
    ''' <summary>
    ''' Together with the from-date initializer this starts the range on the FIN_YEAR preset, which
    ''' matches the default code below.
    ''' </summary>
    Protected _toDate As Date = Date.Today
    Protected _quickDateFilter As String = "FIN_YEAR" ' Values: "", "TODAY", "MONTH", "FIN_YEAR", "CUSTOM"

    Public Property FromDate As Date
        Get
            Return _fromDate
        End Get
        Set(value As Date)
            ' SetProperty returns False for an unchanged date, so entering the same value again
            ' neither recomputes the code nor calls the hook.
            If SetProperty(_fromDate, value) Then
                ' Runs before the hook, so an override of OnFromDateChanged already sees the
                ' updated QuickDateFilter.
                CheckQuickDateMatch()
                OnFromDateChanged()
            End If
        End Set
    End Property

    Public Property ToDate As Date
        Get
            Return _toDate
        End Get
        Set(value As Date)
            If SetProperty(_toDate, value) Then
                CheckQuickDateMatch()
                OnToDateChanged()
            End If
        End Set
    End Property

    Public Property QuickDateFilter As String
        Get
            Return _quickDateFilter
        End Get
        Set(value As String)
            ' Setting the code does not move the dates; it only refreshes the three flags that the
            ' radio buttons bind to.
            If SetProperty(_quickDateFilter, value) Then
                OnPropertyChanged("IsThisFinYearSelected")
                OnPropertyChanged("IsThisMonthSelected")
                OnPropertyChanged("IsTodaySelected")
            End If
        End Set
    End Property

    ' Radio Button IsChecked bindings
    Public ReadOnly Property IsThisFinYearSelected As Boolean
        Get
            ' Worked out from QuickDateFilter on each read rather than stored, so the flags cannot
            ' disagree with the code.
            Return QuickDateFilter = "FIN_YEAR"
        End Get
    End Property

    Public ReadOnly Property IsThisMonthSelected As Boolean
        Get
            Return QuickDateFilter = "MONTH"
        End Get
    End Property

    Public ReadOnly Property IsTodaySelected As Boolean
        Get
            Return QuickDateFilter = "TODAY"
        End Get
    End Property

    ' ══════════════════════════════════════════════════════════════════════
    ' QUICK DATE COMMANDS
    ' ══════════════════════════════════════════════════════════════════════
    Public Property SetThisFinYearCommand As ICommand
    Public Property SetThisMonthCommand As ICommand
    Public Property SetTodayCommand As ICommand

    Public Sub New()
        ' Initialize quick date commands
        SetThisFinYearCommand = New RelayCommand(AddressOf ApplyThisFinYear)
        SetThisMonthCommand = New RelayCommand(AddressOf ApplyThisMonth)
        SetTodayCommand = New RelayCommand(AddressOf ApplyToday)
    End Sub

#Region "Quick Date Command Implementations"
    Public Overridable Sub ApplyThisFinYear()
        ' The fields are written without going through the properties, so neither
        ' CheckQuickDateMatch nor the per-date hooks run. Notifications for everything affected
        ' are raised by hand, and the reload hook fires once, after both dates are set.
        _quickDateFilter = "FIN_YEAR"
        _fromDate = FinancialYearHelper.GetCurFinYearStartDate()
        _toDate = Date.Today
        OnPropertyChanged(NameOf(FromDate))
        OnPropertyChanged(NameOf(ToDate))
        OnPropertyChanged(NameOf(QuickDateFilter))
        OnPropertyChanged(NameOf(IsThisFinYearSelected))
        OnPropertyChanged(NameOf(IsThisMonthSelected))
        OnPropertyChanged(NameOf(IsTodaySelected))
        OnQuickDateApplied()
    End Sub

    Public Overridable Sub ApplyThisMonth()
        _quickDateFilter = "MONTH"
        ' First day of the current month: on the 17th the range runs from the 1st to the 17th.
        _fromDate = New Date(Date.Today.Year, Date.Today.Month, 1)
        _toDate = Date.Today
        OnPropertyChanged(NameOf(FromDate))
        OnPropertyChanged(NameOf(ToDate))
        OnPropertyChanged(NameOf(QuickDateFilter))
        OnPropertyChanged(NameOf(IsThisFinYearSelected))
        OnPropertyChanged(NameOf(IsThisMonthSelected))
        OnPropertyChanged(NameOf(IsTodaySelected))
        OnQuickDateApplied()
    End Sub

    Public Overridable Sub ApplyToday()
        _quickDateFilter = "TODAY"
        _fromDate = Date.Today
        _toDate = Date.Today
        OnPropertyChanged(NameOf(FromDate))
        OnPropertyChanged(NameOf(ToDate))
        OnPropertyChanged(NameOf(QuickDateFilter))
        OnPropertyChanged(NameOf(IsThisFinYearSelected))
        OnPropertyChanged(NameOf(IsThisMonthSelected))
        OnPropertyChanged(NameOf(IsTodaySelected))
        OnQuickDateApplied()
    End Sub

    Protected Overridable Sub CheckQuickDateMatch()
        Dim finYearStart As Date = FinancialYearHelper.GetCurFinYearStartDate().Date
        Dim monthStart As Date = New Date(Date.Today.Year, Date.Today.Month, 1).Date
        Dim todayDate As Date = Date.Today.Date

        ' The tests run in this order, so a range that fits more than one preset takes the first
        ' one. On the 1st of a month, From = To = today gives MONTH rather than TODAY. Any other
        ' pair, including a To earlier than today, becomes CUSTOM.
        If _fromDate.Date = finYearStart AndAlso _toDate.Date = todayDate Then
            _quickDateFilter = "FIN_YEAR"
        ElseIf _fromDate.Date = monthStart AndAlso _toDate.Date = todayDate Then
            _quickDateFilter = "MONTH"
        ElseIf _fromDate.Date = todayDate AndAlso _toDate.Date = todayDate Then
            _quickDateFilter = "TODAY"
        Else
            _quickDateFilter = "CUSTOM"
        End If

        ' Raised even when the code is unchanged, because the field was assigned directly rather
        ' than through SetProperty.
        OnPropertyChanged(NameOf(QuickDateFilter))
        OnPropertyChanged(NameOf(IsThisFinYearSelected))
        OnPropertyChanged(NameOf(IsThisMonthSelected))
        OnPropertyChanged(NameOf(IsTodaySelected))
    End Sub

    ''' <summary>
    ''' Empty by default; it is called only after a FromDate change made through the property, never
    ''' by the quick-date commands.
    ''' </summary>
    Protected Overridable Sub OnFromDateChanged()
    End Sub

    Protected Overridable Sub OnToDateChanged()
    End Sub

    ''' <summary>
    ''' Called once per quick-date command, after all notifications have been raised.
    ''' </summary>
    Protected Overridable Sub OnQuickDateApplied()
    End Sub
#End Region


End Class

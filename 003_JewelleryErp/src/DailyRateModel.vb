' View-model rows for two rate grids, both raising change notifications through the inherited
' SetProperty and OnPropertyChanged. AkgsmaRateRowViewModel compares a published rate with the
' rate currently held in the ERP. Whenever SetProperty reports a change to either rate,
' RecalculateDifference runs and derives the difference, its display text, a type flag and a
' status in one pass. DynamicRateItemViewModel holds one rate entry and passes each changed Rate
' to a callback supplied by the caller.
Imports System.ComponentModel

''' <summary>
''' Represents a row in the Akgsma Auto-Fetch Rates comparison grid.
''' </summary>
Partial Public Class AkgsmaRateRowViewModel
    Inherits ViewModelBase

    Public Property MetalType As String = ""
    Public Property Purity As String = ""
    Public Property DisplayName As String = ""
    Public Property PublishedDateText As String = ""

    Private _publishedRate As Decimal = 0D
    Public Property PublishedRate As Decimal
        Get
            Return _publishedRate
        End Get
        Set(value As Decimal)
            If SetProperty(_publishedRate, value, "PublishedRate") Then
                RecalculateDifference()
            End If
        End Set
    End Property

    Private _currentErpRate As Decimal = 0D
    Public Property CurrentErpRate As Decimal
        Get
            Return _currentErpRate
        End Get
        Set(value As Decimal)
            If SetProperty(_currentErpRate, value, "CurrentErpRate") Then
                RecalculateDifference()
            End If
        End Set
    End Property

    Private _difference As Decimal = 0D
    Public Property Difference As Decimal
        Get
            Return _difference
        End Get
        Set(value As Decimal)
            SetProperty(_difference, value, "Difference")
        End Set
    End Property

    ''' <summary>
    ''' Start-up text shown until RecalculateDifference first runs; that method writes the longer
    ''' "Synced (Matches ERP)" text instead.
    ''' </summary>
    Private _differenceText As String = "Synced"
    Public Property DifferenceText As String
        Get
            Return _differenceText
        End Get
        Set(value As String)
            SetProperty(_differenceText, value, "DifferenceText")
        End Set
    End Property

    Private _differenceType As String = "SYNCED"
    Public Property DifferenceType As String
        Get
            Return _differenceType
        End Get
        Set(value As String)
            SetProperty(_differenceType, value, "DifferenceType")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, so every new row starts ticked for approval until the user clears it.
    ''' </summary>
    Private _isSelectedForApproval As Boolean = True
    Public Property IsSelectedForApproval As Boolean
        Get
            Return _isSelectedForApproval
        End Get
        Set(value As Boolean)
            SetProperty(_isSelectedForApproval, value, "IsSelectedForApproval")
        End Set
    End Property

    Private _statusText As String = "Active / Confirmed"
    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(value As String)
            SetProperty(_statusText, value, "StatusText")
        End Set
    End Property

    Public Sub RecalculateDifference()
        ' Published minus ERP, so a positive value means the published rate is higher. The field
        ' is written directly, bypassing the Difference setter, which is why Difference is
        ' announced by hand below.
        _difference = _publishedRate - _currentErpRate

        ' Gaps below 0.01 count as matching. Published 6250.004 against ERP 6250.00 gives 0.004,
        ' which is SYNCED. Published 6250.00 against 6200.00 gives 50, which becomes "+ ₹50.00
        ' (Increase)", POSITIVE, Pending Confirmation.
        If Math.Abs(_difference) < 0.01D Then
            DifferenceText = "Synced (Matches ERP)"
            DifferenceType = "SYNCED"
            StatusText = "Active / Confirmed"
        ElseIf _difference > 0 Then
            DifferenceText = $"+ ₹{_difference:N2} (Increase)"
            DifferenceType = "POSITIVE"
            StatusText = "Pending Confirmation"
        Else
            ' The sign is dropped here and shown as a leading minus, so a difference of -12.5
            ' reads "- ₹12.50 (Decrease)".
            DifferenceText = $"- ₹{Math.Abs(_difference):N2} (Decrease)"
            DifferenceType = "NEGATIVE"
            StatusText = "Pending Confirmation"
        End If

        OnPropertyChanged("Difference")
        OnPropertyChanged("DifferenceText")
        OnPropertyChanged("DifferenceType")
        OnPropertyChanged("StatusText")
    End Sub
End Class

''' <summary>
''' Represents a dynamic rate row (Metal in header, Subsequent row as Purity) for the metal rate grid.
''' </summary>
Partial Public Class DynamicRateItemViewModel
    Inherits ViewModelBase

    Public Property ItemType As String = "PURITY"
    Public Property Id As Integer = 0
    Public Property MetalId As Integer = 0
    Public Property MetalName As String = ""
    Public Property PurityName As String = ""
    Public Property Karat As Decimal = 0D
    Public Property Fineness As Decimal = 0D
    Public Property DisplayLabel As String = ""

    Private _rate As Decimal = 0D
    Public Property Rate As Decimal
        Get
            Return _rate
        End Get
        Set(value As Decimal)
            If SetProperty(_rate, value, "Rate") Then
                ' The null-conditional call makes the callback optional. It fires only when
                ' SetProperty returns True, not on every assignment.
                OnRateChangedAction?.Invoke(value)
            End If
        End Set
    End Property

    Public Property OnRateChangedAction As Action(Of Decimal) = Nothing
End Class

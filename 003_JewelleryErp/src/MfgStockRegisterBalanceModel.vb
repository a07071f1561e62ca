''' <summary>
''' Display model for a stock register balance row.
''' </summary>
Public Class MfgStockRegisterBalanceModel
    Inherits ViewModelBase

    ''' <summary>
    ''' The setters here assign fields directly, so reassigning a balance raises no change
    ''' notification. That includes DisplayLabel, which is derived from these values.
    ''' </summary>
    Private _registerId As Integer
    Private _registerCode As String = ""
    Private _registerName As String = ""
    Private _groupName As String = ""
    Private _category As String = ""
    ''' <summary>
    ''' The gross and net balances are independent decimals starting at 0. Nothing here checks that
    ''' net is at most gross.
    ''' </summary>
    Private _availableGrwt As Decimal = 0D
    Private _availableNtwt As Decimal = 0D

    Public Property RegisterId As Integer
        Get
            Return _registerId
        End Get
        Set(value As Integer)
            _registerId = value
        End Set
    End Property

    Public Property RegisterCode As String
        Get
            Return _registerCode
        End Get
        Set(value As String)
            _registerCode = value
        End Set
    End Property

    Public Property RegisterName As String
        Get
            Return _registerName
        End Get
        Set(value As String)
            _registerName = value
        End Set
    End Property

    Public Property GroupName As String
        Get
            Return _groupName
        End Get
        Set(value As String)
            _groupName = value
        End Set
    End Property

    Public Property Category As String
        Get
            Return _category
        End Get
        Set(value As String)
            _category = value
        End Set
    End Property

    ''' <summary>Current available gross weight.</summary>
    Public Property AvailableGrwt As Decimal
        Get
            Return _availableGrwt
        End Get
        Set(value As Decimal)
            _availableGrwt = value
        End Set
    End Property

    ''' <summary>Current available net weight.</summary>
    Public Property AvailableNtwt As Decimal
        Get
            Return _availableNtwt
        End Get
        Set(value As Decimal)
            _availableNtwt = value
        End Set
    End Property

    ''' <summary>Formatted display string.</summary>
    Public ReadOnly Property DisplayLabel As String
        Get
            ' Rebuilt from the public properties on every read and shows the gross weight only,
            ' with three decimals in the current culture. For example, code R1, name Fine Gold and
            ' 125.5 give "R1 - Fine Gold (Bal: 125.500 g)".
            Return $"{RegisterCode} - {RegisterName} (Bal: {AvailableGrwt:N3} g)"
        End Get
    End Property

End Class

''' <summary>
''' Represents one line of an old-metal purchase as a bindable row. Every property keeps its value
''' in a private backing field. After storing it, the setter raises PropertyChanged with that
''' property's own name, so a bound grid or form refreshes the matching cell. The event fires on
''' every assignment, even when the value is unchanged. The name strings must match the property
''' names exactly for bindings to react. The class derives nothing: Ntwt and Amount are not
''' calculated from Grwt, Stwt or Rate, so whoever sets them must keep them consistent. Purity is
''' stored as free text.
''' </summary>
Public Class OldPurchaseRowData
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    Private _slNo As Integer
    Public Property SlNo As Integer
        Get
            Return _slNo
        End Get
        Set(value As Integer)
            _slNo = value : NotifyPropertyChanged("SlNo")
        End Set
    End Property

    Private _itemName As String
    Public Property ItemName As String
        Get
            Return _itemName
        End Get
        Set(value As String)
            _itemName = value : NotifyPropertyChanged("ItemName")
        End Set
    End Property

    Private _purity As String
    Public Property Purity As String
        Get
            Return _purity
        End Get
        Set(value As String)
            _purity = value : NotifyPropertyChanged("Purity")
        End Set
    End Property

    Private _grwt As Decimal
    Public Property Grwt As Decimal
        Get
            Return _grwt
        End Get
        Set(value As Decimal)
            _grwt = value : NotifyPropertyChanged("Grwt")
        End Set
    End Property

    Private _stwt As Decimal
    Public Property Stwt As Decimal
        Get
            Return _stwt
        End Get
        Set(value As Decimal)
            _stwt = value : NotifyPropertyChanged("Stwt")
        End Set
    End Property

    Private _ntwt As Decimal
    Public Property Ntwt As Decimal
        Get
            Return _ntwt
        End Get
        Set(value As Decimal)
            _ntwt = value : NotifyPropertyChanged("Ntwt")
        End Set
    End Property

    Private _rate As Decimal
    Public Property Rate As Decimal
        Get
            Return _rate
        End Get
        Set(value As Decimal)
            _rate = value : NotifyPropertyChanged("Rate")
        End Set
    End Property

    Private _schg As Decimal
    Public Property Schg As Decimal
        Get
            Return _schg
        End Get
        Set(value As Decimal)
            _schg = value : NotifyPropertyChanged("Schg")
        End Set
    End Property

    Private _dipwt As Decimal
    Public Property Dipwt As Decimal
        Get
            Return _dipwt
        End Get
        Set(value As Decimal)
            _dipwt = value : NotifyPropertyChanged("Dipwt")
        End Set
    End Property

    Private _xrfValue As Decimal
    Public Property XrfValue As Decimal
        Get
            Return _xrfValue
        End Get
        Set(value As Decimal)
            _xrfValue = value : NotifyPropertyChanged("XrfValue")
        End Set
    End Property

    Private _dchg As Decimal
    Public Property Dchg As Decimal
        Get
            Return _dchg
        End Get
        Set(value As Decimal)
            _dchg = value : NotifyPropertyChanged("Dchg")
        End Set
    End Property

    Private _amount As Decimal
    Public Property Amount As Decimal
        Get
            Return _amount
        End Get
        Set(value As Decimal)
            _amount = value : NotifyPropertyChanged("Amount")
        End Set
    End Property
End Class

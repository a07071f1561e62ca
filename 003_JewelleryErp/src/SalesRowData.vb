' Holds one editable line of a sales document so that a bound view can react to edits. Each public
' property wraps a private field, and on every set it stores the value and then raises
' PropertyChanged with the property's name. No property derives or recalculates another, so a
' change to a weight or a charge leaves Amount as it was unless the caller sets Amount too.
Imports System.ComponentModel

''' <summary>
''' Implementing INotifyPropertyChanged lets data-binding refresh a displayed row when any of its
''' properties is assigned from code.
''' </summary>
Public Class SalesRowData
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' With no subscribers, RaiseEvent does nothing. The name passed must match the property name
    ''' exactly, because listeners compare it as text, so a misspelt name would leave them unaware
    ''' of the change.
    ''' </summary>
    Private Sub NotifyPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' Backing fields: the Decimal fields start at zero and the string fields at Nothing, so an
    ''' unset row reports zero weights and amounts.
    ''' </summary>
    Private _name As String
    Private _hsn As String
    Private _grsWt As Decimal
    Private _netWt As Decimal
    Private _touch As Decimal
    Private _pureWt As Decimal
    Private _stnAmt As Decimal
    Private _mc As Decimal
    Private _othChg As Decimal
    Private _amount As Decimal
    Private _gstRate As Decimal
    Private _stnWt As Decimal
    Private _diaWt As Decimal
    Private _diaAmt As Decimal
    Private _ratePerGram As Decimal
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            ' The notification is raised after the field is written, so handlers read the new
            ' value. It fires even when the value is unchanged, because no comparison is made, so
            ' a handler that assigns this same property again re-enters without end.
            NotifyPropertyChanged("Name")
        End Set
    End Property
    Public Property Hsn As String
        Get
            Return _hsn
        End Get
        Set(value As String)
            _hsn = value
            NotifyPropertyChanged("Hsn")
        End Set
    End Property
    Public Property GrsWt As Decimal
        Get
            Return _grsWt
        End Get
        Set(value As Decimal)
            _grsWt = value
            NotifyPropertyChanged("GrsWt")
        End Set
    End Property
    Public Property NetWt As Decimal
        Get
            Return _netWt
        End Get
        Set(value As Decimal)
            _netWt = value
            NotifyPropertyChanged("NetWt")
        End Set
    End Property
    Public Property Touch As Decimal
        Get
            Return _touch
        End Get
        Set(value As Decimal)
            _touch = value
            NotifyPropertyChanged("Touch")
        End Set
    End Property
    Public Property PureWt As Decimal
        Get
            Return _pureWt
        End Get
        Set(value As Decimal)
            _pureWt = value
            NotifyPropertyChanged("PureWt")
        End Set
    End Property
    Public Property StnAmt As Decimal
        Get
            Return _stnAmt
        End Get
        Set(value As Decimal)
            _stnAmt = value
            NotifyPropertyChanged("StnAmt")
        End Set
    End Property
    Public Property Mc As Decimal
        Get
            Return _mc
        End Get
        Set(value As Decimal)
            _mc = value
            NotifyPropertyChanged("Mc")
        End Set
    End Property
    Public Property OthChg As Decimal
        Get
            Return _othChg
        End Get
        Set(value As Decimal)
            _othChg = value
            NotifyPropertyChanged("OthChg")
        End Set
    End Property
    ''' <summary>
    ''' Amount is stored as given, not worked out from the weights, rates or charges on this row.
    ''' </summary>
    Public Property Amount As Decimal
        Get
            Return _amount
        End Get
        Set(value As Decimal)
            _amount = value
            NotifyPropertyChanged("Amount")
        End Set
    End Property
    Public Property GstRate As Decimal
        Get
            Return _gstRate
        End Get
        Set(value As Decimal)
            _gstRate = value
            NotifyPropertyChanged("GstRate")
        End Set
    End Property
    Public Property StnWt As Decimal
        Get
            Return _stnWt
        End Get
        Set(value As Decimal)
            _stnWt = value
            NotifyPropertyChanged("StnWt")
        End Set
    End Property
    Public Property DiaWt As Decimal
        Get
            Return _diaWt
        End Get
        Set(value As Decimal)
            _diaWt = value
            NotifyPropertyChanged("DiaWt")
        End Set
    End Property
    Public Property DiaAmt As Decimal
        Get
            Return _diaAmt
        End Get
        Set(value As Decimal)
            _diaAmt = value
            NotifyPropertyChanged("DiaAmt")
        End Set
    End Property
    ''' <summary>
    ''' Changing RatePerGram raises only its own notification, not one for Amount.
    ''' </summary>
    Public Property RatePerGram As Decimal
        Get
            Return _ratePerGram
        End Get
        Set(value As Decimal)
            _ratePerGram = value
            NotifyPropertyChanged("RatePerGram")
        End Set
    End Property
End Class

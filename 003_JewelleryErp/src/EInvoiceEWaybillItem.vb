' Holds one bill's party, weight and amount figures together with its generation state, for
' display in a bound list. The three backed properties route changes through OnPropertyChanged,
' which names the changed property in the PropertyChanged event so a bound view refreshes just
' that field.
Imports System.ComponentModel

''' <summary>
''' Row model. Only Status, IsGenerating and IrnOrEwbNo (set once the document is generated) announce
''' changes, so set the other properties before the row is bound.
''' </summary>
Public Class EInvoiceEWaybillItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Bound views match the name string against property names, so each caller must pass the exact
    ''' property name or that field will not refresh.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property Id As Long

    Public Property DocType As String = ""

    Public Property BillNo As String = ""

    Public Property TrDate As String = ""

    Public Property PartyName As String = ""

    Public Property GstNo As String = ""

    Public Property Grwt As Decimal = 0

    Public Property Ntwt As Decimal = 0

    Public Property Amount As Decimal = 0

    Public Property GstAmount As Decimal = 0

    Public Property TotalValue As Decimal = 0

    Private _irnOrEwbNo As String = ""
    Public Property IrnOrEwbNo As String
        Get
            Return _irnOrEwbNo
        End Get
        Set(value As String)
            ' Assigning the current value again raises no event, so repeated sets cause no
            ' redundant refreshes.
            If _irnOrEwbNo <> value Then
                _irnOrEwbNo = value
                OnPropertyChanged("IrnOrEwbNo")
            End If
        End Set
    End Property

    Public Property ButtonText As String = "Generate"

    ''' <summary>
    ''' A new row starts as "PENDING"; setting "PENDING" again raises nothing.
    ''' </summary>
    Private _status As String = "PENDING"
    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            If _status <> value Then
                _status = value
                OnPropertyChanged("Status")
            End If
        End Set
    End Property

    Private _isGenerating As Boolean = False
    Public Property IsGenerating As Boolean
        Get
            Return _isGenerating
        End Get
        Set(value As Boolean)
            ' Same guard as the string setters: only a true-to-false or false-to-true change
            ' notifies.
            If _isGenerating <> value Then
                _isGenerating = value
                OnPropertyChanged("IsGenerating")
            End If
        End Set
    End Property

End Class

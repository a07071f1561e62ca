''' <summary>
''' Holds one document row for a manual e-invoice list. Bill details are plain auto-properties.
''' Selection, status and the returned IRN, acknowledgement, e-way bill and QR fields raise change
''' notifications through SetProperty. Status starts as "PENDING" and DocType as "E-INVOICE", and
''' every text field starts as an empty string rather than Nothing.
''' </summary>
Public Class ManualEInvoiceItem
    Inherits ViewModelBase

    Private _isSelected As Boolean = False
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isSelected, value, NameOf(IsSelected))
        End Set
    End Property

    ''' <summary>
    ''' The auto-properties from Id through TotalValue raise no change notification, so later
    ''' changes to them do not refresh bound views.
    ''' </summary>
    Public Property Id As Long

    Public Property DocType As String = "E-INVOICE"

    Public Property BillNo As String = ""

    Public Property TrDate As String = ""

    Public Property PartyName As String = ""

    Public Property GstNo As String = ""

    Public Property Grwt As Decimal = Decimal.Zero

    Public Property Ntwt As Decimal = Decimal.Zero

    Public Property Amount As Decimal = Decimal.Zero

    Public Property GstAmount As Decimal = Decimal.Zero

    Public Property TotalValue As Decimal = Decimal.Zero

    Private _status As String = "PENDING"
    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            Me.SetProperty(_status, value, NameOf(Status))
        End Set
    End Property

    Private _irn As String = ""
    Public Property Irn As String
        Get
            Return _irn
        End Get
        Set(value As String)
            Me.SetProperty(_irn, value, NameOf(Irn))
        End Set
    End Property

    Private _ackNo As String = ""
    Public Property AckNo As String
        Get
            Return _ackNo
        End Get
        Set(value As String)
            Me.SetProperty(_ackNo, value, NameOf(AckNo))
        End Set
    End Property

    Private _ackDate As String = ""
    Public Property AckDate As String
        Get
            Return _ackDate
        End Get
        Set(value As String)
            Me.SetProperty(_ackDate, value, NameOf(AckDate))
        End Set
    End Property

    Private _ewayBillNo As String = ""
    Public Property EwayBillNo As String
        Get
            Return _ewayBillNo
        End Get
        Set(value As String)
            Me.SetProperty(_ewayBillNo, value, NameOf(EwayBillNo))
        End Set
    End Property

    Private _ewayBillDate As String = ""
    Public Property EwayBillDate As String
        Get
            Return _ewayBillDate
        End Get
        Set(value As String)
            Me.SetProperty(_ewayBillDate, value, NameOf(EwayBillDate))
        End Set
    End Property

    Private _qrCode As String = ""
    Public Property QrCode As String
        Get
            Return _qrCode
        End Get
        Set(value As String)
            Me.SetProperty(_qrCode, value, NameOf(QrCode))
        End Set
    End Property

    ''' <summary>
    ''' Returns the IRN when it has non-blank text, else the e-way bill number, else "-". It is
    ''' computed on each read and raises no notification of its own, so setting Irn or EwayBillNo
    ''' does not by itself refresh a binding to it.
    ''' </summary>
    Public ReadOnly Property IrnOrEwbDisplay As String
        Get
            If Not String.IsNullOrWhiteSpace(Irn) Then Return Irn
            If Not String.IsNullOrWhiteSpace(EwayBillNo) Then Return EwayBillNo
            Return "-"
        End Get
    End Property
End Class

' Holds the data for a receipt-entry screen in two passive containers: a summary of one issue
' voucher that renders itself as a single pick-list line, and one receipt row with identity,
' weight, purity, rate and charge fields. Neither class derives one value from another. Any totals
' must be computed elsewhere and assigned to the row.
Imports BizObjs
''' <summary>
''' Summary of one issue voucher, keyed by IssueID. Its gross and net totals arrive already summed.
''' </summary>
Public Class PendingIssueVoucherItem
    Property IssueID As Long
    Property DocumentNo As String
    Property TrDate As Date
    Property Category As String
    Property PartyID As String
    Property PartyName As String
    Property TotalGrossWt As Decimal
    Property TotalNetWt As Decimal
    ''' <summary>
    ''' Purpose and TotDct start as an empty string and zero, so they can be used without
    ''' assignment. The other string properties here start as Nothing.
    ''' </summary>
    Property Purpose As String = ""
    Property TotDct As Decimal = 0

    ''' <summary>
    ''' Joins four parts with two spaces, a bar and two spaces: document number, date as
    ''' day/month/four-digit year, party name, and gross weight fixed to three decimals with a g
    ''' suffix. For example, a gross of 12.5 shows as "Gross: 12.500g". A Nothing DocumentNo or
    ''' PartyName renders as empty text.
    ''' </summary>
    Public ReadOnly Property DisplayText As String
        Get
            Return $"{DocumentNo}  |  {TrDate:dd/MM/yyyy}  |  {PartyName}  |  Gross: {TotalGrossWt:F3}g"
        End Get
    End Property
End Class
''' <summary>
''' Each property wraps a backing field with a default. Setters store the value with no validation,
''' rounding or recalculation, so setting Grwt or Stwt leaves Ntwt and TotalValue unchanged.
''' </summary>
Public Class ReceiptRowViewModel : Inherits ViewModelBase

    ''' <summary>
    ''' SlNo stays 0 until the caller numbers the row.
    ''' </summary>
    Private _SlNo As Int32 = 0
    Public Property SlNo() As Int32
        Get
            Return _SlNo
        End Get
        Set(ByVal value As Int32)
            _SlNo = value
        End Set
    End Property

    Private _Barcode As String = ""
    Public Property Barcode() As String
        Get
            Return _Barcode
        End Get
        Set(ByVal value As String)
            _Barcode = value
        End Set
    End Property

    Private _Huid As String = ""
    Public Property Huid() As String
        Get
            Return _Huid
        End Get
        Set(ByVal value As String)
            _Huid = value
        End Set
    End Property

    Private _Metal As String = ""
    Public Property Metal() As String
        Get
            Return _Metal
        End Get
        Set(ByVal value As String)
            _Metal = value
        End Set
    End Property

    Private _Item As String = ""
    Public Property Item() As String
        Get
            Return _Item
        End Get
        Set(ByVal value As String)
            _Item = value
        End Set
    End Property

    Private _Make As String = ""
    Public Property Make() As String
        Get
            Return _Make
        End Get
        Set(ByVal value As String)
            _Make = value
        End Set
    End Property

    ''' <summary>
    ''' Unit defaults to 1, unlike the Decimal fields, which start at 0.
    ''' </summary>
    Private _Unit As Int32 = 1
    Public Property Unit() As Int32
        Get
            Return _Unit
        End Get
        Set(ByVal value As Int32)
            _Unit = value
        End Set
    End Property

    Private _Grwt As Decimal = 0
    Public Property Grwt() As Decimal
        Get
            Return _Grwt
        End Get
        Set(ByVal value As Decimal)
            _Grwt = value
        End Set
    End Property

    Private _Stwt As Decimal = 0
    Public Property Stwt() As Decimal
        Get
            Return _Stwt
        End Get
        Set(ByVal value As Decimal)
            _Stwt = value
        End Set
    End Property

    Private _Dct As Decimal = 0
    Public Property Dct() As Decimal
        Get
            Return _Dct
        End Get
        Set(ByVal value As Decimal)
            _Dct = value
        End Set
    End Property

    Private _Dno As Decimal = 0
    Public Property Dno() As Decimal
        Get
            Return _Dno
        End Get
        Set(ByVal value As Decimal)
            _Dno = value
        End Set
    End Property

    Private _Adwt As Decimal = 0
    Public Property Adwt() As Decimal
        Get
            Return _Adwt
        End Get
        Set(ByVal value As Decimal)
            _Adwt = value
        End Set
    End Property

    Private _Ntwt As Decimal = 0
    Public Property Ntwt() As Decimal
        Get
            Return _Ntwt
        End Get
        Set(ByVal value As Decimal)
            _Ntwt = value
        End Set
    End Property

    ''' <summary>
    ''' Purity is text defaulting to "22", so any arithmetic on it needs parsing by the caller. An
    ''' empty or non-numeric value is accepted here.
    ''' </summary>
    Private _Purity As String = "22"
    Public Property Purity() As String
        Get
            Return _Purity
        End Get
        Set(ByVal value As String)
            _Purity = value
        End Set
    End Property

    Private _Tagwt As Decimal = 0
    Public Property Tagwt() As Decimal
        Get
            Return _Tagwt
        End Get
        Set(ByVal value As Decimal)
            _Tagwt = value
        End Set
    End Property

    Private _Rate As Decimal = 0
    Public Property Rate() As Decimal
        Get
            Return _Rate
        End Get
        Set(ByVal value As Decimal)
            _Rate = value
        End Set
    End Property

    Private _TotalValue As Decimal = 0
    Public Property TotalValue() As Decimal
        Get
            Return _TotalValue
        End Get
        Set(ByVal value As Decimal)
            _TotalValue = value
        End Set
    End Property

    Private _Schg As Decimal = 0
    Public Property Schg() As Decimal
        Get
            Return _Schg
        End Get
        Set(ByVal value As Decimal)
            _Schg = value
        End Set
    End Property

    Private _Dchg As Decimal = 0
    Public Property Dchg() As Decimal
        Get
            Return _Dchg
        End Get
        Set(ByVal value As Decimal)
            _Dchg = value
        End Set
    End Property

    Private _Mchg As Decimal = 0
    Public Property Mchg() As Decimal
        Get
            Return _Mchg
        End Get
        Set(ByVal value As Decimal)
            _Mchg = value
        End Set
    End Property
    ''' <summary>
    ''' OthChg, like Schg, Dchg and Mchg, starts at 0, and this class does not add it into
    ''' TotalValue.
    ''' </summary>
    Private _OthChg As Decimal = 0
    Public Property OthChg() As Decimal
        Get
            Return _OthChg
        End Get
        Set(ByVal value As Decimal)
            _OthChg = value
        End Set
    End Property
#Region "Constructor"
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The parent argument is not kept, so a row built this way holds no link back to the
    ''' ReceiptEntryViewModel.
    ''' </summary>
    Public Sub New(parent As ReceiptEntryViewModel)
    End Sub

#End Region
    Public Sub UpdateRowLists()

    End Sub

End Class

''' <summary>
''' Holds one service line of a receipt, such as making charges, and keeps its tax, total and
''' rounded net figures in step with its inputs. Changing ServiceValue or any of the three tax
''' percentages runs Recalculate. Recalculate writes the derived amounts through their own setters,
''' so each one raises its own change notification. Setting a derived amount directly triggers
''' nothing.
''' </summary>
Public Class ReceiptServiceRowViewModel
    Inherits ViewModelBase

#Region "Fields"
    Private _serviceName As String = "Making Charges"
    Private _serviceBillNo As String = ""
    Private _serviceValue As Decimal = 0D
    Private _cgstPer As Decimal = 0D
    Private _cgstAmount As Decimal = 0D
    Private _sgstPer As Decimal = 0D
    Private _sgstAmount As Decimal = 0D
    Private _igstPer As Decimal = 0D
    Private _igstAmount As Decimal = 0D
    Private _totalAmount As Decimal = 0D
    ''' <summary>
    ''' Rounding difference, NetAmount minus TotalAmount: positive when the total was rounded up,
    ''' negative when rounded down.
    ''' </summary>
    Private _rdof As Decimal = 0D
    Private _netAmount As Decimal = 0D
#End Region

#Region "Properties"

    Public Property ServiceName As String
        Get
            Return _serviceName
        End Get
        Set(value As String)
            Me.SetProperty(_serviceName, value, "ServiceName")
        End Set
    End Property

    Public Property ServiceBillNo As String
        Get
            Return _serviceBillNo
        End Get
        Set(value As String)
            Me.SetProperty(_serviceBillNo, value, "ServiceBillNo")
        End Set
    End Property

    Public Property ServiceValue As Decimal
        Get
            Return _serviceValue
        End Get
        Set(value As Decimal)
            ' Recalculate runs only when SetProperty reports a change, so assigning the same value
            ' again does no work.
            If Me.SetProperty(_serviceValue, value, "ServiceValue") Then Recalculate()
        End Set
    End Property

    Public Property CGSTPer As Decimal
        Get
            Return _cgstPer
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_cgstPer, value, "CGSTPer") Then Recalculate()
        End Set
    End Property

    Public Property CGSTAmount As Decimal
        Get
            Return _cgstAmount
        End Get
        Set(value As Decimal)
            ' Recalculate fills this in. A value assigned here directly lasts only until
            ' ServiceValue or a tax percentage next changes, and it does not update TotalAmount or
            ' NetAmount.
            Me.SetProperty(_cgstAmount, value, "CGSTAmount")
        End Set
    End Property

    Public Property SGSTPer As Decimal
        Get
            Return _sgstPer
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_sgstPer, value, "SGSTPer") Then Recalculate()
        End Set
    End Property


    Public Property SGSTAmount As Decimal
        Get
            Return _sgstAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_sgstAmount, value, "SGSTAmount")
        End Set
    End Property

    Public Property IGSTPer As Decimal
        Get
            Return _igstPer
        End Get
        Set(value As Decimal)
            If Me.SetProperty(_igstPer, value, "IGSTPer") Then Recalculate()
        End Set
    End Property

    Public Property IGSTAmount As Decimal
        Get
            Return _igstAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_igstAmount, value, "IGSTAmount")
        End Set
    End Property

    Public Property TotalAmount As Decimal
        Get
            Return _totalAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_totalAmount, value, "TotalAmount")
        End Set
    End Property

    Public Property Rdof As Decimal
        Get
            Return _rdof
        End Get
        Set(value As Decimal)
            Me.SetProperty(_rdof, value, "Rdof")
        End Set
    End Property

    Public Property NetAmount As Decimal
        Get
            Return _netAmount
        End Get
        Set(value As Decimal)
            Me.SetProperty(_netAmount, value, "NetAmount")
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Each tax is rounded to two places before summing, then the total is rounded to a whole unit.
    ''' Example: ServiceValue 1000.55 with CGST and SGST at 9 gives 90.05 each, a total of 1180.65,
    ''' a net of 1181 and an Rdof of 0.35.
    ''' </summary>
    Private Sub Recalculate()
        CGSTAmount = Math.Round(ServiceValue * (CGSTPer / 100D), 2)
        SGSTAmount = Math.Round(ServiceValue * (SGSTPer / 100D), 2)
        IGSTAmount = Math.Round(ServiceValue * (IGSTPer / 100D), 2)
        ' The sum includes all three tax amounts, so any percentage left at zero simply
        ' contributes nothing.
        Dim tot = ServiceValue + CGSTAmount + SGSTAmount + IGSTAmount
        TotalAmount = tot
        ' Math.Round on a Decimal with no mode rounds halves to the nearest even number, so 1180.5
        ' becomes 1180 and Rdof is -0.5.
        Dim net = Math.Round(tot, 0)
        Rdof = net - tot
        ' NetAmount is set after Rdof, so listeners reacting to NetAmount already see the matching
        ' Rdof.
        NetAmount = net
    End Sub

End Class

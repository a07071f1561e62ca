''' <summary>
''' Plain property holders for stock-register rows of metals, loose stones and alloys, and for
''' billing lines. None of them derives closing or balance figures, so whatever fills them must
''' supply opening, inward, outward and closing values that agree. The stock classes default every
''' string to empty and every number to zero, so an unset row reads as blank rather than Nothing.
''' The metal row's activity check is the only computed value.
''' </summary>
Public Class MetalCategoryStockItem
    Public Property CategoryName As String = ""
    Public Property RegisterName As String = ""
    Public Property MetalName As String = ""
    Public Property Purity As String = ""
    Public Property TouchPct As Decimal = 0D

    Public Property OpeningGrwt As Decimal = 0D
    Public Property OpeningNtwt As Decimal = 0D

    Public Property InwardPcs As Integer = 0
    Public Property InwardGrwt As Decimal = 0D
    Public Property InwardStwt As Decimal = 0D
    Public Property InwardDiaCts As Decimal = 0D
    Public Property InwardNtwt As Decimal = 0D

    Public Property OutwardPcs As Integer = 0
    Public Property OutwardGrwt As Decimal = 0D
    Public Property OutwardStwt As Decimal = 0D
    Public Property OutwardDiaCts As Decimal = 0D
    Public Property OutwardNtwt As Decimal = 0D

    Public Property ClosingPcs As Integer = 0
    Public Property ClosingGrwt As Decimal = 0D
    Public Property ClosingStwt As Decimal = 0D
    Public Property ClosingDiaCts As Decimal = 0D
    Public Property ClosingNtwt As Decimal = 0D

    Public Property Pure24KWt As Decimal = 0D
    ''' <summary>
    ''' True when any of opening gross, inward gross, outward gross, closing gross or closing net
    ''' weight is nonzero. Pieces, stone weight, diamond carats and pure weight are not checked, so
    ''' a row with InwardPcs = 3 and all weights zero returns False. Negative weights count as
    ''' activity because the test is &lt;&gt; 0.
    ''' </summary>
    Public ReadOnly Property HasActivityOrStock As Boolean
        Get
            Return OpeningGrwt <> 0D _
                OrElse InwardGrwt <> 0D _
                OrElse OutwardGrwt <> 0D _
                OrElse ClosingGrwt <> 0D _
                OrElse ClosingNtwt <> 0D
        End Get
    End Property
End Class
''' <summary>
''' Opening, inward, outward and balance are each kept in pieces, carats and grams; the balance
''' fields are set independently, not computed here.
''' </summary>
Public Class LooseStoneStockItem
    Public Property StoneCategory As String = ""
    Public Property StoneName As String = ""
    Public Property StoneShape As String = ""
    Public Property RegisterName As String = ""
    Public Property OpeningPcs As Integer = 0
    Public Property OpeningCts As Decimal = 0D
    Public Property OpeningGrams As Decimal = 0D
    Public Property InwardPcs As Integer = 0
    Public Property InwardCts As Decimal = 0D
    Public Property InwardGrams As Decimal = 0D
    Public Property OutwardPcs As Integer = 0
    Public Property OutwardCts As Decimal = 0D
    Public Property OutwardGrams As Decimal = 0D
    Public Property BalancePcs As Integer = 0
    Public Property BalanceCts As Decimal = 0D
    Public Property BalanceGrams As Decimal = 0D
End Class
''' <summary>
''' Each stage carries a single weight, with no piece or carat counts.
''' </summary>
Public Class AlloyStockItem
    Public Property AlloyCategory As String = ""
    Public Property AlloyName As String = ""
    Public Property RegisterName As String = ""
    Public Property TargetColours As String = ""
    Public Property AvgRatioPct As Decimal = 0D
    Public Property OpeningWt As Decimal = 0D
    Public Property InwardWt As Decimal = 0D
    Public Property OutwardWt As Decimal = 0D
    Public Property ClosingWt As Decimal = 0D
End Class
''' <summary>
''' Unlike the stock classes, these properties have no initial values, so the strings start as
''' Nothing.
''' </summary>
Public Class BillingItemModel
    Public Property SlNo As Integer
    Public Property ItemName As String
    Public Property Metal As String
    Public Property Purity As String
    Public Property GrWt As Decimal
    Public Property NtWt As Decimal
    Public Property Rate As Decimal
    Public Property Amount As Decimal
End Class

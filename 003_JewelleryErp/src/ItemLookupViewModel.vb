''' <summary>
''' Lookup records for items, makes, purchase or receipt documents and barcode status rows.
''' PurchaseLookupItem pairs a document's detail lines (Items) with rows already barcoded against
''' them (BarcodedItems). Its read-only properties build on each other: IsCompleted compares the two
''' lists, UndergoesBarcoding uses IsCompleted, and WeightDisplay uses UndergoesBarcoding. All are
''' recomputed on every read, so both lists should be filled first.
''' </summary>
Public Class ItemLookupInfo
    Public Property Code As Integer
    Public Property Name As String
End Class


Public Class MakeLookupInfo
    Public Property Code As Integer
    Public Property Name As String
End Class


Public Class PurchaseLookupItem
    Public Property DocType As String = "PURCHASE"
    Public Property PurchaseId As Long
    Public Property BillCategory As String
    Public Property PurchaseNo As String
    Public Property RecDate As Date
    Public Property SupplierName As String
    Public Property TotalGrwt As Decimal
    Public Property Items As New List(Of BarcodingRowViewModel)
    Public Property BarcodedItems As New List(Of BarcodingRowViewModel)

    Public ReadOnly Property DocTypeBadge As String
        Get
            ' Any DocType other than "RECEIPT", including the default "PURCHASE" or Nothing, shows
            ' as "PUR".
            If Me.DocType = "RECEIPT" Then
                Return "MFG"
            Else
                Return "PUR"
            End If
        End Get
    End Property

    Public ReadOnly Property IsCompleted As Boolean
        Get
            ' With no barcoded rows the document counts as not started rather than complete; with
            ' barcoded rows but no Items, the loop is skipped and the result is True.
            If BarcodedItems.Count = 0 Then Return False
            For Each item In Items
                Dim bGrwt = BarcodedItems.Where(Function(t) t.PurchaseDetailSlNo = item.SlNo).Sum(Function(t) t.Grwt)
                Dim bStwt = BarcodedItems.Where(Function(t) t.PurchaseDetailSlNo = item.SlNo).Sum(Function(t) t.Stwt)
                Dim bDwt = BarcodedItems.Where(Function(t) t.PurchaseDetailSlNo = item.SlNo).Sum(Function(t) t.Dwt)
                Dim bAdwt = BarcodedItems.Where(Function(t) t.PurchaseDetailSlNo = item.SlNo).Sum(Function(t) t.Adwt)

                Dim gDiff As Decimal = item.OriginalGrwt - bGrwt
                Dim sDiff As Decimal = item.OriginalStwt - bStwt
                Dim dDiff As Decimal = item.OriginalDwt - bDwt
                Dim aDiff As Decimal = item.OriginalAdwt - bAdwt

                ' Each weight has its own tolerance. Example: OriginalGrwt 10.00 against barcoded
                ' rows summing 9.95 gives gDiff 0.05, within 0.1. Because of Abs, barcoding beyond
                ' a tolerance also counts as incomplete.
                If Math.Abs(gDiff) > 0.1D OrElse Math.Abs(sDiff) > 0.02D OrElse Math.Abs(dDiff) > 0.01D OrElse Math.Abs(aDiff) > 0.1D Then Return False
            Next
            Return True
        End Get
    End Property

    Public ReadOnly Property UndergoesBarcoding As Boolean
        Get
            Return BarcodedItems.Count > 0 AndAlso Not IsCompleted
        End Get
    End Property

    Public ReadOnly Property WeightDisplay As String
        Get
            ' A partially barcoded document is marked with an asterisk, so a TotalGrwt of 12.5
            ' shows as "12.50*".
            If UndergoesBarcoding Then
                Return $"{TotalGrwt.ToString("F2")}*"
            Else
                Return TotalGrwt.ToString("F2")
            End If
        End Get
    End Property
End Class


Public Class BarcodeStatusRow
    Public Property Description As String
    Public Property Grwt As Decimal
    Public Property Stwt As Decimal
    Public Property Dwt As Decimal
    Public Property PurCost As Decimal
End Class

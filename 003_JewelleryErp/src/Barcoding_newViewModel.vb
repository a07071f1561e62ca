' Extends BarcodingViewModel with a text filter over BarcodedTags, a flag for whether a purchase
' is selected, and a weight progress figure. The filter is attached to the collection's default
' view, so bindings that use that default view are filtered as well. The view is built in the
' constructor, or on the first read of FilteredBarcodedTags if BarcodedTags was Nothing at
' construction.
Imports System.ComponentModel
Imports System.Windows.Data

Public Class Barcoding_newViewModel
    Inherits BarcodingViewModel

    Private _tagsSearchText As String = ""
    Private _filteredBarcodedTagsView As ICollectionView

    Public Sub New()
        InitTagsView()
    End Sub

    Private Sub InitTagsView()
        If Me.BarcodedTags IsNot Nothing Then
            Me._filteredBarcodedTagsView = CollectionViewSource.GetDefaultView(Me.BarcodedTags)
            Me._filteredBarcodedTagsView.Filter = AddressOf Me.FilterTagPredicate
        End If
    End Sub

    Public Property TagsSearchText() As String
        Get
            Return Me._tagsSearchText
        End Get
        Set(ByVal value As String)
            ' The view is refreshed only when SetProperty returns True.
            If Me.SetProperty(Me._tagsSearchText, value, "TagsSearchText") AndAlso Me._filteredBarcodedTagsView IsNot Nothing Then
                Me._filteredBarcodedTagsView.Refresh()
            End If
        End Set
    End Property

    Public ReadOnly Property FilteredBarcodedTags() As ICollectionView
        Get
            If Me._filteredBarcodedTagsView Is Nothing AndAlso Me.BarcodedTags IsNot Nothing Then Me.InitTagsView()
            Return Me._filteredBarcodedTagsView
        End Get
    End Property

    ''' <summary>
    ''' Case-insensitive substring match of the trimmed search text against the barcode, item, HUID,
    ''' make and metal fields. A blank search, or an item that is not a row, always passes. For
    ''' example, "ring" matches the item "Gold Ring".
    ''' </summary>
    Private Function FilterTagPredicate(ByVal item As Object) As Boolean
        If String.IsNullOrWhiteSpace(Me.TagsSearchText) Then Return True
        Dim row As BarcodingRowViewModel = TryCast(item, BarcodingRowViewModel)
        If row Is Nothing Then Return True
        Dim searchLower As String = Me.TagsSearchText.Trim().ToUpperInvariant()
        If Not String.IsNullOrEmpty(row.Barcode) AndAlso row.Barcode.ToUpperInvariant().Contains(searchLower) Then Return True
        If Not String.IsNullOrEmpty(row.Item) AndAlso row.Item.ToUpperInvariant().Contains(searchLower) Then Return True
        If Not String.IsNullOrEmpty(row.HUIDCombined) AndAlso row.HUIDCombined.ToUpperInvariant().Contains(searchLower) Then Return True
        If Not String.IsNullOrEmpty(row.Make) AndAlso row.Make.ToUpperInvariant().Contains(searchLower) Then Return True
        If Not String.IsNullOrEmpty(row.Metal) AndAlso row.Metal.ToUpperInvariant().Contains(searchLower) Then Return True
        Return False
    End Function

    Public ReadOnly Property HasActivePurchase() As Boolean
        Get
            Return Not String.IsNullOrEmpty(Me.SelectedPurchaseId) AndAlso Me.SelectedPurchaseId <> "None" AndAlso Me.SelectedPurchaseId <> ""
        End Get
    End Property

    ''' <summary>
    ''' Barcoded gross weight as a percent of the pending items' original gross weight, clamped to
    ''' the range 0 to 100. For example, 45 of 60 gives 75, and 70 of 60 gives 100. An empty list or
    ''' a zero total returns 0 and so avoids dividing by zero.
    ''' </summary>
    Public ReadOnly Property WeightProgressPercent() As Double
        Get
            If Me.PendingItems Is Nothing OrElse Me.PendingItems.Count = 0 Then Return 0
            Dim totalPendingWeight As Decimal = Me.PendingItems.Sum(Function(x) x.OriginalGrwt)
            If totalPendingWeight <= Decimal.Zero Then Return 0
            Dim percent As Double = Convert.ToDouble(Me.TotalBarcodedGrwt / totalPendingWeight * 100D)
            Return Math.Min(100, Math.Max(0, percent))
        End Get
    End Property

End Class

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Globalization

''' <summary>
''' Converts search text to determine if a menu item should be visible.
''' </summary>
Public Class MenuSearchMatchConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' Returns True when fewer than two values arrive or the search is empty. The search is trimmed
    ''' only after the empty check, so a whitespace-only search matches every header.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values Is Nothing OrElse values.Length < 2 Then Return True

        Dim header = TryCast(values(0), String)
        Dim searchText = TryCast(values(1), String)

        ' If no search text, show all
        If String.IsNullOrEmpty(searchText) Then Return True

        ' If header is null, cannot match
        If String.IsNullOrEmpty(header) Then Return False

        ' Case-insensitive match
        Return header.ToLower().Contains(searchText.Trim().ToLower())
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Converts header and searchText to opacity for visual emphasis (typing sync).
''' </summary>
Public Class MenuSearchOpacityConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values Is Nothing OrElse values.Length < 2 Then Return 1.0D

        Dim header = TryCast(values(0), String)
        Dim searchText = TryCast(values(1), String)

        ' If no search text, everything is full opacity
        If String.IsNullOrEmpty(searchText) Then Return 1.0D

        ' If header is null, make it faded
        If String.IsNullOrEmpty(header) Then Return 0.3D

        ' Both sides are lower-cased, so the child name lists below must stay lower case to match.
        Dim search = searchText.Trim().ToLower()
        Dim h = header.ToLower()

        ' Special handling for known parent headers:
        ' If the header is e.g. "PurchaseParent", the displayed name is "Purchase".
        ' We want the parent to be fully highlighted if it matches the search text.
        If h = "purchaseparent" Then
            ' Check the immediate child names for the highlight
            Dim children = {"purchase", "old purchase", "purchase fixing", "ai purchase import", "barcoding", "refining", "jobwork", "sales", "issue", "receive", "purchase report", "sales report"}
            ' A parent is shown fully when any listed child contains the search, e.g. "cash" on
            ' accountsparent matches "cash book". The header text itself is not checked, so
            ' searching "parent" fades these three.
            For Each c In children
                If c.Contains(search) Then Return 1.0D
            Next
            Return 0.3D
        ElseIf h = "accountsparent" Then
            Dim children = {"account groups", "account ledger", "daybook", "cash book"}
            For Each c In children
                If c.Contains(search) Then Return 1.0D
            Next
            Return 0.3D
        ElseIf h = "reportsparent" Then
            Dim children = {"reports", "purchase report", "old purchase report", "sales report", "issue report", "purchase barcoding reports", "stock register summary", "stock register report", "stock register", "register transfer"}
            For Each c In children
                If c.Contains(search) Then Return 1.0D
            Next
            Return 0.3D
        End If

        ' Standard check for regular headers
        If h.Contains(search) Then Return 1.0D

        Return 0.3D
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Converts header, searchText, and existing foreground to hit/match foreground (Space theme accent).
''' </summary>
Public Class MenuSearchForegroundConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Default to Gray if foreground missing
        Dim defaultBrush As Brush = Brushes.Gray
        ' The third value, the item's current foreground, is optional; without a Brush there,
        ' every non-match falls back to Gray.
        If values IsNot Nothing AndAlso values.Length > 2 AndAlso TypeOf values(2) Is Brush Then
            defaultBrush = CType(values(2), Brush)
        End If

        If values Is Nothing OrElse values.Length < 2 Then Return defaultBrush

        Dim header = TryCast(values(0), String)
        Dim searchText = TryCast(values(1), String)

        If String.IsNullOrEmpty(searchText) Then Return defaultBrush

        If String.IsNullOrEmpty(header) Then Return defaultBrush

        Dim search = searchText.Trim().ToLower()
        Dim h = header.ToLower()

        ' Special handling for known parent headers
        If h = "purchaseparent" OrElse h = "accountsparent" OrElse h = "reportsparent" Then
            ' Parents match on their name minus "parent", e.g. "purchaseparent" becomes
            ' "purchase", so "chase" highlights it. Child names are not checked here, unlike the
            ' opacity converter, so a parent kept opaque by a child match keeps its default
            ' colour.
            If h.Replace("parent", "").Contains(search) Then Return New SolidColorBrush(DirectCast(ColorConverter.ConvertFromString("#0288D1"), Color))
            Return defaultBrush
        End If

        If h.Contains(search) Then
            Return New SolidColorBrush(DirectCast(ColorConverter.ConvertFromString("#0288D1"), Color))
        End If

        Return defaultBrush
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Converts TreeViewItem and IsKeyboardNavActive to display numeric index hint (1-9) for filtered leaf items.
''' </summary>
Public Class MenuNumericHintConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' Gives "1" to "9" for visible, enabled items under an expanded parent while keyboard
    ''' navigation is on. Every other case gets an empty string, including a tenth or later sibling.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values Is Nothing OrElse values.Length < 2 Then Return ""

        Dim tvi = TryCast(values(0), TreeViewItem)
        Dim isActive = False
        If values(1) IsNot Nothing AndAlso TypeOf values(1) Is Boolean Then
            isActive = CBool(values(1))
        End If

        ' Only show hints if navigation is active
        If Not isActive OrElse tvi Is Nothing Then Return ""
        If tvi.Visibility <> Visibility.Visible OrElse Not tvi.IsEnabled Then Return ""

        ' Top-level items have no TreeViewItem ancestor and so never get a hint.
        Dim parent = GetParentTreeViewItem(tvi)
        If parent Is Nothing OrElse Not parent.IsExpanded Then Return ""

        ' Find index among visible siblings
        Dim index As Integer = 0
        ' Counting follows Items order and skips hidden, disabled or not yet generated siblings.
        ' For example, with A hidden and B and C visible, B shows "1" and C shows "2".
        For Each item In parent.Items
            Dim childTvi = TryCast(parent.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
            ' ContainerFromItem may return null when the item is itself a TreeViewItem
            If childTvi Is Nothing AndAlso TypeOf item Is TreeViewItem Then
                childTvi = CType(item, TreeViewItem)
            End If

            If childTvi IsNot Nothing AndAlso childTvi.Visibility = Visibility.Visible AndAlso childTvi.IsEnabled Then
                index += 1
                If childTvi Is tvi Then
                    If index <= 9 Then
                        Return index.ToString()
                    Else
                        Return ""
                    End If
                End If
            End If
        Next

        Return ""
    End Function

    Private Function GetParentTreeViewItem(item As TreeViewItem) As TreeViewItem
        If item Is Nothing Then Return Nothing
        ' The walk starts at the visual parent, so the item itself is never returned. The first
        ' TreeViewItem above it is the owning node.
        Dim parent = VisualTreeHelper.GetParent(item)
        While parent IsNot Nothing AndAlso Not TypeOf parent Is TreeViewItem
            parent = VisualTreeHelper.GetParent(parent)
        End While
        Return TryCast(parent, TreeViewItem)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

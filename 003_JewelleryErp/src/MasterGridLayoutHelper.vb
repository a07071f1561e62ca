''' <summary>
''' ShowSrNo numbers the rows of a master list DataGrid: each row header shows the row's serial
''' number (1, 2, 3 ...), renumbered whenever rows are loaded again (scrolling, sorting).
''' </summary>
Public Class MasterGridLayoutHelper

    Public Shared ReadOnly ShowSrNoProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("ShowSrNo", GetType(Boolean), GetType(MasterGridLayoutHelper),
        New PropertyMetadata(False, AddressOf OnShowSrNoChanged))

    Public Shared Function GetShowSrNo(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(ShowSrNoProperty))
    End Function

    Public Shared Sub SetShowSrNo(element As DependencyObject, value As Boolean)
        element.SetValue(ShowSrNoProperty, value)
    End Sub

    Private Shared Sub OnShowSrNoChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim grid = TryCast(d, DataGrid)
        If grid Is Nothing Then Return
        RemoveHandler grid.LoadingRow, AddressOf Grid_LoadingRow
        If CBool(e.NewValue) Then AddHandler grid.LoadingRow, AddressOf Grid_LoadingRow
    End Sub

    Private Shared Sub Grid_LoadingRow(sender As Object, e As DataGridRowEventArgs)
        e.Row.Header = (e.Row.GetIndex() + 1).ToString()
    End Sub

End Class

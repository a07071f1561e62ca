Imports System.Collections.Specialized

Namespace Behaviors

    ''' <summary>
    ''' BindableColumns gives a DataGrid its columns from a bound collection: the grid shows the
    ''' collection's columns, in its order, and follows every later change to it.
    ''' </summary>
    Public Class DataGridColumnsBehavior

        ''' <summary>
        ''' The callback runs whenever a different collection instance is set. Adding to or removing
        ''' from the same instance is tracked by the CollectionChanged handler instead.
        ''' </summary>
        Public Shared ReadOnly BindableColumnsProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("BindableColumns", GetType(ObservableCollection(Of DataGridColumn)),
            GetType(DataGridColumnsBehavior), New PropertyMetadata(Nothing, AddressOf OnBindableColumnsChanged))

        ' The handler watching the bound collection, kept on the grid so it can be detached again.
        Private Shared ReadOnly ColumnsHandlerProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("ColumnsHandler", GetType(NotifyCollectionChangedEventHandler),
            GetType(DataGridColumnsBehavior), New PropertyMetadata(Nothing))

        Public Shared Function GetBindableColumns(element As DependencyObject) As ObservableCollection(Of DataGridColumn)
            Return CType(element.GetValue(BindableColumnsProperty), ObservableCollection(Of DataGridColumn))
        End Function

        Public Shared Sub SetBindableColumns(element As DependencyObject, value As ObservableCollection(Of DataGridColumn))
            element.SetValue(BindableColumnsProperty, value)
        End Sub

        Private Shared Sub OnBindableColumnsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim grid = TryCast(d, DataGrid)
            If grid Is Nothing Then Return

            ' The handler saved on the grid is detached from the old collection, so later changes
            ' to that collection no longer reach this grid.
            Dim oldColumns = TryCast(e.OldValue, ObservableCollection(Of DataGridColumn))
            Dim handler = CType(grid.GetValue(ColumnsHandlerProperty), NotifyCollectionChangedEventHandler)
            If oldColumns IsNot Nothing AndAlso handler IsNot Nothing Then RemoveHandler oldColumns.CollectionChanged, handler

            ' The grid's columns are cleared and refilled, so columns added to it any other way
            ' are lost.
            grid.Columns.Clear()
            Dim columns = TryCast(e.NewValue, ObservableCollection(Of DataGridColumn))
            ' Setting Nothing leaves the grid with no columns and no collection being watched.
            If columns Is Nothing Then Return
            For Each column In columns
                grid.Columns.Add(column)
            Next

            ' The lambda captures this grid and this collection, so every change is applied to the
            ' grid it belongs to.
            handler = Sub(sender, args) ColumnsChanged(grid, columns, args)
            grid.SetValue(ColumnsHandlerProperty, handler)
            AddHandler columns.CollectionChanged, handler
        End Sub

        Private Shared Sub ColumnsChanged(grid As DataGrid, columns As ObservableCollection(Of DataGridColumn), e As NotifyCollectionChangedEventArgs)
            Select Case e.Action
                Case NotifyCollectionChangedAction.Add
                    ' New columns go in at the same positions as in the collection. For example,
                    ' two items at NewStartingIndex 2 are inserted at 2 and 3.
                    For i = 0 To e.NewItems.Count - 1
                        grid.Columns.Insert(e.NewStartingIndex + i, CType(e.NewItems(i), DataGridColumn))
                    Next
                Case NotifyCollectionChangedAction.Remove
                    ' Removal is by column instance rather than by index.
                    For Each column As DataGridColumn In e.OldItems
                        grid.Columns.Remove(column)
                    Next
                Case NotifyCollectionChangedAction.Replace
                    ' Only the first new item is used, at the replaced position.
                    grid.Columns(e.NewStartingIndex) = CType(e.NewItems(0), DataGridColumn)
                Case NotifyCollectionChangedAction.Move
                    ' Only the indices are passed, so the grid moves the column at
                    ' OldStartingIndex to NewStartingIndex.
                    grid.Columns.Move(e.OldStartingIndex, e.NewStartingIndex)
                Case Else
                    ' Reset and any other action rebuild the columns from the collection's current
                    ' contents. After Clear that is an empty grid.
                    grid.Columns.Clear()
                    For Each column In columns
                        grid.Columns.Add(column)
                    Next
            End Select
        End Sub

    End Class

End Namespace

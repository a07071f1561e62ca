' Searchable grid of every PackIconMaterialKind value that copies an icon's name or a XAML tag to
' the clipboard. The constructor builds the full icon list once. Setting SearchText rebuilds
' FilteredIcons, and the bound view refreshes through PropertyChanged. Clicking a tile copies text
' and shows a toast; a timer fades the toast out two seconds after the last copy.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports MahApps.Metro.IconPacks

Public Class IconViewerControl
    Inherits UserControl
    Implements INotifyPropertyChanged

    Public Class IconItem
        Public Property Name As String
        Public Property Kind As PackIconMaterialKind
    End Class

    Private _allIcons As List(Of IconItem)
    Private _filteredIcons As ObservableCollection(Of IconItem)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property FilteredIcons As ObservableCollection(Of IconItem)
        Get
            Return _filteredIcons
        End Get
        Set(value As ObservableCollection(Of IconItem))
            ' Each filter pass assigns a new collection instead of editing the old one, so this
            ' notification is what makes the view rebind.
            _filteredIcons = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FilteredIcons"))
        End Set
    End Property

    Private _searchText As String = ""
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            _searchText = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SearchText"))
            ' ClearButton may be Nothing if the property is set before the XAML elements exist.
            If ClearButton IsNot Nothing Then
                ClearButton.Visibility = If(String.IsNullOrEmpty(value), Visibility.Collapsed, Visibility.Visible)
            End If
            ApplyFilter()
        End Set
    End Property

    Private _toastTimer As DispatcherTimer

    Public Sub New()
        InitializeComponent()
        ' The control is its own binding source, so the XAML can bind directly to FilteredIcons
        ' and SearchText.
        Me.DataContext = Me

        _toastTimer = New DispatcherTimer()
        _toastTimer.Interval = TimeSpan.FromSeconds(2)
        AddHandler _toastTimer.Tick, AddressOf ToastTimer_Tick

        _allIcons = New List(Of IconItem)()
        Dim iconNames = System.Enum.GetNames(GetType(PackIconMaterialKind))
        Dim iconValues = System.Enum.GetValues(GetType(PackIconMaterialKind))

        For i As Integer = 0 To iconNames.Length - 1
            Dim name As String = iconNames(i)
            ' GetNames and GetValues both return entries ordered by underlying value, so index i
            ' pairs each name with its own value.
            Dim kind As PackIconMaterialKind = CType(iconValues.GetValue(i), PackIconMaterialKind)

            _allIcons.Add(New IconItem() With {
                .Name = name,
                .Kind = kind
            })
        Next

        FilteredIcons = New ObservableCollection(Of IconItem)(_allIcons)
    End Sub

    Private Sub ApplyFilter()
        If String.IsNullOrWhiteSpace(_searchText) Then
            FilteredIcons = New ObservableCollection(Of IconItem)(_allIcons)
            Return
        End If

        ' Matching is a case-insensitive substring test, so "BOX" matches any name containing
        ' "box" anywhere.
        Dim filtered = _allIcons.Where(Function(x) x.Name.IndexOf(_searchText, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
        FilteredIcons = New ObservableCollection(Of IconItem)(filtered)
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
        SearchText = ""
    End Sub

    Private Sub IconTile_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim border As Border = CType(sender, Border)
        Dim item As IconItem = CType(border.DataContext, IconItem)

        If item IsNot Nothing Then
            ' The second click of a double click arrives after the first click has already copied
            ' the name, so the XAML snippet replaces it on the clipboard.
            If e.ClickCount = 2 Then
                Clipboard.SetText($"<iconPacks:PackIconMaterial Kind=""{item.Name}"" Width=""16"" Height=""16""/>")
                ShowToast($"Copied XAML block for '{item.Name}' to Clipboard!")
            ElseIf e.ClickCount = 1 Then
                Clipboard.SetText(item.Name)
                ShowToast($"Copied Name '{item.Name}' to Clipboard!")
            End If
        End If
        ' The event is marked handled so it does not bubble further up the tree.
        e.Handled = True
    End Sub

    Private Sub ShowToast(message As String)
        _toastTimer.Stop()
        ToastTextBlock.Text = message
        ' Removing any fade still in progress is required, because an active animation overrides a
        ' local Opacity value.
        ToastBorder.BeginAnimation(UIElement.OpacityProperty, Nothing)
        ToastBorder.Opacity = 1
        ' Restarting the timer gives each new message a full two seconds before it fades.
        _toastTimer.Start()
    End Sub

    Private Sub ToastTimer_Tick(sender As Object, e As EventArgs)
        _toastTimer.Stop()
        ' The fade keeps its final value of 0 and hides the toast until ShowToast clears the
        ' animation.
        Dim anim As New DoubleAnimation(1, 0, TimeSpan.FromMilliseconds(300))
        ToastBorder.BeginAnimation(UIElement.OpacityProperty, anim)
    End Sub
End Class

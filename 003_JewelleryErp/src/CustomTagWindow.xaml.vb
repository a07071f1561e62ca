' Dialog for defining a custom tag, bound to a CustomTagViewModel that is handed this window. It
' keeps the caller's BarcodingViewModel. Close returns False.
Imports System.Windows

Public Class CustomTagWindow
    Private _parentVM As BarcodingViewModel

    Public Sub New(parentVM As BarcodingViewModel)
        InitializeComponent()
        _parentVM = parentVM
        Me.DataContext = New CustomTagViewModel(Me)
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        If e.ChangedButton = Input.MouseButton.Left Then DragMove()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closes with True only when the view model's Save reports success. On failure the window
    ''' stays open for correction.
    ''' </summary>
    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(Me.DataContext, CustomTagViewModel)
        If vm IsNot Nothing AndAlso vm.Save() Then
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub
End Class

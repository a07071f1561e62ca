' Code-behind for the makes screen plus two tickable list-row models. The view moves focus on
' Enter the same way the items screen does.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class MakesView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Enter moves focus to the next control unless a Button has focus, so Enter can still press
    ''' buttons.
    ''' </summary>
    Private Sub Form_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            Dim focusedElement = TryCast(Keyboard.FocusedElement, UIElement)
            If focusedElement IsNot Nothing AndAlso Not TypeOf focusedElement Is Button Then
                Dim request = New TraversalRequest(FocusNavigationDirection.Next)
                focusedElement.MoveFocus(request)
                e.Handled = True
            End If
        End If
    End Sub
End Class

#Region "Helper Classes"
''' <summary>
''' A tickable name entry. Name starts as Nothing until it is set.
''' </summary>
Public Class SelectableGroupName
    Inherits ViewModelBase

    Private _name As String
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            SetProperty(_name, value, NameOf(Name))
        End Set
    End Property

    Private _isSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            SetProperty(_isSelected, value, NameOf(IsSelected))
        End Set
    End Property
End Class

''' <summary>
''' A tickable category row for the makes screen. CategoryName starts as Nothing, while
''' SelectableCategory starts its name as an empty string.
''' </summary>
Public Class SelectableCategoryForMake
    Inherits ViewModelBase

    Private _categoryId As Integer
    Public Property CategoryId As Integer
        Get
            Return _categoryId
        End Get
        Set(value As Integer)
            SetProperty(_categoryId, value, NameOf(CategoryId))
        End Set
    End Property

    Private _categoryName As String
    Public Property CategoryName As String
        Get
            Return _categoryName
        End Get
        Set(value As String)
            SetProperty(_categoryName, value, NameOf(CategoryName))
        End Set
    End Property

    Private _isSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            SetProperty(_isSelected, value, NameOf(IsSelected))
        End Set
    End Property
End Class
#End Region

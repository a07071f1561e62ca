' Selectable category entry; only the selection flag is stored through SetProperty, while the id
' and name are plain auto-properties.
Partial Public Class CategorySelectionItem
    Inherits ViewModelBase
    Public Property CategoryId As Integer
    Public Property CategoryName As String

    Private _isSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            SetProperty(_isSelected, value, "IsSelected")
        End Set
    End Property

End Class

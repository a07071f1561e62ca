''' <summary>
''' Two bindable checkbox items, each with a code, a name and a selection flag. Every setter goes
''' through ViewModelBase.SetProperty, so bound lists update when a box is ticked or a field
''' changes.
''' </summary>
Public Class SelectableItem
    Inherits ViewModelBase
    Private _code As Integer
    Private _name As String
    Private _isSelected As Boolean
    Public Property Code As Integer
        Get
            Return _code
        End Get
        Set(value As Integer)
            Me.SetProperty(_code, value, "Code")
        End Set
    End Property
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            Me.SetProperty(_name, value, "Name")
        End Set
    End Property
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isSelected, value, "IsSelected")
        End Set
    End Property
End Class

''' <summary>
''' Has the same members and behaviour as SelectableItem. The two share no base beyond
''' ViewModelBase, so one cannot be used in place of the other in a typed list.
''' </summary>
Public Class SelectableMake
    Inherits ViewModelBase
    Private _code As Integer
    Private _name As String
    Private _isSelected As Boolean
    Public Property Code As Integer
        Get
            Return _code
        End Get
        Set(value As Integer)
            Me.SetProperty(_code, value, "Code")
        End Set
    End Property
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            Me.SetProperty(_name, value, "Name")
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            Me.SetProperty(_isSelected, value, "IsSelected")
        End Set
    End Property
End Class

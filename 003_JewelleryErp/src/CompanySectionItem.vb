' Holds one company section's bindable text fields, parent-section key and enabled flag, all
' raised to bound views through the inherited SetProperty. StatusText is derived from IsEnabled
' rather than stored, so the IsEnabled setter is its only source of change notifications. Clone
' builds a separate item with the same values.
Imports JewelleryErp.BLL.BusinessLogicLayer

Public Class CompanySectionItem
    Inherits ViewModelBase

    Private _key As String
    Private _displayName As String
    Private _category As String
    Private _iconKind As String
    Private _description As String
    ''' <summary>
    ''' New items start enabled, so StatusText reads "Enabled" until IsEnabled is set to False.
    ''' </summary>
    Private _isEnabled As Boolean = True
    Private _parentSectionKey As String

    Public Property Key As String
        Get
            Return _key
        End Get
        Set(v As String)
            SetProperty(_key, v, "Key")
        End Set
    End Property

    Public Property DisplayName As String
        Get
            Return _displayName
        End Get
        Set(v As String)
            SetProperty(_displayName, v, "DisplayName")
        End Set
    End Property

    Public Property Category As String
        Get
            Return _category
        End Get
        Set(v As String)
            SetProperty(_category, v, "Category")
        End Set
    End Property

    Public Property IconKind As String
        Get
            Return _iconKind
        End Get
        Set(v As String)
            SetProperty(_iconKind, v, "IconKind")
        End Set
    End Property

    Public Property Description As String
        Get
            Return _description
        End Get
        Set(v As String)
            SetProperty(_description, v, "Description")
        End Set
    End Property

    Public Property ParentSectionKey As String
        Get
            Return _parentSectionKey
        End Get
        Set(v As String)
            SetProperty(_parentSectionKey, v, "ParentSectionKey")
        End Set
    End Property

    Public Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
        Set(v As Boolean)
            ' StatusText is raised only when SetProperty returns True, so setting the flag to its
            ' current value raises nothing for it.
            If SetProperty(_isEnabled, v, "IsEnabled") Then
                OnPropertyChanged("StatusText")
            End If
        End Set
    End Property

    Public ReadOnly Property StatusText As String
        Get
            Return If(_isEnabled, "Enabled", "Disabled")
        End Get
    End Property

    ''' <summary>
    ''' Copies through the public setters, so the new item raises its own notifications while
    ''' initialising and later edits to it leave this item unchanged.
    ''' </summary>
    Public Function Clone() As CompanySectionItem
        Return New CompanySectionItem() With {
            .Key = Key,
            .DisplayName = DisplayName,
            .Category = Category,
            .IconKind = IconKind,
            .Description = Description,
            .ParentSectionKey = ParentSectionKey,
            .IsEnabled = IsEnabled
        }
    End Function

End Class

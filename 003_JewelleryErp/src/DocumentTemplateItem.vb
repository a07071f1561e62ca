Imports System.Collections.ObjectModel

''' <summary>
''' One document type row of the print template settings: the styles it may use and the one
''' chosen for the selected company.
''' </summary>
Public Class DocumentTemplateItem
    Inherits ViewModelBase

    Public Property DocType As String
    Public Property DocTitle As String
    Public Property Description As String
    Public Property IconKind As String
    Public Property DefaultCode As String
    Public Property AvailableStyles As New ObservableCollection(Of TemplateOptionItem)()
    Public Property PreviewCommand As RelayCommand

    Private _selectedCode As String
    Public Property SelectedCode As String
        Get
            Return _selectedCode
        End Get
        Set(value As String)
            SetProperty(_selectedCode, value)
        End Set
    End Property
End Class

''' <summary>
''' One print style offered in a document row's combo.
''' </summary>
Public Class TemplateOptionItem
    Public Property Code As String
    Public Property Name As String
    Public Property Description As String
End Class

''' <summary>
''' Adds no members of its own to ViewModelBase.
''' </summary>
Public Class IconViewerViewModel
    Inherits ViewModelBase
End Class

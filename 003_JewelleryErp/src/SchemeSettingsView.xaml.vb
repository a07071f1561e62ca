''' <summary>
''' Code-behind for the scheme settings view, whose XAML holds only an empty grid.
''' </summary>
Public Class SchemeSettingsView

End Class

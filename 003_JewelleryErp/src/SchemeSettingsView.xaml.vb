''' <summary>
''' Code-behind adds no members of its own; the view binds SchemeSettingsViewModel.
''' </summary>
Public Class SchemeSettingsView

End Class

''' <summary>
''' Code-behind adds no members of its own.
''' </summary>
Public Class PrinterSettingsView

End Class

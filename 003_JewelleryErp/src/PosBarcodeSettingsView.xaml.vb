''' <summary>
''' Code-behind adds no members of its own.
''' </summary>
Public Class PosBarcodeSettingsView

End Class

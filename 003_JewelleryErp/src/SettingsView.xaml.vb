''' <summary>
''' Declares the view class without adding any members of its own.
''' </summary>
Public Class SettingsView

End Class

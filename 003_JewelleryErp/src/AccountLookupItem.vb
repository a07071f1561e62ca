''' <summary>
''' Carries an account's code, name and display text, each starting as an empty string rather than
''' Nothing.
''' </summary>
Public Class AccountLookupItem
    Public Sub New()
        AcCode = ""
        AcName = ""
        DisplayName = ""
    End Sub

    Public Property AcCode As String
    Public Property AcName As String
    Public Property DisplayName As String
End Class

''' <summary>
''' One salesman in the retail counter's staff picker.
''' </summary>
Public Class StaffItem
    Public Property StaffCode As String
    Public Property StaffName As String

    Public ReadOnly Property DisplayString As String
        Get
            Return $"{StaffCode} - {StaffName}"
        End Get
    End Property
End Class

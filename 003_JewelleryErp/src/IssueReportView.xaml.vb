''' <summary>
''' Empty class paired with the issue report view; it declares no members.
''' </summary>
Public Class IssueReportView

End Class

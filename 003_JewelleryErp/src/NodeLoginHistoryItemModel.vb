''' <summary>
''' Holds one login history record as plain settable properties with no logic; AuthStatus and
''' LoginTime are kept as unvalidated strings.
''' </summary>
Public Class NodeLoginHistoryItemModel
    Public Property HistoryID As Long
    Public Property NodeID As Integer
    Public Property DeviceID As String
    Public Property DeviceName As String
    Public Property UserName As String
    Public Property CompanyName As String
    Public Property AuthStatus As String
    Public Property LoginTime As String
End Class

''' <summary>
''' Empty class paired with the balance sheet report view; it declares no members.
''' </summary>
Public Class BalanceSheetReportView

End Class

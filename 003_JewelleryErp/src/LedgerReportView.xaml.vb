Partial Public Class LedgerReportView

End Class

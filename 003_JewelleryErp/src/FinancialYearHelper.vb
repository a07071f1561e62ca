''' <summary>
''' The financial year runs from 1 April to 31 March. Without a date, today's year is used.
''' </summary>
Public Class FinancialYearHelper

    Public Shared Function GetCurFinYearStartDate(Optional refDate As Date? = Nothing) As Date
        Return StockRegisterViewModel.GetFinYearStartDate(If(refDate, Date.Today))
    End Function

    Public Shared Function GetCurFinYearEndDate(Optional refDate As Date? = Nothing) As Date
        Return GetCurFinYearStartDate(refDate).AddYears(1).AddDays(-1)
    End Function

End Class

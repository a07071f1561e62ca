Namespace BO
''' <summary>
''' The business objects' data access: each call is handed to GarsaVia.DBHelper, so one
''' connection setting serves both libraries. Con is the company (database) name.
''' </summary>
Public Class DbHelper

    ''' <summary>Runs a stored procedure and returns every result set; Rcount is the number the caller expects.</summary>
    Public Function SelectSP(Con As String, sp As String, Xml As String, Rcount As Integer) As DataSet
        Return GarsaVia.DBHelper.SelectSP(Con, sp, Xml)
    End Function

    ''' <summary>Runs a stored procedure that changes data and returns the affected-row count or the error text.</summary>
    Public Function insertSP(Con As String, sp As String, Xml As String) As String
        Return GarsaVia.DBHelper.insertSP(Con, sp, Xml)
    End Function

    ''' <summary>Runs a query text and returns every result set.</summary>
    Public Function SelectSPsl(Con As String, sql As String, Rcount As Integer) As DataSet
        Return GarsaVia.DBHelper.SelectSPsl(Con, sql)
    End Function

    ''' <summary>Runs a statement text and returns the affected-row count or the error text.</summary>
    Public Function insertSPsl(Con As String, sql As String) As String
        Return GarsaVia.DBHelper.insertSPsl(Con, sql)
    End Function

End Class
End Namespace

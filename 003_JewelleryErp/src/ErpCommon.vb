Namespace ErpCommon

    ''' <summary>
    ''' Small value checks shared by the database screens.
    ''' </summary>
    Public Class Var

        ''' <summary>
        ''' True for Nothing, DBNull and text that is empty or blank.
        ''' </summary>
        Public Shared Function IsLogNullorEmpty(value As Object) As Boolean
            Return value Is Nothing OrElse IsDBNull(value) OrElse String.IsNullOrWhiteSpace(value.ToString())
        End Function

    End Class

End Namespace

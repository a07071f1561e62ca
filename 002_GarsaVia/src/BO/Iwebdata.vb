Namespace BO
Public Interface Iwebdata
    ''' <summary>
    ''' Takes the same company, procedure and XML arguments as DbHelper.SelectSP, returning text.
    ''' </summary>
    Function GetData(ByVal Company As String, ByVal sp As String, ByVal Xml As String, ByVal OMode As String, Optional iscomp As Boolean = False, Optional isdec As Boolean = False) As String

End Interface
End Namespace

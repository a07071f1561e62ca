Imports System.Xml

Namespace BO
    Public Class GetOnlinedata
        Implements Iwebdata

        ''' <summary>
        ''' Undoes the optional encodings on Xml, runs the query through a new DBHelper with both
        ''' its flags off, then reapplies the same encodings to the result.
        ''' </summary>
        Public Function GetData(ByVal Company As String, ByVal sp As String, ByVal Xml As String, ByVal OMode As String, Optional iscomp As Boolean = False, Optional isdec As Boolean = False) As String Implements Iwebdata.GetData

            Dim str As String = ""
            Dim Aux As String = ""

            If iscomp Then Xml = Utilities.Decompress(Xml)
            ' Input is decompressed before FormatDataSet; output runs MinDataSet before Compress,
            ' so the steps mirror each other.
            If isdec Then Xml = Utilities.FormatDataSet(Xml, False)


            Try

                Dim DBHelper As DBHelper = New DBHelper()
                Aux = DBHelper.GetData(Company, sp, Xml, OMode, False, False)

                If isdec Then Aux = Utilities.MinDataSet(Aux, False)
                If iscomp Then Aux = Utilities.Compress(Aux)

                str = Aux

            Catch ex As Exception

                ' Failures return the bare exception message, neither minimized nor compressed, as
                ' an ordinary string.
                str = ex.Message

            End Try

            Return str

        End Function
        ''' <summary>
        ''' Offers only the compression option, with no dataset reformatting.
        ''' </summary>
        Public Function GetDataJson(ByVal Company As String, ByVal sp As String, ByVal JsonParams As String, ByVal OMode As String, Optional iscomp As Boolean = False) As String

            Dim str As String = ""
            Dim Aux As String = ""

            If iscomp Then JsonParams = Utilities.Decompress(JsonParams)


            Try

                ' Called through the DBHelper type name, not an instance.
                Aux = DBHelper.GetDataJson(Company, sp, JsonParams, OMode)

                If iscomp Then Aux = Utilities.Compress(Aux)

                str = Aux

            Catch ex As Exception

                str = ex.Message

            End Try

            Return str

        End Function


    End Class
End Namespace

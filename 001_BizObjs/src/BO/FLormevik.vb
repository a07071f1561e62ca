Imports System.Data
Imports System.Data.SqlClient


Namespace BO
Public Class FLormevik
Implements Iwebdata

    ''' <summary>
    ''' Picks a DbHelper call by OMode: "S" and "TS" return the XML of a selected data set, while
    ''' "I", "U", "D" and "TI" return the insert call's string. Any other mode leaves the result
    ''' empty. Any exception is caught and its message, followed by the connection string, is
    ''' returned in place of data, so callers get a string either way.
    ''' </summary>
    Public Function GetData(Con As String, sp As String, Xml As String, OMode As String, Rcount As Integer, Optional iscomp As Boolean = False, Optional isdec As Boolean = False) As String Implements Iwebdata.GetData
        Dim mstr As String = ""

        ' Incoming text is unpacked in the reverse of the order the result is packed below:
        ' decompress first, then restore full column names.
        If iscomp = True Then
            Xml = Utilities.Decompress(Xml)
        End If
        If isdec = True Then
            Xml = Utilities.FormatDataSet(Xml, False)
        End If

        Try
            Dim PMtemp As New DbHelper
            If OMode = "S" Then
                ' Only the "S" path turns a zero row count into 1; "TS" passes Rcount through
                ' unchanged.
                If Rcount = 0 Then Rcount = 1
                mstr = PMtemp.SelectSP(Con, sp, Xml, Rcount).GetXml()
            ElseIf OMode = "I" Or OMode = "U" Then
                mstr = PMtemp.insertSP(Con, sp, Xml)
            ElseIf OMode = "D" Then
                ' Deletes go through the same insert call as "I" and "U"; the stored procedure
                ' named by sp decides the action.
                mstr = PMtemp.insertSP(Con, sp, Xml)
            ElseIf OMode = "TS" Then ''' use for table schema while do the table schema last row will hold the names
                mstr = PMtemp.SelectSPsl(Con, sp, Rcount).GetXml()
            ElseIf OMode = "TI" Then
                mstr = PMtemp.insertSPsl(Con, sp)
            End If

            If isdec = True Then
                mstr = Utilities.MinDataSet(mstr, False)
            End If
            If iscomp = True Then
                mstr = Utilities.Compress(mstr)
            End If
            Return mstr

        Catch ex As Exception
            Return (ex.Message & " Con :" & Con)
        End Try

    End Function
End Class
End Namespace

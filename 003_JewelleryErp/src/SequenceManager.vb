' Hands out document numbers from the database through one stored procedure that returns the next
' number in an output parameter, retrying on errors and empty results. A shared lock serializes
' calls within this process. PeekNextDocumentNumber reuses the same path with a marked document
' type and turns any failure into an empty string.
Imports GarsaVia
Imports MySql.Data.MySqlClient
Imports System.Threading
Public Class SequenceManager
    Private Shared ReadOnly _syncLock As New Object()

    ''' <summary>
    ''' Gets the next sequence number atomically from the database for the given parameters.
    ''' </summary>
    Public Shared Function GetNextDocumentNumber(docType As String, branchCode As String, finYear As String, prefix As String) As String
        Dim retryCount As Integer = 0
        Const maxRetries As Integer = 5

        While retryCount < maxRetries
            Try
                SyncLock _syncLock
                    Using con As MySqlConnection = DBHelper.CreateConnection(Nothing)
                        Using cmd As New MySqlCommand("sp_GetNextSequenceNumber", con)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.Parameters.AddWithValue("p_DocType", docType)
                            ' An empty branch code or financial year is replaced by a fixed
                            ' default before the call.
                            cmd.Parameters.AddWithValue("p_BranchCode", If(String.IsNullOrEmpty(branchCode), "GEN", branchCode))
                            cmd.Parameters.AddWithValue("p_FinYear", If(String.IsNullOrEmpty(finYear), "26-27", finYear))
                            cmd.Parameters.AddWithValue("p_Prefix", If(prefix, ""))

                            Dim outParam As New MySqlParameter("p_NextDocumentNo", MySqlDbType.VarChar, 100)
                            outParam.Direction = ParameterDirection.Output
                            cmd.Parameters.Add(outParam)

                            cmd.ExecuteNonQuery()

                            ' A null or DBNull output is not treated as an error. The lock is
                            ' released, the count goes up, and the call repeats at once with no
                            ' pause.
                            If outParam.Value IsNot Nothing AndAlso Not IsDBNull(outParam.Value) Then
                                Return outParam.Value.ToString()
                            End If
                        End Using
                    End Using
                End SyncLock
                retryCount += 1
            Catch ex As Exception
                ' Example: failures on tries one to four wait 30, 60, 90 and 120 ms, and the fifth
                ' failure rethrows the original exception. The wait runs outside the lock, so
                ' other threads can proceed meanwhile.
                retryCount += 1
                If retryCount >= maxRetries Then
                    Throw
                End If
                Thread.Sleep(30 * retryCount)
            End Try
        End While

        ' Reached only after five tries that each returned no number without throwing.
        Throw New Exception("Failed to generate atomic sequence number after multiple retries.")
    End Function

    ''' <summary>
    ''' Peeks at the next sequence number: sp_GetNextSequenceNumber reads a "PEEK:" document type as
    ''' a preview of that type's real next number and advances nothing.
    ''' </summary>
    Public Shared Function PeekNextDocumentNumber(docType As String, branchCode As String, finYear As String, prefix As String) As String
        Try
            Return GetNextDocumentNumber("PEEK:" & docType, branchCode, finYear, prefix)
        Catch
            Return ""
        End Try
    End Function
End Class

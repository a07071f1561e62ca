Imports MySql.Data.MySqlClient
Imports GarsaVia

Public Class InvoiceImportRepository

    ''' <summary>
    ''' Creates the ai_import_log row the moment extraction completes.
    ''' Returns the new LogId (BIGINT AUTO_INCREMENT).
    ''' Called once per file — subsequent saves reuse the same LogId.
    ''' </summary>
    Public Shared Async Function LogImportMetricsAsync(
        result As InvoiceImportResult,
        ocrMs As Integer,
        aiMs As Integer,
        valMs As Integer,
        status As String,
        errorMsg As String) As Task(Of Long)

        ' Stays 0 whenever the insert throws or the procedure returns no id. Callers pass that 0
        ' on, and SaveExtractedFieldsAsync then does nothing.
        Dim insertId As Long = 0

        Try
            Using conn As New MySqlConnection(DBHelper.GetConnectionString())
                Await conn.OpenAsync()

                Using cmd As New MySqlCommand("sp_AI_LogImportMetrics", conn)
                    cmd.CommandType = CommandType.StoredProcedure

                    ' Only the file name is logged, and the directory part is dropped.
                    cmd.Parameters.AddWithValue("p_FileName", System.IO.Path.GetFileName(result.FilePath))
                    ' A Nothing Supplier or Header throws here, and the catch then returns 0.
                    cmd.Parameters.AddWithValue("p_SupplierName", result.Supplier.SupplierName.Value)
                    cmd.Parameters.AddWithValue("p_InvoiceNo", result.Header.InvoiceNo.Value)
                    cmd.Parameters.AddWithValue("p_ImportStatus", status)
                    cmd.Parameters.AddWithValue("p_OcrMs", ocrMs)
                    cmd.Parameters.AddWithValue("p_AiMs", aiMs)
                    cmd.Parameters.AddWithValue("p_ValMs", valMs)
                    ' Total is the sum of the three phases. For example, 1200 + 3400 + 150 gives
                    ' 4750 ms.
                    cmd.Parameters.AddWithValue("p_TotalMs", ocrMs + aiMs + valMs)
                    ' A null or empty message is stored as NULL, not as an empty string.
                    cmd.Parameters.AddWithValue("p_ErrorMsg", If(Not String.IsNullOrEmpty(errorMsg), CObj(errorMsg), DBNull.Value))

                    ' Output param for the new LogId
                    Dim outParam As New MySqlParameter("p_LogId", MySqlDbType.Int64)
                    outParam.Direction = ParameterDirection.Output
                    cmd.Parameters.Add(outParam)

                    Await cmd.ExecuteNonQueryAsync()

                    ' The procedure may leave the output unset or NULL, and insertId then stays 0.
                    If outParam.Value IsNot Nothing AndAlso Not IsDBNull(outParam.Value) Then
                        insertId = Convert.ToInt64(outParam.Value)
                    End If

                End Using
            End Using

        Catch ex As Exception
            ' Diagnostic logging is non-critical — never surface this to the UI
        End Try

        Return insertId

    End Function

    ''' <summary>
    ''' Upserts every ExtractedField from the result into wb_ai_extracted_fields.
    ''' Safe to call multiple times with the same LogId (ON DUPLICATE KEY UPDATE).
    ''' </summary>
    Public Shared Async Function SaveExtractedFieldsAsync(
        logId As Long,
        result As InvoiceImportResult) As Task

        ' A LogId of 0 means LogImportMetricsAsync failed or got no id back, so there is no log
        ' row to attach these fields to.
        If logId = 0 Then Exit Function

        Try
            Using conn As New MySqlConnection(DBHelper.GetConnectionString())
                Await conn.OpenAsync()

                ' All six fields share one connection. A failure on any one of them stops the
                ' rest, and the catch below swallows the error.
                Await SaveFieldAsync(conn, logId, "SupplierName", result.Supplier.SupplierName)
                Await SaveFieldAsync(conn, logId, "SupplierGSTIN", result.Supplier.SupplierGSTIN)
                Await SaveFieldAsync(conn, logId, "InvoiceNo", result.Header.InvoiceNo)
                Await SaveFieldAsync(conn, logId, "InvoiceDate", result.Header.InvoiceDate)
                Await SaveFieldAsync(conn, logId, "TaxableAmount", result.TaxSummary.TaxableAmount)
                Await SaveFieldAsync(conn, logId, "FinalAmount", result.TaxSummary.FinalAmount)
            End Using

        Catch ex As Exception
            ' Non-critical diagnostic save — never surface to the user
        End Try

    End Function

    Private Shared Async Function SaveFieldAsync(
        conn As MySqlConnection,
        logId As Long,
        name As String,
        field As Object) As Task

        ' Fields are late-bound, so each object passed must expose ExtractedValue, CorrectedValue,
        ' Confidence, SourceText, PageNumber and WarningMessage, or the call throws. A field that
        ' is Nothing is skipped rather than stored as an empty row.
        If field Is Nothing Then Exit Function

        Using cmd As New MySqlCommand("sp_AI_SaveExtractedField", conn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("p_LogId", logId)
            cmd.Parameters.AddWithValue("p_FieldName", name)
            cmd.Parameters.AddWithValue("p_ExtractedValue", field.ExtractedValue)
            cmd.Parameters.AddWithValue("p_CorrectedValue", field.CorrectedValue)
            cmd.Parameters.AddWithValue("p_Confidence", field.Confidence)
            cmd.Parameters.AddWithValue("p_SourceText", field.SourceText)
            cmd.Parameters.AddWithValue("p_PageNumber", field.PageNumber)
            cmd.Parameters.AddWithValue("p_WarningMessage", field.WarningMessage)
            Await cmd.ExecuteNonQueryAsync()
        End Using

    End Function

    ''' <summary>
    ''' Serialises the reviewed result as master + detail JSON and calls
    ''' sp_Purchase_import.
    '''
    ''' Returns True on success.
    ''' Throws on any database error — the caller catches it and shows an error
    ''' message; the reviewed data in the grid is intentionally left intact so
    ''' the user can retry without re-uploading the PDF.
    ''' </summary>
    Public Shared Async Function SavePurchaseTransactionAsync(
    result As InvoiceImportResult,
    supplierId As String) As Task(Of Boolean)

        ' Any failure, including a Nothing Header, TaxSummary or field, is rethrown wrapped, with
        ' the original kept as the inner exception.
        Try
            Using conn As New MySqlConnection(DBHelper.GetConnectionString())
                ' In the master JSON, an empty PaymentMode is sent as CREDIT, and BillDate is
                ' written as yyyy-MM-dd.
                Await conn.OpenAsync()

                ' ── Serialise master as a single JSON object ─────────────
                Dim masterJson As String = System.Text.Json.JsonSerializer.Serialize(New With {
                    .BranchId = 1,
                    .BillNo = result.Header.InvoiceNo.Value,
                    .BillDate = result.Header.InvoiceDate.Value.ToString("yyyy-MM-dd"),
                    .SupplierId = supplierId,
                    .PaymentMode = If(Not String.IsNullOrEmpty(result.Header.PaymentMode.Value),
                                  result.Header.PaymentMode.Value, "CREDIT"),
                    .TaxableValue = result.TaxSummary.TaxableAmount.Value,
                    .CGSTAmount = result.TaxSummary.CGSTAmount.Value,
                    .SGSTAmount = result.TaxSummary.SGSTAmount.Value,
                    .IGSTAmount = result.TaxSummary.IGSTAmount.Value,
                    .TotalAmount = result.TaxSummary.FinalAmount.Value
                })

                ' ── Serialise detail lines as JSON array ─────────────────
                ' The list is declared List(Of Object) so the anonymous
                ' line objects serialise as a plain JSON array.
                Dim detailLines = New List(Of Object)()
                ' With no items, the detail is still sent, as an empty JSON array.
                If result.Items IsNot Nothing Then
                    For Each item As InvoiceItemDto In result.Items
                        ' HSNCode is always sent as an empty string.
                        detailLines.Add(New With {
                            .SlNo = item.SlNo,
                            .Description = item.Description.Value,
                            .Grwt = item.GrossWeight.Value,
                            .Stwt = item.StoneCharge.Value,
                            .Ntwt = item.NetWeight.Value,
                            .Rate = item.RatePerGram.Value,
                            .Purity = item.Purity.Value,
                            .RowAmount = item.Amount.Value,
                            .HSNCode = ""
                        })
                    Next
                End If

                Dim detailJson As String = System.Text.Json.JsonSerializer.Serialize(detailLines)

                ' ── Execute the stored procedure ──────────────────────────
                Using cmd As New MySqlCommand("sp_Purchase_import", conn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("p_master", masterJson)
                    cmd.Parameters.AddWithValue("p_detail", detailJson)
                    Await cmd.ExecuteNonQueryAsync()
                End Using

                ' Success is the only return path. Failure always surfaces as an exception, never
                ' as False.
                Return True

            End Using

        Catch ex As Exception
            ' Re-throw a clean message — the caller shows it and keeps the grid intact
            Throw New Exception($"Database transaction failed: {ex.Message}", ex)

        End Try

    End Function

End Class

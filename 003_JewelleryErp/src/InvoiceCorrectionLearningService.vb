Imports GarsaVia

''' <summary>
''' Corrections are kept per supplier and keyed by field name; line-item keys are "MetalType_" or
''' "ItemType_" followed by the exact item description.
''' </summary>
Public Class InvoiceCorrectionLearningService

    ''' <summary>
    ''' Records a correction made by a user in the review screen into the database ledger.
    ''' </summary>
    Public Shared Async Function SaveCorrectionAsync(supplierId As String, fieldName As String, wrongVal As String, correctVal As String, srcText As String) As Task
        ' Don't save if values are identical or invalid
        If String.IsNullOrEmpty(fieldName) OrElse String.Compare(wrongVal, correctVal) = 0 Then Return

        Try
            Dim parameters = New With {
                .SupplierId = supplierId,
                .FieldName = fieldName,
                .WrongValue = wrongVal,
                .CorrectValue = correctVal,
                .SourceText = srcText
            }
            ' Task.Run keeps the synchronous database call off the calling thread. Any failure is
            ' swallowed, so the caller cannot tell whether the correction was stored.
            Await Task.Run(Sub()
                               DBHelper.ExecutePurchaseGen("SAVE_AI_CORRECTION", parameters)
                           End Sub)
        Catch ex As Exception
            ' Silent fail on learning log to ensure invoice operations never break
        End Try
    End Function

    ''' <summary>
    ''' Evaluates past corrections for a supplier and automatically applies them to a newly parsed invoice result.
    ''' </summary>
    Public Shared Async Function ApplyLearnedCorrectionsAsync(supplierId As String, result As InvoiceImportResult) As Threading.Tasks.Task
        If String.IsNullOrEmpty(supplierId) Then Return

        ' An exception part way through stops further corrections, but fields already changed on
        ' result stay changed.
        Try
            Dim corrections As Dictionary(Of String, String) = New Dictionary(Of String, String)()

            Dim dt = Await Task.Run(Function() DBHelper.ExecutePurchaseGen("GET_AI_CORRECTIONS", New With {
                                .SupplierId = supplierId
                            }))

            If dt IsNot Nothing Then
                ' If several rows share a FieldName, the last row returned wins.
                For Each row As DataRow In dt.Rows
                    Dim fieldName = row("FieldName").ToString()
                    ' A DBNull CorrectValue becomes an empty string and is still applied.
                    Dim correctValue = row("CorrectValue").ToString()
                    ' Key design: "InvoiceNo", "TotalAmount", "MetalType_GOLD RING", etc.
                    corrections(fieldName) = correctValue
                Next
            End If

            ' --- Apply Header Corrections ---
            ' If InvoiceNo was a manual check warning, check if we have a learned correct value for InvoiceNo pattern.
            If corrections.ContainsKey("InvoiceNo") Then
                ' A learned invoice number replaces only this exact parser placeholder. Any other
                ' parsed value is left alone.
                If result.Header.InvoiceNo.Value = "Needs Manual Check" Then
                    result.Header.InvoiceNo.Value = corrections("InvoiceNo")
                    result.Header.InvoiceNo.WarningMessage = "Corrected by AI learning model"
                End If
            End If

            ' --- Apply Line Item Corrections ---
            For Each item In result.Items
                ' Dictionary keys compare ordinally, so descriptions match only on exact case and
                ' spacing.
                Dim descKey = item.Description.Value

                ' Learned Metal Type override
                If corrections.ContainsKey("MetalType_" & descKey) Then
                    ' The learned value overrides whatever the parser produced for this line.
                    item.Metal.Value = corrections("MetalType_" & descKey)
                    item.Metal.WarningMessage = "Adjusted by AI learning model"
                End If

                ' Learned Item Type override
                If corrections.ContainsKey("ItemType_" & descKey) Then
                    item.Item.Value = corrections("ItemType_" & descKey)
                    item.Item.WarningMessage = "Adjusted by AI learning model"
                End If
            Next
        Catch ex As Exception
            ' Silent fail on learning parsing corrections
        End Try
    End Function
End Class

''' <summary>
''' Moves scheme trial batches between SchemeTrialRowModel lists and the database by sending named
''' commands through GarsaVia.DBHelper.ExecuteScheme, all keyed by one integer tid. SaveToTemp
''' flattens rows into dictionaries under a header that carries branch, creator and salesman fields;
''' LoadFromTemp rebuilds rows from the returned table, and LoadFromTempFile wraps them with a
''' total. DeleteTemp and ConfirmTemp send only the tid. Each method treats a tid of zero or below
''' as a no-op and catches every exception, so failures show up only as False, an empty list or
''' Nothing.
''' </summary>
Public Module Retail_SchemeTrialFileManager

#Region "DB Layer - Production (SCHEME_TRIAL tables)"

    Public Function SaveToTemp(tid As Integer, smanCode As String,
                               smanName As String, branch As String,
                               createdBy As String,
                               items As IEnumerable(Of SchemeTrialRowModel)) As Boolean
        Try
            If tid <= 0 Then Return False

            ' A Nothing items argument is treated as an empty batch, so only the header is sent.
            Dim itemList = If(items, Enumerable.Empty(Of SchemeTrialRowModel)()).ToList()
            Dim itemsList As New List(Of Dictionary(Of String, Object))()
            ' Rows are renumbered from 1 in enumeration order, replacing any Sl already on them.
            Dim slNo As Integer = 1

            For Each row In itemList
                ' Nothing strings get the same defaults LoadFromTemp uses, so a save and reload
                ' returns "" rather than Nothing. Sman takes the smanCode argument when it is
                ' non-empty, otherwise the row's own Sman: smanCode "" with row.Sman "S7" stores
                ' "S7".
                itemsList.Add(New Dictionary(Of String, Object) From {
                    {"Sl", slNo},
                    {"IsNewJoin", If(row.IsNewJoin, 1, 0)},
                    {"Schno", If(row.Schno, "")},
                    {"Chitno", If(row.Chitno, "")},
                    {"Name", If(row.Name, "")},
                    {"Mobile", If(row.Mobile, "")},
                    {"EgCode", If(row.EgCode, "")},
                    {"SchemeName", If(row.SchemeName, "")},
                    {"InstNo", If(row.InstNo, "1")},
                    {"Emi", row.Emi},
                    {"PaymentMode", If(row.PaymentMode, "CASH")},
                    {"PaymentDetails", If(row.PaymentDetails, "")},
                    {"TransactionId", If(row.TransactionId, "")},
                    {"Sman", If(Not String.IsNullOrEmpty(smanCode), smanCode, If(Not String.IsNullOrEmpty(row.Sman), row.Sman, ""))},
                    {"SmanName", If(Not String.IsNullOrEmpty(smanName), smanName, "")},
                    {"AgentCode", ""},
                    {"AgentName", ""}
                })
                slNo += 1
            Next

            Dim data As New Dictionary(Of String, Object) From {
                {"Tid", tid},
                {"Branch", If(branch, "")},
                {"CreatedBy", If(createdBy, "")},
                {"Sman", If(smanCode, "")},
                {"SmanCode", If(smanCode, "")},
                {"SmanName", If(smanName, "")},
                {"AgentCode", ""},
                {"AgentName", ""},
                {"Items", itemsList}
            }
            Dim dt = GarsaVia.DBHelper.ExecuteScheme("SAVE_SCHEME_TRIAL", data)
            ' Success means the first row's Status equals SUCCESS, ignoring case. No table or an
            ' empty table counts as success, and a table without a Status column throws, which the
            ' Catch turns into False.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return String.Equals(dt.Rows(0)("Status").ToString(), "SUCCESS", StringComparison.OrdinalIgnoreCase)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function LoadFromTemp(tid As Integer) As List(Of SchemeTrialRowModel)
        ' Declared outside the Try, so rows added before an exception are still returned.
        Dim items As New List(Of SchemeTrialRowModel)()
        Try
            If tid <= 0 Then Return items
            Dim dt = GarsaVia.DBHelper.ExecuteScheme("LOAD_SCHEME_TRIAL", New With {.Tid = tid})
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Dim sman As String = ""
                    ' A DBNull Sman also falls through to the AgentName column.
                    If dt.Columns.Contains("Sman") AndAlso Not IsDBNull(dr("Sman")) Then
                        sman = dr("Sman").ToString()
                    ElseIf dt.Columns.Contains("AgentName") AndAlso Not IsDBNull(dr("AgentName")) Then
                        sman = dr("AgentName").ToString()
                    End If

                    ' Each column is checked for presence and DBNull before conversion, with
                    ' defaults matching SaveToTemp. A missing Sl becomes the row's 1-based
                    ' position, so the third row gets 3.
                    Dim row As New SchemeTrialRowModel With {
                        .Sl = If(dt.Columns.Contains("Sl") AndAlso Not IsDBNull(dr("Sl")), Convert.ToInt32(dr("Sl")), items.Count + 1),
                        .IsNewJoin = If(dt.Columns.Contains("IsNewJoin") AndAlso Not IsDBNull(dr("IsNewJoin")), Convert.ToBoolean(dr("IsNewJoin")), False),
                        .Schno = If(dt.Columns.Contains("Schno") AndAlso Not IsDBNull(dr("Schno")), dr("Schno").ToString(), ""),
                        .Chitno = If(dt.Columns.Contains("Chitno") AndAlso Not IsDBNull(dr("Chitno")), dr("Chitno").ToString(), ""),
                        .Name = If(dt.Columns.Contains("Name") AndAlso Not IsDBNull(dr("Name")), dr("Name").ToString(), ""),
                        .Mobile = If(dt.Columns.Contains("Mobile") AndAlso Not IsDBNull(dr("Mobile")), dr("Mobile").ToString(), ""),
                        .EgCode = If(dt.Columns.Contains("EgCode") AndAlso Not IsDBNull(dr("EgCode")), dr("EgCode").ToString(), ""),
                        .SchemeName = If(dt.Columns.Contains("SchemeName") AndAlso Not IsDBNull(dr("SchemeName")), dr("SchemeName").ToString(), ""),
                        .InstNo = If(dt.Columns.Contains("InstNo") AndAlso Not IsDBNull(dr("InstNo")), dr("InstNo").ToString(), "1"),
                        .Emi = If(dt.Columns.Contains("Emi") AndAlso Not IsDBNull(dr("Emi")), Convert.ToDecimal(dr("Emi")), 0D),
                        .PaymentMode = If(dt.Columns.Contains("PaymentMode") AndAlso Not IsDBNull(dr("PaymentMode")), dr("PaymentMode").ToString(), "CASH"),
                        .PaymentDetails = If(dt.Columns.Contains("PaymentDetails") AndAlso Not IsDBNull(dr("PaymentDetails")), dr("PaymentDetails").ToString(), ""),
                        .TransactionId = If(dt.Columns.Contains("TransactionId") AndAlso Not IsDBNull(dr("TransactionId")), dr("TransactionId").ToString(), ""),
                        .Sman = sman
                    }
                    items.Add(row)
                Next
            End If
        Catch ex As Exception
            ' Silent error handling
        End Try
        Return items
    End Function

    Public Function LoadFromTempFile(tid As Integer) As SchemeTrialFileData
        Dim items = LoadFromTemp(tid)
        ' Nothing covers both an empty batch and a failed load, because LoadFromTemp returns an
        ' empty list in both cases.
        If items.Count = 0 Then Return Nothing

        Dim data As New SchemeTrialFileData() With {
            .Tid = tid
        }
        ' Emi values 500 and 1000 give a TotalAmount of 1500. SmanCode, SmanName and Branch keep
        ' their empty defaults, and CreatedAt holds the time this object was built.
        data.TotalAmount = items.Sum(Function(x) x.Emi)
        data.Items = items

        Return data
    End Function

    ''' <summary>Trial data delete karo</summary>
    Public Sub DeleteTemp(tid As Integer)
        Try
            If tid <= 0 Then Return
            ' The returned table is ignored and errors are swallowed, so the caller cannot tell
            ' whether the delete happened.
            GarsaVia.DBHelper.ExecuteScheme("DELETE_SCHEME_TRIAL", New With {.Tid = tid})
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Backward-compatible alias</summary>
    Public Sub DeleteTempFile(tid As Integer)
        DeleteTemp(tid)
    End Sub

    Public Sub ConfirmTemp(tid As Integer)
        Try
            If tid <= 0 Then Return
            ' As with DeleteTemp, the result is ignored and a failure is silent.
            GarsaVia.DBHelper.ExecuteScheme("CONFIRM_SCHEME_TRIAL", New With {.Tid = tid})
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Module

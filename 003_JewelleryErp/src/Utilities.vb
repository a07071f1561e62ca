' Runs stored procedures through DBHelper and turns their JSON replies into DataSets. The Getdata
' overloads funnel into the one that takes a company. The dictionary overload serializes its
' parameters to JSON first, and the overloads without a company use DBHelper.CurrentCompany. That
' core overload turns error replies into exceptions and wraps a bare integer reply as an
' affected-row count. Anything else goes to CnvJsonToDataSet, which CnvJsonToDataTable also uses
' to pick out a single table.
Imports System.Text.Json
Imports System.IO.Compression
Imports System.Windows
Imports GarsaVia.BizEnums
Imports GarsaVia
Imports System.Threading.Thread

Public Class Utilities
    ''' <summary>
    ''' Calls the specified stored procedure with the provided parameters and returns the result data set.
    ''' </summary>
    ''' <param name="sp">The name of the stored procedure to execute.</param>
    ''' <param name="params">A dictionary containing parameter names and values for the stored procedure.</param>
    ''' <returns>A DataSet containing the result of the stored procedure execution.</returns>
    Public Shared Function Getdata(sp As String, params As Dictionary(Of String, Object), Optional OMode As String = "I") As DataSet
        ' Unlike the other overloads, this one defaults OMode to "I" rather than "S".
        Dim JsonParams As String = GarsaVia.Utilities.SerializeJson(params)
        Return Getdata(GarsaVia.DBHelper.CurrentCompany, sp, JsonParams, OMode)
    End Function

    Public Shared Function Getdata(sp As String, jsonParams As String, Optional OMode As String = "S") As DataSet
        Return Getdata(GarsaVia.DBHelper.CurrentCompany, sp, jsonParams, OMode)
    End Function

    ''' <summary>
    ''' Each top-level key of the JSON object becomes one DataTable of that name. A table is added
    ''' even when its value is not a list, and then it has no columns or rows. Blank input yields an
    ''' empty DataSet named ResultDS.
    ''' </summary>
    Public Shared Function CnvJsonToDataSet(ByVal jsonStr As String) As DataSet
        Dim ds As New DataSet("ResultDS")
        If String.IsNullOrWhiteSpace(jsonStr) Then Return ds
        Try
            ' Utilise le moteur du projet pour parser proprement
            Dim dict As Dictionary(Of String, Object) = GarsaVia.Utilities.DeserializeJsonToDict(jsonStr)
            If dict IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, Object) In dict
                    Dim dt As New DataTable(kvp.Key)
                    Dim list As System.Collections.IEnumerable = TryCast(kvp.Value, System.Collections.IEnumerable)
                    ' Strings are enumerable too, so they are excluded; otherwise a text value
                    ' would be walked character by character.
                    If list IsNot Nothing AndAlso Not TypeOf kvp.Value Is String Then
                        Dim firstRow As Boolean = False
                        For Each item As Object In list
                            Dim rowDict As Dictionary(Of String, Object) = TryCast(item, Dictionary(Of String, Object))
                            If rowDict IsNot Nothing Then
                                If Not firstRow Then
                                    ' Columns come only from the first row object and are typed
                                    ' Object. A later row may omit keys, and those cells stay
                                    ' DBNull. A key absent from the first row makes the row
                                    ' indexer throw.
                                    For Each col In rowDict : dt.Columns.Add(col.Key, GetType(Object)) : Next
                                    firstRow = True
                                End If
                                Dim nr As DataRow = dt.NewRow()
                                For Each fld As KeyValuePair(Of String, Object) In rowDict
                                    ' JSON nulls are stored as DBNull.Value, the DataTable form of
                                    ' a missing value.
                                    nr(fld.Key) = If(fld.Value, DBNull.Value)
                                Next
                                dt.Rows.Add(nr)
                            End If
                        Next
                    End If
                    ds.Tables.Add(dt)
                Next
            End If
        Catch ex As Exception
            Throw
        End Try

        Return ds
    End Function

    Public Shared Function Getdata(Company As String, sp As String, jsonParams As String, Optional OMode As String = "S") As System.Data.DataSet
        Dim JsonResult As String
        JsonResult = DBHelper.GetDataJson(Company, sp, jsonParams, OMode)
        If Not String.IsNullOrEmpty(JsonResult) Then
            ' An error object with an "error" key is thrown as its sanitized message. If the key
            ' is missing, the reply falls through and is parsed as ordinary data.
            If JsonResult.StartsWith("{""error"":") Then
                ' Try to deserialize inner message and throw it properly
                Dim errObj = GarsaVia.Utilities.DeserializeJsonToDict(JsonResult)
                If errObj IsNot Nothing AndAlso errObj.ContainsKey("error") Then
                    Throw New Exception(DBHelper.SanitizeDbErrorMessage(Convert.ToString(errObj("error"))))
                End If
            ElseIf JsonResult.StartsWith("Database Error") OrElse JsonResult.StartsWith("MySqlException") OrElse JsonResult.StartsWith("Exception") Then
                Throw New Exception(DBHelper.SanitizeDbErrorMessage(JsonResult))
            End If
            Dim AffectedRows As Integer
            ' A reply that is just an integer, e.g. "3", becomes a table named Result with one
            ' AffectedRows row holding 3.
            If Integer.TryParse(JsonResult, AffectedRows) Then
                ' DML case: wrap affected rows count in dataset
                Dim DS = New System.Data.DataSet("ResultDS")
                Dim Table = New System.Data.DataTable("Result")
                Table.Columns.Add("AffectedRows", GetType(Integer))
                Table.Rows.Add(AffectedRows)
                DS.Tables.Add(Table)
                Return DS
            End If
        End If
        ' Null or empty replies also reach here and produce an empty DataSet.
        Return CnvJsonToDataSet(JsonResult)
    End Function

    Public Shared Function CnvJsonToDataTable(ByVal jsonStr As String, Optional ByVal tableName As String = "") As DataTable
        Dim ds As DataSet = CnvJsonToDataSet(jsonStr)
        If ds.Tables.Count > 0 Then
            ' Falls back to the first table, in the order CnvJsonToDataSet added them, when no
            ' name is given or the name is not found. With no tables at all, an empty unnamed
            ' DataTable is returned.
            If Not String.IsNullOrEmpty(tableName) AndAlso ds.Tables.Contains(tableName) Then Return ds.Tables(tableName)
            Return ds.Tables(0)
        End If
        Return New DataTable()
    End Function
End Class

Imports MySql.Data.MySqlClient

''' <summary>
''' Saves a sales entry over the caller's open connection to the company database, through
''' sp_Sales with the payload SalesEntryViewModel.SaveTransaction sends: the header and services
''' the entry builds (Header, SalesEntryViewModel.SalesPayload) with the item lines handed to Save.
''' Each line keeps the tags the caller gave it: the table it belongs to (TableName,
''' "ISSUE_ITEMS"), its parent issue (BillHeadOldGoldId), BillNo and BillSno.
''' </summary>
Public Class ViewModelSales

    Private ReadOnly _connection As MySqlConnection

    Public Property ShippingAddress1 As String = ""
    ''' <summary>
    ''' The sp_Sales header keys and services of the entry (an object whose properties are the keys;
    ''' its IsSaleTrans 1 saves a sales invoice, else a consignment issue). Nothing sends the lines
    ''' alone, as an issue.
    ''' </summary>
    Public Property Header As Object
    Public Property SalesItemsList As New List(Of SalesItems)

    Public Sub New(connection As MySqlConnection)
        _connection = connection
    End Sub

    ''' <summary>
    ''' Sends the header with the lines under the issue issueId (0 makes a new document) and returns
    ''' True when the procedure answers with a positive SalesId or IssueId. Database errors are
    ''' thrown to the caller.
    ''' </summary>
    Public Function Save(items As List(Of SalesItems), issueId As Long, entryMode As String) As Boolean
        ' Lines handed without metal, item, make or purity (the summary grid's) take them from the
        ' entry's own line at the same place in the header, resolved there from the category.
        Dim entryLines = TryCast(Header?.GetType().GetProperty("Details")?.GetValue(Header), IList)
        Dim details As New List(Of Object)
        Dim slNo As Integer = 1
        For Each item In items
            Dim entryLine = If(entryLines IsNot Nothing AndAlso slNo <= entryLines.Count, entryLines(slNo - 1), Nothing)
            If entryLine IsNot Nothing AndAlso String.IsNullOrEmpty(item.MetalName) Then
                item.MetalName = entryLine.Metal
                item.ItemName = If(String.IsNullOrEmpty(item.ItemName), entryLine.ItemName, item.ItemName)
                item.MakeName = If(String.IsNullOrEmpty(item.MakeName), entryLine.Make, item.MakeName)
                item.PurityName = If(String.IsNullOrEmpty(item.PurityName), entryLine.Purity, item.PurityName)
            End If
            ' PurityPct is the line's own purity percent and PureWt is NetWt at that percent.
            Dim purityPct As Decimal = AppUtils.PurityPercent(item.PurityName, DataCache.PuritiesTable)
            details.Add(New With {
                .SlNo = slNo,
                .TableName = item.TableName,
                .BillHeadId = item.BillHeadOldGoldId,
                .BillNo = item.BillNo,
                .BillSno = item.BillSno,
                .Barcode = AppUtils.SafeToUpper(item.Barcode),
                .Huid = AppUtils.SafeToUpper(item.Huid),
                .Category = AppUtils.SafeToUpper(item.Category),
                .Metal = AppUtils.SafeToUpper(item.MetalName),
                .ItemName = AppUtils.SafeToUpper(item.ItemName),
                .Make = AppUtils.SafeToUpper(item.MakeName),
                .Purity = AppUtils.SafeToUpper(item.PurityName),
                .Stones = AppUtils.SafeToUpper(item.StonesName),
                .Diamond = AppUtils.SafeToUpper(item.DiamondName),
                .Unit = item.Unit,
                .GrossWt = item.Grwt,
                .StoneWt = item.Stwt,
                .Dno = Convert.ToInt32(item.Dno),
                .Dct = item.Dct,
                .AddWt = item.Adwt,
                .NetWt = item.Ntwt,
                .PurityPct = purityPct,
                .PureWt = item.Ntwt * purityPct / 100D,
                .Rate = item.Rate,
                .TagWt = item.Tagwt,
                .PurCost = item.PurCost,
                .TotalValue = item.Value,
                .Schg = item.Schg,
                .Dchg = item.Dchg,
                .Mchg = item.Mchg,
                .OthChg = item.OthChg,
                .Rdate = If(item.Rdate.HasValue, item.Rdate.Value.ToString("yyyy-MM-dd"), ""),
                .TransNo = item.TransNo
            })
            slNo += 1
        Next

        Dim payload As New Dictionary(Of String, Object)
        If Header IsNot Nothing Then
            For Each prop In Header.GetType().GetProperties()
                payload(prop.Name) = prop.GetValue(Header)
            Next
        End If
        Dim isSale = payload.ContainsKey("IsSaleTrans") AndAlso Convert.ToInt32(payload("IsSaleTrans")) = 1
        payload("OpMode") = If(isSale, "SAVE_SALES", "SAVE_ISSUE")
        payload("IssueId") = issueId
        payload("EntryMode") = entryMode
        If Not payload.ContainsKey("ShippingAddress") Then payload("ShippingAddress") = AppUtils.SafeToUpper(ShippingAddress1)
        payload("Details") = details

        Dim ds As New DataSet()
        Using cmd As New MySqlCommand("sp_Sales", _connection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("p_data", GarsaVia.Utilities.SerializeJson(payload))
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(ds)
            End Using
        End Using

        ' The saved document's id is read back from the first result set that carries it: SalesId
        ' for a sales invoice, IssueId for an issue.
        For Each t As DataTable In ds.Tables
            If t.Rows.Count > 0 Then
                For Each idColumn In {"SalesId", "IssueId"}
                    If t.Columns.Contains(idColumn) AndAlso Not IsDBNull(t.Rows(0)(idColumn)) Then
                        Return Convert.ToInt64(t.Rows(0)(idColumn)) > 0
                    End If
                Next
            End If
        Next
        Return False
    End Function

End Class

''' <summary>
''' One item line handed to ViewModelSales.Save.
''' </summary>
Public Class SalesItems

    Private ReadOnly _parent As ViewModelSales

    Public Sub New(parent As ViewModelSales)
        _parent = parent
    End Sub

    Public Property Category As String = ""
    Public Property Barcode As String = ""
    Public Property Huid As String = ""
    Public Property Unit As Integer
    Public Property Grwt As Decimal
    Public Property Stwt As Decimal
    Public Property Dno As Decimal
    Public Property Dct As Decimal
    Public Property Adwt As Decimal
    Public Property Ntwt As Decimal
    Public Property Tagwt As Decimal
    Public Property PurCost As Decimal
    Public Property Rate As Decimal
    Public Property Value As Decimal
    Public Property Schg As Decimal
    Public Property Dchg As Decimal
    Public Property Mchg As Decimal
    Public Property OthChg As Decimal
    Public Property Rdate As Date?
    Public Property TransNo As String = ""
    Public Property MetalName As String = ""
    Public Property ItemName As String = ""
    Public Property MakeName As String = ""
    Public Property PurityName As String = ""
    Public Property StonesName As String = ""
    Public Property DiamondName As String = ""
    Public Property BillHeadOldGoldId As Long
    Public Property BillNo As String
    Public Property BillSno As Integer
    Public Property TableName As String = ""

End Class

Imports MySql.Data.MySqlClient

''' <summary>
''' Saves the item lines of a wholesale sales entry over the caller's open connection to the
''' company database, through sp_Sales SAVE_ISSUE (one JSON p_data, the same detail keys as
''' SalesEntryViewModel.SaveTransaction). Each line keeps the tags the caller gave it: the table it
''' belongs to (TableName, "ISSUE_ITEMS"), its parent issue (BillHeadOldGoldId), BillNo and
''' BillSno.
''' </summary>
Public Class ViewModelSales

    Private ReadOnly _connection As MySqlConnection

    Public Property ShippingAddress1 As String = ""
    Public Property SalesItemsList As New List(Of SalesItems)

    Public Sub New(connection As MySqlConnection)
        _connection = connection
    End Sub

    ''' <summary>
    ''' Sends the lines under the issue issueId (0 makes a new issue) and returns True when the
    ''' procedure answers with a positive IssueId. Database errors are thrown to the caller.
    ''' </summary>
    Public Function Save(items As List(Of SalesItems), issueId As Long, entryMode As String) As Boolean
        Dim details As New List(Of Object)
        Dim slNo As Integer = 1
        For Each item In items
            details.Add(New With {
                .SlNo = slNo,
                .TableName = item.TableName,
                .BillHeadId = item.BillHeadOldGoldId,
                .BillNo = item.BillNo,
                .BillSno = item.BillSno,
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
                .Rate = item.Rate,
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

        Dim payload As New Dictionary(Of String, Object) From {
            {"OpMode", "SAVE_ISSUE"},
            {"IssueId", issueId},
            {"EntryMode", entryMode},
            {"ShippingAddress", AppUtils.SafeToUpper(ShippingAddress1)},
            {"Details", details}
        }

        Dim ds As New DataSet()
        Using cmd As New MySqlCommand("sp_Sales", _connection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("p_data", GarsaVia.Utilities.SerializeJson(payload))
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(ds)
            End Using
        End Using

        ' The saved issue's id is read back from the first result set that carries it.
        For Each t As DataTable In ds.Tables
            If t.Columns.Contains("IssueId") AndAlso t.Rows.Count > 0 AndAlso Not IsDBNull(t.Rows(0)("IssueId")) Then
                Return Convert.ToInt64(t.Rows(0)("IssueId")) > 0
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
    Public Property Unit As Integer
    Public Property Grwt As Decimal
    Public Property Stwt As Decimal
    Public Property Dno As Decimal
    Public Property Dct As Decimal
    Public Property Adwt As Decimal
    Public Property Ntwt As Decimal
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

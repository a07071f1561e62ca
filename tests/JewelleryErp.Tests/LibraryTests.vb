Imports System.Xml

Imports GarsaVia
Imports GarsaVia.BO

''' <summary>GarsaVia and BizObjs reach the database as the program calls them.</summary>
<Collection("Database")>
Public Class LibraryTests

    ''' <summary>
    ''' Company key passed to every library call here; the fixture creates its data from
    ''' library_procedures.sql.
    ''' </summary>
    Private Const Company As String = "erp_test_lib"

    Public Sub New()
        ' xUnit makes a new instance for each test, so this preparation runs before every test.
        DatabaseFixture.Prepare(Company, "library_procedures.sql")
    End Sub

    <Fact>
    Public Sub FLormevik_SelectsAndInserts()
        Dim bo As New BizObjs.BO.FLormevik()
        ' An insert call ("I") replies with the string "1"; Bangle at quantity 7 then passes the
        ' minimum of 5 below.
        Assert.Equal("1", bo.GetData(Company, "sp_test_add_item", "{""p_ItemName"":""Bangle"",""p_Qty"":7}", "I", 0))

        Dim ds As New DataSet()
        ds.ReadXml(New IO.StringReader(bo.GetData(Company, "sp_test_items", "{""p_MinQty"":5}", "S", 0)))
        ' Assert.Equal compares the sequence in order, so Chain must come before Bangle; Ring,
        ' whose Qty is 2, is filtered out.
        Assert.Equal({"Chain", "Bangle"}, ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("ItemName").ToString()))
    End Sub

    <Fact>
    Public Sub FLormevik_CompressedInputAndReply()
        ' With iscomp the input arrives compressed and the reply comes back compressed, so it must
        ' be decompressed before checking.
        Dim reply = New BizObjs.BO.FLormevik().GetData(Company, "sp_test_items", GarsaVia.Utilities.Compress("{""p_MinQty"":5}"), "S", 1, iscomp:=True)
        Assert.Contains("<ItemName>Chain</ItemName>", GarsaVia.Utilities.Decompress(reply))
        Assert.DoesNotContain("Ring", GarsaVia.Utilities.Decompress(reply))
    End Sub

    <Fact>
    Public Sub FLormevik_ShortenedColumnReply_FormatsBack()
        Dim reply = New BizObjs.BO.FLormevik().GetData(Company, "sp_test_items", "{""p_MinQty"":5}", "S", 1, isdec:=True)
        ' The isdec reply uses shortened column names, so FormatDataSet has to restore ItemName
        ' and Qty before reading.
        Assert.DoesNotContain("<ItemName>", reply)
        Dim ds = GarsaVia.Utilities.CnvXMLToDataSet(GarsaVia.Utilities.FormatDataSet(reply))
        Assert.Equal("Chain", ds.Tables(0).Rows(0)("ItemName").ToString())
        Assert.Equal("5", ds.Tables(0).Rows(0)("Qty").ToString())
    End Sub

    <Fact>
    Public Sub GetOnlinedata_GetDataJson_ReturnsTablesOfRows()
        Dim json = New GetOnlinedata().GetDataJson(Company, "sp_test_items", "{""p_MinQty"":2}", "S")
        ' The "Table" key holds one dictionary per row.
        Dim rows = DirectCast(GarsaVia.Utilities.DeserializeJsonToDict(json)("Table"), List(Of Object))
        Assert.Equal(2, rows.Count)
        Dim first = DirectCast(rows(0), Dictionary(Of String, Object))
        Assert.Equal("Ring", first("ItemName").ToString())
        ' 2L is needed because Qty comes back boxed as Long, and a boxed Integer would not equal
        ' it.
        Assert.Equal(2L, first("Qty"))

        Dim err = GarsaVia.Utilities.DeserializeJsonToDict(New GetOnlinedata().GetDataJson(Company, "sp_missing", "{}", "S"))
        ' A missing procedure yields a JSON object with an "error" key instead of throwing.
        Assert.True(err.ContainsKey("error"))
    End Sub

    <Fact>
    Public Sub ExecuteProcedure_PicksTheIdTable_ElseTheLast()
        Dim sale = DBHelper.ExecuteProcedure("sp_test_sets", New With {
            .Customer = "Anu",
            .Details = New List(Of Object) From {New With {.Weight = 1.5D}, New With {.Weight = 2.25D}}}, "SALE")
        ' The table carrying SalesId is chosen; DetailCount and SecondWeight show that the nested
        ' list arrives whole and in order.
        Assert.Equal(42, Convert.ToInt32(sale.Rows(0)("SalesId")))
        Assert.Equal("Anu", sale.Rows(0)("Customer").ToString())
        Assert.Equal(2, Convert.ToInt32(sale.Rows(0)("DetailCount")))
        Assert.Equal("2.25", sale.Rows(0)("SecondWeight").ToString())

        ' With no id table in the result, the last table is returned.
        Assert.Equal("last", DBHelper.ExecuteProcedure("sp_test_sets", Nothing, "LIST").Rows(0)("Label").ToString())
    End Sub

    <Fact>
    Public Sub ExecuteProcedureNonQuery_DatabaseErrorThrows()
        ' Assert.Throws needs exactly Exception, so the database error comes back wrapped with its
        ' message kept.
        Dim ex = Assert.Throws(Of Exception)(Function() DBHelper.ExecuteProcedureNonQuery("sp_test_sets", Nothing, "FAIL"))
        Assert.Contains("Bill number already used", ex.Message)
    End Sub

    <Fact>
    Public Sub ExecuteNonQuery_FailedStatementThrows()
        Assert.ThrowsAny(Of Exception)(Function() DBHelper.ExecuteNonQuery("INSERT INTO test_items (NoSuchColumn) VALUES (1)"))
    End Sub

End Class

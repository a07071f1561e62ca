Imports GarsaVia

Public Class UtilitiesTests

    <Fact>
    Public Sub Compress_Decompress_RoundTrip()
        Dim text = "<root><row><val>₹ 22K ring</val></row></root>"
        Dim packed = GarsaVia.Utilities.Compress(text)
        Assert.NotEqual(text, packed)
        Assert.Equal(text, GarsaVia.Utilities.Decompress(packed))
    End Sub

    <Fact>
    Public Sub MinDataSet_FormatDataSet_RoundTrip()
        Dim ds As New DataSet("ResultDS")
        Dim t = ds.Tables.Add("Table")
        t.Columns.Add("ItemName")
        t.Columns.Add("NetWeight")
        t.Rows.Add("Ring", "4.250")
        Dim shortened = GarsaVia.Utilities.MinDataSet(ds, False)
        Assert.DoesNotContain("NetWeight", shortened.Split("<Table1>")(0))

        Dim back = GarsaVia.Utilities.CnvXMLToDataSet(GarsaVia.Utilities.FormatDataSet(shortened))
        Assert.Equal(1, back.Tables.Count)
        Assert.Equal("4.250", back.Tables("Table").Rows(0)("NetWeight").ToString())
    End Sub

End Class

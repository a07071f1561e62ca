Imports System.Text
Imports System.Xml
Imports System.IO
Imports System.Data
Imports System.IO.Compression
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization


Public Class Utilities

#Region "Cmp xml"


    ''' <summary>
    ''' This function will shorten the column names and convert the data set to xml.
    ''' </summary>
    Public Shared Function MinDataSet(dataSetXml As String, isCompressed As Boolean) As String
        ' An unreadable string gives an empty data set, so the output is then just the name map
        ' table.
        Dim xmlDs As DataSet = CnvXMLToDataSet(dataSetXml)
        Dim dsStr As String = MinDataSet(xmlDs)
        If isCompressed Then
            Return Compress(dsStr)
        End If
        Return dsStr
    End Function

    ''' <summary>
    ''' This function will shorten the column names and convert the data set to xml.
    ''' </summary>
    Public Shared Function MinDataSet(ds As DataSet, isCompressed As Boolean) As String
        Dim dsStr As String = MinDataSet(ds)
        If isCompressed Then
            Return Compress(dsStr)
        End If
        Return dsStr
    End Function

    ''' <summary>
    ''' This function will shorten the column names and convert the data set to xml.
    ''' </summary>
    Public Shared Function MinDataSet(dataSetXml As String) As String
        Dim xmlDs As DataSet = CnvXMLToDataSet(dataSetXml)
        Return MinDataSet(xmlDs)
    End Function

    ''' <summary>
    ''' This function will shorten the column names and convert the data set to xml.
    ''' </summary>
    Public Shared Function MinDataSet(ds As DataSet) As String
        ' Map table appended to the output so FormatDataSet can undo the renaming: Tbl is the
        ' table name, New the short name and Old the original column name.
        Dim dtMin As New DataTable
        dtMin.Columns.Add("Tbl")
        dtMin.Columns.Add("New")
        dtMin.Columns.Add("Old")

        ' Counter state shared across all tables, so short names are unique in the whole data set.
        ' Starting at -1 with width 1 makes the first name "A".
        Dim countM As Integer = 1
        Dim countInn As Integer = -1

        Dim strTbl As String
        Dim ntval As String
        Dim Cnm As String
        Dim ntbl As String


        For i As Integer = 0 To ds.Tables.Count - 1
            Dim tbl As DataTable = ds.Tables(i)
            ntbl = tbl.TableName
            For c As Integer = 0 To tbl.Columns.Count - 1
                ntval = getNextVal(countInn, countM)
                Cnm = tbl.Columns(c).ColumnName
                ' The caller's data set is changed in place: columns are renamed and the map table
                ' is added to it.
                tbl.Columns(c).ColumnName = ntval
                dtMin.Rows.Add(ntbl, ntval, Cnm)
            Next
        Next

        ' The map must be the last table, because FormatDataSet reads the last table as the map.
        ds.Tables.Add(dtMin)
        strTbl = CnvDataSetToXml(ds, False)

        Return strTbl
    End Function

    Public Shared Function FormatDataSet(dataSetXml As String, isCompressed As Boolean) As String
        ' The flag is not read: the text always goes through Decompress. Plain XML is not valid
        ' Base64, so it fails there and comes back unchanged.
        Return FormatDataSet(Decompress(dataSetXml))
    End Function

    Public Shared Function FormatDataSet(dataSetXml As String) As String

        Try
            Dim xmlDs As DataSet = CnvXMLToDataSet(dataSetXml)
            If xmlDs Is Nothing OrElse xmlDs.Tables.Count <= 0 Then
                Return dataSetXml
            End If

            ' Assumes the layout written by MinDataSet, with the map as the final table. With a
            ' single table, that table is taken as the map and dropped.
            Dim dtsmp As DataTable = xmlDs.Tables(xmlDs.Tables.Count - 1)

            For i As Integer = 0 To xmlDs.Tables.Count - 2
                Dim STbl As String = xmlDs.Tables(i).TableName
                Dim tbl As DataTable = xmlDs.Tables(i)
                For c As Integer = 0 To tbl.Columns.Count - 1
                    Dim Cm As String = tbl.Columns(c).ColumnName
                    ' Looks up the original name by table name and short name. A column with no
                    ' entry keeps its current name.
                    Dim rws = dtsmp.Select("Tbl='" + STbl + "' and New='" + Cm + "'")
                    If rws.Length > 0 Then
                        Dim NwCm As String = rws(0)!Old.ToString
                        tbl.Columns(c).ColumnName = NwCm
                    End If
                Next

            Next
            xmlDs.Tables.Remove(dtsmp)
            Return CnvDataSetToXml(xmlDs, False)

        Catch
            ' Any failure, including a last table that lacks Tbl, New and Old columns, returns the
            ' input as it was.
            Return dataSetXml
        End Try

    End Function


    ''' <summary>
    ''' Produces the sequence A…Z, then AA…ZZ, then AAA and so on. From Count = -1 and digCount = 1,
    ''' the first call gives "A". The 26th call raises Count to 25 and gives "Z". The 27th call
    ''' resets Count to 0 and raises digCount to 2, giving "AA". Both counters are ByRef so the
    ''' sequence continues across calls.
    ''' </summary>
    Private Shared Function getNextVal(ByRef Count As Integer, ByRef digCount As Integer) As String
        If Count = 25 Then
            Count = 0
            digCount = digCount + 1
        Else
            Count = Count + 1
        End If

        Dim rtn As String
        Dim arr As New ArrayList
        arr.InsertRange(0, {"A", "B", "C", "D", "E", "F", "G", "H", "i", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"})
        rtn = arr.Item(Count)

        Dim fsr As String = String.Empty
        ' Repeats the letter digCount times, so the length of the name grows by one every 26
        ' names.
        For i As Integer = 0 To digCount - 1
            fsr += rtn
        Next
        Return fsr
    End Function


    ''' <summary>
    ''' Convert dataset to xml 
    ''' </summary>
    Public Shared Function CnvDataSetToXml(ByVal SrcDataSet As DataSet, ByVal WriteSchema As Boolean) As String
        Dim xmlOutStr As String = ""
        Try

            Using sw As New StringWriter()

                If WriteSchema = True Then
                    SrcDataSet.WriteXml(sw, XmlWriteMode.WriteSchema)
                Else
                    SrcDataSet.WriteXml(sw, XmlWriteMode.IgnoreSchema)
                End If

                xmlOutStr = sw.ToString()
                ' The replacement runs over the whole text. In schema output it declares decimal
                ' columns as strings, so a later read keeps those values as text.
                xmlOutStr = xmlOutStr.Replace("xs:decimal", "xs:string")

            End Using

        Catch ex As Exception
            Throw ex
        End Try
        Return xmlOutStr
    End Function

    ''' <summary>
    ''' Convert Xml string to Dataset 
    ''' </summary>
    Public Shared Function CnvXMLToDataSet(ByVal xmlData As String) As DataSet
        Dim xmlSR As StringReader = Nothing
        Dim Xmlrdr As XmlTextReader = Nothing
        Try
            Dim DS As DataSet = New DataSet()
            xmlSR = New StringReader(xmlData)
            Xmlrdr = New XmlTextReader(xmlSR)
            ' With no resolver, external DTDs and entities referenced by the XML are not fetched
            ' while reading.
            Xmlrdr.XmlResolver = Nothing
            DS.ReadXml(Xmlrdr)
            Return DS
        Catch ex As Exception
            ' Callers receive an empty data set, never Nothing, for invalid XML.
            Return New DataSet()
        Finally
            If Xmlrdr IsNot Nothing Then
                Xmlrdr.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reverses Compress: the Base64 text holds a 4-byte length of the original UTF-8 bytes, in
    ''' BitConverter byte order, followed by a GZip stream.
    ''' </summary>
    Public Shared Function Decompress(ByVal compressedText As String) As String
        Try
            ' Empty or whitespace input returns "", and input that cannot be decoded returns
            ' unchanged.
            If compressedText.Trim() <> "" Then
                Dim gZipBuffer As Byte() = Convert.FromBase64String(compressedText)
                Using ms As New MemoryStream()
                    Dim msgLength As Integer = BitConverter.ToInt32(gZipBuffer, 0)
                    ms.Write(gZipBuffer, 4, gZipBuffer.Length - 4)

                    ' The buffer is sized from the stored length. For "hello" the prefix holds 5,
                    ' so 5 bytes are read back and decoded.
                    Dim buffer = New Byte(msgLength - 1) {}

                    ms.Position = 0
                    Using zip = New GZipStream(ms, CompressionMode.Decompress)
                        zip.Read(buffer, 0, buffer.Length)
                    End Using

                    Return Encoding.UTF8.GetString(buffer)
                End Using
            End If
        Catch
            Return compressedText
        End Try
        Return ""
    End Function

    Public Shared Function Compress(ByVal text As String) As String
        Try
            Dim buffer As Byte() = Encoding.UTF8.GetBytes(text)
            Dim ms As New MemoryStream()
            ' leaveOpen is True so ms stays usable after the GZip stream is disposed. Disposing it
            ' flushes the final compressed block before ms is read.
            Using zip = New GZipStream(ms, CompressionMode.Compress, True)
                zip.Write(buffer, 0, buffer.Length)
            End Using

            ms.Position = 0

            ' VB array bounds are upper indexes: this allocates ms.Length bytes, and the next
            ' array allocates compressed.Length + 4, leaving room for the length prefix.
            Dim compressed As Byte() = New Byte(ms.Length - 1) {}
            ms.Read(compressed, 0, compressed.Length)

            Dim gzBuffer As Byte() = New Byte(compressed.Length + 3) {}
            System.Buffer.BlockCopy(compressed, 0, gzBuffer, 4, compressed.Length)
            ' The prefix stores the uncompressed byte count that Decompress uses to size its
            ' buffer.
            System.Buffer.BlockCopy(BitConverter.GetBytes(buffer.Length), 0, gzBuffer, 0, 4)
            Return Convert.ToBase64String(gzBuffer)
        Catch
            ' On failure the original text is returned uncompressed.
            Return text
        End Try
    End Function

#End Region


    Private Shared ReadOnly rngCrypto As New System.Security.Cryptography.RNGCryptoServiceProvider()

    ''' <summary>
    ''' Turns 4 random bytes into an unsigned value and reduces it modulo maxValue, giving 0 to
    ''' maxValue - 1. A maxValue of 0 throws on the Mod.
    ''' </summary>
    Private Shared Function NextRandIndex(maxValue As Integer) As Integer
        Dim rb(3) As Byte
        rngCrypto.GetBytes(rb)
        Return CInt(BitConverter.ToUInt32(rb, 0) Mod CUInt(maxValue))
    End Function

    Public Function Get_RandString(length As Integer) As String
        Dim permittedLetters As Char() = "1234567890".ToCharArray()
        Dim response As String = String.Empty
        Dim indx As Integer
        If length <= 0 Then
            Return String.Empty
        End If

        ' Above 10 characters, digits may repeat. At 10 or fewer, each digit appears at most once,
        ' so a length of 4 gives four different digits.
        If length > permittedLetters.Length Then
            For idx = 0 To length - 1
                indx = NextRandIndex(permittedLetters.Length)
                response += permittedLetters.GetValue(indx)
            Next
        Else
            Dim exitc As Integer = 0

            ' Stops after 1000 draws even if not enough new digits were found, so the result can
            ' be shorter than requested.
            While response.Length() < length AndAlso exitc < 1000
                exitc = exitc + 1
                indx = NextRandIndex(permittedLetters.Length)
                Dim stvl = permittedLetters.GetValue(indx).ToString()
                If Not response.Contains(stvl) Then
                    response += stvl
                End If
            End While
        End If

        Return response
    End Function


    Public Function ConvArrytoXml(Ar As ArrayList) As String
        Dim Ob As New CreateXml("root")
        For i As Integer = 0 To Ar.Count - 1
            ' Each element's text is used as both the node name and its value.
            Dim n As String = Ar(i).ToString
            Dim v As String = Ar(i).ToString()
            Ob.AddNode(n, v)
        Next
        Return Ob.GetXml()
    End Function
    Public Function ConvXmltoArry(XmlStr As String) As ArrayList
        Dim rt As New ArrayList
        Dim xdoc As New XmlDocument
        xdoc.LoadXml(XmlStr)
        Dim sp As Double = 0
        For Each xrw As XmlNode In xdoc.SelectNodes("/root/row")
            ' Reads the val child of every row under root. A row without val makes this throw.
            rt.Add(xrw("val").InnerText)
        Next
        Return rt
    End Function

#Region "Json"

    ''' <summary>
    ''' Relaxed escaping leaves non-ASCII and HTML characters as written. Reference cycles are
    ''' written as null instead of failing. NaN and Infinity are written as named literals.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
        .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping,
        .ReferenceHandler = ReferenceHandler.IgnoreCycles,
        .NumberHandling = JsonNumberHandling.AllowNamedFloatingPointLiterals
    }

    ''' <summary>
    ''' Serializes a value to plain JSON, keeping property and key names as written.
    ''' </summary>
    Public Shared Function SerializeJson(value As Object) As String
        ' DataTables and DBNull are converted first, so the serializer never sees them directly.
        ' The runtime type is passed so properties of derived types are included.
        value = ToPlain(value)
        If value Is Nothing Then Return "null"
        Return JsonSerializer.Serialize(value, value.GetType(), JsonOptions)
    End Function

    ''' <summary>DBNull becomes null and a table an array of row objects, inside dictionaries too.</summary>
    Private Shared Function ToPlain(value As Object) As Object
        If TypeOf value Is DBNull Then Return Nothing
        If TypeOf value Is DataTable Then
            Dim dt = DirectCast(value, DataTable)
            Return dt.Rows.Cast(Of DataRow)().Select(Function(r) dt.Columns.Cast(Of DataColumn)().ToDictionary(Function(c) c.ColumnName, Function(c) ToPlain(r(c)))).ToList()
        End If
        If TypeOf value Is IDictionary(Of String, Object) Then
            ' Only dictionaries typed as String to Object are walked. Other collections are
            ' returned as they are.
            Return DirectCast(value, IDictionary(Of String, Object)).ToDictionary(Function(kv) kv.Key, Function(kv) ToPlain(kv.Value))
        End If
        Return value
    End Function

    ''' <summary>
    ''' Reads a JSON object into a dictionary: nested objects become dictionaries, arrays lists,
    ''' numbers Long or Decimal, and null Nothing. Returns Nothing when the text is not an object.
    ''' </summary>
    Public Shared Function DeserializeJsonToDict(json As String) As Dictionary(Of String, Object)
        Using doc = JsonDocument.Parse(json)
            ' Parse throws on malformed JSON. A valid root that is not an object, such as an
            ' array, gives Nothing through TryCast.
            Return TryCast(ToValue(doc.RootElement), Dictionary(Of String, Object))
        End Using
    End Function

    Private Shared Function ToValue(el As JsonElement) As Object
        Select Case el.ValueKind
            Case JsonValueKind.Object
                Dim dict As New Dictionary(Of String, Object)
                For Each p In el.EnumerateObject()
                    dict(p.Name) = ToValue(p.Value)
                Next
                Return dict
            Case JsonValueKind.Array
                Return el.EnumerateArray().Select(Function(e) ToValue(e)).ToList()
            Case JsonValueKind.String
                Return el.GetString()
            Case JsonValueKind.Number
                Dim l As Long
                ' Integers that fit in Long come back as Long. Other numbers that fit Decimal come
                ' back as Decimal, so 42 becomes Long 42 and 1.5 becomes Decimal 1.5. Values
                ' outside Decimal's range, such as 1e300, become Double.
                If el.TryGetInt64(l) Then Return l
                Dim d As Decimal
                If el.TryGetDecimal(d) Then Return d
                Return el.GetDouble()
            Case JsonValueKind.True
                Return True
            Case JsonValueKind.False
                Return False
            Case Else
                ' JSON null ends up here and becomes Nothing.
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Converts a data set to a JSON object holding one array of row objects per table, keyed by
    ''' the table name.
    ''' </summary>
    Public Shared Function CnvDataSetToJson(ds As DataSet) As String
        ' CObj makes the values typed as Object, so ToPlain matches the dictionary and turns each
        ' table into row objects. Two tables with the same name make ToDictionary throw.
        Return SerializeJson(ds.Tables.Cast(Of DataTable)().ToDictionary(Function(dt) dt.TableName, Function(dt) CObj(dt)))
    End Function

#End Region

End Class

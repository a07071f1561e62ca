Imports System.Xml

''' <summary>
''' Builds the parameter list form that Utilities.ConvXmltoArry reads back:
''' &lt;root&gt;&lt;row&gt;&lt;arg&gt;name&lt;/arg&gt;&lt;val&gt;value&lt;/val&gt;&lt;/row&gt;...&lt;/root&gt;
''' </summary>
Public Class CreateXml
    ''' <summary>
    ''' Holds the single root element; each AddNode appends one row to it, and GetXml returns all
    ''' rows added so far, in order.
    ''' </summary>
    Private ReadOnly _doc As New XmlDocument()

    Public Sub New(root As String)
        _doc.AppendChild(_doc.CreateElement(root))
    End Sub

    Public Sub AddNode(name As String, value As String)
        Dim row = _doc.CreateElement("row")
        ' InnerText escapes characters such as < and &, so names and values are stored as plain
        ' text.
        row.AppendChild(_doc.CreateElement("arg")).InnerText = name
        row.AppendChild(_doc.CreateElement("val")).InnerText = value
        _doc.DocumentElement.AppendChild(row)
    End Sub

    Public Function GetXml() As String
        Return _doc.OuterXml
    End Function
End Class

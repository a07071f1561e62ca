' Part of the document-analysis stand-in (see Program.vb): reads the text of an uploaded file, page by
' page and line by line, as the service's read step does.
Imports System.IO
Imports System.Text
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

Public Module DocumentText

    ''' <summary>
    ''' The lines of each page. A PDF is read with PdfPig: the words of a page are gathered into lines
    ''' by their baseline, left to right, with a wide gap between two words kept as two spaces (a column
    ''' break). Any other file must be UTF-8 text (form feeds separate its pages). An image needs
    ''' optical character recognition, which this stand-in does not do: it is refused, as is a file
    ''' that is neither.
    ''' </summary>
    Public Function ReadPages(bytes As Byte()) As List(Of List(Of String))
        If StartsWith(bytes, Encoding.ASCII.GetBytes("%PDF")) Then Return ReadPdf(bytes)
        If StartsWith(bytes, {&HFF, &HD8, &HFF}) OrElse StartsWith(bytes, {&H89, &H50, &H4E, &H47}) OrElse
           StartsWith(bytes, Encoding.ASCII.GetBytes("II*")) OrElse StartsWith(bytes, Encoding.ASCII.GetBytes("MM" & ChrW(0) & "*")) Then
            Throw New NotSupportedException("this stand-in reads the text of PDF and text files; images need optical character recognition.")
        End If
        Dim text = New UTF8Encoding(False, True).GetString(bytes).TrimStart(ChrW(&HFEFF))
        If text.Any(Function(c) Char.IsControl(c) AndAlso c <> vbCr AndAlso c <> vbLf AndAlso c <> vbTab AndAlso c <> vbFormFeed) Then
            Throw New InvalidDataException("the file is neither a PDF nor text.")
        End If
        Return text.Split(vbFormFeed).Select(Function(p) p.Replace(vbCr, "").Split(vbLf).
                                                 Select(Function(l) l.Replace(vbTab, "  ").Trim()).
                                                 Where(Function(l) l <> "").ToList()).ToList()
    End Function

    Private Function ReadPdf(bytes As Byte()) As List(Of List(Of String))
        Dim pages As New List(Of List(Of String))
        Using doc = PdfDocument.Open(bytes)
            For Each page In doc.GetPages()
                Dim lines As New List(Of List(Of Word))
                For Each w In page.GetWords().Where(Function(x) x.Text.Trim() <> "").OrderByDescending(Function(x) x.BoundingBox.Bottom)
                    Dim line = lines.LastOrDefault()
                    If line Is Nothing OrElse Math.Abs(line(0).BoundingBox.Bottom - w.BoundingBox.Bottom) > Math.Max(1.0, w.BoundingBox.Height * 0.4) Then
                        line = New List(Of Word)
                        lines.Add(line)
                    End If
                    line.Add(w)
                Next
                pages.Add(lines.Select(Function(l) JoinWords(l.OrderBy(Function(x) x.BoundingBox.Left).ToList())).ToList())
            Next
        End Using
        Return pages
    End Function

    Private Function JoinWords(words As List(Of Word)) As String
        Dim sb As New StringBuilder(words(0).Text)
        For i As Integer = 1 To words.Count - 1
            Dim prev = words(i - 1)
            Dim charWidth = prev.BoundingBox.Width / Math.Max(1, prev.Text.Length)
            sb.Append(If(words(i).BoundingBox.Left - prev.BoundingBox.Right > 2.5 * charWidth, "  ", " "))
            sb.Append(words(i).Text)
        Next
        Return sb.ToString().Trim()
    End Function

    Private Function StartsWith(bytes As Byte(), prefix As Byte()) As Boolean
        Return bytes.Length >= prefix.Length AndAlso bytes.Take(prefix.Length).SequenceEqual(prefix)
    End Function

End Module
